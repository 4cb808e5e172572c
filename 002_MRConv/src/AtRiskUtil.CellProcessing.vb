Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports System.Drawing.Drawing2D


Partial Public Class AtRiskUtil

    Public Sub beginCell()
        arr = False
    End Sub


    Public ReadOnly Property requiresArrayEntry() As Boolean
        Get
            Return arr
        End Get
    End Property

    Public Function processCell(ByRef r As Microsoft.Office.Interop.Excel.Range, ByRef stringmap As StringMap, ByRef correlationmap As StringMap, ByRef copulamap As CopulaMap, tempMap As StringMap, ByRef isarr As Boolean, ByRef hasAtRisk As Boolean) As String
        convcell = r
        Return processFormula(r.Formula, r, stringmap, correlationmap, copulamap, tempMap, isarr, hasAtRisk)

    End Function

    Public Function processFormula(ByVal formula As String, ByRef r As Microsoft.Office.Interop.Excel.Range, ByRef stringmap As StringMap, ByRef correlationmap As StringMap, ByRef copulamap As CopulaMap, tempMap As StringMap, ByRef isarr As Boolean, ByRef hasAtRisk As Boolean) As String


        Dim f As String = formula
        Dim ans As String = ""
        Dim nextPart As String = ""

        ' Each pass must shorten f, or this loop never ends.
        While f <> ""

            ' Eat the non-AtRisk part of the formula
            eatNonAtRiskPart(f, nextPart)
            ans &= nextPart

            If f <> "" Then

                'Convert the AtRisk function. Its links and input name are its own, not those of the
                ' component before it in the same cell.
                For Each key As String In {"corrMat", "corrIndex", "corrDepMat", "corrCoeff", "copulaRef", "copulaIndex", "inputname", "inputunits"}
                    stringmap.ClearElement(key)
                Next

                hasAtRisk = convertAtRiskPart(f, r, nextPart, stringmap, correlationmap, copulamap, tempMap)
                isarr = arr
                ans &= nextPart

            End If

        End While

        Return ans

    End Function

    Public Sub eatNonAtRiskPart(ByRef formula As String, ByRef nextPart As String)

        Dim i As Integer = 1
        Dim inString As Boolean = False
        ' Scans forward one character at a time until the remaining text starts a risk function
        ' outside a quoted text; i is 1-based, as Mid expects.
        Do While inString Or Not hasAtRiskC(Mid(formula, i))
            If Mid(formula, i, 1) = """" Then inString = Not inString
            i += 1
            ' With no risk function left, i stops at Len+1, so all the text goes to nextPart and
            ' formula becomes empty; "=A1+B1" stops at i=7.
            If i > Len(formula) Then Exit Do
        Loop

        nextPart = Mid(formula, 1, i - 1)
        formula = Mid(formula, i)


    End Sub

End Class
