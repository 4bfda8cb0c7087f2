' Gathers the editor's effects overlay, collision-group edits on physics bodies, partitions, chain
' building (bridges and ropes) and placed graphics, all working on arrays held elsewhere in the
' class. Each array uses the same convention: its n-counter holds the highest valid index, so -1
' means empty. An add increments the counter, grows the array with ReDim Preserve and fills the
' new slot. Chains and physics objects are reached through a Pick_Structure (Type, CategoryRef,
' ItemRef), and every physics change goes through PEngine. Partition resets read ReducedObjects
' and ReducedChains, which must line up index for index with PhysicsObjects and Chains.
Imports Boxycraft.HiResTimer
Imports Boxycraft.Camera
Imports Physics2DDotNet
Imports Physics2DDotNet.Shapes
Imports Physics2DDotNet.Joints
Imports Physics2DDotNet.Ignorers
Imports System.Runtime.CompilerServices
Imports Microsoft.DirectX.Direct3D
Imports AdvanceMath
Partial Public Class Level_Editor
    ''' <summary>
    ''' Passed to each new Effects instance and used by PickGraphics to turn world positions into
    ''' screen positions.
    ''' </summary>
    Private Camera As Camera

#Region "Effects"
    ''' <summary>
    ''' Stays Nothing until an effects file loads successfully; the pause, unpause and show calls do
    ''' nothing while it is Nothing.
    ''' </summary>
    Private Effects As Effects
    ''' <summary>
    ''' Effects_Show will not set this while no effects are loaded, but Effects_Hide clears it in
    ''' any state.
    ''' </summary>
    Private ShowEffects As Boolean
    Public Sub Effects_LoadFromFile(ByVal Path As String)
        ' The field is replaced only once the file has loaded, so a failed load leaves the
        ' effects already shown, and ShowEffects, unchanged.
        Dim NewEffects As New Effects(Grafix, TMan, Camera)
        ' Screen dimensions are set on the new instance before its file is read.
        NewEffects.ScreenWidth = GlobalMod.ScreenWidth
        NewEffects.ScreenHeight = GlobalMod.ScreenHeight
        Try
            NewEffects.FromFile(Path)
            Effects = NewEffects
            ShowEffects = True
        Catch ex As Exception
            ' The caught exception is replaced by one that carries only the path.
            Throw New Exception(String.Format("Failed to load effects file ({0})", Path))
        End Try

    End Sub
    Public Sub Effects_Pause()
        If Not Effects Is Nothing Then
            Effects.Pause()
        End If
    End Sub
    Public Sub Effects_UnPause()
        If Not Effects Is Nothing Then
            Effects.Unpause()
        End If
    End Sub
    Public Sub Effects_Show()
        If Not Effects Is Nothing Then
            ShowEffects = True
        End If
    End Sub
    Public Sub Effects_Hide()
        ShowEffects = False
    End Sub
    ReadOnly Property Effects_IsVisible() As Boolean
        Get
            Return ShowEffects
        End Get
    End Property
    ReadOnly Property Effects_IsPaused() As Boolean
        Get
            ' False until an effects file has been loaded.
            Return Effects IsNot Nothing AndAlso Effects.IsPaused
        End Get
    End Property


