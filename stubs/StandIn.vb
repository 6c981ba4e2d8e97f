' Stand-in for the servers that PingBox2 reaches on the Internet, on loopback only:
' - the web pages that MyTools.Connection and MyTools.GetExternalIP fetch: PingBox2 runs with
'   http_proxy pointing here, and every request is answered with 200 and the caller's address;
' - a whois server on TCP port 43 (root): answers a query line from the records in whois.txt.
' Usage: mono StandIn.exe [web port, 8080]
Module StandIn

    Private records As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(ByVal args As String())
        ' Records are separated by blank lines; each starts with "Domain Name: <domain>".
        Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "whois.txt")
        For Each record As String In IO.File.ReadAllText(file).Replace(vbCrLf, vbLf).Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
            records(record.Split(vbLf(0))(0).Split(":"c)(1).Trim()) = record.Trim(vbLf(0)).Replace(vbLf, vbCrLf) & vbCrLf
        Next
        Serve(If(args.Length > 0, CInt(args(0)), 8080), AddressOf AnswerWeb)
        Serve(43, AddressOf AnswerWhois)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub Serve(ByVal port As Integer, ByVal answer As Func(Of IPAddress, IO.StreamReader, String))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim loopThread As New Threading.Thread(
            Sub()
                Do
                    Using client As TcpClient = listener.AcceptTcpClient()
                        Try
                            Dim reader As New IO.StreamReader(client.GetStream(), Text.Encoding.ASCII)
                            Dim reply As Byte() = Text.Encoding.ASCII.GetBytes(answer(CType(client.Client.RemoteEndPoint, IPEndPoint).Address, reader))
                            client.GetStream().Write(reply, 0, reply.Length)
                        Catch ex As Exception
                            Console.Error.WriteLine(ex.Message)
                        End Try
                    End Using
                Loop
            End Sub)
        loopThread.IsBackground = True
        loopThread.Start()
    End Sub

    Private Function AnswerWeb(ByVal caller As IPAddress, ByVal request As IO.StreamReader) As String
        Dim body As String = caller.ToString()
        Do While request.ReadLine() <> ""
        Loop
        Return "HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf & body
    End Function

    Private Function AnswerWhois(ByVal caller As IPAddress, ByVal request As IO.StreamReader) As String
        Dim query As String = request.ReadLine()
        Dim record As String = Nothing
        If records.TryGetValue(If(query, "").Trim(), record) Then Return record
        Return "No match for """ & query & """." & vbCrLf
    End Function

End Module
