' Wraps the FMOD Ex API behind integer indices. AddSound creates an FMOD sound, stores its handle,
' path and volume in a Sounds slot and returns the index that every other member takes. Play
' starts the sound and stores the channel handle it receives in that slot; pan, volume, pause and
' restart reach FMOD only once the handle is positive. Slots are never removed, so indices stay
' valid, while Remove_Sound and Exit_FMOD release the FMOD objects and Exit_FMOD also closes the
' system made in New. Most FMOD results go through ERRCHECK, which logs and throws on anything but
' FMOD_OK.
Option Explicit On
Option Strict On
Imports Fmodex
Public Class SoundFMOD
    Private Structure Sound_Structure
        Dim path As String
        Dim Sound As Integer
        Dim Channel As Integer
        Dim FadeIn, FadeOut As Boolean
        Dim FadeState As Fade_State
        Dim Faden As Single
        Dim Volume As Single
    End Structure
    Private Enum Fade_State
        Fade_None = 0
        Fade_In = 1
        Fade_Out = 2
    End Enum
    Private Sounds() As Sound_Structure
    ''' <summary>
    ''' Upper index of Sounds; −1 means no sound is loaded and Sounds is still Nothing.
    ''' </summary>
    Private nSounds As Integer = -1
    Dim Paused As Boolean
    ''' <summary>
    ''' FMOD system handle filled by FMOD_System_Create; every sound and channel here belongs to it.
    ''' </summary>
    Dim system As Integer
    Dim result As FMOD_RESULT
    Public Sub New()
        result = FMOD_System_Create(system)
        ERRCHECK(result)

        Dim version As Integer
        result = FMOD_System_GetVersion(system, version)
        ERRCHECK(result)

        ' A version other than the expected value only shows a message, and initialisation
        ' continues.
        If (version <> &H42405) Then
            MsgBox("Error!  You are using an old version of FMOD " & Hex(version) & ". This program requires " & Hex(&H42405))
        End If
        ' Allows up to 32 channels to play at once.
        result = FMOD_System_Init(system, 32, FMOD_INITFLAGS.FMOD_INIT_NORMAL, 0)
        ERRCHECK(result)
    End Sub
    ''' <summary>
    ''' Releases each stored sound before closing and releasing the system. With no sounds loaded
    ''' the loop does not run, and Sounds is never touched.
    ''' </summary>
    Sub Exit_FMOD()
        For i As Integer = 0 To nSounds

            ' A handle of 0 means the sound was never created or was already removed, so there is
            ' nothing to release.
            If Sounds(i).Sound > 0 Then
                result = FMOD_Sound_Release(Sounds(i).Sound)
            End If
        Next
        If system > 0 Then
            result = FMOD_System_Close(system)
            ERRCHECK(result)
            result = FMOD_System_Release(system)
            ERRCHECK(result)
        End If
    End Sub
    ''' <summary>
    ''' Only the FMOD sound is released and its handle set to 0. The slot stays in Sounds, so the
    ''' indices of later sounds do not shift.
    ''' </summary>
    Public Sub Remove_Sound(ByVal index As Integer)
        If Sounds(index).Sound > 0 Then
            result = FMOD_Sound_Release(Sounds(index).Sound)
            ERRCHECK(result)
            Sounds(index).Sound = 0
        End If
    End Sub
    ''' <summary>
    ''' USE_EXISTING lets repeated loads of one file share a slot instead of creating another FMOD
    ''' sound.
    ''' </summary>
    Public Function AddSound(ByVal Path As String, Optional ByVal USE_EXISTING As Boolean = False, Optional ByVal LOOP_TRACK As Boolean = False) As Integer
        Try
            Console.WriteLine("SoundManager.AddSound : ""{0}""", Path)
            If (Not IO.File.Exists(Path)) Then
                Throw New Exception(String.Format("File does not exist {0}", Path))
            End If

            Dim tmpSound As Integer
            Dim i As Integer

            If USE_EXISTING = True Then
                ' Search for existing sound
                For i = 0 To nSounds
                    ' Returns the first entry not removed whose path matches exactly. LOOP_TRACK
                    ' is not applied to a sound found this way.
                    If Sounds(i).path = Path And Sounds(i).Sound > 0 Then Return i
                Next i
            End If
            ' FMOD_HARDWARE requests a hardware-mixed sound; the loop mode is set separately just
            ' below.
            result = FMOD_System_CreateSound(system, Path, FMOD_MODE.FMOD_HARDWARE, tmpSound)
            ERRCHECK(result)

            If tmpSound <= 0 Then
                Throw New Exception(String.Format("Error Adding Sound ""{0}""", Path))
            End If
            If LOOP_TRACK Then
                result = FMOD_Sound_SetMode(tmpSound, FMOD_MODE.FMOD_LOOP_NORMAL)
                ERRCHECK(result)
            Else
                result = FMOD_Sound_SetMode(tmpSound, FMOD_MODE.FMOD_LOOP_OFF)
                ERRCHECK(result)
            End If
            ' The array grows only after the sound is created and its loop mode set, so an earlier
            ' failure leaves Sounds and nSounds unchanged. The new slot's Channel starts at 0
            ' until Play runs.
            nSounds += 1

            ReDim Preserve Sounds(nSounds)
            Sounds(nSounds).Sound = tmpSound
            Sounds(nSounds).path = Path
            Sounds(nSounds).FadeIn = False
            Sounds(nSounds).FadeOut = False
            Sounds(nSounds).FadeState = Fade_State.Fade_None
            Sounds(nSounds).Volume = 1.0F

            Return nSounds

        Catch ex As Exception
            ' Logs the path and the message, then rethrows so the caller still sees the failure.
            Console.WriteLine("Error Adding sound {0}", Path)
            Console.WriteLine("Error: {0}", ex.Message)
            Throw ex
        End Try
    End Function
