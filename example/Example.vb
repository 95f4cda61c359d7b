''' <summary>
''' Sends GCRs to one Kreta terminal over TCP and prints its answers.
''' Usage: Example [ip:port] GCR... (default 127.0.0.1:1001)
''' </summary>
Module Example

    Private WithEvents m_oKreta As New KretaNet
    Private m_iPending As Integer

    Sub Main(ByVal args() As String)
        Dim sAddress As String = "127.0.0.1", iPort As Integer = 1001
        Dim oGCRs As New List(Of String)(args)
        If oGCRs.Count > 0 AndAlso oGCRs(0).Contains(":") Then
            sAddress = oGCRs(0).Split(":"c)(0)
            iPort = CInt(oGCRs(0).Split(":"c)(1))
            oGCRs.RemoveAt(0)
        End If

        Dim iRet = m_oKreta.OpenPortTCP(sAddress, iPort)
        If iRet <> 0 Then
            Console.WriteLine("OpenPortTCP " & sAddress & ":" & iPort & " failed: " & iRet)
            Environment.Exit(1)
        End If
        m_oKreta.SetUpKreta()
        For Each sGCR In oGCRs
            Dim iLabel As Byte = 0
            Threading.Interlocked.Increment(m_iPending)
            Console.WriteLine("SendGCR " & sGCR & " -> " & m_oKreta.SendGCR(sGCR, "", iLabel) & ", label " & iLabel)
        Next

        Dim oWatch = Stopwatch.StartNew()
        Do While m_iPending > 0 And oWatch.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(50)
        Loop
        Console.WriteLine("ClosePort -> " & m_oKreta.ClosePort())
    End Sub

    Private Sub Answered(ByVal sText As String)
        Console.WriteLine(sText)
        Threading.Interlocked.Decrement(m_iPending)
    End Sub

    Private Sub OnAnsSendGCR(ByVal sGCR As String, ByVal sETB As String, ByVal iLabel As Byte) Handles m_oKreta.AnsSendGCR
        Answered("AnsSendGCR " & sGCR & ", label " & iLabel)
    End Sub

    Private Sub OnAnsError(ByVal iLabel As Byte) Handles m_oKreta.AnsError
        Answered("AnsError, label " & iLabel)
    End Sub

    Private Sub OnAnsTimeOut(ByVal iLabel As Byte) Handles m_oKreta.AnsTimeOut
        Answered("AnsTimeOut, label " & iLabel)
    End Sub

    Private Sub OnNodeTimeOut(ByVal iLabel As Byte) Handles m_oKreta.NodeTimeOut
        Answered("NodeTimeOut, label " & iLabel)
    End Sub

    Private Sub OnTCPClose() Handles m_oKreta.TCPClose
        Console.WriteLine("TCPClose")
        m_iPending = 0
    End Sub

End Module
