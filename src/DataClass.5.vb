' Keeps the scenario's numbered lists (locations, events, people, maps, item types, action cards)
' in arrays whose counter fields hold the highest used index. Adding grows an array by one slot at
' the end. Removing moves each later entry down one slot. Every stored index that points into a
' list is rewritten by that list's Change…Nr method, so references keep naming the same object.
' Removals call that method once with -1 to deal with references to the removed entry, then once
' per moved entry in ascending order, so a moved number always lands on a number that is already
' free. Event reordering swaps two neighbours and uses a swap variant that exchanges both numbers
' in a single pass.
Imports System.Runtime.Serialization.Formatters.Binary
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Highest used index in ActionCardObj; AddActionCard and RemoveActionCard keep the array's
    ''' upper bound equal to it.
    ''' </summary>
    Public ActionCardCounter As Integer
    ''' <summary>
    ''' Highest used index in EventObj, kept equal to the array's upper bound by AddEvent and
    ''' RemoveEvent.
    ''' </summary>
    Public EventCounter As Integer


#Region "Loc"

    ''' <summary>
    ''' Appends a location at index LocCounter+1 and sets its coordinates and map index; no hex's
    ''' Location field is set here.
    ''' </summary>
    Public Sub AddLoc(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        LocCounter += 1
        ReDim Preserve LocObj(LocCounter)

        LocObj(LocCounter) = New LocationClass(0)
        LocObj(LocCounter).LoadSprites()
        LocObj(LocCounter).X = x
        LocObj(LocCounter).Y = y
        LocObj(LocCounter).Map = map
    End Sub

    ''' <summary>
    ''' Example with LocCounter 4, removing 2: hexes pointing at 2 become -1, entry 3 moves to slot
    ''' 2 and its hexes are renumbered 3→2, entry 4 moves to slot 3 (4→3), and LocCounter ends at 3.
    ''' </summary>
    Public Sub RemoveLoc(ByVal nr As Integer)
        LocObj(nr).Kill()

        'numrer ändern
        ChangeLocNr(nr, -1)


        ' Ascending order matters because each step renames t+1 to t, and t was just cleared or
        ' vacated. Going the other way would merge two locations' hexes.
        If nr < LocCounter Then
            For t As Integer = nr To LocCounter - 1
                LocObj(t) = LocObj(t + 1)
                ChangeLocNr(t + 1, t)
            Next
        End If

        LocCounter -= 1
        ' When the only entry is removed, the counter drops to -1 and the array keeps its stale
        ' slot, so code must bound loops by the counter and not by the array length.
        If LocCounter <> -1 Then
            ReDim Preserve LocObj(LocCounter)
        End If
    End Sub

    ''' <summary>
    ''' Visits every hex of every map, including the MapWidth and MapHeight edges, so each call
    ''' costs one full scan of all maps.
    ''' </summary>
    Public Sub ChangeLocNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        For t As Integer = 0 To MapCounter

            For a As Integer = 0 To MapObj(t).MapWidth

                For b As Integer = 0 To MapObj(t).MapHeight

                    If MapObj(t).HexObj(a, b).Location = Oldnr Then
                        MapObj(t).HexObj(a, b).Location = Newnr
                    End If

                Next
            Next
        Next
    End Sub

#End Region

#Region "Event"

    ''' <summary>
    ''' Without insert, the new blank event is simply appended. With insert, the blank ends up at
    ''' insert+1. Example: EventCounter 5 becomes 6 and insert is 2. Slots 5, 4 and 3 move up to 6,
    ''' 5 and 4, with their references renamed in that order, and a fresh event fills slot 3.
    ''' </summary>
    Public Sub AddEvent(Optional ByVal insert As Integer = -1)
        EventCounter += 1
        ReDim Preserve EventObj(EventCounter)

        EventObj(EventCounter) = New EventClass(0)

        If insert > -1 Then
            ' For insert = EventCounter-1 the appended slot is already insert+1, and any larger
            ' insert also leaves the blank at the end.
            If insert < EventCounter - 1 Then
                ' Going downwards renames number k to k+1 only after k+1 has moved away, so no two
                ' events' references merge.
                For t As Integer = EventCounter To insert + 2 Step -1
                    EventObj(t) = EventObj(t - 1)
                    ChangeEventNr2(t - 1, t)
                Next
                ' Slot insert+1 still refers to the object that was just copied to insert+2, so it
                ' gets its own new instance.
                EventObj(insert + 1) = New EventClass(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' One-way rename: every event reference equal to fromnr becomes toonr. References already
    ''' equal to toonr are left alone, so callers must make sure toonr is unused or is meant to
    ''' absorb them.
    ''' </summary>
    Public Sub ChangeEventNr2(ByVal fromnr As Integer, ByVal toonr As Integer)
        'Events ändern

        For t As Integer = 0 To ActionCardCounter
            If ActionCardObj(t).ExecuteEvent = fromnr Then
                ActionCardObj(t).ExecuteEvent = toonr
            End If
            If ActionCardObj(t).PreExecuteEvent = fromnr Then
                ActionCardObj(t).PreExecuteEvent = toonr
            End If
        Next

        ' VariantEvent is read as a fixed set of ten slots, 0 to 9.
        For t As Integer = 0 To 9
            If VariantEvent(t) = fromnr Then
                VariantEvent(t) = toonr
            End If
        Next

        For t As Integer = 0 To HistoricalUnitCounter

            For m As Integer = 0 To HistoricalUnitObj(t).AutoEventCounter

                If HistoricalUnitObj(t).AutoEvent(m) = fromnr Then
                    HistoricalUnitObj(t).AutoEvent(m) = toonr
                End If

            Next
        Next

        For t As Integer = 0 To SFTypeCounter
            If SFTypeObj(t).ModelNewEvent = fromnr Then
                SFTypeObj(t).ModelNewEvent = toonr
            End If

            For m As Integer = 0 To SFTypeObj(t).ModelImproveEvent.GetUpperBound(0)
                If SFTypeObj(t).ModelImproveEvent(m) = fromnr Then
                    SFTypeObj(t).ModelImproveEvent(m) = toonr
                End If
            Next
            If SFTypeObj(t).ModelInitialEvent = fromnr Then
                SFTypeObj(t).ModelInitialEvent = toonr
            End If

            For m As Integer = 0 To SFTypeObj(t).ModelVariantCounter
                If SFTypeObj(t).ModelVariantCheck(m) = fromnr Then
                    SFTypeObj(t).ModelVariantCheck(m) = toonr
                End If
                If SFTypeObj(t).ModelVariantExec(m) = fromnr Then
                    SFTypeObj(t).ModelVariantExec(m) = toonr
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Swaps two event numbers at once. The ElseIf stops a value just changed to toonr from being
    ''' flipped straight back. Example with fromnr 3 and toonr 4: a field holding 3 becomes 4, and
    ''' one holding 4 becomes 3.
    ''' </summary>
    Public Sub ChangeEventSwitchNr(ByVal fromnr As Integer, ByVal toonr As Integer)
        'Events ändern

        For t As Integer = 0 To ActionCardCounter
            If ActionCardObj(t).ExecuteEvent = fromnr Then
                ActionCardObj(t).ExecuteEvent = toonr
            ElseIf ActionCardObj(t).ExecuteEvent = toonr Then
                ActionCardObj(t).ExecuteEvent = fromnr
            End If
            If ActionCardObj(t).PreExecuteEvent = fromnr Then
                ActionCardObj(t).PreExecuteEvent = toonr
            ElseIf ActionCardObj(t).PreExecuteEvent = toonr Then
                ActionCardObj(t).PreExecuteEvent = fromnr
            End If
        Next

        For t As Integer = 0 To 9
            If VariantEvent(t) = fromnr Then
                VariantEvent(t) = toonr
            ElseIf VariantEvent(t) = toonr Then
                VariantEvent(t) = fromnr
            End If
        Next

        For t As Integer = 0 To HistoricalUnitCounter

            For m As Integer = 0 To HistoricalUnitObj(t).AutoEventCounter

                If HistoricalUnitObj(t).AutoEvent(m) = fromnr Then
                    HistoricalUnitObj(t).AutoEvent(m) = toonr
                ElseIf HistoricalUnitObj(t).AutoEvent(m) = toonr Then
                    HistoricalUnitObj(t).AutoEvent(m) = fromnr
                End If
            Next
        Next

        For t As Integer = 0 To SFTypeCounter
            If SFTypeObj(t).ModelNewEvent = fromnr Then
                SFTypeObj(t).ModelNewEvent = toonr
            ElseIf SFTypeObj(t).ModelNewEvent = toonr Then
                SFTypeObj(t).ModelNewEvent = fromnr
            End If

            ' Reads indexes 0 to ResearchCounter, so each SF type's ModelImproveEvent must reach
            ' at least that bound.
            For m As Integer = 0 To ResearchCounter
                If SFTypeObj(t).ModelImproveEvent(m) = fromnr Then
                    SFTypeObj(t).ModelImproveEvent(m) = toonr
                ElseIf SFTypeObj(t).ModelImproveEvent(m) = toonr Then
                    SFTypeObj(t).ModelImproveEvent(m) = fromnr
                End If
            Next
            If SFTypeObj(t).ModelInitialEvent = fromnr Then
                SFTypeObj(t).ModelInitialEvent = toonr
            ElseIf SFTypeObj(t).ModelInitialEvent = toonr Then
                SFTypeObj(t).ModelInitialEvent = fromnr
            End If

            For m As Integer = 0 To SFTypeObj(t).ModelVariantCounter
                If SFTypeObj(t).ModelVariantCheck(m) = fromnr Then
                    SFTypeObj(t).ModelVariantCheck(m) = toonr
                ElseIf SFTypeObj(t).ModelVariantCheck(m) = toonr Then
                    SFTypeObj(t).ModelVariantCheck(m) = fromnr
                End If
                If SFTypeObj(t).ModelVariantExec(m) = fromnr Then
                    SFTypeObj(t).ModelVariantExec(m) = toonr
                ElseIf SFTypeObj(t).ModelVariantExec(m) = toonr Then
                    SFTypeObj(t).ModelVariantExec(m) = fromnr
                End If
            Next
        Next
    End Sub


    Public Sub RemoveEvent(ByVal nr As Integer)
        ' References to the removed event are cleared to -1 first, as in RemoveLoc, so the shift
        ' moves only those of the later events.
        ChangeEventNr2(nr, -1)
        ' Example with EventCounter 3, removing 1: references to 1 become -1, then 2→1 and 3→2,
        ' and EventCounter ends at 2.
        If nr < EventCounter Then
            For t As Integer = nr To EventCounter - 1
                EventObj(t) = EventObj(t + 1)
                ChangeEventNr2(t + 1, t)
            Next
        End If
        EventCounter -= 1
        If EventCounter <> -1 Then
            ReDim Preserve EventObj(EventCounter)
        End If
    End Sub

    ''' <summary>
    ''' Moves event nr one place later. The guard nr &lt; EventCounter ensures nr+1 exists, and the
    ''' slots receive Clone results, not the original objects.
    ''' </summary>
    Public Sub eventdown(ByVal nr As Integer)
        If nr < EventCounter And nr > -1 Then
            Dim c1 As EventClass

            c1 = EventObj(nr).Clone

            EventObj(nr) = EventObj(nr + 1).Clone
            EventObj(nr + 1) = c1
            ' The switch runs after the objects are exchanged, so references follow their events
            ' to the new positions.
            ChangeEventSwitchNr(nr, nr + 1)
        End If
    End Sub

    ''' <summary>
    ''' Moves event nr one place earlier. Only the lower bound is checked, so nr must not exceed
    ''' EventCounter.
    ''' </summary>
    Public Sub eventup(ByVal nr As Integer)
        If nr > 0 Then
            Dim c1 As EventClass

            c1 = EventObj(nr).Clone

            EventObj(nr) = EventObj(nr - 1).Clone
            EventObj(nr - 1) = c1
            ChangeEventSwitchNr(nr, nr - 1)
        End If
    End Sub

#End Region

#Region "People"

    Public Sub AddPeople()
        PeopleCounter += 1
        ReDim Preserve PeopleObj(PeopleCounter)

        PeopleObj(PeopleCounter) = New PeopleClass(0)
        PeopleObj(PeopleCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' References to the removed person end up as 0 because ChangePeopleNr turns -1 into 0. Example
    ''' removing 2 of 0 to 3: references to 2 become 0, and references to 3 become 2. When nr is 0,
    ''' the former 0 and 1 references both end up as 0.
    ''' </summary>
    Public Sub RemovePeople(ByVal nr As Integer)
        PeopleObj(nr).Kill()

        'numrer ändern
        ChangePeopleNr(nr, -1)

        If nr < PeopleCounter Then
            For t As Integer = nr To PeopleCounter - 1
                PeopleObj(t) = PeopleObj(t + 1)
                ChangePeopleNr(t + 1, t)
            Next
        End If

        PeopleCounter -= 1
        If PeopleCounter <> -1 Then
            ReDim Preserve PeopleObj(PeopleCounter)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the people index on locations, SFs and regimes, and the PeopleMod field on item
    ''' types.
    ''' </summary>
    Public Sub ChangePeopleNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        If Newnr = -1 Then Newnr = 0

        For t As Integer = 0 To LocCounter

            If LocObj(t).People = Oldnr Then
                LocObj(t).People = Newnr
            End If

        Next

        For t As Integer = 0 To SFCounter

            If SFObj(t).People = Oldnr Then
                SFObj(t).People = Newnr
            End If

        Next

        For t As Integer = 0 To RegimeCounter

            If RegimeObj(t).People = Oldnr Then
                RegimeObj(t).People = Newnr
            End If

        Next

        For t As Integer = 0 To ItemTypeCounter

            If ItemTypeObj(t).PeopleMod = Oldnr Then
                ItemTypeObj(t).PeopleMod = Newnr
            End If

        Next
    End Sub

#End Region

#Region "Map"

    ''' <summary>
    ''' The new map gets the current regime count and size, and each regime is then given the same
    ''' width and height through its own AddMap.
    ''' </summary>
    Public Sub AddMap(ByVal w As Integer, ByVal h As Integer)
        MapCounter += 1
        ReDim Preserve MapObj(MapCounter)

        MapObj(MapCounter) = New MapClass(0, RegimeCounter, w, h)

        For t As Integer = 0 To RegimeCounter

            RegimeObj(t).AddMap(w, h)
        Next
    End Sub

    ''' <summary>
    ''' Calling ChangeMapNr with -1 first deletes units and locations on map nr and drops
    ''' connections to it, while the map still sits at index nr.
    ''' </summary>
    Public Sub RemoveMap(ByVal nr As Integer)
        ChangeMapNr(nr, -1)

        If nr < MapCounter Then
            For t As Integer = nr To MapCounter - 1
                MapObj(t) = MapObj(t + 1)
                ChangeMapNr(t + 1, t)
            Next
        End If

        MapCounter -= 1
        If MapCounter <> -1 Then
            ReDim Preserve MapObj(MapCounter)
        End If

        ' Regimes are told about the removal with the original nr, after the map array has already
        ' been shifted.
        For t As Integer = 0 To RegimeCounter
            RegimeObj(t).RemoveMap(nr)
        Next
    End Sub

    ''' <summary>
    ''' With Newnr -1, units, locations and hex connections on Oldnr are removed; otherwise they are
    ''' renamed.
    ''' </summary>
    Public Sub ChangeMapNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        ' Units and locations are scanned downwards because RemoveUnit and RemoveLoc shift later
        ' entries down, and a downward scan keeps every index not yet visited in place.
        For t As Integer = UnitCounter To 0 Step -1
            If UnitObj(t).Map = Oldnr And Newnr > -1 Then
                UnitObj(t).Map = Newnr
            End If
            If Newnr = -1 And UnitObj(t).Map = Oldnr Then
                RemoveUnit(t, Nothing)
            End If
        Next
        For t As Integer = LocCounter To 0 Step -1
            If LocObj(t).Map = Oldnr And Newnr > -1 Then
                LocObj(t).Map = Newnr
            End If
            If Newnr = -1 And LocObj(t).Map = Oldnr Then
                RemoveLoc(t)
            End If
        Next
        For t As Integer = 0 To MapCounter

            For a As Integer = 0 To MapObj(t).MapWidth

                For b As Integer = 0 To MapObj(t).MapHeight

                    ' Connections are scanned from the end for the same reason, since
                    ' RemoveConnection may shift later slots.
                    For c As Integer = MapObj(t).HexObj(a, b).ConnectionCount To 0 Step -1
                        If MapObj(t).HexObj(a, b).ConnectionMap(c) = Oldnr Then
                            If Newnr > -1 Then
                                MapObj(t).HexObj(a, b).ConnectionMap(c) = Newnr
                            Else
                                MapObj(t).HexObj(a, b).RemoveConnection(c)
                            End If
                        End If
                    Next

                Next

            Next
        Next
    End Sub

#End Region

#Region "ItemType"

    ''' <summary>
    ''' Adds a row to each regime's SProd table (item × round). ReDim Preserve can change only the
    ''' last dimension, so the rows are copied into a temporary array, SProd is recreated at the new
    ''' size, and the values are copied back.
    ''' </summary>
    Public Sub AddItemType()
        For t As Integer = 0 To RegimeCounter
            ' Only the round dimension is changed here, to Round+1; the item dimension stays as it
            ' is.
            ReDim Preserve RegimeObj(t).SProd(RegimeObj(t).SProd.GetUpperBound(0), Round + 1)
            ' SASProdLost is sized to the old item count here and to the new count in the second
            ' pass.
            ReDim Preserve RegimeObj(t).SASProdLost(ItemTypeCounter)
        Next

        ItemTypeCounter += 1
        ReDim Preserve ItemTypeObj(ItemTypeCounter)

        ItemTypeObj(ItemTypeCounter) = New ItemTypeClass(0)
        ItemTypeObj(ItemTypeCounter).LoadSprites()

        ' Indexed as (regime, item, round). It is sized for the new item count, so the new item's
        ' row stays Nothing.
        Dim tempobj(,,) As Object = New Object(RegimeCounter, ItemTypeCounter, Round + 1) {}

        For t As Integer = 0 To RegimeCounter
            For a As Integer = 0 To RegimeObj(t).SProd.GetUpperBound(0)
                ' Only columns 0 to Round are copied, so column Round+1 reads Nothing when copied
                ' back.
                For b As Integer = 0 To Round
                    tempobj(t, a, b) = RegimeObj(t).SProd(a, b)
                Next
            Next
        Next

        For t As Integer = 0 To RegimeCounter
            ' ReDim without Preserve clears SProd, which is why the temporary copy is taken first.
            ReDim RegimeObj(t).SProd(ItemTypeCounter, Round + 1)
            ReDim Preserve RegimeObj(t).SASProdLost(ItemTypeCounter)
        Next

        For t As Integer = 0 To RegimeCounter
            For i As Integer = 0 To ItemTypeCounter
                For e As Integer = 0 To Round + 1
                    ' CInt(Nothing) is 0, so the new item row and column Round+1 start at zero.
                    RegimeObj(t).SProd(i, e) = CInt(tempobj(t, i, e))
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Follows the same clear-then-shift renumbering as RemoveLoc, applied to Blocks and
    ''' ModelItemType references.
    ''' </summary>
    Public Sub RemoveItemType(ByVal nr As Integer)
        ItemTypeObj(nr).Kill()

        'numrer ändern
        ChangeItemTypeNr(nr, -1)

        If nr < ItemTypeCounter Then
            For t As Integer = nr To ItemTypeCounter - 1
                ItemTypeObj(t) = ItemTypeObj(t + 1)
                ChangeItemTypeNr(t + 1, t)
            Next
        End If

        ItemTypeCounter -= 1
        If ItemTypeCounter <> -1 Then
            ReDim Preserve ItemTypeObj(ItemTypeCounter)
        End If
    End Sub

    ''' <summary>
    ''' Scans every item type, including the one being removed, and every SF type, renaming Oldnr to
    ''' Newnr.
    ''' </summary>
    Public Sub ChangeItemTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)

        For t As Integer = 0 To ItemTypeCounter

            If ItemTypeObj(t).Blocks = Oldnr Then
                ItemTypeObj(t).Blocks = Newnr
            End If

        Next
        For t As Integer = 0 To SFTypeCounter

            If SFTypeObj(t).ModelItemType = Oldnr Then
                SFTypeObj(t).ModelItemType = Newnr
            End If

        Next
    End Sub

#End Region

#Region "ActionCard"
    ''' <summary>
    ''' The new card uses the parameterless constructor and loads no sprites.
    ''' </summary>
    Public Sub AddActionCard()
        ActionCardCounter += 1
        ReDim Preserve ActionCardObj(ActionCardCounter)

        ActionCardObj(ActionCardCounter) = New ActionCardClass
    End Sub

    ''' <summary>
    ''' The first call takes the card out of every regime's hand; the loop then renumbers cards that
    ''' hold later numbers.
    ''' </summary>
    Public Sub RemoveActionCard(ByVal nr As Integer)
        ChangeActionCardNr(nr, -1)

        If nr < ActionCardCounter Then
            For t As Integer = nr To ActionCardCounter - 1
                ActionCardObj(t) = ActionCardObj(t + 1)
                ChangeActionCardNr(t + 1, t)
            Next
        End If

        ActionCardCounter -= 1
        If ActionCardCounter <> -1 Then
            ReDim Preserve ActionCardObj(ActionCardCounter)
        End If
    End Sub

    Public Sub ChangeActionCardNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)

        For t As Integer = 0 To RegimeCounter

            ' Downwards, so removing a hand slot does not shift a slot still to be visited.
            For a As Integer = RegimeObj(t).ActionCardCounter To 0 Step -1

                ' Removal is handed to each regime's RemoveActionCard (which takes the hand slot)
                ' rather than writing -1 into its ActionCard list.
                If Newnr > -1 Then

                    If RegimeObj(t).ActionCard(a) = Oldnr Then
                        RegimeObj(t).ActionCard(a) = Newnr
                    End If

                Else

                    ' Every slot is checked, so a regime holding the card in several slots loses
                    ' all of them.
                    If RegimeObj(t).ActionCard(a) = Oldnr Then RegimeObj(t).RemoveActionCard(a)
                End If

            Next

        Next
    End Sub


#End Region

End Class
