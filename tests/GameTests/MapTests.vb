''' <summary>
''' Checks LoadMap on a file written by Game.MapFile into map slot 5, covering cells that span
''' several characters and the way the loader replaces some cells with edge tiles that depend on
''' their neighbours.
''' </summary>
Public Class MapTests
  <Fact>
  Public Sub TheLoaderReadsLongCellsAndEdgesWaterAndDirt()
    Using G = Game.Loaded()
      ' '?' and '!' cells run to '@', while '$' and character 21 take two characters, so row 0
      ' holds five cells. The last of them, Œ, is stored as ·.
      G.Run("LoadMap", Game.MapFile("?Hello@$0" & ChrW(21) & "Z!0Bomb@Œ", "00000;", "00000;", "000ññ000ââ"), 5)
      Assert.Equal("?Hello", G.Cell(0, 0, 5))
      Assert.Equal("$0", G.Cell(1, 0, 5))
      Assert.Equal(ChrW(21) & "Z", G.Cell(2, 0, 5))
      Assert.Equal("!0Bomb", G.Cell(3, 0, 5))
      Assert.Equal("·", G.Cell(4, 0, 5))
      Assert.Equal(";", G.Cell(5, 1, 5))
      Assert.Equal("{", G.Cell(5, 2, 5))
      Assert.Equal("ø", G.Cell(3, 3, 5))
      Assert.Equal("þ", G.Cell(4, 3, 5))
      Assert.Equal("é", G.Cell(8, 3, 5))
      Assert.Equal("ï", G.Cell(9, 3, 5))
    End Using
  End Sub
End Class
