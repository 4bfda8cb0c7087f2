Imports AdvanceMath

''' <summary>
''' Play through the whole game. Shipped solo level 1: crystal at (600, 540), checkpoint from
''' x 1000 to 1400 respawning at (1100, 500), finish at (1800, 540). Coop level 1: crystals at
''' (700, 540) and (900, 540), finish at (1500, 540).
''' </summary>
Public Class GameTests

    ''' <summary>
    ''' Finishing rewrites Profile.txt. The test expects index 0 to hold the highest unlocked solo
    ''' level, and indexes 2 and 3 to hold level 1's best time and crystals. The run takes about 0.5
    ''' + 0.5 s after the start, hence a time of 1 to 3.
    ''' </summary>
    <Fact>
    Public Sub FinishingALevelKeepsTheBestTimeAndMostCrystalsAndUnlocksTheNext()
        Using game As New RunningGame()
            game.StartLevel(False, 1)
            game.Player1.SetPos(New Vector2D(600, 530))
            game.RunFor(0.5)
            game.Player1.SetPos(New Vector2D(1800, 530))
            game.RunFor(0.5)
            Dim profile() As String = File.ReadAllLines("Profile.txt")
            Assert.Equal("2", profile(0))
            Assert.InRange(CInt(profile(2)), 1, 3)
            Assert.Equal("1", profile(3))

            ' A slower run without the crystal keeps both records and unlocks nothing more.
            game.Click(512, 375)
            ' Nearly 3 s pass before the player is moved to the finish again, so this run takes
            ' about 3.5 s, slower than the kept record, and it picks up no crystal. The file must
            ' therefore read back line for line unchanged.
            game.RunFor(3)
            game.Player1.SetPos(New Vector2D(1800, 530))
            game.RunFor(0.5)
            Assert.Equal(profile, File.ReadAllLines("Profile.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub ArrowKeysWalkAndJumpThroughACrystalAndTheMouseHeldOnABoxGrabsIt()
        Using game As New RunningGame()
            game.StartLevel(False, 1)
            Dim ground As Single = game.Player1.Pos.Y
            ' The pace varies with the hops on the uneven floor (2 s reach x 590 to 800), so Right is
            ' held until the player is past the crystal, for at most 4 s.
            game.SetKey(Keys.Right, True)
            Dim walked As Double = HiResTimer.GetTime() + 4
            ' The loop stops once the player is past x 700 or when a wall-clock deadline 4 s away
            ' is reached, so a stalled walk fails the assertions below instead of hanging.
            While game.Player1.Pos.X <= 700 And HiResTimer.GetTime() < walked
                game.RunFor(0.1)
            End While
            game.SetKey(Keys.Right, False)
            Assert.True(game.Player1.Pos.X > 650)
            Assert.Equal(1, game.Player1.Crystals_Count)
            Dim top As Single = ground
            game.SetKey(Keys.Up, True)
            ' Y grows downward, so the callback run on each step keeps the smallest Y as the top
            ' of the jump, which must lie more than 20 above the standing height.
            game.RunFor(0.5, Sub() top = Math.Min(top, game.Player1.Pos.Y))
            game.SetKey(Keys.Up, False)
            Assert.True(top < ground - 20)

            ' The crate (object 3) put down beside the player, and the mouse on it.
            game.RunFor(0.5)
            ' The half second before lets the jump land. The crate is then put 50 to the player's
            ' right, and the mouse, which GUI holds in screen coordinates, is set to the crate's
            ' world position minus the camera position.
            Dim crate As New Vector2D(game.Player1.Pos.X + 50, game.Player1.Pos.Y)
            game.Field(Of Level_Editor)("MyLevel").Move(New Level_Editor.Pick_Structure(Level_Editor.Object_Category.PhysicsObject, 3, 0), crate)
            game.Field(Of GUI)("GUI").Mouse_Pos = crate - game.Field(Of Camera)("Camera").Pos
            game.SetLeftButton(True)
            game.RunFor(0.5)
            Assert.True(game.Player1.IsHolding)
            game.SetLeftButton(False)
        End Using
    End Sub

    <Fact>
    Public Sub TouchingTheDeadlyBlockKillsAndRespawnsAtTheStartThenAtTheCheckpointReached()
        Using game As New RunningGame()
            game.StartLevel(False, 1)
            ' Dropped onto the deadly block before any checkpoint is reached, the player is
            ' expected back near the level start, x 240 to 260, within 2 s.
            game.Player1.SetPos(New Vector2D(40, 480))
            game.RunFor(2)
            Assert.InRange(game.Player1.Pos.X, 240, 260)

            ' x 1200 lies inside the checkpoint span of 1000 to 1400, so the next death respawns
            ' near x 1100.
            game.Player1.SetPos(New Vector2D(1200, 530))
            game.RunFor(0.3)
            game.Player1.SetPos(New Vector2D(40, 480))
            game.RunFor(2)
            Assert.InRange(game.Player1.Pos.X, 1090, 1110)
        End Using
    End Sub

    <Fact>
    Public Sub EscapeHoldsThePhysicsAndTheClockUntilOKAndRestartPutsThePlayerBackAtTheStart()
        Using game As New RunningGame()
            game.StartLevel(False, 1)
            game.Player1.SetPos(New Vector2D(800, 400))
            ' With the pause menu up, neither the level clock in Counter nor the player's height
            ' may change over half a second.
            game.Press(Keys.Escape)
            Dim clock As Single = game.Field(Of Single)("Counter")
            Dim height As Single = game.Player1.Pos.Y
            game.RunFor(0.5)
            Assert.Equal(clock, game.Field(Of Single)("Counter"))
            Assert.Equal(height, game.Player1.Pos.Y)

            ' The player was placed in the air at y 400, so once resumed, 0.9 s of play must
            ' advance the clock by over 0.5 and drop the player more than 50.
            game.Click(512, 275)
            game.RunFor(0.9)
            Assert.True(game.Field(Of Single)("Counter") > clock + 0.5)
            Assert.True(game.Player1.Pos.Y > height + 50)

            game.Press(Keys.Escape)
            game.Click(512, 375)
            game.RunFor(3)
            Assert.InRange(game.Player1.Pos.X, 240, 260)
        End Using
    End Sub

    <Fact>
    Public Sub CoopFinishSavesTheCoopRecordsAndRestartClearsBothPlayersCrystals()
        Using game As New RunningGame()
            ' Player 2 alone collects both coop crystals. The restart from the pause menu must
            ' then clear them, so the later finish saves 0 crystals at index 5.
            game.StartLevel(True, 1)
            game.Player2.SetPos(New Vector2D(700, 530))
            game.RunFor(0.3)
            game.Player2.SetPos(New Vector2D(900, 530))
            game.RunFor(0.3)
            Assert.Equal(2, game.Player2.Crystals_Count)
            game.Field(Of GUI)("GUI").Sendkey_Escape()
            game.Click(512, 375)
            game.RunFor(3)

            ' Player 1 alone at the finish leaves the highest coop level, at index 1, at 1. It
            ' becomes 2 only once player 2 also arrives near x 1500.
            game.Player1.SetPos(New Vector2D(1480, 530))
            game.RunFor(0.3)
            Dim profile() As String = File.ReadAllLines("Profile.txt")
            Assert.Equal("1", profile(1))
            game.Player2.SetPos(New Vector2D(1510, 530))
            game.RunFor(0.5)
            profile = File.ReadAllLines("Profile.txt")
            Assert.Equal("2", profile(1))
            Assert.InRange(CInt(profile(4)), 1, 5)
            Assert.Equal("0", profile(5))
        End Using
    End Sub

    <Fact>
    Public Sub ARespawnedPlayerIsAirborneUntilHisRaysFindTheGround()
        Using game As New RunningGame()
            game.StartLevel(False, 1)
            game.RunFor(0.5)
            Assert.False(game.Player1.IsJumping)

            ' As a respawn does, with the physics held: before the new rays are cast, nothing is
            ' known to be below the player.
            Dim physics As Physics = game.Field(Of Physics)("PEngine")
            ' With the physics paused nothing moves, so IsJumping after CheckRayCollisions
            ' reflects only the rays cast from (400, 300), not a fall in progress.
            physics.Pause()
            game.Player1.Player_Die()
            game.Player1.Reset()
            game.Player1.SetPos(New Vector2D(400, 300))
            game.Player1.CheckRayCollisions()
            Assert.True(game.Player1.IsJumping)
            physics.Unpause()
            game.RunFor(1.5)
            Assert.False(game.Player1.IsJumping)
        End Using
    End Sub

    <Fact>
    Public Sub TheLevelClockCountsTheTimePlayed()
        Using game As New RunningGame()
            game.StartLevel(False, 1)
            Dim start As Single = game.Field(Of Single)("Counter")
            game.RunFor(2)
            Assert.InRange(game.Field(Of Single)("Counter") - start, 1.9, 2.1)
        End Using
    End Sub

    <Fact>
    Public Sub PHoldsThePhysicsPauseUntilPressedAgain()
        Using game As New RunningGame()
            game.StartLevel(False, 1)
            ' The first P keeps the physics paused through 0.4 s of frames. The second resumes it
            ' at once, with no frame run in between.
            game.Press(Keys.P)
            game.RunFor(0.4)
            Assert.False(game.Field(Of Physics)("PEngine").Running())
            game.Press(Keys.P)
            Assert.True(game.Field(Of Physics)("PEngine").Running())
        End Using
    End Sub

End Class
