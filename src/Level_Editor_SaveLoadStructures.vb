' Saves a level to a binary file and loads it back, turning the file's flat "Reduced" records into
' live level content. SaveLevel calls CompileReduced to fill the Reduced arrays from the current
' level, then writes the header (name, start and finish points, camera bounds, texture and effects
' paths) and each array preceded by its upper bound. LoadLevel resets the level on the calling
' thread and starts a background thread that reads the same fields in the same order, checking
' each length and count against the bytes left in the file. On success the thread calls
' CompileLevel_Edit, which adds each record to the running level. The Reduced arrays and
' EffectsPath are the shared state between the reader and CompileLevel_Edit, and both the writer
' and the reader use file number 1.
Option Explicit On 
Imports AdvanceMath
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Physics2DDotNet
Imports Physics2DDotNet.Math2D
Imports Physics2DDotNet.Colliders
Imports Physics2DDotNet.Shapes
Imports Physics2DDotNet.Joints
Imports Physics2DDotNet.Math
Imports System.IO
Imports System.Threading

Partial Public Class Level_Editor

#Region "Variable Declarations"

#Region "Main"
    ''' <summary>
    ''' Effects file path read from the level file; CompileLevel_Edit loads effects only when it is
    ''' not empty.
    ''' </summary>
    Private EffectsPath As String

#End Region

#End Region

#Region "Edited Variable Declarations"

#Region "Graphics"

#End Region 'Holds background properties

#Region "Loading"
    ''' <summary>
    ''' Progress of the background loader; only 0, 99 and 100 are ever set, and it is written on the
    ''' loader thread.
    ''' </summary>
    Private LoadingPercentage As Single

#End Region

#Region "Level Properties"

#Region "State Variables"

#End Region

#End Region

#Region "Object Writing and storing"
    ''' <summary>
    ''' Saved forms of level content: SaveLevel writes these arrays after CompileReduced fills them,
    ''' LoadLevel_Background fills them from the file, and CompileLevel_Edit turns them back into
    ''' live items. An empty array is stored as upper bound -1.
    ''' </summary>
    Private ReducedJoints As Reduced_Joint()
    Private ReducedWater As Reduced_Water()
    Private ReducedGraphics As Reduced_Graphics()
    Private ReducedMotors As Reduced_Motors()
    Private ReducedCrystals As Reduced_Crystal()
    Private ReducedPartitions As Reduced_Partition()
    Private ReducedSwitches As Reduced_Switch()
    Private ReducedTimers As Reduced_Timer()
    Private ReducedSounds As Reduced_Sound()

#End Region

#Region "Waves"

#End Region
#End Region

#Region "Level Write Functions"

    ''' <summary>
    ''' Rebuilds the level from the Reduced arrays in a fixed order: objects, crystals, chains,
    ''' joints, graphics, switches, water, motors, partitions, timers, then sounds. Joints are added
    ''' after objects, crystals and chains already exist, because each joint names its bodies by
    ''' Pick_Structure category and item index. The physics engine is paused here and is not resumed
    ''' in this method.
    ''' </summary>
    Public Sub CompileLevel_Edit()
        Dim i As Integer

        PEngine.Pause()
        CalculateBackground()

#Region "Render Effects Setup"
        ' An empty path, which is what a level saved without effects holds, leaves ShowEffects
        ' unchanged and loads no effects.
        If EffectsPath <> "" Then
            ShowEffects = True
            Effects_LoadFromFile(EffectsPath)
        End If
