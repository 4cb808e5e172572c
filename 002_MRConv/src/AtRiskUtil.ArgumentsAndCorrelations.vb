' Parses spreadsheet Risk formulas and rebuilds them as functions named with prefixname.
' extractParameter splits the top-level arguments of the first call in a formula. The reader
' methods addShift through addCorrelationIndex use it with totalNumberOfParameters, chopSymbol and
' startsWith to find property calls (shift, truncation, name, static, correlation) among those
' arguments and record their values in a StringMap under fixed keys. The writers initFormula,
' addArgument, addOptionalArgument, addMRcorrelation, addMRShift and addMRStatic append those
' entries to a formula string, each piece ending in argSeparator. addMRcorrelation also writes
' matrices or coefficients as array formulas into rows of the correlation sheet, while
' constructMRFunctions converts a distribution entry and sends Risk expressions through
' processCell.
Imports Microsoft.Office.Interop
Imports MRDomain


Partial Public Class AtRiskUtil

  Public Function GetSixSigma(s As String, stringmap As StringMap, tempmap As StringMap) As String
    ' An explicit "sixsigma" entry wins. Otherwise a formula containing Risk supplies its fourth
    ' argument, and any other cell falls back to the "ss" entry for that relative address, or ""
    ' when there is none.
    If stringmap.findElement("sixsigma").ToString = "" Then
      If InStr(CType(excelData.getCurrentWorksheet, Excel._Worksheet)(s).Formula.ToString, "Risk") > 0 Then
        Return extractParameter(CType(excelData.getCurrentWorksheet, Excel._Worksheet)(s).Formula.ToString, 4).ToString
      Else
        ' Stripping "$" means "$B$3" and "B3" both look up the key "ssB3".
        Return Convert.ToString(tempmap.findElement("ss" & s.Replace("$", "")))
      End If
    Else
      Return stringmap.findElement("sixsigma").ToString
    End If
  End Function

  ''' <summary>
  ''' Converts the dist1 entry (num = 1) or the dist2 entry into a formula body without its leading
  ''' "=". Numbers and numeric cells come back unchanged. A bare cell address is replaced by that
  ''' cell's formula, a Risk expression is evaluated through processCell, and anything else passes
  ''' through as written. With asObject, "Object" is inserted before the "(" after each prefixname,
  ''' so with prefixname P, "=PNormal(1,2)" ends as "PNormalObject(1,2)".
  ''' </summary>
  Public Function constructMRFunctions(ByRef stringmap As StringMap, num As Int32, ByRef correlationmap As StringMap, ByRef copulamap As CopulaMap, Optional asObject As Boolean = True) As String
    Dim params As StringMap = New StringMap
    Dim str As String
    If num = 1 Then
      str = stringmap.findElement("dist1").ToString
    Else
      str = stringmap.findElement("dist2").ToString
    End If
    Dim res As String = ""

    If (IsNumeric(str)) Then
      Return str
    ElseIf str.Length > 0 AndAlso IsNumericCell(str) Then
      Return str
    Else
      Dim exrange As Excel.Range
      If (InStr(str.ToUpper, "Risk".ToUpper) = 0) And (InStr(str.ToUpper, prefixname.ToUpper) = 0) Then
        ' Only a plain reference is dereferenced: any +, -, * or / marks an expression, which is
        ' kept as written. Mid(..., 2) drops the cell formula's leading "=".
        If (InStr(str, "+") = 0) And (InStr(str, "-") = 0) And (InStr(str, "*") = 0) And (InStr(str, "/") = 0) Then
          str = Mid(CType(excelData.getCurrentWorksheet, Excel._Worksheet)(str).Formula.ToString, 2)
        End If
      End If
      If (InStr(str.ToUpper, prefixname.ToUpper) = 0) And (InStr(str.ToUpper, "Risk".ToUpper) > 0) Then
        ' V100 on the correlation sheet is a scratch cell, used so that processCell can be given a
        ' Range with fresh parameter and correlation maps. The cell is blanked afterwards.
        exrange = CType(excelData.getCorrelationSheet, Excel._Worksheet)("V100")
        exrange.Formula = "=" & str
        params = New StringMap
        Dim tempcorr As New StringMap
        res = processCell(exrange, params, correlationmap, copulamap, tempcorr, False, False)
        exrange.Value = ""
      Else
        ' The "=" is added because the final Mid(res, 2) drops the first character.
        res = "=" & str
      End If

      If (asObject) Then
        ' Each search restarts after the previous match, which now lies before the inserted text.
        ' When no prefixname or no following "(" remains, the loop stops.
        Dim ind As Int32 = res.IndexOf(prefixname)
        Dim ind2 As Int32 = res.IndexOf("(", ind + 1)
        Do While (ind >= 0 And ind2 > 0)
          res = res.Insert(ind2, "Object")
          ind = res.IndexOf(prefixname, ind + 1)
          ind2 = res.IndexOf("(", ind + 1)
        Loop
      End If
      Return Mid(res, 2)
    End If
  End Function

  ''' <summary>
  ''' Trims, then removes at most one double quote from each end. For example, "a" becomes a, and
  ''' ""a"" becomes "a".
  ''' </summary>
  Public Sub RemoveAllDoubleQuotesFromEq(ByRef eq As String)
    eq = eq.Trim
    If eq.Length > 0 AndAlso eq.Chars(0) = """" Then eq = eq.Remove(0, 1)
    If eq.Length > 0 AndAlso eq.Chars(eq.Length - 1) = """" Then eq = eq.Remove(eq.Length - 1, 1)
  End Sub

  ''' <summary>
  ''' If formula contains Risk followed later by "(", ignoring case, this drops characters from the
  ''' front up to and including the ")" that balances the first "(". So "RiskNormal(1,2)+3" becomes
  ''' "+3", and any text before the call is dropped too. Parentheses inside double quotes are
  ''' ignored, and without a balancing ")" the whole formula is consumed.
  ''' </summary>
  Public Sub removeNextAtRiskComponent(ByRef formula As String)
    Dim isComplete As Boolean = False
    Dim inNameFlag As Boolean = False
    Dim inBraceFlag As Boolean = False
    Dim innerparen As Int32 = 0

    If formula.ToUpper Like "*Risk*(*".ToUpper Then
      Do While isComplete = False And formula <> ""
        ' Check for a double qoute
        If Mid(formula, 1, 1) = """" Then
          If inNameFlag Then
            inNameFlag = False
          Else
            inNameFlag = True
          End If
        End If


        If Mid(formula, 1, 1) = "(" And Not inNameFlag Then
          inBraceFlag = True
          innerparen = innerparen + 1
        End If
        If Mid(formula, 1, 1) = ")" And Not inNameFlag Then
          innerparen = innerparen - 1
        End If


        ' The check comes before the character is removed, so the closing parenthesis itself is
        ' consumed.
        If inBraceFlag And innerparen = 0 Then isComplete = True

        formula = Mid(formula, 2)
      Loop
    End If
  End Sub

  ''' <summary>
  ''' Returns the param-th argument (1-based) of the first call in formula, using argSeparator as the
  ''' separator. Separators inside quotes, nested parentheses or braces do not split arguments.
  ''' Example with argSeparator = ",": "RiskNormal(10,2,RiskName(""A""))" gives "2" for param 2,
  ''' "RiskName(""A"")" for 3 and "" for 4. It also returns "" when formula has no "(".
  ''' </summary>
  Public Function extractParameter(ByRef formula As String, ByRef param As Int32)
    Dim res As String

    Dim ind As Int32
    Dim inNameFlag As Boolean = False
    Dim currparam As Int32 = 1
    Dim endOfArguments As Boolean = False
    Dim innerparen As Int32 = 0
    Dim innercurl As Int32 = 0

    res = ""
    ' Scanning starts just after the first "(", so only the outermost first call is split.
    ind = InStr(formula, "(")
    If ind <> 0 Then
      ind = ind + 1
      Do While currparam <= param And ind <= Len(formula) And Not endOfArguments

        ' Check for a double qoute
        If Mid(formula, ind, 1) = """" Then
          If inNameFlag Then
            inNameFlag = False
          Else
            inNameFlag = True
          End If
        End If

        ' Beware of bracketed formula parameters
        If Mid(formula, ind, 1) = "(" And Not inNameFlag Then
          innerparen = innerparen + 1
        End If

        ' Beware of bracketed formula parameters
        If Mid(formula, ind, 1) = "{" And Not inNameFlag Then
          innercurl = innercurl + 1
        End If
        ' Beware of bracketed formula parameters
        If Mid(formula, ind, 1) = ")" And Not inNameFlag Then
          innerparen = innerparen - 1
        End If

        ' Beware of bracketed formula parameters
        If Mid(formula, ind, 1) = "}" And Not inNameFlag Then
          innercurl = innercurl - 1
        End If


        ' Check for the separator flag
        If Not inNameFlag And innerparen = 0 And innercurl = 0 Then
          If Mid(formula, ind, 1) = argSeparator Then
            currparam = currparam + 1
          End If
        End If

        If inNameFlag Then
          If currparam = param Then
            res = res + Mid(formula, ind, 1)
          End If
        Else
          ' An empty argument that has been passed over comes back as a single space rather than
          ' "", so counting continues past "F(1,,3)". A trailing empty argument, as in "F(1,)",
          ' still yields "".
          If currparam > param And res = "" Then
            res = " "
          End If
          ' innerparen reaches -1 only at the ")" that closes the call, which ends the scan
          ' without copying that character.
          If innerparen = -1 Then
            endOfArguments = True
          End If


          ' Inside a nested call every character is copied, separators included. At top level
          ' separators are dropped unless they are inside braces, so an array constant such as
          ' {1,2} stays whole.
          If innerparen <> 0 And Not innerparen = -1 Then
            If currparam = param Then
              res = res + Mid(formula, ind, 1)
            End If
          Else
            If Not Mid(formula, ind, 1) = argSeparator And Not innerparen = -1 Then
              If param = currparam Then
                res = res + Mid(formula, ind, 1)
              End If
            End If
            If Mid(formula, ind, 1) = argSeparator And Not innercurl = 0 Then
              If param = currparam Then
                res = res + Mid(formula, ind, 1)
              End If
            End If
          End If
        End If

        ind = ind + 1
      Loop
    End If
    ' The function declares no return type, so callers convert the result with ToString.
    extractParameter = res


  End Function

  ''' <summary>
  ''' Asks extractParameter for argument 1, 2, and so on until one is "". So "RiskNormal(10,2)"
  ''' gives 2, and a formula without "(" gives 0. The formula is re-scanned for each index.
  ''' </summary>
  Public Function totalNumberOfParameters(ByRef formula As String) As Int32

    Dim curr As Int32
    curr = 1

    Do While Not extractParameter(formula, curr).ToString = ""
      curr = curr + 1
    Loop
    totalNumberOfParameters = curr - 1

  End Function


  ''' <summary>
  ''' Removes every leading occurrence of a one-character symbol. The readers use it to strip
  ''' spaces, which extractParameter keeps around arguments.
  ''' </summary>
  Public Sub chopSymbol(ByRef formula As String, ByRef symbol As String)
    Do While Mid(formula, 1, 1) = symbol
      formula = Mid(formula, 2)
    Loop
  End Sub

  ''' <summary>
  ''' Case-insensitive prefix test; a prefix longer than str gives False. The readers include "(" in
  ''' the prefix, so "RiskTruncate(" does not match "RiskTruncateP(".
  ''' </summary>
  Public Function startsWith(ByRef str As String, ByRef prefix As String) As Boolean
    Dim temp1 As String
    Dim temp2 As String

    temp1 = str.ToUpper
    temp2 = prefix.ToUpper

    If Len(temp2) > Len(temp1) Then
      startsWith = False
    Else
      If Mid(temp1, 1, Len(temp2)) = temp2 Then
        startsWith = True
      Else
        startsWith = False
      End If
    End If
  End Function

  ''' <summary>
  ''' Stores the first argument of the first RiskShift(...) among the top-level arguments under
  ''' "shift". An existing shift is extended, not replaced: "5" plus RiskShift(3) gives "5+3", which
  ''' addMRShift then writes as one Shift call.
  ''' </summary>
  Public Sub addShift(ByRef map As StringMap, ByRef formula As String)
    Dim temp As String
    Dim curr As Int32
    Dim tcurr As String
    Dim numValue As Int32

    tcurr = 0
    curr = 1
    temp = extractParameter(formula, curr).ToString
    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue

      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")
      If startsWith(temp, "RiskShift(") Then
        If (Not map.findElement("shift") Is Nothing) Then
          tcurr = map.findElement("shift")
          map.addElement("shift", tcurr & "+" & extractParameter(temp, 1).ToString)
          Exit Sub
        Else
          map.addElement("shift", extractParameter(temp, 1).ToString)
          Exit Sub
        End If

      End If
    Next
  End Sub

  ''' <summary>
  ''' Stores both arguments of the first RiskTruncate(...) as lBound and rBound. An omitted first
  ''' bound comes back as " " and an omitted second bound as "".
  ''' </summary>
  Public Sub addBounds(ByRef map As StringMap, ByRef formula As String)
    Dim temp As String
    Dim curr As Int32
    Dim numValue As Int32

    curr = 1
    temp = extractParameter(formula, curr).ToString
    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue

      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")

      If startsWith(temp, "RiskTruncate(") Then

        map.addElement("lBound", extractParameter(temp, 1).ToString)
        map.addElement("rBound", extractParameter(temp, 2).ToString)
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Works like addBounds for the percentile form RiskTruncateP, using the keys lBoundP and
  ''' rBoundP.
  ''' </summary>
  Public Sub addPBounds(ByRef map As StringMap, ByRef formula As String)
    Dim temp As String
    Dim curr As Int32
    Dim numValue As Int32

    curr = 1
    temp = extractParameter(formula, curr).ToString
    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue

      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")

      If startsWith(temp, "RiskTruncateP(") Then

        map.addElement("lBoundP", extractParameter(temp, 1).ToString)
        map.addElement("rBoundP", extractParameter(temp, 2).ToString)
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Unlike the other readers, this one does not stop at the first match: each RiskName, RiskUnits
  ''' and RiskCollect argument is recorded, RiskCollect as an empty entry. The result tells whether
  ''' any of them was seen.
  ''' </summary>
  Public Function addInputs(ByRef map As StringMap, ByRef formula As String) As Boolean
    Dim temp As String
    Dim curr As Int32
    Dim numValue As Int32
    Dim retValue As Boolean = False

    curr = 1
    temp = extractParameter(formula, curr).ToString
    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue

      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")

      If startsWith(temp, "RiskName(") Then
        map.addElement("inpname", extractParameter(temp, 1).ToString)
        retValue = True
      End If

      If startsWith(temp, "RiskUnits(") Then
        map.addElement("inpunits", extractParameter(temp, 1).ToString)
        retValue = True
      End If
      If startsWith(temp, "RiskCollect(") Then
        map.addElement("inpcollect", String.Empty)
        retValue = True
      End If

    Next
    Return retValue
  End Function

  ''' <summary>
  ''' isMakeInput only chooses the key: the first RiskName argument goes under "inputname" when True
  ''' and under "name" otherwise.
  ''' </summary>
  Public Sub addName(ByRef map As StringMap, ByRef formula As String, ByVal isMakeInput As Boolean)
    Dim temp As String
    Dim curr As Int32
    Dim numValue As Int32

    curr = 1
    temp = extractParameter(formula, curr).ToString

    If Not isMakeInput Then
      numValue = totalNumberOfParameters(formula)
      For curr = 1 To numValue
        temp = extractParameter(formula, curr).ToString
        chopSymbol(temp, " ")


        If startsWith(temp, "RiskName(") Then

          map.addElement("name", extractParameter(temp, 1).ToString)
          Exit Sub
        End If

      Next
    Else
      numValue = totalNumberOfParameters(formula)
      For curr = 1 To numValue
        temp = extractParameter(formula, curr).ToString
        chopSymbol(temp, " ")

        If startsWith(temp, "RiskName(") Then

          map.addElement("inputname", extractParameter(temp, 1).ToString)
          Exit Sub
        End If
      Next

    End If
  End Sub

  ''' <summary>
  ''' Keeps the first argument of the first RiskStatic(...) under "static", where addMRStatic reads
  ''' it.
  ''' </summary>
  Public Sub addStatic(ByRef map As StringMap, ByRef formula As String)
    Dim temp As String
    Dim curr As Int32
    Dim numValue As Int32

    curr = 1
    temp = extractParameter(formula, curr).ToString
    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue

      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")

      If startsWith(temp, "RiskStatic(") Then
        map.addElement("static", extractParameter(temp, 1).ToString)
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Takes the second argument of the first RiskDepC(...) as corrCoeff. addMRcorrelation writes
  ''' that value across the correlation block.
  ''' </summary>
  Public Sub addCorrelationCoeff(ByRef map As StringMap, ByRef formula As String)
    Dim temp As String
    Dim curr As Int32
    Dim numValue As Int32

    curr = 1
    temp = extractParameter(formula, curr).ToString
    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue

      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")

      If startsWith(temp, "RiskDepC(") Then

        map.addElement("corrCoeff", extractParameter(temp, 2).ToString)
        Exit Sub
      End If

    Next
  End Sub


  ''' <summary>
  ''' For RiskCorrmat, the matrix argument is kept as written when a workbook name contains it.
  ''' Otherwise a reference without "!" is qualified with the current sheet, so B2:D4 on sheet S
  ''' becomes 'S'!B2:D4. RiskIndepC and RiskDepC store their first argument as corrDepMat instead,
  ''' and only the first matching argument counts.
  ''' </summary>
  Public Sub addCorrelationName(ByRef map As StringMap, ByRef formula As String)
    Dim temp, tstr As String
    Dim curr As Int32
    Dim numValue As Int32

    curr = 1
    temp = extractParameter(formula, curr).ToString
    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue
      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")
      If startsWith(temp, "RiskCorrmat(") Then
        tstr = extractParameter(temp, 1).ToString
        Dim defcorr As Boolean = False
        For Each nam As Excel.Name In excelData.getMasterWorkbook().Names
          ' This is a substring test, so a name that merely contains tstr also counts as defined.
          If (nam.Name.IndexOf(tstr) >= 0) Then
            defcorr = True
            Exit For
          End If
        Next
        If Not defcorr Then
          Dim ws As Excel.Worksheet = excelData.getCurrentWorksheet
          If (tstr.IndexOf("!") < 0) Then
            tstr = "'" & ws.Name & "'!" & tstr
          End If
        End If
        map.addElement("corrMat", tstr)
        Exit Sub
      End If
      If startsWith(temp, "RiskIndepC(") Or startsWith(temp, "RiskDepC(") Then
        map.addElement("corrDepMat", extractParameter(temp, 1).ToString)
        Exit Sub
      End If

    Next
  End Sub
  ''' <summary>
  ''' Records the size of the first correlation argument in map, keyed by its matrix reference: the
  ''' name as written, or the sheet-qualified range.
  ''' </summary>
  Public Sub addGeneralCorrelation(ByRef map As StringMap, ByRef formula As String)
    Dim temp, tstr As String
    Dim curr As Int32
    Dim range As Excel.Range
    Dim numValue As Int32
    Dim ws As Excel.Worksheet
    ws = excelData.getCurrentWorksheet()
    curr = 1
    temp = extractParameter(formula, curr).ToString
    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue
      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")
      If startsWith(temp, "RiskCorrmat(") Or startsWith(temp, "RiskDepC(") Or startsWith(temp, "RiskIndepC(") Then
        ws = excelData.getCurrentWorksheet()
        tstr = ""
        Dim indexvar As Integer = 1
        tstr = extractParameter(temp, indexvar).ToString
        ' RiskDepC and RiskIndepC are keyed by their first argument with size 1, without any range
        ' lookup.
        If startsWith(temp, "RiskDepC(") Or startsWith(temp, "RiskIndepC(") Then
          map.addElement(tstr, "1")
          Exit Sub
        End If


        Dim flagName As Boolean = False
        Dim wb As Excel.Workbook = excelData.getMasterWorkbook
        Dim name As Excel.Name = FindFormulaName(wb, ws, tstr)
        If name IsNot Nothing Then
          flagName = True
          ' A name whose reference cannot be resolved is reported, and the scan moves on to the
          ' next argument without recording anything.
          Try
            range = name.RefersToRange
          Catch ex As Exception
            Launcher.reportModel.reportListWrongNames.addElement(tstr, NameProblem(name))
            Continue For
          End Try
        End If
        Dim rangeFound As Boolean = True
        ' A reference that is not a name is tried on the current sheet first, then at application
        ' level. It is qualified with the sheet name whether or not it resolved.
        If Not flagName And Not IsNumeric(tstr) Then
          Try
            range = ws.Range(tstr)
          Catch ex As Exception
            rangeFound = False
          End Try
          If Not rangeFound Then
            Try
              range = wb.Application.Range(tstr)
              rangeFound = True
            Catch ex As Exception
              rangeFound = False
            End Try
          End If
          If tstr.IndexOf("!") < 0 Then
            tstr = "'" & ws.Name & "'!" & tstr
          End If
        End If

        Dim dimension As Integer
        If rangeFound Then
          Try
            ' The matrix is taken as square: a 3 by 3 range has 9 cells and gives 3. The Double is
            ' rounded to Integer on assignment, and any failure to read the count, including an
            ' unset range, gives 1.
            dimension = Math.Sqrt(range.Cells.Count)
          Catch ex As Exception
            dimension = 1
          End Try
        Else
          dimension = 1
        End If


        map.addElement(tstr, dimension)

        Exit Sub
      End If

    Next
  End Sub
  ''' <summary>
  ''' Stores as corrIndex the 1-based position of this cell within its correlation block. For
  ''' RiskCorrmat it is the second argument, read from the referenced cell when that argument is
  ''' neither a number nor a defined name. RiskIndepC and RiskDepC get 1 and 2.
  ''' </summary>
  Public Sub addCorrelationIndex(ByRef map As StringMap, ByRef formula As String)
    Dim temp, tstr As String
    Dim curr As Int32
    Dim ws As Excel.Worksheet
    Dim numValue As Int32

    temp = extractParameter(formula, curr).ToString
    ws = excelData.getCurrentWorksheet

    numValue = totalNumberOfParameters(formula)

    For curr = 1 To numValue
      temp = extractParameter(formula, curr).ToString
      chopSymbol(temp, " ")
      If startsWith(temp, "RiskCorrmat(") Then

        tstr = extractParameter(temp, 2).ToString
        Dim flagName As Boolean = False
        If Not IsNumeric(tstr) Then
          flagName = False
          Dim name As Excel.Name = FindFormulaName(excelData.getMasterWorkbook, ws, tstr)
          If Not name Is Nothing Then
            flagName = True
          End If
          If (Not flagName) Then
            tstr = ws.Range(tstr).Value.ToString
          End If
        End If

        map.addElement("corrIndex", tstr)
        Exit Sub
      End If
      If startsWith(temp, "RiskIndepC(") Then
        map.addElement("corrIndex", "1")
        Exit Sub
      End If
      If startsWith(temp, "RiskDepC(") Then
        map.addElement("corrIndex", "2")
        Exit Sub
      End If
    Next
  End Sub

  Public Sub initFormula(ByRef formula As String, ByRef functionName As String)
    ' Starts "functionName(" with no closing parenthesis. Each added argument brings its own trailing
    ' separator.
    formula = functionName & "("
  End Sub

  ''' <summary>
  ''' Appends nothing when argument is Nothing. Otherwise it appends the bare argument or
  ''' name(argument), followed by argSeparator. For example, name Shift with argument 3 gives
  ''' "Shift(3),".
  ''' </summary>
  Public Sub addOptionalArgument(ByRef formula As String, ByRef name As Object, ByRef argument As Object)
    If Not (argument Is Nothing) Then
      If name Is Nothing Then
        formula = formula & argument.ToString & argSeparator
      Else
        formula = formula & name.ToString & "(" & argument.ToString & ")" & argSeparator
      End If
    End If
  End Sub

  ''' <summary>
  ''' Unlike addOptionalArgument, this always appends. With no name the argument is added bare, so a
  ''' missing argument leaves just the separator, an empty position.
  ''' </summary>
  Public Sub addArgument(ByRef formula As String, Optional ByRef name As Object = Nothing, Optional ByRef argument As String = Nothing)
    If name Is Nothing Then
      formula = formula & argument & argSeparator
    Else
      formula = formula & name.ToString & "(" & argument.ToString & ")" & argSeparator
    End If
  End Sub

  ''' <summary>
  ''' Appends a sheet-qualified reference to the cell holding this input's correlation. It returns
  ''' False, appending nothing, when stringmap has neither corrMat nor corrDepMat. Each name in
  ''' correlationmap owns a block in column A of the correlation sheet, two rows per entry, sized
  ''' from the count stored for that name. The matrix or coefficient is written into the block as an
  ''' array formula, and corrIndex, which must be present, picks the cell.
  ''' </summary>
  Public Function addMRcorrelation(ByRef formula As String, ByRef stringmap As StringMap, ByVal correlationmap As StringMap) As Boolean

    Dim ws As Excel.Worksheet = excelData.getCurrentWorksheet
    Dim wb As Excel.Workbook = excelData.getMasterWorkbook

    Dim range As Excel.Range
    Dim ind As Int32
    Dim tempind As Int32
    Dim namestr As String

    addMRcorrelation = True
    If Not stringmap.findElement("corrMat") Is Nothing Then
      namestr = stringmap.findElement("corrMat").ToString
      Dim tws As Excel.Worksheet = excelData.getCorrelationSheet
      tempind = correlationmap.getElementIndex(namestr)
      ind = 0
      ' Entry k starts at offset 2(k-1): the third entry is offset 4 rows, at A5.
      If tempind > 1 Then
        For i = 1 To tempind - 1
          ind += 2
        Next
      End If
      Dim ind2 As Int32 = 0
      ' A stored count of 3 gives ind2 = 2, so the third entry's block is A5:C5. An unknown name
      ' gives a one-cell block.
      If Not IsNothing(correlationmap.findElement(namestr)) Then ind2 = correlationmap.findElement(namestr) - 1
      If ind > 0 Then
        range = tws.Range("A1").Offset(ind, 0)
      Else
        range = tws.Range("A1")
      End If
      Dim ran As Excel.Range = range
      range = tws.Range(ran, range.Offset(0, ind2))
      ' A block that already holds the CopulaMultiNormal formula is left as it is, so only a block
      ' without it gets the matrix written.
      If range.FormulaArray.IndexOf(prefixname & "CopulaMultiNormal") = -1 Then
        Dim eq As String = stringmap.findElement("corrMat").ToString
        If eq.Length > 0 Then
          Dim c As Char = eq.Chars(0)
          ' A reference starting with an apostrophe, such as a quoted sheet name, gets a second
          ' apostrophe in front before it becomes the array formula.
          If c = "'" Then eq = "'" & eq
        End If
        range.FormulaArray = eq
      End If
      ' corrIndex is 1-based: 2 selects the second cell of the block, B5 in the example above.
      ind = CType(stringmap.findElement("corrIndex").ToString, Integer) - 1


      formula = formula & "'" + tws.Name + "'!" + ran.Offset(0, ind).AddressLocal + argSeparator
    Else
      'If corrdep
      If Not stringmap.findElement("corrDepMat") Is Nothing Then
        namestr = stringmap.findElement("corrDepMat").ToString
        Dim tws As Excel.Worksheet = excelData.getCorrelationSheet
        ' Only the part after "!" is the key here. Without "!", IndexOf gives -1 and the whole
        ' string is kept.
        namestr = namestr.Substring(namestr.IndexOf("!") + 1)
        tempind = correlationmap.getElementIndex(namestr)
        ind = 0


        ' Blocks sit two rows apart, as in the matrix branch above, so the third entry starts at
        ' offset 4, which is row 5.
        If tempind > 1 Then
          For i = 1 To tempind - 1
            ind += 2
          Next
        End If

        Dim ind2 As Int32 = 0
        ' Unlike the matrix branch, the stored count is not reduced by 1, so a count of 1 spans
        ' two cells. For the first entry that is A1:B1, where RiskIndepC's corrIndex 1 refers to
        ' A1 and RiskDepC's corrIndex 2 refers to B1.
        If Not IsNothing(correlationmap.findElement(namestr)) Then ind2 = CType(correlationmap.findElement(namestr), Integer)
        If ind > 0 Then
          range = tws.Range("A1").Offset(ind, 0)
        Else
          range = tws.Range("A1")
        End If

        Dim ran As Excel.Range = range

        range = tws.Range(ran, range.Offset(0, ind2))
        ' The RiskDepC coefficient is written across the block as an array formula. RiskIndepC has
        ' none, so it leaves the block as its partner wrote it, whichever cell comes first.
        If Not stringmap.findElement("corrCoeff") Is Nothing Then range.FormulaArray = stringmap.findElement("corrCoeff")


        ind = CType(stringmap.findElement("corrIndex"), Integer) - 1

        formula = formula & "'" + tws.Name + "'!" + ran.Offset(0, ind).AddressLocal + argSeparator
      Else
        addMRcorrelation = False
      End If
    End If


  End Function

  ''' <summary>
  ''' Writes the accumulated shift as one prefixname Shift call and clears the entry, so a second
  ''' call for the same map adds nothing.
  ''' </summary>
  Public Sub addMRShift(ByRef formula As String, ByRef map As StringMap)

    If Not (map.findElement("shift") Is Nothing) Then
      formula = formula & prefixname & "Shift(" + map.findElement("shift").ToString + ")" & argSeparator
      map.ClearElement("shift")
    End If
  End Sub

  ''' <summary>
  ''' Same pattern as addMRShift: the static value is written once, then cleared.
  ''' </summary>
  Public Sub addMRStatic(ByRef formula As String, ByRef map As StringMap)

    If Not (map.findElement("static") Is Nothing) Then
      formula = formula & prefixname & "Static(" + map.findElement("static").ToString + ")" & argSeparator
      map.ClearElement("static")
    End If
  End Sub
End Class
