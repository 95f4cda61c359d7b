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

End Module
