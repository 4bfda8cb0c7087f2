' Holds the game's shared state and helpers. Screen settings, the two level lists and the player
' profile are read from line-based text files into module-level fields, and a set of array, angle
' and vector functions serve the rest of the program. LoadLevels1 and LoadLevels2 must run before
' LoadProfile, because the profile is range-checked against each list's nLevels and then sets
' every level's Enabled flag. InitialiseTables must run before any function that reads SinTables
' or CosTables, which hold one entry per whole degree. Angles from Atan3 and GetRelativeAngle are
' radians from 0 up to 2π.
Option Explicit On
Option Strict On
Imports AdvanceMath
Module GlobalMod
    Public ScreenWidth, ScreenHeight As Integer
    Public Windowed, HideMouse, b2Player As Boolean
    Public ResourcePath As String
    Public Enum Shape_Enum
        Box = 0
        Ball = 1
    End Enum
    Public Structure LevelList_structure
        Dim Levels() As LevelInfo
        ''' <summary>
        ''' Holds the last valid index, one less than the count in the list file, so loops over a
        ''' list run 0 To nLevels inclusive.
        ''' </summary>
        Dim nLevels As Integer
    End Structure
    Public Structure LevelInfo
        Dim Name As String
        Dim Enabled As Boolean
        Dim BestTime As Integer
        Dim CrystalsCollected As Integer
        Dim Path As String
        Dim LoadingscreenPath As String
        Dim LoadingScreenTex As Integer
    End Structure
    ''' <summary>
    ''' Reads the width, then the height, from the first two lines, and CInt throws on a line that
    ''' is not a number. Exactly 640 x 480 is accepted, since only smaller values fail the check.
    ''' </summary>
    Public Sub LoadSettings(path As String)
        Dim str As String = ""

        If (Not System.IO.File.Exists(path)) Then
            Throw New Exception(String.Format("File does not existt : {0}", path))
        End If
        Using file As New System.IO.StreamReader(path)
            str = file.ReadLine
            ScreenWidth = CInt(str)
            str = file.ReadLine
            ScreenHeight = CInt(str)
        End Using

        If (ScreenWidth < 640) Or (ScreenHeight < 480) Then
            Throw New Exception("Screen Size must be bigger than 640 x 480")
        End If

        ' Button_ScaleDistance follows the height, so a height of 600 gives 150.
        Button_ScaleDistance = CSng(ScreenHeight / 4)
    End Sub
    ''' <summary>
    ''' Fills Levels(0), the list LoadProfile pairs with HighestLevelSolo. The file holds a count
    ''' line and then, for each level, a level path line and a loading-screen path line. For
    ''' example, a count of 3 gives nLevels 2 and reads six more lines.
    ''' </summary>
    Public Sub LoadLevels1(ByVal path As String)
        Dim str As String = ""

        If (Not System.IO.File.Exists(path)) Then
            Throw New Exception(String.Format("File does not existt : {0}", path))
        End If
        Using file As New System.IO.StreamReader(path)
            str = file.ReadLine
            ' A count of 0 makes nLevels −1, so ReDim creates an empty array and the check below
            ' throws.
            Levels(0).nLevels = CInt(str) - 1
            ReDim Levels(0).Levels(Levels(0).nLevels)
            Console.WriteLine(String.Format("--Number of levels in list : {0}", Levels(0).nLevels + 1))

            If (Levels(0).nLevels < 0) Then
                Throw New Exception("Number of levels must be greater than 0")
            End If
            For i As Integer = 0 To Levels(0).nLevels
                str = file.ReadLine
                Levels(0).Levels(i).Path = str
                str = file.ReadLine
                Levels(0).Levels(i).LoadingscreenPath = str
            Next
        End Using

        ' Paths are checked only after the list file is closed, so a missing file aborts with the
        ' earlier entries already stored.
        For i As Integer = 0 To Levels(0).nLevels
            If (Not System.IO.File.Exists(Levels(0).Levels(i).Path)) Then
                Throw New Exception(String.Format("File(level) {0} does not exist", Levels(0).Levels(i).Path))
            End If
            If (Not System.IO.File.Exists(Levels(0).Levels(i).LoadingscreenPath)) Then
                Throw New Exception(String.Format("File(loadingscreen) {0} does not exist", Levels(0).Levels(i).LoadingscreenPath))
            End If

            Dim bytes As Integer
            ' File number 1 is fixed, so nothing else may hold that number open here. The level
            ' file starts with an Integer that sets how many spaces the name string is pre-sized
            ' to before FileGet reads the name into it.
            FileOpen(1, Levels(0).Levels(i).Path, OpenMode.Binary)
            FileGet(1, bytes)
            str = New String(" "c, bytes)
            FileGet(1, str, , False)
            FileClose(1)
            ' An empty or single-space name falls back to a numbered one, so index 0 becomes
            ' "Level 1".
            If (str = Nothing) Or (str = "") Or (str = " ") Then
                str = "Level " & CStr(i + 1)
            End If
            Levels(0).Levels(i).Name = str

        Next i

    End Sub
    ''' <summary>
    ''' Same steps as LoadLevels1, but fills Levels(1), the list LoadProfile pairs with
    ''' HighestLevelCoop, so any change to the file format must be made in both.
    ''' </summary>
    Public Sub LoadLevels2(ByVal path As String)
        Dim str As String = ""

        If (Not System.IO.File.Exists(path)) Then
            Throw New Exception(String.Format("File does not existt : {0}", path))
        End If
        Using file As New System.IO.StreamReader(path)
            str = file.ReadLine
            Levels(1).nLevels = CInt(str) - 1
            ReDim Levels(1).Levels(Levels(1).nLevels)
            Console.WriteLine(String.Format("--Number of levels in list : {0}", Levels(1).nLevels + 1))

            If (Levels(1).nLevels < 0) Then
                Throw New Exception("Number of levels must be greater than 0")
            End If
            For i As Integer = 0 To Levels(1).nLevels
                str = file.ReadLine
                Levels(1).Levels(i).Path = str
                str = file.ReadLine
                Levels(1).Levels(i).LoadingscreenPath = str
            Next
        End Using

        For i As Integer = 0 To Levels(1).nLevels
            If (Not System.IO.File.Exists(Levels(1).Levels(i).Path)) Then
                Throw New Exception(String.Format("File(level) {0} does not exist", Levels(1).Levels(i).Path))
            End If
            If (Not System.IO.File.Exists(Levels(1).Levels(i).LoadingscreenPath)) Then
                Throw New Exception(String.Format("File(loadingscreen) {0} does not exist", Levels(1).Levels(i).LoadingscreenPath))
            End If

            Dim bytes As Integer
            FileOpen(1, Levels(1).Levels(i).Path, OpenMode.Binary)
            FileGet(1, bytes)
            str = New String(" "c, bytes)
            FileGet(1, str, , False)
            FileClose(1)
            If (str = Nothing) Or (str = "") Or (str = " ") Then
                str = "Level " & CStr(i + 1)
            End If
            Levels(1).Levels(i).Name = str
        Next i

    End Sub
    ''' <summary>
    ''' Zero-based index of the highest unlocked level in each list; the profile file stores these
    ''' one-based.
    ''' </summary>
    Public HighestLevelSolo, HighestLevelCoop As Integer
    Public Sub LoadProfile(ByVal path As String)
        Dim str As String = ""

        If (Not System.IO.File.Exists(path)) Then
            Throw New Exception(String.Format("File does not exist : {0}", path))
        End If
        Using file As New System.IO.StreamReader(path)
            str = file.ReadLine
            HighestLevelSolo = CInt(str) - 1
            str = file.ReadLine
            HighestLevelCoop = CInt(str) - 1

            ' A stored value of 0, or one above the list's count, fails here, so the first level
            ' of each list is always unlocked.
            If (HighestLevelSolo < 0) Or (HighestLevelSolo > Levels(0).nLevels) Then
                Throw New Exception("Profile HighestLevelSolo not within range")
            End If

            If (HighestLevelCoop < 0) Or (HighestLevelCoop > Levels(1).nLevels) Then
                Throw New Exception("Profile HighestLevelCoop not within range")
            End If

            For i As Integer = 0 To HighestLevelSolo
                str = file.ReadLine
                Levels(0).Levels(i).BestTime = CInt(str)
                str = file.ReadLine
                Levels(0).Levels(i).CrystalsCollected = CInt(str)
            Next i

            For i As Integer = 0 To HighestLevelCoop
                str = file.ReadLine
                Levels(1).Levels(i).BestTime = CInt(str)
                str = file.ReadLine
                Levels(1).Levels(i).CrystalsCollected = CInt(str)
            Next i

        End Using

        ' Levels up to and including the highest index are enabled and the rest disabled, so every
        ' load resets all flags.
        For i As Integer = 0 To Levels(0).nLevels
            If (i > HighestLevelSolo) Then
                Levels(0).Levels(i).Enabled = False
            Else
                Levels(0).Levels(i).Enabled = True
            End If
        Next i
        For i As Integer = 0 To Levels(1).nLevels
            If (i > HighestLevelCoop) Then
                Levels(1).Levels(i).Enabled = False
            Else
                Levels(1).Levels(i).Enabled = True
            End If
        Next i


    End Sub

    ''' <summary>
    ''' Writes the same layout LoadProfile reads, adding 1 back to the highest indices. The file
    ''' must already exist, and StreamWriter overwrites it rather than appending.
    ''' </summary>
    Public Sub SaveProfile(ByVal path As String)
        Dim str As String = ""
        If (Not System.IO.File.Exists(path)) Then
            Throw New Exception(String.Format("File does not exist : {0}", path))
        End If
        Dim file As New System.IO.StreamWriter(path)
        file.WriteLine(CStr(HighestLevelSolo + 1))
        file.WriteLine(CStr(HighestLevelCoop + 1))


        For i As Integer = 0 To HighestLevelSolo
            file.WriteLine(CStr(Levels(0).Levels(i).BestTime))
            file.WriteLine(CStr(Levels(0).Levels(i).CrystalsCollected))
        Next i

        For i As Integer = 0 To HighestLevelCoop
            file.WriteLine(CStr(Levels(1).Levels(i).BestTime))
            file.WriteLine(CStr(Levels(1).Levels(i).CrystalsCollected))
        Next i

        file.Close()
    End Sub
    ''' <summary>
    ''' 361 entries, indices 0 to 360, so an angle of exactly 360 is a valid index; every entry is 0
    ''' until InitialiseTables runs.
    ''' </summary>
    Public SinTables(360), CosTables(360) As Single
    Public LineWidth As Single = 2.0F
    Public Button_MouseScaleOver As Single = 0.08F
    Public Button_ScaleDistance As Single = 200.0F
    Public GlobalScaleX As Single = 0.8F
    Public GlobalScaleY As Single = 0.75F
    ''' <summary>
    ''' Fills both tables at whole-degree steps, so index 90 holds sin 90° = 1 and cos 90° ≈ 0.
    ''' </summary>
    Public Sub InitialiseTables()

        For i As Integer = 0 To 360
            Dim Rad As Single = CSng(i * toRadian)
            SinTables(i) = CSng(Math.Sin(Rad))
        Next i
        For i As Integer = 0 To 360
            Dim Rad As Single = CSng(i * toRadian)
            CosTables(i) = CSng(Math.Cos(Rad))
        Next i
    End Sub
    ''' <summary>
    ''' Concatenates the two lists with CombineArrays, then sorts the copy by descending Z using the
    ''' same bubble sort as SortRenderListArray.
    ''' </summary>
    Public Function CombineSortRenderListArray(ByRef Arr1() As Level_Editor.RenderList_Structure, ByRef Arr2() As Level_Editor.RenderList_Structure) As Level_Editor.RenderList_Structure()
        Dim Arr As Level_Editor.RenderList_Structure() = CType(CombineArrays(Arr1, Arr2, GetType(Level_Editor.RenderList_Structure)), Level_Editor.RenderList_Structure())
        Dim sorted As Boolean = False
