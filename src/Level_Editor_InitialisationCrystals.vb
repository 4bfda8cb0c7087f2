' Sets up a Level_Editor and manages its crystals. The constructor stores the graphics, texture,
' physics, camera and sound objects. Initialise then loads the textures (the editor-only set first
' in edit mode) and the sounds, and builds the particle effects. It leaves State at Null until Run
' sets it to Running. Crystals live in the Crystals array, which grows by one slot per add, and
' nCrystals holds the highest used index. Each crystal owns a ball body in the physics engine
' whose tag points back to its slot, and the indexed crystal members throw OverflowException
' outside 0 to nCrystals.
Imports Physics2DDotNet, AdvanceMath

Partial Public Class Level_Editor


#Region " Variables and Properties "

    Public Event OnShowMessage As OnShowMessageEventHandler

    ' Level name 

    ' Background variables 
    Private BackgroundTex As Integer = -1


    ''' <summary>
    ''' Starts at -1, the empty value this class also uses for nCrystals, nMotors, nSounds and
    ''' nTimers, which hold the highest used index rather than a count.
    ''' </summary>
    Private nObjects As Integer = -1
    Private nJoints As Integer = -1
    Private nWater As Integer = -1
    Private nChains As Integer = -1
    Private nSwitches As Integer = -1

    Private nGraphics As Integer = -1
    Private nPartitions As Integer = -1
    Private CurrentPart As Integer = -1

    Public ExtraCollisionGroupCount As Integer = 0
    Public bRenderJoints As Boolean = False
    Public bRenderStartFinish As Boolean = False
    Public bRenderVertexes As Boolean = False
    Public bRenderSwitches As Boolean = False


#End Region

#Region " Initialisation "

    Private FireTex1, FireTex2 As Integer

    ' Crystal textures
    Private Crystal_Width_Ordinary As Integer
    Private Crystal_Height_Ordinary As Integer
    Private Crystal_Mass_Ordinary As Integer
    Private Crystal_Tex_Super As Integer

    Private TwinkleSound2 As Integer

    ''' <summary>
    ''' Only stores the references; nothing is loaded until Initialise runs, so texture, sound and
    ''' particle fields hold their defaults before then.
    ''' </summary>
    Sub New(ByRef graf As DX_Grafix, ByRef TexManager As TextureManager, ByRef PE As Physics, ByRef cam As Camera, ByRef S As SoundFMOD)
        ' Store references 
        Grafix = graf
        TMan = TexManager
        PEngine = PE
        Camera = cam
        SoundMan = S
    End Sub

    Public Sub Initialise(ByVal bEditMode As Boolean)
        If bEditMode Then InitialiseTexturesEditMode()
        InitialiseTextures()
        InitialiseSounds()
        ParticleGraphics = New ParticleGraphicsEffects(Grafix, TMan, Camera)

        State = State_Enum.Null
        ShowEffects = False
    End Sub

    Private Sub InitialiseTextures()
        ' pick textures
        WaterParticle = TMan.AddTexture(Grafix.Device, "effects\waterdrop1.png")
        SparkParticletex = TMan.AddTexture(Grafix.Device, "effects\spark1.png")

        ' crystal textures
        Crystal_Tex_Ordinary = TMan.AddTexture(Grafix.Device, "objects\ball1.png")
        ' Radius 16 is half the 32-pixel width. AddCrystal_Ordinary uses this radius and mass 5
        ' for every new ball body.
        Crystal_Width_Ordinary = 32 : Crystal_Height_Ordinary = 32 : Crystal_Radius_Ordinary = 16
        Crystal_Mass_Ordinary = 5

        ' effects 
        FireTex1 = TMan.AddTexture(Grafix.Device, "effects\fire1.png")
        FireTex2 = TMan.AddTexture(Grafix.Device, "effects\fire2.png")

        ' background 
        BackgroundTex = TMan.AddTexture(Grafix.Device, "backgrounds\sky.png")
        BackgroundWidth = 1024 : BackgroundHeight = 768 : BackgroundScale = 1.5
        CalculateBackground()
    End Sub

    Private Sub InitialiseTexturesEditMode()
        'joint size 
        JointTex = TMan.AddTexture(Grafix.Device, "editor\joint.png")
        JointSize = 16

        SensorSwitchTex = TMan.AddTexture(Grafix.Device, "editor\SensorSwitch.png")
        LevelStartTex = TMan.AddTexture(Grafix.Device, "editor\levelbegin.png")
        LevelFinishTex = TMan.AddTexture(Grafix.Device, "editor\levelend.png")

        SoundTex = TMan.AddTexture(Grafix.Device, "graphics\sound.png")

    End Sub

    Private Sub InitialiseSounds()
        ' initialise global sounds 
        SplashSound = SoundMan.AddSound("sounds\water-splash-1 pacdv.mp3", False, False)
        SoundMan.SetVolume(SplashSound, 0.4F)

        TwinkleSound1 = SoundMan.AddSound("sounds\twinkle 2.mp3", False, False)
        SoundMan.SetVolume(TwinkleSound1, 0.4F)
        TwinkleSound2 = SoundMan.AddSound("sounds\twinkle 2.mp3", False, False)
        SoundMan.SetVolume(TwinkleSound2, 0.4F)
    End Sub

