' Builds the AI's picture of its own corps and the enemy-held map, rates unit combat power, and
' runs the whole AI preparation for the regime whose turn it is. InitAI runs a fixed series of
' stages, and each stage fills class-level arrays that later stages read.
' MakeCorpsAndAreaAssesment uses GetUnitPower to total the strength of each AI group and of the
' enemy units in each area. It also records movement costs from each group to every area and
' builds border, step and victory-point tables. StrategyLog writes the chosen strategy out in
' readable form.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass

    ''' <summary>
    ''' Rebuilds the per-group arrays (strength, air strength, engineer flag, start area, AP
    ''' distances) and then the per-area tables (enemy strength, supply state, supply borders, area
    ''' steps, average VP, group HQs). It must run after the groups and area matrices exist, and
    ''' GroupCounter must be at least 0; InitAI guarantees that.
    ''' </summary>
    Public Sub MakeCorpsAndAreaAssesment(ByVal tlog As Boolean)
        'called from InitAI
        'INITIALIZE CORPS EN AREA VARIABLES
        'BEREKEN CORPS EN AREA VARIABLES
        'make ENEMYSUPPLYGONE array
        Dim AreaUnitStrength(AreaCount) As Integer

        ' Resized on every call, which clears the previous values; indexes are group
        ' 0..GroupCounter and area 1..AreaCount.
        ReDim HisAreaDistance(GroupCounter, AreaCount)
        ReDim HisAreaDistanceFriendly(GroupCounter, AreaCount)
        ReDim CorpsStartLoc(GroupCounter)
        ReDim CorpsEngineer(GroupCounter)
        ReDim CorpsLandStrength(GroupCounter)
        ReDim CorpsAirStrength(GroupCounter)

        If tlog Then
            AddLog("")
            AddLog("CORPS STRENGTH ASSESMENT")
        End If
        'BEREKEN CORPS STRENGTH
        For j = 0 To GroupCounter
            Dim tempscore As Integer
            Dim tempscoreair As Integer
            Dim EPSum As Integer
            Dim YesEngineer As Boolean

            YesEngineer = False
            tempscore = 0
            tempscoreair = 0
            EPSum = 0
            For i2 = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i2).PreDef = -1 Then
                    ' Only non-HQ units of the current regime that are assigned to group j count;
                    ' PreDef -1 units are the ones actually placed on the map.
                    If Not game.Data.UnitObj(i2).IsHQ And GetRegime(game.Data.UnitObj(i2).Regime) = GetGameDataTurn And game.Data.UnitObj(i2).AIGroup = j Then
                        Dim tempscore2 As Integer

                        'UNIT STRENGTH CALCULATIES
                        tempscore2 = GetUnitPower(i2, True, , , , 0)

                        'bereken unit mbv ROLE ARMOUR
                        tempscore2 = tempscore2 + CInt(tempscore2 * (GetAIRolePercent(i2, ROLEARMOUR) / 200))

                        'HEAVY GUNS
                        tempscore2 = tempscore2 + CInt(tempscore2 * (GetAIRolePercent(i2, ROLEARTILLERY) / 100))
                        ' The armour bonus is half the armour role percent and the artillery bonus
                        ' is the full percent, applied one after the other. Power 100 with 40%
                        ' armour gives 100+20=120; with 50% artillery that becomes 120+60=180.
                        tempscore = tempscore + tempscore2
                        'END UNIT STRENGTH CALCULATIES



                        'UNIT AIRSTRENGTH CALCULATIES
                        tempscoreair = tempscoreair + GetUnitPower(i2, True, , , , 2)
                        ' Land power (theater 0) and air power (theater 2) are both measured as
                        ' attack power without a target hex, so no terrain or combat-score
                        ' modifiers apply.
                        EPSum = EPSum + game.HandyFunctionsObj.GetUnitEPGrowth(i2)
                        'END UNIT AIRSTRENGTH CALCULATIES

                        If game.Data.UnitObj(i2).TempCategory = 1 Then CorpsLandStrength(j) += tempscore2

                    End If
                End If

            Next
            ' CorpsStrength is not resized in this method, so it must already hold GroupCounter+1
            ' entries.
            CorpsStrength(j) = tempscore
            CorpsAirStrength(j) = tempscoreair

            'test engineer
            If EPSum >= STRATEGY_MINIMUMEPATURN Then
                CorpsEngineer(j) = True
            Else
                CorpsEngineer(j) = False
            End If
            ' The engineer flag depends only on the group's summed EP growth reaching
            ' STRATEGY_MINIMUMEPATURN; unit types play no part.
            CorpsStartLoc(j) = GetStartArea(j)

            'SEPEREERD AVERAGECOORD EN AVERAGELOC
            Dim averageloc As Coordinate

            ' This average coordinate is only used for the log line; the movement prediction below
            ' uses the coordinate computed with the third argument True.
            averageloc = GetAverageCorpsUnitCoord(j, -1, False)
            If tlog Then
                AddLog("")
                AddLog(GroupName(j) & " ==> STARTLOC = " & GetAreaName(GetStartArea(j), True) & " ... CORPSSTRENGTH=" & VB.Str$(tempscore) & _
                ", CORPSAIRSTRENGTH=" & VB.Str$(tempscoreair) & "  Engineer=" & VB.Str$(CorpsEngineer(j)) & "   (avgloc=" & VB.Str$(averageloc.x) & "," & VB.Str$(averageloc.y) & ")")
            End If

            averageloc = GetAverageCorpsUnitCoord(j, -1, True)
            Dim movetype As Integer
            movetype = GetAverageMoveTypeCorpsUnit(j)
            ' Fills game.EditObj.TempValue(0) with AP costs from the group's average position,
            ' using the group's average move type and a cost cap of 9999. The next prediction
            ' overwrites the same map, so the area costs have to be read right after each call.
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, movetype, 0, 600, averageloc.x, averageloc.y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
            If tlog Then
                AddLog("")
                AddLog("HISAREADISTANCE:")
            End If
            For i = 1 To AreaCount
                ' Each area's cost is sampled only at its centre hex; 9999 means the centre was
                ' not reached within the cap, and such areas are left out of the log.
                HisAreaDistance(j, i) = game.EditObj.TempValue(0).Value(AreaCenter(i).x, AreaCenter(i).y)
                If HisAreaDistance(j, i) < 9999 Then
                    If tlog Then AddLog(GetAreaName(i, True) & " => AP cost = " & VB.Str$(HisAreaDistance(j, i)))
                End If
            Next
            'sep friendly
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, movetype, 0, 600, averageloc.x, averageloc.y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
            If tlog Then
                AddLog("")
                AddLog("HISAREADISTANCE FRIENDLY:")
            End If
            ' Same sampling after the second prediction, which differs from the first only in its
            ' ninth argument; these costs go into HisAreaDistanceFriendly.
            For i = 1 To AreaCount
                HisAreaDistanceFriendly(j, i) = game.EditObj.TempValue(0).Value(AreaCenter(i).x, AreaCenter(i).y)
                If HisAreaDistanceFriendly(j, i) < 9999 Then
                    If tlog Then AddLog(GetAreaName(i, True) & " => AP cost (friendly) = " & VB.Str$(HisAreaDistanceFriendly(j, i)))
                End If
            Next
        Next

        'BEREKEN AREA STRENGTH
        Dim unr As Integer
        Dim nr As Integer
        ReDim AreaStrength(AreaCount)
        ' Areastrengthtotal holds power multiplied by supply percent, so dividing it by
        ' AreaStrength gives a power-weighted average supply percent.
        Dim Areastrengthtotal(AreaCount) As Integer
        Dim Areastrengthtotalenemy(AreaCount) As Integer

        ' Only hexes with a narrow area number above 0 count. Gaps in AreaMatrixNarrow are filled
        ' from AreaMatrixWide only near the end of this method, so hexes without a narrow area are
        ' ignored here.
        For xmap = 0 To game.Data.MapObj(0).MapWidth
            For ymap = 0 To game.Data.MapObj(0).MapHeight
                nr = AreaMatrixNarrow(xmap, ymap)
                If nr > 0 Then
                    For j = 0 To game.Data.MapObj(0).HexObj(xmap, ymap).UnitCounter
                        unr = game.Data.MapObj(0).HexObj(xmap, ymap).UnitList(j)

                        ' Every unit whose regime differs from the current one is counted, so all
                        ' other regimes contribute.
                        If Not GetRegime(game.Data.UnitObj(unr).Regime) = GetGameDataTurn Then

                            Dim UnitPower As Integer
                            ' Enemy units are measured as defenders without entrenchment.
                            UnitPower = GetUnitPower(unr, False, , , , , , , True)


                            AreaStrength(nr) = AreaStrength(nr) + UnitPower


                            ' Units with LastSupplyPercent -1 still add to AreaStrength but add
                            ' nothing to the weighted total, which lowers the area's average
                            ' supply.
                            If game.Data.UnitObj(unr).LastSupplyPercent > -1 Then
                                Areastrengthtotal(nr) = Areastrengthtotal(nr) + UnitPower * game.Data.UnitObj(unr).LastSupplyPercent
                            End If
                        End If
                    Next
                End If
            Next
        Next

        'BEREKEN ENEMYSUPPLYGONE
        ReDim StartEnemySupplyGone(AreaCount)
        For i = 1 To AreaCount
            StartEnemySupplyGone(i) = 0
            ' Supply is judged only from round 2 onward and only where enemy strength exists,
            ' which also keeps the division below off zero.
            If AreaStrength(i) > 0 And game.Data.Round > 1 Then
                ' Weighted average supply. Example: two units of power 100 at 20% and 60% give
                ' 8000/200=40, so the area gets 1. Below 10 gives 2, and 50 or above leaves 0.
                nr = CInt(Areastrengthtotal(i) / AreaStrength(i))
                If nr < 10 Then
                    StartEnemySupplyGone(i) = 2
                Else
                    If nr < 50 Then
                        StartEnemySupplyGone(i) = 1
                    End If
                End If
            End If

            ' Only areas whose centre hex is not held by the current regime share strength, and
            ' only with bordering areas whose centres are also not held by it. A border value of
            ' 99 or more does not count here.
            If Not GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetGameDataTurn() Then
                nr = 0
                For i2 = 1 To AreaCount
                    If AreaNarrowBorder(i2, i) > 0 And AreaNarrowBorder(i2, i) < 99 Then
                        If Not i2 = i Then
                            If Not GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i2).x, AreaCenter(i2).y).Regime) = GetGameDataTurn() Then
                                nr = nr + 1
                            End If
                        End If
                    End If
                Next

                If nr > 0 Then
                    For i2 = 1 To AreaCount
                        If AreaNarrowBorder(i2, i) > 0 And AreaNarrowBorder(i2, i) < 99 Then
                            If Not i2 = i Then

                                If Not GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i2).x, AreaCenter(i2).y).Regime) = GetGameDataTurn() Then

                                    ' A third of the area's strength is split evenly over those
                                    ' neighbours. Strength 900 with 3 neighbours moves 100 to
                                    ' each, and the area loses 300. Each share is rounded on its
                                    ' own.
                                    AreaUnitStrength(i2) = AreaUnitStrength(i2) + CInt((AreaStrength(i)) / 3 / nr)
                                    AreaUnitStrength(i) = AreaUnitStrength(i) - CInt((AreaStrength(i)) / 3 / nr)
                                End If

                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' The moves are applied only now, after every area has been processed.
        For i = 1 To AreaCount
            AreaStrength(i) = AreaStrength(i) + AreaUnitStrength(i)
        Next

        ' This header is written even when tlog is False.
        AddLog("AREA STRENGTH ASSESMENT")


        'supplyborder bepalen / supplyborder sea bepelen
        ReDim AreaSupplyBorder(AreaCount, AreaCount)
        ReDim AreasupplyborderSea(AreaCount, AreaCount)
        ReDim AreaSupplyBorderEither(AreaCount, AreaCount)
        ReDim AreaSupplyBorderCount(AreaCount)


        For xmap = 1 To AreaCount
            ' -1 means an empty neighbour list. Each neighbour found takes the next slot, and the
            ' three lists share slot numbers.
            AreaSupplyBorderCount(xmap) = -1
            'test arealand
            For ymap = 1 To AreaCount
                Dim test As Integer
                test = 0
                ' Any positive narrow-border value counts as a land neighbour here, including
                ' values of 99 or more, which the strength sharing above leaves out.
                If AreaNarrowBorder(xmap, ymap) > 0 Then
                    test = 1
                    AreaSupplyBorderCount(xmap) = AreaSupplyBorderCount(xmap) + 1
                    AreaSupplyBorder(xmap, AreaSupplyBorderCount(xmap)) = ymap
                    AreaSupplyBorderEither(xmap, AreaSupplyBorderCount(xmap)) = ymap
                End If
                ' An area that borders by land and is also sea-connected uses one slot, stored in
                ' all three lists. A sea-only neighbour leaves its land-list slot at the ReDim
                ' default of 0.
                If AreaSeaConnect(xmap, ymap) Then
                    If test = 0 Then AreaSupplyBorderCount(xmap) = AreaSupplyBorderCount(xmap) + 1
                    AreasupplyborderSea(xmap, AreaSupplyBorderCount(xmap)) = ymap
                    AreaSupplyBorderEither(xmap, AreaSupplyBorderCount(xmap)) = ymap
                End If
            Next
        Next


        If tlog Then AddLog("AREASTRENGTH:")
        For x = 1 To AreaStrength.GetUpperBound(0)
            Dim strin As String
            strin = game.HandyFunctionsObj.GetHexName(AreaCenter(x).x, AreaCenter(x).y, 0)
            If AreaStrength(x) > 0 And tlog Then AddLog(VB.Str$(x) & ") " & strin & " ==> " & VB.Str$(AreaStrength(x)) & ", EnemySupplyGone = " & VB.Str$(StartEnemySupplyGone(x)))

        Next

        ReDim AreaSteps(AreaCount, AreaCount)
        For x = 1 To AreaCount
            For y = 1 To AreaCount
                If Not x = y Then
                    ' The step count between each pair of different areas comes from
                    ' GetAreaBorderSteps with limit 7; an area to itself is set to 9999.
                    AreaSteps(x, y) = GetAreaBorderSteps(x, y, 7)
                Else
                    AreaSteps(x, y) = 9999
                End If
            Next
        Next

        Dim TotalVP As Integer
        Dim TotalVPAreas As Integer

        For xmap = 0 To game.Data.MapObj(0).MapWidth
            For ymap = 0 To game.Data.MapObj(0).MapHeight
                ' A hex counts once when either its map VP or the regime's AI VP is positive, and
                ' both are added. So AverageVP is the average per counted hex, not per area.
                If game.Data.MapObj(0).HexObj(xmap, ymap).VP > 0 Or game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(xmap, ymap) > 0 Then
                    TotalVP = TotalVP + game.Data.MapObj(0).HexObj(xmap, ymap).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(xmap, ymap)
                    TotalVPAreas = TotalVPAreas + 1
                End If
                ' Fills gaps in the narrow area matrix from the wide one. This comes after the
                ' strength scan, so only code that runs after this point sees the filled cells.
                If AreaMatrixNarrow(xmap, ymap) = 0 Then AreaMatrixNarrow(xmap, ymap) = AreaMatrixWide(xmap, ymap)
            Next
        Next
        ' When no hex has VP, this branch keeps the division from running on zero.
        If TotalVPAreas = 0 Then
            AverageVP = 0
        Else
            AverageVP = CInt(TotalVP / TotalVPAreas)
        End If

        'make groupHQprescan
        ReDim TempGroupHQ(GroupCounter)
        ' The HQ of each group is looked up once here and kept in TempGroupHQ.
        For xmap = 0 To GroupCounter
            TempGroupHQ(xmap) = GetGroupHQ(xmap)
        Next

    End Sub

    ''' <summary>
    ''' Adds up the power of every subformation that passes the theater and artillery filters. Each
    ''' one starts at Qty times PowerPts and is scaled step by step: people modifier, supply, morale
    ''' (Mor/50, so 100 doubles it), AIHelpCombat, readiness, terrain or entrenchment, XP (1+Xp/25,
    ''' so 50 XP triples it) and HQ. After that come the river modifier and the weighted average
    ''' combat score. A unit with no subformations returns 0.
    ''' </summary>
    Public Function GetUnitPower(ByVal unr As Integer, ByVal Attack As Boolean, Optional ByVal AttackX As Integer = -1, Optional ByVal AttackY As Integer = -1, Optional ByVal FromDirection As Integer = -1, Optional ByVal Theater As Integer = -1, Optional ByVal IsArtilleryAttack As Boolean = False, Optional ByVal LimitCombatmod As Single = 10, Optional ByVal WithoutEntrench As Boolean = False, Optional ByVal EnemyAttack As Boolean = False, Optional ByVal UseTempCoords As Boolean = False) As Integer
        'bepaal de unitstrengte.
        'bij standaard wordt als verdediger gekeken
        Dim tot As Integer
        Dim TotalModifier As Single
        Dim totqty As Integer
        Dim totraw As Integer
        Dim doable As Boolean
        tot = 0

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For j = 0 To game.Data.UnitObj(unr).SFCount
                Dim i2 As Integer
                Dim a As Integer
                Dim totb As Integer
                Dim artBonus As Integer
                i2 = game.Data.UnitObj(unr).SFList(j)
                a = game.Data.SFObj(i2).Type
                doable = False

                'test theater
                If game.Data.SFTypeObj(a).Theater = Theater Or Theater = -1 Then doable = True
                'test IsArtilleryAttack.... 
                'test art r>0
                'if no , test theater 2
                If doable = True Then
                    doable = False
                    ' In an artillery attack only subformations with ArtRange above 0 or of
                    ' theater 2 take part; otherwise every subformation that passed the theater
                    ' test counts.
                    If Not IsArtilleryAttack Or (game.Data.SFTypeObj(game.Data.SFObj(i2).Type).ArtRange > 0 Or game.Data.SFTypeObj(game.Data.SFObj(i2).Type).Theater = 2) Then doable = True
                End If

                If doable = True Then

                    'START BEREKENEN STRENGTH PER UNIT


                    artBonus = game.Data.SFTypeObj(a).PowerPts

                    totb = game.Data.SFObj(i2).Qty * artBonus
                    ' totraw holds the unscaled power that passed the filters and is used only for
                    ' the minimum value at the end.
                    totraw = totraw + totb

                    ' The artillery and air multipliers apply only when Attack and
                    ' IsArtilleryAttack are both set.
                    If game.Data.SFTypeObj(game.Data.SFObj(i2).Type).ArtRange > 0 And IsArtilleryAttack And Attack Then totb = CInt(totb * CONST_ARTMULTI)
                    If game.Data.SFTypeObj(game.Data.SFObj(i2).Type).Theater = 2 And IsArtilleryAttack And Attack Then totb = CInt(totb * CONST_AIRMULTI)

                    'add peopleBattleformod
                    totb = CInt(totb * game.Data.PeopleObj(game.Data.SFObj(i2).People).BattleForMod(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People).PeopleGroup))

                    'tel supplypercentage mee
                    If game.Data.Round > 1 Then
                        ' From round 2, 20% of power is kept whatever the supply, and 80% scales
                        ' with SupplyConsume. 100 at 50% gives 20+40=60.
                        totb = CInt(totb * 0.2 + totb * 0.8 * (game.Data.UnitObj(unr).SupplyConsume / 100))
                    End If

                    'tel moral mee
                    totb = CInt(totb * (game.Data.SFObj(i2).Mor / 50))

                    'add leader 'sterkte
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpCombat > 0 Then
                        ' AIHelpCombat is a percent bonus. 25 turns 200 into 250.
                        totb = totb + CInt(totb * (game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpCombat / 100))
                    End If

                    'tel rdn mee... attack og def
                    If Attack Then
                        ' In attack, readiness is applied twice, so Rdn 80 leaves 64%.
                        totb = CInt(totb * (game.Data.SFObj(i2).Rdn / 100))
                        totb = CInt(totb * (game.Data.SFObj(i2).Rdn / 100))
                    Else
                        ' In defence, 30% is kept and 70% scales with readiness, so Rdn 80 leaves
                        ' 86%.
                        totb = CInt(totb * 0.3 + totb * 0.7 * (game.Data.SFObj(i2).Rdn / 100))
                    End If

                    'tel combatmod for attacker/defender
                    If Attack And AttackX > -1 Then

                        ' The attack combat modifier for the target hex's landscape is applied
                        ' twice, so a 1.2 modifier becomes 1.44.
                        totb = CInt(totb * game.Data.SFTypeObj(a).CombatModAtt(game.Data.MapObj(0).HexObj(AttackX, AttackY).LandscapeType))
                        totb = CInt(totb * game.Data.SFTypeObj(a).CombatModAtt(game.Data.MapObj(0).HexObj(AttackX, AttackY).LandscapeType))
                    Else
                        If Not WithoutEntrench And Not Attack Then
                            ' With UseTempCoords and a planned position different from the current
                            ' one, the landscape defence bonus at the planned hex takes the place
                            ' of current entrenchment. Attack power without a target hex gets no
                            ' terrain step at all.
                            If UseTempCoords And game.Data.UnitObj(unr).TempX > -1 And Not (game.Data.UnitObj(unr).TempX = game.Data.UnitObj(unr).X And game.Data.UnitObj(unr).TempY = game.Data.UnitObj(unr).Y) Then
                                totb = CInt(totb * (1 + ((game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType).DefBonus(game.Data.SFTypeObj(game.Data.SFObj(i2).Type).UnitGroup)) * 1.5) / 100))
                                totb = CInt(totb * game.Data.SFTypeObj(a).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType))


                            Else
                                ' Each entrenchment point adds 1.5%, so entrenchment 20 gives
                                ' +30%, followed by the defence modifier of the landscape the unit
                                ' stands on.
                                totb = CInt(totb * (1 + ((game.Data.SFObj(i2).CurrentEntrench * 1.5) / 100)))
                                totb = CInt(totb * game.Data.SFTypeObj(a).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType))
                            End If
                        End If
                    End If

                    'tel xp mee
                    totb = CInt(1 * totb + ((game.Data.SFObj(i2).Xp / 25) * totb))


                    'tel HQs mee
                    Dim HQSpot As Integer
                    HQSpot = game.Data.UnitObj(unr).HQ
                    ' Only land subformations (theater 0) of a unit with an HQ get the HQ factor,
                    ' Gethqpow times TempCombatImprovePercent/100.
                    If HQSpot > -1 And game.Data.SFTypeObj(a).Theater = 0 Then
                        totb = CInt(totb * (game.HandyFunctionsObj.Gethqpow(unr, True) * game.Data.UnitObj(unr).TempCombatImprovePercent / 100))
                    End If

                    'UNITGROUP STRENGTH POWER ASSESMENT
                    If Attack And AttackX > -1 And Not IsArtilleryAttack Then
                        ' For a normal attack on a hex, each combat score is weighted by raw power
                        ' (Qty times PowerPts), and each weighted term is rounded as it is added.
                        TotalModifier = TotalModifier + CInt(GetAverageCombatScore(a, AttackX, AttackY, IsArtilleryAttack, EnemyAttack) * (game.Data.SFObj(i2).Qty * artBonus))
                        totqty = totqty + game.Data.SFObj(i2).Qty * artBonus
                    End If

                    tot = tot + Int(totb)
                End If
            Next

            ' The river modifier applies only to a normal attack with a given direction where the
            ' target hex has a river on that side.
            If Attack And AttackX > -1 And Not IsArtilleryAttack And FromDirection > -1 Then
                If game.Data.MapObj(0).HexObj(AttackX, AttackY).RiverType(FromDirection) > -1 Then
                    tot = CInt(tot * GetRiverMod(unr, game.Data.MapObj(0).HexObj(AttackX, AttackY).RiverType(FromDirection)))
                End If
            Else
                tot = tot
            End If


            ' Turns the weighted sum into an average score, caps it at LimitCombatmod (default 10)
            ' and scales the total by it. Scores of 2 on power 300 and 1 on power 100 give
            ' 700/400=1.75.
            If totqty > 0 Then
                TotalModifier = TotalModifier / totqty
                If TotalModifier > LimitCombatmod Then
                    TotalModifier = LimitCombatmod
                End If
                tot = CInt(tot * TotalModifier)
            End If
            ' A unit that passed the filters is never rated below 1. Raw 5 gives max(1, 0.5)=1,
            ' and raw 40 whose scaled result rounded to 0 gives 4.
            If tot < 1 And totraw > 0 Then
                tot = CInt(System.Math.Max(1, totraw / 10))
            End If
            GetUnitPower = tot
        Else

            GetUnitPower = 0
        End If


    End Function


    ''' <summary>
    ''' Runs the AI preparation stages in a fixed order: map and area data, groups, assessment,
    ''' strategy choice, supply, and then carrying out the strategy. It stops early by clearing
    ''' game.AIRunning when a regime should be skipped or no groups exist.
    ''' </summary>
    Public Sub InitAI()
        'START SETTINGS
        FullLog = True
        ScreenyLog = True

        game.EditObj.TempAIString = "Preparing AI Initialization"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100

        LogCounter = -1
        LogCounter2 = -1

        ' When the same regime comes up twice in a row, LastRegime is cleared, the checks below do
        ' not stop it, and the run goes ahead.
        If LastRegime = game.Data.Turn Then
            'this is the weirdest thing.... 
            'i'm ending my turn, and then clicking the disbandbutton
            LastRegime = -1
        Else
            ' Stops when the regime's UberRegime is the regime handled last. LastRegime is left
            ' unchanged in that case.
            If LastRegime > -1 And game.Data.RegimeObj(game.Data.Turn).UberRegime = LastRegime Then
                'this is the weirdest thing.... 
                'i'm ending my turn, and then clicking the disbandbutton
                game.AIRunning = False
                Exit Sub
            End If
        End If

        ' Also stops when this regime and the last handled one have the same UberRegime (other
        ' than -1).
        If LastRegime > -1 Then
            If game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 Then
                If game.Data.RegimeObj(game.Data.Turn).UberRegime = game.Data.RegimeObj(LastRegime).UberRegime Then
                    game.AIRunning = False
                    Exit Sub
                End If
            End If
        End If

        ' Recorded before any stage runs, so an exit for lack of groups still counts as the last
        ' handled regime.
        LastRegime = game.Data.Turn


        'NEW BEST STRATEGY PART
        InitialCalculations(FullLog)
        If FullLog Then WriteLog("01_InitialCalculations")
        LogCounter = -1
        MakeCombatMatrix(FullLog)
        If FullLog Then WriteLog("02_MakeCombatMatrix")
        LogCounter = -1
        MakeTempMovementTypes(FullLog)
        If FullLog Then WriteLog("03_MakeTempMovementTypes")
        LogCounter = -1
        MakeTempCategories(FullLog)
        If FullLog Then WriteLog("04_MakeTempCategories")
        LogCounter = -1
        MakeAreaMatrix(FullLog)
        If FullLog Then WriteLog("05_MakeAreaMatrix")
        LogCounter = -1
        ResetExtraAreaMemory(FullLog)
        If FullLog Then WriteLog("06_ResetExtraAreaMemory")
        LogCounter = -1
        MakeDistanceEnemyToArea(FullLog)
        If FullLog Then WriteLog("07_MakeDistanceEnemyToArea")
        LogCounter = -1
        MakeGroups(FullLog)
        If FullLog Then WriteLog("08_MakeGroups")
        LogCounter = -1

        ' No groups were made, so nothing is left to plan; the assessment would otherwise run with
        ' GroupCounter below 0.
        If GroupCounter < 0 Then
            game.AIRunning = False
            Exit Sub
        End If

        game.EventRelatedObj.DoCheckEvents(6)

        MakeCorpsAndAreaAssesment(FullLog)
        If FullLog Then WriteLog("09_MakeCorpsAndAreaAssesment")
        LogCounter = -1
        FindBestStrategy(FullLog, False)
        ' Scores the chosen strategy again with logging switched on, so its score breakdown goes
        ' into log 10.
        GetStrategyScore(BestStrategy, True, 1.0F)
        If FullLog Then WriteLog("10_FindBestStrategy_04_the_best_strategy_score")
        LogCounter = -1
        StrategyLog()
        If FullLog Then WriteLog("10_FindBestStrategy_05_the_best_strategy_moves")
        LogCounter = -1


        game.EditObj.TempAIString = "Make Supply Matrix"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ' The supply matrix is built with logging before the strategy is carried out, and built
        ' again without logging after the transfers and air intercepts are set.
        MakeSupplyMatrix(FullLog, False)
        If FullLog Then WriteLog("11_MakeSupplyMatrix")
        LogCounter = -1

        game.EditObj.TempAIString = "Implement Best Strategy"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ImplementBestStrategy(FullLog)
        If FullLog Then WriteLog("12_ImplementBestStrategy")
        LogCounter = -1


        game.EditObj.TempAIString = "Re-order Groups"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ReOrderGroups()


        game.EditObj.TempAIString = "Changing HQs"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ChangingHQs()

        game.EditObj.TempAIString = "Init Strategic Transfers"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        InitStrategicTransfers(True)

        InitSetAirIntercept()

        MakeSupplyMatrix(False, False)


        ' Puts a readable summary of the assigned areas and stance on each grouped unit of the
        ' current regime.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If game.Data.UnitObj(i).AIGroup > -1 Then

                    game.Data.UnitObj(i).TempAIString = " Fallback = " & GetAreaName(game.Data.UnitObj(i).AIFallback, True) & _
                    ", Defend = " & GetAreaName(game.Data.UnitObj(i).AIDefend, True) & ", Attack= " & GetAreaName(game.Data.UnitObj(i).AIAttack, True) & _
                    ", Followup = " & GetAreaName(game.Data.UnitObj(i).AIFollowup, True) & ", Stance = " & VB.Str$(game.Data.UnitObj(i).AIAttackStyle)

                End If
            End If
        Next

        game.EditObj.TempAIString = "Preparing AI execution"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        WriteLog()
        ' Clearing AIRunning tells the game that AI preparation has finished.
        game.AIRunning = False


    End Sub

    ''' <summary>
    ''' Writes one log line per strategy entry. The entry Id encodes its kind and group, and nothing
    ''' beyond the header is written when BestStrategy is Nothing.
    ''' </summary>
    Public Sub StrategyLog()


        AddLog("BEST STRATEGY")
        If VB.IsNothing(BestStrategy) = False Then
            For i = 0 To BestStrategy.Counter
                ' Ids below 99000 are group numbers whose five Data fields are area steps.
                If BestStrategy.Id(i) < 99000 Then 'ok
                    Dim exe As Integer
                    exe = BestStrategy.Id(i)
                    AddLog(GroupName(exe) & ", STEP1=" & GetAreaName(BestStrategy.Data1(i), True) & ", STEP2=" & GetAreaName(BestStrategy.Data2(i), True) & ", STEP3=" & GetAreaName(BestStrategy.Data3(i), True) & ", STEP4=" & GetAreaName(BestStrategy.Data4(i), True) & ", STEP5=" & GetAreaName(BestStrategy.Data5(i), True))
                Else
                    ' Ids from 99000 to 198999 are stance entries. Id 99003 sets the stance of
                    ' group 3 to Data1.
                    If BestStrategy.Id(i) < 199000 Then 'ok
                        Dim exe As Integer
                        exe = BestStrategy.Id(i) - 99000
                        AddLog(GroupName(exe) & ", STANCE=" & VB.Str$(BestStrategy.Data1(i)))
                    Else
                        ' Ids of 199000 and up assign an air force to the group in Data1; a Data1
                        ' of -1 writes nothing.
                        Dim exe As Integer
                        exe = BestStrategy.Id(i) - 199000
                        If BestStrategy.Data1(i) > -1 Then AddLog(GroupName(exe) & ", AIRFORCE TOO=" & GroupName(BestStrategy.Data1(i)))
                    End If
                End If

            Next
        End If

    End Sub

End Class
