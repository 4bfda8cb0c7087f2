' Reads and writes the attributes of level objects for the editor, plus level-wide settings such
' as start and finish points, name, background layout and water parameters. Most accessors take a
' Pick_Structure whose Type selects the object category, whose CategoryRef indexes that category's
' array and whose ItemRef picks one body inside a chain; the rest take a plain index into
' PhysicsObjects. Each accessor checks the category and the index, then either forwards to PEngine
' through the object's physics reference or reads or writes the editor-side array entry. Invalid
' picks are written to the console and yield a default such as 0, False, Nothing or an empty
' string, or they leave everything unchanged.
Imports AdvanceMath

Partial Public Class Level_Editor
    ''' <summary>
    ''' Sound manager that holds the loaded sounds; DeleteObject asks it to remove a sound before
    ''' flagging the editor entry as expired.
    ''' </summary>
    Private SoundMan As SoundFMOD

#Region "BindingProperties"
#Region "PublicObject - Properties"
#Region "Grabbable"
    ''' <summary>
    ''' Returns the position of the picked object: physics-backed categories are asked through
    ''' PEngine, and graphics, switches, motors, sounds and timers return the position stored on
    ''' their editor entry; a pick that matches no branch falls through and returns the default
    ''' Vector2D.
    ''' </summary>
    Public Function GetPos(ByVal n As Pick_Structure) As Vector2D
        If n.Type = Object_Category.PhysicsObject Then
            ' Indices from 0 up to and including nObjects are accepted, so nObjects is treated as
            ' the last valid index rather than a count; every category check in this file follows
            ' the same inclusive pattern.
            If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                Return PEngine.GetPos(Pick_GetPhysicsRef(n))
            End If
        End If
        ' Crystals are resolved through Pick_GetPhysicsRef, so a valid crystal pick returns here.
        If n.Type = Object_Category.Crystal Then
            If n.CategoryRef > -1 And n.CategoryRef <= nCrystals Then
                Return PEngine.GetPos(Pick_GetPhysicsRef(n))
            End If
        End If

        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                ' For a chain both the chain index and the body index within it must be in range,
                ' because each body of a chain has its own position.
                If n.ItemRef > -1 And n.ItemRef <= Chains(n.CategoryRef).nBodies Then
                    Return PEngine.GetPos(Pick_GetPhysicsRef(n))
                End If
            End If
        End If
        ' Graphics have no physics body, so their position is the Pos field kept on the editor
        ' entry.
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Return Graphics(n.CategoryRef).Pos
            End If
        End If
        If n.Type = Object_Category.Switch Then
            If n.CategoryRef > -1 And n.CategoryRef <= nSwitches Then
                Return Switches(n.CategoryRef).p
            End If
        End If
        If n.Type = Object_Category.Motor Then
            If n.CategoryRef > -1 And n.CategoryRef <= nMotors Then
                Return Motors(n.CategoryRef).Pos
            End If
        End If
        If n.Type = Object_Category.Sound Then
            If n.CategoryRef > -1 And n.CategoryRef <= nSounds Then
                Return Sounds(n.CategoryRef).Pos
            End If
        End If
        If n.Type = Object_Category.Timer Then
            If n.CategoryRef > -1 And n.CategoryRef <= nTimers Then
                Return Timers(n.CategoryRef).Pos
            End If
        End If
        If n.Type = Object_Category.Crystal Then
            If n.CategoryRef > -1 And n.CategoryRef <= nCrystals Then
                Return PEngine.GetPos(Crystals(n.CategoryRef).PhysicsRef)
            End If
        End If
        ' Among joints only a FixedHinge yields a position, its anchor; any other joint type falls
        ' through to the default Vector2D.
        If n.Type = Object_Category.Joint Then
            If n.CategoryRef > -1 And n.CategoryRef <= nJoints Then
                If Joints(n.CategoryRef).Type = Joint_Enum.FixedHinge Then
                    Dim J As Physics2DDotNet.Joints.FixedHingeJoint = CType(Joints(n.CategoryRef).J, Physics2DDotNet.Joints.FixedHingeJoint)

                    ' Assigning to the function name sets the return value without leaving, so
                    ' execution runs on to End Function and returns this anchor.
                    GetPos = J.Anchor
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Moves a physics-backed object (physics object, crystal or one chain body) to Pos; because
    ''' ALVector2D carries an angle as well as a linear part, ApplyPosition can set rotation at the
    ''' same time, and any other category is ignored without a message.
    ''' </summary>
    Public Sub SetObjectPos(ByVal n As Pick_Structure, ByVal Pos As Physics2DDotNet.ALVector2D)
        If n.Type = Object_Category.PhysicsObject Then
            If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then PEngine.ApplyPosition(Pick_GetPhysicsRef(n), Pos)
        End If

        If n.Type = Object_Category.Crystal Then
            If n.CategoryRef > -1 And n.CategoryRef <= nCrystals Then PEngine.ApplyPosition(Pick_GetPhysicsRef(n), Pos)
        End If

        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                If n.ItemRef > -1 And n.ItemRef <= Chains(n.CategoryRef).nBodies Then PEngine.ApplyPosition(Pick_GetPhysicsRef(n), Pos)
            End If
        End If
    End Sub
#End Region
#Region "Grabbable"
    ''' <summary>
    ''' Sets the texture index of a physics object, a chain or a graphic, writing only to the editor
    ''' entry; any other category or an out-of-range pick is ignored.
    ''' </summary>
    Public Sub SetTexture(ByVal n As Pick_Structure, ByVal tex As Integer)
        If n.Type = Object_Category.PhysicsObject Then
            If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then PhysicsObjects(n.CategoryRef).Tex = tex
        End If
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                ' ItemRef is checked but not used for the write: the texture is stored on the
                ' whole chain, so every body of the chain shares it.
                If n.ItemRef > -1 And n.ItemRef <= Chains(n.CategoryRef).nBodies Then Chains(n.CategoryRef).Tex = tex
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            ' Only the first animation frame of a graphic is replaced; any later frames keep their
            ' textures.
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then Graphics(n.CategoryRef).Frames(0) = tex
        End If
    End Sub
    ''' <summary>
    ''' Sets the texture used to draw the links between chain bodies; like SetTexture it stores one
    ''' value for the whole chain, and it ignores every other category.
    ''' </summary>
    Public Sub SetJointTexture(ByVal n As Pick_Structure, ByVal tex As Integer)
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                If n.ItemRef > -1 And n.ItemRef <= Chains(n.CategoryRef).nBodies Then Chains(n.CategoryRef).JointTex = tex
            End If
        End If
    End Sub
#End Region
#Region "Grabbable"

    ''' <summary>
    ''' Angle of a physics object addressed by plain index; an out-of-range index reads as 0, and a
    ''' write to it only logs.
    ''' </summary>
    Public Property ObjectAngle(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nObjects Then
                Return PEngine.Angle(PhysicsObjects(n).PhysicsRef)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nObjects Then
                PEngine.Angle(PhysicsObjects(n).PhysicsRef) = value
            Else
                Console.WriteLine("Error : Level_Editor.ObjectAngle : ObjectAngle(" & n & ")")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Angular dampening of a physics object or a whole chain; the getter returns the engine value
    ''' of one body and the setter applies the value to the single body or to every body of the
    ''' chain.
    ''' </summary>
    Public Property AngularDampening(ByVal pick As Pick_Structure) As Single
        Get
            If pick.Type = Object_Category.PhysicsObject Then
                If pick.CategoryRef > -1 And pick.CategoryRef <= nObjects Then
                    Return PEngine.AngularDampening(Pick_GetPhysicsRef(pick))
                End If
            ElseIf pick.Type = Object_Category.Chain Then
                If pick.CategoryRef > -1 And pick.CategoryRef <= nChains Then
                    ' A chain is read through its first body (ItemRef 0), whatever body the caller
                    ' picked.
                    pick.ItemRef = 0
                    Return PEngine.AngularDampening(Pick_GetPhysicsRef(pick))
                End If
            End If
            ' Reaching here means no branch returned, so after logging the getter yields the
            ' default Single, 0.
            Console.WriteLine("Error : Level_Editor.AngularDampening : Object(" & pick.ToString & ")")
        End Get
        Set(ByVal value As Single)
            If pick.Type = Object_Category.PhysicsObject Then
                If pick.CategoryRef > -1 And pick.CategoryRef <= nObjects Then
                    PEngine.AngularDampening(Pick_GetPhysicsRef(pick)) = value
                Else
                    Console.WriteLine("Error : Level_Editor.AngularDampening : Object(" & pick.ToString & ")")
                End If
            ElseIf pick.Type = Object_Category.Chain Then
                If pick.CategoryRef > -1 And pick.CategoryRef <= nChains Then
                    ' The loop runs 0 To nBodies inclusive, matching the inclusive bounds used
                    ' elsewhere, so all bodies of the chain get the same dampening.
                    For i As Integer = 0 To Chains(pick.CategoryRef).nBodies

                        pick.ItemRef = i
                        PEngine.AngularDampening(Pick_GetPhysicsRef(pick)) = value
                    Next
                Else
                    Console.WriteLine("Error : Level_Editor.AngularDampening : Object(" & pick.ToString & ")")
                End If
            Else
                Console.WriteLine("Error : Level_Editor.AngularDampening : Object(" & pick.ToString & ")")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Angle of a physics object, a single chain body or a graphic; physics-backed picks are
    ''' answered by the engine, and graphics use the angle stored on the editor entry.
    ''' </summary>
    Public Property Angle(ByVal n As Pick_Structure) As Single
        Get
            If n.Type = Object_Category.PhysicsObject Or n.Type = Object_Category.Chain Then
                Dim PickIndex As Integer = Pick_GetPhysicsRef(n)
                ' The getter relies on Pick_GetPhysicsRef returning -1 for a pick it cannot
                ' resolve, instead of checking the bounds itself as the setter does.
                If PickIndex <> -1 Then
                    Return PEngine.Angle(PickIndex)
                End If
            End If

            If n.Type = Object_Category.Graphic Then
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Return Graphics(n.CategoryRef).Angle
                End If
            End If
            Console.WriteLine("Error : Level_Editor.Getangle : Object(" & n.ToString & ")")
            Return 0
        End Get
        Set(ByVal value As Single)
            ' Each branch leaves the property on success, so the log line at the end is reached
            ' only by a pick that matched no valid branch.
            If n.Type = Object_Category.PhysicsObject Then
                If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                    PEngine.Angle(Pick_GetPhysicsRef(n)) = value
                    Exit Property
                End If
            End If
            If n.Type = Object_Category.Chain Then
                If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                    If n.ItemRef > -1 And n.ItemRef <= Chains(n.CategoryRef).nBodies Then
                        PEngine.Angle(Pick_GetPhysicsRef(n)) = value
                        Exit Property
                    End If
                End If
            End If
            If n.Type = Object_Category.Graphic Then
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    ' The graphic stores an integer angle, so CInt rounds the value (1.6 becomes
                    ' 2, and 2.5 becomes 2 under CInt's round-half-to-even rule) and the fraction
                    ' is lost.
                    Graphics(n.CategoryRef).Angle = CInt(value)
                    Exit Property
                End If
            End If
            Console.WriteLine("Error : Level_Editor.Angle : Object(" & n.ToString & ")")
        End Set
    End Property
    ''' <summary>
    ''' Deletes an object by marking it expired rather than removing it from its array, so the
    ''' indices of other objects, and the category counts, stay unchanged; physics-backed objects
    ''' are also expired in the engine so they leave the simulation.
    ''' </summary>
    Public Sub DeleteObject(ByVal n As Pick_Structure)
        If n.Type = Object_Category.PhysicsObject Then
            If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                ' The engine body is expired first, then the editor entry is flagged so the editor
                ' also treats it as gone.
                PEngine.ExpireBody(PhysicsObjects(n.CategoryRef).PhysicsRef)
                PhysicsObjects(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                ' Every body of the chain, from 0 through nBodies, is expired in the engine before
                ' the chain itself is flagged.
                For i As Integer = 0 To Chains(n.CategoryRef).nBodies
                    PEngine.ExpireBody(Chains(n.CategoryRef).Bodies(i))
                Next i
                Chains(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Graphics(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Water Then
            If n.CategoryRef > -1 And n.CategoryRef <= nWater Then
                ' Water has a physics logic attached, so its lifetime is expired as well as the
                ' editor flag, which stops its effect in the simulation.
                Water(n.CategoryRef).Logic.Lifetime.IsExpired = True
                Water(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Joint Then
            If n.CategoryRef > -1 And n.CategoryRef <= nJoints Then
                ' A joint is removed only by expiring the physics joint's lifetime; no editor-side
                ' flag is set for it.
                Joints(n.CategoryRef).J.Lifetime.IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Switch Then
            If n.CategoryRef > -1 And n.CategoryRef <= nSwitches Then
                Switches(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Crystal Then
            If n.CategoryRef > -1 And n.CategoryRef <= nCrystals Then
                ' Crystals are handed to Expire_Crystal instead of being flagged inline.
                Expire_Crystal(n.CategoryRef)
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Motor Then
            If n.CategoryRef > -1 And n.CategoryRef <= nMotors Then
                Motors(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Partition Then
            If n.CategoryRef > -1 And n.CategoryRef <= nPartitions Then
                Partitions(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Timer Then
            If n.CategoryRef > -1 And n.CategoryRef <= nTimers Then
                Timers(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Sound Then
            If n.CategoryRef > -1 And n.CategoryRef <= nSounds Then
                ' The sound is removed from the sound manager before its editor entry is flagged.
                SoundMan.Remove_Sound(Sounds(n.CategoryRef).ref)
                Sounds(n.CategoryRef).IsExpired = True
                Exit Sub
            End If
        End If
        ' Reached only when no category matched a valid index, since every successful branch exits
        ' early.
        Console.WriteLine("Error : Level_Editor.Delete Object : Object(" & n.ToString & ")")

    End Sub

    ''' <summary>
    ''' Friction and restitution coefficients of any pick that Pick_GetPhysicsRef can resolve to an
    ''' engine body; unresolvable picks log, and the getter returns Nothing.
    ''' </summary>
    Public Property Coefficients(ByVal n As Pick_Structure) As Physics2DDotNet.Coefficients
        Get
            Dim PickIndex As Integer = Pick_GetPhysicsRef(n)
            If PickIndex <> -1 Then
                Return PEngine.Coefficients(PickIndex)
            Else
                Console.WriteLine("Error : Level_Editor.Coefficients : Object(" & n.ToString & ")")
            End If
            Return Nothing
        End Get
        Set(ByVal value As Physics2DDotNet.Coefficients)
            Dim PickIndex As Integer = Pick_GetPhysicsRef(n)
            If PickIndex <> -1 Then
                PEngine.Coefficients(PickIndex) = value
            Else
                Console.WriteLine("Error : Level_Editor.Coefficients : Object(" & n.ToString & ")")
            End If
        End Set
    End Property

    'Other Properties
    Public Property ObjectMass(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nObjects Then
                Return PEngine.Mass(PhysicsObjects(n).PhysicsRef)
            Else
                Console.WriteLine("Error : Level_Editor.objectmass : Object(" & n.ToString & ")")
                ' Nothing converted to Single is 0, so an invalid index reads as a mass of 0.
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nObjects Then
                PEngine.Mass(PhysicsObjects(n).PhysicsRef) = value
            Else
                Console.WriteLine("Error : Level_Editor.objectmass : Object(" & n.ToString & ")")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Engine tag of a physics object by index; an invalid index reads as a boxed 0, not Nothing.
    ''' </summary>
    Public Property ObjectTag(ByVal n As Integer) As Object
        Get
            If n > -1 And n <= nObjects Then
                Return PEngine.Tag(PhysicsObjects(n).PhysicsRef)
            Else
                Console.WriteLine("Error : Level_Editor.objecttag : Object(" & n.ToString & ")")
                Return 0
            End If
        End Get
        Set(ByVal value As Object)
            If n > -1 And n <= nObjects Then
                PEngine.Tag(PhysicsObjects(n).PhysicsRef) = value
            Else
                Console.WriteLine("Error : Level_Editor.objecttag : Object(" & n.ToString & ")")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Width kept on the editor entry only; the engine body is not changed, and an invalid index
    ''' reads as 0 and ignores writes.
    ''' </summary>
    Public Property Object_Width(ByVal item As Integer) As Integer
        Get
            If item > -1 And item <= nObjects Then
                Return PhysicsObjects(item).Width
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If item > -1 And item <= nObjects Then PhysicsObjects(item).Width = value
        End Set
    End Property
    ''' <summary>
    ''' Height kept on the editor entry only, with the same index handling as Object_Width.
    ''' </summary>
    Public Property Object_Height(ByVal item As Integer) As Integer
        Get
            If item > -1 And item <= nObjects Then
                Return PhysicsObjects(item).Height
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If item > -1 And item <= nObjects Then PhysicsObjects(item).Height = value
        End Set
    End Property
    ''' <summary>
    ''' Mass of a physics object comes from the engine, while a chain's mass is the value stored on
    ''' the chain entry, which SetMass also gives to each body.
    ''' </summary>
    Public Function GetMass(ByVal n As Pick_Structure) As Single
        If n.Type = Object_Category.PhysicsObject Then
            If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                Return PEngine.Mass(Pick_GetPhysicsRef(n))
            End If
        End If
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                Return Chains(n.CategoryRef).Mass
            End If
        End If
        Console.WriteLine("Error : Level_Editor.getmass : Object(" & n.ToString & ")")
        Return 0
    End Function
    ''' <summary>
    ''' Sets the mass of a physics object, or of a chain by giving each body the same mass; an
    ''' unmatched pick is logged.
    ''' </summary>
    Public Sub SetMass(ByVal n As Pick_Structure, ByVal value As Single)
        If n.Type = Object_Category.PhysicsObject Then
            If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                PEngine.Mass(Pick_GetPhysicsRef(n)) = value
                Exit Sub
            End If
        End If
        If n.Type = Object_Category.Chain Then
            If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                ' The chain stores the value it gave each body, so a chain with nBodies 3 (four
                ' bodies) set to 2 has four bodies of mass 2 and GetMass reports 2.
                Chains(n.CategoryRef).Mass = value
                For i As Integer = 0 To Chains(n.CategoryRef).nBodies
                    PEngine.Mass(Chains(n.CategoryRef).Bodies(i)) = value
                Next i
                Exit Sub
            End If
        End If
        Console.WriteLine("Error : Level_Editor.SetMass : Object(" & n.ToString & ")")
    End Sub
    ''' <summary>
    ''' Velocity of a physics object by index, as an ALVector2D that holds both angular and linear
    ''' velocity; an invalid index reads as the default value.
    ''' </summary>
    Public Property ObjectVelocity(ByVal n As Integer) As Physics2DDotNet.ALVector2D
        Get
            If n > -1 And n <= nObjects Then
                Return PEngine.Velocity(PhysicsObjects(n).PhysicsRef)
            Else
                Console.WriteLine("Error : Level_Editor.Object Velocity : Object(" & n.ToString & ")")
                Return Nothing
            End If
        End Get
        Set(ByVal value As Physics2DDotNet.ALVector2D)
            If n > -1 And n <= nObjects Then
                PEngine.Velocity(PhysicsObjects(n).PhysicsRef) = value
            Else
                Console.WriteLine("Error : Level_Editor.Object Velocity : Object(" & n.ToString & ")")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Material of a physics object, a chain or a crystal; writes also push the material's
    ''' coefficients into the engine so the bodies respond to contact to match.
    ''' </summary>
    Public Property Mat(ByVal n As Pick_Structure) As Material.enumMaterial
        Get
            If n.Type = Object_Category.PhysicsObject Then
                If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                    Return PhysicsObjects(n.CategoryRef).Material
                End If
            End If
            If n.Type = Object_Category.Chain Then
                If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                    If n.ItemRef > -1 And n.ItemRef <= Chains(n.CategoryRef).nBodies Then
                        Return Chains(n.CategoryRef).Mat
                    End If
                End If
            End If
            If n.Type = Object_Category.Crystal Then
                If n.CategoryRef > -1 And n.CategoryRef <= nCrystals Then
                    ' Crystals always report Glass, and the setter has no crystal branch, so their
                    ' material cannot be changed here.
                    Return Material.enumMaterial.Glass
                End If
            End If
            ' An unmatched pick falls back to Metal without a console message.
            Return Material.enumMaterial.Metal
        End Get
        Set(ByVal value As Material.enumMaterial)
            If n.Type = Object_Category.PhysicsObject Then
                If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                    PhysicsObjects(n.CategoryRef).Material = value
                    ' Storing the enum alone would not change behaviour; the engine coefficients
                    ' are replaced with those from Material.GetCoefficients.
                    PEngine.Coefficients(PhysicsObjects(n.CategoryRef).PhysicsRef) = Material.GetCoefficients(value)
                    Exit Property
                End If
            End If
            If n.Type = Object_Category.Chain Then
                If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                    If n.ItemRef > -1 And n.ItemRef <= Chains(n.CategoryRef).nBodies Then
                        Chains(n.CategoryRef).Mat = value
                        ' The new coefficients are applied to every body of the chain, not only
                        ' the picked one.
                        For i As Integer = 0 To Chains(n.CategoryRef).nBodies
                            PEngine.Coefficients(Chains(n.CategoryRef).Bodies(i)) = Material.GetCoefficients(value)
                        Next i
                        Exit Property
                    End If
                End If
            End If
            Console.WriteLine("Error : Level_Editor.Mat : Object(" & n.ToString & ")")
        End Set
    End Property

    ''' <summary>
    ''' Flag on the editor entry of a physics object or chain telling whether it may be grabbed; a
    ''' chain is answered as a whole, without checking ItemRef.
    ''' </summary>
    Public Property Grabbable(ByVal n As Pick_Structure) As Boolean
        Get
            If n.Type = Object_Category.PhysicsObject Then
                If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                    Return PhysicsObjects(n.CategoryRef).Grabbable
                End If
            End If
            If n.Type = Object_Category.Chain Then
                If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                    Return Chains(n.CategoryRef).Grabbable
                End If
            End If
            Console.WriteLine("Error : Level_Editor.Grabbable : Object(" & n.ToString & ")")
            Return False
        End Get
        Set(ByVal value As Boolean)

            If n.Type = Object_Category.PhysicsObject Then
                If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                    PhysicsObjects(n.CategoryRef).Grabbable = value
                    Exit Property
                End If
            End If
            If n.Type = Object_Category.Chain Then
                If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                    Chains(n.CategoryRef).Grabbable = value
                    Exit Property
                End If
            End If
            Console.WriteLine("Error : Level_Editor.Grabbable : Object(" & n.ToString & ")")
        End Set
    End Property
    ''' <summary>
    ''' Visibility flag kept on the editor entry of a physics object, chain or graphic; unmatched
    ''' picks log and read as False.
    ''' </summary>
    Public Property Visible(ByVal n As Pick_Structure) As Boolean
        Get
            If n.Type = Object_Category.PhysicsObject Then
                If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                    Return PhysicsObjects(n.CategoryRef).visible
                End If
            End If
            If n.Type = Object_Category.Chain Then
                If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                    Return Chains(n.CategoryRef).Visible
                End If
            End If
            If n.Type = Object_Category.Graphic Then
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Return Graphics(n.CategoryRef).Visible
                End If
            End If
            Console.WriteLine("Error : Level_Editor.Visible : Object(" & n.ToString & ")")
            Return False
        End Get
        Set(ByVal value As Boolean)

            If n.Type = Object_Category.PhysicsObject Then
                If n.CategoryRef > -1 And n.CategoryRef <= nObjects Then
                    PhysicsObjects(n.CategoryRef).visible = value
                    Exit Property
                End If
            End If
            If n.Type = Object_Category.Chain Then
                If n.CategoryRef > -1 And n.CategoryRef <= nChains Then
                    Chains(n.CategoryRef).Visible = value
                    Exit Property
                End If
            End If
            If n.Type = Object_Category.Graphic Then
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Graphics(n.CategoryRef).Visible = value
                    Exit Property
                End If
            End If
            Console.WriteLine("Error : Level_Editor.Visible : Object(" & n.ToString & ")")
        End Set
    End Property
    ''' <summary>
    ''' Texture of a physics object exposed as a file path: reading maps the stored texture index
    ''' back to a path through TMan.
    ''' </summary>
    Public Property ObjectTexturePath(ByVal n As Integer) As String
        Get
            If n > -1 And n <= nObjects Then
                Return TMan.GetTexturePath(PhysicsObjects(n).Tex)
            Else
                Console.WriteLine("Error : Level_Editor.ObjectTexturePath : Object(" & n.ToString & ")")
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If n > -1 And n <= nObjects Then
                ' Writing a path loads it through TMan on the graphics device and stores the
                ' texture index returned, so the property always holds an index, not the path.
                PhysicsObjects(n).Tex = TMan.AddTexture(Grafix.Device, value)
            Else
                Console.WriteLine("Error : Level_Editor.ObjectTexturePath : Object(" & n.ToString & ")")
            End If
        End Set
    End Property
#End Region
#End Region

#Region "PublicLevel Properties"
    ''' <summary>
    ''' Current state of the level, exposed read-only through CurrentState; nothing here writes to
    ''' it.
    ''' </summary>
    Private State As State_Enum
    ''' <summary>
    ''' Backing field for Level_Name.
    ''' </summary>
    Private LevelName As String

