' Event commands that change game state on the map chosen by game.EditObj.EventMap: they pass
' whole area-coded regions to a regime, disband subformations, damage, create or retype locations,
' edit terrain, rivers, roads and bridges, set global modifiers and AI values, and hand out supply
' to HQs. Every handler takes five event parameters, and some of them are not read. Edge features
' are stored on both hexes that share a side, so the river, road, bridge and sea handlers also
' write the facing side of the neighbouring hex. ExecGiveSupply first runs a move prediction that
' fills game.EditObj.TempValue, and only then reads those values.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Hands each land hex whose AreaCode in slot areaslot equals areacode, and whose owner is not
    ''' toregnr, over to toregnr. Units there from regimes not allied to toregnr are handled by
    ''' unitstoareacode: -1 deletes them, 0 or more moves them to the old owner's hexes that carry
    ''' that code, and below -1 makes them change regime. After the map pass, production at every
    ''' location that toregnr owns is checked again.
    ''' </summary>
    Public Sub ExecJoinArea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal toregnr As Integer, ByVal unitstoareacode As Integer, ByVal datastring As String)
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim i As Integer
        Dim n As Integer
        Dim viewx As Integer
        Dim viewy As Integer
        Dim dist As Integer
        Dim slist2 As SimpleList
        Dim id As Integer
        Dim id2 As Integer

        'Now join the areas 
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Hexes that toregnr already owns are skipped, so running the event twice changes
                ' nothing more.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime <> toregnr AndAlso game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                    'Join area to relation 
                    'probably change that hex and its units to the regime as well 
                    'Only if its a land hex 
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = False Then
                        'First change regime of the units 
                        If unitstoareacode = -1 Then
                            'Delete all units on hexes changing control 
                            For c = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                'Delete units of regimes not changing 
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).Regime, toregnr, False) = False Then
                                    ' Before a unit is deleted, the Qty of each of its
                                    ' subformations is added to its regime's SLoss for that type
                                    ' and the current round. The deletion therefore counts as a
                                    ' loss.
                                    For i = 0 To game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).SFCount
                                        n = game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).SFList(i)
                                        game.Data.RegimeObj(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).Regime).SLoss(game.Data.SFObj(n).Type, game.Data.Round) += game.Data.SFObj(n).Qty
                                    Next i
                                    ' The unit loop runs from UnitCounter down to 0, so entries
                                    ' not yet visited stay in place if removal compacts the hex's
                                    ' list.
                                    game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c), game)
                                    game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1)
                                End If
                            Next c
                        ElseIf unitstoareacode > -1 Then
                            'Move units to the hexes with the given areacode in the area slot
                            slist2 = New SimpleList
                            ' id is only a running key for the candidate list, starting at 1.
                            id = 0
                            For viewx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                                For viewy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                                    ' A candidate hex must carry unitstoareacode in the same slot
                                    ' and still belong to the regime that is losing the hex being
                                    ' processed.
                                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(viewx, viewy).AreaCode(areaslot) = unitstoareacode Then
                                        'Valid target 
                                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(viewx, viewy).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                                            ' The candidate weight is the hex distance plus 10 for
                                            ' each unit already on that hex in map 0. For example,
                                            ' a hex 3 away holding 2 units (UnitCounter 1) scores
                                            ' 3 + 10*2 = 23, while an empty hex 12 away scores 12.
                                            dist = game.HandyFunctionsObj.Distance(x, y, game.EditObj.EventMap, viewx, viewy, game.EditObj.EventMap, 9999)
                                            If game.Data.MapObj(0).HexObj(viewx, viewy).UnitCounter > -1 Then
                                                dist += 10 * (game.Data.MapObj(0).HexObj(viewx, viewy).UnitCounter + 1)
                                            End If
                                            id += 1
                                            slist2.Add(id, dist, viewx, viewy)
                                        End If
                                    End If
                                Next viewy
                            Next viewx
                            ' After the sort, entry 0 is taken as the default destination for each
                            ' unit to be moved.
                            slist2.Sort()
                            If slist2.Counter > -1 Then
                                id2 = 0
                                ' If the candidate list is empty, the else branch below deletes
                                ' the units instead.
                                For c = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                    viewx = slist2.Data1(0)
                                    viewy = slist2.Data2(0)
                                    ' id2 is reset for every unit, so the weight bump below goes
                                    ' to entry 0 unless a hero match changed it.
                                    id2 = 0
                                    id = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(id).Regime, toregnr, False) = False Then
                                        'Hero join !!! - not allies
                                        If game.Data.UnitObj(id).Historical > -1 Then
                                            For i = 0 To slist2.Counter
                                                For n = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(slist2.Data1(i), slist2.Data2(i)).UnitCounter
                                                    ' dist is reused here to hold a unit index on the
                                                    ' candidate hex, not a distance.
                                                    dist = game.Data.MapObj(game.EditObj.EventMap).HexObj(slist2.Data1(i), slist2.Data2(i)).UnitList(n)
                                                    If game.Data.UnitObj(dist).Historical = game.Data.UnitObj(id).Historical Then
                                                        viewx = slist2.Data1(i)
                                                        viewy = slist2.Data2(i)
                                                        id2 = i
                                                        ' Setting i past slist2.Counter, together with Exit
                                                        ' For, leaves both search loops at the first match.
                                                        i = slist2.Counter + 1
                                                        Exit For
                                                    End If
                                                Next n
                                            Next i
                                        End If
                                        ' Called with the unit's current position and the
                                        ' destination before the unit is taken off its hex or its
                                        ' X/Y change.
                                        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(id).X, game.Data.UnitObj(id).Y, game.Data.UnitObj(id).Map, viewx, viewy, game.EditObj.EventMap, game.Data.UnitObj(id).Regime, id, False, False, True, 0)
                                        ' The unit keeps its regime. It moves from the source hex
                                        ' list to the destination list, and each step is logged in
                                        ' the hex history.
                                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(id)
                                        game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1)
                                        game.Data.MapObj(game.EditObj.EventMap).HexObj(viewx, viewy).AddUnitToList(id)
                                        game.HandyFunctionsObj.HistoryAddHex(viewx, viewy, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit added", -1)
                                        ' Only X and Y are updated. The destination is on the
                                        ' event map, the same map the unit is taken from.
                                        game.Data.UnitObj(id).X = viewx
                                        game.Data.UnitObj(id).Y = viewy
                                        ' Any AI plan and goal are cleared, because they were made
                                        ' for the old position.
                                        game.Data.UnitObj(id).AIPlanRef = Nothing
                                        game.Data.UnitObj(id).AIUnitGoal = 0
                                        With slist2
                                            ' Adding 10 to the chosen entry and sorting again
                                            ' makes that hex count as holding one more unit, the
                                            ' same as the 10-per-unit penalty above. Later units
                                            ' are therefore spread over the targets.
                                            .Weight(id2) += 10
                                        End With
                                        slist2.Sort()
                                    End If
                                Next c
                            Else
                                'No target hexes: delete units of regimes not changing 
                                For c = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                    ' With no target hexes this works the same as the delete
                                    ' branch: subformation quantities are booked as losses, then
                                    ' the unit is removed.
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).Regime, toregnr, False) = False Then
                                        For i = 0 To game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).SFCount
                                            n = game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).SFList(i)
                                            game.Data.RegimeObj(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).Regime).SLoss(game.Data.SFObj(n).Type, game.Data.Round) += game.Data.SFObj(n).Qty
                                        Next i
                                        game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c), game)
                                        game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1)
                                    End If
                                Next c
                            End If
                        Else
                            ' When unitstoareacode is below -1, units stay where they are and only
                            ' non-allied ones are switched to toregnr.
                            For c = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                id = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(id).Regime, toregnr, False) = False Then
                                    'Change regime of units 
                                    game.Data.UnitObj(id).Regime = toregnr
                                End If
                            Next c
                        End If

                        ' The hex changes owner after its units are handled, so the target search
                        ' above still sees the old owner on this hex.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = toregnr
                        ' The new owner gets full recon on the hex. MaxRecon is raised only when
                        ' it is currently toregnr's turn.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(toregnr) = 999
                        If (game.Data.Turn = toregnr) And (toregnr <> -1) Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).MaxRecon = 999

                        'Reset production 
                        c = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        ' A location on the hex loses all four production slots (Production -1
                        ' marks an empty slot) and its HQ link.
                        If c > -1 Then
                            n = 0
                            Do
                                game.Data.LocObj(c).ProdPercent(n) = 0
                                game.Data.LocObj(c).ProdPointRemainder(n) = 0
                                game.Data.LocObj(c).ProdPercent(n) = 0
                                game.Data.LocObj(c).Production(n) = -1
                                n += 1
                            Loop Until n > 3
                            game.Data.LocObj(c).HQ = -1
                        End If
                    End If
                End If
            Next y
        Next x

        'Check production for all locations
        For c = 0 To game.Data.LocCounter
            ' This checks every location whose hex on map 0 belongs to toregnr, not only the ones
            ' just taken over. Each filled slot from 0 to 3 that toregnr cannot produce is
            ' cleared.
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(c).X, game.Data.LocObj(c).Y).Regime = toregnr Then
                y = 0
                Do
                    If game.Data.LocObj(c).Production(y) > -1 Then
                        Dim produceitemresult As CanProduceItemResult = game.HandyFunctionsObj.CanProduceItem(c, toregnr, game.Data.LocObj(c).Production(y), -1, False, True)
                        If produceitemresult.result = False Then
                            'reset production 
                            game.Data.LocObj(c).ProdPercent(y) = 0
                            game.Data.LocObj(c).ProdPointRemainder(y) = 0
                            game.Data.LocObj(c).ProdPercent(y) = 0
                            game.Data.LocObj(c).Production(y) = -1
                        End If
                    End If

                    y += 1
                Loop Until y > 3
            End If
        Next c

    End Sub
    ''' <summary>
    ''' Removes from regime regnr's units every subformation whose People equals pplnr, or every
    ''' subformation when pplnr is -1. Each quantity is booked to SLoss for the current round. Units
    ''' are walked from the highest index down, and so are subformation lists, so removals do not
    ''' skip any entries.
    ''' </summary>
    Public Sub ExecDisbandUnits(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        'Delete all units of "people X" belonging to regime or all units of regime 
        Dim c As Integer
        Dim i As Integer
        Dim n As Integer
        Dim x As Integer
        For c = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(c).Regime = regnr Then
                ' n keeps the subformation count from before removal. A unit that had none to
                ' begin with (n = -1) is kept, and only a unit emptied by this call is removed.
                n = game.Data.UnitObj(c).SFCount
                If n > -1 Then
                    For i = game.Data.UnitObj(c).SFCount To 0 Step -1
                        x = game.Data.UnitObj(c).SFList(i)
                        If game.Data.SFObj(x).People = pplnr Or pplnr = -1 Then
                            game.Data.RegimeObj(regnr).SLoss(game.Data.SFObj(x).Type, game.Data.Round) += game.Data.SFObj(x).Qty
                            game.Data.RemoveSF(x)
                        End If
                    Next i
                End If
                'If not units left - then remove the unit
                If (n > -1) And (game.Data.UnitObj(c).SFCount = -1) Then
                    game.Data.RemoveUnit(c, game)
                End If
            End If
        Next c

    End Sub
    ''' <summary>
    ''' Flips DipBlock, so two calls bring back the original setting.
    ''' </summary>
    Public Sub ExecChangeDipBlock(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).DipBlock = Not game.Data.RegimeObj(regnr).DipBlock
    End Sub
    ''' <summary>
    ''' Does something only on a hex with a location. After DoStrucPtsDammage, StructuralPts is
    ''' capped at the location type's maximum.
    ''' </summary>
    Public Sub ExecDoStructuralDammage(ByVal x As Integer, ByVal y As Integer, ByVal dammpts As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim locid As Integer
        locid = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
        If locid > -1 Then
            game.HandyFunctionsObj.DoStrucPtsDammage(x, y, game.EditObj.EventMap, dammpts, True, False)
            If game.Data.LocTypeObj(game.Data.LocObj(locid).Type).StructuralPts < game.Data.LocObj(locid).StructuralPts Then game.Data.LocObj(locid).StructuralPts = game.Data.LocTypeObj(game.Data.LocObj(locid).Type).StructuralPts
        End If
    End Sub
    ''' <summary>
    ''' v must be a valid landscape type index from 0 to LandscapeTypeCounter; any other value
    ''' leaves the hex unchanged. Turning a hex into sea removes roads, rivers and bridges on all
    ''' six sides, on both this hex and its neighbours.
    ''' </summary>
    Public Sub ExecSetLT(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)
        If (v > -1) And (v <= game.Data.LandscapeTypeCounter) Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = v
            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea Then
                'Remove river/bridges etc 
                Dim a As Integer
                For a = 0 To 5
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(a) = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(a) = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(a) = False
                    'Neighbouring hex
                    Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, a + 1)
                    If c.onmap Then
                        ' The neighbour's facing side is the opposite side, (a + 3) mod 6. For
                        ' example, side 4 gives 7 - 6 = 1.
                        Dim viewdirection As Integer = a + 3
                        If viewdirection > 5 Then viewdirection -= 6
                        game.Data.MapObj(c.map).HexObj(c.x, c.y).RoadType(viewdirection) = -1
                        game.Data.MapObj(c.map).HexObj(c.x, c.y).RiverType(viewdirection) = -1
                        game.Data.MapObj(c.map).HexObj(c.x, c.y).Bridge(viewdirection) = False
                    End If
                Next

            End If
        End If
    End Sub
    ''' <summary>
    ''' v is checked against the sprite count of the hex's current landscape type. When both the
    ''' type and the sprite change, the type has to be set first.
    ''' </summary>
    Public Sub ExecSetSprite(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)
        If (v > -1) And (v <= game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).BasicSpriteCounter) Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = v

        End If
    End Sub
    ''' <summary>
    ''' Writes v into area slot code. ExecJoinArea matches regions by these slot values.
    ''' </summary>
    Public Sub ExecSetSlot(ByVal x As Integer, ByVal y As Integer, ByVal code As Integer, ByVal v As Integer, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(code) = v
    End Sub
    ''' <summary>
    ''' The percentage is stored as a factor, so 150 becomes 1.5.
    ''' </summary>
    Public Sub ExecChangecombatMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        'Modify combat mod for a given people and unittype 
        game.Data.PeopleObj(pplnr).BattleForMod(pplgroup) = newpercent / 100
    End Sub
    ''' <summary>
    ''' Unlike the combat mod above, this percent is stored as given, not divided by 100.
    ''' </summary>
    Public Sub ExecMoveModifier(ByVal movetype As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.MoveTypePenalty(movetype) = percent

    End Sub
    Public Sub ExecCombatModifier(ByVal unittype As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.UnitTypePenalty(unittype) = percent

    End Sub
    ''' <summary>
    ''' r, g and b go into WheaterColor indexes 0, 1 and 2.
    ''' </summary>
    Public Sub ExecWheater(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.WheaterColor(0) = r
        game.Data.WheaterColor(1) = g
        game.Data.WheaterColor(2) = b
    End Sub
    ''' <summary>
    ''' Every side whose river equals oldriver gets newriver, and the neighbour across that side is
    ''' updated too. HexFacing returns a side from 1 to 6, hence i - 1. The neighbour is looked up
    ''' on the event map.
    ''' </summary>
    Public Sub ExecChangeRiver(ByVal x As Integer, ByVal y As Integer, ByVal oldriver As Integer, ByVal newriver As Integer, ByVal datastring As String)
        Dim c As Integer

        For c = 0 To 5
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(c) = oldriver Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(c) = newriver
                Dim cr As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, c + 1)
                If cr.onmap = True Then
                    Dim i As Integer = game.HandyFunctionsObj.HexFacing(cr.x, cr.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(cr.x, cr.y).RiverType(i - 1) = newriver
                End If
            End If
        Next c
    End Sub
    ''' <summary>
    ''' Works like ExecChangeRiver, but on RoadType: each side that has oldroad becomes newroad on
    ''' both hexes.
    ''' </summary>
    Public Sub ExecChangeRoad(ByVal x As Integer, ByVal y As Integer, ByVal oldroad As Integer, ByVal newroad As Integer, ByVal datastring As String)
        Dim c As Integer
        For c = 0 To 5
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(c) = oldroad Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(c) = newroad
                Dim cr As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, c + 1)
                If cr.onmap = True Then
                    Dim i As Integer = game.HandyFunctionsObj.HexFacing(cr.x, cr.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(cr.x, cr.y).RoadType(i - 1) = newroad
                End If
            End If
        Next c

    End Sub
    ''' <summary>
    ''' direction is a side from 0 to 5. bridge -1 removes the bridge and any other value places
    ''' one. The neighbour's facing side is set first when it is on the map, then this hex's side.
    ''' </summary>
    Public Sub ExecChangeBridge(ByVal x As Integer, ByVal y As Integer, ByVal direction As Integer, ByVal bridge As Integer, ByVal datastring As String)
        Dim c2 As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, direction + 1)
        If c2.onmap = True Then
            Dim i As Integer = game.HandyFunctionsObj.HexFacing(c2.x, c2.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
            i -= 1
            If bridge = -1 Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(c2.x, c2.y).Bridge(i) = False
            Else
                game.Data.MapObj(game.EditObj.EventMap).HexObj(c2.x, c2.y).Bridge(i) = True
            End If
        End If

        If bridge = -1 Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(direction) = False
        Else
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(direction) = True
        End If
    End Sub
    ''' <summary>
    ''' regnr -1 writes aivp into layer 0 of the AIVP map for every regime. Otherwise only that
    ''' regime's layer 0 is set.
    ''' </summary>
    Public Sub ExecChangeAIVP(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal aivp As Integer, ByVal datastring As String)
        Dim c As Integer

        If regnr = -1 Then
            For c = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(c).AIVP(0).Value(x, y) = aivp
            Next c
        Else
            game.Data.RegimeObj(regnr).AIVP(0).Value(x, y) = aivp
        End If

    End Sub
    ''' <summary>
    ''' loctype -1 removes any location on the hex. If the hex has no location, a new one of loctype
    ''' is created. Otherwise the existing one is retyped and keeps its share of structural points.
    ''' </summary>
    Public Sub ExecChangeLocType(ByVal x As Integer, ByVal y As Integer, ByVal loctype As Integer, ByVal ppl As Integer, ByVal datastring As String)
        Dim r As Integer
        Dim ldif As Single
        Dim ln As Integer
        Dim newname As String
        Dim nr As Integer
        Dim nameidx As Integer
        Dim sid As Integer
        Dim found As Integer
        Dim c As Integer
        r = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        If loctype = -1 Then
            'Remove loc
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                game.Data.RemoveLoc(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location)
            End If
        ElseIf game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location = -1 Then
            'add
            'add hex to loc
            game.Data.AddLoc(x, y, 0)
            'add loc to hex
            game.Data.LocObj(game.Data.LocCounter).Type = loctype
            ' The code addresses the new location at index LocCounter, so it relies on AddLoc
            ' placing it last.
            game.Data.LocObj(game.Data.LocCounter).People = ppl
            game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
            ' Linking the hex to the new index is what lets other code find the location from the
            ' hex.
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location = game.Data.LocCounter
            'Landscape type
            If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
                ' Here only OverdrawLTNr must be set. The replace branch below also requires
                ' OverdrawSpriteNr.
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
            End If

            'Special picture 
            If game.Data.LocTypeObj(loctype).PictureLT > -1 And game.Data.LocTypeObj(loctype).PictureSprite > -1 Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = game.Data.LocTypeObj(loctype).PictureLT
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = game.Data.LocTypeObj(loctype).PictureSprite
            End If
            ' The name defaults to the hex name. A datastring longer than one character overrides
            ' it, and a single character is ignored.
            game.Data.LocObj(game.Data.LocCounter).Name = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Name
            If Len(datastring) > 1 Then game.Data.LocObj(game.Data.LocCounter).Name = datastring
            'Check for autoprod 
            If game.Data.LocTypeObj(loctype).AutoProd > -1 Then
                ' AutoProd sets production slot 0 to that item at 100 percent.
                game.Data.LocObj(game.Data.LocCounter).ProdPercent(0) = 100
                game.Data.LocObj(game.Data.LocCounter).Production(0) = game.Data.LocTypeObj(loctype).AutoProd
            End If
            ' The production prognosis is worked out again once production may have changed.
            game.ProcessingObj.LocationProductionPrognosis()
            ' A datastring containing "random" in any case picks the name from a string list. Its
            ' ID is the numeric value of the text from the seventh character on, so "random12"
            ' gives ID 12.
            If InStr(LCase$(datastring), "random") > 0 Then
                newname = ""

                nr = 0
                ' Up to 1000 draws are made to find a name that no location has yet. If all of
                ' them collide, the last name drawn is used anyway.
                Do While nr < 1000 'Safeguard 
                    nr += 1
                    sid = Val(Mid$(datastring, 7, datastring.Length - 6))
                    nameidx = game.ProcessingObj.GetRandomFromStringList(game.HandyFunctionsObj.GetStringListByID(sid))
                    newname = game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(sid)).Data(nameidx, 1)
                    'Does name already exist ?                 
                    If nameidx > -1 Then
                        found = 0
                        For c = 0 To game.Data.LocCounter
                            ' The comparison includes the new location itself, which at this point
                            ' carries the hex name or datastring.
                            If game.Data.LocObj(c).Name = newname Then found = 1
                        Next c
                        If found = 0 Then Exit Do
                    End If
                Loop

                game.Data.LocObj(game.Data.LocCounter).Name = newname
            End If
        Else
            'replace
            ln = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
            ' The current fraction of the type's maximum points is kept. For example, 30 of 60 is
            ' 0.5, and a new type with 200 maximum then gets 100.
            ldif = game.Data.LocObj(ln).StructuralPts / game.Data.LocTypeObj(game.Data.LocObj(ln).Type).StructuralPts 'Initial dammage 
            game.Data.LocObj(ln).Type = loctype
            game.Data.LocObj(ln).People = ppl
            game.Data.LocObj(ln).StructuralPts = ldif * game.Data.LocTypeObj(loctype).StructuralPts
            'Landscapetype
            If (game.Data.LocTypeObj(loctype).OverdrawLTNr > -1) And (game.Data.LocTypeObj(loctype).OverdrawSpriteNr > -1) Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
            End If
            'Special picture 
            If game.Data.LocTypeObj(loctype).PictureLT > -1 And game.Data.LocTypeObj(loctype).PictureSprite > -1 Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = game.Data.LocTypeObj(loctype).PictureLT
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = game.Data.LocTypeObj(loctype).PictureSprite
            End If
            ' Only an explicit name longer than one character renames the location when it is
            ' retyped. The "random" option is not handled in this branch.
            If Len(datastring) > 1 Then game.Data.LocObj(ln).Name = datastring

        End If

    End Sub
    ''' <summary>
    ''' Splits pts of supply among the top HQs that can reach hex (x, y), in proportion to the power
    ''' of the units under each. The regime is the hex owner, unless overrule is above 0, which
    ''' selects regime overrule - 1 (3 gives regime 2). A hex without a regime gives nothing.
    ''' </summary>
    Public Sub ExecGiveSupply(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal overrule As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim r As Integer
        Dim id As Integer
        Dim sl As SimpleList
        Dim s As Integer
        Dim tot As Integer
        Dim n As Integer
        Dim slist2 As New SimpleList
        Dim pts2 As Integer
        Dim dist As Integer
        r = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        If overrule > 0 Then r = overrule - 1
        If r = -1 Then Exit Sub
        ' The prediction runs from (x, y) for regime r with cap 9999, and the code below reads the
        ' values it leaves in TempValue. A value below 9999 marks an HQ's hex as reachable.
        game.HandyFunctionsObj.MakeMovePrediction2(r, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, game.EditObj.EventMap, True, True, True, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        'Get all HQs 
        For c = 0 To game.Data.UnitCounter
            ' Only units placed on the map, not predefined and with a regime are counted, and only
            ' if they are owned by r or by a regime whose UberRegime is r.
            If (game.Data.UnitObj(c).X > -1) And (game.Data.UnitObj(c).PreDef = -1) And (game.Data.UnitObj(c).Regime > -1) Then
                If game.Data.UnitObj(c).Regime = r Or game.Data.RegimeObj(game.Data.UnitObj(c).Regime).UberRegime = r Then
                    If game.Data.UnitObj(c).IsHQ = True Then
                        'Get units that can give support
                        If game.EditObj.TempValue(game.Data.UnitObj(c).Map).Value(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y) < 9999 Then
                            ' Each reachable HQ is listed with its TempValue as its weight.
                            slist2.Add(c, game.EditObj.TempValue(game.Data.UnitObj(c).Map).Value(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y))
                        End If
                    End If
                End If
            End If
        Next c

        'Setup list to hold unit id and pts 
        sl = New SimpleList
        tot = 0
        If slist2.Counter > -1 Then
            slist2.Sort()
            For c = 0 To slist2.Counter
                id = slist2.Id(c)
                ' dist acts only as a loop flag here. The loop climbs to the HQ's superior for as
                ' long as that superior is on the map and its TempValue is at most RuleVar(51).
                ' Supply is therefore credited to the highest HQ in the chain that is reachable.
                dist = 1
                Do
                    dist = 0
                    If game.Data.UnitObj(id).HQ > -1 Then
                        s = game.Data.UnitObj(id).HQ
                        If game.Data.UnitObj(s).X > -1 Then
                            If game.EditObj.TempValue(game.Data.UnitObj(s).Map).Value(game.Data.UnitObj(s).X, game.Data.UnitObj(s).Y) <= game.Data.RuleVar(51) Then
                                id = s
                                dist = 1
                            End If
                        End If
                    End If
                Loop While dist = 1
                pts2 = 0
                ' dist is reused as a unit index. pts2 sums GetPowerPtsAbsolute over every unit
                ' for which IsUnitInHQChain(unit, id) holds.
                For dist = 0 To game.Data.UnitCounter
                    If game.HandyFunctionsObj.IsUnitInHQChain(dist, id) Then pts2 += game.HandyFunctionsObj.GetPowerPtsAbsolute(dist, False, True)
                Next dist
                ' Several HQs can climb to the same top HQ, so each top HQ is added once and its
                ' power is counted into tot only once.
                If sl.FindNr(id) = -1 Then
                    tot += pts2
                    sl.Add(id, pts2)
                End If
            Next c

            'Get pts to all units - sl will hold unique list of Id HQ units
            If sl.Counter > -1 Then
                sl.Sort()
                'Adjust support 
                For c = 0 To sl.Counter
                    id = sl.Id(c)
                    ' Each HQ gets pts times its share of tot. For example, pts 1000 with weights
                    ' 300 and 100 (tot 400) gives 750 and 250. Rounding happens when the result is
                    ' assigned to the Integer pts2.
                    pts2 = pts * (sl.Weight(c) / tot)
                    'Give units 
                    game.Data.UnitObj(id).Supply += pts2
                    game.Data.UnitObj(id).SupplyIn += pts2
                Next c
            End If
        End If

    End Sub
End Class
