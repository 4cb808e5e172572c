Imports Microsoft.Office.Interop

Partial Public Class AtRiskUtil

    ''' <summary>
    ''' Builds the whole model document by string concatenation, in a fixed key order. The
    ''' frontier, settings and stop objects are always present, and the objectives array holds
    ''' at most one entry.
    ''' </summary>
    Private Function BuildAtRiskOptimizerJson(ByVal m As ARModel) As String
        Dim sb As New System.Text.StringBuilder()

        ' Variables (adjustables/decisions).
        Dim varJsons As New List(Of String)
        For Each v In m.Vars
            Dim sb2 As New System.Text.StringBuilder()
            sb2.Append("{")
            sb2.Append(JKeyCell("cell", v.Sheet, v.Row0, v.Col0))
            sb2.Append(",")
            ' Integers and the helpers' numbers are written with the invariant culture, so the
            ' JSON never holds locale-specific formatting.
            sb2.Append(JKey("type")).Append(v.VType.ToString(System.Globalization.CultureInfo.InvariantCulture))
            sb2.Append(",")
            sb2.Append(JKey("min")).Append(JNum(v.Vmin))
            sb2.Append(",")
            sb2.Append(JKey("max")).Append(JNum(v.Vmax))
            sb2.Append(",")
            ' Bounds held by cell references are emitted as cell references so values
            ' stay live in ModelRisk and future model sensitivity is preserved.
            If v.MinRef.Length > 0 Then
                sb2.Append(JKeyCellFromA1("minCell", v.MinRef))
                ' Each optional key carries its own trailing comma. The groupIndex key that
                ' always follows keeps the object valid JSON.
                sb2.Append(",")
            End If
            If v.MaxRef.Length > 0 Then
                sb2.Append(JKeyCellFromA1("maxCell", v.MaxRef))
                sb2.Append(",")
            End If
            ' Discretisation step, only emitted for real variables (VType 2)
            ' that carry a non-zero step.
            If v.VType = 2 AndAlso v.VStep <> 0.0 Then
                sb2.Append(JKey("step")).Append(JNum(v.VStep))
                sb2.Append(",")
            End If
            sb2.Append(JKey("groupIndex")).Append(v.GroupIndex.ToString(System.Globalization.CultureInfo.InvariantCulture))
            sb2.Append(",")
            sb2.Append(JKey("label")).Append(JStr(Trunc(v.Label, 60)))
            sb2.Append(",")
            ' Solver Ref (list) — emitted as a cell reference when the
            ' discrete set is held in a cell/name so its range stays
            ' live in ModelRisk.  The inline "discreteSet" array below is
            ' the resolved copy.
            If v.ValueListRef.Length > 0 Then
                sb2.Append(JKey("discreteSetRef")).Append(JStr(NormRef(v.ValueListRef)))
                sb2.Append(",")
            End If
            ' discreteSet is always present. It is an empty array when the variable has no
            ' value list.
            sb2.Append(JKey("discreteSet")).Append("[")
            For k As Integer = 0 To v.ValueList.Count - 1
                If k > 0 Then sb2.Append(",")
                sb2.Append(JNum(v.ValueList(k)))
            Next
            sb2.Append("]")
            sb2.Append("}")
            varJsons.Add(sb2.ToString())
        Next

        ' Groups (with the variables that belong to each).
        ' Budget/project options are not read from the source, so budget
        ' tolerance and project max items are emitted as 0.
        Dim groupJsons As New List(Of String)
        For Each g In m.Groups
            Dim sb3 As New System.Text.StringBuilder()
            sb3.Append("{")
            sb3.Append(JKey("name")).Append(JStr(Trunc(g.Name, 60)))
            sb3.Append(",")
            sb3.Append(JKey("method")).Append(g.Method.ToString(System.Globalization.CultureInfo.InvariantCulture))
            sb3.Append(",")
            ' The literal includes the comma that separates it from the next key.
            sb3.Append(JKey("budgetTolerance")).Append("0,")
            sb3.Append(JKey("projectMaxItems")).Append("0,")
            sb3.Append(JKey("scheduleSlotCount")).Append(g.SlotCount.ToString(System.Globalization.CultureInfo.InvariantCulture))
            sb3.Append(",")
            sb3.Append(JKey("varIdx")).Append("[")
            For k As Integer = 0 To g.VarIdx.Count - 1
                If k > 0 Then sb3.Append(",")
                sb3.Append(g.VarIdx(k).ToString(System.Globalization.CultureInfo.InvariantCulture))
            Next
            sb3.Append("],")
            sb3.Append(JKey("precedences")).Append("[]")
            sb3.Append("}")
            groupJsons.Add(sb3.ToString())
        Next

        ' The single objective (if any).
        Dim objJson As String = ""
        If m.ObjHasCell Then
            Dim so As New System.Text.StringBuilder()
            so.Append("{")
            so.Append(JKey("name")).Append(JStr("Objective"))
            so.Append(",")
            so.Append(JKeyCell("cell", m.ObjSheet, m.ObjRow0, m.ObjCol0))
            so.Append(",")
            so.Append(JKey("stat")).Append("{")
            so.Append(JKey("kind")).Append(m.ObjStat.ToString(System.Globalization.CultureInfo.InvariantCulture))
            so.Append(",")
            so.Append(JKey("param1")).Append(JNum(m.ObjParam))
            so.Append(",")
            ' The objective's second parameter is always 0.
            so.Append(JKey("param2")).Append("0")
            ' Six Sigma detail keys (function, limits and extra) when the
            ' simulation objective is a Six Sigma output.
            AppendSixSigmaKeys(so, m.ObjStat, m.ObjSSFunc, m.ObjSSLower, _
                               m.ObjSSUpper, m.ObjSSExtra, m.ObjSSLowerRef, _
                               m.ObjSSUpperRef, m.ObjSSExtraRef)
            so.Append("},")
            so.Append(JKey("mode")).Append(m.ObjMode.ToString(System.Globalization.CultureInfo.InvariantCulture))
            so.Append(",")
            so.Append(JKey("targetValue")).Append(JNum(m.ObjTarget))
            so.Append("}")
            objJson = so.ToString()
        End If

        ' Constraints ("Use for EF" → frontier).
        Dim conJsons As New List(Of String)
        ' -1 means no frontier. The frontier object is still emitted, with sweptIndex -1, lo
        ' and hi 0, and nPoints 0.
        Dim frontierIdx As Integer = -1
        Dim fLo As Double = 0.0, fHi As Double = 0.0
        Dim fN As Integer = 0
        For Each c In m.Cons
            ' idx is taken before the Add, so it equals this constraint's position in the
            ' emitted constraints array.
            Dim idx As Integer = conJsons.Count
            If c.UseEF Then
                ' Only one constraint can drive the frontier.
                If frontierIdx < 0 Then
                    frontierIdx = idx
                    fLo = c.EfLo : fHi = c.EfHi : fN = c.EfN
                    ' The swept constraint starts at the frontier's lower
                    ' bound, without a cell reference.
                    c.RhsA = c.EfLo : c.RhsARef = ""
                Else
                    CrystalBallUtil.OptTrace("AtRisk: more than one constraint flagged for Efficient Frontier; keeping the first and ignoring '" & c.Name & "'")
                End If
            End If
            conJsons.Add(ConstraintJsonAR(c))
        Next
        ' If the sweep was requested but no constraint flagged, the frontier is
        ' dropped — say so instead of silently converting as a standard run.
        If m.AnalysisEF AndAlso frontierIdx < 0 Then
            CrystalBallUtil.OptTrace("AtRisk: analysis type is Efficient Frontier but no constraint carries 'Use for EF'; converted as a standard run")
        End If

        ' Emit the envelope.
        sb.Append("{")
        sb.Append(JKey("format_version")).Append(JStr("1.0"))
        sb.Append(",")
        ' No workbook-scope model name in the source; leave it empty.
        sb.Append(JKey("model")).Append(JStr(""))
        sb.Append(",")
        sb.Append(JKey("settings")).Append(BuildSettingsJsonAR(m))
        sb.Append(",")
        sb.Append(JKey("stop")).Append(BuildStopJsonAR(m))
        sb.Append(",")
        ' The adj object holds both variables and groups. Its brace closes on the groups line.
        sb.Append(JKey("adj")).Append("{").Append(JKey("variables")).Append("[").Append(String.Join(",", varJsons.ToArray())).Append("],")
        sb.Append(JKey("groups")).Append("[").Append(String.Join(",", groupJsons.ToArray())).Append("]}")
        sb.Append(",")
        sb.Append(JKey("objectives")).Append("[")
        ' Without an objective cell the array stays empty.
        If objJson.Length > 0 Then sb.Append(objJson)
        sb.Append("],")
        sb.Append(JKey("constraints")).Append("[").Append(String.Join(",", conJsons.ToArray())).Append("],")
        sb.Append(JKey("frontier")).Append("{")
        sb.Append(JKey("sweptIndex")).Append(frontierIdx.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        sb.Append(JKey("lo")).Append(JNum(fLo))
        sb.Append(",")
        sb.Append(JKey("hi")).Append(JNum(fHi))
        sb.Append(",")
        sb.Append(JKey("nPoints")).Append(fN.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append("}")
        sb.Append("}")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Emit the Six Sigma detail keys (ssFunc/ssLower/ssUpper/ssExtra) when the
    ''' statistic is a Six Sigma output, plus cell references for the limits
    ''' and extra value when they are held in cells.
    ''' </summary>
    Private Shared Sub AppendSixSigmaKeys(ByVal sb As System.Text.StringBuilder, _
                                          ByVal kind As Integer, _
                                          ByVal fn As Integer, _
                                          ByVal lo As Double, ByVal up As Double, _
                                          ByVal ex As Double, _
                                          ByVal loRef As String, ByVal upRef As String, _
                                          ByVal exRef As String)
        If kind <> 24 Then Exit Sub  ' OUTPUT_SIX_SIGMA
        ' The leading comma is needed because the caller's param2 has no trailing comma. These
        ' keys land inside the stat object, before its closing brace.
        sb.Append(",")
        ' A negative function code is written as 0.
        sb.Append(JKey("ssFunc")).Append((If(fn < 0, 0, fn)).ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        sb.Append(JKey("ssLower")).Append(JNum(lo))
        sb.Append(",")
        sb.Append(JKey("ssUpper")).Append(JNum(up))
        sb.Append(",")
        sb.Append(JKey("ssExtra")).Append(JNum(ex))
        If loRef.Length > 0 Then
            sb.Append(",")
            sb.Append(JKeyCellFromA1("ssLowerCell", loRef))
        End If
        If upRef.Length > 0 Then
            sb.Append(",")
            sb.Append(JKeyCellFromA1("ssUpperCell", upRef))
        End If
        If exRef.Length > 0 Then
            sb.Append(",")
            sb.Append(JKeyCellFromA1("ssExtraCell", exRef))
        End If
    End Sub

    Private Shared Function ConstraintJsonAR(ByVal c As ARCon) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append("{")
        sb.Append(JKey("name")).Append(JStr(c.Name))
        sb.Append(",")
        sb.Append(JKeyCell("cell", c.Sheet, c.Row0, c.Col0))
        sb.Append(",")
        sb.Append(JKey("stat")).Append("{")
        sb.Append(JKey("kind")).Append(c.StatKind.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        sb.Append(JKey("param1")).Append(JNum(c.Param1))
        sb.Append(",")
        sb.Append(JKey("param2")).Append(JNum(c.Param2))
        ' Six Sigma detail keys when the statistic is a Six Sigma output.
        AppendSixSigmaKeys(sb, c.StatKind, c.SSFunc, c.SSLower, c.SSUpper, _
                           c.SSExtra, c.SSLowerRef, c.SSUpperRef, _
                           c.SSExtraRef)
        sb.Append("},")
        sb.Append(JKey("op")).Append(c.Op.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        sb.Append(JKey("rhsA")).Append(JNum(c.RhsA))
        sb.Append(",")
        sb.Append(JKey("rhsB")).Append(JNum(c.RhsB))
        sb.Append(",")
        ' Cell references (from the constraint's formula) so rhsA and rhsB
        ' stay live in ModelRisk and track model sensitivity.
        If c.RhsARef.Length > 0 Then
            sb.Append(JKeyCellFromA1("rhsACell", c.RhsARef))
            ' As with the variables, the optional keys end with a comma because formulaCellRef
            ' always follows.
            sb.Append(",")
        End If
        If c.RhsBRef.Length > 0 Then
            sb.Append(JKeyCellFromA1("rhsBCell", c.RhsBRef))
            sb.Append(",")
        End If
        sb.Append(JKey("formulaCellRef")).Append(JStr(c.FormulaCellRef))
        sb.Append(",")
        ' type: 0=Hard, 1=Soft
        sb.Append(JKey("type")).Append(If(c.IsSoft, "1", "0"))
        sb.Append(",")
        sb.Append(JKey("softWeight")).Append(JNum(c.SoftWeight))
        sb.Append(",")
        sb.Append(JKey("penaltyKind")).Append(c.PenaltyKind.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        ' evalTime: 1 = during simulation; 2 = end of simulation.
        sb.Append(JKey("evalTime")).Append(If(c.ScopeSample, "1,", "2,"))
        ' scopeSample is only written when true. evalTime carries the same information in both
        ' cases.
        If c.ScopeSample Then
            sb.Append(JKey("scopeSample")).Append("true,")
        End If
        ' "satisfaction probability" tolerance percent — not modelled.
        sb.Append(JKey("sixSigma")).Append("0,")
        sb.Append(JKey("precision")).Append(JNum(c.Precision))
        sb.Append("}")
        Return sb.ToString()
    End Function

    Private Shared Function BuildSettingsJsonAR(ByVal m As ARModel) As String
        Dim sb As New System.Text.StringBuilder()
        ' A converted @RISK optimization is simulation-based: engineKind 0.
        sb.Append("{")
        sb.Append(JKey("engineKind")).Append("0,")
        sb.Append(JKey("optimizationType")).Append("0,")
        sb.Append(JKey("useTurboSimulation")).Append("true,")
        ' Common Random Numbers, the CRN seed and "Use random seed" come
        ' from the model.
        sb.Append(JKey("useCRN")).Append(If(m.UseCRN, "true", "false"))
        sb.Append(",")
        sb.Append(JKey("crnSeed")).Append(m.CrnSeed.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        sb.Append(JKey("useRandomSeed")).Append(If(m.UseRandomSeed, "true", "false"))
        sb.Append(",")
        sb.Append(JKey("useFixedTwister")).Append("false,")
        ' Preflight is always enabled.
        sb.Append(JKey("preFlightEnabled")).Append("true,")
        ' Simulation-count setup.
        sb.Append(JKey("deterministicSamples")).Append("1,")
        sb.Append(JKey("samplingType")).Append("3,")
        sb.Append(JKey("userSamples")).Append(m.Samples.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        ' Reproducible sampling range — not modelled as distinct from Stochastic.
        sb.Append(JKey("repMin")).Append(m.Samples.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        sb.Append(JKey("repMax")).Append(m.Samples.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append("}")
        Return sb.ToString()
    End Function

    Private Shared Function BuildStopJsonAR(ByVal m As ARModel) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append("{")
        sb.Append(JKey("maxIterations")).Append(m.MaxIterations.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        sb.Append(JKey("maxTimeSeconds")).Append(m.MaxTimeSeconds.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        ' Parameter tolerance: the ModelRiskOptimizer default.
        sb.Append(JKey("parameterTolerance")).Append("0.0001,")
        sb.Append(JKey("toleranceUnit")).Append("0,")
        sb.Append(JKey("stagnationTrials")).Append(m.StagnationTrials.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sb.Append(",")
        sb.Append(JKey("stagnationDeviation")).Append(JNum(m.StagnationDeviation))
        sb.Append(",")
        ' Stagnation deviation unit: 0.
        sb.Append(JKey("stagnationUnit")).Append("0,")
        sb.Append(JKey("stopOnError")).Append(If(m.StopOnError, "true", "false"))
        sb.Append(",")
        ' No formula-driven stop is converted.
        sb.Append(JKey("stopFormulaEnabled")).Append("false,")
        sb.Append(JKey("stopFormulaRef")).Append(JStr(""))
        sb.Append("}")
        Return sb.ToString()
    End Function

#Region "ARopt! sheet writing"

    ''' <summary>
    ''' Writes the document to the repository sheet as a single scenario. The anchor block holds
    ''' the marker, the current/first/last scenario indexes, the next free scenario, and the
    ''' scenario's name and chunk count.
    ''' </summary>
    Private Sub ARWriteRepositorySheet(ByVal wb As Excel.Workbook, ByVal json As String)
        Dim ws As Excel.Worksheet = AREnsureSheet(wb, AROPT_SHEET_NAME)
        ' Clearing first means a shorter document leaves no stale chunks behind from an
        ' earlier, longer one.
        ws.Cells.Clear()
        ' Chunks go down column E from row 1. They share rows with the anchor block in columns
        ' A to D but never overwrite it.
        Dim nChunks As Integer = ARWriteJsonChunks(ws, AROPT_REPO_SLOT0_COL, json)

        ' Repository anchor block at A1..D2.
        ARSetTextCell(ws, 1, 1, AROPT_REPO_MARKER)  ' A1 marker
        CType(ws.Cells(1, 2), Excel.Range).Value = 0                   ' Current
        CType(ws.Cells(1, 3), Excel.Range).Value = 1                   ' First
        CType(ws.Cells(1, 4), Excel.Range).Value = 1                   ' Last
        CType(ws.Cells(2, 1), Excel.Range).Value = 1                   ' A2 next free scenario

        ARSetTextCell(ws, 2, 2, AROPT_REPO_SCENARIO_NAME)
        CType(ws.Cells(2, 3), Excel.Range).Value = nChunks

        Try
            ' Very hidden sheets do not appear in Excel's unhide list. If this fails, the
            ' sheet stays visible.
            ws.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Legacy layout: chunks down column A from row 1, with the chunk count in B1.
    ''' </summary>
    Private Sub ARWriteLegacySheet(ByVal wb As Excel.Workbook, ByVal json As String)
        Dim ws As Excel.Worksheet = AREnsureSheet(wb, AROPT_SHEET_NAME_OLD)
        ws.Cells.Clear()
        Dim nChunks As Integer = ARWriteJsonChunks(ws, 1, json)
        CType(ws.Cells(1, 2), Excel.Range).Value = nChunks
        Try
            ws.Visible = Excel.XlSheetVisibility.xlSheetHidden
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of rows written, which is always at least 1.
    ''' </summary>
    Private Function ARWriteJsonChunks(ByVal ws As Excel.Worksheet, ByVal col As Integer, ByVal json As String) As Integer
        Dim total As Integer = json.Length
        Dim row As Integer = 0
        Dim pos As Integer = 0
        While pos < total
            Dim take As Integer = Math.Min(AROPT_CHUNK, total - pos)
            Dim segment As String = json.Substring(pos, take)
            ARSetTextCell(ws, row + 1, col, segment)
            pos += take : row += 1
        End While
        ' An empty document still takes one cell, so the stored chunk count is never 0.
        If row = 0 Then
            ARSetTextCell(ws, 1, col, json)
            row = 1
        End If
        Return row
    End Function

    Private Sub ARSetTextCell(ByVal ws As Excel.Worksheet, ByVal row As Integer, ByVal col As Integer, ByVal s As String)
        Dim r As Excel.Range = CType(ws.Cells(row, col), Excel.Range)
        Try
            ' Text format keeps Excel from turning a segment into a number, date or formula,
            ' for example one that starts with "=" or holds only digits. If setting the format
            ' fails, the value is still written.
            r.NumberFormat = "@"
        Catch
        End Try
        r.Value = s
    End Sub

    Private Function AREnsureSheet(ByVal wb As Excel.Workbook, ByVal sheetName As String) As Excel.Worksheet
        For Each objWs In wb.Sheets
            Dim ws As Excel.Worksheet = TryCast(objWs, Excel.Worksheet)
            ' Sheet names are matched case-insensitively, as Excel treats them.
            If ws IsNot Nothing AndAlso String.Equals(ws.Name, sheetName, StringComparison.OrdinalIgnoreCase) Then
                ' An existing sheet is made visible here. The writers hide it again after
                ' writing.
                Try : ws.Visible = Excel.XlSheetVisibility.xlSheetVisible : Catch : End Try
                Return ws
            End If
        Next

        ' With no arguments, Sheets.Add inserts the new sheet before the active sheet.
        Dim newWs As Excel.Worksheet = CType(wb.Sheets.Add(, , , ), Excel.Worksheet)
        newWs.Name = sheetName
        Return newWs
    End Function

#End Region

#Region "Shared"

    Private Shared Function CellFormula(ByVal ws As Excel.Worksheet, ByVal a1 As String) As String
        Try
            Dim f As Object = ws.Range(a1).Formula
            If f Is Nothing Then Return ""
            Dim s As String = f.ToString.Trim()
            ' The "=" is stripped so the result is bare reference or expression text.
            If s.StartsWith("=") Then s = s.Substring(1).Trim()
            Return s
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function NameText(ByVal ws As Excel.Worksheet, ByVal nm As String, ByRef found As Boolean) As String
        found = False
        Try
            ' Names.Item throws for an unknown name, which the Catch turns into found = False.
            Dim n As Excel.Name = CType(ws.Parent, Excel.Workbook).Names.Item(nm)
            If n Is Nothing Then Return ""
            ' A name's Value is its formula text, such as "=0.5". After the "=" is stripped
            ' this gives "0.5".
            Dim s As String = n.Value
            If s Is Nothing Then Return ""
            s = s.Trim()
            If s.StartsWith("=") Then s = s.Substring(1).Trim()
            If s.Length = 0 Then Return ""
            found = True
            Return s
        Catch
            found = False
            Return ""
        End Try
    End Function

    Private Shared Function NameNum(ByVal ws As Excel.Worksheet, ByVal nm As String, ByRef found As Boolean) As Double
        Dim s As String = NameText(ws, nm, found)
        If Not found Then Return 0.0
        Dim d As Double
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
            ' A sentinel-sized value counts as not found, not as a number.
            If Math.Abs(d) >= RO_UNSET Then found = False : Return 0.0
            Return d
        End If
        found = False : Return 0.0
    End Function

    Private Shared Function NameBool(ByVal ws As Excel.Worksheet, ByVal nm As String, ByRef found As Boolean) As Boolean
        Dim s As String = NameText(ws, nm, found)
        If Not found Then Return False
        Dim b As Boolean
        ' "True" and "False" parse in any case. Otherwise a number counts, so "1" gives True
        ' and "0" gives False.
        If Boolean.TryParse(s, b) Then Return b
        Dim d As Double
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d <> 0.0
        found = False : Return False
    End Function

    Private Shared Sub ReadRangeValues(ByVal ws As Excel.Worksheet, ByVal a1 As String, ByVal out As List(Of Double))
        out.Clear()
        Try
            Dim a As String = NormRef(a1)
            If a.Length = 0 Then Exit Sub
            ' A reference ws holds (its own cells, without a sheet name, or a name on it) is read
            ' there. Any other is resolved through the application, so it may name another sheet.
            Dim r As Excel.Range
            Try
                r = ws.Range(a)
            Catch
                r = CType(ws.Parent, Excel.Workbook).Application.Range(a)
            End Try
            If r Is Nothing Then Exit Sub
            For Each cel As Excel.Range In r.Cells
                Dim o As Object = cel.Value2
                If o Is Nothing Then Continue For
                Dim d As Double = 0.0
                ' Numbers stored as text are parsed with the invariant culture. Text that does
                ' not parse is skipped.
                If TypeOf o Is Double Then d = CDbl(o) Else If Not Double.TryParse(o.ToString(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Continue For
                If Math.Abs(d) >= RO_UNSET Then Continue For
                ' Duplicates are dropped and first-seen order is kept. Cells 1, 2, 2, blank, 3
                ' give [1, 2, 3].
                If Not out.Contains(d) Then out.Add(d)
            Next
        Catch
            ' Any failure empties the list, so callers never get a partial read.
            out.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Normalize a cell reference for storage in a model-document JSON / Ref
    ''' element: trim whitespace and drop any single leading "=".
    ''' </summary>
    Private Shared Function NormRef(ByVal a1 As String) As String
        If a1 Is Nothing Then Return ""
        Dim s As String = a1.Trim()
        If s.StartsWith("=") Then s = s.Substring(1).Trim()
        Return s
    End Function

    Private Shared Function CellStr(ByVal ws As Excel.Worksheet, ByVal a1 As String) As String
        Try
            Dim v As Object = ws.Range(a1).Value2
            If v Is Nothing Then Return ""
            Return v.ToString()
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function CellNum(ByVal ws As Excel.Worksheet, ByVal a1 As String, ByVal dflt As Double) As Double
        Try
            Dim v As Object = ws.Range(a1).Value2
            ' A blank cell gives dflt.
            If v Is Nothing Then Return dflt
            If TypeOf v Is Double Then
                Dim d As Double = CDbl(v)
                If Math.Abs(d) >= RO_UNSET Then Return dflt
                Return d
            End If
            Dim out As Double
            If Double.TryParse(v.ToString(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, out) Then Return out
            Return dflt
        Catch
            Return dflt
        End Try
    End Function

    Private Shared Function CellBool(ByVal ws As Excel.Worksheet, ByVal a1 As String) As Boolean
        Try
            Dim v As Object = ws.Range(a1).Value2
            If v Is Nothing Then Return False
            ' Booleans are taken as is, numbers are true when non-zero, and text must parse as
            ' "true" or "false". Anything else is False.
            If TypeOf v Is Boolean Then Return CBool(v)
            If TypeOf v Is Double Then Return CDbl(v) <> 0.0
            Dim b As Boolean
            If Boolean.TryParse(v.ToString().Trim(), b) Then Return b
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Classify a bound cell: if its formula is a worksheet cell or range
    ''' reference ('!'/'$' cell-ref syntax), return the reference into
    ''' <paramref name="ref"/>; otherwise return the value in
    ''' <paramref name="value"/>.
    ''' </summary>
    Private Sub ReadBound(ByVal ws As Excel.Worksheet, ByVal a1 As String, _
                          ByRef value As Double, ByRef ref As String)
        value = 0.0 : ref = ""
        Dim formula As String = CellFormula(ws, a1)
        ' A blank cell gives value 0 and an empty ref.
        If formula.Length = 0 Then Exit Sub
        ' A reference with "!" or "$" is kept as a reference, such as "Sheet2!B4" or "$B$4". A
        ' plain relative reference like "B4", a constant like "100", or an expression like
        ' "$B$4*2", falls to the value branch and is read as the cell's computed value.
        If (formula.IndexOf("!"c) >= 0 OrElse formula.IndexOf("$"c) >= 0) AndAlso IsPlainReference(formula) Then
            ref = formula
        Else
            value = CellNum(ws, a1, 0.0)
        End If
    End Sub

    ''' <summary>
    ''' Resolve a cell-referenced bound to its current live cell/named-range
    ''' value (first value of the reference), falling back to
    ''' <paramref name="fallback"/> when unset or unresolvable.
    ''' </summary>
    Private Shared Function ResolveBoundValue(ByVal ws As Excel.Worksheet, _
                                              ByVal ref As String, _
                                              ByVal fallback As Double) As Double
        If ref Is Nothing OrElse ref.Trim().Length = 0 Then Return fallback
        Dim vals As New List(Of Double)
        Try : ReadRangeValues(ws, ref, vals) : Catch : Return fallback : End Try
        If vals.Count = 0 Then Return fallback
        ' This is the first distinct numeric value, in the range's cell order.
        Return vals(0)
    End Function

#End Region

End Class
