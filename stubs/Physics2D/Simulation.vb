' Replacement for Physics2D.NET: the part of PhysicsEngine that hands the simulation on to
' Aether.Physics2D. Aether is only touched inside Update (and Clear), under the engine's lock.
' Each step copies the game's State into Aether where the game changed it, applies the logics and
' forces, steps, and copies the results back where the game did not write meanwhile. Units: 100
' game units (pixels) = 1 Aether metre; masses are kept, so forces are divided by 100 and torques
' and inertias by 10^4.
Imports System.Collections.Generic
Imports AdvanceMath
Imports Physics2DDotNet.Joints
Imports Physics2DDotNet.PhysicsLogics
Imports Physics2DDotNet.Shapes
Imports nkast.Aether.Physics2D.Common
Imports nkast.Aether.Physics2D.Common.Decomposition
Imports nkast.Aether.Physics2D.Common.PolygonManipulation
Imports nkast.Aether.Physics2D.Dynamics
Imports nkast.Aether.Physics2D.Dynamics.Contacts
Imports AetherBody = nkast.Aether.Physics2D.Dynamics.Body
Imports AetherJoint = nkast.Aether.Physics2D.Dynamics.Joints.Joint
Imports AetherJoints = nkast.Aether.Physics2D.Dynamics.Joints
Imports AetherSettings = nkast.Aether.Physics2D.Settings

Namespace Physics2DDotNet

    Partial Public Class PhysicsEngine
        Private Const UnitsPerMetre As Single = 100
        ''' <summary>Radius of a particle's circle, in game units.</summary>
        Private Const ParticleRadius As Single = 0.5F
        ''' <summary>Acceleration (units/s²) an explosion gives per unit of its mass, at its centre.</summary>
        Private Const ExplosionStrength As Single = 500

        ''' <summary>A body's simulated twin and the façade values it was last synced with.</summary>
        Private Class SimBody
            Public Body As AetherBody
            Public Shape As IShape
            Public Coefficients As Coefficients
            Public Sensor As Boolean
            Public Mass, Inertia As Single
            ''' <summary>State.Position and State.Velocity as last copied out of the simulation.</summary>
            Public Position, Velocity As ALVector2D
        End Class

        Private m_World As World
        ''' <summary>A static body at the origin that fixed joints hold on to.</summary>
        Private m_Ground As AetherBody
        Private ReadOnly m_SimBodies As New Dictionary(Of Body, SimBody)
        Private ReadOnly m_SimJoints As New Dictionary(Of Joint, AetherJoint())

        Public Sub New()
            ResetWorld()
        End Sub

#Region " World "
        ''' <summary>A new, empty world: contacts are filtered by the bodies' ignorers and reported as Collided.</summary>
        Private Sub ResetWorld()
            m_SimBodies.Clear()
            m_SimJoints.Clear()
            m_World = New World(Vector2.Zero)
            m_World.ContactManager.ContactFilter = AddressOf CanCollide
            m_World.ContactManager.BeginContact = AddressOf OnBeginContact
            m_Ground = m_World.CreateBody(Vector2.Zero, 0, BodyType.Static)
        End Sub

        Private Shared Function CanCollide(ByVal fixtureA As Fixture, ByVal fixtureB As Fixture) As Boolean
            Dim a As Body = TryCast(fixtureA.Body.Tag, Body)
            Dim b As Body = TryCast(fixtureB.Body.Tag, Body)
            Return a Is Nothing OrElse b Is Nothing OrElse Ignorers.AdvGroupIgnorer.CanCollide(a.CollisionIgnorer, b.CollisionIgnorer)
        End Function

        ''' <summary>Raises Collided on both bodies when they start touching (on the physics thread).</summary>
        Private Shared Function OnBeginContact(ByVal contact As Contact) As Boolean
            Dim a As Body = TryCast(contact.FixtureA.Body.Tag, Body)
            Dim b As Body = TryCast(contact.FixtureB.Body.Tag, Body)
            If a IsNot Nothing AndAlso b IsNot Nothing Then
                a.OnCollided(b)
                b.OnCollided(a)
            End If
            Return True
        End Function

        ''' <summary>Takes a removed body (and so its joints) out of the simulation.</summary>
        Private Sub RemoveSim(ByVal body As Body)
            Dim s As SimBody = Nothing
            If m_SimBodies.TryGetValue(body, s) Then
                m_World.Remove(s.Body)
                m_SimBodies.Remove(body)
            End If
        End Sub
        Private Sub RemoveSim(ByVal joint As Joint)
            Dim sims() As AetherJoint = Nothing
            If m_SimJoints.TryGetValue(joint, sims) Then
                For Each sj As AetherJoint In sims
                    If sj.World Is m_World Then m_World.Remove(sj)
                Next
                m_SimJoints.Remove(joint)
            End If
        End Sub
