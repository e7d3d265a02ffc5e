' Computes the figures the AI uses to plan strategy: power-weighted averages of entrenchment and
' of unit position for an AI group or an area, VP totals for the map or the current area group,
' and strategy scores for kill ratio, enemy destroyed, unused groups and VP gained or lost. Most
' methods combine game.Data unit, subformation and hex data with the class's area arrays
' (AreaGroup, AreaCenter, AreaOwner, AreaEnemy and related), measured against the regime returned
' by GetGameDataTurn. CurrentAreaGroup and Attacker decide which areas count and whether hex VP or
' fuzzy area VP is summed. GetStartArea chains GetAverageCorpsUnitCoord and
' GetClosestAreaThroughSupply to map a group to an area, and GetRandomFriendlyArea draws a
' uniformly random friendly area near a given one.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns the power-weighted average CurrentEntrench over every subformation of the on-map,
    ''' non-predefined units in AI group grp, whatever their regime; CatOnly = -1 accepts every
    ''' TempCategory. For example, subformations of power 10 at entrench 50 and power 30 at entrench
    ''' 10 give (500 + 300) / 40 = 20.
    ''' </summary>
    Public Function GetAverageCorpsEntrench(ByVal grp As Integer, Optional ByVal CatOnly As Int32 = -1) As Integer
        Dim unit As Integer
        Dim sum As Integer
        Dim sub1, power, totpwr As Integer
        Dim sf, stat As Integer

        sum = 0
        totpwr = 0



        For unit = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(unit).PreDef = -1 Then

                If game.Data.UnitObj(unit).AIGroup = grp And game.Data.UnitObj(unit).X > -1 _
                    Then
                    ' Filtering on TempCategory lets a caller average only one category of unit,
                    ' with -1 meaning every category.
                    If game.Data.UnitObj(unit).TempCategory = CatOnly Or CatOnly = -1 Then

                        'TROOPS
                        For sub1 = 0 To game.Data.UnitObj(unit).SFCount
                            sf = game.Data.UnitObj(unit).SFList(sub1)
                            stat = game.Data.SFObj(sf).Type
                            ' A subformation's weight is its type's PowerPts times its Qty, so
                            ' large stacks of strong types dominate the average.
                            power = (game.Data.SFTypeObj(stat).PowerPts * game.Data.SFObj(sf).Qty)

                            sum = sum + power * game.Data.SFObj(sf).CurrentEntrench
                            totpwr = totpwr + power
                        Next sub1
                    End If
                End If

            End If
        Next unit
        ' When no subformation was found, or all of them had zero power, the method returns 0
        ' instead of dividing by zero; otherwise the Double quotient is converted back to Integer.
        If totpwr = 0 Then
            Return 0
        Else
            Return sum / totpwr
        End If
    End Function

    ''' <summary>
    ''' Works like GetAverageCorpsEntrench, but it selects units whose regime is not the current
    ''' turn's regime and whose hex lies in narrow area Area. The result is the average entrenchment
    ''' of the opposing troops in that area.
    ''' </summary>
    Public Function GetAverageAreaEntrench(ByVal Area As Integer, Optional ByVal CatOnly As Int32 = -1) As Integer
        Dim unit As Integer
        Dim sum As Integer
        Dim sub1, power, totpwr As Integer
        Dim sf, stat As Integer

        sum = 0
        totpwr = 0



        For unit = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(unit).PreDef = -1 Then
                ' GetRegime maps the unit's regime before it is compared, so units of the current
                ' regime are excluded here.
                If GetRegime(game.Data.UnitObj(unit).Regime) <> GetGameDataTurn() And game.Data.UnitObj(unit).X > -1 Then
                    ' AreaMatrixNarrow assigns each hex an area id, and only units standing inside
                    ' the requested area contribute.
                    If AreaMatrixNarrow(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y) = Area Then
                        If game.Data.UnitObj(unit).TempCategory = CatOnly Or CatOnly = -1 Then

                            'TROOPS
                            For sub1 = 0 To game.Data.UnitObj(unit).SFCount
                                sf = game.Data.UnitObj(unit).SFList(sub1)
                                stat = game.Data.SFObj(sf).Type
                                power = (game.Data.SFTypeObj(stat).PowerPts * game.Data.SFObj(sf).Qty)

                                sum = sum + power * game.Data.SFObj(sf).CurrentEntrench
                                totpwr = totpwr + power
                            Next sub1
                        End If

                    End If
                End If
            End If
        Next unit
        If totpwr = 0 Then
            Return 0
        Else
            Return sum / totpwr
        End If
    End Function
    ''' <summary>
    ''' Finds a hex that represents where AI group grp of the current regime stands. It first builds
    ''' a power-weighted centroid of its on-map units and then moves to the unit hex nearest that
    ''' point. With ReturnRoadHex it prefers the nearest unit hex that has a road. onmap is set True
    ''' only when such a road hex is found. A centroid-based result, or an early return, leaves
    ''' onmap False.
    ''' </summary>
    Public Function GetAverageCorpsUnitCoord(ByVal grp As Integer, Optional ByVal CatOnly As Int32 = -1, Optional ByVal ReturnRoadHex As Boolean = False) As Coordinate
        Dim unit As Integer
        Dim x, y As Integer
        Dim sum As Integer
        Dim Lst As New SimpleList
        Dim power, totpwr As Integer
        Dim cnt, CntWithRoad As Integer
        Dim sub1 As Integer
        Dim RoadFound As Integer

        sum = 0
        totpwr = 0
        x = 0
        y = 0
        For unit = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(unit).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(unit).Regime) = GetGameDataTurn() _
                    And game.Data.UnitObj(unit).AIGroup = grp And game.Data.UnitObj(unit).X > -1 Then
                    If game.Data.UnitObj(unit).TempCategory = CatOnly Or CatOnly = -1 Then

                        'TROOPS
                        power = game.HandyFunctionsObj.GetPowerPtsAbsolute(unit, False, True)
                        ' HQ units count at one fifth of their power so that a strong HQ sitting
                        ' behind the line pulls the centroid less. For example, a unit of power
                        ' 100 at x 10 and an HQ of power 50 at x 20 give (1000 + 20 * 10) / 110,
                        ' about 10.9.
                        If game.Data.UnitObj(unit).IsHQ = True Then
                            power = power / 5
                        End If
                        x = x + game.Data.UnitObj(unit).X * power
                        y = y + game.Data.UnitObj(unit).Y * power
                        cnt = cnt + 1
                        ' Lst keeps one entry per counted unit with its hex in Data1 and Data2, so
                        ' the centroid can later be snapped onto a real unit position.
                        Lst.Add(cnt, 0, game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, 0, 0, 0, True)
                        sum = sum + power
                    End If
                End If
            End If
        Next unit
        Dim cc As New Coordinate, sub1Sort As Integer
        cc.onmap = False
        ' When no unit qualified or all had zero power, the empty coordinate is returned with
        ' onmap False.
        If sum = 0 Then Return cc
        If Lst.Counter = -1 Then Return cc

        cc.x = x / sum
        cc.y = y / sum
        ' Each unit hex is weighted by its distance to the centroid, and entry 0 after Sort is
        ' taken as the nearest.
        For sub1Sort = 0 To Lst.Counter
            Lst.Weight(sub1Sort) = game.HandyFunctionsObj.Distance(Lst.Data1(sub1Sort), Lst.Data2(sub1Sort), 0, _
                cc.x, cc.y, 0, 9999)
        Next
        Lst.Sort()
        cc.x = Lst.Data1(0)
        cc.y = Lst.Data2(0)

        ' A second scan applies the same group, regime and category filters and keeps only units
        ' whose hex has a road in any of its six directions, weighted by distance to the snapped
        ' hex.
        If ReturnRoadHex = True Then
            'find closest with a road
            Lst = New SimpleList
            cnt = 0
            For unit = 0 To game.Data.UnitCounter

                If game.Data.UnitObj(unit).PreDef = -1 Then
                    If game.Data.UnitObj(unit).AIGroup = grp And game.Data.UnitObj(unit).X > -1 Then
                        If GetRegime(game.Data.UnitObj(unit).Regime) = GetGameDataTurn() Then
                            If game.Data.UnitObj(unit).TempCategory = CatOnly Or CatOnly = -1 Then
                                RoadFound = 0
                                cnt = cnt + 1
                                For sub1 = 0 To 5
                                    If game.Data.MapObj(0).HexObj(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y).RoadType(sub1) > -1 Then
                                        RoadFound = 1
                                    End If
                                Next
                                If RoadFound = 1 Then
                                    Lst.Add(cnt, game.HandyFunctionsObj.Distance(game.Data.UnitObj(unit).X, _
                                        game.Data.UnitObj(unit).Y, 0, cc.x, cc.y, 0, 9999), game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, 0, 0, 0, True)
                                End If
                            End If
                        End If
                    End If
                End If
            Next unit
            ' If no unit stands on a road, execution falls through and the centroid-based hex is
            ' returned with onmap still False.
            If Lst.Counter > -1 Then

                Lst.Sort()
                cc.x = Lst.Data1(0)
                cc.y = Lst.Data2(0)
                cc.onmap = True
                Return cc
            End If
        End If

        Return cc
    End Function
    ''' <summary>
    ''' Scores how many enemy points were destroyed per point of own strength lost, summed over all
    ''' areas and all groups. Enemy lost is AreaStartEnemy minus AreaEnemy, and own lost is
    ''' corpsstartStrength minus CorpsTempStrength. For example, enemy 100 down to 40 and own 50
    ''' down to 30 give 60 / 20 = 3.
    ''' </summary>
    Public Function GetStrategyScoreForKillRatio() As Single
        Dim stat, st1 As Integer
        Dim x, y As Integer
        Dim helpsum, sum1 As Single
        Dim TotalEnemy, TotalStrength, RemainingEnemy, RemainingStrength, units As Integer
        TotalEnemy = 0
        RemainingEnemy = 0
        TotalStrength = 0
        RemainingStrength = 0
        For x = 1 To AreaCount
            TotalEnemy = TotalEnemy + AreaStartEnemy(x)
            RemainingEnemy = RemainingEnemy + AreaEnemy(x)
        Next
        For x = 0 To GroupCounter
            units = 0
            If GroupType(x) > 5 Then
            End If
            TotalStrength = TotalStrength + corpsstartStrength(x)
            RemainingStrength = RemainingStrength + CorpsTempStrength(x)
        Next
        ' Remaining values are clamped to their starting totals so that reinforcements never turn
        ' a loss into a negative figure.
        If RemainingStrength > TotalStrength Then RemainingStrength = TotalStrength
        If RemainingEnemy > TotalEnemy Then RemainingEnemy = TotalEnemy

        ' Math.Max(1, ...) keeps the divisor at least 1, so with no own losses the ratio equals
        ' the raw enemy loss before the cap below.
        sum1 = CSng(TotalEnemy - RemainingEnemy) / Math.Max(1, (TotalStrength - RemainingStrength))
        ' A ratio of exactly zero, meaning no enemy losses, is reported as 1, the same as an even
        ' exchange.
        If sum1 = 0 Then sum1 = 1

        If sum1 < 0.25 Then
            sum1 = sum1
        End If


        ' The score is capped at 4 so that a single lopsided exchange cannot dominate the strategy
        ' comparison.
        If sum1 > 4 Then
            sum1 = 4
        End If

        Return sum1


    End Function

    ''' <summary>
    ''' Returns the fraction of the starting enemy strength, summed over all areas, that has been
    ''' removed, from 0 to 1. For example, 100 at start and 25 remaining give 0.75.
    ''' </summary>
    Public Function GetStrategyScoreForEnemyLeft() As Single
        Dim stat As Integer
        Dim x, y As Integer
        Dim helpsum As Single
        Dim TotalEnemy, TotalStrength, RemainingEnemy, RemainingStrength As Integer
        TotalEnemy = 0
        RemainingEnemy = 0
        TotalStrength = 0
        RemainingStrength = 0
        For x = 1 To AreaCount
            TotalEnemy = TotalEnemy + AreaStartEnemy(x)
            RemainingEnemy = RemainingEnemy + AreaEnemy(x)
        Next
        ' With no enemy at start there is nothing to destroy, and the full score of 1 is returned.
        If TotalEnemy = 0 Then Return 1
        ' More enemy than at start means the enemy was reinforced, which scores 0 instead of a
        ' negative value.
        If RemainingEnemy > TotalEnemy Then Return 0

        Return 1 - CSng(RemainingEnemy / TotalEnemy)


    End Function

    ''' <summary>
    ''' Scores what share of strength in the current area group belongs to groups counted as used,
    ''' so idle groups lower the score. With makelog, every group counted as unused is written to
    ''' the log.
    ''' </summary>
    Public Function GetStrategyScoreForUnusedCorps(ByVal makelog As Boolean) As Single
        Dim sub1, x, y, sum As Integer
        Dim SumTroops As Integer
        Dim CorpsUsed As Integer
        Dim result As Single

        SumTroops = 0
        sum = 0
        'calculate sums
        For sub1 = 0 To GroupCounter

            ' Only groups whose CorpsLoc area belongs to CurrentAreaGroup are scored.
            If AreaGroup(CorpsLoc(sub1)) = CurrentAreaGroup Then
                CorpsUsed = 0
                If CorpsStrength(sub1) > CorpsTempStrength(sub1) Or _
                    GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsLoc(sub1)).x, AreaCenter(CorpsLoc(sub1)).y).Regime) <> GetGameDataTurn() _
                    Then

                End If
                If CorpsLoc(sub1) > 0 Then
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsLoc(sub1)).x, AreaCenter(CorpsLoc(sub1)).y).Regime) <> GetGameDataTurn() Then

                    End If
                End If
                If CorpsTarget(sub1) > 0 Then
                    If GetRegime(AreaOwner(CorpsTarget(sub1))) <> GetGameDataTurn() Then

                    End If
                End If

                ' A group with GroupType above 5 that has no remaining temporary air strength
                ' counts as used.
                If GroupType(sub1) > 5 And CorpsTempAirStrength(sub1) <= 0 Then CorpsUsed = 1

                ' A group whose strength dropped from CorpsStrength to a lower CorpsTempStrength
                ' has fought, so it counts as used.
                If CorpsStrength(sub1) > CorpsTempStrength(sub1) Then

                    CorpsUsed = 1
                End If

                ' A group whose start area has no friendly supply counts as used, so it does not
                ' lower the score.
                If StartFriendlySupply(CorpsStartLoc(sub1)) = 0 Then
                    CorpsUsed = 1
                End If

                If CorpsUsed = 1 Then
                    SumTroops = SumTroops + CorpsStrength(sub1)
                Else
                    ' Unused groups add their ground strength plus their air strength scaled by
                    ' ROLEARMOUR to the idle total.
                    sum = sum + 1 * CorpsStrength(sub1) + CorpsTempAirStrength(sub1) * ROLEARMOUR
                    If makelog = True Then AddLog(GroupName(sub1) & " IS NOT USED")

                End If
            End If
        Next
        ' For example, 300 used and 100 idle give 300 / 400 = 0.75. A result of exactly zero,
        ' which happens when nothing was counted as used, is reported as 1.
        result = (SumTroops / Math.Max(1, SumTroops + sum))
        If result = 0 Then result = 1
        Return result
    End Function

    ''' <summary>
    ''' Scores a strategy by the VP it would gain or lose in the current area group. Each area's
    ''' worth is expressed in thousandths of TempTotVP and is adjusted for victory and loss
    ''' thresholds, scenario end and the net count of areas changing hands. With makelog each step
    ''' is logged. The function's own return variable serves as a flag that a victory or loss case
    ''' has already been applied, and the final Return replaces it with ourVP.
    ''' </summary>
    Public Function GetStrategyScoreForVP(ByVal makelog As Boolean, ByVal round As Integer) As Integer


        Dim area As Integer
        Dim stat As Integer
        Dim x, y As Integer
        Dim helpsum, sum1 As Single
        Dim TotalStrength, RemainingStrength As Integer
        Dim RemainingEnemy, TotalEnemy, ourVPextra, ourVP, VPValue As Integer


        TotalStrength = 0
        RemainingStrength = 0
        RemainingEnemy = 0
        TotalEnemy = 0
        VPValue = 0
        ourVPextra = 0
        ourVP = 0
        Dim TempTotVP1 As Integer = TempTotVP
        Dim TempCurVP1 As Integer = TempCurVP
        ' With no total VP known the score is 0, which also avoids dividing by TempTotVP1 below.
        If TempTotVP1 > 0 Then
            For area = 1 To AreaCount
                If AreaGroup(area) = CurrentAreaGroup Then
                    x = AreaCenter(area).x
                    y = AreaCenter(area).y
                    ' ourVPextra sums the AIVP layer value, the hex VP and AreaExtraVP of every
                    ' area whose center hex the current regime does not hold.
                    If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then
                        ourVPextra = ourVPextra + game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(x, y)
                        ourVPextra = ourVPextra + game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).VP
                        ourVPextra = ourVPextra + AreaExtraVP(area)
                    End If
                    ' An area counts as gained when AreaOwner gives it to the current regime while
                    ' its center hex is held by someone else.
                    If GetRegime(AreaOwner(area)) = GetGameDataTurn() Then
                        If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then
                            ' The area's VP is scaled to thousandths of the total. For example, an
                            ' area worth 5 out of 200 total VP yields 5 / 200 * 1000 = 25 points.
                            VPValue = (AreaExtraVP(area) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) + game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).VP) / (TempTotVP1) * 1000
                            ourVP = ourVP + VPValue
                            If makelog = True Then AddLog(GetAreaName(area, True) & " = + " & Str(VPValue) & " pts. (VP) ( Extra VP= " & Str(AreaExtraVP(area)) & ")")
                        End If
                    Else
                        ' This is the reverse case: the center hex is ours but AreaOwner gives the
                        ' area to another regime, so the same scaled value is subtracted.
                        If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                            If GetRegime(AreaOwner(area)) <> GetGameDataTurn() Then

                                VPValue = (AreaExtraVP(area) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) + game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).VP) / (TempTotVP1) * 1000
                                ourVP = ourVP - VPValue

                                If makelog = True Then AddLog(GetAreaName(area, True) & " = - " & Str(VPValue) & " pts. (VP) ( Extra VP= " & Str(AreaExtraVP(area)) & ")")

                            End If
                        End If
                    End If

                End If
            Next
        Else
            Return 0
        End If


        For area = 1 To AreaCount
            If AreaGroup(area) = CurrentAreaGroup Then

                RemainingStrength = RemainingStrength + AreaStrength(area)
                RemainingEnemy = RemainingEnemy + AreaEnemy(area)
            End If
        Next


        ' sum1 is the share of own remaining strength not matched by enemy strength, clamped to
        ' the range 0 to 1.
        If RemainingStrength > 0 Then
            sum1 = 1 - CSng(RemainingEnemy / RemainingStrength)
        Else
            sum1 = 0
        End If
        If sum1 > 1 Then sum1 = 1
        If sum1 < 0 Then sum1 = 0
        VPValue = 350 * CSng(ourVPextra / Math.Max(1, TempTotVP1 - TempCurVP1)) * sum1
        ' VPValue is restarted at zero and then totals the hex VP at the centers of areas in the
        ' current area group that AreaOwner gives to the current regime.
        VPValue = 0

        'OUR CURRENT VP

        For area = 1 To AreaCount
            If AreaGroup(area) = CurrentAreaGroup Then
                x = AreaCenter(area).x
                y = AreaCenter(area).y

                If GetRegime(AreaOwner(area)) = GetGameDataTurn() Then
                    VPValue = VPValue + game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).VP
                End If
            End If
        Next
        If makelog = True Then AddLog("Our AI has " & Str(VPValue) & " VP prognosed.")




        'GET MAJOR VICTORY SCORE
        If Attacker = True Then
            ' An attacker whose VP total reaches a positive RuleVar(266) threshold has its ourVP
            ' multiplied by STRATEGY_MOVEDIVIDER.
            If game.Data.RuleVar(266) > 0 And VPValue >= game.Data.RuleVar(266) Then
                ourVP = ourVP * STRATEGY_MOVEDIVIDER
                GetStrategyScoreForVP = True
                If makelog = True Then AddLog("CONSIDERED VICTORY *" & STRATEGY_MOVEDIVIDER)


            End If
        End If


        'GET CONSIDER LOST
        If Attacker = False Then

            ' A defender at or below a positive RuleVar(265) threshold loses 2000 points, but only
            ' when there is a single area group.
            If game.Data.RuleVar(265) > 0 And VPValue <= game.Data.RuleVar(265) And AreaGroupCount = 1 Then
                ourVP = ourVP - 2000
                GetStrategyScoreForVP = True
                If makelog = True Then AddLog("CONSIDER LOST. subtracted -2000. ")
            End If

        End If

        ' When round steps ahead would pass a positive RuleVar(844) round limit and no victory or
        ' loss case applied, an attacker loses 2000. A defender returns +2000 at once, which skips
        ' the area count below.
        If game.Data.Round + round > game.Data.RuleVar(844) And game.Data.RuleVar(844) > 0 Then
            If Attacker = True And GetStrategyScoreForVP = False Then
                ourVP = ourVP - 2000
                GetStrategyScoreForVP = True
                If makelog = True Then AddLog("CONSIDER LOST DUE TO PAST END OF SCENARIO DURATION. subtracted -2000. ")

            ElseIf Attacker = False And GetStrategyScoreForVP = False Then
                Return +2000
            End If
        End If

        VPValue = 0
        Dim addedowned As Integer = 0
        Dim lostowned As Integer = 0
        For area = 1 To AreaCount
            ' Areas flagged as extra are skipped. Each remaining area is compared against
            ' StrOrigAreaOwner to count areas gained and lost by the current regime.
            If AreaIsExtra(area) = False Then
                If AreaOwner(area) = GetGameDataTurn And StrOrigAreaOwner(area) <> GetGameDataTurn Then
                    addedowned = addedowned + 1
                End If
                If AreaOwner(area) <> GetGameDataTurn And StrOrigAreaOwner(area) = GetGameDataTurn Then
                    lostowned = lostowned + 1
                End If
            End If
        Next
        If addedowned > 0 Or lostowned > 0 Then
            ' Each count is scaled by 1 + AverageVP / 2. For example, 2 gained areas with
            ' AverageVP 3 give 2 + CInt(3) = 5 points.
            addedowned = addedowned + CInt(addedowned * (AverageVP / 2))
            lostowned = lostowned + CInt(lostowned * (AverageVP / 2))
            ourVP = ourVP + addedowned
            ourVP = ourVP - lostowned
            If makelog = True Then AddLog("Score for Areas Added " & Str(addedowned) & " Score for Areas Lost -" & Str(lostowned))
        End If

        Return ourVP


    End Function

    ''' <summary>
    ''' Returns the first area along group grp's supply path whose center hex the current regime
    ''' holds, or 0. It walks back from a unit of the group through SupplyMatrixRealCameFrom and,
    ''' failing that, through SupplyMatrixPrognosisCameFrom. Both walks rely on every came-from
    ''' chain ending at a coordinate whose onmap is False.
    ''' </summary>
    Public Function GetClosestAreaThroughSupply(ByVal grp As Integer) As Integer
        Dim temp As Coordinate
        Dim resultX, resultY As Integer
        Dim unit As Integer
        Dim SupplyMatrixRealDistance(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim SupplyMatrixPrognosisMaxDistance(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim AreaDistance(AreaCount) As Integer


        resultX = -1
        unit = -1


        ' An upper bound below 2 is treated as no supply matrix being available, so 0 is returned.
        If SupplyMatrix.GetUpperBound(0) < 2 Then Return 0


        ' The group's unit is the historical unit in GroupHis when one is set; otherwise it is the
        ' first non-predefined unit assigned to the group.
        If GroupHis(grp) > -1 Then
            unit = game.HandyFunctionsObj.GetUnitByHistorical(GroupHis(grp))
        Else
            For resultY = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(resultY).PreDef = -1 Then
                    If game.Data.UnitObj(resultY).AIGroup = grp Then
                        unit = resultY
                        Exit For
                    End If
                End If
            Next
        End If

        If unit = -1 Then Return 0

        ' A unit without an HQ returns 0, so no supply path is walked for it.
        Dim hq As Integer = game.Data.UnitObj(unit).HQ

        If hq = -1 Then
            Return 0
        End If

        If hq > -1 Then
            resultX = -1

            temp.onmap = True
            temp.x = game.Data.UnitObj(unit).X
            temp.y = game.Data.UnitObj(unit).Y

            Do While temp.onmap And resultX = -1
                ' AreaMatrixWide maps the hex to an area id, with 0 or less meaning none. resultY
                ' holds that id here and resultX holds the answer.
                resultY = AreaMatrixWide(temp.x, temp.y)

                If resultY > 0 Then
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(resultY).x, AreaCenter(resultY).y).Regime) = GetGameDataTurn() Then
                        resultX = resultY
                    End If
                End If
                ' Each step moves one hex back toward the supply source. The walk stops when an
                ' area is found or the chain leaves the map.
                temp = SupplyMatrixRealCameFrom(temp.x, temp.y)
            Loop
            ' The prognosis chain is walked only when the real supply chain found no friendly
            ' area.
            If resultX = -1 Then
                temp.onmap = True
                temp.x = game.Data.UnitObj(unit).X
                temp.y = game.Data.UnitObj(unit).Y

                Do While temp.onmap And resultX = -1

                    resultY = AreaMatrixWide(temp.x, temp.y)

                    If resultY > 0 Then
                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(resultY).x, AreaCenter(resultY).y).Regime) = GetGameDataTurn() Then
                            resultX = resultY
                        End If
                    End If

                    temp = SupplyMatrixPrognosisCameFrom(temp.x, temp.y)
                Loop
            End If

        End If
        If resultX = -1 Then resultX = 0
        Return resultX


    End Function


    ''' <summary>
    ''' Maps group grp to a single area id, or 0. It tries, in turn, the narrow area of the group's
    ''' representative hex, which prefers a road, then the closest friendly area along the supply
    ''' path, and then the wide area of that same hex.
    ''' </summary>
    Public Function GetStartArea(ByVal grp As Integer) As Integer
        Dim Result As Integer
        Dim temp As Coordinate
        Dim unit As Integer
        temp = GetAverageCorpsUnitCoord(grp, , True)
        'GOTO HQ IF FIRST ROUND
        If game.Data.Round = 1 Then
            unit = GetGroupHQ(grp)

            If unit > -1 Then
                Result = AreaMatrixNarrow(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y)

            End If
        End If

        Result = 0

        ' Each fallback runs only while Result is still 0, so the first method that returns a
        ' positive area wins.
        If Result = 0 Then
            If AreaMatrixNarrow(temp.x, temp.y) > 0 Then
                Result = AreaMatrixNarrow(temp.x, temp.y)
            End If
        End If

        If Result = 0 Then

            Result = GetClosestAreaThroughSupply(grp)
        End If

        If Result = 0 Then

            Result = AreaMatrixWide(temp.x, temp.y)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Searches linearly for the first AI area whose AreaIsHistoricalArea equals hisarea and
    ''' returns -1 when none matches.
    ''' </summary>
    Public Function GetHisAreaAsAIArea(ByVal hisarea As Integer) As Integer

        Dim area As Integer
        For area = 1 To AreaCount
            If AreaIsHistoricalArea(area) = hisarea Then
                Return area
            End If
        Next

        Return -1
    End Function
    ''' <summary>
    ''' Totals VP relevant to the current area group, or to the whole map when CurrentAreaGroup is 0
    ''' or less. Attackers, and any call with OnlyVP, sum hex VP plus the AIVP layer unless OnlyVP
    ''' is set. Defenders otherwise sum AreaFuzzyVP per area. Unless OnlyVP is set, AreaExtraVP of
    ''' the current area group is added at the end.
    ''' </summary>
    Public Function GetTotalVPonMap(Optional ByVal OnlyVP As Boolean = False) As Integer
        Dim Result As Integer
        Dim x, y As Integer
        Dim x1, y1, x2, y2, area As Integer

        If Attacker = True Or OnlyVP = True Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight


                    ' Hexes outside every wide area, where AreaMatrixWide is 0 or less, are
                    ' skipped only when an area group restricts the count.
                    If CurrentAreaGroup > 0 Then
                        If AreaMatrixWide(x, y) > 0 Then

                            If AreaGroup(AreaMatrixWide(x, y)) = CurrentAreaGroup Then
                                Result = Result + game.Data.MapObj(0).HexObj(x, y).VP
                                If OnlyVP = False Then
                                    Result = Result + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(x, y)

                                End If

                            End If
                        End If
                    Else
                        Result = Result + game.Data.MapObj(0).HexObj(x, y).VP

                        If OnlyVP = False Then
                            Result = Result + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(x, y)

                        End If

                    End If
                Next
            Next
        Else
            If CurrentAreaGroup > 0 Then
                For area = 0 To AreaCount
                    If AreaGroup(area) = CurrentAreaGroup Then
                        Result = Result + AreaFuzzyVP(area)
                    End If
                Next
            Else
                For area = 0 To AreaCount
                    Result = Result + AreaFuzzyVP(area)
                Next
            End If
        End If
        ' AreaExtraVP is grown to cover AreaCount before it is read. ReDim without Preserve leaves
        ' every entry at zero.
        If AreaExtraVP.GetUpperBound(0) < AreaCount Then
            ReDim AreaExtraVP(AreaCount)
        End If
        If OnlyVP = False Then
            For area = 0 To AreaCount
                If AreaGroup(area) = CurrentAreaGroup Then
                    Result = Result + AreaExtraVP(area)
                End If
            Next
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Works like GetTotalVPonMap but counts only what the current regime holds now, meaning hexes
    ''' it owns or areas whose center hex it owns. Unlike GetTotalVPonMap it does not resize
    ''' AreaExtraVP, so that array must already reach AreaCount.
    ''' </summary>
    Public Function GetStartVPonMap(Optional ByVal OnlyVP As Boolean = False) As Integer
        Dim Result As Integer
        Dim x, y As Integer
        Dim x1, y1, x2, y2, area As Integer

        'we add all VP from all hexes.

        If Attacker = True Or OnlyVP = True Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                        If CurrentAreaGroup > 0 Then
                            If AreaMatrixWide(x, y) > 0 Then

                                If AreaGroup(AreaMatrixWide(x, y)) = CurrentAreaGroup Then


                                    Result = Result + game.Data.MapObj(0).HexObj(x, y).VP
                                    If OnlyVP = False Then
                                        Result = Result + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(x, y)
                                    End If
                                End If
                            End If
                        Else

                            Result = Result + game.Data.MapObj(0).HexObj(x, y).VP
                            If OnlyVP = False Then
                                Result = Result + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(x, y)
                            End If
                        End If
                    End If

                Next
            Next

        Else
            If CurrentAreaGroup > 0 Then
                For area = 0 To AreaCount
                    If AreaGroup(area) = CurrentAreaGroup Then
                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).Regime) = GetGameDataTurn Then

                            Result = Result + AreaFuzzyVP(area)
                        End If
                    End If
                Next
            Else
                For area = 0 To AreaCount
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).Regime) = GetGameDataTurn Then

                        Result = Result + AreaFuzzyVP(area)
                    End If
                Next
            End If
        End If
        If OnlyVP = False Then
            For area = 0 To AreaCount
                If AreaGroup(area) = CurrentAreaGroup Then
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).Regime) = GetGameDataTurn Then

                        Result = Result + AreaExtraVP(area)
                    End If
                End If
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Picks a uniformly random area near area nr whose center hex the current regime holds, or
    ''' returns 0. Two passes apply identical filters: the first counts eligible areas and the
    ''' second returns the one at the drawn position. Any change to one filter must be copied to the
    ''' other, or the draw can miss and fall through to 0.
    ''' </summary>
    Public Function GetRandomFriendlyArea(ByVal nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, _
        Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer


        Dim randomnr, counter, area As Integer
        Dim todo As Integer
        counter = 0

        For area = 1 To AreaCenter.GetUpperBound(0)
            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).Regime) = GetGameDataTurn Then
                If tAreaGroup = -1 Or tAreaGroup = AreaGroup(area) Then
                    ' Eligible areas lie fewer than 4 steps from nr, and nr itself qualifies only
                    ' when allowsame is set.
                    If AreaSteps(nr, area) < 4 Or (nr = area And allowsame = True) Then
                        If allowsame = False And nr = area Then
                        Else
                            todo = 1
                            ' Up to five areas can be excluded through not1 to not5.
                            If not1 = area Or not2 = area Or not3 = area Or not4 = area Or not5 = area Then todo = 0
                            If grp > -1 Then
                                ' With a group given, areas at HisAreaDistance 999 or more are
                                ' dropped. Area nr is re-admitted even if it appears in the
                                ' exclusion list, which can only happen when allowsame is set.
                                If HisAreaDistance(grp, area) >= 999 Then todo = 0
                                If nr = area Then todo = 1
                            End If
                            If todo = 1 Then counter = counter + 1

                        End If
                    End If
                End If
            End If
        Next

        If counter > 0 Then
            ' Rnd is below 1, so randomnr falls from 1 to counter. For example, counter 3 and Rnd
            ' 0.7 give Int(2.1) + 1 = 3, which selects the third eligible area.
            randomnr = Int(counter * Rnd()) + 1


            counter = 0
            For area = 1 To AreaCenter.GetUpperBound(0)

                If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(area).x, AreaCenter(area).y).Regime) = GetGameDataTurn Then
                    If tAreaGroup = -1 Or tAreaGroup = AreaGroup(area) Then
                        If AreaSteps(nr, area) < 4 Or (nr = area And allowsame = True) Then
                            If allowsame = False And nr = area Then
                            Else
                                todo = 1
                                If not1 = area Or not2 = area Or not3 = area Or not4 = area Or not5 = area Then todo = 0
                                If grp > -1 Then
                                    If HisAreaDistance(grp, area) >= 999 Then todo = 0
                                    If nr = area Then todo = 1
                                End If
                                If todo = 1 Then
                                    counter = counter + 1

                                    If counter = randomnr Then Return area
                                End If
                            End If
                        End If
                    End If
                End If

            Next

            Return 0
        Else
            Return 0
        End If
    End Function

End Class
