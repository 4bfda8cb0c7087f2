Option Strict On

Imports Microsoft.DirectX.DirectInput

''' <summary>
''' Wraps a DirectInput keyboard device bound to a form and exposes a key-state snapshot that each
''' Poll refreshes. The constructor configures and tries to acquire the device; Poll retries
''' acquisition when it has been lost. Dispose releases the device once.
''' </summary>
Class Keyboard
    Implements IDisposable

    Private _disposed As Boolean
    Private _device As Device
    Private _state As KeyboardState

    Public Sub New(ByRef form As Windows.Forms.Form)
	MyBase.New()
	_device = New Device(SystemGuid.Keyboard)
	' Background mode lets keys be read while the window is unfocused.
	_device.SetCooperativeLevel(form, CooperativeLevelFlags.NonExclusive Or CooperativeLevelFlags.Background)
	_device.SetDataFormat(DeviceDataFormat.Keyboard)
	' Acquire needs the data format set first; failure is only logged and Poll retries.
	Try
	    _device.Acquire()
	Catch dx As DirectXException
	    Console.WriteLine(dx.Message)
	End Try
    End Sub

    Public Sub Poll()
	Try
	    _device.Poll()
	    ' The state is read only after Poll succeeds, so if an exception skips this line, State
	    ' keeps its previous snapshot.
	    _state = _device.GetCurrentKeyboardState()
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

    Public ReadOnly Property State() As KeyboardState
	Get
	    Return _state
	End Get
    End Property

#Region "IDisposable Members"

    Public Sub Dispose() Implements IDisposable.Dispose
	Dispose(True)
	GC.SuppressFinalize(Me)
    End Sub

    Public Overridable Sub Dispose(ByVal disposing As Boolean)
	If Not _disposed Then
	    ' The device is released only when disposing is True; a call with False just marks the
	    ' object disposed.
	    If disposing Then
		If _device IsNot Nothing Then _device.Unacquire()
		If _device IsNot Nothing Then _device.Dispose()
	    End If
	End If
	_disposed = True
    End Sub

#End Region

End Class
