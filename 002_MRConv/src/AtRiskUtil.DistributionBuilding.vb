' Turns the key/value description of one distribution, statistic or time series, held in a
' StringMap, into the text of one spreadsheet function call. constructMRDistribution picks a
' function name from the "type" key and appends arguments read from other keys, sometimes combined
' into arithmetic text. Nested sub-expressions come from constructMRFunctions, which gets the same
' correlation and copula maps. After the type-specific part, a fixed tail adds correlation or
' copula text, bounds, shift and static options, runs cleanupformula and reshapes time-series
' text. "makeinput" returns before that tail and "deleted" returns an empty string after it.
Imports MRMiscCode
Imports MSExcel = Microsoft.Office.Interop.Excel

Partial Public Class AtRiskUtil

    ''' <summary>
    ''' Builds and returns the formula text for the element described by stringmap. Arguments are
    ''' positional, so the order of the add calls in each branch is the order the target function
    ''' receives them. For example, johnsonsb sends a then b, while johnsonsu sends b then a. A type
    ''' with no matching Case leaves formula empty, but the shared tail still runs on it. tempMap is
    ''' used only by the GetSixSigma branches. correlationmap and copulamap are used by the tail and
    ''' by constructMRFunctions for nested expressions.
    ''' </summary>
    Public Function constructMRDistribution(ByRef stringmap As StringMap, ByRef correlationmap As StringMap, ByRef copulamap As CopulaMap, ByRef location As MSExcel.Range, ByVal tempMap As StringMap) As String
        ' Starts empty. initFormula and the add helpers extend this same variable, and the
        ' branches never reassign it except in meantruncp's conditions and the final wrapping.
        Dim formula As String = ""
        Dim strng As String
        ' Declared as Object because findElement can return Nothing, which several branches test
        ' with IsNothing before calling ToString.
        Dim param1var, param2var As Object

        Dim distype As String
        ' The type value selects the branch below. The same key is read again near the end for the
        ' "deleted" and parenthesis checks, so these two reads must agree.
        distype = stringmap.findElement("type").ToString
        Select Case distype
            ' Emits the input function with no arguments in this branch. Any further text comes
            ' from the shared tail.
            Case "collect"
                initFormula(formula, prefixname + "Input")
            ' Four optional arguments are added in a fixed order. The literal empty string keeps
            ' outputrange and outputpos in the third and fourth positions even though nothing is
            ' supplied for the second.
            Case "output"
                initFormula(formula, prefixname + "Output")
                addOptionalArgument(formula, Nothing, stringmap.findElement("outputname"))
                addOptionalArgument(formula, Nothing, "")
                addOptionalArgument(formula, Nothing, stringmap.findElement("outputrange"))
                addOptionalArgument(formula, Nothing, stringmap.findElement("outputpos"))
            ' Most distribution branches from here copy named keys directly into positional
            ' arguments. Because ToString is called on each findElement result without a check,
            ' every key a branch reads must be present in stringmap.
            Case "beta"
                initFormula(formula, prefixname + "Beta")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)
            Case "expon"
                initFormula(formula, prefixname + "Expon")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString)
            Case "binomial"
                initFormula(formula, prefixname + "Binomial")
                addArgument(formula, Nothing, stringmap.findElement("n").ToString)
                addArgument(formula, Nothing, stringmap.findElement("p").ToString)
            ' The second argument is read from the key "rho", so the converter feeding this map
            ' must store that parameter under that name.
            Case "normal"
                initFormula(formula, prefixname + "Normal")
                addArgument(formula, Nothing, stringmap.findElement("mu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("rho").ToString)
            Case "chisq"
                initFormula(formula, prefixname + "ChiSq")
                addArgument(formula, Nothing, stringmap.findElement("nu").ToString)
            Case "erf"
                initFormula(formula, prefixname + "Erf")
                addArgument(formula, Nothing, stringmap.findElement("h").ToString)
            Case "erlang"
                initFormula(formula, prefixname + "Erlang")
                addArgument(formula, Nothing, stringmap.findElement("m").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)
            Case "gamma"
                initFormula(formula, prefixname + "Gamma")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)
            Case "geometric"
                initFormula(formula, prefixname + "Geometric")
                addArgument(formula, Nothing, stringmap.findElement("p").ToString)
            Case "hypergeo"
                initFormula(formula, prefixname + "Hypergeo")
                addArgument(formula, Nothing, stringmap.findElement("n").ToString)
                addArgument(formula, Nothing, stringmap.findElement("D").ToString)
                addArgument(formula, Nothing, stringmap.findElement("M").ToString)
            ' "extvalue" maps to the Max form of the extreme-value function; "extvaluemin" further
            ' down maps to the Min form with the same a, b key order.
            Case "extvalue"
                initFormula(formula, prefixname + "ExtValueMax")
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
            Case "invgauss"
                initFormula(formula, prefixname + "InvGauss")
                addArgument(formula, Nothing, stringmap.findElement("mu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("lambda").ToString)
            Case "logistic"
                initFormula(formula, prefixname + "Logistic")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)

            Case "lognorm"
                initFormula(formula, prefixname + "Lognormal")
                addArgument(formula, Nothing, stringmap.findElement("mu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("sigma").ToString)

            ' Each plain and D-suffixed pair shares one emitter and differs only in the final
            ' Boolean. All three percentile-alternative families pass 3 as the fourth argument.
            Case "lognormalt"
                emitPercentileAlt(formula, "LognormalAlt6", stringmap, 3, False)
            Case "lognormaltD"
                emitPercentileAlt(formula, "LognormalAlt6", stringmap, 3, True)

            ' emitThreePointAlt receives both the plain and the Alt function names. The emitter,
            ' not this method, chooses between them.
            Case "triangalt"
                emitThreePointAlt(formula, "Triangle", "TriangleAlt", stringmap, False)
            Case "triangaltD"
                emitThreePointAlt(formula, "Triangle", "TriangleAlt", stringmap, True)

            Case "pertalt"
                emitThreePointAlt(formula, "Pert", "PERTAlt", stringmap, False)
            Case "pertaltD"
                emitThreePointAlt(formula, "Pert", "PERTAlt", stringmap, True)

            Case "gammaalt"
                emitPercentileAlt(formula, "GammaAlt", stringmap, 3, False)
            Case "gammaaltD"
                emitPercentileAlt(formula, "GammaAlt", stringmap, 3, True)

            Case "loglogisticalt"
                emitPercentileAlt(formula, "LogLogisticAlt6", stringmap, 3, False)
            Case "loglogisticaltD"
                emitPercentileAlt(formula, "LogLogisticAlt6", stringmap, 3, True)

            ' Two comparisons are sent as six required arguments, each in left, operator, right
            ' order, followed by an optional simulation number.
            Case "jointpr2dim"
                initFormula(formula, prefixname + "SimJointProb")
                addArgument(formula, Nothing, stringmap.findElement("left1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("eq1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("right1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("left2").ToString)
                addArgument(formula, Nothing, stringmap.findElement("eq2").ToString)
                addArgument(formula, Nothing, stringmap.findElement("right2").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' The mean function receives a hand-built AND expression as its first argument instead
            ' of a single range.
            Case "jointprmultidim"
                initFormula(formula, prefixname + "SimMean")

                ' Up to ten entries, condition1 to condition10, are joined inside AND( with the
                ' separator argSeparator. Entries that are blank after TrimStart are skipped. With no
                ' conditions at all, the text becomes AND() followed by the separator.
                formula += "AND("
                For iter As Integer = 1 To 10
                    ' All ten keys condition1 to condition10 are read with ToString, so each must
                    ' exist in the map even when it is blank. TrimStart removes only leading
                    ' spaces; trailing spaces stay in the condition.
                    Dim condition As String = stringmap.findElement("condition" + iter.ToString).ToString
                    condition = condition.TrimStart
                    If condition.Length > 0 Then formula += condition + argSeparator
                Next
                ' remove last comma
                If formula.Chars(formula.Length - 1) = argSeparator Then formula = formula.Remove(formula.Length - 1, 1)
                ' The trailing-separator check looks at one character, so exactly one separator is
                ' removed. For example, conditions A1>0 and B1<5 with a comma separator give
                ' AND(A1>0,B1<5), and then the closing text plus separator lets simnumber follow
                ' as the next argument.
                formula += ")" + argSeparator

                ' Unlike jointpr2dim, simnumber is added as a required argument here, so the key
                ' must be present.
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)

            ' The function name is the unprefixed AND. Each condition is written as bracketed
            ' datasource, operator, bracketed limit. For example, datasource A1:A10, an operator
            ' that ends up as > and limit1 5 give (A1:A10)>(5).
            Case "riskjpvardef"
                initFormula(formula, "AND")
                formula += "(" + stringmap.findElement("datasource").ToString + ")" ' first condition
                ' The operator is copied into a local variable so that RemoveAllDoubleQuotesFromEq
                ' can work on it, and the result is read back from the same variable.
                Dim basic_eq_left As String = stringmap.findElement("eq1").ToString
                ' The operator text passes through RemoveAllDoubleQuotesFromEq before it is
                ' written between the bracketed operands.
                RemoveAllDoubleQuotesFromEq(basic_eq_left)
                formula += basic_eq_left
                formula += "(" + stringmap.findElement("limit1").ToString + ")"
                ' The second condition is added only when eq2 is non-empty. It reuses the same
                ' datasource and starts with the separator argSeparator.
                If stringmap.findElement("eq2").ToString.Length > 0 Then
                    formula += argSeparator
                    formula += "(" + stringmap.findElement("datasource").ToString + ")" ' second condition
                    Dim basic_eq_right As String = stringmap.findElement("eq2").ToString
                    RemoveAllDoubleQuotesFromEq(basic_eq_right)
                    formula += basic_eq_right
                    formula += "(" + stringmap.findElement("limit2").ToString + ")"
                End If

            ' Normal alternative forms are delegated entirely to emitNormalAlt. The Boolean
            ' separates the D-suffixed type from the plain one.
            Case "normalalt"
                emitNormalAlt(formula, stringmap, False)
            Case "normalaltD"
                emitNormalAlt(formula, stringmap, True)
            Case "negbin"
                initFormula(formula, prefixname + "NegBin")
                addArgument(formula, Nothing, stringmap.findElement("s").ToString)
                addArgument(formula, Nothing, stringmap.findElement("p").ToString)
            Case "pareto"
                initFormula(formula, prefixname + "Pareto")
                addArgument(formula, Nothing, stringmap.findElement("theta").ToString)
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
            ' The middle value is read from the key "mostlik". The pert branch below reads "mostl"
            ' instead, so the two keys are not interchangeable.
            Case "triangle"
                initFormula(formula, prefixname + "Triangle")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("mostlik").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
            Case "uniform"
                initFormula(formula, prefixname + "Uniform")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
            Case "weibull"
                initFormula(formula, prefixname + "Weibull")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)
            Case "student"
                initFormula(formula, prefixname + "Student")
                addArgument(formula, Nothing, stringmap.findElement("nu").ToString)
            Case "rayleigh"
                initFormula(formula, prefixname + "Rayleigh")
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
            Case "poisson"
                initFormula(formula, prefixname + "Poisson")
                addArgument(formula, Nothing, stringmap.findElement("lambda").ToString)
            Case "pert"
                initFormula(formula, prefixname + "Pert")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("mostl").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
            Case "pareto2"
                initFormula(formula, prefixname + "Pareto2")
                addArgument(formula, Nothing, stringmap.findElement("p").ToString)
                addArgument(formula, Nothing, stringmap.findElement("q").ToString)
            Case "pearson5"
                initFormula(formula, prefixname + "Pearson5")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)
            Case "pearson6"
                initFormula(formula, prefixname + "Pearson6")
                addArgument(formula, Nothing, stringmap.findElement("alpha1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("alpha2").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)
            ' The four-parameter beta form takes shape parameters first and then the min and max
            ' limits.
            Case "betageneral"
                initFormula(formula, prefixname + "Beta4")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
            Case "lognorm2"
                initFormula(formula, prefixname + "LognormalE")
                addArgument(formula, Nothing, stringmap.findElement("mu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("sigma").ToString)
            ' The step key becomes the third argument of the step-uniform function.
            Case "intuniform"
                initFormula(formula, prefixname + "StepUniform")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
                addArgument(formula, Nothing, stringmap.findElement("step").ToString)
            Case "loglogistic"
                initFormula(formula, prefixname + "Loglogistic")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString)
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString)
            ' cumul, cumuld and general all send min, max, xarray, parray in that order. histogram
            ' sends only min, max and parray.
            Case "cumul"
                initFormula(formula, prefixname + "CumulA")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString)
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString)
            Case "cumuld"
                initFormula(formula, prefixname + "CumulD")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString)
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString)
            Case "discrete"
                initFormula(formula, prefixname + "Discrete")
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString)
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString)

            Case "duniform"
                initFormula(formula, prefixname + "DUniform")
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString)
            Case "general"
                initFormula(formula, prefixname + "Relative")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString)
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString)
            Case "histogram"
                initFormula(formula, prefixname + "Histogram")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString)

            ' johnsonsb sends a before b, and johnsonsu sends b before a. Both start with alpha1
            ' and alpha2.
            Case "johnsonsb"
                initFormula(formula, prefixname + "JohnsonB")
                addArgument(formula, Nothing, stringmap.findElement("alpha1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("alpha2").ToString)
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
            Case "johnsonsu"
                initFormula(formula, prefixname + "JohnsonU")
                addArgument(formula, Nothing, stringmap.findElement("alpha1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("alpha2").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
            Case "bernoulli"
                initFormula(formula, prefixname + "Bernoulli")
                addArgument(formula, Nothing, stringmap.findElement("p").ToString)
            Case "cauchy"
                initFormula(formula, prefixname + "Cauchy")
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
            ' The arguments are ordered a1, b, a2, so the second map key sits between the two
            ' shape values.
            Case "dagum"
                initFormula(formula, prefixname + "Dagum")
                addArgument(formula, Nothing, stringmap.findElement("a1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
                addArgument(formula, Nothing, stringmap.findElement("a2").ToString)
            ' The split-triangle call has six arguments. Literal 0 and 1 surround p, giving min,
            ' mode, max, 0, p, 1.
            Case "doubletriang"
                initFormula(formula, prefixname + "SplitTriangle")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("mode").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
                addArgument(formula, Nothing, "0")
                addArgument(formula, Nothing, stringmap.findElement("p").ToString)
                addArgument(formula, Nothing, "1")
            Case "extvaluemin"
                initFormula(formula, prefixname + "ExtValueMin")
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
            Case "f"
                initFormula(formula, prefixname + "F")
                addArgument(formula, Nothing, stringmap.findElement("x").ToString)
                addArgument(formula, Nothing, stringmap.findElement("y").ToString)
            ' Keys are sent in g, b, a order, not alphabetically.
            Case "fatiguelife"
                initFormula(formula, prefixname + "Fatigue")
                addArgument(formula, Nothing, stringmap.findElement("g").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
            ' The GEV arguments are built as text from a, b and g without Bracketed, so each value
            ' is inserted exactly as stored. For example, a=2, b=3, g=1 gives 3+1, 3/2 and 1/2.
            Case "frechet"
                initFormula(formula, prefixname + "GEV")
                Dim b As String
                Dim a As String
                b = stringmap.findElement("b").ToString
                a = stringmap.findElement("a").ToString
                addArgument(formula, Nothing, b + "+" + stringmap.findElement("g").ToString)
                addArgument(formula, Nothing, b + "/" + a)
                addArgument(formula, Nothing, "1/" + a)
            Case "hypsecant"
                initFormula(formula, prefixname + "HS")
                addArgument(formula, Nothing, stringmap.findElement("g").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
            Case "kumaraswamy"
                initFormula(formula, prefixname + "Kumaraswamy4")
                addArgument(formula, Nothing, stringmap.findElement("a1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("a2").ToString)
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
            Case "laplace"
                initFormula(formula, prefixname + "Laplace")
                addArgument(formula, Nothing, stringmap.findElement("m").ToString)
                addArgument(formula, Nothing, stringmap.findElement("s").ToString)
            Case "levy"
                initFormula(formula, prefixname + "Levy")
                addArgument(formula, Nothing, stringmap.findElement("c").ToString)
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
            Case "reciprocal"
                initFormula(formula, prefixname + "Reciprocal")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
            ' P and Q are turned into fractions by appending /100 as text. For example, P of 10
            ' becomes the argument 10/100, which evaluates to 0.1.
            Case "trigen"
                initFormula(formula, prefixname + "TriangleAlt")
                addArgument(formula, Nothing, stringmap.findElement("a").ToString)
                addArgument(formula, Nothing, stringmap.findElement("b").ToString)
                addArgument(formula, Nothing, stringmap.findElement("c").ToString)
                addArgument(formula, Nothing, stringmap.findElement("P").ToString + "/100")
                addArgument(formula, Nothing, stringmap.findElement("Q").ToString + "/100")
            ' The base value becomes the middle argument of a triangle call, between min and max.
            Case "vary"
                initFormula(formula, prefixname + "Triangle")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString)
                addArgument(formula, Nothing, stringmap.findElement("base").ToString)
                addArgument(formula, Nothing, stringmap.findElement("max").ToString)
            ' The simulation-statistic branches that follow send location and then, where present,
            ' optional simnumber. The exceptions are meantruncp and the six-sigma branches, which
            ' add simnumber as a required argument.
            Case "stddev"
                initFormula(formula, prefixname + "SimStdev")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "mean"
                initFormula(formula, prefixname + "SimMean")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' Each bound is trimmed and converted only when it is non-empty. A converted value of
            ' "-1" is treated the same as an absent bound.
            Case "meantruncp"
                Dim lbound As String = Trim(stringmap.findElement("truncPLower"))
                Dim ubound As String = Trim(stringmap.findElement("truncPUpper"))
                Dim perLower As String = ""
                Dim perUpper As String = ""
                If lbound.Length > 0 Then perLower = convertPercentageToString(lbound)
                If ubound.Length > 0 Then perUpper = convertPercentageToString(ubound)
                If perLower = "-1" Then perLower = ""
                If perUpper = "-1" Then perUpper = ""
                ' Only a one-sided truncation produces a formula. Upper-only gives SimTVARp with
                ' the upper value. Lower-only gives SimCVARp with "1-" in front of the lower
                ' value, so a lower value of 0.05 becomes 1-0.05. A truncation on both sides or on
                ' neither is not converted and does not reach this point.
                If perLower.Length = 0 And perUpper.Length > 0 Then
                    initFormula(formula, prefixname + "SimTVARp")
                    addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                    addArgument(formula, Nothing, perUpper)
                ElseIf perUpper.Length = 0 And perLower.Length > 0 Then
                    initFormula(formula, prefixname + "SimCVARp")
                    addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                    addArgument(formula, Nothing, "1-" + perLower)
                End If
                ' These two keys are cleared after the formula text is chosen, before the shared
                ' tail below reads stringmap again.
                stringmap.ClearElement("lBoundP")
                stringmap.ClearElement("rBoundP")

            ' Confidence level and the islower flag are passed through unchanged after location.
            Case "cimean"
                initFormula(formula, prefixname + "PrecisionMeanCI")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("confidence").ToString)
                addArgument(formula, Nothing, stringmap.findElement("islower").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "min"
                initFormula(formula, prefixname + "SimMin")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "mode"
                initFormula(formula, prefixname + "SimMode")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "max"
                initFormula(formula, prefixname + "SimMax")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "kurtosis"
                initFormula(formula, prefixname + "SimKurtosis")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "variance"
                initFormula(formula, prefixname + "SimVariance")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "skewness"
                initFormula(formula, prefixname + "SimSkewness")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' "targetD" and "xtoq" emit the same D-suffixed probability call from the same keys.
            ' "xtop" emits the plain form.
            Case "targetD"
                initFormula(formula, prefixname + "SimProbabilityD")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("targval").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "xtop"
                initFormula(formula, prefixname + "SimProbability")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("targval").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "xtoq"
                initFormula(formula, prefixname + "SimProbabilityD")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("targval").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' "percentile" and "ptox" produce identical text, as do "percentileD" and "qtox". Both
            ' pairs read perval.
            Case "percentile"
                initFormula(formula, prefixname + "SimPercentile")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "percentileD"
                initFormula(formula, prefixname + "SimPercentileD")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "ptox"
                initFormula(formula, prefixname + "SimPercentile")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "qtox"
                initFormula(formula, prefixname + "SimPercentileD")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' Range is written as the max call minus the min call. cleanupformula finishes the max
            ' part before the minus and the second call are appended by hand with prefixname. The
            ' final cleanupformula finishes the min part. Parentheses are added at the end so the
            ' difference stays one operand.
            Case "range"
                initFormula(formula, prefixname + "SimMax")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
                cleanupformula(formula)
                formula += "-" + prefixname + "SimMin("
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' The second argument is an explicit empty string, so the call always carries two
            ' argument positions.
            Case "simtable"
                initFormula(formula, prefixname + "SimTable")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                addArgument(formula, Nothing, "")
            ' The aggregate takes two nested expressions. The first is built from index 1 with
            ' False as the last flag, and the second from index 2 with True. deduct and limit are
            ' read as Objects so that missing keys are allowed.
            Case "comp"
                initFormula(formula, prefixname + "AggregateMC")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, False)
                addArgument(formula, Nothing, strng)
                param1var = stringmap.findElement("deduct")
                param2var = stringmap.findElement("limit")
                Dim deductText As String = ""
                Dim limitText As String = ""
                If Not IsNothing(param1var) Then
                    deductText = param1var.ToString
                    deductText = deductText.Trim
                End If
                If Not IsNothing(param2var) Then
                    limitText = param2var.ToString
                    limitText = limitText.Trim
                End If

                strng = constructMRFunctions(stringmap, 2, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)

                ' Extra arguments appear only when a deductible or a limit is non-blank. For
                ' example, deduct 100 and limit 500 add 0, 500, -(100). Limit 500 alone adds an
                ' empty argument then 500. Neither adds nothing.
                If deductText.Length > 0 Or limitText.Length > 0 Then
                    If deductText.Length > 0 Then
                        addArgument(formula, Nothing, "0")
                    Else
                        addArgument(formula, Nothing, "")
                    End If
                    addArgument(formula, Nothing, limitText)
                    If deductText.Length > 0 Then
                        addArgument(formula, Nothing, "-(" + deductText + ")")
                    End If

                End If
            ' Two nested expressions, both built with True, are spliced at the point value given
            ' as the third argument.
            Case "splice"
                initFormula(formula, prefixname + "Splice")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                strng = constructMRFunctions(stringmap, 2, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, stringmap.findElement("point").ToString)
            ' Each theoretical statistic wraps exactly one nested expression, built from index 1
            ' with True, in the named function.
            Case "theoskew"
                initFormula(formula, prefixname + "Skewness")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
            Case "theostdev"
                initFormula(formula, prefixname + "StDev")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
            Case "theokurt"
                initFormula(formula, prefixname + "Kurtosis")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
            Case "theomax"
                initFormula(formula, prefixname + "Max")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
            Case "theomean"
                initFormula(formula, prefixname + "Mean")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
            Case "theomin"
                initFormula(formula, prefixname + "Min")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
            Case "theovariance"
                initFormula(formula, prefixname + "Variance")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
            ' The percentile form passes perval as is. The D form below passes it as 1- text, so
            ' perval 0.9 becomes 1-0.9. theoptox and theoqtox repeat these two forms.
            Case "theopercentile"
                initFormula(formula, prefixname + "Simulate")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString)
            Case "theopercentileD"
                initFormula(formula, prefixname + "Simulate")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, "1-" + stringmap.findElement("perval").ToString)
            Case "theoptox"
                initFormula(formula, prefixname + "Simulate")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString)
            Case "theoqtox"
                initFormula(formula, prefixname + "Simulate")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, "1-" + stringmap.findElement("perval").ToString)
            ' constructMRFunctions is called twice with identical inputs, so the nested expression
            ' text appears once inside Max and once inside Min. The result is wrapped in
            ' parentheses at the end.
            Case "theorange"
                initFormula(formula, prefixname + "Max")
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                cleanupformula(formula)
                formula += "-" + prefixname + "Min("
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
            ' The probability call takes the target value first, the nested expression second and
            ' a literal 1 third. theoxtop produces the same text.
            Case "theotarget"
                initFormula(formula, prefixname + "Prob")
                addArgument(formula, Nothing, stringmap.findElement("targetval").ToString)
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, "1")
            Case "theotargetd"
                ' "1-" is placed before the function name given to initFormula, so the complement
                ' is part of the call text. Parentheses are added at the end so that, for example,
                ' 2* in front multiplies the whole 1-Prob(...) and not just the 1.
                initFormula(formula, "1-" + prefixname + "Prob")
                addArgument(formula, Nothing, stringmap.findElement("targetval").ToString)
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, "1")
            Case "theoxtop"
                initFormula(formula, prefixname + "Prob")
                addArgument(formula, Nothing, stringmap.findElement("targetval").ToString)
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, "1")
            Case "theoxtoq"
                initFormula(formula, "1-" + prefixname + "Prob")
                addArgument(formula, Nothing, stringmap.findElement("targetval").ToString)
                strng = constructMRFunctions(stringmap, 1, correlationmap, copulamap, True)
                addArgument(formula, Nothing, strng)
                addArgument(formula, Nothing, "1")
            ' The six-sigma branches pass the data reference, then values taken by position from
            ' the GetSixSigma result via extractParameter, then a required simnumber. Lower-only
            ' variants use position 1, upper-only variants use position 2, and both-sided variants
            ' use 1 and 2. cpm also uses 3, the shift-based ones use 4 and the x-bound ones use 5.
            Case "cp"
                initFormula(formula, prefixname + "SixSigmaCp")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "cpk"
                initFormula(formula, prefixname + "SixSigmaCpk")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "cpklower"
                initFormula(formula, prefixname + "SixSigmaCpkLower")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "cpkupper"
                initFormula(formula, prefixname + "SixSigmaCpkUpper")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "cpm"
                initFormula(formula, prefixname + "SixSigmaCpm")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 3).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "dpm"
                initFormula(formula, prefixname + "SixSigmaDefectPPM")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "riskK"
                initFormula(formula, prefixname + "SixSigmaK")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "lowerxbound"
                initFormula(formula, prefixname + "SixSigmaLowerBound")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 5).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "pnc"
                initFormula(formula, prefixname + "SixSigmaProbDefectShift")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 4).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "pnclower"
                initFormula(formula, prefixname + "SixSigmaProbDefectShiftLower")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 4).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "pncupper"
                initFormula(formula, prefixname + "SixSigmaProbDefectShiftUpper")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 4).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "ppmlower"
                initFormula(formula, prefixname + "SixSigmaDefectShiftPPMLower")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 4).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "ppmupper"
                initFormula(formula, prefixname + "SixSigmaDefectShiftPPMUpper")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 4).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "sigmalevel"
                initFormula(formula, prefixname + "SixSigmaSigmaLevel")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 4).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "upperxbound"
                initFormula(formula, prefixname + "SixSigmaUpperBound")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 5).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "yv"
                initFormula(formula, prefixname + "SixSigmaYield")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 4).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "zlower"
                initFormula(formula, prefixname + "SixSigmaZlower")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "zmin"
                initFormula(formula, prefixname + "SixSigmaZmin")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 1).ToString)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            Case "zupper"
                initFormula(formula, prefixname + "SixSigmaZupper")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
                strng = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(strng, 2).ToString)
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString)
            ' Besides emitting the call, this branch sets the class-level flag arr to True. No
            ' other branch in this method sets it.
            Case "correctcorrmat"
                initFormula(formula, prefixname + "ValidCorrmat")
                addArgument(formula, Nothing, stringmap.findElement("mat").ToString)
                arr = True
            ' Current sample and current simulation are emitted with no arguments of their own.
            Case "currentiter"
                initFormula(formula, prefixname + "CurrentSample")
            Case "currentsim"
                initFormula(formula, prefixname + "CurrentSim")

            ' Only inputname and inputunits that are present are added as optional arguments. The
            ' finished call is then added to param and wrapped in parentheses. For example, param
            ' A1*2 gives (input-call+A1*2).
            Case "makeinput"
                initFormula(formula, prefixname + "Input")

                param1var = stringmap.findElement("inputname")
                If Not IsNothing(param1var) Then addOptionalArgument(formula, Nothing, param1var.ToString)
                param1var = stringmap.findElement("inputunits")
                If Not IsNothing(param1var) Then addOptionalArgument(formula, Nothing, param1var.ToString)


                ' The early Return below skips the correlation, copula, bounds, shift, static,
                ' time-series and "deleted" handling. cleanupformula is called here because the
                ' shared tail never runs for this type.
                cleanupformula(formula)
                Return "(" + formula + "+" + stringmap.findElement("param").ToString + ")"
            Case "coeffofvariance"
                initFormula(formula, prefixname + "SimCofV")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))

            ' corrtype must be present because ToString is called on it directly. Only the exact
            ' text "1" gives 1; any other value, including empty, gives 0.
            Case "correl"
                initFormula(formula, prefixname + "SimCorrelation")
                addArgument(formula, Nothing, stringmap.findElement("ref1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("ref2").ToString)

                param1var = stringmap.findElement("corrtype")
                If param1var.ToString = "1" Then
                    addArgument(formula, Nothing, "1")
                Else
                    addArgument(formula, Nothing, "0")
                End If
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))


            Case "data"
                initFormula(formula, prefixname + "SimValue")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("sample").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "meanabsdev"
                initFormula(formula, prefixname + "SimMeanDeviation")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "stderrofmean"
                initFormula(formula, prefixname + "SimMSE")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' "target" reads its threshold from the key "value", while xtop and targetD read
            ' "targval" for the same probability function.
            Case "target"
                initFormula(formula, prefixname + "SimProbability")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString)
                addArgument(formula, Nothing, stringmap.findElement("value").ToString)
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' correltype "1" selects the unprefixed worksheet CORREL, and any other present value
            ' selects the rank-correlation function. If the key is missing, no call is started and
            ' formula reaches the shared tail empty.
            Case "datacorrel"
                param1var = stringmap.findElement("correltype")
                If Not IsNothing(param1var) Then
                    If param1var.ToString = "1" Then
                        initFormula(formula, "CORREL")
                    Else
                        initFormula(formula, prefixname + "Spearman")
                    End If
                    addArgument(formula, Nothing, stringmap.findElement("range1").ToString)
                    addArgument(formula, Nothing, stringmap.findElement("range2").ToString)
                End If
            Case "resample"
                initFormula(formula, prefixname + "Sample")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
            ' Moving-average branches pass the initial error through StandardizedNoise together
            ' with tsSigma, instead of sending tsE0 unchanged.
            Case "tsMA1"
                initFormula(formula, prefixname + "TimeMA1")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsSigma").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsB").ToString)
                addArgument(formula, Nothing, StandardizedNoise(stringmap.findElement("tsE0").ToString, stringmap.findElement("tsSigma").ToString))
                addTimeSeriesTail(formula, stringmap)
            Case "tsBMMR" 'Brackets are consumed as the unchanged formula is re-printed with brackets.
                'Need to extract parameter values then add brackets before re-inserting value into the formula.
                Dim ts_sigma As String = Bracketed(stringmap.findElement("tsSigma").ToString)
                Dim ts_alpha As String = Bracketed(stringmap.findElement("tsAlpha").ToString)

                initFormula(formula, prefixname + "TimeAR1")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, ts_sigma + "*SQRT((1-EXP(-2*" + ts_alpha + "))/(2*" + ts_alpha + "))")
                addArgument(formula, Nothing, "EXP(-" + ts_alpha + ")")
                addArgument(formula, Nothing, stringmap.findElement("tsY0").ToString)
                addTimeSeriesTail(formula, stringmap)
            Case "tsAR1"
                initFormula(formula, prefixname + "TimeAR1")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsSigma").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsA").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsY0").ToString)
                addTimeSeriesTail(formula, stringmap)
            ' The two lagged starting values are sent as tsY0 then tsYm1, after the two
            ' autoregressive coefficients.
            Case "tsAR2"
                initFormula(formula, prefixname + "TimeAR2")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsSigma").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsA1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsA2").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsY0").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsYm1").ToString)
                addTimeSeriesTail(formula, stringmap)
            Case "tsMA2"
                initFormula(formula, prefixname + "TimeMA2")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsSigma").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsB1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsB2").ToString)
                addArgument(formula, Nothing, StandardizedNoise(stringmap.findElement("tsE0").ToString, stringmap.findElement("tsSigma").ToString))
                addArgument(formula, Nothing, StandardizedNoise(stringmap.findElement("tsEm1").ToString, stringmap.findElement("tsSigma").ToString))
                addTimeSeriesTail(formula, stringmap)
            ' Here tsE0 is sent unchanged, unlike the MA branches that standardize it with
            ' StandardizedNoise.
            Case "tsARMA11"
                initFormula(formula, prefixname + "TimeARMA")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsSigma").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsA").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsB").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsE0").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsY0").ToString)
                addTimeSeriesTail(formula, stringmap)
            ' GARCH, ARCH and APARCH map their keys directly. tsOmega follows tsMu, and the
            ' starting values come last, ending with tsY0.
            Case "tsGARCH11"
                initFormula(formula, prefixname + "TimeGARCH")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsOmega").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsA").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsB").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsSigma0").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsY0").ToString)
                addTimeSeriesTail(formula, stringmap)
            Case "tsARCH1"
                initFormula(formula, prefixname + "TimeARCH")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsOmega").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsA").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsY0").ToString)
                addTimeSeriesTail(formula, stringmap)
            Case "tsAPARCH11"
                initFormula(formula, prefixname + "TimeAPARCH")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsOmega").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsDelta").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsGamma").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsA").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsB").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsSigma0").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsY0").ToString)
                addTimeSeriesTail(formula, stringmap)
            Case "tsEGARCH11"

                ' The product of A and Gamma is built once and used in both the second and fourth
                ' arguments.
                Dim agamma As String = Bracketed(stringmap.findElement("tsA").ToString) + "*" + Bracketed(stringmap.findElement("tsGamma").ToString)

                initFormula(formula, prefixname + "TimeEGARCH")
                addArgument(formula, Nothing, stringmap.findElement("tsMu").ToString)
                ' The constant term is omega + A*Gamma*(2/PI()-SQRT(2/PI())). The bracket
                ' evaluates to about 0.6366-0.7979=-0.1613, so omega 0.2, A 0.1 and Gamma 0.5 give
                ' about 0.2-0.0081=0.1919.
                addArgument(formula, Nothing, Bracketed(stringmap.findElement("tsOmega").ToString) + "+" + agamma + "*(2/PI()-SQRT(2/PI()))")
                addArgument(formula, Nothing, Bracketed(stringmap.findElement("tsTheta").ToString) + "/" + Bracketed(stringmap.findElement("tsGamma").ToString))
                addArgument(formula, Nothing, agamma)
                addArgument(formula, Nothing, stringmap.findElement("tsB").ToString)
                addArgument(formula, Nothing, stringmap.findElement("tsSigma0").ToString)
                ' The last parameter argument is the standardized start (Y0-Mu)/Sigma0. For
                ' example, Y0 1.2, Mu 1 and Sigma0 0.4 give 0.5.
                addArgument(formula, Nothing, "(" + Bracketed(stringmap.findElement("tsY0").ToString) + "-" + Bracketed(stringmap.findElement("tsMu").ToString) + ")/" + Bracketed(stringmap.findElement("tsSigma0").ToString))
                addTimeSeriesTail(formula, stringmap)
            Case "tsGBM"
                ' The drift argument is mu - sigma^2/2. For example, mu 0.1 and sigma 0.2 give
                ' 0.1-0.02=0.08. Sigma itself is sent unchanged as the second argument. This
                ' branch ends with timeSeriesStart instead of addTimeSeriesTail.
                Dim logsigma As String = stringmap.findElement("tsSigma").ToString
                initFormula(formula, prefixname + "TimeGBM")
                addArgument(formula, Nothing, Bracketed(stringmap.findElement("tsMu").ToString) + "-" + Bracketed(logsigma) + "^2/2")
                addArgument(formula, Nothing, logsigma)
                addArgument(formula, Nothing, timeSeriesStart(stringmap))
        End Select

        Dim hasCorrelations As Boolean = False
        Dim hasCopulas As Boolean = False

        ' Correlation text is added before copula text. The two Boolean results decide whether the
        ' separator below stands in for them.
        hasCorrelations = addMRcorrelation(formula, stringmap, correlationmap)
        hasCopulas = addMRcopula(formula, stringmap, copulamap)
        ' When neither addMRcorrelation nor addMRcopula reports added text, the separator argSeparator is
        ' appended in their place. Both are always called, with correlation first.
        If Not hasCorrelations And Not hasCopulas Then
            formula += argSeparator
        End If


        ' Bounds, shift and static options are appended in this order after the correlation,
        ' copula or separator text, so the positions they take in the call depend on that order.
        addMRBounds(formula, stringmap)
        addMRShift(formula, stringmap)
        addMRStatic(formula, stringmap)

        ' Runs once on the combined text, after every optional part has been appended.
        cleanupformula(formula)

        ' Time-series reshaping runs only after cleanup, on the finished call text.
        If IsTimeSeriesType(stringmap) Then
            shapeTimeSeriesFormula(formula, stringmap)
        End If

        ' The "deleted" check comes after the whole tail, so the helpers above still run for that
        ' type before an empty string is returned.
        If Not IsNothing(stringmap.findElement("type")) Then
            If stringmap.findElement("type").ToString = "deleted" Then
                formula = ""
                Return formula
            End If
            ' These four types produce a difference or a leading 1-, so they are parenthesized to
            ' stay one operand when the text is placed inside a larger expression.
            Select Case stringmap.findElement("type").ToString
                Case "range", "theorange", "theotargetd", "theoxtoq"
                    formula = "(" + formula + ")"
            End Select
        End If
        Return formula
    End Function


End Class
