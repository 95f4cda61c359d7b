''' <summary>
''' The serial jobs, on the net10.0 build: socat links a pseudo-terminal pair as COM7 (the port the
''' library opens) and DEV7 (the device end, played here) in the working directory. Payloads stay
''' within ASCII, as Chr and Asc on .NET 10 have no code page 1252.
''' </summary>
Public Class SerialTests
    Implements IDisposable

    Private ReadOnly m_oSocat As Process
    Private ReadOnly m_oDevice As IO.Ports.SerialPort

    Public Sub New()
        IO.File.Delete("COM7")
        IO.File.Delete("DEV7")
        m_oSocat = Process.Start("socat", "pty,link=COM7,raw,echo=0 pty,link=DEV7,raw,echo=0")
        Assert.True(WaitUntil(Function() IO.File.Exists("COM7") And IO.File.Exists("DEV7")))
        m_oDevice = New IO.Ports.SerialPort("DEV7") With {.ReadTimeout = 5000}
        m_oDevice.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oDevice.Close()
        m_oSocat.Kill()
        m_oSocat.WaitForExit()
        IO.File.Delete("COM7")
        IO.File.Delete("DEV7")
    End Sub

    <Fact>
    Public Sub KretaNetExchangesGCRsOverTheSerialPort()
        Dim oKreta As New KretaNet
        Dim oEvents As New ConcurrentQueue(Of String)
        AddHandler oKreta.AnsSendGCR, Sub(s, e, l) oEvents.Enqueue(s & "|" & e & "|" & l)
        Assert.Equal(252, oKreta.OpenPortCom(0))
        Assert.Equal(0, oKreta.OpenPortCom(7))
        Try
            Assert.Equal(0, oKreta.SetUpKreta())
            Dim iLabel1 As Byte = 0, iLabel2 As Byte = 0
            Assert.Equal(0, oKreta.SendGCR("550ABC", "", iLabel1))
            Assert.Equal(STX & "550ABC" & ETX, ReadFrame(m_oDevice.BaseStream))
            m_oDevice.Write(STX & "650ABC" & ETX)
            Assert.True(WaitUntil(Function() oEvents.Contains("650ABC||" & iLabel1)))
            ' ETB: its byte count in 4 hex digits, the bytes in hex, then the CRC of both.
            Assert.Equal(0, oKreta.SendGCR("551", "AB", iLabel2))
            Assert.Equal(STX & "551" & Chr(23) & "00024142" & "8D" & ETX, ReadFrame(m_oDevice.BaseStream))
            m_oDevice.Write(STX & "651" & Chr(23) & "00024142" & "8D" & ETX)
            Assert.True(WaitUntil(Function() oEvents.Contains("651|AB|" & iLabel2)))
        Finally
            Assert.Equal(0, oKreta.ClosePort())
        End Try
    End Sub

    <Fact>
    Public Sub KSPSendsAndTakesFramesOverTheSerialPort()
        Dim oKSP As New KSP
        Dim oEvents As New ConcurrentQueue(Of String)
        AddHandler oKSP.OnEvent, Sub(a, n, s, e) oEvents.Enqueue(a & "." & n & " " & s)
        ' No resend while the device is busy answering.
        oKSP.SetConfigOCX("KSPUDP_RETRY_TOUT", 100)
        Assert.Equal(0, oKSP.OpenPortCom(7))
        Try
            Assert.Equal(0, oKSP.SendTrama(1, 2, "abc", "AB"))
            ' The extra data follows as on the TCP server: 17, its length and bytes in hex, their CRC.
            Dim sFrame = ReadFrame(m_oDevice.BaseStream)
            Assert.Equal(Framed("0102F804" & Mid(sFrame, 10, 2) & "616263").TrimEnd(ETX(0)) & Chr(23) & Framed("00024142").Substring(1), sFrame)
            m_oDevice.Write(Framed("0102F80305" & "6162"))
            Assert.True(WaitUntil(Function() oEvents.Contains("1.2 ab")))
            Assert.Equal(Framed("0102F003050300"), ReadFrame(m_oDevice.BaseStream))
        Finally
            oKSP.ClosePort()
        End Try
    End Sub

    <Fact>
    Public Sub SerialComOpensSendsAndReceives()
        Dim oCom As New SerialCom
        Dim oGot As New ConcurrentQueue(Of String)
        AddHandler oCom.DataReceived, Sub(s) oGot.Enqueue(s)
        Assert.Equal(252, oCom.Connect("7,9600,e,7"))
        Assert.Equal(253, oCom.Connect("9,9600,n,8,1"))
        Assert.Equal(0, oCom.Connect("7,9600,e,7,2"))
        Try
            Assert.Equal(251, oCom.Connect("7,9600,e,7,2"))
            Dim sText = String.Concat(Enumerable.Repeat("0123456789", 60))
            Assert.Equal(0, oCom.SendData(sText))
            Dim sRead As String = ""
            Do While sRead.Length < 600
                sRead &= Chr(m_oDevice.ReadByte())
            Loop
            Assert.Equal(sText, sRead)
            m_oDevice.Write("hello")
            Assert.True(WaitUntil(Function() String.Concat(oGot) = "hello"))
        Finally
            Assert.Equal(0, oCom.Disconnect())
        End Try
    End Sub

End Class
