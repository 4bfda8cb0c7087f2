' Keeps a growable array of DirectX AudioVideoPlayback Audio objects, each loaded from a file and
' addressed by the integer index that AddSound returns. The field nSounds holds the last used
' index, and every per-sound member reads the array at the given index, so an index outside
' 0..nSounds raises the array's exception. Looping works by handling each track's Ending event and
' rewinding it. Clear and ReleaseSounds both dispose loaded audio, but only Clear resets the
' count.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.IO

Public Class SoundManager
    Private Structure Sound_Structure
        Public path As String
        Public Sound As Microsoft.DirectX.AudioVideoPlayback.Audio
        Public WasPlaying As Boolean
        Public Looping As Boolean
    End Structure
    Private Sounds() As Sound_Structure
    ''' <summary>
    ''' Starts at -1 to mean an empty list; valid indices run from 0 to nSounds.
    ''' </summary>
    Private nSounds As Integer = -1
    Private Paused As Boolean

    Public Sub Clear()

        Console.WriteLine("Soundmanager: Clear")
        Console.WriteLine("Soundmanager: Disposing sounds: {0}", nSounds)
        For i = 0 To nSounds
            If Not Sounds(i).Sound.Disposed Then Sounds(i).Sound.Dispose()
        Next
        ' With the count back at -1, the next AddSound writes slot 0 again, and ReDim Preserve
        ' trims the array to that size.
        nSounds = -1

    End Sub


    ''' <summary>
    ''' Ending handler for looping tracks; if the sender still reports playing, its position goes
    ''' back to zero so playback continues from the start. Members are reached late-bound through
    ''' Object.
    ''' </summary>
    Public Sub MusicEnds(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender Is Microsoft.DirectX.AudioVideoPlayback.Audio Then
            If sender.playing Then
                sender.CurrentPosition = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a sound and returns the index in which it was added to.
    ''' </summary>
    ''' <param name="Path">Path to the file</param>
    ''' <param name="USE_EXISTING">If there is an already loaded file in the path name use that instead.</param>
    ''' <param name="LOOP_TRACK">Add and event handler to loop the track.</param>
    Public Function AddSound(ByVal Path As String, Optional ByVal USE_EXISTING As Boolean = False, Optional ByVal LOOP_TRACK As Boolean = False) As Integer
        Try
            Dim i As Integer
            Console.WriteLine("SoundManager.AddSound : ""{0}""", Path)
            If Not File.Exists(Path) Then
                Throw New Exception(String.Format("File does not exist {0}", Path))
            End If

            ' Returns the first slot whose path matches exactly; a removed slot has its path set
            ' to Nothing, so it never matches.
            If USE_EXISTING Then
                For i = 0 To nSounds
                    If Sounds(i).path = Path Then
                        Return i
                    End If
                Next
            End If

            ' The False argument loads the file without starting playback.
            Dim tmpSound As New Microsoft.DirectX.AudioVideoPlayback.Audio(Path, False)
            nSounds += 1
            ' Grows the array by one while keeping earlier entries, so indices already returned
            ' stay valid.
            ReDim Preserve Sounds(nSounds)
            Sounds(nSounds).path = Path
            Sounds(nSounds).Sound = tmpSound
            Sounds(nSounds).Looping = LOOP_TRACK
            If LOOP_TRACK Then
                AddHandler Sounds(nSounds).Sound.Ending, AddressOf Me.MusicEnds
            End If
            Return nSounds
        Catch ex As Exception
            Console.WriteLine("Error Adding sound {0}", Path)
            Console.WriteLine("Error: {0}", ex.Message)
            Throw ex
        End Try
    End Function

#Region "Specific Sound Functions"
    Default Public ReadOnly Property Path(ByVal index As Integer) As String
        Get
            Return Sounds(index).path
        End Get
    End Property
    Public Property Progress(ByVal item As Integer) As Single
        Get
            ' Fraction of the track elapsed: 30 of 120 seconds gives 0.25. The setter inverts
            ' this, so 0.5 seeks to 60 seconds.
            Return CSng(Sounds(item).Sound.CurrentPosition / Sounds(item).Sound.Duration)
        End Get
        Set(ByVal value As Single)
            Sounds(item).Sound.CurrentPosition = value * Sounds(item).Sound.Duration
        End Set
    End Property
    Public Property Volume(ByVal item As Integer) As Single
        Get
            Return CSng(Sounds(item).Sound.Volume)
        End Get
        Set(ByVal value As Single)
            ' The setter takes a linear 0..1 level, while the getter returns the raw DirectSound
            ' value in hundredths of a decibel.
            Sounds(item).Sound.Volume = CInt(ConvertLinearLevelToDirectSoundLevel(value))
        End Set
    End Property
    Public Function ConvertLinearLevelToDirectSoundLevel(ByVal level As Single) As Long
        ' WaveVolume {-10000, 0} Units = DeciBels * 100
        ' Maps a linear level {0, 1} onto {-10000, 0}

        Dim minDSound As Double = Math.Pow(10, (-(10000) / 1000.0))
        Dim maxDSound As Double = 1 - minDSound

        ' With minDSound at 10^-10, level 1 gives log10(1) = 0, level 0 gives 1000 * -10 = -10000,
        ' and level 0.5 gives about -301.
        Return CLng(1000 * Math.Log10(maxDSound * (level) + minDSound))
    End Function
    Public Property Balance(ByVal item As Integer) As Single
        Get
            ' Maps DirectSound balance -10000..10000 onto -1..1; a value of 0.5 is stored as 5000.
            Return CSng(Sounds(item).Sound.Balance / 10000)
        End Get
        Set(ByVal value As Single)
            Sounds(item).Sound.Balance = CInt(value * 10000)
        End Set
    End Property

    Public Function IsPlaying(ByVal item As Integer) As Boolean
        Return Sounds(item).Sound.Playing
    End Function
    Public Function State(ByVal item As Integer) As Microsoft.DirectX.AudioVideoPlayback.StateFlags
        Return Sounds(item).Sound.State
    End Function
    Public Sub Play(ByVal item As Integer)
        ' Rewinds first, so Play always starts from the beginning, even after Pause.
        Sounds(item).Sound.CurrentPosition = 0
        Sounds(item).Sound.Play()
    End Sub
    Public Sub Pause(ByVal item As Integer)
        Sounds(item).Sound.Pause()
    End Sub
    Public Sub StopSound(ByVal item As Integer)
        Sounds(item).Sound.Stop()
    End Sub
    Public Sub Restart(ByVal item As Integer)
        Sounds(item).Sound.CurrentPosition = 0
    End Sub
    Public Property LoopSound(ByVal item As Integer) As Boolean
        Get
            Return Sounds(item).Looping
        End Get
        Set(ByVal value As Boolean)
            Sounds(item).Looping = value
            If value Then
                AddHandler Sounds(item).Sound.Ending, AddressOf Me.MusicEnds
            Else
                RemoveHandler Sounds(item).Sound.Ending, AddressOf Me.MusicEnds
            End If
        End Set
    End Property
    ''' <summary>
    ''' The slot stays counted in nSounds. Clear and ReleaseSounds check Disposed, so they skip this
    ''' sound instead of disposing it again.
    ''' </summary>
    Public Sub Remove_Sound(ByVal index As Integer)
        Sounds(index).Sound.Dispose()
        Sounds(index).path = Nothing
    End Sub
#End Region
    ''' <summary>
    ''' Disposes every loaded sound but leaves nSounds and the paths unchanged, unlike Clear.
    ''' </summary>
    Public Sub ReleaseSounds()
        For i = 0 To nSounds
            If Not Sounds(i).Sound.Disposed Then
                Sounds(i).Sound.Dispose()
            End If
        Next
    End Sub
End Class
