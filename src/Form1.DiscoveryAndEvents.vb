' Turns found items and map positions into game state. ProcessDiscovery takes the name of a found
' item and updates the matching counter, ability or season Boolean, save-flag bit or score, then
' queues a one-line "Found …!" message. AssignEvent picks an event number for the current MapID
' and tile X,Y from that state and from the EventFlag bits. ProcessEvent then records once-only
' events in EventFlag, applies the alert or death effects and sets EventIndicator back to 0.
' AssignEvent never writes 0 itself, so within this file only ProcessEvent clears the event it
' chose.
Partial Public Class Form1

#Region " Game "
    ''' <summary>
    ''' Matches S against fixed item names, and the first match wins. Stackable items (keys, passes,
    ''' bombs, car models, jetpacks, motorwheels) add one to a counter; the rest set a Boolean, so
    ''' finding one again changes nothing but still plays wave 18 and shows the message. A name that
    ''' matches nothing and does not end in "0" changes no state and plays no sound, yet is still
    ''' shown as "Found &lt;S&gt;!".
    ''' </summary>
    Private Sub ProcessDiscovery(ByVal S As String)
        If S = "Red Key" Then
            RedKeys += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Green Key" Then
            GreenKeys += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Blue Key" Then
            BlueKeys += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Raft" Then
            HasRaft = True : Bbx.PlayWave(18, True)
        ElseIf S = "Jump Boots" Then
            HasJumpBoots = True : Bbx.PlayWave(18, True)
        ElseIf S = "Flame Boots" Then
            HasFlameBoots = True : Bbx.PlayWave(18, True)
        ElseIf S = "Ice Boots" Then
            HasIceBoots = True : Bbx.PlayWave(18, True)
        ElseIf S = "Pass" Then
            Passes += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Bomb" Then
            Bombs += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Extinguisher" Then
            HasExtinguisher = True : Bbx.PlayWave(18, True)
        ElseIf S = "Car Model" Then
            CarModels += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Shock Wave" Then
            HasShockWave = True : Bbx.PlayWave(18, True)
        ElseIf S = "Napalm" Then
            HasNapalm = True : Bbx.PlayWave(18, True)
        ElseIf S = "Freeze Beam" Then
            HasFreezebeam = True : Bbx.PlayWave(18, True)
        ElseIf S = "Meta Wave" Then
            HasMetawave = True : Bbx.PlayWave(18, True)
        ElseIf S = "Fish Suit" Then
            HasFishSuit = True : Bbx.PlayWave(18, True)
        ElseIf S = "Controller" Then
            HasController = True : Bbx.PlayWave(18, True)
        ElseIf S = "Jet Pack" Then
            ' Both this spelling and "Jetpack" below add to the same Jetpacks counter.
            Jetpacks += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Jetpack" Then
            Jetpacks += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Motorwheel" Then
            Motorwheels += 1 : Bbx.PlayWave(18, True)
        ElseIf S = "Oxygen Pack" Then
            HasOxygenPack = True : Bbx.PlayWave(18, True)
        ElseIf S = "Northern Rock" Then
            ' The four rocks each set their own season Boolean and none clears another, so several
            ' can be true at once.
            Wintertime = True : Bbx.PlayWave(18, True)
        ElseIf S = "Western Rock" Then
            Springtime = True : Bbx.PlayWave(18, True)
        ElseIf S = "Eastern Rock" Then
            Summertime = True : Bbx.PlayWave(18, True)
        ElseIf S = "Southern Rock" Then
            Autumntime = True : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 1" Then
            ' Each "SFlag n" sets bit 2^(n-1) of SFlagFlags, stores the current Tick in
            ' TimeSplits(n-1) and saves at once; e.g. "SFlag 3" ORs in &H4 and writes
            ' TimeSplits(2). Because the bit is ORed in, a repeat leaves SFlagFlags unchanged but
            ' overwrites the split time and saves again. AssignEvent tests these bits.
            SFlagFlags = SFlagFlags Or &H1 : TimeSplits(0) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 2" Then
            SFlagFlags = SFlagFlags Or &H2 : TimeSplits(1) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 3" Then
            SFlagFlags = SFlagFlags Or &H4 : TimeSplits(2) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 4" Then
            SFlagFlags = SFlagFlags Or &H8 : TimeSplits(3) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 5" Then
            SFlagFlags = SFlagFlags Or &H10 : TimeSplits(4) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 6" Then
            SFlagFlags = SFlagFlags Or &H20 : TimeSplits(5) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 7" Then
            SFlagFlags = SFlagFlags Or &H40 : TimeSplits(6) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 8" Then
            SFlagFlags = SFlagFlags Or &H80 : TimeSplits(7) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 9" Then
            SFlagFlags = SFlagFlags Or &H100 : TimeSplits(8) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 10" Then
            SFlagFlags = SFlagFlags Or &H200 : TimeSplits(9) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 11" Then
            SFlagFlags = SFlagFlags Or &H400 : TimeSplits(10) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S = "SFlag 12" Then
            SFlagFlags = SFlagFlags Or &H800 : TimeSplits(11) = Tick
            SaveGame(Filename) : Bbx.PlayWave(18, True)
        ElseIf S.EndsWith("0") Then
            Score += Int32.Parse(S) : S += " points" : Bbx.PlayWave(17, True)
        End If
        'Place Text
        CusText(0) = "Found " & S & "!" : CusLines = 1 : TextTimer = SHUTTERSPEED
        ' Runs only after CusText, CusLines and TextTimer hold the new one-line message.
        SetupFonts()
    End Sub

    ''' <summary>
    ''' Within each map the tests run in order and the first match wins. Where nothing matches,
    ''' EventIndicator keeps whatever value it had. Tests on EventFlag bits pair with ProcessEvent,
    ''' which sets the same bit, so those events are chosen once. Tests on SFlagFlags follow the
    ''' save flags set by ProcessDiscovery, where SFlag n is bit 2^(n-1).
    ''' </summary>
    Private Sub AssignEvent(ByVal X As Int32, ByVal Y As Int32)
        Select Case MapID
            Case 0
                EventIndicator = 1
            Case 1
                ' With X = 89 the later X tests are never tried, so once EventFlag &H1 is set that
                ' column yields no event at all.
                If X = 89 Then
                    If (EventFlag And &H1) = 0 Then EventIndicator = 2
                ElseIf X < 25 AndAlso (SFlagFlags And &H1) <> 0 Then
                    EventIndicator = 3
                ElseIf X > 90 Then
                    EventIndicator = 4
                End If
            Case 2
                If Y = 62 Then
                    If (EventFlag And &H2) = 0 Then EventIndicator = 5
                ElseIf X = 47 Then
                    If (EventFlag And &H4) = 0 Then EventIndicator = 6
                End If
            Case 3
                If Y = 10 Then
                    If (EventFlag And &H8) = 0 Then EventIndicator = 7
                ElseIf Y = 37 Then
                    If (EventFlag And &H10) = 0 Then EventIndicator = 8
                End If
            Case 4
                If X = 43 Then EventIndicator = 9
            Case 9
                If (SFlagFlags And &H1) <> 0 AndAlso (EventFlag And &H20) = 0 Then EventIndicator = 10
            Case 14
                EventIndicator = 104
            Case 16
                EventIndicator = 11
            Case 17
                If (SFlagFlags And &H2) <> 0 Then EventIndicator = 12
            Case 18
                ' &HC covers bits &H4 and &H8, so a result of 4 means SFlag 3 is set and SFlag 4
                ' is not. For example, SFlagFlags = &H5 masks to &H4 and passes, while &HD masks
                ' to &HC and fails.
                If (SFlagFlags And &HC) = 4 AndAlso (EventFlag And &H200) = 0 Then EventIndicator = 29
            Case 19
                EventIndicator = 13
            Case 20
                EventIndicator = 14
            Case 27
                EventIndicator = 114
            Case 28
                ' Events 69 to 71 only exist once SFlag 6 (&H20) is set, and any other X gives
                ' nothing.
                If (SFlagFlags And &H20) <> 0 Then
                    If X = 79 Then
                        EventIndicator = 69
                    ElseIf X = 77 Then
                        EventIndicator = 70
                    ElseIf X = 69 Then
                        EventIndicator = 71
                    End If
                End If
            Case 29
                If (SFlagFlags And &H4) = 0 Then EventIndicator = 15
            Case 32
                If Y = 82 Then EventIndicator = 16 Else EventIndicator = 17
            Case 34
                EventIndicator = 18
            Case 35
                EventIndicator = 19
            Case 46
                If (SFlagFlags And &H10) <> 0 Then EventIndicator = 20
            Case 49
                ' In this single-line If, the Else If test runs only when the first test fails, so
                ' X = 44 is checked before X = 68.
                If (SFlagFlags And &H20) = 0 AndAlso X = 44 Then EventIndicator = 22 Else If (SFlagFlags And &H8) = 0 AndAlso X = 68 Then EventIndicator = 21
            Case 51
                If Y = 49 Then EventIndicator = 23
            Case 52
                EventIndicator = 24
            Case 53
                EventIndicator = 25
            Case 55
                If X = 16 AndAlso (SFlagFlags And &H8) = 0 Then EventIndicator = 26 Else If X = 73 AndAlso Not HasJumpBoots Then EventIndicator = 27
            Case 57
                If (EventFlag And &H10000) = 0 Then EventIndicator = 28
            Case 58
                If X = 102 AndAlso (SFlagFlags And &H80) = 0 Then EventIndicator = 30 Else If X = 10 AndAlso (SFlagFlags And &H20000) = 0 Then EventIndicator = 31
            Case 60
                EventIndicator = 32
            Case 64
                If X = 5 AndAlso (SFlagFlags And &H10) = 0 Then EventIndicator = 33 Else If Y = 4 AndAlso (SFlagFlags And &H10) = 0 Then EventIndicator = 34
            Case 65
                If X = 65 Then EventIndicator = 36 Else EventIndicator = 35
            Case 66
                EventIndicator = 37
            Case 72
                If Y = 65 Then
                    ' Event 39 shares EventFlag bit &H1000 with event 66 on map 77, so whichever
                    ' runs first suppresses both. Otherwise a held red key with &H2000 clear gives
                    ' 40.
                    If (SFlagFlags And &H20) = 0 AndAlso (EventFlag And &H1000) = 0 Then EventIndicator = 39 Else If RedKeys > 0 AndAlso (EventFlag And &H2000) = 0 Then EventIndicator = 40
                ElseIf Y = 24 AndAlso (SFlagFlags And &H20) = 0 Then
                    EventIndicator = 38
                End If
            Case 73
                If X = 90 AndAlso (SFlagFlags And &H20) = 0 Then EventIndicator = 41 Else If X = 97 AndAlso Not Darksiders(32).Activated Then EventIndicator = 42
            Case 74
                ' Tests are keyed on X and tried in order, and only the first matching X decides
                ' the event.
                If X = 103 AndAlso Jetpacks = 0 Then
                    EventIndicator = 43
                ElseIf X = 39 AndAlso Bombs = 0 AndAlso Map(38, 53, 74) = Map(43, 53, 74) Then
                    EventIndicator = 44
                ElseIf X = 47 AndAlso (SFlagFlags And &H20) <> 0 Then
                    EventIndicator = 45
                ElseIf X = 109 AndAlso HasFreezebeam AndAlso Not HasIceBoots Then
                    EventIndicator = 46
                ElseIf X = 112 AndAlso (SFlagFlags And &H20) = 0 AndAlso RedKeys = 0 AndAlso Not HasFreezebeam Then
                    EventIndicator = 47
                ElseIf X = 97 AndAlso (SFlagFlags And &H20) = 0 AndAlso RedKeys = 0 AndAlso Not HasFreezebeam Then
                    EventIndicator = 48
                ElseIf X = 62 AndAlso (SFlagFlags And &H20) = 0 AndAlso (EventFlag And &H400) = 0 AndAlso Passes = 0 Then
                    EventIndicator = 49
                ElseIf X = 116 AndAlso HasFreezebeam AndAlso Not HasIceBoots AndAlso Y < 55 Then
                    EventIndicator = 50
                ElseIf X = 100 Then
                    If Not HasIceBoots AndAlso (SFlagFlags And &H20) = 0 AndAlso RedKeys = 0 Then EventIndicator = 51 Else If RedKeys > 0 Then EventIndicator = 52
                End If
            Case 75
                If X = 95 AndAlso Not HasIceBoots AndAlso (SFlagFlags And &H20) = 0 Then
                    EventIndicator = 53
                ElseIf X = 52 Then
                    If Not HasIceBoots AndAlso (SFlagFlags And &H20) = 0 Then
                        EventIndicator = 54
                    ElseIf HasIceBoots AndAlso RedKeys = 0 Then
                        EventIndicator = 55
                    ElseIf (SFlagFlags And &H20) <> 0 Then
                        EventIndicator = 56
                    End If
                End If
            Case 76
                ' Thresholds rise, so each branch covers the X values the earlier ones did not
                ' take. For example, X = 20 with HasIceBoots True fails the first two tests and
                ' lands in X < 33, giving 59. X = 20 without ice boots and with SFlag 6 clear
                ' gives 57.
                If X < 25 AndAlso Not HasIceBoots AndAlso (SFlagFlags And &H20) = 0 Then
                    EventIndicator = 57
                ElseIf X < 30 AndAlso Not HasIceBoots AndAlso (SFlagFlags And &H20) = 0 Then
                    EventIndicator = 58
                ElseIf X < 33 Then
                    EventIndicator = 59
                ElseIf X < 47 Then
                    If Not HasIceBoots AndAlso (EventFlag And &H800) = 0 AndAlso (SFlagFlags And &H20) = 0 Then EventIndicator = 60 Else If HasIceBoots AndAlso (SFlagFlags And &H20) = 0 Then EventIndicator = 61
                ElseIf X < 55 Then
                    EventIndicator = 62
                Else
                    EventIndicator = 63
                End If
            Case 77
                If X = 117 Then
                    If (SFlagFlags And &H20) = 0 AndAlso Passes = 0 AndAlso RedKeys = 0 Then EventIndicator = 64 Else If RedKeys > 0 Then EventIndicator = 65
                ElseIf X = 45 Then
                    If (SFlagFlags And &H20) = 0 AndAlso (EventFlag And &H1000) = 0 Then EventIndicator = 66 Else If (SFlagFlags And &H20) <> 0 Then EventIndicator = 67
                End If
            Case 79
                If (SFlagFlags And &H20) <> 0 Then EventIndicator = 68
            Case 86
                EventIndicator = 72
            Case 88
                If X = 118 Then EventIndicator = 73 Else EventIndicator = 74
            ' Eight maps share event 75 regardless of position.
            Case 89, 90, 91, 92, 101, 102, 103, 104
                EventIndicator = 75
            Case 94
                EventIndicator = 76
            Case 96
                If Y = 15 AndAlso Bombs = 0 Then EventIndicator = 77 Else If Y = 29 AndAlso (EventFlag And &H40000) <> 0 Then EventIndicator = 78
            Case 97
                If Y = 15 Then EventIndicator = 79 Else If Y = 22 Then EventIndicator = 80 Else EventIndicator = 81
            Case 98
                EventIndicator = 82
            Case 99
                ' The Else binds to the inner If. With &H8000 clear, the event is 84 with an
                ' oxygen pack and 83 without; with the bit set, nothing is chosen. ProcessEvent
                ' sets &H8000 for both, so only one of them ever runs.
                If (EventFlag And &H8000) = 0 Then If HasOxygenPack Then EventIndicator = 84 Else EventIndicator = 83
            Case 106
                If (SFlagFlags And &H100) = 0 Then EventIndicator = 85
            Case 117
                If X = 93 AndAlso Jetpacks = 0 Then EventIndicator = 86 Else If X = 112 Then EventIndicator = 87
            Case 128
                EventIndicator = 88
            Case 132
                If Y < 45 Then EventIndicator = 89 Else EventIndicator = 90
            Case 139
                EventIndicator = 91
            Case 143
                If (EventFlag And &H80000) = 0 Then EventIndicator = 92
            Case 152
                EventIndicator = 93
            Case 153
                EventIndicator = 94
            Case 160
                If CarModels > 0 Then EventIndicator = 95
            Case 161
                EventIndicator = 96
            Case 163
                EventIndicator = 97
            Case 166
                If X = 84 Then EventIndicator = 98 Else If X = 69 AndAlso Motorwheels = 0 Then EventIndicator = 99 Else If X = 26 AndAlso Motorwheels = 0 Then EventIndicator = 100
            Case 170
                ' SFlag 12 takes precedence, and event 102 is chosen only while Hourglass is 0.
                If (SFlagFlags And &H800) <> 0 Then EventIndicator = 101 Else If Hourglass = 0 Then EventIndicator = 102
            Case 171
                If (SFlagFlags And &H800) <> 0 Then EventIndicator = 103
            Case 172
                EventIndicator = 105
            Case 179
                EventIndicator = 106
            Case 182
                EventIndicator = 107
            Case 185
                EventIndicator = 108
            Case 186
                EventIndicator = 109
            Case 190
                EventIndicator = 110
            Case 191
                EventIndicator = 111
            Case 193
                EventIndicator = 113
            Case 194
                EventIndicator = 112
        End Select
    End Sub

    ''' <summary>
    ''' Runs the event in EventIndicator, then hands play back. A guarded event sets its EventFlag
    ''' bit so that AssignEvent gives it once. A camera raises the alert and its countdown; a
    ''' countdown run out kills the player.
    ''' </summary>
    Private Sub ProcessEvent()
        ' EventCtr counts up on entry and is set back to 0 at the end, so it is 0 again when this
        ' method returns.
        EventCtr += 1
        Select Case EventIndicator
            ' Each case ORs in the bit that AssignEvent tests for that event; e.g. event 2 sets
            ' &H1, so map 1 at X = 89 no longer yields 2. Events with no case here, such as 1, 3
            ' or 4, leave no record and are chosen again each time their test passes.
            Case 2 : EventFlag = EventFlag Or &H1
            Case 5 : EventFlag = EventFlag Or &H2
            Case 6 : EventFlag = EventFlag Or &H4
            Case 7 : EventFlag = EventFlag Or &H8
            Case 8 : EventFlag = EventFlag Or &H10
            Case 10 : EventFlag = EventFlag Or &H20
            Case 29 : EventFlag = EventFlag Or &H200
            Case 49 : EventFlag = EventFlag Or &H400
            Case 60 : EventFlag = EventFlag Or &H800
            Case 39, 66 : EventFlag = EventFlag Or &H1000
            Case 40 : EventFlag = EventFlag Or &H2000
            Case 83, 84 : EventFlag = EventFlag Or &H8000
            Case 28 : EventFlag = EventFlag Or &H10000
            Case 92 : EventFlag = EventFlag Or &H80000
            Case 1200, 1400
                AlertEnable = True
                ' A countdown already running is kept, so a second alert does not restart it at
                ' 2000.
                If Hourglass = 0 Then Hourglass = 2000
            Case 1500
                ' SecTick is zeroed together with the switch to the death display.
                Dispmode = DispModes.Death : SecTick = 0
        End Select
        ' AssignEvent never writes 0, so this reset is what ends the event.
        EventIndicator = 0 : EventCtr = 0
    End Sub
#End Region

End Class
