' Converts the active workbook's Crystal Ball model and reports on the result.
' startCrystalBallConversion checks that Crystal Ball is running and turns off screen updating. It
' records the active workbook as the input workbook, then runs prepareReport,
' convertAllCBFunctions, parsereport and removeReportSheet in that order, with the input window
' minimized. prepareReport runs a small simulation through the CBDevKit add-in, builds the report
' settings, then reads the optimizer setup. When the report model holds rows, the results can be
' shown in forms and written to a new sheet, a new workbook or both, and the converted workbook is
' saved under the configured name.
Imports excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop


Partial Public Class CrystalBallUtil

    Sub startCrystalBallConversion()
        excelData.setConversionReportName("tmpCBReport")

        ' Returns before any Excel display setting is changed, so leaving early keeps the status
        ' bar and screen updating as they were.
        If (Not isCBRunning()) Then
            MsgBox(Launcher.GetLocalization("Crystal Ball must be running in order to convert models to " & productname & ". Start Crystal Ball and try again"), vbInformation)
            Exit Sub
        End If

        ' Both settings are switched back on only at the very end, after the report and the save.
        xlApp.DisplayStatusBar = False
        xlApp.ScreenUpdating = False

        OptTrace("startCrystalBallConversion: ENTRY (CB running check passed)")
        excelData.setInputWorkbook(xlApp.ActiveWorkbook)
        ' The window state is kept so the input window can be minimized during conversion and put
        ' back once removeReportSheet returns.
        Dim wState As excel.XlWindowState = xlApp.ActiveWindow.WindowState
        xlApp.ActiveWindow.WindowState = excel.XlWindowState.xlMinimized
        OptTrace("startCrystalBallConversion: -> prepareReport")
        Call prepareReport()
        OptTrace("startCrystalBallConversion: prepareReport done -> convertAllCBFunctions")
        Call convertAllCBFunctions()
        OptTrace("startCrystalBallConversion: convertAllCBFunctions done -> parsereport")
        ' Unused correlation sheets are removed only when parsereport returns True.
        If parsereport() Then
            Call removeUnusedCorrelationSheets()
        End If
        OptTrace("startCrystalBallConversion: parsereport done -> removeReportSheet")
        Call removeReportSheet()
        OptTrace("startCrystalBallConversion: DONE")

        xlApp.ActiveWindow.WindowState = wState
        Dim new_wb As excel.Workbook = excelData.getInputWorkbook()
        ' With no report rows there are no forms, no report sheet and no save; only the status bar
        ' and screen updating are restored.
        If reportModel.getDataSource.Count > 0 Then

            If convertionSettings.getGenerateReport() Then
                Dim report As New reportForm(reportModel)
                report.Show()
                ' The advanced form gets the first form's Bottom coordinate, so it is placed
                ' relative to that form.
                If (reportModel.reportListWrongNames.getSize > 0) Then
                    Dim advancedReport As New ReportAdvancedForm(reportModel, report.Bottom)
                    advancedReport.Show()
                End If
            End If

            Dim i As Integer = 0
            Dim newsheet As excel.Worksheet
            Dim newreportname As String = Launcher.GetLocalization("Conversion report")
            If convertionSettings.getloadtoSheet() Then
                ' The names are gathered before Add, so the list holds only the sheets that
                ' existed before the report sheet.
                Dim sheetnames As New List(Of String)
                For Each varSheet As excel.Worksheet In new_wb.Worksheets
                    sheetnames.Add(varSheet.Name)
                Next
                newsheet = new_wb.Worksheets.Add()
                newsheet.Name = Util.reportSheetName(convertionSettings.getReportName(), newreportname, sheetnames)
            End If

            ' newsheet is assigned only in these two branches. When both settings are on, this
            ' branch replaces it, so the rows go to the new workbook's sheet and the sheet added
            ' to the input workbook stays empty.
            If convertionSettings.getloadtoBook() Then
                Dim newbook As excel.workbook = xlApp.Workbooks.Add()
                Dim reportfoldername As String = Util.reportFolder(convertionSettings.getConvertedName(), new_wb.Path)
                ' The lambda tells reportWorkbookName whether a candidate file name already exists
                ' in the report folder.
                Dim reportfilename As String = Util.reportWorkbookName(convertionSettings.getReportName(), newreportname, Function(x As String) (IO.File.Exists(IO.Path.Combine(reportfoldername, x))))
                newbook.SaveAs(IO.Path.Combine(reportfoldername, reportfilename))
                newsheet = newbook.ActiveSheet()
                ' An empty array is passed because a brand-new workbook has no existing names to
                ' check against.
                newsheet.Name = Util.reportSheetName(convertionSettings.getReportName(), newreportname, New String() {})
            End If

            If convertionSettings.getloadtoSheet() Or convertionSettings.getloadtoBook() Then
                With newsheet
                    With .Range("A1:E1")
                        .Font.Bold = True
                        .HorizontalAlignment = excel.XlHAlign.xlHAlignCenter
                    End With
                    .Range("A1").Value = Launcher.GetLocalization("Worksheet name")
                    .Range("B1").Value = Launcher.GetLocalization("Cell location")
                    .Range("C1").Value = Launcher.GetLocalization("Original")
                    .Range("D1").Value = Launcher.GetLocalization("Converted")
                    .Range("E1").Value = Launcher.GetLocalization("Conversion comments")
                    .Range("A1").ShrinkToFit = True
                    ' Row 1 holds the headers, so data item k lands in row k+2. For example, three
                    ' items fill rows 2 to 4.
                    For i = 2 To reportModel.getDataSource.Count + 1
                        .Range("A" & i.ToString()).Value = reportModel.getDataSource(i - 2).worksheet()
                        .Range("B" & i.ToString()).Value = reportModel.getDataSource(i - 2).cell()
                        ' Mid from position 1 returns the whole string.
                        .Range("C" & i.ToString()).Value = Mid(reportModel.getDataSource(i - 2).oldformula(), 1)
                        If reportModel.getDataSource(i - 2).converted Then
                            ' Converted formulas lose their leading "=" here; a decision variable's
                            ' value has none and is shown whole.
                            .Range("D" & i.ToString()).Value = Mid(reportModel.getDataSource(i - 2).newformula(), If(reportModel.getDataSource(i - 2).newformula().StartsWith("="), 2, 1))
                        Else
                            .Range("D" & i.ToString()).Value = Mid(reportModel.getDataSource(i - 2).newformula(), 1)
                        End If
                        .Range("E" & i.ToString()).Value = reportModel.getDataSource(i - 2).comment()
                    Next
                    .Range("A:E").EntireColumn.AutoFit()
                    ' Only the new report workbook is saved here; the input workbook is saved
                    ' further down under the converted name.
                    If convertionSettings.getloadtoBook() Then .Parent.Save()
                End With
            End If

            ' Resets the simulation started in runSmallSimulation before the converted workbook is
            ' saved.
            xlApp.Run("'CBDevKit.xla'!cb.ResetND")

            ' An empty converted name skips saving. Otherwise the path is the name, a dot and the
            ' extension, so "Model" and "xlsx" give "Model.xlsx".
            If (convertionSettings.getConvertedName() <> "") Then
                Try
                    ' Alerts are off during SaveAs so no overwrite prompt appears, and they are
                    ' turned back on in both the success and the failure path.
                    xlApp.DisplayAlerts = False
                    new_wb.SaveAs(convertionSettings.getConvertedName() & "." & convertionSettings.getConvertedExt())
                    xlApp.DisplayAlerts = True
                Catch ex As Exception
                    xlApp.DisplayAlerts = True
                    MsgBox(ex.Message)
                End Try
            End If


        End If
        xlApp.DisplayStatusBar = True
        ' The count follows the localized label directly, with no space added.
        xlApp.StatusBar = Launcher.GetLocalization("Number of converted cells:") & convcount.ToString()
        xlApp.ScreenUpdating = True

    End Sub

    Sub prepareReport()
        excelData.getInputWorkbook().Activate()
        ' The optimizer state is cleared first so that ReadCBOptSetup, the last step, starts from
        ' a reset state.
        ResetOptimizerState()
        OptTrace("prepareReport: -> runSmallSimulation")
        ' The simulation runs before prepareReportSettings, which produces the report that the
        ' later steps parse.
        Call runSmallSimulation()
        OptTrace("prepareReport: runSmallSimulation done -> prepareReportSettings")
        Call prepareReportSettings()
        OptTrace("prepareReport: prepareReportSettings done (report generated) -> ReadCBOptSetup")
        ReadCBOptSetup()
        OptTrace("prepareReport: ReadCBOptSetup returned")

    End Sub

    Sub runSmallSimulation()
        xlApp.Run("'CBDevKit.xla'!cb.ResetND")
        ' 2 goes as the first argument, the second is omitted, and True goes as the third;
        ' CheckData runs only after the simulation call returns.
        xlApp.Run("'CBDevKit.xla'!cb.Simulation", 2, , True)
        xlApp.Run("'CBDevKit.xla'!cb.CheckData")
    End Sub

End Class
