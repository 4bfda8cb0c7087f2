' Stand-in for Managed DirectX 1.1, namespace Microsoft.DirectX.DirectInput.
' It reports the real keyboard and mouse of the Windows Forms control given to
' SetCooperativeLevel (the game's form), in DirectInput's immediate mode:
' * Keyboard: held keys from the form's KeyDown/KeyUp. A key pressed and released between two
'   reads still shows as down once. Only the Key values the game tests are defined.
' * Mouse: X/Y are the pointer's motion since the previous read, summed from the form's MouseMove
'   events (never by asking the X server during a frame, which would take the window's pending
'   events off the connection the frame loop watches; see stubs/user32). After reporting motion
'   in full screen, the first move onto the screen centre is the game's own re-centring of the
'   pointer (GameEngine.CheckForInput) and is not motion. Z is the wheel. Buttons come from
'   MouseDown/MouseUp (index 0 = left), latched like keys.
' Held keys and buttons are cleared when the form loses focus. No buffered data, joysticks or
' exclusive mode.
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.Microsoft.DirectX.DirectInput

#Region "Enums, GUIDs, exceptions"
    <Flags()> Public Enum CooperativeLevelFlags
        NonExclusive = 2
        Background = 8
    End Enum

    Public Enum DeviceDataFormat
        Keyboard = 0
        Mouse = 1
    End Enum

    ''' <summary>
    ''' Keyboard scan codes of the keys the game reads.
    ''' </summary>
    Public Enum Key
        Escape = 1
        W = 17
        R = 19
        U = 22
        P = 25
        BackSpace = 14
        A = 30
        S = 31
        D = 32
        H = 35
        J = 36
        K = 37
        UpArrow = 200
        LeftArrow = 203
        RightArrow = 205
        DownArrow = 208
    End Enum

    Public NotInheritable Class SystemGuid
        Public Shared ReadOnly Keyboard As New Guid("6F1D2B61-D5A0-11CF-BFC7-444553540000")
        Public Shared ReadOnly Mouse As New Guid("6F1D2B60-D5A0-11CF-BFC7-444553540000")

        Private Sub New()
        End Sub
    End Class

    Public Class InputException
        Inherits DirectXException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class NotAcquiredException
        Inherits InputException

        Public Sub New()
            MyBase.New("The device is not acquired.")
        End Sub
    End Class
#End Region

#Region "States"
    ''' <summary>
    ''' A snapshot of the keyboard; the default property tells whether a key is down.
    ''' </summary>
    Public Class KeyboardState
        Private ReadOnly _down As Boolean()

        Friend Sub New(ByVal down As Boolean())
            _down = down
        End Sub

        Default Public ReadOnly Property Item(ByVal key As Key) As Boolean
            Get
                Dim i As Integer = CInt(key)
                Return i >= 0 AndAlso i < _down.Length AndAlso _down(i)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A snapshot of the mouse: X/Y/Z motion since the previous read and the button bytes.
    ''' </summary>
    Public Structure MouseState
        Private _x, _y, _z As Integer
        Private _buttons As Byte()

        Friend Sub New(ByVal x As Integer, ByVal y As Integer, ByVal z As Integer, ByVal buttons As Byte())
            _x = x
            _y = y
            _z = z
            _buttons = buttons
        End Sub

        Public ReadOnly Property X As Integer
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Integer
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Integer
            Get
                Return _z
            End Get
        End Property

        ''' <summary>
        ''' Eight bytes, &amp;H80 for a button that is down (0 = left, 1 = right, 2 = middle).
        ''' </summary>
        Public Function GetMouseButtons() As Byte()
            If _buttons Is Nothing Then Return New Byte(7) {}
            Return CType(_buttons.Clone(), Byte())
        End Function
    End Structure
