Imports WindowsApplication1.HandyFunctionsClass
Imports WindowsApplication1.ModuleRegime
Imports WindowsApplication1.ModuleUnit
Imports WindowsApplication1.ModuleMapSpecific
Imports WindowsApplication1.ModuleGeneral
Imports WindowsApplication1.ModuleBattleNew
Imports System.Math
Imports Microsoft.VisualBasic
Imports WindowsApplication1.ModuleHistorical


Partial Public Class NewAIClass


    Public Sub MakeGroups(ByVal tlog As Boolean)

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("MAKE GROUPS:")

        ' Indexed by area number, 0 to AreaCount. Entries default to 0, and KampfgruppeGroup is
        ' reset to -1 only in the new-groups branch.
        Dim KampfgruppeCurrentlyExists(AreaCount) As Integer
        Dim KampfgruppeGroup(AreaCount) As Integer
        Dim WideController(AreaCount) As Integer

        ' Sized from GroupCounter as it stands on entry, before it is reloaded or reset below.
        ReDim CorpsSource(GroupCounter)

        ' -1 means no group controls the area. Index 0 is never read, since area values below 1
        ' are treated as no area.
        For f = 1 To AreaCount
            WideController(f) = -1
        Next f

        '////////////////////////  GET THE GROUP INFO IF A PREVIOUS ROUND IS DETAILED IN MEMORY ////////////////
        'if any groups have been left in memory, this is the place to import and use them again

        If game.Data.RegimeObj(game.Data.Turn).AIGroupCounter > 0 Then

            ' AIGroupCounter is the highest group index, not a count; the arrays and loop run 0 to
            ' it inclusive.
            GroupCounter = game.Data.RegimeObj(game.Data.Turn).AIGroupCounter

            ReDim GroupType(GroupCounter)
            ReDim GroupHis(GroupCounter)
            ReDim GroupName(GroupCounter)
            ReDim GroupAttack(GroupCounter)
            ReDim GroupDefend(GroupCounter)
            ReDim GroupFallBack(GroupCounter)
            ReDim GroupFollowUp(GroupCounter)

            ReDim TempGroupTarget(GroupCounter)
            ReDim CorpsLoc(GroupCounter)

            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("IMPORT GROUPS FROM REGIME MEMORY")
            For f = 0 To GroupCounter
                GroupType(f) = game.Data.RegimeObj(game.Data.Turn).AIGroupType(f)
                GroupName(f) = game.Data.RegimeObj(game.Data.Turn).AIGroupName(f)
                GroupHis(f) = game.Data.RegimeObj(game.Data.Turn).AIGroupHis(f)
                GroupAttack(f) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(f)
                GroupDefend(f) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(f)
                GroupFollowUp(f) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(f)
                GroupFallBack(f) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(f)


                If tlog = True Then AddLog(Trim(Str(f)) & ", " & GroupName(f) & ", Type=" & Trim(Str(GroupType(f))))
            Next f


            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("RESET UNITS THAT ARE SET TO NON-EXISTING GROUP")

            For f = 0 To game.Data.UnitCounter
                If GetRegime(game.Data.UnitObj(f).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(f).PreDef = -1 Then
                        ' A group index past the imported count no longer exists, so the unit
                        ' becomes unassigned and is regrouped below.
                        If game.Data.UnitObj(f).AIGroup > GroupCounter Then
                            game.Data.UnitObj(f).AIGroup = -1
                            If tlog = True Then AddLog(game.Data.UnitObj(f).Name & " has been reset to group -1")
                        End If
                        'also reset the HQ if this unit's HQ no longer belongs to this regime
                        Dim qHQ As Integer = game.Data.UnitObj(f).HQ
                        ' Drops an HQ link to a unit now held by another regime, so that unit's
                        ' group is not used.
                        If qHQ > -1 Then
                            If GetRegime(game.Data.UnitObj(qHQ).Regime) <> GetGameDataTurn() Then
                                game.Data.UnitObj(f).HQ = -1
                            End If
                        End If
                    End If

                End If
            Next f

            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("REMOVE GROUPS DUE TO NO UNITS LEFT ASSIGNED TO IT")

            ' Walks from the top down, so the shift below only moves groups that have already been
            ' checked and none is skipped.
            For f = GroupCounter To 0 Step -1
                Dim HQunit As Integer = GetGroupHQ(f)
                If HQunit = -1 Then
                    If tlog = True Then AddLog(Trim(Str(f)) & ", " & GroupName(f) & " is being removed.")

                    'shift all groups that are higher than this group down by 1
                    For g = f To GroupCounter - 1
                        ' The shift leaves the top slot stale; it is cut off by the ReDim Preserve
                        ' after the kampfgruppe pass.
                        GroupType(g) = GroupType(g + 1)
                        GroupName(g) = GroupName(g + 1)
                        GroupAttack(g) = GroupAttack(g + 1)
                        GroupDefend(g) = GroupDefend(g + 1)
                        GroupFallBack(g) = GroupFallBack(g + 1)
                        GroupFollowUp(g) = GroupFollowUp(g + 1)
                        GroupHis(g) = GroupHis(g + 1)
                    Next g

                    GroupCounter = GroupCounter - 1

                    For g = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(g).PreDef = -1 Then
                            ' Units in any group above the removed index are renumbered down
                            ' by one, so their group numbers keep matching the shifted arrays. A
                            ' unit in the removed group itself becomes unassigned.
                            If game.Data.UnitObj(g).AIGroup = f And GetRegime(game.Data.UnitObj(g).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(g).AIGroup = -1
                            ElseIf game.Data.UnitObj(g).AIGroup > f And GetRegime(game.Data.UnitObj(g).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(g).AIGroup = game.Data.UnitObj(g).AIGroup - 1
                            End If
                        End If
                    Next g
                End If
            Next f


        Else



            '////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
            '///////////////////// CREATE NEW GROUPS IF NO PREVIOUS INFO HAS BEEN STORED             ////////////////////////////////
            '////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////


            If game.Data.Round <= 1 Then

                ' Sized by unit count, because each HQ unit founds at most one historical group.
                ReDim GroupType(game.Data.UnitCounter)
                ReDim GroupHis(game.Data.UnitCounter)
                ReDim GroupName(game.Data.UnitCounter)
                ReDim GroupAttack(game.Data.UnitCounter)
                ReDim GroupDefend(game.Data.UnitCounter)
                ReDim GroupFallBack(game.Data.UnitCounter)
                ReDim GroupFollowUp(game.Data.UnitCounter)

                ReDim TempGroupTarget(GroupCounter)
                ReDim CorpsLoc(GroupCounter)

                For f = 0 To AreaCount
                    KampfgruppeGroup(f) = -1
                Next f
                ' Starts at -1 so the first group created gets index 0.
                GroupCounter = -1
                For f = 0 To game.Data.UnitCounter
                    ' Clears every unit of this regime so the passes below rebuild all groups from
                    ' scratch.
                    If GetRegime(game.Data.UnitObj(f).Regime) = GetGameDataTurn() Then game.Data.UnitObj(f).AIGroup = -1
                Next f

            End If

        End If

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("START MAKING GROUPS AND ASSIGNING UNITS")

        ' First pass: each unassigned HQ with a historical entry founds its own group, so HQ
        ' groups exist before any unit is attached.
        For i = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(i).PreDef = -1 Then
                'create new kg from units in historical group
                If GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).AIGroup = -1 Then
                    If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).Historical > -1 Then
                        If game.Data.UnitObj(i).IsHQ = True Then
                            Dim q As Integer = game.Data.UnitObj(i).Historical
                            GroupCounter += 1
                            ReDim Preserve GroupType(GroupCounter)
                            ReDim Preserve GroupHis(GroupCounter)
                            ReDim Preserve GroupName(GroupCounter)
                            ReDim Preserve GroupAttack(GroupCounter)
                            ReDim Preserve GroupDefend(GroupCounter)
                            ReDim Preserve GroupFallBack(GroupCounter)
                            ReDim Preserve GroupFollowUp(GroupCounter)
                            GroupType(GroupCounter) = game.Data.HistoricalUnitObj(q).Type
                            GroupHis(GroupCounter) = q
                            GroupName(GroupCounter) = game.Data.UnitObj(i).Name
                            game.Data.UnitObj(i).AIGroup = GroupCounter

                            'get wide controller for this kg
                            Dim j As Integer = game.Data.UnitObj(i).X
                            Dim m As Integer = game.Data.UnitObj(i).Y
                            Dim wide As Integer = AreaMatrixWide(j, m)
                            ' Only groups of type 5 or lower claim a wide area. If two such HQs
                            ' share a wide area, the later unit index wins.
                            If wide > 0 And GroupType(GroupCounter) <= 5 Then
                                WideController(wide) = GroupCounter
                            End If

                            If tlog = True Then AddLog("(A) Created Historical Group on " & game.Data.UnitObj(i).Name & ", type=" & Trim(Str(GroupType(GroupCounter))))
                        End If
                    End If
                End If
            End If
            
        Next i


        'for all units that are not already assigned to a group
        For f = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(f).PreDef = -1 Then

                If game.Data.UnitObj(f).X > -1 And game.Data.UnitObj(f).PreDef = -1 And GetRegime(game.Data.UnitObj(f).Regime) = GetGameDataTurn() Then

                    If game.Data.UnitObj(f).AIGroup = -1 Then

                        '------------------ CASE 2: If unit has a HQ and that HQ belongs to an active group, then ------------------
                        Dim e As Integer = game.Data.UnitObj(f).HQ

                        'actually, if the unit is itself an HQ, then ignore this part of the code
                        If game.Data.UnitObj(f).IsHQ = True Then e = -1

                        If e > -1 Then
                            'if hq has been assigned to a group and that group is an HQ only at this stage ALSO add SFs if there are any
                            If game.Data.UnitObj(e).AIGroup > -1 Then

                                ' The unit joins only if its HQ's group is type 5 or lower, or the
                                ' unit itself has air support.
                                If GroupType(game.Data.UnitObj(e).AIGroup) <= 5 Or game.HandyFunctionsObj.HasUnitAirSF(f, False, False, False) = True Then
                                    'add this unit to group of this hq
                                    Dim hu As Integer = game.Data.UnitObj(e).Historical

                                    If hu > -1 Then

                                        ' The group is found through the HQ's historical index,
                                        ' not through the HQ unit's own AIGroup.
                                        Dim p As Integer = GetGroup(hu)

                                        If p > -1 Then

                                            '90710 added a loose check to make sure that the unit is located in same narrow area
                                            'whether adjacent groups are added is up in the AI routine
                                            '2009-04-30

                                            Dim ux As Integer = game.Data.UnitObj(f).X
                                            Dim uy As Integer = game.Data.UnitObj(f).Y
                                            Dim hx As Integer = game.Data.UnitObj(e).X
                                            Dim hy As Integer = game.Data.UnitObj(e).Y

                                            Dim g As Integer = 0

                                            ' Any one test is enough: same wide area, a
                                            ' narrow/wide match either way, within 5 hexes, or the
                                            ' unit has air support. Narrow is never compared with
                                            ' narrow here.
                                            If AreaMatrixWide(ux, uy) = AreaMatrixWide(hx, hy) Then g = 1
                                            If AreaMatrixNarrow(ux, uy) = AreaMatrixWide(hx, hy) Then g = 1
                                            If AreaMatrixWide(ux, uy) = AreaMatrixNarrow(hx, hy) Then g = 1
                                            If game.HandyFunctionsObj.Distance(ux, uy, 0, hx, hy, 0, 9999) <= 5 Then g = 1
                                            If game.HandyFunctionsObj.HasUnitAirSF(f, False, False, False) = True Then g = 1

                                            If g = 1 Then
                                                If tlog = True Then AddLog("(A2) " & game.Data.UnitObj(f).Name & " has been added to group " & Trim(Str(p)) & " of HQ: " & game.Data.UnitObj(e).Name)
                                                game.Data.UnitObj(f).AIGroup = p

                                            End If
                                        End If
                                    End If
                                End If 'added SFs
                            End If
                        Else
                            ' Only units with no HQ at all reach the wide controller. A unit whose
                            ' HQ exists but failed the checks above stays at -1 for the later
                            ' passes.
                            If game.Data.UnitObj(f).HQ = -1 And game.Data.UnitObj(f).IsHQ = False Then

                                'put arealoc in w
                                Dim w As Integer = AreaMatrixWide(game.Data.UnitObj(f).X, game.Data.UnitObj(f).Y)
                                ' Falls back to the narrow area when the hex has no wide area.
                                If w < 1 Then w = AreaMatrixNarrow(game.Data.UnitObj(f).X, game.Data.UnitObj(f).Y)
                                If w > 0 Then
                                    'give that unit the same wide control group as its area
                                    If WideController(w) > -1 Then game.Data.UnitObj(f).AIGroup = WideController(w)
                                End If

                            End If
                        End If

                    End If

                End If
            End If
        Next f


        'so now, groups all exist with or without having HQ's within them

        'assign remaining units to the groups of type 5 or lower
        For g = 0 To GroupCounter
            ' Groups are visited in index order and only unassigned units are taken. A
            ' lower-numbered group gets first claim on a unit that qualifies for several.
            If GroupType(g) <= 5 Then
                Dim p As Integer = GetGroupHQ(g)
                If p > -1 Then
                    For f = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(f).PreDef = -1 Then
                            If game.Data.UnitObj(f).X > -1 And GetRegime(game.Data.UnitObj(f).Regime) = GetGameDataTurn() And game.Data.UnitObj(f).PreDef = -1 Then
                                If game.Data.UnitObj(f).AIGroup = -1 And game.Data.UnitObj(f).IsHQ = False Then
                                    Dim x As Integer = game.Data.UnitObj(f).X
                                    Dim y As Integer = game.Data.UnitObj(f).Y
                                    Dim w As Integer = game.Data.UnitObj(p).X
                                    Dim z As Integer = game.Data.UnitObj(p).Y
                                    Dim include As Integer = 0
                                    If AreaMatrixWide(x, y) = AreaMatrixWide(w, z) Then include = 1
                                    If AreaMatrixNarrow(x, y) = AreaMatrixWide(w, z) Then include = 1
                                    If AreaMatrixWide(x, y) = AreaMatrixNarrow(w, z) Then include = 1

                                    'kampfgruppe units are included as long as the hq unit is within range, air support always
                                    If GroupType(g) = 1 And game.HandyFunctionsObj.Distance(x, y, 0, w, z, 0, 9999) <= 5 Then include = 1
                                    If game.HandyFunctionsObj.HasUnitAirSF(f, False, False, False) = True Then include = 1


                                    If include = 1 Then
                                        game.Data.UnitObj(f).AIGroup = g
                                        If tlog = True Then AddLog("(B) " & game.Data.UnitObj(f).Name & " has been added to group: " & Trim(Str(g)) & ", " & GroupName(g))
                                    End If
                                End If
                            End If
                        End If
                    Next f
                End If
            End If
        Next g

        'register the narrow areas that already hold a kampfgruppe with an HQ
        For g = 0 To GroupCounter
            ' If two kampfgruppen have HQs in the same narrow area, the higher index wins the
            ' area.
            If GroupType(g) = 1 Then
                Dim p As Integer = GetGroupHQ(g)
                If p > -1 Then
                    Dim w As Integer = AreaMatrixNarrow(game.Data.UnitObj(p).X, game.Data.UnitObj(p).Y)
                    ' Area 0 is registered here, but the next pass skips units whose area is below
                    ' 1, so that entry is never read.
                    If w > -1 Then
                        KampfgruppeGroup(w) = g
                        KampfgruppeCurrentlyExists(w) = 1
                    End If
                End If
            End If
        Next

        'now with these groups in place, add all the rest of the units to that free standing group, or create new groups.
        'if no narrow area group exists, create it here
        'set that new group to be a kg and give it an historical value of -1
        'and name it

        For f = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(f).PreDef = -1 Then
                If game.Data.UnitObj(f).X > -1 And game.Data.UnitObj(f).PreDef = -1 And GetRegime(game.Data.UnitObj(f).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(f).AIGroup = -1 Then
                        Dim x As Integer = game.Data.UnitObj(f).X
                        Dim y As Integer = game.Data.UnitObj(f).Y
                        ' This pass looks up narrow first and falls back to wide, the reverse of
                        ' the wide-controller lookup above.
                        Dim w As Integer = AreaMatrixNarrow(x, y)         'no need to get wide...
                        If w < 1 Then w = AreaMatrixWide(x, y)
                        If w > 0 Then

                            ' The first unassigned unit in an area without a kampfgruppe founds
                            ' one. Later units in that area join it through KampfgruppeGroup.
                            If KampfgruppeCurrentlyExists(w) = 0 Then        'then create the group here
                                GroupCounter += 1

                                ' Arrays grow one slot at a time, because they may be smaller than
                                ' the number of groups this pass creates.
                                ReDim Preserve GroupType(GroupCounter)
                                ReDim Preserve GroupHis(GroupCounter)
                                ReDim Preserve GroupName(GroupCounter)
                                ReDim Preserve GroupAttack(GroupCounter)
                                ReDim Preserve GroupDefend(GroupCounter)
                                ReDim Preserve GroupFallBack(GroupCounter)
                                ReDim Preserve GroupFollowUp(GroupCounter)

                                GroupType(GroupCounter) = 1
                                GroupHis(GroupCounter) = -1
                                GroupName(GroupCounter) = "KAMPFGRUPPE " & GetAreaName(w, False)
                                game.Data.UnitObj(f).AIGroup = GroupCounter
                                KampfgruppeCurrentlyExists(w) = 1
                                KampfgruppeGroup(w) = GroupCounter
                                If tlog = True Then AddLog("(C) " & game.Data.UnitObj(f).Name & " has been used to base a kampfgruppe on: " & Trim(Str(GroupCounter)) & " , " & GroupName(GroupCounter))
                            Else
                                ' Both kampfgruppe arrays are always set together, so this holds
                                ' whenever the area is marked as existing.
                                If KampfgruppeGroup(w) > -1 Then
                                    game.Data.UnitObj(f).AIGroup = KampfgruppeGroup(w)
                                    If tlog = True Then AddLog("(C) " & game.Data.UnitObj(f).Name & " is added to existing kampfgruppe: " & Trim(Str(KampfgruppeGroup(w))) & " , " & GroupName(KampfgruppeGroup(w)))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next f


        'remaining units may be SF... no need to do SF assignment though... only for bombard ship is needed, but will just be attached to the last group ,
        'or lowest level group in that case
        If GroupCounter > -1 Then
            ' Trims the arrays to exactly GroupCounter + 1 entries. This drops the spare slots
            ' from the round-1 sizing and the stale tail left by removed groups. With no groups,
            ' the arrays keep their old size.
            ReDim Preserve GroupType(GroupCounter)
            ReDim Preserve GroupHis(GroupCounter)
            ReDim Preserve GroupName(GroupCounter)
            ReDim Preserve GroupAttack(GroupCounter)
            ReDim Preserve GroupDefend(GroupCounter)
            ReDim Preserve GroupFallBack(GroupCounter)
            ReDim Preserve GroupFollowUp(GroupCounter)
        End If

        '/////////////////////////////////////////////////// CREATE ALL CORP ARRAYS ///////////////////////////////
        ReDim CorpsStrength(GroupCounter)
        ReDim CorpsAirStrength(GroupCounter)
        ReDim CorpsTempAirStrength(GroupCounter)

    End Sub


End Class
