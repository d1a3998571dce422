' Implements the tile-triggered actions of a tile-grid game. Map holds one string per tile per
' map, and these routines test or rewrite the first character of tiles on the current MapID.
' Blasts overwrite neighbouring tiles unless the tile's first character is in Unbombable, then
' play a sound and claim a free explosion animation slot. Teleports, gates, stairs, warps and
' holes move the player in pixels (Self) or across the world grid (SGV). Any routine that moves
' SGV must call MapApplyProperties afterwards, which derives the new MapID and resets per-map
' state, music, area text, entity hooks, bullets and wind positions.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Runtime.InteropServices
Imports System.Drawing.Text
Imports Microsoft.DirectX.AudioVideoPlayback

Partial Public Class Form1

    Private Sub Detonate(ByVal X As Integer, ByVal Y As Integer) 'Detonate a bomb at coordinates (X,Y)
        ' Each of the nine cells of the 3x3 block centred on (X,Y) gets its own character, so the
        ' centre and each neighbour draw a different piece of the blast. The indices are used
        ' without bounds checks, so X-1..X+1 and Y-1..Y+1 must lie inside Map.
        If Unbombable.IndexOf(Map(X - 1, Y - 1, MapID)(0)) < 0 Then Map(X - 1, Y - 1, MapID) = "å"
        If Unbombable.IndexOf(Map(X - 1, Y, MapID)(0)) < 0 Then Map(X - 1, Y, MapID) = "ä"
        If Unbombable.IndexOf(Map(X - 1, Y + 1, MapID)(0)) < 0 Then Map(X - 1, Y + 1, MapID) = "è"
        If Unbombable.IndexOf(Map(X, Y - 1, MapID)(0)) < 0 Then Map(X, Y - 1, MapID) = "ã"
        If Unbombable.IndexOf(Map(X, Y, MapID)(0)) < 0 Then Map(X, Y, MapID) = "â"
        If Unbombable.IndexOf(Map(X, Y + 1, MapID)(0)) < 0 Then Map(X, Y + 1, MapID) = "æ"
        If Unbombable.IndexOf(Map(X + 1, Y - 1, MapID)(0)) < 0 Then Map(X + 1, Y - 1, MapID) = "ë"
        If Unbombable.IndexOf(Map(X + 1, Y, MapID)(0)) < 0 Then Map(X + 1, Y, MapID) = "ê"
        If Unbombable.IndexOf(Map(X + 1, Y + 1, MapID)(0)) < 0 Then Map(X + 1, Y + 1, MapID) = "î"

        Bbx.PlayWave(Sounds.Explosion, True)
        ' Finds the first idle animation slot among the 17 slots 0..16. AndAlso stops the test
        ' once Z reaches 17, so ExplosionFrame(17) is never read.
        Dim Z As Integer = 0
        While Z <= 16 AndAlso ExplosionFrame(Z) <> 0
            Z = Z + 1
        End While
        ' When all 17 slots are busy, no animation starts, but the tiles have already changed and
        ' the sound has played.
        If Z <= 16 Then
            ExplosionFrame(Z) = 1
            ' Anchors the animation at the top-left of the 3x3 block, at 20 pixels per tile. For
            ' example, X=5,Y=3 gives (80,40), the corner of tile (4,2).
            Explosions(Z).X = 20 * (X - 1)
            Explosions(Z).Y = 20 * (Y - 1)
        End If

    End Sub

    ''' <summary>
    ''' Writes the same tile string to 21 cells: the 5x5 square around (X,Y) minus its four corners.
    ''' That is five cells on row Y, five on each of rows Y±1, and three on each of rows Y±2.
    ''' Unbombable tiles are skipped as in Detonate, and the indices reach two cells out, so they
    ''' must lie inside Map.
    ''' </summary>
    Private Sub Conflagrate(ByVal X As Integer, ByVal Y As Integer)
        If Unbombable.IndexOf(Map(X, Y, MapID)(0)) < 0 Then Map(X, Y, MapID) = "~050"
        If Unbombable.IndexOf(Map(X, Y - 1, MapID)(0)) < 0 Then Map(X, Y - 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X, Y + 1, MapID)(0)) < 0 Then Map(X, Y + 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X + 1, Y, MapID)(0)) < 0 Then Map(X + 1, Y, MapID) = "~050"
        If Unbombable.IndexOf(Map(X + 1, Y - 1, MapID)(0)) < 0 Then Map(X + 1, Y - 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X + 1, Y + 1, MapID)(0)) < 0 Then Map(X + 1, Y + 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X - 1, Y, MapID)(0)) < 0 Then Map(X - 1, Y, MapID) = "~050"
        If Unbombable.IndexOf(Map(X - 1, Y - 1, MapID)(0)) < 0 Then Map(X - 1, Y - 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X - 1, Y + 1, MapID)(0)) < 0 Then Map(X - 1, Y + 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X + 2, Y, MapID)(0)) < 0 Then Map(X + 2, Y, MapID) = "~050"
        If Unbombable.IndexOf(Map(X + 2, Y - 1, MapID)(0)) < 0 Then Map(X + 2, Y - 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X + 2, Y + 1, MapID)(0)) < 0 Then Map(X + 2, Y + 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X - 2, Y, MapID)(0)) < 0 Then Map(X - 2, Y, MapID) = "~050"
        If Unbombable.IndexOf(Map(X - 2, Y - 1, MapID)(0)) < 0 Then Map(X - 2, Y - 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X - 2, Y + 1, MapID)(0)) < 0 Then Map(X - 2, Y + 1, MapID) = "~050"
        If Unbombable.IndexOf(Map(X, Y - 2, MapID)(0)) < 0 Then Map(X, Y - 2, MapID) = "~050"
        If Unbombable.IndexOf(Map(X, Y + 2, MapID)(0)) < 0 Then Map(X, Y + 2, MapID) = "~050"
        If Unbombable.IndexOf(Map(X + 1, Y - 2, MapID)(0)) < 0 Then Map(X + 1, Y - 2, MapID) = "~050"
        If Unbombable.IndexOf(Map(X + 1, Y + 2, MapID)(0)) < 0 Then Map(X + 1, Y + 2, MapID) = "~050"
        If Unbombable.IndexOf(Map(X - 1, Y - 2, MapID)(0)) < 0 Then Map(X - 1, Y - 2, MapID) = "~050"
        If Unbombable.IndexOf(Map(X - 1, Y + 2, MapID)(0)) < 0 Then Map(X - 1, Y + 2, MapID) = "~050"


        Bbx.PlayWave(Sounds.Explosion, True)
        ' Slot search and placement match Detonate. The animation is anchored at (X-1,Y-1) even
        ' though the burned area reaches two tiles out.
        Dim Z As Integer = 0
        While Z <= 16 AndAlso ExplosionFrame(Z) <> 0
            Z = Z + 1
        End While
        If Z <= 16 Then
            ExplosionFrame(Z) = 1
            Explosions(Z).X = 20 * (X - 1)
            Explosions(Z).Y = 20 * (Y - 1)
        End If
    End Sub

    ''' <summary>
    ''' Clears twelve equipment flags in one step. X and Y are used only when MI &gt; 0, in which
    ''' case the restriction tile on map MI becomes "0". Otherwise the tile stays and can fire
    ''' again.
    ''' </summary>
    Private Sub ProcessRestrict(ByVal X As Integer, ByVal Y As Integer, ByVal MI As Integer)
        'Given the coordinates of a restriction and the original map id, restrict weapons and transport items
        If MI > 0 Then Map(X, Y, MI) = "0"
        HasRaft = False
        HasJumpBoots = False
        HasFlameBoots = False
        HasIceBoots = False
        HasController = False
        HasOxygenPack = False
        HasShockWave = False
        HasExtinguisher = False
        HasNapalm = False
        HasFreezebeam = False
        HasMetawave = False
        HasFishSuit = False
        ' Same one-line notice pattern as CheckPoint and MapApplyProperties: text into CusText(0),
        ' CusLines = 1, TextTimer reset to SHUTTERSPEED, then SetupFonts.
        CusText(0) = "Weapons and transport items consumed by the restriction."
        CusLines = 1
        TextTimer = SHUTTERSPEED
        SetupFonts()


    End Sub

    ''' <summary>
    ''' Scans rows top to bottom and each row left to right, so the first match in that order wins.
    ''' When nothing but the skipped tile matches, neither Self nor TeleportCooldown changes.
    ''' </summary>
    Private Sub Teleport(ByVal FindChar As Char, ByVal SkipX As Integer, ByVal SkipY As Integer)
        'Teleport the player to the first matched tile through a linear search (starting at 0,0), but skip the tile at location (SkipX,SkipY)
        For Y As Integer = 0 To MY
            For X As Integer = 0 To MX
                If Map(X, Y, MapID)(0) = FindChar Then
                    ' A tile is skipped only when both its X and Y equal the skip coordinates, so
                    ' a match in the same row or column is still accepted.
                    If X <> SkipX OrElse Y <> SkipY Then
                        ' Converts tile coordinates to pixels at 20 per tile. For example, tile
                        ' (3,7) becomes (60,140).
                        Self.X = X * 20
                        Self.Y = Y * 20
                        ' Setting both loop variables to their limits makes each Next step past
                        ' them, which ends both loops right after the first accepted match.
                        X = MX : Y = MY
                        ' The same cooldown value is set by TakeTheStairs after a floor change.
                        TeleportCooldown = 8
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Every cell is visited once. ElseIf ensures a tile just changed from LH to RH is not flipped
    ''' back in the same visit. The whole tile string is replaced by a single character, so anything
    ''' after the first character is dropped.
    ''' </summary>
    Private Sub SwapGates(ByVal LH As Char, ByVal RH As Char)
        'Look for tiles corresponding to either the LH (left-hand) value or RH (right-hand) value, and switch them to the alternative tile
        For Y As Integer = 0 To MY
            For X As Integer = 0 To MX
                If Map(X, Y, MapID)(0) = LH Then
                    Map(X, Y, MapID) = RH
                ElseIf Map(X, Y, MapID)(0) = RH Then
                    Map(X, Y, MapID) = LH
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns "0" for any coordinates.
    ''' </summary>
    Private Function SuitableReplacement(ByVal X As Integer, ByVal Y As Integer) As String
        'Returns a tile that disappearing wall under observe could be repaired at
        Return "0"

    End Function

    ''' <summary>
    ''' The warp is chosen by the MapID that is current before the move. Maps without a case leave
    ''' SGV unchanged, but the save point is still taken and the map properties are reapplied.
    ''' </summary>
    Private Sub WarpStone()
        'On certain maps, setting the Self record to a certain value accomplishes a fast travel
        Select Case MapID 'always relative to SGV record
            ' On map 1, east of x=1600 the warp moves by (11, 2) rather than (0, 1).
            Case 1 : If Self.X >= 1600 Then SGV.Offset(11, 2) Else SGV.Offset(0, 1)
            Case 2 : SGV.Offset(0, -1)
            Case 28 : SGV.Offset(1, -3)
            Case 64 : SGV.Offset(-5, -8)
            Case 81 : SGV.Offset(-1, 3)
            Case 94 : SGV.Offset(-7, 9)
            Case 107 : SGV.Offset(3, -4)
            Case 142 : SGV.Offset(7, -9)
            Case 147 : SGV.Offset(-3, 4)
            ' On map 160 the warp moves only while bit 2048 of SFlagFlags is clear. Map 161 picks
            ' between two destinations on the same bit.
            Case 160 : If (SFlagFlags And 2048) = 0 Then SGV.Offset(1, 2)
            Case 161 : If (SFlagFlags And 2048) <> 0 Then SGV.Offset(-2, 0) Else SGV.Offset(-1, -2)
            Case 175 : SGV.Offset(-3, 4)
            Case 189 : SGV.Offset(-7, 6)
            Case 194 : SGV.Offset(7, -6)
            Case 119 : SGV.Offset(-4, 2)
            ' On map 104 the player's pixel X picks between two roll modes and a move. Above 1500
            ' or from 800 to 1500 inclusive, a roll mode starts and SGV stays put. Below 800, the
            ' player moves.
            Case 104 : If Self.X > 1500 Then
                    Dispmode = DispModes.SeasonRoll
                    SecTick = 0 'Initialize the configuration and/or action roll
                ElseIf Self.X < 800 Then
                    SGV.Offset(-1, 1)
                Else
                    Dispmode = DispModes.FlagRoll
                    SecTick = 0 'Initialize the configuration and/or action roll
                End If

        End Select
        ' The save point is copied after the move, so a respawn returns to the destination rather
        ' than the starting map.
        SavePointSelf = Self
        SavePointSGV = SGV
        ' Recomputes MapID from the new SGV and resets that map's state.
        MapApplyProperties()
    End Sub

    Private Sub HoleHandling()
        LandResolve = 5
        'Examine the realoffset of the player to snap to the grid
        If Self.Y Mod 20 = 0 Then
            ' Picks a facing from the pixel offset inside the 20-pixel cell. Remainders other than
            ' 0 or 4 leave SDir unchanged.
            SDir = Direction.South
        ElseIf Self.Y Mod 20 = 4 Then
            SDir = Direction.North
        End If

        ' The X test runs after the Y test, so when both match, East or West wins. For example,
        ' Self = (124,60) first sets South from Y mod 20 = 0, then West from X mod 20 = 4.
        If Self.X Mod 20 = 0 Then
            SDir = Direction.East
        ElseIf Self.X Mod 20 = 4 Then
            SDir = Direction.West
        End If

        Select Case MapID
            ' On these five maps the player falls two world rows down, to the map beneath, instead
            ' of dying. Each of them is also given HasDepth in MapApplyProperties. Any other map
            ' starts the death mode with SecTick restarted at 0.
            Case 68, 86, 118, 187, 189 : SGV.Offset(0, 2) : MapApplyProperties()
            Case Else : Dispmode = Form1.DispModes.Death : SecTick = 0
        End Select

    End Sub

    Private Sub CheckPoint()
        ' Stores the current pixel position and world cell as the respawn point.
        SavePointSelf = Self
        SavePointSGV = SGV
        CusText(0) = "Checkpoint Activated!"
        CusLines = 1
        TextTimer = SHUTTERSPEED
        SetupFonts()
    End Sub

    Private Sub TakeTheStairs(ByVal Upstairs As Boolean)
        ' Each floor lies two world rows away, north for up and south for down.
        If Upstairs = True Then SGV.Offset(0, -2) Else SGV.Offset(0, 2)
        ' The alert test happens before MapApplyProperties, so an alert that the new map clears
        ' still blocks this save.
        If AlertEnable = False Then
            'Activate the savepoint unless alerted
            SavePointSelf = Self
            SavePointSGV = SGV
        End If
        MapApplyProperties()
        ' Set after the map change, presumably to hold off an immediate re-trigger, since Teleport
        ' sets the same value.
        TeleportCooldown = 8
    End Sub

    Private Sub MapApplyProperties()
        'Assign the appropriate BGM, and disable hovercrafts, winds, change zonal mechanics
        MapID = WorldMapIndex(SGV.X, SGV.Y)
        Dim X As Integer
        ' Every wind slot is first parked at -400. The scan at the end of this routine then fills
        ' only those slots the new map has wind tiles for.
        For X = 0 To WINDSMAX : WindLeft(X) = -400 : Next
        ' Beasts from 10 up to 19 are parked far off the map at (-3200,-3200).
        For X = 10 To 19 : Beasts(X).X = -3200 : Beasts(X).Y = -3200 : Next
        ' These defaults are reset on every call so that depth, winds, cars and movers from the
        ' previous map do not carry over. The cases below turn depth back on where needed.
        HasDepth = False
        WindsEnabled = False
        CarReset = True 'Enable the cars
        MoverReset = True
        ' Each case sets the area name, the Ts value and the music. Music restarts only when
        ' Bbx.Mfn names a different file, so it plays on uninterrupted between maps that share a
        ' track. A MapID with no case keeps the previous AreaName and Ts.
        Select Case MapID
            Case 0, 1
                AreaName = "Initializa Island"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\adventurex.mid" Then Bbx.PlayMusic(Application.StartupPath & "\adventurex.mid")
            Case 2, 3, 4, 8, 9
                AreaName = "Oddolaxis Hills and the Hotel Adagiododa"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\blockslide.mid" Then Bbx.PlayMusic(Application.StartupPath & "\blockslide.mid")
            Case 5, 6, 7
                AreaName = "Hotel Adagiododa 2F"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\thecliff.mid" Then Bbx.PlayMusic(Application.StartupPath & "\thecliff.mid")
            Case 10, 11, 12, 13
                AreaName = "Bankoir Sewage Tunnel Zone"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\triple.mid" Then Bbx.PlayMusic(Application.StartupPath & "\triple.mid")
            Case 14, 15, 16, 17, 18
                AreaName = "City of Superdsburg"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\town mvt.mid" Then Bbx.PlayMusic(Application.StartupPath & "\town mvt.mid")
            Case 19, 20, 21, 22, 23, 24, 25, 26
                AreaName = "Northern Woods"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\experience.mid" Then Bbx.PlayMusic(Application.StartupPath & "\experience.mid")
            Case 27, 28
                AreaName = "Subhojech Building"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\sornate.mid" Then Bbx.PlayMusic(Application.StartupPath & "\sornate.mid")
            Case 29, 30, 31, 32, 33, 34, 35
                AreaName = "Semi-Sylvan Range"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\everglades.mid" Then Bbx.PlayMusic(Application.StartupPath & "\everglades.mid")
            Case 36, 37, 38, 39, 40, 41, 42, 43, 44, 45, 46, 47, 48, 49, 50
                AreaName = "Ampsede Sea"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\frozenice.mid" Then Bbx.PlayMusic(Application.StartupPath & "\frozenice.mid")
            Case 51, 52, 53, 54
                AreaName = "Explicosine Sewage Tunnel Zone"
                Ts = 1
                If Bbx.Mfn <> Application.StartupPath & "\tunnel.mid" Then Bbx.PlayMusic(Application.StartupPath & "\tunnel.mid")
            Case 55, 56, 57, 58, 59, 60, 61, 62
                AreaName = "Huya"
                Ts = 1
                If Bbx.Mfn <> Application.StartupPath & "\sang.mid" Then Bbx.PlayMusic(Application.StartupPath & "\sang.mid")
            Case 63, 64
                AreaName = "Monica Cave"
                Ts = 2
                If Bbx.Mfn <> Application.StartupPath & "\11severn.mid" Then Bbx.PlayMusic(Application.StartupPath & "\11severn.mid")
            Case 65, 66, 67, 68, 69, 70, 71
                AreaName = "Surgerius Facility"
                Ts = 0
                ' Map 68 is one of the hole maps in HoleHandling, where falling moves two rows
                ' down instead of killing.
                If MapID = 68 Then HasDepth = True : DepthMark = 67
                If Bbx.Mfn <> Application.StartupPath & "\turnoffs.mid" Then Bbx.PlayMusic(Application.StartupPath & "\turnoffs.mid")
            Case 72, 73, 74, 75, 76, 77, 78, 79, 80
                AreaName = "Tirchada / Nuclavation Zone"
                Ts = 3
                If Bbx.Mfn <> Application.StartupPath & "\warzone.mid" Then Bbx.PlayMusic(Application.StartupPath & "\warzone.mid")
            Case 81, 82, 83, 84, 85, 86, 87, 88
                AreaName = "Tesphoret Mountain"
                Ts = 0
                ' The single-line If/Else If gives map 86 a DepthMark of 85 and map 87 a DepthMark
                ' of 84. Other maps in this group keep HasDepth False.
                If MapID = 86 Then HasDepth = True : DepthMark = 85 Else If MapID = 87 Then HasDepth = True : DepthMark = 84
                If Bbx.Mfn <> Application.StartupPath & "\thecliff.mid" Then Bbx.PlayMusic(Application.StartupPath & "\thecliff.mid")
            Case 89, 90, 91, 92
                AreaName = "Underwaterworld"
                Ts = 4
                If Bbx.Mfn <> Application.StartupPath & "\intoodeep.mid" Then Bbx.PlayMusic(Application.StartupPath & "\intoodeep.mid")
                ' Without the oxygen pack, entering kills the player. With it, the Hourglass is
                ' started only when it is 0, so moving between underwater maps does not refill it.
                If HasOxygenPack = True Then
                    If Hourglass = 0 Then Hourglass = 2000 : AuxNum = 89 'Hourglass and AuxNum used for restoring position.
                Else
                    Dispmode = DispModes.Death : SecTick = 0
                End If
            Case 93, 94, 95
                AreaName = "Resort Av Atte"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\icebeach.mid" Then Bbx.PlayMusic(Application.StartupPath & "\icebeach.mid")
            Case 96, 97, 98, 99, 100
                AreaName = "Ghost Town of Iceburg"
                Ts = 3
                If Bbx.Mfn <> Application.StartupPath & "\point.mid" Then Bbx.PlayMusic(Application.StartupPath & "\point.mid")
            Case 101, 102, 103, 104
                AreaName = "The Water Factory"
                Ts = 4
                If Bbx.Mfn <> Application.StartupPath & "\waterfactory.mid" Then Bbx.PlayMusic(Application.StartupPath & "\waterfactory.mid")
                ' Same oxygen rule as Underwaterworld, and AuxNum is also set to 89 here.
                If HasOxygenPack = True Then
                    If Hourglass = 0 Then Hourglass = 2000 : AuxNum = 89 'Hourglass and AuxNum used for restoring position.
                Else
                    Dispmode = DispModes.Death : SecTick = 0
                End If
            Case 105, 106, 107, 108, 109, 110, 111, 112
                AreaName = "Highway"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\noon street.mid" Then Bbx.PlayMusic(Application.StartupPath & "\noon street.mid")
            Case 113, 114, 115, 116
                AreaName = "City of Forzan"
                Ts = 0
                ' Entering Forzan clears the alert, which lets TakeTheStairs save there again.
                ' Maps 158 to 160 do the same.
                AlertEnable = False
                If Bbx.Mfn <> Application.StartupPath & "\town mvt.mid" Then Bbx.PlayMusic(Application.StartupPath & "\town mvt.mid")
            Case 117, 118, 119
                AreaName = "Mysterious Tower to Sky Island"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\vtemple.mid" Then Bbx.PlayMusic(Application.StartupPath & "\vtemple.mid")
                If MapID = 118 Then HasDepth = True : DepthMark = 117 Else If MapID = 119 Then HasDepth = True : DepthMark = 118
            Case 120, 121, 122, 123, 124, 125, 126, 127
                AreaName = "Fort Twellev"
                Ts = 5
                If Bbx.Mfn <> Application.StartupPath & "\blockslide.mid" Then Bbx.PlayMusic(Application.StartupPath & "\blockslide.mid")
            Case 128, 129, 130, 131
                AreaName = "Nevica Sewage Tunnel Zone"
                Ts = 5
                If Bbx.Mfn <> Application.StartupPath & "\triple.mid" Then Bbx.PlayMusic(Application.StartupPath & "\triple.mid")
            Case 132, 133, 134
                AreaName = "Gi West Cavern"
                Ts = 2
                If Bbx.Mfn <> Application.StartupPath & "\volcano2.mid" Then Bbx.PlayMusic(Application.StartupPath & "\volcano2.mid")
            Case 135, 136, 137, 138, 139, 140
                AreaName = "Gi West Desert"
                Ts = 5
                If Bbx.Mfn <> Application.StartupPath & "\comgame.mid" Then Bbx.PlayMusic(Application.StartupPath & "\comgame.mid")
            Case 141, 142
                AreaName = "Wood Continent"
                Ts = 1
                If Bbx.Mfn <> Application.StartupPath & "\action2.mid" Then Bbx.PlayMusic(Application.StartupPath & "\action2.mid")
            Case 143, 144, 145, 146
                AreaName = "Plurale Grotto"
                Ts = 2
                If Bbx.Mfn <> Application.StartupPath & "\11severn.mid" Then Bbx.PlayMusic(Application.StartupPath & "\11severn.mid")
            Case 147, 148, 149, 150, 151, 152, 153
                AreaName = "Bizad Ice Cap"
                Ts = 3
                If Bbx.Mfn <> Application.StartupPath & "\snow.mid" Then Bbx.PlayMusic(Application.StartupPath & "\snow.mid")
            Case 154, 155, 156, 157
                AreaName = "Lochoftzk Fortress"
                Ts = 1
                If Bbx.Mfn <> Application.StartupPath & "\basis.mid" Then Bbx.PlayMusic(Application.StartupPath & "\basis.mid")
            Case 158, 159, 160
                AlertEnable = False
                AreaName = "Sauraqia and Plague Tunnel"
                ' Within this area only map 158 uses Ts 2, and maps 159 and 160 use 0.
                If MapID = 158 Then Ts = 2 Else Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\4sight.mid" Then Bbx.PlayMusic(Application.StartupPath & "\4sight.mid")
            Case 161, 162, 163, 164, 165, 166, 167, 168, 169, 170, 171
                AreaName = "Zephyl Aerospace Complex"
                Ts = 6
                If Bbx.Mfn <> Application.StartupPath & "\xzone.mid" Then Bbx.PlayMusic(Application.StartupPath & "\xzone.mid")
            Case 172
                AreaName = "SFlag Shrine"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\adventurex.mid" Then Bbx.PlayMusic(Application.StartupPath & "\adventurex.mid")
            Case 173, 174, 175, 176, 177, 178, 179, 180
                AreaName = "Fisheaux Crevasse"
                Ts = 3
                If Bbx.Mfn <> Application.StartupPath & "\boutit peaks.mid" Then Bbx.PlayMusic(Application.StartupPath & "\boutit peaks.mid")
            Case 181, 182, 183, 184
                AreaName = "Gi East Cavern"
                Ts = 2
                If Bbx.Mfn <> Application.StartupPath & "\volcano2.mid" Then Bbx.PlayMusic(Application.StartupPath & "\volcano2.mid")
            Case 185, 186
                AreaName = "Vetropic Floodplain"
                Ts = 5
                If Bbx.Mfn <> Application.StartupPath & "\everglades.mid" Then Bbx.PlayMusic(Application.StartupPath & "\everglades.mid")
            Case 187, 188
                AreaName = "Riviera Pipeline Entrance"
                Ts = 1
                If Bbx.Mfn <> Application.StartupPath & "\naught.mid" Then Bbx.PlayMusic(Application.StartupPath & "\naught.mid")
                If MapID = 187 Then HasDepth = True : DepthMark = 188
            Case 189, 190, 191, 192, 193
                AreaName = "New Pacific Palace"
                Ts = 6
                If Bbx.Mfn <> Application.StartupPath & "\jbattle.mid" Then Bbx.PlayMusic(Application.StartupPath & "\jbattle.mid")
                If MapID = 189 Then HasDepth = True : DepthMark = 190
            Case 194
                AreaName = "Island in the Sky"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\adventure.mid" Then Bbx.PlayMusic(Application.StartupPath & "\adventure.mid")
                ' The sky island is the only map given a DepthMark of -1.
                HasDepth = True : DepthMark = -1
        End Select

        ' Pads the name with (50 - length) \ 2 dashes on each side. A 10-character name gives
        ' 20 + 10 + 20. Integer division drops a dash when the difference
        ' is odd. A name longer than 50 makes the count negative, which New String
        ' rejects with an exception.
        CusText(0) = New String("-"c, (50 - AreaName.Length) \ 2) & AreaName & New String("-"c, (50 - AreaName.Length) \ 2)
        ' Shows the banner through the same notice pattern used by CheckPoint and ProcessRestrict.
        CusLines = 1
        TextTimer = SHUTTERSPEED
        SetupFonts()

        ' Skips Darksiders entries whose MI is below MapID. The hook becomes the first entry for
        ' this map, or -1 when the scan runs off the end or stops on a larger MI. This finds the
        ' map's entries only if the array is ordered by MI. For example, with MIs 3,3,7,9, MapID 7
        ' gives hook 2, while MapID 5 also stops at index 2 but yields -1.
        X = 0
        While X <= DARKSIDERMAX AndAlso Darksiders(X).MI < MapID
            X = X + 1
        End While
        If X > DARKSIDERMAX Then
            DarksideIndexHook = -1
        ElseIf Darksiders(X).MI = MapID Then
            DarksideIndexHook = X
        Else
            DarksideIndexHook = -1
        End If

        ' Same ordered scan for Lightsiders, bounded by LIGHTSIDERMAX.
        X = 0
        While X <= LIGHTSIDERMAX AndAlso Lightsiders(X).MI < MapID
            X = X + 1
        End While
        If X > LIGHTSIDERMAX Then
            LightsideIndexHook = -1
        ElseIf Lightsiders(X).MI = MapID Then
            LightsideIndexHook = X
        Else
            LightsideIndexHook = -1
        End If

        ' Same ordered scan for Antipersonnels, bounded by ENEMIESMAX.
        X = 0
        While X <= ENEMIESMAX AndAlso Antipersonnels(X).MI < MapID
            X = X + 1
        End While
        If X > ENEMIESMAX Then
            AntipersonnelIndexHook = -1
        ElseIf Antipersonnels(X).MI = MapID Then
            AntipersonnelIndexHook = X
        Else
            AntipersonnelIndexHook = -1
        End If

        ' Every bullet is deactivated, so no shot survives a map change.
        For X = 0 To BULLETSMAX : Bullets(X).Activated = False : Next

        Dim Y As Integer
        ' CurWI starts at 0 and counts wind tiles found, capped at three.
        Dim CurWI As Integer
        For Y = 0 To MY
            For X = 0 To MX
                ' The first three "&" tiles in row-major order become wind positions in pixels,
                ' filling WindLeft(0) to WindLeft(2). The remaining slots keep -400, and
                ' WindsEnabled stays False here.
                If CurWI < 3 AndAlso Map(X, Y, MapID)(0) = "&" Then
                    WindLeft(CurWI) = X * 20
                    CurWI = CurWI + 1
                End If
            Next
        Next

        ' Marks the new map as changed by setting its entry in MapDirty.
        MapDirty(MapID) = True
    End Sub


End Class
