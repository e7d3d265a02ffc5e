' Works out whether two regimes count as together and how many action points a unit would spend to
' step onto a target hex. MoveApCostPreview first runs refusal checks, then prices each
' subformation by landscape, road, river, penalties, zone of control and fuel. It then lets
' subformations with carry capacity carry heavier or slower ones and reports the slowest resulting
' cost. IsAlliedOrSelf is called from the cost function's port check, and both read game.Data,
' while the cost function also writes its refusal reason to game.EditObj.ApTempString.
Partial Public Class HandyFunctionsclass
    ''' <summary>
    ''' In normal mode the answer is true only when reg1's RegimeRel toward reg2 is 2. In recon mode
    ''' an UberRegime link either way, or a shared UberRegime, also counts.
    ''' </summary>
    Public Function IsAlliedOrSelf(ByVal reg1 As Integer, ByVal reg2 As Integer, Optional ByVal ForReconPurpose As Boolean = False) As Boolean
        'same as IsAllied, but returns true if the regimes are the same
        If reg1 = -1 Or reg2 = -1 Then Return False
        ' Like the -1 test, this runs before the equality test, so two arguments of -1 or -2 never
        ' count as the same regime.
        If reg1 = -2 Or reg2 = -2 Then Return False
        If reg1 = reg2 Then Return True

        If ForReconPurpose = False Then
            ' Only reg1's view of reg2 is read, so swapping the arguments can change the answer.
            If game.Data.RegimeObj(reg1).RegimeRel(reg2) = 2 Then Return True
        Else
            If game.Data.RegimeObj(reg1).UberRegime = reg2 Then Return True
            If game.Data.RegimeObj(reg2).UberRegime = reg1 Then Return True
            ' The > -1 guard keeps two regimes that both have UberRegime -1 from matching each
            ' other.
            If game.Data.RegimeObj(reg1).UberRegime = game.Data.RegimeObj(reg2).UberRegime And game.Data.RegimeObj(reg1).UberRegime > -1 Then Return True
            ' In recon mode the plain RegimeRel value of 2 only counts when RuleVar(328) is 1.
            If game.Data.RuleVar(328) = 1 Then
                If game.Data.RegimeObj(reg1).RegimeRel(reg2) = 2 Then Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns a Coordinate whose x is the AP cost, with 9999 on every refusal path, and whose y is
    ''' set to 1 when any priced subformation runs short of fuel. OnlyEngineer 0 prices all
    ''' subformations, 1 only those with EP above 0, and 2 only those with EP below 1.
    ''' </summary>
    Public Function MoveApCostPreview(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal attack As Boolean = False, Optional ByVal predictaironly As Boolean = False, Optional ByVal IgnoreBridges As Boolean = False, Optional ByVal ismove As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal NoAPPenalty As Boolean = False, Optional ByVal IsTransfer As Boolean = False, Optional ByVal Frontlineonly As Boolean = False, Optional ByVal GoThroughEnemy As Integer = -1, Optional ByVal PreviousAPspent As Integer = 0, Optional ByVal OnlyEngineer As Integer = 0) As Coordinate
        ' Per-subformation work arrays indexed by SFNr: sbir holds cost, sbc spare carry capacity,
        ' sbam weight, sbcarried weight already carried, strand the cost of the slowest carrier
        ' used, and ailocking marks ones no carrier could take. Slot SFCount+1 is the extra HQ
        ' baggage slot.
        Dim sbir() As Integer = New Integer(250) {}
        Dim sbc() As Integer = New Integer(250) {}
        ' Fuel already claimed per regime slot index, so each subformation's fuel check also
        ' counts what earlier ones and the previous APs used up.
        Dim carryer3(499) As Integer
        Dim ailocking() As Integer = New Integer(250) {}
        Dim sbam() As Integer = New Integer(250) {}
        Dim sbcarried() As Integer = New Integer(250) {}
        Dim strand() As Integer = New Integer(250) {}
        Dim SFNr, SFNr2, SFPos, SFType, regnr As Integer
        Dim hextype, direction, baggage, locking As Integer
        Dim unbridged As Boolean
        ' y stays 0 unless a fuel shortfall is found further down.
        MoveApCostPreview.y = 0
        ' Pre-claims fuel for APs already spent. For example, with PreviousAPspent 20, FuelForMove
        ' 3 and Qty 4, Int(20*3/10)=6 is at least 3, so 6*4=24 is added to carryer3 for that slot.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For SFNr = 0 To game.Data.UnitObj(unr).SFCount
                SFPos = game.Data.UnitObj(unr).SFList(SFNr)
                SFType = game.Data.SFObj(SFPos).Type
                If game.Data.SFTypeObj(SFType).FuelForMove > 0 Then
                    If game.Data.SFTypeObj(SFType).FuelRegimeVar > -1 And PreviousAPspent > 0 Then
                        Dim CostPerUnit As Integer = Int(PreviousAPspent * game.Data.SFTypeObj(SFType).FuelForMove / 10)
                        If game.Data.SFTypeObj(SFType).FuelForMove > CostPerUnit Then CostPerUnit = game.Data.SFTypeObj(SFType).FuelForMove
                        CostPerUnit = CostPerUnit * game.Data.SFObj(SFPos).Qty
                        carryer3(game.Data.SFTypeObj(SFType).FuelRegimeVar) = carryer3(game.Data.SFTypeObj(SFType).FuelRegimeVar) + CostPerUnit
                    End If
                End If
            Next
        End If
        Dim sbscostiehv As Integer = 0
        ' Cleared so a reason from an earlier call is not shown; refusal paths below write their
        ' own text.
        game.EditObj.ApTempString = ""
        ' A missing target is refused before any map lookup that would need valid coordinates.
        If x2 = -1 Or y2 = -1 Then
            MoveApCostPreview.x = 9999
            Return MoveApCostPreview
        End If

        ' With UseAI 0, a unit without subformations stepping onto a non-sea hex of its own regime
        ' costs 0 when that regime is AI-controlled.
        If game.Data.UseAI = 0 Then
            If game.Data.UnitObj(unr).SFCount = -1 And Not game.Data.LandscapeTypeObj(game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType).IsSea = True Then 'HQ
                If game.Data.MapObj(map2).HexObj(x2, y2).Regime = game.Data.UnitObj(unr).Regime Then
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI = True Then
                        MoveApCostPreview.x = 0
                        Return MoveApCostPreview
                    End If
                End If
            End If
        End If

        ' HQs are refused sea hexes unless only air is being predicted.
        If predictaironly = False Then
            If game.Data.LandscapeTypeObj(game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType).IsSea = True And game.Data.UnitObj(unr).IsHQ = True Then
                game.EditObj.ApTempString = "HQs can never move into a sea hex."
                MoveApCostPreview.x = 9999
                Return MoveApCostPreview
            End If
        End If
        ' A unit with navy subformations may not step from a land port hex straight to another
        ' land port hex.
        If HasUnitNavySF(unr) = True Then
            If IsHexPort(x1, y1, map1) = True And Not game.Data.LandscapeTypeObj(game.Data.MapObj(map1).HexObj(x1, y1).LandscapeType).IsSea = True Then
                If IsHexPort(x2, y2, map2) = True And Not game.Data.LandscapeTypeObj(game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType).IsSea = True Then
                    game.EditObj.ApTempString = "Naval troops cannot go from harbour to harbour."
                    MoveApCostPreview.x = 9999
                    Return MoveApCostPreview
                End If
            End If
        End If
        ' The target hex's regime must pass IsHostileOrSelf, otherwise the step is refused without
        ' a reason text.
        If IsHostileOrSelf(game.Data.UnitObj(unr).Regime, game.Data.MapObj(map2).HexObj(x2, y2).Regime) = False Then
            MoveApCostPreview.x = 9999
            Return MoveApCostPreview
        End If

        ' Each subformation is priced on its own; the slowest one, after carrying, becomes the
        ' unit's cost.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For SFNr = 0 To game.Data.UnitObj(unr).SFCount
                SFPos = game.Data.UnitObj(unr).SFList(SFNr)
                SFType = game.Data.SFObj(SFPos).Type

                Dim movetype As Integer = game.Data.SFTypeObj(SFType).MoveType
                ' A MoveType set on the subformation itself overrides its type's default when it
                ' is above -1.
                If game.Data.SFObj(SFPos).MoveType > -1 Then movetype = game.Data.SFObj(SFPos).MoveType
                Dim Theater As Integer = game.Data.SFTypeObj(SFType).Theater
                hextype = game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType
                Dim newhextype As Integer = game.Data.MapObj(map1).HexObj(x1, y1).LandscapeType
                Dim hexregime As Integer = game.Data.MapObj(map2).HexObj(x2, y2).Regime
                ' direction is below 0 when HexFacing gives 0 or less, and the road, river and
                ' zone of control steps are then skipped.
                direction = game.HandyFunctionsObj.HexFacing(x2, y2, map2, x1, y1, map1) - 1
                ' Subformations filtered out here keep 0 in every work array, so they never raise
                ' the result.
                If OnlyEngineer = 0 Or (OnlyEngineer = 1 And game.Data.SFTypeObj(SFType).EP > 0) Or (OnlyEngineer = 2 And game.Data.SFTypeObj(SFType).EP < 1) Then

                    ' On an AI regime's turn with UseAI at most 1, a step without a usable
                    ' direction is refused.
                    If direction < 0 And game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.UseAI <= 1 Then
                        MoveApCostPreview.x = 9999
                        Return MoveApCostPreview
                    End If

                    Dim cost As Integer = game.Data.LandscapeTypeObj(hextype).MoveCost(movetype)
                    ' Refused when the target hex of the regime whose turn it is already has more
                    ' than 14 units, unless only air is being predicted.
                    If game.Data.MapObj(map2).HexObj(x2, y2).UnitCounter > 14 And game.Data.MapObj(map2).HexObj(x2, y2).Regime = game.Data.Turn And predictaironly = False Then
                        MoveApCostPreview.x = 9999
                        Return MoveApCostPreview
                    End If

                    ' With Frontlineonly, BackBench subformations are skipped and add nothing to
                    ' the cost.
                    If Frontlineonly = False Or (Frontlineonly = True And game.Data.SFTypeObj(SFType).BackBench = False) Then
                        ' The three scalings run in this order, each truncated. For example, cost
                        ' 10 with penalty 150 gives 15, MoveRedux 20 gives Int(15*0.8)=12, and
                        ' AIHelpMove 25 gives 9.
                        cost = Int(cost * (game.Data.MoveTypePenalty(movetype) / 100))
                        If game.Data.SFTypeObj(SFType).MoveRedux <> 0 Then
                            cost = Int(cost * ((100 - game.Data.SFTypeObj(SFType).MoveRedux) / 100))
                        End If
                        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
                            cost = Int(cost * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100))
                        End If
                        ' Applies only when the unit's regime does not currently see the target
                        ' hex.
                        If game.Data.MapObj(map2).HexObj(x2, y2).SeeNow(game.Data.UnitObj(unr).Regime) = 0 Then
                            ' For these order types, when RuleVar(100) is 1, only orders 14, 15
                            ' and 19 are refused, and only if this regime has no recorded
                            ' landscape there; orders 33 and 1 pass. Otherwise all of them are
                            ' refused.
                            If game.EditObj.OrderType = 33 Or game.EditObj.OrderType = 14 Or game.EditObj.OrderType = 15 Or game.EditObj.OrderType = 19 Or (game.EditObj.OrderType = 1 And game.Data.SFTypeObj(SFType).Theater = 2) Then
                                If game.Data.RuleVar(100) = 1 Then
                                    If game.EditObj.OrderType = 15 Or game.EditObj.OrderType = 19 Or game.EditObj.OrderType = 14 Then
                                        If game.Data.MapObj(map2).HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime) = -1 Then
                                            game.EditObj.ApTempString = "Is shrouded by darkness."
                                            MoveApCostPreview.x = 9999
                                            Return MoveApCostPreview
                                        End If
                                    End If
                                Else
                                    game.EditObj.ApTempString = "Is shrouded by darkness."
                                    MoveApCostPreview.x = 9999
                                    Return MoveApCostPreview
                                End If
                            Else
                                ' For other orders an unseen hex is refused unless the last
                                ' landscape this regime recorded there is sea.
                                Dim freeassigncheck As Integer = 1
                                If game.Data.MapObj(map2).HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime) > -1 Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(map2).HexObj(x2, y2).LastLT(game.Data.UnitObj(unr).Regime)).IsSea = True Then freeassigncheck = 0
                                End If
                                If freeassigncheck = 1 Then
                                    game.EditObj.ApTempString = "Is shrouded by darkness."
                                    MoveApCostPreview.x = 9999
                                    Return MoveApCostPreview
                                End If
                            End If
                        End If
                        ' Roads, rivers, the AP and battle penalties and the zone of control apply
                        ' only to Theater 0 subformations.
                        If Theater = 0 Then
                            If direction > -1 Then
                                ' A road in the step's direction replaces the landscape cost with
                                ' the road's MoveCostOverrule, which then gets the same three
                                ' scalings.
                                If game.Data.MapObj(map2).HexObj(x2, y2).RoadType(direction) > -1 Then
                                    Dim roadtype As Integer = game.Data.MapObj(map2).HexObj(x2, y2).RoadType(direction)
                                    cost = game.Data.RoadTypeObj(roadtype).MoveCostOverrule(movetype)
                                    cost = Int(cost * (game.Data.MoveTypePenalty(movetype) / 100))
                                    If game.Data.SFTypeObj(SFType).MoveRedux <> 0 Then
                                        cost = Int(cost * ((100 - game.Data.SFTypeObj(SFType).MoveRedux) / 100))
                                    End If
                                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
                                        cost = Int(cost * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100))
                                    End If

                                Else
                                    ' EngineerTest prices a roadless step as if road type
                                    ' RuleVar(32) were there, without the movetype penalty
                                    ' percent.
                                    If EngineerTest = True Then
                                        cost = Int(game.Data.RoadTypeObj(game.Data.RuleVar(32)).MoveCostOverrule(movetype))
                                        If game.Data.SFTypeObj(SFType).MoveRedux <> 0 Then
                                            cost = Int(cost * ((100 - game.Data.SFTypeObj(SFType).MoveRedux) / 100))
                                        End If
                                        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
                                            cost = Int(cost * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100))
                                        End If
                                    End If
                                End If
                                ' An unbridged river adds its MovePenalty after the scalings, so
                                ' it is never reduced. It also sets unbridged, which later stops
                                ' subformations costing over 100 from being picked to be carried.
                                If IgnoreBridges = False Then
                                    If game.Data.MapObj(map2).HexObj(x2, y2).RiverType(direction) > -1 Then
                                        Dim rivertype As Integer = game.Data.MapObj(map2).HexObj(x2, y2).RiverType(direction)
                                        If game.Data.MapObj(map2).HexObj(x2, y2).Bridge(direction) = False Then
                                            If EngineerTest = False Then
                                                cost = cost + game.Data.RiverTypeObj(rivertype).MovePenalty(movetype)
                                                unbridged = True ' not bridged
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Both penalties for the unit's regime are added unscaled; NoAPPenalty
                            ' skips them.
                            If NoAPPenalty = False Then cost = cost + game.Data.MapObj(map2).HexObj(x2, y2).APPenalty(game.Data.UnitObj(unr).Regime)
                            If NoAPPenalty = False Then cost = cost + game.Data.MapObj(map2).HexObj(x2, y2).BattlePenalty(game.Data.UnitObj(unr).Regime)

                            ' For each hostile regime with ZOCPts in the hex, visible enemies in
                            ' or around it add RuleVar(323), or twice that across a river. Only
                            ' the highest value over all regimes is added, not the sum.
                            If direction > -1 Then
                                Dim highestzoc As Integer = 0
                                Dim zoc As Integer
                                For regnr = 0 To game.Data.RegimeCounter
                                    zoc = 0
                                    If IsHostileNotSelf(game.Data.UnitObj(unr).Regime, regnr) = True Then
                                        If game.Data.MapObj(map2).HexObj(x2, y2).ZOCPts(regnr) > 0 Then
                                            If VisibleEnemyUnitsInOrAroundHEx(x2, y2, map2, game.Data.UnitObj(unr).Regime, False, False, False) = True Then
                                                zoc = zoc + game.Data.RuleVar(323)
                                                If game.Data.MapObj(map2).HexObj(x2, y2).RiverType(direction) > -1 Then zoc = zoc + game.Data.RuleVar(323)
                                            End If
                                        End If
                                    End If
                                    If zoc > highestzoc Then highestzoc = zoc
                                Next
                                cost = cost + highestzoc
                            End If

                        End If
                        Dim HexLoc As Integer = game.Data.MapObj(map2).HexObj(x2, y2).Location

                        Dim HasCarrierNavy As Boolean = game.HandyFunctionsObj.HasUnitNavySF(unr)
                        ' A navy unit's subformations get 9999 on land, but the port check that
                        ' follows may restore a normal cost.
                        If HasCarrierNavy = True And game.Data.LandscapeTypeObj(hextype).IsSea = False And predictaironly = False Then
                            game.EditObj.ApTempString = "Navy cannot move out of Sea."
                            cost = 9999
                        End If
                        ' A port hex held by an allied or own regime, or an attack, recomputes the
                        ' cost from landscape with the scalings. This discards the road, river,
                        ' penalty and zone of control amounts added above and clears the navy
                        ' message.
                        If HexLoc > -1 And HasCarrierNavy = True And predictaironly = False Then
                            Dim loctype As Integer = game.Data.LocObj(HexLoc).Type
                            If game.Data.LocTypeObj(loctype).IsPort = True Then
                                If IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, hexregime, False) = True Or attack = True Then
                                    cost = game.Data.LandscapeTypeObj(hextype).MoveCost(movetype)
                                    cost = Int(cost * (game.Data.MoveTypePenalty(movetype) / 100))
                                    If game.Data.SFTypeObj(SFType).MoveRedux <> 0 Then
                                        cost = Int(cost * ((100 - game.Data.SFTypeObj(SFType).MoveRedux) / 100))
                                    End If
                                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
                                        cost = Int(cost * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100))
                                    End If
                                    game.EditObj.ApTempString = ""
                                End If
                            End If
                        End If
                        ' Entering another regime's hex, including one with regime -1, without
                        ' RegimeRel 2 toward it blocks land hexes when RuleVar(307) exceeds the
                        ' unit's absolute power points.
                        If game.Data.MapObj(map2).HexObj(x2, y2).Regime <> game.Data.UnitObj(unr).Regime Then
                            Dim enableenter As Integer = 0
                            If game.Data.MapObj(map2).HexObj(x2, y2).Regime > -1 Then
                                If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeRel(game.Data.MapObj(map2).HexObj(x2, y2).Regime) = 2 Then enableenter = 1
                            End If
                            If enableenter = 0 And game.Data.RuleVar(307) > game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) Then
                                If predictaironly = False Then
                                    If Not game.Data.LandscapeTypeObj(hextype).IsSea = True Then
                                        cost = 9999
                                    End If
                                End If
                            End If
                        End If

                        ' Without attack, visible enemies block the step when GoThroughEnemy is
                        ' -1. Otherwise they block it only when the hex's land strength exceeds
                        ' GoThroughEnemy.
                        If VisibleEnemyUnitsInHex(x2, y2, map2, game.Data.UnitObj(unr).Regime, False, False, False) = True And attack = False Then
                            If GoThroughEnemy = -1 Then
                                cost = 9999
                                game.EditObj.ApTempString = "Visible enemy units in hex."
                            Else
                                If game.AIObj.GetHexForceLandStrength(x2, y2, map2, False, -1, -1) > GoThroughEnemy Then
                                    cost = 9999
                                    game.EditObj.ApTempString = "Enemy Strength in hex to high."
                                End If
                            End If
                        End If
                        ' Entering the unit's free combat hex returns 0 at once, skipping any
                        ' remaining subformations and the carry step.
                        If game.Data.UnitObj(unr).FreeCombatX = x2 And game.Data.UnitObj(unr).FreeCombatY = y2 And game.Data.UnitObj(unr).FreeCombatMap = map2 Then
                            cost = 0
                            MoveApCostPreview.x = 0
                            Return MoveApCostPreview
                        End If

                        ' Air subformations in a unit with navy cost nothing when the carrier air
                        ' capacity covers the difference between the two GetUnitNonSeaWeight
                        ' results.
                        If game.Data.SFTypeObj(SFType).Theater = 2 And HasUnitNavySF(unr) = True And predictaironly = False Then
                            Dim airspace As Integer = game.HandyFunctionsObj.GetAirCarryCapPts(unr)
                            Dim airneed As Integer = game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, True) - game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, False)
                            If airspace >= airneed Then cost = 0
                        End If
                        ' Halving for transfer and for move stack, so both give a quarter: 10
                        ' becomes 5, then Int(5/2)=2.
                        If Theater = 2 Then
                            If IsTransfer = True Then cost = Int(cost / 2)
                        End If
                        If Theater = 2 And ismove = True Then
                            cost = Int(cost / 2)
                        End If
                        ' When only air is predicted, land and sea subformations are zeroed so
                        ' only Theater 2 sets the result.
                        If Theater < 2 And predictaironly = True Then cost = 0 'for very cheap cost move
                        ' The fuel need is the larger of FuelForMove and Int(cost*FuelForMove/10),
                        ' times Qty. For example, cost 12, FuelForMove 5 and Qty 3 need 18; with a
                        ' stock of 30 and 15 already claimed, 30 < 33, so the cost is multiplied
                        ' by OutOfFuelMove and y is set to 1.
                        If game.Data.SFTypeObj(SFType).FuelForMove > 0 Then
                            If game.Data.SFTypeObj(SFType).FuelRegimeVar > -1 Then
                                Dim CostPerUnit As Integer = Int(cost * game.Data.SFTypeObj(SFType).FuelForMove / 10)
                                If game.Data.SFTypeObj(SFType).FuelForMove > CostPerUnit Then CostPerUnit = game.Data.SFTypeObj(SFType).FuelForMove
                                CostPerUnit = CostPerUnit * game.Data.SFObj(SFPos).Qty
                                If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(SFType).FuelRegimeVar) >= CostPerUnit + carryer3(game.Data.SFTypeObj(SFType).FuelRegimeVar) Then
                                    'fine to go
                                Else
                                    cost = cost * game.Data.SFTypeObj(SFType).OutOfFuelMove
                                    MoveApCostPreview.y = 1
                                End If
                                ' The claim is recorded even when short, so later subformations of
                                ' the same fuel slot see it too.
                                carryer3(game.Data.SFTypeObj(SFType).FuelRegimeVar) = carryer3(game.Data.SFTypeObj(SFType).FuelRegimeVar) + CostPerUnit
                            End If
                        End If
                        ' This running maximum is the answer only when predicting air; otherwise
                        ' it is recomputed after carrying.
                        If cost > sbscostiehv Then sbscostiehv = cost
                        sbir(SFNr) = cost
                        ' Weight and carry capacity both scale with Qty, so the carry step works
                        ' in total weight.
                        sbam(SFNr) = game.Data.SFTypeObj(SFType).Weight * game.Data.SFObj(SFPos).Qty
                        sbc(SFNr) = game.Data.SFTypeObj(SFType).CarryCap * game.Data.SFObj(SFPos).Qty

                    End If
                End If
            Next
            ' An HQ's excess weight becomes a baggage entry in slot SFCount+1, priced with move
            ' type RuleVar(41) by landscape, road, unbridged river and APPenalty. It gets no
            ' scaling and no zone of control, and it has no carry capacity of its own.
            If predictaironly = False Then
                If game.Data.UnitObj(unr).IsHQ = True Then
                    baggage = GetUnitExcessWeight(unr)
                    If baggage > 0 Then
                        sbir(game.Data.UnitObj(unr).SFCount + 1) = game.Data.LandscapeTypeObj(hextype).MoveCost(game.Data.RuleVar(41))
                        If direction > -1 Then
                        If game.Data.MapObj(map2).HexObj(x2, y2).RoadType(direction) > -1 Then
                            Dim roadtype As Integer = game.Data.MapObj(map2).HexObj(x2, y2).RoadType(direction)
                            sbir(game.Data.UnitObj(unr).SFCount + 1) = game.Data.RoadTypeObj(roadtype).MoveCostOverrule(game.Data.RuleVar(41))
                        End If
                        If game.Data.MapObj(map2).HexObj(x2, y2).RiverType(direction) > -1 Then
                            Dim rivertype As Integer = game.Data.MapObj(map2).HexObj(x2, y2).RiverType(direction)
                            If game.Data.MapObj(map2).HexObj(x2, y2).Bridge(direction) = False Then
                                sbir(game.Data.UnitObj(unr).SFCount + 1) = sbir(game.Data.UnitObj(unr).SFCount + 1) + game.Data.RiverTypeObj(rivertype).MovePenalty(game.Data.RuleVar(41))
                            End If
                        End If
                        End If
                        sbir(game.Data.UnitObj(unr).SFCount + 1) = sbir(game.Data.UnitObj(unr).SFCount + 1) + game.Data.MapObj(map2).HexObj(x2, y2).APPenalty(game.Data.UnitObj(unr).Regime)

                        sbam(game.Data.UnitObj(unr).SFCount + 1) = baggage
                        sbc(game.Data.UnitObj(unr).SFCount + 1) = 0
                    End If
                End If
            Else
                ' With baggage at 0, the baggage slot is never considered when only air is
                ' predicted.
                baggage = 0
            End If
            If predictaironly = False Then
                Dim cnt As Boolean
                ' The loop repeats passes until one moves no weight. In each step the slowest
                ' unlocked subformation or baggage that is not fully carried is paired with the
                ' cheapest subformation that has spare capacity and may carry it.
                Do
                    cnt = False
                    For SFNr = 0 To game.Data.UnitObj(unr).SFCount
                        Dim highestsf As Integer = -1
                        Dim highestap As Integer = 0
                        For SFNr2 = 0 To game.Data.UnitObj(unr).SFCount
                            SFPos = game.Data.UnitObj(unr).SFList(SFNr2)
                            SFType = game.Data.SFObj(SFPos).Type
                            If OnlyEngineer = 0 Or (OnlyEngineer = 1 And game.Data.SFTypeObj(SFType).EP > 0) Or (OnlyEngineer = 2 And game.Data.SFTypeObj(SFType).EP < 1) Then
                                ' The strict > means subformations costing 0 are never picked.
                                ' After an unbridged crossing, those costing over 100 are not
                                ' picked either.
                                If sbir(SFNr2) > highestap And Not (unbridged = True And sbir(SFNr2) > 100) Then
                                    If sbcarried(SFNr2) < sbam(SFNr2) Then
                                        If ailocking(SFNr2) = 0 Then
                                            highestap = sbir(SFNr2)
                                            highestsf = SFNr2
                                            locking = game.Data.SFObj(SFPos).Type
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        If baggage > 0 Then
                            SFNr2 = game.Data.UnitObj(unr).SFCount + 1
                            ' The baggage replaces the pick only when it is strictly slower, and
                            ' locking -1 lets any carrier with capacity take it.
                            If sbir(SFNr2) > highestap Then
                                If sbcarried(SFNr2) < sbam(SFNr2) Then
                                    If ailocking(SFNr2) = 0 Then
                                        highestap = sbir(SFNr2)
                                        highestsf = SFNr2
                                        locking = -1
                                    End If
                                End If
                            End If
                        End If

                        If highestsf > -1 Then
                            Dim bestcarry As Integer = -1
                            Dim fewestap As Integer = 9999
                            For SFNr2 = 0 To game.Data.UnitObj(unr).SFCount
                                SFPos = game.Data.UnitObj(unr).SFList(SFNr2)
                                SFType = game.Data.SFObj(SFPos).Type
                                If OnlyEngineer = 0 Or (OnlyEngineer = 1 And game.Data.SFTypeObj(SFType).EP > 0) Or (OnlyEngineer = 2 And game.Data.SFTypeObj(SFType).EP < 1) Then
                                    If sbir(SFNr2) < fewestap Then
                                        If sbc(SFNr2) > 0 Then
                                            If locking > -1 Then
                                                ' For a subformation, the carrier must be accepted
                                                ' by CanBeCarriedBy with the carried type in the
                                                ' first argument.
                                                If CanBeCarriedBy(locking, game.Data.SFObj(SFPos).Type) = True Then
                                                    fewestap = sbir(SFNr2)
                                                    bestcarry = SFNr2
                                                End If
                                            Else
                                                fewestap = sbir(SFNr2)
                                                bestcarry = SFNr2
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            If bestcarry > -1 Then
                                cnt = True
                                ' The transfer is the smaller of remaining weight and spare
                                ' capacity. For example, weight 40 with 10 carried and 25 spare
                                ' moves 25, leaving 5 still to carry.
                                Dim amounttransfered As Integer = sbam(highestsf) - sbcarried(highestsf)
                                Dim saver2 As Integer
                                If sbc(bestcarry) > amounttransfered Then
                                    saver2 = amounttransfered
                                Else
                                    saver2 = sbc(bestcarry)
                                End If
                                sbcarried(highestsf) = sbcarried(highestsf) + saver2
                                sbc(bestcarry) = sbc(bestcarry) - saver2
                                ' strand keeps the slowest carrier used for this entry; once fully
                                ' carried, the entry takes that cost instead of its own.
                                If sbir(bestcarry) > strand(highestsf) Then strand(highestsf) = sbir(bestcarry)
                            Else
                                ' Locking stops this entry being picked again, so each step either
                                ' moves weight or locks an entry and the loop ends.
                                ailocking(highestsf) = 1 'no carrier can be found
                            End If
                        End If
                    Next
                Loop Until cnt = False
                ' The result is the highest cost over all entries, using the carrier cost for
                ' fully carried ones. For example, infantry at 12 fully carried by trucks at 6
                ' counts as 6, so the unit costs 6.
                sbscostiehv = 0
                Dim newhighest As Integer
                For SFNr = 0 To game.Data.UnitObj(unr).SFCount + 1
                    newhighest = 0
                    newhighest = sbir(SFNr)
                    ' An entry with weight 0, such as a filtered-out slot, counts as fully carried
                    ' and uses its strand value of 0.
                    If sbcarried(SFNr) >= sbam(SFNr) Then newhighest = strand(SFNr)
                    If newhighest > sbscostiehv Then sbscostiehv = newhighest
                Next
                If baggage > 0 Then
                    SFNr = game.Data.UnitObj(unr).SFCount + 1
                    newhighest = 0
                    newhighest = sbir(SFNr)
                    If sbcarried(SFNr) >= sbam(SFNr) Then newhighest = strand(SFNr)
                    If newhighest > sbscostiehv Then sbscostiehv = newhighest
                End If
                MoveApCostPreview.x = sbscostiehv
                Return MoveApCostPreview
            Else
                MoveApCostPreview.x = sbscostiehv
                Return MoveApCostPreview
            End If
        Else
            ' A unit with no subformations that missed the earlier AI shortcut cannot move.
            MoveApCostPreview.x = 9999
            Return MoveApCostPreview
        End If


    End Function

End Class
