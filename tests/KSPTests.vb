Public Class KSPTests
    Implements IDisposable

    Private ReadOnly m_oKSP As New KSP
    Private ReadOnly m_oEvents As New ConcurrentQueue(Of String)

    Public Sub New()
        AddHandler m_oKSP.OnEvent, Sub(a, n, s, e) m_oEvents.Enqueue("OnEvent " & a & "." & n & " " & s & "|" & KLib.Bin2Hex(e))
        AddHandler m_oKSP.AnsTrama, Sub(a, n, s, e) m_oEvents.Enqueue("AnsTrama " & a & "." & n & " " & s & "|" & KLib.Bin2Hex(e))
        AddHandler m_oKSP.OnEventHex, Sub(a, n, s, e) m_oEvents.Enqueue("OnEventHex " & a & "." & n & " " & s & "|" & e)
        AddHandler m_oKSP.AnsTramaHex, Sub(a, n, s, e) m_oEvents.Enqueue("AnsTramaHex " & a & "." & n & " " & s & "|" & e)
        AddHandler m_oKSP.OnTramaProg, Sub(a, n, s) m_oEvents.Enqueue("OnTramaProg " & a & "." & n & " " & s)
        AddHandler m_oKSP.AnsNACK, Sub(a, n, c) m_oEvents.Enqueue("AnsNACK " & a & "." & n & " " & c)
        AddHandler m_oKSP.NodeConnected, Sub(a, n, c1, c2) m_oEvents.Enqueue("NodeConnected " & a & "." & n & " " & c1 & " " & c2)
        AddHandler m_oKSP.NodeDisconnected, Sub(a, n) m_oEvents.Enqueue("NodeDisconnected " & a & "." & n)
        AddHandler m_oKSP.NodeTimeOut, Sub(a, n) m_oEvents.Enqueue("NodeTimeOut " & a & "." & n)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oKSP.ClosePort()
        m_oKSP.CloseServerTCP()
    End Sub

    Private Sub OpenUDP(ByVal oNode As Sockets.UdpClient)
        Assert.Equal(0, m_oKSP.OpenPortUDP("127.0.0.1", FreeUdpPort(), PortOf(oNode)))
    End Sub

    <Fact>
    Public Sub SendsFramesOverUDPAndTakesTheNodesAnswers()
        Using oNode = NewUdp()
            Assert.Equal(1, m_oKSP.SendTrama(1, 2, "abc"))
            Dim oKSP As IPEndPoint = Nothing
            OpenUDP(oNode)
            Assert.Equal(0, m_oKSP.SendTrama(1, 2, "abc", Chr(&HD0) & Chr(1)))
            ' App, node, F8, data bytes + 1, label, data; the extra block after 17 "&b".
            Dim sFrame = KLib.Bin2Hex(Receive(oNode, oKSP))
            Assert.Matches("^0102F804[0-7][0-9A-F]616263" & "172662" & "0002D001$", sFrame)
            Dim sLabel = Mid(sFrame, 9, 2)
            Assert.Equal(10, m_oKSP.SendTrama(1, 2, "x"))

            ' The node acknowledges, then answers under the same label.
            SendTo(oNode, KLib.Hex2Bin("0102F003" & sLabel & "0300"), oKSP)
            SendTo(oNode, KLib.Hex2Bin("0102F804" & sLabel & "78797A" & "172662" & "0001FE"), oKSP)
            Assert.Equal("AnsTrama 1.2 xyz|FE", NextEvent(m_oEvents))
            Assert.Equal("0102F003" & sLabel & "0300", KLib.Bin2Hex(Receive(oNode)))

            ' A NACK ends the frame and reports its code.
            Assert.Equal(250, m_oKSP.SendTramaHex(1, 2, "61626"))
            Assert.Equal(0, m_oKSP.SendTramaHex(1, 2, "616263"))
            sFrame = KLib.Bin2Hex(Receive(oNode))
            Assert.Matches("^0102F804[0-7][0-9A-F]616263$", sFrame)
            SendTo(oNode, KLib.Hex2Bin("0102F003" & Mid(sFrame, 9, 2) & "0205"), oKSP)
            Assert.Equal("AnsNACK 1.2 5", NextEvent(m_oEvents))
            Assert.Equal(0, m_oKSP.SendTrama(1, 2, "x"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportsFramesTheNodeSendsUnasked()
        Using oNode = NewUdp()
            Dim oKSP As IPEndPoint = Nothing
            OpenUDP(oNode)
            Assert.Equal(0, m_oKSP.SendTramaProg(1, 2, "A10100"))
            Assert.Equal("0102A10100", KLib.Bin2Hex(Receive(oNode, oKSP)))

            ' The same frame twice (same label, same data) is reported once, and acknowledged twice.
            SendTo(oNode, KLib.Hex2Bin("0102F80305" & "6162"), oKSP)
            SendTo(oNode, KLib.Hex2Bin("0102F80305" & "6162"), oKSP)
            Assert.Equal("0102F003050300", KLib.Bin2Hex(Receive(oNode)))
            Assert.Equal("0102F003050300", KLib.Bin2Hex(Receive(oNode)))
            Assert.Equal("OnEvent 1.2 ab|", NextEvent(m_oEvents))
            SendTo(oNode, KLib.Hex2Bin("0102A1020700"), oKSP)
            Assert.Equal("OnTramaProg 1.2 A1020700", NextEvent(m_oEvents))
            Assert.Empty(m_oEvents)

            m_oKSP.m_bEsHex = True
            SendTo(oNode, KLib.Hex2Bin("0102F80306" & "6162" & "172662" & "0001FE"), oKSP)
            Assert.Equal("OnEventHex 1.2 6162|FE", NextEvent(m_oEvents))
            Assert.Equal("0102F003060300", KLib.Bin2Hex(Receive(oNode)))
            Assert.Equal(0, m_oKSP.SendTrama(1, 2, "q"))
            Dim sLabel = Mid(KLib.Bin2Hex(Receive(oNode)), 9, 2)
            SendTo(oNode, KLib.Hex2Bin("0102F802" & sLabel & "71"), oKSP)
            Assert.Equal("AnsTramaHex 1.2 71|", NextEvent(m_oEvents))
        End Using
    End Sub

    <Fact>
    Public Sub ResendsAnUnansweredFrameThenRaisesNodeTimeOut()
        Using oNode = NewUdp()
            OpenUDP(oNode)
            Assert.Equal(0, m_oKSP.SendTrama(1, 2, "abc"))
            Dim sFrame = Receive(oNode)
            Assert.Equal(sFrame, Receive(oNode))
            Assert.Equal(sFrame, Receive(oNode))
            Assert.Equal("NodeTimeOut 1.2", NextEvent(m_oEvents))
        End Using
    End Sub

    <Fact>
    Public Sub ServesNodesThatConnectOverTCP()
        Dim iPort = FreeTcpPort()
        Assert.Equal(6, m_oKSP.SetConfigOCX("NO_SUCH_PARAM", 1))
        Assert.Equal(0, m_oKSP.SetConfigOCX("KSPTCP_INFO_TOUT", 3))
        Assert.Equal(0, m_oKSP.OpenServerTCP(iPort))
        Using oNode As New Sockets.TcpClient("127.0.0.1", iPort)
            oNode.ReceiveTimeout = 5000
            Send(oNode, Framed("0102" & "8202" & "6B05"))
            Assert.Equal("NodeConnected 1.2 107 5", NextEvent(m_oEvents))
            Assert.Equal("OnTramaProg 1.2 82026B05", NextEvent(m_oEvents))

            Assert.Equal(0, m_oKSP.SendTrama(1, 2, "abc", Chr(&HD0)))
            Dim sFrame = ReadFrame(oNode)
            Dim sTrama = "0102F804" & Mid(sFrame, 10, 2) & "616263"
            Assert.Equal(Framed(sTrama).TrimEnd(ETX(0)) & Chr(23) & Framed("0001D0").Substring(1), sFrame)
            Send(oNode, Framed("0102F803" & Mid(sTrama, 9, 2) & "6869"))
            Assert.Equal("AnsTrama 1.2 hi|", NextEvent(m_oEvents))
            Assert.Equal(Framed("0102F003" & Mid(sTrama, 9, 2) & "0300"), ReadFrame(oNode))

            ' A client that never identifies itself is told so after KSPTCP_INFO_TOUT.
            Using oSilent As New Sockets.TcpClient("127.0.0.1", iPort)
                oSilent.ReceiveTimeout = 5000
                Assert.Equal(Framed("0BFF0200"), ReadFrame(oSilent))
            End Using
        End Using
        Assert.Equal("NodeDisconnected 1.2", NextEvent(m_oEvents))
    End Sub

End Class
