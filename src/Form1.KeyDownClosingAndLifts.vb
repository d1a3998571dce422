' Handles the keyboard and window-close signals that stop the main loop, and moves the skilift
' platforms each frame, carrying the player who stands on one. Escape and closing the form both
' clear Running. SkiPsn drives the lift path: it asks SelfColWithLift which lift overlaps Self,
' using the positions left by the previous call. It notes that lift's position, rebuilds every
' Skilift entry for the current MapID from Tick, then adds the lift's displacement to Self. The
' state shared here is the Skilift and SkiHigh arrays, Self, SelfLift, MapID and Tick. The carry
' only works because collision is tested before the lifts are repositioned.
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Microsoft.DirectX.DirectSound

Partial Public Class Form1

    ''' <summary>
    ''' Escape only clears Running and every other key is ignored here; the stop itself happens
    ''' wherever Running is next read.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then Running = False
    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Closing clears the same flag as Escape, so closing the window stops the loop too. While
        ' the loop runs the close waits for it: the loop frees the device and closes the form.
        e.Cancel = Running
        ' e.Cancel must take Running's value before the flag is cleared; swapping these two lines
        ' would make e.Cancel always False and let the close go through mid-loop.
        Running = False
    End Sub

    ''' <summary>
    ''' Returns the index of the first lift whose box overlaps the player's, or 255 when none does.
    ''' Each axis gets an interval overlap test, with the player spanning 16 units from Self and a
    ''' lift spanning 20 units from its Skilift point. Example: Self at (1000,1730) and a lift at
    ''' (1010,1740) pass all four tests, since 1010&lt;=1016, 1000&lt;=1030, 1740&lt;=1746 and
    ''' 1730&lt;=1760.
    ''' </summary>
    Private Function SelfColWithLift() As Integer
        Dim li As Integer
        ' 255 is the no-lift result; SkiPsn rejects it with its SelfLift < 9 checks.
        SelfColWithLift = 255
        For li = 0 To LIFTSMAX
            ' The test sits at the top of the loop, so once a match is stored the next pass exits
            ' at once. The lowest matching index wins and higher lifts are never examined; a match
            ' on the last index simply ends the loop.
            If SelfColWithLift <> 255 Then Exit Function
            If Skilift(li).X <= Self.X + 16 Then
                If Self.X <= Skilift(li).X + 20 Then
                    If Skilift(li).Y <= Self.Y + 16 Then
                        If Self.Y <= Skilift(li).Y + 20 Then
                            SelfColWithLift = li
                        End If
                    End If
                End If
            End If
        Next li
    End Function

    ''' <summary>
    ''' Must be called once per frame with the lift positions from the previous call still in
    ''' Skilift, because those old positions are what the carry is measured from.
    ''' </summary>
    Private Sub SkiPsn()
        'move self if on skilift
        SelfLift = SelfColWithLift()
        Dim selflastlift As Point
        ' Any index of 9 or above, including the 255 no-lift value, skips the carry. selflastlift
        ' is then left at its default and is not read at the end either.
        If SelfLift < 9 Then
            selflastlift.X = Skilift(SelfLift).X
            selflastlift.Y = Skilift(SelfLift).Y
        End If
        ' Every lift is parked at (-3200,-3200) on each call, far from any coordinate used below.
        ' Lifts that a map's case does not set, and all lifts on a map with no case, stay there
        ' where the player cannot overlap them. No case places Skilift(0), so it is always parked
        ' after this call.
        Dim li As Byte
        For li = 0 To LIFTSMAX
            Skilift(li).X = -3200
            Skilift(li).Y = -3200
            ' SkiHigh is only zeroed here; no case below writes it, so every entry is 0 when this
            ' method returns.
            SkiHigh(li) = 0
        Next li
        ' Each case puts a lift at a base coordinate plus an amplitude times a periodic function
        ' of Tick. The "/" operator gives a fractional result, so the argument advances smoothly
        ' and a larger divisor means slower motion. CSng narrows that argument to Single for the
        ' wave helpers.
        Select Case MapID
            ' Lifts 1 and 3 use the same wave while lift 2 subtracts it, so lift 2 moves opposite
            ' to the other two along the same row at Y 1740.
            Case Is = 0
                Skilift(1).Y = 1740
                Skilift(1).X = 1000 + 80 * HexagonWave(CSng(Tick / 96))
                Skilift(2).Y = 1740
                Skilift(2).X = 980 - 80 * HexagonWave(CSng(Tick / 96))
                Skilift(3).Y = 1740
                Skilift(3).X = 640 + 80 * HexagonWave(CSng(Tick / 96))
            Case Is = 3
                Skilift(1).Y = 300
                Skilift(1).X = 1200 + 180 * HexagonWave(CSng(Tick / 96))
                Skilift(2).Y = 1060
                Skilift(2).X = 1680 + 180 * Math.Sin(Tick / 55)
            Case Is = 4
                Skilift(1).X = 1860
                Skilift(1).Y = 1340 + 130 * HexagonWave(CSng(Tick / 140))
            Case Is = 8
                ' X goes through PosFilter while Y uses the plain cosine, both with divisor 55, so
                ' the two axes keep a common phase.
                Skilift(1).X = 1540 + 160 * PosFilter(CSng(Math.Sin(Tick / 55)))
                Skilift(1).Y = 1100 + 160 * Math.Cos(Tick / 55)
            Case Is = 9
                Skilift(1).X = 400 + 180 * Math.Sin(Tick / 48)
                Skilift(1).Y = 1680
            Case Is = 10
                Skilift(1).X = 1080 + 120 * TriangleWave(CSng(1 + Tick / 192))
                Skilift(1).Y = 760 + 40 * TriangleWave(CSng(1 + Tick / 32))
                Skilift(2).X = 2040 + 100 * HexagonWave(CSng(+Tick / 64))
                Skilift(2).Y = 700 + 80 * HexagonWave(CSng(1 + Tick / 64))
            Case Is = 11
                Skilift(1).X = 600 + 120 * TriangleWave(CSng(Tick / 120))
                Skilift(1).Y = 760 + 200 * HexagonWave(CSng(1.5 + Tick / 60))
            Case Is = 12
                Skilift(1).X = 1200 + 80 * TriangleWave(CSng(Tick / 100))
                Skilift(1).Y = 640 + 40 * HexagonWave(CSng(0.5 + Tick / 50))
            Case Is = 15
                ' Sine on X and cosine on Y with equal amplitude and divisor trace a circle of
                ' radius 130 around (590,990). At Tick 0 the lift is at (590,1120).
                Skilift(1).X = 590 + 130 * Math.Sin(Tick / 80)
                Skilift(1).Y = 990 + 130 * Math.Cos(Tick / 80)
                Skilift(2).X = 1100 + 220 * HexagonWave(CSng(Tick / 88))
                Skilift(2).Y = 960
            Case Is = 16
                Skilift(1).X = 1400 + 640 * TriangleWave(CSng(Tick / 450))
                Skilift(1).Y = 1160
                Skilift(2).X = 620 + 140 * HexagonWave(CSng(Tick / 60))
                Skilift(2).Y = 1440
                Skilift(3).X = 660 + 60 * TriangleWave(CSng(Tick / 30))
                Skilift(3).Y = 1160
            Case Is = 30
                Skilift(1).X = 800
                Skilift(1).Y = 800 + 140 * HexagonWave(CSng(Tick / 160))
            Case Is = 32
                Skilift(1).X = 740 + 160 * HexagonWave(CSng(Tick / 90))
                Skilift(1).Y = 820
            Case Is = 33
                Skilift(1).X = 1940
                Skilift(1).Y = 1160 + 100 * TriangleWave(CSng(Tick / 60))
            Case Is = 35
                Skilift(1).X = 1740 + 100 * TriangleWave(CSng(Tick / 100))
                Skilift(1).Y = 1120 - 100 * TriangleWave(CSng(Tick / 100))
            Case Is = 40
                Skilift(1).X = 1420 + 100 * HexagonWave(CSng(Tick / 40))
                Skilift(1).Y = 480 + 10 * HexagonWave(CSng(Tick / 40 + 1))
            Case Is = 51
                ' Y uses half the divisor of X, so it oscillates twice per X cycle and the path is
                ' a figure-eight. X ranges 220 to 440 and Y 400 to 600.
                Skilift(1).X = 330 + 110 * Math.Sin(Tick / 80)
                Skilift(1).Y = 500 + 100 * Math.Sin(Tick / 40)
            Case Is = 53
                Skilift(1).X = 640 + 130 * HexagonWave(CSng(Tick / 120))
                Skilift(1).Y = 520 + 130 * HexagonWave(CSng(Tick / 120 + 1))
                Skilift(2).X = 1100
                Skilift(2).Y = 660 + 140 * HexagonWave(CSng(Tick / 80))
                Skilift(3).X = 1100 + 90 * HexagonWave(CSng(Tick / 64))
                Skilift(3).Y = 360
                Skilift(4).X = 1520 + 80 * HexagonWave(CSng(Tick / 64))
                Skilift(4).Y = 360 + 20 * Math.Sin(Tick / 16)
                Skilift(5).X = 1660
                Skilift(5).Y = 1140 + 80 * HexagonWave(CSng(Tick / 40))
                Skilift(6).X = 1120 + 520 * TripointWave(CSng(Tick / 250))
                Skilift(6).Y = 1360
            Case Is = 54
                Skilift(1).X = 1880 + 140 * HexagonWave(CSng(Tick / 40))
                Skilift(1).Y = 1280
            Case Is = 55
                Skilift(1).X = 440
                Skilift(1).Y = 1220 + 110 * HexagonWave(CSng(Tick / 60))
                Skilift(2).X = 1460 + 200 * Math.Cos(Tick / 100)
                Skilift(2).Y = 1420 + 200 * Math.Sin(Tick / 100)
            Case Is = 58
                Skilift(1).X = 420 + 240 * Math.Cos(Tick / 70)
                ' Squaring the sine keeps the Y offset between 0 and 240. Y is 1240 at both ends
                ' of the X swing (180 and 660) and 1480 in its middle, so the lift rides an arc.
                Skilift(1).Y = 1240 + 240 * Math.Pow(Math.Sin(Tick / 70), 2)
                Skilift(2).X = 1180 + 90 * HexagonWave(CSng(Tick / 48))
                Skilift(2).Y = 100
                Skilift(3).X = 1400 + 90 * HexagonWave(CSng(Tick / 60))
                Skilift(3).Y = 140 + 90 * HexagonWave(CSng(Tick / 60))
                Skilift(4).X = 1360 + 80 * HexagonWave(CSng(Tick / 100 + 0.5))
                Skilift(4).Y = 1420 - 80 * HexagonWave(CSng(Tick / 100))
            Case Is = 59
                Skilift(1).X = 1420 + 340 * Math.Sin(Tick / 110)
                Skilift(1).Y = 460
                Skilift(2).X = 1880
                Skilift(2).Y = 1280 + 100 * Math.Cos(Tick / 50)
            Case Is = 60
                Skilift(1).X = 1160
                ' The squared sine keeps Y between 1040 and 1640; it spends as long near each end
                ' as the plain sine would, but covers the range twice per sine period.
                Skilift(1).Y = 1040 + 600 * Math.Pow(Math.Sin(Tick / 200), 2)
            Case Is = 65
                Skilift(1).X = 2300
                Skilift(1).Y = 940 + 140 * HexagonWave(CSng(Tick / 75))
            Case Is = 68
                Skilift(1).X = 1220
                Skilift(1).Y = 680 - 80 * HexagonWave(CSng(Tick / 50))
            Case Is = 74
                Skilift(1).X = 140 + 200 * HexagonWave(CSng(Tick / 150))
                Skilift(1).Y = 1680
            Case Is = 88
                Skilift(1).X = 780 + 110 * HexagonWave(CSng(Tick / 80))
                Skilift(1).Y = 860
            Case Is = 91
                Skilift(1).X = 1240 + 100 * HexagonWave(CSng(Tick / 50))
                Skilift(1).Y = 640
                Skilift(2).X = 140 + 100 * HexagonWave(CSng(Tick / 50))
                Skilift(2).Y = 760
            Case Is = 93
                Skilift(1).X = 500 + 100 * ScaleneWave(CSng(Tick / 45))
                Skilift(1).Y = 1380
                Skilift(2).X = 860 + 100 * ScaleneWave(CSng(Tick / 45))
                Skilift(2).Y = 1380

            Case Is = 95
                ' This map uses indices 1 to 8, the highest a carry accepts through SelfLift < 9.
                ' Lift 2 shares lift 1's period, but its argument is shifted by 0.5 and its larger
                ' amplitude is subtracted.
                Skilift(1).X = 1340 + 320 * TripointWave(CSng(Tick / 160))
                Skilift(1).Y = 220
                Skilift(2).X = 1060 - 400 * TripointWave(CSng(Tick / 160 - 0.5))
                Skilift(2).Y = 220
                Skilift(3).X = 1220
                Skilift(3).Y = 400 + 160 * HexagonWave(CSng(Tick / 72))
                Skilift(4).X = 940 + 140 * HexagonWave(CSng(Tick / 144))
                Skilift(4).Y = 740
                Skilift(5).X = 100 + 240 * TripointWave(CSng(Tick / 80))
                Skilift(5).Y = 920
                Skilift(6).X = 1420 + 60 * HexagonWave(CSng(Tick / 100))
                Skilift(6).Y = 1120
                Skilift(7).X = 1620 - 60 * Math.Cos(Tick / 100)
                Skilift(7).Y = 1120 + 60 * Math.Sin(Tick / 100)
                Skilift(8).X = 1700 + 40 * HexagonWave(CSng(Tick / 50))
                Skilift(8).Y = 1120 + 40 * HexagonWave(CSng(Tick / 50))
            Case Is = 97
                Skilift(1).X = 620
                Skilift(1).Y = 460 + 80 * HexagonWave(CSng(Tick / 150))
            Case Is = 102
                Skilift(1).X = 600 + 100 * HexagonWave(CSng(Tick / 100))
                Skilift(1).Y = 500
            Case Is = 112
                ' Lift 1 adds a wave term with divisor 40 to a circle of radius 60 with divisor
                ' 80, so its path combines both motions.
                Skilift(1).X = 280 + 60 * HexagonWave(CSng(Tick / 40)) + 60 * Math.Sin(Tick / 80)
                Skilift(1).Y = 960 + 60 * HexagonWave(CSng(Tick / 40)) + 60 * Math.Cos(Tick / 80)
                Skilift(2).X = 300
                Skilift(2).Y = 280 + 140 * HexagonWave(CSng(Tick / 60))
                Skilift(3).X = 280 - 80 * HexagonWave(CSng(Tick / 60))
                Skilift(3).Y = 280
            Case Is = 118
                Skilift(1).X = 480 + 80 * HexagonWave(CSng(Tick / 120))
                Skilift(1).Y = 320 + 80 * HexagonWave(CSng(Tick / 120 + 1))
                Skilift(2).X = 1120
                Skilift(2).Y = 740 + 60 * HexagonWave(CSng(Tick / 120))
            Case Is = 126
                Skilift(1).X = 1200
                Skilift(1).Y = 1280 + 120 * TripointWave(CSng(Tick / 60))
            Case Is = 133
                Skilift(1).X = 1240 + 140 * Math.Sin(Tick / 90)
                ' Subtracting the squared sine keeps Y between 720 and 960. At the X extremes,
                ' 1100 and 1380, Y is 720, and at X 1240 it is 960.
                Skilift(1).Y = 960 - 240 * Math.Sin(Tick / 90) * Math.Sin(Tick / 90)
                Skilift(2).X = 1040
                Skilift(2).Y = 760 + 140 * HexagonWave(CSng(Tick / 100))
            Case Is = 138
                Skilift(1).X = 380
                Skilift(1).Y = 880 + 200 * HexagonWave(CSng(Tick / 120))
                Skilift(2).X = 380
                Skilift(2).Y = 1300 + 60 * HexagonWave(CSng(Tick / 60 + 1))
                Skilift(3).X = 400 + 320 * HexagonWave(CSng(Tick / 120))
                Skilift(3).Y = 1300
            Case Is = 141
                Skilift(1).X = 480 + 120 * Math.Cos(Tick / 60)
                Skilift(1).Y = 780 - 120 * Math.Sin(Tick / 60)
            Case Is = 144
                Skilift(1).X = 640 + 100 * HexagonWave(CSng(Tick / 80))
                Skilift(1).Y = 640
                Skilift(2).X = 1000 + 80 * HexagonWave(CSng(Tick / 80))
                Skilift(2).Y = 660
                Skilift(3).X = 1200
                Skilift(3).Y = 380 + 120 * HexagonWave(CSng(Tick / 80))
                Skilift(4).X = 1140 - 80 * HexagonWave(CSng(Tick / 75))
                Skilift(4).Y = 1020 - 80 * HexagonWave(CSng(Tick / 75))
                Skilift(5).X = 780 + 40 * HexagonWave(CSng(Tick / 40))
                Skilift(5).Y = 1120
                Skilift(6).X = 580
                Skilift(6).Y = 880 + 100 * HexagonWave(CSng(Tick / 60))
            Case Is = 145
                ' Only index 7 is set for this map; lifts 1 to 6 stay parked from the reset above.
                Skilift(7).X = 220 + 680 * HexagonWave(CSng(Tick / 100))
                Skilift(7).Y = 1400 + 80 * HexagonWave(CSng(Tick / 100 + 1))
            Case Is = 148
                Skilift(1).X = 800 + 90 * HexagonWave(CSng(Tick / 100))
                Skilift(1).Y = 1360
                Skilift(2).X = 1980 + 120 * HexagonWave(CSng(Tick / 80))
                Skilift(2).Y = 1580
                Skilift(3).X = 840 + 70 * HexagonWave(CSng(Tick / 80))
                Skilift(3).Y = 1500
            Case Is = 149
                Skilift(1).X = 320
                Skilift(1).Y = 1260 + 100 * HexagonWave(CSng(Tick / 120))
                Skilift(2).X = 1120 + 120 * HexagonWave(CSng(Tick / 100))
                Skilift(2).Y = 1400
            Case Is = 150
                Skilift(1).X = 800
                Skilift(1).Y = 1060 + 80 * HexagonWave(CSng(Tick / 75))
            Case Is = 151
                Skilift(1).X = 360
                Skilift(1).Y = 560 + 180 * HexagonWave(CSng(Tick / 75))
            Case Is = 152
                Skilift(1).X = 1040
                Skilift(1).Y = 500 + 160 * HexagonWave(CSng(Tick / 64))
                Skilift(2).X = 720
                Skilift(2).Y = 1520 + 80 * HexagonWave(CSng(Tick / 72))
            Case Is = 153
                Skilift(1).X = 700
                Skilift(1).Y = 940 + 120 * HexagonWave(CSng(Tick / 60))
            Case Is = 158
                Skilift(1).X = 300 + 80 * Math.Cos(Tick / 60)
                Skilift(1).Y = 700 + 80 * Math.Sin(Tick / 60) * Math.Sin(Tick / 60)
                Skilift(2).X = 580 + 80 * Math.Cos(Tick / 60)
                Skilift(2).Y = 680 + 80 * Math.Sin(Tick / 60) * Math.Sin(Tick / 60)
                Skilift(3).X = 560 + 80 * Math.Cos(Tick / 90)
                Skilift(3).Y = 840 + 80 * Math.Sin(Tick / 30)
                Skilift(4).X = 380 + 260 * Math.Cos(Tick / 54)
                Skilift(4).Y = 1020
                Skilift(5).X = 1700 + 300 * HexagonWave(CSng(Tick / 100))
                Skilift(5).Y = 1620
            Case Is = 163
                Skilift(1).X = 1800
                Skilift(1).Y = 1460 + 80 * Math.Sin(Tick / 60)
            Case Is = 166
                Skilift(1).X = 1760 + 100 * TriangleWave(CSng(Tick / 40))
                Skilift(1).Y = 1280
            Case Is = 167
                Skilift(1).X = 940 + 700 * HexagonWave(CSng(Tick / 160))
                Skilift(1).Y = 1580
            Case Is = 169
                Skilift(1).X = 300
                Skilift(1).Y = 920 + 60 * HexagonWave(CSng(Tick / 80))
            Case Is = 178
                Skilift(1).X = 1420
                Skilift(1).Y = 420 + 400 * HexagonWave(CSng(Tick / 80))
            Case Is = 179
                Skilift(1).X = 280
                Skilift(1).Y = 580 + 460 * Math.Sin(Tick / 120)
            Case Is = 181
                Skilift(1).X = 1500
                Skilift(1).Y = 960 + 200 * Math.Cos(Tick / 80)
                ' Lifts 1, 2 and 3 share cos(Tick/80), so they move in step, lift 1 vertically and
                ' lifts 2 and 3 horizontally.
                Skilift(2).X = 1360 + 200 * Math.Cos(Tick / 80)
                Skilift(2).Y = 1060
                Skilift(3).X = 1360 + 220 * Math.Cos(Tick / 80)
                Skilift(3).Y = 860
                Skilift(4).X = 700 - 80 * HexagonWave(CSng(Tick / 60))
                Skilift(4).Y = 1200
                Skilift(5).X = 520
                Skilift(5).Y = 1520 - 160 * HexagonWave(CSng(Tick / 60))
                Skilift(6).X = 500 - 160 * HexagonWave(CSng(Tick / 60))
                Skilift(6).Y = 1520
                Skilift(7).X = 160
                Skilift(7).Y = 1680 - 80 * HexagonWave(CSng(Tick / 60))
                Skilift(8).X = 1840 + 240 * Math.Sin(Tick / 144)
                Skilift(8).Y = 540
            Case Is = 182
                ' Lifts 1 and 2 use opposite cosines, so at Tick 0 both sit at X 920 and then
                ' part. Lifts 3 to 8 copy them 400 units further right, alternately, so each line
                ' must come after the lift it copies. At Tick 0 the X values are 920, 920, 1320,
                ' 1320, 1720, 1720, 2120, 2120.
                Skilift(1).X = 820 + 100 * Math.Cos(Tick / 36)
                Skilift(1).Y = 1480
                Skilift(2).X = 1020 - 100 * Math.Cos(Tick / 36)
                Skilift(2).Y = 1460
                Skilift(3).X = Skilift(1).X + 400
                Skilift(3).Y = 1440
                Skilift(4).X = Skilift(2).X + 400
                Skilift(4).Y = 1420
                Skilift(5).X = Skilift(3).X + 400
                Skilift(5).Y = 1440
                Skilift(6).X = Skilift(4).X + 400
                Skilift(6).Y = 1460
                Skilift(7).X = Skilift(5).X + 400
                Skilift(7).Y = 1480
                Skilift(8).X = Skilift(6).X + 400
                Skilift(8).Y = 1500
            Case Is = 185
                Skilift(1).X = 1540 + 100 * TriangleWave(CSng(Tick / 80))
                Skilift(1).Y = 1740
            Case Is = 187
                Skilift(1).X = 680
                Skilift(1).Y = 1220 + 80 * Math.Cos(Tick / 75)
            Case Is = 189
                Skilift(1).X = 620 + 240 * HexagonWave(CSng(Tick / 32))
                Skilift(1).Y = 1480
                Skilift(2).X = 300 + 140 * HexagonWave(CSng(Tick / 64))
                Skilift(2).Y = 1600
        End Select
        ' Adds the ridden lift's movement during this call to the player, so the player travels
        ' with it. Example: on map 0, if lift 1 went from X 1000 to 1003, Self.X grows by 3.
        ' Self.Y does not change, because that lift's Y stays at 1740.
        If SelfLift < 9 Then
            Self.X += Skilift(SelfLift).X - selflastlift.X
            Self.Y += Skilift(SelfLift).Y - selflastlift.Y
        End If
    End Sub
End Class
