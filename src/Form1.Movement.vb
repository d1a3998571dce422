Imports System.Math
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.DirectX.AudioVideoPlayback

Partial Public Class Form1

#Region "Subroutines"

#Region "Form Event Handling"

    ''' <summary>
    ''' Runs one movement pass for the player in a fixed order: a high jump in progress, the bomb
    ''' countdown, steering a controlled bullet, the LandResolve pushback, the regular keyed step
    ''' every Resolute ticks, then tile effects under the player's four corners, and last the
    ''' camera. The GoTo jumps let the earlier phases skip later ones. Pushed forces the tile checks
    ''' after a move and is cleared at the end, so each phase must set it again on every pass it
    ''' needs it.
    ''' </summary>
    Private Sub Movement()
        Dim C As String, Terrain() As Char, NewPoint As Point
        ' MvmtIdx starts each pass at 0 and becomes &HFF only when the after-move inspection finds
        ' the player has not moved.
        MvmtIdx = 0
        Terrain = New Char(3) {}
        ' Point is a structure, so NewPoint keeps the starting position while Self changes below.
        NewPoint = Self

        'HighJump
        If HighJumpCounter > 0 Then
            ' A high jump moves the player 4 pixels per pass in the facing direction with no
            ' collision test. On the last step the counter reaches zero, and Pushed and SHigh are
            ' set so the landing tile is inspected.
            If SDir = Direction.West Then
                Self.X -= 4
            ElseIf SDir = Direction.North Then
                Self.Y -= 4
            ElseIf SDir = Direction.East Then
                Self.X += 4
            ElseIf SDir = Direction.South Then
                Self.Y += 4
            End If
            HighJumpCounter -= 1
            If HighJumpCounter = 0 Then
                Pushed = True
                SHigh = True
            End If
            ' This skips the bomb, bullet, input and after-move phases. While the counter is still
            ' above zero and Pushed is clear, the tile checks at the label are skipped as well, so
            ' mid-air tiles have no effect.
            GoTo MvtSkipComplexMvt
        End If

        'Bomb Countdown
        If BombCountdown > 0 Then
            ' Each pass of the countdown throws a spark. At zero a bomb is used and Detonate gets
            ' the tile under the centre of the 16-pixel sprite: X = 47 gives (47 + 8) \ 20 = 2.
            BombCountdown -= 1
            CreateSpark(Self.X, Self.Y, RNG.Next(3) - 1, -3)
            If BombCountdown = 0 Then
                Bombs -= 1
                Detonate((Self.X + 8) \ 20, (Self.Y + 8) \ 20)
            End If
        End If

        'Bullet Redir
        If Controlling >= 0 Then
            ' While a bullet is controlled, the direction keys steer it instead of the player. If
            ' several keys are held, West wins over North, North over East and East over South.
            If GoLeft = True Then
                Bullets(Controlling).Drxn = Direction.West
            ElseIf GoUp = True Then
                Bullets(Controlling).Drxn = Direction.North
            ElseIf GoRight = True Then
                Bullets(Controlling).Drxn = Direction.East
            ElseIf GoDown = True Then
                Bullets(Controlling).Drxn = Direction.South
            End If
            ' The player's own stepping is skipped, but the terrain inspection after the label
            ' still runs on Self.
            GoTo MvtAfterMvt
        End If

        'Gen Mvt Loop
        If LandResolve > 0 Then
            ' The blocking set depends on state: weapon 5 uses FishWall, a raft uses GeneralWall,
            ' and otherwise the literal list is used.
            If WeaponCycler = 5 Then
                C = FishWall
            Else
                If HasRaft Then
                    C = GeneralWall
                Else
                    C = "3/?""#_‹Ž’ºš›¸" & ChrW(&H9D) & "ž´–1+,()*PRT`Š·‘Ÿ¡¨¥¦¶ñòóôõö÷øùúûüýþÿvwxy"
                End If
            End If
            ' While any corner still overlaps a blocking tile, the player is pushed back 4 pixels
            ' against the facing direction, one step per pass. If LandResolve is 3 and the player
            ' still overlaps after three pushes, death follows. A clear box ends the pushback and
            ' sets Pushed so the new spot's tiles are checked.
            If GenCollDet(C, Self.X, Self.Y, 16) = True Then
                If SDir = Direction.West Then
                    Self.X += 4
                ElseIf SDir = Direction.North Then
                    Self.Y += 4
                ElseIf SDir = Direction.East Then
                    Self.X -= 4
                ElseIf SDir = Direction.South Then
                    Self.Y -= 4
                End If
                LandResolve -= 1
                If LandResolve = 0 Then
                    JumpCooldown = 0
                    Dispmode = DispModes.Death
                    SecTick = 0
                End If
            Else
                LandResolve = 0
                Pushed = True
            End If
            GoTo MvtAfterMvt
        End If

        'Regular Mvt Loop Anyway
        If Tick Mod Resolute = 0 Then

            ' Keyed steps only happen when Tick is a multiple of Resolute; with Resolute = 2 that
            ' is every other pass. With fuel in MotorFuel, a single pass may make up to three
            ' calls.
            If JumpCooldown = 0 Then
                KeyPressHandling(GoLeft, GoUp, GoRight, GoDown, True)
                ' Once a step has begun the scroll, the frame's further bike steps stay put.
                If MotorFuel > 0 AndAlso Dispmode <> DispModes.Scroll Then
                    KeyPressHandling(GoLeft, GoUp, GoRight, GoDown, True)
                    If Dispmode <> DispModes.Scroll Then KeyPressHandling(GoLeft, GoUp, GoRight, GoDown, True)
                End If
            Else
                ' During a jump, exactly one SDir comparison is true, so the player is carried on
                ' in the facing direction whatever keys are held. JumpCooldown counts up from 1
                ' once per keyed tick, and the crevice check below acts on it when it reaches 4.
                KeyPressHandling(SDir = Direction.West, SDir = Direction.North, SDir = Direction.East, SDir = Direction.South, False)
                JumpCooldown += 1
                Pushed = True
            End If
            ' Holding any direction key zeroes TurnCooldown, so a 'z' tile turns the player on the
            ' next pass.
            If GoLeft = True Or GoUp = True Or GoRight = True Or GoDown = True Then
                TurnCooldown = 0
            End If

        End If

