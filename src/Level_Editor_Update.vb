' Runs the per-frame game logic of a level once play has started: water bodies, motors, particles,
' 3D sound panning and volume, checkpoint partitions and the finish test. Update (one player) or
' Update2Player (two players) is the entry point; it only does work after StartGame has set State
' to Running and while the physics engine reports it is running. CTime and LTime hold the timer
' values of the current and previous call, and their difference is the frame time used by the
' water waves, motor forces and graphic particles. Water entries and physics objects are addressed
' by index from 0 up to nWater and nObjects inclusive.
Imports Physics2DDotNet
Imports AdvanceMath
Imports AdvanceMath.Geometry2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text

Partial Public Class Level_Editor
    ''' <summary>
    ''' Holds sprite-only effects such as the flames from ParticleFire; it is advanced by the frame
    ''' time in Update and Update2Player.
    ''' </summary>
    Private ParticleGraphics As ParticleGraphicsEffects
    ''' <summary>
    ''' CTime is read from HiResTimer at the start of each Update call and copied into LTime at its
    ''' end, so CTime - LTime is always the time since the previous call.
    ''' </summary>
    Private CTime, LTime As Single
    ''' <summary>
    ''' Read by the update loops to decide whether to resume sounds (engine running) or pause them
    ''' (engine stopped).
    ''' </summary>
    Private SoundsPaused As Boolean
    ''' <summary>
    ''' Sound handle passed to SoundMan whenever the one-player checkpoint index advances.
    ''' </summary>
    Private TwinkleSound1 As Integer
    ''' <summary>
    ''' Raised at most once per level, because bLevelComplete is checked before raising and is set
    ''' afterwards.
    ''' </summary>
    Public Event OnLevelComplete As OnLevelCompleteEventHandler
    ''' <summary>
    ''' Valid indices run from 0 to nWater inclusive. An out-of-range index only logs to the
    ''' console; the getter then returns Nothing, which becomes 0 for a Single. The other wave
    ''' properties below follow the same pattern.
    ''' </summary>
    Public Property Water_waveFrequency(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.wave.Frequency
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nWater Then
                Water(n).Logic.wave.Frequency = value
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
            End If
        End Set
    End Property
    Public Property Water_waveDampening(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.wave.DampingCoefficient
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nWater Then
                Water(n).Logic.wave.DampingCoefficient = value
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
            End If
        End Set
    End Property
    Public Property Water_waveNodeCount(ByVal n As Integer) As Integer
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.wave.NodeCount
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
                Return Nothing
            End If
        End Get
        Set(ByVal value As Integer)
            ' Unlike the other setters, this one reinitialises the wave after the change, because
            ' the node count sets how many nodes the wave simulates.
            If n > -1 And n <= nWater Then
                ' Initialize only runs when the count really changes, so assigning the current
                ' count again leaves the running wave as it is.
                If Water(n).Logic.wave.NodeCount <> value Then
                    Water(n).Logic.wave.NodeCount = value
                    Water(n).Logic.wave.Initialize()
                End If
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
            End If
        End Set
    End Property
    Public Property Water_wavegenMin(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.wave.WaveGeneratorMin
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nWater Then
                Water(n).Logic.wave.WaveGeneratorMin = value
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
            End If
        End Set
    End Property
    Public Property Water_wavegenMax(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.wave.WaveGeneratorMax
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nWater Then
                Water(n).Logic.wave.WaveGeneratorMax = value
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
            End If
        End Set
    End Property
    Public Property Water_wavegenStep(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.wave.WaveGeneratorStep
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nWater Then
                Water(n).Logic.wave.WaveGeneratorStep = value
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.WaterFluidVelocity : Object({0})", n))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Checks the water entries in index order and returns True on the first wave that contains the
    ''' point. Expired status is not checked here.
    ''' </summary>
    Public Function IsInWater(ByRef P As Vector2D) As Boolean
        For i As Integer = 0 To nWater
            If Water(i).Logic.wave.Contains(P) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the index of the first non-expired water that has at least one of the object's
    ''' vertices inside it, or -1 if there is none. When a match is found, Verts is replaced with
    ''' the submerged vertices in world coordinates. Otherwise the caller's list is left unchanged.
    ''' A bad object index throws, whereas the property accessors above only log.
    ''' </summary>
    Public Function IsObjectInWater(ByVal index As Integer, ByRef Verts As List(Of Vector2D)) As Integer
        If index < 0 Or index > nObjects Then
            Throw New IndexOutOfRangeException
        End If
        Dim Verts2 As New List(Of Vector2D)
        Dim wave As WaveController
        Dim FinalPos As Vector2D
        Dim TransMatrix As Matrix2x3
        Dim rect As BoundingRectangle
        Dim tmpVerts() As Vector2D
        For n As Integer = 0 To nWater
            If Not Water(n).IsExpired Then
                wave = Water(n).Logic.wave
                ' The bounding-rectangle test is a cheap first filter, so the per-vertex transform
                ' and Contains check run only for waters that overlap the body's bounds.
                rect = PEngine.GetBoundingRect(PhysicsObjects(index).PhysicsRef)
                If wave.Intersect(rect) Then
                    tmpVerts = PEngine.GetVertexes(PhysicsObjects(index).PhysicsRef)
                    ' The vertices from GetVertexes are in body space, so each one is multiplied
                    ' by the body-to-world matrix before being tested against the wave, which
                    ' works in world space.
                    PEngine.GetMatrix_ToWorld(PhysicsObjects(index).PhysicsRef, TransMatrix)
                    For Each p As Vector2D In tmpVerts
                        FinalPos = TransMatrix * p
                        If wave.Contains(FinalPos) Then
                            Verts2.Add(FinalPos)
                        End If
                    Next
                End If
                ' A rectangle overlap can still leave every vertex outside the wave (for example,
                ' a corner just past the surface line); in that case the search moves on to the
                ' next water.
                If Verts2.Count > 0 Then
                    Verts = Verts2
                    Return n
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same search as the single-argument overload. WaterIndex is written only on a hit, so on
    ''' False it keeps whatever value the caller passed in.
    ''' </summary>
    Public Function IsInWater(ByRef P As Vector2D, ByRef WaterIndex As Integer) As Boolean
        For i As Integer = 0 To nWater
            If Water(i).Logic.wave.Contains(P) Then
                WaterIndex = i
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Rectangle overload: the first water whose wave intersects the rectangle wins, in index
    ''' order.
    ''' </summary>
    Public Function IsInWater(ByRef rect As BoundingRectangle, ByRef WaterIndex As Integer) As Boolean
        For i As Integer = 0 To nWater
            If Water(i).Logic.wave.Intersect(rect) Then
                WaterIndex = i
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Locks the body in the physics engine and marks the object Fixed. Fixed objects are skipped
    ''' by UpdateWater, so they no longer splash or disturb waves.
    ''' </summary>
    Public Sub LockObjectPosition(ByVal n As Integer)
        If n > -1 And n <= nObjects Then
            PEngine.Body_LockPosition(PhysicsObjects(n).PhysicsRef)
            PhysicsObjects(n).Fixed = True
        Else
            Console.WriteLine(String.Format("Error : Level_Editor.LockObjectPosition : Object({0})", n))
        End If
    End Sub
    ''' <summary>
    ''' Resolves any pick (not only physics objects) to its engine body through Pick_GetPhysicsRef;
    ''' -1 means no body. The Fixed flag exists only on PhysicsObjects entries, so it is set only
    ''' for that category.
    ''' </summary>
    Public Sub LockPosition(ByVal n As Pick_Structure)
        Dim index As Integer = Pick_GetPhysicsRef(n)
        If index <> -1 Then
            PEngine.Body_LockPosition(index)
            If n.Type = Object_Category.PhysicsObject Then
                PhysicsObjects(n.CategoryRef).Fixed = True
            End If
        Else
            Console.WriteLine(String.Format("Error : Level_Editor.LockOosition : Object({0})", n))
        End If
    End Sub
    ''' <summary>
    ''' Must be called before Update does anything: both update loops return without work unless
    ''' State is Running.
    ''' </summary>
    Public Sub StartGame()
        PEngine.Physics_Begin()
        State = State_Enum.Running
    End Sub
    ''' <summary>
    ''' Pos is the player position used for the finish, switch and checkpoint tests. The order
    ''' matters in part: UpdateWater runs after UpdateParticles and finishes by advancing the waves,
    ''' and ParticleGraphics is advanced last with the same frame time.
    ''' </summary>
    Public Sub Update(ByRef Pos As Vector2D)
        CTime = HiResTimer.GetTime
        If State = State_Enum.Running Then
            If PEngine.Running Then
                UpdateLevelComplete(Pos)
                UpdateSwitches(Pos)
                UpdateMotors()
                UpdateGraphics()
                UpdateParticles()
                UpdateWater()
                UpdatePartitions(Pos)
                UpdateTimers()
                UpdateSounds()
                ' Sounds are resumed only while the flag says they are paused, and paused (below)
                ' only while it says they are not, so each transition triggers a single call.
                If SoundsPaused Then
                    Sounds_ResumeAll()
                End If
                ParticleGraphics.Update(CTime - LTime)
            Else
                If SoundsPaused = False Then
                    Sounds_PauseAll()
                End If
            End If
        End If
        ' LTime is updated on every call, even while stopped or paused. This way the first running
        ' frame after a pause gets a one-frame delta instead of the whole paused span.
        LTime = CTime
    End Sub
    ''' <summary>
    ''' Two-player counterpart of Update, with the same step order. Finish, switch and partition
    ''' checks take both player positions.
    ''' </summary>
    Public Sub Update2Player(ByRef Pos1 As Vector2D, ByRef Pos2 As Vector2D)
        CTime = HiResTimer.GetTime
        If State = State_Enum.Running Then
            If PEngine.Running Then
                UpdateLevelComplete2Player(Pos1, Pos2)
                UpdateSwitches2(Pos1, Pos2)
                UpdateMotors()
                UpdateGraphics()
                UpdateParticles()
                UpdateWater()
                UpdatePartitions2(Pos1, Pos2)
                UpdateTimers()
                UpdateSounds()
                If SoundsPaused Then
                   Sounds_ResumeAll()
                End If
                ParticleGraphics.Update(CTime - LTime)
            Else
                If SoundsPaused = False Then
                    Sounds_PauseAll()
                End If
            End If
        End If
        LTime = CTime
    End Sub
    ''' <summary>
    ''' For each live 3D sound, the listener is the screen centre (Camera.Pos shifted by half the
    ''' screen size). A sound attached to an item first follows that item's position. Pan comes from
    ''' the sound's horizontal screen offset and volume falls off linearly with distance. Sounds
    ''' farther than one screen width are muted. Non-3D sounds are left untouched.
    ''' </summary>
    Public Sub UpdateSounds()
        Dim PXScreen, PYScreen As Integer
        Dim dist, C As Single
        Dim CPos, SoundPos As Vector2D
        ' These halves are Integers, so an odd screen size is rounded on assignment.
        PXScreen = GlobalMod.ScreenWidth / 2
        PYScreen = GlobalMod.ScreenHeight / 2
        For n As Integer = 0 To nSounds
            With Sounds(n)
                If Not .IsExpired Then
                    If .b3D Then
                        If Not .Item.Type = Object_Category.none Then
                            .Pos = GetPos(.Item)
                        End If
                        CPos = Camera.Pos
                        CPos.X += PXScreen
                        CPos.Y += PYScreen
                        dist = GlobalMod.GetDistance(CPos, .Pos)
                        If dist <= GlobalMod.ScreenWidth Then
                            SoundPos = Camera.TranslateVectorScreen(.Pos)
                            ' C is the sound's screen X relative to the centre. With an 800-wide
                            ' screen, PXScreen is 400. A sound at screen X 600 gives C = 200 and
                            ' pan 200/400 = 0.5; anything off the left or right edge is clamped to
                            ' -1 or 1.
                            C = SoundPos.X - PXScreen
                            If C < -PXScreen Then
                                SoundMan.SetPan(.ref, -1)
                            ElseIf C > PXScreen Then
                                SoundMan.SetPan(.ref, 1)
                            Else
                                SoundMan.SetPan(.ref, C / PXScreen)
                            End If
                            ' Linear falloff scaled by the sound's own volume. With width 800, a
                            ' distance of 200 gives 1 - 0.25 = 0.75, times Vol. At a distance
                            ' equal to the width it reaches 0.
                            dist = dist / GlobalMod.ScreenWidth
                            dist = 1 - dist
                            dist *= .Vol
                            SoundMan.SetVolume(.ref, dist)
                        Else
                            SoundMan.SetVolume(.ref, 0)
                        End If
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' CurrentPart only ever increases: a partition counts only if its index is higher than the
    ''' current one, so revisiting an earlier partition changes nothing. Partitions are scanned in
    ''' ascending order, so overlapping ones can advance the index several times in one call, and
    ''' the twinkle sound restarts each time.
    ''' </summary>
    Public Sub UpdatePartitions(ByVal pos As Vector2D)
        For i As Integer = 0 To (nPartitions)
            If IsInRect(pos, Partitions(i).Pos, Partitions(i).Width, Partitions(i).Height) Then
                If i > CurrentPart Then
                    CurrentPart = i
                    SoundMan.Restart(TwinkleSound1)
                    SoundMan.Play(TwinkleSound1)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Either player standing in a partition advances CurrentPart. Unlike the one-player version,
    ''' no sound is played here.
    ''' </summary>
    Public Sub UpdatePartitions2(ByVal pos1 As Vector2D, ByVal pos2 As Vector2D)
        For i As Integer = 0 To (nPartitions)
            If IsInRect(pos1, Partitions(i).Pos, Partitions(i).Width, Partitions(i).Height) Or _
            IsInRect(pos2, Partitions(i).Pos, Partitions(i).Width, Partitions(i).Height) Then
                If i > CurrentPart Then
                    CurrentPart = i
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Only non-fixed objects whose bounds are on screen are tested. A splash and wave disturbance
    ''' happen only on the transition from not-in-water to in-water, tracked by the InWater flag, so
    ''' an object resting in water does not keep splashing. After the object pass, every water
    ''' entry's wave is advanced by the frame time.
    ''' </summary>
    Public Sub UpdateWater()
        Dim Verts As New List(Of Vector2D)
        Dim Vel As ALVector2D
        Dim Index As Integer
        Dim Pos As Vector2D
        Dim Vel2 As Vector2D
        Dim VVel As Single
        For n As Integer = 0 To nObjects
            If PhysicsObjects(n).Fixed = False Then
                Pos = PEngine.GetPos(PhysicsObjects(n).PhysicsRef)
                If IsOnScreen(Camera.TranslateVectorScreen(Pos), PhysicsObjects(n).Width, PhysicsObjects(n).Height) Then
                    ' Verts is only read when a water index is returned, and in that case
                    ' IsObjectInWater has just replaced it with this object's submerged vertices.
                    Index = IsObjectInWater(n, Verts)
                    If Index <> -1 Then
                        If PhysicsObjects(n).InWater = False Then
                            PhysicsObjects(n).InWater = True
                            Vel = PEngine.Velocity(PhysicsObjects(n).PhysicsRef)
                            Vel2 = Vel.Linear
                            ' The splash is placed at the object's X but at the water's P1.Y, so
                            ' it starts on the water line rather than at the body centre.
                            Pos.Y = Water(Index).P1.Y
                            Call ParticleSplash(Pos, Vel2)
                            VVel = Vel2.Y
                            For Each p As Vector2D In Verts
                                Vel2 = PEngine.GetVelocityAtWorldPoint(PhysicsObjects(n).PhysicsRef, p)
                                ' The mass appears in both numerator and denominator, so the
                                ' disturbance equals the vertex's vertical velocity divided by
                                ' 100. For example, a vertex moving at 300 pushes the wave at its
                                ' X by 3.
                                Water(Index).Logic.wave.DisturbX(p.X, Vel2.Y * PEngine.Mass(PhysicsObjects(n).PhysicsRef) / (100.0F * PEngine.Mass(PhysicsObjects(n).PhysicsRef)))
                            Next
                        End If
                    Else
                        If PhysicsObjects(n).InWater = True Then
                            PhysicsObjects(n).InWater = False
                        End If
                    End If
                End If
            End If
        Next
        For c As Integer = 0 To nWater
            Water(c).Logic.wave.Update(CTime - LTime)
        Next
    End Sub
    ''' <summary>
    ''' Emits ten spark particles, each in a random whole-degree direction from 0 to 359 at the
    ''' given speed. They use the ignorer for the FixedStruc collision group.
    ''' </summary>
    Private Sub ParticleSparks(ByVal pos As Vector2D, ByVal Velocity As Single)
        Dim tmp As Integer
        Dim Vel As ALVector2D
        Call Randomize()
        For i As Integer = 0 To 9
            tmp = CInt(Rnd() * 359 + 0)
            Vel.Linear = GlobalMod.GetPointAtAngleFromPoint_Degrees(Vector2D.Zero, tmp, Velocity)
            PEngine.AddParticle(pos, Vel, 0.2F, "spark", CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.FixedStruc), 1.0F, False)
        Next
    End Sub
    ''' <summary>
    ''' Fire is drawn sprites, not physics particles: five flames from the two fire textures leave
    ''' pos with vel plus a random upward drift, swaying, shrinking and fading over one second.
    ''' </summary>
    Private Sub ParticleFire(ByVal pos As Vector2D, ByVal vel As Vector2D)
        Dim Part As ParticleGraphicsEffects.Particle_Graphics_Structure
        Call Randomize()
        For i As Integer = 0 To 4
            Part = New ParticleGraphicsEffects.Particle_Graphics_Structure
            Part.Pos = pos
            Part.Width = 16 : Part.Height = 16
            ' The flame velocity adds -20..20 to X and -60..-100 to Y on top of vel. Angular speed
            ' is -45..45.
            Part.Velocity.Linear = vel + New Vector2D(Rnd() * 40 - 20, -60 - Rnd() * 40)
            Part.Velocity.Angular = Rnd() * 90 - 45
            Part.VWave.Linear = New Vector2D(1, 0)
            Part.WaveScale = 2 : Part.WaveSpeed = 1
            If Rnd() < 0.5 Then Part.Frames = New Integer() {FireTex1} Else Part.Frames = New Integer() {FireTex2}
            Part.Lifetime = 1
            Part.Visible = True
            Part.Scale1 = 1 : Part.Scale2 = 0.3
            Part.Fade1 = 1 : Part.Fade2 = 0
            Part.Level = 1
            ParticleGraphics.AddGraphic(Part)
        Next
    End Sub
    Private SplashSound As Integer
    ''' <summary>
    ''' Emits up to ten water droplets and plays the splash sound. Entries slower than 200 exit
    ''' before any particle or sound, so gentle entries are silent. Speeds above 1000 are capped at
    ''' 1000.
    ''' </summary>
    Private Sub ParticleSplash(ByVal p As Vector2D, ByVal v As Vector2D)
        Dim tmp As Integer
        Dim tmpVel As Single
        Dim Vel As ALVector2D
        Dim tmpType As Integer
        Call Randomize()
        For i As Integer = 0 To 9
            ' The speed is the length of v. It is recomputed on each pass but is the same every
            ' time, so the 200 check either exits on the first pass or never does.
            tmpVel = GlobalMod.GetDistance(Vector2D.Zero, v)
            If tmpVel < 200 Then
                Exit Sub
            ElseIf tmpVel > 1000 Then
                tmpVel = 1000
            End If
            ' Directions are whole degrees from 181 to 355. CInt rounds, so the ends of that range
            ' come up about half as often as the values between them.
            tmp = CInt(Rnd() * 174 + 181)
            ' CInt(Rnd() + 1) rounds to 1 or 2, giving the tags "water1" and "water2".
            ' UpdateParticles looks for exactly these tags to remove droplets that fall back into
            ' water.
            tmpType = CInt(Rnd() * 1 + 1)
            Vel.Linear = GlobalMod.GetPointAtAngleFromPoint_Degrees(Vector2D.Zero, tmp, tmpVel)
            PEngine.AddParticle(p, Vel, 0.2F, "water" & tmpType, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.IgnoresPlayer), 1.0F, True)
        Next
        SoundMan.Restart(SplashSound)
        SoundMan.Play(SplashSound)
    End Sub
    Public Sub Explosion(ByVal pos As Vector2D)
        PEngine.eXplosion(pos, Vector2D.Zero, 1000000, 1, 50, 1)
    End Sub
    ''' <summary>
    ''' Steps the engine's particles first, then expires any water droplet whose position now lies
    ''' inside a water body, so splash drops vanish into the surface. With an empty collection,
    ''' count is -1 and the loop does not run.
    ''' </summary>
    Public Sub UpdateParticles()
        Dim count As Integer
        Dim part As Body
        Dim [type] As String
        PEngine.UpdateParticles()
        With PEngine.ParticleCollection
            count = .Count - 1
            For n As Integer = 0 To count
                part = .Item(n)
                [type] = part.Tag
                If [type] = "water1" Or [type] = "water2" Then
                    If IsInWater(part.State.Position.Linear) Then
                        part.Lifetime.IsExpired = True
                    End If
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' Each motor is copied out of Motors, changed, and written back at the end of the loop body,
    ''' so changes to Reversed are stored in the array. Bodies with infinite mass are driven by
    ''' setting their velocity directly to the motor's force. Other bodies get the force scaled by
    ''' frame time and capped by MinV/MaxV. In both cases, B1 and B2 are the lower and upper
    ''' position or angle limits. Going past B1 clears Reversed and going past B2 sets it when
    ''' OnReachLimit is ReverseForce. With PerformActions, every action runs on each frame the body
    ''' stays past a limit.
    ''' </summary>
    Private Sub UpdateMotors()
        Dim force As ALVector2D
        Dim State As ALVector2D
        Dim Velocity As ALVector2D
        Dim tmpMotor As Motor_Structure
        For c As Integer = 0 To nMotors
            tmpMotor = Motors(c)
            With tmpMotor
                If Not .IsExpired Then
                    If .Active Then
                        ' State and Velocity are read before this frame's push, so the limit
                        ' checks below use the position at the start of the frame.
                        State = PEngine.GetState(Pick_GetPhysicsRef(.Item))
                        Velocity = PEngine.Velocity(Pick_GetPhysicsRef(.Item))
                        ' An infinite mass means a body that forces cannot move, so it is moved as
                        ' a kinematic body by assigning the velocity outright.
                        If Single.IsInfinity(PEngine.GetMass(Pick_GetPhysicsRef(.Item))) Then
                            force = .Force
                            ' Reversed flips both the linear and angular parts of the force.
                            If .Reversed Then force *= -1
                            PEngine.Velocity(Pick_GetPhysicsRef(.Item)) = force
                            ' The limit checks only run when the two bounds differ. Each axis is
                            ' tested only if the force is non-zero on it and that axis has a real
                            ' range (B1 differs from B2).
                            If Not .B1 = .B2 Then
                                ' A Single used as a condition is True when it is non-zero, so an
                                ' axis the motor does not push on never triggers its limits.
                                If force.Linear.X Then
                                    If .B1.Linear.X <> .B2.Linear.X Then
                                        If State.Linear.X < .B1.Linear.X Then
                                            If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = False
                                            If .OnReachLimit = Motor_Enum.PerformActions Then
                                                For n As Integer = 0 To .nActions
                                                    Action_Perform(.Actions(n))
                                                Next
                                            End If
                                        End If
                                        If State.Linear.X > .B2.Linear.X Then
                                            If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = True
                                            If .OnReachLimit = Motor_Enum.PerformActions Then
                                                For n As Integer = 0 To .nActions
                                                    Action_Perform(.Actions(n))
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                                If force.Linear.Y Then
                                    If .B1.Linear.Y <> .B2.Linear.Y Then
                                        If State.Linear.Y < .B1.Linear.Y Then
                                            If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = False
                                            If .OnReachLimit = Motor_Enum.PerformActions Then
                                                For n As Integer = 0 To .nActions
                                                    Action_Perform(.Actions(n))
                                                Next
                                            End If
                                        End If
                                        If State.Linear.Y > .B2.Linear.Y Then
                                            If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = True
                                            If .OnReachLimit = Motor_Enum.PerformActions Then
                                                For n As Integer = 0 To .nActions
                                                    Action_Perform(.Actions(n))
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                                If force.Angular Then
                                    If .B1.Angular <> .B2.Angular Then
                                        ' Both sides are converted with the same function, so the
                                        ' comparison gives the same order as comparing the radian
                                        ' values directly.
                                        If GlobalMod.RadiansToDegrees(State.Angular) < GlobalMod.RadiansToDegrees(.B1.Angular) Then
                                            If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = False
                                            If .OnReachLimit = Motor_Enum.PerformActions Then
                                                For n As Integer = 0 To .nActions
                                                    Action_Perform(.Actions(n))
                                                Next
                                            End If
                                        End If
                                        If GlobalMod.RadiansToDegrees(State.Angular) > GlobalMod.RadiansToDegrees(.B2.Angular) Then
                                            If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = True
                                            If .OnReachLimit = Motor_Enum.PerformActions Then
                                                For n As Integer = 0 To .nActions
                                                    Action_Perform(.Actions(n))
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' tmpforce starts at zero on every axis, so an axis that is already at
                            ' its speed cap, or has no force, receives no push this frame.
                            Dim tmpforce As ALVector2D
                            force = .Force
                            If .Reversed Then force *= -1
                            ' A positive force applies only while the velocity is below MaxV, and
                            ' a negative one only while it is above MinV. For example, force X =
                            ' 500 with a 0.02 s frame and velocity under MaxV.X adds 10.
                            If force.Angular > 0 Then
                                If Velocity.Angular < .MaxV.Angular Then
                                    tmpforce.Angular = force.Angular * (CTime - LTime)
                                End If
                            ElseIf force.Angular < 0 Then
                                If Velocity.Angular > .MinV.Angular Then
                                    tmpforce.Angular = force.Angular * (CTime - LTime)
                                End If
                            End If
                            If force.Linear.X > 0 Then
                                If Velocity.Linear.X < .MaxV.Linear.X Then
                                    tmpforce.Linear.X = force.Linear.X * (CTime - LTime)
                                End If
                            ElseIf force.Linear.X < 0 Then
                                If Velocity.Linear.X > .MinV.Linear.X Then
                                    tmpforce.Linear.X = force.Linear.X * (CTime - LTime)
                                End If
                            End If
                            If force.Linear.Y > 0 Then
                                If Velocity.Linear.Y < .MaxV.Linear.Y Then
                                    tmpforce.Linear.Y = force.Linear.Y * (CTime - LTime)
                                End If
                            ElseIf force.Linear.Y < 0 Then
                                If Velocity.Linear.Y > .MinV.Linear.Y Then
                                    tmpforce.Linear.Y = force.Linear.Y * (CTime - LTime)
                                End If
                            End If
                            ' The force is applied before the limit checks, but those checks use
                            ' the State read at the top, so a crossing is noticed one frame after
                            ' it happens.
                            PEngine.AddForce(Pick_GetPhysicsRef(.Item), tmpforce)
                            ' For driven bodies, every axis with a non-empty range is checked
                            ' against its limits, whether or not the force acts on it.
                            If Not .B1 = .B2 Then
                                If .B1.Angular <> .B2.Angular Then
                                    If GlobalMod.RadiansToDegrees(State.Angular) < GlobalMod.RadiansToDegrees(.B1.Angular) Then
                                        If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = False
                                        If .OnReachLimit = Motor_Enum.PerformActions Then
                                            For n As Integer = 0 To .nActions
                                                Action_Perform(.Actions(n))
                                            Next
                                        End If
                                    End If
                                    If GlobalMod.RadiansToDegrees(State.Angular) > GlobalMod.RadiansToDegrees(.B2.Angular) Then
                                        If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = True
                                        If .OnReachLimit = Motor_Enum.PerformActions Then
                                            For n As Integer = 0 To .nActions
                                                Action_Perform(.Actions(n))
                                            Next
                                        End If
                                    End If
                                End If
                                If .B1.Linear.X <> .B2.Linear.X Then
                                    If State.Linear.X < .B1.Linear.X Then
                                        If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = False
                                        If .OnReachLimit = Motor_Enum.PerformActions Then
                                            For n As Integer = 0 To .nActions
                                                Action_Perform(.Actions(n))
                                            Next
                                        End If
                                    End If
                                    If State.Linear.X > .B2.Linear.X Then
                                        If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = True
                                        If .OnReachLimit = Motor_Enum.PerformActions Then
                                            For n As Integer = 0 To .nActions
                                                Action_Perform(.Actions(n))
                                            Next
                                        End If
                                    End If
                                End If
                                If .B1.Linear.Y <> .B2.Linear.Y Then
                                    If State.Linear.Y < .B1.Linear.Y Then
                                        If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = False
                                        If .OnReachLimit = Motor_Enum.PerformActions Then
                                            For n As Integer = 0 To .nActions
                                                Action_Perform(.Actions(n))
                                            Next
                                        End If
                                    End If
                                    If State.Linear.Y > .B2.Linear.Y Then
                                        If .OnReachLimit = Motor_Enum.ReverseForce Then .Reversed = True
                                        If .OnReachLimit = Motor_Enum.PerformActions Then
                                            For n As Integer = 0 To .nActions
                                                Action_Perform(.Actions(n))
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End With
            ' This write-back is what keeps the Reversed change made inside the With block.
            Motors(c) = tmpMotor
        Next
    End Sub
    ''' <summary>
    ''' The level is complete when the player comes within 40 units of LevelFinish1. bLevelComplete
    ''' stays True afterwards, so the event fires only once.
    ''' </summary>
    Private Sub UpdateLevelComplete(ByRef pos As Vector2D)
        If GlobalMod.GetDistance(pos, LevelFinish1) <= 40 Then
            If bLevelComplete = False Then
                RaiseEvent OnLevelComplete()
            End If
            bLevelComplete = True
        End If
    End Sub
    ''' <summary>
    ''' Both players must be within 40 units of LevelFinish1 at the same time; one player alone at
    ''' the finish does not count.
    ''' </summary>
    Private Sub UpdateLevelComplete2Player(ByRef pos1 As Vector2D, ByRef pos2 As Vector2D)
        If GlobalMod.GetDistance(pos1, LevelFinish1) <= 40 And _
        GlobalMod.GetDistance(pos2, LevelFinish1) <= 40 Then
            If bLevelComplete = False Then
                RaiseEvent OnLevelComplete()
            End If
            bLevelComplete = True
        End If
    End Sub
End Class
