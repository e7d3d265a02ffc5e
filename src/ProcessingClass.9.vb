' Rolls each turn's deck cards and auto events for the current regime's historical units, and
' applies the orders that move units or change their command: editor moves, loading onto and
' unloading from a carrier, paradrops, HQ and production-HQ assignment, and unit creation. The
' order methods return an OrderResult, and its OK flag becomes True only after all changes are
' applied; paradrop and unit creation can return early with OK False. The methods share state in
' game.Data: hex unit lists, unit X/Y/Map/OnBoard, subformation AP/EP/entrenchment, and regime
' ResPts. Load, unload and paradrop each raise the event held in RuleVar(843) when it is positive.
' Unload and paradrop then redo recon and ZOC around the target hex.
Partial Public Class ProcessingClass

#Region "Script Card Related Functions"
    ''' <summary>
    ''' For every unit of the regime whose turn it is that has a historical unit and PreDef -1, each
    ''' deck card is rolled against its percent chance and added to the hand on success.
    ''' Int(Rnd()*100)+1 gives 1 to 100, so a chance of 30 succeeds on 30 of the 100 values, 0 or
    ''' less never succeeds, and 100 or more always succeeds.
    ''' </summary>
    Public Function DoDeckCards()
        Dim hu As Int32
        Dim un As Int32

        Dim HCardNr As Int32
        Dim DCardNr As Int32


        Dim Chance As Int32

        Dim Doit As Int32

        Dim a As Int32


        ' RuleVar(817) = 1 turns card drawing off completely, and DoAutoEvents checks the same
        ' flag.
        If game.Data.RuleVar(817) = 1 Then Exit Function

        For un = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(un).Historical > -1 Then
                If game.Data.UnitObj(un).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(un).PreDef = -1 Then
                        hu = game.Data.UnitObj(un).Historical
                        ' DeckCardCounter is the last valid index into DeckCard and DeckChance, so
                        ' -1 means an empty deck.
                        If game.Data.HistoricalUnitObj(hu).DeckCardCounter > -1 Then
                            'Do Every Card
                            For DCardNr = 0 To game.Data.HistoricalUnitObj(hu).DeckCardCounter
                                HCardNr = game.Data.HistoricalUnitObj(hu).DeckCard(DCardNr)
                                Chance = game.Data.HistoricalUnitObj(hu).DeckChance(DCardNr)
                                If Int(Rnd() * 100) + 1 <= Chance Then
                                    Doit = 1
                                    'Check if it already exists
                                    For a = 0 To game.Data.HistoricalUnitObj(hu).HandCardCounter
                                        If game.Data.HistoricalUnitObj(hu).HandCard(a) = HCardNr Then
                                            Doit = 0
                                        End If
                                    Next
                                    'Allright then
                                    If Doit = 1 Then
                                        ' HandCardCounter is the last index, so the array is
                                        ' resized to counter+1 slots, and ReDim Preserve keeps the
                                        ' cards already held.
                                        game.Data.HistoricalUnitObj(hu).HandCardCounter += 1
                                        ReDim Preserve game.Data.HistoricalUnitObj(hu).HandCard(game.Data.HistoricalUnitObj(hu).HandCardCounter)
                                        game.Data.HistoricalUnitObj(hu).HandCard(game.Data.HistoricalUnitObj(hu).HandCardCounter) = HCardNr
                                    End If

                                End If
                            Next DCardNr
                        End If
                    End If
                End If
            End If
        Next un
    End Function
    ''' <summary>
    ''' Uses the same unit filter as DoDeckCards and rolls each auto event independently with the
    ''' same 1 to 100 percent test. Each success fires its event through DoCheckSpecificEvent, and
    ''' an event listed twice can fire twice in one call.
    ''' </summary>
    Public Function DoAutoEvents()
        Dim un As Int32
        Dim hu As Int32
        Dim dc As Int32
        Dim ac As Int32
        Dim ch As Int32

        If game.Data.RuleVar(817) = 1 Then Exit Function

        For un = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(un).Historical > -1 Then
                If game.Data.UnitObj(un).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(un).PreDef = -1 Then  'Unit is still alive
                        hu = game.Data.UnitObj(un).Historical
                        If game.Data.HistoricalUnitObj(hu).AutoEventCounter > -1 Then 'Unit has auto events
                            For dc = 0 To game.Data.HistoricalUnitObj(hu).AutoEventCounter
                                ac = game.Data.HistoricalUnitObj(hu).AutoEvent(dc)
                                ch = game.Data.HistoricalUnitObj(hu).AutoChance(dc)
                                If Int(Rnd() * 100) + 1 <= ch Then
                                    ' The unit index is passed as the fourth argument, so the
                                    ' event runs in the context of this unit.
                                    game.EventRelatedObj.DoCheckSpecificEvent(ac, -1, -1, un, -1, -1, -1, -1, -1)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next

    End Function

#End Region
    ''' <summary>
    ''' Moves a unit from one hex list to another and updates its coordinates, without charging AP
    ''' or touching recon or ZOC. The Integer result is never assigned, so callers always get 0.
    ''' x1/y1/map1 must be the unit's current hex, because the removal is done from that hex's list.
    ''' </summary>
    Public Function EditorMovement(ByVal unr As Int32, ByVal x1 As Int32, ByVal y1 As Int32, ByVal map1 As Int32, ByVal x2 As Int32, ByVal y2 As Int32, ByVal map2 As Int32) As Integer
        'EDITOR FUNCTIONS
        'Removed all turn/ap stuff
        If x1 = x2 And y1 = y2 And map1 = map2 Then Exit Function

        ' The unit is removed from the old hex before it is added to the new one, and its
        ' coordinates are changed after both steps.
        game.Data.MapObj(map1).HexObj(x1, y1).RemoveUnitFromList(unr)
        game.Data.MapObj(map2).HexObj(x2, y2).AddUnitToList(unr)

        'Set x and y and map coordinates
        game.Data.UnitObj(unr).X = x2
        game.Data.UnitObj(unr).Y = y2
        game.Data.UnitObj(unr).Map = map2


    End Function
    ''' <summary>
    ''' Takes unit Unr off the map and registers it as a passenger of OnUnr. X and Y become -1 while
    ''' Map keeps its old value, and OnBoard points at the carrier.
    ''' </summary>
    Function LoadUnit(ByVal Unr As Integer, ByVal OnUnr As Integer) As OrderResult
        LoadUnit = New OrderResult

        If game.Data.Turn > -1 Then
            ' Recon and ZOC are updated while the unit's X/Y/Map still hold its board position, so
            ' this call must come before the removal below. When Turn is -1 (the editor), this
            ' step is skipped.
            game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, game.Data.UnitObj(Unr).Map, -1, -1, -1, game.Data.Turn, Unr, True, False, True, 0)
        End If

        'Remove unit from board
        game.Data.MapObj(game.Data.UnitObj(Unr).Map).HexObj(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)
        game.Data.UnitObj(Unr).X = -1
        game.Data.UnitObj(Unr).Y = -1

        'Add unit to unit
        game.Data.UnitObj(OnUnr).AddPassegner(Unr)
        game.Data.UnitObj(Unr).OnBoard = OnUnr

        'LoadUnit
        LoadUnit.OK = True

        ' Every subformation of the loaded unit loses all AP, EP and entrenchment.
        If game.Data.UnitObj(Unr).SFCount > -1 Then
            Dim a As Int32
            Dim sf As Int32
            For a = 0 To game.Data.UnitObj(Unr).SFCount
                sf = game.Data.UnitObj(Unr).SFList(a)
                game.Data.SFObj(sf).Ap = 0
                game.Data.SFObj(sf).CurrentEntrench = 0
                game.Data.SFObj(sf).EP = 0
            Next a
        End If

        ' RuleVar(843) holds an event number. When it is 0 or less, no event is raised.
        If game.Data.RuleVar(843) > 0 Then
            'Raise event, host side	
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), -1, -1, -1, -1, -1, -1, -1, -1)
        End If

    End Function
    ''' <summary>
    ''' Puts a carried unit down on hex x,y,map. Changed ends up 1 only when the hex belongs to a
    ''' non-allied regime that still has units in it. In that case the unit is still placed, but the
    ''' entrenchment, history, conquest card and global ZOC steps are skipped. A non-allied hex with
    ''' no units is captured before the unit lands.
    ''' </summary>
    Function unLoadUnit(ByVal Unr As Integer, ByVal OnUnr As Integer, ByVal x As Int32, ByVal y As Int32, ByVal map As Int32) As OrderResult
        unLoadUnit = New OrderResult

        ' Clears any subformation selection in the editor state before positions change.
        game.EditObj.SFSelected = -1
        Dim Changed As Integer = 0
        Dim a As Int32
        Dim i As Int32

        If game.Data.MapObj(map).HexObj(x, y).Regime <> game.Data.UnitObj(Unr).Regime Then
            'Enemy unit here?
            If Not game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(Unr).Regime, game.Data.MapObj(map).HexObj(x, y).Regime, False) Then
                ' UnitCounter below 0 means the hex holds no units, so it can change owner.
                If game.Data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then
                    'Change owner of hex to new owner

                    'Determine new owner
                    If game.Data.RuleVar(840) = 1 And game.Data.MapObj(map).HexObj(x, y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(Unr).Regime, game.Data.MapObj(map).HexObj(x, y).OrigOwner, False) Then
                        ' LastReg is indexed by the hex's previous regime, so it must be written
                        ' before Regime is overwritten on the next line.
                        game.Data.MapObj(map).HexObj(x, y).LastReg(game.Data.MapObj(map).HexObj(x, y).Regime) = game.Data.MapObj(map).HexObj(x, y).OrigOwner
                        game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.MapObj(map).HexObj(x, y).OrigOwner
                    Else
                        If game.Data.RegimeObj(game.Data.UnitObj(Unr).Regime).UberRegime > -1 Then
                            game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.RegimeObj(game.Data.UnitObj(Unr).Regime).UberRegime
                        Else
                            game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.UnitObj(Unr).Regime
                        End If
                    End If
                    'clear city hq
                    If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
                        game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).HQ = -1
                        For i = 0 To 3
                            game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Production(i) = -1
                            game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).ProdPercent(i) = 0
                            game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).ProdPointRemainder(i) = 0

                        Next
                    End If

                Else
                    ' Enemy units are present, so the hex keeps its owner and the later conquest
                    ' steps are skipped.
                    Changed = 1
                End If

            End If
        Else
            'Same regime, nowt
        End If

        'Unload unit to hex
        game.Data.MapObj(map).HexObj(x, y).AddUnitToList(Unr)
        game.Data.UnitObj(OnUnr).RemovePassenger(Unr)

        'Set x and y and map coordinates
        game.Data.UnitObj(Unr).X = x
        game.Data.UnitObj(Unr).Y = y
        game.Data.UnitObj(Unr).Map = map
        ' OnBoard -1 marks the unit as no longer carried.
        game.Data.UnitObj(Unr).OnBoard = -1

        ' When SFCount is -1, the loop runs zero times.
        For a = 0 To game.Data.UnitObj(Unr).SFCount
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(a)).Ap = 0
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(a)).EP = 0
        Next


        ' Reached for own, allied or just-captured hexes. StepNr is advanced before the history
        ' entry is written.
        If Changed = 0 Then
            game.Data.StepNr += 1
            Dim histstr As String
            Dim s2 As Int32
            histstr = game.Data.UnitObj(Unr).Name & " disembarks..."
            For a = 0 To game.Data.UnitObj(Unr).SFCount
                s2 = game.Data.UnitObj(Unr).SFList(a)
                ' Entrenchment, which the unit lost when it was loaded, is raised to the minimum
                ' the hex allows for each subformation's unit group.
                game.Data.SFObj(s2).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(s2).Type).UnitGroup)
            Next a

            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, histstr, -1)
            ' The Area fields are set first so the card knows which hex it concerns. If the regime
            ' whose turn it is is AI, the card is played at once; a human gets it in DoCardSlot to
            ' play later.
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
        End If

        'Set recon
        game.HandyFunctionsObj.SetOnlyReconAround(x, y, map, game.Data.UnitObj(Unr).Regime, Unr)
        'Set ZOCs
        game.HandyFunctionsObj.SetOnlyZOCAround(x, y, map, game.Data.UnitObj(Unr).Regime, Unr)

        'functions are set for current turn, so no need to fiddle with all units and attachments
        'Also, the recalc zoc thing affects AP, so we don't turn in too much ap for everyone...
        'resulting in a huge unit reset mess.

        If game.Data.Turn > -1 Then 'Only do the next bit in the theatre, not in the editor...
            If Changed = 0 Then
                'Redo zoc for all
                Dim i3 As Int32
                Dim x3 As Int32
                Dim y3 As Int32
                ' Runs DoZOCConquest on every hex of every map for the current turn, so the cost
                ' grows with total map area. It runs only during play (Turn > -1) and only when
                ' Changed is 0.
                For i3 = 0 To game.Data.MapCounter
                    For x3 = 0 To game.Data.MapObj(i3).MapWidth
                        For y3 = 0 To game.Data.MapObj(i3).MapHeight
                            'Redo ZOCs
                            game.HandyFunctionsObj.DoZOCConquest(x3, y3, i3, game.Data.Turn)
                        Next y3
                    Next x3
                Next i3
            End If

        End If

        If game.Data.RuleVar(843) > 0 Then
            'Raise event, host side
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), -1, -1, -1, -1, -1, -1, -1, -1)
        End If

        'UnloadCorrect
        unLoadUnit.OK = True

    End Function
    ''' <summary>
    ''' Drops unit Unr from carrier OnUnr onto x,y,map if the carrier can reach that hex. The
    ''' carrier's air subformations pay the AP cost, and the dropped unit arrives with no AP, EP or
    ''' entrenchment.
    ''' </summary>
    Function paradropUnit(ByVal Unr As Integer, ByVal OnUnr As Integer, ByVal x As Int32, ByVal y As Int32, ByVal map As Int32) As OrderResult
        paradropUnit = New OrderResult
        Dim a As Int32

        Dim IsAirfield As Boolean = False
        ' The hex counts as an airfield only if the regime whose turn it is owns it and its
        ' location has an airfield type. The location is read from the hex at x,y on
        ' game.EditObj.OrderMap, not on map.
        If game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.Turn And game.Data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location).Type).IsAirfield = True Then
                IsAirfield = True
            End If
        End If

        'Determine how much AP it costs to move the unit to this hex
        If IsAirfield = True Then
            ' Predicts the carrier's movement costs from its current hex into
            ' game.EditObj.TempValue, one grid per map. The two calls differ only in the twelfth
            ' argument, which is True when the target is an airfield.
            game.HandyFunctionsObj.MakeMovePrediction(OnUnr, game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y, game.Data.UnitObj(OnUnr).Map, False, False, True, True, False, 0, False, True, False, False, False, False, False, -1)
        Else
            game.HandyFunctionsObj.MakeMovePrediction(OnUnr, game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y, game.Data.UnitObj(OnUnr).Map, False, False, True, True, False, 0, False, False, False, False, False, False, False, -1)

        End If
        'game.EditObj.TempValue returns 9999 when there are not enough APs in various hexes....

        If game.EditObj.TempValue(map).Value(x, y) = 9999 Then
            ' Nothing has been changed yet, so a failed paradrop leaves the game state as it was.
            paradropUnit.OK = False
            paradropUnit.ErrorString = "Not enough AP"
            Exit Function
        End If

        If game.Data.UnitObj(OnUnr).SFCount > -1 Then
            Dim sf As Int32

            'Reduce AP for Airunits
            For a = 0 To game.Data.UnitObj(OnUnr).SFCount
                sf = game.Data.UnitObj(OnUnr).SFList(a)
                ' Only Theater 2 subformations of the carrier pay the predicted cost. For example,
                ' a cost of 40 takes an AP of 60 down to 20.
                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then
                    'Land the poor souls
                    game.Data.SFObj(sf).Ap -= game.EditObj.TempValue(map).Value(x, y)
                End If
            Next a
        End If


        game.Data.StepNr += 1

        'Handle paradrop
        'Remove unit from board
        game.Data.MapObj(map).HexObj(x, y).AddUnitToList(Unr)
        game.Data.MapObj(game.Data.UnitObj(Unr).Map).HexObj(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)

        game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, game.Data.UnitObj(Unr).Map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, "", -1)
        game.Data.UnitObj(Unr).X = x
        game.Data.UnitObj(Unr).Y = y
        game.Data.UnitObj(Unr).Map = map

        ' Every subformation of the dropped unit loses all AP, EP and entrenchment.
        For a = 0 To game.Data.UnitObj(Unr).SFCount
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(a)).Ap = 0
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(a)).EP = 0
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(a)).CurrentEntrench = 0
        Next
        Dim histstr As String
        histstr = game.Data.UnitObj(Unr).Name & " paradrops without opposition...."
        game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, histstr, -1)


        'Set recon and ZOCs
        game.HandyFunctionsObj.SetHexReconAndZOCAround(x, y, map, game.Data.UnitObj(Unr).Regime)

        If game.Data.RuleVar(843) > 0 Then
            'Raise event, host side
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), -1, -1, -1, -1, -1, -1, -1, -1)
        End If

        'ParadropUnit
        paradropUnit.OK = True
    End Function

    ''' <summary>
    ''' Attaches unit Unr to HQ Hqnr; -1 means no HQ, and a unit given itself as HQ is also set to
    ''' -1. Because the unit's HQ field is only overwritten at the end, the checks below see the
    ''' previous HQ. recurse = True marks an inner call made for a sibling unit: it skips the prompt
    ''' and pays no points.
    ''' </summary>
    Function SetUnitHq(ByVal Unr As Integer, ByVal Hqnr As Integer, Optional ByVal recurse As Boolean = False) As OrderResult
        SetUnitHq = New OrderResult
        Dim sf As Int32
        Dim a As Int32
        Dim rs As Single

        If Unr = Hqnr Then Hqnr = -1


        'Check rule
        Dim PPwaste As Int32 = 1
        Dim PPnewHq As Int32
        Dim PPnewSubUnit As Int32

        Dim deleteallsubs As Int32

        'Check Rule
        If game.Data.Round > 0 And game.Data.RuleVar(814) <> 1 Then
            PPnewHq = game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, True)
            PPnewSubUnit = game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, False)
        End If

        'Advanced Tactics : Gold Edition
        If Not recurse Then
            ' For a human regime, count counts the filled slots among the historical unit's ten
            ' SubParts.
            Dim count As Int32 = 0
            Dim x1 As Int32
            If game.Data.Turn > -1 Then
                If game.Data.RegimeObj(game.Data.Turn).AI = False And game.Data.UnitObj(Unr).Historical > -1 Then
                    For x1 = 0 To 9
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(Unr).Historical).SubParts(x1) > -1 Then count += 1
                    Next
                    ' The prompt appears only when the regime can afford the HQ switch cost and
                    ' the unit has more than one sub part. A Yes applies the same HQ, with recurse
                    ' True, to every unit sharing the historical unit, Unr included.
                    If game.Data.RegimeObj(game.Data.Turn).ResPts >= game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, True) Then
                        If count > 1 Then
                            If MsgBox("Set for all subunits of unit?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
                                deleteallsubs = 1
                            End If
                        End If
                    End If
                    If deleteallsubs = 1 Then
                        For x1 = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(x1).Historical = game.Data.UnitObj(Unr).Historical Then SetUnitHq(x1, Hqnr, True)
                        Next
                    End If
                End If
            End If
        End If
        'End advanced tactics
        Dim u As Integer = Hqnr

        'Clear hand of all hqs in the chain
        While u > -1
            If game.Data.UnitObj(u).Historical > -1 Then
                game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).HandCardCounter = -1
                game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).HandCard = New Int32(0) {}
                u = game.Data.UnitObj(u).HQ
            Else
                u = -1
            End If
        End While

        If game.Data.Round > 0 And game.Data.RuleVar(814) <> 1 Then
            'Decrement ResPts
            If deleteallsubs = 1 Then    'If deletes all subs is selected,always have the most expensive hq to pay for
                game.Data.RegimeObj(game.Data.Turn).ResPts -= PPnewHq
            Else
                If recurse = False Then
                    game.Data.RegimeObj(game.Data.Turn).ResPts -= PPnewSubUnit
                End If
            End If
        End If


        If PPwaste = 1 And game.Data.RuleVar(814) <> 1 Then
            'Some adjustments to power points in unit
            If game.Data.UnitObj(Unr).IsHQ = False Then
                'Is the unit currently attached to a hq
                If Hqnr > -1 Then
                    If game.Data.UnitObj(Unr).SFCount > -1 Then
                        ' Readiness is multiplied only when the unit leaves one HQ for a different
                        ' one, not on a first attachment. Only subformations with Theater below 1
                        ' are affected. For example, Rdn 80 with RuleVar(48) at 0.5 becomes 40.
                        If Not (game.Data.UnitObj(Unr).HQ = -1) Then
                            If Not (game.Data.UnitObj(Unr).HQ = Hqnr) Then
                                For a = 0 To game.Data.UnitObj(Unr).SFCount
                                    sf = game.Data.UnitObj(Unr).SFList(a)
                                    'Now give a bonus of SFRdn%
                                    If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater < 1 Then
                                        game.Data.SFObj(sf).Rdn = CInt(game.Data.SFObj(sf).Rdn * game.Data.RuleVar(48))
                                    End If
                                Next
                            End If
                        End If
                    End If
                    'And what about the staff points the unit is gving away?
                    If game.Data.Turn > -1 Then
                        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                            Dim dstaff As Integer
                            Dim ddetr As Integer
                            Dim dpow As Integer
                            Dim donat As Integer
                            If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                                'Get staff points of hq
                                dstaff = game.HandyFunctionsObj.GetStaffPoints(Hqnr)
                                'Get power points of hq
                                dpow = game.HandyFunctionsObj.GetGroupPowerPoints(Hqnr)
                                'Get total power points of Unr + hq (meaning, the units already attached)
                                ddetr = dpow + game.HandyFunctionsObj.GetPowerPtsAbsolute(Unr, True, False)
                                'Find the current group ratio for the attached subunits
                                donat = ddetr - dpow
                                'Check what the new fraction will be
                                If ddetr > dstaff Then
                                    donat -= ddetr - dstaff
                                    '(donating a "fraction" of the donators subgroup ratio)
                                End If
                                If donat > 0 And dstaff > 0 Then
                                    rs = CSng(donat / dstaff * game.Data.RuleVar(36))
                                    'Cap it
                                    If game.Data.RuleVar(36) < rs Then
                                        rs = game.Data.RuleVar(36)
                                    End If
                                Else
                                    rs = 0
                                End If

                                'Now go thu all subunits and give xp
                                Dim sfx As Integer
                                Dim xphelp As Single
                                Dim xpint As Integer
                                ' Each staff subformation of the new HQ keeps about a fraction
                                ' 1-rs of its Xp. With Xp 25 and rs 0.1 the exact value is 22.5.
                                ' The ceiling gives 23, and a random draw lowers it to 22 when the
                                ' draw is above the 0.5 fraction, so the average stays near 22.5.
                                ' The result never goes below 0.
                                For sfx = 0 To game.Data.UnitObj(Hqnr).SFCount
                                    sf = game.Data.UnitObj(Hqnr).SFList(sfx)
                                    If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts > 0 Then
                                        xpint = game.Data.SFObj(sf).Xp
                                        xphelp = xpint
                                        xpint = CInt(Math.Ceiling(xpint * (1 - rs)))
                                        xphelp = (xphelp * (1 - rs)) Mod 1
                                        If xphelp > 0 Then
                                            If DrawMod.RandyNumber.Next(100) / 100.0 > xphelp Then
                                                xpint -= 1
                                            End If
                                        End If
                                        If 0 > xpint Then
                                            xpint = 0
                                        End If
                                        game.Data.SFObj(sf).Xp = xpint

                                    End If
                                Next
                            End If
                        End If
                    End If
                Else
                    ' Detaching (Hqnr -1) from a current HQ applies the same readiness multiplier
                    ' but no staff experience loss.
                    If game.Data.UnitObj(Unr).SFCount > -1 Then
                        If Not (game.Data.UnitObj(Unr).HQ = -1) Then
                            If Not (game.Data.UnitObj(Unr).HQ = Hqnr) Then
                                For a = 0 To game.Data.UnitObj(Unr).SFCount
                                    sf = game.Data.UnitObj(Unr).SFList(a)
                                    'Now give a bonus of SFRdn%
                                    If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater < 1 Then
                                        game.Data.SFObj(sf).Rdn = CInt(game.Data.SFObj(sf).Rdn * game.Data.RuleVar(48))
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If


            End If
        End If

        ' The new HQ is stored only after all penalties have been applied, because they compare
        ' against the old HQ.
        game.Data.UnitObj(Unr).HQ = Hqnr

        SetUnitHq.OK = True
    End Function
    ''' <summary>
    ''' Sets the HQ that a location's production reports to, without checking the values given.
    ''' </summary>
    Function SetProdHq(ByVal locnr As Integer, ByVal Hqnr As Integer) As OrderResult
        SetProdHq = New OrderResult
        game.Data.LocObj(locnr).HQ = Hqnr

        SetProdHq.OK = True
    End Function


    ''' <summary>
    ''' Creates a unit or HQ at x,y,map. During setup (Round 0), a hex owner overrides the regime
    ''' argument; on an unowned hex, regime -1 fails before any unit is created. During play the
    ''' owner pays RuleVar(46) for a unit or RuleVar(47) for an HQ, unless it is AI and RuleVar(863)
    ''' = 1.
    ''' </summary>
    Function NewUnit(ByVal x As Int32, ByVal y As Int32, ByVal map As Int32, ByVal hq As Boolean, ByVal regime As Int32) As OrderResult
        NewUnit = New OrderResult
        ' new unit constructor - regime value needs to be aver when script is loading units

        If game.Data.Round = 0 Then
            If game.Data.MapObj(map).HexObj(x, y).Regime > -1 Then
                regime = game.Data.MapObj(map).HexObj(x, y).Regime
            Else
                If regime = -1 Then
                    NewUnit.OK = False
                    Exit Function
                End If
            End If
        End If

        Dim unr As Integer
        Dim name As String

        ' AddUnit returns the new unit's index, which is also returned to the caller in Data.
        unr = game.Data.AddUnit(x, y, map)
        game.Data.UnitObj(unr).Regime = regime

        ' decrement pp if not starting unit (ie adding during game)
        If game.Data.Round <> 0 Then
            ' AI may have free production
            If Not (game.Data.RegimeObj(regime).AI And game.Data.RuleVar(863) = 1) Then
                ' Only add cost if not hq
                If hq = False Then

                    game.Data.RegimeObj(regime).ResPts -= game.Data.RuleVar(46)
                End If

                ' -HQ point cost
                If hq = True Then
                    game.Data.RegimeObj(regime).ResPts -= game.Data.RuleVar(47)
                End If
            End If
        End If

        game.Data.UnitObj(unr).IsHQ = hq
        ' Unit is ready for supply - should not consume at start...
        game.Data.UnitObj(unr).LastSupplyPercent = -1
        game.Data.UnitObj(unr).SODefendPercent = 50
        game.Data.UnitObj(unr).SOSupReqPercent = 100
        game.Data.UnitObj(unr).SOReplacementPercent = 100
        game.Data.UnitObj(unr).SOInterceptRdnStop = 100
        game.Data.UnitObj(unr).SupplyConsume = 0


        ' Add unit name
        If hq = False Then
            ' Units and HQs have separate counters, and each is advanced before the name is built.
            ' Str puts a leading space before positive numbers, which Trim removes.
            game.Data.RegimeObj(regime).UnitNumber += 1

            name = Trim(Str(game.Data.RegimeObj(regime).UnitNumber))

            ' The suffix comes from the last digit, except that 11 to 13 in the last two digits
            ' take "th". So 1 gives 1st, 22 gives 22nd, 103 gives 103rd, 111 gives 111th and 112
            ' gives 112th.
            If ((game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 1) And Not ((game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 = 11) Then
                name = name + "st"
            Else
                If ((game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 2) And Not ((game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 = 12) Then
                    name = name + "nd"
                Else
                    If ((game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 3) And Not ((game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 = 13) Then
                        name = name + "rd"
                    Else
                        name = name + "th"
                    End If
                End If
            End If
            name = name + " " + game.Data.RegimeObj(regime).UnitName

            game.Data.UnitObj(unr).Name = name
        Else
            'Get hq name
            game.Data.RegimeObj(regime).HQNumber += 1

            name = Trim(Str(game.Data.RegimeObj(regime).HQNumber))

            If ((game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 1) And Not ((game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 = 11) Then
                name = name + "st"
            Else
                If ((game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 2) And Not ((game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 = 12) Then
                    name = name + "nd"
                Else
                    If ((game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 3) And Not ((game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 = 13) Then
                        name = name + "rd"
                    Else
                        name = name + "th"
                    End If
                End If
            End If
            name = name + " " + game.Data.RegimeObj(regime).HQName

            game.Data.UnitObj(unr).Name = name
            ' With RuleVar(343) = 1, each new HQ gets a fresh historical unit, always the last
            ' index, and an officer is recruited for it. Both TempRegime and the recruitment use
            ' the regime whose turn it is, not the regime argument.
            If game.Data.RuleVar(343) = 1 Then
                game.Data.AddHistoricalUnit()
                game.Data.UnitObj(unr).Historical = game.Data.HistoricalUnitCounter
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = game.Data.Turn
                game.ProcessingObj.RecruitOfficer(game.Data.Turn, False, game.Data.HistoricalUnitCounter, -1)
            End If
        End If

        NewUnit.OK = True
        ' Data carries the new unit's index for the caller.
        NewUnit.Data = unr
    End Function


End Class
