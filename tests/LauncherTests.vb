Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Xunit
Imports ZenviZo

' One test a job, through the real MainForm. Its members are Private, so the tests reach them by reflection.
' FindGameRoot finds the scratch game folder through its Desktop branch (XDG_DESKTOP_DIR\toybattlhe).
Public Class LauncherTests
    Implements IDisposable

    ''' <summary>
    ''' A new folder under the temp path for each class instance; xUnit builds one instance per
    ''' test, so every test gets its own scratch desktop, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly desktop As String = Path.Combine(Path.GetTempPath(), "zenvizo-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly game As String = Path.Combine(desktop, "toybattlhe")
    ''' <summary>
    ''' Each form made through NewForm is kept here so Dispose can dispose it before the folder
    ''' under it is deleted.
    ''' </summary>
    Private ReadOnly forms As New List(Of MainForm)

    Public Sub New()
        ' The fake client is a shell script that appends its working directory and arguments to
        ' GameLog.txt in whatever folder it runs from. A test can then read that file to tell
        ' where the launcher started it.
        WriteScript(Path.Combine(game, "Bin", "MicroVolts.exe"), "echo ""$(pwd) $*"" >> GameLog.txt")
        ' This is a process-wide variable, set after the scratch files exist, so any MainForm
        ' built later in the test resolves the game folder here.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", desktop)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form In forms
            form.Dispose()
        Next
        ' The delete is recursive, so it also removes the Logs, LR and data folders that the form
        ' writes during a test.
        Directory.Delete(desktop, True)
    End Sub

    <Fact>
    Public Sub WindowHasItsTabsAndRepairsConfigAtStart()
        ' Nothing runs after construction here, so Launcher.bat existing shows that building the
        ' form already writes the config files.
        Dim tabs As TabControl = Field(NewForm(), "tabs")
        Assert.Equal({"Inicio", "Ranking", "Painel", "Update", "Logs", "Config"}, tabs.TabPages.Cast(Of TabPage)().Select(Function(p) p.Text))
        Assert.True(File.Exists(Path.Combine(game, "Launcher.bat")))
    End Sub

    <Fact>
    Public Sub StatusFillsTheCardsOrSaysItIsUnavailable()
        Using server As New TestServer()
            ' The player count sits nested under game_online.count, while the other three values
            ' are top-level numbers.
            server.Files("/api/status.php") = "{""game_online"":{""count"":3},""registered_users"":42,""total_kills"":1280,""total_wins"":97}"
            Dim form = NewForm()
            Field(form, "serverBox").Text = server.Url
            Run(form, "RefreshStatusAsync")
            Assert.Equal({"3", "42", "1280", "97"}, {"playersValue", "usersValue", "killsValue", "winsValue"}.Select(Function(name) CStr(Field(form, name).Text)))
            Assert.StartsWith("3 online no jogo - 42 contas - ", Field(form, "statusText").Text)

            ' FreePort hands back a port it has just released, so nothing listens there and the
            ' status request fails.
            Field(form, "serverBox").Text = "http://127.0.0.1:" & TestServer.FreePort()
            Run(form, "RefreshStatusAsync")
            Assert.StartsWith("Status indisponivel: ", Field(form, "statusText").Text)
            Assert.Contains("Falha ao atualizar status", LauncherLog())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateDownloadsOnlyMissingOrChangedFiles()
        Dim form = NewForm()
        Using server = ServeManifest(form)
            ' False is the first parameter; FullRepairDownloadsMatchingFilesAgain passes True to
            ' force downloads.
            Run(form, "CheckForUpdatesAsync", False)
            Assert.Equal("new", File.ReadAllText(Path.Combine(game, "Bin", "new.txt")))
            ' Only two paths are requested: same.txt matches its hash, and Launcher.exe and
            ' ../outside.txt are never fetched even though the server would serve them.
            Assert.Equal({"/manifest.json", "/files/Bin/new.txt"}, server.Requests)
            Assert.Equal("Update finalizado. Arquivos baixados: 1", Field(form, "updateStatus").Text)
        End Using
    End Sub

    <Fact>
    Public Sub FullRepairDownloadsMatchingFilesAgain()
        Dim form = NewForm()
        Using server = ServeManifest(form)
            Run(form, "CheckForUpdatesAsync", True)
            Assert.Contains("/files/Bin/same.txt", server.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateWithoutManifestLetsTheGameStart()
        Dim form = NewForm()
        Field(form, "manifestBox").Text = "http://127.0.0.1:" & TestServer.FreePort() & "/manifest.json"
        Run(form, "CheckForUpdatesAsync", False)
        Assert.Equal("Manifest indisponivel. O jogo ainda pode iniciar.", Field(form, "updateStatus").Text)
    End Sub

    <Fact>
    Public Sub RepairConfigsWritesFilesAndPatchesLauncherIni()
        Dim form = NewForm()
        ' These files are deleted first, so their presence afterwards shows that RepairLocalConfig
        ' itself recreates them.
        Dim written = {"updateinfo.ini", "SteamAuth.ini", Path.Combine("data", "ui", "news.xml")}.Select(Function(name) Path.Combine(game, name)).ToArray()
        For Each file In written
            IO.File.Delete(file)
        Next
        Dim ini = Path.Combine(game, "LR", "Launcher.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(ini))
        ' The expected result shows keys lowercased and written as "key = value", AutoUpdate
        ' forced to 0, the url host replaced, autostart = 0 appended, and vbLf kept as the line
        ' break.
        File.WriteAllText(ini, "[launcher]" & vbLf & "AutoUpdate=1" & vbLf & "url = https://login.toybattles.net/auth")
        Run(form, "RepairLocalConfig", False)
        Assert.All(written, Sub(file) Assert.True(IO.File.Exists(file), file))
        Assert.Equal("[launcher]" & vbLf & "autoupdate = 0" & vbLf & "url = https://play.ralberel.example/auth" & vbLf & "autostart = 0", File.ReadAllText(ini))
    End Sub

    <Fact>
    Public Sub LogsShowTheLast90LinesAndSayWhatIsMissing()
        Dim form = NewForm()
        ' Writes lines "linha 001" to "linha 100". Keeping the last 90 leaves 011 to 100, so 010
        ' is the first line dropped.
        File.WriteAllLines(Path.Combine(game, "GameLog.txt"), Enumerable.Range(1, 100).Select(Function(i) "linha " & i.ToString("000")))
        Run(form, "RefreshLogView")
        Dim text As String = Field(form, "logBox").Text
        Assert.DoesNotContain("linha 010", text)
        Assert.Contains("linha 011", text)
        Assert.Contains("linha 100", text)
        ' No SysLog.txt is created, so the view reports it as missing.
        Assert.Contains("Arquivo nao encontrado: " & Path.Combine(game, "SysLog.txt"), text)
    End Sub

    <Fact>
    Public Sub SettingsAreLoadedAgainByANewLauncher()
        Dim form = NewForm()
        Field(form, "closeOnStartCheck").Checked = False
        Field(form, "minimizeOnStartCheck").Checked = True
        Field(form, "autoUpdateCheck").Checked = False
        Field(form, "serverBox").Text = "http://127.0.0.1:1"
        Field(form, "exeBox").Text = "Bin\Outro.exe"
        Field(form, "manifestBox").Text = "http://127.0.0.1:1/m.json"
        ' The values are written by one form and read back by a new one, whose constructor must
        ' load them.
        Run(form, "SaveSettings")
        Dim again = NewForm()
        Assert.Equal({False, True, False}, {"closeOnStartCheck", "minimizeOnStartCheck", "autoUpdateCheck"}.Select(Function(name) CBool(Field(again, name).Checked)))
        Assert.Equal({"http://127.0.0.1:1", "Bin\Outro.exe", "http://127.0.0.1:1/m.json"}, {"serverBox", "exeBox", "manifestBox"}.Select(Function(name) CStr(Field(again, name).Text)))
    End Sub

    <Fact>
    Public Sub StartGameRunsTheClientInTheGameFolderAndCloses()
        Dim form = NewForm()
        ' With auto-update off, StartGameAsync goes straight to launching, with no manifest
        ' request.
        Field(form, "autoUpdateCheck").Checked = False
        Run(form, "StartGameAsync")
        Dim gameLog = Path.Combine(game, "GameLog.txt")
        ' The client runs as a separate process, so the test pumps until the script has written
        ' its line.
        Pump(Function() File.Exists(gameLog) AndAlso New FileInfo(gameLog).Length > 0)
        ' The script prints "$(pwd) $*". With no arguments, trimming leaves only the working
        ' directory.
        Assert.Equal(game, File.ReadAllText(gameLog).Trim())
        Assert.Contains("Jogo iniciado", LauncherLog())
        ' closeOnStartCheck keeps its value from construction here, and the form disposes itself
        ' after starting the game.
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub StartGameChecksForUpdateFirstWhenAsked()
        Dim form = NewForm()
        Field(form, "closeOnStartCheck").Checked = False
        Using server = ServeManifest(form)
            Run(form, "StartGameAsync")
            Assert.True(File.Exists(Path.Combine(game, "Bin", "new.txt")))
            Dim log = LauncherLog()
            ' The log must contain "Checando update" at or before the index of "Jogo iniciado".
            Assert.InRange(log.IndexOf("Checando update"), 0, log.IndexOf("Jogo iniciado"))
        End Using
    End Sub

    <Fact>
    Public Sub OpenFolderHandsTheGameFolderToExplorer()
        Dim bin = Path.Combine(desktop, "bin")
        Dim opened = Path.Combine(desktop, "opened.txt")
        ' A fake explorer.exe writes its first argument to opened.txt. Putting its folder first on
        ' PATH makes the form's process start find it.
        WriteScript(Path.Combine(bin, "explorer.exe"), "echo ""$1"" > """ & opened & """")
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & oldPath)
        Try
            Run(NewForm(), "OnOpenFolderClick")
            Pump(Function() File.Exists(opened) AndAlso New FileInfo(opened).Length > 0)
        Finally
            ' PATH is restored even if Pump times out, so later tests see the original value.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        Assert.Equal(game, File.ReadAllText(opened).Trim())
    End Sub

    ' Points the form at a manifest with a missing file, a file whose hash matches, the launcher itself and a path out of the game folder.
    Private Function ServeManifest(ByVal form As MainForm) As TestServer
        ' The local same.txt gets the exact content whose hash the manifest lists, so a normal
        ' update skips it.
        File.WriteAllText(Path.Combine(game, "Bin", "same.txt"), "same")
        Dim server As New TestServer()
        server.Files("/files/Bin/new.txt") = "new"
        server.Files("/files/Bin/same.txt") = "same"
        server.Files("/files/Launcher.exe") = "launcher"
        server.Files("/outside.txt") = "outside"
        ' baseUrl ends in files/, so Bin/new.txt maps to /files/Bin/new.txt. Launcher.exe has no
        ' sha256, and ../outside.txt would leave the files/ folder.
        server.Files("/manifest.json") = "{""baseUrl"":""" & server.Url & "files/"",""files"":[" &
            "{""path"":""Bin/new.txt"",""sha256"":""" & Hash("new") & """}," &
            "{""path"":""Bin/same.txt"",""sha256"":""" & Hash("same") & """}," &
            "{""path"":""Launcher.exe""},{""path"":""../outside.txt""}]}"
        Field(form, "manifestBox").Text = server.Url & "manifest.json"
        Return server
    End Function

    Private Function NewForm() As MainForm
        Dim form As New MainForm()
        forms.Add(form)
        Return form
    End Function

    Private Function LauncherLog() As String
        ' The launcher log name carries today's date as yyyyMMdd under the game's Logs folder.
        Return File.ReadAllText(Path.Combine(game, "Logs", "launcher-" & Date.Today.ToString("yyyyMMdd") & ".log"))
    End Function

    Private Shared Function Field(ByVal form As MainForm, ByVal name As String) As Object
        ' The field is returned as Object, so callers reach Text and Checked through late binding.
        Return GetType(MainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    ' Calls a private method, with the defaults of the optional parameters left out, and pumps the form's messages until its task is done.
    Private Shared Sub Run(ByVal form As MainForm, ByVal name As String, ParamArray args() As Object)
        Dim method = GetType(MainForm).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Missing trailing arguments take their declared defaults. For example,
        ' CheckForUpdatesAsync with False gets False first, then the defaults of any later
        ' parameters. A method that returns no Task gives Nothing.
        Dim task = TryCast(method.Invoke(form, args.Concat(method.GetParameters().Skip(args.Length).Select(Function(p) p.DefaultValue)).ToArray()), Task)
        If task Is Nothing Then Return
        ' Await continuations are posted to the form's message loop, so it is pumped until the
        ' task completes.
        Pump(Function() task.IsCompleted)
        ' GetResult rethrows any exception the task ended with, so a failing method fails the
        ' test.
        task.GetAwaiter().GetResult()
    End Sub

    Private Shared Sub Pump(ByVal done As Func(Of Boolean))
        ' Waits at most 20 seconds. The final assert reports "Tempo esgotado." if the condition
        ' never became true.
        Dim limit = DateTime.Now.AddSeconds(20)
        While Not done() AndAlso DateTime.Now < limit
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.True(done(), "Tempo esgotado.")
    End Sub

    Private Shared Sub WriteScript(ByVal file As String, ByVal body As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & body & vbLf)
        ' The script needs the execute bit so the system can run it through its #!/bin/sh line.
        ' The test waits for chmod to finish before the file is used.
        Process.Start(New ProcessStartInfo("chmod", "+x """ & file & """") With {.UseShellExecute = False}).WaitForExit()
    End Sub

    Private Shared Function Hash(ByVal text As String) As String
        Using sha = SHA256.Create()
            ' Produces lowercase hex with no dashes, the form the manifest's sha256 values use.
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function
End Class

' A local HttpListener on 127.0.0.1 that serves fixed bodies by path and records the paths asked for.
Public Class TestServer
    Implements IDisposable

    Public ReadOnly Files As New Dictionary(Of String, String)
    Public ReadOnly Requests As New List(Of String)
    ''' <summary>
    ''' The port is chosen in the field initializer, before the constructor adds it as the listener
    ''' prefix.
    ''' </summary>
    Public ReadOnly Url As String = "http://127.0.0.1:" & FreePort() & "/"
    Private ReadOnly listener As New HttpListener()

    Public Sub New()
        listener.Prefixes.Add(Url)
        listener.Start()
        ' A background thread, so a listener still blocked in GetContext does not keep the test
        ' process alive.
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        Try
            While True
                Dim context = listener.GetContext()
                Dim body As String = Nothing
                SyncLock Requests
                    ' Every path is recorded before the lookup, so requests that get 404 still
                    ' show up in Requests.
                    Requests.Add(context.Request.Url.AbsolutePath)
                    Files.TryGetValue(context.Request.Url.AbsolutePath, body)
                End SyncLock
                If body Is Nothing Then
                    ' Unknown paths get 404 with an empty body, which the form sees as a failed
                    ' download or request.
                    context.Response.StatusCode = 404
                Else
                    Dim bytes = Encoding.UTF8.GetBytes(body)
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                End If
                ' Closing the response sends it and frees the connection before the next
                ' GetContext.
                context.Response.Close()
            End While
        Catch ex As Exception When Not listener.IsListening
        End Try
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free loopback port, which is released again before
        ' returning.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the blocked GetContext throw. The When filter sees
        ' IsListening False, and the serve loop ends quietly.
        listener.Close()
    End Sub
End Class
