' Shared helpers for the main form: a web reachability probe that toggles the Connect menu,
' forward and reverse name lookup, conversion between packed integers and IPAddress, sequence
' labels, and status messages gated by the notify setting. The sender strings "Single", "Follow",
' "Trace" and "Multi" choose which text boxes and settings are read and written.
Option Strict On


Imports System.Net
Imports System.Net.Sockets


Public Class myTools


#Region "-=[ Connect ]=-"

    ''' <summary>
    ''' Acts only while the menu reads Connect, and one HTTP request to a fixed URL decides the
    ''' state. "Normal" mode reports only failure, any other mode only success.
    ''' </summary>
    Public Shared Sub Connection(ByVal mode As String)
        If myMain.menuConnect.Text = "Connect" Then
            Dim oURI As New Uri("http://www.google.com/")
            Dim tmpRequest As WebRequest = WebRequest.Create(oURI)

            Try
                Dim myWebResponse As WebResponse = tmpRequest.GetResponse
                myWebResponse.Close()
                tmpRequest = Nothing

                If mode <> "Normal" Then Msga("Connection established")

                myMain.menuConnect.Text = "Disconnect"
                myMain.menuConnect.Enabled = False

            Catch ex As Exception
                tmpRequest = Nothing

                If mode = "Normal" Then Msga("Unable to connect")

                myMain.menuConnect.Text = "Connect"
                myMain.menuConnect.Enabled = True

            End Try
        End If
    End Sub

#End Region


#Region "-=[ GetHostIP Function ]=-"

    Public Shared Function GetHostIP(ByVal sender As String) As IPAddress
        Dim hostName As String
        Dim destinationIP As IPAddress

        If sender = "Single" Then
            hostName = myMain.DestinationHost.Text
        ElseIf sender = "Follow" Then
            hostName = myMain.FollowIP.Text
        ElseIf sender = "Trace" Then
            hostName = myMain.TraceHost.Text
        Else
            hostName = Nothing
        End If

        ' localhost and loopback map to myMain.MyIP; otherwise a literal address is parsed first,
        ' DNS is tried only if that fails, and its first address is taken.
        If hostName.ToLower = "localhost" Or hostName.ToLower = "loopback" Or hostName = Nothing Then
            destinationIP = myMain.MyIP
        Else
            Try
                destinationIP = IPAddress.Parse(hostName)
            Catch ex As Exception
                Try
                    destinationIP = Dns.GetHostEntry(hostName).AddressList(0)
                Catch iaex As Exception
                    ' A failed lookup returns before any text box is changed.
                    Return Nothing
                End Try
            End Try
        End If

        ' Single fills the host box and octet boxes, Follow writes only while followTimer is off,
        ' and Trace only when its box is empty.
        If Not Equals(destinationIP, Nothing) Then
            If sender = "Single" Then
                myMain.DestinationHost.Text = destinationIP.ToString
                myMain.ip1.Text = destinationIP.GetAddressBytes(0).ToString
                myMain.ip2.Text = destinationIP.GetAddressBytes(1).ToString
                myMain.ip3.Text = destinationIP.GetAddressBytes(2).ToString
                myMain.ip4.Text = destinationIP.GetAddressBytes(3).ToString
                myMain.ip5.Text = destinationIP.GetAddressBytes(3).ToString
            ElseIf sender = "Follow" And Not myMain.followTimer.Enabled Then
                myMain.FollowIP.Text = destinationIP.ToString
            ElseIf sender = "Trace" And myMain.TraceHost.Text = Nothing Then
                myMain.TraceHost.Text = destinationIP.ToString
            End If
        End If
        Return destinationIP
    End Function

#End Region


#Region "-=[ GetHostName Function ]=-"

    Public Shared Function GetHostName(ByVal sender As String, ByVal IP As IPAddress) As String
        ' And binds tighter than Or, so the lookup runs for Trace with trace DNS checked or Multi
        ' with scan DNS checked; all else returns Nothing.
        If sender = "Trace" And myMain.settings_trace_dns.Checked Or sender = "Multi" And myMain.settings_scan_dns.Checked Then
            Try
                Return Dns.GetHostEntry(IP).HostName
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

#End Region


#Region "-=[ ToIPAddress Function ]=-"

    ''' <summary>
    ''' The integer's machine-order bytes become the address bytes, reversing the packing in
    ''' myPing.SendIcmp.
    ''' </summary>
    Public Shared Function ToIPAddress(ByVal IP As Integer) As IPAddress
        Dim dstAddress As IPAddress = New IPAddress(BitConverter.GetBytes(IP))
        Return dstAddress
    End Function

#End Region


#Region "-=[ Add sequence to string with leading Zeros ]=-"

    Public Shared Function Sequence(ByVal seq As Integer) As String
        ' 5 gives "[05] ", and 123 gives "[123] ".
        Return "[" & seq.ToString("00") & "] "
    End Function

#End Region


#Region "-=[ Send Notification ]=-"

    ''' <summary>
    ''' With notifications off the text is dropped.
    ''' </summary>
    Public Shared Sub Msga(ByVal txt As String)
        If myMain.settings_main_notify.Checked Then
            myMain.Msg.Text = txt
            myMain.Msg.Visible = True
        End If
    End Sub

#End Region

End Class
