Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports Microsoft.Win32

''' <summary>
''' The launcher window. It builds its own tab pages, rewrites a fixed set of local client config
''' files, polls a JSON status endpoint, downloads files listed in a JSON manifest, starts the game
''' executable and appends to a daily log file. Every relative path it uses resolves against
''' appRoot.
''' </summary>
Public Class MainForm

    Private Const SiteUrl As String = "https://play.ralberel.example"
    Private Const ManifestUrl As String = "https://play.ralberel.example/client/manifest.json"
    ''' <summary>
    ''' This is the default executable path, relative to the game root. FindGameRoot also uses it to
    ''' recognise a root folder, and ResolveGameExePath falls back to it while exeBox does not exist
    ''' yet.
    ''' </summary>
    Private Const GameRelativePath As String = "Bin\MicroVolts.exe"

    ''' <summary>
    ''' A single serializer is shared by the settings, status and manifest code. It turns JSON
    ''' objects into Dictionary(Of String, Object) and JSON arrays into Object(), which is what
    ''' every TryCast below expects.
    ''' </summary>
    Private ReadOnly serializer As New JavaScriptSerializer()
    ''' <summary>
    ''' Started in OnFormShown. Its ticks go to OnStatusTimerTick, which reruns RefreshStatusAsync.
    ''' </summary>
    Private ReadOnly statusTimer As New Timer()
    ''' <summary>
    ''' Fixed once in the constructor. The settings file, the logs, the config repairs, the update
    ''' targets and the relative exe path all hang off this folder.
    ''' </summary>
    Private ReadOnly appRoot As String
    Private ReadOnly settingsPath As String
    Private ReadOnly launcherLogDir As String
    Private ReadOnly launcherLogPath As String
    ''' <summary>
    ''' Stays Nothing until LoadBackground finds a candidate file. OnPaintBackground then draws a
    ''' plain gradient instead.
    ''' </summary>
    Private launcherBackground As Image
    ''' <summary>
    ''' Only StartGameAsync sets this. CheckForUpdatesAsync reads it to refuse a plain update check
    ''' while a launch is already in progress.
    ''' </summary>
    Private isBusy As Boolean

    ''' <summary>
    ''' The order matters here. Paths must exist before anything logs. LoadSettings writes into the
    ''' settings controls, so it has to follow InitializeComponent. Emulation is registered before
    ''' any browser tab can navigate, and the silent config repair runs last, once logging works.
    ''' </summary>
    Public Sub New()
        ' Modern TLS for the status API and downloads.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        appRoot = FindGameRoot()
        settingsPath = Path.Combine(appRoot, "launcher-settings.json")
        launcherLogDir = Path.Combine(appRoot, "Logs")
        ' The date is taken once at construction. A session that runs past midnight keeps
        ' appending to the file of the day it started.
        launcherLogPath = Path.Combine(launcherLogDir, "launcher-" & Date.Today.ToString("yyyyMMdd") & ".log")
        InitializeComponent()
        ' Any values found in the settings file overwrite the defaults the settings tab put into
        ' its controls.
        LoadSettings()
        tabs.SelectTab(0)
        LoadBackground()
        RegisterBrowserEmulation()
        ' This is a silent repair. Failures only reach the log, so a read-only folder cannot stop
        ' the form from opening.
        RepairLocalConfig(False)
    End Sub

    ''' <summary>
    ''' When an image exists, it is scaled to cover the whole client area, with the overflow cropped
    ''' evenly. A horizontal dark overlay then fades from alpha 235 on the left to 120 on the right,
    ''' so the left side, where the controls sit, stays most readable.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        MyBase.OnPaintBackground(e)
        If launcherBackground Is Nothing Then
            Using brush As New LinearGradientBrush(ClientRectangle, Color.FromArgb(9, 14, 26), Color.FromArgb(19, 34, 56), LinearGradientMode.ForwardDiagonal)
                e.Graphics.FillRectangle(brush, ClientRectangle)
            End Using
            Return
        End If

        Dim destination = CoverRect(launcherBackground.Size, ClientSize)
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.DrawImage(launcherBackground, destination)

        Using brush As New LinearGradientBrush(ClientRectangle, Color.FromArgb(235, 5, 8, 15), Color.FromArgb(120, 5, 8, 15), LinearGradientMode.Horizontal)
            e.Graphics.FillRectangle(brush, ClientRectangle)
        End Using
    End Sub

    ''' <summary>
    ''' Stores the four value labels in the playersValue, usersValue, killsValue and winsValue
    ''' fields. RefreshStatusAsync writes into them later; until its first success they show "--".
    ''' </summary>
    Private Function BuildHomeTab() As TabPage
        Dim page = NewTab("Inicio", Color.FromArgb(12, 20, 34))
        page.Controls.Add(MakeHeader("RalbeRel Toy Battles", "Status do servidor, update e entrada direta no client."))

        ' WrapContents False keeps all four cards on one row. Each card is 148 px wide with a 14
        ' px right margin, so four of them need 648 px of the 650 px panel.
        Dim stats As New FlowLayoutPanel() With {.Location = New Point(34, 132), .Size = New Size(650, 112), .BackColor = Color.Transparent, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        playersValue = AddStatCard(stats, "Online no jogo", "--", Color.FromArgb(55, 217, 116))
        usersValue = AddStatCard(stats, "Contas criadas", "--", Color.FromArgb(53, 202, 255))
        killsValue = AddStatCard(stats, "Kills", "--", Color.FromArgb(255, 200, 38))
        winsValue = AddStatCard(stats, "Vitorias", "--", Color.FromArgb(255, 98, 94))
        page.Controls.Add(stats)

        Dim panel As New RoundedPanel() With {.Location = New Point(34, 276), .Size = New Size(650, 210), .Radius = 8, .PanelColor = Color.FromArgb(218, 12, 18, 32), .BorderColor = Color.FromArgb(70, 120, 210, 255)}
        page.Controls.Add(panel)

        Dim readyLabel As New Label() With {.Text = "Pronto para entrar", .ForeColor = Color.White, .Font = New Font("Segoe UI", 18.0!, FontStyle.Bold), .Location = New Point(26, 22), .Size = New Size(420, 34)}
        panel.Controls.Add(readyLabel)

        Dim info As New Label() With {.Text = "O launcher repara as configs criticas, checa update e abre Bin\MicroVolts.exe com a pasta correta.", .ForeColor = Color.FromArgb(183, 203, 225), .Location = New Point(28, 62), .Size = New Size(565, 44)}
        panel.Controls.Add(info)

        Dim btnStart = MakeButton("Iniciar agora", Color.FromArgb(255, 198, 25), Color.FromArgb(21, 16, 4))
        btnStart.Location = New Point(28, 128)
        btnStart.Size = New Size(188, 44)
        AddHandler btnStart.Click, AddressOf OnStartClickHome
        panel.Controls.Add(btnStart)

        Dim btnFolder = MakeButton("Abrir pasta", Color.FromArgb(42, 59, 86), Color.White)
        btnFolder.Location = New Point(230, 128)
        btnFolder.Size = New Size(148, 44)
        AddHandler btnFolder.Click, AddressOf OnOpenFolderClick
        panel.Controls.Add(btnFolder)

        Dim btnSite = MakeButton("Site", Color.FromArgb(21, 158, 255), Color.White)
        btnSite.Location = New Point(392, 128)
        btnSite.Size = New Size(112, 44)
        ' Opens whatever the server box holds at click time, through the shell, rather than the
        ' SiteUrl constant.
        AddHandler btnSite.Click, Sub() Process.Start(serverBox.Text.Trim())
        panel.Controls.Add(btnSite)

        Return page
    End Function

    ''' <summary>
    ''' The browser is created empty. OnRankingEnter loads the page the first time the tab is
    ''' entered.
    ''' </summary>
    Private Function BuildRankingTab() As TabPage
        Dim page = NewTab("Ranking", Color.FromArgb(11, 25, 35))
        rankingBrowser = MakeBrowser()
        rankingBrowser.Dock = DockStyle.Fill
        page.Controls.Add(rankingBrowser)
        AddHandler page.Enter, AddressOf OnRankingEnter
        Return page
    End Function

    ''' <summary>
    ''' Same lazy loading as the ranking tab: OnDashboardEnter navigates only while the browser has
    ''' no Url yet.
    ''' </summary>
    Private Function BuildDashboardTab() As TabPage
        Dim page = NewTab("Painel", Color.FromArgb(20, 17, 34))
        dashboardBrowser = MakeBrowser()
        dashboardBrowser.Dock = DockStyle.Fill
        page.Controls.Add(dashboardBrowser)
        AddHandler page.Enter, AddressOf OnDashboardEnter
        Return page
    End Function

    ''' <summary>
    ''' Assigns updateStatus, updateProgress, updateButton and repairButton. SetBusy checks the
    ''' buttons and the status label for Nothing before touching them, and CheckForUpdatesAsync and
    ''' DownloadFileAsync write progress and text here.
    ''' </summary>
    Private Function BuildUpdatesTab() As TabPage
        Dim page = NewTab("Update", Color.FromArgb(23, 18, 12))
        page.Controls.Add(MakeHeader("Atualizacoes", "Manifest, download, reparo de arquivos e logs do update."))
        updateStatus = New Label() With {.Text = "Nenhuma verificacao executada.", .ForeColor = Color.FromArgb(220, 225, 236), .Location = New Point(34, 126), .Size = New Size(700, 24)}
        page.Controls.Add(updateStatus)
        updateProgress = New ProgressBar() With {.Location = New Point(34, 158), .Size = New Size(650, 24), .Style = ProgressBarStyle.Continuous}
        page.Controls.Add(updateProgress)

        updateButton = MakeButton("Checar update", Color.FromArgb(21, 158, 255), Color.White)
        updateButton.Location = New Point(34, 210)
        updateButton.Size = New Size(160, 42)
        AddHandler updateButton.Click, AddressOf OnUpdateClick
        page.Controls.Add(updateButton)

        repairButton = MakeButton("Reparar tudo", Color.FromArgb(255, 198, 25), Color.FromArgb(21, 16, 4))
        repairButton.Location = New Point(210, 210)
        repairButton.Size = New Size(148, 42)
        AddHandler repairButton.Click, AddressOf OnFullRepairClick
        page.Controls.Add(repairButton)

        Dim repairConfig = MakeButton("Reparar configs", Color.FromArgb(49, 64, 88), Color.White)
        repairConfig.Location = New Point(374, 210)
        repairConfig.Size = New Size(156, 42)
        AddHandler repairConfig.Click, AddressOf OnRepairConfigClick
        page.Controls.Add(repairConfig)
        Return page
    End Function

    ''' <summary>
    ''' The caption "Logs" is load-bearing. WriteLog only mirrors new lines into logBox when the
    ''' selected tab's text equals exactly this string.
    ''' </summary>
    Private Function BuildLogsTab() As TabPage
        Dim page = NewTab("Logs", Color.FromArgb(11, 20, 17))
        page.Controls.Add(MakeHeader("Logs do launcher e jogo", "Veja erros de update, inicializacao e arquivos do client."))
        logBox = New TextBox() With {.Location = New Point(34, 128), .Size = New Size(1045, 470), .Multiline = True, .ScrollBars = ScrollBars.Vertical, .ReadOnly = True, .BackColor = Color.FromArgb(8, 12, 20), .ForeColor = Color.FromArgb(218, 232, 244), .BorderStyle = BorderStyle.FixedSingle, .Font = New Font("Consolas", 9.0!, FontStyle.Regular)}
        page.Controls.Add(logBox)

        Dim refresh = MakeButton("Atualizar logs", Color.FromArgb(55, 217, 116), Color.FromArgb(5, 20, 12))
        refresh.Location = New Point(34, 618)
        refresh.Size = New Size(150, 38)
        AddHandler refresh.Click, AddressOf OnRefreshLogsClick
        page.Controls.Add(refresh)

        Dim clear = MakeButton("Limpar tela", Color.FromArgb(49, 64, 88), Color.White)
        clear.Location = New Point(200, 618)
        clear.Size = New Size(130, 38)
        AddHandler clear.Click, AddressOf OnClearLogsViewClick
        page.Controls.Add(clear)
        AddHandler page.Enter, AddressOf OnLogsEnter
        Return page
    End Function

    ''' <summary>
    ''' The checkboxes and text boxes built here hold every persisted setting. "Close on start" and
    ''' "auto update" start checked, and LoadSettings and SaveSettings read and write them by key.
    ''' </summary>
    Private Function BuildSettingsTab() As TabPage
        Dim page = NewTab("Config", Color.FromArgb(23, 14, 27))
        page.Controls.Add(MakeHeader("Configuracao", "Controle comportamento ao iniciar, endpoint de update e caminhos."))

        closeOnStartCheck = New CheckBox() With {.Text = "Fechar launcher ao iniciar o jogo", .ForeColor = Color.White, .BackColor = Color.Transparent, .Location = New Point(38, 128), .Size = New Size(320, 28), .Checked = True}
        page.Controls.Add(closeOnStartCheck)
        minimizeOnStartCheck = New CheckBox() With {.Text = "Minimizar em vez de fechar", .ForeColor = Color.White, .BackColor = Color.Transparent, .Location = New Point(38, 162), .Size = New Size(320, 28)}
        page.Controls.Add(minimizeOnStartCheck)
        autoUpdateCheck = New CheckBox() With {.Text = "Checar update antes de iniciar", .ForeColor = Color.White, .BackColor = Color.Transparent, .Location = New Point(38, 196), .Size = New Size(320, 28), .Checked = True}
        page.Controls.Add(autoUpdateCheck)

        ' The text boxes start with the constants. LoadSettings may replace them, and
        ' ResolveGameExePath, RefreshStatusAsync and CheckForUpdatesAsync read whatever they hold
        ' at call time.
        serverBox = AddLabeledText(page, "Servidor", SiteUrl, 38, 252, 420)
        exeBox = AddLabeledText(page, "Executavel do jogo", GameRelativePath, 38, 322, 420)
        manifestBox = AddLabeledText(page, "Manifest de update", ManifestUrl, 38, 392, 620)

        Dim save = MakeButton("Salvar", Color.FromArgb(255, 198, 25), Color.FromArgb(21, 16, 4))
        save.Location = New Point(38, 472)
        save.Size = New Size(132, 40)
        AddHandler save.Click, AddressOf OnSaveSettingsClick
        page.Controls.Add(save)
        Return page
    End Function

    Private Function NewTab(ByVal caption As String, ByVal color As Color) As TabPage
        Return New TabPage(caption) With {.BackColor = color, .Padding = New Padding(18)}
    End Function

    Private Function MakeHeader(ByVal title As String, ByVal subtitle As String) As Control
        Dim panel As New Panel() With {.Location = New Point(34, 28), .Size = New Size(900, 76), .BackColor = Color.Transparent}
        Dim titleLabel As New Label() With {.Text = title, .ForeColor = Color.White, .Font = New Font("Segoe UI", 24.0!, FontStyle.Bold), .Location = New Point(0, 0), .Size = New Size(820, 40)}
        Dim subtitleLabel As New Label() With {.Text = subtitle, .ForeColor = Color.FromArgb(180, 205, 230), .Location = New Point(2, 45), .Size = New Size(820, 24)}
        panel.Controls.Add(titleLabel)
        panel.Controls.Add(subtitleLabel)
        Return panel
    End Function

    ''' <summary>
    ''' Returns the large value label rather than the card, so the caller can update the number
    ''' later. The card border reuses the accent colour at alpha 60, a faint tint of the value
    ''' colour.
    ''' </summary>
    Private Function AddStatCard(ByVal parent As FlowLayoutPanel, ByVal labelText As String, ByVal valueText As String, ByVal accent As Color) As Label
        Dim card As New RoundedPanel() With {.Size = New Size(148, 92), .Margin = New Padding(0, 0, 14, 0), .Radius = 8, .PanelColor = Color.FromArgb(218, 14, 21, 36), .BorderColor = Color.FromArgb(60, accent)}
        Dim label As New Label() With {.Text = labelText, .ForeColor = Color.FromArgb(174, 195, 218), .Location = New Point(14, 14), .Size = New Size(120, 18)}
        Dim value As New Label() With {.Text = valueText, .ForeColor = accent, .Font = New Font("Segoe UI", 20.0!, FontStyle.Bold), .Location = New Point(14, 38), .Size = New Size(122, 34)}
        card.Controls.Add(label)
        card.Controls.Add(value)
        parent.Controls.Add(card)
        Return value
    End Function

    ''' <summary>
    ''' The label sits at y and the box 24 px below it. Each pair therefore takes about 54 px, which
    ''' is why the settings tab spaces its fields 70 px apart.
    ''' </summary>
    Private Function AddLabeledText(ByVal parent As Control, ByVal labelText As String, ByVal value As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer) As TextBox
        Dim label As New Label() With {.Text = labelText, .ForeColor = Color.FromArgb(183, 203, 225), .Location = New Point(x, y), .Size = New Size(width, 20)}
        parent.Controls.Add(label)
        Dim box As New TextBox() With {.Text = value, .Location = New Point(x, y + 24), .Size = New Size(width, 30), .BackColor = Color.FromArgb(9, 14, 25), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        parent.Controls.Add(box)
        Return box
    End Function

    Private Function MakeButton(ByVal text As String, ByVal back As Color, ByVal fore As Color) As Button
        Dim button As New Button() With {.Text = text, .FlatStyle = FlatStyle.Flat, .BackColor = back, .ForeColor = fore, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold), .Cursor = Cursors.Hand}
        button.FlatAppearance.BorderSize = 0
        Return button
    End Function

    ''' <summary>
    ''' Script errors are suppressed so broken page scripts raise no dialogs. The context menu is
    ''' disabled inside the launcher.
    ''' </summary>
    Private Function MakeBrowser() As WebBrowser
        Return New WebBrowser() With {.ScriptErrorsSuppressed = True, .AllowNavigation = True, .IsWebBrowserContextMenuEnabled = False}
    End Function

    ''' <summary>
    ''' Owner-draw handler for the tab headers. The accent is picked by index modulo six, so a
    ''' seventh tab (index 6) would reuse the first colour. Only the selected tab gets a 3 px accent
    ''' bar, inset 10 px on each side and placed 5 px above the bottom edge.
    ''' </summary>
    Private Sub DrawTab(ByVal sender As Object, ByVal e As DrawItemEventArgs)
        Dim page = tabs.TabPages(e.Index)
        Dim selected = e.Index = tabs.SelectedIndex
        Dim accents() As Color = {Color.FromArgb(255, 198, 25), Color.FromArgb(55, 217, 116), Color.FromArgb(174, 115, 255), Color.FromArgb(21, 158, 255), Color.FromArgb(255, 98, 94), Color.FromArgb(255, 148, 60)}
        Dim accent = accents(e.Index Mod accents.Length)
        Dim background = If(selected, Color.FromArgb(36, 45, 65), Color.FromArgb(16, 22, 34))

        Using brush As New SolidBrush(background)
            e.Graphics.FillRectangle(brush, e.Bounds)
        End Using

        If selected Then
            Using brush As New SolidBrush(accent)
                e.Graphics.FillRectangle(brush, New Rectangle(e.Bounds.Left + 10, e.Bounds.Bottom - 5, e.Bounds.Width - 20, 3))
            End Using
        End If

        ' A fresh font is created and disposed on each draw, so no font handle outlives the paint
        ' call.
        Using tabFont As New Font("Segoe UI", 10.0!, FontStyle.Bold)
            TextRenderer.DrawText(e.Graphics, page.Text, tabFont, e.Bounds, If(selected, Color.White, Color.FromArgb(175, 193, 214)), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites four files on every call, whatever they contained, then patches the ini. The
    ''' first exception stops the remaining steps; it is always logged, and shown in a dialog only
    ''' when showMessage is True. This runs at construction, before every game start, and from both
    ''' repair buttons.
    ''' </summary>
    Private Sub RepairLocalConfig(ByVal showMessage As Boolean)
        Try
            ' %~dp0 expands to the batch file's own folder, so the script starts Launcher.exe
            ' beside it whatever the current directory is.
            WriteAllTextSafe(Path.Combine(appRoot, "Launcher.bat"), "@echo off" & vbLf & "start """" ""%~dp0Launcher.exe""" & vbLf & "exit" & vbLf)
            WriteAllTextSafe(Path.Combine(appRoot, "updateinfo.ini"), "[update]" & vbLf & "addr = http://play.ralberel.example/client/ENG" & vbLf & vbLf & "[FullFile]" & vbLf & "addr = http://play.ralberel.example/client/update/ENG/Full/" & vbLf)
            WriteAllTextSafe(Path.Combine(appRoot, "SteamAuth.ini"), "OTPConnAddr = play.ralberel.example" & vbLf & "LoginAddr = https://play.ralberel.example/login.php?ticket=" & vbLf & "IDConnectedAddr = https://play.ralberel.example/" & vbLf & "RegisterdAddr = https://play.ralberel.example/register.php" & vbLf)
            WriteAllTextSafe(Path.Combine(appRoot, "data\ui\news.xml"), "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<news>" & vbLf & "  <item>" & vbLf & "    <title>RalbeRel Toy Battles</title>" & vbLf & "    <url>https://play.ralberel.example</url>" & vbLf & "    <text>Crie sua conta, baixe o cliente e acompanhe o ranking em play.ralberel.example.</text>" & vbLf & "  </item>" & vbLf & "</news>" & vbLf)
            PatchLauncherIni()

            If showMessage Then
                MessageBox.Show("Configs reparadas. Use Launcher.exe para abrir o novo launcher.", "RalbeRel Launcher", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            WriteLog("Configs locais verificadas/reparadas.")
        Catch ex As Exception
            WriteLog("Falha ao reparar configs: " & ex.ToString())
            If showMessage Then
                MessageBox.Show("Falha ao reparar configs: " & ex.Message, "RalbeRel Launcher", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the ini is absent. Otherwise it forces autoupdate and autostart to 0,
    ''' points the listed old hosts at SiteUrl, and writes back as UTF-8 without a byte-order mark.
    ''' </summary>
    Private Sub PatchLauncherIni()
        Dim iniPath = Path.Combine(appRoot, "LR\Launcher.ini")
        If Not File.Exists(iniPath) Then Return
        Dim text = File.ReadAllText(iniPath, Encoding.UTF8)
        text = ReplaceIniValue(text, "autoupdate", "0")
        text = ReplaceIniValue(text, "autostart", "0")
        text = ReplaceOldDomains(text)
        File.WriteAllText(iniPath, text, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Splits on LF after normalising CRLF. Any line whose left-trimmed text starts with the key
    ''' followed by a space or "=" is matched, ignoring case. For example, "  AutoUpdate=1" becomes
    ''' "autoupdate = 0", while "autoupdateurl=x" is left alone. Every match in every section is
    ''' replaced, and the rebuilt text uses LF endings.
    ''' </summary>
    Private Function ReplaceIniValue(ByVal text As String, ByVal key As String, ByVal value As String) As String
        Dim lines = text.Replace(vbCrLf, vbLf).Split(New Char() {ControlChars.Lf})
        Dim changed = False
        For i = 0 To lines.Length - 1
            Dim trimmedStart = lines(i).TrimStart()
            If trimmedStart.StartsWith(key & " ", StringComparison.OrdinalIgnoreCase) OrElse trimmedStart.StartsWith(key & "=", StringComparison.OrdinalIgnoreCase) Then
                lines(i) = key & " = " & value
                changed = True
            End If
        Next
        ' When no line matched, the pair is appended to the original text, which then ends up
        ' under whichever section came last.
        If Not changed Then Return text & vbLf & key & " = " & value
        Return String.Join(vbLf, lines)
    End Function

    Private Function ReplaceOldDomains(ByVal text As String) As String
        ' Only the scheme and host are replaced, so a path after the old host is kept and appended
        ' to SiteUrl. None of the search strings contains another, so the order of replacements
        ' does not matter.
        Return text.Replace("https://toybattles.net", SiteUrl).Replace("http://toybattles.net", SiteUrl).Replace("https://www.toybattles.net", SiteUrl).Replace("https://dls3.toybattles.net", SiteUrl).Replace("https://login.toybattles.net", SiteUrl).Replace("https://cdn.toybattles.net", SiteUrl)
    End Function

    ''' <summary>
    ''' Returns early while the logs text box has not been built. Otherwise it rebuilds the whole
    ''' view from five files, each contributing its tail, and scrolls to the end so the newest lines
    ''' are visible.
    ''' </summary>
    Private Sub RefreshLogView()
        If logBox Is Nothing Then Return
        Dim builder As New StringBuilder()
        AppendTail(builder, launcherLogPath, "Launcher")
        AppendTail(builder, Path.Combine(appRoot, "GameLog.txt"), "GameLog root")
        AppendTail(builder, Path.Combine(appRoot, "SysLog.txt"), "SysLog root")
        AppendTail(builder, Path.Combine(appRoot, "Bin\GameLog.txt"), "GameLog Bin")
        AppendTail(builder, Path.Combine(appRoot, "Bin\SysLog.txt"), "SysLog Bin")
        logBox.Text = builder.ToString()
        logBox.SelectionStart = logBox.TextLength
        logBox.ScrollToCaret()
    End Sub

    Private Sub AppendTail(ByVal builder As StringBuilder, ByVal path As String, ByVal title As String)
        builder.AppendLine("==== " & title & " ====")
        If Not File.Exists(path) Then
            builder.AppendLine("Arquivo nao encontrado: " & path)
            builder.AppendLine()
            Return
        End If

        Dim lines = File.ReadAllLines(path, Encoding.Default)
        Dim firstLine = Math.Max(0, lines.Length - 90)
        For i = firstLine To lines.Length - 1
            builder.AppendLine(lines(i))
        Next
        builder.AppendLine()
    End Sub

    ''' <summary>
    ''' Ensures the log folder exists, appends one timestamped UTF-8 line, and echoes it to logBox
    ''' only while the Logs tab is selected. Every failure is swallowed, so catch blocks elsewhere
    ''' can call this without risk.
    ''' </summary>
    Private Sub WriteLog(ByVal message As String)
        Try
            Directory.CreateDirectory(launcherLogDir)
            Dim line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " | " & message
            File.AppendAllText(launcherLogPath, line & Environment.NewLine, Encoding.UTF8)
            If logBox IsNot Nothing AndAlso tabs IsNot Nothing AndAlso tabs.SelectedTab IsNot Nothing AndAlso tabs.SelectedTab.Text = "Logs" Then
                logBox.AppendText(line & Environment.NewLine)
            End If
        Catch
            ' Logging must never block the game from opening.
        End Try
    End Sub

    ''' <summary>
    ''' Keys that are absent keep the control defaults. A value that fails conversion jumps to the
    ''' catch, so keys earlier in the sequence stay applied and later ones are skipped.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            If Not File.Exists(settingsPath) Then Return
            Dim data = TryCast(serializer.DeserializeObject(File.ReadAllText(settingsPath, Encoding.UTF8)), Dictionary(Of String, Object))
            If data Is Nothing Then Return
            If data.ContainsKey("closeOnStart") Then closeOnStartCheck.Checked = Convert.ToBoolean(data("closeOnStart"))
            If data.ContainsKey("minimizeOnStart") Then minimizeOnStartCheck.Checked = Convert.ToBoolean(data("minimizeOnStart"))
            If data.ContainsKey("autoUpdate") Then autoUpdateCheck.Checked = Convert.ToBoolean(data("autoUpdate"))
            If data.ContainsKey("serverUrl") Then serverBox.Text = Convert.ToString(data("serverUrl"))
            If data.ContainsKey("gameExe") Then exeBox.Text = Convert.ToString(data("gameExe"))
            If data.ContainsKey("manifestUrl") Then manifestBox.Text = Convert.ToString(data("manifestUrl"))
        Catch ex As Exception
            WriteLog("Nao foi possivel carregar settings: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Text values are trimmed before saving. This is called by the Save button and by
    ''' OnFormClosing, including when StartGameAsync closes the form after a launch.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            Dim data As New Dictionary(Of String, Object) From {
                {"closeOnStart", closeOnStartCheck.Checked},
                {"minimizeOnStart", minimizeOnStartCheck.Checked},
                {"autoUpdate", autoUpdateCheck.Checked},
                {"serverUrl", serverBox.Text.Trim()},
                {"gameExe", exeBox.Text.Trim()},
                {"manifestUrl", manifestBox.Text.Trim()}
            }
            File.WriteAllText(settingsPath, serializer.Serialize(data), Encoding.UTF8)
        Catch ex As Exception
            WriteLog("Nao foi possivel salvar settings: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Candidates are checked in this order, and the first file that exists wins. Invalidate forces
    ''' a repaint so OnPaintBackground swaps the gradient for the image.
    ''' </summary>
    Private Sub LoadBackground()
        Dim candidates() As String = {
            Path.Combine(Application.StartupPath, "Assets\launcher-bg.png"),
            Path.Combine(appRoot, "ZenviZo\Assets\launcher-bg.png"),
            Path.Combine(appRoot, "LR\Launcher_BG3.png"),
            Path.Combine(appRoot, "LR\Launcher_BG.png")
        }
        For Each candidate In candidates
            If File.Exists(candidate) Then
                launcherBackground = Image.FromFile(candidate)
                Invalidate()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' An empty text leaves the status label as it is. CheckForUpdatesAsync relies on this in its
    ''' Finally block so its final result message stays visible.
    ''' </summary>
    Private Sub SetBusy(ByVal busy As Boolean, ByVal text As String)
        startButton.Enabled = Not busy
        If updateButton IsNot Nothing Then updateButton.Enabled = Not busy
        If repairButton IsNot Nothing Then repairButton.Enabled = Not busy
        If updateStatus IsNot Nothing AndAlso text.Length > 0 Then updateStatus.Text = text
    End Sub

    ''' <summary>
    ''' A 250 ms timer fires six times, about 1.5 s in total. Each tick reselects the first tab and
    ''' focuses the start button. On the sixth tick the timer stops and disposes itself, then logs
    ''' which tab ended up active. The lambda captures attempts, so the count survives between
    ''' ticks.
    ''' </summary>
    Private Sub ForceHomeTabAfterStartup()
        Dim guard As New Timer()
        Dim attempts = 0
        guard.Interval = 250
        AddHandler guard.Tick, Sub()
                                   attempts += 1
                                   tabs.SelectTab(0)
                                   startButton.Focus()
                                   If attempts >= 6 Then
                                       guard.Stop()
                                       guard.Dispose()
                                       If tabs.SelectedTab IsNot Nothing Then
                                           WriteLog("Aba inicial ativa: " & tabs.SelectedTab.Text)
                                       End If
                                   End If
                               End Sub
        guard.Start()
    End Sub

    ''' <summary>
    ''' A rooted path is returned as typed. Otherwise it is joined to appRoot, so "Bin\Game.exe"
    ''' becomes appRoot\Bin\Game.exe.
    ''' </summary>
    Private Function ResolveGameExePath() As String
        Dim rel = If(exeBox Is Nothing, GameRelativePath, exeBox.Text.Trim())
        If Path.IsPathRooted(rel) Then Return rel
        Return Path.Combine(appRoot, rel)
    End Function

    ''' <summary>
    ''' Checks the startup folder and then up to five ancestors (i runs from 0 to 5) for the game
    ''' executable. Next it tries one fixed folder on the desktop, and finally settles on the
    ''' startup folder even though no game was found there.
    ''' </summary>
    Private Function FindGameRoot() As String
        Dim current = Application.StartupPath
        For i = 0 To 5
            If File.Exists(Path.Combine(current, GameRelativePath)) Then Return current
            Dim parent = Directory.GetParent(current)
            If parent Is Nothing Then Exit For
            current = parent.FullName
        Next
        Dim desktopGame = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "toybattlhe")
        If File.Exists(Path.Combine(desktopGame, GameRelativePath)) Then Return desktopGame
        Return Application.StartupPath
    End Function

    ''' <summary>
    ''' Returns an empty string to mean "skip this entry". Slashes become backslashes and leading
    ''' backslashes are stripped, so "/Bin/a.dll" becomes "Bin\a.dll". Any ".." substring, even
    ''' inside a file name, or any rooted result such as "C:\x" is rejected, which keeps targets
    ''' under appRoot.
    ''' </summary>
    Private Function NormalizeRelativePath(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        value = value.Replace("/", "\").TrimStart("\"c)
        If value.Contains("..") OrElse Path.IsPathRooted(value) Then Return ""
        Return value
    End Function

    Private Function CombineUrl(ByVal baseUrl As String, ByVal rel As String) As String
        If Not baseUrl.EndsWith("/") Then baseUrl += "/"
        Return baseUrl + rel.TrimStart("/"c)
    End Function

    ''' <summary>
    ''' Returns 64 lowercase hex characters without dashes, the same form as the lowercased manifest
    ''' sha256 it is compared against.
    ''' </summary>
    Private Function Sha256File(ByVal path As String) As String
        Using sha = SHA256.Create()
            Using stream = File.OpenRead(path)
                Dim hash = sha.ComputeHash(stream)
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates the parent folder when needed, then overwrites the file as UTF-8 without a
    ''' byte-order mark.
    ''' </summary>
    Private Sub WriteAllTextSafe(ByVal filePath As String, ByVal content As String)
        Dim dir = Path.GetDirectoryName(filePath)
        If dir IsNot Nothing Then Directory.CreateDirectory(dir)
        File.WriteAllText(filePath, content, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Scales by the larger of the two ratios so the image covers the target, then centres it,
    ''' which lets the overflow go negative. For a 1920x1080 image in 1100x700, the scale is
    ''' max(0.573, 0.648) = 0.648. That gives 1244x700, placed at x = (1100 - 1244) \ 2 = -72 and y
    ''' = 0.
    ''' </summary>
    Private Function CoverRect(ByVal imageSize As Size, ByVal targetSize As Size) As Rectangle
        Dim scale = Math.Max(targetSize.Width / imageSize.Width, targetSize.Height / imageSize.Height)
        Dim width = CInt(imageSize.Width * scale)
        Dim height = CInt(imageSize.Height * scale)
        Return New Rectangle((targetSize.Width - width) \ 2, (targetSize.Height - height) \ 2, width, height)
    End Function

    ''' <summary>
    ''' Writes a per-user DWORD named after this executable's file name, so the setting applies only
    ''' to this program's WebBrowser controls. A failure is only logged.
    ''' </summary>
    Private Sub RegisterBrowserEmulation()
        Try
            Dim exeName = Path.GetFileName(Application.ExecutablePath)
            Using key = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
                key.SetValue(exeName, 11001, RegistryValueKind.DWord)
            End Using
        Catch ex As Exception
            WriteLog("Browser emulation nao configurado: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches api/status.php under the server box URL. The "count" inside "game_online" is
    ''' optional and defaults to "0", but the other three keys are indexed directly, so a missing
    ''' key throws and ends in the catch message. The continuation after Await resumes on the UI
    ''' thread, so the labels can be set directly.
    ''' </summary>
    Private Async Function RefreshStatusAsync() As Task
        Try
            Using client As New WebClient()
                client.Encoding = Encoding.UTF8
                client.Headers(HttpRequestHeader.UserAgent) = "ZenviZo/1.0"
                Dim json = Await client.DownloadStringTaskAsync(CombineUrl(serverBox.Text.Trim(), "api/status.php"))
                Dim data = TryCast(serializer.DeserializeObject(json), Dictionary(Of String, Object))
                If data Is Nothing Then Throw New InvalidDataException("JSON invalido.")
                Dim online = TryCast(data("game_online"), Dictionary(Of String, Object))
                Dim players = "0"
                If online IsNot Nothing AndAlso online.ContainsKey("count") Then players = Convert.ToString(online("count"))
                playersValue.Text = players
                usersValue.Text = Convert.ToString(data("registered_users"))
                killsValue.Text = Convert.ToString(data("total_kills"))
                winsValue.Text = Convert.ToString(data("total_wins"))
                statusText.Text = players & " online no jogo - " & Convert.ToString(data("registered_users")) & " contas - " & DateTime.Now.ToString("HH:mm:ss")
            End Using
        Catch ex As Exception
            statusText.Text = "Status indisponivel: " & ex.Message
            WriteLog("Falha ao atualizar status: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The isBusy check drops a second click while a launch is running. The steps are: repair
    ''' configs, optionally update, check that the exe exists, then start it with appRoot as the
    ''' working directory. Finally always clears the busy state, including on the early Return when
    ''' the exe is missing.
    ''' </summary>
    Private Async Function StartGameAsync() As Task
        If isBusy Then Return
        Try
            isBusy = True
            SetBusy(True, "Preparando jogo...")
            RepairLocalConfig(False)
            If autoUpdateCheck.Checked Then
                ' Passes startingGame True because isBusy is already set here, and otherwise
                ' CheckForUpdatesAsync would return at once.
                Await CheckForUpdatesAsync(False, True)
            End If

            Dim exePath = ResolveGameExePath()
            If Not File.Exists(exePath) Then
                MessageBox.Show("Executavel nao encontrado: " & exePath, "RalbeRel Launcher", MessageBoxButtons.OK, MessageBoxIcon.Error)
                WriteLog("Executavel nao encontrado: " & exePath)
                Return
            End If

            Dim startInfo As New ProcessStartInfo(exePath) With {.WorkingDirectory = appRoot, .UseShellExecute = True}
            Process.Start(startInfo)
            WriteLog("Jogo iniciado: " & exePath)
            ' Both boxes checked means minimize, since minimize wins. Only close checked means
            ' close. Neither checked leaves the window as it is.
            If closeOnStartCheck.Checked AndAlso Not minimizeOnStartCheck.Checked Then
                Close()
            ElseIf minimizeOnStartCheck.Checked Then
                WindowState = FormWindowState.Minimized
            End If
        Catch ex As Exception
            WriteLog("Erro ao iniciar jogo: " & ex.ToString())
            MessageBox.Show("Falha ao iniciar o jogo: " & ex.Message, "RalbeRel Launcher", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            SetBusy(False, "Pronto.")
            isBusy = False
        End Try
    End Function

    ''' <summary>
    ''' A plain check is skipped while isBusy is set, but a full repair or a launch-time check
    ''' always proceeds. A WebException anywhere, including in a file download, only sets a soft
    ''' status so a launch can continue. Any other failure, such as a hash mismatch, also shows a
    ''' dialog. Both paths abort the remaining entries.
    ''' </summary>
    Private Async Function CheckForUpdatesAsync(ByVal fullRepair As Boolean, Optional ByVal startingGame As Boolean = False) As Task
        If isBusy AndAlso Not fullRepair AndAlso Not startingGame Then Return
        Try
            SetBusy(True, "Checando manifest...")
            updateProgress.Value = 0
            WriteLog("Checando update: " & manifestBox.Text)
            Using client As New WebClient()
                client.Encoding = Encoding.UTF8
                client.Headers(HttpRequestHeader.UserAgent) = "ZenviZo/1.0"
                Dim json = Await client.DownloadStringTaskAsync(manifestBox.Text.Trim())
                Dim manifest = TryCast(serializer.DeserializeObject(json), Dictionary(Of String, Object))
                If manifest Is Nothing Then Throw New InvalidDataException("Manifest JSON invalido.")
                ' A manifest without "baseUrl" falls back to a fixed file root. Individual entries
                ' may still override it with their own "url".
                Dim baseUrl = If(manifest.ContainsKey("baseUrl"), Convert.ToString(manifest("baseUrl")), "https://play.ralberel.example/client/files/")
                ' "files" must be a JSON array. If it is missing or not an array, the client
                ' counts as current and nothing is touched.
                Dim files = If(manifest.ContainsKey("files"), TryCast(manifest("files"), Object()), Nothing)
                If files Is Nothing Then
                    updateStatus.Text = "Manifest sem arquivos. Client considerado atualizado."
                    WriteLog(updateStatus.Text)
                    Return
                End If

                Dim total = files.Length
                Dim downloaded = 0
                For i = 0 To total - 1
                    Dim entry = TryCast(files(i), Dictionary(Of String, Object))
                    ' Entries that are not objects, lack "path", or fail NormalizeRelativePath are
                    ' skipped silently, but they still count toward total in the progress figures.
                    If entry Is Nothing OrElse Not entry.ContainsKey("path") Then Continue For
                    Dim rel = NormalizeRelativePath(Convert.ToString(entry("path")))
                    If rel.Length = 0 Then Continue For
                    ' The launcher's own executable is never replaced by this loop; the entry is
                    ' only logged.
                    If rel.Equals("Launcher.exe", StringComparison.OrdinalIgnoreCase) Then
                        WriteLog("Pulando self-update do Launcher.exe nesta versao.")
                        Continue For
                    End If

                    Dim target = Path.Combine(appRoot, rel)
                    Dim expectedHash = If(entry.ContainsKey("sha256"), Convert.ToString(entry("sha256")).ToLowerInvariant(), "")
                    ' A full repair always downloads, and so does a missing file. An existing file
                    ' with a sha256 is compared against it, and an existing file without a hash is
                    ' kept as it is.
                    Dim needsDownload = fullRepair OrElse Not File.Exists(target)
                    If Not needsDownload AndAlso expectedHash.Length > 0 Then needsDownload = Not Sha256File(target).Equals(expectedHash, StringComparison.OrdinalIgnoreCase)
                    If needsDownload Then
                        ' With no "url", the address is baseUrl plus the path with backslashes
                        ' turned back into slashes. "Bin\a.dll" becomes baseUrl/Bin/a.dll.
                        Dim url = If(entry.ContainsKey("url"), Convert.ToString(entry("url")), CombineUrl(baseUrl, rel.Replace("\", "/")))
                        Await DownloadFileAsync(url, target)
                        downloaded += 1
                        ' The file is checked again after download. A mismatch throws, and the
                        ' replaced file stays on disk.
                        If expectedHash.Length > 0 AndAlso Not Sha256File(target).Equals(expectedHash, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Hash invalido apos download: " & rel)
                        WriteLog("Atualizado: " & rel)
                    End If

                    ' Overall progress is (i + 1) / total × 100, rounded by CInt. Entry index 2 of
                    ' 8 gives 37.5, which becomes 38. Math.Max guards the division, and Math.Min
                    ' caps the value at 100.
                    updateProgress.Value = Math.Min(100, CInt((i + 1) / Math.Max(1, total) * 100))
                    updateStatus.Text = "Verificado " & (i + 1).ToString() & "/" & total.ToString() & " - baixados: " & downloaded.ToString()
                    ' Pumps pending window messages so the label and progress bar repaint between
                    ' entries.
                    Application.DoEvents()
                Next

                updateStatus.Text = "Update finalizado. Arquivos baixados: " & downloaded.ToString()
                WriteLog(updateStatus.Text)
            End Using
        Catch ex As WebException
            updateStatus.Text = "Manifest indisponivel. O jogo ainda pode iniciar."
            WriteLog("Update indisponivel: " & ex.Message)
        Catch ex As Exception
            updateStatus.Text = "Erro no update: " & ex.Message
            WriteLog("Erro no update: " & ex.ToString())
            MessageBox.Show("Erro no update: " & ex.Message, "RalbeRel Launcher", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            SetBusy(False, "")
        End Try
    End Function

    ''' <summary>
    ''' Downloads into target plus ".download", deleting any stale temp file first, and only then
    ''' copies over the target. A failed transfer therefore leaves the existing file intact. While
    ''' it runs, the per-file percentage replaces the overall progress shown by the caller.
    ''' </summary>
    Private Async Function DownloadFileAsync(ByVal url As String, ByVal target As String) As Task
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        Dim tempPath = target & ".download"
        If File.Exists(tempPath) Then File.Delete(tempPath)
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.UserAgent) = "ZenviZo/1.0"
            AddHandler client.DownloadProgressChanged, Sub(sender, e)
                                                           updateProgress.Value = Math.Max(0, Math.Min(100, e.ProgressPercentage))
                                                           updateStatus.Text = "Baixando " & Path.GetFileName(target) & " - " & e.ProgressPercentage.ToString() & "%"
                                                       End Sub
            Await client.DownloadFileTaskAsync(New Uri(url), tempPath)
        End Using
        File.Copy(tempPath, target, True)
        File.Delete(tempPath)
    End Function

    ''' <summary>
    ''' Async event handler. StartGameAsync catches its own errors, so nothing escapes into the
    ''' message loop here.
    ''' </summary>
    Private Async Sub OnStartClick()
        Await StartGameAsync()
    End Sub

    Private Async Sub OnStatusTimerTick()
        Await RefreshStatusAsync()
    End Sub

    ''' <summary>
    ''' Logs the root, starts periodic status polling, and awaits a first status refresh. If auto
    ''' update is on, it then runs an update check, which isBusy can block. Last, it posts tab
    ''' selection and button focus through BeginInvoke so they run after the pending messages, then
    ''' keeps enforcing them with ForceHomeTabAfterStartup.
    ''' </summary>
    Private Async Sub OnFormShown()
        WriteLog("Launcher aberto em " & appRoot)
        tabs.SelectedIndex = 0
        statusTimer.Start()
        Await RefreshStatusAsync()
        If autoUpdateCheck.Checked Then
            Await CheckForUpdatesAsync(False)
        End If
        BeginInvoke(New MethodInvoker(Sub()
                                          tabs.SelectTab(0)
                                          startButton.Focus()
                                          ForceHomeTabAfterStartup()
                                      End Sub))
    End Sub

    ''' <summary>
    ''' Settings are saved on every close, so edits persist even without the Save button.
    ''' </summary>
    Private Sub OnFormClosing()
        SaveSettings()
    End Sub

    Private Async Sub OnStartClickHome()
        Await StartGameAsync()
    End Sub

    ''' <summary>
    ''' Opens appRoot in Explorer.
    ''' </summary>
    Private Sub OnOpenFolderClick()
        Process.Start("explorer.exe", appRoot)
    End Sub

    Private Async Sub OnUpdateClick()
        Await CheckForUpdatesAsync(False)
    End Sub

    ''' <summary>
    ''' Rewrites the configs with a dialog, then redownloads every valid manifest entry regardless
    ''' of hashes.
    ''' </summary>
    Private Async Sub OnFullRepairClick()
        RepairLocalConfig(True)
        Await CheckForUpdatesAsync(True)
    End Sub

    ''' <summary>
    ''' Navigates only while Url is Nothing. A later change to the server box does not reload a page
    ''' that has already been loaded.
    ''' </summary>
    Private Sub OnRankingEnter()
        If rankingBrowser.Url Is Nothing Then rankingBrowser.Navigate(CombineUrl(serverBox.Text.Trim(), "ranking.php"))
    End Sub

    Private Sub OnDashboardEnter()
        If dashboardBrowser.Url Is Nothing Then dashboardBrowser.Navigate(CombineUrl(serverBox.Text.Trim(), "dashboard.php"))
    End Sub

    Private Sub OnRepairConfigClick()
        RepairLocalConfig(True)
    End Sub

    Private Sub OnRefreshLogsClick()
        RefreshLogView()
    End Sub

    ''' <summary>
    ''' Clears only the on-screen text; the log files stay as they are.
    ''' </summary>
    Private Sub OnClearLogsViewClick()
        logBox.Clear()
    End Sub

    ''' <summary>
    ''' Rebuilds the view each time the Logs tab is entered, which also picks up lines written while
    ''' another tab was open.
    ''' </summary>
    Private Sub OnLogsEnter()
        RefreshLogView()
    End Sub

    Private Sub OnSaveSettingsClick()
        SaveSettings()
        WriteLog("Configuracao salva.")
    End Sub

    ''' <summary>
    ''' A panel that paints an anti-aliased rounded fill and a 1 px border using its three
    ''' properties. A transparent BackColor lets the parent show through the cut corners, and double
    ''' buffering avoids flicker on repaint.
    ''' </summary>
    Private Class RoundedPanel
        Inherits Panel

        Public Property Radius As Integer = 8
        Public Property PanelColor As Color = Color.FromArgb(220, 14, 21, 36)
        Public Property BorderColor As Color = Color.FromArgb(80, 120, 190, 255)

        Public Sub New()
            MyBase.New()
            DoubleBuffered = True
            BackColor = Color.Transparent
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' One pixel is subtracted from each size so the border's right and bottom edges fall
            ' inside the client area.
            Dim rect = New Rectangle(0, 0, Width - 1, Height - 1)
            Using path = RoundedRect(rect, Radius)
                Using brush As New SolidBrush(PanelColor)
                    e.Graphics.FillPath(brush, path)
                End Using
                Using pen As New Pen(BorderColor, 1.0F)
                    e.Graphics.DrawPath(pen, path)
                End Using
            End Using
            ' Called after the custom fill so the base painting raises the normal Paint event on
            ' top of it.
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>
        ''' Builds the outline from four quarter arcs, going clockwise from the top-left corner at
        ''' 180 degrees, each with a diameter of twice the radius. A radius of 8 gives 16 px corner
        ''' arcs, and CloseFigure adds the final left edge.
        ''' </summary>
        Private Shared Function RoundedRect(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
            Dim path As New GraphicsPath()
            Dim diameter = radius * 2
            path.AddArc(rect.Left, rect.Top, diameter, diameter, 180, 90)
            path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270, 90)
            path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
            path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90, 90)
            path.CloseFigure()
            Return path
        End Function
    End Class
End Class
