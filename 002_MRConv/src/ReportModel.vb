Public Class ReportModel
    Dim reportList As List(Of ReportItem) = New List(Of ReportItem)
    Public reportListWrongNames As StringMap = New StringMap ' matrix of renamed unallowed names ("WrongName", "RightName" - both of the type of ReportItem_WrongName)
    Public reportListDuplicateNames As StringMap = New StringMap ' matrix of deleted duplicate names ("DuplicateName", counter of deletions)
    Public Sub addItem(item As ReportItem)
        reportList.Add(item)
    End Sub
    Public Sub removeItem(item As ReportItem)
        ' ReportItem does not override Equals, so only the same instance is removed.
        reportList.Remove(item)
    End Sub
    ''' <summary>
    ''' Returns the live list, not a copy; reportForm binds its grid to it.
    ''' </summary>
    Public Function getDataSource() As List(Of ReportItem)
        Return reportList
    End Function
End Class
