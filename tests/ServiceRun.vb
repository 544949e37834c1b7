Imports System.IO

''' <summary>
''' The built OBRILOR.exe, copied to its own folder and run under mono-service as its users run it.
''' </summary>
Friend Class ServiceRun
    Implements IDisposable

    ''' <summary>
    ''' Each run copies the build into a fresh folder so that its lock file and logs folder are its
    ''' own. AppFolder must stay declared above LockFile, because field initializers run in
    ''' declaration order and LockFile is built from it.
    ''' </summary>
    Private ReadOnly AppFolder As String = NewFolder()
    Private ReadOnly LockFile As String = Path.Combine(AppFolder, "service.lock")
    ''' <summary>
    ''' Read from the lock file by Start; it stays zero until then.
    ''' </summary>
    Private Pid As Integer

    ''' <summary>
    ''' Passed to Mono as a local event log store, so entries the service writes to the event log
    ''' land as files here for EventLog to read.
    ''' </summary>
    Friend ReadOnly EventLogFolder As String = NewFolder()

    Friend Shared Function Start(databasePath As String) As ServiceRun
        Dim run As New ServiceRun()
        Dim built = BuiltFolder
        For Each file In Directory.GetFiles(built, "*", SearchOption.AllDirectories)
            ' Keeps each file's path relative to the build folder; for example, built "/b" and
            ' file "/b/x/y.dll" give "x/y.dll". The +1 drops the separator, so the build folder
            ' path must not end in one.
            Dim target = Path.Combine(run.AppFolder, file.Substring(built.Length + 1))
            ' Subfolders of the build must exist before File.Copy can write into them.
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        ' -d:/ sets the service's working folder and -l: names the lock file where mono-service
        ' writes the pid. The database path is passed to OBRILOR.exe as its argument.
        Dim info As New ProcessStartInfo("mono-service", $"-d:/ -l:{run.LockFile} {Path.Combine(run.AppFolder, "OBRILOR.exe")} {databasePath}") With {.UseShellExecute = False}
        ' Makes Mono resolve Windows-style paths and case-insensitive names on this file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & run.EventLogFolder
        ' mono-service puts the service in the background, so this returns while the service keeps
        ' running; the pid has to come from the lock file.
        Process.Start(info).WaitForExit()
        ' The lock file can exist before the pid is written into it, and ReadText gives "" while
        ' the file can't be read, so the wait needs both checks.
        WaitFor(Function() IO.File.Exists(run.LockFile) AndAlso ReadText(run.LockFile).Trim() <> "")
        run.Pid = CInt(ReadText(run.LockFile).Trim())
        Return run
    End Function

    Friend ReadOnly Property IsRunning As Boolean
        Get
            ' Linux keeps a /proc entry for each live process; with Pid still zero this is false.
            Return Directory.Exists("/proc/" & Pid)
        End Get
    End Property

    Friend Function Log() As String
        Dim folder = Path.Combine(AppFolder, "logs")
        ' Gives "" before the service has created its logs folder, so callers can poll it.
        Return If(Directory.Exists(folder), String.Concat(Directory.GetFiles(folder).Select(AddressOf ReadText)), "")
    End Function

    Friend Function EventLog() As String
        Return String.Concat(Directory.GetFiles(EventLogFolder, "*", SearchOption.AllDirectories).Select(AddressOf ReadText))
    End Function

    Friend Sub [Stop]()
        ' A plain kill sends SIGTERM, which lets mono-service run the service's stop path. The
        ' loop then waits up to 20 s for the process to go.
        If IsRunning Then Process.Start("kill", Pid.ToString()).WaitForExit()
        WaitFor(Function() Not IsRunning)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Forced kill for runs that were never stopped, such as after a failed assertion; after
        ' Stop, IsRunning is false and nothing happens.
        If IsRunning Then Process.Start("kill", "-9 " & Pid).WaitForExit()
    End Sub

    ''' <summary>The text of a file that another process may be writing; "" while it can't be read.</summary>
    Friend Shared Function ReadText(file As String) As String
        Try
            ' Sharing ReadWrite and Delete lets the file be read while the service still has it
            ' open for writing or removes it.
            Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete), reader As New StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        Catch ex As IOException
            ' Turns a file that is missing or locked into "" so WaitFor conditions simply try
            ' again.
            Return ""
        End Try
    End Function

    Friend Shared Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim until = DateTime.Now.AddSeconds(seconds)
        ' The condition is checked before the deadline, so a true condition returns at once; with
        ' the default 20 s it makes about 100 checks, 200 ms apart.
        While Not condition()
            If DateTime.Now > until Then Throw New TimeoutException("The service did not get there in time.")
            Threading.Thread.Sleep(200)
        End While
    End Sub
End Class
