''' <summary>
''' Tests what the interact key (Z in the shipped controls) and stepping onto tiles do: signs, a
''' Lightsider's dialogue, locks and gates, pickups and save points. The player starts at pixel
''' (960, 1160), which is tile (48, 58) at 20 pixels a tile. The Z presses act on cell (47, 58),
''' just west of him.
''' </summary>
Public Class InteractTests
  <Fact>
  Public Sub ASignShowsItsPagesOneKeyAtATime()
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      ' '?' starts a sign and '|' splits its pages. The first Z opens TalkingTime.
      M(47, 58, 0) = "?Hi|Bye"
      G.Press(Keys.Z)
      Assert.Equal(Form1.DispModes.TalkingTime, G("Dispmode"))
      G.Press(Keys.Z)
      Assert.Equal("Hi|Bye", CType(G("CusText"), String())(0))
      ' DlgTimer is zeroed before each page turn. The second Z, pressed while the timer still
      ' runs, leaves the text on the first page.
      G("DlgTimer") = 0 : G.Press(Keys.Z)
      Assert.Equal("Bye", CType(G("CusText"), String())(0))
      G("DlgTimer") = 0 : G.Press(Keys.Z)
      Assert.Equal(Form1.DispModes.Regular, G("Dispmode"))
      M(47, 58, 0) = "?Keep out"
      G.Press(Keys.Z)
      Assert.Equal("Keep out", CType(G("CusText"), String())(0))
      ' A sign with one page appears as a timed message with TextTimer 300.
      Assert.Equal(300, G("TextTimer"))
    End Using
  End Sub

  <Fact>
  Public Sub WalkingIntoALightsiderStartsHisDialogue()
    Using G = Game.Loaded()
      G.Enter(194)
      ' The first Movement moves the player 4 pixels up to y 40. The second runs into the map 194
      ' Lightsider, whose dialogue is "Hello.".
      G("Self") = New Point(20, 44) : G("GoUp") = True
      G.Run("Movement") : G.Run("Movement")
      Assert.Equal(Form1.DispModes.TalkingTime, G("Dispmode"))
      Assert.Equal("Hello.", CType(G("CusText"), String())(0))
      Assert.Equal(New Point(20, 40), G("Self"))
    End Using
  End Sub

  <Fact>
  Public Sub ALockOpensOnlyWithItsKeyAndAGateTakesAPass()
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      ' The ')' lock stays shut without a green key. With one key it turns into '-' and uses up
      ' the key, and a further Z turns it into '+'.
      M(47, 58, 0) = ")"
      G.Press(Keys.Z)
      Assert.Equal(")", G.Cell(47, 58))
      G("GreenKeys") = 1
      G.Press(Keys.Z)
      Assert.Equal("-", G.Cell(47, 58))
      Assert.Equal(0, G("GreenKeys"))
      G.Press(Keys.Z)
      Assert.Equal("+", G.Cell(47, 58))
      M(47, 58, 0) = "/" : G("Passes") = 1
      G.Press(Keys.Z)
      Assert.NotEqual("/", G.Cell(47, 58))
      Assert.Equal(0, G("Passes"))
    End Using
  End Sub

  <Fact>
  Public Sub PickingUpAnItemCountsItAndAnSFlagSaves()
    Dim Slot As String = Game.Dir & "\S3.qls"
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      ' An "!0" cell holds an item name. Picking the item up counts it and leaves floor "0"
      ' behind.
      M(48, 58, 0) = "!0Red Key"
      G("Pushed") = True : G.Run("Movement")
      Assert.Equal(1, G("RedKeys"))
      Assert.Equal("0", G.Cell(48, 58))
      Assert.Equal("Found Red Key!", CType(G("CusText"), String())(0))
      M(48, 58, 0) = "!0500"
      G("Pushed") = True : G.Run("Movement")
      Assert.Equal(500, G("Score"))
      G("Filename") = Slot
      ' SFlag 6 sets &H20 = 32, which is bit 5, so flag n sets bit n - 1. It also saves to
      ' Filename, and that slot then holds 32 followed by the score 500.
      M(48, 58, 0) = "!0SFlag 6"
      G("Pushed") = True : G.Run("Movement")
      Assert.Equal(&H20, G("SFlagFlags"))
      Assert.Contains(Environment.NewLine & "32" & Environment.NewLine & "500" & Environment.NewLine, File.ReadAllText(Slot))
    End Using
  End Sub

  <Fact>
  Public Sub ASavePointSavesIntoTheLoadedSlot()
    Dim Slot As String = Game.Dir & "\S4.qls"
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      ' Character 20 in all four cells the player covers, columns 48 and 49 of rows 58 and 59,
      ' marks a save point.
      For X = 48 To 49 : For Y = 58 To 59 : M(X, Y, 0) = ChrW(20) : Next : Next
      G("Filename") = Slot : G("Bombs") = 7 : G("Pushed") = True
      G.Run("Movement")
      Assert.Equal(G("Self"), G("SavePointSelf"))
      G("Bombs") = 0
      ' Reading the slot back restores Bombs 7, which shows the save point wrote the file.
      G.Run("LoadGame", Slot)
      Assert.Equal(7, G("Bombs"))
    End Using
  End Sub
End Class
