' Replacement for Physics2D.NET's engine and timer: only the members this game calls, written
' from the game's callers; the simulation is handed on to Aether.Physics2D. The engine keeps the
' bodies, joints and logics, takes additions from any thread through queues, and handles
' lifespans; the timer calls the game's step on its own thread.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.Threading
Imports Physics2DDotNet.Joints
Imports Physics2DDotNet.PhysicsLogics

Namespace Physics2DDotNet

#Region " PhysicsEngine "
    ''' <summary>
    ''' Holds the bodies, joints and logics and steps them. AddBody/AddJoint/AddLogic may be called
    ''' from any thread at any time: they are queued and merged at the start of the next Update.
    ''' </summary>
    Partial Public Class PhysicsEngine
        Private ReadOnly m_Bodies As New List(Of Body)
        Private ReadOnly m_Joints As New List(Of Joint)
        Private ReadOnly m_Logics As New List(Of PhysicsLogic)
        Private ReadOnly m_BodiesView As New ReadOnlyCollection(Of Body)(m_Bodies)

        Private ReadOnly m_PendingBodies As New List(Of Body)
        Private ReadOnly m_PendingJoints As New List(Of Joint)
        Private ReadOnly m_PendingLogics As New List(Of PhysicsLogic)
        Private ReadOnly m_PendingLock As New Object
        ''' <summary>Held for a whole Update or Clear, so the two never overlap.</summary>
        Private ReadOnly m_UpdateLock As New Object

        ''' <summary>The broad phase settings (kept; the simulation chooses its own broad phase).</summary>
        Public Property BroadPhase() As Detectors.SelectiveSweepDetector = New Detectors.SelectiveSweepDetector
        ''' <summary>The solver settings.</summary>
        Public Property Solver() As Solvers.SequentialImpulsesSolver = New Solvers.SequentialImpulsesSolver

        ''' <summary>The bodies in the engine (not those still queued).</summary>
        Public ReadOnly Property Bodies() As ReadOnlyCollection(Of Body)
            Get
                Return m_BodiesView
            End Get
        End Property

