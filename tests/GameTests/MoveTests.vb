''' <summary>
''' Tests player movement through Movement, HoleHandling and the real loop: walls, pushed blocks,
''' teleports, currents, holes and scrolling to the next screen. Pixels are 20 to a tile, so the
''' start (960, 1160) set by Game.Loaded is tile (48, 58), and maps are 120 by 90 tiles, 2400 by
''' 1800 pixels.
''' </summary>
Public Class MoveTests
  <Fact>
  Public Sub ThePlayerWalksUntilAWallStopsHim()
    Using G = Game.Loaded()
      ' Walking west from x 32 stops at x 20, one tile from the west edge, and SDir stays 0, which
      ' is West.
      G("Self") = New Point(32, 1160) : G("GoLeft") = True
      For I = 1 To 5 : G.Run("Movement") : Next
      Assert.Equal(New Point(20, 1160), G("Self"))
      Assert.Equal(0, G("SDir"))
    End Using
  End Sub

  <Fact>
  Public Sub WalkingIntoABlockPushesItOneTile()
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      ' A '$0' block sits just west of the player with floor beyond it, and one Movement slides it
      ' one tile west.
      M(47, 58, 0) = "$0" : M(46, 58, 0) = "0"
      G("GoLeft") = True
      G.Run("Movement")
      Assert.Equal("$0", G.Cell(46, 58))
      Assert.Equal("0", G.Cell(47, 58))
    End Using
  End Sub

  <Fact>
  Public Sub ATeleportTileSendsThePlayerToItsTwin()
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      ' Teleport tiles fill all four cells under the player, and their twin is at tile (10, 10),
      ' which is 10 × 20 = 200 pixels on each axis.
      For X = 48 To 49 : For Y = 58 To 59 : M(X, Y, 0) = "o" : Next : Next
      M(10, 10, 0) = "o"
      G("Pushed") = True
      G.Run("Movement")
      Assert.Equal(New Point(200, 200), G("Self"))
      G("Pushed") = True
      G.Run("Movement")
      Assert.Equal(New Point(200, 200), G("Self"))
    End Using
  End Sub

  <Fact>
  Public Sub ACurrentTileCarriesThePlayerAndAHoleFacesHimByDirection()
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      ' Character 28 fills the 3 by 3 tiles around the player's top-left tile, and one Movement
      ' carries him 4 pixels west, from x 960 to 956.
      For X = 47 To 49 : For Y = 57 To 59 : M(X, Y, 0) = ChrW(28) : Next : Next
      G.Run("Movement")
      Assert.Equal(956, CType(G("Self"), Point).X)
      ' At x 964, 4 pixels past the tile edge at 48 × 20, HoleHandling faces him West and sets the
      ' Death mode.
      G("Self") = New Point(964, 1160)
      G.Run("HoleHandling")
      Assert.Equal(CInt(Form1.Direction.West), G("SDir"))
      Assert.Equal(Form1.DispModes.Death, G("Dispmode"))
    End Using
  End Sub

  <Fact>
  Public Sub AtTheScreensEdgeTheViewScrollsToTheNeighbourInGlobedat()
    Game.Play(Function(P)
                P.Press(Keys.Enter)
                Dim M(,,) As String = P("Map")
                ' Columns 118 and 119 of row 58 are cleared so nothing blocks the way to the east
                ' edge at x 2400.
                M(118, 58, 0) = "0" : M(119, 58, 0) = "0"
                P("Self") = New Point(2376, 1160) : P("GoRight") = True
                Return True
              End Function,
              Function(P) P("Dispmode").Equals(Form1.DispModes.Scroll),
              Function(P)
                If Not P("Dispmode").Equals(Form1.DispModes.Regular) Then Return False
                ' Scrolling east adds 1 to SGV.X, and globedat puts map 1 at (1, 0). The player
                ' reappears at x 20 on the same row, and that spot also becomes the save point.
                Assert.Equal(New Point(1, 0), P("SGV"))
                Assert.Equal(1, P("MapID"))
                Assert.Equal("Initializa Island", P("AreaName"))
                Assert.Equal(New Point(20, 1160), P("Self"))
                Assert.Equal(P("Self"), P("SavePointSelf"))
                Return True
              End Function)
  End Sub

  <Fact>
  Public Sub TheMotorbikeRidesIntoTheEastAndSouthEdgesFromEveryStartOffset()
    ' Six rounds, east and south, each starting 4, 8 or 12 pixels short of 2380 or 1780, one tile
    ' inside the 2400 by 1800 pixel map, with MotorFuel set so the motorbike is ridden.
    Dim Steps As New List(Of Func(Of Game, Boolean))
    For Each East In {True, False}
      For Offset = 4 To 12 Step 4
        Dim Start = If(East, New Point(2380 - Offset, 1160), New Point(960, 1780 - Offset))
        Steps.Add(Function(P)
                    ' Only the first round begins in MainMenu. Later rounds reset SGV to (0, 0)
                    ' and reapply map 0's properties in place of leaving the map.
                    If P("Dispmode").Equals(Form1.DispModes.MainMenu) Then P.Press(Keys.Enter)
                    Dim M(,,) As String = P("Map")
                    M(118, 58, 0) = "0" : M(119, 58, 0) = "0" : M(48, 88, 0) = "0" : M(48, 89, 0) = "0"
                    P("SGV") = New Point(0, 0) : P.Run("MapApplyProperties")
                    P("Self") = Start : P("MotorFuel") = 240 : P("GoRight") = East : P("GoDown") = Not East
                    Return True
                  End Function)
        Steps.Add(Function(P) P("Dispmode").Equals(Form1.DispModes.Scroll))
        Steps.Add(Function(P)
                    If Not P("Dispmode").Equals(Form1.DispModes.Regular) Then Return False
                    ' Riding east must reach the neighbour at (1, 0), and riding south the one at
                    ' (0, 1).
                    Assert.Equal(If(East, New Point(1, 0), New Point(0, 1)), P("SGV"))
                    Return True
                  End Function)
      Next
    Next
    Game.Play(Steps.ToArray)
  End Sub
End Class
