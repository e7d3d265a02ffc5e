' Prepares per-turn AI area data and divides map areas into groups for turn-by-turn processing.
' The strategy setup decides the Attacker and Meeting flags, caches each area's owner in AreaOwner
' and records per-area TempPowerAbove values. The initial grouping reads AreaOwner, so it must run
' after that setup. It builds AreaGroup either from a predefined area code or dynamically around
' own areas that touch hostile ones. Merging then folds groups together through their borders. The
' extra-VP step reads Attacker, CurrentAreaGroup and AreaGroupRound to pull the current group
' toward hostile VP areas, carrying values between rounds in OldExtraVP.
Partial Public Class NewAIClass

    'Used when processing areagroup turn by turn


    Public Sub SetFindBestStrategyStuff(ByVal tlog As Boolean)
        If tlog = True Then
            AddLog("")
            AddLog("SET FIND BEST STRATEGY STUFF")
        End If
        Meeting = False
        'Attacker, deffender or stalemate?
        If GetRegime(GetLargestArmy) = GetGameDataTurn() Then Attacker = True Else Attacker = False
        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 1 Then Attacker = True 'Offensive 
        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 2 Then Attacker = False 'Defensive
        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 3 Then
            Attacker = True
            Meeting = True
        End If
        If tlog = True Then
            AddLog("Attacker = " & Attacker.ToString & ", Meeting = " & Meeting.ToString)
        End If

        ' Each area's owner is the regime of the hex at its center, and index 0 keeps its default.
        ' The grouping and VP code below compare these owners with the current turn's regime.
        ReDim AreaOwner(AreaCount)
        For i As Integer = 1 To AreaCount
            AreaOwner(i) = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime
        Next
        ' Both arrays are cleared and resized to GroupCounter before the troops-place preparation
        ' runs.
        ReDim CorpsStrategic(GroupCounter)
        ReDim CorpsPowerLeft(GroupCounter)
        GetStrategyScore_Prepare_TroopsPlace()

        ' Every index, 0 included, starts in group 1, which puts the whole map in one group until
        ' SetInitialAreaGroups rebuilds the array.
        ReDim AreaGroup(AreaCount)
        For i As Integer = 0 To AreaCount
            AreaGroup(i) = 1
        Next
        TempTotVP = GetTotalVPonMap(False)
        TempCurVP = GetStartVPonMap(False)
        If tlog = True Then
            AddLog("TempTotalVP = " & TempTotVP.ToString & " , TempStartVP= " & TempCurVP.ToString)
        End If

        'Record a start power count
        TempPowerAbove = New SimpleList()
        ' Only one entry is kept per area: the first hex found in x-then-y order with a positive
        ' TempPowerAbove supplies its TempPowerAbove and TempPowerMulti. tmpcheck marks areas
        ' already recorded, and hexes whose narrow area id is 0 are skipped.
        Dim tmpid As Integer
        Dim tmpcheck() As Integer
        ReDim tmpcheck(AreaCount)
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).TempPowerAbove > 0 Then
                    tmpid = AreaMatrixNarrow(x, y)
                    If tmpid > 0 Then
                        If tmpcheck(tmpid) = 0 Then
                            tmpcheck(tmpid) = 1
                            TempPowerAbove.Add(tmpid, 1, game.Data.MapObj(0).HexObj(x, y).TempPowerAbove, game.Data.MapObj(0).HexObj(x, y).TempPowerMulti, 0, 0, 0, True)
                        End If
                    End If
                End If

            Next
        Next

    End Sub

    Public Sub SetInitialAreaGroups(ByVal tlog As Boolean)
        ' ReDim sets every entry to 0, meaning unassigned, and that is the value the dynamic
        ' search tests for.
        ReDim AreaGroup(AreaCount) 'which group does this area belong to
        Dim tmpDoneArray() As Integer
        ReDim tmpDoneArray(AreaCount)
        AreaGroupRound = 0
        CurrentAreaGroup = 0
        AreaGroupCount = 0
        If tlog = True Then
            AddLog("")
            AddLog("INITIAL AREAGROUPS SETTING : ")
        End If
        ' The rule variable selects which AreaCode slot of the center hex holds the group number.
        ' Areas whose code is 0 or less stay in group 0. AreaGroupCount becomes the highest code
        ' seen, so unused numbers below it still count as groups.
        If game.Data.RuleVar(267) > 0 Then 'Predefined areagroups are used
            If tlog = True Then
                AddLog("Predefined areagroups are used (rulevar 267)")
            End If
            For i As Integer = 1 To AreaCount
                If game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).AreaCode(CInt(game.Data.RuleVar(267))) > 0 Then
                    If game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).AreaCode(CInt(game.Data.RuleVar(267))) > AreaGroupCount Then
                        AreaGroupCount = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).AreaCode(CInt(game.Data.RuleVar(267)))
                    End If
                    AreaGroup(i) = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).AreaCode(CInt(game.Data.RuleVar(267)))
                Else
                    AreaGroup(i) = 0
                End If
            Next i
        End If
        If game.Data.RuleVar(267) < 1 Then 'dynamicly created areagroups
            If tlog = True Then
                AddLog("Dynamic areagroups are used. Created on the fly.")
            End If

            'this is where group defining is done for the first time
            Dim lastbatch As Integer = 4 'maximum search distance in steps

            Dim areagroupcounter As Integer = 0
            Dim NewAreasFound As Integer = 1

            ' Each pass seeds at most one new group: the lowest-index own, ungrouped area that is
            ' one step from a hostile, ungrouped area, with both areas taking the next group
            ' number. Passes repeat until no such pair remains.
            While NewAreasFound = 1
                NewAreasFound = 0
                Dim g As Integer = 0
                Dim maxpointer As New SimpleList
                Dim sourcearea As Integer

                For i As Integer = 1 To AreaCount 'for every area
                    If GetRegime(AreaOwner(i)) = GetGameDataTurn And AreaGroup(i) = 0 Then 'not already in areagroup
                        For j As Integer = 1 To AreaCount 'find all neighbour areas
                            If GetAreaNarrowBorderSteps(i, j, 1) = 1 Then
                                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(j)) And AreaGroup(j) = 0 Then
                                    maxpointer.Add(i, 0, 0, 0, 0, 0, 0, True)
                                    maxpointer.Add(j, 0, 0, 0, 0, 0, 0, True)
                                    NewAreasFound = 1
                                    areagroupcounter += 1
                                    AreaGroupCount = areagroupcounter
                                    AreaGroup(i) = areagroupcounter
                                    AreaGroup(j) = areagroupcounter

                                    ' Only the first hostile neighbour is taken, so every seed
                                    ' starts with exactly two areas.
                                    Exit For
                                End If
                            End If
                        Next
                        If NewAreasFound = 1 Then
                            g = 1
                            sourcearea = i
                            Exit For
                        End If 'no more neighbouring enemy areas found
                    End If
                Next

                If NewAreasFound = 1 Then
                    Dim s As Integer = 1
                    ' The group grows in rings. s starts at 2 and rises by one each pass. An
                    ' ungrouped area joins only if it lies within s steps of the seed area and of
                    ' every member already listed, which keeps groups compact. Growth stops after
                    ' a pass that adds nothing or once s exceeds lastbatch (4). Example: an area 3
                    ' steps from the seed but 5 from the other seed member is never added.
                    While g = 1
                        'Continue search as long as new areas are found close by
                        g = 0
                        s += 1
                        If s <= lastbatch Then
                            For i As Integer = 1 To AreaCount
                                If AreaGroup(i) = 0 Then
                                    'find all areas within s steps of sourcearea
                                    If maxpointer.FindNr(i, -1, -1, -1, -1, -1) = -1 Then
                                        If GetAreaNarrowBorderSteps(sourcearea, i, s) <= s Then
                                            'horray found a match for inclusion
                                            'but first check distance from all other areas included
                                            Dim Incl As Integer = 1
                                            ' Counter is the highest used index, so k covers every
                                            ' member, including areas added earlier in this same
                                            ' scan.
                                            For k As Integer = 0 To maxpointer.Counter
                                                If GetAreaNarrowBorderSteps(i, maxpointer.Id(k), s) > s Then
                                                    Incl = 0
                                                End If
                                            Next
                                            If Incl = 1 Then 'include this area in areagroup
                                                g = 1
                                                maxpointer.Add(i, 0, 0, 0, 0, 0, 0, True)
                                                AreaGroup(i) = areagroupcounter
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End While
                End If

            End While

            ' If no own area borders a hostile one, nothing was seeded and every area falls back
            ' to group 1. The two attachment passes below then find no unassigned area.
            If AreaGroupCount = 0 Then
                For i As Integer = 1 To AreaCount
                    AreaGroup(i) = 1
                    AreaGroupCount = 1
                Next
            End If
            'Now find all neutral areas that might be part of the areagroup
            ReDim tmpDoneArray(AreaCount)
            ' Non-own areas that are still unassigned join the group of the nearest grouped area
            ' within 3 steps, using the step count as weight; this relies on Sort putting the
            ' smallest count at index 0. tmpDoneArray keeps areas assigned in this pass from
            ' acting as anchors, so a chain of neutrals cannot pull a group outward one area at a
            ' time. Areas with nothing within 3 steps remain in group 0.
            For i As Integer = 1 To AreaCount
                If GetRegime(AreaOwner(i)) <> GetGameDataTurn() Then
                    If AreaGroup(i) = 0 Then
                        Dim maxpointer As New SimpleList
                        For j As Integer = 1 To AreaCount
                            If AreaGroup(j) > 0 And tmpDoneArray(j) = 0 Then
                                If GetAreaNarrowBorderSteps(i, j, 3) <= 3 Then
                                    'potential areas added to maxpointer
                                    maxpointer.Add(j, GetAreaNarrowBorderSteps(i, j, 3), 0, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next
                        maxpointer.Sort()
                        If maxpointer.Counter > -1 Then
                            AreaGroup(i) = AreaGroup(maxpointer.Id(0))
                            tmpDoneArray(i) = 1
                        End If
                    End If
                End If
            Next i

            ' Own areas still unassigned attach to the nearest grouped area with no distance
            ' filter, using a search bound of 9. Because the done marks were cleared, neutrals
            ' assigned just above can now serve as anchors.
            ReDim tmpDoneArray(AreaCount)
            For i As Integer = 1 To AreaCount
                If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then
                    If AreaGroup(i) = 0 Then
                        Dim maxpointer As New SimpleList
                        For j As Integer = 1 To AreaCount
                            If AreaGroup(j) > 0 And tmpDoneArray(j) = 0 Then
                                maxpointer.Add(j, GetAreaNarrowBorderSteps(i, j, 9), 0, 0, 0, 0, 0, True)
                            End If
                        Next
                        maxpointer.Sort()
                        If maxpointer.Counter > -1 Then
                            AreaGroup(i) = AreaGroup(maxpointer.Id(0))
                            tmpDoneArray(i) = 1
                        End If
                    End If
                End If
            Next

        End If
        ' Group 0 is listed too, which shows the areas that stayed unassigned.
        If tlog = True Then
            For i As Integer = 0 To AreaGroupCount
                AddLog("")
                AddLog("AREAGROUP " & Str(i))
                For j As Integer = 1 To AreaCount
                    If AreaGroup(j) = i Then AddLog("-" & GetAreaName(j, True))
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks groups from 1 upward, and each group that has any bordering group absorbs the
    ''' neighbour with the strongest border. Each merge lowers AreaGroupCount by one, and the While
    ''' bound is re-read on every pass, so the walk shortens as groups merge.
    ''' </summary>
    Public Sub MergeAreaGroups()
        Dim i As Integer = 0
        While i < AreaGroupCount
            i += 1
            Dim areamerge As New SimpleList
            Dim tmpgroup As Integer
            Dim place As Integer

            For k As Integer = 1 To AreaGroupCount
                If i <> k Then

                    For j As Integer = 1 To AreaCount
                        If AreaGroup(j) = i Then
                            For m As Integer = 1 To AreaCount
                                If AreaGroup(m) = k Then
                                    ' Each pair of areas across the two groups adds 100 for a
                                    ' narrow border and 20 for a broad one. These drop to 10 and 2
                                    ' when the other group has a lower number, so higher-numbered
                                    ' neighbours are strongly preferred. Example: two narrow
                                    ' borders with group 5 give 200, while three narrow and one
                                    ' broad with group 1 give 32, so group 5 wins.
                                    If AreaNarrowBorder(j, m) > 0 Then
                                        place = areamerge.FindNr(k, -1, -1, -1, -1, -1)
                                        Dim strengt As Integer = 100
                                        If k < i Then
                                            strengt = 10
                                        End If
                                        If place = -1 Then
                                            areamerge.Add(k, strengt, 0, 0, 0, 0, 0, True)
                                        Else
                                            areamerge.Weight(place) += strengt
                                        End If
                                    End If
                                    If AreaBroadBorder(j, m) > 0 Then
                                        place = areamerge.FindNr(k, -1, -1, -1, -1, -1)
                                        Dim strengt As Integer = 20
                                        If k < i Then
                                            strengt = 2
                                        End If
                                        If place = -1 Then
                                            areamerge.Add(k, strengt, 0, 0, 0, 0, 0, True)
                                        Else
                                            areamerge.Weight(place) += strengt
                                        End If
                                    End If
                                End If
                            Next
                        End If

                    Next
                End If
            Next
            If areamerge.Counter > -1 Then
                areamerge.Sort()
                ' Id(Counter) is taken as the heaviest candidate, which relies on Sort ordering
                ' weights upward.
                tmpgroup = areamerge.Id(areamerge.Counter)
                'merge with areas
                For m As Integer = 1 To AreaCount
                    If AreaGroup(m) = tmpgroup Then
                        AreaGroup(m) = i
                    End If
                    'decrease all groups higher than merged
                    If AreaGroup(m) > tmpgroup Then

                        AreaGroup(m) -= 1
                    End If
                Next
                AreaGroupCount -= 1
            End If

        End While
        ' This log is written regardless of any logging flag, and WriteLog is called at the end.
        AddLog("AFTER MERGE - AREAGROUPS INFO : ")
        For k As Integer = 0 To AreaGroupCount
            AddLog("AREAGROUP " & Str(k))
            For j As Integer = 1 To AreaCount
                If AreaGroup(j) = k Then AddLog("-" & GetAreaName(j, True))
            Next
        Next
        WriteLog()

    End Sub

    ''' <summary>
    ''' Gives areas of CurrentAreaGroup extra VP that draws the group toward hostile VP areas
    ''' outside it. When Attacker is False every area gets 0 and OldExtraVP is left as it was.
    ''' </summary>
    Public Sub SetAreaExtraVP(ByVal tlog As Boolean)
        ReDim AreaExtraVP(AreaCount)

        Dim core(AreaCount) As SimpleList
        Dim Vp As Integer
        Dim NewAreasFound As Integer
        Dim tmpVP() As Integer
        Dim tmpSource(), tmpTarget() As Boolean
        Dim tmpNewLink() As Integer

        ReDim tmpVP(AreaCount)
        ReDim tmpSource(AreaCount)
        ReDim tmpTarget(AreaCount)
        ReDim tmpNewLink(AreaCount)


        If tlog = True Then
            AddLog("")
            AddLog("SET AREA EXTRA VP")
            AddLog("")
        End If
        ' Preserve keeps the per-area values carried over from earlier rounds while sizing the
        ' array to AreaCount.
        ReDim Preserve OldExtraVP(AreaCount)
        If Attacker = False Then
            For i As Integer = 1 To AreaCount
                AreaExtraVP(i) = 0
                core(i) = New SimpleList
            Next
        Else
            ' From the second round on, current-group areas restart at a third of their best
            ' earlier value, rounded by CInt: 10 becomes 3 and 5 becomes 2. All other areas start
            ' at 0.
            If AreaGroupRound > 1 Then
                For i As Integer = 1 To AreaCount
                    core(i) = New SimpleList
                    If AreaGroup(i) = CurrentAreaGroup Then
                        AreaExtraVP(i) = CInt(OldExtraVP(i) / 3)
                    Else
                        AreaExtraVP(i) = 0
                    End If
                Next
            Else
                For i As Integer = 1 To AreaCount
                    AreaExtraVP(i) = 0
                    core(i) = New SimpleList
                Next
            End If
            'Also set the Extra VP when attacking
            Dim coreid As Integer = 1
            For i As Integer = 1 To AreaCount
                Vp = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP
                ' An area's value is the VP of its center hex plus the regime's AI VP layer at
                ' that hex. Only hostile areas outside the current group with a positive total act
                ' as sources.
                Vp = Vp + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(AreaCenter(i).x, AreaCenter(i).y)
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = True And AreaGroup(i) <> CurrentAreaGroup And Vp > 0 Then
                    ' The search arrays are cleared for each source. tmpSource holds the frontier
                    ' and tmpTarget the visited areas.
                    ReDim tmpVP(AreaCount)
                    ReDim tmpSource(AreaCount)
                    ReDim tmpTarget(AreaCount)
                    coreid = 1
                    NewAreasFound = 0
                    tmpVP(i) = Vp
                    tmpSource(i) = True
                    tmpTarget(i) = True
                    ' A breadth-first search from the source ends once a frontier area touches the
                    ' current group, or after a pass that adds no new frontier area.
                    While coreid = 1 And NewAreasFound = 0
                        coreid = 0
                        For j As Integer = 1 To AreaCount
                            If tmpSource(j) = True Then

                                'first find number of areas in current group adjacent to area j
                                Dim tmpadjcount As Integer = 0
                                For m As Integer = 1 To AreaCount
                                    If AreaGroup(m) = CurrentAreaGroup Then
                                        If AreaNarrowBorder(j, m) > 0 Then
                                            tmpadjcount += 1
                                        End If
                                    End If
                                Next
                                If tmpadjcount > 0 Then
                                    ' The first frontier area by index that narrowly borders the
                                    ' current group splits the full source VP over the group areas
                                    ' it touches, floored and never below 1. Each group area keeps
                                    ' the larger of its current value and the share. Example: VP
                                    ' 10 touching 3 group areas gives each 3, and VP 2 touching 3
                                    ' gives each 1. The share does not shrink with distance from
                                    ' the source.
                                    Dim coreVP As Integer = System.Math.Max(CInt(Int(CDbl(Vp) / CDbl(tmpadjcount))), 1)
                                    For m As Integer = 1 To AreaCount
                                        If AreaGroup(m) = CurrentAreaGroup Then
                                            If AreaNarrowBorder(j, m) > 0 Then
                                                If coreVP > AreaExtraVP(m) Then
                                                    AreaExtraVP(m) = coreVP
                                                    tmpNewLink(m) = i 'stores what was the origin VP source for this area
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Setting NewAreasFound and leaving the For loop ends the
                                    ' whole search for this source, so other frontier areas at the
                                    ' same depth contribute nothing.
                                    NewAreasFound = 1
                                    Exit For
                                Else
                                    'link possible expansion routes to targets
                                    For m As Integer = 1 To AreaCount
                                        ' Expansion only enters unvisited areas whose hostility to
                                        ' the current turn matches area j's, so the path from a
                                        ' hostile source runs only through hostile areas. Areas
                                        ' with a higher index than j are handled later in the same
                                        ' pass.
                                        If tmpTarget(m) = False And tmpSource(m) = False Then
                                            If AreaNarrowBorder(j, m) > 0 Then
                                                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime) = game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(m).x, AreaCenter(m).y).Regime) Then
                                                    tmpSource(m) = True
                                                    coreid = 1
                                                End If

                                            End If
                                        End If
                                    Next
                                    tmpSource(j) = False
                                    tmpTarget(j) = True
                                End If
                            End If
                        Next
                    End While
                End If

            Next
            ' OldExtraVP keeps the highest value each area has reached, and the next round starts
            ' from a third of it.
            For i As Integer = 1 To AreaCount
                If AreaExtraVP(i) > OldExtraVP(i) Then OldExtraVP(i) = AreaExtraVP(i)
                If tlog = True Then
                    AddLog(GetAreaName(i, True) & " => ExtraVP= " & AreaExtraVP(i).ToString() & ", OldExtraVP = " & OldExtraVP(i).ToString())
                End If
            Next
        End If

    End Sub


End Class
