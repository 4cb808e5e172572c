''' <summary>
''' The options of one conversion, as the dialogs set them and Launcher, LauncherBulk and
''' CrystalBallUtil read them. The Skip* values are True when that element is to be converted.
''' </summary>
Public Class ConvertionSettings

    Dim convertCurrentSheet, convertAllWorksheets, generateReport, loadtoSheet, loadtoBook, logging As Boolean
    Dim skipAssumptions, skipForecasts, skipDecVariables, generateBulkReport, createWorkbook As Boolean
    Dim convertedName As String = ""
    Dim convertedExt As String = ""
    Dim reportName As String = ""
    ' The model's file name without extension, set by LauncherBulk for each model.
    Public wrkbName As String = ""

    Public Sub setConvertCurrentSheet(ByVal value As Boolean)
        convertCurrentSheet = value
    End Sub

    Public Function getConvertCurrentSheet() As Boolean
        Return convertCurrentSheet
    End Function

    Public Sub setConvertAllWorksheets(ByVal value As Boolean)
        convertAllWorksheets = value
    End Sub

    Public Function getConvertAllWorksheets() As Boolean
        Return convertAllWorksheets
    End Function

    Public Sub setGenerateReport(ByVal value As Boolean)
        generateReport = value
    End Sub

    Public Function getGenerateReport() As Boolean
        Return generateReport
    End Function

    Public Sub setloadtoSheet(ByVal value As Boolean)
        loadtoSheet = value
    End Sub

    Public Function getloadtoSheet() As Boolean
        Return loadtoSheet
    End Function

    Public Sub setloadtoBook(ByVal value As Boolean)
        loadtoBook = value
    End Sub

    Public Function getloadtoBook() As Boolean
        Return loadtoBook
    End Function

    ''' <summary>
    ''' Full path of the converted copy without its extension; "" saves no copy.
    ''' </summary>
    Public Sub setConvertedName(ByVal value As String)
        convertedName = value
    End Sub

    Public Function getConvertedName() As String
        Return convertedName
    End Function

    ''' <summary>
    ''' Extension of the converted copy, without the dot.
    ''' </summary>
    Public Sub setConvertedExt(ByVal value As String)
        convertedExt = value
    End Sub

    Public Function getConvertedExt() As String
        Return convertedExt
    End Function

    Public Sub setReportName(ByVal value As String)
        reportName = value
    End Sub

    Public Function getReportName() As String
        Return reportName
    End Function

    Public Sub setLogging(ByVal value As Boolean)
        logging = value
    End Sub

    Public Function getLogging() As Boolean
        Return logging
    End Function

    Public Sub setSkipAssumptions(ByVal value As Boolean)
        skipAssumptions = value
    End Sub

    Public Function getSkipAssumptions() As Boolean
        Return skipAssumptions
    End Function

    Public Sub setSkipForecasts(ByVal value As Boolean)
        skipForecasts = value
    End Sub

    Public Function getSkipForecasts() As Boolean
        Return skipForecasts
    End Function

    Public Sub setSkipDecVariables(ByVal value As Boolean)
        skipDecVariables = value
    End Sub

    Public Function getSkipDecVariables() As Boolean
        Return skipDecVariables
    End Function

    Public Sub setGenerateBulkReport(ByVal value As Boolean)
        generateBulkReport = value
    End Sub

    Public Function getGenerateBulkReport() As Boolean
        Return generateBulkReport
    End Function

    Public Sub setCreateWorkbook(ByVal value As Boolean)
        createWorkbook = value
    End Sub

    Public Function getCreateWorkbook() As Boolean
        Return createWorkbook
    End Function

End Class
