Public Class StartTests
  <Fact>
  Public Sub StartsOnTheShippedDataShowsTheMenuAndQuitsOnEscape()
    For I As Integer = 1 To 4 : File.Delete(Path.Combine(Game.Dir, "S" & I & ".qls")) : Next
    Dim G As New Game
    Dim Seen As New List(Of String)
    Dim T As New Timer With {.Interval = 50}
    AddHandler T.Tick, Sub()
                         T.Stop()
                         Seen.Add(G("Dispmode").ToString & " " & CStr(G("Running")))
                         For I As Integer = 1 To 4
                           If File.Exists(Path.Combine(Game.Dir, "S" & I & ".qls")) Then Seen.Add("S" & I)
                         Next
                         G.Press(Keys.Down) : G.Press(Keys.Enter)
                         Seen.Add(G("Dispmode").ToString)
                         G.KeyDown(Keys.Escape)
                       End Sub
    T.Start()
    Application.Run(G.Form)
    Assert.Equal({"MainMenu True", "S1", "S2", "S3", "S4", "ContinueScreen"}, Seen)
    Assert.False(CBool(G("Running")))
    Assert.True(G.Form.IsDisposed)
  End Sub
End Class
