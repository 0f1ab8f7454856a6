Public Module Utility

    Public Function Clamp(ByVal value As Double, ByVal min As Double, ByVal max As Double) As Double
        Return Math.Max(min, Math.Min(max, value))
    End Function

    Private ReadOnly _timerClock As New Stopwatch
    Private _lastElapsedQuery As Double

    ''' <summary>
    ''' The frame timer. Start and Stop run and halt its clock; GetElapsedTime gives the seconds
    ''' since the previous GetElapsedTime (or since Start).
    ''' </summary>
    Public Function Timer(ByVal command As FYMDirectXTimer) As Double
        Select Case command
            Case FYMDirectXTimer.Start
                _timerClock.Start()
                _lastElapsedQuery = _timerClock.Elapsed.TotalSeconds
            Case FYMDirectXTimer.Stop
                _timerClock.Stop()
            Case FYMDirectXTimer.GetElapsedTime
                Dim now As Double = _timerClock.Elapsed.TotalSeconds
                Dim elapsed As Double = now - _lastElapsedQuery
                _lastElapsedQuery = now
                Return elapsed
            Case Else
                Throw New NotSupportedException(command.ToString)
        End Select
        Return 0
    End Function

End Module
