' Moves subformations down the chain of command for the side whose turn it is, and then pulls
' surplus back up. HQs are first ranked by depth in Up2, with 0 for an HQ that has no superior,
' and are processed deepest level first. For each HQ, its own subformations minus what its own
' template keeps form a pool (uslist). Subordinates in range are topped up toward
' SOReplacementPercent of their templates, one subformation per target per pass, until a pass
' neither sends one nor marks a need undeliverable. Needs left open are summed into auton1 for
' that HQ, which its parent adds to that HQ's request when the parent's level comes. A second loop
' returns subformations beyond each subordinate's full template, and the prediction buffers are
' reset and the pseudo log written at the end.
Partial Public Class ProcessingClass
    Public Sub DoAutoReinforce()
        Dim i, j, k, m, n, mm, nn, trialnr, trialgo, target As Integer
        Dim ms As CoordList
        Dim b(250) As Coordinate
        Dim r, sper, soper, target3, tnr, sfnr As Int32
        ' Up2(i) ends up as HQ i's depth in the command tree: 0 with no superior, 1 under a
        ' level-0 HQ, and so on; -1 means the HQ was never placed.
        Dim Up1(game.Data.UnitCounter), Up2(), Up3(game.Data.UnitCounter) As Int32
        Dim mapslist(game.Data.UnitCounter) As Integer
        Dim tslist() As Int32
        Dim auto1, auto2, auhq As MapMatrix2()
        ' Per-unit lists keyed by (ReinforcementType, MoveType, People) with power points as
        ' Weight. auah collects what a target's HQ held but could not send, uah the need still
        ' open for a target in the current pass, and auton1 an HQ's subordinates' unmet needs,
        ' built when that HQ's send loop ends.
        Dim auah(game.Data.UnitCounter), uah(game.Data.UnitCounter), auton1(game.Data.UnitCounter) As SimpleList
        Dim uslist, targetlist, raw1, auhw1 As SimpleList
        Dim uid, typ, ua, ub, ue, uf, uh, uk, um, un, mm1, mp, ml As Int32

        ' UnitCounter is the highest unit index, so -1 means there are no units to process.
        If game.Data.UnitCounter < 0 Then Exit Sub

        ReDim Up2(game.Data.UnitCounter), tslist(game.Data.UnitCounter)
        ' One MapMatrix2 slot per map for the three HQ-centred move predictions below; they are
        ' filled only when RuleVar(340) > -1, which is also the only case in which they are read.
        auto1 = New MapMatrix2(game.Data.MapCounter) {}
        auto2 = New MapMatrix2(game.Data.MapCounter) {}
        auhq = New MapMatrix2(game.Data.MapCounter) {}

        'this is the level counter..
        trialnr = -1

        ' -1 marks every unit as not yet placed in the hierarchy; the level search relies on this
        ' to place each HQ only once.
        For i = 0 To game.Data.UnitCounter
            Up2(i) = -1
        Next

        For i = 0 To game.Data.UnitCounter 'then clear oldlog of force def
            ' Only units of the side to move are cleared, so the AddLog entries written later
            ' describe this run's requests and transfers alone.
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                game.Data.UnitObj(i).ClearLogs()
            End If
        Next

        ' Starts a fresh pseudo log for this run; WritePLog at the end of the procedure writes it
        ' under the name autoreinforcelog.
        plogcounter = -1 'new pseudo log for allUnitAutoReinforce
        AddPLog("AUTO-REINFORCE")

        ' Level by level: pass trialnr gives level trialnr to each qualifying HQ whose superior
        ' got level trialnr-1. For A (no superior) over B over C, passes 0, 1 and 2 place A=0, B=1
        ' and C=2. Pass 3 places nothing, so k stays 0 and the loop ends.
        Do
            k = 0
            trialnr += 1
            For i = 0 To game.Data.UnitCounter
                ' Only HQs of the side to move that are not templates (PreDef <= -1) receive a
                ' level, so only they ever act as sources below.
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ And game.Data.UnitObj(i).PreDef <= -1 Then
                    If trialnr = 0 Then
                        'see if hq's HQ = -1
                        If game.Data.UnitObj(i).HQ = -1 Then
                            Up2(i) = 0
                            k = 1
                        End If
                    Else
                        'see if hq's HQ has an entry in up2, if so then set i=val of up2()+1
                        If game.Data.UnitObj(i).HQ > -1 And Up2(i) = -1 And game.Data.UnitObj(i).PreDef <= -1 Then
                            ua = game.Data.UnitObj(i).HQ
                            ' Requiring exactly trialnr-1 means a chain advances one level per
                            ' pass, even if the superior itself was placed earlier in this same
                            ' pass.
                            If Up2(ua) = trialnr - 1 Then
                                k = 1
                                Up2(i) = trialnr
                            End If
                        End If
                    End If
                End If
            Next
        Loop Until k <= 0

        ' The last pass placed nothing, so trialnr is one past the deepest level. With no
        ' top-level HQ at all it becomes -1, and the loop below runs zero times.
        trialnr -= 1

        ' Deepest levels go first. By the time an HQ is handled, its subordinate HQs have already
        ' built their auton1 lists of unmet needs, which this HQ adds to their requests.
        For target = trialnr To 0 Step -1 'get the outer HQ units first
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ And game.Data.UnitObj(i).PreDef <= -1 Then
                    If Up2(i) = target Then

                        AddPLog("AUTO-REINFORCE CHECKING FOR " & game.Data.UnitObj(i).Name)

                        'for each HQ get a list of the power points in posession, move it to
                        'this list.
                        uslist = New SimpleList
                        ' nn first points at the HQ itself; it is reused below for the HQ's
                        ' template unit.
                        nn = i
                        ' Pools the HQ's own subformations by key: Id is the reinforcement type,
                        ' Data1 the move type, Data2 the people, Weight the sum of Qty times
                        ' PowerPts, and Data3 counts the merged subformations. For example, two
                        ' subformations of one key with Qty 3 and 2 of a 10-point type give Weight
                        ' 50 and Data3 2.
                        For j = 0 To game.Data.UnitObj(nn).SFCount

                            uid = game.Data.UnitObj(nn).SFList(j)
                            typ = game.Data.SFObj(uid).Type
                            ub = game.Data.SFTypeObj(typ).ReinforcementType
                            ue = game.Data.SFObj(uid).MoveType
                            uf = game.Data.SFObj(uid).People
                            ' Every FindNr in this routine matches on this same three-part key,
                            ' with -1 in the remaining positions.
                            mm = uslist.FindNr(ub, ue, uf, -1, -1, -1)
                            If mm > -1 Then
                                uslist.Weight(mm) += game.Data.SFObj(uid).Qty * game.Data.SFTypeObj(typ).PowerPts
                                uslist.Data3(mm) += 1
                            Else
                                uslist.Add(ub, game.Data.SFObj(uid).Qty * game.Data.SFTypeObj(typ).PowerPts, ue, uf, 1, 0, 0, False)
                            End If
                        Next

                        'get a unit that mirrors hq's predef, if any
                        uh = game.Data.UnitObj(i).Historical 'i is outer HQ, uh is pd of HQ
                        ' Finds the HQ's own template. With a ModelMaster it is the master's
                        ' SubParts entry at HistoricalSubPart, or none if there is no subpart.
                        ' Without one it is the unit's own SubParts at HistoricalSubPart, falling
                        ' back to SubParts(0).
                        If uh > -1 Then
                            If game.Data.HistoricalUnitObj(uh).ModelMaster > -1 Then
                                uk = game.Data.UnitObj(i).HistoricalSubPart 'subpart if HQ is HQ
                                If uk > -1 Then
                                    nn = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(uh).ModelMaster).SubParts(uk)
                                Else
                                    nn = -1
                                End If
                            Else
                                uk = game.Data.UnitObj(i).HistoricalSubPart 'subpart if HQ is HQ
                                If uk > -1 Then
                                    nn = game.Data.HistoricalUnitObj(uh).SubParts(uk)
                                Else
                                    nn = game.Data.HistoricalUnitObj(uh).SubParts(0)
                                End If
                            End If
                        Else
                            nn = -1
                        End If


                        ' The result is used as a unit index; -1 means the HQ has no template and
                        ' keeps nothing back from its pool.
                        nn = game.HandyFunctionsObj.GetPreDef(nn)
                        If nn > -1 Then
                            For j = 0 To game.Data.UnitObj(nn).SFCount

                                uid = game.Data.UnitObj(nn).SFList(j)
                                typ = game.Data.SFObj(uid).Type
                                ub = game.Data.SFTypeObj(typ).ReinforcementType
                                ue = game.Data.SFObj(uid).MoveType
                                uf = game.Data.SFObj(uid).People
                                mm = uslist.FindNr(ub, ue, uf, -1, -1, -1)

                                ' Staff ratio of the template to what HQ i needs, as a percentage
                                ' rounded to an integer. For example, 30 staff points against 40
                                ' needed gives 100*(30/40) = 75.
                                sper = 100 * (game.HandyFunctionsObj.GetStaffPoints(nn) / game.HandyFunctionsObj.GetStaffNeeded(i))

                                n = game.Data.SFObj(uid).Qty
                                ' For a template that is an HQ, staff-bearing types are scaled up
                                ' while HQ i is below 100% staff. With Qty 3 and sper 75, n
                                ' becomes 3*(100/75) = 4 after rounding to Integer, so an
                                ' understaffed HQ holds back more from its pool.
                                If game.Data.UnitObj(nn).IsHQ Then
                                    If game.Data.SFTypeObj(typ).StaffPts > 0 Then
                                        If game.HandyFunctionsObj.GetStaffPercent(i, False, 0, 0) < 100 Then
                                            n *= (100 / sper)
                                        End If
                                    End If
                                End If


                                ' Subtracting the template's power leaves only what the HQ holds
                                ' beyond its own template as available to send. Keys that fall
                                ' below 1 point are dropped, and template keys absent from the
                                ' pool are ignored.
                                If mm > -1 Then
                                    uslist.Weight(mm) -= n * game.Data.SFTypeObj(typ).PowerPts
                                    If uslist.Weight(mm) < 1 Then uslist.RemoveNr(mm)
                                End If
                            Next
                        End If

                        'get target list
                        If game.Data.RuleVar(340) > -1 Then
                            ' Three predictions from the HQ's hex, each capped at RuleVar(339),
                            ' are cloned out of TempValue because each next call's result is read
                            ' from the same TempValue. Later, auto2 is tested against AirCap,
                            ' auto1 against NavyCap and auhq against LandCap, each multiplied by
                            ' the subformation type's Weight.
                            ms = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(2), 0, game.Data.RuleVar(339), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            For j = 0 To game.Data.MapCounter
                                auto2(j) = game.EditObj.TempValue(j).Clone
                            Next
                            ms = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(1), 1, game.Data.RuleVar(339), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            For j = 0 To game.Data.MapCounter
                                auto1(j) = game.EditObj.TempValue(j).Clone
                            Next
                            ms = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(0), 0, game.Data.RuleVar(339), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            For j = 0 To game.Data.MapCounter
                                auhq(j) = game.EditObj.TempValue(j).Clone
                            Next
                        End If
                        ' This prediction runs whatever RuleVar(340) is, and its result stays in
                        ' TempValue for the range test on each subordinate below.
                        ms = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(339), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                        ' Targets are non-template units of this side directly under HQ i.
                        targetlist = New SimpleList
                        For j = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).Regime = game.Data.Turn Then
                                If game.Data.UnitObj(j).HQ = i Then
                                    k = 0
                                    ' And binds tighter than Or here: a unit qualifies if it has
                                    ' both Historical and HistoricalSubPart set, or if it is an
                                    ' HQ.
                                    If game.Data.UnitObj(j).Historical > -1 And game.Data.UnitObj(j).HistoricalSubPart > -1 Or game.Data.UnitObj(j).IsHQ Then
                                        ' Range is read from the unit's own map layer of TempValue. A target
                                        ' qualifies if its cost is at most RuleVar(339).
                                        If game.EditObj.TempValue(game.Data.UnitObj(j).Map).Value(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y) <= game.Data.RuleVar(339) Then
                                            k = 1
                                        End If

                                        ' A qualifying HQ is added only when it also has a
                                        ' Historical entry. A non-HQ whose historical unit has no
                                        ' ModelMaster is excluded even when in range.
                                        If game.Data.UnitObj(j).Historical > -1 Then 'MOD(*ModelMaster/Subpart)
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(j).Historical).ModelMaster = -1 And game.Data.UnitObj(j).IsHQ = False Then k = 0
                                            If k = 1 Then
                                                AddPLog("Under command: -" & game.Data.UnitObj(j).Name)
                                                ' Weight holds the movement cost to the target and
                                                ' Data1 its SOReplacementPercent, the share of its
                                                ' template the HQ will try to fill.
                                                targetlist.Add(j, game.EditObj.TempValue(game.Data.UnitObj(j).Map).Value(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y), game.Data.UnitObj(j).SOReplacementPercent, 0, 0, 0, 0, False)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' The order after Sort decides which target is served first in every pass
                        ' of both loops below.
                        targetlist.Sort()


                        ' Send loop: each pass recomputes every target's need from its current
                        ' forces and sends at most one subformation to each target. Passes repeat
                        ' while any target got one or had a need marked undeliverable; trialgo
                        ' counts the passes.
                        k = 1
                        trialgo = 0
                        While k = 1
                            trialgo += 1
                            k = 0
                            For j = 0 To targetlist.Counter
                                tnr = targetlist.Id(j)
                                ' auah(tnr) is created once and never reset in this routine, so
                                ' undeliverable amounts pile up over all passes and all HQs.
                                If IsNothing(auah(tnr)) Then
                                    auah(tnr) = New SimpleList
                                End If
                                target3 = targetlist.Weight(j)

                                soper = targetlist.Data1(j)
                                ' Same template lookup as for the HQ, now applied to the target.
                                uh = game.Data.UnitObj(tnr).Historical
                                If uh > -1 Then
                                    If game.Data.HistoricalUnitObj(uh).ModelMaster > -1 Then
                                        uk = game.Data.UnitObj(tnr).HistoricalSubPart
                                        If uk > -1 Then
                                            nn = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(uh).ModelMaster).SubParts(uk)
                                        Else
                                            nn = -1
                                        End If
                                    Else
                                        uk = game.Data.UnitObj(tnr).HistoricalSubPart
                                        If uk > -1 Then
                                            nn = game.Data.HistoricalUnitObj(uh).SubParts(uk)
                                        Else
                                            nn = game.Data.HistoricalUnitObj(uh).SubParts(0)
                                        End If
                                    End If
                                Else
                                    nn = -1
                                End If
                                ' Both lists start empty each pass. If the target has no template
                                ' they stay empty, and only auton1 can then produce a need.
                                raw1 = New SimpleList
                                auhw1 = New SimpleList
                                If nn > -1 Then
                                    nn = game.HandyFunctionsObj.GetPreDef(nn)
                                    'get a list of unit/upgrade potential
                                    For mm = 0 To game.Data.UnitObj(nn).SFCount

                                        uid = game.Data.UnitObj(nn).SFList(mm)
                                        typ = game.Data.SFObj(uid).Type
                                        ub = game.Data.SFTypeObj(typ).ReinforcementType
                                        ue = game.Data.SFObj(uid).MoveType
                                        uf = game.Data.SFObj(uid).People
                                        mm1 = raw1.FindNr(ub, ue, uf, -1, -1, -1)
                                        ' The staff scaling here tests whether the template unit
                                        ' is an HQ, and compares with the target's own staff need
                                        ' and staff percent.
                                        sper = 100 * (game.HandyFunctionsObj.GetStaffPoints(nn) / game.HandyFunctionsObj.GetStaffNeeded(tnr))
                                        n = game.Data.SFObj(uid).Qty
                                        If game.Data.UnitObj(nn).IsHQ Then
                                            If game.Data.SFTypeObj(typ).StaffPts > 0 Then
                                                If game.HandyFunctionsObj.GetStaffPercent(tnr, False, 0, 0) < 100 Then
                                                    n *= (100 / sper)
                                                End If
                                            End If
                                        End If


                                        ' raw1 ends as the template's power per key after staff
                                        ' scaling, that is, the target's potential.
                                        If mm1 > -1 Then
                                            raw1.Weight(mm1) += n * game.Data.SFTypeObj(typ).PowerPts
                                            raw1.Data3(mm1) += 1
                                        Else
                                            raw1.Add(ub, n * game.Data.SFTypeObj(typ).PowerPts, ue, uf, 1, 0, 0, False)
                                        End If
                                    Next
                                    'get the list of target current forces
                                    For mm = 0 To game.Data.UnitObj(tnr).SFCount

                                        uid = game.Data.UnitObj(tnr).SFList(mm)
                                        typ = game.Data.SFObj(uid).Type
                                        ub = game.Data.SFTypeObj(typ).ReinforcementType
                                        ue = game.Data.SFObj(uid).MoveType
                                        uf = game.Data.SFObj(uid).People
                                        ' Only keys the template has are counted, so forces of
                                        ' other kinds never reduce or create a need.
                                        mm1 = raw1.FindNr(ub, ue, uf, -1, -1, -1)
                                        If mm1 > -1 Then
                                            mm1 = auhw1.FindNr(ub, ue, uf, -1, -1, -1)
                                            If mm1 > -1 Then
                                                auhw1.Weight(mm1) += game.Data.SFObj(uid).Qty * game.Data.SFTypeObj(typ).PowerPts
                                                auhw1.Data3(mm1) += 1
                                            Else
                                                auhw1.Add(ub, game.Data.SFObj(uid).Qty * game.Data.SFTypeObj(typ).PowerPts, ue, uf, 1, 0, 0, False)
                                            End If
                                        End If
                                    Next

                                    'find the difference between the upgrade potential and the present, put the difference in
                                    'the list: auhw1
                                    For mm = raw1.Counter To 0 Step -1
                                        ' Every template key gets an entry in auhw1, with zero
                                        ' current power when the target has none of it, so the
                                        ' next loop can compute a need for it.
                                        mm1 = auhw1.FindNr(raw1.Id(mm), raw1.Data1(mm), raw1.Data2(mm), -1, -1, -1)
                                        If mm1 = -1 Then
                                            auhw1.Add(raw1.Id(mm), 0, raw1.Data1(mm), raw1.Data2(mm), 0, 0, 0, False)
                                        End If
                                    Next


                                    ' Need = floor(template power * SOReplacementPercent / 100)
                                    ' minus current power. With 200 template points, 75% and 100
                                    ' present, the goal is 150 and Weight becomes 50; at 150 or
                                    ' more the key is dropped. Every auhw1 key came from raw1, so
                                    ' this FindNr always finds a match.
                                    For mm = auhw1.Counter To 0 Step -1
                                        mm1 = raw1.FindNr(auhw1.Id(mm), auhw1.Data1(mm), auhw1.Data2(mm), -1, -1, -1)
                                        ml = raw1.Weight(mm1)
                                        un = auhw1.Weight(mm)
                                        If un >= CInt(Int(ml * (soper / 100))) Then
                                            auhw1.RemoveNr(mm)
                                        Else
                                            auhw1.Weight(mm) = CInt(Int(ml * (soper / 100))) - un
                                        End If
                                    Next

                                End If

                                If game.Data.UnitObj(tnr).IsHQ Then
                                    ' A subordinate HQ's auton1 holds its own subordinates' unmet
                                    ' needs. soper percent of each is added to both the need and
                                    ' the potential; for example, 40 points at 50% adds 20.
                                    If Not IsNothing(auton1(tnr)) Then

                                        For mm = 0 To auton1(tnr).Counter
                                            mm1 = auhw1.FindNr(auton1(tnr).Id(mm), auton1(tnr).Data1(mm), auton1(tnr).Data2(mm), -1, -1, -1)
                                            If mm1 = -1 Then
                                                auhw1.Add(auton1(tnr).Id(mm), Int(auton1(tnr).Weight(mm) * (soper / 100)), auton1(tnr).Data1(mm), auton1(tnr).Data2(mm), 0, 0, 0, False)
                                            Else
                                                auhw1.Weight(mm1) += Int(auton1(tnr).Weight(mm) * (soper / 100))
                                            End If

                                            mm1 = raw1.FindNr(auton1(tnr).Id(mm), auton1(tnr).Data1(mm), auton1(tnr).Data2(mm), -1, -1, -1)
                                            If mm1 = -1 Then
                                                raw1.Add(auton1(tnr).Id(mm), Int(auton1(tnr).Weight(mm) * (soper / 100)), auton1(tnr).Data1(mm), auton1(tnr).Data2(mm), 0, 0, 0, False)
                                            Else
                                                raw1.Weight(mm1) += Int(auton1(tnr).Weight(mm) * (soper / 100))
                                            End If
                                        Next

                                    End If
                                End If


                                ' Amounts already found undeliverable for this target are taken
                                ' off, so later passes do not retry them; needs falling below 1
                                ' point disappear.
                                For mm = auah(tnr).Counter To 0 Step -1
                                    mm1 = auhw1.FindNr(auah(tnr).Id(mm), auah(tnr).Data1(mm), auah(tnr).Data2(mm), -1, -1, -1)
                                    If mm1 > -1 Then
                                        auhw1.Weight(mm1) -= auah(tnr).Weight(mm)
                                        If auhw1.Weight(mm1) < 1 Then auhw1.RemoveNr(mm1)
                                    End If
                                Next

                                ' uah(tnr) starts as a copy of the open need and shrinks as
                                ' subformations arrive or are marked undeliverable. What remains
                                ' when the loop ends is passed up in auton1.
                                uah(tnr) = New SimpleList
                                For mm = 0 To auhw1.Counter
                                    uah(tnr).Add(auhw1.Id(mm), auhw1.Weight(mm), auhw1.Data1(mm), auhw1.Data2(mm), 0, 0, 0, False)
                                Next


                                ' Request logs (1 on the target, 5 on the HQ) are written only in
                                ' the first pass, while the need is still complete.
                                If trialgo = 1 Then
                                    For mm = 0 To auhw1.Counter
                                        game.Data.UnitObj(tnr).AddLog(1, auhw1.Id(mm), auhw1.Data2(mm), auhw1.Weight(mm)) 'transfer in
                                        game.Data.UnitObj(i).AddLog(5, auhw1.Id(mm), auhw1.Data2(mm), auhw1.Weight(mm)) '(recipient hq)
                                    Next
                                End If

                                ' are there any sf (as listed in the target list) that the USLIST
                                ' knows how to send to the target unit?
                                For mm = auhw1.Counter To 0 Step -1
                                    ub = auhw1.Id(mm)

                                    ue = auhw1.Data1(mm)
                                    uf = auhw1.Data2(mm)
                                    ' Needs the pool has no entry for are dropped for this pass
                                    ' only; they still remain in uah(tnr) and so count as unmet.
                                    mm1 = uslist.FindNr(ub, ue, uf, -1, -1, -1) 'see if this sf is avail to the uslist (actually to send the sf to the target unit)
                                    If mm1 = -1 Then
                                        auhw1.RemoveNr(mm)
                                    End If
                                Next

                                auhw1.Sort()


                                'we want to send only the exact # of sfs to make up the diff between
                                'candeploy/deployed
                                For mm = auhw1.Counter To 0 Step -1
                                    ' AutoReinforce_HQwillGive gets the HQ, the target and the
                                    ' target's potential raw1. A value above -1 is a subformation
                                    ' to send, -2 sends the key down the undeliverable path, and
                                    ' any other value skips the key.
                                    sfnr = AutoReinforce_HQwillGive(i, tnr, raw1, auhw1.Id(mm), auhw1.Data1(mm), auhw1.Data2(mm))


                                    If sfnr > -1 Or sfnr = -2 Then
                                        r = -2

                                        ' RuleVar(340) = -1 turns off the capacity check, so any
                                        ' subformation chosen is moved by the direct transfer form
                                        ' (r = -1).
                                        If game.Data.RuleVar(340) = -1 Then r = -1

                                        If sfnr > -1 Then
                                            If game.Data.RuleVar(340) > -1 Then
                                                ' The first theater whose capacity covers the
                                                ' movement cost to the target times the type's
                                                ' Weight wins, testing AirCap, then NavyCap, then
                                                ' LandCap. For example, cost 4 and Weight 5 need a
                                                ' capacity of at least 20. If none qualifies, r
                                                ' stays -2.
                                                If (game.Data.RuleVar(340) = 2 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(i).AirCap >= auto2(game.Data.UnitObj(tnr).Map).Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Weight Then
                                                    r = 2
                                                    game.EditObj.TempValue = auto2
                                                ElseIf (game.Data.RuleVar(340) = 1 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(i).NavyCap >= auto1(game.Data.UnitObj(tnr).Map).Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Weight Then
                                                    r = 1
                                                    game.EditObj.TempValue = auto1
                                                ElseIf (game.Data.RuleVar(340) = 0 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(i).LandCap >= auhq(game.Data.UnitObj(tnr).Map).Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Weight Then
                                                    r = 0
                                                    game.EditObj.TempValue = auhq
                                                End If
                                                ' TempValue is saved here and restored after the
                                                ' test, since the next prediction's result is read
                                                ' from TempValue.
                                                game.EditObj.TempValue2 = game.EditObj.TempValue.Clone

                                                ' Prediction for the subformation's own move type,
                                                ' theater and AP, starting from the HQ's hex.
                                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).MoveType, game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater, game.Data.SFObj(sfnr).Ap, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                                If game.EditObj.TempValue(game.Data.UnitObj(tnr).Map).Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) <= game.Data.SFObj(sfnr).Ap Then
                                                    ' If the subformation can reach the target within
                                                    ' its own AP, the direct form is used instead of any
                                                    ' theater, even when no capacity matched.
                                                    r = -1
                                                End If
                                                game.EditObj.TempValue = game.EditObj.TempValue2
                                            End If
                                        End If

                                        ' Undeliverable case: no theater had enough capacity and
                                        ' the subformation cannot reach the target by itself, or
                                        ' HQwillGive returned -2.
                                        If r = -2 Or sfnr = -2 Then
                                            r = -2
                                            mp = uslist.FindNr(auhw1.Id(mm), auhw1.Data1(mm), auhw1.Data2(mm), -1, -1, -1)
                                            If mp > -1 Then
                                                ml = auhw1.Weight(mm)
                                                ' ml is the smaller of the need and the pool's
                                                ' power. The pool loses the whole need, while uah
                                                ' and auah record only ml. With pool 30 and need 50,
                                                ' ml is 30 and the pool entry drops to -20 and is
                                                ' removed.
                                                If uslist.Weight(mp) < ml Then ml = uslist.Weight(mp)
                                                uslist.Weight(mp) -= auhw1.Weight(mm)
                                                If uslist.Weight(mp) < 1 Then uslist.RemoveNr(mp)
                                                um = uah(tnr).FindNr(auhw1.Id(mm), auhw1.Data1(mm), auhw1.Data2(mm), -1, -1, -1)
                                                If um > -1 Then
                                                    uah(tnr).Weight(um) -= ml
                                                    If uah(tnr).Weight(um) < 1 Then uah(tnr).RemoveNr(um)
                                                    AddPLog(game.Data.UnitObj(tnr).Name & " 's HQ has " & Str(ml) & " power pts of " & game.Data.TempString(750 + auhw1.Id(mm)) & ", but not the CAP to send! / or target slots full")
                                                    auah(tnr).Add(auhw1.Id(mm), ml, auhw1.Data1(mm), auhw1.Data2(mm), 0, 0, 0, False)
                                                End If
                                                ' Another pass follows, in which this amount is
                                                ' excluded through auah.
                                                k = 1

                                            End If
                                        End If

                                        ' Here r is -1, 0, 1 or 2, so sfnr is a real subformation
                                        ' index.
                                        If r > -2 Then
                                            mm1 = uah(tnr).FindNr(game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).ReinforcementType, game.Data.SFObj(sfnr).MoveType, game.Data.SFObj(sfnr).People, -1, -1, -1)
                                            If mm1 > -1 Then
                                                ' One subformation's PowerPts come off the open need
                                                ' and, for an HQ target, off its auton1. What passes
                                                ' upward later therefore shrinks by what was sent.
                                                uah(tnr).Weight(mm1) -= game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).PowerPts
                                                If uah(tnr).Weight(mm1) <= 0 Then uah(tnr).RemoveNr(mm1)
                                            End If
                                            If game.Data.UnitObj(tnr).IsHQ Then
                                                If Not IsNothing(auton1(tnr)) Then
                                                    mm1 = auton1(tnr).FindNr(game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).ReinforcementType, game.Data.SFObj(sfnr).MoveType, game.Data.SFObj(sfnr).People, -1, -1, -1)
                                                    If mm1 > -1 Then
                                                        auton1(tnr).Weight(mm1) -= game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).PowerPts
                                                        If auton1(tnr).Weight(mm1) <= 0 Then auton1(tnr).RemoveNr(mm1)
                                                    End If
                                                End If
                                            End If
                                            AddPLog("transfer 1 " & game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name & " to => " & game.Data.UnitObj(tnr).Name & ", landcap=" & Str(game.Data.UnitObj(i).LandCap) & ", railcap=" & Str(game.Data.UnitObj(i).AirCap) & ", seacap=" & Str(game.Data.UnitObj(i).NavyCap))
                                            If Not IsNothing(auton1(tnr)) Then
                                                ' Logs the auton1 entry with key (0, -1, 1), if
                                                ' present, after the change.
                                                mm1 = auton1(tnr).FindNr(0, -1, 1, -1, -1, -1)
                                                If mm1 > -1 Then
                                                    AddPLog("HQRemListHQ(" & game.Data.UnitObj(tnr).Name & ")... inf(weh) = " & auton1(tnr).Weight(mm1).ToString())
                                                End If
                                            End If
                                            ' ml is reused to hold the type index, read before
                                            ' DoTransfer moves the subformation.
                                            ml = game.Data.SFObj(sfnr).Type
                                            If r = -1 Then
                                                ' Direct form (flag True, theater 0) for r = -1;
                                                ' otherwise the transfer goes through theater r.
                                                DoTransfer(i, tnr, 0, sfnr, 1, True, False, -1, True)
                                            Else
                                                DoTransfer(i, tnr, r, sfnr, 1, False, False, -1, True)
                                            End If

                                            mm1 = uslist.FindNr(auhw1.Id(mm), auhw1.Data1(mm), auhw1.Data2(mm), -1, -1, -1)
                                            If mm1 > -1 Then
                                                game.Data.UnitObj(i).AddLog(6, auhw1.Id(mm), auhw1.Data2(mm), game.Data.SFTypeObj(ml).PowerPts) 'HQ Send 1
                                                ' TransferLostQty tells whether the moved
                                                ' subformation was lost on the way: log 2 credits
                                                ' the target, and log 7 records the loss on the HQ.
                                                If game.EditObj.TransferLostQty < 1 Then
                                                    game.Data.UnitObj(tnr).AddLog(2, auhw1.Id(mm), auhw1.Data2(mm), game.Data.SFTypeObj(ml).PowerPts) 'recipient received 1
                                                Else
                                                    game.Data.UnitObj(i).AddLog(7, auhw1.Id(mm), auhw1.Data2(mm), game.Data.SFTypeObj(ml).PowerPts) 'recipient lost 1
                                                End If
                                                ' The pool loses one subformation's PowerPts whether
                                                ' or not it arrived.
                                                uslist.Weight(mm1) -= game.Data.SFTypeObj(ml).PowerPts
                                                If uslist.Weight(mm1) < 1 Then uslist.RemoveNr(mm1)
                                            End If

                                            ' At most one subformation per target per pass. Exit
                                            ' For leaves only the loop over needs, and the next
                                            ' target is served.
                                            k = 1
                                            Exit For
                                        End If

                                    End If


                                Next
                            Next
                            ' A pass with no transfer and no new undeliverable amount ends the
                            ' loop. The open needs of all targets are then summed into auton1(i),
                            ' for i's parent to add when its level comes.
                            If k = 0 Then
                                auton1(i) = New SimpleList
                                For j = 0 To targetlist.Counter
                                    tnr = targetlist.Id(j)
                                    If game.Data.UnitObj(tnr).HQ = i Then
                                        'did not get any sf's
                                        For m = 0 To uah(tnr).Counter
                                            ' uah(tnr) was rebuilt for each target in every pass,
                                            ' so it is set here; each remaining need is logged and
                                            ' merged by key into auton1(i).
                                            AddPLog(game.Data.UnitObj(tnr).Name & " could not get " & Str(uah(tnr).Weight(m)) & " power pts of " & game.Data.TempString(750 + uah(tnr).Id(m)) & " (" & Str(uah(tnr).Data1(m)) & "," & Str(uah(tnr).Data2(m)) & ") passed on to " & game.Data.UnitObj(i).Name)
                                            mm1 = auton1(i).FindNr(uah(tnr).Id(m), uah(tnr).Data1(m), uah(tnr).Data2(m), -1, -1, -1)
                                            If mm1 = -1 Then
                                                auton1(i).Add(uah(tnr).Id(m), uah(tnr).Weight(m), uah(tnr).Data1(m), uah(tnr).Data2(m), 0, 0, 0, False)
                                            Else
                                                auton1(i).Weight(mm1) += uah(tnr).Weight(m)
                                            End If

                                            ' Logs the running auton1(i) entry with key (0, -1,
                                            ' 1), if present.
                                            mm1 = auton1(i).FindNr(0, -1, 1, -1, -1, -1)
                                            If mm1 > -1 Then
                                                AddPLog("HQRemListHQ(" & game.Data.UnitObj(i).Name & ")... inf(weh) = " & auton1(i).Weight(mm1).ToString())
                                            End If
                                        Next
                                    End If
                                Next

                            End If

                        End While

                        ' Return phase: surplus above a target's full template flows back to HQ i,
                        ' one subformation per target per pass, until a pass returns nothing.
                        AddPLog("RETURN CHECKING FOR " & game.Data.UnitObj(i).Name)
                        k = 1
                        trialgo = 0
                        While k = 1 'outer units will ask inner units for any left over upgrade sf's
                            k = 0
                            trialgo += 1


                            For j = 0 To targetlist.Counter
                                tnr = targetlist.Id(j)
                                target3 = targetlist.Weight(j)

                                soper = targetlist.Data1(j)
                                uh = game.Data.UnitObj(tnr).Historical
                                If uh > -1 Then
                                    ' As in the send loop, a template is found through
                                    ' ModelMaster, or else through the unit's own SubParts.
                                    If game.Data.HistoricalUnitObj(uh).ModelMaster > -1 Then
                                        uk = game.Data.UnitObj(tnr).HistoricalSubPart
                                        If uk > -1 Then
                                            nn = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(uh).ModelMaster).SubParts(uk)
                                        Else
                                            nn = -1
                                        End If
                                    Else
                                        uk = game.Data.UnitObj(tnr).HistoricalSubPart
                                        If uk > -1 Then
                                            nn = game.Data.HistoricalUnitObj(uh).SubParts(uk)
                                        Else
                                            nn = game.Data.HistoricalUnitObj(uh).SubParts(0)
                                        End If
                                    End If
                                Else
                                    nn = -1
                                End If
                                ' With no template both lists stay empty, so raw1 is empty and
                                ' every returnable subformation of the target counts as surplus.
                                raw1 = New SimpleList
                                auhw1 = New SimpleList
                                If nn > -1 Then
                                    nn = game.HandyFunctionsObj.GetPreDef(nn)
                                    'get a list of unit/upgrade potential
                                    For mm = 0 To game.Data.UnitObj(nn).SFCount

                                        uid = game.Data.UnitObj(nn).SFList(mm)
                                        typ = game.Data.SFObj(uid).Type
                                        ub = game.Data.SFTypeObj(typ).ReinforcementType
                                        ue = game.Data.SFObj(uid).MoveType
                                        uf = game.Data.SFObj(uid).People
                                        mm1 = raw1.FindNr(ub, ue, uf, -1, -1, -1)
                                        n = game.Data.SFObj(uid).Qty
                                        ' Here the staff scaling depends on whether the target
                                        ' itself is an HQ, and sper is computed only in that case.
                                        If game.Data.UnitObj(tnr).IsHQ Then
                                            sper = 100 * (game.HandyFunctionsObj.GetStaffPoints(nn) / game.HandyFunctionsObj.GetStaffNeeded(tnr))
                                            If game.Data.SFTypeObj(typ).StaffPts > 0 Then
                                                If game.HandyFunctionsObj.GetStaffPercent(tnr, False, 0, 0) < 100 Then
                                                    n *= (100 / sper)
                                                End If
                                            End If
                                        End If


                                        If mm1 > -1 Then
                                            ' raw1 is the template's full power per key, without
                                            ' SOReplacementPercent, so a target between that share
                                            ' and 100% is neither topped up nor stripped.
                                            raw1.Weight(mm1) += n * game.Data.SFTypeObj(typ).PowerPts
                                            raw1.Data3(mm1) += 1
                                        Else
                                            raw1.Add(ub, n * game.Data.SFTypeObj(typ).PowerPts, ue, uf, 1, 0, 0, False)
                                        End If
                                    Next
                                End If

                                'get the list of target current forces
                                For mm = 0 To game.Data.UnitObj(tnr).SFCount

                                    uid = game.Data.UnitObj(tnr).SFList(mm)
                                    typ = game.Data.SFObj(uid).Type
                                    ub = game.Data.SFTypeObj(typ).ReinforcementType
                                    ue = game.Data.SFObj(uid).MoveType
                                    uf = game.Data.SFObj(uid).People
                                    mm1 = raw1.FindNr(ub, ue, uf, -1, -1, -1)
                                    mm1 = auhw1.FindNr(ub, ue, uf, -1, -1, -1)
                                    ' Types flagged DontReturnFromHQ are left out of the surplus
                                    ' entirely. Unlike the send loop, keys the template lacks are
                                    ' counted too.
                                    If game.Data.SFTypeObj(typ).DontReturnFromHQ = False Then
                                        If mm1 > -1 Then
                                            auhw1.Weight(mm1) += game.Data.SFObj(uid).Qty * game.Data.SFTypeObj(typ).PowerPts
                                        Else
                                            auhw1.Add(ub, game.Data.SFObj(uid).Qty * game.Data.SFTypeObj(typ).PowerPts, ue, uf, 1, 0, 0, False)
                                        End If
                                    End If

                                Next

                                'figure out the real difference, and record it in auhw1
                                For mm = 0 To raw1.Counter
                                    ' Surplus = current minus template. For example, 130 present
                                    ' against 100 in the template leaves 30; keys at or below the
                                    ' template drop out.
                                    mm1 = auhw1.FindNr(raw1.Id(mm), raw1.Data1(mm), raw1.Data2(mm), -1, -1, -1)
                                    If mm1 > -1 Then
                                        auhw1.Weight(mm1) -= raw1.Weight(mm)
                                        If auhw1.Weight(mm1) < 1 Then auhw1.RemoveNr(mm1)
                                    End If
                                Next

                                If game.Data.UnitObj(tnr).IsHQ Then
                                    For m = 0 To game.Data.UnitCounter
                                        ' An HQ target keeps what it could not deliver to its own
                                        ' subordinates, recorded in their auah lists, so that
                                        ' power is not returned.
                                        If game.Data.UnitObj(m).HQ = tnr And Not IsNothing(auah(m)) Then
                                            For mm = 0 To auah(m).Counter

                                                mm1 = auhw1.FindNr(auah(m).Id(mm), auah(m).Data1(mm), auah(m).Data2(mm), -1, -1, -1)
                                                If mm1 > -1 Then
                                                    auhw1.Weight(mm1) -= auah(m).Weight(mm)
                                                    If auhw1.Weight(mm1) < 1 Then auhw1.RemoveNr(mm1)
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                                ' It also keeps its subordinates' unmet needs from auton1 in full.
                                If game.Data.UnitObj(tnr).IsHQ Then
                                    If Not IsNothing(auton1(tnr)) Then
                                        For mm = 0 To auton1(tnr).Counter
                                            mm1 = auhw1.FindNr(auton1(tnr).Id(mm), auton1(tnr).Data1(mm), auton1(tnr).Data2(mm), -1, -1, -1)
                                            If mm1 > -1 Then
                                                auhw1.Weight(mm1) -= auton1(tnr).Weight(mm)
                                                If auhw1.Weight(mm1) < 1 Then auhw1.RemoveNr(mm1)
                                            End If
                                        Next
                                    End If
                                End If


                                ' this will find an sf that the targeted unit is willing to part with
                                For mm = auhw1.Counter To 0 Step -1
                                    ' AutoReinforce_UnitWillGive picks a subformation of the
                                    ' target for this key; any negative result skips the key.
                                    sfnr = AutoReinforce_UnitWillGive(tnr, auhw1.Id(mm), auhw1.Data1(mm), auhw1.Data2(mm))
                                    If sfnr > -1 Then
                                        r = -2

                                        ' Same theater choice and own-reach test as in the send
                                        ' loop, using the HQ's capacities and costs from HQ i's
                                        ' hex to the target.
                                        If game.Data.RuleVar(340) = -1 Then r = -1
                                        If game.Data.RuleVar(340) > -1 Then
                                            If (game.Data.RuleVar(340) = 2 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(i).AirCap >= auto2(game.Data.UnitObj(tnr).Map).Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Weight Then
                                                r = 2
                                                game.EditObj.TempValue = auto2
                                            ElseIf (game.Data.RuleVar(340) = 1 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(i).NavyCap >= auto1(game.Data.UnitObj(tnr).Map).Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Weight Then
                                                r = 1
                                                game.EditObj.TempValue = auto1
                                            ElseIf (game.Data.RuleVar(340) = 0 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(i).LandCap >= auhq(game.Data.UnitObj(tnr).Map).Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Weight Then
                                                r = 0
                                                game.EditObj.TempValue = auhq
                                            End If
                                            game.EditObj.TempValue2 = game.EditObj.TempValue.Clone
                                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).MoveType, game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater, game.Data.SFObj(sfnr).Ap, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                            If game.EditObj.TempValue(game.Data.UnitObj(tnr).Map).Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) <= game.Data.SFObj(sfnr).Ap Then
                                                r = -1
                                            End If
                                            game.EditObj.TempValue = game.EditObj.TempValue2

                                        End If

                                        ' If no theater has capacity and the subformation cannot
                                        ' reach by itself, nothing is returned for this key, and
                                        ' unlike the send loop no amount is recorded.
                                        If r > -2 Then
                                            AddPLog("(RETURN) transfer 1 " & game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name & " FROM " & game.Data.UnitObj(tnr).Name & ", landcap=" & Str(game.Data.UnitObj(i).LandCap) & ", railcap=" & Str(game.Data.UnitObj(i).AirCap) & ", seacap=" & Str(game.Data.UnitObj(i).NavyCap))
                                            mp = game.Data.SFObj(sfnr).Type
                                            If r = -1 Then
                                                DoTransfer(tnr, i, 0, sfnr, 1, True, False, -1, True)
                                            Else
                                                ' The transfer runs from the target to the HQ; in
                                                ' the theater form, i is passed where the send loop
                                                ' passes -1.
                                                DoTransfer(tnr, i, r, sfnr, 1, False, False, i, True)
                                            End If
                                            ' Logs 3 and 8 record a completed return on the target
                                            ' and the HQ; log 4 on the target records a loss in
                                            ' transit.
                                            If game.EditObj.TransferLostQty < 1 Then
                                                game.Data.UnitObj(tnr).AddLog(3, auhw1.Id(mm), auhw1.Data2(mm), game.Data.SFTypeObj(mp).PowerPts) '(return)
                                                game.Data.UnitObj(i).AddLog(8, auhw1.Id(mm), auhw1.Data2(mm), game.Data.SFTypeObj(mp).PowerPts) '(return)
                                            Else
                                                game.Data.UnitObj(tnr).AddLog(4, auhw1.Id(mm), auhw1.Data2(mm), game.Data.SFTypeObj(mp).PowerPts) '(return)
                                            End If

                                            ' One return per target per pass; the surplus is
                                            ' recomputed from the target's forces in the next
                                            ' pass.
                                            k = 1
                                            Exit For
                                        End If

                                    End If
                                Next


                            Next
                        End While

                    End If
                End If
            Next
        Next
        ' Both TempValue buffers are re-dimensioned once all HQs are done; auto1, auto2 and auhq
        ' are local and live only for this call.
        game.HandyFunctionsObj.RedimTempValue(9999)
        game.HandyFunctionsObj.RedimTempValue2(9999)
        ' Writes the pseudo log started at the top under the name autoreinforcelog.
        WritePLog("autoreinforcelog")


    End Sub

End Class
