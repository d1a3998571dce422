' Builds the sprite vertex buffer SpriteBfr as screen-space textured quads, six vertices per quad,
' for a triangle list. SetupScrollSpriteBuffer writes only the player's quad, shifted by SecTick
' tiles according to ScrollDir. SetupDeathSpriteBuffer writes its groups back to back in this
' order: Skilift quads, a second quad set over the first twenty lifts, active bullets, the player,
' the current map's Darksiders and Lightsiders, and the star splash. Both methods lock the buffer
' into the shared MapVs array, write from index 0, set SpriteVertices from the running index t and
' unlock before returning. Texture coordinates address one sheet cut into 16 columns (U steps of
' 1/16) and 8 rows (V steps of 0.125).
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.AudioVideoPlayback

Partial Public Class Form1

	''' <summary>
	''' Rewrites only the player's quad during a scroll. A ScrollDir outside 0 to 3 matches no
	''' branch, so no vertex is written and the buffer keeps what was there. The four branches
	''' differ only in whether SecTick is added to or subtracted from ViewTile.X or ViewTile.Y.
	''' </summary>
	Private Sub SetupScrollSpriteBuffer()

		' Locking at offset 0 returns the whole buffer as an array. Every write below must stay
		' inside it, and the device must not draw from SpriteBfr until the Unlock at the end.
		MapVs = SpriteBfr.Lock(0, LockFlags.None)

		Dim t As Integer = 0
		Dim Z As Single

		Dim W As Integer
		' All six vertices share one colour, so WeaponCycler 5 changes the vertex colour of the
		' whole sprite at once.
		If WeaponCycler = 5 Then W = &HFF80 Else W = &HFFFFFF


		' Left subtracts SecTick from ViewTile.X, so the quad sits SecTick * TileStrideX further
		' right. With SecTick 2 and a stride of 32, that is 64 units. Right adds it instead, and
		' down and up do the same on Y.
		If ScrollDir = 0 Then																						' SCROLL LEFT
			' Screen x is (worldX - ViewOffset.X) * TileStrideX / 20 - ViewTile.X * TileStrideX. With X
			' 100, ViewOffset.X 40, stride 32 and ViewTile.X 1, that gives 60 * 32 / 20 - 32 = 64. Z is
			' never assigned, so depth is 0, and the 1 is the reciprocal-w of a pre-transformed
			' vertex.
			MapVs(t) = New CustomVertex.TransformedColoredTextured( _
				((Self.X - ViewOffset.X) * TileStrideX / 20) - ((ViewTile.X - SecTick) * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, W, SDir / 16, 0)
			' U spans SDir/16 to (SDir+1)/16. VB's / divides in floating point, so SDir 3 gives
			' 0.1875 to 0.25 instead of truncating to 0. V 0 to 0.125 is the top row of the sheet.
			MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
				((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - ((ViewTile.X - SecTick) * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, W, (SDir + 1) / 16, 0)
			MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
				((Self.X - ViewOffset.X) * TileStrideX / 20) - ((ViewTile.X - SecTick) * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, W, SDir / 16, 0.125)
			MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
				((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - ((ViewTile.X - SecTick) * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, W, (SDir + 1) / 16, 0.125)
			' Vertices 4 and 5 repeat 2 and 1, so the triangle list draws (0,1,2) and then
			' (3,2,1). That is top-left, top-right, bottom-left, then bottom-right, bottom-left,
			' top-right. Both triangles have the same winding and together cover the square.
			MapVs(t + 4) = MapVs(t + 2)
			MapVs(t + 5) = MapVs(t + 1)
		ElseIf ScrollDir = 1 Then																					' SCROLL DOWN
			MapVs(t) = New CustomVertex.TransformedColoredTextured( _
				((Self.X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - ((ViewTile.Y - SecTick) * TileStrideY), Z, 1, W, SDir / 16, 0)
			MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
				((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - ((ViewTile.Y - SecTick) * TileStrideY), Z, 1, W, (SDir + 1) / 16, 0)
			MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
				((Self.X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - ((ViewTile.Y - SecTick) * TileStrideY), Z, 1, W, SDir / 16, 0.125)
			MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
				((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - ((ViewTile.Y - SecTick) * TileStrideY), Z, 1, W, (SDir + 1) / 16, 0.125)
			MapVs(t + 4) = MapVs(t + 2)
			MapVs(t + 5) = MapVs(t + 1)
		ElseIf ScrollDir = 2 Then																					' SCROLL RIGHT
			MapVs(t) = New CustomVertex.TransformedColoredTextured( _
				((Self.X - ViewOffset.X) * TileStrideX / 20) - ((ViewTile.X + SecTick) * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, W, SDir / 16, 0)
			MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
				((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - ((ViewTile.X + SecTick) * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, W, (SDir + 1) / 16, 0)
			MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
				((Self.X - ViewOffset.X) * TileStrideX / 20) - ((ViewTile.X + SecTick) * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, W, SDir / 16, 0.125)
			MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
				((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - ((ViewTile.X + SecTick) * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, W, (SDir + 1) / 16, 0.125)
			MapVs(t + 4) = MapVs(t + 2)
			MapVs(t + 5) = MapVs(t + 1)
		ElseIf ScrollDir = 3 Then																					' SCROLL UP
			MapVs(t) = New CustomVertex.TransformedColoredTextured( _
				((Self.X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - ((ViewTile.Y + SecTick) * TileStrideY), Z, 1, W, SDir / 16, 0)
			MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
				((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - ((ViewTile.Y + SecTick) * TileStrideY), Z, 1, W, (SDir + 1) / 16, 0)
			MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
				((Self.X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - ((ViewTile.Y + SecTick) * TileStrideY), Z, 1, W, SDir / 16, 0.125)
			MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
				((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - ((ViewTile.Y + SecTick) * TileStrideY), Z, 1, W, (SDir + 1) / 16, 0.125)
			MapVs(t + 4) = MapVs(t + 2)
			MapVs(t + 5) = MapVs(t + 1)
		End If

		SpriteVertices = t
		' The buffer must be unlocked before the device can read the new vertices.
		SpriteBfr.Unlock()
	End Sub
	''' <summary>
	''' Each group writes its quads at t and advances t by 6 per quad, so buffer order follows the
	''' order of these blocks. SpriteBfr must hold the largest total: 6 * (LIFTSMAX + 1 + 20 + 1),
	''' plus STARSMAX + 1 splash quads while StarTimer runs, plus one quad per active bullet and per
	''' activated Darksider or Lightsider visited.
	''' </summary>
	Private Sub SetupDeathSpriteBuffer()

		MapVs = SpriteBfr.Lock(0, LockFlags.None)

		Dim i, t As Integer
		Dim Z As Single

		t = 0
		' A lift is 20 world units square, and the / 20 scaling turns that into exactly one tile
		' stride. With TileStrideX 32 a lift spans 32 pixels, while the 16-unit player spans 25.6.
		' Lifts use row 3 (V 0.375 to 0.5), with the column chosen by SDir as for the player.
		For i = 0 To LIFTSMAX																								' BULLET SWAMP
			' The colour &HFFFFFF - 5 * SecTick lowers only the lowest byte while 5 * SecTick is
			' at most 255. SecTick 2, for example, gives &HFFFFF5.
			MapVs(t) = New CustomVertex.TransformedColoredTextured( _
				((Skilift(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Skilift(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), SDir / 16, 0.375)
			MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
				((Skilift(i).X + 20 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Skilift(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (SDir + 1) / 16, 0.375)
			MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
				((Skilift(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Skilift(i).Y + 20 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), SDir / 16, 0.5)
			MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
				((Skilift(i).X + 20 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Skilift(i).Y + 20 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (SDir + 1) / 16, 0.5)
			MapVs(t + 4) = MapVs(t + 2)
			MapVs(t + 5) = MapVs(t + 1)
			t += 6
		Next i

		' This pass reads Skilift(0) to Skilift(19) regardless of LIFTSMAX, so Skilift needs at
		' least 20 entries. It writes a second quad at each of those positions. Its U is fixed at
		' 0.75 to 0.8125 (column 12), and BeastSet picks the row: BeastSet 2 gives V 0.25 to
		' 0.375.
		For i = 0 To 19																								' BULLET SWAMP
			MapVs(t) = New CustomVertex.TransformedColoredTextured( _
				((Skilift(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Skilift(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), 0.75, BeastSet / 8)
			MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
				((Skilift(i).X + 20 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Skilift(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), 0.8125, BeastSet / 8)
			MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
				((Skilift(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Skilift(i).Y + 20 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), 0.75, (BeastSet + 1) / 8)
			MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
				((Skilift(i).X + 20 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Skilift(i).Y + 20 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), 0.8125, (BeastSet + 1) / 8)
			MapVs(t + 4) = MapVs(t + 2)
			MapVs(t + 5) = MapVs(t + 1)
			t += 6
		Next i

		For i = 0 To BULLETSMAX																								' BULLETS
			' Inactive bullets are skipped without advancing t, so bullet quads stay packed with
			' no gaps and their count changes from frame to frame. Element selects the column in
			' the bottom row, V 0.875 to 1, and bullets are 16 units square.
			If Bullets(i).Activated Then
				MapVs(t) = New CustomVertex.TransformedColoredTextured( _
					((Bullets(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Bullets(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), Bullets(i).Element / 16, 0.875)
				MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
					((Bullets(i).X + 16 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Bullets(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (Bullets(i).Element + 1) / 16, 0.875)
				MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
					((Bullets(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Bullets(i).Y + 16 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), Bullets(i).Element / 16, 1)
				MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
					((Bullets(i).X + 16 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Bullets(i).Y + 16 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (Bullets(i).Element + 1) / 16, 1)
				MapVs(t + 4) = MapVs(t + 2)
				MapVs(t + 5) = MapVs(t + 1)
				t += 6
			End If
		Next i

		' The player quad follows the bullets. It takes the same row-0 frame as the scroll version
		' but has no SecTick shift, so it sits at its plain view position.
		MapVs(t) = New CustomVertex.TransformedColoredTextured( _
			((Self.X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), SDir / 16, 0)
		MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
			((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (SDir + 1) / 16, 0)
		MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
			((Self.X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), SDir / 16, 0.125)
		MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
			((Self.X + 16 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Self.Y + 16 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (SDir + 1) / 16, 0.125)
		MapVs(t + 4) = MapVs(t + 2)
		MapVs(t + 5) = MapVs(t + 1)
		t += 6

		' DarksideRange counts every entry the scan visits, activated or not. It therefore
		' measures how far the walk went from the hook, not how many quads were written.
		DarksideRange = 0
		' A hook of -1 skips the scan entirely and leaves DarksideRange at 0.
		If DarksideIndexHook > -1 Then
			i = DarksideIndexHook
			' AndAlso tests the bound first, so Darksiders(i) is never read past DARKSIDERMAX. The
			' walk stops at the first entry whose MI exceeds MapID, so only the run starting at
			' the hook is considered. Example: hook 10, MI not above MapID at 10 to 12 and above
			' it at 13, visits three entries and sets DarksideRange to 3.
			While i <= DARKSIDERMAX AndAlso Darksiders(i).MI <= MapID										' DARKSIDER OPTIMIZATION
				' Only activated entries produce a quad: 20 units square, row 1 (V 0.125 to 0.25),
				' column Drxn.
				If Darksiders(i).Activated = True Then
					MapVs(t) = New CustomVertex.TransformedColoredTextured( _
						((Darksiders(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Darksiders(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), Darksiders(i).Drxn / 16, 0.125)
					MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
						((Darksiders(i).X + 20 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Darksiders(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (Darksiders(i).Drxn + 1) / 16, 0.125)
					MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
						((Darksiders(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Darksiders(i).Y + 20 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), Darksiders(i).Drxn / 16, 0.25)
					MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
						((Darksiders(i).X + 20 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Darksiders(i).Y + 20 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (Darksiders(i).Drxn + 1) / 16, 0.25)
					MapVs(t + 4) = MapVs(t + 2)
					MapVs(t + 5) = MapVs(t + 1)
					t += 6
				End If
				i += 1
				DarksideRange += 1
			End While
		End If

		' LightsideRange also counts visited entries, not drawn ones, and stays 0 when the hook is
		' -1.
		LightsideRange = 0
		If LightsideIndexHook > -1 Then
			i = LightsideIndexHook
			' Same bounded walk as the Darksiders, against LIGHTSIDERMAX and Lightsiders(i).MI. It
			' stops at the first entry past MapID even if later ones would match.
			While i <= LIGHTSIDERMAX AndAlso Lightsiders(i).MI <= MapID										' LIGHTSIDER OPTIMIZATION
				' Activated Lightsiders use row 2 (V 0.25 to 0.375) with Drxn as the column.
				If Lightsiders(i).Activated = True Then
					MapVs(t) = New CustomVertex.TransformedColoredTextured( _
						((Lightsiders(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Lightsiders(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), Lightsiders(i).Drxn / 16, 0.25)
					MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
						((Lightsiders(i).X + 20 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Lightsiders(i).Y - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (Lightsiders(i).Drxn + 1) / 16, 0.25)
					MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
						((Lightsiders(i).X - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Lightsiders(i).Y + 20 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), Lightsiders(i).Drxn / 16, 0.375)
					MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
						((Lightsiders(i).X + 20 - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX), ((Lightsiders(i).Y + 20 - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY), Z, 1, &HFFFFFF - (5 * SecTick), (Lightsiders(i).Drxn + 1) / 16, 0.375)
					MapVs(t + 4) = MapVs(t + 2)
					MapVs(t + 5) = MapVs(t + 1)
					t += 6
				End If
				i += 1
				LightsideRange += 1
			End While
		End If

		' Splash quads are written only while StarTimer is positive. Otherwise t, and so
		' SpriteVertices, leaves them out.
		If StarTimer > 0 Then
			For i = 0 To STARSMAX																										' STAR SPLASH Flash Sprite
				' Each star is a square turned by SAng(i) about the centre (X + 14, Y + 14), with
				' its corners 14 units from it. At angle 0 the four vertices fall right, below,
				' above and left of the centre, so the two triangles form a diamond. Because
				' screen Y grows downward, a larger angle turns it anticlockwise on screen. The
				' texture comes from column 1, row 4.
				MapVs(t) = New CustomVertex.TransformedColoredTextured( _
					(((StarSplash(i).X + 14 + 14 * Math.Cos(SAng(i)) - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX)), CSng((((StarSplash(i).Y + 14) - (14 * Math.Sin(SAng(i))) - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY)), Z, 1, &HFFFFFF - (5 * SecTick), 1 / 16, 0.5)
				MapVs(t + 1) = New CustomVertex.TransformedColoredTextured( _
					(((StarSplash(i).X + 14 + 14 * Math.Sin(SAng(i)) - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX)), CSng(((StarSplash(i).Y + 14 + 14 * Math.Cos(SAng(i)) - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY)), Z, 1, &HFFFFFF - (5 * SecTick), 2 / 16, 0.5)
				MapVs(t + 2) = New CustomVertex.TransformedColoredTextured( _
					(((StarSplash(i).X + 14 - 14 * Math.Sin(SAng(i)) - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX)), CSng((((StarSplash(i).Y + 14) - (14 * Math.Cos(SAng(i))) - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY)), Z, 1, &HFFFFFF - (5 * SecTick), 1 / 16, 0.625)
				MapVs(t + 3) = New CustomVertex.TransformedColoredTextured( _
					(((StarSplash(i).X + 14 - 14 * Math.Cos(SAng(i)) - ViewOffset.X) * TileStrideX / 20) - (ViewTile.X * TileStrideX)), CSng(((StarSplash(i).Y + 14 + 14 * Math.Sin(SAng(i)) - ViewOffset.Y) * TileStrideY / 20) - (ViewTile.Y * TileStrideY)), Z, 1, &HFFFFFF - (5 * SecTick), 2 / 16, 0.625)
				MapVs(t + 4) = MapVs(t + 2)
				MapVs(t + 5) = MapVs(t + 1)
				t += 6
			Next i
		End If

		' SpriteVertices receives the number of vertices written, six per quad; three quads would
		' give 18.
		SpriteVertices = t
		' Unlocking commits the vertices so the device can draw them.
		SpriteBfr.Unlock()
	End Sub
End Class
