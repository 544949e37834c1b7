' Holds shared single instances of the datastore, activation and diagnostic services. Each
' instance is created on the first read of its property and then reused, because no field is ever
' cleared. OBRILOR.OnStart reads DiagnosticService first, so that instance exists before the
' settings load.
Imports Usecases

Public Class Services
    Private Shared _ViewDatastoreService As ViewDatastoreService
    Public Shared ReadOnly Property ViewDatastoreService As ViewDatastoreService
        Get
            If IsNothing(_ViewDatastoreService) Then
                _ViewDatastoreService = New ViewDatastoreService()
            End If
            Return _ViewDatastoreService
        End Get
    End Property
    Private Shared _ResourceDatastoreService As ResourceDatastoreService
    Public Shared ReadOnly Property ResourceDatastoreService As ResourceDatastoreService
        Get
            If IsNothing(_ResourceDatastoreService) Then
                _ResourceDatastoreService = New ResourceDatastoreService()
            End If
            Return _ResourceDatastoreService
        End Get
    End Property

    Private Shared _PartsDatastoreService As PartsDatastoreService
    Public Shared ReadOnly Property PartsDatastoreService As PartsDatastoreService
        Get
            If IsNothing(_PartsDatastoreService) Then
                _PartsDatastoreService = New PartsDatastoreService()
            End If
            Return _PartsDatastoreService
        End Get
    End Property

    Private Shared _AutoViewDatastoreService As AutoViewDatastoreService
    Public Shared ReadOnly Property AutoViewDatastoreService As AutoViewDatastoreService
        Get
            If IsNothing(_AutoViewDatastoreService) Then
                _AutoViewDatastoreService = New AutoViewDatastoreService()
            End If
            Return _AutoViewDatastoreService
        End Get
    End Property

    Private Shared _AutoOutputDatastoreService As AutoOutputDatastoreService
    Public Shared ReadOnly Property AutoOutputDatastoreService As AutoOutputDatastoreService
        Get
            If IsNothing(_AutoOutputDatastoreService) Then
                _AutoOutputDatastoreService = New AutoOutputDatastoreService()
            End If
            Return _AutoOutputDatastoreService
        End Get
    End Property

    Private Shared _ActivateService As ActivateService
    Public Shared ReadOnly Property ActivateService As ActivateService
        Get
            If IsNothing(_ActivateService) Then
                _ActivateService = New ActivateService(My.Application.Info.ProductName)
            End If
            Return _ActivateService
        End Get
    End Property

    Private Shared _WebActivateService As ActivateService
    ''' <summary>
    ''' A separate instance from ActivateService, keyed on the product name plus "-WEB", so its
    ''' activated keys and trial state are queried independently.
    ''' </summary>
    Public Shared ReadOnly Property WebActivateService As ActivateService
        Get
            If IsNothing(_WebActivateService) Then
                _WebActivateService = New ActivateService(My.Application.Info.ProductName + "-WEB")
            End If
            Return _WebActivateService
        End Get
    End Property

    Private Shared _DiagnosticService As DiagnosticService
    Public Shared ReadOnly Property DiagnosticService As DiagnosticService
        Get
            ' The first read runs the DiagnosticService constructor, which builds its timer and
            ' performance counters. That constructor throws if no Process counter instance matches
            ' the current PID.
            If IsNothing(_DiagnosticService) Then
                _DiagnosticService = New DiagnosticService()
            End If
            Return _DiagnosticService
        End Get
    End Property
End Class
