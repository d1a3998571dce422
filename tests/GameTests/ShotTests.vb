''' <summary>
''' Checks how bullets and enemies move by writing straight into the loaded game's arrays and
''' running its routines by name, without frames.
''' </summary>
Public Class ShotTests
  <Fact>
  Public Sub ABulletFliesOnAMapWithNoDarksiderOrAntipersonnel()
    Using G = Game.Loaded()
      Assert.Equal(-1, G("DarksideIndexHook"))
      Assert.Equal(-1, G("AntipersonnelIndexHook"))
      Dim B() As Form1.Bullet = G("Bullets")
      B(0) = New Form1.Bullet(960, 1000, 100, Form1.Direction.North, Form1.BulletElement.Shockwave, True)
      G.Run("BulletMovement")
      ' One call moves the northbound bullet from Y 1000 to 992, with both hook indexes still at
      ' -1.
      Assert.Equal(992, B(0).Y)
    End Using
  End Sub

  <Fact>
  Public Sub ADarksiderWhoseLastShotFoundNoFreeSlotPicksANewCourse()
    Using G = Game.Loaded()
      Dim D() As Form1.Darksider = G("Darksiders")
      D(0) = New Form1.Darksider(10, 10, 0, "S"c, 7)
      D(0).Bonus = 20 * 4096
      G.Run("MapApplyProperties")
      G.Run("HandleDarkside")
      ' Only the bits under mask 56 are checked; with Bonus preset to 20 * 4096 they come out as
      ' 8, that is 1 shifted left by 3.
      Assert.Equal(8, D(0).Bonus And 56)
    End Using
  End Sub

  <Fact>
  Public Sub DarksidersOfLevelsFiveAndSixStopBelowAWallThatBlocksTheWayUp()
    For Each Level In {5, 6}
      Using G = Game.Loaded()
        Dim M(,,) As String = G("Map")
        M(48, 59, 0) = "u"
        Dim D() As Form1.Darksider = G("Darksiders")
        D(0) = New Form1.Darksider(48, 60, 0, "S"c, Level)
        D(0).Bonus = 0
        G.Run("MapApplyProperties")
        For I = 1 To 3 : G.Run("HandleDarkside") : Next
        ' The darksider starts at row 60 under the u set at 48,59, and after three steps its Y is
        ' still 1200, which is 60 times 20.
        Assert.Equal(1200, D(0).Y)
      End Using
    Next
  End Sub

  <Fact>
  Public Sub TheBeastsOfMap111MoveWithinTheMap()
    Using G = Game.Loaded()
      G.Enter(111)
      G.Run("BeastPsn")
      Dim B() As Point = G("Beasts")
      Assert.InRange(B(0).X, 0, 2400)
    End Using
  End Sub
End Class
