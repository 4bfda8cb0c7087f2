' Runs the editor's timer and switch logic and prepares and draws each frame's layers. Timers and
' switches advance by the frame delta CTime - LTime or test a position, and every trigger goes
' through PerformAction. PerformAction applies each action to the physics engine, motors,
' graphics, sounds or particles. UpdateGraphics advances the animation of graphics that are on
' screen. PrepareRendering fills RenderList, which RenderBackLayer and RenderFrontLayer split at a
' Z of 0.5, so it has to run before them in a frame. The remaining render methods draw editor
' overlays such as switch icons, partitions, vertices and joint positions.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports AdvanceMath
Imports Physics2DDotNet
Imports Physics2DDotNet.Joints
Imports Physics2DDotNet.PhysicsLogics
Imports System.Math

Partial Public Class Level_Editor
#Region " Attributes "
    '---- Renderer and physics
    
    '---- effects
    
    '---- Editor State
    
    '---- time

    '---- Component Items
    Public RenderList() As RenderList_Structure

    '---- editor display

    '---- editor textures
    Private SensorSwitchTex As Integer
    ''' <summary>
    ''' Texture id for the icon RenderSounds draws at each sound's position.
    ''' </summary>
    Private SoundTex As Integer
    ''' <summary>
    ''' Texture id for the 8x8 marker RenderPartitions draws at each partition's spawn point.
    ''' </summary>
    Private LevelStartTex As Integer
#End Region

