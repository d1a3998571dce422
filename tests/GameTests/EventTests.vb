''' <summary>
''' Checks how EventIndicator is raised by event tiles, cameras, dialogue and menu choices, and how
''' ProcessEvent acts on it and sets it back to 0. Each test calls Form1's private steps by name, so
''' the order of the Run calls stands in for one frame of the loop.
''' </summary>
Public Class EventTests
  <Fact>
  Public Sub AnEventTileRunsItsGuardedEventOnceAndSetsItsFlag()
    Using G = Game.Loaded()
      G.Enter(1)
      Dim M(,,) As String = G("Map")
      ' Character 19 in layer 1 marks an event tile; on map 1 it raises event 2.
      M(90, 58, 1) = ChrW(19) : M(89, 58, 1) = ChrW(19)
      G("Self") = New Point(1776, 1160) : G("GoRight") = True
      G.Run("Movement")
      Assert.Equal(2, G("EventIndicator"))
      G.Run("ProcessEvent")
      Assert.Equal(&H1, G("EventFlag"))
      Assert.Equal(0, G("EventIndicator"))
      ' A second pass over the same tiles raises nothing, because ProcessEvent has set bit 0 (&H1)
      ' of EventFlag.
      G.Run("Movement")
      Assert.Equal(0, G("EventIndicator"))
    End Using
  End Sub

  <Fact>
  Public Sub ACameraThatSeesThePlayerRaisesTheAlertAndStartsTheHourglass()
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      ' The camera character sits in column 48, the player's column, eight rows above his row 58.
      M(48, 50, 0) = "›"
      G.Run("FireAndGates")
      Assert.Equal(1200, G("EventIndicator"))
      G.Run("ProcessEvent")
      Assert.True(CBool(G("AlertEnable")))
      Assert.Equal(2000, G("Hourglass"))
      Assert.Equal(0, G("EventIndicator"))
    End Using
  End Sub

  <Fact>
  Public Sub TheHourglassRunningOutKillsThePlayer()
    Using G = Game.Loaded()
      G("EventIndicator") = 1500
      G.Run("ProcessEvent")
      Assert.Equal(Form1.DispModes.Death, G("Dispmode"))
      Assert.Equal(0, G("SecTick"))
    End Using
  End Sub

  <Fact>
  Public Sub EveryEventHandsPlayBack()
    Using G = Game.Loaded()
      ' 200 + 3 * 16 + 1 follows the menu coding checked below: 200, plus 16 for each map number,
      ' plus a value for the chosen row.
      For Each E In {1, 104, 200 + 3 * 16 + 1, 1003, 1250, 1300, 1350, 1400}
        G("EventIndicator") = E : G("EventCtr") = 0
        G.Run("ProcessEvent")
        Assert.Equal(0, G("EventIndicator"))
        Assert.Equal(0, G("EventCtr"))
      Next
      Assert.Equal(0, G("EventFlag"))
    End Using
  End Sub

  <Fact>
  Public Sub ADialogueEventAndAMenuChoiceAreCodedByMap()
    Using G = Game.Loaded()
      G.Enter(3)
      G("Dispmode") = Form1.DispModes.TalkingTime : G("DlgTimer") = 0
      ' A page ending in |Event makes the closing Z raise 1000 plus the map number, so map 3 gives
      ' 1003.
      CType(G("CusText"), String())(0) = "Hi|Event"
      G.Press(Keys.Z)
      Assert.Equal(1003, G("EventIndicator"))
      Assert.Equal(Form1.DispModes.Regular, G("Dispmode"))
      G("Dispmode") = Form1.DispModes.MenuTime : G("CusLines") = 5 : G("Cursorloc") = 0
      ' On map 3 three Downs from row 0 and Enter give 200 + 48 + 2 = 250.
      G.Press(Keys.Down) : G.Press(Keys.Down) : G.Press(Keys.Down) : G.Press(Keys.Enter)
      Assert.Equal(200 + 3 * 16 + 2, G("EventIndicator"))
    End Using
  End Sub
End Class
