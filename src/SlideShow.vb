''' <summary>
''' Runs a small 2D show made of two lists: graphics, each a textured box or a line of text, and
''' slides, each moving one graphic through a series of frames. Every frame blends position, angle
''' and scaling from a start pose to an end pose over its Time. A caller builds the show through the
''' Add methods and the indexed properties, or loads it with LoadMenu, then calls StartAnim and, on
''' each tick, Update followed by Render. Update reads a high-resolution timer, moves each slide
''' forwards or, when Reversed, backwards, and writes the blended pose into the graphic the slide
''' names; Render sorts the graphics by Level and draws them over an optional background. Graphics
''' and slides are addressed by index, and deleting a graphic only flags it expired, so indices stay
''' valid until SaveMenu compacts both lists into the saved form and remaps slide references.
''' </summary>
Public Class SlideShow
    '=======================================================================================
    '====================================== Structures =====================================
    '=======================================================================================
    Public Enum Graphic_Type
        ''' <summary>
        ''' Decides how RenderGraphicsItem draws an item: Graphic draws the texture in Frames(0),
        ''' and Text draws the Text field with the font renderer.
        ''' </summary>
        Graphic = 0
        Text = 1
    End Enum
    ''' <summary>
    ''' Indices of the graphics in the level-complete show ("effects\level complete new 2") that
    ''' GameEngine.OnLevelComplete fills with the time and the crystal counts.
    ''' </summary>
    Public Enum Graphics_Enum
        FirstTime = 0
        SecondTimeText = 1
        FirstCrystalCount = 2
        FirstCrystalCountText = 3
        SecondCrystalCount = 4
        SecondCrystalCountText = 5
    End Enum
    ''' <summary>
    ''' Only Graphic is acted on by the pick, delete, position, size and texture methods below; a
    ''' Pick_Structure of any other category makes them do nothing or return the type's default.
    ''' </summary>
    Public Enum Object_Category
        none = 0
        Graphic = 1
        Frame = 2
        Text = 3
    End Enum

    ''' <summary>
    ''' One old-to-new index pair, recorded by CompileReduced when dropping expired graphics moves a
    ''' later graphic to a lower position.
    ''' </summary>
    Private Structure Mod_Struc
        Dim iOld As Integer
        Dim iNew As Integer
    End Structure
    ''' <summary>
    ''' Color is a packed ARGB integer passed to Color.FromArgb when the text is drawn, and Size
    ''' goes straight to the font renderer.
    ''' </summary>
    Public Structure Text_Structure
        Dim Text As String
        Dim Size As Integer
        Dim Color As Integer
    End Structure
    ''' <summary>
    ''' Filled by SuperPick: for a graphic hit, CategoryRef holds its index in Graphics; ItemRef is
    ''' not set there.
    ''' </summary>
    Public Structure Pick_Structure
        Dim Type As Object_Category
        Dim CategoryRef As Integer
        Dim ItemRef As Integer
    End Structure
    ''' <summary>
    ''' One leg of a slide. Points(0) and Points(1) are the start and end poses (position plus
    ''' angle), and Scaling(0) and Scaling(1) are the matching scalings; Update blends from the
    ''' first to the second as the slide's time runs from 0 to Time. Both arrays are read at indices
    ''' 0 and 1 only.
    ''' </summary>
    Public Structure Frame_Structure
        Dim Points() As Physics2DDotNet.ALVector2D
        Dim Scaling() As AdvanceMath.Vector2D
        ''' <summary>
        ''' Duration of this leg, in the same units as differences of HiResTimer.GetTime after
        ''' scaling by SpeedMult; zero makes Update show the start pose only.
        ''' </summary>
        Dim Time As Single
        Dim Visible As Boolean
    End Structure
    ''' <summary>
    ''' A slide, the running animation of one graphic. Graphic indexes Graphics, nFrames is the
    ''' highest index in Frames rather than the count, and CurrentTime is the time elapsed within
    ''' CurrentFrame. bCompleted is set the first time a run passes its last frame (its first frame
    ''' when reversed) and stays set while repeating, until ResetSlides or a change of Reversed
    ''' clears it.
    ''' </summary>
    Public Structure Animation_Structure
        Dim Graphic As Integer
        Dim Frames() As Frame_Structure
        Dim nFrames As Integer
        Dim CurrentTime As Single
        Dim CurrentFrame As Integer
        Dim IsExpired As Boolean
        Dim bRepeat As Boolean
        Dim bCompleted As Boolean
    End Structure
    ''' <summary>
    ''' A live show item. Pos is the centre of the box, since PickGraphics subtracts half the size
    ''' to get the corner, and Level is the Z value that orders drawing. Frames holds texture
    ''' indices with nFrames as its highest index, and a texture index of -1 means nothing is drawn.
    ''' Only Frames(0) is drawn; CurrentFrame, Speed and LastTime are stored, copied and saved, but
    ''' the drawing code does not read them.
    ''' </summary>
    Public Structure Graphics_Structure
        Dim Type As Graphic_Type
        Dim Pos As AdvanceMath.Vector2D
        Dim Scaling As AdvanceMath.Vector2D
        Dim Angle As Integer
        Dim Width As Integer
        Dim Height As Integer
        Dim Text As Text_Structure
        Dim nFrames As Integer
        Dim Frames() As Integer
        Dim Level As Single
        Dim Speed As Single
        Dim CurrentFrame As Integer
        Dim LastTime As Single
        Dim Visible As Boolean
        Dim IsExpired As Boolean
    End Structure
    ''' <summary>
    ''' Saved form of a slide: its frames, graphic index and repeat flag, with no play position, so
    ''' a loaded slide restarts at frame 0.
    ''' </summary>
    Public Structure Reduced_Animation
        Dim Graphic As Integer
        Dim Frames() As Frame_Structure
        Dim nFrames As Integer
        Dim bRepeat As Boolean
    End Structure
    ''' <summary>
    ''' Saved form of a graphic, with texture file paths in place of texture indices so they can be
    ''' loaded again through the texture manager; Width and Height are Single here.
    ''' </summary>
    Private Structure Reduced_Graphics
        Dim Type As Graphic_Type
        Dim Pos As AdvanceMath.Vector2D
        Dim Scaling As AdvanceMath.Vector2D
        Dim Angle As Integer
        Dim Width As Single
        Dim Height As Single
        Dim Text As Text_Structure
        Dim nFrames As Integer
        Dim Frames() As String
        Dim Level As Single
        Dim Speed As Single
        Dim CurrentFrame As Integer
        Dim Visible As Boolean
    End Structure
    '=====================================================================================
    '================================== Module Variables =================================
    '=====================================================================================
    '------- Grafix and video drivers
    Dim TMan As TextureManager
    Dim Grafix As DX_Grafix
    Dim Camera As Camera
    Dim FMan As FontRenderer

    ''' <summary>
    ''' Staging arrays between the file and the live lists: SaveMenu fills them through
    ''' CompileReduced and writes them, while LoadMenu reads them and CompileShow turns them back
    ''' into slides and graphics.
    ''' </summary>
    Dim ReducedFrames() As Reduced_Animation
    Dim ReducedGraphics() As Reduced_Graphics
    ''' <summary>
    ''' When True, Update runs every slide backwards through its frames.
    ''' </summary>
    Dim bReversed As Boolean
    ''' <summary>
    ''' Rebuilt and sorted on every Render call, so it always follows the current Levels.
    ''' </summary>
    Public RenderList() As Level_Editor.RenderList_Structure
    ''' <summary>
    ''' Screen size the loaded file was saved at, read by LoadMenu; AddReducedGraphic and
    ''' AddReducedFrame divide the current ScreenWidth and ScreenHeight by it to rescale
    ''' coordinates.
    ''' </summary>
    Dim SWidth As Integer
    Dim SHeight As Integer
    ''' <summary>
    ''' Texture index of the background, or -1 for none, in which case Render draws no background.
    ''' </summary>
    Dim BackgroundTex As Integer = -1
    Dim bComplete As Boolean
    ''' <summary>
    ''' Multiplies the elapsed time each Update applies: 2 plays twice as fast, 0.5 at half speed,
    ''' and 0 holds every slide in place while Update still applies the poses.
    ''' </summary>
    Public SpeedMult As Single = 1
    '------- SlideShow
    Private Graphics() As Graphics_Structure
    ''' <summary>
    ''' Highest used index in Graphics, -1 when empty; each Add grows the array by one with ReDim
    ''' Preserve and returns the new index.
    ''' </summary>
    Private nGraphics As Integer = -1
    Private Slides() As Animation_Structure
    ''' <summary>
    ''' Highest used index in Slides, -1 when empty, kept the same way as nGraphics.
    ''' </summary>
    Private nSlides As Integer = -1
    Private CurrentItem As Pick_Structure
    ''' <summary>
    ''' Timer readings: CTime is taken at the start of Update and LTime holds the previous one, so
    ''' CTime - LTime is the time since the last Update, StartAnim or ResetSlides.
    ''' </summary>
    Private CTime As Single
    Private LTime As Single
    ''' <summary>
    ''' Only gates the advance of slide times; Update recomputes poses whether or not this is set.
    ''' </summary>
    Private bRunning As Boolean
    '------- Constants
    Const FramePickRadius As Single = 10
    '=====================================================================================
    '=================================== Construction/ Destruction =======================
    '=====================================================================================
    Public Sub New(ByRef graf As DX_Grafix, ByRef tex As TextureManager, ByRef FontMan As FontRenderer)
        ' The device and texture manager are kept for loading textures and the font renderer for
        ' text items; the show creates its own Camera.
        Grafix = graf
        TMan = tex
        Camera = New Camera
        FMan = FontMan
        ' The show starts stopped and running forward, so nothing moves until StartAnim.
        bRunning = False
        bReversed = False
    End Sub
    '=====================================================================================
    '================================= Background ========================================
    '=====================================================================================
    Public Sub SetBackgroundTexture(ByVal path As String)
        ' The returned texture index is kept, and Render draws it before all graphics on every
        ' call.
        BackgroundTex = TMan.AddTexture(Grafix.Device, path)
    End Sub
    '=====================================================================================
    '================================ Overload Constructors ==============================
    '=====================================================================================
    ''' <summary>
    ''' A new one-frame picture centred on p, unscaled and visible. Graphics_Type and
    ''' Graphics_Text turn it into a text item.
    ''' </summary>
    Public Function AddGraphic(ByVal p As AdvanceMath.Vector2D, ByVal Tex As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        ' Type, Level and Angle are left at 0, so the item is a picture at the lowest Level.
        ' nFrames stays 0 to match the single texture, and the returned index is the one slides
        ' and the indexed properties use.
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Pos = p
        Graphics(nGraphics).Scaling = New AdvanceMath.Vector2D(1, 1)
        Graphics(nGraphics).Width = Width
        Graphics(nGraphics).Height = Height
        Graphics(nGraphics).Frames = New Integer() {Tex}
        Graphics(nGraphics).Visible = True
        Return nGraphics
    End Function
    ''' <summary>
    ''' Makes a new graphic with every field of the source except IsExpired, which is cleared, so
    ''' copying a deleted graphic yields a live one. No slide drives the copy until one is pointed
    ''' at it with Slide_Graphic or made by AddSlideCopy. iGraphicToCopy must be a valid index.
    ''' </summary>
    Public Function AddGraphicCopy(ByVal iGraphicToCopy As Integer) As Integer
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Angle = Graphics(iGraphicToCopy).Angle
        Graphics(nGraphics).CurrentFrame = Graphics(iGraphicToCopy).CurrentFrame
        ' The copy gets its own Frames array, so SetTexture or Graphics_Texture on one leaves the
        ' other as it is.
        Graphics(nGraphics).Frames = Graphics(iGraphicToCopy).Frames.Clone()
        Graphics(nGraphics).Height = Graphics(iGraphicToCopy).Height
        Graphics(nGraphics).IsExpired = False
        Graphics(nGraphics).LastTime = Graphics(iGraphicToCopy).LastTime
        Graphics(nGraphics).Level = Graphics(iGraphicToCopy).Level
        Graphics(nGraphics).nFrames = Graphics(iGraphicToCopy).nFrames
        Graphics(nGraphics).Pos.X = Graphics(iGraphicToCopy).Pos.X
        Graphics(nGraphics).Pos.Y = Graphics(iGraphicToCopy).Pos.Y
        Graphics(nGraphics).Scaling = Graphics(iGraphicToCopy).Scaling
        Graphics(nGraphics).Speed = Graphics(iGraphicToCopy).Speed
        Graphics(nGraphics).Text = Graphics(iGraphicToCopy).Text
        Graphics(nGraphics).Type = Graphics(iGraphicToCopy).Type
        Graphics(nGraphics).Visible = Graphics(iGraphicToCopy).Visible
        Graphics(nGraphics).Width = Graphics(iGraphicToCopy).Width
        Return nGraphics
    End Function
    ''' <summary>
    ''' Turns a saved graphic back into a live one: each texture path is loaded through the texture
    ''' manager into a texture index, and position and size are stretched from the saved screen to
    ''' the current one. For a file saved at 1024x768 and loaded at 1280x960, both factors are 1.25,
    ''' so Pos (400, 300) becomes (500, 375) and a width of 64 becomes 80. Scaling, Angle and Level
    ''' keep their saved values.
    ''' </summary>
    Private Function AddReducedGraphic(ByVal P As Reduced_Graphics) As Integer
        Dim i As Integer
        Dim scalex As Single
        Dim scaley As Single

        ' The / operator divides as floating point, so uneven screen ratios keep their fraction.
        scalex = CType(ScreenWidth / SWidth, Single)
        scaley = CType(ScreenHeight / SHeight, Single)

        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).nFrames = P.nFrames
        ReDim Graphics(nGraphics).Frames(P.nFrames)
        For i = 0 To P.nFrames
            Graphics(nGraphics).Frames(i) = TMan.AddTexture(Grafix.Device, P.Frames(i))
        Next i
        Graphics(nGraphics).Speed = P.Speed
        Graphics(nGraphics).Type = P.Type
        Graphics(nGraphics).Text.Text = P.Text.Text
        Graphics(nGraphics).Text.Size = P.Text.Size
        Graphics(nGraphics).Text.Color = P.Text.Color
        Graphics(nGraphics).Pos.X = P.Pos.X * scalex
        Graphics(nGraphics).Pos.Y = P.Pos.Y * scaley
        Graphics(nGraphics).Scaling = P.Scaling
        ' Width and Height are Integer in the live form, so the scaled Single is rounded: 50 at a
        ' factor of 1.25 gives 62.5, which becomes the even 62.
        Graphics(nGraphics).Width = P.Width * scalex
        Graphics(nGraphics).Height = P.Height * scaley
        Graphics(nGraphics).Visible = P.Visible
        Graphics(nGraphics).Angle = P.Angle
        Graphics(nGraphics).Level = P.Level
        Graphics(nGraphics).IsExpired = False
        Return nGraphics

    End Function
    ''' <summary>
    ''' Duplicates a slide together with a fresh copy of its graphic, so the new slide drives its
    ''' own item. The copy starts at the source's frame and time and carries over its completed
    ''' flag. iSlideToCopy must be a valid index.
    ''' </summary>
    Public Function AddSlideCopy(ByVal iSlideToCopy As Integer) As Integer
        nSlides += 1
        ReDim Preserve Slides(nSlides)

        Slides(nSlides).bCompleted = Slides(iSlideToCopy).bCompleted
        Slides(nSlides).bRepeat = Slides(iSlideToCopy).bRepeat
        Slides(nSlides).CurrentFrame = Slides(iSlideToCopy).CurrentFrame
        Slides(nSlides).CurrentTime = Slides(iSlideToCopy).CurrentTime
        Slides(nSlides).nFrames = Slides(iSlideToCopy).nFrames
        ReDim Slides(nSlides).Frames(Slides(nSlides).nFrames)
        For i = 0 To Slides(nSlides).nFrames
            ' Each Frame_Structure is copied with its own Points and Scaling arrays, so moving a
            ' pose in one slide leaves the other slide's path as it is.
            Slides(nSlides).Frames(i) = Slides(iSlideToCopy).Frames(i)
            Slides(nSlides).Frames(i).Points = Slides(iSlideToCopy).Frames(i).Points.Clone()
            Slides(nSlides).Frames(i).Scaling = Slides(iSlideToCopy).Frames(i).Scaling.Clone()
        Next i
        Slides(nSlides).IsExpired = False
        Slides(nSlides).Graphic = Me.AddGraphicCopy(Slides(iSlideToCopy).Graphic)
        Return nSlides
    End Function

    ''' <summary>
    ''' Turns a saved slide back into a live one at frame 0 and time 0, then stretches the start and
    ''' end positions of each frame by the factors AddReducedGraphic uses; angles and scalings keep
    ''' their values. The frames array is taken over without copying, so the stretching also changes
    ''' the arrays held by the passed entry. Graphic keeps its saved value, which indexes the
    ''' graphics in saved order.
    ''' </summary>
    Public Function AddReducedFrame(ByVal p As Reduced_Animation) As Integer
        Dim i As Integer
        Dim scalex As Single
        Dim scaley As Single

        scalex = CType(ScreenWidth / SWidth, Single)
        scaley = CType(ScreenHeight / SHeight, Single)

        nSlides += 1
        ReDim Preserve Slides(nSlides)
        Slides(nSlides).nFrames = p.nFrames
        Slides(nSlides).Frames = p.Frames
        Slides(nSlides).bRepeat = p.bRepeat
        Slides(nSlides).Graphic = p.Graphic
        Slides(nSlides).CurrentFrame = 0
        Slides(nSlides).CurrentTime = 0
        Slides(nSlides).bCompleted = False
        Slides(nSlides).IsExpired = False

        ' Both stored poses are scaled: with a saved width of 800 and a current width of 1600, a
        ' start X of 120 becomes 240.
        For i = 0 To Slides(nSlides).nFrames
            Slides(nSlides).Frames(i).Points(0).Linear.X = Slides(nSlides).Frames(i).Points(0).Linear.X * scalex
            Slides(nSlides).Frames(i).Points(0).Linear.Y = Slides(nSlides).Frames(i).Points(0).Linear.Y * scaley
            Slides(nSlides).Frames(i).Points(1).Linear.X = Slides(nSlides).Frames(i).Points(1).Linear.X * scalex
            Slides(nSlides).Frames(i).Points(1).Linear.Y = Slides(nSlides).Frames(i).Points(1).Linear.Y * scaley
        Next i

        Return nSlides
    End Function
    '=====================================================================================
    '============================ Display Containers / objects ===========================
    '=====================================================================================
    '==== Graphics / Text =====================================================================
    '__Graphics_Frames()
    Default Public Property Graphics_Frames(ByVal n As Integer) As Integer()
        Get
            ' This is the default property, so show(n) reads an item's array of texture indices,
            ' and an index outside 0..nGraphics returns Nothing. The returned array is the live
            ' one, so changing its elements changes the graphic.
            If n > -1 And n <= nGraphics Then
                Return Graphics(n).Frames
            Else
                Return Nothing
            End If

        End Get
        Set(ByVal Value As Integer())
            If n > -1 And n <= nGraphics Then
                Graphics(n).Frames = Value
                ' Keeps nFrames as the highest index of the new array, so four textures give
                ' nFrames 3; Value must not be Nothing.
                Graphics(n).nFrames = Graphics(n).Frames.Length - 1
            End If
        End Set
    End Property
    '__Graphics_nFrames()
    Public ReadOnly Property Graphics_nFrames(ByVal n As Integer) As Integer
        Get
            ' Returns the highest frame index, one less than the count. An index outside
            ' 0..nGraphics falls through and returns 0, as the other getters here with an empty
            ' Else do for their type's default.
            If n > -1 And n <= nGraphics Then
                Return Graphics(n).nFrames
            Else

            End If
        End Get
    End Property
    '__Graphics_AnimSpeed()
    Public Property Graphics_AnimSpeed(ByVal n As Integer) As Single
        Get
            If n > -1 And n <= nGraphics Then
                Return Graphics(n).Speed
            Else

            End If
        End Get
        Set(ByVal value As Single)
            If n > -1 And n <= nGraphics Then
                Graphics(n).Speed = value
            Else

            End If
        End Set
    End Property
    '__Graphics_Texture()
    Public Property Graphics_Texture(ByVal item As Integer, ByVal frame As Integer) As Integer
        Get
            ' The item and the frame must both be in range; otherwise the getter returns 0 and the
            ' setter does nothing.
            If item > -1 And item <= nGraphics Then
                If frame > -1 And frame <= Graphics(item).nFrames Then
                    Return Graphics(item).Frames(frame)
                Else

                End If
            Else

            End If
        End Get
        Set(ByVal value As Integer)
            If item > -1 And item <= nGraphics Then
                If frame > -1 And frame <= Graphics(item).nFrames Then
                    Graphics(item).Frames(frame) = value
                Else

                End If
            Else

            End If
        End Set

    End Property
    '__Graphics_Scaling()
    Public Property Graphics_Scaling(ByVal item As Integer) As AdvanceMath.Vector2D
        Get
            ' Out of range, the getter returns a zero vector and the setter ignores the value.
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Scaling
            Else

            End If
        End Get
        Set(ByVal value As AdvanceMath.Vector2D)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Scaling = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Level()
    Public Property Graphics_Level(ByVal item As Integer) As Single
        Get
            ' Level is the Z value copied into the render list, so a change takes effect at the
            ' next Render.
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Level
            Else

            End If
        End Get
        Set(ByVal value As Single)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Level = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Angle()
    Public Property Graphics_Angle(ByVal item As Integer) As Integer
        Get
            ' For a graphic that a slide drives, every Update overwrites Angle, Pos, Scaling and
            ' Visible, so values set through these properties last only on graphics no slide
            ' drives.
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Angle
            Else

            End If
        End Get
        Set(ByVal value As Integer)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Angle = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Pos()
    Public Property Graphics_Pos(ByVal item As Integer) As AdvanceMath.Vector2D
        Get
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Pos
            Else

            End If
        End Get
        Set(ByVal value As AdvanceMath.Vector2D)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Pos = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Visible()
    Public Property Graphics_Visible(ByVal item As Integer) As Boolean
        Get
            ' Hidden graphics are not drawn, but PickGraphics can still find them.
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Visible
            Else

            End If
        End Get
        Set(ByVal value As Boolean)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Visible = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Width()
    Public Property Graphics_Width(ByVal item As Integer) As Integer
        Get
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Width
            Else

            End If
        End Get
        Set(ByVal value As Integer)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Width = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Height()
    Public Property Graphics_Height(ByVal item As Integer) As Integer
        Get
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Height
            Else

            End If
        End Get
        Set(ByVal value As Integer)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Height = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Type()
    Public Property Graphics_Type(ByVal item As Integer) As Graphic_Type
        Get
            ' Switching to Text makes RenderGraphicsItem draw the Text field in place of the
            ' texture.
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Type
            Else

            End If
        End Get
        Set(ByVal value As Graphic_Type)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Type = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Text()
    Public Property Graphics_Text(ByVal item As Integer) As Text_Structure
        Get
            If item > -1 And item <= nGraphics Then
                Return Graphics(item).Text
            Else

            End If
        End Get
        Set(ByVal value As Text_Structure)
            If item > -1 And item <= nGraphics Then
                Graphics(item).Text = value
            Else

            End If
        End Set

    End Property
    '__Graphics_Count()
    Public ReadOnly Property Graphics_Count(ByVal n As Integer) As Integer
        Get
            ' The argument is ignored. The value is the highest index, not the number of graphics:
            ' an empty show gives -1 and three graphics give 2. Expired graphics are included.
            Return nGraphics
        End Get

    End Property
    '===========================================================================================
    '__Slides_Count()
    Public ReadOnly Property Slide_Count() As Integer
        Get
            ' The highest slide index, -1 when there are none, so callers loop For i = 0 To
            ' Slide_Count.
            Return nSlides
        End Get
    End Property

    '__Slide_nFrames()
    Public ReadOnly Property Slide_nFrames(ByVal Slide As Integer) As Integer
        Get
            If Slide > -1 And Slide <= nSlides Then
                Return Slides(Slide).nFrames
            Else

            End If
        End Get
    End Property

    '__Slide_Frame()
    Public Property Slide_Frame(ByVal Slide As Integer, ByVal frame As Integer) As Frame_Structure
        Get
            ' The returned Frame_Structure shares its Points and Scaling arrays with the slide, so
            ' editing their elements changes the slide.
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    Return Slides(Slide).Frames(frame)
                Else

                End If
            Else

            End If

            ' Reached only when either index is out of range; unlike the other getters here, this
            ' one throws rather than returning a default.
            Throw New Exception("Slide_Frame Error - doesnt exist")
        End Get
        Set(ByVal Value As Frame_Structure)
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    ' Replaces the whole frame, arrays included, so Value needs two Points and two
                    ' Scalings for Update to read.
                    Slides(Slide).Frames(frame) = Value
                Else

                End If
            Else

            End If

        End Set
    End Property


    '__Slide_Repeat()
    Public Property Slide_Repeat(ByVal Slide As Integer) As Boolean
        Get
            If Slide > -1 And Slide <= nSlides Then
                ' Read by Update when a run passes its end: a repeating slide wraps to the other
                ' end, any other slide holds there.
                Return Slides(Slide).bRepeat
            Else

            End If
        End Get
        Set(ByVal value As Boolean)
            If Slide > -1 And Slide <= nSlides Then
                Slides(Slide).bRepeat = value
            Else

            End If
        End Set

    End Property

    '__Slide_Graphic()
    Public Property Slide_Graphic(ByVal Slide As Integer) As Integer
        Get
            ' Changing it moves the animation to another graphic from the next Update, and the old
            ' graphic keeps its last pose.
            If Slide > -1 And Slide <= nSlides Then
                Return Slides(Slide).Graphic
            Else

            End If
        End Get
        Set(ByVal value As Integer)
            If Slide > -1 And Slide <= nSlides Then
                Slides(Slide).Graphic = value
            Else

            End If
        End Set

    End Property

    '__Slide_CurrentFrame()
    Public Property Slide_CurrentFrame(ByVal Slide As Integer) As Integer
        Get
            If Slide > -1 And Slide <= nSlides Then
                Return Slides(Slide).CurrentFrame
            Else

            End If
        End Get
        Set(ByVal value As Integer)
            ' Setting the frame also rewinds the time within it to 0, so the next Update shows
            ' that frame's start pose; a value outside 0..nFrames is ignored.
            If Slide > -1 And Slide <= nSlides Then
                If value > -1 And value <= Slides(Slide).nFrames Then
                    Slides(Slide).CurrentFrame = value
                    Slides(Slide).CurrentTime = 0
                Else

                End If
            Else

            End If
        End Set

    End Property

    ''' <summary>
    ''' Returns which end of the current frame is nearer in time: 0 during the first half and 1 from
    ''' the midpoint on. With Time 2, a CurrentTime of 0.7 gives 0 and 1.2 gives 1. An out-of-range
    ''' slide falls through and returns 0. Pairs with Slide_SetCurrentPoint to snap to that pose.
    ''' </summary>
    Public Function Slide_GetClosestPoint(ByVal Slide As Integer) As Integer
        If Slide > -1 And Slide <= nSlides Then
            If Slides(Slide).CurrentTime >= 0 And Slides(Slide).CurrentTime < Slides(Slide).Frames(Slides(Slide).CurrentFrame).Time * 0.5 Then
                Return 0
            Else
                Return 1
            End If
        Else

        End If
    End Function
    ''' <summary>
    ''' Moves the slide to the start (Point 0) or the end (any other value) of its current frame in
    ''' time, so the next Update shows Points(0) or Points(1) exactly; the frame itself does not
    ''' change.
    ''' </summary>
    Public Sub Slide_SetCurrentPoint(ByVal Slide As Integer, ByVal Point As Integer)
        If Slide > -1 And Slide <= nSlides Then
            If Point = 0 Then
                Slides(Slide).CurrentTime = 0
            Else
                Slides(Slide).CurrentTime = Slides(Slide).Frames(Slides(Slide).CurrentFrame).Time
            End If
        Else

        End If
    End Sub
    ''' <summary>
    ''' Shifts both poses of every frame by y, moving the whole path, while angles, scaling and
    ''' times keep their values; the graphic moves at the next Update.
    ''' </summary>
    Public Sub SlideOffsetY(ByVal slide As Integer, ByVal y As Integer)
        If slide > -1 And slide <= nSlides Then
            For i = 0 To Slides(slide).nFrames
                Slides(slide).Frames(i).Points(0).Linear.Y = Slides(slide).Frames(i).Points(0).Linear.Y + y
                Slides(slide).Frames(i).Points(1).Linear.Y = Slides(slide).Frames(i).Points(1).Linear.Y + y
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Shifts the path along X in the same way SlideOffsetY does along Y.
    ''' </summary>
    Public Sub SlideOffsetX(ByVal slide As Integer, ByVal x As Integer)
        If slide > -1 And slide <= nSlides Then
            For i = 0 To Slides(slide).nFrames
                Slides(slide).Frames(i).Points(0).Linear.X = Slides(slide).Frames(i).Points(0).Linear.X + x
                Slides(slide).Frames(i).Points(1).Linear.X = Slides(slide).Frames(i).Points(1).Linear.X + x
            Next i
        End If
    End Sub


    '__Frame_Point()
    Public Property Frame_Point(ByVal Slide As Integer, ByVal frame As Integer, ByVal Point As Integer) As Physics2DDotNet.ALVector2D
        Get
            ' Point 0 is the start pose and 1 the end pose. Any other value, or an out-of-range
            ' slide or frame, makes the getter return a zero vector and angle and the setter do
            ' nothing.
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    If Point = 0 Or Point = 1 Then
                        Return Slides(Slide).Frames(frame).Points(Point)
                    Else

                    End If
                Else

                End If
            Else

            End If

        End Get
        Set(ByVal value As Physics2DDotNet.ALVector2D)
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    If Point = 0 Or Point = 1 Then
                        Slides(Slide).Frames(frame).Points(Point) = value
                    Else

                    End If
                Else

                End If
            Else

            End If

        End Set
    End Property

    '__Frame_Scaling()
    Public Property Frame_Scaling(ByVal Slide As Integer, ByVal frame As Integer, ByVal Point As Integer) As AdvanceMath.Vector2D
        Get
            ' Same index rules as Frame_Point; Update blends Scaling(0) to Scaling(1) with the
            ' same fraction it uses for the position.
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    If Point = 0 Or Point = 1 Then
                        Return Slides(Slide).Frames(frame).Scaling(Point)
                    Else

                    End If
                Else

                End If
            Else

            End If

        End Get
        Set(ByVal value As AdvanceMath.Vector2D)
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    If Point = 0 Or Point = 1 Then
                        Slides(Slide).Frames(frame).Scaling(Point) = value
                    Else

                    End If
                Else

                End If
            Else

            End If

        End Set
    End Property
    '__Frame_Time()
    Public Property Frame_Time(ByVal Slide As Integer, ByVal frame As Integer) As Single
        Get
            ' A Time of 0 makes Update show this frame's start pose and move past it on the next
            ' forward step; larger values slow that leg down.
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    Return Slides(Slide).Frames(frame).Time
                Else

                End If
            Else

            End If

        End Get
        Set(ByVal value As Single)
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    Slides(Slide).Frames(frame).Time = value
                Else

                End If
            Else

            End If

        End Set
    End Property
    '__Frame_Visible()
    Public Property Frame_Visible(ByVal Slide As Integer, ByVal frame As Integer) As Boolean
        Get
            ' Copied onto the graphic's Visible on every Update while this frame is current, so a
            ' slide can hide its graphic for one leg.
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    Return Slides(Slide).Frames(frame).Visible
                Else

                End If
            Else

            End If

        End Get
        Set(ByVal value As Boolean)
            If Slide > -1 And Slide <= nSlides Then
                If frame > -1 And frame <= Slides(Slide).nFrames Then
                    Slides(Slide).Frames(frame).Visible = value
                Else

                End If
            Else

            End If

        End Set
    End Property

    '==== Reversed ============================================================================
    Public Sub ReverseTimes()
        ' Swaps frame times between slides at mirrored positions in the slide list: slide i takes
        ' the times of slide nSlides - i, over the frames both have. With three slides, slide 0
        ' gets slide 2's times, slide 1 keeps its own and slide 2 gets slide 0's, and a second
        ' call restores the original times. Positions, angles, scaling and play state do not
        ' change. The snapshot in sld is needed because the second loop overwrites times that
        ' later iterations still read.
        Dim fram1 As Frame_Structure
        Dim fram2 As Frame_Structure
        Dim fram3 As Frame_Structure
        ' A three-frame slide is copied field by field. Any other slide keeps a plain copy of its
        ' frames, as only their times are read back, over the frames both slides have.
        Dim sld(nSlides) As Animation_Structure
        '--- put it in a temp variale backwards
        For i = 0 To nSlides
            If Slides(i).nFrames <> 2 Then
                sld(i).Frames = Slides(i).Frames.Clone()
                sld(i).nFrames = Slides(i).nFrames
                Continue For
            End If
            'setup a temp variable
            ReDim sld(i).Frames(2)
            ' Each new frame's Points and Scaling arrays must be created, with two entries each,
            ' before their fields can be assigned.
            ReDim sld(i).Frames(0).Points(1)
            ReDim sld(i).Frames(1).Points(1)
            ReDim sld(i).Frames(2).Points(1)
            ReDim sld(i).Frames(0).Scaling(1)
            ReDim sld(i).Frames(1).Scaling(1)
            ReDim sld(i).Frames(2).Scaling(1)
            'put in the backwards values
            fram1 = Slides(i).Frames(0)
            fram2 = Slides(i).Frames(1)
            fram3 = Slides(i).Frames(2)
            '============================================
            sld(i).Frames(0).Points(0).Linear.X = fram1.Points(0).Linear.X
            sld(i).Frames(0).Points(0).Linear.Y = fram1.Points(0).Linear.Y
            sld(i).Frames(0).Points(0).Angular = fram1.Points(0).Angular
            sld(i).Frames(0).Points(1).Linear.X = fram1.Points(1).Linear.X
            sld(i).Frames(0).Points(1).Linear.Y = fram1.Points(1).Linear.Y
            sld(i).Frames(0).Points(1).Angular = fram1.Points(1).Angular
            sld(i).Frames(0).Scaling(0).X = fram1.Scaling(0).X
            sld(i).Frames(0).Scaling(0).Y = fram1.Scaling(0).Y
            sld(i).Frames(0).Scaling(1).X = fram1.Scaling(1).X
            sld(i).Frames(0).Scaling(1).Y = fram1.Scaling(1).Y
            sld(i).Frames(0).Time = fram1.Time
            sld(i).Frames(0).Visible = fram1.Visible

            '===============================================
            sld(i).Frames(1).Points(0).Linear.X = fram2.Points(0).Linear.X
            sld(i).Frames(1).Points(0).Linear.Y = fram2.Points(0).Linear.Y
            sld(i).Frames(1).Points(0).Angular = fram2.Points(0).Angular
            sld(i).Frames(1).Points(1).Linear.X = fram2.Points(1).Linear.X
            sld(i).Frames(1).Points(1).Linear.Y = fram2.Points(1).Linear.Y
            sld(i).Frames(1).Points(1).Angular = fram2.Points(1).Angular
            sld(i).Frames(1).Scaling(0).X = fram2.Scaling(0).X
            sld(i).Frames(1).Scaling(0).Y = fram2.Scaling(0).Y
            sld(i).Frames(1).Scaling(1).X = fram2.Scaling(1).X
            sld(i).Frames(1).Scaling(1).Y = fram2.Scaling(1).Y
            sld(i).Frames(1).Time = fram2.Time
            sld(i).Frames(1).Visible = fram2.Visible
            '=================================================
            sld(i).Frames(2).Points(0).Linear.X = fram3.Points(0).Linear.X
            sld(i).Frames(2).Points(0).Linear.Y = fram3.Points(0).Linear.Y
            sld(i).Frames(2).Points(0).Angular = fram3.Points(0).Angular
            sld(i).Frames(2).Points(1).Linear.X = fram3.Points(1).Linear.X
            sld(i).Frames(2).Points(1).Linear.Y = fram3.Points(1).Linear.Y
            sld(i).Frames(2).Points(1).Angular = fram3.Points(1).Angular
            sld(i).Frames(2).Scaling(0).X = fram3.Scaling(0).X
            sld(i).Frames(2).Scaling(0).Y = fram3.Scaling(0).Y
            sld(i).Frames(2).Scaling(1).X = fram3.Scaling(1).X
            sld(i).Frames(2).Scaling(1).Y = fram3.Scaling(1).Y
            sld(i).Frames(2).Time = fram3.Time
            sld(i).Frames(2).Visible = fram3.Visible

            ' These play-state fields of sld are never read back; only Time is.
            sld(i).bCompleted = False
            sld(i).bRepeat = Slides(i).bRepeat
            sld(i).CurrentFrame = 0
            sld(i).CurrentTime = 0
            sld(i).Graphic = Slides(i).Graphic
            sld(i).IsExpired = False
            sld(i).nFrames = Slides(i).nFrames
        Next i
        '--- put it back
        For i = 0 To nSlides
            ' Math.Min keeps n inside both frame arrays when the mirrored slides differ in length;
            ' frames past the shorter one keep their own times. With no slides, sld is empty and
            ' neither loop runs.
            For n = 0 To Math.Min(Slides(i).nFrames, sld(nSlides - i).nFrames)
                Slides(i).Frames(n).Time = sld(nSlides - i).Frames(n).Time
            Next n
        Next i
    End Sub

#Region " Pickings / Navigations / Slide Setups / Reinitialisations etc etc "
    Public Property Reversed() As Boolean
        Get
            Return bReversed
        End Get
        Set(ByVal Value As Boolean)
            ' Setting the current value is ignored. A real change clears every slide's completed
            ' flag, so IsComplete reports the run in the new direction, while frame and time are
            ' kept and play continues from the current pose.
            If bReversed = Value Then Exit Property
            bReversed = Value
            For i = 0 To nSlides
                Slides(i).bCompleted = False
            Next i

        End Set
    End Property

    ''' <summary>
    ''' Tries only graphics. On a hit, PS gets the Graphic category and the index and the result is
    ''' True; otherwise PS is marked none, its other fields are left as they were, and the result is
    ''' False.
    ''' </summary>
    Public Function SuperPick(ByVal p As AdvanceMath.Vector2D, ByRef PS As Pick_Structure) As Boolean
        Dim n As Integer
        n = PickGraphics(p)
        If n <> -1 Then
            PS.Type = Object_Category.Graphic
            PS.CategoryRef = n
            Return True
        Else
            PS.Type = Object_Category.none
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the index of a graphic whose box contains pos, or -1. Pos is taken as the box
    ''' centre, so the corner passed to IsInRect is Pos minus half the size: a 40x20 graphic at
    ''' (100, 100) has its corner at (80, 90). Expired graphics are skipped, but hidden ones are
    ''' not.
    ''' </summary>
    Public Function PickGraphics(ByRef pos As AdvanceMath.Vector2D) As Integer
        Dim dist As Single = Nothing
        Dim pick As Integer = -1
        Dim p As AdvanceMath.Vector2D
        Dim cent As AdvanceMath.Vector2D
        Dim tdist As Single
        For i = 0 To nGraphics
            If Not Graphics(i).IsExpired Then
                cent = Graphics(i).Pos
                cent -= New AdvanceMath.Vector2D(Graphics(i).Width * 0.5, Graphics(i).Height * 0.5)
                If IsInRect(pos, cent, Graphics(i).Width, Graphics(i).Height) Then
                    p = New AdvanceMath.Vector2D(Graphics(i).Width, Graphics(i).Height)
                    ' Nothing for a structure is its default, a zero vector, so tdist is measured
                    ' between it and (Width, Height) and depends only on the graphic's size, not
                    ' on where pos lies.
                    tdist = GetDistance(Nothing, p)
                    ' dist starts as 0, the value of Nothing for a Single, so the test passes for
                    ' the first hit and afterwards keeps the smaller measure; the strict
                    ' comparison keeps the earlier index on a tie.
                    If dist = Nothing Or tdist < dist Then
                        pick = i
                        dist = tdist
                    End If
                End If
            End If
        Next i
        Return pick
    End Function
    ''' <summary>
    ''' Returns the first frame, in order, whose start position lies within FramePickRadius of pos,
    ''' or -1; end positions are not tested. Slide must be a valid index.
    ''' </summary>
    Public Function PickFrame(ByVal Slide As Integer, ByVal pos As AdvanceMath.Vector2D) As Integer
        Dim i As Integer
        Dim p As AdvanceMath.Vector2D
        With Slides(Slide)
            For i = 0 To .nFrames
                p = .Frames(i).Points(0).Linear
                If GetDistance(pos, p) <= FramePickRadius Then
                    Return i
                End If
            Next i
        End With
        Return -1
    End Function
    ''' <summary>
    ''' Returns the first slide that animates the graphic, or -1 if none does; expired slides are
    ''' included.
    ''' </summary>
    Public Function PickSlideFromGraphic(ByVal Graphic As Integer) As Integer
        For i = 0 To nSlides
            If Slides(i).Graphic = Graphic Then
                Return i
            End If
        Next i
        Return -1
    End Function

    Public Sub DeleteItem(ByVal n As Pick_Structure)
        Select Case n.Type
            Case Object_Category.Graphic
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    ' This is a soft delete: the index stays, so slide references remain valid.
                    ' Expired graphics are skipped by picking and drawing and dropped when saving,
                    ' together with the slides that animate them.
                    Graphics(n.CategoryRef).IsExpired = True
                Else

                End If
        End Select
    End Sub
    ''' <summary>
    ''' Only graphics have a position here; any other category, or an out-of-range index, returns a
    ''' zero vector.
    ''' </summary>
    Public Function GetPos(ByVal n As Pick_Structure) As AdvanceMath.Vector2D
        Select Case n.Type
            Case Object_Category.Graphic
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Return Graphics(n.CategoryRef).Pos
                Else

                End If
        End Select
    End Function
    ''' <summary>
    ''' For a graphic that a slide drives, the next Update overwrites this position.
    ''' </summary>
    Public Sub SetPos(ByVal n As Pick_Structure, ByVal p As AdvanceMath.Vector2D)
        Select Case n.Type
            Case Object_Category.Graphic
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Graphics(n.CategoryRef).Pos = p
                Else

                End If
        End Select
    End Sub

    ''' <summary>
    ''' Width and Height are left as the caller passed them when the pick is not a valid graphic.
    ''' </summary>
    Public Sub GetSize(ByVal n As Pick_Structure, ByRef Width As Integer, ByRef Height As Integer)
        Select Case n.Type
            Case Object_Category.Graphic
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Width = Graphics(n.CategoryRef).Width
                    Height = Graphics(n.CategoryRef).Height
                Else

                End If
        End Select
    End Sub
    ''' <summary>
    ''' The arguments are ByRef but only read.
    ''' </summary>
    Public Sub SetSize(ByVal n As Pick_Structure, ByRef Width As Integer, ByRef Height As Integer)
        Select Case n.Type
            Case Object_Category.Graphic
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Graphics(n.CategoryRef).Width = Width
                    Graphics(n.CategoryRef).Height = Height
                Else

                End If
        End Select
    End Sub
    ''' <summary>
    ''' The box has the graphic's centre and size, and the angle always comes back as 0, so a
    ''' rotated graphic reports an unrotated box.
    ''' </summary>
    Public Sub GetBoundingBox(ByVal n As Pick_Structure, ByRef p As AdvanceMath.Vector2D, ByRef a As Single, ByRef Width As Integer, ByRef Height As Integer)
        Select Case n.Type
            Case Object_Category.Graphic
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    p = Graphics(n.CategoryRef).Pos
                    a = 0
                    Width = Graphics(n.CategoryRef).Width
                    Height = Graphics(n.CategoryRef).Height
                Else

                End If
        End Select
    End Sub
    ''' <summary>
    ''' Replaces only the first texture, the one that is drawn; the other entries in Frames are left
    ''' alone.
    ''' </summary>
    Public Sub SetTexture(ByVal n As Pick_Structure, ByVal tex As Integer)
        Select Case n.Type
            Case Object_Category.Graphic
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Graphics(n.CategoryRef).Frames(0) = tex
                Else

                End If
        End Select
    End Sub
    ''' <summary>
    ''' Returns 0, not -1, for a pick that is not a valid graphic, so callers must check the pick
    ''' first.
    ''' </summary>
    Public Function GetTexture(ByVal n As Pick_Structure) As Integer
        Select Case n.Type
            Case Object_Category.Graphic
                If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                    Return Graphics(n.CategoryRef).Frames(0)
                Else

                End If
        End Select
    End Function

#End Region

#Region " Animation Updates etc  "
    ''' <summary>
    ''' Sets LTime to now, so the first Update after starting counts only the time since this call
    ''' and not the time spent stopped.
    ''' </summary>
    Public Sub StartAnim()
        bRunning = True
        LTime = HiResTimer.GetTime()
    End Sub
    ''' <summary>
    ''' Slides keep their frame and time, and Update goes on applying the current poses without
    ''' moving them.
    ''' </summary>
    Public Sub StopAnim()
        bRunning = False
    End Sub

    Public ReadOnly Property IsComplete() As Boolean
        Get
            ' True when every slide has its completed flag set, which also holds for a show with
            ' no slides. A repeating slide sets the flag on its first wrap and keeps it, so a show
            ' of repeating slides counts as complete after one pass.
            Dim GotOne As Integer = 0

            For i = 0 To nSlides
                If Slides(i).bCompleted = False Then GotOne += 1
            Next i

            If GotOne = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return bRunning
        End Get
    End Property
    Public Sub ResetSlides()
        ' Rewinds every slide to the start of frame 0 and clears the completed flags, and
        ' resetting LTime keeps earlier time out of the next step. In reverse play, frame 0 at
        ' time 0 is already the end, so the next Update completes each slide.
        For i = 0 To nSlides
            Slides(i).CurrentFrame = 0
            Slides(i).CurrentTime = 0
            Slides(i).bCompleted = False
        Next i
        LTime = HiResTimer.GetTime
    End Sub
    Public Sub Update()

        ' Advances each slide by the time since the previous call, times SpeedMult, while running,
        ' then writes the blended pose of its current frame into its graphic whether or not the
        ' show is running. Time moves at most one frame per call in either direction, and leftover
        ' time carries into the next frame. When two slides drive the same graphic, the higher
        ' slide index wins.
        Dim f As Integer
        Dim gr As Integer
        Dim ta As AdvanceMath.Vector2D
        Dim tb As AdvanceMath.Vector2D
        Dim a As Single
        Dim b As Single
        Dim ts As AdvanceMath.Vector2D
        Dim tt As AdvanceMath.Vector2D
        Dim t As Single
        Dim TempComp As Boolean

        CTime = HiResTimer.GetTime()
        For i = 0 To nSlides
            If bRunning Then

                If bReversed Then
                    If Slides(i).CurrentFrame = Slides(i).nFrames Then TempComp = True
                    Slides(i).CurrentTime -= (CTime - LTime) * SpeedMult

                    If Slides(i).CurrentTime < 0 Then
                        If TempComp Then

                        End If
                        ' Borrowing the previous frame's duration keeps the overshoot: at 0.1 in
                        ' frame 1 with a step of 0.3, the time goes to -0.2, and adding a previous
                        ' Time of 1.0 gives 0.8 in frame 0.
                        If Slides(i).CurrentFrame > 0 Then Slides(i).CurrentTime += Slides(i).Frames(Slides(i).CurrentFrame - 1).Time
                        Slides(i).CurrentFrame -= 1

                        ' Stepping back past frame 0 ends the run: a repeating slide jumps to the
                        ' end of its last frame, and any other slide rests at the start pose of
                        ' frame 0.
                        If Slides(i).CurrentFrame < 0 Then
                            Slides(i).bCompleted = True

                            If Slides(i).bRepeat Then
                                Slides(i).CurrentFrame = Slides(i).nFrames
                                Slides(i).CurrentTime = Slides(i).Frames(Slides(i).nFrames).Time
                            Else
                                Slides(i).CurrentFrame = 0
                                Slides(i).CurrentTime = 0

                            End If
                        End If
                    End If

                Else

                    Slides(i).CurrentTime += (CTime - LTime) * SpeedMult

                    ' Crossing the end of the frame carries the overshoot: with Times of 1.0 and
                    ' 0.5, a slide at 0.9 in frame 0 stepped by 0.3 reaches 1.2, so it moves to
                    ' frame 1 at 0.2.
                    If Slides(i).CurrentTime > Slides(i).Frames(Slides(i).CurrentFrame).Time Then
                        Slides(i).CurrentTime -= Slides(i).Frames(Slides(i).CurrentFrame).Time
                        Slides(i).CurrentFrame += 1

                        ' Past the last frame, a repeating slide wraps to frame 0 and keeps the
                        ' leftover time; any other slide holds at the end of its last frame, so t
                        ' is 1 and the end pose stays shown.
                        If Slides(i).CurrentFrame > Slides(i).nFrames Then
                            Slides(i).bCompleted = True

                            If Slides(i).bRepeat Then
                                Slides(i).CurrentFrame = 0
                            Else
                                Slides(i).CurrentFrame = Slides(i).nFrames
                                Slides(i).CurrentTime = Slides(i).Frames(Slides(i).nFrames).Time
                            End If
                        End If
                    End If
                End If
            End If


            f = Slides(i).CurrentFrame
            ' A zero Time would divide by zero, so such a frame shows its start pose.
            If Slides(i).Frames(f).Time <> 0 Then
                ' t is the finished fraction of the frame. With CurrentTime 0.5 and Time 2 it is
                ' 0.25, so a path from (0, 0) to (100, 50) puts the graphic at (25, 12.5), and
                ' angles 0 to 90 give 22.5, which CInt rounds to the even 22 before
                ' NormaliseAngleDegrees gets it.
                t = (Slides(i).CurrentTime) / Slides(i).Frames(f).Time
            Else
                t = 0
            End If

            gr = Slides(i).Graphic
            ta = Slides(i).Frames(f).Points(0).Linear
            tb = Slides(i).Frames(f).Points(1).Linear
            a = Slides(i).Frames(f).Points(0).Angular
            b = Slides(i).Frames(f).Points(1).Angular
            ts = Slides(i).Frames(f).Scaling(0)
            tt = Slides(i).Frames(f).Scaling(1)

            Graphics(gr).Pos = ta + t * (tb - ta)

            Graphics(gr).Angle = NormaliseAngleDegrees(CInt(a + t * (b - a)))

            Graphics(gr).Scaling = ts + t * (tt - ts)
            Graphics(gr).Visible = Slides(i).Frames(f).Visible

        Next i

        ' Stored even while stopped, so the next running step covers only one tick.
        LTime = CTime
    End Sub

#End Region

#Region "  Graphic Display "
    Public Function GetGraphicsRenderList() As Level_Editor.RenderList_Structure()
        ' One entry per graphic, expired ones included, with Level as Z and the graphic index as
        ' Ref; RenderGraphicsItem skips the expired entries when drawing.
        Dim RL(nGraphics) As Level_Editor.RenderList_Structure
        For i = 0 To nGraphics
            RL(i).Type = Level_Editor.RenderList_Type.Graphic
            RL(i).Z = Graphics(i).Level
            RL(i).Ref = i
        Next i
        Return RL
    End Function
    Public Sub PrepareRendering()
        RenderList = GetGraphicsRenderList()
        ' Sorted in place, and Render draws in the resulting order, which decides which graphic is
        ' drawn over which.
        SortRenderListArray(RenderList)
        'we are done preparing!
    End Sub
    Public Sub Render()
        Dim i As Integer

        ' The list is rebuilt and sorted on every call, so Level changes show at once; the
        ' background is drawn first so every graphic lies over it.
        PrepareRendering()

        If BackgroundTex <> -1 Then Grafix.DrawBackground(BackgroundTex)

        For i = 0 To RenderList.Length - 1
            If RenderList(i).Type = Level_Editor.RenderList_Type.Graphic Then
                RenderGraphicsItem(RenderList(i).Ref)
            End If
        Next i
    End Sub
    Private Sub RenderGraphics()
        ' Draws the first texture of each live, visible graphic in index order, without Level
        ' ordering and without the text path of RenderGraphicsItem.
        Dim p As AdvanceMath.Vector2D
        For i = 0 To nGraphics
            If Not Graphics(i).IsExpired Then
                If Graphics(i).Visible Then
                    If Graphics(i).Frames(0) <> -1 Then
                        p = Graphics(i).Pos
                        Grafix.DrawTexturedBoxint(p, Graphics(i).Scaling, Graphics(i).Angle, Graphics(i).Width, Graphics(i).Height, Graphics(i).Frames(0), True)
                    End If
                End If
            End If
        Next i
    End Sub
    Private Sub RenderGraphicsItem(ByVal i As Integer)
        ' Draws one graphic. A picture is drawn as its first texture, scaled and rotated at Pos,
        ' and skipped when that texture is -1. A text item goes through the font renderer, centred
        ' on Pos with the same angle and scaling and with the colour unpacked from the ARGB
        ' integer. Expired or hidden graphics draw nothing.
        Dim p As AdvanceMath.Vector2D
        If Not Graphics(i).IsExpired Then
            If Graphics(i).Visible Then

                If Graphics(i).Type = Graphic_Type.Graphic Then
                    If Graphics(i).Frames(0) <> -1 Then
                        p = Graphics(i).Pos
                        Grafix.DrawTexturedBoxint(p, Graphics(i).Scaling, Graphics(i).Angle, Graphics(i).Width, Graphics(i).Height, Graphics(i).Frames(0), True)
                    End If
                Else
                    p = Graphics(i).Pos
                    FMan.RenderfontCenteredRotatedScaledColored(Graphics(i).Text.Text, p, Graphics(i).Angle, Graphics(i).Text.Size, Graphics(i).Scaling, Color.FromArgb(Graphics(i).Text.Color))
                End If
            End If

        End If
    End Sub
#End Region

#Region " File Work /  Reduction  "
    Private Sub CompileReduced()
        ' Builds the saved form: every live graphic in order, with texture paths in place of
        ' indices, and every live slide whose graphic is live. When expired graphics leave gaps,
        ' later graphics move down, and Mod_Ref records the moves so slide references can follow:
        ' with graphics 0, 1 and 2 and graphic 1 deleted, graphic 2 is saved at 1 and Mod_Ref
        ' holds (2, 1).
        Dim i As Integer
        Dim nFrames As Integer
        Dim nSpots As Integer
        ReDim ReducedGraphics(-1)
        nFrames = -1

        ' Holds entries only for graphics that moved.
        Dim Mod_Ref() As Mod_Struc
        nSpots = -1
        ReDim Mod_Ref(-1)

        For i = 0 To nGraphics
            If Not Graphics(i).IsExpired Then
                nFrames += 1
                ReDim Preserve ReducedGraphics(nFrames)
                ReducedGraphics(nFrames).nFrames = Graphics(i).nFrames
                ReDim ReducedGraphics(nFrames).Frames(Graphics(i).nFrames)
                For n = 0 To Graphics(i).nFrames
                    ReducedGraphics(nFrames).Frames(n) = TMan.GetTexturePath(Graphics(i).Frames(n))
                Next
                ReducedGraphics(nFrames).Type = Graphics(i).Type
                ReducedGraphics(nFrames).Text = Graphics(i).Text
                ReducedGraphics(nFrames).Angle = Graphics(i).Angle
                ReducedGraphics(nFrames).Speed = Graphics(i).Speed
                ReducedGraphics(nFrames).Width = Graphics(i).Width
                ReducedGraphics(nFrames).Height = Graphics(i).Height
                ReducedGraphics(nFrames).Pos = Graphics(i).Pos
                ReducedGraphics(nFrames).Scaling = Graphics(i).Scaling
                ReducedGraphics(nFrames).Visible = Graphics(i).Visible
                ReducedGraphics(nFrames).Level = Graphics(i).Level
                ' nFrames counts the kept graphics here, so it differs from i only after an
                ' expired graphic has been skipped.
                If nFrames <> i Then
                    nSpots += 1
                    ReDim Preserve Mod_Ref(nSpots)
                    Mod_Ref(nSpots).iOld = i
                    Mod_Ref(nSpots).iNew = nFrames
                End If
            End If
        Next i

        ' nFrames is reused to count the kept slides.
        ReDim ReducedFrames(-1)
        nFrames = -1
        For i = 0 To nSlides
            ' A slide whose graphic was deleted is left out with it.
            If Not Slides(i).IsExpired And Not Graphics(Slides(i).Graphic).IsExpired Then
                nFrames += 1
                ReDim Preserve ReducedFrames(nFrames)
                ReducedFrames(nFrames).Graphic = Slides(i).Graphic
                ReducedFrames(nFrames).nFrames = Slides(i).nFrames
                ' The frames array is shared with the live slide rather than copied; SaveMenu
                ' writes it straight away.
                ReducedFrames(nFrames).Frames = Slides(i).Frames
                ReducedFrames(nFrames).bRepeat = Slides(i).bRepeat
                ' Mod_Ref is in rising iOld order and each iNew is below its iOld, so a reference
                ' changed by one entry cannot match a later one; graphics that did not move have
                ' no entry and keep their index.
                For n = 0 To nSpots
                    If Mod_Ref(n).iOld = ReducedFrames(nFrames).Graphic Then
                        ReducedFrames(nFrames).Graphic = Mod_Ref(n).iNew
                    End If
                Next n
            End If
        Next i
    End Sub

    Private Sub CompileShow()
        ' Appends the loaded slides and graphics to the live lists. Slide Graphic values index the
        ' saved graphics list, so they line up with live indices only when the show held no
        ' graphics before loading.
        Dim i As Integer
        For i = 0 To ReducedFrames.Length - 1
            Me.AddReducedFrame(ReducedFrames(i))
        Next i

        For i = 0 To ReducedGraphics.Length - 1
            Me.AddReducedGraphic(ReducedGraphics(i))
        Next i
    End Sub
    Public Sub SaveMenu(ByVal path As String)
        'write screen sizes for scaling
        Dim t As Integer = 0

        ' Must run first so the Reduced arrays match the current show.
        CompileReduced()

        FileOpen(1, path, OpenMode.Binary)
        FilePut(1, ScreenWidth)
        FilePut(1, ScreenHeight)

        ' t is the highest index, so -1 marks an empty list.
        t = ReducedGraphics.Length - 1
        FilePut(1, t)
        If t > -1 Then FilePut(1, ReducedGraphics)
        t = ReducedFrames.Length - 1
        FilePut(1, t)
        If t > -1 Then FilePut(1, ReducedFrames)
        FileClose(1)
    End Sub

    Public Sub LoadMenu(ByVal path As String)
        ' Reads the layout SaveMenu writes. Each array is sized from its stored highest index
        ' before FileGet fills it, and -1 leaves it empty with nothing read. The Finally closes
        ' the file even when a read fails, and an exception skips CompileShow, so the show is
        ' built only after every read succeeds.
        Dim t As Integer = 0
        FileOpen(1, path, OpenMode.Binary)
        Try
            ' SWidth and SHeight must be set before CompileShow, which divides the current screen
            ' size by them.
            FileGet(1, SWidth)
            FileGet(1, SHeight)
            FileGet(1, t)

            ReDim ReducedGraphics(t)
            If t > -1 Then FileGet(1, ReducedGraphics)

            FileGet(1, t)
            ReDim ReducedFrames(t)
            If t > -1 Then FileGet(1, ReducedFrames)
        Finally
            FileClose(1)
        End Try
        CompileShow()

    End Sub

#End Region

End Class