#End Region 'Sets up the effects engine to display effects

        ' A ReDim to upper bound -1 gives a zero-length array, so each loop below runs zero times
        ' for an empty category.
        For i = 0 To ReducedObjects.Length - 1 'Adds the objects to the level  
            AddReducedObject(ReducedObjects(i))
        Next

        For i = 0 To ReducedCrystals.Length - 1
            AddReducedCrystal(ReducedCrystals(i))
        Next

        For i = 0 To ReducedChains.Length - 1
            AddReducedChain(ReducedChains(i))
        Next

        For i = 0 To ReducedJoints.Length - 1
            ' Each joint type passes only the fields its Add method takes; the fixed kinds read B1
            ' alone and ignore B2.
            If ReducedJoints(i).Type = Joint_Enum.Hinge Then
                AddHingeJoint(ReducedJoints(i).B1, ReducedJoints(i).B2, ReducedJoints(i).A1, ReducedJoints(i).A2, ReducedJoints(i).Disttol, ReducedJoints(i).Softness)
            ElseIf ReducedJoints(i).Type = Joint_Enum.StiffHinge Then
                AddStiffHingeJoint(ReducedJoints(i).B1, ReducedJoints(i).B2, ReducedJoints(i).A1, ReducedJoints(i).A2, ReducedJoints(i).Softness, ReducedJoints(i).Disttol, ReducedJoints(i).SoftnessA, ReducedJoints(i).Angle)
            ElseIf ReducedJoints(i).Type = Joint_Enum.FixedHinge Then
                AddFixedHingeJoint(ReducedJoints(i).B1, ReducedJoints(i).A1, ReducedJoints(i).A2, ReducedJoints(i).Disttol, ReducedJoints(i).Softness)
            ElseIf ReducedJoints(i).Type = Joint_Enum.Angle Then
            ElseIf ReducedJoints(i).Type = Joint_Enum.FixedAngle Then
                AddFixedAngleJoint(ReducedJoints(i).B1, ReducedJoints(i).Softness, ReducedJoints(i).Angle)
            End If

        Next

        For i = 0 To ReducedGraphics.Length - 1
            AddReducedGraphic(ReducedGraphics(i))
        Next

        For i = 0 To ReducedSwitches.Length - 1
            AddReducedSwitch(ReducedSwitches(i))
        Next

        For i = 0 To ReducedWater.Length - 1
            AddReducedWater(ReducedWater(i))
        Next

        For i = 0 To ReducedMotors.Length - 1
            AddReducedMotor(ReducedMotors(i))
        Next

        For i = 0 To ReducedPartitions.Length - 1
            AddReducedPartition(ReducedPartitions(i))
        Next

        For i = 0 To ReducedTimers.Length - 1
            AddReducedTimer(ReducedTimers(i))
        Next

        For i = 0 To ReducedSounds.Length - 1
            AddReducedSound(ReducedSounds(i))
        Next

    End Sub
#End Region

