<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs, through MyMain as a user drives it. tests/run gives them a private network namespace:
''' this machine is 10.9.9.1 there, and its neighbour 10.9.9.2 has the MAC address 02:00:00:00:99:02.
''' </summary>
Public Class JobTests

    <Fact>
    Sub StartOpensTheWindowWithThisMachinesAddress()
        ' Runs the built program under mono, from a path four directories above the test output.
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/bin/Release/net48/PingBox2.exe")
        Using program As Process = Process.Start("mono", """" & exe & """")
            ' WaitForExit returning False means the program was still running after five seconds,
            ' i.e. it started without exiting.
            Assert.False(program.WaitForExit(5000))
            program.Kill()
        End Using
        Ui.Run(Sub()
                   Assert.Equal(7, MyMain.tabs.TabPages.Count)
                   Assert.Equal("10.9.9.1", MyMain.MyIP.ToString)
               End Sub)
    End Sub

    <Fact>
    Sub ConnectAndExternalAddressGoThroughTheWebPage()
        ' Nothing listens yet on WebPort, which Ui.Run set as the HTTP proxy. Both items fail, and
        ' the menu text stays "Connect".
        Ui.Run(Sub()
                   MyMain.menuConnect.PerformClick()
                   MyMain.menuExternalIP.PerformClick()
                   Assert.Equal("Connect", MyMain.menuConnect.Text)
                   Assert.Equal({"Unable to connect", "Unable to connect"}, Messages)

                   ' Listen answers a single connection, so the proxy sees the request line with
                   ' the full URL.
                   Dim request As Task(Of String) = Listen(WebPort, "HTTP/1.0 200 OK" & vbCrLf & vbCrLf & "127.0.0.1")
                   MyMain.menuConnect.PerformClick()
                   Assert.Equal("Disconnect", MyMain.menuConnect.Text)
                   Assert.StartsWith("GET http://wap.google.com/ ", request.Result)
                   ' More times than the two connections that a proxy allows at once.
                   For Each press As Integer In {1, 2, 3}
                       ' A fresh Listen for each press, since each one stops after one connection.
                       Listen(WebPort, "HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 9" & vbCrLf & vbCrLf & "127.0.0.1")
                       MyMain.menuExternalIP.PerformClick()
                   Next
                   ' Skip(2) passes over the two failure messages, because Messages is cleared
                   ' only at the start of Run.
                   Assert.Equal({"127.0.0.1", "127.0.0.1", "127.0.0.1"}, Messages.Skip(2))
               End Sub)
    End Sub

    <Fact>
    Sub PingShowsFourRepliesThenStatistics()
        Ui.Run(Sub()
                   ' A size of 48 is expected back as bytes=48.
                   MyMain.settings_ping_size.Value = 48
                   MyMain.DestinationHost.Text = "127.0.0.1"
                   ' Counts open eventfd descriptors in /proc/self/fdinfo. An unchanged count
                   ' after the run shows no event handle was left open.
                   Dim events As Func(Of Integer) = Function() IO.Directory.GetFiles("/proc/self/fdinfo").Count(Function(info) IO.File.Exists(info) AndAlso IO.File.ReadAllText(info).Contains("eventfd-count"))
                   Dim open As Integer = events()
                   Press(MyMain.tabPing, MyMain.pingButton)
                   Assert.Equal(open, events())
                   Dim lines As String() = MyMain.PingWindow.Items.Cast(Of String)().ToArray()
                   ' Five statistics lines sit on top, and the replies follow newest first, so
                   ' sequence s is at index 9 - s: [04] at 5 and [01] at 8.
                   Assert.Equal("Ping statistics for 127.0.0.1:", lines(0))
                   Assert.Equal("Sent=4, Received=4, Lost=0/0%", lines(1))
                   Assert.StartsWith("Min=", lines(3))
                   For seq As Integer = 1 To 4
                       Assert.Matches("^\[0" & seq & "\] Reply from 127\.0\.0\.1: bytes=48 time=\d+ms TTL=64$", lines(9 - seq))
                   Next
                   ' Expects the scan fields to hold the pinged address, with its last octet also
                   ' as the range end.
                   Assert.Equal({"127", "0", "0", "1", "1"}, {MyMain.ip1.Text, MyMain.ip2.Text, MyMain.ip3.Text, MyMain.ip4.Text, MyMain.ip5.Text})
               End Sub)
    End Sub

    <Fact>
    Sub PingCountsLostRepliesAndSendsNothingToAHostThatDoesNotResolve()
        Ui.Run(Sub()
                   MyMain.settings_ping_timeout.Value = 200
                   MyMain.DestinationHost.Text = "10.9.9.9"
                   Press(MyMain.tabPing, MyMain.pingButton)
                   Assert.Equal("Sent=4, Received=0, Lost=4/100%", MyMain.PingWindow.Items(1))
                   Assert.Equal("[04] Request Timed Out", MyMain.PingWindow.Items(5))

                   MyMain.PingWindow.Items.Clear()
                   ' .invalid names never resolve, so nothing is listed and only the message
                   ' appears.
                   MyMain.DestinationHost.Text = "no-such-host.invalid"
                   Press(MyMain.tabPing, MyMain.pingButton)
                   Assert.Empty(MyMain.PingWindow.Items)
                   Assert.Equal({"Unable to resolve no-such-host.invalid"}, Messages)
               End Sub)
    End Sub

    <Fact>
    Sub FollowPingsOnceATickUntilStopped()
        Ui.Run(Sub()
                   MyMain.FollowIP.Text = "localhost"
                   Press(MyMain.tabFollow, MyMain.followButton)
                   ' The box is expected to show the resolved address rather than the name.
                   Assert.Equal("10.9.9.1", MyMain.FollowIP.Text)
                   ' The steps run on the window's thread, so the timer ticks only while Pump
                   ' handles messages. 2.5 seconds gives two or three ticks.
                   Pump(2500)
                   Press(MyMain.tabFollow, MyMain.followButton)
                   Dim count As Integer = MyMain.FollowWindow.Items.Count
                   Assert.InRange(count, 2, 3)
                   ' The top line carries the last sequence number, e.g. [03] when three lines
                   ' exist.
                   Assert.Matches("^\[0" & count & "\] \S+ Reply from 10\.9\.9\.1: ", MyMain.FollowWindow.Items(0))
                   ' After stopping, further pumping must add no line.
                   Pump(1500)
                   Assert.Equal(count, MyMain.FollowWindow.Items.Count)
               End Sub)
    End Sub

    <Fact>
    Sub TraceEndsAtTheDestinationAndNamesHopsWhenSet()
        Ui.Run(Sub()
                   MyMain.TraceHost.Text = "127.0.0.1"
                   Press(MyMain.tabTrace, MyMain.traceButton)
                   Assert.Equal(1, MyMain.TraceWindow.Items.Count)
                   ' " +" allows the two spaces left by an empty host name.
                   Assert.Matches("^\[01\] 127\.0\.0\.1 +\d+ms$", MyMain.TraceWindow.Items(0))

                   ' With the setting on, the hop's name from /etc/hosts comes too.
                   MyMain.settings_trace_dns.Checked = True
                   Press(MyMain.tabTrace, MyMain.traceButton)
                   Assert.Matches("^\[01\] 127\.0\.0\.1 localhost \d+ms$", MyMain.TraceWindow.Items(0))
               End Sub)
    End Sub

    <Fact>
    Sub ScanListsTheHostsThatAnswerWithTheirMacAddresses()
        Ui.Run(Sub()
                   ' 300 ms bounds the wait for addresses that do not answer.
                   MyMain.settings_ping_timeout.Value = 300
                   ' Every loopback address answers, and the lines come newest first.
                   Scan("127", "0", "0", "1", "3")
                   Assert.Equal({"127.0.0.3", "127.0.0.2", "127.0.0.1"}, MyMain.ScanWindow.Items.Cast(Of String)().Select(Function(line) line.Trim()))

                   MyMain.ScanWindow.Items.Clear()
                   Scan("10", "9", "9", "1", "3")
                   Assert.Equal({"10.9.9.2  02-00-00-00-99-02", "10.9.9.1"}, MyMain.ScanWindow.Items.Cast(Of String)().Select(Function(line) line.Trim()))

                   MyMain.ScanWindow.Items.Clear()
                   Scan("10", "9", "", "1", "3")
                   Assert.Empty(MyMain.ScanWindow.Items)
                   Assert.Equal({"Invalid address range"}, Messages)
               End Sub)
    End Sub

    ''' <summary>
    ''' Fills the four octets, then the last octet of the range.
    ''' </summary>
    Private Shared Sub Scan(ByVal ParamArray fields As String())
        MyMain.ip1.Text = fields(0)
        MyMain.ip2.Text = fields(1)
        MyMain.ip3.Text = fields(2)
        MyMain.ip4.Text = fields(3)
        MyMain.ip5.Text = fields(4)
        Press(MyMain.tabScan, MyMain.scanButton)
    End Sub

    <Fact>
    Sub WhoisShowsTheServersAnswer()
        Ui.Run(Sub()
                   ' Acts as the whois server on port 43 for one connection and records the query
                   ' line.
                   Dim query As Task(Of String) = Listen(43, "Domain Name: EXAMPLE.COM" & vbCrLf)
                   MyMain.whoisDomain.Text = "example.com"
                   MyMain.whoisServer.Text = "127.0.0.1"
                   Press(MyMain.tabWhois, MyMain.whoisButton)
                   Assert.Equal("example.com" & vbCrLf, query.Result)
                   Assert.Equal("Domain Name: EXAMPLE.COM" & vbCrLf, MyMain.whoisResult.Text)

                   ' Nothing listens now; the connection setting connects first, silently on failure.
                   MyMain.settings_whois_connect.Checked = True
                   Press(MyMain.tabWhois, MyMain.whoisButton)
                   ' With no server listening, the result box is emptied, and only one message
                   ' shows.
                   Assert.Equal("", MyMain.whoisResult.Text)
                   Assert.Equal({"Server not found"}, Messages)
               End Sub)
    End Sub

    <Fact>
    Sub WakeOnLanBroadcastsTheMagicPacket()
        ' Listening starts before the press so the broadcast is not missed. The receive timeout
        ' fails the test instead of hanging it.
        Using listener As New Sockets.UdpClient(40000)
            listener.Client.ReceiveTimeout = 5000
            Ui.Run(Sub()
                       MyMain.mac1.Text = "02"
                       MyMain.mac2.Text = "00"
                       MyMain.mac3.Text = "5e"
                       MyMain.mac4.Text = "10"
                       MyMain.mac5.Text = "99"
                       MyMain.mac6.Text = "FF"
                       Press(MyMain.tabWoL, MyMain.wolButton)
                       Assert.Equal({"SUCCESSFully done!!"}, Messages)
                   End Sub)
            Dim packet As Byte() = listener.Receive(Nothing)
            ' 102 bytes is six 0xFF bytes plus sixteen copies of the 6-byte address.
            Assert.Equal(102, packet.Length)
            Assert.Equal(Enumerable.Repeat(CByte(&HFF), 6), packet.Take(6))
            For copy As Integer = 1 To 16
                Assert.Equal(New Byte() {&H2, &H0, &H5E, &H10, &H99, &HFF}, packet.Skip(copy * 6).Take(6))
            Next
        End Using
    End Sub

End Class
