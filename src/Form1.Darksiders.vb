' Runs the per-tick behaviour of the Darksider units that belong to the current map, and fires
' their bullets. HandleDarkside walks the Darksiders array once per call and dispatches on each
' unit's GeniusLevel (0-7). Every level works the same way: it turns the unit toward the player,
' steps it 4 px at a time, and takes back any step that a collision test rejects. Shots go through
' ShootDarksiderBullet, which claims the first free Bullets slot from index 3 and returns that
' index. Level 7 keeps its whole state machine packed into Bonus, and it uses that returned index
' to hold off re-planning while its last bullet is still in flight.
Option Explicit On

Imports System
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectSound
Imports System.Math


Partial Public Class Form1


    ''' <summary>
    ''' Reads and writes Darksiders, Bullets, Self, Tick, MapID and RNG in place and returns
    ''' nothing. Because every branch is keyed to Tick, each call is expected to represent exactly
    ''' one tick, and a level's period (16, 8, 30, 90, 75, 256 ticks) is counted in calls.
    ''' </summary>
    Private Sub HandleDarkside()
        Dim Tmp, Tmp1, Tmp2, Tmp3, Idx1 As Integer
        Dim ABCDs As String
        ' Blocking tile characters shared by every GenCollDet call below; level 7 state 16 appends
        ' WaveBlocker to this set for its lunge.
        ABCDs = OPPChars
        ' A hook of -1 skips all units; otherwise processing starts at the hook index instead of
        ' at 0.
        If DarksideIndexHook > -1 Then
            For Idx1 = DarksideIndexHook To DARKSIDERMAX
                ' Units must be ordered by MI. The loop stops at the first unit whose MI is above
                ' MapID, so units for this map have to follow the hook with no higher MI in
                ' between.
                If Darksiders(Idx1).MI <= MapID Then
                    If Darksiders(Idx1).Activated Then
                        ' Level 0 never moves. It re-aims every 16 ticks and fires every 150
                        ' ticks.
                        If Darksiders(Idx1).GeniusLevel = 0 Then
                            If Tick Mod 16 = 0 Then
                                ' Quadrant test with dx = Self.X - X and dy = Self.Y - Y. Tmp1 is
                                ' 1 when dx + dy > 0, and the next test asks whether dy > dx.
                                ' Example: dx = 10, dy = 30 gives both true, so Drxn = 3 (down).
                                ' dx = -30, dy = 10 gives Drxn = 0 (left). Drxn codes are 0 left,
                                ' 1 up, 2 right, 3 down, which matches the direction of the steps
                                ' elsewhere.
                                If Self.Y > (Darksiders(Idx1).Y - Self.X + Darksiders(Idx1).X) Then Tmp1 = 1 Else Tmp1 = 0
                                If Self.Y > (Darksiders(Idx1).Y + Self.X - Darksiders(Idx1).X) Then
                                    If Tmp1 = 1 Then Darksiders(Idx1).Drxn = 3 Else Darksiders(Idx1).Drxn = 0
                                Else
                                    If Tmp1 = 1 Then Darksiders(Idx1).Drxn = 2 Else Darksiders(Idx1).Drxn = 1
                                End If
                            ElseIf Tick Mod 150 = 71 Then
                                ' A tick that is 71 mod 150 is always odd, so it can never also be
                                ' 0 mod 16; the ElseIf therefore never swallows a shot.
                                ShootDarksiderBullet(Idx1)
                            End If
                        ElseIf Darksiders(Idx1).GeniusLevel = 1 Then
                            ' Level 1 re-aims every 8 ticks and then takes one 4 px step toward
                            ' the player's quadrant.
                            If Tick Mod 8 = 1 Then
                                If Self.Y > (Darksiders(Idx1).Y - Self.X + Darksiders(Idx1).X) Then Tmp1 = 1 Else Tmp1 = 0
                                If Self.Y > (Darksiders(Idx1).Y + Self.X - Darksiders(Idx1).X) Then
                                    If Tmp1 = 1 Then
                                        Darksiders(Idx1).Drxn = 3
                                        ' Move first, then test. If GenCollDet or the matching
                                        ' directional test reports a hit at the new position, the
                                        ' step is reversed, so the unit stays where it was that
                                        ' tick.
                                        Darksiders(Idx1).Y += 4
                                        If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).Y -= 4
                                        ElseIf DownCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).Y -= 4
                                        End If
                                    Else
                                        Darksiders(Idx1).Drxn = 0
                                        Darksiders(Idx1).X -= 4
                                        If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).X += 4
                                        ElseIf LeftCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).X += 4
                                        End If
                                    End If
                                Else
                                    If Tmp1 = 1 Then
                                        Darksiders(Idx1).Drxn = 2
                                        Darksiders(Idx1).X += 4
                                        If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).X -= 4
                                        ElseIf RightCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).X -= 4
                                        End If
                                    Else
                                        Darksiders(Idx1).Drxn = 1
                                        Darksiders(Idx1).Y -= 4
                                        If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).Y += 4
                                        ElseIf UpCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).Y += 4
                                        End If
                                    End If
                                End If
                                ' This sits inside the Mod 8 = 1 block but is still reachable: 256
                                ' is a multiple of 8, so every tick that is 1 mod 256 is also 1
                                ' mod 8.
                                If Tick Mod 256 = 1 Then ShootDarksiderBullet(Idx1)
                            End If
                        ElseIf Darksiders(Idx1).GeniusLevel = 2 Then
                            ' Level 2 stands still, re-aims every 30 ticks and fires
                            ' when the player is under 100 px away on either axis, that is, inside
                            ' a 199 px band.
                            If Tick Mod 30 = 1 Then
                                If Self.Y > (Darksiders(Idx1).Y - Self.X + Darksiders(Idx1).X) Then Tmp1 = 1 Else Tmp1 = 0
                                If Self.Y > (Darksiders(Idx1).Y + Self.X - Darksiders(Idx1).X) Then
                                    If Tmp1 = 1 Then Darksiders(Idx1).Drxn = 3 Else Darksiders(Idx1).Drxn = 0
                                Else
                                    If Tmp1 = 1 Then Darksiders(Idx1).Drxn = 2 Else Darksiders(Idx1).Drxn = 1
                                End If
                                If Self.X - Darksiders(Idx1).X < 100 AndAlso Darksiders(Idx1).X - Self.X < 100 Then
                                    ShootDarksiderBullet(Idx1)
                                ElseIf Self.Y - Darksiders(Idx1).Y < 100 AndAlso Darksiders(Idx1).Y - Self.Y < 100 Then
                                    ShootDarksiderBullet(Idx1)
                                End If
                            End If
                        ElseIf Darksiders(Idx1).GeniusLevel = 3 Then
                            ' Level 3 moves only vertically, every tick, toward the player's Y.
                            ' Equal Y means no step.
                            If Self.Y > Darksiders(Idx1).Y Then
                                Darksiders(Idx1).Y += 4
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Y -= 4
                                ElseIf DownCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Y -= 4
                                End If
                            ElseIf Self.Y < Darksiders(Idx1).Y Then
                                Darksiders(Idx1).Y -= 4
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Y += 4
                                ElseIf UpCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Y += 4
                                End If
                            End If
                            ' Faces left or right toward the player so that a shot travels
                            ' horizontally. An equal X counts as left.
                            If Self.X > Darksiders(Idx1).X Then
                                Darksiders(Idx1).Drxn = 2
                            Else
                                Darksiders(Idx1).Drxn = 0
                            End If
                            If Tick Mod 90 = 45 Then
                                ' Fires only at exact row alignment. With 4 px steps and a player
                                ' standing still, a gap of 6 settles into bouncing between +2 and
                                ' -2 and never fires, while a gap of 8 closes exactly.
                                If Darksiders(Idx1).Y = Self.Y Then ShootDarksiderBullet(Idx1)
                            End If
                        ElseIf Darksiders(Idx1).GeniusLevel = 4 Then
                            ' Level 4 mirrors level 3. It steps horizontally toward the player's X
                            ' and fires at exact column alignment.
                            If Self.X > Darksiders(Idx1).X Then
                                Darksiders(Idx1).X += 4
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).X -= 4
                                ElseIf RightCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).X -= 4
                                End If
                            ElseIf Self.X < Darksiders(Idx1).X Then
                                Darksiders(Idx1).X -= 4
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).X += 4
                                ElseIf LeftCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).X += 4
                                End If
                            End If
                            ' An equal Y counts as up, the same way level 3 treats an equal X as
                            ' left.
                            If Self.Y > Darksiders(Idx1).Y Then
                                Darksiders(Idx1).Drxn = 3
                            Else
                                Darksiders(Idx1).Drxn = 1
                            End If
                            If Tick Mod 90 = 45 Then
                                If Self.X = Darksiders(Idx1).X Then ShootDarksiderBullet(Idx1)
                            End If
                        ElseIf Darksiders(Idx1).GeniusLevel = 5 Then
                            ' Level 5 re-aims with the quadrant test every tick. Bonus here is an
                            ' axis flag: 0 means it is closing the vertical gap, 1 means the
                            ' horizontal one.
                            If Self.Y > (Darksiders(Idx1).Y - Self.X + Darksiders(Idx1).X) Then Tmp1 = 1 Else Tmp1 = 0
                            If Self.Y > (Darksiders(Idx1).Y + Self.X - Darksiders(Idx1).X) Then
                                If Tmp1 = 1 Then Darksiders(Idx1).Drxn = 3 Else Darksiders(Idx1).Drxn = 0
                            Else
                                If Tmp1 = 1 Then Darksiders(Idx1).Drxn = 2 Else Darksiders(Idx1).Drxn = 1
                            End If
                            ' In the vertical phase, being blocked or reaching the player's Y both
                            ' hand over to the horizontal phase.
                            If Darksiders(Idx1).Bonus = 0 Then
                                If Self.Y > Darksiders(Idx1).Y Then
                                    Darksiders(Idx1).Y += 4
                                    If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                        Darksiders(Idx1).Y -= 4
                                        Darksiders(Idx1).Bonus = 1
                                    ElseIf DownCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                        Darksiders(Idx1).Y -= 4
                                        Darksiders(Idx1).Bonus = 1
                                    End If
                                ElseIf Self.Y < Darksiders(Idx1).Y Then
                                    Darksiders(Idx1).Y -= 4
                                    If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                        Darksiders(Idx1).Y += 4
                                        Darksiders(Idx1).Bonus = 1
                                    ElseIf UpCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                        Darksiders(Idx1).Y += 4
                                        Darksiders(Idx1).Bonus = 1
                                    End If
                                Else
                                    ' Y already matches the player's, so the next tick switches to
                                    ' horizontal movement without stepping.
                                    Darksiders(Idx1).Bonus = 1
                                End If
                            Else
                                ' The horizontal phase ends only when X matches the player's,
                                ' which resets Bonus to 0. A blocked step sets Bonus to 1 again,
                                ' so the unit stays in this phase.
                                If Self.X > Darksiders(Idx1).X Then
                                    Darksiders(Idx1).X += 4
                                    If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                        Darksiders(Idx1).X -= 4
                                        Darksiders(Idx1).Bonus = 1
                                    ElseIf RightCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                        Darksiders(Idx1).X -= 4
                                        Darksiders(Idx1).Bonus = 1
                                    End If
                                ElseIf Self.X < Darksiders(Idx1).X Then
                                    Darksiders(Idx1).X -= 4
                                    If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                        Darksiders(Idx1).X += 4
                                        Darksiders(Idx1).Bonus = 1
                                    ElseIf LeftCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                        Darksiders(Idx1).X += 4
                                        Darksiders(Idx1).Bonus = 1
                                    End If
                                Else
                                    Darksiders(Idx1).Bonus = 0
                                End If
                            End If
                            ' Level 5 fires on its own fixed 75-tick clock, wherever it has moved.
                            If Tick Mod 75 = 60 Then
                                ShootDarksiderBullet(Idx1)
                            End If
                        ElseIf Darksiders(Idx1).GeniusLevel = 6 Then
                            ' Level 6 re-aims every tick, steps 4 px in the direction it now
                            ' faces, and fires every 75 ticks.
                            If Self.Y > (Darksiders(Idx1).Y - Self.X + Darksiders(Idx1).X) Then Tmp1 = 1 Else Tmp1 = 0
                            If Self.Y > (Darksiders(Idx1).Y + Self.X - Darksiders(Idx1).X) Then
                                If Tmp1 = 1 Then Darksiders(Idx1).Drxn = 3 Else Darksiders(Idx1).Drxn = 0
                            Else
                                If Tmp1 = 1 Then Darksiders(Idx1).Drxn = 2 Else Darksiders(Idx1).Drxn = 1
                            End If
                            ' Movement follows Drxn directly, so the unit heads for the player
                            ' along the dominant axis of the quadrant test.
                            If Darksiders(Idx1).Drxn = 3 Then
                                Darksiders(Idx1).Y += 4
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Y -= 4
                                ElseIf DownCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Y -= 4
                                End If
                            ElseIf Darksiders(Idx1).Drxn = 1 Then
                                Darksiders(Idx1).Y -= 4
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Y += 4
                                ElseIf UpCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Y += 4
                                End If
                            ElseIf Darksiders(Idx1).Drxn = 2 Then
                                Darksiders(Idx1).X += 4
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).X -= 4
                                ElseIf RightCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).X -= 4
                                End If
                            ElseIf Darksiders(Idx1).Drxn = 0 Then
                                Darksiders(Idx1).X -= 4
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).X += 4
                                ElseIf LeftCollDet(Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).X += 4
                                End If
                            End If
                            If Tick Mod 75 = 60 Then
                                ShootDarksiderBullet(Idx1)
                            End If
                        ElseIf Darksiders(Idx1).GeniusLevel = 7 Then
                            ' Level 7 packs its state into Bonus. Bits 0-2 hold the player's
                            ' octant, bits 3-5 the state (0, 8, 16, 24, 32), bits 6-11 a
                            ' countdown, and bits 12-17 a bullet slot. &H3FFC7 clears only the
                            ' state, and &H3F03F clears only the countdown.
                            Tmp1 = 0
                            ' State 0 is idle. While the countdown is nonzero the unit stands
                            ' still, and when it reaches zero the unit either waits again or plans
                            ' a new approach.
                            If (Darksiders(Idx1).Bonus And 56) = 0 Then
                                If (Darksiders(Idx1).Bonus And 4032) <> 0 Then
                                    ' Decrements the 6-bit countdown in place. Example: Bonus =
                                    ' &H1C0 holds 7, so the result holds 6 and the other fields
                                    ' are unchanged.
                                    Tmp1 = (Darksiders(Idx1).Bonus >> 6) And 63
                                    Tmp1 -= 1
                                    Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus And &H3F03F
                                    Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus Or (Tmp1 * 64)
                                    ' While idle, the unit snipes every 6 ticks if it is lined up.
                                    ' The column band is X in (Self.X - 20, Self.X + 16); for
                                    ' Self.X = 100 that accepts X from 81 to 115.
                                    If Tick Mod 6 = 0 Then
                                        If (Darksiders(Idx1).X < Self.X + 16 AndAlso Darksiders(Idx1).X > Self.X - 20) Then
                                            If Self.Y < Darksiders(Idx1).Y Then
                                                Darksiders(Idx1).Drxn = 1
                                                ShootDarksiderBullet(Idx1)
                                            ElseIf Self.Y > Darksiders(Idx1).Y Then
                                                Darksiders(Idx1).Drxn = 3
                                                ShootDarksiderBullet(Idx1)
                                            End If
                                        ElseIf (Darksiders(Idx1).Y < Self.Y + 16 AndAlso Darksiders(Idx1).Y > Self.Y - 20) Then
                                            If Self.X < Darksiders(Idx1).X Then
                                                Darksiders(Idx1).Drxn = 0
                                                ShootDarksiderBullet(Idx1)
                                            ElseIf Self.X > Darksiders(Idx1).X Then
                                                Darksiders(Idx1).Drxn = 2
                                                ShootDarksiderBullet(Idx1)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' The countdown has run out. Bits 12-17 name the last bullet
                                    ' this unit fired (20 when it found no free slot), and while
                                    ' it is still active the unit waits another RNG.Next(32)
                                    ' ticks (0-31; a 0 rechecks next tick). The Or works because
                                    ' the countdown field is zero here.
                                    Tmp1 = Darksiders(Idx1).Bonus \ 4096
                                    If Tmp1 <= BULLETSMAX AndAlso Bullets(Tmp1).Activated Then
                                        Tmp1 = RNG.Next(32)
                                        Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus Or (Tmp1 * 64)
                                    Else
                                        ' Bits 3-5 are zero in state 0, so this mask clears Bonus
                                        ' entirely, wiping the stored bullet slot before a new
                                        ' octant is chosen.
                                        Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus And 8
                                        ' This is the earlier quadrant test with 20 added, so Tmp1
                                        ' is 1 only when dx + dy > 20 rather than > 0.
                                        If Self.Y > (Darksiders(Idx1).Y - Self.X + Darksiders(Idx1).X + 20) Then Tmp1 = 1 Else Tmp1 = 0
                                        If Self.Y > (Darksiders(Idx1).Y + Self.X - Darksiders(Idx1).X) Then
                                            If Tmp1 = 1 Then Tmp1 = 3 Else Tmp1 = 0
                                        Else
                                            If Tmp1 = 1 Then Tmp1 = 2 Else Tmp1 = 1
                                        End If
                                        ' Splits each quadrant by the signs of dx and dy into
                                        ' octants numbered counterclockwise from east. 0 is
                                        ' right-dominant above, 1 up-dominant right, 2 up-dominant
                                        ' left, 3 left-dominant above, 4 left-dominant below, 5
                                        ' down-dominant left, 6 down-dominant right and 7
                                        ' right-dominant below.
                                        If Self.X > Darksiders(Idx1).X Then
                                            If Self.Y > Darksiders(Idx1).Y Then
                                                If Tmp1 = 2 Then Tmp1 = 7 Else Tmp1 = 6
                                            Else
                                                If Tmp1 = 2 Then Tmp1 = 0 Else Tmp1 = 1
                                            End If
                                        Else
                                            If Self.Y > Darksiders(Idx1).Y Then
                                                If Tmp1 = 0 Then Tmp1 = 4 Else Tmp1 = 5
                                            Else
                                                If Tmp1 = 0 Then Tmp1 = 3 Else Tmp1 = 2
                                            End If
                                        End If
                                        ' Enters state 8 with the octant in bits 0-2. The
                                        ' countdown is already zero, because this branch runs only
                                        ' after it has expired.
                                        Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC0) Or 8 Or Tmp1
                                    End If
                                End If
                            ElseIf (Darksiders(Idx1).Bonus And 56) = 8 Then
                                ' State 8 lines up with the player by stepping along the axis of
                                ' the smaller offset.
                                Tmp1 = Darksiders(Idx1).Bonus And 7
                                ' Manhattan distance before the step, compared after it to tell
                                ' whether the step helped.
                                Tmp2 = Abs(Self.X - Darksiders(Idx1).X) + Abs(Self.Y - Darksiders(Idx1).Y)

                                ' Octants 1 and 6 have the player mostly above or below but to the
                                ' right, so closing the small horizontal gap means stepping right;
                                ' the other pairs map the same way.
                                If Tmp1 = 1 OrElse Tmp1 = 6 Then 'right
                                    Darksiders(Idx1).Drxn = 2
                                    Darksiders(Idx1).X += 4
                                ElseIf Tmp1 = 0 OrElse Tmp1 = 3 Then 'up
                                    Darksiders(Idx1).Drxn = 1
                                    Darksiders(Idx1).Y -= 4
                                ElseIf Tmp1 = 2 OrElse Tmp1 = 5 Then 'left
                                    Darksiders(Idx1).Drxn = 0
                                    Darksiders(Idx1).X -= 4
                                Else
                                    Darksiders(Idx1).Drxn = 3
                                    Darksiders(Idx1).Y += 4
                                End If

                                ' A blocked alignment step is taken back, Drxn is reversed, and
                                ' the unit moves to state 32. Example: Drxn 0 (left) becomes (0 +
                                ' 2) Mod 4 = 2 (right).
                                If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7) Or 32
                                    If Darksiders(Idx1).Drxn = 0 Then
                                        Darksiders(Idx1).X += 4
                                    ElseIf Darksiders(Idx1).Drxn = 1 Then
                                        Darksiders(Idx1).Y += 4
                                    ElseIf Darksiders(Idx1).Drxn = 2 Then
                                        Darksiders(Idx1).X -= 4
                                    ElseIf Darksiders(Idx1).Drxn = 3 Then
                                        Darksiders(Idx1).Y -= 4
                                    End If
                                    Darksiders(Idx1).Drxn = (Darksiders(Idx1).Drxn + 2) Mod 4
                                ElseIf Tmp2 < Abs(Self.X - Darksiders(Idx1).X) + Abs(Self.Y - Darksiders(Idx1).Y) Then
                                    Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7) Or 32
                                Else
                                    ' Once inside the same 35-value column or row band used for
                                    ' sniping in state 0, the unit switches to state 16 to attack;
                                    ' otherwise it stays in state 8.
                                    If (Darksiders(Idx1).X < Self.X + 16 AndAlso Darksiders(Idx1).X > Self.X - 20) Then
                                        Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7) Or 16
                                    ElseIf (Darksiders(Idx1).Y < Self.Y + 16 AndAlso Darksiders(Idx1).Y > Self.Y - 20) Then
                                        Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7) Or 16
                                    End If
                                End If
                            ElseIf (Darksiders(Idx1).Bonus And 56) = 16 Then
                                Tmp1 = Darksiders(Idx1).Bonus And 7
                                ' State 16 faces the larger offset: octants 0/7 right, 1/2 up, 3/4
                                ' left, 5/6 down. It then lunges 4 px that way.
                                If Tmp1 = 0 OrElse Tmp1 = 7 Then
                                    Darksiders(Idx1).Drxn = 2
                                    Darksiders(Idx1).X += 4
                                ElseIf Tmp1 = 1 OrElse Tmp1 = 2 Then
                                    Darksiders(Idx1).Drxn = 1
                                    Darksiders(Idx1).Y -= 4
                                ElseIf Tmp1 = 3 OrElse Tmp1 = 4 Then
                                    Darksiders(Idx1).Drxn = 0
                                    Darksiders(Idx1).X -= 4
                                Else
                                    Darksiders(Idx1).Drxn = 3
                                    Darksiders(Idx1).Y += 4
                                End If
                                ' WaveBlocker tiles are added to the blocking set only for this
                                ' lunge, so the unit stops short of them before firing.
                                If GenCollDet(ABCDs & WaveBlocker, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                    Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7) Or 32
                                    If Darksiders(Idx1).Drxn = 0 Then
                                        Darksiders(Idx1).X += 4
                                    ElseIf Darksiders(Idx1).Drxn = 1 Then
                                        Darksiders(Idx1).Y += 4
                                    ElseIf Darksiders(Idx1).Drxn = 2 Then
                                        Darksiders(Idx1).X -= 4
                                    ElseIf Darksiders(Idx1).Drxn = 3 Then
                                        Darksiders(Idx1).Y -= 4
                                    End If
                                    ' After undoing the blocked lunge, facing is set back to the
                                    ' attack direction instead of reversed, then the unit moves to
                                    ' state 32.
                                    If Tmp1 = 0 OrElse Tmp1 = 7 Then
                                        Darksiders(Idx1).Drxn = 2
                                    ElseIf Tmp1 = 1 OrElse Tmp1 = 2 Then
                                        Darksiders(Idx1).Drxn = 1
                                    ElseIf Tmp1 = 3 OrElse Tmp1 = 4 Then
                                        Darksiders(Idx1).Drxn = 0
                                    Else
                                        Darksiders(Idx1).Drxn = 3
                                    End If
                                Else
                                    ' The slot index returned by ShootDarksiderBullet goes into
                                    ' bits 12-17. State 0 later tests that slot to decide whether
                                    ' to wait.
                                    Tmp1 = ShootDarksiderBullet(Idx1) * 4096
                                    ' &HFC7 keeps the octant and countdown and drops the previous
                                    ' bullet slot before the new one is ORed in with state 24.
                                    Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &HFC7) Or 24 Or Tmp1
                                End If
                            ElseIf (Darksiders(Idx1).Bonus And 56) = 24 Then
                                ' State 24 recoils. It moves 4 px opposite to Drxn, which undoes
                                ' the state-16 lunge, then turns around and goes to state 32.
                                If Darksiders(Idx1).Drxn = 0 Then
                                    Darksiders(Idx1).X += 4
                                ElseIf Darksiders(Idx1).Drxn = 1 Then
                                    Darksiders(Idx1).Y += 4
                                ElseIf Darksiders(Idx1).Drxn = 2 Then
                                    Darksiders(Idx1).X -= 4
                                ElseIf Darksiders(Idx1).Drxn = 3 Then
                                    Darksiders(Idx1).Y -= 4
                                End If
                                Darksiders(Idx1).Drxn = (Darksiders(Idx1).Drxn + 2) Mod 4
                                Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7) Or 32
                            ElseIf (Darksiders(Idx1).Bonus And 56) = 32 Then
                                ' Scan from the unit's tile, taken at its position plus 10
                                ' (half of a 20 px tile). Example: X = 47 gives (47 + 10) \ 20 =
                                ' 2. Facing follows the larger offset as in state 16, while Tmp3
                                ' picks the smaller-offset axis as in state 8.
                                Tmp1 = Darksiders(Idx1).Bonus And 7
                                Tmp = (Darksiders(Idx1).X + 10) \ 20
                                Tmp2 = (Darksiders(Idx1).Y + 10) \ 20
                                If Tmp1 = 0 OrElse Tmp1 = 7 Then
                                    Darksiders(Idx1).Drxn = 2
                                ElseIf Tmp1 = 1 OrElse Tmp1 = 2 Then
                                    Darksiders(Idx1).Drxn = 1
                                ElseIf Tmp1 = 3 OrElse Tmp1 = 4 Then
                                    Darksiders(Idx1).Drxn = 0
                                Else
                                    Darksiders(Idx1).Drxn = 3
                                End If
                                ' Tmp3 takes the minor-axis direction in Drxn coding (0 left, 1
                                ' up, 2 right, 3 down). It is reused below as the scan result: 1
                                ' means blocked, 3 means it reached the player.
                                If Tmp1 = 1 OrElse Tmp1 = 6 Then
                                    Tmp3 = 2
                                ElseIf Tmp1 = 0 OrElse Tmp1 = 3 Then
                                    Tmp3 = 1
                                ElseIf Tmp1 = 2 OrElse Tmp1 = 5 Then
                                    Tmp3 = 0
                                Else
                                    Tmp3 = 3
                                End If
                                ' Walks tile by tile from the unit's tile toward the player's tile
                                ' column. Reaching the map edge or a WaveBlocker tile sets 1, and
                                ' reaching either column the player's 16 px span covers sets 3.
                                If Tmp3 = 0 Then 'left
                                    While Tmp3 = 0
                                        ' The edge test comes first, so tile index 0 itself is
                                        ' never looked up in Map and the walk cannot step below
                                        ' it.
                                        If (Tmp = 0) Then Tmp3 = 1 Else If (WaveBlocker.IndexOf(Map(Tmp, Tmp2, MapID)) >= 0) Then Tmp3 = 1 Else If (Tmp = (Self.X + 16 - 1) \ 20 OrElse Tmp = (Self.X \ 20)) Then Tmp3 = 3 Else Tmp -= 1
                                    End While
                                ElseIf Tmp3 = 1 Then 'up
                                    ' Tmp3 is 1 on entry to this branch, so it has to be cleared
                                    ' or the loop would be skipped and read as blocked.
                                    Tmp3 = 0
                                    While Tmp3 = 0
                                        If (Tmp2 = 0) Then Tmp3 = 1 Else If (WaveBlocker.IndexOf(Map(Tmp, Tmp2, MapID)) >= 0) Then Tmp3 = 1 Else If (Tmp2 = (Self.Y + 16 - 1) \ 20 OrElse Tmp2 = (Self.Y \ 20)) Then Tmp3 = 3 Else Tmp2 -= 1
                                    End While
                                ElseIf Tmp3 = 2 Then 'right
                                    Tmp3 = 0
                                    While Tmp3 = 0
                                        ' The right scan stops at MX and the down scan at MY, the
                                        ' far edges, mirroring the zero checks used for left and
                                        ' up.
                                        If (Tmp = MX) Then Tmp3 = 1 Else If (WaveBlocker.IndexOf(Map(Tmp, Tmp2, MapID)) >= 0) Then Tmp3 = 1 Else If (Tmp = (Self.X \ 20) OrElse Tmp = (Self.X + 16 - 1) \ 20) Then Tmp3 = 3 Else Tmp += 1
                                    End While
                                Else
                                    Tmp3 = 0
                                    While Tmp3 = 0
                                        If (Tmp2 = MY) Then Tmp3 = 1 Else If (WaveBlocker.IndexOf(Map(Tmp, Tmp2, MapID)) >= 0) Then Tmp3 = 1 Else If (Tmp2 = (Self.Y \ 20)) Then Tmp3 = 3 Else If (Tmp2 = (Self.Y + 16 - 1) \ 20) Then Tmp3 = 3 Else Tmp2 += 1
                                    End While
                                End If
                                ' No clear minor-axis line to the player's column or row sends the
                                ' unit back to state 0 with a random wait of 0-31 ticks.
                                If Tmp3 = 1 Then
                                    Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7)
                                    Tmp1 = RNG.Next(32)
                                    Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus Or (Tmp1 * 64)
                                ElseIf (Darksiders(Idx1).X < 20 OrElse (Darksiders(Idx1).X > RBORDER OrElse (Darksiders(Idx1).Y < 20 OrElse Darksiders(Idx1).Y > DBORDER))) Then
                                    Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7)
                                    Tmp1 = RNG.Next(32)
                                    Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus Or (Tmp1 * 64)
                                Else
                                    ' With a clear line, the unit steps 4 px along the major axis
                                    ' toward the player and stays in state 32, rescanning every
                                    ' tick until it is blocked.
                                    If Darksiders(Idx1).Drxn = 0 Then
                                        Darksiders(Idx1).X -= 4
                                        If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7)
                                            Darksiders(Idx1).X += 4
                                            Tmp1 = RNG.Next(32)
                                            Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus Or (Tmp1 * 64)
                                        End If
                                    ElseIf Darksiders(Idx1).Drxn = 1 Then
                                        Darksiders(Idx1).Y -= 4
                                        If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7)
                                            Darksiders(Idx1).Y += 4
                                            Tmp1 = RNG.Next(32)
                                            Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus Or (Tmp1 * 64)
                                        End If
                                    ElseIf Darksiders(Idx1).Drxn = 2 Then
                                        Darksiders(Idx1).X += 4
                                        If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7)
                                            Darksiders(Idx1).X -= 4
                                            Tmp1 = RNG.Next(32)
                                            Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus Or (Tmp1 * 64)
                                        End If
                                    Else
                                        Darksiders(Idx1).Y += 4
                                        If GenCollDet(ABCDs, Darksiders(Idx1).X, Darksiders(Idx1).Y, 20) Then
                                            Darksiders(Idx1).Bonus = (Darksiders(Idx1).Bonus And &H3FFC7)
                                            Darksiders(Idx1).Y -= 4
                                            Tmp1 = RNG.Next(32)
                                            Darksiders(Idx1).Bonus = Darksiders(Idx1).Bonus Or (Tmp1 * 64)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Ends the loop at the first unit whose MI is past the current map; see the
                    ' ordering rule above.
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the Bullets slot used, or BULLETSMAX + 1 when every slot from 3 up is active, in
    ''' which case nothing is created and no sound or sparks play.
    ''' </summary>
    Private Function ShootDarksiderBullet(ByVal Idx As Integer) As Integer
        Dim Idx1 As Integer
        Dim R As Single
        Idx1 = 3
        ' Linear scan for the first inactive slot. Slots 0-2 are never handed out here.
        While Idx1 <= BULLETSMAX AndAlso Bullets(Idx1).Activated : Idx1 += 1 : End While
        If Idx1 <= BULLETSMAX Then
            ' The bullet starts at the unit's position and travels in the unit's current Drxn, so
            ' every caller sets Drxn before shooting.
            Bullets(Idx1) = New Bullet(Darksiders(Idx).X + 0, Darksiders(Idx).Y + 0, BULLETFLIGHTTIME, Darksiders(Idx).Drxn, Darksiders(Idx).Element, False)
            Bbx.PlayWave(16, True)
            ' Random angle in [0, 3.14). The two sparks fly in opposite directions along it at
            ' speed 5, for example R = 0 gives velocities (0, 5) and (0, -5).
            R = RNG.NextDouble * 3.14
            CreateSpark(Darksiders(Idx).X + 0, Darksiders(Idx).Y + 0, 5 * Sin(R), 5 * Cos(R))
            CreateSpark(Darksiders(Idx).X + 0, Darksiders(Idx).Y + 0, -5 * Sin(R), -5 * Cos(R))
        End If
        ' Only level 7 uses this value; the other levels ignore it.
        Return Idx1
    End Function

End Class
