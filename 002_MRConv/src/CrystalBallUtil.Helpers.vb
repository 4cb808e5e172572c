Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic

Imports Microsoft.Office.Interop
Imports System.Text

Partial Public Class CrystalBallUtil


    ''' <summary>
    ''' Reads the argument rows of one assumption from the conversion report. Each address is
    ''' recorded with its value in argumentMap or its custom reference in referenceMap, and
    ''' arguments is rebuilt.
    ''' </summary>
    Public Sub parseAssumptionArguments(ByVal map As StringMap, ByVal distType As String, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal ConvCell As Object)
        Dim address As String
        Dim sref As String
        Dim argValue As String
        Dim cformat As Object
        Dim argrowoffset As Integer

        Dim wsname As String = map.findElement("wsname").ToString()

        Dim raw As Excel.Worksheet
        Dim rng As Excel.Range

        raw = excelData.getConversionReportSheet()
        raw.Activate()
        rng = raw.Range("A1")
        rng.Select()

        sref = ""
        'reset the arguments string for a fresh start
        arguments = ""

        'Argument Rows go on till you meet a blank address entry
        'Each Argument Row contains the following: Address, Feature Name, Reference Name, Currency, Value, Value in Reporting currency
        address = rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + 2, 2).Text.ToString()
        ' Offsets count from A1, so for reportrow 10 the first argument row is sheet row 13, with
        ' the address in C13, the value in E13 and a custom reference in G13.
        argrowoffset = 2
        'For cases where activesheet.cell(cellname) and activesheet.cell(cellname+1) have been used for modelriskitem and modelriskstring 
        If address = "" And rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + 3, 1).Text.ToString().IndexOf(distType) >= 0 Then
            ' When the distribution type sits in column B of the row after the first argument row,
            ' the arguments start two rows later (address C15 for reportrow 10). argrowoffset
            ' keeps that shift for every following row.
            address = rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + 4, 2).Text.ToString()
            argrowoffset = 4
        End If

        If address <> "" Then
            'check for custom ref values in conv rep
            If rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 6).Text.ToString() <> "" Then

                'use customized references
                sref = removeBrackets(rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 6).Text.ToString())
                chopSymbol(sref, "=")

                'DLL only catches reference names
                'ALSO need to add output to list of original cell for every line that refers to it
                If Not IsNothing(ConvCell) Then
                    ' A custom reference counts only when it names the converted cell itself,
                    ' either bare or as "wsname!cell". Any other custom reference is ignored and
                    ' the value column is read instead.
                    If ConvCell.ToString = sref Or wsname & "!" & ConvCell.ToString = sref Then
                        referenceMap.addElement(address, sref)
                        ' This first-row reference goes into referenceMap and arguments, and its
                        ' value cell is not read.
                        arguments = arguments & argSeparator & sref
                        GoTo AddRefExit
                    End If
                End If
            End If
            'If still have not adressed a ref cell then add the argument and the value
            sref = ""
            ' The value cell is switched to the General format only while its Text is read, so the
            ' string holds the raw number rather than a display format such as a currency pattern.
            ' The old format is restored right after, leaving the report sheet as it was.
            cformat = rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 4).NumberFormat
            rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 4).NumberFormat = xlApp.International(Excel.XlApplicationInternational.xlGeneralFormatName)
            argValue = rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 4).Text.ToString()
            rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 4).NumberFormat = cformat

            'Remove currency symbol if present and when ensuring that it isnt a continuous number
            If Not IsNumeric(argValue) And IsNumeric(Mid(argValue, 2)) = True Then
                argValue = Mid(argValue, 2)
            End If
            If startsWith(argValue, "$") Then
                argValue = Mid(argValue, 2)
            End If
            'remove string qualifiers so that it doesnt end up in the formula
            argValue = Replace(argValue, argSeparator, "")
            argumentMap.addElement(address, argValue)
AddArgExit:
            arguments = arguments & argSeparator & argValue

        End If


        'Now following these rows until an empty row to discover all the other arguments
AddRefExit:
        ' reportrow in the shared map advances once per consumed row. It is written back with Str,
        ' whose leading space for positive numbers Convert.ToInt32 accepts. When the loop ends,
        ' reportrow plus argrowoffset points at the first blank address row.
        map.addElement("reportrow", Str(System.Convert.ToInt32(map.findElement("reportrow")) + 1))
        address = rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 2).Text.ToString()
        While (address <> "")

            'Check for all addresses,check values and bunch entries that are function calls

            'check for custom ref values in conv rep
            If rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 6).Text.ToString() <> "" Then
                'use customized references
                sref = removeBrackets(rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 6).Text.ToString())

                chopSymbol(sref, "=")

                'DLL only catches reference names
                'ALSO need to add output to list of original cell for every line that refers to it
                If IsNothing(ConvCell) = False Then
                    If ConvCell.ToString = sref Or wsname & "!" & ConvCell.ToString = sref Then
                        ' Jumps past the value read with sref still set, so the row is recorded
                        ' below as a reference.
                        GoTo AddArgExit2
                    End If
                End If
            End If

            'if no custom ref values then look in conv rep for normal value
            sref = ""
            cformat = rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 4).NumberFormat
            rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 4).NumberFormat = xlApp.International(Excel.XlApplicationInternational.xlGeneralFormatName)
            argValue = rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 4).Text.ToString()
            rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 4).NumberFormat = cformat

            'Remove currency symbol if present and when ensuring that it isnt a continuous number
            If Not IsNumeric(argValue) And IsNumeric(Mid(argValue, 2)) = True Then
                argValue = Mid(argValue, 2)
            End If
            If startsWith(argValue, "$") Then
                argValue = Mid(argValue, 2)
            End If
            'remove string qualifiers so that it doesnt end up in the formula
            argValue = Replace(argValue, argSeparator, "")
AddArgExit2:
            If address <> "" Then
                If sref = "" Then
                    argumentMap.addElement(address, argValue)
                    arguments = arguments & argSeparator & argValue
                Else
                    referenceMap.addElement(address, sref)
                    arguments = arguments & argSeparator & sref
                End If
            End If
            map.addElement("reportrow", Str(System.Convert.ToInt32(map.findElement("reportrow")) + 1))
            address = rng.Offset(System.Convert.ToInt32(map.findElement("reportrow")) + argrowoffset, 2).Text.ToString()
        End While

        ' Every append puts argSeparator in front, so the first character is dropped when arguments starts
        ' with it.
        If InStr(arguments, argSeparator) = 1 Then
            arguments = Mid(arguments, 2)
        End If
    End Sub

    Public Function removeBrackets(ByVal str As String) As String
        ' Strips one enclosing pair only when both ends are brackets, so "(A1)" becomes "A1".
        If Mid(str, 1, 1) = "(" And Mid(str, Len(str), 1) = ")" Then
            removeBrackets = Mid(str, 2, Len(str) - 2)
        Else
            removeBrackets = str
        End If
    End Function

    Public Function isContinuation(ByVal map As StringMap) As Boolean
        ' True when column A of the current report row ends with "(cont'd)".
        If endsWith(getRawReportContent(map, 1), "(cont'd)") Then
            isContinuation = True
        Else
            isContinuation = False
        End If
    End Function


    ''' <summary>
    ''' Logs a failed cell with the same text as both old and new formula.
    ''' </summary>
    Public Sub ConvertUnable(ByVal wbName As String, ByVal wsName As String, ByVal cellName As String, ByVal oldfrm As String)
        xlApp.Workbooks(wbName).Activate()

        Dim sheet As Excel.Worksheet = xlApp.Sheets.Item(wsName)

        Dim ritem As ReportItem = New ReportItem

        ' arguments is left over from the last parseAssumptionArguments call, so this must follow
        ' the parse of the same cell. The cell itself is never written here.
        If arguments <> "" Then
            ritem.oldformula = oldfrm & "(" & arguments & ")"
        Else
            ritem.oldformula = oldfrm
        End If
        If arguments <> "" Then
            ritem.newformula = oldfrm & "(" & arguments & ")"
        Else
            ritem.newformula = oldfrm
        End If

        ritem.worksheet = sheet.Name
        ritem.cell = sheet.Range(cellName).AddressLocal()
        ritem.converted = False
        ritem.comment = Launcher.GetLocalization.Invoke("Unable to convert")

        reportModel.addItem(ritem)
    End Sub

    Public Sub setRawCellContent(ByVal wbName As String, ByVal wsName As String, ByVal cellName As String, ByVal formula As String, ByVal oldfrm As String)
        xlApp.Workbooks(wbName).Activate()

        Dim sheet As Excel.Worksheet = xlApp.Sheets(wsName)
        sheet.Select()

        Dim ritem As ReportItem = New ReportItem

        If arguments <> "" Then
            ritem.oldformula = oldfrm & "(" & arguments & ")"
        Else
            ritem.oldformula = oldfrm
        End If
        ritem.newformula = formula

        ritem.worksheet = sheet.Name
        ritem.cell = sheet.Range(cellName).AddressLocal()
        ' If the write below throws, the item is marked not converted and convcount is not raised.
        ritem.converted = True

        Try
            sheet.Range(cellName).Formula = formula
            convcount += 1
        Catch ex As Exception
            ritem.converted = False
            ritem.comment = Launcher.GetLocalization.Invoke("Unknown error converting this formula")
        End Try

        reportModel.addItem(ritem)
    End Sub

    Public Function getRawCellContent(ByVal wbName As String, ByVal wsName As String, ByVal cellName As String) As String
        xlApp.Workbooks(wbName).Activate()

        Dim sheet As Excel.Worksheet = xlApp.Sheets(wsName)
        sheet.Select()

        Return sheet.Range(cellName).Formula.ToString
    End Function

    Public Function getRawCellFormula(ByVal wbName As String, ByVal wsName As String, ByVal cellName As String) As String
        xlApp.Workbooks(wbName).Activate()

        Dim sheet As Excel.Worksheet = xlApp.Sheets(wsName)
        sheet.Select()

        Dim str As String = sheet.Range(cellName).Formula.ToString
        If startsWith(str, "=") Then
            Return Mid(str, 2)
        Else
            Return str
        End If
    End Function

    Public Function getRawReportContent(ByVal map As StringMap, ByVal column As Integer) As String
        Dim rrow As Integer = System.Convert.ToInt32(map.findElement("reportrow"))
        Dim rng As Excel.Range = excelData.getConversionReportSheet.Range("A1")
        ' reportrow and column are 1-based, so reportrow 5 with column 1 reads A5.
        Return rng.Offset(rrow - 1, column - 1).Text.ToString()
    End Function

    Public Function startsWith(ByVal str As String, ByVal prefix As String) As Boolean
        If Len(prefix) > Len(str) Then
            Return False
        End If
        If Mid(str, 1, Len(prefix)) = prefix Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function endsWith(ByVal str As String, ByVal suffix As String) As Boolean
        ' Without this guard the Mid start below could fall under 1, and Mid would throw.
        If Len(suffix) > Len(str) Then
            Return False
        End If
        If Mid(str, Len(str) - Len(suffix) + 1) = suffix Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub closeWorkbook(ByVal wb As Excel.Workbook)
        wb.Close(False)
    End Sub

    ''' <summary>
    ''' "[Model.xlsx]Inputs" gives "Model.xlsx"; a missing or reversed bracket pair gives "".
    ''' </summary>
    Public Function extractWorkbookName(ByVal raw As String) As String
        Dim start As Integer = InStr(raw, "[")
        Dim [end] As Integer = InStr(raw, "]")
        If start Then
            If [end] Then
                If [end] > start Then
                    Return Mid(raw, start + 1, [end] - start - 1)
                End If
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns everything after the first "]", so "[Model.xlsx]Inputs" gives "Inputs".
    ''' </summary>
    Public Function extractWorksheetName(ByVal raw As String) As String
        Dim [end] As Integer = InStr(raw, "]")
        If [end] Then
            Return Mid(raw, [end] + 1)
        End If
        Return ""
    End Function

    Public Function WorksheetExists(ByVal wb As Excel.Workbook, ByVal worksheetName As String) As Boolean
        ' If the sheet is missing, Item fails and sheet stays Nothing. The Name read then fails
        ' too, and the result keeps its default False.
        On Error Resume Next
        Dim sheet As Excel.Worksheet

        sheet = wb.Sheets.Item(worksheetName)

        WorksheetExists = (sheet.Name <> "")
        On Error GoTo 0
    End Function

    Public Sub initFormula(ByRef formula As String, ByVal ty As String)
        'add a "raw" formula
        formula = ty & "("
    End Sub

    ''' <summary>
    ''' Each argument ends with argSeparator; cleanupFormula later trims the trailing one and adds ")". When
    ''' the name is missing, the formula is left unchanged and the semaphor gets False.
    ''' </summary>
    Public Sub addArgument(ByRef formula As String, ByVal name As Object, ByVal argName As String, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal semaphor As Semaphor)
        If Not argumentExists(argumentMap, referenceMap, argName) Then
            semaphor.trigger(False)
            Exit Sub
        End If
        semaphor.trigger(True)

        Dim item As Object

        ' A reference takes precedence over a plain value under the same name.
        If Not IsNothing(referenceMap.findElement(argName)) Then
            item = referenceMap.findElement(argName)
        Else
            item = argumentMap.findElement(argName)
        End If

        If IsNothing(name) Then
            formula &= item.ToString & argSeparator
        Else
            formula &= name.ToString & "(" + item.ToString + ")" & argSeparator
        End If
    End Sub

    ''' <summary>
    ''' Appends with no trailing argSeparator, so several parts joined by AddOperand form one argument.
    ''' </summary>
    Public Sub addPartArgument(ByRef formula As String, ByVal name As Object, ByVal argName As String, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal semaphor As Semaphor)
        If Not argumentExists(argumentMap, referenceMap, argName) Then
            semaphor.trigger(False)
            Exit Sub
        End If
        semaphor.trigger(True)

        Dim item As Object

        If Not IsNothing(referenceMap.findElement(argName)) Then
            item = referenceMap.findElement(argName)
        Else
            item = argumentMap.findElement(argName)
        End If

        If IsNothing(name) Then
            formula &= item.ToString
        Else
            formula &= name.ToString & "(" + item.ToString + ")"
        End If
    End Sub

    Public Sub AddOperand(ByRef formula As String, ByVal Operand As String)
        'adds an operand in the form of a "+"
        formula &= Operand
    End Sub

    Public Sub addTransformedArgument(ByRef formula As String, ByVal name As Object, ByVal argName As String, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal transformation As String, ByVal semaphor As Semaphor)
        If Not argumentExists(argumentMap, referenceMap, argName) Then
            semaphor.trigger(False)
            Exit Sub
        End If
        semaphor.trigger(True)

        Dim item As String = ""

        If Not IsNothing(referenceMap.findElement(argName)) Then
            ' Only "inverse" is handled. Any other transformation leaves item empty, so an empty
            ' argument is added.
            Select Case transformation
                Case "inverse"
                    item = "1/" & referenceMap.findElement(argName).ToString
            End Select
        Else
            Select Case transformation
                Case "inverse"
                    item = "1/" & argumentMap.findElement(argName).ToString
            End Select

        End If

        If IsNothing(name) Then
            formula &= item & argSeparator
        Else
            formula &= name.ToString & "(" + item & ")" & argSeparator
        End If
    End Sub

    Public Function argumentExists(ByVal argmap As StringMap, ByVal refmap As StringMap, ByVal name As String) As Boolean
        If argmap.contains(name) Or refmap.contains(name) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' "1" to "3" gives "{1" &amp; argSeparator &amp; " 2" &amp; argSeparator &amp; " 3}", because Str pads later
    ''' values with a leading space. A min above max gives "{}". Both bounds must parse as integers.
    ''' </summary>
    Public Function createValuesArray(ByVal min As String, ByVal max As String) As String
        Dim valarray As String = "{"
        While (System.Convert.ToInt32(min) <= System.Convert.ToInt32(max))
            valarray = valarray & min & argSeparator
            min = Str(System.Convert.ToInt32(min) + 1)
        End While
        trimSymbol(valarray, argSeparator)
        valarray = valarray & "}"
        Return valarray
    End Function

    Public Sub trimSymbol(ByRef formula As String, ByVal symbol As String)
        If Len(formula) = 0 Then Exit Sub
        'If formula ends in the symbol, trim it off
        While (Mid(formula, Len(formula), 1) = symbol)
            If Len(formula) > 0 Then
                formula = Mid(formula, 1, (Len(formula) - 1))
            End If
            If Len(formula) = 0 Then Exit Sub
        End While
    End Sub

    Public Sub cleanupFormula(ByRef formula As String)
        trimSymbol(formula, argSeparator)
        formula = formula & ")"
    End Sub

    Public Sub addMRShift(ByRef formula As String, ByVal map As StringMap)
        If Not IsNothing(map.findElement("shift")) Then
            formula &= prefixname & "Shift(" & map.findElement("shift").ToString() & ")" & argSeparator
        End If
    End Sub

    Public Sub addMRcorrelation(ByRef formula As String, ByVal map As StringMap, ByVal stringmap As StringMap, ByVal correlationMap As StringMap)
        Dim rawsheet As Excel.Worksheet

        rawsheet = excelData.getInputWorkbook().ActiveSheet

        ' Correlation keys have the form "='wsname'!cell". The reference points below the matrix:
        ' with 3 entries and index 2 it is $B$6 on the correlation sheet. A missing key still adds
        ' argSeparator, so later arguments keep their positions.
        If correlationMap.contains("='" + map.findElement("wsname").ToString() + "'!" + stringmap.findElement("cell").ToString()) Then
            formula &= excelData.getCorrelationSheet().Name & "!" & rawsheet.Range("a1").Offset(correlationMap.getSize() + 2, correlationMap.getElementIndex("='" + map.findElement("wsname").ToString() + "'!" + stringmap.findElement("cell").ToString()) - 1).Address() & argSeparator
        Else
            formula &= argSeparator
        End If
    End Sub

    Public Sub createCorrelationSheet()
        Dim sheetCount As Integer = 1
        Dim sheet As Excel.Worksheet
        Dim wb As Excel.Workbook = excelData.getInputWorkbook()
        wb.Activate()
        If WorksheetExists(wb, "MRCorrelation") Then
            Do While WorksheetExists(wb, "MRCorrelation" & sheetCount & "")
                sheetCount = sheetCount + 1
            Loop
            ' Sheets.Add makes the new sheet active, so ActiveSheet below is that sheet. Suffixes
            ' start at 1 and the first free one is used.
            sheet = wb.Sheets.Add
            excelData.setCorrelationSheet(sheet)
            sheet = wb.ActiveSheet
            sheet.Name = "MRCorrelation" & sheetCount & ""
        Else
            sheet = wb.Sheets.Add
            excelData.setCorrelationSheet(sheet)
            sheet = wb.ActiveSheet
            sheet.Name = "MRCorrelation"
        End If
    End Sub

    Public Sub removeReportSheet()
        'remove the original report worksheet
        xlApp.DisplayAlerts = False
        On Error GoTo Exit2
        Dim sheet As Excel.Worksheet
        For Each sheet In xlApp.ActiveWorkbook.Worksheets
            If sheet.Name = excelData.getConversionReportName.ToString() Then sheet.Delete()
        Next
Exit2:
        On Error GoTo 0
        xlApp.Application.DisplayAlerts = True
    End Sub

    Public Function worksheetIsEmpty(ByVal wb As Excel.Workbook, ByVal worksheetName As String) As Boolean
        Dim sheet As Excel.Worksheet

        worksheetIsEmpty = False
        If WorksheetExists(wb, worksheetName) Then
            sheet = wb.Sheets.Item(worksheetName)
            ' A blank sheet reports a used range of $A$1, but so does a sheet with data only in
            ' A1.
            If sheet.UsedRange.Address = "$A$1" Then
                worksheetIsEmpty = True
            End If
        End If
    End Function

    Public Sub removeUnusedCorrelationSheets()
        Dim sheetCount As Integer = 1
        Dim sheet As Excel.Worksheet
        Dim wb As Excel.Workbook = excelData.getInputWorkbook()
        wb.Activate()
        If worksheetIsEmpty(wb, "MRCorrelation") Then
            xlApp.DisplayAlerts = False
            sheet = wb.Sheets.Item("MRCorrelation")
            sheet.Delete()
            xlApp.DisplayAlerts = True
        End If
        ' The scan stops at the first missing number, so a sheet after a gap in the numbering is
        ' not checked.
        Do While WorksheetExists(wb, "MRCorrelation" + sheetCount.ToString)
            If worksheetIsEmpty(wb, "MRCorrelation" + sheetCount.ToString) Then
                xlApp.DisplayAlerts = False
                sheet = wb.Sheets.Item("MRCorrelation" + sheetCount.ToString)
                sheet.Delete()
                xlApp.DisplayAlerts = True
            End If
            sheetCount = sheetCount + 1
        Loop
    End Sub

    Public Function hasCBCont(ByVal r As String) As Boolean
        ' Matches text that starts with "CB." and has a "(" somewhere after it.
        If r Like "CB.*(*" Then
            'Only matches on a limited enough vocab
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' "1+CB.Normal(0,1)" gives nextPart "1+" and leaves "CB.Normal(0,1)" in formula. With no
    ''' match, the whole text moves to nextPart and formula becomes "".
    ''' </summary>
    Public Sub eatNonCBPart(ByRef formula As String, ByRef nextPart As String)
        Dim i As Integer = 1
        While Not hasCBCont(Mid(formula, i))
            i = i + 1
            If i > Len(formula) Then
                Exit While
            End If
        End While
        nextPart = Mid(formula, 1, i - 1)
        formula = Mid(formula, i)
    End Sub

End Class
