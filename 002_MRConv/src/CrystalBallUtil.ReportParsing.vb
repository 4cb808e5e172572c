' Converts a Crystal Ball report on the conversion report worksheet into output blocks, building a
' correlation matrix and copula before anything else. parsereport strips "(cont'd)" rows and then
' walks the report twice. Throughout, it keeps the row counter, workbook, worksheet and category
' as strings in one StringMap that the detect and parse helpers read and advance. The first pass
' only gathers correlation triples, which createcorrelationdata writes to the correlation sheet;
' the key order it returns goes to every distribution built in the second pass. Helpers address
' cells by offsets from A1, so an offset of r rows means worksheet row r + 1.
Option Strict Off
Option Explicit On

Imports System
Imports MRConv.Launcher


Partial Public Class CrystalBallUtil

    'DIMENSION WORKBOOK
    '-----------------------------------------------------------------------------

    '-----------------------------------------------------------------------------
    'Parameter for the Evaluation functions
    '-----------------------------------------------------------------------------




    Public Sub removeCBContent(ByVal wbName As String, ByVal sheetName As String, ByVal location As String, ByRef formula As String)
        ' The workbook is activated and the target cell selected before the two add-in macros are
        ' run through Application.Run. The formula is written back only after both calls, so the
        ' cell ends holding the given formula.
        xlApp.Workbooks(wbName).Activate()
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet
        ws = CType(xlApp.Sheets(sheetName), Microsoft.Office.Interop.Excel.Worksheet)
        ws.Range(location).Select()
        xlApp.Run("'CBDevKit.xla'!cb.ResetND")
        xlApp.Run("'CBDevKit.xla'!cb.clearDataND")
        ws.Range(location).Formula = formula
    End Sub

    ''' <summary>
    ''' Returns False, leaving the report unparsed, when no title cell is found in row 1; otherwise
    ''' it runs both passes and returns True.
    ''' </summary>
    Public Function parsereport() As Boolean
        Dim correlationMap As ThirdStringMap

        ' Filled by createcorrelationdata in the first pass and handed to each distribution in the
        ' second; it stays empty when no correlation is found.
        Dim correlationPositions As New StringMap
        Dim map As StringMap
        Dim assumptionMap As StringMap
        Dim decvarMap As StringMap
        Dim distributionMap As StringMap
        Dim boundsMap As StringMap

        map = New StringMap
        correlationMap = New ThirdStringMap
        map.addElement("titlecolumn", detectTitleColumn.ToString)
        If (Convert.ToInt32(map.findElement("titlecolumn")) = -1) Then
            MsgBox(GetLocalization("Unable to create Crystal Ball report"))
            Return False
        End If


        'REMOVE Continued sections
        removeContSections()

        ' Read after the "(cont'd)" rows are deleted, so the loop bound matches the shortened
        ' report.
        map.addElement("lastusedrow", detectLastRow.ToString)

        'CREATE Output worksheet
        createCorrelationSheet()

        'DETECT Correlation Message
        '--------------------------------------------------------------------------------------------------------------------
        map.addElement("reportrow", "1")
        ' The loop stops one short of the last used row, so that row is never taken as a block
        ' header. Only assumption rows do work in this pass, and parseCorrelation moves reportrow
        ' past the block's correlation lines before the increment below.
        Do While CInt(map.findElement("reportrow")) < CInt(map.findElement("lastusedrow"))
            ' If no workbook and sheet can be read from this row, the names from an earlier row
            ' stay in map.
            detectWorkbook(map)
            detectCategory(map)
            Select Case map.findElement("category").ToString
                Case "assumption"
                    assumptionMap = New StringMap
                    detectAssumptionName(map, assumptionMap)
                    detectCellName(map, assumptionMap)
                    parseCorrelation(map, assumptionMap, correlationMap)
            End Select
            ' Str puts a leading space before a positive number; CInt and Convert.ToInt32 accept
            ' it, so the counter round-trips through the map as text.
            map.addElement("reportrow", Str(Convert.ToInt32(map.findElement("reportrow")) + 1))
        Loop

        'CREATE Copula function and Correlation Matrix
        If correlationMap.getSize > 0 Then
            ' Must finish before the second pass, since createMRdistribution reads
            ' correlationPositions.
            createcorrelationdata(correlationMap, correlationPositions)
        End If

        'PARSE REPORT
        '--------------------------------------------------------------------------------------------------------------------
        map.setsize(0)
        assumptionMap = New StringMap

        ' map has just been cleared, dropping the old category, names and counter, so these values
        ' are read again from the final report.
        map.addElement("titlecolumn", detectTitleColumn.ToString)
        map.addElement("lastusedrow", detectLastRow.ToString)
        map.addElement("reportrow", "1")

        Do While CInt(map.findElement("reportrow")) < CInt(map.findElement("lastusedrow"))
            detectWorkbook(map)
            detectCategory(map)
            ' The shared arguments field is reset for each row before any helper runs.
            arguments = ""
            If Not (IsNothing(map.findElement("category"))) Then
                Select Case map.findElement("category").ToString
                    ' Each block type is converted only when its settings getter returns True;
                    ' otherwise the row is passed over. The continuation categories ending in _c
                    ' are matched but do nothing.
                    Case "forecast"
                        'FILL OUT FORECAST MAP
                        If convertionSettings.getSkipForecasts = True Then
                            decvarMap = New StringMap
                            detectForecastName(map, decvarMap)
                            detectCellName(map, decvarMap)
                            ' The forecast's current formula is read from its own workbook and
                            ' sheet, not from the report.
                            decvarMap.addElement("formula", getRawCellFormula(map.findElement("wbname").ToString, map.findElement("wsname").ToString, decvarMap.findElement("cell").ToString))
                            createMROutput(map, decvarMap)
                        End If

                    Case "forecast_c"

                    Case "assumption"
                        'FILL OUT process ASSUMPTION MAP
                        If convertionSettings.getSkipAssumptions = True Then
                            assumptionMap = New StringMap
                            boundsMap = New StringMap
                            distributionMap = New StringMap
                            Dim distType As String
                            ' The type is read before name and cell because
                            ' parseAssumptionArguments needs it. parseCorrelation runs again here
                            ' and advances reportrow past the correlation lines as in the first
                            ' pass; the matrix written earlier is not rebuilt.
                            detectAssumptionType(map, assumptionMap)
                            distType = assumptionMap.findElement("type").ToString
                            detectAssumptionName(map, assumptionMap)
                            detectCellName(map, assumptionMap)
                            parseAssumptionArguments(map, distType, boundsMap, distributionMap, assumptionMap.findElement("cell").ToString)
                            parseCorrelation(map, assumptionMap, correlationMap)
                            createMRdistribution(map, assumptionMap, boundsMap, distributionMap, correlationPositions)
                        End If
                    Case "assumption_c"
                    Case "decvar"
                        'FILL OUT process DECVAR MAP
                        If convertionSettings.getSkipDecVariables = True Then
                            decvarMap = New StringMap
                            boundsMap = New StringMap
                            ' Bounds are read before the step size because detectDecvarStepsize
                            ' also takes boundsMap; the cell is resolved last, just before the
                            ' variable is written.
                            detectDecvarName(map, decvarMap)
                            detectDecvarBounds(map, decvarMap, boundsMap)
                            detectDecvarType(map, decvarMap)
                            detectDecvarStepsize(map, decvarMap, boundsMap)
                            detectCellName(map, decvarMap)
                            createMRdecvar(map, decvarMap, boundsMap)
                        End If
                    Case "decvar_c"

                End Select
            End If
            map.addElement("reportrow", Str(Convert.ToInt32(map.findElement("reportrow")) + 1))
        Loop

        ' Runs once, after every row of the report has been handled.
        EmitOptimizerSheet()
        Return True
    End Function

    ''' <summary>
    ''' Collects one triple per correlated cell: the assumption's cell key, the other cell, and the
    ''' coefficient. A "Correlated with:" label in column B turns collection on. Each following row
    ''' with text in column C yields one entry, and the first row with column C empty turns
    ''' collection off again.
    ''' </summary>
    Public Sub parseCorrelation(ByVal map As StringMap, ByVal assumptionMap As StringMap, ByVal correlationMap As ThirdStringMap)
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim range As Microsoft.Office.Interop.Excel.Range
        Dim correlatedCell As String
        Dim coefficient As String

        Dim iswithincorrelationmessage As Boolean

        sheet = excelData.getConversionReportSheet
        sheet.Activate()
        range = sheet.Range("A1")
        range.Select()

        iswithincorrelationmessage = False

        ' The loop runs while column A of the row after reportrow is empty, so the block ends at
        ' the next titled section or at the report's last used row. It advances reportrow in the
        ' caller's map, and the caller's loop carries on from where this one stops.
        Do While CInt(map.findElement("reportrow")) < detectLastRow() AndAlso (range.Offset(map.findElement("reportrow"), 0).Text.ToString = "")
            If (range.Offset(map.findElement("reportrow"), 1).Text.ToString = GetLocalization("Correlated with") & ":") Then
                iswithincorrelationmessage = True
            End If

            If (iswithincorrelationmessage = True) Then
                If (range.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 2).Text.ToString <> "") Then
                    ' Column C of the next row holds the correlated cell, and only its last word
                    ' is kept, so "Price C5" gives C5.
                    correlatedCell = removeBrackets(extractLastWord(range.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 2).Text.ToString))

                    ' Unqualified references get the current worksheet name, and qualified ones their
                    ' sheet in quotes, so keys have the same "='sheet'!cell" form as the row key built
                    ' below and line up in the matrix.
                    If InStr(correlatedCell, "!") = 0 Then
                        correlatedCell = "='" & map.findElement("wsname").ToString & "'!" & correlatedCell
                    Else
                        ' Model!C5 becomes ='Model'!C5, and 'Model'!C5 gives the same, because
                        ' quotes are trimmed from the sheet part before new ones are added.
                        correlatedCell = "='" & Left(correlatedCell, InStrRev(correlatedCell, "!") - 1).Trim("'"c) & "'" & Mid(correlatedCell, InStrRev(correlatedCell, "!"))
                    End If

                    coefficient = range.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 8).Formula.ToString

                    If (coefficient <> "") Then
                        coefficient = removeBrackets(coefficient)
                        If InStr(coefficient, "!") = 0 Then
                            chopSymbol(coefficient, "=")
                            coefficient = "='" & map.findElement("wsname").ToString & "'!" & coefficient
                        End If
                    Else
                        coefficient = range.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 7).Formula.ToString
                    End If

                    ' Keyed on the assumption's own cell in the current sheet, so an assumption
                    ' correlated with several cells gives several entries under one first key.
                    correlationMap.addElement("='" & map.findElement("wsname").ToString & "'!" & assumptionMap.findElement("cell").ToString, correlatedCell, coefficient)
                Else
                    iswithincorrelationmessage = False
                End If
            End If

            map.addElement("reportrow", Str(Convert.ToInt32(map.findElement("reportrow")) + 1))
        Loop





    End Sub

    ''' <summary>
    ''' Returns the text before the first space, or the whole string when it has none; "Normal
    ''' distribution" gives "Normal".
    ''' </summary>
    Public Function extractFirstWord(ByVal str As String) As String
        Dim index As Integer

        index = InStr(str, " ")

        If index = 0 Then
            Return str
        Else
            Return Mid(str, 1, index - 1)
        End If
    End Function

    ''' <summary>
    ''' Cuts off everything up to and including each space in turn until none is left. Tracing "a b
    ''' c": "b c", then "c", then no space, so Mid from 1 keeps "c". A string without spaces comes
    ''' back unchanged, and one ending in a space gives an empty string.
    ''' </summary>
    Public Function extractLastWord(ByVal str As String) As String
        Dim index As Integer
        Dim str2 As String

        index = InStr(str, " ")
        str2 = str

        While index <> 0
            index = InStr(str2, " ")
            str2 = Mid(str2, index + 1)
        End While

        Return str2
    End Function

    ''' <summary>
    ''' Removes every leading copy of a one-character symbol, so "==x" becomes "x". Only the first
    ''' character is compared, so a longer symbol never matches and leaves formula as it is.
    ''' </summary>
    Public Sub chopSymbol(ByRef formula As String, ByVal symbol As String)
        While Mid(formula, 1, 1) = symbol
            formula = Mid(formula, 2)
        End While
    End Sub

    ''' <summary>
    ''' Writes the matrix, a validated copy and a copula row on the correlation sheet. With n
    ''' distinct first keys, the keys head row 1 from B1 and column A from A2, and the matrix fills
    ''' n by n cells from B2. The copula formula sits in row n+3 and the validated matrix in rows
    ''' n+5 to 2n+4.
    ''' </summary>
    Public Sub createcorrelationdata(ByVal correlationMap As ThirdStringMap, ByRef correlationPositions As StringMap)
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim range As Microsoft.Office.Interop.Excel.Range
        Dim range2 As Microsoft.Office.Interop.Excel.Range
        Dim range3 As Microsoft.Office.Interop.Excel.Range
        Dim size As Integer
        Dim i As Integer
        Dim j As Integer
        Dim col As Integer
        Dim row As Integer
        Dim matrixKeys As StringMap


        col = 0
        row = 0
        matrixKeys = New StringMap

        sheet = excelData.getCorrelationSheet

        sheet.Activate()
        size = correlationMap.getSize
        ' Only first keys get a row and column, in the order they were first recorded; a
        ' correlated cell that never appears as a first key has no place in the matrix.
        For i = 1 To size
            If matrixKeys.contains(correlationMap.getFirstKey(i)) = False Then
                sheet.Range("B1").Offset(0, col).Value = correlationMap.getFirstKey(i)
                sheet.Range("A2").Offset(col, 0).Value = correlationMap.getFirstKey(i)

                matrixKeys.addElement(correlationMap.getFirstKey(i), "")
                col = col + 1
            End If
        Next

        Dim keyCount As Integer = matrixKeys.getSize()

        col = 1
        While col <= keyCount
            row = 1
            While row <= keyCount
                ' Offset(col, row) from A1 is row col+1, column row+1, so cell (i, j) holds the
                ' value stored for the pair (key i, key j) in that order. The mirror cell is
                ' filled only if the reversed pair was also recorded, and pairs with no entry get
                ' 0.
                If Not IsNothing(correlationMap.findElement(matrixKeys.getKey(col), matrixKeys.getKey(row))) Then
                    sheet.Range("A1").Offset(col, row).Value = correlationMap.findElement(matrixKeys.getKey(col), matrixKeys.getKey(row))
                Else
                    sheet.Range("A1").Offset(col, row).Value = 0
                End If
                row = row + 1
            End While
            col = col + 1
        End While

        col = 1
        While col <= keyCount
            row = 1
            While row <= keyCount
                ' Set after the fill, so the diagonal is 1 even when a key was recorded as
                ' correlated with itself.
                If (col = row) Then
                    sheet.Range("A1").Offset(col, row).Value = 1
                End If
                row = row + 1
            End While
            col = col + 1
        End While


        size = matrixKeys.getSize
        ' For n = 3 this is B8:D10, leaving rows 5 and 7 empty. validcorrmat, with prefixname in
        ' front of the function name, is entered as one array formula over the absolute address of
        ' the raw matrix, here B2:D4.
        range2 = sheet.Range(sheet.Range("A1").Offset(matrixKeys.getSize + 4, 1), sheet.Range("A1").Offset(2 * matrixKeys.getSize + 3, matrixKeys.getSize))
        range2.Select()
        range2.FormulaArray = "=" & prefixname & "validcorrmat(" & sheet.Range(sheet.Range("B2"), sheet.Range("B2").Offset(size - 1, size - 1)).Address(ReferenceStyle:=Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1) & ")"

        ' Same block as range2; its address is what the copula formula reads, so the copula uses
        ' the validated matrix rather than the raw one.
        range = sheet.Range(sheet.Range("A1").Offset(matrixKeys.getSize + 4, 1), sheet.Range("A1").Offset(2 * matrixKeys.getSize + 3, matrixKeys.getSize))

        ' One row, n cells wide, starting in column A: for n = 3 this is A6:C6.
        range3 = sheet.Range(sheet.Range("A1").Offset(size + 2, 0), sheet.Range("A1").Offset((size + 2), matrixKeys.getSize - 1))
        range3.Select()
        range3.FormulaArray = "=" & prefixname & "CopulaMultiNormal(" & range.Address(ReferenceStyle:=Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1) & ")"

        ' The caller's positions map now holds the keys in the same order as the matrix columns.
        correlationPositions = matrixKeys
    End Sub

    ''' <summary>
    ''' Deletes each row whose column A ends with "(cont'd)", and then the row that moves up into
    ''' its place if that row is entirely blank. Offsets start at 1, so the scan begins at worksheet
    ''' row 2. detectLastRow is called on every iteration, so the bound shrinks as rows are deleted.
    ''' Excel alerts are switched off around the deletions and back on after them.
    ''' </summary>
    Public Sub removeContSections()
        Dim i As Integer
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim range As Microsoft.Office.Interop.Excel.Range

        Dim removerow As Boolean = True
        i = 1

        sheet = excelData.getConversionReportSheet
        sheet.Activate()

        While i <= detectLastRow()
            If endsWith(CStr((sheet.Range("A1").Offset(i, 0)).Text.ToString), "(cont'd)") Then
                xlApp.DisplayAlerts = False
                sheet.Range("A1").Offset(i, 0).EntireRow.Delete()

                removerow = True
                For Each range In sheet.Range("A1").Offset(i, 0).EntireRow
                    If (range.Text.ToString <> "") Then
                        removerow = False
                    End If
                Next range

                If removerow Then
                    sheet.Range("A1").Offset(i, 0).EntireRow.Delete()
                End If
                xlApp.DisplayAlerts = True
            End If
            i = i + 1
        End While

    End Sub

    ''' <summary>
    ''' Uses the row count of the report sheet's UsedRange as the last row; this equals the last
    ''' used row number when the used range starts in row 1.
    ''' </summary>
    Public Function detectLastRow() As Integer
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim lastrow As Integer

        sheet = excelData.getConversionReportSheet
        sheet.Activate()

        lastrow = sheet.UsedRange.Rows.Count()

        Return lastrow
    End Function

    ''' <summary>
    ''' Scans row 1 from A to the right and returns the zero-based offset of the first non-empty
    ''' cell: A1 filled gives 0, and C1 as the first filled cell gives 2. Only columns A to AC are
    ''' tested; when all are empty, counter reaches 30 and -1 is returned.
    ''' </summary>
    Public Function detectTitleColumn() As Integer
        Dim counter As Integer
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim range As Microsoft.Office.Interop.Excel.Range

        counter = 1
        sheet = excelData.getConversionReportSheet
        sheet.Activate()
        range = sheet.Range("A1")
        range.Select()

        While (range.Text.ToString = "" And counter < 30)
            counter = counter + 1
            range = range.Offset(0, 1)
        End While

        If counter < 30 Then
            Return counter - 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' map changes only when both names are found; parsereport ignores the returned Boolean.
    ''' </summary>
    Public Function detectWorkbook(ByVal map As StringMap) As Boolean
        Dim wbName As String
        Dim wsName As String

        wbName = extractWorkbookName(getRawReportContent(map, 1))
        wsName = extractWorksheetName(getRawReportContent(map, 1))

        If (wbName <> "" And wsName <> "") Then
            map.addElement("wbname", wbName)
            map.addElement("wsname", wsName)

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Matches the row's raw content by prefix and marks a continuation block with a _c suffix. A
    ''' row matching no prefix gets an empty category, so an earlier row's category never carries
    ''' over in the shared map.
    ''' </summary>
    Public Sub detectCategory(ByVal map As StringMap)
        Dim tempstring As String
        Dim identified As Boolean = False

        tempstring = getRawReportContent(map, 1)
        If (startsWith(tempstring, "Forecast:")) Then
            If isContinuation(map) Then
                map.addElement("category", "forecast_c")
            Else
                map.addElement("category", "forecast")
            End If
            identified = True
        End If

        If (startsWith(tempstring, "Assumption:")) Then
            If isContinuation(map) Then
                map.addElement("category", "assumption_c")
            Else
                map.addElement("category", "assumption")
            End If
            identified = True
        End If

        If (startsWith(tempstring, "Decision Variable:")) Then
            If isContinuation(map) Then
                map.addElement("category", "decvar_c")
            Else
                map.addElement("category", "decvar")
            End If

            identified = True
        End If

        If Not identified Then
            map.addElement("category", "")
        End If

    End Sub

    ''' <summary>
    ''' Reads column A of row reportrow itself (offset reportrow - 1) and drops the 12-character
    ''' "Assumption: " prefix, so "Assumption: Demand" gives "Demand".
    ''' </summary>
    Public Sub detectAssumptionName(ByVal map As StringMap, ByVal assumptionMap As StringMap)
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim range As Microsoft.Office.Interop.Excel.Range
        Dim index As Integer
        Dim firstrow As String
        Dim name As String

        sheet = excelData.getConversionReportSheet
        sheet.Activate()
        range = sheet.Range("A1")
        range.Select()
        index = (Convert.ToInt32(map.findElement("reportrow")))
        firstrow = (range.Offset(index - 1, 0).Text.ToString)
        name = Mid(firstrow, Len("Assumption: ") + 1)

        assumptionMap.addElement("name", name)
    End Sub

    ''' <summary>
    ''' Takes the first word in column B two rows below reportrow, or four rows below when that cell
    ''' is empty; "Normal distribution" gives the type "Normal".
    ''' </summary>
    Public Sub detectAssumptionType(ByVal map As StringMap, ByVal assumptionMap As StringMap)
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim range As Microsoft.Office.Interop.Excel.Range
        Dim tempstring As String

        sheet = excelData.getConversionReportSheet
        sheet.Activate()
        range = sheet.Range("A1")
        range.Select()

        tempstring = range.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 1).Text.ToString
        If tempstring = "" Then
            tempstring = range.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 1).Text.ToString
        End If

        assumptionMap.addElement("type", extractFirstWord(tempstring))

    End Sub


#Region "Shared"

#End Region

End Class
