' Runs action cards for a regime or a specific unit, builds new units from a model historical
' unit, and recomputes regime-wide map state. The card routines fire the card's event through
' EventRelatedObj, passing the selected unit only when the card's UnitSelect flag is set.
' PlayCardByUnit then also removes the card from the historical unit's hand and pays its costs.
' AddNewUnitBasedOnHistorical either creates a numbered copy of a model historical unit and fills
' its slots with new units, or moves an existing formation's units onto the copy's slots. The map
' routines read and write the shared hex, regime and rule data in game.Data for one regime at a
' time.
Option Strict Off
Option Explicit On
Partial Public Class ProcessingClass

    ''' <summary>
    ''' The event fires before the card is removed and the costs are paid, so the event sees the
    ''' hand and resource points as they were before play. The costs are deducted even when cardnr
    ''' is not found in the hand.
    ''' </summary>
    Sub PlayCardByUnit(ByVal unr As Integer, ByVal cardnr As Integer)
        Dim regnr As Integer = game.Data.UnitObj(unr).Regime
        Dim hisnr As Integer = game.Data.UnitObj(unr).Historical
        Dim p As Integer, mulnr As Integer, j As Integer, uj As Integer
        Dim unselect As Integer
        ' The selected unit is passed only for cards that ask for a target, otherwise -1; here it
        ' goes in the fifth event argument, after the acting unit unr.
        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            unselect = game.EditObj.UnitSelected
        Else
            unselect = -1
        End If
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, unr, unselect, -1, -1, -1, -1)

        'remove card
        For p = 0 To game.Data.HistoricalUnitObj(hisnr).HandCardCounter
            ' Only the first matching entry is removed (Exit For). Example: hand [4,7,9] with
            ' counter 2 and cardnr 7 matches at p=1, the shift gives [4,9,9], the counter becomes
            ' 1, and ReDim trims the hand to [4,9].
            If game.Data.HistoricalUnitObj(hisnr).HandCard(p) = cardnr Then
                For mulnr = p To game.Data.HistoricalUnitObj(hisnr).HandCardCounter - 1
                    game.Data.HistoricalUnitObj(hisnr).HandCard(mulnr) = game.Data.HistoricalUnitObj(hisnr).HandCard(mulnr + 1)
                Next
                game.Data.HistoricalUnitObj(hisnr).HandCardCounter -= 1
                ' When the last card is removed the counter drops to -1 and the array is left at
                ' its old size, so HandCardCounter, not the array length, bounds the valid
                ' entries.
                If game.Data.HistoricalUnitObj(hisnr).HandCardCounter > -1 Then
                    ReDim Preserve game.Data.HistoricalUnitObj(hisnr).HandCard(game.Data.HistoricalUnitObj(hisnr).HandCardCounter)
                End If
                Exit For
            End If
        Next p


        'pay cost, max var etc
        game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(cardnr).PPCost
        ' A cost type of -1 means the card has no historical-variable cost. Every variable slot
        ' whose type matches is charged the full quantity, not just the first one.
        If game.Data.ActionCardObj(cardnr).HisVarCostType > -1 Then
            For p = 0 To game.Data.HistoricalUnitObj(hisnr).HisVarCount
                If game.Data.HistoricalUnitObj(hisnr).HisVarType(p) = game.Data.ActionCardObj(cardnr).HisVarCostType Then
                    game.Data.HistoricalUnitObj(hisnr).HisVarValue(p) -= game.Data.ActionCardObj(cardnr).HisVarCostQty
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fires the card's event with no acting unit (-1 in the fourth argument); it does not touch
    ''' any hand and charges nothing.
    ''' </summary>
    Sub PlayCard(ByVal cardnr As Integer)
        Dim unselect As Integer
        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            unselect = game.EditObj.UnitSelected
        Else
            unselect = -1
        End If
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, -1, unselect, -1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Clears every unit's TempUnitSelectable flag first, so the pre-execute event starts from an
    ''' empty selectable set. The selected unit goes in the fourth argument here, not the fifth as
    ''' in the play routines.
    ''' </summary>
    Sub PlayCardPreEvent(ByVal cardnr As Integer)
        Dim unselect As Integer
        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            unselect = game.EditObj.UnitSelected
        Else
            unselect = -1
        End If

        Dim j As Integer
        For j = 0 To game.Data.UnitCounter
            game.Data.UnitObj(j).TempUnitSelectable = False
        Next
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).PreExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, unselect, -1, -1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Resolves the card from the regime's hand slot cardinhandnr. It fires the pre-execute event
    ''' only when one is set, and passes no unit arguments.
    ''' </summary>
    Sub PlayCardPreEvent(ByVal regnr As Integer, ByVal cardinhandnr As Integer)
        Dim j As Integer
        For j = 0 To game.Data.UnitCounter
            game.Data.UnitObj(j).TempUnitSelectable = False
        Next

        Dim cardnr As Integer = game.Data.RegimeObj(regnr).ActionCard(cardinhandnr)
        If game.Data.ActionCardObj(cardnr).PreExecuteEvent > -1 Then
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).PreExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, -1, -1, -1, -1, -1, -1)
        End If
    End Sub

    ''' <summary>
    ''' With subpart -1 a new historical unit is cloned from model his. With subpart &gt;= 0, his is
    ''' used as it is and only that slot is filled. With OverWriteUnr set, existing units are reused
    ''' instead of new ones being created. freePPnoUnit skips both the charge and all unit creation
    ''' and reassignment.
    ''' </summary>
    Sub AddNewUnitBasedOnHistorical(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer, ByVal his As Integer, Optional ByVal subpart As Integer = -1, Optional ByVal OverWriteUnr As Integer = -1, Optional ByVal freePPnoUnit As Boolean = False)
        Dim newhis As Integer, formationcheck As Integer, fu As Integer, i As Integer, j As Integer
        Dim newname As String, newcstrng As String
        ' Resource points are charged only when OverWriteUnr is given, and they are taken from the
        ' regime whose turn it is (game.Data.Turn), not from reg.
        If Not OverWriteUnr = -1 Then
            If subpart = -1 Then
                If freePPnoUnit = False Then
                    game.Data.RegimeObj(game.Data.Turn).ResPts -= game.Data.HistoricalUnitObj(his).PP
                End If
            Else
                ' In single-slot mode the charge is the model master's PP split over the filled
                ' slots of his. Example: a master PP of 30 with 3 filled slots costs CInt(30/3) =
                ' 10.
                newhis = his
                Dim keppercount As Integer = 0
                For i = 0 To 9
                    If game.Data.HistoricalUnitObj(his).SubParts(i) > -1 Then
                        keppercount += 1
                    End If
                Next
                If freePPnoUnit = False Then
                    game.Data.RegimeObj(game.Data.Turn).ResPts -= CInt(game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(his).ModelMaster).PP / keppercount)
                End If
            End If
        End If
        If subpart = -1 Then
            ' A NameCounter of -1 leaves numbering off. Otherwise the model's counter is
            ' incremented first, so each copy takes the next number.
            If game.Data.HistoricalUnitObj(his).NameCounter > -1 Then
                game.Data.HistoricalUnitObj(his).NameCounter += 1
            End If
            'create historical unit
            Dim s As Integer = 0
            ' AddHistoricalUnit appends an entry, so the new historical unit is the last index.
            game.Data.AddHistoricalUnit()
            newhis = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(newhis).Counter = game.Data.HistoricalUnitObj(his).Counter
            newname = Trim(Str(game.Data.HistoricalUnitObj(his).NameCounter))
            ' Picks the English ordinal suffix, with 11, 12 and 13 of each hundred taking "th".
            ' Example: 21 gives "21st", 111 gives "111th", 102 gives "102nd".
            If (game.Data.HistoricalUnitObj(his).NameCounter + 10) Mod 10 = 1 And Not (game.Data.HistoricalUnitObj(his).NameCounter + 100) Mod 100 = 11 Then
                newname = newname + "st"
            ElseIf (game.Data.HistoricalUnitObj(his).NameCounter + 10) Mod 10 = 2 And Not (game.Data.HistoricalUnitObj(his).NameCounter + 100) Mod 100 = 12 Then
                newname = newname + "nd"
            ElseIf (game.Data.HistoricalUnitObj(his).NameCounter + 10) Mod 10 = 3 And Not (game.Data.HistoricalUnitObj(his).NameCounter + 100) Mod 100 = 13 Then
                newname = newname + "rd"
            Else
                newname = newname + "th"
            End If
            newcstrng = Trim(Str(game.Data.HistoricalUnitObj(his).NameCounter))
            ' Type 5 uses a Roman numeral as the whole name prefix with no suffix; types 6 and 7
            ' add "A" or "AG" to the counter string only.
            If game.Data.HistoricalUnitObj(his).Type = 5 Then
                newcstrng = game.HandyFunctionsObj.GetRomanNumerical(game.Data.HistoricalUnitObj(his).NameCounter)
                newname = newcstrng
            ElseIf game.Data.HistoricalUnitObj(his).Type = 6 Then
                newcstrng = Trim(Str(game.Data.HistoricalUnitObj(his).NameCounter)) + "A"
            ElseIf game.Data.HistoricalUnitObj(his).Type = 7 Then
                newcstrng = Trim(Str(game.Data.HistoricalUnitObj(his).NameCounter)) + "AG"
            End If
            ' A non-empty CounterString on the model overrides every numbering rule above.
            If Len(game.Data.HistoricalUnitObj(his).CounterString) > 0 Then
                newcstrng = game.Data.HistoricalUnitObj(his).CounterString
            End If
            ' Example: NameCounter 3 with the model name "Infantry Division" gives "3rd Infantry
            ' Division".
            newname = newname + " " + game.Data.HistoricalUnitObj(his).Name
            game.Data.HistoricalUnitObj(newhis).Name = newname
            game.Data.HistoricalUnitObj(newhis).CounterString = newcstrng
            game.Data.HistoricalUnitObj(newhis).Counter = game.Data.HistoricalUnitObj(his).Counter
            game.Data.HistoricalUnitObj(newhis).Green = game.Data.HistoricalUnitObj(his).Green
            game.Data.HistoricalUnitObj(newhis).Red = game.Data.HistoricalUnitObj(his).Red
            game.Data.HistoricalUnitObj(newhis).Blue = game.Data.HistoricalUnitObj(his).Blue
            game.Data.HistoricalUnitObj(newhis).Type = game.Data.HistoricalUnitObj(his).Type
            game.Data.HistoricalUnitObj(newhis).NoSplit = game.Data.HistoricalUnitObj(his).NoSplit
            game.Data.HistoricalUnitObj(newhis).TempRegime = reg
            ' ModelMaster links the copy back to its model. The overwrite branch below tests
            ' ModelMaster = -1 to tell ad hoc formations apart from model-based ones.
            game.Data.HistoricalUnitObj(newhis).ModelMaster = his
            ' When rule 343 is positive and the type is 5 or higher, an officer is recruited for
            ' the new unit and it is taken out of the pool.
            If game.Data.RuleVar(343) > 0 And game.Data.HistoricalUnitObj(newhis).Type >= 5 Then
                game.ProcessingObj.RecruitOfficer(reg, False, newhis, -1)
                game.Data.HistoricalUnitObj(newhis).Pool = False
            End If
        End If
        'assign subparts
        For fu = 0 To 9
            ' Slot contents and designations are copied from the model only when a whole new
            ' historical unit was created; in single-slot mode this loop changes nothing.
            If subpart = -1 Or subpart = fu Then
                If subpart = -1 Then
                    game.Data.HistoricalUnitObj(newhis).SubParts(fu) = game.Data.HistoricalUnitObj(his).SubParts(fu)
                    game.Data.HistoricalUnitObj(newhis).Designation(fu) = game.Data.HistoricalUnitObj(his).Designation(fu)
                End If
            End If
        Next

        'reuse subunits
        Dim OverWriteList As New SimpleList
        ' Records which slots of newhis are already taken, so that each slot receives at most one
        ' reused unit.
        Dim OverWriteListHistoricalP As New SimpleList
        Dim un As Integer
        Dim uh As Integer
        ' Collects the units that make up the formation being overwritten into OverWriteList.
        ' newname is reused here as a status text.
        If OverWriteUnr > -1 Then
            ' A unit with no historical unit is listed on its own, without scanning for siblings.
            If game.Data.UnitObj(OverWriteUnr).Historical = -1 Then
                newname = "Unit is currently a to be disbanded formation."
                OverWriteList.Add(OverWriteUnr, 0, 0, 0, 0, 0, 0, True)
                formationcheck = 1
            ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(OverWriteUnr).Historical).ModelMaster = -1 Then
                newname = "Unit is currently an ad hoc formation."
                newname = newname + " Current unit consists of " + Str(formationcheck) + " subunits."
                For j = 0 To game.Data.UnitCounter
                    ' Only units with PreDef -1 are gathered; OverWriteUnr itself is included when
                    ' it meets the same test.
                    If game.Data.UnitObj(j).PreDef = -1 Then
                        If game.Data.UnitObj(j).Historical = game.Data.UnitObj(OverWriteUnr).Historical Then
                            formationcheck += 1
                            OverWriteList.Add(j, 0, 0, 0, 0, 0, 0, True)
                        End If
                    End If
                Next j
            Else
                newname = "Current Model is " + game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(OverWriteUnr).Historical).ModelMaster).Name
                For j = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(j).PreDef = -1 Then
                        If game.Data.UnitObj(j).Historical = game.Data.UnitObj(OverWriteUnr).Historical Then
                            formationcheck += 1
                            OverWriteList.Add(j, 0, 0, 0, 0, 0, 0, True)
                        End If
                    End If
                Next j
                newname = newname + " Current unit consists of " + Str(formationcheck) + " subunits."
            End If
        End If

        If freePPnoUnit = False Then
            ' Each listed unit is matched to a free slot in three stages: same slot content, then
            ' same designation, then the closest power points. The list is walked backwards
            ' because matched units are removed from it during the walk.
            If subpart = -1 And OverWriteUnr > -1 Then
                For i = OverWriteList.Counter To 0 Step -1
                    un = OverWriteList.Id(i)
                    uh = game.Data.UnitObj(un).Historical
                    Dim uhs As Integer = game.Data.UnitObj(un).HistoricalSubPart
                    Dim ts As Integer
                    Dim tr As Integer = 0
                    For ts = 0 To 9
                        ' Units with no historical unit or no subpart skip the first two stages
                        ' and can only be placed by power points.
                        If uh > -1 And uhs > -1 Then
                            'here is an extra test to see of the unit has maybe the same model, but merchanted slots
                            If OverWriteListHistoricalP.FindNr(ts, -1, -1, -1, -1, -1) = -1 Then
                                If game.Data.HistoricalUnitObj(newhis).SubParts(ts) > -1 Then
                                    If game.Data.HistoricalUnitObj(uh).SubParts(uhs) = game.Data.HistoricalUnitObj(newhis).SubParts(ts) Then
                                        game.Data.UnitObj(un).HistoricalSubPart = ts
                                        OverWriteListHistoricalP.Add(ts, 0, 0, 0, 0, 0, 0, True)
                                        game.Data.UnitObj(un).Historical = newhis
                                        OverWriteList.Remove(un)
                                        tr = 1
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next ts

                    ' Second stage: used only when no slot holds the same content. A free slot
                    ' with an equal designation is accepted, and designation -1 on the new slot
                    ' never matches.
                    If tr = 0 Then
                        For ts = 0 To 9
                            If uh > -1 And uhs > -1 Then
                                If OverWriteListHistoricalP.FindNr(ts, -1, -1, -1, -1, -1) = -1 Then
                                    If game.Data.HistoricalUnitObj(newhis).Designation(ts) > -1 Then
                                        If game.Data.HistoricalUnitObj(uh).Designation(uhs) = game.Data.HistoricalUnitObj(newhis).Designation(ts) Then
                                            game.Data.UnitObj(un).HistoricalSubPart = ts
                                            OverWriteListHistoricalP.Add(ts, 0, 0, 0, 0, 0, 0, True)
                                            game.Data.UnitObj(un).Historical = newhis
                                            OverWriteList.Remove(un)
                                            tr = 1
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next ts
                    End If

                    ' Third stage: every free, filled slot is ranked by PowerPointsDifferent
                    ' between this unit and the slot's predefined unit, and the entry at index 0
                    ' after Sort is taken. When no slot is free, the unit stays unmatched and
                    ' unchanged.
                    If tr = 0 Then
                        Dim closestpart As New SimpleList
                        For ts = 0 To 9
                            If OverWriteListHistoricalP.FindNr(ts, -1, -1, -1, -1, -1) = -1 Then
                                If game.Data.HistoricalUnitObj(newhis).SubParts(ts) > -1 Then
                                    closestpart.Add(ts, game.HandyFunctionsObj.PowerPointsDifferent(un, game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(ts))), 0, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next
                        closestpart.Sort()
                        If closestpart.Counter > -1 Then
                            ts = closestpart.Id(0)
                            game.Data.UnitObj(un).HistoricalSubPart = ts
                            OverWriteListHistoricalP.Add(ts, 0, 0, 0, 0, 0, 0, True)
                            game.Data.UnitObj(un).Historical = newhis
                            OverWriteList.Remove(un)
                            tr = 1
                        End If
                    End If
                    ' This relies on ts still holding the matched slot, because each stage exits
                    ' its loop or sets ts on a match. The HQ flag comes from that slot's
                    ' predefined unit and the regime from TempRegime.
                    If tr = 1 Then
                        game.Data.UnitObj(un).Name = game.Data.HistoricalUnitObj(newhis).Name
                        game.Data.UnitObj(un).IsHQ = game.Data.UnitObj(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(ts))).IsHQ
                        game.Data.UnitObj(un).Regime = game.Data.HistoricalUnitObj(newhis).TempRegime
                    End If
                Next i
            Else
                ' This path creates one unit at x,y,map for each filled slot, or for the single
                ' requested slot. When OverWriteUnr is given here, subpart is set, so only that
                ' one unit is rewritten.
                For fu = 0 To 9
                    If subpart = -1 Or subpart = fu Then
                        If game.Data.HistoricalUnitObj(newhis).SubParts(fu) > -1 Then
                            If OverWriteUnr = -1 Then
                                game.Data.AddUnit(x, y, map)
                                un = game.Data.UnitCounter
                            Else
                                un = OverWriteUnr
                            End If
                            game.Data.UnitObj(un).Name = game.Data.HistoricalUnitObj(newhis).Name
                            game.Data.UnitObj(un).Historical = newhis
                            game.Data.UnitObj(un).IsHQ = game.Data.UnitObj(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(fu))).IsHQ
                            game.Data.UnitObj(un).Regime = game.Data.HistoricalUnitObj(newhis).TempRegime
                            game.Data.UnitObj(un).HistoricalSubPart = fu
                            ' New units start without an HQ; a reused unit keeps the HQ it already
                            ' has.
                            If OverWriteUnr = -1 Then
                                game.Data.UnitObj(un).HQ = -1
                            End If
                            ' In single-slot mode the unit takes its HQ from the first other unit
                            ' of the same historical unit that has one. The scan stops before
                            ' UnitCounter, so a unit just added is not compared with itself.
                            If subpart > -1 Then
                                Dim i2 As Integer
                                For i2 = 0 To game.Data.UnitCounter - 1
                                    If game.Data.UnitObj(i2).Historical = newhis And game.Data.UnitObj(i2).HQ > -1 Then
                                        game.Data.UnitObj(un).HQ = game.Data.UnitObj(i2).HQ
                                        GoTo ders
                                    End If
                                Next i2
