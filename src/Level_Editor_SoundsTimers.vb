' Keeps the level's sounds and timers in the Sounds and Timers arrays. Each array grows by one
' slot per add, and nSounds and nTimers hold the highest used index. Playback goes through
' SoundMan by each slot's ref. A global pause sets SoundsPaused and records in each non-expired
' slot's WasPlaying whether it should restart, and Sounds_ResumeAll plays the non-expired slots so
' marked. PlaySound and PauseSound keep WasPlaying in step while paused, so a start or stop during
' a pause takes effect on resume. Each timer holds a List of actions edited by position, and every
' index check here throws IndexOutOfRangeException.
Imports Physics2DDotNet, AdvanceMath

Partial Public Class Level_Editor


#Region " Sounds "

    Private nSounds As Integer = -1

    ''' <summary>
    ''' Add a sound to the level 
    ''' </summary>
    ''' <param name="ref">sound reference</param>
    ''' <param name="pos">sound position</param>
    Public Sub AddSound(ByVal [ref] As Integer, ByVal pos As AdvanceMath.Vector2D)

        ' The ref must already be loaded in SoundMan. Pan 0 and volume 1 are stored in the slot
        ' but not passed to SoundMan. Item, bLoop and WasPlaying keep the defaults the resized
        ' array gives the new slot.
        nSounds += 1
        ReDim Preserve Sounds(nSounds)
        Sounds(nSounds).ref = [ref]
        Sounds(nSounds).Pos = pos

        Sounds(nSounds).Pan = 0.0F
        Sounds(nSounds).Vol = 1.0F
        Sounds(nSounds).b3D = False
        Sounds(nSounds).IsExpired = False

    End Sub

    Private Sub AddReducedSound(ByVal p As Reduced_Sound)
        nSounds += 1
        ReDim Preserve Sounds(nSounds)
        ' The sound is loaded from the saved path. Looping is requested in the AddSound call and
        ' set again through LoopSound.
        Sounds(nSounds).ref = SoundMan.AddSound(p.path, False, p.bLoop)
        If p.bLoop Then
            SoundMan.LoopSound(Sounds(nSounds).ref) = True
        End If
        Sounds(nSounds).Pos = p.Pos
       
        Sounds(nSounds).b3D = p.b3D
        Sounds(nSounds).bLoop = p.bLoop
        Sounds(nSounds).Vol = p.Vol
        Sounds(nSounds).Pan = p.Pan
        Sounds(nSounds).Item = p.Item
        Sounds(nSounds).IsExpired = False

        ' Pan and volume reach SoundMan only for non-3D sounds; for 3D sounds they are just stored
        ' in the slot.
        If Not Sounds(nSounds).b3D Then
            SoundMan.SetPan(Sounds(nSounds).ref, Sounds(nSounds).Pan)
            SoundMan.SetVolume(Sounds(nSounds).ref, Sounds(nSounds).Vol)
        End If

        ' Goes through PlaySound, so a sound restored during a global pause is only marked
        ' WasPlaying and starts on Sounds_ResumeAll.
        If p.bPlaying Then
            PlaySound(nSounds)
        End If

    End Sub

    ''' <summary>
    ''' Highest valid index, not a count: -1 when there are no sounds.
    ''' </summary>
    Public ReadOnly Property Sounds_Count() As Integer
        Get
            Return nSounds
        End Get
    End Property

    Public ReadOnly Property Sound_Ref(ByVal index As Integer) As Integer
        Get
            If index < 0 Or index > nSounds Then Throw New IndexOutOfRangeException()
            Return Sounds(index).ref
        End Get
    End Property

    Public Property Sound_Pick(ByVal index As Integer) As Pick_Structure
        Get
            If index < 0 Or index > nSounds Then Throw New IndexOutOfRangeException()
            Return Sounds(index).Item
        End Get
        Set(ByVal value As Pick_Structure)
            If index < 0 Or index > nSounds Then Throw New IndexOutOfRangeException()
            Sounds(index).Item = value
        End Set
    End Property

    Public Sub GetSound(ByVal index As Integer, ByRef Sound As Sound_Structure)
        If index < 0 Or index > nSounds Then Throw New IndexOutOfRangeException()
        Sound = Sounds(index)
    End Sub

    ''' <summary>
    ''' Replaces the whole slot, including IsExpired and WasPlaying, so flags meant to stay must
    ''' come from GetSound first.
    ''' </summary>
    Public Sub SetSound(ByVal index As Integer, ByRef Sound As Sound_Structure)
        If index < 0 Or index > nSounds Then Throw New IndexOutOfRangeException()
        Sounds(index) = Sound
    End Sub

    ''' <summary>
    ''' During a global pause nothing plays; the slot is marked WasPlaying instead, so
    ''' Sounds_ResumeAll starts it.
    ''' </summary>
    Public Sub PlaySound(ByVal index As Integer)
        If index < 0 Or index > nSounds Then Throw New IndexOutOfRangeException()
        If Not SoundsPaused Then
            SoundMan.Play(Sounds(index).ref)
        Else
            Sounds(index).WasPlaying = True
        End If
       
    End Sub

    ''' <summary>
    ''' During a global pause WasPlaying is cleared, so Sounds_ResumeAll will not restart this
    ''' sound; outside a pause the flag is left alone.
    ''' </summary>
    Public Sub PauseSound(ByVal index As Integer)
        If index < 0 Or index > nSounds Then Throw New IndexOutOfRangeException()
        SoundMan.Pause(Sounds(index).ref)
        If SoundsPaused Then
            Sounds(index).WasPlaying = False
        End If
    End Sub

    Public Sub ResetSound(ByVal index As Integer)
        If index < 0 Or index > nSounds Then Throw New IndexOutOfRangeException()
        SoundMan.Restart(Sounds(index).ref)
    End Sub

    Public ReadOnly Property Sounds_IsPaused() As Boolean
        Get
            Return SoundsPaused
        End Get
    End Property

    Public Sub Sounds_PauseAll()
        ' The flag is set before the loop, so later PlaySound calls are deferred. Expired slots
        ' are skipped and keep their old WasPlaying, and with nSounds at -1 the loop runs no
        ' iterations.
        SoundsPaused = True
        Dim i As Integer
        For i = 0 To nSounds
            If Not Sounds(i).IsExpired Then
                If SoundMan.IsPlaying(Sounds(i).ref) Then
                    Sounds(i).WasPlaying = True
                    SoundMan.Pause(Sounds(i).ref)
                Else : Sounds(i).WasPlaying = False
                End If
            End If
        Next i
    End Sub

    Public Sub Sounds_ResumeAll()
        ' WasPlaying stays set after resuming; the next Sounds_PauseAll overwrites it from
        ' SoundMan.IsPlaying.
        SoundsPaused = False
        Dim i As Integer
        For i = 0 To nSounds
            If Not Sounds(i).IsExpired Then
                If Sounds(i).WasPlaying Then SoundMan.Play(Sounds(i).ref)
            End If
        Next i
    End Sub

