''' <summary>
''' Runs each test's steps on one thread of its own, where the default instance MyMain lives, on a
''' new window each time; closes the message boxes that the steps open and keeps their texts.
''' </summary>
Module Ui

    Public ReadOnly Messages As New List(Of String)
    Public Const WebPort As Integer = 18080
    Private ReadOnly work As New Concurrent.BlockingCollection(Of Action)
    Private worker As Threading.Thread

    Sub Run(ByVal steps As Action)
        Dim failure As Exception = Nothing
        If worker Is Nothing Then
            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & WebPort)
            worker = New Threading.Thread(Sub()
                                              For Each item As Action In work.GetConsumingEnumerable()
                                                  item()
                                              Next
                                          End Sub)
            worker.IsBackground = True
            worker.SetApartmentState(Threading.ApartmentState.STA)
            worker.Start()
        End If
        Using done As New Threading.ManualResetEventSlim()
            work.Add(Sub()
                         Dim closer As New Timer With {.Interval = 100}
                         AddHandler closer.Tick, AddressOf CloseMessageBoxes
                         Try
                             Messages.Clear()
                             closer.Start()
                             MyMain.Show()
                             steps()
                         Catch ex As Exception
                             failure = ex
                         Finally
                             closer.Dispose()
                             MyMain.Dispose()
                             done.Set()
                         End Try
                     End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
            box.Close()
        Next
    End Sub

    ''' <summary>Selects the tab and presses the button on it, as a user would.</summary>
    Sub Press(ByVal tab As TabPage, ByVal button As Button)
        MyMain.tabs.SelectedTab = tab
        button.PerformClick()
    End Sub

    ''' <summary>Handles the window's messages (timer ticks among them) for a while.</summary>
    Sub Pump(ByVal milliseconds As Integer)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        Do While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Answers one TCP connection on loopback with answer; the task gives what was received.</summary>
    Function Listen(ByVal port As Integer, ByVal answer As String) As Task(Of String)
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Return Task.Run(Function()
                            Using client As Sockets.TcpClient = listener.AcceptTcpClient(), stream As IO.Stream = client.GetStream()
                                Dim buffer(4095) As Byte
                                Dim request As String = Text.Encoding.ASCII.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length))
                                Dim reply As Byte() = Text.Encoding.ASCII.GetBytes(answer)
                                stream.Write(reply, 0, reply.Length)
                                listener.Stop()
                                Return request
                            End Using
                        End Function)
    End Function

End Module
