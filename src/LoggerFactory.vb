Imports Serilog

Public Class LoggerFactory
    Private Shared ReadOnly SharedLogger As New Lazy(Of ILogger)(
        Function() New LoggerConfiguration().MinimumLevel.Debug().WriteTo.File(
            IO.Path.Combine(My.Application.Info.DirectoryPath, "logs", "OBRILOR-.log"), rollingInterval:=RollingInterval.Day).CreateLogger())

    ''' <summary>
    ''' One logger for all callers, writing from Debug up to a daily file in "logs" beside the exe.
    ''' </summary>
    Public Shared Function CreateLogger() As ILogger
        Return SharedLogger.Value
    End Function
End Class
