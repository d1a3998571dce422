Public Class StartTests
  <Fact>
  Public Sub StartsOnTheShippedDataShowsTheMenuAndQuitsOnEscape()
    For I As Integer = 1 To 4 : File.Delete(Path.Combine(Game.Dir, "S" & I & ".qls")) : Next
    Dim G = Game.Play(Function(P)
                        Assert.Equal(Form1.DispModes.MainMenu, P("Dispmode"))
                        Assert.True(CBool(P("Running")))
                        ' Only a mapped window takes the keyboard: X itself is asked whether it is viewable.
                        Dim Info As New Diagnostics.ProcessStartInfo("xwininfo", "-id " & P.Form.Handle.ToString) With {.UseShellExecute = False, .RedirectStandardOutput = True}
                        Assert.Contains("IsViewable", Diagnostics.Process.Start(Info).StandardOutput.ReadToEnd)
                        For I As Integer = 1 To 4 : Assert.True(File.Exists(Path.Combine(Game.Dir, "S" & I & ".qls"))) : Next
                        P.Press(Keys.Down) : P.Press(Keys.Enter)
                        Assert.Equal(Form1.DispModes.ContinueScreen, P("Dispmode"))
                        P.KeyDown(Keys.Escape)
                        Assert.False(CBool(P("Running")))
                        Return True
                      End Function)
    Assert.True(G.Form.IsDisposed)
  End Sub

  <Fact>
  Public Sub ClosingTheWindowEndsTheLoop()
    Dim G = Game.Play(Function(P)
                        P.Form.Close()
                        Return Not CBool(P("Running"))
                      End Function)
    Assert.True(G.Form.IsDisposed)
  End Sub
End Class
