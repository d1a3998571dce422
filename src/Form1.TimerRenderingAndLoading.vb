' Builds each frame's vertex data, draws it with Direct3D for each display mode, and reads the
' text files that fill the world index, the three actor tables and the tile maps. Each Render
' method clears the target, begins a scene, and then for each layer refills a vertex buffer
' through a Setup routine, binds a texture and draws triangle lists. The layers go in a fixed
' order: map, sprites, the timer strip, then text. SetupTimer is shared by all four render paths.
' The loaders read a fixed number of lines set by bound constants and split them on single spaces
' into form-level arrays. LoadMap also rewrites tile codes as it reads, randomising some and
' giving water and dirt tiles edge codes from the neighbours above and to the left that it has
' already read.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.IO
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.Text

Partial Public Class Form1


    ''' <summary>
    ''' Rewrites TimerBfr with one textured quad per character of an HH:MM:SS clock, then one quad
    ''' for each boot type owned, and records the vertex count for the draw call.
    ''' </summary>
    Private Sub SetupTimer()
        Dim TimerStr As String
        Dim Number As Integer
        Dim Displacement As Single
        Dim VBArray As CustomVertex.TransformedColoredTextured()
        Dim VBPnt As Integer
        Dim I As Integer

        ' Tick is split by 60, 3600 and 216000 into seconds, minutes and hours, each wrapped to
        ' 0-59; for example Tick = 223500 gives 223500\216000 = 1, 223500\3600 = 62 Mod 60 = 2 and
        ' 223500\60 = 3725 Mod 60 = 5, so "01:02:05", always eight characters.
        TimerStr = (((Tick \ 216000) Mod 60).ToString("00") & ":" & ((Tick \ 3600) Mod 60).ToString("00") & ":" & ((Tick \ 60) Mod 60).ToString("00"))
        ' Each glyph is a 16 by 16 pixel cell, so the eight characters span x 0 to 128 along the
        ' top edge.
        Displacement = 16
        ' The locked array is written directly; the buffer must hold at least 66 vertices, which
        ' is eight glyphs plus three icons at six vertices each.
        VBArray = TimerBfr.Lock(0, LockFlags.None)

        VBPnt = 0
        For I = 0 To 7
            ' Positions 2 and 5 are the colons; their u range 0.8125 to 0.84375 equals 0.5 +
            ' 10/32, the slot just after digit 9 in the same row as the digits.
            If I = 2 Or I = 5 Then
                ' Corners go top-left, top-right, bottom-left, bottom-right; copying the third and
                ' second after them forms the second triangle (3, 2, 1), so each quad is two
                ' triangles in a triangle list.
                VBArray(VBPnt) = New CustomVertex.TransformedColoredTextured(Displacement * I, 0, 0, 1, -1, 0.8125, 0)
                VBArray(VBPnt + 1) = New CustomVertex.TransformedColoredTextured(Displacement * (I + 1), 0, 0, 1, -1, 0.84375, 0)
                VBArray(VBPnt + 2) = New CustomVertex.TransformedColoredTextured(Displacement * I, Displacement, 0, 1, -1, 0.8125, 0.03125)
                VBArray(VBPnt + 3) = New CustomVertex.TransformedColoredTextured(Displacement * (I + 1), Displacement, 0, 1, -1, 0.84375, 0.03125)
                VBArray(VBPnt + 4) = VBArray(VBPnt + 2)
                VBArray(VBPnt + 5) = VBArray(VBPnt + 1)
            Else
                ' Convert.ToInt32 on a Char gives its code point, and subtracting 48 gives the
                ' digit value; digit 2 at position 4 maps to u 0.5625 to 0.59375 and x 64 to 80.
                Number = Convert.ToInt32(TimerStr.Chars(I)) - 48
                VBArray(VBPnt) = New CustomVertex.TransformedColoredTextured(Displacement * I, 0, 0, 1, -1, 0.5 + (Number / 32), 0)
                VBArray(VBPnt + 1) = New CustomVertex.TransformedColoredTextured(Displacement * (I + 1), 0, 0, 1, -1, 0.5 + ((Number + 1) / 32), 0)
                VBArray(VBPnt + 2) = New CustomVertex.TransformedColoredTextured(Displacement * I, Displacement, 0, 1, -1, 0.5 + (Number / 32), 0.03125)
                VBArray(VBPnt + 3) = New CustomVertex.TransformedColoredTextured(Displacement * (I + 1), Displacement, 0, 1, -1, 0.5 + ((Number + 1) / 32), 0.03125)
                VBArray(VBPnt + 4) = VBArray(VBPnt + 2)
                VBArray(VBPnt + 5) = VBArray(VBPnt + 1)
            End If
            VBPnt += 6
        Next
        ' Boot icons sit at fixed spots near x 1240 to 1256, one 16-pixel row per boot type, and
        ' each row is used whether or not the others are owned. They sample 1/16 grid cells of
        ' FontTx, and each corner has its own colour value.
        If HasJumpBoots = True Then
            VBArray(VBPnt) = New CustomVertex.TransformedColoredTextured(1240, 8 * 4, 0, 1, -8323328, 10 / 16, 4 / 16)
            VBArray(VBPnt + 1) = New CustomVertex.TransformedColoredTextured(1256, 8 * 4, 0, 1, -9371904, 11 / 16, 4 / 16)
            VBArray(VBPnt + 2) = New CustomVertex.TransformedColoredTextured(1240, 12 * 4, 0, 1, -9371904, 10 / 16, 5 / 16)
            VBArray(VBPnt + 3) = New CustomVertex.TransformedColoredTextured(1256, 12 * 4, 0, 1, -10420480, 11 / 16, 5 / 16)
            VBArray(VBPnt + 4) = VBArray(VBPnt + 2)
            VBArray(VBPnt + 5) = VBArray(VBPnt + 1)
            VBPnt += 6
        End If
        If HasFlameBoots = True Then
            VBArray(VBPnt) = New CustomVertex.TransformedColoredTextured(1240, 12 * 4, 0, 1, -32768, 6 / 16, 4 / 16)
            VBArray(VBPnt + 1) = New CustomVertex.TransformedColoredTextured(1256, 12 * 4, 0, 1, -36864, 7 / 16, 4 / 16)
            VBArray(VBPnt + 2) = New CustomVertex.TransformedColoredTextured(1240, 16 * 4, 0, 1, -36864, 6 / 16, 5 / 16)
            VBArray(VBPnt + 3) = New CustomVertex.TransformedColoredTextured(1256, 16 * 4, 0, 1, -40960, 7 / 16, 5 / 16)
            VBArray(VBPnt + 4) = VBArray(VBPnt + 2)
            VBArray(VBPnt + 5) = VBArray(VBPnt + 1)
            VBPnt += 6
        End If
        If HasIceBoots = True Then
            VBArray(VBPnt) = New CustomVertex.TransformedColoredTextured(1240, 16 * 4, 0, 1, -16744193, 9 / 16, 4 / 16)
            VBArray(VBPnt + 1) = New CustomVertex.TransformedColoredTextured(1256, 16 * 4, 0, 1, -16748289, 10 / 16, 4 / 16)
            VBArray(VBPnt + 2) = New CustomVertex.TransformedColoredTextured(1240, 20 * 4, 0, 1, -16748289, 9 / 16, 5 / 16)
            VBArray(VBPnt + 3) = New CustomVertex.TransformedColoredTextured(1256, 20 * 4, 0, 1, -16752385, 10 / 16, 5 / 16)
            VBArray(VBPnt + 4) = VBArray(VBPnt + 2)
            VBArray(VBPnt + 5) = VBArray(VBPnt + 1)
            VBPnt += 6
        End If

        ' The count is 48 plus 6 per boot owned, so with two boots it is 60 and the draw call asks
        ' for 60 \ 3 = 20 triangles.
        TimerVertices = VBPnt
        TimerBfr.Unlock()
    End Sub
    ''' <summary>
    ''' Draws a normal frame on a black clear; Act is passed through to the map buffer setup.
    ''' </summary>
    Private Sub RenderRegular(ByVal Act As Integer)
        D9.Clear(ClearFlags.Target, Color.Black, 1, 0)
        D9.BeginScene()
        D9.VertexFormat = CustomVertex.TransformedColoredTextured.Format
        If HasDepth = True Then
            ' Only when HasDepth is set and DepthMark is -1 is a two-triangle backdrop from
            ' UnderBfr with CldTx drawn before the map, so the map lands over it.
            If DepthMark = -1 Then
                SetupUnderBuffer(-1)
                D9.SetTexture(0, CldTx)
                D9.SetStreamSource(0, UnderBfr, 0)
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2)

                SetupDefaultBuffer(Act)
                D9.SetTexture(0, Tx)
                D9.SetStreamSource(0, MapBfr, 0)
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, MapVertices \ 3)
            Else
                D9.SetTexture(0, Tx)
                SetupDefaultBuffer(Act)
                D9.SetStreamSource(0, MapBfr, 0)
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, MapVertices \ 3)
            End If
        Else
            SetupDefaultBuffer(Act)
            D9.SetTexture(0, Tx)
            D9.SetStreamSource(0, MapBfr, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, MapVertices \ 3)
        End If
        SetupSpriteBuffer()
        D9.SetTexture(0, SpriTx)
        D9.SetStreamSource(0, SpriteBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, SpriteVertices \ 3)
        SetupTimer()
        D9.SetTexture(0, FontTx)
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, TimerVertices \ 3)
        ' The text draw binds no texture of its own and uses FontTx, still bound from the timer
        ' pass, so any new bind placed between them changes how text looks. While TextTimer is
        ' positive a fixed CusLines * CHARACTERCOUNT * 4 triangles are drawn; otherwise text is
        ' drawn only in talking or menu modes, sized by TextVertices.
        If TextTimer > 0 Then
            D9.SetStreamSource(0, TextBfr, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, CusLines * CHARACTERCOUNT * 4)
        Else
            If Dispmode = DispModes.TalkingTime OrElse Dispmode = DispModes.MenuTime Then
                D9.SetStreamSource(0, TextBfr, 0)
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, TextVertices \ 3)
            End If
        End If
        D9.EndScene()
        D9.Present()
    End Sub
    ''' <summary>
    ''' Draws a scrolling frame on a cyan clear with fixed counts: 2542 map triangles, so MapBfr
    ''' needs at least 7626 vertices, and a single sprite quad.
    ''' </summary>
    Private Sub RenderScroll(ByVal Act As Integer)
        D9.Clear(ClearFlags.Target, Color.Cyan, 1, 0)
        D9.BeginScene()
        D9.VertexFormat = CustomVertex.TransformedColoredTextured.Format
        SetupScrollDefaultBuffer()
        D9.SetTexture(0, Tx)
        D9.SetStreamSource(0, MapBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542)
        SetupScrollSpriteBuffer()
        D9.SetTexture(0, SpriTx)
        D9.SetStreamSource(0, SpriteBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2)
        SetupTimer()
        D9.SetTexture(0, FontTx)
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, TimerVertices \ 3)
        If TextTimer > 0 Then
            D9.SetStreamSource(0, TextBfr, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, CusLines * CHARACTERCOUNT * 4)
        End If
        D9.EndScene()
        D9.Present()
    End Sub
    ''' <summary>
    ''' Same fixed map count as the scroll frame, but the sprite count comes from SpriteVertices.
    ''' </summary>
    Private Sub RenderDeath(ByVal Act As Integer)
        D9.Clear(ClearFlags.Target, Color.Cyan, 1, 0)
        D9.BeginScene()
        D9.VertexFormat = CustomVertex.TransformedColoredTextured.Format
        SetupDeathDefaultBuffer()
        D9.SetTexture(0, Tx)
        D9.SetStreamSource(0, MapBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542)
        SetupSpriteBuffer()
        D9.SetTexture(0, SpriTx)
        D9.SetStreamSource(0, SpriteBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, SpriteVertices \ 3)
        SetupTimer()
        D9.SetTexture(0, FontTx)
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, TimerVertices \ 3)
        If TextTimer > 0 Then
            D9.SetStreamSource(0, TextBfr, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, CusLines * CHARACTERCOUNT * 4)
        End If
        D9.EndScene()
        D9.Present()
    End Sub
    ''' <summary>
    ''' Menu frames skip the sprite pass and always draw the fixed-size text block, whatever
    ''' TextTimer holds.
    ''' </summary>
    Private Sub RenderMenu(ByVal Act As Integer)
        D9.Clear(ClearFlags.Target, Color.Cyan, 1, 0)
        D9.BeginScene()
        D9.VertexFormat = CustomVertex.TransformedColoredTextured.Format

        SetupDefaultBuffer(Act)
        D9.SetTexture(0, Tx)
        D9.SetStreamSource(0, MapBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542)
        SetupTimer()
        D9.SetTexture(0, FontTx)
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, TimerVertices \ 3)
        D9.SetStreamSource(0, TextBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, CusLines * CHARACTERCOUNT * 4)

        D9.EndScene()
        D9.Present()
    End Sub

    ''' <summary>
    ''' Fills WorldMapIndex with 17 columns per line, one row per line, for rows 0 to GY.
    ''' </summary>
    Private Sub LoadWorld(ByVal FN As String)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim ln As String
        Dim words() As String
        Dim SR As New StreamReader(FN)
        Do
            ln = SR.ReadLine
            ' Splitting on a single space means two adjacent spaces give an empty word, which
            ' Integer.Parse rejects.
            words = ln.Split(" "c)
            For j = 0 To 16
                ln = words(j)
                i = Integer.Parse(ln)
                WorldMapIndex(j, k) = i
            Next
            j = 0
            ' k starts at 0, so GY + 1 lines are read; a shorter file makes ReadLine return
            ' Nothing and the Split call throws.
            k += 1
        Loop Until k > GY
        SR.Close()
    End Sub
    ''' <summary>
    ''' Reads DARKSIDERMAX + 1 lines into entries 0 to DARKSIDERMAX. Word 0 of each line is skipped,
    ''' words 1-3 and 5 are parsed as integers, and only the first character of word 4 is kept.
    ''' </summary>
    Private Sub LoadDarksiders(ByVal FN As String)
        Dim i As Integer
        Dim DRwords() As String
        Dim DRln As String
        Dim DRSR As New StreamReader(FN)
        Do
            DRln = DRSR.ReadLine
            DRwords = DRln.Split(" "c)
            Darksiders(i) = New Darksider(Integer.Parse(DRwords(1)), Integer.Parse(DRwords(2)), Integer.Parse(DRwords(3)), DRwords(4).Chars(0), Integer.Parse(DRwords(5)))
            i += 1
        Loop Until i > DARKSIDERMAX
        DRSR.Close()
    End Sub
    Private Sub LoadLightsiders(ByVal FN As String)
        Dim i As Integer

        Dim LSwords() As String
        Dim LSln As String

        Dim LSSR As New StreamReader(FN)
        Dim Temp As String
        Do
            LSln = LSSR.ReadLine
            LSwords = LSln.Split(" "c)
            ' Temp runs from the first place the seventh word's text appears in the line to the
            ' end, keeping inner spaces, so "L 1 2 3 4 5 Hello there" yields "Hello there".
            Temp = LSln.Substring(LSln.IndexOf(LSwords(6)))
            Lightsiders(i) = New Lightsider(Integer.Parse(LSwords(1)), Integer.Parse(LSwords(2)), Integer.Parse(LSwords(3)), Integer.Parse(LSwords(4)), Integer.Parse(LSwords(5)), Temp)
            i += 1
        Loop Until i > LIGHTSIDERMAX
        LSSR.Close()
    End Sub
    Private Sub LoadAntipersonnel(ByVal FN As String)
        Dim i As Integer
        Dim Apwords() As String
        Dim Apln As String
        ' Encoding.Default decodes with the system ANSI code page, so characters above 127 depend
        ' on that setting.
        Dim SR As New StreamReader(FN, Encoding.Default)
        Do
            Apln = SR.ReadLine
            Apwords = Apln.Split(" "c)
            ' Only word 6 is taken as the last field, so anything after it on the line is dropped.
            Antipersonnels(i) = New Antipersonnel(Integer.Parse(Apwords(1)), Integer.Parse(Apwords(2)), Integer.Parse(Apwords(3)), Integer.Parse(Apwords(4)), Apwords(5).Chars(0), Apwords(6))
            i += 1
        Loop Until i > ENEMIESMAX
        SR.Close()
    End Sub
    Private Sub LoadMap(ByVal FN As String, ByVal MI As Integer)
        Dim SR As New StreamReader(FN, Encoding.Default)
        Dim I As Integer
        Dim ln As String
        Dim char1 As Char
        Dim char2 As Integer
        Dim XT As Integer
        Dim YT As Integer
        Do
            ln = SR.ReadLine
            Do
                char1 = ln.Chars(I)
                If char1 = "?"c OrElse char1 = "!"c Then
                    char2 = ln.IndexOf("@"c, I)
                    char2 -= I
                    Map(XT, YT, MI) = ln.Substring(I, char2)
                    ' Asc maps through the ANSI code page, so code 140 here and the codes below
                    ' depend on how the file was decoded.
                    If Asc(Map(XT, YT, MI).Chars(1)) = 140 Then
                        Map(XT, YT, MI) = Map(XT, YT, MI).Chars(0) & "·" & Map(XT, YT, MI).Substring(2)
                    End If
                    XT += 1
                    I += 1 + char2
                ElseIf char1 = "$"c OrElse char1 = ChrW(21) OrElse char1 = "³" Then
                    Map(XT, YT, MI) = ln.Substring(I, 2)
                    XT += 1
                    I += 2
                Else
                    If char1 = "0" Then
                        ' RNG.Next(24) returns 0 to 23, so a plain 0 becomes 6 or 7 with 1/24
                        ' chance each, 2 with 9/24, 8 with 7/24, and stays 0 with 6/24.
                        char2 = RNG.Next(24)
                        If char2 = 0 Then
                            Map(XT, YT, MI) = "6"
                            char1 = "6"c
                        ElseIf char2 = 1 Then
                            Map(XT, YT, MI) = "7"
                            char1 = "7"c
                        ElseIf char2 <= 10 Then
                            Map(XT, YT, MI) = "2"
                            char1 = "2"c
                        ElseIf char2 <= 17 Then
                            Map(XT, YT, MI) = "8"
                            char1 = "8"c
                        Else
                            Map(XT, YT, MI) = "0"
                            char1 = "0"c
                        End If
                    ElseIf Asc(char1) = 147 Then
                        Map(XT, YT, MI) = "µ"
                        char1 = "µ"c
                    ElseIf Asc(char1) = 148 Then
                        Map(XT, YT, MI) = "¶"
                        char1 = "¶"c
                    ElseIf Asc(char1) = 140 Then
                        Map(XT, YT, MI) = "·"
                        char1 = "·"c
                    ElseIf Asc(char1) = 156 Then
                        Map(XT, YT, MI) = "¸"
                        char1 = "¸"c
                    ElseIf char1 = ";"c Then
                        ' In a vertical run of ; cells, the first stays ; and every cell below it
                        ' becomes {; a run that starts in row 0 is { throughout.
                        If YT = 0 Then
                            char1 = "{"c
                        ElseIf Map(XT, YT - 1, MI) = "{" Then
                            char1 = "{"c
                        ElseIf Map(XT, YT - 1, MI) = ";" Then
                            char1 = "{"c
                        End If
                    End If

                    ' Edge coding covers only cells with a cell above and to the left; row 0 and
                    ' column 0 are stored unchanged. Each pair is checked once, when its lower or
                    ' right cell is read, so the already-stored neighbour gets its bit then.
                    If XT > 0 AndAlso YT > 0 Then
                        If PlainWaters.IndexOf(Map(XT, YT - 1, MI).Chars(0)) >= 0 Then
                            If AquaBasedChars.IndexOf(char1) < 0 Then
                                ' Water codes are 241 plus a 4-bit mask: 1 means above differs, 2
                                ' left, 4 below and 8 right. For example, 241 above a non-water
                                ' cell becomes (0 Or 4) + 241 = 245; a full mask of 256 wraps back
                                ' to 241.
                                char2 = (Asc(Map(XT, YT - 1, MI)) - 241 Or 4) + 241
                                If char2 = 256 Then char2 = 241
                                Map(XT, YT - 1, MI) = ChrW(char2)
                            End If
                        ElseIf PlainWaters.IndexOf(char1) >= 0 AndAlso AquaBasedChars.IndexOf(Map(XT, YT - 1, MI).Chars(0)) < 0 Then
                            char1 = Chr((Asc(char1) - 241 Or 1) + 241)
                        End If
                        If PlainWaters.IndexOf(Map(XT - 1, YT, MI).Chars(0)) >= 0 Then
                            If AquaBasedChars.IndexOf(char1) < 0 Then
                                char2 = (Asc(Map(XT - 1, YT, MI)) - 241 Or 8) + 241
                                If char2 = 256 Then char2 = 241
                                Map(XT - 1, YT, MI) = ChrW(char2)
                            End If
                        ElseIf PlainWaters.IndexOf(char1) >= 0 AndAlso AquaBasedChars.IndexOf(Map(XT - 1, YT, MI).Chars(0)) < 0 Then
                            char1 = Chr((Asc(char1) - 241 Or 2) + 241)
                        End If
                        ' Dirt uses the same bits with base 226, and a full mask of 241 wraps to
                        ' 226. Here the neighbour only has to be outside DirtyChars, not outside a
                        ' separate set as with water.
                        If DirtyChars.IndexOf(Map(XT, YT - 1, MI).Chars(0)) >= 0 Then
                            If DirtyChars.IndexOf(char1) < 0 Then
                                char2 = (Asc(Map(XT, YT - 1, MI)) - 226 Or 4) + 226
                                If char2 = 241 Then char2 = 226
                                Map(XT, YT - 1, MI) = ChrW(char2)
                            End If
                        ElseIf DirtyChars.IndexOf(char1) >= 0 AndAlso DirtyChars.IndexOf(Map(XT, YT - 1, MI).Chars(0)) < 0 Then
                            char1 = Chr((Asc(char1) - 226 Or 1) + 226)
                        End If
                        If DirtyChars.IndexOf(Map(XT - 1, YT, MI).Chars(0)) >= 0 Then
                            If DirtyChars.IndexOf(char1) < 0 Then
                                char2 = (Asc(Map(XT - 1, YT, MI)) - 226 Or 8) + 226
                                If char2 = 241 Then char2 = 226
                                Map(XT - 1, YT, MI) = ChrW(char2)
                            End If
                        ElseIf DirtyChars.IndexOf(char1) >= 0 AndAlso DirtyChars.IndexOf(Map(XT - 1, YT, MI).Chars(0)) < 0 Then
                            char1 = Chr((Asc(char1) - 226 Or 2) + 226)
                        End If
                        ' char1 carries any substitution and edge bits made above, so it is stored
                        ' only after the neighbour checks.
                        Map(XT, YT, MI) = char1
                    Else
                        Map(XT, YT, MI) = char1
                    End If
                    XT += 1
                    I += 1
                End If
            Loop Until XT > MX
            XT = 0
            I = 0
            YT += 1
        Loop Until YT > MY
        SR.Close()
    End Sub
End Class
