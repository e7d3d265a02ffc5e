' Runs one production pass for the regime whose turn it is and turns each owned location's four
' production slots into troops, supply, research points or regime slot amounts. A first pass over
' a ZOrder-sorted list of the regime's locations records, per entry, a blocked flag in Data1, the
' move-prediction distance from the location's HQ in Data2 and an anti-supply loss percentage in
' Data3. A second pass reads those values to scale estimated production, apply losses, place the
' result in the HQ, a carrier or the regime totals, charge regime slot costs and store leftover
' production points per slot. The distance is read from Game.EditObj.TempValue straight after
' MakeMovePrediction2, so those two calls must stay paired. After all locations are done, the
' event numbered by rule var 843 is fired when that rule var is positive.
Partial Public Class ProcessingClass

    Public Sub LocationProduction()
        Dim i As Integer
        Dim SpecLocNum As Integer
        Dim TypeNum As Integer
        Dim ItemNum As Integer
        Dim ItemNum2 As Integer
        Dim HQUnitNum As Integer
        Dim SFNum As Integer
        Dim SFNum2 As Integer
        Dim SFNum3 As Integer
        Dim SFQty As Integer
        Dim StaffPts As Integer
        Dim TotalGroupPP As Integer
        Dim PreviousStaffPts As Integer
        Dim TotalPowerPts As Integer
        Dim PointsOverStaff As Integer
        Dim OverStaffMultiplier As Single
        Dim Square As Integer
        Dim StaffPtsLeft As Integer
        Dim PointsToDeduct As Integer
        Dim j As Integer
        Dim HqPoP As Integer
        Dim MaxProductionPerTurn As Integer
        Dim TempInt As Integer
        Dim Consolidate As Integer
        Dim ConsPts As Single
        Dim TempReg As Integer
        Dim ProdQtyMultiplier As Single
        Dim BaseUC As Integer
        Dim MoveMod As Integer
        Dim TempLineX As Integer
        Dim TempProd As Integer
        Dim SupplyLost As Integer
        Dim CoordSet As CoordList
        Dim TempPeople As Integer
        Dim TempMT As Integer
        Dim TempMorale As Integer
        Dim TempVetStep As Integer
        Dim RegimeSlotsLeft As Boolean
        Dim ReverseWeights As Boolean
        Dim StaffCarrierNum As Integer
        Dim Landcarrier3 As Integer
        Dim Regime As Integer
        Dim SupplyMoveType As Integer
        Dim SupplyAPRange As Integer
        Dim SpecLocX As Integer
        Dim SpecLocY As Integer
        Dim SpecLocMap As Integer
        Dim FrontSpot As Integer
        Dim ResultPP As Integer
        Dim MaxPP As Integer
        Dim TempUnitQty As Integer
        Dim TempLost As Integer
        Dim TempLost3 As Integer
        Dim Increment As Integer
        Dim Cost As Integer
        Dim FirstTime As Integer
        Dim LastTotal As Integer
        Dim OldGroupPP As Integer
        Dim NewGroupPP As Integer
        Dim PPSetToZero As Integer
        Dim SF2Num As Integer
        Dim sf3num As Integer
        Dim ProdByLoc As New SimpleList
        Dim IsCapable As CanProduceItemResult
        'used when determining if the location can produce the item
        Dim HQCounter As Integer
        'tells which place in the production list that the loop is currently at
        Dim SFTypeWithHQ As Integer

        ' Defaults for the move prediction; the first pass sets both again for every HQ entry, and
        ' the second pass uses whatever values they hold by then.
        SupplyMoveType = Game.Data.RuleVar(99)
        SupplyAPRange = Game.Data.RuleVar(3)
        ProdByLoc = New SimpleList
        ' A LocCounter of -1 means there are no locations, so there is nothing to produce.
        If Game.Data.LocCounter = -1 Then Exit Sub
        ' A location is listed only when its hex belongs to the current turn's regime and either
        ' it has an HQ, rule var 332 is 1, or its type is NoHQ; owned locations that meet none of
        ' these produce nothing this turn.
        For SpecLocNum = 0 To Game.Data.LocCounter
            Regime = Game.Data.MapObj(Game.Data.LocObj(SpecLocNum).Map).HexObj(Game.Data.LocObj(SpecLocNum).X, Game.Data.LocObj(SpecLocNum).Y).Regime
            TypeNum = Game.Data.LocObj(SpecLocNum).Type
            If Regime = Game.Data.Turn And (Game.Data.LocObj(SpecLocNum).HQ > -1 Or Game.Data.RuleVar(332) = 1) Then
                ' ZOrder is the sort weight, and Data1 to Data3 start at 0, meaning not blocked,
                ' zero distance and no loss.
                ProdByLoc.Add(SpecLocNum, Game.Data.LocTypeObj(TypeNum).ZOrder, 0, 0, 0, 0, 0, True)
            ElseIf Regime = Game.Data.Turn And (Game.Data.LocTypeObj(Game.Data.LocObj(SpecLocNum).Type).NoHQ Or Game.Data.RuleVar(332) = 1) Then
                ProdByLoc.Add(SpecLocNum, Game.Data.LocTypeObj(TypeNum).ZOrder, 0, 0, 0, 0, 0, True)
            End If
        Next
        ' Reached when the regime owns no location that qualified above.
        If ProdByLoc.Counter = -1 Then Exit Sub
        ' Processing follows this order, and it matters because regime slot balances and research
        ' points change as each location is handled, so earlier locations see the balances first.
        ProdByLoc.Sort()
        For HQCounter = 0 To ProdByLoc.Counter
            SpecLocNum = ProdByLoc.Id(HQCounter)
            SpecLocX = Game.Data.LocObj(SpecLocNum).X
            SpecLocY = Game.Data.LocObj(SpecLocNum).Y
            SpecLocMap = Game.Data.LocObj(SpecLocNum).Map
            HQUnitNum = Game.Data.LocObj(SpecLocNum).HQ
            Regime = Game.Data.MapObj(Game.Data.LocObj(SpecLocNum).Map).HexObj(Game.Data.LocObj(SpecLocNum).X, Game.Data.LocObj(SpecLocNum).Y).Regime
            ' Only locations with an HQ whose type needs one get a reach check; NoHQ types and
            ' HQ-less entries admitted by rule var 332 are handled by the branches below.
            If HQUnitNum > -1 And Game.Data.LocTypeObj(Game.Data.LocObj(SpecLocNum).Type).NoHQ = False Then
                ' An HQ unit whose X is -1 cannot trace to the location, so the entry is marked
                ' blocked and the prediction is skipped.
                If Game.Data.UnitObj(HQUnitNum).X = -1 Then
                    ProdByLoc.Data1(HQCounter) = 1
                    GoTo CheckNextHQ
                End If
                SupplyMoveType = Game.Data.RuleVar(99)
                SupplyAPRange = Game.Data.RuleVar(3)
                ' For human players with RuleVar(312) = 1, SupplyAPRange is passed as 0 to the
                ' prediction.
                If Game.Data.RegimeObj(Game.Data.Turn).AI = False And Game.Data.RuleVar(312) = 1 Then SupplyAPRange = 0
                ' Predicts movement from the HQ's hex with a cap of 9999; the result used next is
                ' the value left in Game.EditObj.TempValue for the location's hex, not CoordSet.
                CoordSet = Game.HandyFunctionsObj.MakeMovePrediction2(Game.Data.Turn, SupplyMoveType, 99, SupplyAPRange, Game.Data.UnitObj(HQUnitNum).X, Game.Data.UnitObj(HQUnitNum).Y, Game.Data.UnitObj(HQUnitNum).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                ' A value under 9999 means the HQ reached the location; that value becomes the
                ' distance that later picks the production penalty, and GetAntiSupply gives the
                ' percentage of output lost on the way.
                If Game.EditObj.TempValue(SpecLocMap).Value(SpecLocX, SpecLocY) < 9999 Then
                    ProdByLoc.Data2(HQCounter) = Game.EditObj.TempValue(SpecLocMap).Value(SpecLocX, SpecLocY)
                    SupplyLost = Game.HandyFunctionsObj.GetAntiSupply(Game.Data.UnitObj(HQUnitNum).X, Game.Data.UnitObj(HQUnitNum).Y, Game.Data.UnitObj(HQUnitNum).Map, SpecLocX, SpecLocY, SpecLocMap)
                    ProdByLoc.Data3(HQCounter) = SupplyLost
                Else
                    ' An unreachable location is blocked, and a distance of 9999 also puts it past
                    ' every penalty threshold.
                    ProdByLoc.Data1(HQCounter) = 1
                    ProdByLoc.Data2(HQCounter) = 9999
                End If
            ElseIf Game.Data.LocTypeObj(Game.Data.LocObj(SpecLocNum).Type).NoHQ = True Then
                ' NoHQ locations count as adjacent with no loss, so they are never penalised for
                ' distance; HQ-less entries under rule var 332 keep the same zeros from Add.
                ProdByLoc.Data2(HQCounter) = 0
                ProdByLoc.Data3(HQCounter) = 0
            ElseIf Game.Data.RuleVar(332) = 1 Then
            Else
                ProdByLoc.Data1(HQCounter) = 1
            End If
CheckNextHQ:
        Next
        For HQCounter = 0 To ProdByLoc.Counter
            SpecLocNum = ProdByLoc.Id(HQCounter)
            SpecLocX = Game.Data.LocObj(SpecLocNum).X
            SpecLocY = Game.Data.LocObj(SpecLocNum).Y
            SpecLocMap = Game.Data.LocObj(SpecLocNum).Map
            HQUnitNum = Game.Data.LocObj(SpecLocNum).HQ
            If Game.Data.RegimeObj(Game.Data.Turn).AI = False And Game.Data.RuleVar(312) = 1 Then SupplyAPRange = 0
            TypeNum = Game.Data.LocObj(SpecLocNum).Type
            ' Runs the same prediction as the first pass from this location's HQ before its slots
            ' are handled; it is skipped where HQUnitNum may be -1, which is when rule var 332 is
            ' 1 or the type needs no HQ.
            If Game.Data.RuleVar(332) = 0 And Game.Data.LocTypeObj(TypeNum).NoHQ = False Then
                CoordSet = Game.HandyFunctionsObj.MakeMovePrediction2(Game.Data.Turn, SupplyMoveType, 99, SupplyAPRange, Game.Data.UnitObj(HQUnitNum).X, Game.Data.UnitObj(HQUnitNum).Y, Game.Data.UnitObj(HQUnitNum).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
            End If
            ' Each location has four production slots; a slot holding -1 is empty and is skipped,
            ' leaving its remainder untouched.
            For FrontSpot = 0 To 3
                TempProd = Game.Data.LocObj(SpecLocNum).Production(FrontSpot)
                If TempProd > -1 Then
                    If Game.Data.LocObj(SpecLocNum).Name = "Sydney" Then
                        Square = Square
                    End If
                    ' Past the first distance threshold (rule var 51) both estimates are requested
                    ' with the first flag False, otherwise with it True; ResultPP is the expected
                    ' output and MaxPP the full amount used for slot checks and the held-back
                    ' case.
                    If ProdByLoc.Data2(HQCounter) > Game.Data.RuleVar(51) Then
                        ResultPP = Int(Game.HandyFunctionsObj.GetEstimatedProduction(FrontSpot, SpecLocNum, False, False, False))
                        MaxPP = Int(Game.HandyFunctionsObj.GetEstimatedProduction(FrontSpot, SpecLocNum, False, False, True))
                    Else
                        ResultPP = Int(Game.HandyFunctionsObj.GetEstimatedProduction(FrontSpot, SpecLocNum, True, False, False))
                        MaxPP = Int(Game.HandyFunctionsObj.GetEstimatedProduction(FrontSpot, SpecLocNum, True, False, True))
                    End If
                    ' RegimeSlotsLeft is set True whenever production is held back, either because
                    ' CanProduceItem refuses the item (output then becomes 0) or because a regime
                    ' slot balance is too small, and it later switches the remainder calculation.
                    RegimeSlotsLeft = False
                    If TempProd > -1 Then
                        IsCapable = Game.HandyFunctionsObj.CanProduceItem(SpecLocNum, Game.Data.Turn, TempProd, -1, False, True)
                        If IsCapable.result = False Then
                            ResultPP = 0
                            RegimeSlotsLeft = True
                        End If
                    End If
                    ProdQtyMultiplier = 1
                    ' Distance penalties are tested from the largest threshold down so the first
                    ' match wins: past rule var 53 keeps 25%, past 52 keeps 50%, past 51 keeps
                    ' 75%. ResultPP is an Integer, so 6 at 25% gives 1.5, which rounds
                    ' half-to-even to 2.
                    If Game.Data.RuleVar(332) = 0 Then
                        If ProdByLoc.Data2(HQCounter) > Game.Data.RuleVar(53) Then
                            ResultPP = ResultPP * 0.25
                            ProdQtyMultiplier = 0.25
                        ElseIf ProdByLoc.Data2(HQCounter) > Game.Data.RuleVar(52) Then
                            ResultPP = ResultPP * 0.5
                            ProdQtyMultiplier = 0.5
                        ElseIf ProdByLoc.Data2(HQCounter) > Game.Data.RuleVar(51) Then
                            ResultPP = ResultPP * 0.75
                            ProdQtyMultiplier = 0.75
                        End If
                    End If
                    ' A blocked entry from the first pass produces nothing but still runs through
                    ' the remainder logic below.
                    If ProdByLoc.Data1(HQCounter) = 1 Then ResultPP = 0
                    TempUnitQty = ResultPP
                    ' Output is in production units, so quantity is scaled by the item's
                    ' Multiplier, e.g. ResultPP 3 with Multiplier 10 yields 30.
                    If TempUnitQty > 0 Then TempUnitQty = TempUnitQty * Game.Data.ItemTypeObj(TempProd).Multiplier
                    TempLost = 0
                    ' Up to five regime slot costs per item; an index of -1 means unused. The
                    ' check uses MaxPP rather than the actual quantity, so a location can be held
                    ' back even when its reduced output would fit.
                    For Increment = 0 To 4
                        If Game.Data.ItemTypeObj(TempProd).RegimeSlotsCost(Increment) > -1 Then
                            If Game.Data.RegimeObj(Game.Data.Turn).RegimeSlot(Game.Data.ItemTypeObj(TempProd).RegimeSlotsCost(Increment)) < MaxPP * Game.Data.ItemTypeObj(TempProd).RegimeSlotsCostQty(Increment) Then
                                RegimeSlotsLeft = True
                            End If
                        End If
                    Next
                    ' Anti-supply losses apply only to supply items and to troop types whose
                    ' Theater is not 1, and only when there is a loss percentage and a non-zero
                    ' quantity.
                    If ProdByLoc.Data3(HQCounter) > 0 And TempUnitQty <> 0 Then
                        If Game.Data.ItemTypeObj(TempProd).IsSFType > -1 Then
                            If Game.Data.SFTypeObj(Game.Data.ItemTypeObj(TempProd).IsSFType).Theater <> 1 Then
                                Cost = TempUnitQty
                                ' Flooring makes any fractional loss cost a whole unit: 30 units
                                ' at 15% gives Int(25.5) = 25, so 5 are lost.
                                TempUnitQty = Int(TempUnitQty * (1 - (ProdByLoc.Data3(HQCounter) / 100)))
                                If Cost = TempUnitQty Then
                                    ' When flooring removes nothing, one unit is still lost with
                                    ' probability equal to the loss percentage.
                                    If Rnd() < ProdByLoc.Data3(HQCounter) / 100 Then
                                        TempUnitQty -= 1
                                        TempLost = 1
                                    End If
                                End If
                                If Cost > TempUnitQty Then
                                    TempLost = Cost - TempUnitQty
                                    ' Lost units are tallied per item type for the regime and
                                    ' reported to SetAntiSupplyKills, either as a supply amount or
                                    ' as a troop type with a count.
                                    Game.Data.RegimeObj(Game.Data.Turn).SASProdLost(TempProd) += Cost - TempUnitQty
                                    If Game.Data.ItemTypeObj(TempProd).IsSupply Then
                                        Game.HandyFunctionsObj.SetAntiSupplyKills(Game.Data.UnitObj(HQUnitNum).X, Game.Data.UnitObj(HQUnitNum).Y, Game.Data.UnitObj(HQUnitNum).Map, SpecLocX, SpecLocY, SpecLocMap, Cost - TempUnitQty, 0, 0)
                                    End If
                                    If Game.Data.ItemTypeObj(TempProd).IsSFType > -1 Then
                                        Game.HandyFunctionsObj.SetAntiSupplyKills(Game.Data.UnitObj(HQUnitNum).X, Game.Data.UnitObj(HQUnitNum).Y, Game.Data.UnitObj(HQUnitNum).Map, SpecLocX, SpecLocY, SpecLocMap, 0, Game.Data.ItemTypeObj(TempProd).IsSFType, Cost - TempUnitQty)
                                    End If
                                    Cost = Cost
                                End If
                            End If
                        ElseIf Game.Data.ItemTypeObj(TempProd).IsSupply Then
                            ' Same loss rule as the troop branch above, applied to supply items.
                            Cost = TempUnitQty
                            TempUnitQty = Int(TempUnitQty * (1 - (ProdByLoc.Data3(HQCounter) / 100)))
                            If Cost = TempUnitQty Then
                                If Rnd() < ProdByLoc.Data3(HQCounter) / 100 Then
                                    TempUnitQty -= 1
                                    TempLost = 1
                                End If
                            End If
                            If Cost > TempUnitQty Then
                                TempLost = Cost - TempUnitQty
                                Game.Data.RegimeObj(Game.Data.Turn).SASProdLost(TempProd) += Cost - TempUnitQty
                                If Game.Data.ItemTypeObj(TempProd).IsSupply Then
                                    Game.HandyFunctionsObj.SetAntiSupplyKills(Game.Data.UnitObj(HQUnitNum).X, Game.Data.UnitObj(HQUnitNum).Y, Game.Data.UnitObj(HQUnitNum).Map, SpecLocX, SpecLocY, SpecLocMap, Cost - TempUnitQty, 0, 0)
                                End If
                                If Game.Data.ItemTypeObj(TempProd).IsSFType > -1 Then
                                    Game.HandyFunctionsObj.SetAntiSupplyKills(Game.Data.UnitObj(HQUnitNum).X, Game.Data.UnitObj(HQUnitNum).Y, Game.Data.UnitObj(HQUnitNum).Map, SpecLocX, SpecLocY, SpecLocMap, 0, Game.Data.ItemTypeObj(TempProd).IsSFType, Cost - TempUnitQty)
                                End If
                                Cost = Cost
                            End If
                        End If
                    End If
                    ' Only a positive quantity is delivered; zero or negative quantities skip
                    ' straight to the remainder update.
                    If TempUnitQty > 0 Then
                        FirstTime = 0
                        ' The veterancy step comes from the item's XpMod, clamped to the range 0
                        ' to rule var 81.
                        TempVetStep = 0 + Game.Data.ItemTypeObj(TempProd).XpMod
                        If TempVetStep < 0 Then TempVetStep = 0
                        If TempVetStep > Game.Data.RuleVar(81) Then TempVetStep = Game.Data.RuleVar(81)
                        ' People defaults to the location's people; a PeopleMod of 0 or more
                        ' overrides it, and -2 uses the regime's own people.
                        TempPeople = Game.Data.LocObj(SpecLocNum).People
                        If Game.Data.ItemTypeObj(TempProd).PeopleMod > -1 Then
                            TempPeople = Game.Data.ItemTypeObj(TempProd).PeopleMod
                        End If
                        If Game.Data.ItemTypeObj(TempProd).PeopleMod = -2 Then
                            TempPeople = Game.Data.RegimeObj(Game.Data.Turn).People
                        End If
                        ' Morale always comes from the location's people, indexed by the regime
                        ' people's group, even when TempPeople was overridden above.
                        TempMorale = Game.Data.PeopleObj(Game.Data.LocObj(SpecLocNum).People).BaseMorale(Game.Data.PeopleObj(Game.Data.RegimeObj(Game.Data.Turn).People).PeopleGroup)
                        TempMT = Game.Data.ItemTypeObj(TempProd).MoveTypeMod
                        If Game.Data.ItemTypeObj(TempProd).IsRegimeSlot > -1 Then
                            Game.Data.RegimeObj(Game.Data.Turn).RegimeSlot(Game.Data.ItemTypeObj(TempProd).IsRegimeSlot) += TempUnitQty
                            ' FirstTime makes sure the per-round SProd statistic is credited only
                            ' once per slot, even when an item is both a regime slot item and
                            ' another kind. Regime still holds the first pass's last value, which
                            ' matched Game.Data.Turn for every listed location.
                            If FirstTime = 0 Then
                                Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                FirstTime = 1
                            End If
                        End If
                        ' NoHQ locations deliver only research points and regime slot amounts;
                        ' supply and troop items there are not placed anywhere.
                        If Game.Data.LocTypeObj(TypeNum).NoHQ = True And Game.Data.ItemTypeObj(TempProd).IsResPt Then
                            Game.Data.RegimeObj(Game.Data.Turn).ResPts += TempUnitQty
                            If FirstTime = 0 Then
                                Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                FirstTime = 1
                            End If
                        End If
                        ' Each regime slot cost is charged on the delivered quantity, e.g. 30
                        ' units at cost 2 take 60 from that slot.
                        For Increment = 0 To 4
                            If Game.Data.ItemTypeObj(TempProd).RegimeSlotsCost(Increment) > -1 Then
                                Game.Data.RegimeObj(Game.Data.Turn).RegimeSlot(Game.Data.ItemTypeObj(TempProd).RegimeSlotsCost(Increment)) -= TempUnitQty * Game.Data.ItemTypeObj(TempProd).RegimeSlotsCostQty(Increment)
                            End If
                        Next
                        ' Supply goes straight into the HQ unit, and research points go into the
                        ' regime total.
                        If Game.Data.LocTypeObj(TypeNum).NoHQ = False Then
                            If Game.Data.ItemTypeObj(TempProd).IsSupply = True Then
                                Game.Data.UnitObj(HQUnitNum).Supply += TempUnitQty
                                Game.Data.UnitObj(HQUnitNum).SupplyIn += TempUnitQty
                                If FirstTime = 0 Then
                                    Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                    FirstTime = 1
                                End If
                            ElseIf Game.Data.ItemTypeObj(TempProd).IsResPt Then
                                Game.Data.RegimeObj(Game.Data.Turn).ResPts += TempUnitQty
                                If FirstTime = 0 Then
                                    Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                    FirstTime = 1
                                End If
                            ElseIf Game.Data.ItemTypeObj(TempProd).IsSFType > -1 Then
                                If Game.Data.RuleVar(332) = 0 Then
                                    LastTotal = Game.HandyFunctionsObj.GetPowerPtsAbsolute(HQUnitNum, True, True)
                                    ' For Theater 0 troop types without staff points, built by a
                                    ' human regime, new power points dilute the XP of the HQ's
                                    ' staff troops.
                                    If Game.Data.SFTypeObj(Game.Data.ItemTypeObj(TempProd).IsSFType).Theater = 0 Then
                                        SFTypeWithHQ = Game.Data.ItemTypeObj(TempProd).IsSFType
                                        If Game.Data.SFTypeObj(SFTypeWithHQ).StaffPts < 1 And Game.Data.RegimeObj(Game.Data.Turn).AI = False Then
                                            SFTypeWithHQ = Game.Data.ItemTypeObj(TempProd).IsSFType
                                            StaffPts = Game.HandyFunctionsObj.GetStaffPoints(HQUnitNum)
                                            OldGroupPP = Game.HandyFunctionsObj.GetGroupPowerPoints(HQUnitNum)
                                            ' PPSetToZero is the part of the added power points
                                            ' that still fits under the staff capacity. With staff
                                            ' 100, old 60 and 60 added, the new total is 120, so
                                            ' 60 - 20 = 40. If the old total already exceeds
                                            ' staff, the result is zero or negative and no
                                            ' dilution happens.
                                            If Game.Data.SFTypeObj(SFTypeWithHQ).Theater = 0 Then NewGroupPP = OldGroupPP + Game.Data.SFTypeObj(SFTypeWithHQ).PowerPts * TempUnitQty Else NewGroupPP = OldGroupPP
                                            PPSetToZero = NewGroupPP - OldGroupPP
                                            If NewGroupPP > StaffPts Then PPSetToZero -= NewGroupPP - StaffPts
                                            ' The multiplier is that share of staff capacity times
                                            ' rule var 36, capped at rule var 36, e.g. 40/100 ×
                                            ' rule var 36.
                                            If PPSetToZero > 0 And StaffPts > 0 Then
                                                OverStaffMultiplier = PPSetToZero / StaffPts * Game.Data.RuleVar(36)
                                                If Game.Data.RuleVar(36) < OverStaffMultiplier Then OverStaffMultiplier = Game.Data.RuleVar(36)
                                            Else
                                                OverStaffMultiplier = 0
                                            End If
                                            ' Only troops whose type has staff points lose XP
                                            ' here.
                                            For SF2Num = 0 To Game.Data.UnitObj(HQUnitNum).SFCount
                                                sf3num = Game.Data.UnitObj(HQUnitNum).SFList(SF2Num)
                                                If Game.Data.SFTypeObj(Game.Data.SFObj(sf3num).Type).StaffPts > 0 Then
                                                    TempInt = Game.Data.SFObj(sf3num).Xp
                                                    PreviousStaffPts = TempInt
                                                    ' XP is scaled and rounded up; the fractional part
                                                    ' then drops one point at random. For XP 50 and
                                                    ' multiplier 0.15 the scaled value is 42.5, which
                                                    ' rounds up to 43 and falls to 42 about half the
                                                    ' time, so the average stays near 42.5.
                                                    TempInt = Math.Ceiling(TempInt * (1 - (OverStaffMultiplier)))
                                                    ConsPts = (PreviousStaffPts * (1 - OverStaffMultiplier)) Mod 1
                                                    If ConsPts > 0 Then
                                                        ' The random draw is 0 to 0.99, so the extra point
                                                        ' is removed with probability of about 1 minus the
                                                        ' fraction.
                                                        If (DrawMod.RandyNumber.Next(0, 100) / 100) > ConsPts Then TempInt -= 1
                                                    End If
                                                    If 0 > TempInt Then TempInt = 0
                                                    Game.Data.SFObj(sf3num).Xp = TempInt
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' Theater 1 troops built away from the HQ's X,Y need a unit at
                                    ' the location to receive them; the map is not part of this
                                    ' comparison.
                                    If Game.Data.SFTypeObj(Game.Data.ItemTypeObj(TempProd).IsSFType).Theater = 1 And Not (Game.Data.LocObj(SpecLocNum).X = Game.Data.UnitObj(HQUnitNum).X And Game.Data.LocObj(SpecLocNum).Y = Game.Data.UnitObj(HQUnitNum).Y) Then
                                        'It's a naval unit and it's not produced at the HQ
                                        StaffCarrierNum = Game.HandyFunctionsObj.GetNavyUnitForProduction(Game.Data.LocObj(SpecLocNum).X, Game.Data.LocObj(SpecLocNum).Y, Game.Data.LocObj(SpecLocNum).Map, Game.Data.ItemTypeObj(TempProd).IsSFType, Game.Data.LocObj(SpecLocNum).People, TempMT)
                                        If StaffCarrierNum > -1 Then
                                            Game.HandyFunctionsObj.AddTroops3(StaffCarrierNum, Game.Data.ItemTypeObj(TempProd).IsSFType, TempPeople, TempUnitQty, TempVetStep, 100, 100, TempMorale, -1, 0, 0, 0, TempMT, 0)
                                            If Game.Data.RegimeObj(Game.Data.Turn).AI = True Then
                                                Game.Data.UnitObj(StaffCarrierNum).Supply += Game.Data.SFTypeObj(Game.Data.ItemTypeObj(TempProd).IsSFType).SupplyCarry * TempUnitQty
                                            End If
                                            If FirstTime = 0 Then
                                                Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                                FirstTime = 1
                                            End If
                                        Else
                                            ' With no receiving unit, the output is discarded and
                                            ' a zero is recorded. ResultPP 0 then sends this slot
                                            ' to the accumulating remainder branch below.
                                            ResultPP = 0
                                            TempUnitQty = 0
                                            If FirstTime = 0 Then
                                                Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                                FirstTime = 1
                                            End If
                                        End If
                                    Else
                                        ' AI regimes also get the type's SupplyCarry times
                                        ' quantity as supply, and Theater 2 troops set the HQ's
                                        ' SOInterceptRdnStop to 100.
                                        If Game.Data.RegimeObj(Game.Data.Turn).AI = True Then Game.Data.UnitObj(HQUnitNum).Supply += Game.Data.SFTypeObj(Game.Data.ItemTypeObj(TempProd).IsSFType).SupplyCarry * TempUnitQty
                                        If Game.Data.SFTypeObj(Game.Data.ItemTypeObj(TempProd).IsSFType).Theater = 2 Then Game.Data.UnitObj(HQUnitNum).SOInterceptRdnStop = 100
                                        ' The distance multiplier is passed as a whole percentage,
                                        ' e.g. 0.5 becomes 50.
                                        Game.HandyFunctionsObj.AddTroops3(HQUnitNum, Game.Data.ItemTypeObj(TempProd).IsSFType, TempPeople, TempUnitQty, TempVetStep, CInt(100 * ProdQtyMultiplier), 0, TempMorale, -1, 0, 0, 0, TempMT, 0)
                                        If FirstTime = 0 Then
                                            Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                            FirstTime = 1
                                        End If
                                    End If
                                Else
                                    ' With rule var 332 at 1, troops go to any unit found at the
                                    ' location rather than to an HQ.
                                    Landcarrier3 = Game.HandyFunctionsObj.GetAnyUnitForProduction(Game.Data.LocObj(SpecLocNum).X, Game.Data.LocObj(SpecLocNum).Y, Game.Data.LocObj(SpecLocNum).Map, Game.Data.ItemTypeObj(TempProd).IsSFType, Game.Data.LocObj(SpecLocNum).People, TempMT)
                                    If Landcarrier3 > -1 Then
                                        Game.HandyFunctionsObj.AddTroops3(Landcarrier3, Game.Data.ItemTypeObj(TempProd).IsSFType, TempPeople, TempUnitQty, TempVetStep, 100, 0, TempMorale, -1, 0, 0, 0, TempMT, 0)
                                        If Game.Data.RegimeObj(Game.Data.Turn).AI = True Then
                                            Game.Data.UnitObj(Landcarrier3).Supply += Game.Data.SFTypeObj(Game.Data.ItemTypeObj(TempProd).IsSFType).SupplyCarry * TempUnitQty
                                        End If
                                        If FirstTime = 0 Then
                                            Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                            FirstTime = 1
                                        End If
                                    Else
                                        ' No unit to receive the troops, so the output is lost in
                                        ' the same way as the naval case.
                                        ResultPP = 0
                                        TempUnitQty = 0
                                        If FirstTime = 0 Then
                                            Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                            FirstTime = 1
                                        End If
                                    End If
                                End If
                            Else
                                If FirstTime = 0 Then
                                    Game.Data.RegimeObj(Regime).SProd(TempProd, Game.Data.Round) += TempUnitQty
                                    FirstTime = 1
                                End If
                            End If
                        End If
                    End If
                    ' TempLost3 keeps the delivered quantity for the held-back remainder below,
                    ' because TempUnitQty may be increased on the next line.
                    TempLost3 = TempUnitQty
                    If RegimeSlotsLeft = True And MaxPP > ResultPP Then
                        TempUnitQty += (MaxPP - ResultPP)
                    End If
                    ' Delivered and lost units are both charged at ProdWeight against the slot's
                    ' production points, so losses still use up production.
                    If RegimeSlotsLeft = False Then
                        If ResultPP = 0 Or ProdByLoc.Data2(HQCounter) > Game.Data.RuleVar(51) Then
                            ' A slot with no output or beyond the first distance threshold adds to
                            ' its existing remainder. For example, 120 points minus 5 units ×
                            ' weight 20 gives 20 more carried over.
                            Game.Data.LocObj(SpecLocNum).ProdPointRemainder(FrontSpot) += Game.HandyFunctionsObj.GetProdPtsForLoc(SpecLocNum, FrontSpot, False) - ((TempUnitQty + TempLost) * Game.Data.ItemTypeObj(TempProd).ProdWeight)
                        Else
                            ' Otherwise the remainder is replaced, not accumulated, using the
                            ' points value requested with the True flag.
                            Game.Data.LocObj(SpecLocNum).ProdPointRemainder(FrontSpot) = Game.HandyFunctionsObj.GetProdPtsForLoc(SpecLocNum, FrontSpot, True) - ((TempUnitQty + TempLost) * Game.Data.ItemTypeObj(TempProd).ProdWeight)
                        End If
                    Else
                        ' Held-back slots also replace the remainder, charging only what was
                        ' actually delivered plus losses.
                        Game.Data.LocObj(SpecLocNum).ProdPointRemainder(FrontSpot) = Game.HandyFunctionsObj.GetProdPtsForLoc(SpecLocNum, FrontSpot, True) - ((TempLost3 + TempLost) * Game.Data.ItemTypeObj(TempProd).ProdWeight)
                    End If
                    ' The remainder never goes below zero, so over-delivery is not carried forward
                    ' as a debt.
                    If Game.Data.LocObj(SpecLocNum).ProdPointRemainder(FrontSpot) < 0 Then
                        Game.Data.LocObj(SpecLocNum).ProdPointRemainder(FrontSpot) = 0
                    End If
                End If
            Next
        Next
        ' Runs once after every location and slot has been processed, using rule var 843 as the
        ' event number.
        If Game.Data.RuleVar(843) > 0 Then
            Game.EventRelatedObj.DoCheckSpecificEvent(CInt(Game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
        End If
    End Sub
End Class
