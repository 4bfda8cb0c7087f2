''' <summary>
''' Keeps a set of drifting, optionally spinning textured sprites that are read from a binary
''' settings file, moved every frame and drawn through the camera. FromFile reads the motion
''' settings and texture names, registers each texture, then calls AddGraphics to scatter the
''' sprites at random depth, position, speed, wave, spin and texture. Update moves each sprite by
''' the time since the last call and respawns any sprite that leaves the screen margin at the edge
''' it is moving away from. ScreenWidth, ScreenHeight and texScale are shared by all of these, and
''' the screen size must be set before FromFile or AddGraphics runs.
''' </summary>
Public Class Effects
    Dim Grafix As DX_Grafix
    Dim TMan As TextureManager
    Dim Camera As Camera
    Dim sPath As String
    Public ScreenWidth As Integer
    Public ScreenHeight As Integer
    Public texScale As Single = 1
    ''' <summary>
    ''' Highest used index into Textures, not a count; -1 means empty.
    ''' </summary>
    Dim nTextures As Integer = -1
    Dim Textures() As TexStruc
    ''' <summary>
    ''' Highest used index into Graphics; loops run 0 To nGraphics, so n here means n + 1 sprites.
    ''' </summary>
    Dim nGraphics As Integer = -1
    Dim Graphics() As GraphicsObject
    Public Direction As AdvanceMath.Vector2D
    Public RotateSpeed As Integer
    Public Rotate As Boolean
    Public Angle As Integer
    Public WaveDirection As Physics2DDotNet.ALVector2D
    Public WaveSpeedMin As Single
    Public WaveSpeedMax As Single
    Public RandomSpeedMarginX As Integer
    Public RandomSpeedMarginY As Integer
    Public RandomDepthMargin As Integer
    Public RandomRotateMargin As Integer
    ''' <summary>
    ''' CTime is the timer value of this frame and LTime that of the previous one; their difference
    ''' is the step every movement is scaled by.
    ''' </summary>
    Private CTime As Single
    Private LTime As Single
    Private Paused As Boolean

    Public Sub New(ByRef Graf As DX_Grafix, ByRef Tex As TextureManager, ByRef Cam As Camera)
        Grafix = Graf
        TMan = Tex
        Camera = Cam
        Paused = False
    End Sub

    Public Sub FromFile(ByVal Path As String)
        Dim Dummy As Integer
        Dim nTex As Integer
        Dim n As Integer
        Dim FImg As Object = Nothing
        Dim FNam As String = " "

        ' A missing file leaves every setting and sprite unchanged.
        If System.IO.File.Exists(Path) Then
            ' Uses the fixed file number 1, so no other file may be open under that number during
            ' this call.
            FileOpen(1, Path, OpenMode.Binary)
            Try
                ' Fields are read in exactly the order they are stored, with no header or length
                ' check, so this order must match the writer.
                FileGet(1, Direction.X)
                FileGet(1, Direction.Y)
                FileGet(1, Angle)
                WaveDirection = New Physics2DDotNet.ALVector2D
                FileGet(1, WaveDirection.Angular)
                FileGet(1, WaveDirection.Linear.X)
                FileGet(1, WaveDirection.Linear.Y)
                FileGet(1, WaveSpeedMin)
                FileGet(1, WaveSpeedMax)
                FileGet(1, Dummy)
                ' Any nonzero stored Integer turns rotation on.
                Rotate = Dummy
                FileGet(1, RotateSpeed)
                FileGet(1, RandomSpeedMarginX)
                FileGet(1, RandomSpeedMarginY)
                FileGet(1, RandomRotateMargin)
                FileGet(1, RandomDepthMargin)
                ' texScale is read before the texture list so that AddTexture below scales each
                ' texture's size by the file's value.
                FileGet(1, texScale)
                FileGet(1, nTex)
                ' nTex is stored as the highest index, so nTex + 1 names follow.
                For n = 0 To nTex
                    FileGetObject(1, FImg)
                    FNam = FImg
                    AddTexture(TMan.AddTexture(Grafix.Device, FNam))
                Next
                FileGet(1, nGraphics)
            Finally
                FileClose(1)
            End Try
            ' Runs after the file is closed and only if every read succeeded; the sprites use the
            ' screen size, so ScreenWidth and ScreenHeight must already be set.
            AddGraphics(nGraphics)
            sPath = Path
        End If
    End Sub

    ''' <summary>
    ''' Stores the given size as is; unlike the overload below, texScale is not applied.
    ''' </summary>
    Public Sub AddTexture(ByVal tex As Integer, ByVal Width As Integer, ByVal Height As Integer)
        nTextures += 1
        ReDim Preserve Textures(nTextures)
        Textures(nTextures).Tex = tex
        Textures(nTextures).Width = Width
        Textures(nTextures).Height = Height
    End Sub

    Public Sub AddTexture(ByVal tex As Integer)
        nTextures += 1
        ReDim Preserve Textures(nTextures)
        Textures(nTextures).Tex = tex
        TMan.GetDimensions(tex, Textures(nTextures).Width, Textures(nTextures).Height)
        ' The scaled size is rounded back into an Integer, e.g. 64 * 0.5 gives 32.
        Textures(nTextures).Width = Textures(nTextures).Width * texScale
        Textures(nTextures).Height = Textures(nTextures).Height * texScale
    End Sub

    ''' <summary>
    ''' Replaces all sprites with n + 1 fresh ones; Textures must already hold at least one entry,
    ''' since each sprite's Frames(0) indexes it.
    ''' </summary>
    Public Sub AddGraphics(ByVal n As Integer)
        Dim i As Integer
        Dim p As AdvanceMath.Vector2D

        CTime = HiResTimer.GetTime()
        Randomize()

        nGraphics = n
        ReDim Graphics(nGraphics)
        For i = 0 To nGraphics
            If RandomDepthMargin > 0 Then
                ' CInt((2m + 1) * Rnd()) gives 0 to 2m + 1, so with m = 2 the result runs from (5
                ' - 2) / 10 = 0.3 to (5 + 5 - 2) / 10 = 0.8, around the plain 0.5 used when there
                ' is no margin.
                Graphics(i).Scaling = (5 + CInt(((2 * RandomDepthMargin) + 1) * Rnd()) - RandomDepthMargin) / 10
            Else
                Graphics(i).Scaling = 0.5
            End If

            ' Gives a random screen point from 0 to ScreenWidth, which is then turned into a
            ' stored position at the sprite's depth.
            p.X = CInt(ScreenWidth * Rnd() + 1) - 1
            p.Y = CInt(ScreenHeight * Rnd() + 1) - 1
            Graphics(i).Pos = Camera.TranslateScaleVectorWorld(p, Graphics(i).Scaling)

            If RandomSpeedMarginX > 0 Then
                ' The margin only adds, so speed falls between Direction.X and Direction.X +
                ' margin, not on both sides.
                Graphics(i).Velocity.Linear.X = Direction.X + (RandomSpeedMarginX * Rnd())
            Else
                Graphics(i).Velocity.Linear.X = Direction.X
            End If

            If RandomSpeedMarginY > 0 Then
                Graphics(i).Velocity.Linear.Y = Direction.Y + (RandomSpeedMarginY * Rnd())
            Else
                Graphics(i).Velocity.Linear.Y = Direction.Y
            End If

            Graphics(i).WaveScale = ((WaveSpeedMax - WaveSpeedMin) * Rnd()) + WaveSpeedMin
            Graphics(i).VWave = WaveDirection * Graphics(i).WaveScale
            ' Starting halfway through the first swing, with V2 at zero, makes the wave offset
            ' swing evenly about zero (see UpdatePosition).
            Graphics(i).WaveCounter = 0.5

            If Rotate = True Then
                If RandomRotateMargin > 0 Then
                    ' Unlike the speed margins, this spreads evenly on both sides of RotateSpeed:
                    ' from RotateSpeed - m to RotateSpeed + m + 1.
                    Graphics(i).Velocity.Angular = RotateSpeed + CInt(((2 * RandomRotateMargin) + 1) * Rnd()) - RandomRotateMargin
                Else
                    Graphics(i).Velocity.Angular = RotateSpeed
                End If
            Else
                Graphics(i).Angle = Angle
            End If


            Graphics(i).nFrames = 0
            ReDim Graphics(i).Frames(0)
            ' Rnd() is below 1, so Floor((nTextures + 1) * Rnd()) is always a valid index from 0
            ' to nTextures.
            Graphics(i).Frames(0) = Math.Floor(((nTextures - 0 + 1) * Rnd())) + 0

        Next
        ' Setting LTime to CTime makes the first Update step start from the moment the sprites
        ' were created.
        LTime = CTime
    End Sub

    Public Sub ResetGraphic(ByVal n As Integer)
        Dim Dir As Integer
        Dim p As AdvanceMath.Vector2D
        Dim w As Integer
        Dim h As Integer

        Randomize()

        If RandomDepthMargin > 0 Then
            Graphics(n).Scaling = (5 + CInt(((2 * RandomDepthMargin) + 1) * Rnd()) - RandomDepthMargin) / 10
        Else
            Graphics(n).Scaling = 0.5
        End If
        Graphics(n).Frames(0) = Math.Floor(((nTextures - 0 + 1) * Rnd())) + 0

        ' p is still zero here, so w and h are just the chosen texture's width and height.
        w = p.X + Textures(Graphics(n).Frames(0)).Width
        h = p.Y + Textures(Graphics(n).Frames(0)).Height

        ' The spawn edge is the one opposite the movement. With no movement p stays at screen
        ' point (0, 0).
        If Direction.X <> 0 And Direction.Y <> 0 Then
            ' The Integer assignment rounds 2 * Rnd() + 1 to 1, 2 or 3. Only 1 enters from the
            ' left or right side; the other values enter from the top or bottom.
            Dir = 2 * Rnd() + 1
            ' Dir is 1 only when Rnd() is below 0.25, so about a quarter of diagonal respawns come
            ' from the side.
            If Dir = 1 Then
                ' Placing the sprite exactly at -w or ScreenWidth + w sits on the limit
                ' CheckForReset tests with strict < and >, so it is not counted as off-screen.
                p.X = If(Direction.X > 0, -w, ScreenWidth + w)
                p.Y = CInt(ScreenHeight * Rnd() + 1)
            Else
                p.X = CInt(ScreenWidth * Rnd() + 1)
                p.Y = If(Direction.Y > 0, -h, ScreenHeight + h)
            End If
        ElseIf Direction.X > 0 And Direction.Y = 0 Then
            p.X = -w
            p.Y = CInt(ScreenHeight * Rnd() + 1)
        ElseIf Direction.X = 0 And Direction.Y > 0 Then
            p.X = CInt((ScreenWidth + 1) * Rnd() + 1)
            p.Y = -h
        ElseIf Direction.X < 0 And Direction.Y = 0 Then
            p.X = ScreenWidth + w
            p.Y = CInt(ScreenHeight * Rnd() + 1)
        ElseIf Direction.X = 0 And Direction.Y < 0 Then
            p.X = CInt((ScreenWidth + 1) * Rnd() + 1)
            p.Y = ScreenHeight + h
        End If

        Graphics(n).Pos = Camera.TranslateScaleVectorWorld(p, Graphics(n).Scaling)

        If RandomSpeedMarginX > 0 Then
            Graphics(n).Velocity.Linear.X = Direction.X + (RandomSpeedMarginX * Rnd())
        Else
            Graphics(n).Velocity.Linear.X = Direction.X
        End If

        If RandomSpeedMarginY > 0 Then
            Graphics(n).Velocity.Linear.Y = Direction.Y + (RandomSpeedMarginY * Rnd())
        Else
            Graphics(n).Velocity.Linear.Y = Direction.Y
        End If
        Graphics(n).WaveScale = ((WaveSpeedMax - WaveSpeedMin) * Rnd()) + WaveSpeedMin
        Graphics(n).VWave = WaveDirection * Graphics(n).WaveScale
        ' Zeroing V2 and resetting WaveCounter to 0.5 restarts the wave centred on zero, as in
        ' AddGraphics.
        Graphics(n).V2 = Physics2DDotNet.ALVector2D.Zero
        Graphics(n).WaveCounter = 0.5

        If Rotate = True Then
            If RandomRotateMargin > 0 Then
                Graphics(n).Velocity.Angular = RotateSpeed + CInt(((2 * RandomRotateMargin) + 1) * Rnd()) - RandomRotateMargin
            Else
                Graphics(n).Velocity.Angular = RotateSpeed
            End If
        Else
            Graphics(n).Angle = Angle
        End If
    End Sub

    ''' <summary>
    ''' Time keeps advancing while paused, so unpausing does not apply the whole paused interval as
    ''' a single jump.
    ''' </summary>
    Public Sub Update()

        CTime = HiResTimer.GetTime()
        If Paused = False Then
            For i As Integer = 0 To nGraphics

                ' The reset check runs first, so a respawned sprite still moves one step from its
                ' new edge position in the same frame.
                CheckForReset(i)
                UpdatePosition(i)

            Next
        End If
        LTime = CTime
    End Sub

    Public Sub CheckForReset(ByVal i As Integer)
        Dim p As AdvanceMath.Vector2D
        Dim w As Integer
        Dim h As Integer
        ' The test uses screen coordinates, and it allows a full texture width or height past each
        ' edge before a sprite is reset.
        p = Camera.TranslateScaleVectorScreen(Graphics(i).Pos, Graphics(i).Scaling)
        w = Textures(Graphics(i).Frames(0)).Width
        h = Textures(Graphics(i).Frames(0)).Height
        If p.X < -w Or p.X > ScreenWidth + w Or p.Y < -h Or p.Y > ScreenHeight + h Then
            ResetGraphic(i)
        End If
    End Sub

    Public Sub UpdatePosition(ByVal i As Integer)
        ' WaveDirection 0 adds VWave to V2 and 1 subtracts it, switching each time the counter
        ' passes 1. Each phase lasts 1 / WaveScale of time, so V2 changes by WaveDirection.Linear
        ' per full phase. Starting from a half phase, V2 swings between +0.5 and -0.5 of
        ' WaveDirection.Linear whatever WaveScale is; WaveScale sets only how fast it swings.
        If Graphics(i).WaveDirection = 0 Then
            Graphics(i).WaveCounter += (CTime - LTime) * Graphics(i).WaveScale
            Graphics(i).V2.Linear += Graphics(i).VWave.Linear * (CTime - LTime)
            If Graphics(i).WaveCounter > 1 Then
                Graphics(i).WaveDirection = 1
                Graphics(i).WaveCounter = 0
            End If
        Else
            Graphics(i).WaveCounter += (CTime - LTime) * Graphics(i).WaveScale
            Graphics(i).V2.Linear -= Graphics(i).VWave.Linear * (CTime - LTime)
            If Graphics(i).WaveCounter > 1 Then
                Graphics(i).WaveDirection = 0
                Graphics(i).WaveCounter = 0
            End If
        End If
        Graphics(i).Pos += Graphics(i).Velocity.Linear * (CTime - LTime)
        Graphics(i).Pos += Graphics(i).V2.Linear * (CTime - LTime)
        If Rotate = True Then
            Graphics(i).Angle += Graphics(i).Velocity.Angular * (CTime - LTime)
            ' A single add or subtract keeps Angle in 0 to 360 as long as one step turns less than
            ' 360 degrees.
            If Graphics(i).Angle >= 360 Then
                Graphics(i).Angle -= 360
            ElseIf Graphics(i).Angle < 0 Then
                Graphics(i).Angle += 360
            End If
        End If
    End Sub

    ''' <summary>
    ''' Z is the sprite's depth scaling and Ref is the index that RenderItem takes, so a caller can
    ''' sort these entries with others and draw each one back by index.
    ''' </summary>
    Public Function GetRenderList() As Level_Editor.RenderList_Structure()
        Dim nRdr() As Level_Editor.RenderList_Structure
        ReDim nRdr(nGraphics)
        For n As Integer = 0 To nGraphics
            nRdr(n).Type = Level_Editor.RenderList_Type.Effects
            nRdr(n).Z = Graphics(n).Scaling
            nRdr(n).Ref = n
        Next
        Return nRdr
    End Function

    Public Sub Render()
        If Paused = False Then
            For i As Integer = 0 To nGraphics
                Grafix.DrawintTexturedBox(Camera.TranslateScaleVectorScreen(Graphics(i).Pos, Graphics(i).Scaling), Graphics(i).Angle, Textures(Graphics(i).Frames(0)).Width, Textures(Graphics(i).Frames(0)).Height, Textures(Graphics(i).Frames(0)).Tex, True)
            Next
        Else
            For i As Integer = 0 To nGraphics
                Grafix.DrawintTexturedBox(Camera.TranslateScaleVectorScreen(Graphics(i).Pos, Graphics(i).Scaling), Graphics(i).Angle, Textures(Graphics(i).Frames(0)).Width, Textures(Graphics(i).Frames(0)).Height, Textures(Graphics(i).Frames(0)).Tex, True)
                Grafix.DrawText(i, DX_Grafix.FontSize_Enum.Medium, Camera.TranslateScaleVectorScreen(Graphics(i).Pos, Graphics(i).Scaling), System.Drawing.Color.DarkBlue)
            Next
        End If
    End Sub

    Public Sub RenderItem(ByVal n As Integer)
        If Paused = False Then
            Grafix.DrawintTexturedBox(Camera.TranslateScaleVectorScreen(Graphics(n).Pos, Graphics(n).Scaling), Graphics(n).Angle, Textures(Graphics(n).Frames(0)).Width, Textures(Graphics(n).Frames(0)).Height, Textures(Graphics(n).Frames(0)).Tex, True)
        Else
            Grafix.DrawintTexturedBox(Camera.TranslateScaleVectorScreen(Graphics(n).Pos, Graphics(n).Scaling), Graphics(n).Angle, Textures(Graphics(n).Frames(0)).Width, Textures(Graphics(n).Frames(0)).Height, Textures(Graphics(n).Frames(0)).Tex, True)
            Grafix.DrawText(n, DX_Grafix.FontSize_Enum.Medium, Camera.TranslateScaleVectorScreen(Graphics(n).Pos, Graphics(n).Scaling), System.Drawing.Color.DarkBlue)
        End If
    End Sub

    Public Sub Pause()
        Paused = True
    End Sub

    Public Sub Unpause()
        Paused = False
    End Sub

    Public ReadOnly Property IsPaused() As Boolean
        Get
            Return Paused
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return sPath
        End Get
    End Property

    ' ==============================================================================================
    ' ===== Private Structures
    ' ==============================================================================================
    Private Structure GraphicsObject
        Dim Pos As AdvanceMath.Vector2D
        Dim Angle As Single

        Dim Width As Single
        Dim Height As Single

        Dim Velocity As Physics2DDotNet.ALVector2D
        ''' <summary>
        ''' Wave offset built up by UpdatePosition and added to the position on top of Velocity each
        ''' step.
        ''' </summary>
        Dim V2 As Physics2DDotNet.ALVector2D
        Dim VWave As Physics2DDotNet.ALVector2D
        Dim WaveCounter As Single
        Dim WaveScale As Single
        Dim WaveDirection As Integer

        Dim nFrames As Integer
        Dim Frames() As Integer
        Dim Speed As Single
        Dim CurrentFrame As Integer

        Dim Lifetime As Single
        Dim StartTime As Single
        Dim LastTime As Single
        Dim Visible As Boolean

        ''' <summary>
        ''' Depth factor; it sets the camera scale for this sprite and is also its render-list Z.
        ''' </summary>
        Dim Scaling As Single
    End Structure

    Private Structure TexStruc
        Dim Tex As Integer
        ''' <summary>
        ''' Size in pixels after texScale, when added through the single-argument AddTexture.
        ''' </summary>
        Dim Width As Integer
        Dim Height As Integer
    End Structure
End Class
