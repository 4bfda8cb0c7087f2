' Hosts the game in a Windows Forms window and drives it from one idle-time loop. The constructor
' sends console output to a log file, loads settings, and creates the texture manager, graphics
' device, fonts, intro slideshows and input devices in dependency order. It then hooks
' Application.Idle and calls Initialize, which builds sound, camera, menus, level lists and the
' profile. OnApplicationIdle keeps calling UpdateGame while no window messages are waiting;
' UpdateGame is a state machine over the intro, menus, level loading and fade-in, play, and the
' level-complete screen. GUI, level and player events come back through handlers, and the shared
' Exiting flag sends every failure or quit request to ExitGame.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Physics2DDotNet
Imports Physics2DDotNet.Joints
Imports AdvanceMath
''' <summary>
''' The form is both the render target for the graphics device and the owner of the keyboard and
''' mouse devices, so it must be shown and focused before the idle loop starts.
''' </summary>
Public Class GameEngine
    Inherits System.Windows.Forms.Form

    'Variables
	Private m_deltaTime As Double
    ''' <summary>
    ''' Keyboard and mouse are created in ConfigureInputDevices and polled once per frame by
    ''' CheckForInput or CheckForInputGUI. They are disposed from both ExitGame and
    ''' OnDeviceDisposing.
    ''' </summary>
    Private m_keyboard As Keyboard
    Private m_mouse As Mouse

    ''' <summary>
    ''' Shared shutdown flag. Any failure or quit request sets it, and the idle loop then calls
    ''' ExitGame. FormClosing cancels a close while this is False, so shutdown always goes through
    ''' ExitGame.
    ''' </summary>
    Private Exiting As Boolean = False

    ''' <summary>
    ''' Created first and passed to the graphics device, font renderer, slideshows, GUI, level and
    ''' players, so they all draw from the same texture ids.
    ''' </summary>
    Private TMan As TextureManager
    Private Player1 As Player
    Private Player2 As Player
    ''' <summary>
    ''' Created on the first NewGame and then reused: later games call Clear instead of building a
    ''' new one.
    ''' </summary>
    Private MyLevel As Level_Editor
    Private Camera As Camera
    ''' <summary>
    ''' Physics is also created on the first NewGame and reset on later ones. It keeps running when
    ''' paused, so checks such as PEngine.Running decide whether Pause or Unpause is called.
    ''' </summary>
    Private PEngine As Physics
    Private Grafix As DX_Grafix
    Private lcSlide As SlideShow

    Private Sounds As SoundFMOD

    Private GUI As GUI
    Private FPSCalc As FrameRate
    Private Fontman As FontRenderer

    ''' <summary>
    ''' Set to CTime on the frame the fade-in ends and MyLevel.StartGame is called.
    ''' </summary>
    Private CounterStartTime As Single
    ''' <summary>
    ''' Seconds of play in the current attempt. It grows by CTime - LTime only while the level is
    ''' running and no GUI fade is active. NewGame and ResetLevel clear it, and OnLevelComplete uses
    ''' it as the level time.
    ''' </summary>
    Private Counter As Single
    ''' <summary>
    ''' LTime is set to CTime at the end of each UpdateGame, so CTime - LTime on the next frame is
    ''' that frame's duration.
    ''' </summary>
    Private LTime As Single
    Private CTime As Single

    ''' <summary>
    ''' Time of the last accepted Escape or P press, or of the last game message shown. It debounces
    ''' input: Escape and the message OK button need 1 second since this time, while P needs 0.2
    ''' seconds.
    ''' </summary>
    Private KeyDownTime As Single
    ''' <summary>True while the physics is paused by the P key.</summary>
    Private bKeyPaused As Boolean

    ''' <summary>
    ''' Player 1's Backspace hold-to-respawn countdown. Time accumulates seconds inside the current
    ''' step, LTime is the timer value at the last poll, and SecondsCount is the digit shown,
    ''' counting down from 3.
    ''' </summary>
    Private ResetButton1Time As Single
    Private ResetButton1LTime As Single
    Private ResetButton1SecondsCount As Single
    ''' <summary>
    ''' Player 2's R hold-to-respawn state. Time accumulates held seconds until it passes 3.
    ''' </summary>
    Private ResetButton2Time As Single
    Private ResetButton2LTime As Single
    Private ResetButton2SecondsCount As Single

    ''' <summary>
    ''' True while the reset key is held and its countdown is running. RenderGame draws the
    ''' countdown digit above the player only while this is set.
    ''' </summary>
    Private ResetButton1Down As Boolean
    Private ResetButton2Down As Boolean

    ''' <summary>
    ''' Texture used for the loading screen and the fade-in. NewGame picks LoadingScreenTex1 for
    ''' solo or LoadingScreenTex2 for co-op.
    ''' </summary>
    Private LoadingScreenTex As Integer
    Private LoadingScreenTex1 As Integer
    Private LoadingScreenTex2 As Integer

    ''' <summary>
    ''' A value of -1 means the finished level load has not been seen yet. The first frame that sees
    ''' it records CTime here and creates or resets the players, exactly once per load.
    ''' </summary>
    Private FadeStartTime As Single
    ''' <summary>
    ''' Fade ramp from 0 up to about 255. The loading screen is drawn with alpha 255 - FadeVal, so
    ''' it starts opaque and clears.
    ''' </summary>
    Private FadeVal As Single

    ''' <summary>
    ''' These texture ids and pixel sizes are filled when a level is completed. The sizes are passed
    ''' to DrawFontToTexture together with each text, then copied into lcSlide's width and height
    ''' slots.
    ''' </summary>
    Private TimeTex As Integer
    Private TimeTakenTex As Integer

    Private TimetexWidth As Integer
    Private Timetexheight As Integer
    Private Timetakentexwidth As Integer
    Private Timetakentexheight As Integer

    Private CrystalsCollectedTex As Integer
    Private CrystalsCollectedNumberTex As Integer

    Private CrystalsCollectedTexWidth As Integer
    Private CrystalsCollectedTexheight As Integer
    Private CrystalsCollectedNumberTexwidth As Integer
    Private CrystalsCollectedNumberTexheight As Integer

    Private TotalCrystalsTex As Integer
    Private TotalCrystalsNumberTex As Integer

    Private TotalCrystalsTexWidth As Integer
    Private TotalCrystalsTexheight As Integer
    Private TotalCrystalsNumberTexwidth As Integer
    Private TotalCrystalsNumberTexheight As Integer

    ''' <summary>
    ''' Intro animation that UpdateGame plays until bStarted is set.
    ''' </summary>
    Private BoxBoySlide As SlideShow
    ''' <summary>
    ''' Supplies the offset, angle and scale animation for the reset countdown digit drawn over a
    ''' player.
    ''' </summary>
    Private CountdownSlide As SlideShow

    ''' <summary>
    ''' Mouse button state from the previous poll. It separates the first frame of a press (a click)
    ''' from the following frames of a hold.
    ''' </summary>
    Private MouseLastDownState As Boolean

    Private MouseJoint As FixedHingeJoint

    Private Grabbing As Boolean = False

    ''' <summary>
    ''' One-based number of the level being played, so the level list index is CurrentLevel - 1. It
    ''' stays -1 until the first game starts.
    ''' </summary>
    Private CurrentLevel As Integer = -1
    Private ResetAtCheckPoint As Boolean = False

    ''' <summary>
    ''' Sound handles returned by Sounds.AddSound. They are used as keys for Play, Pause, IsPlaying
    ''' and SetVolume.
    ''' </summary>
    Private ResetSound As Integer

    Private Musictrack_Menu As Integer
    ''' <summary>
    ''' NewGame sets this to one of the two game tracks, chosen at random for each new game.
    ''' </summary>
    Private Musictrack_Game As Integer
    Private Musictrack_Game1 As Integer
    Private Musictrack_Game2 As Integer

    Private CheerSound As Integer
    ''' <summary>
    ''' Console output goes to this writer. AutoFlush writes each log line straight to the file, so
    ''' the log is complete even if the process ends abruptly.
    ''' </summary>
    Private SWConsole As StreamWriter

    ''' <summary>
    ''' Becomes True only after Initialize has loaded menus, level lists and the profile. The intro
    ''' animation cannot hand over to the game until then.
    ''' </summary>
    Private bInitialised As Boolean
    ''' <summary>
    ''' True once the intro animation has finished and bInitialised was set. UpdateGame and the
    ''' mouse-move handler do nothing game-related before this.
    ''' </summary>
    Private bStarted As Boolean
#Region "Constructor"

    ''' <summary>
    ''' Setup order matters. Logging comes first. Settings must load before the client size is set
    ''' and the device is created. The texture manager must exist before the device, and the device
    ''' before fonts and slideshows. Input devices must exist before the window is shown.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        bInitialised = False
        bStarted = False

        Try
            ' The relative path opens the log in the working directory at startup, before it is
            ' switched to the Resources folder below.
            SWConsole = New StreamWriter("Console.txt")

            SWConsole.AutoFlush = True

            System.Console.SetOut(SWConsole)
            'Initialise some components 
            InitializeComponent()

            'Set settings
            Windowed = False
            HideMouse = True
            b2Player = False

            'Set window properties to default
            If Windowed Then
                Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
            End If

            ' UserPaint with Opaque and AllPaintingInWmPaint stops Windows Forms from erasing the
            ' background, leaving the whole client area to Direct3D.
            Me.SetStyle(System.Windows.Forms.ControlStyles.UserPaint Or _
            System.Windows.Forms.ControlStyles.Opaque Or _
            System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)

            System.Console.WriteLine("Windowed : {0}", Windowed)
            System.Console.WriteLine("Hide Mouse : {0}", HideMouse)

            'set resource path
            System.IO.Directory.SetCurrentDirectory(System.Windows.Forms.Application.StartupPath + "\Resources\")
            ' From here on, every relative path used in this class, such as Settings.txt, fonts,
            ' menus, level lists, Profile.txt and sounds, resolves under the Resources folder next
            ' to the executable.
            ResourcePath = System.IO.Directory.GetCurrentDirectory()
            System.Console.WriteLine("Resource Directory : " + ResourcePath)

            'Default Subdivide Size
            SubDivideSize = 12.0F

            System.Console.WriteLine("Loading  Settings...")
            LoadSettings("Settings.txt")
            System.Console.WriteLine("Done.")

            System.Console.WriteLine("Screensize : {0} , {1}", ScreenWidth, ScreenHeight)
            ' ScreenWidth and ScreenHeight are read after LoadSettings, and the window is sized
            ' before the device is created on its handle.
            Me.ClientSize = New Size(ScreenWidth, ScreenHeight)

            'TextureManager
            System.Console.WriteLine("Initialising Texture Manager...")
            TMan = New TextureManager()
            System.Console.WriteLine("Done.")

            'Initialise  Device 
            System.Console.WriteLine("Initialising Grafix Device...")
            ' The graphics wrapper shares TMan, so textures loaded through it and through TMan use
            ' the same ids.
            Grafix = New DX_Grafix(TMan)
            ConfigureDevice()
            System.Console.WriteLine("Done.")

            'Initialise FontManager
            Fontman = New FontRenderer(Grafix, TMan)
            ' Fonts and the two slideshows need the device, so they are loaded after
            ' ConfigureDevice.
            Fontman.LoadFont("fonts\font.fnt")

            BoxBoySlide = New SlideShow(Grafix, TMan, Fontman)
            BoxBoySlide.LoadMenu("effects\box boy2")

            CountdownSlide = New SlideShow(Grafix, TMan, Fontman)
            CountdownSlide.LoadMenu("effects\count")

            'initialise input devices
            System.Console.WriteLine("Initialising Input Devices...")
            ConfigureInputDevices()
            System.Console.WriteLine("Done.")

            ' ConfigureInputDevices catches its own failure and only sets Exiting. This check
            ' stops startup before the window is shown.
            If Exiting Then
                ExitGame()
                Exit Sub
            End If

            Me.Show()
            Me.Focus()


            ' Called once the window is visible, before the idle loop begins, so the first frame
            ' has a device to draw with.
            Grafix.AttemptRetrieveDevice()

            ' From this point the game loop runs each time the message queue empties; see
            ' OnApplicationIdle.
            AddHandler System.Windows.Forms.Application.Idle, AddressOf OnApplicationIdle

            ' Initialize has its own catch, so a failure there only sets Exiting. The idle loop
            ' then shuts down on its first pass.
            Me.Initialize()

        Catch e As Exception
            ' Any error in constructor setup logs the whole exception and shuts down at once
            ' through ExitGame, without waiting for the idle loop.
            System.Console.WriteLine("{0}", e)
            Exiting = True
            ExitGame()
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Builds everything that is not needed to show the intro animation. bInitialised is cleared
    ''' first and set only after level lists and the profile load. Loading screens, sounds and music
    ''' are loaded after that point. Any exception logs the message and sets Exiting.
    ''' </summary>
    Public Sub Initialize()

        Try

            bInitialised = False

            ' The high-resolution timer starts here. CTime, the fade, the debounce times and the
            ' reset countdowns all read it afterwards.
            HiResTimer.Start()
            System.Console.WriteLine("HiResTimer Started.")
            
            System.Console.WriteLine("Initialise Begun. Time : {0}", HiResTimer.GetTime)

            InitialiseTables()

            'Initialise SoundFMOD
            System.Console.WriteLine("Initialising Sound Manager...")
            Sounds = New SoundFMOD()
            System.Console.WriteLine("Done.")


            Me.Camera = New Camera
            System.Console.WriteLine("--Camera Initialised")

            System.Console.WriteLine("Initialising GUI...")
            Me.GUI = New GUI(Grafix, TMan, Fontman)
            System.Console.WriteLine("Loading Menus...")
            Me.GUI.AddMainMenu("Menus\MainMenu.mnu")
            Me.GUI.AddLevelSelectMenu1("Menus\newLevelSelect")
            Me.GUI.AddLevelSelectMenu2("Menus\newLevelSelect2")
            Me.GUI.AddGameOverMenu("Menus\gameover.mnu")
            Me.GUI.AddPauseMenu("Menus\PauseMenu.mnu")
            Me.GUI.AddLevelCompleteMenu("Menus\LevelComplete.mnu")
            System.Console.WriteLine("Done.")
            ' The GUI starts on the main menu, so UpdateGame enters the full-menu branch once the
            ' intro has finished.
            Me.GUI.ShowMenu(Boxycraft.GUI.Menu_Enum.MainMenu)

            lcSlide = New SlideShow(Grafix, TMan, Fontman)
            lcSlide.LoadMenu("effects\level complete new 2")

            ' These three GUI events are the only path from the menus to starting, restarting or
            ' quitting a game.
            AddHandler GUI.OnNewGame, AddressOf GUI_NewGame
            AddHandler GUI.OnExitGame, AddressOf GUI_ExitGame
            AddHandler GUI.OnRestartGame, AddressOf GUI_RestartGame

            System.Console.WriteLine("Done.")
            
            FPSCalc = New FrameRate


            System.Console.WriteLine("Loading Level List...")
            ' NewGame and OnLevelComplete read Levels(0) for solo levels and Levels(1) for co-op
            ' levels.
            LoadLevels1("levellistsolo.txt")
            LoadLevels2("levellistcoop.txt")
            System.Console.WriteLine("Done")

            System.Console.WriteLine("Loading  Profile...")
            ' SaveProfile writes the same file again each time a level is completed.
            LoadProfile("Profile.txt")
            System.Console.WriteLine("Done.")

            System.Console.WriteLine("Initialise Complete. Time : {0}", HiResTimer.GetTime)

            bInitialised = True

            LoadingScreenTex1 = TMan.AddTexture(Grafix.Device, ("loadingscreens\loading.png"))
            LoadingScreenTex2 = TMan.AddTexture(Grafix.Device, ("loadingscreens\loading 2p.png"))

            ResetSound = Sounds.AddSound(("sounds\twinkle 2.mp3"), False, False)

            Musictrack_Menu = Sounds.AddSound(("music\Soundtracks\Orientation.mp3"), False, True)
            Musictrack_Game1 = Sounds.AddSound(("music\Soundtracks\Station-Ska.mp3"), False, True)
            Musictrack_Game2 = Sounds.AddSound(("music\Soundtracks\stray strumming.mp3"), False, True)

            ' All three music tracks play at volume 0.2.
            Sounds.SetVolume(Musictrack_Game1, 0.2)
            Sounds.SetVolume(Musictrack_Game2, 0.2)
            Sounds.SetVolume(Musictrack_Menu, 0.2)

            CheerSound = Sounds.AddSound(("sounds\Crowd_cheer6.mp3"), False, False)

        Catch e As Exception

            System.Console.WriteLine(e.Message)
            System.Console.WriteLine("Initialise Failed... :(")

            Exiting = True

        End Try

    End Sub

    ''' <summary>
    ''' Hides the system cursor when HideMouse is set, then creates the device on this window's
    ''' handle. DeviceDisposing is subscribed so the input devices are released when the graphics
    ''' device goes away.
    ''' </summary>
    Private Sub ConfigureDevice()

        System.Console.WriteLine("Configuring Device...")
        If HideMouse Then
            Cursor.Hide()
        End If

        Grafix.Initialize(Handle, Windowed)

        AddHandler Grafix.DeviceDisposing, AddressOf Me.OnDeviceDisposing

        System.Console.WriteLine("Done.")

    End Sub

    ''' <summary>
    ''' Teardown order: input devices, then physics, then game objects, then sound shutdown, then
    ''' the graphics device, then Application.Exit. The null checks let this run from the
    ''' constructor before those objects exist.
    ''' </summary>
    Private Sub ExitGame()

        System.Console.WriteLine("ExitGame Called")

        If Not m_mouse Is Nothing Then
            m_mouse.Dispose()
        End If
        If Not m_keyboard Is Nothing Then
            m_keyboard.Dispose()
        End If
        If Not PEngine Is Nothing Then
            PEngine.Dispose()
        End If

        MyLevel = Nothing

        Player1 = Nothing
        If b2Player Then
            Player2 = Nothing
        End If
        Me.GUI = Nothing
        lcSlide = Nothing
        If Not Sounds Is Nothing Then
            Sounds.Exit_FMOD()
            Sounds = Nothing
        End If
        If Not Grafix Is Nothing Then
            Grafix.Dispose()
        End If

        ' Application.Exit raises FormClosing. Exiting is already True by then, so the handler
        ' lets the window close.
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Runs frames back to back while no window message is pending, then returns so the message
    ''' pump can run. Idle fires again once the queue is empty.
    ''' </summary>
    Public Sub OnApplicationIdle(ByVal [sender] As Object, ByVal e As System.EventArgs)

        While AppStillIdle

            'Make sure everything isn't lost
            If Grafix.bLostDevice Then

                ' While the device is lost, physics and both music tracks are paused so nothing
                ' advances unseen. Each pass then tries to get the device back instead of
                ' rendering.
                If Not PEngine Is Nothing Then
                    If PEngine.Running Then
                        PEngine.Pause()
                    End If
                End If

                If Sounds.IsPlaying(Musictrack_Menu) Then
                    Sounds.Pause(Musictrack_Menu)
                End If

                If Sounds.IsPlaying(Musictrack_Game) Then
                    Sounds.Pause(Musictrack_Game)
                End If

                ' This check comes before AttemptRetrieveDevice so a shutdown request is not held
                ' up by a device that cannot be recovered.
                If Exiting Then Exit While

                Grafix.AttemptRetrieveDevice()

            Else

                UpdateGame()
            End If

            If Exiting Then
                Exit While
            End If

        End While
        ' Shutdown happens here, outside the frame code, so ExitGame never runs in the middle of
        ' UpdateGame.
        If Exiting Then
            ExitGame()
        End If
    End Sub

    ''' <summary>
    ''' PeekMessage with a zero window handle, zero filter range and zero flags looks at the
    ''' thread's queue without removing anything. It returns True when any message is waiting, so
    ''' the property is True only when the queue is empty.
    ''' </summary>
    Protected Overridable ReadOnly Property AppStillIdle() As Boolean
        Get
            Dim msg As New NativeMethods.Message
			Return Not NativeMethods.PeekMessage(msg, IntPtr.Zero.ToInt32, 0, 0, 0)
        End Get
    End Property

    Private Sub OnDeviceDisposing(ByVal sender As Object, ByVal e As EventArgs)

        If Not m_mouse Is Nothing Then
            m_mouse.Dispose()
        End If
        If Not m_keyboard Is Nothing Then
            m_keyboard.Dispose()
        End If

    End Sub


    'Reset Stuff
    Public Sub ResetLevel()

        'Reset Physics
        PEngine.Reset()

        'Firstly reset the level
        MyLevel.ResetLevel()

        'Reset Players
        Player1.Reset()
        Player1.ResetCrystals()
        ' Players are placed only after physics and the level have both been reset, so the start
        ' positions come from the freshly reset level.
        Player1.SetPos(MyLevel.Level_Start1)

        If b2Player Then
            Player2.Reset()
            Player2.ResetCrystals()
            Player2.SetPos(MyLevel.Level_Start2)
        End If

        'Reset Timer
        Counter = 0.0F
        ' Clearing the P-key pause lets the next running frame in UpdateGame unpause physics, even
        ' if the player had paused before restarting.
        bKeyPaused = False

    End Sub

    'New Game stuff
    Private Sub NewGame(ByVal level As Integer)

        ' Prepares a game for the one-based level number. It picks a music track, reuses or
        ' creates physics and the level, clears the timer and fade state, and starts loading the
        ' level file. Players are created or reset later in UpdateGame, once loading has finished.
        ' Any error sets Exiting.
        System.Console.WriteLine("New Game")

        Try

            System.Console.WriteLine("New Game : Level " & level)
            CurrentLevel = level

            Randomize()

            ' Randomize seeds from the system timer, and Rnd gives an even chance of either game
            ' track.
            If Rnd() < 0.5 Then
                Musictrack_Game = Musictrack_Game1
            Else
                Musictrack_Game = Musictrack_Game2
            End If


            'Reset physics if already initialised
            If Not PEngine Is Nothing Then
                PEngine.Reset()
                System.Console.WriteLine("--Physics Engine Reset")
            Else 'Otherwise initialise
                ' Physics is created only on the first game. The level is built with this same
                ' instance, so reusing it keeps the level and players tied to it.
                PEngine = New Physics
                System.Console.WriteLine("--Physics Engine Initialised")
            End If

            'Clear the level if already initialised
            If Not MyLevel Is Nothing Then
                MyLevel.Clear()
                System.Console.WriteLine("--Level Cleared")
            Else 'Otherwise initialise
                ' The level and its two event handlers are set up only on creation, so later games
                ' do not attach duplicate handlers.
                MyLevel = New Level_Editor(Grafix, TMan, PEngine, Camera, Sounds)
                MyLevel.Initialise(False)
                AddHandler MyLevel.OnShowMessage, AddressOf ShowMessage
                AddHandler MyLevel.OnLevelComplete, AddressOf OnLevelComplete
                System.Console.WriteLine("--Level Initialised")
            End If


            Counter = 0.0F
            bKeyPaused = False
            ' -1 marks the load as not yet seen finished; see UpdateGame's loading branch.
            FadeStartTime = -1.0F
            FadeVal = 0.0F
            If b2Player Then
                LoadingScreenTex = LoadingScreenTex2

                'load the level
                MyLevel.LoadLevel(Levels(1).Levels(level - 1).Path)
            Else
                LoadingScreenTex = LoadingScreenTex1 
                ' Level 3 reads index 2 of the list. b2Player, set by GUI_NewGame, chooses the
                ' co-op list at index 1 or the solo list at index 0. After this, UpdateGame polls
                ' MyLevel.IsLoading every frame.
                MyLevel.LoadLevel(Levels(0).Levels(level - 1).Path)
            End If

            System.Console.WriteLine("--Level Loadeding")

            System.Console.WriteLine("New Game Completed")
            'Catch any errors

        Catch e As Exception

            System.Console.WriteLine("Exeception in NewGam : {0}", e)
            System.Console.WriteLine("New Game Failed")
            Exiting = True

        End Try

    End Sub

    ''' <summary>
    ''' Per-frame state machine. The intro plays until done. Then GUI.State picks the branch. Game
    ''' state with a running level means full play. Game state with a loading level means the
    ''' loading screen or the two-second fade-in. A full menu plays menu music over the menu alone.
    ''' A partial menu draws the paused game or the level-complete screen beneath it. Any exception
    ''' sets Exiting.
    ''' </summary>
    Private Sub UpdateGame()

        Try


            ' The time is read once per frame so every check in this pass uses the same value.
            CTime = HiResTimer.GetTime
            m_deltaTime = HiResTimer.GetElapsedTime

            If Not bStarted Then

                ' The animation is started once, and the intro only ends when the animation is
                ' complete and Initialize has finished.
                If Not BoxBoySlide.IsRunning Then
                    BoxBoySlide.StartAnim()
                End If

                BoxBoySlide.Update()
                RenderStartAnimation()

                If bInitialised And BoxBoySlide.IsComplete Then
                    bStarted = True
                End If

            Else

                If GUI.State = Boxycraft.GUI.GUI_State.Game Then


                    If MyLevel.CurrentState = Level_Editor.State_Enum.Running Then


                        ' During play the menu music is paused and the chosen game track is kept
                        ' playing.
                        If Sounds.IsPlaying(Musictrack_Menu) Then
                            Sounds.Pause(Musictrack_Menu)
                        End If

                        If Not Sounds.IsPlaying(Musictrack_Game) Then
                            
                            Sounds.Play(Musictrack_Game)
                        End If


                        ' While a GUI fade runs, physics is paused and input is ignored, but
                        ' players and the level still update and render.
                        If GUI.Fading_State = Boxycraft.GUI.Enum_Fading_State.None Then

                            ' Physics is unpaused automatically unless the player paused it with
                            ' P.
                            If Not PEngine.Running And Not bKeyPaused Then
                                PEngine.Unpause()
                            End If

                            'increment timer
                            Counter += CTime - LTime

                            ' Example: frames at 10.00 s and 10.02 s add 0.02 to Counter. Input
                            ' runs after the timer so a pause from P takes effect on the next
                            ' frame.
                            CheckForInput()
                            ' Escape or a GUI choice during input can set Exiting. Leaving here
                            ' skips the rest of the frame; because LTime is not updated, the next
                            ' frame's time step also covers this frame.
                            If Exiting Then
                                Exit Sub
                            End If

                        Else
                            If PEngine.Running() Then
                                PEngine.Pause()
                            End If
                        End If

                        ' In co-op the camera centres on the midpoint of the two players.
                        If b2Player Then
                            'Update Players
                            Player1.Update()
                            Player2.Update()

                            'Update level
                            MyLevel.Update2Player(Player1.Pos, Player2.Pos)

                            'Centre cam on both the players positions
                            Camera.CentreOnPoint(GetMidPoint(Player1.Pos, Player2.Pos))
                        Else
                            'Update Player
                            Player1.Update()
                            MyLevel.Update(Player1.Pos)

                            'Centre cam on player positions
                            Camera.CentreOnPoint(Player1.Pos)
                        End If

                        'Update Camera
                        Camera.Update()

                        'Prepare Level for Rendering
                        MyLevel.PrepareRendering()

                        'Render
                        RenderGame()

                    ElseIf MyLevel.CurrentState = Level_Editor.State_Enum.Loading Then

                        ' Both music tracks stay paused while the level loads.
                        If Sounds.IsPlaying(Musictrack_Menu) Then
                            Sounds.Pause(Musictrack_Menu)
                        End If

                        If Sounds.IsPlaying(Musictrack_Game) Then
                            
                            Sounds.Pause(Musictrack_Game)
                        End If

                        ' IsLoading becomes False when the loader is done. The next two seconds
                        ' are the fade-in, and before that only the loading screen is drawn.
                        If Not MyLevel.IsLoading Then

                            If FadeStartTime = -1.0F Then
                                System.Console.WriteLine("--Level Loading Thread has finished, so start fade and reset/create Player")
                                FadeStartTime = CTime

                                ' Each player is created on the first game, loaded from its own
                                ' file and given a death handler. Later games only reset it, so
                                ' the handler is attached once.
                                If Player1 Is Nothing Then
                                    Player1 = New Player(Grafix, TMan, PEngine, Camera, MyLevel, Sounds)
                                    System.Console.WriteLine("--Player Initialised")
                                    Player1.LoadPlayer("Player1.txt")
                                    System.Console.WriteLine("--Player Loaded")
                                    Player1.FollowCam = True
                                    AddHandler Player1.OnDeath, AddressOf PlayerDeath
                                Else
                                    Player1.Reset()
                                    Player1.ResetCrystals()
                                    System.Console.WriteLine("--Player Reset")
                                End If
                                Player1.SetPos(MyLevel.Level_Start1)


                                If b2Player Then
                                    If Player2 Is Nothing Then
                                        Player2 = New Player(Grafix, TMan, PEngine, Camera, MyLevel, Sounds)
                                        System.Console.WriteLine("--Player Initialised")
                                        Player2.LoadPlayer("Player2.txt")
                                        System.Console.WriteLine("--Player Loaded")
                                        Player2.FollowCam = True
                                        AddHandler Player2.OnDeath, AddressOf PlayerDeath
                                    Else
                                        Player2.Reset()
                                        Player2.ResetCrystals()
                                        System.Console.WriteLine("--Player Reset")
                                    End If
                                    Player2.SetPos(MyLevel.Level_Start2)

                                    'Set Players to be other players
                                    Player2.SetOtherPlayer(Player1)
                                    ' The two players are linked to each other only after both
                                    ' exist and have been placed.
                                    Player1.SetOtherPlayer(Player2)
                                End If
                            End If

                            ' FadeVal is elapsed × 0.5 × 255: at 0 s it is 0, at 1 s it is 127.5,
                            ' and it nears 255 at 2 s. The loading screen alpha 255 - FadeVal
                            ' therefore falls from 255 to about 0. After 2 s, StartGame runs and
                            ' the game start time is recorded.
                            If (CTime - FadeStartTime) < 2 Then
                                FadeVal = ((CTime - FadeStartTime) * 0.5 * 255)
                            Else
                                MyLevel.StartGame()
                                CounterStartTime = CTime
                            End If


                            If b2Player Then
                                'Update Players
                                Player1.Update()
                                Player2.Update()

                                'Update level
                                MyLevel.Update2Player(Player1.Pos, Player2.Pos)

                                'Centre cam on both the players positions
                                Camera.CentreOnPoint(GetMidPoint(Player1.Pos, Player2.Pos))
                            Else
                                'Update Player
                                Player1.Update()
                                MyLevel.Update(Player1.Pos)

                                'Centre cam on player positions
                                Camera.CentreOnPoint(Player1.Pos)
                            End If

                            'Update Camera
                            Camera.Update()

                            'Prepare Level for Rendering
                            MyLevel.PrepareRendering()

                            'Render
                            RenderFading()

                        Else

                            ' FadeVal was set to 0 in NewGame, so the loading screen is drawn
                            ' fully opaque here.
                            RenderLoading()

                        End If
                    End If

                ElseIf GUI.State = Boxycraft.GUI.GUI_State.FullMenu Then

                    ' MyLevel is Nothing until the first game, so level sounds are only paused
                    ' once a level exists.
                    If Not MyLevel Is Nothing Then

                        If Not MyLevel.Sounds_IsPaused Then
                            MyLevel.Sounds_PauseAll()
                        End If

                    End If

                    If Not Sounds.IsPlaying(Musictrack_Menu) Then
                        Sounds.Play(Musictrack_Menu)
                    End If

                    If Sounds.IsPlaying(Musictrack_Game) Then
                        Sounds.Pause(Musictrack_Game)
                    End If

                    CheckForInputGUI()
                    If Exiting Then
                        Exit Sub
                    End If
                    RenderMenu()

                ElseIf GUI.State = Boxycraft.GUI.GUI_State.PartialMenu Then

                    ' Physics is paused under the pause menu, but it keeps running under the
                    ' level-complete menu so that scene stays live.
                    If PEngine.Running And Not MyLevel.IsComplete Then
                        PEngine.Pause()
                    End If

                    CheckForInputGUI()
                    If Exiting Then
                        Exit Sub
                    End If

                    ' Players and the level keep updating under either menu, but the camera is not
                    ' recentred here.
                    If MyLevel.IsComplete Then

                        If b2Player Then
                            'Update Players
                            Player1.Update()
                            Player2.Update()

                            'Update level
                            MyLevel.Update2Player(Player1.Pos, Player2.Pos)

                        Else
                            'Update Player
                            Player1.Update()
                            MyLevel.Update(Player1.Pos)

                        End If

                        'Prepare Level for Rendering
                        MyLevel.PrepareRendering()
                        RenderLevelComplete()

                    Else

                        If b2Player Then
                            'Update Players
                            Player1.Update()
                            Player2.Update()

                            'Update level
                            MyLevel.Update2Player(Player1.Pos, Player2.Pos)

                        Else
                            'Update Player
                            Player1.Update()
                            MyLevel.Update(Player1.Pos)

                        End If

                        'Prepare Level for Rendering
                        MyLevel.PrepareRendering()
                        RenderGame()
                    End If

                End If

            End If

            ' LTime is recorded at the end of a completed frame, which gives the next frame its
            ' time step.
            LTime = CTime


        Catch e As Exception
            ' Any exception in a frame logs the full exception and shuts the game down.
            System.Console.WriteLine(String.Format("Error in application : {0}", e))
            Exiting = True
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Game messages pause physics and show the message. The recorded time keeps the OK button from
    ''' being accepted for 1 second; see CheckForInput. Any other message type is only logged and
    ''' ends the game.
    ''' </summary>
    Public Sub ShowMessage(ByVal Message As String, ByVal Type As Level_Editor.Message_Structure)

        'Usually game ends if something goes terribly, terribly wrong so no point 
        'In showing message as program is going to terminate anyway

        If Type = Level_Editor.Message_Structure.GameMessage Then

            'Record the time that a key press was required
            KeyDownTime = HiResTimer.GetTime()

            'Pause Physics engine
            PEngine.Pause()

            'Resume after enter is pressed
            GUI.ShowMessage(Message)

        Else

            System.Console.WriteLine("ShowMessage : " & Message)

            'Exit game
            Exiting = True

        End If

    End Sub

    ''' <summary>
    ''' Records the result of the finished level and fills the level-complete screen. It updates the
    ''' best time and crystal record, unlocks the next level, saves the profile, renders each label
    ''' and value to a texture, passes those to lcSlide, and restarts the slideshow before showing
    ''' the menu.
    ''' </summary>
    Public Sub OnLevelComplete()

        Sounds.Play(CheerSound)

        System.Console.WriteLine(String.Format("Level Complete!", CurrentLevel))
        Dim Crystals As Integer
        Dim b As Integer
        ' b selects the level list: 0 for solo, 1 for co-op. In co-op both players' crystals count
        ' together.
        If b2Player Then
            b = 1
            Crystals = Player1.Crystals_Count + Player2.Crystals_Count
        Else
            b = 0
            Crystals = Player1.Crystals_Count
        End If

        ' The time shown and the best time saved are rounded to whole seconds when Counter is
        ' converted to an Integer.
        Dim ts As TimeSpan = New TimeSpan(0, 0, Counter)

        ' A BestTime of 0 means no time is stored yet. Otherwise only a faster run replaces it:
        ' with 45.2 stored and Counter at 38.7, 38.7 is saved.
        If Levels(b).Levels(CurrentLevel - 1).BestTime = 0 Then
            Levels(b).Levels(CurrentLevel - 1).BestTime = Counter
        ElseIf Counter < Levels(b).Levels(CurrentLevel - 1).BestTime Then
            Levels(b).Levels(CurrentLevel - 1).BestTime = Counter
        End If

        'Save best times to the profile
        If Levels(b).Levels(CurrentLevel - 1).CrystalsCollected = 0 Then
            ' The crystal record keeps the highest count. A stored 0 is always replaced; otherwise
            ' only a larger count replaces it.
            Levels(b).Levels(CurrentLevel - 1).CrystalsCollected = Crystals
        ElseIf Crystals > Levels(b).Levels(CurrentLevel - 1).CrystalsCollected Then
            Levels(b).Levels(CurrentLevel - 1).CrystalsCollected = Crystals

        End If


        If b2Player Then
            ' Completing the level just after the highest completed one moves the mark forward and
            ' enables the next entry. With HighestLevelSolo at 2, finishing level 3 raises it to 3
            ' and enables index 3, which is level 4. Replaying earlier levels changes nothing
            ' here.
            If CurrentLevel = HighestLevelCoop + 1 And HighestLevelCoop < Levels(b).nLevels Then
                HighestLevelCoop += 1
                Levels(b).Levels(HighestLevelCoop).Enabled = True
            End If
        Else
            If CurrentLevel = HighestLevelSolo + 1 And HighestLevelSolo < Levels(b).nLevels Then
                HighestLevelSolo += 1
                Levels(b).Levels(HighestLevelSolo).Enabled = True
            End If
        End If

        ' The profile is saved at once, before any display work, so best times and unlocks are
        ' stored even if texture creation fails.
        SaveProfile("Profile.txt")

        ' Each label and value is drawn to its own texture, passed with width and height variables
        ' that are later copied into the slide slots.
        TimeTakenTex = TMan.AddTexture(Grafix.DrawFontToTexture("time", DX_Grafix.FontSize_Enum.Medium, Fontman, Timetakentexwidth, Timetakentexheight))
        TimeTex = TMan.AddTexture(Grafix.DrawFontToTexture(FormatTimeSpan(ts), DX_Grafix.FontSize_Enum.Large, Fontman, TimetexWidth, Timetexheight))

        CrystalsCollectedTex = TMan.AddTexture(Grafix.DrawFontToTexture("crystals", DX_Grafix.FontSize_Enum.Medium, Fontman, CrystalsCollectedTexWidth, CrystalsCollectedTexheight))
        CrystalsCollectedNumberTex = TMan.AddTexture(Grafix.DrawFontToTexture(String.Format("{0}", Crystals), DX_Grafix.FontSize_Enum.Large, Fontman, CrystalsCollectedNumberTexwidth, CrystalsCollectedNumberTexheight))

        TotalCrystalsTex = TMan.AddTexture(Grafix.DrawFontToTexture("total", DX_Grafix.FontSize_Enum.Medium, Fontman, TotalCrystalsTexWidth, TotalCrystalsTexheight))
        TotalCrystalsNumberTex = TMan.AddTexture(Grafix.DrawFontToTexture(String.Format("{0}", MyLevel.Crystals_Count + 1), DX_Grafix.FontSize_Enum.Large, Fontman, TotalCrystalsNumberTexwidth, TotalCrystalsNumberTexheight))

        ' Slide slot mapping: the First slots hold the total crystal number with its "total" label
        ' and the time value. The Second slots hold the collected crystal number with its
        ' "crystals" label and the "time" label.
        lcSlide.Graphics_Texture(SlideShow.Graphics_Enum.SecondCrystalCountText, 0) = CrystalsCollectedTex
        lcSlide.Graphics_Texture(SlideShow.Graphics_Enum.SecondCrystalCount, 0) = CrystalsCollectedNumberTex
        lcSlide.Graphics_Texture(SlideShow.Graphics_Enum.FirstCrystalCountText, 0) = TotalCrystalsTex
        lcSlide.Graphics_Texture(SlideShow.Graphics_Enum.FirstCrystalCount, 0) = TotalCrystalsNumberTex
        lcSlide.Graphics_Texture(SlideShow.Graphics_Enum.SecondTimeText, 0) = TimeTakenTex
        lcSlide.Graphics_Texture(SlideShow.Graphics_Enum.FirstTime, 0) = TimeTex

        ' Each slot is given the pixel size that was passed with its text texture.
        lcSlide.Graphics_Width(SlideShow.Graphics_Enum.SecondCrystalCountText) = CrystalsCollectedTexWidth
        lcSlide.Graphics_Height(SlideShow.Graphics_Enum.SecondCrystalCountText) = CrystalsCollectedTexheight
        lcSlide.Graphics_Width(SlideShow.Graphics_Enum.SecondCrystalCount) = CrystalsCollectedNumberTexwidth
        lcSlide.Graphics_Height(SlideShow.Graphics_Enum.SecondCrystalCount) = CrystalsCollectedNumberTexheight
        lcSlide.Graphics_Width(SlideShow.Graphics_Enum.FirstCrystalCountText) = TotalCrystalsTexWidth
        lcSlide.Graphics_Height(SlideShow.Graphics_Enum.FirstCrystalCountText) = TotalCrystalsTexheight
        lcSlide.Graphics_Width(SlideShow.Graphics_Enum.FirstCrystalCount) = TotalCrystalsNumberTexwidth
        lcSlide.Graphics_Height(SlideShow.Graphics_Enum.FirstCrystalCount) = TotalCrystalsNumberTexheight
        lcSlide.Graphics_Width(SlideShow.Graphics_Enum.SecondTimeText) = Timetakentexwidth
        lcSlide.Graphics_Height(SlideShow.Graphics_Enum.SecondTimeText) = Timetakentexheight
        lcSlide.Graphics_Width(SlideShow.Graphics_Enum.FirstTime) = TimetexWidth
        lcSlide.Graphics_Height(SlideShow.Graphics_Enum.FirstTime) = Timetexheight

        ' Resetting before starting replays the slideshow from its first slide on every
        ' completion.
        lcSlide.ResetSlides()
        lcSlide.StartAnim()

        ' Under this menu, UpdateGame's partial-menu branch draws RenderLevelComplete for as long
        ' as MyLevel.IsComplete is True.
        GUI.ShowLevelCompleteMenu()

    End Sub

    ''' <summary>
    ''' Draw order sets the layering: back layer, middle layer, players, front layer, crystal count,
    ''' GUI, then reset countdowns on top.
    ''' </summary>
    Private Sub RenderGame()

        'Clear the back buffer
        Grafix.ClearScene(Color.Black)

        'Begin scene
        Grafix.BeginScene()

        'Render Backgrounds
        MyLevel.RenderBackLayer()

        'Render Middle Layer
        MyLevel.RenderMiddleLayer()

        'Render Player
        Player1.Render()
        If b2Player Then
            Player2.Render()
        End If

        'Render Front Layer
        MyLevel.RenderFrontLayer()

        'Render Fonts
        RenderFonts()
        GUI.Render()

        ' Player 1's countdown digit (3, 2 or 1) is drawn at the player's screen position plus the
        ' slide's animated offset, shifted by (-8, -48). The slide only advances on frames where
        ' it is drawn.
        If ResetButton1Down Then
            If Not Player1.IsDead Then
                CountdownSlide.Update()
                Fontman.RenderfontCenteredRotatedScaled(CInt(ResetButton1SecondsCount), Camera.TranslateVectorScreen(Player1.Pos + CountdownSlide.Graphics_Pos(0)) + New Vector2D(-8, -48), CountdownSlide.Graphics_Angle(0), 100, CountdownSlide.Graphics_Scaling(0))
            End If
        End If

        If ResetButton2Down And b2Player Then
            If Not Player2.IsDead Then
                CountdownSlide.Update()
                Fontman.RenderfontCenteredRotatedScaled(CInt(ResetButton2SecondsCount), Camera.TranslateVectorScreen(Player2.Pos + CountdownSlide.Graphics_Pos(0)) + New Vector2D(-8, -48), CountdownSlide.Graphics_Angle(0), 100, CountdownSlide.Graphics_Scaling(0))
            End If
        End If

        'End Scene
        Grafix.EndScene()

        ' A lost device only skips presenting this frame, while the idle loop handles recovery
        ' through bLostDevice. A driver internal error or invalid call ends the game.
        Try

            'Present Scene
            Grafix.PresentScene()

        Catch Ex As Microsoft.DirectX.Direct3D.DeviceLostException

            System.Console.WriteLine("device lost exception : {0}", Ex)
            Exit Sub

        Catch E As Microsoft.DirectX.Direct3D.DriverInternalErrorException

            System.Console.WriteLine("{0}", E)
            Exiting = True
            Exit Sub

        Catch e As Microsoft.DirectX.Direct3D.InvalidCallException

            System.Console.WriteLine("{0}", e)
            Exiting = True
            Exit Sub

        End Try


    End Sub

    ''' <summary>
    ''' Draws only the loading screen, with alpha 255 - FadeVal.
    ''' </summary>
    Private Sub RenderLoading()

        'Clear the back buffer
        Grafix.ClearScene(Color.Black)

        'Begin scene
        Grafix.BeginScene()

        Grafix.DrawFullscreenFade(LoadingScreenTex, 255 - FadeVal)

        'End Scene
        Grafix.EndScene()

        Try

            'Present Scene
            Grafix.PresentScene()

        Catch Ex As Microsoft.DirectX.Direct3D.DeviceLostException

            System.Console.WriteLine("device lost exception : {0}", Ex)
            Exit Sub

        Catch E As Microsoft.DirectX.Direct3D.DriverInternalErrorException

            System.Console.WriteLine("{0}", E)
            Exiting = True
            Exit Sub

        Catch e As Microsoft.DirectX.Direct3D.InvalidCallException

            System.Console.WriteLine("{0}", e)
            Exiting = True
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Draws the level and players, then the level-complete slideshow over them. The menu appears
    ''' only after the slideshow completes, so its buttons show once the animation is done.
    ''' </summary>
    Private Sub RenderLevelComplete()
        'Clear the back buffer
        Grafix.ClearScene(Color.Black)

        'Begin scene
        Grafix.BeginScene()

        'Render Backgrounds
        MyLevel.RenderBackLayer()

        'Render Middle Layer
        MyLevel.RenderMiddleLayer()

        'Render Player
        Player1.Render()
        If b2Player Then
            Player2.Render()
        End If

        'Render Front Layer
        MyLevel.RenderFrontLayer()

        'Render Message

        lcSlide.Update()
        lcSlide.Render()

        If lcSlide.IsComplete Then
            GUI.Render()
        End If

        'End Scene
        Grafix.EndScene()

        Try

            'Present Scene
            Grafix.PresentScene()

        Catch Ex As Microsoft.DirectX.Direct3D.DeviceLostException

            System.Console.WriteLine("device lost exception : {0}", Ex)
            Exit Sub

        Catch E As Microsoft.DirectX.Direct3D.DriverInternalErrorException

            System.Console.WriteLine("{0}", E)
            Exiting = True
            Exit Sub

        Catch e As Microsoft.DirectX.Direct3D.InvalidCallException

            System.Console.WriteLine("{0}", e)
            Exiting = True
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Same layers as the game scene but without the HUD. The loading screen is drawn last with
    ''' falling alpha, so the level shows through as FadeVal rises.
    ''' </summary>
    Private Sub RenderFading()

        'Clear the back buffer
        Grafix.ClearScene(Color.Black)

        'Begin scene
        Grafix.BeginScene()

        'Render Backgrounds
        MyLevel.RenderBackLayer()

        'Render Middle Layer
        MyLevel.RenderMiddleLayer()

        'Render Player
        Player1.Render()
        If b2Player Then
            Player2.Render()
        End If

        'Render Front Layer
        MyLevel.RenderFrontLayer()

        Grafix.DrawFullscreenFade(LoadingScreenTex, 255 - FadeVal)


        'End Scene
        Grafix.EndScene()

        Try

            'Present Scene
            Grafix.PresentScene()

        Catch Ex As Microsoft.DirectX.Direct3D.DeviceLostException

            System.Console.WriteLine("device lost exception : {0}", Ex)
            Exit Sub

        Catch E As Microsoft.DirectX.Direct3D.DriverInternalErrorException

            System.Console.WriteLine("{0}", E)
            Exiting = True
            Exit Sub

        Catch e As Microsoft.DirectX.Direct3D.InvalidCallException

            System.Console.WriteLine("{0}", e)
            Exiting = True
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' The menu frame draws only the GUI on black.
    ''' </summary>
    Private Sub RenderMenu()

        'Clear the back buffer
        Grafix.ClearScene(Color.Black)

        'Begin scene
        Grafix.BeginScene()

        'Render Menu
        GUI.Render()

        'End Scene
        Grafix.EndScene()

        Try

            'Present Scene
            Grafix.PresentScene()

        Catch Ex As Microsoft.DirectX.Direct3D.DeviceLostException

            System.Console.WriteLine("device lost exception : {0}", Ex)
            Exit Sub

        Catch E As Microsoft.DirectX.Direct3D.DriverInternalErrorException

            System.Console.WriteLine("{0}", E)
            Exiting = True
            Exit Sub

        Catch e As Microsoft.DirectX.Direct3D.InvalidCallException

            System.Console.WriteLine("{0}", e)
            Exiting = True
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Draws the intro slideshow alone, before bStarted is set.
    ''' </summary>
    Private Sub RenderStartAnimation()

        'Clear the back buffer
        Grafix.ClearScene(Color.Black)

        'Begin scene
        Grafix.BeginScene()

        'Render Boxboy Thing
        BoxBoySlide.Render()

        'End Scene
        Grafix.EndScene()

        Try

            'Present Scene
            Grafix.PresentScene()

        Catch Ex As Microsoft.DirectX.Direct3D.DeviceLostException

            System.Console.WriteLine("device lost exception : {0}", Ex)
            Exit Sub

        Catch E As Microsoft.DirectX.Direct3D.DriverInternalErrorException

            System.Console.WriteLine("{0}", E)
            Exiting = True
            Exit Sub

        Catch e As Microsoft.DirectX.Direct3D.InvalidCallException

            System.Console.WriteLine("{0}", e)
            Exiting = True
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Shows the crystal count 300 pixels in from the right edge; in co-op it is the sum for both
    ''' players.
    ''' </summary>
    Private Sub RenderFonts()

        If b2Player Then
            Fontman.Renderfont(String.Format("Crystals: {0}", (Player1.Crystals_Count + Player2.Crystals_Count)), New Vector2D(ScreenWidth - 300, 0), 64)
        Else
            Fontman.Renderfont(String.Format("Crystals: {0}", Player1.Crystals_Count), New Vector2D(ScreenWidth - 300, 0), 64)

        End If

    End Sub

