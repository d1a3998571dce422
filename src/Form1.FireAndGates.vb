' Advances the tile map held in Map by one step for the current MapID, driven by the shared Tick
' counter. A first pass over every cell does several things: it spreads fire, counts down "~"
' cells, and sets the Fan flags when a fan has a clear line to Self. It also fires camera events
' and flips timed tiles. Right and down spreads are written as marker tiles during this pass, and
' a second pass turns them into their final tiles. The second pass also applies the 480-tick cycle
' of tile swaps.
Imports Microsoft.DirectX.DirectSound

Partial Public Class Form1

    ''' <summary>
    ''' A map cell counts as burnable when Burnables.IndexOf finds its value in this string. Fire
    ''' and "^" spread only into such cells.
    ''' </summary>
    Private Const Burnables As String = "0267894ABCDEFGHIJKLMNOQS=abcdefghijklmn#"",.-"

    Private Sub FireAndGates()
        Dim D As Integer
        Dim Z As Integer
        Dim OldStuff As String
        Dim NewStuff As String

        ' The flags are cleared on every call, so after the scan they report only fans that reach
        ' Self on this tick.
        FanLeft = False
        FanUp = False
        FanRight = False
        FanDown = False
        For Y As Integer = 0 To MY
            For X As Integer = 0 To MX
                If Map(X, Y, MapID) = ChrW(&H8D) Then
                    ' Border cells are skipped so that X-1, X+1, Y-1 and Y+1 stay inside 0..MX and
                    ' 0..MY. Fire on the map edge therefore never spreads.
                    If X > 0 AndAlso Y > 0 AndAlso X < MX AndAlso Y < MY Then
                        If Burnables.IndexOf(Map(X - 1, Y, MapID)) >= 0 Then
                            Map(X - 1, Y, MapID) = ChrW(&H8D)
                        End If
                        If Burnables.IndexOf(Map(X, Y - 1, MapID)) >= 0 Then
                            Map(X, Y - 1, MapID) = ChrW(&H8D)
                        End If
                        ' Cells to the right and below have not been scanned yet. Writing &H8D
                        ' there would let them spread again in this same pass, so they get the
                        ' &H94 marker instead, which the second pass turns into fire. Left and up
                        ' cells were already visited and can take &H8D directly.
                        If Burnables.IndexOf(Map(X + 1, Y, MapID)) >= 0 Then
                            Map(X + 1, Y, MapID) = ChrW(&H94)
                        End If
                        If Burnables.IndexOf(Map(X, Y + 1, MapID)) >= 0 Then
                            Map(X, Y + 1, MapID) = ChrW(&H94)
                        End If
                    End If
                ElseIf Map(X, Y, MapID).Chars(0) = "~"c Then
                    ' The number after "~" drops by a random 0 to 4 each call. For example, "~7"
                    ' with a roll of 3 becomes "~4". Once the result goes below 0, the cell
                    ' becomes "%".
                    D = RNG.Next(5)
                    D = Integer.Parse(Map(X, Y, MapID).Substring(1)) - D

                    If D < 0 Then
                        Map(X, Y, MapID) = "%"
                    Else
                        Map(X, Y, MapID) = "~" + D.ToString
                    End If
                ElseIf Map(X, Y, MapID).Chars(0) = ChrW(&HB4) Then
                    ' Self overlaps the fan's 20-pixel column, so the fan pushes vertically.
                    ' Otherwise the ElseIf below checks for overlap with the fan's row.
                    If Self.X > 20 * X - 16 AndAlso Self.X < 20 * (X + 1) Then
                        Z = 13

                        If Self.Y > 20 * Y Then
                            Z = Y + 1
                            ' Walks tile by tile from the fan toward Self and stops at a
                            ' WaveBlocker tile or past Self's position. For example, with the fan
                            ' at Y=3 and Self.Y=95, Z moves from 4 (80<=95) to 5 (100>95). If tile
                            ' 4 were a blocker, the walk would stop at Z=4 and 80>95 would fail
                            ' the check below.
                            While Z * 20 <= CInt(Self.Y) AndAlso WaveBlocker.IndexOf(Map(X, Z, MapID).Chars(0)) < 0
                                Z += 1
                            End While
                            ' The walk ended beyond Self only when no blocker lay between the fan
                            ' and Self.
                            If CInt(Z * 20) > Self.Y Then
                                FanDown = True
                                Bbx.PlayWave(15, True)
                            End If
                        Else
                            Z = Y - 1
                            ' This is the mirror walk upward for when Self is at or above the
                            ' fan's row.
                            While Z * 20 >= CInt(Self.Y) AndAlso WaveBlocker.IndexOf(Map(X, Z, MapID).Chars(0)) < 0
                                Z -= 1
                            End While
                            If CInt(Z * 20) < Self.Y Then
                                FanUp = True
                                Bbx.PlayWave(15, True)
                            End If
                        End If
                    ElseIf Self.Y > 20 * Y - 16 AndAlso Self.Y < 20 * (Y + 1) Then
                        Z = 20

                        If Self.X > 20 * X Then
                            Z = X + 1
                            While Z * 20 <= CInt(Self.X) AndAlso WaveBlocker.IndexOf(Map(Z, Y, MapID).Chars(0)) < 0
                                Z += 1
                            End While
                            If CInt(Z * 20) > Self.X Then
                                FanRight = True
                                Bbx.PlayWave(15, True)
                            End If
                        Else
                            Z = X - 1
                            While Z * 20 >= CInt(Self.X) AndAlso WaveBlocker.IndexOf(Map(Z, Y, MapID).Chars(0)) < 0
                                Z -= 1
                            End While
                            If CInt(Z * 20) < Self.X Then
                                FanLeft = True
                                Bbx.PlayWave(15, True)
                            End If
                        End If
                    End If
                End If
                ' Camera tiles are checked after the branches above on the same cell, and only
                ' while CameraCooldown is 0. Setting SHUTTERSPEED blocks any further camera hit
                ' until the cooldown returns to 0.
                If CameraCooldown = 0 AndAlso (Map(X, Y, MapID) = "›" OrElse Map(X, Y, MapID) = "š") Then
                    If Self.X > 20 * X - 16 AndAlso Self.X < 20 * (X + 1) Then
                        Z = 13

                        If Self.Y > 20 * Y Then
                            Z = Y + 1
                            While Z * 20 <= CInt(Self.Y) AndAlso WaveBlocker.IndexOf(Map(X, Z, MapID).Chars(0)) < 0
                                Z += 1
                            End While
                            If CInt(Z * 20) > Self.Y Then
                                ' A "›" camera sets EventIndicator to 1200 whenever Self is in its
                                ' clear line. A "š" camera sets it to 1400 only when SDir faces
                                ' back toward the camera; here Self is below it and facing North.
                                If Map(X, Y, MapID) = "›" Then
                                    EventIndicator = 1200
                                    CameraCooldown = SHUTTERSPEED
                                ElseIf SDir = Direction.North Then
                                    EventIndicator = 1400
                                    CameraCooldown = SHUTTERSPEED
                                End If
                            End If
                        Else
                            Z = Y - 1
                            While Z * 20 >= CInt(Self.Y) AndAlso WaveBlocker.IndexOf(Map(X, Z, MapID).Chars(0)) < 0
                                Z -= 1
                            End While
                            If CInt(Z * 20) < Self.Y Then
                                If Map(X, Y, MapID) = "›" Then
                                    EventIndicator = 1200
                                    CameraCooldown = SHUTTERSPEED
                                ElseIf SDir = Direction.South Then
                                    EventIndicator = 1400
                                    CameraCooldown = SHUTTERSPEED
                                End If
                            End If
                        End If
                    ElseIf Self.Y > 20 * Y - 16 AndAlso Self.Y < 20 * (Y + 1) Then
                        Z = 20

                        If Self.X > 20 * X Then
                            Z = X + 1
                            While Z * 20 <= CInt(Self.X) AndAlso WaveBlocker.IndexOf(Map(Z, Y, MapID).Chars(0)) < 0
                                Z += 1
                            End While
                            If CInt(Z * 20) > Self.X Then
                                If Map(X, Y, MapID) = "›" Then
                                    EventIndicator = 1200
                                    CameraCooldown = SHUTTERSPEED
                                ElseIf SDir = Direction.West Then
                                    EventIndicator = 1400
                                    CameraCooldown = SHUTTERSPEED
                                End If
                            End If
                        Else
                            Z = X - 1
                            While Z * 20 >= CInt(Self.X) AndAlso WaveBlocker.IndexOf(Map(Z, Y, MapID).Chars(0)) < 0
                                Z -= 1
                            End While
                            If CInt(Z * 20) < Self.X Then
                                If Map(X, Y, MapID) = "›" Then
                                    EventIndicator = 1200
                                    CameraCooldown = SHUTTERSPEED
                                ElseIf SDir = Direction.East Then
                                    EventIndicator = 1400
                                    CameraCooldown = SHUTTERSPEED
                                End If
                            End If
                        End If
                    End If
                End If
                ' Every 60 ticks, X and Y tiles swap with each other. The ElseIf keeps a cell from
                ' being flipped twice.
                If Tick Mod 60 = 0 Then
                    If Map(X, Y, MapID).Chars(0) = "X"c Then
                        Map(X, Y, MapID) = "Y"
                    ElseIf Map(X, Y, MapID).Chars(0) = "Y"c Then
                        Map(X, Y, MapID) = "X"
                    End If
                End If
                ' "^" spreads only every 120 ticks, using the same border rule and neighbor order
                ' as fire.
                If Tick Mod 120 = 0 Then
                    If Map(X, Y, MapID) = "^" Then
                        If X > 0 AndAlso Y > 0 AndAlso X < MX AndAlso Y < MY Then
                            If Burnables.IndexOf(Map(X - 1, Y, MapID)) >= 0 Then
                                Map(X - 1, Y, MapID) = "^"
                            End If
                            If Burnables.IndexOf(Map(X, Y - 1, MapID)) >= 0 Then
                                Map(X, Y - 1, MapID) = "^"
                            End If
                            If Burnables.IndexOf(Map(X + 1, Y, MapID)) >= 0 Then
                                ' &H1A is the right/down marker for "^", for the same single-pass
                                ' reason as &H94. The second pass restores it to "^".
                                Map(X + 1, Y, MapID) = ChrW(&H1A)
                            End If
                            If Burnables.IndexOf(Map(X, Y + 1, MapID)) >= 0 Then
                                Map(X, Y + 1, MapID) = ChrW(&H1A)
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' The 480-tick cycle has eight phases, one every 60 ticks, and each phase picks one tile
        ' to replace. In the first half, &H17, &H19 and &H18 become "ñA", "ñB" and "ñC", and &H17
        ' is done again. In the second half, "ñC", "ñB" and "ñA" revert, and "ñC" is done again.
        ' On ticks that are not a multiple of 60, neither variable is assigned.
        Z = Tick Mod 480
        If Z = 0 Then
            OldStuff = ChrW(&H17)
            NewStuff = "ñA"
        ElseIf Z = 60 Then
            OldStuff = ChrW(&H19)
            NewStuff = "ñB"
        ElseIf Z = 120 Then
            OldStuff = ChrW(&H18)
            NewStuff = "ñC"
        ElseIf Z = 180 Then
            OldStuff = ChrW(&H17)
            NewStuff = "ñA"
        ElseIf Z = 240 Then
            OldStuff = "ñC"
            NewStuff = ChrW(&H18)
        ElseIf Z = 300 Then
            OldStuff = "ñB"
            NewStuff = ChrW(&H19)
        ElseIf Z = 360 Then
            OldStuff = "ñA"
            NewStuff = ChrW(&H17)
        ElseIf Z = 420 Then
            OldStuff = "ñC"
            NewStuff = ChrW(&H18)
        End If
        ' The second pass runs after all spreading is finished. Because the marker checks come
        ' first in the ElseIf chain, a marker cell is only converted and never also swapped.
        For Y As Integer = 0 To MY
            For X As Integer = 0 To MX
                If Map(X, Y, MapID) = ChrW(&H1A) Then
                    Map(X, Y, MapID) = "^"
                ElseIf Map(X, Y, MapID) = OldStuff Then
                    Map(X, Y, MapID) = NewStuff
                ElseIf Map(X, Y, MapID) = ChrW(&H94) Then
                    Map(X, Y, MapID) = ChrW(&H8D)
                End If
            Next
        Next
    End Sub

End Class
