' Turns parsed distribution arguments held in a StringMap into worksheet formula text, and writes
' copula array formulas onto the correlation sheet. Formula pieces are built as strings that start
' with prefixname, with arguments joined by argSeparator, and cleanupformula closes each one. The
' input and bounds methods clear the map keys they use, so a second call adds nothing. The
' alternate-parameter methods read keys x1, x2, … and p1, p2, …, where each p value is either a
' probability or a quoted marker such as "min" or "mean". createMRCopulas resumes each sheet at
' the row kept in correlation_row or copula_row, and CreateCopulaNormal_For_RiskCorrmat moves
' correlation_row forward as it writes.
Imports Microsoft.Office.Interop.Excel
Imports System.Globalization
Imports System.Runtime.InteropServices

Partial Public Class AtRiskUtil


    ''' <summary>
    ''' Runs only when at least one of inpname, inpunits or inpcollect is in the map, though
    ''' inpcollect only starts the build and is never passed as an argument. The finished Input call
    ''' is added in front of the formula, so "X" becomes "(Input(...)+X)". It is not added when the
    ''' formula already contains the exact same call text.
    ''' </summary>
    Public Sub addMRInput(ByRef formula As String, ByRef map As StringMap)

        If (map.findElement("inpname") IsNot Nothing) Or (map.findElement("inpunits") IsNot Nothing) Or (map.findElement("inpcollect") IsNot Nothing) Then
            Dim addstring As String
            Dim tempO As Object
            Dim tempE As Object
            addstring = ""
            initFormula(addstring, prefixname & "Input")
            tempO = Nothing
            tempE = map.findElement("inpname")
            addOptionalArgument(addstring, tempO, tempE)
            ' Without a name, an empty placeholder argument is added so that the units still land
            ' in the second position.
            If (map.findElement("inpname") Is Nothing) Then
                tempE = Nothing
                tempO = ""
                addOptionalArgument(addstring, tempE, tempO)
            End If
            tempO = Nothing
            tempE = map.findElement("inpunits")
            addOptionalArgument(addstring, tempO, tempE)
            tempE = Nothing
            tempO = ""
            addOptionalArgument(addstring, tempE, tempO)
            tempO = Nothing
            tempE = ""
            addOptionalArgument(addstring, tempO, tempE)


            ' Removes trailing separators left by empty optional arguments and adds the closing
            ' parenthesis before the duplicate check compares the text.
            cleanupformula(addstring)
            If formula.IndexOf(addstring) = -1 Then
                formula = "(" & addstring & "+" & formula & ")"
            End If
            ' Clearing the keys stops a later call on the same map from wrapping the formula a
            ' second time.
            map.ClearElement("inpname")
            map.ClearElement("inpunits")
            map.ClearElement("inpcollect")
        End If


    End Sub


    ''' <summary>
    ''' Value bounds come from lBound/rBound and percentile bounds from lBoundP/rBoundP. Each part
    ''' is added with a trailing argSeparator, which cleanupformula removes if nothing follows. For
    ''' example, lBound "10%" and rBound "50" add XBounds(0.1&lt;sep&gt;50)&lt;sep&gt;. All four
    ''' keys are cleared whether or not they were used.
    ''' </summary>
    Public Sub addMRBounds(ByRef formula As String, ByRef stringmap As StringMap)
        Dim lowerBound As String = ""
        Dim upperBound As String = ""
        lowerBound = boundArgument(stringmap.findElement("lBound"))
        upperBound = boundArgument(stringmap.findElement("rBound"))
        If lowerBound.Length > 0 And upperBound.Length > 0 Then
            ' With only an upper bound, a leading argSeparator keeps it in the second position, for example
            ' XBounds(argSeparator 5).
            formula = formula & prefixname & "XBounds(" & lowerBound & argSeparator & upperBound & ")" & argSeparator
        ElseIf lowerBound.Length > 0 Then
            formula = formula & prefixname & "XBounds(" & lowerBound & ")" & argSeparator
        ElseIf upperBound.Length > 0 Then
            formula = formula & prefixname & "XBounds(" & argSeparator & upperBound & ")" & argSeparator
        End If

        lowerBound = boundArgument(stringmap.findElement("lBoundP"))
        upperBound = boundArgument(stringmap.findElement("rBoundP"))
        If lowerBound.Length > 0 And upperBound.Length > 0 Then
            formula = formula & prefixname & "PBounds(" & lowerBound & argSeparator & upperBound & ")" & argSeparator
        ElseIf lowerBound.Length > 0 Then
            formula = formula & prefixname & "PBounds(" & lowerBound & ")" & argSeparator
        ElseIf upperBound.Length > 0 Then
            formula = formula & prefixname & "PBounds(" & argSeparator & upperBound & ")" & argSeparator
        End If

        stringmap.ClearElement("rBoundP")
        stringmap.ClearElement("lBoundP")
        stringmap.ClearElement("rBound")
        stringmap.ClearElement("lBound")
    End Sub

    ''' <summary>
    ''' Gives "" for a missing or blank value. Only text that ends in "%" and parses is rewritten as
    ''' a fraction, so "10%" becomes "0.1". Everything else, including cell references such as "B3"
    ''' and plain numbers such as "5", is returned trimmed but otherwise as it was.
    ''' </summary>
    Public Function boundArgument(ByVal arg As Object) As String
        If arg Is Nothing Then
            Return ""
        End If

        Dim text As String = arg.ToString().Trim()
        If text.Length = 0 Then
            Return ""
        End If

        Dim value As Double
        If tryConvertPercentage(text, value) AndAlso text.EndsWith("%") Then
            Return value.ToString(CultureInfo.InvariantCulture)
        End If

        Return text
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Any, so "1,000" reads as 1000 and "12.5%"
    ''' gives 0.125. A "%" whose numeric part does not parse gives False rather than trying the
    ''' whole text.
    ''' </summary>
    Public Function tryConvertPercentage(ByVal percentage As String, ByRef value As Double) As Boolean
        If percentage Is Nothing Then
            Return False
        End If

        Dim text As String = percentage.Trim()
        If text.Length = 0 Then
            Return False
        End If

        If text.EndsWith("%") Then
            Dim numericPart As String = text.Substring(0, text.Length - 1)
            Dim parsedValue As Double
            If Double.TryParse(numericPart, NumberStyles.Any, CultureInfo.InvariantCulture, parsedValue) Then
                value = parsedValue / 100.0R
                Return True
            End If

            Return False
        End If

        Return Double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, value)
    End Function

    ''' <summary>
    ''' Unlike boundArgument, this gives "" for anything that does not parse. It also rewrites plain
    ''' numbers in invariant form, so "5" stays "5" and "25%" becomes "0.25".
    ''' </summary>
    Public Function convertPercentageToString(ByVal arg As Object) As String
        If arg Is Nothing Then
            Return ""
        End If

        Dim value As Double
        If tryConvertPercentage(arg.ToString(), value) Then
            Return value.ToString(CultureInfo.InvariantCulture)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Null, empty or non-numeric text gives False, because TryParse reports failure instead of
    ''' throwing.
    ''' </summary>
    Public Function IsDouble(ByVal str As String) As Boolean
        Try
            Dim number As Double
            If Double.TryParse(str, NumberStyles.Any, CultureInfo.InvariantCulture, number) Then
                Return True
            End If
        Catch ex As Exception
            ' do nothing
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only a value wrapped in double quotes can be a marker. Unquoted numbers and references give
    ''' "". Inside the quotes, case, spaces and dots are ignored, so "Std. Dev." becomes "stddev",
    ''' which maps to "sigma", and "Most Likely" maps to "mlikely".
    ''' </summary>
    Public Function normalizeAltMarker(ByVal arg As Object) As String
        If arg Is Nothing Then
            Return ""
        End If

        Dim text As String = arg.ToString().Trim()
        If text.Length = 0 Then
            Return ""
        End If

        If text.Length < 2 OrElse Not text.StartsWith("""") OrElse Not text.EndsWith("""") Then
            Return ""
        End If

        text = text.Substring(1, text.Length - 2)
        text = text.Trim().ToLowerInvariant().Replace(" ", "").Replace(".", "")

        Select Case text
            Case "min", "minimum"
                Return "min"
            Case "max", "maximum"
                Return "max"
            Case "mlikely", "mostlikely", "mode"
                Return "mlikely"
            Case "mu", "mean"
                Return "mu"
            Case "sigma", "stddev", "standarddeviation"
                Return "sigma"
            Case "loc", "location"
                Return "loc"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Markers min and max become the fixed probabilities "0" and "1". "mlikely" gives "", and the
    ''' mu, sigma and loc markers keep their original quoted text. Any other value is a probability,
    ''' which is turned into "1-p" when descending is set. For example, "0.05" becomes "1-0.05".
    ''' </summary>
    Public Function altProbability(ByVal arg As Object, ByVal descending As Boolean) As String
        Dim normalized As String = normalizeAltMarker(arg)

        Select Case normalized
            Case "min"
                Return "0"
            Case "max"
                Return "1"
            Case "mlikely"
                Return ""
            Case "mu", "sigma", "loc"
                Return arg.ToString().Trim()
        End Select

        If arg Is Nothing Then
            Return ""
        End If

        Dim text As String = arg.ToString().Trim()
        If text.Length = 0 Then
            Return ""
        End If

        If descending Then
            Return "1-" & text
        End If

        Return text
    End Function

    ''' <summary>
    ''' Expects x1, x2 and x3 in the map, because ToString on a missing element raises a
    ''' NullReferenceException. There are three cases. Markers min/mlikely/max give the plain
    ''' three-argument form. A mode marker in the second slot only gives altName(min, likely, max,
    ''' pMin, pMax). Anything else gives the six-argument altName &amp; "6" form, which alternates
    ''' values and probabilities.
    ''' </summary>
    Public Sub emitThreePointAlt(ByRef MRFormula As String, ByVal plainName As String, ByVal altName As String,
                                 ByRef stringmap As StringMap, ByVal descending As Boolean)
        Dim minarg As String = stringmap.findElement("x1").ToString()
        Dim likelyarg As String = stringmap.findElement("x2").ToString()
        Dim maxarg As String = stringmap.findElement("x3").ToString()

        Dim p1 As String = normalizeAltMarker(stringmap.findElement("p1"))
        Dim p2 As String = normalizeAltMarker(stringmap.findElement("p2"))
        Dim p3 As String = normalizeAltMarker(stringmap.findElement("p3"))

        If p1 = "min" AndAlso p2 = "mlikely" AndAlso p3 = "max" Then
            initFormula(MRFormula, prefixname & plainName)
            addArgument(MRFormula, Nothing, minarg)
            addArgument(MRFormula, Nothing, likelyarg)
            addArgument(MRFormula, Nothing, maxarg)
            Return
        End If

        ' With p1 "0.1", a quoted "mode" in p2, p3 "0.9" and descending off, this gives
        ' altName(x1, x2, x3, 0.1, 0.9). A "min" marker in p1 would give 0 here.
        Dim probMinimum As String = altProbability(stringmap.findElement("p1"), descending)
        Dim probMaximum As String = altProbability(stringmap.findElement("p3"), descending)

        If p2 = "mlikely" Then
            initFormula(MRFormula, prefixname & altName)
            addArgument(MRFormula, Nothing, minarg)
            addArgument(MRFormula, Nothing, likelyarg)
            addArgument(MRFormula, Nothing, maxarg)
            addArgument(MRFormula, Nothing, probMinimum)
            addArgument(MRFormula, Nothing, probMaximum)
            Return
        End If

        initFormula(MRFormula, prefixname & altName & "6")
        addArgument(MRFormula, Nothing, minarg)
        addArgument(MRFormula, Nothing, probMinimum)
        addArgument(MRFormula, Nothing, likelyarg)
        addArgument(MRFormula, Nothing, altProbability(stringmap.findElement("p2"), descending))
        addArgument(MRFormula, Nothing, maxarg)
        addArgument(MRFormula, Nothing, probMaximum)
    End Sub

    ''' <summary>
    ''' Writes value and probability pairs in key order, so pairs = 2 gives altName(x1, p1, x2, p2).
    ''' Every x key from 1 to pairs must be present.
    ''' </summary>
    Public Sub emitPercentileAlt(ByRef MRFormula As String, ByVal altName As String, ByRef stringmap As StringMap,
                                 ByVal pairs As Integer, ByVal descending As Boolean)
        initFormula(MRFormula, prefixname & altName)
        For index As Integer = 1 To pairs
            addArgument(MRFormula, Nothing, stringmap.findElement("x" & index.ToString()).ToString())
            addArgument(MRFormula, Nothing, altProbability(stringmap.findElement("p" & index.ToString()), descending))
        Next
    End Sub

    ''' <summary>
    ''' Quoted mean and sigma markers in either order give Normal(mean, sd), with the arguments
    ''' swapped when sigma comes first. Any other mix falls back to NormalAlt, built from the two
    ''' value and probability pairs.
    ''' </summary>
    Public Sub emitNormalAlt(ByRef MRFormula As String, ByRef stringmap As StringMap, ByVal descending As Boolean)
        Dim firstarg As String = stringmap.findElement("x1").ToString()
        Dim secondarg As String = stringmap.findElement("x2").ToString()

        Dim p1 As String = normalizeAltMarker(stringmap.findElement("p1"))
        Dim p2 As String = normalizeAltMarker(stringmap.findElement("p2"))

        If p1 = "mu" AndAlso p2 = "sigma" Then
            initFormula(MRFormula, prefixname & "Normal")
            addArgument(MRFormula, Nothing, firstarg)
            addArgument(MRFormula, Nothing, secondarg)
            Return
        End If

        If p1 = "sigma" AndAlso p2 = "mu" Then
            initFormula(MRFormula, prefixname & "Normal")
            addArgument(MRFormula, Nothing, secondarg)
            addArgument(MRFormula, Nothing, firstarg)
            Return
        End If

        emitPercentileAlt(MRFormula, "NormalAlt", stringmap, 2, descending)
    End Sub

    Public Sub cleanupformula(ByRef formula As String)
        ' Trailing argSeparator separators left by omitted optional arguments are removed before the closing
        ' parenthesis.
        trimSymbol(formula, argSeparator)

        formula = formula + ")"
    End Sub

    ''' <summary>
    ''' Compares only the last single character with symbol on each pass. The string must not be
    ''' empty, because Mid with a start of 0 raises an ArgumentException.
    ''' </summary>
    Public Sub trimSymbol(ByRef formula As String, ByRef symbol As String)
        While (Mid(formula, Len(formula), 1) = symbol)
            formula = Mid(formula, 1, Len(formula) - 1)
        End While
    End Sub

    ''' <summary>
    ''' Walks rows of the correlation sheet from rg until it reaches an empty first cell. Each block
    ''' is one row: the first cell holds the reference text, and rg is moved to the last filled cell
    ''' on its right. Each block writes one array formula across its cells, then moves two rows down
    ''' and adds 2 to correlation_row, so the next run starts after the rows already handled.
    ''' </summary>
    Public Sub CreateCopulaNormal_For_RiskCorrmat(ByRef rg As Microsoft.Office.Interop.Excel.Range)
        Dim currentWorksheet As Worksheet = excelData.getCurrentWorksheet()
        Dim correlationsheet As Worksheet = excelData.getCorrelationSheet()

        Dim blockRange As Microsoft.Office.Interop.Excel.Range
        Dim sourcevalue As Double
        Dim destvalue As String
        Dim cell As String
        Dim count_column As Integer
        count_column = 1

        While (Not (IsNothing(rg.Value)))
            cell = rg.Value.ToString

            While (Not (IsNothing(rg.Offset(0, 1).Value)))
                count_column = count_column + 1
                rg = rg.Offset(0, 1)
            End While

            ' The range runs from the last filled cell back to the first one, covering
            ' count_column cells.
            blockRange = correlationsheet.Range(rg, rg.Offset(0, (-1 * count_column) + 1))
            destvalue = Convert.ToString(rg.Value, CultureInfo.InvariantCulture)

            ' A single row of exactly two cells with nothing below is treated as a bivariate pair,
            ' and its last cell holds the coefficient. A pair's matrix, a quoted sheet-qualified
            ' reference or a reference or workbook name of more than one cell, gets the
            ' multivariate copula below.
            Dim isMatrix As Boolean = Left(cell, 1) = "'"
            Try
                ' A reference that does not resolve throws here, and the check is then skipped, so
                ' isMatrix keeps only the quote test.
                isMatrix = isMatrix Or excelData.getMasterWorkbook().Application.Range(cell).Count > 1
            Catch ex As Exception
            End Try
            If count_column = 2 And (IsNothing(rg.Offset(1, 0).Value)) And Not isMatrix Then
                Dim param As String
                param = If(IsInvariantNumber(destvalue), destvalue, "'" & currentWorksheet.Name & "'!" & destvalue)
                ' A number is used as it is, with a "." decimal point whatever the machine's separator.
                ' A non-numeric coefficient is looked up as a range on the current sheet, and its value
                ' written the same way. If that fails, the sheet-qualified reference built above is kept.
                If Not (IsInvariantNumber(destvalue)) Then
                    Try
                        destvalue = currentWorksheet.Range(destvalue).Value.ToString
                        sourcevalue = Convert.ToDouble(destvalue)
                        param = sourcevalue.ToString(CultureInfo.InvariantCulture)
                    Catch ex As Exception

                    End Try
                End If
                Try
                    blockRange.FormulaArray = "=" & prefixname & "CopulaBiNormal(" & param & ")"
                Catch ex As Exception

                End Try
                ' Blocks sit two rows apart. The jump and the correlation_row step must stay equal
                ' so that createMRCopulas resumes at the right row.
                rg = correlationsheet.Cells(rg.Row + 2, 1)

                correlation_row = correlation_row + 2
            Else
                ' rg had been moved to the last filled cell, so it is brought back to column 1
                ' before the block range is rebuilt forward.
                rg = correlationsheet.Cells(rg.Row, 1)
                blockRange = correlationsheet.Range(rg, rg.Offset(0, count_column - 1))

                Dim formulaStr As String = ""
                If cell.Length > 0 Then
                    If cell(0) = "'" Then
                        formulaStr = "=" & prefixname & "CopulaMultiNormal(" & cell & ")"
                    ElseIf InStr(4, cell, "!$", CompareMethod.Text) > 0 Then
                        formulaStr = "=" & prefixname & "CopulaMultiNormal(" & cell & ")"
                    End If
                End If

                If formulaStr.Length = 0 Then
                    ' Any reference not yet tied to a sheet is qualified with the current
                    ' worksheet name.
                    formulaStr = "=" & prefixname & "CopulaMultiNormal('" & currentWorksheet.Name & "'!" & cell & ")"
                End If

                ' Unlike the bivariate write, this assignment is not guarded, so a failure here
                ' reaches the caller.
                blockRange.FormulaArray = formulaStr

                rg = correlationsheet.Cells(rg.Row + 2, 1)

                correlation_row = correlation_row + 2
            End If

            count_column = 1
        End While
    End Sub

    ''' <summary>
    ''' The correlation pass runs first, then the copula pass on its own sheet. An offset of 0 gives
    ''' the same A1 cell as the zero branch.
    ''' </summary>
    Public Sub createMRCopulas(ByRef copulaMap As CopulaMap)
        Dim currentWorksheet As Microsoft.Office.Interop.Excel.Worksheet = excelData.getCurrentWorksheet()
        Dim correlationsheet As Microsoft.Office.Interop.Excel.Worksheet = excelData.getCorrelationSheet()
        Dim rg As Microsoft.Office.Interop.Excel.Range
        If (correlation_row = 0) Then
            rg = correlationsheet.Range("A1")
        Else
            rg = correlationsheet.Range("A1").Offset(correlation_row, 0)
        End If
        CreateCopulaNormal_For_RiskCorrmat(rg)

        currentWorksheet = excelData.getCurrentWorksheet()
        correlationsheet = excelData.getCopulasSheet()

        If (copula_row = 0) Then
            rg = correlationsheet.Range("A1")
        Else
            rg = correlationsheet.Range("A1").Offset(copula_row, 0)
        End If
        CreateCopulas_For_RiskCopula(rg, copulaMap)
    End Sub

    ''' <summary>
    ''' Only the first top-level parameter that starts with the literal text "RiskCopula(" is used.
    ''' Its first argument is stored under copulaRef. If no workbook name contains that text, it is
    ''' qualified with the current sheet, unless it already has a "!".
    ''' </summary>
    Public Sub addCopulaName(ByRef map As StringMap, ByRef formula As String)
        Dim arg As String
        Dim arg2 As String
        Dim totalparameters As Integer
        Dim currentws As Worksheet
        Dim i As Integer
        Dim found As Boolean

        i = 1
        arg = extractParameter(formula, i).ToString

        totalparameters = totalNumberOfParameters(formula)
        For i = 1 To totalparameters
            arg = extractParameter(formula, i).ToString
            chopSymbol(arg, " ")
            If startsWith(arg, "RiskCopula(") Then
                arg2 = extractParameter(arg, 1).ToString
                found = False

                Dim masterWorkbook As Workbook = excelData.getMasterWorkbook()

                For Each excelName As Microsoft.Office.Interop.Excel.Name In masterWorkbook.Names
                    ' This is a substring match, so an argument "Corr" counts as found when the
                    ' workbook has a name such as "CorrMatrix1".
                    If excelName.Name.IndexOf(arg2) >= 0 Then
                        found = True
                        Exit For
                    End If
                Next

                If Not found Then
                    currentws = excelData.getCurrentWorksheet()
                    If arg2.IndexOf("!") < 0 Then
                        arg2 = "'" & currentws.Name & "'!" & arg2
                    End If

                End If
                map.addElement("copulaRef", arg2)
                ' Later RiskCopula parameters are ignored, and the map holds at most one copulaRef
                ' from each call.
                Exit For
            End If

        Next

    End Sub

End Class
