' Replacement for Physics2D.NET: only the members this game calls, written from the game's
' callers; the simulation is handed on to Aether.Physics2D. This file holds the game-visible
' state of a body (ALVector2D, PhysicsState, MassInfo, Lifespan, Coefficients, Matrices, the
' collision ignorer) in the façade's own objects, so the game can read and write it from its own
' thread while the engine steps. Friend members are for the engine only.
Imports System.Collections.Generic
Imports AdvanceMath

Namespace Physics2DDotNet

#Region " ALVector2D "
    ''' <summary>
    ''' An angular part and a linear part: position (angle, point), velocity (angular, linear) or
    ''' force (torque, force). Saved with FilePut/FileGet by the game, so its instance fields must
    ''' stay exactly Angular then Linear.
    ''' </summary>
    Public Structure ALVector2D
        Public Angular As Single
        Public Linear As Vector2D

        ''' <summary>Zero angular and linear parts.</summary>
        Public Shared ReadOnly Zero As New ALVector2D(0, 0, 0)

        Public Sub New(ByVal angular As Single, ByVal x As Single, ByVal y As Single)
            Me.Angular = angular
            Me.Linear = New Vector2D(x, y)
        End Sub
        Public Sub New(ByVal angular As Single, ByVal linear As Vector2D)
            Me.Angular = angular
            Me.Linear = linear
        End Sub

#Region " Operators "
        Public Shared Operator +(ByVal left As ALVector2D, ByVal right As ALVector2D) As ALVector2D
            Return New ALVector2D(left.Angular + right.Angular, left.Linear + right.Linear)
        End Operator
        ''' <summary>Scales both parts.</summary>
        Public Shared Operator *(ByVal source As ALVector2D, ByVal scalar As Single) As ALVector2D
            Return New ALVector2D(source.Angular * scalar, source.Linear * scalar)
        End Operator
        Public Shared Operator =(ByVal left As ALVector2D, ByVal right As ALVector2D) As Boolean
            Return left.Angular = right.Angular AndAlso left.Linear = right.Linear
        End Operator
        Public Shared Operator <>(ByVal left As ALVector2D, ByVal right As ALVector2D) As Boolean
            Return Not (left = right)
        End Operator
#End Region

        Public Overrides Function ToString() As String
            Return String.Format("({0}, {1})", Angular, Linear)
        End Function
    End Structure
#End Region

#Region " Lifespan "
    ''' <summary>
    ''' How long a body, joint or logic lives. Shared by reference between the game and the
    ''' engine: the game sets IsExpired to have the engine drop the owner at its next step, and the
    ''' engine ages it by the simulated time.
    ''' </summary>
    Public Class Lifespan
        Private m_Age As Single
        Private ReadOnly m_MaxAge As Single
        Private m_IsExpired As Boolean

        ''' <summary>A lifespan that never runs out by age.</summary>
        Public Sub New()
            Me.New(Single.PositiveInfinity)
        End Sub
        ''' <param name="maxAge">Seconds of simulated time before it expires by itself.</param>
        Public Sub New(ByVal maxAge As Single)
            m_MaxAge = maxAge
        End Sub

        ''' <summary>True once set, or once Age has reached MaxAge.</summary>
        Public Property IsExpired() As Boolean
            Get
                Return m_IsExpired OrElse m_Age >= m_MaxAge
            End Get
            Set(ByVal value As Boolean)
                m_IsExpired = value
            End Set
        End Property
        ''' <summary>Seconds of simulated time the owner has been in the engine.</summary>
        Public ReadOnly Property Age() As Single
            Get
                Return m_Age
            End Get
        End Property
        Public ReadOnly Property MaxAge() As Single
            Get
                Return m_MaxAge
            End Get
        End Property

        ''' <summary>Advances Age by one step of dt seconds (called by the engine).</summary>
        Friend Sub Update(ByVal dt As Single)
            m_Age += dt
        End Sub
    End Class
#End Region

#Region " PhysicsState "
    ''' <summary>
    ''' The body's position, velocity and the force gathered for the next step. Public fields:
    ''' the game writes through them (State.Velocity.Linear.X += v) without calling anything, and
    ''' the engine picks the writes up at its next step.
    ''' </summary>
    Public Class PhysicsState
        Public Position As ALVector2D
        Public Velocity As ALVector2D
        ''' <summary>Force and torque applied for one step, then zeroed by the engine.</summary>
        Public ForceAccumulator As ALVector2D

        Public Sub New()
        End Sub
        Public Sub New(ByVal position As ALVector2D)
            Me.Position = position
        End Sub
    End Class
#End Region

#Region " Matrices "
    ''' <summary>
    ''' The body-to-world and world-to-body transforms for one position. Immutable: the body swaps
    ''' in a new instance, so a reader on another thread always sees a matching pair.
    ''' </summary>
    Public NotInheritable Class Matrices
        Private ReadOnly m_ToWorld As Matrix2x3
        Private ReadOnly m_ToBody As Matrix2x3

        Friend Sub New(ByVal position As ALVector2D)
            m_ToWorld = Matrix2x3.FromTransformation(position.Angular, position.Linear)
            m_ToBody = Matrix2x3.FromInverseTransformation(position.Angular, position.Linear)
        End Sub

        Public ReadOnly Property ToWorld() As Matrix2x3
            Get
                Return m_ToWorld
            End Get
        End Property
        Public ReadOnly Property ToBody() As Matrix2x3
            Get
                Return m_ToBody
            End Get
        End Property
    End Class
#End Region

#Region " MassInfo "
    ''' <summary>Mass and moment of inertia. A class: Body.Mass.Mass = m writes through to the body.</summary>
    Public Class MassInfo
        Private m_Mass As Single
        Private ReadOnly m_MomentOfInertia As Single

        Public Sub New(ByVal mass As Single, ByVal momentOfInertia As Single)
            m_Mass = mass
            m_MomentOfInertia = momentOfInertia
        End Sub

        ''' <summary>Mass; Single.PositiveInfinity = not moved by collisions, joints or gravity.</summary>
        Public Property Mass() As Single
            Get
                Return m_Mass
            End Get
            Set(ByVal value As Single)
                m_Mass = value
            End Set
        End Property
        ''' <summary>Moment of inertia about the body origin (unchanged when Mass is set).</summary>
        Friend ReadOnly Property MomentOfInertia() As Single
            Get
                Return m_MomentOfInertia
            End Get
        End Property
    End Class