#End Region

#Region " Save and Load "

    Public Sub Run()
        State = State_Enum.Running
    End Sub

#End Region

#Region " Crystals "

    ' Crystals Variables 
    Private nCrystals As Integer = -1

    ''' <summary>
    ''' Appends one crystal and returns its index. Example: with nCrystals at -1, the first call
    ''' makes it 0, resizes Crystals to one slot and returns 0. ReDim Preserve allocates a new array
    ''' of length nCrystals + 1 on every call.
    ''' </summary>
    Public Function AddCrystal_Ordinary(ByVal pos As AdvanceMath.Vector2D) As Integer
        nCrystals += 1
        ReDim Preserve Crystals(nCrystals)
        ' Radius and mass come from InitialiseTextures, so Initialise must run before any crystal
        ' is added, or both are still 0.
        Crystals(nCrystals).PhysicsRef = PEngine.AddBall(pos, Crystal_Radius_Ordinary, Crystal_Mass_Ordinary)
        Crystals(nCrystals).Type = Crystal_Enum.Ordinary

        Crystals(nCrystals).Lifespan = Single.PositiveInfinity
        Crystals(nCrystals).IsExpired = False
        Crystals(nCrystals).Timer = HiResTimer.GetTime
        ' The tag links the physics body back to this crystal through category Crystal plus the
        ' array index. Expire_Crystal keeps the slot, so this index does not shift.
        Dim Data As New Pick_Structure
        Data.Type = Object_Category.Crystal
        Data.CategoryRef = nCrystals
        PEngine.Tag(Crystals(nCrystals).PhysicsRef) = Data

        ' New crystals collide as the PhysicsObject group; AddReducedCrystal later replaces this
        ' with the saved groups.
        PEngine.SetAdvCollisionIgnorer(Crystals(nCrystals).PhysicsRef, CollisionInfo.GetIgnorer(CollisionInfo.CollisionGroup_Enum.PhysicsObject))

        Return nCrystals
    End Function

    ''' <summary>
    ''' Rebuilds a saved crystal; only the Ordinary type is created here, and any other type is
    ''' skipped. The saved position including angle, the velocity and the collision groups are
    ''' applied after creation, replacing the defaults set by AddCrystal_Ordinary.
    ''' </summary>
    Private Sub AddReducedCrystal(ByVal p As Reduced_Crystal)
        Dim index As Integer
        If p.Type = Crystal_Enum.Ordinary Then
            index = AddCrystal_Ordinary(p.Pos.Linear)
        Else
            Exit Sub
        End If

        PEngine.ApplyPosition(Crystals(index).PhysicsRef, p.Pos)
        PEngine.Velocity(Crystals(index).PhysicsRef) = p.Velocity
        PEngine.SetAdvCollisionIgnorer(Crystals(index).PhysicsRef, p.ColGrps, p.IgnoredGrps)
    End Sub

    ''' <summary>
    ''' Repeat calls do nothing, because the IsExpired flag lets ExpireBody run at most once per
    ''' crystal. The array slot stays, so other indices do not move.
    ''' </summary>
    Public Sub Expire_Crystal(ByVal index As Integer)
        If index < 0 Or index > nCrystals Then Throw New OverflowException
        If Not Crystals(index).IsExpired Then
            PEngine.ExpireBody(Crystals(index).PhysicsRef)
            Crystals(index).IsExpired = True
        End If
    End Sub

    ''' <summary>
    ''' Default property: for an editor e, e(i) returns the type of crystal i.
    ''' </summary>
    Default Public ReadOnly Property Crystal_Type(ByVal index As Integer) As Crystal_Enum
        Get
            If index < 0 Or index > nCrystals Then Throw New OverflowException
            Return Crystals(index).Type
        End Get
    End Property


    ''' <summary>
    ''' Reads the physics engine's expired state for the body, not the local IsExpired flag that
    ''' Expire_Crystal sets.
    ''' </summary>
    Public ReadOnly Property Crystal_Expired(ByVal index As Integer) As Boolean
        Get
            If index < 0 Or index > nCrystals Then Throw New OverflowException
            Return PEngine.IsExpired(Crystals(index).PhysicsRef)
        End Get
    End Property

    ''' <summary>
    ''' Returns the highest valid index, not the number of crystals: -1 when empty, 0 with one
    ''' crystal, so loop 0 To Crystals_Count.
    ''' </summary>
    Public ReadOnly Property Crystals_Count() As Integer
        Get
            Return nCrystals
        End Get
    End Property

    ''' <summary>
    ''' Position is read from and written to the physics body, so it follows the simulation.
    ''' </summary>
    Public Property Crystal_Pos(ByVal index As Integer) As AdvanceMath.Vector2D
        Get
            If index < 0 Or index > nCrystals Then Throw New OverflowException
            Return PEngine.GetPos(Crystals(index).PhysicsRef)
        End Get
        Set(ByVal value As AdvanceMath.Vector2D)
            If index < 0 Or index > nCrystals Then Throw New OverflowException
            PEngine.ApplyPosition(Crystals(index).PhysicsRef, value)
        End Set
    End Property

#End Region

End Class
