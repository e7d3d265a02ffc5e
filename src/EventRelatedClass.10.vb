' Applies single scripted effects for event actions by reading and changing the shared game state
' in game.Data and game.EditObj. Each handler takes up to four integer parameters and a data
' string, and hex lookups use game.EditObj.EventMap as the map index. Several handlers report how
' many units or troops they touched in TempVar(999), where the calling event can read it. Both
' reinforcement handlers run a move prediction from a hex and read the cost grid it leaves in
' EditObj.TempValue to choose a reachable HQ, then climb that HQ's chain of command. The handlers
' that run other events save the temp variables and editor message state, call
' DoCheckSpecificEvent, and then put the saved values back.
Imports System.IO
Partial Public Class EventRelatedClass
	''' <summary>
	''' Changes a rule variable only if its RuleString has at least two characters and it belongs to
	''' a group numbered 1 or higher; otherwise the call does nothing. When dec is above zero the
	''' stored value is newval divided by 100, so newval 250 with dec 1 stores 250/100.
	''' </summary>
	Sub ExecSetRulevar(ByVal rulevar As Integer, ByVal newval As Integer, ByVal dec As Integer, ByVal val4 As Integer, ByVal datastring As String)
        'Set rulevar value 
        Dim i, h As Integer
        If game.Data.RuleString(rulevar).Length < 2 Then Exit Sub
        If game.Data.RuleGroup(rulevar) < 1 Then Exit Sub 'ensure rulevars not used in any group are not changed
        game.Data.RuleVar(rulevar) = newval
        If dec > 0 Then game.Data.RuleVar(rulevar) = game.Data.RuleVar(rulevar) / 100
	End Sub
    Sub ExecChangePeople(ByVal x As Integer, ByVal y As Integer, ByVal pplnr As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, locnr, j As Integer
        ' The hex's Location is the index into LocObj, and a value of -1 or below means the hex
        ' has no location, so nothing is changed.
        locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
        If locnr <= -1 Then Exit Sub
        game.Data.LocObj(locnr).People = pplnr
    End Sub
    ''' <summary>
    ''' Adds copies of a predefined template unit's subformations to an HQ of the regime that owns
    ''' hex x,y. The template is the first unit whose PreDef equals predefnr, and each copied
    ''' quantity is scaled by multiplier.
    ''' </summary>
    Sub ExecGiveReinforcements(ByVal x As Integer, ByVal y As Integer, ByVal predefnr As Integer, ByVal multiplier As Integer, ByVal datastring As String)
        Dim i, uc, h, j, n, hq, prunitnr, unr, u, m, r As Integer
        Dim SortList As New SimpleList
        prunitnr = -1
        ' The scan stops at the first match, so if several units share a PreDef value, only the
        ' lowest-numbered one is used as the template.
        For i = 0 To game.Data.UnitCounter
            'checks units in the game
            If game.Data.UnitObj(i).PreDef = predefnr Then
                prunitnr = i
                Exit For
            End If
        Next
        If prunitnr = -1 Then Exit Sub
        ' A multiplier of zero or below is raised to 1, so the template is always added at least
        ' once.
        If multiplier < 1 Then multiplier = 1
        ' A hex with no owning regime has no side to reinforce.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then Exit Sub
        ' Predicts movement for the hex's regime from x,y on the event map; the code below reads
        ' the resulting costs from EditObj.TempValue and treats any value below 9999 as reachable.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, game.EditObj.EventMap, False, True, False, False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).X > -1 Then
                If game.Data.UnitObj(i).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                    If game.Data.UnitObj(i).IsHQ = True Then
                        If game.EditObj.TempValue(game.Data.UnitObj(i).Map).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) < 9999 Then
                            h = 1
                            ' Only on-map HQs of the hex's regime whose hex cost is below 9999 are
                            ' added, with that cost as the sort value.
                            If h = 1 Then SortList.Add(i, game.EditObj.TempValue(game.Data.UnitObj(i).Map).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y), 0, 0, 0, 0, 0, True)
                        End If
                    End If
                End If
            End If
        Next i
        If SortList.Counter > -1 Then
            ' After sorting by movement cost, the first entry becomes the starting HQ.
            SortList.Sort()
            unr = SortList.Id(0)
            uc = 1
            ' Climbs from the chosen HQ to its parent while the parent is on the map and its hex
            ' cost is below 9999. For example, if HQ A's parent B is reachable but B's parent C
            ' has X = -1, the troops go to B.
            Do While uc = 1
                uc = 0
                If game.Data.UnitObj(unr).HQ > -1 Then
                    hq = game.Data.UnitObj(unr).HQ
                    If game.Data.UnitObj(hq).X > -1 Then
                        If game.EditObj.TempValue(game.Data.UnitObj(hq).Map).Value(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y) < 9999 Then
                            unr = hq
                            uc = 1
                        End If
                    End If
                End If
            Loop
            If prunitnr > -1 Then
                For j = 0 To game.Data.UnitObj(prunitnr).SFCount
                    r = game.Data.UnitObj(prunitnr).SFList(j)
                    ' Each template subformation is added with its own type, people, experience,
                    ' readiness, morale and move type, and its quantity is multiplied: a template
                    ' entry of 3 with multiplier 2 adds 6.
                    game.HandyFunctionsObj.AddTroops3(unr, game.Data.SFObj(r).Type, game.Data.SFObj(r).People, game.Data.SFObj(r).Qty * multiplier, game.Data.SFObj(r).Xp, game.Data.SFObj(r).Rdn, 0, game.Data.SFObj(r).Mor, -1, 0, 0, 0, game.Data.SFObj(r).MoveType, 0)
                Next j
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works like ExecGiveReinforcements, but the target hex comes from EditObj.AreaX and AreaY,
    ''' and a single subformation type is given instead of a template's contents.
    ''' </summary>
    Sub ExecGiveReinforcements2(ByVal sftyp As Integer, ByVal ppl As Integer, ByVal xp As Integer, ByVal multiplier As Integer, ByVal datastring As String)
        Dim i, uc, h, j, n, hq, prunitnr, unr, u, m, r, x, y As Integer
        Dim SortList As New SimpleList
        ' Both area coordinates must be set (above -1); otherwise there is no hex to reinforce
        ' from, and the call exits.
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            x = game.EditObj.AreaX : y = game.EditObj.AreaY
        Else
            Exit Sub
        End If
        If multiplier < 1 Then multiplier = 1
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then Exit Sub

        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, game.EditObj.EventMap, False, True, False, False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).X > -1 Then
                If game.Data.UnitObj(i).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                    If game.Data.UnitObj(i).IsHQ = True Then
                        If game.EditObj.TempValue(game.Data.UnitObj(i).Map).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) < 9999 Then
                            h = 1
                            If h = 1 Then SortList.Add(i, game.EditObj.TempValue(game.Data.UnitObj(i).Map).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y), 0, 0, 0, 0, 0, True)
                        End If
                    End If
                End If
            End If
        Next i
        'move to lowest movecost
        If SortList.Counter > -1 Then
            SortList.Sort()
            unr = SortList.Id(0)
            uc = 1
            Do While uc = 1
                uc = 0
                If game.Data.UnitObj(unr).HQ > -1 Then
                    hq = game.Data.UnitObj(unr).HQ
                    If game.Data.UnitObj(hq).X > -1 Then
                        If game.EditObj.TempValue(game.Data.UnitObj(hq).Map).Value(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y) < 9999 Then
                            unr = hq
                            uc = 1
                        End If
                    End If
                End If
            Loop
            ' Adds multiplier troops of type sftyp and people ppl at readiness 100, with no move
            ' type (-1). Morale is the BaseMorale of people ppl toward the people of the receiving
            ' unit's regime.
            game.HandyFunctionsObj.AddTroops3(unr, sftyp, ppl, multiplier, xp, 100, 0, game.Data.PeopleObj(ppl).BaseMorale(game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People), -1, 0, 0, 0, -1, 0)
        End If 'sortlist
    End Sub
    Sub ExecGiveActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, uc, hnr As Integer
        game.Data.RegimeObj(regimenr).AddActionCard(cardnr)
    End Sub
    ''' <summary>
    ''' Lowers readiness by rdnloss percent in the subformations of the chosen people (pplnr -1
    ''' means any) in non-predefined units of regime regnr (regnr -1 means all regimes). Units do
    ''' not have to be on the map.
    ''' </summary>
    Sub ExecReadinessLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal rdnloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim i, j, uc, sf, loss As Integer
        loss = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).Regime = regnr Or regnr = -1 Then
                    ' Each unit gets its own roll: a chance of 100 always passes, and higher
                    ' chances pass for more units.
                    If Rnd() * 100 <= chance Then
                        uc = 0
                        For j = 0 To game.Data.UnitObj(i).SFCount
                            sf = game.Data.UnitObj(i).SFList(j)
                            If game.Data.SFObj(sf).People = pplnr Or pplnr = -1 Then
                                ' The loss is rounded by CInt, which rounds halves to even: Rdn 50
                                ' with rdnloss 25 loses CInt(12.5) = 12 and ends at 38.
                                game.Data.SFObj(sf).Rdn = game.Data.SFObj(sf).Rdn - CInt(game.Data.SFObj(sf).Rdn * (rdnloss / 100))
                                uc = uc + 1
                            End If
                        Next j
                        ' loss counts units, not subformations, so a unit with three matching
                        ' subformations adds 1.
                        If uc > 0 Then loss = loss + 1
                    End If
                End If
            End If
        Next i
        game.Data.TempVar(999) = loss
    End Sub
    ''' <summary>
    ''' A regimenr of -1 records the card in every regime's history, stamped with the current round.
    ''' </summary>
    Sub ExecAddHisActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, uc, hnr As Integer
        If regimenr = -1 Then
            For i = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i).AddActionCardHistory(cardnr, game.Data.Round)
            Next
        Else
            game.Data.RegimeObj(regimenr).AddActionCardHistory(cardnr, game.Data.Round)
        End If
    End Sub
    ''' <summary>
    ''' A value of -1 acts as a wildcard for either argument: -1 for regimenr means every regime,
    ''' and -1 for cardnr means every card index from 0 to ActionCardCounter.
    ''' </summary>
    Sub ExecRemoveHisActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, uc, hnr, pl, pc As Integer
        If regimenr = -1 Then
            For pl = 0 To game.Data.RegimeCounter
                For pc = 0 To game.Data.ActionCardCounter
                    If cardnr = -1 Or pc = cardnr Then game.HandyFunctionsObj.RemoveHistoryActionCard(pl, pc)
                Next pc
            Next pl
        Else
            For pc = 0 To game.Data.ActionCardCounter
                If cardnr = -1 Or pc = cardnr Then game.HandyFunctionsObj.RemoveHistoryActionCard(regimenr, pc)
            Next pc
        End If
    End Sub
    'Unit event stuff
    Sub ExecHQPeopleConflict(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal morloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim i, j, uc, hnr As Integer
    End Sub
    ''' <summary>
    ''' Lowers readiness by rdnloss percent in matching subformations of on-map, non-predefined
    ''' units that stand on landscape type ltnr. The landscape is looked up in the event map at the
    ''' unit's X,Y. The -1 wildcards for regnr and pplnr work as in ExecReadinessLoss, but no chance
    ''' roll is made.
    ''' </summary>
    Sub ExecLTReadinessLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal rdnloss As Integer, ByVal ltnr As Integer, ByVal datastring As String)
        Dim i, j, uc, sf, count As Integer
        count = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 Then
                If game.Data.UnitObj(i).Regime = regnr Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).LandscapeType = ltnr Then
                        uc = 0
                        For j = 0 To game.Data.UnitObj(i).SFCount
                            sf = game.Data.UnitObj(i).SFList(j)
                            If game.Data.SFObj(sf).People = pplnr Or pplnr = -1 Then
                                game.Data.SFObj(sf).Rdn = game.Data.SFObj(sf).Rdn - CInt(game.Data.SFObj(sf).Rdn * (rdnloss / 100))
                                uc = uc + 1
                            End If
                        Next j
                        If uc > 0 Then count = count + 1
                    End If
                End If
            End If
        Next i
        ' Reports the number of units that had at least one subformation reduced.
        game.Data.TempVar(999) = count
    End Sub
    ''' <summary>
    ''' Same selection as ExecLTReadinessLoss, but reduces morale instead. Rounding is by CInt, so
    ''' Mor 30 with morloss 15 loses CInt(4.5) = 4 and ends at 26.
    ''' </summary>
    Sub ExecLTMoraleLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal morloss As Integer, ByVal ltnr As Integer, ByVal datastring As String)
        Dim i, j, uc, sf, count As Integer
        count = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 Then
                If game.Data.UnitObj(i).Regime = regnr Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).LandscapeType = ltnr Then
                        uc = 0
                        For j = 0 To game.Data.UnitObj(i).SFCount
                            sf = game.Data.UnitObj(i).SFList(j)
                            If game.Data.SFObj(sf).People = pplnr Or pplnr = -1 Then
                                game.Data.SFObj(sf).Mor = game.Data.SFObj(sf).Mor - CInt(game.Data.SFObj(sf).Mor * (morloss / 100))
                                uc = uc + 1
                            End If
                        Next j
                        If uc > 0 Then count = count + 1
                    End If
                End If
            End If
        Next i
        game.Data.TempVar(999) = count
    End Sub
    ''' <summary>
    ''' The cost is stored as the item type's ProdWeight.
    ''' </summary>
    Sub ExecSetItemCost(ByVal itemnr As Integer, ByVal cost As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, j As Integer
        game.Data.ItemTypeObj(itemnr).ProdWeight = cost
    End Sub
    Sub ExecSetBaseMorale(ByVal regnr As Integer, ByVal morale As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, uc, hnr, j As Integer
        Dim multiplier As Single
        multiplier = 1
        ' The ratio is taken from the old base morale before it is overwritten, so this must come
        ' before the assignment below. Old 50 and new 75 give 1.5; if the old value is 0, the
        ' multiplier stays 1 and unit morale is left unchanged.
        If game.Data.RegimeObj(regnr).BaseMorale <> 0 Then multiplier = morale / game.Data.RegimeObj(regnr).BaseMorale
        ' Setting the same value again exits before any regime or unit is touched.
        If morale = game.Data.RegimeObj(regnr).BaseMorale Then Exit Sub
        game.Data.RegimeObj(regnr).BaseMorale = morale
        For i = 0 To game.Data.RegimeCounter
            ' Every regime whose UberRegime is regnr receives the same base morale as regnr.
            If game.Data.RegimeObj(i).UberRegime = regnr Then game.Data.RegimeObj(i).BaseMorale = morale
        Next
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                ' Units of regnr and of its sub-regimes are rescaled, so a subformation at morale
                ' 40 becomes 60 with a ratio of 1.5.
                If game.Data.UnitObj(i).Regime = regnr Or game.Data.RegimeObj(game.Data.UnitObj(i).Regime).UberRegime = regnr Then
                    For j = 0 To game.Data.UnitObj(i).SFCount
                        hnr = game.Data.UnitObj(i).SFList(j)
                        game.Data.SFObj(hnr).Mor = game.Data.SFObj(hnr).Mor * multiplier
                    Next j
                End If
            End If
        Next i
    End Sub
    Sub ExecSetVP(ByVal x As Integer, ByVal y As Integer, ByVal vp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, j, uc, hnr As Integer
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).VP = vp
    End Sub
    ''' <summary>
    ''' Same wildcard rules as ExecRemoveHisActionCard, but this removes cards from the regimes'
    ''' current hands rather than their history.
    ''' </summary>
    Sub ExecRemoveActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, uc, hnr, pl, pc As Integer
        'remove actioncards from all regimes
        If regimenr = -1 Then
            For pl = 0 To game.Data.RegimeCounter
                For pc = 0 To game.Data.ActionCardCounter
                    If pc = cardnr Or cardnr = -1 Then game.HandyFunctionsObj.RemoveAllActionCardofType(pl, pc)
                Next pc
            Next pl
        Else
            For pc = 0 To game.Data.ActionCardCounter
                If pc = cardnr Or cardnr = -1 Then game.HandyFunctionsObj.RemoveAllActionCardofType(regimenr, pc)
            Next pc
        End If
    End Sub
    Sub ExecAIConservative(ByVal regnr As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, uc, hnr As Integer
        ' The percentage is stored as a fraction, so a percent of 30 stores 30/100.
        game.Data.RegimeObj(regnr).AIConservative = percent / 100
    End Sub
    ''' <summary>
    ''' Plays card cardnr for regime regnr by running the card's event through a separate
    ''' EventRelatedClass instance and deducting the card's PPCost from ResPts, with ResPts never
    ''' allowed below 0.
    ''' </summary>
    Sub ExecPlayActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, j, cutegium As Integer
        Dim TempVar(999) As Integer
        Dim cEd As New EventRelatedClass(game)
        ' If the regime holds the card, the first matching copy is played and then removed from
        ' the hand by its index i. The temp variables are zeroed before the event runs, and the
        ' card's TempVar0 and TempVar1 are passed in.
        For i = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(i) = cardnr Then
                If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then
                    'Store the tempvars
                    For j = 0 To 999
                        TempVar(j) = game.Data.TempVar(j)
                        game.Data.TempVar(j) = 0
                    Next j
                    cEd.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, -1, -1, -1, -1, -1, -1)
                    game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.ActionCardObj(cardnr).PPCost
                    If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0
                    'Reset the tempvars
                    For j = 0 To 999
                        game.Data.TempVar(j) = TempVar(j)
                    Next j
                    ' Removal happens after the tempvars are restored and is followed by Exit Sub,
                    ' so only one copy is used and the loop never continues over the shifted hand.
                    game.Data.RegimeObj(regnr).RemoveActionCard(i)
                    Exit Sub
                End If
            End If
        Next i
        ' When the regime does not hold the card, the event still runs and the cost is still paid,
        ' but the tempvars are not zeroed first, the card arguments are -1, and no card is
        ' removed.
        If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then
            'Store the tempvars
            For j = 0 To 999
                TempVar(j) = game.Data.TempVar(j)
            Next j
            cEd.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, -1, -1, -1, -1, -1, -1, -1, -1)
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.ActionCardObj(cardnr).PPCost
            If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0
            'Reset the tempvars
            For j = 0 To 999
                game.Data.TempVar(j) = TempVar(j)
            Next j
        End If
    End Sub
    ''' <summary>
    ''' Runs event eventnr as a nested call that leaves no trace in the calling state. All 1000
    ''' TempVar and RealTempString slots, plus the editor's message style, history unit, event map
    ''' and message notes, are saved before the call and restored after it.
    ''' </summary>
    Sub ExecExecuteEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, oldmes, oldunit, oldmap, oldval0, oldval1, oldval4, oldval5 As Integer
        Dim oldmesnote, oldmesnote2 As String
        Dim StorTempVar(999) As Integer
        Dim StorTempVarString(999) As String
        For i = 0 To 999
            StorTempVar(i) = game.Data.TempVar(i)
            StorTempVarString(i) = game.Data.RealTempString(i)
        Next i
        oldval0 = -1 : oldval1 = -1 : oldval4 = -1 : oldval5 = -1
        ' TempVar 0, 1, 4 and 5 are passed to the event only if they are -1 or higher; any more
        ' negative value is passed as -1, so -5 arrives as -1.
        If game.Data.TempVar(0) > -1 Then oldval0 = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then oldval1 = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then oldval4 = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then oldval5 = game.Data.TempVar(5)
        oldmes = game.EditObj.MessageStyle
        oldunit = game.EditObj.TempHisUnit
        oldmap = game.EditObj.EventMap
        oldmesnote = game.EditObj.MessageNote
        oldmesnote2 = game.EditObj.MessageNote2
        DoCheckSpecificEvent(eventnr, oldval0, oldval1, oldval4, oldval5, -1, -1, -1, -1)
        game.EditObj.MessageStyle = oldmes
        game.EditObj.TempHisUnit = oldunit
        game.EditObj.EventMap = oldmap
        game.EditObj.MessageNote = oldmesnote
        game.EditObj.MessageNote2 = oldmesnote2
        For i = 0 To 999
            game.Data.TempVar(i) = StorTempVar(i)
            game.Data.RealTempString(i) = StorTempVarString(i)
        Next i
    End Sub
    ''' <summary>
    ''' Calls an event by name like a function. Slots 900 to 999 serve as the channel back to the
    ''' caller, and only slots 0 to 899 are restored afterwards.
    ''' </summary>
    Sub ExecCallFunction(ByVal eventname As String, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, oldmes, oldunit, oldmap, oldval0, oldval1, oldval4, oldval5, j, target As Integer
        Dim oldmesnote, oldmesnote2 As String
        Dim StorTempVar(999) As Integer
        Dim StorTempVarString(999) As String
        For i = 0 To 999
            StorTempVar(i) = game.Data.TempVar(i)
            StorTempVarString(i) = game.Data.RealTempString(i)
            ' Slots 900 and above are also copied into functiontemp and functiontemps before the
            ' call.
            If i >= 900 Then
                functiontemp(i) = StorTempVar(i)
                functiontemps(i) = StorTempVarString(i)
            End If
        Next i
        oldval0 = -1 : oldval1 = -1 : oldval4 = -1 : oldval5 = -1
        If game.Data.TempVar(0) > -1 Then oldval0 = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then oldval1 = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then oldval4 = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then oldval5 = game.Data.TempVar(5)
        oldmes = game.EditObj.MessageStyle
        oldunit = game.EditObj.TempHisUnit
        oldmap = game.EditObj.EventMap
        oldmesnote = game.EditObj.MessageNote
        oldmesnote2 = game.EditObj.MessageNote2
        'Find the event
        target = -1
        For i = 0 To game.Data.EventCounter
            ' Names are compared without regard to case, and the first event with a matching name
            ' wins.
            If LCase(game.Data.EventObj(i).Name) = LCase(eventname) Then
                target = i
                Exit For
            End If
        Next i
        ' An unknown name shows a message box and exits before the call, while the game state is
        ' still untouched.
        If target = -1 Then
            MsgBox("Could not find function '" & eventname & "'")
            Exit Sub
        Else
            ' functioncall is True only while the named event runs.
            functioncall = True
            DoCheckSpecificEvent(target, oldval0, oldval1, oldval4, oldval5, -1, -1, -1, -1)
            functioncall = False
        End If
        game.EditObj.MessageStyle = oldmes
        game.EditObj.TempHisUnit = oldunit
        game.EditObj.EventMap = oldmap
        game.EditObj.MessageNote = oldmesnote
        game.EditObj.MessageNote2 = oldmesnote2
        ' Stopping at 899 leaves whatever the called event wrote in TempVar and RealTempString
        ' slots 900 to 999 in place for the caller to read.
        For i = 0 To 899
            game.Data.TempVar(i) = StorTempVar(i)
            game.Data.RealTempString(i) = StorTempVarString(i)
        Next i
    End Sub
    Sub ExecChangeActionCardName(ByVal cardnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, uc, hnr As Integer
        game.Data.ActionCardObj(cardnr).Title = datastring
    End Sub
    Sub ExecChangeActionCardCost(ByVal cardnr As Integer, ByVal newcost As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, uc, hnr As Integer
        game.Data.ActionCardObj(cardnr).PPCost = newcost
    End Sub
    Sub ExecReplaceLandscapeSprite(ByVal ltnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' The file is checked under the graphics folder of AppPath, but only the relative name in
        ' datastring is passed to the landscape type.
        If System.IO.File.Exists(game.AppPath & "graphics/" & datastring) = True Then
            game.Data.LandscapeTypeObj(ltnr).ReplacePreHexPicSprite(datastring)
        Else
            MsgBox("Faulty file name in event: " & datastring)
        End If
    End Sub
    ''' <summary>
    ''' Despite the parameter name, item types are matched by ItemGroup. Every item type in that
    ''' group has all of its PeopleGroup flags, from 0 to 99, set to False.
    ''' </summary>
    Sub ExecDisableItemType(ByVal itemtype As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim itm, pg As Integer
        For itm = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(itm).ItemGroup = itemtype Then
                For pg = 0 To 99
                    game.Data.ItemTypeObj(itm).PeopleGroup(pg) = False
                Next pg
            End If
        Next itm
    End Sub
    ''' <summary>
    ''' In every hex of the event map whose AreaCode at areaslot equals areacode, turns
    ''' subformations of type from into type too, keeping their quantity and other stats. A too of
    ''' -1 removes them instead.
    ''' </summary>
    Sub ExecMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim x, y, i, uc, hq, totalqty, unr As Integer
        Dim mover As SimpleList
        Dim SFNr, SFQty, SFPpl, SFMoveType, SFXp, SFRdn, SFAp, SFMor, SFEntrenched, sfc As Integer
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                    ' Units are walked from the end of the hex list because a unit left without
                    ' subformations is removed from that list during the walk.
                    For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                        'Check every unit in the area
                        unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                        mover = New SimpleList
                        ' Matching subformation IDs are collected first and changed afterwards, so
                        ' the SFList being walked is not altered by RemoveTroops or AddTroops3
                        ' mid-loop. The mover list is not sorted, so the subformations are
                        ' processed last slot first.
                        For uc = game.Data.UnitObj(unr).SFCount To 0 Step -1
                            SFNr = game.Data.UnitObj(unr).SFList(uc)
                            If game.Data.SFObj(SFNr).Type = from Then
                                If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
                                    mover.Add(SFNr, -99000 + game.Data.SFObj(SFNr).Qty, 0, 0, 0, 0, 0, True)
                                Else
                                    mover.Add(SFNr, game.Data.SFObj(SFNr).Qty, 0, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next uc
                        For sfc = 0 To mover.Counter
                            SFNr = mover.Id(sfc)
                            ' totalqty adds up across all hexes and units: two matched
                            ' subformations of 3 and 5 report 8 in TempVar(999).
                            totalqty = totalqty + game.Data.SFObj(SFNr).Qty
                            SFQty = game.Data.SFObj(SFNr).Qty
                            SFPpl = game.Data.SFObj(SFNr).People
                            SFXp = game.Data.SFObj(SFNr).Xp
                            SFRdn = game.Data.SFObj(SFNr).Rdn
                            SFAp = game.Data.SFObj(SFNr).Ap
                            SFMor = game.Data.SFObj(SFNr).Mor
                            SFEntrenched = game.Data.SFObj(SFNr).CurrentEntrench
                            SFMoveType = game.Data.SFObj(SFNr).MoveType
                            If too = -1 Then
                                game.HandyFunctionsObj.RemoveTroops(unr, from, SFPpl, SFQty, SFMoveType)
                            Else
                                game.HandyFunctionsObj.RemoveTroops(unr, from, SFPpl, SFQty, SFMoveType)
                                ' The replacement keeps the removed troops' people, quantity,
                                ' experience, readiness, action points, morale, entrenchment and
                                ' move type; only the type changes to too.
                                game.HandyFunctionsObj.AddTroops3(unr, too, SFPpl, SFQty, SFXp, SFRdn, SFAp, SFMor, -1, SFEntrenched, 0, 0, SFMoveType, 0)
                            End If
                        Next sfc
                        ' A unit left with no subformations (SFCount -1) is taken off its hex and
                        ' deleted from the game data.
                        If game.Data.UnitObj(unr).SFCount = -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(unr)
                            game.Data.RemoveUnit(unr, Nothing)
                        End If
                    Next i
                End If
            Next y
        Next x
        game.Data.TempVar(999) = totalqty
    End Sub
End Class
