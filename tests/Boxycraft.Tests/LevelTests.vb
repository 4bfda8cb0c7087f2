Imports AdvanceMath

''' <summary>
''' Levels authored through Level_Editor's editing calls, saved by SaveLevel and loaded back by
''' LoadLevel as the game loads them.
''' </summary>
Public Class LevelTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh texture manager,
    ''' device, physics, sound system and editor, which Dispose releases afterwards.
    ''' </summary>
    Private ReadOnly TMan As New TextureManager()
    Private ReadOnly Grafix As New DX_Grafix(TMan)
    Private ReadOnly Physics As New Physics()
    Private ReadOnly Sounds As New SoundFMOD()
    Private ReadOnly Level As Level_Editor

    Public Sub New()
        ' Settings.txt and the textures are read relative to the Resources folder beside the test
        ' assembly.
        Directory.SetCurrentDirectory(Path.Combine(Path.GetDirectoryName(GetType(LevelTests).Assembly.Location), "Resources"))
        LoadSettings("Settings.txt")
        SubDivideSize = 12.0F
        Grafix.Initialize(IntPtr.Zero, False)
        Dim camera As New Camera()
        camera.SetBounds(New Vector2D(0, 0), New Vector2D(2000, 1500))
        Level = New Level_Editor(Grafix, TMan, Physics, camera, Sounds)
        Level.Initialise(False)
    End Sub

    Private Shared Function Pick(ByVal n As Integer) As Level_Editor.Pick_Structure
        Return New Level_Editor.Pick_Structure(Level_Editor.Object_Category.PhysicsObject, n, 0)
    End Function

    Private Sub Load(ByVal path As String)
        Physics.Reset()
        ' Loading continues while IsLoading is true. It is polled every 10 ms for up to 10 s of
        ' wall-clock time, and a load still running then fails the test.
        Level.LoadLevel(path)
        Dim until As Date = Date.Now.AddSeconds(10)
        While Level.IsLoading And Date.Now < until
            Threading.Thread.Sleep(10)
        End While
        Assert.False(Level.IsLoading)
    End Sub

    <Fact>
    Public Sub SavedLevelLoadsBackWithTheSameObjects()
        Dim floorTex As Integer = TMan.AddTexture(Grafix.Device, "objects\floor.png")
        Level.Level_Name = "Round Trip"
        Level.Level_Start1 = New Vector2D(250, 500)
        Level.Level_Finish1 = New Vector2D(1800, 540)
        Level.AddFloor(New Vector2D(0, 580), New Vector2D(2000, 580), 40, Material.enumMaterial.Metal, floorTex)
        Dim spikes As Integer = Level.AddBox(40, 540, 40, 40, 100, Material.enumMaterial.Death, floorTex)
        Level.LockObjectPosition(spikes)
        ' The locked, non-grabbable Death box must come back with the same material and flag.
        Level.Grabbable(Pick(spikes)) = False
        Dim crate As Integer = Level.AddBox(450, 434, 30, 30, 10, Material.enumMaterial.Wood, floorTex)
        Level.AddCrystal_Ordinary(New Vector2D(600, 540))
        ' The partition starts at (1000, 0), is 400 wide and 1000 high, and respawns at (1100,
        ' 500). The crate is added to partition 0's reset list, whose first entry must come back
        ' as the same pick.
        Level.AddPartition(New Vector2D(1000, 0), 400, 1000, New Vector2D(1100, 500))
        Level.Partition_SmartAddBodyToReset(0, Pick(crate))
        ' The positions of objects 0 to 2 are taken before saving, and Assert.Equal compares the
        ' arrays element by element after the reload.
        Dim positions() As Vector2D = {Level.GetObjectPos(0), Level.GetObjectPos(1), Level.GetObjectPos(2)}
        Dim file As String = Path.GetTempFileName()
        Level.SaveLevel(file)

        Load(file)
        Assert.Equal("Round Trip", Level.Level_Name)
        Assert.Equal(New Vector2D(1800, 540), Level.Level_Finish1)
        Assert.Equal(positions, {Level.GetObjectPos(0), Level.GetObjectPos(1), Level.GetObjectPos(2)})
        Assert.Equal(Material.enumMaterial.Death, Level.Mat(Pick(spikes)))
        Assert.False(Level.Grabbable(Pick(spikes)))
        Assert.Equal(New Vector2D(600, 540), Level.Crystal_Pos(0))
        Assert.Equal(Pick(crate), Level.Partition_BodiesToReset_Pick(0, 0))
    End Sub

    <Fact>
    Public Sub PathsPlaceTheirObjectsOnTheirOwnPoints()
        ' A freehand path down and then right, one point every 20: objects sit on its points.
        Dim rope As New CustomPath(New Vector2D(100, 100), 10, 10, 20)
        rope.AddPoint(New Vector2D(100, 120))
        rope.AddPoint(New Vector2D(120, 120))
        Dim box(4) As Microsoft.DirectX.Vector2
        rope.TransformObject(1, box)
        Assert.Equal({115.0F, 115.0F}, {box(0).X, box(0).Y})
        Dim centre As Vector2D, corners(3) As Vector2D
        rope.AddObject(centre, corners)
        rope.AddObject(centre, corners)
        Assert.Equal(New Vector2D(120, 120), centre)
        ' Boxes 20 wide, 5 apart, from (0, 0): box 0 is centred at (10, 10), box 2 at (60, 10).
        Dim bridge As New StraightPath(New Vector2D(0, 0), 100, 20, 20, 5)
        ' Box i is centred at x = i × (20 + 5) + 10, so box 2 sits at 2 × 25 + 10 = 60, and at y =
        ' 20 / 2 = 10.
        Assert.Equal({New Vector2D(10, 10), New Vector2D(60, 10)}, {bridge.GetPoint(0), bridge.GetPoint(2)})
    End Sub

    <Fact>
    Public Sub JointsReturnTheirIndexAndCrystalsAreGlass()
        Dim a As Integer = Level.AddBox(100, 100, 20, 20, 1, Material.enumMaterial.Wood, 0)
        Dim b As Integer = Level.AddBox(130, 100, 20, 20, 1, Material.enumMaterial.Wood, 0)
        ' The hinge is joint 0 and the fixed-angle joint added after it is 1, so both kinds are
        ' numbered in one sequence.
        Assert.Equal(0, Level.AddHingeJoint(Pick(a), Pick(b), New Vector2D(115, 100)))
        Assert.Equal(1, Level.AddFixedAngleJoint(Pick(a)))
        Dim crystal As Integer = Level.AddCrystal_Ordinary(New Vector2D(300, 100))
        ' A crystal is picked with the Crystal category and its own index, and is expected to be
        ' Glass.
        Assert.Equal(Material.enumMaterial.Glass, Level.Mat(New Level_Editor.Pick_Structure(Level_Editor.Object_Category.Crystal, crystal, 0)))
    End Sub

    <Fact>
    Public Sub SavedWaterTextureAndMotorActionsLoadBack()
        ' Object 0 is deleted before the save, so the crate, object 1, is saved as object 0.
        Level.AddBox(100, 100, 20, 20, 1, Material.enumMaterial.Wood, 0)
        Dim crate As Integer = Level.AddBox(200, 100, 20, 20, 1, Material.enumMaterial.Wood, 0)
        Level.DeleteObject(Pick(0))
        Dim motor As Level_Editor.Reduced_Motors
        motor.Actions = New Level_Editor.Action_Structure() {}
        ' An empty action array with nActions -1, the last-index count for none, gives a motor
        ' with no actions before the reset action is added.
        motor.nActions = -1
        Level.Motor_AddAction_ResetBody(Level.AddReducedMotor(motor), Pick(crate))
        Level.AddWater(New Vector2D(0, 500), New Vector2D(400, 700), 0.05F, 3, 3, 0.9F, 10)
        Level.Water_Texture = TMan.AddTexture(Grafix.Device, "objects\rope.png")
        Dim file As String = Path.GetTempFileName()
        Level.SaveLevel(file)
        ' Before the reload, the action still names the crate by its index in memory, 1. After the
        ' reload it names it by its saved index, 0.
        Assert.Equal(Pick(crate), Level.CreateReducedMotor(0).Actions(0).Item)

        ' The texture is changed after saving, so rope.png after the reload shows that the water
        ' texture was read from the file.
        Level.Water_Texture = TMan.AddTexture(Grafix.Device, "objects\plank.png")
        Load(file)
        Assert.Equal(Pick(0), Level.CreateReducedMotor(0).Actions(0).Item)
        Assert.Equal(0.05F, Level.Water_Density(0))
        Assert.Equal("objects\rope.png", TMan.GetTexturePath(Level.Water_Texture))
    End Sub

    <Fact>
    Public Sub ASpinningBoxStirsTheWaterAsItsCornersMove()
        ' A still box spinning where it enters the water, on screen: one lower corner rises, the
        ' other sinks.
        Level.AddWater(New Vector2D(1200, 900), New Vector2D(1600, 1100))
        Dim box As Integer = Level.AddBox(1400, 900, 40, 40, 1, Material.enumMaterial.Wood, 0)
        ' ALVector2D puts the angular part first, so the box spins at 10 with no linear motion.
        ' UpdateWater is then called once by hand.
        Level.ObjectVelocity(box) = New Physics2DDotNet.ALVector2D(10, 0, 0)
        Level.UpdateWater()
        ' The private Water array, its element's Logic field and the WaveFluidLogic's wave are
        ' reached through reflection.
        Dim water As Object = CType(GetType(Level_Editor).GetField("Water", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Level), Array).GetValue(0)
        Dim wave As Physics2DDotNet.WaveController = CType(water.GetType().GetField("Logic").GetValue(water), Physics2DDotNet.PhysicsLogics.WaveFluidLogic).wave
        ' The corners at x 1380 and 1420 lie nearest nodes 9 and 10 of the 20.
        Assert.NotEqual(0.0F, wave.CurrentWave(9))
        ' Spinning about its centre, the box moves its two lower corners by equal amounts in
        ' opposite directions, so the two node values must be opposite.
        Assert.Equal(-wave.CurrentWave(9), wave.CurrentWave(10))
    End Sub

    <Fact>
    Public Sub LevelFilesWithASuperCrystalOrCutShortLoad()
        Level.AddCrystal_Ordinary(New Vector2D(600, 540))
        Level.AddCrystal_Ordinary(New Vector2D(700, 540))
        Dim file As String = Path.GetTempFileName()
        Level.SaveLevel(file)
        ' Crystal 1 becomes a Super crystal: its Type lies just before its infinite Lifespan, the
        ' last infinity in the file.
        Dim bytes() As Byte = IO.File.ReadAllBytes(file)
        ' The search starts at the last four bytes and steps back one byte at a time until they
        ' read as float positive infinity, the last one in the file. The byte 4 before that is
        ' overwritten with Super.
        Dim at As Integer = bytes.Length - 4
        While BitConverter.ToSingle(bytes, at) <> Single.PositiveInfinity
            at -= 1
        End While
        bytes(at - 4) = CByte(Level_Editor.Crystal_Enum.Super)
        IO.File.WriteAllBytes(file, bytes)
        Load(file)
        ' With crystal 1 made a Super crystal, the test expects Crystals_Count 0 and crystal 0
        ' still at (600, 540).
        Assert.Equal(0, Level.Crystals_Count)
        Assert.Equal(New Vector2D(600, 540), Level.Crystal_Pos(0))

        ' Cut inside crystal 1, the load ends, and file 1 is free for the next save.
        Array.Resize(bytes, at)
        IO.File.WriteAllBytes(file, bytes)
        Load(file)
        Level.SaveLevel(file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each instance makes its own physics and FMOD system, so both are released after every
        ' test.
        Physics.Dispose()
        Sounds.Exit_FMOD()
    End Sub

End Class
