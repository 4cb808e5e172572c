''' <summary>
''' Wraps one name string, empty unless given to the constructor.
''' </summary>
Public Class ReportItem_WrongName
    Dim Name As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal NameArg As String)
        Name = NameArg
    End Sub

End Class
