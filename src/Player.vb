' Builds and runs one playable character on the Physics2DDotNet engine: a box body hinged to a
' rolling ball, a separate hand bar used for grabbing, three short downward ground rays and a
' grapple ray. LoadPlayer reads textures from a text file and then creates the bodies and the
' resting pose. Each frame the owner sets Keystate and calls Update, which reads the box state,
' probes the ground rays, tilts the body toward the slope, handles water and input, and recomputes
' the box-local hand, eye and head offsets. Render then rotates those offsets by the box angle and
' draws them. Collision handlers only expire bodies, collect crystals or raise sound flags that
' the next Update serves. Death expires every body and switches Update and Render to a growing,
' fading death sprite until OnDeath is raised.
Imports Physics2DDotNet
Imports Physics2DDotNet.PhysicsLogics
Imports System.IO
Imports System.Math
Imports Microsoft.DirectX.Direct3D
Imports Physics2DDotNet.Joints
Imports AdvanceMath
Partial Public Class Player
    ''' <summary>
    ''' Shared services handed in by the constructor; every update, sound and render step goes
    ''' through these references.
    ''' </summary>
    Dim Grafix As DX_Grafix
    Dim TMan As TextureManager
    Dim PEngine As Physics
    Dim Camera As Camera
    Dim Level As Level_Editor
    ''' <summary>
    ''' Set only through SetOtherPlayer; UpdatePlayer and Grab read it only when GlobalMod.b2Player
    ''' is true.
    ''' </summary>
    Dim OtherPlayer As Player
    Private SM As SoundFMOD

    ''' <summary>
    ''' SoundsPaused is true while the physics engine is stopped; the WasPlaying flags record which
    ''' of the four sounds Sounds_PauseAll interrupted, so Sounds_ResumeAll restarts just those.
    ''' </summary>
    Dim SoundsPaused As Boolean
    ''' <summary>
    ''' Handles returned by SM.AddSound in LoadPlayer; every later SM call uses them.
    ''' </summary>
    Dim SplashSound As Integer
    Dim UnderwaterSound As Integer
    Dim JumpSound As Integer
    Dim CrystalSound As Integer
    Dim SplashSoundWasPlaying As Boolean
    Dim UnderwaterSoundWasPlaying As Boolean
    Dim JumpSoundWasPlaying As Boolean
    Dim CrystalSoundWasPlaying As Boolean

    ''' <summary>
    ''' Read from the first line of the player file; 0 or 1 picks the collision group in
    ''' CreateBodies, and any other value gives the box, ball and rays no group ignorer.
    ''' </summary>
    Dim PlayerNumber As Integer

    Dim BoxWidth, BoxHeight As Integer                                                                          'Boxwidth and boxheight for the player-box
    Dim BallR As Single                                                                                         'Ball Radius
    Dim BallYOffset As Single                                                                                   'BallYOffset is if the boxheight<>playerheight and the user wants the box to be lower then ball

    Dim PlayerWidth, PlayerHeight As Integer                                                                    'Playerwidth and playerheight is for the users dimension of the player
    Dim PlayerYOffset As Single                                                                                 'PlayerYOffset represents the difference between playerheight and boxheight, it is used to let the box be placed upwards so that the bottom of the box(PB1(BboxBody) coincides with the bottom of the user-defined Playerheight)
    ''' <summary>
    ''' PlayerPos is the box centre copied from the engine at the start of UpdatePlayer and by
    ''' SetPos; all hand, eye and head offsets are relative to it. BallPos is the ball centre, where
    ''' the ground rays are placed and water is probed.
    ''' </summary>
    Dim PlayerPos As Vector2D
    Dim BallPos As Vector2D
    ''' <summary>
    ''' PlayerAngle is in radians as the engine reports it; PlayerSpeed is the box's linear speed
    ''' clamped to 0..300, the range the walking arm swing is scaled against.
    ''' </summary>
    Dim PlayerAngle As Single, PlayerSpeed As Single
    ''' <summary>
    ''' PlayerintAngle is the target tilt in degrees chosen by CheckRayCollisions; IntAngleSpeed
    ''' sets what share of the remaining gap UpdatePlayerAngle closes per second.
    ''' </summary>
    Dim PlayerintAngle As Integer, IntAngleSpeed As Integer
    ''' <summary>
    ''' GroundAngle is the averaged slope from the last ray check, kept in -180..180; Jump fires
    ''' only while it lies within plus or minus MinGroundAngle.
    ''' </summary>
    Dim GroundAngle As Integer, MinGroundAngle As Integer

    Dim Grappling As Boolean
    Dim GrappleRay As Integer
    Dim GrappleMaxDist As Integer
    Dim GrappleLogic As RaySegmentsCollisionLogic

    ''' <summary>
    ''' While Ballooning is set, Update applies BalloonV, scaled by the frame step, to the
    ''' Balloonref body whenever its vertical velocity exceeds BalloonMinVY, and Render draws the
    ''' balloon with radius BalloonR.
    ''' </summary>
    Dim Ballooning As Boolean
    Dim Balloonref As Integer
    Dim BalloonV As Physics2DDotNet.ALVector2D
    Dim BalloonMinVY As Single
    Dim BalloonDist As Integer
    Dim BalloonR As Integer
    Dim BalloonTex As Integer

    ''' <summary>
    ''' Engine handles of chain links drawn as connected line segments from index 0 to
    ''' BalloonChain_nBodies inclusive, so the array needs nBodies + 1 entries.
    ''' </summary>
    Dim BalloonChain() As Integer
    Dim BalloonChain_nBodies As Integer

    ''' <summary>
    ''' BrakeJoint ties the ball's rotation to the box while it is live; Roll expires it so the ball
    ''' can spin, and Player_Stand or StopMove add a new one. AngleJoint holds the box's absolute
    ''' angle, and UpdatePlayerAngle steers its Angle.
    ''' </summary>
    Dim Boxref, Ballref As Integer
    Dim BrakeJoint As Joints.AngleJoint
    Dim AngleJoint As Joints.FixedAngleJoint

    ''' <summary>
    ''' Engine handles and collision logic of the ground rays, indexed 0 To nRays in every loop.
    ''' </summary>
    Dim Ray() As Integer
    Dim RayLogic() As RaySegmentsCollisionLogic
    Dim nRays As Integer

    ''' <summary>
    ''' WalkAnim holds nWalkAnim + 1 frames; Render advances CurrentFrame at most every 0.06 s, and
    ''' LastTime is the time of the last advance.
    ''' </summary>
    Dim BodyTex As Integer, WalkAnim() As Integer, nWalkAnim As Integer, CurrentFrame As Integer, LastTime As Single
    ''' <summary>
    ''' DeathScale rises from 0 to 1 in Update after death; RenderDeath turns it into the sprite's
    ''' size and transparency.
    ''' </summary>
    Dim DeathTex As Integer, DeathWidth As Integer, DeathHeight As Integer
    Dim DeathTime As Single, DeathScaleMin As Single, DeathScaleMax As Single, DeathScale As Single, DeathScaleSpeed As Single

    'Head,Eyes and Hands
    Dim EyeTex As Integer, HeadTex As Integer
    ''' <summary>
    ''' Pupils are shifted EyeRadius from their anchors toward EyeAngle, an integer 0..359 because
    ''' it indexes the global sine and cosine tables.
    ''' </summary>
    Dim EyeRadius As Single, EyeAngle As Integer
    Dim EyeAnchor1 As Vector2D, EyeAnchor2 As Vector2D              'These are just for the handless players...
    Dim EyePos1 As Vector2D, EyePos2 As Vector2D

    Dim HandRef As Integer                                          'Hand is the box used to connect the player's hand with the object being held
    Dim HandAnchor1 As Vector2D, HandAnchor2 As Vector2D            'The anchors represent the position of the two shoulders of the player (for handless players)
    Dim HandPos1 As Vector2D, HandPos2 As Vector2D                  'These positions contain the location of the hands of the player
    Dim HandAngle1 As Integer, HandAngle2 As Integer                'The Angles represent the current rotation angle of the hand.
    Dim HandLength As Integer                                       'Total Length of the hand (actually expressed as a sum of the forearm and upper-arm
    ''' <summary>
    ''' Arm length multipliers: at PlayerSpeed 300 the walking arms are 42 * (1 - 0.4) = 25.2 and 42
    ''' * (1 + 0.05) = 44.1 long; standing and the jump pose use 42 * 0.85 = 35.7. HandRestAngle is
    ''' the hanging angle in degrees.
    ''' </summary>
    Dim HandMShort As Single, HandMLong As Single, HandMStand As Single
    Dim HandRestAngle As Single

    Dim JumpStartTime As Single, JumpAnimationTime As Single        'This comes to intervene when the variables for animating the jump
    Dim JumpHeadR As Single, JumpVelocityAngle As Integer           'Runs into the player and at the start the player automatically raises his hands and his eyes will follow his hands, expect if he grabs something.

    ''' <summary>
    ''' GrabbedBodyRef is the tag of what Grab attached to; StandingPick holds the tags of bodies a
    ''' ground ray touches within 1.1 units, rebuilt every CheckRayCollisions, so a player cannot
    ''' jump off the body being held.
    ''' </summary>
    Public GrabbedBodyRef As Level_Editor.Pick_Structure
    Public StandingPick As List(Of Level_Editor.Pick_Structure)

    ''' <summary>
    ''' HeadAnchor is the box-local resting centre of the head; HeadPos is that anchor pushed HeadR,
    ''' or JumpHeadR during the jump pose, toward HeadAngle.
    ''' </summary>
    Dim HeadAnchor As Vector2D, HeadPos As Vector2D, HeadAngle As Integer, HeadR As Single, HeadWidth As Integer, HeadHeight As Integer
    ''' <summary>
    ''' MouseP is the last target passed to CheckHands and MouseLTime the time it last changed;
    ''' while CTime - MouseLTime is within MouseDelayTime, the eyes and head follow the mouse.
    ''' </summary>
    Dim MouseP As Vector2D, MouseLastP As Vector2D, MouseLTime As Single, MouseDelayTime As Single
    ''' <summary>
    ''' HandJoint1 hinges the box to the hand bar and HandJoint2 hinges the bar to the grabbed body;
    ''' Holding is true while both are live, and Grabbing stays true from Grab until HandsUp even
    ''' when nothing was caught.
    ''' </summary>
    Dim HandJoint1 As HingeJoint, HandJoint2 As HingeJoint
    Dim HandAngleJoint As Joints.AngleJoint
    Dim Holding As Boolean, Grabbing As Boolean

    Dim PlayerState As Player_Enum
    Public Keystate As Key_Struct                                   'The keystate are the key-flags variables declared as public, so that the controller can interact with the player to initialise the movement namely to defined along which direction the player needs to go when one of the arrow keys has been pressed
    ''' <summary>
    ''' 0 is left and 1 is right; 2 (up) and 3 (down) are used only while swimming.
    ''' </summary>
    Dim Direction As Integer
    ''' <summary>
    ''' Set by Jump and whenever no ray is within 1.1 units of ground; cleared on landing or
    ''' entering water. PLayerJumpDelay is the number of seconds after tLanded before another jump
    ''' is allowed.
    ''' </summary>
    Dim PlayerJumping As Boolean
    Public PLayerJumpDelay As Single
    Dim PlayerSwimming As Boolean

    ''' <summary>
    ''' bPlayCrystalSound and bStopSounds are requests from the collision handlers and Player_Die,
    ''' served and cleared at the start of the next Update.
    ''' </summary>
    Dim nCrystals As Integer
    Dim bPlayCrystalSound As Boolean
    Dim bStopSounds As Boolean
    ''' <summary>
    ''' CTime is read once per Update and LTime holds the previous call's time; their difference is
    ''' the frame step used by all time-scaled motion. tLanded is the time of the last landing.
    ''' </summary>
    Dim LTime As Single, CTime As Single, tLanded As Single
    Public Event OnDeath(ByVal PlayerNumber As Integer)
    Public FollowCam As Boolean
    Public temps As Single

    ''' <summary>
    ''' Die is checked by almost every method and makes it return early; Reset and SetPos put the
    ''' state back to Standing.
    ''' </summary>
    Enum Player_Enum
        Standing
        Walking
        Hit
        Jump
        Die
    End Enum

