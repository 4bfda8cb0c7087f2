' Replacement for Physics2D.NET's WaveController: only the members this game calls, written from
' the game's callers; the simulation is handed on to Aether.Physics2D. The wave surface has no
' counterpart there, so it is complete here: a 1-D height field of damped springs.
Imports AdvanceMath
Imports AdvanceMath.Geometry2D

Namespace Physics2DDotNet

#Region " WaveController "
    ''' <summary>
    ''' The surface of a water rectangle from Position (top-left) to Position + (Width, Height).
    ''' NodeCount nodes span the width evenly; CurrentWave(i) is node i's offset from Position.Y
    ''' (+ = down). The game drives it: Update every frame, Disturb/DisturbX for splashes.
    ''' </summary>
    ''' <remarks>
    ''' The surface moves in fixed steps of 1/60 s. In each step every node is pulled, with the
    ''' stiffness Frequency, toward its two neighbours and toward its rest level, and its speed is
    ''' then multiplied by DampingCoefficient. The rest level is 0, or, when the generator is on
    ''' (WaveGeneratorMax > WaveGeneratorMin and WaveGeneratorStep > 0), a triangle wave that
    ''' climbs from WaveGeneratorMin to WaveGeneratorMax at WaveGeneratorStep units a second and
    ''' back, one wave every GeneratorWaveNodes nodes, running left to right.
    ''' </remarks>
    Public Class WaveController
        Private Const StepTime As Single = 1.0F / 60.0F
        Private Const MaxStepsPerUpdate As Integer = 10
        Private Const MaxStiffness As Single = 0.75F
        Private Const GeneratorWaveNodes As Integer = 8

        Private m_Wave() As Single      ' offset of each node from Position.Y, + = down
        Private m_Speed() As Single     ' change of each offset per step
        Private m_Time As Double        ' simulated seconds, drives the generator
        Private m_Pending As Single     ' seconds not yet stepped

        Public Sub New()
            Initialize()
        End Sub

#Region " Settings "
        ''' <summary>Top-left corner of the water: the surface at rest and the left edge.</summary>
        Public Property Position() As Vector2D
        Public Property Width() As Single
        ''' <summary>Depth from Position.Y to the bottom.</summary>
        Public Property Height() As Single
        ''' <summary>Number of surface nodes; call Initialize after changing it.</summary>
        Public Property NodeCount() As Integer = 2
        ''' <summary>Spring stiffness per step (0.02 by default); higher = faster waves.</summary>
        Public Property Frequency() As Single = 0.02F
        ''' <summary>Share of each node's speed kept per step (0.95 by default).</summary>
        Public Property DampingCoefficient() As Single = 0.95F
        Public Property WaveGeneratorMin() As Single = -5
        Public Property WaveGeneratorMax() As Single = 5
        ''' <summary>Generator speed in units per second; 0 = generator off.</summary>
        Public Property WaveGeneratorStep() As Single = 5
#End Region

#Region " Nodes "
        ''' <summary>(Re)creates the nodes for NodeCount (at least 2), with a flat surface.</summary>
        Public Sub Initialize()
            If NodeCount < 2 Then NodeCount = 2
            Dim wave(NodeCount - 1) As Single
            Dim speed(NodeCount - 1) As Single
            m_Speed = speed
            m_Wave = wave
            m_Time = 0
            m_Pending = 0
        End Sub

        ''' <summary>Offset of node index from Position.Y (+ = down).</summary>
        Public ReadOnly Property CurrentWave(ByVal index As Integer) As Single
            Get
                Return m_Wave(index)
            End Get
        End Property
        ''' <summary>World X of node index: Position.X for node 0, Position.X + Width for the last.</summary>
        Public ReadOnly Property XPosition(ByVal index As Integer) As Single
            Get
                Return Position.X + index * Width / (m_Wave.Length - 1)
            End Get
        End Property

        ''' <summary>Moves node index by amount (+ = down).</summary>
        Public Sub Disturb(ByVal index As Integer, ByVal amount As Single)
            m_Wave(index) += amount
        End Sub
        ''' <summary>Moves the node nearest to the world X by amount (+ = down).</summary>
        Public Sub DisturbX(ByVal x As Single, ByVal amount As Single)
            Disturb(NearestNode(x), amount)
        End Sub
        Private Function NearestNode(ByVal x As Single) As Integer
            Dim last As Integer = m_Wave.Length - 1
            If Width <= 0 Then Return 0
            Dim index As Integer = CInt(Math.Round((x - Position.X) * last / Width))
            Return Math.Max(0, Math.Min(last, index))
        End Function
