' Reads forecast and decision-variable entries from the conversion report worksheet and turns
' forecast and distribution records into replacement cell formulas. Each detect method takes the
' 1-based report row stored under "reportrow" in map and reads cells at fixed offsets from that
' row. It stores the extracted text in the forecast or decision-variable map, or in referenceMap
' when the report cell holds a cell reference. createMROutput and createMRdistribution then read
' those maps and assemble a formula that starts with prefixname. They write it into the cell named
' by "wbname", "wsname" and "cell", and pass the same cell to removeCBContent.
' detectDecvarStepsize reads the "type" entry that detectDecvarType writes, so type detection has
' to run first.
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Imports DevExpress.Data
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.Utils


Partial Public Class CrystalBallUtil


    ' *******************************************
    '- Detects the forecast cell name
    '
    '*******************************************
    Public Sub detectCellName(ByVal map As StringMap, ByVal forecastMap As StringMap)

        Dim tempCB, x As String
        Dim ro As Integer

        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet

        xlSheet = Me.excelData.getConversionReportSheet()
        ' The report sheet is activated before A1 is selected because Excel will not select a
        ' range on a sheet that is not active; every detect method repeats this pair.
        xlSheet.Activate()

        xlSheet.Range("A1").Select()

        ' reportrow is a 1-based sheet row, so offsetting A1 by ro - 1 rows and 9 columns lands on
        ' column J of that row; reportrow 12 reads J12.
        ro = Convert.ToInt32(map.findElement("reportrow"))

        tempCB = xlSheet.Range("A1").Offset(ro - 1, 9).Text.ToString()
        ' Mid keeps everything after the "Cell: " marker, so "Cell: B7" yields "B7". If the marker
        ' is absent, InStr returns 0 and Mid starts at position 6, dropping only the first five
        ' characters.
        x = Mid(tempCB, InStr(tempCB, "Cell: ") + Len("Cell: "))
        forecastMap.addElement("cell", x)

    End Sub

    ' *******************************************
    '- Detects the forecast name
    '
    '*******************************************
    Public Sub detectForecastName(ByVal map As StringMap, ByVal forecastMap As StringMap)

        Dim tempCB, x As String
        Dim ro As Integer

        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet

        xlSheet = Me.excelData.getConversionReportSheet()
        xlSheet.Activate()

        xlSheet.Range("A1").Select()

        ro = Convert.ToInt32(map.findElement("reportrow"))
        ' Offset(ro - 1, 0) reads column A of the report row; reportrow 4 reads A4.
        tempCB = xlSheet.Range("A1").Offset(ro - 1, 0).Text.ToString()

        ' The text after "Forecast: " becomes the name, so "Forecast: Profit" gives Profit.
        ' createMROutput later places this name in quotes inside the Output call.
        x = Mid(tempCB, InStr(tempCB, "Forecast: ") + Len("Forecast: "))
        forecastMap.addElement("name", x)

    End Sub

    '*********************************************************************
    '* Detects the decision variable name and puts it in double quotes
    '*
    '*********************************************************************

    Public Sub detectDecvarName(ByVal map As StringMap, ByVal decvarMap As StringMap)

        Dim tempCB, x As String
        Dim ro As Integer

        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet

        xlSheet = Me.excelData.getConversionReportSheet()
        xlSheet.Activate()

        xlSheet.Range("A1").Select()

        ro = Convert.ToInt32(map.findElement("reportrow"))
        ' Column A of the report row holds the decision variable header, read the same way as the
        ' forecast name.
        tempCB = xlSheet.Range("A1").Offset(ro - 1, 0).Text.ToString()

        x = Mid(tempCB, InStr(tempCB, "Decision Variable: ") + Len("Decision Variable: "))
        ' The unquoted name is kept in the class field arguments, while decvarMap gets the quoted
        ' form. "Decision Variable: Qty" stores Qty here and "Qty", with double quotes, under
        ' name.
        arguments = x
        decvarMap.addElement("name", addQuotes(Mid(tempCB, InStr(tempCB, "Decision Variable: ") + Len("Decision Variable: "))))

    End Sub


    ''' <summary>
    ''' Wraps the text in Chr(34) double quotes so it can sit as a string literal inside an Excel
    ''' formula; Qty becomes "Qty".
    ''' </summary>
    Public Function addQuotes(ByVal str As String) As String
        Return Chr(34) + str + Chr(34)
    End Function

    ' *******************************************
    '- Detects the decision variable step
    '
    '*******************************************
    Public Sub detectDecvarStepsize(ByVal map As StringMap, ByVal decvarMap As StringMap, ByVal referenceMap As StringMap)

        Dim tempCB, stepText, stepRef, oldFormat As String

        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet

        xlSheet = Me.excelData.getConversionReportSheet()
        xlSheet.Activate()

        Dim topLeft As Excel.Range = xlSheet.Range("A1")
        topLeft.Select()
        ' Only discrete variables carry a step size. The type entry is filled by detectDecvarType,
        ' which therefore has to have run on decvarMap before this call.
        If decvarMap.findElement("type").ToString() <> "Discrete" Then Exit Sub
        tempCB = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 5, 5).Text.ToString()
        ' Offsets from A1 add one to the row count, so reportrow + 6 addresses sheet row reportrow
        ' + 7. Column G there holds a linked reference, and column E holds the literal step. For
        ' reportrow 10, G17 is checked and E17 is the fallback.
        If topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 6).Text.ToString() <> "" Then
            stepRef = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 6).Text.ToString()
            chopSymbol(stepRef, "=")
            ' A linked step goes to referenceMap, not decvarMap, so later code can tell references
            ' from literals.
            referenceMap.addElement("stepsize", stepRef)
        Else
            ' The number format is switched to the locale's General format name so Text returns
            ' the plain value instead of a rounded or currency display. The original format is
            ' restored right after, so the report sheet keeps its look.
            oldFormat = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 4).NumberFormat
            topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 4).NumberFormat = xlApp.International(Excel.XlApplicationInternational.xlGeneralFormatName)
            stepText = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 4).Text.ToString()
            topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 4).NumberFormat = oldFormat
            ' A leading "$" is cut off, e.g. "$25" becomes "25". Every occurrence of argSeparator is then
            ' removed.
            If startsWith(stepText, "$") Then
                stepText = Mid(stepText, 2, Len(stepText) - 1)
            End If
            stepText = Replace(stepText, argSeparator, "")
            ' Unlike the bounds, the step text is stored even when it is not numeric after
            ' cleanup.
            decvarMap.addElement("stepsize", stepText)
        End If

    End Sub

    ' *******************************************
    '-  Detects the decision variable type
    '
    '*******************************************
    Public Sub detectDecvarType(ByVal map As StringMap, ByVal decvarMap As StringMap)

        Dim tempCB As String
        Dim ro As Integer

        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet

        xlSheet = Me.excelData.getConversionReportSheet()
        xlSheet.Activate()

        xlSheet.Range("A1").Select()

        ro = Convert.ToInt32(map.findElement("reportrow"))

        ' Offset(ro + 5, 1) addresses column B of sheet row reportrow + 6, and only the last word
        ' of its text is kept. A cell ending in "Discrete" yields type Discrete, which
        ' detectDecvarStepsize tests for.
        tempCB = xlSheet.Range("A1").Offset(ro + 5, 1).Text.ToString()
        decvarMap.addElement("type", extractLastWord(tempCB))

    End Sub

    ' *******************************************
    '- Detects the decision variable bounds
    '
    '*******************************************
    Public Sub detectDecvarBounds(ByVal map As StringMap, ByVal decvarMap As StringMap, ByVal referenceMap As StringMap)

        Dim boundText, low, upper, result, tempFormat As String
        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet

        xlSheet = Me.excelData.getConversionReportSheet()
        xlSheet.Activate()

        Dim topLeft As Excel.Range = xlSheet.Range("A1")
        topLeft.Select()
        upper = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 2).Text.ToString()
        low = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 2).Text.ToString()

        ' lower bound value
        If topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 6).Text.ToString() <> "" Then
            result = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 6).Text.ToString()
            chopSymbol(result, "=")
            referenceMap.addElement("lowBound", result)
        Else
            result = ""
            ' The same temporary switch to the General format as for the step size lets Text give
            ' the unformatted value; tempFormat restores the cell's own format afterwards.
            tempFormat = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 4).NumberFormat
            topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 4).NumberFormat = xlApp.International(Excel.XlApplicationInternational.xlGeneralFormatName)
            boundText = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 4).Text.ToString()
            topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 4).NumberFormat = tempFormat
            ' A leading "$" is cut off and every argSeparator is removed before the numeric test,
            ' as for the step size.
            If startsWith(boundText, "$") Then
                boundText = Mid(boundText, 2)
            End If
            boundText = Replace(boundText, argSeparator, "")
            ' A literal that is still not numeric after cleanup is dropped, leaving lowBound
            ' absent from decvarMap.
            If IsNumeric(boundText) Then
                decvarMap.addElement("lowBound", boundText)
            End If

        End If

        ' upper bound value
        ' see if there's a value for upper bound. Extract if there is
        If topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 6).Text.ToString() <> "" Then
            ' Row reportrow + 4 holds the upper bound. Its reference from column G also passes
            ' through removeBrackets before chopSymbol, which the lower-bound reference does not.
            result = removeBrackets(topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 6).Text.ToString())
            chopSymbol(result, "=")
            referenceMap.addElement("highBound", result)
        Else
            result = ""
            ' Column E of row reportrow + 4 is read under the General format and then restored,
            ' exactly as for the lower bound.
            tempFormat = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 4).NumberFormat
            topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 4).NumberFormat = xlApp.International(Excel.XlApplicationInternational.xlGeneralFormatName)
            boundText = topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 4).Text.ToString()
            topLeft.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 4).NumberFormat = tempFormat
            If startsWith(boundText, "$") Then
                ' Mid from position 2 with length Len - 1 keeps the rest of the text, the same
                ' result as the two-argument Mid used for the lower bound.
                boundText = Mid(boundText, 2, Len(boundText) - 1)
            End If
            boundText = Replace(boundText, argSeparator, "")
            ' As with the lower bound, only a numeric literal becomes highBound.
            If IsNumeric(boundText) Then
                decvarMap.addElement("highBound", boundText)
            End If

        End If

    End Sub

    '*********************************************************************
    '*************** Start of the Central Method **************************
    '*********************************************************************
    Public Sub createMRdecvar(ByVal map As StringMap, ByVal decvarMap As StringMap, ByVal referenceMap As StringMap)

        ' All work is handed to CreateMRdecvarNewFormat with the same three maps; nothing else
        ' happens here.
        CreateMRdecvarNewFormat(map, decvarMap, referenceMap)
        Return
    End Sub

    '*********************************************************************
    '*************** Start of the OutputCell method **************************
    '*********************************************************************
    Public Sub createMROutput(ByVal map As StringMap, ByVal forecastMap As StringMap)
        Dim formula As String = ""
        Dim name As String = ""

        ' With a name, the Output call gets it as a quoted string argument; without one, an empty
        ' Output() call is used. In both cases the stored formula text is appended after a plus
        ' sign, so forecastMap must hold a formula entry.
        If Not IsNothing(forecastMap.findElement("name")) Then
            name = forecastMap.findElement("name").ToString
            ' Entries whose name ends in "(cont'd)" leave formula empty, and the check further
            ' down then skips writing anything.
            If Not (name Like "*(cont'd)") Then
                ' With name Profit and formula B5*2, the result is "=", then prefixname, then
                ' Output("Profit")+B5*2.
                formula = "=" + prefixname + "Output(" + Chr(34) + name + Chr(34) + ")+" + forecastMap.findElement("formula").ToString
            End If
        Else
            formula = "=" + prefixname + "Output()+" + forecastMap.findElement("formula").ToString
        End If

        If formula <> "" Then
            ' The cell is written with a "Forecast: " label carrying the name, which stays empty
            ' when the map had no name. removeCBContent then receives the same cell and formula.
            Me.setRawCellContent(map.findElement("wbname").ToString, map.findElement("wsname").ToString, forecastMap.findElement("cell").ToString, formula, "Forecast: " + name)
            Call removeCBContent(map.findElement("wbname").ToString, map.findElement("wsname").ToString, forecastMap.findElement("cell").ToString, formula)
        End If

    End Sub

    '*************** Start of the central assessment Method **************************
    '*********************************************************************
    Public Sub createMRdistribution(ByVal map As StringMap, ByVal assumptionMap As StringMap, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal correlationPositions As StringMap)

        ' stateObject is passed to every argument helper and decides at the end whether the
        ' formula is written or the cell is reported as unconvertible. Only the Discrete case sets
        ' it directly.
        Dim stateObject As Semaphor = New Semaphor
        Dim formula As String
        formula = ""
        ' Each case starts the formula with prefixname and a target function name, then adds the
        ' report arguments in the order that function takes them. Correlation is appended last. A
        ' type not listed here leaves formula empty.
        Select Case assumptionMap.findElement("type").ToString
            Case "Exponential"
                initFormula(formula, "=" + prefixname + "Expon")
                ' The rate goes through addTransformedArgument with "inverse", so Expon receives a
                ' transformed rate rather than the raw report value.
                addTransformedArgument(formula, Nothing, "Rate", argumentMap, referenceMap, "inverse", stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Poisson"
                initFormula(formula, "=" + prefixname + "Poisson")
                addArgument(formula, Nothing, "Rate", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Geometric"
                initFormula(formula, "=" + prefixname + "Geometric")
                addArgument(formula, Nothing, "Probability", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Yes-No"
                initFormula(formula, "=" + prefixname + "Bernoulli")
                addArgument(formula, Nothing, "Probability of Yes(1)", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Normal"
                initFormula(formula, "=" + prefixname + "Normal")
                addArgument(formula, Nothing, "Mean", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Std. Dev.", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Uniform"
                initFormula(formula, "=" + prefixname + "Uniform")
                addArgument(formula, Nothing, "Minimum", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Maximum", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Maximum"
                initFormula(formula, "=" + prefixname + "ExtValueMax")
                addArgument(formula, Nothing, "Likeliest", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Scale", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Minimum"
                initFormula(formula, "=" + prefixname + "ExtValueMin")
                addArgument(formula, Nothing, "Likeliest", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Scale", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Logistic"
                initFormula(formula, "=" + prefixname + "Logistic")
                addArgument(formula, Nothing, "Mean", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Scale", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Pareto"
                initFormula(formula, "=" + prefixname + "Pareto")
                addArgument(formula, Nothing, "Shape", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Location", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Binomial"
                initFormula(formula, "=" + prefixname + "Binomial")
                addArgument(formula, Nothing, "Trials", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Probability", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Negative"
                initFormula(formula, "=" + prefixname + "NegBin")
                addArgument(formula, Nothing, "Shape", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Probability", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
                ' Negative binomial gets a shift equal to its Shape value. The value is copied
                ' into argumentMap under shift, because addMRShift reads it from there, and it is
                ' added after the correlation.
                If Not IsNothing(argumentMap.findElement("Shape")) Then
                    argumentMap.addElement("shift", argumentMap.findElement("Shape").ToString)
                    addMRShift(formula, argumentMap)
                End If
            Case "Discrete"
                initFormula(formula, "=" + prefixname + "DUniform")
                Dim sheetName As String = map.findElement("wsname").ToString
                Dim workbookName As String = map.findElement("wbname").ToString
                ' A complete Minimum/Maximum pair is needed from referenceMap or argumentMap; a
                ' pair with one side missing counts as absent.
                If Not (IsNothing(referenceMap.findElement("Minimum")) Or IsNothing(referenceMap.findElement("Maximum"))) Or Not (IsNothing(argumentMap.findElement("Minimum")) Or IsNothing(argumentMap.findElement("Maximum"))) Then
                    Dim minvalue As String = ""
                    Dim maxvalue As String = ""
                    If Not (IsNothing(referenceMap.findElement("Minimum")) Or IsNothing(referenceMap.findElement("Maximum"))) Then
                        minvalue = referenceMap.findElement("Minimum").ToString
                        maxvalue = referenceMap.findElement("Maximum").ToString
                    End If
                    ' When both pairs exist, the argumentMap pair is assigned second and so
                    ' overrides the referenceMap pair.
                    If Not (IsNothing(argumentMap.findElement("Minimum")) Or IsNothing(argumentMap.findElement("Maximum"))) Then
                        minvalue = argumentMap.findElement("Minimum").ToString
                        maxvalue = argumentMap.findElement("Maximum").ToString
                    End If
                    ' A non-numeric bound is treated as a cell address on the target sheet and
                    ' replaced by that cell's raw content, so a Minimum of C3 becomes whatever C3
                    ' holds.
                    If Not IsNumeric(minvalue) Then
                        minvalue = getRawCellContent(workbookName, sheetName, minvalue)
                    End If
                    If Not IsNumeric(maxvalue) Then
                        maxvalue = getRawCellContent(workbookName, sheetName, maxvalue)
                    End If
                    ' createValuesArray builds the value list from the two bounds, and it is
                    ' passed as the single values argument.
                    argumentMap.addElement("values", createValuesArray(minvalue, maxvalue))
                    addArgument(formula, Nothing, "values", argumentMap, referenceMap, stateObject)
                    stateObject.trigger(True)
                    addMRcorrelation(formula, map, assumptionMap, correlationPositions)
                Else
                    ' Without usable bounds the state is forced false, so ConvertUnable marks the
                    ' cell instead of a formula being written.
                    stateObject.trigger(False)
                End If
            Case "Triangular"
                initFormula(formula, "=" + prefixname + "Triangle")
                addArgument(formula, Nothing, "Minimum", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Likeliest", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Maximum", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Lognormal"
                initFormula(formula, "=" + prefixname + "Lognormal")
                ' addPartArgument, the "-" operand and addArgument build Mean - Location as the
                ' first argument; Mean 10 and Location 2 pass 10-2. The same Location is later
                ' handed to addMRShift.
                addPartArgument(formula, Nothing, "Mean", argumentMap, referenceMap, stateObject)
                AddOperand(formula, "-")
                addArgument(formula, Nothing, "Location", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Std. Dev.", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
                If Not IsNothing(argumentMap.findElement("Location")) Then
                    argumentMap.addElement("shift", argumentMap.findElement("Location").ToString)
                    addMRShift(formula, argumentMap)
                End If
            Case "BetaPERT"
                initFormula(formula, "=" + prefixname + "Pert")
                addArgument(formula, Nothing, "Minimum", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Likeliest", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Maximum", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Gamma"
                initFormula(formula, "=" + prefixname + "Gamma")
                ' Gamma passes Shape then Scale, and shifts only when a Location entry exists;
                ' Weibull below follows the same pattern.
                addArgument(formula, Nothing, "Shape", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Scale", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
                If Not IsNothing(argumentMap.findElement("Location")) Then
                    argumentMap.addElement("shift", argumentMap.findElement("Location").ToString)
                    addMRShift(formula, argumentMap)
                End If
            Case "Student's"
                initFormula(formula, "=" + prefixname + "Student3")
                addArgument(formula, Nothing, "Midpoint", argumentMap, referenceMap, stateObject)
                'format is : scale*tdist(deg_freedom,inv)/SQRT(deg_freedom/(deg_freedom-2))
                addPartArgument(formula, Nothing, "Scale", argumentMap, referenceMap, stateObject)
                AddOperand(formula, "*(")
                addPartArgument(formula, Nothing, "Deg. Freedom", argumentMap, referenceMap, stateObject)
                AddOperand(formula, "/(")
                addPartArgument(formula, Nothing, "Deg. Freedom", argumentMap, referenceMap, stateObject)
                AddOperand(formula, "-2))^(1/2)" + argSeparator)
                addArgument(formula, Nothing, "Deg. Freedom", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Hypergeometric"
                initFormula(formula, "=" + prefixname + "HyperGeo")
                ' HyperGeo takes Success, Trials and Population in that order, matching the
                ' report's labels one to one.
                addArgument(formula, Nothing, "Success", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Trials", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Population", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Beta"
                initFormula(formula, "=" + prefixname + "Beta4")
                ' Beta4 receives both shape values first and then the Minimum and Maximum range.
                addArgument(formula, Nothing, "Alpha", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Beta", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Minimum", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Maximum", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
            Case "Weibull"
                initFormula(formula, "=" + prefixname + "Weibull")
                addArgument(formula, Nothing, "Shape", argumentMap, referenceMap, stateObject)
                addArgument(formula, Nothing, "Scale", argumentMap, referenceMap, stateObject)
                addMRcorrelation(formula, map, assumptionMap, correlationPositions)
                If Not IsNothing(argumentMap.findElement("Location")) Then
                    argumentMap.addElement("shift", argumentMap.findElement("Location").ToString)
                    addMRShift(formula, argumentMap)
                End If
        End Select

        ' On success the built text passes through cleanupFormula and is written with the
        ' distribution type as its label, then removeCBContent is called for the same cell.
        ' Otherwise ConvertUnable records the cell and its type.
        If stateObject.getState Then
            cleanupFormula(formula)
            Me.setRawCellContent(map.findElement("wbname").ToString, map.findElement("wsname").ToString, assumptionMap.findElement("cell").ToString, formula, assumptionMap.findElement("type").ToString)
            Call removeCBContent(map.findElement("wbname").ToString, map.findElement("wsname").ToString, assumptionMap.findElement("cell").ToString, formula)
        Else
            Me.ConvertUnable(map.findElement("wbname").ToString, map.findElement("wsname").ToString, assumptionMap.findElement("cell").ToString, assumptionMap.findElement("type").ToString)
        End If
    End Sub
End Class
