' Declares the editor's state, switch and trigger enums and its records for sounds, switches,
' switch actions, timers and water regions, and adds two helpers that lay out repeated objects
' along a path. CustomPath records points at a fixed spacing as the user drags, then hands them
' out one per object. StraightPath computes how many objects fit in a horizontal row from a start
' point and places them left to right. Both path classes keep a Count that starts at -1 and that
' each AddObject call advances. Complete turns true once Count reaches nObjects, so callers keep
' calling AddObject until Complete is set.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Imports AdvanceMath
Imports Physics2DDotNet


Partial Public Class Level_Editor
#Region "ENUMS"
    Public Enum State_Enum
        Running
        Paused
        Loading
        Completed
        Null
    End Enum
    Public Enum Switch_Activation
        WhileActivated
        OnActivation
        OnDeactivate
    End Enum
    Public Enum Switch_Type
        SensorSwitch
        LeftLine
        RightLine
        AboveLine
        BelowLine
        Click
    End Enum
#End Region
#Region "STRUCTURES"
    ''' <summary>Structure hold for sounds</summary>
    ''' <remarks></remarks>
    Public Structure Sound_Structure
        Dim ref As Integer
        Dim IsExpired As Boolean
        Dim WasPlaying As Boolean
        Dim Pos As Vector2D
        Dim b3D, bLoop As Boolean
        Dim Vol As Single
        Dim Pan As Single
        Dim Item As Pick_Structure
    End Structure
    ''' <summary>
    ''' Each entry in Actions pairs an action with the Switch_Activation that fires it; as a
    ''' structure field the list is Nothing until a caller creates it.
    ''' </summary>
    Private Structure Switch_Structure_NEW
        Dim [Type] As Switch_Type
        Dim p As Vector2D
        Dim Distance As Single
        Dim Item As Pick_Structure
        Dim Active As Boolean
        Dim Activated As Boolean 'Whether it is activated
        Dim IsExpired As Boolean

        Dim Actions As List(Of Switch_Action_Type)
    End Structure

    Public Structure Switch_Action_Type
        Dim Action As Action_Structure
        Dim ActivationType As Switch_Activation
    End Structure
#End Region


#Region "FUNCTIONS"
#Region "TIMERS"
    ''' <summary>
    ''' Actions starts as Nothing like any reference field of a structure, so it must be assigned
    ''' before actions are added.
    ''' </summary>
    Private Structure Timer_Structure
        Dim Pos As Vector2D
        Dim Interval As Single
        Dim CTime As Single
        Dim Actions As List(Of Action_Structure)
        Dim bLoop As Boolean
        Dim LoopCount As Integer
        Dim LoopAmount As Integer
        Dim IsExpired As Boolean
        Dim Enabled As Boolean
    End Structure