#End Region

#Region " Step "
        ''' <summary>Syncs the game's state in, applies the logics, steps dt seconds and syncs the results out.</summary>
        Private Sub StepSimulation(ByVal dt As Single)
            For Each b As Body In m_Bodies
                SyncIn(b, dt)
            Next
            For Each j As Joint In m_Joints
                SyncJoint(j)
            Next
            ApplyLogics()

            Dim iterations As SolverIterations
            iterations.VelocityIterations = Solver.Iterations
            iterations.PositionIterations = AetherSettings.PositionIterations
            iterations.TOIVelocityIterations = AetherSettings.TOIVelocityIterations
            iterations.TOIPositionIterations = AetherSettings.TOIPositionIterations
            iterations.AutoClearForces = True
            m_World.Step(dt, iterations)

            For Each b As Body In m_Bodies
                Dim s As SimBody = Nothing
                If m_SimBodies.TryGetValue(b, s) Then
                    ' The game thread may have written State while the step ran: that write is
                    ' kept, and the next step takes it in, as it differs from s.
                    Dim movedMeanwhile As Boolean = b.State.Position <> s.Position
                    Dim pushedMeanwhile As Boolean = b.State.Velocity <> s.Velocity
                    s.Position = New ALVector2D(s.Body.Rotation, FromSim(s.Body.Position))
                    s.Velocity = New ALVector2D(s.Body.AngularVelocity, FromSim(s.Body.LinearVelocity))
                    If Not movedMeanwhile Then b.State.Position = s.Position
                    If Not pushedMeanwhile Then b.State.Velocity = s.Velocity
                End If
                b.ApplyPosition()
            Next
            CastRays()
        End Sub

        ''' <summary>Body.ApplyForce(force, worldPoint); VB cannot tell it by name from its ByRef twins.</summary>
        Private Shared ReadOnly ApplyForce As Action(Of AetherBody, Vector2, Vector2) = _
            CType([Delegate].CreateDelegate(GetType(Action(Of AetherBody, Vector2, Vector2)), _
                GetType(AetherBody).GetMethod("ApplyForce", New Type() {GetType(Vector2), GetType(Vector2)})), Action(Of AetherBody, Vector2, Vector2))

        Private Shared Function ToSim(ByVal v As Vector2D) As Vector2
            Return New Vector2(v.X / UnitsPerMetre, v.Y / UnitsPerMetre)
        End Function
        Private Shared Function FromSim(ByVal v As Vector2) As Vector2D
            Return New Vector2D(v.X * UnitsPerMetre, v.Y * UnitsPerMetre)
        End Function
#End Region

