' Stand-in for the FMOD Ex flat VB wrapper (module Fmodex, handle-based FMOD_* functions).
' There is no audio output. It keeps real state instead: system, sound and channel handles, each
' sound's mode (loop flags), and each channel's paused flag, volume, pan and position.
' Only the functions and enum members SoundFMOD.vb uses are defined, plus the error codes returned here.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The flat FMOD Ex API as SoundFMOD.vb calls it: every function takes Integer handles and returns
''' an FMOD_RESULT. A Module at global scope, so "Imports Fmodex" brings the functions and enums into
''' scope unqualified.
''' </summary>
Public Module Fmodex

#Region "Enums"
    ''' <summary>
    ''' Only FMOD_OK = 0 matters to the game; the error numbers just have to differ from it.
    ''' </summary>
    Public Enum FMOD_RESULT As Integer
        FMOD_OK = 0
        FMOD_ERR_FILE_NOTFOUND = 23
        FMOD_ERR_INVALID_HANDLE = 36
        FMOD_ERR_INVALID_PARAM = 37
    End Enum

    Public Enum FMOD_INITFLAGS As Integer
        FMOD_INIT_NORMAL = &H0
    End Enum

    <Flags()>
    Public Enum FMOD_MODE As Integer
        FMOD_DEFAULT = &H0
        FMOD_LOOP_OFF = &H1
        FMOD_LOOP_NORMAL = &H2
        FMOD_HARDWARE = &H20
    End Enum

    Public Enum FMOD_CHANNELINDEX As Integer
        FMOD_CHANNEL_REUSE = -2
    End Enum

    Public Enum FMOD_TIMEUNIT As Integer
        FMOD_TIMEUNIT_MS = &H1
    End Enum
#End Region

