' Manages the scenario's indexed collections: landscape sprites, road and river types, areas,
' historical units, regimes, string lists, research fields and location types. Each collection is
' an array whose counter holds the last valid index, so adding bumps the counter and grows the
' array with ReDim Preserve. Removing calls Kill where the class has one, then the matching
' Change…Nr routine rewrites every stored reference from the removed index to -1. Later entries
' then shift down one slot, each followed by a renumbering from c+1 to c. Renumbering in ascending
' order keeps the target index free of references before anything is moved into it.
Imports System.Runtime.Serialization

Partial Public Class DataClass
    Implements ISerializable

    ''' <summary>
    ''' These counters hold the last valid index of their arrays, so -1 means empty and the element
    ''' count is counter + 1. AreaIDCounter, HistoricalIDCounter and StringIDCounter instead hold
    ''' the last ID handed out.
    ''' </summary>
    Public RoadTypeCounter As Integer
    Public PeopleCounter As Integer
    Public RiverTypeCounter As Integer
    Public AreaCounter As Integer
    Public AreaIDCounter As Integer
    Public HistoricalIDCounter As Integer
    Public StringListCounter As Integer
    Public StringIDCounter As Integer

    ''' <summary>
    ''' The removed slot's bitmaps are freed and hex references to it reset. Later slots then slide
    ''' down and the seven parallel arrays are trimmed, so every array's upper bound stays equal to
    ''' BasicSpriteCounter.
    ''' </summary>
    Public Sub RemoveLandscapeBasicSprite(ByVal ltnr As Integer, ByVal nr As Integer)
        LandscapeTypeObj(ltnr).BasicSpriteFileName(nr) = ""
        LandscapeTypeObj(ltnr).BasicSpriteFileName2(nr) = ""
        LandscapeTypeObj(ltnr).BasicPicFileName(nr) = ""
        ' The bitmaps are released while their IDs are still in the slot, before the shift
        ' overwrites them.
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID(nr))
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID2(nr))
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicPicID(nr))
        LandscapeTypeObj(ltnr).BasicSpriteID(nr) = -1
        LandscapeTypeObj(ltnr).BasicPicID(nr) = -1
        LandscapeTypeObj(ltnr).PlotLast(nr) = False
        ' With -1, ChangeLandscapeSpriteNr sets matching hexes and overdraws to sprite 0 rather
        ' than to -1.
        ChangeLandscapeSpriteNr(ltnr, nr, -1)
        If nr < LandscapeTypeObj(ltnr).BasicSpriteCounter Then
            ' Example: with BasicSpriteCounter 3 and nr 1, slots 2 and 3 move to 1 and 2.
            ' References to 2 become 1, then references to 3 become 2.
            For c2 As Integer = nr To LandscapeTypeObj(ltnr).BasicSpriteCounter - 1
                LandscapeTypeObj(ltnr).BasicSpriteFileName(c2) = LandscapeTypeObj(ltnr).BasicSpriteFileName(c2 + 1)
                LandscapeTypeObj(ltnr).BasicSpriteFileName2(c2) = LandscapeTypeObj(ltnr).BasicSpriteFileName2(c2 + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID(c2) = LandscapeTypeObj(ltnr).BasicSpriteID(c2 + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID2(c2) = LandscapeTypeObj(ltnr).BasicSpriteID2(c2 + 1)
                LandscapeTypeObj(ltnr).BasicPicFileName(c2) = LandscapeTypeObj(ltnr).BasicPicFileName(c2 + 1)
                LandscapeTypeObj(ltnr).BasicPicID(c2) = LandscapeTypeObj(ltnr).BasicPicID(c2 + 1)
                LandscapeTypeObj(ltnr).PlotLast(c2) = LandscapeTypeObj(ltnr).PlotLast(c2 + 1)
                ChangeLandscapeSpriteNr(ltnr, c2 + 1, c2)
            Next c2
        End If
        ' ReDim Preserve keeps the surviving values and drops the now-duplicated last slot.
        LandscapeTypeObj(ltnr).BasicSpriteCounter -= 1
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName2(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID2(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).PlotLast(LandscapeTypeObj(ltnr).BasicSpriteCounter)
    End Sub
    ''' <summary>
    ''' Scans every hex of every map, with inclusive width and height bounds, plus every location
    ''' type. A sprite reference matches only when its landscape type is also LTnr, since sprite
    ''' numbers are per landscape type.
    ''' </summary>
    Public Sub ChangeLandscapeSpriteNr(ByVal LTnr As Integer, ByVal OldNr As Integer, ByVal NewNr As Integer)
        For c1 As Integer = 0 To MapCounter
            For c2 As Integer = 0 To MapObj(c1).MapWidth
                For c3 As Integer = 0 To MapObj(c1).MapHeight
                    If MapObj(c1).HexObj(c2, c3).LandscapeType = LTnr Then
                        If MapObj(c1).HexObj(c2, c3).SpriteNr = OldNr Then
                            If NewNr = -1 Then
                                MapObj(c1).HexObj(c2, c3).SpriteNr = 0
                            Else
                                MapObj(c1).HexObj(c2, c3).SpriteNr = NewNr
                            End If
                        End If
                    End If
                    ' The special layer's type and sprite are renumbered by the same rule as the
                    ' base landscape.
                    If MapObj(c1).HexObj(c2, c3).SpecialType = LTnr Then
                        If MapObj(c1).HexObj(c2, c3).SpecialSprite = OldNr Then
                            If NewNr = -1 Then
                                MapObj(c1).HexObj(c2, c3).SpecialSprite = 0
                            Else
                                MapObj(c1).HexObj(c2, c3).SpecialSprite = NewNr
                            End If
                        End If
                    End If
                Next
            Next
        Next
        ' Location type overdraws are renumbered by the same pair match.
        For c1 As Integer = 0 To LocTypeCounter
            If LocTypeObj(c1).OverdrawLTNr = LTnr And LocTypeObj(c1).OverdrawSpriteNr = OldNr Then
                If NewNr = -1 Then
                    LocTypeObj(c1).OverdrawSpriteNr = 0
                Else
                    LocTypeObj(c1).OverdrawSpriteNr = NewNr
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The new road type takes the new last index, so no existing references need renumbering.
    ''' </summary>
    Public Sub AddRoadType()
        RoadTypeCounter += 1
        ReDim Preserve RoadTypeObj(RoadTypeCounter)
        RoadTypeObj(RoadTypeCounter) = New RoadTypeClass(0)
        RoadTypeObj(RoadTypeCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' The object is killed and references to it set to -1 before the shift reuses its index.
    ''' </summary>
    Public Sub RemoveRoadType(ByVal nr As Integer)
        RoadTypeObj(nr).Kill()
        ChangeRoadNr(nr, -1)
        If nr < RoadTypeCounter Then
            For c = nr To RoadTypeCounter - 1
                RoadTypeObj(c) = RoadTypeObj(c + 1)
                ChangeRoadNr(c + 1, c)
            Next
        End If
        RoadTypeCounter -= 1
        ' When the last road type is removed the counter reaches -1 and the array is left at its
        ' old size.
        If RoadTypeCounter <> -1 Then
            ReDim Preserve RoadTypeObj(RoadTypeCounter)
        End If
    End Sub
    ''' <summary>
    ''' Each hex holds six RoadType entries, and each one is compared and rewritten independently.
    ''' </summary>
    Public Sub ChangeRoadNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        For c3 As Integer = 0 To MapCounter
            For c1 As Integer = 0 To MapObj(c3).MapWidth
                For c2 As Integer = 0 To MapObj(c3).MapHeight
                    For n As Integer = 0 To 5
                        If MapObj(c3).HexObj(c1, c2).RoadType(n) = Oldnr Then
                            MapObj(c3).HexObj(c1, c2).RoadType(n) = Newnr
                        End If
                    Next
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Mirrors AddRoadType for river types.
    ''' </summary>
    Public Sub AddRiverType()
        RiverTypeCounter += 1
        ReDim Preserve RiverTypeObj(RiverTypeCounter)
        RiverTypeObj(RiverTypeCounter) = New RiverTypeClass(0)
        RiverTypeObj(RiverTypeCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' Same remove, renumber and shift sequence as RemoveRoadType, applied to rivers.
    ''' </summary>
    Public Sub RemoveRiverType(ByVal nr As Integer)
        RiverTypeObj(nr).Kill()
        ChangeRiverNr(nr, -1)
        If nr < RiverTypeCounter Then
            For c = nr To RiverTypeCounter - 1
                RiverTypeObj(c) = RiverTypeObj(c + 1)
                ChangeRiverNr(c + 1, c)
            Next
        End If
        RiverTypeCounter -= 1
        If RiverTypeCounter <> -1 Then
            ReDim Preserve RiverTypeObj(RiverTypeCounter)
        End If
    End Sub
    ''' <summary>
    ''' Each hex has six RiverType entries, rewritten the same way as roads.
    ''' </summary>
    Public Sub ChangeRiverNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        For c3 As Integer = 0 To MapCounter
            For c1 As Integer = 0 To MapObj(c3).MapWidth
                For c2 As Integer = 0 To MapObj(c3).MapHeight
                    For n As Integer = 0 To 5
                        If MapObj(c3).HexObj(c1, c2).RiverType(n) = Oldnr Then
                            MapObj(c3).HexObj(c1, c2).RiverType(n) = Newnr
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' The ID comes from AreaIDCounter rather than from the array position, so it stays unchanged
    ''' when later removals shift the area to a lower index.
    ''' </summary>
    Public Sub AddArea()
        AreaCounter += 1
        ReDim Preserve AreaObj(AreaCounter)
        AreaObj(AreaCounter) = New AreaClass
        AreaIDCounter += 1
        AreaObj(AreaCounter).ID = AreaIDCounter
    End Sub
    ''' <summary>
    ''' Areas are compacted without any renumbering pass. Their ID fields move with the objects.
    ''' </summary>
    Public Sub RemoveArea(ByVal nr As Integer)
        If nr < AreaCounter Then
            For c = nr To AreaCounter - 1
                AreaObj(c) = AreaObj(c + 1)
            Next
        End If
        AreaCounter -= 1
        If AreaCounter <> -1 Then
            ReDim Preserve AreaObj(AreaCounter)
        End If
    End Sub

    ''' <summary>
    ''' Before incrementing, HistoricalIDCounter is raised to the highest ID present. Example:
    ''' existing IDs 3 and 7 with a counter of 5 give a counter of 7 and a new ID of 8.
    ''' </summary>
    Public Sub AddHistoricalUnit()
        HistoricalUnitCounter += 1
        ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
        HistoricalUnitObj(HistoricalUnitCounter) = New HistoricalUnitClass
        For c1 As Integer = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(c1).ID > HistoricalIDCounter Then HistoricalIDCounter = HistoricalUnitObj(c1).ID
        Next
        HistoricalIDCounter += 1
        HistoricalUnitObj(HistoricalUnitCounter).ID = HistoricalIDCounter
    End Sub
    ''' <summary>
    ''' Units whose Historical, or historical units whose ModelMaster, pointed at nr get -1 before
    ''' the shift renumbers the rest.
    ''' </summary>
    Public Sub RemoveHistoricalUnit(ByVal nr As Integer)
        ChangeHistoricalUnitNr(nr, -1)
        If nr < HistoricalUnitCounter Then
            For c = nr To HistoricalUnitCounter - 1
                HistoricalUnitObj(c) = HistoricalUnitObj(c + 1)
                ChangeHistoricalUnitNr(c + 1, c)
            Next
        End If
        HistoricalUnitCounter -= 1
        If HistoricalUnitCounter <> -1 Then
            ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
        End If
    End Sub
    ''' <summary>
    ''' Only unit Historical fields and historical-unit ModelMaster fields are rewritten here.
    ''' </summary>
    Public Sub ChangeHistoricalUnitNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        For c1 As Integer = UnitCounter To 0 Step -1
            If UnitObj(c1).Historical = Oldnr Then
                UnitObj(c1).Historical = Newnr
            End If
        Next
        For c1 As Integer = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(c1).ModelMaster = Oldnr Then
                HistoricalUnitObj(c1).ModelMaster = Newnr
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the regime at the new last index, then grows every hex's per-regime data with
    ''' addnewregime. The hex's LastLT, LastReg and LastSpr for that regime start at -1.
    ''' </summary>
    Public Sub AddRegime()
        RegimeCounter += 1
        ReDim Preserve RegimeObj(RegimeCounter)
        RegimeObj(RegimeCounter) = New RegimeClass(0, RegimeCounter, ResearchCounter, Me)
        RegimeObj(RegimeCounter).LoadSprites()
        For c1 As Integer = 0 To MapCounter
            For c2 As Integer = 0 To MapObj(c1).MapWidth
                For c3 As Integer = 0 To MapObj(c1).MapHeight
                    MapObj(c1).HexObj(c2, c3).addnewregime()
                    MapObj(c1).HexObj(c2, c3).LastLT(RegimeCounter) = -1
                    MapObj(c1).HexObj(c2, c3).LastReg(RegimeCounter) = -1
                    MapObj(c1).HexObj(c2, c3).LastSpr(RegimeCounter) = -1
                Next
            Next
        Next
        ' Only earlier regimes are extended. The new regime was constructed with RegimeCounter and
        ' ResearchCounter, which size its own data.
        If RegimeCounter > 0 Then
            For c1 As Integer = 0 To RegimeCounter - 1
                RegimeObj(c1).AddRegime()
            Next
        End If
    End Sub
    Public Sub MoveRegimeHigher(ByVal regnr As Integer)
        AddRegime()
        ' After AddRegime, RegimeCounter - 1 is the old last index. For the last regime no swap
        ' happens, and only the temporary slot is removed again.
        If regnr < RegimeCounter - 1 Then
            ' Three-way swap through the temporary slot. With regimes 0–3 and regnr 1, slot 4
            ' takes regime 2 and references to 2 become 4. References to 1 then become 2, regime 1
            ' moves to slot 2, and references to 4 become 1.
            RegimeObj(RegimeCounter) = RegimeObj(regnr + 1)
            ChangeRegimeNr(regnr + 1, RegimeCounter)
            ChangeRegimeNr(regnr, regnr + 1)
            RegimeObj(regnr + 1) = RegimeObj(regnr)
            ChangeRegimeNr(RegimeCounter, regnr)
            RegimeObj(regnr) = RegimeObj(RegimeCounter)
        End If
        ' Removing the temporary slot restores RegimeCounter to its value before the move.
        RemoveRegime(RegimeCounter)
        ' If regnr was the last regime, no swap took place and nothing more is needed.
        If regnr >= RegimeCounter Then Exit Sub
        RegimeObj(regnr).LoadSprites()
        RegimeObj(regnr + 1).LoadSprites()
        ' RegimeRel is indexed by regime but is not touched by ChangeRegimeNr. Each regime's
        ' entries for the two swapped positions are exchanged here so relations follow the
        ' regimes.
        For c2 As Integer = 0 To RegimeCounter
            Dim dummy As Integer = RegimeObj(c2).RegimeRel(regnr + 1)
            RegimeObj(c2).RegimeRel(regnr + 1) = RegimeObj(c2).RegimeRel(regnr)
            RegimeObj(c2).RegimeRel(regnr) = dummy
        Next
    End Sub
    ''' <summary>
    ''' Mirror of MoveRegimeHigher that swaps regnr with regnr - 1. Regime 0 cannot move lower, so
    ''' only the temporary slot is added and removed.
    ''' </summary>
    Public Sub MoveRegimeLower(ByVal regnr As Integer)
        AddRegime()
        If regnr > 0 Then
            RegimeObj(RegimeCounter) = RegimeObj(regnr - 1)
            ChangeRegimeNr(regnr - 1, RegimeCounter)
            ChangeRegimeNr(regnr, regnr - 1)
            RegimeObj(regnr - 1) = RegimeObj(regnr)
            ChangeRegimeNr(RegimeCounter, regnr)
            RegimeObj(regnr) = RegimeObj(RegimeCounter)
        End If
        RemoveRegime(RegimeCounter)
        If regnr <= 0 Then Exit Sub
        RegimeObj(regnr).LoadSprites()
        RegimeObj(regnr - 1).LoadSprites()
        For c2 As Integer = 0 To RegimeCounter
            Dim dummy As Integer = RegimeObj(c2).RegimeRel(regnr - 1)
            RegimeObj(c2).RegimeRel(regnr - 1) = RegimeObj(c2).RegimeRel(regnr)
            RegimeObj(c2).RegimeRel(regnr) = dummy
        Next
    End Sub
    ''' <summary>
    ''' After references are cleared and the array shifted, each hex and each remaining regime drops
    ''' its per-regime entry at nr. This keeps those arrays aligned with the renumbered regimes.
    ''' </summary>
    Public Sub RemoveRegime(ByVal nr As Integer)
        RegimeObj(nr).Kill()
        ChangeRegimeNr(nr, -1)
        If nr < RegimeCounter Then
            For c = nr To RegimeCounter - 1
                RegimeObj(c) = RegimeObj(c + 1)
                ChangeRegimeNr(c + 1, c)
            Next
        End If
        RegimeCounter -= 1
        ' This runs after the decrement, so hexes and regimes shrink to the new regime count.
        For c1 As Integer = 0 To MapCounter
            For c2 As Integer = 0 To MapObj(c1).MapWidth
                For c3 As Integer = 0 To MapObj(c1).MapHeight
                    MapObj(c1).HexObj(c2, c3).removeregime(nr)
                Next
            Next
        Next
        For c1 As Integer = 0 To RegimeCounter
            RegimeObj(c1).Removeregime(nr)
        Next
        If RegimeCounter <> -1 Then
            ReDim Preserve RegimeObj(RegimeCounter)
        End If
    End Sub
    ''' <summary>
    ''' Rewrites regime references in hex ownership, UberRegime, units, regime-specific item types,
    ''' historical units and people. With Newnr -1, units and historical units of that regime are
    ''' deleted instead of being set to -1.
    ''' </summary>
    Public Sub ChangeRegimeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        For c1 As Integer = 0 To MapCounter
            For c2 As Integer = 0 To MapObj(c1).MapWidth
                For c3 As Integer = 0 To MapObj(c1).MapHeight
                    If MapObj(c1).HexObj(c2, c3).Regime = Oldnr Then
                        MapObj(c1).HexObj(c2, c3).Regime = Newnr
                    End If
                Next
            Next
        Next
        For c3 As Integer = RegimeCounter To 0 Step -1
            If RegimeObj(c3).UberRegime = Oldnr Then RegimeObj(c3).UberRegime = Newnr
        Next
        For c3 As Integer = UnitCounter To 0 Step -1
            If UnitObj(c3).Regime = Oldnr Then
                If Newnr = -1 Then
                    RemoveUnit(c3, Nothing)
                Else
                    UnitObj(c3).Regime = Newnr
                End If
            End If
        Next
        For c3 As Integer = 0 To ItemTypeCounter
            If ItemTypeObj(c3).RegimeSpecific > -1 And ItemTypeObj(c3).RegimeSpecific = Oldnr Then
                ItemTypeObj(c3).RegimeSpecific = Newnr
            End If
        Next
        ' RemoveHistoricalUnit shifts later entries down. Walking downward means each removal only
        ' moves entries that were already checked.
        For c3 As Integer = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(c3).TempRegime = Oldnr Then
                If Newnr = -1 Then
                    RemoveHistoricalUnit(c3)
                Else
                    HistoricalUnitObj(c3).TempRegime = Newnr
                End If
            End If
        Next
        For c3 As Integer = 0 To PeopleCounter
            If PeopleObj(c3).RegCol = Oldnr Then
                PeopleObj(c3).RegCol = Newnr
            End If
        Next
    End Sub

    ''' <summary>
    ''' StringIDCounter gives each new list an ID independent of its array position.
    ''' </summary>
    Public Sub AddStringList()
        StringListCounter += 1
        StringIDCounter += 1
        ReDim Preserve StringListObj(StringListCounter)
        StringListObj(StringListCounter) = New StringListClass(StringIDCounter)
    End Sub
    ''' <summary>
    ''' Regimes whose OfficerPool pointed at the removed list are cleared to -1 before the array is
    ''' compacted.
    ''' </summary>
    Public Sub RemoveStringList(ByVal nr As Integer)
        For c3 As Integer = 0 To RegimeCounter
            If RegimeObj(c3).OfficerPool = nr Then RegimeObj(c3).OfficerPool = -1
        Next
        If nr < StringListCounter Then
            For c = nr To StringListCounter - 1
                StringListObj(c) = StringListObj(c + 1)
            Next
        End If
        StringListCounter -= 1
        If StringListCounter <> -1 Then
            ReDim Preserve StringListObj(StringListCounter)
        End If
    End Sub

    ''' <summary>
    ''' Each regime and each SF type gets an extra research slot for the new field at index
    ''' ResearchCounter.
    ''' </summary>
    Public Sub AddResearch()
        ResearchCounter += 1
        ReDim Preserve ResearchObj(ResearchCounter)
        ResearchObj(ResearchCounter) = New ResearchClass(0)
        ResearchObj(ResearchCounter).LoadSprites()
        For c1 As Integer = 0 To RegimeCounter
            RegimeObj(c1).AddResField()
        Next
        For c1 As Integer = 0 To SFTypeCounter
            SFTypeObj(c1).AddResField()
        Next
    End Sub
    ''' <summary>
    ''' The research slot at nr is dropped from every regime and SF type only after references are
    ''' renumbered and the counter decremented.
    ''' </summary>
    Public Sub RemoveResearch(ByVal nr As Integer)
        ResearchObj(nr).Kill()
        ChangeResearchNr(nr, -1)
        If nr < ResearchCounter Then
            For c = nr To ResearchCounter - 1
                ResearchObj(c) = ResearchObj(c + 1)
                ChangeResearchNr(c + 1, c)
            Next
        End If
        ResearchCounter -= 1
        For c1 As Integer = 0 To RegimeCounter
            RegimeObj(c1).RemoveResField(nr)
        Next
        For c1 As Integer = 0 To SFTypeCounter
            SFTypeObj(c1).RemoveResField(nr)
        Next
        If ResearchCounter <> -1 Then
            ReDim Preserve ResearchObj(ResearchCounter)
        End If
    End Sub
    ''' <summary>
    ''' Covers five prerequisite slots per item type, five research slots per location type, both
    ''' PreReq fields of each research, and ten ModelResearch slots per SF type.
    ''' </summary>
    Public Sub ChangeResearchNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        For c1 As Integer = 0 To ItemTypeCounter
            For c2 As Integer = 0 To 4
                If ItemTypeObj(c1).ResFieldNeeded(c2) = Oldnr Then
                    ItemTypeObj(c1).ResFieldNeeded(c2) = Newnr
                End If
            Next
        Next
        For c1 As Integer = 0 To LocTypeCounter
            For c2 As Integer = 0 To 4
                If LocTypeObj(c1).Research(c2) = Oldnr Then
                    LocTypeObj(c1).Research(c2) = Newnr
                End If
            Next
        Next
        For c1 As Integer = 0 To ResearchCounter
            If ResearchObj(c1).PreReq = Oldnr Then ResearchObj(c1).PreReq = Newnr
            If ResearchObj(c1).PreReq2 = Oldnr Then ResearchObj(c1).PreReq2 = Newnr
        Next
        For c1 As Integer = 0 To SFTypeCounter
            For c2 As Integer = 0 To 9
                If SFTypeObj(c1).ModelResearch(c2) = Oldnr Then
                    SFTypeObj(c1).ModelResearch(c2) = Newnr
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The new location type takes the new last index, with its sprites loaded.
    ''' </summary>
    Public Sub AddLocType()
        LocTypeCounter += 1
        ReDim Preserve LocTypeObj(LocTypeCounter)
        LocTypeObj(LocTypeCounter) = New LocationTypeClass(0)
        LocTypeObj(LocTypeCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' Same kill, clear, shift and trim sequence as the other types. Here clearing deletes
    ''' locations of the removed type.
    ''' </summary>
    Public Sub RemoveLocType(ByVal nr As Integer)
        LocTypeObj(nr).Kill()
        ChangeLocTypeNr(nr, -1)
        If nr < LocTypeCounter Then
            For c = nr To LocTypeCounter - 1
                LocTypeObj(c) = LocTypeObj(c + 1)
                ChangeLocTypeNr(c + 1, c)
            Next
        End If
        LocTypeCounter -= 1
        If LocTypeCounter <> -1 Then
            ReDim Preserve LocTypeObj(LocTypeCounter)
        End If
    End Sub
    ''' <summary>
    ''' A location whose type becomes -1 is deleted on the spot. The downward loop means removals do
    ''' not disturb the indices still to be visited.
    ''' </summary>
    Public Sub ChangeLocTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        For c1 As Integer = LocCounter To 0 Step -1
            If LocObj(c1).Type = Oldnr Then
                LocObj(c1).Type = Newnr
            End If
            If LocObj(c1).Type = -1 Then RemoveLoc(c1)
        Next
    End Sub

End Class
