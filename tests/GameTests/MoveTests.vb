Public Class MoveTests
  <Fact>
  Public Sub ACurrentTileCarriesThePlayerAndAHoleFacesHimByDirection()
    Using G = Game.Loaded()
      Dim M(,,) As String = G("Map")
      For X = 47 To 49 : For Y = 57 To 59 : M(X, Y, 0) = ChrW(28) : Next : Next
      G.Run("Movement")
      Assert.Equal(956, CType(G("Self"), Point).X)
      G("Self") = New Point(964, 1160)
      G.Run("HoleHandling")
      Assert.Equal(CInt(Form1.Direction.West), G("SDir"))
      Assert.Equal(Form1.DispModes.Death, G("Dispmode"))
    End Using
  End Sub
End Class
