' Places every hazard of the current map once per call, tests them against the player, and then
' advances two groups of self-steering hazards. Slots 0 to 9 of Beasts are parked and then placed
' again from a per-map formula of Tick, so their positions are pure functions of time. Slots 10 to
' 14 (movers) and 15 to 19 (cars) keep their position and BeastDirs entry between calls, and in
' this method they are set only when MoverReset or CarReset is raised. After placement, a box test
' over slots 0 to BEASTSMAX can switch Dispmode to death and start the GoBeast counter. Movers
' step 5 units and turn clockwise when blocked, while cars steer by tiles read from Map on a
' 20-unit grid.
Option Explicit On
Partial Public Class Form1

    ''' <summary>
    ''' The order of steps matters. Per-map positions are written first, so the collision test sees
    ''' this call's values for slots 0 to 9. Movers and cars are stepped only after the test, so
    ''' their contact is judged at the position left by the previous call.
    ''' </summary>
    Private Sub BeastPsn()
        ' Only slots 0 to 9 are parked at -3200. A slot that a map case leaves unset stays there,
        ' and its box cannot reach the player unless the player stands near -3200. Slots 10 to 19
        ' are not cleared here.
        For a As Byte = 0 To 9
            Beasts(a) = New Point(-3200, -3200)
        Next a

        ' GoBeast stays 0 until the collision loop sets it to 1, and then rises by one per call
        ' until it wraps at 120. Example: set to 1 in call N, it reads 2 in call N+1 and drops
        ' back to 0 in call N+119, so it is nonzero for 119 calls.
        If GoBeast > 0 Then
            GoBeast += 1
            If GoBeast = 120 Then GoBeast = 0
        End If


        ' Maps without a case below keep 0. Each listed map writes its own value, between 0 and 3.
        BeastSet = 0

        ' Cases that fill slots 0 to 9 use only Tick, constants and slots already filled earlier
        ' in the same case, so no position accumulates from call to call. Cases that hold only a
        ' reset block leave slots 0 to 9 parked.
        Select Case MapID
            Case 6
                BeastSet = 2
                ' At Tick 0 the sine is 0, so the beast sits at (1360, 1590) and then swings up to
                ' 70 units either way as Tick/35 grows.
                Beasts(0) = New Point(1360, 1590 + 70 * Math.Sin(Tick / 35))
            Case 52
                BeastSet = 0
                Beasts(0) = New Point(680 + 90 * HexagonWave(Tick / 80), 500)
            Case 54
                BeastSet = 0
                Beasts(0) = New Point(340 + 120 * HexagonWave(Tick / 80), 880)
                Beasts(1) = New Point(2040, 860 + 200 * Math.Cos(Tick / 25))

                ' In a single-line If, every colon-joined statement after Then is conditional, so
                ' clearing the flag and placing the mover happen together. Without the clearing,
                ' slot 14 would be re-seeded every call and never get to move. Direction 2 means
                ' stepping toward larger X in the mover loop.
                If MoverReset Then MoverReset = False : Beasts(14) = New Point(820, 1000) : BeastDirs(14) = 2

            Case 57
                BeastSet = 0
                Beasts(0) = New Point(1700 + 160 * TriangleWave(Tick / 128), 1040)
                Beasts(1) = New Point(1700 + 160 * TriangleWave(Tick / 128), 1000)
                Beasts(2) = New Point(1380 + 220 * TriangleWave(Tick / 160), 180)
                ' Slot 2 must already hold this call's value, because slot 3 copies its X and sits
                ' 20 units lower.
                Beasts(3) = New Point(Beasts(2).X, Beasts(2).Y + 20)

                ' Cars 16 to 19 are seeded once and the flag is cleared in the same step.
                ' Direction 0 sends them toward smaller X in the car loop. Slot 15 is not touched
                ' here, so it keeps whatever position it already had.
                If CarReset Then _
                    CarReset = False : _
                    Beasts(16) = New Point(1380, 1140) : _
                    Beasts(17) = New Point(1380, 1160) : _
                    Beasts(18) = New Point(1060, 240) : _
                    Beasts(19) = New Point(1060, 260) : _
                    BeastDirs(16) = 0 : BeastDirs(17) = 0 : BeastDirs(18) = 0 : BeastDirs(19) = 0

            Case 58
                BeastSet = 0
                ' Three movers start at once: slots 12 and 14 heading toward larger X, slot 13
                ' toward larger Y.
                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(12) = New Point(1940, 1140) : BeastDirs(12) = 2 : _
                        Beasts(13) = New Point(860, 1100) : BeastDirs(13) = 3 : _
                        Beasts(14) = New Point(580, 360) : BeastDirs(14) = 2

            Case 63
                BeastSet = 2
                ' Slots 0 to 3 share one phase, using sine, cosine, negated sine and negated
                ' cosine, so neighbours are a quarter turn apart. At Tick 0 their Y values are
                ' 890, 980, 890 and 800.
                Beasts(0) = New Point(660, 890 + 90 * Math.Sin(Tick / 30))
                Beasts(1) = New Point(820, 890 + 90 * Math.Cos(Tick / 30))
                Beasts(2) = New Point(920, 890 - 90 * Math.Sin(Tick / 30))
                Beasts(3) = New Point(1100, 890 - 90 * Math.Cos(Tick / 30))
            Case 64
                BeastSet = 2
                Beasts(0) = New Point(1820 + 60 * TriangleWave(Tick / 80), 820)
                Beasts(1) = New Point(1810 + 70 * TriangleWave(Tick / 80), 600)

                If MoverReset Then _
                    MoverReset = False : Beasts(14) = New Point(2100, 700) : BeastDirs(14) = 2

            Case 72
                BeastSet = 1
                ' A slow 800-unit sweep is added to a faster 200-unit wobble, so X ranges from 180
                ' to 2180 around the centre of 1180.
                Beasts(0) = New Point(1180 + 800 * Math.Cos(Tick / 500) + 200 * Math.Sin(Tick / 40), 700)
                Beasts(1) = New Point(1200, 1260 + 100 * TriangleWave(Tick / 80))
                Beasts(2) = New Point(1100 + 200 * Math.Cos(Tick / 250) + 80 * Math.Sin(Tick / 20), 940)
                ' The product of a slow and a fast sine makes the swing grow and shrink. Near Tick
                ' 0 the slow factor is close to 0, so the beast barely leaves 1080.
                Beasts(3) = New Point(1080 + 240 * Math.Sin(Tick / 480) * Math.Sin(Tick / 50), 1020)

                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(13) = New Point(880, 460) : BeastDirs(13) = 2 : _
                        Beasts(14) = New Point(1340, 980) : BeastDirs(14) = 2
            Case 73

                BeastSet = 1
                Beasts(0) = New Point(460 + 20 * Math.Sin(Tick / 15), (1540 + 140 * TriangleWave(Tick / 100)))
                ' All five cars of this map are seeded heading toward larger X, each at its own
                ' start cell.
                If CarReset Then _
                    CarReset = False : _
                        Beasts(15) = New Point(580, 900) : _
                        Beasts(16) = New Point(1520, 720) : _
                        Beasts(17) = New Point(1680, 1100) : _
                        Beasts(18) = New Point(1060, 780) : _
                        Beasts(19) = New Point(960, 1680) : _
                        BeastDirs(15) = 2 : _
                        BeastDirs(16) = 2 : _
                        BeastDirs(17) = 2 : _
                        BeastDirs(18) = 2 : _
                        BeastDirs(19) = 2
            Case 74
                BeastSet = 1
                ' Both movers start on the same point, (1380, 980), and split apart: slot 13 heads
                ' toward larger Y and slot 14 toward larger X.
                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(13) = New Point(1380, 980) : BeastDirs(13) = 3 : _
                        Beasts(14) = New Point(1380, 980) : BeastDirs(14) = 2
            Case 75

                BeastSet = 1
                ' Two circular motions are added around (1680, 1540): a 100-unit one driven by
                ' Tick/300 and a 40-unit one driven by Tick/10. At Tick 0 the beast is at (1720,
                ' 1640).
                Beasts(0) = New Point(1680 + 100 * Math.Sin(Tick / 300) + 40 * Math.Cos(Tick / 10), 1540 + 100 * Math.Cos(Tick / 300) + 40 * Math.Sin(Tick / 10))

            Case 77
                BeastSet = 1
                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(13) = New Point(1780, 960) : BeastDirs(13) = 3 : _
                        Beasts(14) = New Point(1960, 960) : BeastDirs(14) = 3
            Case 78
                BeastSet = 1
                Beasts(0) = New Point(440, 1580 + 200 * Math.Sin(Tick / 24))
                Beasts(1) = New Point(580 + 40 * Math.Cos(Tick / 32), 1580 + 40 * Math.Sin(Tick / 32))
                Beasts(2) = New Point(720 + 40 * TriangleWave(Tick / 28), 1540 + 40 * HexagonWave(Tick / 28))
                ' Slots 3 to 5 share Tick/25, but with different functions, amplitudes and signs.
                ' At Tick 0 their Y values are 1640, 1580 and 1460.
                Beasts(3) = New Point(920, 1580 + 60 * Math.Cos(Tick / 25))
                Beasts(4) = New Point(940, 1580 + 100 * Math.Sin(Tick / 25))
                Beasts(5) = New Point(980, 1580 - 120 * Math.Cos(Tick / 25))

            Case 82
                BeastSet = 2
                Beasts(0) = New Point(1900 + 260 * ScaleneWave(Tick / 150), 720)
                Beasts(1) = New Point(2140 - 240 * TripointWave(Tick / 200), 580)
            Case 83
                BeastSet = 2
                Beasts(0) = New Point(2220 + 20 * Math.Cos(Tick / 40), 800 + 20 * Math.Sin(Tick / 40))
            Case 84
                BeastSet = 2
                Beasts(0) = New Point(540, 760 + 160 * TripointWave(Tick / 40))
                Beasts(1) = New Point(360, 700 + 160 * ScaleneWave(Tick / 45))
                Beasts(2) = New Point(140, 740 + 60 * Math.Cos(Tick / 15))
            Case 86
                BeastSet = 2
                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(14) = New Point(1900, 420) : BeastDirs(14) = 2
            Case 89
                BeastSet = 0
                ' This map fills all ten time-driven slots, 0 to 9, so none stays parked.
                Beasts(0) = New Point(920, 1000 + 50 * HexagonWave(Tick / 25))
                Beasts(1) = New Point(760 + 120 * TripointWave(Tick / 25), 980)
                Beasts(2) = New Point(880 - 120 * TripointWave(Tick / 25), 780)
                Beasts(3) = New Point(760, 820 + 240 * Math.Sin(Tick / 80))
                Beasts(4) = New Point(660 - 200 * ScaleneWave(Tick / 40), 880)

                Beasts(5) = New Point(420 + 20 * Math.Sin(Tick / 16), 1000 + 20 * Math.Cos(Tick / 16))
                Beasts(6) = New Point(480 + 20 * Math.Cos(Tick / 15), 520 + 360 * HexagonWave(Tick / 160))
                Beasts(7) = New Point(500, 980 + 70 * HexagonWave(Tick / 45))
                Beasts(8) = New Point(900, 960 - 440 * TripointWave(Tick / 30))
                Beasts(9) = New Point(1120 + 20 * TriangleWave(Tick / 10), 140 + 140 * HexagonWave(Tick / 75))
            Case 90
                BeastSet = 0
                Beasts(0) = New Point(1660 + 180 * TriangleWave(Tick / 40), 700)
                ' Slots 1 to 4 sit 90 degrees apart on a circle around (960, 760) whose radius,
                ' 200 times sin(Tick/300), grows, shrinks and changes sign. At Tick 0 all four
                ' coincide at the centre. Near Tick 471, where Tick/300 is about pi/2, the radius
                ' peaks at 200.
                Beasts(1) = New Point(960 + 200 * Math.Sin(Tick / 300) * Math.Cos(Tick / 30), 760 + 200 * Math.Sin(Tick / 300) * Math.Sin(Tick / 30))
                Beasts(2) = New Point(960 + 200 * Math.Sin(Tick / 300) * Math.Sin(Tick / 30), 760 - 200 * Math.Sin(Tick / 300) * Math.Cos(Tick / 30))
                Beasts(3) = New Point(960 - 200 * Math.Sin(Tick / 300) * Math.Cos(Tick / 30), 760 - 200 * Math.Sin(Tick / 300) * Math.Sin(Tick / 30))
                Beasts(4) = New Point(960 - 200 * Math.Sin(Tick / 300) * Math.Sin(Tick / 30), 760 + 200 * Math.Sin(Tick / 300) * Math.Cos(Tick / 30))
            Case 91

                BeastSet = 0
                ' The +1 in the Y argument shifts Y's phase against X's, so the two offsets do not
                ' move in lockstep.
                Beasts(0) = New Point(1080 + 40 * HexagonWave(Tick / 50), 640 + 40 * HexagonWave(Tick / 50 + 1))
                Beasts(1) = New Point(920 + 80 * ScaleneWave(Tick / 50), 640 + 80 * TripointWave(Tick / 50))
                ' In Visual Basic, / is floating-point division, so 1 / 2 is 0.5 here, not 0.
                ' Likewise 1 / 4 in the next line is 0.25.
                Beasts(2) = New Point(800 + 40 * TriangleWave(Tick / 80), 680 + 40 * TriangleWave(Tick / 80 + 1 / 2))
                Beasts(3) = New Point(600 + 40 * HexagonWave(Tick / 48 + 1 / 4), 680 + 40 * TriangleWave(Tick / 96))

            Case 92

                BeastSet = 0
                Beasts(0) = New Point(1720 + 160 * HexagonWave(Tick / 60), 640)
                Beasts(1) = New Point(1800 + 80 * TriangleWave(Tick / 40), 960)
                ' With 3 / 4 evaluated as 0.75, the phase offsets from slot 2 down to slot 8 are
                ' 1.75, 1.5, 1.25, 1, 0.75, 0.5 and 0.25, against 0 for slot 1. Each lower row
                ' therefore lags the one above it by a quarter unit of phase.
                Beasts(2) = New Point(1800 + 80 * TriangleWave(Tick / 40 + 1 + 3 / 4), 980)
                Beasts(3) = New Point(1800 + 80 * TriangleWave(Tick / 40 + 1 + 2 / 4), 1000)
                Beasts(4) = New Point(1800 + 80 * TriangleWave(Tick / 40 + 1 + 1 / 4), 1020)
                Beasts(5) = New Point(1800 + 80 * TriangleWave(Tick / 40 + 1 + 0 / 4), 1040)
                Beasts(6) = New Point(1800 + 80 * TriangleWave(Tick / 40 + 0 + 3 / 4), 1060)
                Beasts(7) = New Point(1800 + 80 * TriangleWave(Tick / 40 + 0 + 2 / 4), 1080)
                Beasts(8) = New Point(1800 + 80 * TriangleWave(Tick / 40 + 0 + 1 / 4), 1100)
            Case 93
                BeastSet = 2
                Beasts(0) = New Point(1520, 260 + 120 * TripointWave(Tick / 40))
                Beasts(1) = New Point(2090 + 70 * Math.Sin(Tick / 80), 660)
                Beasts(2) = New Point(2090 + 70 * Math.Sin(Tick / 80), 560)
                ' A circular 40-unit wobble rides on a slower 110-unit vertical sweep from
                ' HexagonWave.
                Beasts(3) = New Point(2240 + 40 * Math.Cos(Tick / 30), 400 + 110 * HexagonWave(Tick / 150) + 40 * Math.Sin(Tick / 30))
                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(14) = New Point(960, 660) : BeastDirs(14) = 2
            Case 94
                BeastSet = 2
                Beasts(0) = New Point(2000, 1220 + 60 * HexagonWave(Tick / 35))
            Case 95
                BeastSet = 2
                Beasts(0) = New Point(1400, 980 + 140 * Math.Cos(Tick / 160))
            Case 101
                BeastSet = 0
                Beasts(0) = New Point(860, 680 + 70 * HexagonWave(Tick / 128))
                Beasts(1) = New Point(900, 680 + 70 * HexagonWave(Tick / 128))
                Beasts(2) = New Point(960, 680 + 70 * HexagonWave(Tick / 128))
                Beasts(3) = New Point(1000, 680 + 70 * HexagonWave(Tick / 128))
                Beasts(4) = New Point(1040, 680 + 70 * HexagonWave(Tick / 128))
                ' Slots 0 to 4 share Tick/128 and move as one row. Slots 5 to 7 share Tick/64,
                ' whose argument advances twice as fast.
                Beasts(5) = New Point(880, 680 + 70 * HexagonWave(Tick / 64))
                Beasts(6) = New Point(980, 680 + 70 * HexagonWave(Tick / 64))
                Beasts(7) = New Point(1020, 680 + 70 * HexagonWave(Tick / 64))
                ' Either flag triggers the block, and both flags are cleared. One reset therefore
                ' seeds cars 18 and 19 and movers 13 and 14 together. Cars and movers share Beasts
                ' and BeastDirs and are told apart only by slot range.
                If MoverReset Or CarReset Then _
                    MoverReset = False : CarReset = False : _
                        Beasts(18) = New Point(1000, 360) : _
                        Beasts(19) = New Point(780, 260) : _
                        Beasts(14) = New Point(1600, 700) : _
                        Beasts(13) = New Point(420, 1080) : _
                        BeastDirs(18) = 2 : _
                        BeastDirs(19) = 2 : _
                        BeastDirs(14) = 2 : _
                        BeastDirs(13) = 2
            Case 104
                BeastSet = 0
                Beasts(0) = New Point(560, 560 + 120 * Math.Sin(Tick / 64))
                ' As on map 101, either flag seeds both car 19 and mover 14 and clears both flags.
                If MoverReset Or CarReset Then _
                    MoverReset = False : CarReset = False : _
                        Beasts(19) = New Point(140, 480) : _
                        Beasts(14) = New Point(600, 440) : _
                        BeastDirs(14) = 2 : _
                        BeastDirs(19) = 2
            Case 105
                BeastSet = 2 : _
                    Beasts(0) = New Point(1280, 300 + 200 * ScaleneWave(Tick / 100))
            Case 106
                BeastSet = 2
                Beasts(0) = New Point(1220 + 40 * Math.Sin(Tick / 15), 780 - 140 * Math.Sin(Tick / 150) + 40 * Math.Cos(Tick / 15))
                Beasts(1) = New Point(420 + 240 * Math.Cos(Tick / 75), 940 + 240 * Math.Sin(Tick / 75))
                Beasts(2) = New Point(480, 1400 + 100 * TriangleWave(Tick / 60))

                ' Adding sin or cos of the same angle to the angle varies the speed along the
                ' path. Because X uses a sine term and Y a cosine term, the path is a distorted
                ' circle of up to 200 units around (1040, 1520). Slots 4 and 5 shift the phase by
                ' 1 and 2 and flip signs so the three beasts spread apart.
                Beasts(3) = New Point(1040 + 200 * Math.Sin(Tick / 80 + Math.Sin(Tick / 80)), 1520 + 200 * Math.Cos(Tick / 80 + Math.Cos(Tick / 80)))
                Beasts(4) = New Point(1040 - 200 * Math.Sin(Tick / 80 + Math.Sin(Tick / 80) + 1), 1520 - 200 * Math.Cos(Tick / 80 + Math.Cos(Tick / 80) + 1))
                Beasts(5) = New Point(1040 - 200 * Math.Sin(Tick / 80 + Math.Sin(Tick / 80) + 2), 1520 + 200 * Math.Cos(Tick / 80 + Math.Cos(Tick / 80) + 2))
                Beasts(6) = New Point(1900 + 40 * Math.Sin(Tick / 48), 1300 + 160 * Math.Sin(Tick / 20))

            Case 107
                BeastSet = 2
                Beasts(0) = New Point(840 + 100 * Math.Cos(Tick / 16), 420 + 100 * Math.Sin(Tick / 16))
                Beasts(1) = New Point(1040 - 100 * Math.Cos(Tick / 16), 420 + 100 * Math.Sin(Tick / 16))
                Beasts(2) = New Point(1200 - 440 * Math.Cos(Tick / 200), 1200 + 240 * Math.Sin(Tick / 200 + Math.Sin(Tick / 40)))
                Beasts(3) = New Point(1400, 640 + 40 * TriangleWave(Tick / 80))
            Case 108
                BeastSet = 2
                ' Slots 0 to 2 share the same X. Their swings are scaled by sin(Tick/160) or
                ' cos(Tick/160), so the motion fades in and out slowly.
                Beasts(0) = New Point(840 + 100 * Math.Sin(Tick / 25) * Math.Sin(Tick / 160), 540 + 100 * Math.Cos(Tick / 25) * Math.Cos(Tick / 160))
                Beasts(1) = New Point(840 + 100 * Math.Sin(Tick / 25) * Math.Sin(Tick / 160), 1220 + 100 * Math.Cos(Tick / 25) * Math.Sin(Tick / 160))
                Beasts(2) = New Point(840 + 100 * Math.Sin(Tick / 25) * Math.Sin(Tick / 160), 1580 + 100 * TriangleWave(Tick / 25) * Math.Sin(Tick / 160))
                Beasts(3) = New Point(840 + 100 * Math.Sin(Tick / 60), 860 + 100 * Math.Cos(Tick / 30))
                Beasts(4) = New Point(140 + 40 * Math.Sin(Tick / 40), 260 + 40 * Math.Cos(Tick / 40))
                Beasts(5) = New Point(740, 240 + 1280 * TripointWave(Tick / 280))
                ' Slot 5 must be set first, because slot 6 copies its Y. The two sweep together,
                ' 200 units apart in X.
                Beasts(6) = New Point(940, Beasts(5).Y)
            Case 109
                BeastSet = 2
                Beasts(0) = New Point(680 + 240 * Math.Cos(Tick / 120), 780 + 40 * Math.Sin(Tick / 120 + 2 * Math.Sin(Tick / 30)))
            Case 110
                BeastSet = 2
                Beasts(0) = New Point(800 + 20 * Math.Sin(Tick / 30), 720 + 20 * Math.Cos(Tick / 30))
                ' These lines form a chain: slot 1 is 60 units right of slot 0, and slot 2 is 60
                ' right of slot 1 and 160 lower. Reordering them would use parked values.
                Beasts(1) = New Point(Beasts(0).X + 60, Beasts(0).Y)
                Beasts(2) = New Point(Beasts(1).X + 60, Beasts(1).Y + 160)

                ' Cubing cos and sin traces an astroid of reach 100 around (860, 1520). At Tick 0,
                ' slot 3 is at (960, 1520) and slot 4 at (860, 1420).
                Beasts(3) = New Point(860 + 100 * Math.Pow(Math.Cos(Tick / 40), 3), 1520 + 100 * Math.Pow(Math.Sin(Tick / 40), 3))
                Beasts(4) = New Point(860 + 100 * Math.Pow(Math.Sin(Tick / 40), 3), 1520 - 100 * Math.Pow(Math.Cos(Tick / 40), 3))

                ' 1720 is 2 × 860 and 3040 is 2 × 1520, so slots 5 and 6 are slots 3 and 4
                ' reflected through the astroid's centre. At Tick 0, slot 5 lands on (760, 1520).
                Beasts(5) = New Point(1720 - Beasts(3).X, 3040 - Beasts(3).Y)
                Beasts(6) = New Point(1720 - Beasts(4).X, 3040 - Beasts(4).Y)

            Case 111
                BeastSet = 2
                Beasts(0) = New Point(840 + 60 * Math.Cos(Tick / 32), 540 + 80 * Math.Sin(Tick / 32))
                Beasts(1) = New Point(840 + 60 * Math.Sin(Tick / 10) * Math.Sin(Tick / 80), 880 + 60 * Math.Cos(Tick / 10) * Math.Sin(Tick / 80))
                ' Slot 1 must be set first, because slot 2 takes its X plus 20.
                Beasts(2) = New Point(Beasts(1).X + 20, 1040 + 80 * Math.Cos(Tick / 10) * Math.Sin(Tick / 80))

            Case 113
                BeastSet = 0
                ' Five cars start in a row 40 units apart at Y 360, all heading toward larger X.
                ' Maps 113 and 115 use identical rows, as do maps 114 and 116.
                If CarReset Then CarReset = False : _
                        Beasts(15) = New Point(540, 360) : _
                        Beasts(16) = New Point(580, 360) : _
                        Beasts(17) = New Point(620, 360) : _
                        Beasts(18) = New Point(660, 360) : _
                        Beasts(19) = New Point(700, 360) : _
                        BeastDirs(15) = 2 : _
                        BeastDirs(16) = 2 : _
                        BeastDirs(17) = 2 : _
                        BeastDirs(18) = 2 : _
                        BeastDirs(19) = 2

            Case 114
                BeastSet = 0
                If CarReset Then CarReset = False : _
                    Beasts(15) = New Point(340, 360) : _
                    Beasts(16) = New Point(380, 360) : _
                    Beasts(17) = New Point(420, 360) : _
                    Beasts(18) = New Point(460, 360) : _
                    Beasts(19) = New Point(500, 360) : _
                    BeastDirs(15) = 2 : _
                    BeastDirs(16) = 2 : _
                    BeastDirs(17) = 2 : _
                    BeastDirs(18) = 2 : _
                    BeastDirs(19) = 2

            Case 115
                BeastSet = 0
                If CarReset Then CarReset = False : _
                    Beasts(15) = New Point(540, 360) : _
                    Beasts(16) = New Point(580, 360) : _
                    Beasts(17) = New Point(620, 360) : _
                    Beasts(18) = New Point(660, 360) : _
                    Beasts(19) = New Point(700, 360) : _
                    BeastDirs(15) = 2 : _
                    BeastDirs(16) = 2 : _
                    BeastDirs(17) = 2 : _
                    BeastDirs(18) = 2 : _
                    BeastDirs(19) = 2
            Case 116
                BeastSet = 0
                ' On this map either flag also seeds mover 14 below the car row, and both flags
                ' are cleared.
                If CarReset Or MoverReset Then CarReset = False : MoverReset = False : _
                    Beasts(15) = New Point(340, 360) : _
                    Beasts(16) = New Point(380, 360) : _
                    Beasts(17) = New Point(420, 360) : _
                    Beasts(18) = New Point(460, 360) : _
                    Beasts(19) = New Point(500, 360) : _
                    Beasts(14) = New Point(380, 1220) : _
                    BeastDirs(15) = 2 : _
                    BeastDirs(16) = 2 : _
                    BeastDirs(17) = 2 : _
                    BeastDirs(18) = 2 : _
                    BeastDirs(19) = 2 : _
                    BeastDirs(14) = 2
            Case 124
                BeastSet = 0

                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(14) = New Point(1280, 820) : _
                        BeastDirs(14) = 2
            Case 128
                BeastSet = 0
                ' Cars on this map start with mixed headings: 15 and 16 toward larger X, 17 toward
                ' larger Y, 18 toward smaller X and 19 toward smaller Y.
                If CarReset Or MoverReset Then _
                    CarReset = False : MoverReset = False : _
                        Beasts(15) = New Point(1600, 1380) : _
                        Beasts(16) = New Point(2000, 1440) : _
                        Beasts(17) = New Point(2340, 1380) : _
                        Beasts(18) = New Point(2160, 1560) : _
                        Beasts(19) = New Point(1640, 1540) : _
                        Beasts(14) = New Point(1260, 1060) : _
                        BeastDirs(14) = 2 : _
                        BeastDirs(15) = 2 : _
                        BeastDirs(16) = 2 : _
                        BeastDirs(17) = 3 : _
                        BeastDirs(18) = 0 : _
                        BeastDirs(19) = 1
            Case 137
                BeastSet = 0
                ' The reset block runs before the time-driven slots. Either order works, since the
                ' two groups use disjoint slot ranges.
                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(12) = New Point(1240, 1360) : BeastDirs(12) = 2 : _
                        Beasts(13) = New Point(180, 720) : BeastDirs(13) = 2 : _
                        Beasts(14) = New Point(180, 740) : BeastDirs(14) = 2
                Beasts(0) = New Point(540, 580 + 220 * TripointWave(Tick / 60))
                Beasts(1) = New Point(840, 980 + 220 * ScaleneWave(Tick / 60))
                Beasts(2) = New Point(880, 980 + 220 * ScaleneWave(Tick / 60))
                ' Both X and Y of slot 3 are assigned, so nothing of the parked -3200 value
                ' remains.
                Beasts(3).Y = 1040
                Beasts(3).X = 260 + 320 * ScaleneWave(Tick / 60)
                Beasts(4) = New Point(400, 1520 + 180 * TripointWave(Tick / 60))
            Case 138
                BeastSet = 0
                ' Six beasts 20 units apart share one Y and move as a single horizontal line from
                ' X 1800 to 1900.
                Beasts(0) = New Point(1800, 520 + 380 * Math.Sin(Tick / 90))
                Beasts(1) = New Point(1820, 520 + 380 * Math.Sin(Tick / 90))
                Beasts(2) = New Point(1840, 520 + 380 * Math.Sin(Tick / 90))
                Beasts(3) = New Point(1860, 520 + 380 * Math.Sin(Tick / 90))
                Beasts(4) = New Point(1880, 520 + 380 * Math.Sin(Tick / 90))
                Beasts(5) = New Point(1900, 520 + 380 * Math.Sin(Tick / 90))
                Beasts(6) = New Point(1360, 140 + 360 * ScaleneWave(Tick / 80))
                Beasts(7) = New Point(1040, 460 - 380 * ScaleneWave(Tick / 80))

            Case 155
                BeastSet = 0
                ' The trailing colon and underscore join two statements on one logical line. Slots
                ' 0 and 2 are not set on this map, so they stay parked.
                Beasts(1) = New Point(240 + 40 * Math.Cos(Tick / 50), 1500 + 40 * Math.Sin(Tick / 50)) : _
                Beasts(3) = New Point(2180 + 60 * Math.Pow(Math.Cos(Tick / 40), 3), 1460 + 60 * Math.Pow(Math.Sin(Tick / 40), 3))
                Beasts(4) = New Point(2180 + 60 * Math.Pow(Math.Sin(Tick / 40), 3), 1460 - 60 * Math.Pow(Math.Cos(Tick / 40), 3))

                ' 4360 is 2 × 2180 and 2920 is 2 × 1460, so slots 5 and 6 mirror slots 3 and 4
                ' through (2180, 1460), as on map 110.
                Beasts(5) = New Point(4360 - Beasts(3).X, 2920 - Beasts(3).Y)
                Beasts(6) = New Point(4360 - Beasts(4).X, 2920 - Beasts(4).Y)
            Case 156
                'Several circularly moving beasts.
                BeastSet = 0
                Beasts(0) = New Point(1940 + 20 * Math.Sin(Tick / 80), 1240 + 20 * Math.Cos(Tick / 80))
                ' Radii 20 and 60 around (1940, 1240) with opposite Y signs, so at Tick 0 the two
                ' sit at Y 1260 and 1180.
                Beasts(1) = New Point(1940 + 60 * Math.Sin(Tick / 80), 1240 - 60 * Math.Cos(Tick / 80))
            Case 161
                BeastSet = 3
                Beasts(0) = New Point(1880, 1460 + 60 * Math.Cos(Tick / 15))
                Beasts(1) = New Point(1660, 1460 + 60 * TriangleWave(Tick / 24))
                Beasts(2) = New Point(1520, 1460 + 60 * ScaleneWave(Tick / 16))
                Beasts(3) = New Point(1320 + 20 * TriangleWave(Tick / 8), 1460 + 60 * Math.Sin(Tick / 16))
                Beasts(4) = New Point(1260 - 20 * TriangleWave(Tick / 8), 1460 + 60 * Math.Sin(Tick / 15))

                Beasts(5) = New Point(1100 + 280 * ScaleneWave(Tick / 80), 1160 + 60 * Math.Cos(Tick / 15))
                Beasts(6) = New Point(880 + 120 * TripointWave(Tick / 16), 1120)
                Beasts(7) = New Point(1000 - 120 * TripointWave(Tick / 16), 1040)
                ' Math.Abs folds the cosine, so Y bounces only between 780 and 900 and never goes
                ' below the 900 line.
                Beasts(8) = New Point(840, 900 - 120 * Math.Abs(Math.Cos(Tick / 25)))
                Beasts(9) = New Point(580, 780 + 120 * TripointWave(Tick / 24))
            Case 162
                BeastSet = 3
                Beasts(0) = New Point(1840 + 120 * Math.Sin(Tick / 32), 1460)
                Beasts(1) = New Point(1800, 560 + 120 * Math.Abs(Math.Sin(Tick / 40)))
                Beasts(2) = New Point(1800 + 60 * Math.Cos(Tick / 30), 640)
                Beasts(3) = New Point(1580 + 60 * Math.Cos(Tick / 25), 800 + 60 * Math.Sin(Tick / 25))
                Beasts(4) = New Point(1100 + 80 * TriangleWave(Tick / 32), 700 + 80 * TriangleWave(Tick / 32 + 0.5))
                Beasts(5) = New Point(400 + 120 * Math.Abs(Math.Cos(Tick / 32)), 1020 + 100 * TriangleWave(Tick / 50))

                Beasts(6) = New Point(1560 + 140 * Math.Sin(Tick / 25) * Math.Sin(Tick / 160), 540 + 100 * Math.Cos(Tick / 25) * Math.Cos(Tick / 160))
                Beasts(7) = New Point(1560 - 140 * Math.Sin(Tick / 25) * Math.Sin(Tick / 160), 540 - 100 * Math.Cos(Tick / 25) * Math.Cos(Tick / 160))

            Case 163
                BeastSet = 3
                If MoverReset Then _
                    MoverReset = False : _
                        Beasts(12) = New Point(1920, 1000) : BeastDirs(12) = 2 : _
                        Beasts(13) = New Point(1920, 860) : BeastDirs(13) = 2 : _
                        Beasts(14) = New Point(1920, 700) : BeastDirs(14) = 2
                ' Slots 0 and 1 mirror each other in X about 1920 and move in opposite Y
                ' directions around their own centres at 560 and 260.
                Beasts(0) = New Point(1920 + 40 * Math.Sin(Tick / 20 + Math.Sin(Tick / 20)), 560 - 40 * Math.Cos(Tick / 20 + Math.Cos(Tick / 20)))
                Beasts(1) = New Point(1920 - 40 * Math.Sin(Tick / 20 + Math.Sin(Tick / 20)), 260 + 40 * Math.Cos(Tick / 20 + Math.Cos(Tick / 20)))

                Beasts(2) = New Point(940 + 80 * Math.Cos(Tick / 32), 360 - 40 * Math.Cos(Tick / 16))
                Beasts(3) = New Point(1200 - 80 * TripointWave(Tick / 32), 400 - 80 * TripointWave(Tick / 32 + 1))
                Beasts(4) = New Point(1420 - 80 * ScaleneWave(Tick / 32 + 1), 400 - 80 * ScaleneWave(Tick / 32))
                Beasts(5) = New Point(1600 - 120 * Math.Cos(Tick / 80), 360 + 40 * ScaleneWave(Tick / 32) * Math.Sin(Tick / 15))
                Beasts(6) = New Point(840 + 80 * Math.Cos(Tick / 80), 160 - 80 * Math.Cos(Tick / 24))
                Beasts(7) = New Point(1600 + 20 * Math.Sin(Tick / 60), 1340)
                Beasts(8) = New Point(1360 + 120 * HexagonWave(Tick / 30), 1320)
                Beasts(9) = New Point(1360 + 20 * Math.Sin(Tick / 60), 1340)
            Case 164
                BeastSet = 3
                ' Either flag seeds four movers (11 to 14) stacked at X 1040 and two cars (15,
                ' 16), all heading toward larger X, and clears both flags.
                If MoverReset Or CarReset Then _
                    MoverReset = False : _
                    CarReset = False : _
                        Beasts(12) = New Point(1040, 300) : BeastDirs(12) = 2 : _
                        Beasts(13) = New Point(1040, 380) : BeastDirs(13) = 2 : _
                        Beasts(14) = New Point(1040, 460) : BeastDirs(14) = 2 : _
                        Beasts(11) = New Point(1040, 600) : BeastDirs(11) = 2 : _
                        Beasts(15) = New Point(260, 120) : BeastDirs(15) = 2 : _
                        Beasts(16) = New Point(660, 120) : BeastDirs(16) = 2
                Beasts(0) = New Point(600 + 60 * Math.Sin(Tick / 30), 280)
                Beasts(1) = New Point(600 + 60 * Math.Sin(Tick / 30), 420)

                Beasts(3) = New Point(600 + 60 * Math.Sin(Tick / 45), 680 + 60 * Math.Cos(Tick / 45))

                Beasts(4) = New Point(540 + 60 * HexagonWave(Tick / 80), 620 + 60 * HexagonWave(Tick / 80 + 1))
                Beasts(5) = New Point(600 + 60 * TriangleWave(Tick / 60), 680 + 60 * TriangleWave(Tick / 60 + 1 / 2))

                ' Slot 2 is written after slots 3 to 5. This is harmless, because no slot on this
                ' map reads another.
                Beasts(2) = New Point(1060 + 80 * Math.Cos(Tick / 25), (200 + 40 * Math.Sin(Tick / 50)))
                Beasts(6) = New Point(1640 - 160 * Math.Abs(Math.Sin(Tick / 60)), 200)
            Case 165

                BeastSet = 3
                Beasts(0) = New Point(1420 + 400 * TriangleWave(Tick / 250), 460)
                ' Math.Abs keeps slot 1 at or left of 1840 and slot 2 at or right of 1880. Their X
                ' gap is 40 + 160(|cos| + |sin|), which stays between 200 and about 266.
                Beasts(1) = New Point(1840 - 160 * Math.Abs(Math.Cos(Tick / 50)), 1540 + 20 * TriangleWave(Tick / 10))
                Beasts(2) = New Point(1880 + 160 * Math.Abs(Math.Sin(Tick / 50)), 1540 + 20 * TriangleWave(Tick / 10))

                Beasts(3) = New Point(2240 + 80 * Math.Cos(Tick / 40) * ScaleneWave(Tick / 32), 1440 + 140 * Math.Sin(Tick / 20) * TriangleWave(Tick / 48))
            Case 166

                BeastSet = 3
                Beasts(0) = New Point(920, 1440 + 140 * Math.Cos(Tick / 40))
                ' Slot 0 must be set first. Slots 1 to 3 copy its Y, so all four rise and fall
                ' together.
                Beasts(1) = New Point(1160, Beasts(0).Y)
                Beasts(2) = New Point(100, Beasts(0).Y)
                Beasts(3) = New Point(440, Beasts(0).Y)
            Case 167

                BeastSet = 3

                Beasts(0) = New Point(620 + 180 * TriangleWave(Tick / 150), 280 + 20 * Math.Cos(Tick / 60) + 20 * (3 - 2 * Math.Sin(Tick / 60)) * Math.Cos(Tick / 20))
                Beasts(1) = New Point(620 - 180 * TriangleWave(Tick / 150), 220 - 20 * Math.Sin(Tick / 60) - 20 * (3 - 2 * Math.Cos(Tick / 60)) * Math.Sin(Tick / 20))

                Beasts(2) = New Point(500 + 60 * HexagonWave(Tick / 35), 760 + 20 * Math.Sin(Tick / 12) * Math.Sin(Tick / 24) * Math.Sin(Tick / 30))
                Beasts(3) = New Point(820 + 60 * Math.Cos(Tick / 15), 880)
                Beasts(4) = New Point(820 + 60 * Math.Cos(Tick / 15), 1040)
                Beasts(5) = New Point(820 + 60 * Math.Cos(Tick / 15), 1320 + 60 * Math.Sin(Tick / 15))
            Case 169
                BeastSet = 3
                Beasts(0) = New Point(300 + 40 * TriangleWave(Tick / 240), 1460)
                ' Math.Abs(2 × cos) runs from 0 to 2, so the offset ranges from 0 to 40 units,
                ' always toward smaller values.
                Beasts(1) = New Point(520 - 20 * Math.Abs(2 * Math.Cos(Tick / 72)), 1400 + 40 * Math.Sin(Tick / 72))
                Beasts(2) = New Point(620 + 40 * Math.Sin(Tick / 72), 1240 - 20 * Math.Abs(2 * Math.Cos(Tick / 72)))
                ' Slot 3 is slot 2 moved 140 units to the right.
                Beasts(3) = New Point(Beasts(2).X + 140, Beasts(2).Y)
                Beasts(4) = New Point(880 + 40 * Math.Sin(Tick / 72), 1180 - 20 * Math.Abs(2 * Math.Cos(Tick / 72)))
            Case 177
                BeastSet = 0
                Beasts(0) = New Point(840 + 300 * ScaleneWave(Tick / 50), 580)
                ' Slots 1 and 2 copy slot 0's X, forming a column at Y 580, 1120 and 1660 that
                ' slides sideways as one.
                Beasts(1) = New Point(Beasts(0).X, 1120)
                Beasts(2) = New Point(Beasts(0).X, 1660)
            Case 178
                BeastSet = 0
                ' Four beasts sit 90 degrees apart on a 160-unit circle around (1020, 980). All
                ' four share one 20 × cos(Tick/16) term added to both X and Y, so the whole group
                ' shakes diagonally.
                Beasts(0) = New Point(1020 + 160 * Math.Cos(Tick / 80) + 20 * Math.Cos(Tick / 16), 980 + 160 * Math.Sin(Tick / 80) + 20 * Math.Cos(Tick / 16))
                Beasts(1) = New Point(1020 - 160 * Math.Cos(Tick / 80) + 20 * Math.Cos(Tick / 16), 980 - 160 * Math.Sin(Tick / 80) + 20 * Math.Cos(Tick / 16))
                Beasts(2) = New Point(1020 + 160 * Math.Sin(Tick / 80) + 20 * Math.Cos(Tick / 16), 980 - 160 * Math.Cos(Tick / 80) + 20 * Math.Cos(Tick / 16))
                Beasts(3) = New Point(1020 - 160 * Math.Sin(Tick / 80) + 20 * Math.Cos(Tick / 16), 980 + 160 * Math.Cos(Tick / 80) + 20 * Math.Cos(Tick / 16))

        End Select


        ' Each beast is a 20 by 20 box at its point, and the player a 16 by 16 box at Self. The
        ' strict > means touching edges do not count. Example: a beast at X 100 with the player at
        ' X 110 gives 120 > 110 and 126 > 100, an overlap. With the player at X 120, 120 > 120
        ' fails.
        For a As Byte = 0 To BEASTSMAX
            If Beasts(a).X + 20 > Self.X Then
                If Self.X + 16 > Beasts(a).X Then
                    ' GoBeast starts on horizontal overlap alone, before any vertical test.
                    ' Setting it only from 0 keeps a running count from restarting.
                    If GoBeast = 0 Then GoBeast = 1
                    If Beasts(a).Y + 20 > Self.Y Then
                        If Self.Y + 16 > Beasts(a).Y Then
                            If HighJumpCounter = 0 Then 'No impact damage while jumphiing
                                ' Several overlapping beasts in one call repeat the same two
                                ' writes, so the outcome matches a single contact.
                                Dispmode = DispModes.Death
                                SecTick = 0
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Movers act only while X > 0. Every blocked step is undone, so X never falls to 0 and a
        ' mover is never deactivated by its own motion. Headings are: 0 toward smaller X, 1
        ' smaller Y, 2 larger X, 3 larger Y. (dir + 1) Mod 4 cycles 0, 1, 2, 3, 0.
        For a As Byte = 10 To 14
            If Beasts(a).X > 0 Then
                Select Case BeastDirs(a)
                    Case 0
                        ' The code steps first and then tests. Any blocked test undoes the step,
                        ' so the mover stays on its last free spot and turns.
                        Beasts(a).X -= 5
                        If Beasts(a).X <= 0 Then
                            Beasts(a).X += 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        ElseIf Map(Beasts(a).X \ 20, Beasts(a).Y \ 20, MapID)(0) = "`"c Then
                            ' A cell whose first character is a backquote is rewritten to "7" on
                            ' contact. On later calls the backquote test no longer matches that
                            ' cell.
                            Map(Beasts(a).X \ 20, Beasts(a).Y \ 20, MapID) = "7"
                            Beasts(a).X += 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        ElseIf GenCollDet(OPPChars, Beasts(a).X, Beasts(a).Y, 20) Then
                            Beasts(a).X += 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        End If
                    Case 1
                        Beasts(a).Y -= 5
                        If Beasts(a).Y <= 0 Then
                            Beasts(a).Y += 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        ElseIf Map(Beasts(a).X \ 20, Beasts(a).Y \ 20, MapID)(0) = "`"c Then
                            Map(Beasts(a).X \ 20, Beasts(a).Y \ 20, MapID) = "7"
                            Beasts(a).Y += 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        ElseIf GenCollDet(OPPChars, Beasts(a).X, Beasts(a).Y, 20) Then
                            Beasts(a).Y += 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        End If
                    Case 2
                        Beasts(a).X += 5
                        ' Larger X and Y are bounded by RBORDER and DBORDER, while smaller X and Y
                        ' are bounded by 0.
                        If Beasts(a).X >= RBORDER Then
                            Beasts(a).X -= 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        ElseIf Map(Beasts(a).X \ 20 + 1, Beasts(a).Y \ 20, MapID)(0) = "`"c Then
                            Map(Beasts(a).X \ 20 + 1, Beasts(a).Y \ 20, MapID) = "7"
                            Beasts(a).X -= 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        ElseIf GenCollDet(OPPChars, Beasts(a).X, Beasts(a).Y, 20) Then
                            Beasts(a).X -= 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        End If
                    Case 3
                        Beasts(a).Y += 5
                        If Beasts(a).Y >= DBORDER Then
                            Beasts(a).Y -= 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        ElseIf Map(Beasts(a).X \ 20, Beasts(a).Y \ 20 + 1, MapID)(0) = "`"c Then
                            Map(Beasts(a).X \ 20, Beasts(a).Y \ 20 + 1, MapID) = "7"
                            Beasts(a).Y -= 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        ElseIf GenCollDet(OPPChars, Beasts(a).X, Beasts(a).Y, 20) Then
                            Beasts(a).Y -= 5
                            BeastDirs(a) = (BeastDirs(a) + 1) Mod 4
                        End If
                End Select
            End If
        Next

        ' Cars act only while X > 0 and move CARSPEED per call. They never stop for obstacles;
        ' their heading changes only through the tile reads below.
        For a As Byte = 15 To 19
            If Beasts(a).X > 0 Then
                Select Case BeastDirs(a)
                    Case 0
                        Beasts(a).X -= CARSPEED
                    Case 1
                        Beasts(a).Y -= CARSPEED
                    Case 2
                        Beasts(a).X += CARSPEED
                    Case 3
                        Beasts(a).Y += CARSPEED
                End Select
                ' The heading is re-read only when both coordinates are exact multiples of 20. A
                ' tile character not listed for the current heading leaves the heading unchanged.
                If Beasts(a).X Mod 20 = 0 AndAlso Beasts(a).Y Mod 20 = 0 Then
                    If BeastDirs(a) = 0 Then
                        ' Heading 0: ChrW(127) picks 1, 2 or 3, since Next's upper bound is
                        ' exclusive. 8364 gives 1 or 3, 129 gives 0 or 3, and 402 gives 0 or 1.
                        ' The last three codes each force one heading.
                        Select Case Map(Beasts(a).X \ 20, Beasts(a).Y \ 20, MapID)(0)
                            Case ChrW(127)
                                BeastDirs(a) = RNG.Next(1, 4)
                            Case ChrW(8364)
                                BeastDirs(a) = 2 * RNG.Next(2) + 1
                            Case ChrW(129)
                                BeastDirs(a) = 3 * RNG.Next(2)
                            Case ChrW(402)
                                BeastDirs(a) = RNG.Next(2)
                            Case ChrW(8230)
                                BeastDirs(a) = 1
                            Case ChrW(8225)
                                BeastDirs(a) = 3
                            Case ChrW(8240)
                                BeastDirs(a) = 0
                        End Select
                    ElseIf BeastDirs(a) = 1 Then
                        Select Case Map(Beasts(a).X \ 20, Beasts(a).Y \ 20, MapID)(0)
                            Case ChrW(127)
                                ' * binds before \. RNG.Next(3) values 0, 1 and 2 give 3 - 0, 3 -
                                ' 1 and 3 - 3, that is, heading 3, 2 or 0.
                                BeastDirs(a) = 3 - 3 * RNG.Next(3) \ 2
                            Case ChrW(8364)
                                ' Heading 1: 8364 gives 1 or 2, 129 gives 0 or 2, and 8218 gives 0
                                ' or 1. For every heading, ChrW(127) picks among the three
                                ' headings other than the current one.
                                BeastDirs(a) = 1 + RNG.Next(2)
                            Case ChrW(129)
                                BeastDirs(a) = 2 * RNG.Next(2)
                            Case ChrW(8218)
                                BeastDirs(a) = RNG.Next(2)
                            Case ChrW(8224)
                                BeastDirs(a) = 0
                            Case ChrW(8225)
                                BeastDirs(a) = 2
                            Case ChrW(710)
                                BeastDirs(a) = 1
                        End Select
                    ElseIf BeastDirs(a) = 2 Then
                        Select Case Map(Beasts(a).X \ 20, Beasts(a).Y \ 20, MapID)(0)
                            Case ChrW(127)
                                ' Heading 2: RNG.Next(3) values 0, 1 and 2 give 0, 3 \ 2 = 1 and 6
                                ' \ 2 = 3. 129 gives 2 or 3, 8218 gives 1 or 3, and 402 gives 1 or
                                ' 2.
                                BeastDirs(a) = 3 * RNG.Next(3) \ 2
                            Case ChrW(129)
                                BeastDirs(a) = 2 + RNG.Next(2)
                            Case ChrW(8218)
                                BeastDirs(a) = 2 * RNG.Next(2) + 1
                            Case ChrW(402)
                                BeastDirs(a) = 1 + RNG.Next(2)
                            Case ChrW(8222)
                                BeastDirs(a) = 1
                            Case ChrW(8224)
                                BeastDirs(a) = 3
                            Case ChrW(8240)
                                BeastDirs(a) = 2
                        End Select
                    ElseIf BeastDirs(a) = 3 Then
                        Select Case Map(Beasts(a).X \ 20, Beasts(a).Y \ 20, MapID)(0)
                            Case ChrW(127)
                                ' Heading 3: ChrW(127) picks 0, 1 or 2. 8364 gives 2 or 3, 8218
                                ' gives 0 or 3, and 402 gives 0 or 2.
                                BeastDirs(a) = RNG.Next(3)
                            Case ChrW(8364)
                                BeastDirs(a) = 2 + RNG.Next(2)
                            Case ChrW(8218)
                                BeastDirs(a) = 3 * RNG.Next(2)
                            Case ChrW(402)
                                BeastDirs(a) = 2 * RNG.Next(2)
                            Case ChrW(8222)
                                BeastDirs(a) = 0
                            Case ChrW(8230)
                                BeastDirs(a) = 2
                            Case ChrW(710)
                                BeastDirs(a) = 3
                        End Select
                    End If
                End If
            End If
        Next

    End Sub
End Class
