' Runs a single WHOIS lookup over TCP and returns the server's reply as text, optionally probing
' web connectivity first through myTools.Connection. Failures are reported through myTools.Msga
' and an empty or message string, not thrown.
Option Strict On


Imports System.Net.Sockets


Public Class myWhois

    ''' <summary>
    ''' Sends the domain plus CRLF to port 43 and reads until the server closes or a read fails. It returns "" when
    ''' the connection or the first read fails.
    ''' </summary>
    Public Shared Function WhoIsQuery(ByVal domain As String, ByVal server As String) As String
        Dim sAnswer As String = ""
        Dim client As New TcpClient
        Dim netStream As NetworkStream
        Dim dataOutBuffer As [Byte]()
        Dim dataInBuffer As [Byte]()
        Dim nBytesRead As Int32

        ' The probe runs in "Silent" mode, so a successful probe posts a message and a failed one
        ' stays quiet.
        If myMain.settings_whois_connect.Checked Then myTools.Connection("Silent")

        Try
            client.Connect(server, 43)
        Catch ex As Exception
            myTools.Msga("Server not found")
            Return sAnswer
        End Try

        netStream = client.GetStream()

        If netStream.CanWrite And netStream.CanRead Then
            dataOutBuffer = System.Text.Encoding.ASCII.GetBytes(domain & ControlChars.CrLf)
            netStream.Write(dataOutBuffer, 0, dataOutBuffer.Length)
            ' VB array bounds are inclusive, so this holds ReceiveBufferSize + 1 bytes, while each
            ' Read asks for at most ReceiveBufferSize.
            dataInBuffer = New Byte(client.ReceiveBufferSize) {}

            Try
                nBytesRead = netStream.Read(dataInBuffer, 0, client.ReceiveBufferSize)
            Catch ex As Exception
                myTools.Msga("Server not found")
                client.Close()
                Return sAnswer
            End Try

            Do While nBytesRead <> 0
                ' Each chunk is decoded as ASCII on its own, so bytes above 127 become replacement
                ' characters.
                sAnswer &= System.Text.Encoding.ASCII.GetString(dataInBuffer, 0, nBytesRead)
                ' A failed read ends the reply.
                Try
                    nBytesRead = netStream.Read(dataInBuffer, 0, client.ReceiveBufferSize)
                Catch ex As Exception
                    nBytesRead = 0
                End Try
            Loop

        ElseIf Not netStream.CanWrite Then
            ' Reached only when the stream lacks a capability, and the message is returned as the
            ' answer.
            sAnswer = "Cannot write data to stream."

        ElseIf Not netStream.CanRead Then
            sAnswer = "Cannot read data from stream."

        End If

        client.Close()

        Return sAnswer
    End Function

End Class
