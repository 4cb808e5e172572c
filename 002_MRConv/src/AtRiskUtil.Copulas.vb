' Converts RiskCopula arguments found in cell formulas into copula blocks on a separate copulas
' sheet. addGeneralCopula reads the definition range that a RiskCopula argument points to and
' stores its type, size and argument addresses in a CopulaMap, keyed by the sheet-qualified
' reference. addCopulaIndex stores the copula's second argument under "copulaIndex". addMRcopula
' reads "copulaRef" and "copulaIndex" from the StringMap, writes the reference as a label into a
' block two rows per copula, and appends a link to one cell of that block to the formula.
' CreateCopulas_For_RiskCopula later walks those labelled blocks and replaces each with an array
' formula. The remaining helpers decide whether a compound severity can be copied as text, and
' note references whose values were copied.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports System.Drawing
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraCharts
Imports System.Math
Imports System.Globalization

Partial Public Class AtRiskUtil

#Region " Private Data "
#End Region

#Region " Functions "

    ''' <summary>
    ''' Only the first RiskCopula( argument is used. The method returns once a typed copula is
    ''' added, and leaves the loop if that argument's type is empty, so later arguments are never
    ''' examined. The map key is the copula reference, qualified with the sheet name unless it is a
    ''' defined name or already contains "!".
    ''' </summary>
    Public Sub addGeneralCopula(ByRef map As CopulaMap, ByRef formula As String)
        ' The test is case-insensitive, so any casing of the function name lets the parameter scan
        ' run.
        If formula.ToUpper.IndexOf("RISKCOPULA(") <> -1 Then
            Dim fs As String
            Dim nParams As Integer
            Dim ws As Excel.Worksheet
            Dim i As Integer
            ws = excelData.getCurrentWorksheet
            i = 1
            fs = extractParameter(formula, i).ToString

            nParams = totalNumberOfParameters(formula)
            For i = 1 To nParams
                fs = extractParameter(formula, i).ToString
                ' Remove leading spaces
                chopSymbol(fs, " ")
                'The procedure continues from here.
                Dim copula As String = "RiskCopula("
                ' This is the argument that holds the copula; its own first parameter is the range
                ' or name of the copula definition.
                If startsWith(fs, copula) Then
                    ws = excelData.getCurrentWorksheet
                    Dim copulaName As String = ""
                    Dim j As Integer : j = 1
                    copulaName = extractParameter(fs, j).ToString

                    Dim mstwb As Excel.Workbook = excelData.getMasterWorkbook
                    Dim rngFirstElement As Excel.Range
                    Dim bDefinedRange As Boolean = False
                    ' find Names 
                    Dim copname As Excel.Name = FindFormulaName(mstwb, ws, copulaName)
                    ' For a defined name, the range comes from RefersToRange, and the
                    ' direct-reference lookup below is skipped. If RefersToRange fails, the range
                    ' stays unset, reading the type fails silently, and the type stays empty.
                    If copname IsNot Nothing Then
                        bDefinedRange = True
                        Try
                            rngFirstElement = copname.RefersToRange()
                        Catch ex As Exception
                            ' If the RefersTo formula resolves to an error, the call to 
                            ' RefersToRange throws an out of memory error.
                            ' Don't think there is anything we can do about this, so just list
                            ' and move on.
                            Launcher.reportModel.reportListWrongNames.addElement(copulaName, NameProblem(copname))
                        End Try
                    End If

                    ' try to find a range object direct reference
                    Dim bDirectReference As Boolean = True
                    ' The sheet-relative lookup is tried first. Application(text) is the fallback
                    ' for references that only resolve at application level, such as another
                    ' sheet's address.
                    If Not bDefinedRange And Not IsNumeric(copulaName) Then
                        Try
                            rngFirstElement = ws(copulaName)
                        Catch e As Exception
                            bDirectReference = False
                        End Try
                        If Not bDirectReference Then
                            Try
                                rngFirstElement = mstwb.Application(copulaName)
                                bDirectReference = True
                            Catch e As Exception
                                bDirectReference = False
                            End Try
                        End If
                        ' Unqualified text is prefixed with the quoted current sheet name, for
                        ' example B3 on sheet Data becomes 'Data'!B3. This is the key later looked
                        ' up through "copulaRef".
                        If copulaName.IndexOf("!") < 0 Then
                            copulaName = "'" + ws.Name + "'!" + copulaName
                        End If
                    End If

                    Dim newCopula As New CopulaArgs

                    newCopula.CopulaType = ""
                    newCopula.CopulaSize = 1

                    ' The definition layout is read from fixed cells. Row 1, column 1 holds the
                    ' type in upper case, and the remaining cells depend on the type.
                    If (bDirectReference) Then

                        Dim s1 As String
                        Try
                            Dim rng1 As Excel.Range = rngFirstElement.Cells(1, 1)
                            s1 = rng1.Value.ToString.ToUpper
                            newCopula.CopulaType = s1
                        Catch
                            ' nothing to do
                        End Try

                        ' For GAUSSIAN and T, the size is the width of the definition range. The
                        ' correlation matrix is the square below the header row. For example, a
                        ' range A1:C4 gives size 3 and matrix A2:C4. For T, the second header cell
                        ' (B1) is the SimpleArg.
                        If newCopula.CopulaType = "GAUSSIAN" Or newCopula.CopulaType = "T" Then
                            newCopula.CopulaSize = rngFirstElement.Columns.Count
                            If newCopula.CopulaType = "T" Then
                                newCopula.SimpleArg = "'" & rngFirstElement.Worksheet.Name & "'!" & CType(rngFirstElement.Cells.Item(1, 2), Excel.Range).AddressLocal
                            End If
                            Try
                                ' The rectangle runs from row 2, column 1 to row 1+size, column
                                ' size. Any failure leaves MatrixArg unset rather than aborting
                                ' the copula.
                                Dim rngTR = rngFirstElement.Worksheet(rngFirstElement.Cells(2, 1), _
                                                            rngFirstElement.Cells(1 + newCopula.CopulaSize, newCopula.CopulaSize))
                                newCopula.MatrixArg = "'" & rngFirstElement.Worksheet.Name & "'!" & rngTR.AddressLocal
                            Catch
                                ' nothing to do
                            End Try
                        ElseIf newCopula.CopulaType = "EMPIRICAL" Then
                            Try
                                ' For EMPIRICAL, the formula in the third row's first cell is
                                ' parsed. Its first argument names the data range, whose column
                                ' count becomes the size. CheckReference may rewrite that name to
                                ' a sheet-qualified form before it is stored.
                                Dim s As String = CType(rngFirstElement.Cells.Item(3, 1), Excel.Range).Formula.ToString
                                j = 1
                                Dim variable = extractParameter(s, j) ' first formula element
                                If variable IsNot Nothing Then
                                    Dim f_name As String = CStr(variable)
                                    Dim len As Integer = ws(f_name).Columns.Count
                                    newCopula.CopulaSize = len
                                    CheckReference(f_name)
                                    newCopula.MatrixArg = f_name
                                End If
                            Catch
                                ' nothing to do
                            End Try
                        Else
                            Try
                                ' Every other type is read with the size from row 2 and a single
                                ' parameter cell address from row 3, both in column 1.
                                newCopula.CopulaSize = CType(rngFirstElement.Cells.Item(2, 1), Excel.Range).Value
                                newCopula.SimpleArg = "'" & rngFirstElement.Worksheet.Name & "'!" & CType(rngFirstElement.Cells.Item(3, 1), Excel.Range).AddressLocal
                            Catch ex As Exception
                                ' nothing to do
                            End Try
                        End If
                    End If
                    ' add the copula if the type is specified
                    If newCopula.CopulaType.Length > 0 Then
                        ' An entry is added only when a type was read. An empty type means the
                        ' reference could not be resolved, and the loop stops.
                        map.addElement(copulaName, newCopula)
                        Return
                    Else
                        Exit For
                    End If
                End If
            Next 'end of loop 
        End If
    End Sub
    
    ''' <summary>
    ''' The second argument of the first RiskCopula( parameter is the copula index. Non-numeric text
    ''' is treated as a cell reference on the current sheet, and that cell's value is stored
    ''' instead.
    ''' </summary>
    Public Sub addCopulaIndex(ByRef map As StringMap, ByRef formula As String)
        Dim fs, copulaIndex As String
        Dim total, i As Integer
        Dim ws As Excel.Worksheet
        fs = extractParameter(formula, i).ToString
        ws = excelData.getCurrentWorksheet
        total = totalNumberOfParameters(formula)
        For i = 1 To total
            fs = extractParameter(formula, i).ToString
            ' Remove leading spaces
            chopSymbol(fs, " ")
            'The procedure continues from here.
            Dim copula As String = "RiskCopula("
            If startsWith(fs, copula) Then
                Dim j As Integer = 2
                copulaIndex = extractParameter(fs, j).ToString
                If Not IsNumeric(copulaIndex) Then
                    copulaIndex = ws(copulaIndex).Value.ToString
                End If
                ' The fixed key "copulaIndex" is what addMRcopula reads to pick the column inside
                ' the copula block.
                map.addElement("copulaIndex", copulaIndex)
                Return
            End If
        Next
    End Sub
    
    ''' <summary>
    ''' This requires a "copulaRef" entry and a matching CopulaMap entry, which addGeneralCopula
    ''' produces; otherwise it returns False and leaves the formula unchanged. On success it appends
    ''' a reference plus argSeparator to the formula, so the caller must close or continue the
    ''' argument list.
    ''' </summary>
    Public Function addMRcopula(ByRef formula As String, ByRef stringmap As StringMap, ByVal copulamap As CopulaMap) As Boolean
        Dim wssum As Excel.Worksheet = excelData.getCurrentWorksheet
        Dim mstwb As Excel.Workbook = excelData.getMasterWorkbook
        Dim ok As Boolean = True

        If Not stringmap.findElement("copulaRef") Is Nothing Then
            Dim copulaRef As String = stringmap.findElement("copulaRef").ToString
            Dim wsCopula = excelData.getCopulasSheet
            Dim sDesiredCopula As String = copulaRef.Substring(copulaRef.IndexOf("!") + 1)
            ' The copula's position in the map sets its row. Each copula takes two rows, so index
            ' i starts at row 1 + 2*(i-1). For example, i = 3 gives offset 4, which is row 5.
            Dim i As Integer = copulamap.getElementIndex(copulaRef)

            Dim offset As Integer = 0
            If (i > 1) Then
                For j = 1 To i - 1
                    offset = offset + 2
                Next j
            End If

            Dim j0 As Integer = 0
            Dim newcopula As CopulaArgs
            Try
                newcopula = copulamap.findElement(copulaRef)
            Catch
                ok = False
                Return False
            End Try
            If (IsNothing(newcopula)) Then
                ok = False
                Return False
            End If
            ' The block spans CopulaSize columns starting in column A. This width is what
            ' CreateCopulas_For_RiskCopula later counts to choose between bivariate and
            ' multivariate formulas.
            j0 = newcopula.CopulaSize - 1

            Dim rng As Excel.Range
            If offset > 0 Then
                rng = wsCopula.Range("A1").Offset(offset, 0)
            Else
                rng = wsCopula.Range("A1")
            End If

            Dim TR As Excel.Range = rng
            rng = wsCopula.Range(TR, rng.Offset(0, j0))

            ' A block that already holds a generated copula formula is left alone. Otherwise every
            ' cell of the block gets the reference text as a label, and
            ' CreateCopulas_For_RiskCopula later reads that label as the CopulaMap key.
            If Not CStr(rng.FormulaArray).IndexOf(prefixname & "Copula") <> -1 Then
                Dim cellText As String = copulaRef
                If cellText.Length > 0 Then
                    Dim firstChar As Char = cellText.Chars(0)

                    ' A leading apostrophe in entered text is taken by Excel as a text marker and
                    ' dropped. Doubling it keeps a quoted sheet name such as 'Data'!B3 intact in
                    ' the cell.
                    If firstChar = "'" Then
                        cellText = "'" & cellText
                    End If
                End If
                rng.FormulaArray = cellText


            End If


            ' The index is 1-based, so index 2 links to the block's second cell. For the third
            ' copula, that is B5 on the copulas sheet.
            offset = CInt(stringmap.findElement("copulaIndex").ToString) - 1
            formula = formula & "'" & wsCopula.Name & "'!" & TR.Offset(0, offset).AddressLocal & argSeparator

        Else
            ok = False
        End If
        Return ok
    End Function
    
    ''' <summary>
    ''' This returns True when the text is a defined name, or resolves as a range on the current
    ''' sheet or through the application. Numeric text also returns True, because the flag starts
    ''' True and the lookup is skipped. Non-name, non-numeric text without "!" is rewritten in place
    ''' with the sheet prefix, whether or not it resolved.
    ''' </summary>
    Public Function CheckReference(ByRef strVar As String) As Boolean

        Dim boolRes As Boolean = False
        Dim wb As Excel.Workbook = excelData.getMasterWorkbook
        Dim ws As Excel.Worksheet = excelData.getCurrentWorksheet
        ' A defined name counts as found even if RefersToRange then fails; that failure is only
        ' reported.
        Dim name As Excel.Name = FindFormulaName(wb, ws, strVar)
        If name IsNot Nothing Then
            Dim mr As Excel.Range
            boolRes = True
            Try
                mr = name.RefersToRange()
            Catch ex As Exception
                ' If the RefersTo formula resolves to an error, the call to 
                ' RefersToRange throws an out of memory error.
                ' Don't think there is anything we can do about this, so just list
                ' and move on.
                Launcher.reportModel.reportListWrongNames.addElement(strVar, NameProblem(name))
            End Try
        End If

        ' try to find a range object direct reference
        Dim isFound As Boolean = True
        If Not boolRes And Not IsNumeric(strVar) Then
            Dim rngdrcref As Excel.Range
            Try
                rngdrcref = ws(strVar)
            Catch e As Exception
                isFound = False
            End Try
            If Not isFound Then
                Try
                    rngdrcref = wb.Application(strVar)
                    isFound = True
                Catch e As Exception
                    isFound = False
                End Try
            End If
            If strVar.IndexOf("!") < 0 Then
                strVar = "'" + ws.Name + "'!" + strVar
            End If
        End If
        CheckReference = isFound
    End Function

    ''' <summary>
    ''' rg must start at the first block's label cell on the copulas sheet, and it is moved by
    ''' reference. The loop ends at the first empty cell in column A, or at a label with no
    ''' CopulaMap entry when findElement throws. copula_row grows by two for each block processed.
    ''' </summary>
    Public Sub CreateCopulas_For_RiskCopula(ByRef rg As Excel.Range, ByRef copulaMap As CopulaMap)
        Dim ws As Excel.Worksheet = excelData.getCurrentWorksheet
        Dim wsCopula As Excel.Worksheet = excelData.getCopulasSheet
        Dim key As String
        Dim args As CopulaArgs
        Dim I As Integer = 1
        While Not IsNothing(rg.Value)
            key = rg.Value.ToString
            Try
                args = copulaMap.findElement(key)
            Catch ex As Exception
                Exit While

            End Try
            While Not IsNothing(rg.Offset(0, 1).Value)
                I = I + 1
                rg = rg.Offset(0, 1)
            End While
            ' The target range runs from the last label cell back to the first, so the array
            ' formula covers exactly the block width.
            Dim TR As Excel.Range = wsCopula.Range(rg, rg.Offset(0, -1 * I + 1))
            Dim cellID As String = rg.Value.ToString
            ' A two-wide block with an empty cell below its last cell gets the bivariate form; any
            ' other width gets the multivariate form. Types not listed produce no formula, and
            ' their labels stay in place.
            If I = 2 And IsNothing(rg.Offset(1, 0).Value) Then
                Dim expr As String = ""
                If args.CopulaType = "GAUSSIAN" Then
                    expr = "=" & prefixname & "CopulaBiNormal(" & args.MatrixArg & ")"
                ElseIf args.CopulaType = "T" Then
                    expr = "=" & prefixname & "CopulaBiT(" & args.SimpleArg & argSeparator & args.MatrixArg & ")"
                ElseIf args.CopulaType = "EMPIRICAL" Then
                    expr = "=" & prefixname & "CopulaData(" & args.MatrixArg & ")"
                ElseIf args.CopulaType = "CLAYTON" Then
                    ' The trailing number passed to the bivariate Clayton and Gumbel formulas is
                    ' picked by suffix: 1 for no suffix, 4 for R, 3 for RX and 2 for RY. Frank
                    ' uses 1, or 2 for RX.
                    expr = "=" & prefixname & "CopulaBiClayton(" & args.SimpleArg & argSeparator & "1)"
                ElseIf args.CopulaType = "CLAYTONR" Then
                    expr = "=" & prefixname & "CopulaBiClayton(" & args.SimpleArg & argSeparator & "4)"
                ElseIf args.CopulaType = "CLAYTONRX" Then
                    expr = "=" & prefixname & "CopulaBiClayton(" & args.SimpleArg & argSeparator & "3)"
                ElseIf args.CopulaType = "CLAYTONRY" Then
                    expr = "=" & prefixname & "CopulaBiClayton(" & args.SimpleArg & argSeparator & "2)"
                ElseIf args.CopulaType = "GUMBEL" Then
                    expr = "=" & prefixname & "CopulaBiGumbel(" & args.SimpleArg & argSeparator & "1)"
                ElseIf args.CopulaType = "GUMBELR" Then
                    expr = "=" & prefixname & "CopulaBiGumbel(" & args.SimpleArg & argSeparator & "4)"
                ElseIf args.CopulaType = "GUMBELRX" Then
                    expr = "=" & prefixname & "CopulaBiGumbel(" & args.SimpleArg & argSeparator & "3)"
                ElseIf args.CopulaType = "GUMBELRY" Then
                    expr = "=" & prefixname & "CopulaBiGumbel(" & args.SimpleArg & argSeparator & "2)"
                ElseIf args.CopulaType = "FRANK" Then
                    expr = "=" & prefixname & "CopulaBiFrank(" & args.SimpleArg & argSeparator & "1)"
                ElseIf args.CopulaType = "FRANKRX" Then
                    expr = "=" & prefixname & "CopulaBiFrank(" & args.SimpleArg & argSeparator & "2)"
                End If
                If expr.Length > 0 Then
                    Try
                        TR.FormulaArray = expr
                    Catch
                        ' nothing to do
                    End Try

                End If
                ' This moves to column A two rows down, which matches the two-row spacing used by
                ' addMRcopula, and copula_row keeps the same count. A block of a type with no
                ' formula here, or whose write failed, keeps its reference.
                rg = wsCopula.Cells(rg.Row + 2, 1)
                copula_row = copula_row + 2
            Else
                Dim expr As String = ""
                ' The multivariate Clayton R variant passes the negated parameter reference
                ' instead of a rotation number. Other suffixed types have no multivariate formula
                ' here.
                If args.CopulaType = "GAUSSIAN" Then
                    expr = "=" & prefixname & "CopulaMultiNormal(" & args.MatrixArg & ")"
                ElseIf args.CopulaType = "T" Then
                    expr = "=" & prefixname & "CopulaMultiT(" & args.SimpleArg & argSeparator & args.MatrixArg & ")"
                ElseIf args.CopulaType = "EMPIRICAL" Then
                    expr = "=" & prefixname & "CopulaData(" & args.MatrixArg & ")"
                ElseIf args.CopulaType = "CLAYTON" Then
                    expr = "=" & prefixname & "CopulaMultiClayton(" & args.SimpleArg & ")"
                ElseIf args.CopulaType = "CLAYTONR" Then
                    expr = "=" & prefixname & "CopulaMultiClayton(-" & args.SimpleArg & ")"
                ElseIf args.CopulaType = "GUMBEL" Then
                    expr = "=" & prefixname & "CopulaMultiGumbel(" & args.SimpleArg & ")"
                ElseIf args.CopulaType = "FRANK" Then
                    expr = "=" & prefixname & "CopulaMultiFrank(" & args.SimpleArg & argSeparator & ")"
                End If
                If expr.Length > 0 Then
                    Try
                        TR.FormulaArray = expr
                    Catch
                        ' nothing to do
                    End Try

                End If
                rg = wsCopula.Cells(rg.Row + 2, 1)
                copula_row = copula_row + 2
            End If
            ' The width counter is reset so the next block is measured from its own first cell.
            I = 1
        End While
    End Sub
    
    ''' <summary>
    ''' This is a text-only test: more than seven characters, starting with "Risk" and ending with
    ''' ")". For example, "RiskNormal(0,1)" passes, while "RiskX()" is too short.
    ''' </summary>
    Public Function IsAtRiskFormula(ByRef strF As String) As Boolean
        If strF.Length > 7 Then
            If Left(strF, 4) = "Risk" And Right(strF, 1) = ")" Then
                IsAtRiskFormula = True
            Else : IsAtRiskFormula = False
            End If
        Else
            IsAtRiskFormula = False
        End If
    End Function

    ''' <summary>
    ''' This returns True for any input, including an empty string.
    ''' </summary>
    Public Function IsValidCompoundFrequency(ByRef strF As String) As Boolean
        Dim IsValid As Boolean = True
        ' No restrictions currently exist on valid compound distributions
        IsValidCompoundFrequency = IsValid
    End Function

    ' Determines if a variable can be copied directly as the cell Severity 
    Public Function IsValidCompoundSeverity(ByRef strF As String) As Boolean
        ' Leading and trailing spaces are ignored, and blank text is rejected before any test.
        Dim severity As String = strF.Trim
        If severity.Length = 0 Then Return False
        ' It is copiable if it does not contain references to cells -- it is a number or a function call.
        If IsInvariantNumber(severity) OrElse IsSingleCall(severity) Then Return True
        If Not IsPlainReference(severity) Then Return False

        ' It was a reference, we check whether it is a number or a function call.
        Dim refFormula As String = ReferencedFormula(severity)
        ' An unresolvable reference, or one covering more than one cell, yields Nothing and is
        ' accepted.
        If refFormula Is Nothing Then Return True
        refFormula = refFormula.Trim
        ' The referenced cell's formula is checked the same way once its "=" is removed. An empty
        ' cell is accepted. For example, a cell holding =RiskNormal(0,1) passes, while one holding
        ' =B1*2 fails.
        If refFormula.StartsWith("=") Then refFormula = refFormula.Substring(1).Trim
        Return refFormula.Length = 0 OrElse IsInvariantNumber(refFormula) OrElse IsSingleCall(refFormula)
    End Function

    ' Is this text acceptable by .Net as a number in the invariant culture?
    Public Function IsInvariantNumber(ByVal s As String) As Boolean
        ' NumberStyles.Float allows surrounding spaces, a sign, a decimal point and an exponent,
        ' but not thousands separators. So "1.5e3" passes and "1,5" fails.
        Dim d As Double
        Return Double.TryParse(s.Trim, Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, d)
    End Function

    ' Is the expression a single function call?
    Public Function IsSingleCall(s As String) As Boolean
        s = s.Trim
        ' The call must start at the first character with an identifier, optionally prefixed by
        ' _xll., directly followed by "(".
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(s, "^(_xll\.)?[A-Za-z_][A-Za-z0-9_.]*\(")
        If Not m.Success Then Return False
        ' Check that only one ( increases the paren counter before it returns to zero at the end. (Also checking that we avoid being confused by "s in the string variables.)
        Dim parens As Integer = 0
        Dim insideString As Boolean = False
        ' Scanning starts at the opening parenthesis matched above, so the counter becomes 1
        ' there. Quote characters toggle string mode, so parentheses inside literals are ignored.
        For i = m.Length - 1 To s.Length - 1
            Select Case s(i)
                Case """"c
                    insideString = Not insideString
                Case "("c
                    If Not insideString Then parens += 1
                Case ")"c
                    If Not insideString Then
                        parens -= 1
                        ' The call is single only if its first parenthesis closes on the last
                        ' character. "RiskNormal(0,1)" passes, while "RiskNormal(0,1)+1" and
                        ' "F(1)*G(2)" fail.
                        If parens = 0 Then Return i = s.Length - 1
                    End If
                Case Else
            End Select
        Next
        ' No closing parenthesis?
        Return False
    End Function

    ' Is the text a name (local or global) or a cell reference (local or using the sheet name)
    Public Function IsPlainReference(s As String) As Boolean
        ' The text may have an optional sheet prefix, either quoted with '' for an embedded quote
        ' or bare. It is then either an A1-style cell or range with optional $ and up to three
        ' column letters, or a name starting with a letter, underscore or backslash. "'My
        ' Sheet'!$B$2:C5" matches, while "A1+B1" does not.
        Return System.Text.RegularExpressions.Regex.IsMatch(s.Trim, "^(('([^']|'')+'|[A-Za-z0-9_.]+)!)?" _
                                            & "(" _
                                            & "\$?[A-Za-z]{1,3}\$?[0-9]+" _
                                            & "(:\$?[A-Za-z]{1,3}\$?[0-9]+)?" _
                                        & "|" _
                                            & "[A-Za-z_\\][A-Za-z0-9_.\\]*" _
                                        & ")$")
    End Function

    ' If the string is a valid way to reference a single cell on the current sheet, returns the Formula of it.
    Public Function ReferencedFormula(s As String) As String
        Try
            Dim ws As Excel.Worksheet = excelData.getCurrentWorksheet
            If ws Is Nothing Then Return Nothing
            Dim rg As Excel.Range = Nothing
            Try
                ' If the sheet-relative lookup throws, the application-level lookup is tried. Any
                ' failure there falls to the outer Catch and returns Nothing.
                rg = ws(s)
            Catch
                rg = ws.Application(s)
            End Try
            ' Only a single cell yields a formula. For a constant cell, that is the constant text,
            ' and for an empty cell, an empty string.
            If rg Is Nothing OrElse rg.Cells.Count <> 1 Then Return Nothing
            Return rg.Formula.ToString
        Catch
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' This collects only arguments that are references whose cell IsNumericCell does not accept.
    ''' Blank text, numbers and expressions that are not plain references are skipped.
    ''' </summary>
    Public Sub NoteCopiedDistribution(ByRef map As StringMap, ParamArray args() As String)
        Dim l As New List(Of String)
        For Each a In args
            a = a.Trim
            If a.Length = 0 OrElse IsInvariantNumber(a) OrElse Not IsPlainReference(a) OrElse IsNumericCell(a) Then Continue For
            l.Add(a)
        Next
        ' A "comment" entry is added only when at least one reference was collected. The localized
        ' message lists them joined by ", ".
        If l.Count > 0 Then
            map.addElement("comment", Launcher.GetLocalization("Converted. The distribution is copied into the formula from cell") + " " + String.Join(", ", l) + ". " + Launcher.GetLocalization("A later change of that cell does not reach the converted formula"))
        End If
    End Sub
#End Region

End Class
