' A 2D camera that keeps a world-space offset, scrolls it at a speed scaled by frame time, clamps
' it inside a bounds rectangle, and converts points and vertex arrays between world and screen
' coordinates. The ScrollLeft, ScrollRight, ScrollUp, ScrollDown and Still methods only record a
' direction in State. Update, called each frame, turns that direction into a Move call with speed
' 400 and then clamps. Every translation subtracts Pos to go from world to screen and adds it to
' go back. Clamping reads Bounds1 and Bounds2, so SetBounds or the bound properties should be set
' before Update or CentreOnPoint is used.
Option Explicit On
Option Strict On

Imports AdvanceMath
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Camera

#Region "Declarations"
    ''' <summary>
    ''' Top-left corner of the visible area in world units; screen position equals world position
    ''' minus Pos.
    ''' </summary>
    Public Pos As Vector2D
    ''' <summary>
    ''' Timer reading from the last Move call; all four directions share it, and every Move call
    ''' resets it.
    ''' </summary>
    Public LastTime As Single

#End Region
    Public Sub New()
        Me.Pos.X = 0
        Me.Pos.Y = 0
        ' Starting the clock here makes the first Move measure from construction.
        Me.LastTime = CSng(HiResTimer.GetTime)
        Me.State = Enum_Camera_State.None
    End Sub

