Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class CrystalBallUtil

    ' CB.CreateRptND: sets one report preference per call (Index, Value1), then creates the report.
    Private Const CB_CREATE_REPORT As String = "'CBDevKit.xla'!cb.CreateRptND"
    Private Const cbRptOK As Integer = 1
    Private Const cbRptChooseFore As Integer = 10
    Private Const cbRptAssumParam As Integer = 11
    Private Const cbRptChooseAssum As Integer = 13
    Private Const cbRptExistingSheet As Integer = 16
    Private Const cbRptChooseDecVar As Integer = 18
    ' cbChaAll, cbChfAll and cbChdAll: every assumption, forecast or decision variable.
    Private Const cbChooseAll As Integer = 1

    ''' <summary>
    ''' Has Crystal Ball report every assumption with its parameters (the correlations are listed
    ''' with them), every forecast and every decision variable on a new sheet of the input workbook,
    ''' which is active. That sheet takes the conversion report's name and is the one parsereport
    ''' reads; removeReportSheet deletes it at the end.
    ''' </summary>
    Sub prepareReportSettings()
        xlApp.Run(CB_CREATE_REPORT, cbRptChooseAssum, cbChooseAll)
        xlApp.Run(CB_CREATE_REPORT, cbRptAssumParam, True)
        xlApp.Run(CB_CREATE_REPORT, cbRptChooseFore, cbChooseAll)
        xlApp.Run(CB_CREATE_REPORT, cbRptChooseDecVar, cbChooseAll)
        ' True puts the report on a new sheet of the active workbook, not in a new workbook.
        xlApp.Run(CB_CREATE_REPORT, cbRptExistingSheet, True)
        xlApp.Run(CB_CREATE_REPORT, cbRptOK)
        Dim reportSheet As Excel.Worksheet = excelData.getInputWorkbook().ActiveSheet
        reportSheet.Name = excelData.getConversionReportName()
        excelData.setConversionReportSheet(reportSheet)
    End Sub

End Class
