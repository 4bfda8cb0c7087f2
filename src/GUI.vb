' Runs the game's menu layer: it loads each menu screen from a file, draws whichever one the
' current state selects, and turns mouse and Escape input into button results, screen changes and
' the OnNewGame, OnExitGame and OnRestartGame events. Changes to full-screen menus or to the game
' go through a fade-out and fade-in, and input is ignored until both finish. The target screen is
' only applied inside Render, once the fade-out completes, so Render must keep being called for a
' screen change to happen. Pause, game-over and level-complete menus switch at once without
' fading. The message box is an overlay that sits apart from the current screen and takes input
' first.
Option Explicit On
Imports AdvanceMath

Public Class GUI

    Private TMan As TextureManager
    Private Grafix As DX_Grafix
    Private FMan As FontRenderer

    ''' <summary>
    ''' Fade-out plays before a screen change and fade-in plays after it; Render applies the change
    ''' between them.
    ''' </summary>
    Private FadeInShow As SlideShow
    Private FadeOutShow As SlideShow

    ''' <summary>
    ''' Goes None, then FadingOut, then FadingIn, then back to None. Mouse clicks, mouse moves and
    ''' Escape are ignored unless this is None.
    ''' </summary>
    Private FadingState As Enum_Fading_State

    ''' <summary>
    ''' Hold the requested screen during the fade-out; Render copies them into CurrentMenu and
    ''' GUIState when the fade-out completes.
    ''' </summary>
    Private FadeToMenu As Menu_Enum
    Private FadeToState As GUI_State

    Private Structure Menu_Structure
        Dim Menu As GraphicsMenu
        Dim Level As Integer
    End Structure
    Private MainMenu As Menu_Structure

    ''' <summary>
    ''' Menu1 serves the solo level list and Menu2 the coop list; CheckMouse passes False or True as
    ''' the coop flag of OnNewGame depending on which one was clicked.
    ''' </summary>
    Private LevelSelectMenu1 As LevelMenu
    Private LevelSelectMenu2 As LevelMenu

    ''' <summary>
    ''' The message box is tracked apart from GUIState, so it can show over any screen, and it gets
    ''' clicks before the current menu.
    ''' </summary>
    Private MessageVisible As Boolean
    Private MessageMenu As MessageBoxMenu
    Private PauseMenu As MessageBoxMenu
    Private GameOverMenu As MessageBoxMenu
    Private LevelCompleteMenu As MessageBoxMenu

    Private LastState As GUI_State
    Private CurrentMenu As Menu_Enum
    ''' <summary>
    ''' Game draws no menu, FullMenu draws the main or level-select screen, and PartialMenu draws
    ''' the pause, game-over or level-complete box.
    ''' </summary>
    Private GUIState As GUI_State

    ''' <summary>
    ''' Cursor trail of six positions: index 0 is the current position and higher indices are older
    ''' ones, shifted along on every move.
    ''' </summary>
    Private MouseP() As Vector2D
    Private MouseTex As Integer
    ''' <summary>
    ''' Time of the last cursor update, read by RenderMouse to tell when the cursor has stopped
    ''' moving.
    ''' </summary>
    Private MouseLTime As Single
    ''' <summary>
    ''' Button state from the previous CheckMouse call, used so that holding the button down counts
    ''' as a single click.
    ''' </summary>
    Private MouseLastStateDown As Boolean

    Public Event OnNewGame(ByVal coop As Boolean, ByVal level As Integer)
    Public Event OnExitGame()
    Public Event OnRestartGame()

    ''' <summary>
    ''' The GUI opens on the main menu with no fade. The fade shows have no slides, so they
    ''' complete at once and screens switch instantly.
    ''' </summary>
    Public Sub New(ByRef graf As DX_Grafix, ByRef tex As TextureManager, ByRef FontMan As FontRenderer)
        Grafix = graf
        TMan = tex
        FMan = FontMan
        ReDim MouseP(5)
        MouseTex = TMan.AddTexture(Grafix.Device, "Graphics\cursor.png")
        FadeInShow = New SlideShow(Grafix, TMan, FMan)
        FadeOutShow = New SlideShow(Grafix, TMan, FMan)
        FadingState = Enum_Fading_State.None
        ' The menu objects are not created here, so the Add methods must run before the first
        ' Render or mouse call; the starting main menu needs AddMainMenu first.
        GUIState = GUI_State.FullMenu
        CurrentMenu = Menu_Enum.MainMenu
    End Sub
    
    ''' <summary>
    ''' Builds and loads the main menu from the given file. Any earlier main menu is replaced.
    ''' </summary>
    Public Sub AddMainMenu(ByVal path As String)
        Console.WriteLine("GUI.AddMainMenu : {0}", path)
        MainMenu.Menu = New GraphicsMenu(Grafix, TMan)
        MainMenu.Menu.LoadMenu(path)
        MainMenu.Level = 0
    End Sub

    Public Sub AddMessageMenu(ByVal path As String)
        Console.WriteLine("GUI.AddMessageMenu : {0}", path)
        MessageMenu = New MessageBoxMenu(Grafix, TMan)
        MessageMenu.LoadMenu(path)
    End Sub

    Public Sub AddLevelCompleteMenu(ByVal path As String)
        Console.WriteLine("GUI.AddLevelCompleteMenu : {0}", path)
        LevelCompleteMenu = New MessageBoxMenu(Grafix, TMan)
        LevelCompleteMenu.LoadMenu(path)
    End Sub

    Public Sub AddPauseMenu(ByVal path As String)
        Console.WriteLine("GUI.AddPauseMenu : {0}", path)
        PauseMenu = New MessageBoxMenu(Grafix, TMan)
        PauseMenu.LoadMenu(path)
    End Sub


    ''' <summary>
    ''' The list index, 0 here and 1 in AddLevelSelectMenu2, tells the two level-select menus apart.
    ''' </summary>
    Public Sub AddLevelSelectMenu1(ByVal path As String)
        Console.WriteLine("GUI.AddLevelSelectMenu : {0}", path)
        LevelSelectMenu1 = New LevelMenu(Grafix, TMan)
        LevelSelectMenu1.LoadMenu(path)
        LevelSelectMenu1.iLevelList = 0
    End Sub

    Public Sub AddLevelSelectMenu2(ByVal path As String)
        Console.WriteLine("GUI.AddLevelSelectMenu : {0}", path)
        LevelSelectMenu2 = New LevelMenu(Grafix, TMan)
        LevelSelectMenu2.LoadMenu(path)
        LevelSelectMenu2.iLevelList = 1
    End Sub

    Public Sub AddGameOverMenu(ByVal path As String)
        Console.WriteLine("GUI.AddGameOverMenu : {0}", path)
        GameOverMenu = New MessageBoxMenu(Grafix, TMan)
        GameOverMenu.LoadMenu(path)
    End Sub

    Public Sub ShowMenu(ByVal Menu As Menu_Enum)
        ' With Or, this fades whenever the GUI is not already in full-menu state or a different
        ' menu is asked for. Asking for the menu already on screen changes nothing and starts no
        ' fade.
        If GUIState <> GUI_State.FullMenu Or CurrentMenu <> Menu Then
            Me.FadeToMenu = Menu
            FadeToState = GUI_State.FullMenu
            FadingState = Enum_Fading_State.FadingOut
            FadeOutShow.ResetSlides()
            FadeOutShow.StartAnim()
        Else
            GUIState = GUI_State.FullMenu
            CurrentMenu = Menu
        End If
        ' Puts every trail point at the screen centre, so the cursor appears there with no trail
        ' left over from before.
        For i As Integer = 0 To 5
            Me.MouseP(i).X = ScreenWidth * 0.5
            Me.MouseP(i).Y = ScreenHeight * 0.5
        Next
    End Sub

    ''' <summary>
    ''' Fades into the game. CurrentMenu becomes PauseMenu when the fade completes, so mouse moves
    ''' during play still run the pause menu's hover checks even though nothing is drawn.
    ''' </summary>
    Public Sub ShowGame()
        Me.FadeToMenu = Menu_Enum.PauseMenu
        FadeToState = GUI_State.Game
        FadingState = Enum_Fading_State.FadingOut
        FadeOutShow.ResetSlides()
        FadeOutShow.StartAnim()
    End Sub

    ''' <summary>
    ''' Switches at once without a fade. The same is true of the game-over and level-complete
    ''' methods below.
    ''' </summary>
    Public Sub ShowPauseMenu()
        Me.GUIState = GUI_State.PartialMenu
        Me.CurrentMenu = Menu_Enum.PauseMenu
    End Sub

    Public Sub ShowGameOverMenu()
        Me.GUIState = GUI_State.PartialMenu
        Me.CurrentMenu = Menu_Enum.GameOver
    End Sub

    Public Sub ShowLevelCompleteMenu()
        Me.GUIState = GUI_State.PartialMenu
        Me.CurrentMenu = Menu_Enum.LevelComplete
    End Sub

    ''' <summary>
    ''' MessageMenu must already be loaded through AddMessageMenu. The message stays visible until
    ''' HideMessage runs.
    ''' </summary>
    Public Sub ShowMessage(ByVal Text As String)
        Me.MessageMenu.TextBox_Text = Text
        Me.MessageVisible = True
    End Sub

    ''' <summary>
    ''' Besides hiding the box, this puts the GUI straight into Game state without a fade, whatever
    ''' screen was showing.
    ''' </summary>
    Public Sub HideMessage()
        Me.MessageVisible = False
        GUIState = GUI_State.Game
    End Sub

    Public Enum Enum_Fading_State As Integer
        None = 0
        FadingIn = 1
        FadingOut = 2
    End Enum

    ''' <summary>
    ''' Values returned by the menus' CheckInput. Blank (-1) is what CheckMouse returns when no
    ''' button was hit or no click happened.
    ''' </summary>
    Public Enum ButtonEnum As Integer
        Blank = -1
        NewGame = 0
        LevelSelect = 1
        ExitGame = 2
        OK = 3
        Back = 4
        RestartGame = 5
        LevelSelectSolo = 6
        LevelSelectCoop = 7
    End Enum

    Public Enum GUI_State As Integer
        Game = 0
        FullMenu = 1
        PartialMenu = 2
    End Enum

    Public Enum Menu_Enum As Integer
        MainMenu = 0
        LevelSelect = 1
        LevelComplete = 2
        PauseMenu = 3
        GameOver = 4
        LevelSelectSolo = 5
        LevelSelectCoop = 6
    End Enum

    Public ReadOnly Property Message_Visible() As Boolean
        Get
            Return Me.MessageVisible
        End Get
    End Property

    ''' <summary>
    ''' Relative cursor move. Shifts the trail, adds the delta, clamps the result to the screen and
    ''' lets the active menu update its hover highlight.
    ''' </summary>
    Public Sub MouseMove(ByVal x As Single, ByVal y As Single)
        If FadingState = Enum_Fading_State.None Then
            ' Shifts from the end down, so each slot takes its neighbour's old value before that
            ' neighbour is overwritten.
            For i As Integer = 5 To 1 Step -1
                Me.MouseP(i) = Me.MouseP(i - 1)
            Next
            Me.MouseP(0).X += x
            Me.MouseP(0).Y += y
            ' Clamped to the range 0..ScreenWidth and 0..ScreenHeight inclusive. For example, X =
            ' 10 moved by -25 ends at 0, not -15.
            If MouseP(0).X <= 0 Then : MouseP(0).X = 0 : End If
            If MouseP(0).Y <= 0 Then : MouseP(0).Y = 0 : End If
            If MouseP(0).X >= ScreenWidth Then : MouseP(0).X = ScreenWidth : End If
            If MouseP(0).Y >= ScreenHeight Then : MouseP(0).Y = ScreenHeight : End If
            ' Passing False asks the menu to do hover only, not a click. The message box check
            ' runs as well as the current menu's check, so both can react to the same move.
            If Me.CurrentMenu = Menu_Enum.LevelSelectSolo Then
                LevelSelectMenu1.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.LevelSelectCoop Then
                LevelSelectMenu2.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.MainMenu Then
                MainMenu.Menu.CheckInput(Me.MouseP(0), False)
            End If
            If Me.MessageVisible Then
                MessageMenu.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.PauseMenu Then
                PauseMenu.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.LevelComplete Then
                LevelCompleteMenu.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.GameOver Then
                GameOverMenu.CheckInput(Me.MouseP(0), False)
            End If
        End If
        ' Updated even while fading, which keeps RenderMouse from sending idle moves at that time.
        Me.MouseLTime = CSng(HiResTimer.GetTime)
    End Sub

    ''' <summary>
    ''' Turns a mouse press into a button result and acts on it: it switches screens, starts games
    ''' or raises events, and then returns the button so the caller can react too.
    ''' </summary>
    Public Function CheckMouse(ByVal MouseDown As Boolean) As ButtonEnum
        Dim a As ButtonEnum = ButtonEnum.Blank
        If FadingState = Enum_Fading_State.None Then
            ' Acts only on the press edge. Down after down does nothing, so a held button gives
            ' exactly one click.
            If MouseDown And Not MouseLastStateDown Then
                Me.MouseLastStateDown = MouseDown
                ' A visible message box takes the whole click, and the menu under it never sees
                ' it.
                If MessageVisible Then
                    Return MessageMenu.CheckInput(MouseP(0), MouseDown)
                End If

                If Me.GUIState = GUI_State.FullMenu Then
                    If CurrentMenu = Menu_Enum.MainMenu Then
                        a = MainMenu.Menu.CheckInput(Me.MouseP(0), True)
                        If a = ButtonEnum.LevelSelectSolo Then
                            ShowMenu(Menu_Enum.LevelSelectSolo)
                        End If
                        If a = ButtonEnum.LevelSelectCoop Then
                            ShowMenu(Menu_Enum.LevelSelectCoop)
                        End If

                        If a = ButtonEnum.ExitGame Then
                            RaiseEvent OnExitGame()
                        End If
                        Return a
                    End If
                    If CurrentMenu = Menu_Enum.LevelSelectSolo Then
                        a = LevelSelectMenu1.CheckInput(MouseP(0), True)
                        If a = ButtonEnum.Back Then
                            ShowMenu(Menu_Enum.MainMenu)
                        ElseIf a = ButtonEnum.NewGame Then
                            ShowGame()
                            ' ShowGame only starts the fade, so the handler runs while GUIState is
                            ' still FullMenu. The level number comes from the list's CurrentLevel
                            ' at the moment of the click.
                            RaiseEvent OnNewGame(False, LevelSelectMenu1.CurrentLevel)
                        End If
                        Return a
                    End If
                    If CurrentMenu = Menu_Enum.LevelSelectCoop Then
                        a = LevelSelectMenu2.CheckInput(MouseP(0), True)
                        If a = ButtonEnum.Back Then
                            ShowMenu(Menu_Enum.MainMenu)
                        ElseIf a = ButtonEnum.NewGame Then
                            ShowGame()
                            RaiseEvent OnNewGame(True, LevelSelectMenu2.CurrentLevel)
                        End If
                        Return a
                    End If
                ElseIf Me.GUIState = GUI_State.PartialMenu Then
                    If Me.CurrentMenu = Menu_Enum.PauseMenu Then
                        a = PauseMenu.CheckInput(MouseP(0), True)
                    ElseIf CurrentMenu = Menu_Enum.GameOver Then
                        a = GameOverMenu.CheckInput(MouseP(0), True)
                    ElseIf CurrentMenu = Menu_Enum.LevelComplete Then
                        a = LevelCompleteMenu.CheckInput(MouseP(0), True)
                    End If
                    ' OK closes the partial menu at once, with no fade.
                    If a = ButtonEnum.OK Then
                        GUIState = GUI_State.Game
                    End If
                    ' Restart fades back into the game and raises OnRestartGame right away, before
                    ' the fade ends.
                    If a = ButtonEnum.RestartGame Then
                        ShowGame()
                        RaiseEvent OnRestartGame()
                    End If
                    If a = ButtonEnum.Back Then
                        ' Back and LevelSelect lead to the coop or solo list, chosen by b2Player.
                        If b2Player Then
                            ShowMenu(Menu_Enum.LevelSelectCoop)
                        Else
                            ShowMenu(Menu_Enum.LevelSelectSolo)
                        End If
                    End If

                    If a = ButtonEnum.LevelSelect Then
                        If b2Player Then
                            ShowMenu(Menu_Enum.LevelSelectCoop)
                        Else
                            ShowMenu(Menu_Enum.LevelSelectSolo)
                        End If
                    End If
                    Return a
                End If
            End If
        End If
        ' Reached on every path that does not return early, including during fades, so a press
        ' made during a fade and still held afterwards is not counted as a new click.
        Me.MouseLastStateDown = MouseDown
        Return a
    End Function

    ''' <summary>
    ''' Escape does nothing while fading. Otherwise it closes the message box first, then pauses the
    ''' game, leaves level select for the main menu, or closes the pause menu.
    ''' </summary>
    Public Sub Sendkey_Escape()
        If FadingState = Enum_Fading_State.None Then
            If MessageVisible Then
                HideMessage()
            ElseIf Me.GUIState = GUI_State.Game Then
                ShowPauseMenu()
            ElseIf Me.GUIState = GUI_State.FullMenu Then
                ' Escape on the main menu does nothing; leaving the game goes only through the
                ' ExitGame button.
                If CurrentMenu = Menu_Enum.MainMenu Then

                ElseIf CurrentMenu = Menu_Enum.LevelSelectSolo Or CurrentMenu = Menu_Enum.LevelSelectCoop Then
                    ShowMenu(Menu_Enum.MainMenu)
                Else

                End If
            ElseIf Me.GUIState = GUI_State.PartialMenu Then
                ' Only the pause menu closes on Escape; the game-over and level-complete menus
                ' need a button.
                If CurrentMenu = Menu_Enum.PauseMenu Then
                    GUIState = GUI_State.Game
                Else

                End If
            Else

            End If
        Else

        End If
    End Sub

    ''' <summary>
    ''' Draws in layers: the current menu, then the message box, then the fade overlay, then the
    ''' cursor when no fade is running. It also moves the fade through its stages.
    ''' </summary>
    Public Sub Render()
        If GUIState = GUI_State.FullMenu Then
            If CurrentMenu = Menu_Enum.MainMenu Then
                MainMenu.Menu.Render()
            End If
            If CurrentMenu = Menu_Enum.LevelSelectSolo Then
                LevelSelectMenu1.Render()
            End If
            If CurrentMenu = Menu_Enum.LevelSelectCoop Then
                LevelSelectMenu2.Render()
            End If
        ElseIf GUIState = GUI_State.PartialMenu Then
            If Me.CurrentMenu = Menu_Enum.PauseMenu Then
                PauseMenu.Render()
            End If
            If CurrentMenu = Menu_Enum.LevelComplete Then
                LevelCompleteMenu.Render()
            End If
            If CurrentMenu = Menu_Enum.GameOver Then
                GameOverMenu.Render()
            End If
        End If
        ' Drawn after the menu so that it appears on top of it.
        If MessageVisible Then
            MessageMenu.Render()
        End If

        If FadingState = Enum_Fading_State.FadingOut Then
            ' The screen swap happens here, at the moment the fade-out completes, and the fade-in
            ' starts on the same frame.
            If FadeOutShow.IsComplete Then
                GUIState = FadeToState
                Me.CurrentMenu = FadeToMenu
                FadeOutShow.StopAnim()
                FadingState = Enum_Fading_State.FadingIn
                FadeInShow.ResetSlides()
                FadeInShow.StartAnim()
            End If
            ' Update and Render still run on the frame the show completes, after the state check
            ' above.
            FadeOutShow.Update()
            FadeOutShow.Render()
        ElseIf Me.FadingState = Enum_Fading_State.FadingIn Then
            If FadeInShow.IsComplete Then
                FadingState = Enum_Fading_State.None
                FadeInShow.StopAnim()
            End If
            FadeInShow.Update()
            FadeInShow.Render()
        End If
      
        ' The cursor is hidden during fades, matching the input block.
        If FadingState = Enum_Fading_State.None Then
            RenderMouse()
        End If
    End Sub

    Private Sub RenderMouse()
        ' If the cursor has not moved for 0.05 by HiResTimer, a zero move shifts the trail each
        ' frame, so the trail shrinks back onto the cursor once it stops.
        If HiResTimer.GetTime - Me.MouseLTime >= 0.05 Then
            Me.MouseMove(0, 0)
        End If
        Dim w, h As Integer
        ' Drawn oldest first, so the newest and largest image ends up on top.
        For t As Integer = 5 To 0 Step -1
            ' Size grows from 16 at t = 5 to 32 at t = 0: t = 5 gives 5/10*32 = 16, t = 4 gives
            ' 19.2, rounded to 19, and t = 0 gives 10/10*32 = 32.
            w = CInt(((5 - t) + 5) / 10 * 32)
            h = CInt(((5 - t) + 5) / 10 * 32)
            Grafix.DrawTexturedBoxCentered(Me.MouseP(t), w, h, MouseTex, True)
        Next
    End Sub

    Public ReadOnly Property State() As GUI_State
        Get
            Return Me.GUIState
        End Get
    End Property

    ''' <summary>
    ''' Reads or sets the cursor position in absolute screen coordinates. The setter goes through
    ''' the same trail shift, clamping and hover checks as MouseMove.
    ''' </summary>
    Public Property Mouse_Pos() As Vector2D
        Get
            Return Me.MouseP(0)
        End Get
        Set(ByVal value As Vector2D)
            ' Unlike MouseMove, there is no fade check here, so setting the position works and
            ' updates hover even during a fade.
            For i As Integer = 5 To 1 Step -1
                Me.MouseP(i) = Me.MouseP(i - 1)
            Next
            Me.MouseP(0) = value
            If MouseP(0).X <= 0 Then : MouseP(0).X = 0 : End If
            If MouseP(0).Y <= 0 Then : MouseP(0).Y = 0 : End If
            If MouseP(0).X >= ScreenWidth Then : MouseP(0).X = ScreenWidth : End If
            If MouseP(0).Y >= ScreenHeight Then : MouseP(0).Y = ScreenHeight : End If
            If Me.CurrentMenu = Menu_Enum.LevelSelectSolo Then
                LevelSelectMenu1.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.LevelSelectCoop Then
                LevelSelectMenu2.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.MainMenu Then
                MainMenu.Menu.CheckInput(Me.MouseP(0), False)
            End If
            If Me.MessageVisible Then
                MessageMenu.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.PauseMenu Then
                PauseMenu.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.LevelComplete Then
                LevelCompleteMenu.CheckInput(Me.MouseP(0), False)
            End If
            If Me.CurrentMenu = Menu_Enum.GameOver Then
                GameOverMenu.CheckInput(Me.MouseP(0), False)
            End If
            Me.MouseLTime = CSng(HiResTimer.GetTime)
        End Set
    End Property


    ''' <summary>
    ''' Lets the caller tell when a screen change is still in progress.
    ''' </summary>
    Public ReadOnly Property Fading_State() As Enum_Fading_State
        Get
            Return Me.FadingState
        End Get
    End Property
End Class
