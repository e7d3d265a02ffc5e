' Scores a candidate AI strategy by simulating a short campaign over map areas and corps, then
' adjusting the total for consistency, for distance to enemy VP areas, for corps that escape
' encirclement and for total surviving strength. GetStrategyScore resets the shared per-area and
' per-corps working arrays and seeds them from start values and the strategy list. Each round it
' then calls the target, supply, troop-placement, enemy-move and attack helpers before scoring VP.
' The two closeness functions return penalties that are subtracted from that score, and the two
' border-step functions run breadth-first searches over area borders. With Option Strict Off,
' Single and Double results are assigned to Integer variables without explicit casts, so many
' score steps round silently.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass
	''' <summary>
	''' Reads two kinds of entries from Straty: key corpsid+99000 gives that corps' stance in Data1,
	''' and key corpsid+199000 names in Data1 the corps that receives this corps' air support. All
	''' working arrays are reset before the Nothing check, so even the -99999 return leaves them
	''' cleared.
	''' </summary>
	Public Function GetStrategyScore(ByRef Straty As SimpleList, ByVal makelog As Boolean, ByVal Progress As Single) As Integer
		Dim round, area, corpsid, roundstogo, c, e, hex, crcount3, counterdirection, army, TempBest, Score, TempHex, tempmove, tempgroup, tempbestval, j, corpstheater, bid, bonus, db, l As Integer
		Dim k, aid As Integer
		Dim Distance, smallestdistance, unitropsearch As Integer
		Dim Progress2 As Single
		Dim consistratio As Single
		Dim i, g As Integer
		Dim findsupply As Integer
		Dim tempareas(AreaCount) As Integer
		Dim tempareas2(AreaCount) As Integer
		Dim tempcoord As Coordinate
        ' Rebuilt from StartEnemySupplyGone on every call so that each evaluated strategy starts
        ' from the same baseline.
        ReDim EnemySupplyGone(AreaCount)
		For i = 0 To AreaCount
			EnemySupplyGone(i) = StartEnemySupplyGone(i)
		Next i
		' Arrays are reallocated only when too small and are otherwise zeroed in place. A ReDim
		' without Preserve also yields zeros, so both branches leave these arrays cleared.
		If StrCurSides.GetUpperBound(0) < AreaCount Then
			ReDim StrCurSides(AreaCount)
			ReDim StrCounterAttack(AreaCount, AreaCount)
			ReDim StrLandEnemySupply(AreaCount)
			ReDim StrOrigAreaOwner(AreaCount)
			ReDim StrAreaEntrench(AreaCount)
            ReDim StrAreaNegPow(AreaCount)

		Else
			For j = 0 To AreaCount
				StrCurSides(j) = 0
				For k = 0 To AreaCount
					StrCounterAttack(j, k) = 0
				Next k
				StrLandEnemySupply(j) = 0
				StrOrigAreaOwner(j) = 0
				StrAreaEntrench(j) = 0
                StrAreaNegPow(j) = 0
			Next j
		End If

		StrTempCorpsCounter = 0

		' The else branch clears counter power, the ten direction and regime slots (0 to 9), the
		' step and the enemy arrays. AreaOwner is refilled below for areas 1 to AreaCount.
		If FriendlySupply.GetUpperBound(0) < AreaCount Or AreaCounterPower.GetUpperBound(0) < AreaCount Then
            ReDim AreaOwner(AreaCount)
            ReDim AreaCounterPower(AreaCount)
            ReDim AreaCounterDirections(AreaCount, 9)
            ReDim AreaCounterRegime(AreaCount, 9)
			ReDim AreaCounterStep(AreaCount)
			ReDim AreaEnemy(AreaCount)
			ReDim FriendlySupply(AreaCount)
			ReDim EnemySupply(AreaCount)
			ReDim AreaStartEnemy(AreaCount)
		Else
            For i = 0 To AreaCount
                AreaCounterPower(i) = 0
                For j = 0 To 9
                    AreaCounterDirections(i, j) = 0
                    AreaCounterRegime(i, j) = 0
                Next j
                AreaCounterStep(i) = 0
				AreaEnemy(i) = 0
				AreaStartEnemy(i) = 0
			Next i
		End If

		' Corps arrays use GroupCounter as an inclusive upper bound. The else branch clears only
		' the fields that the per-corps loop below does not reassign.
		If CorpsTempAirStrength.GetUpperBound(0) < GroupCounter Or CorpsTopRatio.GetUpperBound(0) < GroupCounter Or CorpsLoc.GetUpperBound(0) < GroupCounter Or CorpsTarget.GetUpperBound(0) < GroupCounter Or CorpsAirEffect.GetUpperBound(0) < GroupCounter Then
			ReDim CorpsAirEffect(GroupCounter)
			ReDim CorpsEntrench(GroupCounter)
			ReDim CorpsLoc(GroupCounter)
			ReDim CorpsTarget(GroupCounter)
			ReDim CorpsMove(GroupCounter)
			ReDim CorpsMoveProgress(GroupCounter)
			ReDim CorpsStance(GroupCounter)
			ReDim CorpsTempStrength(GroupCounter)
			ReDim corpsstartStrength(GroupCounter)
			ReDim CorpsTempAirStrength(GroupCounter)
			ReDim CorpsFirstAreaBattle(GroupCounter)
			ReDim CorpsTopRatio(GroupCounter)
		Else
            For i = 0 To GroupCounter
				CorpsAirEffect(i) = 0
				CorpsTarget(i) = 0
				CorpsMoveProgress(i) = 0
				CorpsTempAirStrength(i) = 0
				CorpsFirstAreaBattle(i) = 0
				CorpsTopRatio(i) = 0
			Next i
		End If

		If CorpsStance.GetUpperBound(0) < GroupCounter Then
			ReDim CorpsStance(GroupCounter)
		End If

		' Preserve keeps the existing values because CorpsAirStrength is input read by the
		' air-support loop, not per-evaluation scratch.
		If CorpsAirStrength.GetUpperBound(0) < GroupCounter Then
			ReDim Preserve CorpsAirStrength(GroupCounter)
		End If

		If IsNothing(Straty) Then
			Return -99999
		End If

		' Sets the simulation horizon: 4 rounds in the first round of a multi-group pass, 10 when
		' there is at most one area group, and 7 otherwise.
		If AreaGroupRound = 1 And AreaGroupCount > 1 Then
			roundstogo = 4
		Else
            If AreaGroupCount <= 1 Then
                roundstogo = 10
            ElseIf AreaGroupCount <= 3 Then
                roundstogo = 7
            Else
                roundstogo = 7
            End If
		End If

		' A high production bonus forces Progress to 1: at 250 or more always, and at 100 or more
		' once Progress is above 0.4.
		If game.Data.RegimeObj(GetGameDataTurn).ProdBonus >= 100 And Progress > 0.4 Then Progress = 1

		If game.Data.RegimeObj(GetGameDataTurn).ProdBonus >= 250 Then Progress = 1


		' Areas are indexed from 1. Each owner is the regime of the area's centre hex, and the
		' starting enemy strength is copied so the simulation can deplete it.
		For area = 1 To AreaCount
			AreaOwner(area) = game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).Regime
			StrOrigAreaOwner(area) = AreaOwner(area)
			AreaEnemy(area) = AreaStrength(area)
			AreaStartEnemy(area) = AreaStrength(area)
			StrAreaEntrench(area) = GetAverageAreaEntrench(area, -1)
		Next area

		For corpsid = 0 To GroupCounter
			CorpsLoc(corpsid) = CorpsStartLoc(corpsid)
			CorpsMove(corpsid) = 1
			CorpsMoveProgress(corpsid) = 0
			CorpsAirEffect(corpsid) = 100
			CorpsEntrench(corpsid) = GetAverageCorpsEntrench(corpsid, 1)
			' A corps with no stance entry in the strategy defaults to stance 2.
			TempBest = Straty.FindNr(corpsid + 99000, -1, -1, -1, -1, -1) 'Aktivna ili pasivna ili raedinica
			If TempBest > -1 Then CorpsStance(corpsid) = Straty.Data1(TempBest) Else CorpsStance(corpsid) = 2
			CorpsTempStrength(corpsid) = CorpsStrength(corpsid)
			corpsstartStrength(corpsid) = CorpsStrength(corpsid)
		Next corpsid
		'Get future air strength
		For corpsid = 0 To GroupCounter
            ' Data1 of -1 means this corps gives no air support.
            TempBest = Straty.FindNr(corpsid + 199000, -1, -1, -1, -1, -1) 'Nomer raedinica za vazdishna
			If TempBest > -1 Then
				If Straty.Data1(TempBest) > -1 Then
					Distance = game.HandyFunctionsObj.Distance(AreaCenter(CorpsLoc(corpsid)).x, AreaCenter(CorpsLoc(corpsid)).y, 0, AreaCenter(CorpsLoc(Straty.Data1(TempBest))).x, AreaCenter(CorpsLoc(Straty.Data1(TempBest))).y, 0, 9999)
					' Converts hex distance into an effect percentage: 100 minus 5 per hex,
					' floored at 0. For example, 8 hexes gives 60 and 20 or more gives 0.
					Distance = 100 - (Distance * 5)
					If 0 > Distance Then Distance = 0
					If CorpsAirStrength(corpsid) > 0 Then
						' Keeps a strength-weighted average of air effect on the receiving corps.
						' The initial 100 carries zero weight, so the first supporter (strength
						' 30, effect 60) sets it to 60. A second supporter (strength 10, effect
						' 100) then gives (60*30+100*10)/40 = 70.
						CorpsAirEffect(Straty.Data1(TempBest)) = ((CorpsAirEffect(Straty.Data1(TempBest)) * CorpsTempAirStrength(Straty.Data1(TempBest))) + (Distance * CorpsAirStrength(corpsid))) / (CorpsTempAirStrength(Straty.Data1(TempBest)) + CorpsAirStrength(corpsid))
						CorpsTempAirStrength(Straty.Data1(TempBest)) += CorpsAirStrength(corpsid)
					End If
				End If
			End If
		Next corpsid

		Score = 0
        'Short Term Strategy (for roundstogo) rounds
		If makelog Then AddLog("STRATEGY SCORE")
        If makelog Then AddLog("Is attacker = " & Str(Attacker))
        ' These counters are zeroed here and read after the loop to build the consistency ratio.
        StrConsistSame = 0
        StrConsistDifferent = 0
        If makelog Then
            If makelog Then AddLog("INITIAL SETUP****" & Str(round) & "****")
            TempBest = 0
            For area = 1 To AreaCount
                If makelog And AreaEnemy(area) > 0 Then
                    AddLog(GetAreaName(area, True) & ", Owner = " & Str(AreaOwner(area)) & ", AreaEnemy = " & Str(AreaEnemy(area)) & ", AreaSupply = " & Str(EnemySupply(area)))
                    TempBest = TempBest + AreaEnemy(area)
                End If
            Next area
            If makelog Then AddLog("TOTAL AreaEnemy = " & Str(TempBest))
            If makelog Then AddLog("***")
        End If

        ' round starts at 0, so the loop runs exactly roundstogo times.
        Do While round < roundstogo
			round += 1
			If makelog Then AddLog("ROUND " & Str(round))

			' Steps run in a fixed order: targets, friendly supply, enemy supply, troop placement
			' and enemy moves, then attacks and VP scoring on the resulting state.
			GetStrategyScore_CorpsTarget(Straty, round, makelog)

			GetStrategyScore_FriendlySupply(False, round)


            ' Below a production bonus of 100, enemy supply is recomputed only in round 1, every
            ' third round, or when not attacking. Enemy moves run in rounds 1 and 2, every third
            ' round, at a meeting, or when not attacking. At 100 or more, both run every round.
            If game.Data.RegimeObj(GetGameDataTurn).ProdBonus < 100 Then
                'GetStrategyScore_EnemySupply need to be done for round 1 and every round div 3
                If round = 1 Or round Mod 3 = 0 Or Not Attacker Then GetStrategyScore_EnemySupply()
                GetStrategyScore_TroopsPlace(round, makelog)
                If round <= 2 Or round Mod 3 = 0 Or Meeting Or Not Attacker Then GetStrategyScore_MoveEnemy(round, makelog)
            Else
                GetStrategyScore_EnemySupply()
                GetStrategyScore_TroopsPlace(round, makelog)
                GetStrategyScore_MoveEnemy(round, makelog)
            End If
            If makelog Then
                If makelog Then AddLog("****" & Str(round) & "****")
                TempBest = 0
                For area = 1 To AreaCount
                    If makelog And AreaEnemy(area) > 0 Then
                        AddLog(GetAreaName(area, True) & ", Owner = " & Str(AreaOwner(area)) & ", AreaEnemy = " & Str(AreaEnemy(area)) & ", AreaSupply = " & Str(EnemySupply(area)))
                        TempBest = TempBest + AreaEnemy(area)
                    End If
                Next area
                If makelog Then AddLog("TOTAL AreaEnemy = " & Str(TempBest))
                If makelog Then AddLog("***")
                TempBest = 0
                For corpsid = 0 To GroupCounter
                    If makelog And CorpsTempStrength(corpsid) > 0 Then
                        AddLog(GroupName(corpsid) & ", TempStr = " & Str(CorpsTempStrength(corpsid)) & ", Str = " & Str(CorpsStrength(corpsid)) & ", Area = " & GetAreaName(CorpsLoc(corpsid), True) & ", Supply=" & Str(FriendlySupply(CorpsLoc(corpsid))))
                    End If
                    TempBest = TempBest + CorpsTempStrength(corpsid)
                Next corpsid
                If makelog Then AddLog("TOTAL TempStr = " & Str(TempBest))
            End If
            GetStrategyScore_Attacks(Straty, round, makelog)
            TempBest = GetStrategyScoreForVP(makelog, round)
            If makelog Then AddLog(Str(round) & ") SCORE FOR VP= " & Str(TempBest))

            ' An attacker weights early rounds more heavily: round 1 is multiplied by 5, round 2
            ' by 3, round 3 by 2, and later rounds by 1. For example, 40 in round 2 becomes 120.
            If Attacker Then
                If round = 1 Then TempBest = TempBest * 5
                If round = 2 Then TempBest = TempBest * 3
                If round = 3 Then TempBest = TempBest * 2
                If round = 4 Then TempBest = TempBest * 1
                If round = 5 Then TempBest = TempBest * 1
                If round = 6 Then TempBest = TempBest * 1

            End If


            If makelog Then AddLog(Str(round) & ") SCORE AFTER ADJUSTMENT ROUND NR = " & Str(TempBest))
            ' Half of the score is scaled by the enemy-left ratio, so 120 with a ratio of 0.5
            ' gives 60+30 = 90.
            If Attacker Then TempBest = (TempBest * 0.5) + (TempBest * 0.5 * GetStrategyScoreForEnemyLeft())
            If makelog And Attacker Then AddLog(Str(round) & ") SCORE AFTER ADJUSTMENT ENEMY RATIO (" & Str(GetStrategyScoreForEnemyLeft()) & ") = " & Str(TempBest))
            ' The kill ratio moves 10% of the score. A positive score is multiplied by it (90 with
            ' ratio 2 gives 81+18 = 99), a negative score above -1000 is divided by it, and a
            ' score of -1000 or less is left unchanged.
            If TempBest > 0 Then
                TempBest = (TempBest * 0.9) + (TempBest * 0.1 * GetStrategyScoreForKillRatio())
            ElseIf TempBest > -1000 Then
                TempBest = (TempBest * 0.9) + (TempBest * 0.1 * (1 / GetStrategyScoreForKillRatio()))
            End If

            If makelog Then AddLog(Str(round) & ") SCORE AFTER ADJUSTMENT 0.1 (" & Str(GetStrategyScoreForKillRatio()) & ") KILL RATIO = " & Str(TempBest))

            Score += TempBest

            ' An attacker adds the round score a second time, with 80% scaled by the unused-corps
            ' ratio. For example, 99 with ratio 0.5 gives 19.8+39.6, which rounds to 59 on
            ' assignment.
            If Attacker Then
                If TempBest > 0 Then
                    TempBest = (TempBest * 0.2) + (TempBest * 0.8 * GetStrategyScoreForUnusedCorps(makelog))
                Else
                    TempBest = (TempBest * 0.2) + (TempBest * 0.8 * (1 / GetStrategyScoreForUnusedCorps(makelog)))
                End If
                If makelog Then AddLog(Str(round) & ") SCORE AFTER ADJUSTMENT (" & Str(GetStrategyScoreForUnusedCorps(False)) & ") UNUSED RATIO = " & Str(TempBest))
                Score += TempBest
            End If

            ' TempPowerAbove.Counter is an inclusive last index. For each entry, the temporary
            ' strength of corps standing in area Id is summed, and only the excess above Data1
            ' scores.
            For area = 0 To TempPowerAbove.Counter
				tempgroup = 0
				For corpsid = 0 To GroupCounter
					If CorpsLoc(corpsid) = TempPowerAbove.Id(area) Then tempgroup = tempgroup + CorpsTempStrength(corpsid)
				Next corpsid
				If tempgroup > TempPowerAbove.Data1(area) Then
					tempgroup = tempgroup - TempPowerAbove.Data1(area)
					tempgroup = tempgroup * TempPowerAbove.Data2(area)

                    ' Dividing by 1 plus the rounds left makes later rounds count more. For
                    ' example, strength 50 over a Data1 of 30, with Data2 of 2, in round 2 of 7
                    ' gives 20*2/6, which rounds to 7.
                    tempgroup = tempgroup / (1 + (roundstogo - round)) ' kak po- dolu zaradi bavnost
					Score += tempgroup
					If makelog Then AddLog(Str(tempgroup) & " points for PowerAbove Points in area " & GetAreaName(TempPowerAbove.Id(area), True))
				End If
			Next area

            If makelog Then AddLog("***=> END OF ROUND SCORE = " & Str(Score))

        Loop

		'make bonus for consistency
		consistratio = 0
		' Applies only when consistency was counted and the game is past round 1. A positive score
		' keeps half plus half times the ratio (200 at 0.75 gives 175). A negative score is
		' divided by the ratio (-200 at 0.5 gives -300), or halved when the ratio is 0.
		If StrConsistSame + StrConsistDifferent > 0 And game.Data.Round > 1 Then
			consistratio = CDbl(StrConsistSame) / CDbl(StrConsistSame + StrConsistDifferent)
			If makelog Then AddLog("CONSISTENCY MODIFIER (FOR 1/2 OF SCORE) = " & Str(consistratio))

			If Score > 0 Then
				Score = (Score * 0.5) + (Score * 0.5 * consistratio)
			ElseIf consistratio = 0 Then
				Score = (Score * 0.5)
			Else
				Score = (Score * 0.5) + (Score * 0.5 * (1 / consistratio))
			End If
		End If


        Score = Score - ClosenessToFrontScore(makelog)
        If makelog Then AddLog("***=> SCORE AFTER ADDING CLOSENESS TO PROGNOSED ENEMY POSITION = " & Str(Score))
        Score = Score - ClosenessToCurrentFrontScore(makelog)
        If makelog Then AddLog("***=> SCORE AFTER ADDING CLOSENESS TO CURRENT ENEMY POSITION= " & Str(Score))

        ' A corps whose start area had friendly supply 0 and whose final area has supply 1 adds
        ' its surviving temporary strength.
        For i = 0 To GroupCounter
			If StartFriendlySupply(CorpsStartLoc(i)) = 0 Then
				If FriendlySupply(CorpsLoc(i)) = 1 Then

					TempBest = CorpsTempStrength(i)
					Score += TempBest
					If makelog Then AddLog(Str(TempBest) & " points for surving power points from encirclement ")
				End If
			End If
		Next i
		If makelog Then AddLog("***=> FINAL SCORE AFTER ALL ROUNDS = " & Str(Score))

		TempBest = 0
		For j = 0 To GroupCounter
			TempBest += CorpsTempStrength(j)
		Next j

		' Adds the square root of total surviving strength, so 400 adds 20.
		Score += CInt(Math.Sqrt(TempBest))
		If makelog Then AddLog("***=> FINAL SCORE AFTER SQRT(TOTALTROOPS) added = " & Str(Score))


		Return Score
	End Function
    ''' <summary>
    ''' For each corps with GroupType 5 or less, in an area above 0 within CurrentAreaGroup and with
    ''' strength not above its temporary strength, finds the nearest area that is hostile by
    ''' simulated AreaOwner and has map VP or AI VP. The penalty is the rounded fourth root of
    ''' starting strength times a step bonus. For example, strength 81 gives 3, and 4 steps gives
    ''' bonus 6, for a penalty of 18.
    ''' </summary>
    Function ClosenessToFrontScore(ByVal makelog As Boolean) As Integer
        Dim corpsid, count, minstep, tempmin, tempadd, bonus As Integer
        Dim Score As Integer
        For corpsid = 0 To GroupCounter
            tempmin = 999999
            bonus = 0
            minstep = 0
            tempadd = 0

            If GroupType(corpsid) <= 5 And CorpsLoc(corpsid) > 0 Then
                If AreaGroup(CorpsLoc(corpsid)) = CurrentAreaGroup Then
                    ' A corps that lost strength in the simulation skips the search, leaving
                    ' tempmin at 999999 so it adds no penalty.
                    If CorpsStrength(corpsid) <= CorpsTempStrength(corpsid) Then

                        For count = 1 To AreaCount
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(count)) Then
                                If game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(AreaCenter(count).x, AreaCenter(count).y) > 0 Or game.Data.MapObj(0).HexObj(AreaCenter(count).x, AreaCenter(count).y).VP > 0 Then
                                    minstep = AreaSteps(count, CorpsLoc(corpsid))

                                    ' The step bonus is 0 at 1 step or less, then rises by 2 per
                                    ' step to 12 at 7 steps, and is 14 beyond that.
                                    If AreaSteps(count, CorpsLoc(corpsid)) <= 1 Then
                                        bonus = 0
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 2 Then
                                        bonus = 2
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 3 Then
                                        bonus = 4
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 4 Then
                                        bonus = 6
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 5 Then
                                        bonus = 8
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 6 Then
                                        bonus = 10
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 7 Then
                                        bonus = 12
                                    Else
                                        bonus = 14
                                    End If


                                    ' Zero-step distances are ignored, and the strict comparison
                                    ' keeps the first area found when distances tie.
                                    If minstep > 0 Then
                                        If minstep < tempmin Then
                                            tempmin = minstep
                                            tempadd = bonus
                                        End If
                                    End If

                                End If
                            End If
                        Next count
                    End If

                    ' The 99999 threshold separates a found area from the 999999 sentinel.
                    If tempmin <= 99999 Then


                        If makelog Then AddLog(Str(tempadd) & " point multiplier for " & GroupName(corpsid) & ". Closest enemy dist =" & Str(tempmin))
                        ' CInt rounds the fourth root, so 16 gives 2 and 10 (about 1.78) also
                        ' gives 2.
                        tempadd = CInt(Math.Sqrt(Math.Sqrt(corpsstartStrength(corpsid)))) * tempadd 'sqrt tempadd
                        Score += tempadd
                        If makelog Then AddLog("Removes -" & Str(tempadd))
                    End If


                End If
            End If


        Next corpsid
        Return Score
    End Function

    ''' <summary>
    ''' Uses the same filter and bonus table as ClosenessToFrontScore, but judges hostility by the
    ''' current hex regime instead of the simulated AreaOwner, and it halves the penalty.
    ''' </summary>
    Function ClosenessToCurrentFrontScore(ByVal makelog As Boolean) As Integer
        Dim corpsid, count, minstep, tempmin, tempadd, bonus As Integer
        Dim Score As Integer
        For corpsid = 0 To GroupCounter
            tempmin = 999999
            bonus = 0
            minstep = 0
            tempadd = 0

            If GroupType(corpsid) <= 5 And CorpsLoc(corpsid) > 0 Then
                If AreaGroup(CorpsLoc(corpsid)) = CurrentAreaGroup Then
                    If CorpsStrength(corpsid) <= CorpsTempStrength(corpsid) Then
                        For count = 1 To AreaCount
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(count).x, AreaCenter(count).y).Regime) Then
                                If game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(AreaCenter(count).x, AreaCenter(count).y) > 0 Or game.Data.MapObj(0).HexObj(AreaCenter(count).x, AreaCenter(count).y).VP > 0 Then
                                    minstep = AreaSteps(count, CorpsLoc(corpsid))

                                    If AreaSteps(count, CorpsLoc(corpsid)) <= 1 Then
                                        bonus = 0
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 2 Then
                                        bonus = 2
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 3 Then
                                        bonus = 4
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 4 Then
                                        bonus = 6
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 5 Then
                                        bonus = 8
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 6 Then
                                        bonus = 10
                                    ElseIf AreaSteps(count, CorpsLoc(corpsid)) <= 7 Then
                                        bonus = 12
                                    Else
                                        bonus = 14
                                    End If


                                    If minstep > 0 Then
                                        If minstep < tempmin Then
                                            tempmin = minstep
                                            tempadd = bonus
                                        End If
                                    End If

                                End If
                            End If
                        Next count
                    End If

                    If tempmin <= 99999 Then


                        If makelog Then AddLog(Str(tempadd) & " point multiplier for " & GroupName(corpsid) & ". Closest CURRENT FRONT enemy dist =" & Str(tempmin))
                        tempadd = CInt(Math.Sqrt(Math.Sqrt(corpsstartStrength(corpsid)))) * tempadd 'sqrt tempadd
                        ' The division yields a Double that rounds to even when assigned, so 18
                        ' gives 9, 3 gives 2 and 5 gives 2.
                        tempadd = (tempadd / 2) 'Half for current
                        Score += tempadd
                        If makelog Then AddLog("Removes -" & Str(tempadd))
                    End If


                End If
            End If


        Next corpsid
        Return Score
    End Function
    ''' <summary>
    ''' A breadth-first search over wide borders with values from 1 to 98. nowterritory stores 1 for
    ''' the start area and the level plus 1 for each reached area. It returns the number of border
    ''' crossings to reach too, or 9999 if too is unreachable, exceeds maxstep or equals from.
    ''' </summary>
    Function GetAreaBorderSteps(ByVal from As Integer, ByVal too As Integer, ByVal maxstep As Integer) As Integer
		'ot area from do area too s denuishto lizane po granica do maksimum maxstep.
		Dim i, j, n, nr As Integer
		Dim nowterritory(AreaCount) As Integer
        nowterritory(from) = 1
        n = 1
        nr = 0
        Do Until n = 0
            n = 0
            nr = nr + 1
            ' The limit is checked before each level expands, so maxstep 2 still allows results of
            ' 1 and 2, and maxstep 0 always returns 9999.
            If nr > maxstep Then Return (9999)
            For i = 1 To AreaCount
                If nowterritory(i) = nr Then
                    For j = 1 To AreaCount
                        If AreaWideBorder(i, j) > 0 And AreaWideBorder(i, j) < 99 And i <> j Then
                            If nowterritory(j) = 0 Then
                                nowterritory(j) = nr + 1
                                ' Returning as soon as too is labelled gives the shortest crossing
                                ' count, because levels expand in order.
                                If too = j Then Return (nr)
                                n = 1
                            End If
                        End If
                    Next j
                End If
            Next i
        Loop
		Return (9999)
	End Function

	''' <summary>
	''' Runs the same search over narrow borders, but uses the shared stemp array, which must hold
	''' at least AreaCount+1 entries. It is cleared first because earlier calls leave their level
	''' labels in it.
	''' </summary>
	Function GetAreaNarrowBorderSteps(ByVal from As Integer, ByVal too As Integer, ByVal maxstep As Integer) As Integer
		'ot area from do area too s denuishto lizane po granica do maksimum maxstep.
		Dim i, j, n, nr As Integer
		For i = 0 To AreaCount
			stemp(i) = 0
		Next i
		stemp(from) = 1
		n = 1
		nr = 0
		Do Until n = 0
			n = 0
			nr = nr + 1
			If nr > maxstep Then Return (9999)
			For i = 1 To AreaCount
				If stemp(i) = nr Then
					For j = 1 To AreaCount
						If AreaNarrowBorder(i, j) > 0 And AreaNarrowBorder(i, j) < 99 And (i <> j) Then
							If stemp(j) = 0 Then
								stemp(j) = nr + 1
								If too = j Then Return (nr)
								n = 1
							End If
						End If
					Next j
				End If
			Next i
        Loop
		Return (9999)
	End Function


End Class
