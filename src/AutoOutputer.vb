Imports Models
Imports Usecases

''' <summary>
''' Writes one view's drawing script at Start and then every RefreshCycle seconds.
''' </summary>
Public Class AutoOutputer
    Implements IDisposable

    Shared ReadOnly Logger As Serilog.ILogger = LoggerFactory.CreateLogger
    Private ReadOnly Config As AutoViewConfig
    Private ReadOnly OutputPath As String
    Private Timer As Threading.Timer

    Public Sub New(autoViewConfig As AutoViewConfig, outputPath As String)
        Me.Config = autoViewConfig
        Me.OutputPath = outputPath
    End Sub

    Public Sub Start()
        ' Due time zero runs the first output at once on a pool thread. A RefreshCycle of 0 makes
        ' the timer fire only that once.
        Timer = New Threading.Timer(Sub(state) Output(), Nothing, TimeSpan.Zero, TimeSpan.FromSeconds(Config.RefreshCycle))
    End Sub

    Private Sub Output()
        ' A tick that finds the previous one still writing is dropped, not queued. Returning
        ' before Try keeps Finally from exiting a lock this tick never took.
        If Not Threading.Monitor.TryEnter(Me) Then Return
        Try
            Dim service As New ResourceDataDatastoreService()
            ' The service and the part models are rebuilt on each tick, so nothing read on one
            ' tick carries over to the next.
            Dim parts = Config.View.ViewParts.Select(Function(p) AutoPartsModelFactory.Create(service, p)).ToList()
            Dim js As New Text.StringBuilder
            ' Parts with a lower ZIndex are written earlier in the script.
            For Each part In parts.OrderBy(Function(p) p.ZIndex)
                part.RefreshResource(Config.Parameters)
                js.AppendLine(part.GetCreateJS(Config.View.Width, Config.View.Height))
            Next
            Dim viewJs = OBRILOR.OriginalViewJs.Replace("'ViewWidth'", Config.View.Width).Replace("'ViewHeight'", Config.View.Height).Replace("'ViewScript'", js.ToString())
            IO.File.WriteAllText(IO.Path.Combine(OutputPath, "views", Config.View.TitleFileName & ".js"), viewJs)
        Catch ex As Exception
            ' The error is logged and swallowed, so the timer keeps firing on later ticks.
            Logger.Error(ex, $"{Config.View?.Title}の出力でエラーが発生しました。")
        Finally
            Threading.Monitor.Exit(Me)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer?.Dispose()
    End Sub
End Class
