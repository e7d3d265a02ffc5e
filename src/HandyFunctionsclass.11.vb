' Prices unit movement between adjacent hexes, floods those prices into a movement range, scans
' nearby sea for hostile units and decides whether troops may join a unit. MoveApCostPreview2
' prices one step and returns the cost in x, with 9999 marking a step that cannot be made, and an
' out-of-fuel flag in y. MakeMovePrediction2 calls it for every neighbour of every hex it reaches,
' adding up AP against a budget. The prediction first resets the shared per-map grids on
' game.EditObj and then writes into them: best cost in TempValue, fuel flag in TempValueSpecial
' and predecessor hex in TempCameFrom. Callers must read those grids together with the returned
' list, and any later prediction overwrites them.
Partial Public Class HandyFunctionsclass
    ''' <summary>
    ''' Returns True when a unit of a regime that IsHostileNotSelf reports as hostile to regnr
    ''' stands on a sea hex next to (x, y), or on a sea hex next to one of those sea neighbours.
    ''' Hexes two steps away are reached only through a sea neighbour, so hostile ships behind a
    ''' land hex are not found. The outer loop always tries six directions, while the inner loop
    ''' asks HexNeighbourCount.
    ''' </summary>
    Public Function EnemyNavyAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Boolean
        Dim nb As Coordinate
        Dim i1 As Integer
        Dim found As Boolean = False

        Dim ct, cnt, ao As Integer
        For n = 1 To 6
            nb = HexNeighbour(x, y, map, n)
            If nb.onmap = True Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(nb.map).HexObj(nb.x, nb.y).LandscapeType).IsSea = True Then

                    ' UnitCounter is the last index into UnitList, so -1 means no units; the loop
                    ' runs from 0 through that index.
                    If game.Data.MapObj(nb.map).HexObj(nb.x, nb.y).UnitCounter > -1 Then
                        For ct = 0 To game.Data.MapObj(nb.map).HexObj(nb.x, nb.y).UnitCounter
                            i1 = game.Data.MapObj(nb.map).HexObj(nb.x, nb.y).UnitList(ct)
                            If IsHostileNotSelf(regnr, game.Data.UnitObj(i1).Regime) = True Then
                                found = True
                            End If
                        Next

                    End If

                    ' This second ring can visit the same hex from several neighbours, and can
                    ' visit (x, y) itself. That is harmless because found only ever changes from
                    ' False to True.
                    For i = 1 To HexNeighbourCount(nb.x, nb.y, nb.map)
                        Dim nb02 As Coordinate = HexNeighbour(nb.x, nb.y, nb.map, i)
                        If nb02.onmap = True Then
                            If game.Data.LandscapeTypeObj(game.Data.MapObj(nb02.map).HexObj(nb02.x, nb02.y).LandscapeType).IsSea = True Then
                                If game.Data.MapObj(nb02.map).HexObj(nb02.x, nb02.y).UnitCounter > -1 Then
                                    For cnt = 0 To game.Data.MapObj(nb02.map).HexObj(nb02.x, nb02.y).UnitCounter
                                        i1 = game.Data.MapObj(nb02.map).HexObj(nb02.x, nb02.y).UnitList(cnt)
                                        If IsHostileNotSelf(regnr, game.Data.UnitObj(i1).Regime) = True Then
                                            found = True
                                        End If
                                    Next

                                End If

                            End If
                        End If
                    Next

                End If
            End If
        Next


        Return found
    End Function
    ''' <summary>
    ''' Prices a single move from hex 1 to hex 2. x of the result holds the AP cost, and 9999 means
    ''' the step is refused. y is 1 only when the unit type runs out of fuel, in which case x holds
    ''' the fuel-scaled cost; otherwise y is 0. Land costs come from the destination's landscape and
    ''' may be replaced by road costs. River, engineer, bridge, hex penalty, landing, port and
    ''' enemy-territory rules are then applied in that order.
    ''' </summary>
    Public Function MoveApCostPreview2(ByVal byregnr As Integer, ByVal movetype As Integer, ByVal theater As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal dontenterenemy As Boolean = True, Optional ByVal AllowShoreDrop As Boolean = False, Optional ByVal NoAPPenalties As Boolean = False, Optional ByVal SeaBlock As Boolean = False, Optional ByVal BlockAllSea As Boolean = False, Optional ByVal istransfer As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal EnemyPenalty As Boolean = False, Optional ByVal IsForSupplyLayer As Boolean = False, Optional ByVal redux As Integer = 0, Optional ByVal DontCountEnemyRoads As Boolean = False, Optional ByVal nobridgepenalty As Boolean = False, Optional ByVal UseCounterOwner As Boolean = False, Optional ByVal UseTempOwner As Boolean = False, Optional ByVal OverruleRoadType As Integer = -1, Optional ByVal BridgeAP As Integer = 0, Optional ByVal SFTypeX As Integer = -1, Optional ByVal PreviousAPspent As Integer = 0, Optional ByVal SFTypeQty As Integer = 0) As Coordinate
        'movetype = Army, Naval, Air
        'theater = Land,Sea,Air

        Dim faction As Integer
        ' Base cost is the destination landscape's cost for this movetype, scaled by the
        ' movetype's percentage. For example, cost 20 with a penalty of 150 gives Int(20 * 1.5) =
        ' 30.
        Dim movecost As Integer = Me.game.Data.LandscapeTypeObj(Me.game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType).MoveCost(movetype)
        movecost = Int(movecost * (Me.game.Data.MoveTypePenalty(movetype) / 100))

        Dim targetlandscapetype As Integer = Me.game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType
        Dim startlandscapetype As Integer = Me.game.Data.MapObj(map1).HexObj(x1, y1).LandscapeType

        ' redux is a percentage discount. Continuing the example, redux 25 turns 30 into Int(30 *
        ' 0.75) = 22, because Int rounds down.
        If redux <> 0 Then
            movecost = Int(movecost * ((100 - redux) / 100))
        End If
        Dim islandmovement As Boolean

        ' With BlockAllSea, any sea destination is refused at once, before any other rule is
        ' applied.
        If BlockAllSea = True And Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = True Then
            Dim back01 As New Coordinate
            back01.x = 9999
            back01.y = 0
            Return back01
        End If

        ' When the regime whose turn it is has its AI flag set and UseAI is below 1, shore drops
        ' are always permitted, whatever the caller passed.
        If Me.game.Data.UseAI < 1 And Me.game.Data.Turn > -1 Then
            If Me.game.Data.RegimeObj(Me.game.Data.Turn).AI = True Then AllowShoreDrop = True
        End If

        Dim targetregime, startregime As Integer


        ' Hex ownership can come from one of two scratch ownership grids on NewAIObj instead of
        ' the live map. Those grids are indexed by x and y only, without the map number.
        If UseCounterOwner = True Then
            targetregime = Me.game.NewAIObj.TempCounterOwner(x2, y2)
            startregime = Me.game.NewAIObj.TempCounterOwner(x1, y1)

        ElseIf UseTempOwner = True Then
            targetregime = Me.game.NewAIObj.TempOwner(x2, y2)
            startregime = Me.game.NewAIObj.TempOwner(x1, y1)
        Else
            targetregime = Me.game.Data.MapObj(map2).HexObj(x2, y2).Regime
            startregime = Me.game.Data.MapObj(map1).HexObj(x1, y1).Regime
        End If
        Dim isally As Boolean
        ' isally is set only when both hexes are owned by different regimes and the destination
        ' regime's RegimeRel toward the start regime is 2. In that case enemy-road blocking is
        ' cleared, so allied roads always count.
        If targetregime > -1 And startregime > -1 Then
            If targetregime <> startregime Then
                If Me.game.Data.RegimeObj(targetregime).RegimeRel(startregime) = 2 Then
                    DontCountEnemyRoads = False
                    isally = True
                End If
            End If
        End If

        ' startlocation reads the destination hex and targetlocation reads the start hex. The port
        ' rules further down depend on this exact assignment, so swapping them changes which port
        ' is checked.
        Dim startlocation As Integer = Me.game.Data.MapObj(map2).HexObj(x2, y2).Location
        Dim targetlocation As Integer = Me.game.Data.MapObj(map1).HexObj(x1, y1).Location
        ' Zero-based side of the destination hex that faces the start hex. Roads, rivers and
        ' bridges are stored per side on the destination, and a value below zero means the two
        ' hexes were not found to be adjacent.
        Dim facing As Integer = Me.game.HandyFunctionsObj.HexFacing(x2, y2, map2, x1, y1, map1) - 1

        ' After the first round, a non-adjacent pair is refused outright for a regime with its AI
        ' flag set when UseAI is 1 or less.
        If Me.game.Data.Round > 0 Then
            If facing < 0 And Me.game.Data.RegimeObj(Me.game.Data.Turn).AI = True And Me.game.Data.UseAI <= 1 Then
                Dim back01 As New Coordinate
                back01.x = 9999
                back01.y = 0
                Return back01
            End If
        End If


        ' For the naval movetype named by RuleVar(1), a step between two land hexes that are both
        ' ports is refused, and a reason is left in ApTempString for display.
        If movetype = Me.game.Data.RuleVar(1) Then

            If Me.IsHexPort(x1, y1, map1) = True And Me.game.Data.LandscapeTypeObj(Me.game.Data.MapObj(map1).HexObj(x1, y1).LandscapeType).IsSea = False Then
                If Me.IsHexPort(x2, y2, map2) = True And Me.game.Data.LandscapeTypeObj(Me.game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType).IsSea = False Then
                    Me.game.EditObj.ApTempString = "Naval transfer cannot go from harbour to harbour."
                    Dim back01 As New Coordinate
                    back01.x = 9999
                    back01.y = 0
                    Return back01
                End If
            End If

        End If


        If byregnr > -1 Then 'if the byregnr = -1 then means the unit has no regime, doesn't obey zoc or prohibited area by other regimes.
            ' Fog rule: a hex the mover does not see now, after round 0, is refused unless the
            ' landscape it last recorded for that hex is sea. A hex with no recorded landscape
            ' (LastLT -1) is therefore also refused.
            If Me.game.Data.MapObj(map2).HexObj(x2, y2).SeeNow(byregnr) = 0 And Me.game.Data.Round > 0 Then
                Dim sawhexbefore As Integer = 1
                If Me.game.Data.MapObj(map2).HexObj(x2, y2).LastLT(byregnr) > -1 Then
                    If Me.game.Data.LandscapeTypeObj(Me.game.Data.MapObj(map2).HexObj(x2, y2).LastLT(byregnr)).IsSea = True Then
                        sawhexbefore = 0
                    End If
                End If
                If sawhexbefore = 1 Then
                    Dim back01 As New Coordinate
                    back01.x = 9999
                    back01.y = 0
                    Return back01
                End If
            End If
        End If


        ' Roads, rivers and per-hex AP penalties apply only to the land theater 0 and the combined
        ' theater 99.
        If theater = 0 Or theater = 99 Then
            If facing > -1 Then
                If Me.game.Data.MapObj(map2).HexObj(x2, y2).RoadType(facing) > -1 Then

                    ' A road is ignored only when entering enemy hexes is allowed but enemy roads
                    ' must not count, and the destination belongs to another regime that is not an
                    ' ally.
                    If Not (dontenterenemy = False And DontCountEnemyRoads = True And (targetregime <> byregnr And isally = False)) Then

                        Dim rtype As Integer = Me.game.Data.MapObj(map2).HexObj(x2, y2).RoadType(facing)



                        ' The road cost replaces the landscape cost instead of adding to it, and
                        ' then receives the same movetype scaling and redux.
                        movecost = Me.game.Data.RoadTypeObj(rtype).MoveCostOverrule(movetype)
                        movecost = Int(movecost * (Me.game.Data.MoveTypePenalty(movetype) / 100))

                        If redux <> 0 Then
                            movecost = Int(movecost * ((100 - redux) / 100))
                        End If

                    End If
                Else
                    'if overruleroadtype then pretend the road of that roadtype is there, only on land.
                    If OverruleRoadType > -1 And Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = False And Me.game.Data.LandscapeTypeObj(startlandscapetype).IsSea = False Then
                        ' The caller-supplied OverruleRoadType is used as if that road ran along
                        ' this side, but only between two land hexes and under the same enemy-road
                        ' test.
                        If Not (dontenterenemy = False And DontCountEnemyRoads = True And (targetregime <> byregnr And isally = False)) Then
                            Dim rtype As Integer = OverruleRoadType

                            movecost = Me.game.Data.RoadTypeObj(rtype).MoveCostOverrule(movetype)
                            movecost = Int(movecost * (Me.game.Data.MoveTypePenalty(movetype) / 100))

                            If redux <> 0 Then
                                movecost = Int(movecost * ((100 - redux) / 100))
                            End If

                            ' BridgeAP sets a minimum of a quarter of its value. For example,
                            ' BridgeAP 40 lifts a road cost of 6 to 10.
                            If BridgeAP > 0 Then
                                movecost = Math.Max(movecost, BridgeAP / 4)
                            End If

                        End If

                    Else

                        ' For engineer tests on a side with no road, the road type in RuleVar(32)
                        ' is priced and multiplied by RuleVar(213). A landscape where roads cannot
                        ' be built is refused with 9999.
                        If EngineerTest = True And Me.game.Data.RuleVar(32) > -1 Then
                            movecost = Int(Me.game.Data.RoadTypeObj(Me.game.Data.RuleVar(32)).MoveCostOverrule(movetype) * Me.game.Data.RuleVar(213))
                            If Me.game.Data.LandscapeTypeObj(targetlandscapetype).CanBuildRoad = False Then movecost = 9999
                        End If

                    End If
                End If
            End If
            If facing > -1 Then
                If Me.game.Data.MapObj(map2).HexObj(x2, y2).RiverType(facing) > -1 Then

                    Dim rivertype As Integer = Me.game.Data.MapObj(map2).HexObj(x2, y2).RiverType(facing)

                    ' A river crossing is penalised when the side has no bridge, or when the
                    ' bridge lies in non-allied enemy territory and enemy roads are not to count.
                    If Me.game.Data.MapObj(map2).HexObj(x2, y2).Bridge(facing) = False Or (dontenterenemy = False And DontCountEnemyRoads = True And targetregime <> byregnr And isally = False) Then
                        If EngineerTest = False Then
                            If byregnr > -1 Then
                                ' A regimed mover gets the river penalty if it is human, if UseAI
                                ' is 1 or more, if RuleVar(257) is above 0 or if RuleVar(865) is
                                ' below 1. Otherwise the cost is left unchanged.
                                If Me.game.Data.RegimeObj(byregnr).AI = False Or Me.game.Data.UseAI >= 1 Or Me.game.Data.RuleVar(257) > 0 Or Me.game.Data.RuleVar(865) < 1 Then
                                    ' With NoBridgePenalty, the penalty still applies when
                                    ' RuleVar(320) is 1 and no road runs along this side.
                                    If NoBridgePenalty = False Then
                                        movecost = movecost + Me.game.Data.RiverTypeObj(rivertype).MovePenalty(movetype)
                                    ElseIf Me.game.Data.RuleVar(320) = 1 Then
                                        If Me.game.Data.MapObj(map2).HexObj(x2, y2).RoadType(facing) = -1 Then movecost = movecost + Me.game.Data.RiverTypeObj(rivertype).MovePenalty(movetype)
                                        'movetype 0 for army, 1 navy 2 zeps
                                    End If
                                Else
                                    movecost = movecost
                                End If
                            Else
                                ' A mover with no regime (byregnr -1) follows the same penalty
                                ' rules without the AI exemption.
                                If NoBridgePenalty = False Then
                                    movecost = movecost + Me.game.Data.RiverTypeObj(rivertype).MovePenalty(movetype)
                                ElseIf Me.game.Data.RuleVar(320) = 1 Then
                                    If Me.game.Data.MapObj(map2).HexObj(x2, y2).RoadType(facing) = -1 Then movecost = movecost + Me.game.Data.RiverTypeObj(rivertype).MovePenalty(movetype)
                                    'movetype 0 for army, 1 navy 2 zeps
                                End If
                            End If
                        Else
                            ' Engineer tests pay the flat RuleVar(212) instead of the river type's
                            ' penalty.
                            movecost = movecost + Me.game.Data.RuleVar(212)

                        End If
                        ' BridgeAP is added in full on an unbridged crossing, whereas a road
                        ' overrule only uses it as a minimum.
                        If BridgeAP > 0 Then
                            movecost = movecost + BridgeAP
                        End If
                    End If
                End If
            End If
            ' Per-hex AP penalties are charged only to the regime whose turn it is, and only when
            ' NoAPPenalties is False.
            If byregnr = Me.game.Data.Turn And byregnr > -1 Then
                If NoAPPenalties = False Then
                    movecost = movecost + Me.game.Data.MapObj(map2).HexObj(x2, y2).APPenalty(byregnr)
                End If
            End If
        End If
        If (theater = 1 Or theater = 99) And SeaBlock = True Then
            If Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = True Then
                Dim enemyaround As Boolean = Me.EnemyNavyAround(x2, y2, map2, byregnr)
                If enemyaround = True Then
                End If
            End If

        End If


        ' islandmovement marks a move that involves sea. Theater 1 always counts as such, while
        ' theater 99 decides below from whether either end is sea.
        If theater = 1 Then
            '###army landing on sea tiles
            islandmovement = True
        Else
            islandmovement = False
            '### only for theater 1 so far.
        End If
        If theater = 99 And (Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = True Or Me.game.Data.LandscapeTypeObj(startlandscapetype).IsSea = True) Then
            islandmovement = True
        ElseIf theater = 99 Then
            islandmovement = False
        End If
        ' Air transfers cost half, rounded down, so 15 becomes 7.
        If theater = 2 Then
            '### Air
            If istransfer = True Then
                movecost = Int(movecost / 2)
            End If
        End If


        If x2 = 10 And y2 = 46 Then
            x2 = x2
        End If

        If islandmovement = True Then
            ' This branch handles theater 1. A land destination is refused, or, with
            ' AllowShoreDrop, refused only when the start is also land.
            If theater <> 99 Then
                If AllowShoreDrop = False Then
                    If islandmovement = True And Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = False Then
                        movecost = 9999
                    End If
                Else
                    If islandmovement = True And Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = False Then
                        If Me.game.Data.LandscapeTypeObj(startlandscapetype).IsSea = False Then
                            movecost = 9999
                        End If
                    End If
                End If


                ' A destination hex holding a port location that belongs to the mover or an ally
                ' is repriced at its landscape cost with scaling and redux. This overrides any
                ' earlier 9999, so ships can enter friendly harbours.
                If startlocation > -1 And islandmovement = True Then
                    Dim loctype As Integer = Me.game.Data.LocObj(startlocation).Type
                    If Me.game.Data.LocTypeObj(loctype).IsPort = True Then
                        If Me.game.HandyFunctionsObj.IsAlliedOrSelf(byregnr, targetregime, False) = True Then
                            movecost = Me.game.Data.LandscapeTypeObj(targetlandscapetype).MoveCost(movetype)
                            movecost = Int(movecost * (Me.game.Data.MoveTypePenalty(movetype) / 100))
                            If redux <> 0 Then
                                movecost = Int(movecost * ((100 - redux) / 100))
                            End If
                        End If
                    End If
                End If

            Else
                'Sea landing
                If AllowShoreDrop = False Then
                    ' In theater 99, going from sea onto land without AllowShoreDrop is refused.
                    If islandmovement = True And Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = False Then
                        movecost = 9999
                    End If
                Else
                    If islandmovement = True And Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = False Then
                        If Me.game.Data.LandscapeTypeObj(startlandscapetype).IsSea = False Then
                            movecost = 9999
                        Else
                            ' A shore drop adds the landing surcharge RuleVar(82), except for a
                            ' mover with its AI flag set when UseAI is below 1 and RuleVar(257) is
                            ' 0 or less.
                            If Me.game.Data.RegimeObj(byregnr).AI = False Or Me.game.Data.UseAI >= 1 Or Me.game.Data.RuleVar(257) > 0 Then
                                movecost = movecost + Me.game.Data.RuleVar(82)

                            End If

                        End If

                    End If
                End If

                ' Leaving a land hex toward sea is refused unless the start hex holds a port
                ' location owned by the mover or an ally. In that case the cost is the destination
                ' landscape cost without movetype scaling or redux.
                If Me.game.Data.LandscapeTypeObj(startlandscapetype).IsSea = False Then
                    movecost = 9999
                    If targetlocation > -1 And islandmovement = True Then
                        Dim loctype As Integer = Me.game.Data.LocObj(targetlocation).Type
                        If Me.game.Data.LocTypeObj(loctype).IsPort = True Then
                            If Me.game.HandyFunctionsObj.IsAlliedOrSelf(byregnr, startregime, False) = True Then
                                movecost = Me.game.Data.LandscapeTypeObj(targetlandscapetype).MoveCost(movetype)
                                ' A damaged port adds part of RuleVar(82) in proportion to its
                                ' missing structure. For example, with RuleVar(82) at 20 and 50 of
                                ' 100 points left, 20 - 20 * 0.5 = 10 is added.
                                If Me.game.Data.LocObj(targetlocation).StructuralPts / Me.game.Data.LocTypeObj(loctype).StructuralPts < 1 Then
                                    movecost = movecost + (Me.game.Data.RuleVar(82) - Me.game.Data.RuleVar(82) * (Me.game.Data.LocObj(targetlocation).StructuralPts / Me.game.Data.LocTypeObj(loctype).StructuralPts))

                                End If

                            End If
                        End If
                    End If

                End If

                ' Arriving in a friendly port hex is repriced in the same way from the destination
                ' port's own damage, and this replaces the value set just above.
                If startlocation > -1 And islandmovement = True Then
                    Dim loctype As Integer = Me.game.Data.LocObj(startlocation).Type
                    If Me.game.Data.LocTypeObj(loctype).IsPort = True Then
                        If Me.game.HandyFunctionsObj.IsAlliedOrSelf(byregnr, targetregime, False) = True Then
                            movecost = Me.game.Data.LandscapeTypeObj(targetlandscapetype).MoveCost(movetype)
                            If Me.game.Data.LocObj(startlocation).StructuralPts / Me.game.Data.LocTypeObj(loctype).StructuralPts < 1 Then

                                movecost = movecost + (Me.game.Data.RuleVar(82) - Me.game.Data.RuleVar(82) * (Me.game.Data.LocObj(startlocation).StructuralPts / Me.game.Data.LocTypeObj(loctype).StructuralPts))

                            End If

                        End If
                    End If
                End If

            End If

        End If
        ' EnemyPenalty turns entry into non-allied land of another regime into an extra RuleVar(4)
        ' cost instead of a refusal. In that case dontenterenemy is not consulted.
        If EnemyPenalty = True Then
            If targetregime <> byregnr Then
                If Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = False And isally = False Then
                    movecost = movecost + Me.game.Data.RuleVar(4)
                End If
            End If
        Else
            If dontenterenemy = True Then
                If theater <> 2 Then
                    If targetregime <> byregnr Then
                        If Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = False Then
                            faction = 0
                            ' Entry is allowed only if the mover's RegimeRel toward the owner is
                            ' 2, or the mover has no regime. Land with no owner (-1) is therefore
                            ' refused to a regimed mover.
                            If targetregime > -1 And byregnr > -1 Then
                                If Me.game.Data.RegimeObj(byregnr).RegimeRel(targetregime) = 2 Then faction = 1
                            ElseIf byregnr = -1 Then
                                faction = 1
                            End If

                            If faction = 0 Then movecost = 9999
                        End If
                    End If
                End If

            End If

        End If


        If BlockAllSea = True Then
            If Me.game.Data.LandscapeTypeObj(targetlandscapetype).IsSea = True Then
                movecost = 9999
            End If

        End If

        ' Fuel is checked only when a unit type and a positive quantity are given and the type
        ' burns fuel into a regime slot.
        If SFTypeX > -1 And SFTypeQty > 0 Then
            If Me.game.Data.SFTypeObj(SFTypeX).FuelForMove > 0 Then
                If Me.game.Data.SFTypeObj(SFTypeX).FuelRegimeVar > -1 Then
                    ' Fuel scales with the AP spent so far plus this step, per unit, with
                    ' FuelForMove as a minimum. For example, 30 spent plus 20 here with
                    ' FuelForMove 2 gives Int(50 * 2 / 10) = 10; at quantity 3 that needs 30.
                    Dim extrafuelneeded As Integer = Int((movecost + PreviousAPspent) * Me.game.Data.SFTypeObj(SFTypeX).FuelForMove / 10)

                    If Me.game.Data.SFTypeObj(SFTypeX).FuelForMove > extrafuelneeded Then extrafuelneeded = Me.game.Data.SFTypeObj(SFTypeX).FuelForMove
                    extrafuelneeded = extrafuelneeded * SFTypeQty
                    ' Stock is read from the regime whose turn it is, not from byregnr. When stock
                    ' is short, the step is still allowed at cost times OutOfFuelMove and is
                    ' flagged with y = 1.
                    If Me.game.Data.RegimeObj(Me.game.Data.Turn).RegimeSlot(Me.game.Data.SFTypeObj(SFTypeX).FuelRegimeVar) < extrafuelneeded Then
                        movecost = movecost * Me.game.Data.SFTypeObj(SFTypeX).OutOfFuelMove
                        Dim backz As New Coordinate
                        backz.y = 1
                        backz.x = movecost
                        Return backz
                    End If
                End If
            End If
        End If

        ' A normal result leaves y at 0, so callers can tell a fuelled step from a fuel-short one.
        Dim back As New Coordinate
        back.x = movecost


        Return back


    End Function
    ''' <summary>
    ''' Floods outward from (x, y) and returns every hex reachable within ap AP and MaxDistance
    ''' steps, starting with the start hex itself. Each expansion prices a step with
    ''' MoveApCostPreview2 and accepts a hex only when the total lowers its best known cost. Passes
    ''' repeat until one changes nothing, or until the target's cost is settled. Hexes later dropped
    ''' by the airfield filter stay in the list with onmap False.
    ''' </summary>
    Public Function MakeMovePrediction2(ByVal byregnr As Integer, ByVal movetype As Integer, ByVal theater As Integer, ByVal ap As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal checkairfield As Boolean = True, Optional ByVal dontenterenemy As Boolean = True, Optional ByVal allowshoredrop As Boolean = False, Optional ByVal muststartonairfield As Boolean = True, Optional ByVal NoAPPenalties As Boolean = False, Optional ByVal SeaBlock As Boolean = False, Optional ByVal BlockAllSea As Boolean = False, Optional ByVal istransfer As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal EnemyPenalty As Boolean = False, Optional ByVal IsForSupplyLayer As Boolean = False, Optional ByVal redux As Integer = 0, Optional ByVal DontCountEnemyRoads As Boolean = False, Optional ByVal NoBridgePenalty As Boolean = False, Optional ByVal UseCounterOwner As Boolean = False, Optional ByVal UseTempOwner As Boolean = False, Optional ByVal overruleRoadType As Integer = -1, Optional ByVal TarX As Integer = -1, Optional ByVal TarY As Integer = -1, Optional ByVal TarMap As Integer = -1, Optional ByVal BridgeAP As Integer = 0, Optional ByVal MaxDistance As Integer = 9999, Optional ByVal SFTypeX As Integer = -1, Optional ByVal SFTypeQty As Integer = 0) As CoordList
        ' HexList is a reusable open list, and TempCostPenalty(i) marks slot i as still waiting to
        ' be expanded. data1 counts the steps from the start.
        Dim HexList(0) As Coordinate, TempCostPenalty(0) As Boolean

        Dim i1, i3, i5 As Integer

        Dim i2, i7, i8, i9, i10, i11, i12 As Integer
        Dim co, co2 As Coordinate
        Dim TempCost, TempCostPenaltyTemp, TempIndex, TempIndexB, TempIndexC As Integer
        Dim landscapetype As Integer


        Dim loctype As Integer

        Dim back As New CoordList

        ' Every hex starts at 9999, which the code treats as unreached, and TempValueSpecial
        ' starts at 0. This is why a step priced 9999 can never be accepted while ap is below
        ' 9999.
        Me.RedimTempValue(9999)
        Me.RedimTempCameFrom()
        Me.RedimTempValueSpecial(0)

        If x = -1 Or y = -1 Then Return back

        i1 = 0

        HexList(0).x = x
        HexList(0).y = y
        HexList(0).map = map
        TempCostPenalty(0) = True

        Me.game.EditObj.TempValue(map).Value(x, y) = 0


        i2 = 1
        back.AddCoord(x, y, map)

        ' A land-theater search from a sea hex returns only the start hex.
        If theater = 0 Then

            i3 = 0
            landscapetype = Me.game.Data.MapObj(map).HexObj(x, y).LandscapeType
            If Me.game.Data.LandscapeTypeObj(landscapetype).IsSea = True Then
                i3 = 1

            Else

            End If


            If i3 = 1 Then

                Return back

            End If

        End If
        ' A naval search must start on sea or on a hex with a port location; otherwise only the
        ' start hex is returned.
        If theater = 1 Then
            i3 = 0
            landscapetype = Me.game.Data.MapObj(map).HexObj(x, y).LandscapeType
            loctype = Me.game.Data.MapObj(map).HexObj(x, y).Location

            If loctype > -1 Then
                TempIndex = Me.game.Data.LocObj(loctype).Type
            End If
            If Me.game.Data.LandscapeTypeObj(landscapetype).IsSea = True Then

            ElseIf loctype > -1 AndAlso Me.game.Data.LocTypeObj(TempIndex).IsPort = True Then

            Else
                i3 = 1

            End If

            If i3 = 1 Then

                Return back

            End If

        End If

        ' An air search with muststartonairfield must start on an airfield location.
        If muststartonairfield = True Then
            If theater = 2 Then
                i3 = 0
                landscapetype = Me.game.Data.MapObj(map).HexObj(x, y).LandscapeType
                loctype = Me.game.Data.MapObj(map).HexObj(x, y).Location

                If loctype > -1 Then
                    TempIndex = Me.game.Data.LocObj(loctype).Type
                End If

                If loctype > -1 AndAlso Me.game.Data.LocTypeObj(TempIndex).IsAirfield = True Then
                Else
                    i3 = 1

                End If

                If i3 = 1 Then

                    Return back

                End If

            End If
        End If

        ' i2 counts the improvements made in a pass, so the loop ends after a pass with none, or
        ' when it is forced to -1 by the target check.
        Do While i2 > 0

            i2 = 0
            TempCost = 9999
            For i3 = 0 To i1
                If TempCostPenalty(i3) = True Then
                    ' Hexes already MaxDistance steps out are retired without being expanded.
                    If HexList(i3).data1 < MaxDistance Then
                        i8 = ap
                        For i5 = 1 To Me.HexNeighbourCount(HexList(i3).x, HexList(i3).y, HexList(i3).map)

                            co2 = Me.HexNeighbour(HexList(i3).x, HexList(i3).y, HexList(i3).map, i5)
                            If co2.onmap = True Then

                                i10 = Me.game.EditObj.TempValue(HexList(i3).map).Value(HexList(i3).x, HexList(i3).y)

                                ' The cost so far is passed as PreviousAPspent, so the fuel check
                                ' sees the running total rather than the single step.
                                co = Me.MoveApCostPreview2(byregnr, movetype, theater, HexList(i3).x, HexList(i3).y, HexList(i3).map, co2.x, co2.y, co2.map, dontenterenemy, allowshoredrop, NoAPPenalties, SeaBlock, BlockAllSea, istransfer, EngineerTest, EnemyPenalty, IsForSupplyLayer, redux, DontCountEnemyRoads, NoBridgePenalty, UseCounterOwner, UseTempOwner, overruleRoadType, BridgeAP, SFTypeX, i10, SFTypeQty)
                                TempCostPenaltyTemp = co.y


                                i10 = i10 + co.x


                                ' The new total must fit the budget and strictly beat the
                                ' neighbour's best cost, so ties do not reopen a hex.
                                If i10 <= i8 And i10 < Me.game.EditObj.TempValue(co2.map).Value(co2.x, co2.y) Then

                                    i7 = -1

                                    ' An already-waiting entry for the same hex is updated in
                                    ' place, otherwise the first retired slot is reused, and the
                                    ' arrays grow only when every slot is active.
                                    For TempIndex = 0 To i1

                                        If TempCostPenalty(TempIndex) = True Then
                                            If HexList(TempIndex).x = co2.x And HexList(TempIndex).y = co2.y And HexList(TempIndex).map = co2.map Then
                                                i7 = TempIndex
                                                Exit For
                                            End If
                                        End If

                                    Next

                                    If i7 = -1 Then


                                        For TempIndex = 0 To i1

                                            If TempCostPenalty(TempIndex) = False Then

                                                i7 = TempIndex

                                                Exit For
                                            End If


                                        Next

                                    End If

                                    If i7 = -1 Then

                                        i1 = i1 + 1

                                        ReDim Preserve HexList(i1)
                                        ReDim Preserve TempCostPenalty(i1)
                                        i7 = i1
                                    End If

                                    HexList(i7).x = co2.x
                                    HexList(i7).y = co2.y
                                    HexList(i7).map = co2.map
                                    HexList(i7).data1 = HexList(i3).data1 + 1
                                    TempCostPenalty(i7) = True

                                    ' A hex is appended to the result only on its first arrival.
                                    ' Later improvements just overwrite the grids.
                                    If Me.game.EditObj.TempValue(co2.map).Value(co2.x, co2.y) = 9999 Then

                                        back.AddCoord(co2.x, co2.y, co2.map)
                                    End If
                                    Me.game.EditObj.TempValue(co2.map).Value(co2.x, co2.y) = i10
                                    Me.game.EditObj.TempValueSpecial(co2.map).Value(co2.x, co2.y) = TempCostPenaltyTemp


                                    ' TempCameFrom keeps the predecessor of the cheapest path
                                    ' found, so a path can be traced back from any reached hex to
                                    ' the start.
                                    Me.game.EditObj.TempCameFrom(co2.map).Value(co2.x, co2.y).x = HexList(i3).x
                                    Me.game.EditObj.TempCameFrom(co2.map).Value(co2.x, co2.y).y = HexList(i3).y
                                    Me.game.EditObj.TempCameFrom(co2.map).Value(co2.x, co2.y).map = HexList(i3).map
                                    Me.game.EditObj.TempCameFrom(co2.map).Value(co2.x, co2.y).onmap = True

                                    ' TempCost becomes the cheapest cost set during this pass and
                                    ' is used by the target check below.
                                    If i10 < TempCost Then TempCost = i10
                                    i2 = i2 + 1

                                End If

                            End If
                        Next

                        ' After all its neighbours are tried, the slot is retired. It becomes
                        ' active again only if a cheaper cost reaches the same hex.
                        TempCostPenalty(i3) = False

                    Else
                        TempCostPenalty(i3) = False
                    End If
                End If
            Next

            ' With a target given, searching stops once the target's cost is no higher than the
            ' cheapest cost set in this pass. A pass that set nothing leaves TempCost at 9999,
            ' which also stops the loop.
            If TarX > -1 Then


                If Me.game.EditObj.TempValue(TarMap).Value(TarX, TarY) <= TempCost Then
                    i2 = -1
                End If
            End If


        Loop

        ' For air searches, every listed hex without an airfield location held by the mover or by
        ' a regime whose RegimeRel toward the mover is 2 is marked off-map and reset to 9999. The
        ' start hex is checked too.
        If checkairfield = True Then
            If theater = 2 Then

                If back.counter > -1 Then
                    For i11 = 0 To back.counter

                        loctype = Me.game.Data.MapObj(back.coord(i11).map).HexObj(back.coord(i11).x, back.coord(i11).y).Location

                        i12 = 0
                        If loctype > -1 Then
                            TempIndex = Me.game.Data.LocObj(loctype).Type
                            If Me.game.Data.LocTypeObj(TempIndex).IsAirfield = False Then
                                i12 = 1
                            Else

                                ' Ownership is read from the hex where the location itself is
                                ' placed.
                                If Me.game.Data.MapObj(Me.game.Data.LocObj(loctype).Map).HexObj(Me.game.Data.LocObj(loctype).X, Me.game.Data.LocObj(loctype).Y).Regime <> byregnr Then
                                    i10 = 0
                                    If Me.game.Data.MapObj(Me.game.Data.LocObj(loctype).Map).HexObj(Me.game.Data.LocObj(loctype).X, Me.game.Data.LocObj(loctype).Y).Regime > -1 Then
                                        If Me.game.Data.RegimeObj(Me.game.Data.MapObj(Me.game.Data.LocObj(loctype).Map).HexObj(Me.game.Data.LocObj(loctype).X, Me.game.Data.LocObj(loctype).Y).Regime).RegimeRel(byregnr) = 2 Then
                                            i10 = 1
                                        End If
                                    End If
                                    If i10 = 0 Then i12 = 1
                                End If
                            End If
                        Else
                            i12 = 1
                        End If

                        If i12 = 1 Then
                            back.coord(i11).onmap = False
                            Me.game.EditObj.TempValue(back.coord(i11).map).Value(back.coord(i11).x, back.coord(i11).y) = 9999
                        End If

                    Next
                End If

            End If
        End If

        Return back

    End Function

    ''' <summary>
    ''' Decides whether a subformation of the given type, people and movetype may be added to unit
    ''' unr. The RuleVar(331) = 1 mode checks the type against the unit's first subformation, while
    ''' the other mode allows merging into a matching entry or a new entry up to a size limit.
    ''' </summary>
    Public Function CanAddTroops(ByVal unr As Integer, ByVal sftype As Integer, ByVal ppl As Integer, ByVal MoveType As Integer) As Boolean
        Dim i1 As Integer

        Dim i2, i3, i4 As Integer
        If Me.game.Data.RuleVar(331) = 1 Then


            If Me.game.Data.UnitObj(unr).SFCount > -1 Then
                ' In this mode only a unit whose first subformation already has this type may
                ' receive more, and only if the type is not unique. A unit with no subformations
                ' ends at the final Return False.
                If Me.game.Data.SFObj(Me.game.Data.UnitObj(unr).SFList(0)).Type = sftype Then

                    If Me.game.Data.SFTypeObj(sftype).Unique = True Then
                        Return False

                    Else
                        Return True
                    End If


                Else
                    Return False
                End If

            End If

        Else
            ' HQ units always accept troops in this mode.
            If Me.game.Data.UnitObj(unr).IsHQ = True Then Return True

            i2 = -1

            ' The loop searches for an entry matching type, people and movetype. SFCount -1 means
            ' an empty unit, so the loop is skipped.
            For i3 = 0 To Me.game.Data.UnitObj(unr).SFCount
                i4 = Me.game.Data.UnitObj(unr).SFList(i3)

                If Me.game.Data.SFObj(i4).Type = sftype And Me.game.Data.SFObj(i4).People = ppl And Me.game.Data.SFObj(i4).MoveType = MoveType Then
                    i2 = i4
                End If

            Next

            If i2 > -1 Then
                If Me.game.Data.SFTypeObj(sftype).Unique = False Then


                    Return True
                Else
                    ' A matching unique type may still be added as a separate entry, but only
                    ' while SFCount, the last index, is below 7, that is, while the unit holds at
                    ' most seven entries.
                    If Me.game.Data.UnitObj(unr).SFCount < 7 Then

                        Return True
                    Else
                        Return False
                    End If
                End If

            Else
                ' Without a match, a new entry needs the same room. An empty unit (SFCount -1)
                ' always qualifies.
                If Me.game.Data.UnitObj(unr).SFCount < 7 Then
                    Return True
                Else
                    Return False
                End If
            End If

        End If

        Return False
    End Function


End Class
