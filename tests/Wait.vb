' The tests share fixed ports (SLK's 2000, KretaKSP's 6000) and the serial pair: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Bounded polling for events raised on other threads.</summary>
Module Wait

    Function WaitUntil(ByVal bCond As Func(Of Boolean), Optional ByVal iMs As Integer = 5000) As Boolean
        Dim oWatch = Stopwatch.StartNew()
        Do Until bCond()
            If oWatch.ElapsedMilliseconds > iMs Then Return False
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>Takes the next event from the queue, waiting for it.</summary>
    Function NextEvent(ByVal oEvents As ConcurrentQueue(Of String), Optional ByVal iMs As Integer = 5000) As String
        Dim sEvent As String = Nothing
        Assert.True(WaitUntil(Function() oEvents.TryDequeue(sEvent), iMs), "no event")
        Return sEvent
    End Function

End Module
