' Stand-in for Managed DirectX 1.1, namespace Microsoft.DirectX.Direct3D.
' No renderer is rebuilt: Device, RenderToSurface, Line and Font accept every call the game
' makes and draw nothing (they never throw, whatever the primitive count or texture), and the
' device is never lost (CheckCooperativeLevel reports Success); Present keeps 60 Hz frames.
' Textures are real: TextureLoader.FromFile decodes the image file with System.Drawing and keeps
' its native size and its pixels as tight BGRA32 bytes, which LockRectangle hands back through a
' GraphicsStream. Only the types, members and enum values the game uses are defined. A
' full-screen Device also records its back-buffer centre, the point the DirectInput mouse
' re-centres the pointer to.
Option Strict On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.DirectX.Direct3D

#Region "Enums"
    Public Enum DeviceType
        Hardware = 1
    End Enum

    <Flags()> Public Enum CreateFlags
        PureDevice = &H10
        SoftwareVertexProcessing = &H20
        HardwareVertexProcessing = &H40
    End Enum

    Public Enum SwapEffect
        Flip = 2
        Copy = 3
    End Enum

    Public Enum PresentInterval
        [Default] = 0
        One = 1
    End Enum

    Public Enum Format
        Unknown = 0
        A8R8G8B8 = 21
        X8R8G8B8 = 22
    End Enum

    Public Enum DepthFormat
        D16 = 80
    End Enum

    <Flags()> Public Enum Usage
        None = 0
        RenderTarget = 1
    End Enum

    Public Enum Pool
        [Default] = 0
    End Enum

    <Flags()> Public Enum Filter
        None = 1
        Point = 2
    End Enum

    <Flags()> Public Enum ClearFlags
        Target = 1
    End Enum

    Public Enum Blend
        SourceAlpha = 5
        InvSourceAlpha = 6
    End Enum

    Public Enum Cull
        None = 1
    End Enum

    Public Enum TextureArgument
        Diffuse = 0
        TextureColor = 2
    End Enum

    Public Enum TextureOperation
        Modulate = 4
    End Enum

    Public Enum SamplerStageStates
        AddressU = 1
        AddressV = 2
    End Enum

    Public Enum TextureAddress
        Clamp = 3
    End Enum

    Public Enum TextureFilter
        Linear = 2
    End Enum

    ''' <summary>
    ''' Success must be 0: the game assigns the Integer from CheckCooperativeLevel to a ResultCode.
    ''' </summary>
    Public Enum ResultCode
        Success = 0
        DeviceNotReset = &H88760869
    End Enum

    <Flags()> Public Enum DrawTextFormat
        Center = 1
        VerticalCenter = 4
    End Enum

    Public Enum PrimitiveType
        PointList = 1
        LineStrip = 3
        TriangleList = 4
        TriangleStrip = 5
    End Enum

    Public Enum RenderStates
        AlphaBlendEnable = 27
    End Enum

    <Flags()> Public Enum LockFlags
        None = 0
        [ReadOnly] = 16
    End Enum

    <Flags()> Public Enum VertexFormats
        Transformed = &H4
        Diffuse = &H40
        Texture1 = &H100
    End Enum
#End Region

#Region "Exceptions"
    Public Class DeviceLostException
        Inherits DirectXException
    End Class

    Public Class DriverInternalErrorException
        Inherits DirectXException
    End Class

    Public Class InvalidCallException
        Inherits DirectXException
    End Class
#End Region

#Region "Adapters and caps"
    ''' <summary>
    ''' One default adapter whose caps ask for hardware vertex processing on a pure device.
    ''' </summary>
    Public NotInheritable Class Manager
        Private Shared ReadOnly _adapters As New AdapterListCollection()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Adapters As AdapterListCollection
            Get
                Return _adapters
            End Get
        End Property

        Public Shared Function GetDeviceCaps(ByVal adapter As Integer, ByVal deviceType As DeviceType) As Caps
            Dim c As New Caps()
            c.DeviceCaps.SupportsHardwareTransformAndLight = True
            c.DeviceCaps.SupportsPureDevice = True
            c.MaxActiveLights = -1
            c.MaxPointSize = 1.0F
            Return c
        End Function
    End Class

    Public Class AdapterListCollection
        Private ReadOnly _default As New AdapterInformation()

        Friend Sub New()
        End Sub

        Public ReadOnly Property [Default] As AdapterInformation
            Get
                Return _default
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As AdapterInformation
            Get
                Return _default
            End Get
        End Property
    End Class

    Public Class AdapterInformation
        Friend Sub New()
        End Sub

        Public ReadOnly Property Adapter As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property CurrentDisplayMode As DisplayMode
            Get
                Return New DisplayMode() With {.Format = Format.X8R8G8B8}
            End Get
        End Property
    End Class

    Public Structure DisplayMode
        Public Format As Format
    End Structure

    Public Structure Caps
        Public MaxActiveLights As Integer
        Public MaxPointSize As Single
        Public MaxPrimitiveCount, MaxSimultaneousTextures, MaxTextureAspectRatio, MaxTextureWidth, MaxTextureHeight As Integer
        Public MaxVertexBlendMatrices, MaxVertexShaderConst As Integer
        Public TextureCaps As TextureCaps
        Public RasterCaps As RasterCaps
        Public DriverCaps As DriverCaps
        Public DeviceCaps As DeviceCaps
    End Structure

    Public Structure TextureCaps
        Public SupportsPerspective, SupportsPower2, SupportsAlpha, SupportsSquareOnly, SupportsTextureRepeatNotScaledBySize,
            SupportsAlphaPalette, SupportsNonPower2Conditional, SupportsProjected, SupportsCubeMap, SupportsVolumeMap,
            SupportsMipMap, SupportsMipVolumeMap, SupportsMipCubeMap, SupportsCubeMapPower2, SupportsVolumeMapPower2 As Boolean
    End Structure

    Public Structure RasterCaps
        Public SupportsDither, SupportsZBufferTest, SupportsFogVertex, SupportsFogTable, SupportsMipMapLevelOfDetailBias,
            SupportsDepthBias, SupportsZBufferLessHsr, SupportsFogRange, SupportsAnisotropy, SupportsWBuffer, SupportsWFog,
            SupportsZFog, SupportsColorPerspective As Boolean
    End Structure

    Public Structure DriverCaps
        Public SupportsDynamicTextures, CanCalibrateGamma, SupportsFullscreenGamma As Boolean
    End Structure

    Public Structure DeviceCaps
        Public SupportsExecuteSystemMemory, SupportsExecuteVideoMemory, SupportsTransformedVertexSystemMemory,
            SupportsTransformedVertexVideoMemory, SupportsTextureSystemMemory, SupportsTextureVideoMemory,
            SupportsDrawPrimitivesTransformedVertex, CanRenderAfterFlip, SupportsTextureNonLocalVideoMemory,
            SupportsSeparateTextureMemories, SupportsHardwareTransformAndLight, CanDrawSystemToNonLocal,
            SupportsHardwareRasterization, SupportsPureDevice, SupportsQuinticRtPatches, SupportsRtPatches,
            SupportsRtPatchHandleZero, SupportsNPatches As Boolean
    End Structure
