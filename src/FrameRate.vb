Public Class FrameRate
    Private lastTick As Integer
    Private lastFrameRate As Integer
    Private frameRate As Integer

    ''' <summary>
    ''' Call this once per frame. It returns the count from the last full second, so the first
    ''' second reports 0.
    ''' </summary>
    Public Function CalculateFrameRate() As Integer
        ' TickCount wraps to negative after about 24.9 days; the difference is taken modulo 2^32.
        If ((CLng(System.Environment.TickCount) - lastTick) And &HFFFFFFFFL) >= 1000 Then
            lastFrameRate = frameRate
            frameRate = 0
            lastTick = System.Environment.TickCount
        End If
        frameRate += 1
        Return lastFrameRate
    End Function
End Class
