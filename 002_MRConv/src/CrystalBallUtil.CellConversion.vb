' Rewrites worksheet formulas that call CB.* functions into the program's own functions, cell by
' cell, and records each attempt in the report model. convertAllCBFunctions walks the input
' workbook's worksheets and hands each used range to convertCBFunctions. That method picks cells
' whose formula mentions a CB call, rebuilds them with convertCBCellF, and writes back only the
' cells whose calls were all recognised. convertCBCellF alternates eatNonCBPart for ordinary text
' with convertCBPart for one CB call, which fills a per-cell StringMap, builds the replacement
' through constructMRFunction and then cuts the call off the front with removeNextCBComponent. The
' StringMap's notProcessed entry carries each cell's outcome from the parser back to the report.
Imports System.Runtime.InteropServices
Imports MRConv.Globals
Imports Microsoft.Office.Interop.Excel
Imports DevExpress.XtraEditors

Partial Public Class CrystalBallUtil

    ''' <summary>
    ''' Drops the first parenthesised call from the front of formula, in place. Characters are
    ''' removed one at a time, depth rises on "(" and falls on ")", and the loop stops right after
    ''' the ")" that brings depth back to zero. For "CB.Normal(A1,(B1))+2" the remaining formula is
    ''' "+2".
    ''' </summary>
    Public Sub removeNextCBComponent(ByRef formula As String)
        Dim done As Boolean = False
        Dim inString As Boolean = False
        Dim started As Boolean = False
        Dim bracketcount As Integer = 0

        ' Nothing is removed unless "CB." appears with a "(" somewhere after it; convertCBPart
        ' calls this only when the formula starts with a recognised CB call, so the first "(" met
        ' opens that call's argument list.
        If formula Like "*CB.*(*" Then
            While Not done
                If Mid(formula, 1, 1) = """" Then
                    If inString Then
                        inString = False
                    Else
                        inString = True
                    End If
                End If

                If Mid(formula, 1, 1) = "(" Then
                    started = True
                    bracketcount += 1
                End If
                If Mid(formula, 1, 1) = ")" Then
                    bracketcount -= 1
                End If

                ' started stops the loop from ending on the name characters before the first "(",
                ' where depth is still zero.
                If started And bracketcount = 0 Then
                    done = True
                End If
                ' The character is removed after it has been counted, so the closing ")" that ends
                ' the loop is removed as well.
                formula = Mid(formula, 2)

            End While
        End If

    End Sub


    ''' <summary>
    ''' Expects formula to begin with a CB call. A recognised call is stored in stringmap as a type
    ''' plus named arguments, and nextPart gets the built replacement while the call is stripped
    ''' from formula. An unrecognised call moves the whole rest of formula into nextPart unchanged
    ''' and empties formula, which ends the caller's loop.
    ''' </summary>
    Public Sub convertCBPart(ByRef formula As String, ByRef r As Microsoft.Office.Interop.Excel.Range, ByRef nextPart As String, ByRef stringmap As StringMap)
        'this function will convert a CB.*() fragment and put in the "nextPart" string
        Dim key As String = ""
        Dim functionWasCB As Boolean

        nextPart = ""
        ' A shift belongs to the one CB call that sets it, not to the later calls in the cell.
        stringmap.addElement("shift", Nothing)

        functionWasCB = False

        ' Each pattern needs "(" right after the name, so "CB.Beta(" never matches "CB.Beta2(" or
        ' "CB.BetaPert(", and the same holds for Hypergeometric2 and Lognormal2. At most one of
        ' these separate If blocks fires for a given formula.
        If formula Like "CB.Beta(*" Then
            stringmap.addElement("type", "beta")
            ' Each addStringParameter call pairs an argument position in the CB call with the key
            ' it is filed under in stringmap.
            addStringParameter(stringmap, formula, 1, "alpha")
            addStringParameter(stringmap, formula, 2, "beta")
            addStringParameter(stringmap, formula, 3, "scale")
            functionWasCB = True
        End If
        If formula Like "CB.Beta2(*" Then
            stringmap.addElement("type", "beta2")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            addStringParameter(stringmap, formula, 3, "alpha")
            addStringParameter(stringmap, formula, 4, "beta")
            functionWasCB = True
        End If
        If formula Like "CB.BetaPert(*" Then
            stringmap.addElement("type", "betapert")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "likeliest")
            addStringParameter(stringmap, formula, 3, "max")
            functionWasCB = True
        End If
        If formula Like "CB.Binomial(*" Then
            stringmap.addElement("type", "binomial")
            addStringParameter(stringmap, formula, 1, "probability")
            addStringParameter(stringmap, formula, 2, "trials")
            functionWasCB = True
        End If
        If formula Like "CB.DiscreteUniform(*" Then
            stringmap.addElement("type", "discruniform")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            functionWasCB = True
        End If
        If formula Like "CB.Exponential(*" Then
            stringmap.addElement("type", "exponential")
            addStringParameter(stringmap, formula, 1, "rate")
            functionWasCB = True
        End If
        If formula Like "CB.Gamma(*" Then
            stringmap.addElement("type", "gamma")
            ' Gamma, like Weibull below, files its first argument under shift, so these calls set
            ' the shift that was cleared above.
            addStringParameter(stringmap, formula, 1, "shift")
            addStringParameter(stringmap, formula, 2, "scale")
            addStringParameter(stringmap, formula, 3, "shape")
            'cb gamma has shape rate
            functionWasCB = True
        End If
        If formula Like "CB.Geometric(*" Then
            stringmap.addElement("type", "geometric")
            addStringParameter(stringmap, formula, 1, "probability")
            functionWasCB = True
        End If
        If formula Like "CB.Hypergeometric(*" Then
            stringmap.addElement("type", "hypergeometric")
            addStringParameter(stringmap, formula, 1, "prob")
            addStringParameter(stringmap, formula, 2, "trials")
            addStringParameter(stringmap, formula, 3, "pop")
            functionWasCB = True
        End If
        If formula Like "CB.Hypergeometric2(*" Then
            stringmap.addElement("type", "hypergeometric2")
            addStringParameter(stringmap, formula, 1, "success")
            addStringParameter(stringmap, formula, 2, "trials")
            addStringParameter(stringmap, formula, 3, "pop")
            functionWasCB = True
        End If
        If formula Like "CB.Logistic(*" Then
            stringmap.addElement("type", "logistic")
            addStringParameter(stringmap, formula, 1, "mean")
            addStringParameter(stringmap, formula, 2, "scale")
            functionWasCB = True
        End If
        If formula Like "CB.Lognormal(*" Then
            stringmap.addElement("type", "lognormal")
            addStringParameter(stringmap, formula, 1, "mean")
            addStringParameter(stringmap, formula, 2, "stddev")
            functionWasCB = True
        End If
        If formula Like "CB.Lognormal2(*" Then
            stringmap.addElement("type", "lognormal2")
            addStringParameter(stringmap, formula, 1, "mean")
            addStringParameter(stringmap, formula, 2, "stddev")
            functionWasCB = True
        End If
        If formula Like "CB.MaxExtreme(*" Then
            stringmap.addElement("type", "maxextreme")
            addStringParameter(stringmap, formula, 1, "likeliest")
            addStringParameter(stringmap, formula, 2, "scale")
            functionWasCB = True
        End If
        If formula Like "CB.MinExtreme(*" Then
            stringmap.addElement("type", "minextreme")
            addStringParameter(stringmap, formula, 1, "likeliest")
            addStringParameter(stringmap, formula, 2, "scale")
            functionWasCB = True
        End If
        If formula Like "CB.NegBinomial(*" Then
            stringmap.addElement("type", "negbinomial")
            addStringParameter(stringmap, formula, 1, "probability")
            addStringParameter(stringmap, formula, 2, "shape")
            addStringParameter(stringmap, formula, 2, "shift")
            functionWasCB = True
        End If
        If formula Like "CB.Normal(*" Then
            stringmap.addElement("type", "normal")
            addStringParameter(stringmap, formula, 1, "mean")
            addStringParameter(stringmap, formula, 2, "stddev")
            functionWasCB = True
        End If
        If formula Like "CB.Pareto(*" Then
            stringmap.addElement("type", "pareto")
            addStringParameter(stringmap, formula, 1, "location")
            addStringParameter(stringmap, formula, 2, "shape")
            functionWasCB = True
        End If
        If formula Like "CB.Poisson(*" Then
            stringmap.addElement("type", "poisson")
            addStringParameter(stringmap, formula, 1, "rate")
            functionWasCB = True
        End If
        If formula Like "CB.StudentT(*" Then
            stringmap.addElement("type", "student")
            addStringParameter(stringmap, formula, 1, "midpoint")
            addStringParameter(stringmap, formula, 2, "scale")
            addStringParameter(stringmap, formula, 3, "deg")
            functionWasCB = True
        End If
        If formula Like "CB.Triangular(*" Then
            stringmap.addElement("type", "triangular")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "likeliest")
            addStringParameter(stringmap, formula, 3, "max")
            functionWasCB = True
        End If
        If formula Like "CB.Uniform(*" Then
            stringmap.addElement("type", "uniform")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            functionWasCB = True
        End If
        If formula Like "CB.Weibull(*" Then
            stringmap.addElement("type", "weibull")
            addStringParameter(stringmap, formula, 1, "shift")
            addStringParameter(stringmap, formula, 2, "scale")
            addStringParameter(stringmap, formula, 3, "shape")
            functionWasCB = True
        End If

        If formula Like "CB.YesNo(*" Then
            stringmap.addElement("type", "yesno")
            addStringParameter(stringmap, formula, 1, "probability")
            functionWasCB = True
        End If

        'other stuff
        If formula Like "CB.GetAssumPercentFN(*" Then
            stringmap.addElement("type", "getassumper")
            addStringParameter(stringmap, formula, 1, "dist")
            addStringParameter(stringmap, formula, 2, "percent")
            functionWasCB = True
        End If
        If formula Like "CB.GetCertaintyFN(*" Then
            stringmap.addElement("type", "getcertainty")
            addStringParameter(stringmap, formula, 1, "fore")
            addStringParameter(stringmap, formula, 2, "value")
            functionWasCB = True
        End If
        If formula Like "CB.GetForePercentFN(*" Then
            stringmap.addElement("type", "getforepercent")
            addStringParameter(stringmap, formula, 1, "fore")
            addStringParameter(stringmap, formula, 2, "percent")
            functionWasCB = True
        End If
        ' IterationsFN takes no arguments here; only its type is recorded.
        If formula Like "CB.IterationsFN(*" Then
            stringmap.addElement("type", "iterations")
            functionWasCB = True
        End If


        ' The index argument picks the statistic. A literal number is used as it stands; anything
        ' else is taken as a cell address on this cell's worksheet and that cell's value is read,
        ' so "B2" holding 10 gives key "10". A fractional value such as 10.5 becomes "10.5" and
        ' matches no case.
        If formula Like "CB.GetForeStatFN(*" Then
            stringmap.addElement("type", "getforestat")
            addStringParameter(stringmap, formula, 1, "range")
            addStringParameter(stringmap, formula, 2, "index")
            key = stringmap.findElement("index").ToString
            If Not IsNumeric(key) Then
                key = CStr(r.Worksheet.Range(key).Value)
            End If

            ' Only the codes listed here count as recognised. Any other code, for example "3",
            ' leaves functionWasCB False, so the cell is reported as not converted.
            Select Case key
                Case "1"
                    'meanstddev'
                    functionWasCB = True
                Case "2"
                    'mean' 
                    functionWasCB = True
                Case "5"
                    'median'
                    functionWasCB = True

                Case "6"
                    'mode' 
                    functionWasCB = True
                Case "7"
                    'min' 
                    functionWasCB = True
                Case "8"
                    'max'
                    functionWasCB = True
                Case "9"
                    'range' 
                    functionWasCB = True
                Case "10"
                    'stddev' 
                    functionWasCB = True
                Case "11"
                    'variance' 
                    functionWasCB = True
                Case "12"
                    'skewness' 
                    functionWasCB = True
                Case "50"
                    'percentile5' 
                    functionWasCB = True
                Case "51"
                    'percentile10' 
                    functionWasCB = True
                Case "52"
                    'percentile20' 
                    functionWasCB = True
                Case "53"
                    'percentile25' 
                    functionWasCB = True
                Case "54"
                    'percentile30' 
                    functionWasCB = True
                Case "55"
                    'percentile40' 
                    functionWasCB = True
                Case "56"
                    'percentile50' 
                    functionWasCB = True
                Case "57"
                    'percentile60' 
                    functionWasCB = True
                Case "58"
                    'percentile70' 
                    functionWasCB = True
                Case "59"
                    'percentile75' 
                    functionWasCB = True
                Case "60"
                    'percentile80' 
                    functionWasCB = True
                Case "61"
                    'percentile90' 
                    functionWasCB = True
                Case "62"
                    'percentile95' 
                    functionWasCB = True
                Case "63"
                    functionWasCB = True
                Case "64"
                    '100 percentiles' 
                    functionWasCB = True
            End Select
        End If
        ' notProcessed is overwritten on every call. An unrecognised call also empties formula, so
        ' it is always the last call handled for the cell. A single unknown call therefore leaves
        ' the whole cell marked as not converted.
        If Not (functionWasCB) Then
            nextPart = formula
            formula = ""
            stringmap.addElement("notProcessed", "true")
        Else
            stringmap.addElement("notProcessed", "false")
        End If

        If functionWasCB Then
            ' removeNextCBComponent then moves formula past this call, so the caller's loop
            ' continues with the text that follows it.
            nextPart = constructMRFunction(stringmap, r)
            removeNextCBComponent(formula)
        End If

    End Sub

    ''' <summary>
    ''' Turns the stored dist argument into an object-form call. When the text starts with "="
    ''' followed by prefixname and does not already contain "Object", "Object" is inserted before
    ''' the first "(" and the leading "=" is dropped. Any other text is returned unchanged, "="
    ''' included.
    ''' </summary>
    Public Function constructMRDistObj(ByRef stringmap As StringMap) As String
        Dim ndx As Integer = 1
        Dim formula As String

        formula = stringmap.findElement("dist").ToString
        Dim d As String = formula
        ' For "=" & prefixname & "Normal(0,1)" the result is prefixname & "NormalObject(0,1)". A
        ' matching text needs a "(": with none, InStr gives 0 and Mid is asked for a negative
        ' length.
        If formula Like "=" & prefixname & "*" And (Not formula Like "*Object*") Then
            ndx = InStr(d, "(")
            d = Mid(d, 1, ndx - 1) & "Object" & Mid(d, InStr(d, "("))

            formula = Mid(d, 2)
        Else
            formula = d
        End If

        constructMRDistObj = formula
    End Function
    ''' <summary>
    ''' Rebuilds one cell's formula from left to right, appending each non-CB stretch and each
    ''' converted CB call to text in order. stringmap collects the per-call entries and the
    ''' notProcessed outcome that convertCBFunctions reads afterwards.
    ''' </summary>
    Public Function convertCBCellF(ByRef r As Microsoft.Office.Interop.Excel.Range, ByRef stringmap As StringMap) As String
        Dim formula As String = ""
        Dim nextPart As String = ""
        Dim text As String

        ' The formula text starts with its "=", which goes through the loop like any other leading
        ' text.
        formula = r.Formula

        text = ""

        ' The loop ends only when formula is empty. convertCBPart either strips one call or
        ' empties the rest, so each pass that reaches it shortens formula.
        Do While formula <> ""
            eatNonCBPart(formula, nextPart)
            text += nextPart
            ' eatNonCBPart may consume everything, for example trailing text after the last call;
            ' convertCBPart is only called when something is left.
            If formula <> "" Then
                convertCBPart(formula, r, nextPart, stringmap)
                text += nextPart
            End If


        Loop

        convertCBCellF = text

    End Function

    ''' <summary>
    ''' Converts every matching cell in activeRange and adds one report item per matching cell,
    ''' whether or not it was converted. A cell's formula is written back only when all of its CB
    ''' calls were recognised.
    ''' </summary>
    Public Sub convertCBFunctions(activeRange As Microsoft.Office.Interop.Excel.Range)

        ' An exception outside the per-cell handlers, such as one from reading the worksheet name
        ' or adding the report item, ends the scan of this range silently, with no report items
        ' for the cells not yet reached.
        Try
            For Each r As Microsoft.Office.Interop.Excel.Range In activeRange
                ' The cell must be a formula with "CB." after the "=" and a "(" somewhere after
                ' that; other cells get no report entry.
                If CStr(r.Formula) Like "=*CB.*(*" Then
                    Dim text As String
                    ' A fresh StringMap per cell keeps one cell's types and arguments from leaking
                    ' into the next.
                    Dim stringmap As New StringMap
                    Dim cellReport As New ReportItem
                    stringmap.addElement("newFormula", "")
                    ' The original formula is stored without its leading "=".
                    stringmap.addElement("originalFormula", Mid(r.Formula.ToString, 2))
                    ' Preset to "true" so a cell where no CB call is ever reached is still
                    ' reported as not converted.
                    stringmap.addElement("notProcessed", "true")

                    ' A cell that fails to convert is reported as not converted and keeps its
                    ' formula; the scan goes on with the next cell.
                    Try
                        text = convertCBCellF(r, stringmap)
                    Catch ex As Exception
                        ' On failure the report shows the cell's unchanged formula, "=" included,
                        ' as the new formula.
                        text = r.Formula
                        stringmap.addElement("notProcessed", "true")
                    End Try

                    cellReport.oldformula = ""
                    cellReport.newformula = text
                    cellReport.worksheet = r.Worksheet.Name
                    cellReport.cell = r.AddressLocal()

                    cellReport.oldformula = stringmap.findElement("originalFormula").ToString

                    If stringmap.findElement("notProcessed").ToString = "true" Then
                        cellReport.converted = False
                    Else
                        cellReport.converted = True
                    End If


                    ' If writing the formula fails, converted stays True but the comment records
                    ' the error and convcount is not incremented.
                    If cellReport.converted Then
                        Try
                            r.Formula = text
                            convcount = convcount + 1

                        Catch ex As Exception
                            cellReport.comment = Launcher.GetLocalization("Unknown error converting this formula")
                        End Try
                    Else
                        cellReport.comment = Launcher.GetLocalization("Could not convert formula")
                    End If
                    reportModel.addItem(cellReport)

                End If
            Next r
        Catch ex As Exception

        End Try
        Return
    End Sub

    ''' <summary>
    ''' Runs the conversion over the used range of each worksheet in the input workbook, in the
    ''' workbook's sheet order.
    ''' </summary>
    Public Sub convertAllCBFunctions()

        Dim inputwkb = excelData.getInputWorkbook
        For Each worksheet As Microsoft.Office.Interop.Excel.Worksheet In inputwkb.Worksheets
            ' The current worksheet is set before its cells are converted, so excelData refers to
            ' the sheet being scanned.
            excelData.setCurrentWorksheet(worksheet)

            ' UsedRange limits the scan to the block of cells Excel counts as in use, not the
            ' whole sheet.
            Dim activeRange As Microsoft.Office.Interop.Excel.Range = worksheet.UsedRange()
            convertCBFunctions(activeRange)

        Next worksheet

    End Sub

End Class
