' Holds the state and pattern lists that a Risk-formula converter works from, plus checks for
' whether a cell formula calls a Risk* function. The constructor sets the argument separator to a
' comma, clears the array flag and the correlation and copula row counters, and fills five lists
' of Like patterns. IsLikeOneInList tests a function text against one of those lists.
' mentionsAtRiskCall blanks out quoted text and then runs a regex search, and hasAtRiskContent
' applies it to a range's formula. A group of constants gives sheet names, row bounds, a marker
' and a chunk size for optimizer data.
Imports System.Text
Imports DevExpress.Utils.StructuredStorage.Internal.Writer
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports File = System.IO.File

Imports DevExpress.Data.Utils.ServerMode
Imports System.Collections.Generic

Partial Public Class AtRiskUtil

    Dim excelData As ExcelData
    Dim convertionSettings As ConvertionSettings

    Dim convcell As Microsoft.Office.Interop.Excel.Range
    Dim argSeparator As String
    Const MaxArrayFormulaLength As Integer = 255
    Dim arr As Boolean

    Dim correlation_row As Integer
    Dim copula_row As Integer

    Dim noStandardDistList As List(Of String)
    Dim fitFunctionsList As List(Of String)
    Dim projectFunctionsList As List(Of String)
    Dim tsFunctionsList As List(Of String)
    Dim deletedFunctionsList As List(Of String)

    Public Sub New(ByVal settings As ConvertionSettings, ByVal excelData As ExcelData, ByVal xlApp As Microsoft.Office.Interop.Excel.Application)
        Me.argSeparator = ","
        convertionSettings = settings
        Me.excelData = excelData
        Me.arr = False

        Me.correlation_row = 0
        Me.copula_row = 0

        ' Each pattern ends in "(*" so Like needs the exact name followed by an opening
        ' parenthesis. For example, "RISKEXPONALT(1,2)" matches "RISKEXPONALT(*", but
        ' "RISKEXPONALTD(1)" does not, because "D" comes where "(" is required. That is why every
        ' D variant is listed separately.
        noStandardDistList = New List(Of String)(New String() {
          "RiskBetaGeneralAlt(*", "RiskBetaGeneralAltD(*", "RiskBetaSubj(*", "RiskCauchyAlt(*", "RiskCauchyAltD(*", "RiskExponAlt(*", "RiskExtValueAlt(*",
          "RiskExtValueAltD(*", "RiskExtValueMinAlt(*", "RiskExtValueMinAltD(*", "RiskFatigueLifeAlt(*", "RiskFatigueLifeAltD(*", "RiskFrechetAlt(*",
          "RiskFrechetAltD(*", "RiskHypSecantAlt(*", "RiskHypSecantAltD(*", "RiskInvGaussAlt(*", "RiskInvGaussAltD(*", "RiskJohnsonMoments(*", "RiskLaplaceAlt(*",
          "RiskLaplaceAltD(*", "RiskLevyAlt(*", "RiskLevyAltD(*", "RiskLogisticAlt(*", "RiskLogisticAltD(*", "RiskParetoAlt(*",
          "RiskParetoAltD(*", "RiskPareto2Alt(*", "RiskPareto2AltD(*", "RiskPearson5Alt(*", "RiskPearson5AltD(*", "RiskRayleighAlt(*",
          "RiskRayleighAltD(*", "RiskTriangeAlt(*", "RiskTriangeAltD(*", "RiskUniformAlt(*", "RiskUniformAltD(*", "RiskWeibullAlt(*", "RiskWeibullAltD(*"
        })

        fitFunctionsList = New List(Of String)(New String() {"RiskFit(*", "RiskFitDistribution(*", "RiskFitStatistic(*", "RiskFitParameter(*"})
        projectFunctionsList = New List(Of String)(New String() {"RiskProjectAddDelay(*", "RiskProjectAddCost(*", "RiskProjectRemoveTask(*", "RiskProjectResourceAdd(*", "RiskProjectResourceRemove(*", "RiskProjectResourceUse(*"})
        tsFunctionsList = New List(Of String)(New String() {"RiskTSTransform(*", "RiskTSIntegrate(*", "RiskTSSeasonality(*", "RiskTSSync(*"})

        ' Uses the same "(*" form as the other lists, so a name that only begins like an entry,
        ' such as RiskSeedX(, does not match RiskSeed(*.
        deletedFunctionsList = New List(Of String)(New String() {
          "RiskCategory(*", "RiskConvergence(*", "RiskIsDate(*", "RiskLibrary(*", "RiskLock(*", "RiskSeed(*", "RiskStatic(*",
          "RiskFitDescription(*", "RiskConvergenceLevel(*", "RiskSensitivity(*", "RiskSensitivityStatChange(*"
        })
    End Sub


