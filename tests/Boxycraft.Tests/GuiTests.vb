Imports AdvanceMath

''' <summary>
''' The menus of the whole game. Button centres: main menu Solo (512, 275), Coop (512, 375),
''' Exit (512, 475); level lists Back (140, 705), level 1 (332, 382) and level 2 (532, 382).
''' </summary>
Public Class GuiTests

    ''' <summary>
    ''' Reads GUI's CurrentMenu through the Field helper, given the GUI object as the instance to
    ''' read from instead of the game.
    ''' </summary>
    Private Shared Function CurrentMenu(ByVal game As RunningGame) As GUI.Menu_Enum
        Return game.Field(Of GUI.Menu_Enum)("CurrentMenu", game.Field(Of GUI)("GUI"))
    End Function

    <Fact>
    Public Sub TheIntroPlaysThenTheMainMenuShowsWithItsMusic()
        Using game As New RunningGame()
            ' A new RunningGame is expected to have played the intro slideshow to its end and to
            ' stop on the main menu with the menu music playing.
            Assert.True(game.Field(Of SlideShow)("BoxBoySlide").IsComplete)
            Assert.Equal(GUI.GUI_State.FullMenu, game.Field(Of GUI)("GUI").State)
            Assert.Equal(GUI.Menu_Enum.MainMenu, CurrentMenu(game))
            Assert.True(game.Field(Of SoundFMOD)("Sounds").IsPlaying(game.Field(Of Integer)("Musictrack_Menu")))
        End Using
    End Sub

    <Fact>
    Public Sub ExitButtonEndsTheGame()
        Using game As New RunningGame()
            ' y 325 falls between the Solo and Coop centres, so this click is expected to hit no
            ' button and leave Exiting false.
            game.Click(512, 325)
            Assert.False(game.Field(Of Boolean)("Exiting"))
            Dim menus As GUI = game.Field(Of GUI)("GUI")
            ' Mouse_Pos is set directly and CheckMouse is called with the button state, testing
            ' the press edge without running frames.
            menus.Mouse_Pos = New Vector2D(512, 475)
            Assert.Equal(GUI.ButtonEnum.ExitGame, menus.CheckMouse(True))
            ' Only the press is a click: the button held, then let go, presses nothing.
            Assert.Equal(GUI.ButtonEnum.Blank, menus.CheckMouse(True))
            Assert.Equal(GUI.ButtonEnum.Blank, menus.CheckMouse(False))
            Assert.True(game.Field(Of Boolean)("Exiting"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyALevelTheProfileUnlockedStartsFromItsButton()
        Using game As New RunningGame()
            game.Click(512, 275)
            ' With the profile the game loaded, level 2's button is expected to do nothing:
            ' CurrentLevel stays -1 and the solo list stays open. Level 1's button then starts
            ' level 1 and switches the GUI to the Game state.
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
            ' Back on the solo list and Escape on the coop list must both lead to the main menu.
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
''' Menus, slideshows and fonts made with their editing calls, saved by SaveMenu and loaded back by
''' LoadMenu as the game loads them.
''' </summary>
Public Class MenuFileTests

    ''' <summary>The game's Resources as the working folder, its settings, and a device for textures.</summary>
    Private Shared Function Device(ByRef tman As TextureManager) As DX_Grafix
        ' The working folder is set for the whole process, so relative paths such as Settings.txt
        ' and Graphics\level.png resolve in the Resources folder beside the test assembly. Tests
        ' in this assembly run one at a time.
        Directory.SetCurrentDirectory(Path.Combine(Path.GetDirectoryName(GetType(MenuFileTests).Assembly.Location), "Resources"))
        LoadSettings("Settings.txt")
        tman = New TextureManager()
        Dim grafix As New DX_Grafix(tman)
        grafix.Initialize(IntPtr.Zero, False)
        Return grafix
    End Function

    ''' <summary>A slideshow with one graphic at the screen centre and one slide, given back in slide, that turns it in from above.</summary>
    Private Shared Function ShowWithOneSlide(ByVal grafix As DX_Grafix, ByVal tman As TextureManager, ByVal tex As Integer, ByVal file As String, ByRef slide As SlideShow.Reduced_Animation) As SlideShow
        Dim show As New SlideShow(grafix, tman, New FontRenderer(grafix, tman))
        ' An empty show saved and loaded back holds the screen size AddReducedFrame scales by.
        IO.File.Delete(file)
        ' Path.GetTempFileName already creates the file as an empty one, so it is deleted before
        ' this save and before each later save.
        show.SaveMenu(file)
        show.LoadMenu(file)
        slide.Graphic = show.AddGraphic(New Vector2D(512, 384), tex, 128, 128)
        ReDim slide.Frames(0)
        ' ALVector2D takes the angle first. The path therefore starts above the screen at (512,
        ' −100) with angle 0 and ends at the centre (512, 384) with angle 360, over the frame's 2
        ' s at unchanged scale.
        slide.Frames(0).Points = New Physics2DDotNet.ALVector2D() {New Physics2DDotNet.ALVector2D(0, 512, -100), New Physics2DDotNet.ALVector2D(360, 512, 384)}
        slide.Frames(0).Scaling = New Vector2D() {New Vector2D(1, 1), New Vector2D(1, 1)}
        slide.Frames(0).Time = 2
        slide.Frames(0).Visible = True
        show.AddReducedFrame(slide)
        Return show
    End Function

    <Fact>
    Public Sub SavedMenuAndSlideshowLoadBackWithTheSameButtonsLevelsAndGraphics()
        Dim tman As TextureManager = Nothing
        Dim grafix As DX_Grafix = Device(tman)
        Dim tex As Integer = tman.AddTexture(grafix.Device, "Graphics\level.png")
        Dim file As String = Path.GetTempFileName()

        Dim menu As New LevelMenu(grafix, tman)
        ' The points CheckInput is given after the reload lie at the middle of each box measured
        ' from the given corner: (40 + 100, 680 + 25) = (140, 705) and (300 + 32, 350 + 32) =
        ' (332, 382).
        menu.ButtonAction(menu.AddButton(New Vector2D(40, 680), tex, 200, 50)) = GUI.ButtonEnum.Back
        menu.LevelButton_Level(menu.AddLevelButton(New Vector2D(300, 350), tex, 64, 64)) = 2
        menu.SaveMenu(file)
        menu = New LevelMenu(grafix, tman)
        menu.LoadMenu(file)
        Assert.Equal(GUI.ButtonEnum.Back, menu.ButtonAction(0))
        Assert.Equal(2, menu.LevelButton_Level(0))
        Assert.Equal(GUI.ButtonEnum.Back, menu.CheckInput(New Vector2D(140, 705), True))
        ' A level button answers NewGame. The level it leads to is kept separately in
        ' LevelButton_Level.
        Assert.Equal(GUI.ButtonEnum.NewGame, menu.CheckInput(New Vector2D(332, 382), True))

        ' Nothing is passed for the ByRef slide, so the slide built there is dropped and only the
        ' show is kept.
        Dim show As SlideShow = ShowWithOneSlide(grafix, tman, tex, file, Nothing)
        IO.File.Delete(file)
        show.SaveMenu(file)
        show = New SlideShow(grafix, tman, New FontRenderer(grafix, tman))
        show.LoadMenu(file)
        IO.File.Delete(file)
        Assert.Equal(New Vector2D(512, 384), show.Graphics_Pos(0))
        ' Frame_Point is indexed by slide, frame and point, and point 1 is the end of the path.
        Assert.Equal(New Physics2DDotNet.ALVector2D(360, 512, 384), show.Frame_Point(0, 0, 1))
    End Sub

    <Fact>
    Public Sub SlideCopiesKeepTheirOwnPathsAndTexturesTimesReverseAndADeletedGraphicLeavesWithItsSlide()
        Dim tman As TextureManager = Nothing
        Dim grafix As DX_Grafix = Device(tman)
        Dim tex As Integer = tman.AddTexture(grafix.Device, "Graphics\level.png")
        Dim file As String = Path.GetTempFileName()
        Dim slide As SlideShow.Reduced_Animation
        Dim show As SlideShow = ShowWithOneSlide(grafix, tman, tex, file, slide)

        ' The copy gets index 1. Moving its path down 10 and giving its graphic another texture
        ' must leave slide 0's end point and graphic 0's texture unchanged, so the copy owns both.
        Dim copy As Integer = show.AddSlideCopy(0)
        show.SlideOffsetY(copy, 10)
        show.Frame_Time(copy, 0) = 3
        show.Graphics_Texture(show.Slide_Graphic(copy), 0) = tman.AddTexture(grafix.Device, "Graphics\cursor.png")
        Assert.Equal(New Physics2DDotNet.ALVector2D(360, 512, 384), show.Frame_Point(0, 0, 1))
        Assert.Equal(tex, show.Graphics_Texture(0, 0))
        ' The slide filled by ShowWithOneSlide gets a second, identical frame, and nFrames is its
        ' last index, 1. The new slide gets index 2 and a time of 5.
        ReDim Preserve slide.Frames(1)
        slide.Frames(1) = slide.Frames(0)
        slide.nFrames = 1
        show.Frame_Time(show.AddReducedFrame(slide), 0) = 5
        ' Before reversing, the times are 2, 3 and 5 for slides 0, 1 and 2. Reversing their order
        ' gives 5, 3 and 2.
        show.ReverseTimes()
        Assert.Equal(5.0F, show.Frame_Time(0, 0))
        Assert.Equal(3.0F, show.Frame_Time(copy, 0))
        Assert.Equal(2.0F, show.Frame_Time(2, 0))

        ' Slides 0 and 2 both use graphic 0, so deleting it removes both and leaves only the copy
        ' as slide 0. Slide_Count 0 is its last index, and its end point is 384 + 10 = 394.
        show.DeleteItem(New SlideShow.Pick_Structure With {.Type = SlideShow.Object_Category.Graphic, .CategoryRef = 0})
        IO.File.Delete(file)
        show.SaveMenu(file)
        show = New SlideShow(grafix, tman, New FontRenderer(grafix, tman))
        show.LoadMenu(file)
        IO.File.Delete(file)
        Assert.Equal(0, show.Slide_Count)
        Assert.Equal(New Physics2DDotNet.ALVector2D(360, 512, 394), show.Frame_Point(0, 0, 1))
    End Sub

    <Fact>
    Public Sub MenusPickNoDeletedButtonTurnSlowGraphicsAndAnswerUnpausedWithoutEffects()
        Dim tman As TextureManager = Nothing
        Dim grafix As DX_Grafix = Device(tman)
        Dim tex As Integer = tman.AddTexture(grafix.Device, "Graphics\level.png")
        Dim menu As New GraphicsMenu(grafix, tman)
        Dim box As New MessageBoxMenu(grafix, tman)
        Dim list As New LevelMenu(grafix, tman)
        ' Or evaluates all three, so none of the new menus may start with its effects paused.
        Assert.False(menu.Effects_IsPaused Or box.Effects_IsPaused Or list.Effects_IsPaused)
        menu.ButtonAction(menu.AddButton(New Vector2D(0, 0), tex, 50, 50)) = GUI.ButtonEnum.OK
        box.ButtonAction(box.AddButton(New Vector2D(0, 0), tex, 50, 50)) = GUI.ButtonEnum.OK
        ' A Pick_Structure with no CategoryRef picks item 0, the button just added. Afterwards a
        ' click inside its former 50×50 area must hit nothing.
        menu.DeleteItem(New GraphicsMenu.Pick_Structure With {.Type = GraphicsMenu.Object_Category.Button})
        box.DeleteItem(New MessageBoxMenu.Pick_Structure With {.Type = MessageBoxMenu.Object_Category.Button})
        Assert.Equal(GUI.ButtonEnum.Blank, menu.CheckInput(New Vector2D(25, 25), True))
        Assert.Equal(GUI.ButtonEnum.Blank, box.CheckInput(New Vector2D(25, 25), True))

        ' 20 degrees a second, drawn at about 60 frames a second: a third of a degree a frame.
        Dim turned As Double = HiResTimer.GetTime()
        menu.Graphics_Velocity(menu.AddGraphic(New Vector2D(0, 0), tex, 50, 50)) = 20
        box.Graphics_Velocity(box.AddGraphic(New Vector2D(0, 0), tex, 50, 50)) = 20
        list.Graphics_VelocityA(list.AddGraphic(New Vector2D(0, 0), tex, 50, 50)) = 20
        While HiResTimer.GetTime() < turned + 0.5
            menu.Render()
            box.Render()
            list.Render()
            Threading.Thread.Sleep(16)
        End While
        ' Elapsed seconds times 20 gives the expected angle, about 10 after half a second. The
        ' range lets the drawn angle trail by up to 2 and lead by up to 1.
        turned = 20 * (HiResTimer.GetTime() - turned)
        Assert.InRange(menu.Objects_Array(0).Angle, turned - 2, turned + 1)
        Assert.InRange(box.Objects_Array(0).Angle, turned - 2, turned + 1)
        Assert.InRange(list.Graphics_Angle(0), turned - 2, turned + 1)
    End Sub

    <Fact>
    Public Sub TextWrapsAWordWiderThanItsBoxAndAFontWithIdsPastTheCharacterTableLoads()
        Dim tman As TextureManager = Nothing
        Dim font As New FontRenderer(Device(tman), tman)
        font.LoadFont("fonts\Arial_Black_24.fnt")
        ' The 40-wide box is narrower than the word Boxycraft at size 24. The test only needs this
        ' call, and the font load below, not to throw.
        font.RenderfontRect("Boxycraft rolls on", New Vector2D(0, 0), 40, 100, 24)
        Dim file As String = Path.GetTempFileName()
        ' A minimal BMFont text file: one character whose id lies past the character table, and a
        ' kerning pair that uses it.
        IO.File.WriteAllText(file, "info size=24" & vbLf & "char id=8364 x=0 y=0 width=9 height=9" & vbLf & "kerning first=8364 second=65 amount=-1" & vbLf)
        font.LoadFont(file)
        IO.File.Delete(file)
    End Sub

    ''' <summary>One backdrop sprite (Effects, behind a menu) of a 100×100 texture, swaying down.</summary>
    Private Shared Function Backdrop() As Effects
        ' No device or texture manager is given and nothing is rendered. Setting both wave speeds
        ' to 0.5 keeps the sway rate of every backdrop equal, so two instances can be compared.
        Backdrop = New Effects(Nothing, Nothing, New Camera())
        Backdrop.ScreenWidth = 1024 : Backdrop.ScreenHeight = 768
        Backdrop.WaveDirection = New Physics2DDotNet.ALVector2D(0, 0, 40)
        Backdrop.WaveSpeedMin = 0.5 : Backdrop.WaveSpeedMax = 0.5
        Backdrop.AddTexture(0, 100, 100)
        Backdrop.AddGraphics(0)
    End Function

    Private Shared Function SpritePos(ByVal fx As Effects) As Vector2D
        ' Effects keeps its sprites in a private Graphics array. Reflection reads element 0 and
        ' its public Pos field, late-bound through Object.
        Dim sprite As Object = CType(GetType(Effects).GetField("Graphics", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx), Array).GetValue(0)
        Return CType(sprite.GetType().GetField("Pos").GetValue(sprite), Vector2D)
    End Function

    <Fact>
    Public Sub BackdropSpritesComeInFromOffscreenAndSwayAlikeAtAnyFrameRate()
        ' Moving left and down, a recycled sprite starts beyond the right or the top edge.
        Dim fx As Effects = Backdrop()
        ' Y grows downward, so moving left and down, each of the 20 resets must place the sprite
        ' past the right edge or above the top. The failure message shows the position.
        fx.Direction = New Vector2D(-30, 20)
        For i As Integer = 1 To 20
            fx.ResetGraphic(0)
            Assert.True(SpritePos(fx).X > 1024 Or SpritePos(fx).Y < 0, SpritePos(fx).ToString())
        Next

        ' Half a second of sway, at 100 and at 25 frames a second.
        Dim fast As Effects = Backdrop(), slow As Effects = Backdrop()
        Dim fastStart As Vector2D = SpritePos(fast), slowStart As Vector2D = SpritePos(slow)
        ' fast updates after each 10 ms sleep, about 100 times a second. slow updates on every
        ' fourth pass, 12 times in the loop and once more after it, so both end at the same
        ' moment.
        For i As Integer = 1 To 50
            Threading.Thread.Sleep(10)
            fast.Update()
            If i Mod 4 = 0 Then slow.Update()
        Next
        slow.Update()
        Dim fastSway As Single = SpritePos(fast).Y - fastStart.Y
        Assert.InRange(fastSway, 1, 5)
        ' Over the same time, the two sways must match within a factor of 0.8 to 1.25 whatever the
        ' update rate.
        Assert.InRange(SpritePos(slow).Y - slowStart.Y, fastSway * 0.8, fastSway * 1.25)
    End Sub

End Class