ders:
                            End If

                        End If
                    End If
                Next fu
            End If

        End If
    End Sub

    ''' <summary>
    ''' Grows regnr by exactly one ring of hexes. The first pass only marks neutral, non-sea
    ''' neighbours in scratch matrices, so hexes taken in this call do not spread the growth any
    ''' further.
    ''' </summary>
    Sub AutoConquerNeutral(ByVal regnr As Integer)
        Dim m As Integer, mx As Integer, my As Integer, k As Integer, i As Integer
        Dim nmap(game.Data.MapCounter) As MapMatrix2

        For m = 0 To game.Data.MapCounter
            nmap(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
        Next
        game.Data.StepNr += 1
        Dim thishex As Coordinate
        For m = 0 To game.Data.MapCounter
            For mx = 0 To game.Data.MapObj(m).MapWidth
                For my = 0 To game.Data.MapObj(m).MapHeight
                    If game.Data.MapObj(m).HexObj(mx, my).Regime = regnr Then
                        For k = 1 To 6
                            ' Direction k runs over the six hex neighbours; onmap is False for
                            ' neighbours past the map edge.
                            thishex = game.HandyFunctionsObj.HexNeighbourSameMap(mx, my, m, k)
                            If thishex.onmap = True Then
                                If game.Data.MapObj(m).HexObj(thishex.x, thishex.y).Regime = -1 Then
                                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(m).HexObj(thishex.x, thishex.y).LandscapeType).IsSea Then
                                        nmap(m).Value(thishex.x, thishex.y) = 1
                                    End If
                                End If
                            End If
                        Next k
                    End If
                Next my
            Next mx
        Next m
        For m = 0 To game.Data.MapCounter
            For mx = 0 To game.Data.MapObj(m).MapWidth
                For my = 0 To game.Data.MapObj(m).MapHeight
                    If nmap(m).Value(mx, my) = 1 Then
                        game.Data.MapObj(m).HexObj(mx, my).Regime = regnr
                        ' Each hex that is taken is also logged in the hex history for regnr.
                        game.HandyFunctionsObj.HistoryAddHex(mx, my, m, regnr, -1, -1, -1, Nothing, -1, "", -1)
                    End If
                Next my
            Next mx
        Next m
    End Sub

    ''' <summary>
    ''' Copies up to three regime slot values, chosen by rules 650 to 652, into ExtraStat rows 0 to
    ''' 2 for the current round. A rule value of 0 or less leaves that row untouched, so slot 0 can
    ''' never be recorded.
    ''' </summary>
    Sub SetExtraStat(ByVal regnr As Integer)
        If game.Data.RuleVar(650) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(0, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(650))
        End If
        If game.Data.RuleVar(651) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(1, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(651))
        End If
        If game.Data.RuleVar(652) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(2, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(652))
        End If
    End Sub

    Public Sub SetInitialReconAndZOC(ByVal regnr As Integer)
        Dim m As Integer, mx As Integer, my As Integer, k As Integer, i As Integer
        For m = 0 To game.Data.MapCounter
            game.Data.MapObj(m).CanSee = False
            For mx = 0 To game.Data.MapObj(m).MapWidth
                For my = 0 To game.Data.MapObj(m).MapHeight
                    ' Visibility for regnr starts at 0 under shroud and at 1 with shroud off.
                    ' Recon, ZOC and MaxRecon are zeroed either way.
                    If game.Data.ShrowdOn = True Then
                        game.Data.MapObj(m).HexObj(mx, my).SeeNow(regnr) = 0
                    Else
                        game.Data.MapObj(m).HexObj(mx, my).SeeNow(regnr) = 1
                    End If
                    game.Data.MapObj(m).HexObj(mx, my).ReconPts(regnr) = 0
                    game.Data.MapObj(m).HexObj(mx, my).ZOCPts(regnr) = 0
                    game.Data.MapObj(m).HexObj(mx, my).MaxRecon = 0
                Next
            Next
        Next
        For m = 0 To game.Data.MapCounter
            For mx = 0 To game.Data.MapObj(m).MapWidth
                For my = 0 To game.Data.MapObj(m).MapHeight
                    ' Runs after the reset pass, so every hex's recon and ZOC for regnr are
                    ' rebuilt from zero.
                    game.HandyFunctionsObj.SetHexReconAndZOC(mx, my, m, regnr)
                Next
            Next
        Next

        Dim thishex As Coordinate
        For m = 0 To game.Data.MapCounter
            For mx = 0 To game.Data.MapObj(m).MapWidth
                For my = 0 To game.Data.MapObj(m).MapHeight
                    k = 0
                    ' The map's CanSee flag is also set when any hex on it has been seen before
                    ' (LastLT > -1), even if it has no recon now.
                    If game.Data.MapObj(m).HexObj(mx, my).LastLT(regnr) > -1 Then game.Data.MapObj(m).CanSee = True
                    If game.Data.MapObj(m).HexObj(mx, my).Regime = regnr Then k = 1
                    If game.Data.MapObj(m).HexObj(mx, my).Regime > -1 Then
                        ' Hexes of a regime whose relation to regnr is 2 count as own hexes only
                        ' while rule 328 equals 1.
                        If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(m).HexObj(mx, my).Regime) = 2 And game.Data.RuleVar(328) = 1 Then
                            k = 1
                        End If
                    End If
                    If k = 1 Then
                        ' Recon is only raised, never lowered. Example: with existing recon 3 and
                        ' RuleVar(8) = 2, it stays 3; with existing recon 0 it becomes 2.
                        If game.Data.RuleVar(8) > game.Data.MapObj(m).HexObj(mx, my).ReconPts(regnr) Then
                            game.Data.MapObj(m).HexObj(mx, my).ReconPts(regnr) = game.Data.RuleVar(8)
                            game.Data.MapObj(m).CanSee = True
                        End If
                        ' k doubles as the direction counter; it is reset to 0 at the start of
                        ' each hex.
                        For k = 1 To 6
                            thishex = game.HandyFunctionsObj.HexNeighbourSameMap(mx, my, m, k)
                            If thishex.onmap = True Then
                                If game.Data.RuleVar(8) > game.Data.MapObj(m).HexObj(thishex.x, thishex.y).ReconPts(regnr) Then
                                    game.Data.MapObj(m).HexObj(thishex.x, thishex.y).ReconPts(regnr) = game.Data.RuleVar(8)
                                    game.Data.MapObj(m).CanSee = True
                                End If
                            End If
                        Next k
                    End If
                Next
            Next
        Next

        For m = 0 To game.Data.MapCounter
            For mx = 0 To game.Data.MapObj(m).MapWidth
                For my = 0 To game.Data.MapObj(m).MapHeight
                    ' Any recon of 1 or more makes the hex visible now and refreshes the last-seen
                    ' terrain, sprite and owner for regnr.
                    If game.Data.MapObj(m).HexObj(mx, my).ReconPts(regnr) >= 1 Then
                        game.Data.MapObj(m).HexObj(mx, my).SeeNow(regnr) = 1
                        game.Data.MapObj(m).HexObj(mx, my).LastLT(regnr) = game.Data.MapObj(m).HexObj(mx, my).LandscapeType
                        game.Data.MapObj(m).HexObj(mx, my).LastSpr(regnr) = game.Data.MapObj(m).HexObj(mx, my).SpriteNr
                        game.Data.MapObj(m).HexObj(mx, my).LastReg(regnr) = game.Data.MapObj(m).HexObj(mx, my).Regime
                    End If
                    ' MaxRecon is a single value per hex, not one per regime, so after this call
                    ' it holds regnr's recon.
                    game.Data.MapObj(m).HexObj(mx, my).MaxRecon = game.Data.MapObj(m).HexObj(mx, my).ReconPts(regnr)
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Calls DoZOCConquest for every hex on every map in four full sweeps. The sweep count is fixed
    ''' and does not depend on whether anything changed.
    ''' </summary>
    Sub IntialZOCConquestCheck(ByVal regnr As Integer)
        Dim m As Integer, mx As Integer, my As Integer, k As Integer, i As Integer
        For i = 0 To 3
            For m = 0 To game.Data.MapCounter
                For mx = 0 To game.Data.MapObj(m).MapWidth
                    For my = 0 To game.Data.MapObj(m).MapHeight
                        game.HandyFunctionsObj.DoZOCConquest(mx, my, m, regnr)
                    Next
                Next
            Next
        Next

    End Sub

End Class
