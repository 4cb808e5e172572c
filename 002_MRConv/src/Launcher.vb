' Converts the formulas of an open Excel workbook, sheet by sheet, through AtRiskUtil and collects
' a ReportModel describing each cell it touched. launchAtRiskConvertion is the entry point: it
' picks the current sheet and/or every worksheet, prepares the correlation and copula sheets, and
' calls launchSheetConvertion on each sheet's used range. launchSheetConvertion walks the formula
' cells, writes each converted formula back and records a ReportItem. Afterwards, empty helper
' sheets are deleted and the report is shown, written to a sheet or a new workbook, and the
' converted book may be saved as a copy. The Shared reportModel and the instance maps
' correlationMap and copulaMap carry state across every cell and sheet of one run.
Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Holds one conversion run; settings and excelData are the same objects handed to Util and
''' AtRiskUtil, so changes made through them are seen by both helpers.
''' </summary>
Public Class Launcher
    ''VARIABLES!!!

    Dim settings As ConvertionSettings
    Dim excelData As ExcelData
    Dim toBeConvertedSheets As Collection
    Dim xlApp As Microsoft.Office.Interop.Excel.Application
    Dim xlBook As Microsoft.Office.Interop.Excel.Workbook
    Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet

    Dim convcell As Integer
    Dim convUtil As Util
    Dim atRiskUtil As AtRiskUtil
    ''' <summary>
    ''' Shared, yet replaced in every constructor, so creating a new Launcher discards the report
    ''' items of any earlier instance.
    ''' </summary>
    Public Shared reportModel As ReportModel
    Private Shared Locale As Localization
    Public logger As Logging
    ''' <summary>
    ''' Delegate through which every user-facing string in this class is looked up by its English
    ''' key.
    ''' </summary>
    Public Shared GetLocalization As Func(Of String, String) = Function(key)
                                                                   Return Localization.GetLS(key)
                                                               End Function
    ''' <summary>
    ''' Set from ConversionProgress.Run in launchAtRiskConvertion; progress calls also check
    ''' LauncherBulk.m_bUseProgress, so either flag turns progress reporting on.
    ''' </summary>
    Public Shared m_bUseProgress As Boolean = False
    ''' <summary>
    ''' Replaced with a fresh map for each converted cell, while correlationMap and copulaMap are
    ''' kept for the whole run and handed to processCell and createMRCopulas each time.
    ''' </summary>
    Private stringMap As StringMap
    Private correlationMap As StringMap
    Private copulaMap As CopulaMap
    ''' <summary>
    ''' A value of 1 lets launchAtRiskConvertion open and close its own progress window in
    ''' all-worksheets mode; it is also the log type passed to logger.AddToLog.
    ''' </summary>
    Public convType As Integer = 1
    Private Shared shNameObserved As String

    Shared Sub InitLocale()
        Locale = New Localization()
    End Sub
    ''' <summary>
    ''' Builds a fresh report and maps for the run; if AtRiskUtil cannot be built, a message is
    ''' shown and atRiskUtil stays Nothing.
    ''' </summary>
    Public Sub New(ByRef settings As ConvertionSettings, ByRef excelData As ExcelData, app As Microsoft.Office.Interop.Excel.Application)
        Me.settings = settings
        Me.convUtil = New Util(settings)
        Me.excelData = excelData
        reportModel = New ReportModel
        stringMap = New StringMap
        correlationMap = New StringMap
        copulaMap = New CopulaMap
        logger = New Logging

        Try
            xlApp = app
            atRiskUtil = New AtRiskUtil(settings, excelData, xlApp)
        Catch ex As Exception
            MsgBox(GetLocalization.Invoke("Error loading Excel"), MsgBoxStyle.Exclamation)
            System.Diagnostics.Debugger.Break()
        End Try

    End Sub
    ''' <summary>
    ''' Converts every formula cell of activeRange in place and adds one ReportItem per cell that
    ''' has at-risk content; ConvertedCells counts only cells written back in this call.
    ''' </summary>
    Public Sub launchSheetConvertion(activeRange As Microsoft.Office.Interop.Excel.Range)
        Dim convresult As String
        Dim originalCell As String
        Dim newStringMap = New StringMap
        Dim parameter As Boolean
        Dim reportItem As ReportItem
        Dim bRequiresArrayEntry As Boolean
        Dim reportComment As Object
        Dim ConvertedCells As Integer = 0
        parameter = False
        Dim convertedCount As Integer = 0


        Dim cell As Excel.Range

        '' Get Cell count
        Dim rowCount As Long = 10000
        Dim colCount As Long = 10000
        Dim cellsCount As Long = rowCount * colCount
        Try
            rowCount = activeRange.Rows.Count
            colCount = activeRange.Columns.Count
            cellsCount = rowCount * colCount
        Catch ex As Exception
            ' do nothing
        End Try
        If (m_bUseProgress Or LauncherBulk.m_bUseProgress) Then
            ConversionProgress.SetCellsCount(cellsCount)
        End If

        ' The corner is taken before activeRange is narrowed to formula cells, so progress indexes
        ' stay relative to the whole used range.
        Dim cornerCell As Excel.Range = CType(activeRange.Cells(1, 1), Excel.Range)
        Dim cornerColumn As Long = cornerCell.Column
        Dim cornerRow As Long = cornerCell.Row
        Dim cellIndex As Long = 0
        Dim skippedCellsCount As Long = 0
        Dim error4 As Boolean = False
        Try
            ' SpecialCells throws when the range holds no formulas, in which case error4 skips the
            ' loop entirely.
            activeRange = activeRange.SpecialCells(Excel.XlCellType.xlCellTypeFormulas)
        Catch ex As Exception
            ' Error #4. SpecialCells did not find any cells containing formulas
            error4 = True
        End Try
        If error4 = False Then
            For Each cell In activeRange

                If cell.HasFormula Then

                    If (m_bUseProgress Or LauncherBulk.m_bUseProgress) Then
                        ' Row-major position within the range, 1-based. Example: corner at row 3,
                        ' column 2, five columns wide, cell at row 4, column 4 gives (4-3)*5 +
                        ' (4-2) + 1 = 8; the result is clamped to cellsCount.
                        cellIndex = (cell.Row - cornerRow) * colCount + (cell.Column - cornerColumn) + 1
                        If (cellIndex > cellsCount) Then
                            cellIndex = cellsCount
                        End If
                        ConversionProgress.SetCellIndex(cellIndex)
                    End If

                    ' A cell inside a multi-cell array formula other than its top-left anchor is
                    ' marked so it is skipped; only the anchor is converted, and writeArrayFormula
                    ' then writes the whole array through CurrentArray.
                    Dim bWasArray As Boolean = cell.HasArray
                    Dim bMultiCellArray As Boolean = False
                    If (bWasArray) Then
                        Dim cell_or_array As Excel.Range = cell.CurrentArray
                        bMultiCellArray = cell_or_array.Cells.Count > 1 AndAlso (cell.Row <> cell_or_array.Row OrElse cell.Column <> cell_or_array.Column)
                    End If