#End Region

#Region " Update "
        ''' <summary>Advances the surface by dt seconds (at most 10 steps of 1/60 s per call).</summary>
        Public Sub Update(ByVal dt As Single)
            If Not (dt > 0) Then Return
            m_Pending += dt
            Dim steps As Integer = CInt(Math.Floor(m_Pending / StepTime))
            If steps > MaxStepsPerUpdate Then
                steps = MaxStepsPerUpdate
                m_Pending = 0
            Else
                m_Pending -= steps * StepTime
            End If
            For i As Integer = 1 To steps
                StepOnce()
            Next
        End Sub

        Private Sub StepOnce()
            Dim wave() As Single = m_Wave
            Dim speed() As Single = m_Speed
            Dim last As Integer = wave.Length - 1
            Dim k As Single = Math.Max(0, Math.Min(Frequency, MaxStiffness))
            m_Time += StepTime
            For i As Integer = 0 To last
                Dim h As Single = wave(i)
                Dim left As Single = If(i > 0, wave(i - 1), h)
                Dim right As Single = If(i < last, wave(i + 1), h)
                Dim pull As Single = (left - h) + (right - h) + (RestLevel(i) - h)
                speed(i) = (speed(i) + k * pull) * DampingCoefficient
            Next
            For i As Integer = 0 To last
                wave(i) += speed(i)
            Next
        End Sub

        ''' <summary>The generator's rest level for node index at the current time (0 when off).</summary>
        Private Function RestLevel(ByVal index As Integer) As Single
            Dim range As Single = WaveGeneratorMax - WaveGeneratorMin
            If range <= 0 OrElse WaveGeneratorStep <= 0 Then Return 0
            Dim period As Double = 2 * range / WaveGeneratorStep
            Dim phase As Double = (m_Time - index * period / GeneratorWaveNodes) Mod period
            If phase < 0 Then phase += period
            If phase < period * 0.5 Then
                Return CSng(WaveGeneratorMin + WaveGeneratorStep * phase)
            Else
                Return CSng(WaveGeneratorMax - WaveGeneratorStep * (phase - period * 0.5))
            End If
        End Function
#End Region

#Region " Tests "
        ''' <summary>True for a world point inside the water: within the width, below the surface, above the bottom.</summary>
        Public Function Contains(ByVal point As Vector2D) As Boolean
            If point.X < Position.X OrElse point.X > Position.X + Width Then Return False
            If point.Y > Position.Y + Height Then Return False
            Return point.Y >= SurfaceAt(point.X)
        End Function

        ''' <summary>True when a world box overlaps the water, counting the highest wave crest.</summary>
        Public Function Intersect(ByVal rectangle As BoundingRectangle) As Boolean
            Dim top As Single = 0
            For Each h As Single In m_Wave
                If h < top Then top = h
            Next
            Return rectangle.Max.X >= Position.X AndAlso rectangle.Min.X <= Position.X + Width AndAlso _
                   rectangle.Max.Y >= Position.Y + top AndAlso rectangle.Min.Y <= Position.Y + Height
        End Function

        ''' <summary>World Y of the surface at world X, between the two nearest nodes.</summary>
        Friend Function SurfaceAt(ByVal x As Single) As Single
            Dim wave() As Single = m_Wave
            Dim last As Integer = wave.Length - 1
            If Width <= 0 Then Return Position.Y + wave(0)
            Dim u As Single = Math.Max(0, Math.Min(last, (x - Position.X) * last / Width))
            Dim i As Integer = Math.Min(CInt(Math.Floor(u)), last - 1)
            Dim t As Single = u - i
            Return Position.Y + wave(i) + (wave(i + 1) - wave(i)) * t
        End Function
#End Region
    End Class
#End Region

End Namespace
