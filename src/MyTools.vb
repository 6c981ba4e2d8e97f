' Shared helpers for the other classes: a web request that probes connectivity and keeps its state
' in the Connect menu's text, lookups of the external address and of host names, resolution of the
' form's host fields to IP strings, and conversions and formatting for results. GetHostIP writes
' what it resolves back into the form's fields, so calling it changes the GUI. Msga is the gate
' for pop-up messages, which appear only while the notify setting is checked.
Imports system.net
Imports System.IO
Imports System.Text
Imports Microsoft.WindowsCE.Forms
Imports System.Net.Sockets
Imports System.Net.Dns

Class MyTools

    '--- CONNECTION BLOCK -------------------------------------------------------------------------------
    Public Shared Sub Connection(ByVal mode As String)

        ' modes: Normal/Silent
        If mode = "Silent" Or MyMain.menuConnect.Text = "Connect" Then
            ' The probe runs only in Silent mode or while the menu reads Connect, so a Normal call
            ' while it reads Disconnect does nothing; only reaching the page matters, and the body
            ' is discarded.
            Dim tmpWebReq As System.Net.WebRequest
            Dim tmpWebResponse As System.Net.WebResponse
            Dim tmpWebUri As New Uri("http://wap.google.com/")

            ' Page request
            tmpWebReq = System.Net.WebRequest.Create(tmpWebUri)

            Try
                tmpWebResponse = tmpWebReq.GetResponse()
                tmpWebResponse.Close()
                tmpWebReq = Nothing

                ' Success is announced for any mode other than Normal and failure only for Normal,
                ' both through Msga; either way the menu text records the outcome.
                If mode <> "Normal" Then Msga("Connection established")
                MyMain.menuConnect.Text = "Disconnect"
            Catch ex As Exception
                tmpWebReq = Nothing
                If mode = "Normal" Then Msga("Unable to connect")
                MyMain.menuConnect.Text = "Connect"
                MyMain.menuConnect.Enabled = True
            End Try
        End If

    End Sub

    Public Shared Function GetExternalIP() As String
        Dim objHTTPRequest As HttpWebRequest = WebRequest.Create("http://whatismyip.com/automation/n09230945.asp")
        Dim httpWResp As HttpWebResponse
        Dim stream As Stream
        Dim reader As StreamReader
        Dim contents As String
        ' The response body comes back as is, and any failure returns the literal "Unable to
        ' connect", so callers get a string either way.
        Try
            httpWResp = CType(objHTTPRequest.GetResponse, HttpWebResponse)
            stream = httpWResp.GetResponseStream()
            reader = New StreamReader(stream)
            contents = reader.ReadToEnd
            httpWResp.Close()
            Return contents
        Catch ex As Exception
            Return "Unable to connect"
        End Try
    End Function

    ' CONVERTERS-------------------------------------------------------------------------------------
    Public Shared Function GetHostIP(ByVal sender As String) As String
        Dim strHostChoice As String
        Dim tmpIP As String

        ' Determine which host to get IP for
        If sender = "Single" Then
            strHostChoice = MyMain.DestinationHost.Text
        ElseIf sender = "Follow" Then
            strHostChoice = MyMain.FollowIP.Text
        ElseIf sender = "Trace" Then
            strHostChoice = MyMain.TraceHost.Text
        Else
            strHostChoice = Nothing
        End If

        ' Populate Host string from user defined text OR GUI values
        If strHostChoice.ToLower = "localhost" Or strHostChoice.ToLower = "loopback" Or strHostChoice = Nothing Then
            ' VB compares an empty string as equal to Nothing, so an empty text box resolves to
            ' the device's own address, as do localhost and loopback.
            tmpIP = MyMain.MyIP.ToString
        Else

            ' Try and parse as IP String
            Try
                ' A literal address is tried first, then DNS, whose first returned address wins; a
                ' failure of both leaves Nothing.
                tmpIP = IPAddress.Parse(strHostChoice).ToString
            Catch ex As Exception

                ' If not Error, then try and parse as Host/Domain Name
                Try
                    tmpIP = GetHostEntry(strHostChoice).AddressList(0).ToString
                Catch ex2 As Exception
                    tmpIP = Nothing
                End Try
            End Try
        End If

        ' Populate GUI IP values if sender was single and no error occured
        If tmpIP <> Nothing Then
            If sender = "Single" Then

                Dim myIPAddress As IPAddress = IPAddress.Parse(tmpIP)
                MyMain.ip1.Text = myIPAddress.GetAddressBytes(0).ToString
                MyMain.ip2.Text = myIPAddress.GetAddressBytes(1).ToString
                MyMain.ip3.Text = myIPAddress.GetAddressBytes(2).ToString
                MyMain.ip4.Text = myIPAddress.GetAddressBytes(3).ToString
                MyMain.ip5.Text = myIPAddress.GetAddressBytes(3).ToString

            ElseIf sender = "Follow" And MyMain.followTimer.Enabled = False Then

                MyMain.FollowIP.Text = tmpIP

            ElseIf sender = "Trace" And MyMain.TraceHost.Text = Nothing Then

                ' With Trace, only an empty box reaches this line, and an empty box resolved to
                ' the device's own address, so that address is written into it.
                MyMain.TraceHost.Text = tmpIP

            End If
        End If

        Return tmpIP
    End Function

    Public Shared Function GetHostName(ByVal sender As String, ByVal IP As IPAddress) As String
        ' The reverse lookup runs only for Trace or Multi callers whose DNS setting is checked, so
        ' Nothing means either that lookups are off or that the lookup failed.
        If (sender = "Trace" And MyMain.settings_trace_dns.Checked = True) Or (sender = "Multi" And MyMain.settings_scan_dns.Checked = True) Then
            Try
                Return GetHostEntry(IP).HostName()
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function ToIPAddress(ByVal IP As Integer) As IPAddress
        ' Zero is treated as no address; otherwise GetBytes undoes the ToInt32 packing used in
        ' MyPing, turning &H0501A8C0 into bytes C0 A8 01 05, i.e. 192.168.1.5.
        If IP = 0 Then
            Return Nothing
        Else
            Try
                Return New IPAddress(BitConverter.GetBytes(IP))
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function

    Public Shared Function Sequence(ByVal seq As Integer) As String
        ' The number is padded to two digits, so 5 gives "[05] " and 123 gives "[123] ".
        Return "[" & seq.ToString("00") & "] "
    End Function

    Public Shared Sub Msga(ByVal txt As String)
        If MyMain.settings_main_notify.Checked Then MsgBox(txt)
    End Sub
    ' END--------------------------------------------------------------------------------------------

End Class
