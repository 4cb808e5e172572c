Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.Office.Interop

Partial Public Class CrystalBallUtil
    ''' <summary>
    ''' Every field is text and starts empty rather than Nothing, so string operations on an unset
    ''' field do not fail.
    ''' </summary>
    Private Class RptDecVar
        Public Name As String = ""
        Public Sheet As String = ""
        Public CellA1 As String = ""
        Public TypeStr As String = ""
        Public LowStr As String = ""
        Public HighStr As String = ""
        Public StepStr As String = ""
    End Class

    ''' <summary>
    ''' A new entry starts as a decision (DecType 0) with lower bound, upper bound and step all
    ''' zero.
    ''' </summary>
    Private Class CBOptDec
        Public DisplayName As String = ""
        Public DecType As Integer = 0 ' 6 = constant, 0 = Decision
        Public Lb As Double = 0 ' Lower Bound
        Public Ub As Double = 0 ' Upper Bounds
        Public [Step] As Double = 0 ' Steps
    End Class

    Private Class CBOptItem
        Public DisplayName As String = ""
        Public ForecastCell As String = ""

        Public ObjType As Integer = 1 ' 0 = Statistic, 1 = TargetValue

        ' for objective only
        Public Stat As Integer = 0 '(maps to Options.Goals.objects(iRow).Goals.stat In a CrystalBall object) 0 = Mean, 1 = Median, 2 = StdDev
        Public SVal1 As Double = 0
        Public SVal2 As Double = 0

        ' for objective only
        Public TargetValue As Double = 0

        ' For constraint and requirement
        Public Cond As Integer = 0 '(0=e, 1= >=, 2= <=, 3= "-")
        Public CVal1 As Double = 0 '(lower value)
        Public CVal2 As Double = 0 '(upper value)

        ' For extra constraint
        Public Equation As String = ""

        Public ConType As Integer = 0 ' 0 = normal constraint, 1 = extra constraint

        ' Specification design criteria target sheet only
        Public SpecLsl As Double = 0
        Public SpecUsl As Double = 0
        Public SpecTarget As Double = 0
    End Class

    ''' <summary>
    ''' The lists are created with the model, so they start empty rather than Nothing, and Ok stays
    ''' False until a caller sets it.
    ''' </summary>
    Private Class CBOptModel
        Public [Ok] As Boolean = False
        Public [Error] As String = ""
        Public Decisions As New List(Of CBOptDec)
        Public Objectives As New List(Of CBOptItem)
        Public Requirements As New List(Of CBOptItem)
        Public Constraints As New List(Of CBOptItem)
    End Class
End Class
