Public Class KretaKSPTests
    Implements IDisposable

    Private ReadOnly m_oKreta As New KretaKSP
    Private ReadOnly m_oEvents As New ConcurrentQueue(Of String)

    Public Sub New()
        AddHandler m_oKreta.AnsSendGCR, Sub(a, n, s, e, l) m_oEvents.Enqueue("Ans " & a & "." & n & " " & s & "|" & KLib.Bin2Hex(e) & "|" & l)
        AddHandler m_oKreta.OnSendGCR, Sub(a, n, s, e) m_oEvents.Enqueue("On " & a & "." & n & " " & s & "|" & KLib.Bin2Hex(e))
        AddHandler m_oKreta.AnsError, Sub(a, n, l) m_oEvents.Enqueue("Error " & a & "." & n & " " & l)
        AddHandler m_oKreta.AnsTimeOut, Sub(a, n, l) m_oEvents.Enqueue("TimeOut " & a & "." & n & " " & l)
        AddHandler m_oKreta.NodeTimeOut, Sub(a, n, l) m_oEvents.Enqueue("NodeTimeOut " & a & "." & n & " " & l)
        AddHandler m_oKreta.NodeConnected, Sub(a, n, c1, c2) m_oEvents.Enqueue("NodeConnected " & a & "." & n & " " & c1 & " " & c2)
        AddHandler m_oKreta.NodeDisconnected, Sub(a, n) m_oEvents.Enqueue("NodeDisconnected " & a & "." & n)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oKreta.ClosePort()
        m_oKreta.CloseServerTCP()
    End Sub

    <Fact>
    Public Sub SendsGCRsToNodesOverUDP()
        ' KretaKSP always sends to port 6000 of the node's address.
        Using oNode As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 6000))
            oNode.Client.ReceiveTimeout = 5000
            Assert.Equal(0, m_oKreta.OpenPortUDP("127.0.0.1", FreeUdpPort()))
            Assert.Equal(0, m_oKreta.SetUpKreta(1, 2, "127.0.0.1"))
            Dim iLabel As Byte = 0
            Assert.Equal(0, m_oKreta.SendGCR(1, 2, "550ABC", "", iLabel))
            Dim oKSP As IPEndPoint = Nothing
            Dim sFrame = KLib.Bin2Hex(Receive(oNode, oKSP))
            Assert.Matches("^0102F807[0-7][0-9A-F]" & KLib.Bin2Hex("550ABC") & "$", sFrame)
            Dim sLabel = Mid(sFrame, 9, 2)
            SendTo(oNode, KLib.Hex2Bin("0102F003" & sLabel & "0300"), oKSP)
            SendTo(oNode, KLib.Hex2Bin("0102F807" & sLabel & KLib.Bin2Hex("650ABC")), oKSP)
            Assert.Equal("Ans 1.2 650ABC||" & iLabel, NextEvent(m_oEvents))
            Assert.Equal("0102F003" & sLabel & "0300", KLib.Bin2Hex(Receive(oNode)))

            SendTo(oNode, KLib.Hex2Bin("0102F8047E" & KLib.Bin2Hex("700")), oKSP)
            Assert.Equal("On 1.2 700|", NextEvent(m_oEvents))

            Assert.Equal(0, m_oKreta.SendGCR(1, 2, "551", "", iLabel))
            Assert.Equal("NodeTimeOut 1.2 " & iLabel, NextEvent(m_oEvents))
        End Using
    End Sub

    <Fact>
    Public Sub ServesKretaNodesThatConnectOverTCP()
        Dim iPort = FreeTcpPort()
        Assert.Equal(0, m_oKreta.OpenServerTCP(iPort))
        Using oNode As New Sockets.TcpClient("127.0.0.1", iPort)
            oNode.ReceiveTimeout = 5000
            Send(oNode, Framed("0102" & "8202" & "6B05"))
            Assert.Equal("NodeConnected 1.2 107 5", NextEvent(m_oEvents))
            Assert.Equal(2, m_oKreta.SendGCR(1, 3, "550"))
            Dim iLabel As Byte = 0
            Assert.Equal(0, m_oKreta.SendGCR(1, 2, "550ABC", "", iLabel))
            Dim sFrame = ReadFrame(oNode)
            Dim sLabel = Mid(sFrame, 10, 2)
            Assert.Equal(Framed("0102F807" & sLabel & KLib.Bin2Hex("550ABC")), sFrame)
            Send(oNode, Framed("0102F807" & sLabel & KLib.Bin2Hex("650ABC")))
            Assert.Equal("Ans 1.2 650ABC||" & iLabel, NextEvent(m_oEvents))
        End Using
        Assert.Equal("NodeDisconnected 1.2", NextEvent(m_oEvents))
    End Sub

End Class
