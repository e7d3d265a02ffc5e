' Keeps the AI side's units attached to headquarters and answers questions about its AI groups.
' InitUnitHQs and ChangingHQs rewrite each unit's HQ, relying on GetGroupHQ and GetRealGroupHQ to
' find a group's leading unit and on GetBestCapHQ for HQs left without a superior. Several steps
' call MakeMovePrediction2 from a unit's hex and then read game.EditObj.TempValue(0) at other
' units' hexes, so each read depends on the prediction that ran just before it. Group data comes
' from the class's GroupHis and GroupType arrays and the bound GroupCounter, while GetLargestArmy
' also sets the shared ATTACKERRATIO.
Option Strict Off
Option Explicit On

Partial Public Class NewAIClass

    ''' <summary>
    ''' For every AI group from 0 to GroupCounter, moves the group's own on-map, non-HQ units of the
    ''' AI regime under the group's HQ unit. When the unit GetGroupHQ picks is not an HQ, the units
    ''' are moved under that unit's superior instead, as returned by GetRealGroupHQ. Changes go
    ''' through game.ProcessingObj.SetUnitHq, whereas ChangingHQs writes the HQ field directly.
    ''' </summary>
    Public Sub InitUnitHQs()

        ' The flag is set to True here, so every reassignment below is written through AddLog.
        Dim debugging As Boolean = True


        If debugging Then AddLog("----------------------")
        If debugging Then AddLog("----------------------")
        If debugging Then AddLog("INITUNITHQ")

        Dim Counter1 As Integer
        Dim Counter2 As Integer
        Dim HQ As Integer
        Dim RealHQ As Integer
        Dim UnitGroup As Integer
        Dim CurrentPow As Integer
        Dim CheckPow As Integer
        For i = 0 To GroupCounter
            HQ = GetGroupHQ(i)
            RealHQ = GetRealGroupHQ(i)
            ' GetGroupHQ can fall back to an ordinary unit of the group, so a non-HQ result is
            ' cleared here and handled by the Else branch using RealHQ.
            If HQ > -1 Then
                If game.Data.UnitObj(HQ).IsHQ = False Then
                    HQ = -1
                End If
            End If
            If HQ > -1 Then
                If game.Data.UnitObj(HQ).IsHQ = True Then
                    For j = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(j).PreDef = -1 And GetRegime(game.Data.UnitObj(j).Regime) = GetGameDataTurn() Then
                            If game.Data.UnitObj(j).X > -1 And game.Data.UnitObj(j).IsHQ = False And game.Data.UnitObj(j).AIGroup = i Then
                                ' Units already under this HQ are skipped; a unit with no HQ
                                ' always passes this test.
                                If game.Data.UnitObj(j).HQ <> HQ Or game.Data.UnitObj(j).HQ = -1 Then
                                    CurrentPow = game.HandyFunctionsObj.Gethqpow(j, False)
                                    CheckPow = game.HandyFunctionsObj.Gethqpowifhqis(j, HQ, False)
                                    ' And binds tighter than Or, so this reads (CheckPow >=
                                    ' CurrentPow And CheckPow > 0) Or the unit has no HQ. Example:
                                    ' Gethqpow 40 and Gethqpowifhqis 50 moves the unit; 60 and 50,
                                    ' or 0 and 0, leave it in place unless its HQ was -1.
                                    If CheckPow >= CurrentPow And CheckPow > 0 Or game.Data.UnitObj(j).HQ = -1 Then
                                        game.ProcessingObj.SetUnitHq(j, HQ, False)
                                        If debugging Then AddLog("Set unit " & game.Data.UnitObj(j).Name & " to HQ " & game.Data.UnitObj(HQ).Name)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Else
                ' Here HQ is -1, and RealHQ is the superior of the non-HQ unit GetGroupHQ chose,
                ' or -1 when there is none. Units are attached to it without the power comparison
                ' used above.
                For j = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(j).PreDef = -1 And GetRegime(game.Data.UnitObj(j).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(j).X > -1 And game.Data.UnitObj(j).IsHQ = False And game.Data.UnitObj(j).AIGroup = i Then
                            If game.Data.UnitObj(j).HQ <> RealHQ Or game.Data.UnitObj(j).HQ = -1 Then
                                ' Without a real HQ nothing changes for the group, so its units
                                ' keep whatever HQ they had.
                                If RealHQ <> -1 Then
                                    game.ProcessingObj.SetUnitHq(j, RealHQ, False)
                                    If debugging Then AddLog("Set unit " & game.Data.UnitObj(j).Name & " to HQ " & game.Data.UnitObj(RealHQ).Name)
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Next
    End Sub

    ''' <summary>
    ''' Sums the absolute power points of whole AI groups that have at least one unit directly under
    ''' hq. Every member of such a group that belongs to game.Data.Turn counts, even one serving
    ''' under a different HQ, because membership comes from AIGroup. Returns 0 when no unit names hq
    ''' as its HQ.
    ''' </summary>
    Public Function GetPowerPointsUnderCommand(ByVal hq As Integer) As Integer
        Dim temp As Integer = 0
        Dim x, z, grp, pow As Integer
        Dim CheckedGroup() As Boolean
        ReDim CheckedGroup(GroupCounter)
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = hq Then
                grp = game.Data.UnitObj(i).AIGroup
                ' Groups of -1 or beyond GroupCounter are skipped, which also keeps the
                ' CheckedGroup index in range.
                If grp > -1 And grp <= GroupCounter Then
                    ' CheckedGroup makes each group count once: with three units of group 2 under
                    ' hq, the members of group 2 are summed a single time, not three.
                    If CheckedGroup(grp) = False Then
                        CheckedGroup(grp) = True
                        For x = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(x).Regime = game.Data.Turn And game.Data.UnitObj(x).AIGroup = grp Then
                                temp = temp + game.HandyFunctionsObj.GetPowerPtsAbsolute(x, False, True)
                            End If
                        Next
                    End If
                End If
            End If
        Next
        Return temp
    End Function

    ''' <summary>
    ''' Rebuilds HQ links for the AI regime in three passes. First, HQs of group types 7, 6 and 5
    ''' that are short of supply look for a nearer, better supplied HQ one group type above. Then,
    ''' from round 2 on, short-supplied non-HQ units of group type 5 or below look for the nearest
    ''' HQ of any type. Finally, units with no HQ, or whose HQ lies in another AI group, are
    ''' attached to an HQ of their own group or to the one most used nearby.
    ''' </summary>
    Public Sub ChangingHQs()
        Dim x, Candidate As Integer
        Dim BestHqDist, DesiredGroup As Integer
        Dim previous(game.Data.UnitCounter) As Integer
        ' The loop body runs for DesiredGroup 7, 6 and 5 in that order and stops once the value
        ' drops to 4, so higher group types are handled first.
        DesiredGroup = 7
        Do
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).IsHQ = True Then
                    If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 Then
                        If GroupType(game.Data.UnitObj(i).AIGroup) = DesiredGroup Then
                            ' Only HQs getting less supply than they require, or with no
                            ' requirement recorded at all, are considered for a new superior.
                            If game.Data.UnitObj(i).SupplyInReq > game.Data.UnitObj(i).SupplyIn Or game.Data.UnitObj(i).SupplyInReq = 0 Then
                                ' AIProgressNow is a progress counter that wraps back to 0 after
                                ' passing 100; none of the choices made here depend on it.
                                game.EditObj.AIProgressNow += 1
                                If game.EditObj.AIProgressNow > 100 Then
                                    game.EditObj.AIProgressNow = 0
                                End If

                                Dim SuperiorHQ As Integer = game.Data.UnitObj(i).HQ
                                If SuperiorHQ > -1 Then
                                    ' The prediction runs from this HQ's hex and leaves its
                                    ' results in game.EditObj.TempValue(0), which the lines below
                                    ' read at other units' hexes, with lower values counting as
                                    ' nearer.
                                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                    ' A superior beyond RuleVar(3) becomes -2 and one beyond
                                    ' RuleVar(52) becomes -1; both trigger the search below, but
                                    ' -2 also widens it. For example, with RuleVar(52) at 10 and
                                    ' RuleVar(3) at 20, a value of 15 gives -1, 25 gives -2, and 8
                                    ' keeps the current superior.
                                    If game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuperiorHQ).X, game.Data.UnitObj(SuperiorHQ).Y) > game.Data.RuleVar(3) Then
                                        SuperiorHQ = -2 : ElseIf game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuperiorHQ).X, game.Data.UnitObj(SuperiorHQ).Y) > game.Data.RuleVar(52) Then
                                        SuperiorHQ = -1
                                    End If
                                End If

                                ' SuperiorHQ is negative here when the unit had no superior or its
                                ' superior lay too far away.
                                If SuperiorHQ < 0 Then
                                    Candidate = -1
                                    BestHqDist = -1
                                    ' BestHqDist starts at 9999 so the first qualifying HQ always
                                    ' replaces it; if none qualifies, it stays 9999, which decides
                                    ' the test after the loop.
                                    BestHqDist = 9999
                                    For x = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(x).PreDef = -1 And game.Data.UnitObj(x).IsHQ = True Then
                                            If game.Data.UnitObj(x).Regime = game.Data.Turn And game.Data.UnitObj(x).X > -1 And game.Data.UnitObj(x).PreDef = -1 Then
                                                ' A candidate must be of the next group type up and
                                                ' receive more than half its required supply;
                                                ' SupplyInReq / 2 is a floating division, so 7 of 12
                                                ' passes while 6 of 12 does not.
                                                If game.Data.UnitObj(x).SupplyIn > game.Data.UnitObj(x).SupplyInReq / 2 And GroupType(game.Data.UnitObj(x).AIGroup) = DesiredGroup + 1 Then
                                                    ' And binds tighter than Or: a candidate within
                                                    ' RuleVar(51) always qualifies, and one within
                                                    ' RuleVar(3) qualifies only when the old superior
                                                    ' was beyond RuleVar(3).
                                                    If game.EditObj.TempValue(0).Value(game.Data.UnitObj(x).X, game.Data.UnitObj(x).Y) <= game.Data.RuleVar(51) Or SuperiorHQ = -2 And game.EditObj.TempValue(0).Value(game.Data.UnitObj(x).X, game.Data.UnitObj(x).Y) <= game.Data.RuleVar(3) Then
                                                        ' Strict less-than keeps the earliest unit index
                                                        ' when two candidates are equally near.
                                                        If game.EditObj.TempValue(0).Value(game.Data.UnitObj(x).X, game.Data.UnitObj(x).Y) < BestHqDist Then
                                                            Candidate = x
                                                            BestHqDist = game.EditObj.TempValue(0).Value(game.Data.UnitObj(x).X, game.Data.UnitObj(x).Y)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' The new link is written only when the nearest candidate lies
                                    ' below RuleVar(3). If no candidate was found, BestHqDist is
                                    ' still 9999, and the field is overwritten only if RuleVar(3)
                                    ' exceeds that.
                                    If BestHqDist < game.Data.RuleVar(3) Then game.Data.UnitObj(i).HQ = Candidate
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            DesiredGroup -= 1
        Loop Until DesiredGroup < 5


        For i = 0 To game.Data.UnitCounter
            ' This pass skips round 1 and only looks at non-HQ units. It repeats the relocation
            ' above but accepts any HQ of the regime, with no group type or supply condition on
            ' the candidate.
            If game.Data.Round > 1 And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).IsHQ = False Then
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 Then
                    ' Here the supply shortfall must be real, with no SupplyInReq = 0 case, and
                    ' the unit's group type must be 5 or lower.
                    If game.Data.UnitObj(i).SupplyInReq > game.Data.UnitObj(i).SupplyIn And GroupType(game.Data.UnitObj(i).AIGroup) <= 5 Then
                        Dim SuperiorHQ As Integer = game.Data.UnitObj(i).HQ
                        game.EditObj.AIProgressNow += 1
                        If game.EditObj.AIProgressNow > 100 Then
                            game.EditObj.AIProgressNow = 0
                        End If
                        If SuperiorHQ > -1 Then
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            If game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuperiorHQ).X, game.Data.UnitObj(SuperiorHQ).Y) > game.Data.RuleVar(3) Then
                                SuperiorHQ = -2 : ElseIf game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuperiorHQ).X, game.Data.UnitObj(SuperiorHQ).Y) > game.Data.RuleVar(52) Then
                                SuperiorHQ = -1
                            End If
                        End If

                        If SuperiorHQ < 0 Then
                            Candidate = -1
                            BestHqDist = -1
                            BestHqDist = 9999
                            For x = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(x).PreDef = -1 And game.Data.UnitObj(x).IsHQ = True Then
                                    If game.Data.UnitObj(x).Regime = game.Data.Turn And game.Data.UnitObj(x).X > -1 And game.Data.UnitObj(x).PreDef = -1 Then
                                        If game.EditObj.TempValue(0).Value(game.Data.UnitObj(x).X, game.Data.UnitObj(x).Y) <= game.Data.RuleVar(51) Or SuperiorHQ = -2 And game.EditObj.TempValue(0).Value(game.Data.UnitObj(x).X, game.Data.UnitObj(x).Y) <= game.Data.RuleVar(3) Then
                                            If game.EditObj.TempValue(0).Value(game.Data.UnitObj(x).X, game.Data.UnitObj(x).Y) < BestHqDist Then
                                                Candidate = x
                                                BestHqDist = game.EditObj.TempValue(0).Value(game.Data.UnitObj(x).X, game.Data.UnitObj(x).Y)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            If BestHqDist < game.Data.RuleVar(3) Then game.Data.UnitObj(i).HQ = Candidate
                        End If
                    End If
                End If
            End If
        Next

        ' The last pass covers every on-map unit of the regime. Units without an HQ are given one,
        ' and non-HQ units whose HQ sits in another AI group are pulled back to an HQ of their own
        ' group.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 Then
                    If game.Data.UnitObj(i).HQ = -1 Then
                        game.EditObj.AIProgressNow += 1
                        If game.EditObj.AIProgressNow > 100 Then
                            game.EditObj.AIProgressNow = 0
                        End If
                        ' An HQ with no superior is placed under the HQ that GetBestCapHQ returns
                        ' for the regime. It is never made its own superior, and a -1 result
                        ' leaves the field as it was.
                        If game.Data.UnitObj(i).IsHQ = True Then
                            Dim BestHQ As Integer
                            BestHQ = GetBestCapHQ(GetGameDataTurn)
                            If BestHQ <> i Then
                                game.Data.UnitObj(i).HQ = BestHQ
                            End If
                        Else
                            Dim UnitHQ As Integer
                            Dim RealHQ As Integer
                            UnitHQ = -1
                            ' The first choice is the first HQ unit of the same AI group and
                            ' regime, taken in unit order with no map or PreDef check.
                            For j = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(j).AIGroup = game.Data.UnitObj(i).AIGroup And game.Data.UnitObj(j).Regime = game.Data.Turn Then
                                    If game.Data.UnitObj(j).IsHQ = True Then
                                        UnitHQ = j : Exit For
                                    End If
                                End If
                            Next

                            ' NumCmd counts, per HQ unit index, how many units answer to that HQ,
                            ' while armycount and bestarmy track the most used one. Both fallbacks
                            ' below share it, but the second runs only when the first counted
                            ' nothing, so it starts from zero.
                            Dim NumCmd(game.Data.UnitCounter) As Integer
                            Dim armycount As Integer = 0
                            Dim bestarmy As Integer = -1
                            If UnitHQ = -1 Then
                                For j = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(j).PreDef = -1 Then
                                        If game.Data.UnitObj(j).AIGroup = game.Data.UnitObj(i).AIGroup And game.Data.UnitObj(j).Regime = game.Data.Turn Then
                                            If game.Data.UnitObj(j).HQ > -1 Then
                                                NumCmd(game.Data.UnitObj(j).HQ) += 1
                                                ' The leader changes only on a strictly higher
                                                ' count, so on a tie the HQ that reached the count
                                                ' first wins; for example, counts of 2 for HQ 5 and
                                                ' then 2 for HQ 9 leave bestarmy at 5.
                                                If NumCmd(game.Data.UnitObj(j).HQ) > armycount Then armycount = NumCmd(game.Data.UnitObj(j).HQ) : bestarmy = game.Data.UnitObj(j).HQ
                                            End If
                                        End If
                                    End If
                                Next
                                If bestarmy > -1 Then UnitHQ = bestarmy
                            End If

                            ' As a last resort, the unit takes the most common HQ among the
                            ' regime's units within RuleVar(51) of it, from any AI group; if none
                            ' is found, the unit keeps HQ -1.
                            If UnitHQ = -1 Then
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                For j = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).X > -1 Then
                                        If game.EditObj.TempValue(0).Value(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y) < game.Data.RuleVar(51) And game.Data.UnitObj(j).Regime = game.Data.Turn Then
                                            If game.Data.UnitObj(j).HQ > -1 Then
                                                NumCmd(game.Data.UnitObj(j).HQ) += 1
                                                If NumCmd(game.Data.UnitObj(j).HQ) > armycount Then armycount = NumCmd(game.Data.UnitObj(j).HQ) : bestarmy = game.Data.UnitObj(j).HQ
                                            End If
                                        End If
                                    End If
                                Next
                                If bestarmy > -1 Then UnitHQ = bestarmy
                            End If

                            If UnitHQ > -1 Then
                                game.Data.UnitObj(i).HQ = UnitHQ
                            End If
                        End If
                    Else
                        If game.Data.UnitObj(i).IsHQ = False Then
                            ' A unit whose HQ belongs to a different AI group is realigned, unless
                            ' it is on a temporary group (TempGroup other than -1), which
                            ' SetBackTempGroups later reverts.
                            If game.Data.UnitObj(game.Data.UnitObj(i).HQ).AIGroup <> game.Data.UnitObj(i).AIGroup Then
                                If game.Data.UnitObj(i).TempGroup = -1 Then


                                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                    Candidate = -1
                                    For j = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).X > -1 Then
                                            ' The first HQ of the same, positive AI group within
                                            ' RuleVar(51) is taken, not the nearest one; units of
                                            ' group 0 are never matched.
                                            If game.Data.UnitObj(j).AIGroup > 0 And game.Data.UnitObj(j).AIGroup = game.Data.UnitObj(i).AIGroup And game.Data.UnitObj(j).Regime = game.Data.Turn Then
                                                If game.EditObj.TempValue(0).Value(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y) < game.Data.RuleVar(51) Then
                                                    If game.Data.UnitObj(j).IsHQ = True Then Candidate = j : Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' The unit is never made its own HQ, and nothing is written if
                                    ' no candidate was in range.
                                    If Candidate > -1 And i <> Candidate And game.Data.UnitObj(i).HQ <> Candidate Then
                                        game.Data.UnitObj(i).HQ = Candidate
                                    End If
                                End If

                            End If 'if hq isn't correct
                        End If 'if unit is not a hq
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Maps a historical value to the first group index whose GroupHis entry matches it, or returns
    ''' -1.
    ''' </summary>
    Public Function GetGroup(ByVal his As Integer) As Integer
        For i = 0 To GroupCounter
            If GroupHis(i) = his Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Turns GetGroupHQ's choice into an actual HQ. An HQ is returned as is, an ordinary unit is
    ''' replaced by its own HQ, and an ordinary unit without an HQ, or no unit at all, gives -1.
    ''' Only one step up is taken, so the superior returned is not rechecked for IsHQ.
    ''' </summary>
    Public Function GetRealGroupHQ(ByVal grp As Integer) As Integer
        Dim temp As Integer = GetGroupHQ(grp)
        If temp > -1 Then
            If game.Data.UnitObj(temp).IsHQ = True Then Return temp
            If game.Data.UnitObj(temp).IsHQ = False And game.Data.UnitObj(temp).HQ > -1 Then
                temp = game.Data.UnitObj(temp).HQ
            Else
                temp = -1
            End If
        End If
        Return temp
    End Function

    ''' <summary>
    ''' Finds the unit that leads group grp, trying in order: the unit matching the group's
    ''' historical entry, the first on-map HQ of the AI regime in the group, the first group member
    ''' whose historical unit has TempAttack or TempDefend set, and finally any on-map group member.
    ''' The result can be a non-HQ unit, so callers test IsHQ themselves.
    ''' </summary>
    Public Function GetGroupHQ(ByVal grp As Integer) As Integer
        Dim temp As Integer = -1
        If grp = -1 Then Return -1
        ' A unit found through the historical entry is returned without checking its group, regime
        ' or map position.
        If GroupHis(grp) > 0 Then temp = game.HandyFunctionsObj.GetUnitByHistorical(GroupHis(grp))
        ' Each fallback returns at its first match, so temp is still -1 after a loop only when
        ' that loop found nothing.
        If temp = -1 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 Then
                    If game.Data.UnitObj(i).X > -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).IsHQ = True Then
                        If game.Data.UnitObj(i).AIGroup = grp Then Return i
                    End If
                End If
            Next
        End If
        If temp = -1 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 Then
                    If game.Data.UnitObj(i).X > -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(i).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).TempAttack > -1 Or game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).TempDefend > -1 Then
                                If game.Data.UnitObj(i).AIGroup = grp Then Return i
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Example: a group with no HQ and no attack or defend assignment still resolves to its
        ' lowest-index on-map unit, while an empty group returns -1.
        If temp = -1 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 Then
                    If game.Data.UnitObj(i).X > -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(i).AIGroup = grp Then Return i
                    End If
                End If
            Next
        End If

        Return temp

    End Function

    ''' <summary>
    ''' Counts the on-map, non-predefined units of the AI regime in group grp; grp -1 gives 0.
    ''' </summary>
    Public Function GetGroupUnits(ByVal grp As Integer) As Integer
        Dim Temp As Integer = 0
        If grp = -1 Then Return 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).X > -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(i).AIGroup = grp Then Temp += 1
                End If
            End If
        Next
        Return Temp
    End Function

    ''' <summary>
    ''' Scores every regime's on-map units and returns the index with the highest score. When that
    ''' index is the AI's own regime, it also stores ATTACKERRATIO, the AI's score divided by the
    ''' combined score of hostile regimes.
    ''' </summary>
    Public Function GetLargestArmy() As Integer
        Dim Ratio() As Integer
        ReDim Ratio(game.Data.RegimeCounter)
        Dim x, y, Temp, EnemyPower As Integer
        ' The seed is built from map size, the AI's turn and the length of game.Data.Name, so the
        ' same inputs give the same factor on every call.
        Dim r As New Random(game.Data.MapWidth * game.Data.MapHeight * GetGameDataTurn() * Len(game.Data.Name))
        ' r.Next(0, 1000) gives 0 to 999, so smf ranges from 0.8 to 0.8 + 999 / 2500 = 1.1996 and
        ' scales only the AI's own score.
        Dim smf As Single = CType(0.8 + CType(r.Next(0, 1000) / 2500, Single), Single)
        For i = 0 To game.Data.UnitCounter
            If GetRegime(game.Data.UnitObj(i).Regime) > -1 And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 Then
                ' Each unit adds its power points weighted one quarter by average morale and three
                ' quarters by average experience, both relative to 50. Power 100 with morale 50
                ' and experience 50 adds 25 + 75 = 100, while morale 100 and experience 0 adds 50
                ' + 0 = 50.
                Ratio(GetRegime(game.Data.UnitObj(i).Regime)) += CType(game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True) * (game.HandyFunctionsObj.GetAverageMor(i) / 50) * 0.25, Integer)
                Ratio(GetRegime(game.Data.UnitObj(i).Regime)) += CType(game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True) * (game.HandyFunctionsObj.GetAverageXp(i) / 50) * 0.75, Integer)
            End If
        Next
        'Now verify other armies
        Dim bestdifference, bestarmy As Integer
        bestdifference = -1
        bestarmy = 0
        For i = 0 To game.Data.RegimeCounter
            ' The AI's score is scaled before it is compared on the next line, so smf can change
            ' which regime counts as largest.
            If GetRegime(i) = GetGameDataTurn() Then Ratio(i) = CType(Ratio(i) * smf, Integer)
            ' Strict comparison keeps the lower index on ties, and with bestdifference starting at
            ' -1, regime 0 is chosen when every score is 0.
            If Ratio(i) > bestdifference Then bestdifference = Ratio(i) : bestarmy = i
            ' Only regimes other than the AI's that IsHostileNotSelf reports as hostile feed
            ' EnemyPower.
            If GetRegime(i) <> GetGameDataTurn() Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, i) = True Then
                    EnemyPower += Ratio(i)
                End If
            End If

        Next
        ' On a single-line If, everything after the colon is conditional too, so the floor of 1
        ' applies only when ATTACKERRATIO is set. Example: an own score of 3000 against 2000
        ' hostile gives 1.5, while 1500 against 2000 gives 0.75, which is raised to 1.
        If GetRegime(bestarmy) = GetGameDataTurn() Then ATTACKERRATIO = CType(Ratio(GetGameDataTurn()) / EnemyPower, Single) : If ATTACKERRATIO < 1 Then ATTACKERRATIO = 1

        Return bestarmy
    End Function

    ''' <summary>
    ''' Undoes temporary group moves: each unit with a TempGroup gets it back as its AIGroup, and
    ''' TempGroup is reset to -1. ChangingHQs leaves units that still have a TempGroup out of its
    ''' group realignment.
    ''' </summary>
    Public Sub SetBackTempGroups()
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).TempGroup > -1 Then
                game.Data.UnitObj(i).AIGroup = game.Data.UnitObj(i).TempGroup
                game.Data.UnitObj(i).TempGroup = -1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True for every unit index; the argument is not examined.
    ''' </summary>
    Public Function CanBeStrategiclyTransferred(ByVal unr As Integer) As Boolean
         Return True
    End Function

    ''' <summary>
    ''' Picks an HQ of regime regnr that has supply and a positive AirCap. Each candidate is added
    ''' with AirCap as its weight, and after Sort the entry at the list's last index is returned, or
    ''' -1 when no unit qualifies.
    ''' </summary>
    Public Function GetBestCapHQ(ByVal regnr As Integer) As Integer
        Dim temp As New SimpleList

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = regnr And game.Data.UnitObj(i).SupplyIn > 0 And game.Data.UnitObj(i).AirCap > 0 Then
                If game.Data.UnitObj(i).IsHQ = True Then
                    temp.Add(i, game.Data.UnitObj(i).AirCap, 0, 0, 0, 0, 0, True)
                End If
            End If
        Next

        temp.Sort()

        ' A Counter below 0 means the list received no entries.
        If temp.Counter >= 0 Then
            Return temp.Id(temp.Counter)
        Else
            Return -1
        End If

    End Function
End Class
