' Replacement for Physics2D.NET's shapes: only the members this game calls, written from the
' game's callers; the simulation is handed on to Aether.Physics2D. The geometry here is real:
' outlines, area, inertia, point tests and bounding boxes, all in body-local coordinates.
Imports System.Collections.Generic
Imports AdvanceMath
Imports AdvanceMath.Geometry2D

Namespace Physics2DDotNet.Shapes

#Region " IShape "
    ''' <summary>The shape of a body, in body-local coordinates.</summary>
    Public Interface IShape
        ''' <summary>The outline exactly as given to the constructor.</summary>
        ReadOnly Property Vertexes() As Vector2D()
        ReadOnly Property GridSpacing() As Single
        ''' <summary>Moment of inertia per unit mass about the body origin.</summary>
        ReadOnly Property Inertia() As Single
        ''' <summary>True when TryGetIntersection can test points (polygons).</summary>
        ReadOnly Property CanGetIntersection() As Boolean
        ''' <summary>The box around the shape after transforming it by matrix.</summary>
        Sub CalcBoundingRectangle(ByRef matrix As Matrix2x3, ByRef rectangle As BoundingRectangle)
        ''' <summary>True when the body-local point is inside the shape.</summary>
        Function TryGetIntersection(ByVal vector As Vector2D, ByRef info As IntersectionInfo) As Boolean
    End Interface
#End Region

#Region " Shape "
    ''' <summary>Base of the shapes: an outline with polygon geometry by default.</summary>
    Public MustInherit Class Shape
        Implements IShape
        Private ReadOnly m_Vertexes() As Vector2D
        Private ReadOnly m_GridSpacing As Single
        Private ReadOnly m_Inertia As Single

        Friend Sub New(ByVal vertexes() As Vector2D, ByVal gridSpacing As Single, ByVal inertia As Single)
            m_Vertexes = vertexes
            m_GridSpacing = gridSpacing
            m_Inertia = inertia
        End Sub

        Public ReadOnly Property Vertexes() As Vector2D() Implements IShape.Vertexes
            Get
                Return m_Vertexes
            End Get
        End Property
        Public ReadOnly Property GridSpacing() As Single Implements IShape.GridSpacing
            Get
                Return m_GridSpacing
            End Get
        End Property
        Public ReadOnly Property Inertia() As Single Implements IShape.Inertia
            Get
                Return m_Inertia
            End Get
        End Property
        ''' <summary>Any object the game wants to keep with the shape.</summary>
        Public Property Tag() As Object

        Public Overridable ReadOnly Property CanGetIntersection() As Boolean Implements IShape.CanGetIntersection
            Get
                Return True
            End Get
        End Property
        Public Sub CalcBoundingRectangle(ByRef matrix As Matrix2x3, ByRef rectangle As BoundingRectangle) Implements IShape.CalcBoundingRectangle
            rectangle = BoundingRectangle.FromVectors(matrix, m_Vertexes)
        End Sub
        Public Overridable Function TryGetIntersection(ByVal vector As Vector2D, ByRef info As IntersectionInfo) As Boolean Implements IShape.TryGetIntersection
            If Not VertexHelper.ContainsPoint(m_Vertexes, vector) Then Return False
            info.Position = vector
            Return True
        End Function
    End Class
#End Region

#Region " PolygonShape, CircleShape, ParticleShape "
    ''' <summary>A polygon, possibly concave, centred on the body origin by the caller.</summary>
    Public Class PolygonShape
        Inherits Shape
        Private ReadOnly m_Area As Single

        ''' <param name="gridSpacing">Kept for the game (saved in levels); not used for collisions.</param>
        Public Sub New(ByVal vertexes() As Vector2D, ByVal gridSpacing As Single)
            MyBase.New(CType(vertexes.Clone(), Vector2D()), gridSpacing, VertexHelper.GetInertia(vertexes))
            m_Area = VertexHelper.GetArea(vertexes)
        End Sub

        ''' <summary>Area of the polygon in unit² (the game's mass = density × Area).</summary>
        Public ReadOnly Property Area() As Single
            Get
                Return m_Area
            End Get
        End Property
    End Class

    ''' <summary>A circle of the given radius as a regular polygon centred on 0,0.</summary>
    Public Class CircleShape
        Inherits Shape

        ''' <param name="vertexCount">Corners of the polygon, at least 3.</param>
        Public Sub New(ByVal radius As Single, ByVal vertexCount As Integer)
            MyBase.New(CreateCircle(radius, vertexCount), 0, radius * radius * 0.5F)
        End Sub

        Private Shared Function CreateCircle(ByVal radius As Single, ByVal vertexCount As Integer) As Vector2D()
            If vertexCount < 3 Then Throw New ArgumentOutOfRangeException("vertexCount", "A circle needs at least 3 vertexes.")
            Dim result(vertexCount - 1) As Vector2D
            For i As Integer = 0 To vertexCount - 1
                Dim angle As Double = 2 * Math.PI * i / vertexCount
                result(i) = New Vector2D(CSng(radius * Math.Cos(angle)), CSng(radius * Math.Sin(angle)))
            Next
            Return result
        End Function
    End Class

    ''' <summary>A point at the body origin (particles): area 0, cannot be picked.</summary>
    Public Class ParticleShape
        Inherits Shape

        Public Sub New()
            MyBase.New(New Vector2D() {Vector2D.Zero}, 0, 0)
        End Sub

        Public Overrides ReadOnly Property CanGetIntersection() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides Function TryGetIntersection(ByVal vector As Vector2D, ByRef info As IntersectionInfo) As Boolean
            Return False
        End Function
    End Class
