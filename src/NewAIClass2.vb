' Searches for the best plan for the current group of AI units, where a plan assigns each unit in
' the move matrix a target marker and GetMoveScore rates the whole plan. A random search first
' builds maxmove plans. Early passes come from doctrines and random markers, and later ones copy,
' mix and mutate stored plans picked by their normalized score; every plan is kept in HistoryMove
' and the sorted HistoryScoreList. When the regime's ProdBonus is at least 100, a hill-climbing
' pass then retries each non-strategic unit on each marker it can afford, and a final pass
' redirects every combat unit that can afford it to each group of markers sharing Data3 and Data4.
' The result ends in BestMove and BestScore, and TempMoveMatrixUnitMarker holds the best plan's
' markers, copied into MoveMatrixUnitMarker at the end when a best plan exists.
Partial Public Class NewAIClass
    Public Sub FindBestMove()
        ' Forces a full garbage collection before the search, which allocates a new SimpleList for
        ' every candidate plan and every systematic trial.
        System.GC.Collect()

        ' Reseeds the Rnd generator from the turn number, the round and the map width; every Rnd
        ' draw in the search below comes from this sequence.
        Randomize(game.Data.Turn + game.Data.Round + game.Data.MapObj(0).MapWidth)

        ' The first scored plan becomes best whatever it scores, because BestMove is still Nothing
        ' then; later plans must beat the stored score.
        Dim BestScore As Integer = -9999
        Dim CurrentScore As Integer
        Dim CurrentMove As SimpleList
        ' With doaddlog left False, the per-unit and per-mode AddLog calls guarded by it are
        ' skipped, while the unguarded AddLog calls still run.
        Dim doaddlog As Boolean = False

        ' Each unitdiff value holds the pass in which its doctrine last fired. A doctrine branch
        ' stays open while its value is at least strategycount, so it serves every eligible unit
        ' of the first pass that reaches it and then closes: unitdiff1 starts at 99999, is set to
        ' 1 in pass 1, and fails 1 >= 2 from pass 2 on.
        Dim unitdiff1, unitdiff2, unitdiff3 As Integer
        Dim strategycount As Integer = 0

        ' Meeting is cleared on every call and set only by stance 3, while Attacker is changed
        ' only by stances 1 and 2 and otherwise keeps the value it had before this call.
        Meeting = False

        Dim islargestarmy As Boolean
        If GetLargestArmy() = GetGameDataTurn() Then
            islargestarmy = True
        Else
            islargestarmy = False
        End If

        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 1 Then
            Attacker = True
        End If
        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 2 Then
            Attacker = False
        End If
        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 3 Then
            Meeting = True
        End If

        ' The history starts empty on each call; HistoryMove slots are indexed by
        ' HistoryMoveCounter, and HistoryScoreList pairs each slot number with that plan's score.
        HistoryScoreList = New SimpleList
        HistoryMoveCounter = 0

        BestMove = Nothing

        ' With no markers in MarkerList the search returns at once and BestMove stays Nothing.
        If MarkerList.Counter = -1 Then
            Exit Sub
        End If

        Dim movecount As Integer = 0

        Dim k2 As Integer

        Dim i, j As Integer
        Dim j2, j3, j4 As Integer
        Dim x As Integer
        Dim currentmarker As Integer

        Dim maxmove As Integer

        Dim k, l, m As Integer

        Dim arb As Boolean()

        Dim MarkerList2 As SimpleList

        Dim rnd1 As Single
        Dim rnd2 As Single
        Dim rnd3 As Single
        Dim rnd4 As Single
        Dim scoreratio As Single

        Dim Setting As Integer

        Dim mm2 As Integer
        Dim oldcat As Integer
        Dim n0 As Integer
        Dim sk As Integer
        Dim n As Integer
        Dim Setting2 As Integer
        Dim Setting3 As Boolean
        Dim setting4 As Integer
        Dim fromunit As Integer
        Dim tounit As Integer
        Dim fullhist As Integer

        Dim realtargetx As Integer
        Dim realtargety As Integer

        Dim unitid As Integer
        Dim chosenmarker As Integer

        Dim moveapDollPreview As Coordinate

        ' maxmove is the number of random-search passes. It grows with the square root of the
        ' matrix size above ROLESTRATEGICBOMBER units (60 units give sqrt(60 / 15) = 2 times the
        ' base), shrinks in later attack rounds, is cut further for five or fewer units, and is
        ' floored at ROLEARMOUR. Each assignment to this Integer rounds the Double result.
        maxmove = DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE

        If MoveMatrixCounter > ROLESTRATEGICBOMBER Then
            maxmove = maxmove * Math.Sqrt(MoveMatrixCounter / 15)
        End If
        If MoveAndAttackRound > 1 Then
            maxmove = maxmove / MoveAndAttackRound
        End If

        ' Small groups get fewer passes: if maxmove is 200 when this block is reached, a single
        ' unit gets 200 / 4 = 50 and three units get 200 / 2.5 = 80, unless the floor below raises
        ' it.
        If MoveMatrixCounter <= 1 Then
            maxmove = maxmove / 4
        ElseIf MoveMatrixCounter <= 2 Then
            maxmove = maxmove / 3
        ElseIf MoveMatrixCounter <= 3 Then
            maxmove = maxmove / 2.5
        ElseIf MoveMatrixCounter <= 4 Then
            maxmove = maxmove / 2
        ElseIf MoveMatrixCounter <= 5 Then
            maxmove = maxmove / 1.5
        End If

        If maxmove < ROLEARMOUR Then maxmove = ROLEARMOUR

        unitdiff1 = 99999
        unitdiff2 = 9999
        unitdiff3 = 9999

        ' Both arrays cover matrix indices 1 to 90, with -1 meaning no marker.
        ' MoveMatrixUnitMarker holds the plan being built and TempMoveMatrixUnitMarker the markers
        ' of the best plan so far.
        For j = 1 To 90
            MoveMatrixUnitMarker(j) = -1
            TempMoveMatrixUnitMarker(j) = -1
        Next

        If doaddlog = True Then AddLog("MAXMOVE = " & Str(maxmove))

        ' Computes the power and combat improve percent of each placed, non-predefined unit once
        ' and stores them on the unit object before any plan is scored; the values are logged for
        ' OpGroup 1.
        For j = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(j).X > -1 And game.Data.UnitObj(j).PreDef = -1 Then
                game.Data.UnitObj(j).TempUnitPower = GetUnitPower(j, False)
                game.Data.UnitObj(j).TempCombatImprovePercent = game.HandyFunctionsObj.GetCombatImprovePercent(j)

                If OpGroup = 1 Then
                    AddLog(game.Data.UnitObj(j).Name & " TEMPUNITPOWER = " & Str(game.Data.UnitObj(j).TempUnitPower) & " , COMBATIMPRPERCENT=" & Str(game.Data.UnitObj(j).TempCombatImprovePercent))
                End If
            End If
        Next j

        'DEFINE EDGES OF OWN ADVANCE MATRIX
        AAM1.x = game.Data.MapObj(0).MapWidth
        AAM1.y = game.Data.MapObj(0).MapHeight
        AAM2.x = -1
        AAM2.y = -1
        ' Finds the bounding box of all cells with a positive FullAdvanceMatrix value, kept in
        ' AAM1 (minimum) and AAM2 (maximum). With no such cell the box stays inverted, with AAM1
        ' at the map size and AAM2 at -1.
        For jj As Integer = 0 To game.Data.MapObj(0).MapWidth
            For jj2 As Integer = 0 To game.Data.MapObj(0).MapHeight
                If FullAdvanceMatrix(jj, jj2) > 0 Then
                    If jj < AAM1.x Then AAM1.x = jj
                    If jj2 < AAM1.y Then AAM1.y = jj2
                    If jj > AAM2.x Then AAM2.x = jj
                    If jj2 > AAM2.y Then AAM2.y = jj2
                End If
            Next jj2
        Next jj

        'DEFINE EDGES OF ENEMY MARKERS
        CMS1.x = game.Data.MapObj(0).MapWidth
        CMS1.y = game.Data.MapObj(0).MapHeight
        CMS2.x = -1
        CMS2.y = -1
        ' CMS1 and CMS2 bound every enemy unit in EnemyMatrixUnit, padded by ROLEARMOUR hexes and
        ' clamped to the map. With a padding of 3, an enemy at (1, 10) widens the box to at least
        ' (0, 7)-(4, 13). With no enemies the box stays inverted.
        For j = 1 To EnemyMatrixCounter
            k = EnemyMatrixUnit(j)
            l = game.Data.UnitObj(k).X
            m = game.Data.UnitObj(k).Y
            If Math.Max(0, l - ROLEARMOUR) < CMS1.x Then CMS1.x = Math.Max(0, l - ROLEARMOUR)
            If Math.Max(0, m - ROLEARMOUR) < CMS1.y Then CMS1.y = Math.Max(0, m - ROLEARMOUR)
            If Math.Min(game.Data.MapObj(0).MapWidth, l + ROLEARMOUR) > CMS2.x Then CMS2.x = Math.Min(game.Data.MapObj(0).MapWidth, l + ROLEARMOUR)
            If Math.Min(game.Data.MapObj(0).MapHeight, m + ROLEARMOUR) > CMS2.y Then CMS2.y = Math.Min(game.Data.MapObj(0).MapHeight, m + ROLEARMOUR)
        Next

        ' Random search: each pass builds one complete plan in CurrentMove, scores it and records
        ' it. Entries are added as (id, 1, matrix index, marker index, x, y), where the marker
        ' index points into the list chosen for that unit's category.
        Do Until strategycount >= maxmove
            CurrentMove = New SimpleList
            strategycount += 1
            AddMarkers()

            ' Progress is published on the first pass and on every STRATEGY_MOVEDIVIDER-th pass;
            ' the percent rounds strategycount / maxmove, so pass 50 of 200 shows 25%.
            If strategycount = 1 Or strategycount Mod STRATEGY_MOVEDIVIDER = 0 Then
                game.EditObj.AIProgressMax = maxmove
                game.EditObj.AIProgressNow = strategycount
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(strategycount / maxmove * 100))) & "% completed."
            End If

            Setting3 = False

            ' Only while strategycount + ROLEARMOUR is below maxmove, a pass has a 2% chance to
            ' reopen the center-target doctrine (unitdiff2), or else a 2% chance to reopen the
            ' closest-target doctrine (unitdiff3). Setting3 then forces every non-strategic unit
            ' of this pass into the doctrine and random branch.
            If strategycount + ROLEARMOUR < maxmove Then
                If Rnd() < 0.02 Then
                    unitdiff2 = 9999
                    Setting3 = True
                Else
                    If Rnd() < 0.02 Then
                        unitdiff3 = 9999
                        Setting3 = True
                    End If
                End If
            End If

            ' Only the working array is cleared per pass; TempMoveMatrixUnitMarker keeps the best
            ' plan's markers.
            For j = 1 To 90
                MoveMatrixUnitMarker(j) = -1
            Next

            ' These four draws are shared by every unit of the pass. Because rnd1 is tested the
            ' same way for each unit, a pass applies the shock-and-awe or HQ-focus doctrine either
            ' to all of its doctrine-branch units or to none; the chance is 10% for an attacker
            ' and 5% otherwise.
            rnd1 = Rnd()
            rnd2 = Rnd()
            rnd3 = Rnd()
            rnd4 = Rnd()

            ' Loops over matrix indices, not unit ids: j indexes MoveMatrix, MoveMatrixUnitMarker
            ' and plan entries, and j2 is the unit id behind it; slots holding -1 are skipped.
            For j = 1 To MoveMatrixCounter
                j2 = MoveMatrixUnit(j)

                If j2 > -1 Then

                    ' Picks the marker list by category: 1 uses MarkerList, 2 and 5 ArtMarkerList,
                    ' 3 AirMarkerList, and 4 EngineerMarkerList unless that list is empty. Any
                    ' other category leaves MarkerList2 as it was set for the previous unit, or
                    ' Nothing for the first one, which the non-strategic branch tests for.
                    If game.Data.UnitObj(j2).TempCategory = 1 Then MarkerList2 = MarkerList
                    If game.Data.UnitObj(j2).TempCategory = 2 Then MarkerList2 = ArtMarkerList
                    If game.Data.UnitObj(j2).TempCategory = 5 Then MarkerList2 = ArtMarkerList
                    If game.Data.UnitObj(j2).TempCategory = 3 Then MarkerList2 = AirMarkerList
                    If game.Data.UnitObj(j2).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            MarkerList2 = EngineerMarkerList
                        Else
                            MarkerList2 = MarkerList
                        End If
                    End If

                    ' Strategic units are not searched. Every pass gives them the same target, the
                    ' center of the AIAttack area when AIAttackStyle is 3 and of the AIDefend area
                    ' otherwise, and no entry when that area is -1.
                    If game.Data.UnitObj(j2).TempStrategic = True Then
                        If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => Strategic Move")

                        If game.Data.UnitObj(j2).AIAttackStyle = 3 Then
                            chosenmarker = game.Data.UnitObj(j2).AIAttack
                        Else
                            chosenmarker = game.Data.UnitObj(j2).AIDefend
                        End If

                        If chosenmarker > -1 Then
                            realtargetx = AreaCenter(chosenmarker).x
                            realtargety = AreaCenter(chosenmarker).y

                            n = -1
                            ' If the target hex holds units of another regime, the target moves to
                            ' the marker with the highest GetTscore. n starts at -1, so the first
                            ' marker scoring above -1 is taken and only a strictly higher score
                            ' replaces it.
                            If game.Data.MapObj(0).HexObj(realtargetx, realtargety).UnitCounter > -1 And GetRegime(game.Data.MapObj(0).HexObj(realtargetx, realtargety).Regime) <> GetGameDataTurn Then
                                k = 0
                                While k <= MarkerList2.Counter
                                    If GetTscore(MarkerList2.Data1(k), MarkerList2.Data2(k), -1) > n Then
                                        realtargetx = MarkerList2.Data1(k)
                                        realtargety = MarkerList2.Data2(k)
                                        n = GetTscore(realtargetx, realtargety, -1)
                                    End If

                                    k += 1
                                End While
                            End If
                            unitid = -1

                            ' Finds the marker at the target hex, and with several matches the
                            ' last one wins. A missing marker is appended to MarkerList2 with id
                            ' 50000 plus movecount and weight 2, so later passes find it instead
                            ' of adding another; ids of 9999 or more are tried only by chance in
                            ' the systematic pass.
                            k = 0

                            While k <= MarkerList2.Counter
                                If MarkerList2.Data1(k) = realtargetx And MarkerList2.Data2(k) = realtargety Then
                                    unitid = k
                                End If
                                k += 1
                            End While

                            If unitid = -1 Then
                                MarkerList2.Add(50000 + movecount, 2, realtargetx, realtargety, -1, -1, 0, True)
                                unitid = MarkerList2.Counter
                            End If
                            CurrentMove.Add(movecount, 1, j, unitid, realtargetx, realtargety)

                            setting4 = 0

                            MoveMatrixUnitMarker(j) = unitid
                        End If
                    Else

                        If MarkerList2 IsNot Nothing = True Then

                            ' The doctrine and random branch runs in the first eighth of the
                            ' passes (passes 1 to 25 of 200) and in any pass where Setting3 was
                            ' set; other passes derive the unit's marker from stored plans.
                            If Setting3 = True Or strategycount <= maxmove / 8 Then
                                If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => Random / Doctrines")
                                movecount += 1
                                setting4 = 1
                                ' setting4 = 1 means no marker has been assigned yet. A doctrine
                                ' that finds a marker clears it; otherwise the random loop below
                                ' tries up to 100 random markers, with n0 counting the tries,
                                ' until one is reachable. If none is, the unit gets no entry in
                                ' this plan.
                                n0 = 0

                                'DOCTRINES 
                                If (Attacker = True And rnd1 < 0.1 Or Attacker = False And rnd1 < 0.05) And game.Data.UnitObj(j2).IsHQ = False Then
                                    'shock and awe
                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => ShockAwe Doctrine")
                                    ' Non-HQ units take the marker from ReturnShockAndAweMarker,
                                    ' given the shared rnd2; a result of -1 leaves setting4 at 1,
                                    ' so the random loop still runs.
                                    chosenmarker = ReturnShockAndAweMarker(MarkerList2, rnd2, j, j2)
                                    If chosenmarker > -1 Then

                                        sk = MarkerList2.Data1(chosenmarker)
                                        mm2 = MarkerList2.Data2(chosenmarker)
                                        CurrentMove.Add(movecount, 1, j, chosenmarker, sk, mm2)
                                        setting4 = 0
                                        MoveMatrixUnitMarker(j) = chosenmarker
                                    End If
                                ElseIf (Attacker = True And rnd1 < 0.1 Or Attacker = False And rnd1 < 0.05) And game.Data.UnitObj(j2).IsHQ = True Then
                                    'take marker in focus
                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => HQ in focus Doctrine")
                                    ' HQ units stay on the marker at their own hex when one
                                    ' exists.
                                    chosenmarker = GetSameCoordinateMarker(j2, MarkerList2)
                                    If chosenmarker > -1 Then

                                        sk = MarkerList2.Data1(chosenmarker)
                                        mm2 = MarkerList2.Data2(chosenmarker)
                                        CurrentMove.Add(movecount, 1, j, chosenmarker, sk, mm2)
                                        setting4 = 0
                                        MoveMatrixUnitMarker(j) = chosenmarker
                                    End If

                                ElseIf unitdiff1 >= strategycount Then
                                    'do nothing
                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => Do not move doctrine")
                                    ' The do-not-move doctrine covers all doctrine-branch units of
                                    ' the first pass that reaches it, each staying on the marker
                                    ' at its own hex when there is one.
                                    chosenmarker = GetSameCoordinateMarker(j2, MarkerList2)
                                    unitdiff1 = strategycount
                                    If chosenmarker > -1 Then

                                        sk = MarkerList2.Data1(chosenmarker)
                                        mm2 = MarkerList2.Data2(chosenmarker)
                                        CurrentMove.Add(movecount, 1, j, chosenmarker, sk, mm2)
                                        setting4 = 0
                                        MoveMatrixUnitMarker(j) = chosenmarker
                                    End If
                                ElseIf unitdiff2 >= strategycount And (game.Data.UnitObj(j2).AIAttack > -1 Or game.Data.UnitObj(j2).AIDefend > -1) And game.Data.UnitObj(j2).IsHQ = False Then
                                    'go into focus
                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => Center Target Doctrine")
                                    ' Heads for the center of the unit's attack area if it has
                                    ' one, else its defend area, through GetMarkerForCoordinate;
                                    ' unitdiff2 then closes this doctrine after the current pass.
                                    If game.Data.UnitObj(j2).AIAttack > -1 Then
                                        chosenmarker = GetMarkerForCoordinate(j2, AreaCenter(game.Data.UnitObj(j2).AIAttack).x, AreaCenter(game.Data.UnitObj(j2).AIAttack).y)
                                    Else
                                        chosenmarker = GetMarkerForCoordinate(j2, AreaCenter(game.Data.UnitObj(j2).AIDefend).x, AreaCenter(game.Data.UnitObj(j2).AIDefend).y)
                                    End If
                                    unitdiff2 = strategycount
                                    If chosenmarker > -1 Then

                                        If chosenmarker > -1 Then
                                            sk = MarkerList2.Data1(chosenmarker)
                                            mm2 = MarkerList2.Data2(chosenmarker)
                                            CurrentMove.Add(movecount, 1, j, chosenmarker, sk, mm2)
                                            setting4 = 0
                                            MoveMatrixUnitMarker(j) = chosenmarker
                                        End If
                                    End If

                                ElseIf unitdiff2 >= strategycount And (game.Data.UnitObj(j2).AIAttack > -1 Or game.Data.UnitObj(j2).AIDefend > -1) And game.Data.UnitObj(j2).IsHQ = True Then

                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => Central Target Doctrine (HQ behind)")
                                    ' An HQ under the center-target doctrine gets a uniformly
                                    ' random marker with no reach check. Int(Rnd() * (Counter +
                                    ' 1)) yields 0 to Counter, so a list of 5 markers (Counter 4)
                                    ' gives 0 to 4.
                                    n = Int(Rnd() * (MarkerList2.Counter + 1))
                                    sk = MarkerList2.Data1(n)
                                    mm2 = MarkerList2.Data2(n)
                                    CurrentMove.Add(movecount, 1, j, n, sk, mm2)
                                    setting4 = 0
                                    MoveMatrixUnitMarker(j) = n


                                ElseIf unitdiff3 >= strategycount And (game.Data.UnitObj(j2).AIAttack > -1 Or game.Data.UnitObj(j2).AIDefend > -1) And game.Data.UnitObj(j2).IsHQ = False Then

                                    'go closest enemy, everything else
                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => Closest Target")
                                    ' The closest-target doctrine takes its marker from
                                    ' GetMarkerForClosestEnemy, and unitdiff3 closes the doctrine
                                    ' after this pass.
                                    chosenmarker = GetMarkerForClosestEnemy(j2)
                                    unitdiff3 = strategycount

                                    If chosenmarker > -1 Then

                                        If chosenmarker > -1 Then
                                            sk = MarkerList2.Data1(chosenmarker)
                                            mm2 = MarkerList2.Data2(chosenmarker)
                                            CurrentMove.Add(movecount, 1, j, chosenmarker, sk, mm2)
                                            setting4 = 0
                                            MoveMatrixUnitMarker(j) = chosenmarker
                                        End If
                                    End If
                                ElseIf unitdiff3 >= strategycount And (game.Data.UnitObj(j2).AIAttack > -1 Or game.Data.UnitObj(j2).AIDefend > -1) And game.Data.UnitObj(j2).IsHQ = True Then
                                    'go closest enemy, hq
                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => Closest Target (HQ)")
                                    ' HQ units under the closest-target doctrine also get a random
                                    ' marker with no reach check.
                                    n = Int(Rnd() * (MarkerList2.Counter + 1))
                                    sk = MarkerList2.Data1(n)
                                    mm2 = MarkerList2.Data2(n)
                                    CurrentMove.Add(movecount, 1, j, n, sk, mm2)
                                    setting4 = 0
                                    MoveMatrixUnitMarker(j) = n
                                End If

                                'RANDOM MARKER COORDINATE
                                Do While n0 < 100 And setting4 = 1
                                    n0 += 1
                                    ' A random marker is accepted only if MoveMatrix gives the
                                    ' unit a cost below 9999 to reach it or the unit already
                                    ' stands on it.
                                    n = Int(Rnd() * (MarkerList2.Counter + 1))

                                    'does the unit can reach the marker?
                                    If MoveMatrix(j, MarkerList2.Data1(n), MarkerList2.Data2(n)) < 9999 Or (game.Data.UnitObj(j2).X = MarkerList2.Data1(n) And game.Data.UnitObj(j2).Y = MarkerList2.Data2(n)) Then

                                        ' Each ElseIf draws a fresh Rnd(), and VB's And does not
                                        ' short-circuit. So a combat unit in corps stance 1
                                        ' reaches the own-hex branch with 0.75 x 0.25 = 18.75%,
                                        ' while a non-combat, non-air unit in that stance reaches
                                        ' it with 25%.
                                        If Rnd() < 0.25 And game.Data.UnitObj(j2).TempCategory = 1 Then
                                            'random combat unit => 25% odds => take a marker not in its marker routine, but nearby
                                            If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => RANDOM : MUTATED MARKER")
                                            ' The shift Int(Rnd() * 4 - 2) is -2, -1, 0 or 1. The
                                            ' board check runs first so MoveMatrix is never
                                            ' indexed off the map, and a hex costing 9999 or more
                                            ' also falls back to the marker's own hex. The entry
                                            ' keeps marker index n while its x and y may differ.
                                            sk = MarkerList2.Data1(n) + Int(Rnd() * 4 - 2)
                                            mm2 = MarkerList2.Data2(n) + Int(Rnd() * 4 - 2)
                                            If sk < 0 Or mm2 < 0 Or sk > game.Data.MapObj(0).MapWidth Or mm2 > game.Data.MapObj(0).MapHeight Then
                                                'outside board
                                                sk = MarkerList2.Data1(n)
                                                mm2 = MarkerList2.Data2(n)

                                            End If

                                            If MoveMatrix(j, sk, mm2) >= 9999 Then
                                                sk = MarkerList2.Data1(n)
                                                mm2 = MarkerList2.Data2(n)
                                            End If
                                        ElseIf Rnd() < 0.25 And game.Data.UnitObj(j2).TempCategory <> 3 And CorpsStance(OpGroup) = 1 Then
                                            'non-air units in corps stance 1 => 25% odds => take the current marker (if present)
                                            If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => RANDOM AIR : Own Coordinate")

                                            ' If the unit has a marker on its own hex, that marker
                                            ' replaces n; otherwise the random marker n drawn
                                            ' above is kept.
                                            chosenmarker = GetSameCoordinateMarker(j2, MarkerList2)
                                            If chosenmarker > -1 Then
                                                n = chosenmarker
                                            End If
                                            sk = MarkerList2.Data1(n)
                                            mm2 = MarkerList2.Data2(n)

                                        ElseIf Rnd() < 0.25 And game.Data.UnitObj(j2).IsHQ = True Then
                                            'hq => 25% odds => take the current marker (if present)
                                            chosenmarker = GetSameCoordinateMarker(j2, MarkerList2)
                                            If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => RANDOM HQ : Different Coordinate")
                                            If chosenmarker > -1 Then
                                                n = chosenmarker
                                            End If
                                            sk = MarkerList2.Data1(n)
                                            mm2 = MarkerList2.Data2(n)
                                        Else
                                            If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => RANDOM : RANDOM MARKER")

                                            sk = MarkerList2.Data1(n)
                                            mm2 = MarkerList2.Data2(n)
                                        End If

                                        movecount += 1
                                        CurrentMove.Add(movecount, 1, j, n, sk, mm2)
                                        setting4 = 0
                                        MoveMatrixUnitMarker(j) = n

                                    End If
                                Loop
                            Else
                                'random focus

                                Dim tempra As New Random(strategycount + game.Data.Round * 4002)
                                ' tempra is rebuilt for each unit with the seed strategycount +
                                ' Round * 4002, so every unit in a pass gets the same simweight0
                                ' and the same mode; only the Rnd() tweaks differ per unit. The
                                ' fourth root pushes the threshold toward 1, so a draw of 0.0625
                                ' becomes 0.5.
                                Dim simweight0 As Single = tempra.Next(0, 100000) / 100000
                                simweight0 = Math.Sqrt(Math.Sqrt(simweight0))

                                'OP: Randomly use part of historical results from top of list, or copy a result in the middle
                                Dim topmode As Integer = 0

                                ' The last three passes (maxmove - 2 to maxmove) use threshold 1
                                ' and topmode 1, which rules out the copy-other and doctrine
                                ' options. Otherwise, a first draw below STRATEGY_MOVEDIVIDER
                                ' mixes records with a 50% chance of threshold 1, a second draw
                                ' above it mutates the top record, and the rest mixes old records.
                                If strategycount >= maxmove - 2 Then
                                    'top 2 must always be top result
                                    simweight0 = 1
                                    topmode = 1
                                    If doaddlog = True Then AddLog("MODE: Mutate top record")
                                Else
                                    If tempra.Next(0, 100) < STRATEGY_MOVEDIVIDER Then
                                        If Rnd() > 0.5 Then simweight0 = 1

                                        If doaddlog = True Then AddLog("MODE: Mix old record with top record")
                                    Else
                                        If tempra.Next(0, 100) > STRATEGY_MOVEDIVIDER Then
                                            simweight0 = 1
                                            topmode = 1
                                            If doaddlog = True Then AddLog("MODE: Mutate top record")

                                        Else
                                            If Rnd() > 0.5 Then simweight0 = Math.Sqrt(Math.Sqrt(Rnd()))

                                            If doaddlog = True Then AddLog("MODE: Mix old record with other old record")

                                        End If

                                    End If

                                End If


                                ' simweight is the chance that a unit departs from copying its own
                                ' entry, min(0.5, 2 / (1 + units)). Three units give 0.5 and nine
                                ' units give 0.2, so about 80% of those units copy.
                                Dim simweight As Single = Math.Min(0.5, 2 / (1 + MoveMatrixCounter))

                                If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => VARIATIONS OF SUCCESFULL")

                                'copy own or other successfull move

                                For m = HistoryScoreList.Counter To 0 Step -1

                                    ' Scans stored plans from the highest list index down and uses
                                    ' the first whose normalized score, (its score - score at
                                    ' index 0) / (score at the last index - score at index 0), is
                                    ' at most simweight0. With scores 10, 40, 70 and 100 the
                                    ' ratios are 0, 0.33, 0.67 and 1, so simweight0 0.5 picks the
                                    ' plan scoring 40.
                                    j4 = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)

                                    scoreratio = (HistoryScoreList.Weight(m) - HistoryScoreList.Weight(0)) / j4
                                    If scoreratio <= simweight0 Then
                                        sk = HistoryScoreList.Id(m)
                                        movecount += 1
                                        ' In pass maxmove - 2 each unit copies its own entry from
                                        ' the chosen plan. An HQ instead takes
                                        ' GetNormalDefensiveCenterMarker when that returns a
                                        ' marker, with the coordinates read from MarkerList.
                                        If strategycount = maxmove - 2 Then
                                            If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => COPY MARKER FROM SELF + GIVE DEFENSIVE LOC TO HQ")
                                            mm2 = HistoryMove(sk).FindNr(-1, j, -1, -1, -1, -1)
                                            If mm2 > -1 Then
                                                ' The found entry's Data1 is a matrix index, so
                                                ' MoveMatrixUnit turns it back into a unit id for
                                                ' the IsHQ test.
                                                j2 = MoveMatrixUnit(HistoryMove(sk).Data1(mm2))
                                                chosenmarker = -1
                                                If game.Data.UnitObj(j2).IsHQ = True Then
                                                    chosenmarker = GetNormalDefensiveCenterMarker(j2, HistoryMove(sk).Data1(mm2))
                                                    If chosenmarker > -1 Then
                                                        CurrentMove.Add(movecount, 1, j, chosenmarker, MarkerList.Data1(chosenmarker), MarkerList.Data2(chosenmarker))
                                                        MoveMatrixUnitMarker(j) = chosenmarker
                                                    End If
                                                End If
                                                If chosenmarker = -1 Then
                                                    ' Without an HQ marker the whole entry is copied,
                                                    ' including Data5. The working marker is updated to
                                                    ' match, so a snapshot taken for a new best plan
                                                    ' agrees with its entries.
                                                    CurrentMove.Add(movecount, 1, j, HistoryMove(sk).Data2(mm2), HistoryMove(sk).Data3(mm2), HistoryMove(sk).Data4(mm2), HistoryMove(sk).Data5(mm2))
                                                    MoveMatrixUnitMarker(j) = HistoryMove(sk).Data2(mm2)
                                                End If
                                            End If
                                        ElseIf strategycount = maxmove - 1 Then
                                            If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => COPY MARKER FROM SELF + GIVE FALLBACK LOC TO HQ")
                                            mm2 = HistoryMove(sk).FindNr(-1, j, -1, -1, -1, -1)
                                            If mm2 > -1 Then
                                                j2 = MoveMatrixUnit(HistoryMove(sk).Data1(mm2))
                                                chosenmarker = -1
                                                If game.Data.UnitObj(j2).IsHQ = True Then
                                                    chosenmarker = GetNormalFallbackCenterMarker(j2, HistoryMove(sk).Data1(mm2))
                                                    If chosenmarker > -1 Then
                                                        CurrentMove.Add(movecount, 1, j, chosenmarker, MarkerList.Data1(chosenmarker), MarkerList.Data2(chosenmarker))
                                                        MoveMatrixUnitMarker(j) = chosenmarker
                                                    End If
                                                End If
                                                If chosenmarker = -1 Then
                                                    CurrentMove.Add(movecount, 1, j, HistoryMove(sk).Data2(mm2), HistoryMove(sk).Data3(mm2), HistoryMove(sk).Data4(mm2), HistoryMove(sk).Data5(mm2))
                                                    MoveMatrixUnitMarker(j) = HistoryMove(sk).Data2(mm2)
                                                End If
                                            End If

                                        Else

                                            ' In the usual case, with probability 1 - simweight,
                                            ' the unit keeps its entry from the chosen plan; if
                                            ' that plan has none, the unit gets no entry in this
                                            ' pass.
                                            If Rnd() > simweight Then
                                                If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => COPY MARKER FROM SELF")

                                                mm2 = HistoryMove(sk).FindNr(-1, j, -1, -1, -1, -1)
                                                If mm2 > -1 Then
                                                    CurrentMove.Add(movecount, 1, j, HistoryMove(sk).Data2(mm2), HistoryMove(sk).Data3(mm2), HistoryMove(sk).Data4(mm2), HistoryMove(sk).Data5(mm2))
                                                    MoveMatrixUnitMarker(j) = HistoryMove(sk).Data2(mm2)
                                                End If
                                            ElseIf Rnd() < 0.1 And topmode = 0 Then
                                                'copy other successfull move
                                                If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => COPY MARKER FROM OTHER STRAT.")
                                                ' This option also looks up unit j's own entry in
                                                ' the chosen plan, this time without Data5. Only
                                                ' when that entry is missing does it fall back to a
                                                ' random marker, with no reach check.
                                                mm2 = HistoryMove(sk).FindNr(-1, j, -1, -1, -1, -1)
                                                If mm2 > -1 Then
                                                    movecount += 1
                                                    chosenmarker = HistoryMove(sk).Data2(mm2)
                                                    realtargetx = HistoryMove(sk).Data3(mm2)
                                                    realtargety = HistoryMove(sk).Data4(mm2)
                                                    CurrentMove.Add(movecount, 1, j, chosenmarker, realtargetx, realtargety)
                                                    MoveMatrixUnitMarker(j) = chosenmarker
                                                Else
                                                    chosenmarker = Int(Rnd() * (MarkerList2.Counter + 1))
                                                    realtargetx = MarkerList2.Data1(chosenmarker)
                                                    realtargety = MarkerList2.Data2(chosenmarker)

                                                    movecount += 1
                                                    CurrentMove.Add(movecount, 1, j, chosenmarker, realtargetx, realtargety)
                                                    setting4 = 0
                                                    MoveMatrixUnitMarker(j) = chosenmarker
                                                    mm2 = -1
                                                End If


                                            ElseIf Rnd() < 0.5 And topmode = 0 Then
                                                'randomly apply an doctrine to the current unit
                                                Setting2 = Rnd() * 100

                                                ' Setting picks the scope and Setting2 the doctrine,
                                                ' each a Rnd() * 100 value rounded to an Integer. A
                                                ' Setting below STRATEGY_MINIMUMEPATURN limits the
                                                ' doctrine to unit j; otherwise every matrix index
                                                ' from 1 to MoveMatrixCounter is visited.
                                                Setting = Rnd() * 100

                                                If Setting < STRATEGY_MINIMUMEPATURN Then
                                                    fromunit = j
                                                    tounit = j
                                                    fullhist = 0
                                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => DOCTRINE. JUST THIS UNIT.")
                                                Else
                                                    fromunit = 1
                                                    tounit = MoveMatrixCounter
                                                    fullhist = 1
                                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => DOCTRINE. FULL HISTORICAL.")
                                                End If

                                                For mm2 = fromunit To tounit
                                                    oldcat = 0
                                                    ' Which visited units join depends on rule variable
                                                    ' 356. At 0, a unit joins when it shares j's
                                                    ' Historical value (not -1), or always when only j
                                                    ' is visited. Otherwise j joins, and each other unit
                                                    ' joins when Rnd() exceeds 2 / MoveMatrixCounter,
                                                    ' 80% with 10 units. Either way the category must
                                                    ' match j's.
                                                    If game.Data.RuleVar(356) = 0 Then
                                                        If (game.Data.UnitObj(MoveMatrixUnit(j)).Historical = game.Data.UnitObj(MoveMatrixUnit(mm2)).Historical And game.Data.UnitObj(MoveMatrixUnit(mm2)).Historical > -1) Or fullhist = 0 Then
                                                            'ORIGINAL
                                                            If game.Data.UnitObj(MoveMatrixUnit(j)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(mm2)).TempCategory Then
                                                                oldcat = 1
                                                            End If
                                                        End If
                                                    Else
                                                        If j = mm2 Or Rnd() > 2 / MoveMatrixCounter Then
                                                            'ORIGINAL
                                                            If game.Data.UnitObj(MoveMatrixUnit(j)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(mm2)).TempCategory Then
                                                                oldcat = 1
                                                            End If
                                                        End If
                                                    End If

                                                    If oldcat = 1 Then
                                                        chosenmarker = -1
                                                        ' Below 25 uses shock and awe, then below
                                                        ' STRATEGY_MINIMUMEPATURN stays put, then below 75
                                                        ' heads for the center of j's attack area or,
                                                        ' without one, a random marker. Otherwise it goes to
                                                        ' the closest enemy of the joining unit or of unit
                                                        ' j, at even odds. The shock-and-awe marker is
                                                        ' computed for unit j even when another unit
                                                        ' receives it.
                                                        If Setting2 < 25 Then
                                                            'shock&awe
                                                            chosenmarker = ReturnShockAndAweMarker(MarkerList2, rnd2, j, j2)
                                                            If doaddlog = True Then AddLog(game.Data.UnitObj(MoveMatrixUnit(mm2)).Name & " => SHOCK&AWE")

                                                        ElseIf Setting2 < STRATEGY_MINIMUMEPATURN Then
                                                            'staycall
                                                            chosenmarker = GetSameCoordinateMarker(MoveMatrixUnit(mm2), MarkerList2)
                                                            If doaddlog = True Then AddLog(game.Data.UnitObj(MoveMatrixUnit(mm2)).Name & " => STAY PUT")
                                                        ElseIf Setting2 < 75 Then
                                                            If game.Data.UnitObj(j2).AIAttack > -1 Then
                                                                'attackcenter
                                                                If doaddlog = True Then AddLog(game.Data.UnitObj(MoveMatrixUnit(mm2)).Name & " => ATTACK CENTER")
                                                                chosenmarker = GetMarkerForCoordinate(MoveMatrixUnit(mm2), AreaCenter(game.Data.UnitObj(j2).AIAttack).x, AreaCenter(game.Data.UnitObj(j2).AIAttack).y)
                                                            Else
                                                                'random marker
                                                                If doaddlog = True Then AddLog(game.Data.UnitObj(MoveMatrixUnit(mm2)).Name & " => Random MArker")
                                                                chosenmarker = Int(Rnd() * (MarkerList2.Counter + 1))
                                                            End If

                                                        Else
                                                            'closestenemy
                                                            If doaddlog = True Then AddLog(game.Data.UnitObj(MoveMatrixUnit(mm2)).Name & " => CLOSEST ENEMY")

                                                            If Rnd() > 0.5 Then
                                                                chosenmarker = GetMarkerForClosestEnemy(MoveMatrixUnit(mm2))

                                                            Else
                                                                chosenmarker = GetMarkerForClosestEnemy(j2)

                                                            End If
                                                        End If

                                                        ' The chosen marker is applied to unit mm2 only if
                                                        ' MoveMatrix shows that mm2 can reach it or already
                                                        ' stands on it.
                                                        If chosenmarker > -1 Then
                                                            If MoveMatrix(mm2, MarkerList2.Data1(chosenmarker), MarkerList2.Data2(chosenmarker)) < 9999 Or (game.Data.UnitObj(MoveMatrixUnit(mm2)).X = MarkerList2.Data1(chosenmarker) And game.Data.UnitObj(MoveMatrixUnit(mm2)).Y = MarkerList2.Data2(chosenmarker)) Then
                                                                realtargetx = MarkerList2.Data1(chosenmarker)
                                                                realtargety = MarkerList2.Data2(chosenmarker)
                                                                movecount += 1
                                                                CurrentMove.Add(movecount, 1, mm2, chosenmarker, realtargetx, realtargety)
                                                                MoveMatrixUnitMarker(mm2) = chosenmarker
                                                            End If

                                                        End If
                                                    End If
                                                Next
                                            Else
                                                'take a random marker
                                                If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & " => NOT COPY : TAKE RANDOM MARKER")
                                                ' Fallback option: a random marker with no reach
                                                ' check, which a combat unit then mutates at 50%
                                                ' odds, using the same -2 to 1 shift and fallbacks
                                                ' as the random loop above.
                                                chosenmarker = Int(Rnd() * (MarkerList2.Counter + 1))
                                                realtargetx = MarkerList2.Data1(chosenmarker)
                                                realtargety = MarkerList2.Data2(chosenmarker)
                                                If Rnd() < 0.5 And game.Data.UnitObj(j2).TempCategory = 1 Then

                                                    'random combat unit => 50% odds => take a marker not in its marker routine, but nearby

                                                    If doaddlog = True Then AddLog(game.Data.UnitObj(j2).Name & "!!! MUTATED MARKER")
                                                    realtargetx = MarkerList2.Data1(chosenmarker) + Int(Rnd() * 4 - 2)
                                                    realtargety = MarkerList2.Data2(chosenmarker) + Int(Rnd() * 4 - 2)
                                                    If realtargetx < 0 Or realtargety < 0 Or realtargetx > game.Data.MapObj(0).MapWidth Or realtargety > game.Data.MapObj(0).MapHeight Then
                                                        'outside board
                                                        realtargetx = MarkerList2.Data1(chosenmarker)
                                                        realtargety = MarkerList2.Data2(chosenmarker)

                                                    End If

                                                    If MoveMatrix(j, realtargetx, realtargety) >= 9999 Then
                                                        realtargetx = MarkerList2.Data1(chosenmarker)
                                                        realtargety = MarkerList2.Data2(chosenmarker)
                                                    End If
                                                End If

                                                movecount += 1
                                                CurrentMove.Add(movecount, 1, j, chosenmarker, realtargetx, realtargety)
                                                setting4 = 0
                                                MoveMatrixUnitMarker(j) = chosenmarker
                                                mm2 = -1

                                            End If
                                        End If

                                        ' Only the first stored plan passing the threshold is used
                                        ' for this unit.
                                        Exit For
                                    End If

                                Next
                            End If
                        End If
                    End If
                End If

            Next j

            ' Every pass is scored once, and the score decides whether the plan enters the history
            ' and whether it becomes best.
            CurrentScore = GetMoveScore(CurrentMove)
            AddLog(Str(strategycount) & ") CurrentScore = " & Str(CurrentScore) & ", BestScore=" & Str(BestScore))


            ' A plan scoring exactly BestScore is neither stored nor made best, unless no best
            ' plan exists yet, so BestMove is always set once a plan has been scored.
            If CurrentScore <> BestScore Or IsNothing(BestMove) = True Then
                ' The plan goes into the next HistoryMove slot and its slot number into
                ' HistoryScoreList, which is re-sorted so the threshold scan can read scores by
                ' position.
                HistoryMove(HistoryMoveCounter) = CurrentMove
                HistoryScoreList.Add(HistoryMoveCounter, CurrentScore)
                HistoryScoreList.Sort()
                HistoryMoveCounter += 1

                ' When the score list holds more than 451 entries, one entry at a random position
                ' in its first half is removed. Its HistoryMove slot stays but can no longer be
                ' chosen; with Counter 451 the position lies between 0 and 226.
                If HistoryScoreList.Counter > 450 Then
                    HistoryScoreList.Remove(HistoryScoreList.Id(Rnd() * HistoryScoreList.Counter * 0.5))
                End If

                If CurrentScore > BestScore Or IsNothing(BestMove) = True Then

                    ' Snapshots the working markers of the new best plan; the systematic passes
                    ' restore from this copy before every trial.
                    For j = 1 To MoveMatrixCounter
                        TempMoveMatrixUnitMarker(j) = MoveMatrixUnitMarker(j)
                    Next

                    BestMove = CurrentMove
                    BestScore = CurrentScore
                    If doaddlog = True Then AddLog("NEW BEST SCORE = " & Str(CurrentScore))

                Else
                    If doaddlog = True Then AddLog("OLD BEST SCORE = " & Str(BestScore))
                End If
            End If

        Loop

        arb = New Boolean(1) {}

        ' diffminus sets the systematic pass from the regime's ProdBonus. Below 100 it is 1.1 and
        ' the pass is skipped. From 100 it is 0.9, so markers with ids of 9999 or more are tried
        ' with about 10% odds, and from 250 it is 0, so nearly all are tried. Markers with lower
        ' ids are always tried.
        Dim diffminus As Single = 1.1
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then diffminus = 0.9
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then diffminus = 0

        AddLog("START SYSTEMATICAL CORTEX")

        ' AddExtraMarkers runs only after the random search, so any markers it adds can be chosen
        ' only by the systematic passes.
        AddExtraMarkers()

        ' Hill climbing over units in matrix order: each non-strategic unit in turn tries every
        ' affordable marker of its list on top of the current best plan, and an improvement
        ' becomes the base for all later trials.
        For j2 = 1 To MoveMatrixCounter

            chosenmarker = BestMove.FindNr(-1, j2, -1, -1, -1, -1)
            j = MoveMatrixUnit(j2)
            If j > -1 And (diffminus < 1) Then
                If Not game.Data.UnitObj(j).TempStrategic Then
                    'check for category
                    If game.Data.UnitObj(j).TempCategory = 1 Then MarkerList2 = MarkerList
                    If game.Data.UnitObj(j).TempCategory = 2 Then MarkerList2 = ArtMarkerList
                    If game.Data.UnitObj(j).TempCategory = 5 Then MarkerList2 = ArtMarkerList
                    If game.Data.UnitObj(j).TempCategory = 3 Then MarkerList2 = AirMarkerList
                    If game.Data.UnitObj(j).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            MarkerList2 = EngineerMarkerList
                        Else
                            MarkerList2 = MarkerList
                        End If
                    End If

                    ' arb marks the candidates. A marker is dropped when the unit's lowest AP
                    ' cannot cover the MoveMatrix cost plus, for markers with Data3 above -1, the
                    ' MoveApCostPreview cost there. A cost of 20 plus a preview of 15 exceeds a
                    ' lowest AP of 30, for example.
                    arb = New Boolean(MarkerList2.Counter) {}
                    For x = MarkerList2.Counter To 0 Step -1
                        arb(x) = True
                        If Rnd() > diffminus Or MarkerList2.Id(x) < 9999 Then
                            If MarkerList2.Data3(x) > -1 Then

                                moveapDollPreview = game.HandyFunctionsObj.MoveApCostPreview(j, MarkerList2.Data1(x), MarkerList2.Data2(x), 0, MarkerList2.Data3(x), MarkerList2.Data4(x), 0, True)

                                i = moveapDollPreview.x
                                If i + MoveMatrix(j2, MarkerList2.Data1(x), MarkerList2.Data2(x)) > game.HandyFunctionsObj.GetLowestAp(j, False) Then
                                    arb(x) = False
                                End If
                            Else
                                If MoveMatrix(j2, MarkerList2.Data1(x), MarkerList2.Data2(x)) > game.HandyFunctionsObj.GetLowestAp(j, False) Then
                                    arb(x) = False
                                End If
                            End If

                        Else
                            arb(x) = False
                        End If
                    Next
                    For x = 0 To MarkerList2.Counter
                        If arb(x) = True Then
                            ' Each trial starts from a fresh copy of BestMove, so a losing trial
                            ' never alters the best plan, and from the best plan's marker
                            ' snapshot.
                            CurrentMove = New SimpleList

                            For i = 0 To BestMove.Counter
                                CurrentMove.Add(BestMove.Id(i), BestMove.Weight(i), BestMove.Data1(i), BestMove.Data2(i), BestMove.Data3(i), BestMove.Data4(i), BestMove.Data5(i))
                            Next

                            For j3 = 1 To MoveMatrixCounter
                                MoveMatrixUnitMarker(j3) = TempMoveMatrixUnitMarker(j3)
                            Next

                            MoveMatrixUnitMarker(j2) = x
                            ' The unit's existing entry is rewritten in place with weight 1 and
                            ' the new marker; if the best plan had no entry for it, one is
                            ' appended.
                            chosenmarker = CurrentMove.FindNr(-1, j2, -1, -1, -1, -1)
                            If chosenmarker > -1 Then
                                CurrentMove.Weight(chosenmarker) = 1
                                CurrentMove.Data1(chosenmarker) = j2
                                CurrentMove.Data2(chosenmarker) = x
                                CurrentMove.Data3(chosenmarker) = MarkerList2.Data1(x)
                                CurrentMove.Data4(chosenmarker) = MarkerList2.Data2(x)
                            Else
                                movecount += 1
                                CurrentMove.Add(movecount, 1, j2, x, MarkerList2.Data1(x), MarkerList2.Data2(x))
                            End If
                            CurrentScore = GetMoveScore(CurrentMove)
                            ' Only a strictly higher score is kept; a tie leaves the earlier plan
                            ' as best.
                            If CurrentScore > BestScore Then
                                For j3 = 1 To MoveMatrixCounter
                                    TempMoveMatrixUnitMarker(j3) = MoveMatrixUnitMarker(j3)
                                Next
                                'new best score
                                AddLog(Str(x) & ") New sys Bestscore=" & Str(BestScore) & ", CurrentScore = " & Str(CurrentScore))
                                BestMove = CurrentMove
                                BestScore = CurrentScore
                            End If

                            ' Progress here counts units and is updated on candidates whose index
                            ' is a multiple of STRATEGY_MOVEDIVIDER.
                            If x Mod STRATEGY_MOVEDIVIDER = 0 Then
                                game.EditObj.AIProgressMax = MoveMatrixCounter
                                game.EditObj.AIProgressNow = j2
                                game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(j2) & "/" & Str(MoveMatrixCounter)
                            End If
                        End If
                    Next
                End If
            End If
        Next

        'second part: make systematical replacement of attack markers (1 marker per coordinate)

        AddLog("START SYSTEMATICAL ATTACK PERMUTATIONS")

        ' arb now flags MarkerList entries already covered by a group, where a group is every
        ' marker sharing Data3 and Data4 with the current one. Each uncovered marker with weight 1
        ' starts a trial that redirects to its group every combat unit that can afford to reach
        ' it.
        arb = New Boolean(MarkerList.Counter) {}
        Dim arb2 As Boolean() = New Boolean(MoveMatrixCounter) {}

        For j = 0 To MarkerList.Counter
            j4 = 0
            If arb(j) = False Then

                CurrentMove = New SimpleList

                For k2 = 0 To BestMove.Counter
                    CurrentMove.Add(BestMove.Id(k2), BestMove.Weight(k2), BestMove.Data1(k2), BestMove.Data2(k2), BestMove.Data3(k2), BestMove.Data4(k2), BestMove.Data5(k2))
                Next

                For j3 = 1 To MoveMatrixCounter
                    MoveMatrixUnitMarker(j3) = TempMoveMatrixUnitMarker(j3)
                Next

                arb2 = New Boolean(MoveMatrixCounter) {}
                If MarkerList.Weight(j) = 1 And arb(j) = False Then
                    For j2 = 1 To MoveMatrixCounter
                        If arb2(j2) = False Then

                            j3 = MoveMatrixUnit(j2)

                            ' Only category 1 units are redirected, and only through MarkerList,
                            ' the list that category uses.
                            If game.Data.UnitObj(j3).TempCategory = 1 Then
                                'take it now

                                sk = 9999

                                ' sk holds the lowest cost found and realtargetx, reused here, the
                                ' marker index with that cost; -1 means no marker in the group is
                                ' affordable.
                                realtargetx = -1


                                For currentmarker = 0 To MarkerList.Counter
                                    If MarkerList.Data3(j) = MarkerList.Data3(currentmarker) Then
                                        If MarkerList.Data4(j) = MarkerList.Data4(currentmarker) Then
                                            'same city
                                            arb(currentmarker) = True

                                            ' Every marker of the group is flagged so later outer
                                            ' iterations skip it. A marker is a candidate when the
                                            ' MoveMatrix cost plus the MoveApCostPreview cost fits
                                            ' in the unit's lowest AP, and the cheapest wins:
                                            ' costs of 12 + 6 and 10 + 10 both fit in 25, and 18
                                            ' is taken over 20.
                                            If MoveMatrix(j2, MarkerList.Data1(currentmarker), MarkerList.Data2(currentmarker)) <= game.HandyFunctionsObj.GetLowestAp(j3, False) Then

                                                moveapDollPreview = game.HandyFunctionsObj.MoveApCostPreview(j3, MarkerList.Data1(currentmarker), MarkerList.Data2(currentmarker), 0, MarkerList.Data3(currentmarker), MarkerList.Data4(currentmarker), 0, True)

                                                i = moveapDollPreview.x
                                                If MoveMatrix(j2, MarkerList.Data1(currentmarker), MarkerList.Data2(currentmarker)) + i <= game.HandyFunctionsObj.GetLowestAp(j3, False) Then

                                                    If i + MoveMatrix(j2, MarkerList.Data1(currentmarker), MarkerList.Data2(currentmarker)) < sk Then
                                                        sk = MoveMatrix(j2, MarkerList.Data1(currentmarker), MarkerList.Data2(currentmarker)) + i
                                                        realtargetx = currentmarker
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                ' The entry index comes from BestMove, which CurrentMove copied
                                ' entry for entry, so it points at the same unit in CurrentMove.
                                ' j4 counts the units redirected in this trial.
                                If realtargetx > -1 Then
                                    currentmarker = realtargetx
                                    chosenmarker = BestMove.FindNr(-1, j2, -1, -1, -1, -1)
                                    arb2(j2) = True
                                    j3 = MoveMatrixUnit(j2)
                                    j4 = j4 + 1
                                    If chosenmarker > -1 Then
                                        CurrentMove.Weight(chosenmarker) = 1
                                        CurrentMove.Data1(chosenmarker) = j2
                                        CurrentMove.Data2(chosenmarker) = currentmarker
                                        CurrentMove.Data3(chosenmarker) = MarkerList.Data1(currentmarker)
                                        CurrentMove.Data4(chosenmarker) = MarkerList.Data2(currentmarker)
                                    Else
                                        movecount += 1
                                        CurrentMove.Add(movecount, 1, j2, currentmarker, MarkerList.Data1(currentmarker), MarkerList.Data2(currentmarker))
                                    End If
                                    MoveMatrixUnitMarker(j2) = currentmarker
                                End If
                            End If
                        End If
                    Next
                End If

                ' A group that moved no unit is not scored; otherwise the trial replaces the best
                ' plan only on a strictly higher score.
                If j4 > 0 Then

                    CurrentScore = GetMoveScore(CurrentMove)
                    If CurrentScore > BestScore Then
                        For j2 = 1 To MoveMatrixCounter
                            TempMoveMatrixUnitMarker(j2) = MoveMatrixUnitMarker(j2)
                        Next
                        'new best score
                        AddLog(Str(x) & ") Attack permutations Bestscore=" & Str(BestScore) & ", CurrentScore = " & Str(CurrentScore))
                        BestMove = CurrentMove
                        BestScore = CurrentScore
                    End If

                    game.EditObj.AIProgressMax = MarkerList.Counter
                    game.EditObj.AIProgressNow = j
                    game.EditObj.TempAIString = "Systematical attack permutations."

                End If
            End If
        Next


        ' Leaves MoveMatrixUnitMarker holding the best plan's markers, because the systematic
        ' trials left it at the last tried candidate.
        If IsNothing(BestMove) = False Then
            For j = 1 To MoveMatrixCounter
                MoveMatrixUnitMarker(j) = TempMoveMatrixUnitMarker(j)
            Next

        End If


    End Sub

End Class