#End Region

#Region "Device and its state"
    Public Class PresentParameters
        Public Property SwapEffect As SwapEffect
        Public Property PresentationInterval As PresentInterval
        Public Property Windowed As Boolean
        Public Property BackBufferWidth As Integer
        Public Property BackBufferHeight As Integer
        Public Property BackBufferCount As Integer
        Public Property BackBufferFormat As Format
    End Class

    ''' <summary>
    ''' A device that draws nothing. All state setters are stored or ignored; draw calls return at
    ''' once. It is never lost, so CheckCooperativeLevel always reports Success.
    ''' </summary>
    Public Class Device
        Implements IDisposable

        ''' <summary>
        ''' Centre of the full-screen back buffer, the point the game warps the cursor to
        ''' ((ScreenWidth/2, ScreenHeight/2)). The DirectInput mouse re-centres to it. Nothing when
        ''' there is no full-screen device.
        ''' </summary>
        Friend Shared FullScreenCentre As Nullable(Of Point)

        Private ReadOnly _renderState As New RenderStateManager()
        Private ReadOnly _textureState As New TextureStateManagerCollection()
        Private ReadOnly _samplerState As New SamplerStateManagerCollection()
        Private _backBuffer As New Surface(0, 0)
        Private _disposed As Boolean

        Private Shared ReadOnly Retrace As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Private Const RefreshRate As Integer = 60

        Public Event DeviceLost As EventHandler
        Public Event DeviceReset As EventHandler
        Public Event Disposing As EventHandler
        Public Event DeviceResizing As System.ComponentModel.CancelEventHandler

        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindowHandle As IntPtr,
                       ByVal behaviorFlags As CreateFlags, ByVal presentationParameters As PresentParameters())
            UseParameters(presentationParameters)
        End Sub

        Private Sub UseParameters(ByVal pp As PresentParameters())
            If pp Is Nothing OrElse pp.Length = 0 OrElse pp(0) Is Nothing Then Return
            _backBuffer = New Surface(pp(0).BackBufferWidth, pp(0).BackBufferHeight)
            If pp(0).Windowed Then
                FullScreenCentre = Nothing
            Else
                FullScreenCentre = New Point(CInt(pp(0).BackBufferWidth * 0.5), CInt(pp(0).BackBufferHeight * 0.5))
            End If
        End Sub

        Public ReadOnly Property RenderState As RenderStateManager
            Get
                Return _renderState
            End Get
        End Property

        Public ReadOnly Property TextureState As TextureStateManagerCollection
            Get
                Return _textureState
            End Get
        End Property

        Public ReadOnly Property SamplerState As SamplerStateManagerCollection
            Get
                Return _samplerState
            End Get
        End Property

        Public Property VertexFormat As VertexFormats

        ''' <summary>
        ''' Always Success (0), written to result.
        ''' </summary>
        Public Function CheckCooperativeLevel(ByRef result As Integer) As Boolean
            result = ResultCode.Success
            Return True
        End Function

        ''' <summary>
        ''' Takes the new parameters and raises DeviceReset.
        ''' </summary>
        Public Sub Reset(ByVal presentationParameters As PresentParameters())
            UseParameters(presentationParameters)
            RaiseEvent DeviceReset(Me, EventArgs.Empty)
        End Sub

        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        ''' <summary>
        ''' Shows nothing, but waits for the next vertical retrace of a 60 Hz display, as
        ''' PresentInterval One and Default (the game's only intervals) do. The game's per-frame
        ''' timing (eased turns) expects frames of that length.
        ''' </summary>
        Public Sub Present()
            Dim frameTicks As Long = Diagnostics.Stopwatch.Frequency \ RefreshRate
            Dim waitTicks As Long = frameTicks - Retrace.ElapsedTicks Mod frameTicks
            System.Threading.Thread.Sleep(CInt(waitTicks * 1000 \ Diagnostics.Stopwatch.Frequency))
        End Sub

        Public Function GetRenderTarget(ByVal renderTargetIndex As Integer) As Surface
            Return _backBuffer
        End Function

        Public Sub SetRenderTarget(ByVal renderTargetIndex As Integer, ByVal renderTarget As Surface)
        End Sub

        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As Texture)
        End Sub

        Public Sub SetSamplerState(ByVal stage As Integer, ByVal state As SamplerStageStates, ByVal value As Integer)
        End Sub

        Public Sub SetRenderState(ByVal state As RenderStates, ByVal value As Boolean)
        End Sub

        Public Sub DrawUserPrimitives(ByVal primitiveType As PrimitiveType, ByVal primitiveCount As Integer, ByVal vertexStreamZeroData As Object)
        End Sub

        ''' <summary>
        ''' Raises Disposing once; later calls do nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            RaiseEvent Disposing(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class RenderStateManager
        Friend Sub New()
        End Sub

        Public Property AlphaBlendEnable As Boolean
        Public Property SourceBlend As Blend
        Public Property DestinationBlend As Blend
        Public Property CullMode As Cull
        Public Property PointSize As Single
    End Class

    Public Class TextureStateManagerCollection
        Private ReadOnly _stage As New TextureStateManager()

        Friend Sub New()
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As TextureStateManager
            Get
                Return _stage
            End Get
        End Property
    End Class

    Public Class TextureStateManager
        Friend Sub New()
        End Sub

        Public Property AlphaArgument1 As TextureArgument
        Public Property AlphaArgument2 As TextureArgument
        Public Property AlphaOperation As TextureOperation
    End Class

    Public Class SamplerStateManagerCollection
        Private ReadOnly _stage As New SamplerStateManager()

        Friend Sub New()
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As SamplerStateManager
            Get
                Return _stage
            End Get
        End Property
    End Class

    Public Class SamplerStateManager
        Friend Sub New()
        End Sub

        Public Property MinFilter As TextureFilter
        Public Property MagFilter As TextureFilter
    End Class
#End Region

#Region "Textures and surfaces"
    Public Structure SurfaceDescription
        Public Width As Integer
        Public Height As Integer
    End Structure

    Public Class Surface
        Private ReadOnly _description As SurfaceDescription

        Friend Sub New(ByVal width As Integer, ByVal height As Integer)
            _description.Width = width
            _description.Height = height
        End Sub

        Public ReadOnly Property Description As SurfaceDescription
            Get
                Return _description
            End Get
        End Property

        Public Sub Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' A single-level texture holding its pixels as BGRA32 bytes, row after row, pitch 4 * width.
    ''' The bytes are never changed after creation, so locking from several threads is safe.
    ''' </summary>
    Public Class Texture
        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer
        Private ReadOnly _pixels As Byte()

        ''' <summary>
        ''' A blank (transparent black) width x height texture; 0 x 0 is allowed.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal numLevels As Integer,
                       ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool)
            Me.New(Math.Max(0, width), Math.Max(0, height), Nothing)
        End Sub

        Friend Sub New(ByVal width As Integer, ByVal height As Integer, ByVal pixels As Byte())
            _width = width
            _height = height
            If pixels Is Nothing Then pixels = New Byte(4 * width * height - 1) {}
            _pixels = pixels
        End Sub

        Public Function GetSurfaceLevel(ByVal level As Integer) As Surface
            Return New Surface(_width, _height)
        End Function

        Public Function GetLevelDescription(ByVal level As Integer) As SurfaceDescription
            Return New SurfaceDescription() With {.Width = _width, .Height = _height}
        End Function

        ''' <summary>
        ''' A stream over the pixel bytes; pitch is set to 4 * width.
        ''' </summary>
        Public Function LockRectangle(ByVal level As Integer, ByVal flags As LockFlags, ByRef pitch As Integer) As GraphicsStream
            pitch = 4 * _width
            Return New GraphicsStream(_pixels, (flags And LockFlags.ReadOnly) = 0)
        End Function

        Public Sub UnlockRectangle(ByVal level As Integer)
        End Sub
    End Class

    ''' <summary>
    ''' Loads image files into textures at their native size.
    ''' </summary>
    Public NotInheritable Class TextureLoader
        ' libgdiplus is not safe to use from several threads at once; decoding is serialised.
        Private Shared ReadOnly DecodeLock As New Object()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Decodes the file (a Windows-style path is accepted) into a BGRA32 texture. Throws
        ''' FileNotFoundException for a missing file and the System.Drawing exception for an
        ''' undecodable one.
        ''' </summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String) As Texture
            Dim path As String = FindFile(srcFile)
            SyncLock DecodeLock
                Using bmp As New Bitmap(path)
                    Dim w As Integer = bmp.Width
                    Dim h As Integer = bmp.Height
                    Dim pixels(4 * w * h - 1) As Byte
                    Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                    Try
                        ' Format32bppArgb is stored B, G, R, A in memory: the A8R8G8B8 byte order.
                        For y As Integer = 0 To h - 1
                            Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), pixels, y * 4 * w, 4 * w)
                        Next
                    Finally
                        bmp.UnlockBits(data)
                    End Try
                    Return New Texture(w, h, pixels)
                End Using
            End SyncLock
        End Function

        ''' <summary>
        ''' The extended overload; the size, format, filter and colour key arguments are ignored.
        ''' </summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String, ByVal width As Integer, ByVal height As Integer,
                                        ByVal mipLevels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool,
                                        ByVal filter As Filter, ByVal mipFilter As Filter, ByVal colorKey As Integer) As Texture
            Return FromFile(device, srcFile)
        End Function

        ''' <summary>
        ''' Maps \ to / and, when the exact path does not exist, matches each part of it without
        ''' regard to case.
        ''' </summary>
        Private Shared Function FindFile(ByVal srcFile As String) As String
            Dim p As String = srcFile.Replace("\"c, "/"c)
            If File.Exists(p) Then Return p
            Dim parts As String() = p.Split("/"c)
            Dim current As String = If(p.StartsWith("/"), "/", ".")
            For i As Integer = 0 To parts.Length - 1
                Dim part As String = parts(i)
                If part = "" OrElse part = "." OrElse part = ".." Then
                    If part = ".." Then current = System.IO.Path.Combine(current, part)
                    Continue For
                End If
                Dim exact As String = System.IO.Path.Combine(current, part)
                If File.Exists(exact) OrElse Directory.Exists(exact) Then
                    current = exact
                    Continue For
                End If
                Dim found As String = Nothing
                If Directory.Exists(current) Then
                    For Each entry As String In Directory.GetFileSystemEntries(current)
                        If String.Equals(System.IO.Path.GetFileName(entry), part, StringComparison.OrdinalIgnoreCase) Then
                            found = entry
                            Exit For
                        End If
                    Next
                End If
                If found Is Nothing Then Throw New FileNotFoundException("Texture file not found: " & srcFile, srcFile)
                current = found
            Next
            If Not File.Exists(current) Then Throw New FileNotFoundException("Texture file not found: " & srcFile, srcFile)
            Return current
        End Function
    End Class

    ''' <summary>
    ''' Render-to-texture helper; renders nothing.
    ''' </summary>
    Public Class RenderToSurface
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal format As Format,
                       ByVal depthStencil As Boolean, ByVal depthStencilFormat As DepthFormat)
        End Sub

        Public Sub BeginScene(ByVal surface As Surface)
        End Sub

        Public Sub EndScene(ByVal mipFilter As Filter)
        End Sub

        Public Sub Dispose()
        End Sub
    End Class
#End Region

#Region "Fonts, lines, sprites, vertices"
    ''' <summary>
    ''' A Direct3D font that draws nothing.
    ''' </summary>
    Public Class Font
        Implements IDisposable

        Private _disposed As Boolean

        Public Sub New(ByVal device As Device, ByVal font As System.Drawing.Font)
        End Sub

        Public Function DrawText(ByVal sprite As Sprite, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal color As Color) As Integer
            Return 0
        End Function

        Public Function DrawText(ByVal sprite As Sprite, ByVal text As String, ByVal rect As Rectangle, ByVal format As DrawTextFormat, ByVal color As Color) As Integer
            Return 0
        End Function

        Public Sub OnResetDevice()
        End Sub

        Public Sub OnLostDevice()
        End Sub

        Public ReadOnly Property Disposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class

    ''' <summary>
    ''' A line drawer that draws nothing. It can be made with a Nothing device.
    ''' </summary>
    Public Class Line
        Public Sub New(ByVal device As Device)
        End Sub

        Public Property Width As Single

        Public Sub Draw(ByVal vertexList As Vector2(), ByVal color As Color)
        End Sub
    End Class

    ''' <summary>
    ''' Type only: the game declares a Sprite but never creates one.
    ''' </summary>
    Public Class Sprite
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' The pre-transformed vertex layouts the game fills, as structs with public fields.
    ''' </summary>
    Public NotInheritable Class CustomVertex
        Private Sub New()
        End Sub

        Public Structure TransformedTextured
            Public X, Y, Rhw, Tu, Tv As Single
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Texture1
        End Structure

        Public Structure TransformedColored
            Public X, Y, Rhw As Single
            Public Color As Integer
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse
        End Structure

        Public Structure TransformedColoredTextured
            Public X, Y, Rhw, Tu, Tv As Single
            Public Color As Integer
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1
        End Structure
    End Class
#End Region

End Namespace
