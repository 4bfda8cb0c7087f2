' Builds and edits a level's contents. Each Add routine grows one of the arrays (switches, water
' areas, physics objects, chains) by one slot and fills the new entry. It creates the matching
' body or water area through the PEngine wrapper, and the functions return the new index. Every
' array grown here has its counter equal to its upper bound, so valid indices run from 0 to that
' counter, and the checked properties test against it. The Reduced routines rebuild entries from
' stored records, turning texture fields into indices through TMan and Grafix.Device. The public
' routines take editor input and derive coefficients and densities from the chosen material.
Imports AdvanceMath
Imports System.Math
Imports Physics2DDotNet
Imports Physics2DDotNet.Ignorers
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D


Partial Public Class Level_Editor

#Region "Parameters"

    Private Grafix As DX_Grafix
    Private TMan As TextureManager
    ''' <summary>
    ''' Bodies are handled only through the handles this wrapper returns, stored as PhysicsRef or in
    ''' chain Bodies arrays and passed back to its methods.
    ''' </summary>
    Private PEngine As Physics

    'Free Floating Objects
    Private PhysicsObjects() As PhysicsObject_Structure 'Objects Used by the physics engine
    Private Joints() As Joint_Structure
    Private Water() As Water_Structure
    Private Chains() As Bridge_Structure
    Private Switches() As Switch_Structure_NEW
    Private Motors() As Motor_Structure

    'Some additional Games must haves
    Private Graphics() As Graphics_Structure

    Private JointTex As Integer
#End Region

#Region "Motors"

    ''' <summary>
    ''' The motor accessors accept 0 to nMotors inclusive, matching the counter-as-upper-bound rule.
    ''' Anything outside that range raises a plain Exception with a message rather than
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Property Motor_Force(ByVal index As Integer) As ALVector2D
        Get
            If index < 0 Or index > nMotors Then Throw New Exception("Index out of Range")

            Return (Motors(index).Force)
        End Get
        Set(ByVal value As ALVector2D)
            If index < 0 Or index > nMotors Then Throw New Exception("Index out of Range")

            Motors(index).Force = value
        End Set
    End Property
    Public Property Motor_TimeLimit(ByVal index As Integer) As Single
        Get
            If index < 0 Or index > nMotors Then Throw New Exception("Index out of Range")

            Return (Motors(index).TimeLimit)
        End Get
        Set(ByVal value As Single)
            If index < 0 Or index > nMotors Then Throw New Exception("Index out of Range")

            Motors(index).TimeLimit = value
        End Set
    End Property

    Public Property Motor_Active(ByVal index As Integer) As Boolean
        Get
            If index < 0 Or index > nMotors Then Throw New Exception("Index out of Range")

            Return Motors(index).Active
        End Get
        Set(ByVal value As Boolean)
            If index < 0 Or index > nMotors Then Throw New Exception("Index out of Range")

            Motors(index).Active = value
        End Set
    End Property

#End Region

#Region "Functions"

#Region "Switches"


    ''' <summary>
    ''' A new switch is a sensor switch with a trigger distance of 20, active but not yet activated,
    ''' and pointing at no item. Its action list starts empty, so Switch_nActions reports -1 for it.
    ''' </summary>
    Public Function AddSwitch(ByVal Pos As Vector2D) As Integer
        'Adds a Switch to the game

        'Increment The Global Variable and Resize the Array
        nSwitches += 1
        ' ReDim Preserve keeps the existing switches and adds one slot at index nSwitches, which
        ' the lines below fill.
        ReDim Preserve Switches(nSwitches)

        'Store The Info

        Switches(nSwitches).Type = Switch_Type.SensorSwitch

        Switches(nSwitches).p = Pos

        Switches(nSwitches).Distance = 20

        Switches(nSwitches).Active = True
        Switches(nSwitches).Activated = False

        Switches(nSwitches).Item.Type = Object_Category.none
        Switches(nSwitches).Actions = New List(Of Switch_Action_Type)
        Switches(nSwitches).IsExpired = False
        Return nSwitches
    End Function
    ''' <summary>
    ''' Rebuilds a switch from a stored record, copying type, position, distance, item and Active.
    ''' Activated is always reset to False, so a loaded switch starts untriggered.
    ''' </summary>
    Private Function AddReducedSwitch(ByVal P As Reduced_Switch) As Integer
        'Adds a Switch to the game

        'Increment The Global Variable and Resize the Array
        nSwitches += 1
        ReDim Preserve Switches(nSwitches)

        'Store The Info

        Switches(nSwitches).Type = P.Type

        Switches(nSwitches).p = P.p

        Switches(nSwitches).Distance = P.Distance


        Switches(nSwitches).Item = P.Item
        Switches(nSwitches).IsExpired = False

        Switches(nSwitches).Active = P.Active
        Switches(nSwitches).Activated = False

        ' A fresh list receives the record's actions, so adding or removing actions here doesn't
        ' change P's list. P.Actions must not be Nothing, because AddRange rejects it.
        Switches(nSwitches).Actions = New List(Of Switch_Action_Type)
        Switches(nSwitches).Actions.AddRange(P.Actions)
        Return nSwitches
    End Function


    ''' <summary>
    ''' Appends a default-constructed action. A caller can then fill it through Switch_Action at the
    ''' index Switch_nActions now returns.
    ''' </summary>
    Public Sub Switch_AddAction(ByVal iswitch As Integer)
        If iswitch < 0 Or iswitch > nSwitches Then Throw New IndexOutOfRangeException

        Dim a As New Switch_Action_Type
        Switches(iswitch).Actions.Add(a)

    End Sub
    ''' <summary>
    ''' RemoveAt shifts later actions down by one, so any held action index above iAction now names
    ''' the following action.
    ''' </summary>
    Public Sub Switch_DeleteAction(ByVal iswitch As Integer, ByVal iAction As Integer)
        If iswitch < 0 Or iswitch > nSwitches Then Throw New IndexOutOfRangeException
        If iAction < 0 Or iAction > Switches(iswitch).Actions.Count - 1 Then Throw New IndexOutOfRangeException
        Switches(iswitch).Actions.RemoveAt(iAction)
    End Sub

    Public Property Switch_Action(ByVal iSwitch As Integer, ByVal iAction As Integer) As Switch_Action_Type
        Get
            If iSwitch < 0 Or iSwitch > nSwitches Then Throw New IndexOutOfRangeException
            If iAction < 0 Or iAction > Switches(iSwitch).Actions.Count - 1 Then Throw New IndexOutOfRangeException
            Return Switches(iSwitch).Actions.Item(iAction)
        End Get
        Set(ByVal value As Switch_Action_Type)
            If iSwitch < 0 Or iSwitch > nSwitches Then Throw New IndexOutOfRangeException
            If iAction < 0 Or iAction > Switches(iSwitch).Actions.Count - 1 Then Throw New IndexOutOfRangeException
            Switches(iSwitch).Actions.Item(iAction) = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the highest valid action index, not the count: three actions give 2 and an empty
    ''' list gives -1. Loops over actions should therefore run 0 To Switch_nActions.
    ''' </summary>
    Public ReadOnly Property Switch_nActions(ByVal iSwitch As Integer) As Integer
        Get
            If iSwitch < 0 Or iSwitch > nSwitches Then Throw New IndexOutOfRangeException
            Return Switches(iSwitch).Actions.Count - 1
        End Get
    End Property

    ''' <summary>
    ''' Like the other counters, this is the highest switch index, so a loop over switches runs 0 To
    ''' Switch_Count.
    ''' </summary>
    Public ReadOnly Property Switch_Count() As Integer
        Get
            Return nSwitches
        End Get
    End Property
    ''' <summary>
    ''' This accessor and the ones below it have no explicit range check. An index outside the array
    ''' raises the runtime's own IndexOutOfRangeException from the array access.
    ''' </summary>
    Public Property Switch_TypeOf(ByVal n As Integer) As Switch_Type
        Get
            Return Switches(n).Type
        End Get
        Set(ByVal value As Switch_Type)
            Switches(n).Type = value
        End Set
    End Property
    Public Property Switch_Pos(ByVal n As Integer) As Vector2D
        Get
            Return Switches(n).p
        End Get
        Set(ByVal value As Vector2D)
            Switches(n).p = value
        End Set
    End Property

    ''' <summary>
    ''' The item names its target by category and index, the same Pick_Structure form used to tag
    ''' physics bodies.
    ''' </summary>
    Public Property Switch_Item(ByVal n As Integer) As Pick_Structure
        Get
            Return Switches(n).Item
        End Get
        Set(ByVal value As Pick_Structure)
            Switches(n).Item = value
        End Set
    End Property
    Public Property Switch_Distance(ByVal n As Integer) As Single
        Get
            Return Switches(n).Distance
        End Get
        Set(ByVal value As Single)
            Switches(n).Distance = value
        End Set
    End Property

#End Region

#Region "Water"

    ''' <summary>
    ''' Only raises OnShowMessage; whatever handles that event decides how the text is shown.
    ''' </summary>
    Private Sub ShowMessage(ByVal Message As String, ByVal Type As Message_Structure)
        RaiseEvent OnShowMessage(Message, Type)

    End Sub
    ''' <summary>
    ''' Adds a water area with fixed defaults: density 0.02 and both drag coefficients 2.1. It also
    ''' passes 0.95 and 0.02 in the places where the reduced overload passes dampening and
    ''' frequency. The fill is black at alpha 128, half transparent, and the engine's handle is kept
    ''' in Logic.
    ''' </summary>
    Public Sub AddWater(ByVal p1 As Vector2D, ByVal p2 As Vector2D)
        'Add Water
        Dim Density As Single
        Dim LinearDrag As Single
        Dim RotationalDrag As Single

        nWater += 1
        Dim trgWater As Integer = nWater
        ReDim Preserve Water(nWater)
        Water(trgWater).P1 = p1
        Water(trgWater).P2 = p2
        Water(trgWater).col = Color.FromArgb(128, Color.Black)


        RotationalDrag = 2.1F
        LinearDrag = 2.1F
        Density = 0.02F
        Water(trgWater).Logic = PEngine.AddWater(p1, p2, Density, LinearDrag, RotationalDrag, 0.95F, 0.02F, 0)
    End Sub
    ''' <summary>
    ''' Rebuilds a water area from a stored record, passing every wave parameter straight to the
    ''' engine. Unlike the public overload with parameters, it doesn't run Water_Structure.Check on
    ''' the points.
    ''' </summary>
    Private Sub AddReducedWater(ByVal p As Reduced_Water)

        Dim nDiv As Integer = CInt(p.waveNodeCount)
        Dim M As Integer
        ' DivRem leaves the remainder of division by 2 in M, so an odd node count is rounded up to
        ' even: 7 becomes 8, while 8 stays 8.
        Math.DivRem(nDiv, 2, M)
        If M <> 0 Then nDiv += 1

        'Add The Water
        nWater += 1
        ReDim Preserve Water(nWater)
        Dim trgWater As Integer = nWater

        Water(trgWater).P1 = p.p1
        Water(trgWater).P2 = p.p2

        Water(trgWater).col = Color.FromArgb(128, Color.Black)

        ' The points are read back from the new entry, which holds the same values as p.p1 and
        ' p.p2.
        Water(trgWater).Logic = PEngine.AddWater(Water(trgWater).P1, Water(trgWater).P2, p.Density, p.linearDragCoefficient, p.rotationalDragCoefficient, p.waveDampeningCoefficient, p.waveFrequency, p.wavegenMin, p.wavegenMax, p.wavegenStep, nDiv)

    End Sub


    ''' <summary>
    ''' Same as the two-point overload, but density, drags and dampening come from the caller. CInt
    ''' rounds nwaveNumber to the nearest whole number, with halves going to even: 2.5 gives 2 and
    ''' 3.5 gives 4.
    ''' </summary>
    Public Sub AddWater(ByVal p1 As Vector2D, ByVal p2 As Vector2D, ByVal Density As Single, ByVal LinearDrag As Single, ByVal RotationalDrag As Single, ByVal DampeningFactor As Single, ByVal nwaveNumber As Single)

        ' Both points are checked before the counter moves, so anything Check raises leaves nWater
        ' and Water unchanged.
        Water_Structure.Check(p1)
        Water_Structure.Check(p2)

        'Add The Water
        nWater += 1

        Dim trgWater As Integer = nWater
        ReDim Preserve Water(nWater)

        Water(trgWater).P1 = p1
        Water(trgWater).P2 = p2

        Water(trgWater).col = Color.FromArgb(128, Color.Black)

        ' nwaveNumber is the wave node count; the frequency is the default of the two-point
        ' overload.
        Water(trgWater).Logic = PEngine.AddWater(p1, p2, Density, LinearDrag, RotationalDrag, DampeningFactor, 0.02F, CInt(nwaveNumber))
    End Sub


#End Region

#Region "Physics Objects"

#Region "Objects"
    ''' <summary>
    ''' Builds a fixed, non-grabbable rectangle whose long edge runs from p1 to p2 and which extends
    ''' Height to one side of that edge.
    ''' </summary>
    Public Function AddFloor(ByVal p1 As Vector2D, ByVal p2 As Vector2D, ByVal Height As Single, ByVal Mat As Material.enumMaterial, ByVal tex As Integer) As Integer
        'Adds a floor using 2 verticies and a y base
        'Such a floor will be fixed

        Dim newr, newl As Single
        Dim newp0 As Vector2D
        Dim newvert(3) As Vector2D


        Dim distance As Single


        'increment and store in the correct place
        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        distance = GetDistance(p1, p2)

        ' Atan of the slope gives an angle in (-π/2, π/2), so swapping p1 and p2 yields the same
        ' floor. A vertical segment divides by zero in Single arithmetic, giving ±infinity and an
        ' angle of ±π/2.
        newr = Atan((p2.Y - p1.Y) / (p2.X - p1.X))

        PhysicsObjects(nObjects).Width = distance
        PhysicsObjects(nObjects).Height = Height

        PhysicsObjects(nObjects).Tex = tex
        PhysicsObjects(nObjects).Material = Mat
        PhysicsObjects(nObjects).IsExpired = False
        PhysicsObjects(nObjects).Fixed = True
        PhysicsObjects(nObjects).Grabbable = False
        PhysicsObjects(nObjects).visible = True

        ' The vertices form a distance × Height rectangle centred on the origin in body-local
        ' coordinates. The engine places it at newp0, rotated by newr.
        newvert(0).X = -distance / 2
        newvert(0).Y = -Height / 2
        newvert(1).X = distance / 2
        newvert(1).Y = -Height / 2
        newvert(2).X = distance / 2
        newvert(2).Y = (Height) / 2
        newvert(3).X = -distance / 2
        newvert(3).Y = (Height) / 2

        Dim mp As Vector2D = GetMidPoint(p1, p2)

        ' The centre is the segment's midpoint moved Height/2 along the normal (-sin r, cos r).
        ' Example: p1 (0,100), p2 (200,100) and Height 20 give r 0, midpoint (100,100) and centre
        ' (100,110). The box then spans y 100 to 120, with one edge on the segment.
        newp0.X = mp.X + (-Height) * Sin(newr) / 2
        newp0.Y = mp.Y + (Height) * Cos(newr) / 2


        ' This value goes in the argument slot that AddReducedObject fills with GridSpacing. It is
        ' a third of the smaller dimension: a 200 by 20 floor gives 6.66.
        If distance < Height Then
            newl = distance * 0.333
        Else
            newl = Height * 0.333
        End If

        ' The rectangle's edges are subdivided at GlobalMod.SubDivideSize before the body is made.
        ' A mass of 50 is given even though the body is locked in place just below.
        PhysicsObjects(nObjects).PhysicsRef = PEngine.AddCustomObject(Shapes.VertexHelper.Subdivide(newvert, GlobalMod.SubDivideSize), newp0, newr, 50, newl)

        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(Mat))

        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.FixedStruc))
        PEngine.Body_LockPosition(PhysicsObjects(nObjects).PhysicsRef)

        ' The tag maps the engine body back to its category and its slot in PhysicsObjects. Among
        ' the object builders here, only AddFloor and AddReducedObject set one.
        Dim a As New Pick_Structure
        a.Type = Object_Category.PhysicsObject
        a.CategoryRef = nObjects
        PEngine.Tag(PhysicsObjects(nObjects).PhysicsRef) = a

        Return nObjects
    End Function
    ''' <summary>
    ''' Rebuilds a physics object from a stored record. P.Tex is turned into a texture-manager index
    ''' through TMan.AddTexture on the graphics device.
    ''' </summary>
    Private Function AddReducedObject(ByRef P As Reduced_Object) As Integer
        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        PhysicsObjects(nObjects).Fixed = P.Fixed
        PhysicsObjects(nObjects).Width = P.Width
        PhysicsObjects(nObjects).Height = P.Height

        PhysicsObjects(nObjects).Tex = TMan.AddTexture(Grafix.Device, P.Tex)

        PhysicsObjects(nObjects).Material = P.Material
        PhysicsObjects(nObjects).IsExpired = False

        PhysicsObjects(nObjects).visible = P.Visible
        PhysicsObjects(nObjects).Grabbable = P.Grabbable


        ' A GridSpacing of -1 means the record stores no spacing, so 2 is used instead.
        If P.GridSpacing <> -1 Then
            PhysicsObjects(nObjects).PhysicsRef = PEngine.AddCustomObject(P.V, P.P, P.a, P.Mass, P.GridSpacing)
        Else
            Dim lSpacing As Single = 2
            PhysicsObjects(nObjects).PhysicsRef = PEngine.AddCustomObject(P.V, P.P, P.a, P.Mass, lSpacing)
        End If
        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(P.Material))

        ' Velocity and angular dampening are restored after locking. The record's own collision
        ' and ignored groups replace the default ignorer that the public builders use.
        If P.Fixed = True Then PEngine.Body_LockPosition(PhysicsObjects(nObjects).PhysicsRef)
        PEngine.Velocity(PhysicsObjects(nObjects).PhysicsRef) = P.Velocity
        PEngine.AngularDampening(PhysicsObjects(nObjects).PhysicsRef) = P.AngularDampening
        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, P.ColGrps, P.IgnoredGrps)

        'Tag
        Dim a As New Pick_Structure
        a.Type = Object_Category.PhysicsObject
        a.CategoryRef = nObjects

        PEngine.Tag(PhysicsObjects(nObjects).PhysicsRef) = a
        Return nObjects
    End Function
    ''' <summary>
    ''' Rebuilds a chain whose bodies all share one vertex set P.V, and the same mass, material and
    ''' texture. Each body keeps its own position, angle, collision groups and fixed flag, and hinge
    ''' joints then link pairs of bodies.
    ''' </summary>
    Private Function AddReducedChain(ByVal P As Reduced_Chains) As Integer
        nChains += 1
        ReDim Preserve Chains(nChains)

        Chains(nChains).Mass = P.Mass
        Chains(nChains).Width = P.Width
        Chains(nChains).Height = P.Height
        Chains(nChains).Tex = TMan.AddTexture(Grafix.Device, P.Tex)

        ' An empty joint texture name is stored as -1 instead of loading a texture.
        If Not P.JointTex = "" Then
            Chains(nChains).JointTex = TMan.AddTexture(Grafix.Device, P.JointTex)
        Else
            Chains(nChains).JointTex = -1
        End If

        Chains(nChains).Mat = P.Mat
        Chains(nChains).Softness = P.Softness
        Chains(nChains).DistTol = P.DistTol

        Chains(nChains).Spacing = P.Spacing
        Chains(nChains).IsExpired = False
        Chains(nChains).Visible = P.Visible
        Chains(nChains).Grabbable = P.Grabbable


        'Bodies
        Chains(nChains).nBodies = P.nBodies
        ' nBodies is an upper bound, so nBodies + 1 bodies are created, and P.Bodies must hold at
        ' least that many entries.
        ReDim Chains(nChains).Bodies(Chains(nChains).nBodies)

        For i As Integer = 0 To Chains(nChains).nBodies
            If P.GridSpacing <> -1 Then
                Chains(nChains).Bodies(i) = PEngine.AddCustomObject(P.V, P.Bodies(i).P, P.Bodies(i).a, P.Mass, P.GridSpacing)
            Else
                ' With no stored spacing, 5% of the Width × Height diagonal is used: Width 30 and
                ' Height 40 give a diagonal of 50 and a spacing of 2.5.
                Dim pStart As New Vector2D(0, 0)
                Dim pEnd As New Vector2D(P.Width, P.Height)
                Dim lSpacing As Single = GetDistance(pStart, pEnd) * 0.05F
                Chains(nChains).Bodies(i) = PEngine.AddCustomObject(P.V, P.Bodies(i).P, P.Bodies(i).a, P.Mass, lSpacing)
            End If
            PEngine.Body_Coefficients(Chains(nChains).Bodies(i), Material.GetCoefficients(P.Mat))

            PEngine.SetAdvCollisionIgnorer(Chains(nChains).Bodies(i), P.Bodies(i).Colgrps, P.Bodies(i).IgnoredGrps)


            If P.Bodies(i).Fixed = True Then PEngine.Body_LockPosition(Chains(nChains).Bodies(i))
            ' Only bodies of dangerous material get a tag, and it is the string "dangerous" rather
            ' than a Pick_Structure.
            If Material.Dangerous(P.Mat) = True Then PEngine.Tag(Chains(nChains).Bodies(i)) = "dangerous"
        Next i

        'Joints
        Chains(nChains).nJoints = P.nJoints
        ' Joints are built after every body exists, because b1 and b2 index into this chain's
        ' Bodies array. nJoints is also an upper bound, so nJoints + 1 joints are read.
        ReDim Chains(nChains).Joints(Chains(nChains).nJoints)
        For i As Integer = 0 To Chains(nChains).nJoints
            Chains(nChains).Joints(i).b1 = P.Joints(i).b1
            Chains(nChains).Joints(i).b2 = P.Joints(i).b2
            ' Each hinge uses anchors a1 and a2 from the record and the chain-wide DistTol and
            ' Softness. The returned joint is cast to HingeJoint with CType.
            Chains(nChains).Joints(i).j = CType(AddUnmanagedHingeJoint(Chains(nChains).Bodies(P.Joints(i).b1), Chains(nChains).Bodies(P.Joints(i).b2), P.Joints(i).a1, P.Joints(i).a2, P.DistTol, P.Softness), Physics2DDotNet.Joints.HingeJoint)

        Next i
        Return nChains
    End Function

#Region "Create Vertex"
    ''' <summary>
    ''' Builds four transformed vertices for a textured strip along P1–P2. Vertices 0 and 1 are the
    ''' segment ends with Tv 0. Vertices 2 and 3 are the same ends moved Height along (-sin r, cos
    ''' r) with Tv 1, so the whole texture covers the strip. Example: P1 (0,0), P2 (100,0) and
    ''' Height 10 give (0,0), (100,0), (0,10), (100,10).
    ''' </summary>
    Private Function CreateVertBox(ByVal P1 As Vector2D, ByVal p2 As Vector2D, ByVal Height As Single) As CustomVertex.TransformedTextured()

        Dim verts(3) As CustomVertex.TransformedTextured
        Dim r As Single = Atan((p2.Y - P1.Y) / (p2.X - P1.X))

        verts(0).X = P1.X
        verts(0).Y = P1.Y
        verts(0).Tu = 0
        verts(0).Tv = 0

        verts(1).X = p2.X
        verts(1).Y = p2.Y
        verts(1).Tu = 1
        verts(1).Tv = 0

        verts(2).X = P1.X + (-Height) * Sin(r)
        verts(2).Y = P1.Y + (Height) * Cos(r)
        verts(2).Tu = 0
        verts(2).Tv = 1

        verts(3).X = p2.X + (-Height) * Sin(r)
        verts(3).Y = p2.Y + (Height) * Cos(r)
        verts(3).Tu = 1
        verts(3).Tv = 1

        Return verts

    End Function
#End Region
    ''' <summary>
    ''' Makes a ball with an explicit mass. Width and Height both store the diameter, so r 5 gives
    ''' 10. The ball gets the default PhysicsObject ignorer and no tag.
    ''' </summary>
    Public Function AddBall(ByVal x As Single, ByVal y As Single, ByVal r As Single, ByVal mass As Single, ByVal Mat As Material.enumMaterial, ByVal tex As Integer) As Integer
        'Draw a Ball

        'increment and store in the correct place
        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        'create the ball
        PhysicsObjects(nObjects).PhysicsRef = PEngine.AddBall(New Vector2D(x, y), r, mass)

        PhysicsObjects(nObjects).Tex = tex
        PhysicsObjects(nObjects).Width = r * 2
        PhysicsObjects(nObjects).Height = r * 2
        PhysicsObjects(nObjects).IsExpired = False
        PhysicsObjects(nObjects).Grabbable = True
        PhysicsObjects(nObjects).visible = True

        PhysicsObjects(nObjects).Material = Mat
        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(Mat))

        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.PhysicsObject))

        Return nObjects
    End Function
    ''' <summary>
    ''' Same as the mass overload, except that the engine receives the material's density in place
    ''' of a mass.
    ''' </summary>
    Public Function AddBall(ByVal x As Single, ByVal y As Single, ByVal r As Single, ByVal Mat As Material.enumMaterial, ByVal tex As Integer) As Integer
        'Draw a Ball

        'increment and store in the correct place
        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        'create the ball
        PhysicsObjects(nObjects).PhysicsRef = PEngine.AddBallDensity(New Vector2D(x, y), r, Material.GetDensity(Mat))

        PhysicsObjects(nObjects).Tex = tex
        PhysicsObjects(nObjects).Width = r * 2
        PhysicsObjects(nObjects).Height = r * 2
        PhysicsObjects(nObjects).IsExpired = False
        PhysicsObjects(nObjects).Grabbable = True
        PhysicsObjects(nObjects).visible = True

        PhysicsObjects(nObjects).Material = Mat
        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(Mat))

        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.PhysicsObject))

        Return nObjects
    End Function
    ''' <summary>
    ''' Makes a box with an explicit mass; the stored Width and Height are the requested size.
    ''' </summary>
    Public Function AddBox(ByVal x As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal mass As Single, ByVal Mat As Material.enumMaterial, ByVal tex As Integer) As Integer
        'Draw a Box

        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        PhysicsObjects(nObjects).PhysicsRef = PEngine.AddBox(New Vector2D(x, y), Width, Height, mass)

        PhysicsObjects(nObjects).Tex = tex
        PhysicsObjects(nObjects).Width = Width
        PhysicsObjects(nObjects).Height = Height
        PhysicsObjects(nObjects).IsExpired = False
        PhysicsObjects(nObjects).Grabbable = True
        PhysicsObjects(nObjects).visible = True

        PhysicsObjects(nObjects).Material = Mat
        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(Mat))

        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.PhysicsObject))

        Return nObjects
    End Function
    ''' <summary>
    ''' Density overload: the material's density goes to AddBoxDensity in place of a mass.
    ''' </summary>
    Public Function AddBox(ByVal x As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal Mat As Material.enumMaterial, ByVal tex As Integer) As Integer


        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        PhysicsObjects(nObjects).PhysicsRef = PEngine.AddBoxDensity(New Vector2D(x, y), Width, Height, Material.GetDensity(Mat))

        PhysicsObjects(nObjects).Tex = tex
        PhysicsObjects(nObjects).Width = Width
        PhysicsObjects(nObjects).Height = Height
        PhysicsObjects(nObjects).IsExpired = False
        PhysicsObjects(nObjects).Grabbable = True
        PhysicsObjects(nObjects).visible = True

        PhysicsObjects(nObjects).Material = Mat
        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(Mat))

        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.PhysicsObject))

        Return nObjects
    End Function


    ''' <summary>
    ''' Turns a placed graphic into a physics object shaped from its first frame's texture, then
    ''' scales and rotates it to match how the graphic is drawn.
    ''' </summary>
    Public Function AddObjectFromGraphic(ByVal index As Integer, ByVal mat As Material.enumMaterial) As Integer

        Dim theta As Single
        Dim newP As Vector2D
        Dim t_id As Integer = Graphics(index).Frames(0)
        Dim h, w As Integer
        Dim newXf, newYf As Single
        TMan.GetDimensions(t_id, w, h)

        ' The factors compare the drawn size with the texture's pixel size: a 128×64 graphic drawn
        ' from a 64×64 texture gives 2 and 1. Division with / is floating point, so the Integer
        ' sizes don't truncate the result.
        newXf = Graphics(index).Width / w ' Scaling Factors To Account For Changes In Sprites Dimensions
        newYf = Graphics(index).Height / h

        theta = DegreesToRadians(Graphics(index).Angle)
        newP = Graphics(index).Pos
        ' Pos is offset by half the drawn size, so the body is created at the graphic's centre;
        ' the angle was converted from degrees above.
        newP.X += Graphics(index).Width * 1 / 2
        newP.Y += Graphics(index).Height * 1 / 2

        'increment and store in the correct place
        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        Dim tex = TMan.GetTexture(t_id)
        PhysicsObjects(nObjects).PhysicsRef = PEngine.AddFromSurfaceDensity(tex, newP, Material.GetDensity(mat))
        PhysicsObjects(nObjects).Tex = t_id
        ' The recorded size is the texture's unscaled level-0 size. The scaling to the drawn size
        ' happens afterwards, in ScaleObject.
        PhysicsObjects(nObjects).Width = tex.GetSurfaceLevel(0).Description.Width
        PhysicsObjects(nObjects).Height = tex.GetSurfaceLevel(0).Description.Height
        PhysicsObjects(nObjects).IsExpired = False
        PhysicsObjects(nObjects).Grabbable = False
        PhysicsObjects(nObjects).visible = True
        PhysicsObjects(nObjects).Material = mat
        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(mat))

        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.PhysicsObject))


        ' Scaling and rotation run last, after the entry is complete, because ScaleObject and
        ' ObjectAngle act on slot nObjects.
        ScaleObject(nObjects, newXf, newYf)
        ObjectAngle(nObjects) = theta

        Return nObjects

    End Function
    ''' <summary>
    ''' Creates a body from the texture surface at (x, y) with an explicit mass. The recorded size
    ''' is the surface's level-0 pixel size.
    ''' </summary>
    Public Function AddCustomObject(ByVal Tex As Integer, ByVal x As Single, ByVal y As Single, ByVal mass As Single, ByVal Mat As Material.enumMaterial) As Integer


        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        Dim Surf = TMan.GetTexture(Tex)

        PhysicsObjects(nObjects).PhysicsRef = PEngine.AddFromSurface(Surf, New Vector2D(x, y), mass)
        PhysicsObjects(nObjects).Tex = Tex

        PhysicsObjects(nObjects).Width = Surf.GetSurfaceLevel(0).Description.Width
        PhysicsObjects(nObjects).Height = Surf.GetSurfaceLevel(0).Description.Height
        PhysicsObjects(nObjects).IsExpired = False
        PhysicsObjects(nObjects).Grabbable = True
        PhysicsObjects(nObjects).visible = True

        PhysicsObjects(nObjects).Material = Mat
        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(Mat))


        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.PhysicsObject))

        Return nObjects

    End Function
    ''' <summary>
    ''' Density overload: the engine receives the material's density in place of a mass.
    ''' </summary>
    Public Function AddCustomObject(ByVal Tex As Integer, ByVal x As Single, ByVal y As Single, ByVal Mat As Material.enumMaterial) As Integer


        nObjects += 1
        ReDim Preserve PhysicsObjects(nObjects)

        Dim Surf = TMan.GetTexture(Tex)

        PhysicsObjects(nObjects).PhysicsRef = PEngine.AddFromSurfaceDensity(Surf, New Vector2D(x, y), Material.GetDensity(Mat))
        PhysicsObjects(nObjects).Tex = Tex

        PhysicsObjects(nObjects).Width = Surf.GetSurfaceLevel(0).Description.Width
        PhysicsObjects(nObjects).Height = Surf.GetSurfaceLevel(0).Description.Height
        PhysicsObjects(nObjects).IsExpired = False
        PhysicsObjects(nObjects).Grabbable = True
        PhysicsObjects(nObjects).visible = True

        PhysicsObjects(nObjects).Material = Mat
        PEngine.Body_Coefficients(PhysicsObjects(nObjects).PhysicsRef, Material.GetCoefficients(Mat))


        PEngine.SetAdvCollisionIgnorer(PhysicsObjects(nObjects).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.PhysicsObject))

        Return nObjects

    End Function
#End Region

#End Region

#End Region
End Class
