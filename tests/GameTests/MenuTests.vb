''' <summary>
''' Drives the main menu, control setup, continue screen, status text and sound through key presses.
''' InMenu first puts a loaded game into MainMenu. The tests read and write save slots, Deleted.qls
''' and ctrls.txt in the program folder, so they rely on Game.vb's assembly setting that runs tests
''' one at a time.
''' </summary>
Public Class MenuTests
  Private Shared Function InMenu() As Game
    Dim G = Game.Loaded()
    G("Dispmode") = Form1.DispModes.MainMenu
    Return G
  End Function

  <Fact>
  Public Sub TheMainMenuMovesItsCursorWithinItsRowsAndPicks()
    Using G = InMenu()
      ' Up at row 0 stays at 0, and three Downs stop at row 2, so the menu has rows 0 to 2.
      G.Press(Keys.Up) : Assert.Equal(0, G("Cursorloc"))
      For I = 1 To 3 : G.Press(Keys.Down) : Next
      Assert.Equal(2, G("Cursorloc"))
      G.Press(Keys.Right)
      Assert.Equal(Form1.DispModes.ControlSetup, G("Dispmode"))
    End Using
  End Sub

  <Fact>
  Public Sub ControlsAreToggledBoundAndWrittenForTheNextStart()
    Dim Ctrls As String = Path.Combine(Game.Dir, "ctrls.txt"), Shipped As String = File.ReadAllText(Ctrls)
    Try
      Using G = InMenu()
        ' Row 2 opens control setup. There the first Enter switches to the W, A, S, D set, as the
        ' UpKey and RightKey checks show.
        G.Press(Keys.Down) : G.Press(Keys.Down) : G.Press(Keys.Enter)
        G.Press(Keys.Enter)
        Assert.Equal(Keys.W, G("UpKey"))
        ' Enter on row 1 waits for a key, and the next key pressed, K, becomes InteractKey.
        G.Press(Keys.Down) : G.Press(Keys.Enter) : G.Press(Keys.K)
        Assert.Equal(Keys.K, G("InteractKey"))
        ' Twelve Downs reach the last row, and Enter there writes the controls and returns to
        ' MainMenu.
        For I = 1 To 12 : G.Press(Keys.Down) : Next
        G.Press(Keys.Enter)
        Assert.Equal(Form1.DispModes.MainMenu, G("Dispmode"))
      End Using
      ' A fresh game reads the written ctrls.txt, so the new keys survive a restart. The finally
      ' block puts the shipped file back.
      Using G = Game.Loaded()
        Assert.Equal(Keys.W, G("UpKey"))
        Assert.Equal(Keys.D, G("RightKey"))
        Assert.Equal(Keys.K, G("InteractKey"))
      End Using
    Finally
      File.WriteAllText(Ctrls, Shipped)
    End Try
  End Sub

  <Fact>
  Public Sub ASlotIsLoadedAndPlayGoesOnFromItAndDeleteKeepsACopy()
    Dim Slot As String = Game.Dir & "\S2.qls"
    Using G = Game.Loaded()
      ' SGV (1, 0) is saved, and loading the slot gives MapID 1.
      G("Score") = 300 : G("RedKeys") = 2 : G("SFlagFlags") = 5 : G("SGV") = New Point(1, 0)
      G("Self") = New Point(400, 600)
      G.Run("SaveGame", Slot)
    End Using
    Using G = InMenu()
      ' Row 1 opens the continue screen, and one Down picks row 1, which is slot S2.
      G.Press(Keys.Down) : G.Press(Keys.Enter) : G.Press(Keys.Down) : G.Press(Keys.Enter)
      Assert.Equal(Form1.DispModes.Regular, G("Dispmode"))
      Assert.Equal(Slot, G("Filename"))
      Assert.Equal(300, G("Score"))
      Assert.Equal(2, G("RedKeys"))
      Assert.Equal(5, G("SFlagFlags"))
      Assert.Equal(New Point(400, 600), G("Self"))
      Assert.Equal(1, G("MapID"))
      G("Score") = 0
      G("Dispmode") = Form1.DispModes.ContinueScreen
      ' Delete copies S2's file, with its saved score 300 and not the in-memory 0, to Deleted.qls.
      ' S2 then loads with Score 0.
      G.Press(Keys.Delete)
      Assert.Contains(Environment.NewLine & "300" & Environment.NewLine, File.ReadAllText(Path.Combine(Game.Dir, "Deleted.qls")))
      G.Run("LoadGame", Slot)
      Assert.Equal(0, G("Score"))
      File.Delete(Game.Dir & "\S3.qls")
      ' Delete on row 2, slot S3, leaves an S3.qls file even though the test removed it just
      ' before.
      G.Press(Keys.Down) : G.Press(Keys.Delete)
      Assert.True(File.Exists(Game.Dir & "\S3.qls"))
    End Using
  End Sub

  <Fact>
  Public Sub ATestRunSavesNothing()
    Using G = InMenu()
      ' Enter on row 0 starts play without a slot file.
      G.Press(Keys.Enter)
      Assert.Equal(Form1.DispModes.Regular, G("Dispmode"))
      Dim M(,,) As String = G("Map")
      For X = 48 To 49 : For Y = 58 To 59 : M(X, Y, 0) = ChrW(20) : Next : Next
      G("Pushed") = True
      ' The newest write time in the folder is compared before and after, so any file written by
      ' the save point would change it.
      Dim Before = Directory.GetFiles(Game.Dir).Select(Function(F) File.GetLastWriteTime(F)).Max
      G.Run("Movement")
      Assert.Equal("Save point activated!", CType(G("CusText"), String())(0))
      Assert.Equal(Before, Directory.GetFiles(Game.Dir).Select(Function(F) File.GetLastWriteTime(F)).Max)
    End Using
  End Sub

  <Fact>
  Public Sub TheStatusKeyShowsTheInventoryAndTheClearKeyEndsTheText()
    Using G = Game.Loaded()
      G("Score") = 2010 : G("SFlagFlags") = 5 : G("Bombs") = 3
      G.Press(Keys.V)
      Dim T() As String = G("CusText")
      ' 2010 is a tenth of 20100, hence 10%.
      Assert.Equal("Score: 2010/20100, 10%", T(0))
      Assert.Contains("Bombs: 3", T(2))
      ' SFlagFlags 5 has bits 0 and 2 set, which are listed as flags 1 and 3.
      Assert.Equal("SFlags: 1 3 ", T(4))
      Assert.Equal(12, G("CusLines"))
      Assert.Equal(300, G("TextTimer"))
      G.Press(Keys.X)
      ' The clear key X drops TextTimer to 1 instead of waiting out 300.
      Assert.Equal(1, G("TextTimer"))
    End Using
  End Sub

  <Fact>
  Public Sub EachAreaPlaysItsMusicAndKeepsItWithinTheArea()
    Using G = Game.Loaded()
      Dim Sound As Sonic3 = G("Bbx")
      G.Enter(2)
      ' Map 3 belongs to the same area as map 2 and keeps blockslide.mid, while map 5 changes to
      ' thecliff.mid.
      Assert.Equal(Game.Dir & "\blockslide.mid", Sound.Mfn)
      Assert.Equal("Oddolaxis Hills and the Hotel Adagiododa", G("AreaName"))
      G.Enter(3)
      Assert.True(Sound.Mfn.EndsWith("\blockslide.mid"))
      G.Enter(5)
      Assert.True(Sound.Mfn.EndsWith("\thecliff.mid"))
    End Using
  End Sub

  <Fact>
  Public Sub VolumesAreKeptWithinRangeAndAWaveLoadedLaterTakesIt()
    Using G = Game.Loaded()
      Dim Sound As Sonic3 = G("Bbx")
      Const Flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
      G.Enter(5)
      ' 150 ends as Volume 0, the loudest level of the DirectX Audio and sound buffer scale.
      Sound.SetMusicVolume(150)
      Assert.Equal(0, CType(GetType(Sonic3).GetProperty("Bbx", Flags).GetValue(Sound), AudioVideoPlayback.Audio).Volume)
      ' -20 ends as -10000, the silent end of that scale. It is applied to buffer 0 and also to
      ' buffer 3, which is loaded later.
      Sound.SetWaveVolume(-20)
      Sound.PlayWave(Path.Combine(Game.Dir, "files", "plug.wav"), 3, False)
      Dim Trx() As DirectSound.SecondaryBuffer = GetType(Sonic3).GetField("Trx", Flags).GetValue(Sound)
      Assert.Equal(-10000, Trx(0).Volume)
      Assert.Equal(-10000, Trx(3).Volume)
    End Using
  End Sub
End Class
