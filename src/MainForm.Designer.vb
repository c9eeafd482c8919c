Partial Class MainForm
    Inherits Form

    Private tabs As TabControl
    Private logBox As TextBox
    Private statusText As Label
    Private playersValue As Label
    Private usersValue As Label
    Private killsValue As Label
    Private winsValue As Label
    Private updateProgress As ProgressBar
    Private updateStatus As Label
    Private closeOnStartCheck As CheckBox
    Private autoUpdateCheck As CheckBox
    Private minimizeOnStartCheck As CheckBox
    Private serverBox As TextBox
    Private exeBox As TextBox
    Private manifestBox As TextBox
    Private startButton As Button
    Private updateButton As Button
    Private repairButton As Button
    Private rankingBrowser As WebBrowser
    Private dashboardBrowser As WebBrowser

    Private Sub InitializeComponent()
        Text = "RalbeRel Launcher"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1060, 680)
        ClientSize = New Size(1180, 720)
        BackColor = Color.FromArgb(8, 13, 24)
        Font = New Font("Segoe UI", 9.0!, FontStyle.Regular)
        DoubleBuffered = True

        Dim header As New Panel() With {.Dock = DockStyle.Top, .Height = 76, .BackColor = Color.FromArgb(230, 7, 9, 15)}
        Controls.Add(header)

        Dim logo As New Label() With {.Text = "JG", .AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.FromArgb(13, 16, 28), .BackColor = Color.FromArgb(255, 197, 28), .Font = New Font("Segoe UI", 13.0!, FontStyle.Bold), .Location = New Point(24, 20), .Size = New Size(40, 36)}
        header.Controls.Add(logo)

        Dim title As New Label() With {.Text = "RalbeRel Launcher", .AutoSize = False, .ForeColor = Color.White, .Font = New Font("Segoe UI", 18.0!, FontStyle.Bold), .Location = New Point(78, 12), .Size = New Size(300, 28)}
        header.Controls.Add(title)

        statusText = New Label() With {.Text = "Conectando ao servidor...", .AutoSize = False, .ForeColor = Color.FromArgb(190, 207, 230), .Location = New Point(80, 43), .Size = New Size(560, 20)}
        header.Controls.Add(statusText)

        startButton = MakeButton("Iniciar jogo", Color.FromArgb(255, 198, 25), Color.FromArgb(25, 19, 4))
        startButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        startButton.Location = New Point(ClientSize.Width - 190, 18)
        startButton.Size = New Size(152, 40)
        AddHandler startButton.Click, AddressOf OnStartClick
        header.Controls.Add(startButton)
        AddHandler header.Resize, Sub() startButton.Left = header.Width - 190

        tabs = New TabControl() With {.Dock = DockStyle.Fill, .DrawMode = TabDrawMode.OwnerDrawFixed, .ItemSize = New Size(142, 42), .SizeMode = TabSizeMode.Fixed, .Padding = New Point(18, 6)}
        AddHandler tabs.DrawItem, AddressOf DrawTab
        Controls.Add(tabs)
        tabs.BringToFront()

        tabs.TabPages.Add(BuildHomeTab())
        tabs.TabPages.Add(BuildRankingTab())
        tabs.TabPages.Add(BuildDashboardTab())
        tabs.TabPages.Add(BuildUpdatesTab())
        tabs.TabPages.Add(BuildLogsTab())
        tabs.TabPages.Add(BuildSettingsTab())
        tabs.SelectedIndex = 0

        statusTimer.Interval = 15000
        AddHandler statusTimer.Tick, AddressOf OnStatusTimerTick
        AddHandler Shown, AddressOf OnFormShown
        AddHandler FormClosing, AddressOf OnFormClosing
    End Sub
End Class