#End Region

    ''' <summary>
    ''' A keyboard or mouse fed by the events of the form passed to SetCooperativeLevel.
    ''' </summary>
    Public Class Device
        Private ReadOnly _isKeyboard As Boolean
        Private ReadOnly _sync As New Object()
        Private _parent As Control
        Private _acquired As Boolean

        ' Keyboard: held keys and keys pressed since the last read, indexed by Key.
        Private ReadOnly _keyHeld(255) As Boolean
        Private ReadOnly _keyPressed(255) As Boolean

        ' Mouse: position of the last MouseMove (screen coordinates), motion since the last read,
        ' whether the game's re-centring is still to come, wheel, buttons.
        Private _lastPos As Nullable(Of Point)
        Private _dx, _dy As Integer
        Private _expectCentre As Boolean
        Private _wheel As Integer
        Private ReadOnly _buttonHeld(7) As Boolean
        Private ReadOnly _buttonPressed(7) As Boolean

        Public Sub New(ByVal deviceGuid As Guid)
            If deviceGuid = SystemGuid.Keyboard Then
                _isKeyboard = True
            ElseIf deviceGuid <> SystemGuid.Mouse Then
                Throw New InputException("Only the system keyboard and mouse are available.")
            End If
        End Sub

        Public Shared Operator =(ByVal left As Device, ByVal right As Device) As Boolean
            Return ReferenceEquals(left, right)
        End Operator

        Public Shared Operator <>(ByVal left As Device, ByVal right As Device) As Boolean
            Return Not ReferenceEquals(left, right)
        End Operator

        ''' <summary>
        ''' Hooks the input events of parent (the game form).
        ''' </summary>
        Public Sub SetCooperativeLevel(ByVal parent As Control, ByVal flags As CooperativeLevelFlags)
            If parent Is Nothing Then Throw New InputException("SetCooperativeLevel needs a control.")
            If _parent IsNot Nothing Then Return
            _parent = parent
            If _isKeyboard Then
                AddHandler parent.PreviewKeyDown, AddressOf OnPreviewKeyDown
                AddHandler parent.KeyDown, AddressOf OnKeyDown
                AddHandler parent.KeyUp, AddressOf OnKeyUp
            Else
                AddHandler parent.MouseMove, AddressOf OnMouseMove
                AddHandler parent.MouseDown, AddressOf OnMouseDown
                AddHandler parent.MouseUp, AddressOf OnMouseUp
                AddHandler parent.MouseWheel, AddressOf OnMouseWheel
            End If
            AddHandler parent.LostFocus, AddressOf OnFocusLost
            Dim form As Form = TryCast(parent, Form)
            If form IsNot Nothing Then AddHandler form.Deactivate, AddressOf OnFocusLost
        End Sub

        Public Sub SetDataFormat(ByVal df As DeviceDataFormat)
        End Sub

        Public Sub Acquire()
            SyncLock _sync
                _acquired = True
            End SyncLock
        End Sub

        Public Sub Unacquire()
            SyncLock _sync
                _acquired = False
                ClearHeld()
            End SyncLock
        End Sub

        ''' <summary>Holds no native device, so there is nothing to release.</summary>
        Public Sub Dispose()
        End Sub

        ''' <summary>
        ''' Throws NotAcquiredException when the device is not acquired; otherwise does nothing
        ''' (the state is read by GetCurrentKeyboardState and CurrentMouseState).
        ''' </summary>
        Public Sub Poll()
            If Not _acquired Then Throw New NotAcquiredException()
        End Sub

        ''' <summary>
        ''' Keys down now or pressed since the previous read.
        ''' </summary>
        Public Function GetCurrentKeyboardState() As KeyboardState
            SyncLock _sync
                If Not _acquired Then Throw New NotAcquiredException()
                Dim down(255) As Boolean
                For i As Integer = 0 To 255
                    down(i) = _keyHeld(i) OrElse _keyPressed(i)
                    _keyPressed(i) = False
                Next
                Return New KeyboardState(down)
            End SyncLock
        End Function

        ''' <summary>
        ''' Motion since the previous read (see the file header).
        ''' </summary>
        Public ReadOnly Property CurrentMouseState As MouseState
            Get
                SyncLock _sync
                    If Not _acquired Then Throw New NotAcquiredException()
                    Dim dx As Integer = _dx, dy As Integer = _dy
                    _dx = 0 : _dy = 0
                    If (dx <> 0 OrElse dy <> 0) AndAlso Direct3D.Device.FullScreenCentre.HasValue Then _expectCentre = True
                    Dim buttons(7) As Byte
                    For i As Integer = 0 To 7
                        If _buttonHeld(i) OrElse _buttonPressed(i) Then buttons(i) = &H80
                        _buttonPressed(i) = False
                    Next
                    Dim z As Integer = _wheel
                    _wheel = 0
                    Return New MouseState(dx, dy, z, buttons)
                End SyncLock
            End Get
        End Property

#Region "Form events"
        Private Shared Function ToKey(ByVal k As Keys) As Integer
            Select Case k
                Case Keys.Escape : Return Key.Escape
                Case Keys.P : Return Key.P
                Case Keys.Left : Return Key.LeftArrow
                Case Keys.Right : Return Key.RightArrow
                Case Keys.Up : Return Key.UpArrow
                Case Keys.Down : Return Key.DownArrow
                Case Keys.Back : Return Key.BackSpace
                Case Keys.A : Return Key.A
                Case Keys.D : Return Key.D
                Case Keys.W : Return Key.W
                Case Keys.S : Return Key.S
                Case Keys.U : Return Key.U
                Case Keys.J : Return Key.J
                Case Keys.H : Return Key.H
                Case Keys.K : Return Key.K
                Case Keys.R : Return Key.R
                Case Else : Return -1
            End Select
        End Function

        Private Shared Function ToButton(ByVal b As MouseButtons) As Integer
            Select Case b
                Case MouseButtons.Left : Return 0
                Case MouseButtons.Right : Return 1
                Case MouseButtons.Middle : Return 2
                Case Else : Return -1
            End Select
        End Function

        ' Arrow keys would otherwise be taken for focus navigation and not reach KeyDown.
        Private Sub OnPreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
            If ToKey(e.KeyCode) >= 0 Then e.IsInputKey = True
        End Sub

        Private Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            Dim k As Integer = ToKey(e.KeyCode)
            If k < 0 Then Return
            SyncLock _sync
                _keyHeld(k) = True
                _keyPressed(k) = True
            End SyncLock
        End Sub

        Private Sub OnKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
            Dim k As Integer = ToKey(e.KeyCode)
            If k < 0 Then Return
            SyncLock _sync
                _keyHeld(k) = False
            End SyncLock
        End Sub

        Private Sub OnMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
            Dim pos As Point = _parent.PointToScreen(e.Location)
            SyncLock _sync
                If _expectCentre AndAlso pos = Direct3D.Device.FullScreenCentre.Value Then
                    _expectCentre = False
                ElseIf _lastPos.HasValue Then
                    _dx += pos.X - _lastPos.Value.X
                    _dy += pos.Y - _lastPos.Value.Y
                End If
                _lastPos = pos
            End SyncLock
        End Sub

        Private Sub OnMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            Dim b As Integer = ToButton(e.Button)
            If b < 0 Then Return
            SyncLock _sync
                _buttonHeld(b) = True
                _buttonPressed(b) = True
            End SyncLock
        End Sub

        Private Sub OnMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
            Dim b As Integer = ToButton(e.Button)
            If b < 0 Then Return
            SyncLock _sync
                _buttonHeld(b) = False
            End SyncLock
        End Sub

        Private Sub OnMouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
            SyncLock _sync
                _wheel += e.Delta
            End SyncLock
        End Sub

        Private Sub OnFocusLost(ByVal sender As Object, ByVal e As EventArgs)
            SyncLock _sync
                ClearHeld()
            End SyncLock
        End Sub

        Private Sub ClearHeld()
            Array.Clear(_keyHeld, 0, _keyHeld.Length)
            Array.Clear(_buttonHeld, 0, _buttonHeld.Length)
        End Sub
#End Region
    End Class

End Namespace
