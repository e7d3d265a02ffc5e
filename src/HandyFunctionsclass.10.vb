' Works out how many action points a unit pays to enter a hex, and which subformation limits a
' unit's movement speed once others have carried what they can. MoveApCostPreview3 builds a cost
' from landscape, road, river, penalty, zone-of-control and enemy terms, then applies overrides.
' It uses 9999 as the refused value and leaves the reason text in game.EditObj.ApTempString.
' GetLowestSpeed and GetLowestSpeedOnRoad run the same loading simulation over parallel
' per-subformation arrays and differ mainly in the base cost each subformation starts from. Both
' use GetUnitExcessWeight for an HQ's extra load and CanBeCarriedBy to pair carriers with loads.
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Returns the AP cost for unit unr to step from (x1,y1,map1) into (x2,y2,map2), or 9999 when
    ''' the step is refused. Early checks return at once, but later steps can still replace a 9999
    ''' with another value (the port rule, a free-combat hex, predictaironly), so the order of the
    ''' blocks matters. ApTempString is cleared first so a reason left by an earlier call is not
    ''' shown.
    ''' </summary>
    Public Function MoveApCostPreview3(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal attack As Boolean = False, Optional ByVal predictaironly As Boolean = False, Optional ByVal IgnoreBridges As Boolean = False, Optional ByVal ismove As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal NoAPPenalty As Boolean = False, Optional ByVal IsTransfer As Boolean = False, Optional ByVal Frontlineonly As Boolean = False, Optional ByVal GoThroughEnemy As Integer = -1, Optional ByVal ExtraForEnemyHex As Integer = 0, Optional ByVal TempUnitsMatrix As MapMatrix2Boolean = Nothing, Optional ByVal EnemyIsXAP As Integer = 9999) As Integer
        Dim hxct As Integer = 0
        Dim movetypenr As Integer
        Dim LocNr As Integer
        game.EditObj.ApTempString = ""

        If x2 = 13 And y2 = 44 Then
            x1 = x1
        End If

        ' Hexes flagged in the optional matrix are treated as taken and refused before any other
        ' rule.
        If Not IsNothing(TempUnitsMatrix) Then
            If TempUnitsMatrix.Value(x2, y2) = True Then
                Return 9999
            End If
        End If

        ' A unit with no subformations entering a land hex owned by its own AI-run regime costs
        ' nothing.
        If game.Data.UnitObj(unr).SFCount = -1 And game.Data.LandscapeTypeObj(game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType).IsSea = False Then
            If game.Data.MapObj(map2).HexObj(x2, y2).Regime = game.Data.UnitObj(unr).Regime Then
                If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI = True Then
                    Return 0
                End If
            End If
        End If
        If game.HandyFunctionsObj.RegimeXUnitsInHex(x2, y2, map2, game.Data.UnitObj(unr).Regime) = True Then

        End If
        'units that cant enter sea
        If predictaironly = False Then
            If game.Data.LandscapeTypeObj(game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType).IsSea = True And game.Data.UnitObj(unr).IsHQ = True Then
                game.EditObj.ApTempString = "HQs can never move into a sea hex."
                Return 9999
            End If
        End If

        'ports naval forces cannot go from harbour to harbour
        If HasUnitNavySF(unr) = True Then
            ' The refusal needs both the source and the destination to be port land hexes; a sea
            ' hex at either end passes.
            If IsHexPort(x1, y1, map1) = True And game.Data.LandscapeTypeObj(game.Data.MapObj(map1).HexObj(x1, y1).LandscapeType).IsSea = False Then
                If IsHexPort(x2, y2, map2) = True And game.Data.LandscapeTypeObj(game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType).IsSea = False Then
                    game.EditObj.ApTempString = "Naval troops cannot go from harbour to harbour."
                    Return 9999
                End If
            End If
        End If


        ' Stepping into a hex whose owner is neither the unit's own regime nor hostile to it, as
        ' judged by IsHostileOrSelf, is refused.
        If IsHostileOrSelf(game.Data.UnitObj(unr).Regime, game.Data.MapObj(map2).HexObj(x2, y2).Regime) = False Then
            Return 9999
        End If

        ' hxct is the move type used for road costs, and movetypenr the one used for landscape and
        ' river costs. A temp type of -2 falls back to the move type in RuleVar(41), and the
        ' subformation type index becomes 0 so the MoveRedux lookups below still read a valid
        ' entry.
        Dim Roadmvtypnr As Integer = game.Data.UnitObj(unr).TempTypeRoad

        If Roadmvtypnr = -2 Then
            roadmvtypnr = 0
            hxct = CInt(game.Data.RuleVar(41))
        Else
            hxct = game.Data.SFTypeObj(game.Data.UnitObj(unr).TempTypeRoad).MoveType
        End If

        Dim mvtypnr As Integer = game.Data.UnitObj(unr).TempType

        If mvtypnr = -2 Then
            mvtypnr = 0
            movetypenr = CInt(game.Data.RuleVar(41))
        Else
            movetypenr = game.Data.SFTypeObj(game.Data.UnitObj(unr).TempType).MoveType
        End If

        Dim u12 As Integer = game.Data.UnitObj(unr).TempTheater

        Dim b4 As Integer = game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType
        Dim b5 As Integer = game.Data.MapObj(map1).HexObj(x1, y1).LandscapeType

        Dim y12 As Integer = game.Data.MapObj(map2).HexObj(x2, y2).Regime

        ' HexFacing's result minus one indexes the target hex's RoadType, RiverType and Bridge
        ' arrays. When it is negative, every edge-based term below is skipped, and on an AI turn
        ' with UseAI at 1 or less the step is refused outright.
        Dim Direct As Integer = game.HandyFunctionsObj.HexFacing(x2, y2, map2, x1, y1, map1) - 1

        If Direct < 0 And game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.UseAI <= 1 Then

            Return 9999

        End If

        ' On the owning regime's turn, an own hex whose UnitCounter is above 14 is refused, unless
        ' only an air prediction is wanted.
        If game.Data.MapObj(map2).HexObj(x2, y2).UnitCounter > 14 And game.Data.MapObj(map2).HexObj(x2, y2).Regime = game.Data.Turn And predictaironly = False Then
            Return 9999
        End If

        ' Base cost is the landscape cost for the move type, scaled by MoveTypePenalty as a
        ' percentage, then cut by the type's MoveRedux and the regime's AIHelpMove percentages,
        ' each step truncated with Int. Example: cost 20 with penalty 150 gives 30, and MoveRedux
        ' 10 gives Int(30*0.9)=27.
        Dim R10 As Integer = game.Data.LandscapeTypeObj(b4).MoveCost(movetypenr)

        R10 = CInt(Int(R10 * (game.Data.MoveTypePenalty(movetypenr) / 100.0)))

        If game.Data.SFTypeObj(mvtypnr).MoveRedux <> 0 Then R10 = CInt(Int(R10 * ((100 - game.Data.SFTypeObj(mvtypnr).MoveRedux) / 100)))

        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
            R10 = CInt(Int(R10 * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100)))
        End If

        ' This handles a hex the unit's regime does not see now. For order types 33, 15 and 19, or
        ' 1 with a theater-2 type, the step is refused. With RuleVar(100)=1, however, only orders
        ' 15 and 19 are refused, and only where the regime has no last-seen landscape (LastLT =
        ' -1). Any other order is refused unless the last-seen landscape was sea.
        If game.Data.MapObj(map2).HexObj(x2, y2).SeeNow(game.Data.UnitObj(unr).Regime) = 0 Then

            If game.EditObj.OrderType = 33 Or game.EditObj.OrderType = 15 Or game.EditObj.OrderType = 19 Or (game.EditObj.OrderType = 1 And game.Data.SFTypeObj(mvtypnr).Theater = 2) Then
                If game.Data.RuleVar(100) = 1 Then
                    If game.EditObj.OrderType = 15 Or game.EditObj.OrderType = 19 Then
                        If game.Data.MapObj(map2).HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime) = -1 Then
                            game.EditObj.ApTempString = "Is shrouded by darkness."
                            Return 9999
                        End If
                    End If
                Else
                    game.EditObj.ApTempString = "Is shrouded by darkness."
                    Return 9999
                End If

            Else
                Dim ltok As Integer = 1
                If game.Data.MapObj(map2).HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime) > -1 Then
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(map2).HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime)).IsSea = True Then
                        ltok = 0
                    End If
                End If
                If ltok = 1 Then
                    game.EditObj.ApTempString = "Is shrouded by darkness."
                    Return 9999
                End If

            End If
        End If


        ' Road, river, penalty, zone-of-control and enemy-hex terms apply only when TempTheater is
        ' 0; other theaters keep just the scaled landscape cost.
        If u12 = 0 Then

            If Direct > -1 Then

                Dim R12 As Integer


                ' A road on the entry edge replaces the landscape cost rather than adding to it,
                ' using the road move type hxct, and the same three percentage scalings are
                ' applied again to the road value.
                If game.Data.MapObj(map2).HexObj(x2, y2).RoadType(Direct) > -1 Then
                    R12 = game.Data.MapObj(map2).HexObj(x2, y2).RoadType(Direct)
                    R10 = game.Data.RoadTypeObj(R12).MoveCostOverrule(hxct)
                    R10 = CInt(Int(R10 * (game.Data.MoveTypePenalty(hxct) / 100.0)))
                    If game.Data.SFTypeObj(mvtypnr).MoveRedux <> 0 Then R10 = CInt(Int(R10 * ((100 - game.Data.SFTypeObj(mvtypnr).MoveRedux) / 100)))
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
                        R10 = CInt(Int(R10 * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100)))
                    End If
                Else

                    ' With no road, an engineer test prices the step as if a road of type
                    ' RuleVar(32) were there, at 1.5 times its overrule cost. MoveRedux and
                    ' AIHelpMove are applied, but MoveTypePenalty is not.
                    If EngineerTest = True Then
                        R10 = CInt(Int(game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).MoveCostOverrule(hxct) * 1.5))
                        If game.Data.SFTypeObj(mvtypnr).MoveRedux <> 0 Then R10 = CInt(Int(R10 * ((100 - game.Data.SFTypeObj(mvtypnr).MoveRedux) / 100)))
                        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
                            R10 = CInt(Int(R10 * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100)))
                        End If
                    End If
                End If

                Dim river As Boolean

                ' An unbridged river on the entry edge adds the river's penalty for the landscape
                ' move type, or a flat 20 during an engineer test; IgnoreBridges leaves the river
                ' term out entirely.
                If IgnoreBridges = False Then
                    If game.Data.MapObj(map2).HexObj(x2, y2).RiverType(Direct) > -1 Then
                        R12 = game.Data.MapObj(map2).HexObj(x2, y2).RiverType(Direct)
                        If game.Data.MapObj(map2).HexObj(x2, y2).Bridge(Direct) = False Then

                            If EngineerTest = False Then

                                R10 = R10 + (game.Data.RiverTypeObj(R12).MovePenalty(movetypenr))
                                river = True
                            Else
                                R10 = R10 + 20
                            End If

                        End If
                    End If
                End If
            End If

            ' The hex's per-regime AP and battle penalties are both added unless NoAPPenalty is
            ' set.
            If NoAPPenalty = False Then
                R10 = R10 + game.Data.MapObj(map2).HexObj(x2, y2).APPenalty(game.Data.UnitObj(unr).Regime)
            End If


            If NoAPPenalty = False Then
                R10 = R10 + game.Data.MapObj(map2).HexObj(x2, y2).BattlePenalty(game.Data.UnitObj(unr).Regime)
            End If

            ' When the cost is asked for a regime whose turn it is not, a hex it does not own adds
            ' RuleVar(4), and RuleVar(4) again if the hex holds any unit (UnitCounter above -1).
            If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                If game.Data.MapObj(map2).HexObj(x2, y2).Regime <> game.Data.UnitObj(unr).Regime Then
                    R10 = R10 + game.Data.RuleVar(4)
                    If game.Data.MapObj(map2).HexObj(x2, y2).UnitCounter > -1 Then
                        R10 = R10 + game.Data.RuleVar(4)
                    End If
                End If
            End If

            ' Zone of control takes the largest value over hostile regimes, not their sum. Each
            ' hostile regime with ZOC points in the hex counts RuleVar(323), doubled when the
            ' entry edge has a river. Example with RuleVar(323)=5: two hostile regimes with ZOC on
            ' a river edge still add only 10.
            If Direct > -1 Then
                Dim zocfound As Integer = 0
                For p1 As Integer = 0 To game.Data.RegimeCounter
                    Dim iszoc As Integer = 0
                    If IsHostileNotSelf(game.Data.UnitObj(unr).Regime, p1) = True Then
                        If game.Data.MapObj(map2).HexObj(x2, y2).ZOCPts(p1) > 0 Then
                            iszoc = CInt(iszoc + game.Data.RuleVar(323))

                            If game.Data.MapObj(map2).HexObj(x2, y2).RiverType(Direct) > -1 Then
                                iszoc = CInt(iszoc + game.Data.RuleVar(323))
                            End If
                        End If
                    End If
                    If zocfound < iszoc Then zocfound = iszoc
                Next
                R10 = R10 + zocfound
            End If

            ' This caller-supplied surcharge applies to any hex not owned by the unit's regime.
            If ExtraForEnemyHex > 0 And game.Data.MapObj(map2).HexObj(x2, y2).Regime <> game.Data.UnitObj(unr).Regime Then
                R10 = R10 + ExtraForEnemyHex
            End If

        End If

        LocNr = game.Data.MapObj(map2).HexObj(x2, y2).Location

        Dim navyunit As Boolean = game.HandyFunctionsObj.HasUnitNavySF(unr)

        ' A naval unit entering a non-sea hex is refused, except for air-only predictions.
        If navyunit = True And game.Data.LandscapeTypeObj(b4).IsSea = False And predictaironly = False Then
            game.EditObj.ApTempString = "Navy cannot move out of Sea."
            R10 = 9999
        End If

        ' A port owned by an allied or own regime, or any port when attacking, lifts the naval
        ' refusal and resets the cost to the scaled landscape cost. That reset also drops every
        ' road, river, penalty and zone-of-control term added above.
        If LocNr > -1 And navyunit = True And predictaironly = False Then

            Dim LocType As Integer = game.Data.LocObj(LocNr).Type

            If game.Data.LocTypeObj(LocType).IsPort = True Then
                If IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, y12, False) = True Or attack = True Then
                    R10 = game.Data.LandscapeTypeObj(b4).MoveCost(movetypenr)
                    R10 = CInt(Int(R10 * (game.Data.MoveTypePenalty(movetypenr) / 100.0)))
                    If game.Data.SFTypeObj(mvtypnr).MoveRedux <> 0 Then R10 = CInt(Int(R10 * ((100 - game.Data.SFTypeObj(mvtypnr).MoveRedux) / 100)))
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
                        R10 = CInt(Int(R10 * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100)))
                    End If
                    game.EditObj.ApTempString = ""
                End If

            End If

        End If

        If game.Data.MapObj(map2).HexObj(x2, y2).Regime <> game.Data.UnitObj(unr).Regime Then

            ' Entering a land hex not owned by the unit's regime is refused when the unit's
            ' absolute power points are below RuleVar(307).
            If game.Data.RuleVar(307) > game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) Then
                If game.Data.LandscapeTypeObj(b4).IsSea = False Then
                    R10 = 9999
                End If
            End If

        End If

        ' Visible enemy units affect only non-attack moves. With GoThroughEnemy at -1, the hex
        ' costs EnemyIsXAP extra, or is refused when EnemyIsXAP is left at 9999. Otherwise the
        ' step is refused only when enemy land strength there exceeds GoThroughEnemy.
        If VisibleEnemyUnitsInHex(x2, y2, map2, game.Data.UnitObj(unr).Regime, True, False, False) = True And attack = False Then
            If GoThroughEnemy = -1 Then

                'First extra AP
                If EnemyIsXAP < 9999 Then
                    R10 = R10 + EnemyIsXAP
                Else
                    r10 = 9999
                End If
                game.EditObj.ApTempString = "Visible enemy units in hex."
            Else
                If game.AIObj.GetHexForceLandStrength(x2, y2, False, False, -1, -1) > GoThroughEnemy Then
                    r10 = 9999
                    game.EditObj.ApTempString = "Enemy Strength in hex to high."
                End If
            End If
        End If

        ' The unit's free-combat hex costs 0, whatever was decided above.
        If game.Data.UnitObj(unr).FreeCombatX = x2 And game.Data.UnitObj(unr).FreeCombatY = y2 And game.Data.UnitObj(unr).FreeCombatMap = map2 Then
            R10 = 0
            Return 0
        End If

        ' For a theater-2 type in a unit with naval subformations, the cost drops to 0 when the
        ' air carry capacity covers the difference between the two GetUnitNonSeaWeight results.
        If game.Data.SFTypeObj(mvtypnr).Theater = 2 And HasUnitNavySF(unr) = True And predictaironly = False Then

            Dim fmn As Integer = game.HandyFunctionsObj.GetAirCarryCapPts(unr)
            Dim movsea As Integer = game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, True) - game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, False)

            If fmn >= movsea Then
                R10 = 0
            End If

        End If


        ' Theater-2 units pay half for a transfer and half again for a move, so with both flags
        ' set 30 becomes 15 and then Int(7.5)=7.
        If u12 = 2 Then
            If IsTransfer = True Then
                R10 = CInt(Int(R10 / 2))
            End If
        End If
        If u12 = 2 And ismove = True Then
            R10 = CInt(Int(R10 / 2))
        End If

        ' An air-only prediction sets the cost to 0 for theaters 0 and 1, even a cost that was
        ' 9999.
        If u12 < 2 Then
            If predictaironly Then
                R10 = 0
            End If
        End If


        Return (R10)


    End Function

    ''' <summary>
    ''' Returns the subformation type that limits the unit's road speed after a loading simulation.
    ''' It returns -2 when an HQ's excess load is the limit, and -1 when the unit has no
    ''' subformations or none is picked. Each subformation costs road type 0's overrule value for
    ''' its move type (its own MoveType when set, else its type's); a higher cost means a slower
    ''' mover.
    ''' </summary>
    Function GetLowestSpeedOnRoad(ByVal unr As Integer, ByVal curtyp As Integer) As Integer
        Dim mvtypnr1 As Integer
        Dim saktbf As Integer
        Dim trid As Integer
        Dim bestload, besttyp As Integer
        Dim sakt, ideinh, bestspeed, bestval, bestvalt, zux, ct As Integer

        If game.Data.UnitObj(unr).SFCount = -1 Then
            GetLowestSpeedOnRoad = -1
            Exit Function
        End If
        ' These are parallel arrays by SFList position, plus one extra slot for an HQ's excess
        ' load. ussp holds the cost, ussv the total weight, ussa the spare carry capacity and ussw
        ' the weight already carried. ussqw is set to 1 when no carrier can be found, and ussqz
        ' holds the highest cost among carriers used.
        Dim ussp(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussv(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussa(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussw(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussqw(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussqz(game.Data.UnitObj(unr).SFCount + 1) As Integer
        ' With no road types there is no road cost to read, and the function exits with its
        ' default return value of 0.
        If game.Data.RoadTypeCounter = -1 Then
            MsgBox("Error - No Road Types defined")
            Exit Function
        End If
        If game.Data.UnitObj(unr).IsHQ = True Then
            unr = unr
        End If
        For ct = 0 To game.Data.UnitObj(unr).SFCount
            trid = game.Data.UnitObj(unr).SFList(ct)
            sakt = game.Data.SFObj(trid).Type
            mvtypnr1 = game.Data.SFTypeObj(game.Data.SFObj(trid).Type).MoveType
            If game.Data.SFObj(trid).MoveType > -1 Then mvtypnr1 = game.Data.SFObj(trid).MoveType
            ussp(ct) = game.Data.RoadTypeObj(0).MoveCostOverrule(mvtypnr1)
            ussv(ct) = game.Data.SFTypeObj(sakt).Weight * game.Data.SFObj(trid).Qty
            ussa(ct) = game.Data.SFTypeObj(sakt).CarryCap * game.Data.SFObj(trid).Qty
        Next

        ' An HQ's excess weight goes into the extra slot with cost 9999 and no capacity, so it is
        ' always the first load picked. For a non-HQ unit bestload stays 0 and the slot is
        ' ignored.
        If game.Data.UnitObj(unr).IsHQ = True Then
            bestload = GetUnitExcessWeight(unr)
            If bestload > 0 Then
                ussp(game.Data.UnitObj(unr).SFCount + 1) = 9999
                ussv(game.Data.UnitObj(unr).SFCount + 1) = bestload
                ussa(game.Data.UnitObj(unr).SFCount + 1) = 0
            End If
        End If

        Dim gefu As Boolean

        ' Each pass makes SFCount+1 picks. A pick takes the slowest entry that still has uncarried
        ' weight and no flag, then the fastest entry with spare capacity that CanBeCarriedBy
        ' accepts (any for the excess slot), and moves min(uncarried weight, spare capacity) onto
        ' it. The loop ends after a pass with no transfer. Example: A has cost 20, weight 10 and
        ' no capacity; B has cost 10, weight 5 and capacity 15. B takes all 10 of A, then finds no
        ' carrier for itself and is flagged.
        Do
            gefu = False
            For lk As Integer = 0 To game.Data.UnitObj(unr).SFCount
                ideinh = -1
                bestspeed = 0
                For ct = 0 To game.Data.UnitObj(unr).SFCount
                    trid = game.Data.UnitObj(unr).SFList(ct)
                    If ussp(ct) > bestspeed Then
                        If ussw(ct) < ussv(ct) Then
                            If ussqw(ct) = 0 Then
                                bestspeed = ussp(ct)
                                ideinh = ct
                                besttyp = game.Data.SFObj(trid).Type
                            End If
                        End If

                    End If

                Next
                If bestload > 0 Then
                    ct = game.Data.UnitObj(unr).SFCount + 1
                    If ussp(ct) > bestspeed Then
                        If ussw(ct) < ussv(ct) Then
                            If ussqw(ct) = 0 Then
                                bestspeed = ussp(ct)
                                ideinh = ct
                                besttyp = -1
                            End If
                        End If

                    End If


                End If

                If ideinh > -1 Then
                    bestval = 9999
                    bestvalt = -1
                    For ct = 0 To game.Data.UnitObj(unr).SFCount
                        trid = game.Data.UnitObj(unr).SFList(ct)

                        If ussp(ct) < bestval Then
                            If ussa(ct) > 0 Then

                                If besttyp > -1 Then
                                    If CanBeCarriedBy(besttyp, game.Data.SFObj(trid).Type) = True Then
                                        bestval = ussp(ct)
                                        bestvalt = ct
                                    End If

                                Else
                                    bestval = ussp(ct)
                                    bestvalt = ct
                                End If

                            End If

                        End If

                    Next
                    ' An entry left without a carrier is flagged so later picks skip it. ussqz
                    ' keeps the slowest carrier used, since the load moves no faster than that
                    ' carrier.
                    If bestvalt > -1 Then

                        gefu = True
                        saktbf = ussv(ideinh) - ussw(ideinh)
                        If ussa(bestvalt) > saktbf Then
                            zux = saktbf
                        Else
                            zux = ussa(bestvalt)
                        End If
                        ussw(ideinh) += zux
                        ussa(bestvalt) -= zux
                        If ussp(bestvalt) > ussqz(ideinh) Then
                            ussqz(ideinh) = ussp(bestvalt)
                        End If

                    Else
                        ussqw(ideinh) = 1
                    End If
                End If


            Next
        Loop Until gefu = False
        ' The final pick takes the highest cost. A fully carried subformation drops out (-1) when
        ' its slowest carrier is faster than itself; otherwise it keeps its own cost. Among
        ' entries not fully carried, a tie goes to the current type curtyp. In the example A drops
        ' out and B's 10 wins, so B's type is returned.
        bestspeed = 0
        ideinh = -1
        For ct = 0 To game.Data.UnitObj(unr).SFCount
            zux = 0
            zux = ussp(ct)
            If ussw(ct) >= ussv(ct) Then
                If ussqz(ct) < ussp(ct) Then
                    zux = -1
                End If
                If zux > bestspeed Then
                    bestspeed = zux
                    ideinh = ct
                End If
            Else
                If zux > bestspeed Then
                    bestspeed = zux
                    ideinh = ct
                End If
                If zux = bestspeed Then
                    If curtyp = game.Data.SFObj(game.Data.UnitObj(unr).SFList(ct)).Type Then
                        bestspeed = zux
                        ideinh = ct
                    End If
                End If
            End If
        Next
        ' The excess load counts at its slowest carrier's cost when fully loaded, else at 9999. It
        ' gives -2 only when that cost is strictly higher than the best subformation's.
        If bestload > 0 Then
            ct = game.Data.UnitObj(unr).SFCount + 1
            zux = 0
            zux = ussp(ct)
            If ussw(ct) >= ussv(ct) Then zux = ussqz(ct)
            If zux > bestspeed Then
                bestspeed = zux
                ideinh = -2
            End If

        End If

        If ideinh > -1 Then
            GetLowestSpeedOnRoad = game.Data.SFObj(game.Data.UnitObj(unr).SFList(ideinh)).Type
        Else
            GetLowestSpeedOnRoad = ideinh
        End If

    End Function


    ''' <summary>
    ''' Runs the same loading simulation as GetLowestSpeedOnRoad, but each subformation starts from
    ''' the move cost of landscape type RuleVar(38). Road type 0 is used instead only when that cost
    ''' is 999 or more and road types exist. With returnsfnr, the SFList entry is returned instead
    ''' of its type.
    ''' </summary>
    Function GetLowestSpeed(ByVal unr As Integer, ByVal curtyp As Integer, Optional ByVal returnsfnr As Boolean = False) As Integer
        Dim mvtypnr1 As Integer
        Dim saktbf As Integer
        Dim trid As Integer
        Dim bestload, bestloadval, besttyp As Integer
        Dim sakt, ideinh, bestspeed, bestval, bestvalt, zux, ct As Integer

        If game.Data.UnitObj(unr).SFCount = -1 Then
            Return -1
        End If
        Dim ussp(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussv(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussa(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussw(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussqw(game.Data.UnitObj(unr).SFCount + 1) As Integer
        Dim ussqz(game.Data.UnitObj(unr).SFCount + 1) As Integer
        If game.Data.UnitObj(unr).IsHQ = True Then
            unr = unr
        End If
        For ct = 0 To game.Data.UnitObj(unr).SFCount
            trid = game.Data.UnitObj(unr).SFList(ct)
            sakt = game.Data.SFObj(trid).Type
            mvtypnr1 = game.Data.SFTypeObj(game.Data.SFObj(trid).Type).MoveType
            If game.Data.SFObj(trid).MoveType > -1 Then mvtypnr1 = game.Data.SFObj(trid).MoveType
            ussp(ct) = game.Data.LandscapeTypeObj(CInt(game.Data.RuleVar(38))).MoveCost(mvtypnr1)
            If ussp(ct) >= 999 And game.Data.RoadTypeCounter > -1 Then
                ussp(ct) = game.Data.RoadTypeObj(0).MoveCostOverrule(mvtypnr1)
            End If
            ussv(ct) = game.Data.SFTypeObj(sakt).Weight * game.Data.SFObj(trid).Qty
            ussa(ct) = game.Data.SFTypeObj(sakt).CarryCap * game.Data.SFObj(trid).Qty
        Next

        If game.Data.UnitObj(unr).IsHQ = True Then
            bestload = GetUnitExcessWeight(unr)
            If bestload > 0 Then
                ussp(game.Data.UnitObj(unr).SFCount + 1) = 9999
                ussv(game.Data.UnitObj(unr).SFCount + 1) = bestload
                ussa(game.Data.UnitObj(unr).SFCount + 1) = 0
            End If
        End If

        Dim gefu As Boolean

        Do
            gefu = False
            For lk As Integer = 0 To game.Data.UnitObj(unr).SFCount
                ideinh = -1
                bestspeed = 0
                For ct = 0 To game.Data.UnitObj(unr).SFCount
                    trid = game.Data.UnitObj(unr).SFList(ct)
                    If ussp(ct) > bestspeed Then
                        If ussw(ct) < ussv(ct) Then
                            If ussqw(ct) = 0 Then
                                bestspeed = ussp(ct)
                                bestloadval = ussv(ct)
                                ideinh = ct
                                besttyp = game.Data.SFObj(trid).Type
                            End If
                        End If

                    End If

                Next
                If bestload > 0 Then
                    ct = game.Data.UnitObj(unr).SFCount + 1
                    If ussp(ct) > bestspeed Then
                        If ussw(ct) < ussv(ct) Then
                            If ussqw(ct) = 0 Then
                                bestspeed = ussp(ct)
                                ideinh = ct
                                besttyp = -1
                            End If
                        End If

                    End If


                End If

                If ideinh > -1 Then
                    bestval = 9999
                    bestvalt = -1
                    For ct = 0 To game.Data.UnitObj(unr).SFCount
                        trid = game.Data.UnitObj(unr).SFList(ct)

                        If ussp(ct) < bestval Then
                            If ussa(ct) > 0 Then

                                If besttyp > -1 Then
                                    If CanBeCarriedBy(besttyp, game.Data.SFObj(trid).Type) = True Then
                                        bestval = ussp(ct)
                                        bestvalt = ct
                                    End If

                                Else
                                    bestval = ussp(ct)
                                    bestvalt = ct
                                End If

                            End If

                        End If

                    Next
                    If bestvalt > -1 Then

                        gefu = True
                        saktbf = ussv(ideinh) - ussw(ideinh)
                        If ussa(bestvalt) > saktbf Then
                            zux = saktbf
                        Else
                            zux = ussa(bestvalt)
                        End If
                        ussw(ideinh) += zux
                        ussa(bestvalt) -= zux
                        If ussp(bestvalt) > ussqz(ideinh) Then
                            ussqz(ideinh) = ussp(bestvalt)
                        End If

                    Else
                        ussqw(ideinh) = 1
                    End If
                End If


            Next
        Loop Until gefu = False
        bestspeed = 0
        ideinh = -1
        For ct = 0 To game.Data.UnitObj(unr).SFCount
            zux = 0
            zux = ussp(ct)
            If ussw(ct) >= ussv(ct) Then
                If ussqz(ct) < ussp(ct) Then
                    zux = -1
                End If
                If zux > bestspeed Then
                    bestspeed = zux
                    ideinh = ct
                End If
            Else
                If zux > bestspeed Then
                    bestspeed = zux
                    ideinh = ct
                End If
                If zux = bestspeed Then
                    If curtyp = game.Data.SFObj(game.Data.UnitObj(unr).SFList(ct)).Type Then
                        bestspeed = zux
                        ideinh = ct
                    End If
                End If
            End If
        Next
        If bestload > 0 Then
            ct = game.Data.UnitObj(unr).SFCount + 1
            zux = 0
            zux = ussp(ct)
            If ussw(ct) >= ussv(ct) Then zux = ussqz(ct)
            ' Unlike the road version, the excess load also wins when the best subformation's cost
            ' is exactly 9999.
            If zux > bestspeed Or bestspeed = 9999 Then
                bestspeed = zux
                ideinh = -2
            End If

        End If

        If ideinh > -1 Then
            If returnsfnr = True Then Return game.Data.UnitObj(unr).SFList(ideinh)
            Return game.Data.SFObj(game.Data.UnitObj(unr).SFList(ideinh)).Type

        Else
            Return ideinh
        End If

    End Function

    ''' <summary>
    ''' Returns the weight a unit carries beyond its own subformations. Supply above the summed
    ''' SupplyCarry capacity is multiplied by RuleVar(33) and truncated. Each passenger then adds
    ''' its own weight plus its own excess weight, found recursively. Example: capacity 100, supply
    ''' 150 and RuleVar(33)=2 give 100 before passengers.
    ''' </summary>
    Function GetUnitExcessWeight(ByVal unr As Integer)

        Dim carricap As Integer = 0
        Dim carriweight As Integer
        Dim passweight As Integer
        Dim curtrp, acsf, pastoggw As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For sfc As Integer = 0 To game.Data.UnitObj(unr).SFCount
                curtrp = game.Data.UnitObj(unr).SFList(sfc)
                acsf = game.Data.SFObj(curtrp).Type
                carricap = carricap + (game.Data.SFTypeObj(acsf).SupplyCarry * game.Data.SFObj(curtrp).Qty)
            Next
        End If

        If carricap < game.Data.UnitObj(unr).Supply Then
            carriweight = CInt(Int(game.Data.RuleVar(33) * (game.Data.UnitObj(unr).Supply - carricap)))
        End If

        If game.Data.UnitObj(unr).PassengerCounter > -1 Then
            For pcl As Integer = 0 To game.Data.UnitObj(unr).PassengerCounter
                pastoggw = game.Data.UnitObj(unr).PassengerList(pcl)
                passweight += GetUnitWeight(pastoggw, False) + GetUnitExcessWeight(pastoggw)
            Next
        End If

        GetUnitExcessWeight = carriweight + passweight

    End Function

    ''' <summary>
    ''' Tells whether one item of type typ can be carried by one of type bytyp. A type never carries
    ''' itself, and a single item heavier than the carrier's CarryCap fails (Qty is not used here).
    ''' A type with theater above 0 cannot ride on a theater 0 or theater 2 carrier. Each check only
    ''' ever sets False, so any failed check decides the result.
    ''' </summary>
    Function CanBeCarriedBy(ByVal typ As Integer, ByVal bytyp As Integer) As Boolean
        If typ = bytyp Then
            Return False
        End If

        CanBeCarriedBy = True

        Dim prader As Integer = game.Data.SFTypeObj(typ).Theater
        Dim caber As Integer = game.Data.SFTypeObj(bytyp).Theater

        Dim caliwei, carrwei As Integer

        caliwei = game.Data.SFTypeObj(typ).Weight
        carrwei = game.Data.SFTypeObj(bytyp).CarryCap
        If caliwei > carrwei Then
            CanBeCarriedBy = False

        End If

        If prader > 0 And caber = 0 Then
            CanBeCarriedBy = False
        End If

        If prader > 0 And caber = 2 Then
            CanBeCarriedBy = False
        End If

    End Function

End Class
