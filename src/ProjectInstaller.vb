' Appends the quoted database path as a slash-prefixed argument to the service's launch command,
' which OnStart reads back.
Imports System.Configuration.Install
Imports Usecases

Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'この呼び出しは、コンポーネント デザイナで必要です。
        InitializeComponent()

    End Sub

    Public Overrides Sub Install(stateSaver As IDictionary)
        Context.Parameters("assemblypath") &= " /""" + ApplicationPathService.GetDatabasePath + """"
        MyBase.Install(stateSaver)
    End Sub
End Class