#End Region
#Region "Collisions"


    ''' <summary>
    ''' Snapshots read by ResetPartitionBodies, indexed by the same CategoryRef (and, for chains,
    ''' body index) as the live PhysicsObjects and Chains.
    ''' </summary>
    Private ReducedObjects() As Reduced_Object
    Private ReducedChains() As Reduced_Chains


#Region "Collision"
    ''' <summary>
    ''' Applies a preset ignorer to every body of a picked chain, so ItemRef is not used, or to the
    ''' single body of a picked physics object; other pick types and out-of-range refs change
    ''' nothing.
    ''' </summary>
    Public Sub SetCollisionGroup(ByVal Pick As Pick_Structure, ByVal col As CollisionInfo.CollisionGroup_Enum)
        Dim i As Integer
        If Pick.Type = Object_Category.Chain Then
            If Pick.CategoryRef > -1 And Pick.CategoryRef <= nChains Then
                For i = 0 To Chains(Pick.CategoryRef).nBodies
                    PEngine.SetAdvCollisionIgnorer(Chains(Pick.CategoryRef).Bodies(i), CollisionInfo.GetIgnorer(col))
                Next i
            End If
        ElseIf Pick.Type = Object_Category.PhysicsObject Then
            If Pick.CategoryRef > -1 And Pick.CategoryRef <= nObjects Then
                PEngine.SetAdvCollisionIgnorer(PhysicsObjects(Pick.CategoryRef).PhysicsRef, CollisionInfo.GetIgnorer(col))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same as the preset overload, but the same Grp and IgnoredGrp arrays are handed to each body
    ''' of a chain.
    ''' </summary>
    Public Sub SetCollisionGroup(ByVal Pick As Pick_Structure, ByRef Grp() As Integer, ByRef IgnoredGrp() As Integer)
        Dim i As Integer
        If Pick.Type = Object_Category.Chain Then
            If Pick.CategoryRef > -1 And Pick.CategoryRef <= nChains Then
                For i = 0 To Chains(Pick.CategoryRef).nBodies
                    PEngine.SetAdvCollisionIgnorer(Chains(Pick.CategoryRef).Bodies(i), Grp, IgnoredGrp)
                Next i
            End If
        ElseIf Pick.Type = Object_Category.PhysicsObject Then
            If Pick.CategoryRef > -1 And Pick.CategoryRef <= nObjects Then
                PEngine.SetAdvCollisionIgnorer(PhysicsObjects(Pick.CategoryRef).PhysicsRef, Grp, IgnoredGrp)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike SetCollisionGroup, a chain pick reads one body chosen by ItemRef; when any ref is out
    ''' of range, Grp and IgnoredGrp are left as the caller passed them.
    ''' </summary>
    Public Sub GetCollisionInfo(ByVal Pick As Pick_Structure, ByRef Grp() As Integer, ByRef IgnoredGrp() As Integer)
        If Pick.Type = Object_Category.Chain Then
            If Pick.CategoryRef > -1 And Pick.CategoryRef <= nChains Then
                If Pick.ItemRef > -1 And Pick.ItemRef <= Chains(Pick.CategoryRef).nBodies Then
                    PEngine.GetAdvCollisionIgnorer(Chains(Pick.CategoryRef).Bodies(Pick.ItemRef), Grp, IgnoredGrp)
                End If
            End If
        ElseIf Pick.Type = Object_Category.PhysicsObject Then
            If Pick.CategoryRef > -1 And Pick.CategoryRef <= nObjects Then
                PEngine.GetAdvCollisionIgnorer(PhysicsObjects(Pick.CategoryRef).PhysicsRef, Grp, IgnoredGrp)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each call takes a fresh group number, ExtraCollisionGroupStart plus the counter (10, then
    ''' 11, and so on), adds it as a group on one pick and as an ignored group on the other. In a
    ''' mixed pair the physics object always receives the group and the chain body the ignored
    ''' group. The counter advances even when a ref is out of range and nothing is added.
    ''' </summary>
    Public Sub AddExtraCollisionIgnorer(ByVal b1 As Pick_Structure, ByVal b2 As Pick_Structure)
        Dim grp As Integer
        If b1.Type = Object_Category.PhysicsObject And b2.Type = Object_Category.Chain Then
            grp = ExtraCollisionGroupStart + ExtraCollisionGroupCount
            AddCollisionGroup(b1, grp)
            AddCollisionIgnoredGroup(b2, grp)
            ExtraCollisionGroupCount += 1
        ElseIf b2.Type = Object_Category.PhysicsObject And b1.Type = Object_Category.Chain Then
            grp = ExtraCollisionGroupStart + ExtraCollisionGroupCount
            AddCollisionGroup(b2, grp)
            AddCollisionIgnoredGroup(b1, grp)
            ExtraCollisionGroupCount += 1
        ElseIf (b1.Type = Object_Category.PhysicsObject Or b1.Type = Object_Category.Chain) And (b2.Type = Object_Category.PhysicsObject Or b2.Type = Object_Category.Chain) Then
            grp = ExtraCollisionGroupStart + ExtraCollisionGroupCount
            AddCollisionGroup(b1, grp)
            AddCollisionIgnoredGroup(b2, grp)
            ExtraCollisionGroupCount += 1
        End If

    End Sub
    ''' <summary>
    ''' Extra group numbers start here and grow upward by one per AddExtraCollisionIgnorer call.
    ''' </summary>
    Public Const ExtraCollisionGroupStart As Integer = 10
    ''' <summary>
    ''' For a chain this touches only the body at ItemRef, not the whole chain as SetCollisionGroup
    ''' does.
    ''' </summary>
    Public Sub AddCollisionGroup(ByVal pick As Pick_Structure, ByVal grp As Integer)
        If pick.Type = Object_Category.Chain Then
            If pick.CategoryRef > -1 And pick.CategoryRef <= nChains Then
                If pick.ItemRef > -1 And pick.ItemRef <= Chains(pick.CategoryRef).nBodies Then
                    PEngine.AddCollisionGroup(Chains(pick.CategoryRef).Bodies(pick.ItemRef), grp)
                End If
            End If
        ElseIf pick.Type = Object_Category.PhysicsObject Then
            If pick.CategoryRef > -1 And pick.CategoryRef <= nObjects Then
                PEngine.AddCollisionGroup(PhysicsObjects(pick.CategoryRef).PhysicsRef, grp)
            End If
        End If
    End Sub
    Public Sub AddCollisionIgnoredGroup(ByVal pick As Pick_Structure, ByVal grp As Integer)
        If pick.Type = Object_Category.Chain Then
            If pick.CategoryRef > -1 And pick.CategoryRef <= nChains Then
                If pick.ItemRef > -1 And pick.ItemRef <= Chains(pick.CategoryRef).nBodies Then
                    PEngine.AddCollisionIgnoredGroup(Chains(pick.CategoryRef).Bodies(pick.ItemRef), grp)
                End If
            End If
        ElseIf pick.Type = Object_Category.PhysicsObject Then
            If pick.CategoryRef > -1 And pick.CategoryRef <= nObjects Then
                PEngine.AddCollisionIgnoredGroup(PhysicsObjects(pick.CategoryRef).PhysicsRef, grp)
            End If
        End If
    End Sub

