Imports Microsoft.WindowsCE.Forms
Imports System.Text.ASCIIEncoding
Imports System.Net.Sockets
Imports System.Text

Class MyWhois

    ''' <summary>
    ''' Returns the server's reply as ASCII text, up to a failed read. It returns "" when the connection or the
    ''' first read fails.
    ''' </summary>
    Public Shared Function WhoIsQuery(ByVal domain As String, ByVal server As String) As String
        Dim netStream As NetworkStream
        Dim results As String = ""

        ' Create the TcpClient.
        Dim client As New TcpClient()

        ' Optionally runs the silent connection probe first.
        If MyMain.settings_whois_connect.Checked Then MyTools.Connection("Silent")

        ' Connect to the whois server on port 43.
        Try
            ' Port 43 is the whois port. The query is the domain name followed by CRLF.
            client.Connect(server, 43)
        Catch ex As Exception
            MyTools.Msga("Server not found")
            Return results
        End Try

        'Instantiate the NetworkStream.
        netStream = client.GetStream()

        ' Check if the stream can be read and written to.
        If netStream.CanWrite And netStream.CanRead Then

            'Define the byte array to hold the dom request.
            Dim read As Integer = 0
            Dim cmd() As Byte = System.Text.Encoding.ASCII.GetBytes(domain & vbCrLf)

            ' Send a domain request to whois server
            netStream.Write(cmd, 0, cmd.Length)

            'Define the byte array large enough to hold the bufferSize.
            Dim readResponse(client.ReceiveBufferSize) As [Byte]

            ' Read the NetworkStream into the ReadResponse byte array.
            Try
                read = netStream.Read(readResponse, 0, client.ReceiveBufferSize)
            Catch ex As Exception
                MyTools.Msga("Server not found")
                client.Close()
                Return results
            End Try

            ' Incoming message may be larger than the bufferSize.
            Do While read <> 0

                'Append the message to the results string.
                results &= Encoding.ASCII.GetString(readResponse, 0, read)

                'Read is called again to check if read = 0 before exiting. A failed read ends the reply.
                Try
                    read = netStream.Read(readResponse, 0, client.ReceiveBufferSize)
                Catch ex As Exception
                    read = 0
                End Try

            Loop
        Else
            If Not netStream.CanWrite Then
                results = "Cannot write data to stream."
            Else
                If Not netStream.CanRead Then
                    results = "Cannot read data from stream."
                End If
            End If
        End If

        ' Close everything.
        client.Close()

        Return results

    End Function

End Class
