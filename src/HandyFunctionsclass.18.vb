' Computes production points and expected item output for map locations, locates and counts HQ
' units in a hex, copies units, scrolls the map view, cycles unit selection, and answers upgrade,
' supply and swap queries, all by reading and writing the shared game.Data and game.EditObj state.
' GetEstimatedProduction builds on GetProdPtsForLoc and then caps the result by the owning
' regime's slot stock. SetInitialXY, CenterOnXY and SetcornerXY2 set SelectX/SelectY and a rough
' CornerX/CornerY, then must call SetCornerXY, which pulls the corner back inside the map and
' makes it even. HQSupplyChain recurses up HQ links and relies on MakeMovePrediction2 having just
' filled EditObj.TempValue(0).
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Starts from the location type's MaxProd and scales it by the slot's ProdPercent, a people
    ''' production modifier, the regime's ProdBonus and the share of structural points left; AddRem
    ''' adds the slot's stored remainder. Every step is stored back into the Integer typeamount, so
    ''' each intermediate result is rounded to a whole number before the next factor applies.
    ''' </summary>
    Public Function GetProdPtsForLoc(ByVal locnr As Integer, ByVal slot As Integer, Optional ByVal AddRem As Boolean = False) As Integer

        Dim ltype As Integer = game.Data.LocObj(locnr).Type
        Dim peeps As Integer = game.Data.LocObj(locnr).People

        Dim regime, typeamount, regpeople, itemtype As Integer
        ' The people group that indexes the modifier tables comes from the people of the regime
        ' owning the hex; on an unowned hex the location's own people are used and regime -1 later
        ' skips the regime bonus.
        If game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime > -1 Then
            regpeople = game.Data.RegimeObj(game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime).People
            regime = game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime
        Else
            regpeople = peeps
            regime = -1
        End If

        typeamount = game.Data.LocTypeObj(ltype).MaxProd

        ' ProdPercent is a percentage of MaxProd: for example, 80 at 25 percent gives 20, and 80
        ' at 33 percent gives 26.4, which is stored as 26.
        typeamount = typeamount * (game.Data.LocObj(locnr).ProdPercent(slot) / 100)

        itemtype = game.Data.LocObj(locnr).Production(slot)
        ' An empty slot (Production -1) produces zero, and the later bonus and structure scaling
        ' leave that zero unchanged.
        If itemtype > -1 Then
            ' UseProdMod values of 1 or lower select ProdMod and values 2 to 4 select ProdMod2 to
            ' ProdMod4; any higher value leaves the amount without a people modifier.
            If game.Data.ItemTypeObj(itemtype).UseProdMod <= 1 Then
                typeamount = typeamount * game.Data.PeopleObj(peeps).ProdMod(game.Data.PeopleObj(regpeople).PeopleGroup)
            End If
            If game.Data.ItemTypeObj(itemtype).UseProdMod = 2 Then
                typeamount = typeamount * game.Data.PeopleObj(peeps).ProdMod2(game.Data.PeopleObj(regpeople).PeopleGroup)
            End If
            If game.Data.ItemTypeObj(itemtype).UseProdMod = 3 Then
                typeamount = typeamount * game.Data.PeopleObj(peeps).ProdMod3(game.Data.PeopleObj(regpeople).PeopleGroup)
            End If
            If game.Data.ItemTypeObj(itemtype).UseProdMod = 4 Then
                typeamount = typeamount * game.Data.PeopleObj(peeps).ProdMod4(game.Data.PeopleObj(regpeople).PeopleGroup)
            End If
        Else
            typeamount = 0
        End If

        If regime > -1 Then
            ' ProdBonus is a percentage added to 100: a bonus of 20 multiplies by 1.2 and a bonus
            ' of -10 by 0.9.
            If game.Data.RegimeObj(regime).ProdBonus <> 0 Then
                typeamount = typeamount * ((game.Data.RegimeObj(regime).ProdBonus + 100) / 100)
            End If
        End If

        ' Output scales with the structure that remains, so 40 of 100 structural points turns 50
        ' points into 20; location types with zero maximum structure skip this step and the
        ' division it contains.
        If game.Data.LocTypeObj(ltype).StructuralPts > 0 Then
            typeamount = typeamount * (game.Data.LocObj(locnr).StructuralPts / game.Data.LocTypeObj(ltype).StructuralPts)
        End If

        If AddRem = True Then
            typeamount = typeamount + game.Data.LocObj(locnr).ProdPointRemainder(slot)
        End If

        Return typeamount

    End Function

    ''' <summary>
    ''' Applies the same owner lookup, regime bonus and structure scaling as GetProdPtsForLoc, but
    ''' uses the full MaxProd with no slot percentage, always the base ProdMod table, and no
    ''' remainder, so the result is the location's whole capacity rather than one slot's share.
    ''' </summary>
    Public Function GetProdPtsForLoc2(ByVal locnr As Integer) As Integer
        'gets prod points for slot

        Dim ltype As Integer = game.Data.LocObj(locnr).Type
        Dim peeps As Integer = game.Data.LocObj(locnr).People

        Dim regime, typeamount, regpeople As Integer
        If game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime > -1 Then
            regpeople = game.Data.RegimeObj(game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime).People
            regime = game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime
        Else
            regpeople = peeps
            regime = -1
        End If

        typeamount = game.Data.LocTypeObj(ltype).MaxProd


        typeamount = typeamount * game.Data.PeopleObj(peeps).ProdMod(game.Data.PeopleObj(regpeople).PeopleGroup)

        If regime > -1 Then
            If game.Data.RegimeObj(regime).ProdBonus <> 0 Then
                typeamount = typeamount * ((game.Data.RegimeObj(regime).ProdBonus + 100) / 100)
            End If
        End If

        If game.Data.LocTypeObj(ltype).StructuralPts > 0 Then
            typeamount = typeamount * (game.Data.LocObj(locnr).StructuralPts / game.Data.LocTypeObj(ltype).StructuralPts)
        End If

        Return typeamount

    End Function

    ''' <summary>
    ''' Turns a slot's production points into an expected item count. With onlyremainder set,
    ''' typeamount is still zero, so only the stored remainder counts; otherwise fresh points from
    ''' GetProdPtsForLoc are used, plus the remainder if withremainder is set. Supply and
    ''' resource-point items are then multiplied by their global multipliers, divided by ProdWeight,
    ''' rounded to one decimal and, unless dontshowregvar is set, capped by the regime's slot stock.
    ''' </summary>
    Public Function GetEstimatedProduction(ByVal prodslot As Integer, ByVal locnr As Integer, ByVal withremainder As Boolean, ByVal onlyremainder As Boolean, Optional ByVal dontshowregvar As Boolean = False) As Double

        Dim estimatedproduction As Double = 0
        Dim prod As Integer = game.Data.LocObj(locnr).Production(prodslot)

        Dim typeamount, itemtype, itemweight, estimatedqty, slotamount, regimeslot2, regimeslot3, regimeslot4, regimeslot5 As Integer
        Dim ltype As Integer = game.Data.LocObj(locnr).Type

        ' The owner is read from the hex; -1 for an unowned hex makes the later regime-slot cap
        ' block do nothing.
        Dim regime As Integer = game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime

        If onlyremainder = False Then
            typeamount = GetProdPtsForLoc(locnr, prodslot)
            If withremainder = True Then
                typeamount = typeamount + game.Data.LocObj(locnr).ProdPointRemainder(prodslot)
            End If
        Else
            typeamount = typeamount + game.Data.LocObj(locnr).ProdPointRemainder(prodslot)
        End If

        ' Production(prodslot) is used as an item index here with no -1 check, so the slot must
        ' hold an item.
        If game.Data.ItemTypeObj(game.Data.LocObj(locnr).Production(prodslot)).IsSupply = True Then
            typeamount = typeamount * game.Data.SupplyMultiplier
        End If

        If game.Data.ItemTypeObj(game.Data.LocObj(locnr).Production(prodslot)).IsResPt = True Then
            typeamount = typeamount * game.Data.PPMultiplier
        End If

        itemtype = game.Data.LocObj(locnr).Production(prodslot)

        itemweight = game.Data.ItemTypeObj(itemtype).ProdWeight

        ' Integer divided by Integer with / yields a Double: 30 points at ProdWeight 4 gives 7.5,
        ' and 10 points at weight 3 gives 3.333, rounded to 3.3.
        estimatedproduction = typeamount / itemweight
        estimatedproduction = System.Math.Round(estimatedproduction, 1)

        If dontshowregvar = False Then
            ' The regime-slot caps apply only once a turn is active and the hex has an owning regime.
            If game.Data.Turn > -1 And regime > -1 Then
                Dim tmp As Integer = 0
                'check each slot to determine if any of the slots operate to
                'reduce the amount to produce

                Do
                    ' Each of cost entries 0 to 4 that names a regime slot and has a positive
                    ' quantity limits output to the whole items the regime's stock can pay for.
                    ' For example, stock 25 at 10 per item allows Int(2.5) = 2, so an estimate of
                    ' 3.3 drops to 2. A cap only ever lowers the value, so the smallest cap wins.
                    If game.Data.ItemTypeObj(itemtype).RegimeSlotsCost(tmp) > -1 And game.Data.ItemTypeObj(itemtype).RegimeSlotsCostQty(tmp) > 0 Then
                        slotamount = game.Data.RegimeObj(regime).RegimeSlot(game.Data.ItemTypeObj(itemtype).RegimeSlotsCost(tmp))
                        If slotamount > 0 Then
                            estimatedqty = Int(slotamount / game.Data.ItemTypeObj(itemtype).RegimeSlotsCostQty(tmp))
                        Else
                            ' Zero or negative stock allows no items at all, so any cost entry
                            ' tied to an empty slot forces the estimate to 0.
                            estimatedqty = 0
                        End If
                        If estimatedproduction > estimatedqty Then
                            estimatedproduction = estimatedqty
                        End If
                    End If
                    tmp = tmp + 1
                Loop Until tmp > 4
            End If
        End If

        Return estimatedproduction

    End Function

    ''' <summary>
    ''' Gives the theoretical output of a location type for any item: MaxProd with the supply or
    ''' resource-point multipliers applied, divided by ProdWeight. It ignores people, regime,
    ''' damage, slot share and regime-slot caps and does no rounding, so MaxProd 100 at weight 8
    ''' gives 12.5.
    ''' </summary>
    Public Function GetEstimatedProduction(ByVal locnr As Integer, ByVal itemtype As Integer) As Double

        Dim typeamount, itemweight, estimatedqty, slotamount, regimeslot2, regimeslot3, regimeslot4, regimeslot5 As Integer
        Dim ltype As Integer = game.Data.LocObj(locnr).Type

        typeamount = game.Data.LocTypeObj(ltype).MaxProd

        If game.Data.ItemTypeObj(itemtype).IsSupply = True Then
            typeamount = typeamount * game.Data.SupplyMultiplier
        End If

        If game.Data.ItemTypeObj(itemtype).IsResPt = True Then
            typeamount = typeamount * game.Data.PPMultiplier
        End If

        itemweight = game.Data.ItemTypeObj(itemtype).ProdWeight
        Return typeamount / itemweight

    End Function

    ''' <summary>
    ''' Scans the hex's UnitList from index 0 through UnitCounter inclusive and counts HQ units
    ''' other than currentunr; a UnitCounter below zero means the hex has no units and the result is
    ''' 0.
    ''' </summary>
    Public Function NumberOfOtherHQinHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal currentunr As Integer) As Integer
        'enlist other HQs
        Dim unitsinhex As Integer = 0

        If game.Data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then Return unitsinhex
        Dim unr As Integer
        For sf As Integer = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            unr = game.Data.MapObj(map).HexObj(x, y).UnitList(sf)
            If unr <> currentunr Then
                If game.Data.UnitObj(unr).IsHQ = True Then
                    unitsinhex += 1
                End If
            End If
        Next

        Return unitsinhex

    End Function

    ''' <summary>
    ''' Uses the same scan as NumberOfOtherHQinHex but returns a unit number: the last matching HQ
    ''' in list order, or -1 if there is none. When several HQs qualify, the earlier ones are
    ''' overwritten, so check the count first if the HQ must be unique.
    ''' </summary>
    Public Function IDOfOtherHQinHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal currentunr As Integer) As Integer
        'enlist other HQs
        Dim unr As Integer = -1

        If game.Data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then Return -1
        Dim funr As Integer
        For sf As Integer = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            funr = game.Data.MapObj(map).HexObj(x, y).UnitList(sf)
            If funr <> currentunr Then
                If game.Data.UnitObj(funr).IsHQ = True Then
                    unr = funr
                End If
            End If
        Next

        Return unr

    End Function

    ''' <summary>
    ''' Makes unit unr a copy of funr. It removes every subformation unr holds, copies the name
    ''' (optional), standing-order percentages, supply and HQ links, and then rebuilds each of
    ''' funr's subformations through AddTroops3 with the same type, people, quantity, experience,
    ''' readiness, AP, morale and move type.
    ''' </summary>
    Public Sub CopyUnit(ByVal unr As Integer, ByVal funr As Integer, Optional ByVal CopyName As Boolean = True)

        Dim tmpslotnum, tmpsf, tmpnewtroop As Integer

        ' Removes from the highest index down so that each removal cannot shift entries not yet
        ' visited; RemoveSF receives the subformation number from SFList, not the list position.
        For n As Integer = game.Data.UnitObj(unr).SFCount To 0 Step -1
            game.Data.UnitObj(unr).RemoveSF(game.Data.UnitObj(unr).SFList(n))
        Next

        Dim tmpsftype As SFClass

        If CopyName = True Then
            game.Data.UnitObj(unr).Name = game.Data.UnitObj(funr).Name
        End If

        game.Data.UnitObj(unr).SODefendPercent = game.Data.UnitObj(funr).SODefendPercent
        game.Data.UnitObj(unr).SOReplacementPercent = game.Data.UnitObj(funr).SOReplacementPercent
        game.Data.UnitObj(unr).SOInterceptRdnStop = game.Data.UnitObj(funr).SOInterceptRdnStop
        game.Data.UnitObj(unr).SOSupReqPercent = game.Data.UnitObj(funr).SOSupReqPercent
        game.Data.UnitObj(unr).Supply = game.Data.UnitObj(funr).Supply

        game.Data.UnitObj(unr).IsHQ = game.Data.UnitObj(funr).IsHQ
        game.Data.UnitObj(unr).HQ = game.Data.UnitObj(funr).HQ

        ' A unit with X -1, which is not on the map, gets fixed standing orders in place of the
        ' values just copied from funr.
        If game.Data.UnitObj(unr).X = -1 Then
            game.Data.UnitObj(unr).SODefendPercent = 50
            game.Data.UnitObj(unr).SOInterceptRdnStop = 100
            game.Data.UnitObj(unr).SOSupReqPercent = 100
            game.Data.UnitObj(unr).SOReplacementPercent = 100
        End If


        If game.Data.UnitObj(funr).SFCount > -1 Then
            For n As Integer = 0 To game.Data.UnitObj(funr).SFCount
                tmpslotnum = game.Data.UnitObj(funr).SFList(n)


                tmpsftype = game.Data.SFObj(tmpslotnum)

                game.HandyFunctionsObj.AddTroops3(unr, tmpsftype.Type, tmpsftype.People, tmpsftype.Qty, tmpsftype.Xp, _
                    tmpsftype.Rdn, tmpsftype.Ap, tmpsftype.Mor, -1, 0, 0, 0, tmpsftype.MoveType, 0)

                ' Takes the last entry of unr's SFList as the subformation just added by
                ' AddTroops3; entrenchment is not among that call's arguments, so it is copied
                ' here.
                tmpnewtroop = game.Data.UnitObj(unr).SFList(game.Data.UnitObj(unr).SFCount)
                game.Data.SFObj(tmpnewtroop).CurrentEntrench = tmpsftype.CurrentEntrench
                game.Data.SFObj(tmpnewtroop).MoveType = tmpsftype.MoveType

                tmpsftype = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns one more than the highest PreDef in use, or 0 when no unit has one; PreDefs of 0, 3
    ''' and -1 give 4, and gaps below the maximum are never reused.
    ''' </summary>
    Public Function GetNextPreDefNr() As Integer

        Dim n As Integer = 0

        If game.Data.UnitCounter > -1 Then
            For x As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(x).PreDef > -1 Then
                    If game.Data.UnitObj(x).PreDef >= n Then
                        n = game.Data.UnitObj(x).PreDef + 1
                    End If
                End If
            Next
        Else
            Return 0
        End If

        Return n

    End Function

    ''' <summary>
    ''' Searches every map for the hex owned by the regime (or by its UberRegime) whose location has
    ''' the largest StructuralPts plus hex VP, selects it, and centers the view on it. On ties, the
    ''' strict greater-than keeps the first hex found in map, x, y order.
    ''' </summary>
    Public Sub SetInitialXY(ByVal regnr As Integer)
        Dim tmploc As Integer = -1
        Dim bestscore As Integer = -1
        Dim bestX As Integer = 0
        Dim bestY As Integer = 0
        Dim bestmap As Integer
        Dim zoomnumX, zoomnumY As Integer
        ' These per-zoom divisors turn pixel distances into hex counts, and SetCornerXY uses the
        ' same values so the two calculations agree.
        If game.EditObj.Zoom = -1 Then
            zoomnumX = 27
            zoomnumY = 24
        End If
        If game.EditObj.Zoom = 0 Then
            zoomnumX = 53
            zoomnumY = 48
        End If
        If game.EditObj.Zoom = 1 Then
            zoomnumX = 106
            zoomnumY = 96
        End If
        ' A regime with an UberRegime is centered on its parent's territory, because hexes are
        ' matched against the parent's number.
        If game.Data.RegimeObj(regnr).UberRegime > -1 Then
            regnr = game.Data.RegimeObj(regnr).UberRegime
        End If

        For z As Integer = 0 To game.Data.MapCounter
            For x As Integer = 0 To game.Data.MapObj(z).MapWidth
                For y As Integer = 0 To game.Data.MapObj(z).MapHeight
                    If game.Data.MapObj(z).HexObj(x, y).Regime = regnr Then
                        tmploc = game.Data.MapObj(z).HexObj(x, y).Location
                        If tmploc > -1 Then
                            If game.Data.LocObj(tmploc).StructuralPts + game.Data.MapObj(z).HexObj(x, y).VP > bestscore Then
                                bestscore = game.Data.LocObj(tmploc).StructuralPts + game.Data.MapObj(z).HexObj(x, y).VP
                                bestX = x
                                bestY = y
                                bestmap = z
                            End If
                        End If
                    End If
                Next
            Next
        Next

        ' If no owned hex has a location, bestX, bestY and bestmap keep their defaults, so
        ' selection goes to hex 0,0 of map 0.
        game.EditObj.MapSelected = bestmap
        game.SelectX = bestX
        game.SelectY = bestY

        Dim menstop As Integer = 265 'the top of the map window

        'CENTER ON BEST HEX
        'set upper left
        If game.Data.RuleVar(839) = 1 Then
            'central unit display
            game.CornerX = game.SelectX - ((game.ScreenWidth / 2) - 0) / zoomnumX
        Else
            ' Subtracts half the visible map width in hexes: at zoom 0 on a 1280-pixel screen,
            ' (1280-200)/2/53 is about 10.2, so a selected X of 30 puts the corner near 19.8.
            game.CornerX = game.SelectX - (((game.ScreenWidth - 200) / 2) - 0) / zoomnumX
        End If

        ' In round 0 the map area starts 100 pixels lower, so fewer rows fit and the vertical
        ' offset is smaller.
        If game.Data.Round = 0 Then menstop = menstop + 100

        game.CornerY = game.SelectY - (((game.ScreenHeight - menstop) / 2) / zoomnumY)

        ' This clamp keeps the corner non-negative before SetCornerXY applies its far-edge
        ' correction and evening, and SetCornerXY clamps again afterwards.
        If 0 > game.CornerX Then
            game.CornerX = 0
        End If
        If 0 > game.CornerY Then
            game.CornerY = 0
        End If
        SetCornerXY()

    End Sub

    ''' <summary>
    ''' Uses the same centering arithmetic as SetInitialXY for a given hex, but leaves MapSelected
    ''' unchanged, so tx and ty must lie on the map already selected.
    ''' </summary>
    Public Sub CenterOnXY(ByVal tx As Integer, ByVal ty As Integer)

        Dim zoomnumX, zoomnumY As Integer
        If game.EditObj.Zoom = -1 Then
            zoomnumX = 27
            zoomnumY = 24
        End If
        If game.EditObj.Zoom = 0 Then
            zoomnumX = 53
            zoomnumY = 48
        End If
        If game.EditObj.Zoom = 1 Then
            zoomnumX = 106
            zoomnumY = 96
        End If

        game.SelectX = tx
        game.SelectY = ty

        Dim menstop As Integer = 265 'the top of the map window

        'set upper left
        If game.Data.RuleVar(839) = 1 Then
            'central unit display
            game.CornerX = game.SelectX - ((game.ScreenWidth / 2) - 0) / zoomnumX
        Else
            game.CornerX = game.SelectX - (((game.ScreenWidth - 200) / 2) - 0) / zoomnumX
        End If

        If game.Data.Round = 0 Then menstop = menstop + 100

        game.CornerY = game.SelectY - (((game.ScreenHeight - menstop) / 2) / zoomnumY)

        If 0 > game.CornerX Then
            game.CornerX = 0
        End If
        If 0 > game.CornerY Then
            game.CornerY = 0
        End If
        SetCornerXY()

    End Sub

    ''' <summary>
    ''' Steps forward from the selected unit, wrapping past UnitCounter to 0, to the first on-map,
    ''' non-predefined unit of the regime whose turn it is that has neither moved nor attacked. The
    ''' loop ends after one full lap, leaving the selection unchanged if nothing qualifies. With no
    ''' selection (-1), the search runs from unit 0 to the last unit.
    ''' </summary>
    Public Sub NextUnit()
        Dim tmpnr As Integer = game.EditObj.UnitSelected
        If game.Data.UnitCounter = -1 Then Exit Sub

        Do
            tmpnr = tmpnr + 1
            If tmpnr > game.Data.UnitCounter Then
                tmpnr = 0
            End If
            If game.Data.UnitObj(tmpnr).DidMove = False And game.Data.UnitObj(tmpnr).DidAttack = False Then
                If game.Data.UnitObj(tmpnr).PreDef = -1 And game.Data.UnitObj(tmpnr).X > -1 Then
                    If game.Data.UnitObj(tmpnr).Regime = game.Data.Turn Then
                        game.EditObj.UnitSelected = tmpnr
                        Exit Do
                    End If
                End If
            End If

        Loop Until tmpnr = game.EditObj.UnitSelected Or (game.EditObj.UnitSelected = -1 And tmpnr = game.Data.UnitCounter)

    End Sub

    ''' <summary>
    ''' Mirrors NextUnit, stepping backward and wrapping below 0 to UnitCounter. With no selection,
    ''' tmpnr goes from -1 to -2, wraps to UnitCounter, and the search stops at unit 0.
    ''' </summary>
    Public Sub NextUnit2()
        Dim tmpnr As Integer = game.EditObj.UnitSelected
        If game.Data.UnitCounter = -1 Then Exit Sub
        Do
            tmpnr -= 1
            If tmpnr < 0 Then
                tmpnr = game.Data.UnitCounter
            End If
            If game.Data.UnitObj(tmpnr).DidMove = False And game.Data.UnitObj(tmpnr).DidAttack = False Then
                If game.Data.UnitObj(tmpnr).PreDef = -1 And game.Data.UnitObj(tmpnr).X > -1 Then
                    If game.Data.UnitObj(tmpnr).Regime = game.Data.Turn Then
                        game.EditObj.UnitSelected = tmpnr
                        Exit Do
                    End If
                End If
            End If
        Loop Until tmpnr = game.EditObj.UnitSelected Or (game.EditObj.UnitSelected = -1 And tmpnr = 0)

    End Sub

    ''' <summary>
    ''' Centers on the current selection with the fixed zoom-0 divisors 53 and 48 and the full
    ''' screen width, ignoring the zoom level and RuleVar(839). menstop is subtracted from half the
    ''' screen height, not from the full height as in CenterOnXY.
    ''' </summary>
    Public Sub SetcornerXY2()

        game.CornerX = game.SelectX - ((game.ScreenWidth / 2) - 0) / 53

        Dim menstop As Integer = 265 'the top of the map window
        If game.Data.Round = 0 Then menstop = menstop + 100

        game.CornerY = game.SelectY - (((game.ScreenHeight / 2) - menstop) / 48)

        If 0 > game.CornerX Then
            game.CornerX = 0
        End If
        If 0 > game.CornerY Then
            game.CornerY = 0
        End If

        SetCornerXY()

    End Sub

    ''' <summary>
    ''' Fits the view inside the current map. It works out how many hexes fit across and down, and
    ''' if the view would pass MapWidth or MapHeight, moves the corner back by the excess plus 2
    ''' columns or 1 row. For example, width 60, CornerX 50 and 20 visible columns give 50 - (20 -
    ''' 10) + 2 = 42. The corner is then made even and clamped at zero.
    ''' </summary>
    Public Sub SetCornerXY()
        Dim menstop As Integer = 265 'the top of the map window
        Dim zoomnumX, zoomnumY As Integer
        If game.EditObj.Zoom = -1 Then
            zoomnumX = 27
            zoomnumY = 24
        End If
        If game.EditObj.Zoom = 0 Then
            zoomnumX = 53
            zoomnumY = 48
        End If
        If game.EditObj.Zoom = 1 Then
            zoomnumX = 106
            zoomnumY = 96
        End If

        If game.Data.Round = 0 Then menstop = menstop + 100
        Dim numberofhorhexes, numberofverhexes As Integer

        If game.Data.RuleVar(839) = 1 Then
            'central unit display
            numberofhorhexes = game.ScreenWidth / (zoomnumX)
        Else
            numberofhorhexes = (game.ScreenWidth - 200) / (zoomnumX)
        End If

        numberofverhexes = (game.ScreenHeight - menstop) / (zoomnumY)

        Dim nomorehorhexes As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX
        Dim nomoreverhexes As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY

        If numberofhorhexes > nomorehorhexes Then
            game.CornerX = game.CornerX - (numberofhorhexes - nomorehorhexes) + 2
        End If
        If numberofverhexes > nomoreverhexes Then
            game.CornerY = game.CornerY - (numberofverhexes - nomoreverhexes) + 1
        End If

        ' Adding 10 keeps Mod non-negative for corners down to -10; odd values are bumped up by
        ' one, so before the final clamp the corner always lands on an even column and row.
        If (game.CornerX + 10) Mod 2 > 0 Then
            game.CornerX += 1
        End If
        If (game.CornerY + 10) Mod 2 > 0 Then
            game.CornerY += 1
        End If

        If 0 > game.CornerX Then
            game.CornerX = 0
        End If
        If 0 > game.CornerY Then
            game.CornerY = 0
        End If
    End Sub

    ''' <summary>
    ''' Passes the target hex and the unit's regime to SetHexReconAndZOCUnitMoves, which does all
    ''' the reconnaissance work.
    ''' </summary>
    Public Sub DoAirRecon(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal tot As Integer, ByVal unr As Integer)

        SetHexReconAndZOCUnitMoves(-1, -1, -1, x, y, map, game.Data.UnitObj(unr).Regime, unr, False, False, False, 0)

    End Sub
    ''' <summary>
    ''' Returns true when the subformation's type has an upgrade target within SFTypeCounter, the
    ''' subformation has at least UpgradeXP experience, and the target type accepts its people
    ''' group. At least one item type that builds the target type must also be producible by the
    ''' unit's regime with those people, and unless DontCheckHQ is set the unit must be an HQ or
    ''' have one. Supply is not checked here.
    ''' </summary>
    Public Function CanUpgrade(ByVal sfnr As Integer, ByVal unr As Integer, Optional ByVal DontCheckHQ As Boolean = False) As Boolean

        Dim peopgroup, hq, newsftype, cost, itemnr, newsfqty, xpcost As Integer
        Dim prodresult As CanProduceItemResult
        Dim sourcetroop As SFClass

        If sfnr > -1 Then
            sourcetroop = game.Data.SFObj(sfnr)
            Dim peeps As Integer = sourcetroop.People
            peopgroup = game.Data.PeopleObj(peeps).PeopleGroup
        End If

        newsftype = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        cost = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost
        xpcost = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeXP

        newsfqty = 0

        If newsftype = -1 Then Return False
        If newsftype > game.Data.SFTypeCounter Then Return False
        If xpcost > game.Data.SFObj(sfnr).Xp Then Return False
        If game.Data.SFTypeObj(newsftype).PeopleGroup(peopgroup) = False Then Return False

        Dim canbuild As Integer = 0

        ' Any one producible item type is enough; the loop still runs through all item types, but
        ' canbuild only ever goes from 0 to 1.
        For n As Integer = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(n).IsSFType = newsftype Then
                prodresult = CanProduceItem(-1, game.Data.UnitObj(unr).Regime, n, game.Data.SFObj(sfnr).People, False, False)
                If prodresult.result = True Then canbuild = 1
            End If
        Next

        If canbuild = 0 Then Return False

        If DontCheckHQ = False Then

            If game.Data.UnitObj(unr).IsHQ = True Then
                hq = unr
            Else
                hq = game.Data.UnitObj(unr).HQ
            End If

            If hq = -1 Then Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the supply needed to upgrade qty troops as cost*qty/RuleVar(77), for example 10*5/2
    ''' = 25, rounded to Integer on return; it returns -1 when experience, people group or a missing
    ''' HQ rules the upgrade out.
    ''' </summary>
    Public Function CanUpgradeCost(ByVal sfnr As Integer, ByVal unr As Integer, ByVal qty As Integer) As Integer

        Dim peeps As Integer = game.Data.SFObj(sfnr).People
        Dim peopgroup As Integer = game.Data.PeopleObj(peeps).PeopleGroup

        Dim newsftype As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        Dim cost As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost
        Dim xpcost As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeXP

        If xpcost > game.Data.SFObj(sfnr).Xp Then Return -1
        If game.Data.SFTypeObj(newsftype).PeopleGroup(peopgroup) = False Then Return -1

        Dim hq As Integer
        If game.Data.UnitObj(unr).IsHQ = True Then
            hq = unr
        Else
            hq = game.Data.UnitObj(unr).HQ
        End If

        If hq = -1 Then Return -1

        Return cost * qty / game.Data.RuleVar(77)

    End Function

    ''' <summary>
    ''' Returns how many troops the given HQ's supply can pay for, at cost/RuleVar(77) each and
    ''' rounded down: supply 100 at cost 30 with RuleVar(77) 1 gives Int(3.33) = 3. It returns -1
    ''' without an HQ and 9999 when the cost is below 1. The caller must pass the HQ.
    ''' </summary>
    Public Function CanUpgradeMax(ByVal sfnr As Integer, ByVal unr As Integer, ByVal hq As Integer) As Integer

        Dim peeps As Integer = game.Data.SFObj(sfnr).People
        Dim peopgroup As Integer = game.Data.PeopleObj(peeps).PeopleGroup

        Dim newsftype As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        Dim cost As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost
        Dim xpcost As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeXP

        Dim result As Integer = 0

        If hq = -1 Then Return -1
        If cost < 1 Then Return 9999
        Return Int(game.Data.UnitObj(hq).Supply / (cost / game.Data.RuleVar(77)))

    End Function

    ''' <summary>
    ''' Reads the unit's own supply if it is an HQ, otherwise its direct HQ's supply, and returns 0
    ''' when there is no HQ.
    ''' </summary>
    Public Function HQSupply(ByVal unr As Integer) As Integer

        Dim tmphq As Integer
        If game.Data.UnitObj(unr).IsHQ = True Then
            tmphq = unr
        Else
            tmphq = game.Data.UnitObj(unr).HQ
        End If

        If tmphq = -1 Then Return 0

        Return game.Data.UnitObj(tmphq).Supply

    End Function

    ''' <summary>
    ''' Finds the largest HQ supply reachable up the unit's HQ chain. On the first call, an HQ unit
    ''' counts itself; in recursive calls, fromunit is set, so each HQ moves on to its own parent. A
    ''' link counts only if the move cost from that HQ to the unit is within RuleVar(53), and a link
    ''' out of range returns 0, so HQs above it are never reached. A chain where B has 50 and C has
    ''' 200, both in range, gives 200; if C is out of range of B, the result is 50.
    ''' </summary>
    Public Function HQSupplyChain(ByVal unr As Integer, Optional ByVal recurse As Boolean = False, Optional ByVal fromunit As Integer = -1) As Integer

        If unr = -1 Then Return 0

        Dim tmphq As Integer
        If game.Data.UnitObj(unr).IsHQ = True And fromunit = -1 Then
            tmphq = unr
        Else
            tmphq = game.Data.UnitObj(unr).HQ
        End If
        If tmphq = -1 Then
            Return 0
        End If

        Dim tmpmovecost As Integer
        If tmphq <> unr Then
            ' MakeMovePrediction2 writes its costs, measured from the HQ's position, into the
            ' shared EditObj.TempValue(0) grid, which is read on the next line before the
            ' recursive call overwrites it.
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(tmphq).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(tmphq).X, game.Data.UnitObj(tmphq).Y, _
                                game.Data.UnitObj(tmphq).Map, True, True, True, True, False, False, False, False, False, False, False, 0, _
                                False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
            tmpmovecost = game.EditObj.TempValue(0).Value(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
        Else
            tmpmovecost = 0
        End If

        If tmpmovecost <= game.Data.RuleVar(53) Then
            Dim tmphqsupply As Integer = game.Data.UnitObj(tmphq).Supply
            Dim tmphqSC As Integer = HQSupplyChain(tmphq, True, unr)
            Return Math.Max(tmphqsupply, tmphqSC)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Checks experience, people group and HQ existence, then whether the HQ's supply covers the
    ''' raw cost*qty; cost 10 for 4 troops needs at least 40 supply.
    ''' </summary>
    Public Function CanUpgrade(ByVal sfnr As Integer, ByVal unr As Integer, ByVal qty As Integer) As Boolean

        Dim peeps As Integer = game.Data.SFObj(sfnr).People
        Dim peopgroup As Integer = game.Data.PeopleObj(peeps).PeopleGroup

        Dim newsftype As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        Dim cost As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost
        Dim xpcost As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeXP

        Dim result As Integer = 0

        If xpcost > game.Data.SFObj(sfnr).Xp Then Return False
        If game.Data.SFTypeObj(newsftype).PeopleGroup(peopgroup) = False Then Return False

        Dim hq As Integer
        If game.Data.UnitObj(unr).IsHQ = True Then
            hq = unr
        Else
            hq = game.Data.UnitObj(unr).HQ
        End If

        If hq = -1 Then Return False

        result = cost * qty

        If game.Data.UnitObj(hq).Supply >= result Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the number of troops that could be exchanged between two subformations: 0 if their
    ''' people differ, otherwise the smaller of the two quantities, so 7 and 3 give 3.
    ''' </summary>
    Public Function CanSwap(ByVal sfnr1 As Integer, ByVal sfnr2 As Integer) As Integer

        Dim peeps1 As Integer = game.Data.SFObj(sfnr1).People
        Dim peeps2 As Integer = game.Data.SFObj(sfnr2).People

        Dim maxqty As Integer = 0

        If peeps1 <> peeps2 Then Return 0

        Dim unitgroup1 As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr1).Type).UnitGroup
        Dim unitgroup2 As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr2).Type).UnitGroup

        maxqty = game.Data.SFObj(sfnr1).Qty
        If game.Data.SFObj(sfnr2).Qty < maxqty Then maxqty = game.Data.SFObj(sfnr2).Qty
        Return maxqty

    End Function

End Class
