Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class TcpIpTests
    <Fact>
    Public Sub ListenerRaisesReceivedTextAndItsClientAnswers()
        ' Binding to port 0 lets the system pick a free port. The probe is then stopped so the
        ' listener can take it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The handler runs on the listener's thread, so the test waits on this event rather than
        ' reading the fields at once.
        Dim received As New ManualResetEvent(False)
        Dim sender As TCPIPClient = Nothing
        Dim line As String = Nothing
        Dim listener As New TCPIPListener(port, TCPIPClient.ClientType.TriggerSync)
        AddHandler listener.LineReceived, Sub(client As TCPIPClient, data As String)
                                              sender = client
                                              line = data
                                              received.Set()
                                          End Sub
        listener.StartListening()

        Using connection As New TcpClient()
            ' The listener starts on its own thread, so connecting is retried every 100 ms. Once
            ' the ten-second deadline passes, the When filter lets the SocketException fail the
            ' test.
            Dim deadline As Date = Date.Now.AddSeconds(10)
            Do Until connection.Connected
                Try
                    connection.Connect(IPAddress.Loopback, port)
                Catch ex As SocketException When Date.Now < deadline
                    Thread.Sleep(100)
                End Try
            Loop
            Dim stream As NetworkStream = connection.GetStream()
            ' Five ASCII bytes with no line ending still arrive as the line "hello".
            stream.Write(Text.Encoding.ASCII.GetBytes("hello"), 0, 5)

            Assert.True(received.WaitOne(10000))
            Assert.Equal("hello", line)
            Assert.Equal(TCPIPClient.ClientType.TriggerSync, sender.Type)

            sender.SendData("reply")
            sender.SendData(CByte(7))
            ' A six-element buffer: the five ASCII bytes of "reply" (114 101 112 108 121) and then
            ' the single byte 7.
            Dim answer(5) As Byte
            Dim count As Integer = 0
            stream.ReadTimeout = 10000
            ' Read may return fewer bytes than asked for, so it loops until all six have arrived.
            Do While count < answer.Length
                count += stream.Read(answer, count, answer.Length - count)
            Loop
            Assert.Equal(New Byte() {114, 101, 112, 108, 121, 7}, answer)

            ' When this end closes, the client closes its end too.
            connection.Client.Shutdown(SocketShutdown.Send)
            ' Read returns 0 only when the other end has closed its side.
            Assert.Equal(0, stream.Read(answer, 0, 1))
        End Using
        listener.StopListening()
    End Sub

    <Fact>
    Public Sub ListenerLogsAPortThatIsInUse()
        ' Binding on IPAddress.Any keeps the port taken, so the listener cannot bind it.
        Dim taken As New TcpListener(IPAddress.Any, 0)
        taken.Start()
        Dim before As Long = ExceptionLogLength()
        Dim listener As New TCPIPListener(CType(taken.LocalEndpoint, IPEndPoint).Port, TCPIPClient.ClientType.Unknown)

        listener.StartListening()

        ' The listener's thread ends after logging the failure, so a Join within ten seconds shows
        ' it did not hang.
        Assert.True(listener.CurrentThread.Join(10000))
        Assert.Contains("SocketException", ExceptionLogAddedSince(before))
        taken.Stop()
    End Sub
End Class
