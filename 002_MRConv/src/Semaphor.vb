''' <summary>
''' One-way latch: trigger(True) sets the state, and no member ever clears it.
''' </summary>
Public Class Semaphor

    Dim state As Boolean = False

    Public Sub trigger(ByVal trg As Boolean)
        If state = False And trg = True Then
            state = True
        End If
    End Sub

    Public Function getState() As Boolean
        getState = state
    End Function

End Class
