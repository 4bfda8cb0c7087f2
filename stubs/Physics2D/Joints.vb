' Replacement for Physics2D.NET's joints: only the members this game calls, written from the
' game's callers; the simulation is handed on to Aether.Physics2D. Each joint keeps its bodies,
' anchors and settings here; the engine builds and updates the simulated joint from them.
Imports System.Collections.ObjectModel
Imports AdvanceMath

Namespace Physics2DDotNet.Joints

#Region " Joint "
    ''' <summary>
    ''' Base of all joints. Setting Lifetime.IsExpired removes the joint at the next step; the
    ''' engine also expires it when it drops the joint itself (broken, or a body removed).
    ''' </summary>
    Public MustInherit Class Joint
        Private ReadOnly m_Lifetime As Lifespan
        Private ReadOnly m_Bodies As ReadOnlyCollection(Of Body)

        Friend Sub New(ByVal lifetime As Lifespan, ByVal ParamArray bodies() As Body)
            If lifetime Is Nothing Then lifetime = New Lifespan
            m_Lifetime = lifetime
            m_Bodies = New ReadOnlyCollection(Of Body)(bodies)
        End Sub

        Public ReadOnly Property Lifetime() As Lifespan
            Get
                Return m_Lifetime
            End Get
        End Property
        ''' <summary>The joined bodies in constructor order.</summary>
        Public ReadOnly Property Bodies() As ReadOnlyCollection(Of Body)
            Get
                Return m_Bodies
            End Get
        End Property

#Region " Helpers for this assembly "
        ''' <summary>A world point in the body's frame, from its current State.Position.</summary>
        Friend Shared Function ToLocal(ByVal body As Body, ByVal worldPoint As Vector2D) As Vector2D
            Dim p As ALVector2D = body.State.Position
            Return Matrix2x3.FromInverseTransformation(p.Angular, p.Linear) * worldPoint
        End Function
        ''' <summary>A body-local anchor as a world offset from the body's position.</summary>
        Friend Shared Function ToWorldOffset(ByVal body As Body, ByVal localAnchor As Vector2D) As Vector2D
            Return Vector2D.Rotate(localAnchor, body.State.Position.Angular)
        End Function
        ''' <summary>Angle of body2 relative to body1.</summary>
        Friend Shared Function RelativeAngle(ByVal body1 As Body, ByVal body2 As Body) As Single
            Return body2.State.Position.Angular - body1.State.Position.Angular
        End Function
#End Region
    End Class
#End Region

