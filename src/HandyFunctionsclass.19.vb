' Picks or creates the unit that receives newly produced troops at a location, and sums
' production, transport capacity and interdiction figures. It also builds supply-cost layers by
' running MakeMovePrediction2 and merging its TempValue grid into EditObj.TempSup and
' TempSupCameFrom. It copies subformation type data from a source type and walks HQ chains for
' replacement percentages. It derives staff-based combat and morale multipliers, with
' GetStaffNeeded supplying the denominator for GetCombatImprovePercent. Everything reads and
' writes the shared game.Data and game.EditObj state.
Option Strict Off
Option Explicit On

Imports System.Math
Imports ICSharpCode
Imports irrKlang
Imports System.Collections.Generic
Partial Public Class HandyFunctionsclass

	''' <summary>
	''' Tries candidates on the hex in a fixed order and returns the first stage that yields one.
	''' The order is: an HQ, then a unit that passes CanAddTroops and HasUnitNavySF, then the
	''' HQ-matching or any-fit stages for a human player, or the AI-goal stage for an AI regime. If
	''' none fits, it creates a new unit. Inside each stage the last matching unit in UnitList wins,
	''' because HQ is overwritten on every match. It returns -1 when nothing fits and a new unit
	''' cannot be afforded.
	''' </summary>
	Function GetNavyUnitForProduction(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal sftype As Integer, ByVal ppl As Integer, ByVal movetype As Integer) As Integer
		Dim unitloop As Integer
		Dim unr As Integer
		Dim loc As Integer
		Dim HQ As Integer = -1
		Dim cx As Integer

		' A hex without a location shows a message box, and End then stops the whole application.
		loc = game.Data.MapObj(map).HexObj(x, y).Location
		If loc = -1 Then
			MsgBox("Location does not exist", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
			End
		End If

		'check if a HQ there
		If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
			For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
				unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
				If game.Data.UnitObj(unr).IsHQ Then HQ = unr
			Next
		End If

		If HQ > -1 Then Return HQ

		'same unit type
		If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
			For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
				unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
				' Room check: subformations plus passengers plus the new one must stay under 6.
				' With SFCount 3 and PassengerCounter 1, 3+1+1=5 passes. HQs skip this limit.
				If game.Data.UnitObj(unr).SFCount + game.Data.UnitObj(unr).PassengerCounter + 1 < 6 Or game.Data.UnitObj(unr).IsHQ Then
					If CanAddTroops(unr, sftype, ppl, movetype) = True Then
						If HasUnitNavySF(unr) Then HQ = unr
					End If
				End If
			Next
		End If

		If HQ > -1 Then Return HQ

		' Depends on whether the regime whose turn it is is AI-controlled, not on the hex owner.
		' The HQ-matching stage below runs only when RuleVar(332) is 0.
		If game.Data.RegimeObj(game.Data.Turn).AI = False Then 'player only
			'unit of the same HQ
			If game.Data.RuleVar(332) = 0 Then
				If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
					For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
						unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
						If game.Data.UnitObj(unr).HQ = game.Data.LocObj(loc).HQ Then
							If game.Data.UnitObj(unr).SFCount + game.Data.UnitObj(unr).PassengerCounter + 1 < 6 Or game.Data.UnitObj(unr).IsHQ Then
								If CanAddTroops(unr, sftype, ppl, movetype) = True Then HQ = unr
							End If
						End If
					Next
				End If
			End If
			If HQ > -1 Then Return HQ

			If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
				For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
					unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
					If game.Data.UnitObj(unr).SFCount + game.Data.UnitObj(unr).PassengerCounter + 1 < 6 Or game.Data.UnitObj(unr).IsHQ Then
						If CanAddTroops(unr, sftype, ppl, movetype) = True Then HQ = unr
					End If
				Next
			End If
			If HQ > -1 Then Return HQ
		Else
			'need unit of size then
			If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
				For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
					unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
					' Only units with no subformations whose AIUnitGoal is 8, 9 or 10 qualify
					' here. With SFCount -1, the size test reduces to PassengerCounter < 6.
					If game.Data.UnitObj(unr).SFCount = -1 Then
						If game.Data.UnitObj(unr).AIUnitGoal = 8 Or game.Data.UnitObj(unr).AIUnitGoal = 9 Or game.Data.UnitObj(unr).AIUnitGoal = 10 Then
							If game.Data.UnitObj(unr).SFCount + game.Data.UnitObj(unr).PassengerCounter + 1 < 6 Or game.Data.UnitObj(unr).IsHQ Then
								If CanAddTroops(unr, sftype, ppl, movetype) = True Then HQ = unr
							End If
						End If
					End If
				Next
			End If
			If HQ > -1 Then Return HQ
		End If

		' A new unit is created only when the hex owner's ResPts reach RuleVar(46). ResPts are not
		' changed here.
		If game.Data.RegimeObj(game.Data.MapObj(map).HexObj(x, y).Regime).ResPts >= game.Data.RuleVar(46) Then
			game.ProcessingObj.NewUnit(x, y, 0, False, game.Data.MapObj(map).HexObj(x, y).Regime)
			' Relies on NewUnit putting the new unit at the highest index. The unit gets the
			' location's HQ and SetAPToZero = 1.
			unr = game.Data.UnitCounter
			game.Data.UnitObj(unr).HQ = game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).HQ
			game.Data.UnitObj(unr).SetAPToZero = 1
			Return unr
		Else
			Return -1
		End If
	End Function

	''' <summary>
	''' Follows the same staged search as GetNavyUnitForProduction, with two differences. The second
	''' stage also requires HasUnitSFType for the produced type. The player branch has no
	''' RuleVar(332) HQ-matching stage.
	''' </summary>
	Function GetAnyUnitForProduction(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal sftype As Integer, ByVal ppl As Integer, ByVal movetype As Integer) As Integer
		Dim unitloop As Integer
		Dim unr As Integer
		Dim loc As Integer
		Dim HQ As Integer = -1
		Dim cx As Integer

		loc = game.Data.MapObj(map).HexObj(x, y).Location
		If loc = -1 Then
			MsgBox("Location does not exist", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
			End
		End If

		'check if a HQ there
		If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
			For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
				unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
				If game.Data.UnitObj(unr).IsHQ Then HQ = unr
			Next
		End If

		If HQ > -1 Then Return HQ

		'same unit type
		If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
			For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
				unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
				If HasUnitSFType(unr, sftype) Then
					If CanAddTroops(unr, sftype, ppl, movetype) = True Then
						If HasUnitNavySF(unr) Then HQ = unr
					End If
				End If
			Next
		End If

		If HQ > -1 Then Return HQ

		If game.Data.RegimeObj(game.Data.Turn).AI = False Then 'player only
			'unit of the same HQ
			If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
				For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
					unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
					If game.Data.UnitObj(unr).SFCount + game.Data.UnitObj(unr).PassengerCounter + 1 < 6 Or game.Data.UnitObj(unr).IsHQ Then
						If CanAddTroops(unr, sftype, ppl, movetype) = True Then HQ = unr
					End If
				Next
			End If
			If HQ > -1 Then Return HQ
		Else
			'need unit of size then
			If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
				For unitloop = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
					unr = game.Data.MapObj(map).HexObj(x, y).UnitList(unitloop)
					If game.Data.UnitObj(unr).SFCount = -1 Then
						If game.Data.UnitObj(unr).AIUnitGoal = 8 Or game.Data.UnitObj(unr).AIUnitGoal = 9 Or game.Data.UnitObj(unr).AIUnitGoal = 10 Then
							If game.Data.UnitObj(unr).SFCount + game.Data.UnitObj(unr).PassengerCounter + 1 < 6 Or game.Data.UnitObj(unr).IsHQ Then
								If CanAddTroops(unr, sftype, ppl, movetype) = True Then HQ = unr
							End If
						End If
					End If
				Next
			End If
			If HQ > -1 Then Return HQ
		End If

		If game.Data.RegimeObj(game.Data.MapObj(map).HexObj(x, y).Regime).ResPts >= game.Data.RuleVar(46) Then
			game.ProcessingObj.NewUnit(x, y, 0, False, game.Data.MapObj(map).HexObj(x, y).Regime)
			unr = game.Data.UnitCounter
			game.Data.UnitObj(unr).HQ = game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).HQ
			game.Data.UnitObj(unr).SetAPToZero = 1
			Return unr
		Else
			Return -1
		End If
	End Function


	''' <summary>
	''' Sums the four ProdPercent slots 0..3. For example, 50, 30, 20 and 0 give 100.
	''' </summary>
	Function GetProdTotalPercent(ByVal locnr As Integer) As Integer
		Dim total As Integer
		Dim loop0 As Integer

		For loop0 = 0 To 3
			total += game.Data.LocObj(locnr).ProdPercent(loop0)
		Next

		Return total
	End Function

	''' <summary>
	''' Adds Cap * Qty for subformations whose type theater equals the argument. Two matching
	''' subformations with Cap 5 × Qty 3 and Cap 2 × Qty 4 give 23. A unit with no subformations
	''' returns 0.
	''' </summary>
	Function GetCapPts(ByVal unr As Integer, ByVal theater As Integer) As Integer
		Dim CapPts As Integer
		Dim c As Integer
		Dim sf As Integer, sftype As Integer

		If game.Data.UnitObj(unr).SFCount > -1 Then
			For c = 0 To game.Data.UnitObj(unr).SFCount
				sf = game.Data.UnitObj(unr).SFList(c)
				sftype = game.Data.SFObj(sf).Type
				If game.Data.SFTypeObj(sftype).Theater = theater Then CapPts += game.Data.SFTypeObj(sftype).Cap * game.Data.SFObj(sf).Qty
			Next
		End If

		Return CapPts
	End Function

	''' <summary>
	''' Counts only theater-2 subformation types that are not BackBench, weighting PowerPts by Qty.
	''' </summary>
	Function GetInterdictPower(ByVal unr As Integer) As Integer
		Dim p As Integer
		Dim c As Integer
		Dim sf As Integer, sftype As Integer

		If game.Data.UnitObj(unr).SFCount > -1 Then
			For c = 0 To game.Data.UnitObj(unr).SFCount
				sf = game.Data.UnitObj(unr).SFList(c)
				sftype = game.Data.SFObj(sf).Type
				If game.Data.SFTypeObj(sftype).Theater = 2 And game.Data.SFTypeObj(sftype).BackBench = False Then p += game.Data.SFTypeObj(sftype).PowerPts * game.Data.SFObj(sf).Qty
			Next
		End If

		Return p

	End Function


	''' <summary>
	''' TempSup starts as 9999 everywhere, and unr = -1 leaves it that way.
	''' </summary>
	Sub MakeSupplyLayer(ByVal unr As Integer, Optional ByVal enemypenalty As Boolean = False)
		Dim x As Integer, y As Integer, map As Integer

		Dim v As Integer
		Dim SupplyRange As Integer
		Dim hexlist As SimpleList
		Dim lastsupply As Integer
		Dim unrloop3 As Integer
		Dim hq As Integer

		RedimTempSup(9999)
		RedimTempSupCameFrom()

		game.EditObj.SupplyPath = Nothing
		game.EditObj.RightClickX = -1

		If unr > -1 Then
			SupplyRange = game.Data.RuleVar(99)

			'Make a temp list of all the supply hexes (hexlist)
			hq = game.Data.UnitObj(unr).HQ
			hexlist = New SimpleList
			game.HandyFunctionsObj.RedimTempValue(0)

			' With RuleVar(324) = 1, the HQ chain is collected from the direct HQ upward. It is
			' then processed from the topmost HQ down, so each layer is offset by the accumulated
			' cost from above.
			If game.Data.RuleVar(324) = 1 Then
				Do While hq > -1
					hexlist.Add(hq, 0)
					hq = game.Data.UnitObj(hq).HQ
				Loop

				For v = hexlist.Counter To 0 Step -1
					unrloop3 = hexlist.Id(v)
					' For every HQ except the top one, lastsupply is the cost at this HQ's hex as
					' read from the previous, already offset layer. That is the cost of reaching
					' this HQ from the top of the chain.
					If v < hexlist.Counter Then lastsupply = game.EditObj.TempValue(game.Data.UnitObj(unrloop3).Map).Value(game.Data.UnitObj(unrloop3).X, game.Data.UnitObj(unrloop3).Y)

					MakeMovePrediction2(game.Data.UnitObj(unrloop3).Regime, SupplyRange, 99, game.Data.RuleVar(3), game.Data.UnitObj(unrloop3).X, game.Data.UnitObj(unrloop3).Y, game.Data.UnitObj(unrloop3).Map, True, True, True, True, True, True, False, False, False, enemypenalty, True, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

					' Stops walking down the chain once the unit's own hex costs more than
					' RuleVar(3) from the current HQ. Later layers then use whatever lastsupply
					' held at that moment.
					If game.EditObj.TempValue(game.Data.UnitObj(unr).Map).Value(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y) > game.Data.RuleVar(3) Then Exit For	'now if it is far, this can get messy

					' Shifts the whole grid by the chain cost. For example, if the top HQ reaches
					' this HQ at cost 10, every cell of this HQ's layer gains 10.
					If v < hexlist.Counter Then
						'add the last one before the unit movement disaster
						'this will kill the move if it is an enemy hex that is overstacked or have an enemy ZOC
						For map = 0 To game.Data.MapCounter
							For x = 0 To game.Data.MapObj(map).MapWidth
								For y = 0 To game.Data.MapObj(map).MapHeight
									game.EditObj.TempValue(map).Value(x, y) += lastsupply
								Next
							Next
						Next
					End If

					' Remembers the unit's hex cost in this layer. Adding it to the unit's own
					' layer after the loop chains the costs.
					lastsupply = game.EditObj.TempValue(game.Data.UnitObj(unr).Map).Value(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
				Next
			End If

			'if we got back here, then there is no disaster!
			MakeMovePrediction2(game.Data.UnitObj(unr).Regime, SupplyRange, 99, game.Data.RuleVar(3), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, True, True, True, True, False, False, False, enemypenalty, True, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

			If game.Data.RuleVar(324) = 1 Then
				For map = 0 To game.Data.MapCounter
					For x = 0 To game.Data.MapObj(map).MapWidth
						For y = 0 To game.Data.MapObj(map).MapHeight
							game.EditObj.TempValue(map).Value(x, y) += lastsupply
						Next
					Next
				Next
			End If

			' The merge copies only cells that TempSup still holds at 9999 or more and that
			' TempValue reached below 9999. The route data comes from TempCameFrom at the same
			' time.
			For map = 0 To game.Data.MapCounter
				For x = 0 To game.Data.MapObj(map).MapWidth
					For y = 0 To game.Data.MapObj(map).MapHeight
						If game.EditObj.TempSup(map).Value(x, y) > 9998 And game.EditObj.TempValue(map).Value(x, y) < 9999 Then game.EditObj.TempSup(map).Value(x, y) = game.EditObj.TempValue(map).Value(x, y) : game.EditObj.TempSupCameFrom(map).Value(x, y) = game.EditObj.TempCameFrom(map).Value(x, y)
					Next
				Next
			Next
		End If
	End Sub

	''' <summary>
	''' Builds the same merged layer from a single hex rather than from a unit and its HQ chain. An
	''' ownerless hex uses the regime whose turn it is. The sixth flag passed is False here, where
	''' MakeSupplyLayer passes True.
	''' </summary>
	Sub MakeSupplyLayer2(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal enemypenalty As Boolean = False)
		Dim c1 As Integer, c2 As Integer, c3 As Integer
		Dim SupplyRange As Integer
		Dim regnr As Integer

		game.EditObj.SupplyPath = Nothing
		game.EditObj.RightClickX = -1

		RedimTempSup(9999)
		RedimTempSupCameFrom()

		SupplyRange = game.Data.RuleVar(99)
		regnr = game.Data.MapObj(map).HexObj(x, y).Regime
		If regnr = -1 Then regnr = game.Data.Turn

		MakeMovePrediction2(regnr, SupplyRange, 99, game.Data.RuleVar(3), x, y, map, True, True, True, True, True, False, False, False, False, enemypenalty, True, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

		For c1 = 0 To game.Data.MapCounter
			For c2 = 0 To game.Data.MapObj(c1).MapWidth
				For c3 = 0 To game.Data.MapObj(c1).MapHeight
					If game.EditObj.TempSup(c1).Value(c2, c3) > 9998 And game.EditObj.TempValue(c1).Value(c2, c3) < 9999 Then game.EditObj.TempSup(c1).Value(c2, c3) = game.EditObj.TempValue(c1).Value(c2, c3) : game.EditObj.TempSupCameFrom(c1).Value(c2, c3) = game.EditObj.TempCameFrom(c1).Value(c2, c3)
				Next
			Next
		Next
	End Sub

	''' <summary>
	''' Counts the other regimes whose RegimeRel from regnr is 1 or more; regnr itself is skipped.
	''' There is no declared return type, so the Integer comes back as Object under Option Strict
	''' Off.
	''' </summary>
	Function NumberOfPeaces(ByVal regnr As Integer)
		Dim regloop As Integer
		Dim counter As Integer
		For regloop = 0 To game.Data.RegimeCounter
			If regloop <> regnr Then
				If game.Data.RegimeObj(regnr).RegimeRel(regloop) >= 1 Then counter = counter + 1
			End If
		Next
		Return counter
	End Function

	''' <summary>
	''' Types are handled in index order. A type copying from a later type that itself copies
	''' receives that source's values from before its own rewrite.
	''' </summary>
	Sub SFCopyDataFrom()
		Dim loop1 As Integer
		Dim copyloop As Integer
		Dim type As Integer
		Dim peopleloop As Integer
		Dim name As String, picfn As String, symbolfn As String

		Dim PeopleGroup(19) As Boolean
		For type = 0 To game.Data.SFTypeCounter
			If game.Data.SFTypeObj(type).CopyDataFrom > -1 Then

				For peopleloop = 0 To 19
					PeopleGroup(peopleloop) = game.Data.SFTypeObj(type).PeopleGroup(peopleloop)
				Next

				name = game.Data.SFTypeObj(type).Name
				picfn = game.Data.SFTypeObj(type).PicFileName
				symbolfn = game.Data.SFTypeObj(type).SymbolFileName
				copyloop = game.Data.SFTypeObj(type).CopyDataFrom

				' Clone replaces the whole object, so the saved fields are written back
				' afterwards, and sprites are reloaded to match the restored file names.
				game.Data.SFTypeObj(type) = game.Data.SFTypeObj(game.Data.SFTypeObj(type).CopyDataFrom).Clone

				For peopleloop = 0 To 19
					game.Data.SFTypeObj(type).PeopleGroup(peopleloop) = PeopleGroup(peopleloop)
				Next

				game.Data.SFTypeObj(type).Name = name
				game.Data.SFTypeObj(type).PicFileName = picfn
				game.Data.SFTypeObj(type).SymbolFileName = symbolfn
				game.Data.SFTypeObj(type).CopyDataFrom = copyloop
				game.Data.SFTypeObj(type).LoadSprites()
			End If
		Next
	End Sub

	''' <summary>
	''' Walks HQ links upward for at most 99 steps, which guards against cyclic chains. It is True
	''' only when some HQ above unr is hq. It is False when unr is hq itself or when the chain ends
	''' first.
	''' </summary>
	Function IsUnitInHQChain(ByVal unr As Integer, ByVal hq As Integer) As Boolean
		Dim c As Integer
		Do While game.Data.UnitObj(unr).HQ > -1
			c += 1
			If c > 99 Then Return False
			If unr = hq Then Return False
			If game.Data.UnitObj(unr).HQ = hq Then Return True
			unr = game.Data.UnitObj(unr).HQ
		Loop

		Return False
	End Function

	''' <summary>
	''' Multiplies 100 by SOReplacementPercent/100 for each unit from unr upward, up to and
	''' including hq. A unit without an HQ ends the loop before its own percent is applied. For
	''' example, unit 80 and HQ 50 give 100 → 80 → 40. The result is rounded back to Integer at each
	''' step.
	''' </summary>
	Function GetUnitCumulativeReplacement(ByVal unr As Integer, ByVal hq As Integer) As Integer
		Dim loop1 As Integer
		Dim ReplacementPercent As Integer = 100
		Do While game.Data.UnitObj(unr).HQ > -1
			loop1 += 1
			ReplacementPercent *= (game.Data.UnitObj(unr).SOReplacementPercent / 100)
			If loop1 > 99 Then Return ReplacementPercent
			If unr = hq Then Return ReplacementPercent
			unr = game.Data.UnitObj(unr).HQ
		Loop
		Return ReplacementPercent
	End Function

	''' <summary>
	''' Returns the StaffCombatMod average weighted by StaffPts × Qty, or 0 when there is no staff.
	''' unr = -1 returns Nothing, which becomes 0 as a Single.
	''' </summary>
	Function GetStaffCombatMod(ByVal unr As Integer) As Single
		Dim c As Integer, TotalStaff As Integer, PtsAdded As Integer
		Dim Ratio As Single
		Dim histnr As Integer

		If unr = -1 Then Return Nothing
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For c = 0 To game.Data.UnitObj(unr).SFCount
				TotalStaff += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Qty
				PtsAdded += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffCombatMod
			Next
		End If
		If TotalStaff > 0 Then Ratio = PtsAdded / TotalStaff Else Ratio = 0

		histnr = game.Data.UnitObj(unr).Historical
		If histnr > -1 Then
			If game.Data.HistoricalUnitObj(histnr).StaffSize > 0 Then

				' When group power exceeds the historical StaffSize, CombatMod is diluted. For
				' example, CombatMod 20, StaffSize 100 and power 200 give 100 + 20 × 0.5 = 110, so
				' Ratio is multiplied by 1.10.
				If GetGroupPowerPoints(unr) > game.Data.HistoricalUnitObj(histnr).StaffSize Then
					Ratio *= (100 + (game.Data.HistoricalUnitObj(histnr).CombatMod * (game.Data.HistoricalUnitObj(histnr).StaffSize / GetGroupPowerPoints(unr)))) / 100
				Else
					Ratio *= (100 + game.Data.HistoricalUnitObj(histnr).CombatMod) / 100
				End If
			End If
		End If

		Return Ratio
	End Function

	Function GetCombatImprovePercent(ByVal unr As Integer) As Single
		Dim c As Integer
		Dim histnr As Integer
		Dim combatmod As Integer, staff As Integer, totalstaffneeded As Integer, staffsize As Integer

		Dim improvepercent As Integer

		Dim count As Integer, matrix As Integer

		Dim totalmatrix As Integer, ptsadd As Integer
		Dim improvepercentmatrix As Integer

		' Non-HQ units are scored through their HQ. With no HQ or no historical record, the
		' neutral multiplier 1 is returned.
		If game.Data.UnitObj(unr).IsHQ = False Then unr = game.Data.UnitObj(unr).HQ

		If unr = -1 Then Return 1

		histnr = game.Data.UnitObj(unr).Historical
		If histnr = -1 Then Return 1

		staff = game.HandyFunctionsObj.GetStaffPoints(unr)
		totalstaffneeded = game.HandyFunctionsObj.GetStaffNeeded(unr)
		' Keeps the staff/needed ratio from dividing by zero when the group holds no theater-0
		' non-staff power.
		If totalstaffneeded = 0 Then totalstaffneeded = 1
		staffsize = game.Data.HistoricalUnitObj(histnr).StaffSize

		If game.Data.UnitObj(unr).Historical > -1 Then
			If game.Data.HistoricalUnitObj(histnr).StaffSize > 0 Then
				If totalstaffneeded > game.Data.HistoricalUnitObj(histnr).StaffSize Then
					combatmod = game.Data.HistoricalUnitObj(histnr).CombatMod * Min(1, game.Data.HistoricalUnitObj(histnr).StaffSize / totalstaffneeded)
				Else
					combatmod = game.Data.HistoricalUnitObj(histnr).CombatMod
				End If
			End If
		End If

		If game.Data.UnitObj(unr).SFCount > -1 Then
			For c = 0 To game.Data.UnitObj(unr).SFCount
				totalmatrix += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Qty
				' Each subformation adds its staff weight scaled by Xp/100, StaffCombatMod and the
				' staff coverage ratio capped at 1. ptsadd is rounded to Integer on every
				' addition.
				ptsadd += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Qty * (game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffCombatMod * Min(1, staff / totalstaffneeded)
			Next
		End If

		If totalmatrix > 0 Then improvepercentmatrix = 100 * (ptsadd / totalmatrix) Else improvepercentmatrix = 0
		improvepercent = improvepercentmatrix * ((100 + combatmod) / 100)

		' Adds RuleVar(140) scaled by staff coverage, then turns the percent into a multiplier.
		' For example, a matrix of 30 plus 10 from this term returns (40 + 100) / 100 = 1.4.
		improvepercentmatrix += 100 * game.Data.RuleVar(140) * Min(1, staff / totalstaffneeded)
		Return (improvepercentmatrix + 100) / 100

	End Function

	''' <summary>
	''' Mirrors GetStaffCombatMod but uses StaffMoraleMod and the historical MoraleMod.
	''' </summary>
	Function GetStaffMoraleMod(ByVal unr As Integer) As Single
		Dim c As Integer, TotalStaff As Integer, PtsAdded As Integer
		Dim Ratio As Single
		Dim histnr As Integer

		If unr = -1 Then Return Nothing
		If game.Data.UnitObj(unr).SFCount > -1 Then
			For c = 0 To game.Data.UnitObj(unr).SFCount
				TotalStaff += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Qty
				PtsAdded += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).StaffMoraleMod
			Next
		End If
		If TotalStaff > 0 Then Ratio = PtsAdded / TotalStaff Else Ratio = 0

		histnr = game.Data.UnitObj(unr).Historical
		If histnr > -1 Then
			If game.Data.HistoricalUnitObj(histnr).StaffSize > 0 Then

				If GetGroupPowerPoints(unr) > game.Data.HistoricalUnitObj(histnr).StaffSize Then
					Ratio *= (100 + (game.Data.HistoricalUnitObj(histnr).MoraleMod * (game.Data.HistoricalUnitObj(histnr).StaffSize / GetGroupPowerPoints(unr)))) / 100
				Else
					Ratio *= (100 + game.Data.HistoricalUnitObj(histnr).MoraleMod) / 100
				End If
			End If
		End If

		Return Ratio
	End Function

	''' <summary>
	''' Scans every unit and counts unr plus the units whose HQ is unr. Only subformations with
	''' StaffPts below 1 and theater 0 count, weighted by PowerPts × Qty.
	''' </summary>
	Function GetStaffNeeded(ByVal unr As Integer) As Integer
		Dim loop3 As Integer, loop1 As Integer
		Dim PtsAdded As Integer

		For loop3 = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(loop3).HQ = unr Or loop3 = unr Then
				For loop1 = 0 To game.Data.UnitObj(loop3).SFCount
					If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(loop3).SFList(loop1)).Type).StaffPts < 1 Then
						' Subordinate HQs are skipped so that their own troops are not counted,
						' while unr's own troops always count.
						If loop3 = unr Or game.Data.UnitObj(loop3).IsHQ = False Then
							If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(loop3).SFList(loop1)).Type).Theater = 0 Then PtsAdded += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(loop3).SFList(loop1)).Type).PowerPts * game.Data.SFObj(game.Data.UnitObj(loop3).SFList(loop1)).Qty
						End If
					End If
				Next
			End If
		Next

		Return PtsAdded
	End Function

End Class
