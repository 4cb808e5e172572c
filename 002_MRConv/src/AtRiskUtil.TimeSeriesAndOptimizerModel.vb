' Converts @RISK time-series property functions into flags in a StringMap and rewrites the
' converted formula to match; it also resolves Excel names and ranges, and reads an @RISK
' optimization model into an ARModel that is emitted as JSON. readTimeSeriesShape runs first and
' writes the ts* flags. addTimeSeriesTail, timeSeriesStart and shapeTimeSeriesFormula later read
' only those flags, so the map is their only shared state. The optimizer path starts at
' EmitAtRiskOptimizerModel. It reads the ro_HiddenInfo sheet (header check, objective cells, run
' settings, variable groups, constraints), adjusts the model, builds JSON and writes it to two
' sheets.
Imports MRConv.CrystalBallUtil
Imports MRConv.SimCoreUtil

Partial Public Class AtRiskUtil

#Region "Time series converter"
    ' ===================================================================
    ' Time series. At Risk sets the transformation of a time series
    ' with property functions like RiskTSTransform and RiskTSIntegrate.
    ' The simulation core handles this with property flags (tsPath,
    ' tsSquare, tsSum and so on), so the converter decomposes these
    ' functions into the needed flags of the map.
    ' ===================================================================

    ' Reads the time series shape of a distribution formula from its
    ' properties, starting at firstProperty, into flags of the map.
    Public Function readTimeSeriesShape(ByRef map As StringMap, ByRef formula As String, firstProperty As Integer) As Boolean
        'see if there is time series shape
        Dim transform As Integer = 0
        ' A transform or integration value of 0 means the property is absent. The same 0 also
        ' drives the flag table below, so an explicit RiskTSTransform(0, ...) behaves like no
        ' transform.
        Dim integration As Integer = 0
        Dim shift As String = ""
        Dim integrand As String = ""
        Dim drift As String = ""
        ' Holds the names of property functions that have no counterpart. They are reported later
        ' through the tsDropped flag and do not block conversion.
        Dim dropped As New List(Of String)

        ' Scans every property from firstProperty up to the parameter count, inclusive. If a
        ' property appears twice, the later one overwrites what the earlier one stored.
        For index As Integer = firstProperty To totalNumberOfParameters(formula)
            Dim parameter As Object = extractParameter(formula, index)
            If parameter IsNot Nothing Then
                Dim text As String = parameter.ToString().Trim()
                If text.Length <> 0 Then
                    ' Function names are compared in upper case, so riskTStransform( matches too.
                    ' The opening bracket in the prefix keeps longer names that share the start
                    ' from matching.
                    If text.ToUpperInvariant().StartsWith("RISKTSTRANSFORM(", StringComparison.Ordinal) Then
                        If Not tryLiteralInteger(extractParameter(text, 1), transform) Then
                            Return notConvertedTimeSeries(map, "the type of RiskTSTransform is not a number")
                        End If
                        ' The second argument of RiskTSTransform is the shift, kept as formula
                        ' text. It may be a cell reference, not only a number.
                        shift = toText(extractParameter(text, 2)).Trim()
                    ElseIf text.ToUpperInvariant().StartsWith("RISKTSINTEGRATE(", StringComparison.Ordinal) Then
                        If Not tryLiteralInteger(extractParameter(text, 1), integration) Then
                            Return notConvertedTimeSeries(map, "the order of RiskTSIntegrate is not a number")
                        End If
                        ' The argument positions depend on the order. For order 2, argument 2 is
                        ' the drift (previous value C-1) and argument 3 is the start constant C0.
                        ' For order 1, argument 2 is C0.
                        integrand = toText(extractParameter(text, If(integration = 2, 3, 2))).Trim()
                        drift = If(integration = 2, toText(extractParameter(text, 2)).Trim(), "")
                    ElseIf text.ToUpperInvariant().StartsWith("RISKTSSEASONALITY(", StringComparison.Ordinal) Then
                        Dim season As Integer
                        ' Seasonality is accepted only when its first argument is the literal 0.
                        ' Any other value, including a reference, rejects the whole conversion.
                        If tryLiteralInteger(extractParameter(text, 1), season) AndAlso season = 0 Then Continue For
                        Return notConvertedTimeSeries(map, "RiskTSSeasonality")
                    Else
                        ' Keeps only the function name, e.g. RiskName("x") is recorded as
                        ' RiskName. If the bracket is at position 0 or there is none, the whole
                        ' text is kept.
                        Dim bracket As Integer = text.IndexOf("("c)
                        If bracket > 0 Then
                            dropped.Add(text.Substring(0, bracket))
                        Else
                            dropped.Add(text)
                        End If
                    End If
                End If
            End If
        Next

        ' All checks run before any ts flag is written. A False result therefore leaves only the
        ' comment in the map, never a partial set of flags.
        If transform < 0 OrElse transform > 2 Then
            Return notConvertedTimeSeries(map, "RiskTSTransform(" & CStr(transform) & ", ...)")
        ElseIf integration < 0 OrElse integration > 2 Then
            Return notConvertedTimeSeries(map, "RiskTSIntegrate(" & CStr(integration) & ", ...)")
        ElseIf transform = 2 AndAlso integration = 2 Then
            Return notConvertedTimeSeries(map, "RiskTSTransform(2, ...) with RiskTSIntegrate(2, ...), the square of a second-order integration")
        End If

        ' A second-order integration needs both C0 and C-1, because the rebuilt formula starts
        ' from their difference.
        If integration = 2 Then
            If integrand.Length = 0 OrElse drift.Length = 0 Then
                Return notConvertedTimeSeries(map, "RiskTSIntegrate(2, ...) without both constants")
            End If
        End If
        If integration = 1 AndAlso integrand.Length = 0 Then
            Return notConvertedTimeSeries(map, "RiskTSIntegrate without the constant C0")
        End If

        ' The flag table is keyed by the (transform, integration) pair. (1,1) gives tsPath; (0,1)
        ' gives tsSum; (1,0) gives tsExp; (1,2) gives tsPath and tsPath2; (0,2) gives tsSum2;
        ' transform 2 gives tsSquare. The pair (0,0) adds no flags at all.
        If transform = 1 AndAlso integration = 1 Then
            map.addElement("tsPath", "true")
            map.addElement("tsC0", integrand)
        End If
        If transform = 0 AndAlso integration = 1 Then
            map.addElement("tsSum", "true")
            map.addElement("tsC0", integrand)
        End If
        If transform = 1 AndAlso integration = 0 Then
            map.addElement("tsExp", "true")
        End If
        If transform = 1 AndAlso integration = 2 Then
            map.addElement("tsPath", "true")
            map.addElement("tsPath2", "true")
            map.addElement("tsC0", integrand)
            map.addElement("tsCm1", drift)
        End If
        If transform = 0 AndAlso integration = 2 Then
            map.addElement("tsSum2", "true")
            map.addElement("tsC0", integrand)
            map.addElement("tsCm1", drift)
        End If
        ' The square is combined only with order 0 or 1, since (2,2) was rejected above. Only
        ' order 1 brings a start constant.
        If transform = 2 Then
            map.addElement("tsSquare", "true")
            If integration = 1 Then map.addElement("tsC0", integrand)
        End If

        Dim number As Double
        ' A shift that parses as zero (e.g. "0" or "0.0") is treated as no shift. A non-numeric
        ' shift such as a reference is always kept.
        Dim zeroShift As Boolean = Double.TryParse(shift, System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, number) AndAlso number = 0
        ' The shift is recorded only for transforms 1 and 2. With transform 0, a shift argument is
        ' ignored.
        If transform = 1 OrElse transform = 2 Then
            If shift.Length > 0 AndAlso Not zeroShift Then map.addElement("tsShift", shift)
        End If
        ' Dropped names are joined with ", " into one flag, e.g. "RiskName, RiskUnits".
        ' shapeTimeSeriesFormula later turns this flag into a comment.
        If dropped.Count > 0 Then map.addElement("tsDropped", String.Join(", ", dropped))
        Return True
    End Function
