' Decides whether a regime takes a single hex through zone-of-control points and records map
' events in each regime's history, along with the per-hex unit queries those records use.
' DoZOCConquest runs a chain of capture tests, changes the hex owner, refreshes the capturer's
' last-seen view of the hex, and then calls HistoryAddHex. HistoryAddHex appends one history step
' for each other human, awake regime that can observe the hex. HistoryAddHex and ClearHistory
' build their snapshots from GetForceForHex, GetDepthForHex, GetHistoricalForHex and
' GetRegimeForForceForHex, which read the hex unit list as the viewing regime sees it.
' ClearHistory empties a regime's step list and re-seeds its per-hex history grids from the
' current map. All state lives in game.data and is changed in place.
Partial Public Class HandyFunctionsclass
    ''' <summary>
    ''' Capture passes through three gates held in stayshostile: a ZOC points test, a contiguity
    ''' test, and a city rule. Any gate can reset stayshostile to 0, and only a 1 that survives all
    ''' of them changes ownership.
    ''' </summary>
    Public Sub DoZOCConquest(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer)
        Dim i As Integer
        With game.data
            Dim stayshostile As Integer = 0
            Dim adj As Integer
            Dim coord As Coordinate
            Dim ni As Integer

            If .LandscapeTypeObj(.MapObj(map).HexObj(x, y).LandscapeType).IsSea Then Exit Sub

            ' The whole capture test runs only when the hex owner passes IsHostileOrSelf for
            ' regnr; otherwise stayshostile stays 0 and nothing below changes.
            If IsHostileOrSelf(regnr, .MapObj(map).HexObj(x, y).Regime) Then

                ' An unowned hex only needs regnr's ZOC points to reach RuleVar(10); unit presence
                ' and other regimes' points are not checked in this branch.
                If .MapObj(map).HexObj(x, y).Regime = -1 Then ' is empty
                    If .MapObj(map).HexObj(x, y).ZOCPts(regnr) >= .RuleVar(10) Then
                        stayshostile = 1
                    Else
                    End If
                Else ' is a regime
                    ' A hex already owned by regnr, or by a regime whose relation with regnr is 2,
                    ' falls through with stayshostile 0, so nothing changes.
                    If .MapObj(map).HexObj(x, y).Regime <> regnr And _
                    .RegimeObj(regnr).RegimeRel(.MapObj(map).HexObj(x, y).Regime) <> 2 Then  ' and youre not allied
                        If .MapObj(map).HexObj(x, y).ZOCPts(regnr) >= .RuleVar(9) Then ' if your zocpoints reach the minimum
                            ' The owner's points are scaled by RuleVar(40). With RuleVar(40) = 2
                            ' and owner points 3, regnr needs at least 6, and exactly 6 is enough
                            ' because the test is >=.
                            If .MapObj(map).HexObj(x, y).ZOCPts(regnr) >= .RuleVar(40) * .MapObj(map).HexObj(x, y).ZOCPts(.MapObj(map).HexObj(x, y).Regime) Then  ' and they outweigh the owners zoc pts
                                ' UnitCounter below 0 means the hex unit list is empty, so any
                                ' unit present, of any regime, blocks the capture.
                                If .MapObj(map).HexObj(x, y).UnitCounter < 0 Then 'no units left in this hex
                                    stayshostile = 1
                                End If
                            End If
                        End If
                    End If ' not allied
                End If ' empty or no?
                ' At least one on-map neighbour must belong to regnr, or to its uber regime when
                ' it has one, or the capture is cancelled. Each neighbour is read from its own
                ' coord.map.
                If stayshostile = 1 Then 'checking for adjacent own or uber regime hex
                    adj = 0
                    For i = 1 To HexNeighbourCount(x, y, map)
                        coord = HexNeighbour(x, y, map, i)
                        If coord.onmap Then
                            If .MapObj(coord.map).HexObj(coord.x, coord.y).Regime = regnr Then ' if just one neighbour of the captured hex is the dominant reg, everything ok
                                adj = 1

                            End If
                            If .RegimeObj(regnr).UberRegime > -1 Then
                                If .MapObj(coord.map).HexObj(coord.x, coord.y).Regime = .RegimeObj(regnr).UberRegime Then
                                    adj = 1
                                End If
                            End If
                        End If
                    Next i
                    If adj = 0 Then
                        stayshostile = 0
                    End If
                End If 'checking for adjacent reg
                If stayshostile = 1 Then
                    ' A location matters only while the hex belongs to someone else. With
                    ' RuleVar(901) below 1, the location loses its HQ and production slots 0 to 3
                    ' are cleared; otherwise any location blocks the capture. The reset happens
                    ' even when the hex then goes to its original owner or an uber regime.
                    If .MapObj(map).HexObj(x, y).Location > -1 Then
                        If .MapObj(map).HexObj(x, y).Regime <> regnr Then
                            If .RuleVar(901) < 1 Then
                                .LocObj(.MapObj(map).HexObj(x, y).Location).HQ = -1
                                For ni = 0 To 3
                                    .LocObj(.MapObj(map).HexObj(x, y).Location).Production(ni) = -1
                                    .LocObj(.MapObj(map).HexObj(x, y).Location).ProdPercent(ni) = 0
                                    .LocObj(.MapObj(map).HexObj(x, y).Location).ProdPointRemainder(ni) = 0
                                Next ni
                            Else
                                stayshostile = 0 'no conquest of any regimes city allowed base rules
                            End If
                        End If
                    End If
                End If

            End If 'hostile test


            If stayshostile = 1 Then
                ' With RuleVar(840) = 1, a hex whose original owner is regnr or an ally reverts to
                ' that owner instead of passing to the capturer. In each branch, the outgoing
                ' regime's LastReg entry is set to the new owner before Regime is overwritten.
                ' That step is skipped for an unowned hex, since -1 is not a valid index.
                If .RuleVar(840) = 1 And .MapObj(map).HexObj(x, y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(regnr, .MapObj(map).HexObj(x, y).OrigOwner, False) Then ' originally an allied hex
                    If .MapObj(map).HexObj(x, y).Regime > -1 Then .MapObj(map).HexObj(x, y).LastReg(.MapObj(map).HexObj(x, y).Regime) = .MapObj(map).HexObj(x, y).OrigOwner

                    .MapObj(map).HexObj(x, y).Regime = .MapObj(map).HexObj(x, y).OrigOwner
                Else
                    ' A regime with an uber regime captures on that regime's behalf; only a regime
                    ' without one takes the hex itself.
                    If .RegimeObj(regnr).UberRegime > -1 Then
                        If .MapObj(map).HexObj(x, y).Regime > -1 Then .MapObj(map).HexObj(x, y).LastReg(.MapObj(map).HexObj(x, y).Regime) = .RegimeObj(regnr).UberRegime
                        .MapObj(map).HexObj(x, y).Regime = .RegimeObj(regnr).UberRegime
                    Else
                        If .MapObj(map).HexObj(x, y).Regime > -1 Then .MapObj(map).HexObj(x, y).LastReg(.MapObj(map).HexObj(x, y).Regime) = regnr
                        .MapObj(map).HexObj(x, y).Regime = regnr
                    End If
                End If

                ' regnr's view of the hex is refreshed to the new state, including a new owner
                ' that may be the original owner or the uber regime rather than regnr.
                .MapObj(map).HexObj(x, y).SeeNow(regnr) = 1
                .MapObj(map).HexObj(x, y).LastLT(regnr) = .MapObj(map).HexObj(x, y).LandscapeType
                .MapObj(map).HexObj(x, y).LastSpr(regnr) = .MapObj(map).HexObj(x, y).SpriteNr
                .MapObj(map).HexObj(x, y).LastReg(regnr) = .MapObj(map).HexObj(x, y).Regime
                ' The history step goes to every other observing regime; HistoryAddHex skips
                ' curreg, which here is regnr.
                HistoryAddHex(x, y, map, regnr, 1, 1)
            End If 'stays hostile
        End With
    End Sub


    ''' <summary>
    ''' Appends one HistoryStepClass entry to each qualifying regime's HistoryStep array, growing it
    ''' by one with ReDim Preserve and advancing HistoryStepCounter, so the last index holds the
    ''' newest step. A regime qualifies when it is not curreg and is neither AI nor asleep. It must
    ''' also have recon points on the hex, have fog of war off, or pass IsAlliedOrSelf with curreg.
    ''' When attacktype is above -1, neighbour must be supplied, because its data is read then.
    ''' </summary>
    Sub HistoryAddHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal curreg As Integer, Optional ByVal histyp As Integer = -1, Optional ByVal hisdata As Integer = -1, Optional ByVal hisdata2 As Integer = -1, Optional ByVal neighbour As Neighbours = Nothing, Optional ByVal attacktype As Integer = -1, Optional ByVal infostring As String = "", Optional ByVal overruleownership As Integer = -1)
        Dim i As Integer
        Dim ni As Integer
        With game.data
            For i = 0 To .RegimeCounter
                If i <> curreg Then
                    ' AI and sleeping regimes get no steps; the empty Then branch is the skip.
                    If .RegimeObj(i).AI = True Or .RegimeObj(i).Sleep = True Then
                    Else
                        If .MapObj(map).HexObj(x, y).ReconPts(i) > 0 Or .FOWOn = False Or game.HandyFunctionsObj.IsAlliedOrSelf(i, curreg, True) Then
                            Dim dothis As Integer = 1
                            ' For histyp 2, hisdata2 is a unit index. With hisdata 0, the step is
                            ' dropped for a regime that cannot see that unit. The infostring is
                            ' blanked when the unit is unseen or GetReconMinusHide returns an x
                            ' below 2.
                            If histyp = 2 Then
                                If hisdata = 0 Then
                                    If CanWeSeeUnit(hisdata2, i) < 1 Then
                                        dothis = 0 'if move prevent it.
                                    End If
                                End If
                                If hisdata2 > -1 Then
                                    If CanWeSeeUnit(hisdata2, i) < 1 Then
                                        infostring = ""
                                    End If
                                    Dim coord As Coordinate = game.HandyFunctionsObj.GetReconMinusHide(hisdata2, i)
                                    If coord.x < 2 Then
                                        infostring = ""
                                    End If
                                End If
                            End If

                            If dothis = 1 Then
                                .RegimeObj(i).HistoryStepCounter += 1
                                ReDim Preserve .RegimeObj(i).HistoryStep(.RegimeObj(i).HistoryStepCounter)
                                .RegimeObj(i).HistoryStep(.RegimeObj(i).HistoryStepCounter) = New HistoryStepClass(0)
                                With .RegimeObj(i).HistoryStep(.RegimeObj(i).HistoryStepCounter)
                                    .X = x
                                    .Y = y
                                    .Map = map
                                    .InfoString = infostring
                                    .Regime = curreg
                                    ' This ownership value is provisional: the block after Force
                                    ' is computed replaces it.
                                    If overruleownership > -1 Then 'for only in hist attack
                                        .Ownership = overruleownership
                                    Else
                                        .Ownership = game.data.MapObj(map).HexObj(x, y).Regime
                                    End If
                                    ' Force, Depth, His and SFType are computed for viewer i, so
                                    ' each regime's step holds only what that regime can see.
                                    .Force = game.HandyFunctionsObj.GetForceForHex(x, y, map, i)
                                    .Depth = game.HandyFunctionsObj.GetDepthForHex(x, y, map, i)
                                    .His = game.HandyFunctionsObj.GetHistoricalForHex(x, y, map, i)
                                    ' An explicit overruleownership wins. Otherwise an unowned
                                    ' hex, or one with a visible force above -1, takes the regime
                                    ' of the first unit in the hex list, and any other hex keeps
                                    ' its owner. A Force of -9999 (all visible units suppressed)
                                    ' or -1 (nothing visible) therefore keeps the hex owner.
                                    If overruleownership > -1 Then 'for only in hist attack
                                        .Ownership = overruleownership
                                    ElseIf game.data.MapObj(map).HexObj(x, y).Regime = -1 Then
                                        .Ownership = game.HandyFunctionsObj.GetRegimeForForceForHex(x, y, map)
                                    Else
                                        If .Force > -1 Then
                                            .Ownership = game.HandyFunctionsObj.GetRegimeForForceForHex(x, y, map)
                                        Else
                                            .Ownership = game.data.MapObj(map).HexObj(x, y).Regime
                                        End If
                                    End If
                                    .SFType = game.HandyFunctionsObj.GetDominantSfTypeForHex(x, y, map, i)
                                    .StepNr = game.data.StepNr
                                    ' Entries 0 to 5 of neighbour.data are copied together with
                                    ' the attack type whenever an attack type is given.
                                    If attacktype > -1 Then
                                        For ni = 0 To 5
                                            .AttackDirection(ni) = neighbour.data(ni)
                                        Next
                                        .AttackOtherType = attacktype
                                    End If
                                    ' Combat steps (histyp 4) copy the loss table staged in
                                    ' game.EditObj's His fields. LossCounter is the last index, so
                                    ' -1 means no loss rows and the arrays stay unallocated. Every
                                    ' other type stores LossCounter -1.
                                    If histyp = 4 Then
                                        .LossCounter = game.EditObj.HisLossCounter
                                        .InfoString = infostring
                                        If .LossCounter > -1 Then
                                            ReDim .LossAttacker(.LossCounter)
                                            ReDim .LossSFType(.LossCounter)
                                            ReDim .LossDEAD(.LossCounter)
                                            ReDim .LossOK(.LossCounter)
                                            .LossRegimeWin = game.EditObj.HisRegimeWon
                                            .LossAttReg = game.EditObj.HisLossAttReg
                                            .LossDefReg = game.EditObj.HisLossDefReg
                                            For ni = 0 To .LossCounter
                                                .LossAttacker(ni) = game.EditObj.HisLossAttacker(ni)
                                                .LossDEAD(ni) = game.EditObj.HisLossDEAD(ni)
                                                .LossOK(ni) = game.EditObj.HisLossOK(ni)
                                                .LossSFType(ni) = game.EditObj.HisLossSFType(ni)
                                            Next ni
                                        End If
                                    Else
                                        .LossCounter = -1
                                    End If


                                End With 'history.histstep
                            End If
                        End If
                    End If
                End If
            Next i
        End With
    End Sub

    ''' <summary>
    ''' Resets regnr's history and per-turn tallies. regnr has no declared type, so it arrives as
    ''' Object and is used as an index. Steps are emptied (counter -1, a one-slot array), then every
    ''' hex on every map gets a baseline in the HistoryOwner, Force, SFType, His and Depth grids
    ''' from what regnr sees now.
    ''' </summary>
    Public Sub ClearHistory(ByVal regnr)
        With game.data
            If .RegimeObj(regnr).HistoryStepCounter > -1 Then
                .RegimeObj(regnr).HistoryStepCounter = -1
                ReDim .RegimeObj(regnr).HistoryStep(0)
            End If
            Dim y As Integer
            Dim x As Integer
            Dim i As Integer
            For i = 0 To .MapCounter
                For x = 0 To .MapObj(i).MapWidth
                    For y = 0 To .MapObj(i).MapHeight
                        ' A seen hex records the same data HistoryAddHex stores: the owner comes
                        ' from the first unit when the hex is unowned, and a force above -1
                        ' replaces the owner with the first unit's regime and stores the dominant
                        ' SF type. Without such a force, SF type is -1. Depth is then -1 for an
                        ' empty hex, 0 when every unit is hidden, or the visible count when every
                        ' visible unit is suppressed.
                        If .MapObj(i).HexObj(x, y).SeeNow(regnr) = 1 Then
                            If .MapObj(i).HexObj(x, y).Regime = -1 Then
                                .RegimeObj(regnr).HistoryOwner(i).Value(x, y) = GetRegimeForForceForHex(x, y, i)
                            Else
                                .RegimeObj(regnr).HistoryOwner(i).Value(x, y) = .MapObj(i).HexObj(x, y).Regime
                            End If
                            .RegimeObj(regnr).HistoryForce(i).Value(x, y) = game.HandyFunctionsObj.GetForceForHex(x, y, i, regnr)
                            If .RegimeObj(regnr).HistoryForce(i).Value(x, y) > -1 Then
                                .RegimeObj(regnr).HistoryOwner(i).Value(x, y) = game.HandyFunctionsObj.GetRegimeForForceForHex(x, y, i)
                                .RegimeObj(regnr).HistorySFType(i).Value(x, y) = game.HandyFunctionsObj.GetDominantSfTypeForHex(x, y, i, regnr)
                                .RegimeObj(regnr).HistoryHis(i).Value(x, y) = game.HandyFunctionsObj.GetHistoricalForHex(x, y, i, regnr)
                                .RegimeObj(regnr).HistoryDepth(i).Value(x, y) = game.HandyFunctionsObj.GetDepthForHex(x, y, i, regnr)
                            Else
                                .RegimeObj(regnr).HistoryHis(i).Value(x, y) = game.HandyFunctionsObj.GetHistoricalForHex(x, y, i, regnr)
                                .RegimeObj(regnr).HistoryDepth(i).Value(x, y) = game.HandyFunctionsObj.GetDepthForHex(x, y, i, regnr)
                                .RegimeObj(regnr).HistorySFType(i).Value(x, y) = -1
                            End If


                        Else
                            ' With shroud on, an unseen hex stores owner -2, kept apart from -1
                            ' for unowned. With shroud off, the real owner is kept but unit data
                            ' is blanked.
                            If .ShrowdOn = True Then
                                .RegimeObj(regnr).HistoryOwner(i).Value(x, y) = -2
                                .RegimeObj(regnr).HistoryForce(i).Value(x, y) = -1
                                .RegimeObj(regnr).HistorySFType(i).Value(x, y) = -1
                                .RegimeObj(regnr).HistoryHis(i).Value(x, y) = -1
                                .RegimeObj(regnr).HistoryDepth(i).Value(x, y) = 0
                            Else
                                .RegimeObj(regnr).HistoryOwner(i).Value(x, y) = .MapObj(i).HexObj(x, y).Regime
                                .RegimeObj(regnr).HistoryForce(i).Value(x, y) = -1
                                .RegimeObj(regnr).HistorySFType(i).Value(x, y) = -1
                                .RegimeObj(regnr).HistoryHis(i).Value(x, y) = -1
                                .RegimeObj(regnr).HistoryDepth(i).Value(x, y) = 0
                            End If
                        End If
                        ' Per-hex supply and power point tallies for regnr are zeroed on every
                        ' hex, seen or not.
                        .MapObj(i).HexObj(x, y).SupplyKilled(regnr) = 0
                        .MapObj(i).HexObj(x, y).PowerPointsKilled(regnr) = 0
                        .MapObj(i).HexObj(x, y).SupplyLost(regnr) = 0
                        .MapObj(i).HexObj(x, y).PowerPointsLost(regnr) = 0
                    Next y
                Next x
            Next i
            ' SASKilled is replaced by a fresh zeroed array with one entry per SF type.
            ReDim .RegimeObj(regnr).SASKilled(.SFTypeCounter)
            ' ReDim Preserve can only change the last dimension of a multidimensional array. If
            ' the SF type count has changed, it throws, and the Catch allocates new arrays,
            ' dropping earlier per-round data. The second dimension runs to Round + 1.
            Try
                ReDim Preserve .RegimeObj(regnr).SLoss(.SFTypeCounter, .Round + 1)
                ReDim Preserve .RegimeObj(regnr).SKills(.SFTypeCounter, .Round + 1)
                ReDim Preserve .RegimeObj(regnr).SPresent(.SFTypeCounter, .Round + 1)
            Catch
                ReDim .RegimeObj(regnr).SLoss(.SFTypeCounter, .Round + 1)
                ReDim .RegimeObj(regnr).SKills(.SFTypeCounter, .Round + 1)
                ReDim .RegimeObj(regnr).SPresent(.SFTypeCounter, .Round + 1)
            End Try
            ' Only column 0 of each per-type round table is zeroed; other columns keep whatever
            ' survived the resize.
            For i = 0 To .SFTypeCounter
                .RegimeObj(regnr).SASKilled(i) = 0
                .RegimeObj(regnr).SLoss(i, 0) = 0
                .RegimeObj(regnr).SKills(i, 0) = 0
                .RegimeObj(regnr).SPresent(i, 0) = 0
            Next i
            .RegimeObj(regnr).SASSupplyKilled = 0
            ' Message arrays are reset only when at least one message exists.
            If .RegimeObj(regnr).MessCounter > -1 Then
                .RegimeObj(regnr).MessCounter = -1
                ReDim .RegimeObj(regnr).MessString(0)
                ReDim .RegimeObj(regnr).MessFrontPic(0)
                ReDim .RegimeObj(regnr).MessBackPic(0)
                ReDim Preserve .RegimeObj(regnr).MessWav(0)
            End If


            ' These resets use the regime whose turn it is (.Turn), not regnr, and touch only
            ' units placed on a map (X above -1). Supply counters are left alone when the turn
            ' regime has an uber regime.
            For i = 0 To .UnitCounter
                If .UnitObj(i).Regime = .Turn And .Turn > -1 And .UnitObj(i).X > -1 Then
                    .UnitObj(i).FreeCombatX = -1
                    .UnitObj(i).FreeCombatY = -1
                    .UnitObj(i).FreeCombatMap = -1
                    .UnitObj(i).FuelUsedAtt = 0
                    .UnitObj(i).FuelUsedDef = 0
                    .UnitObj(i).FuelUsedMove = 0
                    If .RegimeObj(.Turn).UberRegime = -1 Then
                        .UnitObj(i).SupplyIn = 0
                        .UnitObj(i).SupplyOut = 0
                        .UnitObj(i).SupplyReq = 0
                        .UnitObj(i).SupplyLost = 0
                    End If
                End If

            Next i
            ' Cached landscape bitmaps are dropped, and the historical units' temporary attack,
            ' defend and stance values go back to -1.
            For i = 0 To .LandscapeTypeCounter
                .LandscapeTypeObj(i).TempHexBitmap = Nothing
            Next i
            For i = 0 To .HistoricalUnitCounter
                .HistoricalUnitObj(i).TempAttack = -1
                .HistoricalUnitObj(i).TempDefend = -1
                .HistoricalUnitObj(i).TempStance = -1
            Next i
        End With
    End Sub

    ''' <summary>
    ''' Returns True at the first subformation whose type has positive fuel for attack, defensive
    ''' attack or movement. A unit whose SFCount is -1 has no subformations to check, so it returns
    ''' False.
    ''' </summary>
    Function DoesUnitUseFuel(ByVal id As Integer) As Boolean
        Dim sfid As Integer
        Dim sftyp As Integer
        With game.data
            For sfid = 0 To .UnitObj(id).SFCount
                sftyp = .SFObj(.UnitObj(id).SFList(sfid)).Type
                If .SFTypeObj(sftyp).FuelForAttack > 0 Then
                    Return True
                End If
                If .SFTypeObj(sftyp).FuelForAttackDef > 0 Then
                    Return True
                End If
                If .SFTypeObj(sftyp).FuelForMove > 0 Then
                    Return True
                End If

            Next
        End With
        Return False
    End Function
    ''' <summary>
    ''' Linear search for the index of the historical unit with the given ID: the first match wins,
    ''' and -1 means none.
    ''' </summary>
    Function GetHistoricalUnitByID(ByVal id As Integer) As Integer
        Dim i As Integer
        With game.data
            For i = 0 To .HistoricalUnitCounter
                If .HistoricalUnitObj(i).ID = id Then
                    Return i
                End If
            Next
        End With
        Return -1
    End Function

    ''' <summary>
    ''' Same linear lookup for string lists by ID: the first match wins, and -1 means none.
    ''' </summary>
    Public Function GetStringListByID(ByVal id As Integer) As Integer
        Dim i As Integer
        With game.data
            For i = 0 To .StringListCounter
                If .StringListObj(i).ID = id Then
                    Return i
                End If
            Next i
        End With
        Return -1
    End Function


    ''' <summary>
    ''' Sums GetPower over the units regnr can see. Returns -1 when the hex is empty or no unit is
    ''' visible. force goes from -1 to 0 at the first visible unit, so a visible zero-power stack
    ''' returns 0.
    ''' </summary>
    Public Function GetForceForHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Integer
        'get the total strenght in attack points
        With game.data
            Dim force As Integer = -1
            If .MapObj(map).HexObj(x, y).UnitCounter < 0 Then Return -1
            Dim i As Integer
            Dim unitid As Integer
            Dim help As Integer
            Dim anysuppression As Integer
            For i = 0 To .MapObj(map).HexObj(x, y).UnitCounter
                unitid = .MapObj(map).HexObj(x, y).UnitList(i)
                If game.HandyFunctionsObj.CanWeSeeUnit(unitid, regnr) > 0 Then
                    If force = -1 Then force = 0
                    help = game.HandyFunctionsObj.GetPower(unitid, regnr, True, False, True, -1, False, False)
                    If help < 0 Then
                        anysuppression += 1
                    End If
                    force += help
                End If
            Next
            ' A negative total can only come from some negative power, so every negative sum
            ' becomes -9999. For example, powers 5 and -2 give 3, while -1 and -1 give -9999. The
            ' history code treats -9999 like no force, since it is not above -1.
            If anysuppression > 0 And force < 0 Then
                force = -9999 'everything is suppressed
            End If
            Return force
        End With

    End Function


    ''' <summary>
    ''' Scans in UnitList order and returns the Historical index of the first visible unit that has
    ''' one. Returns -1 when the hex is empty, nothing is visible, or no visible unit has one.
    ''' </summary>
    Public Function GetHistoricalForHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Integer
        'get the historical unit of the first visible unit that has one
        With game.data
            If .MapObj(map).HexObj(x, y).UnitCounter < 0 Then Return -1
            Dim i As Integer
            Dim unitid As Integer
            For i = 0 To .MapObj(map).HexObj(x, y).UnitCounter
                unitid = .MapObj(map).HexObj(x, y).UnitList(i)
                If game.HandyFunctionsObj.CanWeSeeUnit(unitid, regnr) > 0 Then
                    If .UnitObj(unitid).Historical > -1 Then
                        Return .UnitObj(unitid).Historical
                    End If
                End If
            Next
            Return -1
        End With
    End Function

    ''' <summary>
    ''' Returns -1 for a hex with no units but 0 for one whose units are all hidden from regnr, so
    ''' callers can tell the two apart.
    ''' </summary>
    Public Function GetDepthForHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Integer
        'count the visible units in the hex
        With game.data
            Dim hist As Integer = 0
            If .MapObj(map).HexObj(x, y).UnitCounter < 0 Then Return -1
            Dim i As Integer
            Dim unitid As Integer
            For i = 0 To .MapObj(map).HexObj(x, y).UnitCounter
                unitid = .MapObj(map).HexObj(x, y).UnitList(i)
                If game.HandyFunctionsObj.CanWeSeeUnit(unitid, regnr) > 0 Then
                    hist += 1
                End If
            Next
            Return hist
        End With
    End Function


    ''' <summary>
    ''' Visibility is ignored: the first unit in the hex list decides, even if the viewing regime
    ''' cannot see it. Returns -1 when the hex has no units.
    ''' </summary>
    Public Function GetRegimeForForceForHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        'get the regime of the first unit in the hex
        With game.data
            If .MapObj(map).HexObj(x, y).UnitCounter < 0 Then Return -1 'not on that hex
            Dim firstunit As Integer = .MapObj(map).HexObj(x, y).UnitList(0)
            Return .UnitObj(firstunit).Regime
        End With
    End Function

End Class