#Region " Add, Clear "
        Public Sub AddBody(ByVal body As Body)
            SyncLock m_PendingLock
                m_PendingBodies.Add(body)
            End SyncLock
        End Sub
        Public Sub AddJoint(ByVal joint As Joint)
            SyncLock m_PendingLock
                m_PendingJoints.Add(joint)
            End SyncLock
        End Sub
        Public Sub AddLogic(ByVal logic As PhysicsLogic)
            SyncLock m_PendingLock
                m_PendingLogics.Add(logic)
            End SyncLock
        End Sub

        ''' <summary>Removes every body, joint and logic, queued ones included.</summary>
        Public Sub Clear()
            SyncLock m_UpdateLock
                SyncLock m_PendingLock
                    m_PendingBodies.Clear()
                    m_PendingJoints.Clear()
                    m_PendingLogics.Clear()
                End SyncLock
                m_Bodies.Clear()
                m_Joints.Clear()
                m_Logics.Clear()
                ResetWorld()
            End SyncLock
        End Sub
#End Region

#Region " Update "
        ''' <summary>One step of dt seconds; trueDt is the real time since the previous step.</summary>
        Public Sub Update(ByVal dt As Single, ByVal trueDt As Single)
            SyncLock m_UpdateLock
                MergePending()
                RemoveExpired()
                AgeLifespans(dt)
                StepSimulation(dt)
            End SyncLock
        End Sub

        ''' <summary>Moves queued items in; an item already present is not added twice.</summary>
        Private Sub MergePending()
            SyncLock m_PendingLock
                For Each b As Body In m_PendingBodies
                    If Not m_Bodies.Contains(b) Then m_Bodies.Add(b)
                Next
                For Each j As Joint In m_PendingJoints
                    If Not m_Joints.Contains(j) Then m_Joints.Add(j)
                Next
                For Each l As PhysicsLogic In m_PendingLogics
                    If Not m_Logics.Contains(l) Then m_Logics.Add(l)
                Next
                m_PendingBodies.Clear()
                m_PendingJoints.Clear()
                m_PendingLogics.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Drops expired bodies, then expires and drops the joints and ray logics of any expired
        ''' body, then drops the other expired joints and logics.
        ''' </summary>
        Private Sub RemoveExpired()
            For Each b As Body In m_Bodies
                If b.Lifetime.IsExpired Then RemoveSim(b)
            Next
            m_Bodies.RemoveAll(Function(b) b.Lifetime.IsExpired)
            For Each j As Joint In m_Joints
                For Each b As Body In j.Bodies
                    If b IsNot Nothing AndAlso b.Lifetime.IsExpired Then j.Lifetime.IsExpired = True
                Next
                If j.Lifetime.IsExpired Then RemoveSim(j)
            Next
            m_Joints.RemoveAll(Function(j) j.Lifetime.IsExpired)
            For Each l As PhysicsLogic In m_Logics
                Dim ray As RaySegmentsCollisionLogic = TryCast(l, RaySegmentsCollisionLogic)
                If ray IsNot Nothing AndAlso ray.RayBody.Lifetime.IsExpired Then l.Lifetime.IsExpired = True
            Next
            m_Logics.RemoveAll(Function(l) l.Lifetime.IsExpired)
        End Sub

        Private Sub AgeLifespans(ByVal dt As Single)
            For Each b As Body In m_Bodies
                b.Lifetime.Update(dt)
            Next
            For Each j As Joint In m_Joints
                j.Lifetime.Update(dt)
            Next
            For Each l As PhysicsLogic In m_Logics
                l.Lifetime.Update(dt)
            Next
        End Sub
#End Region
    End Class
#End Region

#Region " PhysicsTimer "
    ''' <summary>The step called by PhysicsTimer: dt = the timer's interval, trueDt = real seconds since the last call.</summary>
    Public Delegate Sub PhysicsCallback(ByVal dt As Single, ByVal trueDt As Single)

    ''' <summary>
    ''' Calls a step about every interval seconds on its own background thread while IsRunning.
    ''' Starts stopped. Setting IsRunning to False returns only after a step in flight has ended.
    ''' </summary>
    Public Class PhysicsTimer
        Implements IDisposable
        Private ReadOnly m_Callback As PhysicsCallback
        Private ReadOnly m_Interval As Single
        Private m_Thread As Thread
        Private m_IsRunning As Boolean
        Private m_Disposed As Boolean
        ''' <summary>Guards the flags; the thread waits on it while stopped.</summary>
        Private ReadOnly m_Lock As New Object
        ''' <summary>Held while the callback runs.</summary>
        Private ReadOnly m_StepLock As New Object

        ''' <param name="interval">Target seconds between steps, also passed as dt.</param>
        Public Sub New(ByVal callback As PhysicsCallback, ByVal interval As Single)
            m_Callback = callback
            m_Interval = interval
        End Sub

        Public Property IsRunning() As Boolean
            Get
                Return m_IsRunning
            End Get
            Set(ByVal value As Boolean)
                SyncLock m_Lock
                    If m_Disposed Then
                        If value Then Throw New ObjectDisposedException("PhysicsTimer")
                        Return
                    End If
                    m_IsRunning = value
                    If value AndAlso m_Thread Is Nothing Then
                        m_Thread = New Thread(AddressOf Run)
                        m_Thread.IsBackground = True
                        m_Thread.Name = "PhysicsTimer"
                        m_Thread.Start()
                    End If
                    Monitor.PulseAll(m_Lock)
                End SyncLock
                ' Wait for a step in flight (re-entrant when called from the step itself).
                If Not value Then
                    SyncLock m_StepLock
                    End SyncLock
                End If
            End Set
        End Property

        ''' <summary>Stops the timer and ends its thread.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim t As Thread
            SyncLock m_Lock
                If m_Disposed Then Return
                m_Disposed = True
                m_IsRunning = False
                t = m_Thread
                Monitor.PulseAll(m_Lock)
            End SyncLock
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(1000)
            GC.SuppressFinalize(Me)
        End Sub

        Private Sub Run()
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim lastCall As Double = 0
            Dim nextCall As Double = 0
            Do
                SyncLock m_Lock
                    If Not m_IsRunning AndAlso Not m_Disposed Then
                        While Not m_IsRunning AndAlso Not m_Disposed
                            Monitor.Wait(m_Lock)
                        End While
                        ' Time spent stopped does not count.
                        lastCall = clock.Elapsed.TotalSeconds
                        nextCall = lastCall + m_Interval
                    End If
                    If m_Disposed Then Exit Do
                End SyncLock

                Dim now As Double = clock.Elapsed.TotalSeconds
                If now < nextCall Then
                    Thread.Sleep(Math.Max(1, CInt(Math.Floor((nextCall - now) * 1000))))
                    Continue Do
                End If
                SyncLock m_StepLock
                    If m_IsRunning Then m_Callback(m_Interval, CSng(now - lastCall))
                End SyncLock
                lastCall = now
                ' Keep the cadence, but do not try to catch up after a long stall.
                nextCall += m_Interval
                If now - nextCall > 10 * m_Interval Then nextCall = now + m_Interval
            Loop
        End Sub
    End Class
#End Region

End Namespace

Namespace Physics2DDotNet.Detectors
    ''' <summary>Broad-phase setting holder (the simulation uses its own broad phase).</summary>
    Public Class SelectiveSweepDetector
    End Class
End Namespace

Namespace Physics2DDotNet.Solvers
    ''' <summary>Solver settings.</summary>
    Public Class SequentialImpulsesSolver
        ''' <summary>Velocity iterations per step.</summary>
        Public Property Iterations() As Integer = 12
        Public Property SplitImpulse() As Boolean
        Public Property BiasFactor() As Single = 0.2F
        Public Property AllowedPenetration() As Single = 0.1F
    End Class
End Namespace