#Region "public"  'PUBLIC

    Public Function hasAtRiskContent(ByVal r As Microsoft.Office.Interop.Excel.Range) As Boolean
        ' The formula text goes through mentionsAtRiskCall. A cell holding a plain constant has no
        ' Risk call, so the result is False.
        Return mentionsAtRiskCall(r.Formula.ToString)
    End Function

    Public Shared prefixname As String = "Lantario"
    Public Shared productname As String = "ModelRisk"

    ' True if the formula has a real Risk* identifier followed by "(".
    ' Ignores text inside string / sheet-name literals so SHEET("My List Box")
    ' doesn't trip the test.
    Public Function mentionsAtRiskCall(ByVal formula As String) As Boolean
        If formula Is Nothing Then Return False
        Dim c() As Char = formula.ToCharArray()
        Dim inString As Boolean = False
        Dim inQuotedSheet As Boolean = False
        ' A double quote toggles string state only outside a quoted sheet name, and an apostrophe
        ' toggles sheet state only outside a string. Every character inside either, delimiters
        ' included, becomes a space, so the text keeps its length. A doubled "" toggles twice and
        ' leaves the state unchanged. Example: ='Risk(s)'!A1+RiskNormal(0,1) has its sheet name
        ' blanked, while RiskNormal( stays visible.
        For i As Integer = 0 To c.Length - 1
            Dim ch As Char = c(i)
            If ch = """"c AndAlso Not inQuotedSheet Then
                inString = Not inString
                c(i) = " "c
            ElseIf ch = "'"c AndAlso Not inString Then
                inQuotedSheet = Not inQuotedSheet
                c(i) = " "c
            ElseIf inString OrElse inQuotedSheet Then
                c(i) = " "c
            End If
        Next
        ' The lookbehind forbids a letter, digit or underscore before Risk, so MyRiskSum( does not
        ' match while +risknormal ( does, because case is ignored and spaces may come before the
        ' parenthesis.
        Return System.Text.RegularExpressions.Regex.IsMatch(
            New String(c),
            "(?<![A-Za-z0-9_])Risk[A-Za-z0-9_]*\s*\(",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Public Function IsLikeOneInList(ByRef someList As List(Of String), ByVal test As String) As Boolean
        For Each item As String In someList
            ' Both sides are upper-cased, so the match ignores case. Like treats * as any run of
            ' characters. The first hit returns True, and an empty list gives False.
            If test.ToUpper Like item.ToUpper Then
                Return True
            End If
        Next item
        Return False
    End Function

#End Region

#Region "Financial Risk Optimizer"

    Private Const RO_SHEET As String = "ro_HiddenInfo"
    Private Const RO_FIRST_ROW As Integer = 16
    Private Const RO_MAX_ROW As Integer = 400
    Private Const RO_UNSET As Double = 1.0E+299

    Private Const AROPT_SHEET_NAME As String = "ModelRiskOptimizer"
    Private Const AROPT_SHEET_NAME_OLD As String = "ModelRiskOptimizerOld"
    Private Const AROPT_REPO_MARKER As String = "MROPTREPO/2.0"
    Private Const AROPT_REPO_SLOT_WIDTH As Integer = 1
    Private Const AROPT_REPO_SCENARIO_NAME As String = "Converted"
    Private Const AROPT_REPO_SLOT0_COL As Integer = 5
    Private Const AROPT_CHUNK As Integer = 32000

#End Region

End Class