' Bullet control and the LandResolve pushback both resume here.
MvtAfterMvt:
        'After Mvt Inspection
        If JetFuel = 0 Then
            ' A tile is 20 pixels wide and the player is 16, so the right and bottom edges are at
            ' +15. X = 35 samples columns 1 and 2, and X = 40 samples column 2 twice. Character 0
            ' of the map string is the tile code.
            Terrain(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)(0)
            Terrain(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0)
            Terrain(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
            Terrain(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)

            ' Tick Mod 1 is zero for every Tick, so this block runs on each pass that reaches it.
            If (Tick Mod 1) = 0 Then
                ' Conveyor tiles push only in a direction that at least two corners agree on. 'v'
                ' and &H1C fill the first flag, 'w' and &H1D the second, 'x' and &H1E the third,
                ' and 'y', &H1F and &H1B the fourth. With one corner each on 'v' and 'w', no flag
                ' is set, but Pushed still is.
                If SelfLift = &HFF Then
                    If CurrentChars.IndexOf(Terrain(0)) >= 0 OrElse CurrentChars.IndexOf(Terrain(1)) >= 0 OrElse CurrentChars.IndexOf(Terrain(2)) >= 0 OrElse CurrentChars.IndexOf(Terrain(3)) >= 0 Then
                        Dim I As Integer, CountA As Integer, CountB As Integer, CountC As Integer, CountD As Integer
                        For I = 0 To 3
                            If Terrain(I) = "v"c OrElse Terrain(I) = ChrW(&H1C) Then
                                CountA += 1
                            ElseIf Terrain(I) = "w"c OrElse Terrain(I) = ChrW(&H1D) Then
                                CountC += 1
                            ElseIf Terrain(I) = "x"c OrElse Terrain(I) = ChrW(&H1E) Then
                                CountB += 1
                            ElseIf Terrain(I) = "y"c OrElse Terrain(I) = ChrW(&H1F) Then
                                CountD += 1
                            ElseIf Terrain(I) = ChrW(&H1B) Then
                                CountD += 1
                            End If
                        Next
                        KeyPressHandling(CountA > 1, CountC > 1, CountB > 1, CountD > 1, True)
                        Pushed = True
                    End If
                    ' Fan flags are passed with False as the last argument, like the other forced
                    ' moves in this method.
                    If FanLeft = True Or FanUp = True Or FanRight = True Or FanDown = True Then
                        KeyPressHandling(FanLeft, FanUp, FanRight, FanDown, False)
                    End If
                End If
            End If

            ' Only the first matching tile kind applies, checked in the order 'Z', 'z', 'Y'. 'Z'
            ' without ice boots keeps the player moving in the facing direction.
            If Terrain(0) = "Z"c OrElse Terrain(1) = "Z"c OrElse Terrain(2) = "Z"c OrElse Terrain(3) = "Z"c Then
                If HasIceBoots = False Then
                    KeyPressHandling(SDir = Direction.West, SDir = Direction.North, SDir = Direction.East, SDir = Direction.South, False)
                    TurnCooldown = 0
                    Pushed = True
                End If
            ElseIf Terrain(0) = "z"c OrElse Terrain(1) = "z"c OrElse Terrain(2) = "z"c OrElse Terrain(3) = "z"c Then
                If TurnCooldown <= 0 Then
                    ' The flags are passed rotated one step: facing South sets the west slot, West
                    ' the north slot, North the east slot and East the south slot. TurnCooldown =
                    ' 4 then sends the next four passes straight ahead before the next turn.
                    KeyPressHandling(SDir = Direction.South, SDir = Direction.West, SDir = Direction.North, SDir = Direction.East, True)
                    TurnCooldown = 4
                Else
                    KeyPressHandling(SDir = Direction.West, SDir = Direction.North, SDir = Direction.East, SDir = Direction.South, False)
                    TurnCooldown -= 1
                End If
                Pushed = True
            ElseIf Terrain(0) = "Y"c OrElse Terrain(1) = "Y"c OrElse Terrain(2) = "Y"c OrElse Terrain(3) = "Y"c Then
                ' A 'Y' tile passes the opposite of the facing direction: facing East sets the
                ' west slot.
                KeyPressHandling(SDir = Direction.East, SDir = Direction.South, SDir = Direction.West, SDir = Direction.North, False)
                TurnCooldown = 0
                Pushed = True
            Else
                TurnCooldown = 0
            End If

            ' Only reached when JetFuel is zero, so MvmtIdx stays 0 while flying.
            If Self.X = NewPoint.X AndAlso Self.Y = NewPoint.Y Then
                MvmtIdx = &HFF
            End If

        End If

MvtSkipComplexMvt:
        ' Tile triggers run when the player steps or is fanned, but not mid-high-jump, or when any
        ' phase set Pushed. A player standing still is not re-triggered each pass.
        If (HighJumpCounter = 0 AndAlso (GoLeft = True OrElse GoUp = True OrElse GoRight = True OrElse GoDown = True OrElse FanLeft = True OrElse FanUp = True OrElse FanRight = True OrElse FanDown = True)) OrElse Pushed = True Then
            Terrain(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)(0)
            Terrain(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0)
            Terrain(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
            Terrain(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)

            ' A crevice counts only when all four corners are over one. With jump boots, first
            ' contact plays the sound and starts the jump at JumpCooldown 1, and HoleHandling runs
            ' only if the player is still over crevices once the count reaches 4. Without boots
            ' HoleHandling runs at once. Lift or jet fuel clears JumpCooldown instead.
            If Crevices.IndexOf(Terrain(0)) >= 0 AndAlso Crevices.IndexOf(Terrain(3)) >= 0 AndAlso Crevices.IndexOf(Terrain(1)) >= 0 AndAlso Crevices.IndexOf(Terrain(2)) >= 0 Then
                If SelfLift = &HFF AndAlso JetFuel = 0 Then
                    If HasJumpBoots Then
                        If JumpCooldown >= 4 Then
                            HoleHandling()
                        ElseIf JumpCooldown = 0 Then
                            Bbx.PlayWave(8, True)
                            JumpCooldown = 1
                        End If
                    Else
                        HoleHandling()
                    End If
                Else
                    JumpCooldown = 0
                End If
            Else
                ' Leaving the crevice at exactly 4 ends the jump so keys are read again. Values 1
                ' to 3 are left alone, so a jump that has begun continues.
                If JumpCooldown = 4 Then
                    JumpCooldown = 0
                End If
                ' Fishing needs all four corners on WalkingFishChars tiles.
                If WalkingFishChars.IndexOf(Terrain(0)) >= 0 AndAlso WalkingFishChars.IndexOf(Terrain(1)) >= 0 AndAlso WalkingFishChars.IndexOf(Terrain(2)) >= 0 AndAlso WalkingFishChars.IndexOf(Terrain(3)) >= 0 Then
                    OKToFish = True
                Else
                    OKToFish = False
                    ' Teleport, stair and high-jump pads need all four corners on the pad.
                    ' Teleport and stairs also wait for TeleportCooldown to reach 0, and Teleport
                    ' gets the pad character and the tile of the top-left corner.
                    If Terrain(0) = "o"c AndAlso Terrain(1) = "o"c AndAlso Terrain(2) = "o"c AndAlso Terrain(3) = "o"c Then
                        If TeleportCooldown = 0 Then
                            Teleport(Terrain(0), Self.X \ 20, Self.Y \ 20)
                        End If
                    ElseIf Terrain(0) = "p"c AndAlso Terrain(1) = "p"c AndAlso Terrain(2) = "p"c AndAlso Terrain(3) = "p"c Then
                        If TeleportCooldown = 0 Then
                            Teleport(Terrain(0), Self.X \ 20, Self.Y \ 20)
                        End If
                    ElseIf Terrain(0) = "q"c AndAlso Terrain(1) = "q"c AndAlso Terrain(2) = "q"c AndAlso Terrain(3) = "q"c Then
                        If TeleportCooldown = 0 Then
                            Teleport(Terrain(0), Self.X \ 20, Self.Y \ 20)
                        End If
                    ElseIf Terrain(0) = " "c AndAlso Terrain(1) = " "c AndAlso Terrain(2) = " "c AndAlso Terrain(3) = " "c Then
                        WarpStone()
                    ElseIf Terrain(0) = ChrW(164) AndAlso Terrain(1) = ChrW(164) AndAlso Terrain(2) = ChrW(164) AndAlso Terrain(3) = ChrW(164) Then
                        ' The high jump itself is carried out by the first branch of later passes,
                        ' for HIGHJUMPMAX steps.
                        HighJumpCounter = HIGHJUMPMAX
                        Bbx.PlayWave(8, True)
                    ElseIf Terrain(0) = "<"c AndAlso Terrain(1) = "<"c AndAlso Terrain(2) = "<"c AndAlso Terrain(3) = "<"c Then
                        If TeleportCooldown = 0 Then
                            TakeTheStairs(False)
                        End If
                    ElseIf Terrain(0) = ">"c AndAlso Terrain(1) = ">"c AndAlso Terrain(2) = ">"c AndAlso Terrain(3) = ">"c Then
                        If TeleportCooldown = 0 Then
                            TakeTheStairs(True)
                        End If
                    ElseIf Terrain(0) = ChrW(&H12) AndAlso Terrain(1) = ChrW(&H12) AndAlso Terrain(2) = ChrW(&H12) AndAlso Terrain(3) = ChrW(&H12) Then
                        ProcessRestrict(Self.X \ 20, Self.Y \ 20, MapID)
                    ElseIf Terrain(0) = "!"c Then 'Discovery Code
                        Dim F As String
                        F = Map(Self.X \ 20, Self.Y \ 20, MapID).Substring(2)
                        Map(Self.X \ 20, Self.Y \ 20, MapID) = Map(Self.X \ 20, Self.Y \ 20, MapID)(1)
                        ProcessDiscovery(F)
                    ElseIf Terrain(1) = "!"c Then
                        Dim F As String
                        F = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID).Substring(2)
                        Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(1)
                        ProcessDiscovery(F)
                    ElseIf Terrain(2) = "!"c Then
                        Dim F As String
                        F = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID).Substring(2)
                        Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(1)
                        ProcessDiscovery(F)
                    ElseIf Terrain(3) = "!"c Then
                        Dim F As String
                        F = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID).Substring(2)
                        Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(1)
                        ProcessDiscovery(F)
                    ElseIf Terrain(0) = ChrW(&H14) AndAlso Terrain(1) = ChrW(&H14) AndAlso Terrain(2) = ChrW(&H14) AndAlso Terrain(3) = ChrW(&H14) Then
                        ' CusText and CusLines are set before SetupFonts because it builds its
                        ' vertices from them.
                        SaveGame(Filename)
                        CusText(0) = "Save point activated!"
                        CusLines = 1
                        TextTimer = SHUTTERSPEED
                        SetupFonts()
                        Bbx.PlayWave(19, True)
                    ElseIf Terrain(0) = ChrW(&H13) Then
                        ' &H13 and &H15 both hand AssignEvent the tile under the first matching
                        ' corner, in corner order 0 to 3.
                        AssignEvent(Self.X \ 20, Self.Y \ 20)
                    ElseIf Terrain(1) = ChrW(&H13) Then
                        AssignEvent((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                    ElseIf Terrain(2) = ChrW(&H13) Then
                        AssignEvent(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                    ElseIf Terrain(3) = ChrW(&H13) Then
                        AssignEvent((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                    ElseIf Terrain(0) = ChrW(&H15) Then
                        AssignEvent(Self.X \ 20, Self.Y \ 20)
                    ElseIf Terrain(1) = ChrW(&H15) Then
                        AssignEvent((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                    ElseIf Terrain(2) = ChrW(&H15) Then
                        AssignEvent(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                    ElseIf Terrain(3) = ChrW(&H15) Then
                        AssignEvent((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                    Else
                        ' Without flame boots, death needs at least three of the four corners on
                        ' '^', &H8D or '~'. Two corners, as when straddling an edge, are survived.
                        If HasFlameBoots = False Then
                            Dim FogCount As Integer = 0
                            For Each T As Char In Terrain
                                If T = "^"c OrElse T = ChrW(&H8D) OrElse T = "~"c Then
                                    FogCount += 1
                                End If
                            Next
                            If FogCount >= 3 Then
                                Dispmode = DispModes.Death
                                SecTick = 0
                            End If
                        End If
                    End If
                End If
            End If

            ' SHigh stays set while any corner remains on a SustChars tile and clears once none
            ' is.
            If SustChars.IndexOf(Terrain(0)) < 0 AndAlso SustChars.IndexOf(Terrain(1)) < 0 AndAlso SustChars.IndexOf(Terrain(2)) < 0 AndAlso SustChars.IndexOf(Terrain(3)) < 0 Then
                SHigh = False
            End If

            ' TeleportCooldown only counts down inside this block, so it does not run down while
            ' the player stands still.
            If TeleportCooldown > 0 Then
                TeleportCooldown -= 1
            End If

        End If

        ' The view follows the controlled bullet, or else the player. ViewTile places the target
        ' 20 tiles from the left and 15 from the top, and ViewOffset holds the pixels within the
        ' tile. It is clamped to 0 to 80 and 0 to 60 with the offset zeroed there: X = 130 gives
        ' tile 6, -14, clamped to 0, while X = 1013 gives tile 30 with offset 13.
        If Controlling >= 0 Then
            ViewTile.X = Bullets(Controlling).X \ 20 - 20
            ViewTile.Y = Bullets(Controlling).Y \ 20 - 15
            ViewOffset.X = Bullets(Controlling).X Mod 20
            ViewOffset.Y = Bullets(Controlling).Y Mod 20
            If ViewTile.X < 0 Then
                ViewTile.X = 0
                ViewOffset.X = 0
            ElseIf ViewTile.X >= 80 Then
                ViewTile.X = 80
                ViewOffset.X = 0
            End If
            If ViewTile.Y < 0 Then
                ViewTile.Y = 0
                ViewOffset.Y = 0
            ElseIf ViewTile.Y >= 60 Then
                ViewTile.Y = 60
                ViewOffset.Y = 0
            End If
        Else
            ViewTile.X = Self.X \ 20 - 20
            ViewTile.Y = Self.Y \ 20 - 15
            ViewOffset.X = Self.X Mod 20
            ViewOffset.Y = Self.Y Mod 20
            If ViewTile.X < 0 Then
                ViewTile.X = 0
                ViewOffset.X = 0
            ElseIf ViewTile.X >= 80 Then
                ViewTile.X = 80
                ViewOffset.X = 0
            End If
            If ViewTile.Y < 0 Then
                ViewTile.Y = 0
                ViewOffset.Y = 0
            ElseIf ViewTile.Y >= 60 Then
                ViewTile.Y = 60
                ViewOffset.Y = 0
            End If
        End If

        ' Clearing Pushed here means a push never carries over into the next pass.
        Pushed = False
    End Sub

    ''' <summary>
    ''' Looks up the tiles under the four corners of a SpecSize-pixel box and reports whether any
    ''' tile code occurs in Mask. Assigning a map string to a Char keeps its first character. An
    ''' empty Mask always gives False.
    ''' </summary>
    Private Function GenCollDet(ByVal Mask As String, ByVal X As Integer, ByVal Y As Integer, ByVal SpecSize As Integer) As Boolean
        Dim Terrain(3) As Char

        Terrain(0) = Map(X \ 20, Y \ 20, MapID)
        Terrain(1) = Map((X + SpecSize - 1) \ 20, Y \ 20, MapID)
        Terrain(2) = Map(X \ 20, (Y + SpecSize - 1) \ 20, MapID)
        Terrain(3) = Map((X + SpecSize - 1) \ 20, (Y + SpecSize - 1) \ 20, MapID)

        Return (Mask.IndexOfAny(Terrain) >= 0)
    End Function

    ''' <summary>
    ''' Blocks movement to the right. Walls on the left-side corners (0 and 2) come from
    ''' SrcBRightWll, and walls on the right-side corners (1 and 3) from DesBRightWll. When the box
    ''' spans two tile rows, the top-right and bottom-right corners use the corner lists instead.
    ''' The result defaults to False.
    ''' </summary>
    Private Function RightCollDet(ByVal X As Integer, ByVal Y As Integer, ByVal SpecSize As Integer) As Boolean
        Dim ChrDetTrain(3) As Char
        ChrDetTrain(0) = Map(X \ 20, Y \ 20, MapID)
        ChrDetTrain(1) = Map((X + SpecSize - 1) \ 20, Y \ 20, MapID)
        ChrDetTrain(2) = Map(X \ 20, (Y + SpecSize - 1) \ 20, MapID)
        ChrDetTrain(3) = Map((X + SpecSize - 1) \ 20, (Y + SpecSize - 1) \ 20, MapID)

        If SrcBRightWll.IndexOf(ChrDetTrain(0)) >= 0 Then RightCollDet = True
        If SrcBRightWll.IndexOf(ChrDetTrain(2)) >= 0 Then RightCollDet = True
        If Y Mod 20 <= 20 - SpecSize Then
            If DesBRightWll.IndexOf(ChrDetTrain(1)) >= 0 Then RightCollDet = True
            If DesBRightWll.IndexOf(ChrDetTrain(3)) >= 0 Then RightCollDet = True
        Else
            If DesBRightUpCrnWll.IndexOf(ChrDetTrain(1)) >= 0 Then RightCollDet = True
            If DesBRightDnCrnWll.IndexOf(ChrDetTrain(3)) >= 0 Then RightCollDet = True
        End If
        ' A box still inside one tile column is never blocked. With SpecSize 16, X = 43 gives 3 <=
        ' 4, so False, while X = 45 gives 5 > 4 and the tests stand.
        If X Mod 20 <= 20 - SpecSize Then RightCollDet = False
    End Function

    ''' <summary>
    ''' Mirror of RightCollDet: source walls on the right corners, destination walls on the left
    ''' corners. The row-span test is the same, and the final column test clears the result.
    ''' </summary>
    Private Function LeftCollDet(ByVal X As Integer, ByVal Y As Integer, ByVal SpecSize As Integer) As Boolean
        Dim ChrDetTrain(3) As Char
        ChrDetTrain(0) = Map(X \ 20, Y \ 20, MapID)
        ChrDetTrain(1) = Map((X + SpecSize - 1) \ 20, Y \ 20, MapID)
        ChrDetTrain(2) = Map(X \ 20, (Y + SpecSize - 1) \ 20, MapID)
        ChrDetTrain(3) = Map((X + SpecSize - 1) \ 20, (Y + SpecSize - 1) \ 20, MapID)

        If SrcBLeftWll.IndexOf(ChrDetTrain(1)) >= 0 Then LeftCollDet = True
        If SrcBLeftWll.IndexOf(ChrDetTrain(3)) >= 0 Then LeftCollDet = True
        If Y Mod 20 <= 20 - SpecSize Then
            If DesBLeftWll.IndexOf(ChrDetTrain(0)) >= 0 Then LeftCollDet = True
            If DesBLeftWll.IndexOf(ChrDetTrain(2)) >= 0 Then LeftCollDet = True
        Else
            If DesBLeftUpCrnWll.IndexOf(ChrDetTrain(0)) >= 0 Then LeftCollDet = True
            If DesBLeftDnCrnWll.IndexOf(ChrDetTrain(2)) >= 0 Then LeftCollDet = True
        End If
        If X Mod 20 <= 20 - SpecSize Then LeftCollDet = False
    End Function

    ''' <summary>
    ''' Same scheme on the vertical axis: source walls on the bottom corners and destination walls
    ''' on the top corners. The corner lists apply when the box spans two columns, and a box inside
    ''' one tile row is never blocked.
    ''' </summary>
    Private Function UpCollDet(ByVal X As Integer, ByVal Y As Integer, ByVal SpecSize As Integer) As Boolean
        Dim ChrDetTrain(3) As Char
        ChrDetTrain(0) = Map(X \ 20, Y \ 20, MapID)
        ChrDetTrain(1) = Map((X + SpecSize - 1) \ 20, Y \ 20, MapID)
        ChrDetTrain(2) = Map(X \ 20, (Y + SpecSize - 1) \ 20, MapID)
        ChrDetTrain(3) = Map((X + SpecSize - 1) \ 20, (Y + SpecSize - 1) \ 20, MapID)

        If SrcBUpWll.IndexOf(ChrDetTrain(2)) >= 0 Then UpCollDet = True
        If SrcBUpWll.IndexOf(ChrDetTrain(3)) >= 0 Then UpCollDet = True
        If X Mod 20 <= 20 - SpecSize Then
            If DesBUpWll.IndexOf(ChrDetTrain(0)) >= 0 Then UpCollDet = True
            If DesBUpWll.IndexOf(ChrDetTrain(1)) >= 0 Then UpCollDet = True
        Else
            If DesBUpLfCrnWll.IndexOf(ChrDetTrain(0)) >= 0 Then UpCollDet = True
            If DesBUpRtCrnWll.IndexOf(ChrDetTrain(1)) >= 0 Then UpCollDet = True
        End If
        If Y Mod 20 <= 20 - SpecSize Then UpCollDet = False
    End Function

    ''' <summary>
    ''' Mirror of UpCollDet: source walls on the top corners and destination walls on the bottom
    ''' corners, with the same span and row tests.
    ''' </summary>
    Private Function DownCollDet(ByVal X As Integer, ByVal Y As Integer, ByVal SpecSize As Integer) As Boolean
        Dim ChrDetTrain(3) As Char
        ChrDetTrain(0) = Map(X \ 20, Y \ 20, MapID)
        ChrDetTrain(1) = Map((X + SpecSize - 1) \ 20, Y \ 20, MapID)
        ChrDetTrain(2) = Map(X \ 20, (Y + SpecSize - 1) \ 20, MapID)
        ChrDetTrain(3) = Map((X + SpecSize - 1) \ 20, (Y + SpecSize - 1) \ 20, MapID)

        If SrcBDownWll.IndexOf(ChrDetTrain(0)) >= 0 Then DownCollDet = True
        If SrcBDownWll.IndexOf(ChrDetTrain(1)) >= 0 Then DownCollDet = True
        If X Mod 20 <= 20 - SpecSize Then
            If DesBDownWll.IndexOf(ChrDetTrain(2)) >= 0 Then DownCollDet = True
            If DesBDownWll.IndexOf(ChrDetTrain(3)) >= 0 Then DownCollDet = True
        Else
            If DesBDownLfCrnWll.IndexOf(ChrDetTrain(2)) >= 0 Then DownCollDet = True
            If DesBDownRtCrnWll.IndexOf(ChrDetTrain(3)) >= 0 Then DownCollDet = True
        End If
        If Y Mod 20 <= 20 - SpecSize Then DownCollDet = False
    End Function

    ''' <summary>
    ''' Escape is handled in every display mode. The first press sets ExitCooldown to 60, and a
    ''' second press while it is still above zero clears Running.
    ''' </summary>
    Private Sub Form1_DirectionKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            If ExitCooldown > 0 Then
                Running = False
            Else
                ExitCooldown = 60
            End If
        End If

        ' Direction keys count only in Regular, Scroll and Death modes; other modes return here.
        If Dispmode = DispModes.Regular OrElse Dispmode = DispModes.Scroll OrElse Dispmode = DispModes.Death Then
        Else
            Exit Sub
        End If

        ' Keys are compared with the configurable LeftKey, UpKey, RightKey and DownKey, and each
        ' event sets at most one flag. This handler only sets flags and never clears them.
        If e.KeyCode = LeftKey Then
            GoLeft = True
        ElseIf e.KeyCode = UpKey Then
            GoUp = True
        ElseIf e.KeyCode = RightKey Then
            GoRight = True
        ElseIf e.KeyCode = DownKey Then
            GoDown = True
        End If
    End Sub

#End Region

#End Region

End Class
