' Gives index-checked access to the level's graphics entries and joints, and builds physics joints
' between objects the user has picked. Every indexed accessor treats its count field (nGraphics,
' nJoints, nChains, nBodies) as the highest valid index, so valid indices run from 0 to that count
' inclusive. Each Add…Joint function turns its Pick_Structure arguments into engine body
' references through Pick_GetPhysicsRef and asks PEngine to create the joint. Only when PEngine
' returns a joint does the function append a record to Joints and then register the joint with
' PEngine.AddJoint. The Joint_* properties and chain helpers then read or change stored joints by
' index, branching on the joint's runtime type. They report a bad index or unsupported type on the
' console, and their getters return -1 or Nothing.
Imports AdvanceMath

Partial Public Class Level_Editor

    'PhysicsObjects

    'Joints

    'Chains

    'Crystals

    'Graphics
    Public Property Graphics_Lifetime(ByVal n As Integer) As Single
        Get
            ' Valid indices are 0 through nGraphics inclusive. An index outside that range skips
            ' the Return, so the getter yields the Single default of 0 and logs nothing.
            If n > -1 And n <= nGraphics Then
                Return Graphics(n).Lifetime
            Else
            End If
        End Get
        Set(ByVal value As Single)
            ' An out-of-range index is ignored silently; no entry is created or resized.
            If (n > -1 And n <= nGraphics) Then
                Graphics(n).Lifetime = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Frames holds one texture reference per animation frame. The getter hands back the stored
    ''' array itself, so writing into it changes the entry directly without touching nFrames. An
    ''' out-of-range item returns Nothing.
    ''' </summary>
    Public Property Graphics_Frames(ByVal n As Integer) As Integer()
        Get
            If (n > -1 And n <= nGraphics) Then
                Return Graphics(n).Frames
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Integer())
            If (n > -1 And n <= nGraphics) Then
                Graphics(n).Frames = value
                ' nFrames is kept as the highest frame index, not the count. A 4-element array
                ' gives 3, and an empty array gives -1, which makes Graphics_Texture reject every
                ' frame. Length is read at once, so the value assigned must be an array, not
                ' Nothing.
                Graphics(n).nFrames = Graphics(n).Frames.Length - 1
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the highest frame index kept up to date by the Graphics_Frames setter. An
    ''' out-of-range item gives 0, the same value a one-frame entry has.
    ''' </summary>
    Public ReadOnly Property Graphics_nFrames(ByVal n As Integer) As Integer
        Get
            If n > -1 And n <= nGraphics Then
                Return Graphics(n).nFrames
            Else
            End If
        End Get
    End Property
    Public Property Graphics_AnimSpeed(ByVal n As Integer) As Single
        Get
            ' Speed is returned unchanged; an out-of-range index falls through to the Single
            ' default of 0.
            If n > -1 And n <= nGraphics Then
                Return Graphics(n).Speed
            Else

            End If
        End Get
        Set(ByVal value As Single)
            ' Only an existing entry's speed is changed; other indices do nothing.
            If n > -1 And n <= nGraphics Then
                Graphics(n).Speed = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Checked on two levels, first item against nGraphics, then frame against that item's nFrames.
    ''' For example, with nFrames 3, frame 3 is read and frame 4 returns 0.
    ''' </summary>
    Public Property Graphics_Texture(ByVal item As Integer, ByVal frame As Integer) As Integer
        Get
            If (item > -1 And item <= nGraphics) Then
                ' This check is a nested If rather than joined with And. VB's And evaluates both
                ' sides, so a combined test would index Graphics(item) even when item is out of
                ' range.
                If (frame > -1 And frame <= Graphics(item).nFrames) Then
                    Return Graphics(item).Frames(frame)
                Else

                End If
            Else
            End If
        End Get
        Set(ByVal value As Integer)
            If (item > -1 And item <= nGraphics) Then
                ' The setter uses the same two guards and replaces one slot in place; the array
                ' length and nFrames stay as they were.
                If (frame > -1 And frame <= Graphics(item).nFrames) Then
                    Graphics(item).Frames(frame) = value
                End If
            End If
        End Set
    End Property
    Public Property Graphics_Scaling(ByVal item As Integer) As Single
        Get
            ' Scaling, Width and Height follow one pattern: the getter returns 0 for an
            ' out-of-range item and the setter does nothing.
            If (item > -1 And item <= nGraphics) Then
                Return Graphics(item).Scaling
            Else
            End If
        End Get
        Set(ByVal value As Single)
            If (item > -1 And item <= nGraphics) Then
                Graphics(item).Scaling = value
            End If
        End Set
    End Property
    Public Property Graphics_Width(ByVal item As Integer) As Integer
        Get
            ' Out-of-range items give the Integer default of 0.
            If (item > -1 And item <= nGraphics) Then
                Return Graphics(item).Width
            Else
            End If
        End Get
        Set(ByVal value As Integer)
            If (item > -1 And item <= nGraphics) Then
                Graphics(item).Width = value
            End If
        End Set
    End Property
    Public Property Graphics_Height(ByVal item As Integer) As Integer
        Get
            ' Out-of-range items give the Integer default of 0, the same as for Width.
            If (item > -1 And item <= nGraphics) Then
                Return Graphics(item).Height
            Else
            End If
        End Get
        Set(ByVal value As Integer)
            If (item > -1 And item <= nGraphics) Then
                Graphics(item).Height = value
            End If
        End Set
    End Property

    'Mouse Picks

    Public Function Pick_GetPhysicsRef(ByVal pick As Pick_Structure) As Integer
        ' Resolves a pick to the body reference the physics engine uses. For a chain, CategoryRef
        ' selects the chain and ItemRef one of its bodies. For example, CategoryRef 1 and ItemRef
        ' 4 return Chains(1).Bodies(4), provided nChains is at least 1 and that chain's nBodies at
        ' least 4.
        If pick.Type = Object_Category.Chain Then
            If (pick.CategoryRef > -1) And (pick.CategoryRef <= Me.nChains) Then
                ' These checks are nested rather than joined with And, so Chains(pick.CategoryRef)
                ' is only indexed after CategoryRef has been checked.
                If (pick.ItemRef > -1) And (pick.ItemRef <= Me.Chains(pick.CategoryRef).nBodies) Then
                    Return Me.Chains(pick.CategoryRef).Bodies(pick.ItemRef)
                End If
            End If
        Else
            ' Physics objects and crystals each carry a single PhysicsRef, so ItemRef is ignored
            ' for them.
            If pick.Type = Object_Category.PhysicsObject Then
                If (pick.CategoryRef > -1) And (pick.CategoryRef <= Me.nObjects) Then
                    Return Me.PhysicsObjects(pick.CategoryRef).PhysicsRef
                End If
            Else
                If pick.Type = Object_Category.Crystal Then
                    If (pick.CategoryRef > -1) And (pick.CategoryRef <= Me.nCrystals) Then
                        Return Me.Crystals(pick.CategoryRef).PhysicsRef
                    End If
                End If
            End If
        End If
        ' Any other pick type, such as Object_Category.Joint, or any out-of-range reference falls
        ' through to -1. The Add…Joint functions pass that -1 straight to PEngine without checking
        ' it.
        Return -1

    End Function

    'Joints

    Public Function AddStiffHingeJoint(ByVal Body1 As Pick_Structure, ByVal Body2 As Pick_Structure, ByVal Anchor As Vector2D) As Integer
        ' nJoint stays -1 unless PEngine returns a joint, so -1 tells the caller that Joints and
        ' nJoints were left untouched.
        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.StiffHingeJoint
        J = Me.PEngine.AddStiffHingeJoint(Pick_GetPhysicsRef(Body1), Pick_GetPhysicsRef(Body2), Anchor)
        If J IsNot Nothing Then
            ' The count is raised before the ReDim so that the new slot's index equals the new
            ' nJoints. With nJoints at 2, it becomes 3, the array is resized to 0..3 and 3 is
            ' returned. ReDim Preserve copies the whole array on every add.
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .B2 = Body2
                .J = J
                ' P records the single world anchor the joint was created at, next to the picks it
                ' connects.
                .P = Anchor
                .Type = Joint_Enum.StiffHinge
            End With
            ' Creating the joint and registering it with PEngine.AddJoint are separate steps.
            ' Every Add…Joint function here does both, only after the record is stored.
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    Public Function AddStiffHingeJoint(ByVal Body1 As Pick_Structure, ByVal Body2 As Pick_Structure, ByVal A1 As Vector2D, ByVal A2 As Vector2D, ByVal HingeSoftness As Single, ByVal HingeDistTol As Single, ByVal AngleSoftness As Single, ByVal Angle As Single) As Integer
        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.StiffHingeJoint

        ' This overload takes one anchor per body instead of a shared anchor.
        J = Me.PEngine.AddStiffHingeJoint(Pick_GetPhysicsRef(Body1), Pick_GetPhysicsRef(Body2), A1, A2)


        If J IsNot Nothing Then
            ' Softness, tolerance and angle are set on the new joint before it is recorded and
            ' registered, so the engine never holds it with its default settings.
            J.HingeSoftness = HingeSoftness
            J.DistanceTolerance = HingeDistTol
            J.AngleSoftness = AngleSoftness
            J.Angle = Angle
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            ' P is not assigned because there is no single anchor. This entry's P keeps whatever
            ' the ReDim put in the new slot.
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .B2 = Body2
                .J = J
                .Type = Joint_Enum.StiffHinge
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    Public Function AddHingeJoint(ByVal Body1 As Pick_Structure, ByVal Body2 As Pick_Structure, ByVal Anchor As Vector2D) As Integer

        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.HingeJoint
        ' Creates a plain hinge at a shared anchor with PEngine's default tolerance and softness;
        ' the record is stored the same way as for stiff hinges.
        J = Me.PEngine.AddHingeJoint(Pick_GetPhysicsRef(Body1), Pick_GetPhysicsRef(Body2), Anchor)
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .B2 = Body2
                .J = J
                .P = Anchor
                .Type = Joint_Enum.Hinge
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If

        Return nJoint

    End Function

    Public Function AddSpringJoint(ByVal Body1 As Pick_Structure, ByVal Body2 As Pick_Structure, ByVal Anchor As Vector2D) As Integer
        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.SpringJoint

        ' The anchor is not passed to PEngine for a spring; it is only kept in P for the editor's
        ' own use.
        J = Me.PEngine.AddSpringJoint(Pick_GetPhysicsRef(Body1), Pick_GetPhysicsRef(Body2))
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .B2 = Body2
                .J = J
                .P = Anchor
                .Type = Joint_Enum.Spring
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If

        Return nJoint

    End Function

    Public Function AddHingeJoint(ByVal Body1 As Pick_Structure, ByVal Body2 As Pick_Structure, ByVal Anchor As Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Integer
        Dim nJoint As Integer = -1

        Dim J As Physics2DDotNet.Joints.HingeJoint
        ' This overload hands distance tolerance and softness to PEngine when the joint is
        ' created, instead of setting them afterwards.
        J = Me.PEngine.AddHingeJoint(Pick_GetPhysicsRef(Body1), Pick_GetPhysicsRef(Body2), Anchor, Disttol, Softness)
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .B2 = Body2
                .J = J
                .P = Anchor
                .Type = Joint_Enum.Hinge
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If

        Return nJoint

    End Function

    Public Function AddHingeJoint(ByVal Body1 As Pick_Structure, ByVal Body2 As Pick_Structure, ByVal Anchor1 As Vector2D, ByVal Anchor2 As Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Integer
        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.HingeJoint
        ' Hinge with a separate anchor per body; as with the two-anchor stiff hinge, P is left
        ' unassigned.
        J = Me.PEngine.AddHingeJoint(Pick_GetPhysicsRef(Body1), Pick_GetPhysicsRef(Body2), Anchor1, Anchor2, Disttol, Softness)
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .B2 = Body2
                .J = J
                .Type = Joint_Enum.Hinge
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    ''' <summary>
    ''' A fixed hinge ties a single body to a point, so only B1 is filled in and B2 keeps the new
    ''' slot's default.
    ''' </summary>
    Public Function AddFixedHingeJoint(ByVal Body1 As Pick_Structure, ByVal Anchor As Vector2D) As Integer
        Dim nJoint As Integer = -1

        Dim J As Physics2DDotNet.Joints.FixedHingeJoint
        J = Me.PEngine.AddFixedHingeJoint(Pick_GetPhysicsRef(Body1), Anchor)
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .J = J
                .P = Anchor
                .Type = Joint_Enum.FixedHinge
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    Public Function AddFixedHingeJoint(ByVal Body1 As Pick_Structure, ByVal Anchor As Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Integer
        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.FixedHingeJoint
        ' This overload is the same as the one-anchor version, except that tolerance and softness
        ' go to PEngine at creation.
        J = Me.PEngine.AddFixedHingeJoint(Pick_GetPhysicsRef(Body1), Anchor, Disttol, Softness)
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .J = J
                .P = Anchor
                .Type = Joint_Enum.FixedHinge
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    Public Function AddFixedHingeJoint(ByVal Body1 As Pick_Structure, ByVal Anchor1 As Vector2D, ByVal Anchor2 As Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Integer
        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.FixedHingeJoint
        ' Two anchors with one body; P is not assigned, so only the engine joint knows where the
        ' hinge is.
        J = Me.PEngine.AddFixedHingeJoint(Pick_GetPhysicsRef(Body1), Anchor1, Anchor2, Disttol, Softness)
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .J = J
                .Type = Joint_Enum.FixedHinge
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    ''' <summary>
    ''' A fixed-angle joint holds one body's rotation and takes no anchor, so neither B2 nor P is
    ''' set.
    ''' </summary>
    Public Function AddFixedAngleJoint(ByVal Body1 As Pick_Structure) As Integer
        Dim nJoint As Integer = -1

        Dim J As Physics2DDotNet.Joints.FixedAngleJoint
        J = Me.PEngine.AddFixedAngleJoint(Pick_GetPhysicsRef(Body1))
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .J = J
                .Type = Joint_Enum.FixedAngle
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    Public Function AddFixedAngleJoint(ByVal Body1 As Pick_Structure, ByVal Softness As Single) As Integer
        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.FixedAngleJoint
        ' Softness goes to PEngine at creation; the angle is left at whatever PEngine chooses.
        J = Me.PEngine.AddFixedAngleJoint(Pick_GetPhysicsRef(Body1), Softness)
        If J IsNot Nothing Then
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .J = J

                .Type = Joint_Enum.FixedAngle
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    Public Function AddFixedAngleJoint(ByVal Body1 As Pick_Structure, ByVal Softness As Single, ByVal Angle As Single) As Integer
        Dim nJoint As Integer = -1
        Dim J As Physics2DDotNet.Joints.FixedAngleJoint
        ' This overload creates the joint with the given softness and then overrides its Angle,
        ' before recording and registering it.
        J = Me.PEngine.AddFixedAngleJoint(Pick_GetPhysicsRef(Body1), Softness)
        If J IsNot Nothing Then
            J.Angle = Angle
            Me.nJoints += 1
            nJoint = Me.nJoints
            ReDim Preserve Me.Joints(Me.nJoints)
            With Me.Joints(Me.nJoints)
                .B1 = Body1
                .J = J

                .Type = Joint_Enum.FixedAngle
            End With
            PEngine.AddJoint(Me.Joints(Me.nJoints).J)
        End If
        Return nJoint

    End Function

    ''' <summary>
    ''' Reads the Joint_Enum recorded when the joint was added. An out-of-range index is logged and
    ''' returns -1 converted to Joint_Enum.
    ''' </summary>
    Public ReadOnly Property Joint_GetType(ByVal i As Integer) As Joint_Enum
        Get
            If (i > -1) And (i <= Me.nJoints) Then
                Return Me.Joints(i).Type
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.Joint_GetType : Joint({0})", i))
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter hands back the engine joint object for index i, or Nothing with a console line
    ''' for a bad index.
    ''' </summary>
    Public Property Joint_Joint(ByVal i As Integer) As Physics2DDotNet.Joints.Joint
        Get
            If (i > -1) And (i <= Me.nJoints) Then
                Return Me.Joints(i).J
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.Joint_Joint : Joint({0})", i))
                Return Nothing
            End If
        End Get
        Set(ByVal value As Physics2DDotNet.Joints.Joint)
            If (i > -1) And (i <= Me.nJoints) Then
                Me.Joints(i).J = value
            Else
                Console.WriteLine(String.Format("Error : Level_Editor.Joint_Joint : Joint({0})", i))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Chain softness is stored once per chain and returned from that field rather than read from
    ''' the chain's joints. ItemRef is ignored; a non-chain pick or bad CategoryRef logs and returns
    ''' -1.
    ''' </summary>
    Public Function GetChainJointSoftness(ByVal n As Pick_Structure) As Single
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= Me.nChains Then
                Return Me.Chains(n.CategoryRef).Softness
            Else

            End If
        Else
        End If
        Console.WriteLine(String.Format("Error : Level_Editor.GetChainJointSoftness : Pick : {0}", n.ToString))
        Return -1
    End Function

    ''' <summary>
    ''' Writes the chain-level value first and then every joint of the chain, so the stored value
    ''' and the live joints agree afterwards.
    ''' </summary>
    Public Sub SetChainJointSoftness(ByVal n As Pick_Structure, ByVal value As Single)
        Dim i As Integer
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= Me.nChains Then
                Me.Chains(n.CategoryRef).Softness = value
                ' The bound is inclusive, so joints 0 through nJoints are updated; a chain whose
                ' nJoints is -1 runs the loop zero times.
                For i = 0 To Me.Chains(n.CategoryRef).nJoints
                    Me.Chains(n.CategoryRef).Joints(i).j.Softness = value
                Next
                ' Exit Sub skips the console line below, which is reached only on a bad pick.
                Exit Sub
            Else
            End If
        Else
        End If
        Console.WriteLine(String.Format("Error : Level_Editor.GetChainJointSoftness : Pick : {0}", n.ToString))
    End Sub

    ''' <summary>
    ''' Distance tolerance works like softness: one value per chain, -1 and a console line for a
    ''' non-chain pick or bad CategoryRef.
    ''' </summary>
    Public Function GetChainJointDistTol(ByVal n As Pick_Structure) As Single
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= Me.nChains Then
                Return Me.Chains(n.CategoryRef).DistTol
            Else

            End If
        Else
        End If
        Console.WriteLine(String.Format("Error : Level_Editor.GetChainJointDisttol : Pick : {0}", n.ToString))
        Return -1
    End Function

    ''' <summary>
    ''' Stores the chain value, then pushes it to each chain joint's DistanceTolerance over the same
    ''' inclusive range 0..nJoints.
    ''' </summary>
    Public Sub SetChainJointDistTol(ByVal n As Pick_Structure, ByVal value As Single)
        Dim i As Integer
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= Me.nChains Then
                Me.Chains(n.CategoryRef).DistTol = value
                For i = 0 To Me.Chains(n.CategoryRef).nJoints
                    Me.Chains(n.CategoryRef).Joints(i).j.DistanceTolerance = value
                Next
                Exit Sub
            Else
            End If
        Else
        End If
        Console.WriteLine(String.Format("Error : Level_Editor.SetChainJointDisttol : Pick : {0}", n.ToString))
    End Sub

    ''' <summary>
    ''' Works only on a picked joint whose recorded Type is FixedHinge. Any other pick, index or
    ''' joint type falls through to the console line.
    ''' </summary>
    Public Sub CentreJoint(ByVal p As Pick_Structure)
        If p.Type = Object_Category.Joint Then
            If (p.CategoryRef > -1) And (p.CategoryRef <= Me.nJoints) Then
                If Me.Joints(p.CategoryRef).Type = Joint_Enum.FixedHinge Then
                    Dim FH As Physics2DDotNet.Joints.FixedHingeJoint
                    FH = Me.Joints(p.CategoryRef).J
                    ' The world anchor moves to the first body's current position, and the local
                    ' anchor offset is zeroed, so the pivot sits at the body's position rather
                    ' than offset from it. The stored P is not changed here.
                    FH.Anchor = FH.Bodies(0).State.Position.Linear
                    FH.LocalAnchor = New Vector2D(0, 0)
                    Me.Joints(p.CategoryRef).J = FH

                    Exit Sub
                Else
                End If
            Else
            End If
        Else
        End If
        Console.WriteLine(String.Format("Error : Level_Editor.Centre Joint : Pick : {0}", p.ToString))
    End Sub

    ''' <summary>
    ''' Angle softness exists only on StiffHingeJoint among the types handled here. Any other joint
    ''' type, or a bad index, logs and makes the getter return -1.
    ''' </summary>
    Public Property Joint_AngleSoftness(ByVal i As Integer) As Single
        Get
            If (i > -1) And (i <= nJoints) Then
                ' The TypeOf test guards the narrowing assignment below; a joint of another type
                ' would throw InvalidCastException there.
                If TypeOf Joints(i).J Is Physics2DDotNet.Joints.StiffHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.StiffHingeJoint
                    j = Joints(i).J
                    Return j.AngleSoftness
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_AngleSoftness : Joint({0})", i))
            Return -1
        End Get
        Set(ByVal value As Single)
            ' The setter applies the value only to a stiff hinge and leaves by Exit Property, so
            ' the console line runs only on failure.
            If (i > -1) And (i <= nJoints) Then
                If TypeOf (Joints(i).J) Is Physics2DDotNet.Joints.StiffHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.StiffHingeJoint
                    j = Joints(i).J
                    j.AngleSoftness = value
                    Joints(i).J = j
                    Exit Property
                End If
            End If
            Console.WriteLine(String.Format("Level_Editor.Joints_angleSoftness : Joint({0}) does not exist", i))
        End Set
    End Property

    ''' <summary>
    ''' Hinge softness works the same as angle softness: only a StiffHingeJoint qualifies, and
    ''' anything else logs and gives -1.
    ''' </summary>
    Public Property Joint_HingeSoftness(ByVal i As Integer) As Single
        Get
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is Physics2DDotNet.Joints.StiffHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.StiffHingeJoint
                    j = Joints(i).J
                    Return j.HingeSoftness
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_HingeSoftness : Joint({0})", i))
            Return -1
        End Get
        Set(ByVal value As Single)
            ' Only a stiff hinge at a valid index is changed; the console line runs only when that
            ' fails.
            If (i > -1) And (i <= nJoints) Then
                If TypeOf (Joints(i).J) Is Physics2DDotNet.Joints.StiffHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.StiffHingeJoint
                    j = Joints(i).J
                    j.HingeSoftness = value
                    Joints(i).J = j
                    Exit Property
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_HingeSoftness : Joint({0})", i))
        End Set
    End Property

    ''' <summary>
    ''' Softness is read from the first of four types the joint matches: HingeJoint,
    ''' FixedHingeJoint, AngleJoint, then FixedAngleJoint. A joint that passes none of these tests
    ''' logs and returns -1.
    ''' </summary>
    Public Property Joint_Softness(ByVal i As Integer) As Single
        Get
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is Physics2DDotNet.Joints.HingeJoint Then
                    Dim j As Physics2DDotNet.Joints.HingeJoint
                    j = Joints(i).J
                    Return j.Softness
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.FixedHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.FixedHingeJoint
                    j = Joints(i).J
                    Return j.Softness
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.AngleJoint Then
                    Dim j As Physics2DDotNet.Joints.AngleJoint
                    j = Joints(i).J
                    Return j.Softness
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.FixedAngleJoint Then
                    Dim j As Physics2DDotNet.Joints.FixedAngleJoint
                    j = Joints(i).J
                    Return j.Softness
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_GetSoftness : Joint({0})", i))
            Return -1
        End Get
        Set(ByVal value As Single)
            ' The setter tries the same four types in the same order and exits on the first match,
            ' so exactly one branch runs for a supported joint.
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is Physics2DDotNet.Joints.HingeJoint Then
                    Dim j As Physics2DDotNet.Joints.HingeJoint
                    j = Joints(i).J
                    j.Softness = value
                    Joints(i).J = j
                    Exit Property
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.FixedHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.FixedHingeJoint
                    j = Joints(i).J
                    j.Softness = value
                    Joints(i).J = j
                    Exit Property
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.AngleJoint Then
                    Dim j As Physics2DDotNet.Joints.AngleJoint
                    j = Joints(i).J
                    j.Softness = value
                    Joints(i).J = j
                    Exit Property
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.FixedAngleJoint Then
                    Dim j As Physics2DDotNet.Joints.FixedAngleJoint
                    j = Joints(i).J
                    j.Softness = value
                    Joints(i).J = j
                    Exit Property
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_SetSoftness : Joint({0})", i))
        End Set
    End Property

    ''' <summary>
    ''' Distance tolerance is handled for HingeJoint, FixedHingeJoint and StiffHingeJoint, tested in
    ''' that order; other joint types log and return -1.
    ''' </summary>
    Public Property Joint_DistTol(ByVal i As Integer) As Single
        Get
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is Physics2DDotNet.Joints.HingeJoint Then
                    Dim j As Physics2DDotNet.Joints.HingeJoint
                    j = Joints(i).J
                    Return j.DistanceTolerance
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.FixedHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.FixedHingeJoint
                    j = Joints(i).J
                    Return j.DistanceTolerance
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.StiffHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.StiffHingeJoint
                    j = Joints(i).J
                    Return j.DistanceTolerance
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_Disttol : Joint({0})", i))
            Return -1
        End Get
        Set(ByVal value As Single)
            ' The setter uses the same three type checks; an unsupported type or bad index leaves
            ' the joint unchanged and only logs.
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is Physics2DDotNet.Joints.HingeJoint Then
                    Dim j As Physics2DDotNet.Joints.HingeJoint
                    j = Joints(i).J
                    j.DistanceTolerance = value
                    Joints(i).J = j
                    Exit Property
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.FixedHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.FixedHingeJoint
                    j = Joints(i).J
                    j.DistanceTolerance = value
                    Joints(i).J = j
                    Exit Property
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.StiffHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.StiffHingeJoint
                    j = Joints(i).J
                    j.DistanceTolerance = value
                    Joints(i).J = j
                    Exit Property
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_Disttol : Joint({0})", i))
        End Set
    End Property

    ''' <summary>
    ''' Angle is handled for AngleJoint, FixedAngleJoint and StiffHingeJoint; other types log and
    ''' return -1.
    ''' </summary>
    Public Property Joint_Angle(ByVal i As Integer) As Single
        Get
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is Physics2DDotNet.Joints.AngleJoint Then
                    Dim j As Physics2DDotNet.Joints.AngleJoint
                    j = Joints(i).J
                    Return j.Angle
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.FixedAngleJoint Then
                    Dim j As Physics2DDotNet.Joints.FixedAngleJoint
                    j = Joints(i).J
                    Return j.Angle
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.StiffHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.StiffHingeJoint
                    j = Joints(i).J
                    Return j.Angle
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_Angle : Joint({0})", i))
            Return -1
        End Get
        Set(ByVal value As Single)
            ' The setter changes the angle on the first matching type and exits. Any other joint
            ' is left as it is, and the console line is written.
            If (i > -1) And (i <= nJoints) Then
                If TypeOf Joints(i).J Is Physics2DDotNet.Joints.AngleJoint Then
                    Dim j As Physics2DDotNet.Joints.AngleJoint
                    j = Joints(i).J
                    j.Angle = value
                    Joints(i).J = j
                    Exit Property
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.FixedAngleJoint Then
                    Dim j As Physics2DDotNet.Joints.FixedAngleJoint
                    j = Joints(i).J
                    j.Angle = value
                    Joints(i).J = j
                    Exit Property
                ElseIf TypeOf Joints(i).J Is Physics2DDotNet.Joints.StiffHingeJoint Then
                    Dim j As Physics2DDotNet.Joints.StiffHingeJoint
                    j = Joints(i).J
                    j.Angle = value
                    Joints(i).J = j
                    Exit Property
                End If
            End If
            Console.WriteLine(String.Format("Error : Level_Editor.Joints_Angle : Joint({0})", i))
        End Set
    End Property
End Class