#End Region

#Region " Coefficients "
    ''' <summary>Restitution and friction of a body's surface. The game replaces it to change it.</summary>
    Public Class Coefficients
        Private ReadOnly m_Restitution As Single
        Private ReadOnly m_StaticFriction As Single
        Private ReadOnly m_DynamicFriction As Single

        Public Sub New(ByVal restitution As Single, ByVal staticFriction As Single, ByVal dynamicFriction As Single)
            m_Restitution = restitution
            m_StaticFriction = staticFriction
            m_DynamicFriction = dynamicFriction
        End Sub
        ''' <summary>One friction value for both static and dynamic friction.</summary>
        Public Sub New(ByVal restitution As Single, ByVal friction As Single)
            Me.New(restitution, friction, friction)
        End Sub

        Public ReadOnly Property Restitution() As Single
            Get
                Return m_Restitution
            End Get
        End Property
        Public ReadOnly Property StaticFriction() As Single
            Get
                Return m_StaticFriction
            End Get
        End Property
        Public ReadOnly Property DynamicFriction() As Single
            Get
                Return m_DynamicFriction
            End Get
        End Property
    End Class
#End Region

#Region " CollisionEventArgs, IntersectionInfo "
    ''' <summary>Raised by Body.Collided; Other is the body touched.</summary>
    Public Class CollisionEventArgs
        Inherits EventArgs
        Private ReadOnly m_Other As Body

        Friend Sub New(ByVal other As Body)
            m_Other = other
        End Sub

        Public ReadOnly Property Other() As Body
            Get
                Return m_Other
            End Get
        End Property
    End Class

    ''' <summary>Result of IShape.TryGetIntersection: the body-local point that was found inside.</summary>
    Public Structure IntersectionInfo
        Public Position As Vector2D
    End Structure
#End Region

#Region " Body "
    ''' <summary>
    ''' A rigid body. All game-visible state lives here and in State, Mass, Lifetime, Coefficients
    ''' and CollisionIgnorer; the engine copies it to and from the simulation between steps.
    ''' </summary>
    Public Class Body
        Private ReadOnly m_State As PhysicsState
        Private m_Shape As Shapes.IShape
        Private m_Mass As MassInfo
        Private m_Coefficients As Coefficients
        Private m_Lifetime As Lifespan
        Private m_Matrices As Matrices
        Private m_IsBroadPhaseOnly As Boolean

        ''' <summary>Raised on the physics thread when this body touches a body its ignorer allows.</summary>
        Public Event Collided As EventHandler(Of CollisionEventArgs)

        ''' <param name="mass">Single.PositiveInfinity for a body moved only by its own velocity.</param>
        Public Sub New(ByVal state As PhysicsState, ByVal shape As Shapes.IShape, ByVal mass As Single, ByVal coefficients As Coefficients, ByVal lifetime As Lifespan)
            m_State = state
            m_Shape = shape
            ' The moment of inertia is the mass times the shape's inertia per unit mass.
            If Single.IsPositiveInfinity(mass) Then
                m_Mass = New MassInfo(mass, Single.PositiveInfinity)
            Else
                m_Mass = New MassInfo(mass, mass * shape.Inertia)
            End If
            m_Coefficients = coefficients
            m_Lifetime = lifetime
            ApplyPosition()
        End Sub

