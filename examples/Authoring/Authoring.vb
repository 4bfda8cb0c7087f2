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
        WriteLevelSelect("Menus\newLevelSelect", 2)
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
    Private Function NewLevel(ByVal name As String, ByVal physics As Physics, ByVal sounds As SoundFMOD) As Level_Editor
        physics.Reset()
        Dim camera As New Camera()
        camera.SetBounds(New Vector2D(0, 0), New Vector2D(2000, 1500))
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
        Dim spikes As Integer = level.AddBox(40, 540, 40, 40, 100, Material.enumMaterial.Death, Tex("objects\death.png"))
        level.LockObjectPosition(spikes)
        level.Grabbable(New Level_Editor.Pick_Structure(Level_Editor.Object_Category.PhysicsObject, spikes, 0)) = False
        level.AddFloor(New Vector2D(400, 450), New Vector2D(500, 450), 20, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        Dim crate As Integer = level.AddBox(450, 434, 30, 30, 10, Material.enumMaterial.Wood, Tex("objects\box.png"))
        level.AddCrystal_Ordinary(New Vector2D(600, 540))
        level.AddPartition(New Vector2D(1000, 0), 400, 1000, New Vector2D(1100, 500))
        level.Partition_SmartAddBodyToReset(0, New Level_Editor.Pick_Structure(Level_Editor.Object_Category.PhysicsObject, crate, 0))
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
        Dim wall As Integer = level.AddBox(1550, 480, 40, 200, 100, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        level.LockObjectPosition(wall)
        level.Grabbable(New Level_Editor.Pick_Structure(Level_Editor.Object_Category.PhysicsObject, wall, 0)) = False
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
        Dim wall As Integer = level.AddBox(1850, 480, 40, 200, 100, Material.enumMaterial.Metal, Tex("objects\floor.png"))
        level.LockObjectPosition(wall)
        level.Grabbable(New Level_Editor.Pick_Structure(Level_Editor.Object_Category.PhysicsObject, wall, 0)) = False
        level.AddCrystal_Ordinary(New Vector2D(1000, 540))
        level.SaveLevel(Target(path))
    End Sub

#End Region

End Module
