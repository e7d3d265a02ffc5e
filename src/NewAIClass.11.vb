' Simulates one round of the planned corps moves for every area of the current area group: attacks
' by friendly corps, then counterattacks by the enemy. For each area it first pools the friendly
' corps that have come close enough to it and fights a battle against the estimated enemy
' strength. Once the area is cleared, it moves corps in and, through the AI regime's own
' territory, on along their stored waypoints. It then estimates a counterattack from bordering
' hostile areas on areas the AI regime holds, applies losses to both sides and, if no staying
' garrison corps survives, gives the area and the enemy strength that moved in to the enemy. All
' results are written back into shared class arrays such as corps strength, location and move
' progress, area owner, enemy strength and counter-attack bookkeeping. Successive calls therefore
' carry each round's outcome forward, and areas handled later in a call see what earlier areas
' changed.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass
    ''' <summary>
    ''' straty is searched by corps index with FindNr, and its Data1 to Data5 columns give the
    ''' corps' successive waypoint areas, picked by the value of CorpsMove. round controls strategic
    ''' speed (only after round 1), which rounds raise CorpsTopRatio (1 and 2 only) and which rounds
    ''' simulate counterattacks. makelog is only tested to decide whether to call AddLog.
    ''' </summary>
    Sub GetStrategyScore_Attacks(ByRef straty As SimpleList, ByVal round As Integer, ByVal makelog As Boolean)
        ' These locals are Integers, so under Option Strict Off every Double result assigned to
        ' them is rounded to the nearest whole number, with halves going to the even neighbour.
        ' This covers strength times ratio, distance divided by 20 and similar values.
        Dim i, area, s, sidesikwil, counter, reserve, dist, open As Integer
        Dim distance As Integer
        Dim battlepoints, his, mycode, j, k As Integer
        Dim attackthis As Integer
        Dim string4, triedarea, attackroutefound, elim, corestrength As Integer
        Dim combatsupport As Integer
        Dim totaloff, totaldeff, possibleoffspread, defensivelossesfirstround, offensivelosses As Integer
        Dim quitthisarea, totaldeffbest, totallosses, planecasualties As Integer
        Dim tsng, tsng2 As Single
        Dim t, st As Integer
        Dim temp1, temp2 As Integer
        Dim terugtrek, opphoping As Integer
        Dim temp3, bron As Integer

        ' Areas are numbered from 1 here, while corps run from 0 to GroupCounter.
        For area = 1 To AreaCount

            ' Only areas of the current group are simulated. The counterattack loops further down
            ' can still reduce AreaEnemy of bordering areas outside the group, because they test
            ' only the border.
            If AreaGroup(area) = CurrentAreaGroup Then
                ' aandervleuel first counts the distinct areas an attack comes from, and is later
                ' reused for counterattack directions.
                Dim aandervleuel As Integer

                temp1 = 0
                aandervleuel = 0
                ' temp3 keeps the target's neighbour count so the flank bonus below can compare it
                ' with the number of distinct source areas.
                temp3 = GetAreaNeighbourCount(area)
                planecasualties = 0
                ' StrTempCorps and StrTempCorpsMod are rebuilt for each area as parallel lists of
                ' the participating corps and their progress factor; -1 means the lists are empty.
                StrTempCorpsCounter = -1
                For i = 0 To GroupCounter
                    ' A corps joins only if it targets this area, stands in an area held by the AI
                    ' regime or an ally, and still has strength left after earlier battles in this
                    ' call.
                    If CorpsTarget(i) = area And game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(CorpsLoc(i)), GetGameDataTurn(), False) = True And CorpsTempStrength(i) > 0 Then
                        temp2 = 0
                        ' Distance falls back from the narrow border to the normal, wide and broad
                        ' border values whenever the previous one is zero or above the cutoff, so
                        ' the first usable value wins.
                        distance = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                        If distance = 0 Or distance > 99 Then distance = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                        If distance = 0 Or distance > 99 Then distance = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                        If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                        If distance = 0 Then
                            distance = distance
                            temp2 = 1
                        End If

                        ' On the corps' first leg (CorpsMove equal to 1) a stored path distance
                        ' replaces the border value. The friendly table is used when the target's
                        ' centre hex belongs to the AI regime or an ally, and the other table
                        ' otherwise.
                        If CorpsMove(i) = 1 Then
                            If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsTarget(i)).x, AreaCenter(CorpsTarget(i)).y).Regime), GetGameDataTurn(), False) = True Then
                                ' Row i exists only if the table was sized for this corps;
                                ' otherwise the border chain is used.
                                If HisAreaDistanceFriendly.GetUpperBound(0) >= i Then
                                    If HisAreaDistanceFriendly(i, CorpsTarget(i)) < 9999 Then
                                        ' Stored distances are divided by 20 to put them on the
                                        ' move-progress scale, so 180 becomes 9. A value of 9999
                                        ' or more means no path.
                                        distance = HisAreaDistanceFriendly(i, CorpsTarget(i)) / 20
                                    Else
                                        ' Without a path, a corps in a normal area gets distance
                                        ' 99, which keeps it out of the attack for many rounds. A
                                        ' corps in an extra area falls back to the border values
                                        ' instead.
                                        If AreaIsExtra(CorpsLoc(i)) = False Then
                                            distance = 99
                                        Else
                                            distance = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                            If distance = 0 Or distance > 99 Then distance = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                            If distance = 0 Or distance > 99 Then distance = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                            If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                                        End If
                                    End If
                                Else
                                    distance = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                    If distance = 0 Or distance > 99 Then distance = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                    If distance = 0 Or distance > 99 Then distance = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                    If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                                End If

                            Else
                                If HisAreaDistance.GetUpperBound(0) >= i Then
                                    If HisAreaDistance(i, CorpsTarget(i)) < 9999 Then
                                        distance = HisAreaDistance(i, CorpsTarget(i)) / 20
                                    Else
                                        If AreaIsExtra(CorpsLoc(i)) = False Then
                                            distance = 99
                                        Else
                                            distance = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                            If distance = 0 Or distance > 99 Then distance = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                            If distance = 0 Or distance > 99 Then distance = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                            If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                                        End If
                                    End If
                                Else
                                    distance = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                    If distance = 0 Or distance > 99 Then distance = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                    If distance = 0 Or distance > 99 Then distance = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                    If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                                End If
                            End If
                        End If

                        ' From round 2 on, a strategic corps heading into a target whose
                        ' FriendlySupply is exactly 1 counts as one step away.
                        If round > 1 And CorpsStrategic(i) = True And FriendlySupply(area) = 1 Then

                            If makelog = True Then AddLog(GroupName(i) & " HAS STRATEGIC SPEED")
                            distance = 1

                        ElseIf CorpsStrategic(i) = True And FriendlySupply(area) = 0 Then

                        End If

                        If makelog = True Then AddLog(GroupName(i) & ". FROM: " & GetAreaName(CorpsLoc(i), True) & ". TOO: " & GetAreaName(area, True) & ". Move progress is " & Str(CorpsMoveProgress(i)) & " of " & Str(distance))

                        ' A corps takes part once it has covered at least 66% of the distance or
                        ' is fewer than 5 steps away, and its own location must be supplied. With
                        ' distance 10, progress 7 qualifies and 6 does not; with distance 4, even
                        ' progress 0 qualifies.
                        If CorpsMoveProgress(i) >= distance * 0.66 Or distance - CorpsMoveProgress(i) < 5 Then
                            If FriendlySupply(CorpsLoc(i)) > 0 Then
                                If temp2 = 1 Then
                                    temp2 = temp2
                                End If

                                ' The contribution starts from the corps' current strength. Its
                                ' air effect percentage times its air strength is pooled
                                ' separately in planecasualties and later raises the ratio.
                                temp2 = CorpsTempStrength(i)
                                planecasualties = planecasualties + CorpsAirEffect(i) / 100 * CorpsTempAirStrength(i)
                                ' Any stance other than 3 halves the contribution. When rule
                                ' variable 813 is 0 or 1 the result is also divided by the
                                ' regime's AIConservative, so a value of 2 halves it again.
                                If CorpsStance(i) <> 3 Then temp2 = temp2 * 0.5
                                If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 1 Then
                                    temp2 = temp2 * (1 / game.Data.RegimeObj(game.Data.Turn).AIConservative)
                                End If

                                StrTempCorpsCounter = StrTempCorpsCounter + 1
                                ' ReDim Preserve grows both lists by one entry and keeps the
                                ' earlier entries.
                                ReDim Preserve StrTempCorps(StrTempCorpsCounter)
                                ReDim Preserve StrTempCorpsMod(StrTempCorpsCounter)

                                ' Arriving later weakens the contribution: 133% progress or more
                                ' gives full weight, 100% gives 0.75, 82% gives 0.5, and a corps
                                ' that only just qualified gives 0.25. With distance 10, progress
                                ' 14, 10, 9 and 7 give 1, 0.75, 0.5 and 0.25. The same factor is
                                ' stored for sharing out losses later.
                                If CorpsMoveProgress(i) >= distance * 1.33 Then
                                    temp2 = temp2 * 1
                                    StrTempCorpsMod(StrTempCorpsCounter) = 1
                                ElseIf CorpsMoveProgress(i) >= distance * 1 Then
                                    temp2 = temp2 * 0.75
                                    StrTempCorpsMod(StrTempCorpsCounter) = 0.75
                                ElseIf CorpsMoveProgress(i) >= distance * 0.82 Then
                                    temp2 = temp2 * 0.5
                                    StrTempCorpsMod(StrTempCorpsCounter) = 0.5
                                ElseIf CorpsMoveProgress(i) >= distance * 0.66 Or distance - CorpsMoveProgress(i) < 5 Then
                                    temp2 = temp2 * 0.25
                                    StrTempCorpsMod(StrTempCorpsCounter) = 0.25
                                End If

                                ' temp1 adds up the weighted attack strength of all participants.
                                temp1 = temp1 + temp2
                                StrTempCorps(StrTempCorpsCounter) = i

                                ' StrCurSides records each source location once, starting at index
                                ' 1, so aandervleuel ends as the number of different areas the
                                ' attack comes from.
                                open = 0
                                For k = 1 To aandervleuel
                                    If StrCurSides(k) = CorpsLoc(i) Then open = 1
                                Next k

                                If open = 0 Then
                                    aandervleuel = aandervleuel + 1
                                    StrCurSides(aandervleuel) = CorpsLoc(i)
                                End If
                            End If

                        End If

                    End If

                Next i

                ' An area that no corps reached is skipped. An area the AI regime already owns has
                ' no battle and goes straight to the move-in pass below.
                If temp1 > 0 Then
                    If GetRegime(AreaOwner(area)) = GetGameDataTurn() Then
                        temp3 = AreaOwner(area)
                    Else
                        If makelog = True Then AddLog("GOT " & Str(temp1) & " : " & Str(AreaEnemy(area)) & " ON " & GetAreaName(area, True))
                        If makelog = True Then AddLog("Enemy strength before battle: " & Str(AreaEnemy(area)))
                        ' totaloff keeps the attack strength before the flank bonus. Losses are
                        ' computed from totaloff, while the ratio uses the boosted temp1.
                        totaloff = temp1

                        ' Attacks from several sides get a bonus based on the share of the
                        ' target's neighbours they come from, with a larger factor the more sides
                        ' are involved. With 6 neighbours and 5 source areas, temp1 is multiplied
                        ' by 1 + 5/6, about 1.83. With 3 neighbours and 2 sources only the last
                        ' tier applies: 1 + 0.25 * 2/3, about 1.17.
                        If temp3 > 4 And aandervleuel > 4 Then
                            temp1 = temp1 * (1 + (1 * (aandervleuel / temp3)))
                        ElseIf temp3 > 3 And aandervleuel > 3 Then
                            temp1 = temp1 * (1 + (0.75 * (aandervleuel / temp3)))
                        ElseIf temp3 > 2 And aandervleuel > 2 Then
                            temp1 = temp1 * (1 + (0.5 * (aandervleuel / temp3)))
                        ElseIf temp3 > 1 And aandervleuel > 1 Then
                            temp1 = temp1 * (1 + (0.25 * (aandervleuel / temp3)))
                        End If

                        ' The ratio against the bare enemy strength is the one recorded in
                        ' CorpsTopRatio. A target with no enemy strength counts as ratio 10.
                        attackthis = AreaEnemy(area)
                        If AreaEnemy(area) = 0 Then
                            tsng = 10
                        Else
                            tsng = temp1 / attackthis
                        End If

                        ' Each participant keeps the highest ratio it has reached, but only in
                        ' rounds 1 and 2.
                        For i = 0 To StrTempCorpsCounter
                            If tsng > CorpsTopRatio(StrTempCorps(i)) And round <= 2 Then CorpsTopRatio(StrTempCorps(i)) = tsng
                        Next i

                        ' AreaDefensive is a percentage bonus: a value of 50 turns 200 enemy
                        ' strength into 300.
                        If AreaDefensive(area) > 0 Then
                            attackthis = attackthis * ((100 + AreaDefensive(area)) / 100)
                            If makelog = True Then AddLog("Enemy after AreaDefensive = " & Str(attackthis))
                        End If
                        If StrAreaEntrench(area) > 0 Then
                            ' Entrenchment counts at half weight, as the average of the plain and
                            ' the fully entrenched strength. With 100 strength and entrenchment 60
                            ' this gives 50 + 160/2 = 130.
                            attackthis = attackthis / 2 + (attackthis + attackthis * (StrAreaEntrench(area) / 100)) / 2
                            If makelog = True Then AddLog("Enemy after Entrench = " & Str(attackthis))
                        End If
                        ' An unsupplied defender fights at 20% of its strength.
                        If EnemySupply(area) < 1 Then
                            attackthis = attackthis * 0.2
                            If makelog = True Then AddLog("Enemy after No-supply = " & Str(attackthis))
                        End If
                        totaldeffbest = 0

                        ' The ratio is computed again against the adjusted defender and capped at
                        ' 10.
                        If AreaEnemy(area) = 0 Then
                            tsng = 10
                        Else
                            tsng = temp1 / attackthis
                        End If

                        If tsng > 10 Then tsng = 10

                        ' In rounds 1 and 2, air power adds at most 2 to the ratio:
                        ' planecasualties * 2 divided by the larger of planecasualties and temp1.
                        ' Air power of 50 against temp1 of 200 adds 0.5, so the ratio can end
                        ' above 10 here.
                        If planecasualties > 0 And round <= 2 Then
                            tsng = tsng + ((planecasualties * 2) / System.Math.Max(planecasualties, temp1))
                            If makelog = True Then AddLog("Ratio after Air = " & Str(tsng))
                        End If
                        ' Only a ratio above 1 causes losses. The divisor starts at 6/sqrt(min(9,
                        ' ratio)), so ratio 4 gives 3 and any ratio of 9 or more gives 2; better
                        ' odds mean a smaller divisor and more damage.
                        If tsng > 1 Then
                            tsng2 = 6 / System.Math.Sqrt(System.Math.Min(9, tsng))

                            If makelog = True Then AddLog("TSng For defender casualties = " & Str(tsng2))

                            ' Strong entrenchment, and separately strong area defence, raise the
                            ' divisor in tiers and so reduce the damage. STRATEGY_MINIMUMEPATURN
                            ' is the lowest threshold.
                            If StrAreaEntrench(area) > 150 Then
                                tsng2 = tsng2 * 1.66
                                If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(tsng2))
                            ElseIf StrAreaEntrench(area) > 100 Then
                                tsng2 = tsng2 * 1.44
                                If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(tsng2))
                            ElseIf StrAreaEntrench(area) > STRATEGY_MINIMUMEPATURN Then
                                tsng2 = tsng2 * 1.22
                                If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(tsng2))
                            End If

                            If AreaDefensive(area) > 150 Then
                                tsng2 = tsng2 * 1.66
                                If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(tsng2))
                            ElseIf AreaDefensive(area) > 100 Then
                                tsng2 = tsng2 * 1.44
                                If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(tsng2))
                            ElseIf AreaDefensive(area) > STRATEGY_MINIMUMEPATURN Then
                                tsng2 = tsng2 * 1.22
                                If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(tsng2))
                            End If

                            ' A positive rule variable 394 multiplies the divisor directly.
                            If game.Data.RuleVar(394) > 0 Then
                                tsng2 = tsng2 * game.Data.RuleVar(394)
                                If makelog = True Then AddLog("TSng For defender casualties after rulevar394= " & Str(tsng2))
                            End If

                            ' The final factor of 0.66 lowers the divisor, which raises the damage
                            ' by about half.
                            tsng2 = tsng2 * 0.66
                            If makelog = True Then AddLog("TSng For defender casualties after *0.66 = " & Str(tsng2))

                            ' totaldeff is the loss the attack inflicts on the enemy. With ratio 4
                            ' and no modifiers the divisor is 3 * 0.66 = 1.98, so totaloff 400
                            ' gives 202.
                            totaldeff = (totaloff / tsng2)

                            ' The divisor is rebuilt with the same steps but less logging, and its
                            ' result becomes the attacking corps' total loss.
                            tsng2 = 6 / System.Math.Sqrt(System.Math.Min(9, tsng))

                            If StrAreaEntrench(area) > 150 Then
                                tsng2 = tsng2 * 1.66

                            ElseIf StrAreaEntrench(area) > 100 Then
                                tsng2 = tsng2 * 1.44
                            ElseIf StrAreaEntrench(area) > STRATEGY_MINIMUMEPATURN Then
                                tsng2 = tsng2 * 1.22
                            End If

                            If AreaDefensive(area) > 150 Then
                                tsng2 = tsng2 * 1.66
                            ElseIf AreaDefensive(area) > 100 Then
                                tsng2 = tsng2 * 1.44
                            ElseIf AreaDefensive(area) > STRATEGY_MINIMUMEPATURN Then
                                tsng2 = tsng2 * 1.22
                            End If

                            If game.Data.RuleVar(394) > 0 Then tsng2 = tsng2 * game.Data.RuleVar(394)

                            tsng2 = tsng2 * 0.66
                            If makelog = True Then AddLog("TSng For defender casualties after *0.66 = " & Str(tsng2))

                            totaldeffbest = (totaloff / tsng2)
                        Else
                            ' A ratio of 1 or below leaves both sides unharmed.
                            totaldeff = 0
                            totaldeffbest = 0
                        End If

                        ' The defender cannot lose more than it has, and when its loss is capped
                        ' the attacker's loss shrinks in the same proportion. Losses of 202
                        ' against 150 enemy strength become 150 on each side, since 202 * 150/202
                        ' = 150.
                        If totaldeff > AreaEnemy(area) Then

                            totaldeffbest = totaldeffbest * (AreaEnemy(area) / totaldeff)
                            totaldeff = AreaEnemy(area)

                        End If

                        ' Enemy strength is reduced in place, so the move-in test below and later
                        ' rounds see the reduced value.
                        AreaEnemy(area) = AreaEnemy(area) - totaldeff

                        ' The attackers cannot lose more than their unboosted total.
                        If totaldeffbest > totaloff Then totaldeffbest = totaloff

                        If makelog = True Then AddLog("ratio: " & Str(tsng) & " totdam = " & Str(totaldeffbest) & ", totdam2 = " & Str(totaldeff))

                        If makelog = True Then AddLog("Enemy strength after: " & Str(AreaEnemy(area)))
                        If makelog = True Then AddLog("Friendly strength after: " & Str(totaloff - totaldeffbest))

                        ' Each participant's loss is its weighted strength (current strength times
                        ' its progress factor) as a share of the boosted temp1. A corps with 120
                        ' strength and factor 0.5, with temp1 300 and a total loss of 90, loses 90
                        ' * 60/300 = 18.
                        For k = 0 To StrTempCorpsCounter
                            i = StrTempCorps(k)

                            If makelog = True Then AddLog(GroupName(i) & " LOSES " & Str(totaldeffbest * (CorpsTempStrength(i) * StrTempCorpsMod(k) / temp1)))
                            totallosses = 0
                            ' totallosses is the same share clamped to the corps' strength, and it
                            ' is added to CorpsPowerLeft. The strength itself is reduced without
                            ' that clamp and is then clamped at zero.
                            If temp1 > 0 Then totallosses = totaldeffbest * (CorpsTempStrength(i) * StrTempCorpsMod(k) / temp1)
                            If totallosses > CorpsTempStrength(i) Then totallosses = CorpsTempStrength(i)
                            If temp1 > 0 Then
                                CorpsTempStrength(i) -= totaldeffbest * (CorpsTempStrength(i) * StrTempCorpsMod(k) / temp1)
                            End If
                            If temp1 > 0 Then
                                CorpsPowerLeft(i) += totallosses
                            End If
                            ' CorpsFirstAreaBattle records only the first area each corps fought
                            ' in.
                            If CorpsFirstAreaBattle(i) = 0 Then CorpsFirstAreaBattle(i) = area

                            If 0 > CorpsTempStrength(i) Then CorpsTempStrength(i) = 0

                        Next k

                        ' Negative enemy strength is set to zero so the move-in test below sees a
                        ' cleared area.
                        If 0 >= AreaEnemy(area) Then AreaEnemy(area) = 0

                    End If

                    ' In the move-in pass, once the area has no enemy strength left, every corps
                    ' targeting it moves in if its progress covers the distance, whether it fought
                    ' or not.
                    For i = 0 To GroupCounter

                        If CorpsTarget(i) = area And AreaEnemy(area) <= 0 Then

                            ' Distance is worked out as in the gathering loop. The one difference
                            ' is the case without a table row, where the narrow border is skipped
                            ' and the wide border replaces the normal one only when that is zero.
                            distance = AreaNarrowBorder(CorpsLoc(i), area)
                            If distance = 0 Or distance > 99 Then distance = AreaBorder(CorpsLoc(i), area)
                            If distance = 0 Or distance > 99 Then distance = AreaWideBorder(CorpsLoc(i), area)
                            If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), area)
                            If distance = 0 Then distance = distance

                            If CorpsMove(i) = 1 Then
                                If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).Regime), GetGameDataTurn(), False) = True Then

                                    If HisAreaDistanceFriendly.GetUpperBound(0) >= i Then
                                        If HisAreaDistanceFriendly(i, area) < 9999 Then
                                            distance = HisAreaDistanceFriendly(i, area) / 20
                                        Else
                                            If AreaIsExtra(CorpsLoc(i)) = False Then
                                                distance = 99
                                            Else
                                                distance = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                                If distance = 0 Or distance > 99 Then distance = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                                If distance = 0 Or distance > 99 Then distance = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                                If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                                            End If
                                        End If
                                    Else
                                        distance = AreaBorder(CorpsLoc(i), area)
                                        If distance = 0 Then distance = AreaWideBorder(CorpsLoc(i), area)
                                        If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), area)

                                    End If
                                Else
                                    If HisAreaDistance.GetUpperBound(0) >= i Then
                                        If HisAreaDistance(i, area) < 9999 Then
                                            distance = HisAreaDistance(i, area) / 20
                                        Else
                                            If AreaIsExtra(CorpsLoc(i)) = False Then
                                                distance = 99
                                            Else
                                                distance = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                                If distance = 0 Or distance > 99 Then distance = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                                If distance = 0 Or distance > 99 Then distance = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                                If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                                            End If
                                        End If
                                    Else
                                        distance = AreaBorder(CorpsLoc(i), area)
                                        If distance = 0 Then distance = AreaWideBorder(CorpsLoc(i), area)
                                        If distance = 0 Or distance > 98 Then distance = AreaBroadBorder(CorpsLoc(i), area)

                                    End If
                                End If

                            End If

                            ' The same strategic-speed rule as in the gathering loop applies here.
                            If round > 1 And CorpsStrategic(i) = True And FriendlySupply(area) = 1 Then
                                If makelog = True Then AddLog(GroupName(i) & " HAS STRATEGIC SPEED")
                                distance = 1
                            ElseIf CorpsStrategic(i) = True And FriendlySupply(area) = 0 Then
                            End If

                            ' Arriving uses up the distance from the progress, so progress 12 over
                            ' distance 8 leaves 4 for the next leg.
                            If CorpsMoveProgress(i) >= distance Then

                                CorpsLoc(i) = area
                                CorpsMoveProgress(i) = CorpsMoveProgress(i) - distance

                                'can newCorps conquer?
                                temp3 = AreaOwner(area)
                                ' temp3 keeps the previous owner so the branch below can tell a
                                ' conquest from a move through the AI regime's own area. Only an
                                ' area held by neither the AI regime nor an ally changes hands.
                                If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(AreaOwner(area)), GetGameDataTurn(), False) = False Then
                                    AreaOwner(area) = GetRegime(game.Data.Turn)

                                    If makelog = True Then AddLog("CONQUERED AREA!!")
                                End If

                                ' After taking an area that was not the AI regime's own, the corps
                                ' moves to its next leg, carrying over at most 4 progress.
                                If GetRegime(temp3) <> GetGameDataTurn() Then
                                    CorpsMove(i) = CorpsMove(i) + 1
                                    If CorpsMoveProgress(i) > 4 Then CorpsMoveProgress(i) = 4
                                Else
                                    ' Through the regime's own area the corps keeps going this
                                    ' round along its stored waypoints. Each pass advances
                                    ' CorpsMove, reads that step's waypoint from straty, and moves
                                    ' there if it is an own area and the remaining progress covers
                                    ' the border distance.
                                    Do
                                        temp2 = -1
                                        CorpsMove(i) = CorpsMove(i) + 1
                                        ' FindNr is called with the corps index as its only
                                        ' argument other than -1.
                                        bron = straty.FindNr(i, -1, -1, -1, -1, -1)

                                        ' Steps beyond 5 leave temp2 at -1, which ends the loop.
                                        If CorpsMove(i) = 1 Then temp2 = straty.Data1(bron)
                                        If CorpsMove(i) = 2 Then temp2 = straty.Data2(bron)
                                        If CorpsMove(i) = 3 Then temp2 = straty.Data3(bron)
                                        If CorpsMove(i) = 4 Then temp2 = straty.Data4(bron)
                                        If CorpsMove(i) = 5 Then temp2 = straty.Data5(bron)

                                        ' A waypoint of 0 or less, or one equal to the current
                                        ' location, ends the loop and clears the progress.
                                        If temp2 > 0 And temp2 <> CorpsLoc(i) Then

                                            If GetRegime(AreaOwner(temp2)) = GetGameDataTurn() Then

                                                distance = AreaBorder(CorpsLoc(i), temp2)
                                                If distance = 0 Then distance = AreaWideBorder(CorpsLoc(i), temp2)
                                                If distance = 0 Then distance = AreaBroadBorder(CorpsLoc(i), temp2)

                                                ' From round 2 on, a strategic corps moves into a
                                                ' supplied own area at no cost.
                                                If round > 1 And CorpsStrategic(i) = True And FriendlySupply(temp2) = 1 Then

                                                    distance = 0
                                                ElseIf CorpsStrategic(i) = True And FriendlySupply(temp2) = 0 Then
                                                End If

                                                ' Progress is reset to zero after each hop, so a
                                                ' further hop this round needs a distance of zero.
                                                ' That happens for strategic moves or when no border
                                                ' value is set.
                                                If CorpsMoveProgress(i) >= distance Then
                                                    CorpsLoc(i) = temp2
                                                    CorpsMoveProgress(i) = 0
                                                    If 0 > CorpsMoveProgress(i) Then CorpsMoveProgress(i) = 0
                                                Else
                                                    temp2 = -1
                                                End If

                                            Else
                                                ' A waypoint not owned by the AI regime ends the
                                                ' chain for this round.
                                                temp2 = -1
                                            End If
                                        Else
                                            temp2 = -1
                                            CorpsMoveProgress(i) = 0
                                        End If

                                    Loop While temp2 > 0

                                End If
                            Else

                            End If
                        End If
                    Next i
                End If

                'COUNTERATTACKS
                If (round < 5 Or Meeting = True Or Attacker = False Or game.Data.RuleVar(386) = 1 Or round Mod 2 = 0) And GetRegime(AreaOwner(area)) = GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).Regime) And GetGameDataTurn = GetRegime(AreaOwner(area)) Then

                    ' Counterattacks are simulated only on areas the AI regime owns whose centre
                    ' hex belongs to the same regime. From round 5 on they run only in even
                    ' rounds, unless Meeting is set, the AI is not the attacker or rule variable
                    ' 386 is 1. temp1 collects the enemy's counter power and reserve the defending
                    ' strength.
                    temp1 = 0
                    reserve = 0 'core group
                    corestrength = 0
                    combatsupport = 0
                    opphoping = 0
                    tsng = 0
                    aandervleuel = 0

                    ' Sources are areas of the same group that share a narrow border with this
                    ' area, are not the AI regime's own, are hostile, and have an EnemySupplyGone
                    ' value below 2.
                    For i = 1 To AreaCount

                        If AreaGroup(i) = CurrentAreaGroup Then

                            If i <> area And AreaNarrowBorder(area, i) > 0 Then

                                If GetRegime(AreaOwner(i)) <> GetGameDataTurn() And EnemySupplyGone(i) < 2 Then

                                    If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(i))) = True Then

                                        ' Each time an enemy-held neighbour with troops is seen
                                        ' here, its StrCounterAttack toward this area rises by 4,
                                        ' so readiness builds over repeated rounds. With rule
                                        ' variable 831 at 0 it reaches a border value of 8 on the
                                        ' second pass.
                                        If AreaEnemy(i) > 0 Then


                                            'SET STRATEGY THAT ENEMY AREA MAY HAVE COUNTERATTAKE
                                            StrCounterAttack(i, area) += 4

                                            ' Only neighbours with some fuzzy-VP enemy neighbour
                                            ' count add power. Each gives its strength divided by
                                            ' that count and weighted by this area's AreaFuzzyVP,
                                            ' so an enemy facing several targets spreads its
                                            ' threat among them.
                                            If GetAreaEnemyNeighbourCountFuzzyVP(i) > 0 Then
                                                aandervleuel += 1

                                                ' Up to 8 directions and their owners are recorded.
                                                ' Once a counter step is set while the first slot is
                                                ' still empty, the record is left unchanged.
                                                If Not (AreaCounterStep(area) > 0 And AreaCounterDirections(area, 1) = 0) Then
                                                    If aandervleuel < 9 Then AreaCounterDirections(area, aandervleuel) = i
                                                    If aandervleuel < 9 Then AreaCounterRegime(area, aandervleuel) = AreaOwner(i)
                                                End If

                                                ' Because a narrow border is already required above,
                                                ' the else branch runs only when AreaBorderNoBridge
                                                ' is 1 or more. Without a bridge, full power needs
                                                ' readiness minus rule variable 831 to reach
                                                ' ROLEARMOUR plus the border, and 20% power needs
                                                ' the border alone. 10% power needs half the border,
                                                ' when rule variable 826 is 0 and the AI is not the
                                                ' attacker.
                                                If AreaNarrowBorder(area, i) > 0 And AreaBorderNoBridge(area, i) < 1 Then
                                                    If StrCounterAttack(i, area) - game.Data.RuleVar(831) >= ROLEARMOUR + AreaBorder(area, i) Then
                                                        temp1 += ((AreaEnemy(i) * AreaFuzzyVP(area)) / GetAreaEnemyNeighbourCountFuzzyVP(i))
                                                    ElseIf StrCounterAttack(i, area) - game.Data.RuleVar(831) >= 0 + AreaBorder(area, i) Then
                                                        temp1 += 0.2 * (((AreaEnemy(i) * AreaFuzzyVP(area)) / GetAreaEnemyNeighbourCountFuzzyVP(i)))
                                                    ElseIf game.Data.RuleVar(826) = 0 And Attacker = False And StrCounterAttack(i, area) - game.Data.RuleVar(831) >= (AreaBorder(area, i) / 2) Then
                                                        temp1 += 0.1 * (((AreaEnemy(i) * AreaFuzzyVP(area)) / GetAreaEnemyNeighbourCountFuzzyVP(i)))
                                                    End If
                                                Else
                                                    ' In the else branch the border alone gives full
                                                    ' power, and half the border gives 10% under the
                                                    ' same rule and side conditions.
                                                    If StrCounterAttack(i, area) - game.Data.RuleVar(831) >= AreaBorder(area, i) Then
                                                        temp1 += (((AreaEnemy(i) * AreaFuzzyVP(area)) / GetAreaEnemyNeighbourCountFuzzyVP(i)))
                                                    ElseIf game.Data.RuleVar(826) = 0 And Attacker = False And StrCounterAttack(i, area) - game.Data.RuleVar(831) >= (AreaBorder(area, i) / 2) Then
                                                        temp1 += 0.1 * (((AreaEnemy(i) * AreaFuzzyVP(area)) / GetAreaEnemyNeighbourCountFuzzyVP(i)))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Next i

                    ' A defending AI expects counterattacks 40% stronger.
                    If Attacker = False Then
                        temp1 = temp1 * 1.4

                    End If

                    ' StrAreaNegPow adds its absolute value as extra counter power and counts as
                    ' at least one direction.
                    If StrAreaNegPow(area) <> 0 Then
                        temp1 = temp1 + Math.Abs(StrAreaNegPow(area))
                        If aandervleuel = 0 Then aandervleuel = 1
                    End If

                    ' AreaCounterPower keeps the strongest counter power seen once the current
                    ' round has reached AreaCounterStep. AreaCounterStep records the first round
                    ' that set it.
                    If temp1 > AreaCounterPower(area) And round + 1 > AreaCounterStep(area) Then
                        AreaCounterPower(area) = temp1
                        If AreaCounterStep(area) = 0 Then AreaCounterStep(area) = round
                    End If

                    ' For the defence, each corps standing in the area adds its strength:
                    ' corestrength takes it raw, and reserve takes it after modifiers.
                    For i = 0 To GroupCounter

                        If CorpsLoc(i) = area Then

                            ' distance is reused here to hold a strength value.
                            distance = CorpsTempStrength(i)

                            corestrength += distance
                            ' Corps entrenchment is a percentage bonus. A corps about to move on
                            ' to another area of the AI regime contributes nothing to reserve.
                            distance = distance * ((100 + CorpsEntrench(i)) / 100)
                            If CorpsLoc(i) > -1 And CorpsTarget(i) > -1 Then
                                If CorpsTarget(i) <> CorpsLoc(i) And GetRegime(AreaOwner(CorpsTarget(i))) = GetGameDataTurn() Then
                                    distance = 0
                                End If
                            End If

                            ' A corps with no target and a stance other than 1 defends at 66%, and
                            ' an unsupplied area cuts each corps to 20%.
                            If CorpsStance(i) <> 1 And CorpsTarget(i) < 1 Then distance = distance * 0.66

                            If FriendlySupply(area) < 1 Then distance = distance * 0.2

                            reserve = reserve + distance

                        ElseIf AreaBorder(area, CorpsLoc(i)) > 0 Then

                        End If

                    Next i

                    ' Area defence is applied once, as a percentage bonus on the whole reserve.
                    If AreaDefensive(area) > 0 Then
                        reserve = reserve * ((100 + AreaDefensive(area)) / 100)
                    End If

                    ' The ratio is counter power over reserve, capped at 9. It is 10 before the
                    ' cap when there is no reserve, and 0 when there is no counter power.
                    If reserve = 0 And temp1 > 0 Then
                        tsng = 10
                    ElseIf temp1 > 0 And reserve > 0 Then
                        tsng = temp1 / reserve
                    Else
                        tsng = 0
                    End If


                    totaldeffbest = 0
                    totaldeff = 0

                    If tsng > 9 Then tsng = 9

                    If tsng > 5 And tsng < 8 Then tsng = tsng
                    ' Above ratio 1, two divisors are used: one with the ratio capped at 9 for the
                    ' damage to the garrison, and one capped at 2 for the damage to the
                    ' counterattacker. With the AI attacking and ratio 4 these are 6/2 = 3 and
                    ' 6/1.414, about 4.24. So 300 counter power does 100 damage to the garrison
                    ' and about 71 to the enemy.
                    If tsng > 1 Then

                        If Attacker = True Then
                            tsng2 = 6 / System.Math.Sqrt(System.Math.Min(9, tsng))
                            If game.Data.RuleVar(395) > 0 Then tsng2 = tsng2 * game.Data.RuleVar(395)
                            totaldeffbest = (temp1 / tsng2)

                            tsng2 = 6 / System.Math.Sqrt(System.Math.Min(2, tsng))
                            If game.Data.RuleVar(395) > 0 Then tsng2 = tsng2 * game.Data.RuleVar(395)
                            totaldeff = (temp1 / tsng2)
                        Else
                            ' When the AI is not the attacker the divisor is 13 / ratio^0.9
                            ' instead: about 3.73 at ratio 4, and about 6.97 when the ratio is
                            ' capped at 2.
                            tsng2 = 13 / System.Math.Sqrt(System.Math.Pow(System.Math.Min(9, tsng), 1.8))
                            If game.Data.RuleVar(395) > 0 Then tsng2 = tsng2 * game.Data.RuleVar(395)
                            totaldeffbest = (temp1 / tsng2)

                            tsng2 = 13 / System.Math.Sqrt(System.Math.Pow(System.Math.Min(2, tsng), 1.8))
                            If game.Data.RuleVar(395) > 0 Then tsng2 = tsng2 * game.Data.RuleVar(395)
                            totaldeff = (temp1 / tsng2)

                        End If


                    ElseIf tsng > 0.5 Or StrAreaNegPow(area) > 0 Then
                        ' For a ratio above 0.5 up to 1, or with a positive StrAreaNegPow, the
                        ' garrison takes counter power / 6 and the enemy takes counter power / (6
                        ' * ratio). The lower the ratio, the more the enemy loses: at ratio 0.75 a
                        ' power of 90 does 15 to the garrison and 20 to the enemy.
                        tsng2 = 6
                        If game.Data.RuleVar(395) > 0 Then tsng2 = tsng2 * game.Data.RuleVar(395)
                        totaldeffbest = (temp1 / tsng2)

                        tsng2 = 6 * tsng
                        If game.Data.RuleVar(395) > 0 Then tsng2 = tsng2 * game.Data.RuleVar(395)
                        totaldeff = (temp1 / tsng2)
                    Else
                        totaldeffbest = 0
                        totaldeff = 0
                    End If

                    ' A positive rule variable 829 divides both damages, after rule variable 395
                    ' has already scaled the divisors.
                    If game.Data.RuleVar(829) > 0 Then
                        totaldeffbest = totaldeffbest / game.Data.RuleVar(829)
                        totaldeff = totaldeff / game.Data.RuleVar(829)
                    End If

                    ' With no defending reserve, the counterattacker takes no damage.
                    If reserve = 0 Then totaldeff = 0
                    If totaldeffbest > 0 And makelog = True Then AddLog("COUNTERATTACK on " & GetAreaName(area, True) & ". powon= " & Str(temp1) & ", powdef=" & Str(reserve) & " (core=" & Str(corestrength) & ", neighbours=" & Str(combatsupport) & ". CAUSES " & Str(totaldeffbest) & " dammage on defender.  And " & Str(totaldeff) & " dammage on attacker. (ratio is " & Str(tsng) & ")")

                    ' Losses are applied only if the garrison takes some damage.
                    If totaldeffbest > 0 Then

                        offensivelosses = 0
                        elim = -1
                        attackroutefound = 0
                        opphoping = 0
                        planecasualties = 0
                        triedarea = 0
                        ' totaloff now holds the counter power that each enemy area's share is
                        ' measured against. temp1 is reset to collect the power the enemy keeps
                        ' after its losses.
                        totaloff = temp1
                        temp1 = 0

                        For i = 0 To GroupCounter

                            ' Garrison losses go to corps staying in the area, each by its share
                            ' of corestrength plus combatsupport, which stays 0 in this method.
                            ' Corps about to leave for an own area are skipped, even though their
                            ' strength is counted in corestrength.
                            If CorpsLoc(i) = area And corestrength > 0 Then
                                opphoping = 1
                                If CorpsLoc(i) > -1 And CorpsTarget(i) > -1 Then
                                    If CorpsTarget(i) <> CorpsLoc(i) And GetRegime(AreaOwner(CorpsTarget(i))) = GetGameDataTurn() Then
                                        opphoping = 0
                                    End If
                                End If
                                If opphoping = 1 Then

                                    temp3 = totaldeffbest * (CorpsTempStrength(i) / (corestrength + combatsupport))
                                    ' planecasualties is reused to total the losses actually
                                    ' absorbed; any loss beyond a corps' strength is subtracted
                                    ' again below.
                                    planecasualties = planecasualties + temp3

                                    totallosses = temp3

                                    If totallosses > CorpsTempStrength(i) Then totallosses = CorpsTempStrength(i)

                                    CorpsTempStrength(i) -= temp3
                                    CorpsPowerLeft(i) += totallosses
                                    If CorpsFirstAreaBattle(i) = 0 Then CorpsFirstAreaBattle(i) = area

                                    If CorpsTempStrength(i) < 0 Then planecasualties += CorpsTempStrength(i)
                                    If 0 > CorpsTempStrength(i) Then CorpsTempStrength(i) = 0

                                    ' offensivelosses adds up the staying corps' remaining
                                    ' strength. It stays 0 only when no staying corps survives or
                                    ' when none stays.
                                    offensivelosses = offensivelosses + CorpsTempStrength(i)

                                End If

                            ElseIf AreaBorder(area, CorpsLoc(i)) > 0 And corestrength + combatsupport > 0 Then
                            End If

                        Next i

                        If totaldeff > 0 And aandervleuel = 1 Then totaldeff = totaldeff


                        aandervleuel = 0

                        ' Enemy losses are shared over bordering hostile areas in proportion to
                        ' the power each contributed, using the same readiness tiers. Any border
                        ' counts here and the divisor is at least 1. elim ends as the owner of the
                        ' last such area whose owner index is valid.
                        For i = 1 To AreaCount
                            If i <> area And AreaBorder(area, i) > 0 And totaloff > 0 Then

                                If GetRegime(AreaOwner(i)) <> GetGameDataTurn() Then

                                    If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(i))) = True Then

                                        If AreaOwner(i) > -1 Then elim = AreaOwner(i)

                                        temp3 = 0
                                        If AreaNarrowBorder(area, i) > 0 And AreaBorderNoBridge(area, i) < 1 Then
                                            If StrCounterAttack(i, area) - game.Data.RuleVar(831) >= AreaBorder(area, i) + ROLEARMOUR Then
                                                ' temp3 is totaldeff times this area's share of
                                                ' totaloff. A contribution of 120 out of 300, with
                                                ' totaldeff 71, gives about 28.
                                                temp3 = totaldeff * ((AreaEnemy(i) * AreaFuzzyVP(area)) / System.Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i)) / totaloff)

                                            ElseIf StrCounterAttack(i, area) - game.Data.RuleVar(831) >= AreaBorder(area, i) Then
                                                temp3 = totaldeff * (((AreaEnemy(i) * 0.2 * AreaFuzzyVP(area)) / System.Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / totaloff)

                                            ElseIf game.Data.RuleVar(826) = 0 And Attacker = False And StrCounterAttack(i, area) - game.Data.RuleVar(831) >= (AreaBorder(area, i) / 2) Then
                                                temp3 = totaldeff * (((AreaEnemy(i) * 0.1 * AreaFuzzyVP(area)) / System.Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / totaloff)

                                            End If
                                        Else
                                            If StrCounterAttack(i, area) - game.Data.RuleVar(831) >= AreaBorder(area, i) Then
                                                temp3 = totaldeff * (((AreaEnemy(i) * AreaFuzzyVP(area)) / System.Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / totaloff)

                                            ElseIf game.Data.RuleVar(826) = 0 And Attacker = False And StrCounterAttack(i, area) - game.Data.RuleVar(831) >= (AreaBorder(area, i) / 2) Then
                                                temp3 = totaldeff * (((AreaEnemy(i) * 0.1 * AreaFuzzyVP(area)) / System.Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / totaloff)

                                            End If
                                        End If

                                        ' And binds tighter than Or here, so this reads (Attacker
                                        ' = False And counter minus RuleVar(831) reaches half the
                                        ' border) Or (counter minus RuleVar(831) reaches the full
                                        ' border). The second half subtracts RuleVar(831) as the
                                        ' branches above do.
                                        If Attacker = False And (StrCounterAttack(i, area) - game.Data.RuleVar(831) >= (AreaBorder(area, i) / 2)) Or (StrCounterAttack(i, area) - game.Data.RuleVar(831) >= AreaBorder(area, i)) Then
                                            ' Each area that passes the test adds its surviving
                                            ' power to temp1, and aandervleuel counts those areas.
                                            AreaEnemy(i) = AreaEnemy(i) - temp3
                                            If makelog = True Then AddLog(GetAreaName(i, True) & " LOSES " & Str(temp3))
                                            If AreaEnemy(i) < 0 Then AreaEnemy(i) = 0

                                            temp1 += (AreaEnemy(i) * AreaFuzzyVP(area)) / System.Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))
                                            aandervleuel += 1
                                        End If
                                    End If
                                End If
                            End If


                        Next i


                        ' If no hostile owner borders the area, the last awake regime not allied
                        ' with the AI becomes the new owner. The whole counter power then counts
                        ' as surviving and as strength already moving in.
                        If elim = -1 Then
                            For i = 0 To game.Data.RegimeCounter
                                If game.Data.RegimeObj(i).Sleep = False Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(i, GetGameDataTurn(), False) = False Then
                                        elim = i
                                        attackroutefound = totaloff
                                        temp1 = totaloff
                                        If attackroutefound > 0 Then aandervleuel = 1
                                    End If
                                End If
                            Next i
                        End If


                        ' The counterattack succeeds only when no staying corps survives, a new
                        ' owner exists and some power remains.
                        If offensivelosses = 0 And elim > -1 And temp1 > 0 And aandervleuel > 0 Then
                            If makelog = True Then AddLog("COUNTERATTACK ON " & GetAreaName(area, True) & " SUCCEEDS!!! ENEMY TROOPS MOVE IN. " & Str(temp1 / aandervleuel) & " points move in.")

                            'move all friendly corps back to friendly areas

                            For i = 0 To GroupCounter
                                ' Corps that were already leaving for another own area are placed
                                ' there at once with progress cleared. The destroyed staying corps
                                ' remain in the area.
                                If CorpsLoc(i) = area And corestrength > 0 Then
                                    opphoping = 1
                                    If CorpsLoc(i) > -1 And CorpsTarget(i) > -1 Then
                                        If CorpsTarget(i) <> CorpsLoc(i) And GetRegime(AreaOwner(CorpsTarget(i))) = GetGameDataTurn() Then
                                            opphoping = 0
                                        End If
                                    End If
                                    If opphoping = 0 Then

                                        CorpsLoc(i) = CorpsTarget(i)
                                        CorpsMoveProgress(i) = 0
                                        If makelog = True Then AddLog("MOVED FRIENDLY " & GroupName(i) & " TO " & GetAreaName(CorpsTarget(i), True))

                                    End If

                                End If
                            Next i

                            ' Each bordering hostile area sends half the surviving power, split
                            ' evenly over the directions and weighted by its own share. With temp1
                            ' 300, 2 directions and a contribution of 120, it sends 150/2 *
                            ' 120/300 = 30.
                            For i = 1 To AreaCount
                                If i <> area And AreaBorder(area, i) > 0 Then

                                    If GetRegime(AreaOwner(i)) <> GetGameDataTurn() Then

                                        If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(i))) = True Then

                                            temp3 = (temp1 / 2) / aandervleuel * (((AreaEnemy(i) * AreaFuzzyVP(area)) / Math.Max(GetAreaEnemyNeighbourCountFuzzyVP(i), 1)) / temp1)
                                            If temp3 > AreaEnemy(i) Then temp3 = AreaEnemy(i)

                                            AreaEnemy(i) = AreaEnemy(i) - temp3
                                            If makelog = True And temp3 > 0 Then AddLog("FROM " & GetAreaName(i, True) & " : " & Str(temp3))
                                            attackroutefound = attackroutefound + temp3
                                            If AreaEnemy(i) < 0 Then AreaEnemy(i) = 0
                                            ' A source area with no enemy neighbours left empties
                                            ' into the area completely.
                                            If GetAreaEnemyNeighbourCount(i) = 0 Then
                                                attackroutefound += AreaEnemy(i)
                                                If makelog = True And temp3 > 0 Then AddLog("ALL FROM " & GetAreaName(i, True) & " : " & Str(AreaEnemy(i)))
                                                AreaEnemy(i) = 0
                                            End If
                                        End If
                                    End If
                                End If
                            Next i

                            ' The area changes hands, and its enemy strength becomes the total
                            ' that moved in.
                            AreaOwner(area) = elim
                            AreaEnemy(area) = attackroutefound

                            attackroutefound = 0

                            ' A final sweep pulls in the whole strength of any bordering area not
                            ' owned by the AI regime that has no enemy neighbours left, and adds
                            ' it to this area.
                            For i = 1 To AreaCount
                                If i <> area And AreaBorder(area, i) > 0 Then
                                    If GetRegime(AreaOwner(i)) <> GetGameDataTurn() Then

                                        If GetAreaEnemyNeighbourCount(i) = 0 Then
                                            attackroutefound = attackroutefound + AreaEnemy(i)
                                            AreaEnemy(i) = 0
                                        End If

                                    End If
                                End If
                            Next i

                            If attackroutefound > 0 Then AreaEnemy(area) = AreaEnemy(area) + attackroutefound

                        End If
                    End If
                End If
            End If

        Next area

    End Sub

End Class
