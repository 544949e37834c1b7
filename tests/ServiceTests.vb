Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Usecases
Imports Xunit

Public Class ServiceTests

    ''' <summary>The README's example settings, writing into output.</summary>
    Private Shared Function ExampleDatabase(output As String, ParamArray changes() As String) As String
        Dim path = Database()
        ' The changes are joined with line feeds and run after the example script, so they alter
        ' its rows. @out and @example bind the output folder and the example folder as parameters
        ' for that script.
        Execute(path, File.ReadAllText(IO.Path.Combine(Root, "example", "example.sql")) & String.Join(vbLf, changes),
                New SqliteParameter("@out", output), New SqliteParameter("@example", IO.Path.Combine(Root, "example")))
        Return path
    End Function

    <Fact>
    Public Sub Service_WritesThePageAndRewritesTheViewWithFreshData()
        Dim output = NewFolder()
        ' A second output setting without an auto view is left out.
        Dim sdf = ExampleDatabase(output, "INSERT INTO AutoOutput VALUES (2, 9, @out)")
        ' Using makes Dispose kill the service if an assertion throws before Stop.
        Using service = ServiceRun.Start(sdf)
            Dim mainJs = Path.Combine(output, "views", "main.js")
            ' Waits on the content and not on the file's existence, because main.js may be there
            ' before its data is written; ReadText gives "" while it can't be read.
            ServiceRun.WaitFor(Function() ServiceRun.ReadText(mainJs).Contains("Shaft"))
            Assert.True(File.Exists(Path.Combine(output, "index.html")))
            Dim autoViewJs = File.ReadAllText(Path.Combine(output, "autoView.js"))
            Assert.Contains("""name"": ""main""", autoViewJs)
            ' The quoted token must not be left in the written file.
            Assert.DoesNotContain("'ReplaceViewSettings'", autoViewJs)
            Assert.Contains("var isDisplayMenu = true;", autoViewJs)
            Assert.StartsWith("IB_SKIN.showView(1280, 720,", ServiceRun.ReadText(mainJs))
            ' Initialize: the image's default value and the audio file.
            Assert.True(File.Exists(Path.Combine(output, "views", "images", "5.png")))
            Assert.Equal(File.ReadAllBytes(Path.Combine(Root, "example", "chime.wav")), File.ReadAllBytes(Path.Combine(output, "views", "audio", "chime.wav")))

            ' Changes the data while the service runs; waiting for "Spring" shows that main.js is
            ' written again with fresh rows, not just once at start.
            Execute(sdf, "UPDATE Production SET Product = 'Spring' WHERE Line = 'B'")
            ServiceRun.WaitFor(Function() ServiceRun.ReadText(mainJs).Contains("Spring"))
            Assert.Contains("Diagnostic", service.Log())
            ' Diagnostic entries must reach the log, but nothing at error level.
            Assert.DoesNotContain("[ERR]", service.Log())
            service.Stop()
        End Using
    End Sub

    ''' <summary>
    ''' Each case removes one link of the start-up settings and expects the message that names it.
    ''' </summary>
    <Theory>
    <InlineData("DELETE FROM AutoOutput", "自動出力設定が存在しません")>
    <InlineData("UPDATE AutoOutput SET OutputPath = NULL", "出力先設定が存在しません")>
    <InlineData("UPDATE AutoOutput SET AutoViewID = NULL", "オートビュー設定が存在しません")>
    Public Sub Service_LogsAStartErrorAndStops(change As String, message As String)
        Dim output = NewFolder()
        Using service = ServiceRun.Start(ExampleDatabase(output, change))
            ' Under mono-service, ServiceBase.Stop only runs OnStop: the host process stays until killed.
            ServiceRun.WaitFor(Function() service.Log().Contains("[ERR] 起動時にエラーが発生しました。"))
            Assert.Contains(message, service.Log())
            ' A failed start must leave the output folder empty.
            Assert.Empty(Directory.GetFileSystemEntries(output))
            service.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub Service_WarnsOfAnAudioWithoutPath()
        Dim output = NewFolder()
        Using service = ServiceRun.Start(ExampleDatabase(output, "DELETE FROM BindSetting WHERE Name = 'AudioPath'"))
            ' Waits for main.js so the start-up work, including the audio step, has run before the
            ' event log is read.
            ServiceRun.WaitFor(Function() File.Exists(Path.Combine(output, "views", "main.js")))
            Assert.Contains("Main(ID=1)の音声設定で、パスが未指定です。", service.EventLog())
            ' Directory.GetFiles throws if the folder is missing, so this also requires the audio
            ' folder to be created, but with nothing copied into it.
            Assert.Empty(Directory.GetFiles(Path.Combine(output, "views", "audio")))
            service.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub Page_DrawsTheViewInABrowser()
        Dim output = NewFolder()
        Using service = ServiceRun.Start(ExampleDatabase(output))
            ServiceRun.WaitFor(Function() File.Exists(Path.Combine(output, "views", "main.js")))
            ' Stopped first, so the browser reads output that is no longer being rewritten.
            service.Stop()
        End Using
        ' Headless Chromium loads the page, gives its scripts 3000 ms of virtual time and prints
        ' the resulting DOM. A fresh profile folder keeps runs apart.
        Dim info As New ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking " &
            $"--disable-component-update --disable-sync --user-data-dir={NewFolder()} --virtual-time-budget=3000 --dump-dom file://{output}/index.html") With
            {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim chromium = Process.Start(info)
        ' Drains stderr in the background so a full error pipe can't block the browser while
        ' stdout is read to its end before WaitForExit.
        chromium.BeginErrorReadLine()
        Dim dom = chromium.StandardOutput.ReadToEnd()
        chromium.WaitForExit()
        ' These elements exist only if the page's scripts drew the grid, table, link button,
        ' canvas and menu.
        Assert.Contains("id=""chartCanvas10""", dom)
        Assert.Contains("id=""table9_wrapper""", dom)
        Assert.Contains("class=""linkButton""", dom)
        Assert.Contains("<canvas id=""chartCanvas"" width=""1280"" height=""720"" style=""position: absolute;""", dom)
        Assert.Contains(">main</a>", dom)
    End Sub

    <Fact>
    Public Sub Installer_AddsTheDatabasePathToTheServiceCommandLine()
        Dim installer As New ProjectInstaller()
        installer.Context = New Configuration.Install.InstallContext()
        ' Install reads and rewrites this parameter, so the context must be set up by hand.
        installer.Context.Parameters("assemblypath") = "/opt/OBRILOR.exe"
        ' Mono has no service manager: what the base installers then do is not the test's concern.
        Record.Exception(Sub() installer.Install(New Hashtable()))
        ' Expects the given path, then a space, a slash and the database path in double quotes.
        Assert.Equal("/opt/OBRILOR.exe /""" & ApplicationPathService.GetDatabasePath() & """", installer.Context.Parameters("assemblypath"))
    End Sub

    <Fact>
    Public Sub Licence_StaysInTrial()
        ' Keeps the build in trial: no enabled keys, and both services report trial.
        Assert.Equal(0, Services.ActivateService.EnableKeyCount)
        Assert.True(Services.ActivateService.IsTrial)
        Assert.True(Services.WebActivateService.IsTrial)
    End Sub
End Class
