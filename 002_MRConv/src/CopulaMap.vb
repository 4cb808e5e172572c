''' <summary>
''' Ordered map from a copula reference (such as 'Sheet1'!G1:H3) to its CopulaArgs. Positions are
''' 1-based, as in StringMap; adding a known key replaces its value and keeps its position.
''' </summary>
Public Class CopulaMap

    Dim nameList As New List(Of String)
    Dim elementList As New Dictionary(Of String, CopulaArgs)

    Public Sub addElement(ByVal name As String, ByVal value As CopulaArgs)
        If Not elementList.ContainsKey(name) Then nameList.Add(name)
        elementList(name) = value
    End Sub

    ''' <summary>
    ''' Throws for an unknown key; the callers take the exception as "no such copula".
    ''' </summary>
    Public Function findElement(ByVal name As String) As CopulaArgs
        Return elementList(name)
    End Function

    ''' <summary>
    ''' Returns the 1-based position, or -1 when absent.
    ''' </summary>
    Public Function getElementIndex(ByVal name As String) As Integer
        Dim i As Integer = nameList.IndexOf(name)
        If i < 0 Then Return -1
        Return i + 1
    End Function

End Class