#Region "Initialisation and Resetting"
    ''' <summary>
    ''' Only stores services and tuning constants; textures, bodies and sounds come from LoadPlayer,
    ''' which Update and Render depend on.
    ''' </summary>
    Public Sub New(ByRef graf As DX_Grafix, ByRef tex As TextureManager, ByRef phys As Physics, ByRef cam As Camera, ByRef lvl As Level_Editor, ByRef Sound As SoundFMOD)
        Grafix = graf
        TMan = tex
        PEngine = phys
        Camera = cam
        Level = lvl
        SM = Sound
        ' Three ground rays (left, centre, right); CreateBodies adds them.
        nRays = 2
        ' ReDim takes the upper bound, so nRays = 2 gives indices 0..2, matching the 0 To nRays
        ' loops and the fixed CollDex(2).
        ReDim Ray(nRays)
        ReDim RayLogic(nRays)
        StandingPick = New List(Of Level_Editor.Pick_Structure)
        ' Degrees of slope the player can still jump from and stand upright on.
        MinGroundAngle = 45
        ' How fast the body tilts toward the ground angle, per second.
        IntAngleSpeed = 10
        ' GrappleMaxDist must be set before CreateBodies, which uses it for the grapple ray's
        ' length.
        PLayerJumpDelay = 0.1
        GrappleMaxDist = 300
    End Sub
    Public Sub SetOtherPlayer(ByRef OP As Player)
        ' In single-player mode OtherPlayer stays Nothing, and every path that reads it is gated
        ' by b2Player.
        If Not GlobalMod.b2Player Then Throw New Exception("Cannot set other player when not in 2 player mode")
        OtherPlayer = OP
    End Sub
    ''' <summary>
    ''' File layout, one value per line: player number, then body, head, eye and death texture
    ''' paths, then the highest walk frame index, then a format string whose {0} is replaced by each
    ''' frame index. For example, 3 and "walk{0}.png" load walk0.png to walk3.png. Any failure
    ''' closes the reader and is rethrown wrapped.
    ''' </summary>
    Public Function LoadPlayer(ByVal path As String) As Boolean
        Dim strline As String
        Dim sr As StreamReader
        Try
            Console.WriteLine("Loading Player : ""{0}""", path)
            If Not File.Exists(path) Then Throw New Exception(String.Format("File does not existt : {0}", path))
            sr = New StreamReader(path)

            strline = sr.ReadLine()
            ' Implicit string-to-integer conversion; a non-numeric line throws and ends up in the
            ' Catch.
            PlayerNumber = strline

            'Load Pictures
            strline = sr.ReadLine()
            BodyTex = TMan.AddTexture(Grafix.Device, strline)

            strline = sr.ReadLine()
            HeadTex = TMan.AddTexture(Grafix.Device, strline)

            strline = sr.ReadLine()
            EyeTex = TMan.AddTexture(Grafix.Device, strline)

            strline = sr.ReadLine()
            DeathTex = TMan.AddTexture(Grafix.Device, strline)

            ' nWalkAnim is the top index, not the count, so the loop loads nWalkAnim + 1 frames; a
            ' frame for which AddTexture returns -1 aborts the load.
            strline = sr.ReadLine() : nWalkAnim = strline
            strline = sr.ReadLine()
            ReDim WalkAnim(nWalkAnim)
            For i As Integer = 0 To nWalkAnim
                WalkAnim(i) = TMan.AddTexture(Grafix.Device, String.Format(strline, CStr(i)))
                If WalkAnim(i) = -1 Then Throw New Exception()
            Next

            ' The reader is closed here because all remaining settings are fixed in code.
            sr.Close()
            'Normal Settings
            PlayerWidth = 32 : PlayerHeight = 40
            BoxWidth = 32 : BoxHeight = 22
            BallR = 15
            JumpAnimationTime = 0.5
            ' Order matters: bodies first, then the anchors that the UpdateHead, UpdateHands and
            ' UpdateEyes calls below need.
            CreateBodies()
            SetupHead()
            SetupHands()
            SetupEyes()

            PlayerState = Player_Enum.Standing
            PlayerAngle = 0
            Grabbing = False : Holding = False
            ' Setting JumpStartTime to the full animation time marks the jump pose as finished, so
            ' the player does not start in it.
            JumpStartTime = JumpAnimationTime
            MouseLTime = -MouseDelayTime - MouseDelayTime
            UpdateHead()
            UpdateHands()
            UpdateEyes()

            MouseDelayTime = 0.1

            ' Death sprite size is cached for RenderDeath.
            TMan.GetDimensions(DeathTex, DeathWidth, DeathHeight)
            BalloonTex = TMan.AddTexture(Grafix.Device, "objects\balls\pink.png")

            JumpSound = SM.AddSound("sounds\woosh_8.mp3", False, False)
            UnderwaterSound = SM.AddSound("sounds\WATER UNDERWATER HUMAN VOICE GASP FOR AIR BUBBLE 01.mp3", False, False)
            SplashSound = SM.AddSound("sounds\water-splash-1 pacdv.mp3", False, False)
            CrystalSound = SM.AddSound("sounds\bottle_pop_3 pacdv.wav", False, False)
            ' Each sound plays at 0.4 of full volume.
            SM.SetVolume(CrystalSound, 0.4)
            SM.SetVolume(SplashSound, 0.4)
            SM.SetVolume(UnderwaterSound, 0.4)
            SM.SetVolume(JumpSound, 0.4)

            SM(UnderwaterSound) = True
            Return True
        Catch e As Exception
            ' The wrapped message embeds the inner exception's text, so the cause stays visible to
            ' the caller.
            If sr IsNot Nothing Then sr.Close()
            Throw New Exception(String.Format("Error Loading PLayer : Ex : {0}", e))
        End Try
    End Function
    Private Sub CreateBodies()
        'Creates a new box and ball with the necessary rays
        Dim RBallState As Vector2D, PBoxState As Vector2D

        ' The engine is paused while bodies and joints are added, and restarted only if it was
        ' running before.
        Dim wasrunning As Boolean = PEngine.Running

        PEngine.Pause()

        ' The box starts far off-screen until SetPos moves it into the level.
        PBoxState.X = -1000 : PBoxState.Y = -1000
        Boxref = PEngine.AddBox(PBoxState, BoxWidth, BoxHeight, 20)

        ' Moves the point to the ball centre: 11 + (40 - 22) - 15 = 14 below the box centre with
        ' the default sizes, so the ball's bottom sits 29 below, where the 40-high sprite ends.
        PBoxState.Y += CSng(((BoxHeight * 0.5) + (PlayerHeight - BoxHeight)) - BallR)
        RBallState = PBoxState
        PlayerYOffset = CSng((PlayerHeight * 0.5) - (BoxHeight * 0.5))
        Ballref = PEngine.AddBall(RBallState, BallR, 10, 16)

        'Add Rays for handling and walking
        HandRef = PEngine.AddBox(New Vector2D(-2000, -2000), 42, 10, 10)
        ' Box and ball carry the Player tag with zero references, the same value Grab builds for
        ' the other player and UpdatePlayer looks for in StandingPick.
        PEngine.Tag(Boxref) = New Level_Editor.Pick_Structure(Level_Editor.Object_Category.Player, 0, 0)
        PEngine.Tag(Ballref) = New Level_Editor.Pick_Structure(Level_Editor.Object_Category.Player, 0, 0)

        PEngine.IgnoresPhysics(HandRef, True)

        ' Each ground ray is created with the downward vector (0, 20) and length 20; only the
        ' first vector differs, by -10, 0 and 10 in x. UpdatePlayer moves all three to the ball
        ' each frame.
        Ray(0) = PEngine.AddRay(New Vector2D(-10, 0), New Vector2D(0, 20), 20, RayLogic(0))
        Ray(1) = PEngine.AddRay(Vector2D.Zero, New Vector2D(0, 20), 20, RayLogic(1))
        Ray(2) = PEngine.AddRay(New Vector2D(10, 0), New Vector2D(0, 20), 20, RayLogic(2))

        GrappleRay = PEngine.AddRay(New Vector2D(0, 0), New Vector2D(GrappleMaxDist, 0), GrappleMaxDist, GrappleLogic)
        PEngine.SetAdvCollisionIgnorer(GrappleRay, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.Player1))

        ' The ball's coefficients of 50 and 50 are what CheckRayCollisions restores on gentle
        ' ground and zeroes on slopes steeper than MinGroundAngle.
        PEngine.Body_Coefficients(Ballref, 0, 50, 50)
        PEngine.Body_Coefficients(Boxref, 0, 0.4, 0.4)

        ' Box, ball and ground rays get the group ignorer that matches PlayerNumber.
        If PlayerNumber = 0 Then
            PEngine.SetAdvCollisionIgnorer(Boxref, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.Player1))
            PEngine.SetAdvCollisionIgnorer(Ballref, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.Player1))
            For i As Integer = 0 To nRays
                PEngine.SetAdvCollisionIgnorer(Ray(i), CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.Player1))
            Next
        ElseIf PlayerNumber = 1 Then
            PEngine.SetAdvCollisionIgnorer(Boxref, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.Player2))
            PEngine.SetAdvCollisionIgnorer(Ballref, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.Player2))
            For i As Integer = 0 To nRays
                PEngine.SetAdvCollisionIgnorer(Ray(i), CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.Player2))
            Next
        End If

        ' PBoxState now holds the ball centre, so the hinge pins the ball at its own centre and
        ' leaves it free to roll under the box.
        PEngine.AddJoint(PEngine.AddHingeJoint(Boxref, Ballref, PBoxState))

        ' Keeps the box at a set angle; the softness starts at 0.99, and CheckRayCollisions later
        ' switches it between 0.5, 0.9 and 0.9999.
        AngleJoint = PEngine.AddFixedAngleJoint(Boxref)
        AngleJoint.Softness = 0.99
        PEngine.AddJoint(AngleJoint)

        BrakeJoint = PEngine.AddAngleJoint(Boxref, Ballref)
        PEngine.AddJoint(BrakeJoint)

        ' Collisions of the ball and box are routed to the handlers, which run inside the engine's
        ' update.
        AddHandler PEngine.GetBody(Ballref).Collided, AddressOf OnBallCollide
        AddHandler PEngine.GetBody(Boxref).Collided, AddressOf OnBoxCollide
        If wasrunning Then PEngine.Unpause()
    End Sub
    ''' <summary>
    ''' The head sits on top of the box and leans HeadR toward where the player looks, further
    ''' while jumping.
    ''' </summary>
    Sub SetupHead()
        ' HeadAnchor.Y places the head's centre so its bottom edge meets the top of the box; a
        ' 16-high head gives -11 - 8 = -19.
        TMan.GetDimensions(HeadTex, HeadWidth, HeadHeight)
        HeadAnchor.X = 0
        HeadAnchor.Y = CSng(-(BoxHeight * 0.5) - (HeadHeight * 0.5))
        HeadR = 3
        JumpHeadR = 6
    End Sub
    Sub SetupHands()
        ' Shoulders sit on the box's top corners, (-16, -11) and (16, -11) for a 32 by 22 box.
        HandAnchor1.X = CSng(-(BoxWidth * 0.5)) : HandAnchor1.Y = CSng(-(BoxHeight * 0.5))
        HandAnchor2.X = CSng(BoxWidth * 0.5) : HandAnchor2.Y = CSng(-(BoxHeight * 0.5))
        HandLength = 42
        HandMShort = -0.4
        HandMLong = 0.05
        HandMStand = 0.85
        HandRestAngle = 60
        ' Starting angles of 240 and 60 degrees; UpdateHands replaces them with the standing
        ' angles on its first call.
        HandAngle1 = CInt(180 + HandRestAngle)
        HandAngle2 = CInt(HandRestAngle)
    End Sub
    Sub SetupEyes()
        ' Eye offsets are relative to the head's centre, since RenderEyes adds them to the rotated
        ' head position.
        EyeAnchor1.X = -6
        EyeAnchor1.Y = -4
        EyeAnchor2.X = 6
        EyeAnchor2.Y = -4
        EyeRadius = 5
        EyeAngle = 0
    End Sub
    ''' <summary>
    ''' Rebuilds the bodies and resting pose without touching nCrystals, which ResetCrystals clears
    ''' separately.
    ''' </summary>
    Public Sub Reset()
        CreateBodies()
        PlayerState = Player_Enum.Standing
        PlayerAngle = 0
        Grabbing = False : Holding = False
        JumpStartTime = JumpAnimationTime
        MouseLTime = -MouseDelayTime - MouseDelayTime
        UpdateHead()
        UpdateHands()
        UpdateEyes()

        ' Pausing all four sounds and clearing the WasPlaying flags keeps a later Sounds_ResumeAll
        ' from restarting sounds from the previous run.
        SM.Pause(JumpSound)
        SM.Pause(UnderwaterSound)
        SM.Pause(CrystalSound)
        SM.Pause(SplashSound)

        JumpSoundWasPlaying = False
        UnderwaterSoundWasPlaying = False
        CrystalSoundWasPlaying = False
        SplashSoundWasPlaying = False

        ' Restamping LTime keeps the first frame step after a reset short instead of covering the
        ' time spent before it.
        LTime = HiResTimer.GetTime()
    End Sub
    Public Sub ResetCrystals()
        nCrystals = 0
    End Sub
    ''' <summary>
    ''' Puts the box at p and the ball at the same offset CreateBodies uses, 14 lower with the
    ''' default sizes; refreshing LTime keeps the next frame step small.
    ''' </summary>
    Public Sub SetPos(ByRef p As Vector2D)
        Console.WriteLine("Player - SetPos : {0}", p)
        PEngine.ApplyPosition(Boxref, p.X, p.Y)
        PEngine.ApplyPosition(Ballref, p.X, p.Y + CSng(((BoxHeight * 0.5) + (PlayerHeight - BoxHeight)) - BallR))

        PlayerPos = p
        PlayerState = Player_Enum.Standing
        UpdateHands()
        UpdateHead()
        UpdateEyes()
        LTime = HiResTimer.GetTime()
    End Sub

