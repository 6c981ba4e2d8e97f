<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MyMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mainMenu = New System.Windows.Forms.MainMenu(Me.components)
        Me.menuConnect = New System.Windows.Forms.MenuItem()
        Me.menuExternalIP = New System.Windows.Forms.MenuItem()
        Me.followTimer = New System.Windows.Forms.Timer(Me.components)
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.tabPing = New System.Windows.Forms.TabPage()
        Me.DestinationHost = New System.Windows.Forms.TextBox()
        Me.pingButton = New System.Windows.Forms.Button()
        Me.PingWindow = New System.Windows.Forms.ListBox()
        Me.tabTrace = New System.Windows.Forms.TabPage()
        Me.TraceHost = New System.Windows.Forms.TextBox()
        Me.traceButton = New System.Windows.Forms.Button()
        Me.TraceWindow = New System.Windows.Forms.ListBox()
        Me.tabFollow = New System.Windows.Forms.TabPage()
        Me.FollowIP = New System.Windows.Forms.TextBox()
        Me.followButton = New System.Windows.Forms.Button()
        Me.FollowWindow = New System.Windows.Forms.ListBox()
        Me.tabScan = New System.Windows.Forms.TabPage()
        Me.ip1 = New System.Windows.Forms.TextBox()
        Me.ip2 = New System.Windows.Forms.TextBox()
        Me.ip3 = New System.Windows.Forms.TextBox()
        Me.ip4 = New System.Windows.Forms.TextBox()
        Me.labelTo = New System.Windows.Forms.Label()
        Me.ip5 = New System.Windows.Forms.TextBox()
        Me.scanButton = New System.Windows.Forms.Button()
        Me.ScanWindow = New System.Windows.Forms.ListBox()
        Me.tabWhois = New System.Windows.Forms.TabPage()
        Me.whoisDomain = New System.Windows.Forms.TextBox()
        Me.whoisServer = New System.Windows.Forms.TextBox()
        Me.whoisButton = New System.Windows.Forms.Button()
        Me.whoisResult = New System.Windows.Forms.TextBox()
        Me.tabWoL = New System.Windows.Forms.TabPage()
        Me.mac1 = New System.Windows.Forms.TextBox()
        Me.mac2 = New System.Windows.Forms.TextBox()
        Me.mac3 = New System.Windows.Forms.TextBox()
        Me.mac4 = New System.Windows.Forms.TextBox()
        Me.mac5 = New System.Windows.Forms.TextBox()
        Me.mac6 = New System.Windows.Forms.TextBox()
        Me.wolButton = New System.Windows.Forms.Button()
        Me.tabSettings = New System.Windows.Forms.TabPage()
        Me.settings_main_notify = New System.Windows.Forms.CheckBox()
        Me.settings_trace_dns = New System.Windows.Forms.CheckBox()
        Me.settings_scan_dns = New System.Windows.Forms.CheckBox()
        Me.settings_whois_connect = New System.Windows.Forms.CheckBox()
        Me.labelSize = New System.Windows.Forms.Label()
        Me.settings_ping_size = New System.Windows.Forms.NumericUpDown()
        Me.labelTtl = New System.Windows.Forms.Label()
        Me.settings_ping_ttl = New System.Windows.Forms.NumericUpDown()
        Me.labelTimeout = New System.Windows.Forms.Label()
        Me.settings_ping_timeout = New System.Windows.Forms.NumericUpDown()
        CType(Me.settings_ping_size, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.settings_ping_ttl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.settings_ping_timeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabs.SuspendLayout()
        Me.SuspendLayout()
        '
        'mainMenu
        '
        Me.mainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuConnect, Me.menuExternalIP})
        Me.menuConnect.Text = "Connect"
        Me.menuExternalIP.Text = "External IP"
        '
        'followTimer
        '
        Me.followTimer.Interval = 1000
        '
        'tabs
        '
        Me.tabs.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabPing, Me.tabTrace, Me.tabFollow, Me.tabScan, Me.tabWhois, Me.tabWoL, Me.tabSettings})
        Me.tabs.Dock = System.Windows.Forms.DockStyle.Fill
        '
        'tabPing
        '
        Me.tabPing.Controls.AddRange(New System.Windows.Forms.Control() {Me.DestinationHost, Me.pingButton, Me.PingWindow})
        Me.tabPing.Text = "Ping"
        Me.DestinationHost.SetBounds(6, 8, 300, 20)
        Me.pingButton.SetBounds(314, 6, 90, 24)
        Me.pingButton.Text = "Ping"
        Me.PingWindow.SetBounds(6, 38, 436, 280)
        '
        'tabTrace
        '
        Me.tabTrace.Controls.AddRange(New System.Windows.Forms.Control() {Me.TraceHost, Me.traceButton, Me.TraceWindow})
        Me.tabTrace.Text = "Trace"
        Me.TraceHost.SetBounds(6, 8, 300, 20)
        Me.traceButton.SetBounds(314, 6, 90, 24)
        Me.traceButton.Text = "Trace"
        Me.TraceWindow.SetBounds(6, 38, 436, 280)
        '
        'tabFollow
        '
        Me.tabFollow.Controls.AddRange(New System.Windows.Forms.Control() {Me.FollowIP, Me.followButton, Me.FollowWindow})
        Me.tabFollow.Text = "Follow"
        Me.FollowIP.SetBounds(6, 8, 300, 20)
        Me.followButton.SetBounds(314, 6, 90, 24)
        Me.followButton.Text = "Start"
        Me.FollowWindow.SetBounds(6, 38, 436, 280)
        '
        'tabScan
        '
        Me.tabScan.Controls.AddRange(New System.Windows.Forms.Control() {Me.ip1, Me.ip2, Me.ip3, Me.ip4, Me.labelTo, Me.ip5, Me.scanButton, Me.ScanWindow})
        Me.tabScan.Text = "Scan"
        Me.ip1.SetBounds(6, 8, 40, 20)
        Me.ip2.SetBounds(50, 8, 40, 20)
        Me.ip3.SetBounds(94, 8, 40, 20)
        Me.ip4.SetBounds(138, 8, 40, 20)
        Me.labelTo.SetBounds(184, 10, 20, 20)
        Me.labelTo.Text = "to"
        Me.ip5.SetBounds(208, 8, 40, 20)
        Me.scanButton.SetBounds(314, 6, 90, 24)
        Me.scanButton.Text = "Scan"
        Me.ScanWindow.SetBounds(6, 38, 436, 280)
        '
        'tabWhois
        '
        Me.tabWhois.Controls.AddRange(New System.Windows.Forms.Control() {Me.whoisDomain, Me.whoisServer, Me.whoisButton, Me.whoisResult})
        Me.tabWhois.Text = "Whois"
        Me.whoisDomain.SetBounds(6, 8, 180, 20)
        Me.whoisServer.SetBounds(192, 8, 114, 20)
        Me.whoisButton.SetBounds(314, 6, 90, 24)
        Me.whoisButton.Text = "Whois"
        Me.whoisResult.Multiline = True
        Me.whoisResult.ReadOnly = True
        Me.whoisResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.whoisResult.SetBounds(6, 38, 436, 280)
        '
        'tabWoL
        '
        Me.tabWoL.Controls.AddRange(New System.Windows.Forms.Control() {Me.mac1, Me.mac2, Me.mac3, Me.mac4, Me.mac5, Me.mac6, Me.wolButton})
        Me.tabWoL.Text = "Wake-on-LAN"
        Me.mac1.SetBounds(6, 8, 30, 20)
        Me.mac2.SetBounds(42, 8, 30, 20)
        Me.mac3.SetBounds(78, 8, 30, 20)
        Me.mac4.SetBounds(114, 8, 30, 20)
        Me.mac5.SetBounds(150, 8, 30, 20)
        Me.mac6.SetBounds(186, 8, 30, 20)
        For Each macBox As System.Windows.Forms.TextBox In New System.Windows.Forms.TextBox() {Me.mac1, Me.mac2, Me.mac3, Me.mac4, Me.mac5, Me.mac6}
            macBox.MaxLength = 2
        Next
        Me.wolButton.SetBounds(314, 6, 90, 24)
        Me.wolButton.Text = "Wake up"
        '
        'tabSettings
        '
        Me.tabSettings.Controls.AddRange(New System.Windows.Forms.Control() {Me.settings_main_notify, Me.settings_trace_dns, Me.settings_scan_dns, Me.settings_whois_connect, Me.labelSize, Me.settings_ping_size, Me.labelTtl, Me.settings_ping_ttl, Me.labelTimeout, Me.settings_ping_timeout})
        Me.tabSettings.Text = "Settings"
        Me.settings_main_notify.SetBounds(6, 8, 300, 22)
        Me.settings_main_notify.Text = "Show messages"
        Me.settings_main_notify.Checked = True
        Me.settings_trace_dns.SetBounds(6, 32, 300, 22)
        Me.settings_trace_dns.Text = "Trace: resolve host names"
        Me.settings_scan_dns.SetBounds(6, 56, 300, 22)
        Me.settings_scan_dns.Text = "Scan: resolve host names"
        Me.settings_whois_connect.SetBounds(6, 80, 300, 22)
        Me.settings_whois_connect.Text = "Whois: connect first"
        Me.labelSize.SetBounds(6, 114, 160, 20)
        Me.labelSize.Text = "Packet size (bytes)"
        Me.settings_ping_size.SetBounds(170, 112, 80, 20)
        Me.settings_ping_size.Maximum = 1024
        Me.settings_ping_size.Value = 32
        Me.labelTtl.SetBounds(6, 142, 160, 20)
        Me.labelTtl.Text = "Time to live"
        Me.settings_ping_ttl.SetBounds(170, 140, 80, 20)
        Me.settings_ping_ttl.Minimum = 1
        Me.settings_ping_ttl.Maximum = 255
        Me.settings_ping_ttl.Value = 128
        Me.labelTimeout.SetBounds(6, 170, 160, 20)
        Me.labelTimeout.Text = "Timeout (ms)"
        Me.settings_ping_timeout.SetBounds(170, 168, 80, 20)
        Me.settings_ping_timeout.Minimum = 1
        Me.settings_ping_timeout.Maximum = 60000
        Me.settings_ping_timeout.Value = 1000
        '
        'MyMain
        '
        Me.ClientSize = New System.Drawing.Size(460, 350)
        Me.Controls.Add(Me.tabs)
        Me.Menu = Me.mainMenu
        Me.Text = "PingBox2"
        CType(Me.settings_ping_size, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.settings_ping_ttl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.settings_ping_timeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabs.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents mainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents menuConnect As System.Windows.Forms.MenuItem
    Friend WithEvents menuExternalIP As System.Windows.Forms.MenuItem
    Friend WithEvents followTimer As System.Windows.Forms.Timer
    Friend WithEvents tabs As System.Windows.Forms.TabControl
    Friend WithEvents tabPing As System.Windows.Forms.TabPage
    Friend WithEvents DestinationHost As System.Windows.Forms.TextBox
    Friend WithEvents pingButton As System.Windows.Forms.Button
    Friend WithEvents PingWindow As System.Windows.Forms.ListBox
    Friend WithEvents tabTrace As System.Windows.Forms.TabPage
    Friend WithEvents TraceHost As System.Windows.Forms.TextBox
    Friend WithEvents traceButton As System.Windows.Forms.Button
    Friend WithEvents TraceWindow As System.Windows.Forms.ListBox
    Friend WithEvents tabFollow As System.Windows.Forms.TabPage
    Friend WithEvents FollowIP As System.Windows.Forms.TextBox
    Friend WithEvents followButton As System.Windows.Forms.Button
    Friend WithEvents FollowWindow As System.Windows.Forms.ListBox
    Friend WithEvents tabScan As System.Windows.Forms.TabPage
    Friend WithEvents ip1 As System.Windows.Forms.TextBox
    Friend WithEvents ip2 As System.Windows.Forms.TextBox
    Friend WithEvents ip3 As System.Windows.Forms.TextBox
    Friend WithEvents ip4 As System.Windows.Forms.TextBox
    Friend WithEvents labelTo As System.Windows.Forms.Label
    Friend WithEvents ip5 As System.Windows.Forms.TextBox
    Friend WithEvents scanButton As System.Windows.Forms.Button
    Friend WithEvents ScanWindow As System.Windows.Forms.ListBox
    Friend WithEvents tabWhois As System.Windows.Forms.TabPage
    Friend WithEvents whoisDomain As System.Windows.Forms.TextBox
    Friend WithEvents whoisServer As System.Windows.Forms.TextBox
    Friend WithEvents whoisButton As System.Windows.Forms.Button
    Friend WithEvents whoisResult As System.Windows.Forms.TextBox
    Friend WithEvents tabWoL As System.Windows.Forms.TabPage
    Friend WithEvents mac1 As System.Windows.Forms.TextBox
    Friend WithEvents mac2 As System.Windows.Forms.TextBox
    Friend WithEvents mac3 As System.Windows.Forms.TextBox
    Friend WithEvents mac4 As System.Windows.Forms.TextBox
    Friend WithEvents mac5 As System.Windows.Forms.TextBox
    Friend WithEvents mac6 As System.Windows.Forms.TextBox
    Friend WithEvents wolButton As System.Windows.Forms.Button
    Friend WithEvents tabSettings As System.Windows.Forms.TabPage
    Friend WithEvents settings_main_notify As System.Windows.Forms.CheckBox
    Friend WithEvents settings_trace_dns As System.Windows.Forms.CheckBox
    Friend WithEvents settings_scan_dns As System.Windows.Forms.CheckBox
    Friend WithEvents settings_whois_connect As System.Windows.Forms.CheckBox
    Friend WithEvents labelSize As System.Windows.Forms.Label
    Friend WithEvents settings_ping_size As System.Windows.Forms.NumericUpDown
    Friend WithEvents labelTtl As System.Windows.Forms.Label
    Friend WithEvents settings_ping_ttl As System.Windows.Forms.NumericUpDown
    Friend WithEvents labelTimeout As System.Windows.Forms.Label
    Friend WithEvents settings_ping_timeout As System.Windows.Forms.NumericUpDown

End Class
