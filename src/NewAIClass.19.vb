' Scores two risks for the AI's operational group (OpGroup) on the hex map, using per-hex supply
' and enemy-reach matrices the class already holds. GetOurSelvesEncircledScore walks back along
' supply came-from chains from each unit's planned hex, or its current hex when it has none. The
' group HQ is tested on the SupplyMatrixReal/Prognosis matrices and the other units on the
' SupplyMatrixOpHQ matrices; each walk that finds neither an easy nor a hard route adds a penalty,
' and the total is multiplied by 8. GetCounterMoveScore predicts which own hexes enemy units could
' retake, scores them, and writes the enemy regime into TempCounterOwner for those hexes and their
' unguarded neighbours. The hard-route walks accept only hexes whose TempCounterOwner resolves to
' the current regime, so hexes claimed by an earlier GetCounterMoveScore call count against supply
' routes.
Partial Public Class NewAIClass

#Region "GetOurSelvesEncircledScore"
    ''' <summary>
    ''' Returns a penalty that grows as units of OpGroup lose traceable supply. OkPass 0 tests the
    ''' group HQ and OkPass 1 tests every other moving unit, each with an easy walk and then a hard
    ''' walk. A failed walk adds one penalty and sets TempEncircled on the unit: 1 for easy, 2 for
    ''' hard. The supply matrices, MoveMatrixUnit, TempX/TempY, TempOwner and TempCounterOwner are
    ''' read as already filled; makelog only adds log lines.
    ''' </summary>
    Public Function GetOurSelvesEncircledScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim cc As Integer
        Dim i, ii, iii As Integer
        Dim unitstr As Integer
        Dim sec As Integer
        Dim fx, fy, tx, ty As Integer
        Dim supOK As Boolean
        Dim AE As Integer
        Dim OkPass As Integer
        Dim thex, they As Integer
        Dim x As Integer
        Dim uindex As Integer
        Dim unr As Integer
        Dim Score As Integer
        Dim uscore As Integer
        Dim a As Integer
        Dim ERdnMin As Integer
        Dim X1, Y1, X2, Y2, EPaMin, hXEnd, hYEnd, hX, hY, nn, hsc As Integer
        Dim mapwidth As Integer
        Dim mapheight As Integer
        Dim EasyOK As Boolean
        Dim EasyOKOpOrganizedQuit As Boolean
        Dim HighCMod As Integer
        Dim hq As Integer
        Dim cpoint As Coordinate
        Dim cpoint2 As Coordinate
        Dim cpoint3 As Coordinate
        Dim ucount As Integer
        Dim xx As Integer
        Dim myOpGroupCount As Integer
        Dim hlp As SimpleList
        Dim seq1, seq2 As Integer
        Dim wcm As Integer

        If makelog = True Then
            AddLog("Get Ourselves Encircled Score")
        End If

        ' hq is the unit index of OpGroup's headquarters; the passes below treat it separately
        ' from all other units.
        hq = GetGroupHQ(OpGroup)

        ' Clears the three scratch grids over every map hex, with both bounds inclusive; ptemp3
        ' later marks hexes already used by the neighbour search of a hard walk.
        For X1 = 0 To game.Data.MapObj(0).MapWidth
            For Y1 = 0 To game.Data.MapObj(0).MapHeight
                ptemp(X1, Y1) = 0
                ptemp2(X1, Y1) = 0
                ptemp3(X1, Y1) = 0
            Next Y1
        Next X1

        ' a is the average absolute unit power; HQ penalties scale by the HQ's own power relative
        ' to it, and when a is 0 HQs fall back to the flat penalty.
        a = GetAverageUnitPowerPointsAbsolute()

        ' Resets TempEncircled for every unit, including units outside OpGroup, so only failures
        ' from this call stay marked.
        For unitstr = 0 To game.Data.UnitCounter
            game.Data.UnitObj(unitstr).TempEncircled = 0
        Next unitstr

        hq = GetGroupHQ(OpGroup)

        'primary targets are the ones without easy route to own HQ
        supOK = True

        ' Pass 0 checks the group HQ and sets supOK, which pass 1 reads. If the HQ unit is not
        ' flagged IsHQ, OkPass is forced to 2: the first block then runs the easy walk for every
        ' moving unit (the hard walk still only for hq), the pass-1 block is skipped, and Next
        ' raises OkPass to 3, so the loop ends.
        For OkPass = 0 To 1
            If OkPass = 0 And game.Data.UnitObj(hq).IsHQ = False Then
                supOK = True
                OkPass = 2
            End If


            If OkPass = 0 Or OkPass = 2 Then
                ' Easy walk: from the unit's planned hex, follow the supply came-from chain while
                ' hexes stay own or are held this turn; RuleVar(52) is the cost limit that counts
                ' as easy.
                For unitstr = 1 To MoveMatrixCounter
                    unr = MoveMatrixUnit(unitstr)

                    If unr = hq Or OkPass = 2 Then

                        EasyOK = True
                        ' There is no fallback to X/Y here, so a TempX of -1 leaves cpoint off
                        ' map; the loop then never runs, EasyOK stays True and no penalty is
                        ' given.
                        tx = game.Data.UnitObj(unr).TempX
                        ty = game.Data.UnitObj(unr).TempY
                        cpoint.x = tx
                        cpoint.y = ty
                        cpoint.onmap = False
                        If cpoint.x > -1 And cpoint.y > -1 Then
                            cpoint.onmap = True
                        End If

                        ' Each round sets EasyOK to False, and only a successful step sets it
                        ' back; a failed round adds one penalty and then ends the loop, so a unit
                        ' gets at most one easy penalty per walk.
                        Do While cpoint.onmap = True And EasyOK = True
                            EasyOK = False

                            ' This test reads the unit's current X/Y rather than cpoint, so a unit
                            ' already within the limit where it stands passes at once, wherever it
                            ' is planned to move.
                            If SupplyMatrixReal(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y) <= game.Data.RuleVar(52) Then
                                'easy supply route protects potentially cut off unit
                                EasyOK = True
                                Exit Do
                            Else

                                ' A hex counts if either its map regime or its TempOwner resolves
                                ' to the current turn's regime.
                                If GetRegime(game.Data.MapObj(0).HexObj(cpoint.x, cpoint.y).Regime) = GetGameDataTurn() Or GetGameDataTurn() = GetRegime(TempOwner(cpoint.x, cpoint.y)) Then
                                    ' A real-route step is taken only when TempOwner of the
                                    ' current hex is own, and the walk then ends at once as a
                                    ' success; one such step is enough.
                                    If SupplyMatrixReal(cpoint.x, cpoint.y) <= game.Data.RuleVar(52) Then
                                        cpoint2 = SupplyMatrixRealCameFrom(cpoint.x, cpoint.y)
                                        'AI is losing this hex
                                        If GetGameDataTurn() = GetRegime(TempOwner(cpoint.x, cpoint.y)) Then
                                            cpoint = cpoint2
                                            EasyOK = True
                                            Exit Do
                                        End If
                                    End If

                                    ' Otherwise the walk falls back to the prognosis matrix. Here
                                    ' TempOwner of the next hex (cpoint2), not the current one,
                                    ' must be own, and the walk continues from there.
                                    If EasyOK = False And SupplyMatrixPrognosis(cpoint.x, cpoint.y) <= game.Data.RuleVar(52) Then
                                        cpoint2 = SupplyMatrixPrognosisCameFrom(cpoint.x, cpoint.y)

                                        If GetGameDataTurn() = GetRegime(TempOwner(cpoint2.x, cpoint2.y)) Then
                                            cpoint = cpoint2
                                            EasyOK = True
                                        End If
                                    End If
                                End If
                            End If

                            ' Penalty example: a non-HQ unit starts at 150, while an HQ whose
                            ' power equals a starts at 100 * 1 * 0.75 = 75 and is then tripled to
                            ' 225 for being an HQ. Each *= stores back into an Integer, so any
                            ' fraction is rounded at every step.
                            If EasyOK = False Then
                                If game.Data.UnitObj(unr).IsHQ = True And a > 0 Then
                                    Score = 100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) / a) * 0.75
                                Else
                                    Score = 150
                                End If
                                ' The two low-supply factors are tested separately and can both
                                ' apply: SupplyIn below 25% of SupplyInReq, and Supply below 10%
                                ' of SupplyInReq; e.g. 150 * 2.5 gives 375.
                                If game.Data.UnitObj(unr).SupplyIn < game.Data.UnitObj(unr).SupplyInReq * 0.25 Then
                                    Score *= 2.5
                                End If

                                If game.Data.UnitObj(unr).Supply < game.Data.UnitObj(unr).SupplyInReq * 0.1 Then
                                    Score *= 1.5
                                End If

                                If game.Data.UnitObj(unr).IsHQ = True Then
                                    Score *= 3
                                End If

                                game.Data.UnitObj(unr).TempEncircled = 1

                                If makelog = True Then
                                    AddLog("NO EASY SUPPLY ROUTE TO HIGH HQ for " & game.Data.UnitObj(unr).Name & ". Penalty pts =" & Str(Score))
                                End If

                                GetOurSelvesEncircledScore = GetOurSelvesEncircledScore + Score

                            End If
                        Loop

                        ' Only in pass 0 does a failed walk clear supOK; in the forced pass 2 a
                        ' failure still scores but leaves supOK True.
                        If EasyOK = False And OkPass = 0 Then
                            supOK = False
                        End If
                    End If


                Next unitstr

                'any hard route to the high HQ
                For unitstr = 1 To MoveMatrixCounter
                    unr = MoveMatrixUnit(unitstr)


                    ' Hard walk, run for hq only. ptemp3 is cleared before each walk, so hexes
                    ' picked by one walk's neighbour search do not block another walk.
                    If hq = unr Then
                        'undo ptemp3 marker on all counter-units for the next unit
                        For cc = 0 To game.Data.MapObj(0).MapWidth
                            For ii = 0 To game.Data.MapObj(0).MapHeight
                                ptemp3(cc, ii) = 0
                            Next ii
                        Next cc

                        EasyOK = True
                        tx = game.Data.UnitObj(unr).TempX
                        ty = game.Data.UnitObj(unr).TempY
                        cpoint.x = tx
                        cpoint.y = ty
                        cpoint.onmap = False

                        ' AE counts real-route steps; reaching ROLEARMOUR steps ends the walk as a
                        ' success, which caps its length.
                        AE = 0

                        If cpoint.x > -1 And cpoint.y > -1 Then
                            cpoint.onmap = True
                        End If

                        ' The walk also stops, with no penalty, when it reaches a hex whose
                        ' SupplyMatrixReal value is 0.
                        Do While cpoint.onmap = True AndAlso EasyOK = True AndAlso SupplyMatrixReal(cpoint.x, cpoint.y) <> 0
                            EasyOK = False
                            ' Real came-from steps go only into hexes that are not marked in
                            ' ptemp3 and whose TempCounterOwner resolves to the current regime, so
                            ' a hex claimed by a predicted enemy counter move breaks this route.
                            If SupplyMatrixReal(cpoint.x, cpoint.y) <= game.Data.RuleVar(52) Then
                                cpoint2 = SupplyMatrixRealCameFrom(cpoint.x, cpoint.y)
                                'no counter unit rule: If a hex of possible hard supply route is protected by AI counter unit,
                                'then there counts only easy supply route & that can be cut on the way, making unit easily encircled
                                If ptemp3(cpoint2.x, cpoint2.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(cpoint2.x, cpoint2.y)) Then
                                        cpoint = cpoint2
                                        EasyOK = True
                                        AE += 1
                                        If AE >= ROLEARMOUR Then
                                            Exit Do
                                        End If

                                    End If
                                End If
                            End If
                            'this loop has not yet found  easy supply route as enemy counter unit can cut mark 1 nh
                            If EasyOK = False And SupplyMatrixPrognosis(cpoint.x, cpoint.y) <= game.Data.RuleVar(52) Then
                                cpoint2 = SupplyMatrixPrognosisCameFrom(cpoint.x, cpoint.y)
                                If ptemp3(cpoint2.x, cpoint2.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(cpoint2.x, cpoint2.y)) Then
                                        cpoint = cpoint2
                                        EasyOK = True
                                    End If
                                End If
                            End If

                            'this loop has not yet found  easy supply route as enemy counter unit can cut mark 1 nh
                            If EasyOK = False Then
                                ' Last choice: among the six neighbours that are on map, own by
                                ' TempCounterOwner, unmarked and strictly below the limit in the
                                ' prognosis matrix, take the one with the lowest value; on a tie
                                ' the lower direction wins. E.g. neighbours at 4 and 2 under a
                                ' limit of 5: the 2 is taken. The chosen hex is marked in ptemp3,
                                ' so later rounds of this walk cannot pick it again.
                                cpoint2.onmap = False
                                For i = 1 To 6
                                    cpoint3 = game.HandyFunctionsObj.HexNeighbour(cpoint.x, cpoint.y, 0, i)
                                    If cpoint3.onmap = True Then
                                        If GetGameDataTurn() = GetRegime(TempCounterOwner(cpoint3.x, cpoint3.y)) Then
                                            If ptemp3(cpoint3.x, cpoint3.y) = 0 Then
                                                If SupplyMatrixPrognosis(cpoint3.x, cpoint3.y) < game.Data.RuleVar(52) Then
                                                    If cpoint2.onmap = False Then
                                                        cpoint2 = cpoint3
                                                    Else
                                                        If SupplyMatrixPrognosis(cpoint3.x, cpoint3.y) < SupplyMatrixPrognosis(cpoint2.x, cpoint2.y) Then
                                                            cpoint2 = cpoint3
                                                        End If
                                                    End If
                                                End If


                                            End If
                                        End If
                                    End If
                                Next i

                                If cpoint2.onmap = True Then
                                    cpoint = cpoint2
                                    EasyOK = True
                                    ptemp3(cpoint2.x, cpoint2.y) = 1
                                End If
                            End If

                            ' The hard penalty uses a smaller base (factor 0.25, or a flat 50) but
                            ' a steeper low-Supply factor of 3; e.g. a non-HQ unit failing both
                            ' supply tests scores 50 * 2.5 * 3 = 375.
                            If EasyOK = False Then
                                If game.Data.UnitObj(unr).IsHQ = True And a > 0 Then
                                    Score = 100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) / a) * 0.25
                                Else
                                    Score = 50
                                End If


                                If game.Data.UnitObj(unr).SupplyIn < game.Data.UnitObj(unr).SupplyInReq * 0.25 Then
                                    Score *= 2.5
                                End If

                                If game.Data.UnitObj(unr).Supply < game.Data.UnitObj(unr).SupplyInReq * 0.1 Then
                                    Score *= 3
                                End If


                                If game.Data.UnitObj(unr).IsHQ = True Then
                                    Score *= 3
                                End If

                                ' A unit that fails both walks ends with TempEncircled = 2,
                                ' because this walk runs after the easy one.
                                game.Data.UnitObj(unr).TempEncircled = 2

                                If makelog = True Then
                                    AddLog("NO HARD SUPPLY ROUTE TO HIGH HQ for " & game.Data.UnitObj(unr).Name & ". Penalty pts =" & Str(Score))
                                End If

                                GetOurSelvesEncircledScore = GetOurSelvesEncircledScore + Score

                            End If
                        Loop

                        ' A failed hard walk for the HQ also clears supOK, which forces and halves
                        ' the pass-1 penalties below.
                        If EasyOK = False And OkPass = 0 Then
                            supOK = False
                        End If

                    End If
                Next unitstr
            End If


            ' Pass 1 tests every unit except hq against the OpHQ matrices, with RuleVar(53) as the
            ' limit for path steps.
            If OkPass = 1 Then
                'easy route to OpHQ
                For unitstr = 1 To MoveMatrixCounter
                    unr = MoveMatrixUnit(unitstr)
                    If unr <> hq Then


                        EasyOK = True
                        tx = game.Data.UnitObj(unr).TempX
                        ty = game.Data.UnitObj(unr).TempY
                        ' Units without a planned hex (TempX = -1) are checked from their current
                        ' X/Y.
                        If tx = -1 Then
                            tx = game.Data.UnitObj(unr).X
                            ty = game.Data.UnitObj(unr).Y
                        End If
                        cpoint.x = tx
                        cpoint.y = ty
                        cpoint.onmap = False
                        If cpoint.x > -1 And cpoint.y > -1 Then
                            cpoint.onmap = True
                        End If

                        ' As in the hard walks, this walk stops without penalty on a hex whose
                        ' SupplyMatrixOpHQReal value is 0.
                        Do While cpoint.onmap = True And EasyOK = True And SupplyMatrixOpHQReal(cpoint.x, cpoint.y) <> 0
                            EasyOK = False

                            ' The start test reads SupplyMatrixOpHQReal at the unit's current
                            ' position and compares it with RuleVar(52). Passing it exits before
                            ' the supOK check below, so such a unit gets no easy penalty even when
                            ' the HQ failed.
                            If SupplyMatrixOpHQReal(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y) <= game.Data.RuleVar(52) Then
                                'easy supply route protects potentially cut off unit
                                EasyOK = True
                                Exit Do
                            Else


                                If GetRegime(game.Data.MapObj(0).HexObj(cpoint.x, cpoint.y).Regime) = GetGameDataTurn() Or GetGameDataTurn() = GetRegime(TempOwner(cpoint.x, cpoint.y)) Then

                                    If SupplyMatrixOpHQReal(cpoint.x, cpoint.y) <= game.Data.RuleVar(53) Then
                                        cpoint2 = SupplyMatrixOpHQRealCameFrom(cpoint.x, cpoint.y)
                                        'AI is losing this hex
                                        If GetGameDataTurn() = GetRegime(TempOwner(cpoint.x, cpoint.y)) Then
                                            cpoint = cpoint2
                                            EasyOK = True
                                            Exit Do
                                        End If

                                    End If

                                    If EasyOK = False And SupplyMatrixOpHQPrognosis(cpoint.x, cpoint.y) <= game.Data.RuleVar(53) Then
                                        cpoint2 = SupplyMatrixOpHQPrognosisCameFrom(cpoint.x, cpoint.y)

                                        If GetGameDataTurn() = GetRegime(TempOwner(cpoint2.x, cpoint2.y)) Then
                                            cpoint = cpoint2
                                            EasyOK = True
                                        End If
                                    End If

                                End If

                                ' When the HQ failed in pass 0, any step found is discarded, so
                                ' the unit is penalised on the first round.
                                If supOK = False Then
                                    EasyOK = False
                                End If

                            End If

                            If EasyOK = False Then
                                If game.Data.UnitObj(unr).IsHQ = True And a > 0 Then
                                    Score = 100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) / a) * 0.75
                                Else
                                    Score = 150
                                End If

                                ' With supOK False the penalty is halved: a non-HQ unit gets 150 /
                                ' 2 = 75 before the supply factors.
                                If supOK = False Then
                                    Score = Score / 2
                                End If


                                If game.Data.UnitObj(unr).SupplyIn < game.Data.UnitObj(unr).SupplyInReq * 0.25 Then
                                    Score *= 2.5
                                End If

                                If game.Data.UnitObj(unr).Supply < game.Data.UnitObj(unr).SupplyInReq * 0.1 Then
                                    Score *= 1.5
                                End If

                                If game.Data.UnitObj(unr).IsHQ = True Then
                                    Score *= 3
                                End If

                                game.Data.UnitObj(unr).TempEncircled = 1

                                If makelog = True Then
                                    AddLog("NO EASY SUPPLY ROUTE TO OPHQ for " & game.Data.UnitObj(unr).Name & ". Penalty pts =" & Str(Score))
                                End If

                                GetOurSelvesEncircledScore = GetOurSelvesEncircledScore + Score

                            End If
                        Loop

                    End If


                Next unitstr
                'any hard route to OpHQ


                For unitstr = 1 To MoveMatrixCounter
                    unr = MoveMatrixUnit(unitstr)


                    ' Hard walk toward OpHQ for each non-HQ unit. It uses the same three step
                    ' choices as the hq walk, but on the OpHQ matrices with RuleVar(53), and falls
                    ' back to the current X/Y when TempX is -1.
                    If unr <> hq Then
                        'undo ptemp3 marker on all counter-units for the next unit
                        For cc = 0 To game.Data.MapObj(0).MapWidth
                            For ii = 0 To game.Data.MapObj(0).MapHeight
                                ptemp3(cc, ii) = 0
                            Next ii
                        Next cc

                        EasyOK = True
                        tx = game.Data.UnitObj(unr).TempX
                        ty = game.Data.UnitObj(unr).TempY
                        cpoint.x = tx
                        cpoint.y = ty
                        cpoint.onmap = False

                        AE = 0

                        If cpoint.x = -1 Then
                            cpoint.x = game.Data.UnitObj(unr).X
                            cpoint.y = game.Data.UnitObj(unr).Y
                        End If

                        If cpoint.x > -1 And cpoint.y > -1 Then
                            cpoint.onmap = True
                        End If

                        Do While cpoint.onmap = True And EasyOK = True And SupplyMatrixOpHQReal(cpoint.x, cpoint.y) <> 0
                            EasyOK = False
                            If SupplyMatrixOpHQReal(cpoint.x, cpoint.y) <= game.Data.RuleVar(53) Then
                                cpoint2 = SupplyMatrixOpHQRealCameFrom(cpoint.x, cpoint.y)
                                'no counter unit rule: If a hex of possible hard supply route is protected by AI counter unit,
                                'then there counts only easy supply route & that can be cut on the way, making unit easily encircled
                                If ptemp3(cpoint2.x, cpoint2.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(cpoint2.x, cpoint2.y)) Then
                                        cpoint = cpoint2
                                        EasyOK = True
                                        AE += 1
                                        If AE >= ROLEARMOUR Then
                                            Exit Do
                                        End If

                                    End If
                                End If
                            End If
                            'this loop has not yet found  easy supply route as enemy counter unit can cut mark 1 nh
                            If EasyOK = False And SupplyMatrixOpHQPrognosis(cpoint.x, cpoint.y) <= game.Data.RuleVar(53) Then
                                cpoint2 = SupplyMatrixOpHQPrognosisCameFrom(cpoint.x, cpoint.y)
                                If ptemp3(cpoint2.x, cpoint2.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(cpoint2.x, cpoint2.y)) Then
                                        cpoint = cpoint2
                                        EasyOK = True
                                    End If
                                End If
                            End If

                            'this loop has not yet found  easy supply route as enemy counter unit can cut mark 1 nh
                            If EasyOK = False Then
                                cpoint2.onmap = False
                                For i = 1 To 6
                                    cpoint3 = game.HandyFunctionsObj.HexNeighbour(cpoint.x, cpoint.y, 0, i)
                                    If cpoint3.onmap = True Then
                                        If GetRegime(game.Data.Turn) = GetRegime(TempCounterOwner(cpoint3.x, cpoint3.y)) Then
                                            If ptemp3(cpoint3.x, cpoint3.y) = 0 Then
                                                If SupplyMatrixOpHQPrognosis(cpoint3.x, cpoint3.y) < game.Data.RuleVar(53) Then
                                                    If cpoint2.onmap = False Then
                                                        cpoint2 = cpoint3
                                                    Else
                                                        If SupplyMatrixOpHQPrognosis(cpoint3.x, cpoint3.y) < SupplyMatrixOpHQPrognosis(cpoint2.x, cpoint2.y) Then
                                                            cpoint2 = cpoint3
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next i

                                If cpoint2.onmap = True Then
                                    cpoint = cpoint2
                                    EasyOK = True
                                    ptemp3(cpoint2.x, cpoint2.y) = 1
                                End If
                            End If


                            ' This check comes after all step attempts, so with supOK False every
                            ' unit that enters this walk is penalised, even one whose step was
                            ' found.
                            If supOK = False Then
                                EasyOK = False
                            End If


                            If EasyOK = False Then
                                If game.Data.UnitObj(unr).IsHQ = True And a > 0 Then
                                    Score = 100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) / a) * 0.25
                                Else
                                    ' The non-HQ base here is the constant
                                    ' STRATEGY_MINIMUMEPATURN; it is then halved when supOK is
                                    ' False and multiplied by the supply and HQ factors.
                                    Score = STRATEGY_MINIMUMEPATURN
                                End If


                                If supOK = False Then
                                    Score = Score / 2
                                End If

                                If game.Data.UnitObj(unr).SupplyIn < game.Data.UnitObj(unr).SupplyInReq * 0.25 Then
                                    Score *= 2.5
                                End If

                                If game.Data.UnitObj(unr).Supply < game.Data.UnitObj(unr).SupplyInReq * 0.1 Then
                                    Score *= 3
                                End If

                                If game.Data.UnitObj(unr).IsHQ = True Then
                                    Score *= 3
                                End If

                                game.Data.UnitObj(unr).TempEncircled = 2

                                If makelog = True Then
                                    AddLog("NO HARD SUPPLY ROUTE TO OPHQ for " & game.Data.UnitObj(unr).Name & ". Penalty pts =" & Str(Score))
                                End If

                                GetOurSelvesEncircledScore = GetOurSelvesEncircledScore + Score

                            End If
                        Loop

                    End If
                Next unitstr

            End If

        Next OkPass

        ' The summed penalties of all walks are multiplied by 8; e.g. penalties of 375 and 75
        ' return (375 + 75) * 8 = 3600.
        GetOurSelvesEncircledScore = GetOurSelvesEncircledScore * 8

    End Function

#End Region
#Region "GetCounterMoveScore"
    ''' <summary>
    ''' Estimates how much own territory in the CMS1..CMS2 rectangle enemy units could retake, and
    ''' returns the summed score. As side effects it writes the enemy unit's regime into
    ''' TempCounterOwner for each hex it expects to be retaken, and leaves ptemp = 1 on those hexes.
    ''' It reads EnemyMatrix, EnemyMatrixCameFrom, AdvanceAxisMatrix, SupplyMatrix, tArea and
    ''' OpGroup's planned positions as already filled.
    ''' </summary>
    Public Function GetCounterMoveScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim ocup As sCoordinate
        Dim i, ii, iii As Integer
        Dim h As Integer
        Dim unitstr As Integer
        Dim sec As Integer
        Dim tx, ty As Integer
        Dim AE As Integer
        Dim x, oppowerstart, oppower2start As Integer
        Dim z As Integer
        Dim uv As Integer
        Dim unr As Integer
        Dim Score As Integer
        Dim a As Integer
        Dim ERdnMin As Integer
        Dim X1, Y1, X2, Y2, EPaMin, hXEnd, hYEnd, hX, hY, nn, hsc As Integer
        Dim mapwidth As Integer
        Dim mapheight As Integer
        Dim thex, they As Integer
        Dim HighCMod As Integer
        Dim hq As Integer
        Dim cpoint As Coordinate
        Dim cpoint2 As Coordinate
        Dim ucount As Integer
        Dim xx As Integer
        Dim myOpGroupCount As Integer
        Dim hlp As SimpleList
        Dim seq1, seq2 As Integer
        Dim wcm As Integer

        ' hq is read only for its AIAttackStyle, which raises every counter-move score by half
        ' when it is 1.
        hq = GetGroupHQ(OpGroup)

        ' ptemp marks hexes already claimed by an enemy unit, ptemp2 counts own guarding units per
        ' hex, and pmatrix holds the same guarded hexes as booleans for the slow-mode move
        ' prediction; all three start empty.
        For X1 = 0 To game.Data.MapObj(0).MapWidth
            For Y1 = 0 To game.Data.MapObj(0).MapHeight
                ptemp(X1, Y1) = 0
                ptemp2(X1, Y1) = 0
                pmatrix.Value(X1, Y1) = False
            Next Y1
        Next X1

        If makelog = True Then
            AddLog("Enemy Counter Moves")
        End If

        'own units that already hold a hex
        For unitstr = 0 To game.Data.UnitCounter
            ' Only units with PreDef = -1 of the current regime guard a hex: OpGroup units guard
            ' their planned TempX/TempY, and all others their current X/Y.
            If game.Data.UnitObj(unitstr).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(unitstr).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(unitstr).AIGroup = OpGroup Then

                        If game.Data.UnitObj(unitstr).TempX > -1 Then
                            ' A unit guards only if its hex is still own by TempCounterOwner and
                            ' its absolute power exceeds ROLEARMOUR; weaker units leave the hex
                            ' open to counter moves.
                            If GetRegime(TempCounterOwner(game.Data.UnitObj(unitstr).TempX, game.Data.UnitObj(unitstr).TempY)) = GetGameDataTurn() Then
                                'no need for enemy counter units when there is already one in the hex
                                If game.HandyFunctionsObj.GetPowerPtsAbsolute(unitstr, True, False) > ROLEARMOUR Then
                                    ptemp2(game.Data.UnitObj(unitstr).TempX, game.Data.UnitObj(unitstr).TempY) += 1

                                    pmatrix.Value(game.Data.UnitObj(unitstr).TempX, game.Data.UnitObj(unitstr).TempY) = True
                                End If
                            End If
                        End If
                    Else
                        If game.Data.UnitObj(unitstr).X > -1 Then
                            If GetRegime(TempCounterOwner(game.Data.UnitObj(unitstr).X, game.Data.UnitObj(unitstr).Y)) = GetGameDataTurn() Then
                                'no need for enemy counter units when there is already one in the hex
                                If game.HandyFunctionsObj.GetPowerPtsAbsolute(unitstr, True, False) > ROLEARMOUR Then
                                    ptemp2(game.Data.UnitObj(unitstr).X, game.Data.UnitObj(unitstr).Y) += 1

                                    pmatrix.Value(game.Data.UnitObj(unitstr).X, game.Data.UnitObj(unitstr).Y) = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next unitstr


        ' For each own, unguarded hex in the rectangle, enemy units are tried in order and the
        ' first that can reach the hex claims it; the ptemp test makes later units skip a hex once
        ' it is claimed.
        For i = CMS1.x To CMS2.x
            For ii = CMS1.y To CMS2.y
                If GetRegime(game.Data.MapObj(0).HexObj(i, ii).Regime) = GetGameDataTurn() And ptemp2(i, ii) <= 0 Then
                    For unitstr = 1 To EnemyMatrixCounter
                        If ptemp(i, ii) = 0 Then


                            ' sec marks a hex worth scoring: every sixth diagonal by (i + ii) Mod
                            ' 6, hexes off the advance axis, hexes with a location or bridge, and
                            ' hexes where SupplyMatrix is set at distance 0. E.g. hex (4, 2) gives
                            ' 6 Mod 6 = 0, so it can score without any other feature.
                            sec = 0
                            wcm = 0
                            If (i + ii) Mod 6 = 0 Then
                                sec = 1
                            End If

                            If AdvanceAxisMatrix(i, ii) = 0 Then
                                sec = 1
                            End If


                            If (game.Data.MapObj(0).HexObj(i, ii).Location > -1) Or (game.HandyFunctionsObj.HasHexBridge(i, ii, 0) = True) Then
                                sec = 1
                            End If

                            If (SupplyMatrix(i, ii) > -1 And SupplyMatrixDistance(i, ii) = 0) Then
                                sec = 1
                            End If

                            unr = EnemyMatrixUnit(unitstr)

                            wcm = 1

                            cpoint.x = i
                            cpoint.y = ii
                            cpoint.onmap = True

                            ' ERdnMin is the reach limit in EnemyMatrix cost. Units with
                            ' SupplyConsume above 80 reach their GetAverageRdn value + 25, capped
                            ' at 100; other units reach that value but never less than ROLEARMOUR.
                            ' E.g. 60 with consumption 90 gives 85, so a hex costing 90 is out of
                            ' reach.
                            If game.Data.UnitObj(unr).SupplyConsume > 80 Then
                                ERdnMin = System.Math.Min(100, game.HandyFunctionsObj.GetAverageRdn(unr) + 25)
                            Else
                                ERdnMin = System.Math.Max(ROLEARMOUR, game.HandyFunctionsObj.GetAverageRdn(unr))
                            End If
                            If EnemyMatrix(unitstr, i, ii) > ERdnMin Then
                                wcm = 0
                            End If


                            If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True Then
                                'air units make no counter move
                                wcm = 0
                            End If

                            ' The path is checked only when the enemy unit stands on a hex not
                            ' TempOwned by the current regime, or when the target hex has a
                            ' location; otherwise reach alone decides.
                            If GetRegime(TempOwner(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)) <> GetGameDataTurn() Or game.Data.MapObj(0).HexObj(i, ii).Location > -1 Then
                                ' Walks the enemy's came-from chain back from the target toward
                                ' the unit's own hex. A hex on the way guarded by an own unit
                                ' (ptemp2 > 0), or a break in the chain, blocks the move; the
                                ' target itself was already required to have ptemp2 <= 0.
                                Do While wcm = 1 And Not (cpoint.x = game.Data.UnitObj(unr).X And cpoint.y = game.Data.UnitObj(unr).Y)
                                    wcm = 0

                                    If EnemyMatrixCameFrom(unitstr, cpoint.x, cpoint.y).onmap = True Then
                                        ocup = EnemyMatrixCameFrom(unitstr, cpoint.x, cpoint.y)
                                        cpoint.x = ocup.x
                                        cpoint.y = ocup.y
                                        cpoint.onmap = ocup.onmap
                                        cpoint.onmap = True
                                        wcm = 1
                                    Else
                                        cpoint.onmap = False
                                        cpoint.x = -1
                                    End If

                                    If cpoint.onmap = True Then
                                        If ptemp2(cpoint.x, cpoint.y) > 0 Then
                                            wcm = 0
                                        End If
                                    End If
                                Loop
                            End If


                            ' A reachable hex is claimed even when it adds no points, so
                            ' TempCounterOwner changes on every hex some enemy can reach, but only
                            ' sec hexes with tArea > 0 add to the score.
                            If wcm = 1 Then
                                If sec = 1 Then
                                    If tArea(i, ii) > 0 Then

                                        ' Score example: GetTscore 300 gives 150, and an enemy
                                        ' standing on a hex not TempOwned by us halves that to 75.
                                        ' AIAttackStyle 1 then gives 112.5, which Math.Round takes
                                        ' to 112 by rounding half to even.
                                        Score = System.Math.Round(GetTscore(i, ii, -1, True, False) / 2)

                                        If GetRegime(TempOwner(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)) <> GetGameDataTurn() Then
                                            Score = System.Math.Round(Score / 2)
                                        End If

                                        If game.Data.UnitObj(hq).AIAttackStyle = 1 Then
                                            Score = System.Math.Round(Score * 1.5)
                                        End If

                                        ' When RuleVar(265) is positive and the regime's VP minus
                                        ' this hex's VP falls below it, the score gets 200 added
                                        ' and is then multiplied by ROLEARMOUR.
                                        If game.Data.RuleVar(265) > 0 Then
                                            If game.HandyFunctionsObj.GetRegimeVP(GetGameDataTurn()) - game.Data.MapObj(0).HexObj(i, ii).VP < game.Data.RuleVar(265) Then
                                                Score += 200
                                                Score *= ROLEARMOUR
                                            End If
                                        End If


                                        If makelog = True Then
                                            AddLog("Enemy counter move on <" & Str(i) & "," & Str(ii) & "> give " & Str(Score) & "pts. with unit: " & game.Data.UnitObj(unr).Name)
                                        End If

                                        GetCounterMoveScore += Score
                                    End If
                                End If

                                ' Once TempCounterOwner holds the enemy regime, the hard-route
                                ' walks in GetOurSelvesEncircledScore no longer step into this
                                ' hex.
                                ptemp(i, ii) = 1
                                TempCounterOwner(i, ii) = game.Data.UnitObj(unr).Regime

                            End If
                        End If
                    Next unitstr


                End If
            Next ii
        Next i

        ' Slow mode runs when the current regime's ProdBonus is at least 100. For each enemy unit
        ' a full move prediction is made with pmatrix, and its costs are then read from
        ' game.EditObj.TempValue(0).
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            ERdnMin = 0

            For unitstr = 1 To EnemyMatrixCounter

                unr = EnemyMatrixUnit(unitstr)
                ' The reach limit is the unit's GetAverageRdn value, plus 30 if it has any
                ' SupplyIn, capped at 100; e.g. 80 + 30 = 110 becomes 100.
                xx = game.HandyFunctionsObj.GetAverageRdn(unr)

                If game.Data.UnitObj(unr).SupplyIn > 0 Then
                    xx += 30
                End If


                If xx > 100 Then
                    xx = 100
                End If
                game.HandyFunctionsObj.MakeMovePrediction3(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, True, False, False, False, False, 0, False, False, False, False, False, False, False, -1, 0, pmatrix, 9999)

                For i = CMS1.x To CMS2.x
                    For ii = CMS1.y To CMS2.y
                        ' Any own hex not yet claimed and within reach is claimed and scored here,
                        ' with no sec, tArea, ptemp2, VP or enemy-position test.
                        If GetRegime(game.Data.MapObj(0).HexObj(i, ii).Regime) = GetGameDataTurn() And ptemp(i, ii) = 0 Then
                            If game.EditObj.TempValue(0).Value(i, ii) <= xx Then
                                ptemp(i, ii) = 1
                                TempCounterOwner(i, ii) = game.Data.UnitObj(unr).Regime

                                Score = System.Math.Round(GetTscore(i, ii, -1, True, False) / 2)

                                If game.Data.UnitObj(hq).AIAttackStyle = 1 Then
                                    Score = System.Math.Round(Score * 1.5)
                                End If

                                If makelog = True Then
                                    AddLog("Enemy counter move on (AI slow calc mode) <" & Str(i) & "," & Str(ii) & "> give " & Str(Score) & "pts. with unit: " & game.Data.UnitObj(unr).Name)
                                End If

                                GetCounterMoveScore += Score

                            End If
                        End If
                    Next ii
                Next i

            Next unitstr
        End If

        'protect hexes around counter units
        For i = CMS1.x To CMS2.x
            For ii = CMS1.y To CMS2.y
                ' Spreads each claim to the claimed hex's neighbours. A land neighbour that is
                ' own, has no location, and has no own unit or guard on it or on any of its
                ' own-regime neighbours gets the same TempCounterOwner. These neighbours get no
                ' ptemp mark and no score, so the spread does not chain further.
                If ptemp(i, ii) = 1 Then

                    For h = 1 To 6
                        cpoint = game.HandyFunctionsObj.HexNeighbour(i, ii, 0, h)

                        If cpoint.onmap = True Then
                            ' Neighbours may lie outside the CMS rectangle; sea hexes are never
                            ' taken over.
                            If game.Data.LandscapeTypeObj(game.Data.MapObj(cpoint.map).HexObj(cpoint.x, cpoint.y).LandscapeType).IsSea = False Then

                                oppower2start = 0

                                'if there is own unit class or any kind of unit here, then take counter unit away from possible
                                If game.Data.MapObj(0).HexObj(cpoint.x, cpoint.y).Location <= -1 And GetRegime(game.Data.MapObj(0).HexObj(cpoint.x, cpoint.y).Regime) = GetGameDataTurn() Then
                                    ' oppower2start counts own presence as a unit on the hex
                                    ' (UnitCounter > -1) or a counted guard, on the neighbour
                                    ' itself and on each of its own-regime neighbours; any count
                                    ' above 0 keeps the hex.
                                    If game.Data.MapObj(0).HexObj(cpoint.x, cpoint.y).UnitCounter > -1 Or ptemp2(cpoint.x, cpoint.y) > 0 Then
                                        oppower2start += 1
                                    End If
                                    For iii = 1 To 6
                                        cpoint2 = game.HandyFunctionsObj.HexNeighbour(cpoint.x, cpoint.y, 0, iii)
                                        If cpoint2.onmap = True Then
                                            If GetRegime(game.Data.MapObj(0).HexObj(cpoint2.x, cpoint2.y).Regime) = GetGameDataTurn() Then
                                                If game.Data.MapObj(0).HexObj(cpoint2.x, cpoint2.y).UnitCounter > -1 Or ptemp2(cpoint2.x, cpoint2.y) > 0 Then
                                                    oppower2start += 1
                                                End If
                                            End If
                                        End If
                                    Next iii


                                    If oppower2start = 0 Then TempCounterOwner(cpoint.x, cpoint.y) = TempCounterOwner(i, ii)
                                End If
                            End If
                        End If
                    Next h
                End If
            Next ii
        Next i


        ' The result is the sum of the fast and slow passes, and the TempCounterOwner changes made
        ' above remain after return.
        Return GetCounterMoveScore

    End Function

#End Region

End Class