#Region "Save/Load Functions"

    ''' <summary>
    ''' File layout: Int32 length then characters for each string, raw Vector2D values, then for
    ''' each category an Int32 upper bound followed by that many plus one records. For example,
    ''' three objects write 2 and then three Reduced_Object records; none writes -1 and nothing
    ''' else. The order here must match LoadLevel_Background read for read.
    ''' </summary>
    Public Sub SaveLevel(ByVal Path As String)
        Dim Length As Integer = 0
        Dim n As Integer
        Dim s As String
        Dim Temp() As Integer

        ' Refreshes the Reduced arrays from the live level so the file reflects the current edits.
        CompileReduced()

        ' Binary mode makes FilePut write values back to back with no record padding, which the
        ' loader relies on when it reads them in sequence.
        FileOpen(1, Path, OpenMode.Binary)
        Try
            ' Comparing a String with = Nothing is true for both Nothing and "", so either case
            ' writes a zero length.
            If LevelName = Nothing Then
                Length = 0
            Else
                Length = LevelName.Length
            End If
            ' Binary FilePut writes only the characters of a string, so this prefix is the only
            ' way the loader knows how large a buffer to allocate.
            FilePut(1, Length)
            FilePut(1, LevelName)

            ' Start and finish points and the two camera bounds are written as raw structures; the
            ' loader reads them back in this same order.
            FilePut(1, LevelStart1)
            FilePut(1, LevelStart2)
            FilePut(1, LevelFinish1)
            FilePut(1, LevelFinish2)
            FilePut(1, Camera.BoundsP1)
            FilePut(1, Camera.BoundsP2)

            ' The texture is stored by path rather than by texture index, so the loader can add it
            ' again through TMan.AddTexture.
            s = TMan.GetTexturePath(BackgroundTex)
            Length = s.Length
            FilePut(1, Length)
            FilePut(1, s)
            ' BackgroundScale has a fixed size and needs no prefix.
            FilePut(1, BackgroundScale)

            s = TMan.GetTexturePath(WaterTex)
            Length = s.Length
            FilePut(1, Length)
            FilePut(1, s)

            ' An effects file name is written only when effects are shown and a name is set; in
            ' every other case a zero length and an empty string are written.
            If ShowEffects = True Then
                If Effects.FileName <> "" Then
                    s = Effects.FileName
                Else : s = ""
                End If
            Else
                s = ""
            End If

            Length = s.Length
            FilePut(1, Length)
            FilePut(1, s)

            ' Upper bound, not count: the loader ReDims to this value directly, and -1 both marks
            ' an empty array and skips writing the elements.
            n = ReducedObjects.Length - 1
            FilePut(1, n)
            ' With ArrayIsDynamic False no bounds descriptor is written, so the element count
            ' comes only from the preceding n.
            If n <> -1 Then FilePut(1, ReducedObjects, , False)

            n = ReducedChains.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedChains, , False)

            n = ReducedJoints.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedJoints, , False)

            n = ReducedGraphics.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedGraphics, , False)

            n = ReducedSwitches.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedSwitches, , False)

            n = ReducedWater.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedWater, , False)

            n = ReducedMotors.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedMotors, , False)

            n = ReducedCrystals.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedCrystals, , False)

            n = ReducedPartitions.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedPartitions, , False)

            n = ReducedTimers.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedTimers, , False)

            n = ReducedSounds.Length - 1
            FilePut(1, n)
            If n <> -1 Then FilePut(1, ReducedSounds, , False)

        Finally
            ' Passing the file number closes only file 1. FileClose with no arguments would close
            ' every open file. A failed write still closes it before the error reaches the caller.
            Temp = New Integer() {1}
            FileClose(Temp)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the level on the caller's thread, then returns at once while LoadLevel_Background
    ''' does the reading. Callers watch bLoading and LoadingPercentage to see when loading ends.
    ''' </summary>
    Public Sub LoadLevel(ByVal path As String)
        Dim LoadingThread As Thread

        Clear()
        Effects = Nothing
        bLevelComplete = False
        ' Sounds are flagged paused before the old level's content is replaced.
        SoundsPaused = True

        ' bLoading is set before the thread starts, so it is already true when LoadLevel returns.
        bLoading = True
        State = State_Enum.Loading

        LoadingThread = New Thread(AddressOf LoadLevel_Background)
        LoadingThread.Name = "BackgroundLoadThread"
        ' As a background thread, the loader does not keep the process alive if the application
        ' exits mid-load.
        LoadingThread.IsBackground = True
        ' The path is handed to LoadLevel_Background as the thread's start parameter.
        LoadingThread.Start(path)
    End Sub
    ''' <summary>
    ''' Reads fields in exactly the order SaveLevel writes them. Any bad length, bad count or read
    ''' error goes through AbortLoad_Background, which closes the file and clears bLoading. Fields
    ''' already read before the failure, such as LevelName or the camera bounds, keep their new
    ''' values.
    ''' </summary>
    Private Sub LoadLevel_Background(ByVal path As String)

        Dim Length As Integer = 0
        Dim n As Integer = nObjects
        Dim sTemp As String
        Dim p1, p2 As Vector2D
        Dim Exception As Exception
        ' Zero vector used to reset p1 and p2 before the camera bounds are read.
        Dim Void As New Vector2D
        ' FileGet's structure overload takes a ByRef ValueType and reads according to the runtime
        ' type of the boxed value. Each Vector2D is therefore boxed into Temp first, so the read
        ' uses the Vector2D layout, and is then unboxed with CType.
        Dim Temp As ValueType
        Dim iTemp() As Integer

        If n = -1 Then n = 0

        Console.WriteLine("LevelEditor.LoadLevel_Background thread started : {0} : Time {1}", path, HiResTimer.GetTime())

        sTemp = ""
        ' Without a file nothing is opened, so only bLoading needs clearing here.
        If Not File.Exists(path) Then
            ShowMessage(String.Format("Level.Loadlevel : File {0} does not exist", path), Message_Structure.ErrorMessage)
            bLoading = False
            Exit Sub
        End If

        Try
            ' If the open fails, the loader clears bLoading and returns without showing a message.
            FileOpen(1, path, OpenMode.Binary)
        Catch Exception
            bLoading = False
            Exit Sub
        End Try

        Try
            LoadingPercentage = 0.0F

            'Level Name ------------------------------------------------
            FileGet(1, Length)
            ' Rejects a negative length or one longer than the bytes remaining, before any buffer
            ' of that size is allocated.
            If Not FitsInFile(Length) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ' FileGet fills a string with as many characters as it already holds, so this buffer
            ' of Length spaces sets how many characters are read.
            LevelName = New String(" "c, Length)
            FileGet(1, Me.LevelName, , False)
            'Level Start and Ends --------------------------------
            Temp = LevelStart1
            FileGet(1, Temp)
            LevelStart1 = CType(Temp, Vector2D)
            Temp = LevelStart2
            FileGet(1, Temp)
            LevelStart2 = CType(Temp, Vector2D)
            Temp = LevelFinish1
            FileGet(1, Temp)
            LevelFinish1 = CType(Temp, Vector2D)
            Temp = LevelFinish2
            FileGet(1, Temp)
            LevelFinish2 = CType(Temp, Vector2D)

            'Read Camera settings------------------------------------------
            p1 = Void
            p2 = Void
            Temp = p1
            FileGet(1, Temp)
            p1 = CType(Temp, Vector2D)
            Temp = p2
            FileGet(1, Temp)
            p2 = CType(Temp, Vector2D)

            ' The camera bounds are applied through SetBounds, not stored in fields of this class.
            Camera.SetBounds(p1, p2)
            'Read Background ----------------------------------------
            FileGet(1, Length)
            If Not FitsInFile(Length) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            sTemp = New String(" "c, Length)
            FileGet(1, sTemp, , False)
            BackgroundTex = TMan.AddTexture(Grafix.Device, sTemp)

            FileGet(1, BackgroundScale)

            'Water Texture -------------------------------------------------
            FileGet(1, Length)
            If Not FitsInFile(Length) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            sTemp = New String(" "c, Length)
            FileGet(1, sTemp, , True)
            WaterTex = TMan.AddTexture(Grafix.Device, sTemp)

            'Effects -------------------------------------------------------
            EffectsPath = ""
            FileGet(1, Length)
            If Not FitsInFile(Length) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            EffectsPath = New String(" "c, Length)
            FileGet(1, EffectsPath, , False)


            'Read Objects -------------------------------------------
            FileGet(1, n)
            ' n is an upper bound, so -1 is a valid empty array and anything lower is rejected.
            ' Each record takes at least one byte, so n + 1 records cannot fit in fewer bytes; for
            ' example, n = 4 needs at least 5 bytes left. CLng keeps n + 1 from overflowing when n
            ' is Integer.MaxValue.
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ' ReDim to -1 produces a zero-length array, which the CompileLevel_Edit loops skip.
            ReDim ReducedObjects(n)
            If n <> -1 Then
                ' With ArrayIsDynamic False, FileGet reads as many records as the array already
                ' holds, matching how SaveLevel wrote them.
                FileGet(1, ReducedObjects, , False)
            End If

            'Read Chains -------------------------------------------

            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedChains(n)

            If n <> -1 Then
                FileGet(1, ReducedChains, , False)
            End If

            'Read Joints --------------------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedJoints(n)

            If n <> -1 Then
                FileGet(1, ReducedJoints, , False)
            End If

            ' Read Graphics  -----------------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedGraphics(n)

            If n <> -1 Then
                FileGet(1, ReducedGraphics, , False)
            End If

            'Read Switches -------------------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedSwitches(n)

            If n <> -1 Then
                FileGet(1, ReducedSwitches, , False)
            End If

            'Read Water ----------------------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedWater(n)

            If n <> -1 Then
                FileGet(1, ReducedWater, , False)
            End If
            'Read Motors --------------------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedMotors(n)

            If n <> -1 Then
                FileGet(1, ReducedMotors, , False)
            End If

            'Read Crystals ----------------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedCrystals(n)

            If n <> -1 Then
                FileGet(1, ReducedCrystals, , False)
            End If

            'Read Partitions -----------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedPartitions(n)

            If n <> -1 Then
                FileGet(1, ReducedPartitions, , False)
            End If

            'Read Timers -------------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedTimers(n)

            If n <> -1 Then
                FileGet(1, ReducedTimers, , False)
            End If

            'Read Sounds -------------------------------------
            FileGet(1, n)
            If n < -1 OrElse Not FitsInFile(CLng(n) + 1) Then
                AbortLoad_Background(path)
                Exit Sub
            End If
            ReDim ReducedSounds(n)

            If n <> -1 Then
                FileGet(1, ReducedSounds, , False)
            End If

        Catch Exception
            ' A truncated or corrupt file makes FileGet throw part way through.
            AbortLoad_Background(path)
            Exit Sub
        End Try

        ' Progress jumps from 0 to 99 here; no progress is reported between the individual reads.
        LoadingPercentage = 99.0F

        iTemp = New Integer() {1}
        ' File 1 is closed before the level is built, so nothing in CompileLevel_Edit runs while
        ' it is still open.
        FileClose(iTemp)

        LoadingPercentage = 100.0F

        ' Runs on the loader thread and turns the freshly read Reduced arrays into live items.
        CompileLevel_Edit()

        ' bLoading is cleared only after every item has been added, so a caller that polls it sees
        ' a complete level.
        bLoading = False
        Console.WriteLine("LevelEditor.LoadLevel_Background thread completed, Time : {0}", HiResTimer.GetTime())


    End Sub
    ''' <summary>
    ''' LOF(1) is the file length and Seek(1) is the 1-based position of the next byte, so LOF -
    ''' Seek + 1 is the number of bytes left. For example, with a 100-byte file and Seek at 91, 10
    ''' bytes remain, so a count of 10 passes and 11 fails. Negative counts always fail.
    ''' </summary>
    Private Function FitsInFile(ByVal count As Long) As Boolean
        Return count >= 0 AndAlso count <= LOF(1) - Seek(1) + 1
    End Function
    ''' <summary>
    ''' Shared failure path for the loader: closes file 1, shows an error message and clears
    ''' bLoading. Fields already read are not rolled back.
    ''' </summary>
    Private Sub AbortLoad_Background(ByVal path As String)
        FileClose(New Integer() {1})
        ShowMessage(String.Format("Level.Loadlevel : File {0} is not a valid level", path), Message_Structure.ErrorMessage)
        bLoading = False
    End Sub

#End Region

#Region "Structures and Enums"

    ''' <summary>
    ''' Identifies an item by category plus a category index and an item index. Joints, motors,
    ''' switches, sounds and partitions use it to point at other items, and it is saved as part of
    ''' those records.
    ''' </summary>
    Public Structure Pick_Structure
        Public Type As Object_Category
        Public CategoryRef As Integer
        Public ItemRef As Integer

        Public Sub New(ByVal objectType As Object_Category, ByVal cat As Integer, ByVal item As Integer)
            Type = objectType
            CategoryRef = cat
            ItemRef = item
        End Sub
    End Structure

    ''' <summary>
    ''' Values are explicit because they are stored inside saved Action_Structure records;
    ''' renumbering them would change the meaning of actions in existing level files.
    ''' </summary>
    Public Enum Action_Enum As Integer
        StartMotor = 0
        StopMotor = 1
        ApplyForce = 2
        ApplyVelocity = 3
        ShowGraphic = 4
        HideGraphic = 5
        ExpireItem = 6
        ResetItem = 7
        DeactivateItem = 8
        GraphicSetFrame = 9
        PlaySound = 10
        PauseSound = 11
        ResetSound = 12
        SpawnSparks = 13
        SpawnFire = 14
        SetPos = 15
        Explosion = 16
    End Enum

    ''' <summary>
    ''' One scheduled or triggered action; it is embedded in motor and timer records and written to
    ''' the file with them.
    ''' </summary>
    Public Structure Action_Structure
        Public ActionType As Action_Enum
        Public Item As Pick_Structure
        Public Pos As ALVector2D
        Public Force As ALVector2D
        Public Time As Single
        Public Speed As Single
        Public Timer As Single
    End Structure

    ''' <summary>
    ''' Live chain with physics joints and texture indexes; Reduced_Chains is its saved form, with
    ''' texture paths instead.
    ''' </summary>
    Private Structure Bridge_Structure
        Public Bodies() As Integer
        Public nBodies As Integer
        Public Joints() As Chain_Joint
        Public nJoints As Integer
        Public Tex As Integer
        Public JointTex As Integer
        Public Width As Single
        Public Height As Single
        Public Mass As Single
        Public P1 As Vector2D
        Public Length As Single
        Public Spacing As Single
        Public Softness As Single
        Public DistTol As Single
        Public Mat As Material.enumMaterial
        Public CollisionGroup As CollisionInfo.CollisionGroup_Enum
        Public Grabbable As Boolean
        Public Visible As Boolean
        Public IsExpired As Boolean
    End Structure

    ''' <summary>
    ''' A live hinge plus the indexes of the two chain bodies it connects.
    ''' </summary>
    Private Structure Chain_Joint
        Public j As Physics2DDotNet.Joints.HingeJoint
        Public b1 As Integer
        Public b2 As Integer
    End Structure

    Public Enum Crystal_Enum As Integer
        Ordinary = 0
        Super = 1
    End Enum

    ''' <summary>
    ''' Runtime crystal tied to a physics body through PhysicsRef; Reduced_Crystal is what gets
    ''' saved.
    ''' </summary>
    Private Structure Crystal_Structure
        Public PhysicsRef As Integer
        Public Type As Crystal_Enum
        Public IsExpired As Boolean
        Public Lifespan As Single
        Public Timer As Single
    End Structure

    Public Structure Graphic_Type
        Public Texture As Integer
        Public Shape() As CustomVertex.TransformedColored
        Public Width As Integer
        Public Height As Integer
    End Structure

    Private Structure Graphics_Structure
        Public Pos As Vector2D
        Public Angle As Integer
        Public Width As Integer
        Public Height As Integer
        Public Velocity As ALVector2D
        Public nFrames As Integer
        Public Frames() As Integer
        Public Speed As Single
        Public CurrentFrame As Integer
        Public Lifetime As Single
        Public StartTime As Single
        Public LastTime As Single
        Public Visible As Boolean
        Public Scaling As Single
        Public IsExpired As Boolean
        Public ScaleAnim As Single
        Public ScaleDirection As Single
    End Structure

    ''' <summary>
    ''' Values are stored in Reduced_Joint.Type in saved levels and drive the joint dispatch in
    ''' CompileLevel_Edit.
    ''' </summary>
    Public Enum Joint_Enum As Integer
        Hinge = 0
        FixedHinge = 1
        StiffHinge = 2
        Angle = 3
        FixedAngle = 4
        Spring = 5
    End Enum

    ''' <summary>
    ''' Live joint entry holding the physics Joint object, which the saved Reduced_Joint leaves out.
    ''' </summary>
    Private Structure Joint_Structure
        Public J As Physics2DDotNet.Joints.Joint
        Public Type As Joint_Enum
        Public P As Vector2D
        Public B1 As Pick_Structure
        Public B2 As Pick_Structure
        Public A As Single
        Public Tex As Integer
    End Structure

    Public Enum Message_Structure As Integer
        ErrorMessage = 0
        GameMessage = 1
    End Enum

    Private Structure Mod_Struc
        Public iOld As Integer
        Public iNew As Integer
    End Structure

    Public Enum Motor_Enum As Integer
        ReverseForce = 0
        ExpireItem = 1
        StopMotor = 2
        PerformActions = 3
    End Enum

    Private Structure Motor_Structure
        Public Pos As Vector2D
        Public Item As Pick_Structure
        Public Active As Boolean
        Public Force As ALVector2D
        Public MaxV As ALVector2D
        Public MinV As ALVector2D
        Public B1 As ALVector2D
        Public B2 As ALVector2D
        Public TimeLimit As Single
        Public OnReachLimit As Motor_Enum
        Public Actions() As Action_Structure
        Public nActions As Integer
        Public IsExpired As Boolean
        Public Reversed As Boolean
        Public DelayTime As Single
    End Structure

    ''' <summary>
    ''' Stored in Pick_Structure.Type and therefore in saved files, so existing values must keep
    ''' their numbers.
    ''' </summary>
    Public Enum Object_Category As Integer
        none = 0
        Level = 1
        Chain = 2
        Graphic = 3
        PhysicsObject = 4
        Water = 5
        Switch = 6
        Joint = 7
        Player = 8
        Motor = 9
        Crystal = 10
        Partition = 11
        Sound = 12
        Timer = 13
    End Enum

    Public Delegate Sub OnLevelCompleteEventHandler()
    Public Delegate Sub OnShowMessageEventHandler(ByVal Message As String, ByVal Type As Message_Structure)

    Private Structure Partition_Structure
        Public Pos As Vector2D
        Public SpawnPoint As Vector2D
        Public Width As Integer
        Public Height As Integer
        Public Activated As Boolean
        Public IsExpired As Boolean
        Public BodiesToReset() As Pick_Structure
        Public nBodiesToReset As Integer
    End Structure

    Private Structure PhysicsObject_Structure
        Public PhysicsRef As Integer
        Public Fixed As Boolean
        Public Tex As Integer
        Public Width As Integer
        Public Height As Integer
        Public Material As Material.enumMaterial
        Public CollisionGroup As CollisionInfo.CollisionGroup_Enum
        Public IsExpired As Boolean
        Public Grabbable As Boolean
        Public visible As Boolean
        Public InWater As Boolean
    End Structure

    ''' <summary>
    ''' Saved chain link: body indexes within the chain plus the anchor point on each body.
    ''' </summary>
    Private Structure Reduced_ChainJoint
        Public b1 As Integer
        Public b2 As Integer
        Public a1 As Vector2D
        Public a2 As Vector2D
    End Structure

    Private Structure Reduced_ChainObject
        Public P As Vector2D
        Public a As Single
        Public Fixed As Boolean
        Public Colgrps() As Integer
        Public IgnoredGrps() As Integer
    End Structure

    ''' <summary>
    ''' Saved chain: texture fields are paths, not indexes, so the record can be written with
    ''' FilePut and resolved again on load.
    ''' </summary>
    Private Structure Reduced_Chains
        Public Bodies() As Reduced_ChainObject
        Public nBodies As Integer
        Public Joints() As Reduced_ChainJoint
        Public nJoints As Integer
        Public Grabbable As Boolean
        Public Visible As Boolean
        Public V() As Vector2D
        Public GridSpacing As Single
        Public Tex As String
        Public JointTex As String
        Public Width As Single
        Public Height As Single
        Public Mass As Single
        Public Spacing As Single
        Public Softness As Single
        Public DistTol As Single
        Public Mat As Material.enumMaterial
    End Structure

    ''' <summary>
    ''' Saved crystal: position, velocity and collision groups instead of a physics reference.
    ''' </summary>
    Private Structure Reduced_Crystal
        Public Pos As ALVector2D
        Public Velocity As ALVector2D
        Public Type As Crystal_Enum
        Public Lifespan As Single
        Public ColGrps() As Integer
        Public IgnoredGrps() As Integer
    End Structure

    ''' <summary>
    ''' Saved graphic: animation frames are stored as texture paths, while Graphics_Structure holds
    ''' texture indexes.
    ''' </summary>
    Private Structure Reduced_Graphics
        Public Pos As Vector2D
        Public Angle As Integer
        Public Width As Single
        Public Height As Single
        Public Velocity As ALVector2D
        Public nFrames As Integer
        Public Frames() As String
        Public Speed As Single
        Public CurrentFrame As Integer
        Public Lifetime As Single
        Public Visible As Boolean
        Public Scaling As Single
    End Structure

    ''' <summary>
    ''' Saved joint: the bodies are picked by Pick_Structure, and the anchors, tolerances, softness
    ''' values and angle are passed to the Add method chosen by Type.
    ''' </summary>
    Private Structure Reduced_Joint
        Public Type As Joint_Enum
        Public B1 As Pick_Structure
        Public B2 As Pick_Structure
        Public A1 As Vector2D
        Public A2 As Vector2D
        Public Disttol As Single
        Public Softness As Single
        Public SoftnessA As Single
        Public Angle As Single
        Public Tex As Integer
    End Structure

    Public Structure Reduced_Motors
        Public Pos As Vector2D
        Public Item As Pick_Structure
        Public Active As Boolean
        Public Force As ALVector2D
        Public MaxV As ALVector2D
        Public MinV As ALVector2D
        Public B1 As ALVector2D
        Public B2 As ALVector2D
        Public TimeLimit As Single
        Public OnReachLimit As Motor_Enum
        Public Actions() As Action_Structure
        Public nActions As Integer
        Public Reversed As Boolean
        Public DelayTime As Single
    End Structure

    ''' <summary>
    ''' Saved physics object: vertex list, pose, mass, collision groups and texture path, with no
    ''' live body reference.
    ''' </summary>
    Private Structure Reduced_Object
        Public V() As Vector2D
        Public GridSpacing As Single
        Public Material As Material.enumMaterial
        Public P As Vector2D
        Public Velocity As ALVector2D
        Public AngularDampening As Single
        Public a As Single
        Public Mass As Single
        Public Fixed As Boolean
        Public ColGrps() As Integer
        Public IgnoredGrps() As Integer
        Public Tex As String
        Public Width As Single
        Public Height As Single
        Public Grabbable As Boolean
        Public Visible As Boolean
    End Structure

    ''' <summary>
    ''' Saved partition: area, respawn point and the items it resets, listed as picks.
    ''' </summary>
    Private Structure Reduced_Partition
        Public Pos As Vector2D
        Public SpawnPoint As Vector2D
        Public Width As Integer
        Public Height As Integer
        Public BodiesToReset() As Pick_Structure
        Public nBodiesToReset As Integer
    End Structure

    Private Structure Reduced_Sound
        Public path As String
        Public bLoop As Boolean
        Public Pos As Vector2D
        Public b3D As Boolean
        Public Vol As Single
        Public Pan As Single
        Public Item As Pick_Structure
        Public bPlaying As Boolean
    End Structure

    ''' <summary>
    ''' Saved switch: trigger position and distance, the item it watches, and its list of actions.
    ''' </summary>
    Private Structure Reduced_Switch
        Public Type As Switch_Type
        Public p As Vector2D
        Public Distance As Single
        Public Item As Pick_Structure
        Public Actions() As Switch_Action_Type
        Public nActions As Integer
        Public Active As Boolean
    End Structure

    ''' <summary>
    ''' Saved timer: interval, looping settings and the actions it fires.
    ''' </summary>
    Public Structure Reduced_Timer
        Public Pos As Vector2D
        Public Interval As Single
        Public Actions() As Action_Structure
        Public nActions As Integer
        Public bLoop As Boolean
        Public LoopAmount As Integer
        Public Enabled As Boolean
    End Structure

    ''' <summary>
    ''' Saved water region spanning p1 to p2, with its drag, density, wave settings and colour.
    ''' </summary>
    Private Structure Reduced_Water
        Public p1 As Vector2D
        Public p2 As Vector2D
        Public FluidVelocity As Vector2D
        Public linearDragCoefficient As Single
        Public rotationalDragCoefficient As Single
        Public Density As Single
        Public waveNodeCount As Single
        Public waveDampeningCoefficient As Single
        Public waveFrequency As Single
        Public wavegenMax As Single
        Public wavegenMin As Single
        Public wavegenStep As Single
        Public col As System.Drawing.Color
    End Structure

    ''' <summary>
    ''' Render list entry: Type selects whether Ref indexes a graphic or an effect, and Z is the
    ''' depth value stored for it.
    ''' </summary>
    Public Structure RenderList_Structure
        Public Type As RenderList_Type
        Public Ref As Integer
        Public Z As Single
    End Structure

    Public Enum RenderList_Type As Integer
        Graphic = 0
        Effects = 1
    End Enum

#End Region

End Class