#Region "Properties"
    ''' <summary>
    ''' Read-only view of State.
    ''' </summary>
    Public ReadOnly Property CurrentState() As State_Enum
        Get
            Return State
        End Get
    End Property
    ''' <summary>
    ''' Read-only view of bLoading; this code only reads the flag.
    ''' </summary>
    Public ReadOnly Property IsLoading() As Boolean
        Get
            Return bLoading
        End Get
    End Property
    ''' <summary>
    ''' Read-only view of bLevelComplete; this code only reads the flag.
    ''' </summary>
    Public ReadOnly Property IsComplete() As Boolean
        Get
            Return bLevelComplete
        End Get
    End Property

#Region "Level Name"
    ''' <summary>
    ''' First start point of the level; a plain pass-through to LevelStart1 with no checks.
    ''' </summary>
    Public Property Level_Start1() As Vector2D
        Get
            Return LevelStart1
        End Get
        Set(ByVal Value As Vector2D)
            LevelStart1 = Value
        End Set
    End Property
    ''' <summary>
    ''' Second start point, a plain pass-through to LevelStart2.
    ''' </summary>
    Public Property Level_Start2() As Vector2D
        Get
            Return LevelStart2
        End Get
        Set(ByVal Value As Vector2D)
            LevelStart2 = Value
        End Set
    End Property


    ''' <summary>
    ''' First finish point of the level, stored and returned unchanged.
    ''' </summary>
    Public Property Level_Finish1() As Vector2D
        Get
            Return LevelFinish1
        End Get
        Set(ByVal Value As Vector2D)
            LevelFinish1 = Value
        End Set
    End Property
    ''' <summary>
    ''' Second finish point, stored and returned unchanged.
    ''' </summary>
    Public Property Level_Finish2() As Vector2D
        Get
            Return LevelFinish2
        End Get
        Set(ByVal Value As Vector2D)
            LevelFinish2 = Value
        End Set
    End Property
    ''' <summary>
    ''' Level name, stored and returned unchanged.
    ''' </summary>
    Public Property Level_Name() As String
        Get
            Return LevelName
        End Get
        Set(ByVal Value As String)
            LevelName = Value
        End Set
    End Property

