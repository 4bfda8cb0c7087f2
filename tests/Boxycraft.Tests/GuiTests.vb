Imports AdvanceMath

''' <summary>
''' The menus of the whole game. Button centres: main menu Solo (512, 275), Coop (512, 375),
''' Exit (512, 475); level lists Back (140, 705), level 1 (332, 382) and level 2 (532, 382).
''' </summary>
Public Class GuiTests

    Private Shared Function CurrentMenu(ByVal game As RunningGame) As GUI.Menu_Enum
        Return game.Field(Of GUI.Menu_Enum)("CurrentMenu", game.Field(Of GUI)("GUI"))
    End Function

    <Fact>
    Public Sub TheIntroPlaysThenTheMainMenuShowsWithItsMusic()
        Using game As New RunningGame()
            Assert.True(game.Field(Of SlideShow)("BoxBoySlide").IsComplete)
            Assert.Equal(GUI.GUI_State.FullMenu, game.Field(Of GUI)("GUI").State)
            Assert.Equal(GUI.Menu_Enum.MainMenu, CurrentMenu(game))
            Assert.True(game.Field(Of SoundFMOD)("Sounds").IsPlaying(game.Field(Of Integer)("Musictrack_Menu")))
        End Using
    End Sub

    <Fact>
    Public Sub ExitButtonEndsTheGame()
        Using game As New RunningGame()
            game.Click(512, 325)
            Assert.False(game.Field(Of Boolean)("Exiting"))
            game.Click(512, 475)
            Assert.True(game.Field(Of Boolean)("Exiting"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyALevelTheProfileUnlockedStartsFromItsButton()
        Using game As New RunningGame()
            game.Click(512, 275)
            game.Click(532, 382)
            Assert.Equal(-1, game.Field(Of Integer)("CurrentLevel"))
            Assert.Equal(GUI.Menu_Enum.LevelSelectSolo, CurrentMenu(game))
            game.Click(332, 382)
            Assert.Equal(1, game.Field(Of Integer)("CurrentLevel"))
            Assert.Equal(GUI.GUI_State.Game, game.Field(Of GUI)("GUI").State)
        End Using
    End Sub

    <Fact>
    Public Sub BackAndEscapeLeaveAListForTheMainMenu()
        Using game As New RunningGame()
            game.Click(512, 275)
            game.Click(140, 705)
            Assert.Equal(GUI.Menu_Enum.MainMenu, CurrentMenu(game))
            game.Click(512, 375)
            Assert.Equal(GUI.Menu_Enum.LevelSelectCoop, CurrentMenu(game))
            game.Press(Keys.Escape)
            Assert.Equal(GUI.Menu_Enum.MainMenu, CurrentMenu(game))
        End Using
    End Sub

End Class

''' <summary>
''' Menus and slideshows made with their editing calls, saved by SaveMenu and loaded back by
''' LoadMenu as the game loads them.
''' </summary>
Public Class MenuFileTests

    <Fact>
    Public Sub SavedMenuAndSlideshowLoadBackWithTheSameButtonsLevelsAndGraphics()
        Directory.SetCurrentDirectory(Path.Combine(Path.GetDirectoryName(GetType(MenuFileTests).Assembly.Location), "Resources"))
        LoadSettings("Settings.txt")
        Dim tman As New TextureManager()
        Dim grafix As New DX_Grafix(tman)
        grafix.Initialize(IntPtr.Zero, False)
        Dim tex As Integer = tman.AddTexture(grafix.Device, "Graphics\level.png")
        Dim file As String = Path.GetTempFileName()

        Dim menu As New LevelMenu(grafix, tman)
        menu.ButtonAction(menu.AddButton(New Vector2D(40, 680), tex, 200, 50)) = GUI.ButtonEnum.Back
        menu.LevelButton_Level(menu.AddLevelButton(New Vector2D(300, 350), tex, 64, 64)) = 2
        menu.SaveMenu(file)
        menu = New LevelMenu(grafix, tman)
        menu.LoadMenu(file)
        Assert.Equal(GUI.ButtonEnum.Back, menu.ButtonAction(0))
        Assert.Equal(2, menu.LevelButton_Level(0))
        Assert.Equal(GUI.ButtonEnum.Back, menu.CheckInput(New Vector2D(140, 705), True))
        Assert.Equal(GUI.ButtonEnum.NewGame, menu.CheckInput(New Vector2D(332, 382), True))

        Dim show As New SlideShow(grafix, tman, New FontRenderer(grafix, tman))
        IO.File.Delete(file)
        show.SaveMenu(file)
        show.LoadMenu(file)
        Dim slide As SlideShow.Reduced_Animation
        slide.Graphic = show.AddGraphic(New Vector2D(512, 384), tex, 128, 128)
        ReDim slide.Frames(0)
        slide.Frames(0).Points = New Physics2DDotNet.ALVector2D() {New Physics2DDotNet.ALVector2D(0, 512, -100), New Physics2DDotNet.ALVector2D(360, 512, 384)}
        slide.Frames(0).Scaling = New Vector2D() {New Vector2D(1, 1), New Vector2D(1, 1)}
        slide.Frames(0).Time = 2
        slide.Frames(0).Visible = True
        show.AddReducedFrame(slide)
        IO.File.Delete(file)
        show.SaveMenu(file)
        show = New SlideShow(grafix, tman, New FontRenderer(grafix, tman))
        show.LoadMenu(file)
        IO.File.Delete(file)
        Assert.Equal(New Vector2D(512, 384), show.Graphics_Pos(0))
        Assert.Equal(New Physics2DDotNet.ALVector2D(360, 512, 384), show.Frame_Point(0, 0, 1))
    End Sub

    ''' <summary>One backdrop sprite (Effects, behind a menu) of a 100×100 texture, swaying down.</summary>
    Private Shared Function Backdrop() As Effects
        Backdrop = New Effects(Nothing, Nothing, New Camera())
        Backdrop.ScreenWidth = 1024 : Backdrop.ScreenHeight = 768
        Backdrop.WaveDirection = New Physics2DDotNet.ALVector2D(0, 0, 40)
        Backdrop.WaveSpeedMin = 0.5 : Backdrop.WaveSpeedMax = 0.5
        Backdrop.AddTexture(0, 100, 100)
        Backdrop.AddGraphics(0)
    End Function

    Private Shared Function SpritePos(ByVal fx As Effects) As Vector2D
        Dim sprite As Object = CType(GetType(Effects).GetField("Graphics", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx), Array).GetValue(0)
        Return CType(sprite.GetType().GetField("Pos").GetValue(sprite), Vector2D)
    End Function

    <Fact>
    Public Sub BackdropSpritesComeInFromOffscreenAndSwayAlikeAtAnyFrameRate()
        ' Moving left and down, a recycled sprite starts beyond the right or the top edge.
        Dim fx As Effects = Backdrop()
        fx.Direction = New Vector2D(-30, 20)
        For i As Integer = 1 To 20
            fx.ResetGraphic(0)
            Assert.True(SpritePos(fx).X > 1024 Or SpritePos(fx).Y < 0, SpritePos(fx).ToString())
        Next

        ' Half a second of sway, at 100 and at 25 frames a second.
        Dim fast As Effects = Backdrop(), slow As Effects = Backdrop()
        Dim fastStart As Vector2D = SpritePos(fast), slowStart As Vector2D = SpritePos(slow)
        For i As Integer = 1 To 50
            Threading.Thread.Sleep(10)
            fast.Update()
            If i Mod 4 = 0 Then slow.Update()
        Next
        slow.Update()
        Dim fastSway As Single = SpritePos(fast).Y - fastStart.Y
        Assert.InRange(fastSway, 1, 5)
        Assert.InRange(SpritePos(slow).Y - slowStart.Y, fastSway * 0.8, fastSway * 1.25)
    End Sub

End Class
