' Runs as a Windows service that reads auto-output settings from the database named on its command
' line, builds a web output folder, and starts one outputer for each view configuration. Control
' passes from OnStart to Initialize, which copies the bundled Files tree, writes the view settings
' into autoView.js and extracts images and audio. The outputers start next, and OnStop disposes
' them. Any exception during startup is logged and stops the service.
Imports System.ServiceProcess
Imports System.Timers
Imports Models
Imports Usecases

Public Class OBRILOR
    ''' <summary>
    ''' Filled in OnStart with one outputer for each AutoViewConfig of every setting that has an
    ''' AutoView.
    ''' </summary>
    Private AutoOutputers As New List(Of AutoOutputer)
    Private Shared _DatabasePath As String = String.Empty
    Shared ReadOnly Logger As Serilog.ILogger = LoggerFactory.CreateLogger
    Private Shared _OriginalViewJs As String
    Public Shared ReadOnly Property OriginalViewJs As String
        Get
            ' Read once from Files\views\view.js under the install folder and cached for the
            ' process lifetime, so later edits to that file are not seen.
            If IsNothing(_OriginalViewJs) Then
                _OriginalViewJs = IO.File.ReadAllText(IO.Path.Combine(My.Application.Info.DirectoryPath, "Files", "views", "view.js"))
            End If
            Return _OriginalViewJs
        End Get
    End Property

    Protected Overrides Sub OnStart(ByVal args() As String)
        MigrateService.SetInitializer()
        Services.DiagnosticService.Start()
        Dim sw As New Stopwatch()
        sw.Start()
        ' Reads the process command line, not args, and the last argument ending in .sdf wins.
        ' ProjectInstaller adds this argument with a slash prefix, so /D:\db.sdf becomes
        ' D:\db.sdf.
        For Each arg In Environment.GetCommandLineArgs
            If arg.EndsWith(".sdf") Then
                _DatabasePath = arg.TrimStart("/")
            End If
        Next

        Try
            Logger.Debug($"Begin WebOutputService.GetSetting Elapsed Time={sw.ElapsedMilliseconds}ms")
            Dim autoOutputs = WebOutputService.GetSetting(_DatabasePath)
            Logger.Debug($"Complete WebOutputService.GetSetting Elapsed Time={sw.ElapsedMilliseconds}ms")

            ' Each failed precondition throws into the Catch below, which stops the service.
            If IsNothing(autoOutputs) OrElse Not autoOutputs.Any Then
                Throw New Exception("自動出力設定が存在しません")
            End If

            If String.IsNullOrEmpty(autoOutputs.FirstOrDefault.OutputPath) Then
                Throw New Exception("出力先設定が存在しません")
            End If

            ' This passes when any one setting has an AutoView; the settings without one are left
            ' out below.
            If autoOutputs.All(Function(o) IsNothing(o.AutoView)) Then
                Throw New Exception("オートビュー設定が存在しません")
            End If
            Dim viewOutputs = autoOutputs.Where(Function(o) Not IsNothing(o.AutoView)).ToList()

            Logger.Debug($"Begin Initialize Elapsed Time={sw.ElapsedMilliseconds}ms")
            ' Only the first setting's OutputPath gets the folder tree and assets, while each
            ' outputer below gets its own setting's path.
            Initialize(autoOutputs.FirstOrDefault.OutputPath, viewOutputs.Select(Function(ao) ao.AutoView).Distinct.ToList)
            Logger.Debug($"Complete Initialize Elapsed Time={sw.ElapsedMilliseconds}ms")

            Logger.Debug($"Begin Create Outputer Elapsed Time={sw.ElapsedMilliseconds}ms")
            For Each autoOutput In viewOutputs
                For Each autoViewConfig In autoOutput.AutoView.AutoViewConfigs
                    AutoOutputers.Add(New AutoOutputer(autoViewConfig, autoOutput.OutputPath))
                Next
            Next
            Logger.Debug($"Complete Create Outputer Elapsed Time={sw.ElapsedMilliseconds}ms")
            ' ForEach returns only after every Start call has returned. A failure surfaces as an
            ' AggregateException, which the Catch below handles.
            Parallel.ForEach(AutoOutputers, Sub(aop) If Not IsNothing(aop) Then aop.Start())
        Catch ex As Exception
            Logger.Error(ex, "起動時にエラーが発生しました。")
            ExitCode = 0
            AutoLog = False
            Me.Stop()
        End Try

    End Sub

    Private Sub Initialize(path As String, autoviews As List(Of AutoView))
        Dim outputDirectory As New IO.DirectoryInfo(path)
        If Not outputDirectory.Exists Then
            outputDirectory.Create()
        End If

        Dim viewsDirectory As New IO.DirectoryInfo(IO.Path.Combine(path, "views"))
        If Not viewsDirectory.Exists Then
            viewsDirectory.Create()
        End If

        Dim imageDirectory As New IO.DirectoryInfo(IO.Path.Combine(viewsDirectory.FullName, "images"))
        If Not imageDirectory.Exists Then
            imageDirectory.Create()
        End If

        Dim audioDirectory As New IO.DirectoryInfo(IO.Path.Combine(viewsDirectory.FullName, "audio"))
        If Not audioDirectory.Exists Then
            audioDirectory.Create()
        End If

        'vendorsフォルダの更新
        For Each f In (From c In IO.Directory.GetFiles(IO.Path.Combine(My.Application.Info.DirectoryPath, "Files"), "*", IO.SearchOption.AllDirectories)
                       Select New IO.FileInfo(c))
            ' Every file under Files, at any depth, is copied by its name alone into the output
            ' root, overwriting existing copies. This restores the autoView.js template before it
            ' is read below.
            f.CopyTo(IO.Path.Combine(path, f.Name), True)
        Next

        Dim favicon As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "Files", "favicon.ico")
        If IO.File.Exists(favicon) Then
            IO.File.Copy(favicon, IO.Path.Combine(path, "favicon.ico"), True)
        End If


        Dim autoViewJs = IO.File.ReadAllText(IO.Path.Combine(path, "autoView.js"))
        ' The placeholders are replaced together with their quotes, so the view JSON and the menu
        ' flag are inserted as code rather than as strings.
        autoViewJs = autoViewJs.Replace("'ReplaceViewSettings'", AutoOutputsJsonConverter.Convert(autoviews)).Replace("'IsDisplayMenu'", WebOutputService.IsDisplayMenu(_DatabasePath).ToJSString())
        IO.File.WriteAllText(IO.Path.Combine(path, "autoView.js"), autoViewJs)

        Dim autoViewConfigs = autoviews.SelectMany(Function(c) c.AutoViewConfigs).ToList

        ' Collects Image contents from every view part of all configs.
        For Each vc In (From c In autoViewConfigs
                        Select c.View _
                        ).SelectMany(Function(c) c.ViewParts).SelectMany(Function(c) c.ViewContents _
                        ).Where(Function(c) c.ViewContentsType = ViewContents.ViewContentsTypes.Image)

            If Not String.IsNullOrEmpty(vc.ImageSourceBindSetting.DefaultValue) Then
                ' Invalid Base64 throws a FormatException here, which ends startup.
                Dim imageBytes = Convert.FromBase64String(vc.ImageSourceBindSetting.DefaultValue)
                IO.File.WriteAllBytes(IO.Path.Combine(imageDirectory.FullName, $"{vc.ID}.png"), imageBytes)
            End If
        Next

        For Each outputView In (From c In autoViewConfigs
                                Select c.View)
            For Each ac In outputView.ViewParts.SelectMany(Function(c) c.ViewContents
                           ).Where(Function(c) c.ViewContentsType = ViewContents.ViewContentsTypes.AudioIcon)
                Dim audioPath = ac.GetAudio.Path
                ' A missing path or file is only written to the event log and does not stop
                ' startup.
                If String.IsNullOrEmpty(audioPath) Then
                    EventLog.WriteEntry($"{outputView.Title}(ID={outputView.ID})の音声設定で、パスが未指定です。", EventLogEntryType.Warning)
                ElseIf Not IO.File.Exists(audioPath) Then
                    EventLog.WriteEntry($"{outputView.Title}(ID={outputView.ID})の音声ファイルが見つかりませんでした。 ファイルパス={audioPath}", EventLogEntryType.Error)
                Else
                    ' Audio files are copied by file name alone, so two sources with the same name
                    ' leave only the last one copied.
                    Dim audioCopyPath = IO.Path.Combine(audioDirectory.FullName, IO.Path.GetFileName(audioPath))
                    IO.File.Copy(audioPath, audioCopyPath, True)
                End If
            Next
        Next

    End Sub


    ''' <summary>
    ''' If startup failed partway, only the outputers already added are disposed.
    ''' </summary>
    Protected Overrides Sub OnStop()
        For Each t In AutoOutputers
            t.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' OnStart ignores its args in favour of the process command line, so passing Nothing is
    ''' enough. The method then blocks until Enter is pressed before calling OnStop.
    ''' </summary>
    Public Sub TestStart()
        'テストよう関数を用意
        OnStart(Nothing)
        Console.ReadLine()
        OnStop()
    End Sub
End Class

Module TestConsole
    Public Sub Main()
        Dim app As New OBRILOR
        app.TestStart()
    End Sub

End Module
