''' <summary>
''' Wraps a Physics2DDotNet engine behind integer body handles. Each Add method creates a body,
''' appends it to the Bodies array, registers it with the engine and returns its array index, and
''' the getter, setter, joint and collision methods take that index instead of the body. A
''' PhysicsTimer drives Physics_Timestep, which advances the engine and refreshes the frame rate
''' whenever IsRunning is set by Physics_Begin or Unpause. Gravity, water and explosions are added
''' as engine logics, while timed particles live only in the engine and in a list that
''' UpdateParticles prunes. The joint factories return joints that do nothing until they are passed
''' to AddJoint.
''' </summary>
Public Class Physics : Implements IDisposable
    ''' <summary>
    ''' The one engine every method adds to and reads from; Dispose sets it to Nothing, so the
    ''' object cannot be used after disposal.
    ''' </summary>
    Private PEngine As New Physics2DDotNet.PhysicsEngine
    Private phsTimer As Physics2DDotNet.PhysicsTimer
    ''' <summary>
    ''' Kept so Gravity_Enable and Gravity_Disable can expire and re-add the same field object.
    ''' </summary>
    Private logGravity As Physics2DDotNet.PhysicsLogics.PhysicsLogic
    Private nBodies As Integer                          'Number of bodies
    ''' <summary>
    ''' Slot i holds the body whose handle is i, and nBodies is the highest used index, so the array
    ''' has nBodies + 1 entries. Expired bodies keep their slot, so handles never shift.
    ''' </summary>
    Private Bodies() As Physics2DDotNet.Body            'Bodies
    ''' <summary>
    ''' Holds bodies from AddParticle, which get no handle; they are reachable only through this
    ''' list and the engine.
    ''' </summary>
    Private Particles As List(Of Physics2DDotNet.Body)
    ''' <summary>
    ''' The single joint dragged by the mouse; it is Nothing when no drag is active.
    ''' </summary>
    Private MJoint As Physics2DDotNet.Joints.FixedHingeJoint = Nothing

    ''' <summary>
    ''' Written from cFR after each engine step that completes without an exception.
    ''' </summary>
    Public iFrameRate As Single
    Private CTime, LTime As Single
    Private cFR As FrameRate

    ''' <summary>
    ''' Used by Move, where Up and Down change velocity along -Y and +Y.
    ''' </summary>
    Public Enum Direction
        Up
        Down
        Left
        Right
    End Enum

#Region " Initialise "
    ''' <summary>
    ''' Initialise runs first so the engine has its detector, solver and gravity before the timer
    ''' exists. The timer calls Physics_Timestep with a step of 0.01, and Physics_Begin or Unpause
    ''' start it by setting IsRunning.
    ''' </summary>
    Public Sub New()
        Initialise()
        phsTimer = New Physics2DDotNet.PhysicsTimer(AddressOf Physics_Timestep, 0.01F)
        cFR = New FrameRate
        Particles = New List(Of Physics2DDotNet.Body)
    End Sub
    ''' <summary>
    ''' Shared by New and Reset. It sets the broad phase and a sequential impulse solver with 12
    ''' iterations and split impulse, empties the handle table and adds a fresh gravity field.
    ''' Because Reset calls this, a reset brings gravity back even after Gravity_Disable.
    ''' </summary>
    Private Sub Initialise()
        PEngine.BroadPhase = New Physics2DDotNet.Detectors.SelectiveSweepDetector
        Dim ss As New Physics2DDotNet.Solvers.SequentialImpulsesSolver
        ss.Iterations = 12
        ss.SplitImpulse = True
        ss.BiasFactor = 0.7
        ss.AllowedPenetration = 0.1
        PEngine.Solver = ss
        ' A value of -1 means no bodies; each Add increments first, so the first handle is 0.
        nBodies = -1
        ' ReDim to -1 yields a zero-length array, matching nBodies = -1.
        ReDim Bodies(-1)
        CreateGravity()
    End Sub
#End Region

#Region " Release "
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Stops the timer before disposing it so no step runs against an engine that is being cleared.
    ''' PEngine is then set to Nothing, so any later call that uses the engine fails.
    ''' </summary>
    Public Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            '-------------------------------------------------
            '     dispose any IDisposable objects here
            '-------------------------------------------------

            If phsTimer.IsRunning = True Then
                phsTimer.IsRunning = False
            End If

            phsTimer.Dispose()

            If PEngine Is Nothing = False Then
                PEngine.Clear()
                PEngine = Nothing
            End If
        End If
    End Sub
#End Region

#Region " Reset "
    ''' <summary>
    ''' Stops stepping before clearing so the timer callback does not update a half-emptied engine.
    ''' Every old handle becomes invalid, the next added body is 0 again, and the timer is left
    ''' stopped.
    ''' </summary>
    Public Sub Reset()
        phsTimer.IsRunning = False
        PEngine.Clear()
        Particles.Clear()
        Initialise()
    End Sub
#End Region

#Region " Pause, Unpause, Running "
    ''' <summary>
    ''' Physics_Begin and Unpause do the same thing, as do Physics_End and Pause; all four only
    ''' toggle the timer.
    ''' </summary>
    Public Sub Physics_Begin()
        phsTimer.IsRunning = True
    End Sub
    Public Sub Pause()
        phsTimer.IsRunning = False
    End Sub
    Public Sub Unpause()
        phsTimer.IsRunning = True
    End Sub
    Public Sub Physics_End()
        phsTimer.IsRunning = False
    End Sub
    ''' <summary>
    ''' Reports the timer state only; it does not show whether the engine holds any bodies.
    ''' </summary>
    Public Function Running() As Boolean
        Return phsTimer.IsRunning
    End Function
#End Region

#Region " Gravity "
    ''' <summary>
    ''' Gravity points along +Y with magnitude 1000, so a larger Y is lower on screen; AddWater
    ''' passes the same vector to its fluid logic.
    ''' </summary>
    Private Sub CreateGravity()
        logGravity = New Physics2DDotNet.PhysicsLogics.GravityField(New AdvanceMath.Vector2D(0, 1000), New Physics2DDotNet.Lifespan)
        PEngine.AddLogic(logGravity)
    End Sub
    ''' <summary>
    ''' Re-adds the field only when it was expired, and with a new Lifespan, so repeated calls never
    ''' register it twice.
    ''' </summary>
    Public Sub Gravity_Enable()
        If logGravity.Lifetime.IsExpired = True Then
            logGravity.Lifetime = New Physics2DDotNet.Lifespan
            PEngine.AddLogic(logGravity)
        End If
    End Sub
    ''' <summary>
    ''' Marks the field's lifespan expired, after which Gravity_IsEnabled reports False and
    ''' Gravity_Enable adds it again.
    ''' </summary>
    Public Sub Gravity_Disable()
        logGravity.Lifetime.IsExpired = True
    End Sub
    Public Function Gravity_IsEnabled() As Boolean
        If logGravity.Lifetime.IsExpired = True Then Return False Else Return True
    End Function
#End Region