#Region "Input"

    ''' <summary>
    ''' The keyboard and mouse are bound to this form. On failure, Exiting is set and a message box
    ''' is shown; the constructor checks the flag right after this call.
    ''' </summary>
    Private Sub ConfigureInputDevices()

        Try
            System.Console.WriteLine("--Initialising Keyboard")
            'initiallise keyboard
            m_keyboard = New Keyboard(Me)
            System.Console.WriteLine("--Keyboard Initialised")

            System.Console.WriteLine("--Initialising Mouse")
            'initialise mouse
            m_mouse = New Mouse(Me)
            System.Console.WriteLine("--Mouse Initialised")


        Catch E As Exception

            Exiting = True
            System.Console.WriteLine("{0}", E)

            MsgBox("Error creating input devices", MsgBoxStyle.Critical, "Boxycraft")

        End Try

    End Sub

#Region "Game Input"

    ''' <summary>
    ''' Game-time input, called only while the level runs with no fade. An accepted Escape returns
    ''' at once and skips the rest of this frame's input. Otherwise the method handles the mouse,
    ''' the P pause toggle, the arrow keys and Backspace for player 1, and, in co-op, WASD, UHJK
    ''' aiming and R for player 2.
    ''' </summary>
    Private Sub CheckForInput()

        'Poll keyboard and mouse
        m_keyboard.Poll()
        m_mouse.Poll()

        'Check Keyboard
        If m_keyboard.State(Key.Escape) Then

            'Make sure there is a delay
            If (CTime - KeyDownTime >= 1) Then

                'Sent Esc key press
                GUI.Sendkey_Escape()

                'Reset Delay
                KeyDownTime = CTime
                Exit Sub

            End If

        End If

        ' X Or Y is zero only when both are zero: X = 0 and Y = -3 gives -3, so the block runs.
        ' The mouse values go to GUI.MouseMove only in fullscreen; windowed mode uses
        ' GameEngine_MouseMove instead.
        If Not Windowed And Not (0 = (m_mouse.State.X Or m_mouse.State.Y)) Then

            'Give the GUI the mouse positon
            GUI.MouseMove(CSng(m_mouse.State.X), CSng(m_mouse.State.Y))

            'Move cursor back to the centre of the screen
            Dim Point As New Point(CInt(ScreenWidth * 0.5), CInt(ScreenHeight * 0.5))

            ' The system cursor is moved back to the screen centre each frame this block runs.
            Cursor.Position = Point

            'Check if player is trying to grab mouse
            Player1.CheckHands(Camera.TranslateVectorWorld(GUI.Mouse_Pos))

        End If

        Dim clickedthisloop As Boxycraft.GUI.ButtonEnum

        ' Button 0 is tested. GUI.CheckMouse(True) runs on every frame the button is down, and its
        ' result decides whether the message OK below is accepted.
        If Not 0 = (m_mouse.MouseButtons(0)) Then

            'if mouse button is down Check mouse position

            'Mouse button is ddown

            'Check was down last loop
            clickedthisloop = GUI.CheckMouse(True)

            ' Switches are tested only on the first frame of a press, so holding the button does
            ' not toggle a lever every frame.
            If Not MouseLastDownState Then

                'If it wasn't down last loop then this a
                'Click, rather than a hold.

                'Check if the mouse clicked on any levers
                MyLevel.CheckClickSwitches(Camera.TranslateVectorWorld(GUI.Mouse_Pos))

            End If
            'Check if player is grabbing

            If Not Player1.IsHolding Then
                'Check if player is trying to grab
                Player1.Grab(Camera.TranslateVectorWorld(GUI.Mouse_Pos))

            End If



            ' The message OK click is accepted only 1 second after ShowMessage recorded
            ' KeyDownTime. It then unpauses physics and hides the message.
            If GUI.Message_Visible Then

                'Make sure there is a delay
                If (CTime - KeyDownTime >= 1) Then

                    'Send message to GUI
                    If clickedthisloop = Boxycraft.GUI.ButtonEnum.OK Then
                        PEngine.Unpause()
                        GUI.HideMessage()
                    End If

                End If

            End If

            MouseLastDownState = True

        Else
            'Mouse Button up, so call GUI again without state
            GUI.CheckMouse(False)
            'Check if player is trying to release grabbing
            If Player1.IsGrabbing Then
                ' Releasing the button releases player 1's hands.
                Player1.HandsUp()
            End If


            MouseLastDownState = False

        End If

        ' bKeyPaused takes the running state before the toggle: True when P pauses and False when
        ' P resumes, so UpdateGame only resumes on its own after an unpause. The 0.2 s delay
        ' shares KeyDownTime with Escape, so Escape within 1 second of P is ignored.
        If m_keyboard.State(Key.P) Then
            If (CTime - KeyDownTime > 0.2) Then 'Check key delay
                'Toggle pause, which holds until P is pressed again
                bKeyPaused = PEngine.Running
                If PEngine.Running Then
                    'pause
                    PEngine.Pause()
                ElseIf Not PEngine.Running Then
                    PEngine.Unpause()
                End If
                KeyDownTime = CTime
            End If


        End If

        'Check for player key presses Player 1
        If m_keyboard.State(Key.LeftArrow) Then
            ' The movement flags are only set to True here; this method never clears them.
            Player1.Keystate.Left = True
        End If
        If m_keyboard.State(Key.RightArrow) Then
            Player1.Keystate.Right = True
        End If
        If m_keyboard.State(Key.UpArrow) Then
            Player1.Keystate.Up = True
        End If
        If m_keyboard.State(Key.DownArrow) Then
            Player1.Keystate.Down = True
        End If

        ' The first frame with Backspace held starts the count at 3 and starts the digit
        ' animation. Later frames add the time since the last poll. Releasing Backspace clears
        ' Down, so the next press starts again from 3. A dead player is ignored.
        If m_keyboard.State(Key.BackSpace) Then
            If Not Player1.IsDead Then
                If ResetButton1Down Then

                    'Update countdown timer
                    ResetButton1Time += CSng(HiResTimer.GetTime) - ResetButton1LTime

                    ' Subtracting 1 keeps the leftover time: 1.03 becomes 0.03. Example: holding
                    ' for a little over 3 s steps the count 3 → 2 → 1 → 0, and the player dies
                    ' once it falls below 1.
                    If ResetButton1Time > 1 Then
                        ResetButton1Time -= 1
                        ResetButton1SecondsCount -= 1
                        CountdownSlide.ResetSlides()
                    End If

                    If ResetButton1SecondsCount < 1 Then

                        ResetButton1Time = 0.0F
                        ResetButton1SecondsCount = 3
                        ResetButton1Down = False
                        Player1.Player_Die()
                    End If
                Else
                    ResetButton1Time = 0.0F
                    ResetButton1SecondsCount = 3
                    ResetButton1Down = True
                    CountdownSlide.ResetSlides()
                    CountdownSlide.StartAnim()
                End If
                ResetButton1LTime = HiResTimer.GetTime()
            End If
        Else
            ResetButton1Down = False
        End If

        ' Player 2 moves with WASD, aims grabs with UHJK, and uses R for reset.
        If b2Player Then
            'Player 2
            If m_keyboard.State(Key.A) Then
                Player2.Keystate.Left = True
            End If
            If m_keyboard.State(Key.D) Then
                Player2.Keystate.Right = True
            End If
            If m_keyboard.State(Key.W) Then
                Player2.Keystate.Up = True
            End If
            If m_keyboard.State(Key.S) Then
                Player2.Keystate.Down = True
            End If


            'Grab
            Dim p As Vector2D = Player2.Pos

            ' Each aim key moves the aim point 500 units from player 2 on one axis, so U with K
            ' aims up and right, and opposite keys cancel out.
            If m_keyboard.State(Key.U) Then
                p.Y = p.Y - 500
            End If
            If m_keyboard.State(Key.J) Then
                p.Y = p.Y + 500
            End If
            If m_keyboard.State(Key.H) Then
                p.X = p.X - 500
            End If
            If m_keyboard.State(Key.K) Then
                p.X = p.X + 500
            End If


            ' If no aim key changes the point, or opposite keys cancel, player 2's hands are
            ' released.
            If Not p = Player2.Pos Then
                'Check if player is trying to grad mouse
                Player2.CheckHands(p)
                'Check if player is trying to grab
                Player2.Grab(p)
            Else
                'Releasing grabbing
                Player2.HandsUp()
            End If

            ' Player 2's reset needs R held for more than 3 seconds in total. Releasing R clears
            ' the hold.
            If m_keyboard.State(Key.R) Then
                If Not Player2.IsDead Then
                    If ResetButton2Down Then

                        'Update countdown timer
                        ResetButton2Time += CSng(HiResTimer.GetTime) - ResetButton2LTime

                        If ResetButton2Time > 3 Then
                            ResetButton2Time = 0.0F
                            ResetButton2Down = False
                            Player2.Player_Die()
                        End If
                    Else
                        ResetButton2Time = 0.0F
                        ResetButton2Down = True
                    End If

                    ResetButton2LTime = HiResTimer.GetTime()
                End If

            Else
                ResetButton2Down = False
            End If


        End If

    End Sub

    ''' <summary>
    ''' Menu-time input. It handles Escape with the same 1 second delay, passes mouse movement to
    ''' the GUI in fullscreen, and reports the button state. It has no game actions and does not
    ''' recentre the cursor.
    ''' </summary>
    Private Sub CheckForInputGUI()

        'Poll keyboard and mouse
        m_keyboard.Poll()
        m_mouse.Poll()

        'Check Keyboard
        If m_keyboard.State(Key.Escape) Then

            'Make sure there is a delay
            If (CTime - KeyDownTime >= 1) Then

                'Sent Esc key press
                GUI.Sendkey_Escape()

                'Reset Delay
                KeyDownTime = CTime
                Exit Sub

            End If

        End If

        If Not Windowed And Not (0 = (m_mouse.State.X Or m_mouse.State.Y)) Then

            'Give the GUI the mouse positon
            GUI.MouseMove(CSng(m_mouse.State.X), CSng(m_mouse.State.Y))

        End If

        If Not 0 = (m_mouse.MouseButtons(0)) Then
            'if mouse button is down Check mouse position
            GUI.CheckMouse(True)
        Else
            'Mouse Button up, so call GUI again without state
            GUI.CheckMouse(False)

        End If

    End Sub
#End Region

#End Region

#Region "Game Events"

    ''' <summary>
    ''' PlayerNumber 0 is Player1 and 1 is Player2. Physics is paused while the player is moved so
    ''' no step runs between the reset and the new position.
    ''' </summary>
    Public Sub PlayerDeath(ByVal PlayerNumber As Integer)

        ' A dead player respawns at the current partition's spawn point, and that partition's
        ' bodies are reset, when CurrentPartition is 0 or more. Otherwise the player returns to
        ' the level start.
        System.Console.WriteLine("Player {0} raised event : PlayerDeath", PlayerNumber)

        'Respawn if at checkpoint

        If b2Player Then

            If PlayerNumber = 0 Then
                PEngine.Pause()
                ' When player 1 dies in co-op, the camera first centres on player 2.
                Camera.CentreOnPoint(Player2.Pos)
                Player1.Reset()
                If Not MyLevel.CurrentPartition < 0 Then
                    Player1.SetPos(MyLevel.Partition_SpawnPoint(MyLevel.CurrentPartition))
                    MyLevel.ResetPartitionBodies(MyLevel.CurrentPartition)
                Else
                    Player1.SetPos(MyLevel.Level_Start1)
                End If
                PEngine.Unpause()


            ElseIf PlayerNumber = 1 Then
                PEngine.Pause()
                Player2.Reset()
                If Not MyLevel.CurrentPartition < 0 Then
                    Player2.SetPos(MyLevel.Partition_SpawnPoint(MyLevel.CurrentPartition))
                    MyLevel.ResetPartitionBodies(MyLevel.CurrentPartition)
                Else
                    Player2.SetPos(MyLevel.Level_Start2)
                End If
                PEngine.Unpause()

            End If

        Else

            PEngine.Pause()
            Player1.Reset()
            If Not MyLevel.CurrentPartition < 0 Then
                Player1.SetPos(MyLevel.Partition_SpawnPoint(MyLevel.CurrentPartition))
                MyLevel.ResetPartitionBodies(MyLevel.CurrentPartition)
            Else
                Player1.SetPos(MyLevel.Level_Start1)
            End If
            PEngine.Unpause()

        End If


    End Sub

    'Event fired from GUI when user clicks new game button
    Public Sub GUI_NewGame(ByVal coop As Boolean, ByVal Level As Integer)

        System.Console.WriteLine("GUI raised event : New Game")

        'Set whether the game is to be run with 2 players
        b2Player = coop

        ' b2Player must be set before NewGame, which uses it to choose the level list and loading
        ' screen.
        NewGame(Level)

    End Sub

    'Event fired from GUI when user clicks exit game button
    Public Sub GUI_ExitGame()

        System.Console.WriteLine("GUI raised event : Exit Game")

        ' This only sets the flag. The idle loop finishes the current frame and then calls
        ' ExitGame.
        Exiting = True

    End Sub
    'Event fired from GUI when user clicks restart game button
    Public Sub GUI_RestartGame()

        System.Console.WriteLine("GUI raised event : Restart Game")

        ' Restart resets the current level in place without loading it again.
        ResetLevel()

    End Sub

#End Region

    ''' <summary>
    ''' Snaps a point to a 10-unit grid.
    ''' </summary>
    Public Function ToGrid(ByVal P As Vector2D) As Vector2D

        Dim grid As New Vector2D
        Dim p1 As Long
        Dim p2 As Long

        Dim REMAINDER As Long


        ' Convert.ToInt64 rounds to the nearest whole number and DivRem truncates toward zero
        ' before the +10. Examples: X = 37.6 becomes 38, then 3, then 40. X = -12 gives quotient
        ' -1, then 0.
        p1 = Math.DivRem(System.Convert.ToInt64(P.X), 10, REMAINDER)

        grid.X = ((p1 * 10) + 10)

        p2 = Math.DivRem(System.Convert.ToInt64(P.Y), 10, REMAINDER)

        grid.Y = ((p2 * 10) + 10)

        Return grid

    End Function

    'Handles the event that the form is closing
    Private Sub GameEngine_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' The first close request is cancelled and turned into Exiting, so ExitGame runs from the
        ' idle loop. When its Application.Exit raises this event again, Exiting is True and the
        ' window closes.
        If Not Exiting Then
            System.Console.WriteLine("Caught event : FormClosing.  Cancelled and set exiting=true")
            e.Cancel = True
            Exiting = True
        End If

    End Sub

    'handles sending mouse coord to the gui
    Private Sub GameEngine_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove


        ' Only in windowed mode and after the intro. During running play with no fade, the mouse
        ' position is updated and player 1's hands are checked. In any other GUI state only the
        ' position is updated.
        If bStarted Then
            If Windowed Then

                If GUI.State = Boxycraft.GUI.GUI_State.Game Then

                    If MyLevel.CurrentState = Level_Editor.State_Enum.Running Then

                        If GUI.Fading_State = Boxycraft.GUI.Enum_Fading_State.None Then

                            GUI.Mouse_Pos = New Vector2D(CSng(e.X), CSng(e.Y))

                            If Grabbing Then
                                MouseJoint.Anchor = New Vector2D(MouseJoint.Anchor.X + m_mouse.State.X, MouseJoint.Anchor.Y + m_mouse.State.Y)
                            End If

                            'Check if player is trying to grad mouse
                            Player1.CheckHands(Camera.TranslateVectorWorld(GUI.Mouse_Pos))

                        End If
                    End If

                Else

                    GUI.Mouse_Pos = New Vector2D(CSng(e.X), CSng(e.Y))

                End If
            End If
        End If

    End Sub

End Class
