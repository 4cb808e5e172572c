' Holds the Excel objects and strings that other code shares while a conversion runs: master and
' input workbooks, a current, correlation and copulas worksheet, a title column, and the
' conversion report's name, sheet and workbook. Each value has one setter that replaces it and one
' getter that returns it unchanged, with no checks. Nothing is loaded or created here, so a getter
' returns Nothing until its setter has been called.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports System

Public Class ExcelData

    Dim masterWorkbook As Microsoft.Office.Interop.Excel.Workbook
    ''' <summary>
    ''' Three worksheet fields share one declaration. Each stays Nothing until its own setter runs.
    ''' </summary>
    Dim currentWorksheet, correlationWorksheet, CopulasWorksheet As Microsoft.Office.Interop.Excel.Worksheet
    ''' <summary>
    ''' Stored exactly as passed; no column format is checked.
    ''' </summary>
    Dim titleColumn As String
    Dim inputWorkbook As Microsoft.Office.Interop.Excel.Workbook
    Dim conversionReportName As String
    Dim conversionReportSheet As Microsoft.Office.Interop.Excel.Worksheet
    Dim conversionReportWorkbook As Microsoft.Office.Interop.Excel.Workbook

    ''' <summary>
    ''' Interop workbooks are reference types, so this stores the caller's object rather than a
    ''' copy. Changes made through either reference show in both.
    ''' </summary>
    Public Sub setMasterWorkbook(ByVal wb As Microsoft.Office.Interop.Excel.Workbook)
        Me.masterWorkbook = wb
    End Sub

    Public Function getMasterWorkbook() As Microsoft.Office.Interop.Excel.Workbook
        Return Me.masterWorkbook
    End Function

    Public Sub setCurrentWorksheet(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet)
        Me.currentWorksheet = ws
    End Sub

    Public Function getCurrentWorksheet() As Microsoft.Office.Interop.Excel.Worksheet
        Return Me.currentWorksheet
    End Function

    Public Function getCorrelationSheet() As Microsoft.Office.Interop.Excel.Worksheet
        Return Me.correlationWorksheet
    End Function

    Public Sub setCorrelationSheet(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet)
        Me.correlationWorksheet = ws
    End Sub

    Public Function getCopulasSheet() As Microsoft.Office.Interop.Excel.Worksheet
        Return Me.CopulasWorksheet
    End Function

    Public Sub setCopulasSheet(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet)
        Me.CopulasWorksheet = ws
    End Sub

    Public Sub setTitleColumn(ByVal column As String)
        Me.titleColumn = column
    End Sub

    Public Function getTitleColumn() As String
        Return Me.titleColumn
    End Function

    ''' <summary>
    ''' The report name, sheet and workbook are set separately, and nothing here keeps them
    ''' consistent.
    ''' </summary>
    Public Sub setConversionReportName(ByVal name As String)
        Me.conversionReportName = name
    End Sub

    Public Function getConversionReportName() As String
        Return Me.conversionReportName
    End Function

    Public Sub setConversionReportSheet(ByVal sh As Microsoft.Office.Interop.Excel.Worksheet)
        Me.conversionReportSheet = sh
    End Sub

    Public Function getConversionReportSheet() As Microsoft.Office.Interop.Excel.Worksheet
        Return Me.conversionReportSheet
    End Function

    Public Sub setConversionReportWorkbook(ByVal wb As Microsoft.Office.Interop.Excel.Workbook)
        Me.conversionReportWorkbook = wb
    End Sub

    Public Function getConversionReportWorkbook() As Microsoft.Office.Interop.Excel.Workbook
        Return Me.conversionReportWorkbook
    End Function

    ''' <summary>
    ''' The input and master workbooks are separate fields, and nothing prevents both from referring
    ''' to the same workbook.
    ''' </summary>
    Public Sub setInputWorkbook(ByVal wb As Microsoft.Office.Interop.Excel.Workbook)
        Me.inputWorkbook = wb
    End Sub

    Public Function getInputWorkbook() As Microsoft.Office.Interop.Excel.Workbook
        Return Me.inputWorkbook
    End Function
End Class