#Region " Floor "
    ''' <summary>Adds a simple floor to the physics engine, does not
    ''' drag particles off the floor due to motion, good for
    ''' fixed floors</summary>
    Public Function AddFloor(ByVal midP As AdvanceMath.Vector2D, ByVal angle As Single, ByVal length As Single, ByVal height As Single) As Integer
        'Increase the number of bodies
        nBodies += 1
        'Add bodies
        ReDim Preserve Bodies(nBodies)

        ' ALVector2D packs the angle, then x and y, so the floor is centred on midP and rotated by
        ' angle.
        Dim st As New Physics2DDotNet.ALVector2D(angle, midP.X, midP.Y)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim v As AdvanceMath.Vector2D = New AdvanceMath.Vector2D(0, 0)
        ' Grid spacing is a tenth of the rectangle's diagonal: length 300 by height 400 gives a
        ' diagonal of 500 and a spacing of 50.
        Dim gridSpacing As Single = (GetDistance(v, New AdvanceMath.Vector2D(length, height))) / 10
        Dim ver() As AdvanceMath.Vector2D = Physics2DDotNet.Shapes.VertexHelper.Subdivide(Physics2DDotNet.Shapes.VertexHelper.CreateRectangle(length, height), SubDivideSize)
        Dim shape As New Physics2DDotNet.Shapes.PolygonShape(ver, gridSpacing)
        ' The tag holds a bounding polygon of the same subdivided vertexes for code that reads
        ' Tag.
        shape.Tag = New AdvanceMath.Geometry2D.BoundingPolygon(ver)

        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan
        ' Infinite mass keeps the floor from being moved by collisions, and IgnoresGravity keeps
        ' the gravity field from acting on it.
        Bodies(nBodies) = New Physics2DDotNet.Body(state, shape, Single.PositiveInfinity, Coeffecients, Lifetime) 'Set Inf fixed mass, then use mass units to match gravity
        Bodies(nBodies).IgnoresGravity = True

        ' The body is registered only after its shape, mass and flags are set, and the returned
        ' handle is its slot in Bodies.
        PEngine.AddBody(Bodies(nBodies))
        Return nBodies
    End Function
#End Region

#Region " Boxes and Balls "
    Public Function AddBall(ByVal P As AdvanceMath.Vector2D, ByVal r As Single, ByVal Mass As Single) As Integer
        nBodies += 1
        ReDim Preserve Bodies(nBodies)  'Add body

        Dim st As New Physics2DDotNet.ALVector2D(0, P.X, P.Y)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        ' The vertex count is one per 10 units of circumference, with a minimum of 3. For r = 20
        ' the perimeter is about 125.7, giving 13 vertexes; for r = 1, CInt(0.63) is 1, which is
        ' raised to 3.
        Dim Per As Single = (2 * Math.PI) * r
        Dim nV As Integer = CInt(Per / 10)
        If nV < 3 Then nV = 3
        Dim ms As New Physics2DDotNet.Shapes.CircleShape(r, nV)
        ' The circle's vertexes are reused as a polygon whose grid spacing grows with the radius,
        ' so r = 40 gives a spacing of 1.
        Dim shape As New Physics2DDotNet.Shapes.PolygonShape(ms.Vertexes, r / 40)
        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan
        Bodies(nBodies) = New Physics2DDotNet.Body(state, shape, Mass, Coeffecients, Lifetime)

        PEngine.AddBody(Bodies(nBodies))
        Return nBodies
    End Function
    ''' <summary>
    ''' Works like the other AddBall, except the caller chooses the vertex count, which is passed to
    ''' CircleShape as given.
    ''' </summary>
    Public Function AddBall(ByVal P As AdvanceMath.Vector2D, ByVal r As Single, ByVal Mass As Single, ByVal nVertexes As Integer) As Integer
        nBodies += 1
        ReDim Preserve Bodies(nBodies)  'Add body

        Dim st As New Physics2DDotNet.ALVector2D(0, P.X, P.Y)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim ms As New Physics2DDotNet.Shapes.CircleShape(r, nVertexes)
        Dim shape As New Physics2DDotNet.Shapes.PolygonShape(ms.Vertexes, r / 40)
        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan
        Bodies(nBodies) = New Physics2DDotNet.Body(state, shape, Mass, Coeffecients, Lifetime)

        PEngine.AddBody(Bodies(nBodies))
        Return nBodies
    End Function
    Public Function AddBox(ByVal P As AdvanceMath.Vector2D, ByVal BoxWidth As Single, ByVal BoxHeight As Single, ByVal m As Single) As Integer
        nBodies += 1
        ReDim Preserve Bodies(nBodies)  'Add body

        Dim st As New Physics2DDotNet.ALVector2D(0, P.X, P.Y)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim GridSize As Single

        ' Grid spacing is a third of the shorter side, so a 30 by 60 box gets 10.
        If BoxWidth < BoxHeight Then
            GridSize = BoxWidth / 3
        Else : GridSize = BoxHeight / 3
        End If
        Dim shape As New Physics2DDotNet.Shapes.PolygonShape(Physics2DDotNet.Shapes.VertexHelper.Subdivide(Physics2DDotNet.Shapes.VertexHelper.CreateRectangle(BoxWidth, BoxHeight), SubDivideSize), GridSize)
        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan
        ' Mass m is used as given; AddBoxDensity derives it from the area instead.
        Bodies(nBodies) = New Physics2DDotNet.Body(state, shape, m, Coeffecients, Lifetime)

        PEngine.AddBody(Bodies(nBodies))
        Return nBodies
    End Function
    ''' <param name="density">Mass Per Unit Area</param>
    Public Function AddBoxDensity(ByVal P As AdvanceMath.Vector2D, ByVal BoxWidth As Single, ByVal BoxHeight As Single, ByVal density As Single) As Integer
        nBodies += 1
        ReDim Preserve Bodies(nBodies)  'Add body

        Dim st As New Physics2DDotNet.ALVector2D(0, P.X, P.Y)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim GridSize As Single

        If BoxWidth < BoxHeight Then
            GridSize = BoxWidth / 3
        Else : GridSize = BoxHeight / 3
        End If
        Dim shape As New Physics2DDotNet.Shapes.PolygonShape(Physics2DDotNet.Shapes.VertexHelper.Subdivide(Physics2DDotNet.Shapes.VertexHelper.CreateRectangle(BoxWidth, BoxHeight), SubDivideSize), GridSize)
        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan
        ' Mass is density times the polygon's area, so a 10 by 20 box with density 0.5 gets mass
        ' 100.
        Bodies(nBodies) = New Physics2DDotNet.Body(state, shape, density * shape.Area, Coeffecients, Lifetime)

        PEngine.AddBody(Bodies(nBodies))
        Return nBodies
    End Function
    ''' <param name="density">Mass Per Unit Area</param>
    Public Function AddBallDensity(ByVal P As AdvanceMath.Vector2D, ByVal r As Single, ByVal density As Single) As Integer
        nBodies += 1
        ReDim Preserve Bodies(nBodies)  'Add body


        Dim st As New Physics2DDotNet.ALVector2D(0, P.X, P.Y)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim ms As Physics2DDotNet.Shapes.CircleShape
        ' The radius picks the vertex count. A radius above 1 and up to 5 gives 8, exactly 1 gives
        ' 3, and anything else gives half the radius rounded, so r = 20 gives 10.
        If r <= 5 And r > 1 Then
            ms = New Physics2DDotNet.Shapes.CircleShape(r, 8) 'Reduces Grid space
        ElseIf r = 1 Then
            ms = New Physics2DDotNet.Shapes.CircleShape(r, 3) 'Reduces Grid space
        Else
            ms = New Physics2DDotNet.Shapes.CircleShape(r, CInt(r * 0.5)) 'Reduces Grid space
        End If
        Dim shape As New Physics2DDotNet.Shapes.PolygonShape(ms.Vertexes, r / 40)
        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan
        ' As in AddBoxDensity, mass comes from the area of the polygon actually built, so fewer
        ' vertexes give a slightly smaller area and mass.
        Bodies(nBodies) = New Physics2DDotNet.Body(state, shape, density * shape.Area, Coeffecients, Lifetime)

        PEngine.AddBody(Bodies(nBodies))
        Return nBodies
    End Function
#End Region

#Region " Particles "
    ''' <summary>
    ''' Unlike AddParticle, this particle gets a handle in Bodies and a default Lifespan, and it is
    ''' not put in the Particles list, so UpdateParticles never removes it.
    ''' </summary>
    Public Function AddManagedParticle(ByVal p As AdvanceMath.Vector2D, ByVal mass As Single, ByVal ignorer As Physics2DDotNet.Ignorers.AdvGroupIgnorer) As Integer
        Dim st As New Physics2DDotNet.ALVector2D(0, p.X, p.Y)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim shape As New Physics2DDotNet.Shapes.ParticleShape
        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan
        Dim Bo As New Physics2DDotNet.Body(state, shape, mass, Coeffecients, Lifetime)
        ' The caller's ignorer object is assigned directly, so particles sharing one ignorer share
        ' its groups.
        Bo.CollisionIgnorer = ignorer

        nBodies += 1
        ReDim Preserve Bodies(nBodies)  'Add body
        Bodies(nBodies) = Bo

        PEngine.AddBody(Bodies(nBodies))

        Return nBodies
    End Function
    ''' <summary>
    ''' The particle gets a Lifespan of the given length, a tag, a starting velocity and the given
    ''' ignorer, and IgnoresCollision lets it pass through bodies without collision response. No
    ''' handle is returned.
    ''' </summary>
    Public Sub AddParticle(ByVal p As AdvanceMath.Vector2D, ByVal Vel As Physics2DDotNet.ALVector2D, ByVal mass As Single, ByVal tag As Object, ByVal ignorer As Physics2DDotNet.Ignorers.AdvGroupIgnorer, ByVal Lifespan As Single, Optional ByVal IgnoresCollision As Boolean = False)
        Dim st As New Physics2DDotNet.ALVector2D(0, p.X, p.Y)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim shape As New Physics2DDotNet.Shapes.ParticleShape
        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan(Lifespan)
        Dim Bo As New Physics2DDotNet.Body(state, shape, mass, Coeffecients, Lifetime)
        Bo.Tag = tag
        Bo.IgnoresCollisionResponse = IgnoresCollision
        Bo.CollisionIgnorer = ignorer
        Bo.State.Velocity = Vel
        PEngine.AddBody(Bo)
        ' The particle goes into whichever list ParticleCollection currently holds.
        Particles.Add(Bo)
    End Sub
    Public Property ParticleCollection() As List(Of Physics2DDotNet.Body)
        Get
            Return Particles
        End Get
        Set(ByVal value As List(Of Physics2DDotNet.Body))
            Particles = value
        End Set
    End Property

    ''' <summary>
    ''' Drops expired particles from the list. Call it regularly, or the list grows with each
    ''' AddParticle until Reset.
    ''' </summary>
    Public Sub UpdateParticles()
        Particles.RemoveAll(AddressOf IsBodyExpired)
    End Sub
    Private Shared Function IsBodyExpired(ByVal obj As Physics2DDotNet.Body) As Boolean
        If obj.Lifetime.IsExpired = True Then
            Return True
        Else : Return False
        End If
    End Function
