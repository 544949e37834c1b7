' Stand-in for the licence-activation library (a licence server). It always refuses: no key is
' ever activated, so every product stays in trial.

Public Class ActivatedKey
    Public Property IsEnable As Boolean
End Class

Public Class Activator
    Public Shared Function GetActivatedKeys(applicationName As String) As List(Of ActivatedKey)
        Return New List(Of ActivatedKey)
    End Function
End Class
