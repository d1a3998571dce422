' Creates a windowed Direct3D 9 device on the form, loads the tile, sprite, font and cloud
' textures, and fills the map vertex buffer with one textured quad per visible tile. Init must run
' first because InitTextures and the buffer both depend on D9. SetupDefaultBuffer maps each map
' cell's character to a cell of the tileset. It writes vertices between Lock and Unlock, and
' stores the vertex count in MapVertices for the draw that follows.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1


    ''' <summary>
    ''' Uses adapter 0 with hardware rasterization but software vertex processing. The Discard swap
    ''' effect leaves back-buffer contents undefined after each Present, so every frame must be
    ''' fully redrawn.
    ''' </summary>
    Private Sub Init()
        PsPms = New PresentParameters()
        PsPms.SwapEffect = SwapEffect.Discard
        PsPms.DeviceWindow = Me
        PsPms.Windowed = True
        D9 = New Device(0, DeviceType.Hardware, Me, CreateFlags.SoftwareVertexProcessing, PsPms)
    End Sub

    ''' <summary>
    ''' Each texture gets a color key: texels of that exact color become transparent. The tileset
    ''' and font use lime, and the sprite and cloud images use black. Passing 0 for size, mip
    ''' levels, usage and format lets the loader take them from the file.
    ''' </summary>
    Private Sub InitTextures()
        Tx = TextureLoader.FromFile(D9, Application.StartupPath & "\tileset2.bmp", 0, 0, 0, 0, 0, Pool.Managed, Filter.None, Filter.None, Color.Lime.ToArgb)
        SpriTx = TextureLoader.FromFile(D9, Application.StartupPath & "\picme.bmp", 0, 0, 0, 0, 0, Pool.Managed, Filter.None, Filter.None, Color.Black.ToArgb)
        FontTx = TextureLoader.FromFile(D9, Application.StartupPath & "\files\nofadeb.bmp", 0, 0, 0, 0, 0, Pool.Managed, Filter.None, Filter.None, Color.Lime.ToArgb)
        CldTx = TextureLoader.FromFile(D9, Application.StartupPath & "\clouds.jpg", 0, 0, 0, 0, 0, Pool.Managed, Filter.None, Filter.None, Color.Black.ToArgb)
    End Sub

    ''' <summary>
    ''' Act picks one of two tileset rows per base row, since TexY adds 2 * Act. The buffer needs
    ''' room for six vertices per visible tile, plus six more for each "!" cell.
    ''' </summary>
    Private Sub SetupDefaultBuffer(ByVal Act As Integer)
        ' Locks the whole buffer and views it as an array of pretransformed vertices. Their
        ' positions are already in screen pixels.
        MapVs = CType(MapBfr.Lock(0, LockFlags.None), CustomVertex.TransformedColoredTextured())

        Dim M As Char, TexX As Single, TexY As Single, J As Integer, iX As Integer, iXMX As Integer, iY As Integer, iYMY As Integer, Shake As Single
        ' An extra row fills in the part of a tile that scrolling reveals. At the bottom edge it
        ' is dropped, so ViewTile.Y + iY stays within the map.
        If (ViewTile.Y + SCRTLHGTEX) >= MY Then iYMY = SCRTLHGTEX Else iYMY = SCRTLHGT
        ' Columns follow the same rule as rows, checked against MX.
        If (ViewTile.X + SCRTLWIDEEX) >= MX Then iXMX = SCRTLWIDEEX Else iXMX = SCRTLWIDE
        ' While the alert is on, the whole map jitters. Even ticks shift it by -4 pixels and odd
        ' ticks by +4, on both axes.
        If AlertEnable Then Shake = -4 + 8 * (Tick Mod 2) Else Shake = 0

        ' J counts vertices written so far. It grows by 6 per plain tile and by 12 per "!" tile.
        For iY = 0 To iYMY
            For iX = 0 To iXMX
                ' Each map cell is a string. Its first character picks the tile, or flags one of
                ' the special cases below.
                M = Map(ViewTile.X + iX, ViewTile.Y + iY, MapID).Chars(0)
                ' A "}" cell shows the tile from layer DepthMark at the same position, in gray
                ' &H808080 instead of white. When DepthMark is negative, "}" falls through to the
                ' plain case.
                If M = "}"c AndAlso DepthMark >= 0 Then
                    M = Map(ViewTile.X + iX, ViewTile.Y + iY, DepthMark).Chars(0)
                    ' The character code is split into a tileset column (Mod) and row (integer
                    ' division). For example, code 65 with a rate of 16 gives column 1 and row
                    ' offset 4, added below 8 * Ts + 2 * Act.
                    TexX = (Asc(M) Mod TOGGLEXYRATE) * dTX
                    TexY = (8 * Ts + 2 * Act + (Asc(M) \ TOGGLEXYRATE)) * dTY

                    ' Screen x is (iX - ViewOffset.X / 20) * TileStrideX + Shake. A ViewOffset.X
                    ' of 10 therefore shifts every tile left by half a stride.
                    MapVs(J) = New CustomVertex.TransformedColoredTextured(CSng(((iX) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &H808080, TexX, TexY)
                    MapVs(J + 1) = New CustomVertex.TransformedColoredTextured(CSng(((iX + 1) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &H808080, TexX + dTX, TexY)
                    MapVs(J + 2) = New CustomVertex.TransformedColoredTextured(CSng(((iX) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY + 1) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &H808080, TexX, TexY + dTY)
                    MapVs(J + 3) = New CustomVertex.TransformedColoredTextured(CSng((iX + 1 - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng((iY + 1 - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &H808080, TexX + dTX, TexY + dTY)
                    ' Vertices 0-1-2 and 3-2-1 form two triangles with the same winding that cover
                    ' the quad, as a triangle list.
                    MapVs(J + 4) = MapVs(J + 2)
                    MapVs(J + 5) = MapVs(J + 1)
                    J += 6
                ElseIf M = "!"c Then
                    M = Map(ViewTile.X + iX, ViewTile.Y + iY, MapID).Chars(1)

                    TexX = (Asc(M) Mod TOGGLEXYRATE) * dTX
                    TexY = (8 * Ts + 2 * Act + (Asc(M) \ TOGGLEXYRATE)) * dTY
                    MapVs(J) = New CustomVertex.TransformedColoredTextured(CSng(((iX) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX, TexY)
                    MapVs(J + 1) = New CustomVertex.TransformedColoredTextured(CSng(((iX + 1) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX + dTX, TexY)
                    MapVs(J + 2) = New CustomVertex.TransformedColoredTextured(CSng(((iX) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY + 1) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX, TexY + dTY)
                    MapVs(J + 3) = New CustomVertex.TransformedColoredTextured(CSng((iX + 1 - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng((iY + 1 - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX + dTX, TexY + dTY)
                    MapVs(J + 4) = MapVs(J + 2)
                    MapVs(J + 5) = MapVs(J + 1)
                    J += 6

                    ' The overlay uses the "!" character's own tileset cell. It is drawn over the
                    ' middle half of the tile, from 0.25 to 0.75 of the stride on each axis.
                    M = "!"c
                    TexX = (Asc(M) Mod TOGGLEXYRATE) * dTX
                    TexY = (8 * Ts + 2 * Act + (Asc(M) \ TOGGLEXYRATE)) * dTY
                    MapVs(J) = New CustomVertex.TransformedColoredTextured(CSng(((iX + 0.25) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY + 0.25) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX, TexY)
                    MapVs(J + 1) = New CustomVertex.TransformedColoredTextured(CSng(((iX + 0.75) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY + 0.25) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX + dTX / 2, TexY)
                    MapVs(J + 2) = New CustomVertex.TransformedColoredTextured(CSng(((iX + 0.25) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY + 0.75) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX, TexY + dTX)
                    MapVs(J + 3) = New CustomVertex.TransformedColoredTextured(CSng((iX + 0.75 - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng((iY + 0.75 - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX + dTX / 2, TexY + dTX)
                    MapVs(J + 4) = MapVs(J + 2)
                    MapVs(J + 5) = MapVs(J + 1)
                    J += 6
                ElseIf M = Chr(&H15) Then
                    M = Map(ViewTile.X + iX, ViewTile.Y + iY, MapID).Chars(1)

                    TexX = (Asc(M) Mod TOGGLEXYRATE) * dTX
                    TexY = (8 * Ts + 2 * Act + (Asc(M) \ TOGGLEXYRATE)) * dTY
                    MapVs(J) = New CustomVertex.TransformedColoredTextured(CSng(((iX) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX, TexY)
                    MapVs(J + 1) = New CustomVertex.TransformedColoredTextured(CSng(((iX + 1) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX + dTX, TexY)
                    MapVs(J + 2) = New CustomVertex.TransformedColoredTextured(CSng(((iX) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY + 1) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX, TexY + dTY)
                    MapVs(J + 3) = New CustomVertex.TransformedColoredTextured(CSng((iX + 1 - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng((iY + 1 - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX + dTX, TexY + dTY)
                    MapVs(J + 4) = MapVs(J + 2)
                    MapVs(J + 5) = MapVs(J + 1)
                    J += 6
                Else
                    ' Any other character draws its own tileset cell as a full white quad.
                    TexX = (Asc(M) Mod TOGGLEXYRATE) * dTX
                    TexY = (8 * Ts + 2 * Act + (Asc(M) \ TOGGLEXYRATE)) * dTY
                    MapVs(J) = New CustomVertex.TransformedColoredTextured(CSng(((iX) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX, TexY)
                    MapVs(J + 1) = New CustomVertex.TransformedColoredTextured(CSng(((iX + 1) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX + dTX, TexY)
                    MapVs(J + 2) = New CustomVertex.TransformedColoredTextured(CSng(((iX) - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng(((iY + 1) - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX, TexY + dTY)
                    MapVs(J + 3) = New CustomVertex.TransformedColoredTextured(CSng((iX + 1 - (ViewOffset.X / 20)) * TileStrideX + Shake), CSng((iY + 1 - (ViewOffset.Y / 20)) * TileStrideY + Shake), 0, 1, &HFFFFFF, TexX + dTX, TexY + dTY)
                    MapVs(J + 4) = MapVs(J + 2)
                    MapVs(J + 5) = MapVs(J + 1)
                    J += 6
                End If
            Next
        Next

        ' The draw call needs this count because the number of tiles varies with the edge checks
        ' and with "!" cells. The count divided by 3 gives the number of triangles.
        MapVertices = J
        ' The buffer must be unlocked before the device can draw from it.
        MapBfr.Unlock()
    End Sub

End Class
