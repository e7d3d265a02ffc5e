' Rebuilds the AI's corps groups for the regime whose turn it is, working on group arrays indexed
' from 0 to GroupCounter and on each unit's AIGroup and TempGroup. It first floods a
' FriendlySupply flag outward from supply sources through friendly areas, then counts and weighs
' each group's combat units. It then merges matching groups, carves alarm groups and attack
' detachments out of donor corps next to hostile areas, and moves the units of large type-above-5
' groups into a new reinforcement group. Every merge or split must keep the parallel group arrays
' and the unit index fields in step, so the steps run in that fixed order before a closing log
' dump.
Partial Public Class NewAIClass

    Public Sub ReOrderGroups()
        Dim tempa, tempb, tempcount As Integer
        Dim i, A, B, C, D, E, F As Integer
        Dim TempC, TempD, TempE, TempF, TempG, TempH As Integer
        Dim tempf1 As Single
        Dim Possible As Integer

        ' Per-group count of non-HQ category-1 units, sized to match the group arrays; it is
        ' resized with them and recounted after merges shift the indices.
        Dim GroupCorps(GroupCounter) As Integer
        ' ReDim without Preserve zeroes every entry, so the strength totals below start from
        ' nothing on each call.
        ReDim CorpsStrength(GroupCounter)

        ' Called before any unit scan; the counting and splitting loops below filter on each
        ' unit's TempCategory.
        MakeTempCategories(False)

        ' Both flags start at 0 for every area, so an area is treated as supplied only if the
        ' flood below reaches it.
        ReDim FriendlySupply(AreaCount), EnemySupply(AreaCount)

        ' With rule 335 set, supply sources come from four 4-slot records in the regime's slots
        ' starting at that rule's value R; for record i = 2 the slots are R+8 and R+9 for the
        ' matrix coordinates and R+11 for the enable flag.
        If game.Data.RuleVar(335) > 0 Then 'areamatrix


            tempcount = 0
            For i = 0 To 3

                ' The fourth slot of a record acts as its on switch; a record whose flag is 0 or
                ' below is skipped.
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + i * 4) > 0 Then
                    tempa = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4))
                    If tempa > 0 Then
                        ' Only a looked-up area owned by the current regime becomes a source; it
                        ' gets layer 1 in atemp2 and is marked as supplied.
                        If tempa > 0 And GetRegime(AreaOwner(tempa)) = GetGameDataTurn() Then
                            tempcount = 1
                            atemp2(tempa) = 1
                            FriendlySupply(tempa) = 1
                        End If
                    End If
                    tempb = 0
                End If
            Next
        Else

            ' Without the area matrix, every area the supply-source test accepts for this turn
            ' seeds the flood at layer 1.
            For A = 0 To AreaCount

                If IsAreaSupplySource(A, game.Data.Turn) = True Then
                    tempcount = 1
                    atemp2(A) = 1
                    FriendlySupply(A) = 1
                End If
            Next
        End If

        ' Breadth-first flood over atemp2 layers: each pass expands only the areas whose value
        ' equals tempb, and their newly reached neighbours get one more. For example, a source at
        ' layer 1 gives a friendly neighbour 2, and the next pass expands that neighbour. The loop
        ' ends once a pass marks nothing new.
        While tempcount = 1
            tempcount = 0
            ' tempb advances one layer per pass, so the first pass expands layer 1.
            tempb = tempb + 1

            For A = 1 To AreaCount

                ' Areas of other layers are ignored in this pass; that keeps each area expanded
                ' once and stops revisits of already reached ones.
                If atemp2(A) = tempb Then
                    For i = 0 To AreaSupplyBorderCount(A)

                        B = AreaSupplyBorderEither(A, i)

                        ' A non-zero atemp2 means the area already has a layer, so it is never
                        ' relabelled.
                        If atemp2(B) = 0 Then

                            ' A neighbour is reached only across a narrow border or a sea
                            ' connection, never back to itself.
                            If (AreaNarrowBorder(A, B) > 0 Or AreaSeaConnect(A, B) = True) And A <> B Then

                                ' Supply spreads only into areas owned by the current regime;
                                ' enemy or neutral neighbours stop the flood.
                                If GetRegime(AreaOwner(B)) = GetGameDataTurn() Then
                                    atemp2(B) = atemp2(A) + 1
                                    tempcount = 1
                                    FriendlySupply(B) = 1
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End While


        ' A unit may carry an AIGroup index above GroupCounter. Before any array is indexed by
        ' AIGroup, every group array grows to the largest such index, so the counting loop below
        ' cannot run past an array end.
        For A = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(A).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(A).Regime) = GetGameDataTurn() And game.Data.UnitObj(A).AIGroup > -1 And game.Data.UnitObj(A).IsHQ = False Then
                    If game.Data.UnitObj(A).TempCategory = 1 Then

                        If game.Data.UnitObj(A).AIGroup > GroupCounter Then

                            GroupCounter = game.Data.UnitObj(A).AIGroup

                            ' Preserve keeps the existing group data; the new slots start at
                            ' default values.
                            ReDim Preserve GroupName(GroupCounter), GroupType(GroupCounter), GroupHis(GroupCounter), GroupAttack(GroupCounter), GroupDefend(GroupCounter), GroupFallBack(GroupCounter), GroupFollowUp(GroupCounter)
                            ReDim Preserve CorpsSource(GroupCounter), CorpsTarget(GroupCounter), CorpsLandStrength(GroupCounter), CorpsStrength(GroupCounter), CorpsEngineer(GroupCounter), CorpsStance(GroupCounter), GroupCorps(GroupCounter), CorpsStartLoc(GroupCounter)
                        End If
                    End If
                End If
            End If
        Next


        ' Tallies the unit count and power of each combat group. A unit with a TempGroup is
        ' credited to that group instead of its AIGroup, so temporarily attached units count where
        ' they currently serve.
        For A = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(A).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(A).Regime) = GetGameDataTurn() And game.Data.UnitObj(A).AIGroup > -1 And game.Data.UnitObj(A).IsHQ = False Then
                    If game.Data.UnitObj(A).TempCategory = 1 Then

                        If game.Data.UnitObj(A).TempGroup = -1 Then
                            GroupCorps(game.Data.UnitObj(A).AIGroup) += 1
                            CorpsStrength(game.Data.UnitObj(A).AIGroup) = CorpsStrength(game.Data.UnitObj(A).AIGroup) + GetUnitPower(A, False, -1, -1, -1, -1, False, 10, False, False, False)
                        Else
                            GroupCorps(game.Data.UnitObj(A).TempGroup) += 1
                            CorpsStrength(game.Data.UnitObj(A).TempGroup) = CorpsStrength(game.Data.UnitObj(A).TempGroup) + GetUnitPower(A, False, -1, -1, -1, -1, False, 10, False, False, False)
                        End If

                    End If

                End If
            End If
        Next


        ' Refreshes each area's owner from the regime of the hex at its centre. This runs after
        ' the supply flood, so the flood used the owners from before this refresh.
        For A = 1 To AreaCount

            AreaOwner(A) = game.Data.MapObj(0).HexObj(AreaCenter(A).X, AreaCenter(A).Y).Regime
        Next

        ' Walks the groups downward; after a merge the arrays above RemoveGroup shift down one,
        ' and lower indices still to be visited are not moved.
        For A = GroupCounter To 0 Step -1

            ' Only groups of type below 5 start a merge, or type 5 too when rule 800 equals 1.
            If GroupType(A) < 5 Or (GroupType(A) <= 5 And game.Data.RuleVar(800) = 1) Then


                For B = 0 To GroupCounter

                    ' A partner must share the source area, be another group and have type 5 or
                    ' less.
                    If CorpsSource(A) = CorpsSource(B) And A <> B And GroupType(B) <= 5 Then
                    Else
                        Continue For
                    End If

                    ' Merges that would give one group more than 40 units are refused.
                    If GroupCorps(A) + GroupCorps(B) > 40 Then Continue For

                    ' Target and starting location must both match as well, so only groups on the
                    ' same operation combine.
                    If CorpsTarget(A) = CorpsTarget(B) And CorpsStartLoc(A) = CorpsStartLoc(B) Then
                    Else
                        Continue For
                    End If

                    Dim Sure As Integer
                    Dim Spet As Integer
                    Spet = 1

                    Sure = 1


                    If Sure = 1 Then

                        'Now finally if we have come this far let's just finally make sure both Corps have a HQ..
                        Dim TempHQA As Integer
                        Dim RemoveGroup As Integer
                        Dim KeepGroup As Integer


                        ' A partner of type below 5 is absorbed into A; otherwise A is absorbed
                        ' into the type-5 partner. For example, A type 2 and B type 5 keeps B.
                        If GroupType(B) < 5 Then
                            RemoveGroup = B
                            KeepGroup = A
                        Else
                            RemoveGroup = A
                            KeepGroup = B
                        End If


                        ' A merge needs the kept group to have an HQ (index above -1) whose
                        ' no-split test is false; otherwise this partner is skipped.
                        TempHQA = GetGroupHQ(KeepGroup)

                        If TempHQA > -1 Then

                            If HasThisHQNoSplit(TempHQA) = False Then
                                AddLog("REMOVING group " + GroupName(RemoveGroup) + " by adding it to " + GroupName(KeepGroup))
                                ' The unit count moves across at once; strength is added after the
                                ' unit loops.
                                GroupCorps(KeepGroup) += GroupCorps(RemoveGroup)

                                For C = 0 To game.Data.UnitCounter

                                    If game.Data.UnitObj(C).PreDef = -1 Then
                                        ' Units of the removed group, and units of the kept group
                                        ' that were only on loan to the removed group, become
                                        ' plain members of the kept group.
                                        If game.Data.UnitObj(C).AIGroup = RemoveGroup Or (game.Data.UnitObj(C).AIGroup = KeepGroup And game.Data.UnitObj(C).TempGroup = RemoveGroup) Then

                                            If GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() And game.Data.UnitObj(C).PreDef = -1 Then
                                                game.Data.UnitObj(C).AIGroup = KeepGroup
                                                game.Data.UnitObj(C).TempGroup = -1

                                                ' Merged units take over the orders and flank
                                                ' settings of the kept group's HQ, so the whole
                                                ' group acts on one plan.
                                                game.Data.UnitObj(C).AIAttack = game.Data.UnitObj(TempHQA).AIAttack

                                                game.Data.UnitObj(C).AIDefend = game.Data.UnitObj(TempHQA).AIDefend
                                                game.Data.UnitObj(C).AIFollowup = game.Data.UnitObj(TempHQA).AIFollowup
                                                game.Data.UnitObj(C).AIFallback = game.Data.UnitObj(TempHQA).AIFallback
                                                game.Data.UnitObj(C).AIAttackStyle = game.Data.UnitObj(TempHQA).AIAttackStyle
                                                game.Data.UnitObj(C).AILeftFlank = game.Data.UnitObj(TempHQA).AILeftFlank
                                                game.Data.UnitObj(C).AIRightFlank = game.Data.UnitObj(TempHQA).AIRightFlank
                                            End If
                                        End If
                                    End If
                                Next

                                ' Units of other groups that were on loan to the removed group
                                ' lose that TempGroup, because the index is about to disappear.
                                For C = 0 To game.Data.UnitCounter

                                    If game.Data.UnitObj(C).PreDef = -1 Then
                                        If game.Data.UnitObj(C).AIGroup <> KeepGroup And game.Data.UnitObj(C).TempGroup = RemoveGroup Then
                                            If GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() And game.Data.UnitObj(C).PreDef = -1 Then

                                                game.Data.UnitObj(C).TempGroup = -1
                                            End If
                                        End If
                                    End If
                                Next


                                CorpsStrength(KeepGroup) = CorpsStrength(KeepGroup) + CorpsStrength(RemoveGroup)

                                ' Shifts every group array above RemoveGroup down one slot so the
                                ' list stays contiguous. The arrays keep their size and only
                                ' GroupCounter shrinks.
                                For C = RemoveGroup To GroupCounter - 1


                                    GroupType(C) = GroupType(C + 1)
                                    GroupName(C) = GroupName(C + 1)
                                    GroupHis(C) = GroupHis(C + 1)
                                    CorpsTarget(C) = CorpsTarget(C + 1)
                                    CorpsSource(C) = CorpsSource(C + 1)
                                    CorpsStrength(C) = CorpsStrength(C + 1)
                                    CorpsEngineer(C) = CorpsEngineer(C + 1)
                                    CorpsStance(C) = CorpsStance(C + 1)
                                    CorpsStartLoc(C) = CorpsStartLoc(C + 1)
                                    CorpsLandStrength(C) = CorpsLandStrength(C + 1)
                                    GroupCorps(C) = GroupCorps(C + 1)
                                    GroupAttack(C) = GroupAttack(C + 1)
                                    GroupDefend(C) = GroupDefend(C + 1)
                                    GroupFallBack(C) = GroupFallBack(C + 1)
                                    GroupFollowUp(C) = GroupFollowUp(C + 1)
                                Next

                                ' From here, indices above RemoveGroup are one lower, so the unit
                                ' fields below must be renumbered to match.
                                GroupCounter -= 1

                                For C = 0 To game.Data.UnitCounter

                                    If game.Data.UnitObj(C).PreDef = -1 Then
                                        ' With >=, units now in a kept group above the removed one
                                        ' follow its shift. Example: keep 3 and remove 1, so the
                                        ' merged units set to 3 become 2, where group 3 now sits.
                                        If game.Data.UnitObj(C).AIGroup >= RemoveGroup And GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(C).AIGroup = game.Data.UnitObj(C).AIGroup - 1
                                        End If
                                        ' A strict > is enough here: every TempGroup equal to
                                        ' RemoveGroup was already cleared to -1 above.
                                        If game.Data.UnitObj(C).TempGroup > RemoveGroup And GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(C).TempGroup = game.Data.UnitObj(C).TempGroup - 1
                                        End If

                                        ' Flank references to group indices are renumbered the
                                        ' same way, so they still name the same neighbour group
                                        ' after the shift.
                                        If game.Data.UnitObj(C).AILeftFlank >= RemoveGroup And GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(C).AILeftFlank = game.Data.UnitObj(C).AILeftFlank - 1
                                        End If
                                        If game.Data.UnitObj(C).AIRightFlank >= RemoveGroup And GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(C).AIRightFlank = game.Data.UnitObj(C).AIRightFlank - 1
                                        End If
                                    End If
                                Next

                                ' After one merge, the search for partners of this A stops and the
                                ' outer loop moves to the next lower index.
                                GoTo BreakSpot
                            End If
                        End If



                    End If
                Next
            End If
