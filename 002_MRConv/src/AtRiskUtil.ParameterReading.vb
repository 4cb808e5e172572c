' Reads parameters out of a formula string and records their text as named entries in maps. Each
' add routine pulls parameters with extractParameter, either by position or by scanning for a
' nested call such as RiskUnits(, and writes the text into a StringMap under a key.
' addOptionalParameters runs the full set of optional lookups against one formula.
Partial Public Class AtRiskUtil

    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%


    Public Sub addOptionalStringParameter(ByRef map As StringMap, ByRef formula As String, ByRef param As Integer, ByRef name As String)

        ' Adds the entry only when the parameter exists. The parameter is extracted a second time
        ' for the stored value.
        If extractParameter(formula, param) IsNot Nothing Then
            map.addElement(name, extractParameter(formula, param).ToString())
        End If

    End Sub

    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%

    Public Sub addUnits(ByRef map As StringMap, ByRef formula As String, ByVal isMakeInput As Boolean)

        Dim param As Integer = 1

        Dim parameter As String = extractParameter(formula, param).ToString()
        Dim test As String
        Dim number As Integer

        ' The two branches differ only in the key written: "inputunits" when isMakeInput is True,
        ' "units" otherwise.
        If (isMakeInput = False) Then

            number = totalNumberOfParameters(formula)

            param = 1

            ' Scans parameters 1 through the count from totalNumberOfParameters, applying
            ' chopSymbol with a space to each. The first one that starts with "RiskUnits(" is
            ' stored and the method returns, so later matches are ignored. If none match, nothing
            ' is added.
            While (param <= number)

                parameter = extractParameter(formula, param).ToString()
                test = " "

                chopSymbol(parameter, test)

                test = "RiskUnits("

                If (startsWith(parameter, test)) Then

                    ' Stores the first argument of the nested call. For example, if a formula has
                    ' three parameters and the third is RiskUnits(x), parameters 1 and 2 fail the
                    ' test and x's text is stored.
                    map.addElement("units", extractParameter(parameter, 1).ToString())
                    Return

                End If

                param += 1

            End While

        Else

            number = totalNumberOfParameters(formula)

            param = 1

            While (param <= number)

                parameter = extractParameter(formula, param).ToString()
                test = " "

                chopSymbol(parameter, test)

                test = "RiskUnits("

                If (startsWith(parameter, test)) Then

                    map.addElement("inputunits", extractParameter(parameter, 1).ToString())
                    Return

                End If

                param += 1

            End While

        End If

    End Sub

    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%

    Public Sub addStringParameter(ByRef map As StringMap, ByRef formula As String, ByRef param As Integer, ByRef name As String)

        ' Unlike addOptionalStringParameter, this does not check for a missing parameter before
        ' calling ToString.
        map.addElement(name, extractParameter(formula, param).ToString())

    End Sub

    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
    '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%

    Public Sub addOptionalParameters(ByRef stringmap As StringMap, ByRef correlationmap As StringMap,
                                     ByRef copulamap As CopulaMap, ByRef formula As String)

        ' All lookups run in this order on the same formula, with units and name read using the
        ' False flag. Correlation and copula details go to their own maps, and every other entry
        ' goes to stringmap.
        addShift(stringmap, formula)
        addUnits(stringmap, formula, False)
        addBounds(stringmap, formula)
        addPBounds(stringmap, formula)
        addName(stringmap, formula, False)
        addStatic(stringmap, formula)
        addCorrelationName(stringmap, formula)
        addCorrelationCoeff(stringmap, formula)
        addGeneralCorrelation(correlationmap, formula)
        addCorrelationIndex(stringmap, formula)
        addCopulaName(stringmap, formula)
        addGeneralCopula(copulamap, formula)
        addCopulaIndex(stringmap, formula)

    End Sub

End Class
