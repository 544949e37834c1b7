<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class OBRILOR
    Inherits System.ServiceProcess.ServiceBase

    'サービスがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' メイン エントリ ポイントです。
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New OBRILOR}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'コンポーネント デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 次のプロシージャは Windows サービス コンポーネントで必要です。
    'Windows サービス デザイナを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        '
        'OBRILOR
        '
        Me.ServiceName = "OBRILOR"

    End Sub

End Class
