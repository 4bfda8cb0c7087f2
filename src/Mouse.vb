' Wraps a DirectInput mouse bound to a form. The constructor tries to acquire it, and Poll must
' run before the properties are read, since they return state cached by the last successful poll.
' A lost device is re-acquired on a later Poll. Input errors are written to the console instead of
' being thrown.
Option Strict On

Imports Microsoft.DirectX.DirectInput

Class Mouse
    Implements IDisposable

    Private _disposed As Boolean
    Private _device As Device
    Private _state As MouseState
    ''' <summary>
    ''' Holds one byte per button from the last successful poll; it is Nothing until a poll
    ''' succeeds.
    ''' </summary>
    Private _buttonBuffer As Byte()

    Public Sub New(ByRef form As Windows.Forms.Form)
	MyBase.New()
	_device = New Device(SystemGuid.Mouse)
	' NonExclusive with Background reads the mouse even when the form lacks focus, without taking
	' it from other programs.
	_device.SetCooperativeLevel(form, CooperativeLevelFlags.NonExclusive Or CooperativeLevelFlags.Background)
	_device.SetDataFormat(DeviceDataFormat.Mouse)
	Try
	    ' A failed acquire is only logged, because Poll retries it.
	    _device.Acquire()
	Catch dx As DirectXException
	    Console.WriteLine(dx.Message)
	End Try
    End Sub

    Public Sub Poll()
	Try
	    _device.Poll()
	    _state = _device.CurrentMouseState
	    _buttonBuffer = _state.GetMouseButtons()
	Catch ex As NotAcquiredException
	    Try
		_device.Acquire()
	    Catch ex2 As InputException
		Console.WriteLine(ex2.Message)
	    End Try
	Catch ex As InputException
	    Console.WriteLine(ex.Message)
	End Try
    End Sub

    Public ReadOnly Property State() As MouseState
	Get
	    Return _state
	End Get
    End Property

    Public ReadOnly Property MouseButtons() As Byte()
	Get
	    Return _buttonBuffer
	End Get
    End Property

    Public ReadOnly Property MouseX() As Integer
	Get
	    Return _state.X
	End Get
    End Property

    Public ReadOnly Property MouseY() As Integer
	Get
	    Return _state.Y
	End Get
    End Property

    Public ReadOnly Property MouseZ() As Integer
	Get
	    Return _state.Z
	End Get
    End Property

#Region "IDisposable Members"

    Public Sub Dispose() Implements IDisposable.Dispose
	Dispose(True)
	GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
	If Not _disposed Then
	    If disposing Then
		If Not (_device = Nothing) Then _device.Unacquire()
		If Not (_device = Nothing) Then _device.Dispose()
	    End If
	End If
	' This is set even when disposing is False, so later calls release nothing.
	_disposed = True
    End Sub

#End Region

End Class