#End Region

#Region " RaySegment, RaySegmentsShape "
    ''' <summary>
    ''' A ray from Origin along Direction (not normalised) for Length, body-local. Hits are
    ''' measured as t in Origin + t × Direction, so Length is in units of Direction's length.
    ''' </summary>
    Public Class RaySegment
        Private ReadOnly m_Origin As Vector2D
        Private ReadOnly m_Direction As Vector2D
        Private ReadOnly m_Length As Single

        Public Sub New(ByVal ray As Ray, ByVal length As Single)
            Me.New(ray.Origin, ray.Direction, length)
        End Sub
        Public Sub New(ByVal origin As Vector2D, ByVal direction As Vector2D, ByVal length As Single)
            m_Origin = origin
            m_Direction = direction
            m_Length = length
        End Sub

        Friend ReadOnly Property Origin() As Vector2D
            Get
                Return m_Origin
            End Get
        End Property
        Friend ReadOnly Property Direction() As Vector2D
            Get
                Return m_Direction
            End Get
        End Property
        Friend ReadOnly Property Length() As Single
            Get
                Return m_Length
            End Get
        End Property
        ''' <summary>The far end, Origin + Length × Direction.</summary>
        Friend ReadOnly Property EndPoint() As Vector2D
            Get
                Return m_Origin + m_Direction * m_Length
            End Get
        End Property
    End Class

    ''' <summary>A sensor shape made of ray segments; its outline is the segments' end points.</summary>
    Public Class RaySegmentsShape
        Inherits Shape
        Private ReadOnly m_Segments() As RaySegment

        Public Sub New(ByVal segments() As RaySegment)
            MyBase.New(EndPoints(segments), 0, 0)
            m_Segments = segments
        End Sub

        Friend ReadOnly Property Segments() As RaySegment()
            Get
                Return m_Segments
            End Get
        End Property
        Public Overrides ReadOnly Property CanGetIntersection() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides Function TryGetIntersection(ByVal vector As Vector2D, ByRef info As IntersectionInfo) As Boolean
            Return False
        End Function

        Private Shared Function EndPoints(ByVal segments() As RaySegment) As Vector2D()
            Dim result(segments.Length * 2 - 1) As Vector2D
            For i As Integer = 0 To segments.Length - 1
                result(i * 2) = segments(i).Origin
                result(i * 2 + 1) = segments(i).EndPoint
            Next
            Return result
        End Function
    End Class
#End Region

