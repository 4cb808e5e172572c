Imports System.Globalization
Imports System.Text

Partial Public Class AtRiskUtil

#Region "RiskOptimization -> RiskOptimizer"

#Region "Model-building helpers (range expansion, label truncation, A1/JSON)"

    ' Expands a bound range ("$C$20:$C$22") into one cell reference per variable.
    '   - null / empty  -> nothing to assign (per-variable column bound kept).
    '   - mismatched count -> flag a warning, nothing assigned here.
    '   - full match    -> assign by row order.
    Private Shared Sub ExpandBoundRange(ByVal ref As String, ByVal varCount As Integer,
                                        ByVal outCells As List(Of String), ByVal what As String, ByVal groupName As String)
        ' Clearing first makes every early exit below leave outCells empty rather than holding
        ' earlier cells.
        outCells.Clear()
        If ref Is Nothing OrElse ref.Trim().Length = 0 Then Exit Sub
        Dim [single] As New List(Of String)
        ExpandRange(ref, [single])
        ' One entry (a single cell, not a range) assigns nothing here, so the caller's
        ' per-variable bound is kept.
        If [single].Count <= 1 Then Exit Sub   ' not a real range -> leave to the column bound
        If [single].Count <> varCount Then
            CrystalBallUtil.OptTrace("AtRisk: group " & groupName & " has " & CStr(varCount) & " variables but its " & what &
                                     " range holds " & CStr([single].Count) & " cells; the first one is applied to all of them")
            ' On a count mismatch outCells stays empty, and only the trace records it.
            Exit Sub
        End If

        ' single.Count = varCount -> row order
        outCells.AddRange([single])
    End Sub

    ' Expands an A1 range ("$C$10:$H$10" or "Sheet1!$C$10:$C$14") into one Excel reference
    ' per single cell, each prefixed with the sheet. A non-range single cell is returned as-is.
    ' Row-major order: the columns vary fastest along each row.
    Private Shared Sub ExpandRange(ByVal a1 As String, ByVal outCells As List(Of String))
        If a1 Is Nothing OrElse a1.Trim().Length = 0 Then Exit Sub
        Dim s As String = a1.Trim()
        Dim sheet As String = ""
        ' LastIndexOf takes the text up to the last "!" as the sheet, keeping a quoted name that
        ' contains "!".
        Dim bang As Integer = s.LastIndexOf("!"c)
        If bang >= 0 Then
            sheet = s.Substring(0, bang).Trim()
            ' This strips one pair of quotes, so "'My Sheet'" becomes "My Sheet". The length check
            ' keeps a lone "'" as it is.
            If sheet.StartsWith("'") AndAlso sheet.EndsWith("'") AndAlso sheet.Length >= 2 Then
                sheet = sheet.Substring(1, sheet.Length - 2)
            End If
            s = s.Substring(bang + 1)
        End If

        Dim colon As Integer = s.IndexOf(":"c)
        If colon < 0 Then
            ' A single cell keeps its own text, "$" signs included. Only the sheet is put back,
            ' unquoted.
            outCells.Add(If(sheet.Length > 0, sheet & "!" & s, s)) ' a single cell
            Exit Sub
        End If

        Dim r1 As String = s.Substring(0, colon)
        Dim r2 As String = s.Substring(colon + 1)
        Dim row1, col1, row2, col2 As Integer
        Dim dummy As String = ""
        ' ParseA1 gives the row in the first out value and the column in the second. The sheet
        ' comes from the outer prefix, so dummy is thrown away.
        ParseA1(r1, "", dummy, row1, col1)
        ParseA1(r2, "", dummy, row2, col2)

        ' Min/Max lets reversed corners work, so "C22:C20" expands the same as "C20:C22".
        Dim rS As Integer = Math.Min(row1, row2)
        Dim rE As Integer = Math.Max(row1, row2)
        Dim cS As Integer = Math.Min(col1, col2)
        Dim cE As Integer = Math.Max(col1, col2)

        ' Row-major order means "$C$10:$D$11" gives C10, D10, C11, D11. Range cells always come
        ' out absolute.
        For rr As Integer = rS To rE
            For ccA As Integer = cS To cE
                ' rr is 0-based, hence +1. The sheet is put back without quotes, so a name with
                ' spaces comes back unquoted.
                Dim localRef As String = "$" & ARColLetters(ccA) & "$" & (rr + 1).ToString(CultureInfo.InvariantCulture)
                outCells.Add(If(sheet.Length > 0, sheet & "!" & localRef, localRef))
            Next
        Next
    End Sub

    ' Parses an A1 cell reference (optionally absolute "$", optionally sheet-prefixed) into
    ' a 0-based row and column plus the sheet name (defSheet when the ref has no sheet).
    Private Shared Sub ParseA1(ByVal a1 As String, ByVal defSheet As String,
                               ByRef sheet As String, ByRef row0 As Integer, ByRef col0 As Integer)
        sheet = defSheet
        row0 = 0
        col0 = 0
        If a1 Is Nothing Then Exit Sub

        Dim s As String = a1.Trim()
        ' Formula-style text such as "=Sheet1!A1" is accepted.
        If s.StartsWith("=") Then s = s.Substring(1).Trim()
        ' Drop an optional sheet prefix ("Sheet1!" / "'My Sheet'!").
        Dim bang As Integer = s.LastIndexOf("!"c)
        If bang >= 0 Then
            Dim sp As String = s.Substring(0, bang).Trim()
            If sp.StartsWith("'") AndAlso sp.EndsWith("'") AndAlso sp.Length >= 2 Then sp = sp.Substring(1, sp.Length - 2)
            If sp.Length > 0 Then sheet = sp
            s = s.Substring(bang + 1)
        End If
        ' A range reference resolves via its first cell.
        Dim colon As Integer = s.IndexOf(":"c)
        ' From "A1:B2" only "A1" is kept.
        If colon >= 0 Then s = s.Substring(0, colon)
        s = s.Replace("$", "").Trim()

        Dim k As Integer = 0
        Dim cv As Integer = 0
        While k < s.Length AndAlso Char.IsLetter(s(k))
            ' Column letters count in base 26 with no zero digit: "AB" is 1*26 + 2 = 28, so col0
            ' is 27.
            cv = cv * 26 + (AscW(Char.ToUpperInvariant(s(k))) - AscW("A"c) + 1)
            k += 1
        End While
        Dim rv As Integer = 0
        ' A failed parse, such as trailing non-digits, leaves rv at 0 and so row0 at 0.
        If k < s.Length Then Integer.TryParse(s.Substring(k), rv)

        ' Missing letters or digits fall back to index 0, so a malformed ref resolves to A1
        ' instead of failing.
        col0 = If(cv > 0, cv - 1, 0)
        row0 = If(rv > 0, rv - 1, 0)
    End Sub

    ' A1 column letters (0-based) -> A,...,Z,AA,AB,...
    Private Shared Function ARColLetters(ByVal col0 As Integer) As String
        ' This is the inverse of ParseA1: col0 27 gives n 28, rem 1 "B", then n 1, rem 0 "A", so
        ' "AB". A col0 below 0 returns "".
        Dim n As Integer = col0 + 1
        Dim sb As String = ""
        While n > 0
            Dim [rem] As Integer = (n - 1) Mod 26
            sb = ChrW(AscW("A"c) + [rem]) & sb
            n = (n - 1) \ 26
        End While
        Return sb
    End Function

    ' First-n character truncation for display fields.
    Private Shared Function Trunc(ByVal s As String, ByVal n As Integer) As String
        If s Is Nothing Then Return ""
        ' n must be 0 or more, because Substring throws on a negative length.
        If s.Length <= n Then Return s
        Return s.Substring(0, n)
    End Function

    ' JSON object key      (quoted, escaped, then colon)
    Private Shared Function JKey(ByVal k As String) As String
        Return JStr(k) & ":"
    End Function

    ' JSON object key whose value is a cellRef object
    Private Shared Function JKeyCell(ByVal key As String, ByVal sheet As String, ByVal row0 As Integer, ByVal col0 As Integer) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append(JKey(key))
        sb.Append("{")
        sb.Append(JKey("sheet")) : sb.Append(JStr(sheet)) : sb.Append(",")
        sb.Append(JKey("row")) : sb.Append(row0.ToString(CultureInfo.InvariantCulture)) : sb.Append(",")
        sb.Append(JKey("col")) : sb.Append(col0.ToString(CultureInfo.InvariantCulture))
        sb.Append("}")
        Return sb.ToString()
    End Function

    ' JSON object key whose value is a cellRef derived from an A1/formula address
    Private Shared Function JKeyCellFromA1(ByVal key As String, ByVal a1 As String) As String
        Dim sheet As String = ""
        Dim rr As Integer, cc As Integer
        ' A ref without a sheet prefix writes "sheet":"".
        ParseA1(a1, "", sheet, rr, cc)
        Return JKeyCell(key, sheet, rr, cc)
    End Function

    ' JSON number (invariant, round-trip precision).
    Private Shared Function JNum(ByVal v As Double) As String
        ' JSON has no NaN or Infinity literal, so both are written as 0.
        If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Return "0"
        ' "R" keeps round-trip digits, and the invariant culture keeps "." as the decimal point in
        ' any locale.
        Return v.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ' JSON string with the mandatory escapes.
    Private Shared Function JStr(ByVal s As String) As String
        If s Is Nothing Then s = ""
        Dim sb As New System.Text.StringBuilder()
        sb.Append(""""c)
        For Each ch As Char In s
            Select Case ch
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case ChrW(8) : sb.Append("\b")
                Case ChrW(9) : sb.Append("\t")
                Case ChrW(10) : sb.Append("\n")
                Case ChrW(12) : sb.Append("\f")
                Case ChrW(13) : sb.Append("\r")
                Case Else
                    If AscW(ch) < 32 Then
                        sb.Append("\u" & AscW(ch).ToString("x4"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        sb.Append(""""c)
        Return sb.ToString()
    End Function

#End Region

#Region "Model-building records"

    ' A decision variable: its cell (Sheet/Row0/Col0), label, type, numeric bounds and
    ' step, optional bound cell references and an optional explicit list of values.
    Private Class ARVar
        Public Sheet As String = ""
        Public Row0 As Integer
        Public Col0 As Integer
        Public Label As String = ""
        Public VType As Integer              ' variable type
        Public Vmin As Double                ' numeric min
        Public Vmax As Double                ' numeric max
        Public VStep As Double               ' step / grid
        Public MinRef As String = ""         ' A1 min bound cell, if dedicated
        Public MaxRef As String = ""         ' A1 max bound cell, if dedicated
        Public ValueListRef As String = ""   ' value-list anchor cell (A1)
        Public ValueList As New List(Of Double) ' explicit discrete values
        Public GroupIndex As Integer = -1    ' owning ARGroup index (-1 when ungrouped)
    End Class

    ' A variable group. VarIdx indexes into ARModel.Vars.
    Private Class ARGroup
        Public Name As String = ""
        Public Method As Integer             ' grouping method
        Public SlotCount As Integer
        ''' <summary>
        ''' These are positions in ARModel.Vars, so Vars must not be reordered once groups hold
        ''' them.
        ''' </summary>
        Public VarIdx As New List(Of Integer)
    End Class

    ' A constraint: record + the shared soft/hard fields.
    Private Class ARCon
        Public Name As String = ""
        Public Sheet As String = ""
        Public Row0 As Integer, Col0 As Integer
        Public StatKind As Integer
        Public Param1 As Double, Param2 As Double
        Public SSFunc As Integer = -1
        Public SSLower As Double, SSUpper As Double, SSExtra As Double
        Public SSLowerRef As String = "", SSUpperRef As String = "", SSExtraRef As String = ""
        Public Op As Integer
        Public RhsA As Double, RhsB As Double
        Public RhsARef As String = "", RhsBRef As String = ""
        Public IsSoft As Boolean
        Public SoftWeight As Double = 1.0
        Public PenaltyKind As Integer
        Public ScopeSample As Boolean
        ' Formula-mode constraint: formula text and the cell that holds it.
        Public IsFormulaMode As Boolean
        Public FormulaText As String = ""
        Public FormulaCellRef As String = ""
        Public Precision As Double
        Public UseEF As Boolean, EfLo As Double, EfHi As Double, EfN As Integer
        Public Function CloneCon() As ARCon
            ' The copy is shallow, but every field is a value type or an immutable string, so the
            ' clone shares no mutable state.
            Return CType(MemberwiseClone(), ARCon)
        End Function
    End Class

    ' The whole model.
    Private Class ARModel
        ' Objective.
        Public ObjSheet As String = "", ObjRow0 As Integer, ObjCol0 As Integer
        Public ObjHasCell As Boolean
        Public ObjStat As Integer
        Public ObjParam As Double
        Public ObjSSFunc As Integer = -1
        Public ObjSSLower As Double, ObjSSUpper As Double, ObjSSExtra As Double
        Public ObjSSLowerRef As String = "", ObjSSUpperRef As String = "", ObjSSExtraRef As String = ""
        Public ObjMode As Integer
        Public ObjTarget As Double            ' target value
        Public AnalysisEF As Boolean
        ' Variables, their groups, constraints.
        Public Vars As New List(Of ARVar)
        Public Groups As New List(Of ARGroup)
        Public Cons As New List(Of ARCon)
        ' Run settings.
        Public Samples As Integer = 1000
        Public MaxIterations As Integer = 5000
        Public MaxTimeSeconds As Integer = 3600
        Public StagnationTrials As Integer = 2500
        Public StagnationDeviation As Double = 0.000001
        Public StopOnError As Boolean
        Public UseCRN As Boolean = True
        Public CrnSeed As Integer = 12345
        Public UseRandomSeed As Boolean
        ' Efficient Frontier setting: trials run per efficient-frontier value.
        Public EfTrialsPerValue As Integer
    End Class

#End Region

#End Region

End Class
