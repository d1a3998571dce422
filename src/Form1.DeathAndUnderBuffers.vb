' Rebuilds the screen-space vertex data for two tile layers. Each method locks a Direct3D vertex
' buffer, writes quads into the shared MapVs array and then unlocks the buffer.
' SetupDeathDefaultBuffer walks the visible window of Map for MapID into MapBfr and tints every
' quad with a colour that depends on SecTick. SetupUnderBuffer fills UnderBfr with either one
' scrolling full-screen quad or a grey-tinted tile grid for a caller-chosen map index. Both
' methods read the same view state (ViewTile, ViewOffset, TileStrideX and TileStrideY) and write
' each quad as six vertices.
Imports Microsoft.DirectX

Partial Public Class Form1

    ''' <summary>
    ''' Map cells are strings. The first character picks the tile, and two marker characters
    ''' redirect the lookup to the second character. Lim counts vertices written: a cell adds 6, or
    ''' 12 when it is a '!' cell that also gets an overlay.
    ''' </summary>
    Private Sub SetupDeathDefaultBuffer()
        ' Lock(0, 0) maps the whole of MapBfr into MapVs, and every write below goes into that
        ' array until Unlock at the end.
        MapVs = MapBfr.Lock(0, 0)
        Dim Lim As Integer
        Dim M As Integer
        Dim X, Y As Single
        Dim TL As Char
        Dim I As Integer
        Dim ScrTlx As Integer
        Dim ScrTly As Integer
        ' The loops are inclusive, so the extra row covers a partly scrolled tile. Near the bottom
        ' that row is dropped, and the last row read is ViewTile.Y + 29. Reads stay within MY only
        ' while ViewTile.Y is at most MY - SCRTLHGTEX.
        If (ViewTile.Y + SCRTLHGTEX >= MY) Then
            ScrTly = SCRTLHGTEX
        Else
            ScrTly = SCRTLHGT
        End If
        If (ViewTile.X + SCRTLWIDEEX >= MX) Then
            ScrTlx = SCRTLWIDEEX
        Else
            ScrTlx = SCRTLWIDE
        End If
        For I = 0 To ScrTly
            For M = 0 To ScrTlx
                TL = Map(ViewTile.X + M, ViewTile.Y + I, MapID)(0)
                ' A '!' cell draws the tile named by its second character as a full quad, then
                ' draws a smaller '!' glyph quad on top of it.
                If TL = "!"c Then
                    TL = Map(ViewTile.X + M, ViewTile.Y + I, MapID)(1)
                    ' The character code splits into an atlas column (the remainder by
                    ' TOGGLEXYRATE) and an atlas row (the quotient), with rows starting 8 * Ts
                    ' rows down the texture.
                    X = (Asc(TL) Mod TOGGLEXYRATE) * dTX
                    Y = (8 * Ts + Asc(TL) \ TOGGLEXYRATE) * dTY
                    ' ViewOffset is the sub-tile scroll in twentieths of a tile, so ViewOffset.X = 10 shifts the
                    ' grid half a tile left. The colour is &HFFFF00 less 1280 per SecTick, which
                    ' takes 5 off the green byte per tick. SecTick = 10 gives green 205, and past
                    ' 51 the subtraction borrows from red.
                    MapVs(Lim) = New Direct3D.CustomVertex.TransformedColoredTextured((M - ViewOffset.X / 20.0) * TileStrideX, (I - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X, Y)
                    MapVs(Lim + 1) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 1 - ViewOffset.X / 20.0) * TileStrideX, (I - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X + dTX, Y)
                    MapVs(Lim + 2) = New Direct3D.CustomVertex.TransformedColoredTextured((M - ViewOffset.X / 20.0) * TileStrideX, (I + 1 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X, Y + dTY)
                    MapVs(Lim + 3) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 1 - ViewOffset.X / 20.0) * TileStrideX, (I + 1 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X + dTX, Y + dTY)
                    ' Vertices 0,1,2 and 3,2,1 form the quad's two triangles, so the shared
                    ' diagonal is written twice. Every quad below uses this layout.
                    MapVs(Lim + 4) = MapVs(Lim + 2)
                    MapVs(Lim + 5) = MapVs(Lim + 1)
                    Lim += 6
                    ' The overlay always uses the atlas cell of '!' itself (code 33), whatever the
                    ' second character was.
                    TL = "!"c
                    X = (Asc(TL) Mod TOGGLEXYRATE) * dTX
                    Y = (8 * Ts + Asc(TL) \ TOGGLEXYRATE) * dTY
                    ' The overlay spans 0.25 to 0.75 of the tile, so it is half the tile's size
                    ' and centred in it. At I = 2 and ViewOffset.Y = 0, its top edge sits at 2.25
                    ' * TileStrideY.
                    MapVs(Lim) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 0.25 - ViewOffset.X / 20.0) * TileStrideX, (I + 0.25 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X, Y)
                    MapVs(Lim + 1) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 0.75 - ViewOffset.X / 20.0) * TileStrideX, (I + 0.25 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X + 1 / 256.0F, Y)
                    MapVs(Lim + 2) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 0.25 - ViewOffset.X / 20.0) * TileStrideX, (I + 0.75 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X, Y + dTX)
                    MapVs(Lim + 3) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 0.75 - ViewOffset.X / 20.0) * TileStrideX, (I + 0.75 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X + 1 / 256.0F, Y + dTX)
                    MapVs(Lim + 4) = MapVs(Lim + 2)
                    MapVs(Lim + 5) = MapVs(Lim + 1)
                    Lim += 6
                ElseIf (TL = Chr(21)) Then
                    TL = Map(ViewTile.X + M, ViewTile.Y + I, MapID)(1)
                    X = (Asc(TL) Mod TOGGLEXYRATE) * dTX
                    Y = (8 * Ts + Asc(TL) \ TOGGLEXYRATE) * dTY
                    MapVs(Lim) = New Direct3D.CustomVertex.TransformedColoredTextured((M - ViewOffset.X / 20.0) * TileStrideX, (I - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X, Y)
                    MapVs(Lim + 1) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 1 - ViewOffset.X / 20.0) * TileStrideX, (I - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X + dTX, Y)
                    MapVs(Lim + 2) = New Direct3D.CustomVertex.TransformedColoredTextured((M - ViewOffset.X / 20.0) * TileStrideX, (I + 1 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X, Y + dTY)
                    MapVs(Lim + 3) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 1 - ViewOffset.X / 20.0) * TileStrideX, (I + 1 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X + dTX, Y + dTY)
                    MapVs(Lim + 4) = MapVs(Lim + 2)
                    MapVs(Lim + 5) = MapVs(Lim + 1)
                    Lim += 6
                Else
                    X = (Asc(TL) Mod TOGGLEXYRATE) * dTX
                    Y = (8 * Ts + Asc(TL) \ TOGGLEXYRATE) * dTY
                    MapVs(Lim) = New Direct3D.CustomVertex.TransformedColoredTextured((M - ViewOffset.X / 20.0) * TileStrideX, (I - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X, Y)
                    MapVs(Lim + 1) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 1 - ViewOffset.X / 20.0) * TileStrideX, (I - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X + dTX, Y)
                    MapVs(Lim + 2) = New Direct3D.CustomVertex.TransformedColoredTextured((M - ViewOffset.X / 20.0) * TileStrideX, (I + 1 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X, Y + dTY)
                    MapVs(Lim + 3) = New Direct3D.CustomVertex.TransformedColoredTextured((M + 1 - ViewOffset.X / 20.0) * TileStrideX, (I + 1 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, ((255 * 256) + (255 * 65536) - (1280 * SecTick)), X + dTX, Y + dTY)
                    MapVs(Lim + 4) = MapVs(Lim + 2)
                    MapVs(Lim + 5) = MapVs(Lim + 1)
                    Lim += 6
                End If
            Next
        Next
        ' Unlock commits the vertices written into MapVs to MapBfr.
        MapBfr.Unlock()
    End Sub
    ''' <summary>
    ''' MI selects the layer. -1 gives a single full-screen background quad, writing only six
    ''' vertices; any other value is used as the third index into Map to build a tile grid.
    ''' </summary>
    Private Sub SetupUnderBuffer(ByVal MI As Integer)
        MapVs = UnderBfr.Lock(0, 0)
        Dim TL As Char
        Dim X, Y As Single
        Dim Lim As Integer = 0
        If MI = -1 Then
            ' Colour 255 + 255*256 + 255*65536 is &HFFFFFF. The texture coordinates slide with
            ' Tick: u drops by 1/512 and v rises by 1/2048 per tick, so at Tick = 512 u has moved
            ' one whole texture width and v a quarter.
            MapVs(0) = New Direct3D.CustomVertex.TransformedColoredTextured(0, 0, 0, 1, 255 + (255 * 256) + (255 * 65536), (0 - Tick) / 512.0F, Tick / 2048.0F)
            MapVs(1) = New Direct3D.CustomVertex.TransformedColoredTextured(ScrPxWide, 0, 0, 1, 255 + (255 * 256) + (255 * 65536), 1 - Tick / 512.0F, Tick / 2048.0F)
            MapVs(2) = New Direct3D.CustomVertex.TransformedColoredTextured(0, ScrPxHgt, 0, 1, 255 + (255 * 256) + (255 * 65536), (0 - Tick) / 512.0F, 1 + Tick / 2048.0F)
            MapVs(3) = New Direct3D.CustomVertex.TransformedColoredTextured(ScrPxWide, ScrPxHgt, 0, 1, 255 + (255 * 256) + (255 * 65536), 1 - Tick / 512.0F, 1 + Tick / 2048.0F)
            MapVs(4) = MapVs(2)
            MapVs(5) = MapVs(1)
        Else
            Dim Col As Integer
            Dim Row As Integer
            Dim ScrTlx As Integer
            Dim ScrTly As Integer
            ' Uses the same window sizing as SetupDeathDefaultBuffer, over the shared ViewTile
            ' bounds.
            If (ViewTile.Y + SCRTLHGTEX >= MY) Then
                ScrTly = SCRTLHGTEX
            Else
                ScrTly = SCRTLHGT
            End If
            If (ViewTile.X + SCRTLWIDEEX >= MX) Then
                ScrTlx = SCRTLWIDEEX
            Else
                ScrTlx = SCRTLWIDE
            End If
            For Row = 0 To ScrTly
                For Col = 0 To ScrTlx
                    TL = Map(ViewTile.X + Col, ViewTile.Y + Row, MI)(0)
                    ' Convert.ToInt32 gives the character's code. This atlas is 64 cells wide and
                    ' starts at row 2 * Ts, so code 130 maps to column 2 and row 2 * Ts + 2.
                    X = (Convert.ToInt32(TL) Mod 64) * dTX
                    Y = (2 * Ts + Convert.ToInt32(TL) \ 64) * dTY
                    ' 128 in each of the three low bytes is &H808080, a mid grey applied to every
                    ' vertex of the grid.
                    MapVs(Lim) = New Direct3D.CustomVertex.TransformedColoredTextured((Col - ViewOffset.X / 20.0) * TileStrideX, (Row - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, (128 + (128 * 256) + (128 * 65536)), X, Y)
                    MapVs(Lim + 1) = New Direct3D.CustomVertex.TransformedColoredTextured((Col + 1 - ViewOffset.X / 20.0) * TileStrideX, (Row - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, (128 + (128 * 256) + (128 * 65536)), X + dTX, Y)
                    MapVs(Lim + 2) = New Direct3D.CustomVertex.TransformedColoredTextured((Col - ViewOffset.X / 20.0) * TileStrideX, (Row + 1 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, (128 + (128 * 256) + (128 * 65536)), X, Y + dTY)
                    MapVs(Lim + 3) = New Direct3D.CustomVertex.TransformedColoredTextured((Col + 1 - ViewOffset.X / 20.0) * TileStrideX, (Row + 1 - ViewOffset.Y / 20.0) * TileStrideY, 0, 1, (128 + (128 * 256) + (128 * 65536)), X + dTX, Y + dTY)
                    MapVs(Lim + 4) = MapVs(Lim + 2)
                    MapVs(Lim + 5) = MapVs(Lim + 1)
                    Lim += 6
                Next
            Next
        End If
        ' Unlock commits whichever vertex set the branch above wrote.
        UnderBfr.Unlock()
    End Sub
End Class
