' Runs the whole program from the form's Load handler. It sizes the window, loads sounds, side and
' enemy data, controls, the world and every map, sets up Direct3D render state and vertex buffers,
' then loops by hand until Running is cleared. Each pass dispatches on Dispmode. Regular advances
' the simulation and particle effects, the menu modes rebuild CusText lines and draw them, and
' Death, Scroll, FlagRoll and SeasonRoll play timed sequences counted by SecTick before returning
' to Regular. Tick advances once per pass in every mode; after the loop the buffers, textures and
' device are disposed and the form closes.
Imports Microsoft.DirectX.Direct3D
Imports System.IO
Imports System.Math

Partial Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This handler keeps running until quit, so the window must be shown here. Where the form
        ' already counts as visible when Load is raised, Show() alone changes nothing and the window
        ' would never be mapped; hiding it first makes Show() map it.
        Location = Screen.PrimaryScreen.Bounds.Location
        ' The window is pinned to the primary screen's top-left corner at a fixed outer size, so
        ' the client area read below is that size minus any border and caption.
        Size = New Size(1280, 960)
        Hide() : Show() : Focus()
        ' Screen metrics come from the client rectangle, not from Size, so they match the drawable
        ' area that the rendering fills.
        ScrPxWide = Me.ClientRectangle.Width
        ScrPxHgt = Me.ClientRectangle.Height
        ' The client area is divided into a 40 by 30 tile grid; a 1280-pixel-wide client area, for
        ' example, gives a stride of 32.
        TileStrideX = ScrPxWide / 40
        TileStrideY = ScrPxHgt / 30

        ' The seed is the current hour, so runs started within the same hour produce the same
        ' random sequence.
        RNG = New Random(Date.Now.Hour)

        ' The loop below starts on the main menu; nothing is simulated until Dispmode changes to
        ' Regular.
        Dispmode = DispModes.MainMenu

        ' Twenty paths, indices 0 to 19; the index of each entry is the number later passed to
        ' Bbx.PlayWave, so inserting or reordering entries shifts every sound played by number.
        Dim SoundFiles(19) As String
        SoundFiles(0) = Application.StartupPath & "\files\wheeze.wav"
        SoundFiles(1) = Application.StartupPath & "\files\exposion.wav"
        SoundFiles(2) = Application.StartupPath & "\files\curta.wav"
        SoundFiles(3) = Application.StartupPath & "\files\kinky.wav"
        SoundFiles(4) = Application.StartupPath & "\files\kabom.wav"
        SoundFiles(5) = Application.StartupPath & "\files\musk.wav"
        SoundFiles(6) = Application.StartupPath & "\files\sbatter.wav"
        SoundFiles(7) = Application.StartupPath & "\files\unloc.wav"
        SoundFiles(8) = Application.StartupPath & "\files\whp.wav"
        SoundFiles(9) = Application.StartupPath & "\files\argh.wav"
        SoundFiles(10) = Application.StartupPath & "\files\augh.wav"
        SoundFiles(11) = Application.StartupPath & "\files\aghh.wav"
        SoundFiles(12) = Application.StartupPath & "\files\egh.wav"
        SoundFiles(13) = Application.StartupPath & "\files\ogh.wav"
        SoundFiles(14) = Application.StartupPath & "\files\ugh.wav"
        SoundFiles(15) = Application.StartupPath & "\files\fanbl.wav"
        SoundFiles(16) = Application.StartupPath & "\files\plug.wav"
        SoundFiles(17) = Application.StartupPath & "\files\clock.wav"
        SoundFiles(18) = Application.StartupPath & "\files\picpic.wav"
        SoundFiles(19) = Application.StartupPath & "\files\ahhh.wav"
        ' The form's window handle is passed along with the path list, so the sound object is
        ' created only after the window has been shown above.
        Bbx = New Sonic3(Me.Handle, SoundFiles)
        Bbx.SetMusicVolume(10)
        Bbx.SetWaveVolume(90)

        ' Plays entry 16 of the list above.
        Bbx.PlayWave(16, True)

        ' Side and enemy data are read from text files beside the executable, not from the files
        ' subfolder used for sounds and maps.
        LoadDarksiders(Application.StartupPath & "\dark.txt")
        LoadLightsiders(Application.StartupPath & "\light.txt")
        LoadAntipersonnel(Application.StartupPath & "\anti.txt")
        LoadControls()

        LoadWorld(Application.StartupPath & "\files\globedat.txt")

        Dim a As Int32
        ' Maps are numbered 0 to MM inclusive, each read from a file named by its index. OnRed,
        ' OnBlue and OnGreen are reset to 0, 1 and 2 for every map.
        For a = 0 To MM
            LoadMap(Application.StartupPath & "\files\" & a.ToString & ".qrl", a)
            OnRed(a) = 0
            OnBlue(a) = 1
            OnGreen(a) = 2
        Next
        ' Starting state for a new session: player position, map grid coordinate SGV and view
        ' tile. The save point is copied from them, so a death before any scroll returns here.
        Self = New Point(960, 1160) : SGV = New Point(0, 0)
        ViewTile.X = 30 : ViewTile.Y = 35
        Controlling = -1
        MapID = 0
        SavePointSelf = Self : SavePointSGV = SGV
        SelfLift = 255 : Resolute = 1

        Init()
        ' These render states need the device D9, so they follow Init() and precede any drawing.
        ' With counter-clockwise culling, triangles that appear counter-clockwise on screen are
        ' dropped. Alpha blending computes source times alpha plus destination times one minus
        ' alpha; at alpha 0.25, for example, a quarter of the new colour covers three quarters of
        ' the old.
        D9.RenderState.CullMode = Cull.CounterClockwise
        D9.RenderState.AlphaBlendEnable = True
        D9.RenderState.SourceBlend = Blend.SourceAlpha
        D9.RenderState.DestinationBlend = Blend.InvSourceAlpha

        ' Textures load before the buffers are created; both are disposed in the reverse direction
        ' after the loop ends.
        InitTextures()
        ' Each buffer holds pretransformed, coloured, textured vertices, so positions are given
        ' directly in screen pixels. WriteOnly means the code fills the buffers but never reads
        ' them back. Pool.Managed has Direct3D keep its own copy to restore after a lost device.
        ' The second argument is the buffer's vertex capacity.
        MapBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), _
            7926, D9, Usage.WriteOnly, _
            CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        SpriteBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), _
            1284, D9, Usage.WriteOnly, _
            CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        TextBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), _
            18900, D9, Usage.WriteOnly, _
            CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        TimerBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), _
            66, D9, Usage.WriteOnly, _
            CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        UnderBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), _
            64800, D9, Usage.WriteOnly, _
            CustomVertex.TransformedColoredTextured.Format, Pool.Managed)

        ' Save slots S1 to S4 are written from the current fresh state whenever the file is
        ' missing, so at startup the continue screen finds a file for every slot.
        For SlotNum As Int32 = 1 To 4
            If File.Exists(Application.StartupPath & "\S" & SlotNum.ToString & ".qls") = False Then
                SaveGame(Application.StartupPath & "\S" & SlotNum.ToString & ".qls")
            End If
        Next

        Dim FXN As Int32
        ' The GoTo below repeats while Running stays True; the loop itself never sets it to False,
        ' so that must happen in code reached from the handlers or DoEvents.
        Running = True
