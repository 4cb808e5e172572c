''' <summary>
''' Turns a list of comment strings into pie points: each distinct string becomes one entry, in
''' first-seen order, whose Value is its share of the whole list, and GetDataPoints returns those
''' entries.
''' </summary>
Public Class DataPointCommentPie
    Public Property Argument As String
    Public Property Value As Double

    Dim dataList As List(Of DataPointCommentPie)

    Dim count As Double
    Public Sub New()

    End Sub

    Public Sub New(commentsList As List(Of String))
        dataList = New List(Of DataPointCommentPie)
        count = commentsList.Count
        For Each item In commentsList
            ' Skips repeats, so {"a","b","a"} gives a = 2/3 and b = 1/3.
            If dataList.Where(Function(i) i.Argument = item).Count = 0 Then
                dataList.Add(New DataPointCommentPie With {
                             .Argument = item,
                             .Value = commentsList.Where(Function(i) i = item).Count / count})
            End If

        Next
    End Sub

    Public Function GetDataPoints() As List(Of DataPointCommentPie)

        Return dataList
    End Function
End Class
