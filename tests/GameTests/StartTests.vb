''' <summary>
''' Starts the game on its shipped data through Game.Play and checks both ways the loop can end:
''' Escape on the continue screen, and closing the form. In each case the form is disposed by the
''' time Play returns.
''' </summary>
Public Class StartTests
  <Fact>
  Public Sub StartsOnTheShippedDataShowsTheMenuAndQuitsOnEscape()
    ' The save files are deleted first, so the later check proves that starting the game wrote
    ' them.
    For I As Integer = 1 To 4 : File.Delete(Path.Combine(Game.Dir, "S" & I & ".qls")) : Next
    Dim Frames As Integer
    Dim G = Game.Play(Function(P)
                        ' Only a mapped window takes the keyboard: X itself is asked whether it is viewable,
                        ' each frame until it is, as X maps it in its own time, for five seconds at the most.
                        Dim Info As New Diagnostics.ProcessStartInfo("xwininfo", "-id " & P.Form.Handle.ToString) With {.UseShellExecute = False, .RedirectStandardOutput = True}
                        If Diagnostics.Process.Start(Info).StandardOutput.ReadToEnd.Contains("IsViewable") Then Return True
                        Frames += 1
                        ' The count of 300 frames is where the five seconds run out.
                        Assert.True(Frames < 300, "The window is never mapped")
                        Return False
                      End Function,
                      Function(P)
                        Assert.Equal(Form1.DispModes.MainMenu, P("Dispmode"))
                        Assert.True(CBool(P("Running")))
                        For I As Integer = 1 To 4 : Assert.True(File.Exists(Path.Combine(Game.Dir, "S" & I & ".qls"))) : Next
                        ' Down then Enter picks the second menu entry, which opens the continue
                        ' screen.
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
                        ' This returns True only once Running has dropped, so it is called again
                        ' on later frames until closing the form has stopped the loop.
                        Return Not CBool(P("Running"))
                      End Function)
    Assert.True(G.Form.IsDisposed)
  End Sub
End Class
