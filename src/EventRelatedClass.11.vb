' Event actions that change troops and their stats on the event map: they convert troops from one
' subformation type to another, remove a random share of troops by unit group, people,
' reinforcement type or morale, cut readiness, set combat modifiers, scale anti-supply ranges and
' place map labels. All of them read and write the shared game.Data, and game.EditObj.EventMap
' selects the map. Troop changes go through HandyFunctionsObj.RemoveTroops and AddTroops3. A unit
' left with no subformations is taken off its hex list and then deleted with game.Data.RemoveUnit.
' The conversion and readiness actions leave a count in game.Data.TempVar(999), which ExecSetLabel
' appends to its text, so the counting action has to run before the label action for the label to
' show that result.
Imports System.Math
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Converts troops of subformation type from into type too in every unit on the event map. When
    ''' people is not -1, only subformations of that people are taken. Each matching subformation
    ''' loses a random number of troops, and the same number is re-added as too with the old people,
    ''' XP, readiness, AP, morale, entrenchment and move type. When too is -1 the troops are only
    ''' removed.
    ''' </summary>
    Public Sub ExecMutateRandomSFType(ByVal people As Integer, ByVal randomy As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        ' No new generator is made for each call. This method shares the
        ' DrawMod.RandyNumber generator used by the removal actions.
        Dim MyRandy As Random = DrawMod.RandyNumber
        Dim Sandy, MapX, MapY, Slot, Z, Counter, SFCounter, SFSlot, MainCounter, CurrentPplchosen, QtyRemoved As Integer
        Dim Attack, Defence, Entrench As Integer
        Dim defenceMod, FortLevel As Integer
        Dim OutList As SimpleList
        Dim Supplied As Integer
        Dim XP, Rdn, ReinfPool As Integer
        Dim Mor As Integer
        Dim SpecialForce, MoveType, Len1, TempCounter, Minimum, YPos(,), TempSFQty As Integer
        Dim PplChosen(), SFTypeChosen() As Boolean
        For MapX = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For MapY = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                Counter = game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).UnitCounter
                Do While Counter >= 0

                    SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).UnitList(Counter)
                    OutList = New SimpleList
                    Dim Counter2 As Integer
                    Dim index As Integer
                    ' Matches are first collected into OutList and only converted in the loop
                    ' after it. Because of this, RemoveTroops and AddTroops3 never change SFList
                    ' while it is still being scanned.
                    For Counter2 = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                        index = game.Data.UnitObj(SFCounter).SFList(Counter2)
                        If game.Data.SFObj(index).Type = from And (game.Data.SFObj(index).People = people Or people = -1) Then
                            If game.Data.Turn = game.Data.UnitObj(SFCounter).Regime Then
                                ' For the regime whose turn it is, the weight is offset by -99000,
                                ' so Qty 4 gives -98996 while an enemy Qty 4 stays 4. This method
                                ' walks OutList in insertion order and does not sort it.
                                OutList.Add(index, -99000 + game.Data.SFObj(index).Qty)
                            Else
                                OutList.Add(index, game.Data.SFObj(index).Qty)
                            End If

                        End If
                    Next
                    Dim c4 As Integer
                    For c4 = 0 To OutList.Counter
                        SFSlot = OutList.Id(c4)
                        CurrentPplchosen = game.Data.SFObj(SFSlot).People
                        TempSFQty = game.Data.SFObj(SFSlot).Qty

                        Dim i2 As Integer
                        ' TempSFQty starts at the full quantity and drops by one for each draw
                        ' above randomy. Next(0,100) yields 0 to 99, so each troop is converted
                        ' with chance (randomy+1)/100. Example: Qty 10 and randomy 49 give a
                        ' 50/100 chance per troop, so about 5 convert. A randomy of 99 or more
                        ' converts all of them, and a negative randomy converts none.
                        For i2 = 1 To TempSFQty
                            If MyRandy.Next(0, 100) > randomy Then TempSFQty -= 1
                        Next
                        ' Adds the subformation's whole quantity as read before any removal. The
                        ' sum over every matching subformation on the map is written to
                        ' TempVar(999) at the end.
                        ReinfPool += game.Data.SFObj(SFSlot).Qty

                        ' These stats are read from SFSlot before RemoveTroops runs, so the new
                        ' troops of type too inherit them whatever the removal does to that slot.
                        XP = game.Data.SFObj(SFSlot).Xp
                        Rdn = game.Data.SFObj(SFSlot).Rdn
                        Attack = game.Data.SFObj(SFSlot).Ap
                        Mor = game.Data.SFObj(SFSlot).Mor
                        Entrench = game.Data.SFObj(SFSlot).CurrentEntrench
                        MoveType = game.Data.SFObj(SFSlot).MoveType

                        ' A too of -1 means the troops are only removed, with no replacement type.
                        If too = -1 Then

                            game.HandyFunctionsObj.RemoveTroops(SFCounter, from, CurrentPplchosen, TempSFQty, MoveType)
                        Else
                            'remove the old and add the new! (too)


                            game.HandyFunctionsObj.RemoveTroops(SFCounter, from, CurrentPplchosen, TempSFQty, MoveType)

                            ' The replacement count is TempSFQty, the same number just removed, so
                            ' the unit's troop total stays unchanged apart from the type.
                            game.HandyFunctionsObj.AddTroops3(SFCounter, too, CurrentPplchosen, TempSFQty, XP, Rdn, Attack, Mor, -1, Entrench, 0, 0, MoveType, 0)

                        End If

                    Next

                    'remove unit if empty
                    If game.Data.UnitObj(SFCounter).SFCount = -1 Then
                        ' An SFCount of -1 means the unit holds no subformations. Here an emptied
                        ' unit is deleted even when it is an HQ. It is first taken off the hex
                        ' list and then removed from game.Data.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).RemoveUnitFromList(SFCounter)
                        game.Data.RemoveUnit(SFCounter)
                    End If

                    Counter -= 1
                Loop
            Next
        Next
        'store temp value
        game.Data.TempVar(999) = ReinfPool

    End Sub


    ''' <summary>
    ''' Converts exactly one troop of type from into too (or only removes it when too is -1). It
    ''' takes the first unit found, scanning columns then rows, in a hex whose AreaCode(areaslot)
    ''' equals areacode. TempVar(999) becomes 1 after a conversion, or 0 when no hex in the area
    ''' holds a matching subformation.
    ''' </summary>
    Public Sub ExecSingleMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim Sandy, MapX, MapY, Slot, Z, Counter, SFCounter, SFSlot, MainCounter, CurrentPplchosen, QtyRemoved As Integer
        Dim Attack, Defence, Entrench As Integer
        Dim defenceMod, FortLevel As Integer
        Dim OutList As SimpleList
        Dim Supplied As Integer
        Dim XP, Rdn As Integer
        Dim Mor As Integer
        Dim SpecialForce, MoveType, Len1, TempCounter, Minimum, YPos(,), TempSFQty As Integer
        Dim PplChosen(), SFTypeChosen() As Boolean
        For MapX = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For MapY = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Hexes outside the area are skipped entirely, so units there are never examined.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).AreaCode(areaslot) = areacode Then
                    Counter = game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).UnitCounter
                    Do While Counter >= 0

                        SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).UnitList(Counter)
                        OutList = New SimpleList
                        Dim Counter2 As Integer
                        Dim index As Integer
                        For Counter2 = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                            index = game.Data.UnitObj(SFCounter).SFList(Counter2)
                            ' Unlike the random version, people is not filtered here, so a
                            ' subformation of any people can be chosen.
                            If game.Data.SFObj(index).Type = from Then
                                If game.Data.Turn = game.Data.UnitObj(SFCounter).Regime Then
                                    'move own troops to the end of list, so we dont resupply ourself
                                    OutList.Add(index, -99000 + game.Data.SFObj(index).Qty)
                                Else
                                    ' Enemy weights are the plain quantity, while own-turn weights
                                    ' sit near -99000. Example: own Qty 5 gives -98995 and enemy
                                    ' Qty 3 gives 3, so own-regime and enemy entries always fall
                                    ' on opposite sides of the sort.
                                    OutList.Add(index, game.Data.SFObj(index).Qty)
                                End If

                            End If
                        Next
                        If OutList.Counter > -1 Then

                            ' Id(0) after sorting is the single subformation chosen for
                            ' conversion. Which entry comes first depends on SimpleList.Sort's
                            ' ordering of the weights.
                            OutList.Sort()

                            SFSlot = OutList.Id(0)

                            ' QtyRemoved marks that a conversion happened. The early exit below
                            ' depends on it becoming 1.
                            QtyRemoved += 1

                            CurrentPplchosen = game.Data.SFObj(SFSlot).People
                            XP = game.Data.SFObj(SFSlot).Xp
                            Rdn = game.Data.SFObj(SFSlot).Rdn
                            Attack = game.Data.SFObj(SFSlot).Ap
                            Mor = game.Data.SFObj(SFSlot).Mor
                            Entrench = game.Data.SFObj(SFSlot).CurrentEntrench
                            MoveType = game.Data.SFObj(SFSlot).MoveType

                            If too = -1 Then

                                game.HandyFunctionsObj.RemoveTroops(SFCounter, from, CurrentPplchosen, 1, MoveType)
                            Else
                                'remove the old and add the new! (too)


                                game.HandyFunctionsObj.RemoveTroops(SFCounter, from, CurrentPplchosen, 1, MoveType)

                                game.HandyFunctionsObj.AddTroops3(SFCounter, too, CurrentPplchosen, 1, XP, Rdn, Attack, Mor, -1, Entrench, 0, 0, MoveType, 0)

                            End If

                        End If

                        ' The empty-unit check runs before the exit, so a unit whose only troop
                        ' was just converted away (too = -1) is still removed from the map.
                        If game.Data.UnitObj(SFCounter).SFCount = -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).RemoveUnitFromList(SFCounter)
                            game.Data.RemoveUnit(SFCounter)
                        End If

                        ' This check runs for every unit visited, but QtyRemoved stays 0 until a
                        ' conversion occurs. The method therefore keeps scanning until the first
                        ' match and then stops.
                        If QtyRemoved > 0 Then
                            game.Data.TempVar(999) = QtyRemoved
                            Exit Sub
                        End If
                        Counter -= 1
                    Loop
                End If

            Next
        Next
        'store temp value
        game.Data.TempVar(999) = QtyRemoved

    End Sub

    ''' <summary>
    ''' Same single-troop conversion as ExecSingleMutateSFType, but limited to the hex at x, y and
    ''' with no bias by regime. If x, y lies outside the map, no hex matches and TempVar(999) is set
    ''' to 0.
    ''' </summary>
    Public Sub ExecSingleMutateSFTypexy(ByVal x As Integer, ByVal y As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim Sandy, MapX, MapY, Slot, Z, Counter, SFCounter, SFSlot, MainCounter, CurrentPplchosen, QtyRemoved As Integer
        Dim Attack, Defence, Entrench As Integer
        Dim defenceMod, FortLevel As Integer
        Dim OutList As SimpleList
        Dim Supplied As Integer
        Dim XP, Rdn As Integer
        Dim Mor As Integer
        Dim SpecialForce, MoveType, Len1, TempCounter, Minimum, YPos(,), TempSFQty As Integer
        Dim PplChosen(), SFTypeChosen() As Boolean
        For MapX = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For MapY = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' The whole grid is walked, but only the hex whose coordinates equal x, y does any
                ' work.
                If MapX = x And MapY = y Then
                    Counter = game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).UnitCounter
                    Do While Counter >= 0

                        SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).UnitList(Counter)
                        OutList = New SimpleList
                        Dim Counter2 As Integer
                        Dim index As Integer
                        For Counter2 = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                            index = game.Data.UnitObj(SFCounter).SFList(Counter2)
                            ' The weight is only the subformation's quantity; the active regime
                            ' plays no part in choosing which subformation is converted.
                            If game.Data.SFObj(index).Type = from Then OutList.Add(index, game.Data.SFObj(index).Qty)
                        Next
                        If OutList.Counter > -1 Then

                            OutList.Sort()

                            SFSlot = OutList.Id(0)

                            QtyRemoved += 1

                            CurrentPplchosen = game.Data.SFObj(SFSlot).People
                            XP = game.Data.SFObj(SFSlot).Xp
                            Rdn = game.Data.SFObj(SFSlot).Rdn
                            Attack = game.Data.SFObj(SFSlot).Ap
                            Mor = game.Data.SFObj(SFSlot).Mor
                            Entrench = game.Data.SFObj(SFSlot).CurrentEntrench
                            MoveType = game.Data.SFObj(SFSlot).MoveType

                            If too = -1 Then
                                game.HandyFunctionsObj.RemoveTroops(SFCounter, from, CurrentPplchosen, 1, MoveType)

                            Else
                                'remove the old and add the new! (too)


                                game.HandyFunctionsObj.RemoveTroops(SFCounter, from, CurrentPplchosen, 1, MoveType)

                                game.HandyFunctionsObj.AddTroops3(SFCounter, too, CurrentPplchosen, 1, XP, Rdn, Attack, Mor, -1, Entrench, 0, 0, MoveType, 0)

                            End If

                        End If

                        If game.Data.UnitObj(SFCounter).SFCount = -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(MapX, MapY).RemoveUnitFromList(SFCounter)
                            game.Data.RemoveUnit(SFCounter)
                        End If

                        If QtyRemoved > 0 Then
                            game.Data.TempVar(999) = QtyRemoved
                            Exit Sub
                        End If
                        Counter -= 1
                    Loop
                End If

            Next
        Next
        'store temp value
        game.Data.TempVar(999) = QtyRemoved

    End Sub

    ''' <summary>
    ''' Scales the anti-supply range of every subformation type with the given move type, or of all
    ''' types when movtyp is -1, to percent of its current value. CInt rounds halves to even: a
    ''' range of 5 at 150 percent becomes 7.5, which rounds to 8, and a range of 5 at 50 percent
    ''' becomes 2.5, which rounds to 2.
    ''' </summary>
    Public Sub ExecChangeASRange(ByVal movtyp As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim z As Integer

        For z = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(z).MoveType = movtyp Or movtyp = -1 Then
                ' The change compounds: running the action twice at 50 percent turns a range of 8
                ' into 4 and then 2.
                game.Data.SFTypeObj(z).AntiSupplyRange = CInt(game.Data.SFTypeObj(z).AntiSupplyRange * (percent / 100))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the combat modifier of people pplnr against people group pplgroup to a factor taken
    ''' from a percentage. A newpercent of 125 is stored as 1.25 and 100 as 1.0. The value replaces
    ''' the old one rather than multiplying it.
    ''' </summary>
    Public Sub ExecChangecombatModVS(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.PeopleObj(pplnr).BattleVSMod(pplgroup) = CSng(newpercent / 100)
    End Sub


    ''' <summary>
    ''' Removes a random share of troops from every unit on hex ix, iy and then from every unit
    ''' carried aboard a unit standing on that hex. Only subformations whose type belongs to unit
    ''' group sftypegroup are affected, or all of them when sftypegroup is -1.
    ''' </summary>
    Public Sub ExecRemoveTroops(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim TempCounter, QtyRemoved, TempX, TempY, SFCounter, SFSlot, UnitStrength, MainCounter, CurrentPplchosen, CurrentSFType As Integer
        Dim XP, Rdn, Mor, Attack, Entrench As Integer
        Dim SFsRemoved(), CurrentQty As Integer
        Dim PutInList, Chance, Foundy, SpecialForce As Integer
        Dim OutList As SimpleList

        'first remove for all units at the hex
        TempCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        ' Units are visited from the top of the hex list down, so deleting the current unit does
        ' not disturb the lower positions that are still to be visited.
        Do While TempCounter >= 0
            SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(TempCounter)
            OutList = New SimpleList
            Dim Counter As Integer
            Dim index As Integer
            For Counter = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                index = game.Data.UnitObj(SFCounter).SFList(Counter)
                QtyRemoved += 1
                CurrentSFType = game.Data.SFObj(index).Type
                CurrentPplchosen = game.Data.SFObj(index).People
                XP = game.Data.SFObj(index).Xp
                Rdn = game.Data.SFObj(index).Rdn
                Attack = game.Data.SFObj(index).Ap
                Mor = game.Data.SFObj(index).Mor
                Entrench = game.Data.SFObj(index).CurrentEntrench

                SpecialForce = 0
                If game.Data.SFTypeObj(CurrentSFType).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    Dim i2 As Integer
                    For i2 = 1 To game.Data.SFObj(index).Qty
                        ' Each troop gets its own draw. Next(1,100) yields 1 to 99, so a
                        ' percentage of 50 removes a troop when the draw is 50 or less. Any
                        ' percentage above 99 removes every troop, and a percentage of 0 removes
                        ' none.
                        If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then SpecialForce += 1
                    Next
                End If

                ' All troops picked from this subformation are removed in one call, with the count
                ' in SpecialForce.
                If SpecialForce > 0 Then game.HandyFunctionsObj.RemoveTroops(SFCounter, CurrentSFType, CurrentPplchosen, SpecialForce, game.Data.SFObj(index).MoveType)
            Next

            ' HQ units are kept even when they have no troops left.
            If game.Data.UnitObj(SFCounter).SFCount = -1 And game.Data.UnitObj(SFCounter).IsHQ = False Then
                'Unit now empty
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(SFCounter)
                game.Data.RemoveUnit(SFCounter)
            End If
            TempCounter -= 1
        Loop

        'then for all units ON BOARD the away team
        For TempCounter = 0 To game.Data.UnitCounter
            ' A unit with X of -1 that is not predefined is treated as carried. Its OnBoard unit's
            ' position decides whether it shares the hex.
            If game.Data.UnitObj(TempCounter).PreDef = -1 And game.Data.UnitObj(TempCounter).X = -1 Then
                ' Carried units only lose troops in this pass. Their removal from the hex list is
                ' not done here because they are not on that list.
                If game.Data.UnitObj(game.Data.UnitObj(TempCounter).OnBoard).X = ix And game.Data.UnitObj(game.Data.UnitObj(TempCounter).OnBoard).Y = iy Then
                    SFCounter = TempCounter
                    OutList = New SimpleList
                    Dim Counter As Integer
                    Dim index As Integer
                    For Counter = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                        index = game.Data.UnitObj(SFCounter).SFList(Counter)
                        QtyRemoved += 1
                        CurrentSFType = game.Data.SFObj(index).Type
                        CurrentPplchosen = game.Data.SFObj(index).People
                        XP = game.Data.SFObj(index).Xp
                        Rdn = game.Data.SFObj(index).Rdn
                        Attack = game.Data.SFObj(index).Ap
                        Mor = game.Data.SFObj(index).Mor
                        Entrench = game.Data.SFObj(index).CurrentEntrench

                        SpecialForce = 0
                        If game.Data.SFTypeObj(CurrentSFType).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                            Dim i2 As Integer
                            For i2 = 1 To game.Data.SFObj(index).Qty
                                If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then SpecialForce += 1
                            Next
                        End If

                        If SpecialForce > 0 Then game.HandyFunctionsObj.RemoveTroops(SFCounter, CurrentSFType, CurrentPplchosen, SpecialForce, game.Data.SFObj(index).MoveType)
                    Next

                End If
            End If

        Next


    End Sub

    ''' <summary>
    ''' Applies the random troop removal to every non-predefined unit in the game, whether on the
    ''' map or carried. A subformation is affected only when it matches unit group sftypegroup,
    ''' people and reinforcement type reinftype; a value of -1 for any of these three lets
    ''' everything through for that test.
    ''' </summary>
    Public Sub ExecRemoveTroopsGlobal(ByVal sftypegroup As Integer, ByVal people As Integer, ByVal reinftype As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim TempCounter, QtyRemoved, TempX, TempY, SFCounter, SFSlot, UnitStrength, MainCounter, CurrentPplchosen, CurrentSFType As Integer
        Dim XP, Rdn, Mor, Attack, Entrench As Integer
        Dim SFsRemoved(), CurrentQty As Integer
        Dim PutInList, Chance, Foundy, SpecialForce As Integer
        Dim OutList As SimpleList

        ' The unit table is walked downward because game.Data.RemoveUnit can run inside the loop.
        ' Counting down keeps the lower indices that are still to be visited in place.
        For TempCounter = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(TempCounter).PreDef = -1 Then
                TempX = game.Data.UnitObj(TempCounter).X
                TempY = game.Data.UnitObj(TempCounter).Y
                OutList = New SimpleList
                Dim Counter As Integer
                Dim index As Integer
                For Counter = game.Data.UnitObj(TempCounter).SFCount To 0 Step -1
                    index = game.Data.UnitObj(TempCounter).SFList(Counter)
                    QtyRemoved += 1
                    CurrentSFType = game.Data.SFObj(index).Type
                    CurrentPplchosen = game.Data.SFObj(index).People
                    XP = game.Data.SFObj(index).Xp
                    Rdn = game.Data.SFObj(index).Rdn
                    Attack = game.Data.SFObj(index).Ap
                    Mor = game.Data.SFObj(index).Mor
                    Entrench = game.Data.SFObj(index).CurrentEntrench

                    SpecialForce = 0
                    ' The three filters are nested, so a subformation must pass all of them before
                    ' any draw is made.
                    If game.Data.SFTypeObj(CurrentSFType).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                        If game.Data.SFObj(index).People = people Or people = -1 Then
                            If game.Data.SFTypeObj(CurrentSFType).ReinforcementType = reinftype Or reinftype = -1 Then
                                Dim i2 As Integer
                                For i2 = 1 To game.Data.SFObj(index).Qty
                                    ' Next(1,100) gives 1 to 99. A percentage of 30 removes each
                                    ' troop with 30/99 chance, and any value above 99 removes all
                                    ' troops.
                                    If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then SpecialForce += 1
                                Next
                            End If
                        End If
                    End If

                    ' TempCounter is the unit index itself here, because the units come straight
                    ' from the unit table rather than from a hex list.
                    If SpecialForce > 0 Then game.HandyFunctionsObj.RemoveTroops(TempCounter, CurrentSFType, CurrentPplchosen, SpecialForce, game.Data.SFObj(index).MoveType)
                Next

                ' HQ units survive with no troops; other emptied units on the map are taken off
                ' their hex and deleted.
                If game.Data.UnitObj(TempCounter).SFCount = -1 And game.Data.UnitObj(TempCounter).IsHQ = False And TempX > -1 Then
                    'Unit now empty
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).RemoveUnitFromList(TempCounter)
                    game.Data.RemoveUnit(TempCounter)
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Removes a random share of troops whose subformation type has reinforcement type rgroup (any
    ''' type when rgroup is -1). With ix of -1, the hex pass is skipped and iy is read as a unit
    ''' index: that unit, and any unit aboard a unit at X -1, Y iy, is processed instead.
    ''' </summary>
    Public Sub ExecRemoveTroopsByReinforcementType(ByVal ix As Integer, ByVal iy As Integer, ByVal rgroup As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim TempCounter, QtyRemoved, TempX, TempY, SFCounter, SFSlot, UnitStrength, MainCounter, CurrentPplchosen, CurrentSFType As Integer
        Dim XP, Rdn, Mor, Attack, Entrench As Integer
        Dim SFsRemoved(), CurrentQty As Integer
        Dim PutInList, Chance, Foundy, SpecialForce As Integer
        Dim OutList As SimpleList

        'first remove for all units at the hex
        If ix > -1 Then

            ' This hex pass only runs when ix names a real column. Emptied non-HQ units here are
            ' taken off the hex and deleted.
            TempCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
            Do While TempCounter >= 0
                SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(TempCounter)
                OutList = New SimpleList
                Dim Counter As Integer
                Dim index As Integer
                For Counter = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                    index = game.Data.UnitObj(SFCounter).SFList(Counter)
                    QtyRemoved += 1
                    CurrentSFType = game.Data.SFObj(index).Type
                    CurrentPplchosen = game.Data.SFObj(index).People
                    XP = game.Data.SFObj(index).Xp
                    Rdn = game.Data.SFObj(index).Rdn
                    Attack = game.Data.SFObj(index).Ap
                    Mor = game.Data.SFObj(index).Mor
                    Entrench = game.Data.SFObj(index).CurrentEntrench

                    SpecialForce = 0
                    If game.Data.SFTypeObj(CurrentSFType).ReinforcementType = rgroup Or rgroup = -1 Then
                        Dim i2 As Integer
                        For i2 = 1 To game.Data.SFObj(index).Qty
                            If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then SpecialForce += 1
                        Next
                    End If

                    If SpecialForce > 0 Then game.HandyFunctionsObj.RemoveTroops(SFCounter, CurrentSFType, CurrentPplchosen, SpecialForce, game.Data.SFObj(index).MoveType)
                Next

                If game.Data.UnitObj(SFCounter).SFCount = -1 And game.Data.UnitObj(SFCounter).IsHQ = False Then
                    'Unit now empty
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(SFCounter)
                    game.Data.RemoveUnit(SFCounter)
                End If
                TempCounter -= 1
            Loop
        End If

        'then for all units ON BOARD the away team
        For TempCounter = 0 To game.Data.UnitCounter
            ' A unit is considered when it is a carried non-predefined unit, or when it is the
            ' unit named directly by iy in unit mode (ix = -1).
            If (game.Data.UnitObj(TempCounter).PreDef = -1 And game.Data.UnitObj(TempCounter).X = -1) Or (ix = -1 And iy = TempCounter) Then
                Chance = 0
                ' In unit mode the named unit always qualifies, even if it stands on the map.
                If ix = -1 And iy = TempCounter Then Chance = 1
                ' The carrier check is guarded, so a unit with no OnBoard (-1) is never looked up
                ' as a carrier.
                If game.Data.UnitObj(TempCounter).OnBoard > -1 Then
                    If game.Data.UnitObj(game.Data.UnitObj(TempCounter).OnBoard).X = ix And game.Data.UnitObj(game.Data.UnitObj(TempCounter).OnBoard).Y = iy Then Chance = 1
                End If
                ' Units processed in this second pass lose troops but are never deleted, even when
                ' they end up empty.
                If Chance = 1 Then
                    SFCounter = TempCounter
                    OutList = New SimpleList
                    Dim Counter As Integer
                    Dim index As Integer
                    For Counter = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                        index = game.Data.UnitObj(SFCounter).SFList(Counter)
                        QtyRemoved += 1
                        CurrentSFType = game.Data.SFObj(index).Type
                        CurrentPplchosen = game.Data.SFObj(index).People
                        XP = game.Data.SFObj(index).Xp
                        Rdn = game.Data.SFObj(index).Rdn
                        Attack = game.Data.SFObj(index).Ap
                        Mor = game.Data.SFObj(index).Mor
                        Entrench = game.Data.SFObj(index).CurrentEntrench

                        SpecialForce = 0
                        If game.Data.SFTypeObj(CurrentSFType).ReinforcementType = rgroup Or rgroup = -1 Then
                            Dim i2 As Integer
                            For i2 = 1 To game.Data.SFObj(index).Qty
                                If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then SpecialForce += 1
                            Next
                        End If

                        If SpecialForce > 0 Then game.HandyFunctionsObj.RemoveTroops(SFCounter, CurrentSFType, CurrentPplchosen, SpecialForce, game.Data.SFObj(index).MoveType)
                    Next

                End If
            End If

        Next


    End Sub

    ''' <summary>
    ''' Removes a random share of the troops belonging to people ppl2 from every unit on hex ix, iy.
    ''' Other people are left alone, and there is no -1 wildcard: ppl2 must match exactly. Units
    ''' carried aboard units on the hex are not touched.
    ''' </summary>
    Public Sub ExecRemoveTroopsByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal ppl2 As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim TempCounter, QtyRemoved, TempX, TempY, SFCounter, SFSlot, UnitStrength, MainCounter, CurrentPplchosen, CurrentSFType As Integer
        Dim XP, Rdn, Mor, Attack, Entrench As Integer
        Dim SFsRemoved(), CurrentQty As Integer
        Dim PutInList, Chance, Foundy, SpecialForce As Integer
        Dim OutList As SimpleList

        'first remove for all units at the hex
        TempCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        Do While TempCounter >= 0
            SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(TempCounter)
            OutList = New SimpleList
            Dim Counter As Integer
            ' index first holds the top SFCount as the loop bound, which is evaluated once. Inside
            ' the loop it is reused for each subformation's slot number.
            Dim index As Integer = game.Data.UnitObj(SFCounter).SFCount
            For Counter = index To 0 Step -1
                index = game.Data.UnitObj(SFCounter).SFList(Counter)
                QtyRemoved += 1
                CurrentSFType = game.Data.SFObj(index).Type
                CurrentPplchosen = game.Data.SFObj(index).People
                XP = game.Data.SFObj(index).Xp
                Rdn = game.Data.SFObj(index).Rdn
                Attack = game.Data.SFObj(index).Ap
                Mor = game.Data.SFObj(index).Mor
                Entrench = game.Data.SFObj(index).CurrentEntrench

                ' The draw loop only runs for matching subformations, so subformations of other
                ' people use no random numbers.
                If CurrentPplchosen = ppl2 Then
                    SpecialForce = 0
                    Dim i2 As Integer
                    For i2 = 1 To game.Data.SFObj(index).Qty
                        If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then SpecialForce += 1
                    Next
                    If SpecialForce > 0 Then game.HandyFunctionsObj.RemoveTroops(SFCounter, CurrentSFType, CurrentPplchosen, SpecialForce, game.Data.SFObj(index).MoveType)
                End If
            Next

            ' An emptied non-HQ unit is taken off the hex and deleted. An HQ unit stays in place
            ' with no troops.
            If game.Data.UnitObj(SFCounter).SFCount = -1 And game.Data.UnitObj(SFCounter).IsHQ = False Then
                'Unit now empty
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(SFCounter)
                game.Data.RemoveUnit(SFCounter)
            End If
            TempCounter -= 1
        Loop
    End Sub

    ''' <summary>
    ''' Removes a random share of troops from subformations on hex ix, iy whose morale is at or
    ''' below mor2. With mor2 of 30, a subformation at morale 30 is included and one at 31 is not.
    ''' Carried units are not affected.
    ''' </summary>
    Public Sub ExecRemoveTroopsByLowMorale(ByVal ix As Integer, ByVal iy As Integer, ByVal mor2 As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim TempCounter, QtyRemoved, TempX, TempY, SFCounter, SFSlot, UnitStrength, MainCounter, CurrentPplchosen, CurrentSFType As Integer
        Dim XP, Rdn, Mor, Attack, Entrench As Integer
        Dim SFsRemoved(), CurrentQty As Integer
        Dim PutInList, Chance, Foundy, SpecialForce As Integer
        Dim OutList As SimpleList

        'first remove for all units at the hex
        TempCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        Do While TempCounter >= 0
            SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(TempCounter)
            OutList = New SimpleList
            Dim Counter As Integer
            Dim index As Integer = game.Data.UnitObj(SFCounter).SFCount
            For Counter = index To 0 Step -1
                index = game.Data.UnitObj(SFCounter).SFList(Counter)
                QtyRemoved += 1
                CurrentSFType = game.Data.SFObj(index).Type
                CurrentPplchosen = game.Data.SFObj(index).People
                XP = game.Data.SFObj(index).Xp
                Rdn = game.Data.SFObj(index).Rdn
                Attack = game.Data.SFObj(index).Ap
                Mor = game.Data.SFObj(index).Mor
                Entrench = game.Data.SFObj(index).CurrentEntrench

                ' Mor was read from the subformation just above, so the test uses its morale
                ' before any removal in this pass.
                If Mor <= mor2 Then
                    SpecialForce = 0
                    Dim i2 As Integer
                    For i2 = 1 To game.Data.SFObj(index).Qty
                        If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then SpecialForce += 1
                    Next
                    If SpecialForce > 0 Then game.HandyFunctionsObj.RemoveTroops(SFCounter, CurrentSFType, CurrentPplchosen, SpecialForce, game.Data.SFObj(index).MoveType)
                End If
            Next

            ' Same empty-unit rule as the other hex actions: HQ units survive with no troops, and
            ' other units are taken off the hex and deleted.
            If game.Data.UnitObj(SFCounter).SFCount = -1 And game.Data.UnitObj(SFCounter).IsHQ = False Then
                'Unit now empty
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(SFCounter)
                game.Data.RemoveUnit(SFCounter)
            End If
            TempCounter -= 1
        Loop
    End Sub

    ''' <summary>
    ''' Places an automatic label at x, y on the map in game.EditObj.MapSelected. When a count is
    ''' waiting in TempVar(999), it is appended to datastring. Str puts a leading space before a
    ''' positive number, and Trim strips it, so a datastring of "Lost " with a count of 3 becomes
    ''' "Lost 3". With a count of 0 or less, nothing is appended.
    ''' </summary>
    Public Sub ExecSetLabel(ByVal x As Integer, ByVal y As Integer, ByVal type As Integer, ByVal slot As Integer, ByVal datastring As String)

        'find string
        If game.Data.TempVar(999) > 0 Then datastring &= Trim(Str(game.Data.TempVar(999)))

        game.HandyFunctionsObj.MakeSpecificAutoLabels(x, y, game.EditObj.MapSelected, type, datastring, True)

    End Sub

    'This version will just write out the string given, without finding any variables.
    Public Sub ExecSetLabel2(ByVal x As Integer, ByVal y As Integer, ByVal type As Integer, ByVal stringy As String, ByVal datastring As String)

        ' stringy is passed through exactly as given and datastring is ignored, so nothing is
        ' taken from TempVar(999).
        game.HandyFunctionsObj.MakeSpecificAutoLabels(x, y, game.EditObj.MapSelected, type, stringy, True)

    End Sub

    ''' <summary>
    ''' Cuts the readiness of every subformation in units on hexes whose AreaCode(areaslot) equals
    ''' areavalue. Each unit is tested on its own with a chance of chance percent. The number of
    ''' units hit that hold at least one subformation is stored in TempVar(999).
    ''' </summary>
    Public Sub ExecReadinessLossByArea(ByVal areaslot As Integer, ByVal areavalue As Integer, ByVal rdnloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim TempCounter As Integer
        Dim SFCounter, SFSlot As Integer
        Dim val1, z As Integer
        Dim SFCounter2 As Integer
        Dim Counter, Counter2 As Integer

        Dim MainCounter As Integer = 0

        For SFCounter = 0 To game.Data.UnitCounter
            ' Only non-predefined units standing on the map qualify, because carried units (X =
            ' -1) have no hex to check against.
            If game.Data.UnitObj(SFCounter).PreDef = -1 And game.Data.UnitObj(SFCounter).X > -1 Then
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(SFCounter).X, game.Data.UnitObj(SFCounter).Y).AreaCode(areaslot) = areavalue Then
                    ' Units of a regime marked Sleep are skipped and are not counted.
                    If Not game.Data.RegimeObj(game.Data.UnitObj(SFCounter).Regime).Sleep Then
                        ' This draw uses VB's Rnd rather than DrawMod.RandyNumber. Rnd() * 100
                        ' lies between 0 and just under 100, so a chance of 100 always hits and a
                        ' chance of 0 only hits when Rnd returns exactly 0.
                        If Rnd() * 100 <= chance Then
                            'count number of troops inflicted damage on
                            Counter = 0
                            For Counter2 = 0 To game.Data.UnitObj(SFCounter).SFCount
                                SFSlot = game.Data.UnitObj(SFCounter).SFList(Counter2)

                                With game.Data.SFObj(SFSlot)
                                    ' The loss is a percentage of the current readiness, rounded
                                    ' by CInt. A readiness of 80 with an rdnloss of 25 loses 20
                                    ' and becomes 60. A readiness of 10 with an rdnloss of 25
                                    ' loses CInt(2.5), which is 2, and becomes 8.
                                    .Rdn -= CInt(game.Data.SFObj(SFSlot).Rdn * (rdnloss / 100))
                                End With
                                Counter += 1
                            Next
                            ' Counter is greater than 0 only when the unit had at least one
                            ' subformation, so a unit with no troops is hit but not counted.
                            If Counter > 0 Then MainCounter += 1
                        End If
                    End If
                End If
            End If
        Next
        'store temp value
        game.Data.TempVar(999) = MainCounter
    End Sub

    ''' <summary>
    ''' Sets the offensive modifier OffMod to tmod on every subformation in units on hex ix, iy
    ''' whose type belongs to unit group sftypegroup, or on all of them when sftypegroup is -1. The
    ''' old value is replaced, not added to, and carried units are not changed.
    ''' </summary>
    Public Sub ExecOffensiveMod(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim TempCounter, QtyRemoved, TempX, TempY, SFCounter, SFSlot, UnitStrength, MainCounter, CurrentPplchosen, CurrentSFType As Integer
        Dim XP, Rdn, Mor, Attack, Entrench As Integer
        Dim SFsRemoved(), CurrentQty As Integer
        Dim PutInList, Chance, Foundy, SpecialForce As Integer
        Dim OutList As SimpleList

        TempCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        Do While TempCounter >= 0
            SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(TempCounter)
            OutList = New SimpleList
            Dim Counter As Integer
            Dim index As Integer
            For Counter = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                index = game.Data.UnitObj(SFCounter).SFList(Counter)
                QtyRemoved += 1
                CurrentSFType = game.Data.SFObj(index).Type
                CurrentPplchosen = game.Data.SFObj(index).People
                XP = game.Data.SFObj(index).Xp
                Rdn = game.Data.SFObj(index).Rdn
                Attack = game.Data.SFObj(index).Ap
                Mor = game.Data.SFObj(index).Mor
                Entrench = game.Data.SFObj(index).CurrentEntrench

                ' Nothing is removed here, so neither the downward walk nor the empty-unit rule
                ' plays a part. Every qualifying subformation ends with OffMod exactly equal to
                ' tmod.
                If (game.Data.SFTypeObj(CurrentSFType).UnitGroup = sftypegroup Or sftypegroup = -1) Then game.Data.SFObj(index).OffMod = tmod
            Next

            TempCounter -= 1
        Loop

    End Sub

    ''' <summary>
    ''' Sets the defensive modifier DefMod to tmod on every subformation in units on hex ix, iy
    ''' whose type belongs to unit group sftypegroup, or on all of them when sftypegroup is -1. The
    ''' old value is overwritten, and units carried aboard others are left as they are.
    ''' </summary>
    Public Sub ExecDefensiveMod(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim TempCounter, QtyRemoved, TempX, TempY, SFCounter, SFSlot, UnitStrength, MainCounter, CurrentPplchosen, CurrentSFType As Integer
        Dim XP, Rdn, Mor, Attack, Entrench As Integer
        Dim SFsRemoved(), CurrentQty As Integer
        Dim PutInList, Chance, Foundy, SpecialForce As Integer
        Dim OutList As SimpleList

        TempCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        Do While TempCounter >= 0
            SFCounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(TempCounter)
            OutList = New SimpleList
            Dim Counter As Integer
            Dim index As Integer
            For Counter = game.Data.UnitObj(SFCounter).SFCount To 0 Step -1
                index = game.Data.UnitObj(SFCounter).SFList(Counter)
                QtyRemoved += 1
                CurrentSFType = game.Data.SFObj(index).Type
                CurrentPplchosen = game.Data.SFObj(index).People
                XP = game.Data.SFObj(index).Xp
                Rdn = game.Data.SFObj(index).Rdn
                Attack = game.Data.SFObj(index).Ap
                Mor = game.Data.SFObj(index).Mor
                Entrench = game.Data.SFObj(index).CurrentEntrench

                ' As with OffMod, the assignment replaces the previous DefMod, so repeating the
                ' action with the same tmod changes nothing.
                If (game.Data.SFTypeObj(CurrentSFType).UnitGroup = sftypegroup Or sftypegroup = -1) Then game.Data.SFObj(index).DefMod = tmod
            Next

            TempCounter -= 1
        Loop
    End Sub

End Class
