Imports System.Diagnostics

Public Class DiagnosticService
    Implements IDisposable

    Shared ReadOnly logger As Serilog.ILogger = LoggerFactory.CreateLogger
    ''' <summary>
    ''' Read only in the constructor, so changing it afterwards does not affect a timer that already
    ''' exists.
    ''' </summary>
    Public Shared Interval As TimeSpan = TimeSpan.FromMinutes(30)
    Public CollectItems As IEnumerable(Of PerformanceCounter) = Enumerable.Empty(Of PerformanceCounter)
    Private Timer As Timers.Timer

    Public Sub New()
        Me.Timer = New Timers.Timer(Interval.TotalMilliseconds)
        AddHandler Timer.Elapsed, Sub(sender, e)
                                      Me.WriteDiagnostics()
                                  End Sub
        Me.CollectItems = CreatePerformanceCounters()
    End Sub

    Public Sub Start()
        ' Logs one sample at once and then one every Interval; rate counters such as "% Processor
        ' Time" read 0 on their first NextValue.
        Me.WriteDiagnostics()
        Me.Timer.Start()
    End Sub

    ''' <summary>
    ''' Stops the timer and releases it and the counters.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Timer.Stop()
        Me.Timer.Dispose()
        For Each counter In Me.CollectItems
            counter.Dispose()
        Next
    End Sub


    Private Sub WriteDiagnostics()
        Dim diagnostic = (From counter As PerformanceCounter In CollectItems
                          Select New With {.Name = $"{counter.CategoryName}\{counter.CounterName}\{counter.InstanceName}", .Value = counter.NextValue()}).ToArray()
        logger.Information("{@Diagnostic}", New With {.Diagnostic = diagnostic})
    End Sub

    Private Function CreatePerformanceCounters() As IEnumerable(Of PerformanceCounter)
        Dim items As New List(Of PerformanceCounter) From {New PerformanceCounter("Processor", "% Processor Time", "_Total"),
                    New PerformanceCounter("Memory", "Available Mbytes")}
        ' Resolved once at construction; the Process counters below stay bound to this instance
        ' name.
        Dim processInstanceName = GetInstanceName(Process.GetCurrentProcess.Id)
        items.Add(New PerformanceCounter("Process", "% Processor Time", processInstanceName))
        items.Add(New PerformanceCounter("Process", "Virtual Bytes", processInstanceName))
        items.Add(New PerformanceCounter("Process", "Private Bytes", processInstanceName))
        items.Add(New PerformanceCounter("Process", "Working Set", processInstanceName))
        Return items
    End Function

    Private Function GetInstanceName(pid As Integer) As String
        ' List of Instance Name of process object.
        Dim category As New PerformanceCounterCategory("Process")
        ' Matches the instance whose "ID Process" equals the pid, or (Mono) whose name is "PID/name"; instances whose counter
        ' cannot be read are skipped.
        For Each instance As String In category.GetInstanceNames()
            ' You want to create PerformanceCounter for the Instance object
            ' which has the Process ID performance counters value is same as target pid.
            Using processCounter As New PerformanceCounter("Process", "ID Process", instance, True)
                Try
                    If processCounter.RawValue = pid OrElse instance.StartsWith($"{pid}/") Then
                        Return instance
                    End If
                Catch ex As Exception

                End Try
            End Using
        Next
        ' Thrown from the constructor when no instance matches.
        Throw New Exception($"Could not get Instance. PID={pid}")
    End Function
End Class
