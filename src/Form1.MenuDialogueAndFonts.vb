' Builds screen-space text geometry for the menu panel, the dialogue box and full-screen text by
' writing quads straight into the shared vertex buffer TextBfr. Each routine locks TextBfr, fills
' it with pre-transformed, coloured, textured vertices, and unlocks it. Every glyph is two
' triangles (six vertices) whose texture coordinates pick a cell from a 16 by 16 glyph grid by
' character code. SetupMenu and SetupDialogue first place a background quad taken from the lower
' half of the same texture and record the vertex count in TextVertices. SetupFonts lays out
' CusText lines at fixed 540-vertex strides and tints them by Dispmode. All three read CusText, so
' it must be filled before they run.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.Threading
Imports System.Drawing.Imaging


Partial Public Class Form1

    ''' <summary>
    ''' Lays out the menu panel in a fixed order: a background quad, then CusText(0) and CusText(1)
    ''' on the first two rows, then CusText(3) through CusText(CusLines) from the fourth row down,
    ''' then a cursor glyph. CusText(2) is not drawn here, so the row at y 736 stays empty.
    ''' </summary>
    Private Sub SetupMenu()

        ' variables for locking vertexbuffer
        Dim pData As Array
        ' variables for making font/menu/boxes
        Dim textline, textchar, depth, breadth, verts As Integer
        ' variables for text size
        Dim fac As Single = 16.0F * 1
        Dim facy As Single = 16.0F * 1
        ' tx and ty are one cell of the 16 by 16 glyph grid, 1/16 of the texture in each
        ' direction. fac and facy give each glyph a 16 by 16 pixel cell on screen.
        Dim ty As Single = 0.0625F
        Dim tx As Single = 0.0625F

        ' Writes go straight into the locked buffer and take effect only once the Unlock at the
        ' end runs.
        pData = TextBfr.Lock(0, LockFlags.None)
        Dim Data() As CustomVertex.TransformedColoredTextured = pData

        ' Background quad spans x 0 to 1280 and y 688 to 960, sampling the bottom half of the
        ' texture (v from 0.5 to 1). The z is 40 and rhw is 1 because the vertices are already in
        ' screen pixels.
        Data(0) = New CustomVertex.TransformedColoredTextured(0, 16 * 43, 40.0F, 1, &HFFFFFFFF, 0, 1 / 2) ' left top
        Data(1) = New CustomVertex.TransformedColoredTextured(16 * 80, 16 * 43, 40.0F, 1, &HFFFFFFFF, 1, 1 / 2) ' right top
        Data(2) = New CustomVertex.TransformedColoredTextured(0, 16 * 60, 40.0F, 1, &HFFFFFFFF, 0, 1) ' left bottom
        Data(3) = New CustomVertex.TransformedColoredTextured(16 * 80, 16 * 60, 40.0F, 1, &HFFFFFFFF, 1, 1) ' right bottom
        ' Vertices 0 to 2 form the first triangle (top-left, top-right, bottom-left). Repeating
        ' bottom-left and top-right after bottom-right closes the second triangle, and every glyph
        ' quad below follows the same order.
        Data(4) = Data(2)
        Data(5) = Data(1)
        ' verts counts the filled slots and is also the next index to write.
        verts = 6

        ' An empty line gives Math.Min(CHARACTERCOUNT - 1, -1) = -1, so the loop body never runs. Longer lines are
        ' cut at 90 characters.
        For i As Integer = 0 To Math.Min(CHARACTERCOUNT - 1, CusText(0).Length - 1) Step 1
            ' A character code maps to a grid cell with row = code \ 16 and column = code Mod 16.
            ' For 'A' (65) that is row 4, column 1, so u runs 0.0625 to 0.125 and v runs 0.25 to
            ' 0.3125.
            textchar = Convert.ToInt32(CusText(0)(i))
            depth = textchar \ 16
            breadth = textchar Mod 16
            ' Glyphs start 16 pixels in from the left, leaving that margin for the cursor. Corner
            ' colours fade from white at top-left through light grey to darker grey at
            ' bottom-right, which shades each letter.
            Data(verts) = New CustomVertex.TransformedColoredTextured(fac * i + 16, 44 * 16, 40.0F, 1, &HFFFFFFFF, breadth / 16, depth / 16)
            Data(verts + 1) = New CustomVertex.TransformedColoredTextured(fac * (i + 1) + 16, 44 * 16, 40.0F, 1, &HFFDDDDDD, breadth / 16 + tx, depth / 16)
            Data(verts + 2) = New CustomVertex.TransformedColoredTextured(fac * i + 16, facy + 44 * 16, 40.0F, 1, &HFFDDDDDD, breadth / 16, depth / 16 + ty)
            Data(verts + 3) = New CustomVertex.TransformedColoredTextured(fac * (i + 1) + 16, facy + 44 * 16, 40.0F, 1, &HFF888888, breadth / 16 + tx, depth / 16 + ty)
            Data(verts + 4) = Data(verts + 2)
            Data(verts + 5) = Data(verts + 1)
            verts += 6
        Next i

        ' The second header line uses the same layout one row lower, at y 720.
        For i As Integer = 0 To Math.Min(CHARACTERCOUNT - 1, CusText(1).Length - 1) Step 1
            textchar = Convert.ToInt32(CusText(1)(i))
            depth = textchar \ 16
            breadth = textchar Mod 16
            Data(verts) = New CustomVertex.TransformedColoredTextured(fac * i + 16, 45 * 16, 40.0F, 1, &HFFFFFFFF, breadth / 16, depth / 16)
            Data(verts + 1) = New CustomVertex.TransformedColoredTextured(fac * (i + 1) + 16, 45 * 16, 40.0F, 1, &HFFDDDDDD, breadth / 16 + tx, depth / 16)
            Data(verts + 2) = New CustomVertex.TransformedColoredTextured(fac * i + 16, facy + 45 * 16, 40.0F, 1, &HFFDDDDDD, breadth / 16, depth / 16 + ty)
            Data(verts + 3) = New CustomVertex.TransformedColoredTextured(fac * (i + 1) + 16, facy + 45 * 16, 40.0F, 1, &HFF888888, breadth / 16 + tx, depth / 16 + ty)
            Data(verts + 4) = Data(verts + 2)
            Data(verts + 5) = Data(verts + 1)
            verts += 6
        Next i

        For textline = 3 To CusLines Step 1
            For i As Integer = 0 To Math.Min(CHARACTERCOUNT - 1, CusText(textline).Length - 1) Step 1
                textchar = Convert.ToInt32(CusText(textline)(i))
                depth = textchar \ 16
                breadth = textchar Mod 16
                Data(verts) = New CustomVertex.TransformedColoredTextured(fac * i + 16, facy * textline + 44 * 16, 40.0F, 1, &HFFFFFFFF, breadth / 16, depth / 16)
                Data(verts + 1) = New CustomVertex.TransformedColoredTextured(fac * (i + 1) + 16, facy * textline + 44 * 16, 40.0F, 1, &HFFDDDDDD, breadth / 16 + tx, depth / 16)
                Data(verts + 2) = New CustomVertex.TransformedColoredTextured(fac * i + 16, facy * (textline + 1) + 44 * 16, 40.0F, 1, &HFFDDDDDD, breadth / 16, depth / 16 + ty)
                Data(verts + 3) = New CustomVertex.TransformedColoredTextured(fac * (i + 1) + 16, facy * (textline + 1) + 44 * 16, 40.0F, 1, &HFF888888, breadth / 16 + tx, depth / 16 + ty)
                Data(verts + 4) = Data(verts + 2)
                Data(verts + 5) = Data(verts + 1)
                verts += 6
            Next i

        Next textline

        ' Cursor quad sits in the left 16-pixel margin and is textured with the grid cell at row
        ' 4, column 0. Its top is 752 + 16 * Cursorloc, so Cursorloc 0 lines up with CusText(3),
        ' and each step moves it down one text row.
        Data(verts) = New CustomVertex.TransformedColoredTextured(0, 47 * 16 + (16 * Cursorloc), 40.0F, 1, &HFFFFFFFF, 0, 1 / 4)
        Data(verts + 1) = New CustomVertex.TransformedColoredTextured(16, 47 * 16 + (16 * Cursorloc), 40.0F, 1, &HFFFFFFFF, 1 / 16, 1 / 4)
        Data(verts + 2) = New CustomVertex.TransformedColoredTextured(0, 48 * 16 + (16 * Cursorloc), 40.0F, 1, &HFFFFFFFF, 0, 5 / 16)
        Data(verts + 3) = New CustomVertex.TransformedColoredTextured(16, 48 * 16 + (16 * Cursorloc), 40.0F, 1, &HFFFFFFFF, 1 / 16, 5 / 16)
        Data(verts + 4) = Data(verts + 2)
        Data(verts + 5) = Data(verts + 1)
        verts += 6

        ' verts is now 6 for the background, plus 6 per drawn character, plus 6 for the cursor.
        ' TextVertices records how many leading vertices of TextBfr this layout filled.
        TextVertices = verts

        TextBfr.Unlock()

    End Sub

    ' Graphical Menu Constants
    Private Sub SetupDialogue()

        ' variables for locking vertexbuffer
        Dim pData As Array
        ' variables for making font/menu/boxes
        Dim textline, textchar, depth, breadth, dialogueconvert As Integer
        ' variables for text size
        Dim fac As Single = 16.0F * 1
        Dim facy As Single = 16.0F * 1
        Dim ty As Single = 0.0625F
        Dim tx As Single = 0.0625F
        Dim i As Integer
        ' Only the part of CusText(0) before the first '|' is laid out. With no '|' the whole
        ' string is used, and text after the bar is not drawn by this method.
        Dim DialogueText As String

        ' seperates things into two lines
        i = CusText(0).IndexOf("|"c)
        If i = -1 Then
            DialogueText = CusText(0)
        Else
            DialogueText = CusText(0).Substring(0, i)
        End If

        ' Same lock-fill-unlock cycle as SetupMenu, overwriting the buffer from slot 0.
        pData = TextBfr.Lock(0, LockFlags.None)
        Dim Data() As CustomVertex.TransformedColoredTextured = pData

        ' Shorter background box, from y 896 to 960, still sampling the lower half of the texture.
        Data(0) = New CustomVertex.TransformedColoredTextured(0, 16 * 56, 40.0F, 1, &HFFFFFFFF, 0, 1 / 2) ' left top
        Data(1) = New CustomVertex.TransformedColoredTextured(16 * 80, 16 * 56, 40.0F, 1, &HFFFFFFFF, 1, 1 / 2) ' right top
        Data(2) = New CustomVertex.TransformedColoredTextured(0, 16 * 60, 40.0F, 1, &HFFFFFFFF, 0, 1) ' left bottom
        Data(3) = New CustomVertex.TransformedColoredTextured(16 * 80, 16 * 60, 40.0F, 1, &HFFFFFFFF, 1, 1) ' right bottom
        Data(4) = Data(2)
        Data(5) = Data(1)
        ' Set before the loop so that an empty DialogueText still draws the box alone, with 6
        ' vertices.
        TextVertices = 6

        ' textline serves here as the character index, not a line number.
        For textline = 0 To Math.Min(CHARACTERCOUNT - 1, DialogueText.Length - 1) Step 1
            textchar = Convert.ToInt32(DialogueText(textline))
            depth = textchar \ 16
            breadth = textchar Mod 16
            ' dialogueconvert is never assigned in this method, so it stays at its default 0 and
            ' every glyph goes on the single row from y 912 to 928. Character n fills slots 6n+6
            ' to 6n+11, after the six box vertices.
            Data(6 * textline + 6) = New CustomVertex.TransformedColoredTextured(fac * textline + 16, facy * dialogueconvert + 57 * 16, 40.0F, 1, &HFFFFFFFF, breadth / 16, depth / 16)
            Data(6 * textline + 7) = New CustomVertex.TransformedColoredTextured(fac * (textline + 1) + 16, facy * dialogueconvert + 57 * 16, 40.0F, 1, &HFFDDDDDD, breadth / 16 + tx, depth / 16)
            Data(6 * textline + 8) = New CustomVertex.TransformedColoredTextured(fac * textline + 16, facy * (dialogueconvert + 1) + 57 * 16, 40.0F, 1, &HFFDDDDDD, breadth / 16, depth / 16 + ty)
            Data(6 * textline + 9) = New CustomVertex.TransformedColoredTextured(fac * (textline + 1) + 16, facy * (dialogueconvert + 1) + 57 * 16, 40.0F, 1, &HFF888888, breadth / 16 + tx, depth / 16 + ty)
            Data(6 * textline + 10) = Data(6 * textline + 8)
            Data(6 * textline + 11) = Data(6 * textline + 7)
            ' After the last character this equals 6 * length + 6. For a 2-character text,
            ' textline ends at 1 and TextVertices is 18.
            TextVertices = 6 * textline + 12
        Next textline
        TextBfr.Unlock()

    End Sub

    Private Sub SetupFonts()

        ' variables for locking vertexbuffer
        Dim pData As Array
        ' variables for making font/menu/boxes
        Dim textline, textchar, depth, breadth As Integer
        ' variables for text size
        Dim fac As Single = 16.0F * 1
        Dim facy As Single = 16.0F * 1
        Dim ty As Single = 0.0625F
        Dim tx As Single = 0.0625F


        ' Lays each CusText line from 0 to CusLines - 1 on its own 16-pixel row starting at y 16,
        ' with no left margin, and colours it by Dispmode. No background or cursor quad is built,
        ' and TextVertices is left unchanged.
        pData = TextBfr.Lock(0, LockFlags.None)
        Dim Data() As CustomVertex.TransformedColoredTextured = pData

        For textline = 0 To CusLines - 1 Step 1
            For i As Integer = 0 To Math.Min(CHARACTERCOUNT - 1, CusText(textline).Length - 1) Step 1
                textchar = Convert.ToInt32(CusText(textline)(i))
                depth = textchar \ (16)
                breadth = textchar Mod 16
                ' Only the colours differ between branches: green for MainMenu, cyan for
                ' ContinueScreen, yellow for ControlSetup and white otherwise. Each fades to a
                ' darker shade at the bottom-right corner.
                If Dispmode = Form1.DispModes.MainMenu Then
                    Data((540 * textline) + (6 * i)) = New CustomVertex.TransformedColoredTextured(fac * i, textline * facy + 16, 40.0F, 1, &HFF00FF00, breadth / (16), depth / (16))
                    Data((540 * textline) + (6 * i + 1)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), textline * facy + 16, 40.0F, 1, &HFF00DD00, breadth / (16) + tx, depth / (16))
                    Data((540 * textline) + (6 * i + 2)) = New CustomVertex.TransformedColoredTextured(fac * i, (textline + 1) * facy + 16, 40.0F, 1, &HFF00DD00, breadth / (16), depth / (16) + ty)
                    Data((540 * textline) + (6 * i + 3)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), (textline + 1) * facy + 16, 40.0F, 1, &HFF008800, breadth / (16) + tx, depth / (16) + ty)
                    Data((540 * textline) + (6 * i + 4)) = Data((540 * textline) + (6 * i + 2))
                    Data((540 * textline) + (6 * i + 5)) = Data((540 * textline) + (6 * i + 1))
                ElseIf Dispmode = Form1.DispModes.ContinueScreen Then
                    Data((540 * textline) + (6 * i)) = New CustomVertex.TransformedColoredTextured(fac * i, textline * facy + 16, 40.0F, 1, &HFF00FFFF, breadth / (16), depth / (16))
                    Data((540 * textline) + (6 * i + 1)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), textline * facy + 16, 40.0F, 1, &HFF00DDDD, breadth / (16) + tx, depth / (16))
                    Data((540 * textline) + (6 * i + 2)) = New CustomVertex.TransformedColoredTextured(fac * i, (textline + 1) * facy + 16, 40.0F, 1, &HFF00DDDD, breadth / (16), depth / (16) + ty)
                    Data((540 * textline) + (6 * i + 3)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), (textline + 1) * facy + 16, 40.0F, 1, &HFF008888, breadth / (16) + tx, depth / (16) + ty)
                    Data((540 * textline) + (6 * i + 4)) = Data((540 * textline) + (6 * i + 2))
                    Data((540 * textline) + (6 * i + 5)) = Data((540 * textline) + (6 * i + 1))
                ElseIf Dispmode = Form1.DispModes.ControlSetup Then
                    ' In ControlSetup the selected line turns orange, but only while ModifyKey is
                    ' set and Tick exceeds 20. Text lines are offset by two from ControlCursorloc,
                    ' so ControlCursorloc 0 highlights CusText(2).
                    If ModifyKey = True AndAlso Tick > 20 AndAlso textline - 2 = ControlCursorloc Then
                        Data((540 * textline) + (6 * i)) = New CustomVertex.TransformedColoredTextured(fac * i, textline * facy + 16, 40.0F, 1, &HFFFF8000, breadth / (16), depth / (16))
                        Data((540 * textline) + (6 * i + 1)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), textline * facy + 16, 40.0F, 1, &HFFDD7000, breadth / (16) + tx, depth / (16))
                        Data((540 * textline) + (6 * i + 2)) = New CustomVertex.TransformedColoredTextured(fac * i, (textline + 1) * facy + 16, 40.0F, 1, &HFFDD7000, breadth / (16), depth / (16) + ty)
                        Data((540 * textline) + (6 * i + 3)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), (textline + 1) * facy + 16, 40.0F, 1, &HFF884400, breadth / (16) + tx, depth / (16) + ty)
                        Data((540 * textline) + (6 * i + 4)) = Data((540 * textline) + (6 * i + 2))
                        Data((540 * textline) + (6 * i + 5)) = Data((540 * textline) + (6 * i + 1))
                    Else
                        Data((540 * textline) + (6 * i)) = New CustomVertex.TransformedColoredTextured(fac * i, textline * facy + 16, 40.0F, 1, &HFFFFFF00, breadth / (16), depth / (16))
                        Data((540 * textline) + (6 * i + 1)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), textline * facy + 16, 40.0F, 1, &HFFDDDD00, breadth / (16) + tx, depth / (16))
                        Data((540 * textline) + (6 * i + 2)) = New CustomVertex.TransformedColoredTextured(fac * i, (textline + 1) * facy + 16, 40.0F, 1, &HFFDDDD00, breadth / (16), depth / (16) + ty)
                        Data((540 * textline) + (6 * i + 3)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), (textline + 1) * facy + 16, 40.0F, 1, &HFF888800, breadth / (16) + tx, depth / (16) + ty)
                        Data((540 * textline) + (6 * i + 4)) = Data((540 * textline) + (6 * i + 2))
                        Data((540 * textline) + (6 * i + 5)) = Data((540 * textline) + (6 * i + 1))
                    End If
                Else
                    Data((540 * textline) + (6 * i)) = New CustomVertex.TransformedColoredTextured(fac * i, textline * facy + 16, 40.0F, 1, &HFFFFFFFF, breadth / (16), depth / (16))
                    Data((540 * textline) + (6 * i + 1)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), textline * facy + 16, 40.0F, 1, &HFFDDDDDD, breadth / (16) + tx, depth / (16))
                    Data((540 * textline) + (6 * i + 2)) = New CustomVertex.TransformedColoredTextured(fac * i, (textline + 1) * facy + 16, 40.0F, 1, &HFFDDDDDD, breadth / (16), depth / (16) + ty)
                    Data((540 * textline) + (6 * i + 3)) = New CustomVertex.TransformedColoredTextured(fac * (i + 1), (textline + 1) * facy + 16, 40.0F, 1, &HFF888888, breadth / (16) + tx, depth / (16) + ty)
                    Data((540 * textline) + (6 * i + 4)) = Data((540 * textline) + (6 * i + 2))
                    Data((540 * textline) + (6 * i + 5)) = Data((540 * textline) + (6 * i + 1))
                End If
            Next i
        Next textline

        ' Unlock commits the glyphs. Because TextVertices is not touched, the count set by the
        ' last SetupMenu or SetupDialogue call still applies.
        TextBfr.Unlock()

    End Sub

End Class
