''' <summary>
''' Measures elapsed clock time between StartTimer and StopTimer using Date.Now. Both Time functions
''' report the last stop minus the last start.
''' </summary>
Class StopWatch
    Private _StartTime As Date
    Private _EndTime As Date
    Public Sub StartTimer()
        _StartTime = Date.Now
    End Sub

    Public Sub StopTimer()
        _EndTime = Date.Now
    End Sub

    Public Function TimeInMilliseconds() As Double
        Return (_EndTime - _StartTime).TotalMilliseconds
    End Function

    Public Function TimeInSeconds() As Double
        Return (_EndTime - _StartTime).TotalSeconds
    End Function
End Class
