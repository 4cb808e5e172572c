Partial Public Class AtRiskUtil

    ''' <summary>
    ''' Returns True when the formula text r starts with a call to one of the recognised source
    ''' add-in functions, either from the inline patterns below or from one of the five lists. A
    ''' Nothing argument throws at ToUpper rather than returning False.
    ''' </summary>
    Function hasAtRiskC(ByVal r As String) As Boolean
        ' Both the text and every pattern are passed through the same ToUpper. This makes the
        ' match case-insensitive whether Option Compare is Binary or Text, and keeps both sides
        ' consistent under the current culture's casing rules.
        Dim s As String = r.ToUpper
        ' Each pattern is a name followed by "(*". The match is therefore anchored at the start of
        ' s: a leading "=", a space, or a call nested inside another function matches nothing. The
        ' "(" also pins the full name, so a shorter name never captures a longer one. Because of
        ' this, the order of branches does not change the result. When adding a name, note that
        ' "[", "?", "#" and "*" are Like wildcards and would not be taken literally.
        If s Like "RiskOutput(*".ToUpper Then
            ' Reached when s begins with "RISKOUTPUT(". The trailing * also matches zero
            ' characters, so "RiskOutput(" alone is accepted, and so is "RiskOutput()+A1", because
            ' * takes ")+A1". No branch checks the arguments or a closing parenthesis; only the
            ' name and the opening "(" decide the result.
            Return True
        ElseIf s Like "RiskCollect(*".ToUpper Then
            Return True
        ElseIf s Like "RiskBeta(*".ToUpper Then
            Return True
        ElseIf s Like "RiskExpon(*".ToUpper Then
            Return True
        ElseIf s Like "RiskBinomial(*".ToUpper Then
            Return True
        ElseIf s Like "RiskNormal(*".ToUpper Then
            ' For "RiskNormal(0,1)", s is "RISKNORMAL(0,1)" and this branch returns. For
            ' "RiskNormalAlt(5,0.05,...)", the character after "RISKNORMAL" is "A", not "(", so
            ' this pattern fails. The text then reaches the RiskNormalAlt branch further down, and
            ' "RiskNormalAltD(" fails that one in turn at the "D".
            Return True
        ElseIf s Like "RiskChiSq(*".ToUpper Then
            Return True
        ElseIf s Like "RiskErf(*".ToUpper Then
            Return True
        ElseIf s Like "RiskErlang(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGamma(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGammaAlt(*".ToUpper Then
            ' "RISKGAMMAALT(*" needs "(" right after "ALT", so "RiskGammaAltD(" fails it and is
            ' matched only by the next branch. That is why each Alt and AltD name in this chain
            ' carries its own pattern.
            Return True
        ElseIf s Like "RiskGammaAltD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGeomet(*".ToUpper Then
            Return True
        ElseIf s Like "RiskHypergeo(*".ToUpper Then
            Return True
        ElseIf s Like "RiskExtvalue(*".ToUpper Then
            Return True
        ElseIf s Like "RiskInvgauss(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLogistic(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLognorm(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLognormAlt(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLognormAltD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTriangAlt(*".ToUpper Then
            ' "RiskTriangAlt(" is tested before "RiskTriang(" appears in the chain. The plain
            ' pattern would not match it in any case, because "A" sits where that pattern needs
            ' "(", so placing it earlier or later gives the same True.
            Return True
        ElseIf s Like "RiskTriangAltD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLogLogisticAlt(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLogLogisticAltD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskJointProb2Dim(*".ToUpper Then
            Return True
        ElseIf s Like "RiskJPVarDef(*".ToUpper Then
            Return True
        ElseIf s Like "RiskJointProbMultiDim(*".ToUpper Then
            Return True
        ElseIf s Like "RiskNormalAlt(*".ToUpper Then
            Return True
        ElseIf s Like "RiskNormalAltD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskNegbin(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPareto(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTriang(*".ToUpper Then
            Return True
        ElseIf s Like "RiskUniform(*".ToUpper Then
            Return True
        ElseIf s Like "RiskWeibull(*".ToUpper Then
            Return True
        ElseIf s Like "RiskStudent(*".ToUpper Then
            Return True
        ElseIf s Like "RiskRayleigh(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPoisson(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPert(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPertAlt(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPertAltD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPareto2(*".ToUpper Then
            ' Digits in a Like pattern are literal characters, so this branch needs the "2"
            ' exactly. The earlier "RISKPARETO(*" test fails on this text because "2" sits where
            ' it needs "(". "RiskLognorm2(" and "RiskPearson5(" work the same way.
            Return True
        ElseIf s Like "RiskPearson5(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPearson6(*".ToUpper Then
            Return True
        ElseIf s Like "RiskBetaGeneral(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLognorm2(*".ToUpper Then
            Return True
        ElseIf s Like "RiskIntUniform(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLoglogistic(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCumul(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCumulD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskDiscrete(*".ToUpper Then
            Return True
        ElseIf s Like "RiskDuniform(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGeneral(*".ToUpper Then
            Return True
        ElseIf s Like "RiskHistogram(*".ToUpper Or s Like "RiskHistogrm(*".ToUpper Then
            ' Either spelling of the name is accepted here. Or evaluates both Like tests before
            ' deciding, unlike OrElse. Both tests only compare strings, so the result is the same
            ' as two separate ElseIf branches.
            Return True
        ElseIf s Like "RiskJohnsonSB(*".ToUpper Then
            Return True
        ElseIf s Like "RiskJohnsonSU(*".ToUpper Then
            Return True
        ElseIf s Like "RiskBernoulli(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCauchy(*".ToUpper Then
            Return True
        ElseIf s Like "RiskDagum(*".ToUpper Then
            Return True
        ElseIf s Like "RiskDoubleTriang(*".ToUpper Then
            Return True
        ElseIf s Like "RiskExtValueMin(*".ToUpper Then
            Return True
        ElseIf s Like "RiskF(*".ToUpper Then
            ' "RISKF(*" is the shortest name pattern in the chain. "RiskFit(", "RiskFrechet(" and
            ' "RiskFatigueLife(" all fail it, because a letter follows "RISKF" where the pattern
            ' needs "(". Each of them reaches True only through its own branch.
            Return True
        ElseIf s Like "RiskFatigueLife(*".ToUpper Then
            Return True
        ElseIf s Like "RiskFrechet(*".ToUpper Then
            Return True
        ElseIf s Like "RiskHypSecant(*".ToUpper Then
            Return True
        ElseIf s Like "RiskKumaraswamy(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLaplace(*".ToUpper Then
            Return True
        ElseIf s Like "RiskLevy(*".ToUpper Then
            Return True
        ElseIf s Like "RiskReciprocal(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTrigen(*".ToUpper Then
            Return True
        ElseIf s Like "RiskVary(*".ToUpper Then
            Return True
        ElseIf s Like "RiskStdDev(*".ToUpper Then
            Return True
        ElseIf s Like "RiskMean(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCIMean(*".ToUpper Then
            Return True
        ElseIf s Like "RiskKurtosis(*".ToUpper Then
            Return True
        ElseIf s Like "RiskMin(*".ToUpper Then
            Return True
        ElseIf s Like "RiskMode(*".ToUpper Then
            Return True
        ElseIf s Like "RiskMax(*".ToUpper Then
            Return True
        ElseIf s Like "RiskKurtosis(*".ToUpper Then
            Return True
        ElseIf s Like "RiskVariance(*".ToUpper Then
            Return True
        ElseIf s Like "RiskSkewness(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTarget(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTargetD(*".ToUpper Then
            ' "RiskTarget(" and "RiskTargetD(" are separate names. The D form fails "RISKTARGET(*"
            ' at the "D" and is accepted only here.
            Return True
        ElseIf s Like "RiskXtoP(*".ToUpper Then
            Return True
        ElseIf s Like "RiskXtoQ(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPercentile(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPercentileD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPtoX(*".ToUpper Then
            Return True
        ElseIf s Like "RiskQtoX(*".ToUpper Then
            Return True
        ElseIf s Like "RiskRange(*".ToUpper Then
            Return True
        ElseIf s Like "RiskSimtable(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCompound(*".ToUpper Then
            Return True
        ElseIf s Like "RiskSplice(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoSkewness(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoStdDev(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoKurtosis(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoMax(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoMean(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoMode(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoMin(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoVariance(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoPercentile(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoPercentileD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoPtoX(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoQtoX(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoRange(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoTarget(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoTargetD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoXtoP(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTheoXtoQ(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCp(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCpk(*".ToUpper Then
            ' The earlier "RISKCP(*" test does not take "RiskCpk(", "RiskCpm(" or "RiskCpkLower(".
            ' Each of these is reached on its own pattern, and "RiskCpkLower(" also fails
            ' "RISKCPK(*" because "L" follows "CPK".
            Return True
        ElseIf s Like "RiskCpkLower(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCpkUpper(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCpm(*".ToUpper Then
            Return True
        ElseIf s Like "RiskDPM(*".ToUpper Then
            Return True
        ElseIf s Like "RiskK(*".ToUpper Then
            ' "RiskKurtosis(" fails "RISKK(*" because "U" follows the "K", so it was already
            ' accepted by its own branch further up.
            Return True
        ElseIf s Like "RiskLowerXBound(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPNC(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPNCLower(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPNCUpper(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPPMLower(*".ToUpper Then
            Return True
        ElseIf s Like "RiskPPMUpper(*".ToUpper Then
            Return True
        ElseIf s Like "RiskSigmaLevel(*".ToUpper Then
            Return True
        ElseIf s Like "RiskUpperXBound(*".ToUpper Then
            Return True
        ElseIf s Like "RiskYV(*".ToUpper Then
            Return True
        ElseIf s Like "RiskZlower(*".ToUpper Then
            Return True
        ElseIf s Like "RiskZmin(*".ToUpper Then
            Return True
        ElseIf s Like "RiskZupper(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCorrectCorrmat(*".ToUpper Then
            ' Names with embedded words, such as "RiskCorrectCorrmat(", are matched only as one
            ' whole name followed by "(". A formula such as "RiskCorrel(A1:A9,B1:B9)" is accepted
            ' by the RiskCorrel branch, not by this one.
            Return True
        ElseIf s Like "RiskCurrentIter(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCurrentSim(*".ToUpper Then
            Return True
        ElseIf s Like "RiskMakeInput(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCoeffOfVariation(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCorrel(*".ToUpper Then
            Return True
        ElseIf s Like "RiskData(*".ToUpper Then
            Return True
        ElseIf s Like "RiskMeanAbsDev(*".ToUpper Then
            Return True
        ElseIf s Like "RiskStdErrOfMean(*".ToUpper Then
            Return True
        ElseIf s Like "RiskTarget(*".ToUpper Then
            Return True
        ElseIf s Like "RiskCopula(*".ToUpper Then
            Return True
        ElseIf s Like "RiskFit(*".ToUpper Then
            ' "RiskFit(" arrives here only after the short "RISKF(*" pattern has failed on it.
            ' Removing this branch would leave the name to the list checks below, if it is
            ' accepted anywhere.
            Return True
        ElseIf s Like "RiskAPARCH(*".ToUpper Then
            Return True
        ElseIf s Like "RiskAR1(*".ToUpper Then
            ' "RISKAR1(*" and "RISKARCH1(" differ at the sixth character, so neither pattern
            ' covers the other. Likewise "RiskARMA11(" fails "RISKARMA(*" at the first "1" and
            ' needs its own pattern further down.
            Return True
        ElseIf s Like "RiskAR2(*".ToUpper Then
            Return True
        ElseIf s Like "RiskARCH(*".ToUpper Then
            Return True
        ElseIf s Like "RiskARMA(*".ToUpper Then
            Return True
        ElseIf s Like "RiskEGARCH(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGARCH(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGBM(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGBMJD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskBMMR(*".ToUpper Then
            Return True
        ElseIf s Like "RiskBMMRJD(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGBMSeasonal(*".ToUpper Then
            Return True
        ElseIf s Like "RiskMA1(*".ToUpper Then
            Return True
        ElseIf s Like "RiskMA2(*".ToUpper Then
            Return True
        ElseIf s Like "RiskARCH1(*".ToUpper Then
            Return True
        ElseIf s Like "RiskARMA11(*".ToUpper Then
            Return True
        ElseIf s Like "RiskGARCH11(*".ToUpper Then
            Return True
        ElseIf s Like "RiskAPARCH11(*".ToUpper Then
            Return True
        ElseIf s Like "RiskEGARCH11(*".ToUpper Then
            Return True

        ElseIf IsLikeOneInList(noStandardDistList, s) Then
            ' After every inline pattern fails, the check moves on to five lists. Each list
            ' receives s already upper-cased, the same text the patterns saw. Which texts a list
            ' accepts depends on its entries and on IsLikeOneInList, not on anything in this
            ' method.
            Return True
        ElseIf IsLikeOneInList(fitFunctionsList, s) Then
            Return True
        ElseIf IsLikeOneInList(projectFunctionsList, s) Then
            Return True
        ElseIf IsLikeOneInList(tsFunctionsList, s) Then
            Return True
        ElseIf IsLikeOneInList(deletedFunctionsList, s) Then
            ' The lists are tried in a fixed order, and the first to report a match ends the
            ' search. Every branch returns True, so this order affects only how many checks run,
            ' not the result.
            Return True

        ElseIf s Like "RiskDataCorrel(*".ToUpper Then
            ' "RiskDataCorrel(" was not caught by the earlier "RISKDATA(*" test, since "C" follows
            ' "RISKDATA" where that pattern needs "(". This pattern is tested only after all five
            ' lists have declined the text.
            Return True

        ElseIf s Like "RiskResample(*".ToUpper Then
            ' This is the last test. Text reaching it has failed every inline pattern and every
            ' list, so each call that returns False evaluates the whole chain. On each call, every
            ' pattern literal is upper-cased again before its comparison.
            Return True

        Else
            ' Anything else returns False, including an empty string and text that mentions a
            ' recognised name only after its first character.
            Return False
        End If
    End Function


End Class
