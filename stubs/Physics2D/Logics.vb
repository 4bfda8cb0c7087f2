' Replacement for Physics2D.NET's physics logics: only the members this game calls, written from
' the game's callers; the simulation is handed on to Aether.Physics2D. Each logic keeps its
' settings here; the engine applies them to the simulation at each step.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports AdvanceMath

Namespace Physics2DDotNet.PhysicsLogics

#Region " PhysicsLogic "
    ''' <summary>An effect the engine applies to bodies at each step, until its Lifetime expires.</summary>
    Public MustInherit Class PhysicsLogic
        Private m_Lifetime As Lifespan

        Friend Sub New(ByVal lifetime As Lifespan)
            If lifetime Is Nothing Then lifetime = New Lifespan
            m_Lifetime = lifetime
        End Sub

        ''' <summary>Set a new Lifespan and add the logic again to revive an expired one.</summary>
        Public Property Lifetime() As Lifespan
            Get
                Return m_Lifetime
            End Get
            Set(ByVal value As Lifespan)
                m_Lifetime = value
            End Set
        End Property
    End Class
#End Region

#Region " GravityField, ExplosionLogic "
    ''' <summary>A uniform acceleration for every body that does not ignore gravity (Y grows downward).</summary>
    Public Class GravityField
        Inherits PhysicsLogic
        Friend ReadOnly Acceleration As Vector2D

        Public Sub New(ByVal acceleration As Vector2D, ByVal lifetime As Lifespan)
            MyBase.New(lifetime)
            Me.Acceleration = acceleration
        End Sub
    End Class

    ''' <summary>A pressure front spreading from Location that pushes nearby bodies outward while it lives.</summary>
    Public Class ExplosionLogic
        Inherits PhysicsLogic
        Friend ReadOnly Location As Vector2D
        Friend ReadOnly Velocity As Vector2D
        Friend ReadOnly PressurePulseSpeed As Single
        Friend ReadOnly DragCoefficient As Single
        Friend ReadOnly Mass As Single

        Public Sub New(ByVal location As Vector2D, ByVal velocity As Vector2D, ByVal pressurePulseSpeed As Single, _
                       ByVal dragCoefficient As Single, ByVal mass As Single, ByVal lifetime As Lifespan)
            MyBase.New(lifetime)
            Me.Location = location
            Me.Velocity = velocity
            Me.PressurePulseSpeed = pressurePulseSpeed
            Me.DragCoefficient = dragCoefficient
            Me.Mass = mass
        End Sub
    End Class
#End Region

#Region " RaySegmentsCollisionLogic "
    ''' <summary>
    ''' Makes a body with a RaySegmentsShape a sensor and reports, after each step, one entry per
    ''' body its rays cross.
    ''' </summary>
    Public Class RaySegmentsCollisionLogic
        Inherits PhysicsLogic
        Private ReadOnly m_Body As Body
        Private m_Collisions As ReadOnlyCollection(Of RaySegmentIntersectionInfo)

        ''' <param name="body">The ray body: it becomes a sensor that pushes nothing and ignores gravity.</param>
        Public Sub New(ByVal body As Body)
            MyBase.New(New Lifespan)
            m_Body = body
            body.IsBroadPhaseOnly = True
            body.IgnoresCollisionResponse = True
            body.IgnoresGravity = True
            m_Collisions = New ReadOnlyCollection(Of RaySegmentIntersectionInfo)(New RaySegmentIntersectionInfo() {})
        End Sub

        ''' <summary>The crossings found at the last step (a new list each step).</summary>
        Public ReadOnly Property Collisions() As ReadOnlyCollection(Of RaySegmentIntersectionInfo)
            Get
                Return m_Collisions
            End Get
        End Property

        Friend ReadOnly Property RayBody() As Body
            Get
                Return m_Body
            End Get
        End Property
        ''' <summary>Replaces Collisions as a whole, so a reader on another thread sees one step's list.</summary>
        Friend Sub SetCollisions(ByVal collisions As IList(Of RaySegmentIntersectionInfo))
            m_Collisions = New ReadOnlyCollection(Of RaySegmentIntersectionInfo)(collisions)
        End Sub
    End Class

    ''' <summary>One body crossed by a ray.</summary>
    Public Class RaySegmentIntersectionInfo
        Private ReadOnly m_Body As Body
        Private ReadOnly m_Distance As Single
        Private ReadOnly m_Normal As Vector2D

        Friend Sub New(ByVal body As Body, ByVal distance As Single, ByVal normal As Vector2D)
            m_Body = body
            m_Distance = distance
            m_Normal = normal
        End Sub

        Public ReadOnly Property Body() As Body
            Get
                Return m_Body
            End Get
        End Property
        ''' <summary>t of the nearest crossing in Origin + t × Direction; -1 = no crossing.</summary>
        Public ReadOnly Property Distance() As Single
            Get
                Return m_Distance
            End Get
        End Property
        ''' <summary>World surface normal at the crossing, pointing back toward the ray.</summary>
        Public ReadOnly Property Normal() As Vector2D
            Get
                Return m_Normal
            End Get
        End Property
    End Class
#End Region

#Region " WaveFluidLogic "
    ''' <summary>Buoyancy and drag for bodies in the water of a WaveController.</summary>
    Public Class WaveFluidLogic
        Inherits PhysicsLogic
        Private ReadOnly m_Wave As WaveController
        Friend ReadOnly Gravity As Vector2D

        ''' <param name="density">Mass per unit² of the fluid.</param>
        Public Sub New(ByVal wave As WaveController, ByVal linearDragCoefficient As Single, ByVal rotationalDragCoefficient As Single, _
                       ByVal density As Single, ByVal gravity As Vector2D, ByVal lifetime As Lifespan)
            MyBase.New(lifetime)
            m_Wave = wave
            Me.LinearDragCoefficient = linearDragCoefficient
            Me.RotationalDragCoefficient = rotationalDragCoefficient
            Me.Density = density
            Me.Gravity = gravity
        End Sub

        Public ReadOnly Property Wave() As WaveController
            Get
                Return m_Wave
            End Get
        End Property
        Public Property Density() As Single
        Public Property LinearDragCoefficient() As Single
        Public Property RotationalDragCoefficient() As Single
    End Class
#End Region

End Namespace
