' Keeps the scenario's indexed collections of units, SFs, SF types and landscape types consistent
' as elements are added or removed, and makes deep copies of the whole data object. Each
' collection is an array indexed 0 through its counter, where -1 means empty. Add methods grow the
' array by one with ReDim Preserve and use the new last index. Remove methods kill the element,
' call the matching Change...Nr with -1 so references to it are cleared or dropped, shift later
' elements down one slot while renumbering references to each, then shrink the array. Because of
' that shift, an index held by a caller is no longer valid after a removal at or below it.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Current round. AddSFType uses Round + 1 to size the per-regime statistics arrays and only
    ''' resizes them when Round is above 0.
    ''' </summary>
    Public Round As Integer
    ''' <summary>
    ''' The counters below hold the highest valid index of their arrays, so loops run 0 To counter
    ''' and -1 means the collection is empty.
    ''' </summary>
    Public MapCounter As Integer
    Public MapWidth As Integer
    Public MapHeight As Integer

    Public LandscapeTypeCounter As Integer

    Public RegimeCounter As Integer

    ''' <summary>
    ''' Highest index in UnitObj. AddUnit raises it, and RemoveUnit lowers it and clamps it at -1.
    ''' </summary>
    Public UnitCounter As Integer

    ''' <summary>
    ''' Highest index in SFObj. Units refer to SFs by this index through their SFList.
    ''' </summary>
    Public SFCounter As Integer

    Public SFTypeCounter As Integer

    Public LocTypeCounter As Integer

    Public LocCounter As Integer

    Public ItemTypeCounter As Integer

    Public HistoricalUnitCounter As Integer

    Public ResearchCounter As Integer

    ''' <summary>
    ''' ChangeUnitNr renumbers units in the NewAIObj move and enemy matrices only when this is 1,
    ''' and it reads the value through tgame.Data.
    ''' </summary>
    Public UseAI As Integer

    ''' <summary>
    ''' Resets each TempString slot from 0 through StringCounter to an empty string.
    ''' </summary>
    Public Sub SetDefaultTempStrings()
        Dim a As Integer
        For a = 0 To StringCounter
            TempString(a) = ""
        Next a
    End Sub

    ''' <summary>
    ''' Deep copy: BinaryFormatter writes this object and everything it references into memory, then
    ''' reads it back, so the result shares no references with the original. Every reachable object
    ''' must be serializable or Serialize throws.
    ''' </summary>
    Public Function Clone() As DataClass
        Dim oBinFormatter As BinaryFormatter = New BinaryFormatter
        Dim oStream As New MemoryStream
        'serializing with a memorystream
        oBinFormatter.Serialize(oStream, Me)
        ' Rewind before reading, otherwise Deserialize would start at the end of the written data.
        oStream.Position = 0
        'deserializing the memorystream with a *new* instance (no refs to original)

        Return CType(oBinFormatter.Deserialize(oStream), DataClass)
    End Function

    ''' <summary>
    ''' Appends a unit at UnitCounter + 1 and returns that new index; map must be a valid MapObj
    ''' index whenever x is not -1.
    ''' </summary>
    Public Function AddUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        UnitCounter += 1
        ReDim Preserve UnitObj(UnitCounter)
        UnitObj(UnitCounter) = New UnitClass(0)
        ' x of -1 creates the unit off the map: no position is set and no hex lists it.
        If x > -1 Then
            UnitObj(UnitCounter).X = x
            UnitObj(UnitCounter).Y = y
            UnitObj(UnitCounter).Map = map
        End If
        UnitObj(UnitCounter).LoadSprites()
        If x > -1 Then
            ' Registers the new index in the hex's unit list so the unit can be found from the
            ' map.
            MapObj(map).HexObj(x, y).AddUnitToList(UnitCounter)
        End If
        Return UnitCounter
    End Function

    ''' <summary>
    ''' Removes unit nr together with all its SFs and closes the gap in UnitObj. tgame is optional;
    ''' without it the recon/ZOC update, the editor selection and the AI references are left alone.
    ''' </summary>
    Public Sub RemoveUnit(ByVal nr As Integer, Optional ByRef tgame As GameClass = Nothing)
        Dim counter As Integer
        Dim sfnr As Integer
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer
        Dim b As Integer
        Dim a As Integer
        ' Runs the game's hex recon and ZOC update for the unit's current hex while its position
        ' is still known, and only for a unit on the map.
        If UnitObj(nr).X > -1 And IsNothing(tgame) = False Then
            tgame.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(UnitObj(nr).X, UnitObj(nr).Y, UnitObj(nr).Map, -1, -1, -1, UnitObj(nr).Regime, nr, True, False, True, 0)
        End If
        x = UnitObj(nr).X
        y = UnitObj(nr).Y
        map = UnitObj(nr).Map
        ' A unit tied to a historical record that is not yet pooled and has a commander name
        ' returns that record to the pool. A negative PP is added to ResPts of the unit's regime,
        ' or of its UberRegime if it has one; for example, PP -20 takes ResPts from 100 to 80.
        ' TempRegime is set to that same regime.
        If UnitObj(nr).Historical > -1 Then
            If HistoricalUnitObj(UnitObj(nr).Historical).Pool = False Then
                If Len(HistoricalUnitObj(UnitObj(nr).Historical).CommanderName) > 0 Then
                    If HistoricalUnitObj(UnitObj(nr).Historical).PP < 0 Then
                        If RegimeObj(UnitObj(nr).Regime).UberRegime > -1 Then
                            RegimeObj(RegimeObj(UnitObj(nr).Regime).UberRegime).ResPts += HistoricalUnitObj(UnitObj(nr).Historical).PP
                        Else
                            RegimeObj(UnitObj(nr).Regime).ResPts += HistoricalUnitObj(UnitObj(nr).Historical).PP
                        End If
                    End If
                    HistoricalUnitObj(UnitObj(nr).Historical).Pool = True
                    HistoricalUnitObj(UnitObj(nr).Historical).TempRegime = UnitObj(nr).Regime
                    If RegimeObj(UnitObj(nr).Regime).UberRegime > -1 Then
                        HistoricalUnitObj(UnitObj(nr).Historical).TempRegime = RegimeObj(UnitObj(nr).Regime).UberRegime
                    End If
                End If
            End If
        End If
        ' SFs are removed from the last SFList entry down, since each RemoveSF also drops the
        ' entry from this unit's list; going backward keeps the lower entries at their indices.
        If UnitObj(nr).SFCount > -1 Then
            For counter = UnitObj(nr).SFCount To 0 Step -1
                sfnr = UnitObj(nr).SFList(counter)
                RemoveSF(sfnr)
            Next counter
        End If
        UnitObj(nr).Kill()
        ' References to nr are cleared to -1 before any shifting, so they cannot be confused with
        ' the unit that moves into slot nr next.
        ChangeUnitNr(nr, -1, tgame, False)

        ' Example: removing unit 2 of 0..4 moves unit 3 into slot 2 and unit 4 into slot 3, and
        ' references are renumbered 3 to 2, then 4 to 3. UnitCounter ends at 3.
        If nr < UnitCounter Then
            For a = nr To UnitCounter - 1
                UnitObj(a) = UnitObj(a + 1)
                ChangeUnitNr(a + 1, a, tgame, False)
            Next a
        End If
        UnitCounter -= 1
        If UnitCounter < -1 Then
            UnitCounter = -1
        End If
        ' When no unit is left, the array is not resized and keeps its old slot; UnitCounter -1
        ' alone marks it empty.
        If UnitCounter <> -1 Then
            ReDim Preserve UnitObj(UnitCounter)
        End If
    End Sub

    ''' <summary>
    ''' Points every stored reference to unit Oldnr at Newnr; Newnr -1 means deletion, so list
    ''' entries are removed rather than renamed. skipmap True skips the scan of every hex on every
    ''' map, and tgame Nothing skips the editor and AI parts.
    ''' </summary>
    Public Sub ChangeUnitNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, ByRef tgame As GameClass, ByVal skipmap As Boolean)
        Dim a As Integer
        Dim counter2 As Integer
        Dim b As Integer
        Dim MapNr As Integer

        If IsNothing(tgame) = False Then
            If tgame.EditObj.UnitSelected > -1 Then
                If Oldnr = tgame.EditObj.UnitSelected Then
                    tgame.EditObj.UnitSelected = Newnr
                End If
            End If
        End If

        ' Only on deletion, the unit's PreDef value is cleared from the ten SubParts slots (0 to
        ' 9) of each historical unit.
        If UnitObj(Oldnr).PreDef > -1 And Newnr = -1 Then
            For a = 0 To HistoricalUnitCounter
                For counter2 = 0 To 9
                    If HistoricalUnitObj(a).SubParts(counter2) = UnitObj(Oldnr).PreDef Then
                        HistoricalUnitObj(a).SubParts(counter2) = -1
                    End If
                Next counter2
            Next a
        End If

        ' Each hex list is searched for Oldnr, and only the first match in a hex is changed before
        ' moving on.
        If skipmap = False Then
            For MapNr = 0 To MapCounter
                For a = 0 To MapObj(MapNr).MapWidth
                    For b = 0 To MapObj(MapNr).MapHeight
                        If a > -1 And b > -1 And MapNr > -1 Then
                            If MapObj(MapNr).HexObj(a, b).UnitCounter > -1 Then
                                For counter2 = 0 To MapObj(MapNr).HexObj(a, b).UnitCounter
                                    If MapObj(MapNr).HexObj(a, b).UnitList(counter2) = Oldnr Then
                                        If Newnr = -1 Then
                                            MapObj(MapNr).HexObj(a, b).RemoveUnitFromList(Oldnr)
                                        Else
                                            MapObj(MapNr).HexObj(a, b).UnitList(counter2) = Newnr
                                        End If
                                        Exit For
                                    End If
                                Next counter2
                            End If
                        End If
                    Next b
                Next a
            Next MapNr
        End If

        ' Units point at other units through HQ, TempCapHQ, OnBoard, their passenger lists and
        ' their AI plan's HQ; all of these are renumbered here.
        For a = 0 To UnitCounter
            If UnitObj(a).HQ = Oldnr Then
                UnitObj(a).HQ = Newnr
            End If
            If UnitObj(a).TempCapHQ = Oldnr Then
                UnitObj(a).TempCapHQ = Newnr
            End If
            If UnitObj(a).OnBoard = Oldnr Then
                UnitObj(a).OnBoard = Newnr
            End If
            If UnitObj(a).PassengerCounter > -1 Then
                For counter2 = 0 To UnitObj(a).PassengerCounter
                    If UnitObj(a).PassengerList(counter2) = Oldnr Then
                        If Newnr = -1 Then
                            UnitObj(a).RemovePassenger(Oldnr)
                        Else
                            UnitObj(a).PassengerList(counter2) = Newnr
                        End If
                    End If
                Next counter2
            End If
            If IsNothing(UnitObj(a).AIPlanRef) = False Then
                If UnitObj(a).AIPlanRef.HQ = Oldnr Then
                    UnitObj(a).AIPlanRef.HQ = Newnr
                End If
            End If
        Next a

        If IsNothing(tgame) = False Then
            If IsNothing(tgame.AIObj) = False Then
                For a = 0 To tgame.AIObj.TPlanCount
                    If IsNothing(tgame.AIObj.TPlanObj(a)) = False Then
                        If tgame.AIObj.TPlanObj(a).HQ = Oldnr Then
                            tgame.AIObj.TPlanObj(a).HQ = Newnr
                        End If
                    End If
                Next a
            End If
            ' Only slots 1 through 90 of the new AI's move and enemy unit matrices are checked;
            ' slot 0 is not touched.
            If tgame.Data.UseAI = 1 Then
                For a = 1 To 90
                    If tgame.NewAIObj.MoveMatrixUnit(a) = Oldnr Then
                        tgame.NewAIObj.MoveMatrixUnit(a) = Newnr
                    End If
                    If tgame.NewAIObj.EnemyMatrixUnit(a) = Oldnr Then
                        tgame.NewAIObj.EnemyMatrixUnit(a) = Newnr
                    End If
                Next a
            End If
        End If
        ' Locations also store an HQ unit index, which must follow the renumbering.
        For a = 0 To LocCounter
            If LocObj(a).HQ = Oldnr Then
                LocObj(a).HQ = Newnr
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Appends an SF, adds its index to unit unr's SF list and returns the index; unr must be an
    ''' existing unit.
    ''' </summary>
    Public Function AddSF(ByVal unr As Integer) As Integer
        SFCounter += 1
        ReDim Preserve SFObj(SFCounter)
        SFObj(SFCounter) = New SFClass(0)
        SFObj(SFCounter).LoadSprites()
        UnitObj(unr).AddSF(SFCounter)
        Return SFCounter
    End Function

    ''' <summary>
    ''' ChangeSFNr with -1 first detaches the SF from its owning unit. After the array shift,
    ''' MassChangeSFNr lowers every unit reference above nr in one pass. Example: removing SF 3 of
    ''' 0..5 moves 4 and 5 into slots 3 and 4, and unit lists holding 4 or 5 then hold 3 or 4.
    ''' </summary>
    Public Sub RemoveSF(ByVal nr As Integer)
        Dim a As Integer
        SFObj(nr).Kill()
        ChangeSFNr(nr, -1)
        If nr < SFCounter Then
            For a = nr To SFCounter - 1
                SFObj(a) = SFObj(a + 1)
            Next a
            MassChangeSFNr(nr + 1)
        End If
        SFCounter -= 1
        If SFCounter <> -1 Then
            ReDim Preserve SFObj(SFCounter)
        End If
    End Sub

    ''' <summary>
    ''' Decrements every SFList entry at or above FromNr. The removed number must already be gone
    ''' from every list, or its holder would end up pointing at the neighbouring SF.
    ''' </summary>
    Public Sub MassChangeSFNr(ByVal FromNr As Integer)
        Dim a As Integer
        Dim counter2 As Integer
        If UnitCounter > -1 Then
            For a = 0 To UnitCounter
                If UnitObj(a).SFCount > -1 Then
                    For counter2 = 0 To UnitObj(a).SFCount
                        If UnitObj(a).SFList(counter2) >= FromNr Then
                            UnitObj(a).SFList(counter2) = UnitObj(a).SFList(counter2) - 1
                        End If
                    Next counter2
                End If
            Next a
        End If
    End Sub

    ''' <summary>
    ''' Finds the first unit whose list holds Oldnr, then either removes it from that unit (Newnr
    ''' -1) or renames it, and returns at once, so at most one list entry changes.
    ''' </summary>
    Public Sub ChangeSFNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim a As Integer
        Dim counter2 As Integer
        If UnitCounter > -1 Then
            For a = 0 To UnitCounter
                If UnitObj(a).SFCount > -1 Then
                    For counter2 = 0 To UnitObj(a).SFCount
                        If UnitObj(a).SFList(counter2) = Oldnr Then
                            If Newnr = -1 Then
                                UnitObj(a).RemoveSF(Oldnr)
                            Else
                                UnitObj(a).SFList(counter2) = Newnr
                            End If
                            Exit Sub
                        End If
                    Next counter2
                End If
            Next a
        End If
    End Sub

    ''' <summary>
    ''' Appends a new SF type sized for the current landscape and research counts. Once rounds have
    ''' been played, each regime's per-type statistics also gain a row for it.
    ''' </summary>
    Public Sub AddSFType()
        Dim counter As Integer
        Dim counter2 As Integer
        Dim counter3 As Integer
        Dim a(,) As Object
        Dim b(,) As Object
        Dim c(,) As Object
        Dim D() As Object

        SFTypeCounter += 1
        ReDim Preserve SFTypeObj(SFTypeCounter)
        SFTypeObj(SFTypeCounter) = New SFTypeClass(0, LandscapeTypeCounter, ResearchCounter)
        SFTypeObj(SFTypeCounter).LoadSprites()

        If Round > 0 Then

            ' ReDim Preserve can only resize the last dimension of a multi-dimensional array. So
            ' the first dimension is grown by copying into temporaries, reallocating without
            ' Preserve and copying the old rows back; the new last row keeps default values.
            ReDim a(SFTypeCounter, Round + 1)
            ReDim b(SFTypeCounter, Round + 1)
            ReDim c(SFTypeCounter, Round + 1)
            ReDim D(SFTypeCounter)
            For counter = 0 To RegimeCounter
                ' The number of old rows copied is taken from the upper bound of the regime's
                ' SProd array.
                For counter2 = 0 To RegimeObj(counter).SProd.GetUpperBound(0)
                    For counter3 = 0 To Round + 1
                        a(counter2, counter3) = RegimeObj(counter).SKills(counter2, counter3)
                        b(counter2, counter3) = RegimeObj(counter).SLoss(counter2, counter3)
                        c(counter2, counter3) = RegimeObj(counter).SPresent(counter2, counter3)
                    Next counter3
                    D(counter2) = RegimeObj(counter).SASKilled(counter2)
                Next counter2
                ReDim RegimeObj(counter).SKills(SFTypeCounter, Round + 1)
                ReDim RegimeObj(counter).SLoss(SFTypeCounter, Round + 1)
                ReDim RegimeObj(counter).SPresent(SFTypeCounter, Round + 1)
                ReDim RegimeObj(counter).SASKilled(SFTypeCounter)
                For counter2 = 0 To SFTypeCounter - 1
                    For counter3 = 0 To Round + 1
                        RegimeObj(counter).SKills(counter2, counter3) = a(counter2, counter3)
                        RegimeObj(counter).SLoss(counter2, counter3) = b(counter2, counter3)
                        RegimeObj(counter).SPresent(counter2, counter3) = c(counter2, counter3)
                    Next counter3
                    RegimeObj(counter).SASKilled(counter2) = D(counter2)
                Next counter2
            Next counter
        End If
    End Sub

    ''' <summary>
    ''' Removes SF type nr and closes the gap. Through ChangeSFTypeNr, every SF of that type is
    ''' deleted as well.
    ''' </summary>
    Public Sub RemoveSFType(ByVal nr As Integer)
        Dim a As Integer
        SFTypeObj(nr).Kill()
        ChangeSFTypeNr(nr, -1)
        If nr < SFTypeCounter Then
            For a = nr To SFTypeCounter - 1
                SFTypeObj(a) = SFTypeObj(a + 1)
                ChangeSFTypeNr(a + 1, a)
            Next a
        End If
        SFTypeCounter -= 1
        If SFTypeCounter <> -1 Then
            ReDim Preserve SFTypeObj(SFTypeCounter)
        End If
    End Sub

    ''' <summary>
    ''' SFObj is scanned from the end because RemoveSF shifts later SFs down; going backward means
    ''' no SF not yet checked changes index.
    ''' </summary>
    Public Sub ChangeSFTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim a As Integer
        For a = SFCounter To 0 Step -1
            If SFObj(a).Type = Oldnr Then
                If Newnr = -1 Then
                    RemoveSF(a)
                Else
                    SFObj(a).Type = Newnr
                End If
            End If
        Next a
        ' Research entries, item types and other SF types refer to SF types by index. They are
        ' pointed at Newnr, which is -1 on deletion.
        For a = ResearchCounter To 0 Step -1
            If ResearchObj(a).SFTypePic = Oldnr Then
                ResearchObj(a).SFTypePic = Newnr
            End If
        Next a
        For a = ItemTypeCounter To 0 Step -1
            If ItemTypeObj(a).IsSFType = Oldnr Then
                ItemTypeObj(a).IsSFType = Newnr
            End If
        Next a
        For a = SFTypeCounter To 0 Step -1
            If SFTypeObj(a).CopyDataFrom = Oldnr Then
                SFTypeObj(a).CopyDataFrom = Newnr
            End If
        Next a
        For a = SFTypeCounter To 0 Step -1
            If SFTypeObj(a).UpgradeToo = Oldnr Then
                SFTypeObj(a).UpgradeToo = Newnr
            End If
            If SFTypeObj(a).ArtSFType = Oldnr Then
                SFTypeObj(a).ArtSFType = Newnr
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Each SF type keeps per-landscape arrays indexed by landscape type, so each gains a slot for
    ''' the new type: 1 in CombatModAtt and CombatModDef, and 0 in ExtraRecon.
    ''' </summary>
    Public Sub AddLandscapeType()
        Dim a As Integer
        LandscapeTypeCounter += 1
        ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        LandscapeTypeObj(LandscapeTypeCounter) = New LandscapeTypeClass(0)
        LandscapeTypeObj(LandscapeTypeCounter).LoadSprites()
        For a = 0 To SFTypeCounter
            ReDim Preserve SFTypeObj(a).CombatModAtt(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(a).CombatModDef(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(a).ExtraRecon(LandscapeTypeCounter)
            SFTypeObj(a).CombatModAtt(LandscapeTypeCounter) = 1
            SFTypeObj(a).CombatModDef(LandscapeTypeCounter) = 1
            SFTypeObj(a).ExtraRecon(LandscapeTypeCounter) = 0
        Next a
    End Sub

    ''' <summary>
    ''' Removes landscape type nr. Every use of it is first cleared to -1, then higher types shift
    ''' down one and are renumbered.
    ''' </summary>
    Public Sub RemoveLandscapeType(ByVal nr As Integer)
        Dim a As Integer
        Dim map As Integer
        Dim b As Integer
        Dim c As Integer
        LandscapeTypeObj(nr).Kill()
        ChangeLandscapeNr(nr, -1)
        If nr < LandscapeTypeCounter Then
            For a = nr To LandscapeTypeCounter - 1
                LandscapeTypeObj(a) = LandscapeTypeObj(a + 1)
                ChangeLandscapeNr(a + 1, a)
            Next a
        End If
        ' Each SF type's per-landscape arrays are shifted the same way as the types themselves, so
        ' entry i keeps matching landscape type i after the removal.
        For a = 0 To SFTypeCounter
            If nr < LandscapeTypeCounter Then
                For map = nr To LandscapeTypeCounter - 1
                    SFTypeObj(a).CombatModAtt(map) = SFTypeObj(a).CombatModAtt(map + 1)
                    SFTypeObj(a).CombatModDef(map) = SFTypeObj(a).CombatModDef(map + 1)
                    SFTypeObj(a).ExtraRecon(map) = SFTypeObj(a).ExtraRecon(map + 1)
                Next map
            End If
        Next a
        LandscapeTypeCounter -= 1

        For a = 0 To SFTypeCounter
            If LandscapeTypeCounter > -1 Then
                ReDim Preserve SFTypeObj(a).CombatModAtt(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(a).CombatModDef(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(a).ExtraRecon(LandscapeTypeCounter)
            End If
        Next a

        If LandscapeTypeCounter <> -1 Then
            ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        End If

        ' Hexes left at -1 by ChangeLandscapeNr fall back to type 0. Example: removing type 1 of
        ' 0..3 sends its hexes to -1 and then to 0, while types 2 and 3 become 1 and 2.
        For map = 0 To MapCounter
            For b = 0 To MapObj(map).MapWidth
                For c = 0 To MapObj(map).MapHeight
                    If MapObj(map).HexObj(b, c).LandscapeType = -1 Then
                        MapObj(map).HexObj(b, c).LandscapeType = 0
                    End If
                Next c
            Next b
        Next map
    End Sub

    ''' <summary>
    ''' Renames landscape type Oldnr to Newnr in hex terrain and special types, location overdraws
    ''' and landscape override lists and exteriors. Newnr -1 means deletion.
    ''' </summary>
    Public Sub ChangeLandscapeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim map As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim e As Integer

        For map = 0 To MapCounter
            For a = 0 To MapObj(map).MapWidth
                For b = 0 To MapObj(map).MapHeight
                    ' On deletion the hex sprite number is reset to 0 along with the type, and the
                    ' same is done for SpecialSprite.
                    If MapObj(map).HexObj(a, b).LandscapeType = Oldnr Then
                        MapObj(map).HexObj(a, b).LandscapeType = Newnr
                        If Newnr = -1 Then
                            MapObj(map).HexObj(a, b).SpriteNr = 0
                        End If
                    End If
                    If MapObj(map).HexObj(a, b).SpecialType = Oldnr Then
                        MapObj(map).HexObj(a, b).SpecialType = Newnr
                        If Newnr = -1 Then
                            MapObj(map).HexObj(a, b).SpecialSprite = 0
                        End If
                    End If
                Next b
            Next a
        Next map

        ' Location types can overdraw with a landscape type; on deletion their overdraw sprite is
        ' reset to 0.
        For c = 0 To LocTypeCounter
            If LocTypeObj(c).OverdrawLTNr = Oldnr Then
                LocTypeObj(c).OverdrawLTNr = Newnr
                If Newnr = -1 Then
                    LocTypeObj(c).OverdrawSpriteNr = 0
                End If
            End If
        Next c

        ' Override lists are walked from the end, so removing entry d leaves the lower entries,
        ' which are still to be checked, at their indices.
        For a = 0 To LandscapeTypeCounter
            For d = LandscapeTypeObj(a).OverridesCount To 0 Step -1
                If LandscapeTypeObj(a).OverridesType(d) = Oldnr Then
                    If Newnr = -1 Then
                        LandscapeTypeObj(a).RemoveOverride(d)
                    Else
                        LandscapeTypeObj(a).OverridesType(d) = Newnr
                    End If
                End If
            Next d
            For e = LandscapeTypeObj(a).OverridesCount2 To 0 Step -1
                If LandscapeTypeObj(a).OverridesType2(e) = Oldnr Then
                    If Newnr = -1 Then
                        LandscapeTypeObj(a).RemoveOverride2(e)
                    Else
                        LandscapeTypeObj(a).OverridesType2(e) = Newnr
                    End If
                End If
            Next e
        Next a
        ' ExtraExterior also holds a landscape type index and follows the renumbering.
        For a = 0 To LandscapeTypeCounter
            If LandscapeTypeObj(a).ExtraExterior = Oldnr Then
                LandscapeTypeObj(a).ExtraExterior = Newnr
            End If
            If LandscapeTypeObj(a).OverridesCount > -1 Then
                For d = LandscapeTypeObj(a).OverridesCount To 0 Step -1
                    If LandscapeTypeObj(a).OverridesType(d) = Oldnr Then
                        If Newnr = -1 Then
                            LandscapeTypeObj(a).RemoveOverride(d)
                        Else
                            LandscapeTypeObj(a).OverridesType(d) = Newnr
                        End If
                    End If
                Next d
            End If
        Next a
    End Sub

End Class
