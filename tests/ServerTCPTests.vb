Public Class ServerTCPTests

    <Fact>
    Public Sub AcceptsClientsIntoSlotsAndTalksToEach()
        Dim oServer As New ServerTCP
        Dim oEvents As New ConcurrentQueue(Of String)
        AddHandler oServer.NodeConnected, Sub(i) oEvents.Enqueue("Connected " & i)
        AddHandler oServer.NodeDataArrival, Sub(i, s) oEvents.Enqueue("Data " & i & " " & s)
        AddHandler oServer.NodeDisconnected, Sub(i) oEvents.Enqueue("Disconnected " & i)
        AddHandler oServer.Closed, Sub() oEvents.Enqueue("Closed")
        Dim Seen = Function(sEvent As String) WaitUntil(Function() oEvents.Contains(sEvent))
        Dim iPort = FreeTcpPort()
        Assert.Equal(0, oServer.Connect(iPort))
        Try
            Assert.Equal(1, oServer.Connect(iPort))
            Using oFirst As New Sockets.TcpClient("127.0.0.1", iPort)
                oFirst.ReceiveTimeout = 5000
                Assert.True(Seen("Connected 1"))
                Using oSecond As New Sockets.TcpClient("127.0.0.1", iPort)
                    Assert.True(Seen("Connected 2"))
                    Send(oSecond, "two" & Chr(&HE9))
                    Assert.True(Seen("Data 2 two" & Chr(&HE9)))
                    Assert.Equal(0, oServer.SendData(1, "to one" & ETX))
                    Assert.Equal("to one" & ETX, ReadFrame(oFirst))
                End Using
                Assert.True(Seen("Disconnected 2"))

                ' A client silent for longer than KSPTCP_RECEIVE_TOUT loses its slot.
                Assert.Equal(0, oServer.SetConfigOCX("KSPTCP_RECEIVE_TOUT", 300))
                Assert.Equal(6, oServer.SetConfigOCX("NO_SUCH_PARAM", 1))
                oEvents = New ConcurrentQueue(Of String)
                Using oSilent As New Sockets.TcpClient("127.0.0.1", iPort)
                    Assert.True(Seen("Connected 2"))
                    Assert.True(Seen("Disconnected 2"))
                End Using
                Assert.DoesNotContain("Disconnected 1", oEvents)
            End Using
        Finally
            Assert.Equal(1, oServer.Disconnect())
        End Try
        Assert.True(Seen("Closed"))
    End Sub

End Class
