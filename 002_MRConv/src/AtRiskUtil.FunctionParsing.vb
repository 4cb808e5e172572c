Option Strict On

Imports System.Globalization
Imports MRConv.Common.Functions


Imports Microsoft.VisualBasic.FileIO

Partial Public Class AtRiskUtil


	'       TRUE = successful
	'       FALSE = not recognized
	Public Function convertAtRiskPart(ByRef formula As String, ByRef r As Microsoft.Office.Interop.Excel.Range,
	   ByRef nextPart As String, ByRef stringmap As StringMap, ByRef correlationmap As StringMap, ByRef copulamap As CopulaMap, tempMap As StringMap) As Boolean

		' This reads the leading Risk function of formula into stringmap. After a match, nextPart
		' holds the converted text and formula loses that component. When nothing matches,
		' nextPart holds all of formula and formula becomes empty.
		Dim hasInputs As Boolean
		' found is the value the method returns. The named blocks below set it, and because they
		' are separate Ifs, a later block can clear it again. Together with isOutput and
		' isCollect, it decides at the end whether formula is handed back unchanged or the
		' converted text is built.
		Dim found As Boolean = False
		' Set only by the RiskOutput test and cleared by the RiskMakeInput block. A True value
		' alone sends the text down the build path at the end, even when no distribution block
		' matched.
		Dim isOutput As Boolean = False
		' Set only by the RiskCollect test. Like isOutput, it selects the build path while found
		' stays False, so the caller gets False back along with a built nextPart.
		Dim isCollect As Boolean = False
		' Holds the fourth RiskOutput argument as text. It is used only inside the RiskOutput
		' block.
		Dim sixSigma As String
		nextPart = ""

		' RiskOutput and RiskCollect set isOutput or isCollect, not found. These flags alone are
		' enough for the text to be treated as processed and built.
		If formula.ToUpper Like "RiskOutput(*".ToUpper Then
			' RiskOutput( matches none of the distribution or statistic patterns below, because
			' they all start with their own name, so no named block adds a second type for this
			' text. For example, RiskOutput("Profit")+RiskNormal(0,1) records only the output. The
			' RiskNormal call behind it is not examined in this pass.
			stringmap.addElement("type", "output")

			' Arguments are counted from 1, as the extractParameter calls in this method show.
			' These first three RiskOutput arguments go through the optional reader, while the
			' distribution blocks below use addStringParameter.
			addOptionalStringParameter(stringmap, formula, 1, "outputname")
			addOptionalStringParameter(stringmap, formula, 2, "outputrange")
			addOptionalStringParameter(stringmap, formula, 3, "outputpos")

			' The value is read by position rather than through an add helper because it goes into
			' tempMap, keyed by cell, instead of into stringmap.
			sixSigma = extractParameter(formula, 4).ToString
			' The fourth RiskOutput argument goes into tempMap under "ss" plus the cell's relative
			' address, so cell $B$7 gives the key "ssB7". Nothing is stored when the argument is
			' empty.
			If sixSigma <> "" Then tempMap.addElement("ss" & r.AddressLocal(False, False), sixSigma)
			addUnits(stringmap, formula, False)
			isOutput = True
		End If

		' RiskCollect records only its type. No arguments are read from it.
		If formula.ToUpper Like "RiskCollect(*".ToUpper Then
			stringmap.addElement("type", "collect")
			isCollect = True
		End If

		Dim tmpString As String
		' The text is uppercased once here; every pattern below is uppercased as well.
		tmpString = formula.ToUpper

		' Every pattern ends in "(", so "RISKPERT(*" does not match "RISKPERTALT(...)", and the
		' order of names that share a prefix does not matter. Both sides are uppercased, so
		' matching ignores case whatever Option Compare is in force. The patterns are anchored at
		' the start, so only the leading function of formula is examined. These are separate Ifs
		' rather than ElseIf, so a later block that sets found = False overrides an earlier True.
		If tmpString Like "RiskBeta(*".ToUpper Then
			' Arguments are read from formula, not from tmpString, so their text keeps its
			' original case. A cell name such as Rate_A is stored as written, not as RATE_A.
			stringmap.addElement("type", "beta")
			addStringParameter(stringmap, formula, 1, "alpha")
			addStringParameter(stringmap, formula, 2, "beta")
			found = True
		End If
		' The single argument goes under alpha, the same key that RiskBeta, RiskGamma and others
		' use for their first argument. Only the type entry tells these apart.
		If tmpString Like "RiskExpon(*".ToUpper Then
			stringmap.addElement("type", "expon")
			addStringParameter(stringmap, formula, 1, "alpha")
			found = True
		End If
		If tmpString Like "RiskBinomial(*".ToUpper Then
			stringmap.addElement("type", "binomial")
			addStringParameter(stringmap, formula, 1, "n")
			addStringParameter(stringmap, formula, 2, "p")
			found = True
		End If
		If tmpString Like "RiskNormal(*".ToUpper Then
			stringmap.addElement("type", "normal")
			addStringParameter(stringmap, formula, 1, "mu")
			addStringParameter(stringmap, formula, 2, "rho")
			found = True
		End If
		If tmpString Like "RiskChiSq(*".ToUpper Then
			stringmap.addElement("type", "chisq")
			addStringParameter(stringmap, formula, 1, "nu")
			found = True
		End If
		If tmpString Like "RiskErf(*".ToUpper Then
			stringmap.addElement("type", "erf")
			addStringParameter(stringmap, formula, 1, "h")
			found = True
		End If
		If tmpString Like "RiskErlang(*".ToUpper Then
			stringmap.addElement("type", "erlang")
			addStringParameter(stringmap, formula, 1, "m")
			addStringParameter(stringmap, formula, 2, "beta")
			found = True
		End If
		If tmpString Like "RiskGamma(*".ToUpper Then
			stringmap.addElement("type", "gamma")
			addStringParameter(stringmap, formula, 1, "alpha")
			addStringParameter(stringmap, formula, 2, "beta")
			found = True
		End If
		If tmpString Like "RiskGeomet(*".ToUpper Then
			stringmap.addElement("type", "geometric")
			addStringParameter(stringmap, formula, 1, "p")
			found = True
		End If
		' The key strings keep mixed case: n is lower case while D and M are upper case. Any
		' lookup of these entries has to use the same strings.
		If tmpString Like "RiskHypergeo(*".ToUpper Then
			stringmap.addElement("type", "hypergeo")
			addStringParameter(stringmap, formula, 1, "n")
			addStringParameter(stringmap, formula, 2, "D")
			addStringParameter(stringmap, formula, 3, "M")
			found = True
		End If
		If tmpString Like "RiskExtvalue(*".ToUpper Then
			stringmap.addElement("type", "extvalue")
			addStringParameter(stringmap, formula, 1, "a")
			addStringParameter(stringmap, formula, 2, "b")
			found = True
		End If
		If tmpString Like "RiskInvgauss(*".ToUpper Then
			stringmap.addElement("type", "invgauss")
			addStringParameter(stringmap, formula, 1, "mu")
			addStringParameter(stringmap, formula, 2, "lambda")
			found = True
		End If
		If tmpString Like "RiskLogistic(*".ToUpper Then
			stringmap.addElement("type", "logistic")
			addStringParameter(stringmap, formula, 1, "alpha")
			addStringParameter(stringmap, formula, 2, "beta")
			found = True
		End If
		If tmpString Like "RiskLognorm(*".ToUpper Then
			stringmap.addElement("type", "lognorm")
			addStringParameter(stringmap, formula, 1, "mu")
			addStringParameter(stringmap, formula, 2, "sigma")
			found = True
		End If
		' The six arguments are stored in order as alternating pairs p1, x1, p2, x2, p3, x3, so
		' argument 3 goes under p2 and argument 4 under x2. Every Alt block below that reads six
		' arguments uses this same layout.
		If tmpString Like "RiskLognormAlt(*".ToUpper Then
			stringmap.addElement("type", "lognormalt")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		' The D form records exactly the same keys as RiskLognormAlt. Only the type string,
		' lognormaltD with its capital D, differs. Because the patterns end in "(", the
		' RiskLognormAlt( test above does not match this text.
		If tmpString Like "RiskLognormAltD(*".ToUpper Then
			stringmap.addElement("type", "lognormaltD")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		If tmpString Like "RiskTriangAlt(*".ToUpper Then
			stringmap.addElement("type", "triangalt")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		If tmpString Like "RiskTriangAltD(*".ToUpper Then
			stringmap.addElement("type", "triangaltD")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		If tmpString Like "RiskPertAlt(*".ToUpper Then
			stringmap.addElement("type", "pertalt")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		If tmpString Like "RiskPertAltD(*".ToUpper Then
			stringmap.addElement("type", "pertaltD")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		If tmpString Like "RiskGammaAlt(*".ToUpper Then
			stringmap.addElement("type", "gammaalt")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		If tmpString Like "RiskGammaAltD(*".ToUpper Then
			stringmap.addElement("type", "gammaaltD")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		If tmpString Like "RiskLogLogisticAlt(*".ToUpper Then
			stringmap.addElement("type", "loglogisticalt")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		If tmpString Like "RiskLogLogisticAltD(*".ToUpper Then
			stringmap.addElement("type", "loglogisticaltD")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			addStringParameter(stringmap, formula, 5, "p3")
			addStringParameter(stringmap, formula, 6, "x3")
			found = True
		End If
		' RiskNormalAlt reads only two pairs, p1 x1 and p2 x2, so no p3 or x3 entry is recorded
		' for it.
		If tmpString Like "RiskNormalAlt(*".ToUpper Then
			stringmap.addElement("type", "normalalt")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			found = True
		End If
		If tmpString Like "RiskNormalAltD(*".ToUpper Then
			stringmap.addElement("type", "normalaltD")
			addStringParameter(stringmap, formula, 1, "p1")
			addStringParameter(stringmap, formula, 2, "x1")
			addStringParameter(stringmap, formula, 3, "p2")
			addStringParameter(stringmap, formula, 4, "x2")
			found = True
		End If
		If tmpString Like "RiskNegbin(*".ToUpper Then
			stringmap.addElement("type", "negbin")
			addStringParameter(stringmap, formula, 1, "s")
			addStringParameter(stringmap, formula, 2, "p")
			found = True
		End If
		' RISKPARETO(* does not match RISKPARETO2(0.5,2), because the character after the name
		' must be "(". RiskPareto2 therefore reaches only its own block below, which stores keys p
		' and q instead of theta and a.
		If tmpString Like "RiskPareto(*".ToUpper Then
			stringmap.addElement("type", "pareto")
			addStringParameter(stringmap, formula, 1, "theta")
			addStringParameter(stringmap, formula, 2, "a")
			found = True
		End If
		' The middle argument is stored as mostlik here, while RiskPert stores its middle argument
		' as mostl. The two keys differ, so code reading one type cannot use the other's key.
		If tmpString Like "RiskTriang(*".ToUpper Then
			stringmap.addElement("type", "triangle")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "mostlik")
			addStringParameter(stringmap, formula, 3, "max")
			found = True
		End If
		If tmpString Like "RiskUniform(*".ToUpper Then
			stringmap.addElement("type", "uniform")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "max")
			found = True
		End If
		If tmpString Like "RiskWeibull(*".ToUpper Then
			stringmap.addElement("type", "weibull")
			addStringParameter(stringmap, formula, 1, "alpha")
			addStringParameter(stringmap, formula, 2, "beta")
			found = True
		End If
		If tmpString Like "RiskStudent(*".ToUpper Then
			stringmap.addElement("type", "student")
			addStringParameter(stringmap, formula, 1, "nu")
			found = True
		End If
		If tmpString Like "RiskRayleigh(*".ToUpper Then
			stringmap.addElement("type", "rayleigh")
			addStringParameter(stringmap, formula, 1, "b")
			found = True
		End If
		If tmpString Like "RiskPoisson(*".ToUpper Then
			stringmap.addElement("type", "poisson")
			addStringParameter(stringmap, formula, 1, "lambda")
			found = True
		End If
		If tmpString Like "RiskPert(*".ToUpper Then
			stringmap.addElement("type", "pert")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "mostl")
			addStringParameter(stringmap, formula, 3, "max")
			found = True
		End If
		If tmpString Like "RiskPareto2(*".ToUpper Then
			stringmap.addElement("type", "pareto2")
			addStringParameter(stringmap, formula, 1, "p")
			addStringParameter(stringmap, formula, 2, "q")
			found = True
		End If
		If tmpString Like "RiskPearson5(*".ToUpper Then
			stringmap.addElement("type", "pearson5")
			addStringParameter(stringmap, formula, 1, "alpha")
			addStringParameter(stringmap, formula, 2, "beta")
			found = True
		End If
		If tmpString Like "RiskPearson6(*".ToUpper Then
			stringmap.addElement("type", "pearson6")
			addStringParameter(stringmap, formula, 1, "alpha1")
			addStringParameter(stringmap, formula, 2, "alpha2")
			addStringParameter(stringmap, formula, 3, "beta")
			found = True
		End If
		' The four arguments are alpha, beta, min and max, in that order. The first two keys are
		' the same as RiskBeta's, with min and max as extra entries.
		If tmpString Like "RiskBetaGeneral(*".ToUpper Then
			stringmap.addElement("type", "betageneral")
			addStringParameter(stringmap, formula, 1, "alpha")
			addStringParameter(stringmap, formula, 2, "beta")
			addStringParameter(stringmap, formula, 3, "min")
			addStringParameter(stringmap, formula, 4, "max")
			found = True
		End If
		If tmpString Like "RiskLognorm2(*".ToUpper Then
			stringmap.addElement("type", "lognorm2")
			addStringParameter(stringmap, formula, 1, "mu")
			addStringParameter(stringmap, formula, 2, "sigma")
			found = True
		End If
		If tmpString Like "RiskIntUniform(*".ToUpper Then
			stringmap.addElement("type", "intuniform")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "max")
			' The step is not read from the formula; it is always 1.
			stringmap.addElement("step", "1")
			found = True
		End If
		If tmpString Like "RiskLoglogistic(*".ToUpper Then
			stringmap.addElement("type", "loglogistic")
			addStringParameter(stringmap, formula, 1, "shift")
			addStringParameter(stringmap, formula, 2, "beta")
			addStringParameter(stringmap, formula, 3, "alpha")
			found = True
		End If
		' RiskCumul and RiskCumulD record the same four keys. Only the type string, cumul or
		' cumuld, tells them apart.
		If tmpString Like "RiskCumul(*".ToUpper Then
			stringmap.addElement("type", "cumul")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "max")
			addStringParameter(stringmap, formula, 3, "xarray")
			addStringParameter(stringmap, formula, 4, "parray")
			found = True
		End If
		If tmpString Like "RiskCumulD(*".ToUpper Then
			stringmap.addElement("type", "cumuld")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "max")
			addStringParameter(stringmap, formula, 3, "xarray")
			addStringParameter(stringmap, formula, 4, "parray")
			found = True
		End If
		If tmpString Like "RiskDiscrete(*".ToUpper Then
			stringmap.addElement("type", "discrete")
			addStringParameter(stringmap, formula, 1, "xarray")
			addStringParameter(stringmap, formula, 2, "parray")
			found = True
		End If
		If tmpString Like "RiskDuniform(*".ToUpper Then
			stringmap.addElement("type", "duniform")
			addStringParameter(stringmap, formula, 1, "xarray")
			found = True
		End If
		' RiskGeneral uses the same four keys in the same order as RiskCumul, under its own type.
		If tmpString Like "RiskGeneral(*".ToUpper Then
			stringmap.addElement("type", "general")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "max")
			addStringParameter(stringmap, formula, 3, "xarray")
			addStringParameter(stringmap, formula, 4, "parray")
			found = True
		End If
		' Both spellings record the same type and the same parameters.
		If tmpString Like "RiskHistogram(*".ToUpper _
			Or tmpString Like "RiskHistogrm(*".ToUpper Then
			' The histogram form reads three arguments. Its third argument is stored as parray,
			' and there is no xarray entry.
			stringmap.addElement("type", "histogram")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "max")
			addStringParameter(stringmap, formula, 3, "parray")
			found = True
		End If
		' RiskJohnsonSB and RiskJohnsonSU record the same four keys, alpha1, alpha2, a and b, and
		' differ only in their type strings.
		If tmpString Like "RiskJohnsonSB(*".ToUpper Then
			stringmap.addElement("type", "johnsonsb")
			addStringParameter(stringmap, formula, 1, "alpha1")
			addStringParameter(stringmap, formula, 2, "alpha2")
			addStringParameter(stringmap, formula, 3, "a")
			addStringParameter(stringmap, formula, 4, "b")
			found = True
		End If
		If tmpString Like "RiskJohnsonSU(*".ToUpper Then
			stringmap.addElement("type", "johnsonsu")
			addStringParameter(stringmap, formula, 1, "alpha1")
			addStringParameter(stringmap, formula, 2, "alpha2")
			addStringParameter(stringmap, formula, 3, "a")
			addStringParameter(stringmap, formula, 4, "b")
			found = True
		End If
		If tmpString Like "RiskBernoulli(*".ToUpper Then
			stringmap.addElement("type", "bernoulli")
			addStringParameter(stringmap, formula, 1, "p")
			found = True
		End If
		If tmpString Like "RiskCauchy(*".ToUpper Then
			stringmap.addElement("type", "cauchy")
			addStringParameter(stringmap, formula, 1, "a")
			addStringParameter(stringmap, formula, 2, "b")
			found = True
		End If

		If tmpString Like "RiskCompound(*".ToUpper Then
			' Both arguments are read and tested before anything is stored. A rejected
			' RiskCompound therefore leaves no type entry in stringmap, only the note added in the
			' Else branch.
			Dim freq = extractParameter(formula, 1).ToString
			Dim sev = extractParameter(formula, 2).ToString
			' Both the frequency and the severity must pass, and And evaluates both checks. On
			' failure only the note is recorded and found is False, so the text is handed back.
			' Only the severity is passed to NoteCopiedDistribution.
			If IsValidCompoundFrequency(freq) And IsValidCompoundSeverity(sev) Then
				stringmap.addElement("type", "comp")
				addStringParameter(stringmap, formula, 1, "dist1")
				addStringParameter(stringmap, formula, 2, "dist2")
				' The deductible and limit, arguments 3 and 4, go through the optional reader. The
				' frequency and severity use addStringParameter.
				addOptionalStringParameter(stringmap, formula, 3, "deduct")
				addOptionalStringParameter(stringmap, formula, 4, "limit")
				NoteCopiedDistribution(stringmap, sev)
				found = True
			Else
				stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Not converted: the severity of RiskCompound is an expression. Only a distribution, a value or a cell reference can be converted (@Risk does not accept an expression there either)"))
				found = False
			End If
		End If

		If tmpString Like "RiskDagum(*".ToUpper Then
			stringmap.addElement("type", "dagum")
			addStringParameter(stringmap, formula, 1, "shift")
			addStringParameter(stringmap, formula, 2, "b")
			addStringParameter(stringmap, formula, 3, "a1")
			addStringParameter(stringmap, formula, 4, "a2")
			found = True
		End If
		If tmpString Like "RiskDoubleTriang(*".ToUpper Then
			stringmap.addElement("type", "doubletriang")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "mode")
			addStringParameter(stringmap, formula, 3, "max")
			addStringParameter(stringmap, formula, 4, "p")
			found = True
		End If
		If tmpString Like "RiskExtValueMin(*".ToUpper Then
			stringmap.addElement("type", "extvaluemin")
			addStringParameter(stringmap, formula, 1, "a")
			addStringParameter(stringmap, formula, 2, "b")
			found = True
		End If
		' RISKF(* needs "(" directly after the F, so RiskFatigueLife(...) and RiskFrechet(...) do
		' not match here and reach their own blocks below.
		If tmpString Like "RiskF(*".ToUpper Then
			stringmap.addElement("type", "f")
			addStringParameter(stringmap, formula, 1, "x")
			addStringParameter(stringmap, formula, 2, "y")
			found = True
		End If
		' RiskFatigueLife and RiskFrechet store the same keys g, b and a in the same positions.
		If tmpString Like "RiskFatigueLife(*".ToUpper Then
			stringmap.addElement("type", "fatiguelife")
			addStringParameter(stringmap, formula, 1, "g")
			addStringParameter(stringmap, formula, 2, "b")
			addStringParameter(stringmap, formula, 3, "a")
			found = True
		End If
		If tmpString Like "RiskFrechet(*".ToUpper Then
			stringmap.addElement("type", "frechet")
			addStringParameter(stringmap, formula, 1, "g")
			addStringParameter(stringmap, formula, 2, "b")
			addStringParameter(stringmap, formula, 3, "a")
			found = True
		End If
		If tmpString Like "RiskHypSecant(*".ToUpper Then
			stringmap.addElement("type", "hypsecant")
			addStringParameter(stringmap, formula, 1, "g")
			addStringParameter(stringmap, formula, 2, "b")
			found = True
		End If
		If tmpString Like "RiskKumaraswamy(*".ToUpper Then
			stringmap.addElement("type", "kumaraswamy")
			addStringParameter(stringmap, formula, 1, "a1")
			addStringParameter(stringmap, formula, 2, "a2")
			addStringParameter(stringmap, formula, 3, "min")
			addStringParameter(stringmap, formula, 4, "max")
			found = True
		End If
		If tmpString Like "RiskLaplace(*".ToUpper Then
			stringmap.addElement("type", "laplace")
			addStringParameter(stringmap, formula, 1, "m")
			addStringParameter(stringmap, formula, 2, "s")
			found = True
		End If
		If tmpString Like "RiskLevy(*".ToUpper Then
			stringmap.addElement("type", "levy")
			addStringParameter(stringmap, formula, 1, "a")
			addStringParameter(stringmap, formula, 2, "c")
			found = True
		End If
		If tmpString Like "RiskReciprocal(*".ToUpper Then
			stringmap.addElement("type", "reciprocal")
			addStringParameter(stringmap, formula, 1, "min")
			addStringParameter(stringmap, formula, 2, "max")
			found = True
		End If
		If tmpString Like "RiskTrigen(*".ToUpper Then
			stringmap.addElement("type", "trigen")
			addStringParameter(stringmap, formula, 1, "a")
			addStringParameter(stringmap, formula, 2, "b")
			addStringParameter(stringmap, formula, 3, "c")
			addStringParameter(stringmap, formula, 4, "P")
			addStringParameter(stringmap, formula, 5, "Q")
			found = True
		End If

		' All six RiskVary arguments go through addStringParameter, including rangetype, steps and
		' distribution.
		If tmpString Like "RiskVary(*".ToUpper Then
			stringmap.addElement("type", "vary")
			addStringParameter(stringmap, formula, 1, "base")
			addStringParameter(stringmap, formula, 2, "min")
			addStringParameter(stringmap, formula, 3, "max")
			addStringParameter(stringmap, formula, 4, "rangetype")
			addStringParameter(stringmap, formula, 5, "steps")
			addStringParameter(stringmap, formula, 6, "distribution")
			' The note is added to every RiskVary, whatever its sixth argument holds.
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Interpreted using the default Triangle distribution"))
			found = True
		End If

		If tmpString Like "RiskSplice(*".ToUpper Then
			' As in RiskCompound, both pieces are read and tested first. When either fails, only
			' the note is recorded and no type is stored.
			Dim dist1 = extractParameter(formula, 1).ToString
			Dim dist2 = extractParameter(formula, 2).ToString
			' Both pieces must pass the severity check. The third argument, point, is not checked.
			If IsValidCompoundSeverity(dist1) And IsValidCompoundSeverity(dist2) Then
				stringmap.addElement("type", "splice")
				addStringParameter(stringmap, formula, 1, "dist1")
				addStringParameter(stringmap, formula, 2, "dist2")
				addStringParameter(stringmap, formula, 3, "point")
				' Here NoteCopiedDistribution receives both pieces, while the RiskCompound block
				' passes only its severity.
				NoteCopiedDistribution(stringmap, dist1, dist2)
				found = True
			Else
				stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Not converted: a part of RiskSplice is an expression. Only a distribution, a value or a cell reference can be converted"))
				found = False
			End If
		End If

		' This block and the statistic blocks below read the cell or range in position 1 as
		' location. Where present, an optional simnumber follows the required arguments.
		If tmpString Like "RiskStdDev(*".ToUpper Then
			stringmap.addElement("type", "stddev")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskMean(*".ToUpper Then
			Dim secondArg As String
			' The second argument is taken as text so that a nested RiskTruncateP call can be
			' searched for in it. Uppercasing the copy makes that search ignore case.
			secondArg = extractParameter(formula, 2).ToString
			chopSymbol(secondArg, " ")
			' InStr is 1-based and returns 0 when the text is absent, so any position of
			' RiskTruncateP within the second argument counts. Its two arguments become the bounds
			' and simnumber is not read. For example, RiskMean(B5, RiskTruncateP(0.05, 0.95))
			' stores truncPLower "0.05" and truncPUpper "0.95".
			If InStr(secondArg.ToUpper, "RISKTRUNCATEP(") > 0 Then
				' In the truncated form, extractParameter is applied to secondArg, the nested
				' call's own text, so arguments 1 and 2 of RiskTruncateP become the bounds rather
				' than arguments of RiskMean.
				stringmap.addElement("type", "meantruncp")
				addStringParameter(stringmap, formula, 1, "location")
				stringmap.addElement("truncPLower", extractParameter(secondArg, 1).ToString)
				stringmap.addElement("truncPUpper", extractParameter(secondArg, 2).ToString)
			Else
				stringmap.addElement("type", "mean")
				addStringParameter(stringmap, formula, 1, "location")
				addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			End If
			' found is set before the bound check, so that check is the only thing that can turn a
			' recognised RiskMean into an unconverted one.
			found = True
			' Only a truncation on one side has a function to become; one on both sides or on
			' neither is not converted.
			If stringmap.findElement("type").ToString = "meantruncp" AndAlso (convertPercentageToString(Trim(stringmap.findElement("truncPLower").ToString)) = "") = (convertPercentageToString(Trim(stringmap.findElement("truncPUpper").ToString)) = "") Then
				' The note is added alongside the meantruncp type already recorded. The type entry
				' is left in place.
				stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
				found = False
			End If
		End If
		' RiskCIMean has three required arguments, location, confidence and islower, with
		' simnumber optional in position 4.
		If tmpString Like "RiskCIMean(*".ToUpper Then
			stringmap.addElement("type", "cimean")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "confidence")
			addStringParameter(stringmap, formula, 3, "islower")
			addOptionalStringParameter(stringmap, formula, 4, "simnumber")
			found = True
		End If

		If tmpString Like "RiskKurtosis(*".ToUpper Then
			stringmap.addElement("type", "kurtosis")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskMin(*".ToUpper Then
			stringmap.addElement("type", "min")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskMode(*".ToUpper Then
			stringmap.addElement("type", "mode")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskMax(*".ToUpper Then
			stringmap.addElement("type", "max")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskKurtosis(*".ToUpper Then
			stringmap.addElement("type", "kurtosis")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskVariance(*".ToUpper Then
			stringmap.addElement("type", "variance")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskSkewness(*".ToUpper Then
			stringmap.addElement("type", "skewness")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		' Each of the two conditions takes three positions: a left side, an operator and a right
		' side. That puts the optional simnumber in position 7.
		If tmpString Like "RiskJointProb2Dim(*".ToUpper Then
			stringmap.addElement("type", "jointpr2dim")
			addStringParameter(stringmap, formula, 1, "left1")
			addStringParameter(stringmap, formula, 2, "eq1")
			addStringParameter(stringmap, formula, 3, "right1")
			addStringParameter(stringmap, formula, 4, "left2")
			addStringParameter(stringmap, formula, 5, "eq2")
			addStringParameter(stringmap, formula, 6, "right2")
			addOptionalStringParameter(stringmap, formula, 7, "simnumber")
			found = True
		End If
		' All five RiskJPVarDef arguments are required, and no simnumber is read.
		If tmpString Like "RiskJPVarDef(*".ToUpper Then
			stringmap.addElement("type", "riskjpvardef")
			addStringParameter(stringmap, formula, 1, "datasource")
			addStringParameter(stringmap, formula, 2, "eq1")
			addStringParameter(stringmap, formula, 3, "limit1")
			addStringParameter(stringmap, formula, 4, "eq2")
			addStringParameter(stringmap, formula, 5, "limit2")
			found = True
		End If
		If tmpString Like "RiskJointProbMultiDim(*".ToUpper Then
			stringmap.addElement("type", "jointprmultidim")
			' The conditions are read at the fixed positions 1 to 10 and simnumber at 11, however
			' many conditions the call actually has.
			For i As Integer = 1 To 10
				' The key names are built from the loop counter, giving condition1 through
				' condition10.
				addStringParameter(stringmap, formula, i, "condition" & i.ToString)
			Next i
			' simnumber is read with addStringParameter here, while most other statistic blocks
			' read it with the optional helper.
			addStringParameter(stringmap, formula, 11, "simnumber")
			found = True
		End If
		If tmpString Like "RiskTargetD(*".ToUpper Then
			stringmap.addElement("type", "targetD")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "targval")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		If tmpString Like "RiskXtoP(*".ToUpper Then
			stringmap.addElement("type", "xtop")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "targval")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		If tmpString Like "RiskXtoQ(*".ToUpper Then
			stringmap.addElement("type", "xtoq")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "targval")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		' RiskPercentile and RiskPercentileD store the same keys, location and perval, and differ
		' only in the type string. RiskPtoX and RiskQtoX below use the same layout.
		If tmpString Like "RiskPercentile(*".ToUpper Then
			stringmap.addElement("type", "percentile")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "perval")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		If tmpString Like "RiskPercentileD(*".ToUpper Then
			stringmap.addElement("type", "percentileD")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "perval")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		If tmpString Like "RiskPtoX(*".ToUpper Then
			stringmap.addElement("type", "ptox")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "perval")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		If tmpString Like "RiskQtoX(*".ToUpper Then
			stringmap.addElement("type", "qtox")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "perval")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		If tmpString Like "RiskRange(*".ToUpper Then
			stringmap.addElement("type", "range")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskCoeffOfVariation(*".ToUpper Then
			stringmap.addElement("type", "coeffofvariance")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		' The two references and the correlation type are required, and simnumber is optional in
		' position 4.
		If tmpString Like "RiskCorrel(*".ToUpper Then
			stringmap.addElement("type", "correl")
			addStringParameter(stringmap, formula, 1, "ref1")
			addStringParameter(stringmap, formula, 2, "ref2")
			addStringParameter(stringmap, formula, 3, "corrtype")
			addOptionalStringParameter(stringmap, formula, 4, "simnumber")
			found = True
		End If
		If tmpString Like "RiskData(*".ToUpper Then
			stringmap.addElement("type", "data")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "sample")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		If tmpString Like "RiskMeanAbsDev(*".ToUpper Then
			stringmap.addElement("type", "meanabsdev")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskStdErrOfMean(*".ToUpper Then
			stringmap.addElement("type", "stderrofmean")
			addStringParameter(stringmap, formula, 1, "location")
			addOptionalStringParameter(stringmap, formula, 2, "simnumber")
			found = True
		End If
		If tmpString Like "RiskTarget(*".ToUpper Then
			stringmap.addElement("type", "target")
			addStringParameter(stringmap, formula, 1, "location")
			addStringParameter(stringmap, formula, 2, "value")
			addOptionalStringParameter(stringmap, formula, 3, "simnumber")
			found = True
		End If
		' Only the first argument is read. notsim is stored as the fixed text "0" rather than
		' taken from the formula.
		If tmpString Like "RiskSimtable(*".ToUpper Then
			stringmap.addElement("type", "simtable")
			addStringParameter(stringmap, formula, 1, "data")
			stringmap.addElement("notsim", "0")
			found = True
		End If

		' The RiskTheo functions only record a note. found stays False, so the text is handed back
		' unconverted in nextPart.
		If tmpString Like "RiskTheoSkewness(*".ToUpper Then
			' The "(" at the end of each RiskTheo pattern keeps similar names apart.
			' RISKTHEOPERCENTILE(* does not match RISKTHEOPERCENTILED(...), which reaches only its
			' own block below.
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoStdDev(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoKurtosis(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoMode(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoMax(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoMean(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoMin(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoVariance(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoPercentile(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoPercentileD(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoPtoX(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoQtoX(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoRange(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoTarget(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoTargetD(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoXtoP(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If
		If tmpString Like "RiskTheoXtoQ(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
			found = False
		End If

		' RISKCP(* does not match RISKCPK(...) or RISKCPM(...), so each of these functions reaches
		' only its own block. Each block in this group reads data, simnumber and sixsigma as
		' required arguments 1 to 3.
		If tmpString Like "RiskCp(*".ToUpper Then
			stringmap.addElement("type", "cp")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskCpk(*".ToUpper Then
			stringmap.addElement("type", "cpk")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskCpkLower(*".ToUpper Then
			stringmap.addElement("type", "cpklower")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskCpkUpper(*".ToUpper Then
			stringmap.addElement("type", "cpkupper")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskCpm(*".ToUpper Then
			stringmap.addElement("type", "cpm")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskDPM(*".ToUpper Then
			stringmap.addElement("type", "dpm")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		' The type is stored as riskK. RISKK(* does not match RISKKUMARASWAMY( or RISKKURTOSIS(,
		' because "(" must follow the K.
		If tmpString Like "RiskK(*".ToUpper Then
			stringmap.addElement("type", "riskK")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskLowerXBound(*".ToUpper Then
			stringmap.addElement("type", "lowerxbound")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskPNC(*".ToUpper Then
			stringmap.addElement("type", "pnc")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskPNCLower(*".ToUpper Then
			stringmap.addElement("type", "pnclower")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskPNCUpper(*".ToUpper Then
			stringmap.addElement("type", "pncupper")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskPPMLower(*".ToUpper Then
			stringmap.addElement("type", "ppmlower")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskPPMUpper(*".ToUpper Then
			stringmap.addElement("type", "ppmupper")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskSigmaLevel(*".ToUpper Then
			stringmap.addElement("type", "sigmalevel")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskUpperXBound(*".ToUpper Then
			stringmap.addElement("type", "upperxbound")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskYV(*".ToUpper Then
			stringmap.addElement("type", "yv")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskZlower(*".ToUpper Then
			stringmap.addElement("type", "zlower")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskZmin(*".ToUpper Then
			stringmap.addElement("type", "zmin")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskZupper(*".ToUpper Then
			stringmap.addElement("type", "zupper")
			addStringParameter(stringmap, formula, 1, "data")
			addStringParameter(stringmap, formula, 2, "simnumber")
			addStringParameter(stringmap, formula, 3, "sixsigma")
			found = True
		End If
		If tmpString Like "RiskCorrectCorrmat(*".ToUpper Then
			stringmap.addElement("type", "correctcorrmat")
			addStringParameter(stringmap, formula, 1, "mat")
			found = True
		End If
		' No arguments are read for RiskCurrentIter or RiskCurrentSim below; only the type is
		' recorded.
		If tmpString Like "RiskCurrentIter(*".ToUpper Then
			stringmap.addElement("type", "currentiter")
			found = True
		End If
		If tmpString Like "RiskCurrentSim(*".ToUpper Then
			stringmap.addElement("type", "currentsim")
			found = True
		End If
		If tmpString Like "RiskMakeInput(*".ToUpper Then
			stringmap.addElement("type", "makeinput")
			addStringParameter(stringmap, formula, 1, "param")
			' addName and addUnits receive True here, while the RiskOutput block passes False to
			' addUnits.
			addName(stringmap, formula, True)
			addUnits(stringmap, formula, True)
			isOutput = False
			found = True
		End If

		' RiskCopula records only a note pointing to the copula functions. No type is stored, and
		' found is cleared.
		If tmpString Like "RiskCopula(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("See " & prefixname & "CopulaXxx functions in " & productname))
			found = False
		End If

		If tmpString Like "RiskCopula(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("See " & prefixname & "CopulaXxx functions in " & productname))
			found = False
		End If

		' RiskFit records a note but sets found, so it takes the build path at the end without a
		' type entry of its own.
		If tmpString Like "RiskFit(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("See " & productname & " distribution fitting functions"))
			found = True
		End If

		If tmpString Like "RiskAPARCH(*".ToUpper _
			Or tmpString Like "RiskAPARCH11(*".ToUpper _
			Then
			' The last argument to readTimeSeriesShape is always one past the last model parameter
			' read below: here 8 parameters and 9. Every time-series block keeps this rule (AR1 4
			' and 5, GBM 2 and 3), so change both together. When it returns False, no type is
			' recorded, found stays False, and the text is handed back.
			If readTimeSeriesShape(stringmap, formula, 9) Then
				' Both spellings, RiskAPARCH and RiskAPARCH11, map to the one type tsAPARCH11.
				stringmap.addElement("type", "tsAPARCH11")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsOmega")
				addStringParameter(stringmap, formula, 3, "tsDelta")
				addStringParameter(stringmap, formula, 4, "tsGamma")
				addStringParameter(stringmap, formula, 5, "tsA")
				addStringParameter(stringmap, formula, 6, "tsB")
				addStringParameter(stringmap, formula, 7, "tsY0")
				addStringParameter(stringmap, formula, 8, "tsSigma0")
				found = True
			End If
		End If
		If tmpString Like "RiskAR1(*".ToUpper Then
			If readTimeSeriesShape(stringmap, formula, 5) Then
				' The type is recorded only after readTimeSeriesShape returns True, so a rejected
				' shape leaves neither a type nor any model parameters in stringmap.
				stringmap.addElement("type", "tsAR1")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsSigma")
				addStringParameter(stringmap, formula, 3, "tsA")
				addStringParameter(stringmap, formula, 4, "tsY0")
				found = True
			End If
		End If
		If tmpString Like "RiskAR2(*".ToUpper Then
			' RiskAR2 reads six model arguments, so 7 is passed, one past tsYm1 in position 6.
			If readTimeSeriesShape(stringmap, formula, 7) Then
				stringmap.addElement("type", "tsAR2")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsSigma")
				addStringParameter(stringmap, formula, 3, "tsA1")
				addStringParameter(stringmap, formula, 4, "tsA2")
				addStringParameter(stringmap, formula, 5, "tsY0")
				addStringParameter(stringmap, formula, 6, "tsYm1")
				found = True
			End If
		End If
		If tmpString Like "RiskARCH1(*".ToUpper _
			Or tmpString Like "RiskARCH(*".ToUpper Then
			If readTimeSeriesShape(stringmap, formula, 5) Then
				' RiskARCH1 and RiskARCH share this block and both become tsARCH1.
				stringmap.addElement("type", "tsARCH1")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsOmega")
				addStringParameter(stringmap, formula, 3, "tsA")
				addStringParameter(stringmap, formula, 4, "tsY0")
				found = True
			End If
		End If
		If tmpString Like "RiskARMA11(*".ToUpper _
			Or tmpString Like "RiskARMA(*".ToUpper Then
			If readTimeSeriesShape(stringmap, formula, 7) Then
				' RiskARMA11 and RiskARMA share this block and both become tsARMA11, with six
				' model arguments and 7 passed to readTimeSeriesShape.
				stringmap.addElement("type", "tsARMA11")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsSigma")
				addStringParameter(stringmap, formula, 3, "tsA")
				addStringParameter(stringmap, formula, 4, "tsB")
				addStringParameter(stringmap, formula, 5, "tsY0")
				addStringParameter(stringmap, formula, 6, "tsE0")
				found = True
			End If
		End If
		If tmpString Like "RiskEGARCH(*".ToUpper _
			Or tmpString Like "RiskEGARCH11(*".ToUpper Then
			Dim gamma As Double
			' Gamma is parsed with the invariant culture, so "0.0" reads as zero on any locale. A
			' gamma given as a cell reference or an expression fails to parse and goes on to
			' conversion. Only a literal zero blocks it. In that case readTimeSeriesShape is never
			' called, found stays False, and the text is handed back.
			If Double.TryParse(toText(extractParameter(formula, 4)).Trim, NumberStyles.Float,
							   CultureInfo.InvariantCulture, gamma) AndAlso gamma = 0 Then
				' Only the note is added. found is not touched here and keeps its initial False,
				' since no other named block can match this text.
				stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Not converted: RiskEGARCH11 with gamma = 0 has no " & prefixname & "TimeEGARCH counterpart"))
			ElseIf readTimeSeriesShape(stringmap, formula, 9) Then
				stringmap.addElement("type", "tsEGARCH11")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsOmega")
				addStringParameter(stringmap, formula, 3, "tsTheta")
				addStringParameter(stringmap, formula, 4, "tsGamma")
				addStringParameter(stringmap, formula, 5, "tsA")
				addStringParameter(stringmap, formula, 6, "tsB")
				addStringParameter(stringmap, formula, 7, "tsY0")
				addStringParameter(stringmap, formula, 8, "tsSigma0")
				found = True
			End If
		End If
		' This branch and the RiskGBMJD, RiskBMMRJD and RiskGBMSeasonal branches only record a
		' note. With found False, the text goes back in nextPart.
		If tmpString Like "RiskGARCH(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("See " & prefixname & "TimeGARCH function in " & productname))
			found = False
		End If
		' RISKGARCH(* does not match RISKGARCH11(, so the plain GARCH note above and this
		' conversion never apply to the same text.
		If tmpString Like "RiskGARCH11(*".ToUpper Then
			If readTimeSeriesShape(stringmap, formula, 7) Then
				stringmap.addElement("type", "tsGARCH11")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsOmega")
				addStringParameter(stringmap, formula, 3, "tsA")
				addStringParameter(stringmap, formula, 4, "tsB")
				addStringParameter(stringmap, formula, 5, "tsY0")
				addStringParameter(stringmap, formula, 6, "tsSigma0")
				found = True
			End If
		End If
		If tmpString Like "RiskGBM(*".ToUpper Then
			' The result is kept in a variable because the tsPath check below may clear it before
			' the type is recorded.
			Dim shapeRead As Boolean = readTimeSeriesShape(stringmap, formula, 3)
			If shapeRead Then
				' RiskGBM converts only when readTimeSeriesShape recorded "tsPath" and did not
				' record "tsPath2". Otherwise the note is added and shapeRead is cleared, so no
				' type or parameters are recorded.
				If stringmap.findElement("tsPath") Is Nothing _
					OrElse stringmap.findElement("tsPath2") IsNot Nothing Then
					stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Not converted: RiskGBM without both RiskTSTransform(1, ...) and RiskTSIntegrate(1, ...) is #VALUE! in @RISK"))
					' Clearing shapeRead rather than found stops the type and parameter reads
					' below. found is untouched and stays False.
					shapeRead = False
				End If
			End If
			If shapeRead Then
				' Only two model arguments are read, matching the 3 passed to readTimeSeriesShape
				' above.
				stringmap.addElement("type", "tsGBM")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsSigma")
				found = True
			End If
		End If
		If tmpString Like "RiskGBMJD(*".ToUpper Then
			' RISKGBM(* above does not match RISKGBMJD(, so RiskGBMJD never reaches the RiskGBM
			' conversion and gets only this note.
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Not converted: RiskGBMJD has a Poisson number of jumps in a period, " & prefixname & "TimeGBMAJ at most one, up or down at random"))
			found = False
		End If
		If tmpString Like "RiskBMMR(*".ToUpper Then
			' RISKBMMR(* does not match RISKBMMRJD(, which gets only the note in the next block.
			' Four model arguments are read here, so 5 is passed.
			If readTimeSeriesShape(stringmap, formula, 5) Then
				stringmap.addElement("type", "tsBMMR")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsSigma")
				addStringParameter(stringmap, formula, 3, "tsAlpha")
				addStringParameter(stringmap, formula, 4, "tsY0")
				found = True
			End If
		End If
		If tmpString Like "RiskBMMRJD(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Not converted: RiskBMMRJD reverts to the mean in continuous time with a Poisson number of jumps in a period, " & prefixname & "TimeGBMAJVR reverts the logarithm once a period and jumps at most once, up or down at random"))
			found = False
		End If
		If tmpString Like "RiskGBMSeasonal(*".ToUpper Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("See " & prefixname & "TimeSeasonalGBM function in " & productname))
			found = False
		End If
		If tmpString Like "RiskMA1(*".ToUpper Then
			' RiskMA1 reads four model arguments, so 5 is passed to readTimeSeriesShape.
			If readTimeSeriesShape(stringmap, formula, 5) Then
				stringmap.addElement("type", "tsMA1")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsSigma")
				addStringParameter(stringmap, formula, 3, "tsB")
				addStringParameter(stringmap, formula, 4, "tsE0")
				found = True
			End If
		End If
		If tmpString Like "RiskMA2(*".ToUpper Then
			' RiskMA2 reads six model arguments, so 7 is passed, one past tsEm1 in position 6.
			If readTimeSeriesShape(stringmap, formula, 7) Then
				stringmap.addElement("type", "tsMA2")
				addStringParameter(stringmap, formula, 1, "tsMu")
				addStringParameter(stringmap, formula, 2, "tsSigma")
				addStringParameter(stringmap, formula, 3, "tsB1")
				addStringParameter(stringmap, formula, 4, "tsB2")
				addStringParameter(stringmap, formula, 5, "tsE0")
				addStringParameter(stringmap, formula, 6, "tsEm1")
				found = True
			End If
		End If

		' These list checks run after all the named blocks. A name that is also in a list ends
		' with found = False even if a block above set it True, and the note is added alongside
		' any type already recorded.
		If IsLikeOneInList(noStandardDistList, tmpString) Then
			' The note is added whatever type an earlier block recorded. Clearing found sends the
			' matched text back in nextPart unconverted.
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Consider using standard distribution parameters"))
			found = False
		End If

		' As with the other list checks, a match clears found even after a named block set it, and
		' any type already recorded stays in stringmap.
		If IsLikeOneInList(fitFunctionsList, tmpString) Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke(productname & " uses fitted distribution functions"))
			found = False
		End If

		' This check runs after every named block except the last two, so a listed name is handed
		' back even if one of those blocks converted it.
		If IsLikeOneInList(projectFunctionsList, tmpString) Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Review Lantario Software's Tamara project risk analysis software"))
			found = False
		End If

		' This check also runs after the time-series blocks. A name in this list is therefore
		' handed back even when readTimeSeriesShape succeeded and a ts type was recorded.
		If IsLikeOneInList(tsFunctionsList, tmpString) Then
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("See how time series models are fit to data in " & productname))
			found = False
		End If

		If IsLikeOneInList(deletedFunctionsList, tmpString) Then
			' The type is recorded as "deleted", but found is False, so the text is still handed
			' back in nextPart with the note.
			stringmap.addElement("type", "deleted")
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Deleted. Not necessary for model"))
			found = False
		End If

		' These last two blocks come after the list checks. For RiskDataCorrel and RiskResample,
		' found ends True even if a list entry above matched the same text.
		If tmpString Like "RiskDataCorrel(*".ToUpper Then
			stringmap.addElement("type", "datacorrel")
			addStringParameter(stringmap, formula, 1, "range1")
			addStringParameter(stringmap, formula, 2, "range2")
			addStringParameter(stringmap, formula, 3, "correltype")
			found = True
		End If
		If tmpString Like "RiskResample(*".ToUpper Then
			stringmap.addElement("type", "resample")
			addStringParameter(stringmap, formula, 1, "index")
			addStringParameter(stringmap, formula, 2, "data")
			' Unlike the notes on functions that are not converted, this note goes with a found
			' True result. The call is converted, and the note is attached to it.
			stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Consider using " & productname & " SIDs for resampling from other model results"))
			found = True
		End If

		' When nothing matched, the whole remaining text moves into nextPart and formula is
		' emptied. A leading RiskOutput or RiskCollect counts as processed even though found is
		' still False.
		If found = False And isOutput = False And isCollect = False Then
			' nextPart is ByRef, so the caller receives the unconverted text there. Emptying the
			' ByRef formula means the caller sees no remaining text after this call.
			nextPart = formula
			formula = ""
			' notProcessed is stored as the text "true" or "false", not as a Boolean.
			stringmap.addElement("notProcessed", "true")
		Else
			stringmap.addElement("notProcessed", "false")
		End If

		' addInputs runs on both paths, on the emptied formula when nothing matched. Its result is
		' kept only to decide the addMRInput step below.
		hasInputs = addInputs(stringmap, formula)
		' This is the exact complement of the test above, so one of the two paths always runs:
		' either the text is handed back, or it is built here.
		If found = True Or isOutput = True Or isCollect = True Then
			If Not IsTimeSeriesType(stringmap) Then
				' addOptionalParameters writes into the same maps that constructMRDistribution
				' receives, so it must run first. Time-series types skip it and also skip
				' addMRInput below.
				addOptionalParameters(stringmap, correlationmap, copulamap, formula)
			End If
			' constructMRDistribution receives r and tempMap after the RiskOutput block has run.
			' Any value stored under the ss key for this cell is already in tempMap when it is
			' called.
			nextPart = constructMRDistribution(stringmap, correlationmap, copulamap, r, tempMap)
			' addMRInput edits the already constructed nextPart. It runs only when addInputs
			' returned True and the type is not a time series.
			If hasInputs = True And Not IsTimeSeriesType(stringmap) Then
				addMRInput(nextPart, stringmap)
			End If
			' The text has to be captured before removeNextAtRiskComponent shortens formula,
			' because the overflow branch below rebuilds the source component from the difference.
			Dim origFormula As String = formula
			removeNextAtRiskComponent(formula)
			' Only time-series results are length-checked, and AndAlso skips the length test for
			' every other type. The converted text plus one more character must not exceed
			' MaxArrayFormulaLength; with a limit of 255, a 255-character nextPart is rejected. On
			' rejection the converted text is replaced by the source component, and found goes
			' back to False.
			If IsTimeSeriesType(stringmap) AndAlso nextPart.Length + 1 > MaxArrayFormulaLength Then
				' removeNextAtRiskComponent has cut the consumed component off the front of
				' formula, so the length difference gives back that component's source text. For
				' example, origFormula "RiskAR1(0,1,0.5,0)+A1" (21 characters) leaving "+A1" (3
				' characters) gives the first 18 characters, "RiskAR1(0,1,0.5,0)".
				nextPart = origFormula.Substring(0, origFormula.Length - formula.Length)
				' With a limit of 255, a 254-character result passes because 254 + 1 = 255 is not
				' greater than 255. This branch is reached only when the time-series result is
				' longer.
				stringmap.addElement("notProcessed", "true")
				stringmap.addElement("comment", Launcher.GetLocalization.Invoke("Not converted: the converted time series is longer than the 255 characters Excel takes in an array formula"))
				' Clearing found makes the method return False even though nextPart holds text.
				' Unlike the unmatched case, formula here is the shortened remainder rather than
				' empty, and notProcessed "true" is added on top of the "false" recorded above.
				found = False
			End If
		End If
		' The result is found alone. A call that only matched RiskOutput or RiskCollect is still
		' built into nextPart and marked notProcessed "false", yet it returns False. A time-series
		' result rejected for length also returns False.
		convertAtRiskPart = found
	End Function

End Class
