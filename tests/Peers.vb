
''' <summary>
''' The device end of the network tests, on 127.0.0.1 only: a TCP listener and its accepted
''' client, or a UDP socket. Text maps to bytes through Encoding.Default, as in the library.
''' </summary>
Module Peers

    Public ReadOnly STX As String = Chr(2)
    Public ReadOnly ETX As String = Chr(3)

    Function Listen() As Sockets.TcpListener
        Dim oListener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Return oListener
    End Function

    Function PortOf(ByVal oListener As Sockets.TcpListener) As Integer
        Return CType(oListener.LocalEndpoint, IPEndPoint).Port
    End Function

    Function PortOf(ByVal oUdp As Sockets.UdpClient) As Integer
        Return CType(oUdp.Client.LocalEndPoint, IPEndPoint).Port
    End Function

    Function Accept(ByVal oListener As Sockets.TcpListener) As Sockets.TcpClient
        Assert.True(WaitUntil(Function() oListener.Pending()))
        Dim oClient = oListener.AcceptTcpClient()
        oClient.ReceiveTimeout = 5000
        Return oClient
    End Function

    ''' <summary>Reads up to and including the next ETX.</summary>
    Function ReadFrame(ByVal oClient As Sockets.TcpClient) As String
        Return ReadFrame(oClient.GetStream())
    End Function

    Function ReadFrame(ByVal oStream As IO.Stream) As String
        Dim sFrame As String = ""
        Dim iByte As Integer
        Do
            iByte = oStream.ReadByte()
            If iByte < 0 Then Exit Do
            sFrame &= Text.Encoding.Default.GetString({CByte(iByte)})
        Loop Until iByte = 3
        Return sFrame
    End Function

    ''' <summary>A KSP frame as it travels over TCP: STX, frame, its CRC, ETX.</summary>
    Function Framed(ByVal sFrame As String) As String
        Return STX & sFrame & KLib.ETB_CalcCRC(sFrame) & ETX
    End Function

    Sub Send(ByVal oClient As Sockets.TcpClient, ByVal sData As String)
        Dim bytData = Text.Encoding.Default.GetBytes(sData)
        oClient.GetStream().Write(bytData, 0, bytData.Length)
    End Sub

    Function NewUdp() As Sockets.UdpClient
        Dim oUdp As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        oUdp.Client.ReceiveTimeout = 5000
        Return oUdp
    End Function

    ''' <summary>A UDP port that was free a moment ago.</summary>
    Function FreeUdpPort() As Integer
        Using oUdp = NewUdp()
            Return PortOf(oUdp)
        End Using
    End Function

    ''' <summary>A TCP port that was free a moment ago.</summary>
    Function FreeTcpPort() As Integer
        Dim oListener = Listen()
        Dim iPort = PortOf(oListener)
        oListener.Stop()
        Return iPort
    End Function

    Function Receive(ByVal oUdp As Sockets.UdpClient, Optional ByRef oFrom As IPEndPoint = Nothing) As String
        Return Text.Encoding.Default.GetString(oUdp.Receive(oFrom))
    End Function

    Sub SendTo(ByVal oUdp As Sockets.UdpClient, ByVal sData As String, ByVal oTo As IPEndPoint)
        Dim bytData = Text.Encoding.Default.GetBytes(sData)
        oUdp.Send(bytData, bytData.Length, oTo)
    End Sub

End Module
