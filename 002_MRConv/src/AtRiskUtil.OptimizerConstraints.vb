' Reads the source model's constraint rows from the sheet into ARModel constraints, then reworks
' them in place. ReadConstraints walks the rows until it meets the first blank one. It builds one
' ARCon per row and splits a multi-cell target into one constraint per cell.
' MaterializeFormulaConstraints writes formula-mode expressions into helper cells and drops any it
' cannot write. RetargetSixSigmaStats moves goal and cell targets whose formula is a Six-Sigma
' call onto that call's data range. The shared helpers below translate source codes (statistic,
' operator, goal type, solving method), parse penalty formulas and flag strings, and spread
' Six-Sigma arguments over lower, upper and extra slots.
Imports Microsoft.Office.Interop.Excel
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Class AtRiskUtil

    ' =====================================================================
    '  model reading
    ' =====================================================================

    Private Sub ReadConstraints(ws As Worksheet, m As ARModel)
        Dim row As Integer = RO_FIRST_ROW
        ' Rows are scanned from RO_FIRST_ROW up to, but not including, RO_MAX_ROW, so a sheet with
        ' no blank row still ends the loop.
        While row < RO_MAX_ROW
            ' ===== stop at the first empty row ================================
            Dim cellRef As String = CellFormula(ws, "BD" & row)
            Dim name As String = CellStr(ws, "BA" & row)
            Dim fText As String = CellFormula(ws, "AZ" & row)
            ' A row counts as the end only when target, name and formula are all empty, so a row
            ' holding just a name still yields a constraint.
            If cellRef.Length = 0 AndAlso name.Length = 0 AndAlso fText.Length = 0 Then Exit While
            ' The row counter must advance before Continue; without it the loop would read the
            ' same disabled row forever.
            If CellBool(ws, "BM" & row) Then
                CrystalBallUtil.OptTrace("AtRisk: constraint '" & name & "' is disabled, skipped")
                row += 1
                Continue While
            End If

            Dim c As New ARCon
            ' ===== common block (row dialog) =================================
            c.Name = Trunc(name, 120)
            c.IsSoft = CInt(CellNum(ws, "AX" & row, 2)) = 3   ' Hardsoft 2 = HARD, 3 = SOFT
            ' Precision stays 0 unless BK holds a positive number; a zero or negative value is
            ' treated as no precision.
            c.Precision = 0
            Dim prec As Double = CellNum(ws, "BK" & row, -1)
            If prec > 0 Then c.Precision = prec       ' @RISK Precision prefill (optional)
            ' AY equal to 2 selects formula mode; any other value makes the BD cell the left-hand
            ' side.
            c.IsFormulaMode = CInt(CellNum(ws, "AY" & row, 1)) = 2
            ' ===== left-hand side ============================================
            If c.IsFormulaMode Then
                c.FormulaText = fText
                ' Op 7 marks formula mode. Sheet, Row0 and Col0 stay unset here and are filled
                ' only when MaterializeFormulaConstraints writes a helper cell.
                c.Op = 7
                CrystalBallUtil.OptTrace("AtRisk: constraint '" & c.Name & "' is formula-mode; its formula needs a helper cell: " & fText)
            Else
                If cellRef.Length > 0 Then ParseA1(cellRef, "", c.Sheet, c.Row0, c.Col0)
                ' The source statistic code goes through MapStatistic, and SanitizeStatParam
                ' zeroes the BJ parameter unless that statistic takes one.
                c.StatKind = MapStatistic(CInt(CellNum(ws, "BI" & row, 1)))
                c.Param1 = SanitizeStatParam(c.StatKind, CellNum(ws, "BJ" & row, 0))
                ' Constraint type 6 is a single comparison against the BF bound;
                ' any other type is a range with bounds in BF and BB.
                Dim opCode As Integer = CInt(CellNum(ws, "BE" & row, 2))
                Dim conType As Integer = CInt(CellNum(ws, "BC" & row, 6))
                Dim loN As Double = 0 : Dim loR As String = ""
                ' BF is read for both forms: it is the only bound of a single comparison and the
                ' lower bound of a range.
                ReadBound(ws, "BF" & row, loN, loR)             ' lower bound (single)
                If conType <> 6 Then
                    c.Op = 6
                    Dim upN As Double = 0 : Dim upR As String = ""
                    ReadBound(ws, "BB" & row, upN, upR)         ' upper bound (range only)
                    ' For a range, RhsA carries the upper bound and RhsB the lower one, e.g.
                    ' BB=100 and BF=10 give RhsA=100 and RhsB=10, so code reading RhsA as the
                    ' first bound gets the upper limit.
                    c.RhsA = upN : c.RhsB = loN
                    c.RhsARef = upR : c.RhsBRef = loR         ' both bounds
                Else
                    ' Only single comparisons use the BE operator code; ranges always get Op 6.
                    c.Op = MapOperator(opCode)
                    c.RhsA = loN : c.RhsARef = loR            ' lower bound
                End If
            End If
            ' ===== soft penalty / sample scope ================================
            If c.IsSoft Then
                ' Soft-constraint curve classification
                ParsePenalty(CellFormula(ws, "BG" & row), c)
            Else
                ' Only hard constraints read BH: 0 sets ScopeSample, 2 clears it, and any other
                ' value leaves it at ARCon's own default.
                Dim sample As Integer = CInt(CellNum(ws, "BH" & row, 1))
                If sample = 0 Then
                    c.ScopeSample = True
                ElseIf sample = 2 Then
                    c.ScopeSample = False
                End If
            End If
            c.UseEF = CellBool(ws, "BN" & row)
            ' The BQ, BR and BS settings are read only when BN is set; otherwise EfLo, EfHi and
            ' EfN keep their defaults.
            If c.UseEF Then
                c.EfLo = CellNum(ws, "BQ" & row, 0)
                c.EfHi = CellNum(ws, "BR" & row, 0)
                c.EfN = CInt(CellNum(ws, "BS" & row, 0))
            End If

            ' ===== EXPAND A RANGE ========================================
            ' Multi-cell range constraint: one constraint per constrained cell.
            Dim cells As New List(Of String)()
            ' Formula-mode rows are never expanded, and a target of zero or one cell falls through
            ' to the single Add below.
            If Not c.IsFormulaMode AndAlso cellRef.Length > 0 Then ExpandRange(cellRef, cells)
            If cells.Count > 1 Then
                ' A range RHS is split per element below.
                Dim rhsRefs As New List(Of String)()
                Dim rhsBRefs As New List(Of String)()
                ' RhsARef and RhsBRef, the lower bound of a range constraint, are both split per
                ' element.
                If c.RhsARef.Length > 0 Then ExpandRange(c.RhsARef, rhsRefs)
                If c.RhsBRef.Length > 0 Then ExpandRange(c.RhsBRef, rhsBRefs)
                ' A one-cell right-hand side is kept as a bound shared by every element; only a
                ' multi-cell one of the wrong length is discarded, e.g. target A1:A3 against
                ' bounds C1:C2.
                If rhsRefs.Count > 1 AndAlso rhsRefs.Count <> cells.Count Then
                    ' Lengths that do not match mean the source model is malformed
                    CrystalBallUtil.OptTrace("AtRisk: constraint " & c.Name & " constrains " & cells.Count & " cells but its right-hand side has " & rhsRefs.Count & "; the first bound is applied to all of them")
                    rhsRefs.Clear()
                End If
                ' A lower bound of another length keeps its common reference as well.
                If rhsBRefs.Count <> cells.Count Then rhsBRefs.Clear()
                For i As Integer = 0 To cells.Count - 1
                    ' Each element is cloned from c so statistic, bounds, penalty and scope carry
                    ' over; ParseA1 then replaces only the position. Example: BD=A1:A3 and
                    ' BF=C1:C3 with type 6 give three constraints, A1 against C1, A2 against C2
                    ' and A3 against C3.
                    Dim e As ARCon = c.CloneCon()
                    ParseA1(cells(i), "", e.Sheet, e.Row0, e.Col0)
                    ' element i of a range LHS checks against element i of a
                    ' range RHS; a scalar RHS keeps the common bound.
                    If rhsRefs.Count > 1 Then e.RhsARef = rhsRefs(i)
                    If rhsBRefs.Count > 1 Then e.RhsBRef = rhsBRefs(i)
                    ' When the target is expanded, the template c itself is never added, only its
                    ' clones.
                    m.Cons.Add(e)
                Next
            Else
                m.Cons.Add(c)
            End If
            row += 1
        End While
    End Sub

    ' Writes each formula-mode constraint's expression into a helper cell so
    ' it can be constrained like a plain cell; constraints that cannot be
    ' written are dropped.
    Private Sub MaterializeFormulaConstraints(wb As Workbook, m As ARModel)
        ' The formula constraints are gathered into their own list so that m.Cons can lose items
        ' inside the loop below without breaking a For Each over m.Cons.
        Dim formulaCons As New List(Of ARCon)()
        For Each c As ARCon In m.Cons
            If c.IsFormulaMode Then formulaCons.Add(c)
        Next
        If formulaCons.Count = 0 Then Return

        Dim sheetName As String = m.ObjSheet
        ' The helper sheet is the goal's sheet, else the first decision variable's sheet, else
        ' (below) the workbook's first sheet.
        If sheetName.Length = 0 AndAlso m.Vars.Count > 0 Then sheetName = m.Vars(0).Sheet
        Dim ws As Worksheet = Nothing
        Try
            If sheetName.Length > 0 Then ws = CType(wb.Sheets(sheetName), Worksheet)
        Catch
            ws = Nothing
        End Try
        If ws Is Nothing Then
            Try
                ws = CType(wb.Sheets(1), Worksheet)
            Catch
                ws = Nothing
            End Try
        End If
        ' --- Helper column: right of the used range, one row per constraint ---
        Dim helperCol As Integer = 1
        Dim helperRow As Integer = 1
        If Not ws Is Nothing Then
            Try
                Dim ur As Range = ws.UsedRange
                ' The helper column leaves one blank column after the used range. For example, a
                ' used range of B1:D10 gives Column=2 and Count=3, so helperCol=6 (F) and E stays
                ' empty.
                helperCol = ur.Column + ur.Columns.Count + 1
            Catch
                ' Column 80 is used only when the used range cannot be read.
                helperCol = 80
            End Try
        End If
        ' helperRow advances only after a successful write, so the next constraint reuses a row
        ' whose write failed.
        For Each c As ARCon In formulaCons
            Dim wrote As Boolean = False
            If Not ws Is Nothing AndAlso c.FormulaText.Length > 0 Then
                Try
                    CType(ws.Cells(helperRow, helperCol), Range).Formula = "=" & c.FormulaText
                    ' ARColLetters is given a zero-based column index. ParseA1 then fills Sheet,
                    ' Row0 and Col0, so later code can treat the constraint like a plain cell,
                    ' while IsFormulaMode stays True.
                    c.FormulaCellRef = ws.Name & "!$" & ARColLetters(helperCol - 1) & "$" & helperRow.ToString(CultureInfo.InvariantCulture)
                    ParseA1(c.FormulaCellRef, "", c.Sheet, c.Row0, c.Col0)
                    helperRow += 1
                    wrote = True
                    CrystalBallUtil.OptTrace("AtRisk: formula constraint '" & c.Name & "' materialised at " & c.FormulaCellRef)
                Catch ex As Exception
                    CrystalBallUtil.OptTrace("AtRisk: could not write the helper cell for '" & c.Name & "': " & ex.Message)
                End Try
            End If
            ' A constraint is dropped when there is no sheet, its formula text is empty, or the
            ' write threw.
            If Not wrote Then
                CrystalBallUtil.OptTrace("AtRisk: DROPPING formula constraint '" & c.Name & "' - it could not be materialised")
                m.Cons.Remove(c)
            End If
        Next
    End Sub

    ' A goal or constraint cell whose formula is a Six-Sigma call is pointed
    ' at the call's data range with the native Six-Sigma statistic.
    Private Sub RetargetSixSigmaStats(wb As Workbook, m As ARModel)
        Try
            ' The goal is checked only when it has a cell, and it is handled before the
            ' constraints.
            If m.ObjHasCell Then
                Dim fn As Integer = -1
                Dim refA1 As String = ""
                Dim a2 As String = ""
                Dim a3 As String = ""
                Dim a4 As String = ""
                If ParseSixSigmaCell(wb, m.ObjSheet, m.ObjRow0, m.ObjCol0, fn, refA1, a2, a3, a4) Then
                    Dim hostSheet As String = m.ObjSheet
                    Dim sh As String = ""
                    Dim r0 As Integer = 0
                    Dim c0 As Integer = 0
                    ' hostSheet keeps the sheet that holds the formula before the goal is moved,
                    ' so the data range and the slot references are read against that sheet.
                    ParseA1(refA1, hostSheet, sh, r0, c0)
                    If sh.Length > 0 Then
                        m.ObjSheet = sh
                        m.ObjRow0 = r0
                        m.ObjCol0 = c0
                        ' Statistic 24 is the native Six-Sigma kind. It takes no parameter in
                        ' StatUsesParam, so the parameter is zeroed.
                        m.ObjStat = 24
                        m.ObjParam = 0
                        m.ObjSSFunc = fn
                        AssignSixSigmaSlots(fn, a2, a3, a4, hostSheet, m.ObjSSLower, m.ObjSSUpper, m.ObjSSExtra, m.ObjSSLowerRef, m.ObjSSUpperRef, m.ObjSSExtraRef)
                        CrystalBallUtil.OptTrace("AtRisk: goal retargeted to native Six-Sigma func=" & fn.ToString(CultureInfo.InvariantCulture) & " on " & refA1)
                    End If
                End If
            End If
            For Each c As ARCon In m.Cons
                ' Formula-mode constraints are skipped even after they get a helper cell, so their
                ' formulas are never checked for Six-Sigma calls.
                If Not c.IsFormulaMode Then
                    Dim fn As Integer = -1
                    Dim refA1 As String = ""
                    Dim a2 As String = ""
                    Dim a3 As String = ""
                    Dim a4 As String = ""
                    If ParseSixSigmaCell(wb, c.Sheet, c.Row0, c.Col0, fn, refA1, a2, a3, a4) Then
                        Dim hostSheet As String = c.Sheet
                        Dim sh As String = ""
                        Dim r0 As Integer = 0
                        Dim c0 As Integer = 0
                        ParseA1(refA1, hostSheet, sh, r0, c0)
                        If sh.Length > 0 Then
                            c.Sheet = sh
                            c.Row0 = r0
                            c.Col0 = c0
                            c.StatKind = 24
                            c.Param1 = 0
                            c.Param2 = 0
                            c.SSFunc = fn
                            AssignSixSigmaSlots(fn, a2, a3, a4, hostSheet, c.SSLower, c.SSUpper, c.SSExtra, c.SSLowerRef, c.SSUpperRef, c.SSExtraRef)
                            CrystalBallUtil.OptTrace("AtRisk: constraint '" & c.Name & "' retargeted to native Six-Sigma func=" & fn.ToString(CultureInfo.InvariantCulture) & " on " & refA1)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' A single Try covers the goal and every constraint. An exception stops the remaining
            ' constraints from being checked, while changes already made stay in place.
            CrystalBallUtil.OptTrace("AtRisk: RetargetSixSigmaStats EXCEPTION: " & ex.Message)
        End Try
    End Sub

    ' Splits a cell formula of the form =[Vose]SixSigma*(ref, arg2, arg3, arg4)
    Private Function ParseSixSigmaCell(wb As Workbook, sheet As String, row0 As Integer, col0 As Integer, ByRef fn As Integer, ByRef refA1 As String, ByRef arg2 As String, ByRef arg3 As String, ByRef arg4 As String) As Boolean
        ' The outputs are cleared up front, but fn can already hold a code when a later check
        ' fails, so callers should trust only the return value.
        fn = -1
        refA1 = ""
        arg2 = ""
        arg3 = ""
        arg4 = ""
        If sheet Is Nothing OrElse sheet.Length = 0 Then Return False
        Dim ws As Worksheet = Nothing
        Try
            ws = CType(wb.Sheets(sheet), Worksheet)
        Catch
            Return False
        End Try
        If ws Is Nothing Then Return False
        Dim f As String = ""
        Try
            ' Row0 and Col0 are zero-based, while Cells is 1-based, hence the +1.
            f = CStr(CType(ws.Cells(row0 + 1, col0 + 1), Range).Formula)
        Catch
            Return False
        End Try
        ' Four characters is the shortest possible call, such as "=F()".
        If f Is Nothing OrElse f.Length < 4 OrElse Not f.StartsWith("=") Then Return False
        f = f.Substring(1).Trim()
        ' Dropping the "_xll." prefix lets prefixed and plain spellings of the function name map
        ' to the same code.
        If f.StartsWith("_xll.", StringComparison.OrdinalIgnoreCase) Then f = f.Substring(5)
        Dim p As Integer = f.IndexOf("("c)
        ' p <= 0 rejects a formula that starts with "(" and has no function name.
        If p <= 0 OrElse Not f.EndsWith(")") Then Return False
        Dim funcName As String = f.Substring(0, p).Trim()
        fn = SixSigmaFuncCode(funcName)
        If fn < 0 Then Return False
        Dim inner As String = f.Substring(p + 1, f.Length - p - 2)
        ' Only flat argument lists are accepted; a nested call such as MAX(B1,B2) in any argument
        ' makes the whole formula unparsed.
        If inner.IndexOf("("c) >= 0 Then Return False
        ' Example: "=VoseSixSigmaCpk(B2:B100, 10, 20)" gives code 10, refA1 "B2:B100", arg2 "10"
        ' and arg3 "20"; arguments past the fourth are ignored.
        Dim args() As String = inner.Split(New Char() {","c})
        If args.Length < 1 Then Return False
        refA1 = args(0).Trim()
        If refA1.Length = 0 Then Return False
        If args.Length > 1 Then arg2 = args(1).Trim()
        If args.Length > 2 Then arg3 = args(2).Trim()
        If args.Length > 3 Then arg4 = args(3).Trim()
        Return True
    End Function

    Private Shared Function SixSigmaFuncCode(name As String) As Integer
        ' The match ignores case and drops an optional VOSE prefix, e.g. "VoseSixSigmaCpk" becomes
        ' "SIXSIGMACPK" and maps to 10. Unknown names give -1, which ParseSixSigmaCell rejects.
        Dim s As String = name.Trim().ToUpperInvariant()
        If s.StartsWith("VOSE") Then s = s.Substring(4)
        Select Case s
            Case "SIXSIGMASIGMALEVEL"
                Return 0
            Case "SIXSIGMAYIELD"
                Return 1
            Case "SIXSIGMADEFECTPPM"
                Return 2
            Case "SIXSIGMADEFECTSHIFTPPM"
                Return 3
            Case "SIXSIGMAPROBDEFECTSHIFT"
                Return 4
            Case "SIXSIGMAPROBDEFECTSHIFTLOWER"
                Return 5
            Case "SIXSIGMAPROBDEFECTSHIFTUPPER"
                Return 6
            Case "SIXSIGMADEFECTSHIFTPPMLOWER"
                Return 7
            Case "SIXSIGMADEFECTSHIFTPPMUPPER"
                Return 8
            Case "SIXSIGMACP"
                Return 9
            Case "SIXSIGMACPK"
                Return 10
            Case "SIXSIGMACPKLOWER"
                Return 11
            Case "SIXSIGMACPKUPPER"
                Return 12
            Case "SIXSIGMACPM"
                Return 13
            Case "SIXSIGMAK"
                Return 14
            Case "SIXSIGMAZLOWER"
                Return 15
            Case "SIXSIGMAZUPPER"
                Return 16
            Case "SIXSIGMAZMIN"
                Return 17
            Case "SIXSIGMALOWERBOUND"
                Return 18
            Case "SIXSIGMAUPPERBOUND"
                Return 19
            Case Else
                Return -1
        End Select
    End Function

    ' which arguments after the data range a Six-Sigma function takes
    Private Shared Sub SixSigmaSlots(fn As Integer, ByRef useLower As Boolean, ByRef useUpper As Boolean, ByRef extraRole As Integer)
        ' These defaults also apply to codes outside 0..19. AssignSixSigmaSlots only tests
        ' extraRole for zero, meaning no extra argument is taken.
        useLower = True
        useUpper = True
        extraRole = 1
        Select Case fn
            Case 0, 1, 3, 4
                useLower = True
                useUpper = True
                extraRole = 1
            Case 2, 9, 10, 14, 17
                useLower = True
                useUpper = True
                extraRole = 0
            Case 5, 7
                useLower = True
                useUpper = False
                extraRole = 1
            Case 6, 8
                useLower = False
                useUpper = True
                extraRole = 1
            Case 11, 15
                useLower = True
                useUpper = False
                extraRole = 0
            Case 12, 16
                useLower = False
                useUpper = True
                extraRole = 0
            Case 13
                useLower = True
                useUpper = True
                extraRole = 2
            Case 18, 19
                useLower = False
                useUpper = False
                extraRole = 3
        End Select
    End Sub

    Private Shared Sub AssignSixSigmaSlots(fn As Integer, a2 As String, a3 As String, a4 As String, hostSheet As String, ByRef lo As Double, ByRef up As Double, ByRef ex As Double, ByRef loRef As String, ByRef upRef As String, ByRef exRef As String)
        Dim useLower As Boolean = True
        Dim useUpper As Boolean = True
        Dim extraRole As Integer = 0
        SixSigmaSlots(fn, useLower, useUpper, extraRole)
        ' Empty arguments are dropped before assignment, so later ones move forward. For code 10,
        ' "ref,,20" puts 20 into the lower slot.
        Dim args As New List(Of String)()
        If a2.Length > 0 Then args.Add(a2)
        If a3.Length > 0 Then args.Add(a3)
        If a4.Length > 0 Then args.Add(a4)
        Dim idx As Integer = 0
        ' Arguments are used in the order lower, upper, extra, skipping unused slots. For code 5
        ' with "B1" and "1.5", lower gets B1 and extra gets 1.5. Slots that are not reached keep
        ' the caller's values.
        If useLower AndAlso idx < args.Count Then
            AssignOneSlot(args(idx), hostSheet, lo, loRef)
            idx += 1
        End If
        If useUpper AndAlso idx < args.Count Then
            AssignOneSlot(args(idx), hostSheet, up, upRef)
            idx += 1
        End If
        If extraRole <> 0 AndAlso idx < args.Count Then
            AssignOneSlot(args(idx), hostSheet, ex, exRef)
        End If
    End Sub

    ' a literal number goes to num; anything else is a cell reference
    Private Shared Sub AssignOneSlot(txt As String, hostSheet As String, ByRef num As Double, ByRef ref As String)
        Dim v As Double = 0
        ' NumberStyles.Any with the invariant culture makes "1.5" a number and clears any earlier
        ' reference; num is left untouched when a reference is stored.
        If Double.TryParse(txt, NumberStyles.Any, CultureInfo.InvariantCulture, v) Then
            num = v
            ref = ""
            Return
        End If
        ' A reference without a sheet is tied to the formula's sheet, e.g. "B5" with host "Data"
        ' becomes "Data!B5".
        If txt.IndexOf("!"c) < 0 AndAlso hostSheet.Length > 0 Then
            ref = hostSheet & "!" & txt
            Return
        End If
        ref = txt
    End Sub

    ''' <summary>
    ''' Source statistic codes 1 to 12 map to internal kinds, and any other code gives 0, the same
    ''' as code 1. Source 10 maps to kind 7, which SanitizeStatParam treats as a percentile, and
    ''' source 11 maps to kind 21, which also takes a parameter.
    ''' </summary>
    Private Shared Function MapStatistic(s As Integer) As Integer
        Select Case s
            Case 1
                Return 0
            Case 2
                Return 3
            Case 3
                Return 4
            Case 4
                Return 8
            Case 5
                Return 9
            Case 6
                Return 1
            Case 7
                Return 2
            Case 8
                Return 10
            Case 9
                Return 6
            Case 10
                Return 7
            Case 11
                Return 21
            Case 12
                Return 22
            Case Else
                Return 0
        End Select
    End Function

    Private Shared Function StatUsesParam(kind As Integer) As Boolean
        Select Case kind
            ' Only these kinds keep a parameter; every other kind, Six-Sigma kind 24 included,
            ' gets 0 from SanitizeStatParam.
            Case 7, 18, 21, 23
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function SanitizeStatParam(kind As Integer, p As Double) As Double
        If Not StatUsesParam(kind) Then Return 0
        ' A non-finite value, or one with a magnitude of RO_UNSET or more, is treated as no value
        ' and becomes 0.
        If Double.IsNaN(p) OrElse Double.IsInfinity(p) OrElse Math.Abs(p) >= RO_UNSET Then Return 0
        If kind = 7 Then
            ' For the percentile kind an out-of-range value is only traced; it is still returned
            ' unchanged.
            If p < 0 OrElse p > 1 Then
                CrystalBallUtil.OptTrace("AtRisk: percentile parameter " & p.ToString("R", CultureInfo.InvariantCulture) & " is outside 0..1 - the source model is malformed, value kept as-is")
            End If
        End If
        Return p
    End Function

    Private Shared Function MapOperator(op As Integer) As Integer
        ' Source operators 1 to 5 map to internal 0 to 4; any other code gives 0, the same as
        ' source 2. Codes 6 (range) and 7 (formula mode) are set only in ReadConstraints.
        Select Case op
            Case 1
                Return 3
            Case 2
                Return 0
            Case 3
                Return 4
            Case 4
                Return 1
            Case 5
                Return 2
            Case Else
                Return 0
        End Select
    End Function

    Private Shared Function MapGoalType(g As Integer) As Integer
        ' Only source goals 1 and 3 are distinguished; 2 and every other value give 0.
        Select Case g
            Case 1
                Return 1
            Case 3
                Return 2
            Case Else
                Return 0
        End Select
    End Function

    Private Shared Function MapSolvingMethod(raw As String) As Integer
        If raw Is Nothing Then Return 1
        Dim s As String = raw
        ' Only the text before the first character with code 1 counts, e.g. "Budget" followed by
        ' that character and more text gives 2.
        Dim cut As Integer = s.IndexOf(ChrW(1))
        If cut >= 0 Then s = s.Substring(0, cut)
        ' ORDER and PROJECT share code 3, and GROUPING and unknown names share 1; no name gives 4.
        Select Case s.Trim().ToUpperInvariant()
            Case "BUDGET"
                Return 2
            Case "ORDER"
                Return 3
            Case "PROJECT"
                Return 3
            Case "SCHEDULE"
                Return 5
            Case "GROUPING"
                Return 1
            Case Else
                Return 1
        End Select
    End Function

    ' Soft-constraint penalty: w*(EXP(DEVIATION/s)-1) is exponential,
    ' [w*]DEVIATION is linear
    Private Shared Sub ParsePenalty(f As String, c As ARCon)
        ' The defaults mean an empty or missing formula gives a linear penalty with weight 1,
        ' without any trace.
        c.PenaltyKind = 0
        c.SoftWeight = 1
        If f Is Nothing Then Return
        Dim trimmed As String = f.Trim()
        If trimmed.Length = 0 Then Return
        ' Spaces are removed and the text is uppercased, so "= 100 * (exp(Deviation / 10) - 1)"
        ' still matches the patterns.
        Dim s As String = trimmed.ToUpperInvariant().Replace(" ", "")
        If s.StartsWith("=") Then s = s.Substring(1)
        ' Only the leading weight is stored; the divisor just has to match. The patterns have no
        ' minus sign, so a negative number falls through to the warning at the end.
        Dim expMatch As Match = Regex.Match(s, "^([0-9.]+)\*\(EXP\(DEVIATION/([0-9.]+)\)-1\)$")
        Dim w As Double
        ' A weight that fails to parse (e.g. "1.2.3") or is not positive moves on to the linear
        ' test. That test cannot match the EXP form, so such formulas end at the warning.
        If expMatch.Success AndAlso Double.TryParse(expMatch.Groups(1).Value, NumberStyles.Float, CultureInfo.InvariantCulture, w) AndAlso w > 0 Then
            c.PenaltyKind = 1
            c.SoftWeight = w
            Return
        End If
        ' Accepted forms include "DEVIATION", "2*DEVIATION", "2DEVIATION" and "*DEVIATION".
        Dim linMatch As Match = Regex.Match(s, "^([0-9.]+)?\*?DEVIATION$")
        If linMatch.Success Then
            Dim k As Double = 1
            If linMatch.Groups(1).Success AndAlso linMatch.Groups(1).Value.Length > 0 Then
                ' A failed TryParse sets k to 0, which the next line turns into 1.
                Double.TryParse(linMatch.Groups(1).Value, NumberStyles.Float, CultureInfo.InvariantCulture, k)
            End If
            If k <= 0 Then k = 1
            c.PenaltyKind = 0
            c.SoftWeight = k
            Return
        End If
        CrystalBallUtil.OptTrace("AtRisk: unrecognised penalty formula '" & trimmed & "', falling back to a linear penalty with weight 1")
    End Sub

    ''' <summary>
    ''' Example: "true, false, True" gives isInteger True, exclMin False and exclMax True. Missing
    ''' or unparsable parts stay False, and parts past the third are ignored.
    ''' </summary>
    Private Shared Sub ParseFlags(flags As String, ByRef isInteger As Boolean, ByRef exclMin As Boolean, ByRef exclMax As Boolean)
        isInteger = False
        exclMin = False
        exclMax = False
        If flags Is Nothing Then Return
        Dim parts() As String = flags.Split(New Char() {","c})
        If parts.Length > 0 Then Boolean.TryParse(parts(0).Trim(), isInteger)
        If parts.Length > 1 Then Boolean.TryParse(parts(1).Trim(), exclMin)
        If parts.Length > 2 Then Boolean.TryParse(parts(2).Trim(), exclMax)
    End Sub

End Class
