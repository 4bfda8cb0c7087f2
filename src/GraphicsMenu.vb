' Holds one menu screen of clickable buttons and decorative graphics that can rotate, plus an
' optional effects layer, and supports picking, editing, drawing, saving and loading it. Buttons
' and graphics live in arrays that grow by one slot per add, with a counter holding the last
' index. Deleting an item only marks it expired, so every other index stays valid. Each frame,
' Render advances rotations, builds and sorts a render list, then draws the background, the list
' and finally the buttons. SaveMenu turns the live items into records that name textures by path.
' LoadMenu reads those records back and re-adds them, scaled from the saved resolution to the
' current one.
Imports AdvanceMath
Public Class GraphicsMenu
    ''' <summary>
    ''' Texture fields in items are indexes into this manager, which also turns them back into paths
    ''' when saving.
    ''' </summary>
    Private TMan As TextureManager
    Private Grafix As DX_Grafix

    ''' <summary>
    ''' Staging arrays for the file format: CompileReduced fills them before saving, and LoadMenu
    ''' fills them before CompileMenu turns them back into live items.
    ''' </summary>
    Private ReducedButtons() As Reduced_Buttons
    Private ReducedGraphics() As Reduced_Graphics

    ''' <summary>
    ''' Resolution stored in the loaded file; only LoadMenu sets it, and
    ''' AddReducedButton/AddReducedGraphic divide by it, so it must be loaded first.
    ''' </summary>
    Private SWidth As Integer
    Private SHeight As Integer

    ''' <summary>
    ''' -1 means no background; Render and SaveMenu both test for it.
    ''' </summary>
    Private BackgroundTex As Integer = -1

    Private Buttons() As ButtonStructure
    ''' <summary>
    ''' Index of the last button, not a count: -1 when empty, so the array holds nButtons + 1 slots,
    ''' expired ones included.
    ''' </summary>
    Private nButtons As Integer = -1

    Private Graphics() As Graphic_Structure
    Private nGraphics As Integer = -1

    ''' <summary>
    ''' Decides whether PrepareRendering merges the effects render list; Effects_Show only sets it
    ''' once an Effects object exists.
    ''' </summary>
    Private ShowEffects As Boolean = False
    Private Effects As Effects
    Private EffectsPath As String

    ''' <summary>
    ''' Set by CheckInput while the mouse is up, so Renderbuttons can draw the hovered button
    ''' enlarged.
    ''' </summary>
    Private CurrentItem As Pick_Structure

    ''' <summary>
    ''' Rebuilt by PrepareRendering on every Render call; Ref indexes Graphics or the effects,
    ''' depending on Type.
    ''' </summary>
    Public RenderList() As Level_Editor.RenderList_Structure
#Region " Data Structures "
    ''' <summary>
    ''' Pos is the box's top-left corner as passed to DrawTexturedBox; Action is what CheckInput
    ''' reports when the button is clicked.
    ''' </summary>
    Public Structure ButtonStructure
        Dim Texture As Integer
        Dim Pos As Vector2D
        Dim Width As Integer
        Dim Height As Integer
        Dim Action As GUI.ButtonEnum
        Dim IsExpired As Boolean
    End Structure
    ''' <summary>
    ''' Angle is kept in whole degrees in [0, 360); VelocityA is degrees per HiResTimer time unit;
    ''' lTime is the timer value up to which rotation has been applied; Scaling doubles as the Z
    ''' sort key.
    ''' </summary>
    Public Structure Graphic_Structure
        Dim Texture As Integer
        Dim Pos As Vector2D
        Dim Angle As Integer
        Dim Scaling As Single
        Dim Width As Integer
        Dim Height As Integer
        Dim IsExpired As Boolean
        Dim VelocityA As Single
        Dim lTime As Single
    End Structure
    Public Enum Object_Category
        none = 0
        Button = 1
        Graphic = 2
    End Enum
    ''' <summary>
    ''' CategoryRef indexes Buttons or Graphics, depending on Type; with Type none, every accessor
    ''' below ignores the pick.
    ''' </summary>
    Public Structure Pick_Structure
        Dim Type As Object_Category
        Dim CategoryRef As Integer
        Dim ItemRef As Integer
    End Structure
    ''' <summary>
    ''' File form of a button: the texture is named by path, because texture indexes only hold
    ''' within one TextureManager session.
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
        Dim Scaling As Single
        Dim Width As Integer
        Dim Height As Integer
        Dim VelocityA As Single
    End Structure
#End Region
#Region " Implementation "
    ''' <summary>
    ''' Only stores the shared device wrapper and texture manager; no items, background or effects
    ''' exist until added or loaded.
    ''' </summary>
    Public Sub New(ByRef graf As DX_Grafix, ByRef tex As TextureManager)
        MyBase.New()

        Grafix = graf
        TMan = tex

        ShowEffects = False
    End Sub

    Public Sub SetBackgroundTexture(ByVal path As String)
        BackgroundTex = TMan.AddTexture(Grafix.Device, path)
    End Sub

    ''' <summary>
    ''' The reference Item is set relative to the base resolution (eg. 1280x1024). Supaya mudah dinaikkan untuk resolution lebih besar
    ''' </summary>
    ''' <param name="p">Reference Item</param>
    ''' <param name="Tex">Texture Index</param>
    ''' <returns>An Index</returns>
    ''' <remarks></remarks>
    Public Function AddButton(ByVal p As Vector2D, ByVal Tex As Integer) As Integer
        ' Size comes from the texture itself, and Action defaults to ExitGame until set through
        ' the default property.
        nButtons += 1
        ReDim Preserve Buttons(nButtons)
        Buttons(nButtons).Pos = p
        Buttons(nButtons).Texture = Tex
        TMan.GetDimensions(Tex, Buttons(nButtons).Width, Buttons(nButtons).Height)
        Buttons(nButtons).Action = GUI.ButtonEnum.ExitGame
        Return nButtons
    End Function
    ''' <summary>
    ''' Unlike the other overload, this one leaves Action at the enum's zero value.
    ''' </summary>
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
        Dim SFactorW As Single
        Dim SFactorH As Single

        ' Scales from the saved resolution to the current one: saved at 1280x1024 and shown at
        ' 1600x1200, SFactorW is 1.25, so X 100 becomes 125 and width 200 becomes 250.
        SFactorW = ScreenWidth / SWidth
        SFactorH = ScreenHeight / SHeight

        nButtons += 1
        ReDim Preserve Buttons(nButtons)
        Buttons(nButtons).Pos.X = p.Pos.X * SFactorW
        Buttons(nButtons).Pos.Y = p.Pos.Y * SFactorH
        ' Loads the texture by its stored path and keeps the index the manager returns.
        Buttons(nButtons).Texture = TMan.AddTexture(Grafix.Device, p.Texture)
        Buttons(nButtons).Width = CInt(p.Width * SFactorW)
        Buttons(nButtons).Height = CInt(p.Height * SFactorH)
        Buttons(nButtons).Action = p.Action
        Buttons(nButtons).IsExpired = False
    End Sub 'Uses resolution independent graphicsmenu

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
        Dim SFactorW As Single
        Dim SFactorH As Single

        SFactorW = ScreenWidth / SWidth
        SFactorH = ScreenHeight / SHeight

        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Pos.X = p.Pos.X * SFactorW
        Graphics(nGraphics).Pos.Y = p.Pos.Y * SFactorH
        Graphics(nGraphics).Angle = p.Angle
        Graphics(nGraphics).Texture = TMan.AddTexture(Grafix.Device, p.Texture)
        Graphics(nGraphics).Width = CInt(p.Width * SFactorW)
        Graphics(nGraphics).Height = CInt(p.Height * SFactorH)
        Graphics(nGraphics).VelocityA = p.VelocityA
        ' Starts the rotation clock at creation, so the first update turns the graphic only by the
        ' time since it was added.
        Graphics(nGraphics).lTime = CSng(HiResTimer.GetTime)
        Graphics(nGraphics).Scaling = p.Scaling
        Graphics(nGraphics).IsExpired = False
    End Sub

    ''' <summary>
    ''' Default property, so menu(n) reads or sets button n's action; an out-of-range index reads
    ''' back the enum's zero value, and a write to one is ignored.
    ''' </summary>
    Default Public Property ButtonAction(ByVal n As Integer) As GUI.ButtonEnum
        Get
            If n > -1 And n <= nButtons Then
                ButtonAction = Buttons(n).Action
            Else

            End If
        End Get
        Set(ByVal Value As GUI.ButtonEnum)
            If n > -1 And n <= nButtons Then
                Buttons(n).Action = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' No range check here; setting restarts the rotation clock, so the new speed does not apply to
    ''' time already elapsed.
    ''' </summary>
    Public Property Graphics_Velocity(ByVal n As Integer) As Single
        Get
            Return Graphics(n).VelocityA
        End Get
        Set(ByVal value As Single)
            Graphics(n).VelocityA = value
            Graphics(n).lTime = CSng(HiResTimer.GetTime)
        End Set
    End Property
    ''' <summary>
    ''' Scaling is also used as the Z value by GetGraphicsRenderList, so changing it changes draw
    ''' order.
    ''' </summary>
    Public Property Graphics_Scaling(ByVal item As Integer) As Single
        Get
            If item > -1 And item <= nGraphics Then
                Graphics_Scaling = Graphics(item).Scaling
            Else

            End If
        End Get
        Set(ByVal Value As Single)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Scaling = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the last index (count minus one), counting expired items; the argument is not used.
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
    ''' Returns a copy of the structure, so changing the result does not change the stored graphic.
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

    ''' <summary>
    ''' While the button is pressed, returns the action of the button under p, or Blank; while it is
    ''' up, only records the hovered button for Renderbuttons and returns Blank, or the enum's zero
    ''' value when nothing is hovered.
    ''' </summary>
    Public Function CheckInput(ByRef p As Vector2D, ByVal MouseDown As Boolean) As GUI.ButtonEnum
        Dim b As Integer
        If MouseDown Then
            b = PickButton(p)
            If b <> -1 Then
                CheckInput = Buttons(b).Action
            Else
                CheckInput = GUI.ButtonEnum.Blank
            End If
        Else
            b = PickButton(p)
            If b <> -1 Then
                CurrentItem.Type = Object_Category.Button
                CurrentItem.CategoryRef = b
                CheckInput = GUI.ButtonEnum.Blank
            Else
                CurrentItem.Type = Object_Category.none
            End If
        End If
    End Function
    ''' <summary>
    ''' Buttons win over graphics. When neither is hit, the result is False, Type becomes none and
    ''' CategoryRef is left as it was.
    ''' </summary>
    Public Function SuperPick(ByVal p As Vector2D, ByRef PS As Pick_Structure) As Boolean
        Dim n As Integer
        n = PickButton(p)
        If n <> -1 Then
            PS.Type = Object_Category.Button
            PS.CategoryRef = n
            SuperPick = True
        Else
            n = PickGraphics(p)
            If n <> -1 Then
                PS.Type = Object_Category.Graphic
                PS.CategoryRef = n
                SuperPick = True
            Else
                PS.Type = Object_Category.none
            End If
        End If
    End Function
    ''' <summary>
    ''' Among live graphics containing pos, picks the one with the shortest diagonal, so a small
    ''' item on top of a large one stays selectable. For example, a 100x100 graphic (diagonal about
    ''' 141) and a 30x40 one (diagonal 50) both under the point give the 30x40.
    ''' </summary>
    Public Function PickGraphics(ByVal pos As Vector2D) As Integer
        Dim c As Integer
        Dim d, Dist As Single
        Dim cP As Vector2D

        PickGraphics = -1
        For c = 0 To nGraphics
            If Not Graphics(c).IsExpired Then
                cP = Graphics(c).Pos
                If IsInRect(pos, cP, Graphics(c).Width, Graphics(c).Height) Then
                    d = GetDistance(New Vector2D(), New Vector2D(Graphics(c).Width, Graphics(c).Height))
                    ' Dist starts at 0, so the first hit is always taken; the strict < keeps the
                    ' earlier index on equal sizes.
                    If Dist = 0 Or d < Dist Then
                        PickGraphics = c
                        Dist = d
                    End If
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns the first live button in index order whose rectangle holds pos, with no preference
    ''' by size; -1 when none does.
    ''' </summary>
    Public Function PickButton(ByVal pos As Vector2D) As Integer
        Dim cP As Vector2D
        Dim c As Integer
        For c = 0 To nButtons
            cP = Buttons(c).Pos
            If Not Buttons(c).IsExpired And IsInRect(pos, cP, Buttons(c).Width, Buttons(c).Height) Then
                Return c
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Marks the item expired instead of removing it, so other indexes stay valid; picking, drawing
    ''' and saving all skip expired items.
    ''' </summary>
    Public Sub DeleteItem(ByVal n As Pick_Structure)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Buttons(n.CategoryRef).IsExpired = True
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Graphics(n.CategoryRef).IsExpired = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' For a none pick or an out-of-range index, no Return runs and the default Vector2D comes
    ''' back.
    ''' </summary>
    Public Function GetPos(ByVal n As Pick_Structure) As Vector2D
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Return Buttons(n.CategoryRef).Pos
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Return Graphics(n.CategoryRef).Pos
            Else

            End If
        Else

        End If
    End Function
    Public Sub SetPos(ByVal n As Pick_Structure, ByVal p As Vector2D)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Buttons(n.CategoryRef).Pos = p
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Graphics(n.CategoryRef).Pos = p
            End If
        End If
    End Sub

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
    ''' The ByRef arguments are only read; no texture or scaling is changed.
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
    ''' p becomes the box centre, Pos plus half the size: Pos (10,20) with 100x40 gives (60,40). The
    ''' angle is reported as 0 even for rotated graphics; for a none pick the outputs are left
    ''' untouched.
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

    ''' <summary>
    ''' Width and Height are kept, so the new texture is stretched to the existing box.
    ''' </summary>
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
    ''' For a none pick or an out-of-range index, no Return runs and 0 comes back.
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
            Else

            End If
        Else

        End If
    End Function

    ''' <summary>
    ''' One entry per graphic slot, expired ones included; RenderGraphicsItem skips those at draw
    ''' time. With nGraphics at -1, ReDim gives an empty array.
    ''' </summary>
    Public Function GetGraphicsRenderList() As Level_Editor.RenderList_Structure()
        Dim c As Integer
        Dim RL() As Level_Editor.RenderList_Structure

        ReDim RL(nGraphics)

        For c = 0 To nGraphics
            RL(c).Type = Level_Editor.RenderList_Type.Graphic
            RL(c).Z = Graphics(c).Scaling
            RL(c).Ref = c
        Next

        Return RL
    End Function

    ''' <summary>
    ''' Effects are advanced once per frame before their entries are merged with the graphics, so
    ''' both are ordered together.
    ''' </summary>
    Public Sub PrepareRendering()
        If ShowEffects Then
            Me.Effects.Update()
            RenderList = CombineSortRenderListArray(GetGraphicsRenderList, Me.Effects.GetRenderList)
        Else
            RenderList = GetGraphicsRenderList()
            SortRenderListArray(RenderList)
        End If
    End Sub
    ''' <summary>
    ''' Rotation is updated before the list is built, and buttons are drawn last, so they always sit
    ''' above graphics and effects.
    ''' </summary>
    Public Sub Render()
        UpdateGraphics()
        PrepareRendering()

        Dim c As Integer

        'Render Background
        If BackgroundTex <> -1 Then
            Grafix.DrawBackground(BackgroundTex)
        End If

        'Render graphic objects and effects
        For c = 0 To RenderList.Length - 1
            If RenderList(c).Type = Level_Editor.RenderList_Type.Graphic Then
                RenderGraphicsItem(RenderList(c).Ref)
            Else
                ' Non-graphic entries only appear when the effects list was merged in, which
                ' PrepareRendering does only while ShowEffects is set.
                Me.Effects.RenderItem(RenderList(c).Ref)
            End If
        Next

        'Render Buttons
        Renderbuttons()
    End Sub
    ''' <summary>
    ''' Advances each rotating graphic by the whole degrees earned since its lTime; graphics with
    ''' zero velocity keep their angle.
    ''' </summary>
    Public Sub UpdateGraphics()
        Dim c As Integer
        Dim t As Vector2D
        Dim lTime As Single
        For c = 0 To nGraphics
            If Not Graphics(c).IsExpired Then
                t = Graphics(c).Pos + New Vector2D(CSng(Graphics(c).Width * 0.5), CSng(Graphics(c).Height * 0.5))

                If Graphics(c).VelocityA <> 0 Then
                    lTime = CSng(HiResTimer.GetTime)
                    ' CInt rounds to the nearest degree: at VelocityA 90 with 0.51 elapsed, 45.9
                    ' becomes 46 degrees, and lTime then moves on by 46/90.
                    Graphics(c).Angle += CInt(Graphics(c).VelocityA * (lTime - Graphics(c).lTime))
                    ' One wrap brings a normal step back into [0, 360) in either direction of
                    ' spin.
                    If Graphics(c).Angle >= 360 Then Graphics(c).Angle -= 360
                    If Graphics(c).Angle < 0 Then Graphics(c).Angle += 360
                    ' The clock moves on only by the time the whole degrees took, so a part of a
                    ' degree still to turn carries over to the next update.
                    Graphics(c).lTime += CInt(Graphics(c).VelocityA * (lTime - Graphics(c).lTime)) / Graphics(c).VelocityA
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws one graphic rotated about its centre, Pos plus half its size, which is the order-aware
    ''' path Render uses.
    ''' </summary>
    Private Sub RenderGraphicsItem(ByVal i As Integer)
        If Not Graphics(i).IsExpired Then
            Dim t As Vector2D = Graphics(i).Pos + New Vector2D(CSng(Graphics(i).Width * 0.5), CSng(Graphics(i).Height * 0.5))
            Grafix.DrawintTexturedBox(t, Graphics(i).Angle, Graphics(i).Width, Graphics(i).Height, Graphics(i).Texture, True)
        End If
    End Sub
    ''' <summary>
    ''' Draws all live graphics in index order with no Z sorting.
    ''' </summary>
    Private Sub RenderGraphics()
        Dim c As Integer
        Dim t As Vector2D

        For c = 0 To nGraphics
            If Not Graphics(c).IsExpired Then
                t = Graphics(c).Pos + New Vector2D(CSng(Graphics(c).Width * 0.5), CSng(Graphics(c).Height * 0.5))
                Grafix.DrawintTexturedBox(t, Graphics(c).Angle, Graphics(c).Width, Graphics(c).Height, Graphics(c).Texture, True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' The hovered button is grown by the Button_MouseScaleOver fraction and shifted by half the
    ''' growth so it stays centred. With a factor of 0.2, a 100x50 button at (200,100) is drawn at
    ''' (190,95) as 120x60.
    ''' </summary>
    Private Sub Renderbuttons()
        Dim c, Width, Height As Integer
        Dim t As Vector2D
        If CurrentItem.Type = Object_Category.Button Then
            For c = 0 To nButtons
                If Not Buttons(c).IsExpired Then
                    If c = CurrentItem.CategoryRef Then
                        t.X = CSng(Buttons(c).Pos.X - (Buttons(c).Width * (Button_MouseScaleOver * 0.5)))
                        t.Y = CSng(Buttons(c).Pos.Y - (Buttons(c).Height * (Button_MouseScaleOver * 0.5)))

                        Width = CInt(Buttons(c).Width + (Buttons(c).Width * Button_MouseScaleOver))
                        Height = CInt(Buttons(c).Height + (Buttons(c).Height * Button_MouseScaleOver))

                        Grafix.DrawTexturedBox(t, Width, Height, Buttons(c).Texture, True)
                    Else
                        t = Buttons(c).Pos
                        Grafix.DrawTexturedBox(t, Buttons(c).Width, Buttons(c).Height, Buttons(c).Texture, True)
                    End If
                End If

            Next
        Else
            For c = 0 To nButtons
                If Not Buttons(c).IsExpired Then
                    t = Buttons(c).Pos
                    Grafix.DrawTexturedBox(t, Buttons(c).Width, Buttons(c).Height, Buttons(c).Texture, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each call replaces the effects object with a new one sized to the current screen.
    ''' ShowEffects is set only if the file loads, and a failure is rethrown naming the path.
    ''' </summary>
    Public Sub Effects_LoadFromFile(ByVal Path As String)
        Effects = New Effects(Grafix, TMan, New Camera)
        Me.Effects.ScreenWidth = ScreenWidth
        Me.Effects.ScreenHeight = ScreenHeight
        Try
            Me.Effects.FromFile(Path)
            ShowEffects = True
        Catch ex As Exception
            Throw New Exception(String.Format("Failed to load effects file ({0})", Path))
        End Try
    End Sub 'Loads Particle and Contraption from file and create an effects object
    ''' <summary>
    ''' Pause, unpause and show do nothing until effects have been loaded.
    ''' </summary>
    Public Sub Effects_Pause()
        If Me.Effects IsNot Nothing Then
            Me.Effects.Pause()
        End If
    End Sub
    Public Sub Effects_UnPause()
        If Me.Effects IsNot Nothing Then
            Me.Effects.Unpause()
        End If
    End Sub
    Public Sub Effects_Show()
        If Me.Effects IsNot Nothing Then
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
    ''' False when no effects are loaded.
    ''' </summary>
    Public ReadOnly Property Effects_IsPaused() As Boolean
        Get
            Return Me.Effects IsNot Nothing AndAlso Me.Effects.IsPaused
        End Get
    End Property

    ''' <summary>
    ''' Path of the background texture, or an empty string when none is set.
    ''' </summary>
    Public ReadOnly Property BackgroundTexture() As String
        Get
            If BackgroundTex <> -1 Then
                Return TMan.GetTexturePath(BackgroundTex)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies only live items into the reduced arrays, so indexes are compacted on save. Positions
    ''' and sizes are stored in current screen units, and SaveMenu writes the matching resolution
    ''' beside them.
    ''' </summary>
    Private Sub CompileReduced()
        Dim count As Integer
        Dim c As Integer

        ' ReDim to -1 gives an empty array, so a menu with no live buttons saves a count of -1.
        ReDim ReducedButtons(-1)

        count = -1
        For c = 0 To nButtons
            If Not Buttons(c).IsExpired Then
                count += 1
                ReDim Preserve ReducedButtons(count)
                ReducedButtons(count).Texture = TMan.GetTexturePath(Buttons(c).Texture)
                ReducedButtons(count).Width = Buttons(c).Width
                ReducedButtons(count).Height = Buttons(c).Height
                ReducedButtons(count).Pos = Buttons(c).Pos
                ReducedButtons(count).Action = Buttons(c).Action
            End If
        Next

        ReDim ReducedGraphics(-1)

        count = -1
        For c = 0 To nGraphics
            If Not Graphics(c).IsExpired Then
                count += 1
                ReDim Preserve ReducedGraphics(count)
                ReducedGraphics(count).Texture = TMan.GetTexturePath(Graphics(c).Texture)
                ReducedGraphics(count).Angle = Graphics(c).Angle
                ReducedGraphics(count).Width = Graphics(c).Width
                ReducedGraphics(count).Height = Graphics(c).Height
                ReducedGraphics(count).Pos = Graphics(c).Pos
                ReducedGraphics(count).VelocityA = Graphics(c).VelocityA
                ReducedGraphics(count).Scaling = Graphics(c).Scaling
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends the loaded records to whatever items already exist; the arrays are not cleared
    ''' first.
    ''' </summary>
    Private Sub CompileMenu()
        Dim c As Integer

        ' A saved effects path turns effects on and loads them before the items are added.
        If EffectsPath <> "" Then
            ShowEffects = True
            Effects_LoadFromFile(EffectsPath)
        End If

        For c = 0 To ReducedButtons.Length - 1
            AddReducedButton(ReducedButtons(c))
        Next

        For c = 0 To ReducedGraphics.Length - 1
            AddReducedGraphic(ReducedGraphics(c))
        Next

    End Sub
    ''' <summary>
    ''' File layout, in order: screen width and height, then the background path length and
    ''' characters, then the effects path length and characters, then the last button index and the
    ''' button records, then the last graphic index and the graphic records. LoadMenu reads them
    ''' back in exactly this order. File number 1 is used throughout.
    ''' </summary>
    Public Sub SaveMenu(ByVal path As String)
        Dim StrLen As Integer = 0

        CompileReduced()
        FileOpen(1, path, OpenMode.Binary)

        ' The current resolution is saved so LoadMenu can rescale positions and sizes to whatever
        ' screen it runs on.
        FilePut(1, ScreenWidth)
        FilePut(1, ScreenHeight)

        Dim s As String
        If BackgroundTex <> -1 Then
            s = TMan.GetTexturePath(BackgroundTex)
            StrLen = s.Length
            FilePut(1, StrLen)
            FilePut(1, s, , False)
        Else
            ' Without a background, a zero length and an empty string are written, so the reader
            ' skips no bytes.
            FilePut(1, 0)
            FilePut(1, "", , False)
        End If

        ' The effects file name is saved only while effects are shown; otherwise an empty path is
        ' written.
        If ShowEffects Then
            If Me.Effects.FileName <> "" Then
                s = Me.Effects.FileName
            Else
                s = ""
            End If
        Else
            s = ""
        End If

        StrLen = s.Length
        FilePut(1, StrLen)
        FilePut(1, s, , False)

        ' Last index rather than count: -1 means no records follow, which lets LoadMenu ReDim
        ' straight to it.
        StrLen = ReducedButtons.Length - 1
        FilePut(1, StrLen)
        If StrLen > -1 Then FilePut(1, ReducedButtons, , False)

        StrLen = ReducedGraphics.Length - 1
        FilePut(1, StrLen)
        If StrLen > -1 Then FilePut(1, ReducedGraphics, , False)

        FileClose(1)
    End Sub


    Public Sub LoadMenu(ByVal path As String)
        Dim StrLen As Integer = 0

        CompileReduced()

        ' The read order must match the write order in SaveMenu exactly.
        FileOpen(1, path, OpenMode.Binary)
        Try
            FileGet(1, SWidth)
            FileGet(1, SHeight)

            FileGet(1, StrLen)

            ' In binary mode FileGet fills the string's existing length, so the buffer is made
            ' StrLen characters long to read exactly the stored path.
            Dim s As New String(" "c, StrLen)
            FileGet(1, s, , False)
            ' A zero length leaves s empty, so no background is loaded.
            If s <> "" And s <> Nothing And s <> " " Then
                BackgroundTex = TMan.AddTexture(Grafix.Device, s)
            End If

            FileGet(1, StrLen)
            ' Same fixed-length buffer technique as for the background path; CompileMenu loads
            ' effects only when this is not empty.
            EffectsPath = New String(" "c, StrLen)
            FileGet(1, EffectsPath, , False)

            FileGet(1, StrLen)
            ' ReDim to -1 yields an empty array, and records are read only when the saved last
            ' index is 0 or more.
            ReDim ReducedButtons(StrLen)
            If StrLen > -1 Then
                FileGet(1, ReducedButtons, , False, False)
            End If

            FileGet(1, StrLen)
            ReDim ReducedGraphics(StrLen)
            If StrLen > -1 Then FileGet(1, ReducedGraphics, , False, False)
        Finally
            FileClose(1)
        End Try

        ' Scales the loaded records from SWidth/SHeight to the current screen and adds them as
        ' live items.
        CompileMenu()
    End Sub
#End Region

End Class