#End Region

#Region " Timers "

    Private nTimers As Integer = -1


    ''' <summary>
    ''' New timers start disabled and non-looping with a 1.0 interval and zero counters, each with
    ''' its own empty action list.
    ''' </summary>
    Public Sub AddTimer(ByRef Pos As AdvanceMath.Vector2D)
        nTimers += 1
        ReDim Preserve Timers(nTimers)
        Timers(nTimers).Pos = Pos
        Timers(nTimers).bLoop = False
        Timers(nTimers).Enabled = False
        Timers(nTimers).Interval = 1.0F
        Timers(nTimers).CTime = 0
        Timers(nTimers).LoopCount = 0
        Timers(nTimers).LoopAmount = 0
        Timers(nTimers).Actions = New List(Of Action_Structure)
        Timers(nTimers).IsExpired = False
    End Sub

    ''' <summary>
    ''' P.nActions is the highest action index, so actions 0 to nActions are copied: nActions 2
    ''' copies three. CTime and LoopCount are not taken from P and keep the new slot's defaults.
    ''' </summary>
    Private Sub AddReducedTimer(ByRef P As Reduced_Timer)
        nTimers += 1
        ReDim Preserve Timers(nTimers)
        Timers(nTimers).Pos = P.Pos
        Timers(nTimers).bLoop = P.bLoop
        Timers(nTimers).Enabled = P.enabled
        Timers(nTimers).Interval = P.Interval
        Timers(nTimers).LoopAmount = P.LoopAmount
        Timers(nTimers).Actions = New List(Of Action_Structure)
        Dim i As Integer
        For i = 0 To P.nActions
            Timers(nTimers).Actions.Add(P.Actions(i))
        Next i
        Timers(nTimers).IsExpired = False
    End Sub

    ''' <summary>
    ''' Appends a default action of type PlaySound; its other fields stay at their defaults until
    ''' set through Timer_Action.
    ''' </summary>
    Public Sub Timer_AddAction(ByVal index As Integer)
        If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
        Dim Action As New Action_Structure
        Action.ActionType = Action_Enum.PlaySound
        Timers(index).Actions.Add(Action)
    End Sub

    Public Sub Timer_DeleteAction(ByVal iTimer As Integer, ByVal iAction As Integer)
        If iTimer < 0 Or iTimer > nTimers Then Throw New IndexOutOfRangeException()
        If iAction < 0 Or iAction > Timers(iTimer).Actions.Count - 1 Then Throw New IndexOutOfRangeException()
        ' RemoveAt shifts later actions down. Example: deleting 1 from actions 0..3 makes the
        ' former action 2 the new action 1.
        Timers(iTimer).Actions.RemoveAt(iAction)
    End Sub

    Public Property Timer_Interval(ByVal index As Integer) As Single
        Get
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Return Timers(index).Interval
        End Get
        Set(ByVal value As Single)
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Timers(index).Interval = value
        End Set
    End Property

    Public Property Timer_Loop(ByVal index As Integer) As Boolean
        Get
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Return Timers(index).bLoop
        End Get
        Set(ByVal value As Boolean)
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Timers(index).bLoop = value
        End Set
    End Property

    Public Property Timer_LoopAmount(ByVal index As Integer) As Integer
        Get
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Return Timers(index).LoopAmount
        End Get
        Set(ByVal value As Integer)
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Timers(index).LoopAmount = value
        End Set
    End Property

    Public Property Timer_Enabled(ByVal index As Integer) As Boolean
        Get
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Return Timers(index).Enabled
        End Get
        Set(ByVal value As Boolean)
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Timers(index).Enabled = value
        End Set
    End Property

    Public ReadOnly Property Timer_Actions_Count(ByVal index As Integer) As Integer
        Get
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            ' Returns the highest action index (Count - 1), so an empty list gives -1, as the
            ' array counters do.
            Return Timers(index).Actions.Count - 1
        End Get
    End Property

    ''' <summary>
    ''' Only the timer index is checked here. An out-of-range iAction is rejected by the List
    ''' indexer, which throws ArgumentOutOfRangeException instead.
    ''' </summary>
    Public Property Timer_Action(ByVal index As Integer, ByVal iAction As Integer) As Action_Structure
        Get
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Return Timers(index).Actions(iAction)
        End Get
        Set(ByVal value As Action_Structure)
            If index < 0 Or index > nTimers Then Throw New IndexOutOfRangeException()
            Timers(index).Actions(iAction) = value
        End Set
    End Property

#End Region

End Class