#Region " Bodies "
        ''' <summary>
        ''' Creates the body's twin if needed (rays have none) and copies in what the game changed:
        ''' shape, surface, mass, position, velocity, flags; then applies and zeroes ForceAccumulator.
        ''' </summary>
        Private Sub SyncIn(ByVal b As Body, ByVal dt As Single)
            Dim s As SimBody = Nothing
            If Not m_SimBodies.TryGetValue(b, s) Then
                If TypeOf b.Shape Is RaySegmentsShape Then Return
                s = New SimBody
                s.Body = m_World.CreateBody(ToSim(b.State.Position.Linear), b.State.Position.Angular, BodyType.Dynamic)
                s.Body.Tag = b
                s.Body.SleepingAllowed = False
                s.Position = b.State.Position
                m_SimBodies.Add(b, s)
            End If
            Dim sim As AetherBody = s.Body

            If b.Shape IsNot s.Shape Then BuildFixtures(s, b.Shape)
            If b.Coefficients IsNot s.Coefficients OrElse b.IgnoresCollisionResponse <> s.Sensor Then
                s.Coefficients = b.Coefficients
                s.Sensor = b.IgnoresCollisionResponse
                For i As Integer = 0 To sim.FixtureList.Count - 1
                    Dim f As Fixture = sim.FixtureList(i)
                    f.IsSensor = s.Sensor
                    If s.Coefficients IsNot Nothing Then
                        f.Restitution = s.Coefficients.Restitution
                        f.Friction = (s.Coefficients.StaticFriction + s.Coefficients.DynamicFriction) * 0.5F
                    End If
                Next
                ' Contacts mix the two surfaces when they begin; mix again for the new values.
                Dim edge As ContactEdge = sim.ContactList
                While edge IsNot Nothing
                    edge.Contact.ResetFriction()
                    edge.Contact.ResetRestitution()
                    edge = edge.Next
                End While
            End If
            If b.Mass.Mass <> s.Mass OrElse b.Mass.MomentOfInertia <> s.Inertia Then
                s.Mass = b.Mass.Mass
                s.Inertia = b.Mass.MomentOfInertia
                If Single.IsPositiveInfinity(s.Mass) Then
                    ' Not moved by collisions, joints or gravity, only by its own velocity.
                    sim.BodyType = BodyType.Kinematic
                Else
                    sim.BodyType = BodyType.Dynamic
                    sim.LocalCenter = Vector2.Zero
                    sim.Mass = s.Mass
                    sim.Inertia = s.Inertia / (UnitsPerMetre * UnitsPerMetre)
                End If
            End If

            If b.State.Position <> s.Position Then
                s.Position = b.State.Position
                sim.Position = ToSim(s.Position.Linear)
                sim.Rotation = s.Position.Angular
            End If
            If b.State.Velocity <> s.Velocity Then
                s.Velocity = b.State.Velocity
                sim.LinearVelocity = ToSim(s.Velocity.Linear)
                sim.AngularVelocity = s.Velocity.Angular
            End If
            sim.IgnoreGravity = b.IgnoresGravity OrElse b.IgnoresPhysicsLogics
            sim.LinearDamping = Damping(b.LinearDamping, dt)
            sim.AngularDamping = Damping(b.AngularDamping, dt)

            Dim force As ALVector2D = b.State.ForceAccumulator
            b.State.ForceAccumulator = ALVector2D.Zero
            If force.Linear.X <> 0 OrElse force.Linear.Y <> 0 Then ApplyForce(sim, ToSim(force.Linear), sim.WorldCenter)
            If force.Angular <> 0 Then sim.ApplyTorque(force.Angular / (UnitsPerMetre * UnitsPerMetre))
        End Sub

        ''' <summary>
        ''' The game's damping takes this share of the speed away each step (1 = instant stop);
        ''' Aether's multiplies the speed by 1 / (1 + dt × damping).
        ''' </summary>
        Private Shared Function Damping(ByVal share As Single, ByVal dt As Single) As Single
            If share <= 0 Then Return 0
            Return share / (Math.Max(1 - share, 0.0001F) * dt)
        End Function

        ''' <summary>
        ''' Replaces the body's fixtures by the shape: a particle becomes a tiny circle, an outline
        ''' is split into convex parts (it may be concave).
        ''' </summary>
        Private Shared Sub BuildFixtures(ByVal s As SimBody, ByVal shape As IShape)
            While s.Body.FixtureList.Count > 0
                s.Body.Remove(s.Body.FixtureList(0))
            End While
            s.Shape = shape
            s.Coefficients = Nothing
            s.Mass = Single.NaN
            If TypeOf shape Is ParticleShape Then
                s.Body.CreateCircle(ParticleRadius / UnitsPerMetre, 1)
                ' A particle is a point: it does not turn, so no contact can spin it up.
                s.Body.FixedRotation = True
                Return
            End If
            Dim outline As New Vertices
            For Each v As Vector2D In shape.Vertexes
                outline.Add(ToSim(v))
            Next
            ' The game's outlines are subdivided every few units; the points on straight edges go.
            outline = SimplifyTools.CollinearSimplify(outline, 0.00001F)
            If outline.Count < 3 Then Return
            outline.ForceCounterClockWise()
            Dim parts As List(Of Vertices) = Nothing
            If outline.IsConvex() AndAlso outline.Count <= AetherSettings.MaxPolygonVertices Then
                parts = New List(Of Vertices) From {outline}
            Else
                Try
                    parts = Triangulate.ConvexPartition(outline, TriangulationAlgorithm.Bayazit)
                Catch ex As Exception
                End Try
                ' A self-crossing outline gives no valid parts: its convex hull stands in.
                If parts Is Nothing OrElse parts.Count = 0 Then
                    parts = Triangulate.ConvexPartition(ConvexHull.GiftWrap.GetConvexHull(outline), TriangulationAlgorithm.Bayazit)
                End If
            End If
            For Each part As Vertices In parts
                s.Body.CreatePolygon(part, 1)
            Next
        End Sub
#End Region

