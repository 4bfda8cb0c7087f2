' Holds a screen menu made of textured buttons, free graphics that can spin, and one text box
' rectangle, and draws them through DX_Grafix with textures kept in a TextureManager. Items live
' in growable arrays addressed by index, and a Pick_Structure pairs a category with such an index;
' the get/set, delete and picking methods all go through it. CheckInput records the hovered button
' in CurrentItem, which Renderbuttons then draws enlarged. SaveMenu flattens live items into
' path-based records and writes them with the screen size. LoadMenu reads them back, rescales
' everything to the present screen and rebuilds the arrays through the AddReduced methods.
Imports Physics2DDotNet
Imports AdvanceMath
Imports System.Drawing
Imports Microsoft.DirectX.direct3d
Public Class MessageBoxMenu
    Private TMan As TextureManager
    Private Grafix As DX_Grafix
    ''' <summary>
    ''' Records in file form, filled by CompileReduced before a save and by LoadMenu before
    ''' CompileMenu rebuilds the live arrays from them.
    ''' </summary>
    Private ReducedButtons() As Reduced_Buttons
    Private ReducedGraphics() As Reduced_Graphics

    ''' <summary>
    ''' Screen size the loaded menu was saved at. It is set only by LoadMenu and is the denominator
    ''' of every rescale ratio, so AddReducedButton and AddReducedGraphic expect a LoadMenu first.
    ''' </summary>
    Private SWidth As Integer, SHeight As Integer
    ''' <summary>
    ''' -1 means no background; Render and BackgroundTexture both test for it.
    ''' </summary>
    Private BackgroundTex As Integer = -1
    Private Textbox As Rectangle

    Private Text As String
    Private Buttons() As ButtonStructure
    ''' <summary>
    ''' Highest used index of Buttons, not a count: -1 means empty, and every loop runs 0 To
    ''' nButtons. nGraphics works the same way for Graphics.
    ''' </summary>
    Private nButtons As Integer = -1
    Private Graphics() As Graphic_Structure
    Private nGraphics As Integer = -1
    Private ShowEffects As Boolean
    'Optional Effects
    Private Effects As Effects
    Private EffectsPath As String
    ''' <summary>
    ''' Button under the mouse, written by CheckInput when the button is up and read by
    ''' Renderbuttons to enlarge that one button.
    ''' </summary>
    Private CurrentItem As Pick_Structure

    Sub New(ByRef graf As DX_Grafix, ByRef tex As TextureManager)
        Me.Grafix = graf
        Me.TMan = tex
        ShowEffects = False
    End Sub
    'public methods
    Public Sub SetBackgroundTexture(ByVal path As String)
        BackgroundTex = TMan.AddTexture(Grafix.Device, path)
    End Sub
    ''' <summary>
    ''' Sizes the button from the texture's own dimensions and gives it the ExitGame action. The
    ''' four-argument overload takes the size as given and leaves Action at the enum's default
    ''' value. Both return the new index for later Pick_Structure or ButtonAction use.
    ''' </summary>
    Public Function AddButton(ByVal p As Vector2D, ByVal Tex As Integer) As Integer
        nButtons += 1
        ReDim Preserve Buttons(nButtons)
        Buttons(nButtons).Pos = p
        Buttons(nButtons).Texture = Tex
        TMan.GetDimensions(Tex, Buttons(nButtons).Width, Buttons(nButtons).Height)
        Buttons(nButtons).Action = GUI.ButtonEnum.ExitGame
        Return nButtons
    End Function
    Public Function AddButton(ByVal p As Vector2D, ByVal Tex As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        nButtons += 1
        ReDim Preserve Buttons(nButtons)
        Buttons(nButtons).Pos = p
        Buttons(nButtons).Texture = Tex
        Buttons(nButtons).Width = Width
        Buttons(nButtons).Height = Height
        Return nButtons
    End Function
    Public Sub AddReducedButton(ByRef p As Reduced_Buttons)
        ' Stored coordinates are in the saved screen's units, and multiplying by these ratios maps
        ' them onto the current screen. Saved at 800x600 and shown at 1024x768, both ratios are
        ' 1.28, so a 200x60 button at (100,50) becomes 256x77 at (128,64); the height of 76.8 is
        ' rounded on assignment to Integer.
        Dim Wratio As Single = ScreenWidth / SWidth
        Dim Hratio As Single = ScreenHeight / SHeight

        nButtons += 1
        ReDim Preserve Buttons(nButtons)
        Buttons(nButtons).Pos.X = p.Pos.X * Wratio
        Buttons(nButtons).Pos.Y = p.Pos.Y * Hratio
        ' The record carries a texture path, so the texture is registered again to get a handle
        ' for this device.
        Buttons(nButtons).Texture = TMan.AddTexture(Grafix.Device, p.Texture)
        Buttons(nButtons).Width = p.Width * Wratio
        Buttons(nButtons).Height = p.Height * Hratio
        Buttons(nButtons).Action = p.Action
        Buttons(nButtons).IsExpired = False
    End Sub
    Public Function AddGraphic(ByVal p As Vector2D, ByVal Tex As Integer) As Integer
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Pos = p
        Graphics(nGraphics).Texture = Tex
        TMan.GetDimensions(Tex, Graphics(nGraphics).Width, Graphics(nGraphics).Height)
        Return nGraphics
    End Function
    Public Function AddGraphic(ByVal p As Vector2D, ByVal Tex As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Pos = p
        Graphics(nGraphics).Texture = Tex
        Graphics(nGraphics).Width = Width
        Graphics(nGraphics).Height = Height
        Return nGraphics
    End Function
    Public Sub AddReducedGraphic(ByVal p As Reduced_Graphics)
        Dim Wratio As Single = ScreenWidth / SWidth
        Dim Hratio As Single = ScreenHeight / SHeight

        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Pos.X = p.Pos.X * Wratio
        Graphics(nGraphics).Pos.Y = p.Pos.Y * Hratio
        Graphics(nGraphics).Angle = p.Angle
        Graphics(nGraphics).Texture = TMan.AddTexture(Grafix.Device, p.Texture)
        Graphics(nGraphics).Width = p.Width * Wratio
        Graphics(nGraphics).Height = p.Height * Hratio
        Graphics(nGraphics).VelocityA = p.VelocityA
        ' Starting the spin clock now means RenderGraphics measures rotation only from the moment
        ' the graphic was added.
        Graphics(nGraphics).lTime = HiResTimer.GetTime
        Graphics(nGraphics).IsExpired = False
    End Sub
    'properties
    Public Property TextBox_Pos() As Vector2D
        Get
            Return New Vector2D(Textbox.X, Textbox.Y)
        End Get
        Set(ByVal Value As Vector2D)
            Textbox.X = Value.X
            Textbox.Y = Value.Y
        End Set
    End Property
    Public Property TextBox_Width() As Integer
        Get
            Return Textbox.Width
        End Get
        Set(ByVal Value As Integer)
            Textbox.Width = Value
        End Set
    End Property
    Public Property TextBox_Height() As Integer
        Get
            Return Textbox.Height
        End Get
        Set(ByVal Value As Integer)
            Textbox.Height = Value
        End Set
    End Property
    Public Property TextBox_Text() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal value As String)
            Me.Text = value
        End Set
    End Property
    Default Public Property ButtonAction(ByVal n As Integer) As GUI.ButtonEnum
        Get
            ' Indices outside 0..nButtons fall through the Get, which then yields the enum's
            ' default value; the Set ignores them.
            If n > -1 And n <= nButtons Then
                Return Buttons(n).Action
            End If
        End Get
        Set(ByVal Value As GUI.ButtonEnum)
            If n > -1 And n <= nButtons Then
                Buttons(n).Action = Value
            End If
        End Set
    End Property
    Public Property Graphics_Velocity(ByVal n As Integer) As Single
        Get
            Return Graphics(n).VelocityA
        End Get
        Set(ByVal Value As Single)
            ' Resetting lTime keeps the time already spent at the old rate from being turned at
            ' the new rate on the next frame.
            Graphics(n).VelocityA = Value
            Graphics(n).lTime = HiResTimer.GetTime
        End Set
    End Property
    ''' <summary>
    ''' Returns nGraphics, the highest index, which is one less than the number of graphics, expired
    ''' ones included. Buttons_Count works the same way for buttons.
    ''' </summary>
    Public ReadOnly Property Graphics_Count(ByVal n As Integer) As Integer
        Get
            Return nGraphics
        End Get
    End Property
    Public ReadOnly Property Buttons_Count(ByVal n As Integer) As Integer
        Get
            Return nButtons
        End Get
    End Property
    ''' <summary>
    ''' Structures are returned by value, so changing the result leaves the stored graphic as it
    ''' was; SetPos, SetSize or SetTexture change the stored one.
    ''' </summary>
    Public ReadOnly Property Objects_Array(ByVal n As Integer) As Graphic_Structure
        Get
            Return Graphics(n)
        End Get
    End Property
    Public ReadOnly Property Buttons_Array(ByVal n As Integer) As ButtonStructure
        Get
            Return Buttons(n)
        End Get
    End Property
    'public functions
    Public Function CheckInput(ByRef p As Vector2D, ByVal MouseDown As Boolean) As GUI.ButtonEnum
        ' On a press a button hit wins over the text box. A press inside the text box alone yields
        ' OK, and a press on neither falls through to the end.
        If MouseDown Then
            Dim n As Integer = PickButton(p)
            If n <> -1 Then
                Return Buttons(n).Action
            End If
            If Textbox.Contains(p.X, p.Y) Then
                Return GUI.ButtonEnum.OK
            End If
        Else
            ' With the mouse button up the call only tracks hovering: a hit records the button in
            ' CurrentItem for Renderbuttons, and a miss clears it below.
            Dim n As Integer = PickButton(p)
            If n <> -1 Then
                CurrentItem.Type = Object_Category.Button
                CurrentItem.CategoryRef = n
                Return GUI.ButtonEnum.Blank
            End If
        End If
        ' Reached on any miss. A press that hits returns earlier, so it leaves CurrentItem
        ' unchanged.
        CurrentItem.Type = Object_Category.none
        Return GUI.ButtonEnum.Blank
    End Function
    Public Function SuperPick(ByVal p As Vector2D, ByRef PS As Pick_Structure) As Boolean
        ' Buttons are tried before graphics, so where the two overlap the button is picked. On a
        ' miss PS is set to none, and since no value is returned the function yields False, the
        ' Boolean default.
        Dim n As Integer = Me.PickButton(p)
        If n <> -1 Then
            PS.Type = Object_Category.Button
            PS.CategoryRef = n
            Return True
        Else
            n = PickGraphics(p)
            If n <> -1 Then
                PS.Type = Object_Category.Graphic
                PS.CategoryRef = n
                Return True
            Else
                PS.Type = Object_Category.none
            End If
        End If
    End Function
    Public Function PickGraphics(ByVal pos As Vector2D) As Integer
        Dim id As Integer = -1, minsize As Single
        For i As Integer = 0 To nGraphics
            If Graphics(i).IsExpired = False Then
                Dim p As Vector2D = Graphics(i).Pos
                If IsInRect(pos, p, Graphics(i).Width, Graphics(i).Height) Then 'it's in the rectangle 
                    ' Among all live graphics containing pos, the one with the smallest
                    ' GetDistance from the origin to (Width, Height) wins, so a small graphic over
                    ' a large one stays pickable: a point inside both a 100x50 graphic (about
                    ' 111.8) and a 40x30 one (50) picks the 40x30.
                    Dim l As Single = GetDistance(New Vector2D, New Vector2D(Graphics(i).Width, Graphics(i).Height))
                    ' minsize starts at 0, which equals Nothing for a Single, so the first hit is
                    ' taken whatever its size.
                    If minsize = Nothing Or l < minsize Then
                        id = i
                        minsize = l
                    End If
                End If
            End If
        Next
        Return id
    End Function
    Public Function PickButton(ByVal pos As Vector2D) As Integer
        ' Returns the first live button in index order whose rectangle contains pos.
        For i As Integer = 0 To nButtons
            Dim p As Vector2D = Buttons(i).Pos
            If Buttons(i).IsExpired = False And IsInRect(pos, p, Buttons(i).Width, Buttons(i).Height) Then
                Return i
            End If
        Next
        Return -1
    End Function
    Public Sub DeleteItem(ByVal n As Pick_Structure)
        ' Items are only flagged expired, never removed, so indices held in other Pick_Structures
        ' keep pointing at the same items. Picking, rendering and saving skip flagged items, and
        ' the Add methods always append rather than reuse a slot.
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Me.Buttons(n.CategoryRef).IsExpired = True
            End If

        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Me.Graphics(n.CategoryRef).IsExpired = True
            End If
        End If
    End Sub
    Public Function GetPos(ByVal n As Pick_Structure) As Vector2D
        ' A reference that is out of range or of another category falls through and returns the
        ' Vector2D default value.
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Return Me.Buttons(n.CategoryRef).Pos
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Return Me.Graphics(n.CategoryRef).Pos
            End If
        End If
    End Function
    Public Sub SetPos(ByVal n As Pick_Structure, ByVal p As Vector2D)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Me.Buttons(n.CategoryRef).Pos = p
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Me.Graphics(n.CategoryRef).Pos = p
            End If
        End If
    End Sub
    ''' <summary>
    ''' On a miss Width and Height are left as the caller passed them.
    ''' </summary>
    Public Sub GetSize(ByVal n As Pick_Structure, ByRef Width As Integer, ByRef Height As Integer)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Width = Buttons(n.CategoryRef).Width
                Height = Buttons(n.CategoryRef).Height
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Width = Graphics(n.CategoryRef).Width
                Height = Graphics(n.CategoryRef).Height
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sizes are written directly with no rescale, and picking and drawing use the new values on
    ''' their next call.
    ''' </summary>
    Public Sub SetSize(ByVal n As Pick_Structure, ByRef Width As Integer, ByRef Height As Integer)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Buttons(n.CategoryRef).Width = Width
                Buttons(n.CategoryRef).Height = Height
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Graphics(n.CategoryRef).Width = Width
                Graphics(n.CategoryRef).Height = Height
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the centre, not Pos: the top-left corner plus half the size, so a 100x40 item at
    ''' (50,50) gives (100,70). Angle comes back as 0 for both kinds, even for a graphic that
    ''' RenderGraphics has turned.
    ''' </summary>
    Public Sub GetBoundingBox(ByVal n As Pick_Structure, ByRef p As Vector2D, ByRef a As Single, ByRef Width As Integer, ByRef Height As Integer)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                p = Buttons(n.CategoryRef).Pos
                p += New Vector2D(Buttons(n.CategoryRef).Width, Buttons(n.CategoryRef).Height) * 0.5F
                a = 0
                Width = Buttons(n.CategoryRef).Width
                Height = Buttons(n.CategoryRef).Height
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                p = Graphics(n.CategoryRef).Pos
                p += New Vector2D(Graphics(n.CategoryRef).Width, Graphics(n.CategoryRef).Height) * 0.5F
                a = 0
                Width = Graphics(n.CategoryRef).Width
                Height = Graphics(n.CategoryRef).Height
            End If
        End If
    End Sub
    Public Sub SetTexture(ByVal n As Pick_Structure, ByVal tex As Integer)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Buttons(n.CategoryRef).Texture = tex
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Graphics(n.CategoryRef).Texture = tex
            End If
        End If
    End Sub
    ''' <summary>
    ''' A miss falls through and returns 0, the Integer default.
    ''' </summary>
    Public Function GetTexture(ByVal n As Pick_Structure) As Integer
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Return Buttons(n.CategoryRef).Texture
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Return Graphics(n.CategoryRef).Texture
            End If
        End If
    End Function
    Public Sub Render()
        ' Draw order sets the layering: background, then graphics, buttons, the text box outline
        ' and effects, each drawn over the ones before.
        If BackgroundTex <> -1 Then
            Grafix.DrawBackground(BackgroundTex)
        End If
        RenderGraphics()
        Renderbuttons()
        RenderTextbox()
        If ShowEffects Then
            Effects.Update()
            Effects.Render()
        End If
    End Sub
    Private Sub RenderGraphics()
        For i As Integer = 0 To nGraphics
            If Graphics(i).IsExpired = False Then
                ' Pos is the top-left corner, while DrawintTexturedBox is given the centre, so
                ' half the size is added.
                Dim p As Vector2D = Graphics(i).Pos + New Vector2D(Graphics(i).Width * 0.5, Graphics(i).Height * 0.5)
                If Graphics(i).VelocityA <> 0 Then
                    Dim t As Single = HiResTimer.GetTime
                    ' Example: at VelocityA 90 with 0.025 of timer time elapsed, the turn is 2.25,
                    ' which CInt rounds to 2 degrees. The clock then advances 2/90, about 0.0222,
                    ' leaving about 0.0028 to count on the next frame.
                    Graphics(i).Angle += CInt(Graphics(i).VelocityA * (t - Graphics(i).lTime))
                    ' One wrap in each direction keeps Angle within 0..359 as long as a single
                    ' frame turns less than a full circle.
                    If Graphics(i).Angle >= 360 Then Graphics(i).Angle -= 360
                    If Graphics(i).Angle < 0 Then Graphics(i).Angle += 360
                    ' The clock moves on only by the time the whole degrees took, so a part of a
                    ' degree still to turn carries over to the next frame.
                    Graphics(i).lTime += CInt(Graphics(i).VelocityA * (t - Graphics(i).lTime)) / Graphics(i).VelocityA
                End If
                Grafix.DrawintTexturedBox(p, Graphics(i).Angle, Graphics(i).Width, Graphics(i).Height, Graphics(i).Texture, True)
            End If
        Next
    End Sub
    Private Sub Renderbuttons()
        Dim w As Integer, h As Integer
        Dim p As Vector2D
        If CurrentItem.Type = Object_Category.Button Then
            For i As Integer = 0 To nButtons
                If Buttons(i).IsExpired = False Then
                    If i = CurrentItem.CategoryRef Then
                        ' The hovered button grows by Button_MouseScaleOver times its size and
                        ' shifts back by half the growth, so it stays centred. With a scale of
                        ' 0.2, a 100x40 button at (50,50) is drawn 120x48 at (40,46).
                        p.X = Buttons(i).Pos.X - Buttons(i).Width * (Button_MouseScaleOver * 0.5)
                        p.Y = Buttons(i).Pos.Y - Buttons(i).Height * (Button_MouseScaleOver * 0.5)
                        w = Buttons(i).Width + Buttons(i).Width * Button_MouseScaleOver
                        h = Buttons(i).Height + Buttons(i).Height * Button_MouseScaleOver
                        Grafix.DrawTexturedBox(p, w, h, Buttons(i).Texture, True)
                    Else
                        p = Buttons(i).Pos
                        Grafix.DrawTexturedBox(p, Buttons(i).Width, Buttons(i).Height, Buttons(i).Texture, True)
                    End If
                End If
            Next
        Else
            For i As Integer = 0 To nButtons
                If Buttons(i).IsExpired = False Then
                    p = Buttons(i).Pos
                    Grafix.DrawTexturedBox(p, Buttons(i).Width, Buttons(i).Height, Buttons(i).Texture, True)
                End If
            Next
        End If
    End Sub
    Public Sub RenderTextbox()
        ' The rectangle is drawn as a red outline at the text box's stored position and size.
        Grafix.DrawBox(New Vector2D(Textbox.X, Textbox.Y), Textbox.Width, Textbox.Height, 1, Drawing.Color.Red)
        If Text <> "" Then
        End If
    End Sub
    Public Sub Effects_LoadFromFile(ByVal Path As String)
        ' Each call builds a fresh Effects with its own Camera and the current screen size,
        ' replacing any earlier one.
        Effects = New Effects(Grafix, TMan, New Camera)
        Effects.ScreenWidth = ScreenWidth
        Effects.ScreenHeight = ScreenHeight
        Try
            ' ShowEffects turns on only after a successful load; a failure is rethrown as a new
            ' exception that names the path.
            Effects.FromFile(Path)
            ShowEffects = True
        Catch ex As Exception
            Throw New System.Exception(String.Format("Failed to load effects file ({0})", Path))
        End Try

    End Sub
    Public Sub Effects_Pause()
        If Effects IsNot Nothing Then
            Effects.Pause()
        End If
    End Sub
    Public Sub Effects_UnPause()
        If Effects IsNot Nothing Then
            Effects.Unpause()
        End If
    End Sub
    Public Sub Effects_Show()
        ' Show needs a loaded Effects, while Hide works at any time; Render checks only
        ' ShowEffects.
        If Effects IsNot Nothing Then
            ShowEffects = True
        End If
    End Sub
    Public Sub Effects_Hide()
        ShowEffects = False
    End Sub
    Public ReadOnly Property Effects_IsVisible() As Boolean
        Get
            Return ShowEffects
        End Get
    End Property
    ''' <summary>
    ''' False until Effects_LoadFromFile has created Effects.
    ''' </summary>
    Public ReadOnly Property Effects_IsPaused() As Boolean
        Get
            Return Effects IsNot Nothing AndAlso Effects.IsPaused
        End Get
    End Property
    Public ReadOnly Property BackgroundTexture() As String
        Get
            If BackgroundTex <> -1 Then
                ' Returns the path the texture was registered from, or an empty string when no
                ' background is set.
                Return TMan.GetTexturePath(BackgroundTex)
            Else : Return ""
            End If
        End Get
    End Property
    'Reduced Properties 
    Private Sub CompileReduced()
        ' Expired items are skipped, so the records are packed and their indices need not match
        ' those in Buttons or Graphics. Texture handles become paths through the TextureManager,
        ' and each graphic's current spun Angle is what gets saved.
        ReDim ReducedButtons(-1)
        Dim n As Integer = -1
        For i As Integer = 0 To nButtons
            If Buttons(i).IsExpired = False Then
                n += 1
                ReDim Preserve ReducedButtons(n)
                ReducedButtons(n).Texture = TMan.GetTexturePath(Buttons(i).Texture)
                ReducedButtons(n).Width = Buttons(i).Width
                ReducedButtons(n).Height = Buttons(i).Height
                ReducedButtons(n).Pos = Buttons(i).Pos
                ReducedButtons(n).Action = Buttons(i).Action
            End If
        Next
        ReDim ReducedGraphics(-1)
        n = -1
        For i As Integer = 0 To nGraphics
            If Graphics(i).IsExpired = False Then
                n += 1
                ReDim Preserve ReducedGraphics(n)
                ReducedGraphics(n).Texture = TMan.GetTexturePath(Graphics(i).Texture)
                ReducedGraphics(n).Angle = Graphics(i).Angle
                ReducedGraphics(n).Width = Graphics(i).Width
                ReducedGraphics(n).Height = Graphics(i).Height
                ReducedGraphics(n).Pos = Graphics(i).Pos
                ReducedGraphics(n).VelocityA = Graphics(i).VelocityA
            End If
        Next
    End Sub
    Private Sub CompileMenu()
        If EffectsPath <> "" Then
            ShowEffects = True
            Effects_LoadFromFile(EffectsPath)
        End If
        ' Items are appended to whatever Buttons and Graphics already hold, so the rebuilt menu
        ' keeps any items added earlier.
        For i As Integer = 0 To ReducedButtons.Length - 1
            AddReducedButton(ReducedButtons(i))
        Next
        For i As Integer = 0 To ReducedGraphics.Length - 1
            AddReducedGraphic(ReducedGraphics(i))
        Next
    End Sub
    ''' <summary>
    ''' The file holds, in order: screen width, screen height, button upper bound, button records,
    ''' graphic upper bound, graphic records, then the text box X, Y, Width and Height. LoadMenu
    ''' reads the same sequence, so any change must be made in both. File number 1 is used
    ''' throughout, so no other file may be open under that number during the call.
    ''' </summary>
    Public Sub SaveMenu(ByVal path As String)
        Dim n As Integer = 0
        Me.CompileReduced()
        FileOpen(1, path, OpenMode.Binary)

        ' The current screen size is stored alongside positions that are already in current-screen
        ' units, so LoadMenu can rescale them to whatever screen it runs on.
        FilePut(1, Boxycraft.ScreenWidth)
        FilePut(1, Boxycraft.ScreenHeight)

        ' The upper bound, not the length, is written: -1 marks an empty list, and then no records
        ' follow.
        n = ReducedButtons.Length - 1
        FilePut(1, n)
        If n > -1 Then FilePut(1, ReducedButtons)

        n = ReducedGraphics.Length - 1
        FilePut(1, n)
        If n > -1 Then FilePut(1, ReducedGraphics)

        FilePut(1, Textbox.X)
        FilePut(1, Textbox.Y)
        FilePut(1, Textbox.Width)
        FilePut(1, Textbox.Height)

        FileClose(1)
    End Sub
    Public Sub LoadMenu(ByVal path As String)
        Dim n As Integer = 0
        FileOpen(1, path, OpenMode.Binary)
        Try
            FileGet(1, SWidth)
            FileGet(1, SHeight)

            FileGet(1, n)
            ' Sizing the array to the stored upper bound before FileGet makes it read exactly that
            ' many records. For -1 the array becomes empty and nothing is read.
            ReDim ReducedButtons(n)
            If n > -1 Then FileGet(1, ReducedButtons)

            FileGet(1, n)
            ReDim ReducedGraphics(n)
            If n > -1 Then FileGet(1, ReducedGraphics)

            Textbox = New Rectangle
            FileGet(1, Textbox.X)
            FileGet(1, Textbox.Y)
            FileGet(1, Textbox.Width)
            FileGet(1, Textbox.Height)
        Finally
            ' Closing in Finally frees file number 1 even when a read fails; the error still
            ' propagates, and nothing below runs.
            FileClose(1)
        End Try

        ' The same scaling as in the AddReduced methods, applied here to the text box; each
        ' product is rounded back to Integer on assignment.
        Dim Wratio As Single = ScreenWidth / SWidth
        Dim Hratio As Single = ScreenHeight / SHeight
        Textbox.X *= Wratio
        Textbox.Y *= Hratio
        Textbox.Width *= Wratio
        Textbox.Height *= Hratio
        ' Must come after SWidth and SHeight are read, since the AddReduced calls in CompileMenu
        ' divide by them.
        Me.CompileMenu()
    End Sub
    'structures
    Public Structure ButtonStructure
        ''' <summary>
        ''' Handle returned by TextureManager.AddTexture.
        ''' </summary>
        Dim Texture As Integer
        Dim Pos As Vector2D
        Dim Width As Integer
        Dim Height As Integer
        Dim Action As GUI.ButtonEnum
        Dim IsExpired As Boolean
    End Structure
    Public Structure Graphic_Structure
        Dim Texture As Integer
        Dim Pos As Vector2D
        ''' <summary>
        ''' Whole degrees, kept within 0..359 by RenderGraphics.
        ''' </summary>
        Dim Angle As Integer
        Dim Width As Integer
        Dim Height As Integer
        Dim IsExpired As Boolean
        ''' <summary>
        ''' Turn rate in degrees per unit of HiResTimer time, where 0 means no spin. lTime is the
        ''' timer reading up to which turning has been applied.
        ''' </summary>
        Dim VelocityA As Single
        Dim lTime As Single
    End Structure
    Public Enum Object_Category
        none = 0
        Button = 1
        Graphic = 2
        TextBox = 3
    End Enum
    Public Structure Pick_Structure
        Dim Type As Object_Category
        ''' <summary>
        ''' Index into Buttons or Graphics, chosen by Type.
        ''' </summary>
        Dim CategoryRef As Integer
        Dim ItemRef As Integer
    End Structure
    ''' <summary>
    ''' File form of a button: the texture is stored by path instead of handle so it can be
    ''' registered again on load, and there is no IsExpired because only live items are saved.
    ''' </summary>
    Public Structure Reduced_Buttons
        Dim Texture As String
        Dim Pos As Vector2D
        Dim Width As Integer
        Dim Height As Integer
        Dim Action As GUI.ButtonEnum
    End Structure
    Public Structure Reduced_Graphics
        Dim Texture As String
        Dim Pos As Vector2D
        Dim Angle As Integer
        Dim Width As Integer
        Dim Height As Integer
        Dim VelocityA As Single
    End Structure
End Class
