''' <summary>
''' The README's example: how a caller authors Boxycraft's menus, slideshows and levels through the
''' game's own editing calls (GraphicsMenu, LevelMenu, MessageBoxMenu, SlideShow and Level_Editor),
''' each ending in SaveMenu or SaveLevel. It reads the game's data beside its exe, as the game does,
''' and writes the binary files into the folder given as its argument (src/Resources, where they
''' ship); running it again reproduces them.
''' </summary>
Module Authoring

    Private TMan As New TextureManager()
    Private Grafix As DX_Grafix
    Private Fonts As FontRenderer
    Private OutputDir As String

    Sub Main(ByVal args() As String)
        OutputDir = IO.Path.GetFullPath(args(0))
        IO.Directory.SetCurrentDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources"))
        ' Every saved layout records the screen size it was made for.
        LoadSettings("Settings.txt")
        Grafix = New DX_Grafix(TMan)
        Grafix.Initialize(IntPtr.Zero, False)
        Fonts = New FontRenderer(Grafix, TMan)
        Fonts.LoadFont("fonts\font.fnt")

        WriteMainMenu("Menus\MainMenu.mnu")
        WriteLevelSelect("Menus\newLevelSelect", 3)
        WriteLevelSelect("Menus\newLevelSelect2", 2)
        WriteMessageMenu("Menus\PauseMenu.mnu")
        WriteMessageMenu("Menus\LevelComplete.mnu")
        WriteMessageMenu("Menus\gameover.mnu")

        WriteIntro("effects\box boy2")
        WriteTextShow("effects\count", New Vector2D(0, 0))
        WriteTextShow("effects\flip 2", New Vector2D(0, -70))
        WriteLevelCompleteShow("effects\level complete new 2")

        ' Outlines are stored subdivided, at the game's default spacing.
        SubDivideSize = 12.0F
        Dim physics As New Physics()
        Dim sounds As New SoundFMOD()
        WriteSoloLevel1("levels\level1.lvl", physics, sounds)
        WriteSoloLevel2("levels\level2.lvl", physics, sounds)
        WriteSoloLevel3("levels\level3.lvl", physics, sounds)
        WriteCoopLevel1("levels\coop1.lvl", physics, sounds)
        WriteCoopLevel2("levels\coop2.lvl", physics, sounds)
        sounds.Exit_FMOD()
        Console.WriteLine("Done.")
    End Sub

    Private Function Tex(ByVal path As String) As Integer
        Return TMan.AddTexture(Grafix.Device, path)
    End Function

    ''' <summary>
    ''' Where a file the game reads as path goes. Saving opens the file in place, so an older,
    ''' longer file is removed first.
    ''' </summary>
    Private Function Target(ByVal path As String) As String
        Target = IO.Path.Combine(OutputDir, path.Replace("\"c, IO.Path.DirectorySeparatorChar))
        IO.File.Delete(Target)
        Console.WriteLine("Writing {0}", path)
    End Function

#Region " Menus "

    Private Sub WriteMainMenu(ByVal path As String)
        Dim menu As New GraphicsMenu(Grafix, TMan)
        menu.ButtonAction(menu.AddButton(New Vector2D(412, 250), Tex("Graphics\solo.png"), 200, 50)) = GUI.ButtonEnum.LevelSelectSolo
        menu.ButtonAction(menu.AddButton(New Vector2D(412, 350), Tex("Graphics\coop.png"), 200, 50)) = GUI.ButtonEnum.LevelSelectCoop
        menu.ButtonAction(menu.AddButton(New Vector2D(412, 450), Tex("Graphics\exit.png"), 200, 50)) = GUI.ButtonEnum.ExitGame
        menu.SaveMenu(Target(path))
    End Sub

    ''' <summary>A Back button and one level button per level of the list, in a row.</summary>
    Private Sub WriteLevelSelect(ByVal path As String, ByVal nLevels As Integer)
        Dim menu As New LevelMenu(Grafix, TMan)
        menu.ButtonAction(menu.AddButton(New Vector2D(40, 680), Tex("Graphics\back.png"), 200, 50)) = GUI.ButtonEnum.Back
        For level As Integer = 1 To nLevels
            menu.LevelButton_Level(menu.AddLevelButton(New Vector2D(100 + 200 * level, 350), Tex("Graphics\level.png"), 64, 64)) = level
        Next
        menu.SaveMenu(Target(path))
    End Sub

    ''' <summary>The pause, level-complete and game-over menus share one layout.</summary>
    Private Sub WriteMessageMenu(ByVal path As String)
        Dim menu As New MessageBoxMenu(Grafix, TMan)
        menu.ButtonAction(menu.AddButton(New Vector2D(412, 250), Tex("Graphics\ok.png"), 200, 50)) = GUI.ButtonEnum.OK
        menu.ButtonAction(menu.AddButton(New Vector2D(412, 350), Tex("Graphics\restart.png"), 200, 50)) = GUI.ButtonEnum.RestartGame
        menu.ButtonAction(menu.AddButton(New Vector2D(412, 450), Tex("Graphics\levelselect.png"), 200, 50)) = GUI.ButtonEnum.LevelSelect
        menu.SaveMenu(Target(path))
    End Sub

#End Region

#Region " Slideshows "

    ''' <summary>
    ''' A show scales its slides by the screen size it was loaded with, so a new show is saved empty
    ''' and loaded back once before slides are added.
    ''' </summary>
    Private Function NewShow(ByVal path As String) As SlideShow
        Dim show As New SlideShow(Grafix, TMan, Fonts)
        Dim file As String = Target(path)
        show.SaveMenu(file)
        show.LoadMenu(file)
        Return show
    End Function

    ''' <summary>The intro: the box boy drops in from above the screen, turning once, in two seconds.</summary>
    Private Sub WriteIntro(ByVal path As String)
        Dim show As SlideShow = NewShow(path)
        Dim slide As SlideShow.Reduced_Animation
        slide.Graphic = show.AddGraphic(New Vector2D(512, 384), Tex("effects\box boy.png"), 128, 128)
        slide.nFrames = 0
        ReDim slide.Frames(0)
        slide.Frames(0).Points = New Physics2DDotNet.ALVector2D() {New Physics2DDotNet.ALVector2D(0, 512, -100), New Physics2DDotNet.ALVector2D(360, 512, 384)}
        slide.Frames(0).Scaling = New Vector2D() {New Vector2D(1, 1), New Vector2D(1, 1)}
        slide.Frames(0).Time = 2
        slide.Frames(0).Visible = True
        show.AddReducedFrame(slide)
        show.SaveMenu(Target(path))
    End Sub

    ''' <summary>One text item whose position, angle and scaling place text drawn by the game.</summary>
    Private Sub WriteTextShow(ByVal path As String, ByVal offset As Vector2D)
        Dim show As SlideShow = NewShow(path)
        show.Graphics_Type(show.AddGraphic(offset, Tex("effects\text.png"), 16, 16)) = SlideShow.Graphic_Type.Text
        show.SaveMenu(Target(path))
    End Sub

    ''' <summary>
    ''' Six pictures, in the order of SlideShow.Graphics_Enum, whose textures the game replaces with
    ''' the time and crystal counts: a label on the left of each row, its value on the right.
    ''' </summary>
    Private Sub WriteLevelCompleteShow(ByVal path As String)
        Dim show As SlideShow = NewShow(path)
        Dim placeholder As Integer = Tex("effects\text.png")
        show.AddGraphic(New Vector2D(620, 200), placeholder, 16, 16)    ' FirstTime
        show.AddGraphic(New Vector2D(400, 200), placeholder, 16, 16)    ' SecondTimeText
        show.AddGraphic(New Vector2D(620, 300), placeholder, 16, 16)    ' FirstCrystalCount
        show.AddGraphic(New Vector2D(400, 300), placeholder, 16, 16)    ' FirstCrystalCountText
        show.AddGraphic(New Vector2D(620, 400), placeholder, 16, 16)    ' SecondCrystalCount
        show.AddGraphic(New Vector2D(400, 400), placeholder, 16, 16)    ' SecondCrystalCountText
        show.SaveMenu(Target(path))
    End Sub

#End Region

#Region " Levels "

    ''' <summary>
    ''' Each level is built in an emptied editor: the physics is reset and the level cleared.
    ''' </summary>
    Private Function NewLevel(ByVal name As String, ByVal physics As Physics, ByVal sounds As SoundFMOD, Optional ByVal width As Single = 2000) As Level_Editor
        physics.Reset()
        Dim camera As New Camera()
        camera.SetBounds(New Vector2D(0, 0), New Vector2D(width, 1500))
        Dim level As New Level_Editor(Grafix, TMan, physics, camera, sounds)
        level.Initialise(True)
        level.Level_Name = name
        Return level
    End Function

    ''' <summary>
    ''' Solo level 1: a long metal floor with a deadly block behind the start, a grabbable crate on a
    ''' shelf, a crystal, a checkpoint halfway (respawning there puts the crate back) and the finish.
    ''' </summary>
    Private Sub WriteSoloLevel1(ByVal path As String, ByVal physics As Physics, ByVal sounds As SoundFMOD)
        Dim level As Level_Editor = NewLevel("First Steps", physics, sounds)
        level.Level_Start1 = New Vector2D(250, 500)
        level.Level_Start2 = New Vector2D(310, 500)
        level.Level_Finish1 = New Vector2D(1800, 540)
        level.AddFloor(New Vector2D(0, 580), New Vector2D(2000, 580), 40, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        AddBlock(level, 40, 540, 40, 40, Material.enumMaterial.Death, Tex("objects\death.png"))
        level.AddFloor(New Vector2D(400, 450), New Vector2D(500, 450), 20, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        Dim crate As Integer = level.AddBox(450, 434, 30, 30, 10, Material.enumMaterial.Wood, Tex("objects\box.png"))
        level.AddCrystal_Ordinary(New Vector2D(600, 540))
        level.AddPartition(New Vector2D(1000, 0), 400, 1000, New Vector2D(1100, 500))
        level.Partition_SmartAddBodyToReset(0, Body(crate))
        level.SaveLevel(Target(path))
    End Sub

    ''' <summary>Solo level 2: a floor, a crystal and the finish.</summary>
    Private Sub WriteSoloLevel2(ByVal path As String, ByVal physics As Physics, ByVal sounds As SoundFMOD)
        Dim level As Level_Editor = NewLevel("Long Run", physics, sounds)
        level.Level_Start1 = New Vector2D(200, 500)
        level.Level_Start2 = New Vector2D(260, 500)
        level.Level_Finish1 = New Vector2D(1400, 540)
        level.AddFloor(New Vector2D(0, 580), New Vector2D(1600, 580), 40, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        level.AddCrystal_Ordinary(New Vector2D(800, 540))
        level.SaveLevel(Target(path))
    End Sub

    Private Function Pick(ByVal category As Level_Editor.Object_Category, ByVal n As Integer, Optional ByVal item As Integer = 0) As Level_Editor.Pick_Structure
        Return New Level_Editor.Pick_Structure(category, n, item)
    End Function

    Private Function Body(ByVal n As Integer) As Level_Editor.Pick_Structure
        Return Pick(Level_Editor.Object_Category.PhysicsObject, n)
    End Function

    ''' <summary>An action on item; pos and force carry its place, velocity or speed.</summary>
    Private Function Act(ByVal type As Level_Editor.Action_Enum, ByVal item As Level_Editor.Pick_Structure, ByVal pos As Vector2D, ByVal force As Vector2D) As Level_Editor.Action_Structure
        Act.ActionType = type
        Act.Item = item
        Act.Pos.Linear = pos
        Act.Force.Linear = force
    End Function

    Private Sub AddSwitchAction(ByVal level As Level_Editor, ByVal n As Integer, ByVal activation As Level_Editor.Switch_Activation, ByVal action As Level_Editor.Action_Structure)
        Dim a As Level_Editor.Switch_Action_Type
        a.Action = action
        a.ActivationType = activation
        level.Switch_AddAction(n)
        level.Switch_Action(n, level.Switch_nActions(n)) = a
    End Sub

    ''' <summary>A fixed box that cannot be grabbed: only a motor moves it.</summary>
    Private Function AddBlock(ByVal level As Level_Editor, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal mat As Material.enumMaterial, ByVal texture As Integer) As Integer
        AddBlock = level.AddBox(x, y, width, height, 100, mat, texture)
        level.LockObjectPosition(AddBlock)
        level.Grabbable(Body(AddBlock)) = False
    End Function

    ''' <summary>
    ''' Solo level 3, a workshop of the devices the game drives, left to right: a timer makes a ball
    ''' behind the start hop with sparks; a spinning, pulsing, animated gear; a sensor switch starts
    ''' a platform moving to and fro with a hum that follows it; a click switch lights a fire and
    ''' shows a flame; a motor pushes a crate along and puts it back; a pool with waves and a
    ''' floating box, whose depths mute the waterfall and push the box; a bridge over a deadly pit;
    ''' a rope to swing on; a pendulum, a hinged pair, a welded pair and a post held upright; a line
    ''' that sets off an explosion among them; checkpoints after the pool and after the bridge.
    ''' </summary>
    Private Sub WriteSoloLevel3(ByVal path As String, ByVal physics As Physics, ByVal sounds As SoundFMOD)
        Dim level As Level_Editor = NewLevel("Workshop", physics, sounds, 3000)
        Dim floor As Integer = Tex("objects\floor.png")
        Dim box As Integer = Tex("objects\box.png")
        Dim metal As Material.enumMaterial = Material.enumMaterial.Metal
        Dim wood As Material.enumMaterial = Material.enumMaterial.Wood
        level.Level_Start1 = New Vector2D(150, 500)
        level.Level_Start2 = New Vector2D(210, 500)
        level.Level_Finish1 = New Vector2D(2950, 540)

        ' Ground: a pool from x 1300 to 1700, a pit from 2000 to 2318 with death at the bottom, and
        ' a wall at each end.
        level.AddFloor(New Vector2D(0, 580), New Vector2D(1300, 580), 40, metal, floor)
        AddBlock(level, 1290, 680, 20, 200, metal, floor)
        AddBlock(level, 1710, 680, 20, 200, metal, floor)
        level.AddFloor(New Vector2D(1280, 780), New Vector2D(1720, 780), 40, metal, floor)
        level.AddFloor(New Vector2D(1700, 580), New Vector2D(2000, 580), 40, metal, floor)
        level.AddFloor(New Vector2D(1950, 900), New Vector2D(2370, 900), 40, Material.enumMaterial.Death, Tex("objects\death.png"))
        level.AddFloor(New Vector2D(2318, 580), New Vector2D(3000, 580), 40, metal, floor)
        AddBlock(level, 10, 380, 20, 400, metal, floor)
        AddBlock(level, 2990, 380, 20, 400, metal, floor)

        ' Motor 0 carries the platform between x 500 and 800 once switch 0 starts it; sound 0 hums
        ' on it.
        Dim platform As Integer = AddBlock(level, 650, 430, 120, 20, metal, Tex("objects\platform.png"))
        Dim motor As Level_Editor.Reduced_Motors
        motor.Pos = New Vector2D(650, 400)
        motor.Item = Body(platform)
        motor.Force = New Physics2DDotNet.ALVector2D(0, 120, 0)
        motor.B1 = New Physics2DDotNet.ALVector2D(0, 500, 0)
        motor.B2 = New Physics2DDotNet.ALVector2D(0, 800, 0)
        motor.OnReachLimit = Level_Editor.Motor_Enum.ReverseForce
        motor.Actions = New Level_Editor.Action_Structure() {}
        motor.nActions = -1
        level.AddReducedMotor(motor)
        Dim hum As Level_Editor.Sound_Structure
        level.AddSound(sounds.AddSound("sounds\machine.mp3", False, True), New Vector2D(650, 430))
        level.GetSound(0, hum)
        hum.b3D = True
        hum.bLoop = True
        hum.Item = Body(platform)
        level.SetSound(0, hum)
        Dim s As Integer = level.AddSwitch(New Vector2D(350, 540))
        level.Switch_Distance(s) = 60
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.OnActivation, Act(Level_Editor.Action_Enum.StartMotor, Pick(Level_Editor.Object_Category.Motor, 0), Vector2D.Zero, Vector2D.Zero))
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.OnActivation, Act(Level_Editor.Action_Enum.PlaySound, Pick(Level_Editor.Object_Category.Sound, 0), Vector2D.Zero, Vector2D.Zero))

        ' Graphic 0, a gear turning, pulsing and flicking between two frames; graphic 1, a flame
        ' shown when switch 1 (a click switch) lights the fire beside it.
        Dim gear As Integer = level.AddGraphic(New Vector2D(250, 250), 64, 64, Tex("decor\gear1.png"))
        level.Graphics_Frames(gear) = New Integer() {Tex("decor\gear1.png"), Tex("decor\gear2.png")}
        level.Graphics_AnimSpeed(gear) = 0.3
        level.Graphics_Velocity(gear) = New Physics2DDotNet.ALVector2D(90, 0.2, 1)
        Dim flame As Integer = level.AddGraphic(New Vector2D(684, 500), 32, 48, Tex("decor\flame.png"))
        level.Graphics_Scaling(flame) = 0.4
        level.Visible(Pick(Level_Editor.Object_Category.Graphic, flame)) = False
        s = level.AddSwitch(New Vector2D(700, 500))
        level.Switch_TypeOf(s) = Level_Editor.Switch_Type.Click
        level.Switch_Distance(s) = 40
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.OnActivation, Act(Level_Editor.Action_Enum.SpawnFire, Pick(Level_Editor.Object_Category.none, 0), New Vector2D(700, 560), New Vector2D(0, -30)))
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.OnActivation, Act(Level_Editor.Action_Enum.ShowGraphic, Pick(Level_Editor.Object_Category.Graphic, flame), Vector2D.Zero, Vector2D.Zero))

        ' Motor 1 pushes a crate right; past x 1100 the crate is put back where it started.
        Dim crate As Integer = level.AddBox(900, 565, 30, 30, 10, wood, box)
        motor.Pos = New Vector2D(900, 520)
        motor.Item = Body(crate)
        motor.Force = New Physics2DDotNet.ALVector2D(0, 1000000, 0)
        motor.MaxV = New Physics2DDotNet.ALVector2D(0, 150, 0)
        motor.B1 = New Physics2DDotNet.ALVector2D(0, 880, 0)
        motor.B2 = New Physics2DDotNet.ALVector2D(0, 1100, 0)
        motor.OnReachLimit = Level_Editor.Motor_Enum.PerformActions
        motor.Active = True
        level.Motor_AddAction_ResetBody(level.AddReducedMotor(motor), Body(crate))

        ' Timer 0 makes a ball behind the start hop with sparks every 1.5 s, for ever.
        Dim ball As Integer = level.AddBall(60, 560, 15, 5, Material.enumMaterial.Rubber, Tex("objects\ball1.png"))
        level.AddTimer(New Vector2D(60, 480))
        level.Timer_Interval(0) = 1.5
        level.Timer_Loop(0) = True
        level.Timer_Enabled(0) = True
        level.Timer_AddAction(0)
        level.Timer_Action(0, 0) = Act(Level_Editor.Action_Enum.ApplyVelocity, Body(ball), Vector2D.Zero, New Vector2D(0, -500))
        level.Timer_AddAction(0)
        level.Timer_Action(0, 1) = Act(Level_Editor.Action_Enum.SpawnSparks, Pick(Level_Editor.Object_Category.none, 0), New Vector2D(60, 575), New Vector2D(200, 0))

        ' The pool, with waves, a floating box and sound 1, a waterfall. Swimming near the bottom
        ' (switch 2) mutes the waterfall and pushes the box right until the swimmer leaves.
        level.AddWater(New Vector2D(1300, 565), New Vector2D(1700, 780))
        level.Water_wavegenMin(0) = -3
        level.Water_wavegenMax(0) = 3
        level.Water_wavegenStep(0) = 4
        Dim floater As Integer = level.AddBox(1450, 600, 40, 40, 15, wood, box)
        level.AddSound(sounds.AddSound("sounds\waterfall.mp3", False, True), New Vector2D(1650, 600))
        Dim waterfall As Level_Editor.Sound_Structure
        level.GetSound(1, waterfall)
        waterfall.b3D = True
        waterfall.bLoop = True
        level.SetSound(1, waterfall)
        level.PlaySound(1)
        s = level.AddSwitch(New Vector2D(1500, 700))
        level.Switch_Distance(s) = 120
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.OnActivation, Act(Level_Editor.Action_Enum.PauseSound, Pick(Level_Editor.Object_Category.Sound, 1), Vector2D.Zero, Vector2D.Zero))
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.WhileActivated, Act(Level_Editor.Action_Enum.ApplyForce, Body(floater), Vector2D.Zero, New Vector2D(30, 0)))
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.OnDeactivate, Act(Level_Editor.Action_Enum.PlaySound, Pick(Level_Editor.Object_Category.Sound, 1), Vector2D.Zero, Vector2D.Zero))

        ' Chain 0, a bridge of planks over the pit, pinned at both ends; chain 1, a rope hanging
        ' from a pin at (2500, 306), to grab.
        level.AddBridge(Tex("objects\plank.png"), New Vector2D(2000, 575), 30, 10, 5, 2, 318, 20, 0.01, wood)
        Dim rope As New CustomPath(New Vector2D(2500, 300), 16, 16, 12)
        For y As Integer = 312 To 504 Step 12
            rope.AddPoint(New Vector2D(2500, y))
        Next
        level.AddRope(rope, Tex("objects\rope.png"), 2, 12, 20, 0.01, wood, CollisionInfo.CollisionGroup_Enum.Rope)
        level.AddFixedHingeJoint(Pick(Level_Editor.Object_Category.Chain, 1), New Vector2D(2500, 306))
        For c As Integer = 0 To 1
            level.Visible(Pick(Level_Editor.Object_Category.Chain, c)) = True
        Next
        level.Grabbable(Pick(Level_Editor.Object_Category.Chain, 1)) = True

        ' The joints: a pendulum on a fixed hinge, a hinged pair, a welded (stiff-hinged) pair and a
        ' post held upright by a fixed angle.
        Dim pendulum As Integer = level.AddBox(2700, 400, 30, 30, 10, metal, box)
        level.AddFixedHingeJoint(Body(pendulum), New Vector2D(2650, 350))
        Dim left As Integer = level.AddBox(2760, 565, 30, 30, 10, wood, box)
        Dim right As Integer = level.AddBox(2790, 565, 30, 30, 10, wood, box)
        level.AddHingeJoint(Body(left), Body(right), New Vector2D(2775, 565))
        Dim foot As Integer = level.AddBox(2850, 565, 20, 30, 10, wood, box)
        Dim arm As Integer = level.AddBox(2865, 545, 50, 10, 5, wood, box)
        level.AddStiffHingeJoint(Body(foot), Body(arm), New Vector2D(2850, 550))
        Dim post As Integer = level.AddBox(2900, 550, 10, 60, 5, wood, box)
        level.AddFixedAngleJoint(Body(post))

        ' Crossing x 2600 (switch 3, a line) sets off an explosion among them, with sparks.
        s = level.AddSwitch(New Vector2D(2600, 540))
        level.Switch_TypeOf(s) = Level_Editor.Switch_Type.RightLine
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.OnActivation, Act(Level_Editor.Action_Enum.Explosion, Pick(Level_Editor.Object_Category.none, 0), New Vector2D(2780, 600), Vector2D.Zero))
        AddSwitchAction(level, s, Level_Editor.Switch_Activation.OnActivation, Act(Level_Editor.Action_Enum.SpawnSparks, Pick(Level_Editor.Object_Category.none, 0), New Vector2D(2780, 570), New Vector2D(300, 0)))

        ' Checkpoints: after the pool (respawning puts the bridge back) and after the bridge
        ' (respawning puts the rope and the jointed boxes back).
        level.AddPartition(New Vector2D(1720, 0), 280, 1000, New Vector2D(1800, 500))
        level.Partition_SmartAddBodyToReset(0, Pick(Level_Editor.Object_Category.Chain, 0))
        level.AddPartition(New Vector2D(2330, 0), 670, 1000, New Vector2D(2400, 500))
        level.Partition_SmartAddBodyToReset(1, Pick(Level_Editor.Object_Category.Chain, 1))
        For Each b As Integer In New Integer() {pendulum, left, right, foot, arm, post}
            level.Partition_SmartAddBodyToReset(1, Body(b))
        Next

        level.AddCrystal_Ordinary(New Vector2D(1000, 540))
        level.AddCrystal_Ordinary(New Vector2D(1500, 700))
        level.AddCrystal_Ordinary(New Vector2D(2160, 540))
        level.AddCrystal_Ordinary(New Vector2D(2450, 540))
        level.SaveLevel(Target(path))
    End Sub

    ''' <summary>
    ''' Coop level 1: a floor with a crystal for each player and a wall just past the finish, where
    ''' both players gather.
    ''' </summary>
    Private Sub WriteCoopLevel1(ByVal path As String, ByVal physics As Physics, ByVal sounds As SoundFMOD)
        Dim level As Level_Editor = NewLevel("Side by Side", physics, sounds)
        level.Level_Start1 = New Vector2D(200, 500)
        level.Level_Start2 = New Vector2D(300, 500)
        level.Level_Finish1 = New Vector2D(1500, 540)
        level.AddFloor(New Vector2D(0, 580), New Vector2D(2000, 580), 40, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        AddBlock(level, 1550, 480, 40, 200, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        level.AddCrystal_Ordinary(New Vector2D(700, 540))
        level.AddCrystal_Ordinary(New Vector2D(900, 540))
        level.SaveLevel(Target(path))
    End Sub

    ''' <summary>Coop level 2: a longer floor with one crystal and the same wall past the finish.</summary>
    Private Sub WriteCoopLevel2(ByVal path As String, ByVal physics As Physics, ByVal sounds As SoundFMOD)
        Dim level As Level_Editor = NewLevel("Hand in Hand", physics, sounds)
        level.Level_Start1 = New Vector2D(200, 500)
        level.Level_Start2 = New Vector2D(300, 500)
        level.Level_Finish1 = New Vector2D(1800, 540)
        level.AddFloor(New Vector2D(0, 580), New Vector2D(2200, 580), 40, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        AddBlock(level, 1850, 480, 40, 200, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        level.AddCrystal_Ordinary(New Vector2D(1000, 540))
        level.SaveLevel(Target(path))
    End Sub

#End Region

End Module