GameLoop:
        ' For example, Tick 0 to 3 gives 0, Tick 4 to 7 gives 1 and Tick 16 wraps back to 0, so
        ' each frame shows for four passes.
        FXN = (Tick \ 4) Mod 4 'four frames

        If Dispmode = DispModes.Regular Then
            ' A nonzero EventIndicator suspends movement, bullets, both sides, enemies and the
            ' hourglass, and hands the frame to ProcessEvent instead.
            If EventIndicator = 0 Then
                Movement()
                BulletMovement()
                HandleDarkside()
                HandleLightside()
                HandleEnemies()

                ' MaxHourglass is raised to the largest value Hourglass has held since the last
                ' timeout. When the countdown reaches zero both are cleared and EventIndicator is
                ' set to 1500, so the next frame takes the ProcessEvent branch.
                If Hourglass > 0 Then
                    If MaxHourglass < Hourglass Then MaxHourglass = Hourglass
                    Hourglass -= 1
                    If Hourglass = 0 Then
                        MaxHourglass = 0
                        EventIndicator = 1500
                    End If
                End If
            Else
                ProcessEvent()
            End If
            ' FireAndGates runs on every fifteenth tick, e.g. Tick 0, 15 and 30, whether or not an
            ' event is in progress.
            If Tick Mod 15 = 0 Then FireAndGates()

            ' These timers count down one per frame and stop at zero.
            If TextTimer > 0 Then TextTimer -= 1
            If CameraCooldown > 0 Then CameraCooldown -= 1

            ' Each frame of jet fuel sets SHigh and leaves a cloud 16 pixels up and left of the
            ' player. The cloud drifts at a random speed because RNG.Next(5) - 2 gives -2 to 2 on
            ' each axis.
            If JetFuel > 0 Then
                JetFuel -= 1
                SHigh = True
                CreateCloud(Self.X - 16, Self.Y - 16, RNG.Next(5) - 2, RNG.Next(5) - 2)
            End If

            ' The motorbike's exhaust cloud moves 4 pixels per frame opposite the facing
            ' direction: facing West, it drifts east at +4.
            If MotorFuel > 0 Then
                MotorFuel -= 1
                If SDir = Direction.West Then
                    CreateCloud(Self.X - 16, Self.Y - 16, 4, 0)
                ElseIf SDir = Direction.North Then
                    CreateCloud(Self.X - 16, Self.Y - 16, 0, 4)
                ElseIf SDir = Direction.East Then
                    CreateCloud(Self.X - 16, Self.Y - 16, -4, 0)
                ElseIf SDir = Direction.South Then
                    CreateCloud(Self.X - 16, Self.Y - 16, 0, -4)
                End If
            End If

            SkiPsn()
            BeastPsn()

            ' StarTimer drops by one per star inside the loop, so each frame removes STARSMAX + 1.
            ' A value of 90 therefore lasts about 90 / (STARSMAX + 1) frames. Stars move at 8
            ' times their unit velocity.
            If StarTimer > 0 Then
                For a = 0 To STARSMAX
                    StarSplash(a).X += 8 * StarVelocity(a).X
                    StarSplash(a).Y += 8 * StarVelocity(a).Y
                    ' Each star's angle is offset by 50 per index and turns 0.25 per tick; at Tick
                    ' 100, star 2 is at 100 + 25 = 125.
                    SAng(a) = 50 * a + 0.25F * (Tick Mod 360)
                    StarTimer -= 1
                Next
            End If

            ' A timer above zero marks an active cloud. It advances each frame and the cloud moves
            ' until the timer passes 16, then frees the slot. A timer started at 1 moves on values
            ' 2 to 16, which is 15 frames.
            For a = 0 To CLOUDSMAX
                If CloudTimer(a) > 0 Then
                    CloudTimer(a) += 1
                    If CloudTimer(a) > 16 Then
                        CloudTimer(a) = 0
                    Else
                        CloudSplash(a).X += CloudVelocity(a).X
                        CloudSplash(a).Y += CloudVelocity(a).Y
                        CloudAng(a) = 50 * a + 0.25F * (Tick Mod 360)
                    End If

                End If
            Next

            ' Dust uses the same 16-step lifetime and slow rotation as the clouds.
            For a = 0 To DUSTSMAX
                If DustTimer(a) > 0 Then
                    DustTimer(a) += 1
                    If DustTimer(a) > 16 Then
                        DustTimer(a) = 0
                    Else
                        DustSplash(a).X += DustVelocity(a).X
                        DustSplash(a).Y += DustVelocity(a).Y
                        DustAng(a) = 50 * a + 0.25F * (Tick Mod 360)
                    End If

                End If
            Next
            ' Sparks follow the same lifetime rule as clouds and dust.
            For a = 0 To SPARKSMAX
                If SparkTimer(a) > 0 Then
                    SparkTimer(a) += 1
                    If SparkTimer(a) > 16 Then
                        SparkTimer(a) = 0
                    Else
                        SparkSplash(a).X += SparkVelocity(a).X
                        SparkSplash(a).Y += SparkVelocity(a).Y
                        SparkAng(a) = 50 * a + 0.25F * (Tick Mod 360)
                    End If

                End If
            Next

            ' An explosion with a nonzero frame advances one frame per tick and clears at 32, so
            ' one started at 1 shows frames 1 to 31.
            For a = 0 To EXPLOSIONSMAX
                If ExplosionFrame(a) > 0 Then
                    ExplosionFrame(a) += 1
                    If ExplosionFrame(a) >= 32 Then ExplosionFrame(a) = 0

                End If
            Next

            ' Regular mode is drawn only after all simulation and effect updates, so each frame
            ' shows the state just computed.
            RenderRegular(FXN)
        ElseIf Dispmode = DispModes.MainMenu Then
            ' The selected row is marked by an asterisk in place of a space at column 8; Cursorloc
            ' outside 0 to 2 leaves rows 2 to 4 as they were last set.
            CusText(0) = "        --QUADRILL 4--" : CusText(1) = ""
            If Cursorloc = 0 Then
                CusText(2) = "        * TEST RUN (DO NOT SAVE)"
                CusText(3) = "          NEW/RESUME"
                CusText(4) = "          CONTROLS"
            ElseIf Cursorloc = 1 Then
                CusText(2) = "          TEST RUN (DO NOT SAVE)"
                CusText(3) = "        * NEW/RESUME"
                CusText(4) = "          CONTROLS"
            ElseIf Cursorloc = 2 Then
                CusText(2) = "          TEST RUN (DO NOT SAVE)"
                CusText(3) = "          NEW/RESUME"
                CusText(4) = "        * CONTROLS"
            End If

            ' In the menus, Tick wraps to 0 once past 40.
            If Tick > 40 Then Tick = 0
            ' CusLines tells SetupFonts how many CusText entries to lay out, so it must match the
            ' rows filled just above.
            CusLines = 5 : SetupFonts()
            RenderMenu(FXN)
        ElseIf Dispmode = DispModes.TalkingTime Then
            ' Dialogue and the in-game menu draw over the normal scene, but the world is not
            ' simulated while they are shown.
            SetupDialogue()
            RenderRegular(FXN)
            If DlgTimer > 0 Then DlgTimer -= 1
        ElseIf Dispmode = DispModes.MenuTime Then
            SetupMenu()
            RenderRegular(FXN)
        ElseIf Dispmode = DispModes.ControlSetup Then
            CusText(0) = "  --CONTROLS (PRESS ENTER TO CHANGE)--" : CusText(1) = ""
            ' Key names come from each Keys value's ToString, so the list always shows the current
            ' bindings.
            CusText(2) = "  NAVIGATION " & UpKey.ToString & ", " & _
                LeftKey.ToString & ", " & DownKey.ToString & _
                ", and " & RightKey.ToString
            CusText(3) = "  INTERACT " & InteractKey.ToString
            CusText(4) = "  CLEAR TEXT " & ClearKey.ToString
            CusText(5) = "  WALK/RUN " & WalkKey.ToString
            CusText(6) = "  RETRY " & RetryKey.ToString
            CusText(7) = "  SHOW STATUS " & DisplayKey.ToString
            CusText(8) = "  FIRE " & ShootKey.ToString
            CusText(9) = "  CHANGE WEAPON " & ChangeKey.ToString
            CusText(10) = "  DESTROY BULLETS " & DestroyKey.ToString
            CusText(11) = "  USE BOMB " & BombKey.ToString
            CusText(12) = "  USE MOTORBIKE " & MotorbikeKey.ToString
            CusText(13) = "  USE JETPACK " & JetpackKey.ToString
            CusText(14) = "  < BACK TO MAIN MENU"
            ' ControlCursorloc 0 to 12 selects rows 2 to 14, whose first character (a space) is
            ' replaced by the marker. The selected entry must be at least one character long for
            ' Substring(1).
            CusText(ControlCursorloc + 2) = "*" & CusText(ControlCursorloc + 2).Substring(1)
            If Tick > 40 Then Tick = 0
            CusLines = 15 : SetupFonts()
            RenderMenu(FXN)
        ElseIf Dispmode = DispModes.ContinueScreen Then
            ' ControlCursorloc is reused here: values 0 to 3 pick slot files 1 to 4, and 4 picks
            ' the back row at entry 6.
            CusText(0) = "  --LOAD GAME (Press Delete to clear selected file)--" : CusText(1) = ""
            For a = 0 To 3
                ' Each slot line shows the file's last write time. Entries for absent files are
                ' not rewritten, so they keep whatever text they last held.
                If File.Exists(Application.StartupPath & "\S" & (a + 1) & ".qls") Then
                    CusText(a + 2) = "  FILE " & (a + 1).ToString & " " & _
                        File.GetLastWriteTime(Application.StartupPath & "\S" & (a + 1) & ".qls").ToString("yyyy MMM dd HH:mm")
                End If
            Next
            CusText(6) = "  < BACK TO MAIN MENU"
            CusText(ControlCursorloc + 2) = "*" & CusText(ControlCursorloc + 2).Substring(1)
            If Tick > 40 Then Tick = 0
            CusLines = 7 : SetupFonts()
            RenderMenu(FXN)
        ElseIf Dispmode = DispModes.Death Then
            ' On the death screen stars still fly, but no other simulation runs.
            If StarTimer > 0 Then
                For a = 0 To STARSMAX
                    StarSplash(a).X += 8 * StarVelocity(a).X
                    StarSplash(a).Y += 8 * StarVelocity(a).Y
                    SAng(a) = 50 * a + 0.25F * (Tick Mod 360)
                    StarTimer -= 1
                Next
            End If

            RenderDeath(FXN)
            ' SecTick counts frames spent in this mode: on the frame it reaches 1 the star burst
            ' starts, and on the frame it reaches 52 the player respawns.
            SecTick += 1

            If SecTick = 52 Then
                ' Respawn reactivates every enemy and cancels any running alert together with its
                ' hourglass. Jump, control, jet and motor state are then cleared before the game
                ' is reloaded.
                For a = 0 To ENEMIESMAX
                    Antipersonnels(a).Activated = True
                Next
                If AlertEnable Then
                    AlertEnable = False
                    Hourglass = 0
                    MaxHourglass = 0
                End If
                HighJumpCounter = 0 : Controlling = -1
                JetFuel = 0 : MotorFuel = 0
                ReloadGame()
                Dispmode = DispModes.Regular
                ' Position and map coordinate are restored after ReloadGame, so the player comes
                ' back at the save point. MapApplyProperties then sets up that map.
                Self = SavePointSelf : SGV = SavePointSGV
                MapApplyProperties()
            ElseIf SecTick = 1 Then
                ' All stars start at the player. Their velocities are cos and sin of Tick + a
                ' taken as radians, giving unit vectors at angles one radian apart.
                For a = 0 To STARSMAX
                    StarSplash(a) = New PointF(Self.X, Self.Y)
                    StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                Next
                StarTimer = 90
            End If

        ElseIf Dispmode = DispModes.Scroll Then
            ' The map grid coordinate moves once, on the first scroll frame; MapPrev keeps the old
            ' map ID for RenderScroll to draw beside the new one.
            If SecTick = 0 Then
                MapPrev = MapID

                If ScrollDir = 0 Then 'left!
                    SGV.Offset(-1, 0)
                ElseIf ScrollDir = 1 Then 'up!
                    SGV.Offset(0, -1)
                ElseIf ScrollDir = 2 Then 'right!
                    SGV.Offset(1, 0)
                ElseIf ScrollDir = 3 Then 'down!
                    SGV.Offset(0, 1)
                End If

                MapApplyProperties()

            End If

            RenderScroll(FXN)
            SecTick += 1
            ' Vertical scrolls last 28 frames and horizontal ones 38. The player is then placed at
            ' the opposite edge of the new map: scrolling up puts them at Y 1764 and scrolling
            ' down at Y 20.
            If ScrollDir = 1 Then 'UP
                If SecTick = 28 Then
                    Dispmode = DispModes.Regular
                    Self.Y = 1764
                    ' The save point follows each screen change only while no alert is running, so
                    ' dying during an alert returns to the screen where it began.
                    If AlertEnable = False Then SavePointSelf = Self : SavePointSGV = SGV

                End If
            ElseIf ScrollDir = 3 Then 'DOWN
                If SecTick = 28 Then
                    Dispmode = DispModes.Regular
                    Self.Y = 20
                    If AlertEnable = False Then SavePointSelf = Self : SavePointSGV = SGV

                End If
            ElseIf ScrollDir = 0 Then 'LEFT
                If SecTick = 38 Then
                    Dispmode = DispModes.Regular
                    Self.X = 2364
                    If AlertEnable = False Then SavePointSelf = Self : SavePointSGV = SGV

                End If
            ElseIf ScrollDir = 2 Then  'RIGHT
                If SecTick = 38 Then
                    Dispmode = DispModes.Regular
                    Self.X = 20
                    If AlertEnable = False Then SavePointSelf = Self : SavePointSGV = SGV

                End If
            End If

        ElseIf Dispmode = DispModes.FlagRoll Then
            ' The roll runs on a fixed schedule: every 100 frames a flag's name is shown. Fifty
            ' frames later, if that flag's bit in SFlagFlags is set (bit values 1, 2, 4 up to 2048
            ' for flags 1 to 12), one cell of map 172 is changed and stars burst there.
            If SecTick = 1 Then
                CusText(0) = "SFlag 1 of Oddolaxis Hills"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 50 Then
                If SFlagFlags And 1 Then
                    ' The burst point is the cell index times 20: cell (40, 31) gives pixel (800,
                    ' 620), matching the PointF below; the same rule holds for every flag.
                    Map(40, 31, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(800, 620)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 100 Then
                CusText(0) = "SFlag 2 of Superdsburg Forest"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 150 Then
                If SFlagFlags And 2 Then
                    Map(40, 33, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(800, 660)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 200 Then
                CusText(0) = "SFlag 3 of Superdsburg Arboretum"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 250 Then
                If SFlagFlags And 4 Then
                    Map(44, 31, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(880, 620)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 300 Then
                CusText(0) = "SFlag 4 of Huya Stone Tower"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 350 Then
                If SFlagFlags And 8 Then
                    Map(44, 33, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(880, 660)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 400 Then
                CusText(0) = "SFlag 5 of Surgerius Building"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 450 Then
                If SFlagFlags And 16 Then
                    Map(48, 31, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(960, 620)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 500 Then
                CusText(0) = "SFlag 6 of Nuclavation Base"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 550 Then
                If SFlagFlags And 32 Then
                    Map(48, 33, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(960, 660)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 600 Then
                CusText(0) = "SFlag 7 of Tesphoret Hall Courtyard"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 650 Then
                If SFlagFlags And 64 Then
                    Map(51, 31, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(1020, 620)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 700 Then
                CusText(0) = "SFlag 8 of Highway Subhojech-Iceburg Junction"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 750 Then
                If SFlagFlags And 128 Then
                    Map(51, 33, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(1020, 660)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 800 Then
                CusText(0) = "SFlag 9 of Forzan City Cliff"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 850 Then
                If SFlagFlags And 256 Then
                    Map(55, 31, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(1100, 620)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 900 Then
                CusText(0) = "SFlag 10 of Gi West Cavern Cliff's Edge"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 950 Then
                If SFlagFlags And 512 Then
                    Map(55, 33, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(1100, 660)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 1000 Then
                CusText(0) = "SFlag 11 of Lochoftzk Fortress Central"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 1050 Then
                If SFlagFlags And 1024 Then
                    Map(59, 31, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(1180, 620)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 1100 Then
                CusText(0) = "SFlag 12 of The Nuclavate Core"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 1150 Then
                If SFlagFlags And 2048 Then
                    Map(59, 33, 172) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(1180, 660)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 1200 Then
                ' The key is granted only when SFlagFlags equals FULLSFLAGS exactly.
                If SFlagFlags = FULLSFLAGS Then
                    CusText(0) = "You have received the Fisheaux Key."
                    CusLines = 1 : TextTimer = 100 : SetupFonts()
                    FishKey = True
                Else
                    CusText(0) = "There are more SFlags out there."
                    CusLines = 1 : TextTimer = 100 : SetupFonts()
                End If
            ElseIf SecTick = 1300 Then
                ' SecTick is not reset here; this mode starts counting at 1, so it relies on
                ' SecTick holding 0 or 1 on entry.
                Dispmode = DispModes.Regular
            End If

            ' Stars and text timers advance after the schedule step, so a burst started on this
            ' frame moves on the same frame.
            If StarTimer > 0 Then
                For a = 0 To STARSMAX
                    StarSplash(a).X += 8 * StarVelocity(a).X
                    StarSplash(a).Y += 8 * StarVelocity(a).Y
                    SAng(a) = 50 * a + 0.25F * (Tick Mod 360)
                    StarTimer -= 1
                Next
            End If

            RenderRegular(FXN)
            SecTick += 1

            If TextTimer > 0 Then TextTimer -= 1

        ElseIf Dispmode = DispModes.SeasonRoll Then
            ' Like the flag roll, but with four seasons on 100-frame steps, each revealing a cell
            ' of map 104. Cell (95, 40) maps to pixel (1900, 800) by the same times-20 rule.
            If SecTick = 0 Then
                CusText(0) = "Wintertime in Njabroq"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 50 Then
                If Wintertime Then
                    Map(95, 40, 104) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(1900, 800)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 100 Then
                CusText(0) = "Springtime in the swamp"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 150 Then
                If Springtime Then
                    Map(102, 40, 104) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(2040, 800)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 200 Then
                CusText(0) = "Summertime in Hiacojira"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 250 Then
                If Summertime Then
                    Map(95, 46, 104) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(1900, 920)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 300 Then
                CusText(0) = "Autumntime from the Island Towers"
                CusLines = 1 : TextTimer = 100 : SetupFonts()
            ElseIf SecTick = 350 Then
                If Autumntime Then
                    Map(102, 46, 104) = "'"
                    For a = 0 To STARSMAX
                        StarSplash(a) = New PointF(2040, 920)
                        StarVelocity(a) = New PointF(Cos(Tick + a), Sin(Tick + a))
                    Next
                    StarTimer = 90
                End If
            ElseIf SecTick = 400 Then
                ' The closing message needs all four season flags.
                If Wintertime And Springtime And Summertime And Autumntime Then
                    CusText(0) = "You have saved the seasons."
                    CusLines = 1 : TextTimer = 100 : SetupFonts()
                    ' The fanfare starts only if it is not already the current music file, so it
                    ' is never restarted from the beginning.
                    If Bbx.Mfn <> Application.StartupPath & "\fanfare.mid" Then Bbx.PlayMusic(Application.StartupPath & "\fanfare.mid")
                Else
                    CusText(0) = "The seasons remain silent, watching..."
                    CusLines = 1 : TextTimer = 100 : SetupFonts()
                End If
            ElseIf SecTick = 500 Then
                ' The roll ends at frame 500 and control returns to Regular.
                Dispmode = DispModes.Regular
            End If

            If StarTimer > 0 Then
                For a = 0 To STARSMAX
                    StarSplash(a).X += 8 * StarVelocity(a).X
                    StarSplash(a).Y += 8 * StarVelocity(a).Y
                    SAng(a) = 50 * a + 0.25F * (Tick Mod 360)
                    StarTimer -= 1
                Next
            End If

            RenderRegular(FXN)
            SecTick += 1

            If TextTimer > 0 Then TextTimer -= 1

        End If

        ' DoEvents lets the form process queued window and input messages between frames; without
        ' it, key handlers and closing would never run inside this loop.
        Application.DoEvents()

        ' Tick advances in every mode. ExitCooldown is decremented without a floor, so it keeps
        ' going below zero.
        Tick += 1
        ExitCooldown -= 1

        If Running Then GoTo GameLoop

        ' Teardown runs only once Running is False: GPU buffers and textures are released before
        ' the device D9 that owns them.
        TimerBfr.Dispose()
        TextBfr.Dispose()
        SpriteBfr.Dispose()
        MapBfr.Dispose()
        UnderBfr.Dispose()
        FontTx.Dispose()
        SpriTx.Dispose()
        CldTx.Dispose()
        Tx.Dispose() : Tx.Dispose() : Tx.Dispose() : Tx.Dispose()
        D9.Dispose()

        ' Close is called after the device is gone, so no further rendering happens in the form.
        Me.Close()

    End Sub

End Class
