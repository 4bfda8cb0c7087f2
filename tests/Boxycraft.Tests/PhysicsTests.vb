Imports AdvanceMath

''' <summary>
''' The simulation through the game's own Physics wrapper, stepped by hand 0.01 s at a time.
''' Y grows downward and gravity is 1000 units/s².
''' </summary>
Public Class PhysicsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own Physics, since xUnit builds a new PhysicsTests for every Fact and
    ''' calls Dispose after it, so no bodies, gravity setting or joints carry over between tests.
    ''' </summary>
    Private ReadOnly P As New Physics()

    Public Sub Dispose() Implements IDisposable.Dispose
        P.Dispose()
    End Sub

    ''' <summary>
    ''' Steps the engine CInt(seconds * 100) times, so Run(2) is 200 steps and Run(0.01) is a single
    ''' step.
    ''' </summary>
    Private Sub Run(seconds As Single)
        For i As Integer = 1 To CInt(seconds * 100)
            ' Both arguments get the same 0.01 s step.
            P.Physics_Timestep(0.01F, 0.01F)
        Next
    End Sub

    ''' <summary>A fixed 400×40 floor centred at (0, 300): its top is at 280.</summary>
    Private Function AddFloor() As Integer
        Dim floor As Integer = P.AddBox(New Vector2D(0, 300), 400, 40, 100)
        ' Locking the floor is what keeps it fixed: the first test expects it still at (0, 300)
        ' after a box lands on it.
        P.Body_LockPosition(floor)
        Return floor
    End Function

    <Fact>
    Public Sub BoxDroppedOnAFixedFloorComesToRestOnIt()
        Dim floor As Integer = AddFloor()
        Dim box As Integer = P.AddBox(New Vector2D(0, 100), 40, 40, 10)
        Run(2)
        ' Resting centre is the floor top minus half the box height: 280 - 20 = 260, with a little
        ' room for sinking in.
        Assert.InRange(P.GetPos(box).Y, 258, 261)
        ' A near-zero vertical speed shows the box has settled and is not still bouncing.
        Assert.InRange(P.Velocity(box).Linear.Y, -1, 1)
        Assert.Equal(New Vector2D(0, 300), P.GetPos(floor))
    End Sub

    <Fact>
    Public Sub FixedBodyIsNotPushedButMovesByItsOwnVelocity()
        ' Without gravity, only the velocities set below move anything.
        P.Gravity_Disable()
        Dim wall As Integer = AddFloor()
        Dim box As Integer = P.AddBox(New Vector2D(-300, 300), 40, 40, 10)
        ' ALVector2D takes angular, then X, then Y: this is 1000 units/s to the right, toward the
        ' wall spanning x -200 to 200.
        P.Velocity(box) = New Physics2DDotNet.ALVector2D(0, 1000, 0)
        Run(0.5)
        Assert.Equal(New Vector2D(0, 300), P.GetPos(wall))
        ' At contact the box centre is at -200 - 20 = -220, so passing -215 would mean the box
        ' went far into the fixed wall.
        Assert.True(P.GetPos(box).X < -215)

        P.Velocity(wall) = New Physics2DDotNet.ALVector2D(0, 0, 100)
        Run(0.5)
        ' Y should be 300 + 100 × 0.5 = 350.
        Assert.InRange(P.GetPos(wall).Y, 349, 351)
    End Sub

    <Fact>
    Public Sub BodiesWhoseGroupsIgnoreEachOtherPassThroughWhileOthersCollide()
        AddFloor()
        ' Group 1 ignores group 2. On the left a group 2 box falls through a group 1 box onto the
        ' floor; on the right a group 3 box lands on top of a group 1 box.
        Dim bottomLeft As Integer = P.AddBox(New Vector2D(-100, 260), 40, 40, 10)
        ' Both bottom boxes start resting on the floor (260 = 280 - 20); the upper two fall 110
        ' units onto them.
        Dim bottomRight As Integer = P.AddBox(New Vector2D(100, 260), 40, 40, 10)
        Dim ghost As Integer = P.AddBox(New Vector2D(-100, 150), 40, 40, 10)
        Dim other As Integer = P.AddBox(New Vector2D(100, 150), 40, 40, 10)
        P.SetAdvCollisionIgnorer(bottomLeft, New Integer() {1}, New Integer() {2})
        P.SetAdvCollisionIgnorer(bottomRight, New Integer() {1}, New Integer() {2})
        ' The ghost lists no ignored groups, yet the test expects it to pass through, so group 1
        ' ignoring group 2 alone is enough.
        P.SetAdvCollisionIgnorer(ghost, New Integer() {2}, New Integer() {})
        P.SetAdvCollisionIgnorer(other, New Integer() {3}, New Integer() {})
        Run(2)
        Assert.InRange(P.GetPos(ghost).Y - P.GetPos(bottomLeft).Y, -1, 1)
        ' The right-hand box stacks one box height (40) above the group 1 box.
        Assert.InRange(P.GetPos(bottomRight).Y - P.GetPos(other).Y, 40, 43)
    End Sub

    <Fact>
    Public Sub HingeHoldsTwoBodiesAndBreaksPastItsDistanceTolerance()
        Dim post As Integer = P.AddBox(New Vector2D(0, 0), 20, 20, 10)
        P.Body_LockPosition(post)
        Dim arm As Integer = P.AddBox(New Vector2D(40, 0), 40, 10, 10)
        ' The hinge point (20, 0) is the post's right edge and the arm's left end.
        Dim hinge = P.AddHingeJoint(post, arm, New Vector2D(20, 0), 5, 0)
        P.AddJoint(hinge)
        Run(1)
        Assert.False(hinge.Lifetime.IsExpired)
        ' The arm centre stays about half its 40 length from the hinge.
        Assert.InRange(GetDistance(P.GetPos(arm), New Vector2D(20, 0)), 19, 21)
        Assert.True(P.GetPos(arm).Y > 0)

        ' Moving the arm to (300, 0) puts it 280 from the hinge point, and one step is enough for
        ' the hinge to expire.
        P.ApplyPosition(arm, New Vector2D(300, 0))
        Run(0.01)
        Assert.True(hinge.Lifetime.IsExpired)
        Run(1)
        ' Once free, one second of fall under 1000 units/s² covers 0.5 × 1000 × 1² = 500 units.
        Assert.True(P.GetPos(arm).Y > 400)
    End Sub

    <Fact>
    Public Sub RayReportsTheDistanceToTheFloorBelowItAndARayMadeForABodyJoinsTheEngine()
        Dim floor As Integer = AddFloor()
        ' AddRay fills logic, and the assertions below read collisions from it.
        Dim logic As Physics2DDotNet.PhysicsLogics.RaySegmentsCollisionLogic = Nothing
        Dim ray As Integer = P.AddRay(Vector2D.Zero, New Vector2D(0, 20), 20, logic)
        P.ApplyPosition(ray, New Vector2D(0, 250))
        Run(0.01)
        Assert.Equal(1, logic.Collisions.Count)
        Assert.InRange(logic.Collisions(0).Distance, 1.49, 1.51)
        Assert.Same(P.GetBody(floor), logic.Collisions(0).Body)
        ' The hit normal points up, which is negative Y here.
        Assert.InRange(logic.Collisions(0).Normal.Y, -1, -0.99)

        P.ApplyPosition(ray, New Vector2D(0, -500))
        Run(0.01)
        ' A ray that hits nothing keeps its collision entry, with distance -1.
        Assert.Equal(-1, logic.Collisions(0).Distance)

        Dim count As Integer = P.GetNumberBodies()
        P.CreateRay(floor)
        Run(0.01)
        ' CreateRay adds exactly one body to the engine.
        Assert.Equal(count + 1, P.GetNumberBodies())
    End Sub

    <Fact>
    Public Sub LightBodyFloatsInWaterAndHeavyOneSinks()
        P.AddWater(New Vector2D(-300, 100), New Vector2D(300, 500), 0.02, 2.1, 2.1, 0.95, 0.02)
        ' The two densities sit on either side of the 0.02 passed to AddWater.
        Dim wood As Integer = P.AddBoxDensity(New Vector2D(-100, 200), 40, 40, 0.01)
        Dim metal As Integer = P.AddBoxDensity(New Vector2D(100, 200), 40, 40, 0.04)
        Run(4)
        ' The wood ends near the water's top edge at Y 100.
        Assert.InRange(P.GetPos(wood).Y, 95, 105)
        Assert.True(P.GetPos(metal).Y > 450)
    End Sub

    <Fact>
    Public Sub ExpiredBodyLeavesTheSimulationAndIsNoLongerPicked()
        Dim floor As Integer = AddFloor()
        Dim box As Integer = P.AddBox(New Vector2D(0, 200), 40, 40, 10)
        Run(1)
        Dim count As Integer = P.GetNumberBodies()
        ' (150, 300) is inside the floor (x -200..200, y 280..320) and away from the box at x 0.
        Assert.Equal(floor, P.Pick(150, 300))
        P.ExpireBody(floor)
        Run(1)
        ' Expiry takes effect during stepping, so the count is checked only after Run.
        Assert.Equal(count - 1, P.GetNumberBodies())
        Assert.Equal(-1, P.Pick(150, 300))
        ' With the floor gone the box falls freely.
        Assert.True(P.GetPos(box).Y > 500)
    End Sub
End Class