#Region "Camera State"

    Private Enum Enum_Camera_State
        [None]
        [ScrollUp]
        [ScrollDown]
        [ScrollLeft]
        [ScrollRight]
    End Enum
    ''' <summary>
    ''' Holds one direction at a time, so a new Scroll call replaces the previous one.
    ''' </summary>
    Private State As Enum_Camera_State

    Private Bounds1, Bounds2 As Vector2D

    ''' <summary>
    ''' Clamping runs even when State is None, so bounds changed since the last frame take effect
    ''' here. Example: 0.016 s between calls at speed 400 moves Pos by 6.4 units.
    ''' </summary>
    Public Sub Update()

        If Me.State = Enum_Camera_State.ScrollDown Then
            Me.MoveDown(400)
        End If
        If Me.State = Enum_Camera_State.ScrollLeft Then
            Me.MoveLeft(400)
        End If
        If Me.State = Enum_Camera_State.ScrollRight Then
            Me.MoveRight(400)
        End If
        If Me.State = Enum_Camera_State.ScrollUp Then
            Me.MoveUp(400)
        End If

        Me.CheckWithinBounds()
    End Sub
    Public Sub MoveLeft(ByVal speed As Single)
        'make sure the camera doesnt move when very slow frames
        Dim T As Single = CSng(HiResTimer.GetTime)
        ' A gap of 0.2 s or more moves nothing but still resets LastTime, so after a 0.25 s stall
        ' the next 0.016 s frame moves only 6.4 units instead of jumping.
        If T - LastTime < 0.2 Then
            Me.Pos.X -= speed * (T - LastTime)
        End If
        LastTime = T
    End Sub
    Public Sub MoveRight(ByVal speed As Single)
        Dim T As Single = CSng(HiResTimer.GetTime)
        If T - LastTime < 0.2 Then
            Me.Pos.X += speed * (T - LastTime)
        End If
        LastTime = T
    End Sub
    Public Sub MoveUp(ByVal speed As Single)
        Dim T As Single = CSng(HiResTimer.GetTime)
        If T - LastTime < 0.2 Then
            ' Up subtracts from Y, matching screen coordinates, where Y grows downward.
            Me.Pos.Y -= speed * (T - LastTime)
        End If
        LastTime = T
    End Sub
    Public Sub MoveDown(ByVal speed As Single)
        Dim T As Single = CSng(HiResTimer.GetTime)
        If T - LastTime < 0.2 Then
            Me.Pos.Y += speed * (T - LastTime)
        End If
        LastTime = T
    End Sub
    Public Sub ScrollLeft()
        Me.State = Enum_Camera_State.ScrollLeft
    End Sub
    Public Sub ScrollRight()
        Me.State = Enum_Camera_State.ScrollRight
    End Sub
    Public Sub ScrollUp()
        Me.State = Enum_Camera_State.ScrollUp
    End Sub
    Public Sub ScrollDown()
        Me.State = Enum_Camera_State.ScrollDown
    End Sub
    Public Sub Still()
        Me.State = Enum_Camera_State.None
    End Sub
#End Region

    ''' <summary>
    ''' The comparisons are strict, so a point lying exactly on the edge at 0 or at
    ''' ScreenWidth/ScreenHeight counts as not visible.
    ''' </summary>
    Public Function CheckIfPointIsVisible(ByRef p As Vector2D) As Boolean
        Dim temp As Vector2D
        temp = TranslateVectorScreen(p)
        If temp.X > 0 And temp.X < ScreenWidth And _
            temp.Y > 0 And temp.Y < ScreenHeight Then
            Return True
        End If
        Return False
    End Function

#Region "Bounds"

    Public Sub CentreOnPoint(ByRef V As Vector2D)
        ' Integer division: a width of 801 gives w2 = 400. Example: on an 800x600 screen, the
        ' point (1000,500) gives Pos (600,200) before clamping.
        Dim w2 As Single = ScreenWidth \ 2
        Dim h2 As Single = ScreenHeight \ 2
        Me.Pos.X = V.x - w2
        Me.Pos.Y = V.y - h2

        Me.CheckWithinBounds()
    End Sub


    ''' <summary>
    ''' Left and top are clamped first, then right and bottom, so the right and bottom rules win
    ''' when the bounds are smaller than the screen. Bounds 0..500 on an 800-wide screen give Pos.X
    ''' = -300.
    ''' </summary>
    Public Sub CheckWithinBounds()
        If Me.Pos.X < Bounds1.X Then Me.Pos.X = Bounds1.X
        If Me.Pos.Y < Bounds1.Y Then Me.Pos.Y = Bounds1.Y
        If Me.Pos.X + ScreenWidth > Bounds2.X Then Me.Pos.X = Bounds2.X - ScreenWidth
        If Me.Pos.Y + ScreenHeight > Bounds2.Y Then Me.Pos.Y = Bounds2.Y - ScreenHeight

    End Sub
    ''' <summary>
    ''' P1 is the top-left corner and p2 the bottom-right; nothing is clamped until the next Update,
    ''' CentreOnPoint or CheckWithinBounds call.
    ''' </summary>
    Public Sub SetBounds(ByRef P1 As Vector2D, ByRef p2 As Vector2D)
        Me.Bounds1 = P1
        Me.Bounds2 = p2
    End Sub

    Public Property BoundsP1() As Vector2D
        Get
            Return Me.Bounds1
        End Get
        Set(ByVal Value As Vector2D)
            Me.Bounds1 = Value
        End Set
    End Property

    Public Property BoundsP2() As Vector2D
        Get
            Return Me.Bounds2
        End Get
        Set(ByVal Value As Vector2D)
            Me.Bounds2 = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter rounds the width through CInt. The setter keeps Bounds1 and moves Bounds2.
    ''' </summary>
    Public Property BoundsWidth() As Integer
        Get
            Return CInt(Me.Bounds2.X - Me.Bounds1.X)
        End Get
        Set(ByVal Value As Integer)
            Me.Bounds2.X = Me.Bounds1.X + Value
        End Set
    End Property

    Public Property BoundsHeight() As Integer
        Get
            Return CInt(Me.Bounds2.Y - Me.Bounds1.Y)
        End Get
        Set(ByVal Value As Integer)
            Me.Bounds2.Y = Me.Bounds1.Y + Value
        End Set
    End Property
#End Region

#Region "Translate Screen and World shapes"
    ''' <summary>
    ''' Builds a new array and leaves the input unchanged; Z is not copied and keeps its default in
    ''' the result.
    ''' </summary>
    Public Function TranslateVerticesScreen(ByRef v() As CustomVertex.TransformedTextured) As CustomVertex.TransformedTextured()
        Dim temp(v.Length - 1) As CustomVertex.TransformedTextured
        Dim a As Integer
        For a = 0 To v.Length - 1
            temp(a).x = v(a).x - Me.Pos.X
            temp(a).y = v(a).y - Me.Pos.Y
            temp(a).Tu = v(a).Tu
            temp(a).Tv = v(a).Tv
            temp(a).Rhw = v(a).Rhw
        Next
        Return temp
    End Function
    Public Function TranslateVerticesScreen(ByRef v() As CustomVertex.TransformedColored) As CustomVertex.TransformedColored()
        Dim temp(v.Length - 1) As CustomVertex.TransformedColored
        Dim a As Integer
        For a = 0 To v.Length - 1
            temp(a).x = v(a).x - Me.Pos.X
            temp(a).y = v(a).y - Me.Pos.Y
            temp(a).rhw = v(a).Rhw
            temp(a).Color = v(a).Color
        Next
        Return temp
    End Function
    ''' <summary>
    ''' Inverse of TranslateVerticesScreen for textured vertices: it adds Pos back.
    ''' </summary>
    Public Function TranslateVerticesWorld(ByRef v() As CustomVertex.TransformedTextured) As CustomVertex.TransformedTextured()
        Dim temp(v.Length - 1) As CustomVertex.TransformedTextured
        Dim a As Integer
        For a = 0 To v.Length - 1
            temp(a).x = v(a).x + Me.Pos.X
            temp(a).y = v(a).y + Me.Pos.Y
            temp(a).Tu = v(a).Tu
            temp(a).Tv = v(a).Tv
            temp(a).Rhw = v(a).Rhw
        Next
        Return temp
    End Function

    Public Function TranslateVectorScreen(ByRef v() As Vector2D) As Vector2D()
        Dim a As Integer
        Dim temp(v.Length - 1) As Vector2D
        For a = 0 To v.Length - 1
            temp(a).X = v(a).X - Me.Pos.X
            temp(a).y = v(a).y - Me.Pos.Y
        Next

        Return temp
    End Function
    Public Function TranslateVectorScreen(ByRef v() As Vector2) As Vector2()
        Dim a As Integer
        Dim temp(v.Length - 1) As Vector2
        For a = 0 To v.Length - 1
            temp(a).X = v(a).X - Me.Pos.X
            temp(a).y = v(a).Y - Me.Pos.Y
        Next

        Return temp
    End Function

    ''' <summary>
    ''' Translates and then scales, while TranslateScaleVectorWorld scales and then translates, so
    ''' the two undo each other. Example: Pos (100,0), Scaling 1.5, world (300,0) becomes (200,0)
    ''' and then (100,0); going back, (100,0) becomes (200,0) and then (300,0).
    ''' </summary>
    Public Function TranslateScaleVectorScreen(ByRef v As Vector2D, ByVal Scaling As Single) As Vector2D
        Dim temp As Vector2D
        temp = Me.TranslateVectorScreen(v)
        temp = Me.ScaleVectorScreen(temp, Scaling)
        Return temp
    End Function
    Public Function TranslateScaleVectorWorld(ByRef v As Vector2D, ByVal scaling As Single) As Vector2D
        Dim temp As Vector2D
        temp = Me.ScaleVectorWorld(v, scaling)
        temp = Me.TranslateVectorWorld(temp)
        Return temp
    End Function

    Public Function TranslateVectorWorld(ByRef v As Vector2) As Vector2
        Dim temp As Vector2
        temp.X = v.X + Me.Pos.X
        temp.Y = v.Y + Me.Pos.Y
        Return temp
    End Function
    Public Function TranslateVectorWorld(ByRef v As Vector2D) As Vector2D
        Dim temp As Vector2D
        temp.X = v.X + Me.Pos.X
        temp.Y = v.Y + Me.Pos.Y
        Return temp
    End Function
    Public Function TranslateVectorScreen(ByRef v As Vector2) As Vector2
        Dim temp As Vector2
        temp.X = v.X - Me.Pos.X
        temp.y = v.y - Me.Pos.Y
        Return temp
    End Function
    Public Function TranslateVectorScreen(ByRef v As Vector2D) As Vector2D
        Dim temp As Vector2D
        temp.X = v.X - Me.Pos.X
        temp.y = v.y - Me.Pos.Y
        Return temp
    End Function


#End Region

#Region "Scaling"
    ''' <summary>
    ''' The factor is Scaling + 0.5, so a Scaling of 0.5 leaves vectors unchanged.
    ''' </summary>
    Public Function ScaleVectorWorld(ByRef v As Vector2D, ByVal Scaling As Single) As Vector2D
        Dim temp As Vector2D
        temp.x = CSng(v.x * (Scaling + 0.5))
        temp.y = CSng(v.y * (Scaling + 0.5))
        Return temp
    End Function
    ''' <summary>
    ''' A Scaling of -0.5 makes the divisor zero, which gives infinite or NaN Single values rather
    ''' than an exception.
    ''' </summary>
    Public Function ScaleVectorScreen(ByRef v As Vector2D, ByVal Scaling As Single) As Vector2D
        Dim temp As Vector2D
        temp.x = CSng(v.x / (Scaling + 0.5))
        temp.y = CSng(v.y / (Scaling + 0.5))
        Return temp
    End Function


#End Region

End Class
