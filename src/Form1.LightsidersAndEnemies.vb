' Runs the per-tick behaviour of the current map's lightsiders and antipersonnel enemies, and
' spawns the bullets the enemies fire. HandleLightside and HandleEnemies each walk their array
' from a start index hook until an entry's MI exceeds MapID, and act only on activated entries.
' Neither advances Tick, so the timing of every firing pattern depends on how often the caller
' changes Tick between calls. Enemy branches read the shared Self position to aim, move by pixel
' steps that are undone when GenCollDet reports a hit, and pass cell coordinates to
' ShootMachineBullet, which turns them back into pixels and claims a free slot in Bullets. Bonus
' and Drxn are reused per type as timers, a packed home position or a patrol leg.
Partial Public Class Form1

#Region " Private Methods "
    ''' <summary>
    ''' X and Y are cell coordinates, and the bullet is placed at 20 times them in pixels. The scan
    ''' starts at slot 3, so slots 0 to 2 are never claimed here, and it takes the first slot whose
    ''' Activated is False. When every slot from 3 to BULLETSMAX is active, the shot is dropped and
    ''' the caller gets no signal.
    ''' </summary>
    Private Sub ShootMachineBullet(ByVal X As Integer, ByVal Y As Integer, ByVal Drxn As Integer, ByVal E As BulletElement)
        Dim I As Integer = 3
        Do Until I > BULLETSMAX OrElse Not Bullets(I).Activated
            I += 1
        Loop
        If I <= BULLETSMAX Then
            ' The new Bullet replaces the inactive one in place. Every enemy shot gets
            ' BULLETFLIGHTTIME and False as its last two arguments.
            Bullets(I) = New Bullet(20 * X + 0, 20 * Y + 0, BULLETFLIGHTTIME, Drxn, E, False)
        End If
    End Sub

    ''' <summary>
    ''' Gives each activated lightsider with GeniusLevel 0 a random wander. Lightsiders with any
    ''' other GeniusLevel are skipped entirely. Bonus counts down by one per call, and the
    ''' lightsider steps 4 px in Drxn only while Bonus is 1 to 5, so each burst moves it at most 20
    ''' px, one cell.
    ''' </summary>
    Private Sub HandleLightside()
        ' A True result from GenCollDet with this character list undoes a lightsider's step.
        Dim AllChars As String = "3/?""#_‹Ž’ºš›¸" & ChrW(&H9D) & "ž´–1+,()*PRT`Š·‘Ÿ¡¨¥¦¶ñòóôõö÷øùúûüýþÿvwxy"
        Dim I As Integer
        ' A hook of -1 means the current map has no lightsiders, and the walk is skipped.
        If LightsideIndexHook > -1 Then
            I = LightsideIndexHook
            ' The walk runs through consecutive entries from the hook and stops at the array end
            ' or at the first entry whose MI is above MapID. OrElse keeps Lightsiders(I) from
            ' being read past LIGHTSIDERMAX.
            Do Until I > LIGHTSIDERMAX OrElse Lightsiders(I).MI > MapID
                If Lightsiders(I).Activated Then
                    If Lightsiders(I).GeniusLevel = 0 Then
                        ' A Bonus at or below zero ends a cycle and draws a new countdown and
                        ' direction. Example: a draw of 10 is decremented to 9 in this same call,
                        ' idles through 9 to 6, moves on the calls where Bonus is 5, 4, 3, 2 and
                        ' 1, and redraws when it reaches 0.
                        If Lightsiders(I).Bonus <= 0 Then
                            ' As with System.Random, Next(10, 2000) yields 10 to 1999, so the
                            ' pauses between bursts vary widely.
                            Lightsiders(I).Bonus = RNG.Next(10, 2000)
                            ' Drxn 0 to 3 means left, up, right and down, matching the cases
                            ' below.
                            Lightsiders(I).Drxn = RNG.Next(4)
                        ElseIf Lightsiders(I).Bonus <= 5 Then
                            Select Case Lightsiders(I).Drxn
                                Case 0
                                    Lightsiders(I).X -= 4
                                    ' The step is applied first and undone if GenCollDet reports a
                                    ' hit with AllChars. Only when that check passes is
                                    ' LeftCollDet consulted, and a hit there undoes the step too,
                                    ' so either check alone blocks the move.
                                    If GenCollDet(AllChars, Lightsiders(I).X, Lightsiders(I).Y, 20) Then Lightsiders(I).X += 4 Else If LeftCollDet(Lightsiders(I).X, Lightsiders(I).Y, 20) Then Lightsiders(I).X += 4
                                Case 1
                                    Lightsiders(I).Y -= 4
                                    If GenCollDet(AllChars, Lightsiders(I).X, Lightsiders(I).Y, 20) Then Lightsiders(I).Y += 4 Else If LeftCollDet(Lightsiders(I).X, Lightsiders(I).Y, 20) Then Lightsiders(I).Y += 4
                                Case 2
                                    Lightsiders(I).X += 4
                                    If GenCollDet(AllChars, Lightsiders(I).X, Lightsiders(I).Y, 20) Then Lightsiders(I).X -= 4 Else If LeftCollDet(Lightsiders(I).X, Lightsiders(I).Y, 20) Then Lightsiders(I).X -= 4
                                Case 3
                                    Lightsiders(I).Y += 4
                                    If GenCollDet(AllChars, Lightsiders(I).X, Lightsiders(I).Y, 20) Then Lightsiders(I).Y -= 4 Else If LeftCollDet(Lightsiders(I).X, Lightsiders(I).Y, 20) Then Lightsiders(I).Y -= 4
                            End Select
                        End If
                        ' The decrement runs for every activated level-0 lightsider on every call,
                        ' including the call that just reloaded Bonus.
                        Lightsiders(I).Bonus -= 1
                    End If
                End If
                I += 1
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Dispatches each activated antipersonnel on its AP type, and an AP value not listed here does
    ''' nothing. Several types fire on a fixed phase of Tick (Mod 250 equal to 0, 80 or 125), so all
    ''' enemies of such a type on one map fire on the same tick rather than staggered.
    ''' </summary>
    Private Sub HandleEnemies()
        ' Q holds the random spark angle that every firing branch below recomputes.
        Dim Q As Double
        Dim AntiPassChars As String = "3/?""#_‹Ž’ºš›¸" & ChrW(&H9D) & "ž´–1+,()*PRT`Š·‘Ÿ¡¨¥¦¶ñòóôõö÷øùúûüýþÿvwxy"
        Dim I, Drxn As Integer
        ' A hook of -1 means no antipersonnels on this map.
        If AntipersonnelIndexHook > -1 Then
            I = AntipersonnelIndexHook
            ' This is the same hook walk as for lightsiders: it stops at ENEMIESMAX or at the
            ' first entry whose MI is above MapID.
            Do Until I > ENEMIESMAX OrElse Antipersonnels(I).MI > MapID
                If Antipersonnels(I).Activated Then
                    If Antipersonnels(I).AP = APType.FourWay_Cannon Then
                        ' Fires on every multiple of 250 ticks, in all four directions from the
                        ' cannon's own cell.
                        If Tick Mod 250 = 0 Then
                            Bbx.PlayWave(4, True)
                            ' X / 20 is Double division, rounded to the nearest Integer (ties to
                            ' even) when passed to the Integer parameter. So X = 30 gives cell 2,
                            ' and X = 50 also gives cell 2. The mace branch uses \ instead, which
                            ' truncates.
                            ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 0, BulletElement.Shockwave)
                            ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 1, BulletElement.Shockwave)
                            ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 2, BulletElement.Shockwave)
                            ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 3, BulletElement.Shockwave)
                            ' Q lies in [0, 3.14), about half a turn. The two sparks fly at speed
                            ' 5 in exactly opposite directions, so one random angle covers the
                            ' whole circle.
                            Q = RNG.NextDouble * 3.14
                            CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                            CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                        End If
                    ElseIf Antipersonnels(I).AP = APType.IceBox_Guard Then
                        ' The home position is packed once into Bonus as Y * 2500 + X. For
                        ' example, X 300 and Y 200 give 500300, and Mod 2500 and \ 2500 recover
                        ' 300 and 200. This holds only while X stays within 0 to 2499.
                        If Antipersonnels(I).Bonus = 0 Then Antipersonnels(I).Bonus = Antipersonnels(I).Y * 2500 + Antipersonnels(I).X
                        ' X and Y are rewritten from the packed home on every call, tracing a
                        ' circle of radius 40 px around it. Tick / 16 is Double division, so one
                        ' lap takes about 2π × 16 ≈ 100 ticks.
                        Antipersonnels(I).X = CInt((Antipersonnels(I).Bonus Mod 2500) + 40 * Math.Sin(Tick / 16))
                        Antipersonnels(I).Y = CInt((Antipersonnels(I).Bonus \ 2500) + 40 * Math.Cos(Tick / 16))
                        ' Aims every 4th tick. A vertical line-up is tested before a horizontal
                        ' one, so at most one beam fires per check.
                        If Tick Mod 4 = 0 Then
                            ' For a column line-up, the player's X must lie strictly within 4 px
                            ' of the guard's X.
                            If Self.X > Antipersonnels(I).X - 4 AndAlso Self.X < Antipersonnels(I).X + 4 Then
                                If Self.Y > Antipersonnels(I).Y Then
                                    ' The beam starts two cells below the guard and flies down (3)
                                    ' toward the player. The Else branch mirrors this upward (1),
                                    ' starting two cells above.
                                    ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20 + 2, 3, BulletElement.FreezeBeam)
                                Else
                                    ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20 - 2, 1, BulletElement.FreezeBeam)
                                End If
                                Q = RNG.NextDouble * 3.14
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                            ElseIf Self.Y > Antipersonnels(I).Y - 4 AndAlso Self.Y < Antipersonnels(I).Y + 4 Then
                                If Self.X > Antipersonnels(I).X Then
                                    ' For a horizontal line-up, the beam starts two cells out on
                                    ' the side facing the player and flies right (2) or left (0).
                                    ShootMachineBullet(Antipersonnels(I).X / 20 + 2, Antipersonnels(I).Y / 20, 2, BulletElement.FreezeBeam)
                                Else
                                    ShootMachineBullet(Antipersonnels(I).X / 20 - 2, Antipersonnels(I).Y / 20, 0, BulletElement.FreezeBeam)
                                End If
                                Q = RNG.NextDouble * 3.14
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                            End If
                        End If
                    ElseIf Antipersonnels(I).AP = APType.Reactor_Core Then
                        ' Uses the same aim test as the ice guard, but every 8th tick, with a
                        ' window of under 16 px and the shot starting one cell out. This branch
                        ' never changes the core's position and plays no sound.
                        If Tick Mod 8 = 0 Then
                            If Self.X > Antipersonnels(I).X - 16 AndAlso Self.X < Antipersonnels(I).X + 16 Then
                                If Self.Y > Antipersonnels(I).Y Then
                                    ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20 + 1, 3, BulletElement.Shockwave)
                                Else
                                    ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20 - 1, 1, BulletElement.Shockwave)
                                End If
                                Q = RNG.NextDouble * 3.14
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                            ElseIf Self.Y > Antipersonnels(I).Y - 16 AndAlso Self.Y < Antipersonnels(I).Y + 16 Then
                                If Self.X > Antipersonnels(I).X Then
                                    ShootMachineBullet(Antipersonnels(I).X / 20 + 1, Antipersonnels(I).Y / 20, 2, BulletElement.Shockwave)
                                Else
                                    ShootMachineBullet(Antipersonnels(I).X / 20 - 1, Antipersonnels(I).Y / 20, 0, BulletElement.Shockwave)
                                End If
                                Q = RNG.NextDouble * 3.14
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                            End If
                        End If
                    ElseIf Antipersonnels(I).AP = APType.TriBlast_Monitor Then
                        ' Fires at phase 125 of the 250-tick cycle, half a cycle after the
                        ' four-way cannons. With dx = Self.X - X and dy = Self.Y - Y, the local
                        ' Drxn is 1 when dx + dy > 20, and the next test is dy > dx.
                        If Tick Mod 250 = 125 Then
                            If Self.Y > Antipersonnels(I).Y - Self.X + Antipersonnels(I).X + 20 Then Drxn = 1 Else Drxn = 0
                            ' Combining both diagonals: with dy > dx the monitor shoots down (3)
                            ' or left (0), otherwise right (2) or up (1). Example: dx = 10 and dy
                            ' = 5 give a sum of 15, which is not over 20, and dy < dx, so it
                            ' shoots up.
                            If Self.Y > Antipersonnels(I).Y + Self.X - Antipersonnels(I).X Then
                                If Drxn = 1 Then Antipersonnels(I).Drxn = 3 Else Antipersonnels(I).Drxn = 0
                            Else
                                If Drxn = 1 Then Antipersonnels(I).Drxn = 2 Else Antipersonnels(I).Drxn = 1
                            End If
                            ' The chosen direction is stored on the entry in Drxn before the
                            ' volley.
                            Bbx.PlayWave(4, True)
                            ' Horizontal volleys (0 and 2) are spread over the rows above and
                            ' below, and vertical volleys over the neighbouring columns. The
                            ' middle bullet is Ichthyowave and the two flanks are Shockwave.
                            If Antipersonnels(I).Drxn Mod 2 = 0 Then
                                ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20 - 1, Antipersonnels(I).Drxn, BulletElement.Shockwave)
                                ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, Antipersonnels(I).Drxn, BulletElement.Ichthyowave)
                                ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20 + 1, Antipersonnels(I).Drxn, BulletElement.Shockwave)
                            Else
                                ShootMachineBullet(Antipersonnels(I).X / 20 - 1, Antipersonnels(I).Y / 20, Antipersonnels(I).Drxn, BulletElement.Shockwave)
                                ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, Antipersonnels(I).Drxn, BulletElement.Ichthyowave)
                                ShootMachineBullet(Antipersonnels(I).X / 20 + 1, Antipersonnels(I).Y / 20, Antipersonnels(I).Drxn, BulletElement.Shockwave)
                            End If
                            Q = RNG.NextDouble * 3.14
                            CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                            CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                        End If
                    ElseIf Antipersonnels(I).AP = APType.Metagun_Monitor Then
                        ' Fires one Boxedwave at phase 80 of 250: left if the player is strictly
                        ' left of the monitor, otherwise right. No line-up is required, and no
                        ' sound plays.
                        If Tick Mod 250 = 80 Then
                            If Self.X < Antipersonnels(I).X Then
                                ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 0, BulletElement.Boxedwave)
                            Else
                                ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 2, BulletElement.Boxedwave)
                            End If
                            Q = RNG.NextDouble * 3.14
                            CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                            CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                        End If
                    ElseIf Antipersonnels(I).AP = APType.Blue_Sentry Then
                        ' Sentries act on odd ticks only. Bonus is both the fire cooldown and the
                        ' patrol direction, held in its lowest bit: odd moves down, even moves up.
                        ' The -2 steps and the +10 reload keep that bit, so firing never
                        ' flips direction. For example, Bonus 1 fires
                        ' and becomes 11, then counts 9, 7, 5, 3, 1 over the next five odd ticks
                        ' and fires on the sixth, at most once every 12 ticks.
                        If Tick Mod 2 = 1 Then
                            If Antipersonnels(I).Bonus > 2 Then
                                Antipersonnels(I).Bonus -= 2
                            Else
                                ' The fire window is asymmetric: Self.Y must be above Y - 16 and
                                ' below Y + 20. Outside it, Bonus stays at 1 or 2, so the sentry
                                ' fires on the first odd tick the player enters the window.
                                If Self.Y > Antipersonnels(I).Y - 16 AndAlso Self.Y < Antipersonnels(I).Y + 20 Then
                                    Bbx.PlayWave(16, True)
                                    If Self.X < Antipersonnels(I).X Then
                                        ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 0, BulletElement.Shockwave)
                                    Else
                                        ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 2, BulletElement.Shockwave)
                                    End If
                                    Q = RNG.NextDouble * 3.14
                                    CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                    CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                                    Antipersonnels(I).Bonus += 10
                                End If
                            End If
                            ' The Integer result of Bonus And 1 converts to Boolean, so any odd
                            ' Bonus counts as True.
                            If Antipersonnels(I).Bonus And 1 Then
                                Antipersonnels(I).Y += 4
                                If GenCollDet(OPPChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then
                                    Antipersonnels(I).Y -= 4
                                    ' When the downward step hits OPPChars, it is undone and Bonus
                                    ' becomes 0. That is even, so the sentry now patrols up, and
                                    ' it is also ready to fire on the next odd tick, since 0 is
                                    ' not above 2.
                                    Antipersonnels(I).Bonus = 0
                                End If
                            Else
                                Antipersonnels(I).Y -= 4
                                If GenCollDet(OPPChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then
                                    Antipersonnels(I).Y += 4
                                    ' This is the mirror case: blocked above, Bonus 1 turns the
                                    ' sentry downward, again with the cooldown cleared.
                                    Antipersonnels(I).Bonus = 1
                                End If
                            End If
                        End If
                    ElseIf Antipersonnels(I).AP = APType.Red_Sentry Then
                        ' Same cooldown, fire window and patrol as the blue sentry. The two
                        ' branches differ only in the bullet element, Heatbeam instead of
                        ' Shockwave.
                        If Tick Mod 2 = 1 Then
                            If Antipersonnels(I).Bonus > 2 Then
                                Antipersonnels(I).Bonus -= 2
                            Else
                                If Self.Y > Antipersonnels(I).Y - 16 AndAlso Self.Y < Antipersonnels(I).Y + 20 Then
                                    Bbx.PlayWave(16, True)
                                    If Self.X < Antipersonnels(I).X Then
                                        ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 0, BulletElement.Heatbeam)
                                    Else
                                        ShootMachineBullet(Antipersonnels(I).X / 20, Antipersonnels(I).Y / 20, 2, BulletElement.Heatbeam)
                                    End If
                                    Q = RNG.NextDouble * 3.14
                                    CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                    CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                                    Antipersonnels(I).Bonus += 10
                                End If
                            End If
                            If Antipersonnels(I).Bonus And 1 Then
                                Antipersonnels(I).Y += 4
                                If GenCollDet(OPPChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then
                                    Antipersonnels(I).Y -= 4
                                    Antipersonnels(I).Bonus = 0
                                End If
                            Else
                                Antipersonnels(I).Y -= 4
                                If GenCollDet(OPPChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then
                                    Antipersonnels(I).Y += 4
                                    Antipersonnels(I).Bonus = 1
                                End If
                            End If
                        End If
                    ElseIf Antipersonnels(I).AP = APType.Jet_Striker Then
                        ' Bonus is the patrol leg, moving 5 px on every call: 0 up, 1 left, 2
                        ' down, 3 right, then back to 0. A leg ends when a step crosses an edge or
                        ' lands on NoJetChars. The step is then undone and the next leg starts.
                        Select Case Antipersonnels(I).Bonus
                            Case 0
                                Antipersonnels(I).Y -= 5
                                ' Y \ 10 puts Y into 10 px bands, so Y=125 and Self.Y=129
                                ' both give 12. At 5 px per tick the jet can spend two ticks in
                                ' one band, but the leg change after firing allows only one volley
                                ' per pass. The middle shot starts one cell further along the
                                ' firing direction than the two flanking ones.
                                If Antipersonnels(I).Y \ 10 = Self.Y \ 10 Then
                                    ' A band match fires three Napalm shots left (0). The step is
                                    ' then undone and the leg ends at once, so the jet turns left
                                    ' at the player's row instead of flying on to the top edge.
                                    Bbx.PlayWave(4, True)
                                    ShootMachineBullet(Antipersonnels(I).X / 20 + 1, Antipersonnels(I).Y / 20 - 1, 0, BulletElement.Napalm)
                                    ShootMachineBullet(Antipersonnels(I).X / 20 - 1, Antipersonnels(I).Y / 20, 0, BulletElement.Napalm)
                                    ShootMachineBullet(Antipersonnels(I).X / 20 + 1, Antipersonnels(I).Y / 20 + 1, 0, BulletElement.Napalm)
                                    Q = RNG.NextDouble * 3.14
                                    CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                    CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                                    Antipersonnels(I).Y += 5
                                    Antipersonnels(I).Bonus = 1
                                ElseIf Antipersonnels(I).Y < 20 Then
                                    Antipersonnels(I).Y += 5
                                    Antipersonnels(I).Bonus = 1
                                ElseIf GenCollDet(NoJetChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then
                                    Antipersonnels(I).Y += 5
                                    Antipersonnels(I).Bonus = 1
                                End If
                            Case 1
                                Antipersonnels(I).X -= 5
                                ' X < 20 is the left edge. The left leg never fires.
                                If Antipersonnels(I).X < 20 Then
                                    Antipersonnels(I).X += 5
                                    Antipersonnels(I).Bonus = 2
                                ElseIf GenCollDet(NoJetChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then
                                    Antipersonnels(I).X += 5
                                    Antipersonnels(I).Bonus = 2
                                End If
                            Case 2
                                Antipersonnels(I).Y += 5
                                ' The down leg mirrors the up leg: on a band match it fires three
                                ' Napalm shots right (2), the middle one a cell further right, and
                                ' moves on to leg 3.
                                If Antipersonnels(I).Y \ 10 = Self.Y \ 10 Then
                                    Bbx.PlayWave(4, True)
                                    ShootMachineBullet(Antipersonnels(I).X / 20 - 1, Antipersonnels(I).Y / 20 - 1, 2, BulletElement.Napalm)
                                    ShootMachineBullet(Antipersonnels(I).X / 20 + 1, Antipersonnels(I).Y / 20, 2, BulletElement.Napalm)
                                    ShootMachineBullet(Antipersonnels(I).X / 20 - 1, Antipersonnels(I).Y / 20 + 1, 2, BulletElement.Napalm)
                                    Q = RNG.NextDouble * 3.14
                                    CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                    CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                                    Antipersonnels(I).Y -= 5
                                    Antipersonnels(I).Bonus = 3
                                ElseIf Antipersonnels(I).Y > DBORDER Then
                                    Antipersonnels(I).Y -= 5
                                    Antipersonnels(I).Bonus = 3
                                ElseIf GenCollDet(NoJetChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then
                                    Antipersonnels(I).Y -= 5
                                    Antipersonnels(I).Bonus = 3
                                End If
                            Case 3
                                Antipersonnels(I).X += 5
                                If Antipersonnels(I).X > RBORDER Then
                                    Antipersonnels(I).X -= 5
                                    Antipersonnels(I).Bonus = 0
                                ElseIf GenCollDet(NoJetChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then
                                    Antipersonnels(I).X -= 5
                                    Antipersonnels(I).Bonus = 0
                                End If
                        End Select
                    ElseIf Antipersonnels(I).AP = APType.Whirling_Mace Then
                        ' Active while Tick Mod 480 is 0 to 330, which is 331 ticks of every 480.
                        ' For the remaining 149 ticks the mace neither moves nor fires.
                        If (Tick Mod 480) <= 330 Then
                            ' Every 5th tick in the active span draws a new drift direction and,
                            ' in a separate draw, one of four shot pairs, so the shots are
                            ' unrelated to the drift. The other four ticks only drift.
                            If Tick Mod 5 = 0 Then
                                Antipersonnels(I).Drxn = RNG.Next(4)
                                Select Case RNG.Next(4)
                                    Case 0
                                        ' Each pair fires Extinguisher one way from the mace's
                                        ' cell and Shockwave the opposite way from the
                                        ' neighbouring cell on that side. Here Extinguisher goes
                                        ' left, and Shockwave goes right from one cell to the
                                        ' right. \ truncates, so X = 30 gives cell 1.
                                        ShootMachineBullet(Antipersonnels(I).X \ 20, Antipersonnels(I).Y \ 20, 0, BulletElement.Extinguisher)
                                        ShootMachineBullet(Antipersonnels(I).X \ 20 + 1, Antipersonnels(I).Y \ 20, 2, BulletElement.Shockwave)
                                        Bbx.PlayWave(5, True)
                                    Case 1
                                        ShootMachineBullet(Antipersonnels(I).X \ 20, Antipersonnels(I).Y \ 20, 1, BulletElement.Extinguisher)
                                        ShootMachineBullet(Antipersonnels(I).X \ 20, Antipersonnels(I).Y \ 20 + 1, 3, BulletElement.Shockwave)
                                        Bbx.PlayWave(5, True)
                                    Case 2
                                        ShootMachineBullet(Antipersonnels(I).X \ 20, Antipersonnels(I).Y \ 20, 2, BulletElement.Extinguisher)
                                        ShootMachineBullet(Antipersonnels(I).X \ 20 - 1, Antipersonnels(I).Y \ 20, 0, BulletElement.Shockwave)
                                        Bbx.PlayWave(5, True)
                                    Case 3
                                        ShootMachineBullet(Antipersonnels(I).X \ 20, Antipersonnels(I).Y \ 20, 3, BulletElement.Extinguisher)
                                        ShootMachineBullet(Antipersonnels(I).X \ 20, Antipersonnels(I).Y \ 20 - 1, 1, BulletElement.Shockwave)
                                        Bbx.PlayWave(5, True)
                                End Select
                                Q = RNG.NextDouble * 3.14
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(5 * Math.Sin(Q)), CSng(5 * Math.Cos(Q)))
                                CreateSpark(Antipersonnels(I).X + 0, Antipersonnels(I).Y + 0, CSng(-5 * Math.Sin(Q)), CSng(-5 * Math.Cos(Q)))
                            Else
                                ' Drift follows the Drxn from the last firing tick at 2 px per
                                ' tick. A step into OPPChars is undone, so a blocked mace stays
                                ' put until the next draw.
                                Select Case Antipersonnels(I).Drxn
                                    Case 0
                                        Antipersonnels(I).X -= 2
                                        If GenCollDet(OPPChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then Antipersonnels(I).X += 2
                                    Case 1
                                        Antipersonnels(I).Y -= 2
                                        If GenCollDet(OPPChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then Antipersonnels(I).Y += 2
                                    Case 2
                                        Antipersonnels(I).X += 2
                                        If GenCollDet(OPPChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then Antipersonnels(I).X -= 2
                                    Case 3
                                        Antipersonnels(I).Y += 2
                                        If GenCollDet(OPPChars, Antipersonnels(I).X, Antipersonnels(I).Y, 20) Then Antipersonnels(I).Y -= 2
                                End Select
                            End If
                        End If
                    End If
                End If
                I += 1
            Loop
        End If
    End Sub
#End Region

End Class
