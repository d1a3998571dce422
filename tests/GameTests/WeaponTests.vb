''' <summary>
''' Works weapons and tools through key presses and direct routine calls on the loaded game:
''' changing and firing a weapon, bullets changing tiles, the bomb countdown, jetpack and motorbike
''' fuel, and shots between darksiders, antipersonnels and the player.
''' </summary>
Public Class WeaponTests
  <Fact>
  Public Sub AWeaponIsChangedFiredAndItsBulletsDestroyed()
    Using G = Game.Loaded()
      G("HasShockWave") = True : G("SDir") = 2
      G.Press(Keys.Q)
      Assert.Equal(1, G("WeaponCycler"))
      Assert.Equal("Shockwave equipped.", CType(G("CusText"), String())(0))
      G.Press(Keys.Space)
      Dim B() As Form1.Bullet = G("Bullets")
      Assert.True(B(0).Activated)
      Assert.Equal(Form1.BulletElement.Shockwave, B(0).Element)
      ' SDir 2, set above, makes the bullet fly East.
      Assert.Equal(Form1.Direction.East, B(0).Drxn)
      G.Press(Keys.E)
      ' B is the game's own array, so the effect of E shows without reading Bullets again.
      Assert.False(B(0).Activated)
    End Using
  End Sub

  <Fact>
  Public Sub BulletsChangeTilesByTheirElement()
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      Dim B() As Form1.Bullet = G("Bullets")
      M(40, 58, 0) = "^" : M(41, 50, 0) = "^"
      B(0) = New Form1.Bullet(812, 1160, 100, Form1.Direction.West, Form1.BulletElement.Extinguisher, True)
      B(1) = New Form1.Bullet(832, 1000, 100, Form1.Direction.West, Form1.BulletElement.FreezeBeam, True)
      G.Run("BulletMovement")
      Assert.Equal("%", G.Cell(40, 58))
      Assert.False(B(0).Activated)
      Assert.Equal("ñ", G.Cell(41, 50))
      ' Each bullet hits the ^ in its row: the extinguisher turns it to % and is used up, while
      ' the freeze beam turns it to ñ.
      Assert.Equal(1250, G("EventIndicator"))
    End Using
  End Sub

  <Fact>
  Public Sub ABombBlastsTheTilesAroundTheJetpackAndMotorbikeTakeFuel()
    Using G = Game.Loaded()
      G("Bombs") = 1 : G("Jetpacks") = 1 : G("Motorwheels") = 1
      G.Press(Keys.B)
      Assert.Equal(240, G("BombCountdown"))
      ' 240 Movement calls run the countdown out, which spends the bomb and changes the tiles
      ' around the player.
      For I = 1 To 240 : G.Run("Movement") : Next
      Assert.Equal(0, G("Bombs"))
      Assert.Equal("â", G.Cell(48, 58))
      Assert.Equal("î", G.Cell(49, 59))
      G.Press(Keys.J)
      Assert.Equal(240, G("JetFuel"))
      Assert.Equal(0, G("Jetpacks"))
      G.Press(Keys.M)
      Assert.Equal(240, G("MotorFuel"))
      G("GoRight") = True : G("JetFuel") = 0
      G.Run("Movement")
      ' With jet fuel at 0, the motorbike carries one rightward step to X 972.
      Assert.Equal(972, CType(G("Self"), Point).X)
    End Using
  End Sub

  <Fact>
  Public Sub ADarksidersShotKillsThePlayerAndAShotKillsAnAntipersonnel()
    Using G = Game.Loaded()
      Dim D() As Form1.Darksider = G("Darksiders")
      Dim A() As Form1.Antipersonnel = G("Antipersonnels")
      Dim B() As Form1.Bullet = G("Bullets")
      D(0) = New Form1.Darksider(30, 58, 0, "S"c, 0)
      A(0) = New Form1.Antipersonnel(60, 58, 0, 1, "X"c, "!0Pass")
      G.Run("MapApplyProperties")
      G("Tick") = 0 : G.Run("HandleDarkside")
      ' After the calls at Tick 0 and 71, the darksider's shot sits in bullet slot 3.
      G("Tick") = 71 : G.Run("HandleDarkside")
      Assert.True(B(3).Activated)
      Assert.Equal(Form1.Direction.East, B(3).Drxn)
      B(0) = New Form1.Bullet(1160, 1160, 100, Form1.Direction.East, Form1.BulletElement.Shockwave, True)
      For I = 1 To 60 : G.Run("BulletMovement") : Next
      Assert.Equal(Form1.DispModes.Death, G("Dispmode"))
      Assert.False(A(0).Activated)
      ' Sixty steps let both shots land: the darksider's shot brings Death, and the shockwave
      ' deactivates the antipersonnel while its tile keeps its text.
      Assert.Equal("!0Pass", G.Cell(60, 58))
    End Using
  End Sub
End Class
