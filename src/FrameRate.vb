Public Class FrameRate
    Private lastTick As Integer
    Private lastFrameRate As Integer
    Private frameRate As Integer

    ''' <summary>
    ''' Call this once per frame. It returns the count from the last full second, so the first
    ''' second reports 0.
    ''' </summary>
    Public Function CalculateFrameRate() As Integer
        If System.Environment.TickCount - lastTick >= 1000 Then
            lastFrameRate = frameRate
            frameRate = 0
            lastTick = System.Environment.TickCount
        End If
        frameRate += 1
        Return lastFrameRate
    End Function
End Class
