' Handles the player's per-step movement on the tile map and what each step touches.
' KeyPressHandling moves the player 4 pixels along each requested axis, then runs an ordered chain
' of tests (lift, walls, screen edge, pushable blocks, NPCs) in which the first hit either undoes
' the step or starts a scroll; only a step that passes every test may flip gates and floor
' switches. Pushable blocks are moved by BlockSlider, which edits Map cells as strings whose first
' character is the top layer. Contact with an NPC is resolved by NPCollision, which opens a
' dialogue or a menu. All three work on Map at the current MapID, shared with the rest of Form1.
Imports System.Runtime.InteropServices
Partial Public Class Form1

    ''' <summary>
    ''' Tries to push the block on tile (X, Y) one tile in direction D and returns True only if it
    ''' moved. The source cell's first character must be "$" or ChrW(179). The push is refused at
    ''' the map bounds, when the destination tile hits the Str set, or when the wall tables forbid
    ''' it.
    ''' </summary>
    Private Function BlockSlider(ByVal X As Integer, ByVal Y As Integer, ByVal D As Direction) As Boolean
        ' Holds the characters of the default player wall set in KeyPressHandling plus the two
        ' block characters, so a block cannot slide onto another block.
        Dim Str As String = "3/?" & Chr(34) & "#_‹Ž’ºš›¸" & ChrW(157) & "ž´–1+,()*PRT`Š·‘Ÿ¡¨¥¦¶ñòóôõö÷øùúûüýþÿvwxy$³"
        ' RetVal starts True and every refusal below sets it False; Map is changed only on the
        ' path that leaves it True.
        Dim RetVal As Boolean = True
        Dim Holdchar As Char
        If Map(X, Y, MapID)(0) = "$"c OrElse Map(X, Y, MapID)(0) = ChrW(179) Then
            ' Holdchar keeps the block character so it can be put back on top of the destination
            ' after that cell has been rewritten.
            Holdchar = Map(X, Y, MapID)(0)
            Select Case D
                Case Direction.West
                    ' The destination column X - 1 must be at least 1. The East case allows up to
                    ' 118 and the South case up to 88, so a pushed block stays inside those
                    ' limits.
                    If X > 1 Then
                        ' GenCollDet works in pixels: tile (X - 1, Y) starts at ((X - 1) * 20, Y *
                        ' 20) and is tested as a 20-pixel square. For example, pushing tile (5, 3)
                        ' west tests the square at (80, 60).
                        If Not GenCollDet(Str, (X - 1) * 20, Y * 20, 20) Then
                            ' A source top character listed in SrcBLeftWll, or a destination top
                            ' character listed in DesBLeftWll, stops the push. Only the first
                            ' character of each cell is tested.
                            If SrcBLeftWll.IndexOf(Map(X, Y, MapID)(0)) < 0 Then
                                If DesBLeftWll.IndexOf(Map(X - 1, Y, MapID)(0)) < 0 Then
                                    ' A destination whose top character is in FireyChars has its
                                    ' whole string replaced by "%" for a "$" block or "Z" for the
                                    ' other block, and then the block is put on top. So a "$"
                                    ' pushed into fire leaves "$%", and CheckForClearedFires then
                                    ' runs on the updated map.
                                    If FireyChars.IndexOf(Map(X - 1, Y, MapID)(0)) >= 0 Then
                                        If Holdchar = "$"c Then
                                            Map(X - 1, Y, MapID) = "%"
                                        Else
                                            Map(X - 1, Y, MapID) = "Z"
                                        End If
                                        Map(X - 1, Y, MapID) = Holdchar & Map(X - 1, Y, MapID)
                                        CheckForClearedFires()
                                    Else
                                        ' Here the whole cell string, not only its first
                                        ' character, is looked up in Crevices. A match turns the
                                        ' cell into "=" and the block is not carried over, so it
                                        ' is used up.
                                        If Crevices.IndexOf(Map(X - 1, Y, MapID)) >= 0 Then
                                            Map(X - 1, Y, MapID) = "="
                                        Else
                                            ' Otherwise the block is stacked on the destination: a
                                            ' destination "a" becomes "$a" for a "$" block.
                                            Map(X - 1, Y, MapID) = Holdchar & Map(X - 1, Y, MapID)
                                        End If
                                    End If
                                    ' Dropping the first character lifts the block off the source
                                    ' and uncovers whatever was stacked under it. This runs for
                                    ' fire, crevice and plain destinations alike.
                                    Map(X, Y, MapID) = Map(X, Y, MapID).Substring(1)
                                Else
                                    RetVal = False
                                End If
                            Else
                                RetVal = False
                            End If
                        Else
                            RetVal = False
                        End If
                    Else
                        RetVal = False
                    End If
                ' North, East and South repeat the West logic with their own bound, neighbour
                ' offset and pair of wall tables.
                Case Direction.North
                    If Y > 1 Then
                        If Not GenCollDet(Str, X * 20, (Y - 1) * 20, 20) Then
                            If SrcBUpWll.IndexOf(Map(X, Y, MapID)(0)) < 0 Then
                                If DesBUpWll.IndexOf(Map(X, Y - 1, MapID)(0)) < 0 Then
                                    If FireyChars.IndexOf(Map(X, Y - 1, MapID)(0)) >= 0 Then
                                        If Holdchar = "$"c Then
                                            Map(X, Y - 1, MapID) = "%"
                                        Else
                                            Map(X, Y - 1, MapID) = "Z"
                                        End If
                                        Map(X, Y - 1, MapID) = Holdchar & Map(X, Y - 1, MapID)
                                        CheckForClearedFires()
                                    Else
                                        If Crevices.IndexOf(Map(X, Y - 1, MapID)) >= 0 Then
                                            Map(X, Y - 1, MapID) = "="
                                        Else
                                            Map(X, Y - 1, MapID) = Holdchar & Map(X, Y - 1, MapID)
                                        End If
                                    End If
                                    Map(X, Y, MapID) = Map(X, Y, MapID).Substring(1)
                                Else
                                    RetVal = False
                                End If
                            Else
                                RetVal = False
                            End If
                        Else
                            RetVal = False
                        End If
                    Else
                        RetVal = False
                    End If
                Case Direction.East
                    If X < 118 Then
                        If Not GenCollDet(Str, (X + 1) * 20, Y * 20, 20) Then
                            If SrcBRightWll.IndexOf(Map(X, Y, MapID)(0)) < 0 Then
                                If DesBRightWll.IndexOf(Map(X + 1, Y, MapID)(0)) < 0 Then
                                    If FireyChars.IndexOf(Map(X + 1, Y, MapID)(0)) >= 0 Then
                                        If Holdchar = "$"c Then
                                            Map(X + 1, Y, MapID) = "%"
                                        Else
                                            Map(X + 1, Y, MapID) = "Z"
                                        End If
                                        Map(X + 1, Y, MapID) = Holdchar & Map(X + 1, Y, MapID)
                                        CheckForClearedFires()
                                    Else
                                        If Crevices.IndexOf(Map(X + 1, Y, MapID)) >= 0 Then
                                            Map(X + 1, Y, MapID) = "="
                                        Else
                                            Map(X + 1, Y, MapID) = Holdchar & Map(X + 1, Y, MapID)
                                        End If
                                    End If
                                    Map(X, Y, MapID) = Map(X, Y, MapID).Substring(1)
                                Else
                                    RetVal = False
                                End If
                            Else
                                RetVal = False
                            End If
                        Else
                            RetVal = False
                        End If
                    Else
                        RetVal = False
                    End If
                Case Direction.South
                    If Y < 88 Then
                        If Not GenCollDet(Str, X * 20, (Y + 1) * 20, 20) Then
                            If SrcBDownWll.IndexOf(Map(X, Y, MapID)(0)) < 0 Then
                                If DesBDownWll.IndexOf(Map(X, Y + 1, MapID)(0)) < 0 Then
                                    If FireyChars.IndexOf(Map(X, Y + 1, MapID)(0)) >= 0 Then
                                        If Holdchar = "$"c Then
                                            Map(X, Y + 1, MapID) = "%"
                                        Else
                                            Map(X, Y + 1, MapID) = "Z"
                                        End If
                                        Map(X, Y + 1, MapID) = Holdchar & Map(X, Y + 1, MapID)
                                        CheckForClearedFires()
                                    Else
                                        If Crevices.IndexOf(Map(X, Y + 1, MapID)) >= 0 Then
                                            Map(X, Y + 1, MapID) = "="
                                        Else
                                            Map(X, Y + 1, MapID) = Holdchar & Map(X, Y + 1, MapID)
                                        End If
                                    End If
                                    Map(X, Y, MapID) = Map(X, Y, MapID).Substring(1)
                                Else
                                    RetVal = False
                                End If
                            Else
                                RetVal = False
                            End If
                        Else
                            RetVal = False
                        End If
                    Else
                        RetVal = False
                    End If
                ' Any other direction, or a source tile whose top is not a block, reports failure
                ' without touching Map.
                Case Else
                    RetVal = False
            End Select
        Else
            RetVal = False
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns True when the player overlaps an activated NPC on the current map, and switches the
    ''' display to that NPC's talk or menu.
    ''' </summary>
    Private Function NPCollision() As Boolean
        Dim IndexCtr As Integer
        Dim RetVal As Boolean
        ' A hook below 0 skips the scan, and the function returns False.
        If LightsideIndexHook > -1 Then
            IndexCtr = LightsideIndexHook
            ' The scan starts at LightsideIndexHook and stops at the first entry whose MI is past
            ' MapID. It therefore relies on Lightsiders being ordered by MI, with the hook at or
            ' before this map's first entry.
            While (IndexCtr < LIGHTSIDERMAX AndAlso Lightsiders(IndexCtr).MI <= MapID)
                If Lightsiders(IndexCtr).Activated = True Then
                    ' Box overlap with the player 16 pixels wide and the NPC 20 pixels wide. For
                    ' an NPC at X = 100 the player's X must be 85 to 119, and the same holds for
                    ' Y.
                    If Self.X > Lightsiders(IndexCtr).X - 16 AndAlso Lightsiders(IndexCtr).X > Self.X - 20 AndAlso Self.Y > Lightsiders(IndexCtr).Y - 16 AndAlso Lightsiders(IndexCtr).Y > Self.Y - 20 Then
                        ' The loop does not stop on a hit. When several activated NPCs overlap the
                        ' player, the last one in scan order sets what is shown.
                        RetVal = True
                        ' Dialogue starting with "Menu" is parsed into a menu and the cursor is
                        ' reset to 0. Any other text is shown as talk, with DlgTimer set to 15.
                        If Lightsiders(IndexCtr).Dialogue.StartsWith("Menu") = True Then
                            ParseMenuString(Lightsiders(IndexCtr).Dialogue)
                            Dispmode = DispModes.MenuTime
                            Cursorloc = 0
                        Else
                            CusText(0) = Lightsiders(IndexCtr).Dialogue
                            Dispmode = DispModes.TalkingTime
                            DlgTimer = 15
                        End If
                    End If
                End If
                IndexCtr += 1
            End While
        End If
        ' RetVal keeps its default False when no overlap is found.
        Return RetVal
    End Function

    ''' <summary>
    ''' Moves the player one 4-pixel step per requested direction and resolves what the new position
    ''' touches. ProcLeft takes precedence over ProcRight and ProcUp over ProcDown, but one
    ''' horizontal and one vertical step can both run in the same call. AutoFace makes SDir follow
    ''' the step.
    ''' </summary>
    Private Sub KeyPressHandling(ByVal ProcLeft As Boolean, ByVal ProcUp As Boolean, ByVal ProcRight As Boolean, ByVal ProcDown As Boolean, ByVal AutoFace As Boolean)
        Dim SlotVal As Integer
        Dim SwitchHit As Boolean
        Dim SelfWallCollStr As String
        ' Picks the wall set the player is tested against; the first match wins. WeaponCycler 5
        ' uses FishWall. Any jet fuel, or SHigh with a raft, uses NoJetChars. A raft alone uses
        ' GeneralWall, and SHigh alone and the default case use literal sets.
        If WeaponCycler = 5 Then
            SelfWallCollStr = FishWall
        ElseIf JetFuel > 0 Then
            SelfWallCollStr = NoJetChars
        ElseIf SHigh = True AndAlso HasRaft = True Then
            SelfWallCollStr = NoJetChars
        ElseIf SHigh = True Then
            ' Every character of this set is also in the default set below, so SHigh only removes
            ' obstacles.
            SelfWallCollStr = "/?" & Chr(34) & "#’º›¸ñòóôõö÷øùúûüýþÿvwxy"
        ElseIf HasRaft = True Then
            SelfWallCollStr = GeneralWall
        Else
            SelfWallCollStr = "3/?" & Chr(34) & "#_‹Ž’ºš›¸" & ChrW(157) & "ž´–1+,()*PRT`Š·‘Ÿ¡¨¥¦¶ñòóôõö÷øùúûüýþÿvwxy"
        End If
        If ProcLeft = True Then
            If AutoFace = True Then
                SDir = Direction.West
            End If
            ' Snaps X down to the next multiple of 4, or moves a full 4 when already aligned: X =
            ' 22 goes to 20 and X = 20 goes to 16. Keeping X on multiples of 4 lets the X Mod 20
            ' gate and switch tests below match.
            If Self.X Mod 4 = 0 Then
                Self.X -= 4
            Else
                Self.X -= Self.X Mod 4
            End If
            ' SelfColWithLift returns 255 when there is no lift slot. SelfLift is reset to 255
            ' before the result is stored, so leaving a lift clears it.
            SlotVal = SelfColWithLift()
            SelfLift = 255
            If SlotVal <> 255 Then
                SelfLift = CByte(SlotVal)
                ' While on a lift only NoJetChars can stop the step. The edge, block, NPC, gate
                ' and switch tests of this chain are skipped.
                If HasRaft = True Then
                    If GenCollDet(NoJetChars, Self.X, Self.Y, 16) = True Then
                        Self.Offset(4, 0)
                    End If
                Else
                    If GenCollDet(NoJetChars, Self.X, Self.Y, 16) = True Then
                        Self.Offset(4, 0)
                    End If
                End If
            ElseIf GenCollDet(SelfWallCollStr, Self.X, Self.Y, 16) = True Then
                Self.Offset(4, 0)
            ElseIf LeftCollDet(Self.X, Self.Y, 16) = True AndAlso JetFuel = 0 Then
                Self.Offset(4, 0)
            ElseIf Self.X = 4 Then
                ' Reaching X = 4 switches the display to a westward scroll instead of moving the
                ' player back, and SecTick is reset with it.
                Dispmode = DispModes.Scroll
                SecTick = 0
                ScrollDir = Direction.West
            ElseIf Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "$"c Then
                ' Only tiles under the leading edge are checked for blocks: first the one at the
                ' top corner, then the one at Y + 15. If BlockSlider refuses, the player is pushed
                ' back. Self.X \ 20 is the column under the left edge, so X = 36 gives column 1.
                If BlockSlider(Self.X \ 20, Self.Y \ 20, Direction.West) = False Then
                    Self.Offset(4, 0)
                End If
            ElseIf Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "$"c Then
                If BlockSlider(Self.X \ 20, (Self.Y + 16 - 1) \ 20, Direction.West) = False Then
                    Self.Offset(4, 0)
                End If
            ElseIf Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = ChrW(179) Then
                If BlockSlider(Self.X \ 20, Self.Y \ 20, Direction.West) = False Then
                    Self.Offset(4, 0)
                End If
            ElseIf Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = ChrW(179) Then
                If BlockSlider(Self.X \ 20, (Self.Y + 16 - 1) \ 20, Direction.West) = False Then
                    Self.Offset(4, 0)
                End If
            ElseIf NPCollision() = True Then
                ' Touching an NPC stops the step after NPCollision has already switched the
                ' display.
                Self.Offset(4, 0)
            Else
                ' Gates fire only when X Mod 20 is 16, which with 4-pixel steps happens on the
                ' first step that brings the left edge into a "U", "V" or "W" tile. Walking across
                ' such a tile therefore swaps its gate pair once, not on every step.
                If (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso (Self.X Mod 20) = 16 Then
                    SwapGates("O"c, "P"c)
                    Bbx.PlayWave(6, True)
                ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso (Self.X Mod 20) = 16 Then
                    SwapGates("Q"c, "R"c)
                    Bbx.PlayWave(6, True)
                ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso (Self.X Mod 20) = 16 Then
                    SwapGates("S"c, "T"c)
                    Bbx.PlayWave(6, True)
                Else
                    ' With X Mod 20 = 4 the right edge X + 15 has just left column (X + 16) \ 20,
                    ' so these tests act on the switch tile the player has just stepped off. For
                    ' example, X = 24 checks column 2.
                    If Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "[" AndAlso (Self.X Mod 20) = 4 Then
                        Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "ñ"
                        SwitchHit = True
                    End If
                    If Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "[" AndAlso (Self.X Mod 20) = 4 Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "ñ"
                        SwitchHit = True
                    End If
                    ' Testing "[" first, then "\", then "]" advances each tile one stage per step
                    ' ("]" to "\", "\" to "[", "[" to "ñ"). A tile changed by a later test is not
                    ' caught by an earlier one in the same call. Only reaching "ñ" sets SwitchHit.
                    If Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "\" AndAlso (Self.X Mod 20) = 4 Then
                        Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "["
                    End If
                    If Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "\" AndAlso (Self.X Mod 20) = 4 Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "["
                    End If
                    If Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "]" AndAlso (Self.X Mod 20) = 4 Then
                        Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "\"
                    End If
                    If Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "]" AndAlso (Self.X Mod 20) = 4 Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "\"
                    End If
                End If
            End If
        ElseIf ProcRight = True Then
            If AutoFace = True Then
                SDir = Direction.East
            End If
            ' Rounds X up to the next multiple of 4 (22 goes to 24), or adds 4 when already
            ' aligned.
            If Self.X Mod 4 = 0 Then
                Self.X += 4
            Else
                Self.X += (4 - (Self.X Mod 4))
            End If
            SlotVal = SelfColWithLift()
            SelfLift = 255
            If SlotVal <> 255 Then
                SelfLift = CByte(SlotVal)
                If HasRaft = True Then
                    If GenCollDet(NoJetChars, Self.X, Self.Y, 16) = True Then
                        Self.Offset(-4, 0)
                    End If
                Else
                    If GenCollDet(NoJetChars, Self.X, Self.Y, 16) = True Then
                        Self.Offset(-4, 0)
                    End If
                End If
            ElseIf GenCollDet(SelfWallCollStr, Self.X, Self.Y, 16) = True Then
                Self.Offset(-4, 0)
            ElseIf RightCollDet(Self.X, Self.Y, 16) = True AndAlso JetFuel = 0 Then
                Self.Offset(-4, 0)
            ElseIf Self.X = RBORDER Then
                ' RBORDER is the right-hand counterpart of X = 4 and starts an eastward scroll.
                Dispmode = DispModes.Scroll
                SecTick = 0
                ScrollDir = Direction.East
            ElseIf Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "$"c Then
                ' Moving right, the leading edge is X + 15. For example, X = 28 has its right edge
                ' at 43, which is in column 2.
                If BlockSlider((Self.X + 16 - 1) \ 20, Self.Y \ 20, Direction.East) = False Then
                    Self.Offset(-4, 0)
                End If
            ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "$"c Then
                If BlockSlider((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, Direction.East) = False Then
                    Self.Offset(-4, 0)
                End If
            ElseIf Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = ChrW(179) Then
                If BlockSlider((Self.X + 16 - 1) \ 20, Self.Y \ 20, Direction.East) = False Then
                    Self.Offset(-4, 0)
                End If
            ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = ChrW(179) Then
                If BlockSlider((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, Direction.East) = False Then
                    Self.Offset(-4, 0)
                End If
            ElseIf NPCollision() = True Then
                Self.Offset(-4, 0)
            Else
                ' X Mod 20 = 8 puts the right edge X + 15 three pixels into the next column, which
                ' is the first step into a gate tile from the left.
                If (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso (Self.X Mod 20) = 8 Then
                    SwapGates("O"c, "P"c)
                    Bbx.PlayWave(6, True)
                ElseIf (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso (Self.X Mod 20) = 8 Then
                    SwapGates("Q"c, "R"c)
                    Bbx.PlayWave(6, True)
                ElseIf (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso (Self.X Mod 20) = 8 Then
                    SwapGates("S"c, "T"c)
                    Bbx.PlayWave(6, True)
                Else
                    ' At X Mod 20 = 0, column (X - 4) \ 20 is the one the left edge has just left,
                    ' mirroring the left-hand switch tests.
                    If Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "[" AndAlso (Self.X Mod 20) = 0 Then
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "ñ"
                        SwitchHit = True
                    End If
                    If Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "[" AndAlso (Self.X Mod 20) = 0 Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "ñ"
                        SwitchHit = True
                    End If
                    If Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "\" AndAlso (Self.X Mod 20) = 0 Then
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "["
                    End If
                    If Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "\" AndAlso (Self.X Mod 20) = 0 Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "["
                    End If
                    If Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "]" AndAlso (Self.X Mod 20) = 0 Then
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "\"
                    End If
                    If Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "]" AndAlso (Self.X Mod 20) = 0 Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "\"
                    End If
                End If
            End If
        End If
        If ProcUp = True Then
            If AutoFace = True Then
                SDir = Direction.North
            End If
            ' Same snapping as for X, applied to Y, so the Y Mod 20 tests below stay on multiples
            ' of 4.
            If Self.Y Mod 4 = 0 Then
                Self.Y -= 4
            Else
                Self.Y -= Self.Y Mod 4
            End If
            SlotVal = SelfColWithLift()
            SelfLift = 255
            If SlotVal <> 255 Then
                SelfLift = CByte(SlotVal)
                If HasRaft = True Then
                    If GenCollDet(NoJetChars, Self.X, Self.Y, 16) = True Then
                        Self.Offset(0, 4)
                    End If
                Else
                    If GenCollDet(NoJetChars, Self.X, Self.Y, 16) = True Then
                        Self.Offset(0, 4)
                    End If
                End If
            ElseIf GenCollDet(SelfWallCollStr, Self.X, Self.Y, 16) = True Then
                Self.Offset(0, 4)
            ElseIf UpCollDet(Self.X, Self.Y, 16) = True AndAlso JetFuel = 0 Then
                Self.Offset(0, 4)
            ElseIf Self.Y = 4 Then
                ' Unlike the horizontal edges, a vertical edge reached during an ongoing scroll
                ' only undoes the step and does not restart the scroll.
                If Dispmode = DispModes.Scroll Then
                    Self.Offset(0, 4)
                Else
                    Dispmode = DispModes.Scroll
                    SecTick = 0
                    ScrollDir = Direction.North
                End If
            ElseIf Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "$"c Then
                If BlockSlider(Self.X \ 20, Self.Y \ 20, Direction.North) = False Then
                    Self.Offset(0, 4)
                End If
            ElseIf Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "$"c Then
                If BlockSlider((Self.X + 16 - 1) \ 20, Self.Y \ 20, Direction.North) = False Then
                    Self.Offset(0, 4)
                End If
            ElseIf Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = ChrW(179) Then
                If BlockSlider(Self.X \ 20, Self.Y \ 20, Direction.North) = False Then
                    Self.Offset(0, 4)
                End If
            ElseIf Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = ChrW(179) Then
                If BlockSlider((Self.X + 16 - 1) \ 20, Self.Y \ 20, Direction.North) = False Then
                    Self.Offset(0, 4)
                End If
            ElseIf NPCollision() = True Then
                Self.Offset(0, 4)
            Else
                ' Same once-per-crossing rule on Y: Y Mod 20 = 16 as the top edge enters a gate
                ' tile.
                If (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "U"c) AndAlso (Self.Y Mod 20) = 16 Then
                    SwapGates("O"c, "P"c)
                    Bbx.PlayWave(6, True)
                ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "V"c) AndAlso (Self.Y Mod 20) = 16 Then
                    SwapGates("Q"c, "R"c)
                    Bbx.PlayWave(6, True)
                ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "W"c) AndAlso (Self.Y Mod 20) = 16 Then
                    SwapGates("S"c, "T"c)
                    Bbx.PlayWave(6, True)
                Else
                    ' Y Mod 20 = 4 selects row (Y + 16) \ 20, the row the bottom edge has just
                    ' left.
                    If Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "[" AndAlso (Self.Y Mod 20) = 4 Then
                        Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "ñ"
                        SwitchHit = True
                    End If
                    If Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "[" AndAlso (Self.Y Mod 20) = 4 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "ñ"
                        SwitchHit = True
                    End If
                    If Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "\" AndAlso (Self.Y Mod 20) = 4 Then
                        Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "["
                    End If
                    If Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "\" AndAlso (Self.Y Mod 20) = 4 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "["
                    End If
                    If Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "]" AndAlso (Self.Y Mod 20) = 4 Then
                        Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "\"
                    End If
                    If Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "]" AndAlso (Self.Y Mod 20) = 4 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "\"
                    End If
                End If
            End If
        ElseIf ProcDown = True Then
            If AutoFace = True Then
                SDir = Direction.South
            End If
            If Self.Y Mod 4 = 0 Then
                Self.Y += 4
            Else
                Self.Y += (4 - (Self.Y Mod 4))
            End If
            SlotVal = SelfColWithLift()
            SelfLift = 255
            If SlotVal <> 255 Then
                SelfLift = CByte(SlotVal)
                If HasRaft = True Then
                    If GenCollDet(NoJetChars, Self.X, Self.Y, 16) = True Then
                        Self.Offset(0, -4)
                    End If
                Else
                    If GenCollDet(NoJetChars, Self.X, Self.Y, 16) = True Then
                        Self.Offset(0, -4)
                    End If
                End If
            ElseIf GenCollDet(SelfWallCollStr, Self.X, Self.Y, 16) = True Then
                Self.Offset(0, -4)
            ElseIf DownCollDet(Self.X, Self.Y, 16) = True AndAlso JetFuel = 0 Then
                Self.Offset(0, -4)
            ElseIf Self.Y = DBORDER Then
                ' DBORDER is the bottom counterpart of Y = 4 and follows the same ongoing-scroll
                ' rule.
                If Dispmode = DispModes.Scroll Then
                    Self.Offset(0, -4)
                Else
                    Dispmode = DispModes.Scroll
                    SecTick = 0
                    ScrollDir = Direction.South
                End If
            ElseIf Map(Self.X \ 20, ((Self.Y + 16) - 1) \ 20, MapID)(0) = "$"c Then
                ' Moving down, the leading edge is Y + 15, checked under both the left column and
                ' the right column X + 15.
                If BlockSlider(Self.X \ 20, ((Self.Y + 16) - 1) \ 20, Direction.South) = False Then
                    Self.Offset(0, -4)
                End If
            ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "$"c Then
                If BlockSlider((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, Direction.South) = False Then
                    Self.Offset(0, -4)
                End If
            ElseIf Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = ChrW(179) Then
                If BlockSlider(Self.X \ 20, (Self.Y + 16 - 1) \ 20, Direction.South) = False Then
                    Self.Offset(0, -4)
                End If
            ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = ChrW(179) Then
                If BlockSlider((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, Direction.South) = False Then
                    Self.Offset(0, -4)
                End If
            ElseIf NPCollision() = True Then
                Self.Offset(0, -4)
            Else
                ' Y Mod 20 = 8 places the bottom edge Y + 15 three pixels into the next row, which
                ' is the first step into a gate tile from above.
                If (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso (Self.Y Mod 20) = 8 Then
                    SwapGates("O"c, "P"c)
                    Bbx.PlayWave(6, True)
                ElseIf (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso (Self.Y Mod 20) = 8 Then
                    SwapGates("Q"c, "R"c)
                    Bbx.PlayWave(6, True)
                ElseIf (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso (Self.Y Mod 20) = 8 Then
                    SwapGates("S"c, "T"c)
                    Bbx.PlayWave(6, True)
                Else
                    ' Y Mod 20 = 0 selects the row the top edge has just left.
                    If Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "[" AndAlso (Self.Y Mod 20) = 0 Then
                        Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "ñ"
                        SwitchHit = True
                    End If
                    If Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "[" AndAlso (Self.Y Mod 20) = 0 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "ñ"
                        SwitchHit = True
                    End If
                    If Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "\" AndAlso (Self.Y Mod 20) = 0 Then
                        Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "["
                    End If
                    If Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "\" AndAlso (Self.Y Mod 20) = 0 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "["
                    End If
                    If Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "]" AndAlso (Self.Y Mod 20) = 0 Then
                        Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "\"
                    End If
                    If Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "]" AndAlso (Self.Y Mod 20) = 0 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "\"
                    End If
                End If
            End If
        End If
        ' After a switch reaches "ñ", the whole current map from 0 to MX and 0 to MY is scanned.
        ' Any cell still exactly equal to "[", "\" or "]" clears the flag, so EventIndicator
        ' becomes 1350 only once no such cell is left.
        If SwitchHit = True Then
            For Y As Integer = 0 To MY
                For X As Integer = 0 To MX
                    If Map(X, Y, MapID) = "[" OrElse Map(X, Y, MapID) = "\" Then
                        SwitchHit = False
                    ElseIf Map(X, Y, MapID) = "]" Then
                        SwitchHit = False
                    End If
                Next
            Next
            If SwitchHit = True Then
                EventIndicator = 1350
            End If
        End If
    End Sub

End Class
