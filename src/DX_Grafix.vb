' Wraps a Direct3D device for 2D drawing in screen pixels. Initialize creates the device
' (full-screen or windowed), the three text fonts, the shared vertex arrays and the Line object;
' after that a frame is ClearScene, BeginScene, any draw calls, EndScene and PresentScene. The
' shape and texture methods build pre-transformed vertices (Rhw = 1) or closed five-point
' outlines. Most of them set alpha blending, texture and vertex format themselves, and they look
' textures up by integer id in the TextureManager given to the constructor. Several methods
' overwrite only the positions in the shared boxvert array and reuse the texture coordinates
' InitialiseRect gave it once. On device loss the fonts let go of their resources and bLostDevice
' stays True until AttemptRetrieveDevice resets the device with the stored presentParams.
Imports AdvanceMath

Public Class DX_Grafix

    Implements IDisposable

    ''' <summary>
    ''' Re-raised from the device's own Disposing event with the device as sender, so code holding
    ''' resources tied to the device hears when it starts going away, whether through Dispose here
    ''' or otherwise.
    ''' </summary>
    Public Event DeviceDisposing(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Chooses which of the three pre-built fonts, and which matching nominal pixel size, the text
    ''' methods use; any value outside these three draws nothing in DrawText and throws in the
    ''' render-to-texture methods.
    ''' </summary>
    Public Enum FontSize_Enum
        Small
        Medium
        Large
    End Enum

    ''' <summary>
    ''' Shared with the caller through the constructor; every textured draw passes its integer tex
    ''' id to GetTexture on it and binds whatever comes back to stage 0.
    ''' </summary>
    Private TMan As TextureManager

    'Device we write to!
    Private m_device As Microsoft.DirectX.Direct3D.Device

    ''' <summary>
    ''' Built in Initialize from ScreenHeight. All three are told about device loss and reset in
    ''' OnDeviceLost and OnDeviceReset and are disposed in Dispose.
    ''' </summary>
    Private small_font As Microsoft.DirectX.Direct3D.Font
    Private medium_font As Microsoft.DirectX.Direct3D.Font
    Private large_font As Microsoft.DirectX.Direct3D.Font

    ''' <summary>
    ''' Holds whichever font the last render-to-texture call picked; both such methods overwrite it
    ''' on entry, so its value means nothing between calls.
    ''' </summary>
    Private dxf As Microsoft.DirectX.Direct3D.Font

    ''' <summary>
    ''' Nominal sizes the fonts were created with, kept because DrawTextBorderToTexture sizes its
    ''' texture from them and DrawFontToTexture hands twice these values to FontRenderer.
    ''' </summary>
    Private smallfont_size As Integer
    Private mediumfont_size As Integer
    Private largefont_size As Integer

    'checks whether graphics device is active
    Private LostDevice As Boolean

    ''' <summary>
    ''' Kept for the life of the device because AttemptRetrieveDevice passes these same settings
    ''' back to Reset, so a recovered device matches the one first created.
    ''' </summary>
    Private presentParams As New Microsoft.DirectX.Direct3D.PresentParameters
    ''' <summary>
    ''' Records the mode Initialize was asked for and decides which of the two Configure methods
    ''' builds the device.
    ''' </summary>
    Private bWindowed As Boolean

    'backdrop background sprite vertex buffer
    Private BackVert() As Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured = Nothing

    'Used to draw boxes
    Private boxvert() As Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured = Nothing

    ''' <summary>
    ''' Created in InitialiseRect once the device exists. Every outline method sets its Width and
    ''' then draws a point array through this single object.
    ''' </summary>
    Private D3DLine As Microsoft.DirectX.Direct3D.Line

    ''' <summary>
    ''' Passed as the sprite argument to every font DrawText call in this class, including the ones
    ''' that draw into textures.
    ''' </summary>
    Private TextSprite As Microsoft.DirectX.Direct3D.Sprite

    ''' <summary>
    ''' Only stores the texture manager; no device exists until Initialize runs, and every draw
    ''' method uses m_device, so nothing can be drawn before then.
    ''' </summary>
    Public Sub New(ByRef TexMan As TextureManager)

        TMan = TexMan

    End Sub

    ''' <summary>
    ''' Creates the device for Handle in full-screen or windowed mode, then the three fonts. A
    ''' DirectXException is logged and thrown on to the caller, so InitialiseRect, which needs
    ''' m_device for its Line object, runs only once the device exists.
    ''' </summary>
    Public Sub Initialize(ByVal Handle As IntPtr, ByVal Window As Boolean)

        bWindowed = Window

        Try
            'Setup the Device
            If bWindowed Then
                ConfigureDeviceWindowed(Handle)
            Else
                ConfigureDevice(Handle)
            End If

            ' Font sizes scale with screen height. With ScreenHeight 768, 768/70 ≈ 10.97 becomes
            ' 11, 768/16 gives 48 and 768/8 gives 96. CInt rounds exact halves to the nearest even
            ' number.
            smallfont_size = CInt(ScreenHeight / 70)
            mediumfont_size = CInt(ScreenHeight / 16)
            largefont_size = CInt(ScreenHeight / 8)

            ' The fonts come after device creation because each Direct3D Font is bound to
            ' m_device. So the OnDeviceReset call at the end of each Configure method runs while
            ' all three are still Nothing.
            small_font = New Microsoft.DirectX.Direct3D.Font(m_device, New System.Drawing.Font("Arial Black", smallfont_size, FontStyle.Regular))
            medium_font = New Microsoft.DirectX.Direct3D.Font(m_device, New System.Drawing.Font("Arial Black", mediumfont_size, FontStyle.Regular))
            large_font = New Microsoft.DirectX.Direct3D.Font(m_device, New System.Drawing.Font("Arial Black", largefont_size, FontStyle.Regular))

        Catch dxex As Microsoft.DirectX.DirectXException
            Console.WriteLine(dxex.Message)
            Throw

        End Try

        'Set up Sprites
        InitialiseRect()

    End Sub

    ''' <summary>
    ''' Writes a plain-text report of the default adapter's hardware caps to path. StreamWriter
    ''' opened this way replaces any file already there rather than appending.
    ''' </summary>
    Public Sub WriteEnumerationsToFile(ByVal path As String)
        Dim SW As New System.IO.StreamWriter(path)

        'Retrieve the default adapter
        Dim nAdapter As Integer = Microsoft.DirectX.Direct3D.Manager.Adapters.Default.Adapter

        'get the available devices caps of this adapter ..
        Dim DevCaps As Microsoft.DirectX.Direct3D.Caps = Microsoft.DirectX.Direct3D.Manager.GetDeviceCaps(nAdapter, Microsoft.DirectX.Direct3D.DeviceType.Hardware)

        'list this devices caps ..
        listGeneralCaps(DevCaps, SW)
        ' The four listing methods add their sections in this order, each headed by its own dashed
        ' title line.
        ListTextureCaps(DevCaps.TextureCaps, SW)
        ListRasterCaps(DevCaps.RasterCaps, SW)
        listDriverCaps(DevCaps.DriverCaps, SW)
        ListDevCaps(DevCaps.DeviceCaps, SW)

        ' Closing flushes the buffered text, so the file holds the full report only after this
        ' line.
        SW.Close()
    End Sub

    ''' <summary>
    ''' Reports numeric limits from Caps and turns two sentinel values into words: -1 active lights
    ''' is printed as unlimited, and a maximum point size of exactly 1.0 as no point size control.
    ''' </summary>
    Public Sub listGeneralCaps(ByVal DevCaps As Microsoft.DirectX.Direct3D.Caps, ByVal sWriter As System.IO.StreamWriter)
        sWriter.WriteLine(" ----- General Caps ------------------------")

        If DevCaps.MaxActiveLights = -1 Then
            sWriter.WriteLine("Maximum Active Lights: Unlimited")
        Else
            sWriter.WriteLine("Maximum Active Lights: " & DevCaps.MaxActiveLights)
        End If

        If DevCaps.MaxPointSize = 1.0F Then
            sWriter.WriteLine("Device does not support point size control")
        Else
            sWriter.WriteLine("Maximum point primitive size: " & DevCaps.MaxPointSize)
        End If

        sWriter.WriteLine("Maximum Primitives in each DrawPrimitives call: " & DevCaps.MaxPrimitiveCount)
        sWriter.WriteLine("Maximum Textures simultaneously bound: " & DevCaps.MaxSimultaneousTextures)
        sWriter.WriteLine("Maximum Texture aspect ratio: " & DevCaps.MaxTextureAspectRatio)
        sWriter.WriteLine("Maximum Texture size: " & DevCaps.MaxTextureWidth & "x" & DevCaps.MaxTextureHeight)
        sWriter.WriteLine("Maximum matrixes blending: " & DevCaps.MaxVertexBlendMatrices)
        sWriter.WriteLine("Maximum vertex shaders registers: " & DevCaps.MaxVertexShaderConst)

    End Sub

    ''' <summary>
    ''' Writes one line for each texture capability flag that is set; a flag that is clear writes
    ''' nothing, so a short section means few of the checked flags are set.
    ''' </summary>
    Public Sub ListTextureCaps(ByVal TextureCaps As Microsoft.DirectX.Direct3D.TextureCaps, ByVal sWriter As System.IO.StreamWriter)

        ' -----------------------------------
        '/* List texture capabilities of device */
        ' -----------------------------------

        sWriter.WriteLine(" ----- Texture Caps ------------------------")

        If TextureCaps.SupportsPerspective Then
            sWriter.WriteLine("Perspective correction texturing is supported. ")
        End If

        ' Unlike most flags here, this one and SupportsSquareOnly describe restrictions: when set,
        ' textures the program loads must meet them.
        If TextureCaps.SupportsPower2 Then
            sWriter.WriteLine("All textures must have widths and heights specified as powers of 2. This requirement does not apply to either cube textures or volume textures. ")
        End If

        If TextureCaps.SupportsAlpha Then
            sWriter.WriteLine("Alpha in texture pixels is supported. ")
        End If

        If TextureCaps.SupportsSquareOnly Then
            sWriter.WriteLine("All textures must be square. ")
        End If

        If TextureCaps.SupportsTextureRepeatNotScaledBySize Then
            sWriter.WriteLine("Texture indices are not scaled by the texture size prior to interpolation. ")
        End If

        If TextureCaps.SupportsAlphaPalette Then
            sWriter.WriteLine("Device can draw alpha from texture palettes. ")
        End If

        ' Conditional support only applies under the restrictions the printed line hints at, so it
        ' is reported separately from the plain power-of-two rule above.
        If TextureCaps.SupportsNonPower2Conditional Then
            sWriter.WriteLine("Conditionally supports the use of textures with dimensions that are not powers of 2.. ")
        End If

        If TextureCaps.SupportsProjected Then
            sWriter.WriteLine("Supports the projected texture transformation flag. ")
        End If

        If TextureCaps.SupportsCubeMap Then
            sWriter.WriteLine("Supports cube textures. ")
        End If

        If TextureCaps.SupportsVolumeMap Then
            sWriter.WriteLine("Device supports volume textures. ")
        End If

        If TextureCaps.SupportsMipMap Then
            sWriter.WriteLine("Device supports mipmapped textures. ")
        End If

        If TextureCaps.SupportsMipVolumeMap Then
            sWriter.WriteLine("Device supports mipmapped textures. ")
        End If

        If TextureCaps.SupportsMipCubeMap Then
            sWriter.WriteLine("Device supports mipmapped cube textures. ")
        End If

        If TextureCaps.SupportsCubeMapPower2 Then
            sWriter.WriteLine("Device requires that cube texture maps have dimensions specified as powers of 2. ")
        End If

        If TextureCaps.SupportsVolumeMapPower2 Then
            sWriter.WriteLine("Device requires that volume texture maps have dimensions specified as powers of 2. ")
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for rasterizer flags: only features the hardware device reports get a line.
    ''' </summary>
    Public Sub ListRasterCaps(ByVal RasterCaps As Microsoft.DirectX.Direct3D.RasterCaps, ByVal sWriter As System.IO.StreamWriter)
        ' -----------------------------------
        '/* List Raster Caps of this device */
        ' -----------------------------------

        sWriter.WriteLine(" ----- Rasterizer Caps ------------------------")

        If RasterCaps.SupportsDither Then
            sWriter.WriteLine("The device can dither to improve color resolution.")
        End If

        If RasterCaps.SupportsZBufferTest Then
            sWriter.WriteLine("The device can perform z-test operations.")
        End If

        If RasterCaps.SupportsFogVertex Then
            sWriter.WriteLine("The device calculates the fog value during the lighting operation using the D3DTLVERTEX. ")
        End If

        If RasterCaps.SupportsFogTable Then
            sWriter.WriteLine("The device calculates the fog value by referring to a lookup table.")
        End If

        If RasterCaps.SupportsMipMapLevelOfDetailBias Then
            sWriter.WriteLine("The device supports level-of-detail (LOD) bias adjustments. ")
        End If

        If RasterCaps.SupportsDepthBias Then
            sWriter.WriteLine("The device supports depth bias values.")
        End If

        If RasterCaps.SupportsZBufferLessHsr Then
            sWriter.WriteLine("The device can perform hidden-surface removal (HSR) without requiring the allocation of a depth-buffer")
        End If

        If RasterCaps.SupportsFogRange Then
            sWriter.WriteLine("The device supports range-based fog.")
        End If

        If RasterCaps.SupportsAnisotropy Then
            sWriter.WriteLine("The device supports anisotropic filtering.")
        End If

        If RasterCaps.SupportsWBuffer Then
            sWriter.WriteLine("The device supports depth buffering using w. ")
        End If

        If RasterCaps.SupportsWFog Then
            sWriter.WriteLine("The device supports w-based fog. ")
        End If

        If RasterCaps.SupportsZFog Then
            sWriter.WriteLine("The device supports z-based fog. ")
        End If

        If RasterCaps.SupportsColorPerspective Then
            sWriter.WriteLine("The device iterates colors perspective correct.")
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the three driver flags checked here.
    ''' </summary>
    Public Sub listDriverCaps(ByVal DriverCaps As Microsoft.DirectX.Direct3D.DriverCaps, ByVal sWriter As System.IO.StreamWriter)
        ' -----------------------------------
        '/* List Driver Caps of this device */
        ' -----------------------------------
        sWriter.WriteLine(" ----- Driver Caps ------------------------")

        If DriverCaps.SupportsDynamicTextures Then
            sWriter.WriteLine("The driver support Dynamic Textures")
        End If

        If DriverCaps.CanCalibrateGamma Then
            sWriter.WriteLine("The driver can automatically adjust the gamma ramp")
        End If

        If DriverCaps.SupportsFullscreenGamma Then
            sWriter.WriteLine("The driver supports dynamic gamma ramp adjustment in full-screen mode. ")
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for device flags, including hardware transform and lighting and pure device
    ''' support, which ConfigureDevice also checks when picking its creation flags.
    ''' </summary>
    Public Sub ListDevCaps(ByVal DevCaps As Microsoft.DirectX.Direct3D.DeviceCaps, ByVal sWriter As System.IO.StreamWriter)
        ' -----------------------------------
        '/* List Dev Caps of this device */
        ' -----------------------------------
        sWriter.WriteLine(" ----- Device Caps ------------------------")

        If DevCaps.SupportsExecuteSystemMemory Then
            sWriter.WriteLine("Device can use execute buffers from system memory.")
        End If

        If DevCaps.SupportsExecuteVideoMemory Then
            sWriter.WriteLine("Device can use execute buffers from video memory. ")
        End If

        If DevCaps.SupportsTransformedVertexSystemMemory Then
            sWriter.WriteLine("Device can use buffers from system memory for transformed and lit vertices. ")
        End If

        If DevCaps.SupportsTransformedVertexVideoMemory Then
            sWriter.WriteLine("Device can use buffers from video memory for transformed and lit vertices. ")
        End If

        If DevCaps.SupportsTextureSystemMemory Then
            sWriter.WriteLine("Device can retrieve textures from system memory. ")
        End If

        If DevCaps.SupportsTextureVideoMemory Then
            sWriter.WriteLine("Device can retrieve textures from device memory.")
        End If

        If DevCaps.SupportsDrawPrimitivesTransformedVertex Then
            sWriter.WriteLine("Device exports a DrawPrimitives-aware hardware abstraction layer (HAL).")
        End If

        If DevCaps.CanRenderAfterFlip Then
            sWriter.WriteLine("Device can queue rendering commands after a page flip.")
        End If

        If DevCaps.SupportsTextureNonLocalVideoMemory Then
            sWriter.WriteLine("Device can retrieve textures from nonlocal video memory. ")
        End If

        If DevCaps.SupportsSeparateTextureMemories Then
            sWriter.WriteLine("Device is texturing from separate memory pools. ")
        End If

        If DevCaps.SupportsHardwareTransformAndLight Then
            sWriter.WriteLine("Device can support transformation and lighting in hardware. ")
        End If

        If DevCaps.CanDrawSystemToNonLocal Then
            sWriter.WriteLine("Device supports blits from system-memory textures to nonlocal video-memory textures. ")
        End If

        If DevCaps.SupportsHardwareRasterization Then
            sWriter.WriteLine("Device has hardware acceleration for scene rasterization. ")
        End If

        If DevCaps.SupportsPureDevice Then
            sWriter.WriteLine("Device can support rasterization, transform, lighting, and shading in hardware. ")
        End If

        If DevCaps.SupportsQuinticRtPatches Then
            sWriter.WriteLine("Device supports quintic béziers and B-splines.")
        End If

        If DevCaps.SupportsRtPatches Then
            sWriter.WriteLine("Device supports high-order surfaces. ")
        End If

        If DevCaps.SupportsRtPatchHandleZero Then
            sWriter.WriteLine("High-order surfaces can be drawn efficiently using a handle value of 0. ")
        End If

        If DevCaps.SupportsNPatches Then
            sWriter.WriteLine("Device supports N patches. ")
        End If

    End Sub

    ''' <summary>
    ''' Builds the full-screen device on the default adapter. Vertex processing runs in hardware
    ''' when the caps report hardware transform and lighting, otherwise in software, and the
    ''' standard handlers are attached afterwards.
    ''' </summary>
    Private Sub ConfigureDevice(ByVal Handle As IntPtr)
        ' Configure Direct3D ..
        Dim nAdapter As Integer
        Dim DevCaps As Microsoft.DirectX.Direct3D.Caps
        Dim CreateFlags As Microsoft.DirectX.Direct3D.CreateFlags

        ' Retrieve the default adapter
        nAdapter = Microsoft.DirectX.Direct3D.Manager.Adapters.Default.Adapter

        ' get the available devices caps of this adapter ..
        DevCaps = Microsoft.DirectX.Direct3D.Manager.GetDeviceCaps(nAdapter, Microsoft.DirectX.Direct3D.DeviceType.Hardware)

        ' get the supported CreateFlags, prefer Hard-Ware-Processing ..
        If DevCaps.DeviceCaps.SupportsHardwareTransformAndLight = True Then
            ' Hardware vertex processing is preferred; the software branch keeps device creation
            ' possible on adapters without hardware transform and lighting.
            CreateFlags = Microsoft.DirectX.Direct3D.CreateFlags.HardwareVertexProcessing
        Else
            CreateFlags = Microsoft.DirectX.Direct3D.CreateFlags.SoftwareVertexProcessing
        End If

        ' PureDevice is only valid together with hardware vertex processing, so it is added only
        ' when both the caps allow it and the hardware flag was chosen.
        If DevCaps.DeviceCaps.SupportsPureDevice AndAlso CreateFlags = Microsoft.DirectX.Direct3D.CreateFlags.HardwareVertexProcessing Then
            CreateFlags = CreateFlags Or Microsoft.DirectX.Direct3D.CreateFlags.PureDevice
        End If

        ' Set-Up PresentParams
        presentParams.SwapEffect = Microsoft.DirectX.Direct3D.SwapEffect.Copy
        ' Interval One waits for one vertical retrace per Present, which ties the frame rate to
        ' the display refresh in full-screen mode.
        presentParams.PresentationInterval = Microsoft.DirectX.Direct3D.PresentInterval.One
        ' Full-screen needs an explicit back-buffer size and format, set below, because there is
        ' no window client area to take them from.
        presentParams.Windowed = False
        ' The back buffer uses the same ScreenWidth by ScreenHeight that InitialiseRect and
        ' DrawFullscreenFade use for their screen-covering quads, so those quads fill it exactly.
        presentParams.BackBufferWidth = ScreenWidth
        presentParams.BackBufferHeight = ScreenHeight
        presentParams.BackBufferCount = 1

        'One problem with D3D in widescreen mode. if the backbuffer resolution isnt significantly greater than the front buffer resolution... you get stretching in widescreen modes
        'So for now we set the backbuffer and frontbuffer resolution to be the same and hope this stretching problem doesnt occur
        presentParams.BackBufferFormat = Microsoft.DirectX.Direct3D.Manager.Adapters(0).CurrentDisplayMode.Format

        ' Creation can throw DirectXException; Initialize logs and rethrows it, so in that case no
        ' handlers are attached and m_device stays unset.
        m_device = New Microsoft.DirectX.Direct3D.Device(nAdapter, Microsoft.DirectX.Direct3D.DeviceType.Hardware, Handle, CreateFlags, New Microsoft.DirectX.Direct3D.PresentParameters() {presentParams})

        ' The fixed render states go in before anything is drawn; AttemptRetrieveDevice runs
        ' SetUpDevice again after a successful Reset.
        SetUpDevice()
        ' The lost and reset handlers keep the fonts in step with the device. The resizing handler
        ' keeps the device from resetting itself when the window changes size.
        AddHandler m_device.DeviceLost, AddressOf Me.OnDeviceLost
        AddHandler m_device.DeviceReset, AddressOf Me.OnDeviceReset
        AddHandler m_device.Disposing, AddressOf Me.OnDeviceDisposing
        AddHandler m_device.DeviceResizing, AddressOf Me.OnCancelResizing

        ' call Sub OnDeviceReset ..
        Me.OnDeviceReset(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Windowed setup uses the same flag choice and handlers as ConfigureDevice. It leaves
    ''' back-buffer width, height and format unset, so Direct3D takes them from the window's client
    ''' area and the current display mode.
    ''' </summary>
    Private Sub ConfigureDeviceWindowed(ByRef Handle As IntPtr)
        ' Configure Direct3d..
        Dim nAdapter As Integer
        Dim DevCaps As Microsoft.DirectX.Direct3D.Caps
        Dim CreateFlags As Microsoft.DirectX.Direct3D.CreateFlags

        ' Retrieve the default adapter
        nAdapter = Microsoft.DirectX.Direct3D.Manager.Adapters.Default.Adapter

        ' get the available devices caps of this adapter ..
        DevCaps = Microsoft.DirectX.Direct3D.Manager.GetDeviceCaps(nAdapter, Microsoft.DirectX.Direct3D.DeviceType.Hardware)

        ' get the supported CreateFlags, prefer Hard-Ware-Processing ..
        If DevCaps.DeviceCaps.SupportsHardwareTransformAndLight = True Then
            ' Same hardware-first choice as the full-screen path.
            CreateFlags = Microsoft.DirectX.Direct3D.CreateFlags.HardwareVertexProcessing
        Else
            CreateFlags = Microsoft.DirectX.Direct3D.CreateFlags.SoftwareVertexProcessing
        End If

        If DevCaps.DeviceCaps.SupportsPureDevice AndAlso CreateFlags = Microsoft.DirectX.Direct3D.CreateFlags.HardwareVertexProcessing Then
            CreateFlags = CreateFlags Or Microsoft.DirectX.Direct3D.CreateFlags.PureDevice
        End If

        ' Set-Up PresentParams
        presentParams.SwapEffect = Microsoft.DirectX.Direct3D.SwapEffect.Flip
        ' Default presentation interval in windowed mode still waits for the retrace, like One,
        ' but leaves the choice to the runtime.
        presentParams.PresentationInterval = Microsoft.DirectX.Direct3D.PresentInterval.Default
        ' Windowed mode shares the desktop, so the device can be lost when another application
        ' takes the display, which leads to OnDeviceLost.
        presentParams.Windowed = True

        m_device = New Microsoft.DirectX.Direct3D.Device(nAdapter, Microsoft.DirectX.Direct3D.DeviceType.Hardware, Handle, CreateFlags, New Microsoft.DirectX.Direct3D.PresentParameters() {presentParams})

        ' setup the device ..
        SetUpDevice()
        AddHandler m_device.DeviceLost, AddressOf Me.OnDeviceLost
        AddHandler m_device.DeviceReset, AddressOf Me.OnDeviceReset
        AddHandler m_device.Disposing, AddressOf Me.OnDeviceDisposing
        AddHandler m_device.DeviceResizing, AddressOf Me.OnCancelResizing
        ' call Sub OnDeviceReset ..
        Me.OnDeviceReset(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Sets the states no draw method changes: the blend formula, no culling, how texture and
    ''' vertex alpha combine, clamped texture addressing and linear filtering. Draw methods toggle
    ''' AlphaBlendEnable and set point size, texture and vertex format, but never these.
    ''' </summary>
    Private Sub SetUpDevice()
        'Set up Render States, these just dont change
        m_device.RenderState.SourceBlend = Microsoft.DirectX.Direct3D.Blend.SourceAlpha
        ' With AlphaBlendEnable on, the result is source × alpha + destination × (1 − alpha); an
        ' alpha of 0.25 keeps 75% of what was already on the screen.
        m_device.RenderState.DestinationBlend = Microsoft.DirectX.Direct3D.Blend.InvSourceAlpha

        'Dont cull either side
        m_device.RenderState.CullMode = Microsoft.DirectX.Direct3D.Cull.None

        'This is to counter blend subtraction with background colour.
        m_device.TextureState(0).AlphaArgument1 = Microsoft.DirectX.Direct3D.TextureArgument.Diffuse
        m_device.TextureState(0).AlphaArgument2 = Microsoft.DirectX.Direct3D.TextureArgument.TextureColor
        ' Modulate multiplies vertex alpha by texel alpha. The Fade methods rely on this: vertex
        ' alpha 128 over a fully opaque texel gives about 0.5 coverage.
        m_device.TextureState(0).AlphaOperation = Microsoft.DirectX.Direct3D.TextureOperation.Modulate

        'This line sets the U texture coordinate to be clamped
        m_device.SetSamplerState(0, Microsoft.DirectX.Direct3D.SamplerStageStates.AddressU, Microsoft.DirectX.Direct3D.TextureAddress.Clamp)

        'This line sets the V texture coordinate to be clamped
        m_device.SetSamplerState(0, Microsoft.DirectX.Direct3D.SamplerStageStates.AddressV, Microsoft.DirectX.Direct3D.TextureAddress.Clamp)

        'Set Minification filter to linear
        m_device.SamplerState(0).MinFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear

        'Set Magnification filter to linear
        m_device.SamplerState(0).MagFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear

    End Sub

    ''' <summary>
    ''' Tries to bring a lost device back. CheckCooperativeLevel reports the device state through
    ''' Retval, and Reset is attempted only when the device says it is ready to be reset or already
    ''' fine. Any other result, such as still lost, leaves LostDevice unchanged so the caller can
    ''' try again later.
    ''' </summary>
    Public Sub AttemptRetrieveDevice()

        Dim Retval As Integer
        Dim Result As Microsoft.DirectX.Direct3D.ResultCode = 0

        ' The result code comes back as an Integer in Retval and is then converted to the
        ' ResultCode enumeration for the comparisons below.
        m_device.CheckCooperativeLevel(Retval)

        Result = Retval

        If Result = Microsoft.DirectX.Direct3D.ResultCode.DeviceNotReset Or Result = Microsoft.DirectX.Direct3D.ResultCode.Success Then

            ' Reset reuses the stored presentParams, so the back buffer after recovery has the
            ' same size, format and swap setup as at creation.
            m_device.Reset(New Microsoft.DirectX.Direct3D.PresentParameters() {presentParams})
            ' The level is checked again after Reset; LostDevice is cleared and states rebuilt
            ' only if this second check reports Success.
            m_device.CheckCooperativeLevel(Retval)
            Result = Retval

            If Result = Microsoft.DirectX.Direct3D.ResultCode.Success Then

                ' This is the only place LostDevice is cleared. Reset returns
                ' render and sampler states to their defaults, so SetUpDevice has to run again
                ' before drawing.
                LostDevice = False
                SetUpDevice()

            End If

        End If

        'I AM EXTREMELY UNHAPPY ABOUT THIS SINGLE LINE, ITS HACKY AND A MAJOR SIGN OF A BAD ENGINE
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Runs on the device's DeviceReset event and once directly at the end of each Configure
    ''' method. The direct call comes before Initialize creates the fonts, which is why each font is
    ''' checked for Nothing.
    ''' </summary>
    Private Sub OnDeviceReset(ByVal sender As Object, ByVal e As System.EventArgs)

        ' //* call the OnResetDevice members of all fonts ..
        If (small_font IsNot Nothing) Then
            small_font.OnResetDevice()
        End If

        If (medium_font IsNot Nothing) Then
            medium_font.OnResetDevice()
        End If

        If (large_font IsNot Nothing) Then
            large_font.OnResetDevice()
        End If

        Console.WriteLine("Device Reset")

    End Sub

    ''' <summary>
    ''' Sets LostDevice only after the fonts have let go of their device resources, so a later Reset
    ''' is not blocked by them. Fonts that are Nothing or already disposed are skipped.
    ''' </summary>
    Private Sub OnDeviceLost(ByVal sender As Object, ByVal e As System.EventArgs)
        ' //* call the OnLostDevice members of all fonts to release all resources within D3DPOOL_DEFAULT ..
        Console.WriteLine("Device Lost")
        If (small_font IsNot Nothing) AndAlso small_font.Disposed = False Then
            small_font.OnLostDevice()
        End If

        If (medium_font IsNot Nothing) AndAlso medium_font.Disposed = False Then
            medium_font.OnLostDevice()
        End If

        If (large_font IsNot Nothing) AndAlso large_font.Disposed = False Then
            large_font.OnLostDevice()
        End If

        LostDevice = True
    End Sub

    ''' <summary>
    ''' Forwards the device's Disposing event unchanged to subscribers of DeviceDisposing.
    ''' </summary>
    Private Sub OnDeviceDisposing(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent DeviceDisposing(sender, e)
    End Sub

    ''' <summary>
    ''' Setting Cancel keeps the device from resetting itself to the new window size, so the back
    ''' buffer and the screen-sized quads built from ScreenWidth and ScreenHeight stay matched.
    ''' </summary>
    Private Sub OnCancelResizing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Builds the two shared four-vertex arrays in triangle-strip order (top-left, top-right,
    ''' bottom-left, bottom-right), then the Line object. Initialize calls it only after the device
    ''' exists because Line is created on it.
    ''' </summary>
    Private Sub InitialiseRect()

        '/-------------------------------------------------------------------------
        '/ This is the BackGround rectangle
        '/ it is the only rectangle that does not use standard view projection

        'Set up BackDrop Sprite
        ReDim BackVert(3)

        ' Rhw 1 on transformed vertices means X and Y are used directly as pixel positions and
        ' skip the world, view and projection transforms.
        BackVert(0).X = 0
        BackVert(0).Y = 0
        BackVert(0).Tu = 0
        BackVert(0).Tv = 0

        BackVert(0).Rhw = 1

        ' BackVert's size is fixed here from ScreenWidth and ScreenHeight, so DrawBackground
        ' covers the screen size known at initialisation and does not follow later changes.
        BackVert(1).X = ScreenWidth
        BackVert(1).Y = 0
        BackVert(1).Tu = 1
        BackVert(1).Tv = 0

        BackVert(1).Rhw = 1

        BackVert(2).X = 0
        BackVert(2).Y = ScreenHeight
        BackVert(2).Tu = 0
        BackVert(2).Tv = 1

        BackVert(2).Rhw = 1

        BackVert(3).X = ScreenWidth
        BackVert(3).Y = ScreenHeight
        BackVert(3).Tu = 1
        BackVert(3).Tv = 1

        BackVert(3).Rhw = 1

        '//-------------------------------------------------------------------
        '//-------------------------------------------------------------------
        '// rectangle triangles draw
        '//-------------------------------------------------------------------
        '//-------------------------------------------------------------------

        ReDim boxvert(3)

        ' boxvert gets only texture coordinates and Rhw here. Each method that uses it writes the
        ' four positions and keeps these full 0..1 texture coordinates, so those methods depend on
        ' Initialize having run.
        boxvert(0).Tu = 0
        boxvert(0).Tv = 0

        boxvert(0).Rhw = 1

        boxvert(1).Tu = 1
        boxvert(1).Tv = 0

        boxvert(1).Rhw = 1

        boxvert(2).Tu = 0
        boxvert(2).Tv = 1

        boxvert(2).Rhw = 1

        boxvert(3).Tu = 1
        boxvert(3).Tv = 1

        boxvert(3).Rhw = 1

        ' Created last because it needs the device; the outline methods all share this one object
        ' and its Width setting.
        D3DLine = New Microsoft.DirectX.Direct3D.Line(m_device)

    End Sub

    ''' <summary>
    ''' Clears only the colour target; the depth value 1.0 and stencil 0 are passed but unused
    ''' because only ClearFlags.Target is set.
    ''' </summary>
    Public Sub ClearScene(ByVal col As System.Drawing.Color)
        m_device.Clear(Microsoft.DirectX.Direct3D.ClearFlags.Target, col, 1.0F, 0)
    End Sub

    ''' <summary>
    ''' BeginScene and EndScene bracket all drawing for a frame; PresentScene then shows the back
    ''' buffer through the swap effect chosen at creation.
    ''' </summary>
    Public Sub BeginScene()
        m_device.BeginScene()
    End Sub

    Public Sub EndScene()
        m_device.EndScene()
    End Sub

    Public Sub PresentScene()
        m_device.Present()
    End Sub

    ''' <summary>
    ''' Exposes the device itself to callers that draw directly; render states they change carry
    ''' over into later calls here, apart from those each draw method sets for itself.
    ''' </summary>
    Public ReadOnly Property Device() As Microsoft.DirectX.Direct3D.Device
        Get
            Return m_device
        End Get
    End Property

    ''' <summary>
    ''' True from the DeviceLost event until AttemptRetrieveDevice resets successfully; callers can
    ''' test it to skip drawing and call AttemptRetrieveDevice instead.
    ''' </summary>
    Public ReadOnly Property bLostDevice() As Boolean
        Get
            Return LostDevice
        End Get
    End Property

    '################################  Font Drawing ##############################################

    Public Sub DrawText(ByVal Text As String, ByVal size As FontSize_Enum, ByVal Px As Integer, ByVal Py As Integer, ByVal color As Color)
        ' The enum picks the font and Px, Py give the text's top-left position in pixels. A size
        ' outside the three names draws nothing.
        If size = FontSize_Enum.Small Then
            small_font.DrawText(TextSprite, Text, Px, Py, color)
        ElseIf size = FontSize_Enum.Medium Then
            medium_font.DrawText(TextSprite, Text, Px, Py, color)
        ElseIf size = FontSize_Enum.Large Then
            large_font.DrawText(TextSprite, Text, Px, Py, color)
        End If
    End Sub

    ''' <summary>
    ''' Same as the integer overload but takes a Vector2D. CInt rounds each coordinate with halves
    ''' going to the nearest even number, so 10.5 draws at 10 and 11.5 at 12.
    ''' </summary>
    Public Sub DrawText(ByVal Text As String, ByVal size As FontSize_Enum, ByRef P As Vector2D, ByVal color As Color)
        If size = FontSize_Enum.Small Then
            small_font.DrawText(TextSprite, Text, CInt(P.X), CInt(P.Y), color)
        ElseIf size = FontSize_Enum.Medium Then
            medium_font.DrawText(TextSprite, Text, CInt(P.X), CInt(P.Y), color)
        ElseIf size = FontSize_Enum.Large Then
            large_font.DrawText(TextSprite, Text, CInt(P.X), CInt(P.Y), color)
        End If
    End Sub

    ''' <summary>
    ''' Renders outlined text into a new render-target texture and returns it, with its size in
    ''' width and height. The caller owns the texture. It lives in the default pool, which has to be
    ''' released before a device Reset can succeed.
    ''' </summary>
    Public Function DrawTextBorderToTexture(ByVal Text As String, ByVal size As FontSize_Enum, ByRef rect As Rectangle, ByVal textcolor As Color, ByVal BorderWidth As Integer, ByVal bordercolor As Color, ByRef width As Integer, ByRef height As Integer) As Microsoft.DirectX.Direct3D.Texture

        Dim backbuffer As Microsoft.DirectX.Direct3D.Surface
        Dim FontSize As Integer
        Dim n As Integer
        Dim RenderToSurf As Microsoft.DirectX.Direct3D.RenderToSurface
        Dim TextSurface As Microsoft.DirectX.Direct3D.Surface
        Dim output As Microsoft.DirectX.Direct3D.Texture

        Dim w As Integer
        Dim h As Integer
        Dim theta As Integer

        Dim ox As Single
        Dim oy As Single

        Try

            ' A size outside the enum throws here, and the Catch below wraps that exception like
            ' any other failure.
            If size = FontSize_Enum.Small Then
                dxf = small_font
                FontSize = smallfont_size
            ElseIf size = FontSize_Enum.Medium Then
                dxf = medium_font
                FontSize = mediumfont_size
            ElseIf size = FontSize_Enum.Large Then
                dxf = large_font
                FontSize = largefont_size
            Else
                Throw New Exception("DrawTextToTexture Failed : Invalid font size")
            End If


            'Dimensions of our surface
            '
            w = FontSize * Text.Length + BorderWidth * 4
            ' The width allows one full FontSize per character plus two BorderWidth margins on
            ' each side. Medium at 48 pixels, the text "Hi" and BorderWidth 2 give 48 × 2 + 8 =
            ' 104 by 48 + 8 = 56.
            h = FontSize + BorderWidth * 4

            'Render call
            '
            m_device.RenderState.AlphaBlendEnable = False
            ' Blending is switched off so the glyphs are written straight into the cleared
            ' surface. It stays off after the call, so later draws that want blending must turn it
            ' on again, as the shape methods do.
            RenderToSurf = New Microsoft.DirectX.Direct3D.RenderToSurface(m_device, w, h, Microsoft.DirectX.Direct3D.Format.A8R8G8B8, False, Microsoft.DirectX.Direct3D.DepthFormat.D16)
            ' A single-level A8R8G8B8 render target of exactly w by h, so it has an alpha channel
            ' that can keep the transparent clear around the glyphs.
            output = New Microsoft.DirectX.Direct3D.Texture(Device, w, h, 1, Microsoft.DirectX.Direct3D.Usage.RenderTarget, Microsoft.DirectX.Direct3D.Format.A8R8G8B8, Microsoft.DirectX.Direct3D.Pool.Default)

            ' The level 0 surface is what gets drawn into; it is disposed after use, while the
            ' texture that owns it is returned.
            TextSurface = output.GetSurfaceLevel(0)

            ' The current target is saved and put back later; without that, the rest of the frame
            ' would keep drawing into this texture.
            backbuffer = m_device.GetRenderTarget(0)
            m_device.SetRenderTarget(0, TextSurface)

            'Render text to the texture surface
            RenderToSurf.BeginScene(TextSurface)
            ' Clearing to Color.Transparent leaves alpha 0 wherever no glyph lands, so only the
            ' text and border show when the texture is later drawn with blending on.
            Device.Clear(Microsoft.DirectX.Direct3D.ClearFlags.Target, Color.Transparent, 0, 0)

            'Draw the border by offsetting the text in every direction
            For n = 0 To BorderWidth Step 1
                ' For each ring n from 0 to BorderWidth, the text is drawn at 360 one-degree
                ' offsets of radius n taken from CosTables and SinTables. BorderWidth 2 means 3 ×
                ' 360 = 1080 DrawText calls before the main text.
                For theta = 0 To 359 Step 1

                    ox = n * CosTables(theta)
                    oy = n * SinTables(theta)

                    ' Offsets are subtracted from rect's corner. Center with VerticalCenter then
                    ' centres the text inside a w by h box starting there, so every copy is the
                    ' main text shifted by at most n pixels.
                    dxf.DrawText(TextSprite, Text, New Rectangle(rect.Left - CInt(ox), rect.Top - CInt(oy), w, h), Microsoft.DirectX.Direct3D.DrawTextFormat.Center Or Microsoft.DirectX.Direct3D.DrawTextFormat.VerticalCenter, bordercolor)

                Next
            Next

            ' Drawn last and unshifted, so the text colour sits on top of all the border copies.
            dxf.DrawText(TextSprite, Text, New Rectangle(rect.X, rect.Y, w, h), Microsoft.DirectX.Direct3D.DrawTextFormat.Center Or Microsoft.DirectX.Direct3D.DrawTextFormat.VerticalCenter, textcolor)

            RenderToSurf.EndScene(Microsoft.DirectX.Direct3D.Filter.None)

            ' The saved target goes back before the temporary objects are disposed; the saved
            ' surface object is then disposed once it is back in place.
            m_device.SetRenderTarget(0, backbuffer)
            RenderToSurf.Dispose()
            TextSurface.Dispose()
            backbuffer.Dispose()

            DrawTextBorderToTexture = output
            width = w
            height = h

        Catch ex As Exception

            ' Any failure, including the invalid size, becomes a plain Exception whose message
            ' includes the original exception's text; the original is not attached as
            ' InnerException.
            Throw New Exception(String.Format("Grafix.DrawTextBorderToTexture Error : {0}", ex))

        End Try

    End Function

    ''' <summary>
    ''' Same render-to-texture steps as DrawTextBorderToTexture, but the size comes from
    ''' FR.GetStringDimensions and FR.Renderfont does the drawing. The Direct3D font chosen into dxf
    ''' is not drawn with here.
    ''' </summary>
    Public Function DrawFontToTexture(ByVal Text As String, ByVal size As FontSize_Enum, ByRef FR As FontRenderer, ByRef width As Integer, ByRef height As Integer) As Microsoft.DirectX.Direct3D.Texture

        Dim backbuffer As Microsoft.DirectX.Direct3D.Surface
        Dim FontSize As Integer
        Dim RenderToSurf As Microsoft.DirectX.Direct3D.RenderToSurface
        Dim TextSurface As Microsoft.DirectX.Direct3D.Surface
        Dim output As Microsoft.DirectX.Direct3D.Texture

        Dim w As Integer
        Dim h As Integer

        Try

            If size = FontSize_Enum.Small Then
                dxf = small_font
                FontSize = smallfont_size
            ElseIf size = FontSize_Enum.Medium Then
                dxf = medium_font
                FontSize = mediumfont_size
            ElseIf size = FontSize_Enum.Large Then
                dxf = large_font
                FontSize = largefont_size
            Else
                Throw New Exception("DrawTextToTexture Failed : Invalid font size")
            End If

            ' The nominal size is doubled before both measuring and rendering, so Small at 11
            ' pixels asks FontRenderer for 22.
            FontSize *= 2
            ' w and h come back ByRef. They set the texture size and are also what the caller
            ' receives as width and height.
            FR.GetStringDimensions(Text, FontSize, w, h)

            'Render call
            '
            m_device.RenderState.AlphaBlendEnable = False
            RenderToSurf = New Microsoft.DirectX.Direct3D.RenderToSurface(m_device, w, h, Microsoft.DirectX.Direct3D.Format.A8R8G8B8, False, Microsoft.DirectX.Direct3D.DepthFormat.D16)
            output = New Microsoft.DirectX.Direct3D.Texture(Device, w, h, 1, Microsoft.DirectX.Direct3D.Usage.RenderTarget, Microsoft.DirectX.Direct3D.Format.A8R8G8B8, Microsoft.DirectX.Direct3D.Pool.Default)

            TextSurface = output.GetSurfaceLevel(0)

            backbuffer = m_device.GetRenderTarget(0)
            m_device.SetRenderTarget(0, TextSurface)

            'Render text to the texture surface
            RenderToSurf.BeginScene(TextSurface)
            Device.Clear(Microsoft.DirectX.Direct3D.ClearFlags.Target, Color.Transparent, 0, 0)

            ' The text starts at the surface origin, Vector2D.Zero, which the measured w by h is
            ' meant to contain.
            FR.Renderfont(Text, Vector2D.Zero, FontSize)

            RenderToSurf.EndScene(Microsoft.DirectX.Direct3D.Filter.None)

            m_device.SetRenderTarget(0, backbuffer)
            RenderToSurf.Dispose()
            TextSurface.Dispose()
            backbuffer.Dispose()

            DrawFontToTexture = output
            width = w
            height = h

        Catch ex As Exception

            ' The message uses the same prefix as DrawTextBorderToTexture, so the two methods'
            ' failures read alike.
            Throw New Exception(String.Format("Grafix.DrawTextBorderToTexture Error : {0}", ex))

        End Try

    End Function

    '################################  Line Drawing ##############################################

    Public Sub DrawLine(ByRef P1 As Vector2D, ByRef P2 As Vector2D, ByVal thickness As Single, ByVal color As Drawing.Color)
        'Variables!
        Dim line(1) As Microsoft.DirectX.Vector2

        ' The endpoints are copied into the Vector2 form the Line object takes; Line draws them
        ' directly as screen pixels.
        line(0).X = P1.X
        line(0).Y = P1.Y

        line(1).X = P2.X
        line(1).Y = P2.Y

        'Set this to false to draw single color lines!
        m_device.RenderState.AlphaBlendEnable = False

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)
        ' Width belongs to the single shared Line object, so each call sets its own thickness
        ' before drawing.
        D3DLine.Width = thickness

        D3DLine.Draw(line, color)
    End Sub

    ''' <summary>
    ''' Draws from P1 a line of length pixels in the direction angle, given in whole degrees, using
    ''' the CosTables and SinTables lookups instead of trigonometry calls.
    ''' </summary>
    Public Sub DrawLine(ByRef P1 As Vector2D, ByVal angle As Integer, ByVal length As Integer, ByVal thickness As Single, ByVal color As Drawing.Color)
        'Variables!
        Dim intangle As Integer
        Dim line(1) As Microsoft.DirectX.Vector2

        intangle = angle
        ' Wraps the angle into 0..359 so it can index the tables: -30 becomes 330, and 725 becomes
        ' 365 and then 5.
        While intangle > 359 Or intangle < 0
            If intangle >= 360 Then
                intangle -= 360
            ElseIf intangle <= 0 Then
                intangle += 360
            End If
        End While

        line(0).X = P1.X
        line(0).Y = P1.Y

        ' The end point is P1 plus length times the table entries for that angle. Y grows
        ' downwards in these pixel coordinates, so positive SinTables entries move the end point
        ' down the screen.
        line(1).X = P1.X + CosTables(intangle) * length
        line(1).Y = P1.Y + SinTables(intangle) * length

        'Set this to false to draw single color lines!
        m_device.RenderState.AlphaBlendEnable = False

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)
        D3DLine.Width = thickness

        D3DLine.Draw(line, color)

    End Sub

    '################################  Point Drawing ##############################################

    Public Sub DrawPoint(ByRef V As Vector2D, ByVal ptSize As Single, ByVal color As Drawing.Color)
        ' PointSize is a device render state, so it stays at this value for any later point
        ' drawing until something sets it again.
        m_device.RenderState.PointSize = ptSize
        m_device.RenderState.AlphaBlendEnable = False
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored.Format

        Dim vec As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored
        vec.X = V.X
        vec.Y = V.Y
        vec.Color = color.ToArgb
        ' Rhw 1 marks the vertex as already in pixel coordinates, as with every vertex built in
        ' this class.
        vec.Rhw = 1

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)

        ' One point primitive drawn straight from the managed vertex, without creating a vertex
        ' buffer.
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.PointList, 1, vec)

    End Sub

    Public Sub DrawPoints(ByRef V() As Vector2D, ByVal ptSize As Single, ByVal color As Drawing.Color)
        m_device.RenderState.PointSize = ptSize
        m_device.RenderState.AlphaBlendEnable = False
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored.Format

        ' One vertex per input point, all with the same colour, so the whole set goes to the
        ' device in a single PointList call.
        Dim vec(V.Length - 1) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored
        For n As Integer = 0 To V.Length - 1
            vec(n).X = V(n).X
            vec(n).Y = V(n).Y
            vec(n).Color = color.ToArgb
            vec(n).Rhw = 1
        Next

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.PointList, vec.Length, vec)

    End Sub

    '################################  Box Drawing (Line) ##############################################

    Public Sub DrawBoxLine(ByRef P1 As Vector2D, ByRef P2 As Vector2D, ByVal Height As Single, ByVal thickness As Single, ByVal color As Drawing.Color)
        ' Draws the outline of a rectangle with one edge from P1 to P2 and the opposite edge
        ' offset by Height at right angles to it.
        Dim angle As Integer
        Dim teta As Single
        Dim Width As Single
        Dim line(4) As Microsoft.DirectX.Vector2

        Width = CSng(Math.Sqrt(((P2.X - P1.X) ^ 2) + ((P2.Y - P1.Y) ^ 2)))
        ' Atan of the slope gives -90 to 90 degrees, so the angle follows the line's slope but not
        ' which end is P1; the result, in degrees, is the table index below.
        teta = CSng(Math.Atan((P2.Y - P1.Y) / (P2.X - P1.X)))

        angle = NormaliseAngleDegrees(RadiansToDegrees(teta))

        'Draw the Sucker!      
        'Remember Line Corners for the Triangles    
        'We draw colored lines
        line(0).X = P1.X
        line(0).Y = P1.Y
        line(1).X = P2.X
        line(1).Y = P2.Y
        ' Corners 2 and 3 move P2 and P1 by Height along (-SinTables, CosTables). That vector is
        ' at right angles to (CosTables, SinTables), so the far edge runs parallel to P1–P2.
        line(2).X = P2.X + (-Height * SinTables(angle))
        line(2).Y = P2.Y + (Height * CosTables(angle))
        line(3).X = P1.X + (-Height * SinTables(angle))
        line(3).Y = P1.Y + (Height * CosTables(angle))
        ' Repeating the first corner closes the outline, since Line draws an open polyline through
        ' the points in order.
        line(4).X = P1.X
        line(4).Y = P1.Y

        'Set this to false to draw single color lines!
        m_device.RenderState.AlphaBlendEnable = False

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)
        D3DLine.Width = thickness

        D3DLine.Draw(line, color)

    End Sub

    ''' <summary>
    ''' Axis-aligned outline with P1 and P2 as opposite corners; the points go round the perimeter
    ''' and back to P1, in either corner order.
    ''' </summary>
    Public Sub DrawBox(ByRef P1 As Vector2D, ByRef P2 As Vector2D, ByVal thickness As Single, ByVal color As Drawing.Color)
        Dim line(4) As Microsoft.DirectX.Vector2
        line(0).X = P1.X
        line(0).Y = P1.Y
        line(1).X = P2.X
        line(1).Y = P1.Y
        line(2).X = P2.X
        line(2).Y = P2.Y
        line(3).X = P1.X
        line(3).Y = P2.Y
        line(4).X = P1.X
        line(4).Y = P1.Y

        'Set this to false to draw single color lines!
        m_device.RenderState.AlphaBlendEnable = False

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)
        D3DLine.Width = thickness

        D3DLine.Draw(line, color)
    End Sub

    ''' <summary>
    ''' Same outline from a corner, width and height; negative sizes draw the box on the other side
    ''' of P1.
    ''' </summary>
    Public Sub DrawBox(ByRef P1 As Vector2D, ByVal Width As Integer, ByVal Height As Integer, ByVal thickness As Single, ByVal color As Drawing.Color)
        Dim line(4) As Microsoft.DirectX.Vector2
        line(0).X = P1.X
        line(0).Y = P1.Y
        line(1).X = P1.X + Width
        line(1).Y = P1.Y
        line(2).X = P1.X + Width
        line(2).Y = P1.Y + Height
        line(3).X = P1.X
        line(3).Y = P1.Y + Height
        line(4).X = P1.X
        line(4).Y = P1.Y

        'Set this to false to draw single color lines!
        m_device.RenderState.AlphaBlendEnable = False

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)
        D3DLine.Width = thickness

        D3DLine.Draw(line, color)
    End Sub

    ''' <summary>
    ''' Outline of a rectangle centred on P and rotated by angle. Here the angle is in radians,
    ''' unlike the integer-degree overloads.
    ''' </summary>
    Public Sub DrawBox(ByRef P As Vector2D, ByVal angle As Single, ByVal Width As Single, ByVal Height As Single, ByVal thickness As Single, ByVal color As Drawing.Color)
        Dim w As Single
        Dim h As Single
        Dim line(4) As Microsoft.DirectX.Vector2
        Dim intangle As Integer
        Dim index As Integer

        w = CSng(0.5 * Width)
        h = CSng(0.5 * Height)

        ' CInt on NaN would throw, so NaN is drawn as no rotation.
        If Single.IsNaN(angle) Then
            intangle = 0
        Else
            ' Radians to whole degrees, rounded: π/2 gives 90; -0.5 rad gives -28.65, rounded to
            ' -29, which the loop below turns into 331.
            intangle = CInt((angle * 180) / Math.PI)
        End If
        While intangle > 359
            intangle -= 360
        End While

        While intangle < 0
            intangle += 360
        End While

        'Draw the Sucker!      
        'Remember Line Corners for the Triangles            
        line(0).X = ((-w * CosTables(intangle)) - (-h * SinTables(intangle)))
        ' Each corner (±w, ±h) becomes (x·C − y·S, x·S + y·C) with the table entries. The order
        ' (-w,-h), (w,-h), (w,h), (-w,h), (-w,-h) walks the perimeter and closes it.
        line(0).Y = ((-w * SinTables(intangle)) + (-h * CosTables(intangle)))
        line(1).X = ((w * CosTables(intangle)) - (-h * SinTables(intangle)))
        line(1).Y = ((w * SinTables(intangle)) + (-h * CosTables(intangle)))
        line(2).X = ((w * CosTables(intangle)) - (h * SinTables(intangle)))
        line(2).Y = ((w * SinTables(intangle)) + (h * CosTables(intangle)))
        line(3).X = ((-w * CosTables(intangle)) - (h * SinTables(intangle)))
        line(3).Y = ((-w * SinTables(intangle)) + (h * CosTables(intangle)))
        line(4).X = ((-w * CosTables(intangle)) - (-h * SinTables(intangle)))
        line(4).Y = ((-w * SinTables(intangle)) + (-h * CosTables(intangle)))

        ' Moves the rotated corners from the origin to the centre P.
        index = 0
        line(index).X = line(index).X + P.X
        line(index).Y = line(index).Y + P.Y
        index = 1
        line(index).X = line(index).X + P.X
        line(index).Y = line(index).Y + P.Y
        index = 2
        line(index).X = line(index).X + P.X
        line(index).Y = line(index).Y + P.Y
        index = 3
        line(index).X = line(index).X + P.X
        line(index).Y = line(index).Y + P.Y
        index = 4
        line(index).X = line(index).X + P.X
        line(index).Y = line(index).Y + P.Y

        'Set this to false to draw single color lines!
        m_device.RenderState.AlphaBlendEnable = False

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)
        D3DLine.Width = thickness

        D3DLine.Draw(line, color)

    End Sub

    ''' <summary>
    ''' Each pass lets path.AddObject fill the five-point array and draws it. The loop ends only
    ''' when path.Complete turns True, so the path has to reach that state.
    ''' </summary>
    Public Sub DrawBoxPath(ByRef path As StraightPath, ByVal thickness As Single, ByVal color As Drawing.Color)
        Dim line(4) As Microsoft.DirectX.Vector2

        'Set this to false to draw single color lines!
        m_device.RenderState.AlphaBlendEnable = False

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)
        D3DLine.Width = thickness

        While Not path.Complete
            path.AddObject(line)
            D3DLine.Draw(line, color)
        End While

    End Sub

    ''' <summary>
    ''' Draws the outline that path.TransformObject writes for each n from 0 through PointCount
    ''' inclusive, reusing one array and one line width for all of them.
    ''' </summary>
    Public Sub DrawBoxPath(ByRef path As CustomPath, ByVal thickness As Single, ByVal color As Drawing.Color)
        Dim line(4) As Microsoft.DirectX.Vector2

        'Set this to false to draw single color lines!
        m_device.RenderState.AlphaBlendEnable = False

        'Set Device to NO Texture
        m_device.SetTexture(0, Nothing)
        D3DLine.Width = thickness

        For n As Integer = 0 To path.PointCount

            path.TransformObject(n, line)

            D3DLine.Draw(line, color)

        Next

    End Sub

    '################################  Textured Colored Box Drawing ##############################################

    Public Sub DrawColoredTexturedBox(ByRef P As Vector2D, ByVal Width As Single, ByVal Height As Single, ByVal tex As Integer, ByVal AlphaBlend As Boolean, ByVal color As Drawing.Color)
        ' Axis-aligned textured quad tinted by vertex colour. The array holds 31 entries, but only
        ' the first four are filled and the two-triangle strip reads only those four.
        Dim vert(30) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured

        vert(0).X = P.X
        vert(0).Y = P.Y
        vert(0).Tu = 0
        vert(0).Tv = 0
        vert(0).Color = color.ToArgb

        vert(1).X = P.X + Width
        vert(1).Y = P.Y
        vert(1).Tu = 1
        vert(1).Tv = 0
        vert(1).Color = color.ToArgb

        vert(2).X = P.X
        vert(2).Y = P.Y + Height
        vert(2).Tu = 0
        vert(2).Tv = 1
        vert(2).Color = color.ToArgb

        vert(3).X = P.X + Width
        vert(3).Y = P.Y + Height
        vert(3).Tu = 1
        vert(3).Tv = 1
        vert(3).Color = color.ToArgb

        vert(0).Rhw = 1
        vert(1).Rhw = 1
        vert(2).Rhw = 1
        vert(3).Rhw = 1

        'Set Texture
        Device.SetTexture(0, TMan.GetTexture(tex))

        ' The vertex format must match the array type given to DrawUserPrimitives, here position,
        ' colour and texture coordinates.
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured.Format

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = AlphaBlend

        ' Four strip vertices make two triangles, (0,1,2) and (1,2,3), which together cover the
        ' rectangle; CullMode None in SetUpDevice lets both show whatever their winding.
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, vert)

    End Sub

    '################################  Textured Box Drawing ##############################################

    Public Sub DrawTexturedBox(ByRef P As Vector2D, ByVal Width As Single, ByVal Height As Single, ByVal tex As Integer, ByVal AlphaBlend As Boolean)

        ' Writes only positions into the shared boxvert; its texture coordinates are the full 0..1
        ' set from InitialiseRect, so the whole texture is stretched over the box.
        boxvert(0).X = P.X
        boxvert(0).Y = P.Y

        boxvert(1).X = P.X + Width
        boxvert(1).Y = P.Y

        boxvert(2).X = P.X
        boxvert(2).Y = P.Y + Height

        boxvert(3).X = P.X + Width
        boxvert(3).Y = P.Y + Height

        'Set Texture
        Device.SetTexture(0, TMan.GetTexture(tex))

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = AlphaBlend
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, boxvert)

    End Sub

    ''' <summary>
    ''' Axis-aligned quad showing only the texture area from t1 (top-left UV) to t2 (bottom-right
    ''' UV). t1 (0,0) and t2 (0.5,0.5) show the top-left quarter; values past 1 repeat the edge
    ''' texels because addressing is clamped.
    ''' </summary>
    Public Sub DrawTexturedBox(ByRef P As Vector2D, ByVal Width As Single, ByVal Height As Single, ByVal t1 As Vector2D, ByVal t2 As Vector2D, ByVal tex As Integer, ByVal AlphaBlend As Boolean)
        ' A local array is used, so boxvert's shared full-texture coordinates are left as they are
        ' for the other methods.
        Dim Tri(3) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured

        Tri(0).X = P.X
        Tri(0).Y = P.Y

        Tri(0).Tu = t1.X
        Tri(0).Tv = t1.Y

        Tri(1).X = P.X + Width
        Tri(1).Y = P.Y

        Tri(1).Tu = t2.X
        Tri(1).Tv = t1.Y

        Tri(2).X = P.X
        Tri(2).Y = P.Y + Height

        Tri(2).Tu = t1.X
        Tri(2).Tv = t2.Y

        Tri(3).X = P.X + Width
        Tri(3).Y = P.Y + Height

        Tri(3).Tu = t2.X
        Tri(3).Tv = t2.Y

        Tri(0).Rhw = 1
        Tri(1).Rhw = 1
        Tri(2).Rhw = 1
        Tri(3).Rhw = 1

        'Set Texture
        Device.SetTexture(0, TMan.GetTexture(tex))

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = AlphaBlend
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, Tri)

    End Sub

    ''' <summary>
    ''' Rotated quad centred on P, with angle in whole degrees and the texture area running from t1
    ''' to t2.
    ''' </summary>
    Public Sub DrawintTexturedBoxTextureCoord(ByRef P As Vector2D, ByVal angle As Integer, ByVal Width As Single, ByVal Height As Single, ByVal t1 As Vector2D, ByVal t2 As Vector2D, ByVal tex As Integer, ByVal alphablend As Boolean)
        Dim w As Single
        Dim h As Single
        Dim vertice(3) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured
        Dim index As Integer


        w = CSng(0.5 * Width)
        h = CSng(0.5 * Height)

        ' The normalised angle indexes CosTables and SinTables directly below.
        angle = NormaliseAngleDegrees(angle)


        ' Corners go in strip order (-w,-h), (w,-h), (-w,h), (w,h), not in the perimeter order of
        ' the outline methods, so the strip's two triangles cover the box.
        vertice(0).X = ((-w * CosTables(angle)) - (-h * SinTables(angle)))
        vertice(0).Y = ((-w * SinTables(angle)) + (-h * CosTables(angle)))
        vertice(1).X = ((w * CosTables(angle)) - (-h * SinTables(angle)))
        vertice(1).Y = ((w * SinTables(angle)) + (-h * CosTables(angle)))
        vertice(2).X = ((-w * CosTables(angle)) - (h * SinTables(angle)))
        vertice(2).Y = ((-w * SinTables(angle)) + (h * CosTables(angle)))
        vertice(3).X = ((w * CosTables(angle)) - (h * SinTables(angle)))
        vertice(3).Y = ((w * SinTables(angle)) + (h * CosTables(angle)))

        'Set back to original location!
        index = 0
        vertice(index).X = vertice(index).X + P.X
        vertice(index).Y = vertice(index).Y + P.Y
        index = 1
        vertice(index).X = vertice(index).X + P.X
        vertice(index).Y = vertice(index).Y + P.Y
        index = 2
        vertice(index).X = vertice(index).X + P.X
        vertice(index).Y = vertice(index).Y + P.Y
        index = 3
        vertice(index).X = vertice(index).X + P.X
        vertice(index).Y = vertice(index).Y + P.Y

        ' Texture coordinates follow the same corner order: t1 at the first corner, t2 at the
        ' last, and mixed components on the other two.
        vertice(0).Tu = t1.X
        vertice(0).Tv = t1.Y
        vertice(1).Tu = t2.X
        vertice(1).Tv = t1.Y
        vertice(2).Tu = t1.X
        vertice(2).Tv = t2.Y
        vertice(3).Tu = t2.X
        vertice(3).Tv = t2.Y

        vertice(0).Rhw = 1
        vertice(1).Rhw = 1
        vertice(2).Rhw = 1
        vertice(3).Rhw = 1

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = alphablend

        m_device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, vertice)

    End Sub

    ''' <summary>
    ''' Same as DrawintTexturedBoxTextureCoord plus a vertex colour. Through the alpha modulate from
    ''' SetUpDevice, col.A scales the texture's alpha.
    ''' </summary>
    Public Sub DrawintTexturedBoxTextureCoordColored(ByRef P As Vector2D, ByVal angle As Integer, ByVal Width As Single, ByVal Height As Single, ByVal t1 As Vector2D, ByVal t2 As Vector2D, ByVal tex As Integer, ByVal col As Color, ByVal alphablend As Boolean)
        Dim w As Single
        Dim h As Single
        Dim vertice(3) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured
        Dim index As Integer


        w = CSng(0.5 * Width)
        h = CSng(0.5 * Height)

        angle = NormaliseAngleDegrees(angle)


        vertice(0).X = ((-w * CosTables(angle)) - (-h * SinTables(angle)))
        vertice(0).Y = ((-w * SinTables(angle)) + (-h * CosTables(angle)))
        vertice(1).X = ((w * CosTables(angle)) - (-h * SinTables(angle)))
        vertice(1).Y = ((w * SinTables(angle)) + (-h * CosTables(angle)))
        vertice(2).X = ((-w * CosTables(angle)) - (h * SinTables(angle)))
        vertice(2).Y = ((-w * SinTables(angle)) + (h * CosTables(angle)))
        vertice(3).X = ((w * CosTables(angle)) - (h * SinTables(angle)))
        vertice(3).Y = ((w * SinTables(angle)) + (h * CosTables(angle)))

        'Set back to original location!
        index = 0
        vertice(index).X = vertice(index).X + P.X
        vertice(index).Y = vertice(index).Y + P.Y
        index = 1
        vertice(index).X = vertice(index).X + P.X
        vertice(index).Y = vertice(index).Y + P.Y
        index = 2
        vertice(index).X = vertice(index).X + P.X
        vertice(index).Y = vertice(index).Y + P.Y
        index = 3
        vertice(index).X = vertice(index).X + P.X
        vertice(index).Y = vertice(index).Y + P.Y

        vertice(0).Tu = t1.X
        vertice(0).Tv = t1.Y
        vertice(0).Color = col.ToArgb
        vertice(1).Tu = t2.X
        vertice(1).Tv = t1.Y
        vertice(1).Color = col.ToArgb
        vertice(2).Tu = t1.X
        vertice(2).Tv = t2.Y
        vertice(2).Color = col.ToArgb
        vertice(3).Tu = t2.X
        vertice(3).Tv = t2.Y
        vertice(3).Color = col.ToArgb

        vertice(0).Rhw = 1
        vertice(1).Rhw = 1
        vertice(2).Rhw = 1
        vertice(3).Rhw = 1

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = alphablend

        m_device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured.Format

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, vertice)

    End Sub

    ''' <summary>
    ''' Axis-aligned quad centred on P, using boxvert. Half sizes are rounded to whole pixels: Width
    ''' 25 gives 12.5, CInt makes 12, and the box is 24 wide.
    ''' </summary>
    Public Sub DrawTexturedBoxCentered(ByRef P As Vector2D, ByVal Width As Single, ByVal Height As Single, ByVal tex As Integer, ByVal AlphaBlend As Boolean)
        Dim w As Single
        Dim h As Single

        w = CInt(Width * 0.5)
        h = CInt(Height * 0.5)

        boxvert(0).X = P.X - w
        boxvert(0).Y = P.Y - h
        boxvert(1).X = P.X + w
        boxvert(1).Y = P.Y - h
        boxvert(2).X = P.X - w
        boxvert(2).Y = P.Y + h
        boxvert(3).X = P.X + w
        boxvert(3).Y = P.Y + h

        'Set Texture
        Device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = AlphaBlend

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, boxvert)

    End Sub

    ''' <summary>
    ''' Quad with P1 at the texture's top-left and P2 at its bottom-right. Swapping them mirrors the
    ''' texture, and with culling off it still draws.
    ''' </summary>
    Public Sub DrawTexturedBox(ByRef P1 As Vector2D, ByRef P2 As Vector2D, ByVal tex As Integer, ByVal AlphaBlend As Boolean)

        boxvert(0).X = P1.X
        boxvert(0).Y = P1.Y
        boxvert(1).X = P2.X
        boxvert(1).Y = P1.Y
        boxvert(2).X = P1.X
        boxvert(2).Y = P2.Y
        boxvert(3).X = P2.X
        boxvert(3).Y = P2.Y

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = AlphaBlend

        'Set Texture
        m_device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, boxvert)

    End Sub

    ''' <summary>
    ''' Rotated textured quad centred on P, written into the shared boxvert. The angle is in radians
    ''' and converted like the rotated DrawBox, and half sizes are rounded to whole pixels.
    ''' </summary>
    Public Sub DrawTexturedBox(ByRef P As Vector2D, ByVal angle As Single, ByVal Width As Single, ByVal Height As Single, ByVal tex As Integer, ByVal alphablend As Boolean)
        Dim w As Single
        Dim h As Single
        Dim intangle As Integer
        Dim index As Integer

        w = CInt(Width * 0.5)
        h = CInt(Height * 0.5)

        ' As in the rotated DrawBox, NaN is treated as no rotation because CInt would throw on it.
        If Single.IsNaN(angle) Then
            intangle = 0
        Else
            intangle = CInt((angle * 180) / Math.PI)
        End If
        While intangle > 359
            intangle -= 360
        End While

        While intangle < 0
            intangle += 360
        End While

        boxvert(0).X = ((-w * CosTables(intangle)) - (-h * SinTables(intangle)))
        boxvert(0).Y = ((-w * SinTables(intangle)) + (-h * CosTables(intangle)))
        boxvert(1).X = ((w * CosTables(intangle)) - (-h * SinTables(intangle)))
        boxvert(1).Y = ((w * SinTables(intangle)) + (-h * CosTables(intangle)))
        boxvert(2).X = ((-w * CosTables(intangle)) - (h * SinTables(intangle)))
        boxvert(2).Y = ((-w * SinTables(intangle)) + (h * CosTables(intangle)))
        boxvert(3).X = ((w * CosTables(intangle)) - (h * SinTables(intangle)))
        boxvert(3).Y = ((w * SinTables(intangle)) + (h * CosTables(intangle)))

        'Set back to original location!
        index = 0
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 1
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 2
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 3
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = alphablend

        'Set Texture
        m_device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, boxvert)

    End Sub

    ''' <summary>
    ''' Rotated quad whose half sizes are scaled and then rounded: Width 64 at scale 1.5 gives 0.5 ×
    ''' 64 × 1.5 = 48.
    ''' </summary>
    Public Sub DrawTexturedBoxint(ByRef P As Vector2D, ByVal scale As Single, ByVal angle As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal tex As Integer, ByVal alphablend As Boolean)
        Dim w As Single
        Dim h As Single
        Dim index As Integer

        w = CInt(0.5 * Width * scale)
        h = CInt(0.5 * Height * scale)

        angle = NormaliseAngleDegrees(angle)


        boxvert(0).X = ((-w * CosTables(angle)) - (-h * SinTables(angle)))
        boxvert(0).Y = ((-w * SinTables(angle)) + (-h * CosTables(angle)))
        boxvert(1).X = ((w * CosTables(angle)) - (-h * SinTables(angle)))
        boxvert(1).Y = ((w * SinTables(angle)) + (-h * CosTables(angle)))
        boxvert(2).X = ((-w * CosTables(angle)) - (h * SinTables(angle)))
        boxvert(2).Y = ((-w * SinTables(angle)) + (h * CosTables(angle)))
        boxvert(3).X = ((w * CosTables(angle)) - (h * SinTables(angle)))
        boxvert(3).Y = ((w * SinTables(angle)) + (h * CosTables(angle)))

        'Set back to original location!
        index = 0
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 1
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 2
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 3
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = alphablend

        'Set Texture
        m_device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, boxvert)

    End Sub

    ''' <summary>
    ''' Same as the Single-scale overload, with scale.X and scale.Y applied to width and height
    ''' separately.
    ''' </summary>
    Public Sub DrawTexturedBoxint(ByRef P As Vector2D, ByVal scale As Vector2D, ByVal angle As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal tex As Integer, ByVal alphablend As Boolean)
        Dim w As Single
        Dim h As Single
        Dim index As Integer

        w = CInt(0.5 * Width * scale.X)
        h = CInt(0.5 * Height * scale.Y)

        angle = NormaliseAngleDegrees(angle)


        boxvert(0).X = ((-w * CosTables(angle)) - (-h * SinTables(angle)))
        boxvert(0).Y = ((-w * SinTables(angle)) + (-h * CosTables(angle)))
        boxvert(1).X = ((w * CosTables(angle)) - (-h * SinTables(angle)))
        boxvert(1).Y = ((w * SinTables(angle)) + (-h * CosTables(angle)))
        boxvert(2).X = ((-w * CosTables(angle)) - (h * SinTables(angle)))
        boxvert(2).Y = ((-w * SinTables(angle)) + (h * CosTables(angle)))
        boxvert(3).X = ((w * CosTables(angle)) - (h * SinTables(angle)))
        boxvert(3).Y = ((w * SinTables(angle)) + (h * CosTables(angle)))

        'Set back to original location!
        index = 0
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 1
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 2
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 3
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = alphablend

        'Set Texture
        m_device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, boxvert)

    End Sub

    ''' <summary>
    ''' Unscaled integer version: rounded half sizes, whole-degree angle and the full texture
    ''' through boxvert.
    ''' </summary>
    Public Sub DrawintTexturedBox(ByRef P As Vector2D, ByVal angle As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal tex As Integer, ByVal alphablend As Boolean)
        Dim w As Single
        Dim h As Single
        Dim index As Integer

        w = CInt(0.5 * Width)
        h = CInt(0.5 * Height)

        angle = NormaliseAngleDegrees(angle)

        boxvert(0).X = ((-w * CosTables(angle)) - (-h * SinTables(angle)))
        boxvert(0).Y = ((-w * SinTables(angle)) + (-h * CosTables(angle)))
        boxvert(1).X = ((w * CosTables(angle)) - (-h * SinTables(angle)))
        boxvert(1).Y = ((w * SinTables(angle)) + (-h * CosTables(angle)))
        boxvert(2).X = ((-w * CosTables(angle)) - (h * SinTables(angle)))
        boxvert(2).Y = ((-w * SinTables(angle)) + (h * CosTables(angle)))
        boxvert(3).X = ((w * CosTables(angle)) - (h * SinTables(angle)))
        boxvert(3).Y = ((w * SinTables(angle)) + (h * CosTables(angle)))

        'Set back to original location!
        index = 0
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 1
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 2
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y
        index = 3
        boxvert(index).X = boxvert(index).X + P.X
        boxvert(index).Y = boxvert(index).Y + P.Y


        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = alphablend

        'Set Texture
        m_device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, boxvert)

    End Sub

    ''' <summary>
    ''' Textured bar along the segment P1–P2: length from GetDistance, centre from GetMidPoint,
    ''' angle from the slope as in DrawBoxLine, and Height as its thickness across the segment.
    ''' </summary>
    Public Sub DrawTexturedBoxLine(ByRef P1 As Vector2D, ByRef p2 As Vector2D, ByVal Height As Integer, ByVal tex As Integer, ByVal alphablend As Boolean)
        Dim intangle As Integer
        Dim teta As Single
        Dim h As Single
        Dim index As Integer

        Dim Width As Single = GetDistance(P1, p2)
        Dim w As Single = CInt(0.5 * Width)
        Dim target As Vector2D

        h = CInt(0.5 * Height)
        ' Same Atan-of-slope angle as DrawBoxLine, so a bar from P1 to P2 and one from P2 to P1
        ' come out the same.
        teta = CSng(Math.Atan((p2.Y - P1.Y) / (p2.X - P1.X)))
        target = GetMidPoint(P1, p2)

        intangle = NormaliseAngleDegrees(RadiansToDegrees(teta))

        boxvert(0).X = ((-w * CosTables(intangle)) - (-h * SinTables(intangle)))
        boxvert(0).Y = ((-w * SinTables(intangle)) + (-h * CosTables(intangle)))
        boxvert(1).X = ((w * CosTables(intangle)) - (-h * SinTables(intangle)))
        boxvert(1).Y = ((w * SinTables(intangle)) + (-h * CosTables(intangle)))
        boxvert(2).X = ((-w * CosTables(intangle)) - (h * SinTables(intangle)))
        boxvert(2).Y = ((-w * SinTables(intangle)) + (h * CosTables(intangle)))
        boxvert(3).X = ((w * CosTables(intangle)) - (h * SinTables(intangle)))
        boxvert(3).Y = ((w * SinTables(intangle)) + (h * CosTables(intangle)))

        'Set back to original location!
        index = 0
        boxvert(index).X = boxvert(index).X + target.X
        boxvert(index).Y = boxvert(index).Y + target.Y
        index = 1
        boxvert(index).X = boxvert(index).X + target.X
        boxvert(index).Y = boxvert(index).Y + target.Y
        index = 2
        boxvert(index).X = boxvert(index).X + target.X
        boxvert(index).Y = boxvert(index).Y + target.Y
        index = 3
        boxvert(index).X = boxvert(index).X + target.X
        boxvert(index).Y = boxvert(index).Y + target.Y

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = alphablend

        'Set Texture
        m_device.SetTexture(0, TMan.GetTexture(tex))
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, boxvert)

    End Sub

    '###################################################### Other Boxes! #########################################################

    Public Sub DrawColoredBox(ByRef P As Vector2D, ByVal Width As Single, ByVal Height As Single, ByVal col As Color)
        ' Flat-coloured rectangle with no texture, built from four strip vertices that share col.
        Dim vert(3) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored

        vert(0).X = P.X
        vert(0).Y = P.Y
        vert(0).Color = col.ToArgb

        vert(1).X = P.X + Width
        vert(1).Y = P.Y
        vert(1).Color = col.ToArgb

        vert(2).X = P.X
        vert(2).Y = P.Y + Height
        vert(2).Color = col.ToArgb

        vert(3).X = P.X + Width
        vert(3).Y = P.Y + Height
        vert(3).Color = col.ToArgb

        vert(0).Rhw = 1
        vert(1).Rhw = 1
        vert(2).Rhw = 1
        vert(3).Rhw = 1

        ' Blending is turned on only for translucent colours, so opaque boxes simply replace what
        ' is behind them.
        If col.A < 255 Then
            m_device.RenderState.AlphaBlendEnable = True
        Else
            m_device.RenderState.AlphaBlendEnable = False
        End If

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored.Format
        ' Unbinding the texture stops a texture left from an earlier draw from being applied to
        ' the flat colour.
        m_device.SetTexture(0, Nothing)

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, vert)

    End Sub

    ''' <summary>
    ''' Draws the points as a triangle list, three per triangle, in reverse order. Only whole
    ''' triangles are drawn: with 7 points, vert(0..5) holds points(6) down to points(1), and
    ''' points(0) is left out.
    ''' </summary>
    Public Sub DrawColouredShape(ByRef points() As Vector2D, ByVal col As Color)
        Dim vert(points.Length - 1) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored

        'We fiddle with winding
        For n As Integer = 0 To points.Length - 1
            vert(n).X = points(points.Length - 1 - n).X
            vert(n).Y = points(points.Length - 1 - n).Y
            vert(n).Color = col.ToArgb
            vert(n).Rhw = 1
        Next

        If col.A < 255 Then
            m_device.RenderState.AlphaBlendEnable = True
        Else
            m_device.RenderState.AlphaBlendEnable = False
        End If

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored.Format
        m_device.SetTexture(0, Nothing)

        ' points.Length \ 3 is integer division, so 9 points give 3 triangles and 8 give 2.
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleList, points.Length \ 3, vert)

    End Sub

    ''' <summary>
    ''' Draws caller-built vertices as a triangle list of Length \ 3 triangles; positions, Rhw and
    ''' colours must already be set by the caller.
    ''' </summary>
    Public Sub DrawColouredShape(ByRef vert() As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored, ByVal AlphaBlend As Boolean)
        If AlphaBlend Then
            m_device.RenderState.AlphaBlendEnable = True
        Else
            m_device.RenderState.AlphaBlendEnable = False
        End If

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored.Format
        m_device.SetTexture(0, Nothing)
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleList, vert.Length \ 3, vert)
    End Sub

    ''' <summary>
    ''' Draws caller-built vertices as one triangle strip. The triangle count is (Length − 1) × 0.5
    ''' rounded by CInt, so 5 vertices give 2 and 6 give CInt(2.5) = 2.
    ''' </summary>
    Public Sub DrawColouredShapeStrip(ByRef vert() As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored, ByVal AlphaBlend As Boolean)
        If AlphaBlend Then
            m_device.RenderState.AlphaBlendEnable = True
        Else
            m_device.RenderState.AlphaBlendEnable = False
        End If

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored.Format
        m_device.SetTexture(0, Nothing)
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, CInt((vert.Length - 1) * 0.5), vert)
    End Sub

    ''' <summary>
    ''' Connected segments through the points in order, Length − 1 of them. They are drawn as a
    ''' device line strip, not through the Line object, so no thickness setting applies.
    ''' </summary>
    Public Sub DrawLineStrip(ByRef points() As Vector2D, ByVal col As Color)
        Dim vert(points.Length - 1) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored

        For n As Integer = 0 To points.Length - 1
            vert(n).X = points(n).X
            vert(n).Y = points(n).Y
            vert(n).Color = col.ToArgb
            vert(n).Rhw = 1
        Next

        If col.A < 255 Then
            m_device.RenderState.AlphaBlendEnable = True
        Else
            m_device.RenderState.AlphaBlendEnable = False
        End If

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored.Format
        m_device.SetTexture(0, Nothing)

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.LineStrip, points.Length - 1, vert)

    End Sub

    ''' <summary>
    ''' Draws the screen-sized BackVert quad with blending off, so the texture replaces everything
    ''' already in the target.
    ''' </summary>
    Public Sub DrawBackground(ByVal Tex As Integer)
        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

        ' Same switch as RenderState.AlphaBlendEnable, made through the general render-state
        ' setter.
        m_device.SetRenderState(Microsoft.DirectX.Direct3D.RenderStates.AlphaBlendEnable, False)
        'Set Texture
        m_device.SetTexture(0, TMan.GetTexture(Tex))

        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, BackVert)

    End Sub

    ''' <summary>
    ''' Rotated, faded quad. Faden becomes the alpha of white vertex colours, so with the alpha
    ''' modulate from SetUpDevice it scales the texture's opacity without tinting its colours.
    ''' </summary>
    Public Sub DrawTexturedBoxFade(ByRef P As Vector2D, ByVal angle As Integer, ByVal Width As Single, ByVal Height As Single, ByVal tex As Integer, ByVal Faden As Single)
        Dim w As Single
        Dim h As Single
        Dim vert(3) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured
        Dim index As Integer

        w = CInt(0.5 * Width)
        h = CInt(0.5 * Height)

        ' Clamping keeps Color.FromArgb from throwing on alpha values outside 0..255.
        If Faden < 0 Then Faden = 0
        If Faden > 255 Then Faden = 255

        vert(0).Tu = 0
        vert(0).Tv = 0
        vert(0).Color = Color.FromArgb(Faden, 255, 255, 255).ToArgb

        vert(1).Tu = 1
        vert(1).Tv = 0
        vert(1).Color = Color.FromArgb(Faden, 255, 255, 255).ToArgb

        vert(2).Tu = 0
        vert(2).Tv = 1
        vert(2).Color = Color.FromArgb(Faden, 255, 255, 255).ToArgb

        vert(3).Tu = 1
        vert(3).Tv = 1
        vert(3).Color = Color.FromArgb(Faden, 255, 255, 255).ToArgb

        ' The angle goes into the tables as given, without being normalised, so it has to be a
        ' whole degree already within 0..359.
        vert(0).X = ((-w * CosTables(angle)) - (-h * SinTables(angle)))
        vert(0).Y = ((-w * SinTables(angle)) + (-h * CosTables(angle)))
        vert(1).X = ((w * CosTables(angle)) - (-h * SinTables(angle)))
        vert(1).Y = ((w * SinTables(angle)) + (-h * CosTables(angle)))
        vert(2).X = ((-w * CosTables(angle)) - (h * SinTables(angle)))
        vert(2).Y = ((-w * SinTables(angle)) + (h * CosTables(angle)))
        vert(3).X = ((w * CosTables(angle)) - (h * SinTables(angle)))
        vert(3).Y = ((w * SinTables(angle)) + (h * CosTables(angle)))

        'Set back to original location!
        index = 0
        vert(index).X = vert(index).X + P.X
        vert(index).Y = vert(index).Y + P.Y
        index = 1
        vert(index).X = vert(index).X + P.X
        vert(index).Y = vert(index).Y + P.Y
        index = 2
        vert(index).X = vert(index).X + P.X
        vert(index).Y = vert(index).Y + P.Y
        index = 3
        vert(index).X = vert(index).X + P.X
        vert(index).Y = vert(index).Y + P.Y

        vert(0).Rhw = 1
        vert(1).Rhw = 1
        vert(2).Rhw = 1
        vert(3).Rhw = 1

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = True
        ' Blending is always on here because the fade depends on it.
        m_device.SetTexture(0, TMan.GetTexture(tex))

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured.Format
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, vert)

    End Sub

    ''' <summary>
    ''' Same as DrawTexturedBoxFade, but both half sizes are multiplied by Scalen and rounded before
    ''' the corners are built.
    ''' </summary>
    Public Sub DrawTexturedBoxScaleFade(ByRef P As Vector2D, ByVal angle As Integer, ByVal Width As Single, ByVal Height As Single, ByVal tex As Integer, ByVal Scalen As Single, ByVal Faden As Single)
        Dim w As Single
        Dim h As Single
        Dim vert(3) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured
        Dim index As Integer

        w = CInt(0.5 * Width * Scalen)
        h = CInt(0.5 * Height * Scalen)

        If Faden < 0 Then Faden = 0
        If Faden > 255 Then Faden = 255

        vert(0).Tu = 0
        vert(0).Tv = 0
        vert(0).Color = Color.FromArgb(Faden, 255, 255, 255).ToArgb

        vert(1).Tu = 1
        vert(1).Tv = 0
        vert(1).Color = Color.FromArgb(Faden, 255, 255, 255).ToArgb

        vert(2).Tu = 0
        vert(2).Tv = 1
        vert(2).Color = Color.FromArgb(Faden, 255, 255, 255).ToArgb

        vert(3).Tu = 1
        vert(3).Tv = 1
        vert(3).Color = Color.FromArgb(Faden, 255, 255, 255).ToArgb

        vert(0).X = ((-w * CosTables(angle)) - (-h * SinTables(angle)))
        vert(0).Y = ((-w * SinTables(angle)) + (-h * CosTables(angle)))
        vert(1).X = ((w * CosTables(angle)) - (-h * SinTables(angle)))
        vert(1).Y = ((w * SinTables(angle)) + (-h * CosTables(angle)))
        vert(2).X = ((-w * CosTables(angle)) - (h * SinTables(angle)))
        vert(2).Y = ((-w * SinTables(angle)) + (h * CosTables(angle)))
        vert(3).X = ((w * CosTables(angle)) - (h * SinTables(angle)))
        vert(3).Y = ((w * SinTables(angle)) + (h * CosTables(angle)))

        'Set back to original location!
        index = 0
        vert(index).X = vert(index).X + P.X
        vert(index).Y = vert(index).Y + P.Y
        index = 1
        vert(index).X = vert(index).X + P.X
        vert(index).Y = vert(index).Y + P.Y
        index = 2
        vert(index).X = vert(index).X + P.X
        vert(index).Y = vert(index).Y + P.Y
        index = 3
        vert(index).X = vert(index).X + P.X
        vert(index).Y = vert(index).Y + P.Y

        vert(0).Rhw = 1
        vert(1).Rhw = 1
        vert(2).Rhw = 1
        vert(3).Rhw = 1

        'Alpha Blending
        m_device.RenderState.AlphaBlendEnable = True
        m_device.SetTexture(0, TMan.GetTexture(tex))

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured.Format
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, vert)

    End Sub

    ''' <summary>
    ''' Screen-sized quad like the background, but with vertex alpha faden over white and blending
    ''' on. faden 0 leaves the screen unchanged and 255 shows the texture at its own alpha.
    ''' </summary>
    Public Sub DrawFullscreenFade(ByVal Tex As Integer, ByVal faden As Single)
        Dim vert(3) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured

        If faden < 0 Then faden = 0
        If faden > 255 Then faden = 255

        vert(0).X = 0
        vert(0).Y = 0
        vert(0).Tu = 0
        vert(0).Tv = 0
        vert(0).Color = Color.FromArgb(faden, 255, 255, 255).ToArgb

        vert(1).X = ScreenWidth
        vert(1).Y = 0
        vert(1).Tu = 1
        vert(1).Tv = 0
        vert(1).Color = Color.FromArgb(faden, 255, 255, 255).ToArgb

        vert(2).X = 0
        vert(2).Y = ScreenHeight
        vert(2).Tu = 0
        vert(2).Tv = 1
        vert(2).Color = Color.FromArgb(faden, 255, 255, 255).ToArgb

        vert(3).X = ScreenWidth
        vert(3).Y = ScreenHeight
        vert(3).Tu = 1
        vert(3).Tv = 1
        vert(3).Color = Color.FromArgb(faden, 255, 255, 255).ToArgb

        vert(0).Rhw = 1
        vert(1).Rhw = 1
        vert(2).Rhw = 1
        vert(3).Rhw = 1

        m_device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured.Format
        'We tell the device to use alpha blending on the image
        m_device.RenderState.AlphaBlendEnable = True
        m_device.SetTexture(0, TMan.GetTexture(Tex))
        m_device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 2, vert)

    End Sub

    'IDisposable
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue is set after the first call, so later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                ' The device is disposed first, which raises DeviceDisposing through
                ' OnDeviceDisposing; the fonts are disposed after it.
                If m_device IsNot Nothing Then m_device.Dispose()
                If small_font IsNot Nothing Then small_font.Dispose()
                If medium_font IsNot Nothing Then medium_font.Dispose()
                If large_font IsNot Nothing Then large_font.Dispose()
            End If

            ' References are dropped even when disposing is False, though only the True path
            ' disposes anything.
            m_device = Nothing
            small_font = Nothing
            medium_font = Nothing
            large_font = Nothing


        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(True) does the work; SuppressFinalize then tells the runtime this object needs
        ' no finalization.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
