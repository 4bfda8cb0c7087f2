' The game keeps its settings, level lists and profile in shared module state, so the tests run
' one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The settings, level-list and profile files of GlobalMod: loading, the range checks that throw,
''' and saving and reading back; and the TextureManager's cache of image files by path.
''' </summary>
Public Class GlobalModTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty folder, named with
    ''' a GUID in N form (32 hex digits, no hyphens).
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "boxycraft-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    ''' <summary>
    ''' Returns the full path so that calls can be nested as arguments when the list and profile
    ''' files are built.
    ''' </summary>
    Private Function WriteText(name As String, ParamArray lines() As String) As String
        Dim p As String = Path.Combine(Dir, name)
        File.WriteAllLines(p, lines)
        Return p
    End Function

    ''' <summary>A level file starts with an Int32 length and the level's name.</summary>
    Private Function WriteLevel(name As String, levelName As String) As String
        ' Writing a byte array adds no length prefix of its own, so the file is a four-byte
        ' little-endian Int32 followed by the raw ASCII name. An empty name writes a length of 0
        ' and nothing more.
        Dim p As String = Path.Combine(Dir, name)
        Using w As New BinaryWriter(File.Create(p))
            w.Write(levelName.Length)
            w.Write(Text.Encoding.ASCII.GetBytes(levelName))
        End Using
        Return p
    End Function

    ''' <summary>A solo list of two levels (the second unnamed) and a coop list of one.</summary>
    Private Sub LoadTwoLists()
        ' After the count, each level takes a line pair: its level file path and a loading-screen
        ' path. The screen file here is an empty text file, and only its path goes into the lists.
        Dim screen As String = WriteText("loading.png", "")
        LoadLevels1(WriteText("solo.txt", "2", WriteLevel("a.lvl", "First Steps"), screen, WriteLevel("b.lvl", ""), screen))
        LoadLevels2(WriteText("coop.txt", "1", WriteLevel("c.lvl", "Together"), screen))
    End Sub

    <Fact>
    Public Sub SettingsSetTheScreenAndRefuseASmallOne()
        LoadSettings(WriteText("Settings.txt", "1024", "768"))
        Assert.Equal(1024, ScreenWidth)
        Assert.Equal(768, ScreenHeight)
        Assert.Equal(192.0F, Button_ScaleDistance)

        ' Assert.Throws passes only for exactly Exception, not a subclass, so both a 600×480
        ' screen and a missing file must raise the base type.
        Assert.Throws(Of Exception)(Sub() LoadSettings(WriteText("Small.txt", "600", "480")))
        Assert.Throws(Of Exception)(Sub() LoadSettings(Path.Combine(Dir, "missing.txt")))
    End Sub

    <Fact>
    Public Sub LevelListsTakeTheNamesFromTheLevelFiles()
        LoadTwoLists()
        ' nLevels holds the last index, not the count: two solo levels give 1 and one coop level
        ' gives 0. The unnamed level falls back to Level plus its one-based position.
        Assert.Equal(1, Levels(0).nLevels)
        Assert.Equal("First Steps", Levels(0).Levels(0).Name)
        Assert.Equal("Level 2", Levels(0).Levels(1).Name)
        Assert.Equal(0, Levels(1).nLevels)
        Assert.Equal("Together", Levels(1).Levels(0).Name)
    End Sub

    <Fact>
    Public Sub LevelListsRefuseAnEmptyListAndAMissingLevel()
        Dim screen As String = WriteText("loading.png", "")
        Assert.Throws(Of Exception)(Sub() LoadLevels1(WriteText("empty.txt", "0")))
        Assert.Throws(Of Exception)(Sub() LoadLevels2(WriteText("gone.txt", "1", Path.Combine(Dir, "gone.lvl"), screen)))
    End Sub

    <Fact>
    Public Sub ProfileUnlocksTheLevelsUpToTheHighest()
        LoadTwoLists()
        ' The lines are: highest solo level, highest coop level, then a best time and crystal
        ' count for each solo level and then for each coop level, 2 + 2×2 + 2×1 = 8 lines.
        LoadProfile(WriteText("Profile.txt", "2", "1", "75", "3", "0", "0", "40", "2"))
        Assert.True(Levels(0).Levels(1).Enabled)
        Assert.Equal(75, Levels(0).Levels(0).BestTime)
        Assert.Equal(3, Levels(0).Levels(0).CrystalsCollected)
        Assert.Equal(40, Levels(1).Levels(0).BestTime)

        LoadProfile(WriteText("Profile1.txt", "1", "1", "0", "0", "0", "0"))
        Assert.True(Levels(0).Levels(0).Enabled)
        Assert.False(Levels(0).Levels(1).Enabled)
    End Sub

    <Fact>
    Public Sub ProfileRefusesAHighestLevelOutsideTheLists()
        LoadTwoLists()
        ' Each file names a highest level outside the lists: solo 3 of 2, solo 0, and coop 2 of 1.
        Assert.Throws(Of Exception)(Sub() LoadProfile(WriteText("p1.txt", "3", "1", "0", "0", "0", "0", "0", "0", "0", "0")))
        Assert.Throws(Of Exception)(Sub() LoadProfile(WriteText("p2.txt", "0", "1", "0", "0")))
        Assert.Throws(Of Exception)(Sub() LoadProfile(WriteText("p3.txt", "1", "2", "0", "0", "0", "0", "0", "0")))
    End Sub

    <Fact>
    Public Sub SavedProfileReadsBack()
        LoadTwoLists()
        Dim p As String = WriteText("Profile.txt", "1", "1", "0", "0", "0", "0")
        LoadProfile(p)
        ' The file's 1 unlocked only the first level. Setting HighestLevelSolo to 1 here must
        ' survive the save and enable the second level on reload.
        HighestLevelSolo = 1
        Levels(0).Levels(1).BestTime = 52
        Levels(0).Levels(1).CrystalsCollected = 4
        SaveProfile(p)

        ' A fresh LevelInfo clears the values held in memory, so what the asserts see can only
        ' come from the file.
        Levels(0).Levels(1) = New LevelInfo()
        LoadProfile(p)
        Assert.Equal(1, HighestLevelSolo)
        Assert.True(Levels(0).Levels(1).Enabled)
        Assert.Equal(52, Levels(0).Levels(1).BestTime)
        Assert.Equal(4, Levels(0).Levels(1).CrystalsCollected)

        ' A profile path whose file does not exist is expected to throw rather than be created.
        Assert.Throws(Of Exception)(Sub() SaveProfile(Path.Combine(Dir, "none.txt")))
    End Sub

    <Fact>
    Public Sub AnImageMissingAtTheFirstLoadIsLoadedOnceItIsThere()
        Dim tman As New TextureManager()
        Dim a As String = Path.Combine(Dir, "a.png"), b As String = Path.Combine(Dir, "b.png")
        ' These first loads fail, but that must not stop later loads of the same paths from
        ' succeeding once the 3×2 images are written.
        Assert.ThrowsAny(Of Exception)(Sub() tman.AddTexture(Nothing, a))
        Assert.ThrowsAny(Of Exception)(Sub() tman.AddTextureEx(Nothing, b, 0, 0, 0))
        Using bmp As New Drawing.Bitmap(3, 2)
            bmp.Save(a, Drawing.Imaging.ImageFormat.Png)
            bmp.Save(b, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim w, h As Integer
        tman.GetDimensions(tman.AddTexture(Nothing, a), w, h)
        Assert.Equal({3, 2}, {w, h})
        tman.GetDimensions(tman.AddTextureEx(Nothing, b, 0, 0, 0), w, h)
        Assert.Equal({3, 2}, {w, h})
    End Sub

End Class