#End Region

    Private Structure Water_Structure
        Dim P1 As Vector2D
        Dim P2 As Vector2D

        Dim Logic As PhysicsLogics.WaveFluidLogic
        Dim IsExpired As Boolean
        Dim col As Color
        ''' <summary>
        ''' A water corner must be a real point: NaN or infinite coordinates are refused.
        ''' </summary>
        Shared Sub Check(ByVal p As Vector2D)
            ' A single NaN or infinite coordinate is enough to refuse the point.
            If Single.IsNaN(p.X) Or Single.IsNaN(p.Y) Or Single.IsInfinity(p.X) Or Single.IsInfinity(p.Y) Then
                Throw New ArgumentException("Water corner is not a valid point")
            End If
        End Sub
    End Structure
#End Region
End Class

''' <summary>
''' Holds a freehand path as a list of points spaced Spacing apart, with one object of ObjectWidth
''' by ObjectHeight centred on each point.
''' </summary>
Public Class CustomPath

    Private P1 As Vector2D
    Private P2 As Vector2D
    Private Length As Integer
    Private nObjects As Integer
    Private Spacing As Integer
    Private ObjectWidth As Integer
    Private ObjectHeight As Integer
    Private Translation As Vector2D
    Private PointList() As Vector2D
    Private nPoints As Integer
    Private LastPoint As Vector2D

    Private Count As Integer
    Private Dist As Single

    Private PathComplete As Boolean

    ''' <summary>
    ''' nPoints of -1 marks an empty path, and PointList stays Nothing until the first AddPoint
    ''' stores a point.
    ''' </summary>
    Public Sub New(ByVal p As Vector2D, ByVal Width As Integer, ByVal Height As Integer, ByVal PathSpacing As Integer)
        P1 = p
        ObjectWidth = Width
        ObjectHeight = Height
        Spacing = PathSpacing
        nPoints = -1
        Count = -1
        Dist = 0
        LastPoint = P1
        PathComplete = False

        ' One object sits on each recorded point, so nObjects follows nPoints as AddPoint stores
        ' them.
        nObjects = nPoints
        Length = (Spacing + (ObjectWidth + Spacing)) * nObjects
    End Sub
    ''' <summary>
    ''' Points closer than Spacing to the last stored point are ignored. A farther point is pulled
    ''' back along the line toward LastPoint so that it lands a fraction Spacing/Test of the way
    ''' from LastPoint to p. For example, with Spacing 10 and Test 50, Y is 0.2, so the stored point
    ''' is one fifth of the way from LastPoint toward p. Each call stores at most one point, so a
    ''' long jump leaves the path trailing behind the cursor.
    ''' </summary>
    Public Sub AddPoint(ByVal p As Vector2D)
        Dim Test As Single = GetDistance(p, LastPoint)
        If Test >= Spacing Then
            nPoints += 1
            ReDim Preserve PointList(0 To nPoints)
            Dim Y As Single = Spacing / Test
            p = LastPoint + Y * (p - LastPoint)
            PointList(nPoints) = p
            LastPoint = p
            nObjects = nPoints
        End If



    End Sub
    ''' <summary>
    ''' Fills five vertices as a closed outline, the fifth repeating the first, centred on
    ''' PointList(n) and shifted by minus Translation. For example, with width 20, height 10, point
    ''' (100,50) and Translation (30,0), the corners run from (60,45) to (80,55).
    ''' </summary>
    Public Sub TransformObject(ByVal n As Integer, ByRef v() As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored)
        ' n is checked against nObjects, which equals PointCount.
        If n < 0 Or n > nObjects Then Exit Sub

        Dim WidthBy2, HeightBy2 As Single

        WidthBy2 = ObjectWidth * 0.5
        HeightBy2 = ObjectHeight * 0.5

        v(0).X = -WidthBy2
        v(0).Y = -HeightBy2
        v(1).X = WidthBy2
        v(1).Y = -HeightBy2
        v(2).X = WidthBy2
        v(2).Y = HeightBy2
        v(3).X = -WidthBy2
        v(3).Y = HeightBy2
        v(4).X = -WidthBy2
        v(4).Y = -HeightBy2

        For i As Integer = 0 To 4
            v(i).X += PointList(n).X
            v(i).Y += PointList(n).Y
            v(i).X -= Translation.X
            v(i).Y -= Translation.Y
        Next
    End Sub
    ''' <summary>
    ''' Same outline as the TransformedColored overload, written into Vector2 vertices.
    ''' </summary>
    Public Sub TransformObject(ByVal n As Integer, ByRef v() As Vector2)
        If n < 0 Or n > nObjects Then Exit Sub

        Dim WidthBy2, HeightBy2 As Single

        WidthBy2 = ObjectWidth * 0.5
        HeightBy2 = ObjectHeight * 0.5

        v(0).X = -WidthBy2
        v(0).Y = -HeightBy2
        v(1).X = WidthBy2
        v(1).Y = -HeightBy2
        v(2).X = WidthBy2
        v(2).Y = HeightBy2
        v(3).X = -WidthBy2
        v(3).Y = HeightBy2
        v(4).X = -WidthBy2
        v(4).Y = -HeightBy2

        For i As Integer = 0 To 4
            v(i).X += PointList(n).X
            v(i).Y += PointList(n).Y
            v(i).X -= Translation.X
            v(i).Y -= Translation.Y
        Next
    End Sub

