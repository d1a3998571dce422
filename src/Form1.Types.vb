' Defines the value types and enums for the game's moving objects: bullets that step a fixed
' distance per Move call and turn relative to their heading, plus Darksider, Lightsider and
' Antipersonnel actors. Their constructors convert tile coordinates to pixels by multiplying by
' 20, and turn one-letter codes into BulletElement or APType values. Being structures, these are
' copied on assignment, so a caller that moves or turns an element of an array must work on the
' array slot itself, not on a local copy.
Partial Public Class Form1

  Public Structure Bullet
    Dim X, Y As Integer
    Dim Element As BulletElement
    Dim Tick As Integer, Drxn As Direction
    Dim UsedBySelf, Activated As Boolean
    ''' <summary>
    ''' Pixels travelled per Move call along the current heading.
    ''' </summary>
    Public Const SPD As Integer = 8
    Sub New(ByVal LocX As Integer, ByVal LocY As Integer, _
    ByVal HowLongBulletIsOnField As Integer, _
    ByVal BulletDirection As Direction, _
    ByVal ElementOfTheBullet As BulletElement, _
    ByVal IsThisBulletFromYou As Boolean)
      X = LocX
      Y = LocY
      Element = ElementOfTheBullet
      Tick = HowLongBulletIsOnField
      Drxn = BulletDirection
      UsedBySelf = IsThisBulletFromYou
      Activated = True
    End Sub
    ''' <summary>
    ''' Only the axis of the heading changes, so a bullet at X=100 heading East ends at X=108, while
    ''' Direction.Fixed matches neither test and leaves the bullet in place.
    ''' </summary>
    Sub Move()
      If Drxn = Direction.West Then X -= SPD Else If Drxn = Direction.East Then X += SPD
      If Drxn = Direction.North Then Y -= SPD Else If Drxn = Direction.South Then Y += SPD
    End Sub
    ''' <summary>
    ''' Reverses the heading; West and Fixed both fall through to the final Else and become East.
    ''' </summary>
    Sub AboutFace()
      If Drxn = Direction.East Then Drxn = Direction.West _
      Else If Drxn = Direction.North Then Drxn = Direction.South _
      Else If Drxn = Direction.South Then Drxn = Direction.North _
      Else Drxn = Direction.East
    End Sub
    ''' <summary>
    ''' Turns clockwise, from East to South to West to North; West and Fixed both end up North
    ''' through the last branch.
    ''' </summary>
    Sub RightFace()
      If Drxn = Direction.East Then Drxn = Direction.South _
      Else If Drxn = Direction.North Then Drxn = Direction.East _
      Else If Drxn = Direction.South Then Drxn = Direction.West _
      Else Drxn = Direction.North
    End Sub
    ''' <summary>
    ''' Turns counter-clockwise; West and Fixed both end up South through the last branch.
    ''' </summary>
    Sub LeftFace()
      If Drxn = Direction.East Then Drxn = Direction.North _
      Else If Drxn = Direction.North Then Drxn = Direction.West _
      Else If Drxn = Direction.South Then Drxn = Direction.East _
      Else Drxn = Direction.South
    End Sub
  End Structure

  Public Structure Darksider
    Dim X, Y As Integer
    Dim Element As BulletElement
    Dim MI, GeniusLevel As Integer
    Dim Activated As Boolean, Drxn As Integer, Bonus As Integer
    Sub New(ByVal TileX As Integer, ByVal TileY As Integer, _
      ByVal MapsIndex As Integer, ByVal ElemCode As Char, _
      ByVal AI As Integer)
      ' Tiles are 20 pixels square, so tile (3, 2) starts at pixel (60, 40).
      X = TileX * 20
      Y = TileY * 20
      MI = MapsIndex
      GeniusLevel = AI
      ' A code matching none of these letters leaves Element at its default 0, which is
      ' Extinguisher; Boxedwave has no letter here.
      If ElemCode = "S"c Then Element = BulletElement.Shockwave _
      Else If ElemCode = "E"c Then Element = BulletElement.Extinguisher _
      Else If ElemCode = "N"c Then Element = BulletElement.Napalm _
      Else If ElemCode = "F"c Then Element = BulletElement.FreezeBeam _
      Else If ElemCode = "M"c Then Element = BulletElement.Metawave _
      Else If ElemCode = "I"c Then Element = BulletElement.Ichthyowave _
      Else If ElemCode = "H"c Then Element = BulletElement.Heatbeam
      ' A Darksider on tile column 0 or less starts inactive, and one in any other column starts
      ' active.
      If TileX > 0 Then
        Activated = True
      Else
        Activated = False
      End If
      Bonus = &H1100
    End Sub 'Get him going by setting Activated to True.
  End Structure

  Public Structure Lightsider
    Dim X, Y As Integer
    Dim MI, GeniusLevel As Integer
    Dim Activated As Boolean, Drxn As Integer, Bonus As Integer
    Dim Dialogue As String
    Sub New(ByVal TileX As Integer, ByVal TileY As Integer, _
      ByVal MapsIndex As Integer, ByVal DefaultDirection As Integer, _
      ByVal AI As Integer, ByVal Dlg As String)
      X = TileX * 20
      Y = TileY * 20
      MI = MapsIndex
      GeniusLevel = AI
      Dialogue = Dlg
      ' Unlike a Darksider, a Lightsider always starts active and keeps the direction it is given.
      Drxn = DefaultDirection
      Activated = True
    End Sub
  End Structure

  Public Structure Antipersonnel
    Dim X, Y As Integer, AP As APType, MI As Integer, Activated As Boolean
    Dim WinTile As String, Health, Bonus, Drxn As Integer
    Sub New(ByVal TileX As Integer, ByVal TileY As Integer, _
    ByVal MapsIndex As Integer, ByVal HP As Integer, _
    ByVal EnemyChar As Char, ByVal S As String)
      X = TileX * 20
      Y = TileY * 20
      MI = MapsIndex
      Activated = True
      ' Letters are matched case-sensitively; any other character leaves AP at 0, which matches no
      ' APType value, since those begin at 5.
      If EnemyChar = "F"c Then AP = APType.FourWay_Cannon _
      Else If EnemyChar = "B"c Then AP = APType.Blue_Sentry _
      Else If EnemyChar = "I"c Then AP = APType.IceBox_Guard _
      Else If EnemyChar = "J"c Then AP = APType.Jet_Striker _
      Else If EnemyChar = "M"c Then AP = APType.Metagun_Monitor _
      Else If EnemyChar = "R"c Then AP = APType.Red_Sentry _
      Else If EnemyChar = "T"c Then AP = APType.TriBlast_Monitor _
      Else If EnemyChar = "W"c Then AP = APType.Whirling_Mace _
      Else If EnemyChar = "Z"c Then AP = APType.Reactor_Core
      WinTile = S
      ' The two-character text "19" is replaced by the single character with code 19 (hex 13); any
      ' other string is kept as given.
      If WinTile = "19" Then WinTile = Chr(&H13)
      Health = HP
    End Sub
  End Structure

  Public Enum APType
    Reactor_Core = 5
    IceBox_Guard = 6
    Jet_Striker = 7
    FourWay_Cannon = 8
    TriBlast_Monitor = 9
    Blue_Sentry = 10
    Whirling_Mace = 11
    Red_Sentry = 12
    Metagun_Monitor = 13
  End Enum

  Public Enum BulletElement
    Extinguisher = 0
    Shockwave = 1
    Napalm = 2
    FreezeBeam = 3
    Metawave = 4
    Ichthyowave = 5
    Heatbeam = 6
    Boxedwave = 7
  End Enum

  ''' <summary>
  ''' Fixed is a fifth value that Move treats as stationary and the turn methods treat like West.
  ''' </summary>
  Public Enum Direction
    West = 0
    North = 1
    East = 2
    South = 3
    Fixed = 4
  End Enum

  ''' <summary>
  ''' Slots of the sound list that Form1_Load hands to Sonic3.
  ''' </summary>
  Public Enum Sounds
    Gravel = 0
    Explosion = 1
    Hit = 2
    DarksideSpawn = 9
    Demo = 15
  End Enum

  Public Enum DispModes
    Regular
    Scroll
    Death
    FlagRoll
    MainMenu
    ControlSetup
    ContinueScreen
    SeasonRoll
    TalkingTime
    MenuTime
  End Enum

End Class