#Region " VertexHelper "
    ''' <summary>Functions that build and edit outlines (arrays of body-local vertexes).</summary>
    Public NotInheritable Class VertexHelper
        Private Sub New()
        End Sub

#Region " Create "
        ''' <summary>
        ''' The 4 corners of a width × height rectangle centred on 0,0, in the order
        ''' (w/2, h/2), (-w/2, h/2), (-w/2, -h/2), (w/2, -h/2): bottom-right first, then along
        ''' the bottom edge (Y grows downward), which the level editor relies on.
        ''' </summary>
        Public Shared Function CreateRectangle(ByVal width As Single, ByVal height As Single) As Vector2D()
            Dim w As Single = width * 0.5F
            Dim h As Single = height * 0.5F
            Return New Vector2D() {New Vector2D(w, h), New Vector2D(-w, h), New Vector2D(-w, -h), New Vector2D(w, -h)}
        End Function

        ''' <summary>
        ''' The outline of the largest 4-connected area of True cells, bitmap(x, y) with x the
        ''' column. Cell (x, y) covers x..x+1, y..y+1, so the result is in pixel units from the
        ''' bitmap's top-left corner. Only the corners are returned; holes are left out.
        ''' </summary>
        Public Shared Function CreateFromBitmap(ByVal bitmap(,) As Boolean) As Vector2D()
            Dim w As Integer = bitmap.GetLength(0)
            Dim h As Integer = bitmap.GetLength(1)
            Dim label(Math.Max(w - 1, 0), Math.Max(h - 1, 0)) As Integer
            Dim bestLabel, bestSize, startX, startY As Integer
            Dim nextLabel As Integer = 0
            Dim stack As New Stack(Of Integer)

            ' Label the areas by flood fill. Each area's seed is its top-most, then left-most cell,
            ' because cells are visited row by row.
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    If bitmap(x, y) AndAlso label(x, y) = 0 Then
                        nextLabel += 1
                        Dim size As Integer = 0
                        label(x, y) = nextLabel
                        stack.Push(x + y * w)
                        While stack.Count > 0
                            Dim p As Integer = stack.Pop()
                            Dim cx As Integer = p Mod w
                            Dim cy As Integer = p \ w
                            size += 1
                            For d As Integer = 0 To 3
                                Dim nx As Integer = cx + StepX(d)
                                Dim ny As Integer = cy + StepY(d)
                                If nx >= 0 AndAlso ny >= 0 AndAlso nx < w AndAlso ny < h AndAlso bitmap(nx, ny) AndAlso label(nx, ny) = 0 Then
                                    label(nx, ny) = nextLabel
                                    stack.Push(nx + ny * w)
                                End If
                            Next
                        End While
                        If size > bestSize Then
                            bestSize = size : bestLabel = nextLabel : startX = x : startY = y
                        End If
                    End If
                Next
            Next
            If bestSize = 0 Then Return New Vector2D() {}

            ' Walk the boundary edges of the chosen area with the inside on the right (on screen,
            ' Y down), from the top-left corner of its seed cell. Where two edges leave a corner,
            ' turning right keeps to the same cell. A vertex is kept where the direction changes.
            Dim result As New List(Of Vector2D)
            Dim vx As Integer = startX
            Dim vy As Integer = startY
            Dim dir As Integer = 0
            result.Add(New Vector2D(vx, vy))
            Dim limit As Integer = 4 * (w + 1) * (h + 1)
            For count As Integer = 0 To limit
                vx += StepX(dir)
                vy += StepY(dir)
                If vx = startX AndAlso vy = startY Then Exit For
                Dim turn As Integer = -1
                For Each t As Integer In New Integer() {(dir + 1) Mod 4, dir, (dir + 3) Mod 4}
                    If IsEdge(label, bestLabel, vx, vy, t) Then turn = t : Exit For
                Next
                If turn = -1 Then Exit For
                If turn <> dir Then result.Add(New Vector2D(vx, vy))
                dir = turn
            Next
            Return result.ToArray()
        End Function

        ''' <summary>Direction d: 0 east, 1 south, 2 west, 3 north (Y down).</summary>
        Private Shared Function StepX(ByVal d As Integer) As Integer
            Return If(d = 0, 1, If(d = 2, -1, 0))
        End Function
        Private Shared Function StepY(ByVal d As Integer) As Integer
            Return If(d = 1, 1, If(d = 3, -1, 0))
        End Function
        ''' <summary>True when a boundary edge leaves corner (vx, vy) in direction d with the area on its right.</summary>
        Private Shared Function IsEdge(ByVal label(,) As Integer, ByVal area As Integer, ByVal vx As Integer, ByVal vy As Integer, ByVal d As Integer) As Boolean
            Select Case d
                Case 0 : Return InArea(label, area, vx, vy) AndAlso Not InArea(label, area, vx, vy - 1)
                Case 1 : Return InArea(label, area, vx - 1, vy) AndAlso Not InArea(label, area, vx, vy)
                Case 2 : Return InArea(label, area, vx - 1, vy - 1) AndAlso Not InArea(label, area, vx - 1, vy)
                Case Else : Return InArea(label, area, vx, vy - 1) AndAlso Not InArea(label, area, vx - 1, vy - 1)
            End Select
        End Function
        Private Shared Function InArea(ByVal label(,) As Integer, ByVal area As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
            Return x >= 0 AndAlso y >= 0 AndAlso x < label.GetLength(0) AndAlso y < label.GetLength(1) AndAlso label(x, y) = area
        End Function
#End Region

#Region " Edit "
        ''' <summary>
        ''' Keeps every vertex in order and inserts evenly spaced points on each edge (the last
        ''' to the first too) so that no edge is longer than maxEdgeLength.
        ''' </summary>
        Public Shared Function Subdivide(ByVal vertexes() As Vector2D, ByVal maxEdgeLength As Single) As Vector2D()
            If vertexes.Length < 2 OrElse Not (maxEdgeLength > 0) Then Return CType(vertexes.Clone(), Vector2D())
            Dim result As New List(Of Vector2D)
            For i As Integer = 0 To vertexes.Length - 1
                Dim a As Vector2D = vertexes(i)
                Dim b As Vector2D = vertexes((i + 1) Mod vertexes.Length)
                result.Add(a)
                Dim parts As Integer = CInt(Math.Ceiling(Vector2D.Distance(a, b) / maxEdgeLength))
                For k As Integer = 1 To parts - 1
                    Dim t As Single = CSng(k / parts)
                    result.Add(New Vector2D(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t))
                Next
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Drops vertexes that add little to the outline: a vertex goes when the triangle it makes
        ''' with its two neighbours has an area of at most areaTolerance (so collinear and repeated
        ''' points always go). Repeats until nothing more goes. May return fewer than 3 vertexes.
        ''' </summary>
        Public Shared Function Reduce(ByVal vertexes() As Vector2D, ByVal areaTolerance As Single) As Vector2D()
            Dim result As New List(Of Vector2D)(vertexes)
            Dim changed As Boolean = True
            While changed AndAlso result.Count >= 3
                changed = False
                Dim i As Integer = 0
                While i < result.Count AndAlso result.Count >= 3
                    Dim prev As Vector2D = result((i + result.Count - 1) Mod result.Count)
                    Dim current As Vector2D = result(i)
                    Dim [next] As Vector2D = result((i + 1) Mod result.Count)
                    If Math.Abs(Vector2D.Cross(current - prev, [next] - current)) * 0.5F <= areaTolerance Then
                        result.RemoveAt(i)
                        changed = True
                    Else
                        i += 1
                    End If
                End While
            End While
            Return result.ToArray()
        End Function

        ''' <summary>A new array with each vertex transformed by matrix.</summary>
        Public Shared Function ApplyMatrix(ByVal matrix As Matrix2x3, ByVal vertexes() As Vector2D) As Vector2D()
            Dim result(vertexes.Length - 1) As Vector2D
            For i As Integer = 0 To vertexes.Length - 1
                result(i) = matrix * vertexes(i)
            Next
            Return result
        End Function
#End Region

#Region " Polygon geometry (this assembly) "
        ''' <summary>Area of a simple polygon (either winding).</summary>
        Friend Shared Function GetArea(ByVal vertexes() As Vector2D) As Single
            Dim sum As Single = 0
            For i As Integer = 0 To vertexes.Length - 1
                sum += Vector2D.Cross(vertexes(i), vertexes((i + 1) Mod vertexes.Length))
            Next
            Return Math.Abs(sum) * 0.5F
        End Function

        ''' <summary>
        ''' Second moment of area about the origin divided by the area, i.e. the moment of inertia
        ''' per unit mass of a uniform polygon: Σ c (a·a + a·b + b·b) / (6 Σ c), c = a × b.
        ''' </summary>
        Friend Shared Function GetInertia(ByVal vertexes() As Vector2D) As Single
            Dim numerator As Single = 0
            Dim denominator As Single = 0
            For i As Integer = 0 To vertexes.Length - 1
                Dim a As Vector2D = vertexes(i)
                Dim b As Vector2D = vertexes((i + 1) Mod vertexes.Length)
                Dim c As Single = Vector2D.Cross(a, b)
                numerator += c * (Vector2D.Dot(a, a) + Vector2D.Dot(a, b) + Vector2D.Dot(b, b))
                denominator += c
            Next
            If denominator = 0 Then Return 0
            Return numerator / (6 * denominator)
        End Function

        ''' <summary>Even-odd point-in-polygon test.</summary>
        Friend Shared Function ContainsPoint(ByVal vertexes() As Vector2D, ByVal point As Vector2D) As Boolean
            Dim inside As Boolean = False
            Dim j As Integer = vertexes.Length - 1
            For i As Integer = 0 To vertexes.Length - 1
                Dim a As Vector2D = vertexes(i)
                Dim b As Vector2D = vertexes(j)
                If (a.Y > point.Y) <> (b.Y > point.Y) AndAlso _
                   point.X < (b.X - a.X) * (point.Y - a.Y) / (b.Y - a.Y) + a.X Then
                    inside = Not inside
                End If
                j = i
            Next
            Return inside
        End Function
#End Region
    End Class
#End Region

End Namespace
