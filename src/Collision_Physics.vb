' Holds game-wide lookup tables and helpers: collision-group rules, physics values for each
' material, a Win32 message-peek declaration, and a short-lived particle effect system.
' GetIgnorer, GetCoefficients, GetDensity and Dangerous are shared functions that keep no state
' and map an enum value to a new object or a number on each call. ParticleGraphicsEffects owns a
' list of particle structures. AddGraphic appends copies, Update advances and culls them, and
' Render draws what remains through the drawing helper and camera given to the constructor.
' Calling Update before Render each frame means expired particles are gone before drawing.
Imports System.Runtime.InteropServices
Imports System.Math
Imports AdvanceMath
Imports Physics2DDotNet
Imports Physics2DDotNet.AABBs
Imports Physics2DDotNet.Shapes
Imports Physics2DDotNet.Events
Imports Physics2DDotNet.Ignorers

Public Class CollisionInfo

    ''' <summary>
    ''' Members are added straight into the ignorer's group lists as numbers, so changing a value
    ''' changes which bodies match each other.
    ''' </summary>
    Public Enum CollisionGroup_Enum As Integer
        Player2 = -1
        Player1 = 0
        FixedStruc = 1
        PhysicsObject = 2
        Rope = 3
        GhostRope = 4
        IgnoresPlayer = 5
        Ghost = 6

    End Enum

    ''' <summary>
    ''' Builds a new ignorer on each call. Groups gets the one group the body belongs to, and
    ''' IgnoredGroups gets the groups it should pass through. A value outside the enum matches no
    ''' branch and yields an ignorer with both lists empty.
    ''' </summary>
    Public Shared Function GetIgnorer(ByVal grp As CollisionGroup_Enum) As AdvGroupIgnorer

        Dim G As New AdvGroupIgnorer

        If grp = CollisionGroup_Enum.Player1 Then
            G.Groups.Add(CollisionGroup_Enum.Player1)
            ' A player's own group is in its ignored list, so bodies sharing one player's group do
            ' not collide with each other; Rope does the same with Rope.
            G.IgnoredGroups.Add(CollisionGroup_Enum.Player1)
            G.IgnoredGroups.Add(CollisionGroup_Enum.GhostRope)
            Return G

        ElseIf grp = CollisionGroup_Enum.Player2 Then
            G.Groups.Add(CollisionGroup_Enum.Player2)
            G.IgnoredGroups.Add(CollisionGroup_Enum.Player2)
            G.IgnoredGroups.Add(CollisionGroup_Enum.GhostRope)
            Return G

        ElseIf grp = CollisionGroup_Enum.FixedStruc Then
            G.Groups.Add(CollisionGroup_Enum.FixedStruc)
            ' FixedStruc puts nothing in its own ignored list.
            Return G

        ElseIf grp = CollisionGroup_Enum.PhysicsObject Then
            G.Groups.Add(CollisionGroup_Enum.PhysicsObject)
            G.IgnoredGroups.Add(CollisionGroup_Enum.GhostRope)
        ElseIf grp = CollisionGroup_Enum.Rope Then
            G.Groups.Add(CollisionGroup_Enum.Rope)
            G.IgnoredGroups.Add(CollisionGroup_Enum.Rope)
            G.IgnoredGroups.Add(CollisionGroup_Enum.GhostRope)
        ElseIf grp = CollisionGroup_Enum.GhostRope Then
            G.Groups.Add(CollisionGroup_Enum.GhostRope)
            G.IgnoredGroups.Add(CollisionGroup_Enum.Player1)
            G.IgnoredGroups.Add(CollisionGroup_Enum.PhysicsObject)
            G.IgnoredGroups.Add(CollisionGroup_Enum.Rope)
            G.IgnoredGroups.Add(CollisionGroup_Enum.GhostRope)
        ElseIf grp = CollisionGroup_Enum.IgnoresPlayer Then
            G.Groups.Add(CollisionGroup_Enum.IgnoresPlayer)
            ' IgnoresPlayer skips both players but still meets fixed structures, objects and
            ' ropes.
            G.IgnoredGroups.Add(CollisionGroup_Enum.Player1)
            G.IgnoredGroups.Add(CollisionGroup_Enum.Player2)
        ElseIf grp = CollisionGroup_Enum.Ghost Then
            ' Ghost lists every other group except IgnoresPlayer, and it does not list itself.
            G.Groups.Add(CollisionGroup_Enum.Ghost)
            G.IgnoredGroups.Add(CollisionGroup_Enum.Player2)
            G.IgnoredGroups.Add(CollisionGroup_Enum.Player1)
            G.IgnoredGroups.Add(CollisionGroup_Enum.FixedStruc)
            G.IgnoredGroups.Add(CollisionGroup_Enum.PhysicsObject)
            G.IgnoredGroups.Add(CollisionGroup_Enum.Rope)
            G.IgnoredGroups.Add(CollisionGroup_Enum.GhostRope)

        End If

        ' The PhysicsObject, Rope, GhostRope, IgnoresPlayer and Ghost branches do not return
        ' inside their branch and reach this shared return with the same result.
        Return G

    End Function

End Class

Public Class Material

    Public Enum enumMaterial As Integer
        Wood = 0
        Metal = 1
        Glass = 2
        Ice = 3
        Rubber = 4
        SuperStick = 5
        Cardboard = 6
        Sponge = 7
        Polystyrene = 8
        NoBounce = 9
        Death = 10
    End Enum

    Public Shared Function GetCoefficients(ByVal mat As enumMaterial) As Coefficients
        ' The first argument is restitution, the bounce kept after an impact: Rubber at 0.82
        ' rebounds most and NoBounce at 0 not at all. Ice's zeros in the other two places give it
        ' no grip, while SuperStick's 10 makes it cling.
        Select Case mat
            Case enumMaterial.Glass
                Return New Coefficients(0.4, 0.45, 0.2) 'beware!!! restitution cant cope with values higher than 1!!!!
            Case enumMaterial.Ice
                Return New Coefficients(0.5, 0, 0)
            Case enumMaterial.Rubber
                Return New Coefficients(0.82, 0.8, 0.7)
            Case enumMaterial.Metal
                Return New Coefficients(0.5, 0.4, 0.4)
            Case enumMaterial.Wood
                Return New Coefficients(0.6, 0.4, 0.4)
            Case enumMaterial.Polystyrene
                Return New Coefficients(0.6, 0.4, 0.4)
            Case enumMaterial.Cardboard
                Return New Coefficients(0.25, 0.4, 0.4)
            Case enumMaterial.Sponge
                Return New Coefficients(0.12, 0.6, 0.4)
            Case enumMaterial.NoBounce
                Return New Coefficients(0, 0.4, 0.4)
            Case enumMaterial.SuperStick
                Return New Coefficients(0.5, 10, 10)
            ' Death has no values of its own here and falls through to the default below, unlike
            ' in GetDensity.
            Case enumMaterial.Death

        End Select

        Return New Coefficients(0.5, 0.4, 0.4)
    End Function

    Public Shared Function GetDensity(ByVal mat As enumMaterial) As Single

        ' Every enum member has an entry, so the 0.02 at the end is reached only for a number cast
        ' from outside the enum. Metal at 0.04 is four times Polystyrene's 0.01.
        Select Case mat
            Case enumMaterial.Glass
                Return 0.023
            Case enumMaterial.Ice
                Return 0.02
            Case enumMaterial.Rubber
                Return 0.015
            Case enumMaterial.Metal
                Return 0.04
            Case enumMaterial.Wood
                Return 0.014
            Case enumMaterial.Polystyrene
                Return 0.01
            Case enumMaterial.Cardboard
                Return 0.01
            Case enumMaterial.Sponge
                Return 0.008
            Case enumMaterial.NoBounce
                Return 0.023
            Case enumMaterial.SuperStick
                Return 0.023
            Case enumMaterial.Death
                Return 0.023

        End Select

        Return 0.02

    End Function

    Public Shared Function Dangerous(ByVal mat As enumMaterial) As Boolean
        ' Only Death counts as dangerous; every other member returns False.
        If mat = enumMaterial.Death Then Return True
        Return False
    End Function

End Class

Public Class NativeMethods

    ''' <summary>
    ''' Sequential layout keeps the fields in declared order, so the structure matches the native
    ''' message record that PeekMessage fills.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure Message
        Public hWnd As IntPtr
        Public msg As WindowMessage
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As UInteger
        Public p As System.Drawing.Point
    End Structure

    ''' <summary>
    ''' Binds the ANSI entry point by its exact name. The result is True when a message was waiting,
    ''' and wRemoveMsg decides whether that message is taken off the queue.
    ''' </summary>
    <DllImport("user32", EntryPoint:="PeekMessageA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function PeekMessage(ByRef lpMsg As Message, ByVal hwnd As Integer, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer, ByVal wRemoveMsg As Integer) As Boolean
    End Function

    Public Enum WindowMessage As UInteger
        Destroy = &H2
        Close = &H10
        Quit = &H12
        Paint = &HF
        SetCursor = &H20
        ActivateApplication = &H1C
        EnterMenuLoop = &H211
        ExitMenuLoop = &H212
        NonClientHitTest = &H84
        PowerBroadcast = &H218
        SystemCommand = &H112
        GetMinMax = &H24
        KeyDown = &H100
        KeyUp = &H101
        Character = &H102
        SystemKeyDown = &H104
        SystemKeyUp = &H105
        SystemCharacter = &H106
        MouseMove = &H200
        LeftButtonDown = &H201
        LeftButtonUp = &H202
        LeftButtonDoubleClick = &H203
        RightButtonDown = &H204
        RightButtonUp = &H205
        RightButtonDoubleClick = &H206
        MiddleButtonDown = &H207
        MiddleButtonUp = &H208
        MiddleButtonDoubleClick = &H209
        MouseWheel = &H20A
        XButtonDown = &H20B
        XButtonUp = &H20C
        XButtonDoubleClick = &H20D
        ''' <summary>
        ''' MouseFirst and MouseLast reuse the values of LeftButtonDown and XButtonDoubleClick,
        ''' giving a range for PeekMessage's filter arguments.
        ''' </summary>
        MouseFirst = &H201
        MouseLast = &H20D
        EnterSizeMove = &H231
        ExitSizeMove = &H232
        Size = &H5
    End Enum

End Class

Public Class ParticleGraphicsEffects

    ''' <summary>
    ''' Each particle is a value type, so code that reads one from the list gets a copy and must
    ''' store it back to keep any change.
    ''' </summary>
    Public Structure Particle_Graphics_Structure

        Public Pos As Vector2D
        Public Angle As Single
        Public Width, Height As Single

        ''' <summary>
        ''' Velocity is applied per second. V2 is a per-frame offset, built up from VWave, that
        ''' makes the particle sway to and fro.
        ''' </summary>
        Public Velocity As ALVector2D
        Public V2 As ALVector2D
        Public VWave As ALVector2D
        Public Force As ALVector2D
        'Waving using velocity & velocity2
        Public WaveCounter, WaveScale, WaveSpeed As Single
        Public WaveDirection As Integer
        'frames
        Public nFrames As Integer
        Public Frames() As Integer
        Public Speed As Single
        Public CurrentFrame As Integer
        'timer
        Public Lifetime As Single
        Public Timer As Single
        'flag
        Public Visible As Boolean

        'scale & Fade
        Public Scaling As Single
        Public Scale1, Scale2 As Single

        Public Level As Single

        Public Fade As Single
        Public Fade1, Fade2 As Single

    End Structure

    Private TMan As TextureManager
    Private Grafix As DX_Grafix
    Private Camera As Camera

    Private GraphicsList As List(Of Particle_Graphics_Structure)

    Public Sub New(ByRef Graf As DX_Grafix, ByRef Texman As TextureManager, ByRef cam As Camera)
        Grafix = Graf
        TMan = Texman
        Camera = cam
        GraphicsList = New List(Of Particle_Graphics_Structure)
    End Sub

    ''' <summary>
    ''' Because Graphic is passed ByRef, resetting V2 and WaveCounter also changes the caller's
    ''' variable; the list then keeps its own copy.
    ''' </summary>
    Public Sub AddGraphic(ByRef Graphic As Particle_Graphics_Structure)
        Graphic.V2 = ALVector2D.Zero
        ' Starting the counter at 0.5 makes the first swing half as long as later ones. With a
        ' steady dt, V2 rises to a peak a and then swings between -a and +a, staying centred on
        ' zero.
        Graphic.WaveCounter = 0.5
        GraphicsList.Add(Graphic)
    End Sub

    Public Sub Update(ByVal dt As Single)

        ' Expired particles are removed before hi is taken, so the loop covers only live ones. A
        ' particle whose Timer passes Lifetime during this step is still drawn once more and is
        ' dropped on the next call.
        GraphicsList.RemoveAll(AddressOf IsGraphicExpired)
        Dim hi = GraphicsList.Count - 1

        Dim Part As Particle_Graphics_Structure
        Dim c1, c2, dScale As Single

        For k As Integer = 0 To hi

            Part = GraphicsList(k)
            Part.Timer += dt
            ' dScale runs from 0 at birth to 1 at Lifetime. Example: Scale1 1, Scale2 0.5,
            ' Lifetime 2 and Timer 1 give dScale 0.5 and Scaling 1 - 0.5 * 0.5 = 0.75.
            dScale = Part.Timer / Part.Lifetime

            'scale and fade
            c1 = Part.Scale1
            c2 = Part.Scale2
            Part.Scaling = c1 - (dScale * (c1 - c2))

            c1 = Part.Fade1
            c2 = Part.Fade2
            Part.Fade = c1 - (dScale * (c1 - c2))

            ' Direction 0 adds VWave into V2, and any other value subtracts it. Each phase ends
            ' when WaveCounter passes 1, so WaveScale 2 gives a full phase of 0.5 seconds.
            If Part.WaveDirection = 0 Then
                Part.WaveCounter += dt * Part.WaveScale
                Part.V2.Linear += Part.VWave.Linear * dt * Part.WaveSpeed
                If Part.WaveCounter > 1 Then
                    Part.WaveDirection = 1
                    Part.WaveCounter = 0
                End If
            Else
                Part.WaveCounter += dt * Part.WaveScale
                Part.V2.Linear -= Part.VWave.Linear * dt * Part.WaveSpeed
                If Part.WaveCounter > 1 Then
                    Part.WaveDirection = 0
                    Part.WaveCounter = 0
                End If
            End If

            ' Force and Velocity are scaled by dt here, but V2 is added as it stands because it
            ' already holds dt-scaled amounts.
            Part.Pos += Part.Force.Linear * dt
            Part.Pos += Part.Velocity.Linear * dt
            Part.Pos += Part.V2.Linear

            'rotate
            Part.Angle += Part.Velocity.Angular * dt
            Part.Angle = NormaliseAngleDegrees(Part.Angle)

            ' Without this write-back, every change made to the copy in Part would be lost.
            GraphicsList(k) = Part

        Next

    End Sub

    Private Shared Function IsGraphicExpired(ByVal obj As ParticleGraphicsEffects.Particle_Graphics_Structure) As Boolean
        ' The test is strictly greater, so a particle whose Timer equals Lifetime is kept for one
        ' more update.
        If obj.Timer > obj.Lifetime Then Return True
        Return False
    End Function

    Public Sub Render()

        For Each Part In GraphicsList

            With Part

                ' Only Frames(0) is drawn, so Frames must hold at least one entry. Fade from 1 to
                ' 0 maps to alpha 255 to 0; for example, Fade 0.5 gives 127.5.
                Grafix.DrawTexturedBoxScaleFade(Camera.TranslateScaleVectorScreen(.Pos, .Level), .Angle, _
                                                .Width, .Height, .Frames(0), .Scaling, 255 * .Fade)

            End With
        Next

    End Sub

End Class
