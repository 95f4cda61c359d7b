Public Class SLKTests
    Implements IDisposable

    Private Const MAC As String = "0011D0FE2280"
    Private ReadOnly m_oSLK As New SLK
    ' SLK always sends to port 2000 of the address given to OpenPort.
    Private ReadOnly m_oModule As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 2000))
    Private ReadOnly m_oEvents As New ConcurrentQueue(Of String)
    Private m_oSLKEnd As IPEndPoint

    Public Sub New()
        AddHandler m_oSLK.AnsSearch, Sub(sMod, sVer, sCan, sDes, sFab, sIP, sMAC, iLoc, iRem) m_oEvents.Enqueue(
            String.Join("|", "Search " & sMod, sVer, sCan, sDes, sFab, sIP, sMAC, iLoc, iRem))
        AddHandler m_oSLK.AnsConfigure, Sub(s) m_oEvents.Enqueue("Configure " & s)
        AddHandler m_oSLK.AnsWriteDescription, Sub() m_oEvents.Enqueue("WriteDescription")
        AddHandler m_oSLK.AnsSendTrama, Sub(s) m_oEvents.Enqueue("SendTrama " & s.TrimEnd(Chr(0)) & " " & Len(s))
        AddHandler m_oSLK.NodeTimeOut, Sub() m_oEvents.Enqueue("NodeTimeOut")
        m_oModule.Client.ReceiveTimeout = 5000
        Assert.Equal(0, m_oSLK.OpenPort("127.0.0.1", FreeUdpPort()))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oSLK.ClosePort()
        m_oModule.Close()
    End Sub

    Private Shared Function Z(ByVal n As Integer) As String
        Return New String(Chr(0), n)
    End Function

    Private Function Request() As String
        Return Receive(m_oModule, m_oSLKEnd)
    End Function

    Private Sub Reply(ByVal sFrame As String)
        SendTo(m_oModule, sFrame & Z(100 - Len(sFrame)), m_oSLKEnd)
    End Sub

    <Fact>
    Public Sub SearchDecodesEveryField()
        Assert.Equal(0, m_oSLK.Search(True))
        Assert.Equal(Chr(1) & Z(65) & Chr(1) & Z(33), Request())
        Reply(Chr(2) & "MODEL-X" & Z(11) & "2.01" & "017" & "Hall door" & Z(31) & "Maker" & Z(15) &
              Chr(192) & Chr(168) & Chr(1) & Chr(20) & KLib.Hex2Bin(MAC) & Chr(&H13) & Chr(&H88) & Chr(&HC3) & Chr(&H50))
        Assert.Equal("Search MODEL-X|2.01|017|Hall door|Maker|192.168.1.20|" & MAC & "|5000|50000", NextEvent(m_oEvents))
    End Sub

    <Fact>
    Public Sub ConfigureSendsTheMACAndBytesAndRefusesBadArguments()
        Dim sBytes = "0102030405060708090A0BFE80"
        Assert.Equal(24, m_oSLK.Configure(MAC, "9999"))
        Assert.Equal(25, m_oSLK.Configure(MAC, "5105" & "0102"))
        Assert.Equal(26, m_oSLK.Configure("0011D0FE22", "5105" & sBytes))
        Assert.Equal(0, m_oSLK.Configure(MAC, "5105" & sBytes))
        Assert.Equal(10, m_oSLK.Configure(MAC, "5105" & sBytes))
        Assert.Equal(Chr(3) & Z(65) & "5105" & KLib.Hex2Bin(sBytes) & Z(3) & Z(4) & KLib.Hex2Bin(MAC) & Z(4), Request())
        Reply(Chr(4) & Z(65) & "5105" & KLib.Hex2Bin(sBytes))
        Assert.Equal("Configure 5105" & sBytes & "000000", NextEvent(m_oEvents))
    End Sub

    <Fact>
    Public Sub WriteDescriptionCutsOrPadsTo40()
        Assert.Equal(0, m_oSLK.WriteDescription(MAC, "Door"))
        Assert.Equal(Chr(&HD) & Z(25) & "Door" & Z(36) & Z(24) & KLib.Hex2Bin(MAC) & Z(4), Request())
        Reply(Chr(&HE))
        Assert.Equal("WriteDescription", NextEvent(m_oEvents))
        Assert.Equal(0, m_oSLK.WriteDescription(MAC, New String("x"c, 50)))
        Assert.Equal(New String("x"c, 40) & Chr(0), Mid(Request(), 27, 41))
    End Sub

    <Fact>
    Public Sub SendTramaTakesAnyReplyAndRefusesASecondWhilePending()
        Assert.Equal(0, m_oSLK.SendTrama(Chr(&H20) & "raw"))
        Assert.Equal(10, m_oSLK.SendTrama(Chr(&H20) & "again"))
        Assert.Equal(Chr(&H20) & "raw", Request())
        Reply(Chr(&H21) & "answer")
        Assert.Equal("SendTrama " & Chr(&H21) & "answer 100", NextEvent(m_oEvents))
    End Sub

    <Fact>
    Public Sub AnUnansweredRequestTimesOutAndFreesItsBlock()
        Assert.Equal(0, m_oSLK.HotReset(MAC))
        Assert.Equal(Chr(5) & Z(89) & KLib.Hex2Bin(MAC) & Z(4), Request())
        Assert.Equal(0, m_oSLK.SendTrama("x"))
        Assert.Equal("NodeTimeOut", NextEvent(m_oEvents, 8000))
        Assert.True(WaitUntil(Function() m_oSLK.SendTrama("x") = 0, 8000))
    End Sub

End Class