#Region " Switches & Timers "
    ''' <summary>
    ''' Advances every timer by one frame and runs its actions once its accumulated time reaches
    ''' Interval; loops run to nTimers inclusive, so nTimers is the highest used index.
    ''' </summary>
    Public Sub UpdateTimers()
        Dim t As Single = Me.CTime - Me.LTime

        For n As Integer = 0 To Me.nTimers
            With Me.Timers(n)
                ' Expired or disabled timers are skipped, and an Interval of zero or less means
                ' the timer never fires.
                If Not (.IsExpired) And .Enabled And .Interval > 0 Then

                    .CTime += t

                    ' When the timer fires, each action in its list runs in order.
                    If .CTime >= .Interval Then

                        For Each a As Action_Structure In .Actions
                            Me.PerformAction(a)
                        Next
                        ' The counter is reset to zero rather than reduced by Interval, so any
                        ' overshoot is dropped: with Interval 1.0 and CTime reaching 1.03, the
                        ' next cycle starts from 0, not 0.03.
                        .CTime = 0

                        ' A looping timer with LoopAmount 0 fires forever. With LoopAmount 3 it
                        ' fires three times and is then disabled. A non-looping timer fires once.
                        If .bLoop Then
                            If .LoopAmount > 0 Then
                                .LoopCount += 1
                                If .LoopCount >= .LoopAmount Then
                                    .Enabled = False
                                End If
                            End If
                        Else
                            .Enabled = False
                        End If
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Tests one position against every active switch and fires that switch's actions on edges of
    ''' its Activated flag. pos is only read, never written.
    ''' </summary>
    Private Sub UpdateSwitches(ByRef pos As Vector2D)
        Dim bOk As Boolean
        For n As Integer = 0 To Me.nSwitches
            With Me.Switches(n)
                If .Active And Not (.IsExpired) Then
                    ' bOk is cleared for each switch; Click switches never set it here, so they
                    ' only react through CheckClickSwitches.
                    bOk = False

                    '---- The Old Sensor Switch
                    If .Type = Switch_Type.SensorSwitch Then
                        ' A sensor switch with a Distance of zero or less can never trigger; the
                        ' distance test includes the boundary.
                        If .Distance > 0 Then
                            If GetDistance(pos, .p) <= .Distance Then
                                bOk = True
                            End If
                        End If
                    End If

                    '---- The New Switches
                    If .Type = Switch_Type.AboveLine Then
                        ' The line switches compare a single coordinate against the switch point
                        ' strictly: a point exactly on the line does not count.
                        If pos.Y > .p.Y Then
                            bOk = True
                        End If
                    End If
                    If .Type = Switch_Type.BelowLine Then
                        If pos.Y < .p.Y Then
                            bOk = True
                        End If
                    End If
                    If .Type = Switch_Type.LeftLine Then
                        If pos.X < .p.X Then
                            bOk = True
                        End If
                    End If
                    If .Type = Switch_Type.RightLine Then
                        If pos.X > .p.X Then
                            bOk = True
                        End If
                    End If

                    ' On the first frame the test passes, only OnActivation actions run.
                    ' WhileActivated actions start on the next frame and run every frame after
                    ' that while the test still passes.
                    If bOk Then
                        If .Activated Then
                            For Each a As Switch_Action_Type In .Actions
                                If a.ActivationType = Switch_Activation.WhileActivated Then
                                    PerformAction(a.Action)
                                End If
                            Next
                        Else
                            .Activated = True
                            For Each a As Switch_Action_Type In .Actions
                                If a.ActivationType = Switch_Activation.OnActivation Then
                                    PerformAction(a.Action)
                                End If
                            Next
                        End If
                    Else

                        ' OnDeactivate actions run once, on the first frame the test fails after
                        ' the switch was activated; an inactive switch that keeps failing does
                        ' nothing.
                        If .Activated Then

                            .Activated = False
                            For Each a As Switch_Action_Type In .Actions
                                If a.ActivationType = Switch_Activation.OnDeactivate Then
                                    PerformAction(a.Action)
                                End If
                            Next
                        End If
                    End If
                End If

            End With
        Next
    End Sub
    ''' <summary>
    ''' Same switch test and edge handling as UpdateSwitches, but the switch counts as triggered
    ''' when either of the two positions passes.
    ''' </summary>
    Private Sub UpdateSwitches2(ByRef pos1 As Vector2D, ByRef pos2 As Vector2D)
        Dim bOk As Boolean
        Dim n As Integer
        For n = 0 To Me.nSwitches
            With Me.Switches(n)
                If .Active And Not (.IsExpired) Then
                    bOk = False

                    '---- The Old Sensor Switch
                    If .Type = Switch_Type.SensorSwitch Then
                        If .Distance > 0 Then
                            ' Or evaluates both distances; the switch triggers if either point is
                            ' inside the radius, so the two positions can share one switch.
                            If GetDistance(pos1, .p) <= .Distance Or _
                                    GetDistance(pos2, .p) <= .Distance Then
                                bOk = True
                            End If
                        End If
                    End If

                    '---- The New Switches
                    If .Type = Switch_Type.AboveLine Then
                        If pos1.Y > .p.Y Or pos2.Y > .p.Y Then
                            bOk = True
                        End If
                    End If
                    If .Type = Switch_Type.BelowLine Then
                        If pos1.Y < .p.Y Or pos2.Y < .p.Y Then
                            bOk = True
                        End If
                    End If
                    If .Type = Switch_Type.LeftLine Then
                        If pos1.X < .p.X Or pos2.X < .p.X Then
                            bOk = True
                        End If
                    End If
                    If .Type = Switch_Type.RightLine Then
                        If pos1.X > .p.X Or pos2.X > .p.X Then
                            bOk = True
                        End If
                    End If

                    If bOk Then
                        If .Activated Then
                            For Each a As Switch_Action_Type In .Actions
                                If a.ActivationType = Switch_Activation.WhileActivated Then
                                    PerformAction(a.Action)
                                End If
                            Next
                        Else
                            .Activated = True
                            For Each a As Switch_Action_Type In .Actions
                                If a.ActivationType = Switch_Activation.OnActivation Then
                                    PerformAction(a.Action)
                                End If
                            Next
                        End If
                    Else

                        If .Activated Then

                            .Activated = False
                            For Each a As Switch_Action_Type In .Actions
                                If a.ActivationType = Switch_Activation.OnDeactivate Then
                                    PerformAction(a.Action)
                                End If
                            Next
                        End If
                    End If
                End If

            End With
        Next
    End Sub
    ''' <summary>
    ''' Dispatches one action by ActionType; each branch is a separate If, but only the branch
    ''' matching the single type runs. Because action is ByRef, the SpawnFire branch's writes to Pos
    ''' and Force land in the caller's variable.
    ''' </summary>
    Public Sub PerformAction(ByRef action As Action_Structure)
        Dim PickIndex As Integer
        '------------------------------------------- Delete Item -----------------------------------------------------------
        If action.ActionType = Action_Enum.ExpireItem Then
            Me.DeleteObject(action.Item)
        End If
        '------------------------------------------- Deactivate Item -------------------------------------------------------
        If action.ActionType = Action_Enum.DeactivateItem Then
            ' Deactivation only affects switches; items of other categories are left unchanged.
            If action.Item.Type = Object_Category.Switch Then
                Switches(action.Item.CategoryRef).Active = False
            End If
        End If
        '------------------------------------------- Apply Force On Item ---------------------------------------------------
        If action.ActionType = Action_Enum.ApplyForce Then
            ' Pick_GetPhysicsRef yields -1 when the item has no physics body, and the force is
            ' skipped in that case.
            PickIndex = Pick_GetPhysicsRef(action.Item)
            If PickIndex <> -1 Then
                ' The force is scaled by the frame delta times 1000, so a 0.016 delta applies 16
                ' times Force in that frame.
                PEngine.AddForce(PickIndex, (action.Force * (CTime - LTime) * 1000))
            End If
        End If
        '------------------------------------------- Apply Velocity On Item ---------------------------------------------------
        If action.ActionType = Action_Enum.ApplyVelocity Then
            PickIndex = Pick_GetPhysicsRef(action.Item)
            If PickIndex <> -1 Then
                ' The velocity is replaced outright, not added to the current one.
                PEngine.Velocity(PickIndex) = action.Force
            End If
        End If
        '------------------------------------------- Start Motor -----------------------------------------------------------
        If action.ActionType = Action_Enum.StartMotor Then
            ' CategoryRef is used directly as the motor index with no check of the item's
            ' category.
            Motors(action.Item.CategoryRef).Active = True
        End If
        '------------------------------------------- Stop Motor ------------------------------------------------------------
        If action.ActionType = Action_Enum.StopMotor Then
            Motors(action.Item.CategoryRef).Active = False
            ' A stopped motor on a physics body with infinite mass also has that body's velocity
            ' zeroed, both linear and angular. Bodies with finite mass are left to the physics
            ' engine.
            If Motors(action.Item.CategoryRef).Item.Type = Object_Category.PhysicsObject Then
                If Single.IsInfinity(PEngine.Mass(Pick_GetPhysicsRef(Motors(action.Item.CategoryRef).Item))) Then
                    PEngine.Velocity(Pick_GetPhysicsRef(Motors(action.Item.CategoryRef).Item)) = _
                               New ALVector2D(0, 0, 0)
                End If
            End If
        End If
        '-------------------------------------------------------------------------------------------------------------------
        If action.ActionType = Action_Enum.GraphicSetFrame Then
            ' The frame number travels in Pos.Linear.X; CInt rounds it, so 2.6 becomes frame 3.
            Graphics(action.Item.CategoryRef).CurrentFrame = CInt(action.Pos.Linear.X)
        End If
        '-------------------------------------------------------------------------------------------------------------------
        If action.ActionType = Action_Enum.PlaySound Then
            ' For the three sound actions, CategoryRef is the sound index.
            PlaySound(action.Item.CategoryRef)
        End If
        If action.ActionType = Action_Enum.PauseSound Then
            PauseSound(action.Item.CategoryRef)
        End If
        If action.ActionType = Action_Enum.ResetSound Then
            ResetSound(action.Item.CategoryRef)
        End If
        '-------------------------------------------------------------------------------------------------------------------
        If action.ActionType = Action_Enum.SpawnSparks Then
            ' Sparks spawn at Pos, and their second argument is taken from Force.Linear.X.
            ParticleSparks(action.Pos.Linear, action.Force.Linear.X)
        End If
        '-------------------------------------------------------------------------------------------------------------------
        If action.ActionType = Action_Enum.SpawnFire Then

            ' When an item is attached, fire follows that item's position instead of the stored
            ' Pos. A physics object also passes on half its velocity, so a velocity of (10, -4)
            ' gives (5, -2).
            If action.Item.Type <> Object_Category.none Then
                action.Pos.Linear = GetPos(action.Item)

                If action.Item.Type = Object_Category.PhysicsObject Then
                    action.Force = ObjectVelocity(action.Item.CategoryRef) * 0.5F
                End If
            End If
            ParticleFire(action.Pos.Linear, action.Force.Linear)
        End If
        '-------------------------------------------------------------------------------------------------------------------
        If action.ActionType = Action_Enum.SetPos Then
            Move(action.Item, action.Pos.Linear)
        End If
        '-------------------------------------------------------------------------------------------------------------------
        If action.ActionType = Action_Enum.Explosion Then
            Explosion(action.Pos.Linear)
        End If
        '-------------------------------------------------------------------------------------------------------------------
        If action.ActionType = Action_Enum.ShowGraphic Then
            If action.Item.Type = Object_Category.Graphic Then
                ' Both graphic visibility actions are range-checked to 0..nGraphics, so a bad
                ' reference is ignored rather than indexing out of bounds.
                If action.Item.CategoryRef > -1 And action.Item.CategoryRef <= Me.nGraphics Then
                    Me.Graphics(action.Item.CategoryRef).Visible = True
                End If
            End If
        End If
        If action.ActionType = Action_Enum.HideGraphic Then
            If action.Item.Type = Object_Category.Graphic Then
                If action.Item.CategoryRef > -1 And action.Item.CategoryRef <= Me.nGraphics Then
                    Me.Graphics(action.Item.CategoryRef).Visible = False
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fires the OnActivation actions of every active Click switch whose radius contains the
    ''' clicked point. Activated is never set, so each click inside the radius fires them again.
    ''' </summary>
    Public Sub CheckClickSwitches(ByVal P As Vector2D)
        For n As Integer = 0 To Me.nSwitches
            With Me.Switches(n)
                If .Type = Switch_Type.Click Then
                    If .Active And Not (.IsExpired) Then
                        ' A Distance of zero or less disables the click test.
                        If .Distance > 0 Then
                            If GetDistance(P, .p) <= .Distance Then
                                For Each s As Switch_Action_Type In .Actions
                                    If s.ActivationType = Switch_Activation.OnActivation Then
                                        Me.PerformAction(s.Action)
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End With
        Next
    End Sub
#End Region

#Region " Graphics & Rendering "
    ''' <summary>
    ''' Advances frame, rotation and pulse animation for graphics. Only graphics that pass
    ''' IsOnScreen advance, so off-screen graphics keep their state until they come back into view.
    ''' </summary>
    Public Sub UpdateGraphics()
        For n As Integer = 0 To Me.nGraphics
            With Me.Graphics(n)
                Dim t As Vector2D
                If Not .IsExpired Then
                    ' The screen position takes the graphic's Scaling into account, and adding
                    ' half the size gives the centre point that IsOnScreen expects.
                    t = Camera.TranslateScaleVectorScreen(.Pos, .Scaling)
                    Dim P As Vector2D = t + New Vector2D(.Width, .Height) * 0.5F
                    If Me.IsOnScreen(P, .Width, .Height) Then
                        ' Frames run from 0 to nFrames inclusive and wrap back to 0.
                        If .nFrames > 0 And .Speed > 0 Then
                            .LastTime += Me.CTime - Me.LTime
                            If .LastTime >= .Speed Then
                                .CurrentFrame += 1
                                If .CurrentFrame > .nFrames Then
                                    .CurrentFrame = 0
                                End If
                                ' Subtracting Speed keeps the remainder: with Speed 0.1 and
                                ' LastTime 0.13, one frame advances and 0.03 carries over. At most
                                ' one frame advances per call.
                                .LastTime -= .Speed
                            End If
                        End If
                        If .Velocity.Angular <> 0 Then
                            ' Angle is a whole number of degrees, so each step is rounded: angular
                            ' velocity 90 times delta 0.02 gives 1.8, which becomes 2.
                            .Angle += CInt(.Velocity.Angular * (Me.CTime - Me.LTime))
                            ' Wraps the angle into 0..359, so 365 becomes 5 and -10 becomes 350.
                            While .Angle < 0 Or .Angle > 359
                                If .Angle > 359 Then
                                    .Angle -= 360
                                ElseIf .Angle < 0 Then
                                    .Angle += 360
                                End If
                            End While
                        End If
                        If .Velocity.Linear.X <> 0 Then
                            ' Velocity.Linear.X is the pulse amplitude and Linear.Y its rate.
                            ' ScaleAnim swings between 1 and 1 + X, and ScaleDirection flips at
                            ' each end, so with X = 0.2 it rises to 1.2, clamps and falls back to
                            ' 1.
                            .ScaleAnim += .Velocity.Linear.X * (.Velocity.Linear.Y * _
                                   (Me.CTime - Me.LTime)) * .ScaleDirection
                            If .ScaleAnim > 1 + .Velocity.Linear.X Then
                                .ScaleAnim = 1 + .Velocity.Linear.X
                                .ScaleDirection = -1
                            End If
                            If .ScaleAnim < 1 Then
                                .ScaleAnim = 1
                                .ScaleDirection = 1
                            End If
                        End If
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Builds one entry per graphic, expired ones included, using Scaling as the depth Z and the
    ''' graphic index as Ref.
    ''' </summary>
    Public Function GetGraphicsRenderList() As RenderList_Structure()
        Dim a(Me.nGraphics) As RenderList_Structure
        For n As Integer = 0 To Me.nGraphics
            a(n).Type = RenderList_Type.Graphic
            a(n).Z = Me.Graphics(n).Scaling
            a(n).Ref = n
        Next
        Return a
    End Function
    ''' <summary>
    ''' With effects shown, the effects update first, and their render entries are merged with the
    ''' graphics entries into one sorted list. Otherwise only the graphics are sorted.
    ''' </summary>
    Public Sub PrepareRendering()
        If Me.ShowEffects Then
            Me.Effects.Update()
            Me.RenderList = CombineSortRenderListArray(Me.GetGraphicsRenderList(), Me.Effects.GetRenderList)
        Else
            Me.RenderList = Me.GetGraphicsRenderList()
            SortRenderListArray(Me.RenderList)
        End If
    End Sub
    ''' <summary>
    ''' p is a centre point, and the screen bounds are widened by the object's half-diagonal. A
    ''' 100x60 graphic gives p2 = (50, 30) and d = CInt(58.3) = 58, so its centre may lie 58 pixels
    ''' off any edge and still count as on screen.
    ''' </summary>
    Public Function IsOnScreen(ByVal p As Vector2D, ByVal width As Integer, ByVal height As Integer) As Boolean

        Dim p1 As Vector2D = Vector2D.Zero
        Dim p2 As New Vector2D(CSng(width * 0.5), CSng(height * 0.5))
        Dim d As Integer = CInt(GetDistance(p1, p2))

        If p.X >= -d And p.X <= ScreenWidth + d And _
                p.Y >= -d And p.Y <= ScreenHeight + d Then

            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Draws the background, then every render entry with Z of 0.5 or more. Entries that are not
    ''' graphics are handed to Effects with their Ref.
    ''' </summary>
    Public Sub RenderBackLayer()
        RenderBackground()
        ' render background layer items
        For n As Integer = 0 To Me.RenderList.Length - 1
            If Me.RenderList(n).Z >= 0.5 Then
                If Me.RenderList(n).Type = RenderList_Type.Graphic Then
                    Me.RenderGraphicsItem(Me.RenderList(n).Ref)
                Else
                    Me.Effects.RenderItem(Me.RenderList(n).Ref)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws water and particle graphics, then the render entries with Z below 0.5, then the editor
    ''' overlays chosen by the bRender flags.
    ''' </summary>
    Public Sub RenderFrontLayer()
        Me.RenderWater()
        Me.ParticleGraphics.Render()
        For n As Integer = 0 To Me.RenderList.Length - 1
            If Me.RenderList(n).Z < 0.5 Then
                If Me.RenderList(n).Type = RenderList_Type.Graphic Then
                    Me.RenderGraphicsItem(Me.RenderList(n).Ref)
                Else
                    Me.Effects.RenderItem(Me.RenderList(n).Ref)
                End If
            End If
        Next

        If Me.bRenderSwitches Then
            Me.RenderSwitches()
            Me.RenderMotors()
            Me.RenderPartitions()
            Me.RenderTimers()
            Me.RenderSounds()
        End If
        If Me.bRenderStartFinish Then
            Me.RenderStartFinish()
        End If
        If Me.bRenderVertexes Then
            Me.RenderVertexes()
            Me.RenderInfo()
        End If

        If Me.bRenderJoints Then
            Me.RenderJoints()
        End If
    End Sub
    ''' <summary>
    ''' Draws physics objects, chain joints, chains, crystals and particles.
    ''' </summary>
    Public Sub RenderMiddleLayer()
        Me.RenderObjects()
        Me.RenderChainJoints()

        Me.RenderChains()
        Me.RenderCrystals()
        Me.RenderParticles()
    End Sub
    ''' <summary>
    ''' Draws each live switch's 16x16 icon centred on its point; subtracting 8 from each coordinate
    ''' moves the box corner up and left by half its size.
    ''' </summary>
    Private Sub RenderSwitches()
        Dim t As Vector2D
        For n As Integer = 0 To Me.nSwitches
            If Not Me.Switches(n).IsExpired Then
                t = Me.Camera.TranslateVectorScreen(Me.Switches(n).p)
                t.X -= 8
                t.Y -= 8
                Grafix.DrawTexturedBox(t, 16, 16, Me.SensorSwitchTex, True)

                If Me.Switches(n).Type = Switch_Type.AboveLine Or Me.Switches(n).Type = Switch_Type.BelowLine Then
                    ' Only the Y of the switch point matters for a horizontal line. The camera
                    ' gives its screen Y, and the line is then stretched from x = 0 to ScreenWidth
                    ' so it spans the whole view.
                    Dim v1 As Vector2D = Me.Camera.TranslateVectorScreen(New Vector2D(0, Me.Switches(n).p.Y))
                    Dim v2 As Vector2D = v1
                    v1.X = 0
                    v2.X = ScreenWidth
                    Grafix.DrawLine(v1, v2, LineWidth, Color.LightPink)
                End If
                If Me.Switches(n).Type = Switch_Type.LeftLine Or Me.Switches(n).Type = Switch_Type.RightLine Then
                    ' The vertical case mirrors this, taking the screen X of p.X and spanning y
                    ' from 0 to ScreenHeight.
                    Dim v1 As Vector2D = Me.Camera.TranslateVectorScreen(New Vector2D(Me.Switches(n).p.X, 0))
                    Dim v2 As Vector2D = v1
                    v1.Y = 0
                    v2.Y = ScreenHeight
                    Grafix.DrawLine(v1, v2, LineWidth, Color.LightPink)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Motors reuse the switch icon, centred the same way.
    ''' </summary>
    Private Sub RenderMotors()
        Dim t As Vector2D
        For n As Integer = 0 To Me.nMotors
            If Not Me.Motors(n).IsExpired Then
                t = Me.Camera.TranslateVectorScreen(Me.Motors(n).Pos)
                t.X -= 8 : t.Y -= 8
                Grafix.DrawTexturedBox(t, 16, 16, Me.SensorSwitchTex, True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Timers also reuse the switch icon at their Pos.
    ''' </summary>
    Private Sub RenderTimers()
        Dim t As Vector2D
        For n As Integer = 0 To Me.nTimers
            If Not Me.Timers(n).IsExpired Then
                t = Me.Camera.TranslateVectorScreen(Me.Timers(n).Pos)
                t.X -= 8 : t.Y -= 8
                Grafix.DrawTexturedBox(t, 16, 16, Me.SensorSwitchTex, True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sounds get their own icon, centred on Pos.
    ''' </summary>
    Private Sub RenderSounds()
        Dim t As Vector2D
        For n As Integer = 0 To Me.nSounds
            If Not Me.Sounds(n).IsExpired Then
                t = Me.Camera.TranslateVectorScreen(Me.Sounds(n).Pos)
                t.X -= 8 : t.Y -= 8
                Grafix.DrawTexturedBox(t, 16, 16, Me.SoundTex, True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each live partition is drawn as a translucent box with alpha 122 at Pos, plus a spawn-point
    ''' marker and a label with its index.
    ''' </summary>
    Private Sub RenderPartitions()
        For n As Integer = 0 To Me.nPartitions
            If Not Me.Partitions(n).IsExpired Then
                Me.Grafix.DrawColoredBox(Me.Camera.TranslateVectorScreen( _
                    Me.Partitions(n).Pos), Me.Partitions(n).Width, Me.Partitions(n).Height, _
                    Color.FromArgb(122, Color.AliceBlue))
                Me.Grafix.DrawTexturedBox(Me.Camera.TranslateVectorScreen(Me.Partitions(n).SpawnPoint), _
                        8, 8, Me.LevelStartTex, True)
                Me.Grafix.DrawText("no: " & CStr(n), DX_Grafix.FontSize_Enum.Small, Me.Camera.TranslateVectorScreen( _
                 Me.Partitions(n).Pos), Color.Yellow)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Red points mark each body's vertices. The body's local vertices are moved by its current
    ''' position and angle into world space, then converted to screen space; chains get the same for
    ''' every body.
    ''' </summary>
    Private Sub RenderVertexes()
        Dim v() As Vector2D
        For n As Integer = 0 To Me.nObjects
            If Not Me.PhysicsObjects(n).IsExpired Then
                v = Me.PEngine.GetVertexes(Me.PhysicsObjects(n).PhysicsRef)
                Dim p As Vector2D
                Dim a As Single
                Me.PEngine.GetState(Me.PhysicsObjects(n).PhysicsRef, p, a)
                v = TransformVertices(v, p, a)
                v = Me.Camera.TranslateVectorScreen(v)
                Me.Grafix.DrawPoints(v, 5, Color.Red)
            End If
        Next

        For n As Integer = 0 To Me.nChains
            If Not Me.Chains(n).IsExpired Then
                For j As Integer = 0 To Me.Chains(n).nBodies
                    v = Me.PEngine.GetVertexes(Me.Chains(n).Bodies(j))
                    Dim p As Vector2D
                    Dim a As Single
                    Me.PEngine.GetState(Me.Chains(n).Bodies(j), p, a)
                    v = TransformVertices(v, p, a)
                    v = Me.Camera.TranslateVectorScreen(v)
                    Me.Grafix.DrawPoints(v, 5, Color.Red)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes each live physics object's grid spacing as a label at the object's screen position.
    ''' </summary>
    Private Sub RenderInfo()
        For n As Integer = 0 To Me.nObjects
            If Not Me.PhysicsObjects(n).IsExpired Then
                Dim g As Single = Me.PEngine.GetGridSpacing(Me.PhysicsObjects(n).PhysicsRef)
                Dim p As Vector2D = Me.PEngine.GetPos(Me.PhysicsObjects(n).PhysicsRef)
                p = Me.Camera.TranslateVectorScreen(p)
                Me.Grafix.DrawText(String.Format("grid : {0}", g), DX_Grafix.FontSize_Enum.Small, p, Color.Yellow)
            End If
        Next

        For n As Integer = 0 To Me.nChains
            If Not Me.Chains(n).IsExpired Then
                For j As Integer = 0 To Me.Chains(n).nBodies
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws each live chain joint as a textured strip between its two bodies' positions, as wide
    ''' as the chain. Chains with JointTex -1 and joints whose lifetime has expired are skipped.
    ''' </summary>
    Private Sub RenderChainJoints()
        Dim t As Vector2D
        Dim t1 As Vector2D
        Dim t2 As Vector2D
        For n As Integer = 0 To Me.nChains
            With Me.Chains(n)
                If Not .IsExpired Then
                    If Not .JointTex = -1 Then
                        For j As Integer = 0 To .nJoints
                            If Not .Joints(j).j.Lifetime.IsExpired Then
                                t = .Joints(j).j.Bodies(0).State.Position.Linear
                                t1 = .Joints(j).j.Bodies(1).State.Position.Linear
                                t2 = GetMidPoint(t, t1)
                                t = Me.Camera.TranslateVectorScreen(t)
                                t1 = Me.Camera.TranslateVectorScreen(t1)
                                t2 = Me.Camera.TranslateVectorScreen(t2)
                                Me.Grafix.DrawTexturedBoxLine(t, t1, CInt(.Width), .JointTex, True)
                            End If
                        Next
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Returns a world position to mark a joint. Two-body hinges use the midpoint of the two anchor
    ''' points, each body position plus its vR offset. Fixed hinges use Anchor, and angle joints use
    ''' the first body's position. Joint types not listed leave r at its default value.
    ''' </summary>
    Private Function GetJointPosition(ByVal n As Integer) As Vector2D
        Dim r As Vector2D
        If Me.Joints(n).Type = Joint_Enum.Hinge Then
            With CType(Me.Joints(n).J, HingeJoint)
                Dim t As Vector2D = Vector2D.Add(.Bodies(0).State.Position.Linear, .vR1)
                Dim t2 As Vector2D = Vector2D.Add(.Bodies(1).State.Position.Linear, .vR2)
                r = Vector2D.Add(t2, t) * 0.5F
            End With
        ElseIf Me.Joints(n).Type = Joint_Enum.StiffHinge Then
            With CType(Me.Joints(n).J, StiffHingeJoint)
                Dim t As Vector2D = Vector2D.Add(.Bodies(0).State.Position.Linear, .vR1)
                Dim t2 As Vector2D = Vector2D.Add(.Bodies(1).State.Position.Linear, .vR2)
                r = Vector2D.Add(t2, t) * 0.5F
            End With
        ElseIf Me.Joints(n).Type = Joint_Enum.FixedHinge Then
            With CType(Me.Joints(n).J, FixedHingeJoint)
                r = .Anchor
            End With
        ElseIf Me.Joints(n).Type = Joint_Enum.Angle Then
            With CType(Me.Joints(n).J, AngleJoint)
                r = .Bodies(0).State.Position.Linear
            End With
        ElseIf Me.Joints(n).Type = Joint_Enum.FixedAngle Then
            With CType(Me.Joints(n).J, FixedAngleJoint)
                Dim t As Vector2D = .Bodies(0).State.Position.Linear
                ' The point sits 50 units from the body along the joint's angle. The angle is
                ' converted from radians to degrees and normalised so it can index the lookup
                ' tables.
                t.X += 50 * CosTables(NormaliseAngleDegrees(RadiansToDegrees(.Angle)))
                t.Y += 50 * SinTables(NormaliseAngleDegrees(RadiansToDegrees(.Angle)))
                r = t
            End With
        End If
        Return r
    End Function
#End Region
End Class