#Region " State "
        Public ReadOnly Property State() As PhysicsState
            Get
                Return m_State
            End Get
        End Property
        Public Property Shape() As Shapes.IShape
            Get
                Return m_Shape
            End Get
            Set(ByVal value As Shapes.IShape)
                m_Shape = value
            End Set
        End Property
        Public Property Mass() As MassInfo
            Get
                Return m_Mass
            End Get
            Set(ByVal value As MassInfo)
                m_Mass = value
            End Set
        End Property
        Public Property Coefficients() As Coefficients
            Get
                Return m_Coefficients
            End Get
            Set(ByVal value As Coefficients)
                m_Coefficients = value
            End Set
        End Property
        Public Property Lifetime() As Lifespan
            Get
                Return m_Lifetime
            End Get
            Set(ByVal value As Lifespan)
                m_Lifetime = value
            End Set
        End Property
        ''' <summary>Transforms for the position at the last step or the last ApplyPosition.</summary>
        Public ReadOnly Property Matrices() As Matrices
            Get
                Return m_Matrices
            End Get
        End Property
        ''' <summary>Any object the game wants to keep with the body.</summary>
        Public Property Tag() As Object
#End Region

#Region " Flags and settings "
        ''' <summary>Collision groups; Nothing = no groups, ignores nothing.</summary>
        Public Property CollisionIgnorer() As Ignorers.AdvGroupIgnorer
        ''' <summary>Skipped by gravity fields.</summary>
        Public Property IgnoresGravity() As Boolean
        ''' <summary>Collisions are reported but get no contact response.</summary>
        Public Property IgnoresCollisionResponse() As Boolean
        ''' <summary>Skipped by physics logics (gravity, water, explosions).</summary>
        Public Property IgnoresPhysicsLogics() As Boolean
        ''' <summary>0 = no drag, 1 = instant stop.</summary>
        Public Property LinearDamping() As Single
        Public Property AngularDamping() As Single
        ''' <summary>True for sensor bodies (rays): found by the broad phase only, never picked.</summary>
        Public Property IsBroadPhaseOnly() As Boolean
            Get
                Return m_IsBroadPhaseOnly
            End Get
            Friend Set(ByVal value As Boolean)
                m_IsBroadPhaseOnly = value
            End Set
        End Property
#End Region

#Region " Methods "
        ''' <summary>Adds torque for the next step.</summary>
        Public Sub ApplyTorque(ByVal torque As Single)
            m_State.ForceAccumulator.Angular += torque
        End Sub
        ''' <summary>Recomputes Matrices now, after a direct write to State.Position.</summary>
        Public Sub ApplyPosition()
            m_Matrices = New Matrices(m_State.Position)
        End Sub
        ''' <summary>Velocity of the body at a world point: v + ω × (point - position).</summary>
        Public Sub GetVelocityAtWorldPoint(ByRef point As Vector2D, ByRef result As Vector2D)
            Dim velocity As ALVector2D = m_State.Velocity
            Dim r As Vector2D = point - m_State.Position.Linear
            result = New Vector2D(velocity.Linear.X - velocity.Angular * r.Y, velocity.Linear.Y + velocity.Angular * r.X)
        End Sub
        ''' <summary>Raises Collided (called by the engine on the physics thread).</summary>
        Friend Sub OnCollided(ByVal other As Body)
            RaiseEvent Collided(Me, New CollisionEventArgs(other))
        End Sub
#End Region
    End Class
#End Region

End Namespace

Namespace Physics2DDotNet.Ignorers

#Region " AdvGroupIgnorer "
    ''' <summary>
    ''' Group-based collision filter. A body belongs to Groups and ignores IgnoredGroups. The
    ''' lists may be shared and changed after assignment, so they are read live.
    ''' </summary>
    Public Class AdvGroupIgnorer
        Private ReadOnly m_Groups As New List(Of Integer)
        Private ReadOnly m_IgnoredGroups As New List(Of Integer)

        Public ReadOnly Property Groups() As List(Of Integer)
            Get
                Return m_Groups
            End Get
        End Property
        Public ReadOnly Property IgnoredGroups() As List(Of Integer)
            Get
                Return m_IgnoredGroups
            End Get
        End Property

        ''' <summary>
        ''' False when either ignorer's IgnoredGroups holds one of the other's Groups. Nothing
        ''' stands for no groups and nothing ignored.
        ''' </summary>
        Friend Shared Function CanCollide(ByVal left As AdvGroupIgnorer, ByVal right As AdvGroupIgnorer) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return True
            Return Not (left.IgnoresAny(right.m_Groups) OrElse right.IgnoresAny(left.m_Groups))
        End Function
        Private Function IgnoresAny(ByVal groups As List(Of Integer)) As Boolean
            For i As Integer = 0 To groups.Count - 1
                If m_IgnoredGroups.Contains(groups(i)) Then Return True
            Next
            Return False
        End Function
    End Class
#End Region

End Namespace
