' Replacement for AdvanceMath.Geometry2D (from the maths library of Physics2D.NET): only the
' members this game calls, written from the game's callers. The simulation is handed on to
' Aether.Physics2D; this file is plain maths.
Namespace AdvanceMath.Geometry2D

#Region " Line "
    ''' <summary>A line as a unit normal and a distance term D = Normal · point.</summary>
    Public Structure Line
        Public Normal As Vector2D
        Public D As Single
    End Structure
#End Region

#Region " Ray "
    ''' <summary>A ray: an origin and a direction (kept as given, not normalised).</summary>
    Public Structure Ray
        Public Origin As Vector2D
        Public Direction As Vector2D

        Public Sub New(ByVal origin As Vector2D, ByVal direction As Vector2D)
            Me.Origin = origin
            Me.Direction = direction
        End Sub
    End Structure
#End Region

#Region " BoundingRectangle "
    ''' <summary>An axis-aligned box from Min (left, top) to Max (right, bottom).</summary>
    Public Structure BoundingRectangle
        Public Min As Vector2D
        Public Max As Vector2D

        ''' <summary>The box around the given points, each first transformed by matrix.</summary>
        Friend Shared Function FromVectors(ByVal matrix As Matrix2x3, ByVal vertexes() As Vector2D) As BoundingRectangle
            Dim r As BoundingRectangle
            If vertexes Is Nothing OrElse vertexes.Length = 0 Then
                r.Min = matrix * Vector2D.Zero
                r.Max = r.Min
                Return r
            End If
            r.Min = New Vector2D(Single.MaxValue, Single.MaxValue)
            r.Max = New Vector2D(Single.MinValue, Single.MinValue)
            For Each v As Vector2D In vertexes
                Dim p As Vector2D = matrix * v
                If p.X < r.Min.X Then r.Min.X = p.X
                If p.Y < r.Min.Y Then r.Min.Y = p.Y
                If p.X > r.Max.X Then r.Max.X = p.X
                If p.Y > r.Max.Y Then r.Max.Y = p.Y
            Next
            Return r
        End Function
    End Structure
#End Region

#Region " BoundingPolygon "
    ''' <summary>A polygon outline kept as given (the game stores one in PolygonShape.Tag).</summary>
    Public Class BoundingPolygon
        Private ReadOnly m_Vertexes() As Vector2D

        Public Sub New(ByVal vertexes() As Vector2D)
            m_Vertexes = vertexes
        End Sub
    End Class
#End Region

End Namespace
