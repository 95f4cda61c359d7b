Public Class DataFIFOTests

    Private ReadOnly m_oSent As New ConcurrentQueue(Of String)
    Private ReadOnly m_oEvents As New ConcurrentQueue(Of String)

    Private Function NewFIFO(ByVal iMaxCmd As Integer) As DataFIFO
        Dim oFIFO As New DataFIFO(1, iMaxCmd)
        AddHandler oFIFO.EnviaTrama, Sub(n, sData, sETB) m_oSent.Enqueue(sData & sETB)
        AddHandler oFIFO.NodeTimeOut, Sub(n, iLabel) m_oEvents.Enqueue("T" & iLabel)
        AddHandler oFIFO.FrameDelay, Sub(n, iLabel) m_oEvents.Enqueue("D" & iLabel)
        Return oFIFO
    End Function

    Private Function Sent() As String
        Return String.Join(",", m_oSent)
    End Function

    <Fact>
    Public Sub OnlyTheHeadIsSentAndItsAnswerSendsTheNext()
        Dim oFIFO = NewFIFO(4)
        Dim iLabel As Byte = 9
        oFIFO.m_iParRetryTOut = 100
        Assert.Equal(1, oFIFO.FIFO_IN(0, 1650, True, "A", "x", iLabel))
        Assert.Equal(2, oFIFO.FIFO_IN(0, 1651, True, "B", ""))
        Assert.Equal(3, oFIFO.FIFO_IN(0, 1652, True, "C", ""))
        Assert.Equal(4, oFIFO.FIFO_IN(0, 1653, True, "D", ""))
        Assert.Equal("Ax", Sent())

        Dim iGot As Byte = 0
        Assert.False(oFIFO.FIFO_Event(0, 1651, iGot))
        Assert.Equal("Ax", Sent())
        Assert.True(oFIFO.FIFO_Event(0, 1650, iGot))
        Assert.Equal(9, iGot)
        Assert.Equal("Ax,B", Sent())
        ' 0, 254 and 255 answer whatever the head's group is.
        Assert.True(oFIFO.FIFO_Event(0, 0))
        Assert.True(oFIFO.FIFO_Event(0, 254))
        Assert.Equal("Ax,B,C,D", Sent())
        Assert.True(oFIFO.FIFO_Event(0, 255))
        ' The ring wraps: the queue is empty again, so a new frame is sent at once.
        Assert.Equal(1, oFIFO.FIFO_IN(0, 1650, True, "E", ""))
        Assert.Equal("Ax,B,C,D,E", Sent())
        Assert.Empty(m_oEvents)
    End Sub

    <Fact>
    Public Sub AFullQueueReturnsZeroAndLabelZeroGetsANewLabel()
        Dim oFIFO = NewFIFO(2)
        Dim iLabel As Byte = 0
        oFIFO.m_iParRetryTOut = 100
        Assert.Equal(1, oFIFO.FIFO_IN(0, 1650, True, "A", "", iLabel))
        Assert.InRange(iLabel, 1, 127)
        Dim iNext As Byte = 0
        Assert.Equal(2, oFIFO.FIFO_IN(0, 1650, True, "B", "", iNext))
        Assert.InRange(iNext, 1, 127)
        Assert.NotEqual(iLabel, iNext)
        Assert.Equal(0, oFIFO.FIFO_IN(0, 1650, True, "C", ""))
        Assert.Equal("A", Sent())
    End Sub

    <Fact>
    Public Sub FramesQueuedFromTwoThreadsAtOnceAreAllSent()
        Dim oFIFO = NewFIFO(100000)
        oFIFO.m_iParRetryTOut = 100
        Dim oStart As New Threading.Barrier(2)
        Dim oThreads = {"A", "B"}.Select(Function(sName) New Threading.Thread(
            Sub()
                oStart.SignalAndWait()
                For i = 1 To 50000
                    oFIFO.FIFO_IN(0, 1650, True, sName & i, "")
                Next
            End Sub)).ToList()
        oThreads.ForEach(Sub(oThread) oThread.Start())
        oThreads.ForEach(Sub(oThread) oThread.Join())
        For i = 1 To 100000
            oFIFO.FIFO_Event(0, 0)
        Next
        Assert.Equal(100000, m_oSent.Distinct().Count())
    End Sub

    <Fact>
    Public Sub ADelayedFrameIsResentUntilTheDelayLimitThenDropped()
        Dim oFIFO = NewFIFO(2)
        oFIFO.m_iParRetryTOut = 100
        oFIFO.FIFO_IN(0, 1650, True, "A", "", 7)
        oFIFO.FIFO_IN(0, 1650, True, "B", "", 8)
        Assert.True(oFIFO.FIFO_Event(0, 253))
        Assert.True(oFIFO.FIFO_Event(0, 253))
        Assert.Equal("A,A,A", Sent())
        Assert.Empty(m_oEvents)
        Assert.True(oFIFO.FIFO_Event(0, 253))
        Assert.Equal("D7", String.Join(",", m_oEvents))
        Assert.Equal("A,A,A,B", Sent())
        ' Dropped on a delay with nothing queued behind it, a frame leaves no timeout armed: none is
        ' reported for the answered B whose slot is the head now.
        Assert.True(oFIFO.FIFO_Event(0, 0))
        oFIFO.FIFO_IN(0, 1650, True, "C", "", 9, 3)
        For i = 1 To 3
            Assert.True(oFIFO.FIFO_Event(0, 253))
        Next
        Threading.Thread.Sleep(600)
        Assert.Equal("D7,D9", String.Join(",", m_oEvents))
    End Sub

    <Fact>
    Public Sub ATimeoutResendsUntilTheRetryLimitThenRaisesNodeTimeOut()
        Dim oFIFO = NewFIFO(4)
        oFIFO.FIFO_IN(0, 1650, True, "A", "", 7, 1)
        oFIFO.FIFO_IN(0, 1650, True, "B", "", 8, 100)
        Assert.True(WaitUntil(Function() m_oEvents.Count > 0))
        Assert.Equal("T7", String.Join(",", m_oEvents))
        Assert.True(WaitUntil(Function() m_oSent.Count = 4))
        Assert.Equal("A,A,A,B", Sent())
    End Sub

    <Fact>
    Public Sub AFrameWithoutRetryIsDroppedOnItsTimeoutWithoutAnEvent()
        Dim oFIFO = NewFIFO(4)
        oFIFO.FIFO_IN(0, 1650, False, "A", "", 7, 1)
        oFIFO.FIFO_IN(0, 1650, True, "B", "", 8, 100)
        Assert.True(WaitUntil(Function() m_oSent.Count = 2))
        Threading.Thread.Sleep(300)
        Assert.Equal("A,B", Sent())
        Assert.Empty(m_oEvents)
    End Sub

End Class