GoHere:
        sorted = True
        Dim tmp As Level_Editor.RenderList_Structure
        ' Each pass swaps neighbours whose Z increases, and the label is re-entered until a pass
        ' makes no swap. Equal Z values are never swapped, so their order is kept. An empty or
        ' one-element array skips the loop, since UBound − 1 is below 0.
        For x As Integer = 0 To UBound(Arr) - 1
            ' if switch needed then sort
            ' Compare first number with element to the right of it
            If Arr(x).Z < Arr(x + 1).Z Then
                ' perform a switch  
                tmp = Arr(x + 1)
                Arr(x + 1) = Arr(x)
                Arr(x) = tmp
                sorted = False
            End If
        Next
        If Not sorted Then GoTo GoHere
        Return Arr
    End Function
    ''' <summary>
    ''' Sorts in place so the largest Z comes first. For example, Z values 1, 3, 2 become 3, 2, 1
    ''' after one pass with swaps and a final pass with none.
    ''' </summary>
    Public Sub SortRenderListArray(ByRef Arr() As Level_Editor.RenderList_Structure)
        Dim sorted As Boolean = False
GoHere:
        sorted = True
        Dim tmp As Level_Editor.RenderList_Structure
        For x As Integer = 0 To UBound(Arr) - 1
            ' if switch needed then sort
            ' Compare first number with element to the right of it
            If Arr(x).Z < Arr(x + 1).Z Then
                ' perform a switch  
                tmp = Arr(x + 1)
                Arr(x + 1) = Arr(x)
                Arr(x) = tmp
                sorted = False
            End If
        Next
        If Not sorted Then GoTo GoHere
    End Sub

    ''' <summary>
    ''' The same descending bubble sort, applied to plain Single values.
    ''' </summary>
    Public Sub SortSingleArray(ByRef Arr() As Single)
        Dim sorted As Boolean = False
GoHere:
        sorted = True
        Dim tmp As Single
        For x As Integer = 0 To UBound(Arr) - 1
            ' if switch needed then sort
            ' Compare first number with element to the right of it
            If Arr(x) < Arr(x + 1) Then
                ' perform a switch  
                tmp = Arr(x + 1)
                Arr(x + 1) = Arr(x)
                Arr(x) = tmp
                sorted = False
            End If
        Next
        If Not sorted Then GoTo GoHere

    End Sub

    ''' <summary>
    ''' Creates an empty array of arrType only to get the one-dimensional array type. Both inputs
    ''' must be exactly that type, or an InvalidCastException is thrown.
    ''' </summary>
    Public Function CombineArrays(ByVal arr1 As System.Array, ByVal arr2 As System.Array, ByVal arrType As System.Type) As System.Array
        Dim objArrType As System.Array = System.Array.CreateInstance(arrType, 0)
        Dim arrT As System.Type = objArrType.GetType
        If Not arr1.GetType Is arr2.GetType OrElse Not arr1.GetType Is arrT Then Throw New System.InvalidCastException("The array parameters' types must match the specified array type.")
        Dim i As Integer = 0
        Dim objCombinedArr As System.Array = System.Array.CreateInstance(arrType, arr1.Length + arr2.Length)
        For i = 0 To arr1.GetUpperBound(0)
            objCombinedArr.SetValue(arr1.GetValue(i), i)
        Next
        ' arr2 is copied after arr1, offset by arr1.Length. For example, lengths 2 and 3 give a
        ' length-5 result with arr2(0) at index 2.
        For i = arr1.Length To objCombinedArr.GetUpperBound(0)
            Dim counter As Integer = i - arr1.Length
            objCombinedArr.SetValue(arr2.GetValue(counter), i)
        Next
        Return objCombinedArr
    End Function
    ''' <summary>
    ''' Edges count as inside. PartPos is the corner with the smallest X and Y, and the box extends
    ''' by width and height in the positive directions.
    ''' </summary>
    Public Function IsInRect(ByVal Pos As Vector2D, ByVal PartPos As Vector2D, ByVal PartWidth As Integer, ByVal PartHeight As Integer) As Boolean
        If (Pos.X >= PartPos.X) And (Pos.X <= PartPos.X + PartWidth) And ((Pos.Y >= PartPos.Y) And (Pos.Y <= PartPos.Y + PartHeight)) Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Builds "mm:ss" from the Minutes and Seconds components only, so hours and days are dropped.
    ''' For example, 1 h 5 min 7 s gives "05:07" and 65 s gives "01:05".
    ''' </summary>
    Public Function FormatTimeSpan(ByVal time_span As TimeSpan, Optional ByVal whole_seconds As Boolean = True) As String
        Dim temp_span As TimeSpan
        Dim num_str, result As String
        Dim value As Integer

        result = ""
        ' Minutes
        value = time_span.Minutes
        If value < 10 Then
            num_str = "0" & value.ToString
            result = result & num_str
        Else
            num_str = value.ToString
            result = result & num_str
        End If
        temp_span = New TimeSpan(0, 0, time_span.Minutes, 0)
        time_span = time_span.Subtract(temp_span)

        ' Seconds
        value = time_span.Seconds
        If value < 10 Then
            num_str = "0" & value.ToString
            result = result & ":" & num_str
        Else
            num_str = value.ToString
            result = result & ":" & num_str
        End If
        temp_span = New TimeSpan(0, 0, 0, time_span.Seconds)
        time_span = time_span.Subtract(temp_span)


        Return result
    End Function
    ''' <summary>
    ''' Sums into a Single and rounds with CInt, which rounds halves to even: {1, 2} gives 2 and {2,
    ''' 3} also gives 2. An empty array gives 0.
    ''' </summary>
    Public Function GetAverage(ByVal arr() As Integer) As Integer
        Dim ave As Single = 0.0F
        For i As Integer = 0 To arr.Length - 1
            ave += arr(i)
        Next i
        If arr.Length > 0 Then
            ave = ave / arr.Length
        End If
        Return CInt(ave)
    End Function
    ''' <summary>
    ''' Component-wise mean; an empty array gives (0, 0).
    ''' </summary>
    Public Function GetAverage(ByVal arr() As Vector2D) As Vector2D
        Dim ave As New Vector2D(0.0F, 0.0F)
        For i As Integer = 0 To arr.Length - 1
            ave += arr(i)
        Next i
        If arr.Length > 0 Then
            ave.X = ave.X / arr.Length
            ave.Y = ave.Y / arr.Length
        End If
        Return ave
    End Function


    ''' <summary>
    ''' Wraps into 0..359 by repeated steps of 360, so −30 becomes 330 and 725 becomes 5. The loop
    ''' count grows with the size of the angle.
    ''' </summary>
    Public Function NormaliseAngleDegrees(ByVal angle As Integer) As Integer
        Dim Angle_ As Integer = angle
        Do While ((Angle_ > 359) Or (Angle_ < 0))
            If (Angle_ > 359) Then
                Angle_ -= 360
            ElseIf (Angle_ < 0) Then
                Angle_ += 360
            End If
        Loop
        Return Angle_
    End Function
    Public Function NormaliseAngleDegreesNegative(ByVal angle As Integer) As Integer
        Dim Angle_ As Integer = angle
        Do While ((Angle_ > 359) Or (Angle_ < -359))
            If (Angle_ > 359) Then
                Angle_ -= 360
            ElseIf (Angle_ < 459) Then
                Angle_ += 360
            End If
        Loop
        Return Angle_
    End Function
    ''' <summary>
    ''' Angle in radians of the vector from (BaseX, BaseY) to (x, y), taken from Atan3, so it lies
    ''' from 0 up to 2π.
    ''' </summary>
    Public Function GetRelativeAngle(ByVal BaseX As Single, ByVal BaseY As Single, ByVal x As Single, ByVal y As Single) As Single
        Dim RelativeX As Single = x - BaseX
        Dim RelativeY As Single = y - BaseY
        Return CType(Atan3(RelativeX, RelativeY), Single)
    End Function
    Public Const toRadian As Double = Math.PI / 180
    Public Const toDegree As Double = 180 / Math.PI

    ''' <summary>
    ''' Full-circle arctangent of y over x. With x &gt; 0 and y ≥ 0 the result stays in [0, π/2);
    ''' with x &gt; 0 and y &lt; 0 it is shifted by 2π into (3π/2, 2π). x = 0 gives π/2 or 3π/2, and
    ''' negative x is shifted by π. For example, (−1, 1) gives −π/4 + π = 3π/4.
    ''' </summary>
    Public Function Atan3(ByVal x As Double, ByVal y As Double) As Double
        Dim returnValue As Double = 0.0
        Select Case x
            Case Is > 0
                If (y >= 0) Then
                    returnValue = Math.Atan(y / x)
                Else
                    returnValue = (Math.Atan(y / x) + 2 * Math.PI)
                End If
            Case 0
                If (y >= 0) Then
                    returnValue = Math.PI / 2
                Else
                    returnValue = 3 * Math.PI / 2
                End If
            ' Select Case takes the first matching case, so x = 0 never reaches here; only
            ' negative x does.
            Case Is <= 0
                returnValue = (Math.Atan(y / x) + Math.PI)
        End Select
        Return returnValue
    End Function
    ''' <summary>
    ''' NaN or infinite input returns 0. Otherwise CInt rounds to the nearest whole degree, so an
    ''' angle just under 2π can round to 360.
    ''' </summary>
    Public Function RadiansToDegrees(ByVal angle As Single) As Integer
        If (Single.IsNaN(angle)) Or (Single.IsInfinity(angle)) Then
            Return 0
        Else
            Return CInt(angle * toDegree)
        End If
    End Function
    Public Function DegreesToRadians(ByVal angle As Single) As Single
        Return CSng(angle * toRadian)
    End Function
    Public Function DegreesToRadians(ByVal angle As Integer) As Single
        Return CSng(angle * toRadian)
    End Function
    ''' <summary>
    ''' Returns 0 to 360, and 360 is still a valid SinTables or CosTables index.
    ''' </summary>
    Public Function GetAngleDegrees(ByVal p1 As Vector2D, ByVal p2 As Vector2D) As Integer
        Return RadiansToDegrees(GetRelativeAngle(p1.X, p1.Y, p2.X, p2.Y))
    End Function
    Public Function GetAngleRadians(ByVal p1 As Vector2D, ByVal p2 As Vector2D) As Single
        Return GetRelativeAngle(p1.X, p1.Y, p2.X, p2.Y)
    End Function
    Public Function GetDistance(ByVal p1 As Vector2D, ByVal p2 As Vector2D) As Single
        Return CType(Math.Sqrt((p1.X - p2.X) ^ 2 + (p2.Y - p1.Y) ^ 2), Single)
    End Function
    ''' <summary>
    ''' Scales p1, taken as a vector from the origin, to length Dist. For example, (3, 4) with Dist
    ''' 10 has length 5 and ratio 2, giving (6, 8).
    ''' </summary>
    Public Function GetPointDistanceToPoint(ByVal p1 As Vector2D, ByVal Dist As Single) As Vector2D
        Dim To_p1 As Single = CType(Math.Sqrt((p1.X) ^ 2 + (p1.Y) ^ 2), Single)
        Dim p1_ratio As Single = (Dist / To_p1)
        Return p1 * p1_ratio
    End Function
    ''' <summary>
    ''' Angle is used directly as a table index and is not normalised here, so it must already be 0
    ''' to 360.
    ''' </summary>
    Public Function GetPointAtAngleFromPoint_Degrees(ByVal p1 As Vector2D, ByVal Angle As Integer, ByVal Dist As Single) As Vector2D
        Dim Point As Vector2D
        Point.X = p1.X + (CosTables(Angle)) * Dist
        Point.Y = p1.Y + (SinTables(Angle)) * Dist
        Return Point
    End Function
    Public Function GetMidPoint(ByVal p1 As Vector2D, ByVal p2 As Vector2D) As Vector2D
        Return Vector2D.Add(p1, p2) * 0.5F
    End Function

    ''' <summary>
    ''' Rotates by a whole-degree angle about centerpoint: translate to the origin, rotate with the
    ''' table values, then translate back. For example, (1, 0) about (0, 0) by 90 gives about (0,
    ''' 1).
    ''' </summary>
    Public Function RotatePointAroundPoint(ByVal point As Vector2D, ByVal centerpoint As Vector2D, ByVal angle As Integer) As Vector2D

        ' Normalising first keeps the table index in range for any input, so −90 becomes 270.
        angle = NormaliseAngleDegrees(angle)
        Dim mtx_tmp As Vector2D = point - centerpoint
        Dim RotatedPoint As Vector2D
        RotatedPoint.X = mtx_tmp.X * CosTables(angle) - mtx_tmp.Y * SinTables(angle)
        RotatedPoint.Y = mtx_tmp.X * SinTables(angle) + mtx_tmp.Y * CosTables(angle)
        RotatedPoint += centerpoint
        Return RotatedPoint
    End Function
    ''' <summary>
    ''' Two lists: index 0 goes with the solo progress and index 1 with the coop progress.
    ''' </summary>
    Public Levels(1) As LevelList_structure

    Public SubDivideSize As Single
End Module