#End Region

#Region "Utilities"
    ''' <summary>
    ''' int = 0 returns pSource, 1 returns pDest, and 0.5 returns the midpoint; values outside 0..1
    ''' extrapolate.
    ''' </summary>
    Public Function Interpolate(ByRef pSource As Vector2D, ByRef pDest As Vector2D, ByVal int As Single) As Vector2D
        Return pSource + (int * (pDest - pSource))
    End Function

#End Region

#Region "Output Properties"
    ''' <summary>
    ''' Read live from the engine, whereas PlayerPos is the copy taken at the last UpdatePlayer or
    ''' SetPos.
    ''' </summary>
    Public ReadOnly Property Pos() As Vector2D
        Get
            Return PEngine.GetPos(Boxref)
        End Get
    End Property

    Public ReadOnly Property IsJumping() As Boolean
        Get
            Return PlayerJumping
        End Get
    End Property

    Public ReadOnly Property IsSwimming() As Boolean
        Get
            Return PlayerSwimming
        End Get
    End Property

    Public ReadOnly Property IsBallooning() As Boolean
        Get
            Return Ballooning
        End Get
    End Property

    Public ReadOnly Property IsGrappling() As Boolean
        Get
            Return Grappling
        End Get
    End Property

    Public ReadOnly Property IsDead() As Boolean
        Get
            If PlayerState = Player_Enum.Die Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsHolding() As Boolean
        Get
            Return Holding
        End Get
    End Property

    Public ReadOnly Property IsGrabbing() As Boolean
        Get
            Return Grabbing
        End Get
    End Property

    Public ReadOnly Property Box_PhysicsRef() As Integer
        Get
            Return Boxref
        End Get
    End Property

    Public ReadOnly Property Crystals_Count() As Integer
        Get
            Return nCrystals
        End Get
    End Property

    ''' <summary>
    ''' Adds a new brake joint on every call, whereas Player_Stand adds one only after the current
    ''' one has expired.
    ''' </summary>
    Public Sub StopMove()
        If PlayerState = Player_Enum.Die Then Exit Sub
        BrakeJoint = PEngine.AddAngleJoint(Boxref, Ballref)
        PEngine.AddJoint(BrakeJoint)
    End Sub

    ''' <summary>
    ''' Can be called only on ground within plus or minus 45 degrees. It lifts the ball 5 units and
    ''' pushes the box up with -1,400,000 in y; JumpStartTime restarts only on a fresh jump, so the
    ''' 0.5 s jump pose is not extended by repeated calls. UpdatePlayer does the airborne and
    ''' landing-delay checks.
    ''' </summary>
    Public Sub Jump()
        If PlayerState = Player_Enum.Die Then Exit Sub
        If GroundAngle <= MinGroundAngle And GroundAngle >= -MinGroundAngle Then
            SM.Play(JumpSound)
            If Not PlayerJumping Then JumpStartTime = 0
            PEngine.ApplyPosition(Ballref, PEngine.GetPos(Ballref).X, PEngine.GetPos(Ballref).Y - 5)
            PEngine.AddForce(Boxref, 0, -1400000, 0)
            PlayerJumping = True
        End If
    End Sub
#End Region