#End Region

#Region "Time series converter, helpers"
    ''' <summary>
    ''' Writes the localized reason into the map's comment and always returns False. This lets
    ''' callers write Return notConvertedTimeSeries(...) in one step.
    ''' </summary>
    Public Function notConvertedTimeSeries(ByRef map As StringMap, reason As String) As Boolean
        map.addElement("comment", Launcher.GetLocalization("Not converted: no ModelRisk counterpart for the transformation of the time series:") & " " & Launcher.GetLocalization(reason))
        Return False
    End Function

    ' The text of o, empty for Nothing
    Public Function toText(o As Object) As String
        If o Is Nothing Then Return ""
        Return o.ToString()
    End Function

    ' Tries to read the value of o as a small integer constant
    Public Function tryLiteralInteger(o As Object, ByRef value As Integer) As Boolean
        ' Parsing uses the invariant culture, so "2.0" is read as 2 on any locale. On failure,
        ' value keeps whatever the caller passed in.
        Dim numericValue As Double
        If Not Double.TryParse(toText(o).Trim(), System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, numericValue) Then Return False
        ' Fractions and magnitudes above 1000 are rejected, e.g. "1.5" and "5000" both return
        ' False. This keeps the later CInt well inside Integer range.
        If numericValue <> Math.Floor(numericValue) OrElse Math.Abs(numericValue) > 1000 Then Return False
        value = CInt(numericValue)
        Return True
    End Function

    Public Sub addTimeSeriesTail(ByRef MRFormula As String, ByRef map As StringMap)
        ' A path series gets FALSE followed by its start value, and every other series gets TRUE.
        ' Both are passed to addArgument, so the flags must already be set by readTimeSeriesShape.
        If map.findElement("tsPath") IsNot Nothing Then
            addArgument(MRFormula, , "FALSE")
            addArgument(MRFormula, , timeSeriesStart(map))
        Else
            addArgument(MRFormula, , "TRUE")
        End If
    End Sub

    ' The tsPath starting point: the constant C0, plus the shift when given
    Public Function timeSeriesStart(ByRef map As StringMap) As String
        ' For tsPath2 the start is a ratio. For example, if Bracketed leaves 100 and 95 bare and
        ' there is no shift, the result is 100/95.
        Dim start As String = shiftedConstant(map, "tsC0")
        If map.findElement("tsPath2") Is Nothing Then Return start
        Return Bracketed(start) & "/" & Bracketed(shiftedConstant(map, "tsCm1"))
    End Function

    Public Function shiftedConstant(ByRef map As StringMap, key As String) As String
        ' The key must be present in the map: its value is read without a Nothing check, so a
        ' missing key throws here.
        Dim constant As String = map.findElement(key).ToString()
        Dim shift = map.findElement("tsShift")
        If shift Is Nothing Then Return constant
        Return Bracketed(constant) & "+" & Bracketed(shift.ToString())
    End Function

    ' The cumulative sum of a series, built with MMULT, which works on arrays
    Public Function cumulativeSum(series As String) As String
        ' ROW() and COLUMN() without arguments return the rows and columns of the cells holding
        ' the array formula. The comparisons then build triangular matrices of ones, which --
        ' turns from booleans into numbers. For a three-cell column {a;b;c}, the result is
        ' {a;a+b;a+b+c}.
        Return "MMULT(--(TRANSPOSE(ROW())<=ROW()),MMULT(" & series & ",--(TRANSPOSE(COLUMN())<=COLUMN())))"
    End Function

    ''' <summary>
    ''' At most one of tsSum, tsSum2, tsPath2 and tsSquare is set by readTimeSeriesShape, so the
    ''' order of these wrappers does not compound. The shift subtraction must come last, because the
    ''' shift is added inside the start constants and taken off the final value.
    ''' </summary>
    Public Sub shapeTimeSeriesFormula(ByRef MRFormula As String, ByRef map As StringMap)
        If map.findElement("tsSum") IsNot Nothing Then
            ' A first-order sum is C0 plus the running total of the noise.
            MRFormula = "(" & Bracketed(map.findElement("tsC0").ToString()) & "+" & cumulativeSum(MRFormula) & ")"
        End If
        If map.findElement("tsSum2") IsNot Nothing Then
            Dim c0 As String = Bracketed(map.findElement("tsC0").ToString())
            ' For a second order, the running total gives the differences, and a second running
            ' total gives the levels. Example: with C0=10, C-1=8 and noise {1,1}, the differences
            ' are {3,4} and the levels are {13,17}.
            Dim diff As String = cumulativeSum("(" & c0 & "-" & Bracketed(map.findElement("tsCm1").ToString()) & ")+" & cumulativeSum(MRFormula))
            MRFormula = "(" & c0 & "+" & diff & ")"
        End If
        If map.findElement("tsPath2") IsNot Nothing Then
            ' Multiplies the start by the running product of the series, computed as EXP of the
            ' running sum of its logarithms. This requires every value to be positive.
            MRFormula = "(" & Bracketed(shiftedConstant(map, "tsC0")) & "*EXP(" & cumulativeSum("LN(" & MRFormula & ")") & "))"
        End If
        If map.findElement("tsSquare") IsNot Nothing Then
            ' When a start constant exists, the root of the shifted C0 is accumulated and the
            ' total is squared. For example, with C0=9 and noise {1,2}, the result is {16,36}.
            If map.findElement("tsC0") IsNot Nothing Then
                ' the square of the integrated series, starting at the constant C0
                MRFormula = "((SQRT(" & shiftedConstant(map, "tsC0") & ")+" & cumulativeSum(MRFormula) & ")^2)"
            Else
                MRFormula = "(" & MRFormula & "^2)"
            End If
        End If
        ' tsExp and tsSquare come from different transform values, so at most one of them applies.
        If map.findElement("tsExp") IsNot Nothing Then MRFormula = "EXP(" & MRFormula & ")"

        Dim shift = map.findElement("tsShift")
        ' Removes the shift that was added to the start constants or implied by the transform,
        ' e.g. EXP(x) becomes (EXP(x)-A1).
        If shift IsNot Nothing Then MRFormula = "(" & MRFormula & "-" & Bracketed(shift.ToString()) & ")"

        Dim dropped = map.findElement("tsDropped")
        ' A successful conversion with dropped properties still gets a localized note. The note is
        ' appended, so an existing comment is kept.
        If dropped IsNot Nothing Then appendTimeSeriesComment(map, Launcher.GetLocalization("Converted. Dropped, no ModelRisk counterpart on a time series:") & " " & dropped.ToString())
    End Sub
#End Region

#Region "Helper"
    Public Sub appendTimeSeriesComment(ByRef map As StringMap, note As String)
        Dim current = map.findElement("comment")
        ' A missing or empty comment is replaced by the note. Otherwise the note follows the
        ' existing text after " | ".
        If current Is Nothing OrElse current.ToString().Length = 0 Then
            map.addElement("comment", note)
        Else
            map.addElement("comment", current.ToString() & " | " & note)
        End If
    End Sub

    ' Is the type of the map a time series type
    Public Function IsTimeSeriesType(ByRef map As StringMap) As Boolean
        Dim mapType = map.findElement("type")
        ' The comparison is case-sensitive, so "ts" types match but "TS" types do not.
        Return mapType IsNot Nothing AndAlso mapType.ToString().StartsWith("ts")
    End Function

    ' Helper function to wrap a made up formulas with brackets
    Public Function Bracketed(s As String) As String
        ' Wrapping keeps operator precedence when the result is joined with +, - or /, e.g.
        ' (A1-B1)/C1 instead of A1-B1/C1. Numbers and plain references are left bare to avoid
        ' redundant brackets.
        s = s.Trim()
        If IsInvariantNumber(s) OrElse IsPlainReference(s) Then Return s
        Return "(" & s & ")"
    End Function

    ' Makes a standardised noise entry e/sigma, empty if e is empty and 0
    ' if e is 0.
    Public Function StandardizedNoise(e As String, sigma As String) As String
        e = e.Trim()
        ' An empty error stays empty. A literal zero (e.g. "0.0") collapses to "0", so no division
        ' by sigma is written.
        If e.Length = 0 Then Return ""
        Dim numericValue As Double
        If Double.TryParse(e, System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, numericValue) AndAlso numericValue = 0 Then Return "0"
        Return Bracketed(e) & "/" & Bracketed(sigma)
    End Function
#End Region

#Region "Named probabilities and range cells"
    ' Looks a named formula up in the workbook's Names collection, honouring
    ' WorkSheetName!Name scoping
    Public Function FindFormulaName(wb As Microsoft.Office.Interop.Excel.Workbook, ws As Microsoft.Office.Interop.Excel.Worksheet, nameText As String) As Microsoft.Office.Interop.Excel.Name
        ' The sheet part is split off at the last "!". Without one, the name is looked up on ws,
        ' if given.
        If wb Is Nothing OrElse String.IsNullOrEmpty(nameText) Then Return Nothing
        Dim itemName As String = nameText.Trim()
        Dim requiredSheet As String = ""
        Dim bang As Integer = itemName.LastIndexOf("!"c)
        If bang >= 0 Then
            ' Surrounding quotes are removed and doubled quotes unescaped, e.g. 'Q1 Data'!Rate
            ' gives the sheet Q1 Data and the name Rate.
            requiredSheet = itemName.Substring(0, bang).Trim("'"c).Replace("''", "'")
            itemName = itemName.Substring(bang + 1)
        ElseIf ws IsNot Nothing Then
            requiredSheet = ws.Name
        End If
        Dim sameSheet As Microsoft.Office.Interop.Excel.Name = Nothing
        ' A sheet-scoped name on the required sheet wins at once. Workbook-level names matching by
        ' name are only remembered as a fallback, and the last one found is kept.
        For Each item As Microsoft.Office.Interop.Excel.Name In wb.Names
            Dim full As String = item.Name
            Dim itemBang As Integer = full.LastIndexOf("!"c)
            If itemBang >= 0 Then
                Dim itemSheet As String = full.Substring(0, itemBang).Trim("'"c).Replace("''", "'")
                ' Both the name and the sheet are compared case-insensitively, as Excel does.
                If String.Compare(full.Substring(itemBang + 1), itemName, True) = 0 AndAlso
                        String.Compare(itemSheet, requiredSheet, True) = 0 Then Return item
            Else
                If String.Compare(full, itemName, True) = 0 Then sameSheet = item
            End If
        Next
        ' Nothing is returned when neither a sheet-scoped nor a workbook-level match exists.
        Return sameSheet
    End Function

    ' Tells why a named formula cannot be resolved
    Public Function NameProblem(item As Microsoft.Office.Interop.Excel.Name) As String
        Dim formula As String = ""
        Try
            ' A RefersTo that cannot be read leaves the formula empty, so the generic message is
            ' returned.
            formula = item.RefersTo.ToString()
        Catch : End Try
        If formula.IndexOf("#REF!", StringComparison.OrdinalIgnoreCase) >= 0 Then Return Launcher.GetLocalization("The name refers to #REF!")
        ' Matches a reference to an external file: an optional "=" and quote, then "[", a drive
        ' such as C:\ or a UNC "\\" prefix. Example: ='C:\x\[Book.xlsx]Sheet1'!A1.
        If System.Text.RegularExpressions.Regex.IsMatch(formula, "^=?'?(\[|[A-Za-z]:\\|\\\\)") Then Return Launcher.GetLocalization("The name refers to a workbook that is not open")
        Return Launcher.GetLocalization("The name is not recognized")
    End Function

    ' Is s an address or name referring to something, with no regard
    ' to its value
    Public Function IsRange(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        Try
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = excelData.getMasterWorkbook()
            Dim app As Microsoft.Office.Interop.Excel.Application = wb.Application
            ' A sheet-qualified or quoted text is resolved only by Excel itself. When that fails,
            ' the names loop below is skipped, so such a text never matches a defined name here.
            If s.Contains("!") Or s.Contains("'") Then
                ' try resolving the name/address in MS Excel, including 3D referencing in other worksheets
                Try
                    If app.Range(s) IsNot Nothing Then Return True
                Catch
                End Try
                ' return False to avoid duplication of names
                Return False
            End If
            ' search first in the same worksheet, return true if found
            Try
                ' The current worksheet resolves plain addresses such as B3 and names visible on
                ' that sheet. Any error just moves on to the names loop.
                If excelData.getCurrentWorksheet().Range(s) IsNot Nothing Then Return True
            Catch
            End Try
            ' if a name, search in all worksheets within the workbook
            For Each definedName As Microsoft.Office.Interop.Excel.Name In wb.Names
                If String.Compare(definedName.Name, s, True) = 0 Then Return True
            Next
            Return False
        Catch
            ' Any failure, e.g. no master workbook, yields False instead of an exception.
            Return False
        End Try
    End Function

    ' Is the cell, or range addressed by s, a number
    Public Function IsNumericCell(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        If Not IsRange(s) Then Return False
        Try
            Dim app As Microsoft.Office.Interop.Excel.Application = excelData.getMasterWorkbook().Application
            Dim target As Microsoft.Office.Interop.Excel.Range = Nothing
            ' The target is resolved the same way as in IsRange, so both functions agree on which
            ' texts refer to a range.
            If s.Contains("!") Or s.Contains("'") Then
                Try
                    target = app.Range(s)
                Catch
                    Return False
                End Try
            Else
                Try
                    target = excelData.getCurrentWorksheet().Range(s)
                Catch
                    Return False
                End Try
            End If
            If target Is Nothing Then Return False
            Dim formula = target.Formula
            ' A cell holding a formula counts as not numeric even when its value is a number. Only
            ' constants qualify.
            If formula IsNot Nothing AndAlso TypeOf formula Is String AndAlso CStr(formula).StartsWith("=") Then Return False
            Dim v = target.Value(Type.Missing)
            If v Is Nothing Then Return False
            ' VB's IsNumeric also accepts text that parses as a number, so a text cell holding
            ' "12" counts as numeric.
            Return IsNumeric(v)
        Catch
            Return False
        End Try
    End Function
#End Region

#Region "At Risk optimizer model to ModelRisk optimizer model"

    '===================================================================
    'Translate At Risk's model into a ModelRisk optimizer model
    '===================================================================

    Public Sub EmitAtRiskOptimizerModel(wb As Microsoft.Office.Interop.Excel.Workbook)
        Try
            ' Every step is inside the Try, and failures only go to OptTrace. The caller never
            ' sees an exception from this method.
            If wb Is Nothing Then Return

            ' Only workbooks that carry the At Risk hidden model sheet
            ' hold an optimization
            If Not RoSheetExists(wb) Then
                OptTrace("AtRisk: no ro_HiddenInfo sheet, not an optimization model")
                Return
            End If

            ' The model starts empty and is filled by the reader. Without any variable or
            ' constraint, nothing is emitted.
            Dim m As New ARModel()
            If Not ReadRoHiddenInfo(wb, m) Then
                OptTrace("AtRisk: ro_HiddenInfo present but no usable model, skip")
                Return
            End If

            OptTrace("AtRisk: parsed vars=" & CStr(m.Vars.Count) & " groups=" & CStr(m.Groups.Count) & " cons=" & CStr(m.Cons.Count))

            ' The model is adjusted in place before the JSON is built, so these two steps must
            ' stay between reading and BuildAtRiskOptimizerJson.
            MaterializeFormulaConstraints(wb, m)
            RetargetSixSigmaStats(wb, m)
            Dim json As String = BuildAtRiskOptimizerJson(m)
            ' An empty JSON result ends the method without touching the workbook.
            If json Is Nothing OrElse json.Length = 0 Then Return

            ' The workbook is activated before the writers run. Both writers receive the same JSON
            ' text.
            wb.Activate()
            ARWriteRepositorySheet(wb, json)
            ARWriteLegacySheet(wb, json)

            OptTrace("AtRisk: optimizer model attached (json len=" & CStr(json.Length) & ")")

        Catch ex As Exception
            OptTrace("AtRisk: EmitAtRiskOptimizerModel EXCEPTION: " & ex.Message)
        End Try
    End Sub

    ' --- workbook access ---------------------------------------------

    Private Function RoSheetExists(wb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        ' TryCast skips chart sheets, which are not worksheets. The sheet name is compared
        ' case-insensitively.
        For Each o In wb.Sheets
            Dim ws = TryCast(o, Microsoft.Office.Interop.Excel.Worksheet)
            If ws IsNot Nothing AndAlso String.Equals(ws.Name, RO_SHEET, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function


    ' --- read the ro_HiddenInfo sheet ----------------------------------

    Private Function ReadRoHiddenInfo(wb As Microsoft.Office.Interop.Excel.Workbook, m As ARModel) As Boolean
        ' The sheet's presence was checked by RoSheetExists before this call, so the indexer is
        ' expected to find it.
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(wb.Sheets(RO_SHEET), Microsoft.Office.Interop.Excel.Worksheet)

        ' Layout problems are only traced. Reading continues with the fixed addresses regardless.
        VerifyLayout(ws)

        ' objective cell from B1; statistic and parameters from C1:D1 (raw code, mapped later)
        Dim objCell As String = CellFormula(ws, "B1")
        ' The objective cell is parsed only when B1 is non-empty. ObjHasCell becomes true only if
        ' ParseA1 produced a sheet name.
        If objCell.Length > 0 Then
            ParseA1(objCell, "", m.ObjSheet, m.ObjRow0, m.ObjCol0)
            m.ObjHasCell = m.ObjSheet.Length > 0
        End If
        ' C1 holds a numeric statistic code, passed to MapStatistic, with 1 as the value CellNum
        ' is given for a default.
        m.ObjStat = MapStatistic(CInt(CellNum(ws, "C1", 1)))

        ' ObjStat must be set first, because the parameter is checked against the chosen
        ' statistic.
        m.ObjParam = SanitizeStatParam(m.ObjStat, CellNum(ws, "D1", 0))
        ' target type and target value
        m.ObjMode = MapGoalType(CInt(CellNum(ws, "B2", 2)))
        m.ObjTarget = CellNum(ws, "C2", 0)

        ' The efficient-frontier analysis is on only when AB2 holds exactly 1.
        m.AnalysisEF = (CInt(CellNum(ws, "AB2", 0)) = 1)

        ReadRunSettings(ws, m)
        ReadVariables(ws, m)
        ReadConstraints(ws, m)

        ' A model counts as usable if it has at least one variable or at least one constraint.
        Return (m.Vars.Count > 0 OrElse m.Cons.Count > 0)
    End Function

    ' check that the sheet has the expected layout; a missing or foreign
    ' header points to a version difference of the template
    Private Sub VerifyLayout(ws As Microsoft.Office.Interop.Excel.Worksheet)
        ' These row-15 header cells mark the template layout. Each value is matched as a
        ' case-insensitive substring of the cell's text.
        Dim expected As New Dictionary(Of String, String) From {
            {"H15", "Adj. Range"},
            {"BD15", "Constrained Cells"},
            {"BE15", "Right Operator"},
            {"BI15", "RO Statistic to Constrain"},
            {"BN15", "Use for EF"}
        }
        For Each kv In expected
            Dim actual As String = CellStr(ws, kv.Key)
            ' An empty header cell passes silently. Only a non-empty cell with a different text is
            ' traced.
            If actual.Length > 0 AndAlso actual.IndexOf(kv.Value, StringComparison.OrdinalIgnoreCase) < 0 Then
                OptTrace("AtRisk: LAYOUT WARNING " & kv.Key & " expected '" & kv.Value & "' but found '" & actual & "'")
            End If
        Next
    End Sub

    ' optimization run settings. The number of iterations from the
    ' RiskNumIterations name, else from M2. B3 max. iterations on/off and
    ' C3 maximum iterations, B4 max. time on/off and C4 maximum time with
    ' time unit D4 (1 hours, 3 seconds, else minutes). B5 stagnation
    ' on/off, C5 'Maximum # trials with no improvement' and D5 its
    ' tolerance. B10 'Stop algorithm execution upon error', M4 common
    ' random numbers. The RiskUseFixedSeed name tells yes/no and the
    ' RiskFixedSeed name the value; without the names the seed is in H8
    ' unless G8 is set. AE2 on/off and AE3 trials per value for EF.
    Private Sub ReadRunSettings(ws As Microsoft.Office.Interop.Excel.Worksheet, m As ARModel)
        ' Number of iterations
        Dim iterationsFound As Boolean = False
        ' The RiskNumIterations name takes precedence. M2 (fallback 1000) is read only when the
        ' name is not found.
        Dim iterations As Double = NameNum(ws, "RiskNumIterations", iterationsFound)
        If Not iterationsFound Then iterations = CellNum(ws, "M2", 1000)
        ' Values below 1 leave Samples unchanged. Larger ones are capped at 1,000,000 and rounded
        ' by CInt, which rounds 2500.5 to the even 2500.
        If iterations >= 1 Then m.Samples = CInt(Math.Min(iterations, 1000000.0))

        If CellBool(ws, "B3") Then
            Dim maxIterations As Double = CellNum(ws, "C3", 0)
            If maxIterations >= 1 Then m.MaxIterations = CInt(Math.Min(maxIterations, 1000000.0))
        End If

        If CellBool(ws, "B4") Then
            Dim maxTime As Double = CellNum(ws, "C4", 0)
            ' D4 selects the unit. For example, C4=2 gives 7200 s with D4=1, 2 s with D4=3, and
            ' 120 s otherwise.
            Dim timeUnit As Integer = CInt(CellNum(ws, "D4", 2))
            Dim seconds As Double
            Select Case timeUnit
                Case 1
                    seconds = maxTime * 3600
                Case 3
                    seconds = maxTime
                Case Else
                    seconds = maxTime * 60
            End Select
            ' Anything under one second is ignored. The cap of 2,147,483 seconds is applied before
            ' converting to Integer.
            If seconds >= 1 Then m.MaxTimeSeconds = CInt(Math.Min(seconds, 2147483.0))
        End If

        If CellBool(ws, "B5") Then
            Dim trials As Double = CellNum(ws, "C5", 0)
            If trials >= 1 Then m.StagnationTrials = CInt(Math.Min(trials, 1000000.0))
            Dim deviation As Double = CellNum(ws, "D5", 0)
            If deviation > 0 Then m.StagnationDeviation = deviation
        End If

        m.StopOnError = CellBool(ws, "B10")
        m.UseCRN = CellBool(ws, "M4")

        Dim seedNamed As Boolean = False
        ' When the RiskUseFixedSeed name exists, it decides alone and G8/H8 are never read. A name
        ' set to no leaves CrnSeed untouched.
        Dim fixedSeed As Boolean = NameBool(ws, "RiskUseFixedSeed", seedNamed)
        If seedNamed Then
            If fixedSeed Then
                Dim seedFound As Boolean = False
                Dim seed As Double = NameNum(ws, "RiskFixedSeed", seedFound)
                If seedFound AndAlso seed >= 1 Then m.CrnSeed = CInt(Math.Min(seed, 2147483647.0))
            End If
        ElseIf Not CellBool(ws, "G8") Then
            ' Reached only without the name and with G8 not set. A seed below 1, including 0,
            ' leaves CrnSeed at its current value.
            Dim cellSeed As Double = CellNum(ws, "H8", 0)
            If cellSeed >= 1 Then m.CrnSeed = CInt(Math.Min(cellSeed, 2147483647.0))
        End If

        ' EF trials are read only when AE2 is on, and only values of at least 1 are kept.
        If CellBool(ws, "AE2") Then
            Dim efTrials As Double = CellNum(ws, "AE3", 0)
            If efTrials >= 1 Then m.EfTrialsPerValue = CInt(Math.Min(efTrials, 1000000.0))
        End If
    End Sub

    ' adjustable cell groups from row RO_FIRST_ROW on; B14 holds the number
    ' of groups and G the number of rows of a group
    Private Sub ReadVariables(ws As Microsoft.Office.Interop.Excel.Worksheet, m As ARModel)
        ' At least one group is always attempted, even when B14 is missing or below 1.
        Dim groupCount As Integer = CInt(CellNum(ws, "B14", 1))
        If groupCount < 1 Then groupCount = 1
        Dim row As Integer = RO_FIRST_ROW
        Dim groupsRead As Integer = 0
        ' Reading stops after groupCount groups, at RO_MAX_ROW, or at the first group whose H cell
        ' is empty.
        While row < RO_MAX_ROW AndAlso groupsRead < groupCount
            ' An empty adjustable range at a group's first row ends all reading, even if B14
            ' announces more groups.
            If CellFormula(ws, "H" & CStr(row)).Length = 0 Then Exit While
            groupsRead += 1
            Dim firstRow As Integer = row
            ' G on the first row of a group gives its row count, at least 1. The next group starts
            ' right after these rows.
            Dim rowCount As Integer = CInt(CellNum(ws, "G" & CStr(firstRow), 1))
            If rowCount < 1 Then rowCount = 1

            Dim varGroup As New ARGroup()
            varGroup.Name = CellStr(ws, "D" & CStr(firstRow))
            varGroup.Method = MapSolvingMethod(CellStr(ws, "A" & CStr(firstRow)))
            varGroup.SlotCount = CInt(CellNum(ws, "E" & CStr(firstRow), 0))
            ' Taken before the group is added at the end of the loop, so it equals the group's
            ' final index in m.Groups.
            Dim groupIndex As Integer = m.Groups.Count

            For offset As Integer = 0 To rowCount - 1
                Dim cellRow As Integer = firstRow + offset
                Dim adjRange As String = CellFormula(ws, "H" & CStr(cellRow))
                ' An empty H row ends this group early, but the next group still starts at
                ' firstRow plus rowCount.
                If adjRange.Length = 0 Then Exit For

                Dim integerOnly As Boolean = False
                Dim excludeMin As Boolean = False
                Dim excludeMax As Boolean = False
                ' Only the integer flag affects the type. Exclusive bounds are traced and then
                ' treated as inclusive.
                ParseFlags(CellStr(ws, "K" & CStr(cellRow)), integerOnly, excludeMin, excludeMax)
                If excludeMin OrElse excludeMax Then
                    OptTrace("AtRisk: group '" & varGroup.Name & "' uses an exclusive bound (ExcludeMin=" & CStr(excludeMin) & " ExcludeMax=" & CStr(excludeMax) & "); ModelRisk bounds are inclusive")
                End If

                Dim stepSize As Double = CellNum(ws, "L" & CStr(cellRow), 0)
                Dim minRef As String = ""
                Dim maxRef As String = ""
                Dim minValue As Double = 0
                Dim maxValue As Double = 0
                ReadBound(ws, "I" & CStr(cellRow), minValue, minRef)
                ReadBound(ws, "J" & CStr(cellRow), maxValue, maxRef)

                Dim listRef As String = CellFormula(ws, "F" & CStr(cellRow))
                Dim values As New List(Of Double)
                If listRef.Length > 0 Then ReadRangeValues(ws, listRef, values)

                ' Type 2 is used when there is a value list or a step, type 1 for integers only,
                ' and 0 otherwise. A step therefore overrides the integer flag.
                Dim varType As Integer
                If values.Count > 0 Then
                    varType = 2
                ElseIf stepSize > 0 Then
                    varType = 2
                ElseIf integerOnly Then
                    varType = 1
                Else
                    varType = 0
                End If

                Dim cells As New List(Of String)
                ' One range row expands into several cells. A bound range is split into one
                ' reference per cell, in the same order as the cells.
                ExpandRange(adjRange, cells)
                Dim minRefs As New List(Of String)
                Dim maxRefs As New List(Of String)
                ExpandBoundRange(minRef, cells.Count, minRefs, "minimum", varGroup.Name)
                ExpandBoundRange(maxRef, cells.Count, maxRefs, "maximum", varGroup.Name)

                For index As Integer = 0 To cells.Count - 1
                    Dim cellAddress As String = cells(index)
                    Dim variable As New ARVar()
                    ParseA1(cellAddress, "", variable.Sheet, variable.Row0, variable.Col0)
                    variable.Label = If(varGroup.Name.Length > 0, varGroup.Name, "")
                    variable.VType = varType
                    variable.Vmin = minValue
                    variable.Vmax = maxValue
                    variable.VStep = stepSize
                    ' Each cell takes its own bound reference when the bound range was split.
                    ' Otherwise every cell shares the single reference.
                    variable.MinRef = If(minRefs.Count > 0, minRefs(index), minRef)
                    variable.MaxRef = If(maxRefs.Count > 0, maxRefs(index), maxRef)
                    If variable.MinRef.Length > 0 Then variable.Vmin = ResolveBoundValue(ws, variable.MinRef, variable.Vmin)
                    If variable.MaxRef.Length > 0 Then variable.Vmax = ResolveBoundValue(ws, variable.MaxRef, variable.Vmax)
                    variable.ValueListRef = listRef
                    ' Every variable of a row receives the same List instance, so changing the
                    ' list through one variable changes it for all of them.
                    variable.ValueList = values
                    ' Variables point to their group by index, and the group lists its variables
                    ' by their index in m.Vars. Both indexes are fixed at the moment of adding.
                    variable.GroupIndex = groupIndex
                    varGroup.VarIdx.Add(m.Vars.Count)
                    m.Vars.Add(variable)
                Next
            Next

            m.Groups.Add(varGroup)
            ' The next group starts after the declared row count, not after the rows actually
            ' read.
            row = firstRow + rowCount
        End While
    End Sub

#End Region

End Class
