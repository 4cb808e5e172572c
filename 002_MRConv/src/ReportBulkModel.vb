''' <summary>
''' Holds the summary of one converted workbook: its name, folder, share of formulas converted, last
''' modification time, per-formula ReportItem list and a result text. Each is exposed through a
''' plain get/set property over a private field.
''' </summary>
Public Class ReportBulkModel
    Dim workbookName As String = Launcher.GetLocalization("unknown") ' name of the workbook
    Dim percentValue As Double = 0 ' scale 0-1 percent of formula converted
    ''' <summary>
    ''' Defaults to the moment the object is built until lastDate is set.
    ''' </summary>
    Dim last As DateTime = Date.Now ' last date of the modification
    Dim folderName As String ' name of the folder
    ''' <summary>
    ''' Stays Nothing until a list is assigned, so readers of converted must check for it.
    ''' </summary>
    Dim convertedList As List(Of ReportItem) = Nothing ' list of converted formulas
    Dim res As String = Launcher.GetLocalization("unknown")

    Public Property workbook As String
        Get
            Return workbookName
        End Get
        Set(ByVal value As String)
            workbookName = value
        End Set
    End Property
    ''' <summary>
    ''' DataPointPercentPie buckets workbooks by this value and expects it to lie within 0 to 1.
    ''' </summary>
    Public Property percent As Double
        Get
            Return percentValue
        End Get
        Set(value As Double)
            percentValue = value
        End Set
    End Property

    Public Property lastDate As DateTime
        Get
            Return last
        End Get
        Set(value As DateTime)
            last = value
        End Set
    End Property

    Public Property folder As String
        Get
            Return folderName
        End Get
        Set(value As String)
            folderName = value
        End Set
    End Property

    Public Property converted As List(Of ReportItem)
        Get
            Return convertedList
        End Get
        Set(value As List(Of ReportItem))
            convertedList = value
        End Set
    End Property


    Public Property result As String
        Get
            Return res
        End Get
        Set(value As String)
            res = value
        End Set
    End Property
End Class
