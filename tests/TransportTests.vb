Public Class TransportTests

    <Fact>
    Public Sub TCPClientSendsAndReceives()
        Dim oListener = Listen()
        Dim oClient As New TCPClient
        Dim oGot As New ConcurrentQueue(Of String)
        AddHandler oClient.DataReceived, Sub(s) oGot.Enqueue(s)
        Try
            Assert.Equal(1, oClient.SendData("x"))
            Assert.Equal(252, oClient.Connect("", 1, 0))
            Assert.Equal(0, oClient.Connect("127.0.0.1", PortOf(oListener), 0))
            Using oPeer = Accept(oListener)
                Assert.Equal(0, oClient.SendData("hello" & Chr(&HE9) & ETX))
                Assert.Equal("hello" & Chr(&HE9) & ETX, ReadFrame(oPeer))
                Send(oPeer, "world")
                Assert.True(WaitUntil(Function() String.Concat(oGot) = "world"))
                Assert.Equal(0, oClient.Disconnect())
            End Using
            ' A connection reset by the peer raises TCPError, then TCPClose.
            Dim oReset As New TCPClient
            AddHandler oReset.TCPError, Sub(n, s) oGot.Enqueue("TCPError " & n)
            AddHandler oReset.TCPClose, Sub() oGot.Enqueue("TCPClose")
            Assert.Equal(0, oReset.Connect("127.0.0.1", PortOf(oListener), 0))
            Dim oPeerSocket = Accept(oListener).Client
            oPeerSocket.LingerState = New Sockets.LingerOption(True, 0)
            oPeerSocket.Close()
            Assert.True(WaitUntil(Function() oGot.Contains("TCPClose")))
            Assert.Equal({"world", "TCPError 1", "TCPClose"}, oGot.ToArray())
        Finally
            oListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub UDPClientSendsAndReceivesPerDatagram()
        Dim oClient As New UDPClient
        Dim oGot As New ConcurrentQueue(Of String)
        AddHandler oClient.DataReceived, Sub(s) oGot.Enqueue(s)
        AddHandler oClient.UDPClose, Sub() oGot.Enqueue("UDPClose")
        Using oPeer = NewUdp(), oOther = NewUdp()
            Assert.Equal(1, oClient.SendData("x"))
            Assert.Equal(252, oClient.Connect("", 1, 0))
            Assert.Equal(0, oClient.Connect("127.0.0.1", PortOf(oPeer), 0))
            Assert.Equal(251, oClient.Connect("127.0.0.1", PortOf(oPeer), 0))
            Dim oFrom As IPEndPoint = Nothing
            Assert.Equal(0, oClient.SendData("one"))
            Assert.Equal("one", Receive(oPeer, oFrom))
            Assert.Equal(0, oClient.SendData("two", "127.0.0.1", PortOf(oOther)))
            Assert.Equal("two", Receive(oOther))
            SendTo(oPeer, "a", oFrom)
            SendTo(oPeer, "b" & Chr(&HE9), oFrom)
            Assert.True(WaitUntil(Function() oGot.Count = 2))
            Assert.Equal({"a", "b" & Chr(&HE9)}, oGot.ToArray())
            Assert.Equal(0, oClient.Disconnect())
            Assert.False(oClient.IsOpen())
            Assert.True(WaitUntil(Function() oGot.Contains("UDPClose")))
        End Using
    End Sub

End Class
