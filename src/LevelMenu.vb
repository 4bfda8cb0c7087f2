' Keeps, animates and draws a scrollable level-selection menu built from three growable arrays:
' plain buttons, level buttons and decorative graphics. It also holds an optional background
' texture, an optional effects layer and a pulsing arrow over the next level to play. Items are
' added directly, or rebuilt by LoadMenu from "reduced" records whose positions and sizes are
' rescaled from the saved screen size to the current one, and SaveMenu writes the live items back
' through CompileReduced in the same field order. Each frame, Render or Render_EditMode updates
' animations and edge scrolling, builds a depth-sorted render list, then draws the back layer,
' then level buttons and arrow, then the front layer and buttons. CheckInput and the Pick methods
' turn a mouse point into an item index through the camera, and a Pick_Structure then addresses
' that item for the editing getters and setters; deleting only flags an item IsExpired, so indices
' stay stable until the next save and load.
Imports AdvanceMath

Public Class LevelMenu
    Private TMan As TextureManager
    Private Grafix As DX_Grafix
    Private Camera As Camera
    Private FMan As FontRenderer

    ' File reading variables
    Enum Object_Category
        ''' <summary>
        ''' Category tags for Pick_Structure; none marks that no item is picked or hovered.
        ''' </summary>
        none
        Button
        Graphic
        LevelButton
    End Enum
    ''' <summary>
    ''' Addresses one menu item: Type chooses the array and CategoryRef is the index in it. Every
    ''' getter and setter that takes one ignores a CategoryRef outside that array's range of 0 to
    ''' its highest index.
    ''' </summary>
    Public Structure Pick_Structure
        Dim Type As Object_Category
        Dim CategoryRef As Integer
        Dim ItemRef As Integer
    End Structure

    ' menu backup #1 (Used when loading from file
    Private ReducedButtons() As Reduced_Buttons
    ''' <summary>
    ''' Together with ReducedButtons above, these are the file form of the three item arrays:
    ''' textures are kept as paths instead of TextureManager handles, and runtime state is left out.
    ''' CompileReduced fills them from the live items before SaveMenu writes them, and LoadMenu
    ''' fills them from the file before CompileMenu turns them back into live items.
    ''' </summary>
    Private ReducedlevelButtons() As Reduced_LevelButton
    Private ReducedGraphics() As Reduced_Graphics

    ' background
    Private SWidth As Integer, SHeight As Integer
    ''' <summary>
    ''' -1 means no background: RenderBackLayer skips drawing it, SaveMenu writes an empty path and
    ''' BackgroundTexture returns "".
    ''' </summary>
    Private BackgroundTex As Integer = -1
    ''' <summary>
    ''' Screen-pixel size the background texture is stretched to, computed in CalculateBackground so
    ''' that it covers the whole scrolling range at BackgroundScale.
    ''' </summary>
    Private BackgroundWidth As Integer, BackgroundHeight As Integer
    Private BackgroundPos As Vector2D
    ''' <summary>
    ''' Depth factor passed to the camera for the background; it is read from the file only when the
    ''' file names a background.
    ''' </summary>
    Private BackgroundScale As Single

    ' Down arrow
    Private ArrowTex As Integer
    ''' <summary>
    ''' Set once in the constructor to a fifth of the arrow texture's size, with the height further
    ''' cut to 80 percent. For a 100x80 texture that is 20 wide, and 16 high, then 13 high.
    ''' </summary>
    Private ArrowWidth As Integer, ArrowHeight As Integer
    ''' <summary>
    ''' ArrowScale swings between 1 and 1.5 in UpdateLevelButtons, and ArrowScaleDirection (+1 or
    ''' -1) says whether it is growing or shrinking.
    ''' </summary>
    Private ArrowScale As Single
    Private ArrowScaleDirection As Single

    ' Scrolling bounds
    Private Bounds1 As Vector2D, Bounds2 As Vector2D

    ''' <summary>
    ''' Index of the level list in Levels that this menu shows; RenderFlashingArrow reads
    ''' HighestLevelSolo when it is 0 and HighestLevelCoop otherwise.
    ''' </summary>
    Public iLevelList As Integer

    ' Buttons array
    Private Buttons() As ButtonStructure
    ''' <summary>
    ''' Pos is the top-left corner; when IgnoresCamera is True it is taken as a screen position and
    ''' is drawn and picked without the camera offset. Action is what CheckInput returns when the
    ''' button is clicked.
    ''' </summary>
    Structure ButtonStructure
        Dim Texture As Integer
        Dim Pos As Vector2D
        Dim Width As Integer
        Dim Height As Integer
        Dim Action As GUI.ButtonEnum
        Dim IsExpired As Boolean
        Dim IgnoresCamera As Boolean
    End Structure
    ''' <summary>
    ''' Highest used index rather than a count, so -1 means empty and every For 0 To nButtons loop
    ''' runs zero times. Each Add method raises it by one and grows the array with ReDim Preserve.
    ''' </summary>
    Private nButtons As Integer = -1

    ' Graphics array
    Private Graphics() As Graphic_Structure
    ''' <summary>
    ''' Level is the depth used both for parallax in TranslateScaleVectorScreen and for layer
    ''' choice: below 0.5 draws in front of the level buttons, 0.5 or more behind them. Angle is in
    ''' whole degrees and lTime is the graphic's own rotation clock. ScaleAmount is the current draw
    ''' scale, bouncing between 1 and 1 + ScaleV in the direction given by ScaleDirection.
    ''' </summary>
    Structure Graphic_Structure
        Dim Texture As Integer
        Dim Pos As Vector2D
        Dim Level As Single
        Dim Angle As Integer
        Dim Width As Integer
        Dim Height As Integer
        Dim IsExpired As Boolean
        Dim Velocity As Physics2DDotNet.ALVector2D
        Dim lTime As Single
        Dim ScaleAmount As Single
        Dim ScaleV As Single
        Dim ScaleSpeed As Single
        Dim ScaleDirection As Integer
        Dim IgnoresCamera As Boolean
    End Structure
    ''' <summary>
    ''' Highest used index into Graphics, -1 when empty, as with nButtons.
    ''' </summary>
    Private nGraphics As Integer = -1

    ''' <summary>
    ''' FilePut and FileGet write and read arrays of this record field by field. Its field order and
    ''' types therefore make up the button record layout in menu files, and changing them breaks
    ''' reading files saved before.
    ''' </summary>
    Structure Reduced_Buttons
        Dim Texture As String
        Dim Pos As Vector2D
        Dim Width As Integer
        Dim Height As Integer
        Dim Action As GUI.ButtonEnum
        Dim IgnoresCamera As Boolean
    End Structure

    ''' <summary>
    ''' Saved form of a graphic. IsExpired, lTime, ScaleAmount and ScaleDirection are not stored,
    ''' and AddReducedGraphic resets them on load. The field order is the file layout, as for
    ''' Reduced_Buttons.
    ''' </summary>
    Structure Reduced_Graphics
        Dim Texture As String
        Dim Pos As Vector2D
        Dim Level As Single
        Dim Angle As Integer
        Dim Width As Integer
        Dim Height As Integer
        Dim Velocity As Physics2DDotNet.ALVector2D
        Dim ScaleV As Single
        Dim ScaleSpeed As Single
        Dim IgnoresCamera As Boolean
    End Structure

    Private LevelButtons() As LevelButton_Structure
    ''' <summary>
    ''' Level is the 1-based level number, so its level data is found at
    ''' Levels(iLevelList).Levels(Level - 1). Enabled is copied from that level's Enabled on each
    ''' update. Slide is the button's own SlideShow that carries the name, crystal count and best
    ''' time drawn beside it.
    ''' </summary>
    Structure LevelButton_Structure
        Dim Texture As Integer
        Dim Pos As Vector2D
        Dim Angle As Integer
        Dim Width As Integer
        Dim Height As Integer
        Dim IsExpired As Boolean
        Dim lTime As Single
        Dim Level As Integer
        Dim Enabled As Boolean
        Dim IgnoresCamera As Boolean
        Dim Slide As SlideShow
    End Structure
    ''' <summary>
    ''' Highest used index into LevelButtons, -1 when empty.
    ''' </summary>
    Private nLevelButtons As Integer = -1

    ''' <summary>
    ''' Saved form of a level button; Enabled and Slide are rebuilt by AddReducedLevelButton.
    ''' </summary>
    Structure Reduced_LevelButton
        Dim Texture As String
        Dim Pos As Vector2D
        Dim Angle As Integer
        Dim Width As Integer
        Dim Height As Integer
        Dim Level As Integer
        Dim IgnoresCamera As Boolean
    End Structure

    ''' <summary>
    ''' While True, PrepareRendering updates Effects and merges its items into the render list.
    ''' Effects_Show only sets it when an Effects object exists.
    ''' </summary>
    Private ShowEffects As Boolean = False
    Private Effects As Effects
    ''' <summary>
    ''' Effects path read by LoadMenu; CompileMenu loads it when it is not empty.
    ''' </summary>
    Private EffectsPath As String

    ''' <summary>
    ''' Last mouse position in screen coordinates; UpdateScrolling scrolls when it is near an edge,
    ''' and RenderLevelButtons enlarges buttons near it. Starting at the screen centre keeps the
    ''' view still until the first mouse input.
    ''' </summary>
    Dim MouseP As Vector2D

    ''' <summary>
    ''' Item under the mouse as found by CheckInput. Renderbuttons enlarges the hovered button, and
    ''' UpdateLevelButtons plays only the hovered level button's slide forward.
    ''' </summary>
    Public CurrentItem As Pick_Structure
    ''' <summary>
    ''' Level number of the last enabled level button clicked, set just before CheckInput returns
    ''' NewGame.
    ''' </summary>
    Public CurrentLevel As Integer
    ''' <summary>
    ''' Rebuilt each frame by PrepareRendering; the layer methods draw from it, so it is Nothing
    ''' until the first PrepareRendering.
    ''' </summary>
    Public RenderList() As Level_Editor.RenderList_Structure
    ''' <summary>
    ''' The camera starts bounded to one screen until SetDimensions or LoadMenu changes its bounds;
    ''' the font and the arrow texture are loaded here.
    ''' </summary>
    Sub New(ByRef graf As DX_Grafix, ByRef tex As TextureManager)
        Grafix = graf
        TMan = tex
        Camera = New Camera
        Camera.SetBounds(Vector2D.Zero, New Vector2D(ScreenWidth, ScreenHeight))
        FMan = New FontRenderer(Grafix, TMan)
        FMan.LoadFont("fonts\Arial_Black_24.fnt")
        ShowEffects = False
        ArrowTex = TMan.AddTexture(Grafix.Device, "Graphics\arrowDown.png")
        TMan.GetDimensions(ArrowTex, ArrowWidth, ArrowHeight)
        ' \= is integer division, so both sizes are cut to a fifth with the remainder dropped.
        ArrowWidth \= 5
        ArrowHeight \= 5
        ArrowHeight *= 0.8
        ArrowScale = 1
        ArrowScaleDirection = 1
        MouseP.X = ScreenWidth * 0.5
        MouseP.Y = ScreenHeight * 0.5
    End Sub
    Public ReadOnly Property GetCamera() As Camera
        Get
            Return Camera
        End Get
    End Property
    ''' <summary>
    ''' Only the texture changes; BackgroundWidth and BackgroundHeight stay as they were until
    ''' CalculateBackground runs again.
    ''' </summary>
    Public Sub SetBackgroundTexture(ByVal path As String)
        BackgroundTex = TMan.AddTexture(Grafix.Device, path)
    End Sub
    ''' <summary>
    ''' Keeps the right bound fixed and moves the left bound so the bounds are w wide: with
    ''' BoundsP2.X at 3000 and w at 2000, BoundsP1.X becomes 1000. The background is then resized to
    ''' the new range.
    ''' </summary>
    Public Sub SetDimensions(ByVal w As Integer, ByVal h As Integer)
        Dim v As Integer, b As Vector2D
        v = Camera.BoundsP2.X
        b = Camera.BoundsP1
        b.X = v - w
        Camera.BoundsP1 = b
        Camera.BoundsWidth = w
        Camera.BoundsHeight = h
        CalculateBackground()
    End Sub
    ''' <summary>
    ''' Measured from Bounds1 and Bounds2 as read by LoadMenu, not from the camera, so SetDimensions
    ''' does not change what it returns.
    ''' </summary>
    Public ReadOnly Property GetBoundsWidth() As Integer
        Get
            Return CInt(Bounds2.X - Bounds1.X)
        End Get
    End Property
    Public ReadOnly Property GetBoundsHeight() As Integer
        Get
            Return CInt(Bounds2.Y - Bounds1.Y)
        End Get
    End Property
    ''' <summary>
    ''' Puts the camera at its first bound to find, with BackgroundScale, the world point
    ''' BackgroundPos that lands on screen (0,0). It then moves the camera to its last bound minus
    ''' one screen to find where that point lands on screen. The distance from there to the screen's
    ''' far corner is the size the texture needs to cover the view at both ends of the scroll.
    ''' Camera.Pos is left at that far position, so callers that need a start position set it
    ''' afterwards, as CompileMenu does.
    ''' </summary>
    Public Sub CalculateBackground()
        Camera.Pos = Camera.BoundsP1
        BackgroundPos = Camera.TranslateScaleVectorWorld(New Vector2D(0, 0), BackgroundScale)
        Dim P1 As Vector2D, P2 As Vector2D
        Camera.Pos = Camera.BoundsP2 - New Vector2D(ScreenWidth, ScreenHeight)
        P2 = New Vector2D(ScreenWidth, ScreenHeight)

        P1 = Camera.TranslateVectorScreen(BackgroundPos)
        P1 = Camera.ScaleVectorScreen(P1, BackgroundScale)
        BackgroundWidth = P2.X - P1.X
        BackgroundHeight = P2.Y - P1.Y
    End Sub
    ''' <summary>
    ''' Adds a button sized from its texture and drawn in screen space, with ExitGame as its action
    ''' until ButtonAction sets another; returns its index.
    ''' </summary>
    Public Function AddButton(ByVal p As Vector2D, ByVal Tex As Integer) As Integer
        nButtons += 1
        ReDim Preserve Buttons(nButtons)

        Buttons(nButtons).Pos = p
        Buttons(nButtons).Texture = Tex
        TMan.GetDimensions(Tex, Buttons(nButtons).Width, Buttons(nButtons).Height)
        Buttons(nButtons).IgnoresCamera = True
        Buttons(nButtons).Action = GUI.ButtonEnum.ExitGame
        Return nButtons
    End Function
    ''' <summary>
    ''' Same as the first overload, but with the given size instead of the texture's.
    ''' </summary>
    Public Function AddButton(ByVal p As Vector2D, ByVal Tex As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        nButtons += 1
        ReDim Preserve Buttons(nButtons)
        Buttons(nButtons).Pos = p
        Buttons(nButtons).Texture = Tex
        Buttons(nButtons).Width = Width
        Buttons(nButtons).Height = Height
        Buttons(nButtons).IgnoresCamera = True
        Return nButtons
    End Function
    ''' <summary>
    ''' Rebuilds a saved button, scaling its position and size by the ratio of the current screen to
    ''' the one the file was saved at. SWidth and SHeight must be set by LoadMenu first. A button
    ''' saved at 800x600 and shown at 1024x768, at x 100 and 200 wide, moves to x 128 and becomes
    ''' 256 wide. The texture is loaded from the saved path.
    ''' </summary>
    Public Sub AddReducedButton(ByRef p As Reduced_Buttons)
        Dim xscale As Single, yscale As Single
        xscale = ScreenWidth / SWidth
        yscale = ScreenHeight / SHeight
        nButtons += 1
        ReDim Preserve Buttons(nButtons)
        Buttons(nButtons).Pos.X = p.Pos.X * xscale
        Buttons(nButtons).Pos.Y = p.Pos.Y * yscale
        Buttons(nButtons).Texture = TMan.AddTexture(Grafix.Device, p.Texture)
        Buttons(nButtons).Width = p.Width * xscale
        Buttons(nButtons).Height = p.Height * yscale
        Buttons(nButtons).Action = p.Action
        Buttons(nButtons).IgnoresCamera = p.IgnoresCamera
        Buttons(nButtons).IsExpired = False
    End Sub


    ''' <summary>
    ''' Adds a camera-bound graphic sized from its texture at depth 0.5, which puts it in the back
    ''' layer; returns its index.
    ''' </summary>
    Public Function AddGraphic(ByVal p As Vector2D, ByVal Tex As Integer) As Integer
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Pos = p
        Graphics(nGraphics).Texture = Tex
        TMan.GetDimensions(Tex, Graphics(nGraphics).Width, Graphics(nGraphics).Height)
        Graphics(nGraphics).IgnoresCamera = False
        Graphics(nGraphics).Level = 0.5
        Return nGraphics
    End Function
    ''' <summary>
    ''' Sets an explicit size and a still, unscaled pulse state (ScaleAmount 1, ScaleV 0); returns
    ''' the index.
    ''' </summary>
    Public Function AddGraphic(ByVal p As Vector2D, ByVal Tex As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Pos = p
        Graphics(nGraphics).Texture = Tex
        Graphics(nGraphics).Width = Width
        Graphics(nGraphics).Height = Height
        Graphics(nGraphics).ScaleV = 0
        Graphics(nGraphics).ScaleSpeed = 0
        Graphics(nGraphics).ScaleDirection = 1
        Graphics(nGraphics).ScaleAmount = 1
        Graphics(nGraphics).IgnoresCamera = False
        Graphics(nGraphics).Level = 0.5
        Return nGraphics
    End Function
    ''' <summary>
    ''' Uses the same scaling as AddReducedButton. lTime is set to now, so a saved rotation starts
    ''' from the moment of loading instead of counting the time since the timer began.
    ''' </summary>
    Public Sub AddReducedGraphic(ByVal p As Reduced_Graphics)
        Dim xscale As Single, yscale As Single
        xscale = ScreenWidth / SWidth
        yscale = ScreenHeight / SHeight
        nGraphics += 1
        ReDim Preserve Graphics(nGraphics)
        Graphics(nGraphics).Pos.X = p.Pos.X * xscale
        Graphics(nGraphics).Pos.Y = p.Pos.Y * yscale
        Graphics(nGraphics).Angle = p.Angle
        Graphics(nGraphics).Texture = TMan.AddTexture(Grafix.Device, p.Texture)
        Graphics(nGraphics).Width = p.Width * xscale
        Graphics(nGraphics).Height = p.Height * yscale
        Graphics(nGraphics).Velocity = p.Velocity
        Graphics(nGraphics).lTime = HiResTimer.GetTime
        Graphics(nGraphics).ScaleV = p.ScaleV
        Graphics(nGraphics).ScaleSpeed = p.ScaleSpeed
        Graphics(nGraphics).ScaleAmount = 1
        Graphics(nGraphics).ScaleDirection = 1
        Graphics(nGraphics).Level = p.Level
        Graphics(nGraphics).IgnoresCamera = p.IgnoresCamera
        Graphics(nGraphics).IsExpired = False
    End Sub
    ''' <summary>
    ''' Adds a camera-bound level button with the given size and returns its index.
    ''' </summary>
    Public Function AddLevelButton(ByVal p As Vector2D, ByVal Tex As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        nLevelButtons += 1
        ReDim Preserve LevelButtons(nLevelButtons)
        LevelButtons(nLevelButtons).Pos = p
        LevelButtons(nLevelButtons).Texture = Tex
        LevelButtons(nLevelButtons).Width = Width
        LevelButtons(nLevelButtons).Height = Height
        LevelButtons(nLevelButtons).IgnoresCamera = False
        Return nLevelButtons
    End Function
    ''' <summary>
    ''' Scales like AddReducedButton and gives the button its own SlideShow from "effects\flip 2",
    ''' started reversed at four times speed. CheckInput sets Reversed to False when the button is
    ''' hovered, and UpdateLevelButtons sets it back to True otherwise. RenderLevelButtons hides the
    ''' text once a reversed slide is complete.
    ''' </summary>
    Public Sub AddReducedLevelButton(ByRef p As Reduced_LevelButton)
        Dim xscale As Single, yscale As Single
        xscale = ScreenWidth / SWidth
        yscale = ScreenHeight / SHeight
        nLevelButtons += 1
        ReDim Preserve LevelButtons(nLevelButtons)
        LevelButtons(nLevelButtons).Pos.X = p.Pos.X * xscale
        LevelButtons(nLevelButtons).Pos.Y = p.Pos.Y * yscale
        LevelButtons(nLevelButtons).Texture = TMan.AddTexture(Grafix.Device, p.Texture)
        LevelButtons(nLevelButtons).Width = p.Width * xscale
        LevelButtons(nLevelButtons).Height = p.Height * yscale
        LevelButtons(nLevelButtons).Level = p.Level
        LevelButtons(nLevelButtons).IgnoresCamera = p.IgnoresCamera
        LevelButtons(nLevelButtons).Slide = New SlideShow(Grafix, TMan, FMan)
        LevelButtons(nLevelButtons).Slide.LoadMenu("effects\flip 2")
        LevelButtons(nLevelButtons).Slide.Reversed = True
        LevelButtons(nLevelButtons).Slide.StartAnim()
        LevelButtons(nLevelButtons).Slide.SpeedMult = 4.0F
        LevelButtons(nLevelButtons).IsExpired = False
        LevelButtons(nLevelButtons).Enabled = True
    End Sub
    ''' <summary>
    ''' Default property, so menu(n) reads or sets button n's action. An index outside 0 to nButtons
    ''' is ignored on set and gives Nothing, the enum's zero value, on get.
    ''' </summary>
    Default Public Property ButtonAction(ByVal n As Integer) As GUI.ButtonEnum
        Set(ByVal Value As GUI.ButtonEnum)
            If n > -1 And n <= nButtons Then
                Buttons(n).Action = Value
            End If
        End Set
        Get
            If n > -1 And n <= nButtons Then
                Return Buttons(n).Action
            Else : Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' An out-of-range n is ignored on set and returns 0 on get.
    ''' </summary>
    Public Property LevelButton_Level(ByVal n As Integer) As Integer
        Set(ByVal Value As Integer)
            If n > -1 And n <= nLevelButtons Then
                LevelButtons(n).Level = Value
            End If
        End Set
        Get
            If n > -1 And n <= nLevelButtons Then
                Return LevelButtons(n).Level
            Else : Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' No range check here: n must lie between 0 and LevelButtons_Count, or the array access throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Property LevelButton_IgnoresCamera(ByVal n As Integer) As Boolean
        Set(ByVal Value As Boolean)
            LevelButtons(n).IgnoresCamera = Value
        End Set
        Get
            Return LevelButtons(n).IgnoresCamera
        End Get
    End Property
    ''' <summary>
    ''' An out-of-range n is ignored on set and returns False on get. During Render,
    ''' UpdateLevelButtons overwrites this value from the level data every frame.
    ''' </summary>
    Public Property LevelButton_Enabled(ByVal n As Integer) As Boolean
        Set(ByVal Value As Boolean)
            If n > -1 And n <= nLevelButtons Then
                LevelButtons(n).Enabled = Value
            End If
        End Set
        Get
            If n > -1 And n <= nLevelButtons Then
                Return LevelButtons(n).Enabled
            Else : Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Whole degrees, kept normalised by UpdateGraphics after each turn. n is not range checked
    ''' here or in the other Graphics_ properties.
    ''' </summary>
    Public Property Graphics_Angle(ByVal n As Integer) As Integer
        Set(ByVal Value As Integer)
            Graphics(n).Angle = Value
        End Set
        Get
            Return Graphics(n).Angle
        End Get
    End Property
    ''' <summary>
    ''' Angular speed in degrees per unit of HiResTimer time; 0 stops turning.
    ''' </summary>
    Public Property Graphics_VelocityA(ByVal n As Integer) As Single
        Set(ByVal Value As Single)
            Graphics(n).Velocity.Angular = Value
            ' The turn is timed from now, as for a graphic loaded with its velocity.
            Graphics(n).lTime = HiResTimer.GetTime
        End Set
        Get
            Return Graphics(n).Velocity.Angular
        End Get
    End Property
    Public Property Graphics_VelocityX(ByVal n As Integer) As Single
        Set(ByVal Value As Single)
            Graphics(n).Velocity.Linear.X = Value
        End Set
        Get
            Return Graphics(n).Velocity.Linear.X
        End Get
    End Property
    ''' <summary>
    ''' Pulse amplitude: the graphic swells up to 1 + ScaleV times its size and back again; 0 turns
    ''' the pulse off.
    ''' </summary>
    Public Property Graphics_ScaleV(ByVal n As Integer) As Single
        Set(ByVal Value As Single)
            Graphics(n).ScaleV = Value
        End Set
        Get
            Return Graphics(n).ScaleV
        End Get
    End Property
    Public Property Graphics_IgnoresCamera(ByVal n As Integer) As Boolean
        Set(ByVal Value As Boolean)
            Graphics(n).IgnoresCamera = Value
        End Set
        Get
            Return Graphics(n).IgnoresCamera
        End Get
    End Property
    ''' <summary>
    ''' How fast the pulse moves; each frame adds ScaleV * ScaleSpeed * frame time to ScaleAmount.
    ''' </summary>
    Public Property Graphics_ScaleSpeed(ByVal n As Integer) As Single
        Set(ByVal Value As Single)
            Graphics(n).ScaleSpeed = Value
        End Set
        Get
            Return Graphics(n).ScaleSpeed
        End Get
    End Property
    ''' <summary>
    ''' Depth: below 0.5 draws in the front layer and 0.5 or more in the back layer; it also sets
    ''' the parallax in the camera transform.
    ''' </summary>
    Public Property Graphics_Level(ByVal n As Integer) As Single
        Set(ByVal Value As Single)
            Graphics(n).Level = Value
        End Set
        Get
            Return Graphics(n).Level
        End Get
    End Property
    ''' <summary>
    ''' Highest index, not a count: three graphics give 2 and none gives -1. Buttons_Count and
    ''' LevelButtons_Count follow the same rule.
    ''' </summary>
    Public ReadOnly Property Graphics_Count() As Integer
        Get
            Return nGraphics
        End Get
    End Property
    Public ReadOnly Property Buttons_Count() As Integer
        Get
            Return nButtons
        End Get
    End Property
    Public ReadOnly Property LevelButtons_Count() As Integer
        Get
            Return nLevelButtons
        End Get
    End Property
    ''' <summary>
    ''' Structures are returned by value, so changing the result does not change the graphic held by
    ''' the menu.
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
    Public Property Buttons_IgnoresCamera(ByVal n As Integer) As Boolean
        Set(ByVal Value As Boolean)
            Buttons(n).IgnoresCamera = Value
        End Set
        Get
            Return Buttons(n).IgnoresCamera
        End Get
    End Property
    ''' <summary>
    ''' p is a screen position. It is turned into world space here, and the Pick methods turn each
    ''' item's screen position into world space the same way before comparing. With the mouse down,
    ''' buttons are checked before level buttons: a button returns its Action, and an enabled level
    ''' button sets CurrentLevel and returns NewGame. With the mouse up, the hit item is stored in
    ''' CurrentItem and Blank is returned, and a hovered level button also starts its slide forward.
    ''' A disabled level button, or a miss, clears CurrentItem and returns Blank.
    ''' </summary>
    Public Function CheckInput(ByRef p As Vector2D, ByVal MouseDown As Boolean) As GUI.ButtonEnum
        Dim i As Integer

        MouseP = p
        If MouseDown Then
            i = PickButton(Camera.TranslateVectorWorld(p))
            If i <> -1 Then
                Return Buttons(i).Action
            End If
            i = PickLevelButton(Camera.TranslateVectorWorld(p))
            If i <> -1 Then
                If LevelButtons(i).Enabled Then
                    CurrentLevel = LevelButtons(i).Level
                    Return GUI.ButtonEnum.NewGame
                End If
            End If
        Else
            i = PickButton(Camera.TranslateVectorWorld(p))
            If i <> -1 Then
                CurrentItem.Type = Object_Category.Button
                CurrentItem.CategoryRef = i
                Return GUI.ButtonEnum.Blank
            End If
            i = PickLevelButton(Camera.TranslateVectorWorld(p))
            If i <> -1 Then
                If LevelButtons(i).Enabled Then
                    CurrentItem.Type = Object_Category.LevelButton
                    CurrentItem.CategoryRef = i
                    LevelButtons(i).Slide.Reversed = False
                    Return GUI.ButtonEnum.Blank
                End If
            End If
        End If
        CurrentItem.Type = Object_Category.none
        Return GUI.ButtonEnum.Blank
    End Function
    ''' <summary>
    ''' In edit mode a mouse move only records the position for edge scrolling; it changes no hover
    ''' state or slides.
    ''' </summary>
    Public Sub Mousemove_editmode(ByRef p As Vector2D)
        MouseP = p
    End Sub
    ''' <summary>
    ''' Picks in priority order: buttons, then level buttons, then graphics. p is used as given,
    ''' with no camera conversion, so it must already be in world space. Returns True on a hit; on a
    ''' miss PS.Type is none and the function falls through to the default False.
    ''' </summary>
    Public Function SuperPick(ByVal p As Vector2D, ByRef PS As Pick_Structure) As Boolean
        Dim i As Integer
        i = PickButton(p)
        If i <> -1 Then
            PS.Type = Object_Category.Button
            PS.CategoryRef = i
            Return True
        End If
        i = PickLevelButton(p)
        If i <> -1 Then
            PS.Type = Object_Category.LevelButton
            PS.CategoryRef = i
            Return True
        End If
        i = PickGraphics(p)
        If i <> -1 Then
            PS.Type = Object_Category.Graphic
            PS.CategoryRef = i
            Return True
        End If
        PS.Type = Object_Category.none
    End Function
    ''' <summary>
    ''' Tests each live graphic's unscaled rectangle, leaving out ScaleAmount and Angle. When
    ''' several rectangles contain the point, the one with the smallest GetDistance from the origin
    ''' to its (Width, Height) wins, so a small graphic lying on a large one is picked first. dist =
    ''' 0 means no hit yet, and the strict &lt; keeps the lower index on a tie. Returns -1 when
    ''' nothing is hit.
    ''' </summary>
    Public Function PickGraphics(ByVal pos As Vector2D) As Integer
        Dim i As Integer, tmpDist As Single, dist As Single, pick As Integer = -1, Rect As Drawing.Rectangle, screenpos As Vector2D
        For i = 0 To nGraphics
            If Not Graphics(i).IsExpired Then
                screenpos = Graphics(i).Pos
                If Not Graphics(i).IgnoresCamera Then
                    ' Camera-bound graphics are first moved, with their depth, to where they
                    ' appear on screen, so that picking matches what is drawn.
                    screenpos = Camera.TranslateScaleVectorScreen(Graphics(i).Pos, Graphics(i).Level)
                End If
                screenpos = Camera.TranslateVectorWorld(screenpos)
                Rect = New Drawing.Rectangle(screenpos.X, screenpos.Y, Graphics(i).Width, Graphics(i).Height)
                With Rect
                    If .Contains(pos.X, pos.Y) Then
                        tmpDist = GetDistance(New Vector2D, New Vector2D(Graphics(i).Width, Graphics(i).Height))
                        If dist = 0 Or tmpDist < dist Then
                            pick = i
                            dist = tmpDist
                        End If
                    End If
                End With
            End If
        Next
        Return pick
    End Function
    ''' <summary>
    ''' The first live button, in index order, whose rectangle holds pos wins, so the lower index
    ''' wins where buttons overlap; returns -1 on a miss.
    ''' </summary>
    Public Function PickButton(ByRef pos As Vector2D) As Integer
        Dim i As Integer, Rect As Drawing.Rectangle, screenpos As Vector2D
        For i = 0 To nButtons
            If Not Buttons(i).IsExpired Then
                screenpos = Buttons(i).Pos
                If Not Buttons(i).IgnoresCamera Then
                    screenpos = Camera.TranslateVectorScreen(Buttons(i).Pos)
                End If
                screenpos = Camera.TranslateVectorWorld(screenpos)
                Rect = New Drawing.Rectangle(screenpos.X, screenpos.Y, Buttons(i).Width, Buttons(i).Height)
                With Rect
                    If .Contains(pos.X, pos.Y) Then
                        Return i
                    End If
                End With
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same rule as PickButton, applied to the level buttons with no depth scaling.
    ''' </summary>
    Public Function PickLevelButton(ByRef pos As Vector2D) As Integer
        Dim i As Integer, Rect As Drawing.Rectangle, screenpos As Vector2D
        For i = 0 To nLevelButtons
            If Not LevelButtons(i).IsExpired Then
                screenpos = LevelButtons(i).Pos
                If Not LevelButtons(i).IgnoresCamera Then
                    screenpos = Camera.TranslateVectorScreen(LevelButtons(i).Pos)
                End If
                screenpos = Camera.TranslateVectorWorld(screenpos)
                Rect = New Drawing.Rectangle(screenpos.X, screenpos.Y, LevelButtons(i).Width, LevelButtons(i).Height)
                With Rect
                    If .Contains(pos.X, pos.Y) Then
                        Return i
                    End If
                End With
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Only flags the item; the array keeps its slot, so other indices stay valid. Flagged items
    ''' are skipped by picking and drawing, and CompileReduced drops them when the menu is saved.
    ''' </summary>
    Public Sub DeleteItem(ByRef n As Pick_Structure)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Buttons(n.CategoryRef).IsExpired = True
            End If
        End If
        If n.Type = Object_Category.LevelButton Then
            If n.CategoryRef > -1 And n.CategoryRef <= nLevelButtons Then
                LevelButtons(n.CategoryRef).IsExpired = True
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Graphics(n.CategoryRef).IsExpired = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the stored Pos, which is in screen space for items that ignore the camera and in
    ''' world space otherwise. A reference that matches no item returns a default Vector2D.
    ''' </summary>
    Public Function GetPos(ByRef n As Pick_Structure) As Vector2D
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Return Buttons(n.CategoryRef).Pos
            End If
        End If
        If n.Type = Object_Category.LevelButton Then
            If n.CategoryRef > -1 And n.CategoryRef <= nLevelButtons Then
                Return LevelButtons(n.CategoryRef).Pos
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Return Graphics(n.CategoryRef).Pos
            Else : End If
        Else : End If
    End Function
    ''' <summary>
    ''' Sets the stored Pos directly, so the caller supplies it in the item's own space.
    ''' </summary>
    Public Sub SetPos(ByRef n As Pick_Structure, ByVal p As Vector2D)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Buttons(n.CategoryRef).Pos = p
            End If
        End If
        If n.Type = Object_Category.LevelButton Then
            If n.CategoryRef > -1 And n.CategoryRef <= nLevelButtons Then
                LevelButtons(n.CategoryRef).Pos = p
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Graphics(n.CategoryRef).Pos = p
            End If
        End If
    End Sub
    ''' <summary>
    ''' Width and Height are left unchanged when n matches no item.
    ''' </summary>
    Public Sub GetSize(ByRef n As Pick_Structure, ByRef Width As Integer, ByRef Height As Integer)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Width = Buttons(n.CategoryRef).Width
                Height = Buttons(n.CategoryRef).Height
            End If
        End If
        If n.Type = Object_Category.LevelButton Then
            If n.CategoryRef > -1 And n.CategoryRef <= nLevelButtons Then
                Width = LevelButtons(n.CategoryRef).Width
                Height = LevelButtons(n.CategoryRef).Height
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
    ''' The ByRef arguments are only read.
    ''' </summary>
    Public Sub SetSize(ByRef n As Pick_Structure, ByRef Width As Integer, ByRef Height As Integer)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Buttons(n.CategoryRef).Width = Width
                Buttons(n.CategoryRef).Height = Height
            End If
        End If
        If n.Type = Object_Category.LevelButton Then
            If n.CategoryRef > -1 And n.CategoryRef <= nLevelButtons Then
                LevelButtons(n.CategoryRef).Width = Width
                LevelButtons(n.CategoryRef).Height = Height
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
    ''' Gives the item's centre in world space, found the same way as in the Pick methods, plus its
    ''' stored size. a is set to 0 for every kind of item, and the sizes do not include hover or
    ''' pulse scaling.
    ''' </summary>
    Public Sub GetBoundingBox(ByRef n As Pick_Structure, ByRef p As Vector2D, ByRef a As Single, ByRef Width As Integer, ByRef Height As Integer)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                p = Buttons(n.CategoryRef).Pos
                If Not Buttons(n.CategoryRef).IgnoresCamera Then
                    p = Camera.TranslateVectorScreen(Buttons(n.CategoryRef).Pos)
                End If
                p = Camera.TranslateVectorWorld(p)
                p += New Vector2D(Buttons(n.CategoryRef).Width, Buttons(n.CategoryRef).Height) * 0.5
                a = 0
                Width = Buttons(n.CategoryRef).Width
                Height = Buttons(n.CategoryRef).Height
            End If
        End If
        If n.Type = Object_Category.LevelButton Then
            If n.CategoryRef > -1 And n.CategoryRef <= nLevelButtons Then
                p = LevelButtons(n.CategoryRef).Pos
                If Not LevelButtons(n.CategoryRef).IgnoresCamera Then
                    p = Camera.TranslateVectorScreen(LevelButtons(n.CategoryRef).Pos)
                End If
                p = Camera.TranslateVectorWorld(p)
                p += New Vector2D(LevelButtons(n.CategoryRef).Width, LevelButtons(n.CategoryRef).Height) * 0.5
                a = 0
                Width = LevelButtons(n.CategoryRef).Width
                Height = LevelButtons(n.CategoryRef).Height
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                p = Graphics(n.CategoryRef).Pos
                If Not Graphics(n.CategoryRef).IgnoresCamera Then
                    p = Camera.TranslateScaleVectorScreen(Graphics(n.CategoryRef).Pos, Graphics(n.CategoryRef).Level)
                End If

                p = Camera.TranslateVectorWorld(p)

                p += New Vector2D(Graphics(n.CategoryRef).Width, Graphics(n.CategoryRef).Height) * 0.5
                a = 0
                Width = Graphics(n.CategoryRef).Width
                Height = Graphics(n.CategoryRef).Height
            End If
        End If
    End Sub
    ''' <summary>
    ''' Swaps only the texture handle; the stored size stays as it is.
    ''' </summary>
    Public Sub SetTexture(ByRef n As Pick_Structure, ByVal tex As Integer)
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Buttons(n.CategoryRef).Texture = tex
            End If
        End If
        If n.Type = Object_Category.LevelButton Then
            If n.CategoryRef > -1 And n.CategoryRef <= nLevelButtons Then
                LevelButtons(n.CategoryRef).Texture = tex
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Graphics(n.CategoryRef).Texture = tex
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns 0 when n matches no item.
    ''' </summary>
    Public Function GetTexture(ByRef n As Pick_Structure) As Integer
        If n.Type = Object_Category.Button Then
            If n.CategoryRef > -1 And n.CategoryRef <= nButtons Then
                Return Buttons(n.CategoryRef).Texture
            End If
        End If
        If n.Type = Object_Category.LevelButton Then
            If n.CategoryRef > -1 And n.CategoryRef <= nLevelButtons Then
                Return LevelButtons(n.CategoryRef).Texture
            End If
        End If
        If n.Type = Object_Category.Graphic Then
            If n.CategoryRef > -1 And n.CategoryRef <= nGraphics Then
                Return Graphics(n.CategoryRef).Texture
            Else : End If
        Else : End If
    End Function
    ''' <summary>
    ''' CTime is this frame's timer reading and LTime the previous frame's; their difference is the
    ''' frame step used by scaling, scrolling and the arrow pulse.
    ''' </summary>
    Private CTime As Single, LTime As Single
    ''' <summary>
    ''' Turns and pulses each live graphic; rotation is timed from the graphic's own lTime, while
    ''' the pulse uses the shared frame step.
    ''' </summary>
    Public Sub UpdateGraphics()
        Dim i As Integer, opos As Vector2D = Camera.Pos
        For i = 0 To nGraphics
            If Not Graphics(i).IsExpired Then
                ' Comparing Angular with Nothing compares it with zero, so only turning graphics
                ' are updated.
                If Graphics(i).Velocity.Angular <> Nothing Then
                    ' Example: at 30 degrees per time unit and 0.04 since lTime, 1.2 degrees is
                    ' due and CInt gives 1. lTime then moves on by 1/30, so the remaining 0.2
                    ' degree is added on a later frame.
                    Graphics(i).Angle += CInt(Graphics(i).Velocity.Angular * (CTime - Graphics(i).lTime))
                    Graphics(i).Angle = NormaliseAngleDegrees(Graphics(i).Angle)
                    ' The graphic's clock moves on only by the time the whole degrees took, so a
                    ' part of a degree still to turn carries over to the next frame.
                    Graphics(i).lTime += CInt(Graphics(i).Velocity.Angular * (CTime - Graphics(i).lTime)) / Graphics(i).Velocity.Angular
                End If
                ' A ScaleV of 0 skips the pulse.
                If Graphics(i).ScaleV <> Nothing Then
                    ' Example: ScaleV 0.2, ScaleSpeed 2 and a frame step of 0.1 add 0.04 per
                    ' frame. The graphic grows to 1.2, is clamped there and shrinks back to 1,
                    ' where it turns again.
                    Graphics(i).ScaleAmount += Graphics(i).ScaleV * (Graphics(i).ScaleSpeed * (CTime - LTime)) * Graphics(i).ScaleDirection
                    If Graphics(i).ScaleAmount > 1 + Graphics(i).ScaleV Then
                        Graphics(i).ScaleAmount = 1 + Graphics(i).ScaleV
                        Graphics(i).ScaleDirection = -1
                    End If
                    If Graphics(i).ScaleAmount < 1 Then
                        Graphics(i).ScaleAmount = 1
                        Graphics(i).ScaleDirection = 1
                    End If

                End If
            End If
        Next
        Camera.Pos = opos
    End Sub
    ''' <summary>
    ''' Called only by Render, so in edit mode the level buttons keep their enabled state, their
    ''' slides stop, and the arrow stops pulsing.
    ''' </summary>
    Public Sub UpdateLevelButtons()
        Dim i As Integer
        For i = 0 To nLevelButtons
            ' Level is 1-based, hence Level - 1.
            If GlobalMod.Levels(iLevelList).Levels(LevelButtons(i).Level - 1).Enabled Then
                LevelButtons(i).Enabled = True
            Else : LevelButtons(i).Enabled = False
            End If
            ' Every slide except the hovered level button's runs in reverse, so the text folds
            ' away from all but the hovered button.
            If CurrentItem.Type = Object_Category.LevelButton Then
                If CurrentItem.CategoryRef <> i Then
                    LevelButtons(i).Slide.Reversed = True
                End If
            Else : LevelButtons(i).Slide.Reversed = True
            End If

            LevelButtons(i).Slide.Update()
        Next

        ' The arrow grows by 1 per time unit, clamps at 1.5, shrinks back to 1 and repeats.
        ArrowScale += 1 * (CTime - LTime) * ArrowScaleDirection
        If ArrowScale > 1.5 Then
            ArrowScaleDirection = -1
            ArrowScale = 1.5
        End If
        If ArrowScale < 1 Then
            ArrowScale = 1
            ArrowScaleDirection = 1
        End If
    End Sub
    ''' <summary>
    ''' Makes one entry per graphic, live or not, with the graphic's Level as Z and its index as
    ''' Ref; RenderGraphicsItem skips expired ones when drawing. With nGraphics at -1 the array is
    ''' empty.
    ''' </summary>
    Public Function GetGraphicsRenderList() As Level_Editor.RenderList_Structure()
        Dim RL(nGraphics) As Level_Editor.RenderList_Structure
        Dim i As Integer
        For i = 0 To nGraphics
            RL(i).Type = Level_Editor.RenderList_Type.Graphic
            RL(i).Z = Graphics(i).Level
            RL(i).Ref = i
        Next
        Return RL
    End Function
    ''' <summary>
    ''' With effects shown, graphic and effect entries are merged into one Z-sorted list through
    ''' CombineSortRenderListArray, so effects interleave with graphics by depth; otherwise only the
    ''' graphics are sorted.
    ''' </summary>
    Public Sub PrepareRendering()
        If ShowEffects Then
            Effects.Update()
            RenderList = CombineSortRenderListArray(GetGraphicsRenderList(), Effects.GetRenderList)
        Else
            RenderList = GetGraphicsRenderList()
            SortRenderListArray(RenderList)
        End If

    End Sub
    ''' <summary>
    ''' CTime is taken first and copied to LTime last, so every update in the frame uses the same
    ''' step CTime - LTime; a turning graphic keeps its own clock in lTime.
    ''' </summary>
    Public Sub Render()
        CTime = HiResTimer.GetTime
        UpdateLevelButtons()
        UpdateGraphics()
        UpdateScrolling()
        Camera.Update()
        PrepareRendering()
        ' The drawing order sets the stacking: the background and deep items go first, then level
        ' buttons and the arrow, then near items and buttons on top.
        RenderBackLayer()
        RenderMiddleLayer()
        RenderFrontLayer()
        LTime = CTime
    End Sub
    ''' <summary>
    ''' The same frame as Render, but without UpdateLevelButtons.
    ''' </summary>
    Public Sub Render_EditMode()
        CTime = HiResTimer.GetTime
        UpdateGraphics()
        UpdateScrolling()
        Camera.Update()
        PrepareRendering()
        RenderBackLayer()
        RenderMiddleLayer()
        RenderFrontLayer()
        LTime = CTime
    End Sub
    ''' <summary>
    ''' Draws one full-screen quad and chooses texture coordinates so it shows the part of the
    ''' background now under the screen. Example: with the background's top-left at (-200, -100) on
    ''' screen, a size of 2000x1000 and an 800x600 screen, uv1 is (0.1, 0.1) and uv2 is (0.5, 0.7).
    ''' </summary>
    Private Sub RenderBackground()
        Dim P1 As Vector2D, P2 As Vector2D
        P1 = Camera.TranslateVectorScreen(BackgroundPos)
        P1 = Camera.ScaleVectorScreen(P1, BackgroundScale)
        P2.X = P1.X + BackgroundWidth
        P2.Y = P1.Y + BackgroundHeight
        Dim BL As Vector2D = Vector2D.Zero, TR As New Vector2D(ScreenWidth, ScreenHeight), uv1 As Vector2D, uv2 As Vector2D
        uv1 = BL - P1
        uv1.X /= BackgroundWidth
        uv1.Y /= BackgroundHeight

        uv2 = TR - P1
        uv2.X /= BackgroundWidth
        uv2.Y /= BackgroundHeight

        Grafix.DrawTexturedBox(BL, ScreenWidth, ScreenHeight, uv1, uv2, BackgroundTex, False)
    End Sub
    ''' <summary>
    ''' Draws the background when there is one, then each render-list entry with a Z of 0.5 or more,
    ''' in list order. Entries that are not graphics are passed to Effects. RenderList must have
    ''' been built by PrepareRendering first.
    ''' </summary>
    Public Sub RenderBackLayer()
        Dim i As Integer
        If BackgroundTex <> -1 Then RenderBackground()
        For i = 0 To RenderList.Length - 1
            If RenderList(i).Z >= 0.5 Then
                If RenderList(i).Type = Level_Editor.RenderList_Type.Graphic Then
                    RenderGraphicsItem(RenderList(i).Ref)
                Else : Effects.RenderItem(RenderList(i).Ref)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws entries with a Z below 0.5, then all buttons last so they stay above everything.
    ''' </summary>
    Public Sub RenderFrontLayer()
        Dim i As Integer
        For i = 0 To RenderList.Length - 1
            If RenderList(i).Z < 0.5 Then
                If RenderList(i).Type = Level_Editor.RenderList_Type.Graphic Then
                    RenderGraphicsItem(RenderList(i).Ref)
                Else : Effects.RenderItem(RenderList(i).Ref)
                End If
            End If
        Next
        Renderbuttons()
    End Sub
    ''' <summary>
    ''' Level buttons and the arrow sit between the back and front layers.
    ''' </summary>
    Public Sub RenderMiddleLayer()
        RenderLevelButtons()
        RenderFlashingArrow()
    End Sub
    ''' <summary>
    ''' Each screen edge has a zone a fifth of the screen deep. Inside it the camera moves at up to
    ''' 800 units per time unit, rising linearly from 0 at the zone's inner edge to full speed at
    ''' the screen edge. Example: a screen width of 1000 and a mouse x of 950 give sx 50 and sy
    ''' 0.25, so the camera moves right at 600 per time unit. Limits to the bounds are not applied
    ''' here.
    ''' </summary>
    Public Sub UpdateScrolling()
        Dim sx As Single, sy As Single, scrollspeed As Single = 800
        If MouseP.X > ScreenWidth - ScreenWidth / 5 Then
            sx = ScreenWidth - MouseP.X
            sy = sx / (ScreenWidth / 5)
            Camera.Pos.X += scrollspeed * (CTime - LTime) * (1 - sy)
        End If
        If MouseP.X < ScreenWidth / 5 Then
            sx = MouseP.X
            sy = sx / (ScreenWidth / 5)
            Camera.Pos.X -= scrollspeed * (CTime - LTime) * (1 - sy)
        End If
        If MouseP.Y > ScreenHeight - ScreenHeight / 5 Then
            sx = ScreenHeight - MouseP.Y
            sy = sx / (ScreenHeight / 5)
            Camera.Pos.Y += scrollspeed * (CTime - LTime) * (1 - sy)
        End If
        If MouseP.Y < ScreenHeight / 5 Then
            sx = MouseP.Y
            sy = sx / (ScreenHeight / 5)
            Camera.Pos.Y -= scrollspeed * (CTime - LTime) * (1 - sy)
        End If

    End Sub
    Private Sub RenderGraphics()
        Dim i As Integer
        For i = 0 To nGraphics
            If Not Graphics(i).IsExpired Then
                RenderGraphicsItem(i)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Camera-bound graphics are placed with their depth; then the centre, Pos plus half the size,
    ''' is passed to the draw call together with ScaleAmount and Angle.
    ''' </summary>
    Private Sub RenderGraphicsItem(ByVal i As Integer)
        If Graphics(i).IsExpired Then Exit Sub
        Dim P1 As Vector2D
        If Graphics(i).IgnoresCamera Then
            P1 = Graphics(i).Pos
            P1 += New Vector2D(Graphics(i).Width, Graphics(i).Height) * 0.5
        Else
            P1 = Camera.TranslateScaleVectorScreen(Graphics(i).Pos, Graphics(i).Level)
            P1 += New Vector2D(Graphics(i).Width, Graphics(i).Height) * 0.5
        End If

        Grafix.DrawTexturedBoxint(P1, Graphics(i).ScaleAmount, Graphics(i).Angle, Graphics(i).Width, Graphics(i).Height, Graphics(i).Texture, True)
    End Sub
    ''' <summary>
    ''' A hovered button is drawn larger by Button_MouseScaleOver and shifted by half the extra
    ''' size, so it grows evenly around its centre. Example: with a factor of 0.2, a 100-wide button
    ''' starts 10 further left and is drawn 120 wide.
    ''' </summary>
    Private Sub Renderbuttons()
        Dim i As Integer, P1 As Vector2D, w As Integer, h As Integer
        If CurrentItem.Type = Object_Category.Button Then
            For i = 0 To nButtons
                If Not Buttons(i).IsExpired Then
                    If i = CurrentItem.CategoryRef Then
                        P1.X = Buttons(i).Pos.X - Buttons(i).Width * (Button_MouseScaleOver * 0.5)
                        P1.Y = Buttons(i).Pos.Y - Buttons(i).Height * (Button_MouseScaleOver * 0.5)
                        If Not Buttons(i).IgnoresCamera Then
                            P1 = Camera.TranslateVectorScreen(P1)
                        End If

                        w = Buttons(i).Width + Buttons(i).Width * Button_MouseScaleOver
                        h = Buttons(i).Height + Buttons(i).Height * Button_MouseScaleOver

                        Grafix.DrawTexturedBox(P1, w, h, Buttons(i).Texture, True)
                    Else
                        P1 = Buttons(i).Pos
                        If Not Buttons(i).IgnoresCamera Then
                            P1 = Camera.TranslateVectorScreen(P1)
                        End If
                        Grafix.DrawTexturedBox(P1, Buttons(i).Width, Buttons(i).Height, Buttons(i).Texture, True)
                    End If
                End If
            Next
        Else
            For i = 0 To nButtons
                If Not Buttons(i).IsExpired Then
                    P1 = Buttons(i).Pos
                    If Not Buttons(i).IgnoresCamera Then
                        P1 = Camera.TranslateVectorScreen(P1)
                    End If
                    Grafix.DrawTexturedBox(P1, Buttons(i).Width, Buttons(i).Height, Buttons(i).Texture, True)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each live level button grows as the mouse nears its centre: scale is 0.7 times (1 - distance
    ''' / Button_ScaleDistance), clamped to 0 at that distance or beyond. Example: a
    ''' Button_ScaleDistance of 200 with the mouse 50 away gives a scale of 0.525, so a 200-wide
    ''' button is drawn 305 wide and shifted to stay centred. Disabled buttons are tinted black and
    ''' enabled ones white.
    ''' </summary>
    Private Sub RenderLevelButtons()
        Dim i As Integer, w As Integer, h As Integer, p As Vector2D, scalefactor As Single, dist As Single, scale As Single, time As Single
        For i = 0 To nLevelButtons
            If Not LevelButtons(i).IsExpired Then
                p.X = LevelButtons(i).Pos.X + LevelButtons(i).Width * 0.5
                p.Y = LevelButtons(i).Pos.Y + LevelButtons(i).Height * 0.5
                If Not LevelButtons(i).IgnoresCamera Then
                    p = Camera.TranslateVectorScreen(p)
                End If
                dist = GetDistance(p, MouseP)

                scalefactor = dist / Button_ScaleDistance
                If scalefactor > 1 Then scalefactor = 1
                If scalefactor < 0 Then scalefactor = 0
                scalefactor = 1 - scalefactor
                scale = scalefactor * 0.7
                If scalefactor < 0.5 Then scalefactor = 0.5
                scalefactor = 1
                If Not LevelButtons(i).Enabled Then
                    scalefactor = 0
                End If
                p.X = LevelButtons(i).Pos.X - LevelButtons(i).Width * (scale * 0.5)
                p.Y = LevelButtons(i).Pos.Y - LevelButtons(i).Height * (scale * 0.5)
                If Not LevelButtons(i).IgnoresCamera Then
                    p = Camera.TranslateVectorScreen(p)
                End If

                w = LevelButtons(i).Width + LevelButtons(i).Width * scale
                h = LevelButtons(i).Height + LevelButtons(i).Height * scale

                Grafix.DrawColoredTexturedBox(p, w, h, LevelButtons(i).Texture, True, Color.FromArgb(255 * scalefactor, 255 * scalefactor, 255 * scalefactor))
                ' The text is anchored at the drawn box's centre, 30 to the left of it, and then
                ' offset by the slide's position; each line steps down by its font size times the
                ' slide's vertical scale.
                p.X += w * 0.5
                p.X -= 30
                p.Y += h * 0.5
                ' The text is hidden only once a reversed slide has finished, so it still shows
                ' while folding away.
                If Not (LevelButtons(i).Slide.IsComplete And LevelButtons(i).Slide.Reversed) Then
                    p += LevelButtons(i).Slide.Graphics_Pos(0)
                    FMan.RenderfontCenteredRotatedScaled(Levels(iLevelList).Levels(LevelButtons(i).Level - 1).Name, p, LevelButtons(i).Slide.Graphics_Angle(0), 48, LevelButtons(i).Slide.Graphics_Scaling(0))
                    p.Y += 48 * LevelButtons(i).Slide.Graphics_Scaling(0).Y
                    time = Levels(iLevelList).Levels(LevelButtons(i).Level - 1).BestTime
                    FMan.RenderfontCenteredRotatedScaled(String.Format("{0} crystals", Levels(iLevelList).Levels(LevelButtons(i).Level - 1).CrystalsCollected), p, LevelButtons(i).Slide.Graphics_Angle(0), 24, LevelButtons(i).Slide.Graphics_Scaling(0))
                    p.Y += 24 * LevelButtons(i).Slide.Graphics_Scaling(0).Y
                    ' BestTime is taken as whole seconds, and a best time of 0 or less is not
                    ' drawn.
                    Dim time2 As New TimeSpan(0, 0, time)
                    If time > 0 Then
                        FMan.RenderfontCenteredRotatedScaled(GlobalMod.FormatTimeSpan(time2, True), p, LevelButtons(i).Slide.Graphics_Angle(0), 24, LevelButtons(i).Slide.Graphics_Scaling(0))
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' n is HighestLevelSolo for list 0 and HighestLevelCoop otherwise. While n is below the list's
    ''' level count, the arrow is drawn above every level button numbered n + 1, so an n of 3 puts
    ''' it over level 4. The arrow is always placed through the camera and drawn at 2 to 2.5 times
    ''' its base size as ArrowScale pulses.
    ''' </summary>
    Private Sub RenderFlashingArrow()
        Dim i As Integer, h As Single, n As Integer, p As Vector2D, w As Single

        If iLevelList = 0 Then
            n = HighestLevelSolo
        Else : n = HighestLevelCoop
        End If
        If n < Levels(iLevelList).nLevels Then
            For i = 0 To nLevelButtons
                If LevelButtons(i).Level = n + 1 Then
                    p.X = LevelButtons(i).Pos.X + LevelButtons(i).Width * 0.5
                    p.Y = LevelButtons(i).Pos.Y
                    p.Y -= ArrowHeight
                    p = Camera.TranslateVectorScreen(p)
                    w = ArrowWidth + ArrowWidth * ArrowScale
                    h = ArrowHeight + ArrowHeight * ArrowScale
                    p.X -= w * 0.5
                    p.Y -= h * 0.5
                    Grafix.DrawColoredTexturedBox(p, w, h, ArrowTex, True, Color.FromArgb(255, 255, 255))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each call makes a new Effects object on this menu's camera. Any load error is rethrown as
    ''' one exception naming the path, and ShowEffects is set only after FromFile returns.
    ''' </summary>
    Public Sub Effects_LoadFromFile(ByVal Path As String)
        Effects = New Effects(Grafix, TMan, Camera)
        Effects.ScreenWidth = ScreenWidth
        Effects.ScreenHeight = ScreenHeight
        Try
            Effects.FromFile(Path)
            ShowEffects = True
        Catch ex As Exception
            Throw New Exception(String.Format("Failed to load effects file ({0})", Path))
        End Try
    End Sub
    Public Sub Effects_Pause()
        If Not Effects Is Nothing Then
            Effects.Pause()
        End If
    End Sub
    Public Sub Effects_UnPause()
        If Not Effects Is Nothing Then
            Effects.Unpause()
        End If
    End Sub
    ''' <summary>
    ''' Does nothing until an Effects object exists.
    ''' </summary>
    Public Sub Effects_Show()
        If Not Effects Is Nothing Then
            ShowEffects = True
        End If
    End Sub
    ''' <summary>
    ''' Hides the effects without unloading them, so Effects_Show can bring the same effects back.
    ''' </summary>
    Public Sub Effects_Hide()
        ShowEffects = False
    End Sub
    Public ReadOnly Property Effects_IsVisible() As Boolean
        Get
            Return ShowEffects
        End Get
    End Property
    ''' <summary>
    ''' False until effects are loaded.
    ''' </summary>
    Public ReadOnly Property Effects_IsPaused() As Boolean
        Get
            Return Effects IsNot Nothing AndAlso Effects.IsPaused
        End Get
    End Property
    ''' <summary>
    ''' Path of the background texture from TMan, or "" when there is none.
    ''' </summary>
    Public ReadOnly Property BackgroundTexture() As String
        Get
            If BackgroundTex <> -1 Then
                Return TMan.GetTexturePath(BackgroundTex)
            Else : Return ""
            End If
        End Get
    End Property


    ''' <summary>
    ''' Copies only live items into the reduced arrays, so the saved indices are compacted and may
    ''' differ from the live ones. Texture handles become paths, and positions and sizes are copied
    ''' in current screen units; LoadMenu later rescales them using the screen size saved alongside.
    ''' ReDim to -1 leaves an empty array, so an empty category is saved as -1.
    ''' </summary>
    Private Sub CompileReduced()
        Dim i As Integer, n As Integer = -1
        ReDim ReducedButtons(-1)
        For i = 0 To nButtons
            If Not Buttons(i).IsExpired Then
                n += 1
                ReDim Preserve ReducedButtons(n)
                ReducedButtons(n).Texture = TMan.GetTexturePath(Buttons(i).Texture)
                ReducedButtons(n).Width = Buttons(i).Width
                ReducedButtons(n).Height = Buttons(i).Height
                ReducedButtons(n).Pos = Buttons(i).Pos
                ReducedButtons(n).Action = Buttons(i).Action
                ReducedButtons(n).IgnoresCamera = Buttons(i).IgnoresCamera
            End If
        Next
        ReDim ReducedlevelButtons(-1)
        n = -1
        For i = 0 To nLevelButtons
            If Not LevelButtons(i).IsExpired Then
                n += 1
                ReDim Preserve ReducedlevelButtons(n)
                ReducedlevelButtons(n).Texture = TMan.GetTexturePath(LevelButtons(i).Texture)
                ReducedlevelButtons(n).Width = LevelButtons(i).Width
                ReducedlevelButtons(n).Height = LevelButtons(i).Height
                ReducedlevelButtons(n).Pos = LevelButtons(i).Pos
                ReducedlevelButtons(n).Level = LevelButtons(i).Level
                ReducedlevelButtons(n).IgnoresCamera = LevelButtons(i).IgnoresCamera
            End If
        Next

        ReDim ReducedGraphics(-1)
        n = -1
        For i = 0 To nGraphics
            If Not Graphics(i).IsExpired Then
                n += 1
                ReDim Preserve ReducedGraphics(n)
                ReducedGraphics(n).Texture = TMan.GetTexturePath(Graphics(i).Texture)
                ReducedGraphics(n).Angle = Graphics(i).Angle
                ReducedGraphics(n).Width = Graphics(i).Width
                ReducedGraphics(n).Height = Graphics(i).Height
                ReducedGraphics(n).Pos = Graphics(i).Pos
                ReducedGraphics(n).Velocity = Graphics(i).Velocity
                ReducedGraphics(n).ScaleSpeed = Graphics(i).ScaleSpeed
                ReducedGraphics(n).ScaleV = Graphics(i).ScaleV
                ReducedGraphics(n).Level = Graphics(i).Level
                ReducedGraphics(n).IgnoresCamera = Graphics(i).IgnoresCamera
            End If
        Next


    End Sub
    ''' <summary>
    ''' Applies the loaded bounds, resizes the background, and starts the view at the left bound and
    ''' the bottom of the scroll range. Effects are loaded when a path was saved. The reduced items
    ''' are then appended after any items already held, and the hover is cleared.
    ''' </summary>
    Private Sub CompileMenu()
        Dim i As Integer
        Camera.SetBounds(Bounds1, Bounds2)
        CalculateBackground()
        Camera.Pos.X = Camera.BoundsP1.X
        Camera.Pos.Y = Camera.BoundsP2.Y - ScreenHeight

        If EffectsPath <> "" Then
            ShowEffects = True
            Effects_LoadFromFile(EffectsPath)
        End If

        For i = 0 To ReducedButtons.Length - 1
            AddReducedButton(ReducedButtons(i))
        Next
        For i = 0 To ReducedlevelButtons.Length - 1
            AddReducedLevelButton(ReducedlevelButtons(i))
        Next
        For i = 0 To ReducedGraphics.Length - 1
            AddReducedGraphic(ReducedGraphics(i))
        Next
        CurrentItem.Type = Object_Category.none
    End Sub
    ''' <summary>
    ''' Writes, in order, the screen width and height, the two camera bounds, the background path
    ''' length, characters and scale, and the effects path length and characters. Then, for buttons,
    ''' level buttons and graphics in turn, it writes the highest index (-1 for none) followed by
    ''' the records. The background scale is written only when there is a background. LoadMenu reads
    ''' everything back in this same order through file number 1.
    ''' </summary>
    Public Sub SaveMenu(ByVal path As String)
        Dim i As Integer = 0, s As String
        CompileReduced()
        FileOpen(1, path, OpenMode.Binary)
        FilePut(1, ScreenWidth)
        FilePut(1, ScreenHeight)
        FilePut(1, Camera.BoundsP1)
        FilePut(1, Camera.BoundsP2)
        If BackgroundTex <> -1 Then
            s = TMan.GetTexturePath(BackgroundTex)
            i = s.Length
            FilePut(1, i)
            FilePut(1, s, , False)
            FilePut(1, BackgroundScale)
        Else
            FilePut(1, 0)
            FilePut(1, "", , False)
        End If
        ' An effects path is saved only while effects are shown, so hidden effects are left out of
        ' the saved menu.
        If ShowEffects Then
            If Effects.FileName <> "" Then
                s = Effects.FileName
            Else : s = ""
            End If
        Else : s = ""
        End If
        i = s.Length
        FilePut(1, i)
        FilePut(1, s, , False)


        i = ReducedButtons.Length - 1
        FilePut(1, i)
        If i > -1 Then
            FilePut(1, ReducedButtons, , False)
        End If

        i = ReducedlevelButtons.Length - 1
        FilePut(1, i)
        If i > -1 Then
            FilePut(1, ReducedlevelButtons, , False)
        End If

        i = ReducedGraphics.Length - 1
        FilePut(1, i)
        If i > -1 Then
            FilePut(1, ReducedGraphics, , False)
        End If
        FileClose(1)
    End Sub
    ''' <summary>
    ''' Reads the layout SaveMenu writes. Each string's length is read first, and the string is
    ''' sized to that many spaces before FileGet reads into it. The background scale is read only
    ''' when a background path is present, matching SaveMenu. The file is closed even when reading
    ''' fails, and CompileMenu runs only after a complete read.
    ''' </summary>
    Public Sub LoadMenu(ByVal path As String)
        Dim i As Integer = 0, s As String
        FileOpen(1, path, OpenMode.Binary)
        Try
            FileGet(1, SWidth)
            FileGet(1, SHeight)
            FileGet(1, Bounds1)
            FileGet(1, Bounds2)
            FileGet(1, i)
            s = New String(" ", i)
            FileGet(1, s, , False)
            ' For strings, a comparison with Nothing is the same as a comparison with "", so a
            ' zero-length path skips both the background and its scale.
            If s <> "" And s <> Nothing And s <> " " Then
                BackgroundTex = TMan.AddTexture(Grafix.Device, s)
                FileGet(1, BackgroundScale)
            End If

            FileGet(1, i)
            EffectsPath = New String(" ", i)
            FileGet(1, EffectsPath, , False)

            FileGet(1, i)
            ' ReDim to the saved highest index; -1 gives an empty array and the records are
            ' skipped.
            ReDim ReducedButtons(i)
            If i > -1 Then
                FileGet(1, ReducedButtons, , False, False)
            End If

            FileGet(1, i)
            ReDim ReducedlevelButtons(i)
            If i > -1 Then
                FileGet(1, ReducedlevelButtons, , False, False)
            End If

            FileGet(1, i)
            ReDim ReducedGraphics(i)
            If i > -1 Then
                FileGet(1, ReducedGraphics, , False, False)
            End If
        Finally
            FileClose(1)
        End Try
        CompileMenu()
    End Sub
End Class
