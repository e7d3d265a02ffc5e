' Carries out alliance, construction, repair, bridge and readiness orders by changing the shared
' game.Data model directly: regimes, hexes, locations, units and their subformations. Most order
' methods return an OrderResult whose OK flag reports success. The engineering orders follow one
' pattern: take action points from the unit's subformations, add up their EP, then cut each
' subformation's EP by the fraction cost/total EP, capped at 1. Build and RepairLocation end by
' calling LocationProductionPrognosis so production forecasts include the changed location. Many
' limits and slot indexes come from numbered RuleVar entries.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass


#Region "Process new (world)sector related"

    ''' <summary>
    ''' Makes regnr and onregnr allies and returns OK True, or returns "Already Allied" with OK
    ''' False if they already are. A top-level call first spreads the alliance to direct
    ''' subordinates, meaning regimes whose UberRegime is regnr or onregnr. The recursive calls pass
    ''' recurse True, so they do not spread it any further. A subordinate of a subordinate is
    ''' therefore not reached.
    ''' </summary>
    Public Function MakeAlliance(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal recurse As Boolean = False) As OrderResult
        Dim ord As New OrderResult
        Dim anr As Integer, ronregnr As Integer

        ' Only the outer call runs the cascade. The calls nested inside it skip this whole block.
        If recurse = False Then

            For anr = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(anr).UberRegime = regnr Then
                    ' A subordinate of regnr that is already allied with onregnr is skipped
                    ' entirely. That also skips its pairing with onregnr's subordinates in the
                    ' inner loop.
                    If game.Data.RegimeObj(anr).RegimeRel(onregnr) <> 2 Then
                        MakeAlliance(anr, onregnr, HideMessage, True)

                        For ronregnr = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(ronregnr).UberRegime = onregnr Then
                                If game.Data.RegimeObj(anr).RegimeRel(ronregnr) <> 2 Then
                                    MakeAlliance(anr, ronregnr, HideMessage, True)
                                End If
                            End If
                        Next

                    End If
                End If
            Next

            ' Pairs regnr itself with each direct subordinate of onregnr.
            For ronregnr = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(ronregnr).UberRegime = onregnr Then
                    If game.Data.RegimeObj(regnr).RegimeRel(ronregnr) <> 2 Then
                        MakeAlliance(regnr, ronregnr, HideMessage, True)
                    End If
                End If
            Next

        End If

        ' Relation value 2 is treated as allied. This check comes after the cascade, so
        ' subordinates can gain alliances even when the top pair returns "Already Allied".
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2 Then
            ord.ErrorString = "Already Allied"
            ord.OK = False
            Return ord
        Else
            If HideMessage = False Then
                game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " makes alliance with " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
            End If

            ' Both directions are set so the relation stays symmetric, and any offers either
            ' regime had pending to the other are cleared.
            game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2
            game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 2
            game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
            game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0
            ord.OK = True

            Return ord
        End If

    End Function

    ''' <summary>
    ''' Replaces whatever location stands in hex (x, y) with a new one of loctype. When unr is -1
    ''' there is no building unit: regnr defaults to the current turn, no HQ pays supply, and no
    ''' subformation loses AP or EP. When a unit is given, regnr defaults to that unit's regime.
    ''' </summary>
    Public Function Build(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal loctype As Integer, Optional ByVal regnr As Integer = -1) As OrderResult
        Dim ord As New OrderResult, cost As Integer
        Dim locnr As Integer, hqnr As Integer, anr As Integer, v As Single
        Dim sfnr As Integer, ep As Integer
        Dim SupplyNeeded As Integer, sh As Integer, pl As Integer
        Dim pIs As Integer
        ord.OK = True
        '**Get basic info:
        If unr > -1 Then
            If regnr = -1 Then regnr = game.Data.UnitObj(unr).Regime
        Else
            If regnr = -1 Then regnr = game.Data.Turn
        End If

        ' The HQ is the unit itself if it is an HQ, otherwise its superior. It stays -1 when no
        ' unit is given.
        hqnr = -1
        If unr > -1 Then
            If game.Data.UnitObj(unr).IsHQ = True Then
                hqnr = unr
            Else
                hqnr = game.Data.UnitObj(unr).HQ
            End If
        End If

        '**Check existing constructions and remove it if so:
        locnr = game.Data.MapObj(map).HexObj(x, y).Location
        ' pIs keeps the people of the removed location, so a captured populated place keeps its
        ' population type. It overrides every other people setting further down.
        pIs = -1
        If locnr > -1 Then
            pIs = game.Data.LocObj(locnr).People     'If oldloc was captured too, we will not start with 0 of a populated area.
            game.Data.RemoveLoc(locnr)

        End If

        locnr = 0   '**Set to first location

        ' AddLoc adds the new location at index LocCounter. Code further down indexes with
        ' LocCounter rather than locnr, so nothing between here and the end may add another
        ' location.
        game.Data.AddLoc(x, y, map)
        locnr = game.Data.LocCounter
        game.Data.MapObj(map).HexObj(x, y).Location = locnr


        ' Some location types replace the hex's landscape and sprite when built.
        If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
            game.Data.MapObj(map).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
            game.Data.MapObj(map).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
        End If

        game.Data.LocObj(locnr).Type = loctype
        game.Data.LocObj(locnr).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
        ' With RuleVar(819) above 0, new locations start with zero structural points and need
        ' repair.
        If game.Data.RuleVar(819) > 0 Then game.Data.LocObj(locnr).StructuralPts = 0
        If unr > -1 Then
            ' People come from the building unit's regime, which can differ from an explicitly
            ' passed regnr.
            game.Data.LocObj(locnr).People = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People
        Else
            game.Data.LocObj(locnr).People = game.Data.RegimeObj(regnr).People
        End If
        game.Data.LocObj(locnr).HQ = hqnr

        If game.Data.LocTypeObj(loctype).NoHQ = True Then
            game.Data.LocObj(locnr).HQ = -1
        End If

        ' AI-owned locations never get an HQ, whatever hqnr held.
        If game.Data.RegimeObj(regnr).AI = True Then
            game.Data.LocObj(locnr).HQ = -1
        End If

        '**Remove res:
        If game.Data.RegimeObj(regnr).AI = False Then
            If unr > -1 Then
                ' Integer assignment rounds the quotient. For example, SupplyCost 250 with
                ' RuleVar(77) 100 gives 2.5, which rounds to 2.
                SupplyNeeded = game.Data.LocTypeObj(loctype).SupplyCost / game.Data.RuleVar(77)
                ' Walks up the HQ chain until one HQ can pay the whole amount. Payment is never
                ' split across HQs. If no HQ in the chain has enough, no supply is taken and
                ' building still goes ahead.
                Do While hqnr > -1 And SupplyNeeded > 0
                    If game.Data.UnitObj(hqnr).Supply >= SupplyNeeded Then
                        game.Data.UnitObj(hqnr).Supply = game.Data.UnitObj(hqnr).Supply - SupplyNeeded
                        SupplyNeeded = 0
                    Else
                        hqnr = game.Data.UnitObj(hqnr).HQ
                    End If
                Loop
            End If
            ' Up to five regime slot costs are taken. A slot or ResPts can go below zero, since
            ' neither is checked.
            For sh = 0 To 4
                If game.Data.LocTypeObj(loctype).VarType(sh) > -1 Then

                    game.Data.RegimeObj(regnr).RegimeSlot(game.Data.LocTypeObj(loctype).VarType(sh)) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.LocTypeObj(loctype).VarType(sh)) - game.Data.LocTypeObj(loctype).VarQty(sh)
                End If
            Next sh
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.LocTypeObj(loctype).PPCost

            cost = game.Data.LocTypeObj(loctype).EPCost
        End If
        '**Set name:
        game.Data.LocObj(game.Data.LocCounter).Name = game.Data.LocTypeObj(loctype).Name

        ' The people type can come from an area code slot of the hex on map 0. It is used only
        ' when it is a valid index, 0 through PeopleCounter.
        If game.Data.LocTypeObj(loctype).SetPeopleToSlotX > -1 Then
            pl = game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.LocTypeObj(loctype).SetPeopleToSlotX)
            If pl > -1 And pl <= game.Data.PeopleCounter Then
                game.Data.LocObj(game.Data.LocCounter).People = pl
            End If
        End If

        If pIs > -1 Then
            game.Data.LocObj(game.Data.LocCounter).People = pIs
        End If

        ' Only subformations with EP above 0 pay the AP cost. For example, cost 30 with EPs of 40
        ' and 20 gives ep 60 and v 0.5, leaving EPs of 20 and 10.
        If unr > -1 Then
            For sfnr = 0 To game.Data.UnitObj(unr).SFCount
                anr = game.Data.UnitObj(unr).SFList(sfnr)
                If game.Data.SFObj(anr).EP > 0 Then
                    game.Data.SFObj(anr).Ap = game.Data.SFObj(anr).Ap - cost
                    '**Set action points to 0, just in CASE there are some left...
                    If 0 > game.Data.SFObj(anr).Ap Then game.Data.SFObj(anr).Ap = 0
                    ep = ep + game.Data.SFObj(anr).EP
                End If
            Next
            If ep = 0 Then
                v = 0
            Else
                v = cost / ep
            End If
            ' The cap at 1 means a cost above the unit's total EP simply uses up all of its EP.
            If v > 1 Then v = 1

            For sfnr = 0 To game.Data.UnitObj(unr).SFCount
                anr = game.Data.UnitObj(unr).SFList(sfnr)
                game.Data.SFObj(anr).EP = game.Data.SFObj(anr).EP - (game.Data.SFObj(anr).EP * v)
            Next
        End If


        ' Every subformation of every unit in the hex is raised to the minimum entrenchment that
        ' GetMinimumEntrench gives for its unit group there. Entrenchment is never lowered.
        For sfnr = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            anr = game.Data.MapObj(map).HexObj(x, y).UnitList(sfnr)
            For sh = 0 To game.Data.UnitObj(anr).SFCount
                pl = game.Data.UnitObj(anr).SFList(sh)
                If game.Data.SFObj(pl).CurrentEntrench < game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(pl).Type).UnitGroup) Then
                    game.Data.SFObj(pl).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(pl).Type).UnitGroup)
                End If
            Next sh
        Next sfnr

        '*Set autoproduction:
        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.LocCounter).Type).AutoProd > -1 Then
            game.Data.LocObj(game.Data.LocCounter).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(game.Data.LocCounter).Type).AutoProd
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(0) = 100
            game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(1) = 0
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(2) = 0
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(3) = 0
            game.HandyFunctionsObj.UpgradeProduction(game.Data.LocCounter)
        End If

        LocationProductionPrognosis()

        Return ord
    End Function

    ''' <summary>
    ''' Spends the unit's EP to restore structural points, with cost scaled by how damaged the
    ''' location is. It expects a location in the hex whose type has nonzero StructuralPts. Example:
    ''' max 200, current 150, so fr is 0.25. With EPCost 40, cost is 10. A unit EP of 6 repairs 50 ×
    ''' 0.6 = 30 points, bringing the location to 180.
    ''' </summary>
    Public Function RepairLocation(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim ord As New OrderResult
        Dim ap As Integer, locnr As Integer, ToRepair As Integer
        Dim EP As Integer, sfnr As Integer, v As Integer, loctype As Integer, fr As Single
        Dim cost As Integer, RepairStructPts As Integer
        ord.OK = True

        locnr = game.Data.MapObj(map).HexObj(x, y).Location
        loctype = game.Data.LocObj(locnr).Type
        fr = 1 - (game.Data.LocObj(locnr).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts)
        cost = game.Data.LocTypeObj(loctype).EPCost * fr
        ' The minimum of 1 makes an undamaged location still cost something, and keeps the ap/cost
        ' division below from dividing by zero.
        If cost = 0 Then cost = 1

        '** First: Total amount of EP:
        ap = game.HandyFunctionsObj.GetUnitEP(unr)

        ' The unit spends no more EP than the repair needs. A partial amount repairs a matching
        ' share of the damage.
        If ap > cost Then
            ap = cost
        End If
        '**Calculate effect of the set of points:
        fr = ap / cost
        ' Assigning to an Integer rounds the repaired amount. The check below keeps the total from
        ' going over the type's maximum.
        RepairStructPts = (game.Data.LocTypeObj(loctype).StructuralPts - game.Data.LocObj(locnr).StructuralPts) * fr

        game.EditObj.FeedBackString = game.EditObj.FeedBackString & "We repaired " & Str(RepairStructPts) & " structural points of dammage."

        game.Data.LocObj(locnr).StructuralPts = game.Data.LocObj(locnr).StructuralPts + RepairStructPts
        If game.Data.LocObj(locnr).StructuralPts > game.Data.LocTypeObj(loctype).StructuralPts Then game.Data.LocObj(locnr).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts

        ' Unlike Build, every subformation loses the spent amount as AP, whether or not it has EP.
        ToRepair = ap
        For sfnr = 0 To game.Data.UnitObj(unr).SFCount
            v = game.Data.UnitObj(unr).SFList(sfnr)
            game.Data.SFObj(v).Ap = game.Data.SFObj(v).Ap - ToRepair
            '** Set action points to 0, just in CASE there are some left...
            If 0 > game.Data.SFObj(v).Ap Then game.Data.SFObj(v).Ap = 0
            EP = EP + game.Data.SFObj(v).EP
        Next

        If EP = 0 Then
            fr = 0
        Else
            ' EP is then reduced by the same spent/total-EP fraction used in Build, capped at 1.
            fr = ToRepair / EP
        End If
        If fr > 1 Then fr = 1

        '** Reduce SF EP value if applicable:
        For sfnr = 0 To game.Data.UnitObj(unr).SFCount
            v = game.Data.UnitObj(unr).SFList(sfnr)
            game.Data.SFObj(v).EP = game.Data.SFObj(v).EP - (game.Data.SFObj(v).EP * fr)
        Next

        LocationProductionPrognosis()

        Return ord
    End Function

    ''' <summary>
    ''' Records the current landscape, owner and sprite of every hex on every map as what regimes
    ''' regnr last saw. The loops include MapWidth and MapHeight as the last indexes.
    ''' </summary>
    Public Function SetInitialPeek(ByVal regnr As Integer)
        Dim x As Integer, y As Integer, map As Integer

        For map = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(map).MapWidth
                For y = 0 To game.Data.MapObj(map).MapHeight
                    game.Data.MapObj(map).HexObj(x, y).LastLT(regnr) = game.Data.MapObj(map).HexObj(x, y).LandscapeType
                    game.Data.MapObj(map).HexObj(x, y).LastReg(regnr) = game.Data.MapObj(map).HexObj(x, y).Regime
                    game.Data.MapObj(map).HexObj(x, y).LastSpr(regnr) = game.Data.MapObj(map).HexObj(x, y).SpriteNr
                Next y
            Next x
        Next map

    End Function

    ''' <summary>
    ''' Builds a bridge and/or road across side facing (0-based) of hex (x, y) and moves the unit
    ''' into the neighbouring hex. The cost in engineer points comes from the neighbour's landscape
    ''' type.
    ''' </summary>
    Public Function BuildInfra(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As OrderResult
        Dim ap As Integer, EP As Integer
        Dim sfnr As Integer
        Dim act As Boolean, act2 As Boolean, retext As String
        Dim nuloc As Coordinate, facing2 As Integer
        Dim lt As Integer, ltcost As Integer, cost As Integer, ord As New OrderResult
        Dim n As Coordinate, fr As Single
        ord.OK = True
        '* Standard operational stuff:
        nuloc = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        lt = game.Data.MapObj(map).HexObj(nuloc.x, nuloc.y).LandscapeType

        ' A river on that side means a bridge is built. Its cost is the landscape road modifier ×
        ' bridge EPCost × the river's bridge modifier.
        If game.Data.MapObj(map).HexObj(x, y).RiverType(facing) > -1 Then
            cost = game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier
            act = True
        End If

        ' With no road, the default road type RuleVar(32) is laid. A road of type RuleVar(821) is
        ' upgraded to RuleVar(820) when that is set. Because of the cost = 0 tests, a bridge cost
        ' always wins over a road cost.
        If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
            If cost = 0 Then cost = game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost
            act2 = True
        Else
            If game.Data.RuleVar(821) = game.Data.MapObj(map).HexObj(x, y).RoadType(facing) And game.Data.RuleVar(820) > -1 Then
                If cost = 0 Then cost = game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.RoadTypeObj(game.Data.RuleVar(820)).EPCost
                act2 = True
            End If
        End If

        nuloc = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        ' ltcost is the move AP cost before building (last argument 1). ap, at the second call
        ' further down (last argument 2), is the cost after building. Engineer subformations pay
        ' ltcost and all others pay ap.
        n = game.HandyFunctionsObj.MoveApCostPreview(unr, x, y, map, nuloc.x, nuloc.y, nuloc.map, False, False, False, False, False, False, False, False, -1, 0, 1)
        ltcost = n.x
        '* Add bridge if applic.:
        If act = True Then
            ' facing2 is the matching side seen from the neighbour, converted to 0-based. Bridges
            ' and roads are stored on both hexes so either side reads the same.
            facing2 = game.HandyFunctionsObj.HexFacing(nuloc.x, nuloc.y, nuloc.map, x, y, map) - 1
            game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = True
            game.Data.MapObj(map).HexObj(nuloc.x, nuloc.y).Bridge(facing2) = True
            ' RuleVar(822) selects a regime slot, which is charged RuleVar(825) times the river's
            ' bridge modifier.
            If game.Data.RuleVar(822) > -1 Then
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) - (game.Data.RuleVar(825) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier)
            End If
        End If
        '* Add road if applic.:
        If act2 = True Then
            facing2 = game.HandyFunctionsObj.HexFacing(nuloc.x, nuloc.y, nuloc.map, x, y, map) - 1
            ' When a bridge is being built, an existing road is kept and not upgraded. The road
            ' charge RuleVar(823) still applies, even if the road already existed.
            If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Or act = True Then
                If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
                    game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = game.Data.RuleVar(32)
                    game.Data.MapObj(map).HexObj(nuloc.x, nuloc.y).RoadType(facing2) = game.Data.RuleVar(32)
                End If
                If game.Data.RuleVar(822) > -1 Then
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) - (game.Data.RuleVar(823))
                End If
            Else
                ' An upgrade without a river sets both sides to RuleVar(820) and charges
                ' RuleVar(824).
                game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = game.Data.RuleVar(820)
                game.Data.MapObj(map).HexObj(nuloc.x, nuloc.y).RoadType(facing2) = game.Data.RuleVar(820)
                If game.Data.RuleVar(822) > -1 And act = False Then
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) - (game.Data.RuleVar(824))
                End If
            End If
        End If

        n = game.HandyFunctionsObj.MoveApCostPreview(unr, x, y, map, nuloc.x, nuloc.y, nuloc.map, False, False, False, False, False, False, False, False, -1, 0, 2)
        ap = n.x

        '* First: Total amount of EP:
        For sfnr = 0 To game.Data.UnitObj(unr).SFCount
            ' facing is reused here as a subformation index, so the side number cannot be used
            ' after this loop.
            facing = game.Data.UnitObj(unr).SFList(sfnr)
            If game.Data.SFTypeObj(game.Data.SFObj(facing).Type).EP > 0 Then
                game.Data.SFObj(facing).Ap = game.Data.SFObj(facing).Ap - ltcost
            Else
                game.Data.SFObj(facing).Ap = game.Data.SFObj(facing).Ap - ap
            End If
            EP = EP + game.Data.SFObj(facing).EP
        Next

        '* Calculate effect of the set of points:
        If EP = 0 Then fr = 0 Else fr = cost / EP

        If fr > 1 Then fr = 1

        '* Reduce SF EP value if applicable:
        For sfnr = 0 To game.Data.UnitObj(unr).SFCount
            facing = game.Data.UnitObj(unr).SFList(sfnr)
            game.Data.SFObj(facing).EP = game.Data.SFObj(facing).EP - (game.Data.SFObj(facing).EP * fr)
        Next

        ' The unit moves one hex: it leaves the origin list, the step counter goes up, history is
        ' logged at both hexes, and recon and ZOC are updated. Map is not changed because the
        ' neighbour is on the same map.
        game.Data.MapObj(map).HexObj(x, y).RemoveUnitFromList(unr)
        game.Data.StepNr = game.Data.StepNr + 1

        retext = game.Data.UnitObj(unr).Name & " Constructs road..."
        game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.Turn, 2, 0, unr, Nothing, -1, retext, -1)

        game.Data.MapObj(map).HexObj(nuloc.x, nuloc.y).AddUnitToList(unr)
        game.Data.UnitObj(unr).X = nuloc.x
        game.Data.UnitObj(unr).Y = nuloc.y

        retext = ""
        game.HandyFunctionsObj.HistoryAddHex(nuloc.x, nuloc.y, nuloc.map, game.Data.Turn, 2, 0, unr, Nothing, -1, retext, -1)
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(x, y, map, nuloc.x, nuloc.y, nuloc.map, game.Data.UnitObj(unr).Regime, unr, True, True, True, 0)

        '----------------'
        'Feedback string:
        '----------------'
        game.EditObj.FeedBackString = ""

        If act = True Then game.EditObj.FeedBackString = "Bridge constructed! Cost was " & Trim(Str(ltcost)) & " action points and " & Trim(Str(cost)) & " engineer points."

        ' The conquest card is read from the origin hex. AI regimes play it at once, while human
        ' players have it queued in DoCardSlot.
        If game.Data.MapObj(map).HexObj(x, y).CardUponConquest > -1 Then
            game.EditObj.AreaX = x
            game.EditObj.AreaY = y
            game.EditObj.AreaMap = map
            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                PlayCard(game.Data.MapObj(map).HexObj(x, y).CardUponConquest)
            Else
                game.EditObj.DoCardSlot = game.Data.MapObj(map).HexObj(x, y).CardUponConquest
            End If
        End If

        ' A positive RuleVar(843) names an event to check after each build.
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), -1, -1, -1, -1, -1, -1, -1, -1)
        End If

        Return ord
    End Function

    ''' <summary>
    ''' Tries to destroy the bridge on side facing by comparing two random rolls. Success or
    ''' failure, every subformation loses 50 AP (not below 0) and all its EP. On success OK is True,
    ''' the bridge is removed from both hexes, and the history text records it.
    ''' </summary>
    Public Function BlowBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As OrderResult
        Dim nn As Integer, facing2 As Integer
        Dim bs As Integer, ord As New OrderResult, n As Coordinate
        '*Blow points....
        n = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        facing2 = game.HandyFunctionsObj.HexFacing(n.x, n.y, n.map, x, y, map) - 1

        bs = Int(game.HandyFunctionsObj.GetBlowBridgePts(unr))

        Dim v As Integer
        ' The bridge's defence is RuleVar(7) × the river's bridge modifier, truncated.
        v = Int(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier)


        '* Standardized formula....!
        Dim blowscore As Integer, bridgedef As Integer, blowmax As Integer
        Dim bsold As Integer, blowdefoldmax As Integer
        blowmax = bs
        blowdefoldmax = v

        ' Each score is uniform from 0 to max-1. Example: blow points 80 against defence 50 gives
        ' a roll of 0–79 against 0–49. Ties count as success, so two zero maxima always destroy
        ' the bridge.
        blowscore = Int(bs * Rnd())
        bridgedef = Int(v * Rnd())

        '* Monitor!
        game.EditObj.FeedBackString = "Blow attempt score = " & Str(blowscore) & " (max " & Trim(Str(blowmax)) & "), Bridge def score = " & Str(bridgedef) & " (max " & Trim(Str(blowdefoldmax)) & ")"

        If blowscore >= bridgedef Then
            game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = False
            game.Data.MapObj(map).HexObj(n.x, n.y).Bridge(facing2) = False
            For bsold = 0 To game.Data.UnitObj(unr).SFCount
                nn = game.Data.UnitObj(unr).SFList(bsold)
                game.Data.SFObj(nn).Ap = game.Data.SFObj(nn).Ap - 50
                game.Data.SFObj(nn).EP = 0

                '** Set action points to 0, just in CASE there are some left...
                If 0 > game.Data.SFObj(nn).Ap Then game.Data.SFObj(nn).Ap = 0
            Next

            game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Bridge destroyed."
            ord.OK = True

            game.Data.StepNr = game.Data.StepNr + 1
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, "Bridge is blown.", -1)
        Else
            For bsold = 0 To game.Data.UnitObj(unr).SFCount
                nn = game.Data.UnitObj(unr).SFList(bsold)
                game.Data.SFObj(nn).Ap = game.Data.SFObj(nn).Ap - 50
                game.Data.SFObj(nn).EP = 0

                '** Set action points to 0, just in CASE there are some left...
                If 0 > game.Data.SFObj(nn).Ap Then game.Data.SFObj(nn).Ap = 0
            Next

            game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Bridge survives."
            ord.OK = False
            game.Data.StepNr = game.Data.StepNr + 1

            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, "Failed attempt to blow bridge.", -1)
        End If

        Return ord


    End Function

    ''' <summary>
    ''' Caps the readiness of naval subformations (Theater 1) in a port and air subformations
    ''' (Theater 2) at an airfield. The cap is the location's structural percentage, never below
    ''' RuleVar(60). Units off the map, with X or Y of -1, are skipped.
    ''' </summary>
    Public Sub MaxReadinessRule(ByVal unr As Integer)

        Dim hcx As Integer, hcy As Integer, hcmap As Integer, locnr As Integer, loctype As Integer, sfcount As Integer
        Dim sfnr, sfid As Integer, availrdn As Integer, hcstruct As Integer, hcmaxstruct As Integer

        hcx = game.Data.UnitObj(unr).X
        hcy = game.Data.UnitObj(unr).Y
        hcmap = game.Data.UnitObj(unr).Map

        If hcx = -1 Or hcy = -1 Then Exit Sub

        locnr = game.Data.MapObj(hcmap).HexObj(hcx, hcy).Location
        If locnr > -1 Then
            loctype = game.Data.LocObj(locnr).Type
            hcstruct = game.Data.LocObj(locnr).StructuralPts
            hcmaxstruct = game.Data.LocTypeObj(loctype).StructuralPts
            ' Example: 60 of 200 points gives 30. With RuleVar(60) at 50 the cap becomes 50, so a
            ' Rdn of 80 drops to 50. A type with no structural maximum counts as 100.
            If hcmaxstruct > 0 Then availrdn = Int(100 * (hcstruct / hcmaxstruct)) Else availrdn = 100

            If availrdn < game.Data.RuleVar(60) Then availrdn = game.Data.RuleVar(60)

            ' At 100 percent no cap is applied. A subformation's readiness is only ever lowered
            ' here, never raised.
            If availrdn < 100 Then
                For sfcount = 0 To game.Data.UnitObj(unr).SFCount
                    sfnr = game.Data.UnitObj(unr).SFList(sfcount)
                    sfid = game.Data.SFObj(sfnr).Type
                    If game.Data.LocTypeObj(loctype).IsPort = True Then
                        If game.Data.SFTypeObj(sfid).Theater = 1 Then
                            If game.Data.SFObj(sfnr).Rdn > availrdn Then
                                game.Data.SFObj(sfnr).Rdn = availrdn
                            End If
                        End If
                    End If

                    If game.Data.LocTypeObj(loctype).IsAirfield = True Then
                        If game.Data.SFTypeObj(sfid).Theater = 2 Then
                            If game.Data.SFObj(sfnr).Rdn > availrdn Then
                                game.Data.SFObj(sfnr).Rdn = availrdn
                            End If
                        End If
                    End If
                Next

            End If

            If availrdn < game.Data.RuleVar(60) Then
                availrdn = game.Data.RuleVar(60)
            End If

        End If

    End Sub

#End Region

End Class
