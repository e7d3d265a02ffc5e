' Adds two members to ProcessingClass that work on the shared game.Data state.
' LocationProductionPrognosis fills the prediction fields of the regime whose turn it is. It sets
' per-location TempProdPredict, the regime's TempPPIncrease and its regime-slot prediction arrays,
' charging slot costs against the live RegimeSlot array and then restoring it. ExecuteMovement
' follows the predecessor chain in game.EditObj.TempCameFrom from the target back to the start and
' steps the unit hex by hex, capturing hexes and stopping at blocked or card-bearing hexes. It
' then charges action points, fuel and readiness and returns the touched hexes in an OrderResult.
' When a captured hex holds a location it calls LocationProductionPrognosis, so those predictions
' track ownership changes during movement.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Recomputes predictions only for locations owned by the regime whose turn it is. Other
    ''' regimes only get TempPPIncrease reset to 0. It returns early, leaving earlier slot
    ''' predictions in place, when no location qualifies.
    ''' </summary>
    Public Sub LocationProductionPrognosis()
        'Set ProdPredict for all locations
        Dim rp As Integer
        Dim rp2 As Single
        Dim i As Integer
        Dim NewList As New SimpleList
        Dim p As Integer
        Dim PointCost As Integer
        Dim TempValue1 As Integer
        Dim TempValue2 As Integer
        Dim TempValue3 As Integer
        Dim Number As Integer
        Dim k As Integer
        Dim ww As Integer
        Dim w1 As Integer
        Dim neighbour As Integer
        Dim sea2 As Integer
        Dim sea3 As Integer
        Dim LocPro As Integer
        Dim dummy As Integer
        Dim dummy2 As Integer
        Dim dummy3 As Integer
        Dim dummy4 As Integer
        Dim MaxPointRemainder As Integer
        Dim HQCapture As Integer
        Dim a As Integer
        Dim HQLoc As Integer
        Dim TempLandSize As Integer
        Dim loc As Integer
        Dim regime As Integer
        Dim DidError As Boolean
        Dim s As Integer
        Dim lType As Integer
        Dim m As Integer
        Dim k1 As Integer
        Dim k2 As Integer
        Dim ProdItem As Integer
        Dim ProdQtyDefault As Integer
        Dim ProdQty As Integer
        Dim oldx As Integer
        Dim oldy As Integer
        Dim oldmap As Integer
        Dim RegSlotIncreaseTemp() As Integer
        Dim SavedRegimeSlot() As Integer

        PointCost = game.Data.RuleVar(0)
        MaxPointRemainder = game.Data.RuleVar(3)
        NewList = New SimpleList
        ' Every regime is reset here, but the production pass below only adds to the current
        ' turn's regime, so all others end at 0.
        For lType = 0 To game.Data.RegimeCounter
            game.Data.RegimeObj(lType).TempPPIncrease = 0
        Next lType
        ' Exits before the slot snapshot, so RegimeSlot and the Temp slot arrays stay unchanged.
        If game.Data.LocCounter = -1 Then Exit Sub
        For loc = 0 To game.Data.LocCounter
            regime = game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime
            lType = game.Data.LocObj(loc).Type
            ' A location qualifies when its hex belongs to the current turn and it has an HQ, its
            ' type has NoHQ set, or RuleVar(332) is 1; ZOrder of the location type is passed as
            ' the entry's sort value.
            If regime = game.Data.Turn And (game.Data.LocObj(loc).HQ > -1 Or game.Data.RuleVar(332) = 1) Then
                If regime <> -1 Then
                    NewList.Add(loc, game.Data.LocTypeObj(lType).ZOrder, 0, 0, 0, 0, 0, True)
                End If
            ElseIf regime = game.Data.Turn And (game.Data.LocTypeObj(game.Data.LocObj(loc).Type).NoHQ Or game.Data.RuleVar(332) = 1) Then
                If regime <> -1 Then
                    NewList.Add(loc, game.Data.LocTypeObj(lType).ZOrder, 0, 0, 0, 0, 0, True)
                End If
            End If
        Next loc
        ' Nothing qualified, so the method ends before touching the regime slot arrays.
        If NewList.Counter = -1 Then Exit Sub

        ' Entries are handled in sorted order, and the live RegimeSlot values shrink as each entry
        ' is processed, so later entries see the reduced values.
        NewList.Sort()

        ' Both arrays cover slot indexes 0 to 499, matching the fixed loops over s below.
        ReDim RegSlotIncreaseTemp(499)
        ReDim SavedRegimeSlot(499)
        ' Snapshot the current regime's slots, because the production pass subtracts slot costs
        ' from the live array. The restore at the end runs whenever Turn > -1.
        If game.Data.Turn > -1 Then
            For s = 0 To 499
                SavedRegimeSlot(s) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(s)
            Next
        End If
        ' This pass only clears Data2 and Data3 on every entry before the production pass; the
        ' other values read here are not used afterwards.
        For k = 0 To NewList.Counter
            LocPro = NewList.Id(k)
            oldx = game.Data.LocObj(LocPro).X
            oldy = game.Data.LocObj(LocPro).Y
            oldmap = game.Data.LocObj(LocPro).Map

            HQCapture = game.Data.LocObj(LocPro).HQ
            regime = game.Data.MapObj(game.Data.LocObj(LocPro).Map).HexObj(game.Data.LocObj(LocPro).X, game.Data.LocObj(LocPro).Y).Regime
            NewList.Data2(k) = 0
            dummy2 = 0
            NewList.Data3(k) = 0
        Next k
        For k = 0 To NewList.Counter
            LocPro = NewList.Id(k)
            regime = game.Data.MapObj(game.Data.LocObj(LocPro).Map).HexObj(game.Data.LocObj(LocPro).X, game.Data.LocObj(LocPro).Y).Regime
            oldx = game.Data.LocObj(LocPro).X
            oldy = game.Data.LocObj(LocPro).Y
            oldmap = game.Data.LocObj(LocPro).Map
            HQCapture = game.Data.LocObj(LocPro).HQ
            lType = game.Data.LocObj(LocPro).Type

            ' Each location has four production lines, 0 to 3; each prediction is zeroed first so
            ' an empty line (Production -1) predicts 0.
            For s = 0 To 3
                game.Data.LocObj(LocPro).TempProdPredict(s) = 0
                ProdItem = game.Data.LocObj(LocPro).Production(s)


                If ProdItem > -1 Then
                    ' The two estimates differ only in the last flag: ProdQty feeds the
                    ' prediction, ProdQtyDefault feeds the slot cost. Int floors, so 3.7 gives 3.
                    ProdQty = Int(game.HandyFunctionsObj.GetEstimatedProduction(s, LocPro, True, False, False))
                    ProdQtyDefault = Int(game.HandyFunctionsObj.GetEstimatedProduction(s, LocPro, True, False, True))
                    If ProdItem > -1 Then
                        ' A failed CanProduceItem zeroes only the predicted quantity;
                        ' ProdQtyDefault is untouched, so slot costs are still charged below.
                        Dim ItemPossible As CanProduceItemResult = game.HandyFunctionsObj.CanProduceItem(LocPro, regime, ProdItem, -1, False, True)
                        If Not ItemPossible.result Then
                            ProdQty = 0
                            DidError = True
                        End If
                    End If
                    ' An entry whose Data1 is 1 predicts nothing for any of its lines.
                    If NewList.Data1(k) = 1 Then ProdQty = 0
                    Number = ProdQty

                    ' The multiplier is applied only to a positive quantity, and a product of 0 or
                    ' less records no prediction because of the second check.
                    If Number > 0 Then
                        Number = Number * game.Data.ItemTypeObj(ProdItem).Multiplier
                    End If
                    If Number > 0 Then
                        game.Data.LocObj(LocPro).TempProdPredict(s) = Number
                        If game.Data.ItemTypeObj(ProdItem).IsRegimeSlot > -1 Then
                            ' Both totals add the already multiplied Number.
                            ' ProdQty 3 with Multiplier 2 predicts 6 for the location and adds 6
                            ' here. IsRegimeSlot must lie in 0 to 499 to fit the array.
                            RegSlotIncreaseTemp(game.Data.ItemTypeObj(ProdItem).IsRegimeSlot) = RegSlotIncreaseTemp(game.Data.ItemTypeObj(ProdItem).IsRegimeSlot) + Number
                        End If
                        ' Items flagged IsResPt add the multiplied amount to the owner's
                        ' TempPPIncrease, e.g. quantity 3 with Multiplier 2 adds 6.
                        If game.Data.ItemTypeObj(ProdItem).IsResPt = True Then
                            game.Data.RegimeObj(regime).TempPPIncrease += Number
                        End If
                    End If

                    If regime = game.Data.Turn Then
                        If ProdQtyDefault > 0 Then
                            ' Up to five slot costs per item; an entry of -1 means no cost.
                            ' ProdQtyDefault 4 with RegimeSlotsCostQty 10 takes 40 from that slot,
                            ' and nothing stops the slot going below 0.
                            For m = 0 To 4
                                If game.Data.ItemTypeObj(ProdItem).RegimeSlotsCost(m) > -1 Then
                                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(ProdItem).RegimeSlotsCost(m)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(ProdItem).RegimeSlotsCost(m)) - ProdQtyDefault * game.Data.ItemTypeObj(ProdItem).RegimeSlotsCostQty(m)
                                End If
                            Next
                        End If

                    End If

                End If

            Next s
        Next k
        ' After the first round, the slots after costs become TempRegimeSlotPredict and
        ' LastTempRegimeSlotPredict, and the summed production goes to TempRegimeSlotIncrease.
        ' Then the live slot is restored. Example: slot 100, cost 40 gives prediction 60, with 100
        ' put back.
        If game.Data.Round > 0 And game.Data.Turn > -1 Then
            For s = 0 To 499
                game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotPredict(s) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(s)
                game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotIncrease(s) = RegSlotIncreaseTemp(s)
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(s) = SavedRegimeSlot(s)
                game.Data.RegimeObj(game.Data.Turn).LastTempRegimeSlotPredict(s) = game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotPredict(s)
            Next
        ElseIf game.Data.Turn > -1 Then
            For s = 0 To 499
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(s) = SavedRegimeSlot(s)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Requires TempCameFrom to hold a predecessor chain from (x2,y2,map2) back to (x1,y1,map1) and
    ''' TempValue to hold the cost of reaching each hex. r.OK is False when start and target share x
    ''' and y, or when the chain is longer than 249 steps.
    ''' </summary>
    Function ExecuteMovement(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As OrderResult
        '1. Generate new list for movement (not yet executed)
        '2. Execute movement

        Dim x3 As Integer
        Dim y3 As Integer
        Dim map3 As Integer
        Dim i As Integer
        Dim hist As Integer
        Dim j As Boolean
        Dim ap4 As Coordinate
        Dim f As Integer
        Dim i2 As Integer
        Dim j2 As Integer
        Dim m2 As Integer
        Dim facing As Integer
        Dim m As Integer
        Dim ef As Integer
        Dim regime As Integer
        Dim HexRegime As Integer
        Dim r As OrderResult
        Dim s1 As String
        Dim oldx As Integer
        Dim oldy As Integer
        Dim oldmap As Integer
        Dim cost As Single
        Dim fuelcost As Integer
        Dim de As Integer
        Dim sftype As Integer
        Dim fuel As Integer
        Dim terrcost As Integer
        Dim terr As Integer
        Dim unitgroup As Integer
        Dim landscape As Integer
        Dim sfcount As Integer
        Dim APCost As Coordinate
        Dim u As Integer
        Dim pathdist As MapMatrix2()
        Dim orx As Integer
        Dim ory As Integer
        Dim ord As Integer
        Dim moved As Integer
        Dim TotalMove() As Integer
        Dim NrStep As Integer
        Dim referredunit As Integer
        Dim e1 As Integer
        Dim goal As Coordinate
        Dim aironly As Boolean

        Dim steps(250) As Coordinate

        ' pathdist gets one matrix per map; it is used after the move to spread distances out from
        ' the hexes entered.
        r = New OrderResult
        ReDim pathdist(game.Data.MapCounter)
        r.OK = False
        'Initiate movement value
        If x1 = x2 And y1 = y2 Then Return r
        r.OK = True

        ' One running terrain cost per subformation, summed over every hex entered and used for
        ' fuel.
        ReDim TotalMove(game.Data.UnitObj(unr).SFCount)

        ' Air-only means air subformations with neither land nor navy ones; such units write
        ' history only for the first and last hex.
        If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True AndAlso game.HandyFunctionsObj.HasUnitlandSF(unr) = False AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) = False Then
            aironly = True
        End If
        ' 9999 marks a hex not yet reached. The loops run to MapWidth and MapHeight inclusive, so
        ' those indexes must exist in the matrix.
        For u = 0 To game.Data.MapCounter
            pathdist(u) = New MapMatrix2(game.Data.MapObj(u).MapWidth, game.Data.MapObj(u).MapHeight)
            For hist = 0 To game.Data.MapObj(u).MapWidth
                For sfcount = 0 To game.Data.MapObj(u).MapHeight
                    pathdist(u).Value(hist, sfcount) = 9999
                Next sfcount
            Next
        Next
        '1. Generate new list for movement (not yet executed)
        x3 = x2
        y3 = y2
        map3 = map2
        steps(0).x = x2
        steps(0).y = y2
        steps(0).map = map2
        NrStep = 0
        regime = game.Data.UnitObj(unr).Regime
        Do Until x3 = x1 And y3 = y1 And map3 = map1
            NrStep = NrStep + 1
            ' steps holds 251 entries, so a chain needing more than 249 predecessors fails instead
            ' of overrunning it.
            If NrStep > 249 Then
                r.OK = False
                Return r
            End If
            'nun jetzt vom nächsten Feld aus
            steps(NrStep) = game.EditObj.TempCameFrom(map3).Value(x3, y3)
            x3 = steps(NrStep).x
            y3 = steps(NrStep).y
            map3 = steps(NrStep).map
        Loop
        ' The start hex itself is excluded, so the first hex entered is steps(NrStep).
        NrStep = NrStep - 1

        ' The rest
        oldx = x1
        oldy = y1
        oldmap = map1
        ' With RuleVar(814) set to 1 only steps(0) is entered, so the unit goes straight from the
        ' start to the target in one step.
        If game.Data.RuleVar(814) = 1 Then NrStep = 0
        For i2 = NrStep To 0 Step -1
            j2 = 0
            ' A hex is entered when no visible enemy is in it, or when the unit has air and no
            ' navy subformations; any other case goes to the blocked branch below.
            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(steps(i2).x, steps(i2).y, steps(i2).map, regime, True, True, False) = False Or (game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True And game.HandyFunctionsObj.HasUnitNavySF(unr) = False) Then
                ' Owner before any capture; the card logic later uses it to decide how a conquest
                ' card is handled.
                HexRegime = game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Regime

                ' Only units without air and navy subformations capture. j2 becomes 1 whenever the
                ' hex was not the current turn's, even if it is not captured, and is passed to the
                ' history entry.
                If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = False AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) = False Then
                    If game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Regime <> game.Data.Turn Then
                        m2 = 0
                        ' Capture happens for an unowned hex or one whose relation value with the
                        ' moving unit's regime is 0.
                        If game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Regime = -1 Then
                            m2 = 1
                        ElseIf game.Data.RegimeObj(regime).RegimeRel(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Regime) = 0 Then
                            m2 = 1
                        End If
                        If m2 = 1 Then
                            'Hex captured
                            If game.Data.RuleVar(840) = 1 And game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).OrigOwner, False) Then
                                ' LastReg is indexed by the owner before the change, so this must
                                ' run before the Regime field is overwritten.
                                game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).LastReg(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Regime) = game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).OrigOwner
                                game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Regime = game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).OrigOwner
                            ElseIf game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 Then
                                game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Regime = game.Data.RegimeObj(game.Data.Turn).UberRegime
                            Else
                                game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Regime = game.Data.Turn
                            End If
                            If game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location > -1 Then
                                game.Data.LocObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location).HQ = -1
                                For m = 0 To 3
                                    game.Data.LocObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location).Production(m) = -1
                                    game.Data.LocObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location).ProdPercent(m) = 0
                                    game.Data.LocObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location).ProdPointRemainder(m) = 0
                                Next m
                                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location).Type).AutoProd > -1 Then
                                    game.Data.LocObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location).Type).AutoProd
                                    game.Data.LocObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location).ProdPercent(0) = 100
                                    game.HandyFunctionsObj.UpgradeProduction(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).Location)
                                End If
                                LocationProductionPrognosis()
                            End If
                        End If
                        j2 = 1
                    End If
                End If
                ' Costs are measured from the unit's current position to the next step. Theater 2
                ' subformations pay half, rounded by CInt, so 7 gives 4, and a cost above 4000
                ' counts as 0.
                For sfcount = 0 To game.Data.UnitObj(unr).SFCount
                    sftype = game.Data.SFObj(game.Data.UnitObj(unr).SFList(sfcount)).Type
                    APCost = game.HandyFunctionsObj.MoveApCostPreview2(game.Data.Turn, game.Data.SFTypeObj(sftype).MoveType, game.Data.SFTypeObj(sftype).Theater, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, steps(i2).x, steps(i2).y, steps(i2).map, False, False, False, False, False, False, False, False, False, game.Data.SFTypeObj(sftype).MoveRedux, False, False, False, False, -1, 0, -1, 0, 0)
                    terrcost = APCost.x
                    If game.Data.SFTypeObj(sftype).Theater = 2 Then terrcost = CInt(terrcost / 2)
                    If terrcost > 4000 Then terrcost = 0
                    TotalMove(sfcount) = TotalMove(sfcount) + terrcost
                Next sfcount
                ' The unit leaves the old hex's list before being added to the new one, and StepNr
                ' grows by one per hex entered.
                game.Data.MapObj(oldmap).HexObj(oldx, oldy).RemoveUnitFromList(unr)
                game.Data.StepNr += 1
                s1 = game.Data.UnitObj(unr).Name & " Moves..."
                If aironly = False Or (oldx = x1 And oldy = y1 And oldmap = map1) Then
                    game.HandyFunctionsObj.HistoryAddHex(oldx, oldy, oldmap, regime, 2, 0, unr, Nothing, -1, s1, -1)
                End If
                game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).AddUnitToList(unr)
                game.Data.UnitObj(unr).X = steps(i2).x
                game.Data.UnitObj(unr).Y = steps(i2).y
                game.Data.UnitObj(unr).Map = steps(i2).map
                ' Recon and ZOC are updated only after X, Y and Map hold the new hex.
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(oldx, oldy, oldmap, steps(i2).x, steps(i2).y, steps(i2).map, game.Data.UnitObj(unr).Regime, unr, True, True, True, 0)
                If aironly = False Or (steps(i2).x = x2 And steps(i2).y = y2 And steps(i2).map = map2) Then
                    game.HandyFunctionsObj.HistoryAddHex(steps(i2).x, steps(i2).y, steps(i2).map, regime, 2, j2, unr, Nothing, -1, s1, -1)
                End If
                oldx = steps(i2).x
                oldy = steps(i2).y
                oldmap = steps(i2).map
                ' Each entered hex gets distance 0 and goes into CList, seeding the spread after
                ' the loop.
                pathdist(oldmap).Value(oldx, oldy) = 0
                r.CList.AddCoord(oldx, oldy, oldmap)

                ' Conquest cards stop land or navy units on that hex. For a previous owner that is
                ' not AI the card is queued in DoCardSlot; an AI owner's card is played after
                ' movement.
                If game.Data.MapObj(oldmap).HexObj(oldx, oldy).CardUponConquest > -1 And (game.HandyFunctionsObj.HasUnitlandSF(unr) = True Or game.HandyFunctionsObj.HasUnitNavySF(unr) = True) Then
                    game.EditObj.AreaX = oldx
                    game.EditObj.AreaY = oldy
                    game.EditObj.AreaMap = oldmap
                    If HexRegime > -1 Then
                        If game.Data.RegimeObj(HexRegime).AI = True Then
                        Else
                            game.EditObj.DoCardSlot = game.Data.MapObj(oldmap).HexObj(oldx, oldy).CardUponConquest
                        End If
                    End If
                    ' The stop hex replaces the target so the AP and entrenchment steps below use
                    ' it.
                    x2 = oldx
                    y2 = oldy
                    map2 = oldmap
                    Exit For
                End If
            Else
                ' The unit stops on the hex before the blocked one, which is the start hex when
                ' the first step is blocked.
                If i2 = NrStep Then
                    x2 = x1
                    y2 = y1
                    map2 = map1
                Else
                    x2 = (steps(i2 + 1).x)
                    y2 = (steps(i2 + 1).y)
                    map2 = (steps(i2 + 1).map)
                End If

                ' Repeats the enemy check with the first flag False; only when that finds nothing
                ' does the hex cost more or become a battle site.
                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(steps(i2).x, steps(i2).y, steps(i2).map, regime, False, True, False) = False Then
                    ' A sea hex with RuleVar(326) at 0 adds 25 to the stop hex's TempValue, which
                    ' raises the AP and readiness charged later instead of starting a battle.
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).LandscapeType).IsSea = True And game.Data.RuleVar(326) = 0 Then
                        game.EditObj.TempValue(map2).Value(x2, y2) += 25
                    Else
                        r.BattleUnit = unr
                        r.BattleX = steps(i2).x
                        r.BattleY = steps(i2).y
                        r.BattleMap = steps(i2).map
                    End If
                    ' The blocked hex gets recon 999, and every other regime allied with the turn
                    ' regime has its ReconPts there raised to at least 999.
                    game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).MaxRecon = 999
                    For m = 0 To game.Data.RegimeCounter
                        If Not m = game.Data.Turn Then
                            If game.HandyFunctionsObj.IsAlliedOrSelf(m, game.Data.Turn, True) = True Then
                                If game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).MaxRecon > game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).ReconPts(m) Then game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).ReconPts(m) = game.Data.MapObj(steps(i2).map).HexObj(steps(i2).x, steps(i2).y).MaxRecon
                            End If
                        End If
                    Next
                End If
                ' Movement always ends at the first blocked hex.
                Exit For
            End If

        Next i2
        ' DidMove is set even when the first step was blocked and the unit stayed put.
        game.Data.UnitObj(unr).DidMove = True

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For sfcount = 0 To game.Data.UnitObj(unr).SFCount
                referredunit = game.Data.UnitObj(unr).SFList(sfcount)
                sftype = game.Data.SFObj(referredunit).Type
                ' Theater 2 subformations in a unit that also has navy pay no AP, fuel or
                ' readiness here.
                j = True
                If game.Data.SFTypeObj(sftype).Theater = 2 Then
                    If game.HandyFunctionsObj.HasUnitNavySF(unr) = True Then j = False
                End If
                If j = True Then
                    If game.Data.RuleVar(321) = 1 And game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI = False Then game.Data.SFObj(referredunit).EP = 0
                    ' AP drops by the cost of reaching the stop hex and is clamped at 0 further
                    ' down.
                    game.Data.SFObj(referredunit).Ap = game.Data.SFObj(referredunit).Ap - game.EditObj.TempValue(map2).Value(x2, y2)
                    terrcost = TotalMove(sfcount)
                    If game.Data.SFTypeObj(sftype).FuelForMove > 0 And game.Data.SFTypeObj(sftype).FuelRegimeVar > -1 Then
                        ' Fuel is the larger of FuelForMove and CInt(FuelForMove times terrain
                        ' cost over 10), times Qty. FuelForMove 2 with cost 35 gives 7, and Qty 3
                        ' gives 21.
                        fuel = CInt(game.Data.SFTypeObj(sftype).FuelForMove * (terrcost / 10))
                        If game.Data.SFTypeObj(sftype).FuelForMove > fuel Then
                            fuel = game.Data.SFTypeObj(sftype).FuelForMove
                        End If
                        fuel = fuel * game.Data.SFObj(referredunit).Qty

                        ' The slot and its prediction fall by the same amount; when the slot holds
                        ' less than needed, all of it is taken and the slot ends at 0.
                        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(sftype).FuelRegimeVar) >= fuel Then
                            game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(sftype).FuelRegimeVar) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(sftype).FuelRegimeVar) - fuel
                            game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(sftype).FuelRegimeVar) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(sftype).FuelRegimeVar) - fuel

                            game.Data.UnitObj(unr).FuelUsedMove = game.Data.UnitObj(unr).FuelUsedMove + fuel
                        Else
                            fuel = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(sftype).FuelRegimeVar)
                            game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(sftype).FuelRegimeVar) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(sftype).FuelRegimeVar) - fuel
                            game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(sftype).FuelRegimeVar) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(sftype).FuelRegimeVar) - fuel
                            game.Data.UnitObj(unr).FuelUsedMove = game.Data.UnitObj(unr).FuelUsedMove + fuel
                        End If
                    End If
                    ' Losing readiness
                    cost = game.Data.SFTypeObj(game.Data.SFObj(referredunit).Type).ReadinessLoss * (game.EditObj.TempValue(map2).Value(x2, y2) / 100)
                    terr = Int(cost)
                    cost = cost - terr
                    If cost > 0 Then
                        If Rnd() < cost Then
                            terr = terr + 1
                        End If
                    End If
                    game.Data.SFObj(referredunit).Rdn = game.Data.SFObj(referredunit).Rdn - terr
                    If game.Data.SFObj(referredunit).Rdn < game.Data.RuleVar(60) Then
                        game.Data.SFObj(referredunit).Rdn = game.Data.RuleVar(60)
                    End If

                    If 0 > game.Data.SFObj(referredunit).Ap Then game.Data.SFObj(referredunit).Ap = 0
                End If
                ' Entrenchment is reset for every subformation that ended away from the start. It
                ' uses the landscape defence bonus for its unit group plus the bonus of the
                ' location's picture landscape.
                If game.EditObj.TempValue(map2).Value(x2, y2) >= 0 And Not (x2 = x1 And y2 = y1 And map2 = map1) Then
                    landscape = game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType
                    terr = game.Data.LandscapeTypeObj(landscape).DefBonus(game.Data.SFTypeObj(sftype).UnitGroup)
                    If game.Data.MapObj(map2).HexObj(x2, y2).Location > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location).Type).PictureLT > -1 Then
                            terr = terr + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location).Type).PictureLT).DefBonus(game.Data.SFTypeObj(sftype).UnitGroup)
                        End If
                    End If
                    game.Data.SFObj(referredunit).CurrentEntrench = terr
                End If
            Next sfcount
        End If
        game.Data.UnitObj(unr).FreeCombatX = -1
        game.Data.UnitObj(unr).FreeCombatY = -1
        game.Data.UnitObj(unr).FreeCombatMap = -1
        ' Passes 0 to 3 spread distances from the entered hexes, adding each hex within 4 steps of
        ' the path to CList. Pass 4 adds any hex still at 9999 that TempValue or TempAttack marks
        ' as reachable or attackable.
        For ef = 0 To 4
            For i = 0 To game.Data.MapCounter
                For i2 = 0 To game.Data.MapObj(i).MapWidth
                    For j2 = 0 To game.Data.MapObj(i).MapHeight
                        If ef < 4 Then
                            If ef = pathdist(i).Value(i2, j2) Then
                                For facing = 1 To 6
                                    ap4 = game.HandyFunctionsObj.HexNeighbour(i2, j2, i, facing)
                                    If ap4.onmap = True Then
                                        If ef + 1 < pathdist(ap4.map).Value(ap4.x, ap4.y) Then
                                            pathdist(ap4.map).Value(ap4.x, ap4.y) = ef + 1
                                            r.CList.AddCoord(ap4.x, ap4.y, ap4.map)
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            If pathdist(i).Value(i2, j2) = 9999 Then
                                ' Not a possible move!
                                j = False
                                If game.EditObj.TempValue(i).Value(i2, j2) < 9999 Then j = True
                                For f = 0 To 5
                                    If game.EditObj.TempAttack(i).Value(i2, j2, f) = True Then
                                        j = True
                                    End If
                                Next f
                                If j = True Then
                                    r.CList.AddCoord(i2, j2, i)
                                End If
                            End If
                        End If
                    Next j2
                Next i2
            Next i
            j = j
        Next ef

        ' On an AI turn the recorded battle is fought at once, and r is replaced by what Init
        ' returns, so the movement's coordinate list is not returned.
        If r.BattleUnit > -1 And game.Data.RegimeObj(game.Data.Turn).AI = True Then
            game.TempCombat = New CombatClass(game)
            goal.x = r.BattleX
            goal.y = r.BattleY
            goal.map = r.BattleMap
            game.EditObj.TempUnitList = New UnitList
            game.EditObj.TempUnitList.add(r.BattleUnit, -1)
            r = game.TempCombat.Init(goal, 1, game.EditObj.TempUnitList, 1)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
            game.TempCombat = Nothing
        End If
        game.ProcessingObj.MaxReadinessRule(unr)
        ' oldx, oldy and oldmap now hold the last hex entered; the card is played here only for an
        ' AI previous owner.
        If game.Data.MapObj(oldmap).HexObj(oldx, oldy).CardUponConquest > -1 And (game.HandyFunctionsObj.HasUnitlandSF(unr) = True Or game.HandyFunctionsObj.HasUnitNavySF(unr) = True) Then
            If HexRegime > -1 Then
                If game.Data.RegimeObj(HexRegime).AI = True Then
                    PlayCard(game.Data.MapObj(oldmap).HexObj(oldx, oldy).CardUponConquest)
                End If
            End If
        End If
        ' A positive RuleVar(843) names an event to check after each move.
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
        End If
        Return r
    End Function

End Class
