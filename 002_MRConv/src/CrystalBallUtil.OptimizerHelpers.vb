' Reads forecast spec limits and requirement bounds from a spreadsheet model, parses cell
' references, numbers and comparison equations, and writes JSON fragments by hand. Cell text flows
' through ParseA1, which NormCell and SheetOf wrap so addresses from different sources compare as
' lowercase "sheet!row:col" keys. JKey, JKeyCell, JNum and JStr build JSON with invariant culture
' so output does not depend on the machine locale. The constructor stores the Excel application
' that GetForecastSpecs and isCBRunning use, so it must run first; spec lookup failures are traced
' rather than thrown.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml.Serialization
Imports System.Text
Imports System.Globalization
Imports Excel = Microsoft.Office.Interop.Excel
Partial Public Class CrystalBallUtil

    Private optRptDecVars As New List(Of CrystalBallUtil.RptDecVar)
    Private argSeparator As String = ","


#Region "graph"
    ''' <summary>
    ''' Reads each limit with one add-in macro call, passing a different selector argument. Any
    ''' result of magnitude 1e300 or more is treated as unset and reported as zero, so callers
    ''' cannot tell an unset limit from a real zero. An empty cell or any exception also leaves all
    ''' three at zero.
    ''' </summary>
    Private Sub GetForecastSpecs(ByVal foreCell As String, _
                                 ByRef lsl As Double, ByRef usl As Double, ByRef target As Double)
        lsl = 0 : usl = 0 : target = 0
        If foreCell Is Nothing OrElse foreCell.Length = 0 Then Exit Sub
        Try
            lsl = NDbl(xlApp.Run("'CBDevKit.xla'!cb.GetFore", foreCell, 20))
            usl = NDbl(xlApp.Run("'CBDevKit.xla'!cb.GetFore", foreCell, 21))
            target = NDbl(xlApp.Run("'CBDevKit.xla'!cb.GetFore", foreCell, 22))
            If Math.Abs(lsl) >= 1.0E+300 Then lsl = 0
            If Math.Abs(usl) >= 1.0E+300 Then usl = 0
            If Math.Abs(target) >= 1.0E+300 Then target = 0
            OptTrace("  SPECS " & foreCell & " lsl=" _
                     & lsl.ToString(System.Globalization.CultureInfo.InvariantCulture) & " usl=" _
                     & usl.ToString(System.Globalization.CultureInfo.InvariantCulture) & " target=" _
                     & target.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
            OptTrace("  SPECS " & foreCell & " FAILED: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the target only when the function code is 13; every other code yields zero.
    ''' </summary>
    Private Shared Function SixSigmaExtra(ByVal ssFunc As Integer, ByVal target As Double) As Double
        If ssFunc = 13 Then
            SixSigmaExtra = target
        Else
            SixSigmaExtra = 0
        End If
    End Function
    ''' <summary>
    ''' Scans every requirement of optModel whose cell normalizes to the same key as foreCell,
    ''' taking CVal1 as lsl when Stat is 8 and as usl when Stat is 9. A later match overwrites an
    ''' earlier one, and both stay zero when nothing matches or no model is loaded.
    ''' </summary>
    Private Sub FindSpecLimits(ByVal foreCell As String, ByRef lsl As Double, ByRef usl As Double)
        lsl = 0 : usl = 0
        If optModel Is Nothing Then Exit Sub
        Dim fk As String = NormCell(foreCell)
        For Each r As MRConv.CrystalBallUtil.CBOptItem In optModel.Requirements
            If NormCell(r.ForecastCell) = fk Then
                If r.Stat = 8 Then lsl = r.CVal1
                If r.Stat = 9 Then usl = r.CVal1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Operator codes are "&lt;=" 0, "&gt;=" 1, "&lt;&gt;" and "=" 2, "&lt;" 3, "&gt;" 4. Example
    ''' "=A1&gt;=5": "&lt;=" is not found, "&gt;=" is found at 3, so lhs "=A1" becomes "A1", rhs is
    ''' "5" and opOut is 1. Returns False when no operator occurs after index 0 or a side is empty,
    ''' though lhs, rhs and opOut may already be set.
    ''' </summary>
    Private Shared Function SplitEquation(ByVal eq As String, ByRef lhs As String, ByRef rhs As String, ByRef opOut As Integer) As Boolean
        Dim s As String = eq.Trim()
        '   Order matters: double-char ops before single-char ops so ">= <= <>" isn't mis-split.
        Dim opStrs() As String = {"<=", ">=", "<>", "=", "<", ">"}
        Dim opCodes() As Integer = {0, 1, 2, 2, 3, 4}
        For i As Integer = 0 To opStrs.Length - 1
            Dim pos As Integer = s.IndexOf(opStrs(i), Math.Min(1, s.Length), StringComparison.Ordinal)
            ' The search starts after position 0 so a leading formula "=" is not taken as the
            ' operator; "=A1>5" splits at ">" and "=A1=5" at the second "=".
            If pos > 0 Then
                lhs = s.Substring(0, pos).Trim()
                rhs = s.Substring(pos + opStrs(i).Length).Trim()
                '   Strip leading "=" if this is a formula cell (LHS could be "=A1").
                If lhs.StartsWith("=") Then lhs = lhs.Substring(1).Trim()
                opOut = opCodes(i)
                Return lhs.Length > 0 AndAlso rhs.Length > 0
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' CDbl converts strings with the current culture, unlike ParseNum; Nothing or any value that
    ''' cannot convert gives 0.
    ''' </summary>
    Private Shared Function NDbl(ByVal o As Object) As Double
        Try
            If o Is Nothing Then Return 0
            Return CDbl(o)
        Catch
            Return 0
        End Try
    End Function
    Private Shared Function SafeStr(ByVal o As Object) As String
        Try
            If o Is Nothing Then Return ""
            Return o.ToString()
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads the Forecast member late-bound, so any object exposing it works. If the range itself
    ''' yields no address, its Cell member is tried; every failure gives "".
    ''' </summary>
    Private Shared Function ForecastCellAddr(ByVal o As Object) As String
        Dim rng As Object = Nothing
        Try
            rng = o.Forecast
        Catch
            Return ""
        End Try
        If rng Is Nothing Then Return ""
        '   Primary: location-qualified + full-range capture.
        Dim s As String = LocAddr(rng)
        If s.Length > 0 Then Return s
        '   Fallback: single cell.
        Try
            Return LocAddr(rng.Cell)
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Gives a sheet-qualified address without "$", e.g. "Sheet1!B3", or "Sheet1!B3:C5" for a
    ''' multi-cell range. The sheet name is never quoted; ParseA1 splits at the last "!", so names
    ''' with spaces still parse.
    ''' </summary>
    Private Shared Function LocAddr(ByVal rng As Object) As String
        Try
            Dim r As Excel.Range = CType(rng, Excel.Range)
            Return r.Worksheet.Name & "!" & r.Address(False, False, Excel.XlReferenceStyle.xlA1)
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Removes one enclosing pair of double quotes after trimming the outside; text inside the
    ''' quotes is not trimmed.
    ''' </summary>
    Private Shared Function StripQuotes(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim t As String = s.Trim()
        If t.Length >= 2 AndAlso t.StartsWith(Chr(34)) AndAlso t.EndsWith(Chr(34)) Then
            Return t.Substring(1, t.Length - 2)
        End If
        Return t
    End Function
    ''' <summary>
    ''' Returns 0 for Nothing, empty or unparsable text. "12.5%" gives 0.125. "12,5" fails the first
    ''' parse, then becomes "12.5", giving 12.5; a comma always reaches the fallback as a decimal
    ''' point, so "1,234" gives 1.234.
    ''' </summary>
    Private Shared Function ParseNum(ByVal s As String) As Double
        If s Is Nothing Then Return 0
        Dim t As String = s.Trim()
        If t.Length = 0 Then Return 0
        Dim isPct As Boolean = t.EndsWith("%")
        If isPct Then t = t.Substring(0, t.Length - 1).Trim()
        Dim v As Double = 0
        ' Thousands grouping is not allowed here, so a decimal comma ("12,5") goes to the fallback.
        If Not Double.TryParse(t, System.Globalization.NumberStyles.Any And Not System.Globalization.NumberStyles.AllowThousands,
                               System.Globalization.CultureInfo.InvariantCulture, v) Then
            If Not Double.TryParse(t.Replace(",", "."), System.Globalization.NumberStyles.Any,
                                   System.Globalization.CultureInfo.InvariantCulture, v) Then
                Return 0
            End If
        End If
        If isPct Then v = v / 100.0
        Return v
    End Function
    ''' <summary>
    ''' Produces zero-based row and column. Example "'My Sheet'!$AB$12": sheet "My Sheet", letters
    ''' AB give 28 so col0 is 27, and row 12 gives row0 11. A missing or non-numeric part becomes 0,
    ''' and without a "!" the sheet stays defSheet.
    ''' </summary>
    Private Shared Sub ParseA1(ByVal a1 As String, ByVal defSheet As String, _
                               ByRef sheet As String, ByRef row0 As Integer, ByRef col0 As Integer)
        sheet = defSheet : row0 = 0 : col0 = 0
        If a1 Is Nothing Then Exit Sub
        Dim s As String = a1.Trim()
        '   Extract sheet prefix if present (last '!')
        Dim bang As Integer = s.LastIndexOf("!"c)
        If bang >= 0 Then
            Dim sp As String = s.Substring(0, bang).Trim()
            '   Strip single quotes from sheet name if present: 'MySheet'!A1.
            If sp.StartsWith("'") AndAlso sp.EndsWith("'") AndAlso sp.Length >= 2 Then
                sp = sp.Substring(1, sp.Length - 2)
            End If
            If sp.Length > 0 Then sheet = sp
            s = s.Substring(bang + 1)
        End If
        '   Strip $ (doesn't affect identity) and trim
        s = s.Replace("$", "").Trim()
        '   Column letters then row digits
        Dim i As Integer = 0, c As Integer = 0, r As Integer = 0
        While i < s.Length AndAlso Char.IsLetter(s(i))
            ' Base-26 with A=1: each letter shifts the total one place, so "AB" is 1*26+2 = 28.
            c = c * 26 + (AscW(Char.ToUpperInvariant(s(i))) - AscW("A"c) + 1)
            i += 1
        End While
        Dim rowS As String = s.Substring(i)
        Integer.TryParse(rowS, r)
        col0 = If(c > 0, c - 1, 0)
        row0 = If(r > 0, r - 1, 0)
    End Sub
    ''' <summary>
    ''' Example "Sheet1!$B$3" gives "sheet1!2:1", so case and "$" do not affect matching. A
    ''' reference without a sheet gives "!2:1" and never equals a qualified one.
    ''' </summary>
    Private Shared Function NormCell(ByVal a1 As String) As String
        Dim sh As String = "" : Dim r0 As Integer = 0 : Dim c0 As Integer = 0
        ParseA1(a1, "", sh, r0, c0)
        Return (sh & "!" & r0.ToString() & ":" & c0.ToString()).ToLowerInvariant()
    End Function
    Private Shared Function SheetOf(ByVal a1 As String) As String
        Dim sh As String = "" : Dim r0 As Integer = 0 : Dim c0 As Integer = 0
        ParseA1(a1, "", sh, r0, c0)
        Return sh
    End Function
    ''' <summary>
    ''' Inverse of the ParseA1 column step. For col0 27, c is 28: k=1 adds "B" and c becomes 1, then
    ''' k=0 adds "A", giving "AB".
    ''' </summary>
    Private Shared Function ColLetters(ByVal col0 As Integer) As String
        Dim c As Integer = col0 + 1 : Dim s As String = ""
        While c > 0
            Dim k As Integer = (c - 1) Mod 26 : s = ChrW(Asc("A"c) + k) & s : c = (c - 1) \ 26
        End While
        Return s
    End Function
    Private Shared Function Trunc(ByVal s As String, ByVal n As Integer) As String
        If s Is Nothing Then Return ""
        If s.Length <= n Then Return s Else Return s.Substring(0, n)
    End Function
    Private Shared Function JKey(ByVal k As String) As String
        Return JStr(k) & ":"
    End Function
    ''' <summary>
    ''' Yields "key":{"sheet":"S","row":2,"col":1} with zero-based indices, to be placed inside an
    ''' enclosing JSON object.
    ''' </summary>
    Private Shared Function JKeyCell(ByVal key As String, ByVal sheet As String, _
                                     ByVal row0 As Integer, ByVal col0 As Integer) As String
        Dim sb As New StringBuilder
        sb.Append(JKey(key)) : sb.Append("{")
        sb.Append(JKey("sheet")) : sb.Append(JStr(sheet)) : sb.Append(",")
        sb.Append(JKey("row")) : sb.Append(row0.ToString(CultureInfo.InvariantCulture)) : sb.Append(",")
        sb.Append(JKey("col")) : sb.Append(col0.ToString(CultureInfo.InvariantCulture))
        sb.Append("}")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' JSON has no literal for NaN or infinity, so they are written as 0. "R" keeps enough digits
    ''' for the value to read back exactly.
    ''' </summary>
    Private Shared Function JNum(ByVal v As Double) As String
        If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Return "0"
        Return v.ToString("R", CultureInfo.InvariantCulture)
    End Function
    Private Shared Function JStr(ByVal s As String) As String
        If s Is Nothing Then s = ""
        Dim sb As New StringBuilder
        sb.Append(Chr(34))
        For Each ch As Char In s
            Select Case ch
                Case Chr(34) : sb.Append("\" & Chr(34))
                Case "\" : sb.Append("\\")
                Case Chr(8) : sb.Append("\b")
                Case vbTab : sb.Append("\t")
                Case vbLf : sb.Append("\n")
                Case Chr(12) : sb.Append("\f")
                Case vbCr : sb.Append("\r")
                Case Else
                    If ch < " "c Then
                        sb.Append("\u" & AscW(ch).ToString("x4"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        sb.Append(Chr(34))
        Return sb.ToString()
    End Function



#End Region
    ''' <summary>
    ''' Stores the settings, data and Excel application the other methods rely on, and starts the
    ''' conversion count at zero.
    ''' </summary>
    Public Sub New(ByVal settings As ConvertionSettings, ByVal exclData As ExcelData, ByVal app As Excel.Application)
        convertionSettings = settings
        excelData = exclData
        reportModel = New ReportModel
        Try
            xlApp = app
            convcount = 0
        Catch exc As Exception
            MsgBox(Launcher.GetLocalization("Error loading Excel"), MsgBoxStyle.Exclamation)
            Stop
        End Try
    End Sub

    ''' <summary>
    ''' Compares only the first 12 characters of each add-in description and returns True at the
    ''' first connected match; xlApp must already be set.
    ''' </summary>
    Public Function isCBRunning() As Boolean
        '   checks whether the Crystal Ball COM add-in is connected
        Dim Addin As Microsoft.Office.Core.COMAddIn
        For Each Addin In xlApp.COMAddIns
            If Left(Addin.Description, 12) = "Crystal Ball" And Addin.Connect = True Then
                Return True
            End If
        Next
        Return False
    End Function


End Class
