''' <summary>
''' The game clock, in seconds. It runs from the first read, so objects made before Start (the
''' intro slideshow's camera) already get a time; Start sets it back to zero.
''' </summary>
Public Class HiResTimer

    Private Shared Watch As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
    Private Shared LastTime As Double

    Public Shared Sub Start()
        Watch.Restart()
        LastTime = 0
    End Sub

    ''' <summary>
    ''' Seconds since Start.
    ''' </summary>
    Public Shared Function GetTime() As Double
        Return Watch.Elapsed.TotalSeconds
    End Function

    ''' <summary>
    ''' Seconds since the previous call.
    ''' </summary>
    Public Shared Function GetElapsedTime() As Double
        Dim t As Double = GetTime()
        GetElapsedTime = t - LastTime
        LastTime = t
    End Function

End Class
