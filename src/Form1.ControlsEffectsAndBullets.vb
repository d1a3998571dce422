' Runs the game-side work of the form: restoring changed maps, saving and loading key bindings in
' ctrls.txt, taking slots from fixed particle pools, periodic wave shapes, checks that start the
' next event, parsing menu text, and the per-frame bullet update. Map is read and written as
' Map(X, Y, MapID), and the first character of each string is the tile type. BulletMovement moves
' each live bullet, lets its element rewrite the tile under it, and then tests hits on the player
' and enemies. Some tile changes call CheckForClearedFires or CheckForBrokenWalls, which set
' EventIndicator once the current map has none of that tile left. LoadControls and SaveControls
' must use the same fifteen-line key order.
Imports System.IO

Partial Public Class Form1

    ''' <summary>
    ''' Restores every map flagged in MapDirty from its file, so the next attempt starts from the
    ''' stored layout; maps that were not flagged keep their current contents.
    ''' </summary>
    Private Sub ReloadGame()
        Dim Index As Integer
        For Index = 0 To MM
            ' Only flagged maps are reloaded, and each index k is read from files\k.qrl under the
            ' program folder.
            If MapDirty(Index) Then
                ' Reloads pristine map
                ReloadMap(Application.StartupPath & "\files\" & Index.ToString & ".qrl", Index)
                ' Restart color shift
                OnRed(Index) = 0
                ' OnRed, OnBlue and OnGreen restart at 0, 1 and 2, so each reloaded map's colour
                ' shift begins in the same phase.
                OnBlue(Index) = 1
                OnGreen(Index) = 2
                ' The flag is cleared only after the reload, so a map stays marked until it has
                ' been restored.
                MapDirty(Index) = False
            End If
        Next
    End Sub
    ' Methods used by main class
    ' Load controls
    Private Sub LoadControls()
        Dim Fetch As StreamReader
        Dim Next_Key As String

        ' The file must have at least fifteen lines: a missing line makes ReadLine return Nothing,
        ' which Enum.Parse rejects, and a name that is not a Keys member also throws.
        Fetch = New StreamReader(Application.StartupPath & "\ctrls.txt")
        Next_Key = Fetch.ReadLine
        ' Enum.Parse takes the member name that Keys.ToString writes in SaveControls, so a file
        ' written by SaveControls reads back to the same keys.
        UpKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        DownKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        LeftKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        RightKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        InteractKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        ClearKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        WalkKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        RetryKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        DisplayKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        ShootKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        ChangeKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        DestroyKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        BombKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        MotorbikeKey = [Enum].Parse(GetType(Keys), Next_Key)
        Next_Key = Fetch.ReadLine
        JetpackKey = [Enum].Parse(GetType(Keys), Next_Key)
        ' The reader is closed only after all fifteen keys have parsed.
        Fetch.Close()
    End Sub
    ' Save controls
    Private Sub SaveControls()
        ' Writes the bindings one name per line, in the order LoadControls expects; any change to
        ' one order must be matched in the other.
        Dim Writer As StreamWriter
        ' Opening this StreamWriter on an existing path replaces the old file rather than adding
        ' to it.
        Writer = New StreamWriter(Application.StartupPath & "\ctrls.txt")
        Writer.WriteLine(UpKey.ToString)
        Writer.WriteLine(DownKey.ToString)
        Writer.WriteLine(LeftKey.ToString)
        Writer.WriteLine(RightKey.ToString)
        Writer.WriteLine(InteractKey.ToString)
        Writer.WriteLine(ClearKey.ToString)
        Writer.WriteLine(WalkKey.ToString)
        Writer.WriteLine(RetryKey.ToString)
        Writer.WriteLine(DisplayKey.ToString)
        Writer.WriteLine(ShootKey.ToString)
        Writer.WriteLine(ChangeKey.ToString)
        Writer.WriteLine(DestroyKey.ToString)
        Writer.WriteLine(BombKey.ToString)
        Writer.WriteLine(MotorbikeKey.ToString)
        Writer.WriteLine(JetpackKey.ToString)
        Writer.Close()
    End Sub
    ' Routines for creating particles
    Private Sub CreateCloud(ByVal XC As Single, ByVal YC As Single, ByVal XVel As Single, ByVal YVel As Single)
        ' Index starts at 0, and the loop stops on the first of the 16 cloud slots whose timer is
        ' 0, meaning free.
        Dim Index As Integer
        ' If all 16 timers are nonzero the loop ends with Index at 16, and the cloud is dropped
        ' without an error.
        Do While Index <= 15
            If CloudTimer(Index) = 0 Then Exit Do
            Index += 1
        Loop
        ' Each slot is written only when a free one was found, so clouds that are already running
        ' are never overwritten.
        If Index <= 15 Then
            CloudSplash(Index).X = XC
            CloudSplash(Index).Y = YC
            CloudVelocity(Index).X = XVel
            CloudVelocity(Index).Y = YVel
            ' Setting the timer to 1 marks the slot as in use, so later calls skip it until its
            ' timer returns to 0.
            CloudTimer(Index) = 1
        End If
    End Sub
    ''' <summary>
    ''' Same first-free search as CreateCloud, but over 8 dust slots (0 to 7); a ninth request while
    ''' all eight are running is ignored.
    ''' </summary>
    Private Sub CreateDust(ByVal XC As Single, ByVal YC As Single, ByVal XVel As Single, ByVal YVel As Single)
        Dim Index As Integer
        Do While Index <= 7
            If DustTimer(Index) = 0 Then Exit Do
            Index += 1
        Loop
        If Index <= 7 Then
            DustSplash(Index).X = XC
            DustSplash(Index).Y = YC
            DustVelocity(Index).X = XVel
            DustVelocity(Index).Y = YVel
            DustTimer(Index) = 1
        End If
    End Sub
    ''' <summary>
    ''' Same first-free search over 8 spark slots; the slot's timer going from 0 to 1 is what claims
    ''' it.
    ''' </summary>
    Private Sub CreateSpark(ByVal XC As Single, ByVal YC As Single, ByVal XVel As Single, ByVal YVel As Single)
        Dim Index As Integer
        Do While Index <= 7
            If SparkTimer(Index) = 0 Then Exit Do
            Index += 1
        Loop
        If Index <= 7 Then
            SparkSplash(Index).X = XC
            SparkSplash(Index).Y = YC
            SparkVelocity(Index).X = XVel
            SparkVelocity(Index).Y = YVel
            SparkTimer(Index) = 1
        End If
    End Sub
    ''' <summary>
    ''' Periodic shape with period 4 and output from 0 to 2. It rises linearly on [0,1), holds at 2
    ''' on [1,2), falls on [2,3) and is 0 on [3,4). For example, R = 0.5 gives 1 and R = 2.5 gives 6
    ''' - 5 = 1.
    ''' </summary>
    Private Function HexagonWave(ByVal R As Single) As Single
        ' Hexagon waves await their uncertain fate
        Dim V As Double
        ' VB Mod keeps the sign of R, so R = -1 gives -1 here and the next line shifts it to 3,
        ' which yields 0.
        V = R Mod 4
        If V < 0 Then V += 4
        ' The pieces meet at V = 1 (2) and V = 3 (0 either way), so the curve has no jumps.
        If V < 1 Then
            HexagonWave = 2 * V
        ElseIf V < 2 Then
            HexagonWave = 2
        ElseIf V < 3 Then
            ' On [2,3) this falls from 2 to 0; for example, V = 2.25 gives 1.5.
            HexagonWave = 6 - 2 * V
        Else
            HexagonWave = 0
        End If
    End Function
    ''' <summary>
    ''' Period-2 wave ranging over [-1,1]. It falls from 1 to -1 across [0,1) and climbs back across
    ''' [1,2); for example, R = 0.25 gives 0.5 and R = 1.5 gives 0.
    ''' </summary>
    Private Function TriangleWave(ByVal R As Single) As Single
        ' Triangle waves superimpose the plane
        Dim V As Double
        ' Negative R gives a negative remainder, so 2 is added to bring V into [0,2); for example,
        ' R = -0.5 becomes 1.5.
        V = R Mod 2
        If V < 0 Then V += 2
        ' Both pieces give -1 at V = 1, and the second reaches 1 as V approaches 2, which matches
        ' the value at V = 0 of the next period.
        If V < 1 Then
            TriangleWave = -2 * V + 1
        Else
            TriangleWave = 2 * V - 3
        End If
    End Function
    ''' <summary>
    ''' Period-3 sawtooth ranging over [0,1]. It rises quickly over one unit and falls slowly over
    ''' the next two; for example, R = 0.5 gives 0.5 and R = 2 gives 0.5.
    ''' </summary>
    Private Function ScaleneWave(ByVal R As Single) As Single
        ' Scalene waves add colour in the interval [0,3)
        Dim V As Double
        ' Adding 3 to a negative remainder keeps the shape the same for negative R; for example, R
        ' = -1 is treated as V = 2.
        V = R Mod 3
        If V < 0 Then V += 3
        If V < 1 Then
            ScaleneWave = V
        Else
            ' At V = 1 this gives 1, matching the rising piece, and it falls to 0 as V nears 3.
            ScaleneWave = 1.5 - 0.5 * V
        End If
    End Function
    ''' <summary>
    ''' Period-3 pulse: it rises from 0 to 1 on [0,1), falls back to 0 on [1,2), then stays at 0 for
    ''' a third of the cycle.
    ''' </summary>
    Private Function TripointWave(ByVal R As Single) As Single
        ' Tripoint waves add colour in the interval [0,3)
        Dim V As Double
        V = R Mod 3
        If V < 0 Then V += 3
        If V < 1 Then
            ' On [1,2) this mirrors the rise; for example, V = 1.5 gives 0.5, and V = 2 gives 0,
            ' where the flat piece starts.
            TripointWave = V
        ElseIf V < 2 Then
            TripointWave = 2 - V
        Else
            TripointWave = 0
        End If
    End Function
    ''' <summary>
    ''' Keeps only non-positive input: PosFilter(3) gives 0, PosFilter(-2) gives -2, and 0 passes
    ''' through.
    ''' </summary>
    Private Function PosFilter(ByVal R As Single) As Single
        ' Positive filter
        If R > 0 Then Return 0
        Return R
    End Function
    ''' <summary>
    ''' Keeps only non-negative input: NegFilter(-2) gives 0, NegFilter(5) gives 5, and 0 passes
    ''' through.
    ''' </summary>
    Private Function NegFilter(ByVal R As Single) As Single
        ' Negative filter
        If R < 0 Then Return 0
        Return R
    End Function
    ''' <summary>
    ''' Scans every cell of the current map, including row MY and column MX, for a tile whose type
    ''' character is "^"; one such cell is enough to keep the event waiting.
    ''' </summary>
    Private Sub CheckForClearedFires()
        ' Memory intensive, but more efficient than arraying flames
        Dim X As Integer, Y As Integer, Fire_Free As Boolean = True
        ' The whole grid is always read, even after a fire is found, so cost grows with (MX + 1)
        ' times (MY + 1).
        For Y = 0 To MY
            For X = 0 To MX
                If Map(X, Y, MapID).Chars(0) = "^" Then
                    Fire_Free = False
                End If
            Next
        Next
        ' EventIndicator is set again on every call that finds no fire, not only on the call that
        ' put out the last one.
        If Fire_Free = True Then
            ' Start next event
            EventIndicator = 1250
        End If
    End Sub
    ''' <summary>
    ''' Same full-grid scan as CheckForClearedFires, but for the "`" tile type; Fire_Free here means
    ''' that no such tile is left.
    ''' </summary>
    Private Sub CheckForBrokenWalls()
        Dim X As Integer, Y As Integer, Fire_Free As Boolean = True
        For Y = 0 To MY
            For X = 0 To MX
                ' Only the first character is tested, so a cell string that merely starts with "`"
                ' also counts as unbroken.
                If Map(X, Y, MapID).Chars(0) = "`" Then
                    Fire_Free = False
                End If
            Next
        Next
        ' 1300 is set on each call that finds no "`" tile, which BulletMovement makes after each
        ' shockwave break.
        If Fire_Free = True Then
            ' Start next event
            EventIndicator = 1300
        End If
    End Sub
    ''' <summary>
    ''' S must hold at least three "|"-separated parts: part 0 is ignored, part 1 is the heading and
    ''' part 2 is the body.
    ''' </summary>
    Private Sub ParseMenuString(ByVal S As String)
        ' Split the string up into the individual parts
        Dim Scene As String()
        ' Fewer than three parts makes Scene(1) or Scene(2) go out of range and throw.
        Scene = S.Split("|")
        Dim Head As String()
        ' The heading splits on "`" into a title and an optional subtitle; any third piece is
        ' ignored.
        Head = Scene(1).Split("`")
        Dim Body As String()
        ' For example, "x|Title`Sub|A~B~C" gives CusText(0) = "Title", CusText(1) = "Sub", and
        ' CusText(3) to (5) = "A", "B", "C".
        Body = Scene(2).Split("~")
        CusText(0) = Head(0)
        ' With no "`" in the heading, the split has one element and the subtitle shows as dashes.
        If Head.GetUpperBound(0) > 0 Then
            CusText(1) = Head(1)
        Else
            CusText(1) = "-----"
        End If
        Dim Index As Integer
        ' Body lines start at CusText(3); CusText(2) is never written here.
        For Index = 0 To Body.GetUpperBound(0)
            CusText(Index + 3) = Body(Index)
        Next
        ' CusLines holds the index of the last filled CusText entry; in the example above that is
        ' 2 + 3 = 5.
        CusLines = Body.GetUpperBound(0) + 3
    End Sub
    ''' <summary>
    ''' Runs once per frame over every bullet slot. Each live bullet moves one step, is removed at
    ''' the map edge or when Tick hits 0, has its path bent by turning tiles, lets its element
    ''' rewrite the tile, and then may hit the player or enemies. Tick is lowered for every slot at
    ''' the end, whether the bullet is live or not.
    ''' </summary>
    Private Sub BulletMovement()
        ' Bullet movement and collision detection
        Dim I As Integer, J As Integer
        ' The tile that the bullet may be supplanting
        Dim TileX As Integer, TileY As Integer
        ' Target attenuation variable
        Dim Target As Double
        ' D1 is true when a bullet the player fired is inside a tile the player's 16-pixel box
        ' overlaps; only the freeze beam reads it. D2 holds a rotated position.
        Dim D1 As Boolean, D2 As Point
        Dim StarIndex As Integer
        ' Slots run in index order, so a tile changed by an earlier bullet is what later bullets
        ' see in the same frame.
        For I = 0 To BULLETSMAX
            If Bullets(I).Activated Then
                ' Moving happens before the tile test, so collisions are judged at the new
                ' position.
                Bullets(I).Move()
                ' Detect collisions with tiles
                TileX = (Bullets(I).X + 8) \ 20
                TileY = (Bullets(I).Y + 8) \ 20
                ' These checks keep the Map indexes inside 0 to MX and 0 to MY; a bullet that
                ' leaves the grid is dropped before any Map access.
                If TileX < 0 Then
                    Bullets(I).Activated = False
                ElseIf TileX > MX Then
                    Bullets(I).Activated = False
                ElseIf TileY < 0 Then
                    Bullets(I).Activated = False
                ElseIf TileY > MY Then
                    Bullets(I).Activated = False
                ElseIf Bullets(I).Tick = 0 Then
                    Bullets(I).Activated = False
                Else
                    ' The player's box is tested at its first and last pixel (X and X + 15) on
                    ' each axis, so D1 holds if the bullet's tile is any of up to four tiles under
                    ' the player.
                    D1 = Bullets(I).UsedBySelf AndAlso ((Self.X \ 20 = TileX OrElse (Self.X + 16 - 1) \ 20 = TileX) AndAlso (Self.Y \ 20 = TileY OrElse (Self.Y + 16 - 1) \ 20 = TileY))
                    ' Tile effects that change direction run before the element code, so the
                    ' element branches see the turned direction and position.
                    If Map(TileX, TileY, MapID).Chars(0) = "_" Then
                        ' A "_" tile sends the bullet back the way it came, and it keeps its
                        ' element.
                        Bullets(I).AboutFace()
                    ElseIf Map(TileX, TileY, MapID).Chars(0) = "@" Then
                        ' After the right turn, the bullet's offset from the tile's top-left
                        ' corner (dx, dy) becomes (dy, -dx). For example, in tile (2, 3) the point
                        ' (45, 62) has offset (5, 2) and moves to (42, 55).
                        Bullets(I).RightFace()
                        ' Transform bullet into the ordinary direction of the drone
                        If Bullets(I).Drxn = Direction.West Then
                            ' The same formula is used in all four direction branches, so the
                            ' rotation depends only on the tile. Point rounds the result to whole
                            ' pixels.
                            D2 = New Point(20 * TileX + Bullets(I).Y - 20 * TileY, 20 * TileY - Bullets(I).X + 20 * TileX)
                            Bullets(I).Y = D2.Y
                            Bullets(I).X = D2.X
                        ElseIf Bullets(I).Drxn = Direction.East Then
                            D2 = New Point(20 * TileX + Bullets(I).Y - 20 * TileY, 20 * TileY - Bullets(I).X + 20 * TileX)
                            Bullets(I).Y = D2.Y
                            Bullets(I).X = D2.X
                        ElseIf Bullets(I).Drxn = Direction.North Then
                            D2 = New Point(20 * TileX + Bullets(I).Y - 20 * TileY, 20 * TileY - Bullets(I).X + 20 * TileX)
                            Bullets(I).Y = D2.Y
                            Bullets(I).X = D2.X
                        ElseIf Bullets(I).Drxn = Direction.South Then
                            D2 = New Point(20 * TileX + Bullets(I).Y - 20 * TileY, 20 * TileY - Bullets(I).X + 20 * TileX)
                            Bullets(I).Y = D2.Y
                            Bullets(I).X = D2.X
                        End If
                    ElseIf Map(TileX, TileY, MapID).Chars(0) = "³" Then
                        ' A "³" tile turns the bullet left and maps the offset (dx, dy) to (-dy,
                        ' dx). For example, (45, 62) in tile (2, 3) becomes (38, 65).
                        Bullets(I).LeftFace()
                        ' Transform bullet into the ordinary direction of the drone
                        If Bullets(I).Drxn = Direction.West Then
                            ' As with "@", each direction gets the same transform, the opposite
                            ' quarter turn to the one in the "@" branch.
                            D2 = New Point(20 * TileX - Bullets(I).Y + 20 * TileY, 20 * TileY + Bullets(I).X - 20 * TileX)
                            Bullets(I).Y = D2.Y
                            Bullets(I).X = D2.X
                        ElseIf Bullets(I).Drxn = Direction.East Then
                            D2 = New Point(20 * TileX - Bullets(I).Y + 20 * TileY, 20 * TileY + Bullets(I).X - 20 * TileX)
                            Bullets(I).Y = D2.Y
                            Bullets(I).X = D2.X
                        ElseIf Bullets(I).Drxn = Direction.North Then
                            D2 = New Point(20 * TileX - Bullets(I).Y + 20 * TileY, 20 * TileY + Bullets(I).X - 20 * TileX)
                            Bullets(I).Y = D2.Y
                            Bullets(I).X = D2.X
                        ElseIf Bullets(I).Drxn = Direction.South Then
                            D2 = New Point(20 * TileX - Bullets(I).Y + 20 * TileY, 20 * TileY + Bullets(I).X - 20 * TileX)
                            Bullets(I).Y = D2.Y
                            Bullets(I).X = D2.X
                        End If
                    End If
                    ' The tile test that ends a napalm shot needs Tick at -1 or below. A shot
                    ' whose Tick counts down normally is removed at Tick = 0 above without burning
                    ' anything, so fire comes only after a bounce.
                    If Bullets(I).Element = BulletElement.Napalm Then
                        ' Napalm collision detection
                        If Bullets(I).Tick <= -1 Then
                            ' Trace: a bounce sets Tick to -1, the end-of-loop decrement makes it
                            ' -2, and on the next frame this branch removes the shot at its new
                            ' position. In that case the bullet never reaches the character checks
                            ' with Tick >= 0.
                            Bullets(I).Activated = False ' Disintegrate napalm
                            ' Fetch the original terrain and apply napalm (only terrain not deemed capable of supported combustion from the original may be affected)
                            If Anapalmic.IndexOf(Map(TileX, TileY, MapID).Chars(0)) = -1 Then
                                ' The whole cell string is replaced by "^", so anything after the
                                ' first character is lost. This branch does not call
                                ' CheckForClearedFires, because it adds fire.
                                Map(TileX, TileY, MapID) = "^" ' Apply fire
                                Bbx.PlayWave(Sounds.Explosion, True) ' Play explosion sound
                                ' Trigger an explosion animation from the array of explosion objects
                                Dim Index As Integer = 0
                                ' First-free search over 17 explosion slots (0 to 16), where frame
                                ' 0 means unused; if all are busy, no animation plays but the fire
                                ' still lands.
                                Do While Index <= 16
                                    If ExplosionFrame(Index) = 0 Then Exit Do
                                    Index += 1
                                Loop
                                If Index <= 16 Then
                                    ExplosionFrame(Index) = 1 ' Bring into discovered
                                    ' The animation is anchored one tile up and left of the
                                    ' burning cell; for example, tile (4, 2) puts it at (60, 20).
                                    Explosions(Index).X = 20 * (TileX - 1) ' Set location
                                    Explosions(Index).Y = 20 * (TileY - 1)
                                End If
                            End If
                        Else
                            ' Only tiles whose type appears in WaveBlocker make napalm bounce. The
                            ' -1 set next is what arms it to burn on the following frame.
                            If WaveBlocker.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                                Bullets(I).Tick = -1 ' Napalm has started countdown
                                Bullets(I).AboutFace() ' Napalm bounces on anything
                            End If
                        End If
                    ElseIf Bullets(I).Element = BulletElement.Ichthyowave Then
                        ' Ichthyowave collision detection
                        If Bullets(I).Tick <= -1 Then ' Ichtyowave has run out of time
                            ' An ichthyowave that bounced last frame has Tick -2 by now and is
                            ' removed here, one step after the bounce.
                            Bullets(I).Activated = False ' Disintegrate wave
                        Else
                            ' A vortex tile is not a bounce: the wave keeps going and asks
                            ' BlockSlider to slide the block one step on from its own direction in
                            ' enum order, wrapping from 3 back to 0.
                            If Map(TileX, TileY, MapID).Chars(0) = "³" Then
                                ' Apply vortex rotation
                                BlockSlider(TileX, TileY, (CType(Bullets(I).Drxn, Integer) + 1) Mod 4)
                            Else
                                ' Only matters if the wave has actually hit a water wave block
                                If WaveBlocker.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                                    ' Only these tile types are converted. Any other blocker, and
                                    ' the "$" slider case, still bounces the wave below.
                                    Select Case Map(TileX, TileY, MapID).Chars(0)
                                        ' Apply wave blocker vaporisation
                                        Case "+"
                                            ' Each conversion swaps the whole cell string for a
                                            ' new single-character tile.
                                            Map(TileX, TileY, MapID) = "-" ' Vaporise ice tile
                                        Case "¶"
                                            Map(TileX, TileY, MapID) = "µ" ' Vaporise grass
                                        Case "¡"
                                            Map(TileX, TileY, MapID) = "¢" ' Vaporise rgrass
                                        ' The slider moves the block in the wave's current
                                        ' direction, which has already been turned by any "@" tile
                                        ' this frame.
                                        Case "$"
                                            ' Apply vortex slider
                                            BlockSlider(TileX, TileY, Bullets(I).Drxn)
                                    End Select
                                    ' Bullets get destroyed and reverted on wave blockers (with a ticket twist)
                                    Bullets(I).Tick = -1
                                    ' Tick -1 stops the wave from hurting anyone, and AboutFace
                                    ' sends it back for the one frame before the check at Tick <=
                                    ' -1 removes it.
                                    Bullets(I).AboutFace()
                                End If
                            End If
                        End If
                    ElseIf Bullets(I).Element = BulletElement.Metawave Then
                        ' Metawave collision detection
                        If Bullets(I).Tick <= BULLETFLIGHTTIME - METAFLIGHTTIME Then ' Metawave has run out of time
                            ' A metawave's lifetime ends once Tick has dropped to BULLETFLIGHTTIME
                            ' - METAFLIGHTTIME or below.
                            Bullets(I).Activated = False ' Disintegrate wave
                        Else
                            ' Only matters if the wave has actually hit a water wave block
                            If WaveBlocker.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                                ' Metawaves are ultrastrong and bounce on everything
                                Bullets(I).Tick = -1
                                ' After the bounce the metawave keeps moving with Tick -1. It is
                                ' removed here only when it has run out of time, or below when it
                                ' pulls the player.
                                Bullets(I).AboutFace()
                                ' Pulling the player applies only to bullet slot 0, and only when
                                ' the struck tile's type is in HookableChars.
                                If HookableChars.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 AndAlso I = 0 Then
                                    ' If self is hooking via a tilespace that is hookable, not a tilespace it is hooking from,
                                    ' hook self (so that the blocck does not lock tiling, currently if I don't include this the self squishes)
                                    Bullets(I).Move()
                                    ' The extra Move steps the bullet once more in its new
                                    ' direction before the player is placed there, and Pushed
                                    ' records that the player was moved this way.
                                    Pushed = True
                                    ' Subtracting 0.0F changes nothing; CInt rounds the bullet's
                                    ' position to whole pixels for the player.
                                    Self.X = CInt(Bullets(I).X - 0.0F)
                                    Self.Y = CInt(Bullets(I).Y - 0.0F)
                                    ' Site box jutters to snap to grid
                                    Select Case Bullets(I).Drxn
                                        ' Each case snaps the travel axis to a grid step and the
                                        ' other axis to the nearest multiple of 4. For example,
                                        ' West with X = 47 and Y = 33 gives X = 47 - 7 + 4 = 44
                                        ' and Y = 35 \ 4 * 4 = 32.
                                        Case Direction.West
                                            ' The direction tested is the one left after AboutFace
                                            ' and the extra Move, not the one the wave was fired
                                            ' with.
                                            Self.X = Self.X - Self.X Mod 20 + 4
                                            Self.Y = (Self.Y + 2) \ 4 * 4
                                        Case Direction.North
                                            Self.Y = Self.Y - Self.Y Mod 20 + 4
                                            Self.X = (Self.X + 2) \ 4 * 4
                                        Case Direction.East
                                            ' East rounds X up to the next multiple of 20. For
                                            ' example, 47 gives 60, while 40 gives 60 as well, a
                                            ' full tile on, because 40 Mod 20 is 0.
                                            Self.X = Self.X + (20 - Self.X Mod 20)
                                            Self.Y = (Self.Y + 2) \ 4 * 4
                                        Case Direction.South
                                            ' South behaves the same on Y; for example, Y = 33
                                            ' gives 40.
                                            Self.Y = Self.Y + (20 - Self.Y Mod 20)
                                            Self.X = (Self.X + 2) \ 4 * 4
                                    End Select
                                    ' The hook ends the metawave at once, so the player is moved
                                    ' only once per shot.
                                    Bullets(I).Activated = False
                                End If
                            End If
                        End If
                    ElseIf Bullets(I).Element = BulletElement.FreezeBeam Then
                        ' Freezebeam collision detection
                        If Map(TileX, TileY, MapID).Chars(0) = "^" Then
                            ' Freezing a fire may have removed the last one on the map, so the
                            ' event check runs right away.
                            Map(TileX, TileY, MapID) = "ñ" ' Fire freezes into ice
                            CheckForClearedFires()
                        ElseIf Map(TileX, TileY, MapID).Chars(0) = ChrW(141) Then
                            ' A ChrW(141) tile becomes the same ice as frozen fire, but this
                            ' branch makes no event check.
                            Map(TileX, TileY, MapID) = "ñ" ' Freeze mud
                        ElseIf Map(TileX, TileY, MapID).Chars(0) = ChrW(21) Then
                            ' The new string still starts with ChrW(21), so the tile type stays
                            ' the same. This branch matches again on each frame the beam stays in
                            ' the tile and rewrites the same value.
                            Map(TileX, TileY, MapID) = ChrW(21) & "Z" ' Unfreeze ice
                        ElseIf WaterChars.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                            ' Every tile type listed in WaterChars becomes the same ":" tile.
                            Map(TileX, TileY, MapID) = ":" ' Deepfreeze water
                        ElseIf WaveBlocker.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                            ' Only blockers may block freezes
                            Bullets(I).Activated = False
                        Else
                            ' Before the freeze steps below run, three things must hold: the tile
                            ' is not unfreezable, Tick is below BULLETFLIGHTTIME, and D1 is false,
                            ' so a beam fired by the player never freezes a tile the player is
                            ' standing on.
                            If Unfreezables.IndexOf(Map(TileX, TileY, MapID).Chars(0)) = -1 Then
                                ' If tile is unfreezable continue to else section
                                If Bullets(I).Tick < BULLETFLIGHTTIME Then
                                    ' Freeze tile
                                    If Not D1 Then
                                        ' Each direction freezes only inside a window of the
                                        ' bullet's position within the tile. For tile 3, a West
                                        ' beam acts while X is 52 to 59 and an East beam while X
                                        ' is 60 to 67; North and South use the same numbers on Y.
                                        If Bullets(I).Drxn = Direction.West Then
                                            ' The steps are "Z" to "`", "ñ" to ":", and any other
                                            ' tile to "Z". While the window lasts the branch runs
                                            ' every frame, so a tile can go through more than one
                                            ' step in a single pass unless its new type is caught
                                            ' by an earlier branch or listed in Unfreezables.
                                            If Bullets(I).X Mod 20 >= 12 Then
                                                Select Case Map(TileX, TileY, MapID).Chars(0)
                                                    Case "Z"
                                                        Map(TileX, TileY, MapID) = "`"
                                                    Case "ñ"
                                                        Map(TileX, TileY, MapID) = ":"
                                                    Case Else
                                                        Map(TileX, TileY, MapID) = "Z"
                                                End Select
                                            End If
                                        ElseIf Bullets(I).Drxn = Direction.North Then
                                            If Bullets(I).Y Mod 20 >= 12 Then
                                                Select Case Map(TileX, TileY, MapID).Chars(0)
                                                    Case "Z"
                                                        Map(TileX, TileY, MapID) = "`"
                                                    Case "ñ"
                                                        Map(TileX, TileY, MapID) = ":"
                                                    Case Else
                                                        Map(TileX, TileY, MapID) = "Z"
                                                End Select
                                            End If
                                        ElseIf Bullets(I).Drxn = Direction.East Then
                                            ' East and South use Mod < 8 where West and North use
                                            ' Mod >= 12. With the centre-based tile index, this
                                            ' places the windows at different points inside the
                                            ' tile.
                                            If Bullets(I).X Mod 20 < 8 Then
                                                Select Case Map(TileX, TileY, MapID).Chars(0)
                                                    Case "Z"
                                                        Map(TileX, TileY, MapID) = "`"
                                                    Case "ñ"
                                                        Map(TileX, TileY, MapID) = ":"
                                                    Case Else
                                                        Map(TileX, TileY, MapID) = "Z"
                                                End Select
                                            End If
                                        ElseIf Bullets(I).Drxn = Direction.South Then
                                            If Bullets(I).Y Mod 20 < 8 Then
                                                Select Case Map(TileX, TileY, MapID).Chars(0)
                                                    Case "Z"
                                                        Map(TileX, TileY, MapID) = "`"
                                                    Case "ñ"
                                                        Map(TileX, TileY, MapID) = ":"
                                                    Case Else
                                                        Map(TileX, TileY, MapID) = "Z"
                                                End Select
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    ElseIf Bullets(I).Element = BulletElement.Heatbeam Then
                        ' Heatbeam collision detection
                        If Map(TileX, TileY, MapID).Chars(0) = "^" Then
                            ' A heat beam on fire turns it into ChrW(141), the tile that the
                            ' freeze beam and the extinguisher both turn back into something else.
                            Map(TileX, TileY, MapID) = ChrW(141) ' Fire feeds the fire
                        ElseIf Map(TileX, TileY, MapID).Chars(0) = "`" Then
                            ' Heat turns "`" back into "Z", which is the step before "`" in the
                            ' freeze chain.
                            Map(TileX, TileY, MapID) = "Z" ' Feed the mud into fire
                        ElseIf WaveBlocker.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                            ' Heat waves may be blocked
                            Bullets(I).Activated = False
                        Else
                            ' Heat uses the same Unfreezables list and the same Tick gate as the
                            ' freeze beam, but it has no D1 test, so it can change tiles under the
                            ' player.
                            If Unfreezables.IndexOf(Map(TileX, TileY, MapID).Chars(0)) = -1 Then
                                ' Unless tile is resistant to fire
                                If Bullets(I).Tick < BULLETFLIGHTTIME Then
                                    ' Infest tile with fire
                                    If Bullets(I).Drxn = Direction.West Then
                                        ' Windows match the freeze beam's (West and North Mod >=
                                        ' 12, East and South Mod < 8), and each frame inside one
                                        ' takes the tile one step along its chain.
                                        If Bullets(I).X Mod 20 >= 12 Then
                                            ' The chain runs from any plain tile to "%", then
                                            ' "~016", then "^". Its first character, "~", is the
                                            ' one the next step matches, so repeated frames can
                                            ' carry a tile from plain to fire.
                                            Select Case Map(TileX, TileY, MapID).Chars(0)
                                                Case "Z"
                                                    Map(TileX, TileY, MapID) = "ñ"
                                                Case "~"
                                                    Map(TileX, TileY, MapID) = "^"
                                                Case "%"
                                                    ' The stored string "~016" is longer than one
                                                    ' character; only its first character, "~", drives
                                                    ' later matches.
                                                    Map(TileX, TileY, MapID) = "~016"
                                                Case Else
                                                    ' Water is checked only after "Z", "~" and "%" have
                                                    ' failed to match; every water type becomes "ã".
                                                    If WaterChars.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                                                        Map(TileX, TileY, MapID) = "ã"
                                                    Else
                                                        Map(TileX, TileY, MapID) = "%"
                                                    End If
                                            End Select
                                        End If
                                    ElseIf Bullets(I).Drxn = Direction.North Then
                                        If Bullets(I).Y Mod 20 >= 12 Then
                                            Select Case Map(TileX, TileY, MapID).Chars(0)
                                                Case "Z"
                                                    Map(TileX, TileY, MapID) = "ñ"
                                                Case "~"
                                                    Map(TileX, TileY, MapID) = "^"
                                                Case "%"
                                                    Map(TileX, TileY, MapID) = "~016"
                                                Case Else
                                                    If WaterChars.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                                                        Map(TileX, TileY, MapID) = "ã"
                                                    Else
                                                        Map(TileX, TileY, MapID) = "%"
                                                    End If
                                            End Select
                                        End If
                                    ElseIf Bullets(I).Drxn = Direction.East Then
                                        If Bullets(I).X Mod 20 < 8 Then
                                            Select Case Map(TileX, TileY, MapID).Chars(0)
                                                Case "Z"
                                                    Map(TileX, TileY, MapID) = "ñ"
                                                Case "~"
                                                    Map(TileX, TileY, MapID) = "^"
                                                Case "%"
                                                    Map(TileX, TileY, MapID) = "~016"
                                                Case Else
                                                    If WaterChars.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                                                        Map(TileX, TileY, MapID) = "ã"
                                                    Else
                                                        Map(TileX, TileY, MapID) = "%"
                                                    End If
                                            End Select
                                        End If
                                    ElseIf Bullets(I).Drxn = Direction.South Then
                                        If Bullets(I).Y Mod 20 < 8 Then
                                            Select Case Map(TileX, TileY, MapID).Chars(0)
                                                Case "Z"
                                                    Map(TileX, TileY, MapID) = "ñ"
                                                Case "~"
                                                    Map(TileX, TileY, MapID) = "^"
                                                Case "%"
                                                    Map(TileX, TileY, MapID) = "~016"
                                                Case Else
                                                    If WaterChars.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                                                        Map(TileX, TileY, MapID) = "ã"
                                                    Else
                                                        Map(TileX, TileY, MapID) = "%"
                                                    End If
                                            End Select
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    ElseIf Bullets(I).Element = BulletElement.Shockwave Then
                        ' Shockwave collision detection
                        If Map(TileX, TileY, MapID) = "`" Then
                            ' This is an exact match on the whole cell string "`", unlike the
                            ' Chars(0) tests elsewhere, so a longer string that starts with "`" is
                            ' not broken.
                            Map(TileX, TileY, MapID) = "7"
                            Bullets(I).Activated = False
                            ' The dust cloud is placed 8 pixels up and left of the broken tile's
                            ' corner, with no velocity.
                            CreateDust(TileX * 20 - 8, TileY * 20 - 8, 0, 0)
                            ' The check runs after the tile has become "7", so breaking the last
                            ' "`" tile starts event 1300 in this same frame.
                            CheckForBrokenWalls()
                        ElseIf WaveBlocker.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                            ' Shockwaves are stopped by wave blockers
                            Bullets(I).Activated = False
                        End If
                    ElseIf Bullets(I).Element = BulletElement.Boxedwave Then
                        ' Boxedwave collision detection
                        If Bullets(I).Drxn = Direction.West Then
                            ' A West-moving boxedwave becomes a shockwave once it reaches the
                            ' player's X. It heads North when its Y is greater than the player's
                            ' and South otherwise. Tick = 300 lets the Tick = 0 test
                            ' above end it 300 frames later. Only West and East boxedwaves
                            ' convert.
                            If Bullets(I).X <= Self.X Then
                                ' An East-moving boxedwave follows the West rule in mirror: it
                                ' converts once X reaches the player's X from the left.
                                Bbx.PlayWave(Sounds.Explosion, True)
                                Bullets(I).Element = BulletElement.Shockwave
                                If Bullets(I).Y > Self.Y Then
                                    Bullets(I).Drxn = Direction.North
                                    Bullets(I).Tick = 300
                                Else
                                    Bullets(I).Drxn = Direction.South
                                    Bullets(I).Tick = 300
                                End If
                            End If
                        ElseIf Bullets(I).Drxn = Direction.East Then
                            ' After conversion, the blocker test just below still applies in the
                            ' same frame, and Shockwave handling begins next frame.
                            If Bullets(I).X >= Self.X Then
                                Bbx.PlayWave(Sounds.Explosion, True)
                                Bullets(I).Element = BulletElement.Shockwave
                                If Bullets(I).Y > Self.Y Then
                                    Bullets(I).Drxn = Direction.North
                                    Bullets(I).Tick = 300
                                Else
                                    Bullets(I).Drxn = Direction.South
                                    Bullets(I).Tick = 300
                                End If
                            End If
                        End If
                        ' This test runs for every boxedwave, converted or not, so a blocker can
                        ' remove the wave on the frame it turns.
                        If WaveBlocker.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                            ' Boxedwaves are stopped by wave blockers
                            Bullets(I).Activated = False
                        End If
                    ElseIf Bullets(I).Element = BulletElement.Extinguisher Then
                        ' Extinguisher collision detection
                        If Map(TileX, TileY, MapID) = "^" Then
                            ' Like the shockwave test, this compares the whole cell string.
                            ' Putting out the fire makes a "%" tile and then checks whether any
                            ' fire is left.
                            Map(TileX, TileY, MapID) = "%"
                            Bbx.PlayWave(Sounds.Gravel, True)
                            Bullets(I).Activated = False
                            CheckForClearedFires()
                            ' The steam cloud starts 16 pixels up and left of the tile's corner
                            ' and drifts upward at one pixel per step.
                            CreateCloud(TileX * 20 - 16, TileY * 20 - 16, 0, -1)
                        ElseIf Map(TileX, TileY, MapID) = ChrW(141) Then
                            ' ChrW(141) is put out the same way, but because it is not "^" no
                            ' event check is needed; this cloud starts at the tile's corner.
                            Map(TileX, TileY, MapID) = "%"
                            Bbx.PlayWave(Sounds.Gravel, True)
                            Bullets(I).Activated = False
                            Target = RNG.NextDouble * 3.14
                            ' Target is given a random value here but is not read later in this
                            ' method.
                            CreateCloud(TileX * 20, TileY * 20, 0, -1)
                        ElseIf WaveBlocker.IndexOf(Map(TileX, TileY, MapID).Chars(0)) >= 0 Then
                            ' Extinguisher is stopped by wave blockers
                            Bullets(I).Activated = False
                        End If
                    End If
                    ' All bullets apart from the extinguisher may interact with characters
                    If Bullets(I).Element <> BulletElement.Extinguisher AndAlso Bullets(I).Tick < BULLETFLIGHTTIME - 3 Then
                        ' Detect collisions with characters
                        If (Bullets(I).X + 16 > Self.X AndAlso Self.X + 16 > Bullets(I).X) AndAlso (Bullets(I).Y + 16 > Self.Y AndAlso Self.Y + 16 > Bullets(I).Y) Then
                            ' The bullet and the player are both 16-pixel boxes with strict
                            ' overlap. For example, bullet X = 30 hits a player at X = 45 (46 >
                            ' 45) but not one at X = 46. A hit counts only if the bullet is still
                            ' live, Tick >= 0 and no high jump is in progress.
                            If Bullets(I).Activated AndAlso Bullets(I).Tick >= 0 AndAlso HighJumpCounter = 0 Then
                                ' The hit switches to the death display and resets SecTick; the
                                ' bullet itself is not removed.
                                Dispmode = DispModes.Death
                                SecTick = 0
                            End If
                        End If
                        ' A negative hook index means there are no darksiders to test.
                        If DarksideIndexHook > -1 Then
                            ' The scan starts at the hook index and stops at the first entry whose
                            ' MI is above MapID, so it expects the entries from the hook onward to
                            ' be ordered by MI.
                            For J = DarksideIndexHook To DARKSIDERMAX
                                ' Any darksider with MI up to and including the current MapID is
                                ' tested, not only those on the current map.
                                If Darksiders(J).MI <= MapID Then
                                    If Darksiders(J).Activated Then
                                        If (Bullets(I).X + 16 > Darksiders(J).X AndAlso Darksiders(J).X + 16 > Bullets(I).X) AndAlso (Bullets(I).Y + 16 > Darksiders(J).Y AndAlso Darksiders(J).Y + 16 > Bullets(I).Y) Then
                                            If Bullets(I).Activated AndAlso Bullets(I).Tick >= 0 Then
                                                Darksiders(J).Activated = False
                                                ' Random.Next excludes its upper bound, so the sound
                                                ' is one Sounds value from DarksideSpawn up to but
                                                ' not including Demo.
                                                Bbx.PlayWave(RNG.Next(Sounds.DarksideSpawn, Sounds.Demo), True)
                                                ' A darksider hit does not remove the bullet, so one
                                                ' shot can pass through several darksiders in the
                                                ' same frame.
                                                For StarIndex = 0 To STARSMAX
                                                    ' Bullet has smashed the Darksider gang up, unleash particles
                                                    StarSplash(StarIndex) = New PointF(Darksiders(J).X, Darksiders(J).Y)
                                                    ' Each star gets a unit-length velocity at angle
                                                    ' Tick + StarIndex radians, so consecutive stars are
                                                    ' one radian apart.
                                                    StarVelocity(StarIndex) = New PointF(Math.Cos(Tick + StarIndex), Math.Sin(Tick + StarIndex))
                                                Next
                                                ' All stars share one timer, so a second kill
                                                ' restarts the single burst at the new darksider
                                                ' instead of adding another.
                                                StarTimer = 90 ' Particle timer
                                            End If
                                        End If
                                    End If
                                Else
                                    Exit For
                                End If
                            Next
                        End If
                        ' Same hook scan as the darksiders, ending at the first antipersonnel with
                        ' MI above MapID.
                        If AntipersonnelIndexHook > -1 Then
                            For J = AntipersonnelIndexHook To ENEMIESMAX
                                If Antipersonnels(J).MI <= MapID Then
                                    If Antipersonnels(J).Activated Then
                                        ' The enemy's box is 20 pixels against the bullet's 16,
                                        ' with the same strict-overlap rule.
                                        If (Bullets(I).X + 16 > Antipersonnels(J).X AndAlso Antipersonnels(J).X + 20 > Bullets(I).X) AndAlso (Bullets(I).Y + 16 > Antipersonnels(J).Y AndAlso Antipersonnels(J).Y + 20 > Bullets(I).Y) Then
                                            If Bullets(I).Activated AndAlso Bullets(I).Tick >= 0 Then
                                                ' Unlike a darksider hit, this one uses up the
                                                ' bullet, so each shot takes at most one point of
                                                ' health.
                                                Bullets(I).Activated = False
                                                Antipersonnels(J).Health -= 1
                                                Bbx.PlayWave(Sounds.Hit, True)
                                                ' Health at or below 0 ends the enemy, so health
                                                ' already at 0 or less before the hit also ends it.
                                                If Antipersonnels(J).Health <= 0 Then
                                                    ' Enemy has died, replace map with win tile
                                                    Bbx.PlayWave(Sounds.Explosion, True)
                                                    ' Deactivation happens before the win tile is
                                                    ' placed; the tile overwrites the whole cell string.
                                                    Antipersonnels(J).Activated = False
                                                    ' The win tile goes into the cell under the enemy,
                                                    ' offset by 10, e.g. X 95, Y 41 gives cell (5,
                                                    ' 2).
                                                    Map((Antipersonnels(J).X + 10) \ 20, (Antipersonnels(J).Y + 10) \ 20, MapID) = Antipersonnels(J).WinTile
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
                ' If the bullet that Controlling points to has just been removed, Controlling is
                ' reset to -1 so no dead slot stays selected.
                If Not Bullets(I).Activated AndAlso Controlling = I Then
                    Controlling = -1
                End If
            End If
            ' The decrement sits outside the Activated test, so every slot loses one Tick per
            ' frame. That is what takes a bounced -1 to -2 before the next element check.
            Bullets(I).Tick -= 1
        Next
    End Sub

End Class
