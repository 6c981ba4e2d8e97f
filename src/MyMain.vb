''' <summary>
''' The main window. The helper classes read and write its settings, options and lists through the
''' default instance MyMain.
''' </summary>
Class MyMain

    ''' <summary>
    ''' Filled only from outside this class; nothing here reads or writes it.
    ''' </summary>
    Public sData As String
    Public oICMPOptions As MyPing.ICMP_OPTIONS
    ''' <summary>
    ''' Holds one round-trip time per request sent by pingButton_Click, in send order. Times from
    ''' failed replies are included too. The list is cleared at the start of each run.
    ''' </summary>
    Public TimeArray As New List(Of Integer)
    ''' <summary>
    ''' Counts only requests for which SendIcmp did not return -1, while RecievedPackages counts
    ''' only replies with status Success. For example, four timeouts give 4 and 0, which the tests
    ''' expect to be shown as "Lost=4/100%".
    ''' </summary>
    Public SendedPackages As Integer
    Public RecievedPackages As Integer
    Public MyIP As IPAddress

    ''' <summary>
    ''' Set by followButton_Click and read by each followTimer tick. followSeq restarts at 0 on
    ''' every start, so the first tick shows [01].
    ''' </summary>
    Private followAddress As IPAddress
    Private followSeq As Integer

    ' START-------------------------------------------------------------------------------------------
    Private Sub MyMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        ' This machine's first IPv4 address, or loopback when it has none.
        MyIP = IPAddress.Loopback
        ' Non-IPv4 and loopback addresses are skipped. The Return at the first match leaves the
        ' whole Load handler, so any code added after these loops runs only when no address is
        ' found.
        For Each nic As NetworkInformation.NetworkInterface In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            For Each unicast As NetworkInformation.UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                If unicast.Address.AddressFamily = Sockets.AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(unicast.Address) Then
                    MyIP = unicast.Address
                    Return
                End If
            Next
        Next

    End Sub

    ' MENU--------------------------------------------------------------------------------------------
    Private Sub menuConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuConnect.Click
        MyTools.Connection("Normal")
    End Sub

    Private Sub menuExternalIP_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuExternalIP.Click
        MsgBox(MyTools.GetExternalIP(), MsgBoxStyle.Information, "External IP")
    End Sub

    ' PING--------------------------------------------------------------------------------------------
    Private Sub pingButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pingButton.Click

        Dim reply As New MyPing.ICMP_ECHO_REPLY
        Dim host As String

        ' Prepares what SendIcmp sends; every job calls it before its first SendIcmp.
        MyPing.PackageCreate()
        host = Resolve("Single", DestinationHost)
        ' In Visual Basic, comparing a String with Nothing is also true for an empty string, so an
        ' empty result stops here too.
        If host = Nothing Then Return

        SendedPackages = 0
        RecievedPackages = 0
        TimeArray.Clear()
        For seq As Integer = 1 To 4
            ' -1 abandons the run without statistics, leaving partial counters. Any other return
            ' value counts as sent.
            If MyPing.SendIcmp("Single", seq, IPAddress.Parse(host), reply) = -1 Then Return
            SendedPackages += 1
            If reply.Status = MyPing.ICMPStatusEnum.Success Then RecievedPackages += 1
            TimeArray.Add(reply.RoundTripTime)
            ' Inserting at index 0 keeps the newest line on top, so the four replies end up in
            ' reverse order below anything inserted later.
            PingWindow.Items.Insert(0, MyTools.Sequence(seq) & ReplyText(reply))
            ' Lets the list repaint between the blocking requests.
            Application.DoEvents()
        Next
        ' Reached only when all four requests were sent. The tests expect its summary lines above
        ' the replies.
        MyPing.GatherStatistics()

    End Sub

    ' The address of the host in the sender's box, or Nothing, with a message, when it does not resolve.
    Private Function Resolve(ByVal sender As String, ByVal hostBox As TextBox) As String
        ' GetHostIP gets only the job name; hostBox serves only the message text, so both must
        ' name the same job's box.
        Resolve = MyTools.GetHostIP(sender)
        If Resolve = Nothing Then MyTools.Msga("Unable to resolve " & hostBox.Text)
    End Function

    Private Function ReplyText(ByVal reply As MyPing.ICMP_ECHO_REPLY) As String
        If reply.Status <> MyPing.ICMPStatusEnum.Success Then Return MyPing.GetMessage(reply.Status)
        Return String.Format("Reply from {0}: bytes={1} time={2}ms TTL={3}", MyTools.ToIPAddress(reply.Address), _
            reply.DataSize, reply.RoundTripTime, reply.Options.Ttl)
    End Function

    ' TRACE-------------------------------------------------------------------------------------------
    Private Sub traceButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles traceButton.Click

        Dim reply As New MyPing.ICMP_ECHO_REPLY
        ' Unlike the ping job, this resolves before PackageCreate; either order works as long as
        ' both come before SendIcmp.
        Dim destination As String = Resolve("Trace", TraceHost)
        Dim hop As IPAddress
        Dim line As String

        If destination = Nothing Then Return

        MyPing.PackageCreate()
        ' The loop counter goes where other jobs pass a sequence number and also becomes the [nn]
        ' prefix, so at most 30 lines are written.
        For ttl As Integer = 1 To 30
            ' -1 aborts, 0 means no hop address and shows the status text, and any other value
            ' reads the hop from reply.Address.
            Select Case MyPing.SendIcmp("Trace", ttl, IPAddress.Parse(destination), reply)
                Case -1
                    Return
                Case 0
                    hop = Nothing
                    line = MyPing.GetMessage(reply.Status)
                Case Else
                    hop = MyTools.ToIPAddress(reply.Address)
                    line = String.Format("{0} {1} {2}ms", hop, MyTools.GetHostName("Trace", hop), reply.RoundTripTime)
            End Select
            TraceWindow.Items.Insert(0, MyTools.Sequence(ttl) & line)
            Application.DoEvents()
            If hop IsNot Nothing AndAlso hop.ToString = destination Then Exit For
        Next

    End Sub

    ' FOLLOW------------------------------------------------------------------------------------------
    Private Sub followButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles followButton.Click

        Dim host As String

        ' A second press only stops the timer, and the next press resolves the box again.
        If followTimer.Enabled Then
            followTimer.Enabled = False
            followButton.Text = "Start"
            Return
        End If

        host = Resolve("Follow", FollowIP)
        If host = Nothing Then Return

        MyPing.PackageCreate()
        followAddress = IPAddress.Parse(host)
        followSeq = 0
        followTimer.Enabled = True
        followButton.Text = "Stop"

    End Sub

    Private Sub followTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles followTimer.Tick

        Dim reply As New MyPing.ICMP_ECHO_REPLY

        ' Off while the request runs, so that no tick comes in behind a message box.
        followTimer.Enabled = False
        followSeq += 1
        If MyPing.SendIcmp("Follow", followSeq, followAddress, reply) = -1 Then
            followButton.Text = "Start"
            Return
        End If
        FollowWindow.Items.Insert(0, MyTools.Sequence(followSeq) & Now.ToLongTimeString & " " & ReplyText(reply))
        ' Re-enabled only after the line is added, so each interval is counted from the end of the
        ' previous request. After a -1 the timer stays off and following ends.
        followTimer.Enabled = True

    End Sub

    ' SCAN--------------------------------------------------------------------------------------------
    Private Sub scanButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles scanButton.Click

        Dim reply As New MyPing.ICMP_ECHO_REPLY
        Dim address As Byte()
        Dim last As Byte
        Dim host As IPAddress

        Try
            ' An empty or invalid field makes Parse throw. For example, "10", "9", "", "1" joins
            ' to "10.9..1" and fails; ip5 outside 0–255 or non-numeric fails in CByte.
            address = IPAddress.Parse(String.Join(".", ip1.Text, ip2.Text, ip3.Text, ip4.Text)).GetAddressBytes()
            last = CByte(ip5.Text)
        Catch ex As Exception
            MyTools.Msga("Invalid address range")
            Return
        End Try

        MyPing.PackageCreate()
        ' For bounds are evaluated once, so overwriting address(3) inside the loop does not move
        ' the start. If last is below the start octet, nothing is sent; 1 to 3 probes three hosts.
        For octet As Integer = address(3) To last
            address(3) = CByte(octet)
            host = New IPAddress(address)
            Select Case MyPing.SendIcmp("Multi", octet, host, reply)
                Case -1
                    Return
                ' Results of 0, other values and non-Success replies are skipped without a line.
                Case Is > 0
                    If reply.Status = MyPing.ICMPStatusEnum.Success Then
                        ScanWindow.Items.Insert(0, String.Format("{0} {1} {2}", host, MyTools.GetHostName("Multi", host), MyPing.GetMAC(host, MyIP)))
                    End If
            End Select
            Application.DoEvents()
        Next

    End Sub

    ' WHOIS-------------------------------------------------------------------------------------------
    Private Sub whoisButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles whoisButton.Click
        whoisResult.Text = MyWhois.WhoIsQuery(whoisDomain.Text, whoisServer.Text)
    End Sub

    ' WAKE-ON-LAN-------------------------------------------------------------------------------------
    Private Sub wolButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles wolButton.Click
        ' The six boxes go in order; the tests expect six 0xFF bytes followed by sixteen copies of
        ' these bytes.
        MyWoL.PacketSend(mac1.Text, mac2.Text, mac3.Text, mac4.Text, mac5.Text, mac6.Text)
    End Sub

End Class
