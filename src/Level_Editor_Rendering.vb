' Draws the level editor's scene with Direct3D through Grafix: joints, chains, particles, physics
' objects, crystals, water strips, the tiled background, graphics items and start/finish markers.
' Each draw routine works the same way: read a world position (and, for bodies, a rotation) from
' the physics engine or the level arrays, map it to screen space with Camera, cull it with
' IsOnScreen where checked, and draw it. Level arrays are indexed 0 To nX, so a count of -1 means
' empty, which is the state Clear leaves them in. ResetLevel is the only shown routine that
' rebuilds: it runs Clear and then CompileLevel_Edit while the loading flags are set.
Imports AdvanceMath
Imports System.Drawing
Imports Microsoft.DirectX.Direct3D
Imports Physics2DDotNet.Joints
Imports Physics2DDotNet

Partial Public Class Level_Editor

    'level contents

    Private WaterParticle, SparkParticletex As Integer

    ''' <summary>
    ''' Texture handle drawn at both finish points by RenderStartFinish.
    ''' </summary>
    Private LevelFinishTex As Integer

    'crystal textures
    Private Crystal_Tex_Ordinary, Crystal_Radius_Ordinary As Integer

#Region "Rendering routines"
    ''' <summary>
    ''' Scratch vertex buffer shared by every body of water; RenderWater reallocates it for each one
    ''' before filling and drawing it.
    ''' </summary>
    Private WaterVertices() As CustomVertex.TransformedColored

    ''' <summary>
    ''' Joints are drawn as a dark red line between the two anchor points, with a JointSize marker
    ''' at the middle; chain joints get the same treatment in the second loop.
    ''' </summary>
    Private Sub RenderJoints()
        Dim lastjoint As Integer = nJoints
        Dim i As Integer

        'cycle through joitns and draw
        For i = 0 To lastjoint
            ' nJoints is the last index, so the loop is skipped when it is -1; expired joints are
            ' not drawn.
            With Joints(i)
                If .J.Lifetime.IsExpired = False Then
                    Dim pos1, pos2, mid As Vector2D
                    Select Case .Type
                        Case Joint_Enum.Hinge
                            With DirectCast(Joints(i).J, HingeJoint)
                                ' A world anchor is the body's position plus the joint's stored
                                ' offset (vR1 or vR2), and the marker goes halfway between the two
                                ' anchors.
                                pos1 = Vector2D.Add(.Bodies(0).State.Position.Linear, .vR1)
                                pos2 = Vector2D.Add(.Bodies(1).State.Position.Linear, .vR2)
                                mid = (Vector2D.Add(pos2, pos1)) * 0.5!

                                pos1 = Camera.TranslateVectorScreen(pos1)
                                pos2 = Camera.TranslateVectorScreen(pos2)
                                mid = Camera.TranslateVectorScreen(mid)

                                ' Moves the marker up and left by half JointSize, so a JointSize
                                ' square drawn from that corner is centred on the midpoint.
                                mid.X -= (0.5 * JointSize)
                                mid.Y -= (0.5 * JointSize)

                                Grafix.DrawLine(pos1, pos2, LineWidth, Color.DarkRed)
                                Grafix.DrawTexturedBox(mid, JointSize, JointSize, JointTex, True)
                            End With
                        Case Joint_Enum.StiffHinge
                            With DirectCast(Joints(i).J, StiffHingeJoint)
                                pos1 = Vector2D.Add(.Bodies(0).State.Position.Linear, .vR1)
                                pos2 = Vector2D.Add(.Bodies(1).State.Position.Linear, .vR2)
                                mid = (Vector2D.Add(pos2, pos1)) * 0.5!

                                pos1 = Camera.TranslateVectorScreen(pos1)
                                pos2 = Camera.TranslateVectorScreen(pos2)
                                mid = Camera.TranslateVectorScreen(mid)

                                mid.X -= (0.5 * JointSize)
                                mid.Y -= (0.5 * JointSize)

                                Grafix.DrawLine(pos1, pos2, LineWidth, Color.DarkRed)
                                Grafix.DrawTexturedBox(mid, JointSize, JointSize, JointTex, True)


                            End With
                        ' A fixed hinge has one body; its line runs from the body anchor to the
                        ' joint's fixed Anchor, and the marker is placed at that anchor.
                        Case Joint_Enum.FixedHinge
                            With DirectCast(Joints(i).J, FixedHingeJoint)
                                pos1 = Vector2D.Add(.Bodies(0).State.Position.Linear, .vR1)
                                mid = .Anchor

                                pos1 = Camera.TranslateVectorScreen(pos1)
                                mid = Camera.TranslateVectorScreen(mid)

                                mid.X -= (0.5 * JointSize)
                                mid.Y -= (0.5 * JointSize)

                                Grafix.DrawLine(pos1, mid, LineWidth, Color.DarkRed)
                                Grafix.DrawTexturedBox(mid, JointSize, JointSize, JointTex, True)
                            End With
                        ' An angle joint has no line; only a marker at the first body's position.
                        Case Joint_Enum.Angle

                            With DirectCast(Joints(i).J, AngleJoint)
                                pos1 = .Bodies(0).State.Position.Linear
                                pos1 = Camera.TranslateVectorScreen(pos1)

                                pos1.X -= (0.5 * JointSize)
                                pos1.Y -= (0.5 * JointSize)
                                Grafix.DrawTexturedBox(pos1, JointSize, JointSize, JointTex, True)
                            End With
                        Case Joint_Enum.FixedAngle
                            With DirectCast(Joints(i).J, FixedAngleJoint)
                                pos1 = .Bodies(0).State.Position.Linear

                                ' The guide point is 50 world units from the body along the
                                ' joint's angle, using the CosTables and SinTables entries at the
                                ' whole-degree index that NormaliseAngleDegrees returns.
                                pos2.X = pos1.X + 50 * CosTables(NormaliseAngleDegrees(RadiansToDegrees(.Angle)))
                                pos2.Y = pos1.Y + 50 * SinTables(NormaliseAngleDegrees(RadiansToDegrees(.Angle)))

                                pos1 = Camera.TranslateVectorScreen(pos1)
                                pos2 = Camera.TranslateVectorScreen(pos2)

                                ' The line is drawn before pos2 is offset, so it ends at the guide
                                ' point and only the marker box is shifted.
                                Grafix.DrawLine(pos1, pos2, LineWidth, Color.DarkRed)

                                pos2.X -= (0.5 * JointSize)
                                pos2.Y -= (0.5 * JointSize)
                                Grafix.DrawTexturedBox(pos2, JointSize, JointSize, JointTex, True)
                            End With
                    End Select
                End If
            End With
        Next i

        'draw in chain joint
        Dim j As Integer

        For i = 0 To nChains
            For j = 0 To Chains(i).nJoints
                ' Each chain has its own Joints array with its own last index; these joints are
                ' handled like hinges, through the j field.
                If Chains(i).Joints(j).j.Lifetime.IsExpired = False Then
                    Dim pos1, pos2, mid As Vector2D

                    pos1 = Vector2D.Add(Chains(i).Joints(j).j.Bodies(0).State.Position.Linear, Chains(i).Joints(j).j.vR1)
                    pos2 = Vector2D.Add(Chains(i).Joints(j).j.Bodies(1).State.Position.Linear, Chains(i).Joints(j).j.vR2)
                    mid = (Vector2D.Add(pos2, pos1)) * 0.5!

                    pos1 = Camera.TranslateVectorScreen(pos1)
                    pos2 = Camera.TranslateVectorScreen(pos2)
                    mid = Camera.TranslateVectorScreen(mid)

                    mid.X -= (0.5 * JointSize)
                    mid.Y -= (0.5 * JointSize)

                    Grafix.DrawLine(pos1, pos2, LineWidth, Color.DarkRed)
                    Grafix.DrawTexturedBox(mid, JointSize, JointSize, JointTex, True)

                End If
            Next j
        Next i
    End Sub

    Private Sub RenderStartFinish()
        ' Comparing a Vector2D to Nothing compares it with the zero vector, so a marker placed
        ' exactly at the world origin counts as unset and is not drawn.
        If LevelStart1 <> Nothing Then Grafix.DrawTexturedBox(Camera.TranslateVectorScreen(LevelStart1), 16, 16, LevelStartTex, True)
        If LevelStart2 <> Nothing Then Grafix.DrawTexturedBox(Camera.TranslateVectorScreen(LevelStart2), 16, 16, LevelStartTex, True)
        If LevelFinish1 <> Nothing Then Grafix.DrawTexturedBox(Camera.TranslateVectorScreen(LevelFinish1), 16, 16, LevelFinishTex, True)
        If LevelFinish2 <> Nothing Then Grafix.DrawTexturedBox(Camera.TranslateVectorScreen(LevelFinish2), 16, 16, LevelFinishTex, True)
    End Sub

    Private Sub RenderChains()
        Dim i, j As Integer
        Dim rot As Single
        Dim pos As Vector2D

        For i = 0 To nChains
            If Chains(i).IsExpired = False Then
                With Chains(i)
                    For j = 0 To .nBodies
                        ' GetState writes the body's position and rotation into pos and rot, and
                        ' both are used right after the call.
                        PEngine.GetState(.Bodies(j), pos, rot)
                        pos = Camera.TranslateVectorScreen(pos)
                        If IsOnScreen(pos, .Width, .Height) Then Grafix.DrawTexturedBox(pos, rot, .Width, .Height, .Tex, True)
                    Next j
                End With
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Particles come from the engine's own list, not the level arrays; the Tag string picks their
    ''' size and texture, and a particle with any other tag is not drawn.
    ''' </summary>
    Private Sub RenderParticles()
        Dim p As List(Of Physics2DDotNet.Body) = PEngine.ParticleCollection
        Dim i As Integer
        Dim r As Integer
        Dim scalefade As Single
        Dim pos As Vector2D

        With p
            For i = 0 To .Count - 1
                If .Item(i).Lifetime.IsExpired = False Then

                    pos = .Item(i).State.Position.Linear
                    ' The sprite faces along the velocity: its angle in degrees plus 90,
                    ' normalised, and stored as an Integer.
                    r = GetAngleDegrees(Vector2D.Zero, .Item(i).State.Velocity.Linear)
                    r += 90
                    r = NormaliseAngleDegrees(r)
                    pos = Camera.TranslateVectorScreen(pos)

                    ' Particles are culled as 1 by 1 points.
                    If IsOnScreen(pos, 1, 1) Then
                        If CStr(.Item(i).Tag) = "water1" Then
                            ' Water scale shrinks linearly from 2.0 at birth to 0.5 at MaxAge; at
                            ' half its life it is 1.5 * 0.5 + 0.5 = 1.25.
                            scalefade = 1.5 * (1 - .Item(i).Lifetime.Age / .Item(i).Lifetime.MaxAge)
                            scalefade += 0.5
                            Grafix.DrawTexturedBoxScaleFade(pos, r, 8, 22, WaterParticle, scalefade, 255.0!)
                        End If

                        If CStr(.Item(i).Tag) = "water2" Then
                            scalefade = 1.5 * (1 - .Item(i).Lifetime.Age / .Item(i).Lifetime.MaxAge)
                            scalefade += 0.5
                            ' water2 uses the same fade as water1 at half the sprite size, 4 by 11
                            ' instead of 8 by 22.
                            Grafix.DrawTexturedBoxScaleFade(pos, r, 4, 11, WaterParticle, scalefade, 255.0!)
                        End If

                        If CStr(.Item(i).Tag) = "spark" Then
                            ' Spark scale goes from 3 at birth to 1 at MaxAge.
                            scalefade = 2 * (1 - .Item(i).Lifetime.Age / .Item(i).Lifetime.MaxAge)
                            scalefade += 1
                            Grafix.DrawTexturedBoxScaleFade(pos, r, 4, 4, SparkParticletex, scalefade, 255.0!)

                        End If

                    End If
                End If
            Next i
        End With
    End Sub

    Private Sub RenderObjects()
        Dim i As Integer
        Dim s As Single
        Dim pos As Vector2D

        For i = 0 To nObjects
            If PhysicsObjects(i).IsExpired = False Then
                With PhysicsObjects(i)
                    ' Objects marked not visible still exist in the physics engine; they are only
                    ' skipped here.
                    If .visible = True Then

                        PEngine.GetState(.PhysicsRef, pos, s)

                        pos = Camera.TranslateVectorScreen(pos)
                        If IsOnScreen(pos, PhysicsObjects(i).Width, PhysicsObjects(i).Height) Then Grafix.DrawTexturedBox(pos, s, PhysicsObjects(i).Width, PhysicsObjects(i).Height, PhysicsObjects(i).Tex, True)
                    End If
                End With
            End If
        Next i
    End Sub

    Private Sub RenderCrystals()
        Dim i As Integer
        Dim s As Single
        Dim pos As Vector2D

        ' Only Ordinary crystals are drawn, as a square of side twice Crystal_Radius_Ordinary; a
        ' radius of 8 gives a 16 by 16 box.
        For i = 0 To nCrystals
            If Crystals(i).IsExpired = False Then
                With Crystals(i)
                    If .Type = Crystal_Enum.Ordinary Then
                        PEngine.GetState(.PhysicsRef, pos, s)
                        pos = Camera.TranslateVectorScreen(pos)
                        If IsOnScreen(pos, Crystal_Radius_Ordinary * 2, Crystal_Radius_Ordinary * 2) Then Grafix.DrawTexturedBox(pos, s, Crystal_Radius_Ordinary * 2, Crystal_Radius_Ordinary * 2, Crystal_Tex_Ordinary, True)
                    End If
                End With
            End If
        Next i
    End Sub

    Private Sub RenderWater()
        Dim i, j As Integer
        Dim pos As Vector2D

        For i = 0 To nWater
            If Water(i).IsExpired = False Then
                With Water(i).Logic.wave
                    ' The upper bound NodeCount * 2 gives NodeCount * 2 + 1 entries. Vertex 0 is
                    ' the bottom-left corner, and the strip then alternates surface and bottom
                    ' vertices.
                    ReDim WaterVertices(.NodeCount * 2)

                    'bottom left
                    pos = New Vector2D(.Position.X, .Position.Y + .Height)
                    pos = Camera.TranslateVectorScreen(pos)
                    WaterVertices(0).X = pos.X
                    WaterVertices(0).Y = pos.Y
                    WaterVertices(0).Color = Water(i).col.ToArgb
                    ' Rhw of 1 marks these vertices as already in screen space, so Direct3D draws
                    ' them at the given pixel coordinates.
                    WaterVertices(0).Rhw = 1

                    ' Each pass writes a surface vertex at even node j and a bottom vertex at the
                    ' x of node j+1. With NodeCount 6, j runs 0, 2, 4 and fills indices 1 to 6.
                    For j = 0 To .NodeCount - 2 Step 2
                        'governing vertex
                        pos = New Vector2D(.XPosition(j), .Position.Y + .CurrentWave(j))
                        pos = Camera.TranslateVectorScreen(pos)
                        WaterVertices(j + 1).X = pos.X
                        WaterVertices(j + 1).Y = pos.Y
                        WaterVertices(j + 1).Color = Water(i).col.ToArgb
                        WaterVertices(j + 1).Rhw = 1

                        'bottom vertex
                        pos = New Vector2D(.XPosition(j + 1), .Position.Y + .Height)
                        pos = Camera.TranslateVectorScreen(pos)
                        WaterVertices(j + 2).X = pos.X
                        WaterVertices(j + 2).Y = pos.Y
                        WaterVertices(j + 2).Color = Water(i).col.ToArgb
                        WaterVertices(j + 2).Rhw = 1
                    Next j

                    'last point
                    pos = New Vector2D(.XPosition(.NodeCount - 1), .Position.Y)
                    pos = Camera.TranslateVectorScreen(pos)
                    WaterVertices(.NodeCount + 1).X = pos.X
                    WaterVertices(.NodeCount + 1).Y = pos.Y
                    WaterVertices(.NodeCount + 1).Color = Water(i).col.ToArgb
                    WaterVertices(.NodeCount + 1).Rhw = 1

                    Grafix.DrawColouredShapeStrip(WaterVertices, True)

                End With
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Pushes the wave node nearest XPos by DisturbAmount and its neighbours by 80% of that; index
    ''' selects the body of water.
    ''' </summary>
    Public Sub DisturbWater(ByVal index As Integer, ByVal XPos As Single, ByVal DisturbAmount As Integer)
        Dim SplashNode, NumNodes As Integer
        Dim NodeGap As Single
        Try
            ' Raising the exception here means a bad index also goes through the logging in the
            ' Catch block.
            If index < 0 Or index > nWater Then Throw New IndexOutOfRangeException
            With Water(index)
                NumNodes = .Logic.wave.NodeCount
                ' Nodes are evenly spaced over the width; a width of 500 with 11 nodes gives a gap
                ' of 50.
                NodeGap = .Logic.wave.Width / (NumNodes - 1)
                ' SplashNode is an Integer, so the offset is rounded when stored and rounded again
                ' after the division. With Position.X 100 and gap 50, XPos 237 gives 137, then
                ' 2.74, which rounds to node 3.
                SplashNode = XPos - .Logic.wave.Position.X
                SplashNode /= NodeGap
                If SplashNode < 0 Then SplashNode = 0
                If SplashNode > NumNodes - 1 Then SplashNode = NumNodes - 1

                If DisturbAmount > 0 Then
                    ' Only node 0 is checked: a push in the same direction as a node-0
                    ' displacement beyond 300 is dropped with a console message.
                    If .Logic.wave.CurrentWave(0) > 300 Then
                        Console.WriteLine("Wave too low")
                        Exit Sub
                    End If
                ElseIf DisturbAmount < 0 Then
                    If .Logic.wave.CurrentWave(0) < -300 Then
                        Console.WriteLine("Wave too high")
                        Exit Sub
                    End If
                End If

                ' At either end only one neighbour exists, so only it gets the 80% share; inner
                ' nodes pass it to both sides.
                If SplashNode <= 0 Then
                    .Logic.wave.Disturb(0, DisturbAmount)
                    .Logic.wave.Disturb(1, DisturbAmount * 0.8)
                ElseIf SplashNode >= NumNodes - 1 Then
                    .Logic.wave.Disturb(NumNodes - 1, DisturbAmount)
                    .Logic.wave.Disturb(NumNodes - 2, DisturbAmount * 0.8)
                Else
                    .Logic.wave.Disturb(SplashNode, DisturbAmount)
                    .Logic.wave.Disturb(SplashNode + 1, DisturbAmount * 0.8)
                    .Logic.wave.Disturb(SplashNode - 1, DisturbAmount * 0.8)
                End If
            End With
        Catch ex As Exception
            ' Logs the inputs and working values before rethrowing the exception to the caller;
            ' the first "node" line prints the water index.
            Console.WriteLine(String.Format("node: {0}", index))
            Console.WriteLine(String.Format("xpos: {0}", XPos))
            Console.WriteLine(String.Format("disturbamount: {0}", DisturbAmount))
            Console.WriteLine(String.Format("nodecount: {0}", NumNodes))
            Console.WriteLine(String.Format("node: {0}", SplashNode))
            Console.Out.Flush()
            Throw ex
        End Try


    End Sub

    Private Sub RenderBackground()
        'this renders the background image but repetedly from the camera zero position
        Dim pos, finish As Vector2D
        Dim start, cycles As Vector2D

        'get new position and scale accordingly
        pos = Camera.TranslateVectorScreen(BackgroundPos)
        ' pos is the screen position of the background's origin after camera translation and
        ' scaling by BackgroundScale.
        pos = Camera.ScaleVectorScreen(pos, BackgroundScale)
        'new finish
        finish.X = pos.X + BackgroundWidth
        finish.Y = pos.Y + BackgroundHeight

        'get new start point
        start = Vector2D.Zero

        ' Only the screen size is used as the far corner from here on, replacing the values set
        ' just above.
        finish.X = ScreenWidth
        finish.Y = ScreenHeight
        ' The texture coordinates are measured in image widths and heights from the background
        ' origin. With pos.X -300, width 200 and a screen width of 800, the left edge gets 1.5 and
        ' the right edge 5.5, so four copies span the screen.
        cycles = (start - pos)
        cycles.X /= BackgroundWidth
        cycles.Y /= BackgroundHeight

        Dim cycles2 As Vector2D = (finish - pos)
        cycles2.X /= BackgroundWidth
        cycles2.Y /= BackgroundHeight



        ' One screen-sized quad carries the whole background; coordinates past 1 repeat the image
        ' when the texture address mode wraps.
        Grafix.DrawTexturedBox(start, ScreenWidth, ScreenHeight, cycles, cycles2, BackgroundTex, False)
    End Sub

    Private Sub RenderGraphics()
        Dim pos As Vector2D
        Dim tmp As Graphics_Structure
        For Each tmp In Graphics
            If tmp.IsExpired = False Then
                pos = Camera.TranslateScaleVectorScreen(tmp.Pos, tmp.Scaling)
                ' Pos is the item's top-left corner; adding half the size gives the centre used
                ' for drawing.
                pos += New Vector2D(tmp.Width, tmp.Height) * 0.5
                ' This routine always draws frame 0 and does not check Visible or IsOnScreen;
                ' RenderGraphicsItem does both and uses CurrentFrame and ScaleAnim.
                Grafix.DrawintTexturedBox(pos, tmp.Angle, tmp.Width, tmp.Height, tmp.Frames(0), True)
            End If
        Next tmp
    End Sub

    Private Sub RenderGraphicsItem(ByVal i As Integer)
        With Graphics(i)
            If .IsExpired = False Then
                If .Visible = True Then
                    Dim pos As Vector2D
                    pos = Camera.TranslateScaleVectorScreen(.Pos, .Scaling)
                    pos += New Vector2D(.Width, .Height) * 0.5
                    If IsOnScreen(pos, .Width, .Height) Then Grafix.DrawTexturedBoxint(pos, .ScaleAnim, .Angle, .Width, .Height, .Frames(.CurrentFrame), True)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Rotates each vertex about the origin by a, then translates it by p. The angle is rounded to
    ''' a whole-degree table index, so it is drawn in one-degree steps.
    ''' </summary>
    Private Function TransformVertices(ByVal V() As CustomVertex.TransformedTextured, ByVal p As Vector2D, ByVal a As Single) As CustomVertex.TransformedTextured()
        Dim cosa, sina As Single, angle As Integer
        Dim i As Integer
        ' Cloning keeps each vertex's other fields, such as texture coordinates, while X and Y are
        ' overwritten. Reads come from V, so the rotation never uses values that were already
        ' changed.
        Dim NewV() As CustomVertex.TransformedTextured = CType(V.Clone(), CustomVertex.TransformedTextured())

        'get angle in degrees
        angle = NormaliseAngleDegrees(RadiansToDegrees(a))
        cosa = CosTables(angle)
        sina = SinTables(angle)

        For i = 0 To NewV.Length - 1
            NewV(i).X = V(i).X * cosa - V(i).Y * sina
            NewV(i).Y = V(i).X * sina + V(i).Y * cosa
            NewV(i).X += p.X
            NewV(i).Y += p.Y
        Next i

        Return NewV
    End Function

    Private Function TransformVertices(ByVal V() As CustomVertex.TransformedColored, ByVal p As Vector2D, ByVal a As Single) As CustomVertex.TransformedColored()
        Dim cosa, sina As Single, angle As Integer
        Dim i As Integer
        ' Same as the textured overload; colours are carried over by the clone.
        Dim NewV() As CustomVertex.TransformedColored = CType(V.Clone(), CustomVertex.TransformedColored())

        'get angle in degrees
        angle = NormaliseAngleDegrees(RadiansToDegrees(a))
        cosa = CosTables(angle)
        sina = SinTables(angle)

        For i = 0 To NewV.Length - 1
            NewV(i).X = V(i).X * cosa - V(i).Y * sina
            NewV(i).Y = V(i).X * sina + V(i).Y * cosa
            NewV(i).X += p.X
            NewV(i).Y += p.Y

        Next i

        Return NewV
    End Function

    Private Function TransformVertices(ByVal V() As Vector2D, ByVal p As Vector2D, ByVal a As Single) As Vector2D()
        Dim cosa, sina As Single, angle As Integer
        Dim i As Integer
        ' For plain vectors there are no other fields to keep, so a new array of the same length
        ' is filled.
        Dim NewV(V.Length - 1) As Vector2D

        'get angle in degrees
        angle = NormaliseAngleDegrees(RadiansToDegrees(a))
        cosa = CosTables(angle)
        sina = SinTables(angle)

        For i = 0 To NewV.Length - 1
            NewV(i).X = V(i).X * cosa - V(i).Y * sina
            NewV(i).Y = V(i).X * sina + V(i).Y * cosa
            NewV(i).X += p.X
            NewV(i).Y += p.Y
        Next i

        Return NewV
    End Function
#End Region

    Public Sub Clear()
        'clear any level data
        nObjects = -1
        nChains = -1
        nGraphics = -1
        nJoints = -1
        nSwitches = -1
        nWater = -1
        nPartitions = -1
        nCrystals = -1
        nMotors = -1
        nTimers = -1
        ReDim PhysicsObjects(-1), Graphics(-1), Joints(-1), Switches(-1), Water(-1), Chains(-1), Partitions(-1), Crystals(-1), Motors(-1), Timers(-1)

        Dim i As Integer
        ' Each sound is removed from SoundMan while Sounds still holds its reference; once the
        ' array is emptied those references are gone.
        For i = 0 To nSounds
            SoundMan.Remove_Sound(Sounds(i).ref)
        Next i
        nSounds = -1
        ReDim Sounds(-1)

        ' Resets the current part, drops the effects and clears the completion flag, so a rebuilt
        ' level starts fresh.
        CurrentPart = -1
        Effects = Nothing
        ShowEffects = False

        bLevelComplete = False

    End Sub

    Public Sub ResetLevel()
        ' State and bLoading are set before the rebuild. bLoading is cleared only when
        ' CompileLevel_Edit returns normally, and State is not changed back here.
        State = State_Enum.Loading
        bLoading = True
        ' Clear must run first so that compiling starts from empty arrays with counts of -1.
        Clear()
        CompileLevel_Edit()
        bLoading = False
    End Sub

End Class