#Region " Joints "
        ''' <summary>Creates the joint's twin once both its bodies are simulated, then copies in its live settings.</summary>
        Private Sub SyncJoint(ByVal j As Joint)
            Dim sims() As AetherJoint = Nothing
            Dim bodyA As AetherBody = m_Ground
            Dim bodyB As AetherBody = Nothing
            Dim allFixed As Boolean = True
            For i As Integer = 0 To j.Bodies.Count - 1
                Dim s As SimBody = Nothing
                If Not m_SimBodies.TryGetValue(j.Bodies(i), s) Then Return
                If s.Body.BodyType = BodyType.Dynamic Then allFixed = False
                If i = j.Bodies.Count - 1 Then bodyB = s.Body Else bodyA = s.Body
            Next

            If Not m_SimJoints.TryGetValue(j, sims) Then
                sims = CreateJoints(j, bodyA, bodyB)
                For Each sj As AetherJoint In sims
                    m_World.Add(sj)
                Next
                m_SimJoints.Add(j, sims)
            End If
            Dim tolerance As Single = Single.PositiveInfinity
            If TypeOf j Is PinJoint Then tolerance = CType(j, PinJoint).DistanceTolerance
            If TypeOf j Is FixedHingeJoint Then
                Dim h As FixedHingeJoint = CType(j, FixedHingeJoint)
                Dim r As AetherJoints.RevoluteJoint = CType(sims(0), AetherJoints.RevoluteJoint)
                r.LocalAnchorA = ToSim(h.Anchor)
                r.LocalAnchorB = ToSim(h.LocalAnchor)
                tolerance = h.DistanceTolerance
            ElseIf TypeOf j Is StiffHingeJoint Then
                Dim h As StiffHingeJoint = CType(j, StiffHingeJoint)
                SetAngle(sims(1), h.Angle, h.AngleSoftness, h.BiasFactor)
            ElseIf TypeOf j Is AngleJoint Then
                Dim a As AngleJoint = CType(j, AngleJoint)
                SetAngle(sims(0), a.Angle, a.Softness, a.BiasFactor)
            ElseIf TypeOf j Is FixedAngleJoint Then
                Dim a As FixedAngleJoint = CType(j, FixedAngleJoint)
                SetAngle(sims(0), a.Angle, a.Softness, a.BiasFactor)
            ElseIf TypeOf j Is SpringJoint Then
                ' k and the damping become a frequency and damping ratio for the mass they move.
                Dim sp As SpringJoint = CType(j, SpringJoint)
                Dim d As AetherJoints.DistanceJoint = CType(sims(0), AetherJoints.DistanceJoint)
                Dim m1 As Single = j.Bodies(0).Mass.Mass
                Dim m2 As Single = j.Bodies(1).Mass.Mass
                Dim m As Single = If(Single.IsInfinity(m1), m2, If(Single.IsInfinity(m2), m1, m1 * m2 / (m1 + m2)))
                Dim omega As Single = CSng(Math.Sqrt(sp.SpringConstant / m))
                d.Length = sp.RestLength / UnitsPerMetre
                d.Frequency = CSng(omega / (2 * Math.PI))
                d.DampingRatio = sp.DampingConstant / (2 * m * omega)
            End If

            ' A hinge breaks (expires) once its anchor points are further apart than its
            ' DistanceTolerance, checked before the step so that a teleport breaks it too.
            If Not Single.IsPositiveInfinity(tolerance) Then
                Dim gap As Vector2 = sims(0).WorldAnchorA - sims(0).WorldAnchorB
                If gap.Length() * UnitsPerMetre > tolerance Then j.Lifetime.IsExpired = True
            End If
            ' Two fixed bodies cannot be joined (the angle joint would divide by zero).
            For Each sj As AetherJoint In sims
                sj.Enabled = Not allFixed AndAlso Not j.Lifetime.IsExpired
            Next
        End Sub

        ''' <summary>
        ''' Hinges are revolute joints (rigid: Softness has no counterpart); fixed joints hold on to
        ''' the ground body; a stiff hinge is a revolute plus an angle joint; a spring is a soft
        ''' distance joint.
        ''' </summary>
        Private Shared Function CreateJoints(ByVal j As Joint, ByVal bodyA As AetherBody, ByVal bodyB As AetherBody) As AetherJoint()
            If TypeOf j Is HingeJoint Then
                Dim h As HingeJoint = CType(j, HingeJoint)
                Return {New AetherJoints.RevoluteJoint(bodyA, bodyB, ToSim(h.Anchor1), ToSim(h.Anchor2), False)}
            ElseIf TypeOf j Is FixedHingeJoint Then
                Dim h As FixedHingeJoint = CType(j, FixedHingeJoint)
                Return {New AetherJoints.RevoluteJoint(bodyA, bodyB, ToSim(h.Anchor), ToSim(h.LocalAnchor), False)}
            ElseIf TypeOf j Is StiffHingeJoint Then
                Dim h As StiffHingeJoint = CType(j, StiffHingeJoint)
                Return {New AetherJoints.RevoluteJoint(bodyA, bodyB, ToSim(h.Anchor1), ToSim(h.Anchor2), False), _
                        New AetherJoints.AngleJoint(bodyA, bodyB)}
            ElseIf TypeOf j Is SpringJoint Then
                Dim sp As SpringJoint = CType(j, SpringJoint)
                Return {New AetherJoints.DistanceJoint(bodyA, bodyB, ToSim(sp.Anchor1), ToSim(sp.Anchor2), False)}
            Else
                ' AngleJoint, or FixedAngleJoint against the ground.
                Return {New AetherJoints.AngleJoint(bodyA, bodyB)}
            End If
        End Function

        Private Shared Sub SetAngle(ByVal joint As AetherJoint, ByVal angle As Single, ByVal softness As Single, ByVal biasFactor As Single)
            Dim a As AetherJoints.AngleJoint = CType(joint, AetherJoints.AngleJoint)
            ' The turn of the angle nearest the bodies' own, so that no body is spun whole turns.
            Dim current As Single = a.BodyB.Rotation - a.BodyA.Rotation
            a.TargetAngle = current + CSng(Math.IEEERemainder(angle - current, 2 * Math.PI))
            a.Softness = softness
            a.BiasFactor = biasFactor
        End Sub

