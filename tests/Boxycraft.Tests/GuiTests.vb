Imports AdvanceMath

''' <summary>
''' Menu-button dispatch through GUI, with the shipped menus and level lists set up as
''' GameEngine.Initialize does. Button centres: main menu Solo (512, 275), Coop (512, 375),
''' Exit (512, 475); level lists Back (140, 705) and level 1 (332, 382).
''' </summary>
Public Class GuiTests

    Private ReadOnly Gui As GUI
    Private Exited As Boolean
    Private Started As New List(Of String)

    Public Sub New()
        Directory.SetCurrentDirectory(Path.Combine(Path.GetDirectoryName(GetType(GuiTests).Assembly.Location), "Resources"))
        LoadSettings("Settings.txt")
        Dim tman As New TextureManager()
        Dim grafix As New DX_Grafix(tman)
        grafix.Initialize(IntPtr.Zero, False)
        Dim fonts As New FontRenderer(grafix, tman)
        fonts.LoadFont("fonts\font.fnt")
        Gui = New GUI(grafix, tman, fonts)
        Gui.AddMainMenu("Menus\MainMenu.mnu")
        Gui.AddLevelSelectMenu1("Menus\newLevelSelect")
        Gui.AddLevelSelectMenu2("Menus\newLevelSelect2")
        Gui.AddGameOverMenu("Menus\gameover.mnu")
        Gui.AddPauseMenu("Menus\PauseMenu.mnu")
        Gui.AddLevelCompleteMenu("Menus\LevelComplete.mnu")
        Gui.ShowMenu(GUI.Menu_Enum.MainMenu)
        LoadLevels1("levellistsolo.txt")
        LoadLevels2("levellistcoop.txt")
        LoadProfile("Profile.txt")
        AddHandler Gui.OnExitGame, Sub() Exited = True
        AddHandler Gui.OnNewGame, Sub(coop As Boolean, level As Integer) Started.Add(String.Format("{0} {1}", coop, level))
    End Sub

    ''' <summary>A press and release at (x, y), then two frames, in which a fade ends.</summary>
    Private Sub Click(ByVal x As Single, ByVal y As Single)
        Gui.Mouse_Pos = New Vector2D(x, y)
        Gui.CheckMouse(True)
        Gui.CheckMouse(False)
        Gui.Render()
        Gui.Render()
    End Sub

    <Fact>
    Public Sub ExitButtonEndsTheGame()
        Click(512, 325)
        Assert.False(Exited)
        Click(512, 475)
        Assert.True(Exited)
    End Sub

    <Fact>
    Public Sub SoloAndCoopOpenTheirListsWhoseLevelsStartThatGame()
        Click(512, 275)
        Click(332, 382)
        Assert.Equal(New String() {"False 1"}, Started)
        Assert.Equal(GUI.GUI_State.Game, Gui.State)

        Gui.ShowMenu(GUI.Menu_Enum.MainMenu)
        Gui.Render() : Gui.Render()
        Click(512, 375)
        Click(332, 382)
        Assert.Equal(New String() {"False 1", "True 1"}, Started)
    End Sub

    <Fact>
    Public Sub BackAndEscapeLeaveAListForTheMainMenu()
        Click(512, 275)
        Click(140, 705)
        Click(512, 475)
        Assert.True(Exited)

        Exited = False
        Click(512, 375)
        Gui.Sendkey_Escape()
        Gui.Render() : Gui.Render()
        Click(512, 475)
        Assert.True(Exited)
    End Sub

End Class
