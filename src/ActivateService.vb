' Wraps licence-key lookups for one application name. Every read of the key list queries the
' activator again, and the enabled count and trial flag are worked out from that fresh list.
Imports UnifaceActivator

Public Class ActivateService
    Public Sub New(applicationName As String)
        Me.ApplicationName = applicationName
    End Sub

    Private _ApplicationName As String
    Public Property ApplicationName As String
        Get
            Return _ApplicationName
        End Get
        Private Set(value As String)
            _ApplicationName = value
        End Set
    End Property

    Public ReadOnly Property ActivatedKeys As List(Of ActivatedKey)
        Get
            Return Activator.GetActivatedKeys(ApplicationName)

        End Get
    End Property


    Public ReadOnly Property EnableKeyCount As Integer
        Get
            Return ActivatedKeys.Where(Function(c) c.IsEnable).Count
        End Get
    End Property

    Public ReadOnly Property IsTrial As Boolean
        Get
            ' True when no key is enabled, including when no keys are activated at all.
            Return EnableKeyCount = 0
        End Get
    End Property
End Class
