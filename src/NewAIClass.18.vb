' Picks marker destinations for the AI's units in a move round. Backup_FindBestMove runs a
' randomized search: in each round it gives each unit slot a marker from the list matching its
' TempCategory, rates the whole assignment with GetMoveScore and keeps the highest-rated one.
' Early rounds apply fixed doctrines or random reachable markers, and later rounds mostly copy
' entries from earlier scored assignments held in HistoryMove and HistoryScoreList. The helper
' functions find a marker index from a coordinate, the unit's own hex, markers sharing Data3 and
' Data4, or another unit's current choice. State is shared through MoveMatrixUnitMarker,
' TempMoveMatrixUnitMarker, the marker lists and BestMove, and a MoveMatrix value of 9999 or more
' marks a hex as unreachable for a unit slot.
Imports System.Math

Partial Public Class NewAIClass


    ''' <summary>
    ''' Counts the other unit slots whose TempCategory equals unit unr's, picks one of them
    ''' uniformly and returns that slot's current MoveMatrixUnitMarker entry; returns -1 when no
    ''' other slot shares the category. The returned value can itself be -1 if the chosen slot has
    ''' no marker yet, so callers test for &gt; -1.
    ''' </summary>
    Function GetSameTargetAsOtherUnit(ByVal unitslot As Integer, ByVal unr As Integer) As Integer
        Dim counter As Integer
        For n As Integer = 1 To MoveMatrixCounter
            If game.Data.UnitObj(MoveMatrixUnit(n)).TempCategory = game.Data.UnitObj(unr).TempCategory Then
                If MoveMatrixUnit(n) <> unr Then
                    counter = counter + 1
                End If
            End If
        Next
        If counter = 0 Then
            Return -1
        End If

        ' Draws a position from 1 to counter. Example: with three matching slots and Rnd() = 0.5,
        ' Int(1.5) + 1 = 2, so the second match found in the next pass is returned.
        Dim number As Integer = Int(Rnd() * counter) + 1

        counter = 0
        ' The second pass must apply the same filters in the same order as the first, so that the
        ' counted position maps back to the same slot.
        For n As Integer = 1 To MoveMatrixCounter
            If game.Data.UnitObj(MoveMatrixUnit(n)).TempCategory = game.Data.UnitObj(unr).TempCategory Then
                If MoveMatrixUnit(n) <> unr Then
                    counter = counter + 1
                    If number = counter Then
                        Return MoveMatrixUnitMarker(n)
                    End If
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the MarkerList index of the first marker on the center of the unit's AIDefend area,
    ''' but only if MoveMatrix shows it below 9999 for the unit slot. Returns -1 when the unit has
    ''' no defend area, no marker sits there, or it is unreachable. MarkerList is searched whatever
    ''' the unit's TempCategory.
    ''' </summary>
    Function GetNormalDefensiveCenterMarker(ByVal unr As Integer, ByVal unitslot As Integer) As Integer
        Dim a As Integer
        Dim b As Integer
        Dim t As SimpleList
        t = MarkerList
        b = game.Data.UnitObj(unr).AIDefend
        If b > -1 Then
            For n = 0 To t.Counter
                If t.Data1(n) = AreaCenter(b).x And t.Data2(n) = AreaCenter(b).y Then
                    If MoveMatrix(unitslot, t.Data1(n), t.Data2(n)) < 9999 Then
                        Return n
                    End If
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Same search as GetNormalDefensiveCenterMarker, keyed on the unit's AIFallback area instead
    ''' of AIDefend.
    ''' </summary>
    Function GetNormalFallbackCenterMarker(ByVal unr As Integer, ByVal unitslot As Integer) As Integer
        Dim a As Integer
        Dim b As Integer
        Dim t As SimpleList
        t = MarkerList
        b = game.Data.UnitObj(unr).AIFallback
        If b > -1 Then
            For n = 0 To t.Counter
                If t.Data1(n) = AreaCenter(b).x And t.Data2(n) = AreaCenter(b).y Then
                    If MoveMatrix(unitslot, t.Data1(n), t.Data2(n)) < 9999 Then
                        Return n
                    End If
                End If
            Next
        End If
        Return -1
    End Function


    ''' <summary>
    ''' Swaps TempMarker for a random different marker that shares its Data3 and Data4 values, taken
    ''' from the list chosen by the unit's TempCategory. Only markers reachable for UnitSlot or
    ''' lying on the unit's own hex count. TempMarker comes back unchanged when the category maps to
    ''' no list, when its weight is not 1, or when no alternative qualifies.
    ''' </summary>
    Function GetRandomSameTarget(ByVal TempMove As SimpleList, ByVal TempMarker As Integer, ByVal UnitSlot As Integer, ByVal Unr As Integer) As Integer
        Dim t As SimpleList
        Dim a As Integer
        Dim features As Integer
        Dim b As Integer
        Dim number As Integer
        If game.Data.UnitObj(Unr).TempCategory = 1 Then
            t = MarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 2 Then
            t = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 5 Then
            t = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 3 Then
            t = AirMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 4 Then
            ' Category 4 falls back to MarkerList when EngineerMarkerList is empty, matching the
            ' list choice Backup_FindBestMove makes for the same unit.
            If EngineerMarkerList.Counter = -1 Then
                t = MarkerList
            Else
                t = EngineerMarkerList
            End If
        End If

        If IsNothing(t) Then
            Return TempMarker
        End If

        ' Only markers of weight 1 take part in the swap; any other weight keeps the marker as
        ' given.
        If t.Weight(TempMarker) <> 1 Then
            Return TempMarker
        End If


        ' number ends as the count of qualifying alternatives minus one, so -1 means there is
        ' none.
        number = -1
        For n = 0 To t.Counter
            If TempMarker <> n Then
                If t.Data3(n) = t.Data3(TempMarker) And t.Data4(n) = t.Data4(TempMarker) Then
                    If MoveMatrix(UnitSlot, t.Data1(n), t.Data2(n)) < 9999 Or (game.Data.UnitObj(Unr).X = t.Data1(n) And game.Data.UnitObj(Unr).Y = t.Data2(n)) Then
                        number = number + 1
                    End If
                End If
            End If
        Next

        If number > -1 Then
            ' Rnd() times the candidate count is converted to Integer by rounding and used as the
            ' zero-based candidate. Example: with three candidates, Rnd() = 0.4 gives 1.2, rounded
            ' to 1, which is the second candidate; a roll that rounds to 3 matches none, and
            ' TempMarker is returned.
            number = Rnd() * (number + 1)
            a = -1
            ' Repeats the first pass's filters, so a is the zero-based position of each qualifying
            ' marker.
            For n = 0 To t.Counter
                If TempMarker <> n Then
                    If t.Data3(n) = t.Data3(TempMarker) And t.Data4(n) = t.Data4(TempMarker) Then
                        If MoveMatrix(UnitSlot, t.Data1(n), t.Data2(n)) < 9999 Or (game.Data.UnitObj(Unr).X = t.Data1(n) And game.Data.UnitObj(Unr).Y = t.Data2(n)) Then
                            a = a + 1
                            If number = a Then
                                Return n
                            End If
                        End If
                    End If
                End If
            Next

        End If

        Return TempMarker

    End Function

    ''' <summary>
    ''' Randomized search over maxmove rounds. Each round builds tempmove, with one entry per
    ''' assigned unit slot holding the marker index and target hex, and mirrors the markers in
    ''' MoveMatrixUnitMarker. GetMoveScore rates the round, which is stored in HistoryMove with its
    ''' score in HistoryScoreList; the strictly best round becomes BestMove, and its markers are
    ''' saved in TempMoveMatrixUnitMarker and restored at the end.
    ''' </summary>
    Sub Backup_FindBestMove()

        Dim bestscore As Integer = -9999
        Dim tempscore As Integer
        Dim tempmove As SimpleList

        Dim c, d, e, f, g, tempplace, tempx, tempy, a, z As Integer
        Dim GroundStrategy As Single
        Dim AirStrategy As Single
        Dim SeaStrategy As Single
        Dim EngineerStrategy As Single
        Dim rr As Integer
        Dim t As SimpleList
        Dim localhistorycounter As Integer
        Dim maxmove As Integer
        Dim temp As Integer
        Dim r As Random
        Dim score As Single
        Dim roll As Single
        Dim tx As SimpleList
        Dim b, bc As Integer
        Dim size As Integer
        Dim area As Integer
        Dim markerslot As Integer
        Dim u As Integer
        Dim employeddoctrine As Boolean
        Dim hqarmy As Boolean
        Dim Unr, n, x, s, tries, tempslot As Integer
        Dim tempmove2 As SimpleList
        Dim temp2 As Single


        If GetLargestArmy() = GetGameDataTurn() Then
            hqarmy = True
        Else
            hqarmy = False
        End If


        ' History starts empty on each call, so copying in later rounds draws only on assignments
        ' built during this call.
        HistoryScoreList = New SimpleList
        HistoryMoveCounter = 0
        BestMove = Nothing

        ' With no markers in MarkerList nothing is searched, BestMove stays Nothing and
        ' MoveMatrixUnitMarker is left untouched.
        If MarkerList.Counter = -1 Then
            Exit Sub
        End If

        temp = 0
        ' The round budget grows with the square root of the unit count above ROLEAA; for example,
        ' with four times ROLEAA units it doubles.
        maxmove = DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE

        If MoveMatrixCounter > ROLEAA Then
            maxmove = maxmove * Sqrt(MoveMatrixCounter / ROLEAA)
        End If

        ' Small groups get proportionally fewer rounds: with 4 units the budget is halved, and the
        ' product is rounded when stored in the Integer.
        If MoveMatrixCounter < 8 Then
            maxmove = maxmove * (MoveMatrixCounter / 8)
        End If

        ' d, e and f hold the round in which each doctrine was last used, and a doctrine applies
        ' while its value is at least the current round s. d starts at 99999 and is set to s on
        ' use, so for units reaching the doctrine chain the stay-put doctrine covers round 1 only.
        ' e and f start at 9999, so the area-center doctrine takes round 2 and the closest-enemy
        ' doctrine round 3; after that they return only when the 5% rolls below reset e or f.
        d = 99999
        e = 9999
        f = 9999


        ' Both marker arrays are cleared for slots 1 to 90 before the first round, so a slot that
        ' is never assigned keeps -1 in the restored result.
        For n = 1 To 90
            MoveMatrixUnitMarker(n) = -1
            TempMoveMatrixUnitMarker(n) = -1
        Next

        Do Until s >= maxmove

            tempmove = New SimpleList
            s = s + 1

            If s = 1 Then
                ' On the first round only, TempAIString is set to the group HQ's name with the
                ' current MoveAndAttackRound.
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).name + " is moving. Round = " + Str(MoveAndAttackRound)
            End If


            ' A 5% roll re-arms the area-center doctrine; failing that, another 5% roll re-arms
            ' the closest-enemy doctrine. Either sets employeddoctrine, which sends every
            ' non-strategic unit into the fresh-build path this round.
            employeddoctrine = False
            If Rnd() < 0.05 Then
                e = 9999
                employeddoctrine = True
            ElseIf Rnd() < 0.05 Then
                f = 9999
                employeddoctrine = True
            End If

            ' Markers are cleared every round, so MoveMatrixUnitMarker holds only this round's
            ' choices when the round is scored and possibly snapshotted.
            For n = 1 To 90
                MoveMatrixUnitMarker(n) = -1
            Next
            tx = New SimpleList

            ' The strategy rolls are drawn once per round and shared by all units in it.
            GroundStrategy = Rnd()
            AirStrategy = Rnd()
            SeaStrategy = Rnd()
            EngineerStrategy = Rnd()


            For n = 1 To MoveMatrixCounter

                ' Marker list by TempCategory: 1 uses MarkerList, 2 and 5 use ArtMarkerList, 3
                ' uses AirMarkerList, and 4 uses EngineerMarkerList, or MarkerList when that one
                ' is empty.
                Unr = MoveMatrixUnit(n)
                If Unr > -1 Then
                    If game.Data.UnitObj(Unr).TempCategory = 1 Then
                        tempmove2 = MarkerList
                    End If
                    If game.Data.UnitObj(Unr).TempCategory = 2 Then
                        tempmove2 = ArtMarkerList
                    End If
                    If game.Data.UnitObj(Unr).TempCategory = 5 Then
                        tempmove2 = ArtMarkerList
                    End If
                    If game.Data.UnitObj(Unr).TempCategory = 3 Then
                        tempmove2 = AirMarkerList
                    End If
                    If game.Data.UnitObj(Unr).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            tempmove2 = EngineerMarkerList
                        Else
                            tempmove2 = MarkerList
                        End If
                    End If


                    ' A strategic unit targets the center of its attack area when AIAttackStyle is
                    ' 3 and of its defend area otherwise; with no such area it gets no entry and
                    ' keeps marker -1 this round.
                    If game.Data.UnitObj(Unr).TempStrategic = True Then
                        If game.Data.UnitObj(Unr).AIAttackStyle = 3 Then
                            area = game.Data.UnitObj(Unr).AIAttack
                        Else
                            area = game.Data.UnitObj(Unr).AIDefend
                        End If


                        If area > -1 Then
                            tempx = AreaCenter(area).x
                            tempy = AreaCenter(area).y

                            u = -1

                            ' If the center hex holds units of another regime, the target moves to
                            ' the list marker with the highest GetTscore. u starts at -1, so the
                            ' first marker scoring 0 or more is taken, and a later marker replaces
                            ' it only with a strictly higher score.
                            If game.Data.MapObj(0).HexObj(tempx, tempy).UnitCounter > -1 And GetRegime(game.Data.MapObj(0).HexObj(tempx, tempy).Regime) <> GetGameDataTurn() Then
                                For x = 0 To tempmove2.Counter
                                    If GetTscore(tempmove2.Data1(x), tempmove2.Data2(x), -1, False, False) > u Then
                                        tempx = tempmove2.Data1(x)
                                        tempy = tempmove2.Data2(x)
                                        u = GetTscore(tempx, tempy, -1, False, False)
                                    End If
                                Next
                            End If


                            ' The last marker found on the target hex wins. When none exists, a
                            ' marker with weight 2 and Id 50000 + temp is appended; because
                            ' tempmove2 refers to the shared marker list itself, the new marker
                            ' stays there, and later rounds find it here instead of adding
                            ' another.
                            markerslot = -1
                            For x = 0 To tempmove2.Counter
                                If tempmove2.Data1(x) = tempx And tempmove2.Data2(x) = tempy Then
                                    markerslot = x
                                End If
                            Next

                            If markerslot = -1 Then
                                tempmove2.Add(50000 + temp, 2, tempx, tempy, -1, -1, 0, True)
                                markerslot = tempmove2.Counter
                            End If

                            ' Strategic entries reuse the current temp value as their Id without
                            ' incrementing it.
                            tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                            tries = 0
                            MoveMatrixUnitMarker(n) = markerslot

                        End If
                    Else
                        If Not IsNothing(tempmove2) Then

                            ' A unit is built fresh when a doctrine was re-armed this round,
                            ' during the first ROLEARMOUR rounds, or by chance with probability 1
                            ' / Min(ROLEARMOUR, MoveMatrixCounter); otherwise it copies from
                            ' history below. Example: if that Min is 5, about one unit in five is
                            ' rebuilt in each later round.
                            If employeddoctrine = True Or s <= ROLEARMOUR Or Rnd() <= 1 / Min(ROLEARMOUR, MoveMatrixCounter) Then

                                temp = temp + 1
                                ' tries = 1 means the unit has no marker yet; each branch that
                                ' assigns one clears it, so the random fallback loop is skipped.
                                tries = 1

                                size = 0
                                ' The shock-and-awe branch fires when GroundStrategy is below 0.1
                                ' for an attacker or below 0.05 for a defender. Non-HQ units take
                                ' the marker ReturnShockAndAweMarker returns, and HQ units take
                                ' the one GetSameCoordinateMarker returns; a result of -1 leaves
                                ' tries at 1.
                                If ((Attacker = True And GroundStrategy < 0.1) Or (Attacker = False And GroundStrategy < 0.05)) And game.Data.UnitObj(Unr).IsHQ = False Then
                                    AddLog("SHOCKAWE DOCTRINE")
                                    markerslot = ReturnShockAndAweMarker(tempmove2, AirStrategy, n, Unr)
                                    If markerslot > -1 Then
                                        tempx = tempmove2.Data1(markerslot)
                                        tempy = tempmove2.Data2(markerslot)
                                        If tempx = ROLEFIGHTER Then
                                            tempx = tempx
                                        End If
                                        tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                        tries = 0
                                        MoveMatrixUnitMarker(n) = markerslot

                                    End If

                                ElseIf ((Attacker = True And GroundStrategy < 0.1) Or (Attacker = False And GroundStrategy < 0.05)) And game.Data.UnitObj(Unr).IsHQ = True Then

                                    markerslot = GetSameCoordinateMarker(Unr, tempmove2)
                                    If markerslot > -1 Then
                                        tempx = tempmove2.Data1(markerslot)
                                        tempy = tempmove2.Data2(markerslot)
                                        tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                        tries = 0
                                        MoveMatrixUnitMarker(n) = markerslot
                                    End If

                                Else

                                    ' The doctrine chain is checked in order: stay-put (d), area
                                    ' center (e), then closest enemy (f). HQ units with an attack
                                    ' or defend area get a random marker from the whole list in
                                    ' the e and f branches, without a reachability check and
                                    ' without updating e or f. A unit with neither area falls
                                    ' through to the random loop.
                                    If d >= s Then
                                        AddLog("DONT MOVE DOCTRINE 1")
                                        markerslot = GetSameCoordinateMarker(Unr, tempmove2)
                                        ' d is recorded even when no marker is found, so the
                                        ' doctrine does not repeat in later rounds.
                                        d = s
                                        If markerslot > -1 Then
                                            tempx = tempmove2.Data1(markerslot)
                                            tempy = tempmove2.Data2(markerslot)
                                            tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                            tries = 0
                                            MoveMatrixUnitMarker(n) = markerslot
                                        End If


                                    ElseIf e >= s And (game.Data.UnitObj(Unr).AIAttack > -1 Or game.Data.UnitObj(Unr).AIDefend > -1) And game.Data.UnitObj(Unr).IsHQ = False Then
                                        AddLog("DOCTRINE2")
                                        If game.Data.UnitObj(Unr).AIAttack > -1 Then
                                            ' The attack area takes precedence over the defend
                                            ' area. GetMarkerForCoordinate returns -1 when no
                                            ' marker of the unit's list lies on that center, which
                                            ' leaves tries at 1.
                                            markerslot = GetMarkerForCoordinate(Unr, AreaCenter(game.Data.UnitObj(Unr).AIAttack).x, AreaCenter(game.Data.UnitObj(Unr).AIAttack).y)
                                        Else
                                            markerslot = GetMarkerForCoordinate(Unr, AreaCenter(game.Data.UnitObj(Unr).AIDefend).x, AreaCenter(game.Data.UnitObj(Unr).AIDefend).y)
                                        End If

                                        ' e is recorded even without a marker, so the doctrine
                                        ' stays spent until a 5% roll re-arms it.
                                        e = s
                                        If markerslot > -1 Then
                                            If markerslot > -1 Then
                                                tempx = tempmove2.Data1(markerslot)
                                                tempy = tempmove2.Data2(markerslot)
                                                tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                                tries = 0
                                                MoveMatrixUnitMarker(n) = markerslot
                                            End If
                                        End If
                                    ElseIf e >= s And (game.Data.UnitObj(Unr).AIAttack > -1 Or game.Data.UnitObj(Unr).AIDefend > -1) And game.Data.UnitObj(Unr).IsHQ = True Then
                                        markerslot = Int(Rnd() * (tempmove2.Counter + 1))
                                        tempx = tempmove2.Data1(markerslot)
                                        tempy = tempmove2.Data2(markerslot)
                                        tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                        tries = 0
                                        MoveMatrixUnitMarker(n) = markerslot

                                    ElseIf f >= s And (game.Data.UnitObj(Unr).AIAttack > -1 Or game.Data.UnitObj(Unr).AIDefend > -1) And game.Data.UnitObj(Unr).IsHQ = False Then

                                        AddLog("DOCTRINE3")
                                        markerslot = GetMarkerForClosestEnemy(Unr)

                                        ' f is recorded even without a marker, so the doctrine
                                        ' stays spent until a 5% roll re-arms it.
                                        f = s

                                        If markerslot > -1 Then
                                            If markerslot > -1 Then
                                                tempx = tempmove2.Data1(markerslot)
                                                tempy = tempmove2.Data2(markerslot)
                                                tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                                tries = 0
                                                MoveMatrixUnitMarker(n) = markerslot
                                            End If
                                        End If
                                    ElseIf f >= s And (game.Data.UnitObj(Unr).AIAttack > -1 Or game.Data.UnitObj(Unr).AIDefend > -1) And game.Data.UnitObj(Unr).IsHQ = True Then
                                        markerslot = Int(Rnd() * (tempmove2.Counter + 1))
                                        tempx = tempmove2.Data1(markerslot)
                                        tempy = tempmove2.Data2(markerslot)
                                        tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                        tries = 0
                                        MoveMatrixUnitMarker(n) = markerslot
                                    End If

                                End If

                                ' Random fallback: up to 100 draws of a marker index, accepting
                                ' the first one that is reachable for slot n or lies on the unit's
                                ' own hex. If all 100 draws miss, the unit gets no entry and keeps
                                ' marker -1.
                                Do While tries = 1 And size < 100
                                    size = size + 1
                                    markerslot = Int(Rnd() * (tempmove2.Counter + 1))
                                    If MoveMatrix(n, tempmove2.Data1(markerslot), tempmove2.Data2(markerslot)) < 9999 Or (game.Data.UnitObj(Unr).X = tempmove2.Data1(markerslot) And game.Data.UnitObj(Unr).Y = tempmove2.Data2(markerslot)) Then
                                        If Rnd() < 1 / 4 And game.Data.UnitObj(Unr).TempCategory = 1 Then
                                            ' For category 1, one time in four the target hex is
                                            ' shifted on each axis by Int(Rnd() * 4 - 2), an
                                            ' offset from -2 to 1; for example, Rnd() = 0.1 gives
                                            ' -2 and 0.9 gives 1. The shift is undone when it
                                            ' leaves the map or lands on a hex MoveMatrix marks
                                            ' unreachable, and the entry still records the
                                            ' original marker index.
                                            tempx = tempmove2.Data1(markerslot) + Int(Rnd() * 4 - 2)
                                            tempy = tempmove2.Data2(markerslot) + Int(Rnd() * 4 - 2)
                                            If tempx < 0 Or tempy < 0 Or tempx > game.Data.MapObj(0).MapWidth Or tempy > game.Data.MapObj(0).MapHeight Then
                                                tempx = tempmove2.Data1(markerslot)
                                                tempy = tempmove2.Data2(markerslot)
                                            End If
                                            If MoveMatrix(n, tempx, tempy) >= 9999 Then
                                                tempx = tempmove2.Data1(markerslot)
                                                tempy = tempmove2.Data2(markerslot)
                                            End If
                                        ElseIf Rnd() < 0.25 And Not (game.Data.UnitObj(Unr).TempCategory = 3) And CorpsStance(OpGroup) = 1 Then
                                            tempslot = GetSameCoordinateMarker(Unr, tempmove2)
                                            If tempslot > -1 Then
                                                markerslot = tempslot
                                            End If
                                            tempx = tempmove2.Data1(markerslot)
                                            tempy = tempmove2.Data2(markerslot)
                                        ElseIf Rnd() < 0.25 And game.Data.UnitObj(Unr).IsHQ = True Then
                                            tempslot = GetSameCoordinateMarker(Unr, tempmove2)
                                            If tempslot > -1 Then
                                                markerslot = tempslot
                                            End If
                                            tempx = tempmove2.Data1(markerslot)
                                            tempy = tempmove2.Data2(markerslot)
                                        Else
                                            tempx = tempmove2.Data1(markerslot)
                                            tempy = tempmove2.Data2(markerslot)
                                        End If
                                        ' temp is incremented here as well as when the fresh build
                                        ' began, so Ids in tempmove increase but are not
                                        ' consecutive.
                                        temp = temp + 1
                                        tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                        tries = 0
                                        MoveMatrixUnitMarker(n) = markerslot
                                    End If
                                Loop

                            Else
                                If game.Data.UnitObj(Unr).IsHQ = True Then
                                    Unr = Unr
                                End If
                                ' History copy: roll sets how far down the score ordering the
                                ' copied assignment may lie. The Random is seeded from s and the
                                ' game round, so every unit in the same search round gets the same
                                ' first value. Taking the fourth root pushes it toward 1 (0.0625
                                ' becomes 0.5), and half the time roll is forced to 1.
                                r = New Random(s + game.Data.Round * 4002)
                                roll = r.Next(0, 100000) / 100000
                                roll = Math.Sqrt(Math.Sqrt(roll))
                                If Rnd() > 0.5 Then
                                    roll = 1
                                End If
                                ' score is the chance of copying this unit's own entry from the
                                ' chosen past move: 1 / (1 + MoveMatrixCounter), for example 0.1
                                ' with 9 units. Half the time it is raised halfway to 1 (0.55 in
                                ' that example); otherwise, a quarter of the time, it becomes a
                                ' fresh Rnd value.
                                score = 1 / (1 + MoveMatrixCounter)
                                If Rnd() < 0.5 Then
                                    score = (score + 1) / 2
                                ElseIf Rnd() < 0.5 Then
                                    score = Rnd
                                End If


                                ' Walks stored scores from the last sorted position downward,
                                ' normalizing each against the scores in slots 0 and Counter, and
                                ' takes the first whose normalized value is at or below roll.
                                ' Example: if slots 0 to 2 hold 10, 20 and 50, they normalize to
                                ' 0, 0.25 and 1, so roll 0.5 selects the 20 entry and roll 1
                                ' selects the 50 entry. Equal scores give bc = 0 and select the
                                ' last entry, and an empty history leaves the unit unassigned.
                                For x = HistoryScoreList.Counter To 0 Step -1
                                    bc = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
                                    If bc <> 0 Then
                                        temp2 = (HistoryScoreList.Weight(x) - HistoryScoreList.Weight(0)) / bc
                                    Else
                                        temp2 = 0
                                    End If
                                    If temp2 <= roll Then


                                        ' Id holds the HistoryMove index that was stored when this
                                        ' score was added.
                                        markerslot = HistoryScoreList.Id(x)

                                        temp = temp + 1
                                        ' One of three outcomes: copy this unit's own entry from
                                        ' the chosen past move; otherwise, in 70% of the remaining
                                        ' cases, borrow a randomly sampled entry of that move;
                                        ' else draw a fresh random marker.
                                        If Rnd() < score Then
                                            rr = HistoryMove(markerslot).FindNr(-1, n, -1, -1, -1, -1)

                                            AddLog("COPY SELF EXISTING")

                                        ElseIf Rnd() < 0.7 Then
                                            rr = Int((HistoryMove(markerslot).Counter + 1) * Rnd)
                                            ' Borrowing goes ahead only if the sampled entry's
                                            ' unit shares this unit's TempCategory; otherwise the
                                            ' unit's own entry is copied instead. For category 1,
                                            ' half the time every category-1 slot with the same
                                            ' Historical value as this unit (when above -1) gets a
                                            ' target derived from the sampled marker through
                                            ' GetRandomSameTarget. This slot is included because
                                            ' it matches its own Historical.
                                            If game.Data.UnitObj(MoveMatrixUnit(HistoryMove(markerslot).Data1(rr))).TempCategory = game.Data.UnitObj(Unr).TempCategory Then
                                                If Rnd() < 0.5 And game.Data.UnitObj(Unr).TempCategory = 1 Then
                                                    For b = 1 To MoveMatrixCounter
                                                        If game.Data.UnitObj(MoveMatrixUnit(b)).TempCategory = 1 Then

                                                            If game.Data.UnitObj(MoveMatrixUnit(n)).Historical = game.Data.UnitObj(MoveMatrixUnit(b)).Historical And game.Data.UnitObj(MoveMatrixUnit(b)).Historical > -1 Then
                                                                tempslot = GetRandomSameTarget(HistoryMove(markerslot), HistoryMove(markerslot).Data2(rr), b, MoveMatrixUnit(b))
                                                                If tempslot > -1 Then
                                                                    ' tempslot indexes tempmove2, the list of unit n,
                                                                    ' which is MarkerList for every category-1 slot
                                                                    ' handled here.
                                                                    If MoveMatrix(b, tempmove2.Data1(tempslot), tempmove2.Data2(tempslot)) < 9999 Or (game.Data.UnitObj(MoveMatrixUnit(b)).X = tempmove2.Data1(tempslot) And game.Data.UnitObj(MoveMatrixUnit(b)).Y = tempmove2.Data2(tempslot)) Then
                                                                        tempx = tempmove2.Data1(tempslot)
                                                                        tempy = tempmove2.Data2(tempslot)
                                                                        tempmove.Add(temp, 1, b, tempslot, tempx, tempy, 0, False)
                                                                        MoveMatrixUnitMarker(b) = tempslot
                                                                        AddLog("WHOLE HIS UNIT TAKE MARKER FROM OTHER")
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                    ' rr = -1 stops the own-entry copy below, since the
                                                    ' group assignment stands in for it.
                                                    rr = -1
                                                Else
                                                    b = n
                                                    ' Single-unit borrow: on success the jump skips the
                                                    ' own-entry copy. If the borrowed target is
                                                    ' unreachable and not the unit's own hex, the unit's
                                                    ' own entry from that past move is looked up
                                                    ' instead.
                                                    tempslot = GetRandomSameTarget(HistoryMove(markerslot), HistoryMove(markerslot).Data2(rr), b, MoveMatrixUnit(b))
                                                    If tempslot > -1 Then

                                                        If MoveMatrix(b, tempmove2.Data1(tempslot), tempmove2.Data2(tempslot)) < 9999 Or (game.Data.UnitObj(MoveMatrixUnit(b)).X = tempmove2.Data1(tempslot) And game.Data.UnitObj(MoveMatrixUnit(b)).Y = tempmove2.Data2(tempslot)) Then
                                                            tempx = tempmove2.Data1(tempslot)
                                                            tempy = tempmove2.Data2(tempslot)
                                                            tempmove.Add(temp, 1, b, tempslot, tempx, tempy, 0, False)
                                                            MoveMatrixUnitMarker(b) = tempslot
                                                            AddLog("SINGLE UNIT COPY MARKER")
                                                            GoTo NextTest2
                                                        End If
                                                        rr = HistoryMove(markerslot).FindNr(-1, n, -1, -1, -1, -1)
                                                    End If
                                                End If
                                            Else
                                                rr = HistoryMove(markerslot).FindNr(-1, n, -1, -1, -1, -1)
                                            End If
                                        Else
                                            ' The remaining 30% draw a random marker from the
                                            ' unit's list without any reachability check.
                                            markerslot = Int(Rnd() * (tempmove2.Counter + 1))
                                            tempx = tempmove2.Data1(markerslot)
                                            tempy = tempmove2.Data2(markerslot)
                                            temp = temp + 1
                                            tempmove.Add(temp, 1, n, markerslot, tempx, tempy, 0, False)
                                            tries = 0
                                            MoveMatrixUnitMarker(n) = markerslot
                                            rr = -1

                                        End If

                                        ' Copies the marker, coordinates and Data5 of the past
                                        ' entry, relabelled with this round's temp Id and unit
                                        ' slot n; rr = -1 means there is nothing to copy.
                                        If rr > -1 Then
                                            tempmove.Add(temp, 1, n, HistoryMove(markerslot).Data2(rr), HistoryMove(markerslot).Data3(rr), HistoryMove(markerslot).Data4(rr), HistoryMove(markerslot).Data5(rr), False)
                                            MoveMatrixUnitMarker(n) = HistoryMove(markerslot).Data2(rr)
                                        End If
                                        ' Only one history entry is used per unit; the jump leaves
                                        ' the scan.
                                        GoTo NextTest2
                                    End If

                                Next
' Jump target that ends the history handling for the current unit.
NextTest2:                      x = x

                            End If
                        End If
                    End If
                End If
            Next

            ' Post-pass over all slots: about 10% of units adopt another same-category unit's
            ' current marker, and with CorpsStance 1 about 15% of units outside category 3 take
            ' GetSameCoordinateMarker's result. Only MoveMatrixUnitMarker changes here; tempmove,
            ' which GetMoveScore rates, keeps the entries built above.
            For n = 1 To MoveMatrixCounter
                Unr = MoveMatrixUnit(n)
                If Unr > -1 And Rnd() > 0.9 Then
                    If game.Data.UnitObj(Unr).TempCategory = 3 Then
                        tempslot = tempslot
                    End If
                    tempslot = GetSameTargetAsOtherUnit(n, Unr)
                    If tempslot > -1 Then
                        MoveMatrixUnitMarker(n) = tempslot
                    End If
                End If
                If Unr > -1 Then

                    ' tempmove2 is reset here, so a slot whose category maps to no list skips the
                    ' stance check.
                    tempmove2 = Nothing
                    If game.Data.UnitObj(Unr).TempCategory = 1 Then
                        tempmove2 = MarkerList
                    End If
                    If game.Data.UnitObj(Unr).TempCategory = 2 Then
                        tempmove2 = ArtMarkerList
                    End If
                    If game.Data.UnitObj(Unr).TempCategory = 5 Then
                        tempmove2 = ArtMarkerList
                    End If
                    If game.Data.UnitObj(Unr).TempCategory = 3 Then
                        tempmove2 = AirMarkerList
                    End If
                    If game.Data.UnitObj(Unr).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            tempmove2 = EngineerMarkerList
                        Else
                            tempmove2 = MarkerList
                        End If
                    End If

                    If Not IsNothing(tempmove2) Then
                        If Rnd() < 0.15 And Not (game.Data.UnitObj(Unr).TempCategory = 3) And CorpsStance(OpGroup) = 1 Then
                            tempslot = GetSameCoordinateMarker(Unr, tempmove2)
                            If tempslot > -1 Then
                                MoveMatrixUnitMarker(n) = tempslot
                            End If
                        End If
                    End If

                End If
            Next

            ' A score equal to the current best is neither stored nor kept, so a round that ties
            ' the best leaves no trace in the history.
            tempscore = GetMoveScore(tempmove, False)
            AddLog("CurrentScore = " + Str(tempscore) + ", BestScore = " + Str(bestscore))
            If tempscore <> bestscore Then
                HistoryMove(HistoryMoveCounter) = tempmove
                HistoryScoreList.Add(HistoryMoveCounter, tempscore, 0, 0, 0, 0, 0, False)
                ' Sorting keeps slots 0 and Counter as the two ends that the history selection
                ' normalizes against.
                HistoryScoreList.Sort()
                HistoryMoveCounter = HistoryMoveCounter + 1
                s = s
                ' Once more than STRATEGY_MINIMUMEPATURN entries are kept, Remove is passed the Id
                ' found at a random position in the first half of the sorted list (Rnd() * Counter
                ' * 0.5, rounded to an index). The HistoryMove slot stays in place, and
                ' HistoryMoveCounter still grows by one per stored round.
                If HistoryScoreList.Counter > STRATEGY_MINIMUMEPATURN Then
                    HistoryScoreList.Remove(HistoryScoreList.Id(Rnd() * HistoryScoreList.Counter * 0.5))
                End If
                ' Only a strictly higher score replaces BestMove. The marker snapshot is taken
                ' here because later rounds overwrite MoveMatrixUnitMarker.
                If tempscore > bestscore Then
                    For n = 1 To MoveMatrixCounter
                        TempMoveMatrixUnitMarker(n) = MoveMatrixUnitMarker(n)
                    Next
                    BestMove = tempmove
                    bestscore = tempscore
                End If
            End If

        Loop

        ' Restores the winning round's markers; without this, the final round's markers would
        ' remain.
        If IsNothing(BestMove) = False Then
            For n = 1 To MoveMatrixCounter
                MoveMatrixUnitMarker(n) = TempMoveMatrixUnitMarker(n)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the index of the first marker in the unit's category list that lies on the unit's
    ''' own hex, or TempMarker if none does or the category maps to no list. Category 4 uses
    ''' EngineerMarkerList with no fallback to MarkerList, so when that list is empty TempMarker is
    ''' returned.
    ''' </summary>
    Function GetMarkerForSelfTarget(ByVal TempMove As SimpleList, ByVal TempMarker As Integer, ByVal UnitSlot As Integer, ByVal Unr As Integer) As Integer
        Dim t As SimpleList
        Dim a As Integer
        Dim features As Integer
        Dim b As Integer
        If game.Data.UnitObj(Unr).TempCategory = 1 Then
            t = MarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 2 Then
            t = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 5 Then
            t = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 3 Then
            t = AirMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 4 Then
            t = EngineerMarkerList
        End If

        If IsNothing(t) Then
            Return TempMarker
        End If

        b = -1

        For n = 0 To t.Counter
            If t.Data1(n) = game.Data.UnitObj(Unr).X And t.Data2(n) = game.Data.UnitObj(Unr).Y Then
                Return n
            End If
        Next
        Return TempMarker
    End Function

    ''' <summary>
    ''' Returns one of the markers in the unit's category list that lie on hex (X, y), chosen at
    ''' random, or -1 when there is no such marker or the category maps to no list. Category 4 reads
    ''' EngineerMarkerList only.
    ''' </summary>
    Function GetMarkerForCoordinate(ByVal Unr As Integer, ByVal X As Integer, ByVal y As Integer) As Integer
        Dim t As SimpleList
        Dim a As Integer
        Dim features As Integer
        Dim b As Integer
        If game.Data.UnitObj(Unr).TempCategory = 1 Then
            t = MarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 2 Then
            t = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 5 Then
            t = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 3 Then
            t = AirMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 4 Then
            t = EngineerMarkerList
        End If
        If IsNothing(t) Then
            Return -1
        End If

        b = -1

        Dim temp As New SimpleList
        For n = 0 To t.Counter
            If t.Data1(n) = X And t.Data2(n) = y Then
                ' Each match gets a random weight from 0 to 1000, so after sorting, slot 0 holds a
                ' randomly chosen match. Duplicate markers on one hex are therefore picked at
                ' random, and a single match is returned as is.
                temp.Add(n, Rnd() * 1000, 0, 0, 0, 0, 0, True)
            End If
        Next
        temp.Sort()
        If temp.Counter > -1 Then
            Return temp.Id(0)
        Else
            Return -1
        End If
    End Function

End Class
