' Searches for the set of corps moves that gives the highest GetStrategyScore for the regime whose
' turn it is, and leaves it in BestStrategy and in the CorpsStrategic flags. Corps are split into
' area groups, and for each group a budget of candidate move lists is built from events, unit AI
' orders, random walks over neighbouring areas and mutations of earlier candidates kept in
' HistoryMove and HistoryScoreList. Every candidate is scored. Each round's best lists are
' collected in MoveList and seed the next round after groups are merged, until one group remains
' or only one round is wanted. A final systematic pass then varies each group's route step by step
' through bordering supply areas and random strategic flags, keeping only strict improvements.
' Much of the working state lives in class fields shared with the scoring routines, such as
' AreaOwner, FriendlySupply, TempGroupTarget and CurrentAreaGroup.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class NewAIClass

    ''' <summary>
    ''' alllog turns on the step-by-step AddLog trace of every branch taken. OnlyOneRound makes the
    ''' outer loop stop after the first area-group round, so no merging happens. Nothing is
    ''' returned: the result is left in BestStrategy, in MoveList of the last round (local) copied
    ''' into BestStrategy, and in CorpsStrategic.
    ''' </summary>
    Public Sub FindBestStrategy(ByVal alllog As Boolean, ByVal OnlyOneRound As Boolean)
        'This function finds the best strategy
        'This sub should first have multiple rounds of moves. When it stops finding better moves it begins to fo complete search
        'This should not be very divisible and not at all dependent on threaded areagroups and thread objects - no locks.

        '====== CREATE LOCAL VARIABLES ======
        Dim j, ai, aj, ak, al, anExtra, ao, bestscore, score, r, i, q, CapLimit As Integer
        ' moveno is reset to 0 for each area group and raised before each candidate is built. Its
        ' exact values steer seeding: candidate 1 and candidate 2 take special branches (previous
        ' round, unit AI orders, stay-put), as traced below.
        Dim moveno As Integer 'the counter from 1 to strategy.difficulty
        Dim maxmove As Integer
        ' Counts area groups searched over all rounds, never reset here; it is only shown in the
        ' progress text.
        Dim rounds As Integer
        Dim ActionType As Integer
        ' HasEvent is used as a 0/1 flag for "this group's HQ has a historical event target"; hi
        ' holds the historical unit index or -1.
        Dim HasEvent, hi As Integer
        Dim prioritatedtarget As Integer
        ' ex holds the index returned by FindNr, where -1 means the key was not found in that
        ' list.
        Dim ex, did As Integer
        Dim removenr As Integer
        Dim path As SimpleList

        ' Each round writes its list from index 1 upward. After a round, MoveList(AreaGroupRound)
        ' holds the best entries of every area group searched in that round, and the next round's
        ' candidate 1 reads them back by group number. Keys follow the same scheme as CurrentMove:
        ' group j for the route, j + 99000 for the action type and j + 199000 for the prioritised
        ' target.
        Dim MoveList(99) As SimpleList
        'MoveList: MoveList(0) - initial field condition. 
        'MoveList(1)-MoveList(n) - result from move number n.
        'MoveList.Id() refers to the group number. If id is large (+99000) then it is a non-movement action that refers not to a corp but to the same slot in memory.
        'MoveList.Data1() = new move area number
        'MoveList.Data2() = area to move to when using multiple TP
        'MoveList.Data3() = area to move to when using multiple TP
        'MoveList.Data4() = area to move to when using multiple TP

        '===== RESET VARIABLES =====================
        ReDim Preserve AreaIsHistoricalArea(AreaCount)
        ' Seeds the VB Rnd() generator from turn, round and map width, so the Rnd() draws used in
        ' several choices below repeat for the same game state. rndgen, the separate Random
        ' object, is seeded on its own further down.
        Randomize(game.Data.Turn + game.Data.Round + game.Data.MapObj(0).MapWidth)
        'the turn-round variable
        AreaGroupRound = 0


        '###########################################################
        '################### MAIN AREA-GROUP LOOPS #################
        '###########################################################

        If alllog = True Then
            AddLog("")
            AddLog("FIND STRATEGY")
            AddLog("")
        End If

        '############################## SET FORCE VARIABLES #######################################################
        SetFindBestStrategyStuff(alllog)

        '############################## SET AREA GROUPS #############################################################
        SetInitialAreaGroups(alllog)

        ' LogCounter is set back to -1 after each WriteLog dump, here and after every later phase.
        If FullLog = True Then WriteLog("10_FindBestStrategy_01_setup")
        LogCounter = -1

        '###########################################################################################################'
        '#################  LOOP THROUGH ALL THE AREAGROUPS ########################################################
        '###########################################################################################################'
        Do While AreaGroupCount > 1 Or AreaGroupRound = 0
            ' AreaGroupRound = 0 makes the loop body run at least once even with a single group.
            ' With OnlyOneRound the check fires at the start of the second pass, before the round
            ' counter is raised, so only round 1 is searched. Otherwise the loop ends only when
            ' AreaGroupCount drops to 1 or less; it is not assigned in this sub, so ending depends
            ' on the called routines such as MergeAreaGroups lowering it.
            If AreaGroupRound = 1 And OnlyOneRound = True Then Exit Do

            ' Round numbers start at 1, so MoveList(0) is never written here, and each round gets
            ' an empty list to which each area group appends its best strategy.
            AreaGroupRound += 1
            MoveList(AreaGroupRound) = New SimpleList

            '============================================================================================
            '========== MERGE AREA GROUP ================================================================
            '============================================================================================
            If AreaGroupRound > 1 Then
                'the more resourcePoints avalable the more to merge
                MergeAreaGroups()

                ' Every round after the first merges once. Only when ProdBonus is below 100 is a
                ' second merge done, when more than one group still remains. For example ProdBonus
                ' 80 merges twice per round, while ProdBonus 150 or 300 merges once, so poorer
                ' regimes reach the single final group in fewer rounds.
                If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 * 2.5 Then
                    'do nothing
                ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
                    'do nothing
                Else
                    If AreaGroupCount > 1 Then MergeAreaGroups()
                End If
            End If


            'How many areas should be moved. The more PP the more adjacent areas.
            '##################################################################################
            '############### LOOP THROUGH ALL THE AREAGROUPS ##################################
            '##################################################################################
            If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 * 2.5 Then
                ' CapLimit is the number of route steps the systematic pass varies later.
                ' ProdBonus 250 or more gives 5 levels, 100 to 249 gives 4, below 100 gives 3. The
                ' loop body always runs at least once, so CapLimit is always set before that pass
                ' uses it.
                CapLimit = 5
            ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
                CapLimit = 4
            Else
                CapLimit = 3
            End If

            ' CurrentAreaGroup is a class field, not a local. It selects which corps take part:
            ' only groups whose CorpsStartLoc lies in this area group get moves in the candidates
            ' below.
            For CurrentAreaGroup = 1 To AreaGroupCount

                '############################ CALCULATE DISTANCES - AND SET CORPS TARGETS ###########################################
                SetAreaExtraVP(alllog)

                ' ReDim without Preserve gives a fresh zeroed TempGroupTarget for each area group,
                ' while CorpsLoc keeps its values and only grows or shrinks to GroupCounter.
                ReDim TempGroupTarget(GroupCounter)
                ReDim Preserve CorpsLoc(GroupCounter)

                '##################### FIND BEST STRATEGY #################################
                Dim rndgen As Random
                Dim eventmove As Integer
                Dim zeromove As Integer

                moveno = 0
                ' BestStrategy starts as Nothing for each group, so the copy after the search
                ' skips a group for which no candidate beat the start score.
                BestStrategy = Nothing
                ' HistoryMoveCounter is raised once per candidate and indexes this array, so its
                ' 5000 slots bound how many candidates one area group can record. HistoryScoreList
                ' keeps one entry per stored candidate, with the candidate's slot as Id and its
                ' score as Weight.
                ReDim HistoryMove(4999)
                HistoryMoveCounter = 0
                HistoryScoreList = New SimpleList
                ' The seed mixes group number, STRATEGY_MOVEDIVIDER, round, turn and map size.
                ' Each area group therefore draws its own repeatable sequence, until the history
                ' branch reseeds rndgen further down.
                rndgen = New Random(CurrentAreaGroup * STRATEGY_MOVEDIVIDER + game.Data.Round * 1000 + game.Data.Turn + game.Data.MapObj(0).MapWidth + game.Data.MapObj(0).MapHeight)

                ' The very low start lets the first scored candidate become the best. The history
                ' store below also skips any candidate whose score equals the current best.
                bestscore = -999999
                OpGroup = -1
                ' Both are sentinels larger than any moveno. zeromove >= moveno stays true until
                ' the stay-put branch first fires and sets zeromove to that moveno. Every other
                ' group in that same candidate still passes the test, so a whole candidate
                ' (normally candidate 2) becomes the all-stay-put baseline, and later candidates
                ' fail it.
                eventmove = 99999
                zeromove = 99999

                ' The candidate budget is shared out over the area groups. CInt rounds to nearest
                ' even, so if DIFFICULTY_LEVEL_STRATEGY_MOVES were 1000 and there were 3 groups,
                ' maxmove would be 333, and 167 for a defender after the halving below.
                maxmove = CInt(DIFFICULTY_LEVEL_STRATEGY_MOVES / AreaGroupCount)

                If Attacker = False Then
                    maxmove = CInt(maxmove / 2)
                End If


                ' StayAtHome counts the corps searched in this area group. It is later a divisor
                ' in the history branch, which only runs for such corps, so there it is at least
                ' 1.
                Dim StayAtHome As Integer = 0
                For j = 0 To GroupCounter
                    If AreaGroup(CorpsStartLoc(j)) = CurrentAreaGroup Then StayAtHome += 1
                Next
                If alllog = True Then AddLog("AREAGROUP ROUND " & AreaGroupRound.ToString & ", AREAGROUP " & Str(CurrentAreaGroup))

                rounds += 1
                '==================================================================================================
                '==================================================================================================
                '################################## TESTING MOVES FOR THE AREAGROUP ################################
                '==================================================================================================
                '==================================================================================================

                Do While moveno < maxmove


                    ' The test runs before moveno is raised, so a collection also happens before
                    ' the first candidate of every area group, then every 80 candidates.
                    If moveno Mod 80 = 0 Then
                        GC.Collect()
                    End If

                    ' Progress fields are refreshed every ROLEARMOUR candidates; the text only
                    ' tells preliminary rounds (several groups) from the final one.
                    If moveno Mod ROLEARMOUR = 0 Then
                        game.EditObj.AIProgressMax = maxmove
                        game.EditObj.AIProgressNow = moveno
                        If AreaGroupCount > 1 Then
                            game.EditObj.TempAIString = "Prelimenary initializations. Round " & Trim(Str(rounds))
                        Else
                            game.EditObj.TempAIString = "Final initialization"
                        End If
                    End If
                    ' Raised before the candidate is built, so the first candidate has moveno 1
                    ' and the branch tests below see values from 1 to maxmove.
                    moveno += 1


                    '===== CREATE A WORK FIELD COPY OF THE FORCES FIELD =====
                    Dim CurrentMove As New SimpleList

                    '###########################################################################
                    '##################### SET AREA OWNER ######################################
                    '###########################################################################
                    ReDim AreaOwner(AreaCount)

                    ' Ownership is rebuilt from the map for every candidate, taking the regime of
                    ' the hex at each area's centre. AreaOwner(0) is left at its default 0. The
                    ' force-attack rules further down compare these owners with game.Data.Turn and
                    ' -1.
                    For r = 1 To AreaCount
                        AreaOwner(r) = game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime
                    Next


                    '===== SET THE FRIENDLY SUPPLIES =====
                    ReDim FriendlySupply(AreaCount)
                    ' Called right after FriendlySupply is cleared; its result is then copied into
                    ' StartFriendlySupply.
                    GetStrategyScore_FriendlySupply(False, 0)


                    '***********************************************************************************
                    '********* MAKE A REAL TIME COPY OF THE FRIENDLY SUPPLY ****************************
                    '***********************************************************************************
                    ReDim StartFriendlySupply(AreaCount)
                    ' Copies element by element, because assigning one array to the other would
                    ' make both names share one instance, and later changes to FriendlySupply
                    ' would then show in the start copy too.
                    For i = 1 To AreaCount
                        StartFriendlySupply(i) = FriendlySupply(i)
                    Next

                    ' Groups outside this area group, or with TempGroupHQ below -1, get no route
                    ' or action entry in this candidate.
                    For j = 0 To GroupCounter

                        '###############################################################################################'
                        '############## COMBAT ARMIES ##########################
                        '###############################################################################################'
                        If AreaGroup(CorpsStartLoc(j)) = CurrentAreaGroup And TempGroupHQ(j) >= -1 Then
                            ' Zero means "step not chosen". Steps left at 0 are filled from the
                            ' previous step before the move is stored, so a route cut short stops
                            ' at its last reached area.
                            ai = 0
                            aj = 0
                            ak = 0
                            al = 0
                            anExtra = 0
                            ao = 0
                            ActionType = 0
                            prioritatedtarget = j

                            ' A group counts as an event group when its HQ's historical unit has a
                            ' TempAttack or TempDefend area set. Event groups ignore the random
                            ' and history branches.
                            HasEvent = 0
                            '********************* ADD EVENT ************************
                            If TempGroupHQ(j) > -1 Then
                                hi = game.Data.UnitObj(TempGroupHQ(j)).Historical
                                If hi > -1 Then
                                    If game.Data.HistoricalUnitObj(hi).TempAttack > -1 Or game.Data.HistoricalUnitObj(hi).TempDefend > -1 Then
                                        HasEvent = 1
                                    End If
                                End If
                            End If
                            ' The event branch reads the historical unit again through
                            ' GetGroupHQ(j), not TempGroupHQ(j), and does nothing further when
                            ' that gives no historical unit.
                            If HasEvent = 1 Then
                                If alllog = True Then AddLog("event override: " & GroupName(j))
                                hi = game.Data.UnitObj(GetGroupHQ(j)).Historical
                                If hi > -1 Then

                                    ' First builds a random walk of up to five areas from the
                                    ' start. Each call excludes the areas already on the walk and
                                    ' stops at the first result that is not positive. Only the
                                    ' first call passes the group number, and the last two pass
                                    ' False as the eighth argument. The path code below overwrites
                                    ' these steps whenever a TempAttack or TempDefend target is
                                    ' set.
                                    ai = CorpsStartLoc(j)
                                    If ai > 0 Then
                                        aj = GetRandomAreaNeighbour(ai, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                        If aj > 0 Then
                                            ak = GetRandomAreaNeighbour(aj, ai, -1, -1, -1, -1, -1, True, CurrentAreaGroup)
                                            If ak > 0 Then
                                                al = GetRandomAreaNeighbour(ak, ai, aj, -1, -1, -1, -1, True, CurrentAreaGroup)
                                                If al > 0 Then
                                                    anExtra = GetRandomAreaNeighbour(al, ai, aj, ak, -1, -1, -1, False, CurrentAreaGroup)
                                                    If anExtra > 0 Then
                                                        ao = GetRandomAreaNeighbour(anExtra, ai, aj, ak, al, -1, -1, False, CurrentAreaGroup)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' rndgen.Next(0, 100) returns 0 to 99, so action 1 is chosen
                                    ' with probability (99 - STRATEGY_MINIMUMEPATURN) / 100 and
                                    ' action 3 otherwise.
                                    If rndgen.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then
                                        ActionType = 1
                                    Else
                                        ActionType = 3
                                    End If

                                    ' Remembers the candidate in which an event group was last
                                    ' handled. While it equals 1, the random-movement test below
                                    ' is also true for later non-event groups.
                                    eventmove = moveno

                                    If hi > -1 Then
                                        If game.Data.HistoricalUnitObj(hi).TempAttack = -1 Then
                                            If game.Data.HistoricalUnitObj(hi).TempDefend > -1 Then
                                                ' Defend-only event: route toward the defend area.
                                                ' path.Counter is the last index of the path.
                                                ' Counter 0 repeats one area in all five steps.
                                                ' Counters 1 to 3 fill the first Counter+1 steps and
                                                ' repeat the last area. Counter 4 or more takes the
                                                ' first five areas. Example: path A, B, C (Counter
                                                ' 2) gives A, B, C, C, C. A Counter of -1 jumps
                                                ' straight to the target area.
                                                path = GetAreaToAreaPath(ai, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempDefend))
                                                If path.Counter > -1 Then
                                                    If path.Counter = 0 Then
                                                        aj = path.Id(0)
                                                        ak = aj
                                                        al = aj
                                                        anExtra = aj
                                                        ao = aj
                                                    End If
                                                    If path.Counter = 1 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = ak
                                                        anExtra = al
                                                        ao = anExtra
                                                    End If
                                                    If path.Counter = 2 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = al
                                                        ao = anExtra
                                                    End If
                                                    If path.Counter = 3 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = path.Id(3)
                                                        ao = anExtra
                                                    End If
                                                    If path.Counter > 3 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = path.Id(3)
                                                        ao = path.Id(4)
                                                    End If
                                                Else
                                                    aj = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempDefend)
                                                    ak = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempDefend)
                                                    al = ak
                                                    anExtra = ak
                                                    ao = ak
                                                End If
                                            End If
                                        Else

                                            ' Attack and defend both set and the corps is not yet
                                            ' on the defend area: the route first follows the path
                                            ' to the defend area, and the step after the path's
                                            ' end becomes the attack area. Example: path D1, D
                                            ' (Counter 1) gives D1, D, then the attack area for
                                            ' the last three steps. Without a path it goes defend
                                            ' area, then attack area, falling back to the defend
                                            ' area when the attack area converts to -1.
                                            If ai <> GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempDefend) And game.Data.HistoricalUnitObj(hi).TempDefend > -1 Then
                                                path = GetAreaToAreaPath(ai, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempDefend))
                                                If path.Counter > -1 Then
                                                    If path.Counter = 0 Then
                                                        aj = path.Id(0)
                                                        ak = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempAttack)
                                                        al = ak
                                                        anExtra = ak
                                                        ao = ak
                                                    End If
                                                    If path.Counter = 1 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempAttack)
                                                        anExtra = al
                                                        ao = anExtra
                                                    End If
                                                    If path.Counter = 2 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempAttack)
                                                        ao = anExtra
                                                    End If
                                                    If path.Counter = 3 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = path.Id(3)
                                                        ao = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempAttack)
                                                    End If
                                                    If path.Counter > 3 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = path.Id(3)
                                                        ao = path.Id(4)
                                                    End If
                                                Else
                                                    aj = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempDefend)
                                                    ak = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempAttack)
                                                    If ak = -1 Then ak = aj
                                                    al = ak
                                                    anExtra = ak
                                                    ao = ak
                                                End If
                                            Else


                                                ' Reached when there is no defend area, or when the
                                                ' corps already stands on it: route toward the
                                                ' attack area, with the same five-step filling rule
                                                ' used for the defend-only case.
                                                path = GetAreaToAreaPath(ai, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempAttack))
                                                If path.Counter > -1 Then
                                                    If path.Counter = 0 Then
                                                        aj = path.Id(0)
                                                        ak = aj
                                                        al = aj
                                                        anExtra = aj
                                                        ao = aj
                                                    End If
                                                    If path.Counter = 1 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = ak
                                                        anExtra = al
                                                        ao = anExtra
                                                    End If
                                                    If path.Counter = 2 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = al
                                                        ao = anExtra
                                                    End If
                                                    If path.Counter = 3 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = path.Id(3)
                                                        ao = anExtra
                                                    End If
                                                    If path.Counter > 3 Then
                                                        aj = path.Id(0)
                                                        ak = path.Id(1)
                                                        al = path.Id(2)
                                                        anExtra = path.Id(3)
                                                        ao = path.Id(4)
                                                    End If
                                                Else
                                                    aj = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(hi).TempAttack)
                                                    ak = aj
                                                    al = ak
                                                    anExtra = ak
                                                    ao = ak
                                                End If

                                            End If

                                        End If
                                        ' A set TempStance replaces the random action type chosen
                                        ' above.
                                        If game.Data.HistoricalUnitObj(hi).TempStance > -1 Then
                                            ActionType = game.Data.HistoricalUnitObj(hi).TempStance
                                        End If
                                    End If

                                End If
                            ElseIf HasEvent = 0 And zeromove >= moveno And moveno > 1 Then
                                ' Stay-put baseline: every non-event group keeps all steps on its
                                ' start area with action 1. It runs in the first candidate after
                                ' candidate 1 that reaches this test; the zeromove update makes
                                ' later candidates skip it.
                                If alllog = True Then AddLog("stayput: " & GroupName(j))

                                zeromove = moveno
                                ai = CorpsStartLoc(j)
                                aj = ai
                                ak = ai
                                al = ai
                                anExtra = ai
                                ActionType = 1

                                'Random movement
                            ElseIf moveno < System.Math.Min(100, maxmove / 4) And AreaGroupRound = 1 Or eventmove = 1 Then
                                ' And binds tighter than Or here, so the test is (early candidate
                                ' and round 1) or eventmove = 1. maxmove / 4 is a floating
                                ' division. Example: maxmove 250 gives Min(100, 62.5), so in round
                                ' 1 candidates below 62.5 (those not taken as stay-put) use fresh
                                ' random walks.
                                If alllog = True Then AddLog("random movement: " & GroupName(j))

                                ' Unlike the event walk, every step here passes the group number
                                ' and True.
                                ai = CorpsStartLoc(j)
                                If ai > 0 Then
                                    aj = GetRandomAreaNeighbour(ai, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                    If aj > 0 Then
                                        ak = GetRandomAreaNeighbour(aj, ai, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                        If ak > 0 Then
                                            al = GetRandomAreaNeighbour(ak, ai, aj, -1, -1, -1, j, True, CurrentAreaGroup)
                                            If al > 0 Then
                                                anExtra = GetRandomAreaNeighbour(al, ai, aj, ak, -1, -1, j, True, CurrentAreaGroup)
                                                If anExtra > 0 Then
                                                    ao = GetRandomAreaNeighbour(anExtra, ai, aj, ak, al, -1, j, True, CurrentAreaGroup)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If


                                ' Attackers always get action 3. A defender gets action 1 when
                                ' rndgen.Next gives 41 to 99, so in 59 of 100 cases.
                                If rndgen.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then
                                    ActionType = 1
                                Else
                                    ActionType = 3
                                End If

                                'force attacks to be attacks
                                If Attacker = True Then
                                    ActionType = 3
                                End If
                                If Attacker = False And rndgen.Next(0, 100) > 40 Then
                                    ActionType = 1
                                End If

                                ' In 9 of 100 draws a defender's first step is pulled back to its
                                ' start. The later steps keep their random areas, and any route
                                ' whose first step is the start gets action 1.
                                If Attacker = False And rndgen.Next(0, 100) > 90 Then
                                    aj = ai
                                    ActionType = 1
                                End If

                                If ai = aj Then ActionType = 1

                            Else

                                '======== check if the unit exisited with the same targets last round ===================
                                If alllog = True Then AddLog("take move from previous strategy: " & GroupName(j))

                                ' Otherwise the route is bred from the stored candidates of this
                                ' area group: one record is chosen by normalised score, then
                                ' copied fully or partly and finished by random walking.
                                Dim selectedmovelist As Integer

                                ai = CorpsStartLoc(j)

                                Dim newmovability, bestmove As Single
                                newmovability = 1

                                ' Reseeds from moveno, round and turn only, so every group in the
                                ' same candidate starts from the same sequence, and this seed also
                                ' replaces the per-group seed for all later draws. The long
                                ' arithmetic is wrapped with Mod Integer.MaxValue so CInt does not
                                ' overflow. The fourth root pushes the threshold toward 1: a draw
                                ' of 0.0625 gives 0.5.
                                rndgen = New Random(CInt((CLng(moveno) + CLng(game.Data.Round) * 6540 * (CLng(game.Data.Turn) * 500)) Mod Integer.MaxValue))
                                newmovability = Sqrt(Sqrt(rndgen.Next(0, 100000) / 100000))

                                '========== Select a historically good move ===========================
                                Dim counter As Integer
                                counter = 0

                                ' Three modes set the threshold. First draw below
                                ' STRATEGY_MOVEDIVIDER: keep the root value, or set 1 on a Rnd
                                ' coin flip. Otherwise, if a second draw is above
                                ' STRATEGY_MOVEDIVIDER, set 1 so the top record is taken.
                                ' Otherwise use a new fourth-root draw at 1/100 resolution.
                                If rndgen.Next(0, 100) < STRATEGY_MOVEDIVIDER Then
                                    If Rnd() > 0.5 Then newmovability = 1
                                    If alllog = True Then AddLog("MODE: Mix old record with top record")
                                Else
                                    If rndgen.Next(0, 100) > STRATEGY_MOVEDIVIDER Then
                                        newmovability = 1
                                        If alllog = True Then AddLog("MODE: Mutate top record")
                                    Else
                                        newmovability = Sqrt(Sqrt(rndgen.Next(0, 100) / 100))
                                        If alllog = True Then AddLog("MODE: Mix old record with other old record")
                                    End If
                                End If

                                Dim j2 As Integer
                                ' Walks the sorted list from the highest score down and takes the
                                ' first record whose score, scaled to 0..1 between the lowest and
                                ' highest stored scores, is at most newmovability. Example:
                                ' weights 100, 150, 300 with threshold 0.5 give 1.0 for 300
                                ' (skipped), then 0.25 for 150 (taken). A threshold of 1 always
                                ' takes the top record. With an empty list nothing is chosen, and
                                ' the unset steps later park the group at its start.
                                For j2 = HistoryScoreList.Counter To 0 Step -1

                                    Dim hs, transp As Integer

                                    '======== adjust newmovability =============
                                    'transp is the lowest score in the sorted history list
                                    'hs is the highest score minus the lowest score
                                    'Therefore 0 <= hs. hs = 0 when only 1 element is in the list
                                    transp = HistoryScoreList.Weight(0)
                                    ' transp and hs do not change inside the loop; they are
                                    ' recomputed each pass from the ends of the list.
                                    hs = HistoryScoreList.Weight(HistoryScoreList.Counter) - transp
                                    'when hs = 0 no adjustment is needed of newmovability
                                    If hs > 0 Then
                                        bestmove = CSng((HistoryScoreList.Weight(j2) - transp) / hs)
                                    Else
                                        bestmove = 0
                                    End If


                                    If bestmove <= newmovability Then
                                        If alllog = True Then AddLog("historic record number " & Str(j2) & " with score = " & Str(HistoryScoreList.Weight(j2)))

                                        ' The Id of a score record is the HistoryMove slot of that
                                        ' candidate.
                                        selectedmovelist = HistoryScoreList.Id(j2)

                                        If selectedmovelist > -1 Then

                                            'find and set the corsAction type
                                            ex = HistoryMove(selectedmovelist).FindNr(j + 99000, -1, -1, -1, -1, -1)
                                            did = HistoryMove(selectedmovelist).FindNr(j + 199000, -1, -1, -1, -1, -1)
                                            ' The stored action type is reused in 80 of 100 draws
                                            ' when the record has one; otherwise Rnd picks 1 or 3
                                            ' evenly. Attackers are still forced to 3, and
                                            ' defenders get 1 in 9 of 100 draws.
                                            If ex > -1 And rndgen.Next(0, 100) < 80 Then
                                                ActionType = HistoryMove(selectedmovelist).Data1(ex)
                                            Else
                                                If Rnd() > 0.5 Then
                                                    ActionType = 1
                                                Else
                                                    ActionType = 3
                                                End If
                                            End If

                                            If Attacker = True Then
                                                ActionType = 3
                                            End If

                                            If Attacker = False And rndgen.Next(0, 100) > 90 Then
                                                ActionType = 1
                                            End If

                                            'find corpsmove
                                            ex = HistoryMove(selectedmovelist).FindNr(j, -1, -1, -1, -1, -1)
                                            If ex > -1 Then

                                                '=========== 100% start over again ==================
                                                If Rnd() * 100 > Min(50, 200 * (1 / StayAtHome)) Then
                                                    If alllog = True Then AddLog("copies full move")
                                                    aj = HistoryMove(selectedmovelist).Data1(ex)
                                                    ak = HistoryMove(selectedmovelist).Data2(ex)
                                                    al = HistoryMove(selectedmovelist).Data3(ex)
                                                    anExtra = HistoryMove(selectedmovelist).Data4(ex)
                                                    ao = HistoryMove(selectedmovelist).Data5(ex)

                                                ElseIf Rnd() * 100 < 50 / AreaGroupRound Or counter = 1 Then

                                                    If alllog = True Then AddLog("random/scripted")

                                                    aj = GetRandomAreaNeighbour(ai, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                    If ai = aj Then ActionType = 1
                                                    If aj > 0 Then
                                                        ak = GetRandomAreaNeighbour(aj, ai, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                        If ak > 0 Then
                                                            al = GetRandomAreaNeighbour(ak, ai, aj, -1, -1, -1, j, True, CurrentAreaGroup)
                                                            If al > 0 Then
                                                                anExtra = GetRandomAreaNeighbour(al, ai, aj, ak, -1, -1, j, True, CurrentAreaGroup)
                                                                If anExtra > 0 Then
                                                                    ao = GetRandomAreaNeighbour(anExtra, ai, aj, ak, al, -1, j, True, CurrentAreaGroup)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                ElseIf Rnd() * 100 < 50 / Math.Max(1, (AreaGroupRound / 2)) Then
                                                    'this one copies move one from previous strategy
                                                    If alllog = True Then AddLog("copies 1 moves from previous")
                                                    aj = HistoryMove(selectedmovelist).Data1(ex)
                                                    If aj > 0 Then
                                                        ak = GetRandomAreaNeighbour(aj, ai, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                        If ak > 0 Then
                                                            al = GetRandomAreaNeighbour(ak, ai, aj, -1, -1, -1, j, True, CurrentAreaGroup)
                                                            If al > 0 Then
                                                                anExtra = GetRandomAreaNeighbour(al, ai, aj, ak, -1, -1, j, True, CurrentAreaGroup)
                                                                If anExtra > 0 Then
                                                                    ao = GetRandomAreaNeighbour(anExtra, ai, aj, ak, al, -1, j, True, CurrentAreaGroup)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                ElseIf Rnd() * 100 < 50 / Math.Max(1, (AreaGroupRound / 3)) Then
                                                    'this one copies move one and two from previous strategy
                                                    If alllog = True Then AddLog("copies 2 moves from previous")
                                                    aj = HistoryMove(selectedmovelist).Data1(ex)
                                                    ak = HistoryMove(selectedmovelist).Data2(ex)
                                                    If ak > 0 Then
                                                        al = GetRandomAreaNeighbour(ak, ai, aj, -1, -1, -1, j, True, CurrentAreaGroup)
                                                        If al > 0 Then
                                                            anExtra = GetRandomAreaNeighbour(al, ai, aj, ak, -1, -1, j, True, CurrentAreaGroup)
                                                            If anExtra > 0 Then
                                                                ao = GetRandomAreaNeighbour(anExtra, ai, aj, ak, al, -1, j, True, CurrentAreaGroup)
                                                            End If
                                                        End If
                                                    End If
                                                ElseIf rndgen.Next(0, 100) < STRATEGY_MINIMUMEPATURN Then
                                                    If alllog = True Then AddLog("copies 3 moves from previous")
                                                    aj = HistoryMove(selectedmovelist).Data1(ex)
                                                    ak = HistoryMove(selectedmovelist).Data2(ex)
                                                    al = HistoryMove(selectedmovelist).Data3(ex)
                                                    If al > 0 Then
                                                        anExtra = GetRandomAreaNeighbour(al, ai, aj, ak, -1, -1, j, True, CurrentAreaGroup)
                                                        If anExtra > 0 Then
                                                            ao = GetRandomAreaNeighbour(anExtra, ai, aj, ak, al, -1, j, True, CurrentAreaGroup)
                                                        End If
                                                    End If
                                                Else
                                                    'copy 4 areas from previous
                                                    If alllog = True Then AddLog("copies 4 moves from previous")
                                                    aj = HistoryMove(selectedmovelist).Data1(ex)
                                                    ak = HistoryMove(selectedmovelist).Data2(ex)
                                                    al = HistoryMove(selectedmovelist).Data3(ex)
                                                    anExtra = HistoryMove(selectedmovelist).Data4(ex)
                                                    If anExtra > 0 Then
                                                        ao = GetRandomAreaNeighbour(anExtra, ai, aj, ak, al, -1, j, True, CurrentAreaGroup)
                                                    End If

                                                End If

                                                If Attacker = False And rndgen.Next(0, 100) > 90 Then
                                                    aj = ai
                                                    ActionType = 1
                                                End If

                                            End If

                                        End If

                                        ' Leaves after the first record that passes the threshold,
                                        ' even when its Id is -1 and nothing was copied.
                                        Exit For
                                    End If

                                Next


                            End If

                            Dim hqnr As Integer
                            hqnr = -1
                            '******************** ATTACKARMY, MUST BE AIATTACK, AIDEFEND, AIFOLLOWUP *****************************
                            If HasEvent = 0 And ((moveno = 1 And AreaGroupRound = 1) Or (moveno = 2 And AreaGroupRound > 1)) Then
                                If alllog = True Then AddLog("give previous round moves: " & GroupName(j))

                                hqnr = GetGroupHQ(j)
                                If hqnr > -1 Then
                                    '======== ONLY MOVE IF AREAS ARE NOT EXTRAS ================
                                    If game.Data.UnitObj(hqnr).AIAttack <= AreaCount Then
                                        If game.Data.UnitObj(hqnr).AIDefend <= AreaCount And game.Data.UnitObj(hqnr).AIFollowup <= AreaCount Then


                                            ' With an attack area owned by this turn's regime, a
                                            ' corps already on it moves on to its follow-up area
                                            ' (or a random neighbour), otherwise it moves to the
                                            ' attack area and then the follow-up. A foreign attack
                                            ' area is likewise entered first and then followed up.
                                            ' A follow-up marked as extra is dropped and replaced
                                            ' by a random neighbour.
                                            If game.Data.UnitObj(hqnr).AIAttack > -1 Then
                                                If AreaIsExtra(game.Data.UnitObj(hqnr).AIAttack) = False Then
                                                    If GetRegime(AreaOwner(game.Data.UnitObj(hqnr).AIAttack)) = GetGameDataTurn() Then
                                                        If CorpsStartLoc(j) = game.Data.UnitObj(hqnr).AIAttack Then
                                                            aj = game.Data.UnitObj(hqnr).AIFollowup
                                                            If aj > -1 Then
                                                                If AreaIsExtra(aj) = True Then aj = -1
                                                            End If
                                                            If aj = -1 Then aj = GetRandomAreaNeighbour(ai, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                            ak = GetRandomAreaNeighbour(aj, -1, -1, -1, -1, -1, -1, True, CurrentAreaGroup)
                                                        Else
                                                            aj = game.Data.UnitObj(hqnr).AIAttack
                                                            ak = game.Data.UnitObj(hqnr).AIFollowup
                                                            If ak > -1 Then
                                                                If AreaIsExtra(ak) = True Then ak = -1
                                                            End If
                                                            If ak = -1 Then ak = GetRandomAreaNeighbour(aj, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                        End If
                                                    Else
                                                        aj = game.Data.UnitObj(hqnr).AIAttack
                                                        ak = game.Data.UnitObj(hqnr).AIFollowup
                                                        If ak > -1 Then
                                                            If AreaIsExtra(ak) = True Then ak = -1
                                                        End If
                                                        If ak = -1 Then ak = GetRandomAreaNeighbour(aj, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                    End If
                                                End If
                                            ElseIf game.Data.UnitObj(hqnr).AIDefend > -1 Then
                                                If AreaIsExtra(game.Data.UnitObj(hqnr).AIDefend) = False Then
                                                    If GetRegime(AreaOwner(game.Data.UnitObj(hqnr).AIDefend)) = GetGameDataTurn() Then
                                                        aj = game.Data.UnitObj(hqnr).AIDefend
                                                        ak = game.Data.UnitObj(hqnr).AIDefend
                                                    Else
                                                        If 3 = game.Data.UnitObj(hqnr).AIAttackStyle Then
                                                            aj = game.Data.UnitObj(hqnr).AIDefend
                                                            ak = game.Data.UnitObj(hqnr).AIAttack
                                                            If ak > -1 Then
                                                                If AreaIsExtra(ak) = True Then ak = -1
                                                            End If
                                                            If ak = -1 Then ak = GetRandomAreaNeighbour(aj, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                        Else
                                                            aj = GetRandomAreaNeighbour(ai, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                            ak = GetRandomAreaNeighbour(aj, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' The remaining steps are random neighbours with no
                                            ' exclusions, so unlike the walks above they may
                                            ' revisit earlier areas. This and the AIAttackStyle
                                            ' copy also run when neither attack nor defend area is
                                            ' set, leaving the first two steps from the earlier
                                            ' branch.
                                            If ak > 0 Then
                                                al = GetRandomAreaNeighbour(ak, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                If al > 0 Then
                                                    anExtra = GetRandomAreaNeighbour(al, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                    If anExtra > 0 Then
                                                        ao = GetRandomAreaNeighbour(anExtra, -1, -1, -1, -1, -1, j, True, CurrentAreaGroup)
                                                    End If
                                                End If
                                            End If

                                            ' An AIAttackStyle below 1 becomes action 1.
                                            ActionType = game.Data.UnitObj(hqnr).AIAttackStyle
                                            If ActionType < 1 Then ActionType = 1
                                        End If
                                    End If
                                End If
                            ElseIf HasEvent = 0 And ((moveno = 1 And AreaGroupRound > 1)) Then
                                ' In later rounds candidate 1 re-plays this group's best route,
                                ' action type and prioritised target from the previous round. A
                                ' key missing there leaves the value chosen by the branches above.
                                If alllog = True Then AddLog("from last areagroupround: " & GroupName(j))

                                ' the areagroups are also created on prelimenary basis

                                ex = MoveList(AreaGroupRound - 1).FindNr(j, -1, -1, -1, -1, -1)
                                If ex > -1 Then
                                    aj = MoveList(AreaGroupRound - 1).Data1(ex)
                                    ak = MoveList(AreaGroupRound - 1).Data2(ex)
                                    al = MoveList(AreaGroupRound - 1).Data3(ex)
                                    anExtra = MoveList(AreaGroupRound - 1).Data4(ex)
                                    ao = MoveList(AreaGroupRound - 1).Data5(ex)
                                End If
                                ex = MoveList(AreaGroupRound - 1).FindNr(j + 99000, -1, -1, -1, -1, -1)
                                If ex > -1 Then

                                    ActionType = MoveList(AreaGroupRound - 1).Data1(ex)
                                End If
                                ex = MoveList(AreaGroupRound - 1).FindNr(j + 199000, -1, -1, -1, -1, -1)
                                If ex > -1 Then

                                    prioritatedtarget = MoveList(AreaGroupRound - 1).Data1(ex)
                                End If
                            End If

                            ' GroupType above 5 always gets action 1.
                            If GroupType(j) > 5 Then ActionType = 1

                            ' Moving into an area whose owner is -1 forces action 3. The same
                            ' holds when the first step stays in own territory and the second step
                            ' enters an area owned by -1, or when the first two steps are own
                            ' territory and the third is owned by -1.
                            If aj > -1 And ai <> aj Then
                                If AreaOwner(aj) = -1 Then
                                    ActionType = 3
                                End If


                                If aj > -1 Then
                                    If AreaOwner(aj) = game.Data.Turn And aj <> ak Then
                                        If AreaOwner(ak) = -1 Then
                                            ActionType = 3
                                        End If
                                        If AreaOwner(ak) = game.Data.Turn Then
                                            If al > -1 Then
                                                If AreaOwner(al) = -1 Then
                                                    ActionType = 3
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If


                            ' Fills unset steps from the previous one. Example: start 7, first
                            ' step 12, rest 0 gives 12 for all later steps. Only zeros are filled;
                            ' a step of -1 stays -1.
                            If aj = 0 Then aj = ai
                            If ak = 0 Then ak = aj
                            If al = 0 Then al = ak
                            If anExtra = 0 Then anExtra = al
                            If ao = 0 Then ao = anExtra
                            ' TempGroupTarget records only the first step of each group's route.
                            TempGroupTarget(j) = aj


                            'skip this move if last move already is invalid
                            ai = CorpsStartLoc(j)
                            ' A first step with AreaSteps 0 or above 99 from the start is treated
                            ' as unreachable, and the whole route collapses to the start area.
                            ' Example: AreaSteps 150 gives stay put.
                            If (AreaSteps(ai, aj) = 0 Or AreaSteps(ai, aj) > 99) And ai <> aj Then
                                If alllog = True Then AddLog("error override. stay put: " & GroupName(j))
                                aj = ai
                                ak = ai
                                al = ai
                                anExtra = ai
                                ao = ai
                                TempGroupTarget(j) = ai
                            End If


                            ' A route that does not leave the start area always gets action 1,
                            ' whichever branch chose the action.
                            If ai = aj Then ActionType = 1
                            ' Each group adds two entries, both weighted 1: its five route steps
                            ' under key j, and its action type in Data1 under key j + 99000. The
                            ' scoring and the history branch look these up with FindNr.
                            CurrentMove.Add(j, 1, aj, ak, al, anExtra, ao, False)
                            CurrentMove.Add(j + 99000, 1, ActionType, 0, 0, 0, 0, False)
                        End If

                    Next


                    ' This loop has no TempGroupHQ test, so every group in the area group gets a
                    ' prioritised-target entry under key j + 199000, even groups without a route
                    ' in this candidate. It also overwrites any target copied from the previous
                    ' round.
                    For j = 0 To GroupCounter
                        If AreaGroup(CorpsStartLoc(j)) = CurrentAreaGroup Then
                            prioritatedtarget = GetHighestFuzzyVPGroup(j)
                            CurrentMove.Add(j + 199000, 1, prioritatedtarget, 0, 0, 0, 0, False)
                        End If
                    Next


                    'GetStrategy Score
                    score = GetStrategyScore(CurrentMove, False, CSng(moveno / maxmove))
                    ' The score above gets the share of the budget already used as its third
                    ' argument, e.g. candidate 50 of 200 passes 0.25.
                    If alllog = True Then AddLog("SCORE ====> " & Str(score))

                    ' A score equal to the current best is not stored, yet the slot counter still
                    ' moves on, so that HistoryMove slot stays empty and no score record points at
                    ' it.
                    If score <> bestscore Then
                        HistoryMove(HistoryMoveCounter) = CurrentMove
                        HistoryScoreList.Add(HistoryMoveCounter, score, 0, 0, 0, 0, 0, False)
                    End If

                    HistoryMoveCounter += 1
                    ' The list is kept sorted so index 0 has the lowest score and Counter the
                    ' highest, which the record choice above relies on.
                    HistoryScoreList.Sort()

                    ' Picks an index in the lower half of the sorted list. Example: Counter 500
                    ' and a draw of 60 give 0.6 * 0.5 * 500 = 150. Records are only dropped once
                    ' the list holds more than 451 entries, and then one per candidate, so it
                    ' stays near that size.
                    i = CInt(rndgen.Next(0, 100) / 100 * 0.5 * HistoryScoreList.Counter)
                    removenr = HistoryScoreList.Id(i)
                    If HistoryScoreList.Counter > 450 Then
                        If alllog = True Then AddLog("REMOVING NR " & Str(removenr) & " with score " & Str(HistoryScoreList.Weight(i)))
                        HistoryScoreList.Remove(removenr)
                    End If


                    '#################################### THIS IS THE BEST SCORE #########################################
                    If score > bestscore Then

                        ' CurrentMove is a new list for every candidate, so keeping a reference to
                        ' it as BestStrategy does not get changed by later candidates.
                        If alllog = True Then AddLog("NEW BEST SCORE = " & Str(score))

                        'the field variable should be saved
                        BestStrategy = CurrentMove

                        'save moves in Bestmove
                        bestscore = score

                    Else
                        '#################################### BEST SCORE REMAINS #############################################

                        If alllog = True Then AddLog("OLD BEST SCORE = " & Str(bestscore))

                    End If


                    ' Logs progress every STRATEGY_MOVEDIVIDER candidates, whatever alllog says.
                    If moveno Mod STRATEGY_MOVEDIVIDER = 0 Then
                        AddLog(Str(moveno) & ") Bestscore=" & Str(bestscore) & ", CurrentScore = " & Str(score))
                    End If

                Loop

                '######### COPY COMPLETE SEQUINCE OF MOVES ##########
                If Not IsNothing(BestStrategy) Then
                    ' Appends this group's best entries to the round list, so after all groups are
                    ' done MoveList(AreaGroupRound) holds every searched group's route, action and
                    ' target keys for the next round.
                    For q = 0 To BestStrategy.Counter
                        MoveList(AreaGroupRound).Add(BestStrategy.Id(q), BestStrategy.Weight(q), BestStrategy.Data1(q), BestStrategy.Data2(q), BestStrategy.Data3(q), BestStrategy.Data4(q), BestStrategy.Data5(q), False)
                    Next
                End If


                If FullLog = True Then WriteLog("10_FindBestStrategy_02_arearound" & AreaGroupRound.ToString & "_" & CurrentAreaGroup.ToString)
                LogCounter = -1
            Next

        Loop

        ' From here on BestStrategy is the one left by the last area group searched, and bestscore
        ' is its score.
        AddLog("START SYSTEMATICAL CORTEX")
        'After the first invasion point has been taken the AI should begin to
        'define more limited strategies with more systematical approaches.

        'Try to move with each group one step at a time through the areas bordering its route.


        ReDim CorpsStrategic(GroupCounter)
        Dim AirCap, StrategicCapHQ As Integer
        ' Without a cap HQ AirCap stays 0, so the strategic-flag budget below starts at 0.
        StrategicCapHQ = GetBestCapHQ(game.Data.Turn)
        If StrategicCapHQ > -1 Then AirCap = game.Data.UnitObj(StrategicCapHQ).AirCap
        ' StartCorpsStrategic holds the strategic flags of the best test so far; all start False.
        Dim StartCorpsStrategic() As Boolean
        ReDim StartCorpsStrategic(GroupCounter)

        '######################### AREA LEVEL LOOP ###################################################
        Dim AreaLevel As Integer
        ' Level n varies route step n. Level 1 replaces the whole route with a single border area
        ' of the start, or with the start itself. Level 2 keeps step 1 and replaces steps 2 to 5
        ' with a border area of step 1, and so on up to CapLimit.
        For AreaLevel = 1 To CapLimit

            Dim testgroup As Integer
            Dim testgroupmoved, testarea As Integer
            Dim testmove2 As SimpleList
            testgroup = -1

            'reset the movecounters
            testgroupmoved = -1

            testarea = 0

            'continue until no of the groups that are successfully move have a smaller MoveNo
            Dim EnterNextGroup As Boolean
            EnterNextGroup = True

            ' One pass scores one option for one group. Only a scored test sets EnterNextGroup.
            ' When the current group is skipped, is missing from the strategy, or the last group
            ' is passed, the loop for this level ends.
            Do While EnterNextGroup = True
                EnterNextGroup = False

                testmove2 = New SimpleList

                'start with a new target group and when the maxmove is succesful select this group - do not select this new group again
                For q = 0 To BestStrategy.Counter
                    ' Every pass starts from a fresh copy of the current best, so each test
                    ' changes one group's route and nothing else.
                    testmove2.Add(BestStrategy.Id(q), BestStrategy.Weight(q), BestStrategy.Data1(q), BestStrategy.Data2(q), BestStrategy.Data3(q), BestStrategy.Data4(q), BestStrategy.Data5(q), False)
                Next

                ' testgroup starts at -1 only so the first pass moves it to group 0.
                If testgroup = -1 Then testgroup += 1

                'If the group should move but fails, try to pick the next group

                ex = testmove2.FindNr(testgroup, -1, -1, -1, -1, -1)
                If ex > -1 Then

                    'the number of bordering areas to try from the area of this level
                    If AreaLevel = 1 Then testarea = 1 + AreaSupplyBorderCount(CorpsStartLoc(testgroup))
                    ' testarea is one more than the border count of the area the route reaches
                    ' before this level's step.
                    If AreaLevel = 2 Then testarea = 1 + AreaSupplyBorderCount(testmove2.Data1(ex))
                    If AreaLevel = 3 Then testarea = 1 + AreaSupplyBorderCount(testmove2.Data2(ex))
                    If AreaLevel = 4 Then testarea = 1 + AreaSupplyBorderCount(testmove2.Data3(ex))
                    If AreaLevel = 5 Then testarea = 1 + AreaSupplyBorderCount(testmove2.Data4(ex))


                    'when all bordering areas have been tried move on to the next group
                    If testgroupmoved >= testarea Then

                        testgroup += 1
                        If testgroup <= GroupCounter Then
                            ex = testmove2.FindNr(testgroup, -1, -1, -1, -1, -1)
                            If AreaLevel = 1 Then testarea = 1 + AreaSupplyBorderCount(CorpsStartLoc(testgroup))
                            If ex > -1 Then
                                If AreaLevel = 2 Then testarea = 1 + AreaSupplyBorderCount(testmove2.Data1(ex))
                                If AreaLevel = 3 Then testarea = 1 + AreaSupplyBorderCount(testmove2.Data2(ex))
                                If AreaLevel = 4 Then testarea = 1 + AreaSupplyBorderCount(testmove2.Data3(ex))
                                If AreaLevel = 5 Then testarea = 1 + AreaSupplyBorderCount(testmove2.Data4(ex))
                            End If
                        End If
                        testgroupmoved = -1

                    End If

                    If testgroup <= GroupCounter And ex > -1 Then

                        HasEvent = 0
                        hi = -1
                        If TempGroupHQ(testgroup) > -1 Then
                            hi = game.Data.UnitObj(TempGroupHQ(testgroup)).Historical
                            If hi > -1 Then
                                If game.Data.HistoricalUnitObj(hi).TempAttack > -1 Or game.Data.HistoricalUnitObj(hi).TempDefend > -1 Then
                                    HasEvent = 1
                                End If
                            End If
                        End If
                        ' Event groups are never varied. A route already stopped before this level
                        ' is not extended: at level 2 when step 1 equals the start, at level 3
                        ' when step 2 equals step 1. And binds tighter than Or in these tests.
                        If HasEvent = 0 And Not (AreaLevel > 1 And CorpsStartLoc(testgroup) = testmove2.Data1(ex) Or AreaLevel > 2 And testmove2.Data2(ex) = testmove2.Data1(ex)) Then
                            If Not (AreaLevel > 3 And testmove2.Data2(ex) = testmove2.Data3(ex) Or AreaLevel > 4 And testmove2.Data3(ex) = testmove2.Data4(ex)) Then

                                ' Options run from 0 to testarea. The values 0 to testarea - 1 are
                                ' passed to AreaSupplyBorder, and the value testarea takes the
                                ' keep option in the If below.
                                testgroupmoved += 1

                                ' The keep option: at level 1 the group stays on its start area
                                ' with action 1; at later levels the route stops at the step
                                ' already reached.
                                If testgroupmoved > testarea - 1 And ex > -1 Then
                                    'corpsaction and move are updated for testgroup
                                    If AreaLevel = 1 Then
                                        ai = CorpsStartLoc(testgroup)
                                    ElseIf AreaLevel = 2 Then
                                        aj = testmove2.Data1(ex)
                                    ElseIf AreaLevel = 3 Then
                                        ak = testmove2.Data2(ex)
                                    ElseIf AreaLevel = 4 Then
                                        al = testmove2.Data3(ex)
                                    ElseIf AreaLevel = 5 Then
                                        anExtra = testmove2.Data4(ex)
                                    End If
                                    If AreaLevel = 1 Then
                                        ActionType = 1
                                    End If
                                Else

                                    ' A border option. At level 1 it also sets action 3.
                                    If AreaLevel = 1 Then
                                        ai = AreaSupplyBorder(CorpsStartLoc(testgroup), testgroupmoved)
                                    End If
                                    If AreaLevel >= 2 Then ex = testmove2.FindNr(testgroup, -1, -1, -1, -1, -1)
                                    If ex > -1 Then
                                        If AreaLevel = 2 Then
                                            aj = AreaSupplyBorder(testmove2.Data1(ex), testgroupmoved)
                                        ElseIf AreaLevel = 3 Then
                                            ak = AreaSupplyBorder(testmove2.Data2(ex), testgroupmoved)
                                        ElseIf AreaLevel = 4 Then
                                            al = AreaSupplyBorder(testmove2.Data3(ex), testgroupmoved)
                                        ElseIf AreaLevel = 5 Then
                                            anExtra = AreaSupplyBorder(testmove2.Data4(ex), testgroupmoved)

                                        End If
                                    End If
                                    If AreaLevel = 1 Then
                                        ActionType = 3
                                    End If
                                End If

                                ' The chosen area is written into this level's step and every
                                ' later one, so the varied route ends there.
                                If ex > -1 Then
                                    If AreaLevel = 1 Then
                                        testmove2.Data1(ex) = ai
                                        testmove2.Data2(ex) = ai
                                        testmove2.Data3(ex) = ai
                                        testmove2.Data4(ex) = ai
                                        testmove2.Data5(ex) = ai
                                    ElseIf AreaLevel = 2 Then
                                        testmove2.Data2(ex) = aj
                                        testmove2.Data3(ex) = aj
                                        testmove2.Data4(ex) = aj
                                        testmove2.Data5(ex) = aj
                                    ElseIf AreaLevel = 3 Then
                                        testmove2.Data3(ex) = ak
                                        testmove2.Data4(ex) = ak
                                        testmove2.Data5(ex) = ak
                                    ElseIf AreaLevel = 4 Then
                                        testmove2.Data4(ex) = al
                                        testmove2.Data5(ex) = al
                                    ElseIf AreaLevel = 5 Then
                                        testmove2.Data5(ex) = anExtra
                                    End If

                                    ' Only level 1 changes the group's action-type entry.
                                    If AreaLevel = 1 Then
                                        ex = testmove2.FindNr(testgroup + 99000, -1, -1, -1, -1, -1)
                                        If ex > -1 Then testmove2.Data1(ex) = ActionType
                                    End If

                                    ' The rest of the search scores all groups together, so
                                    ' CurrentAreaGroup is pinned to 1 and the strategic flags are
                                    ' cleared before each test.
                                    CurrentAreaGroup = 1
                                    ReDim CorpsStrategic(GroupCounter)

                                    Dim aircorpsdone As Integer
                                    ' The flag budget is AirCap / 50, e.g. AirCap 400 gives 8.
                                    ' Half the time the best flags so far are restored instead and
                                    ' the budget is set to -1, which no non-negative strength can
                                    ' pass.
                                    aircorpsdone = CInt(AirCap / 50)
                                    'decide which corps should NOT be AircapCorps and which shoud be AirCapCorps

                                    If Rnd() < 0.5 Then
                                        For r = 0 To GroupCounter
                                            CorpsStrategic(r) = StartCorpsStrategic(r)
                                        Next
                                        aircorpsdone = -1
                                    End If

                                    Dim r2, aircorps, rounds3 As Integer
                                    r2 = 0
                                    ' With a separate coin flip, 0 to 99 random picks follow. A
                                    ' picked group with GroupType up to 5 is flagged strategic
                                    ' when its corpsstartStrength is below the remaining budget,
                                    ' and its strength is taken from the budget. Example: budget 8
                                    ' and strength 3 flags it and leaves 5.
                                    rounds3 = CInt(Rnd() * 99)
                                    If Rnd() < 0.5 Then
                                        Do While r2 < rounds3
                                            r2 += 1
                                            aircorps = CInt(Int(Rnd() * (GroupCounter + 1)))

                                            If corpsstartStrength(aircorps) < aircorpsdone And GroupType(aircorps) <= 5 Then
                                                CorpsStrategic(aircorps) = True
                                                aircorpsdone -= corpsstartStrength(aircorps)
                                            End If

                                        Loop
                                    End If

                                    'GetStrategy Score
                                    score = GetStrategyScore(testmove2, False, CSng(moveno / maxmove))
                                    ' moveno and maxmove keep their values from the last area
                                    ' group searched. A test is kept only when it scores strictly
                                    ' higher, and then its flags become the new starting flags.
                                    If score > bestscore Then
                                        AddLog("GROUP " & GroupName(testgroup) & " MOVE = " & Str(testgroupmoved) & "/" & Str(testarea))

                                        AddLog(Str(moveno) & ") New Bestscore=" & Str(bestscore) & ", CurrentScore = " & Str(score))

                                        ' testmove2 is rebuilt as a new list at the top of each
                                        ' pass, so later tests do not change the list held here.
                                        BestStrategy = testmove2
                                        bestscore = score

                                        For q = 0 To GroupCounter
                                            If CorpsStrategic(q) = True Then
                                                AddLog("GROUP " & GroupName(q) & " is STRATEGIC")
                                            End If
                                            StartCorpsStrategic(q) = CorpsStrategic(q)
                                        Next

                                    End If


                                    ' Progress is refreshed on a group's first option, for every
                                    ' fifth group number.
                                    If testgroupmoved = 0 And testgroup Mod 5 = 0 Then


                                        game.EditObj.AIProgressMax = GroupCounter
                                        game.EditObj.AIProgressNow = testgroup

                                        If AreaGroupCount > 1 Then
                                            game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(AreaLevel)
                                        Else
                                            game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(AreaLevel)
                                        End If
                                    End If

                                    ' Asks for another pass: the next option of this group, or the
                                    ' next group.
                                    EnterNextGroup = True
                                End If
                            End If
                        End If
                    End If


                End If

            Loop

        Next


        ' The last test left its own flags in CorpsStrategic, so the flags of the best scoring
        ' test are restored.
        For q = 0 To GroupCounter
            CorpsStrategic(q) = StartCorpsStrategic(q)
        Next


        '---- create the movelist>
        MoveList(AreaGroupRound) = New SimpleList
        ' The last round's entry is replaced by the result of the systematic pass.
        For q = 0 To BestStrategy.Counter
            MoveList(AreaGroupRound).Add(BestStrategy.Id(q), BestStrategy.Weight(q), BestStrategy.Data1(q), BestStrategy.Data2(q), BestStrategy.Data3(q), BestStrategy.Data4(q), BestStrategy.Data5(q), False)
        Next


        If FullLog = True Then WriteLog("10_FindBestStrategy_03_systematical_cortex")
        LogCounter = -1

        ' BestStrategy ends as a fresh copy of that entry, so it no longer shares a list object
        ' with MoveList.
        BestStrategy = New SimpleList
        If IsNothing(MoveList(AreaGroupRound)) = False Then

            For q = 0 To MoveList(AreaGroupRound).Counter Step 1
                BestStrategy.Add(MoveList(AreaGroupRound).Id(q), MoveList(AreaGroupRound).Weight(q), MoveList(AreaGroupRound).Data1(q), MoveList(AreaGroupRound).Data2(q), MoveList(AreaGroupRound).Data3(q), MoveList(AreaGroupRound).Data4(q), MoveList(AreaGroupRound).Data5(q), False)
            Next
        End If


    End Sub

End Class