#Region "State"
    ''' <summary>
    ''' A one-shot (non-looping) sound reports not playing once it has played this long, since
    ''' there is no decoder to give its real length.
    ''' </summary>
    Private Const OneShotMilliseconds As Long = 1000

    Private Const LoopMask As FMOD_MODE = FMOD_MODE.FMOD_LOOP_OFF Or FMOD_MODE.FMOD_LOOP_NORMAL

    Private Class SoundState
        Public Path As String
        Public Mode As FMOD_MODE
        Public Released As Boolean
    End Class

    Private Class ChannelState
        Public Sound As Integer
        Public Looping As Boolean
        Public Paused As Boolean
        Public Volume As Single = 1.0F
        Public Pan As Single
        ''' <summary>Position in ms at the last restart or SetPosition; Played adds the time since.</summary>
        Public StartPosition As Long
        Public Played As New Stopwatch()
        Public ReadOnly Property Position As Long
            Get
                Return StartPosition + Played.ElapsedMilliseconds
            End Get
        End Property
    End Class

    ''' <summary>One lock guards every table: sounds are also created on the level loading thread.</summary>
    Private ReadOnly Gate As New Object()
    ''' <summary>One counter for all handles, so system, sound and channel handles are all distinct and above 0.</summary>
    Private LastHandle As Integer = 0
    Private ReadOnly Systems As New Dictionary(Of Integer, Boolean)()
    Private ReadOnly Sounds As New Dictionary(Of Integer, SoundState)()
    Private ReadOnly Channels As New Dictionary(Of Integer, ChannelState)()

    Private Function NewHandle() As Integer
        LastHandle += 1
        Return LastHandle
    End Function

    ''' <summary>
    ''' Finds the file the game named: backslashes become slashes, and each part of the path may
    ''' differ in case from the name on disk. Returns Nothing when there is no such file.
    ''' </summary>
    Private Function FindFile(ByVal name As String) As String
        If String.IsNullOrEmpty(name) Then Return Nothing
        Dim p As String = name.Replace("\"c, "/"c)
        If File.Exists(p) Then Return p

        Dim current As String = If(p.StartsWith("/"), "/", Directory.GetCurrentDirectory())
        Dim parts() As String = p.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To parts.Length - 1
            Dim part As String = parts(i)
            Dim isLast As Boolean = (i = parts.Length - 1)
            If Not isLast AndAlso part = "." Then Continue For
            If Not isLast AndAlso part = ".." Then
                current = If(Path.GetDirectoryName(current), current)
                Continue For
            End If
            Dim found As String = Nothing
            Try
                Dim candidates() As String = If(isLast, Directory.GetFiles(current), Directory.GetDirectories(current))
                For Each c As String In candidates
                    If String.Equals(Path.GetFileName(c), part, StringComparison.OrdinalIgnoreCase) Then
                        found = c
                        Exit For
                    End If
                Next
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
            If found Is Nothing Then Return Nothing
            current = found
        Next
        If File.Exists(current) Then Return current
        Return Nothing
    End Function
#End Region

#Region "System"
    Public Function FMOD_System_Create(ByRef system As Integer) As FMOD_RESULT
        SyncLock Gate
            system = NewHandle()
            Systems(system) = False
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    ''' <summary>Always 4.24.05, the version SoundFMOD.vb checks for.</summary>
    Public Function FMOD_System_GetVersion(ByVal system As Integer, ByRef version As Integer) As FMOD_RESULT
        SyncLock Gate
            If Not Systems.ContainsKey(system) Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            version = &H42405
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    Public Function FMOD_System_Init(ByVal system As Integer, ByVal maxchannels As Integer, ByVal flags As FMOD_INITFLAGS, ByVal extradriverdata As Integer) As FMOD_RESULT
        SyncLock Gate
            If Not Systems.ContainsKey(system) Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            If maxchannels < 0 Then Return FMOD_RESULT.FMOD_ERR_INVALID_PARAM
            Systems(system) = True
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    Public Function FMOD_System_Close(ByVal system As Integer) As FMOD_RESULT
        SyncLock Gate
            If Not Systems.ContainsKey(system) Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            Systems(system) = False
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    Public Function FMOD_System_Release(ByVal system As Integer) As FMOD_RESULT
        SyncLock Gate
            If Not Systems.ContainsKey(system) Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            Systems.Remove(system)
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    ''' <summary>
    ''' Fails with FMOD_ERR_FILE_NOTFOUND when the file does not exist; the file is not read further.
    ''' </summary>
    Public Function FMOD_System_CreateSound(ByVal system As Integer, ByVal name As String, ByVal mode As FMOD_MODE, ByRef sound As Integer) As FMOD_RESULT
        Dim found As String = FindFile(name)
        SyncLock Gate
            If Not Systems.ContainsKey(system) Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            If found Is Nothing Then
                sound = 0
                Return FMOD_RESULT.FMOD_ERR_FILE_NOTFOUND
            End If
            sound = NewHandle()
            Sounds(sound) = New SoundState With {.Path = found, .Mode = mode}
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    ''' <summary>
    ''' FMOD_CHANNEL_REUSE with a live channel restarts the sound on that channel from position 0;
    ''' otherwise a new channel is allocated. The handle is written back to channel.
    ''' </summary>
    Public Function FMOD_System_PlaySound(ByVal system As Integer, ByVal channelid As FMOD_CHANNELINDEX, ByVal sound As Integer, ByVal paused As Integer, ByRef channel As Integer) As FMOD_RESULT
        SyncLock Gate
            If Not Systems.ContainsKey(system) Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            Dim s As SoundState = Nothing
            If Not Sounds.TryGetValue(sound, s) OrElse s.Released Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE

            Dim c As ChannelState = Nothing
            If Not (channelid = FMOD_CHANNELINDEX.FMOD_CHANNEL_REUSE AndAlso Channels.TryGetValue(channel, c)) Then
                c = New ChannelState()
                channel = NewHandle()
                Channels(channel) = c
            End If
            ' The channel takes the loop mode the sound has now, as FMOD does.
            c.Sound = sound
            c.Looping = (s.Mode And FMOD_MODE.FMOD_LOOP_NORMAL) <> 0
            c.Paused = (paused <> 0)
            c.StartPosition = 0
            c.Played.Reset()
            If Not c.Paused Then c.Played.Start()
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function
#End Region

#Region "Sound"
    ''' <summary>Loop flags in mode replace the sound's loop flags; other flags are added.</summary>
    Public Function FMOD_Sound_SetMode(ByVal sound As Integer, ByVal mode As FMOD_MODE) As FMOD_RESULT
        SyncLock Gate
            Dim s As SoundState = Nothing
            If Not Sounds.TryGetValue(sound, s) OrElse s.Released Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            If (mode And LoopMask) <> 0 Then s.Mode = s.Mode And Not LoopMask
            s.Mode = s.Mode Or mode
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    Public Function FMOD_Sound_GetMode(ByVal sound As Integer, ByRef mode As FMOD_MODE) As FMOD_RESULT
        SyncLock Gate
            Dim s As SoundState = Nothing
            If Not Sounds.TryGetValue(sound, s) OrElse s.Released Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            mode = s.Mode
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    ''' <summary>Releasing a sound twice is harmless and returns FMOD_OK.</summary>
    Public Function FMOD_Sound_Release(ByVal sound As Integer) As FMOD_RESULT
        SyncLock Gate
            Dim s As SoundState = Nothing
            If Not Sounds.TryGetValue(sound, s) Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            s.Released = True
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function
#End Region

#Region "Channel"
    ''' <summary>
    ''' Once allocated a channel stays valid, even after its sound has ended, so every call on it
    ''' returns FMOD_OK. Handle 0 or any unknown handle gives FMOD_ERR_INVALID_HANDLE.
    ''' </summary>
    Private Function GetChannel(ByVal channel As Integer) As ChannelState
        Dim c As ChannelState = Nothing
        Channels.TryGetValue(channel, c)
        Return c
    End Function

    ''' <summary>The volume is clamped to 0..1.</summary>
    Public Function FMOD_Channel_SetVolume(ByVal channel As Integer, ByVal volume As Single) As FMOD_RESULT
        SyncLock Gate
            Dim c As ChannelState = GetChannel(channel)
            If c Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            c.Volume = Math.Max(0.0F, Math.Min(1.0F, volume))
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    ''' <summary>The pan is clamped to -1..1.</summary>
    Public Function FMOD_Channel_SetPan(ByVal channel As Integer, ByVal pan As Single) As FMOD_RESULT
        SyncLock Gate
            Dim c As ChannelState = GetChannel(channel)
            If c Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            c.Pan = Math.Max(-1.0F, Math.Min(1.0F, pan))
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    ''' <summary>Pausing stops the channel's play clock; unpausing starts it again.</summary>
    Public Function FMOD_Channel_SetPaused(ByVal channel As Integer, ByVal paused As Integer) As FMOD_RESULT
        SyncLock Gate
            Dim c As ChannelState = GetChannel(channel)
            If c Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            c.Paused = (paused <> 0)
            If c.Paused Then c.Played.Stop() Else c.Played.Start()
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    Public Function FMOD_Channel_GetPaused(ByVal channel As Integer, ByRef paused As Integer) As FMOD_RESULT
        SyncLock Gate
            Dim c As ChannelState = GetChannel(channel)
            If c Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            paused = If(c.Paused, 1, 0)
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    Public Function FMOD_Channel_SetPosition(ByVal channel As Integer, ByVal position As Integer, ByVal postype As FMOD_TIMEUNIT) As FMOD_RESULT
        SyncLock Gate
            Dim c As ChannelState = GetChannel(channel)
            If c Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            If position < 0 Then Return FMOD_RESULT.FMOD_ERR_INVALID_PARAM
            c.StartPosition = position
            If c.Played.IsRunning Then c.Played.Restart() Else c.Played.Reset()
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function

    ''' <summary>
    ''' A looping channel plays until its sound is released; a paused one still counts as playing, as
    ''' in FMOD. A one-shot stops after OneShotMilliseconds of unpaused play.
    ''' </summary>
    Public Function FMOD_Channel_IsPlaying(ByVal channel As Integer, ByRef isplaying As Integer) As FMOD_RESULT
        SyncLock Gate
            Dim c As ChannelState = GetChannel(channel)
            If c Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
            Dim s As SoundState = Nothing
            Dim alive As Boolean = Sounds.TryGetValue(c.Sound, s) AndAlso Not s.Released
            Dim ended As Boolean = Not c.Looping AndAlso c.Position >= OneShotMilliseconds
            isplaying = If(alive AndAlso Not ended, 1, 0)
            Return FMOD_RESULT.FMOD_OK
        End SyncLock
    End Function
#End Region

#Region "Errors"
    Public Function FMOD_ErrorString(ByVal errcode As FMOD_RESULT) As String
        Select Case errcode
            Case FMOD_RESULT.FMOD_OK : Return "No errors."
            Case FMOD_RESULT.FMOD_ERR_FILE_NOTFOUND : Return "File not found."
            Case FMOD_RESULT.FMOD_ERR_INVALID_HANDLE : Return "An invalid object handle was used."
            Case FMOD_RESULT.FMOD_ERR_INVALID_PARAM : Return "An invalid parameter was passed to this function."
            Case Else : Return "Unknown error."
        End Select
    End Function
#End Region

End Module
