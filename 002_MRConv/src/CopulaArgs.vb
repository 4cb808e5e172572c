''' <summary>
''' One copula read from a RiskCopula range: its type (GAUSSIAN, T, EMPIRICAL, CLAYTON, ...), its
''' size, and the references that become its arguments.
''' </summary>
Public Class CopulaArgs
    Public CopulaType As String = ""
    Public CopulaSize As Integer = 1
    Public SimpleArg As String
    Public MatrixArg As String
End Class