#Region "EDITING"
    ''' <summary>
    ''' Writes only the four corners, relative to the object's centre, and returns that centre in p.
    ''' An early exit leaves p and v untouched. With three points nObjects is 2, so the calls return
    ''' points 0, 1 and 2, and the third call also sets Complete.
    ''' </summary>
    Public Sub AddObject(ByRef p As Vector2D, ByRef v() As Vector2D)

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        End If

        Dim WidthBy2, HeightBy2 As Single

        WidthBy2 = ObjectWidth * 0.5
        HeightBy2 = ObjectHeight * 0.5

        v(0).X = -WidthBy2
        v(0).Y = -HeightBy2
        v(1).X = WidthBy2
        v(1).Y = -HeightBy2
        v(2).X = WidthBy2
        v(2).Y = HeightBy2
        v(3).X = -WidthBy2
        v(3).Y = HeightBy2

        Count += 1

        ' Count starts at -1, so the first object is centred on the first recorded point.
        p = PointList(Count)

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        Else

        End If



    End Sub
    ''' <summary>
    ''' Replaces the offset rather than adding to it; only TransformObject subtracts it.
    ''' </summary>
    Public Sub AddTranslation(ByVal v As Vector2D)
        Translation = v
    End Sub
#End Region

    ''' <summary>
    ''' An index outside 0 to nPoints returns a default Vector2D.
    ''' </summary>
    Public Function GetPoint(ByVal n As Integer) As Vector2D

        If n > -1 And n <= nPoints Then
            GetPoint = PointList(n)
        Else

        End If


    End Function
    ''' <summary>
    ''' The highest stored index, not a count: it is -1 when empty and 0 after one point.
    ''' </summary>
    Public ReadOnly Property PointCount() As Integer
        Get
            Return nPoints
        End Get
    End Property
    Public ReadOnly Property Width() As Integer
        Get
            Return ObjectWidth
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return ObjectHeight
        End Get
    End Property
    Public ReadOnly Property Spacingp() As Integer
        Get
            Return Spacing
        End Get
    End Property
    Public ReadOnly Property Complete() As Boolean
        Get
            Return PathComplete
        End Get
    End Property

End Class

