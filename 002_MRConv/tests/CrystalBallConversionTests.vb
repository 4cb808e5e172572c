Imports System.IO
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

Public Class CrystalBallConversionTests

    ''' <summary>
    ''' Writes a jagged array row by row, starting at row first and column A. Rows may differ in
    ''' length, and Nothing entries are skipped, so the cells under them keep what they held.
    ''' </summary>
    Private Shared Sub Fill(ws As Excel.Worksheet, rows As Object()(), Optional first As Integer = 1)
        For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To rows(r).Length - 1
                If rows(r)(c) IsNot Nothing Then ws.Cells(r + first, c + 1).Value = rows(r)(c)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Takes address and formula pairs, so cells must hold an even count. Setting Formula to a
    ''' plain text such as "10" stores it as a constant.
    ''' </summary>
    Private Shared Sub Put(ws As Excel.Worksheet, ParamArray cells As String())
        For i As Integer = 0 To cells.Length - 1 Step 2
            ws.Range(cells(i)).Formula = cells(i + 1)
        Next
    End Sub

    ''' <summary>A model as it is written for the Crystal Ball stand-in: cells on Inputs, definitions on CBModel.</summary>
    Private Shared Function ModelBook(app As Excel.Application) As Excel.Workbook
        Dim wb As Excel.Workbook = app.Workbooks.Add()
        Dim ws As Excel.Worksheet = wb.Sheets(1)
        ws.Name = "Inputs"
        ' Profit in C12 is C5*C6 - C7*B2, built through C10 and C11, so it depends on three
        ' assumptions and the decision cell. E2 to E4 hold CB. functions that the conversion
        ' rewrites in place.
        Put(ws, "B2", "10", "E2", "=CB.Triangular(1,2,3)*2", "E3", "=CB.GetForeStatFN(C12,12)", "E4", "=CB.Normal(0,1)", "C5", "100", "C6", "20", "C7", "6",
            "C8", "0", "C9", "1", "C10", "=C5*C6", "C11", "=C7*B2", "C12", "=C10-C11", "C13", "2")
        Dim m As Excel.Worksheet = wb.Sheets.Add(After:=ws)
        m.Name = "CBModel"
        ' Each row is Kind, Sheet, Cell, Name, then a distribution or detail, then label and value
        ' pairs. A Correlation row puts the partner cell in the Name column and the coefficient
        ' after it. The Constraint row has no cell, only its expression.
        Fill(m, {({"Kind", "Sheet", "Cell", "Name", "Detail", "Label", "Value"}),
                 ({"Assumption", "Inputs", "C5", "Price", "Normal", "Mean", 100, "Std. Dev.", 10}),
                 ({"Assumption", "Inputs", "C6", "Volume", "Lognormal", "Location", 5, "Mean", 20, "Std. Dev.", 4}),
                 ({"Assumption", "Inputs", "C7", "Cost", "Gamma", "Location", 0, "Scale", 2, "Shape", 3}),
                 ({"Assumption", "Inputs", "C8", "Noise", "Student's t", "Midpoint", 0, "Scale", 2, "Deg. Freedom", 6}),
                 ({"Assumption", "Inputs", "C9", "Launch", "Yes-No", "Probability of Yes(1)", 0.3}),
                 ({"Assumption", "Inputs", "C13", "Units", "Discrete Uniform", "Minimum", 1, "Maximum", 4}),
                 ({"Correlation", "Inputs", "C5", "C6", 0.5}),
                 ({"Forecast", "Inputs", "C12", "Profit", Nothing, "LSL", 90, "USL", 110}),
                 ({"Decision Variable", "Inputs", "B2", "Qty", "Discrete", "Lower bound", 0, "Upper bound", 100, "Step", 5}),
                 ({"Objective", "Inputs", "C12", "Max profit", Nothing, "ObjectiveType", 1, "Statistic", 12, "StatisticValue1", 90}),
                 ({"Requirement", "Inputs", "C12", "SD cap", Nothing, "Statistic", 2, "Condition", 2, "ConditionValue1", 50}),
                 ({"Constraint", Nothing, Nothing, "Qty limit", "Qty <= 80"})})
        ' Adding CBModel after Inputs made CBModel the active sheet, so Inputs is activated again
        ' before the workbook is returned.
        ws.Activate()
        Return wb
    End Function

    Private Shared Function Settings(assumptions As Boolean, forecasts As Boolean, decisions As Boolean) As ConvertionSettings
        Dim s As New ConvertionSettings()
        ' Each flag goes straight to its setter. In these tests True makes that kind convert: with
        ' only forecasts True, only C12 changes.
        s.setSkipAssumptions(assumptions) : s.setSkipForecasts(forecasts) : s.setSkipDecVariables(decisions)
        Return s
    End Function

    Private Shared Function Column(ws As Excel.Worksheet, col As String) As String()
        ' Reads the Text of rows 1 up to the used row count, which lines up with sheet rows only
        ' when the used range starts at row 1.
        Return Enumerable.Range(1, ws.UsedRange.Rows.Count).Select(Function(r) CStr(ws.Range(col & r).Text)).ToArray()
    End Function

    <Fact>
    Public Sub ConvertsTheModelAsTheDialogStartsIt()
        Dim app As New Excel.Application
        Dim wb As Excel.Workbook = ModelBook(app)
        ' The add-in must be loaded into this application before conversion; the third test shows
        ' isCBRunning is False until then.
        CrystalBall.AddIn.Load(app)
        ' A fresh random temp folder keeps the saved file apart from other runs; the test deletes
        ' it at the end.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim s As ConvertionSettings = Settings(True, True, True)
        s.setloadtoSheet(True)
        ' Name and extension are joined into Model Converted.xlsx, which is checked for below.
        s.setConvertedName(Path.Combine(folder, "Model Converted")) : s.setConvertedExt("xlsx")
        Call New CrystalBallUtil(s, New ExcelData(), app).startCrystalBallConversion()

        Dim ws As Excel.Worksheet = wb.Sheets("Inputs")
        ' Correlated C5 and C6 point at their columns in row 5 of MRCorrelation. Lognormal
        ' location 5 is taken off the mean (20-5) and passed as a shift. The t scale 2 becomes
        ' 2*(6/(6-2))^(1/2). Discrete Uniform 1 to 4 becomes an explicit array. The forecast C12
        ' wraps its formula in an output named Profit. B2 keeps 10, and Qty <= 80 becomes B2 minus
        ' 80 in H1.
        Assert.Equal({"=LantarioNormal(100,10,MRCorrelation!$A$5)", "=LantarioLognormal(20-5,4,MRCorrelation!$B$5,LantarioShift(5))",
                      "=LantarioGamma(3,2,,LantarioShift(0))", "=LantarioStudent3(0,2*(6/(6-2))^(1/2),6)", "=LantarioBernoulli(0.3)",
                      "=LantarioDUniform({1, 2, 3, 4})", "=LantarioOutput(""Profit"")+C10-C11", "10", "=LantarioTriangle(1,2,3)*2",
                      "=(LantarioSimMax(C12)-LantarioSimMin(C12))", "=LantarioNormal(0,1)", "=('Inputs'!B2)-(80)"},
                     {"C5", "C6", "C7", "C8", "C9", "C13", "C12", "B2", "E2", "E3", "E4", "H1"}.Select(Function(a) CStr(ws.Range(a).Formula)))
        ' Both correlated assumptions share one multivariate normal copula over the matrix at
        ' B7:C8.
        Assert.Equal("=LantarioCopulaMultiNormal($B$7:$C$8)", wb.Sheets("MRCorrelation").Range("B5").Formula)
        ' After conversion, only the header and the Objective, Requirement and Constraint rows
        ' remain on CBModel.
        Assert.Equal({"Kind", "Objective", "Requirement", "Constraint"}, Column(wb.Sheets("CBModel"), "A"))
        Dim json As String = wb.Sheets("ModelRiskOptimizer").Range("E1").Value
        Assert.Equal(json, wb.Sheets("ModelRiskOptimizerOld").Range("A1").Value)
        ' JSON cell positions are zero-based: B2 is row 1, col 1, and C12 is row 11, col 2. The
        ' statistic value 90 appears as param1 0.9. The constraint is named decon_H1, after the
        ' cell it was written to.
        For Each part In {"""variables"":[{""cell"":{""sheet"":""Inputs"",""row"":1,""col"":1},""type"":1,""min"":0,""max"":100,""step"":5,",
                          """objectives"":[{""name"":""Max profit"",""cell"":{""sheet"":""Inputs"",""row"":11,""col"":2},""stat"":{""kind"":7,""param1"":0.9,",
                          "{""name"":""SD cap"",", "{""name"":""decon_H1"","}
            Assert.Contains(part, json)
        Next
        Dim report As Excel.Worksheet = wb.Sheets("Conversion report")
        ' Column D lists converted formulas without the leading equals sign: the header, then E2,
        ' E3, E4, C12 and C5. Rows 11 and 12 of column B give $C$13 and $B$2, and D12 shows B2's
        ' kept value 10.
        Assert.Equal(New String() {"Converted", "LantarioTriangle(1,2,3)*2", "(LantarioSimMax(C12)-LantarioSimMin(C12))", "LantarioNormal(0,1)",
                                   "LantarioOutput(""Profit"")+C10-C11", "LantarioNormal(100,10,MRCorrelation!$A$5)"}, Column(report, "D").Take(6))
        Assert.Equal({"$C$13", "$B$2"}, Column(report, "B").Skip(10))
        Assert.Equal("10", report.Range("D12").Text)
        ' No tmpCBReport sheet may remain once conversion ends.
        Assert.DoesNotContain("tmpCBReport", wb.Sheets.Cast(Of Excel.Worksheet).Select(Function(x) x.Name))
        Assert.True(File.Exists(Path.Combine(folder, "Model Converted.xlsx")))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub CorrelationWithAnAssumptionOnAnotherSheetKeepsItsCoefficient()
        Dim app As New Excel.Application
        Dim wb As Excel.Workbook = ModelBook(app)
        Dim other As Excel.Worksheet = wb.Sheets.Add(After:=wb.Sheets("Inputs"))
        other.Name = "Sheet2"
        Put(other, "C2", "5")
        ' Rows appended from row 14 add an assumption on Sheet2!C2, a -0.3 correlation between it
        ' and Inputs!C5, and an uncorrelated BetaPERT on Sheet2!C3.
        Fill(wb.Sheets("CBModel"), {({"Assumption", "Sheet2", "C2", "Rate", "Minimum Extreme", "Likeliest", 5, "Scale", 1}), ({"Correlation", "Inputs", "C5", "Sheet2!C2", -0.3}),
                                    ({"Assumption", "Sheet2", "C3", "Cost", "BetaPERT", "Minimum", 1, "Likeliest", 2, "Maximum", 3})}, 14)
        wb.Sheets("Inputs").Activate()
        CrystalBall.AddIn.Load(app)
        Call New CrystalBallUtil(Settings(True, False, False), New ExcelData(), app).startCrystalBallConversion()
        ' With a third correlated cell, the references move to row 6. C5 takes column A and
        ' Sheet2!C2 takes column C, while C3 gets no copula argument.
        Assert.Equal({"=LantarioNormal(100,10,MRCorrelation!$A$6)", "=LantarioExtValueMin(5,1,MRCorrelation!$C$6)", "=LantarioPert(1,2,3)"},
                     {CStr(wb.Sheets("Inputs").Range("C5").Formula), CStr(other.Range("C2").Formula), CStr(other.Range("C3").Formula)})
        ' Read row by row, the 3x3 matrix is symmetric with ones on the diagonal. C5 with C6 keeps
        ' 0.5 and C5 with Sheet2!C2 keeps -0.3. C6 with Sheet2!C2, never given, is 0.
        Assert.Equal({"1", "0.5", "-0.3", "0.5", "1", "0", "-0.3", "0", "1"}, wb.Sheets("MRCorrelation").Range("B2:D4").Cells.Cast(Of Excel.Range).Select(Function(c) CStr(c.Text)))
    End Sub

    <Fact>
    Public Sub OnlyTickedKindsAreConvertedAndOnlyWithCrystalBallRunning()
        Dim app As New Excel.Application
        Dim wb As Excel.Workbook = ModelBook(app)
        Dim converter As New CrystalBallUtil(Settings(False, True, False), New ExcelData(), app)
        ' Neither an absent add-in nor a registered COM add-in with Connect set to False counts as
        ' running.
        Assert.False(converter.isCBRunning())
        app.COMAddIns.Add(New Microsoft.Office.Core.COMAddIn("CB", "Crystal Ball") With {.Connect = False})
        Assert.False(converter.isCBRunning())
        CrystalBall.AddIn.Load(app)
        ' This converter was built before the add-in loaded and still converts, so its running
        ' state is not fixed when it is built.
        converter.startCrystalBallConversion()
        Dim ws As Excel.Worksheet = wb.Sheets("Inputs")
        ' Only forecasts were chosen: C5 and B2 keep their values and C12 becomes an output.
        Assert.Equal({"100", "10", "=LantarioOutput(""Profit"")+C10-C11"}, {"C5", "B2", "C12"}.Select(Function(a) CStr(ws.Range(a).Formula)))
        Assert.Equal(New String() {"Kind", "Assumption"}, Column(wb.Sheets("CBModel"), "A").Take(2))
        Assert.DoesNotContain("Forecast", Column(wb.Sheets("CBModel"), "A"))
        ' Assumption rows stay on CBModel, forecast rows go, and with decision variables not
        ' chosen no optimizer sheet is made.
        Assert.DoesNotContain("ModelRiskOptimizer", wb.Sheets.Cast(Of Excel.Worksheet).Select(Function(x) x.Name))
    End Sub

    <Fact>
    Public Sub ReportBlocksAreReadByTheirRules()
        Dim app As New Excel.Application
        Dim report As Excel.Worksheet = app.Workbooks.Add().Sheets(1)
        Dim n As Object = Nothing
        ' Each block starts with a heading in column A, and this one has its cell in J. Labels sit
        ' in C, values in E and references in G. A Correlated with line gives the partner as Name
        ' (Cell) in C, the coefficient in H and an optional reference in I.
        Fill(report, {({"Assumption: Price", n, n, n, n, n, n, n, n, "Cell: C5"}), ({}), ({n, "Normal distribution with parameters:"}),
                      ({n, n, "Mean", n, "$1,000"}), ({n, n, "Std. Dev.", n, 10, n, "(C5)"}), ({n, n, "Location", n, 3, n, "(B9)"}), ({}),
                      ({n, "Correlated with:"}), ({n, n, "Volume (C6)", n, n, n, n, 0.5}), ({n, n, "Cost (Other!C7)", n, n, n, n, 0.1, "(D1)"}), ({}),
                      ({"Decision Variable: Qty"}), ({}), ({n, "Bounds:"}), ({n, n, "Lower bound", n, "1,000"}), ({n, n, "Upper bound", n, 100, n, "(B20)"}),
                      ({}), ({n, "Type: Discrete"}), ({n, n, "Step", n, "$5"}), ({"End of report"})})
        Dim data As New ExcelData()
        data.setConversionReportSheet(report)
        Dim converter As New CrystalBallUtil(New ConvertionSettings(), data, app)
        Dim map As New StringMap, args As New StringMap, refs As New StringMap, cell As New StringMap, correlations As New ThirdStringMap
        ' reportrow is the one-based row where parsing starts, and the parsers move it on. After
        ' the correlation block it is 11, the blank row before the decision block.
        map.addElement("reportrow", "1") : map.addElement("wsname", "Inputs") : cell.addElement("cell", "C5")
        converter.parseAssumptionArguments(map, "Normal", args, refs, "C5")
        converter.parseCorrelation(map, cell, correlations)
        ' $1,000 loses its sign and separator to become 1000. Std. Dev. with reference (C5) is
        ' kept only in refs, while Location keeps its value 3.
        Assert.Equal(New Object() {"1000", Nothing, "3", "C5"}, {args.findElement("Mean"), args.findElement("Std. Dev."), args.findElement("Location"), refs.findElement("Std. Dev.")})
        ' A plain coefficient is stored as text, but one followed by a reference becomes a formula
        ' to that cell on the assumption's sheet. Partners are keyed as ='Sheet'!Cell, with Inputs
        ' used when no sheet is named.
        Assert.Equal(New Object() {"0.5", "='Inputs'!D1", 11}, {correlations.findElement("='Inputs'!C5", "='Inputs'!C6"), correlations.findElement("='Inputs'!C5", "='Other'!C7"), CInt(map.findElement("reportrow"))})

        Dim dec As New StringMap, decRefs As New StringMap
        ' Adding reportrow again overwrites it, moving parsing to the Decision Variable heading on
        ' row 12.
        map.addElement("reportrow", "12")
        converter.detectDecvarBounds(map, dec, decRefs)
        converter.detectDecvarType(map, dec)
        converter.detectDecvarStepsize(map, dec, decRefs)
        ' Bounds follow the same rules: 1,000 becomes 1000, the upper bound with reference (B20)
        ' lives only in decRefs, and step $5 becomes 5.
        Assert.Equal(New Object() {"1000", Nothing, "B20", "Discrete", "5"}, {dec.findElement("lowBound"), dec.findElement("highBound"), decRefs.findElement("highBound"), dec.findElement("type"), dec.findElement("stepsize")})
        report.Range("B18").Value = "Type: Continuous"
        dec = New StringMap
        converter.detectDecvarType(map, dec)
        converter.detectDecvarStepsize(map, dec, decRefs)
        ' Once the type reads Continuous, a fresh map gets no stepsize even though the Step row is
        ' still there.
        Assert.Null(dec.findElement("stepsize"))
    End Sub

    <Fact>
    Public Sub CBFunctionsInCellsAreRewritten()
        Dim app As New Excel.Application
        Dim wb As Excel.Workbook = ModelBook(app)
        CrystalBall.AddIn.Load(app)
        Dim ws As Excel.Worksheet = wb.Sheets("Inputs")
        ' G1 holds two functions in one formula. G4 puts GetForeStatFN after other text, F1 passes
        ' a statistic that is not a number, and G5 uses BetaPert.
        Put(ws, "G1", "=CB.Gamma(1,2,3)+CB.Normal(0,1)", "G2", "=CB.Exponential(0.25)", "G3", "=CB.GetForeStatFN(C12,50)", "G4", "=1+CB.GetForeStatFN(C12,3)",
            "F1", "=CB.GetForeStatFN(C12,Nope)", "G5", "=CB.BetaPert(1,2,3)")
        Dim data As New ExcelData()
        data.setInputWorkbook(wb)
        Call New CrystalBallUtil(New ConvertionSettings(), data, app).convertAllCBFunctions()
        ' Gamma(1,2,3) maps to shape 3, scale 2 and shift 1. Exponential rate 0.25 becomes mean
        ' 1/0.25. Statistic 50 uses the forecast's LSL 90 and USL 110 in a Cp call. G4, with
        ' statistic 3, is left unchanged.
        Assert.Equal({"=LantarioGamma(3,2,,LantarioShift(1))+LantarioNormal(0,1)", "=LantarioExpon(1/0.25)", "=LantarioSixSigmaCp(C12,90,110)", "=1+CB.GetForeStatFN(C12,3)", "=LantarioPert(1,2,3)"},
                     {"G1", "G2", "G3", "G4", "G5"}.Select(Function(a) CStr(ws.Range(a).Formula)))
    End Sub

    <Fact>
    Public Sub EqualityConstraintsContinuedSectionsAndAFinalAssumptionAreRead()
        Dim app As New Excel.Application
        Dim wb As Excel.Workbook = ModelBook(app)
        ' The apostrophe stores =Qty = 80 as text. The equality is written to H1 the same way as
        ' <=, as B2 minus 80.
        wb.Sheets("CBModel").Range("E13").Value = "'=Qty = 80"
        CrystalBall.AddIn.Load(app)
        Call New CrystalBallUtil(Settings(False, False, True), New ExcelData(), app).startCrystalBallConversion()
        Assert.Equal("=('Inputs'!B2)-(80)", wb.Sheets("Inputs").Range("H1").Formula)

        Dim report As Excel.Worksheet = app.Workbooks.Add().Sheets(1)
        Dim n As Object = Nothing
        ' The forecast heading repeats with (cont'd) on row 3. The assumption block ends on the
        ' last used row with no Correlated with section.
        Fill(report, {({"Crystal Ball Report"}), ({"Forecast: Profit"}), ({"Forecast: Profit (cont'd)"}), ({}), ({"Assumption: Price"}), ({}),
                      ({n, "Normal distribution with parameters:"}), ({n, n, "Mean", n, 100})})
        Dim data As New ExcelData()
        data.setConversionReportSheet(report)
        Dim converter As New CrystalBallUtil(New ConvertionSettings(), data, app)
        Dim map As New StringMap, cell As New StringMap
        map.addElement("reportrow", "3") : map.addElement("wsname", "Inputs") : cell.addElement("cell", "C5")
        converter.detectCategory(map)
        Assert.Equal("forecast_c", map.findElement("category"))
        ' The continued heading and the blank row after it are deleted. The assumption heading
        ' moves up to row 3 and six used rows remain.
        converter.removeContSections()
        Assert.Equal({"Crystal Ball Report", "Forecast: Profit", "Assumption: Price", "", "", ""}, Column(report, "A"))
        converter.parseCorrelation(map, cell, New ThirdStringMap)
        ' With no correlation section before the data ends, reportrow stops at 6, the last used
        ' row.
        Assert.Equal(6, CInt(map.findElement("reportrow")))
    End Sub

End Class
