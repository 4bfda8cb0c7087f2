' Stand-in for Managed DirectX 1.1, namespace Microsoft.DirectX (the shared base types).
' It provides only what the game uses: the Vector2 struct (plain X/Y fields, no maths),
' GraphicsStream (a Stream over a texture's pixel bytes, returned by Texture.LockRectangle)
' and DirectXException, the base of every exception the other stand-in namespaces throw.
Option Strict On

Namespace Global.Microsoft.DirectX

    ''' <summary>
    ''' A 2D point with public fields. No constructor, operators or maths: the game only reads
    ''' and writes X and Y.
    ''' </summary>
    Public Structure Vector2
        Public X As Single
        Public Y As Single
    End Structure

    ''' <summary>
    ''' A stream over the bytes of a locked texture level (BGRA, pitch = 4 * width).
    ''' </summary>
    Public Class GraphicsStream
        Inherits System.IO.MemoryStream

        Friend Sub New(ByVal buffer As Byte(), ByVal writable As Boolean)
            MyBase.New(buffer, writable)
        End Sub
    End Class

    ''' <summary>
    ''' Base of all DirectX stand-in exceptions.
    ''' </summary>
    Public Class DirectXException
        Inherits System.Exception

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
