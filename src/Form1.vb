' Holds the state of a borderless Windows Forms window for a tile-map game drawn through a
' Direct3D device. That state covers vertex buffers and textures for several layers, a
' three-dimensional character map, player position and inventory, effect and enemy arrays, key
' bindings, and tile-class strings. The constructor only runs the designer setup and Dispose only
' releases the component container, so every other field starts at its default (Nothing, zero or
' False). Several array bounds repeat constant values as literals: OnRed to OnBlue use 194 like
' MM, and WorldMapIndex uses 16 and 11 like GX and GY. Changing a constant alone leaves those
' arrays out of step.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing.Imaging
Imports Microsoft.DirectX.DirectSound
Imports System.Windows.Forms.Keys
Imports System.Threading

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Besides the base constructor only InitializeComponent runs here; no device, buffer or
    ''' texture is created, so those fields are still Nothing once the form is constructed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' disposing is True for an explicit Dispose call and False from the finalizer; only the first
    ''' case touches components, because other managed objects may already be finalized then. The
    ''' Nothing check lets this run when no container was ever created.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base call comes last and runs whatever disposing is, so the form's own window
        ' resources are released in both cases.
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Form1"
        Me.Text = "Form1"
    End Sub

    ''' <summary>
    ''' PsPms holds the presentation settings a Direct3D device is created or reset with; D9 stays
    ''' Nothing until a device is assigned.
    ''' </summary>
    Dim D9 As Direct3D.Device
    Dim PsPms As PresentParameters
    Dim Running As Boolean
    Dim Tick As Integer

    Dim Bbx As Sonic3

    ''' <summary>
    ''' Each vertex buffer is paired with an Integer vertex count. TransformedColoredTextured
    ''' vertices carry screen-space positions, so these layers are placed in pixels without a world
    ''' or view transform.
    ''' </summary>
    Dim MapBfr As VertexBuffer
    Dim MapVs() As CustomVertex.TransformedColoredTextured 'the vertices themselves
    Dim MapVertices As Integer

    Dim SpriteBfr As VertexBuffer
    Dim SpriteVertices As Integer

    Dim TextBfr As VertexBuffer
    Dim TextVs() As CustomVertex.TransformedColoredTextured
    Dim TextVertices As Integer

    Dim TimerBfr As VertexBuffer
    Dim TimerVs() As CustomVertex.TransformedColoredTextured
    Dim TimerVertices As Integer

    Dim UnderBfr As VertexBuffer
    Dim UnderVertices As Integer

    Dim Tx As Texture
    Dim SpriTx As Texture
    Dim FontTx As Texture
    Dim CldTx As Texture

    'Don't try to change MX or MY unless you ARE changing all your maps
    Private Const MX As Integer = 119 'map size 
    ''' <summary>
    ''' VB array bounds are inclusive, so MX=119, MY=89 and MM=194 give Map 120 columns, 90 rows and
    ''' 195 map slots.
    ''' </summary>
    Private Const MY As Integer = 89
    Private Const MM As Integer = 194
    ''' <summary>
    ''' At TLSZ=20 pixels, 40 by 30 tiles is 800 by 600 pixels; the EX constants are each one less,
    ''' 39 and 29.
    ''' </summary>
    Private Const SCRTLWIDE As Integer = 40 'screen size should be less than these
    Private Const SCRTLWIDEEX As Integer = 39 'screen size should be less than these
    Private Const SCRTLHGT As Integer = 30
    Private Const SCRTLHGTEX As Integer = 29
    Private Const TLSZ As Integer = 20 'the tile size it's easier for the art to have supersampling
    ''' <summary>
    ''' RBORDER and DBORDER equal MX*TLSZ (119*20=2380) and MY*TLSZ (89*20=1780), so they must be
    ''' changed together with MX, MY or TLSZ.
    ''' </summary>
    Private Const RBORDER As Integer = 2380
    Private Const DBORDER As Integer = 1780
    ''' <summary>
    ''' GX=16 and GY=11 match the bounds of WorldMapIndex, a grid of 17 by 12 entries.
    ''' </summary>
    Private Const GX As Integer = 16 'gridlines every grid size
    Private Const GY As Integer = 11
    Private Const MOVEMENTRESOLUTION As Integer = 1 'how fast should the movement be?
    Private Const LOWRESOLUTION As Integer = 4
    Private Const RAPIDSRESOLUTION As Integer = 1
    Private Const MOVEMENTSIZE As Integer = 4 'how many pixels movements represent in moving
    Private Const SELFSIZE As Integer = 16
    Private Const TELEPORTCOOLDOWNMAX As Integer = 8
    Private Const TURNCOOLDOWNMAX As Integer = 4
    Private Const BEASTSIZE As Integer = 20
    Private Const BULLETSIZE As Integer = 16
    Private Const BULLETFLIGHTTIME As Integer = 10800
    Private Const METAFLIGHTTIME As Integer = 26
    ''' <summary>
    ''' HALFBULLETSIZE is BULLETSIZE/2 written out as a literal; keep the two in step.
    ''' </summary>
    Private Const HALFBULLETSIZE As Integer = 8
    Private Const SELFBULLETCENTER As Integer = 0
    Private Const TOGGLEXYRATE As Integer = 128 '2^7
    Private Const JUMPLIMIT As Integer = 4
    Private Const FULLSFLAGS As Integer = 4095
    Private Const DARKSIDERMAX As Integer = 124
    Private Const ENEMIESMAX As Integer = 99
    Private Const LIGHTSIDERMAX As Integer = 50
    Private Const BOMBFUSETIMER As Integer = 240
    Private Const SHUTTERSPEED As Integer = 300
    Private Const DIALOGDBTIME As Integer = 15
    Private Const HIGHJUMPMAX As Integer = 25
    Private Const MAXJETFUEL As Integer = 240
    Private Const MAXMOTORFUEL As Integer = 240
    Private Const CARSPEED As Integer = 10
    Private Const MOVERSPEED As Integer = 5
    Private Const CHARACTERCOUNT As Integer = 90
    Private Const CHARLINECOUNT As Integer = 35


    Private Const LIFTSMAX As Integer = 8
    Private Const BEASTSMAX As Integer = 19
    Private Const STARSMAX As Integer = 8
    Private Const CLOUDSMAX As Integer = 15
    Private Const DUSTSMAX As Integer = 7
    Private Const SPARKSMAX As Integer = 7
    Private Const EXPLOSIONSMAX As Integer = 16 'coordinate, frame
    Private Const BULLETSMAX As Integer = 19

    Private Const LIGHTHEIGHT As Single = 248.0F
    Private Const MAXIMUMSCORE As Integer = 20100
    Private Const HEIGHTCLIPPER As Single = 64.0F
    Private Const WINDSMAX As Integer = 3
    Private Const ANIMFRAMECT As Integer = 4
    ''' <summary>
    ''' A Single Const taken from Math.PI is stored at Single precision, about 3.1415927, and the
    ''' fractions below are computed from that rounded value at compile time.
    ''' </summary>
    Private Const Pi As Single = Math.PI 'A good tiling staircase wave
    Private Const PiHalf As Single = Pi / 2 'A good blob shape
    Private Const PiThird As Single = Pi / 3 'Good bullet fan angle
    Private Const PiFourth As Single = Pi / 4
    Private Const PiFifth As Single = Pi / 5
    Private Const PiSixth As Single = Pi / 6
    Private Const RootTwo As Single = 1.4142135623730950488016887242097
    Private Const RootThree As Single = 1.7320508075688772935274463415059 '3.0 ^ 0.5
    ''' <summary>
    ''' IRThree is 1/√3, about 0.5774, evaluated at compile time from the Single RootThree.
    ''' </summary>
    Private Const IRThree As Single = 1 / RootThree
    Private Const dTX As Single = 1 / 128.0F
    Private Const dTY As Single = 1 / 64.0F


    'The unicode characters representing each font.
    Private Const Chr24 As String = ChrW(24) 'Up
    Private Const Chr25 As String = ChrW(25) 'Down
    Private Const Chr23 As String = ChrW(23) 'Left = Ctrl + W = Chr("Ww" - 64)
    Private Const Chr17 As String = ChrW(17) 'Right = Ctrl + Q
    Private Const Chr18 As String = ChrW(18) 'Up, Down
    Private Const Chr19 As String = ChrW(19) 'Left, Right
    Private Const Chr20 As String = ChrW(20) 'Left Up  Corner
    Private Const Chr21 As String = ChrW(21) 'Right Down Corner
    Private Const Chr28 As String = ChrW(28) 'Left Down Corner
    Private Const Chr29 As String = ChrW(29) 'Right Up  Corner
    Private Const Chr30 As String = ChrW(30) 'All 4 Corners
    Private Const Chr31 As String = ChrW(31) 'All 4 Edges
    Private Const Chr27 As String = ChrW(27)
    ''' <summary>
    ''' The control characters listed above as corner and edge glyphs (Chr28 to Chr31), plus Chr27,
    ''' also belong to this set.
    ''' </summary>
    Private Const CurrentChars As String = "vwxy" & Chr27 & Chr28 & Chr29 & Chr30 & Chr31 'current tiles
    Private Const Chr26 As String = ChrW(26) 'Escape
    Private Const Chr147 As String = ChrW(147) 'Pipe
    Private Const Chr148 As String = ChrW(148) 'Under Pipe
    Private Const Chr141 As String = ChrW(141) 'Lightning/Queue Lines

    Private Const Chr127 As String = ChrW(127) 'Shades 1-4

    Private Const ChrBelts As String = ""
    Private Const NotHyphen As String = "–"
    ''' <summary>
    ''' NotSpace is the no-break space U+00A0; it is distinct from an ordinary space in any
    ''' character search, and SustChars includes it.
    ''' </summary>
    Private Const NotSpace As String = ChrW(160)
    Private Const SrcBLeftWll As String = "BEHIKLMbehiklm"
    Private Const SrcBUpWll As String = "AEFGKLNaefgkln"
    Private Const SrcBRightWll As String = "DFHJKMNdfhjkmn"
    Private Const SrcBDownWll As String = "CGIJLMNcgijlmn"
    ''' <summary>
    ''' Composite sets are built by concatenation, so a character added to PlainWaters also joins
    ''' WaterChars, AquaBasedChars, WalkingFishChars, UnsuitableRep, Anapalmic, OPPChars and
    ''' Unbombable.
    ''' </summary>
    Private Const PlainWaters As String = "ñòóôõö÷øùúûüýþÿ"
    Private Const WaterChars As String = PlainWaters & "vwxy"
    Private Const AquaBasedChars As String = WaterChars & "[\]=" & Chr23 & Chr24 & Chr25
    Private Const DirtyChars As String = "âãäåæçèéêëìíîïð"
    Private Const StreetChars As String = Chr127 & "€" & ChrW(129) & "‚ƒ„…†‡ˆ‰"
    ''' <summary>
    ''' SustWall is part of SustChars and GeneralWall, and through GeneralWall part of FishWall,
    ''' Anapalmic and OPPChars, so its characters belong to every one of those sets.
    ''' </summary>
    Private Const SustWall As String = "1+,()*PRT`Š·‘Ÿ¡¨¥¦¶"
    Private Const SustChars As String = "-!.<>‹" & ChrW(143) & "™" & NotSpace & "¢§©ª«¬" & ChrW(173) & "®¯°±²µ" & SustWall
    Private Const NoJetChars As String = "/?""#’º›¸"
    Private Const GeneralWall As String = "3/?""#_‹Ž’ºš›¸" & ChrW(157) & "ž´" & NotHyphen & SustWall
    ''' <summary>
    ''' The side sets mirror the SrcB sets: DesBLeftWll is "5" plus SrcBRightWll plus "t", DesBUpWll
    ''' is "5" plus SrcBDownWll plus "u", DesBRightWll is "5" plus SrcBLeftWll plus "r", and
    ''' DesBDownWll is SrcBUpWll plus "s".
    ''' </summary>
    Private Const DesBLeftWll As String = "5DFHJKMNdfhjkmnt"
    ''' <summary>
    ''' Each corner variant begins with the same mirrored SrcB set as its first direction and then
    ''' appends further characters, so editing a SrcB set means checking these copies too.
    ''' </summary>
    Private Const DesBLeftUpCrnWll As String = "DFHJKMNdfhjkmn5CGILcgilt"
    Private Const DesBLeftDnCrnWll As String = "DFHJKMNdfhjkmn5AEILaeilt"
    Private Const DesBUpWll As String = "5CGIJLMNcgijlmnu"
    Private Const DesBUpLfCrnWll As String = "CGIJLMNcgijlmn5DFHKdfhku"
    Private Const DesBUpRtCrnWll As String = "CGIJLMNcgijlmn5BEHKbehku"
    Private Const DesBRightWll As String = "5BEHIKLMbehiklmr"
    Private Const DesBRightUpCrnWll As String = "BEHIKLMbehiklm5CGJNcgjnr"
    Private Const DesBRightDnCrnWll As String = "BEHIKLMbehiklm5AFGNafgnr"
    Private Const DesBDownWll As String = "AEFGKLNaefgklns"
    Private Const DesBDownLfCrnWll As String = "AEFGKLNaefgklnDHJMdjhms"
    Private Const DesBDownRtCrnWll As String = "AEFGKLNaefgklnBHIMbhims"
    ''' <summary>
    ''' Crevices is reused by OPPChars and Unbombable.
    ''' </summary>
    Private Const Crevices As String = ";{|}"


    Dim ScrPxWide As Integer
    Dim ScrPxHgt As Integer
    Dim TileStrideX As Single
    Dim TileStrideY As Single
    ''' <summary>
    ''' At 120×90×195 this array has 2,106,000 String slots, each Nothing until filled.
    ''' </summary>
    Dim Map(MX, MY, MM) As String 'To store the character pictures, later replaced by tile values telling where the subtiles are
    Dim WorldMapIndex(16, 11) As Integer 'This stores either the fileindex or ID of the area
    Dim MapID As Integer
    Dim MapPrev As Integer 'World from before
    ''' <summary>
    ''' One flag per map slot, the same 195 indices as the third dimension of Map.
    ''' </summary>
    Dim MapDirty(MM) As Boolean

    Dim Self As Point 'it's a position, so it should be a point
    Dim SDir As Integer
    Dim SGV As Point
    Dim SHigh As Boolean


    'Tile Info...
    Dim ViewTile As Point 'the map tile at the view's top-left corner
    Dim ViewOffset As Point 'how far into that tile the view starts, 0 to 19
    Dim SavePointSelf As Point
    Dim SavePointSGV As Point
    Dim LandResolve As Integer
    Dim JetFuel As Integer
    Dim MotorFuel As Integer

    Dim Mtrx As Matrix
    ''' <summary>
    ''' These are parallel arrays sharing an index: Skilift with SkiHigh, Beasts with BeastDirs,
    ''' Explosions with ExplosionFrame. Each MAX constant is an upper bound, so LIFTSMAX=8 gives 9
    ''' entries and EXPLOSIONSMAX=16 gives 17.
    ''' </summary>
    Dim Skilift(LIFTSMAX) As Point
    Dim SkiHigh(LIFTSMAX) As Single
    Dim SelfLift As Byte
    Dim MvmtIdx As Byte
    Dim Beasts(BEASTSMAX) As Point
    Dim BeastDirs(BEASTSMAX) As Integer
    Dim CarReset As Boolean
    Dim MoverReset As Boolean
    Dim Explosions(EXPLOSIONSMAX) As Point
    Dim ExplosionFrame(EXPLOSIONSMAX) As Integer
    Dim WindLeft(WINDSMAX) As Integer
    Dim WindsEnabled As Boolean
    Dim TimeSplits(11) As Integer
    Dim ExitCooldown As Integer
    Dim Cursorloc As Integer
    Dim ControlCursorloc As Integer
    Dim Filename As String
    Dim Dispmode As DispModes
    Dim CusText(160) As String 'sonic character ID = array index, points to a character position
    Dim CusLines As Integer
    Dim TextTimer As Integer
    Dim DlgTimer As Integer
    Dim SecTick As Integer
    Dim ScrollDir As Integer

    ''' <summary>
    ''' RNG is Nothing until a Random is assigned; calling it before that raises
    ''' NullReferenceException.
    ''' </summary>
    Dim RNG As Random 'random number generator. Use for secrets.

    'Blink Key
    Dim Pushed As Boolean


    ''' <summary>
    ''' Stars share one StarTimer, while clouds, dust and sparks keep a timer per entry next to
    ''' their position, velocity and angle arrays.
    ''' </summary>
    Dim StarSplash(STARSMAX) As PointF
    Dim StarVelocity(STARSMAX) As PointF
    Dim SAng(STARSMAX) As Single
    Dim StarTimer As Integer

    Dim CloudSplash(CLOUDSMAX) As PointF
    Dim CloudVelocity(CLOUDSMAX) As PointF
    Dim CloudAng(CLOUDSMAX) As Single
    Dim CloudTimer(CLOUDSMAX) As Integer

    Dim DustSplash(DUSTSMAX) As PointF
    Dim DustVelocity(DUSTSMAX) As PointF
    Dim DustAng(DUSTSMAX) As Single
    Dim DustTimer(DUSTSMAX) As Integer

    Dim SparkSplash(SPARKSMAX) As PointF
    Dim SparkVelocity(SPARKSMAX) As PointF
    Dim SparkAng(SPARKSMAX) As Single
    Dim SparkTimer(SPARKSMAX) As Integer
    Dim AuxNum As Integer
    Dim BombCountdown As Integer
    Dim EventFlag As Integer

    Dim CameraCooldown As Integer
    Dim HighJumpCounter As Integer
    Dim Hourglass As Integer
    Dim MaxHourglass As Integer

    'Inventory

    Dim HasRaft As Boolean
    Dim HasJumpBoots As Boolean
    Dim HasFlameBoots As Boolean
    Dim HasIceBoots As Boolean
    Dim RedKeys As Integer
    Dim GreenKeys As Integer
    Dim BlueKeys As Integer
    Dim Passes As Integer
    Dim Bombs As Integer
    Dim Jetpacks As Integer
    Dim Motorwheels As Integer
    Dim CarModels As Integer
    Dim SFlagFlags As Integer
    Dim Score As Integer
    Dim TeleportCooldown As Integer
    Dim Ts As Single
    Dim DepthMark As Integer
    Dim HasDepth As Boolean


    Dim ZenithMode As Boolean
    Dim Resolute As Integer
    Dim AreaName As String
    Dim TurnCooldown As Integer
    Dim JumpCooldown As Integer

    Dim EventIndicator As Integer
    Dim EventCtr As Integer
    Dim BeastSet As Integer 'to activate beastset enemies
    Dim GoBeast As Integer
    Dim FishKey As Boolean ' jump into water
    Dim AlertEnable As Boolean ' for radar machines
    Dim HasExtinguisher As Boolean
    Dim HasShockWave As Boolean
    Dim HasNapalm As Boolean
    Dim HasFreezebeam As Boolean
    Dim HasMetawave As Boolean
    Dim HasFishSuit As Boolean
    Dim HasHeatbeam As Boolean
    Dim WeaponCycler As Integer
    Dim Springtime As Boolean
    Dim Summertime As Boolean
    Dim Autumntime As Boolean
    Dim Wintertime As Boolean
    Dim HasController As Boolean
    Dim HasOxygenPack As Boolean
    Dim Controlling As Integer

    'enemy list: skylifts, beasts, bullets, base enemies, lightCones
    Dim Bullets(BULLETSMAX) As Bullet
    ''' <summary>
    ''' Each enemy array is paired with an IndexHook and a Range integer; DARKSIDERMAX=124 gives
    ''' Darksiders 125 entries, LIGHTSIDERMAX=50 gives 51 and ENEMIESMAX=99 gives 100
    ''' Antipersonnels.
    ''' </summary>
    Dim Darksiders(DARKSIDERMAX) As Darksider
    Dim DarksideIndexHook As Integer
    Dim DarksideRange As Integer
    Dim OKToFish As Boolean 'to choose between fishing or collision
    Dim Lightsiders(LIGHTSIDERMAX) As Lightsider
    Dim LightsideIndexHook As Integer
    Dim LightsideRange As Integer
    Dim Antipersonnels(ENEMIESMAX) As Antipersonnel
    Dim AntipersonnelIndexHook As Integer
    Dim AntipersonnelRange As Integer

    ''' <summary>
    ''' Bindings are fields, not constants, so they can be reassigned at run time; the Imports of
    ''' System.Windows.Forms.Keys lets its members be written unqualified.
    ''' </summary>
    Dim UpKey As Keys
    Dim DownKey As Keys
    Dim LeftKey As Keys
    Dim RightKey As Keys
    Dim InteractKey As Keys
    Dim ClearKey As Keys
    Dim WalkKey As Keys
    Dim RetryKey As Keys
    Dim DisplayKey As Keys
    Dim ShootKey As Keys
    Dim ChangeKey As Keys
    Dim DestroyKey As Keys
    Dim BombKey As Keys
    Dim MotorbikeKey As Keys
    Dim JetpackKey As Keys
    Dim ModifyKey As Boolean

    'Flags of On/Off Blocks
    Dim OnRed(194) As Byte
    ''' <summary>
    ''' Like OnRed, these use the literal 194 rather than MM, giving 195 bytes each, one per map
    ''' slot index.
    ''' </summary>
    Dim OnGreen(194) As Byte
    Dim OnBlue(194) As Byte


    Dim GoLeft As Boolean
    Dim GoUp As Boolean
    Dim GoRight As Boolean
    Dim GoDown As Boolean
    Dim FanLeft As Boolean
    Dim FanUp As Boolean
    Dim FanRight As Boolean
    Dim FanDown As Boolean

    ''' <summary>
    ''' A Const in a class with no modifier is Private. These sets join literal characters with
    ''' shared sets, so edits to StreetChars, WaterChars or GeneralWall reach several of them.
    ''' </summary>
    Const Unfreezables As String = "$?!/OQSUVWopqrstuz ABCDEFGHIJKLMNabcdefghijklmn""#9:35•—³º;{}" & NotHyphen & Chr18 & StreetChars & Chr19 & Chr20
    Const UnsuitableRep As String = "135<>ABCDEFGHIJKLMNabcdefghijklmnUVWXYopqrstuvwxy*()+-""#!?,/`Š‹·Ž‘’šŸ›_¦¶" & NotHyphen & WaterChars
    Const Anapalmic As String = ":ZzOQSUVWopqrstu ?!/;{|}" & Chr18 & GeneralWall & StreetChars & WaterChars
    Const OPPChars As String = "5ABCDEFGHIJKLMNabcdefghijklmn$³" & WaterChars & Crevices & NotHyphen & GeneralWall
    Const HookableChars As String = "1$,()*PRT’ŽŸ¡¦¶·" & NotHyphen
    ''' <summary>
    ''' WaveBlocker contains all of HookableChars, so any character added there is also in
    ''' WaveBlocker.
    ''' </summary>
    Const WaveBlocker As String = "`¸+Y^š›" & ChrW(157) & "ž´" & Chr141 & HookableChars
    Const WalkingFishChars As String = WaterChars & "9" & Chr23 & Chr24 & Chr25
    Const FishWall As String = GeneralWall & "024678%: ABCDEFGHIJKLMNOPQRSTUVXYZzabcdefghijklmnopq[\]£=-µ·¸" & ChrW(143) & DirtyChars & StreetChars
    ''' <summary>
    ''' FireyChars includes Chr141, the same character WaveBlocker contains.
    ''' </summary>
    Const FireyChars As String = "^~" & Chr141
    Const Unbombable As String = "’º" & Crevices & WaterChars


End Class
