' Carries out three kinds of orders on the shared game state: a strategic transfer of a unit to a
' distant hex, buying a research field, and changing diplomatic relations between regimes.
' DoStrategicTransfer runs a movement prediction, reads the cost back from game.EditObj.TempValue,
' charges the transporting unit and applies route losses, then relocates the unit and resets its
' subformations. BuyResearch pays from research points or a regime slot and fires
' model-improvement events. DeclareWar and MakePeace cascade through sub-regimes via UberRegime. A
' new war also settles every hex where the new enemies meet, by conquest or by immediate combat.
' Each returns an OrderResult whose OK flag and ErrorString report the outcome.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Moves unit unrS to hex (tarx, tary, tarmap) using the transport capacity of unit unrH in the
    ''' given theater (1 navy, 2 air, otherwise priced as land). Cost and losses are worked out
    ''' first, the unit is relocated second, and regime-wide side effects come last. The result is
    ''' always OK, so this method never refuses an order.
    ''' </summary>
    Function DoStrategicTransfer(ByVal unrH As Integer, ByVal unrS As Integer, ByVal theater As Integer, ByVal tarx As Integer, ByVal tary As Integer, ByVal tarmap As Integer)
        Dim result As New OrderResult
        Dim rloss, tloss1, tloss2 As Integer
        Dim Path(250) As Coordinate
        Dim trsp, endtrsp, i, j, k, c1, c2, tp1, tp2, sf, anz, qty As Integer
        Dim tarx2, tary2, tarmap2, tarID, spot As Integer

        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(tarx, tary, 0, 1, True, False, False) = True Then spot = spot

        ' AI orders reset the lost-transfer counters so the report covers this transfer alone. For
        ' human orders they are left as they are and are only overwritten or added to below when
        ' losses occur.
        If game.Data.RegimeObj(game.Data.Turn).AI Then 'for AI (always one unit to specific station)
            game.EditObj.TransferLostQty = 0
            game.EditObj.TransferLostType = -1
            game.EditObj.TransferLostTransports = 0
        End If

        ' The whole pricing and loss block is skipped when the acting regime is AI and
        ' RuleVar(253) is 1. Such transfers leave trsp at 0, cost unrH no capacity and suffer no
        ' losses.
        If Not (game.Data.RegimeObj(game.Data.Turn).AI And game.Data.RuleVar(253) = 1) Then
            ' With RuleVar(350) at 0 the prediction starts at unrH's hex and the price has two
            ' legs: unrH to the target plus unrH to unrS's current hex. Otherwise the prediction
            ' starts at unrS's own hex and only the leg to the target is priced.
            If game.Data.RuleVar(350) = 0 Then
                If theater = 1 Then 'navy
                    ' Each theater passes its own rule value (RuleVar 1 navy, 2 air, 0 land), and
                    ' only navy passes 1 as the third argument. The cost is read from
                    ' EditObj.TempValue right after, so each read must follow its prediction call.
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    trsp = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    ' The second lookup prices the trip from unrH out to where unrS currently
                    ' stands. Example: a target cell of 10 and a source cell of 5 give 15.
                    trsp = trsp + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)

                ElseIf theater = 2 Then 'air
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    trsp = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    trsp = trsp + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)

                Else
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    trsp = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    trsp = trsp + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
                End If

            Else 'only the border zone is meant
                If theater = 1 Then 'navy
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    trsp = game.EditObj.TempValue(tarmap).Value(tarx, tary)

                ElseIf theater = 2 Then 'air
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    trsp = game.EditObj.TempValue(tarmap).Value(tarx, tary)

                Else
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    trsp = game.EditObj.TempValue(tarmap).Value(tarx, tary)

                End If
            End If

            ' A flat surcharge from RuleVar(351) is added to every priced transfer before scaling
            ' by the unit's weight.
            trsp = CInt(trsp + game.Data.RuleVar(351))

            ' Scales by GetUnitWeight and truncates with VB.Int. Example: path 15, surcharge 2 and
            ' weight 3.5 give 17 * 3.5 = 59.5, stored as 59. This value drives the capacity
            ' charge, the transporter losses and the regime slot costs below.
            trsp = VB.Int(trsp * game.HandyFunctionsObj.GetUnitWeight(unrS, True))

            endtrsp = trsp

            ' Route losses apply to naval transfers always and to land transfers only when
            ' RuleVar(309) is 1; air transfers never take them here. Both legs from unrH are
            ' checked: to the target (kept in tloss2) and to unrS's hex (kept in rloss).
            If (theater = 1) Or (theater = 0 And game.Data.RuleVar(309) = 1) Then
                tloss1 = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
                tloss2 = tloss1
                ' The first leg assigns TransferLostQty and the second adds to it, so within one
                ' transfer both legs' destroyed quantities accumulate.
                If tloss1 > 0 Then game.EditObj.TransferLostQty = game.HandyFunctionsObj.DoDestroyRandom(unrS, -1, tloss1, game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)

                tloss1 = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
                rloss = tloss1
                If tloss1 > 0 Then game.EditObj.TransferLostQty = game.EditObj.TransferLostQty + game.HandyFunctionsObj.DoDestroyRandom(unrS, -1, tloss1, game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
            End If

            ' unrH pays trsp from the capacity pool matching the theater; a theater value other
            ' than 0, 1 or 2 charges nothing.
            If theater = 0 Then
                game.Data.UnitObj(unrH).LandCap = game.Data.UnitObj(unrH).LandCap - trsp
            ElseIf theater = 1 Then
                game.Data.UnitObj(unrH).NavyCap = game.Data.UnitObj(unrH).NavyCap - trsp
            ElseIf theater = 2 Then
                game.Data.UnitObj(unrH).AirCap = game.Data.UnitObj(unrH).AirCap - trsp
            End If

            ' Each leg's loss value is used as a percentage of trsp to size the transporter losses
            ' on unrH. Example: trsp 59 and tloss2 20 pass Int(59 * 0.2) = 11 to
            ' DoDestroyTransporters, and the returned counts are summed into
            ' TransferLostTransports.
            If tloss2 > 0 Then game.EditObj.TransferLostTransports = game.HandyFunctionsObj.DoDestroyTransporters(unrH, theater, VB.Int(trsp * (tloss2 / 100)), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
            If rloss > 0 Then game.EditObj.TransferLostTransports = game.EditObj.TransferLostTransports + game.HandyFunctionsObj.DoDestroyTransporters(unrH, theater, VB.Int(trsp * (rloss / 100)), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
        End If

        'move to new position
        game.Data.MapObj(game.Data.UnitObj(unrS).Map).HexObj(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y).RemoveUnitFromList(unrS)

        'set new map index
        tarx2 = game.Data.UnitObj(unrS).X
        tary2 = game.Data.UnitObj(unrS).Y
        tarmap2 = game.Data.UnitObj(unrS).Map
        ' The unit was taken out of its old hex list while X, Y and Map still held the old
        ' position. That position is saved in tarx2, tary2 and tarmap2 because the recon/ZOC
        ' update and the history entry still need it after the coordinates change.
        game.Data.UnitObj(unrS).X = tarx
        game.Data.UnitObj(unrS).Y = tary
        game.Data.UnitObj(unrS).Map = tarmap
        ' Adding the unit to the target hex list keeps the map's unit lists matching the unit's
        ' new coordinates.
        game.Data.MapObj(tarmap).HexObj(tarx, tary).AddUnitToList(unrS)

        ' Recon and zone of control are refreshed from the vacated hex, using the saved old
        ' coordinates.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(tarx2, tary2, tarmap2, -1, -1, -1, game.Data.UnitObj(unrS).Regime, unrS, False, False, True, 0)

        'update history
        game.Data.StepNr = game.Data.StepNr + 1
        ' One StepNr increment covers both history entries, so origin and destination are recorded
        ' under the same step.
        game.HandyFunctionsObj.HistoryAddHex(tarx2, tary2, tarmap2, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", -1)
        game.HandyFunctionsObj.HistoryAddHex(tarx, tary, tarmap, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", -1)

        'remove AP/EPs from unit
        If game.Data.UnitObj(unrS).SFCount > -1 Then
            ' Every subformation of the moved unit loses its AP and EP. Its entrenchment is set to
            ' the minimum for the new hex and its type's UnitGroup, and its readiness is scaled by
            ' RuleVar(131). Example: readiness 80 with a factor of 0.75 becomes 60; CInt rounds
            ' halves to even.
            For tarID = 0 To game.Data.UnitObj(unrS).SFCount
                spot = game.Data.UnitObj(unrS).SFList(tarID)
                game.Data.SFObj(spot).Ap = 0
                game.Data.SFObj(spot).EP = 0
                game.Data.SFObj(spot).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(tarx, tary, tarmap, game.Data.SFTypeObj(game.Data.SFObj(spot).Type).UnitGroup)
                game.Data.SFObj(spot).Rdn = CInt(game.Data.SFObj(spot).Rdn * game.Data.RuleVar(131)) 'readiness lost by moving
            Next
        End If

        ' Clears the moved unit's own transport capacity in all three theaters and its free-combat
        ' coordinates.
        game.Data.UnitObj(unrS).LandCap = 0
        game.Data.UnitObj(unrS).NavyCap = 0
        game.Data.UnitObj(unrS).AirCap = 0
        game.Data.UnitObj(unrS).FreeCombatX = -1
        game.Data.UnitObj(unrS).FreeCombatY = -1

        ' Called only after the subformation readiness cuts, so it works on the reduced values.
        game.ProcessingObj.MaxReadinessRule(unrS)

        'start event upon conquest
        If game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest > -1 Then
            ' The target hex is stored in EditObj.AreaX/AreaY/AreaMap before the card is played or
            ' queued, so that location is in place when the card is handled. AI regimes play the
            ' card at once; for a human player its number goes into DoCardSlot instead.
            game.EditObj.AreaX = tarx
            game.EditObj.AreaY = tary
            game.EditObj.AreaMap = tarmap
            If game.Data.RegimeObj(game.Data.Turn).AI Then
                PlayCard(game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest)
            Else
                game.EditObj.DoCardSlot = game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest
            End If
        End If

        ' Human regimes only: a transfer with positive cost also draws from regime slots chosen by
        ' rules 851, 853 and 855, at rates per 1000 cost set by 852, 854 and 856. Two of these
        ' pairs apply to land, one to navy and none to air.
        If Not game.Data.RegimeObj(game.Data.Turn).AI Then
            If (game.Data.RuleVar(852) > 0) And (theater = 0) And (trsp > 0) Then
                ' CInt rounds trsp/1000 to a whole number (halves to even), the rate multiplies
                ' it, VB.Int truncates, and the result is at least 1. Example: trsp 2600 gives 3 *
                ' 0.5 = 1.5, charged as 1. Trsp 400 rounds to 0 but is still charged 1.
                anz = CInt(System.Math.Max(1, VB.Int(CInt(trsp / 1000) * game.Data.RuleVar(852))))
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(851)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(851)) - anz
            End If

            If (game.Data.RuleVar(854) > 0) And (theater = 1) And (trsp > 0) Then
                anz = CInt(System.Math.Max(1, VB.Int(CInt(trsp / 1000) * game.Data.RuleVar(854))))
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(853)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(853)) - anz
            End If

            If (game.Data.RuleVar(856) > 0) And (theater = 0) And (trsp > 0) Then
                anz = CInt(System.Math.Max(1, VB.Int(CInt(trsp / 1000) * game.Data.RuleVar(856))))
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(855)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(855)) - anz
            End If
        End If

        ' When RuleVar(843) is positive, the event it names is checked after every transfer.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)

        result.OK = True

        ' The production prognosis is recalculated last, once the unit sits in its new hex.
        LocationProductionPrognosis()

        Return result
    End Function
    ''' <summary>
    ''' Buys research field resnr for regime regnr, priced by the people group of pplnr. The check
    ''' and the payment use the same pool: ResPts when CostType is -1, otherwise
    ''' RegimeSlot(CostType).
    ''' </summary>
    Function BuyResearch(ByVal pplnr As Integer, ByVal regnr As Integer, ByVal resnr As Integer) As OrderResult
        Dim a, cnt, sc As New Integer
        Dim I As Integer
        I = regnr
        Dim result As New OrderResult
        ' The cost is the field's point cost for that people group, scaled by ResCostMod and
        ' truncated. Example: a cost of 120 with modifier 0.85 gives 102.
        cnt = VB.Int(game.Data.ResearchObj(resnr).PointCost(game.Data.PeopleObj(pplnr).PeopleGroup) * game.Data.ResCostMod)

        If game.Data.ResearchObj(resnr).CostType = -1 Then
            ' A cost equal to the available points is allowed; only a strictly greater cost is
            ' refused. Nothing is deducted on refusal.
            If cnt > game.Data.RegimeObj(regnr).ResPts Then
                result.ErrorString = "Not enough Research Pts."
                result.OK = False
                Return result
            End If 'don't allow if not enough points available
        Else
            If cnt > game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) Then
                result.ErrorString = "Not enough Research Pts."
                result.OK = False
                Return result
            End If 'don't allow if not enough points available
        End If

        'pay for research
        If game.Data.ResearchObj(resnr).CostType = -1 Then
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - cnt
        Else
            game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) - cnt
        End If

        'execute it
        game.Data.RegimeObj(I).ResField(resnr) = True

        ' With the field marked as researched the order counts as successful, and the model loop
        ' below does not change that.
        result.OK = True

        'upgrade possible weapon models
        For a = 0 To game.Data.SFTypeCounter
            ' Only unit types that are models (ModelID 0 or more) owned by this regime are
            ' considered. sc carries the model's item type into the event call.
            If game.Data.SFTypeObj(a).ModelID >= 0 And game.Data.SFTypeObj(a).ModelRegime = I Then
                sc = game.Data.SFTypeObj(a).ModelItemType
                Dim var As Integer = a
                Dim c As Integer = 0
                Dim Spot As Integer = 0

                If game.Data.SFTypeObj(a).ModelAutoImprovement(resnr) Then
                    ' An improvement event fires only when auto-improvement is on for this
                    ' research, the model's state for it is still 0 and an event number is set.
                    ' Setting ModelLastState to 1 afterwards keeps the same model and research
                    ' from triggering it twice.
                    If game.Data.SFTypeObj(a).ModelLastState(resnr) = 0 And game.Data.SFTypeObj(a).ModelImproveEvent(resnr) > 0 Then
                        If game.Data.RegimeObj(I).ResField(resnr) Then
                            ' The event receives the type index a through var, zero for c and
                            ' Spot, and the item type in sc.
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(a).ModelImproveEvent(resnr), -1, -1, -1, -1, var, c, Spot, sc)
                            game.Data.SFTypeObj(a).ModelLastState(resnr) = 1
                        End If
                    End If
                End If

            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Puts regnr at war with onregnr (relation 0). A top-level call (Recurse False) first charges
    ''' a research cost and draws the sub-regimes of both sides into the war; recursive calls handle
    ''' one pair only. After the relations change, every hex is scanned to settle ground where the
    ''' new enemies meet, and ErrorString returns the number of battles fought.
    ''' </summary>
    Function DeclareWar(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal Recurse As Boolean = False) As OrderResult
        Dim i, i2, hx, hy, hmap, count, sc, battles As Integer
        Dim aloc As Coordinate
        Dim result As New OrderResult
        If Not Recurse Then
            ' The RuleVar(818) charge, floored at 0, is taken before the already-at-war check, so
            ' it applies even when the call then returns a failure.
            If game.Data.RuleVar(818) > 0 Then
                game.Data.RegimeObj(regnr).ResPts = CInt(game.Data.RegimeObj(regnr).ResPts - game.Data.RuleVar(818))
                If game.Data.RegimeObj(regnr).ResPts < 0 Then game.Data.RegimeObj(regnr).ResPts = 0
            End If

            ' Each sub-regime of regnr (UberRegime = regnr) not yet at war with onregnr goes to
            ' war with onregnr. It also goes to war with each sub-regime of onregnr it is not
            ' already fighting. Any relation other than 0 is replaced, alliance included.
            For i = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).UberRegime = regnr Then
                    If Not (game.Data.RegimeObj(i).RegimeRel(onregnr) = 0) Then
                        DeclareWar(i, onregnr, HideMessage, True) 'recurse, sub-regimes declare war also
                        For i2 = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(i2).UberRegime = onregnr Then
                                If Not (game.Data.RegimeObj(i).RegimeRel(i2) = 0) Then
                                    DeclareWar(i, i2, HideMessage, True) 'recurse
                                End If
                            End If
                        Next i2
                    End If
                End If
            Next i

            ' regnr itself then goes to war with each sub-regime of onregnr. Passing Recurse True
            ' stops these calls from cascading further and from charging the cost again.
            For i2 = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i2).UberRegime = onregnr Then
                    If Not (game.Data.RegimeObj(regnr).RegimeRel(i2) = 0) Then
                        DeclareWar(regnr, i2, HideMessage, True) 'recurse
                    End If
                End If
            Next i2


        End If

        ' Relation 0 means war. By this point the cascade above may already have run, even when
        ' this pair is refused.
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0 Then
            result.ErrorString = "Already at war"
            result.OK = False
            Return result
        Else

            ' The previous relation is kept so the message can tell a betrayal of an ally (2) from
            ' an ordinary declaration. Both directions are set to war and pending offers on either
            ' side are cleared, so the relation stays symmetric.
            Dim prevrel As Integer = game.Data.RegimeObj(regnr).RegimeRel(onregnr)
            game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0
            game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 0
            game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
            game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0

            If Not HideMessage Then
                If prevrel = 2 Then
                    game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " backstabs its ally " & game.Data.RegimeObj(onregnr).Name & " and declares war.", -1, 1, "")
                Else
                    game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " declares war on " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
                End If
            End If

            'execute immediate military conquest
            Dim yp, xp, mapnr As Integer
            Dim oppon As Integer = -1
            ' yp runs over MapWidth and xp over MapHeight, and they index HexObj(yp, xp), so yp is
            ' the first hex coordinate throughout, as in aloc.x = yp.
            For mapnr = 0 To game.Data.MapCounter
                For yp = 0 To game.Data.MapObj(mapnr).MapWidth
                    For xp = 0 To game.Data.MapObj(mapnr).MapHeight
                        ' A hex not owned by regnr is a candidate when its owner is now at war
                        ' with regnr or when it has no owner (-1).
                        If Not (game.Data.MapObj(mapnr).HexObj(yp, xp).Regime = regnr) Then
                            sc = 0
                            If game.Data.MapObj(mapnr).HexObj(yp, xp).Regime > -1 Then
                                If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(mapnr).HexObj(yp, xp).Regime) = 0 Then
                                    sc = 1 'only become rebels in hexes owned by warring enemies
                                End If
                            Else
                                sc = 1 'any hex may become rebel territory
                            End If
                            If sc = 1 Then

                                'get acting unit
                                oppon = -1
                                ' oppon ends as the last unit in the hex whose regime is at war
                                ' with regnr, or -1 when there is none.
                                For count = 0 To game.Data.MapObj(mapnr).HexObj(yp, xp).UnitCounter
                                    i = game.Data.MapObj(mapnr).HexObj(yp, xp).UnitList(count)
                                    If Not (regnr = game.Data.UnitObj(i).Regime) Then
                                        If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(i).Regime) = 0 Then oppon = i
                                    End If
                                Next count

                                ' The first regnr unit found decides the hex. With visible enemies
                                ' and an opponent it fights; otherwise the hex is taken. GoTo
                                ' cross then skips the remaining units, so each hex gets one
                                ' action.
                                For count = 0 To game.Data.MapObj(mapnr).HexObj(yp, xp).UnitCounter
                                    i = game.Data.MapObj(mapnr).HexObj(yp, xp).UnitList(count)
                                    If game.Data.UnitObj(i).Regime = regnr Then

                                        If (game.HandyFunctionsObj.VisibleEnemyUnitsInHex(yp, xp, mapnr, regnr, True, False, False)) And (oppon > -1) Then

                                            ' The battle is set up at this hex, and every regnr
                                            ' unit present that is at war with oppon's regime goes
                                            ' into the attacking list. A fresh CombatClass is
                                            ' used, and Init, DoBattle and EndBattle run in that
                                            ' order.
                                            game.TempCombat = New CombatClass(game)
                                            aloc = New Coordinate
                                            aloc.x = yp : aloc.y = xp : aloc.map = mapnr

                                            'attack first found enemy unit
                                            game.EditObj.TempUnitList = New UnitList
                                            For i2 = 0 To game.Data.MapObj(mapnr).HexObj(yp, xp).UnitCounter
                                                i = game.Data.MapObj(mapnr).HexObj(yp, xp).UnitList(i2)
                                                If regnr = game.Data.UnitObj(i).Regime Then
                                                    If game.Data.RegimeObj(game.Data.UnitObj(i).Regime).RegimeRel(game.Data.UnitObj(oppon).Regime) = 0 Then
                                                        game.EditObj.TempUnitList.add(i, -1)
                                                    End If
                                                End If
                                            Next i2

                                            game.TempCombat.Init(aloc, 1, game.EditObj.TempUnitList, 31)
                                            game.TempCombat.DoBattle()
                                            game.TempCombat.EndBattle()

                                            battles += 1
                                        Else
                                            'conquer hex
                                            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(mapnr).HexObj(yp, xp).LandscapeType).IsSea Then game.Data.MapObj(mapnr).HexObj(yp, xp).Regime = regnr
                                            ' The ownership change above is skipped for sea hexes,
                                            ' but the step and the history entry are recorded
                                            ' either way.
                                            game.Data.StepNr = game.Data.StepNr + 1
                                            game.HandyFunctionsObj.HistoryAddHex(yp, xp, mapnr, -1, -1, -1, -1, Nothing, -1, "Hex occupied after declaration of war", -1)
                                        End If
                                        GoTo cross
                                    End If
                                Next count

                            End If
cross:
                        Else
                            'conquered zoc
                            For i = 0 To game.Data.MapObj(mapnr).HexObj(yp, xp).UnitCounter
                                ' For a hex regnr owns, the first unit there belonging to a regime
                                ' now at war with regnr decides it. If that unit's regime sees
                                ' enemies in the hex there is a battle; otherwise the hex passes
                                ' to that regime. GoTo cross2 ends the hex after one action.
                                i2 = game.Data.MapObj(mapnr).HexObj(yp, xp).UnitList(i)
                                If (game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(i2).Regime) = 0) Then

                                    If (game.HandyFunctionsObj.VisibleEnemyUnitsInHex(yp, xp, mapnr, game.Data.UnitObj(i2).Regime, True, False, False)) Then


                                        ' Here the attacking list is every non-regnr unit in the
                                        ' hex whose regime is at war with regnr, so the enemy side
                                        ' attacks regnr's units.
                                        game.TempCombat = New CombatClass(game)
                                        aloc = New Coordinate
                                        aloc.x = yp : aloc.y = xp : aloc.map = mapnr

                                        'attack first found enemy unit
                                        game.EditObj.TempUnitList = New UnitList
                                        For hx = 0 To game.Data.MapObj(mapnr).HexObj(yp, xp).UnitCounter
                                            hy = game.Data.MapObj(mapnr).HexObj(yp, xp).UnitList(hx)
                                            If Not (regnr = game.Data.UnitObj(hy).Regime) Then
                                                If game.Data.RegimeObj(game.Data.UnitObj(hy).Regime).RegimeRel(regnr) = 0 Then
                                                    game.EditObj.TempUnitList.add(hy, -1)
                                                End If
                                            End If
                                        Next hx

                                        game.TempCombat.Init(aloc, 1, game.EditObj.TempUnitList, 31)
                                        game.TempCombat.DoBattle()
                                        game.TempCombat.EndBattle()

                                        battles += 1
                                    Else
                                        'conquer hex
                                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(mapnr).HexObj(yp, xp).LandscapeType).IsSea Then game.Data.MapObj(mapnr).HexObj(yp, xp).Regime = game.Data.UnitObj(i2).Regime
                                        game.Data.StepNr = game.Data.StepNr + 1
                                        game.HandyFunctionsObj.HistoryAddHex(yp, xp, mapnr, -1, -1, -1, -1, Nothing, -1, "Hex occupied after declaration of war", -1)
                                    End If
                                    GoTo cross2
                                End If
                            Next i

                        End If
cross2:
                    Next xp
                Next yp
            Next mapnr

            ' After the scan, DoZOCConquest runs for every hex and every regime. This loop reuses
            ' the parameter regnr as its counter, so regnr no longer holds the declaring regime
            ' once the loop ends.
            For mapnr = 0 To game.Data.MapCounter
                For yp = 0 To game.Data.MapObj(mapnr).MapWidth
                    For xp = 0 To game.Data.MapObj(mapnr).MapHeight
                        For regnr = 0 To game.Data.RegimeCounter
                            game.HandyFunctionsObj.DoZOCConquest(yp, xp, mapnr, regnr)
                        Next regnr
                    Next xp
                Next yp
            Next mapnr

            If battles > 0 Then
                ' ErrorString doubles as the battle count. Str adds a leading space to positive
                ' numbers and Trim removes it, so 3 battles give the text 3.
                result.ErrorString = Trim(Str(battles))
            Else
                result.ErrorString = ""
            End If

            result.OK = True
            Return result
        End If
    End Function

    ''' <summary>
    ''' Mirrors DeclareWar for peace (relation 1). A top-level call brings the sub-regimes of both
    ''' sides to peace with the other side and its sub-regimes, then sets this pair. Unlike
    ''' DeclareWar it charges nothing and changes no hexes.
    ''' </summary>
    Function MakePeace(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal Recurse As Boolean = False) As OrderResult
        Dim i, i2 As Integer
        Dim result As New OrderResult
        If Not Recurse Then
            For i = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).UberRegime = regnr Then
                    ' Any relation other than 1 is replaced, so a sub-regime allied (2) with
                    ' onregnr is also set to peace.
                    If Not (game.Data.RegimeObj(i).RegimeRel(onregnr) = 1) Then
                        MakePeace(i, onregnr, HideMessage, True) 'recurse, sub-regimes make peace also
                        For i2 = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(i2).UberRegime = onregnr Then
                                If Not (game.Data.RegimeObj(i).RegimeRel(i2) = 1) Then
                                    MakePeace(i, i2, HideMessage, True) 'recurse
                                End If
                            End If
                        Next i2
                    End If
                End If
            Next i

            For i2 = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i2).UberRegime = onregnr Then
                    If Not (game.Data.RegimeObj(regnr).RegimeRel(i2) = 1) Then
                        MakePeace(regnr, i2, HideMessage, True) 'recurse
                    End If
                End If
            Next i2
        End If

        ' The refusal comes after the sub-regime cascade, so those changes stay even when this
        ' pair is already at peace.
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 1 Then
            result.ErrorString = "Already at peace"
            result.OK = False
            Return result
        Else

            ' The message is sent before the relation changes. Both directions then become 1 and
            ' pending offers are cleared.
            If Not HideMessage Then game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " makes peace with " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")

            game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 1
            game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 1
            game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
            game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0

            result.OK = True
            Return result
        End If
    End Function

End Class
