' Stand-in for a Kreta terminal, for trying the example without the device. It is not the
' terminal's firmware: it listens on TCP (port from its argument, default 1001), reads STX...ETX
' frames and answers each GCR with its three-digit code plus 100 and the rest of the GCR, echoing
' an ETB block back as it came. A GCR whose code is not three digits is answered "ERROR".

Module KretaStandIn

    Sub Main(ByVal args() As String)
        Dim iPort As Integer = If(args.Length > 0, CInt(args(0)), 1001)
        Dim oListener As New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Console.WriteLine("Kreta stand-in listening on 127.0.0.1:" & iPort)
        Do
            Using oClient = oListener.AcceptTcpClient()
                Serve(oClient.GetStream())
            End Using
        Loop
    End Sub

    Private Sub Serve(ByVal oStream As NetworkStream)
        Dim sFrame As String = ""
        Dim iByte As Integer = oStream.ReadByte()
        Do While iByte >= 0
            If iByte = 2 Then
                sFrame = ""
            ElseIf iByte = 3 Then
                Dim bytAnswer = Text.Encoding.Default.GetBytes(Chr(2) & Answer(sFrame) & Chr(3))
                oStream.Write(bytAnswer, 0, bytAnswer.Length)
            Else
                sFrame &= Chr(iByte)
            End If
            iByte = oStream.ReadByte()
        Loop
    End Sub

    Private Function Answer(ByVal sFrame As String) As String
        Dim iETB = InStr(sFrame, Chr(23))
        Dim sGCR = If(iETB = 0, sFrame, Left(sFrame, iETB - 1))
        Dim sETB = If(iETB = 0, "", Mid(sFrame, iETB))
        Dim sCode = Left(sGCR, 3)
        If sCode.Length <> 3 OrElse Not sCode.All(AddressOf Char.IsDigit) Then Return "ERROR"
        Console.WriteLine("GCR " & sGCR)
        Return CStr(CInt(sCode) + 100) & Mid(sGCR, 4) & sETB
    End Function

End Module
