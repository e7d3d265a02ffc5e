' Answers rule questions for units and hexes: whether a unit can air strike a hex, a unit's best
' artillery range, what a hex holds, and whether a road, bridge or location may be built. It also
' applies cargo losses when a carrier is over capacity and imports predefined units from a saved
' data file. All of it reads and writes the shared game.Data. The air strike, road and bridge
' checks first run a move prediction from the unit or HQ and then read the cost it leaves in
' game.EditObj.TempValue, so that prediction must come before the read. CheckCargoLoss drives
' DoLoseCargo for passengers and for the carrier, then falls back to DoLoseCargoAircraft for air
' cargo.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class HandyFunctionsclass
    Inherits Object

    ''' <summary>
    ''' True only for a unit of the regime whose turn it is, with air subformations and PreDef = -1,
    ''' when the move-prediction cost to the target is no more than the unit's lowest air AP. On
    ''' land the unit must also sit on an airfield, or its air carry capacity must cover the
    ''' difference between its two GetUnitNonSeaWeight results; a unit at sea skips that base test.
    ''' </summary>
    Function CanDoAirStrike(ByVal unr As Integer, ByVal target As Coordinate) As Boolean

        If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) Then
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).IsSea Then
                        If game.HandyFunctionsObj.IsHexAirfield(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map) Or GetAirCarryCapPts(unr) >= game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, True) - game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, False) Then
                            ' Fills TempValue with the movement cost from the unit's own hex; the
                            ' next line reads the target's entry, so the comparison depends on
                            ' this call coming first.
                            MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, False, True, False, True, 0, False, False, False, False, False, False, False, -1)
                            If game.EditObj.TempValue(target.map).value(target.x, target.y) <= game.HandyFunctionsObj.GetLowestAirAp(unr) Then
                                Return True
                            End If
                        Else
                            ' Land-based without an airfield or enough air carry capacity: no
                            ' strike, whatever the range.
                            Return False
                        End If
                    Else
                        ' Same prediction and AP comparison as the land branch, without the
                        ' airfield or carry test.
                        MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, False, True, False, True, 0, False, False, False, False, False, False, False, -1)
                        If game.EditObj.TempValue(target.map).value(target.x, target.y) <= game.HandyFunctionsObj.GetLowestAirAp(unr) Then
                            Return True
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' No return type is declared, so the result comes back as Object under Option Strict Off. It
    ''' returns the highest ArtRange among the unit's subformations whose type belongs to the given
    ''' theater. Example: ranges 2 and 5 in that theater give 5. With no subformations, or none in
    ''' the theater, it returns 0, because highest starts at 0.
    ''' </summary>
    Function GetMaxArtRange(ByVal unr As Integer, ByVal temptheater As Integer)
        Dim n As Integer
        Dim ua, i, SFNr, SFType, highest As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            highest = 0
            For n = 0 To game.Data.UnitObj(unr).SFCount
                SFType = game.Data.SFObj(game.Data.UnitObj(unr).SFList(n)).Type
                If game.Data.SFTypeObj(SFType).Theater = temptheater Then
                    If game.Data.SFTypeObj(SFType).ArtRange > highest Then highest = game.Data.SFTypeObj(SFType).ArtRange
                End If
            Next n
            Return highest
        End If
        Return 0
    End Function

    Function IsHexHarbourOrSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim LandscapeType, Loc, LocType As Integer
        ' A sea landscape counts at once, without looking at any location on it.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea Then
            Return True
        Else
            ' A land hex qualifies only if it holds a location (index above -1) whose type is a
            ' port.
            Loc = game.Data.MapObj(map).HexObj(x, y).Location
            If Loc > -1 Then
                LocType = game.Data.LocObj(Loc).Type
                If game.Data.LocTypeObj(LocType).IsPort Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        End If
    End Function

    ''' <summary>
    ''' Looks only at the six neighbours, directions 1 to 6 as HexNeighbour takes them; the hex
    ''' itself is not tested. Off-map neighbours are skipped, so a hex on the map edge can still
    ''' return True through the neighbours it has.
    ''' </summary>
    Function IsHexNextToSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim ci As Integer
        Dim tempcoord As Coordinate
        For ci = 1 To 6
            tempcoord = HexNeighbour(x, y, map, ci)
            If tempcoord.onmap Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(tempcoord.x, tempcoord.y).LandscapeType).IsSea Then
                    Return True
                End If
            End If
        Next ci
        Return False
    End Function

    Function IsHexAirfield(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim LandscapeType, Loc, LocType As Integer
        ' A sea hex is never an airfield, even if a location is recorded on it.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea Then
            Return False
        Else
            Loc = game.Data.MapObj(map).HexObj(x, y).Location
            If Loc > -1 Then
                LocType = game.Data.LocObj(Loc).Type
                If game.Data.LocTypeObj(LocType).IsAirfield Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        End If
    End Function

    Function IsHexPort(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim LandscapeType, Loc, LocType As Integer
        ' Unlike IsHexHarbourOrSea, a sea hex returns False here; only a land hex with a port-type
        ' location counts.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea Then
            Return False
        Else
            Loc = game.Data.MapObj(map).HexObj(x, y).Location
            If Loc > -1 Then
                LocType = game.Data.LocObj(Loc).Type
                If game.Data.LocTypeObj(LocType).IsPort Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        End If
    End Function

    ''' <summary>
    ''' Checks whether a hex can extend the road path being collected in tlist. The landscape must
    ''' allow roads and the HQ must be able to reach the hex. The hex must not already be in the
    ''' list, and it must lie on the same map as the list's last entry and within one hex of it.
    ''' </summary>
    Function CanAddRoadToHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal hq As Integer, ByVal tlist As CoordList) As Boolean
        Dim i, ua, ub, uc, uf As Integer
        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).CanBuildRoad Then
            Return False
        End If
        ' The move prediction is run for the HQ's regime from the HQ's position, with 9999 among
        ' its arguments; hexes it cannot reach are left with a value above 9998, which the next
        ' test rejects.
        MakeMovePrediction2(game.Data.UnitObj(hq).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(3), game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, game.Data.UnitObj(hq).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        If game.EditObj.TempValue(map).value(x, y) > 9998 Then
            Return False
        End If
        ' An empty list (counter -1) takes any reachable road hex as the first step.
        If tlist.counter = -1 Then
            Return True
        End If

        Dim di As Integer
        ' Duplicates are rejected so the path never revisits a hex.
        For di = 0 To tlist.counter
            If tlist.coord(di).x = x And tlist.coord(di).y = y And tlist.coord(di).map = map Then
                Return False
            End If
        Next di

        If Not (map = tlist.coord(tlist.counter).map) Then
            Return False
        End If

        ' Keeps the path contiguous. Example: with the last entry at (4,4), (4,5) at distance 1
        ' passes, while (4,6) at distance 2 fails.
        If Distance(tlist.coord(tlist.counter).x, tlist.coord(tlist.counter).y, tlist.coord(tlist.counter).map, x, y, map, 9999) > 1 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' facing is a hex side from 0 to 5; HexNeighbour takes directions 1 to 6, hence facing + 1
    ''' below. The side must have a river and no bridge yet, and both hexes' owning regimes must be
    ''' the same or allied. When RuleVar(320) is 1, both hexes also need a road on the shared side.
    ''' </summary>
    Function CanConstructBridge(ByVal hq As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As Boolean
        Dim i, ua, ub, uc As Integer
        Dim tempcoord As Coordinate
        If Not facing = -1 Then
            If game.Data.MapObj(map).HexObj(x, y).Bridge(facing) Then
                Return False
            End If
        End If
        If Not facing = -1 Then
            If game.Data.MapObj(map).HexObj(x, y).RiverType(facing) = -1 Then
                Return False
            End If
        End If
        If game.Data.RuleVar(320) = 1 Then
            tempcoord = HexNeighbour(x, y, map, facing + 1)
            If Not tempcoord.onmap Then
                Return False
            End If
            Dim i2 As Integer
            ' i2 is the opposite side as seen from the neighbour, wrapped into 0 to 5. Example:
            ' facing 4 gives 7, which wraps to 1.
            i2 = facing + 3
            If i2 > 5 Then i2 -= 6
            If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
                Return False
            End If
            If game.Data.MapObj(map).HexObj(tempcoord.x, tempcoord.y).RoadType(i2) = -1 Then
                Return False
            End If
        End If
        If Not facing = -1 Then
            tempcoord = HexNeighbour(x, y, map, facing + 1)
            If Not tempcoord.onmap Then
                Return False
            End If
            ' The owners of both banks must be the same regime or allies.
            If Not game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(map).HexObj(x, y).Regime, game.Data.MapObj(map).HexObj(tempcoord.x, tempcoord.y).Regime, False) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' A bridge can be blown only on a hex the HQ's move prediction reaches (TempValue not above
    ''' 9998) and only on a side that has a bridge.
    ''' </summary>
    Function CanBlowBridge(ByVal hq As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As Boolean
        Dim i, ua, ub, uc, ud As Integer
        MakeMovePrediction2(game.Data.UnitObj(hq).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(3), game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, game.Data.UnitObj(hq).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        If game.EditObj.TempValue(map).value(x, y) > 9998 Then
            Return False
        End If
        If Not game.Data.MapObj(map).HexObj(x, y).Bridge(facing) Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Runs the construction checks in order, with cheap rule checks first, then a scan of the
    ''' whole map, then costs. When potentialy is True, the supply, production point and EP costs
    ''' are skipped, so the result only says the site and regime qualify. Any failed check returns
    ''' False at once.
    ''' </summary>
    Function CanConstructLoc(ByVal loctype As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal unr As Integer, Optional ByVal potentialy As Boolean = False) As Boolean
        Dim i, ua, ub, uc, ud, ue As Integer
        If Not game.Data.LocTypeObj(loctype).Buildable Then
            Return False
        End If
        If game.Data.LocTypeObj(loctype).SlotType > -1 Then
            ' A slot-restricted location type needs the hex's area code in that slot to equal the
            ' type's SlotValue.
            If Not game.Data.MapObj(map).HexObj(x, y).AreaCode(game.Data.LocTypeObj(loctype).SlotType) = game.Data.LocTypeObj(loctype).SlotValue Then
                Return False
            End If
        End If
        If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
            ' On an occupied hex, building is allowed only as an upgrade of the existing
            ' location's type. The existing location must also have its full structural points; a
            ' damaged location (below its type's StructuralPts) blocks the upgrade.
            If game.Data.LocTypeObj(loctype).UpgradeNr > -1 And game.Data.LocTypeObj(loctype).UpgradeNr = game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Type Then
                If game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Type).StructuralPts Then
                    Return False
                End If
            Else
                Return False
            End If
        Else
            ' On an empty hex, upgrade types are refused, since they need a location to replace.
            If game.Data.LocTypeObj(loctype).UpgradeNr > -1 Then
                Return False
            End If
        End If
        If Not game.Data.LocTypeObj(loctype).Buildable Then
            Return False
        End If

        ' The regime's people must belong to a people group this location type allows.
        If Not game.Data.LocTypeObj(loctype).PeopleGroup(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup) Then
            Return False
        End If
        ' With RuleVar(862) above 0, a port type also needs a sea hex next to the site.
        If game.Data.RuleVar(862) > 0 Then
            If Not game.HandyFunctionsObj.IsHexNextToSea(x, y, map) And game.Data.LocTypeObj(loctype).IsPort Then
                Return False
            End If
        End If

        ' Checks up to five research requirements (the regime must hold each field) and five
        ' regime-slot variable requirements (the slot must be at least the quantity).
        For i = 0 To 4
            If game.Data.LocTypeObj(loctype).Research(i) > -1 Then
                If Not game.Data.RegimeObj(regnr).ResField(game.Data.LocTypeObj(loctype).Research(i)) Then
                    Return False
                End If
            End If
            If game.Data.LocTypeObj(loctype).VarType(i) > -1 And game.Data.LocTypeObj(loctype).VarQty(i) > 0 Then
                If game.Data.RegimeObj(regnr).RegimeSlot(game.Data.LocTypeObj(loctype).VarType(i)) < game.Data.LocTypeObj(loctype).VarQty(i) Then
                    Return False
                End If
            End If
        Next i


        Dim x2, y2, Loc, LocTypeGroup, dist As Integer
        ' Scans every hex of the map, the target hex included at distance 0. Each existing
        ' location whose group has a MinDistance of -1 or more for this type must lie at least
        ' that far away. Example: MinDistance 3 and a location 2 hexes off gives 3 > 2, so the
        ' site is rejected.
        For x2 = 0 To game.Data.MapObj(map).MapWidth
            For y2 = 0 To game.Data.MapObj(map).MapHeight
                Loc = game.Data.MapObj(map).HexObj(x2, y2).Location
                If Loc > -1 Then
                    LocTypeGroup = game.Data.LocTypeObj(game.Data.LocObj(Loc).Type).LocTypeGroup
                    dist = Distance(x, y, map, x2, y2, map, 9999)
                    If game.Data.LocTypeObj(loctype).MinDistance(LocTypeGroup) > -1 Then
                        If game.Data.LocTypeObj(loctype).MinDistance(LocTypeGroup) > dist Then
                            Return False
                        End If
                    End If
                End If
            Next y2
        Next x2

        ' The landscape's BuildGround category must be allowed by the type.
        If Not game.Data.LocTypeObj(loctype).BuildgroundType(game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).BuildGround) Then
            Return False
        End If

        If Not potentialy Then
            If unr > -1 Then
                ' The HQ supply chain must cover SupplyCost divided by RuleVar(77). Example:
                ' SupplyCost 500 with RuleVar(77) = 10 needs a chain result of at least 50.
                If game.HandyFunctionsObj.HQSupplyChain(unr, True, -1) < game.Data.LocTypeObj(loctype).SupplyCost / game.Data.RuleVar(77) Then
                    Return False
                End If
            End If
            ' Production points are taken from the regime whose turn it is (game.Data.Turn), not
            ' from regnr.
            If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.LocTypeObj(loctype).PPCost Then
                Return False
            End If
            If unr > -1 Then
                If game.HandyFunctionsObj.GetUnitEP(unr) < game.Data.LocTypeObj(loctype).EPCost Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Counts how many times StepNr changes while walking the regime's history entries in order,
    ''' which equals the number of distinct steps when entries of one step are adjacent. Example:
    ''' 3,3,4,4,5 gives 3, and 3,4,3 also gives 3. It returns -1 when there is no history.
    ''' </summary>
    Function GetRegimeHistoryTotSteps(ByVal regnr As Integer) As Integer
        Dim i, StepNr, tot, starttot As Integer
        If game.Data.RegimeObj(regnr).HistoryStepCounter = -1 Then Return -1
        StepNr = -1
        ' starttot captures tot before counting (still 0 here), so an exception while walking the
        ' history makes the method return 0 rather than a partial count.
        starttot = tot
        Try
            Dim hs As HistoryStepClass
            For i = 0 To game.Data.RegimeObj(regnr).HistoryStepCounter
                hs = game.Data.RegimeObj(regnr).HistoryStep(i)
                If Not StepNr = hs.StepNr Then
                    StepNr = hs.StepNr
                    tot += 1
                End If
                hs = Nothing
            Next i
        Catch
            tot = starttot
        End Try
        Return tot
    End Function


    ''' <summary>
    ''' The unit's hex decides the checks. At sea, the ground carry capacity is compared with its
    ''' cargo weight and passengers and the carrier lose a share. Air cargo is then checked if
    ''' nothing was lost yet, at sea or on a non-airfield location held by the unit's regime when it
    ''' is not the attacker. The result is the flag from DoLoseCargo or DoLoseCargoAircraft (1 when
    ''' the unit was left with no subformation quantity), or 0.
    ''' </summary>
    Function CheckCargoLoss(ByVal unr As Integer, ByRef UL As UnitList, ByVal Attacker As Integer, ByVal Defender As Integer) As Integer
        Dim CarryCap, NonSeaWeight, ExcessWeight, i, Aunr, Landscape, TotQty, lostQty, cargoloss, HexX, HexY, map As Integer
        Dim Loss As Single
        HexX = game.Data.UnitObj(unr).X : HexY = game.Data.UnitObj(unr).Y : map = game.Data.UnitObj(unr).Map
        cargoloss = 0
        lostQty = 0
        Landscape = game.Data.MapObj(map).HexObj(HexX, HexY).LandscapeType
        If game.Data.LandscapeTypeObj(Landscape).IsSea Then
            CarryCap = GetUnitCarryCap(unr, 1, False)
            NonSeaWeight = GetUnitNonSeaWeight(unr, False)
            ExcessWeight = GetUnitExcessWeight(unr)
            ' Total load is the non-sea weight plus the excess weight from GetUnitExcessWeight.
            TotQty = NonSeaWeight + ExcessWeight
            If TotQty > CarryCap Then
                ' Loss is the fraction over capacity. Example: capacity 60 and load 80 give 1 -
                ' 0.75 = 0.25, so each affected stack loses about a quarter.
                Loss = 1 - (CarryCap / TotQty)
                If game.Data.UnitObj(unr).PassengerCounter > -1 Then
                    For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                        Aunr = game.Data.UnitObj(unr).PassengerList(i)
                        cargoloss = DoLoseCargo(Aunr, Loss, Attacker, Defender)
                        If cargoloss = 1 Then
                            ' Passengers left empty by the loss (DoLoseCargo returned 1) are added
                            ' to UL for the caller to handle.
                            UL.add(Aunr, -1)
                        End If
                    Next i
                End If
                lostQty = DoLoseCargo(unr, Loss, Attacker, Defender)
            End If
        End If
        ' cargoloss is reused here as the trigger for the air cargo check; its value from the
        ' passenger loop is overwritten on sea hexes.
        If game.Data.LandscapeTypeObj(Landscape).IsSea Then cargoloss = 1
        If game.Data.MapObj(map).HexObj(HexX, HexY).Location > -1 And Not game.Data.UnitObj(unr).Regime = Attacker Then
            If Not game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map).HexObj(HexX, HexY).Location).Type).IsAirfield Then cargoloss = 1
        End If
        If cargoloss = 1 Then
            ' The air check runs only if the ground loss flag was 0, so a unit emptied by the sea
            ' loss is not charged a second time.
            If lostQty = 0 Then
                CarryCap = GetAirCarryCapPts(unr)
                ' Air load is taken as the difference between the two GetUnitNonSeaWeight results,
                ' matching the test in CanDoAirStrike.
                NonSeaWeight = GetUnitNonSeaWeight(unr, True) - GetUnitNonSeaWeight(unr, False)
                TotQty = NonSeaWeight
                If TotQty > CarryCap Then
                    Loss = 1 - (CarryCap / TotQty)
                    lostQty = DoLoseCargoAircraft(unr, Loss, Attacker, Defender)
                End If
            End If
        End If
        Return lostQty
    End Function

    ''' <summary>
    ''' Removes a share of every theater-0 subformation of the unit and of its supply, and books
    ''' each removed quantity as kills for the other regime and losses for the unit's own regime. It
    ''' returns 1 if the summed remaining quantity of all its subformations is below 1, otherwise 0.
    ''' </summary>
    Function DoLoseCargo(ByVal unr As Integer, ByVal loss As Single, ByVal Attacker As Integer, ByVal Defender As Integer) As Integer
        Dim Qty, i, u, stocksf, Regnr, RegSt, RegTo, SFType, lostQty As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
        ' Walks the list backwards because RemoveSF can drop entries while the loop runs.
        For u = game.Data.UnitObj(unr).SFCount To 0 Step -1
            stocksf = game.Data.UnitObj(unr).SFList(u)
            SFType = game.Data.SFObj(stocksf).Type
            If game.Data.SFTypeObj(SFType).Theater = 0 Then
                ' Int plus 1 makes every loss at least one and rounds up. Example: quantity 10
                ' with loss 0.25 gives Int(2.5) + 1 = 3, leaving 7; the cap keeps it from
                ' exceeding the stack.
                Qty = Int(game.Data.SFObj(stocksf).Qty * loss)
                Qty += 1
                If Qty > game.Data.SFObj(stocksf).Qty Then Qty = game.Data.SFObj(stocksf).Qty
                ' RegSt is the regime losing the troops and RegTo the one credited with the kills.
                If game.Data.UnitObj(unr).Regime = Attacker Then RegSt = Attacker : RegTo = Defender Else RegSt = Defender : RegTo = Attacker
                ' Statistics are filed under Round + 1 for a regime numbered below the attacker
                ' when RuleVar(841) is 0, otherwise under the current Round.
                If RegTo < Attacker And game.Data.RuleVar(841) = 0 Then
                    game.Data.RegimeObj(RegTo).SKills(SFType, game.Data.Round + 1) = game.Data.RegimeObj(RegTo).SKills(SFType, game.Data.Round + 1) + Qty
                Else
                    game.Data.RegimeObj(RegTo).SKills(SFType, game.Data.Round) = game.Data.RegimeObj(RegTo).SKills(SFType, game.Data.Round) + Qty
                End If
                If RegSt < Attacker And game.Data.RuleVar(841) = 0 Then
                    game.Data.RegimeObj(RegSt).SLoss(SFType, game.Data.Round + 1) = game.Data.RegimeObj(RegSt).SLoss(SFType, game.Data.Round + 1) + Qty
                Else
                    game.Data.RegimeObj(RegSt).SLoss(SFType, game.Data.Round) = game.Data.RegimeObj(RegSt).SLoss(SFType, game.Data.Round) + Qty
                End If
                ' Index 0 also accumulates the attacker's side, as losses when the attacker loses
                ' cargo and as kills when the attacker is credited.
                If RegSt = Attacker Then
                    game.Data.RegimeObj(RegSt).SLoss(SFType, 0) = game.Data.RegimeObj(RegSt).SLoss(SFType, 0) + Qty
                End If
                If RegTo = Attacker Then
                    game.Data.RegimeObj(RegTo).SKills(SFType, 0) = game.Data.RegimeObj(RegTo).SKills(SFType, 0) + Qty
                End If
                game.Data.SFObj(stocksf).Qty = game.Data.SFObj(stocksf).Qty - Qty
                ' lostQty sums what remains after the loss, not what was lost. A stack emptied
                ' here adds 0 before RemoveSF deletes it.
                lostQty += game.Data.SFObj(stocksf).Qty
                If game.Data.SFObj(stocksf).Qty < 1 Then game.Data.RemoveSF(stocksf)
            Else
                ' Subformations of other theaters lose nothing but still count toward the
                ' remaining total, so a unit that still holds them never returns 1.
                lostQty += game.Data.SFObj(stocksf).Qty
            End If
        Next u
        End If
        ' Supply is cut by the same round-up rule. Example: supply 100 with loss 0.25 gives 25 + 1
        ' = 26 removed.
        Qty = Int(game.Data.UnitObj(unr).Supply * loss)
        Qty += 1
        If Qty > game.Data.UnitObj(unr).Supply Then Qty = game.Data.UnitObj(unr).Supply
        game.Data.UnitObj(unr).Supply = game.Data.UnitObj(unr).Supply - Qty
        If lostQty < 1 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Works like DoLoseCargo but only hits theater-2 subformations and leaves supply untouched. It
    ''' returns 1 if no subformation quantity remains, otherwise 0.
    ''' </summary>
    Function DoLoseCargoAircraft(ByVal unr As Integer, ByVal loss As Single, ByVal Attacker As Integer, ByVal Defender As Integer) As Integer
        Dim Qty, i, u, stocksf, Regnr, RegSt, RegTo, SFType, lostQty As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = game.Data.UnitObj(unr).SFCount To 0 Step -1
                stocksf = game.Data.UnitObj(unr).SFList(u)
                SFType = game.Data.SFObj(stocksf).Type
                If game.Data.SFTypeObj(SFType).Theater = 2 Then
                    Qty = Int(game.Data.SFObj(stocksf).Qty * loss)
                    Qty += 1
                    If Qty > game.Data.SFObj(stocksf).Qty Then Qty = game.Data.SFObj(stocksf).Qty
                    If game.Data.UnitObj(unr).Regime = Attacker Then RegSt = Attacker : RegTo = Defender Else RegSt = Defender : RegTo = Attacker
                    If RegTo < Attacker And game.Data.RuleVar(841) = 0 Then
                        game.Data.RegimeObj(RegTo).SKills(SFType, game.Data.Round + 1) = game.Data.RegimeObj(RegTo).SKills(SFType, game.Data.Round + 1) + Qty
                    Else
                        game.Data.RegimeObj(RegTo).SKills(SFType, game.Data.Round) = game.Data.RegimeObj(RegTo).SKills(SFType, game.Data.Round) + Qty
                    End If
                    If RegSt < Attacker And game.Data.RuleVar(841) = 0 Then
                        game.Data.RegimeObj(RegSt).SLoss(SFType, game.Data.Round + 1) = game.Data.RegimeObj(RegSt).SLoss(SFType, game.Data.Round + 1) + Qty
                    Else
                        game.Data.RegimeObj(RegSt).SLoss(SFType, game.Data.Round) = game.Data.RegimeObj(RegSt).SLoss(SFType, game.Data.Round) + Qty
                    End If
                    If RegSt = Attacker Then
                        game.Data.RegimeObj(RegSt).SLoss(SFType, 0) = game.Data.RegimeObj(RegSt).SLoss(SFType, 0) + Qty
                    End If
                    If RegTo = Attacker Then
                        game.Data.RegimeObj(RegTo).SKills(SFType, 0) = game.Data.RegimeObj(RegTo).SKills(SFType, 0) + Qty
                    End If
                    game.Data.SFObj(stocksf).Qty = game.Data.SFObj(stocksf).Qty - Qty
                    lostQty += game.Data.SFObj(stocksf).Qty
                    If game.Data.SFObj(stocksf).Qty < 1 Then game.Data.RemoveSF(stocksf)
                Else
                    lostQty += game.Data.SFObj(stocksf).Qty
                End If
            Next u
        End If
        If lostQty < 1 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Reads a saved data file from the application folder and, for each unit in it with PreDef
    ''' above -1, rebuilds the matching predefined unit in the current data. Units without a PreDef
    ''' are ignored. The file is unzipped before reading and zipped again after, so it is left
    ''' packed as it was found. With HisToo, the historical unit list is replaced by the file's.
    ''' </summary>
    Sub ImportPreDefUnitsOnly(ByVal filename As String, Optional ByVal HisToo As Boolean = False)
        Dim u, su, tosu, i, totorders, tmp As Integer
        Dim path2 As String
        Dim data As DataClass
        Dim done(99) As Boolean
        Dim tempSUlink(99) As Integer
        Dim tempbuildordstep(99) As Single
        path2 = game.AppPath & filename
        ' A missing file makes the import do nothing, with no error.
        If Not System.IO.File.Exists(path2) Then
            Exit Sub
        End If
        Unzip(path2)
        data = New DataClass(25, 25)
        data = DataClass.deserialize(path2)

        With game.Data
            If HisToo = True Then
                If data.HistoricalUnitCounter > -1 Then
                    ' The current historical list is resized to the file's count and takes over
                    ' its entries; an empty list in the file leaves one slot and counter -1.
                    ReDim .HistoricalUnitObj(data.HistoricalUnitCounter)
                    .HistoricalUnitCounter = data.HistoricalUnitCounter
                    For i = 0 To data.HistoricalUnitCounter
                        .HistoricalUnitObj(i) = data.HistoricalUnitObj(i)
                    Next i
                Else
                    ReDim .HistoricalUnitObj(0)
                    .HistoricalUnitCounter = -1
                End If
            End If
            Dim tmpsu, newsu As Integer
            Dim tmpSFList As SFClass
            tmpsu = -1
            If data.UnitCounter > -1 Then
                For u = 0 To data.UnitCounter
                    If data.UnitObj(u).PreDef > -1 Then
                        newsu = -1
                        ' Looks for a current unit with the same PreDef; if several match, the
                        ' last one wins. A PreDef with no match gets a new unit appended at the
                        ' end.
                        For su = 0 To .UnitCounter
                            If .UnitObj(su).PreDef = data.UnitObj(u).PreDef Then newsu = su
                        Next su
                        If newsu = -1 Then
                            .UnitCounter += 1
                            ReDim Preserve .UnitObj(.UnitCounter)
                            tosu = .UnitCounter
                            .UnitObj(tosu) = New UnitClass(0)
                        Else
                            tosu = newsu
                        End If
                        ' All existing subformations are removed first, backwards so removals do
                        ' not skip entries, so the unit ends up with exactly the file's troops.
                        For i = .UnitObj(tosu).SFCount To 0 Step -1
                            .UnitObj(tosu).RemoveSF(.UnitObj(tosu).SFList(i))
                        Next i
                        .UnitObj(tosu).Name = data.UnitObj(u).Name
                        .UnitObj(tosu).SODefendPercent = data.UnitObj(u).SODefendPercent
                        .UnitObj(tosu).SOInterceptRdnStop = data.UnitObj(u).SOInterceptRdnStop
                        .UnitObj(tosu).SOSupReqPercent = data.UnitObj(u).SOSupReqPercent
                        .UnitObj(tosu).SOReplacementPercent = data.UnitObj(u).SOReplacementPercent
                        .UnitObj(tosu).Supply = data.UnitObj(u).Supply
                        .UnitObj(tosu).IsHQ = data.UnitObj(u).IsHQ
                        .UnitObj(tosu).PreDef = data.UnitObj(u).PreDef
                        ' HQ is reset to -1 because HQ indices in the file need not match units in
                        ' the current data.
                        .UnitObj(tosu).HQ = -1
                        If data.UnitObj(u).SFCount > -1 Then
                            For i = 0 To data.UnitObj(u).SFCount
                                tmp = data.UnitObj(u).SFList(i)
                                tmpSFList = data.SFObj(tmp)
                                ' Subformations are rebuilt through AddTroops3 from the file's
                                ' type, people, quantity, experience, readiness, AP, morale,
                                ' entrenchment and move type, rather than by copying subformation
                                ' indices between the two data sets.
                                game.HandyFunctionsObj.AddTroops3(tosu, tmpSFList.Type, tmpSFList.People, tmpSFList.Qty, tmpSFList.Xp, tmpSFList.Rdn, tmpSFList.Ap, tmpSFList.Mor, -1, tmpSFList.CurrentEntrench, 0, 0, tmpSFList.MoveType, 0)
                                tmpSFList = Nothing
                            Next i
                        End If
                    End If
                Next u
            End If
        End With
        ' The file is zipped again after the import.
        ZipFile(path2)
        data = Nothing
    End Sub

End Class
