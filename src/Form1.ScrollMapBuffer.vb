' Builds the vertices that draw the tile map during a scroll between two maps, taking some tiles
' from MapPrev and the rest from MapID. ScrollDir picks the axis and side, and SecTick sets how
' far the split has moved. The single method locks MapBfr, walks a grid whose size comes from
' ViewTile, turns each tile's string into a texture cell and writes two triangles per quad, then
' unlocks. It reads shared form state (Map, MX, MY, ViewTile, ViewOffset, the strides, dTX, dTY,
' Ts, TOGGLEXYRATE), so these must be set before the call. Each tile adds six vertices, and a tile
' whose first character is Chr(33) adds six more, so the total depends on the map's contents.
Imports Microsoft.DirectX.DirectSound
Imports System.Threading
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.Direct3D.CustomVertex


Partial Public Class Form1


    ''' <summary>
    ''' Locks the whole buffer with offset 0 and no lock flags, fills MapVs from slot 0 in row-major
    ''' order (row i outer, column j inner), and unlocks at the end. Only one ScrollDir branch runs,
    ''' so the vertex order on screen is always top row first, left to right.
    ''' </summary>
    Private Sub SetupScrollDefaultBuffer()
        '*****************************************
        '***                                   ***
        '*** MAP VERTEX INITIALIZATION BEGIN   ***
        '***                                   ***
        '*****************************************
        MapVs = MapBfr.Lock(0, 0)
        ' Holds a tile's first character for the type test, is then replaced by the second
        ' character for tiles of type Chr(33) or Chr(21), and for the Chr(33) overlay is set to
        ' Chr(33) itself.
        Dim ch As Char
        Dim i As Integer
        Dim j As Integer
        ' Top-left texture coordinate of the current cell; each quad's other corners add dTX
        ' across and dTY down (the overlay quad uses different spans).
        Dim locX As Single
        Dim locY As Single
        ' Next free slot in MapVs. VB starts Integer locals at 0, and every quad adds exactly 6,
        ' so after the loops it equals six times the number of quads written.
        Dim index As Integer

        Dim iMax As Integer
        Dim jMax As Integer

        ' Rows are counted from ViewTile.Y. Once ViewTile.Y + SCRTLHGTEX reaches MY the count
        ' switches to SCRTLHGTEX, and the same test on X picks the column count. Both tests use
        ' ViewTile whatever ScrollDir is. The loops are inclusive, so iMax + 1 rows and jMax + 1
        ' columns are built.
        If (ViewTile.Y + SCRTLHGTEX) >= MY Then
            iMax = SCRTLHGTEX
        Else
            iMax = SCRTLHGT
        End If

        ' MapVs must hold up to 12 * (iMax + 1) * (jMax + 1) vertices, since every cell may be a
        ' Chr(33) tile; writing past the array's end throws IndexOutOfRangeException.
        If (ViewTile.X + SCRTLWIDEEX) >= MX Then
            jMax = SCRTLWIDEEX
        Else
            jMax = SCRTLWIDE
        End If

        ' Values of ScrollDir other than 0 to 3 match no branch, so no vertex is written and the
        ' method only locks and unlocks. The four branches differ only in which map cell each grid
        ' slot reads; the quad building is the same in each.
        If ScrollDir = 0 Then
            For i = 0 To iMax
                For j = 0 To jMax
                    ' Columns below SecTick come from the right end of MapID, and the rest come
                    ' from MapPrev shifted right by SecTick. With SecTick = 3, j = 0 to 2 read
                    ' MapID columns MX - 4 to MX - 2, and j = 3 reads MapPrev column 0. Columns
                    ' here ignore ViewTile.X; only rows are offset by ViewTile.Y.
                    If j < SecTick Then
                        ' Since j < SecTick here, the highest MapID column read is MX + (SecTick -
                        ' 1) - SecTick - 1 = MX - 2, so column MX - 1 is never used. Chars(0)
                        ' throws IndexOutOfRangeException on an empty string.
                        ch = Map(MX + j - SecTick - 1, ViewTile.Y + i, MapID).Chars(0)
                    Else
                        ch = Map(j - SecTick, ViewTile.Y + i, MapPrev).Chars(0)
                    End If

                    ' For Chr(33) the drawn tile code is the second character, and after its quad
                    ' a smaller overlay quad is added, so this path writes twelve vertices.
                    ' Chars(1) needs a string of at least two characters.
                    If ch = Chr(33) Then
                        If j < SecTick Then
                            ' Repeating the j < SecTick test makes the second character come from
                            ' the same map cell as the first.
                            ch = Map(MX + j - SecTick - 1, ViewTile.Y + i, MapID).Chars(1)
                        Else
                            ch = Map(j - SecTick, ViewTile.Y + i, MapPrev).Chars(1)
                        End If
                        ' The character code picks a cell in the texture grid: column = code Mod
                        ' TOGGLEXYRATE and row = code \ TOGGLEXYRATE, shifted down by TOGGLEXYRATE
                        ' * Ts rows. For example, with TOGGLEXYRATE = 16 and Ts = 1, code 65 gives
                        ' column 1 and row 16 + 4 = 20, so locX = dTX and locY = 20 * dTY. Asc
                        ' maps characters above 127 through the current ANSI code page.
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        ' Positions are screen pixels because the vertices are pretransformed. ViewOffset
                        ' / 20 is floating division, so its fraction shifts the grid by part of a
                        ' tile. For example, ViewOffset.X = 10 puts column j = 2 at 1.5 * TileStrideX.
                        ' Integer division here would make the scroll move in whole tiles only.
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        ' Corners are stored as top-left, top-right, bottom-left, bottom-right,
                        ' each paired with the matching corner of the texture cell.
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        ' Copying slots 2 and 1 after slot 3 makes the list read (TL, TR, BL) and
                        ' (BR, BL, TR). Both triangles wind the same way on screen, so culling
                        ' treats the whole quad alike.
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        ' The tile quad ends here, and the overlay's six vertices go directly
                        ' after it, so the overlay is drawn after the tile and covers it.
                        index += 6
                        ' The overlay always uses the cell of code 33, not the tile's second
                        ' character. With TOGGLEXYRATE = 16 that would be column 1, row 2 + 16 *
                        ' Ts.
                        ch = Chr(33)
                        locX = ((Asc(ch) Mod TOGGLEXYRATE)) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        ' The marker covers the middle half of the tile, from 0.25 to 0.75 on each
                        ' axis. With TileStrideX = 32, j = 0 and ViewOffset.X = 0, it spans pixels 8 to
                        ' 24. Its texture span is a fixed 0.00390625 across and dTX down, unlike
                        ' the tile quads.
                        MapVs(index) = New TransformedColoredTextured((j + 0.25 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.25 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 0.75 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.25 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + 0.00390625, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j + 0.25 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.75 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTX)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 0.75 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.75 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + 0.00390625, locY + dTX)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    ElseIf ch = Chr(21) Then
                        If j < SecTick Then
                            ch = Map(MX + j - SecTick - 1, ViewTile.Y + i, MapID).Chars(1)
                        Else
                            ch = Map(j - SecTick, ViewTile.Y + i, MapPrev).Chars(1)
                        End If
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    Else
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    End If
                Next
            Next
        ElseIf ScrollDir = 1 Then
            For i = 0 To iMax
                For j = 0 To jMax
                    ' This is the same split on rows. With SecTick = 2, i = 0 and 1 read MapID
                    ' rows MY - 3 and MY - 2, and i = 2 reads MapPrev row 0. Rows here ignore
                    ' ViewTile.Y; only columns are offset by ViewTile.X.
                    If i < SecTick Then
                        ' Here i < SecTick, so the highest MapID row read is MY - 2. Row MY - 1 is
                        ' never used, just as column MX - 1 is not used in ScrollDir 0.
                        ch = Map(ViewTile.X + j, MY + i - SecTick - 1, MapID).Chars(0)
                    Else
                        ch = Map(ViewTile.X + j, i - SecTick, MapPrev).Chars(0)
                    End If

                    ' This follows the same Chr(33) rule as ScrollDir 0: the second character
                    ' gives the tile, and an overlay quad follows, for twelve vertices in all.
                    If ch = Chr(33) Then
                        If i < SecTick Then
                            ' The i < SecTick test is repeated, so Chars(1) comes from the same
                            ' cell as the first character.
                            ch = Map(ViewTile.X + j, MY + i - SecTick - 1, MapID).Chars(1)
                        Else
                            ch = Map(ViewTile.X + j, i - SecTick, MapPrev).Chars(1)
                        End If
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6

                        ' The overlay uses code 33's own cell and covers the middle half of the
                        ' tile, as in ScrollDir 0.
                        ch = Chr(33)
                        locX = ((Asc(ch) Mod TOGGLEXYRATE)) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j + 0.25 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.25 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 0.75 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.25 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + 0.00390625, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j + 0.25 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.75 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTX)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 0.75 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.75 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + 0.00390625, locY + dTX)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    ElseIf ch = Chr(21) Then
                        If i < SecTick Then
                            ch = Map(ViewTile.X + j, MY + i - SecTick - 1, MapID).Chars(1)
                        Else
                            ch = Map(ViewTile.X + j, i - SecTick, MapPrev).Chars(1)
                        End If
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    Else
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    End If
                Next
            Next
        ElseIf ScrollDir = 2 Then
            For i = 0 To iMax
                For j = 0 To jMax
                    ' MapPrev is shifted left by SecTick from ViewTile.X, and the trailing columns
                    ' come from MapID. At j = SCRTLWIDE - SecTick the MapID column is 1, rising by
                    ' one per column. When SecTick is 0, columns up to SCRTLWIDE - 1 all come from
                    ' MapPrev.
                    If j < SCRTLWIDE - SecTick Then
                        ' MapPrev columns start SecTick past ViewTile.X. For example, with
                        ' SCRTLWIDE = 20 and SecTick = 3, j = 0 to 16 read MapPrev columns
                        ' ViewTile.X + 3 to ViewTile.X + 19, and j = 17 reads MapID column 1. The
                        ' MapID part ignores ViewTile.X, and its smallest column is 1, so column 0
                        ' is never read.
                        ch = Map(ViewTile.X + j + SecTick, ViewTile.Y + i, MapPrev).Chars(0)
                    Else
                        ' If jMax is SCRTLWIDEEX, the extra columns past SCRTLWIDE - 1 also take
                        ' this path, reading higher MapID columns.
                        ch = Map(j + SecTick - SCRTLWIDE + 1, ViewTile.Y + i, MapID).Chars(0)
                    End If

                    ' Same Chr(33) handling: the tile comes from the second character of the same
                    ' source cell, and the overlay follows.
                    If ch = Chr(33) Then
                        If j < SCRTLWIDE - SecTick Then
                            ' The split test is repeated with the same bound, so the second
                            ' character comes from the same map and cell as the first.
                            ch = Map(ViewTile.X + j + SecTick, ViewTile.Y + i, MapPrev).Chars(1)
                        Else
                            ch = Map(j + SecTick - SCRTLWIDE + 1, ViewTile.Y + i, MapID).Chars(1)
                        End If
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6

                        ' The overlay uses code 33's cell no matter which map the tile came from.
                        ch = Chr(33)
                        locX = ((Asc(ch) Mod TOGGLEXYRATE)) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j + 0.25 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.25 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 0.75 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.25 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + 0.00390625, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j + 0.25 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.75 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTX)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 0.75 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.75 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + 0.00390625, locY + dTX)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    ElseIf ch = Chr(21) Then
                        If j < SCRTLWIDE - SecTick Then
                            ch = Map(ViewTile.X + j + SecTick, ViewTile.Y + i, MapPrev).Chars(1)
                        Else
                            ch = Map(j + SecTick - SCRTLWIDE + 1, ViewTile.Y + i, MapID).Chars(1)
                        End If
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    Else
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    End If
                Next
            Next
        ElseIf ScrollDir = 3 Then
            For i = 0 To iMax
                For j = 0 To jMax
                    ' This is the same split on rows. At i = SCRTLHGT - SecTick the MapID row is
                    ' 1, and earlier rows come from MapPrev shifted up by SecTick from ViewTile.Y.
                    If i < SCRTLHGT - SecTick Then
                        ' MapPrev rows start SecTick below ViewTile.Y. For example, with SCRTLHGT
                        ' = 15 and SecTick = 4, i = 0 to 10 read MapPrev rows ViewTile.Y + 4 to
                        ' ViewTile.Y + 14, and i = 11 reads MapID row 1. MapID row 0 is never
                        ' read.
                        ch = Map(ViewTile.X + j, ViewTile.Y + i + SecTick, MapPrev).Chars(0)
                    Else
                        ' The MapID rows ignore ViewTile.Y, and the extra rows from SCRTLHGTEX
                        ' continue upward from the last one.
                        ch = Map(ViewTile.X + j, i + SecTick - SCRTLHGT + 1, MapID).Chars(0)
                    End If

                    ' Same Chr(33) handling as in the other directions, with the split on rows.
                    If ch = Chr(33) Then
                        If i < SCRTLHGT - SecTick Then
                            ' The i < SCRTLHGT - SecTick test is repeated, so Chars(1) is read
                            ' from the same cell.
                            ch = Map(ViewTile.X + j, ViewTile.Y + i + SecTick, MapPrev).Chars(1)
                        Else
                            ch = Map(ViewTile.X + j, i + SecTick - SCRTLHGT + 1, MapID).Chars(1)
                        End If
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6

                        ' The overlay uses code 33's cell, the same in all four directions.
                        ch = Chr(33)
                        locX = ((Asc(ch) Mod TOGGLEXYRATE)) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j + 0.25 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.25 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 0.75 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.25 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + 0.00390625, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j + 0.25 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.75 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTX)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 0.75 - (ViewOffset.X / 20)) * TileStrideX, (i + 0.75 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + 0.00390625, locY + dTX)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    ElseIf ch = Chr(21) Then
                        If i < SCRTLHGT - SecTick Then
                            ch = Map(ViewTile.X + j, ViewTile.Y + i + SecTick, MapPrev).Chars(1)
                        Else
                            ch = Map(ViewTile.X + j, i + SecTick - SCRTLHGT + 1, MapID).Chars(1)
                        End If
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    Else
                        locX = (Asc(ch) Mod TOGGLEXYRATE) * dTX
                        locY = (TOGGLEXYRATE * Ts + (Asc(ch) \ TOGGLEXYRATE)) * dTY
                        MapVs(index) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY)
                        MapVs(index + 1) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY)
                        MapVs(index + 2) = New TransformedColoredTextured((j - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX, locY + dTY)
                        MapVs(index + 3) = New TransformedColoredTextured((j + 1 - (ViewOffset.X / 20)) * TileStrideX, (i + 1 - (ViewOffset.Y / 20)) * TileStrideY, 0, 1, &HFFFFFF, locX + dTX, locY + dTY)
                        MapVs(index + 4) = MapVs(index + 2)
                        MapVs(index + 5) = MapVs(index + 1)
                        index += 6
                    End If
                Next
            Next
        End If

        ' Releases the lock taken at the top; MapBfr can be drawn from only after this. If any
        ' step above throws, for example on a short string, this call is not reached and the
        ' buffer stays locked.
        MapBfr.Unlock()
        '*****************************************
        '***                                   ***
        '*** MAP VERTEX INITIALIZATION END     ***
        '***                                   ***
        '*****************************************
    End Sub

End Class
