Imports ExcelImportExport.MainForm
Imports ExcelImportExport
Imports DevExpress.XtraEditors
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Partial Public Class CrystalBallUtil

    ' ------------------------------------------------------------------
    ' OPTIMIZER converter: read the whole model, then write:
    '   the decision variable cells (native CB definition removed),
    '   a hidden repository sheet and a hidden legacy sheet that both
    '   hold the optimizer model as JSON.
    ' ------------------------------------------------------------------

    Private Const OPT_NEW_FORMAT As Boolean = True
    ' Repository sheet name (VeryHidden).
    Private Const OPT_SHEET_NAME As String = "ModelRiskOptimizer"
    ' Legacy sheet name (Hidden).
    Private Const OPT_SHEET_NAME_OLD As String = "ModelRiskOptimizerOld"

    ' Repository sheet layout: marker in A1, header values in B1..D1 and A2,
    ' scenario name in B2, chunk count in C2; the JSON is written in
    ' 32000-char chunks down column E starting at row 1.
    Private Const OPT_REPO_MARKER As String = "MROPTREPO/2.0"
    Private Const OPT_REPO_SLOT_WIDTH As Integer = 1
    Private Const OPT_REPO_SCENARIO_NAME As String = "Converted"
    Private Const OPT_REPO_SLOT0_COL As Integer = 5   ' column E, 1-indexed
    ''' <summary>
    ''' A worksheet cell holds at most 32,767 characters, so the JSON is split below that limit. For
    ''' example, 70,000 chars become chunks of 32000, 32000 and 6000, and the count is 3.
    ''' </summary>
    Private Const OPT_CHUNK As Integer = 32000

    ' Per-model state (filled during read-whole, consumed during emit).
    Private optModel As CBOptModel

    Public Shared prefixname As String = "Lantario"
    Public Shared productname As String = "ModelRisk"

    Private excelData As ExcelData
    Private convertionSettings As ConvertionSettings
    Private xlApp As Microsoft.Office.Interop.Excel.Application
    Private reportModel As ReportModel
    Private convcount As Integer
    Private arguments As String

    Friend Shared Sub OptTrace(ByVal stage As String)
    End Sub

    Private Sub ResetOptimizerState()
        OptTrace("=================== ResetOptimizerState (new conversion) ===================")
        ' This must run before each conversion. optRptDecVars is Nothing until then, and without a
        ' reset, decisions from an earlier workbook would be emitted again.
        optRptDecVars = New List(Of RptDecVar)
        optModel = Nothing
    End Sub

    ' Read the whole model: decision list, objectives, constraints, requirements,
    ' and per-forecast spec limits. Failure here is recorded on optModel.Error.
    Private Sub ReadCBOptSetup()
        OptTrace("ReadCBOptSetup: ENTRY")
        optModel = New CBOptModel()
        Dim optSetup As Object = Nothing
        Try
            OptTrace("ReadCBOptSetup: before CreateObject(OptSetup)")
            optSetup = CreateObject("Decisioneering.CB.CBCOMDevKit.OptSetup")
            OptTrace("ReadCBOptSetup: OptSetup created")
            ' If the primary workbook cannot be set, the collections are still read from whatever
            ' workbook the COM object uses by default.
            Try
                optSetup.PrimaryWorkbook = excelData.getInputWorkbook().Name
                OptTrace("ReadCBOptSetup: PrimaryWorkbook set")
            Catch ex As Exception
                OptTrace("ReadCBOptSetup: PrimaryWorkbook FAILED: " & ex.Message)
            End Try

            ' Decisions
            OptTrace("ReadCBOptSetup: reading Decisions collection")
            ' A failure on any one decision ends this loop but not the read. Objectives,
            ' requirements and constraints are still read.
            Try
                For Each d In optSetup.Decisions
                    Dim dec As New CBOptDec()
                    dec.DisplayName = SafeStr(d.DisplayName)
                    dec.DecType = CInt(NDbl(d.DecisionType))
                    OptTrace("  DEC '" & dec.DisplayName & "' type=" & CStr(dec.DecType))
                    dec.Lb = NDbl(d.LowerBound)
                    dec.Ub = NDbl(d.UpperBound)
                    ' A step is read only for type 1 decisions. Other types keep the default, and
                    ' an unreadable step becomes 0.
                    If dec.DecType = 1 Then
                        Try
                            dec.Step = NDbl(d.Step)
                        Catch
                            dec.Step = 0
                        End Try
                    End If
                    optModel.Decisions.Add(dec)
                Next
            Catch ex As Exception
                OptTrace("ReadCBOptSetup: Decisions EXCEPTION: " & ex.Message)
            End Try
            OptTrace("ReadCBOptSetup: Decisions read = " & CStr(optModel.Decisions.Count))

            ' Objectives
            OptTrace("ReadCBOptSetup: reading Objectives collection")
            Try
                For Each o In optSetup.Objectives
                    Dim obj As New CBOptItem()
                    obj.DisplayName = SafeStr(o.DisplayName)
                    obj.ObjType = CInt(NDbl(o.ObjectiveType))
                    obj.Stat = CInt(NDbl(o.Statistic))
                    obj.SVal1 = NDbl(o.StatisticValue1)
                    obj.SVal2 = NDbl(o.StatisticValue2)
                    obj.TargetValue = NDbl(o.TargetValue)
                    obj.Equation = SafeStr(o.Equation)
                    obj.ForecastCell = ForecastCellAddr(o)
                    OptTrace("  OBJ '" & obj.DisplayName & "' fcell=" & obj.ForecastCell)
                    GetForecastSpecs(obj.ForecastCell, obj.SpecLsl, obj.SpecUsl, obj.SpecTarget)
                    optModel.Objectives.Add(obj)
                Next
            Catch ex As Exception
                OptTrace("ReadCBOptSetup: Objectives EXCEPTION: " & ex.Message)
            End Try
            OptTrace("ReadCBOptSetup: Objectives read = " & CStr(optModel.Objectives.Count))

            ' Requirements
            OptTrace("ReadCBOptSetup: reading Requirements collection")
            Try
                For Each r In optSetup.Requirements
                    Dim req As New CBOptItem()
                    req.DisplayName = SafeStr(r.DisplayName)
                    req.Stat = CInt(NDbl(r.Statistic))
                    req.SVal1 = NDbl(r.StatisticValue1)
                    req.SVal2 = NDbl(r.StatisticValue2)
                    req.Cond = CInt(NDbl(r.Condition))
                    req.CVal1 = NDbl(r.conditionValue1)
                    req.CVal2 = NDbl(r.conditionValue2)
                    req.Equation = SafeStr(r.Equation)
                    req.ForecastCell = ForecastCellAddr(r)
                    OptTrace("  REQ '" & req.DisplayName & "' fcell=" & req.ForecastCell)
                    GetForecastSpecs(req.ForecastCell, req.SpecLsl, req.SpecUsl, req.SpecTarget)
                    optModel.Requirements.Add(req)
                Next
            Catch ex As Exception
                OptTrace("ReadCBOptSetup: Requirements EXCEPTION: " & ex.Message)
            End Try
            OptTrace("ReadCBOptSetup: Requirements read = " & CStr(optModel.Requirements.Count))

            ' Constraints
            OptTrace("ReadCBOptSetup: reading Constraints collection")
            Try
                For Each c In optSetup.Constraints
                    Dim con As New CBOptItem()
                    con.DisplayName = SafeStr(c.DisplayName)
                    con.ConType = CInt(NDbl(c.ConstraintType))
                    con.Equation = SafeStr(c.Equation)
                    OptTrace("  CON '" & con.DisplayName & "' eq=" & con.Equation)
                    optModel.Constraints.Add(con)
                Next
            Catch ex As Exception
                OptTrace("ReadCBOptSetup: Constraints EXCEPTION: " & ex.Message)
            End Try
            OptTrace("ReadCBOptSetup: Constraints read = " & CStr(optModel.Constraints.Count))

            ' Ok is True even when a collection loop threw, because each loop catches its own
            ' exception and keeps the items read so far. Only failures outside those blocks, such
            ' as the COM object not being creatable, set Ok to False and record Error.
            optModel.Ok = True
            OptTrace("ReadCBOptSetup: OK (model read complete)")
        Catch ex As Exception
            optModel.Error = ex.Message
            optModel.Ok = False
            OptTrace("ReadCBOptSetup: OUTER EXCEPTION: " & ex.Message)
        Finally
            ' The release runs in Finally so the COM reference is freed on every path, and a
            ' failing release is ignored.
            If optSetup IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(optSetup)
                Catch
                End Try
            End If
            OptTrace("ReadCBOptSetup: EXIT")
        End Try
    End Sub

    ' Decvar writer: records the decision variable for the optimizer model,
    ' rewrites the cell content and removes the native CB definition so the
    ' cell becomes a plain constant.
    Private Sub CreateMRdecvarNewFormat(ByVal map As StringMap, ByVal decvarMap As StringMap, ByVal referenceMap As StringMap)
        Dim wsname As String = SafeStr(map.findElement("wsname"))
        Dim wbname As String = SafeStr(map.findElement("wbname"))
        Dim celAdd As String = SafeStr(decvarMap.findElement("cell"))
        Dim varName As String = StripQuotes(SafeStr(decvarMap.findElement("name")))

        ' Record metadata for the OptModel.
        Dim rd As New RptDecVar()
        rd.Name = varName
        rd.Sheet = wsname
        rd.CellA1 = celAdd
        rd.TypeStr = SafeStr(decvarMap.findElement("type"))
        rd.LowStr = SafeStr(decvarMap.findElement("lowBound"))
        rd.HighStr = SafeStr(decvarMap.findElement("highBound"))
        rd.StepStr = SafeStr(decvarMap.findElement("stepsize"))
        optRptDecVars.Add(rd)

        OptTrace("CreateMRdecvarNewFormat: '" & varName & "' cell=" & wsname & "!" & celAdd & " type=" & rd.TypeStr)
        ' The raw content is read once, before the cell is rewritten, and the same value is passed
        ' to removeCBContent.
        Dim tagContent As String = getRawCellContent(wbname, wsname, celAdd)
        setRawCellContent(wbname, wsname, celAdd, tagContent, "Decision variable (new optimizer format)")
        OptTrace("CreateMRdecvarNewFormat: before removeCBContent " & celAdd)
        removeCBContent(wbname, wsname, celAdd, tagContent)
        OptTrace("CreateMRdecvarNewFormat: done " & celAdd)
    End Sub

    ' Builds the optimizer JSON and writes it to the hidden repository sheet
    ' and the hidden legacy sheet. Nothing is written when there are no
    ' decision variables or the JSON is empty.
    Private Sub EmitOptimizerSheet()
        OptTrace("EmitOptimizerSheet: ENTRY decvars=" & CStr(optRptDecVars.Count))
        ' optRptDecVars is filled only by CreateMRdecvarNewFormat, so a workbook without decision
        ' cells gets no optimizer sheets at all.
        If optRptDecVars.Count = 0 Then
            OptTrace("EmitOptimizerSheet: no decvars, skip")
            Return
        End If
        Dim wb As Workbook = excelData.getInputWorkbook()
        OptTrace("EmitOptimizerSheet: building JSON")
        Dim json As String = BuildOptimizerJson(wb)
        OptTrace("EmitOptimizerSheet: JSON built, len=" & CStr(If(json Is Nothing, 0, json.Length)))
        If json Is Nothing OrElse json.Length = 0 Then
            Return
        End If
        Try
            ' Activate the workbook so the sheets are added to it.
            wb.Activate()
            OptTrace("EmitOptimizerSheet: writing hidden sheets")
            ' Both sheets receive the same JSON. An exception in the repository write skips the
            ' legacy write and is caught below, so the conversion continues without the sheets
            ' and the user is told.
            WriteRepositorySheet(wb, json)
            WriteLegacySheet(wb, json)
            OptTrace("EmitOptimizerSheet: DONE")
        Catch ex As Exception
            OptTrace("EmitOptimizerSheet: EXCEPTION: " & ex.Message)
            MsgBox(ex.Message)
        End Try
    End Sub

    ' Repository sheet: header cells plus the JSON chunks in column E.
    Private Sub WriteRepositorySheet(ByVal wb As Workbook, ByVal json As String)
        Dim ws As Worksheet = EnsureSheet(wb, OPT_SHEET_NAME)
        ' Clearing first removes chunks left from an earlier, longer JSON that would otherwise sit
        ' below the new chunk count.
        ws.Cells.Clear()
        Dim used As Integer = WriteJsonChunks(ws, OPT_REPO_SLOT0_COL, json)
        SetTextCell(ws, 1, 1, OPT_REPO_MARKER)
        ws.Cells(1, 2).Value = 0
        ws.Cells(1, 3).Value = OPT_REPO_SLOT_WIDTH
        ws.Cells(1, 4).Value = 1
        ws.Cells(2, 1).Value = 1
        SetTextCell(ws, 2, 2, OPT_REPO_SCENARIO_NAME)  ' B2 scenario name
        ' C2: number of JSON chunks.
        ws.Cells(2, 3).Value = used
        ' VeryHidden sheets cannot be unhidden from the Excel interface, only through code. If
        ' hiding fails, the sheet stays visible and its data remains.
        Try : ws.Visible = XlSheetVisibility.xlSheetVeryHidden : Catch : End Try
        OptTrace("EmitOptimizerSheet: repository sheet written (chunks=" & CStr(used) & ")")
    End Sub

    ' Legacy sheet: the same JSON in column A, chunk count in B1.
    Private Sub WriteLegacySheet(ByVal wb As Workbook, ByVal json As String)
        Dim ws As Worksheet = EnsureSheet(wb, OPT_SHEET_NAME_OLD)
        ws.Cells.Clear()
        Dim used As Integer = WriteJsonChunks(ws, 1, json)
        ' On the legacy sheet the chunks occupy column A, so the count goes in B1 without
        ' overlapping them.
        ws.Cells(1, 2).Value = used
        Try : ws.Visible = XlSheetVisibility.xlSheetHidden : Catch : End Try
        OptTrace("EmitOptimizerSheet: legacy sheet written (chunks=" & CStr(used) & ")")
    End Sub

    ' Writes `json` down `col` in 32000-char chunks starting at row 1 and
    ' returns the number of chunks (at least 1).
    Private Function WriteJsonChunks(ByVal ws As Worksheet, ByVal col As Integer, ByVal json As String) As Integer
        Dim total As Integer = json.Length
        Dim idx As Integer = 0, rowIdx As Integer = 1
        While idx < total
            Dim n As Integer = Math.Min(OPT_CHUNK, total - idx)
            SetTextCell(ws, rowIdx, col, json.Substring(idx, n))
            idx += n
            rowIdx += 1
        End While
        ' An empty string skips the loop, so one empty cell is written and 1 is returned, which
        ' keeps the stored count at least 1. EmitOptimizerSheet already returns before reaching
        ' this with empty JSON.
        If rowIdx = 1 Then
            SetTextCell(ws, 1, col, json)
            rowIdx = 2
        End If
        Return rowIdx - 1
    End Function

    Private Sub SetTextCell(ByVal ws As Worksheet, ByVal row As Integer, ByVal col As Integer, ByVal s As String)
        Dim cell As Range = ws.Cells(row, col)
        ' The Text format is applied before the value so Excel stores each chunk as a literal
        ' string instead of parsing it as a number, date or formula. If setting the format fails,
        ' the value is still written.
        Try : cell.NumberFormat = "@" : Catch : End Try
        cell.Value = s
    End Sub

    Private Function EnsureSheet(ByVal wb As Workbook, ByVal sheetName As String) As Worksheet
        ' An existing sheet is reused, so converting the same workbook again overwrites it instead
        ' of adding a duplicate name.
        If WorksheetExists(wb, sheetName) Then
            Return wb.Sheets(sheetName)
        End If
        Dim ws As Worksheet = wb.Sheets.Add()
        ws.Name = sheetName
        Return ws
    End Function

End Class
