Imports System.Reflection

''' <summary>
''' The two sound managers on a sound file the game ships: SoundFMOD, which the game plays through,
''' and SoundManager.
''' </summary>
Public Class SoundTests
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' The path is relative, so it resolves only after the constructor changes the current
    ''' directory.
    ''' </summary>
    Private Const Twinkle As String = "sounds\twinkle 2.mp3"
    Private ReadOnly Sounds As New SoundFMOD()
    Private ReadOnly Manager As New SoundManager()

    Public Sub New()
        ' The current directory belongs to the whole process, so this affects every later relative
        ' path.
        Directory.SetCurrentDirectory(Path.Combine(Path.GetDirectoryName(GetType(SoundTests).Assembly.Location), "Resources"))
    End Sub

    ''' <summary>Whether the sound in Manager's slot index has been disposed.</summary>
    Private Function Disposed(ByVal index As Integer) As Boolean
        ' Reads the private Sounds array by reflection and late-binds to the element's
        ' Sound.Disposed.
        Return GetType(SoundManager).GetField("Sounds", Hidden).GetValue(Manager).GetValue(index).Sound.Disposed
    End Function

    <Fact>
    Public Sub ASoundAddedToLoopReportsLooping()
        ' A true third argument asks for a looping sound; without it, LoopSound reports false.
        Assert.True(Sounds.LoopSound(Sounds.AddSound(Twinkle, False, True)))
        Assert.False(Sounds.LoopSound(Sounds.AddSound(Twinkle)))
        Assert.True(Manager.LoopSound(Manager.AddSound(Twinkle, False, True)))
    End Sub

    <Fact>
    Public Sub ReusingAPathAfterRemoveOrClearGivesALiveSound()
        ' The same path is freed and then added again, so the second AddSound must not hand back
        ' the removed sound.
        Sounds.Remove_Sound(Sounds.AddSound(Twinkle))
        Dim again As Integer = Sounds.AddSound(Twinkle, True)
        Sounds.Play(again)
        Assert.True(Sounds.IsPlaying(again))
        Manager.Remove_Sound(Manager.AddSound(Twinkle))
        Assert.False(Disposed(Manager.AddSound(Twinkle, True)))
        Manager.Clear()
        ' Clear must leave the manager able to load the same path as a live sound.
        Assert.False(Disposed(Manager.AddSound(Twinkle, True)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both managers release their sounds after every test.
        Sounds.Exit_FMOD()
        Manager.ReleaseSounds()
    End Sub

End Class
