''' <summary>
''' Runs the real game loop through Game.Play. The first step starts play from the menu, changes map
''' 0, moves the save point, sets an alert and presses R until the death screen shows. The second
''' step waits for regular play to resume, then checks that the respawn undid each change.
''' </summary>
Public Class DeathTests
  <Fact>
  Public Sub RetryRespawnsAtTheSavePointWithChangedMapsReloaded()
    Game.Play(Function(P)
                P.Press(Keys.Enter)
                Dim M(,,) As String = P("Map")
                ' Cell (52, 52) of map 0 is changed so the second step can see that the map was
                ' reloaded.
                M(52, 52, 0) = "^"
                P("SavePointSelf") = New Point(300, 300) : P("Self") = New Point(600, 600)
                P("AlertEnable") = True : P("Hourglass") = 900
                P.Press(Keys.R)
                Return P("Dispmode").Equals(Form1.DispModes.Death)
              End Function,
              Function(P)
                If Not P("Dispmode").Equals(Form1.DispModes.Regular) Then Return False
                Assert.Equal(New Point(300, 300), P("Self"))
                Assert.NotEqual("^", P.Cell(52, 52))
                Assert.False(CBool(P("AlertEnable")))
                Assert.Equal(0, P("Hourglass"))
                Return True
              End Function)
  End Sub
End Class
