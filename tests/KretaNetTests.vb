Public Class KretaNetTests
    Implements IDisposable

    Private ReadOnly m_oKreta As New KretaNet
    Private ReadOnly m_oEvents As New ConcurrentQueue(Of String)

    Public Sub New()
        AddHandler m_oKreta.AnsSendGCR, Sub(sGCR, sETB, iLabel) m_oEvents.Enqueue("Ans " & sGCR & "|" & KLib.Bin2Hex(sETB) & "|" & iLabel)
        AddHandler m_oKreta.AnsError, Sub(iLabel) m_oEvents.Enqueue("Error " & iLabel)
        AddHandler m_oKreta.AnsTimeOut, Sub(iLabel) m_oEvents.Enqueue("TimeOut " & iLabel)
        AddHandler m_oKreta.NodeTimeOut, Sub(iLabel) m_oEvents.Enqueue("NodeTimeOut " & iLabel)
        AddHandler m_oKreta.TCPClose, Sub() m_oEvents.Enqueue("TCPClose")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oKreta.ClosePort()
    End Sub

    <Fact>
    Public Sub ExchangesGCRsOverTCP()
        Dim oListener = Listen()
        Try
            Assert.Equal(0, m_oKreta.OpenPortTCP("127.0.0.1", PortOf(oListener)))
            Using oPeer = Accept(oListener)
                Assert.Equal(0, m_oKreta.SetUpKreta())
                Dim iLabel1 As Byte = 0, iLabel2 As Byte = 0, iLabel3 As Byte = 0, iLabel4 As Byte = 0
                Assert.Equal(0, m_oKreta.SendGCR("550ABC", "", iLabel1))
                Assert.Equal(0, m_oKreta.SendGCR("551", Chr(1) & Chr(&HD0) & Chr(&HFF), iLabel2))
                Assert.Equal(STX & "550ABC" & ETX, ReadFrame(oPeer))
                Threading.Thread.Sleep(200)
                Assert.False(oPeer.GetStream().DataAvailable, "the second frame must wait for the first answer")
                Send(oPeer, STX & "650ABC" & ETX)
                Assert.Equal("Ans 650ABC||" & iLabel1, NextEvent(m_oEvents))
                ' ETB: its byte count in 4 hex digits, the bytes in hex, then the CRC of both.
                Assert.Equal(STX & "551" & Chr(23) & "000301D0FF" & "24" & ETX, ReadFrame(oPeer))
                Send(oPeer, STX & "651" & Chr(23) & "000301D0FF24" & ETX)
                Assert.Equal("Ans 651|01D0FF|" & iLabel2, NextEvent(m_oEvents))

                m_oKreta.SendGCR("552", "", iLabel3)
                ReadFrame(oPeer)
                Send(oPeer, STX & "ERROR" & ETX)
                Assert.Equal("Error " & iLabel3, NextEvent(m_oEvents))

                m_oKreta.SendGCR("553", "", iLabel4)
                Assert.Equal("NodeTimeOut " & iLabel4, NextEvent(m_oEvents))
            End Using
            Assert.Equal("TCPClose", NextEvent(m_oEvents))
            ' The port is free again after the terminal closed its side.
            Assert.Equal(0, m_oKreta.OpenPortTCP("127.0.0.1", PortOf(oListener)))
            Using oPeer = Accept(oListener)
                Assert.Equal(0, m_oKreta.ClosePort())
            End Using
        Finally
            oListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ExchangesGCRsOverUDP()
        Using oPeer = NewUdp()
            Assert.Equal(0, m_oKreta.OpenPortUDP("127.0.0.1", PortOf(oPeer), FreeUdpPort()))
            Assert.Equal(0, m_oKreta.SetUpKreta())
            Dim iLabel As Byte = 0
            Assert.Equal(0, m_oKreta.SendGCR("550", Chr(1) & Chr(&HD0), iLabel))
            Dim oFrom As IPEndPoint = Nothing
            Dim sFrame = Receive(oPeer, oFrom)
            ' ETB: "&b", its byte count as 2 raw bytes, then the raw bytes.
            Assert.Equal(STX & "550" & Chr(23) & "&b" & Chr(0) & Chr(2) & Chr(1) & Chr(&HD0) & ETX, sFrame)
            SendTo(oPeer, STX & "650" & Mid(sFrame, 5), oFrom)
            Assert.Equal("Ans 650|01D0|" & iLabel, NextEvent(m_oEvents))
            m_oKreta.SendGCR("551", "", iLabel)
            Assert.Equal(STX & "551" & ETX, Receive(oPeer))
            SendTo(oPeer, STX & "TIMEOUT" & ETX, oFrom)
            Assert.Equal("TimeOut " & iLabel, NextEvent(m_oEvents))
        End Using
    End Sub

    <Fact>
    Public Sub RefusesCallsOutOfOrder()
        Assert.Equal(1, m_oKreta.SendGCR("550"))
        Assert.Equal(6, m_oKreta.SetConfigOCX("PAR_UNKNOWN", 1))
        Using oPeer = NewUdp()
            Assert.Equal(0, m_oKreta.OpenPortUDP("127.0.0.1", PortOf(oPeer), FreeUdpPort()))
            Assert.Equal(2, m_oKreta.SendGCR("550"))
            Assert.Equal(251, m_oKreta.OpenPortUDP("127.0.0.1", PortOf(oPeer), FreeUdpPort()))
            Assert.Equal(251, m_oKreta.OpenPortTCP("127.0.0.1", PortOf(oPeer)))
        End Using
    End Sub

End Class
