' Turns a parsed function description into the text of a replacement worksheet formula. The "type"
' entry in stringmap picks a target function name, initFormula starts the text with prefixname
' plus that name, and each parameter read from stringmap is appended in turn by addArgument. Most
' distribution types map one parameter to one argument, but a few rewrite parameters into
' worksheet expressions. Statistic requests go through getforestat, where an index, possibly read
' from a cell, picks the function, and many of these branches fetch extra values by running macros
' in an Excel add-in through xlApp. After the branch, a separator, addMRShift and cleanupFormula
' finish the text, and a shift value or the wrapInParentheses flag can add outer parentheses.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class CrystalBallUtil

    ''' <summary>
    ''' Returns the finished formula text. stringmap must hold a "type" entry and every key that the
    ''' chosen branch reads, because each findElement result is converted with ToString straight
    ''' away. location is used only to resolve a non-numeric getforestat index against its own
    ''' worksheet.
    ''' </summary>
    Function constructMRFunction(ByRef stringmap As StringMap, ByRef location As Excel.Range) As String


        ' The helper calls build this up in place, so they must take it ByRef for their changes to
        ' reach the returned value.
        Dim MRFormula As String
        ' args is passed with each addArgument call and reset to Nothing before every one of them.
        ' This method never reads it.
        Dim args As Object
        Dim arg As String


        MRFormula = ""
        ' Only the getforestat range case (index 12) sets this. It makes the final step put the
        ' whole result in parentheses.
        Dim wrapInParentheses As Boolean = False


        Dim distname As String
        ' Stays Nothing except in getforestat case 58. A non-Nothing value makes the final step
        ' subtract it from the whole formula.
        Dim shift As Object = Nothing
        ' A type that matches no case falls through the whole Select, so MRFormula is still empty
        ' when the finishing steps after it run.
        distname = stringmap.findElement("type").ToString
        Select Case distname

            'CB distributions
            Case "beta"
                ' The order of the addArgument calls fixes argument positions, so the target
                ' function gets alpha first and beta second.
                initFormula(MRFormula, prefixname & "Beta")
                args = Nothing
                arg = stringmap.findElement("alpha").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("beta").ToString
                addArgument(MRFormula, args, arg)

            Case "beta2"

                ' beta2 yields the four-argument form, with the min and max bounds following the
                ' two shape parameters.
                initFormula(MRFormula, prefixname & "Beta4")
                args = Nothing
                arg = stringmap.findElement("alpha").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("beta").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("min").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("max").ToString
                addArgument(MRFormula, args, arg)

            Case "betapert"
                ' Arguments go in min, likeliest, max order. The triangular case further down uses
                ' the same three keys in the same order.
                initFormula(MRFormula, prefixname & "Pert")
                args = Nothing
                arg = stringmap.findElement("min").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("likeliest").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("max").ToString
                addArgument(MRFormula, args, arg)

            Case "binomial"
                initFormula(MRFormula, prefixname & "Binomial")
                args = Nothing
                arg = stringmap.findElement("trials").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("probability").ToString
                addArgument(MRFormula, args, arg)

            Case "discruniform"
                initFormula(MRFormula, prefixname & "DUniform")

                ' Each bound may be a plain number or the text of a cell reference.
                dim min as string= stringmap.findElement("min").ToString
                dim max as string = stringmap.findElement("max").ToString
                dim wb as string = excelData.getInputWorkbook.Name.ToString
                dim ws as string = excelData.getCurrentWorksheet.Name.ToString
                ' A non-numeric bound is taken as a reference and replaced with the raw content of
                ' that cell, read from the input workbook and the current worksheet rather than
                ' from location. For example, "B3" becomes whatever B3 holds, while "1" stays "1".
                if not ( isnumeric(min) ) then
                    min = getRawCellContent(wb, ws, min)
                end if

                if not ( isnumeric(max) ) then
                    max = getRawCellContent(wb, ws, max)
                end if

                args = Nothing
                ' createValuesArray combines both bounds into a single argument, so DUniform
                ' receives one argument here, not two.
                arg=createValuesArray(min,max)
                addArgument(MRFormula, args, arg)


            Case "exponential"
                initFormula(MRFormula, prefixname & "Expon")

                args = Nothing
                ' The rate becomes a reciprocal expression that the worksheet evaluates. A rate of
                ' 0.5 gives "1/0.5", which is 2, and a reference such as C4 gives "1/C4".
                arg= "1/" & stringmap.findElement("rate").ToString
                addArgument(MRFormula, args, arg)

            Case "gamma"
                initFormula(MRFormula, prefixname & "Gamma")

                args = Nothing
                arg = stringmap.findElement("shape").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFormula, args, arg)

            Case "geometric"
                initFormula(MRFormula, prefixname & "Geometric")

                args = Nothing
                arg = stringmap.findElement("probability").ToString
                addArgument(MRFormula, args, arg)

            Case "hypergeometric2"
                ' This variant passes the success count straight through as the first of three
                ' arguments: success, trials, pop.
                initFormula(MRFormula, prefixname & "Hypergeo")

                args = Nothing
                arg = stringmap.findElement("success").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("trials").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("pop").ToString
                addArgument(MRFormula, args, arg)

            Case "hypergeometric"
                initFormula(MRFormula, prefixname & "Hypergeo")

                args = Nothing
                ' This variant turns a probability into a success count by multiplying it by the
                ' population. For example, prob 0.3 and pop 50 give "0.3*50", which is 15, so the
                ' call then matches the hypergeometric2 form.
                arg = stringmap.findElement("prob").ToString & "*" & stringmap.findElement("pop").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("trials").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("pop").ToString
                addArgument(MRFormula, args, arg)

            Case "logistic"
                initFormula(MRFormula, prefixname & "Logistic")

                args = Nothing
                arg = stringmap.findElement("mean").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFormula, args, arg)

            Case "lognormal"
                initFormula(MRFormula, prefixname & "Lognormal")

                args = Nothing
                arg = stringmap.findElement("mean").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("stddev").ToString
                addArgument(MRFormula, args, arg)

            Case "lognormal2"
                ' Reads the same mean and stddev keys as lognormal but targets LognormalE.
                initFormula(MRFormula, prefixname & "LognormalE")

                args = Nothing
                arg = stringmap.findElement("mean").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("stddev").ToString
                addArgument(MRFormula, args, arg)

            Case "maxextreme"
                initFormula(MRFormula, prefixname & "ExtValueMax")

                args = Nothing
                ' likeliest comes first and scale second. minextreme below follows the same order.
                arg = stringmap.findElement("likeliest").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing

                arg = stringmap.findElement("scale").ToString
                addArgument(MRFormula, args, arg)

            Case "minextreme"
                initFormula(MRFormula, prefixname & "ExtValueMin")

                args = Nothing
                arg = stringmap.findElement("likeliest").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFormula, args, arg)

            Case "negbinomial"
                initFormula(MRFormula, prefixname & "NegBin")

                args = Nothing
                arg = stringmap.findElement("shape").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("probability").ToString
                addArgument(MRFormula, args, arg)

            Case "normal"
                initFormula(MRFormula, prefixname & "Normal")

                args = Nothing
                arg = stringmap.findElement("mean").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("stddev").ToString
                addArgument(MRFormula, args, arg)

            Case "pareto"
                initFormula(MRFormula, prefixname & "Pareto")

                args = Nothing
                arg = stringmap.findElement("shape").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("location").ToString
                addArgument(MRFormula, args, arg)

            Case "poisson"
                initFormula(MRFormula, prefixname & "Poisson")

                args = Nothing
                arg = stringmap.findElement("rate").ToString
                addArgument(MRFormula, args, arg)

            Case "student"
                ' Student3 receives three arguments: midpoint, a rescaled scale, and the degrees
                ' of freedom.
                initFormula(MRFormula, prefixname & "Student3")

                args = Nothing
                arg = stringmap.findElement("midpoint").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                ' The scale is multiplied by the square root of deg/(deg-2). For example, scale 2
                ' and deg 5 give "2*(5/(5-2))^(1/2)", about 2.582. deg is inserted as text three
                ' times, so a reference is evaluated in the worksheet, and a deg of 2 divides by
                ' zero there.
                arg = stringmap.findElement("scale").ToString & "*(" & stringmap.findElement("deg").ToString & _
                    "/(" & stringmap.findElement("deg").ToString & "-2))^(1/2)"
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("deg").ToString
                addArgument(MRFormula, args, arg)

            Case "triangular"
                initFormula(MRFormula, prefixname & "Triangle")

                args = Nothing
                arg = stringmap.findElement("min").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("likeliest").ToString
                addArgument(MRFormula, args, arg)

                args = Nothing
                arg = stringmap.findElement("max").ToString
                addArgument(MRFormula, args, arg)

            Case "uniform"
                initFormula(MRFormula, prefixname & "Uniform")

                args = Nothing
                arg = stringmap.findElement("min").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("max").ToString
                addArgument(MRFormula, args, arg)

            Case "weibull"
                initFormula(MRFormula, prefixname & "Weibull")

                args = Nothing
                arg = stringmap.findElement("shape").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFormula, args, arg)

            Case "yesno"
                ' yesno maps to a one-argument Bernoulli call that takes the probability.
                initFormula(MRFormula, prefixname & "Bernoulli")

                args = Nothing
                arg = stringmap.findElement("probability").ToString
                addArgument(MRFormula, args, arg)

                'RV functions
            Case "getassumper"
                ' The first argument is a distribution expression built by constructMRDistObj from
                ' the same stringmap. The percentile follows as a fraction, so percent 90 becomes
                ' "90/100", which is 0.9.
                initFormula(MRFormula, prefixname & "Simulate")
                dim distobj as string = constructMRDistObj(stringmap)
                args = Nothing
                addArgument(MRFormula, args, distobj)
                args = Nothing
                arg = stringmap.findElement("percent").ToString & "/100"
                addArgument(MRFormula, args, arg)


            Case "getcertainty"
                ' The forecast and the threshold value are passed through unchanged, in that
                ' order.
                initFormula(MRFormula, prefixname & "SimProbability")

                args = Nothing
                arg = stringmap.findElement("fore").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                arg = stringmap.findElement("value").ToString
                addArgument(MRFormula, args, arg)

            Case "getforepercent"
                initFormula(MRFormula, prefixname & "SimPercentile")

                args = Nothing
                arg = stringmap.findElement("fore").ToString
                addArgument(MRFormula, args, arg)
                args = Nothing
                ' The same percent-to-fraction rewrite as in getassumper: 95 becomes "95/100".
                arg = stringmap.findElement("percent").ToString & "/100"
                addArgument(MRFormula, args, arg)

            Case "iterations"
                ' Only the function name is set here, with no arguments, so the finishing steps
                ' close an empty argument list.
                initFormula(MRFormula, prefixname & "CurrentSim")

            Case "getforestat"

                Dim index As String
                ' A numeric index is used as given. Any other index is taken as a reference on
                ' location's worksheet, and that cell's value is turned to text. For example, "D2"
                ' holding 5 becomes "5" and selects SimStdev.
                index = stringmap.findElement("index").ToString
                If Not (IsNumeric(index)) Then
                    index = location.Worksheet.Range(index).Value.ToString
                End If
                ' The match is on text, so an index such as "02" passes IsNumeric but matches no
                ' case. Unlisted indexes, such as 3 or 4, also leave MRFormula empty.
                Select Case index

                    Case "1" 'current sample
                        ' CurrentSample is the only statistic that takes no range argument.
                        initFormula(MRFormula, prefixname & "CurrentSample")

                    Case "2" 'mean
                        ' Indexes 2 to 11 each produce a one-argument call on the forecast range.
                        ' Only the function name differs between them.
                        initFormula(MRFormula, prefixname & "SimMean")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                    Case "5" 'stdev
                        initFormula(MRFormula, prefixname & "SimStdev")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                    Case "6" 'variance
                        initFormula(MRFormula, prefixname & "SimVariance")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                    Case "7" 'skewness
                        initFormula(MRFormula, prefixname & "SimSkewness")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                    Case "8" 'kurtosis
                        initFormula(MRFormula, prefixname & "SimKurtosis")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                    Case "9" 'coefficent of variablity
                        initFormula(MRFormula, prefixname & "SimCofV")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                    Case "10" 'min
                        initFormula(MRFormula, prefixname & "SimMin")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                    Case "11" 'max
                        initFormula(MRFormula, prefixname & "SimMax")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                    Case "12" 'range
                        initFormula(MRFormula, prefixname & "SimMax")

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)

                        ' The SimMax call is closed before "-SimMin(" is appended, so the result
                        ' reads as SimMax(range)-SimMin(range). wrapInParentheses has it wrapped in
                        ' parentheses at the end.
                        cleanupFormula(MRFormula)
                        MRFormula = MRFormula & "-" & prefixname & "SimMin("

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        ' The final cleanupFormula after the Select finishes the SimMin call. The
                        ' outer parentheses keep the difference a single term wherever this text
                        ' is placed inside a larger expression.
                        wrapInParentheses = True


                    Case "50" 'six sigma Cp
                        initFormula(MRFormula, prefixname & "SixSigmaCp")
                        ' This is the only branch that activates the current worksheet before
                        ' calling the add-in. The later add-in branches run against whichever
                        ' sheet is active at that moment.
                        excelData.getCurrentWorksheet.Activate()
                        ' xlApp.Run calls the add-in's GetFore macro with the range text and a
                        ' numeric code. The returned Object is converted with CStr and inserted as
                        ' a literal, so the formula carries a value fixed at conversion time, not
                        ' a live reference.
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)

                    Case "51" 'Six Sigma Cpk lower
                        ' The lower variant fetches only the code 20 value (mean) and passes
                        ' range, mean.
                        initFormula(MRFormula, prefixname & "SixSigmaCpkLower")
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)

                    Case "52" 'six sigma cpk upper
                        ' The upper variant fetches only the code 21 value (stddev) and passes
                        ' range, stddev.
                        initFormula(MRFormula, prefixname & "SixSigmaCpkUpper")
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)


                    Case "53" 'six sigma cpk
                        initFormula(MRFormula, prefixname & "SixSigmaCpk")
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)

                    Case "54" 'six sigma cpm
                        ' Cpm fetches three add-in values, for codes 20, 21 and 22, and passes
                        ' them after the range in that order.
                        initFormula(MRFormula, prefixname & "SixSigmaCpm")
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        Dim target As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 22)
                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(target)
                        addArgument(MRFormula, args, arg)

                    Case "55" 'six sigma Z lower
                        ' The Z lower call takes the range and the code 20 value. The Z upper call
                        ' below takes the range and the code 21 value.
                        initFormula(MRFormula, prefixname & "SixSigmaZlower")
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)

                    Case "56" 'six sigma Z upper
                        initFormula(MRFormula, prefixname & "SixSigmaZupper")
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)

                    Case "57" 'six sigma expected defects normal
                        ' The leading "-" placed before the function name negates the whole call.
                        ' Its arguments are the literals 0 and 1, then the sum built below.
                        initFormula(MRFormula, "-" & prefixname & "eNormal")

                        'find stdev for the normal shift

                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)


                        'setup mean for the normal dist
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)

                        args = Nothing
                        arg = "0"
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = "1"
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        ' The third argument is a sum of two nested calls written inline, with argSeparator
                        ' separating their arguments. Each call gets the range, one add-in value
                        ' and a trailing 0.
                        arg = prefixname & "SixSigmaProbDefectShiftLower(" + stringmap.findElement("range").ToString + argSeparator + CStr(mean) + argSeparator + "0)" + "+" + prefixname & "SixSigmaProbDefectShiftUpper(" + stringmap.findElement("range").ToString + argSeparator + CStr(stddev) + argSeparator + "0)"
                        addArgument(MRFormula, args, arg)


                    Case "58" 'six sigma expected defects normal 1 - sided

                        ' This branch builds the same three arguments as case 57 but without the
                        ' leading minus. The shift fetched afterwards is subtracted from the
                        ' finished formula at the end.
                        initFormula(MRFormula, prefixname & "Normal")

                        'find stdev for the normal shift

                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)

                        'setup mean for the normal dist
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)

                        args = Nothing
                        arg = "0"
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = "1"
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = prefixname & "SixSigmaProbDefectShiftLower(" + stringmap.findElement("range").ToString + argSeparator + CStr(mean) + argSeparator + "0)" + "+" + prefixname & "SixSigmaProbDefectShiftUpper(" + stringmap.findElement("range").ToString + argSeparator + CStr(stddev) + argSeparator + "0)"
                        addArgument(MRFormula, args, arg)

                        ' GetRunPrefs is run with code 54, and its result becomes shift. The end
                        ' of the method then produces "(F-shift)". For example, a shift of 1.5
                        ' turns formula F into "(F-1.5)".
                        shift = xlApp.Run("'CBDevKit.xla'!cb.GetRunPrefs", 54)

                    Case "59" 'six sigma probability of defect shift lower

                        ' Arguments are the range, the code 20 value from the add-in, and a
                        ' literal 0 as the last argument.
                        initFormula(MRFormula, prefixname & "SixSigmaProbDefectShiftLower")

                        'setup mean for the ProbDefectShiftLower
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = "0"
                        addArgument(MRFormula, args, arg)

                    Case "60" 'six sigma probability of defect shift upper

                        ' This mirrors case 59, but the second argument is the code 21 value
                        ' instead of code 20.
                        initFormula(MRFormula, prefixname & "SixSigmaProbDefectShiftUpper")

                        'setup the stddev for the ProbDefectShiftUpper
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = "0"
                        addArgument(MRFormula, args, arg)

                        'six sigma probability of defect shift
                    Case "61"
                        ' This combines cases 59 and 60: range, code 20 value, code 21 value, then
                        ' 0.
                        initFormula(MRFormula, prefixname & "SixSigmaProbDefectShift")

                        'Get mean and stdev
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)

                        'add the range, mean, stdev and a target = 0
                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = "0"
                        addArgument(MRFormula, args, arg)


                        'six sigma defect shift ppm
                    Case "62"

                        ' Cases 62, 63 and 64 repeat the argument layouts of cases 59, 60 and 61,
                        ' but under the PPM function names.
                        initFormula(MRFormula, prefixname & "SixSigmaDefectShiftPPMLower")

                        'setup mean for the DefectShiftPPMLower
                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = "0"
                        addArgument(MRFormula, args, arg)

                    Case "63"

                        ' Same layout as case 60: range, code 21 value, then 0.
                        initFormula(MRFormula, prefixname & "SixSigmaDefectShiftPPMUpper")

                        'setup the stddev for the DefectShiftPPMUpper
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = "0"
                        addArgument(MRFormula, args, arg)

                    Case "64"

                        ' Same layout as case 61: range, both add-in values, then 0.
                        initFormula(MRFormula, prefixname & "SixSigmaDefectShiftPPM")

                        Dim mean As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        Dim stddev As Object = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)

                        args = Nothing
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(mean)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = CStr(stddev)
                        addArgument(MRFormula, args, arg)
                        args = Nothing
                        arg = "0"
                        addArgument(MRFormula, args, arg)


                End Select

        End Select
        ' A separator is appended for every type, including unmatched ones, before addMRShift sees
        ' the formula. cleanupFormula runs after both, so it deals with whatever trailing
        ' separator or open call is left.
        MRFormula = MRFormula & argSeparator

        ' Runs for every type, after the branch's own arguments, so anything it adds comes after
        ' those arguments.
        addMRShift(MRFormula, stringmap)

        cleanupFormula(MRFormula)

        ' Only case 58 sets shift and only case 12 sets wrapInParentheses, so at most one of the
        ' two wrappings applies. Either way the result is enclosed in one pair of parentheses.
        If (shift IsNot Nothing) Then
            MRFormula = "(" & MRFormula & "-" & CStr(shift) & ")"
        Else
            If (wrapInParentheses) Then
                MRFormula = "(" & MRFormula & ")"
            End If
        End If

        ' For an unmatched type or getforestat index, this returns whatever the finishing steps
        ' made of the lone separator.
        Return MRFormula

    End Function


End Class