#Region "Update Logic Routines"
    ''' <summary>
    ''' Sound requests raised by collision handlers are served first. While the engine is stopped,
    ''' sounds are paused once, and they are resumed when it runs again.
    ''' </summary>
    Public Sub Update()
        CTime = HiResTimer.GetTime
        If bPlayCrystalSound Then bPlayCrystalSound = False : SM.Play(CrystalSound)
        If bStopSounds Then bStopSounds = False : SM.Pause(UnderwaterSound)
        If PEngine.Running Then
            If SoundsPaused Then Sounds_ResumeAll()
            If Not PlayerState = Player_Enum.Die Then
                UpdatePlayer()
                UpdateHands()
                UpdateEyes()
                UpdateHead()
                UpdateGrappleRay()
                If Ballooning = True Then UpdateBalloon()
                If SoundsPaused Then Sounds_ResumeAll()
            Else
                ' The growth per second is 0.2 * (5 - 0.2) = 0.96, so DeathScale reaches 1 after
                ' about 1.04 s; after the clamp, each later call pushes it past 1 again and raises
                ' OnDeath again.
                DeathScale += ((CTime - LTime) * DeathScaleSpeed * (DeathScaleMax - DeathScaleMin))
                If DeathScale > 1 Then DeathScale = 1 : RaiseEvent OnDeath(PlayerNumber)
            End If
        Else
            If Not SoundsPaused Then Sounds_PauseAll()
        End If
        ' LTime advances even while paused, so resuming does not produce one huge frame step.
        LTime = CTime
    End Sub
    Private Sub Sounds_PauseAll()
        SoundsPaused = True
        ' Each flag records whether that sound was interrupted here, so Sounds_ResumeAll restarts
        ' only those.
        If SM.IsPlaying(JumpSound) Then JumpSoundWasPlaying = True : SM.Pause(JumpSound) Else JumpSoundWasPlaying = False
        If SM.IsPlaying(SplashSound) Then SplashSoundWasPlaying = True : SM.Pause(SplashSound) Else SplashSoundWasPlaying = False
        If SM.IsPlaying(UnderwaterSound) Then UnderwaterSoundWasPlaying = True : SM.Pause(UnderwaterSound) Else UnderwaterSoundWasPlaying = False
        If SM.IsPlaying(CrystalSound) Then CrystalSoundWasPlaying = True : SM.Pause(CrystalSound) Else CrystalSoundWasPlaying = False
    End Sub
    Private Sub Sounds_ResumeAll()
        SoundsPaused = False
        'Restarts Sounds That were playing previously
        If JumpSoundWasPlaying Then SM.Play(JumpSound)
        If CrystalSoundWasPlaying Then SM.Play(CrystalSound)
        If SplashSoundWasPlaying Then SM.Play(SplashSound)
        If UnderwaterSoundWasPlaying Then SM.Play(UnderwaterSound)
    End Sub
    ''' <summary>
    ''' Places the grapple ray at the box centre, aims it at the mouse, and scans its hits for the
    ''' nearest one, with -1 meaning none seen yet.
    ''' </summary>
    Public Sub UpdateGrappleRay()
        Dim iAngle As Integer
        iAngle = GetAngleDegrees(PlayerPos, MouseP)
        PEngine.ApplyPosition(GrappleRay, PlayerPos)
        PEngine.Angle(GrappleRay) = DegreesToRadians(iAngle)

        Dim mindist As Single = -1, mincoll As Single = -1                    'Mindist stores the minimum distance of collision and mincoll stores the index of the corresponding collision

        For i As Integer = 0 To GrappleLogic.Collisions.Count - 1
            If mindist = -1 Then
                mindist = GrappleLogic.Collisions(i).Distance
                mincoll = i
            ElseIf GrappleLogic.Collisions(i).Distance < mindist Then
                mindist = GrappleLogic.Collisions(i).Distance : mincoll = i
            End If
        Next
    End Sub
    ''' <summary>
    ''' The brake joint is added only if Roll expired it, so standing still repeatedly keeps the one
    ''' joint.
    ''' </summary>
    Private Sub Player_Stand()
        If Not PlayerState = Player_Enum.Die Then
            PlayerState = Player_Enum.Standing
            If BrakeJoint.Lifetime.IsExpired Then
                BrakeJoint = PEngine.AddAngleJoint(Boxref, Ballref)
                PEngine.AddJoint(BrakeJoint)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Pushes the ball only while the player is inside the camera's view on that side; the third
    ''' argument scales with the frame step, so t = 0.016 gives 38.4 horizontally or 44.8
    ''' vertically, with caps of 120 and 200.
    ''' </summary>
    Private Sub Player_Walk(ByVal t As Single)
        If PlayerState = Player_Enum.Die Then Exit Sub
        'Makes the player move to the left or right or up or down by appropriate Force
        ' t represents the time step
        If Direction = 0 Then
            If Not PlayerPos.X < Camera.Pos.X Then PEngine.Move(Ballref, Physics.Direction.Left, 2400 * t, 120)
        ElseIf Direction = 1 Then
            If Not PlayerPos.X > Camera.Pos.X + GlobalMod.ScreenWidth Then PEngine.Move(Ballref, Physics.Direction.Right, 2400 * t, 120)
        ElseIf Direction = 2 Then
            If Not PlayerPos.Y < (Camera.Pos.Y) Then PEngine.Move(Ballref, Physics.Direction.Up, 2800 * t, 200)
        ElseIf Direction = 3 Then
            If Not PlayerPos.Y > (Camera.Pos.Y + GlobalMod.ScreenHeight) Then PEngine.Move(Ballref, Physics.Direction.Down, 2800 * t, 200)
        End If
    End Sub
    ''' <summary>
    ''' Entering Walking expires the brake joint so the ball can spin. Torque is 1e8 times the frame
    ''' step, about 1.6e6 at t = 0.016; any Direction other than 0 rolls right.
    ''' </summary>
    Public Sub Roll(ByVal t As Single)
        If Not PlayerState = Player_Enum.Die Then
            If Not PlayerState = Player_Enum.Walking Then
                PlayerState = Player_Enum.Walking
                BrakeJoint.Lifetime.IsExpired = True
            End If
            If Direction = 0 Then
                If Not PlayerPos.X < Camera.Pos.X Then PEngine.AddTorque(Ballref, -1.0E+08 * t, 18, -18) 'Arbitrary values of 18,-18 so that we can test joint connectors liek chains
            Else
                If Not PlayerPos.X > Camera.Pos.X + GlobalMod.ScreenWidth Then PEngine.AddTorque(Ballref, 1.0E+08 * t, 18, -18) 'Arbitrary values of 18,-18 so that we can test joint connectors liek chains
            End If
        End If
    End Sub
    ''' <summary>
    ''' Expires the box, ball, hand bar, grapple ray and ground rays. From then on Update only grows
    ''' the death effect, and pausing the sound is left to Update through bStopSounds.
    ''' </summary>
    Public Sub Player_Die()
        ' Returns at once if already dead, so a second death from another collision in the same
        ' step does nothing.
        If PlayerState = Player_Enum.Die Then Exit Sub
        Console.WriteLine("Player Died")
        PEngine.ExpireBody(Boxref)
        PEngine.ExpireBody(Ballref)
        PEngine.ExpireBody(HandRef)
        PEngine.ExpireBody(GrappleRay)
        For i As Integer = 0 To nRays
            PEngine.ExpireBody(Ray(i))
        Next
        PlayerState = Player_Enum.Die
        DeathScaleSpeed = 0.2
        DeathScaleMin = 0.2
        DeathScaleMax = 5
        DeathScale = 0
        ' Lifts the death sprite's centre by PlayerYOffset, 9 with the default sizes.
        PlayerPos.Y -= PlayerYOffset
        bStopSounds = True
    End Sub

    ''' <summary>
    ''' Spawns up to ten droplets at 181..355 degrees with the box's speed capped at 400; since the
    ''' speed does not change within the loop, below 200 none are spawned. imgRef rounds to 1 or 2,
    ''' selecting "water1" or "water2".
    ''' </summary>
    Private Sub ParticleSplash()
        Randomize()

        Dim pAngle As Integer
        Dim pVelocity As Single
        Dim rVelocity As ALVector2D
        Dim imgRef As Integer

        For i As Integer = 0 To 9
            pAngle = 174 * Rnd() + 181
            pVelocity = GetDistance(Vector2D.Zero, PEngine.Velocity(Boxref).Linear)
            If pVelocity < 200 Then Exit For
            If pVelocity > 400 Then pVelocity = 400
            imgRef = 1 * Rnd() + 1
            rVelocity.Linear = GetPointAtAngleFromPoint_Degrees(Vector2D.Zero, pAngle, pVelocity)
            PEngine.AddParticle(PlayerPos, rVelocity, 0.2, "water" & imgRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.IgnoresPlayer), 1, True)
        Next
    End Sub
    ''' <summary>
    ''' Four sparks at 210..330 degrees and speed 400, spawned at the crystal's position.
    ''' </summary>
    Private Sub ParticleSparks(ByVal sparkPos As Vector2D)
        Randomize()

        Dim pAngle As Integer
        Dim pVelocity As Single
        Dim rVelocity As ALVector2D

        For i As Integer = 0 To 3
            pAngle = CInt(120 * Rnd() + 210)
            pVelocity = 400
            rVelocity.Linear = GetPointAtAngleFromPoint_Degrees(Vector2D.Zero, pAngle, pVelocity)
            PEngine.AddParticle(sparkPos, rVelocity, 0.2, "spark", _
            CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.GhostRope), 1, False)
        Next
    End Sub

    ''' <summary>
    ''' Shares its death and crystal rules with OnBallCollide, so touching either body counts.
    ''' </summary>
    Public Sub OnBoxCollide(ByVal sender As Object, ByVal e As Physics2DDotNet.CollisionEventArgs)      'Another way of adding the event occur if I want to specify it later
        If PlayerState = Player_Enum.Die Then Exit Sub
        Dim pick As Level_Editor.Pick_Structure
        If TypeOf e.Other.Tag Is Level_Editor.Pick_Structure Then
            pick = CType(e.Other.Tag, Level_Editor.Pick_Structure)
            If Level.Mat(pick) = Material.enumMaterial.Death Then Player_Die()
            If pick.Type = Level_Editor.Object_Category.Crystal Then
                Crystal_Collide(pick.CategoryRef)
            End If
        End If
        'Note the reverse of a velocity is the opposite of its initial value
        Dim pBox As Single
        ' Momentum of the whole player (box plus ball mass times box velocity) is subtracted from
        ' the other body's momentum; vRev is the size of the difference.
        pBox = PEngine.Mass(Boxref) + PEngine.Mass(Ballref)
        Dim vel As ALVector2D = PEngine.Velocity(Boxref)
        Dim VelBox As Vector2D = (pBox * vel.Linear)
        Dim VelOther As Vector2D = (e.Other.Mass.Mass * e.Other.State.Velocity.Linear)

        Dim VelReversed As Vector2D = VelOther - VelBox

        Dim vRev As Single = GetDistance(Vector2D.Zero, VelReversed)
        If vRev > 200000 Then
        End If
    End Sub

    Public Sub OnBallCollide(ByVal sender As Object, ByVal e As Physics2DDotNet.CollisionEventArgs)
        If PlayerState = Player_Enum.Die Then Exit Sub
        Dim pick As Level_Editor.Pick_Structure
        If TypeOf e.Other.Tag Is Level_Editor.Pick_Structure Then
            pick = CType(e.Other.Tag, Level_Editor.Pick_Structure)
            If Level.Mat(pick) = Material.enumMaterial.Death Then Player_Die()
            If pick.Type = Level_Editor.Object_Category.Crystal Then
                Crystal_Collide(pick.CategoryRef)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Level(index) gives the crystal kind: ordinary crystals give sparks and super crystals do
    ''' not. The Crystal_Expired check counts each crystal once even when the box and ball both
    ''' touch it.
    ''' </summary>
    Private Sub Crystal_Collide(ByVal index As Integer)
        If Level(index) = Level_Editor.Crystal_Enum.Ordinary Then
            If Not Level.Crystal_Expired(index) Then
                ParticleSparks(Level.Crystal_Pos(index))
                Level.Expire_Crystal(index)
                nCrystals += 1
                bPlayCrystalSound = True
            End If
        ElseIf Level(index) = Level_Editor.Crystal_Enum.Super Then
            If Not Level.Crystal_Expired(index) Then
                Level.Expire_Crystal(index)
                nCrystals += 1
                bPlayCrystalSound = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Angles of 270 or more are shifted down by 360 so both lie near zero; 350 becomes -10. With
    ''' target 20, current -10, speed 10 and a step of 0.016, 30 * 10 * 0.016 = 4.8 rounds to 5
    ''' degrees added, and gaps under about 3 degrees round to no change at that step.
    ''' </summary>
    Public Sub UpdatePlayerAngle()
        Dim ANow, APlay, ADiff As Integer
        ANow = GlobalMod.RadiansToDegrees(AngleJoint.Angle)
        APlay = PlayerintAngle
        If ANow >= 270 Then ANow -= 360
        If APlay >= 270 Then APlay -= 360

        ADiff = APlay - ANow
        AngleJoint.Angle += GlobalMod.DegreesToRadians(GlobalMod.NormaliseAngleDegreesNegative(CInt(ADiff * IntAngleSpeed * (CTime - LTime))))
    End Sub

    ''' <summary>
    ''' Each ray's nearest hit gives three things: the bodies stood on, whether the player is
    ''' airborne, and the average ground angle. A ray with no hit at all reads as distance -1. Any
    ''' other exception silently ends the rest of the check, leaving PlayerJumping, GroundAngle and
    ''' PlayerintAngle as the previous frame left them.
    ''' </summary>
    Public Sub CheckRayCollisions()
        ' Sized for exactly three rays, indices 0..2; -1 marks a ray with no hit.
        Dim CollDex(2) As Integer
        StandingPick.Clear()
        Try
            'Find the nearest collision of each ray
            For i As Integer = 0 To nRays
                CollDex(i) = -1
                For j As Integer = 0 To RayLogic(i).Collisions.Count - 1
                    If CollDex(i) = -1 Then
                        CollDex(i) = j
                    ElseIf RayLogic(i).Collisions(j).Distance < RayLogic(i).Collisions(CollDex(i)).Distance Then
                        CollDex(i) = j
                    End If
                Next
            Next

            Dim AngleT As Integer = 0
            ''Reduce Distances to single distance
            Dim mindist As Single = -1                                                  'Mindist denotes the minimum distance to the ground out of all the rays in a single frame
            Dim PrevDist As Single                                                      'PrevDist stores the distance of the current ray to be compared to mindist
            For i As Integer = 0 To nRays
                PrevDist = If(CollDex(i) = -1, -1, RayLogic(i).Collisions(CollDex(i)).Distance)
                ' A hit within 1.1 units counts as touching, and a tagged body there is recorded
                ' as stood on.
                If PrevDist >= 0 And PrevDist < 1.1 Then
                    If TypeOf RayLogic(i).Collisions(CollDex(i)).Body.Tag Is Level_Editor.Pick_Structure Then

                        StandingPick.Add(CType(RayLogic(i).Collisions(CollDex(i)).Body.Tag, Level_Editor.Pick_Structure))
                    End If
                End If
                ' Gives the nearest non-negative distance across rays, or -1 if none hit;
                ' distances -1, 3 and 0.5 give 0.5.
                If mindist = -1 Then
                    mindist = PrevDist
                ElseIf PrevDist <> -1 And PrevDist < mindist Then
                    mindist = PrevDist
                End If
            Next

            ' Landing clears PlayerJumping, stamps tLanded for the jump delay and softens the
            ' angle joint to 0.9.
            If mindist >= 0 And mindist < 1.1 Then
                If PlayerJumping Then
                    PlayerJumping = False : tLanded = CTime
                    AngleJoint.Softness = 0.9
                End If
            Else
                If Not PlayerJumping Then PlayerJumping = True
            End If

            Dim ANow As Integer = 0                                 'ANow reps the next angle of the player to be travelling on

            For i As Integer = 0 To nRays
                If CollDex(i) > -1 AndAlso RayLogic(i).Collisions(CollDex(i)).Distance >= 0 Then
                    ''This part of the code takes the normal at the point of collision and as it is perpendicular to the
                    'surface of the plane colliding it will give the direction of the surface
                    Dim ref As New Vector2D(0, 0) 'The reference point for the ray is the first endpoint and thus has
                    'an angle of 0 and is sufficient to calculate the appropriate angle
                    ANow = GlobalMod.GetAngleDegrees(ref, RayLogic(i).Collisions(CollDex(i)).Normal)
                    ' A surface normal at 270 degrees becomes 360 and normalises to 0, so flat
                    ' ground reads as 0 and slopes as signed degrees.
                    ANow += 90 'since this method is taken fromt he plane's perspective
                    ANow = NormaliseAngleDegrees(ANow)
                    If ANow > 180 Then ANow -= 360
                    AngleT += ANow
                End If
            Next

            ' Integer division by three even when fewer rays hit, so a missing ray counts as 0:
            ' one ray at 30 and two misses give 10.
            AngleT = AngleT \ (nRays + 1)

            GroundAngle = AngleT
            ' On slopes steeper than 45 degrees the ball loses its coefficients and the target
            ' tilt gains 90: a slope of 60 gives 150.
            If AngleT < -MinGroundAngle Or AngleT > MinGroundAngle Then
                AngleT += 90
                PEngine.Body_Coefficients(Ballref, 0, 0, 0)
            Else
                PEngine.Body_Coefficients(Ballref, 0, 50, 50)
            End If


            ''Update Joints on Player from current to new angle
            If PlayerJumping Then
                If Ballooning Or Grappling Then
                    PlayerintAngle = 0 : AngleJoint.Softness = 0.9999
                ElseIf Not Holding Then
                    If mindist > 7 Or mindist = -1 Then
                        PlayerintAngle = 0 : AngleJoint.Softness = 0.5
                    Else : PlayerintAngle = AngleT : AngleJoint.Softness = 0.5
                    End If
                Else : PlayerintAngle = 0 : AngleJoint.Softness = 0.9999
                End If
            Else : PlayerintAngle = AngleT : AngleJoint.Softness = 0.5
            End If

        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: state is read first, the rays follow the ball before the ground check, and
    ''' the tilt uses that check's result before input is handled.
    ''' </summary>
    Public Sub UpdatePlayer()
        Dim i As Integer
        If Not PlayerState = Player_Enum.Die Then
            PEngine.GetState(Boxref, PlayerPos, PlayerAngle)
            BallPos = PEngine.GetPos(Ballref)
            PlayerSpeed = GetDistance(Vector2D.Zero, PEngine.Velocity(Boxref).Linear)
            If PlayerSpeed > 300 Then PlayerSpeed = 300
            If PlayerSpeed < 0 Then PlayerSpeed = 0
            temps = PlayerSpeed
            '*****************UPDATING RAYS POSITIONS **********************
            For i = 0 To nRays
                PEngine.ApplyPosition(Ray(i), BallPos)
            Next
            CheckRayCollisions()
            UpdatePlayerAngle()

            '********************* CHECKING FOR WATER COLLISIONS **********************
            'This is to deal with water disturbance
            'Using the ball position as a reference is sensible since it's the
            'ball which physically comes into contact with the water
            Dim wID As Integer = Level.PickWater(New Vector2D(PlayerPos.X, BallPos.Y + BallR))
            ' On entering water only: splash sounds, a disturbance of 5% of the speed (15 at speed
            ' 300) and droplets. Being in water also counts as landing.
            If Not wID = -1 Then
                If Not PlayerSwimming Then
                    'Add Splash sound and Underwatersound
                    SM.Play(SplashSound)
                    SM.Play(UnderwaterSound)
                    Level.DisturbWater(wID, PlayerPos.X, CInt(PlayerSpeed * 0.05))
                    ParticleSplash()
                End If
                PlayerSwimming = True
                If PlayerJumping Then PlayerJumping = False : tLanded = CTime
                If Not SM.IsPlaying(UnderwaterSound) Then SM.Play(UnderwaterSound)
            Else
                PlayerSwimming = False
                If SM.IsPlaying(UnderwaterSound) Then SM.Pause(UnderwaterSound)
            End If

            '*****************Motion********************

            If PlayerSwimming = True Then
                'In water the player can move left(0) and right(1) and also up(2) and down(3), but cannot jump.
                If Keystate.Left Or Keystate.Right Then
                    If Not PlayerState = Player_Enum.Die Then
                        If Keystate.Left Then Direction = 0 Else Direction = 1
                        Player_Walk(CTime - LTime)
                        Roll(CTime - LTime)
                    End If
                ElseIf Not PlayerState = Player_Enum.Standing And Not PlayerState = Player_Enum.Die Then
                    Player_Stand()
                End If

                If Keystate.Up Or Keystate.Down Then
                    If Keystate.Up Then Direction = 2 Else Direction = 3
                    Player_Walk(CTime - LTime)
                End If


            Else
                'When the player changes direction he is first stopped before he moves to the other direction
                If Keystate.Left Or Keystate.Right Then
                    If Not PlayerState = Player_Enum.Die Then
                        If Keystate.Left Then
                            ' On reversing, the first frame only flips Direction and brakes; Exit
                            ' Sub also skips the jump timing and the key-flag reset at the end for
                            ' that frame.
                            If Direction = 1 Then Direction = 0 : Player_Stand() : Exit Sub
                            'The idea is to stop the player first before making him change his direction, which is also in fact
                            'the player's reflex. He'll have a different reflex in water.
                            Direction = 0
                        Else
                            If Direction = 0 Then Direction = 1 : Player_Stand() : Exit Sub
                            Direction = 1
                        End If
                        Roll(CTime - LTime)
                    End If
                    If PlayerJumping Then
                        'When jumping with Left or Right the player can still control his motion in the air
                        Player_Walk(CTime - LTime)
                    End If
                Else
                    If Not PlayerState = Player_Enum.Standing And Not PlayerState = Player_Enum.Die Then
                        Player_Stand()
                    End If
                End If
                If Keystate.Up Then
                    ' A jump needs the player on ground and at least PLayerJumpDelay seconds since
                    ' landing.
                    If Not PlayerState = Player_Enum.Die And Not PlayerJumping And (CTime - tLanded) >= PLayerJumpDelay Then
                        If GlobalMod.b2Player Then
                            ' In two-player mode there is no jump while standing on the other
                            ' player who is holding a player.
                            If Not (StandingPick.Contains(New Level_Editor.Pick_Structure(Level_Editor.Object_Category.Player, 0, 0)) And OtherPlayer.Holding And OtherPlayer.GrabbedBodyRef.Type = Level_Editor.Object_Category.Player) Then
                                ' A player holding something may not jump off the body being held.
                                If (Holding And Not StandingPick.Contains(GrabbedBodyRef)) Or Not Holding Then Jump()
                            End If
                        Else
                            If (Holding And Not StandingPick.Contains(GrabbedBodyRef)) Or Not Holding Then Jump()
                        End If
                    End If
                End If
            End If
            ' During the first 0.5 s of a jump, JumpVelocityAngle tracks the direction of travel
            ' for the raised-arm, eye and head pose.
            If PlayerJumping And JumpStartTime < JumpAnimationTime Then
                JumpVelocityAngle = NormaliseAngleDegrees(GetAngleDegrees(Vector2D.Zero, PEngine.Velocity(Boxref).Linear))
                JumpStartTime += (CTime - LTime)
            End If
        Else 'Else of dying state

        End If

        ' Input flags are one-shot: the controller must set them again before each Update.
        Keystate.Up = False        'Sets all key flags to false to recognise the next pressing of any key
        Keystate.Down = False
        Keystate.Left = False
        Keystate.Right = False

    End Sub

    ''' <summary>
    ''' Produces box-local hand offsets, before rotation; RenderHands rotates them by the box angle.
    ''' </summary>
    Public Sub UpdateHands()

        Dim l1, l2 As Single
        If Grabbing Then
            If Holding Then
                ' If the engine expired either joint, both are dropped so the player never holds
                ' by one hinge.
                If HandJoint1.Lifetime.IsExpired Then
                    Holding = False
                    HandJoint2.Lifetime.IsExpired = True
                ElseIf HandJoint2.Lifetime.IsExpired Then
                    Holding = False
                    HandJoint1.Lifetime.IsExpired = True
                End If
                ' Converts the grab anchor on the held body to world space and then into the box's
                ' frame, so the arm is drawn to the grab point.
                HandPos1 = HandJoint1.Bodies(0).Matrices.ToBody * (HandJoint2.Bodies(1).Matrices.ToWorld * HandJoint2.Anchor2)
                HandPos2 = HandJoint1.Bodies(0).Matrices.ToBody * (HandJoint2.Bodies(1).Matrices.ToWorld * HandJoint2.Anchor2)
            Else
                'Adding the specific length to the x and y components of the anchor and using the normalised angle to returns an index to the table
                'of cos and sine of degree angles 0 to 359
                HandPos1 = HandAnchor1
                ' Angles must be integers 0..359, as they index the sine and cosine tables.
                HandPos1.X += GlobalMod.CosTables(HandAngle1) * HandLength
                HandPos1.Y += GlobalMod.SinTables(HandAngle1) * HandLength
                HandPos2 = HandAnchor2
                HandPos2.X += GlobalMod.CosTables(HandAngle2) * HandLength
                HandPos2.Y += GlobalMod.SinTables(HandAngle2) * HandLength
            End If
        Else
            'If not grabbing, the player raises his hands at the start of a jump
            If JumpStartTime < JumpAnimationTime And PlayerJumping Then
                ' Both arms point along the jump velocity at the standing length, 35.7.
                HandAngle1 = JumpVelocityAngle
                HandAngle2 = JumpVelocityAngle
                l1 = HandLength * HandMStand
                HandPos1 = HandAnchor1
                HandPos1.X += GlobalMod.CosTables(HandAngle1) * l1
                HandPos1.Y += GlobalMod.SinTables(HandAngle1) * l1
                HandPos2 = HandAnchor2
                HandPos2.X += GlobalMod.CosTables(HandAngle2) * l1
                HandPos2.Y += GlobalMod.SinTables(HandAngle2) * l1
            Else
                If PlayerState = Player_Enum.Standing Then
                    'The hands will go almost 3/4 down depending on the value of HandMStand
                    HandAngle1 = 180 - CInt(HandRestAngle)
                    HandAngle2 = CInt(HandRestAngle)
                    l1 = HandLength * HandMStand
                    HandPos1 = HandAnchor1
                    HandPos1.X += GlobalMod.CosTables(HandAngle1) * l1
                    HandPos1.Y += GlobalMod.SinTables(HandAngle1) * l1
                    HandPos2 = HandAnchor2
                    HandPos2.X += GlobalMod.CosTables(HandAngle2) * l1
                    HandPos2.Y += GlobalMod.SinTables(HandAngle2) * l1
                ElseIf PlayerState = Player_Enum.Walking Then
                    ' At speed 150, l1 = 42 - 8.4 = 33.6 and l2 = 42 + 1.05 = 43.05.
                    l1 = HandLength + ((PlayerSpeed / 300) * HandLength * HandMShort)
                    l2 = HandLength + ((PlayerSpeed / 300) * HandLength * HandMLong)
                    HandAngle1 = 180 - CInt(HandRestAngle)
                    HandAngle2 = CInt(HandRestAngle)
                    If Direction = 0 Then
                        'So the direction 0 represents the left Direction
                        HandPos1 = HandAnchor1
                        ' Walking left at speed 300 swings 120 down to 105 and 60 down to 50.
                        HandAngle1 -= CInt(15 * (PlayerSpeed / 300))
                        HandAngle2 -= CInt(10 * (PlayerSpeed / 300))
                        HandAngle1 = GlobalMod.NormaliseAngleDegrees(HandAngle1)
                        HandAngle2 = GlobalMod.NormaliseAngleDegrees(HandAngle2)
                        HandPos1.X += GlobalMod.CosTables(HandAngle1) * l1
                        HandPos1.Y += GlobalMod.SinTables(HandAngle1) * l1
                        HandPos2 = HandAnchor2
                        HandPos2.X += GlobalMod.CosTables(HandAngle2) * l2
                        HandPos2.Y += GlobalMod.SinTables(HandAngle2) * l2
                    ElseIf Direction = 1 Then
                        'If he is going to the right his left arm has to go forward
                        HandPos1 = HandAnchor1
                        ' Walking right at speed 300 swings 60 up to 75 and 120 up to 130.
                        HandAngle2 += CInt(15 * (PlayerSpeed / 300))
                        HandAngle1 += CInt(10 * (PlayerSpeed / 300))
                        HandAngle1 = GlobalMod.NormaliseAngleDegrees(HandAngle1)
                        HandAngle2 = GlobalMod.NormaliseAngleDegrees(HandAngle2)
                        HandPos1.X += GlobalMod.CosTables(HandAngle1) * l2
                        HandPos1.Y += GlobalMod.SinTables(HandAngle1) * l2
                        HandPos2 = HandAnchor2
                        HandPos2.X += GlobalMod.CosTables(HandAngle2) * l1
                        HandPos2.Y += GlobalMod.SinTables(HandAngle2) * l1
                    End If
                End If
            End If
        End If
    End Sub
    '*********Update Ballooning proces **************************
    Public Sub UpdateBalloon()
        Dim vlin1, vlin As ALVector2D
        vlin1 = PEngine.Velocity(Balloonref)
        If vlin1.Linear.Y > BalloonMinVY Then vlin = (BalloonV * (CTime - LTime))
        PEngine.AddForce(Balloonref, vlin)
    End Sub
    ''' <summary>
    ''' Walking picks a gaze: walk direction while holding, the first arm's angle while grabbing,
    ''' velocity during the jump pose, the mouse if it moved recently, otherwise the walk direction.
    ''' Standing centres the pupils unless the jump pose or a recent mouse move applies; other
    ''' states keep the last positions.
    ''' </summary>
    Public Sub UpdateEyes()
        If PlayerState = Player_Enum.Walking Then
            If Holding Then
                If Direction = 0 Then EyeAngle = 180 _
                Else If Direction = 1 Then EyeAngle = 0
            ElseIf Grabbing Then
                EyeAngle = HandAngle1
            ElseIf JumpStartTime < JumpAnimationTime And PlayerJumping Then
                EyeAngle = JumpVelocityAngle
            Else
                If CTime - MouseLTime <= MouseDelayTime Then
                    EyePos1.X = EyeAnchor1.X + GlobalMod.CosTables(EyeAngle) * EyeRadius
                    EyePos1.Y = EyeAnchor1.Y + GlobalMod.SinTables(EyeAngle) * EyeRadius
                    EyePos2.X = EyeAnchor2.X + GlobalMod.CosTables(EyeAngle) * EyeRadius
                    EyePos2.Y = EyeAnchor2.Y + GlobalMod.SinTables(EyeAngle) * EyeRadius
                Else
                    If Direction = 0 Then EyeAngle = 180 _
                    Else If Direction = 1 Then EyeAngle = 0
                End If
            End If
            EyePos1.X = EyeAnchor1.X + GlobalMod.CosTables(EyeAngle) * EyeRadius
            EyePos1.Y = EyeAnchor1.Y + GlobalMod.SinTables(EyeAngle) * EyeRadius
            EyePos2.X = EyeAnchor2.X + GlobalMod.CosTables(EyeAngle) * EyeRadius
            EyePos2.Y = EyeAnchor2.Y + GlobalMod.SinTables(EyeAngle) * EyeRadius
        ElseIf PlayerState = Player_Enum.Standing Then
            If JumpStartTime < JumpAnimationTime And PlayerJumping Then
                EyeAngle = JumpVelocityAngle
                EyePos1.X = EyeAnchor1.X + (GlobalMod.CosTables(EyeAngle) * EyeRadius)
                EyePos1.Y = EyeAnchor1.Y + (GlobalMod.SinTables(EyeAngle) * EyeRadius)
                EyePos2.X = EyeAnchor2.X + (GlobalMod.CosTables(EyeAngle) * EyeRadius)
                EyePos2.Y = EyeAnchor2.Y + (GlobalMod.SinTables(EyeAngle) * EyeRadius)
            Else
                If CTime - MouseLTime <= MouseDelayTime Then
                    EyePos1.X = EyeAnchor1.X + (GlobalMod.CosTables(EyeAngle) * EyeRadius)
                    EyePos1.Y = EyeAnchor1.Y + (GlobalMod.SinTables(EyeAngle) * EyeRadius)
                    EyePos2.X = EyeAnchor2.X + (GlobalMod.CosTables(EyeAngle) * EyeRadius)
                    EyePos2.Y = EyeAnchor2.Y + (GlobalMod.SinTables(EyeAngle) * EyeRadius)
                Else
                    EyePos1 = EyeAnchor1
                    EyePos2 = EyeAnchor2
                End If
            End If
        End If
    End Sub
    Public Sub UpdateHead()
        'The head points at what the player is grabbing, leans along the jump velocity when jumping,
        'faces the walking direction when walking, and follows the mouse when it has moved recently.
        If Grabbing Then
            ' While grabbing, the head turns with EyeAngle, which CheckHands points at the target.
            HeadAngle = EyeAngle
            HeadPos.X = HeadAnchor.X + (GlobalMod.CosTables(HeadAngle) * HeadR)
            HeadPos.Y = HeadAnchor.Y + (GlobalMod.SinTables(HeadAngle) * HeadR)
        ElseIf JumpStartTime < JumpAnimationTime And PlayerJumping Then
            HeadAngle = JumpVelocityAngle
            ' JumpHeadR of 6 gives twice the lean of the normal HeadR of 3 during the jump pose.
            HeadPos.X = HeadAnchor.X + (GlobalMod.CosTables(HeadAngle) * JumpHeadR)
            HeadPos.Y = HeadAnchor.Y + (GlobalMod.SinTables(HeadAngle) * JumpHeadR)
        ElseIf PlayerState = Player_Enum.Walking Then
            If CTime - MouseLTime <= MouseDelayTime Then
                HeadAngle = EyeAngle
                HeadPos.X = HeadAnchor.X + (GlobalMod.CosTables(HeadAngle) * HeadR)
                HeadPos.Y = HeadAnchor.Y + (GlobalMod.SinTables(HeadAngle) * HeadR)
            Else
                If Direction = 0 Then HeadAngle = 180 _
                Else If Direction = 1 Then HeadAngle = 0
                HeadPos.X = HeadAnchor.X + (GlobalMod.CosTables(HeadAngle) * HeadR)
                HeadPos.Y = HeadAnchor.Y + (GlobalMod.SinTables(HeadAngle) * HeadR)
            End If
        ElseIf PlayerState = Player_Enum.Standing Then
            If CTime - MouseLTime <= MouseDelayTime Then
                HeadAngle = EyeAngle
                HeadPos.X = HeadAnchor.X + (GlobalMod.CosTables(HeadAngle) * HeadR)
                HeadPos.Y = HeadAnchor.Y + (GlobalMod.SinTables(HeadAngle) * HeadR)
            Else
                ' With no recent mouse movement a standing head sits at its anchor.
                HeadPos = HeadAnchor
            End If
        End If
    End Sub

    ''' <summary>
    ''' target is in world coordinates. The mouse time is stamped only when the target actually
    ''' moves, which starts the gaze-follow window.
    ''' </summary>
    Public Sub CheckHands(ByRef target As Vector2D)
        Dim anchor As Vector2D
        If Not MouseP = target Then MouseLastP = MouseP : MouseP = target : MouseLTime = HiResTimer.GetTime
        If Grabbing Then
            anchor = PlayerPos + HandAnchor1
            HandAngle1 = GlobalMod.GetAngleDegrees(anchor, target)
            anchor = PlayerPos + HandAnchor2
            HandAngle2 = GlobalMod.GetAngleDegrees(anchor, target)
            ' The box's tilt is subtracted because hand offsets are box-local and are rotated back
            ' at render time.
            HandAngle1 = GlobalMod.NormaliseAngleDegrees(HandAngle1 - GlobalMod.RadiansToDegrees(PlayerAngle))
            HandAngle2 = GlobalMod.NormaliseAngleDegrees(HandAngle2 - GlobalMod.RadiansToDegrees(PlayerAngle))
        End If
        anchor = PlayerPos
        EyeAngle = GetAngleDegrees(anchor, target)
        ' Wraps into 0..359 for the table lookups: -30 becomes 330.
        Do While EyeAngle < 0 Or EyeAngle > 359
            If EyeAngle > 359 Then
                EyeAngle -= 360
            ElseIf EyeAngle < 0 Then
                EyeAngle += 360
            End If
        Loop
        UpdateHands()
        UpdateEyes()
    End Sub

    ''' <summary>
    ''' Grab aims both hands first, then probes hand 1 and hand 2 in turn with a pick radius of 4;
    ''' in two-player mode a miss falls back to a point test on the other player's box. Pos keeps
    ''' the last probed point, so when hand 1 misses, hand 2's point is the one jointed. Calls while
    ''' already holding do nothing.
    ''' </summary>
    Public Sub Grab(ByRef p As Vector2D)
        Dim Collided As Boolean, CollObject As Level_Editor.Pick_Structure, Pos As Vector2D
        If Not PlayerState = Player_Enum.Die Then
            If Not Holding Then
                If Not Grabbing Then Grabbing = True : CheckHands(p)
                For i As Integer = 1 To 2
                    If i = 1 Then
                        Pos = HandPos1 + PlayerPos
                        Collided = Level.Pick_PhysicsObject(Pos, CollObject, 4)
                        If Not Collided Then
                            If GlobalMod.b2Player Then
                                If PEngine.PointIntersect(OtherPlayer.Box_PhysicsRef, Pos) Then
                                    CollObject.Type = Level_Editor.Object_Category.Player
                                    CollObject.CategoryRef = 0
                                    CollObject.ItemRef = 0
                                    Collided = True
                                End If
                            End If
                        End If
                    Else
                        Pos = HandPos2 + PlayerPos
                        Collided = Level.Pick_PhysicsObject(Pos, CollObject, 4)
                        If Not Collided Then
                            If GlobalMod.b2Player Then
                                If PEngine.PointIntersect(OtherPlayer.Box_PhysicsRef, Pos) Then
                                    CollObject.Type = Level_Editor.Object_Category.Player
                                    CollObject.CategoryRef = 0
                                    CollObject.ItemRef = 0
                                    Collided = True
                                End If
                            End If
                        End If
                    End If
                    If Collided Then
                        If CollObject.Type = Level_Editor.Object_Category.PhysicsObject Or CollObject.Type = Level_Editor.Object_Category.Chain Or _
                        CollObject.Type = Level_Editor.Object_Category.Player Then Exit For
                    End If
                Next
                If Collided Then
                    If CollObject.Type = Level_Editor.Object_Category.PhysicsObject Or CollObject.Type = Level_Editor.Object_Category.Chain Then
                        If Level.Grabbable(CollObject) Then
                            ' The bar is centred between the grab point and the box and angled
                            ' along that line, so its two ends land near the anchors that both
                            ' hinges use.
                            PEngine.ApplyPosition(HandRef, GlobalMod.GetMidPoint(Pos, PEngine.GetPos(Boxref)))
                            PEngine.Angle(HandRef) = GlobalMod.GetAngleRadians(Pos, PEngine.GetPos(Boxref))
                            ' The box's top centre, (0, -11), is hinged to the bar's end at +21;
                            ' the bar's other end at -21 is hinged to the target at the grab
                            ' point, expressed in the target's own frame.
                            HandJoint1 = PEngine.AddHingeJoint(Boxref, HandRef, New Vector2D(0, -(BoxHeight * 0.5)), New Vector2D((HandLength * 0.5), 0), Single.PositiveInfinity, 0.01)
                            Dim ToBody As AdvanceMath.Matrix2x3
                            PEngine.GetMatrix_ToBody(Level.Pick_GetPhysicsRef(CollObject), ToBody)
                            HandJoint2 = PEngine.AddHingeJoint(HandRef, Level.Pick_GetPhysicsRef(CollObject), New Vector2D(-(HandLength * 0.5), 0), ToBody * Pos, Single.PositiveInfinity, 0.1)
                            PEngine.AddJoint(HandJoint1)
                            PEngine.AddJoint(HandJoint2)
                            Holding = True
                            GrabbedBodyRef = CollObject
                        End If
                    ElseIf CollObject.Type = Level_Editor.Object_Category.Player Then
                        PEngine.ApplyPosition(HandRef, GlobalMod.GetMidPoint(Pos, PEngine.GetPos(Boxref)))
                        PEngine.Angle(HandRef) = GlobalMod.GetAngleRadians(Pos, PEngine.GetPos(Boxref))
                        HandJoint1 = PEngine.AddHingeJoint(Boxref, HandRef, New Vector2D(0, -(BoxHeight * 0.5)), New Vector2D((HandLength * 0.5), 0), Single.PositiveInfinity, 0.01)
                        Dim ToBody As AdvanceMath.Matrix2x3
                        PEngine.GetMatrix_ToBody(OtherPlayer.Box_PhysicsRef, ToBody)
                        HandJoint2 = PEngine.AddHingeJoint(HandRef, OtherPlayer.Box_PhysicsRef, New Vector2D(-(HandLength * 0.5), 0), ToBody * Pos, Single.PositiveInfinity, 0.1)
                        PEngine.AddJoint(HandJoint1)
                        PEngine.AddJoint(HandJoint2)
                        Holding = True
                        GrabbedBodyRef = CollObject
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expiring both joints lets the engine drop them; Grabbing is cleared even when nothing was
    ''' held.
    ''' </summary>
    Public Sub HandsUp()
        If Holding Then
            Holding = False
            HandJoint1.Lifetime.IsExpired = True
            HandJoint2.Lifetime.IsExpired = True
        End If
        Grabbing = False
    End Sub

    Public Sub Render()
        If Not PlayerState = Player_Enum.Die Then
            Dim pA As Integer, v2d As Vector2D
            Dim imgRef As Integer

            ' The sprite is shifted by PlayerYOffset rotated with the box: at angle 0 its centre
            ' is 9 below the box centre, so the 40-high sprite spans from the box top at -11 to
            ' the ball bottom at 29.
            pA = GlobalMod.NormaliseAngleDegrees(RadiansToDegrees(PlayerAngle))
            v2d.X = -PlayerYOffset * GlobalMod.SinTables(pA)
            v2d.Y = PlayerYOffset * GlobalMod.CosTables(pA)
            v2d += Camera.TranslateVectorScreen(PlayerPos)
            If PlayerState = Player_Enum.Walking Then
                ' Frames advance every 0.06 s and wrap after nWalkAnim; any other state shows
                ' frame 0.
                If CTime - LastTime > 0.06 Then
                    If CurrentFrame < nWalkAnim Then CurrentFrame += 1 Else CurrentFrame = 0
                    LastTime = CTime
                End If
                imgRef = WalkAnim(CurrentFrame)
            Else
                imgRef = WalkAnim(0)
            End If
            If PlayerState = Player_Enum.Walking Then
                Grafix.DrawTexturedBoxint(v2d, 1, pA, PlayerWidth, PlayerHeight, BodyTex, True)
                Grafix.DrawTexturedBoxint(v2d, 1, pA, PlayerWidth, PlayerHeight, imgRef, True)
            Else
                Grafix.DrawTexturedBoxint(v2d, 1, pA, PlayerWidth, PlayerHeight, BodyTex, True)
                Grafix.DrawTexturedBoxint(v2d, 1, pA, PlayerWidth, PlayerHeight, imgRef, True)
            End If

            ' Parts drawn later appear over earlier ones.
            RenderHead()            'Should be first so that at least if he picks something it will be seen by the player
            RenderEyes()
            RenderHands()
            If Ballooning Then RenderBalloon()
            If Grappling Then RenderGrapple()
        Else
            'Draw the players death screen
            RenderDeath()
        End If
    End Sub

    ''' <summary>
    ''' The balloon is drawn at its engine state, with a side of twice BalloonR, followed by its
    ''' chain links.
    ''' </summary>
    Public Sub RenderBalloon()
        Dim rAngle As Single, v2d As Vector2D
        Dim m1 As New Vector2D
        PEngine.GetState(Balloonref, v2d, rAngle)
        v2d = Camera.TranslateVectorScreen(v2d)
        Grafix.DrawTexturedBox(v2d, rAngle, BalloonR * 2, BalloonR * 2, BalloonTex, True)
        m1 = PEngine.GetPos(BalloonChain(0))
        For i As Integer = 1 To BalloonChain_nBodies
            v2d = m1
            m1 = PEngine.GetPos(BalloonChain(i))
            Grafix.DrawLine(Camera.TranslateVectorScreen(v2d), Camera.TranslateVectorScreen(m1), 2, Color.Black)
        Next
    End Sub
    ''' <summary>
    ''' Draws the BalloonChain links as a rope from index 0 to BalloonChain_nBodies.
    ''' </summary>
    Public Sub RenderGrapple()
        Dim m1, m2 As Vector2D
        m1 = PEngine.GetPos(BalloonChain(0))
        For i As Integer = 1 To BalloonChain_nBodies
            m2 = m1
            m1 = PEngine.GetPos(BalloonChain(i))
            Grafix.DrawLine(Camera.TranslateVectorScreen(m2), Camera.TranslateVectorScreen(m1), 2, Color.Black)
        Next
    End Sub
    Public Sub RenderDeath()
        Dim Pos As Vector2D, dw, dh As Integer
        Pos = PlayerPos
        ' The size scale is DeathScale * 4.8, plus 0.2 added after multiplying: a 64-wide sprite
        ' at DeathScale 0.5 gives 64 * 2.4 + 0.2, rounded to 154. Alpha 255 * (1 - DeathScale)
        ' fades to 0 as the scale reaches 1.
        dw = CInt(DeathWidth * (DeathScale * (DeathScaleMax - DeathScaleMin)) + DeathScaleMin)
        dh = CInt(DeathHeight * (DeathScale * (DeathScaleMax - DeathScaleMin)) + DeathScaleMin)
        ' Shifts by half the size so the growing sprite stays centred on PlayerPos.
        Pos.X -= dw * 0.5
        Pos.Y -= dh * 0.5
        Grafix.DrawColoredTexturedBox(Camera.TranslateVectorScreen(Pos), dw, dh, DeathTex, True, _
        Color.FromArgb(CInt(255 * (1 - DeathScale)), Color.FromArgb(CInt(255 * (1 - DeathScale)), Color.White)))
    End Sub

    Private Sub RenderHands()
        Dim pA As Single, v2da, v2db As Vector2D
        Dim v2d As Vector2D = PlayerPos
        Dim x, y As Single
        pA = GlobalMod.NormaliseAngleDegrees(RadiansToDegrees(PlayerAngle))
        'Rotate the shoulder and the hand by the player's angle
        x = HandAnchor1.X : y = HandAnchor1.Y
        ' Standard 2D rotation of the shoulder and hand offsets by the box angle, using
        ' integer-degree table lookups.
        v2da.X = x * GlobalMod.CosTables(CInt(pA)) - y * GlobalMod.SinTables(CInt(pA))
        v2da.Y = x * GlobalMod.SinTables(CInt(pA)) + y * GlobalMod.CosTables(CInt(pA))
        x = HandPos1.X : y = HandPos1.Y
        v2db.X = x * GlobalMod.CosTables(CInt(pA)) - y * GlobalMod.SinTables(CInt(pA))
        v2db.Y = x * GlobalMod.SinTables(CInt(pA)) + y * GlobalMod.CosTables(CInt(pA))
        Grafix.DrawLine(Camera.TranslateVectorScreen(v2d + v2da), Camera.TranslateVectorScreen(v2d + v2db), 1, Color.Black)

        x = HandAnchor2.X : y = HandAnchor2.Y
        v2da.X = x * GlobalMod.CosTables(CInt(pA)) - y * GlobalMod.SinTables(CInt(pA))
        v2da.Y = x * GlobalMod.SinTables(CInt(pA)) + y * GlobalMod.CosTables(CInt(pA))
        x = HandPos2.X : y = HandPos2.Y
        v2db.X = x * GlobalMod.CosTables(CInt(pA)) - y * GlobalMod.SinTables(CInt(pA))
        v2db.Y = x * GlobalMod.SinTables(CInt(pA)) + y * GlobalMod.CosTables(CInt(pA))
        Grafix.DrawLine(Camera.TranslateVectorScreen(v2d + v2da), Camera.TranslateVectorScreen(v2d + v2db), 1, Color.Black)
    End Sub

    Private Sub RenderEyes()
        Dim pA As Single = GlobalMod.NormaliseAngleDegrees(GlobalMod.RadiansToDegrees(PlayerAngle))
        Dim v2la, v2lb, v2da As Vector2D
        Dim x, y As Single
        ' Eyes are placed relative to the rotated head centre, then their own offsets are rotated
        ' and added.
        x = HeadPos.X : y = HeadPos.Y
        v2da.X = x * GlobalMod.CosTables(CInt(pA)) - y * GlobalMod.SinTables(CInt(pA))
        v2da.Y = x * GlobalMod.SinTables(CInt(pA)) + y * GlobalMod.CosTables(CInt(pA))
        v2da = Camera.TranslateVectorScreen(PlayerPos + v2da)
        x = EyePos1.X : y = EyePos1.Y
        v2la.X = x * GlobalMod.CosTables(CInt(pA)) - y * GlobalMod.SinTables(CInt(pA))
        v2la.Y = x * GlobalMod.SinTables(CInt(pA)) + y * GlobalMod.CosTables(CInt(pA))
        x = EyePos2.X : y = EyePos2.Y
        v2lb.X = x * GlobalMod.CosTables(CInt(pA)) - y * GlobalMod.SinTables(CInt(pA))
        v2lb.Y = x * GlobalMod.SinTables(CInt(pA)) + y * GlobalMod.CosTables(CInt(pA))
        Grafix.DrawTexturedBoxint(v2da + v2la, 1, CInt(pA), 6, 6, EyeTex, True)
        Grafix.DrawTexturedBoxint(v2da + v2lb, 1, CInt(pA), 6, 6, EyeTex, True)

    End Sub
    Private Sub RenderHead()
        Dim pA As Integer = GlobalMod.NormaliseAngleDegrees(GlobalMod.RadiansToDegrees(PlayerAngle))
        Dim v2d As Vector2D
        Dim x As Single = HeadPos.X
        Dim y As Single = HeadPos.Y
        ' The head offset is rotated with the box so the head stays on top when the body tilts.
        v2d.X = x * GlobalMod.CosTables(pA) - y * GlobalMod.SinTables(pA)
        v2d.Y = x * GlobalMod.SinTables(pA) + y * GlobalMod.CosTables(pA)
        v2d = Camera.TranslateVectorScreen(PlayerPos + v2d)
        Grafix.DrawTexturedBoxint(v2d, 1, pA, HeadWidth, HeadHeight, HeadTex, False)
    End Sub
#End Region

    ''' <summary>
    ''' Set by the controller before each Update and cleared at the end of UpdatePlayer.
    ''' </summary>
    Public Structure Key_Struct
        Dim Left As Boolean, Right As Boolean, Up As Boolean, Down As Boolean
    End Structure
End Class
