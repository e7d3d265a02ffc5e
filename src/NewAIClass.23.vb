' Estimates combat strength on map hexes for the AI: defender scores against an attacking
' subformation type, defending power with entrenchment, artillery and stacking adjustments, own
' and enemy attack power prognosed into a hex, and composition percentages of a single unit. Each
' method sums over one of three sources: the hex's UnitList, the whole UnitObj array, or the
' MoveMatrixUnit/EnemyMatrixUnit lists filled elsewhere in the class. Planned positions live in
' TempX/TempY and real ones in X/Y; TempX = -1 marks a unit with no planned move. The two attack
' estimators set game.EditObj order, target and unit-list fields before calling the
' concentric-bonus and max-stack prognosis helpers, then reset only TargetX/TargetY to -1.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass

	
	''' <summary>
	''' Returns a weighted average of CombatMatrix(attsftype, type) over the defending
	''' subformations, weighted by Qty*PowerPts, with BackBench subformations counting a quarter.
	''' Example: 10 x 5 pts at matrix 2 gives 100 of 50, plus a BackBench 4 x 10 at matrix 1 gives
	''' 10 of 10, so 110/60 = 1.83. An empty hex, or one with a zero weighted score, returns 1
	''' rather than 0.
	''' </summary>
	Public Function GetAverageCombatScore(ByVal attsftype As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal isArtilleryattack As Boolean = False, Optional ByVal EnemyVersusTempLocs As Boolean = False) As Single
		
		Dim ListA As Integer
		Dim ListB As Integer
		Dim sf As Integer
		Dim unit As Integer
		Dim totpts As Integer
		GetAverageCombatScore = 0
		Dim ret As Single
		ret = 0
		Dim temppts As Integer
		temppts = 0
		Dim un As Integer
		Dim MoveMatrixCount As Integer
		' The default branch reads units actually on the hex; the other branch scans the
		' planned-move list for units whose TempX/TempY equals the hex, and it applies no
		' artillery reduction.
		If Not EnemyVersusTempLocs Then
			For ListA = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
				un = game.Data.MapObj(0).HexObj(x, y).UnitList(ListA)
				For ListB = 0 To game.Data.UnitObj(un).SFCount
					sf = game.Data.UnitObj(un).SFList(ListB)
					unit = game.Data.SFObj(sf).Type
					temppts = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(unit).PowerPts
					temppts = temppts * CombatMatrix(attsftype, unit)
					' Only the numerator is cut, so entrenchment lowers the average. At
					' CurrentEntrench 70 the divisor is 2, which halves this subformation's score.
					If isArtilleryattack Then temppts = CInt(temppts / ((game.Data.SFObj(sf).CurrentEntrench + 70) / 70))
					' A BackBench subformation adds a quarter to both score and weight, so it
					' pulls the average less than a front-line one.
					If game.Data.SFTypeObj(unit).BackBench Then
						ret = ret + CInt(temppts / 4)
						totpts = totpts + CInt(game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(unit).PowerPts / 4)
					Else
						ret = ret + temppts
						totpts = totpts + game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(unit).PowerPts
					End If
				Next ListB
			Next ListA
		Else
			For ListA = 0 To MoveMatrixCounter
				un = MoveMatrixUnit(ListA)
				' Entries of -1 in MoveMatrixUnit are empty slots and are skipped.
				If un > -1 Then
					If game.Data.UnitObj(un).TempX = x And game.Data.UnitObj(un).TempY = y Then
						For ListB = 0 To game.Data.UnitObj(un).SFCount
							sf = game.Data.UnitObj(un).SFList(ListB)
							unit = game.Data.SFObj(sf).Type
							temppts = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(unit).PowerPts
							temppts = temppts * CombatMatrix(attsftype, unit)
							If game.Data.SFTypeObj(unit).BackBench Then
								ret = ret + CInt(temppts / 4)
								totpts = totpts + CInt(game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(unit).PowerPts / 4)
							Else
								ret = ret + temppts
								totpts = totpts + game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(unit).PowerPts
							End If
						Next ListB
					End If
				End If
			Next ListA
		End If
		' A return of 1 acts as the neutral factor when there is nothing to weigh.
		If totpts = 0 Or ret = 0 Then
			GetAverageCombatScore = 1
		Else
			GetAverageCombatScore = ret / totpts
		End If
		
	End Function
	
	''' <summary>
	''' Sums GetUnitPower for every on-map, non-predefined unit of the current regime that shares
	''' unr's Historical value, including unr itself when it qualifies.
	''' </summary>
	Function GetDivisionalPower(ByVal unr As Integer, ByVal grp As Integer) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		
		For ListA = 0 To game.Data.UnitCounter
			If (game.Data.UnitObj(ListA).Regime = game.Data.Turn) And (game.Data.UnitObj(ListA).PreDef = -1) And (game.Data.UnitObj(ListA).X > -1) Then
				If game.Data.UnitObj(unr).Historical = game.Data.UnitObj(ListA).Historical Then
					' A grp of -1 disables the AI-group filter.
					If (game.Data.UnitObj(ListA).AIGroup = grp) Or (grp = -1) Then
						ret = ret + GetUnitPower(ListA, False, -1, -1, -1, -1, False, 10, False, False, False)
					End If
				End If
			End If
		Next ListA
		
		GetDivisionalPower = ret
	End Function
	
	''' <summary>
	''' Sums defending power on the hex. It applies an artillery-damage forecast when Prognosis is
	''' set, then scales the total down when summed stack points exceed RuleVar(30).
	''' </summary>
	Function GetCurrentDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False, Optional ByVal WithoutEntrench As Boolean = False, Optional ByVal DontCountAir As Boolean = False) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		Dim ArtDam As Integer
		Dim AddStack As Integer
		Dim realpower As Integer
		
		For ListA = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
			u = game.Data.MapObj(0).HexObj(x, y).UnitList(ListA)
			' With DontCountAir, units with air subformations add no power, but their stack points
			' are still added below.
			If (Not DontCountAir) Or (Not game.HandyFunctionsObj.HasUnitAirSF(u, False, False, False)) Then
				' WithoutEntrench recomputes power through GetUnitPower; otherwise the cached
				' TempUnitPower is used, and it must already be filled in.
				If WithoutEntrench Then
					realpower = GetUnitPower(u, False, -1, -1, -1, -1, False, 10, WithoutEntrench, False, False)
				Else
					realpower = game.Data.UnitObj(u).TempUnitPower
					power = realpower
					' Removes entrenchment from the power: at an average entrench of 50, 150
					' becomes 100. It is clamped to at least 1 so the ratios below never divide by
					' zero.
					power = CInt(power / (1 + game.HandyFunctionsObj.GetAverageEntrench(u) / 100))
					If power <= 0 Then power = 1
					If Prognosis Then
						If game.Data.UnitObj(u).TempArtDam > 0 Then
							ArtDam = game.Data.UnitObj(u).TempArtDam
							' Artillery damage is softened by half the entrenchment: 40 at
							' entrench 50 becomes 32.
							ArtDam = CInt(ArtDam / (1 + game.HandyFunctionsObj.GetAverageEntrench(u) / 2 / 100))
							' Blends damaged unentrenched power, weighted by twice the damage
							' ratio, with damaged full power. With power 100, realpower 150 and
							' ArtDam 32: (68*0.32*2 + 118)/1.64 = 98.
							realpower = CInt(((System.Math.Max(0, power - ArtDam) * (ArtDam / power)) * 2 + (System.Math.Max(0, realpower - ArtDam)) * 1) / (1 + 2 * (ArtDam / power)))
							' Floor: the forecast never drops below half the unentrenched power.
							If power * 0.5 > realpower Then realpower = power / 2
						End If
					End If
				End If
				ret = ret + realpower
			End If
			' Stack points are collected for every unit on the hex, filtered or not.
			AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
		Next ListA
		
		' Over the stacking limit the total is scaled by limit/stack. For example, 1000 power at
		' stack 15 against a limit of 10 gives Int(666.7) = 666.
		If AddStack > game.Data.RuleVar(30) Then
			ret = Int(ret * (game.Data.RuleVar(30) / AddStack))
		End If
		
		GetCurrentDefendingPowerPointsOn = ret
		
	End Function
	
	
	''' <summary>
	''' Returns the power-weighted mean SupplyConsume of the units on the hex. Example: power 100 at
	''' 50 and 300 at 100 gives 35000/400 = 87.5, which CInt rounds to 88.
	''' </summary>
	Function GetAverageSupplyConsume(ByVal x As Integer, ByVal y As Integer) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		Dim supplyconsume As Integer
		supplyconsume = 0
		For ListA = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
			u = game.Data.MapObj(0).HexObj(x, y).UnitList(ListA)
			power = GetUnitPower(u, False, -1, -1, -1, -1, False, 10, False, False, False)
			ret = ret + power
			supplyconsume = supplyconsume + power * game.Data.UnitObj(u).SupplyConsume
		Next ListA
		
		' These guards avoid dividing by zero; an empty hex ends up as 100/1 = 100.
		If ret = 0 Then ret = 1
		If supplyconsume = 0 Then supplyconsume = 100
		GetAverageSupplyConsume = CInt(supplyconsume / ret)
		
	End Function
	
	
	''' <summary>
	''' The returned value is AddStack, the summed GetUnitStackPts of every unit listed on the hex.
	''' </summary>
	Function GetCurrentDefendingStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False, Optional ByVal WithoutEntrench As Boolean = False) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		Dim ArtDam As Integer
		Dim AddStack As Integer
		Dim realpower As Integer
		
		For ListA = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
			u = game.Data.MapObj(0).HexObj(x, y).UnitList(ListA)
			realpower = GetUnitPower(u, False, -1, -1, -1, -1, False, 10, WithoutEntrench, False, False)
			power = realpower
			power = CInt(power / (1 + game.HandyFunctionsObj.GetAverageEntrench(u) / 100))
			If power <= 1 Then power = 1
			If Prognosis Then
				If game.Data.UnitObj(u).TempArtDam > 0 Then
					ArtDam = game.Data.UnitObj(u).TempArtDam
					If ArtDam > 80 Then ArtDam = ArtDam
					ArtDam = CInt(ArtDam / (1 + game.HandyFunctionsObj.GetAverageEntrench(u) / 2 / 100))
					realpower = CInt(((System.Math.Max(0, power - ArtDam) * (ArtDam / power)) * 2 + (System.Math.Max(0, realpower - ArtDam)) * 1) / (1 + 2 * (ArtDam / power)))
					If power * 0.5 > realpower Then realpower = power / 2
				End If
			End If
			ret = ret + realpower
			AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
		Next ListA
		
		GetCurrentDefendingStackOn = AddStack
		
	End Function
	
	''' <summary>
	''' Returns the forecast artillery damage as a percentage of the hex's total GetUnitPower,
	''' capped at 160. Without Prognosis every ArtDam stays 0, so the result is 0.
	''' </summary>
	Function GetCurrentDefendingPowerPointstempdampercent(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		Dim ArtDam As Integer
		Dim realpower As Integer
		Dim percent As Integer
		
		For ListA = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
			u = game.Data.MapObj(0).HexObj(x, y).UnitList(ListA)
			power = GetUnitPower(u, False, -1, -1, -1, -1, False, 10, False, False, False)
			ArtDam = 0
			If Prognosis Then
				If game.Data.UnitObj(u).TempArtDam > 0 Then
					' TempArtDam is counted double. For example, 60 damage against 200 total power
					' gives 60 percent.
					ArtDam = game.Data.UnitObj(u).TempArtDam * 2
				End If
			End If
			realpower = realpower + power
			ret = ret + ArtDam
		Next ListA
		
		If realpower = 0 Then
			GetCurrentDefendingPowerPointstempdampercent = 0
		Else
			' The Double result is rounded when it is stored in the Integer percent.
			percent = 100 * (ret / realpower)
			If percent > 160 Then percent = 160
			GetCurrentDefendingPowerPointstempdampercent = percent
		End If
		
	End Function
	
	''' <summary>
	''' Sums GetPowerPtsAbsolute for own-regime, non-predefined units of the current OpGroup whose
	''' planned position (TempX/TempY) is this hex.
	''' </summary>
	Function GetPrognosedDefendingPowerPointsOnOnlyPower(ByVal x As Integer, ByVal y As Integer) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		
		For ListA = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(ListA).PreDef = -1 Then
				If game.Data.UnitObj(ListA).TempX = x And game.Data.UnitObj(ListA).TempY = y Then
					If game.Data.UnitObj(ListA).AIGroup = OpGroup And GetRegime(game.Data.UnitObj(ListA).Regime) = GetGameDataTurn() Then
						u = ListA
						power = game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
						ret = ret + power
					End If
				End If
			End If
		Next ListA
		
		GetPrognosedDefendingPowerPointsOnOnlyPower = ret
	End Function
	
	''' <summary>
	''' Sums GetPowerPtsAbsolute for every non-predefined unit whose real X/Y is this hex, of any
	''' regime, by scanning the whole unit array.
	''' </summary>
	Function GetRealDefendingPowerPointsOnOnlyPower(ByVal x As Integer, ByVal y As Integer) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		
		For ListA = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(ListA).PreDef = -1 Then
				If game.Data.UnitObj(ListA).X = x And game.Data.UnitObj(ListA).Y = y Then
					u = ListA
					power = game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
					ret = ret + power
				End If
			End If
		Next ListA
		
		GetRealDefendingPowerPointsOnOnlyPower = ret
	End Function
	
	''' <summary>
	''' Sums prognosed power of non-predefined units planned onto the hex, optionally limited to
	''' OpGroup or to the single unit OnlyUnit. Over RuleVar(30), only part of the total is scaled
	''' by limit/stack.
	''' </summary>
	Function GetPrognosedDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal WithStack As Boolean = True, Optional ByVal OnlyOpGroup As Boolean = False, Optional ByVal OnlyUnit As Integer = -1, Optional ByVal CounterAttack As Boolean = False) As Integer
		
		Dim ret As Integer
		Dim AddStack As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		
		For ListA = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(ListA).PreDef = -1 Then
				If game.Data.UnitObj(ListA).TempX = x And game.Data.UnitObj(ListA).TempY = y Then
					If Not OnlyOpGroup Or game.Data.UnitObj(ListA).AIGroup = OpGroup Then
						If OnlyUnit = -1 Or OnlyUnit = ListA Then
							u = ListA
							' In CounterAttack mode power is recomputed through GetUnitPower with
							' its last flag set, instead of using the cached TempUnitPower.
							If CounterAttack And game.Data.UnitObj(u).TempX > -1 Then
								power = GetUnitPower(u, False, -1, -1, -1, -1, False, 10, False, False, True)
							Else
								power = game.Data.UnitObj(u).TempUnitPower
							End If
							' GetDivBonusPrognosis is a percentage: a bonus of 20 turns 100 into
							' 120.
							power = CInt(power * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(u)) / 100))
							ret = ret + power
							AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
						End If
					End If
				End If
			End If
		Next ListA
		
		' 33% stays unpenalized and 66% is scaled. Example: 900 at stack 20 with limit 10 gives
		' Int(297) + Int(297) = 594.
		If AddStack > game.Data.RuleVar(30) And WithStack Then
			ret = Int(ret * 0.33) + Int(ret * 0.66 * (game.Data.RuleVar(30) / AddStack))
		End If
		
		GetPrognosedDefendingPowerPointsOn = ret
		
	End Function
	
	''' <summary>
	''' Counts own-regime units in the planned-move list that are either planned onto the hex or
	''' unplanned (TempX -1) and really standing there. It then applies the same test to the hex's
	''' own UnitList, using cached TempUnitPower only.
	''' </summary>
	Function GetPrognosedAndRealDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal WithStack As Boolean = True, Optional ByVal CounterAttack As Boolean = False) As Integer
		
		Dim ret As Integer
		Dim AddStack As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim power As Integer
		
		For ListA = 0 To MoveMatrixCounter
			u = MoveMatrixUnit(ListA)
			If u > -1 AndAlso game.Data.UnitObj(u).PreDef = -1 Then
				If GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn Then
					If game.Data.UnitObj(u).TempX = x And game.Data.UnitObj(u).TempY = y Then
						If CounterAttack And game.Data.UnitObj(u).TempX > -1 Then
							power = GetUnitPower(u, False, -1, -1, -1, -1, False, 10, False, False, True)
						Else
							power = game.Data.UnitObj(u).TempUnitPower
						End If
						power = CInt(power * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(u)) / 100))
						ret = ret + power
						AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
					ElseIf game.Data.UnitObj(u).TempX = -1 Then
						If game.Data.UnitObj(u).X = x And game.Data.UnitObj(u).Y = y Then
							If CounterAttack And game.Data.UnitObj(u).TempX > -1 Then
								power = GetUnitPower(u, False, -1, -1, -1, -1, False, 10, False, False, True)
							Else
								power = game.Data.UnitObj(u).TempUnitPower
							End If
							power = CInt(power * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(u)) / 100))
							ret = ret + power
							AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
						End If
					End If
				End If
			End If
		Next ListA
		
		' This second pass reads the units listed on the hex itself, with the same regime and
		' position tests but no CounterAttack branch.
		For ListA = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
			u = game.Data.MapObj(0).HexObj(x, y).UnitList(ListA)
			If game.Data.UnitObj(u).PreDef = -1 Then
				If GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn Then
					If game.Data.UnitObj(u).TempX = x And game.Data.UnitObj(u).TempY = y Then
						u = u
						power = game.Data.UnitObj(u).TempUnitPower
						power = CInt(power * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(u)) / 100))
						ret = ret + power
						AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
					ElseIf game.Data.UnitObj(u).TempX = -1 Then
						If game.Data.UnitObj(u).X = x And game.Data.UnitObj(u).Y = y Then
							u = u
							power = game.Data.UnitObj(u).TempUnitPower
							power = CInt(power * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(u)) / 100))
							ret = ret + power
							AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
						End If
					End If
				End If
			End If
		Next ListA
		
		' Uses the same 33/66 stacking blend as GetPrognosedDefendingPowerPointsOn.
		If AddStack > game.Data.RuleVar(30) And WithStack Then
			ret = Int(ret * 0.33) + Int(ret * 0.66 * (game.Data.RuleVar(30) / AddStack))
		End If
		
		GetPrognosedAndRealDefendingPowerPointsOn = ret
		
	End Function
	
	''' <summary>
	''' Returns the power-weighted mean of (1 - river AttackPenalty) over the unit's subformations,
	''' indexed by each type's UnitGroup.
	''' </summary>
	Function GetRiverMod(ByVal unr As Integer, ByVal riv As Integer) As Single
		
		Dim n As Integer
		Dim sfno As Integer
		Dim ugr As Integer
		Dim power As Single
		Dim tot As Integer
		Dim pl As Single
		For n = 0 To game.Data.UnitObj(unr).SFCount
			sfno = game.Data.UnitObj(unr).SFList(n)
			ugr = game.Data.SFTypeObj(game.Data.SFObj(sfno).Type).UnitGroup
			' Example: 60 points with penalty 0.5 plus 40 points with penalty 0 gives (30 +
			' 40)/100 = 0.7.
			pl = 1 - game.Data.RiverTypeObj(riv).AttackPenalty(ugr)
			power = power + pl * game.Data.SFObj(sfno).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfno).Type).PowerPts
			tot = tot + game.Data.SFObj(sfno).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfno).Type).PowerPts
		Next n
		pl = power / tot
		GetRiverMod = pl
	End Function
	
	''' <summary>
	''' Prognoses the land attack power enemy units could bring against the hex, with a concentric
	''' bonus and a stacking cap from maxAttackStackPrognosis. ListB serves as the power
	''' accumulator.
	''' </summary>
	Function GetPrognosedEnemyLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal UseTempCoord As Boolean = False, Optional ByVal OptimisticStack As Boolean = False) As Integer
		
		Dim ret As Integer
		Dim AddStack As Integer
		Dim ListB As Integer
		Dim ListC As Integer
		Dim u As Integer
		Dim c As Coordinate
		Dim nc As Coordinate
		Dim power As Integer
		Dim UnitList As New UnitList
		Dim listend, ListA, listmiddle As Integer
		
		' Off-map or unset coordinates return 0 before any array access.
		If x = -1 Or y = -1 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then
			GetPrognosedEnemyLandAttackPowerPointsOn = 0
			Exit Function
		End If
		
		ListB = 0
		' With UseTempCoord, an enemy unit counts when its temp position is one of the six
		' neighbours and its average readiness covers the EnemyMatrix cost of its slot to reach
		' the hex.
		If UseTempCoord Then
			For ListA = 0 To game.Data.UnitCounter
				If game.Data.UnitObj(ListA).PreDef = -1 Then
					If GetRegime(game.Data.UnitObj(ListA).Regime) <> GetGameDataTurn() Then
						If game.Data.UnitObj(ListA).TempSlot > -1 Then
							c.x = game.Data.UnitObj(ListA).TempX
							c.y = game.Data.UnitObj(ListA).TempY
							If c.x > -1 And c.y > -1 Then
								For ListC = 1 To 6
									nc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, ListC)
									If nc.onmap Then
										If c.x = nc.x And c.y = nc.y Then
											If game.HandyFunctionsObj.GetAverageRdn(ListA) - EnemyMatrix(game.Data.UnitObj(ListA).TempSlot, x, y) >= 0 Then
												' ListC - 1 passes the 0-based attack direction,
												' matching the 1-to-6 neighbour index.
												power = GetUnitPower(ListA, True, x, y, ListC - 1, -1, False, 5, False, True, False)
												AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(ListA)
												ListB = ListB + power
												Call UnitList.add(ListA, -1)
											End If
										End If
									End If
								Next ListC
							End If
						End If
					End If
				End If
			Next ListA
		Else
			' Otherwise the precomputed EnemyMatrix list is used, which starts at index 1, and
			' every reachable unit counts.
			For ListA = 1 To EnemyMatrixCounter
				u = EnemyMatrixUnit(ListA)
				If game.HandyFunctionsObj.GetAverageRdn(u) - EnemyMatrix(ListA, x, y) >= 0 Then
					power = GetUnitPower(u, True, x, y, ListC - 1, -1, False, 10, False, True, False)
					AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
					' Side effect: the unit's TempX/TempY are overwritten with the hex it would
					' attack from, as recorded in EnemyMatrixCameFrom.
					game.Data.UnitObj(u).TempX = EnemyMatrixCameFrom(ListA, x, y).x
					game.Data.UnitObj(u).TempY = EnemyMatrixCameFrom(ListA, x, y).y
					ListB = ListB + power
					Call UnitList.add(u, -1)
				End If
			Next ListA
		End If
		
		' EditObj is loaded with the target hex and the attacker list before the prognosis helpers
		' are called, and TargetX/TargetY are cleared again afterwards.
		If ListB > 0 Then
			game.EditObj.OrderX = x
			game.EditObj.OrderY = y
			game.EditObj.TargetX = x
			game.EditObj.TargetY = y
			game.EditObj.TempUnitList = UnitList
			
			ListB = CInt(ListB * game.HandyFunctionsObj.GetConcentricBonus2Prognosis())
			
			power = game.HandyFunctionsObj.maxAttackStackPrognosis()
			
			game.EditObj.TargetX = -1
			game.EditObj.TargetY = -1
			' Pessimistic case: 25% unpenalized plus 75% scaled. Example: 800 at stack 30 with a
			' cap of 15 gives 200 + 300 = 500.
			If AddStack > power Then
				If Not OptimisticStack Then
					ListB = CInt(0.25 * ListB + 0.75 * CInt(ListB * (power / AddStack)))
				Else
					power = power * 2
					If AddStack > power Then
						' The optimistic case doubles the cap first. In the example the cap
						' becomes 30, so the 800 stays unchanged.
						ListB = CInt(0.33 * ListB + 0.66 * CInt(ListB * (power / AddStack)))
					End If
				End If
			End If
			
		End If
		
		GetPrognosedEnemyLandAttackPowerPointsOn = ListB
		
	End Function
	
	''' <summary>
	''' Applies the same unit selection as GetPrognosedEnemyLandAttackPowerPointsOn but returns only
	''' the summed stack points. It neither writes EditObj nor changes unit temp coordinates.
	''' </summary>
	Function GetPrognosedEnemyStackPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal UseTempCoord As Boolean = False, Optional ByVal OptimisticStack As Boolean = False) As Integer
		
		Dim AddStack As Integer
		Dim ListC As Integer
		Dim u As Integer
		Dim c As Coordinate
		Dim nc As Coordinate
		Dim power As Integer
		Dim UnitList As New UnitList
		Dim listend, ListA, listmiddle As Integer
		
		If x = -1 Or y = -1 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then
			GetPrognosedEnemyStackPointsOn = 0
			Exit Function
		End If
		
		If UseTempCoord Then
			For ListA = 0 To game.Data.UnitCounter
				If game.Data.UnitObj(ListA).PreDef = -1 Then
					If GetRegime(game.Data.UnitObj(ListA).Regime) <> GetGameDataTurn() Then
						If game.Data.UnitObj(ListA).TempSlot > -1 Then
							c.x = game.Data.UnitObj(ListA).TempX
							c.y = game.Data.UnitObj(ListA).TempY
							If c.x > -1 And c.y > -1 Then
								For ListC = 1 To 6
									nc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, ListC)
									If nc.onmap Then
										If c.x = nc.x And c.y = nc.y Then
											If game.HandyFunctionsObj.GetAverageRdn(ListA) - EnemyMatrix(game.Data.UnitObj(ListA).TempSlot, x, y) >= 0 Then
												AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(ListA)
											End If
										End If
									End If
								Next ListC
							End If
						End If
					End If
				End If
			Next ListA
		Else
			For ListA = 1 To EnemyMatrixCounter
				u = EnemyMatrixUnit(ListA)
				If game.HandyFunctionsObj.GetAverageRdn(u) - EnemyMatrix(ListA, x, y) >= 0 Then
					AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
				End If
			Next ListA
		End If
		
		GetPrognosedEnemyStackPointsOn = AddStack
		
	End Function
	
	''' <summary>
	''' Returns the percentage of the unit's power weighted by each type's AIRoleScore for rolenr; a
	''' unit with no power returns 0.
	''' </summary>
	Function GetAIRolePercent(ByVal unr As Integer, ByVal rolenr As Integer) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim sf As Integer
		Dim tot As Integer
		tot = 0
		For ListA = 0 To game.Data.UnitObj(unr).SFCount
			sf = game.Data.UnitObj(unr).SFList(ListA)
			u = game.Data.SFObj(sf).Type
			tot = tot + game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(u).PowerPts
			If game.Data.SFTypeObj(u).AIRoleScore(rolenr) > 0 Then
				' Example: 100 points at score 50 adds 50. Alongside another 100 points scoring 0,
				' the result is 100*50/200 = 25.
				ret = ret + CInt(game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(u).PowerPts * (game.Data.SFTypeObj(u).AIRoleScore(rolenr) / 100))
			End If
		Next ListA
		
		If tot = 0 Then
			GetAIRolePercent = 0
		Else
			GetAIRolePercent = Int((100 * ret) / tot)
		End If
		
	End Function
	
	''' <summary>
	''' Returns the percentage of the unit's Qty*PowerPts that sits in subformations whose
	''' ReinforcementType equals rolenr.
	''' </summary>
	Function GetReinforcementTypePercent(ByVal unr As Integer, ByVal rolenr As Integer) As Integer
		
		Dim ret As Integer
		Dim ListA As Integer
		Dim u As Integer
		Dim sf As Integer
		Dim tot As Integer
		tot = 0
		For ListA = 0 To game.Data.UnitObj(unr).SFCount
			sf = game.Data.UnitObj(unr).SFList(ListA)
			u = game.Data.SFObj(sf).Type
			tot = tot + game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(u).PowerPts
			If game.Data.SFTypeObj(u).ReinforcementType = rolenr Then
				ret = ret + game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(u).PowerPts
			End If
		Next ListA
		
		If tot = 0 Then
			GetReinforcementTypePercent = 0
		Else
			GetReinforcementTypePercent = Int((100 * ret) / tot)
		End If
		
	End Function
	
	''' <summary>
	''' Prognoses the attack power that own OpGroup units planned onto neighbouring hexes can
	''' deliver into the hex. Each unit must pass readiness and AP checks. Stacking is then blended
	''' by CorpsTopRatio.
	''' </summary>
	Function GetPrognosedLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer
		
		Dim ret As Integer
		Dim AddStack As Integer
		Dim ListA As Integer
		Dim ListB As Integer
		Dim ap As Single
		Dim apa As Integer
		Dim apb As Integer
		Dim apc As Integer
		Dim u As Integer
		Dim power As Integer
		Dim UnitList As New UnitList
		Dim c As Coordinate
		Dim apd As Integer
		Dim cost As Coordinate
		
		For ListA = 1 To 6
			c = game.HandyFunctionsObj.HexNeighbour(x, y, 0, ListA)
			If c.onmap Then
				For ListB = 1 To MoveMatrixCounter
					u = MoveMatrixUnit(ListB)
					If u > -1 AndAlso game.Data.UnitObj(u).TempX = c.x And game.Data.UnitObj(u).TempY = c.y Then
						' Only units tied to this target through IsUnitPartOfMarker, holding a
						' planned slot and with TempCategory 1, are considered.
						If IsUnitPartOfMarker(u, x, y) And (game.Data.UnitObj(u).TempSlot > -1 And game.Data.UnitObj(u).TempCategory = 1) Then
							With game.Data.UnitObj(u)
								If game.Data.UnitObj(u).AIGroup = OpGroup And Not game.Data.UnitObj(u).IsHQ Then
									' The readiness threshold is ((1 + min(1, ap))/2)*70: 70 at ap
									' 1 and 35 at ap 0. RuleVar(813) values of 0 or 2 force ap 1.
									ap = game.Data.RegimeObj(GetGameDataTurn).AIConservative
									If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then ap = 1
									' Units with SupplyIn 0 skip the readiness test.
									If game.HandyFunctionsObj.GetAverageRdn(u) >= ((1 + Math.Min(1, ap)) / 2) * 70 Or game.Data.UnitObj(u).SupplyIn = 0 Then
										If Not FullAp Then
											' The remaining AP is the lowest AP minus the
											' MoveMatrix cost to reach the neighbour. FullAp takes
											' SupplyConsume instead.
											apa = game.HandyFunctionsObj.GetLowestAp(u, False) - MoveMatrix(game.Data.UnitObj(u).TempSlot, c.x, c.y)
										Else
											apa = game.Data.UnitObj(u).SupplyConsume
										End If
										' cost.x is the preview AP cost of stepping from the
										' neighbour into the target hex, and the unit must afford
										' it.
										cost = game.HandyFunctionsObj.MoveApCostPreview(u, c.x, c.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0)
										apb = cost.x
										If apa >= apb Then
											power = GetUnitPower(u, True, x, y, ListA - 1, -1, False, 10, False, False, False)
											AddStack = AddStack + game.HandyFunctionsObj.GetUnitStackPts(u)
											
											' 25 AP are treated as spent: 50 remaining AP halves
											' the power, and 25 or less zeroes it.
											If AdjustedForAp Then
												apc = apa
												If apc <= 25 Then
													power = 0
												Else
													power = CInt(power * ((apc - 25) / apc))
												End If
											End If
											' For containment, a unit getting under a quarter of
											' its required supply has its power multiplied by
											' ROLEARMOUR.
											If ForContainment Then
												If game.Data.UnitObj(u).SupplyConsume > 0 Then
													If game.Data.UnitObj(u).SupplyIn < game.Data.UnitObj(u).SupplyInReq * 0.25 Then
														power = power * ROLEARMOUR
													End If
												End If
											End If
											
											ret = ret + power
											Call UnitList.add(u, -1)
										End If
									End If
								End If
							End With
						End If
					End If
				Next ListB
			End If
		Next ListA
		
		If ret > 0 Then
			game.EditObj.OrderX = x
			game.EditObj.OrderY = y
			game.EditObj.TargetX = x
			game.EditObj.TargetY = y
			game.EditObj.TempUnitList = UnitList
			
			' The concentric bonus is applied first, then the division bonus as a percentage.
			ret = CInt(ret * game.HandyFunctionsObj.GetConcentricBonus2Prognosis())
			ret = CInt(ret * ((100 + game.HandyFunctionsObj.GetDivBonusForAttackPrognosis(x, y)) / 100))
			
			power = game.HandyFunctionsObj.maxAttackStackPrognosis()
			
			game.EditObj.TargetX = -1
			game.EditObj.TargetY = -1
			' Stack already committed to battle on the hex this turn counts against the cap.
			AddStack = AddStack + game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
			If AddStack > power Then
				' A higher CorpsTopRatio keeps more of the power unpenalized: 70% above 9, down to
				' 20% at 1.5 or below. Example: 1000 at stack 20 with cap 10 and ratio 5 gives 500
				' + 250 = 750.
				If CorpsTopRatio(OpGroup) > 9 Then ret = CInt(0.7 * ret + 0.3 * ret * (power / AddStack)) Else If CorpsTopRatio(OpGroup) > 6 Then ret = CInt(0.6 * ret + 0.4 * ret * (power / AddStack)) Else If CorpsTopRatio(OpGroup) > 4 Then ret = CInt(0.5 * ret + 0.5 * ret * (power / AddStack)) Else If CorpsTopRatio(OpGroup) > 3 Then ret = CInt(0.4 * ret + 0.6 * ret * (power / AddStack)) Else If CorpsTopRatio(OpGroup) > 2 Then ret = CInt(0.3 * ret + 0.7 * ret * (power / AddStack)) Else If CorpsTopRatio(OpGroup) > 1.5 Then ret = CInt(0.25 * ret + 0.75 * ret * (power / AddStack)) Else ret = CInt(0.2 * ret + 0.8 * ret * (power / AddStack))
			End If
			
		End If
		
		GetPrognosedLandAttackPowerPointsOn = ret
		
	End Function
End Class
