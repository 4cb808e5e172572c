Imports Microsoft.Office.Interop
Imports System.Globalization
Imports System.Text

Partial Public Class CrystalBallUtil

    ' ---------------------------------------------------------------------------
    '  Build the .opt JSON string (the root object of the .opt file)
    '
    '  Root fields:
    '    format_version, model, settings, stop, adj, objectives,
    '    constraints, frontier
    '
    '  Decision constraints (decision-as-functional) get a helper formula
    '  "=(lhs)-(rhs)" written into a free column to the right of the used range
    '  of the helper sheet.
    ' ---------------------------------------------------------------------------
    Private Function BuildOptimizerJson(ByVal wb As Excel.Workbook) As String
        OptTrace("BuildOptimizerJson: ENTRY")
        Dim sb As New StringBuilder

        ' Which sheet to build helper formulas on (objective's forecast sheet, else first decision's)
        Dim hsheet As String = ""
        If optModel IsNot Nothing AndAlso optModel.Objectives.Count > 0 Then hsheet = SheetOf(optModel.Objectives(0).ForecastCell)
        ' If neither source gives a sheet, hsheet stays empty and the lookup below fails into the
        ' Catch.
        If hsheet.Length = 0 AndAlso optRptDecVars.Count > 0 Then hsheet = optRptDecVars(0).Sheet

        ' Helper block column + row
        Dim hws As Excel.Worksheet = Nothing
        Dim hCol0 As Integer = 77 ' default helper column when the used range can't be read
        ' Shared by reference through the objective and constraint builders; only decision
        ' constraints consume rows.
        Dim hRow As Integer = 0
        Try
            hws = CType(wb.Sheets(hsheet), Excel.Worksheet)
            Dim ur As Excel.Range = hws.UsedRange
            ' Helper formulas start two blank columns right of the used range. Example: UsedRange
            ' B2:F10 gives hCol0 = 2 - 1 + 5 + 2 = 8, so formulas land in 1-based column 9 (I).
            hCol0 = ur.Column - 1 + ur.Columns.Count + 2
        Catch
            ' With no helper sheet, every decision constraint is dropped; hCol0 then keeps its
            ' default but no formula is written.
            hws = Nothing
        End Try

        ' Variables
        Dim optVarJsons As New List(Of String)
        For Each v As RptDecVar In optRptDecVars
            Dim vt As Integer = VarTypeFromReport(v.TypeStr)
            Dim lb As Double = 0.0, ub As Double = 0.0, st As Double = 0.0
            Dim cbd As CBOptDec = FindDecByName(v.Name)
            If cbd IsNot Nothing Then
                ' Model data found by display name overrides the report's type and bounds; the
                ' report strings are only the fallback.
                vt = VarTypeFromCB(cbd.DecType)
                lb = cbd.Lb : ub = cbd.Ub : st = cbd.Step
            Else
                lb = ParseNum(v.LowStr) : ub = ParseNum(v.HighStr) : st = ParseNum(v.StepStr)
            End If
            ' Applied after either source, so a binary decision always has distinct bounds and is
            ' never skipped as degenerate.
            If vt = 3 Then lb = 0.0 : ub = 1.0   ' binary -> [0,1]

            ' Skip frozen decisions and degenerate ranges (lower bound = upper bound);
            ' they are kept out of adj.variables.
            If lb = ub OrElse (v.Name IsNot Nothing AndAlso v.Name.IndexOf("Frozen", StringComparison.OrdinalIgnoreCase) >= 0) Then
                OptTrace($"EmitOptimizerSheet: skip frozen/degenerate decision '{v.Name}'")
                Continue For
            End If

            Dim vcSheet As String = ""
            Dim vcRow As Integer = 0 : Dim vcCol As Integer = 0
            ParseA1(v.Sheet & "!" & v.CellA1, v.Sheet, vcSheet, vcRow, vcCol)
            Dim vj As New StringBuilder
            vj.Append("{")
            vj.Append(JKeyCell("cell", vcSheet, vcRow, vcCol)).Append(",")
            vj.Append(JKey("type")).Append(vt.ToString(CultureInfo.InvariantCulture)).Append(",")
            vj.Append(JKey("min")).Append(JNum(lb)).Append(",")
            vj.Append(JKey("max")).Append(JNum(ub)).Append(",")
            ' Only discrete decisions carry a step, and a step of 0 or 1 is left out.
            If vt = 1 AndAlso st <> 0.0 AndAlso st <> 1.0 Then
                vj.Append(JKey("step")).Append(JNum(st)).Append(",")
            End If
            ' Every variable stays ungrouped, matching the empty groups array written into adj.
            vj.Append(JKey("groupIndex")).Append("-1").Append(",")
            vj.Append(JKey("label")).Append(JStr(Trunc(v.Name, 60))).Append(",")
            vj.Append(JKey("discreteSet")).Append("[]")
            vj.Append("}")
            optVarJsons.Add(vj.ToString())
        Next

        ' ModelRisk objective: emit as objectives[0]
        Dim objJson As String = ""
        If optModel IsNot Nothing AndAlso optModel.Objectives.Count > 0 Then
            ' Only the first objective is exported; any others are ignored.
            objJson = BuildObjectiveJson(optModel.Objectives(0), hws, hCol0, hRow)
        End If

        ' Constraints
        Dim optConsJsons As New List(Of String)

        ' Forecast requirements
        If optModel IsNot Nothing Then
            For Each rq As CBOptItem In optModel.Requirements
                Dim rj As String = BuildRequirementJson(rq)
                If rj.Length > 0 Then optConsJsons.Add(rj)
            Next

            ' Decision constraints - decision-as-functional
            For Each cn As CBOptItem In optModel.Constraints
                Dim cj As String = BuildDecisionConstraintJson(cn, hws, hCol0, hRow)
                If cj.Length > 0 Then optConsJsons.Add(cj)
            Next
        End If

        ' Assemble the .opt root object
        sb.Append("{")
        sb.Append(JKey("format_version")).Append(JStr("1.0")).Append(",")
        sb.Append(JKey("model")).Append(JStr("")).Append(",")
        sb.Append(JKey("settings")).Append(BuildSettingsJson()).Append(",")
        sb.Append(JKey("stop")).Append(BuildStopJson()).Append(",")

        ' adj object
        sb.Append(JKey("adj")).Append("{")
        sb.Append(JKey("variables")).Append("[").Append(String.Join(",", optVarJsons.ToArray())).Append("],")
        sb.Append(JKey("groups")).Append("[]")
        sb.Append("}").Append(",")

        ' objectives array (one element)
        sb.Append(JKey("objectives")).Append("[")
        ' With no objective, the array is written empty rather than omitted.
        If objJson.Length > 0 Then sb.Append(objJson)
        sb.Append("]").Append(",")

        ' constraints array
        sb.Append(JKey("constraints")).Append("[").Append(String.Join(",", optConsJsons.ToArray())).Append("],")

        ' frontier
        sb.Append(JKey("frontier")).Append("{")
        sb.Append(JKey("sweptIndex")).Append("-1,")
        sb.Append(JKey("lo")).Append("0,")
        sb.Append(JKey("hi")).Append("0,")
        sb.Append(JKey("nPoints")).Append("0")
        sb.Append("}")

        sb.Append("}")   ' close root object
        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------------------
    '  Objective JSON Block
    '
    '  Returns the objective's name, forecast cell, statistic, mode and
    '  target value.
    ' ---------------------------------------------------------------------------
    Private Function BuildObjectiveJson(ByVal ob As CBOptItem,
            hws As Excel.Worksheet, hCol0 As Integer, ByRef hRow As Integer) As String

        ' Forecast cell coords
        Dim fcSheet As String = ""
        Dim fcRow As Integer = 0, fcCol As Integer = 0
        ParseA1(ob.ForecastCell, "", fcSheet, fcRow, fcCol)

        ' Objective sense (ModelRisk mode: 0 = maximize, 1 = minimize, 2 = target)
        ' CB stores "Maximize"/"Minimize"/"Target" as 1/2/3
        Dim mode As Integer = 0
        Select Case ob.ObjType
            Case 2  ' Minimize
                mode = 1
            Case 3  ' Target
                mode = 2
            Case Else  ' 1 = Maximize or unknown then leave it as maximize
                mode = 0
        End Select

        ' Statistic function
        Dim ssFunc As Integer = -1
        Dim statKind As Integer = MapStat(ob.Stat, ssFunc)

        Dim sb As New StringBuilder
        sb.Append("{")
        sb.Append(JKey("name")).Append(JStr(Trunc(ob.DisplayName, 120))).Append(",")
        sb.Append(JKeyCell("cell", fcSheet, fcRow, fcCol)).Append(",")

        ' stat object
        sb.Append(JKey("stat")).Append("{")
        sb.Append(JKey("kind")).Append(statKind.ToString(CultureInfo.InvariantCulture)).Append(",")
        Dim p1v As Double = ob.SVal1
        ' Example: a CB percentile of 90 becomes 0.9.
        If statKind = 7 Then p1v /= 100       ' Percentile: CB stores %, plugin stores [0,1]
        sb.Append(JKey("param1")).Append(JNum(p1v)).Append(",")
        sb.Append(JKey("param2")).Append(JNum(ob.SVal2))

        ' Six Sigma statistics also carry the function and the spec limits
        If statKind = 24 Then
            Dim lslU As Double = ob.SpecLsl
            Dim uslU As Double = ob.SpecUsl
            Dim tgtU As Double = ob.SpecTarget
            ' A 0/0 pair is treated as unset and looked up from the forecast cell; a single
            ' nonzero limit is kept as given.
            If lslU = 0.0 AndAlso uslU = 0.0 Then FindSpecLimits(ob.ForecastCell, lslU, uslU)
            sb.Append(",")
            ' A negative ssFunc is written as 0.
            sb.Append(JKey("ssFunc")).Append(If(ssFunc < 0, 0, ssFunc).ToString(CultureInfo.InvariantCulture)).Append(",")
            sb.Append(JKey("ssLower")).Append(JNum(lslU)).Append(",")
            sb.Append(JKey("ssUpper")).Append(JNum(uslU)).Append(",")
            sb.Append(JKey("ssExtra")).Append(JNum(SixSigmaExtra(ssFunc, tgtU)))
        End If

        sb.Append("}").Append(",")
        sb.Append(JKey("mode")).Append(mode.ToString(CultureInfo.InvariantCulture)).Append(",")
        sb.Append(JKey("targetValue")).Append(JNum(ob.TargetValue))
        sb.Append("}")
        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------------------
    '  Requirement JSON block (statistic constraints on forecasts)
    ' ---------------------------------------------------------------------------
    Private Function BuildRequirementJson(ByVal rq As CBOptItem) As String
        ' A requirement with no forecast cell is dropped.
        If rq.ForecastCell.Length = 0 Then Return ""
        ' Forecast coords
        Dim rcSheet As String = "" : Dim rcRow As Integer = 0 : Dim rcCol As Integer = 0
        ParseA1(rq.ForecastCell, "", rcSheet, rcRow, rcCol)

        Dim ssFunc As Integer = -1
        Dim kind As Integer = MapStat(rq.Stat, ssFunc)

        ' Cond -> op, rhsA (plus rhsB for constrain between)
        Dim op As Integer = 0
        Dim rhsA As Double = rq.CVal1
        Dim rhsB As Double = 0.0
        ' Only condition 3 ("between") uses the second bound; any other or unknown condition falls
        ' back to op 0 with one bound.
        Select Case rq.Cond
            Case 1 : op = 0
            Case 2 : op = 1
            Case 3 : op = 6
                rhsB = rq.CVal2
            Case Else : op = 0
        End Select

        ' Percentile param1: CB stores "50"/"90"; plugin stores [0,1]
        Dim p1v As Double = rq.SVal1
        ' As in the objective, a percentile of 50 becomes 0.5.
        If kind = 7 Then p1v /= 100

        ' Six-Sigma: resolve any needed spec-limits
        Dim lsl As Double = rq.SpecLsl
        Dim usl As Double = rq.SpecUsl
        Dim tgt As Double = rq.SpecTarget
        If kind = 24 AndAlso lsl = 0.0 AndAlso usl = 0.0 Then FindSpecLimits(rq.ForecastCell, lsl, usl)

        ' Requirements are always written with constraint type 0.
        Return ConstraintJson(Trunc(rq.DisplayName, 120), rcSheet, rcRow, rcCol,
                              kind, p1v, rq.SVal2, op, rhsA, rhsB, 0, ssFunc, lsl, usl,
                              SixSigmaExtra(ssFunc, tgt))
    End Function

    ' ---------------------------------------------------------------------------
    '  Decision-as-functional JSON Block: the helper formula "=(lhs)-(rhs)" is
    '  written into the next helper row, and the constraint refers to that cell
    '  with the equation's operator.
    ' ---------------------------------------------------------------------------
    Private Function BuildDecisionConstraintJson(ByVal cn As CBOptItem,
            hws As Excel.Worksheet, hCol0 As Integer, ByRef hRow As Integer) As String
        ' Without a helper sheet there is no cell to reference, so the constraint is dropped.
        If hws Is Nothing Then Return ""

        Dim eq As String = cn.Equation
        ' Blank equations produce no constraint and consume no helper row.
        If eq Is Nothing OrElse eq.Trim().Length = 0 Then Return ""

        ' Equation is stored with decision names: replace them with cell references
        eq = TranslateDecisionNames(eq)
        Dim lhs As String = "", rhs As String = ""
        Dim fop As Integer = -1
        ' If the equation has no recognised operator, no helper row is taken.
        If Not SplitEquation(eq, lhs, rhs, fop) Then Return ""

        ' Helper formula =(lhs)-(rhs)
        Dim fr As Integer = hRow : hRow += 1
        Dim fc As Integer = hCol0 + 1
        ' The parentheses keep a compound right side whole. For example, lhs B2 and rhs B3+B4 give
        ' =(B2)-(B3+B4), not B2-B3+B4.
        Dim fml As String = "=(" & lhs & ")-(" & rhs & ")"
        Try
            ' Excel cells are written at (fr + 1, hCol0 + 1), while the JSON and the name below
            ' use fr and hCol0 without that offset. Keep both in step if either offset changes.
            hws.Cells(fr + 1, fc).Formula = fml
        Catch

            ' hRow has already advanced here, so a failed write leaves that helper row empty and
            ' the constraint is dropped.
            Return ""
        End Try

        Dim cname As String = "decon_" & ColLetters(hCol0) & (fr + 1).ToString(CultureInfo.InvariantCulture)
        ' The constraint compares the helper cell with 0 using the equation's operator (rhsA 0).
        ' Since (lhs)-(rhs) op 0 holds exactly when lhs op rhs does, the original equation is
        ' kept.
        Return ConstraintJson(cname, hws.Name, fr, hCol0, 22, 0.0, 0.0, fop, 0.0, 0.0, 0)
    End Function

    ' Decision names in an equation are replaced by their cell references ('sheet'!A1).
    Private Function TranslateDecisionNames(ByVal eq As String) As String
        If eq Is Nothing OrElse optRptDecVars Is Nothing Then Return eq
        ' Iterate names longest-first so a short name is never substring-clobbered by a longer one
        Dim decs As New List(Of RptDecVar)(optRptDecVars)
        decs.Sort(Function(a, b) b.Name.Length.CompareTo(a.Name.Length))
        Dim res As String = eq
        For Each dv As RptDecVar In decs
            If dv.Name Is Nothing OrElse dv.Name.Length = 0 Then Continue For
            ' Replace is ordinal and case-sensitive and replaces every occurrence, so names must
            ' match the equation's spelling exactly. A one-character mark stands in for the
            ' reference until all names are replaced, so no name is found inside a reference.
            res = res.Replace(dv.Name, ChrW(&HE000 + decs.IndexOf(dv)))
        Next
        For Each dv As RptDecVar In decs
            Dim full As String = $"'{dv.Sheet}'!{dv.CellA1}"
            res = res.Replace(ChrW(&HE000 + decs.IndexOf(dv)), full)
        Next
        Return res
    End Function

    ' ---------------------------------------------------------------------------
    '  Generic constraint object JSON Block
    ' ---------------------------------------------------------------------------
    Private Function ConstraintJson(ByVal name As String, ByVal sheet As String,
            ByVal r0 As Integer, ByVal c0 As Integer,
            ByVal kind As Integer, ByVal p1 As Double, ByVal p2 As Double,
            ByVal op As Integer, ByVal rhsA As Double, ByVal rhsB As Double,
            ByVal conType As Integer,
            Optional ByVal ssFunc As Integer = -1, Optional ByVal ssLower As Double = 0.0,
            Optional ByVal ssUpper As Double = 0.0, Optional ByVal ssExtra As Double = 0.0) As String
        Dim sb As New StringBuilder
        sb.Append("{")
        sb.Append(JKey("name")).Append(JStr(name)).Append(",")
        sb.Append(JKeyCell("cell", sheet, r0, c0)).Append(",")
        sb.Append(JKey("stat")).Append("{")
        sb.Append(JKey("kind")).Append(kind.ToString(CultureInfo.InvariantCulture)).Append(",")
        sb.Append(JKey("param1")).Append(JNum(p1)).Append(",")
        sb.Append(JKey("param2")).Append(JNum(p2))
        ' Six Sigma fields are written only for stat kind 24; other kinds ignore the ss arguments.
        If kind = 24 Then
            sb.Append(",")
            sb.Append(JKey("ssFunc")).Append(If(ssFunc < 0, 0, ssFunc).ToString(CultureInfo.InvariantCulture)).Append(",")
            sb.Append(JKey("ssLower")).Append(JNum(ssLower)).Append(",")
            sb.Append(JKey("ssUpper")).Append(JNum(ssUpper)).Append(",")
            sb.Append(JKey("ssExtra")).Append(JNum(ssExtra))
        End If
        sb.Append("}").Append(",")
        sb.Append(JKey("op")).Append(op.ToString(CultureInfo.InvariantCulture)).Append(",")
        sb.Append(JKey("rhsA")).Append(JNum(rhsA)).Append(",")
        sb.Append(JKey("rhsB")).Append(JNum(rhsB)).Append(",")
        sb.Append(JKey("formulaCellRef")).Append(JStr("")).Append(",")
        ' Any conType other than 1 is written as 0.
        sb.Append(JKey("type")).Append(If(conType = 1, "1", "0")).Append(",")
        sb.Append(JKey("softWeight")).Append("1").Append(",")
        sb.Append(JKey("penaltyKind")).Append("0").Append(",")
        sb.Append(JKey("evalTime")).Append("0").Append(",")
        sb.Append(JKey("sixSigma")).Append("0").Append(",")
        sb.Append(JKey("precision")).Append("0")
        sb.Append("}")
        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------------------
    '  Settings JSON element
    '  - common random numbers with seed 12345
    '  - sampling type 3
    '  - turbo simulation
    '  - 1000 samples
    ' ---------------------------------------------------------------------------
    Private Function BuildSettingsJson() As String
        Dim sb As New StringBuilder
        sb.Append("{")
        sb.Append(JKey("engineKind")).Append("0").Append(",")
        sb.Append(JKey("optimizationType")).Append("0").Append(",")
        sb.Append(JKey("useTurboSimulation")).Append("true").Append(",")
        sb.Append(JKey("useCRN")).Append("true").Append(",")
        sb.Append(JKey("crnSeed")).Append("12345").Append(",")
        sb.Append(JKey("useRandomSeed")).Append("false").Append(",")
        sb.Append(JKey("useFixedTwister")).Append("false").Append(",")
        sb.Append(JKey("preFlightEnabled")).Append("true").Append(",")
        sb.Append(JKey("deterministicSamples")).Append("1").Append(",")
        sb.Append(JKey("samplingType")).Append("3").Append(",")
        sb.Append(JKey("userSamples")).Append("1000").Append(",")
        ' repMin and repMax equal userSamples, so every evaluation uses 1000 samples.
        sb.Append(JKey("repMin")).Append("1000").Append(",")
        sb.Append(JKey("repMax")).Append("1000")
        sb.Append("}")
        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------------------
    '  Stop JSON element
    '  - ModelRisk stops when any one condition is reached; iterations and
    '    time are set to 5000 and 1 hour respectively.
    ' ---------------------------------------------------------------------------
    Private Function BuildStopJson() As String
        Dim sb As New StringBuilder
        sb.Append("{")
        sb.Append(JKey("maxIterations")).Append("5000").Append(",")
        sb.Append(JKey("maxTimeSeconds")).Append("3600").Append(",")
        sb.Append(JKey("parameterTolerance")).Append("0.0001").Append(",")     ' very small tolerance
        sb.Append(JKey("toleranceUnit")).Append("0").Append(",")
        ' Stagnation is checked over 2500 trials, half the 5000-iteration cap.
        sb.Append(JKey("stagnationTrials")).Append("2500").Append(",")
        sb.Append(JKey("stagnationDeviation")).Append("0.000001").Append(",")
        sb.Append(JKey("stagnationUnit")).Append("0").Append(",")
        sb.Append(JKey("stopOnError")).Append("false").Append(",")
        sb.Append(JKey("stopFormulaEnabled")).Append("false").Append(",")     ' nothing like that in CB
        sb.Append(JKey("stopFormulaRef")).Append(JStr(""))
        sb.Append("}")
        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------------------
    '  Translate helpers
    ' ---------------------------------------------------------------------------

    ' MapStat: CB statistic code -> ModelRisk stat kind
    Private Shared Function MapStat(ByVal cbStat As Integer, ByRef ssFunc As Integer) As Integer
        ' Reset first, so every non-Six-Sigma statistic returns ssFunc -1 and callers clamp it to
        ' 0 when writing.
        ssFunc = -1
        Select Case cbStat
            Case 0 : Return 0
            Case 1 : Return 5
            Case 2 : Return 6
            Case 3 : Return 3
            Case 4 : Return 4
            Case 5 : Return 8
            Case 6 : Return 9
            Case 8 : Return 1
            Case 9 : Return 2
            Case 10 : Return 10
            Case 11 : Return 22
            Case 12 : Return 7
            ' Three CB statistics collapse into one kind, so converting back cannot tell them
            ' apart.
            Case 13, 14, 15 : Return 21
            ' Six Sigma statistics
            Case 16 : ssFunc = 9 : Return 24
            Case 17 : ssFunc = 11 : Return 24
            Case 18 : ssFunc = 12 : Return 24
            Case 19 : ssFunc = 10 : Return 24
            Case 20 : ssFunc = 13 : Return 24
            Case 21 : ssFunc = 15 : Return 24
            Case 22 : ssFunc = 16 : Return 24
            Case 23 : ssFunc = 17 : Return 24
            ' This code is Six Sigma with function 0, the same value written when ssFunc is
            ' negative.
            Case 24 : ssFunc = 0 : Return 24
            ' Unknown codes (including 7) fall back to kind 0, the same as code 0.
            Case Else : Return 0
        End Select
    End Function

    Private Shared Function VarTypeFromCB(ByVal t As Integer) As Integer
        Select Case t
            Case 0 : Return 0 ' continuous
            Case 1 : Return 1 ' discrete
            Case 2 : Return 3 ' binary
            ' Unknown CB types export as discrete.
            Case Else : Return 1
        End Select
    End Function

    Private Shared Function VarTypeFromReport(ByVal s As String) As Integer
        ' A null or unrecognised type string gives continuous; matching is by prefix after
        ' trimming and lower-casing.
        Dim l As String = If(s, "").Trim().ToLowerInvariant()
        If l.StartsWith("binary") Then Return 3
        If l.StartsWith("discrete") Then Return 1
        Return 0
    End Function

    Private Function FindDecByName(ByVal nm As String) As CBOptDec
        If optModel Is Nothing Then Return Nothing
        Dim t As String = If(nm, "").Trim()
        For Each d As CBOptDec In optModel.Decisions
            ' The first case-insensitive, trimmed match wins, so duplicate display names resolve
            ' to the earliest decision.
            If String.Equals(d.DisplayName.Trim(), t, StringComparison.OrdinalIgnoreCase) Then Return d
        Next
        Return Nothing
    End Function

End Class
