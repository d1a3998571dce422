Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.IO
Imports Microsoft.DirectX.DirectSound
Imports System.Media
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.ComponentModel

Partial Public Class Form1

#Region "small add-on methods"
#Region "ReloadMap"
    'this submethod is not dynamic with rooms
    Private Sub ReloadMap(ByVal FN As String, ByVal MI As Integer)
        ' Encoding.Default is the system ANSI code page, and the Asc codes compared below depend
        ' on it.
        Dim fin As New IO.StreamReader(FN, System.Text.Encoding.Default) 'initizalize file access
        Dim line As String 'current line from file
        Dim count As Integer 'random roll used for spawning
        Dim Char_Array As Char 'current character read from the line
        Dim X As Integer 'our little walker moving the map up...
        Dim Y As Integer 'our little walker moving the map across...
        Dim xsy As Integer 'the row of the map being filled.
        Dim SearchCounter As Integer
        Dim SearchOverRide As Boolean 'if true, will not move any of the characters in a comment.
        Do
            line = fin.ReadLine 'read one line from the file
            Do
                SearchOverRide = False 'assume it's not to be overridden.
                Char_Array = line.Chars(X) 'read one char from the line
                If Char_Array = "/"c OrElse Char_Array = "!"c OrElse Char_Array = "("c OrElse Char_Array = "*"c OrElse Char_Array = ")"c OrElse Char_Array = ChrW(18) OrElse Char_Array = ChrW(19) OrElse Char_Array = ChrW(21) Then 'if it's one of these special chars
                    ' These cells are never written, but the cursor still moves one cell, so the
                    ' map keeps its previous value there. "!" and ChrW(21) still consume their
                    ' whole token.
                    SearchOverRide = True 'don't search for the Z-Order char on the end, because it ain't there.
                End If
                If Char_Array = "?"c OrElse Char_Array = "!"c Then
                    ' An "@" must follow on the same line. The text from "?" up to it fills one
                    ' cell, and the "@" is consumed too: "?ab@" uses four chars and stores "?ab".
                    SearchCounter = line.IndexOf("@"c, X)
                    SearchCounter -= X
                    If SearchOverRide = False Then
                        Map(Y, xsy, MI) = line.Substring(X, SearchCounter)
                        ' A second char with code 140 gets the same wash swap as the single-char
                        ' case below. This needs at least one char between "?" and "@".
                        If Asc(Map(Y, xsy, MI).Chars(1)) = 140 Then Map(Y, xsy, MI) = Map(Y, xsy, MI).Chars(0) & "·" & Map(Y, xsy, MI).Substring(2)
                    End If
                    Y += 1
                    X += 1 + SearchCounter
                ElseIf Char_Array = "$"c OrElse Char_Array = ChrW(21) Then
                    If SearchOverRide = False Then
                        Map(Y, xsy, MI) = line.Substring(X, 2)
                    End If
                    Y += 1
                    X += 2
                ElseIf Char_Array = "³"c Then
                    If SearchOverRide = False Then
                        Map(Y, xsy, MI) = line.Substring(X, 2)
                    End If
                    Y += 1
                    X += 2 'push this square over, since each die is represented by a two-char string.
                Else
                    If SearchOverRide = False Then
                        If Char_Array = "0"c Then 'is it a 0?
                            ' Next(24) gives 0 to 23. A 0 gives walker "6" and a 1 gives walker
                            ' "7" (1/24 each). 2 up to 10 gives a car (9/24), up to 17
                            ' a cabbage (7/24), and 18 to 23 stay "0" (6/24).
                            count = RNG.Next(24) '24, so that each walker has a 1/24 chance.
                            If count = 0 Then
                                Map(Y, xsy, MI) = "6"
                                Char_Array = "6"c
                            ElseIf count = 1 Then
                                Map(Y, xsy, MI) = "7"
                                Char_Array = "7"c
                            ElseIf count <= 10 Then
                                Map(Y, xsy, MI) = "2"
                                Char_Array = "2"c
                            ElseIf count <= 17 Then
                                Map(Y, xsy, MI) = "8" 'cabbage
                                Char_Array = "8"c
                            Else
                                Map(Y, xsy, MI) = "0"
                                Char_Array = "0"c 'if ever I forget to define something here, it simply spawns a 0.
                            End If
                        Else
                            Select Case Asc(Char_Array)
                                Case 147 'trains
                                    Map(Y, xsy, MI) = "µ"
                                    Char_Array = "µ"c
                                Case 148 'trains
                                    Map(Y, xsy, MI) = "¶"
                                    Char_Array = "¶"c
                                Case 140 'wash
                                    Map(Y, xsy, MI) = "·"
                                    Char_Array = "·"c
                                Case 156 'dirt
                                    Map(Y, xsy, MI) = "¸"
                                    Char_Array = "¸"c
                                ' A ";" becomes "{" on the first row, or when the cell above is
                                ' ";" or "{". Otherwise it stays ";", so a vertical run starting
                                ' below row 0 keeps ";" only at its top.
                                Case 59 'we need a bridge!
                                    If xsy = 0 Then
                                        Char_Array = "{"c
                                    ElseIf Map(Y, xsy - 1, MI) = "{" Then
                                        Char_Array = "{"c
                                    ElseIf Map(Y, xsy - 1, MI) = ";" Then
                                        Char_Array = "{"c
                                    End If
                            End Select
                        End If
                        'auto-insert water bordering
                        If Y > 0 AndAlso xsy > 0 Then
                            Dim TEMPer As Integer
                            'we have two confliction situatuions here.  The assumption here is that after any 1x1 area of water-borders, the LandBorders will automatically design themselves.
                            If PlainWaters.IndexOf(Map(Y, xsy - 1, MI).Chars(0)) >= 0 Then 'if Terrain Y-1 is plain water
                                ' AquaBasedChars is wider than PlainWaters, so its extra chars
                                ' count as water, not land.
                                If AquaBasedChars.IndexOf(Char_Array) < 0 Then 'it's land
                                    ' Plain waters run from code 241 to 255, so the offset from
                                    ' 241 holds four border bits: 1 means land above, 2 land left,
                                    ' 4 land below and 8 land right. Bits 4 and 8 are set on the
                                    ' earlier tile when the later neighbour arrives, because that
                                    ' neighbour is not read until then.
                                    TEMPer = Asc(Map(Y, xsy - 1, MI)) - 241 Or 4 'feed it into OR statement
                                    TEMPer += 241 'reset it to beginning to avoid conflict with other designs.
                                    ' An offset of 15 would give code 256, past the last plain
                                    ' water char, so it folds back to plain 241. For example, 11
                                    ' Or 4 = 15, which gives 256 and then 241.
                                    If TEMPer = 256 Then TEMPer = 241 'here's where a lot of problems come up, solved by reseting it.
                                    Map(Y, xsy - 1, MI) = ChrW(TEMPer)
                                End If
                            ElseIf PlainWaters.IndexOf(Char_Array) >= 0 Then 'if this Terrain is plain water
                                If AquaBasedChars.IndexOf(Map(Y, xsy - 1, MI).Chars(0)) < 0 Then 'if Terrain Y-1 is land
                                    ' This tile is still only in Char_Array and is written once,
                                    ' after all four checks. Each later check therefore sees the
                                    ' bits set earlier.
                                    Char_Array = Chr(((Asc(Char_Array) - 241) Or 1) + 241) 'start with Beginning, OR is for setting useless bit (1) -> True
                                End If
                            End If
                            If PlainWaters.IndexOf(Map(Y - 1, xsy, MI).Chars(0)) >= 0 Then 'if Terrain X-1 is plain water
                                If AquaBasedChars.IndexOf(Char_Array) < 0 Then 'it's land
                                    TEMPer = Asc(Map(Y - 1, xsy, MI)) - 241 Or 8 'feed it into OR statement
                                    TEMPer += 241 'reset it to beginning to avoid conflict with other designs.
                                    If TEMPer = 256 Then TEMPer = 241 'here's where a lot of problems come up, solved by reseting it.
                                    Map(Y - 1, xsy, MI) = ChrW(TEMPer)
                                End If
                            ElseIf PlainWaters.IndexOf(Char_Array) >= 0 Then 'if this Terrain is plain water
                                If AquaBasedChars.IndexOf(Map(Y - 1, xsy, MI).Chars(0)) < 0 Then 'if Terrain X-1 is land
                                    Char_Array = Chr(((Asc(Char_Array) - 241) Or 2) + 241) 'start with Beginning, OR is for setting useless bit (2) -> True
                                End If
                            End If
                            'also do this for DirtyLand, I mean, if you happen to use it.
                            If DirtyChars.IndexOf(Map(Y, xsy - 1, MI).Chars(0)) >= 0 Then 'if Terrain Y-1 is Dirtybased
                                If DirtyChars.IndexOf(Char_Array) < 0 Then 'it's land
                                    TEMPer = Asc(Map(Y, xsy - 1, MI)) - 226 Or 4 'feed it into OR statement
                                    TEMPer += 226 'reset it to beginning to avoid conflict with other designs.
                                    ' Dirt uses the same scheme at codes 226 to 240. An offset of
                                    ' 15 gives 241 and folds back to plain 226.
                                    If TEMPer = 241 Then TEMPer = 226 'here's where a lot of problems come up, solved by reseting it.
                                    Map(Y, xsy - 1, MI) = ChrW(TEMPer)
                                End If
                            ElseIf DirtyChars.IndexOf(Char_Array) >= 0 Then 'if this Terrain is Dirtybased
                                If DirtyChars.IndexOf(Map(Y, xsy - 1, MI).Chars(0)) < 0 Then 'if Terrain Y-1 is land
                                    Char_Array = Chr(((Asc(Char_Array) - 226) Or 1) + 226) 'start with Beginning, OR is for setting useless bit (1) -> True
                                End If
                            End If
                            If DirtyChars.IndexOf(Map(Y - 1, xsy, MI).Chars(0)) >= 0 Then 'if Terrain X-1 is Dirtybased
                                If DirtyChars.IndexOf(Char_Array) < 0 Then 'it's land
                                    TEMPer = Asc(Map(Y - 1, xsy, MI)) - 226 Or 8 'feed it into OR statement
                                    TEMPer += 226 'reset it to beginning to avoid conflict with other designs.
                                    If TEMPer = 241 Then TEMPer = 226 'here's where a lot of problems come up, solved by reseting it.
                                    Map(Y - 1, xsy, MI) = ChrW(TEMPer)
                                End If
                            ElseIf DirtyChars.IndexOf(Char_Array) >= 0 Then 'if this Terrain is Dirtybased
                                If DirtyChars.IndexOf(Map(Y - 1, xsy, MI).Chars(0)) < 0 Then 'if Terrain X-1 is land
                                    Char_Array = Chr(((Asc(Char_Array) - 226) Or 2) + 226) 'start with Beginning, OR is for setting useless bit (2) -> True
                                End If
                            End If
                            ' Substituted chars, such as spawned walkers and "{", are what the
                            ' border checks above have tested.
                            Map(Y, xsy, MI) = Char_Array
                        Else
                            Map(Y, xsy, MI) = Char_Array 'add the char to the map
                        End If
                    End If
                    Y += 1 'get read to read another character
                    X += 1 'push the X down since we read-moved one.
                End If
            Loop Until Y > MX 'very important functional change.
            Y = 0
            X = 0 'reset line reader.
            xsy += 1 'add one line to the array.
        Loop Until xsy > MY
        fin.Close() 'don't forget to close the FileStream, else bad things happen...
    End Sub
#End Region
#End Region

End Class