' Jump target used when processCell asks for array entry, so the same cell is examined and
' converted again.
nextcell:
                    If Not bMultiCellArray AndAlso atRiskUtil.hasAtRiskContent(cell) Then
                        ' Tells AtRiskUtil a new cell starts before any of its content is
                        ' processed.
                        atRiskUtil.beginCell()

                        bRequiresArrayEntry = False
                        stringMap = New StringMap
                        reportItem = New ReportItem
                        ' Seeds the per-cell map that processCell reads and updates:
                        ' "notProcessed" stays "true" unless processCell changes it, and that
                        ' decides reportItem.converted below.
                        stringMap.addElement("newFormula", "")
                        stringMap.addElement("originalFormula", cell.Formula.ToString())
                        stringMap.addElement("notProcessed", "true")
                        If settings.getLogging() Then
                            ' Log line format is "SheetName : A1-address : formula".
                            logger.AddToLog(convType, cell.Worksheet.Name & " : " & cell.Address(, , Excel.XlReferenceStyle.xlA1) & " : " & cell.Formula.ToString())
                        End If
                        convertedCount += 1
                        convresult = atRiskUtil.processCell(cell, stringMap, correlationMap, copulaMap, newStringMap, parameter, bRequiresArrayEntry)


                        ' Set item name into Report
                        reportItem.oldformula = ""
                        reportItem.newformula = convresult
                        reportItem.worksheet = cell.Worksheet.Name
                        reportItem.cell = cell.AddressLocal(, , Excel.XlReferenceStyle.xlA1)
                        ' See if worksheet has existing Report Item  (created when converting a reference to it)
                        For Each item As ReportItem In reportModel.getDataSource()
                            If (item.worksheet = reportItem.worksheet And item.cell = reportItem.cell) Then
                                reportItem.oldformula = item.oldformula
                                reportModel.getDataSource.Remove(item)
                                ConvertedCells -= 1
                                Exit For
                            End If
                        Next
                        ' Set comments
                        If reportItem.oldformula = "" Then reportItem.oldformula = stringMap.findElement("originalFormula").ToString
                        If stringMap.findElement("notProcessed").ToString = "true" Then
                            reportItem.converted = False
                        Else
                            reportItem.converted = True
                        End If

                        'After eliminating items with problematic formulas (that contain arrays, or that change a value from obs to ran
                        ' or that are featured in the exclusions file) and that cannot it be translated. If the comment is "Could not convert formula",
                        ' the formula is converted into a string.
                        If reportItem.converted = True Then
                            Try
                                Dim arrayEntryMessage As String = ""
                                ' For merged cells the result goes, through the range's default
                                ' property, into the top-left cell of the merge area only.
                                If cell.MergeArea.Cells.Count > 1 Then
                                    cell.MergeArea.Cells(1, 1) = convresult
                                Else
                                    ' Cells that held an array formula, or whose result AtRiskUtil
                                    ' says needs array entry, are written by writeArrayFormula;
                                    ' its non-empty return is a note for the report.
                                    If bWasArray OrElse atRiskUtil.requiresArrayEntry Then
                                        arrayEntryMessage = writeArrayFormula(cell, bWasArray, convresult)
                                    Else
                                        cell.Formula = convresult
                                    End If
                                End If
                                ConvertedCells += 1
                                reportComment = stringMap.findElement("comment")
                                If Not IsNothing(reportComment) Then reportItem.comment = reportComment.ToString()
                                If arrayEntryMessage.Length > 0 Then
                                    ' The array note replaces a plain localized "success" comment
                                    ' and is appended after ". " to any other comment.
                                    If reportItem.comment = GetLocalization.Invoke("success") Then
                                        reportItem.comment = arrayEntryMessage
                                    Else
                                        reportItem.comment = reportItem.comment & ". " & arrayEntryMessage
                                    End If
                                End If
                            Catch ex As Exception
                                ' If writing fails, the original formula is put back wrapped in
                                ' double quotes, so the cell keeps its text rather than a broken
                                ' formula.
                                reportItem.comment = GetLocalization.Invoke("Unknown error converting this formula") & ": " & ex.Message
                                cell.Formula = "" & Chr(34) & cell.Formula.ToString() & Chr(34)
                            End Try
                        Else
                            '' Report item not converted because one or more of the conditions won't allow the translation
                            '' see function hasAtRiskContent(excelCell As Excel.Range)
                            reportComment = stringMap.findElement("comment")
                            ' Unconverted cells get processCell's own comment when it left one,
                            ' otherwise the generic "Could not convert formula".
                            If (IsNothing(reportComment)) Then
                                reportItem.comment = GetLocalization.Invoke("Could not convert formula")
                            Else
                                reportItem.comment = reportComment.ToString()
                            End If
                        End If
                        reportModel.addItem(reportItem)
                        If (bRequiresArrayEntry) Then
                            GoTo nextcell
                        End If
                    End If
                Else
                    ' For cells without a formula the progress bar is refreshed only every 100000
                    ' such cells, starting with the first.
                    If skippedCellsCount Mod 100000 = 0 Then
                        If (m_bUseProgress Or LauncherBulk.m_bUseProgress) Then
                            cellIndex = (cell.Row - cornerRow) * colCount + (cell.Column - cornerColumn) + 1
                            If (cellIndex > cellsCount) Then
                                cellIndex = cellsCount
                            End If
                            ConversionProgress.SetCellIndex(cellIndex)
                        End If
                    End If
                    skippedCellsCount += 1
                End If
            Next
        End If
        ' The status bar shows only this call's count; in all-worksheets mode each sheet
        ' overwrites it, so the last sheet's count remains.
        xlApp.DisplayStatusBar = True
        xlApp.StatusBar = GetLocalization.Invoke("Number of converted cells:") & ConvertedCells.ToString()
    End Sub


    ''' <summary>
    ''' Writes formula as an array formula over the whole array when the cell already held one,
    ''' otherwise over the single cell, and returns an empty string on success.
    ''' </summary>
    Private Function writeArrayFormula(cell As Excel.Range, wasArray As Boolean, formula As String) As String
        Dim cell_or_array As Excel.Range = cell
        If (wasArray) Then
            cell_or_array = cell.CurrentArray
        End If
        Try
            cell_or_array.FormulaArray = formula
            Return ""
        Catch ex As Exception When cell_or_array.Cells.Count = 1
            CallByName(cell_or_array, "Formula2", CallType.Let, formula)
            Return GetLocalization.Invoke("Entered as a dynamic array formula because it is too long for a legacy array formula")
        End Try
    End Function

    ''' <summary>
    ''' Runs the current-sheet branch, the all-worksheets branch, or both when both settings are on,
    ''' then cleans up helper sheets and produces the report. Screen updating is off for the whole
    ''' run and turned back on at the end.
    ''' </summary>
    Public Sub launchAtRiskConvertion() 'macro
        m_bUseProgress = False
        convcell = 0
        Dim activeBook As Microsoft.Office.Interop.Excel.Workbook = xlApp.ActiveWorkbook

        xlApp.DisplayStatusBar = False
        xlApp.ScreenUpdating = False
        Dim activeWorksheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim WorkbookCurrentIndex As Integer
        Dim activRange As Microsoft.Office.Interop.Excel.Range
        ' Restored after conversion, since activating sheets may change the window.
        Dim savedWindowState As Microsoft.Office.Interop.Excel.XlWindowState = xlApp.ActiveWindow.WindowState
        Dim worksheetIndex As Integer = 1 'Needed to update progress bar. Typically we are going to have one book, but if multiple sheets we can rapidly have more than one
        Dim shname As String

        If (settings.getConvertCurrentSheet()) Then ' current sheet only
            ' ConversionProgress.Run returns whether a progress window is in use, which gates the
            ' progress calls that follow.
            m_bUseProgress = ConversionProgress.Run(1, xlApp.Hwnd)
            xlSheet = activeBook.ActiveSheet
            ' With no active sheet, a message is shown and nothing is converted in this branch.
            If (xlSheet Is Nothing) Then
                MsgBox(GetLocalization.Invoke("There is no active worksheet that can be converted. Open the file to be converted first and then try again"),
                   MsgBoxStyle.Information)
                System.Diagnostics.Debugger.Break()
            Else
                excelData.setMasterWorkbook(activeBook)
                excelData.setCurrentWorksheet(activeBook.ActiveSheet)
                ' The correlation and copula sheets are created before conversion so processCell
                ' can refer to them; any that stay empty are deleted further down.
                convUtil.createCorrelationSheet(excelData)
                convUtil.createCopulasSheet(excelData)
                activRange = excelData.getCurrentWorksheet().UsedRange
                ' Must follow setMasterWorkbook, because VerifyNamedRanges reads the master
                ' workbook.
                VerifyNamedRanges()
                If (m_bUseProgress) Then
                    ConversionProgress.SetWorkbooksCount(1)
                    ConversionProgress.SetWorkbookIndex(1)
                    ConversionProgress.SetWorkbookName(activeBook.Name)
                    ConversionProgress.SetWorksheetsCount(1)
                    ConversionProgress.SetWorksheetIndex(worksheetIndex)
                End If
                If settings.getLogging() Then
                    logger.AddToLog(convType, activeBook.Name & " started")
                End If
                launchSheetConvertion(activRange)
                atRiskUtil.createMRCopulas(copulaMap)
                If settings.getLogging() Then
                    logger.AddToLog(convType, activeBook.Name & " finished")
                End If
            End If
        End If

        'Loop through worksheets
        If (settings.getConvertAllWorksheets()) Then
            ' Only type 1 opens its own progress window here; otherwise progress relies on
            ' LauncherBulk.m_bUseProgress.
            If (convType = 1) Then
                m_bUseProgress = ConversionProgress.Run(activeBook.Worksheets.Count, xlApp.Hwnd)
            End If
            If (m_bUseProgress) Then
                ConversionProgress.SetWorkbooksCount(1)
                ConversionProgress.SetWorkbookIndex(1)
                ConversionProgress.SetWorkbookName(activeBook.Name)
            End If

            excelData.setMasterWorkbook(activeBook)  ' book related to a specific cell
            excelData.setCurrentWorksheet(activeBook.ActiveSheet)
            convUtil.createCorrelationSheet(excelData)
            convUtil.createCopulasSheet(excelData)
            VerifyNamedRanges() '' Review named ranges in workbook scope
            If (m_bUseProgress Or LauncherBulk.m_bUseProgress) Then
                ConversionProgress.SetWorksheetsCount(activeBook.Worksheets.Count)
            End If
            If settings.getLogging() Then
                logger.AddToLog(convType, "Book :" & activeBook.Name)
            End If

            ' Each sheet is activated and made current in excelData so the helpers work on it; an
            ' exception from one sheet is swallowed and the loop continues.
            For Each activeWorksheet In activeBook.Worksheets
                shNameObserved = activeWorksheet.Name
                activeWorksheet.Activate()
                excelData.setCurrentWorksheet(activeWorksheet)
                activRange = activeWorksheet.UsedRange
                If (m_bUseProgress Or LauncherBulk.m_bUseProgress) Then
                    ConversionProgress.SetWorksheetIndex(worksheetIndex)
                End If
                Try
                    launchSheetConvertion(activRange)
                Catch
                End Try
                ' Copulas gathered so far in the shared copulaMap are written after every sheet.
                atRiskUtil.createMRCopulas(copulaMap)
                worksheetIndex += 1
            Next
            If settings.getLogging() Then
                logger.AddToLog(convType, activeBook.Name & " finished")
            End If

        End If

        If (convType = 1) Then
            If (m_bUseProgress) Then
                ConversionProgress.CloseProgressWindow()
            End If
        End If
        xlApp.ActiveWindow.WindowState = savedWindowState
        ' Helper sheets whose name contains "MRCorrelation" or "MRCopulas" and whose A1 and B1 are
        ' both empty are deleted; alerts are switched off around Delete to suppress Excel's
        ' confirmation prompt.
        For Each activeWorksheet In activeBook.Worksheets
            If InStr(activeWorksheet.Name, "MRCorrelation") > 0 And activeWorksheet.Range("A1").Value Is Nothing And
                    activeWorksheet.Range("B1").Value Is Nothing Then
                xlApp.DisplayAlerts = False
                activeWorksheet.Delete()
                xlApp.DisplayAlerts = True
            End If
        Next
        For Each activeWorksheet In activeBook.Worksheets
            If InStr(activeWorksheet.Name, "MRCopulas") > 0 And activeWorksheet.Range("A1").Value Is Nothing And
                    activeWorksheet.Range("B1").Value Is Nothing Then
                xlApp.DisplayAlerts = False
                activeWorksheet.Delete()
                xlApp.DisplayAlerts = True
            End If
        Next

        ' Reporting, model emission and the saved copy all happen only when at least one report
        ' item was recorded.
        If reportModel.getDataSource().Count > 0 Then 'we loaded a report with at least 1 item
            If settings.getGenerateReport() Then
                Dim reporter As reportForm = New reportForm(reportModel)
                reporter.Show()
                reporter.TopMost = True
                ' The extra form lists wrong names and is placed below the report form using
                ' reporter.Bottom.
                If reportModel.reportListWrongNames.getSize() > 0 Then
                    Dim advancedForm = New ReportAdvancedForm(reportModel, reporter.Bottom)
                    advancedForm.Show()
                End If
            End If
            WorkbookCurrentIndex = 0
            Dim defaultReportName As String = GetLocalization.Invoke("Conversion report")
            If settings.getloadtoSheet() Then
                ' Existing sheet names are passed to Util.reportSheetName along with the report
                ' name and the localized default.
                Dim listCurrentSheets As New List(Of String)
                For Each activeWorksheet In activeBook.Worksheets
                    listCurrentSheets.Add(activeWorksheet.Name)
                Next
                activeWorksheet = activeBook.Worksheets.Add
                activeWorksheet.Name = Util.reportSheetName(settings.getReportName(), defaultReportName, listCurrentSheets)
                Try
                    ' Moves the report sheet to the end of the book; a failed move is ignored.
                    activeWorksheet.Move(After:=activeBook.Worksheets(activeBook.Worksheets.Count))
                Catch
                End Try
            End If

            If settings.getloadtoBook() Then
                Dim reportBook As Microsoft.Office.Interop.Excel.Workbook = xlApp.Workbooks.Add()
                Dim reportPath As String = Util.reportFolder(settings.getConvertedName(), activeBook.Path)
                ' The file name is chosen by Util.reportWorkbookName, given a check of which names
                ' already exist in reportPath.
                Dim reportWorkbookFile As String = Util.reportWorkbookName(settings.getReportName(), defaultReportName, Function(f) File.Exists(Path.Combine(reportPath, f)))
                reportBook.SaveAs(Path.Combine(reportPath, reportWorkbookFile))
                ' When both sheet and book output are on, activeWorksheet now points at the new
                ' book's sheet, so the rows below go there.
                activeWorksheet = reportBook.ActiveSheet
                activeWorksheet.Name = Util.reportSheetName(settings.getReportName(), defaultReportName, New String() {})
            End If

            If settings.getloadtoSheet() Or settings.getloadtoBook() Then
                Dim rangereport As Microsoft.Office.Interop.Excel.Range
                rangereport = activeWorksheet.Range("A1:E1")
                rangereport.Font.Bold = True
                rangereport.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                activeWorksheet.Range("A1").Value = GetLocalization.Invoke("Worksheet name")
                activeWorksheet.Range("B1").Value = GetLocalization.Invoke("Cell location")
                activeWorksheet.Range("C1").Value = GetLocalization.Invoke("Original")
                activeWorksheet.Range("D1").Value = GetLocalization.Invoke("Converted")
                activeWorksheet.Range("E1").Value = GetLocalization.Invoke("Conversion comments")

                activeWorksheet.Range("A1").ShrinkToFit = True
                ' Row i holds item i-2: with three items, rows 2, 3 and 4 receive items 0, 1 and 2
                ' under the header row.
                For i As Integer = 2 To reportModel.getDataSource.Count + 1
                    activeWorksheet.Range("A" & i.ToString()).Value = reportModel.getDataSource.Item(i - 2).worksheet
                    activeWorksheet.Range("B" & i.ToString()).Value = reportModel.getDataSource.Item(i - 2).cell
                    ' Mid from position 2 drops the first character of each formula, normally its
                    ' leading "=", so the text is stored as a value rather than evaluated.
                    activeWorksheet.Range("C" & i.ToString()).Value = Mid(reportModel.getDataSource.Item(i - 2).oldformula, 2)
                    activeWorksheet.Range("D" & i.ToString()).Value = Mid(reportModel.getDataSource.Item(i - 2).newformula, 2)
                    activeWorksheet.Range("E" & i.ToString()).Value = reportModel.getDataSource.Item(i - 2).comment
                Next

                activeWorksheet.Range("A:E").EntireColumn.AutoFit()
                ' Parent of the report sheet is the new workbook, saved to the path given in
                ' SaveAs above.
                If settings.getloadtoBook() Then activeWorksheet.Parent.Save()
            End If
            atRiskUtil.EmitAtRiskOptimizerModel(activeBook)

            'Save the converted book into a file it that has been provided by the user before the conversion.
            If settings.getConvertedName() <> "" Then
                Try
                    xlApp.DisplayAlerts = False
                    ' The copy is saved under the configured name plus "." plus extension, without
                    ' changing the open book; any error is shown in a message box.
                    activeBook.SaveCopyAs(settings.getConvertedName() & "." & settings.getConvertedExt())
                    xlApp.DisplayAlerts = True
                Catch exep As System.Exception
                    MsgBox(exep.Message)
                End Try
            End If
        End If

        xlApp.ScreenUpdating = True
    End Sub
    ''' <summary>
    ''' Maps an extension such as "xlsx" to Excel's XlFileFormat value; any other string, including
    ''' a different letter case, returns Nothing.
    ''' </summary>
    Public Function GetFileFormat(format As String)
        Select Case format
            Case "xls"
                GetFileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel8
            Case "xlsx"
                GetFileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook
            Case "xlsm"
                GetFileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled
            Case "xlsb"
                GetFileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel12
            Case Else
                GetFileFormat = Nothing
        End Select
    End Function
    ''' <summary>
    ''' Records in reportModel.reportListDuplicateNames each defined name of the master workbook
    ''' that was already seen. Example: names "Rate", "Tax", "Rate" add "Rate" once, when the second
    ''' "Rate" is reached.
    ''' </summary>
    Public Sub VerifyNamedRanges()
        Dim activeBook As Microsoft.Office.Interop.Excel.Workbook = excelData.getMasterWorkbook()
        Dim rangeName As String = ""
        Dim nameList As New StringMap
        For Each definedName As Excel.Name In activeBook.Names
            ' A name whose Name property throws is skipped and not counted.
            Try
                rangeName = definedName.Name
            Catch ex As System.Exception
                Continue For ' This name is not addressed to a range
            End Try
            If nameList.contains(rangeName) Then
                reportModel.reportListDuplicateNames.addElement(rangeName, rangeName)
            End If
            nameList.addElement(rangeName, rangeName)
        Next
    End Sub

End Class