#End Region

#Region " Body from Texture and GridVertex and Pixel "
    ''' <summary>
    ''' Builds a polygon body from the texture: each pixel whose fourth byte is non-zero counts as
    ''' solid, and the traced outline becomes the body.
    ''' </summary>
    Public Function AddFromSurface(ByRef T As Microsoft.DirectX.Direct3D.Texture, ByVal P As AdvanceMath.Vector2D, ByVal m As Single) As Integer
        Dim s As Microsoft.DirectX.GraphicsStream
        Dim pitch As Integer
        s = T.LockRectangle(0, Microsoft.DirectX.Direct3D.LockFlags.None, pitch)
        Dim w As Integer = T.GetLevelDescription(0).Width
        Dim h As Integer = T.GetLevelDescription(0).Height
        ' This is an upper bound, not a length: a 10 by 10 texture gives 399, so ByteArray holds
        ' 400 bytes, four per pixel.
        Dim iSamples As Integer = (4 * h * w) - 1
        Dim ByteArray(iSamples) As Byte

        ' The whole block is copied out before the stream is closed and the texture unlocked, so
        ' later processing works on the copy.
        s.Read(ByteArray, 0, ByteArray.Length)
        s.Close()
        T.UnlockRectangle(0)

        Dim l1D(w * h - 1) As Boolean

        Dim k As Integer = 0
        ' Steps one 4-byte pixel at a time and tests the fourth byte of each. k counts pixels, so
        ' l1D gets exactly w * h entries.
        For j As Integer = 0 To iSamples - 3 Step 4
            If ByteArray(j + 3) = 0 Then l1D(k) = False Else l1D(k) = True
            k += 1
        Next

        ' The flat row-by-row pixel list becomes l2D(x, y), with x in the first dimension (see
        ' To2dArray).
        Dim l2D(,) As Boolean = To2dArray(Of Boolean)(l1D, w, h)

        ' Traces the outline of the solid cells into vertexes in pixel coordinates.
        Dim Vert() As AdvanceMath.Vector2D = Physics2DDotNet.Shapes.VertexHelper.CreateFromBitmap(l2D)
        For j As Integer = 0 To Vert.Length - 1
            ' Shifts the outline so the texture centre sits at the body origin, which makes P the
            ' position of the image centre.
            Vert(j) -= New AdvanceMath.Vector2D(w * 0.5, h * 0.5)
        Next

        ' Spacing is the diagonal divided by 40, so a 300 by 400 texture gives 500 / 40 = 12.5.
        Dim Spacing As Single = GetDistance(New AdvanceMath.Vector2D(0, 0), New AdvanceMath.Vector2D(w, h)) / 40

        ' Reduce, then Subdivide, both with SubDivideSize, reshape the traced outline before the
        ' body is built.
        Vert = Physics2DDotNet.Shapes.VertexHelper.Subdivide(Physics2DDotNet.Shapes.VertexHelper.Reduce(Vert, SubDivideSize), SubDivideSize)

        Return AddCustomObject(Vert, P, 0, m, Spacing)
    End Function
    ''' <param name="density">Mass Per Unit Area</param>
    Public Function AddFromSurfaceDensity(ByRef T As Microsoft.DirectX.Direct3D.Texture, ByVal P As AdvanceMath.Vector2D, ByVal density As Single) As Integer
        Dim s As Microsoft.DirectX.GraphicsStream
        Dim pitch As Integer
        s = T.LockRectangle(0, Microsoft.DirectX.Direct3D.LockFlags.ReadOnly, pitch)
        Dim w As Integer = T.GetLevelDescription(0).Width
        Dim h As Integer = T.GetLevelDescription(0).Height
        Dim iSamples As Integer = (4 * h * w) - 1
        Dim ByteArray(iSamples) As Byte

        s.Read(ByteArray, 0, ByteArray.Length)
        s.Close()
        T.UnlockRectangle(0)

        Dim l1D(w * h - 1) As Boolean

        Dim k As Integer = 0
        For j As Integer = 0 To iSamples - 3 Step 4
            If ByteArray(j + 3) = 0 Then l1D(k) = False Else l1D(k) = True
            k += 1
        Next

        Dim l2D(,) As Boolean = To2dArray(Of Boolean)(l1D, w, h)

        Dim Vert() As AdvanceMath.Vector2D = Physics2DDotNet.Shapes.VertexHelper.CreateFromBitmap(l2D)
        For j As Integer = 0 To Vert.Length - 1
            Vert(j) -= New AdvanceMath.Vector2D(w * 0.5, h * 0.5)
        Next

        Dim Spacing As Single = GetDistance(New AdvanceMath.Vector2D(0, 0), New AdvanceMath.Vector2D(w, h)) / 40

        Return AddCustomObjectDensity(Vert, P, 0, density, Spacing)
    End Function
    ''' <summary>
    ''' Common builder for arbitrary outlines: a is the starting angle in radians, and V becomes a
    ''' polygon with the given grid spacing.
    ''' </summary>
    Public Function AddCustomObject(ByRef V() As AdvanceMath.Vector2D, ByVal P As AdvanceMath.Vector2D, ByVal a As Single, ByVal m As Single, ByVal GridSize As Single) As Integer
        nBodies += 1
        ReDim Preserve Bodies(nBodies)

        Dim st As New Physics2DDotNet.ALVector2D(a, P)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim shape As New Physics2DDotNet.Shapes.PolygonShape(V, GridSize)

        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan

        Bodies(nBodies) = New Physics2DDotNet.Body(state, shape, m, Coeffecients, Lifetime)

        PEngine.AddBody(Bodies(nBodies))
        Return nBodies
    End Function
    ''' <param name="density">Mass Per Unit Area</param>
    Public Function AddCustomObjectDensity(ByRef V() As AdvanceMath.Vector2D, ByVal P As AdvanceMath.Vector2D, ByVal a As Single, ByVal density As Single, ByVal GridSize As Single) As Integer
        nBodies += 1
        ReDim Preserve Bodies(nBodies)

        Dim st As New Physics2DDotNet.ALVector2D(a, P)
        Dim state As New Physics2DDotNet.PhysicsState(st)
        Dim shape As New Physics2DDotNet.Shapes.PolygonShape(V, GridSize)

        Dim Coeffecients As New Physics2DDotNet.Coefficients(0.5F, 0.4, 0.4)
        Dim Lifetime As New Physics2DDotNet.Lifespan

        Bodies(nBodies) = New Physics2DDotNet.Body(state, shape, density * shape.Area, Coeffecients, Lifetime)

        PEngine.AddBody(Bodies(nBodies))
        Return nBodies
    End Function

    ''' <summary>
    ''' Fills the first dimension fastest, so element ind goes to (ind mod d1, ind \ d1); with d1 =
    ''' 4, element 5 lands at (1, 1). It throws when d1 * d2 differs from the element count, and
    ''' each item is converted to t with CType.
    ''' </summary>
    Public Shared Function To2dArray(Of t)(ByRef a1dArray As System.Array, ByVal requiredDimension1 As Integer, ByVal requiredDimension2 As Integer) As System.Array
        ' The element count is taken from the bounds, so it holds for arrays whose lower bound is
        ' not 0.
        Dim l1d As Integer = (a1dArray.GetUpperBound(0) - a1dArray.GetLowerBound(0)) + 1
        Dim l2d(requiredDimension1 - 1, requiredDimension2 - 1) As t
        If requiredDimension1 * requiredDimension2 <> l1d Then
            Throw New System.Exception("An array of " & l1d & " elements cannot be converted to those dimensions, sorry!!")
        Else
            Dim ind As Integer = -1
            For j As Integer = 0 To requiredDimension2 - 1
                For k As Integer = 0 To requiredDimension1 - 1
                    ind += 1
                    l2d(k, j) = CType(a1dArray(ind), t)
                Next
            Next
        End If
        Return l2d
    End Function
#End Region

#Region " Joints "

#Region " Mouse Joint "
    ''' <summary>
    ''' Pins body b to the mouse point with a fixed hinge; MoveMouseJoint then shifts the anchor,
    ''' and the joint pulls the body after it.
    ''' </summary>
    Public Sub CreateMouseJoint(ByVal b As Integer, ByVal mmx As Single, ByVal mmy As Single)
        MJoint = New Physics2DDotNet.Joints.FixedHingeJoint(Bodies(b), _
            New AdvanceMath.Vector2D(mmx, mmy), New Physics2DDotNet.Lifespan)
        PEngine.AddJoint(MJoint)
    End Sub
    Public Sub MoveMouseJoint(ByVal mmx As Single, ByVal mmy As Single)
        If MJoint Is Nothing = False Then
            MJoint.Anchor = New AdvanceMath.Vector2D(mmx, mmy)
        End If
    End Sub
    ''' <summary>
    ''' Expiring the lifespan ends the joint in the engine, and clearing MJoint makes later
    ''' MoveMouseJoint and RemoveMouseJoint calls do nothing.
    ''' </summary>
    Public Sub RemoveMouseJoint()
        If MJoint Is Nothing = False Then
            MJoint.Lifetime.IsExpired = True
            MJoint = Nothing
        End If
    End Sub
#End Region

    'FixedHingeJoint - Move and rotate with respect to anchor (like hinge, but stiffer)
    'Joint - Free to move relative to other objects
    'StiffHingeJoint - Hinge requiring rigid body between bodies
    'Pick - Move mouse into place, place body into position

    Public Function AddFixedHingeJoint(ByVal b As Integer, ByVal Anchor As AdvanceMath.Vector2D) As Physics2DDotNet.Joints.Joint
        ' None of the joint factories in this region register their joint. Pass the result to
        ' AddJoint, or it has no effect on the bodies.
        Dim J As Physics2DDotNet.Joints.Joint
        J = New Physics2DDotNet.Joints.FixedHingeJoint(Bodies(b), Anchor, New Physics2DDotNet.Lifespan)
        Return J
    End Function
    ''' <summary>
    ''' Distance tolerance and softness are set after construction, on the typed joint.
    ''' </summary>
    Public Function AddFixedHingeJoint(ByVal b As Integer, ByVal Anchor As AdvanceMath.Vector2D, ByVal DistTol As Single, ByVal Softness As Single) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.FixedHingeJoint
        J = New Physics2DDotNet.Joints.FixedHingeJoint(Bodies(b), Anchor, New Physics2DDotNet.Lifespan)
        J.Softness = Softness
        J.DistanceTolerance = DistTol
        Return J
    End Function
    ''' <summary>
    ''' The anchor is given both as a world point and as a point local to the body.
    ''' </summary>
    Public Function AddFixedHingeJoint(ByVal b As Integer, ByVal Anchor As AdvanceMath.Vector2D, ByVal LocalAnchor As AdvanceMath.Vector2D, ByVal DistTol As Single, ByVal Softness As Single) As Physics2DDotNet.Joints.Joint
        Dim J As New Physics2DDotNet.Joints.FixedHingeJoint(Bodies(b), Anchor, LocalAnchor, New Physics2DDotNet.Lifespan)
        J.Softness = Softness
        J.DistanceTolerance = DistTol
        Return J
    End Function
    ''' <param name="v">World Point</param>
    ''' <!-- Unable to simply specify anchor, causes hinge joint to start rotating, but can do with Fixed Hinge Joint -->
    Public Function AddStiffHingeJoint(ByVal b1 As Integer, ByVal b2 As Integer, ByVal v As AdvanceMath.Vector2D) As Physics2DDotNet.Joints.Joint
        ' v is the single world point where the two bodies are joined.
        Dim J As Physics2DDotNet.Joints.StiffHingeJoint
        J = New Physics2DDotNet.Joints.StiffHingeJoint(Bodies(b1), Bodies(b2), v, New Physics2DDotNet.Lifespan)
        Return J
    End Function
    ''' <summary>
    ''' a1 and a2 are separate anchor points, one for each body.
    ''' </summary>
    Public Function AddStiffHingeJoint(ByVal b1 As Integer, ByVal b2 As Integer, ByVal a1 As AdvanceMath.Vector2D, ByVal a2 As AdvanceMath.Vector2D) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.StiffHingeJoint
        J = New Physics2DDotNet.Joints.StiffHingeJoint(Bodies(b1), Bodies(b2), a1, a2, New Physics2DDotNet.Lifespan)
        Return J
    End Function
    ''' <param name="v">World Point</param>
    Public Function AddHingeJoint(ByVal b1 As Integer, ByVal b2 As Integer, ByVal v As AdvanceMath.Vector2D) As Physics2DDotNet.Joints.Joint
        ' The result is typed as the base Joint, so use the longer overloads to set softness or
        ' tolerance.
        Dim J As Physics2DDotNet.Joints.Joint
        J = New Physics2DDotNet.Joints.HingeJoint(Bodies(b1), Bodies(b2), v, New Physics2DDotNet.Lifespan)
        Return J
    End Function
    ''' <param name="v">World Point</param>
    Public Function AddHingeJoint(ByVal b1 As Integer, ByVal b2 As Integer, ByVal v As AdvanceMath.Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.HingeJoint
        J = New Physics2DDotNet.Joints.HingeJoint(Bodies(b1), Bodies(b2), v, New Physics2DDotNet.Lifespan)
        J.DistanceTolerance = Disttol
        J.Softness = Softness
        Return J
    End Function
    Public Function AddHingeJoint(ByVal b1 As Integer, ByVal b2 As Integer, ByVal a1 As AdvanceMath.Vector2D, ByVal a2 As AdvanceMath.Vector2D, ByVal Disttol As Single, ByVal Softness As Single) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.HingeJoint
        J = New Physics2DDotNet.Joints.HingeJoint(Bodies(b1), Bodies(b2), a1, a2, New Physics2DDotNet.Lifespan)
        J.DistanceTolerance = Disttol
        J.Softness = Softness
        Return J
    End Function
    ''' <summary>
    ''' Same as the previous overload, plus the joint's bias factor.
    ''' </summary>
    Public Function AddHingeJoint(ByVal b1 As Integer, ByVal b2 As Integer, ByVal a1 As AdvanceMath.Vector2D, ByVal a2 As AdvanceMath.Vector2D, ByVal Disttol As Single, ByVal Softness As Single, ByVal Bias As Single) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.HingeJoint
        J = New Physics2DDotNet.Joints.HingeJoint(Bodies(b1), Bodies(b2), a1, a2, New Physics2DDotNet.Lifespan)
        J.DistanceTolerance = Disttol
        J.Softness = Softness
        J.BiasFactor = Bias
        Return J
    End Function
    ''' <summary>
    ''' Joins the two bodies at (0, 0) anchor offsets with the fixed spring values 5000 and
    ''' 0.0000001, then sets a rest length of 100.
    ''' </summary>
    Public Function AddSpringJoint(ByVal b1 As Integer, ByVal b2 As Integer) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.SpringJoint
        J = New Physics2DDotNet.Joints.SpringJoint(Bodies(b1), New AdvanceMath.Vector2D(0, 0), _
                                                   Bodies(b2), New AdvanceMath.Vector2D(0, 0), _
                                                   5000, 0.0000001, New Physics2DDotNet.Lifespan)
        J.RestLength = 100
        Return J
    End Function
    ''' <summary>
    ''' Holds body b1's rotation; the three-argument overload also gives the angle to hold.
    ''' </summary>
    Public Function AddFixedAngleJoint(ByVal b1 As Integer) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.FixedAngleJoint
        J = New Physics2DDotNet.Joints.FixedAngleJoint(Bodies(b1), New Physics2DDotNet.Lifespan)
        Return J
    End Function
    Public Function AddFixedAngleJoint(ByVal b1 As Integer, ByVal Softness As Single) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.FixedAngleJoint
        J = New Physics2DDotNet.Joints.FixedAngleJoint(Bodies(b1), New Physics2DDotNet.Lifespan)
        J.Softness = Softness
        Return J
    End Function
    Public Function AddFixedAngleJoint(ByVal b1 As Integer, ByVal Softness As Single, ByVal Angle As Single) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.FixedAngleJoint
        J = New Physics2DDotNet.Joints.FixedAngleJoint(Bodies(b1), Angle, New Physics2DDotNet.Lifespan)
        J.Softness = Softness
        Return J
    End Function
    ''' <summary>
    ''' Constrains the rotation of two bodies to each other.
    ''' </summary>
    Public Function AddAngleJoint(ByVal b1 As Integer, ByVal b2 As Integer) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.AngleJoint
        J = New Physics2DDotNet.Joints.AngleJoint(Bodies(b1), Bodies(b2), New Physics2DDotNet.Lifespan)
        Return J
    End Function
    Public Function AddAngleJoint(ByVal b1 As Integer, ByVal b2 As Integer, ByVal Softness As Single) As Physics2DDotNet.Joints.Joint
        Dim J As Physics2DDotNet.Joints.AngleJoint
        J = New Physics2DDotNet.Joints.AngleJoint(Bodies(b1), Bodies(b2), New Physics2DDotNet.Lifespan)
        J.Softness = Softness
        Return J
    End Function
    ''' <summary>
    ''' Registers a joint built by the factories above; the engine solves it only after this call.
    ''' </summary>
    Public Sub AddJoint(ByRef J As Physics2DDotNet.Joints.Joint)
        PEngine.AddJoint(J)
    End Sub
#End Region

#Region " Collision "
#Region " Collision Groups "
    ''' <summary>
    ''' Builds a new ignorer from the two arrays and replaces the body's ignorer, copying the values
    ''' into the ignorer's lists.
    ''' </summary>
    Public Sub SetAdvCollisionIgnorer(ByVal b As Integer, ByRef Grp() As Integer, ByRef IgnoredGroup() As Integer)
        Dim Ig As New Physics2DDotNet.Ignorers.AdvGroupIgnorer
        Ig.Groups.AddRange(Grp)
        Ig.IgnoredGroups.AddRange(IgnoredGroup)
        Bodies(b).CollisionIgnorer = Ig
    End Sub
    ''' <summary>
    ''' Assigns the same object, so bodies given one ignorer share every later change to its groups.
    ''' </summary>
    Public Sub SetAdvCollisionIgnorer(ByVal b As Integer, ByRef Ignorer As Physics2DDotNet.Ignorers.AdvGroupIgnorer)
        Bodies(b).CollisionIgnorer = Ignorer
    End Sub
    ''' <summary>
    ''' The body's ignorer must be an AdvGroupIgnorer. The arrays are resized to the group counts,
    ''' so an ignorer with no groups gives zero-length arrays.
    ''' </summary>
    Public Sub GetAdvCollisionIgnorer(ByVal b As Integer, ByRef Grps() As Integer, ByRef IgnoredGrps() As Integer)
        Dim Ig As Physics2DDotNet.Ignorers.AdvGroupIgnorer = Bodies(b).CollisionIgnorer

        ReDim Grps(Ig.Groups.Count - 1)
        ReDim IgnoredGrps(Ig.IgnoredGroups.Count - 1)

        Ig.Groups.CopyTo(Grps, 0)
        Ig.IgnoredGroups.CopyTo(IgnoredGrps, 0)
    End Sub
    Public Sub AddCollisionGroup(ByVal b As Integer, ByVal Grp As Integer)
        Dim Ig As New Physics2DDotNet.Ignorers.AdvGroupIgnorer
        ' Ig becomes the body's existing ignorer, so the group is added to that object in place
        ' and every body sharing it sees the change. The body must already have an
        ' AdvGroupIgnorer.
        Ig = Bodies(b).CollisionIgnorer
        Ig.Groups.Add(Grp)
        Bodies(b).CollisionIgnorer = Ig
    End Sub
    ''' <summary>
    ''' Makes the same in-place change as AddCollisionGroup, but on the ignored-groups list.
    ''' </summary>
    Public Sub AddCollisionIgnoredGroup(ByVal b As Integer, ByVal Grp As Integer)
        Dim Ig As New Physics2DDotNet.Ignorers.AdvGroupIgnorer
        Ig = Bodies(b).CollisionIgnorer
        Ig.IgnoredGroups.Add(Grp)
        Bodies(b).CollisionIgnorer = Ig
    End Sub
#End Region
#End Region

#Region " ExpireBody, ReAddBody, AddTorque, ApplyPosition, CreateRay "
    ''' <summary>
    ''' Marks the body expired; the slot and handle stay, so ReAddBody can bring it back.
    ''' Out-of-range handles only print a message.
    ''' </summary>
    Public Sub ExpireBody(ByVal n As Integer)
        If n > -1 And n <= nBodies Then
            Bodies(n).Lifetime.IsExpired = True
        Else
            Console.WriteLine(String.Format("PhysicsEngine.ExpireBody : Body does not exist ({0})", n))
        End If
    End Sub
    ''' <summary>
    ''' Only an expired body is re-added, with a fresh Lifespan, so calling this on a live body does
    ''' not add it twice.
    ''' </summary>
    Public Sub ReAddBody(ByVal n As Integer)
        If n > -1 And n <= nBodies Then
            If Bodies(n).Lifetime.IsExpired = True Then
                Bodies(n).Lifetime = New Physics2DDotNet.Lifespan
                PEngine.AddBody(Bodies(n))
            End If
        Else
            Console.WriteLine(String.Format("PhysicsEngine.ReAddBody : Body does not exist ({0})", n))
        End If
    End Sub
    ''' <summary>
    ''' Torque is applied only while the angular velocity is strictly between Min and Max: with Min
    ''' -5 and Max 5, a body spinning at exactly 5 gets none.
    ''' </summary>
    Public Sub AddTorque(ByVal n As Integer, ByVal v As Single, ByVal Max As Single, ByVal Min As Single)
        If Bodies(n).State.Velocity.Angular < Max And Bodies(n).State.Velocity.Angular > Min Then
            Bodies(n).ApplyTorque(v)
        End If
    End Sub
    ''' <summary>
    ''' Replaces both angle and position; unlike the vector overload, it does not call ApplyPosition
    ''' afterwards.
    ''' </summary>
    Public Sub ApplyPosition(ByVal b As Integer, ByVal p As Physics2DDotNet.ALVector2D)
        Bodies(b).State.Position = p
    End Sub
    ''' <summary>Moves the body to p and keeps its angle.</summary>
    Public Sub ApplyPosition(ByVal b As Integer, ByVal p As AdvanceMath.Vector2D)
        ' Changing Linear alone keeps the current angle, and ApplyPosition makes the new position
        ' take effect at once.
        Bodies(b).State.Position.Linear = p
        Bodies(b).ApplyPosition()
    End Sub
    Public Sub ApplyPosition(ByVal b As Integer, ByVal x As Single, ByVal y As Single)
        ApplyPosition(b, New AdvanceMath.Vector2D(x, y))
    End Sub
    ''' <summary>
    ''' Zeroes the force and torque that AddForce accumulates.
    ''' </summary>
    Public Sub ClearForces(ByVal b As Integer)
        Bodies(b).State.ForceAccumulator = New Physics2DDotNet.ALVector2D(0, 0, 0)
    End Sub
    ''' <summary>
    ''' While True the body is neither pushed by collisions nor moved by gravity or water; joints
    ''' still move it.
    ''' </summary>
    Public Sub IgnoresPhysics(ByVal b As Integer, ByVal value As Boolean)
        Bodies(b).IgnoresCollisionResponse = value
        Bodies(b).IgnoresPhysicsLogics = value
    End Sub

    ''' <summary>
    ''' Creates a separate ray body at body b's current position, pointing along +X, adds it to
    ''' Bodies and returns the new handle. Nothing links the ray to body b afterwards.
    ''' </summary>
    Public Function CreateRay(ByVal b As Integer) As Integer
        Dim Pos As AdvanceMath.Vector2D
        Dim RayB As Physics2DDotNet.Body
        Dim RayA As AdvanceMath.Geometry2D.Ray
        Dim RayS As Physics2DDotNet.Shapes.RaySegment
        Dim RaySS As Physics2DDotNet.Shapes.RaySegmentsShape

        Pos = Bodies(b).State.Position.Linear
        RayA = New AdvanceMath.Geometry2D.Ray(Pos, New AdvanceMath.Vector2D(1, 0))
        RayS = New Physics2DDotNet.Shapes.RaySegment(RayA, 0)
        RaySS = New Physics2DDotNet.Shapes.RaySegmentsShape(New Physics2DDotNet.Shapes.RaySegment() {RayS})
        RayB = New Physics2DDotNet.Body(New Physics2DDotNet.PhysicsState, RaySS, 0, New Physics2DDotNet.Coefficients(1, 1, 1), New Physics2DDotNet.Lifespan)
        RayB.State.Position.Linear = Pos
        RayB.IgnoresGravity = True
        RayB.ApplyPosition()

        nBodies += 1
        ReDim Preserve Bodies(nBodies)
        Bodies(nBodies) = RayB
        PEngine.AddBody(Bodies(nBodies))

        Return nBodies
    End Function
#End Region

#Region " Forces "
    Public Sub AddForce(ByVal b As Integer, ByVal x As Single, ByVal y As Single, ByVal a As Single)
        ' Adds to the accumulated force (x, y) and torque a instead of replacing them.
        With Bodies(b).State
            .ForceAccumulator.Linear.X += x
            .ForceAccumulator.Linear.Y += y
            .ForceAccumulator.Angular += a
        End With
    End Sub
    ''' <param name="v">Sum force to previously existing force</param>
    Public Sub AddForce(ByVal b As Integer, ByVal v As Physics2DDotNet.ALVector2D)
        With Bodies(b).State
            .ForceAccumulator += v
        End With
    End Sub

    ''' <summary>
    ''' Changes velocity directly by v along the chosen axis. The limit is checked before the
    ''' change, so it can be passed once: X velocity 95, MaxV 100 and v 10 with Right give 105.
    ''' </summary>
    Public Sub Move(ByVal b As Integer, ByVal d As Direction, ByVal v As Integer, ByVal MaxV As Single)
        If d = Direction.Left Then
            If Bodies(b).State.Velocity.Linear.X > -MaxV Then Bodies(b).State.Velocity.Linear.X -= v
        ElseIf d = Direction.Right Then
            If Bodies(b).State.Velocity.Linear.X < MaxV Then Bodies(b).State.Velocity.Linear.X += v
        ElseIf d = Direction.Up Then
            If Bodies(b).State.Velocity.Linear.Y > -MaxV Then Bodies(b).State.Velocity.Linear.Y -= v
        ElseIf d = Direction.Down Then
            If Bodies(b).State.Velocity.Linear.Y < MaxV Then Bodies(b).State.Velocity.Linear.Y += v
        End If
    End Sub
#End Region

#Region " Explosions "
    ''' <param name="Mass">Associated mass of explosion (Something arbitary to get a reasonable effect)</param>
    ''' <param name="LifeTime">lifetime set to kill an object if exists only for a continuous effect, otherwise leave at infinity</param>
    Public Sub eXplosion(ByVal p As AdvanceMath.Vector2D, ByVal Velocity As AdvanceMath.Vector2D, ByVal PressurePulseSpeed As Single, ByVal DragCoefficient As Single, ByVal Mass As Single, ByVal LifeTime As Single)
        ' Adds a transient explosion logic that lasts for the given LifeTime.
        Dim X As New Physics2DDotNet.PhysicsLogics.ExplosionLogic(p, Velocity, PressurePulseSpeed, DragCoefficient, Mass, New Physics2DDotNet.Lifespan(LifeTime))
        PEngine.AddLogic(X)
    End Sub
#End Region

#Region " Get "
    ''' <param name="n">Body Number</param>
    ''' <param name="Pos">Position</param>
    ''' <param name="a">Angle is in counter clockwise rotation</param>
    Public Sub GetState(ByVal n As Integer, ByRef Pos As AdvanceMath.Vector2D, ByRef a As Single)
        ' Angle is in radians, as in the Angle property.
        Pos = Bodies(n).State.Position.Linear
        a = Bodies(n).State.Position.Angular
    End Sub
    ''' <param name="n">Body Number</param>
    Function GetState(ByVal n As Integer) As Physics2DDotNet.ALVector2D
        ' Returns the packed angle and position in one value.
        Return Bodies(n).State.Position
    End Function

    Public Function GetMass(ByVal n As Integer) As Single
        Return Bodies(n).Mass.Mass
    End Function

    ''' <param name="Point">World Point</param>
    ''' <returns>Velocity at a world point</returns>
    Public Function GetVelocityAtWorldPoint(ByVal index As Integer, ByRef Point As AdvanceMath.Vector2D) As AdvanceMath.Vector2D
        ' The handle range is checked here, and a bad handle throws IndexOutOfRangeException.
        If index < 0 Or index > nBodies Then Throw New System.IndexOutOfRangeException
        Dim Vel As AdvanceMath.Vector2D
        Bodies(index).GetVelocityAtWorldPoint(Point, Vel)
        Return Vel
    End Function

    ''' <summary>
    ''' As the default property, it is read as physics(i). Out-of-range handles count as expired, so
    ''' callers can treat unknown handles like removed bodies.
    ''' </summary>
    Default Public ReadOnly Property IsExpired(ByVal n As Integer) As Boolean
        Get
            If n > -1 And n <= nBodies Then
                Return Bodies(n).Lifetime.IsExpired
            Else : Return True
            End If
        End Get
    End Property

    Public Property Angle(ByVal n As Integer) As Single 'Angle in radians (Get and Set)
        Get
            Return Bodies(n).State.Position.Angular
        End Get
        Set(ByVal value As Single)
            Bodies(n).State.Position.Angular = value
            Bodies(n).ApplyPosition() 'Apply angle changes immediately
        End Set
    End Property
    Public Property Coefficients(ByVal b As Integer) As Physics2DDotNet.Coefficients
        Get
            Return Bodies(b).Coefficients
        End Get
        Set(ByVal value As Physics2DDotNet.Coefficients)
            Bodies(b).Coefficients = value
        End Set
    End Property
    Public Property Mass(ByVal b As Integer) As Single
        Get
            Return Bodies(b).Mass.Mass
        End Get
        Set(ByVal value As Single)
            ' Writes only the mass on the body's MassInfo; the inertia is left as it was.
            Bodies(b).Mass.Mass = value
        End Set
    End Property
    Public Property Velocity(ByVal b As Integer) As Physics2DDotNet.ALVector2D
        Get
            Return Bodies(b).State.Velocity
        End Get
        Set(ByVal value As Physics2DDotNet.ALVector2D)
            Bodies(b).State.Velocity = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing for an out-of-range handle instead of throwing.
    ''' </summary>
    Public Function GetBody(ByVal i As Integer) As Physics2DDotNet.Body
        If i > -1 And i <= nBodies Then
            Return Bodies(i)
        Else : Return Nothing
        End If
    End Function
    ''' <summary>
    ''' ToBody maps world points into the body's frame and ToWorld maps them back; Pick and
    ''' PointIntersect use ToBody the same way.
    ''' </summary>
    Public Sub GetMatrix_ToBody(ByVal i As Integer, ByRef mat As AdvanceMath.Matrix2x3)
        If i > -1 And i <= nBodies Then
            mat = Bodies(i).Matrices.ToBody
        Else : Throw New System.IndexOutOfRangeException
        End If
    End Sub
    Public Sub GetMatrix_ToWorld(ByVal i As Integer, ByRef mat As AdvanceMath.Matrix2x3)
        If i > -1 And i <= nBodies Then
            mat = Bodies(i).Matrices.ToWorld
        Else : Throw New System.IndexOutOfRangeException
        End If
    End Sub
    ''' <summary>
    ''' Out of range returns Nothing, which for the Vector2D structure is the default value rather
    ''' than an error.
    ''' </summary>
    Public Function GetPos(ByVal b As Integer) As AdvanceMath.Vector2D
        If b > -1 And b <= nBodies Then
            Return Bodies(b).State.Position.Linear
        Else : Return Nothing
        End If
    End Function

#Region " Coeffecients "
    Public Function GetCoefficients(ByVal b As Integer) As Physics2DDotNet.Coefficients
        If b > -1 And b <= nBodies Then
            Return Bodies(b).Coefficients
        Else : Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Out of range leaves Res, SF and DF as the caller passed them.
    ''' </summary>
    Public Sub GetCoefficients(ByVal b As Integer, ByRef Res As Single, ByRef SF As Single, ByRef DF As Single)
        If b > -1 And b <= nBodies Then
            Res = Bodies(b).Coefficients.Restitution
            SF = Bodies(b).Coefficients.StaticFriction
            DF = Bodies(b).Coefficients.DynamicFriction
        Else : Exit Sub
        End If
    End Sub
#End Region

    Public Function GetVertexes(ByVal b As Integer) As AdvanceMath.Vector2D()
        Return Bodies(b).Shape.Vertexes
    End Function
    ''' <summary>
    ''' Counts the engine's bodies, which include AddParticle bodies that have no handle, so the
    ''' result can differ from nBodies + 1.
    ''' </summary>
    Public Function GetNumberBodies() As Integer
        Return PEngine.Bodies.Count
    End Function
    Public Function GetGridSpacing(ByVal n As Integer) As Single
        Return Bodies(n).Shape.GridSpacing
    End Function
    Public Function GetShape(ByVal n As Integer) As Physics2DDotNet.Shapes.IShape
        Return Bodies(n).Shape
    End Function
    ''' <summary>
    ''' Computes the shape's bounding rectangle in world space from the body's current ToWorld
    ''' matrix.
    ''' </summary>
    Public Function GetBoundingRect(ByVal n As Integer) As AdvanceMath.Geometry2D.BoundingRectangle
        Dim m As AdvanceMath.Matrix2x3
        m = Bodies(n).Matrices.ToWorld
        Dim r As AdvanceMath.Geometry2D.BoundingRectangle

        Bodies(n).Shape.CalcBoundingRectangle(m, r)
        Return r
    End Function
#End Region

#Region " Set "
    Public Sub Body_Coefficients(ByVal b As Integer, ByVal restitution As Single, ByVal staticfriction As Single, ByVal dynamicfriction As Single)
        'Restitution - Between 0 and 1, 1 = Perfectly elastic
        Dim C As New Physics2DDotNet.Coefficients(restitution, staticfriction, dynamicfriction)
        Bodies(b).Coefficients = C
    End Sub
    Public Sub Body_Coefficients(ByVal b As Integer, ByVal c As Physics2DDotNet.Coefficients)
        Bodies(b).Coefficients = c
    End Sub
    Public Function Body_Lifespan(ByVal b As Integer) As Physics2DDotNet.Lifespan
        Return Bodies(b).Lifetime
    End Function
    ''' <param name="v">V. Linear Drag (Noise, 0 = No Drag Effects, 1 = Instant Stop)</param>
    Public Sub Body_LinearDrag(ByVal b As Integer, ByVal v As Single)
        ' Sets damping on the body's linear motion only; angular damping is set through
        ' AngularDampening.
        Bodies(b).LinearDamping = v
    End Sub
    Public Property AngularDampening(ByVal n As Integer) As Single
        Get
            Return Bodies(n).AngularDamping
        End Get
        Set(ByVal value As Single)
            Bodies(n).AngularDamping = value
        End Set
    End Property

    ''' <summary>
    ''' Infinite mass and inertia fix the body in place; only a velocity set on it moves it.
    ''' </summary>
    Public Sub Body_LockPosition(ByVal b As Integer)
        ' Out-of-range handles are ignored, and IgnoresGravity keeps the gravity field from
        ' pulling the body.
        If b > -1 And b <= nBodies Then
            Bodies(b).Mass = New Physics2DDotNet.MassInfo(Single.PositiveInfinity, Single.PositiveInfinity)
            Bodies(b).IgnoresGravity = True
        End If
    End Sub
    ''' <summary>
    ''' The inertia is the shape's inertia times the mass, so m = 2 doubles the shape's value.
    ''' IgnoresGravity stays set.
    ''' </summary>
    Public Sub Body_UnlockPosition(ByVal b As Integer, ByVal m As Single)
        If b > -1 And b <= nBodies Then
            Bodies(b).Mass = New Physics2DDotNet.MassInfo(m, Bodies(b).Shape.Inertia * m)
            Bodies(b).IgnoresGravity = True
        End If
    End Sub
    ''' <summary>
    ''' Works like the overload above with a mass of 100.
    ''' </summary>
    Public Sub Body_UnlockPosition(ByVal b As Integer)
        If b > -1 And b <= nBodies Then
            Bodies(b).Mass = New Physics2DDotNet.MassInfo(100, Bodies(b).Shape.Inertia * 100)    'Just a big mass
            Bodies(b).IgnoresGravity = True
        End If
    End Sub
    ''' <summary>
    ''' Scales the outline in body space by x and y and multiplies the mass by their mean, so x = 2,
    ''' y = 1 gives 1.5 times the mass.
    ''' </summary>
    Public Sub Body_Scale_SizeAndMass(ByVal b As Integer, ByVal x As Single, ByVal y As Single, ByVal GridSize As Single)
        Bodies(b).Shape = New Physics2DDotNet.Shapes.PolygonShape(Physics2DDotNet.Shapes.VertexHelper.ApplyMatrix(AdvanceMath.Matrix2x3.FromScale(New AdvanceMath.Vector2D(x, y)), Bodies(b).Shape.Vertexes), GridSize)
        Bodies(b).Mass.Mass *= ((x + y) * 0.5)
    End Sub
    ''' <param name="V">Input Open or Closed loop of Vertexes, and then closed shape will automatically be generated</param>
    Public Sub Body_Vertexes_Modify(ByVal b As Integer, ByRef V() As AdvanceMath.Vector2D)
        ' Keeps the current grid spacing, or uses 2 when the shape reports none.
        Dim sp As Single = Bodies(b).Shape.GridSpacing
        If sp <= 0 Then sp = 2
        Bodies(b).Shape = New Physics2DDotNet.Shapes.PolygonShape(V, sp)
    End Sub
    ''' <param name="gridspacing">Grid Spacing</param>
    Public Sub Body_SetGridspacing(ByVal b As Integer, ByRef gridspacing As Single)
        ' The body's shape must be a PolygonShape; it is rebuilt from its own vertexes with the
        ' new spacing.
        Dim m As Physics2DDotNet.Shapes.PolygonShape = Bodies(b).Shape
        Bodies(b).Shape = New Physics2DDotNet.Shapes.PolygonShape(m.Vertexes, gridspacing)
    End Sub
    ''' <summary>
    ''' Both directions check the range: out-of-range reads give Nothing and out-of-range writes are
    ''' ignored.
    ''' </summary>
    Public Property Tag(ByVal N As Integer) As Object
        Get
            If N > -1 And N <= nBodies Then
                Return Bodies(N).Tag
            Else : Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            If N > -1 And N <= nBodies Then
                Bodies(N).Tag = value
            End If
        End Set
    End Property
#End Region

#Region " Pick "
    ''' <summary>Radial Pick, does not take into account triangulated grid</summary>
    Public Function Pick(ByVal Mousex As Single, ByVal Mousey As Single) As Integer
        ' Tests bodies in handle order and returns the first whose shape contains the point once
        ' it is moved into the body's frame. It returns -1 when none does, including when there
        ' are no bodies. Expired, broad-phase-only and IgnoresPhysicsLogics bodies are skipped, so
        ' bodies switched off with IgnoresPhysics cannot be picked.
        Dim CurrBody As Physics2DDotNet.Body
        For j As Integer = 0 To nBodies
            CurrBody = Bodies(j)
            Dim LV As AdvanceMath.Vector2D = CurrBody.Matrices.ToBody * New AdvanceMath.Vector2D(Mousex, Mousey)
            Dim i As Physics2DDotNet.IntersectionInfo
            If CurrBody.Lifetime.IsExpired = False And _
                        CurrBody.Shape.CanGetIntersection = True And _
                        CurrBody.IsBroadPhaseOnly = False And _
                        CurrBody.IgnoresPhysicsLogics = False And _
                        CurrBody.Shape.TryGetIntersection(LV, i) = True Then
                Return j
            End If
        Next j
        Return -1
    End Function

    ''' <summary>
    ''' Unlike Pick, this checks neither expiry nor IgnoresPhysicsLogics, only whether the shape
    ''' contains P.
    ''' </summary>
    Public Function PointIntersect(ByVal Body As Integer, ByVal P As AdvanceMath.Vector2D) As Boolean
        Dim B As Physics2DDotNet.Body = Bodies(Body)
        Dim LV As AdvanceMath.Vector2D = B.Matrices.ToBody * P
        Dim i As Physics2DDotNet.IntersectionInfo
        If B.Shape.CanGetIntersection = True And _
            B.IsBroadPhaseOnly = False And _
            B.Shape.TryGetIntersection(LV, i) = True Then
            Return True
        Else : Return False
        End If
    End Function
    ''' <summary>
    ''' Returns False at once when the body's own Groups contain ignoreifgrp, and otherwise runs the
    ''' same test as the two-argument overload. The body must have an AdvGroupIgnorer.
    ''' </summary>
    Public Function PointIntersect(ByVal Body As Integer, ByVal P As AdvanceMath.Vector2D, ByVal ignoreifgrp As Integer) As Boolean
        Dim Ig As Physics2DDotNet.Ignorers.AdvGroupIgnorer = Bodies(Body).CollisionIgnorer
        If Ig.Groups.Contains(ignoreifgrp) = False Then 'Not explicitly ignored
            Dim B As Physics2DDotNet.Body = Bodies(Body)
            Dim LV As AdvanceMath.Vector2D = B.Matrices.ToBody * P
            Dim i As Physics2DDotNet.IntersectionInfo
            If B.Shape.CanGetIntersection = True And _
                B.IsBroadPhaseOnly = False And _
                B.Shape.TryGetIntersection(LV, i) = True Then
                Return True
            End If
        End If
        Return False
    End Function
#End Region

#Region " Intersection Collision Logic - Temp Body "
    ''' <param name="p1">World Point</param>
    ''' <param name="p2">World Point</param>
    ''' <param name="Logic">CollisionLogic, point at any collision</param>
    Public Function AddRay(ByVal p1 As AdvanceMath.Vector2D, ByVal p2 As AdvanceMath.Vector2D, ByVal Dist As Single, ByRef Logic As Physics2DDotNet.PhysicsLogics.RaySegmentsCollisionLogic) As Integer
        'Two world points
        Dim iv1 As New Physics2DDotNet.Shapes.RaySegment(p1, p2, Dist)
        ' The single segment becomes a ray shape on a body with a default state, mass 1 and no
        ' gravity.
        Dim Ray2DSS As New Physics2DDotNet.Shapes.RaySegmentsShape(New Physics2DDotNet.Shapes.RaySegment() {iv1})
        nBodies += 1
        ReDim Preserve Bodies(nBodies)
        Bodies(nBodies) = New Physics2DDotNet.Body(New Physics2DDotNet.PhysicsState, Ray2DSS, 1, New Physics2DDotNet.Coefficients(1, 1), New Physics2DDotNet.Lifespan)
        Bodies(nBodies).IgnoresGravity = True
        ' Group 0 is placed in the ray body's ignored groups.
        Dim Ig As New Physics2DDotNet.Ignorers.AdvGroupIgnorer
        Ig.IgnoredGroups.Add(0)
        Bodies(nBodies).CollisionIgnorer = Ig
        PEngine.AddBody(Bodies(nBodies))
        ' The logic is bound to the new ray body and registered, and the caller receives it
        ' through Logic.
        Dim Logic2D As New Physics2DDotNet.PhysicsLogics.RaySegmentsCollisionLogic(Bodies(nBodies))
        PEngine.AddLogic(Logic2D)
        Logic = Logic2D
        Return nBodies
    End Function
    ''' <summary>
    ''' Builds the line through both points as a unit normal and D = normal · point1. With (0, 0)
    ''' and (3, 4), dx = -3, dy = -4 and the length is 5, giving normal (0.8, -0.6) and D = 0;
    ''' point2 gives 0.8 * 3 - 0.6 * 4 = 0 too. The points must differ, or the length is zero.
    ''' </summary>
    Public Function LineFromPoints(ByVal point1 As AdvanceMath.Vector2D, ByVal point2 As AdvanceMath.Vector2D) As AdvanceMath.Geometry2D.Line
        Dim dx As Single = point1.X - point2.X
        Dim dy As Single = point1.Y - point2.Y
        Dim scale As Single = 1 / AdvanceMath.MathHelper.Sqrt((dx * dx) + (dy * dy))
        Dim result As AdvanceMath.Geometry2D.Line
        result.Normal.X = -dy * scale
        result.Normal.Y = dx * scale
        result.D = (point1.X * result.Normal.X) + (point1.Y * result.Normal.Y)
        Return result
    End Function
#End Region

#Region " Pop "
    ''' <summary>
    ''' Called by phsTimer. Errors are written to the console and not rethrown, and the frame rate
    ''' is updated only after a step succeeds.
    ''' </summary>
    Public Sub Physics_Timestep(ByVal dt As Single, ByVal trueDt As Single)
        Try
            PEngine.Update(dt, trueDt)
            iFrameRate = cFR.CalculateFrameRate()
        Catch ex As Exception
            Console.WriteLine("*******************")
            Console.WriteLine("Error in Physics_Timestep: {0}", ex.Message)
            Console.WriteLine("Exception: {0}", ex)
            Console.WriteLine("*******************")
        End Try
    End Sub
#End Region

#Region " Component & Subcomponent "
    ''' <param name="p1">Left Top Corner</param>
    ''' <param name="p2">Right Bottom Corner</param>
    ''' <param name="wavedampening">Default 0.95</param>
    ''' <param name="wavefrequency">Default 0.02 (Number of waves in a given time period)</param>
    ''' <param name="wavenodecount">Default Automatic (Smooths waves without losing information)</param>
    ''' <param name="Density">Default 0.02</param>
    Public Function AddWater(ByVal p1 As AdvanceMath.Vector2D, ByVal p2 As AdvanceMath.Vector2D, ByVal Density As Single, ByVal linearDrag As Single, ByVal rotationaldrag As Single, ByVal wavedampening As Single, ByVal wavefrequency As Single, ByVal wavegenmin As Single, ByVal wavegenmax As Single, ByVal wavegenstep As Single, Optional ByVal wavenodecount As Integer = Nothing) As Physics2DDotNet.PhysicsLogics.WaveFluidLogic
        ' The corners give the water rectangle, so p2 must lie right of and below p1 for a
        ' positive size.
        Dim wc As New Physics2DDotNet.WaveController
        wc.Position = p1
        wc.Width = p2.X - p1.X
        wc.Height = p2.Y - p1.Y
        ' An omitted wavenodecount arrives as 0, which picks one node per 20 units of width, so
        ' 400 wide gives 20 nodes.
        If wavenodecount = Nothing Then
            wc.NodeCount = (p2.X - p1.X) * 0.05
        Else : wc.NodeCount = wavenodecount
        End If
        wc.DampingCoefficient = wavedampening
        wc.Frequency = wavefrequency
        wc.WaveGeneratorMax = wavegenmax
        wc.WaveGeneratorMin = wavegenmin
        wc.WaveGeneratorStep = wavegenstep
        wc.Initialize()
        ' The fluid logic gets the same gravity vector, (0, 1000), as CreateGravity.
        Dim Logic2D As New Physics2DDotNet.PhysicsLogics.WaveFluidLogic(wc, linearDrag, rotationaldrag, Density, New AdvanceMath.Vector2D(0, 1000), New Physics2DDotNet.Lifespan)
        PEngine.AddLogic(Logic2D)
        Return Logic2D
    End Function
    ''' <summary>
    ''' Same as the full overload, but every wave generator value is 0.
    ''' </summary>
    Public Function AddWater(ByVal p1 As AdvanceMath.Vector2D, ByVal p2 As AdvanceMath.Vector2D, ByVal Density As Single, ByVal linearDrag As Single, ByVal rotationaldrag As Single, ByVal wavedampening As Single, ByVal wavefrequency As Single, Optional ByVal wavenodecount As Integer = Nothing) As Physics2DDotNet.PhysicsLogics.WaveFluidLogic
        Dim wc As New Physics2DDotNet.WaveController
        wc.Position = p1
        wc.Width = p2.X - p1.X
        wc.Height = p2.Y - p1.Y
        If wavenodecount = Nothing Then
            wc.NodeCount = (p2.X - p1.X) * 0.05
        Else : wc.NodeCount = wavenodecount
        End If
        wc.DampingCoefficient = wavedampening
        wc.Frequency = wavefrequency
        wc.WaveGeneratorMax = 0
        wc.WaveGeneratorMin = 0
        wc.WaveGeneratorStep = 0
        wc.Initialize()
        Dim Logic2D As New Physics2DDotNet.PhysicsLogics.WaveFluidLogic(wc, linearDrag, rotationaldrag, Density, New AdvanceMath.Vector2D(0, 1000), New Physics2DDotNet.Lifespan)
        PEngine.AddLogic(Logic2D)
        Return Logic2D
    End Function
    ''' <summary>
    ''' Uses damping 0.95, frequency 0.02, density 0.02, both drags 2 and generators from -5 to 5 in
    ''' steps of 5.
    ''' </summary>
    Public Function AddWater(ByVal p1 As AdvanceMath.Vector2D, ByVal p2 As AdvanceMath.Vector2D) As Physics2DDotNet.PhysicsLogics.WaveFluidLogic
        Dim wc As New Physics2DDotNet.WaveController
        wc.Position = p1
        wc.Width = p2.X - p1.X
        wc.Height = p2.Y - p1.Y
        wc.NodeCount = (p2.X - p1.X) * 0.05
        wc.DampingCoefficient = 0.95
        wc.Frequency = 0.02
        wc.WaveGeneratorMax = 5
        wc.WaveGeneratorMin = -5
        wc.WaveGeneratorStep = 5
        wc.Initialize()
        Dim Logic2D As New Physics2DDotNet.PhysicsLogics.WaveFluidLogic(wc, 2, 2, 0.02, New AdvanceMath.Vector2D(0, 1000), New Physics2DDotNet.Lifespan)
        PEngine.AddLogic(Logic2D)
        Return Logic2D
    End Function
#End Region

#Region " Line "
    ''' <summary>Does not work well in one direction</summary>
    ''' <param name="p1">World Point</param>
    ''' <param name="p2">World Point</param>
    Public Function Line(ByVal p1 As AdvanceMath.Vector2D, ByVal p2 As AdvanceMath.Vector2D) As AdvanceMath.Geometry2D.Line
        ' Same computation as LineFromPoints, written into the implicit return variable Line.
        Dim dx As Single = p1.X - p2.X
        Dim dy As Single = p1.Y - p2.Y
        Dim scale As Single = 1 / AdvanceMath.MathHelper.Sqrt((dx * dx) + (dy * dy))
        Line.Normal.X = -dy * scale
        Line.Normal.Y = dx * scale
        Line.D = (p1.X * Line.Normal.X) + (p1.Y * Line.Normal.Y)
    End Function
#End Region

End Class
