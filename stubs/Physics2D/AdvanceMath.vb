' Replacement for AdvanceMath, the maths library of Physics2D.NET: only the members this game
' calls, written from the game's callers. The simulation is handed on to Aether.Physics2D; this
' file is plain maths. Friend members are helpers for the rest of this assembly only.
Namespace AdvanceMath

#Region " Vector2D "
    ''' <summary>
    ''' A 2-D point or vector (1 unit = 1 pixel, Y grows downward). Levels and menus are saved
    ''' with FilePut/FileGet on structures holding this type, so its instance fields must stay
    ''' exactly X then Y, both Single, and nothing else.
    ''' </summary>
    Public Structure Vector2D
        Public X As Single
        Public Y As Single

        ''' <summary>The zero vector (0, 0).</summary>
        Public Shared ReadOnly Zero As New Vector2D(0, 0)

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        ''' <summary>Returns left + right.</summary>
        Public Shared Function Add(ByVal left As Vector2D, ByVal right As Vector2D) As Vector2D
            Return New Vector2D(left.X + right.X, left.Y + right.Y)
        End Function

#Region " Operators "
        Public Shared Operator +(ByVal left As Vector2D, ByVal right As Vector2D) As Vector2D
            Return New Vector2D(left.X + right.X, left.Y + right.Y)
        End Operator
        Public Shared Operator -(ByVal left As Vector2D, ByVal right As Vector2D) As Vector2D
            Return New Vector2D(left.X - right.X, left.Y - right.Y)
        End Operator
        Public Shared Operator *(ByVal source As Vector2D, ByVal scalar As Single) As Vector2D
            Return New Vector2D(source.X * scalar, source.Y * scalar)
        End Operator
        Public Shared Operator *(ByVal scalar As Single, ByVal source As Vector2D) As Vector2D
            Return New Vector2D(source.X * scalar, source.Y * scalar)
        End Operator
        ''' <summary>Exact component equality.</summary>
        Public Shared Operator =(ByVal left As Vector2D, ByVal right As Vector2D) As Boolean
            Return left.X = right.X AndAlso left.Y = right.Y
        End Operator
        Public Shared Operator <>(ByVal left As Vector2D, ByVal right As Vector2D) As Boolean
            Return Not (left = right)
        End Operator
#End Region

        Public Overrides Function ToString() As String
            Return String.Format("({0}, {1})", X, Y)
        End Function

#Region " Helpers for this assembly "
        Friend Shared Function Dot(ByVal left As Vector2D, ByVal right As Vector2D) As Single
            Return left.X * right.X + left.Y * right.Y
        End Function
        ''' <summary>The Z part of the 3-D cross product: left.X * right.Y - left.Y * right.X.</summary>
        Friend Shared Function Cross(ByVal left As Vector2D, ByVal right As Vector2D) As Single
            Return left.X * right.Y - left.Y * right.X
        End Function
        ''' <summary>Rotates by angle radians: x' = x cos - y sin, y' = x sin + y cos.</summary>
        Friend Shared Function Rotate(ByVal source As Vector2D, ByVal angle As Single) As Vector2D
            Dim c As Single = CSng(Math.Cos(angle))
            Dim s As Single = CSng(Math.Sin(angle))
            Return New Vector2D(source.X * c - source.Y * s, source.X * s + source.Y * c)
        End Function
        Friend Shared Function Distance(ByVal left As Vector2D, ByVal right As Vector2D) As Single
            Dim dx As Single = left.X - right.X
            Dim dy As Single = left.Y - right.Y
            Return CSng(Math.Sqrt(dx * dx + dy * dy))
        End Function
#End Region
    End Structure
#End Region

#Region " Matrix2x3 "
    ''' <summary>
    ''' A 2-D affine transform: a 2x2 rotation/scale part and a translation.
    ''' x' = M00 x + M01 y + M02, y' = M10 x + M11 y + M12.
    ''' </summary>
    Public Structure Matrix2x3
        Friend M00, M01, M02 As Single
        Friend M10, M11, M12 As Single

        ''' <summary>A non-uniform scale about the origin, with no translation.</summary>
        Public Shared Function FromScale(ByVal scale As Vector2D) As Matrix2x3
            Dim m As Matrix2x3
            m.M00 = scale.X
            m.M11 = scale.Y
            Return m
        End Function

        ''' <summary>Transforms a point (translation included).</summary>
        Public Shared Operator *(ByVal matrix As Matrix2x3, ByVal source As Vector2D) As Vector2D
            Return New Vector2D(matrix.M00 * source.X + matrix.M01 * source.Y + matrix.M02, _
                                matrix.M10 * source.X + matrix.M11 * source.Y + matrix.M12)
        End Operator

#Region " Helpers for this assembly "
        ''' <summary>Rotate by angle, then translate: body-to-world for a body at (angle, translation).</summary>
        Friend Shared Function FromTransformation(ByVal angle As Single, ByVal translation As Vector2D) As Matrix2x3
            Dim c As Single = CSng(Math.Cos(angle))
            Dim s As Single = CSng(Math.Sin(angle))
            Dim m As Matrix2x3
            m.M00 = c : m.M01 = -s : m.M02 = translation.X
            m.M10 = s : m.M11 = c : m.M12 = translation.Y
            Return m
        End Function
        ''' <summary>The inverse of FromTransformation: world-to-body for a body at (angle, translation).</summary>
        Friend Shared Function FromInverseTransformation(ByVal angle As Single, ByVal translation As Vector2D) As Matrix2x3
            Dim c As Single = CSng(Math.Cos(angle))
            Dim s As Single = CSng(Math.Sin(angle))
            Dim m As Matrix2x3
            m.M00 = c : m.M01 = s : m.M02 = -(c * translation.X + s * translation.Y)
            m.M10 = -s : m.M11 = c : m.M12 = s * translation.X - c * translation.Y
            Return m
        End Function
#End Region
    End Structure
#End Region

#Region " MathHelper "
    ''' <summary>Shared maths functions.</summary>
    Public NotInheritable Class MathHelper
        Private Sub New()
        End Sub
        Public Shared Function Sqrt(ByVal value As Single) As Single
            Return CSng(Math.Sqrt(value))
        End Function
    End Class
#End Region

End Namespace
