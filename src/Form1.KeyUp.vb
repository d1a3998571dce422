Imports Microsoft.DirectX.Direct3D
Imports System.Math
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.Win32
Imports Microsoft.DirectX.AudioVideoPlayback
Partial Public Class Form1

    ''' <summary>
    ''' Handles every key release for all display modes. Each mode reads keys only in its own
    ''' branch, so releases in menus and dialogue never reach the gameplay bindings.
    ''' </summary>
    Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' The chain tests Dispmode once, from top to bottom, so each release is handled by exactly
        ' one branch. The menu and dialogue branches compare fixed keys (arrows, Enter, Right,
        ' Delete), not the rebindable fields, so changing a binding does not change how those
        ' screens are driven. Because this runs on key-up, holding a key moves a cursor by only
        ' one step. Windows sends a single key-up when the key is finally released.
        If Dispmode = DispModes.MainMenu Then
            ' The cursor stops at 0 and 2 without wrapping: 0 is new game, 1 is continue, 2 is
            ' controls.
            If e.KeyCode = Keys.Down Then
                ' Cursorloc is also the cursor for in-dialogue menus in the MenuTime branch, so on
                ' this screen it starts from whatever value was set last.
                Cursorloc += 1
                ' This clamps instead of wrapping. At 2, Down makes 3, which is pulled back to 2.
                If Cursorloc >= 3 Then
                    Cursorloc = 2
                End If
            ElseIf e.KeyCode = Keys.Up Then
                Cursorloc -= 1
                ' At 0, Up makes -1, which is restored to 0.
                If Cursorloc < 0 Then
                    Cursorloc = 0
                End If
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                ' Enter and Right both confirm here, as on the continue screen and in dialogue
                ' menus. The controls screen accepts only Enter.
                If Cursorloc = 0 Then
                    'New Game
                    Call MapApplyProperties()
                    ' MapApplyProperties runs before the mode switch. The continue path uses the
                    ' same order, calling it after LoadGame and then switching to Regular.
                    Dispmode = DispModes.Regular
                    ' Tick is the counter that DisplayKey prints as "Time: ", so a new game starts
                    ' that reading from 0. The continue path does not reset Tick here.
                    Tick = 0
                    ' The tune starts only when a different file is playing, so it is not
                    ' restarted if it is already on.
                    If (Bbx.Mfn <> Application.StartupPath + "\adventurex.mid") Then Bbx.PlayMusic(Application.StartupPath + "\adventurex.mid")
                ElseIf Cursorloc = 2 Then
                    'Change Controls
                    Dispmode = DispModes.ControlSetup
                    ' The continue and controls screens share ControlCursorloc, and each entry
                    ' resets it to 0. Without the reset, leaving the controls screen from row 12
                    ' and then opening Continue would start on row 12, which lies beyond that
                    ' screen's rows 0 to 4.
                    ControlCursorloc = 0
                ElseIf Cursorloc = 1 Then
                    Dispmode = DispModes.ContinueScreen
                    ' Nothing in the continue-screen branch changes Cursorloc. It still holds 1
                    ' when row 4 sends the player back to the main menu.
                    ControlCursorloc = 0
                End If

            End If
        ElseIf Dispmode = DispModes.ContinueScreen Then
            If e.KeyCode = Keys.Down Then
                ' On this screen ControlCursorloc runs from 0 to 4.
                ControlCursorloc += 1
                ' On row 4, Down makes 5, which is pulled back to 4. There is no wrap to row 0.
                If ControlCursorloc >= 5 Then
                    ControlCursorloc = 4
                End If
            ElseIf e.KeyCode = Keys.Up Then
                ControlCursorloc -= 1
                ' Up on row 0 gives -1, which is restored to 0.
                If ControlCursorloc < 0 Then
                    ControlCursorloc = 0
                End If
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                ' Rows 0 to 3 are the save files S1.qls to S4.qls (row 2 gives "S3.qls"). Row 4
                ' goes back.
                If ControlCursorloc = 4 Then
                    ' Going back loads nothing and saves nothing. Only Enter or Right on a slot
                    ' row and Delete act on the save files.
                    Dispmode = DispModes.MainMenu
                Else
                    ' The path goes into the Filename field rather than a local, so it stays set
                    ' after the load. The Delete branch below keeps its path in a local instead.
                    ' For example, row 0 gives StartupPath + "\S1.qls", a full path inside the
                    ' program folder.
                    Filename = Application.StartupPath + "\S" + (ControlCursorloc + 1).ToString + ".qls"
                    ' LoadGame receives the full path, not just the slot number.
                    LoadGame(Filename)
                    ' Runs after LoadGame so it acts on the loaded state before play resumes.
                    Call MapApplyProperties()
                    ' The continue screen is left for Regular with no Tick reset and no music
                    ' change, unlike the new-game path.
                    Dispmode = DispModes.Regular
                End If
            ElseIf e.KeyCode = Keys.Delete Then
                ' The bound leaves out row 4, the back row, so Delete there does nothing.
                If ControlCursorloc < 4 Then
                    ' Delete first copies the slot to Deleted.qls, replacing any earlier copy,
                    ' then SaveGame writes the current state into the slot. A slot file that is
                    ' missing has nothing to copy, and the slot is still written.
                    Dim Slot As String = Application.StartupPath + "\S" + (ControlCursorloc + 1).ToString + ".qls"
                    ' File.Copy throws when its source file does not exist, so File.Exists guards
                    ' the copy. The third argument, True, lets the copy overwrite an existing
                    ' Deleted.qls instead of throwing.
                    If System.IO.File.Exists(Slot) Then System.IO.File.Copy(Slot, Application.StartupPath + "\Deleted.qls", True)
                    ' Delete leaves Dispmode and ControlCursorloc unchanged, so the player stays
                    ' on the same row of the continue screen after the slot is written.
                    SaveGame(Slot)
                End If
            End If
        ElseIf Dispmode = DispModes.ControlSetup Then
            ' Rows 1 to 11 wait here for the next key released, whatever it is, and make it that
            ' binding. This handler runs on key-up, so the Enter that started the capture has
            ' already been released and is never taken as the binding.
            If ModifyKey = True Then
                ' Only rows 1 to 11 have a Case. Row 12 leaves the screen, and row 0 toggles the
                ' layout, so neither sets ModifyKey. Every key is accepted as a binding, including
                ' the arrows, Enter and Escape. While a capture waits, the arrows do not move the
                ' cursor.
                Select Case ControlCursorloc
                    Case 1
                        ' Each Case writes the released KeyCode straight into a field that the
                        ' gameplay branch compares e.KeyCode against, so the new binding works on
                        ' the very next release. For example, a capture on row 6 replaces
                        ' ShootKey.
                        InteractKey = e.KeyCode
                    Case 2
                        ClearKey = e.KeyCode
                    Case 3
                        WalkKey = e.KeyCode
                    Case 4
                        RetryKey = e.KeyCode
                    Case 5
                        DisplayKey = e.KeyCode
                    Case 6
                        ShootKey = e.KeyCode
                    Case 7
                        ChangeKey = e.KeyCode
                    Case 8
                        DestroyKey = e.KeyCode
                    Case 9
                        BombKey = e.KeyCode
                    Case 10
                        MotorbikeKey = e.KeyCode
                    Case 11
                        ' Row 11 is the last bindable row. The Down clamp allows up to row 12,
                        ' which is the exit.
                        JetpackKey = e.KeyCode
                End Select
                ' ModifyKey is cleared after every capture, so one Enter binds one key, and the
                ' next release moves the cursor again.
                ModifyKey = False
            Else
                If e.KeyCode = Keys.Down Then
                    ' Rows run from 0 to 12. Row 0 is the movement layout, rows 1 to 11 are the
                    ' bindings, and row 12 is the exit.
                    ControlCursorloc += 1
                    ' Down on row 12 gives 13, which is pulled back to 12.
                    If ControlCursorloc >= 13 Then
                        ControlCursorloc = 12
                    End If
                ElseIf e.KeyCode = Keys.Up Then
                    ControlCursorloc -= 1
                    ' Up on row 0 gives -1, which is restored to 0.
                    If ControlCursorloc < 0 Then
                        ControlCursorloc = 0
                    End If
                ElseIf e.KeyCode = Keys.Enter Then
                    ' Row 12 returns to the menu and saves the bindings, rows 1 to 11 start a
                    ' capture, and row 0 toggles the movement layout.
                    If ControlCursorloc = 12 Then
                        ' Row 12 is the only way this branch leaves the controls screen, and
                        ' SaveControls is called only here. Every change made on the screen is
                        ' therefore written when the player leaves through this row.
                        Dispmode = DispModes.MainMenu
                        SaveControls()
                    Else
                        ' Rows 1 to 11 land here. Row 0 takes the Else.
                        If ControlCursorloc > 0 Then
                            ' The next key-up goes to the capture branch above instead of moving
                            ' the cursor.
                            ModifyKey = True
                        Else
                            ' The toggle tests only UpKey. Any layout whose UpKey is not W
                            ' switches to WASD.
                            If UpKey = Keys.W Then
                                ' Starting from WASD, the layout becomes the arrow keys. Only the
                                ' four movement fields change, and the other eleven bindings are
                                ' kept. The movement keys have no capture row, so this toggle is
                                ' the only way this screen changes them.
                                UpKey = Keys.Up
                                LeftKey = Keys.Left
                                RightKey = Keys.Right
                                DownKey = Keys.Down
                            Else
                                ' Starting from the arrow layout, UpKey is Up rather than W, so
                                ' this branch sets WASD.
                                UpKey = Keys.W
                                LeftKey = Keys.A
                                RightKey = Keys.D
                                DownKey = Keys.S
                            End If
                        End If
                    End If
                End If
            End If
        ElseIf Dispmode = DispModes.TalkingTime Then
            ' Key releases are ignored until DlgTimer is 0. Each step sets it to 15 again, and a
            ' dialogue opens with 60.
            If DlgTimer = 0 Then
                ' CusText(0) holds the segments still to come, separated by "|". With none left
                ' the dialogue ends.
                Dim SeparatorIndex As Integer = CusText(0).IndexOf("|"c)
                ' IndexOf returns -1 when no "|" remains, meaning the segment on screen is the
                ' last one.
                If (SeparatorIndex = -1) Then
                    ' Key-ups during dialogue are consumed by this branch. The movement flags are
                    ' cleared here because a direction held when the dialogue opened would never
                    ' see its release in the gameplay branch.
                    GoLeft = False
                    GoUp = False
                    GoRight = False
                    GoDown = False
                    ' Ending the dialogue sets neither TextTimer nor EventIndicator, unlike the
                    ' Event path below.
                    Dispmode = DispModes.Regular
                Else
                    ' Drops the shown segment and its "|". For example, "Hi|Menu..." becomes
                    ' "Menu...".
                    CusText(0) = CusText(0).Substring(SeparatorIndex + 1)
                    ' A segment that starts with neither "Menu" nor "Event" stays in TalkingTime
                    ' and is shown next.
                    If CusText(0).StartsWith("Menu") Then 'Start a new menu
                        ' ParseMenuString receives the whole remaining string, including its
                        ' leading "Menu" and any later "|" segments.
                        ParseMenuString(CusText(0))
                        Dispmode = DispModes.MenuTime
                        ' Each menu starts on choice 0. The main menu uses the same Cursorloc
                        ' field.
                        Cursorloc = 0
                    ElseIf CusText(0).StartsWith("Event") Then
                        'Do a scroller event mapping
                        GoLeft = False
                        GoUp = False
                        GoRight = False
                        GoDown = False
                        ' Dialogue events are coded 1000 + MapID, e.g. 1003 on map 3.
                        EventIndicator = 1000 + MapID
                        Dispmode = DispModes.Regular
                        ' TextTimer is set to 1, the same value that ClearKey and a confirmed menu
                        ' choice set.
                        TextTimer = 1
                    End If
                    ' DlgTimer is set even when this step switched to MenuTime or Regular. This
                    ' handler reads DlgTimer only in TalkingTime.
                    DlgTimer = 15
                End If
            End If
        ElseIf Dispmode = DispModes.MenuTime Then
            If e.KeyCode = Keys.Down Then
                ' This branch never sets CusLines. Down relies on CusLines already describing the
                ' current menu.
                Cursorloc += 1
                ' Choices run from 0 to CusLines - 3. With CusLines = 5 the cursor stops at 2.
                If Cursorloc >= CusLines - 2 Then
                    Cursorloc = CusLines - 3
                End If
            ElseIf e.KeyCode = Keys.Up Then
                Cursorloc -= 1
                ' Up stops at 0, the first choice.
                If Cursorloc < 0 Then
                    Cursorloc = 0
                End If
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                ' Confirming clears movement for the same reason as ending a dialogue: while the
                ' menu was open, this branch consumed the key-ups, so held directions never saw
                ' their release.
                GoLeft = False
                GoUp = False
                GoRight = False
                GoDown = False
                ' Menu choices are coded 200 + MapID*16 + Cursorloc, e.g. map 2, choice 1 gives
                ' 233. Codes for different maps stay apart only while a menu has at most 16
                ' choices. They stay below the 1000 + MapID dialogue codes only while MapID*16 +
                ' Cursorloc < 800.
                EventIndicator = 200 + MapID * 16 + Cursorloc
                ' As on the Event path, confirming returns to Regular with TextTimer 1 and a new
                ' EventIndicator. Up and Down change neither.
                Dispmode = DispModes.Regular
                TextTimer = 1
            End If
        Else
            ' Every gameplay action fires on key release. Bindings are compared in this fixed
            ' order, so if one key is bound to two actions only the earlier one in this chain
            ' runs. The rebinding screen does not reject duplicates.
            If e.KeyCode = LeftKey Then
                ' This branch only clears the direction flags. Nothing in this handler sets them
                ' to True.
                GoLeft = False
            ElseIf e.KeyCode = UpKey Then
                GoUp = False
            ElseIf e.KeyCode = RightKey Then
                GoRight = False
            ElseIf e.KeyCode = DownKey Then
                GoDown = False
            ElseIf e.KeyCode = ClearKey Then
                ' ClearKey sets TextTimer to 1, not 0. Dialogue events and menu choices use the
                ' same value.
                TextTimer = 1
            ElseIf e.KeyCode = WalkKey Then
                ' Resolute alternates between two values that sum to 5, e.g. 2 and 3.
                Resolute = 5 - Resolute
            ElseIf e.KeyCode = RetryKey Then
                ' RetryKey is accepted at any point in gameplay, with no check of position or
                ' items. Death is not one of the modes tested above, so key-ups in Death also
                ' reach this gameplay branch.
                Dispmode = DispModes.Death
                ' SecTick is zeroed together with the switch to Death.
                SecTick = 0
            ElseIf e.KeyCode = JetpackKey Then
                ' Each press uses one more jetpack and sets fuel back to 240 rather than adding to
                ' it, so fuel left from the previous one is discarded.
                If Jetpacks > 0 Then
                    ' For example, with Jetpacks 2 and JetFuel 100, a press gives Jetpacks 1 and
                    ' JetFuel 240. With Jetpacks 0, nothing changes.
                    Jetpacks -= 1
                    JetFuel = 240
                End If
            ElseIf e.KeyCode = MotorbikeKey Then
                ' Works the same as the jetpack: one wheel per press, and fuel is set to 240, not
                ' added.
                If Motorwheels > 0 Then
                    ' With Motorwheels 0 the press is ignored, and MotorFuel keeps its current
                    ' value.
                    Motorwheels -= 1
                    MotorFuel = 240
                End If
            ElseIf e.KeyCode = BombKey Then
                ' The countdown starts at 240 only when none is running and Bombs > 0. Any other
                ' press sets it to 0, cancelling a running one. Bombs is not decremented here.
                If BombCountdown = 0 AndAlso Bombs > 0 Then
                    ' For example, with Bombs 3 and no countdown running, a press starts 240, and
                    ' a second press while it runs sets 0. With Bombs 0, a press sets 0, which
                    ' leaves an idle countdown idle.
                    BombCountdown = 240
                Else
                    BombCountdown = 0
                End If
            ElseIf e.KeyCode = ShootKey Then
                ' There are three bullet slots, and the first inactive one is used. With all three
                ' active the key does nothing.
                Dim i As Integer = 0
                ' AndAlso stops the test once i reaches 3, so Bullets(3) is never read. With And,
                ' the array would be indexed past its end when all three slots are active.
                Do While i < 3 AndAlso Bullets(i).Activated = True
                    i += 1
                Loop
                ' i = 3 means no slot is free.
                If i < 3 Then
                    ' For SDir 0 and 2 the shot gets a vertical jitter of RNG.Next(3)-1, which is
                    ' -1, 0 or +1 pixel. Other directions jitter X instead. Only the bullet is
                    ' jittered; the sparks start at the exact player position.
                    If SDir = Direction.West OrElse SDir = Direction.East Then
                        ' A weapon that is not owned, or a cycler of -1, matches no branch. Then
                        ' no sound plays and no slot is filled.
                        If WeaponCycler = 0 AndAlso HasExtinguisher = True Then
                            ' Every weapon plays wave 16, and only once a slot is actually filled.
                            Bbx.PlayWave(16, True)
                            ' Holding Ctrl with the controller makes the new slot the one recorded
                            ' in Controlling. Otherwise Controlling is left unchanged.
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            ' Adding 0 to Self.X and Self.Y changes nothing. The bullet starts at
                            ' the same X, Y that the interact probes below treat as the corner of
                            ' the 16-pixel player box. SDir is converted to Direction for the
                            ' Bullet constructor.
                            Bullets(i) = New Bullet(Self.X + 0, Self.Y + 0 + RNG.Next(3) - 1, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Extinguisher, True)
                            ' The two sparks fly in opposite directions at speed 5 along an angle
                            ' drawn from [0, 3.14). An angle of 0 gives velocities (0, 5) and (0,
                            ' -5).
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 1 AndAlso HasShockWave = True Then
                            ' The Shockwave arm repeats the Extinguisher steps, changing only the
                            ' BulletElement passed to Bullet.
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0, Self.Y + 0 + RNG.Next(3) - 1, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Shockwave, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 2 AndAlso HasNapalm = True Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0, Self.Y + 0 + RNG.Next(3) - 1, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Napalm, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 3 AndAlso HasFreezebeam = True Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0, Self.Y + 0 + RNG.Next(3) - 1, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.FreezeBeam, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 4 AndAlso HasMetawave = True AndAlso i = 0 Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0, Self.Y + 0 + RNG.Next(3) - 1, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Metawave, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 5 AndAlso HasFishSuit = True Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0, Self.Y + 0 + RNG.Next(3) - 1, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Ichthyowave, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        End If
                    Else
                        ' This side covers North, South and any other SDir value, and the jitter
                        ' goes on X. For example, RNG.Next(3) = 0 starts the bullet one pixel left
                        ' of Self.X.
                        If WeaponCycler = 0 AndAlso HasExtinguisher = True Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0 + RNG.Next(3) - 1, Self.Y + 0, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Extinguisher, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 1 AndAlso HasShockWave = True Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0 + RNG.Next(3) - 1, Self.Y + 0, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Shockwave, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 2 AndAlso HasNapalm = True Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0 + RNG.Next(3) - 1, Self.Y + 0, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Napalm, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 3 AndAlso HasFreezebeam = True Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0 + RNG.Next(3) - 1, Self.Y + 0, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.FreezeBeam, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 4 AndAlso HasMetawave = True AndAlso i = 0 Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0 + RNG.Next(3) - 1, Self.Y + 0, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Metawave, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        ElseIf WeaponCycler = 5 AndAlso HasFishSuit = True Then
                            Bbx.PlayWave(16, True)
                            If e.Control = True AndAlso HasController = True Then
                                Controlling = i
                            End If
                            Bullets(i) = New Bullet(Self.X + 0 + RNG.Next(3) - 1, Self.Y + 0, BULLETFLIGHTTIME, CType(SDir, Direction), BulletElement.Ichthyowave, True)
                            Dim dir As Double = RNG.NextDouble * 3.14
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(5 * Math.Sin(dir), Single), CType(5 * Math.Cos(dir), Single))
                            CreateSpark(Self.X + 0, Self.Y + 0, CType(-5 * Math.Sin(dir), Single), CType(-5 * Math.Cos(dir), Single))
                        End If
                    End If
                End If
            ElseIf e.KeyCode = ChangeKey Then
                ' The If chains run in the reverse of the wanted order, so the last assignment
                ' wins. From weapon n the result is the next owned index after n, wrapping
                ' 0→1→…→5→0. Example: at 2, owning only 0, 1 and 2, the tests set 1 then 0, so the
                ' result is 0. The Fish Suit (5) is picked only while OKToFish is True, though
                ' being on 5 is not rechecked.
                If WeaponCycler = 1 Then
                    ' A trace from 1 owning 0, 3 and 4: the tests set 0, then 4, then 3. The last
                    ' one wins, so the result is 3, the next owned index after 1.
                    If HasExtinguisher = True Then
                        WeaponCycler = 0
                    End If
                    If HasFishSuit = True AndAlso OKToFish = True Then
                        WeaponCycler = 5
                    End If
                    If HasMetawave = True Then
                        WeaponCycler = 4
                    End If
                    If HasFreezebeam = True Then
                        WeaponCycler = 3
                    End If
                    If HasNapalm = True Then
                        WeaponCycler = 2
                    End If
                ElseIf WeaponCycler = 2 Then
                    ' From 2 the tests run 1, 0, 5, 4, 3, so 3 has the highest priority and 1 the
                    ' lowest.
                    If HasShockWave = True Then
                        WeaponCycler = 1
                    End If
                    If HasExtinguisher = True Then
                        WeaponCycler = 0
                    End If
                    If HasFishSuit = True AndAlso OKToFish = True Then
                        WeaponCycler = 5
                    End If
                    If HasMetawave = True Then
                        WeaponCycler = 4
                    End If
                    If HasFreezebeam = True Then
                        WeaponCycler = 3
                    End If
                ElseIf WeaponCycler = 3 Then
                    ' From 3 the tests run 2, 1, 0, 5, 4. Owning only the Freezebeam, no test
                    ' matches, the value stays 3, and "Freezebeam equipped." is shown again.
                    If HasNapalm = True Then
                        WeaponCycler = 2
                    End If
                    If HasShockWave = True Then
                        WeaponCycler = 1
                    End If
                    If HasExtinguisher = True Then
                        WeaponCycler = 0
                    End If
                    If HasFishSuit = True AndAlso OKToFish = True Then
                        WeaponCycler = 5
                    End If
                    If HasMetawave = True Then
                        WeaponCycler = 4
                    End If
                ElseIf WeaponCycler = 4 Then
                    ' From 4 the tests run 3, 2, 1, 0, 5, so the Fish Suit, if allowed, wins over
                    ' everything else.
                    If HasFreezebeam = True Then
                        WeaponCycler = 3
                    End If
                    If HasNapalm = True Then
                        WeaponCycler = 2
                    End If
                    If HasShockWave = True Then
                        WeaponCycler = 1
                    End If
                    If HasExtinguisher = True Then
                        WeaponCycler = 0
                    End If
                    If HasFishSuit = True AndAlso OKToFish = True Then
                        WeaponCycler = 5
                    End If
                ElseIf WeaponCycler = 5 Then
                    ' From 5 the Fish Suit itself is not tested. The value stays 5 only when none
                    ' of 0 to 4 is owned.
                    If HasMetawave = True Then
                        WeaponCycler = 4
                    End If
                    If HasFreezebeam = True Then
                        WeaponCycler = 3
                    End If
                    If HasNapalm = True Then
                        WeaponCycler = 2
                    End If
                    If HasShockWave = True Then
                        WeaponCycler = 1
                    End If
                    If HasExtinguisher = True Then
                        WeaponCycler = 0
                    End If
                    If WeaponCycler = 5 Then
                        ' For example, owning only the Fish Suit, presses alternate between 5 and
                        ' -1, because the Else below picks 5 again while OKToFish is True. At -1
                        ' the shoot branch matches no weapon.
                        WeaponCycler = -1
                    End If
                Else
                    ' This Else covers 0, -1 and any other value. It tests 5 down to 1 and never
                    ' tests the Extinguisher, so when none of 1 to 5 is available the value stays
                    ' as it was. For example, at 0 owning 0 and 2, the result is 2.
                    If HasFishSuit = True AndAlso OKToFish = True Then
                        WeaponCycler = 5
                    End If
                    If HasMetawave = True Then
                        WeaponCycler = 4
                    End If
                    If HasFreezebeam = True Then
                        WeaponCycler = 3
                    End If
                    If HasNapalm = True Then
                        WeaponCycler = 2
                    End If
                    If HasShockWave = True Then
                        WeaponCycler = 1
                    End If
                End If
                ' The message shows only if the selected weapon is owned, so an unchanged -1
                ' selection shows nothing.
                If WeaponCycler = 0 AndAlso HasExtinguisher = True Then
                    ' The message replaces CusText(0), and CusLines = 1 limits the display to that
                    ' line, so lines left from an earlier status display are not shown.
                    CusText(0) = "Extinguisher equipped."
                    CusLines = 1
                    ' Weapon messages use the same SHUTTERSPEED timer as single-line tile
                    ' messages.
                    TextTimer = SHUTTERSPEED
                    ' SetupFonts runs after the text is set. The status display and the tile
                    ' messages use the same order.
                    SetupFonts()
                ElseIf WeaponCycler = 1 AndAlso HasShockWave = True Then
                    CusText(0) = "Shockwave equipped."
                    CusLines = 1
                    TextTimer = SHUTTERSPEED
                    SetupFonts()
                ElseIf WeaponCycler = 2 AndAlso HasNapalm = True Then
                    CusText(0) = "Napalm equipped."
                    CusLines = 1
                    TextTimer = SHUTTERSPEED
                    SetupFonts()
                ElseIf WeaponCycler = 3 AndAlso HasFreezebeam = True Then
                    CusText(0) = "Freezebeam equipped."
                    CusLines = 1
                    TextTimer = SHUTTERSPEED
                    SetupFonts()
                ElseIf WeaponCycler = 4 AndAlso HasMetawave = True Then
                    CusText(0) = "Metawave equipped."
                    CusLines = 1
                    TextTimer = SHUTTERSPEED
                    SetupFonts()
                ElseIf WeaponCycler = 5 AndAlso HasFishSuit = True Then
                    CusText(0) = "Fish Suit equipped."
                    CusLines = 1
                    TextTimer = SHUTTERSPEED
                    SetupFonts()
                End If
            ElseIf e.KeyCode = DestroyKey Then
                ' Deactivates all three slots at once, including a steered one. Controlling is not
                ' changed.
                Bullets(0).Activated = False
                Bullets(1).Activated = False
                Bullets(2).Activated = False
            ElseIf e.KeyCode = DisplayKey Then
                ' The percentage uses integer division, so 37 of 150 gives 3700 \ 150 = 24%.
                CusText(0) = "Score: " + Score.ToString + "/" + MAXIMUMSCORE.ToString + ", " + (Score * 100 \ MAXIMUMSCORE).ToString + "%"
                CusText(1) = "Red Keys: " + RedKeys.ToString + "   Green Keys: " + GreenKeys.ToString
                CusText(2) = "Blue Keys: " + BlueKeys.ToString + "  Passes: " + Passes.ToString + "  Bombs: " + Bombs.ToString
                ' Tick is printed as a raw count. The TimeSplits below are split into fields.
                CusText(3) = "Time: " + Tick.ToString
                Dim sfl As String = ""
                ' Bit i of SFlagFlags is listed as flag i+1, for bits 0 to 11. SFlagFlags = 5
                ' gives "1 3 ".
                For i As Integer = 0 To 11
                    ' 1 << i selects bit i. For example, at i = 3 it tests the value 8.
                    If (SFlagFlags And (1 << i)) <> 0 Then
                        sfl += (i + 1).ToString + " "
                    End If
                Next i
                ' The list keeps a trailing space after its last number.
                CusText(4) = "SFlags: " + sfl
                ' Wintertime, Springtime, Summertime and Autumntime stand for North, West, East
                ' and South in the text below.
                If Wintertime = True Then
                    If Springtime = True Then
                        If Summertime = True Then
                            If Autumntime = True Then
                                CusText(7) = "The Four Cardinals have been saved."
                            Else
                                CusText(7) = "North, West, and East have been saved."
                            End If
                        Else
                            If Autumntime = True Then
                                CusText(7) = "North, West, and South have been saved."
                            Else
                                CusText(7) = "North and West have been saved."
                            End If
                        End If
                    Else
                        If Summertime = True Then
                            If Autumntime = True Then
                                CusText(7) = "North, East, and South have been saved."
                            Else
                                CusText(7) = "North and East have been saved."
                            End If
                        Else
                            If Autumntime = True Then
                                CusText(7) = "North and South have been saved."
                            Else
                                CusText(7) = "North has been saved."
                            End If
                        End If
                    End If
                Else
                    If Springtime = True Then
                        If Summertime = True Then
                            If Autumntime = True Then
                                CusText(7) = "West, East, and South have been saved."
                            Else
                                CusText(7) = "West, and East have been saved."
                            End If
                        Else
                            If Autumntime = True Then
                                CusText(7) = "West and South have been saved."
                            Else
                                CusText(7) = "West has been saved."
                            End If
                        End If
                    Else
                        If Summertime = True Then
                            If Autumntime = True Then
                                CusText(7) = "East and South have been saved."
                            Else
                                CusText(7) = "East has been saved."
                            End If
                        Else
                            If Autumntime = True Then
                                CusText(7) = "South has been saved."
                            Else
                                CusText(7) = ""
                            End If
                        End If
                    End If
                End If
                CusText(8) = ""
                CusText(9) = ""
                CusText(10) = ""
                CusText(11) = ""
                ' This second pass over the same bits writes one time entry for each set flag.
                For i As Integer = 0 To 11
                    If (SFlagFlags And (1 << i)) <> 0 Then
                        sfl += (i + 1).ToString + " "
                        CusText(8 + i \ 3) += "SF " + (i + 1).ToString + ": " + ((TimeSplits(i) \ 216000) Mod 60).ToString("00") + ":" + ((TimeSplits(i) \ 3600) Mod 60).ToString("00") + ":" + ((TimeSplits(i) \ 60) Mod 60).ToString("00") + " "
                    End If
                Next i
                ' When neither item is held, the line is left blank rather than skipped, so the
                ' fixed line positions still hold.
                If HasRaft = True Then
                    If HasJumpBoots = True Then
                        CusText(5) = "I am holding a raft and jump boots."
                    Else
                        CusText(5) = "I am holding a raft."
                    End If
                Else
                    If HasJumpBoots = True Then
                        CusText(5) = "I am holding jump boots."
                    Else
                        CusText(5) = ""
                    End If
                End If
                If HasController = True Then
                    If HasOxygenPack = True Then
                        CusText(6) = "I am holding a controller and an oxygen pack."
                    Else
                        CusText(6) = "I am holding a controller."
                    End If
                Else
                    If HasOxygenPack = True Then
                        CusText(6) = "I am holding an oxygen pack."
                    Else
                        CusText(6) = ""
                    End If
                End If
                CusLines = 12
                ' The status display uses the same timer and font setup as a single-line message.
                TextTimer = SHUTTERSPEED
                SetupFonts()
            ElseIf e.KeyCode = InteractKey Then
                ' Only SelfLift values below 255 are used as lift indexes. With one set, a press
                ' away from the lift position moves the player onto it. Only a press made while
                ' already there reaches the tile checks.
                If SelfLift < 255 AndAlso (Self.X <> Skilift(SelfLift).X OrElse Self.Y <> Skilift(SelfLift).Y) Then
                    ' A press that snaps the player to the lift does not probe any tile. A second
                    ' press, made at the lift position, does.
                    Self.X = Skilift(SelfLift).X
                    Self.Y = Skilift(SelfLift).Y
                Else
                    ' Tiles are 20 pixels and the player box is 16. The probe sits 4 pixels past
                    ' the facing edge and is checked at both corners of that edge. Facing left at
                    ' X=44, Y=30 reads column (44-4)\20 = 2 at rows 30\20 = 1 and 46\20 = 2.
                    ' Facing right at X=44 reads column (44+20)\20 = 3. SDir 0 probes left, 1
                    ' above, 2 right, and any other value below.
                    If SDir = Direction.West Then
                        'Hitting an event switch here!
                        If Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "?"c Then
                            ' Every tile string must hold at least one character, since the first
                            ' character is read. After "?", the rest of the string is the text.
                            CusText(0) = Map((Self.X - 4) \ 20, Self.Y \ 20, MapID).Substring(1)
                            ' A "|" at index 0 does not start a dialogue because the test is > 0.
                            ' The whole string then shows as a single line.
                            If CusText(0).IndexOf("|"c) > 0 Then
                                ' TalkingTime starts without setting TextTimer, so the check after
                                ' the chain calls SetupFonts only if a message timer is already
                                ' running.
                                Dispmode = DispModes.TalkingTime
                                DlgTimer = 60
                            Else
                                ' A single-line text sets TextTimer here, which makes the check
                                ' after the chain call SetupFonts.
                                CusLines = 1
                                TextTimer = SHUTTERSPEED
                            End If
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "?"c Then
                            ' The far tile is used only when the near tile is not "?". If both are
                            ' "?", only the near tile's text is shown.
                            CusText(0) = Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID).Substring(1)
                            If CusText(0).IndexOf("|"c) > 0 Then
                                Dispmode = DispModes.TalkingTime
                                DlgTimer = 60
                            Else
                                CusLines = 1
                                TextTimer = SHUTTERSPEED
                            End If

                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "+"c Then
                            ' "+" and "-" form a two-way switch: a press on "+" gives "-", and the
                            ' "-" test further down turns it back into "+".
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "-"
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "+"c Then
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"

                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "µ"c Then
                            ' "µ" and "¶", "–" and "—", and "¡" and "¢" toggle the same way as "+"
                            ' and "-". Each forward half is tested before the "/" and lock tests,
                            ' and each reverse half after them.
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "¶"
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "µ"c Then
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "¶"
                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "–"c Then
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "—"
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "–"c Then
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "—"
                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "¡"c Then
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "¢"
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "¡"c Then
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "¢"

                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                            ' Wave 7 plays for a pass gate and for all three key colours.
                            Bbx.PlayWave(7, True)
                            ' A gate costs one pass. The new cell content comes from
                            ' SuitableReplacement for that cell, not a fixed "-".
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = SuitableReplacement((Self.X - 4) \ 20, Self.Y \ 20)
                            Passes -= 1
                        ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "/"c AndAlso Passes > 0) Then
                            Bbx.PlayWave(7, True)
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = SuitableReplacement((Self.X - 4) \ 20, (Self.Y + 16) \ 20)
                            Passes -= 1
                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "("c Then
                            ' A coloured lock ends the chain even when no key is held, so a locked
                            ' near tile stops any switch on the far tile from being reached. A "/"
                            ' with no passes instead falls through to the later tests.
                            If RedKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                RedKeys -= 1
                                ' An unlocked door becomes "-", so a later press on it toggles it
                                ' to "+" like any other switch tile.
                                Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "-"
                            End If
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "("c Then
                            If RedKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                RedKeys -= 1
                                Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = ")"c) Then
                            ' Green keys open ")" the same way red keys open "(". The result is
                            ' "-", and one key is spent.
                            If GreenKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                GreenKeys -= 1
                                Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = ")"c) Then
                            If GreenKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                GreenKeys -= 1
                                Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                            End If
                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "*"c Then
                            ' Blue keys open "*" by the same rule.
                            If BlueKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                BlueKeys -= 1
                                Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "*"c) Then
                            If BlueKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                BlueKeys -= 1
                                Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                            End If
                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "-"c Then
                            ' "-" is reached only when no earlier kind matched either tile.
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "+"
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "-"c Then
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "+"
                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "¶"c Then
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "µ"
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "¶"c Then
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "µ"
                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "—"c Then
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "–"
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "—"c Then
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "–"
                        ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "¢"c Then
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "¡"
                        ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "¢"c Then
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "¡"
                        End If
                    ElseIf SDir = Direction.North Then
                        ' Facing up probes row (Self.Y - 4) \ 20 at columns Self.X \ 20 and
                        ' (Self.X + 16) \ 20. At X=44, Y=30 that is row 1 at columns 2 and 3. The
                        ' left column plays the near-tile role, and the test order matches the
                        ' West chain.
                        If Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "?"c Then
                            CusText(0) = Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID).Substring(1)
                            If CusText(0).IndexOf("|"c) > 0 Then
                                Dispmode = DispModes.TalkingTime
                                DlgTimer = 60
                            Else
                                CusLines = 1
                                TextTimer = SHUTTERSPEED
                            End If
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "?"c Then
                            CusText(0) = Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID).Substring(1)
                            If CusText(0).IndexOf("|"c) > 0 Then
                                Dispmode = DispModes.TalkingTime
                                DlgTimer = 60
                            Else
                                CusLines = 1
                                TextTimer = SHUTTERSPEED
                            End If
                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "+"c Then
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "+"c Then
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"

                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "µ"c Then
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "¶"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "µ"c Then
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "¶"
                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "–"c Then
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "—"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "–"c Then
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "—"
                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "¡"c Then
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "¢"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "¡"c Then
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "¢"

                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                            Bbx.PlayWave(7, True)
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = SuitableReplacement(Self.X \ 20, (Self.Y - 4) \ 20)
                            Passes -= 1
                        ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "/"c AndAlso Passes > 0) Then
                            Bbx.PlayWave(7, True)
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = SuitableReplacement((Self.X + 16) \ 20, (Self.Y - 4) \ 20)
                            Passes -= 1

                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "("c Then
                            If RedKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                RedKeys -= 1
                                Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "("c) Then
                            If RedKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                RedKeys -= 1
                                Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                            End If
                        ElseIf (Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = ")"c) Then
                            If GreenKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                GreenKeys -= 1
                                Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = ")"c) Then
                            If GreenKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                GreenKeys -= 1
                                Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                            End If
                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "*"c Then
                            If BlueKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                BlueKeys -= 1
                                Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "*"c) Then
                            If BlueKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                BlueKeys -= 1
                                Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                            End If

                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "-"c Then
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "+"
                        ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "-"c) Then
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "+"

                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "¶"c Then
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "µ"
                        ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "¶"c) Then
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "µ"

                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "—"c Then
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "–"
                        ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "—"c) Then
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "–"

                        ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "¢"c Then
                            Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "¡"
                        ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "¢"c) Then
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "¡"
                        End If
                    ElseIf SDir = Direction.East Then
                        ' Facing right probes column (Self.X + 16 + 4) \ 20 at rows Self.Y \ 20
                        ' and (Self.Y + 16) \ 20. At X=44, Y=30 that is column 3 at rows 1 and 2,
                        ' with the upper row as the near tile.
                        If Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "?"c Then
                            CusText(0) = Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID).Substring(1)
                            If CusText(0).IndexOf("|"c) > 0 Then
                                Dispmode = DispModes.TalkingTime
                                DlgTimer = 60
                            Else
                                CusLines = 1
                                TextTimer = SHUTTERSPEED
                            End If
                        ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "?"c Then
                            CusText(0) = Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID).Substring(1)
                            If CusText(0).IndexOf("|"c) > 0 Then
                                Dispmode = DispModes.TalkingTime
                                DlgTimer = 60
                            Else
                                CusLines = 1
                                TextTimer = SHUTTERSPEED
                            End If

                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "+"c Then
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "-"
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "+"c) Then
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"

                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "µ"c Then
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "¶"
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "µ"c) Then
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "¶"
                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "–"c Then
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "—"
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "–"c) Then
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "—"
                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "¡"c Then
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "¢"
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "¡"c) Then
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "¢"

                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                            Bbx.PlayWave(7, True)
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = SuitableReplacement((Self.X + 16 + 4) \ 20, Self.Y \ 20)
                            Passes -= 1
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "/"c AndAlso Passes > 0) Then
                            Bbx.PlayWave(7, True)
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = SuitableReplacement((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20)
                            Passes -= 1

                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "("c Then
                            If RedKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                RedKeys -= 1
                                Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "("c) Then
                            If RedKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                RedKeys -= 1
                                Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = ")"c) Then
                            If GreenKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                GreenKeys -= 1
                                Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = ")"c) Then
                            If GreenKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                GreenKeys -= 1
                                Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                            End If
                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "*"c Then
                            If BlueKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                BlueKeys -= 1
                                Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "-"
                            End If
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "*"c) Then
                            If BlueKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                BlueKeys -= 1
                                Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                            End If

                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "-"c Then
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "+"
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "-"c) Then
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "+"
                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "¶"c Then
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "µ"
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "¶"c) Then
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "µ"
                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "—"c Then
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "–"
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "—"c) Then
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "–"
                        ElseIf Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID)(0) = "¢"c Then
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "¡"
                        ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "¢"c) Then
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "¡"
                        End If
                    Else
                        ' This branch covers South and any SDir value other than the three above.
                        ' It probes row (Self.Y + 16 + 4) \ 20 at columns Self.X \ 20 and (Self.X
                        ' + 16) \ 20. At X=44, Y=30 that is row 2 at columns 2 and 3.
                        If Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "?"c Then
                            CusText(0) = Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID).Substring(1)
                            If CusText(0).IndexOf("|"c) > 0 Then
                                Dispmode = DispModes.TalkingTime
                                DlgTimer = 60
                            Else
                                CusLines = 1
                                TextTimer = SHUTTERSPEED
                            End If
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "?"c Then
                            CusText(0) = Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID).Substring(1)
                            If CusText(0).IndexOf("|"c) > 0 Then
                                Dispmode = DispModes.TalkingTime
                                DlgTimer = 60
                            Else
                                CusLines = 1
                                TextTimer = SHUTTERSPEED
                            End If

                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "+"c Then
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "+"c Then
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"

                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "µ"c Then
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "¶"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "µ"c Then
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "¶"
                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "–"c Then
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "—"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "–"c Then
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "—"
                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "¡"c Then
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "¢"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "¡"c Then
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "¢"

                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                            Bbx.PlayWave(7, True)
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = SuitableReplacement(Self.X \ 20, (Self.Y + 16 + 4) \ 20)
                            Passes -= 1
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                            Bbx.PlayWave(7, True)
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = SuitableReplacement((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20)
                            Passes -= 1

                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "("c Then
                            If RedKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                RedKeys -= 1
                                Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                            End If
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "("c Then
                            If RedKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                RedKeys -= 1
                                Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                            End If
                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = ")"c Then
                            If GreenKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                GreenKeys -= 1
                                Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                            End If
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = ")"c Then
                            If GreenKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                GreenKeys -= 1
                                Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                            End If
                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "*"c Then
                            If BlueKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                BlueKeys -= 1
                                Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                            End If
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "*"c Then
                            If BlueKeys > 0 Then
                                Bbx.PlayWave(7, True)
                                BlueKeys -= 1
                                Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                            End If

                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "-"c Then
                            ' As in the other chains, "-" toggles back to "+" only when no earlier
                            ' test matched.
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "+"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "-"c Then
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "+"
                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "¶"c Then
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "µ"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "¶"c Then
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "µ"

                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "—"c Then
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "–"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "—"c Then
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "–"

                        ElseIf Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "¢"c Then
                            Map(Self.X \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "¡"
                        ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "¢"c Then
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "¡"
                        End If
                    End If
                    ' Fonts are set up only when a message timer is running after the checks.
                    If TextTimer > 0 Then SetupFonts()
                End If
            End If
        End If
    End Sub

End Class