BreakSpot:
        Next

        ' The counts are rebuilt from the units because merges and index shifts have made the
        ' earlier tallies stale.
        For A = 0 To GroupCounter
            GroupCorps(A) = 0
        Next

        For A = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(A).PreDef = -1 Then

                If GetRegime(game.Data.UnitObj(A).Regime) = GetGameDataTurn() And game.Data.UnitObj(A).AIGroup > -1 And game.Data.UnitObj(A).IsHQ = False Then
                    If game.Data.UnitObj(A).TempCategory = 1 Then

                        If game.Data.UnitObj(A).TempGroup = -1 Then
                            GroupCorps(game.Data.UnitObj(A).AIGroup) += 1
                        Else
                            GroupCorps(game.Data.UnitObj(A).TempGroup) += 1
                        End If

                    End If
                End If
            End If
        Next

        'Ok, now org the temp groups

        'As long as it's defensive in nature we split any separate area attacks into their own corps...

        If game.Data.RuleVar(827) = 0 Or (game.Data.RuleVar(827) = 2 And Attacker = True) Then


            ' Alarm groups run when rule 827 is 0, or when it is 2 and this side is the attacker.
            ' For each friendly area E, it looks for hostile areas F that touch E.
            For E = 1 To AreaCount

                If GetRegime(AreaOwner(E)) = GetGameDataTurn() Then

                    For F = 1 To AreaCount

                        ' F must have a starting enemy value above 0 and a real owner, and it must
                        ' have the same supply flag as E, so a supplied E is only paired with a
                        ' supplied F.
                        If AreaStartEnemy(F) > 0 And AreaOwner(F) > -1 And FriendlySupply(F) = FriendlySupply(E) Then

                            ' A narrow border is required, so a sea-only link does not trigger an
                            ' alarm group.
                            If AreaNarrowBorder(E, F) > 0 And game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, AreaOwner(F)) Then

                                Possible = 0

                                ' If any group already uses E as source, target or starting
                                ' location, E is covered and no alarm group is made.
                                For C = 0 To GroupCounter

                                    If CorpsSource(C) = E Or CorpsTarget(C) = E Or CorpsStartLoc(C) = E Then
                                        Possible = 1

                                    End If
                                Next

                                If Possible = 0 Then

                                    Dim SourceList As New SimpleList

                                    For C = 0 To GroupCounter

                                        ' A donor group must have a source area, positive strength
                                        ' and more than 3 units.
                                        If CorpsSource(C) > -1 And CorpsStrength(C) > 0 And GroupCorps(C) > 3 Then


                                            ' Groups whose HQ refuses splitting, and groups
                                            ' already holding temporary units, are never used as
                                            ' donors.
                                            If HasThisHQNoSplit(GetGroupHQ(C)) = False Then


                                                If GetAbsoluteTempUnits(C) < 1 Then

                                                    ' AreaSteps gives the distance in areas from the
                                                    ' donor's source to E. Attackers accept donors
                                                    ' exactly 1 step away; defenders accept 1 or 2
                                                    ' steps.
                                                    TempD = AreaSteps(CorpsSource(C), E)


                                                    If TempD > 0 And ((TempD <= 1 And Attacker = True) Or (TempD <= 2 And Attacker = False)) Then

                                                        TempE = CorpsStrength(C)
                                                        ' The weight is strength times steps. For example,
                                                        ' strength 300 at 2 steps gives 600, and strength
                                                        ' 500 at 1 step gives 500.
                                                        SourceList.Add(C, TempE * TempD, 0, 0, 0, 0, 0, True)
                                                    End If
                                                End If


                                            End If
                                        End If
                                    Next

                                    If SourceList.Counter > -1 Then

                                        SourceList.Sort()
                                        ' The donor is the entry at index 0 after sorting by that
                                        ' weight.
                                        A = SourceList.Id(0)



                                        ' The new group is appended as the last index, with every
                                        ' group array grown by one slot.
                                        GroupCounter += 1

                                        ReDim Preserve GroupName(GroupCounter), GroupType(GroupCounter), GroupHis(GroupCounter), GroupAttack(GroupCounter), GroupDefend(GroupCounter), GroupFallBack(GroupCounter), GroupFollowUp(GroupCounter)
                                        ReDim Preserve CorpsSource(GroupCounter), CorpsTarget(GroupCounter), CorpsLandStrength(GroupCounter), CorpsStrength(GroupCounter), CorpsEngineer(GroupCounter), CorpsStance(GroupCounter), GroupCorps(GroupCounter), CorpsStartLoc(GroupCounter)


                                        ' The new group is type 1 and defends E with stance 1. It
                                        ' has no target and no historical link.
                                        GroupName(GroupCounter) = "ALARMGROUP " + GetAreaName(E, False)

                                        GroupType(GroupCounter) = 1
                                        GroupHis(GroupCounter) = -1
                                        CorpsSource(GroupCounter) = E
                                        CorpsTarget(GroupCounter) = -1
                                        CorpsStrength(GroupCounter) = 0
                                        CorpsStance(GroupCounter) = 1
                                        CorpsEngineer(GroupCounter) = False

                                        TempC = GroupCounter



                                        AddLog("SPLITTING group " + GroupName(A) + " and creating " + GroupName(TempC))


                                        Dim SplitList As New SimpleList

                                        ' Candidates are the donor's non-HQ units outside category
                                        ' 3.
                                        For C = 0 To game.Data.UnitCounter

                                            If game.Data.UnitObj(C).PreDef = -1 Then

                                                If GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() And game.Data.UnitObj(C).AIGroup = A And game.Data.UnitObj(C).IsHQ = False Then
                                                    'Add all but the hq to be reassigned...

                                                    If game.Data.UnitObj(C).TempCategory <> 3 Then
                                                        ' The weight is 100 times the hex distance to E's
                                                        ' centre, and category-1 units get a tenth of that.
                                                        ' For example, a distance of 4 gives 400, or 40 for
                                                        ' a category-1 unit.
                                                        TempD = 100 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(C).X, game.Data.UnitObj(C).Y, 0, AreaCenter(E).X, AreaCenter(E).Y, 0, 9999)

                                                        If game.Data.UnitObj(C).TempCategory = 1 Then
                                                            TempD = TempD / 10
                                                        End If
                                                        SplitList.Add(C, TempD, 0, 0, 0, 0, 0, True)
                                                    End If


                                                End If


                                            End If

                                        Next

                                        TempD = 0
                                        TempE = 0
                                        TempF = 0
                                        TempG = 0
                                        TempH = 0

                                        tempf1 = GetRatioOnArea(E)

                                        SplitList.Sort()

                                        If SplitList.Counter > -1 Then


                                            For C = 0 To SplitList.Counter
                                                ' Data1 marks units already moved, so a unit pulled
                                                ' in with a historical block is not taken again when
                                                ' its own turn in the list comes.
                                                If SplitList.Data1(C) <> 1 Then
                                                    TempE += 1


                                                    ' Units are taken while the power already moved is
                                                    ' at most a third of the donor's strength, and
                                                    ' double that power is at most the enemy on E. The
                                                    ' test runs before each addition, so the last unit
                                                    ' may overshoot. Example: donor 900 and enemy 400;
                                                    ' after two units of 150, TempD is 300 and 600 >
                                                    ' 400, so the next unit stops.
                                                    If TempD <= CorpsStrength(A) / 3 And TempD * 2 <= GetEnemyOnArea(E) Then



                                                        ' A unit with a historical link brings every unmoved
                                                        ' unit sharing that value, itself included, as one
                                                        ' block.
                                                        If game.Data.UnitObj(SplitList.Id(C)).Historical > -1 Then


                                                            For D = 0 To SplitList.Counter

                                                                If SplitList.Data1(D) <> 1 Then


                                                                    If game.Data.UnitObj(SplitList.Id(C)).Historical = game.Data.UnitObj(SplitList.Id(D)).Historical Then

                                                                        ' Inside the block the cap is checked again before
                                                                        ' each member, this time with a strict less-than on
                                                                        ' the enemy side.
                                                                        If TempD <= CorpsStrength(A) / 3 And TempD * 2 < GetEnemyOnArea(E) Then
                                                                            TempG += 1

                                                                            TempD = TempD + GetUnitPower(SplitList.Id(D), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                                            TempF = TempF + GetUnitPower(SplitList.Id(D), False, -1, -1, -1, -1, False, 10, False, False, False)

                                                                            AddLog("SPLITTING HIS.UNIT " + game.Data.UnitObj(SplitList.Id(D)).Name)

                                                                            ' A moved unit joins the new group, defends E and
                                                                            ' keeps no attack, follow-up, fallback or flank
                                                                            ' orders.
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIGroup = TempC
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIAttack = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIDefend = E
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIFollowup = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIFallback = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AILeftFlank = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIRightFlank = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIAttackStyle = 1
                                                                            SplitList.Data1(D) = 1
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                        Else


                                                            ' Power is summed twice: TempD drives the cap test,
                                                            ' and TempF is later taken off the donor.
                                                            TempD = TempD + GetUnitPower(SplitList.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                            TempF = TempF + GetUnitPower(SplitList.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                            TempG += 1

                                                            AddLog("SPLITTING UNIT " + game.Data.UnitObj(SplitList.Id(C)).Name)

                                                            game.Data.UnitObj(SplitList.Id(C)).AIGroup = TempC
                                                            game.Data.UnitObj(SplitList.Id(C)).AIAttack = -1
                                                            game.Data.UnitObj(SplitList.Id(C)).AIDefend = E
                                                            game.Data.UnitObj(SplitList.Id(C)).AIFollowup = -1
                                                            game.Data.UnitObj(SplitList.Id(C)).AIFallback = -1
                                                            game.Data.UnitObj(SplitList.Id(C)).AILeftFlank = -1
                                                            game.Data.UnitObj(SplitList.Id(C)).AIRightFlank = -1
                                                            game.Data.UnitObj(SplitList.Id(C)).AIAttackStyle = 1
                                                            SplitList.Data1(C) = 1

                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If


                                        ' If no unit moved, the appended slot is given up by
                                        ' lowering GroupCounter again.
                                        If TempG = 0 Then
                                            AddLog("IMMEDIATLY REMOVING AGAIN BCAUESE WE COULD FIND NO UNITS")
                                            GroupCounter = GroupCounter - 1
                                        End If

                                        ' The donor loses the moved units' count and power, and
                                        ' its strength is clamped so it never goes below 0.
                                        GroupCorps(A) = GroupCorps(A) - TempG
                                        CorpsStrength(A) = CorpsStrength(A) - TempF

                                        If 0 > CorpsStrength(A) Then CorpsStrength(A) = 0
                                    End If


                                End If
                            End If
                        End If
                    Next
                End If

            Next

        End If

        ' Detachments are made only under rule 827 equal to 0 and only when this side is
        ' attacking.
        If game.Data.RuleVar(827) = 0 Then

            If Attacker = True Then
                'ONLY ATTACK IN FORCING CODE...


                For E = 1 To AreaCount

                    ' It pairs each area E not held by this regime with each owned area F that
                    ' shares a narrow border with it and whose owner is hostile.
                    If GetRegime(AreaOwner(E)) <> GetGameDataTurn() Then
                        For F = 1 To AreaCount

                            If GetRegime(AreaOwner(F)) = GetGameDataTurn() Then

                                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(E)) And AreaNarrowBorder(E, F) > 0 Then
                                    Possible = 0

                                    For C = 0 To GroupCounter

                                        ' A group of type 5 or less that already attacks E from F
                                        ' covers the pair.
                                        If GroupType(C) <= 5 And CorpsSource(C) = F And CorpsTarget(C) = E Then Possible = 1


                                        ' A group that sits on F with no target, or with F as its
                                        ' own target, also blocks a detachment from F.
                                        If GroupType(C) <= 5 And CorpsSource(C) = F And (CorpsTarget(C) = -1 Or CorpsTarget(C) = F) Then Possible = 1
                                    Next

                                    ' A detachment is made only when the ratio on E is below 2.5.
                                    If Possible = 0 And GetRatioOnArea(E) < 2.5 Then

                                        Dim SourceList As New SimpleList

                                        For C = 0 To GroupCounter

                                            If CorpsSource(C) > -1 And CorpsStrength(C) > 0 And GroupCorps(C) > 3 Then


                                                If HasThisHQNoSplit(GetGroupHQ(C)) = False Then


                                                    If GetAbsoluteTempUnits(C) < 1 Then

                                                        TempD = AreaSteps(CorpsSource(C), E)


                                                        ' Steps are whole numbers, so only donors exactly 1
                                                        ' step from E qualify, and strength divided by 1 is
                                                        ' the weight.
                                                        If TempD > 0 And TempD <= 1 Then
                                                            TempE = CorpsStrength(C)
                                                            SourceList.Add(C, TempE / TempD, 0, 0, 0, 0, 0, True)
                                                        End If
                                                    End If


                                                End If
                                            End If
                                        Next

                                        If SourceList.Counter > -1 Then

                                            SourceList.Sort()
                                            ' Here the last entry after sorting is taken, unlike
                                            ' the alarm groups, which take the first.
                                            A = SourceList.Id(SourceList.Counter)



                                            GroupCounter += 1

                                            ReDim Preserve GroupName(GroupCounter), GroupType(GroupCounter), GroupHis(GroupCounter), GroupAttack(GroupCounter), GroupDefend(GroupCounter), GroupFallBack(GroupCounter), GroupFollowUp(GroupCounter)
                                            ReDim Preserve CorpsSource(GroupCounter), CorpsTarget(GroupCounter), CorpsLandStrength(GroupCounter), CorpsStrength(GroupCounter), CorpsEngineer(GroupCounter), CorpsStance(GroupCounter), GroupCorps(GroupCounter), CorpsStartLoc(GroupCounter)


                                            ' The detachment has source F, target E and stance 3,
                                            ' so it is set up to attack from F into E.
                                            GroupName(GroupCounter) = "DETACHMENT" + GetAreaName(E, False)

                                            GroupType(GroupCounter) = 1
                                            GroupHis(GroupCounter) = -1
                                            CorpsSource(GroupCounter) = F
                                            CorpsTarget(GroupCounter) = E
                                            CorpsStrength(GroupCounter) = 0
                                            CorpsStance(GroupCounter) = 3
                                            CorpsEngineer(GroupCounter) = False

                                            TempC = GroupCounter



                                            AddLog("SPLITTING group " + GroupName(A) + " and creating " + GroupName(TempC) + ", Corps source = " + GetAreaName(F, True) + ", Corps target = " + GetAreaName(E, True))


                                            Dim SplitList As New SimpleList

                                            For C = 0 To game.Data.UnitCounter

                                                If game.Data.UnitObj(C).PreDef = -1 Then

                                                    ' Candidates and distance weights are built the same
                                                    ' way as for alarm groups, measured to E's centre.
                                                    If GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() And game.Data.UnitObj(C).AIGroup = A And game.Data.UnitObj(C).IsHQ = False Then
                                                        'Add all but the hq to be reassigned...

                                                        If game.Data.UnitObj(C).TempCategory <> 3 Then
                                                            TempD = 100 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(C).X, game.Data.UnitObj(C).Y, 0, AreaCenter(E).X, AreaCenter(E).Y, 0, 9999)

                                                            If game.Data.UnitObj(C).TempCategory = 1 Then
                                                                TempD = TempD / 10
                                                            End If
                                                            SplitList.Add(C, TempD, 0, 0, 0, 0, 0, True)
                                                        End If


                                                    End If


                                                End If

                                            Next

                                            TempD = 0
                                            TempE = 0
                                            TempF = 0
                                            TempG = 0
                                            TempH = 0

                                            tempf1 = GetRatioOnArea(E)

                                            SplitList.Sort()

                                            If SplitList.Counter > -1 Then


                                                For C = 0 To SplitList.Counter
                                                    If SplitList.Data1(C) <> 1 Then
                                                        TempE += 1


                                                        ' The same third-of-strength cap applies, but the
                                                        ' enemy test is strict here even for the first unit.
                                                        If TempD <= CorpsStrength(A) / 3 And TempD * 2 < GetEnemyOnArea(E) Then



                                                            ' Here a historical block moves whole once its first
                                                            ' member passes the cap; members are not checked
                                                            ' again one by one.
                                                            If game.Data.UnitObj(SplitList.Id(C)).Historical > -1 Then


                                                                For D = 0 To SplitList.Counter

                                                                    If SplitList.Data1(D) <> 1 Then


                                                                        If game.Data.UnitObj(SplitList.Id(C)).Historical = game.Data.UnitObj(SplitList.Id(D)).Historical Then

                                                                            TempG += 1

                                                                            TempD = TempD + GetUnitPower(SplitList.Id(D), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                                            TempF = TempF + GetUnitPower(SplitList.Id(D), False, -1, -1, -1, -1, False, 10, False, False, False)

                                                                            AddLog("SPLITTING HIS.UNIT " + game.Data.UnitObj(SplitList.Id(D)).Name)

                                                                            game.Data.UnitObj(SplitList.Id(D)).AIGroup = TempC
                                                                            ' Moved units attack E, defend F and use attack
                                                                            ' style 3, and they keep no follow-up, fallback or
                                                                            ' flank orders.
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIAttack = E
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIDefend = F
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIFollowup = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIFallback = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AILeftFlank = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIRightFlank = -1
                                                                            game.Data.UnitObj(SplitList.Id(D)).AIAttackStyle = 3
                                                                            SplitList.Data1(D) = 1
                                                                        End If
                                                                    End If

                                                                Next
                                                            Else


                                                                TempD = TempD + GetUnitPower(SplitList.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                                TempF = TempF + GetUnitPower(SplitList.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                                TempG += 1

                                                                AddLog("SPLITTING UNIT " + game.Data.UnitObj(SplitList.Id(C)).Name)

                                                                game.Data.UnitObj(SplitList.Id(C)).AIGroup = TempC
                                                                game.Data.UnitObj(SplitList.Id(C)).AIAttack = E
                                                                game.Data.UnitObj(SplitList.Id(C)).AIDefend = F
                                                                game.Data.UnitObj(SplitList.Id(C)).AIFollowup = -1
                                                                game.Data.UnitObj(SplitList.Id(C)).AIFallback = -1
                                                                game.Data.UnitObj(SplitList.Id(C)).AILeftFlank = -1
                                                                game.Data.UnitObj(SplitList.Id(C)).AIRightFlank = -1
                                                                game.Data.UnitObj(SplitList.Id(C)).AIAttackStyle = 3
                                                                SplitList.Data1(C) = 1

                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If


                                            ' An empty detachment gives its slot back, as with the
                                            ' alarm groups. The donor's count and strength are
                                            ' then reduced by what moved.
                                            If TempG = 0 Then
                                                AddLog("IMMEDIATLY REMOVING AGAIN BCAUESE WE COULD FIND NO UNITS")
                                                GroupCounter = GroupCounter - 1
                                            End If

                                            GroupCorps(A) = GroupCorps(A) - TempG
                                            CorpsStrength(A) = CorpsStrength(A) - TempF

                                            If 0 > CorpsStrength(A) Then CorpsStrength(A) = 0
                                        End If

                                    End If
                                End If

                            End If
                        Next
                    End If
                Next
            End If
        End If


        ' VB computes the For limit once, so reinforcement groups appended in this loop are not
        ' visited by it.
        For A = 0 To GroupCounter


            ' Only groups of type above 5 with more than one counted unit are emptied into a
            ' reinforcement group.
            If GroupType(A) > 5 And GroupCorps(A) > 1 Then


                ' Groups whose HQ refuses splitting, and groups holding temporary units, are left
                ' as they are.
                If HasThisHQNoSplit(GetGroupHQ(A)) = False Then



                    If GetAbsoluteTempUnits(A) < 1 Then


                        B = A

                        ' A new type-1 group is appended with the same source and no target, and
                        ' it holds the source with stance 1.
                        GroupCounter += 1

                        ReDim Preserve GroupName(GroupCounter), GroupType(GroupCounter), GroupHis(GroupCounter), GroupAttack(GroupCounter), GroupDefend(GroupCounter), GroupFallBack(GroupCounter), GroupFollowUp(GroupCounter)
                        ReDim Preserve CorpsSource(GroupCounter), CorpsTarget(GroupCounter), CorpsLandStrength(GroupCounter), CorpsStrength(GroupCounter), CorpsEngineer(GroupCounter), CorpsStance(GroupCounter), GroupCorps(GroupCounter), CorpsStartLoc(GroupCounter)

                        GroupName(GroupCounter) = "REINFORCEMENTS " + GetAreaName(CorpsSource(A), True)

                        GroupType(GroupCounter) = 1
                        GroupHis(GroupCounter) = -1
                        CorpsSource(GroupCounter) = CorpsSource(A)
                        CorpsTarget(GroupCounter) = -1
                        CorpsStrength(GroupCounter) = 0
                        CorpsStance(GroupCounter) = 1
                        CorpsEngineer(GroupCounter) = False

                        TempC = GroupCounter

                        AddLog("SPLITTING group " + GroupName(B) + " and creating " + GroupName(TempC))

                        Dim SplitList As New SimpleList

                        For C = 0 To game.Data.UnitCounter

                            If game.Data.UnitObj(C).PreDef = -1 Then

                                ' Every non-HQ unit of the group qualifies here, with no category
                                ' filter. Each is weighted by its hex distance to the source
                                ' area's centre.
                                If GetRegime(game.Data.UnitObj(C).Regime) = GetGameDataTurn() And game.Data.UnitObj(C).AIGroup = B And game.Data.UnitObj(C).IsHQ = False Then
                                    'Add all but the hq to be reassigned...

                                    TempD = game.HandyFunctionsObj.Distance(game.Data.UnitObj(C).X, game.Data.UnitObj(C).Y, 0, AreaCenter(CorpsSource(A)).X, AreaCenter(CorpsSource(A)).Y, 0, 9999)



                                    SplitList.Add(C, TempD, 0, 0, 0, 0, 0, True)

                                End If


                            End If

                        Next

                        TempD = 0
                        TempE = 0
                        TempF = 0
                        TempG = 0

                        SplitList.Sort()

                        If SplitList.Counter > -1 Then


                            ' Every listed unit moves, with no strength cap, so the original group
                            ' keeps only its HQ. Its count and strength drop by what moved,
                            ' clamped at 0.
                            For C = 0 To SplitList.Counter

                                TempF += GetUnitPower(SplitList.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)
                                TempG += 1

                                AddLog("SPLITTING UNIT " + game.Data.UnitObj(SplitList.Id(C)).Name)

                                game.Data.UnitObj(SplitList.Id(C)).AIGroup = TempC
                                game.Data.UnitObj(SplitList.Id(C)).AIAttack = -1
                                ' Reinforcement units are set to defend the original group's
                                ' source area, with attack style 1.
                                game.Data.UnitObj(SplitList.Id(C)).AIDefend = CorpsSource(A)
                                game.Data.UnitObj(SplitList.Id(C)).AIFollowup = -1
                                game.Data.UnitObj(SplitList.Id(C)).AIFallback = -1
                                game.Data.UnitObj(SplitList.Id(C)).AILeftFlank = -1
                                game.Data.UnitObj(SplitList.Id(C)).AIRightFlank = -1
                                game.Data.UnitObj(SplitList.Id(C)).AIAttackStyle = 1
                            Next

                        End If

                        GroupCorps(A) = GroupCorps(A) - TempG
                        CorpsStrength(A) = CorpsStrength(A) - TempF

                        If 0 > CorpsStrength(A) Then CorpsStrength(A) = 0
                    End If

                End If
            End If
        Next


        'And looop through and list everything again at the end and see what happened...

        For A = 0 To GroupCounter

            ' Prints each group's name and type, then its on-map units of the current regime.
            AddLog("")
            AddLog(GroupName(A) + " (" + Str(GroupType(A)) + ")")

            For B = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(B).PreDef = -1 Then
                    If game.Data.UnitObj(B).X > -1 And GetRegime(game.Data.UnitObj(B).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(B).AIGroup = A Then
                            ' A member is printed with "(-)" when it carries any temp group, and
                            ' with "-" otherwise.
                            If game.Data.UnitObj(B).TempGroup <> -1 Or game.Data.UnitObj(B).TempGroup = A Then
                                AddLog("(-)" + game.Data.UnitObj(B).Name)
                            Else

                                AddLog("-" + game.Data.UnitObj(B).Name)
                            End If

                        ElseIf game.Data.UnitObj(B).TempGroup = A Then
                            ' Units serving in this group only through TempGroup are printed in
                            ' parentheses under it.
                            AddLog("( " & game.Data.UnitObj(B).Name + " )")
                        End If
                    End If
                End If
            Next

        Next


        ' A blank line ends the dump, separating it from the next log entries.
        AddLog("")


    End Sub


End Class