#End Region
#End Region
#Region "Partitions"
    Private Partitions() As Partition_Structure
    ''' <summary>
    ''' A new partition starts deactivated with an empty reset list (nBodiesToReset = -1); its
    ''' BodiesToReset array is first allocated by Partition_SmartAddBodyToReset.
    ''' </summary>
    Public Sub AddPartition(ByVal p As Vector2D, ByVal Width As Integer, ByVal Height As Integer, ByVal SpawnP As Vector2D)

        nPartitions += 1
        ReDim Preserve Partitions(nPartitions)
        Partitions(nPartitions).Pos = p
        Partitions(nPartitions).Width = Width
        Partitions(nPartitions).Height = Height
        Partitions(nPartitions).Activated = False
        Partitions(nPartitions).nBodiesToReset = -1
        Partitions(nPartitions).SpawnPoint = SpawnP

    End Sub
    ''' <summary>
    ''' Rebuilds a partition from saved data, keeping its reset list, but always starts it
    ''' deactivated.
    ''' </summary>
    Private Sub AddReducedPartition(ByVal n As Reduced_Partition)

        nPartitions += 1
        ReDim Preserve Partitions(nPartitions)
        Partitions(nPartitions).Pos = n.Pos
        Partitions(nPartitions).Width = n.Width
        Partitions(nPartitions).Height = n.Height
        Partitions(nPartitions).Activated = False
        Partitions(nPartitions).nBodiesToReset = n.nBodiesToReset
        Partitions(nPartitions).BodiesToReset = n.BodiesToReset
        Partitions(nPartitions).SpawnPoint = n.SpawnPoint

    End Sub
    ''' <summary>
    ''' Works as a toggle. A pick already in the list has its entry set to Object_Category.none in
    ''' place, so the count does not shrink; otherwise the pick is appended. Example: [A, B], toggle
    ''' A gives [none, B]; toggle A again gives [none, B, A], because a none entry never matches.
    ''' </summary>
    Public Sub Partition_SmartAddBodyToReset(ByVal index As Integer, ByVal Pick As Pick_Structure)
        Dim i As Integer
        If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
        ' Only chains and physics objects can be restored by ResetPartitionBodies, so other types
        ' are refused here.
        If Pick.Type <> Object_Category.Chain And Pick.Type <> Object_Category.PhysicsObject Then Throw New Exception("Pick not valid")
        For i = 0 To Partitions(index).nBodiesToReset
            If Partitions(index).BodiesToReset(i).Type = Pick.Type And Partitions(index).BodiesToReset(i).CategoryRef = Pick.CategoryRef And Partitions(index).BodiesToReset(i).ItemRef = Pick.ItemRef Then
                Partitions(index).BodiesToReset(i).Type = Object_Category.none
                Exit Sub
            End If
        Next i

        Partitions(index).nBodiesToReset += 1
        ReDim Preserve Partitions(index).BodiesToReset(Partitions(index).nBodiesToReset)
        Partitions(index).BodiesToReset(Partitions(index).nBodiesToReset) = Pick
    End Sub
    ''' <summary>
    ''' Puts every listed body back to its snapshot with the engine paused. Physics objects get
    ''' position, angle and velocity back; chain bodies get position and angle but keep their
    ''' velocity. Both have forces cleared, and entries marked none match neither branch and are
    ''' skipped. The engine is unpaused at the end whether or not it was paused beforehand.
    ''' </summary>
    Public Sub ResetPartitionBodies(ByVal index As Integer)

        Dim i As Integer
        Dim Pick As Pick_Structure
        Dim j As Integer
        If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
        PEngine.Pause()
        For i = 0 To Partitions(index).nBodiesToReset
            PEngine.Pause()
            Pick = Partitions(index).BodiesToReset(i)
            If Pick.Type = Object_Category.PhysicsObject Then
                ' CategoryRef must index both PhysicsObjects and ReducedObjects, so the snapshot
                ' has to be kept in step with objects added since it was taken.
                PEngine.ApplyPosition(PhysicsObjects(Pick.CategoryRef).PhysicsRef, ReducedObjects(Pick.CategoryRef).P)
                PEngine.Angle(PhysicsObjects(Pick.CategoryRef).PhysicsRef) = ReducedObjects(Pick.CategoryRef).a
                PEngine.Velocity(PhysicsObjects(Pick.CategoryRef).PhysicsRef) = ReducedObjects(Pick.CategoryRef).Velocity
                PEngine.ClearForces(PhysicsObjects(Pick.CategoryRef).PhysicsRef)
            ElseIf Pick.Type = Object_Category.Chain Then
                ' Loops over the live chain's body count, so the snapshot chain needs at least
                ' that many bodies.
                For j = 0 To Chains(Pick.CategoryRef).nBodies
                    PEngine.ApplyPosition(Chains(Pick.CategoryRef).Bodies(j), ReducedChains(Pick.CategoryRef).Bodies(j).P)
                    PEngine.Angle(Chains(Pick.CategoryRef).Bodies(j)) = ReducedChains(Pick.CategoryRef).Bodies(j).a
                    PEngine.ClearForces(Chains(Pick.CategoryRef).Bodies(j))
                Next j
            End If
        Next i
        PEngine.Unpause()
    End Sub
    ''' <summary>
    ''' This and the partition properties that follow accept indices 0 to nPartitions and throw for
    ''' anything else.
    ''' </summary>
    Public Property Partition_Pos(ByVal index As Integer) As Vector2D
        Get
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Return Partitions(index).Pos

        End Get
        Set(ByVal value As Vector2D)
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Partitions(index).Pos = value
        End Set
    End Property
    Public Property Partition_Width(ByVal index As Integer) As Integer
        Get
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Return Partitions(index).Width

        End Get
        Set(ByVal value As Integer)
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Partitions(index).Width = value
        End Set
    End Property
    Public Property Partition_Height(ByVal index As Integer) As Integer
        Get
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Return Partitions(index).Height

        End Get
        Set(ByVal value As Integer)
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Partitions(index).Height = value
        End Set
    End Property

    Public Property Partition_SpawnPoint(ByVal index As Integer) As Vector2D
        Get
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Return Partitions(index).SpawnPoint

        End Get
        Set(ByVal value As Vector2D)
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Partitions(index).SpawnPoint = value
        End Set
    End Property
    ReadOnly Property CurrentPartition() As Integer
        Get
            Return CurrentPart
        End Get
    End Property
    ''' <summary>
    ''' Returns the highest index, not a count: -1 for an empty list, and entries marked none are
    ''' included.
    ''' </summary>
    Public ReadOnly Property Partition_BodiesToReset_Count(ByVal index As Integer) As Integer
        Get
            If index < 0 Or index > nPartitions Then Throw New Exception("Index out of bounds")
            Return Partitions(index).nBodiesToReset
        End Get
    End Property
    Public ReadOnly Property Partition_BodiesToReset_Pick(ByVal Part As Integer, ByVal Bod As Integer) As Pick_Structure
        Get
            If Part < 0 Or Part > nPartitions Then Throw New Exception("Index out of bounds")
            ' Bod is checked against the highest index, so entries marked none can still be
            ' returned.
            If Bod < 0 Or Bod > Partitions(Part).nBodiesToReset Then Throw New Exception("Index out of bounds")
            Return Partitions(Part).BodiesToReset(Bod)
        End Get
    End Property
#End Region
#Region "Bridges"
    ''' <summary>
    ''' Builds a chain of boxes along a straight path starting at Pos. Each box gets the material's
    ''' coefficients and the Rope collision group, and consecutive boxes are hinged at the midpoint
    ''' of their centres. The first box is pinned at its left edge and the last at its right edge
    ''' through AddFixedHingeJoint. Those two pins are not stored in the chain's Joints array, so n
    ''' boxes give n-1 entries there.
    ''' </summary>
    Public Sub AddBridge(ByVal Texture As Integer, ByVal Pos As Vector2D, ByVal BoxWidth As Single, ByVal BoxHeight As Single, ByVal BoxMass As Single, ByVal Spacing As Single, ByVal Length As Single, ByVal DistTol As Single, ByVal Softness As Single, ByVal Mat As Material.enumMaterial)
        Dim p1 As Vector2D
        Dim p0 As Vector2D
        Dim Anchor As Vector2D
        Dim NewPick As Pick_Structure
        Dim Path As StraightPath
        ' A bridge shorter than one box is refused before any chain slot is taken, so nChains is
        ' unchanged.
        If Length < BoxWidth Then
            Console.WriteLine("Bridge not within boundaries")
            Exit Sub
        End If
        ' The chain slot exists before any joint is made, so the Pick built below with CategoryRef
        ' = nChains already refers to this chain.
        nChains += 1
        ReDim Preserve Chains(nChains)
        Path = New StraightPath(Pos, Length, BoxWidth, BoxHeight, Spacing)
        With Chains(nChains)
            .nBodies = -1
            .nJoints = -1
            .Tex = Texture
            .JointTex = -1
            .Width = BoxWidth
            .Height = BoxHeight
            .Mass = BoxMass
            .Softness = Softness
            .DistTol = DistTol
            .IsExpired = False
            ' Path.AddObject supplies each new box centre in p0 until the path reports it is
            ' complete.
            Do Until Path.Complete
                Path.AddObject(p0)
                .nBodies += 1
                ReDim Preserve .Bodies(.nBodies)
                .Bodies(.nBodies) = PEngine.AddBox(p0, BoxWidth, BoxHeight, BoxMass)
                PEngine.Body_Coefficients(.Bodies(.nBodies), Material.GetCoefficients(Mat))
                PEngine.SetAdvCollisionIgnorer(.Bodies(.nBodies), CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.Rope))
                If .nBodies = 0 Then
                    NewPick.Type = Object_Category.Chain
                    NewPick.CategoryRef = nChains
                    NewPick.ItemRef = 0
                    ' The left pin sits half a box width left of the first centre, on the same
                    ' height.
                    Me.AddFixedHingeJoint(NewPick, New Vector2D(p0.X - BoxWidth * 0.5, p0.Y), DistTol, Softness)
                Else
                    ' Midpoint of the previous and current centres, e.g. (0,0) and (2,0) give an
                    ' anchor at (1,0).
                    Anchor = (p0 + p1) * 0.5
                    .nJoints += 1
                    ReDim Preserve .Joints(.nJoints)
                    .Joints(.nJoints).j = AddUnmanagedHingeJoint(.Bodies(.nBodies - 1), .Bodies(.nBodies), Anchor, DistTol, Softness)
                    .Joints(.nJoints).b1 = .nBodies - 1
                    .Joints(.nJoints).b2 = .nBodies

                End If
                ' Holds this centre so the next box can compute its anchor with it.
                p1 = p0
            Loop
            NewPick.Type = Object_Category.Chain
            NewPick.CategoryRef = nChains
            NewPick.ItemRef = .nBodies
            ' p0 still holds the last centre, so the pin is at its right edge, e.g. centre (10,5),
            ' width 2 gives (11,5).
            Me.AddFixedHingeJoint(NewPick, New Vector2D(p0.X + BoxWidth * 0.5, p0.Y), DistTol, Softness)
        End With
    End Sub
    ''' <summary>
    ''' Places one ball per path point, indices 0 to PointCount, with radius half the path width and
    ''' the chosen collision group. Consecutive balls are joined by a two-anchor hinge. When Join is
    ''' set, the last ball is also hinged back to the first, closing the rope into a loop.
    ''' </summary>
    Public Sub AddRope(ByVal Path As CustomPath, ByVal Texture As Integer, ByVal BoxMass As Single, ByVal Spacing As Single, ByVal DistTol As Single, ByVal Softness As Single, ByVal Mat As Material.enumMaterial, ByVal colGrp As CollisionInfo.CollisionGroup_Enum, Optional ByVal Join As Boolean = False)
        Dim p1 As Vector2D
        Dim p0 As Vector2D
        Dim l As Single
        Dim i As Integer
        Dim Anchor1 As Vector2D
        Dim Anchor2 As Vector2D

        nChains += 1
        ReDim Preserve Chains(nChains)
        With Chains(nChains)
            .nBodies = -1
            .nJoints = -1
            .Tex = Texture
            .JointTex = -1
            .Width = Path.Width
            .Height = Path.Height
            .Mass = BoxMass
            .Softness = Softness
            .DistTol = DistTol
            .IsExpired = False

            For i = 0 To Path.PointCount
                p0 = Path.GetPoint(i)
                .nBodies += 1
                ReDim Preserve .Bodies(.nBodies)
                .Bodies(.nBodies) = PEngine.AddBall(p0, Path.Width * 0.5, BoxMass)
                PEngine.Body_Coefficients(.Bodies(.nBodies), Material.GetCoefficients(Mat))
                PEngine.SetAdvCollisionIgnorer(.Bodies(.nBodies), CollisionInfo.GetIgnorer(colGrp))
                If .nBodies > 0 Then
                    ' Half the gap between neighbouring centres, e.g. centres 4 apart give l = 2,
                    ' so Anchor1 = (0,2) and Anchor2 = (0,-2).
                    l = GetDistance(p0, p1) * 0.5
                    ' Nothing resets both vectors to zero each pass, so only the Y offset is set.
                    Anchor1 = Nothing
                    Anchor2 = Nothing
                    Anchor1.Y += l
                    Anchor2.Y -= l
                    .nJoints += 1
                    ReDim Preserve .Joints(.nJoints)
                    .Joints(.nJoints).j = AddUnmanagedHingeJoint(.Bodies(.nBodies - 1), .Bodies(.nBodies), Anchor1, Anchor2, DistTol, Softness)
                    .Joints(.nJoints).b1 = .nBodies - 1
                    .Joints(.nJoints).b2 = .nBodies

                End If
                p1 = p0
            Next i
            If Join Then
                ' The closing joint uses the path's Spacingp rather than a measured distance, and
                ' its signs are reversed: (0,-l) on the first ball, (0,+l) on the last.
                l = Path.Spacingp * 0.5
                Anchor1 = Nothing
                Anchor2 = Nothing
                Anchor1.Y -= l
                Anchor2.Y += l
                .nJoints += 1
                ReDim Preserve .Joints(.nJoints)
                .Joints(.nJoints).j = AddUnmanagedHingeJoint(.Bodies(0), .Bodies(.nBodies), Anchor1, Anchor2, DistTol, Softness)
                .Joints(.nJoints).b1 = 0
                .Joints(.nJoints).b2 = .nBodies

            End If
        End With
    End Sub
    ''' <summary>
    ''' Creates the hinge and registers it with the engine; the joint is returned so the caller can
    ''' keep it, as the chain builders do in their Joints arrays.
    ''' </summary>
    Public Function AddUnmanagedHingeJoint(ByVal Body1 As Integer, ByVal Body2 As Integer, ByVal Anchor As Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Joint
        Dim j As Physics2DDotNet.Joints.HingeJoint
        j = PEngine.AddHingeJoint(Body1, Body2, Anchor, Disttol, Softness)
        PEngine.AddJoint(j)
        Return j
    End Function
    Public Function AddUnmanagedHingeJoint(ByVal Body1 As Integer, ByVal Body2 As Integer, ByVal Anchor1 As Vector2D, ByVal Anchor2 As Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Joint
        Dim j As Physics2DDotNet.Joints.HingeJoint
        j = PEngine.AddHingeJoint(Body1, Body2, Anchor1, Anchor2, Disttol, Softness)
        PEngine.AddJoint(j)
        Return j
    End Function
    ''' <summary>
    ''' Fixed-hinge version: one body is pinned to a point, with the same registration and return as
    ''' the hinge overloads.
    ''' </summary>
    Public Function AddUnmanagedFixedHingeJoint(ByVal Body1 As Integer, ByVal Anchor As Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Joint
        Dim j As Physics2DDotNet.Joints.FixedHingeJoint
        j = PEngine.AddFixedHingeJoint(Body1, Anchor, Disttol, Softness)
        PEngine.AddJoint(j)
        Return j
    End Function
#End Region
#Region "Graphics"
    ''' <summary>
    ''' Adds a single-frame graphic sized from the texture's own dimensions, at scaling 0.5 and
    ''' visible, and returns its new index.
    ''' </summary>
    Public Function AddGraphic(ByVal Pos As Vector2D, ByVal Tex As Integer) As Integer
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).nFrames = 0
        ReDim Graphics(nGraphics).Frames(0)
        Graphics(nGraphics).Frames(0) = Tex
        Graphics(nGraphics).Pos = Pos
        Dim h, w As Integer
        TMan.GetDimensions(Tex, w, h)
        Graphics(nGraphics).Width = w
        Graphics(nGraphics).Height = h
        Graphics(nGraphics).Scaling = 0.5
        Graphics(nGraphics).Visible = True
        Graphics(nGraphics).IsExpired = False
        Graphics(nGraphics).ScaleAnim = 1
        Graphics(nGraphics).ScaleDirection = 1
        Return nGraphics
    End Function
    ''' <summary>
    ''' Same as the other overload, but the caller's width and height are used instead of the
    ''' texture size.
    ''' </summary>
    Public Function AddGraphic(ByVal Pos As Vector2D, ByVal Width As Integer, ByVal Height As Integer, ByVal Tex As Integer) As Integer
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).nFrames = 0
        ReDim Graphics(nGraphics).Frames(0)
        Graphics(nGraphics).Frames(0) = Tex
        Graphics(nGraphics).Pos = Pos
        Graphics(nGraphics).Width = Width
        Graphics(nGraphics).Height = Height
        Graphics(nGraphics).Scaling = 0.5
        Graphics(nGraphics).Visible = True
        Graphics(nGraphics).IsExpired = False
        Graphics(nGraphics).ScaleAnim = 1
        Graphics(nGraphics).ScaleDirection = 1
        Return nGraphics
    End Function
    ''' <summary>
    ''' Each saved frame is loaded again through TMan.AddTexture, so Frames holds new texture
    ''' indices for 0 to nFrames, not the saved values.
    ''' </summary>
    Private Function AddReducedGraphic(ByVal P As Reduced_Graphics) As Integer
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).nFrames = P.nFrames
        ReDim Graphics(nGraphics).Frames(P.nFrames)
        Dim i As Integer
        For i = 0 To P.nFrames
            Graphics(nGraphics).Frames(i) = TMan.AddTexture(Grafix.Device, P.Frames(i))
        Next i
        Graphics(nGraphics).Pos = P.Pos
        Graphics(nGraphics).Width = P.Width
        Graphics(nGraphics).Height = P.Height
        Graphics(nGraphics).Scaling = P.Scaling
        Graphics(nGraphics).Visible = P.Visible
        Graphics(nGraphics).Velocity = P.Velocity
        Graphics(nGraphics).Lifetime = P.Lifetime
        Graphics(nGraphics).Speed = P.Speed
        Graphics(nGraphics).Angle = P.Angle
        Graphics(nGraphics).Velocity = P.Velocity
        Graphics(nGraphics).IsExpired = False
        Graphics(nGraphics).ScaleAnim = 1
        Graphics(nGraphics).ScaleDirection = 1
        Graphics(nGraphics).IsExpired = False
        Return nGraphics
    End Function
    ''' <summary>
    ''' Returns the index of a non-expired graphic whose screen rectangle contains pos, or -1 when
    ''' none does. When several contain it, the one with the smallest diagonal wins, e.g. a 30x40
    ''' graphic (diagonal 50) beats a 100x100 one (about 141).
    ''' </summary>
    Public Function PickGraphics(ByVal pos As Vector2D) As Integer
        Dim ItemRef As Integer = -1
        Dim dist As Single
        Dim DL1 As Single
        Dim i As Integer
        Dim L1, d2 As Vector2D
        For i = 0 To nGraphics
            If Not Graphics(i).IsExpired Then
                L1 = Camera.TranslateScaleVectorScreen(Graphics(i).Pos, Graphics(i).Scaling)
                d2 = Camera.TranslateVectorScreen(pos)
                If IsInRect(d2, L1, Graphics(i).Width, Graphics(i).Height) Then
                    DL1 = GetDistance(New Vector2D, New Vector2D(Graphics(i).Width, Graphics(i).Height))
                    ' A dist of 0 means nothing has been chosen yet, so the first hit is always
                    ' accepted.
                    If dist = 0 Or DL1 < dist Then
                        ItemRef = i
                        dist = DL1
                    End If
                End If
            End If
        Next i
        Return ItemRef
    End Function
    ''' <summary>
    ''' Reads and writes one graphic's velocity. An out-of-range index makes the getter return the
    ''' type's default value and the setter do nothing. Setting also records LastTime from GetTime.
    ''' </summary>
    Public Property Graphics_Velocity(ByVal n As Integer) As ALVector2D
        Get
            If n > -1 And n <= nGraphics Then
                Return Graphics(n).Velocity
            Else
            End If
        End Get
        Set(ByVal value As ALVector2D)
            If n > -1 And n <= nGraphics Then
                Graphics(n).Velocity = value
                Graphics(n).LastTime = GetTime()
            End If
        End Set
    End Property



#End Region
End Class
