Imports System.Reflection
Imports AdvanceMath

''' <summary>
''' The devices of shipped solo level 3 ("Workshop"), loaded as the game loads it and driven through
''' Level_Editor.Update with the player standing where each test puts him, the camera on him, at
''' about 60 frames a second. Items of the level: objects 9 platform (motor 0), 10 crate (motor 1),
''' 11 ball (timer 0), 12 floating box, 13 pendulum, 14-15 hinged pair, 16-17 welded pair, 18 post;
''' chains 0 bridge, 1 rope; graphics 0 gear, 1 flame; switches 0 sensor at (350, 540), 1 click at
''' (700, 500), 2 sensor in the pool, 3 line at x 2600; sounds 0 hum (on the platform), 1 waterfall;
''' the pool from (1300, 565) to (1700, 780); checkpoints from x 1720 and from x 2330.
''' </summary>
Public Class DeviceTests
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private ReadOnly TMan As New TextureManager()
    Private ReadOnly Grafix As New DX_Grafix(TMan)
    Private ReadOnly Physics As New Physics()
    Private ReadOnly Sounds As New SoundFMOD()
    Private ReadOnly Camera As New Camera()
    Private ReadOnly Level As Level_Editor

    Public Sub New()
        Directory.SetCurrentDirectory(Path.Combine(Path.GetDirectoryName(GetType(DeviceTests).Assembly.Location), "Resources"))
        LoadSettings("Settings.txt")
        Grafix.Initialize(IntPtr.Zero, False)
        Level = New Level_Editor(Grafix, TMan, Physics, Camera, Sounds)
        Level.Initialise(False)
        Level.LoadLevel("levels\level3.lvl")
        Dim until As Date = Date.Now.AddSeconds(10)
        While Level.IsLoading And Date.Now < until
            Threading.Thread.Sleep(10)
        End While
        ' As the game does while the level fades in, then starts it.
        Level.Update(Level.Level_Start1)
        Level.StartGame()
    End Sub

    ''' <summary>Frames of the level for seconds with the player at pos; sample runs after each.</summary>
    Private Sub Play(ByVal pos As Vector2D, ByVal seconds As Double, Optional ByVal sample As Action = Nothing)
        Camera.CentreOnPoint(pos)
        Dim until As Double = HiResTimer.GetTime() + seconds
        While HiResTimer.GetTime() < until
            Level.Update(pos)
            If sample IsNot Nothing Then sample()
            Threading.Thread.Sleep(15)
        End While
    End Sub

    Private Shared Function Pick(ByVal category As Level_Editor.Object_Category, ByVal n As Integer, Optional ByVal item As Integer = 0) As Level_Editor.Pick_Structure
        Return New Level_Editor.Pick_Structure(category, n, item)
    End Function

    ''' <summary>A field of entry n of one of the level's own lists (Graphics, Sounds...).</summary>
    Private Function Entry(Of T)(ByVal list As String, ByVal n As Integer, ByVal name As String) As T
        Dim item As Object = CType(GetType(Level_Editor).GetField(list, Hidden).GetValue(Level), Array).GetValue(n)
        Return CType(item.GetType().GetField(name).GetValue(item), T)
    End Function

    <Fact>
    Public Sub SwitchesFireTheirActionsOnActivationWhileActiveAndOnDeactivation()
        Play(Level.Level_Start1, 0.3)
        Assert.False(Level.Motor_Active(0))
        Play(New Vector2D(350, 551), 0.1)
        Assert.True(Level.Motor_Active(0))
        Assert.True(Sounds.IsPlaying(Level.Sound_Ref(0)))

        ' Deep in the pool the waterfall is muted and the box pushed right while the swimmer stays.
        Assert.True(Sounds.IsPlaying(Level.Sound_Ref(1)))
        Dim box As Single = Level.GetObjectPos(12).X
        Play(New Vector2D(1500, 700), 2)
        Assert.False(Sounds.IsPlaying(Level.Sound_Ref(1)))
        Assert.True(Level.GetObjectPos(12).X > box + 5)
        Play(New Vector2D(1850, 551), 0.1)
        Assert.True(Sounds.IsPlaying(Level.Sound_Ref(1)))

        ' A click out of the click switch's reach does nothing; one within lights the fire.
        Dim flame As Level_Editor.Pick_Structure = Pick(Level_Editor.Object_Category.Graphic, 1)
        Level.CheckClickSwitches(New Vector2D(745, 500))
        Assert.False(Level.Visible(flame))
        Level.CheckClickSwitches(New Vector2D(700, 490))
        Assert.True(Level.Visible(flame))
        Dim fire As Object = GetType(Level_Editor).GetField("ParticleGraphics", Hidden).GetValue(Level)
        Assert.Equal(5, CType(fire.GetType().GetField("GraphicsList", Hidden).GetValue(fire), IList).Count)
    End Sub

    <Fact>
    Public Sub MotorsMoveTheirItemsBetweenTheirBoundsAndReverseOrPutThemBack()
        ' Motor 0 drives the fixed platform at 120 a second between x 500 and 800, motor 1 pushes the
        ' crate from x 900 and puts it back past 1100.
        Dim platform As New List(Of Single), crate As New List(Of Single)
        Play(New Vector2D(350, 551), 2.6, Sub()
                                              platform.Add(Level.GetObjectPos(9).X)
                                              crate.Add(Level.GetObjectPos(10).X)
                                          End Sub)
        Assert.InRange(platform.Max(), 795, 805)
        Assert.True(platform.Last() < platform.Max() - 100)
        Assert.True(platform.Min() > 495)
        Assert.Equal(430, Level.GetObjectPos(9).Y, 1)
        Dim peak As Integer = crate.IndexOf(crate.Max())
        Assert.InRange(crate(peak), 1090, 1110)
        Assert.InRange(crate(peak + 1), 895, 905)
    End Sub

    <Fact>
    Public Sub TimerFiresItsActionsEachIntervalUntilItsLoopsAreDone()
        Level.Timer_Interval(0) = 0.5
        Level.Timer_LoopAmount(0) = 2
        ' Each firing sets the ball's velocity to 500 up (faster than it ever bounces) and spawns
        ' ten sparks, which live a second.
        Dim ball As Integer = Level.Pick_GetPhysicsRef(Pick(Level_Editor.Object_Category.PhysicsObject, 11))
        Dim hops As Integer, sparks As Integer, up As Boolean
        Play(Level.Level_Start1, 2, Sub()
                                        If Physics.Velocity(ball).Linear.Y < -450 And Not up Then hops += 1
                                        up = Physics.Velocity(ball).Linear.Y < -450
                                        sparks = Math.Max(sparks, Physics.ParticleCollection.Count)
                                    End Sub)
        Assert.Equal(2, hops)
        Assert.Equal(20, sparks)
        Assert.False(Level.Timer_Enabled(0))
    End Sub

    <Fact>
    Public Sub WaterFloatsTheBoxAndSplashesAndWavesWhenItDropsIn()
        ' The box (40 high, lighter than the water it displaces) floats with its middle near the
        ' surface at y 565, waving; dropped in from above it splashes.
        Dim floater As Level_Editor.Pick_Structure = Pick(Level_Editor.Object_Category.PhysicsObject, 12)
        Dim wave As Physics2DDotNet.WaveController = Entry(Of Physics2DDotNet.PhysicsLogics.WaveFluidLogic)("Water", 0, "Logic").Wave
        Dim heights As New List(Of Single)
        Play(New Vector2D(1500, 551), 2, Sub() heights.Add(wave.CurrentWave(10)))
        Assert.InRange(Level.GetObjectPos(12).Y, 555, 575)
        Assert.True(heights.Max() - heights.Min() > 2)

        Level.Move(floater, New Vector2D(1450, 400))
        Dim splashes As Integer
        Play(New Vector2D(1500, 551), 2, Sub() splashes = Math.Max(splashes, Physics.ParticleCollection.FindAll(Function(p) CStr(p.Tag).StartsWith("water")).Count))
        Assert.True(splashes >= 10)
        Assert.InRange(Level.GetObjectPos(12).Y, 545, 585)
    End Sub

    <Fact>
    Public Sub RopeBridgeAndJointsHoldTheirBodies()
        Play(New Vector2D(2450, 551), 2)
        ' The rope's last link hangs below its pin at (2500, 306), the bridge sags a little between
        ' its pins, the pendulum keeps 70.7 from its fixed hinge at (2650, 350), the hinged pair
        ' stays joined, the welded pair keeps its shape and the post stays upright.
        Dim ropeEnd As Vector2D = Level.GetPos(Pick(Level_Editor.Object_Category.Chain, 1, 16))
        Assert.InRange(ropeEnd.X, 2490, 2510)
        Assert.InRange(ropeEnd.Y, 500, 515)
        Assert.InRange(Level.GetPos(Pick(Level_Editor.Object_Category.Chain, 0, 4)).Y, 580, 600)
        Assert.InRange(GetDistance(Level.GetObjectPos(13), New Vector2D(2650, 350)), 69, 73)
        Assert.InRange(GetDistance(Level.GetObjectPos(14), Level.GetObjectPos(15)), 29, 31)
        Assert.InRange(GetDistance(Level.GetObjectPos(16), Level.GetObjectPos(17)), 24, 26)
        Assert.InRange(Level.ObjectAngle(16) - Level.ObjectAngle(17), -0.02, 0.02)
        Assert.InRange(Level.ObjectAngle(18), -0.02, 0.02)
    End Sub

    <Fact>
    Public Sub CrossingTheLineSetsOffAnExplosionThatPushesBodiesAway()
        Play(New Vector2D(2550, 551), 0.5)
        Dim centre As New Vector2D(2780, 600)
        Dim before() As Single = Enumerable.Range(14, 5).Select(Function(n) GetDistance(Level.GetObjectPos(n), centre)).ToArray()
        Dim sparks As Integer
        Play(New Vector2D(2610, 551), 0.5, Sub() sparks = Math.Max(sparks, Physics.ParticleCollection.Count))
        Assert.Equal(10, sparks)
        For n As Integer = 14 To 18
            Assert.True(GetDistance(Level.GetObjectPos(n), centre) > before(n - 14) + 30, String.Format("object {0}", n))
        Next
    End Sub

    <Fact>
    Public Sub GraphicTurnsPulsesAndAnimatesAsSaved()
        Assert.Equal(0.3F, Level.Graphics_AnimSpeed(0))
        Dim frames As New HashSet(Of Integer), angles As New HashSet(Of Integer), scales As New HashSet(Of Single)
        Play(New Vector2D(300, 400), 1.5, Sub()
                                               frames.Add(Entry(Of Integer)("Graphics", 0, "CurrentFrame"))
                                               angles.Add(Entry(Of Integer)("Graphics", 0, "Angle"))
                                               scales.Add(Entry(Of Single)("Graphics", 0, "ScaleAnim"))
                                           End Sub)
        Assert.Equal({0, 1}, frames.OrderBy(Function(f) f))
        Assert.True(angles.Count > 20)
        Assert.InRange(scales.Max(), 1.15, 1.21)
    End Sub

    <Fact>
    Public Sub LevelSoundFollowsItsItemAndFadesWithDistance()
        Dim hum As Integer = Level.Sound_Ref(0)
        Dim volume As Func(Of Single) = Function() CSng(GetType(SoundFMOD).GetField("Sounds", Hidden).GetValue(Sounds).GetValue(hum).Volume)
        Play(New Vector2D(350, 551), 1)
        Assert.InRange(GetDistance(Level.GetObjectPos(9), Entry(Of Vector2D)("Sounds", 0, "Pos")), 0, 5)
        Dim near As Single = volume()
        Play(New Vector2D(2000, 551), 0.1)
        Assert.InRange(near, 0.5, 1)
        Assert.Equal(0, volume())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Physics.Dispose()
        Sounds.Exit_FMOD()
    End Sub

End Class

''' <summary>
''' The devices of shipped solo level 3 that need the player, through the whole game.
''' </summary>
Public Class DevicePlayerTests

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>The whole game on level 3, unlocked in its profile.</summary>
    Private Shared Function PlayLevel3() As RunningGame
        PlayLevel3 = New RunningGame(String.Join(vbLf, "3", "1", "0", "0", "0", "0", "0", "0", "0", "0"))
        PlayLevel3.StartLevel(False, 3)
    End Function

    Private Shared Function PlayerField(Of T)(ByVal game As RunningGame, ByVal name As String) As T
        Return CType(GetType(Player).GetField(name, Hidden).GetValue(game.Player1), T)
    End Function

    <Fact>
    Public Sub PlayerSwimsInThePoolWithTheUnderwaterSoundAndClimbsOut()
        Using game As RunningGame = PlayLevel3()
            Dim sounds As SoundFMOD = game.Field(Of SoundFMOD)("Sounds")
            game.Player1.SetPos(New Vector2D(1450, 650))
            game.RunFor(1)
            Assert.True(PlayerField(Of Boolean)(game, "PlayerSwimming"))
            Assert.True(sounds.IsPlaying(PlayerField(Of Integer)(game, "UnderwaterSound")))
            ' Heavier than the water, the player sinks; swimming up and right takes him out.
            Assert.True(game.Player1.Pos.Y > 660)
            game.RunFor(3, Sub()
                               Dim swimming As Boolean = PlayerField(Of Boolean)(game, "PlayerSwimming")
                               game.Player1.Keystate.Up = swimming
                               game.Player1.Keystate.Right = swimming
                           End Sub)
            game.RunFor(1.5)
            Assert.False(PlayerField(Of Boolean)(game, "PlayerSwimming"))
            Assert.False(sounds.IsPlaying(PlayerField(Of Integer)(game, "UnderwaterSound")))
            Assert.InRange(game.Player1.Pos.X, 1720, 2000)
            Assert.InRange(game.Player1.Pos.Y, 540, 560)
        End Using
    End Sub

    <Fact>
    Public Sub RespawningAtACheckpointPutsItsBodiesBack()
        Using game As RunningGame = PlayLevel3()
            Dim level As Level_Editor = game.Field(Of Level_Editor)("MyLevel")
            game.Player1.SetPos(New Vector2D(2400, 530))
            game.RunFor(0.3)
            Assert.Equal(1, level.CurrentPartition)
            level.Move(New Level_Editor.Pick_Structure(Level_Editor.Object_Category.PhysicsObject, 18, 0), New Vector2D(2500, 300))
            game.Player1.Player_Die()
            game.RunFor(1.5)
            Assert.InRange(GetDistance(level.GetObjectPos(18), New Vector2D(2900, 549)), 0, 3)
        End Using
    End Sub

End Class