#Region " HingeJoint, StiffHingeJoint "
    ''' <summary>
    ''' Base of the joints that pin a point of one body to a point of another (the game never names
    ''' it): the anchors, the break distance and the error correction.
    ''' </summary>
    Public MustInherit Class PinJoint
        Inherits Joint
        Private ReadOnly m_Anchor1 As Vector2D
        Private ReadOnly m_Anchor2 As Vector2D

        ''' <param name="anchor1">Point in body1's frame.</param>
        ''' <param name="anchor2">Point in body2's frame.</param>
        Friend Sub New(ByVal body1 As Body, ByVal body2 As Body, ByVal anchor1 As Vector2D, ByVal anchor2 As Vector2D, ByVal lifetime As Lifespan)
            MyBase.New(lifetime, body1, body2)
            m_Anchor1 = anchor1
            m_Anchor2 = anchor2
        End Sub

        ''' <summary>The joint breaks (expires) when its anchors drift further apart than this.</summary>
        Public Property DistanceTolerance() As Single = Single.PositiveInfinity
        ''' <summary>How much of the position error is corrected per step.</summary>
        Public Property BiasFactor() As Single = 0.2F
        Public ReadOnly Property Anchor1() As Vector2D
            Get
                Return m_Anchor1
            End Get
        End Property
        Public ReadOnly Property Anchor2() As Vector2D
            Get
                Return m_Anchor2
            End Get
        End Property
        ''' <summary>World offset from Bodies(0)'s position to the anchor.</summary>
        Public ReadOnly Property vR1() As Vector2D
            Get
                Return ToWorldOffset(Bodies(0), m_Anchor1)
            End Get
        End Property
        ''' <summary>World offset from Bodies(1)'s position to the anchor.</summary>
        Public ReadOnly Property vR2() As Vector2D
            Get
                Return ToWorldOffset(Bodies(1), m_Anchor2)
            End Get
        End Property
    End Class

    ''' <summary>Pins two bodies together at one point; each may turn about it.</summary>
    Public Class HingeJoint
        Inherits PinJoint

        ''' <param name="anchor">World point, taken into both bodies' frames now.</param>
        Public Sub New(ByVal body1 As Body, ByVal body2 As Body, ByVal anchor As Vector2D, ByVal lifetime As Lifespan)
            Me.New(body1, body2, ToLocal(body1, anchor), ToLocal(body2, anchor), lifetime)
        End Sub
        Public Sub New(ByVal body1 As Body, ByVal body2 As Body, ByVal anchor1 As Vector2D, ByVal anchor2 As Vector2D, ByVal lifetime As Lifespan)
            MyBase.New(body1, body2, anchor1, anchor2, lifetime)
        End Sub

        ''' <summary>0 = rigid.</summary>
        Public Property Softness() As Single
    End Class

    ''' <summary>A hinge that also locks the relative angle (a weld).</summary>
    Public Class StiffHingeJoint
        Inherits PinJoint

        Public Sub New(ByVal body1 As Body, ByVal body2 As Body, ByVal anchor As Vector2D, ByVal lifetime As Lifespan)
            Me.New(body1, body2, ToLocal(body1, anchor), ToLocal(body2, anchor), lifetime)
        End Sub
        Public Sub New(ByVal body1 As Body, ByVal body2 As Body, ByVal anchor1 As Vector2D, ByVal anchor2 As Vector2D, ByVal lifetime As Lifespan)
            MyBase.New(body1, body2, anchor1, anchor2, lifetime)
            Angle = RelativeAngle(body1, body2)
        End Sub

        ''' <summary>Softness of the point constraint.</summary>
        Public Property HingeSoftness() As Single
        ''' <summary>Softness of the angle constraint.</summary>
        Public Property AngleSoftness() As Single
        ''' <summary>Held angle of Bodies(1) relative to Bodies(0); the angle at creation by default.</summary>
        Public Property Angle() As Single
    End Class
#End Region

#Region " FixedHingeJoint "
    ''' <summary>Pins one body to a world point; moving Anchor drags the body.</summary>
    Public Class FixedHingeJoint
        Inherits Joint

        ''' <param name="anchor">World point; the body is held at the same point of its own frame.</param>
        Public Sub New(ByVal body As Body, ByVal anchor As Vector2D, ByVal lifetime As Lifespan)
            Me.New(body, anchor, ToLocal(body, anchor), lifetime)
        End Sub
        Public Sub New(ByVal body As Body, ByVal anchor As Vector2D, ByVal localAnchor As Vector2D, ByVal lifetime As Lifespan)
            MyBase.New(lifetime, body)
            Me.Anchor = anchor
            Me.LocalAnchor = localAnchor
        End Sub

        ''' <summary>The world point.</summary>
        Public Property Anchor() As Vector2D
        ''' <summary>The point of the body's frame held at Anchor.</summary>
        Public Property LocalAnchor() As Vector2D
        Public Property Softness() As Single
        Public Property DistanceTolerance() As Single = Single.PositiveInfinity
        Public Property BiasFactor() As Single = 0.2F
        ''' <summary>World offset from the body's position to LocalAnchor.</summary>
        Public ReadOnly Property vR1() As Vector2D
            Get
                Return ToWorldOffset(Bodies(0), LocalAnchor)
            End Get
        End Property
    End Class
#End Region

#Region " AngleJoint, FixedAngleJoint "
    ''' <summary>Holds the angle of Bodies(1) relative to Bodies(0).</summary>
    Public Class AngleJoint
        Inherits Joint

        ''' <summary>The held angle is the relative angle at creation.</summary>
        Public Sub New(ByVal body1 As Body, ByVal body2 As Body, ByVal lifetime As Lifespan)
            MyBase.New(lifetime, body1, body2)
            Angle = RelativeAngle(body1, body2)
        End Sub

        ''' <summary>0 = stiff, near 1 = almost no effect.</summary>
        Public Property Softness() As Single
        Public Property Angle() As Single
        Public Property BiasFactor() As Single = 0.2F
    End Class

    ''' <summary>Holds one body at an absolute angle.</summary>
    Public Class FixedAngleJoint
        Inherits Joint
        Private m_Angle As Single

        ''' <summary>The held angle is the body's angle now.</summary>
        Public Sub New(ByVal body As Body, ByVal lifetime As Lifespan)
            Me.New(body, body.State.Position.Angular, lifetime)
        End Sub
        Public Sub New(ByVal body As Body, ByVal angle As Single, ByVal lifetime As Lifespan)
            MyBase.New(lifetime, body)
            Me.Angle = angle
        End Sub

        ''' <summary>0 = stiff, near 1 = almost no effect.</summary>
        Public Property Softness() As Single
        ''' <summary>The held angle in radians, kept from 0 to 2π (the game reads it back so).</summary>
        Public Property Angle() As Single
            Get
                Return m_Angle
            End Get
            Set(ByVal value As Single)
                m_Angle = CSng(value - 2 * Math.PI * Math.Floor(value / (2 * Math.PI)))
            End Set
        End Property
        Public Property BiasFactor() As Single = 0.2F
    End Class
#End Region

#Region " SpringJoint "
    ''' <summary>A damped spring between two body-local anchors.</summary>
    Public Class SpringJoint
        Inherits Joint
        Friend ReadOnly Anchor1 As Vector2D
        Friend ReadOnly Anchor2 As Vector2D
        Friend ReadOnly SpringConstant As Single
        Friend ReadOnly DampingConstant As Single

        ''' <summary>RestLength starts as the distance between the anchors now.</summary>
        Public Sub New(ByVal body1 As Body, ByVal anchor1 As Vector2D, ByVal body2 As Body, ByVal anchor2 As Vector2D, _
                       ByVal springConstant As Single, ByVal dampingConstant As Single, ByVal lifetime As Lifespan)
            MyBase.New(lifetime, body1, body2)
            Me.Anchor1 = anchor1
            Me.Anchor2 = anchor2
            Me.SpringConstant = springConstant
            Me.DampingConstant = dampingConstant
            RestLength = Vector2D.Distance(body1.State.Position.Linear + ToWorldOffset(body1, anchor1), _
                                           body2.State.Position.Linear + ToWorldOffset(body2, anchor2))
        End Sub

        ''' <summary>Length at which the spring pulls with no force.</summary>
        Public Property RestLength() As Single
    End Class
#End Region

End Namespace