#End Region
#End Region

#Region "Private Level Variables"
    ''' <summary>
    ''' Works out where the background sits and how large it is, by placing the camera at each end
    ''' of its bounds and comparing screen coordinates under BackgroundScale; the camera is left at
    ''' the second position, so callers that rely on Camera.Pos must set it again afterwards.
    ''' </summary>
    Public Sub CalculateBackground()
        ' With the camera at the first bounds corner, the screen origin is taken through
        ' TranslateScaleVectorWorld with BackgroundScale to fix the background's position.
        Camera.Pos = Camera.BoundsP1

        BackgroundPos = Camera.TranslateScaleVectorWorld(New Vector2D(0, 0), BackgroundScale)

        ' The camera is moved so that the bottom-right of the screen lines up with the second
        ' bounds corner.
        Camera.Pos = Camera.BoundsP2 - New Vector2D(ScreenWidth, ScreenHeight)

        Dim Br As New Vector2D(ScreenWidth, ScreenHeight)

        ' The background position is mapped back to the screen from this second camera position
        ' and then scaled, giving where its top-left edge lands.
        Dim Tr As Vector2D = Camera.TranslateVectorScreen(BackgroundPos)

        Tr = Camera.ScaleVectorScreen(Tr, BackgroundScale)

        ' Size is the distance from that point to the screen's bottom-right corner; with an 800 by
        ' 600 screen and a top-left of (-200, -100) this gives 1000 by 700, rounded by CInt.
        BackgroundWidth = CInt(Br.X - Tr.X)
        BackgroundHeight = CInt(Br.Y - Tr.Y)
    End Sub

    ''' <summary>
    ''' Background width and height as recomputed by CalculateBackground.
    ''' </summary>
    Private BackgroundWidth As Integer
    Private BackgroundHeight As Integer
    ''' <summary>
    ''' Position and scale consumed and produced by CalculateBackground.
    ''' </summary>
    Private BackgroundPos As Vector2D
    Private BackgroundScale As Single

    ''' <summary>
    ''' Loading and level-complete flags plus start and finish points, exposed through the
    ''' properties above.
    ''' </summary>
    Private bLoading As Boolean
    Private LevelStart1 As Vector2D
    Private LevelStart2 As Vector2D

    Private LevelFinish1 As Vector2D
    Private LevelFinish2 As Vector2D

    Private bLevelComplete As Boolean
#End Region

#Region "PublicLevelEditingProperties - Camera"

    ''' <summary>
    ''' Background texture index; writes of -1 are ignored and the previous texture is kept.
    ''' </summary>
    Public Property Background_Texture() As Integer
        Get
            Return BackgroundTex
        End Get
        Set(ByVal value As Integer)
            If value <> -1 Then
                BackgroundTex = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Changing the scale recomputes the background layout at once, which also moves the camera as
    ''' described in CalculateBackground.
    ''' </summary>
    Public Property Background_Scale() As Single
        Get
            Return BackgroundScale
        End Get
        Set(ByVal Value As Single)
            BackgroundScale = Value
            CalculateBackground()
        End Set
    End Property
    ''' <summary>
    ''' Assigning a width triggers CalculateBackground, which recomputes width and height from the
    ''' camera bounds and moves the camera.
    ''' </summary>
    Public Property Background_Width() As Integer
        Get
            Return BackgroundWidth
        End Get
        Set(ByVal Value As Integer)
            BackgroundWidth = Value
            CalculateBackground()
        End Set
    End Property
    ''' <summary>
    ''' Assigning a height triggers the same recomputation as Background_Width.
    ''' </summary>
    Public Property Background_Height() As Integer
        Get
            Return BackgroundHeight
        End Get
        Set(ByVal Value As Integer)
            BackgroundHeight = Value
            CalculateBackground()
        End Set
    End Property
#End Region

#Region "PublicLevelEditingProperties - Water"
    ''' <summary>
    ''' Texture index used for water, kept in this class.
    ''' </summary>
    Private WaterTex As Integer
    Public Property Water_Texture() As Integer
        Get
            Return WaterTex
        End Get
        Set(ByVal value As Integer)
            ' As with the background, -1 is ignored and the previous water texture stays.
            If value <> -1 Then
                WaterTex = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Density of one water area, read and written on its physics logic; an invalid index reads as
    ''' 0, because Nothing converts to 0 for Single.
    ''' </summary>
    Public Property Water_Density(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.Density
            Else
                Console.WriteLine("Error : Level_Editor.WaterDensity : Object(" & n.ToString & ")")
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nWater Then
                Water(n).Logic.Density = value
            Else
                Console.WriteLine("Error : Level_Editor.WaterDensity : Object(" & n.ToString & ")")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Linear drag of one water area's logic, with the same index checks and 0 default as
    ''' Water_Density.
    ''' </summary>
    Public Property Water_LinearDragCoefficient(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.LinearDragCoefficient
            Else
                Console.WriteLine("Error : Level_Editor.WaterDragCoeficient : Object(" & n.ToString & ")")
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nWater Then
                Water(n).Logic.LinearDragCoefficient = value
            Else
                Console.WriteLine("Error : Level_Editor.WaterDragCoeficient : Object(" & n.ToString & ")")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rotational drag of one water area's logic; out-of-range indices log the same message as
    ''' linear drag and read as 0.
    ''' </summary>
    Public Property Water_RotationalDragCoefficient(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nWater Then
                Return Water(n).Logic.RotationalDragCoefficient
            Else
                Console.WriteLine("Error : Level_Editor.WaterDragCoeficient : Object(" & n.ToString & ")")
                Return Nothing
            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nWater Then
                Water(n).Logic.RotationalDragCoefficient = value
            Else
                Console.WriteLine("Error : Level_Editor.WaterDragCoeficient : Object(" & n.ToString & ")")
            End If
        End Set
    End Property
    'Objects

    'Joints

    'Water

    'Chains

    'Switches

    'Motors

    'Crystals

    'Graphics

    'Partitions

    'Sounds

    'Timers
#End Region
#End Region
#End Region

End Class
