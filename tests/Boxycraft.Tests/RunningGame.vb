Imports System.Reflection
Imports AdvanceMath

''' <summary>
''' The whole game: a GameEngine made as My.MyApplication makes it, beside the game's Resources,
''' whose frames run one after another as its idle loop runs them (UpdateGame). Clicks go to its
''' GUI as the mouse gives them. The profile the game rewrites is put back afterwards.
''' </summary>
Friend Class RunningGame
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private ReadOnly Output As TextWriter = Console.Out
    Private ReadOnly ProfilePath As String
    Private ReadOnly SavedProfile As String
    Public ReadOnly Engine As GameEngine

    ''' <param name="profile">Lines the game starts with in its profile, if given.</param>
    Public Sub New(Optional ByVal profile As String = Nothing)
        ProfilePath = Path.Combine(Path.GetDirectoryName(GetType(RunningGame).Assembly.Location), "Resources", "Profile.txt")
        SavedProfile = File.ReadAllText(ProfilePath)
        If profile IsNot Nothing Then File.WriteAllText(ProfilePath, profile)
        Engine = New GameEngine()
        Console.SetOut(TextWriter.Null)
        RunFor(2.5)
    End Sub

    ''' <summary>A private field of the engine (its players, level, GUI or state), or of owner.</summary>
    Public Function Field(Of T)(ByVal name As String, Optional ByVal owner As Object = Nothing) As T
        If owner Is Nothing Then owner = Engine
        Return CType(owner.GetType().GetField(name, Hidden).GetValue(owner), T)
    End Function

    ''' <summary>Frames for seconds, or until the game exits, as its idle loop then stops.</summary>
    ''' <param name="eachFrame">Runs before each frame, e.g. to hold the player's keys down.</param>
    Public Sub RunFor(ByVal seconds As Double, Optional ByVal eachFrame As Action = Nothing)
        Dim frame As MethodInfo = GetType(GameEngine).GetMethod("UpdateGame", Hidden)
        Dim until As Double = HiResTimer.GetTime() + seconds
        While HiResTimer.GetTime() < until And Not Field(Of Boolean)("Exiting")
            If eachFrame IsNot Nothing Then eachFrame()
            frame.Invoke(Engine, Nothing)
        End While
    End Sub

    Public Sub Click(ByVal x As Single, ByVal y As Single)
        Dim gui As GUI = Field(Of GUI)("GUI")
        gui.Mouse_Pos = New Vector2D(x, y)
        gui.CheckMouse(True)
        gui.CheckMouse(False)
        RunFor(0.1)
    End Sub

    ''' <summary>Holds a key down on the game's window, or lets it go, for the keyboard the game reads.</summary>
    Public Sub SetKey(ByVal key As Keys, ByVal down As Boolean)
        Raise(If(down, "OnKeyDown", "OnKeyUp"), New KeyEventArgs(key))
    End Sub

    ''' <summary>A press and release of a key, then frames for a tenth of a second, as Click does.</summary>
    Public Sub Press(ByVal key As Keys)
        SetKey(key, True)
        SetKey(key, False)
        RunFor(0.1)
    End Sub

    ''' <summary>Holds the left mouse button down, or lets it go, for the mouse the game reads.</summary>
    Public Sub SetLeftButton(ByVal down As Boolean)
        Raise(If(down, "OnMouseDown", "OnMouseUp"), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
    End Sub

    Private Sub Raise(ByVal handler As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(handler, Hidden).Invoke(Engine, New Object() {e})
    End Sub

    ''' <summary>Solo or Coop, then level n of the list; returns once the level has faded in.</summary>
    Public Sub StartLevel(ByVal coop As Boolean, ByVal n As Integer)
        Click(512, If(coop, 375, 275))
        Click(132 + 200 * n, 382)
        RunFor(3)
    End Sub

    Public ReadOnly Property Player1 As Player
        Get
            Return Field(Of Player)("Player1")
        End Get
    End Property

    Public ReadOnly Property Player2 As Player
        Get
            Return Field(Of Player)("Player2")
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Field(Of Physics)("PEngine")?.Dispose()
        Field(Of StreamWriter)("SWConsole").Close()
        Engine.Dispose()
        File.WriteAllText(ProfilePath, SavedProfile)
        Console.SetOut(Output)
    End Sub

End Class
