' Rebuilds the sprite vertex buffer in one pass. SetupSpriteBuffer locks SpriteBfr and writes six
' screen-space vertices per sprite, in this order: ski lifts, beasts, bullets, clouds, dust,
' sparks, the player, darksiders, lightsiders, antipersonnels, the hourglass bar, stars and
' explosions. It then stores the vertex count in SpriteVertices and unlocks. Positions come from
' shared Form1 view state (ViewOffset, ViewTile, TileStrideX/Y), and texture coordinates pick
' cells on a sheet laid out as 16 columns by 8 rows. As side effects it also resets and recounts
' DarksideRange, LightsideRange and AntipersonnelRange.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Partial Public Class Form1

    ''' <summary>
    ''' Must run after all the object, timer and view state it reads is current, because every
    ''' vertex is recomputed from scratch on each call. Nothing from a previous fill is kept.
    ''' </summary>
    Private Sub SetupSpriteBuffer()
        ' Lock hands back the whole buffer as an array, and every write below goes into MapVs
        ' until the Unlock at the end. No index is checked against the buffer size, so the buffer
        ' must hold the worst case: six vertices for each possible quad of every category here.
        MapVs = SpriteBfr.Lock(0, LockFlags.None)
        Dim X As Integer
        Dim I As Integer
        Dim V As Integer = 0 'vertex iterator
        Dim OffsetTile As Integer
        Dim FlameOffset As Integer
        'update Skilifts
        For X = 0 To LIFTSMAX
            ' Every quad uses the same world-to-screen mapping. World units are 20 per tile,
            ' ViewTile is the tile at the view's top-left corner and ViewOffset the world units
            ' into it. With TileStrideX 32, ViewOffset.X 10, ViewTile.X 2 and X 140:
            ' (140-10)*32/20 - 2*32 = 208 - 64 = 144 px. Texture u runs in sixteenths and v in
            ' eighths of the sheet.
            MapVs(V) = New CustomVertex.TransformedColoredTextured( _
            CSng((Skilift(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Skilift(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, -1, CSng((SDir) / 16), 0.375F)
            ' Ski lifts are 20 world units square and every lift up to LIFTSMAX is drawn with no
            ' activity check. The u column is SDir and v spans row 3 counting from 0 (0.375 to
            ' 0.5).
            MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
            CSng((Skilift(X).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Skilift(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((SDir + 1) / 16), 0.375F)
            MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
            CSng((Skilift(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Skilift(X).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((SDir) / 16), 0.5F)
            MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
            CSng((Skilift(X).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Skilift(X).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((SDir + 1) / 16), 0.5F)
            ' Corners 0 to 3 are top-left, top-right, bottom-left and bottom-right. Copying
            ' corners 2 and 1 into slots 4 and 5 adds the second triangle (2,1,3), so each sprite
            ' is two triangles sharing the 1–2 diagonal. Every block below uses this same
            ' six-vertex layout, and V always advances by 6.
            MapVs(V + 4) = MapVs(V + 2)
            MapVs(V + 5) = MapVs(V + 1)
            V += 6
        Next
        'update Beasts
        For X = 0 To BEASTSMAX
            ' Beasts below index 15 use the animated two-column walk in row BeastSet. Higher
            ' indices get one fixed cell instead. All beasts up to BEASTSMAX are drawn with no
            ' activity check.
            If X < 15 Then
                Dim SheetX As Single
                ' This is a two-frame walk: in each 40-tick cycle, ticks past 20 show
                ' column 13 and the rest column 12.
                If Tick Mod 40 > 20 Then
                    SheetX = 13
                Else
                    SheetX = 12
                End If
                ' The v range runs from BeastSet/8 to (BeastSet+1)/8. For example, BeastSet 2
                ' selects 0.25 to 0.375, the third row.
                MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                CSng((Beasts(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Beasts(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, -1, CSng((SheetX) / 16), CSng((BeastSet) / 8))
                MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                CSng((Beasts(X).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Beasts(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((SheetX + 1) / 16), CSng((BeastSet) / 8))
                MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                CSng((Beasts(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Beasts(X).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((SheetX) / 16), CSng((BeastSet + 1) / 8))
                MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                CSng((Beasts(X).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Beasts(X).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((SheetX + 1) / 16), CSng((BeastSet + 1) / 8))
                MapVs(V + 4) = MapVs(V + 2)
                MapVs(V + 5) = MapVs(V + 1)
                V += 6
            Else
                ' This fixed cell is column 12, row 4 (u 0.75 to 0.8125, v 0.5 to 0.625). It does
                ' not change with Tick.
                MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                CSng((Beasts(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Beasts(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, -1, 0.75F, 0.5F)
                MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                CSng((Beasts(X).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Beasts(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.8125F, 0.5F)
                MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                CSng((Beasts(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Beasts(X).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.75F, 0.625F)
                MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                CSng((Beasts(X).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Beasts(X).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.8125F, 0.625F)
                MapVs(V + 4) = MapVs(V + 2)
                MapVs(V + 5) = MapVs(V + 1)
                V += 6
            End If
        Next
        'update Bullets
        For X = 0 To BULLETSMAX
            ' Only activated bullets add a quad, so V grows by less than six per slot when some
            ' are idle. Bullets are 16 world units square, not 20.
            If Bullets(X).Activated Then
                ' Element chooses the column in row 7. For example, Element 3 gives u from 0.1875
                ' to 0.25 and v from 0.875 to 1.0.
                MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                CSng((Bullets(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Bullets(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Bullets(X).Element) / 16), 0.875F)
                MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                CSng((Bullets(X).X + 16 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Bullets(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Bullets(X).Element + 1) / 16), 0.875F)
                MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                CSng((Bullets(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Bullets(X).Y + 16 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Bullets(X).Element) / 16), 1.0F)
                MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                CSng((Bullets(X).X + 16 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Bullets(X).Y + 16 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Bullets(X).Element + 1) / 16), 1.0F)
                MapVs(V + 4) = MapVs(V + 2)
                MapVs(V + 5) = MapVs(V + 1)
                V += 6
            End If
        Next
        For X = 0 To CLOUDSMAX
            ' A cloud is drawn only while its timer is positive, so a timer of zero or below hides
            ' it.
            If CloudTimer(X) > 0 Then
                Dim FrameX As Single

                ' The timer maps to one of four frames stacked down the column. For whole-number
                ' timers, 14 and up gives frame 3, 10–13 gives 2, 6–9 gives 1 and 1–5 gives 0. For
                ' example, a timer of 11 gives frame 2, so v spans 0.25 to 0.375.
                If CloudTimer(X) > 13 Then
                    FrameX = 3
                ElseIf CloudTimer(X) > 9 Then
                    FrameX = 2
                ElseIf CloudTimer(X) > 5 Then
                    FrameX = 1
                Else
                    FrameX = 0
                End If
                Dim CloudColor As Int32
                ' Clouds are tinted &HFF00 only when JetFuel is nonzero and below 60, negatives
                ' included. Zero and every value from 60 up keep the &HFFFFFF color.
                If JetFuel = 0 Then
                    CloudColor = &HFFFFFF
                Else
                    If JetFuel < 60 Then
                        CloudColor = &HFF00
                    Else
                        CloudColor = &HFFFFFF
                    End If
                End If

                ' Cloud quads are rotated by CloudAng around a centre 32 units right of and below
                ' CloudSplash, with each corner 32 units from that centre. At angle 0 the corners
                ' land at (+32,0), (0,+32), (0,−32) and (−32,0). That is a diamond whose shared
                ' diagonal runs from corner 1 to corner 2, about 45 world units per side. Texture
                ' column 8 (u 0.5 to 0.5625) never rotates.
                MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                CSng((CloudSplash(X).X + 32 + 32 * Math.Cos(CloudAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((CloudSplash(X).Y + 32 - 32 * Math.Sin(CloudAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, CloudColor, 0.5F, CSng(FrameX / 8))
                MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                CSng((CloudSplash(X).X + 32 + 32 * Math.Sin(CloudAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((CloudSplash(X).Y + 32 + 32 * Math.Cos(CloudAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, CloudColor, 0.5625F, CSng(FrameX / 8))
                MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                CSng((CloudSplash(X).X + 32 - 32 * Math.Sin(CloudAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((CloudSplash(X).Y + 32 - 32 * Math.Cos(CloudAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, CloudColor, 0.5F, CSng((FrameX + 1) / 8))
                MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                CSng((CloudSplash(X).X + 32 - 32 * Math.Cos(CloudAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((CloudSplash(X).Y + 32 + 32 * Math.Sin(CloudAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, CloudColor, 0.5625F, CSng((FrameX + 1) / 8))
                MapVs(V + 4) = MapVs(V + 2)
                MapVs(V + 5) = MapVs(V + 1)
                V += 6
            End If
        Next
        ' Dust uses the same timer-to-frame rule and rotation as clouds, but with a 14-unit radius
        ' around DustSplash + 14. It always uses texture column 10 (u 0.625 to 0.6875) and is
        ' never tinted.
        For X = 0 To DUSTSMAX
            If DustTimer(X) > 0 Then
                Dim FrameX As Single

                If DustTimer(X) > 13 Then
                    FrameX = 3
                ElseIf DustTimer(X) > 9 Then
                    FrameX = 2
                ElseIf DustTimer(X) > 5 Then
                    FrameX = 1
                Else
                    FrameX = 0
                End If
                MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                CSng((DustSplash(X).X + 14 + 14 * Math.Cos(DustAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((DustSplash(X).Y + 14 - 14 * Math.Sin(DustAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.625F, CSng(FrameX / 8))
                MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                CSng((DustSplash(X).X + 14 + 14 * Math.Sin(DustAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((DustSplash(X).Y + 14 + 14 * Math.Cos(DustAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.6875F, CSng(FrameX / 8))
                MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                CSng((DustSplash(X).X + 14 - 14 * Math.Sin(DustAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((DustSplash(X).Y + 14 - 14 * Math.Cos(DustAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.625F, CSng((FrameX + 1) / 8))
                MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                CSng((DustSplash(X).X + 14 - 14 * Math.Cos(DustAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((DustSplash(X).Y + 14 + 14 * Math.Sin(DustAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.6875F, CSng((FrameX + 1) / 8))
                MapVs(V + 4) = MapVs(V + 2)
                MapVs(V + 5) = MapVs(V + 1)
                V += 6
            End If
        Next
        ' Sparks follow the dust geometry (radius 14, centre SparkSplash + 14) and frame rule,
        ' with texture column 9 (u 0.5625 to 0.625).
        For X = 0 To SPARKSMAX
            If SparkTimer(X) > 0 Then
                Dim FrameX As Single

                If SparkTimer(X) > 13 Then
                    FrameX = 3
                ElseIf SparkTimer(X) > 9 Then
                    FrameX = 2
                ElseIf SparkTimer(X) > 5 Then
                    FrameX = 1
                Else
                    FrameX = 0
                End If
                Dim TimerColor As Int32
                ' The spark tint depends on BombCountdown and is shared by every spark drawn in
                ' this pass.
                If BombCountdown = 0 Then
                    TimerColor = &HFFFFFF
                Else
                    ' Multiplying by 257 adds BombCountdown to both the second and lowest bytes at
                    ' once. For example, 100 gives &HFF0000 + &H6464 = &HFF6464. The result only
                    ' stays a per-byte tint while BombCountdown is 0 to 255; larger values carry
                    ' into the next byte.
                    TimerColor = &HFF0000 + BombCountdown * 257
                End If


                MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                CSng((SparkSplash(X).X + 14 + 14 * Math.Cos(SparkAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((SparkSplash(X).Y + 14 - 14 * Math.Sin(SparkAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, TimerColor, 0.5625F, CSng(FrameX / 8))
                MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                CSng((SparkSplash(X).X + 14 + 14 * Math.Sin(SparkAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((SparkSplash(X).Y + 14 + 14 * Math.Cos(SparkAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, TimerColor, 0.625F, CSng(FrameX / 8))
                MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                CSng((SparkSplash(X).X + 14 - 14 * Math.Sin(SparkAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((SparkSplash(X).Y + 14 - 14 * Math.Cos(SparkAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, TimerColor, 0.5625F, CSng((FrameX + 1) / 8))
                MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                CSng((SparkSplash(X).X + 14 - 14 * Math.Cos(SparkAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((SparkSplash(X).Y + 14 + 14 * Math.Sin(SparkAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, TimerColor, 0.625F, CSng((FrameX + 1) / 8))
                MapVs(V + 4) = MapVs(V + 2)
                MapVs(V + 5) = MapVs(V + 1)
                V += 6
            End If
        Next
        Dim SelfColor As Int32
        ' The player quad is tinted with 65408 instead of &HFFFFFF only when WeaponCycler is
        ' exactly 5.
        If WeaponCycler = 5 Then
            SelfColor = 65408
        Else
            SelfColor = &HFFFFFF
        End If
        ' This is a parabola in HighJumpCounter. It is zero at 0 and at HIGHJUMPMAX and negative
        ' in between, so adding it to Y lifts the player upward on screen. With a maximum of 10
        ' and a counter of 5: 5*(5−10) = −25, and −25\2 = −12, because \ truncates toward zero
        ' after the multiply.
        OffsetTile = HighJumpCounter * (HighJumpCounter - HIGHJUMPMAX) \ 2
        ' The player sprite is 16 world units square, with column SDir in row 0. The jump offset
        ' shifts only the screen Y, in world units, before scaling.
        MapVs(V) = New CustomVertex.TransformedColoredTextured( _
        CSng((Self.X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Self.Y - ViewOffset.Y + OffsetTile) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, SelfColor, SDir / 16, 0)
        MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
        CSng((Self.X + 16 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Self.Y - ViewOffset.Y + OffsetTile) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, SelfColor, (SDir + 1) / 16, 0)
        MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
        CSng((Self.X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Self.Y + 16 - ViewOffset.Y + OffsetTile) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, SelfColor, SDir / 16, 1 / 8)
        MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
        CSng((Self.X + 16 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Self.Y + 16 - ViewOffset.Y + OffsetTile) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, SelfColor, (SDir + 1) / 16, 1 / 8)
        MapVs(V + 4) = MapVs(V + 2)
        MapVs(V + 5) = MapVs(V + 1)
        V += 6
        ' Each range is reset and recounted on every call, so it reflects only this pass's scan.
        DarksideRange = 0
        If DarksideIndexHook > -1 Then
            I = DarksideIndexHook
            ' The scan starts at DarksideIndexHook and stops at the first entry whose MI exceeds
            ' MapID, or past DARKSIDERMAX. Only the contiguous run from the hook is considered. A
            ' hook of −1 skips the list and leaves the range at 0.
            While I <= DARKSIDERMAX AndAlso Darksiders(I).MI <= MapID
                If Darksiders(I).Activated Then
                    ' Darksider quads are 20 units square in row 1 (v 1/8 to 2/8), with Drxn
                    ' choosing the column.
                    MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Darksiders(I).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Darksiders(I).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Darksiders(I).Drxn) / 16), CSng(1 / 8))
                    MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Darksiders(I).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Darksiders(I).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Darksiders(I).Drxn + 1) / 16), CSng(1 / 8))
                    MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Darksiders(I).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Darksiders(I).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Darksiders(I).Drxn) / 16), CSng(2 / 8))
                    MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Darksiders(I).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Darksiders(I).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Darksiders(I).Drxn + 1) / 16), CSng(2 / 8))
                    MapVs(V + 4) = MapVs(V + 2)
                    MapVs(V + 5) = MapVs(V + 1)
                    V += 6
                End If

                I += 1
                ' The range counts every entry visited, activated or not. It can therefore exceed
                ' the number of quads this loop wrote.
                DarksideRange += 1
            End While
        End If
        LightsideRange = 0
        If LightsideIndexHook > -1 Then
            I = LightsideIndexHook
            ' Same scan rule as the darksiders, bounded by LIGHTSIDERMAX. Quads use row 2 (v from
            ' 1/4, which is 2/8, to 3/8), and LightsideRange counts every visited entry.
            While I <= LIGHTSIDERMAX AndAlso Lightsiders(I).MI <= MapID
                If Lightsiders(I).Activated Then
                    MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Lightsiders(I).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Lightsiders(I).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Lightsiders(I).Drxn) / 16), CSng(1 / 4))
                    MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Lightsiders(I).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Lightsiders(I).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Lightsiders(I).Drxn + 1) / 16), CSng(1 / 4))
                    MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Lightsiders(I).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Lightsiders(I).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Lightsiders(I).Drxn) / 16), CSng(3 / 8))
                    MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Lightsiders(I).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Lightsiders(I).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Lightsiders(I).Drxn + 1) / 16), CSng(3 / 8))
                    MapVs(V + 4) = MapVs(V + 2)
                    MapVs(V + 5) = MapVs(V + 1)
                    V += 6
                End If

                I += 1
                LightsideRange += 1
            End While
        End If
        ' This is the antipersonnel flicker: in each 100-tick cycle, ticks past 50 use
        ' row 6 and the rest row 5.
        If Tick Mod 100 > 50 Then
            FlameOffset = &H6
        Else
            FlameOffset = 5
        End If
        AntipersonnelRange = 0
        If AntipersonnelIndexHook > -1 Then
            I = AntipersonnelIndexHook
            ' The antipersonnel scan is bounded by ENEMIESMAX and follows the same MI-ordered stop
            ' rule. AP picks the column and FlameOffset picks the row, so v spans FlameOffset/8 to
            ' (FlameOffset+1)/8.
            While I <= ENEMIESMAX AndAlso Antipersonnels(I).MI <= MapID
                If Antipersonnels(I).Activated Then
                    MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Antipersonnels(I).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Antipersonnels(I).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Antipersonnels(I).AP) / 16), CSng(FlameOffset / 8))
                    MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Antipersonnels(I).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Antipersonnels(I).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Antipersonnels(I).AP + 1) / 16), CSng(FlameOffset / 8))
                    MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Antipersonnels(I).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Antipersonnels(I).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Antipersonnels(I).AP) / 16), CSng((FlameOffset + 1) / 8))
                    MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Antipersonnels(I).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Antipersonnels(I).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng((Antipersonnels(I).AP + 1) / 16), CSng((FlameOffset + 1) / 8))
                    MapVs(V + 4) = MapVs(V + 2)
                    MapVs(V + 5) = MapVs(V + 1)
                    V += 6
                End If

                I += 1
                AntipersonnelRange += 1
            End While
        End If
        ' The hourglass bar is placed in raw screen pixels (x 1264 to 1280, y 0 to 960) and does
        ' not move with the view. The guard keeps the fill's division by MaxHourglass from ever
        ' seeing zero, and a maximum of 0 or below draws no bar at all.
        If MaxHourglass > 0 Then
            'frame
            MapVs(V) = New CustomVertex.TransformedColoredTextured(1264, 0, 0.0F, 1.0F, &HFFFFFF, 2 / 16, 4 / 8)
            ' The frame uses the left half of column 2 (u 2/16 to 2.5/16) and the top half of row
            ' 4. Its quad comes first in the buffer, so the fill quad follows it.
            MapVs(V + 1) = New CustomVertex.TransformedColoredTextured(1280, 0, 0.0F, 1.0F, &HFFFFFF, 2.5 / 16, 4 / 8)
            MapVs(V + 2) = New CustomVertex.TransformedColoredTextured(1264, 960, 0.0F, 1.0F, &HFFFFFF, 2 / 16, 4.5 / 8)
            MapVs(V + 3) = New CustomVertex.TransformedColoredTextured(1280, 960, 0.0F, 1.0F, &HFFFFFF, 2.5 / 16, 4.5 / 8)
            MapVs(V + 4) = MapVs(V + 2)
            MapVs(V + 5) = MapVs(V + 1)
            V += 6
            'fill
            MapVs(V) = New CustomVertex.TransformedColoredTextured(1264, 0, 0.0F, 1.0F, &HFFFFFF, 2.5 / 16, 4 / 8)
            MapVs(V + 1) = New CustomVertex.TransformedColoredTextured(1280, 0, 0.0F, 1.0F, &HFFFFFF, 3 / 16, 4 / 8)
            ' The fill grows down from y 0 in proportion to Hourglass/MaxHourglass. For example,
            ' Hourglass 30 of 120 gives 960*30/120 = 240 px. The v range stays fixed at 4/8 to
            ' 4.5/8, so the texture half-cell stretches to whatever height results.
            MapVs(V + 2) = New CustomVertex.TransformedColoredTextured(1264, 960 * Hourglass / MaxHourglass, 0.0F, 1.0F, &HFFFFFF, 2.5 / 16, 4.5 / 8)
            MapVs(V + 3) = New CustomVertex.TransformedColoredTextured(1280, 960 * Hourglass / MaxHourglass, 0.0F, 1.0F, &HFFFFFF, 3 / 16, 4.5 / 8)
            MapVs(V + 4) = MapVs(V + 2)
            MapVs(V + 5) = MapVs(V + 1)
            V += 6
        End If

        ' While StarTimer is positive, every star up to STARSMAX is drawn with no per-star check.
        ' Each is a rotated quad of radius 14 around StarSplash + 14, using column 1 and row 4 (v
        ' 1/2 to 5/8).
        If StarTimer > 0 Then
            For X = 0 To STARSMAX
                MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                CSng((StarSplash(X).X + 14 + 14 * Math.Cos(SAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((StarSplash(X).Y + 14 - 14 * Math.Sin(SAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng(1 / 16), CSng(1 / 2))
                MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                CSng((StarSplash(X).X + 14 + 14 * Math.Sin(SAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((StarSplash(X).Y + 14 + 14 * Math.Cos(SAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng(2 / 16), CSng(1 / 2))
                MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                CSng((StarSplash(X).X + 14 - 14 * Math.Sin(SAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((StarSplash(X).Y + 14 - 14 * Math.Cos(SAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng(1 / 16), CSng(5 / 8))
                MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                CSng((StarSplash(X).X + 14 - 14 * Math.Cos(SAng(X)) - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((StarSplash(X).Y + 14 + 14 * Math.Sin(SAng(X)) - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, CSng(2 / 16), CSng(5 / 8))
                MapVs(V + 4) = MapVs(V + 2)
                MapVs(V + 5) = MapVs(V + 1)
                V += 6
            Next
        End If
        For X = 0 To EXPLOSIONSMAX
            ' An explosion with a frame of zero or below adds nothing. Otherwise it adds up to
            ' three 32-unit pieces, each in texture column 4 (u 0.25 to 0.3125). Each piece moves
            ' one row down the sheet for every 4 frames.
            If ExplosionFrame(X) > 0 Then
                ' The first piece sits 20 units right of the origin and spans rows
                ' ExplosionFrame\4 to +1, for frames 1 to 23. For example, at frame 12 it covers v
                ' 3/8 to 4/8, the second piece 4/8 to 5/8 and the third 5/8 to 6/8.
                If ExplosionFrame(X) < 24 Then
                    MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.25F, CSng((ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 20 + 32 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.3125F, CSng((ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 20 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 32 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.25F, CSng((1 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 20 + 32 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 32 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.3125F, CSng((1 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 4) = MapVs(V + 2)
                    MapVs(V + 5) = MapVs(V + 1)
                    V += 6
                End If
                ' The second piece is offset by 10 across and 20 down.
                If ExplosionFrame(X) < 28 AndAlso ExplosionFrame(X) > 4 Then
                    MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 10 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.25F, CSng((1 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 10 + 32 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 20 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.3125F, CSng((1 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 10 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 20 + 32 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.25F, CSng((2 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 10 + 32 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 20 + 32 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.3125F, CSng((2 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 4) = MapVs(V + 2)
                    MapVs(V + 5) = MapVs(V + 1)
                    V += 6
                End If
                ' The third piece is offset by 10 down and has no upper frame bound here.
                If ExplosionFrame(X) > 8 Then
                    MapVs(V) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 10 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.25F, CSng((2 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 1) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 32 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 10 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.3125F, CSng((2 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 2) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 10 + 32 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.25F, CSng((3 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 3) = New CustomVertex.TransformedColoredTextured( _
                    CSng((Explosions(X).X + 32 - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX), CSng((Explosions(X).Y + 10 + 32 - ViewOffset.Y) * TileStrideY / 20 - ViewTile.Y * TileStrideY), 0.0F, 1.0F, &HFFFFFF, 0.3125F, CSng((3 + ExplosionFrame(X) \ 4) / 8))
                    MapVs(V + 4) = MapVs(V + 2)
                    MapVs(V + 5) = MapVs(V + 1)
                    V += 6
                End If
            End If
        Next
        ' V now equals the number of vertices actually written, always a multiple of 6.
        ' SpriteVertices carries this count out, since it varies with how many objects were
        ' active.
        SpriteVertices = V
        ' Unlock commits the writes into SpriteBfr. MapVs must not be written after this point
        ' until the next Lock.
        SpriteBfr.Unlock()
    End Sub
End Class
