' Maintains per-regime fog-of-war data on the hex maps (recon points, zone-of-control points,
' visibility flags and last-seen hex details) and writes automatic hex name labels.
' SetHexReconAndZOCUnitMoves does the main work. It subtracts a unit's recon and ZOC spread around
' its old hex, adds them around its new hex, and then reruns ZOC conquest near the new hex.
' SetHexReconAndZOC feeds it the friendly units of one hex, and CanWeSeeUnit later compares the
' stored recon against a unit's hide value. All state lives in the shared game.Data, so the
' subtract and add steps must use matching rule values, or points will drift.
Option Strict Off
Option Explicit On

Imports System.Data.DataTable
Imports System
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.ApplicationServices


Partial Public Class HandyFunctionsclass

#Region "Non Predef"

	''' <summary>
	''' Returns True when the hex itself belongs to regnr, or when any on-map neighbour belongs to
	''' regnr or, with RuleVar(328) = 1, to a regime whose relation to regnr is 2. Only whether
	''' count ends above zero matters, so once count2 is set, the extra increments on later
	''' neighbours do not change the result.
	''' </summary>
	Public Function ViewFriendlyHexNeighbourOrSelf(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Boolean


		Dim count As Integer
		Dim count2 As Integer

		If game.Data.MapObj(map).HexObj(x, y).Regime = regnr Then
			count += 1
		End If

		For co = 1 To HexNeighbourCount(x, y, map)
			Dim n As Coordinate = HexNeighbour(x, y, map, co)
			If n.onmap = True Then
				If game.Data.MapObj(n.map).HexObj(n.x, n.y).Regime > -1 Then
					If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(n.map).HexObj(n.x, n.y).Regime) = 2 And game.Data.RuleVar(328) = 1 Then
						count2 = 1
					End If
				End If

				If game.Data.MapObj(n.map).HexObj(n.x, n.y).Regime = regnr Then
					count2 = 1
				End If

				If count2 = 1 Then count += 1
			End If
		Next co


		If count > 0 Then
			Return True
		Else
			Return False
		End If


	End Function

	''' <summary>
	''' Subtracts ZOC from every hex in an 11x11 box around the origin, weighted by that hex's
	''' land-connection value rather than by plain distance. For example, a TempValue of 2 removes
	''' zocpts * RuleVar(22), and a TempValue of 0 removes zocpts * RuleVar(21). Values above 4
	''' remove nothing, and a sea origin leaves tempzocpts at 0, so nothing is removed.
	''' </summary>
	Sub RemoveZOCPts(ByVal ox As Integer, ByVal oy As Integer, ByVal omap As Integer, ByVal zocpts As Integer, ByVal regnr As Integer)

		Dim tempstore(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer

		If ox > -1 And oy > -1 Then

			Dim co As MapMatrix = checklandconnect(ox, oy, omap, 4, True)
			Dim co2 As MapMatrix = checkseaconnect(ox, oy, omap, 4, True)

			' On a looping map, x wraps once around the edges. With MapWidth 49, x = -2 becomes
			' 48, and x = 51 becomes 1. On a non-looping map, off-edge columns are skipped.
			For x = ox - 5 To ox + 5
				Dim x2 As Integer = x

				If game.Data.MapObj(omap).MapLoop = True And x2 < 0 Then x2 = game.Data.MapObj(omap).MapWidth + x2 + 1
				If game.Data.MapObj(omap).MapLoop = True And x2 > game.Data.MapObj(omap).MapWidth Then x2 = x2 - game.Data.MapObj(omap).MapWidth - 1

				If x2 >= 0 And x2 <= game.Data.MapObj(omap).MapWidth Then
					For y = oy - 5 To oy + 5
						If y >= 0 And y <= game.Data.MapObj(omap).MapHeight Then

							Dim tempzocpts As Integer = 0
							Dim tempzocpts2 As Integer = 0
							Dim fzocpts As Integer = 0

							Dim dist As Integer = Distance(ox, oy, omap, x2, y, omap, 9999)

							If game.Data.LandscapeTypeObj(game.Data.MapObj(omap).HexObj(ox, oy).LandscapeType).IsSea = True Then

							Else

								If co.TempValue(x2, y) > 0 And co.TempValue(x2, y) <= 4 Then tempzocpts = tempzocpts + zocpts * game.Data.RuleVar(20 + co.TempValue(x2, y))
								If co.TempValue(x2, y) = 0 Then tempzocpts = tempzocpts + zocpts * game.Data.RuleVar(21)

							End If

							game.Data.MapObj(omap).HexObj(x2, y).ZOCPts(regnr) -= tempzocpts
						End If
					Next
				End If

			Next

		End If

	End Sub


	''' <summary>
	''' Runs in three phases. If ox and oy are above -1, it removes the unit's contribution around
	''' the old hex. If x and y are above -1, it adds the contribution around the new hex. If
	''' ZOCConquest is set, it reruns conquest checks near the new hex. Passing -1 for the origin
	''' makes this a pure add. Because the removal recomputes values from the unit's current state,
	''' it only cancels the earlier add if recon, ZOC and rule values have not changed in between.
	''' </summary>
	Sub SetHexReconAndZOCUnitMoves(ByVal ox As Integer, ByVal oy As Integer, ByVal omap As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal unr As Integer, Optional ByVal ZOCConquest As Boolean = True, Optional ByVal dontcountair As Boolean = False, Optional ByVal changezoc As Boolean = True, Optional ByVal overrulerecon As Integer = 0)


		Dim tempreconpts As Integer
		Dim tempzocpts As Integer
		Dim dist As Integer
		Dim fzocpts As Integer

		Dim tempstore(0, 0) As Integer
		If omap > -1 Then
			ReDim tempstore(game.Data.MapObj(omap).MapWidth, game.Data.MapObj(omap).MapHeight)
		End If

		' During round 0 nothing is computed, so recon and ZOC start to build only from round 1.
		If game.Data.Round = 0 Then
			'exit during first round
			Exit Sub
		End If
		' First do passing over hexes to check ZOC

		If ox > -1 And oy > -1 Then

			For x1 = ox - 5 To ox + 5
				Dim x2 As Integer = x1

				If game.Data.MapObj(omap).MapLoop = True And x2 < 0 Then x2 = game.Data.MapObj(omap).MapWidth + x2 + 1
				If game.Data.MapObj(omap).MapLoop = True And x2 > game.Data.MapObj(omap).MapWidth Then x2 = x2 - game.Data.MapObj(omap).MapWidth - 1

				If x2 >= 0 And x2 <= game.Data.MapObj(omap).MapWidth Then
					For y1 = oy - 5 To oy + 5
						If y1 >= 0 And y1 <= game.Data.MapObj(omap).MapHeight Then

							fzocpts = 0
							tempzocpts = 0
							tempreconpts = 0

							dist = Distance(ox, oy, omap, x2, y1, omap, 9999)

							' The theater passed to GetUnitRecon comes from the centre hex: 1 if
							' that hex is sea, otherwise 0. Every hex in the box uses the centre's
							' theater.
							If game.Data.LandscapeTypeObj(game.Data.MapObj(omap).HexObj(ox, oy).LandscapeType).IsSea = True Then
								If dist > 0 And dist <= 4 Then
									' Recon falls off with distance through RuleVar(11..14).
									' Distance 0 reuses RuleVar(11), the same as distance 1, and
									' distance 5 or more gets nothing, even though the box reaches
									' 5. For example, a unit recon of 3 at distance 2 gives 3 *
									' RuleVar(12).
									tempreconpts = GetUnitRecon(unr, 1, dontcountair) * game.Data.RuleVar(10 + dist)
								ElseIf dist = 0 Then
									tempreconpts = GetUnitRecon(unr, 1, dontcountair) * game.Data.RuleVar(11)
								End If

							Else
								If dist > 0 And dist <= 4 Then
									tempreconpts = GetUnitRecon(unr, 0, dontcountair) * game.Data.RuleVar(10 + dist)
								ElseIf dist = 0 Then
									tempreconpts = GetUnitRecon(unr, 0, dontcountair) * game.Data.RuleVar(11)
								End If

								' ZOC is spread only from land hexes, using RuleVar(21..24) in the
								' same distance pattern as recon.
								If dist > 0 And dist <= 4 Then tempzocpts = tempzocpts + GetUnitZOC(unr) * game.Data.RuleVar(20 + dist)
								If dist = 0 Then tempzocpts = tempzocpts + GetUnitZOC(unr) * game.Data.RuleVar(21)
							End If

							If changezoc = True Then game.Data.MapObj(omap).HexObj(x2, y1).ZOCPts(regnr) -= tempzocpts
							game.Data.MapObj(omap).HexObj(x2, y1).ReconPts(regnr) -= tempreconpts

							' After the removal, hexes that are owned by regnr or next to friendly
							' ground are kept at least at RuleVar(8) recon.
							If ViewFriendlyHexNeighbourOrSelf(x2, y1, omap, regnr) = True Then
								If game.Data.MapObj(omap).HexObj(x2, y1).ReconPts(regnr) < game.Data.RuleVar(8) Then game.Data.MapObj(omap).HexObj(x2, y1).ReconPts(regnr) = game.Data.RuleVar(8)

							End If

							tempstore(x2, y1) = tempreconpts

						End If
					Next
				End If

			Next

			' Neighbour slots from 7 up to HexNeighbourCount are visited only when ConnectionCount
			' is above -1. Each one gets the unit's extra recon for that neighbour's landscape
			' type, here taken away again.
			If game.Data.MapObj(omap).HexObj(ox, oy).ConnectionCount > -1 Then
				For c = 7 To HexNeighbourCount(ox, oy, omap)
					Dim n As Coordinate = HexNeighbour(ox, oy, omap, c)
					If n.onmap = True Then
						tempreconpts = GetUnitExtraRecon(unr, -1, game.Data.MapObj(n.map).HexObj(n.x, n.y).LandscapeType, dontcountair)
						game.Data.MapObj(n.map).HexObj(n.x, n.y).ReconPts(regnr) -= tempreconpts

					End If
				Next c
			End If

		End If

		' Now do view ranges


		' Scan space around target location

		If x > -1 And y > -1 Then

			For x1 = x - 5 To x + 5
				Dim x2 As Integer = x1

				If game.Data.MapObj(map).MapLoop = True And x2 < 0 Then x2 = game.Data.MapObj(map).MapWidth + x2 + 1
				If game.Data.MapObj(map).MapLoop = True And x2 > game.Data.MapObj(map).MapWidth Then x2 = x2 - game.Data.MapObj(map).MapWidth - 1

				If x2 >= 0 And x2 <= game.Data.MapObj(map).MapWidth Then
					For y1 = y - 5 To y + 5
						If y1 >= 0 And y1 <= game.Data.MapObj(map).MapHeight Then

							fzocpts = 0
							tempzocpts = 0
							tempreconpts = 0


							dist = Distance(x, y, map, x2, y1, map, 9999)
							If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea = True Then

								' A positive overrulerecon replaces the unit's own recon as the
								' base value, with the same distance weighting.
								If overrulerecon > 0 Then
									If dist > 0 And dist <= 4 Then
										tempreconpts = overrulerecon * game.Data.RuleVar(10 + dist)
									ElseIf dist = 0 Then
										tempreconpts = overrulerecon * game.Data.RuleVar(11)
									End If
								Else

									If dist > 0 And dist <= 4 Then
										tempreconpts = GetUnitRecon(unr, 1, dontcountair) * game.Data.RuleVar(10 + dist)
									ElseIf dist = 0 Then
										tempreconpts = GetUnitRecon(unr, 1, dontcountair) * game.Data.RuleVar(11)
									End If

								End If

							Else

								If overrulerecon > 0 Then
									If dist > 0 And dist <= 4 Then
										tempreconpts = overrulerecon * game.Data.RuleVar(10 + dist)
									ElseIf dist = 0 Then
										tempreconpts = overrulerecon * game.Data.RuleVar(11)
									End If
								Else

									If dist > 0 And dist <= 4 Then
										tempreconpts = GetUnitRecon(unr, 0, dontcountair) * game.Data.RuleVar(10 + dist)
									ElseIf dist = 0 Then
										tempreconpts = GetUnitRecon(unr, 0, dontcountair) * game.Data.RuleVar(11)
									End If
								End If


								' ZOC is added only for a real unit, so a call with unr -1 and
								' overrulerecon changes recon alone.
								If unr > -1 Then
									If dist > 0 And dist <= 4 Then tempzocpts = tempzocpts + GetUnitZOC(unr) * game.Data.RuleVar(20 + dist)
									If dist = 0 Then tempzocpts = tempzocpts + GetUnitZOC(unr) * game.Data.RuleVar(21)
								End If

							End If


							' Mirrors the subtraction in the first phase, so a move shifts ZOC
							' rather than stacking it, provided changezoc matches in both halves.
							If changezoc = True Then game.Data.MapObj(map).HexObj(x2, y1).ZOCPts(regnr) += tempzocpts

							' Hexes near friendly ground are raised to the RuleVar(8) floor and
							' mark the map as having something visible.
							If ViewFriendlyHexNeighbourOrSelf(x2, y1, map, regnr) = True Then
								If game.Data.MapObj(map).HexObj(x2, y1).ReconPts(regnr) < game.Data.RuleVar(8) Then
									game.Data.MapObj(map).HexObj(x2, y1).ReconPts(regnr) = game.Data.RuleVar(8)
									game.Data.MapObj(map).CanSee = True
								End If

							End If

							If tempreconpts > 0 Then
								game.Data.MapObj(map).HexObj(x2, y1).ReconPts(regnr) += tempreconpts
								game.Data.MapObj(map).CanSee = True
							End If

							' MaxRecon keeps the highest recon the current turn's regime has had
							' on this hex. Allies of that regime, other than regnr, are then
							' raised to that value, which shares vision among allies.
							If game.Data.Turn > -1 Then
								If game.Data.MapObj(map).HexObj(x2, y1).ReconPts(game.Data.Turn) > game.Data.MapObj(map).HexObj(x2, y1).MaxRecon Then
									game.Data.MapObj(map).HexObj(x2, y1).MaxRecon = game.Data.MapObj(map).HexObj(x2, y1).ReconPts(game.Data.Turn)

									For co = 0 To game.Data.RegimeCounter
										If co <> regnr Then
											If game.HandyFunctionsObj.IsAlliedOrSelf(co, game.Data.Turn, True) = True Then
												If game.Data.MapObj(map).HexObj(x2, y1).MaxRecon > game.Data.MapObj(map).HexObj(x2, y1).ReconPts(co) Then game.Data.MapObj(map).HexObj(x2, y1).ReconPts(co) = game.Data.MapObj(map).HexObj(x2, y1).MaxRecon

											End If
										End If
									Next


								End If

							End If

							' When the hex is visible (recon at least 1) or the shroud is off, the
							' regime's last-known landscape, sprite and owner are refreshed.
							' SeeNow is set only when there is real recon, not merely because the
							' shroud is off.
							If game.Data.MapObj(map).HexObj(x2, y1).ReconPts(regnr) >= 1 Or game.Data.ShrowdOn = False Then

								game.Data.MapObj(map).CanSee = True

								If game.Data.MapObj(map).HexObj(x2, y1).ReconPts(regnr) >= 1 Then game.Data.MapObj(map).HexObj(x2, y1).SeeNow(regnr) = 1

								' perform check for intelligence on hex while passing by
								game.Data.MapObj(map).HexObj(x2, y1).LastLT(regnr) = game.Data.MapObj(map).HexObj(x2, y1).LandscapeType
								game.Data.MapObj(map).HexObj(x2, y1).LastSpr(regnr) = game.Data.MapObj(map).HexObj(x2, y1).SpriteNr
								game.Data.MapObj(map).HexObj(x2, y1).LastReg(regnr) = game.Data.MapObj(map).HexObj(x2, y1).Regime

							End If


						End If
					Next

				End If

			Next

			' Adds the extra recon to the connected neighbour slots, matching the removal in the
			' first phase, and applies the same MaxRecon and last-seen updates.
			If game.Data.MapObj(map).HexObj(x, y).ConnectionCount > -1 Then
				For c = 7 To HexNeighbourCount(x, y, map)
					Dim n As Coordinate = HexNeighbour(x, y, map, c)
					If n.onmap = True Then
						tempreconpts = GetUnitExtraRecon(unr, -1, game.Data.MapObj(n.map).HexObj(n.x, n.y).LandscapeType, dontcountair)
						If tempreconpts > 0 Then game.Data.MapObj(n.map).CanSee = True
						game.Data.MapObj(n.map).HexObj(n.x, n.y).ReconPts(regnr) += tempreconpts

						If game.Data.Turn > -1 Then
							If game.Data.MapObj(n.map).HexObj(n.x, n.y).ReconPts(game.Data.Turn) > game.Data.MapObj(n.map).HexObj(n.x, n.y).MaxRecon Then game.Data.MapObj(n.map).HexObj(n.x, n.y).MaxRecon = game.Data.MapObj(n.map).HexObj(n.x, n.y).ReconPts(game.Data.Turn)
						End If


						If game.Data.MapObj(n.map).HexObj(n.x, n.y).ReconPts(regnr) >= 1 Or game.Data.ShrowdOn = False Then

							game.Data.MapObj(n.map).CanSee = True

							If game.Data.MapObj(n.map).HexObj(n.x, n.y).ReconPts(regnr) >= 1 Then game.Data.MapObj(n.map).HexObj(n.x, n.y).SeeNow(regnr) = 1

							' perform check for intelligence on hex while passing by
							game.Data.MapObj(n.map).HexObj(n.x, n.y).LastLT(regnr) = game.Data.MapObj(n.map).HexObj(n.x, n.y).LandscapeType
							game.Data.MapObj(n.map).HexObj(n.x, n.y).LastSpr(regnr) = game.Data.MapObj(n.map).HexObj(n.x, n.y).SpriteNr
							game.Data.MapObj(n.map).HexObj(n.x, n.y).LastReg(regnr) = game.Data.MapObj(n.map).HexObj(n.x, n.y).Regime
						End If

					End If
				Next c
			End If


		End If

		' Perform ZOC line check to see if all cordons have been broken

		If map > -1 And x > -1 Then

			Dim counter As Integer
			' The whole window is checked four times in a row, so each conquest check in a later
			' pass sees the changes made by earlier checks in the same window.
			For counter = 0 To 3

				For x1 = x - 5 To x + 5
					Dim x2 As Integer = x1

					If game.Data.MapObj(map).MapLoop = True And x2 < 0 Then x2 = game.Data.MapObj(map).MapWidth + x2 + 1
					If game.Data.MapObj(map).MapLoop = True And x2 > game.Data.MapObj(map).MapWidth Then x2 = x2 - game.Data.MapObj(map).MapWidth - 1

					If x2 >= 0 And x2 <= game.Data.MapObj(map).MapWidth Then
						For y1 = y - 5 To y + 5
							If y1 >= 0 And y1 <= game.Data.MapObj(map).MapHeight Then

								' Test to see if all regimes that have ZOC still have ZOC
								If ZOCConquest = True Then game.HandyFunctionsObj.DoZOCConquest(x2, y1, map, regnr)

							End If
						Next
					End If

				Next

			Next
		End If

	End Sub

	''' <summary>
	''' Clears TempCanSee on every map from 0 to MapCounter.
	''' </summary>
	Sub ClearTempCanSee()
		For x = 0 To game.Data.MapCounter
			game.Data.MapObj(x).TempCanSee = False

		Next

	End Sub

	''' <summary>
	''' Flags each map used in the list and returns the list's first coordinate. If any entry is on
	''' the currently selected map, or the list is empty, it returns the current selection with
	''' onmap False instead. For example, with entries on maps 2 and 3 and map 0 selected, it
	''' returns the first map-2 coordinate. If map 0 is also in the list, it returns SelectX and
	''' SelectY.
	''' </summary>
	Function SetTempCanSee(ByVal coordl As CoordList) As Coordinate


		Dim store As Coordinate

		ClearTempCanSee()
		Dim onlymap As Integer = -1
		Dim onlymapcount As Integer = 0

		For x = 0 To coordl.counter
			game.Data.MapObj(coordl.coord(x).map).TempCanSee = True

			If onlymap = -1 Then
				onlymap = coordl.coord(x).map
				store = coordl.coord(x)
			End If

			If coordl.coord(x).map = game.EditObj.MapSelected Then onlymapcount = 1
		Next

		If onlymapcount = 1 Or onlymap = -1 Then
			store.x = game.SelectX
			store.y = game.SelectY
			store.map = game.EditObj.MapSelected
			store.onmap = False
			Return store
		Else
			Return store
		End If


	End Function

	''' <summary>
	''' Gives every named hex a label, and a location name takes priority over the hex name. The
	''' text is cut into 5-character pieces. Even pieces go to label slot 1 and odd pieces to slot
	''' 2, and the chain steps to neighbour 2 after slot 1 and neighbour 3 after slot 2. For
	''' example, "Abcdefghijkl" gives "Abcde" on the hex, "fghij" in slot 2 of its neighbour 2, and
	''' "kl" in slot 1 of that hex's neighbour 3. Existing labels are overwritten, and the chain
	''' stops at the map edge.
	''' </summary>
	Sub MakeAutoLabels(ByVal usetype As Integer)

		For co2 As Integer = 0 To game.Data.MapCounter
			For x = game.Data.MapObj(co2).MapWidth To 0 Step -1
				For y = 0 To game.Data.MapObj(co2).MapHeight

					Dim found As Integer = 0
					Dim name As String = ""
					Dim count As Integer = 0

					If Len(game.Data.MapObj(co2).HexObj(x, y).Name) > 0 Then
						found = 1
						name = game.Data.MapObj(co2).HexObj(x, y).Name
					End If

					If game.Data.MapObj(co2).HexObj(x, y).Location > -1 Then
						If Len(game.Data.LocObj(game.Data.MapObj(co2).HexObj(x, y).Location).Name) > 0 Then
							found = 1
							name = game.Data.LocObj(game.Data.MapObj(co2).HexObj(x, y).Location).Name

						End If
					End If

					Dim n As Coordinate
					n.onmap = True
					n.x = x
					n.y = y
					n.map = co2

					If found = 1 Then
						Do Until n.onmap = False Or Len(name) = 0
							' Adding 10 does not change the parity, so this just alternates with
							' count.
							If (count + 10) Mod 2 = 0 Then
								game.Data.MapObj(n.map).HexObj(n.x, n.y).LabelType1 = usetype
								game.Data.MapObj(n.map).HexObj(n.x, n.y).LabelText1 = Left(name, 5)
								name = Mid(name, 6)
								If Len(name) > 0 Then
									count += 1
									n = game.HandyFunctionsObj.HexNeighbour(n.x, n.y, n.map, 2)
								End If
							Else
								game.Data.MapObj(n.map).HexObj(n.x, n.y).LabelType2 = usetype
								game.Data.MapObj(n.map).HexObj(n.x, n.y).LabelText2 = Left(name, 5)
								name = Mid(name, 6)
								If Len(name) > 0 Then
									count += 1
									n = game.HandyFunctionsObj.HexNeighbour(n.x, n.y, n.map, 3)
								End If


							End If

						Loop
					End If


				Next y
			Next x
		Next co2

	End Sub

	''' <summary>
	''' Labels one chain of hexes starting at the given hex, with the same slot and neighbour
	''' alternation as MakeAutoLabels. A label type above 5 places one character per hex instead of
	''' five. If a slot already holds text and OverwriteOK is False, the name is emptied, which ends
	''' the chain there.
	''' </summary>
	Sub MakeSpecificAutoLabels(ByVal ix As Integer, ByVal iy As Integer, ByVal imap As Integer, ByVal usetype As Integer, ByVal tempstr As String, Optional ByVal OverwriteOK As Boolean = False)

		Dim found As Integer = 0
		Dim name As String = ""
		Dim count As Integer = 0

		found = 1
		name = tempstr

		Dim n As Coordinate
		n.onmap = True
		n.x = ix
		n.y = iy
		n.map = imap

		If found = 1 Then
			Do Until n.onmap = False OrElse Len(name) = 0
				If (count + 10) Mod 2 = 0 Then
					If Len(game.Data.MapObj(imap).HexObj(n.x, n.y).LabelText1) < 1 Or OverwriteOK = True Then
						game.Data.MapObj(imap).HexObj(n.x, n.y).LabelType1 = usetype
						If usetype <= 5 Then
							game.Data.MapObj(imap).HexObj(n.x, n.y).LabelText1 = Left(name, 5)
							name = Mid(name, 6)
						Else
							game.Data.MapObj(imap).HexObj(n.x, n.y).LabelText1 = Left(name, 1)
							name = Mid(name, 2)
						End If

						If Len(name) > 0 Then
							count += 1
							n = game.HandyFunctionsObj.HexNeighbour(n.x, n.y, n.map, 2)
						End If
					Else
						name = ""
					End If


				Else
					If Len(game.Data.MapObj(imap).HexObj(n.x, n.y).LabelText2) < 1 Or OverwriteOK = True Then
						game.Data.MapObj(imap).HexObj(n.x, n.y).LabelType2 = usetype
						If usetype <= 5 Then
							game.Data.MapObj(imap).HexObj(n.x, n.y).LabelText2 = Left(name, 5)
							name = Mid(name, 6)
						Else
							game.Data.MapObj(imap).HexObj(n.x, n.y).LabelText2 = Left(name, 1)
							name = Mid(name, 2)
						End If

						If Len(name) > 0 Then
							count += 1
							n = game.HandyFunctionsObj.HexNeighbour(n.x, n.y, n.map, 3)
						End If
					Else
						name = ""
					End If


				End If

			Loop
		End If


	End Sub

	' This sub scans through all the units in a hex and sets ZOC and recon for them
	Sub SetHexReconAndZOC(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer)

		' Only units of regnr, or of a relation-2 regime when RuleVar(328) = 1, are counted. Only
		' units with PreDef -1 are counted. Each is added at its own stored position with origin
		' -1, so nothing is subtracted first and no conquest check runs.
		For hu As Integer = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
			Dim unr As Integer = game.Data.MapObj(map).HexObj(x, y).UnitList(hu)
			Dim own As Integer = 0
			If game.Data.UnitObj(unr).Regime = regnr Then own = 1

			If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(unr).Regime) = 2 And game.Data.RuleVar(328) = 1 Then
				own = 1
			End If

			If own = 1 Then
				If game.Data.UnitObj(unr).PreDef = -1 Then

					SetHexReconAndZOCUnitMoves(-1, -1, -1, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, regnr, unr, False, False, True, 0)

				End If

			End If
		Next


	End Sub


	''' <summary>
	''' Returns a visibility score. It returns 1000 when fog of war is off, during round 0 without
	''' firstroundcheck, for relation-2 regimes under RuleVar(328), or for the unit's own regime. It
	''' returns 9999 when byregnr has any unit in the hex, which is checked before the same-regime
	''' test, and 0 for byregnr -1. Otherwise it returns recon - hide + 1. For example, recon 10
	''' against a hide total of 7 gives 4. RuleVar(816) = 1 forces the last case to 0.
	''' </summary>
	Function CanWeSeeUnit(ByVal unr As Integer, ByVal byregnr As Integer) As Integer

		Dim recon As Integer

		If game.Data.Round = 0 And game.EditObj.firstroundcheck = False Then
			Return 1000
		End If

		If game.Data.FOWOn = False Then
			Return 1000
		End If

		If byregnr > -1 AndAlso game.Data.RegimeObj(byregnr).RegimeRel(game.Data.UnitObj(unr).Regime) = 2 And game.Data.RuleVar(328) = 1 Then
			Return 1000
		End If

		If byregnr = -1 Then
			Return 0
		End If

		recon = 0

		Dim x As Integer = game.Data.UnitObj(unr).X
		Dim y As Integer = game.Data.UnitObj(unr).Y
		Dim m As Integer = game.Data.UnitObj(unr).Map
		Dim regnr1 As Integer = game.Data.UnitObj(unr).Regime

		For hu As Integer = 0 To game.Data.MapObj(m).HexObj(x, y).UnitCounter

			If game.Data.UnitObj(game.Data.MapObj(m).HexObj(x, y).UnitList(hu)).Regime = byregnr Then Return 9999

		Next

		If regnr1 = byregnr Then Return 1000


		' The regime whose turn it is uses MaxRecon, which holds the best value shared among
		' allies, instead of its own ReconPts.
		If byregnr = game.Data.Turn Then
			recon = game.Data.MapObj(m).HexObj(x, y).MaxRecon
		Else
			recon = game.Data.MapObj(m).HexObj(x, y).ReconPts(byregnr)
		End If

		Dim hide As Integer = game.HandyFunctionsObj.GetUnitHide(unr) + game.Data.RuleVar(9) + game.Data.LandscapeTypeObj(game.Data.MapObj(m).HexObj(x, y).LandscapeType).HidePts

		Dim tempstore As Integer = recon - hide + 1
		If game.Data.RuleVar(816) = 1 Then tempstore = 0
		Return tempstore

	End Function

	''' <summary>
	''' Sums Qty * ReconPts over the unit's subformations whose type theater equals the requested
	''' one or is 2, leaving theater 2 out when dontdoair is set. For example, 3 of a theater-0 type
	''' with recon 2 plus 1 of a theater-2 type with recon 5 give 11 for theater 0, 6 with
	''' dontdoair, and 5 for theater 1. A unit with no subformations returns 0.
	''' </summary>
	Function GetUnitRecon(ByVal unr As Integer, ByVal theater As Integer, Optional ByVal dontdoair As Boolean = False) As Integer

		Dim store As Integer

		If game.Data.UnitObj(unr).SFCount > -1 Then

			For co As Integer = 0 To game.Data.UnitObj(unr).SFCount
				Dim sf As Integer = game.Data.UnitObj(unr).SFList(co)
				Dim ownptheater As Integer = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater

				Dim doit As Integer = 0
				If theater = ownptheater Or ownptheater = 2 Then doit = 1
				If ownptheater = 2 And dontdoair = True Then doit = 0

				If doit = 1 Then
					store += (game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).ReconPts)
				End If

			Next

			Return store
		Else
			Return 0
		End If
	End Function

#End Region


End Class