#End Region

#Region " Logics "
        ''' <summary>Gravity fields set the world's gravity; water and explosions push bodies.</summary>
        Private Sub ApplyLogics()
            Dim gravity As Vector2D = Vector2D.Zero
            For Each l As PhysicsLogic In m_Logics
                If TypeOf l Is GravityField Then
                    gravity += CType(l, GravityField).Acceleration
                ElseIf TypeOf l Is WaveFluidLogic Then
                    ApplyWater(CType(l, WaveFluidLogic))
                ElseIf TypeOf l Is ExplosionLogic Then
                    ApplyExplosion(CType(l, ExplosionLogic))
                End If
            Next
            m_World.Gravity = ToSim(gravity)
        End Sub

        ''' <summary>The bodies that logics act on: simulated, movable and not IgnoresPhysicsLogics.</summary>
        Private Iterator Function LogicBodies() As IEnumerable(Of KeyValuePair(Of Body, SimBody))
            For Each pair As KeyValuePair(Of Body, SimBody) In m_SimBodies
                If pair.Value.Body.BodyType = BodyType.Dynamic AndAlso Not pair.Key.IgnoresPhysicsLogics Then Yield pair
            Next
        End Function

        ''' <summary>
        ''' Buoyancy (density × submerged area × −gravity, unless the body ignores gravity) at the
        ''' centre of the submerged part, plus drag against its velocity and spin, both in
        ''' proportion to the water's mass it displaces. Below each body the surface is taken as
        ''' the straight line between the wave heights at the body's left and right edges.
        ''' </summary>
        Private Sub ApplyWater(ByVal water As WaveFluidLogic)
            Dim wave As WaveController = water.Wave
            For Each pair As KeyValuePair(Of Body, SimBody) In LogicBodies()
                Dim box As Geometry2D.BoundingRectangle
                pair.Key.Shape.CalcBoundingRectangle(pair.Key.Matrices.ToWorld, box)
                If Not wave.Intersect(box) Then Continue For
                Dim left As New Vector2D(box.Min.X, wave.SurfaceAt(box.Min.X))
                Dim right As New Vector2D(box.Max.X, wave.SurfaceAt(box.Max.X))
                Dim normal As New Vector2(0, -1)
                If right.X > left.X Then
                    normal = New Vector2(right.Y - left.Y, left.X - right.X)
                    normal.Normalize()
                End If
                Dim offset As Single = (normal.X * left.X + normal.Y * left.Y) / UnitsPerMetre

                Dim sim As AetherBody = pair.Value.Body
                Dim transform As Transform = sim.GetTransform()
                Dim area As Single = 0
                Dim centroid As Vector2 = Vector2.Zero
                For i As Integer = 0 To sim.FixtureList.Count - 1
                    Dim c As Vector2
                    Dim a As Single = sim.FixtureList(i).Shape.ComputeSubmergedArea(normal, offset, transform, c)
                    area += a
                    centroid += a * c
                Next
                If area <= 0 Then Continue For
                centroid /= area

                Dim displaced As Single = water.Density * UnitsPerMetre * UnitsPerMetre * area
                If Not pair.Key.IgnoresGravity Then ApplyForce(sim, -displaced * ToSim(water.Gravity), centroid)
                Dim r As Vector2 = centroid - sim.WorldCenter
                Dim velocity As Vector2 = sim.LinearVelocity + New Vector2(-sim.AngularVelocity * r.Y, sim.AngularVelocity * r.X)
                ApplyForce(sim, -water.LinearDragCoefficient * displaced * velocity, centroid)
                sim.ApplyTorque(-water.RotationalDragCoefficient * displaced * sim.Inertia / sim.Mass * sim.AngularVelocity)
            Next
        End Sub

        ''' <summary>
        ''' A front spreading at PressurePulseSpeed from the (moving) centre; bodies it has reached
        ''' are pushed straight away from the centre, harder the heavier the explosion and the closer
        ''' the body (halved at 100 units).
        ''' </summary>
        Private Sub ApplyExplosion(ByVal explosion As ExplosionLogic)
            Dim age As Single = explosion.Lifetime.Age
            Dim centre As Vector2D = explosion.Location + explosion.Velocity * age
            For Each pair As KeyValuePair(Of Body, SimBody) In LogicBodies()
                Dim away As Vector2D = pair.Key.State.Position.Linear - centre
                Dim distance As Single = Vector2D.Distance(away, Vector2D.Zero)
                If distance = 0 OrElse distance > explosion.PressurePulseSpeed * age Then Continue For
                Dim force As Single = explosion.Mass * explosion.DragCoefficient * ExplosionStrength / (1 + (distance / 100) ^ 2)
                ApplyForce(pair.Value.Body, ToSim(away * (force / distance)), pair.Value.Body.WorldCenter)
            Next
        End Sub
#End Region

#Region " Rays "
        ''' <summary>
        ''' Casts every ray logic's segments from its body's position. Each body crossed gets one
        ''' entry with its nearest crossing as t in Origin + t × Direction; a ray that crosses
        ''' nothing reports one entry with Distance -1 and no body. Bodies the ray's ignorer rules
        ''' out and sensors are not hit.
        ''' </summary>
        Private Sub CastRays()
            For Each l As PhysicsLogic In m_Logics
                Dim logic As RaySegmentsCollisionLogic = TryCast(l, RaySegmentsCollisionLogic)
                If logic Is Nothing Then Continue For
                Dim rayBody As Body = logic.RayBody
                Dim toWorld As Matrix2x3 = rayBody.Matrices.ToWorld
                Dim hits As New Dictionary(Of Body, RaySegmentIntersectionInfo)
                For Each segment As RaySegment In CType(rayBody.Shape, RaySegmentsShape).Segments
                    Dim length As Single = segment.Length
                    Dim p1 As Vector2 = ToSim(toWorld * segment.Origin)
                    Dim p2 As Vector2 = ToSim(toWorld * segment.EndPoint)
                    If p1 = p2 Then Continue For
                    m_World.RayCast(Function(f As Fixture, point As Vector2, normal As Vector2, fraction As Single) As Single
                                        Dim other As Body = TryCast(f.Body.Tag, Body)
                                        If other Is Nothing OrElse f.IsSensor OrElse _
                                           Not Ignorers.AdvGroupIgnorer.CanCollide(rayBody.CollisionIgnorer, other.CollisionIgnorer) Then Return -1
                                        Dim t As Single = fraction * length
                                        Dim found As RaySegmentIntersectionInfo = Nothing
                                        If Not hits.TryGetValue(other, found) OrElse t < found.Distance Then
                                            hits(other) = New RaySegmentIntersectionInfo(other, t, New Vector2D(normal.X, normal.Y))
                                        End If
                                        Return 1
                                    End Function, p1, p2)
                Next
                Dim list As New List(Of RaySegmentIntersectionInfo)(hits.Values)
                If list.Count = 0 Then list.Add(New RaySegmentIntersectionInfo(Nothing, -1, Vector2D.Zero))
                logic.SetCollisions(list)
            Next
        End Sub
#End Region
    End Class

End Namespace
