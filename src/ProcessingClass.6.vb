' Runs per-turn unit upkeep for the regime whose turn it is. One method passes each of its
' non-predefined units to HandyFunctionsObj.SetCapForUnit, and the other moves supply down the HQ
' chain of command. The supply routine first gives every HQ a depth in the command tree. It then
' walks the tree bottom-up to find how much each HQ needs from its parent, and top-down to hand
' out supply. Each grant is scaled to what the sending HQ holds and cut by distance thresholds and
' anti-supply losses. Per-unit arrays sized by UnitCounter carry levels, shortfalls, demands and
' deliveries between the passes, and a last pass turns demand and delivery into each unit's
' LastSupplyPercent.
Partial Public Class ProcessingClass

    Public Sub SetCapForUnitS()
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            ' Only units of the regime whose turn it is and whose PreDef is -1 are passed on; all
            ' others are skipped.
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                game.HandyFunctionsObj.SetCapForUnit(i)
            End If
        Next
    End Sub

    Public Sub DoSupplySystem()
        Dim tempCoord(250) As Coordinate
        ' Holds the demand each unit's HQ recorded for it in the bottom-up pass; it stays 0 for
        ' units no levelled HQ claims, which makes their LastSupplyPercent -1 at the end.
        Dim SupplyUsageOutArr(game.Data.UnitCounter) As Integer
        ' Holds the supply each unit actually received in the distribution pass, paired with
        ' SupplyUsageOutArr for the final percentage.
        Dim SupplyUsageOutOld(game.Data.UnitCounter) As Integer
        Dim SupplyUsageIn, HQLocX, HQLocY, SupplyInMulti As Integer
        Dim ParentHQ, LocY As Integer
        ' When RuleVar(324) is 1 and the regime is not AI, this holds the TempValue at a receiving
        ' unit's hex; if that unit is an HQ, the value is added to every hex before it distributes
        ' in turn.
        Dim SupplyInNew(game.Data.UnitCounter) As Integer

        ' The arrays are sized by UnitCounter, so with no units there is nothing to process; the
        ' exit comes before the ReDims below.
        If game.Data.UnitCounter < 0 Then Exit Sub

        Dim temp, temp2, temp3, i, HQGridLevel(), repeatTimer, SupplyGiving(), HQLevel, Supply, NeedCalc, Supply2, Supply3, SupplyInReq, SupplyPercent, j, k As Integer
        ' HQGridLevel holds each HQ's depth below a top-level HQ, or -1 when no chain to a top HQ
        ' was found.
        ReDim HQGridLevel(game.Data.UnitCounter)
        ' SupplyGiving holds how much each HQ falls short and must ask from its own parent; it is
        ' filled bottom-up so a parent can read its child HQs' values.
        ReDim SupplyGiving(game.Data.UnitCounter)

        Dim tempD As Single
        Dim CoordMove As CoordList
        Dim SupplySteps As Integer

        Dim SupplySentChanged As Boolean

        Dim Node As String
        Dim SupplyArr As SimpleList

        Dim End1, End2, k2, NumEndPoints, ConnectedToEndPoint, r As Integer

        Dim MapX, MapY As Integer

        HQLevel = -1

        For i = 0 To game.Data.UnitCounter

            HQGridLevel(i) = -1
            SupplyInNew(i) = 0
            SupplyGiving(i) = 0

            'Rule Var #322 Engineers Build Reserve
            If game.Data.RuleVar(322) = 1 Then
                ' When rule 322 is on, Reserve is cleared for every unit of every regime, so the
                ' demand pass subtracts nothing from an HQ's supply.
                game.Data.UnitObj(i).Reserve = 0
            End If

            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                game.Data.UnitObj(i).SupplyInReq = 0
            End If

            ' For these units, given units get SupplyIn cleared, while units that are not given
            ' get SupplyConsume cleared instead.
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).UnitIsGiven = False Then
                    game.Data.UnitObj(i).SupplyConsume = 0
                Else
                    game.Data.UnitObj(i).SupplyIn = 0
                End If
            End If
        Next i

        ' Each pass of this loop assigns one depth: pass 0 marks top HQs (HQ = -1), and pass L
        ' marks HQs whose parent got L-1 on the pass before. The loop stops after the first pass
        ' that marks nothing, so HQLevel ends one past the deepest level.
        Do
            temp = 0
            HQLevel = HQLevel + 1

            For i = 0 To game.Data.UnitCounter

                If game.Data.UnitObj(i).UnitIsGiven = False Then
                    'Start with highest level HQ
                    If game.Data.UnitObj(i).Regime = game.Data.Turn Then


                        If game.Data.UnitObj(i).IsHQ = True Then

                            If game.Data.UnitObj(i).PreDef > -1 Then
                                'Skip
                            ElseIf HQLevel = 0 Then
                                'Find top level HQ
                                If game.Data.UnitObj(i).HQ = -1 Then
                                    HQGridLevel(i) = 0
                                    temp = 1
                                End If

                            Else 'Not top level HQ
                                If game.Data.UnitObj(i).UnitIsGiven = False Then
                                    If game.Data.UnitObj(i).HQ > -1 Then
                                        If HQGridLevel(i) = -1 Then
                                            ParentHQ = game.Data.UnitObj(i).HQ
                                            ' An HQ whose parent chain never reaches a top-level
                                            ' HQ keeps -1 and is left out of both supply passes.
                                            If HQGridLevel(ParentHQ) = HQLevel - 1 Then
                                                'Next HQ level encapsulated by one HQ
                                                temp = 1
                                                HQGridLevel(i) = HQLevel
                                            End If
                                        End If
                                    End If
                                End If

                            End If


                        End If
                    End If
                End If
            Next

            'Loop until all HQs are found
        Loop While temp > 0

        ' Example: top HQ A, B under A and C under B are marked on passes 0, 1 and 2; pass 3 marks
        ' nothing and leaves HQLevel at 3, so this brings it back to 2, the deepest level.
        HQLevel = HQLevel - 1

        ' Deepest level first, so every child HQ's SupplyGiving is final before its parent adds it
        ' up.
        For i = HQLevel To 0 Step -1

            'Loop through and sort HQs and H1s, H2s... and find out how much they can give
            For j = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).UnitIsGiven = False Then
                    If game.Data.UnitObj(j).Regime = game.Data.Turn Then
                        If game.Data.UnitObj(j).IsHQ = True Then
                            If game.Data.UnitObj(j).PreDef <= -1 Then
                                If HQGridLevel(j) = i Then

                                    ' Available supply is what the HQ holds above its Reserve,
                                    ' clamped at zero.
                                    Supply = game.Data.UnitObj(j).Supply - game.Data.UnitObj(j).Reserve
                                    Supply2 = 0
                                    If Supply < 0 Then Supply = 0

                                    For k = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(k).UnitIsGiven = False Then
                                            If game.Data.UnitObj(k).Regime = game.Data.Turn Then
                                                If game.Data.UnitObj(k).HQ = j Then
                                                    If game.Data.UnitObj(k).PreDef <= -1 Then
                                                        If game.Data.UnitObj(k).IsHQ = True Then
                                                            Supply2 = Supply2 + SupplyGiving(k)
                                                            ' SupplyUsageOutArr records each direct
                                                            ' subordinate's unscaled demand; for a child HQ that
                                                            ' demand is its shortfall.
                                                            SupplyUsageOutArr(k) = SupplyGiving(k)


                                                        Else

                                                            ' Non-HQ subordinates ask UnitSupplyNeed with True;
                                                            ' the HQ's own need below uses False.
                                                            NeedCalc = game.HandyFunctionsObj.UnitSupplyNeed(k, True)
                                                            Supply2 = Supply2 + NeedCalc
                                                            SupplyUsageOutArr(k) = NeedCalc
                                                            game.Data.UnitObj(k).SupplyInReq = NeedCalc
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' Only HQs that have a parent scale subordinate demand by
                                    ' SOSupReqPercent, and the result is converted back to
                                    ' Integer; top HQs pass on full demand.
                                    If game.Data.UnitObj(j).HQ <> -1 Then
                                        Supply2 = Supply2 * (game.Data.UnitObj(j).SOSupReqPercent / 100)
                                    End If


                                    Supply2 = Supply2 + game.HandyFunctionsObj.UnitSupplyNeed(j, False)

                                    ' Example: Supply 100 less Reserve 20 gives 80. Subordinates
                                    ' need 60 + 40, scaled at 50% to 50, plus own need 10 makes
                                    ' 60; 80 - 60 is positive, so SupplyGiving is 0. At 100% the
                                    ' total is 110, and the shortfall of 30 becomes SupplyGiving.
                                    NeedCalc = Supply - Supply2

                                    If NeedCalc < 0 Then
                                        SupplyGiving(j) = -NeedCalc
                                    Else
                                        SupplyGiving(j) = 0

                                    End If

                                    game.Data.UnitObj(j).SupplyInReq = SupplyGiving(j)

                                End If
                            End If
                        End If
                    End If
                End If
            Next

        Next

        ' Top level first, so supply a parent sends to a child HQ is already in the child's Supply
        ' when the child's level is reached.
        For j = 0 To HQLevel
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(i).IsHQ = True Then

                        If j = HQGridLevel(i) Then

                            ' Here the full Supply is used without subtracting Reserve, and
                            ' subordinate demand is not scaled by SOSupReqPercent.
                            Supply = game.Data.UnitObj(i).Supply
                            Supply2 = game.HandyFunctionsObj.UnitSupplyNeed(i, False)

                            If Supply < 0 Then Supply = 0

                            SupplyArr = New SimpleList
                            'Collect the supply of all units under the HQ
                            For k = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(k).UnitIsGiven = False Then
                                    ' Only units placed on a map (X > -1) count here; the demand
                                    ' pass had no such check.
                                    If game.Data.UnitObj(k).X > -1 Then
                                        If game.Data.UnitObj(k).PreDef <= -1 Then
                                            If game.Data.UnitObj(k).Regime = game.Data.Turn Then
                                                If game.Data.UnitObj(k).HQ = i Then
                                                    If game.Data.UnitObj(k).IsHQ = True Then
                                                        Supply2 = Supply2 + SupplyGiving(k)
                                                    Else

                                                        NeedCalc = game.HandyFunctionsObj.UnitSupplyNeed(k, True)
                                                        Supply2 = Supply2 + NeedCalc
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            ' SupplyReq keeps only the subordinates' part of the total.
                            game.Data.UnitObj(i).SupplyReq = Supply2 - game.HandyFunctionsObj.UnitSupplyNeed(i, False)

                            ' tempD is the share of each request the HQ can fill. Example: Supply
                            ' 60 against a total of 100 gives 0.6, so a unit needing 25 is
                            ' allotted Int(15) = 15. When Supply covers the total, including zero
                            ' demand, every request is allotted in full.
                            If Supply2 > Supply Then
                                tempD = Supply / Supply2
                            Else
                                tempD = 1

                            End If

                            For k = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(k).UnitIsGiven = False Then

                                    If game.Data.UnitObj(k).X > -1 Then
                                        If game.Data.UnitObj(k).PreDef <= -1 Then


                                            If game.Data.UnitObj(k).Regime = game.Data.Turn Then
                                                If game.Data.UnitObj(k).HQ = i Then

                                                    Supply2 = 0

                                                    If game.Data.UnitObj(k).IsHQ = False Then

                                                        Supply2 = game.HandyFunctionsObj.UnitSupplyNeed(k, True)

                                                    End If

                                                    If game.Data.UnitObj(k).IsHQ = True Then
                                                        Supply2 = Supply2 + SupplyGiving(k)

                                                    End If
                                                    'Multiply the supply allowed by the available supply and round down
                                                    Supply2 = Int(Supply2 * tempD)

                                                    ' Id is the unit and Data1 its allotment; Data2 is
                                                    ' set below as the out-of-range flag.
                                                    SupplyArr.Add(k, 0, Supply2, 0, 0, 0, 0, True)

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            If SupplyArr.Counter > -1 Then

                                ' An HQ not placed on a map sends nothing, though its subordinates
                                ' were still allotted.
                                If game.Data.UnitObj(i).X > -1 Then

                                    SupplySteps = game.Data.RuleVar(99)

                                    ' RuleVar(99) gives the step count; after this call the checks
                                    ' below read game.EditObj.TempValue at each subordinate's hex
                                    ' against RuleVar(3) and RuleVar(51) to RuleVar(53).
                                    CoordMove = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, SupplySteps, 99, game.Data.RuleVar(3), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                                    '******************** Antisupply *******************************
                                    If SupplyInNew(i) > 0 Then

                                        ' Adds the value this HQ itself received to every hex on
                                        ' every map, with width and height bounds inclusive, so
                                        ' supply passed further down the chain is measured with
                                        ' that offset.
                                        For k = 0 To game.Data.MapCounter
                                            For k2 = 0 To game.Data.MapObj(k).MapWidth
                                                For r = 0 To game.Data.MapObj(k).MapHeight
                                                    game.EditObj.TempValue(k).Value(k2, r) = game.EditObj.TempValue(k).Value(k2, r) + SupplyInNew(i)
                                                Next
                                            Next
                                        Next
                                    End If
                                    '******************** End Antisupply ***************************

                                    For k = 0 To SupplyArr.Counter
                                        ' Data2 = 1 marks a subordinate whose hex value exceeds
                                        ' RuleVar(3); it gets nothing this turn.
                                        If game.EditObj.TempValue(game.Data.UnitObj(SupplyArr.Id(k)).Map).Value(game.Data.UnitObj(SupplyArr.Id(k)).X, game.Data.UnitObj(SupplyArr.Id(k)).Y) > game.Data.RuleVar(3) Then
                                            SupplyArr.Data2(k) = 1
                                        Else
                                            SupplyArr.Data2(k) = 0

                                        End If
                                    Next

                                    For k = 0 To SupplyArr.Counter
                                        If SupplyArr.Data2(k) = 0 Then
                                            'check them

                                            'check whether adjacent to enemy
                                            temp3 = SupplyArr.Id(k)
                                            Supply = SupplyArr.Data1(k)
                                            Supply2 = Supply

                                            ' The threshold checks run in order and each one
                                            ' overrides the last, so the last threshold exceeded
                                            ' decides the fraction. Example: an allotment of 40 at
                                            ' a hex above RuleVar(51) and RuleVar(52) but not
                                            ' RuleVar(53) becomes Int(40 * 0.5) = 20.
                                            If game.EditObj.TempValue(game.Data.UnitObj(SupplyArr.Id(k)).Map).Value(game.Data.UnitObj(SupplyArr.Id(k)).X, game.Data.UnitObj(SupplyArr.Id(k)).Y) > game.Data.RuleVar(51) Then
                                                Supply = Int(Supply2 * 0.75)
                                            End If

                                            If game.EditObj.TempValue(game.Data.UnitObj(SupplyArr.Id(k)).Map).Value(game.Data.UnitObj(SupplyArr.Id(k)).X, game.Data.UnitObj(SupplyArr.Id(k)).Y) > game.Data.RuleVar(52) Then
                                                Supply = Int(Supply2 * 0.5)
                                            End If

                                            If game.EditObj.TempValue(game.Data.UnitObj(SupplyArr.Id(k)).Map).Value(game.Data.UnitObj(SupplyArr.Id(k)).X, game.Data.UnitObj(SupplyArr.Id(k)).Y) > game.Data.RuleVar(53) Then
                                                Supply = Int(Supply2 * 0.25)
                                            End If

                                            ' Supply3 is what the HQ pays; the part cut by
                                            ' distance stays with the HQ.
                                            Supply3 = Supply

                                            '******************** Antisupply *******************************
                                            temp = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, game.Data.UnitObj(temp3).X, game.Data.UnitObj(temp3).Y, game.Data.UnitObj(temp3).Map)

                                            ' GetAntiSupply gives a percentage for the path from
                                            ' HQ to unit. Example: 25 on 20 gives 5 lost, so 15 is
                                            ' delivered while the HQ still pays 20.
                                            temp = Int(Supply * (temp / 100))

                                            'temp lost to sass
                                            Supply = Supply - temp

                                            ' The lost amount is added to the regime's
                                            ' SASSupplyLost and passed to SetAntiSupplyKills with
                                            ' both end hexes.
                                            game.Data.RegimeObj(game.Data.Turn).SASSupplyLost = game.Data.RegimeObj(game.Data.Turn).SASSupplyLost + temp

                                            game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, game.Data.UnitObj(temp3).X, game.Data.UnitObj(temp3).Y, game.Data.UnitObj(temp3).Map, temp, 0, 0)

                                            '******************** End Antisupply ***************************

                                            If game.Data.RuleVar(324) = 1 Then
                                                If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                                                    ' Stores this unit's hex value so that, if it is an
                                                    ' HQ, its own distribution later adds that value to
                                                    ' every hex.
                                                    SupplyInNew(temp3) = game.EditObj.TempValue(game.Data.UnitObj(temp3).Map).Value(game.Data.UnitObj(temp3).X, game.Data.UnitObj(temp3).Y)
                                                End If
                                            End If

                                            ' The receiver gets the reduced amount and records the
                                            ' loss, while the HQ is charged Supply3 in both
                                            ' SupplyOut and Supply.
                                            game.Data.UnitObj(temp3).Supply = game.Data.UnitObj(temp3).Supply + Supply
                                            SupplyUsageOutOld(temp3) = SupplyUsageOutOld(temp3) + Supply

                                            game.Data.UnitObj(temp3).SupplyLost = game.Data.UnitObj(temp3).SupplyLost + temp
                                            game.Data.UnitObj(temp3).SupplyIn = game.Data.UnitObj(temp3).SupplyIn + Supply
                                            game.Data.UnitObj(i).SupplyOut = game.Data.UnitObj(i).SupplyOut + Supply3

                                            ' Data1 is left holding the part of the allotment that
                                            ' was not delivered.
                                            SupplyArr.Data1(k) = SupplyArr.Data1(k) - Supply
                                            game.Data.UnitObj(i).Supply = game.Data.UnitObj(i).Supply - Supply3

                                        End If
                                    Next

                                End If

                            End If
                        End If
                    End If
                End If

            Next

        Next

        ' Only units of the regime whose turn it is are updated.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If SupplyUsageOutArr(i) > 0 Then
                    ' Gives received supply as a share of recorded demand, truncated. Example: 15
                    ' received against 40 demanded gives Int(37.5) = 37. Units with no recorded
                    ' demand get -1.
                    game.Data.UnitObj(i).LastSupplyPercent = Int(SupplyUsageOutOld(i) / SupplyUsageOutArr(i) * 100)
                Else
                    game.Data.UnitObj(i).LastSupplyPercent = -1
                End If

            End If
        Next

    End Sub
End Class
