' Hit-tests editor items at a world point, drags the picked item with the mouse, and edits
' physics-body shapes (scale, vertex trimming, resampling), plus reads and writes joint bias
' factors. A drag is three calls sharing state. MousePick_Mousedown runs SuperPick to fill
' CurrentPiece and takes physics-backed bodies out of the simulation. MousePick_Mousemove hands
' each new point to Move. MousePick_Mouseup puts the body back under physics and clears
' CurrentPiece. The Pick* helpers scan each item array from index 0 to its n* count inclusive and
' skip expired entries, so lower indexes win when items overlap.
Imports AdvanceMath
Imports Physics2DDotNet
Imports Physics2DDotNet.Joints
Imports Physics2DDotNet.Shapes
Imports Physics2DDotNet.Solvers
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectInput
Imports Generic = System.Collections.Generic

Partial Public Class Level_Editor
    'Bodies

    Private Crystals() As Crystal_Structure

    ''' <summary>
    ''' Sound markers, scanned by PickSound from index 0 to nSounds inclusive; entries are tested
    ''' against a small radius around Pos, not a shape.
    ''' </summary>
    Private Sounds() As Sound_Structure

    ''' <summary>
    ''' Timer markers, scanned by PickTimer from index 0 to nTimers inclusive, and picked by
    ''' distance from Pos just like sounds.
    ''' </summary>
    Private Timers() As Timer_Structure

    ''' <summary>
    ''' Velocity saved at mouse-down, only for physics objects flagged Fixed, and written back to
    ''' the body at mouse-up for the same kind of object.
    ''' </summary>
    Private MousePickVelocity As ALVector2D
    ''' <summary>
    ''' The item being dragged; Type none means no drag is active. MousePick_Mousedown fills it
    ''' through SuperPick, and MousePick_Mouseup always resets it to none.
    ''' </summary>
    Private CurrentPiece As Pick_Structure
    ''' <summary>
    ''' Diameter of a joint's pick circle; PickJoint accepts points within half of it, so JointSize
    ''' 10 gives a 5-unit radius.
    ''' </summary>
    Public JointSize As Integer
    ''' <summary>
    ''' Each of the five supported joint classes exposes BiasFactor as its own member, so the getter
    ''' tests the runtime type in turn and casts. An index outside 0..nJoints, or a joint of any
    ''' other class, is logged and yields -1.
    ''' </summary>
    Public Property Joint_BiasFactor(ByVal i As Integer) As Single
        Get
            ' Valid indexes run from 0 to nJoints inclusive, matching the loops in PickJoint.
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is HingeJoint Then
                    Dim x As HingeJoint
                    x = CType(Joints(i).J, HingeJoint)
                    Return x.BiasFactor
                ElseIf TypeOf Joints(i).J Is StiffHingeJoint Then
                    Dim x As StiffHingeJoint
                    x = CType(Joints(i).J, StiffHingeJoint)
                    Return x.BiasFactor
                ElseIf TypeOf Joints(i).J Is FixedHingeJoint Then
                    Dim x As FixedHingeJoint
                    x = CType(Joints(i).J, FixedHingeJoint)
                    Return x.BiasFactor
                ElseIf TypeOf Joints(i).J Is AngleJoint Then
                    Dim x As AngleJoint
                    x = CType(Joints(i).J, AngleJoint)
                    Return x.BiasFactor
                ElseIf TypeOf Joints(i).J Is FixedAngleJoint Then
                    Dim x As FixedAngleJoint
                    x = CType(Joints(i).J, FixedAngleJoint)
                    Return x.BiasFactor
                End If
            End If
            ' Reached only when no branch returned, so -1 marks a failed read for callers.
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_GetSoftness : Joint({0})", i))
            Return -1
        End Get
        Set(ByVal Value As Single)
            ' Same type dispatch as the getter; each matching branch writes the value, stores the
            ' cast joint back into the slot and returns at once.
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is HingeJoint Then
                    Dim x As HingeJoint
                    x = CType(Joints(i).J, HingeJoint)
                    x.BiasFactor = Value
                    Joints(i).J = x
                    Return
                ElseIf TypeOf Joints(i).J Is StiffHingeJoint Then
                    Dim x As StiffHingeJoint
                    x = CType(Joints(i).J, StiffHingeJoint)
                    x.BiasFactor = Value
                    Joints(i).J = x
                    Return
                ElseIf TypeOf Joints(i).J Is FixedHingeJoint Then
                    Dim x As FixedHingeJoint
                    x = CType(Joints(i).J, FixedHingeJoint)
                    x.BiasFactor = Value
                    Joints(i).J = x
                    Return
                ElseIf TypeOf Joints(i).J Is AngleJoint Then
                    Dim x As AngleJoint
                    x = CType(Joints(i).J, AngleJoint)
                    x.BiasFactor = Value
                    Joints(i).J = x
                    Return
                ElseIf TypeOf Joints(i).J Is FixedAngleJoint Then
                    Dim x As FixedAngleJoint
                    x = CType(Joints(i).J, FixedAngleJoint)
                    x.BiasFactor = Value
                    Joints(i).J = x
                    Return
                End If
            End If
            ' Reached only for a bad index or an unsupported joint class; nothing is changed in
            ' that case.
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_Biasfactor : Joint({0})", i))
        End Set
    End Property
    ''' <summary>
    ''' Width and Height are multiplied by x and y, and the new mass is the GetDistance result from
    ''' the origin to (Width, Height), divided by 40. If that distance is 80, the mass becomes 2. An
    ''' index outside 0..nObjects does nothing and logs nothing.
    ''' </summary>
    Public Sub ScaleObject(ByVal n As Integer, ByVal x As Single, ByVal y As Single)
        If (n > -1) And (n <= nObjects) Then
            PhysicsObjects(n).Width = PhysicsObjects(n).Width * x
            PhysicsObjects(n).Height = PhysicsObjects(n).Height * y
            Dim NewMass As Single
            ' The mass uses the already scaled Width and Height, so this must stay after the two
            ' multiplications above.
            NewMass = GetDistance(New Vector2D(0, 0), New Vector2D(PhysicsObjects(n).Width, PhysicsObjects(n).Height)) / 40
            PEngine.Body_Scale_SizeAndMass(PhysicsObjects(n).PhysicsRef, x, y, NewMass)
        End If
    End Sub
    ''' <summary>
    ''' Works only on physics objects. It looks for the vertexes at local (-Width/2, +Height/2) and
    ''' (+Width/2, +Height/2), using exact float equality. Then it drops every vertex whose index
    ''' lies strictly between the second corner's index and the first's. If a corner is not found,
    ''' its index stays 0. Any exception is caught and logged with the pick.
    ''' </summary>
    Public Sub Vertexes_RemoveBottom(ByVal n As Pick_Structure)
        Try
            If n.Type = Object_Category.PhysicsObject Then
                Dim V() As Vector2D = PEngine.GetVertexes(PhysicsObjects(n.CategoryRef).PhysicsRef)
                Dim Bottomleft As Integer
                Dim Bottomright As Integer
                For i = 0 To V.Length - 1
                    ' The corners are found by exact comparison with half the stored size, so a
                    ' body whose vertexes drifted from Width and Height matches neither corner.
                    If V(i).Y = PhysicsObjects(n.CategoryRef).Height * 0.5 Then
                        If V(i).X = -PhysicsObjects(n.CategoryRef).Width * 0.5 Then
                            Bottomleft = i
                        ElseIf V(i).X = PhysicsObjects(n.CategoryRef).Width * 0.5 Then
                            Bottomright = i
                        End If
                    End If
                Next i
                Dim Count As Integer = -1
                Dim NewVectors() As Vector2D = {}
                For i = 0 To V.Length - 1
                    ' Index i is dropped only when Bottomright < i < Bottomleft. With 8 vertexes,
                    ' Bottomright 2 and Bottomleft 5, indexes 3 and 4 go and 6 remain. If
                    ' Bottomleft is not above Bottomright + 1, nothing is removed.
                    If Not ((i < Bottomleft) And (i > Bottomright)) Then
                        Count = Count + 1
                        ReDim Preserve NewVectors(Count)
                        NewVectors(Count) = V(i)
                    End If
                Next i
                ' Count is the last index, so the new outline is applied only when it keeps at
                ' least 5 vertexes; otherwise the body is left as it was.
                If Count > 3 Then
                    PEngine.Body_Vertexes_Modify(PhysicsObjects(n.CategoryRef).PhysicsRef, NewVectors)
                End If
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.RemoveBottomVertexes : Pick : {0}", n))
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Error : Level_Editor.RemoveBottomVertexes : Pick : {0}", n))
        End Try
    End Sub
    ''' <summary>
    ''' Runs the library's VertexHelper.Reduce and then Subdivide on the body's current vertexes,
    ''' with the same Spacing for both. The result is applied only if at least 3 vertexes remain.
    ''' Non-physics picks are ignored silently, and exceptions are logged.
    ''' </summary>
    Public Sub Vertexes_Spacing(ByVal n As Pick_Structure, ByVal Spacing As Single)
        Try
            If n.Type = Object_Category.PhysicsObject Then
                Dim V() As Vector2D = PEngine.GetVertexes(PhysicsObjects(n.CategoryRef).PhysicsRef)
                ' Reduce runs before Subdivide so the outline is thinned first and then refilled
                ' at the same spacing.
                V = Physics2DDotNet.Shapes.VertexHelper.Reduce(V, Spacing)
                V = Physics2DDotNet.Shapes.VertexHelper.Subdivide(V, Spacing)
                If V.Length >= 3 Then
                    PEngine.Body_Vertexes_Modify(PhysicsObjects(n.CategoryRef).PhysicsRef, V)
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Error : Level_Editor.Vertexes_Spacing : Pick : {0}", n))
        End Try
    End Sub
    ''' <summary>
    ''' Same as Vertexes_Spacing but runs only the Reduce step, so it can lower the vertex count and
    ''' never raise it. Results below 3 vertexes are discarded.
    ''' </summary>
    Public Sub Vertexes_Spacing_Reduce(ByVal n As Pick_Structure, ByVal Spacing As Single)
        Try
            If n.Type = Object_Category.PhysicsObject Then
                Dim V() As Vector2D = PEngine.GetVertexes(PhysicsObjects(n.CategoryRef).PhysicsRef)
                V = Physics2DDotNet.Shapes.VertexHelper.Reduce(V, Spacing)
                If V.Length >= 3 Then
                    PEngine.Body_Vertexes_Modify(PhysicsObjects(n.CategoryRef).PhysicsRef, V)
                End If
            End If
        Catch ex As Exception
            ' This message carries the Vertexes_Spacing name, so log lines from the two methods
            ' look the same.
            Console.WriteLine(String.Format("Error : Level_Editor.Vertexes_Spacing : Pick : {0}", n))
        End Try
    End Sub
    ''' <summary>
    ''' Tries each category in a fixed order and stops at the first hit: joints, sounds, physics
    ''' objects, chain links, crystals, switches, motors, timers, graphics, partitions, water.
    ''' Because point markers are tested before bodies, a joint or sound lying on top of a body is
    ''' picked instead of it. Only Type, CategoryRef and, for chains, ItemRef are written. Other
    ''' fields of the ByRef PS keep their previous values. On a miss, Type becomes none and the
    ''' result is False.
    ''' </summary>
    Public Function SuperPick(ByVal p As Vector2D, ByRef PS As Pick_Structure) As Boolean
        Dim Cat As Integer
        Dim Ref As Integer
        Dim d As Integer
        Dim Ret As Boolean
        d = PickJoint(p)
        If d <> -1 Then
            PS.Type = Object_Category.Joint
            PS.CategoryRef = d
            Ret = True
        Else
            d = PickSound(p)
            If d <> -1 Then
                PS.Type = Object_Category.Sound
                PS.CategoryRef = d
                Ret = True
            Else
                d = PickObject(p)
                If d <> -1 Then
                    PS.Type = Object_Category.PhysicsObject
                    PS.CategoryRef = d
                    Ret = True
                Else
                    ' Chains report two indexes, the chain and the link inside it, which is why
                    ' this step uses ByRef outputs instead of a -1 sentinel.
                    If PickChainPiece(p, Cat, Ref) Then
                        PS.Type = Object_Category.Chain
                        PS.CategoryRef = Cat
                        PS.ItemRef = Ref
                        Ret = True
                    Else
                        d = PickCrystal(p)
                        If d <> -1 Then
                            PS.Type = Object_Category.Crystal
                            PS.CategoryRef = d
                            Ret = True
                        Else
                            d = PickSwitch(p)
                            If d <> -1 Then
                                PS.Type = Object_Category.Switch
                                PS.CategoryRef = d
                                Ret = True
                            Else
                                d = PickMotor(p)
                                If d <> -1 Then
                                    PS.Type = Object_Category.Motor
                                    PS.CategoryRef = d
                                    Ret = True
                                Else
                                    d = PickTimer(p)
                                    If d <> -1 Then
                                        PS.Type = Object_Category.Timer
                                        PS.CategoryRef = d
                                        Ret = True
                                    Else
                                        d = PickGraphics(p)
                                        If d <> -1 Then
                                            PS.Type = Object_Category.Graphic
                                            PS.CategoryRef = d
                                            Ret = True
                                        Else
                                            d = PickPartition(p)
                                            If (d <> -1) Then
                                                PS.Type = Object_Category.Partition
                                                PS.CategoryRef = d
                                                Ret = True
                                            Else
                                                d = PickWater(p)
                                                If (d <> -1) Then
                                                    PS.Type = Object_Category.Water
                                                    PS.CategoryRef = d
                                                    Ret = True
                                                Else
                                                    PS.Type = Object_Category.none
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return Ret
    End Function
    ''' <summary>
    ''' Collects every live physics object and chain link under p, not just the first. Objects are
    ''' added before chains, so the array lists all object hits and then all link hits. The return
    ''' value is the last index filled, or -1 with an empty array when nothing is hit.
    ''' </summary>
    Public Function SuperPick(ByVal p As Vector2D, ByRef arr() As Pick_Structure) As Integer
        Dim ctr As Integer
        Dim i As Integer
        Dim z As Integer
        Dim PS As Pick_Structure
        Dim Ret() As Pick_Structure = {}
        'Objects is the lowest to pick priority
        ctr = -1
        ' PS is reused across iterations, and objects are collected before any chain sets ItemRef,
        ' so object entries carry ItemRef's default value.
        For i = 0 To nObjects
            If PhysicsObjects(i).IsExpired = False Then
                If PEngine.PointIntersect(PhysicsObjects(i).PhysicsRef, p) = True Then
                    PS.Type = Object_Category.PhysicsObject
                    PS.CategoryRef = i
                    ctr = ctr + 1
                    ReDim Preserve Ret(ctr)
                    Ret(ctr) = PS
                End If
            End If
        Next
        For i = 0 To nChains
            If Chains(i).IsExpired = False Then
                For z = 0 To Chains(i).nBodies
                    If PEngine.PointIntersect(Chains(i).Bodies(z), p) = True Then
                        PS.Type = Object_Category.Chain
                        PS.CategoryRef = i
                        PS.ItemRef = z
                        ctr = ctr + 1
                        ReDim Preserve Ret(ctr)
                        Ret(ctr) = PS
                    End If
                Next
            End If
        Next
        arr = Ret
        Return ctr
    End Function
    ''' <summary>
    ''' Unlike PickObject, this keeps overwriting p2 on every hit, so the last match wins. Any chain
    ''' link hit replaces an object hit. The result is the highest-index hit link, or else the
    ''' highest-index hit object. The ignoreifgrp value is passed straight to
    ''' PEngine.PointIntersect.
    ''' </summary>
    Public Function Pick_PhysicsObject(ByVal p As Vector2D, ByRef pick As Pick_Structure, ByVal ignoreifgrp As Integer) As Boolean
        Dim p2 As Pick_Structure
        p2.Type = Object_Category.none
        For i = 0 To nObjects
            If PhysicsObjects(i).IsExpired = False Then
                If PEngine.PointIntersect(PhysicsObjects(i).PhysicsRef, p, ignoreifgrp) = True Then
                    p2.Type = Object_Category.PhysicsObject
                    p2.CategoryRef = i
                    p2.ItemRef = Nothing
                End If
            End If
        Next
        For i = 0 To nChains
            If Chains(i).IsExpired = False Then
                For z = 0 To Chains(i).nBodies
                    If PEngine.PointIntersect(Chains(i).Bodies(z), p, ignoreifgrp) = True Then
                        p2.Type = Object_Category.Chain
                        p2.CategoryRef = i
                        p2.ItemRef = z
                    End If
                Next
            End If
        Next
        ' pick is always assigned, so a miss leaves the caller with Type none.
        pick = p2
        If (p2.Type = Object_Category.PhysicsObject) Or (p2.Type = Object_Category.Chain) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Switches are point markers. The first live switch whose position lies within 6 units of p is
    ''' returned, otherwise -1.
    ''' </summary>
    Public Function PickSwitch(ByVal p As Vector2D) As Integer
        For i = 0 To nSwitches
            If Switches(i).IsExpired = False Then
                If GetDistance(Switches(i).p, p) <= 6 Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' The first live sound whose Pos lies within 6 units of p is returned; -1 means none.
    ''' SuperPick checks this second, right after joints.
    ''' </summary>
    Public Function PickSound(ByVal p As Vector2D) As Integer
        For i = 0 To nSounds
            If Sounds(i).IsExpired = False Then
                If GetDistance(Sounds(i).Pos, p) <= 6 Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same 6-unit radius test as switches and sounds, applied to timer positions.
    ''' </summary>
    Public Function PickTimer(ByVal p As Vector2D) As Integer
        For i = 0 To nTimers
            If Timers(i).IsExpired = False Then
                If GetDistance(Timers(i).Pos, p) <= 6 Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Motors use the same 6-unit radius test against their Pos.
    ''' </summary>
    Public Function PickMotor(ByVal p As Vector2D) As Integer
        For i = 0 To nMotors
            If Motors(i).IsExpired = False Then
                If GetDistance(Motors(i).Pos, p) <= 6 Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Joints carry no IsExpired flag of their own, so expiry is read from the physics joint's
    ''' Lifetime. The hit centre comes from GetJointPosition, and the radius is JointSize * 0.5.
    ''' </summary>
    Public Function PickJoint(ByVal p As Vector2D) As Integer
        For i As Integer = 0 To nJoints
            If Joints(i).J.Lifetime.IsExpired = False Then
                If GetDistance(GetJointPosition(i), p) <= JointSize * 0.5 Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the lowest-index live physics object whose shape contains p; -1 if none.
    ''' </summary>
    Public Function PickObject(ByVal p As Vector2D) As Integer
        For i = 0 To nObjects
            If PhysicsObjects(i).IsExpired = False Then
                If PEngine.PointIntersect(PhysicsObjects(i).PhysicsRef, p) = True Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Crystals are tested by body shape through PEngine.PointIntersect, not by a radius.
    ''' </summary>
    Public Function PickCrystal(ByVal p As Vector2D) As Integer
        For i As Integer = 0 To nCrystals
            If Crystals(i).IsExpired = False Then
                If PEngine.PointIntersect(Crystals(i).PhysicsRef, p) Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Scans every live chain and each of its links from 0 to nBodies inclusive. The first hit
    ''' fills both ByRef outputs, which are left untouched on a miss.
    ''' </summary>
    Public Function PickChainPiece(ByVal p As Vector2D, ByRef CatRef As Integer, ByRef ItemRef As Integer) As Boolean
        For i = 0 To nChains
            If Chains(i).IsExpired = False Then
                For z = 0 To Chains(i).nBodies
                    If PEngine.PointIntersect(Chains(i).Bodies(z), p) Then
                        CatRef = i
                        ItemRef = z
                        Return True
                    End If
                Next
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Gathers the indexes of all live physics objects under p into b. It returns the last index
    ''' filled, so 2 means three hits, and -1 leaves b empty.
    ''' </summary>
    Public Function PickObjects(ByVal p As Vector2D, ByRef b() As Integer) As Integer
        Dim arr() As Integer = {}
        Dim ctr As Integer = -1
        For i = 0 To nObjects
            If PhysicsObjects(i).IsExpired = False Then
                If PEngine.PointIntersect(PhysicsObjects(i).PhysicsRef, p) Then
                    ctr = ctr + 1
                    ReDim Preserve arr(ctr)
                    arr(ctr) = i
                End If
            End If
        Next
        b = arr
        Return ctr
    End Function
    ''' <summary>
    ''' The rectangle's origin is P1 and its size is P2 - P1, so P1 (10,20) and P2 (50,80) give a 40
    ''' by 60 box. P is passed ByRef but is only read.
    ''' </summary>
    Public Function PickWater(ByRef P As Vector2D) As Integer
        For i = 0 To nWater
            If Water(i).IsExpired = False Then
                If IsInRect(P, Water(i).P1, Water(i).P2.X - Water(i).P1.X, Water(i).P2.Y - Water(i).P1.Y) Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Partitions store their origin and size directly and are handed to IsInRect unchanged; the
    ''' first live match wins.
    ''' </summary>
    Public Function PickPartition(ByRef P As Vector2D) As Integer
        For i = 0 To nPartitions
            If Partitions(i).IsExpired = False Then
                If IsInRect(P, Partitions(i).Pos, Partitions(i).Width, Partitions(i).Height) Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' On a hit, CurrentPiece is returned, and bodies of physics objects, chain links and crystals
    ''' are set to ignore physics until mouse-up. On a miss, SuperPick has set CurrentPiece.Type to
    ''' none, and the function returns the default Pick_Structure because its result is never
    ''' assigned.
    ''' </summary>
    Public Function MousePick_Mousedown(ByVal Mousex As Single, ByVal Mousey As Single) As Pick_Structure
        Dim Result As Boolean = SuperPick(New Vector2D(Mousex, Mousey), CurrentPiece)
        If Result = True Then
            If CurrentPiece.Type = Object_Category.PhysicsObject Then
                ' The velocity is saved before the body is detached, so mouse-up can restore it
                ' for fixed objects.
                If PhysicsObjects(CurrentPiece.CategoryRef).Fixed = True Then
                    MousePickVelocity = PEngine.Velocity(Pick_GetPhysicsRef(CurrentPiece))
                End If
                PEngine.IgnoresPhysics(Pick_GetPhysicsRef(CurrentPiece), True)
            ElseIf CurrentPiece.Type = Object_Category.Chain Then
                PEngine.IgnoresPhysics(Pick_GetPhysicsRef(CurrentPiece), True)
            ElseIf CurrentPiece.Type = Object_Category.Crystal Then
                PEngine.IgnoresPhysics(Pick_GetPhysicsRef(CurrentPiece), True)
            End If
            MousePick_Mousedown = CurrentPiece
        Else
        End If
    End Function
    ''' <summary>
    ''' Each call moves the dragged item straight to the mouse point. It does nothing while no drag
    ''' is active.
    ''' </summary>
    Public Sub MousePick_Mousemove(ByVal Mousex As Single, ByVal Mousey As Single)
        If Not CurrentPiece.Type = Object_Category.none Then
            Move(CurrentPiece, New Vector2D(Mousex, Mousey))
        End If
    End Sub
    ''' <summary>
    ''' Only the three body kinds are handed back to physics. A fixed physics object is also locked
    ''' through LockObjectPosition and given back the velocity saved at mouse-down.
    ''' </summary>
    Public Sub MousePick_Mouseup(ByVal Mousex As Single, ByVal Mousey As Single)
        If Not CurrentPiece.Type = Object_Category.none Then
            If (CurrentPiece.Type = Object_Category.Chain) Or (CurrentPiece.Type = Object_Category.PhysicsObject) Or (CurrentPiece.Type = Object_Category.Crystal) Then
                PEngine.IgnoresPhysics(Pick_GetPhysicsRef(CurrentPiece), False)
                If CurrentPiece.Type = Object_Category.PhysicsObject Then
                    If PhysicsObjects(CurrentPiece.CategoryRef).Fixed = True Then
                        LockObjectPosition(CurrentPiece.CategoryRef)
                        PEngine.Velocity(Pick_GetPhysicsRef(CurrentPiece)) = MousePickVelocity
                    End If
                End If
            End If
        End If
        ' CurrentPiece is cleared on every call, even with no drag, so later moves are ignored
        ' until the next mouse-down.
        CurrentPiece.Type = Object_Category.none
    End Sub
    ''' <summary>
    ''' Dispatches on the pick type, and every branch checks its indexes against the matching n*
    ''' count first. Bodies are moved through PEngine.ApplyPosition, while markers and graphics just
    ''' have their stored position replaced. Partition and water picks match no branch and stay
    ''' where they are.
    ''' </summary>
    Public Sub Move(ByVal n As Pick_Structure, ByVal p As Vector2D)
        If n.Type = Object_Category.PhysicsObject Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nObjects) Then
                PEngine.ApplyPosition(Pick_GetPhysicsRef(n), p.X, p.Y)
            End If
        End If
        If n.Type = Object_Category.Chain Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nChains) Then
                If (n.ItemRef > -1) And (n.ItemRef <= Chains(n.CategoryRef).nBodies) Then
                    PEngine.ApplyPosition(Pick_GetPhysicsRef(n), p.X, p.Y)
                End If
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nGraphics) Then
                Graphics(n.CategoryRef).Pos = p
            End If
        End If
        If n.Type = Object_Category.Switch Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nSwitches) Then
                Switches(n.CategoryRef).p = p
            End If
        End If
        If n.Type = Object_Category.Crystal Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nCrystals) Then
                PEngine.ApplyPosition(Pick_GetPhysicsRef(n), p.X, p.Y)
            End If
        End If

        If n.Type = Object_Category.Sound Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nSounds) Then
                Sounds(n.CategoryRef).Pos = p
            End If
        End If
        If n.Type = Object_Category.Motor Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nMotors) Then
                Motors(n.CategoryRef).Pos = p
            End If
        End If
        If n.Type = Object_Category.Timer Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nTimers) Then
                Timers(n.CategoryRef).Pos = p
            End If
        End If
        If n.Type = Object_Category.Joint Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nJoints) Then
                ' Among joints, only FixedHinge joints are moved, by setting their anchor to p;
                ' every other joint type is left alone.
                If Joints(n.CategoryRef).Type = Joint_Enum.FixedHinge Then
                    Dim S As FixedHingeJoint
                    S = DirectCast(Joints(n.CategoryRef).J, FixedHingeJoint)
                    S.Anchor = p
                    Joints(n.CategoryRef).J = S
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills p with the item's position, a with its angle, and Width and Height with its size.
    ''' Picks of other types, or with bad indexes, leave all four outputs as the caller passed them.
    ''' Switch, motor, timer and sound markers get a fixed 16 by 16 box and do not touch a.
    ''' </summary>
    Public Sub GetBoundingBox(ByVal n As Pick_Structure, ByRef p As Vector2D, ByRef a As Single, ByRef Width As Integer, ByRef Height As Integer)
        If n.Type = Object_Category.PhysicsObject Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nObjects) Then
                ' For bodies, position and angle are read from the physics engine, but the size
                ' comes from the values stored in the editor's own arrays.
                PEngine.GetState(PhysicsObjects(n.CategoryRef).PhysicsRef, p, a)
                Width = PhysicsObjects(n.CategoryRef).Width
                Height = PhysicsObjects(n.CategoryRef).Height
            End If
        End If
        If n.Type = Object_Category.Chain Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nChains) Then
                If (n.ItemRef > -1) And (n.ItemRef <= Chains(n.CategoryRef).nBodies) Then
                    PEngine.GetState(Chains(n.CategoryRef).Bodies(n.ItemRef), p, a)
                    Width = Chains(n.CategoryRef).Width
                    Height = Chains(n.CategoryRef).Height
                End If
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nGraphics) Then
                ' A graphic's stored Pos goes through Camera's scaled screen translation and then
                ' its world translation. Half the size is added afterwards so p is the box centre,
                ' and the angle is always 0.
                p = Camera.TranslateScaleVectorScreen(Graphics(n.CategoryRef).Pos, Graphics(n.CategoryRef).Scaling)
                p = Camera.TranslateVectorWorld(p)
                p += New Vector2D(Graphics(n.CategoryRef).Width, Graphics(n.CategoryRef).Height) * 0.5F
                a = 0
                Width = Graphics(n.CategoryRef).Width
                Height = Graphics(n.CategoryRef).Height
            End If
        End If

        If n.Type = Object_Category.Switch Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nSwitches) Then
                p = Switches(n.CategoryRef).p
                Width = 16
                Height = 16
            End If
        End If
        If n.Type = Object_Category.Motor Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nMotors) Then
                p = Motors(n.CategoryRef).Pos
                Width = 16
                Height = 16
            End If
        End If
        If n.Type = Object_Category.Timer Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nTimers) Then
                p = Timers(n.CategoryRef).Pos
                Width = 16
                Height = 16
            End If
        End If
        If n.Type = Object_Category.Sound Then
            If (n.CategoryRef > -1) And (n.CategoryRef <= nSounds) Then
                p = Sounds(n.CategoryRef).Pos
                Width = 16
                Height = 16
            End If
        End If
    End Sub
    ''' <summary>
    ''' For an index outside 0..nObjects, Nothing is returned, which for an Integer result is 0.
    ''' </summary>
    Public Function GetObjectPhysicsRef(ByVal n As Integer) As Integer
        If (n > -1) And (n <= nObjects) Then
            Return PhysicsObjects(n).PhysicsRef
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' For an index outside 0..nObjects, Nothing is returned, which gives the default Vector2D
    ''' value instead of a position read from the engine.
    ''' </summary>
    Public Function GetObjectPos(ByVal n As Integer) As Vector2D
        If (n > -1) And (n <= nObjects) Then
            Return PEngine.GetPos(PhysicsObjects(n).PhysicsRef)
        Else
            Return Nothing
        End If
    End Function
End Class
