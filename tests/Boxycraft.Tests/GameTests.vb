Imports AdvanceMath

''' <summary>
''' Play through the whole game. Shipped solo level 1: crystal at (600, 540), checkpoint from
''' x 1000 to 1400 respawning at (1100, 500), finish at (1800, 540). Coop level 1: crystals at
''' (700, 540) and (900, 540), finish at (1500, 540).
''' </summary>
Public Class GameTests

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
            game.RunFor(3)
            game.Player1.SetPos(New Vector2D(1800, 530))
            game.RunFor(0.5)
            Assert.Equal(profile, File.ReadAllLines("Profile.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub DeathRespawnsAtTheStartThenAtTheCheckpointReached()
        Using game As New RunningGame()
            game.StartLevel(False, 1)
            game.Player1.SetPos(New Vector2D(800, 530))
            game.Player1.Player_Die()
            game.RunFor(1.5)
            Assert.InRange(game.Player1.Pos.X, 240, 260)

            game.Player1.SetPos(New Vector2D(1200, 530))
            game.RunFor(0.3)
            game.Player1.Player_Die()
            game.RunFor(1.5)
            Assert.InRange(game.Player1.Pos.X, 1090, 1110)
        End Using
    End Sub

    <Fact>
    Public Sub CoopFinishSavesTheCoopRecordsAndRestartClearsBothPlayersCrystals()
        Using game As New RunningGame()
            game.StartLevel(True, 1)
            game.Player2.SetPos(New Vector2D(700, 530))
            game.RunFor(0.3)
            game.Player2.SetPos(New Vector2D(900, 530))
            game.RunFor(0.3)
            Assert.Equal(2, game.Player2.Crystals_Count)
            game.Field(Of GUI)("GUI").Sendkey_Escape()
            game.Click(512, 375)
            game.RunFor(3)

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
            game.SetKey(Keys.P, True) : game.SetKey(Keys.P, False)
            game.RunFor(0.5)
            Assert.False(game.Field(Of Physics)("PEngine").Running())
            game.SetKey(Keys.P, True) : game.SetKey(Keys.P, False)
            game.RunFor(0.1)
            Assert.True(game.Field(Of Physics)("PEngine").Running())
        End Using
    End Sub

End Class