''' <summary>
''' Lays out a single horizontal row of equal objects from P1, each separated by Spacing, with P1 as
''' the top-left corner of the first object.
''' </summary>
Public Class StraightPath

    Private P1 As Vector2D
    Private P2 As Vector2D
    Private Length As Integer
    Private nObjects As Integer
    Private Spacing As Integer
    Private ObjectWidth As Integer
    Private ObjectHeight As Integer

    Private Count As Integer
    Private Dist As Single

    Private PathComplete As Boolean

    ''' <summary>
    ''' Integer division decides how many steps fit. For example, Length 100, Width 20 and Spacing 5
    ''' give (100-20)\25 = 3, and indexes 0 to 3 then yield four objects centred at x offsets 10,
    ''' 35, 60 and 85, the last ending at 95. Length is then overwritten with (5+25)*3 = 90.
    ''' </summary>
    Public Sub New(ByVal p As Vector2D, ByVal PathLength As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PathSpacing As Integer)
        P1 = p
        Length = PathLength
        ObjectWidth = Width
        ObjectHeight = Height
        Spacing = PathSpacing
        Count = -1
        Dist = 0
        PathComplete = False

        nObjects = (Length - ObjectWidth) \ (ObjectWidth + Spacing)
        Length = (Spacing + (ObjectWidth + Spacing)) * nObjects
    End Sub

#Region "EDITING"
    ''' <summary>
    ''' Builds a five-vertex closed outline around the centre of object Count. The centre lies Dist
    ''' to the right of P1 and HeightBy2 below it, where Dist =
    ''' Count*(ObjectWidth+Spacing)+WidthBy2. The call that places index nObjects also sets
    ''' Complete.
    ''' </summary>
    Public Sub AddObject(ByRef v() As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored)

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        End If

        Dim WidthBy2, HeightBy2 As Single

        WidthBy2 = ObjectWidth * 0.5
        HeightBy2 = ObjectHeight * 0.5

        v(0).X = -WidthBy2
        v(0).Y = -HeightBy2
        v(1).X = WidthBy2
        v(1).Y = -HeightBy2
        v(2).X = WidthBy2
        v(2).Y = HeightBy2
        v(3).X = -WidthBy2
        v(3).Y = HeightBy2
        v(4).X = -WidthBy2
        v(4).Y = -HeightBy2

        Count += 1

        Dist = Count * (ObjectWidth + Spacing) + WidthBy2
        v(0).X += P1.X + Dist
        v(0).Y += P1.Y + HeightBy2
        v(1).X += P1.X + Dist
        v(1).Y += P1.Y + HeightBy2
        v(2).X += P1.X + Dist
        v(2).Y += P1.Y + HeightBy2
        v(3).X += P1.X + Dist
        v(3).Y += P1.Y + HeightBy2
        v(4).X += P1.X + Dist
        v(4).Y += P1.Y + HeightBy2

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        Else

        End If

    End Sub
    ''' <summary>
    ''' Same placement as the TransformedColored overload, written into Vector2 vertices.
    ''' </summary>
    Public Sub AddObject(ByRef v() As Vector2)

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        End If

        Dim WidthBy2, HeightBy2 As Single

        WidthBy2 = ObjectWidth * 0.5
        HeightBy2 = ObjectHeight * 0.5

        v(0).X = -WidthBy2
        v(0).Y = -HeightBy2
        v(1).X = WidthBy2
        v(1).Y = -HeightBy2
        v(2).X = WidthBy2
        v(2).Y = HeightBy2
        v(3).X = -WidthBy2
        v(3).Y = HeightBy2
        v(4).X = -WidthBy2
        v(4).Y = -HeightBy2

        Count += 1

        Dist = Count * (ObjectWidth + Spacing) + WidthBy2
        v(0).X += P1.X + Dist
        v(0).Y += P1.Y + HeightBy2
        v(1).X += P1.X + Dist
        v(1).Y += P1.Y + HeightBy2
        v(2).X += P1.X + Dist
        v(2).Y += P1.Y + HeightBy2
        v(3).X += P1.X + Dist
        v(3).Y += P1.Y + HeightBy2
        v(4).X += P1.X + Dist
        v(4).Y += P1.Y + HeightBy2

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        Else

        End If

    End Sub
    ''' <summary>
    ''' Returns the next centre in p and only four corners in v, relative to that centre rather than
    ''' placed in the world.
    ''' </summary>
    Public Sub AddObject(ByRef p As Vector2D, ByRef v() As Vector2D)

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        End If

        Dim WidthBy2, HeightBy2 As Single

        WidthBy2 = ObjectWidth * 0.5
        HeightBy2 = ObjectHeight * 0.5

        v(0).X = -WidthBy2
        v(0).Y = -HeightBy2
        v(1).X = WidthBy2
        v(1).Y = -HeightBy2
        v(2).X = WidthBy2
        v(2).Y = HeightBy2
        v(3).X = -WidthBy2
        v(3).Y = HeightBy2

        Count += 1

        Dist = Count * (ObjectWidth + Spacing) + WidthBy2
        p.X = P1.X + Dist
        p.Y = P1.Y + HeightBy2

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        Else

        End If

    End Sub
    ''' <summary>
    ''' Advances to the next object and returns only its centre, using the same Dist formula as the
    ''' other overloads.
    ''' </summary>
    Public Sub AddObject(ByRef p As Vector2D)

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        End If

        Dim WidthBy2, HeightBy2 As Single

        WidthBy2 = ObjectWidth * 0.5
        HeightBy2 = ObjectHeight * 0.5
        Count += 1

        Dist = Count * (ObjectWidth + Spacing) + WidthBy2
        p.X = P1.X + Dist
        p.Y = P1.Y + HeightBy2

        If Count >= nObjects Then
            PathComplete = True
            Exit Sub
        Else

        End If


    End Sub
#End Region


    ''' <summary>
    ''' Reproduces the AddObject formula without changing Count, so any object's centre can be read
    ''' again at any time.
    ''' </summary>
    Public Function GetPoint(ByVal n As Integer) As Vector2D

        ' The centre of object n, as AddObject places it; outside 0 to nObjects a zero vector is
        ' returned.
        If n > -1 And n <= nObjects Then

            With GetPoint
                .X = P1.X + n * (ObjectWidth + Spacing) + ObjectWidth * 0.5
                .Y = P1.Y + ObjectHeight * 0.5
            End With


        End If


    End Function
    ''' <summary>
    ''' This is the last index, so a finished row holds ObjectCount + 1 objects.
    ''' </summary>
    Public ReadOnly Property ObjectCount() As Integer
        Get
            Return nObjects
        End Get
    End Property
    Public ReadOnly Property Complete() As Boolean
        Get
            Return PathComplete
        End Get
    End Property

End Class
