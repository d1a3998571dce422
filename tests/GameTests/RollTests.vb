''' <summary>
''' Plays the warp-stone endings across several frames. Each function given to Game.Play that
''' returns False is run again on the next frame, so each later function waits until Dispmode is
''' back to Regular before it checks what the roll left behind. The flag roll runs twice, with 2047
''' and then 4095 in SFlagFlags, before the season roll runs.
''' </summary>
Public Class RollTests
  <Fact>
  Public Sub TheWarpStonesRollTheFlagsAndTheSeasons()
    Game.Play(Function(P)
                P.Press(Keys.Enter)
                ' SGV and HasOxygenPack are set before MapApplyProperties, and together they lead
                ' to map 104.
                P("SGV") = New Point(2, 6) : P("HasOxygenPack") = True : P.Run("MapApplyProperties")
                Assert.Equal(104, P("MapID"))
                P("SFlagFlags") = 2047 : P("Self") = New Point(1000, 800)
                P.Run("WarpStone")
                Assert.Equal(Form1.DispModes.FlagRoll, P("Dispmode"))
                P("SecTick") = 1199
                Return True
              End Function,
              Function(P)
                If Not P("Dispmode").Equals(Form1.DispModes.Regular) Then Return False
                Assert.False(CBool(P("FishKey")))
                ' The text drawn is the one SetupFonts put in the text buffer: each character's first corner.
                Dim Data() As Direct3D.CustomVertex.TransformedColoredTextured = CType(P("TextBfr"), Direct3D.VertexBuffer).Lock(0, Direct3D.LockFlags.None)
                Dim Shown As String = ""
                ' Each character is six vertices, and its first vertex holds its glyph's corner in
                ' a 16 by 16 grid, so the code is row times 16 plus column; Tv 0.3125 and Tu 0.25
                ' give 5*16+4 = 84, a T. Thirty-two characters is exactly the length of the
                ' expected message.
                For I = 0 To 31 : Shown &= ChrW(CInt(Data(6 * I).Tv * 16) * 16 + CInt(Data(6 * I).Tu * 16)) : Next
                Assert.Equal("There are more SFlags out there.", Shown)
                ' 4095 has one more bit set than 2047, and only after this second roll is FishKey
                ' set.
                P("SFlagFlags") = 4095
                P.Run("WarpStone")
                P("SecTick") = 1199
                Return True
              End Function,
              Function(P)
                If Not P("Dispmode").Equals(Form1.DispModes.Regular) Then Return False
                Assert.True(CBool(P("FishKey")))
                For Each S In {"Wintertime", "Springtime", "Summertime", "Autumntime"} : P(S) = True : Next
                P("Self") = New Point(1600, 800)
                P.Run("WarpStone")
                Assert.Equal(Form1.DispModes.SeasonRoll, P("Dispmode"))
                P("SecTick") = 399
                Return True
              End Function,
              Function(P)
                If Not P("Dispmode").Equals(Form1.DispModes.Regular) Then Return False
                Assert.Equal(Game.Dir & "\fanfare.mid", CType(P("Bbx"), Sonic3).Mfn)
                Assert.Equal("You have saved the seasons.", CType(P("CusText"), String())(0))
                Return True
              End Function)
  End Sub
End Class
