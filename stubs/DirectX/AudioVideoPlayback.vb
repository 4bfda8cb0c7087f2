' Stand-in for Managed DirectX 1.1, namespace Microsoft.DirectX.AudioVideoPlayback.
' It exists only so the game's SoundManager.vb compiles (the game plays sound through FMOD and
' never creates a SoundManager). Audio plays nothing: it only keeps its position, volume,
' balance and playing state, and never raises Ending.
Option Strict On

Namespace Global.Microsoft.DirectX.AudioVideoPlayback

    ''' <summary>
    ''' Playback state of an Audio object.
    ''' </summary>
    Public Enum StateFlags
        Stopped = 0
        Paused = 1
        Running = 2
    End Enum

    ''' <summary>
    ''' A silent audio clip that only tracks its state.
    ''' </summary>
    Public Class Audio
        Implements IDisposable

        Private _state As StateFlags = StateFlags.Stopped
        Private _disposed As Boolean

        Public Event Ending As EventHandler

        Public Sub New(ByVal fileName As String, ByVal autoRun As Boolean)
            If autoRun Then _state = StateFlags.Running
        End Sub

        Public Property CurrentPosition As Double
        Public ReadOnly Property Duration As Double
            Get
                Return 0
            End Get
        End Property
        Public Property Volume As Integer
        Public Property Balance As Integer

        Public ReadOnly Property Playing As Boolean
            Get
                Return _state = StateFlags.Running
            End Get
        End Property

        Public ReadOnly Property State As StateFlags
            Get
                Return _state
            End Get
        End Property

        Public ReadOnly Property Disposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Play()
            _state = StateFlags.Running
        End Sub

        Public Sub Pause()
            _state = StateFlags.Paused
        End Sub

        Public Sub [Stop]()
            _state = StateFlags.Stopped
            CurrentPosition = 0
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _state = StateFlags.Stopped
            _disposed = True
        End Sub
    End Class

End Namespace