#Region "Channel"
    ''' <summary>
    ''' Before the first Play the channel is 0, so the pan is not applied.
    ''' </summary>
    Public Sub SetPan(ByVal iSound As Integer, ByVal pan As Single)
        If Sounds(iSound).Channel > 0 Then
            result = FMOD_Channel_SetPan(Sounds(iSound).Channel, pan)
            ERRCHECK(result)
        End If
    End Sub
    ''' <summary>
    ''' The volume is stored even with no channel, and Play applies it, so it can be set before the
    ''' sound starts.
    ''' </summary>
    Public Sub SetVolume(ByVal iSound As Integer, ByVal vol As Single)
        Sounds(iSound).Volume = vol
        If Sounds(iSound).Channel > 0 Then
            result = FMOD_Channel_SetVolume(Sounds(iSound).Channel, vol)
            ERRCHECK(result)
        End If
    End Sub
    Public Sub Play(ByVal iSound As Integer) 'Start the sound
        ' FMOD_CHANNEL_REUSE passes in the slot's current channel handle, so replaying a sound
        ' reuses its channel rather than adding another. The resulting handle is written back to
        ' the slot.
        result = FMOD_System_PlaySound(system, FMOD_CHANNELINDEX.FMOD_CHANNEL_REUSE, Sounds(iSound).Sound, 0, Sounds(iSound).Channel)
        ERRCHECK(result)
        result = FMOD_Channel_SetVolume(Sounds(iSound).Channel, Sounds(iSound).Volume)
        ERRCHECK(result)
    End Sub
    ''' <summary>
    ''' Does nothing before the first Play.
    ''' </summary>
    Public Sub Pause(ByVal iSound As Integer)
        If Sounds(iSound).Channel > 0 Then
            If Sounds(iSound).FadeOut Then
            End If
            result = FMOD_Channel_SetPaused(Sounds(iSound).Channel, 1)
            ERRCHECK(result)
        End If
    End Sub
    ''' <summary>
    ''' Seeks to 0 ms; does nothing before the first Play.
    ''' </summary>
    Public Sub Restart(ByVal iSound As Integer) 'Start from beginning of sound
        If Sounds(iSound).Channel > 0 Then
            result = FMOD_Channel_SetPosition(Sounds(iSound).Channel, 0, FMOD_TIMEUNIT.FMOD_TIMEUNIT_MS)
            ERRCHECK(result)
        End If
    End Sub
    ''' <summary>
    ''' Default property, so instance(i) reads or sets looping. The getter tests the
    ''' FMOD_LOOP_NORMAL bit of the sound's mode, and the setter changes the mode just as AddSound's
    ''' LOOP_TRACK does.
    ''' </summary>
    Default Public Property LoopSound(ByVal iSound As Integer) As Boolean
        Get
            Dim loopmode As FMOD_MODE
            result = FMOD_Sound_GetMode(Sounds(iSound).Sound, loopmode)
            ERRCHECK(result)

            If (loopmode And FMOD_MODE.FMOD_LOOP_NORMAL) = FMOD_MODE.FMOD_LOOP_NORMAL Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal Value As Boolean)
            'sets the looping, infinite or only once
            If Value = True Then
                result = FMOD_Sound_SetMode(Sounds(iSound).Sound, FMOD_MODE.FMOD_LOOP_NORMAL)
                ERRCHECK(result)
            Else
                result = FMOD_Sound_SetMode(Sounds(iSound).Sound, FMOD_MODE.FMOD_LOOP_OFF)
                ERRCHECK(result)
            End If
        End Set

    End Property
#End Region

    ''' <summary>
    ''' Any FMOD error, such as on a channel that was never started, returns False, and a paused
    ''' channel also counts as not playing. CInt of True is −1, which CBool turns back into True.
    ''' </summary>
    Public ReadOnly Property IsPlaying(ByVal iSound As Integer) As Boolean
        Get
            Dim playing, paused As Integer
            result = FMOD_Channel_IsPlaying(Sounds(iSound).Channel, playing)
            If (result <> FMOD_RESULT.FMOD_OK) Then
                Return False
            End If
            paused = CInt(IsPaused(iSound))

            If CBool(playing) And (Not CBool(paused)) Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' FMOD reports the paused flag as an integer, and an error is treated as not paused.
    ''' </summary>
    Public ReadOnly Property IsPaused(ByVal iSound As Integer) As Boolean
        Get
            Dim paused As Integer
            result = FMOD_Channel_GetPaused(Sounds(iSound).Channel, paused)
            If (result <> FMOD_RESULT.FMOD_OK) Then
                Return False
            End If

            If (paused = 0) Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only this member checks the index; the others let a bad index throw from the array access.
    ''' </summary>
    Public ReadOnly Property Path(ByVal index As Integer) As String

        Get
            If (index < 0) Or index > nSounds Then
                Throw New Exception("Index out of range")
            End If
            Return Sounds(index).path

        End Get
    End Property

    ''' <summary>
    ''' Writes the numeric code and FMOD's error text to the console, then throws with the same
    ''' text.
    ''' </summary>
    Private Sub ERRCHECK(ByVal result As FMOD_RESULT)
        If (result <> FMOD_RESULT.FMOD_OK) Then
            Console.WriteLine("FMOD error! (" & CInt(result) & ") " & FMOD_ErrorString(result))
            Throw New Exception("FMOD error! (" & CInt(result) & ") " & FMOD_ErrorString(result))
        End If
    End Sub

End Class
