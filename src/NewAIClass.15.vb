' Builds per-hex AI planning grids for the map. The two supply routines run MakeMovePrediction2
' from up to four start hexes stored in the current regime's slots and keep the lowest value each
' hex gets. GetDefindedAreaCapitol scores the hexes of one area and returns one of them.
' MakeAdvanceAxisMatrix links the group HQ's fallback, defend, attack and follow-up areas into
' paths by following game.EditObj.TempCameFrom after each prediction, marks the path in
' AdvanceAxisMatrix, grades FullAdvanceMatrix toward the front and spreads it outward, then ranks
' axis hexes starting from supplied ones. Every routine reads game.EditObj's temp grids right
' after each prediction call and before making the next one.
Imports System.Math
Imports System.IO
Partial Public Class NewAIClass
    '==================================================================================================================================================
    Sub MakeSupplyCounterOwnerMatrix()
        Dim tempmatrix(,) As Integer = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        Dim tempmatrix2(,) As Integer = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

        ' VB array bounds are inclusive, so the grid covers (MapWidth+1) by (MapHeight+1) hexes.
        ' Every cell starts at 9999, so any lower predicted value replaces it.
        SupplyCounterMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                SupplyCounterMatrix(x, y) = 9999
                tempmatrix(x, y) = 0
            Next
        Next
        ' RuleVar(335) is the base index of four four-slot records in the current regime's
        ' RegimeSlot array. Slot +0 and +1 hold the start x and y, and slot +3 must be positive
        ' for the record to count. With RuleVar(335)=100, record n=2 reads slots 108, 109 and 111.
        If game.Data.RuleVar(335) > 0 Then
            For n As Integer = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + n * 4) > 0 Then

                    ' TempValue(0) is read straight after this call, so each record's result is
                    ' folded in before the next record's prediction runs.
                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + n * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + n * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, True, False, True, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    For x As Integer = 0 To game.Data.MapObj(0).MapWidth
                        For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                            ' Keeps the cell-wise minimum over all active records, so a hex ends
                            ' with its lowest value from any source. If no record is active, or
                            ' RuleVar(335) is 0 or less, every cell stays 9999.
                            If SupplyCounterMatrix(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                SupplyCounterMatrix(x, y) = game.EditObj.TempValue(0).Value(x, y)
                            End If
                        Next
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same procedure as MakeSupplyCounterOwnerMatrix, but it fills SupplyTempOwnerMatrix and
    ''' passes True instead of False as the flag just before the run of four -1 arguments. That flag
    ''' is the only input that differs between the two grids.
    ''' </summary>
    Sub MakeSupplyTempOwnerMatrix()
        Dim tempmatrix(,) As Integer = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        Dim tempmatrix2(,) As Integer = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

        SupplyTempOwnerMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                SupplyTempOwnerMatrix(x, y) = 9999
                tempmatrix(x, y) = 0
            Next
        Next
        If game.Data.RuleVar(335) > 0 Then
            For n As Integer = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + n * 4) > 0 Then

                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + n * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + n * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, True, False, True, True, -1, -1, -1, -1, 0, 9999, -1, 0)
                    For x As Integer = 0 To game.Data.MapObj(0).MapWidth
                        For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                            ' Keeps the lowest value per hex over the active records, as in the
                            ' counter grid.
                            If SupplyTempOwnerMatrix(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                SupplyTempOwnerMatrix(x, y) = game.EditObj.TempValue(0).Value(x, y)
                            End If
                        Next
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns one hex of area areanr, chosen among the hexes whose AreaCode in the area's Slot
    ''' equals the area's Code. onmap is False when no hex matches.
    ''' </summary>
    Function GetDefindedAreaCapitol(ByVal areanr As Integer) As Coordinate
        Dim i As Integer
        Dim loc As Coordinate
        Dim sumhex As Integer
        Dim templist As New SimpleList
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.AreaObj(areanr).Code = game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.AreaObj(areanr).Slot) Then
                    sumhex = 0
                    ' i starts at the default 0, so matching hexes are numbered from 1 upward, and
                    ' that number is each entry's id.
                    i = i + 1
                    ' A hex with a location scores ROLEARMOUR, and each VP adds another
                    ' ROLEARMOUR. A location hex with 2 VP scores 3*ROLEARMOUR, and a plain hex
                    ' scores 0.
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then sumhex = ROLEARMOUR
                    If game.Data.MapObj(0).HexObj(x, y).VP > 0 Then sumhex = sumhex + (game.Data.MapObj(0).HexObj(x, y).VP * ROLEARMOUR)
                    templist.Add(i, sumhex, x, y, 0, 0, 0, True)
                End If
            Next
        Next
        ' The result is whichever entry SimpleList.Sort leaves at index 0. Data1 and Data2 carry
        ' that hex's x and y.
        templist.Sort()
        loc.onmap = False
        ' A Counter of -1 means nothing matched, so onmap stays False and x and y keep their
        ' defaults.
        If templist.Counter > -1 Then
            loc.onmap = True
            loc.x = templist.Data1(0)
            loc.y = templist.Data2(0)
        End If
        Return loc
    End Function
    ''' <summary>
    ''' Builds the group's advance path in AdvanceAxisMatrix (0 on the path, -1 elsewhere, then
    ''' small ranks) and a graded field in FullAdvanceMatrix that is highest at the forward end.
    ''' SupplyMatrixReal must be filled before this runs.
    ''' </summary>
    Sub MakeAdvanceAxisMatrix()
        Dim keephex As Coordinate
        Dim hq As Integer
        Dim thex, bwhex As Coordinate, fwhex As Coordinate
        Dim turn As Integer
        Dim centerhex As Coordinate

        bwhex.x = -1
        fwhex.x = -1

        Dim tempmatrix(,) As Integer
        Dim wx, wy, r As Integer
        Dim adv As Integer
        Dim advcounter As Integer

        ' hq is the HQ of the current OpGroup. Its AIFallback, AIDefend, AIAttack and AIFollowup
        ' fields hold area indexes, and the code treats -1 as unset.
        hq = GetGroupHQ(OpGroup)
        centerhex.onmap = False
        ' These four shared grids are only cleared here, never allocated, so they must already be
        ' sized to the map before the call.
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                AdvanceAxisMatrix(x, y) = -1
                FullAdvanceMatrix(x, y) = 0
                ptemp(x, y) = 0
                ptemp2(x, y) = 0
            Next
        Next
        ' If AIDefend is above AreaCount, all work is skipped. Any of the other three indexes
        ' above AreaCount also leaves the grids in their cleared state.
        If game.Data.UnitObj(hq).AIDefend > AreaCount Then
        Else
            If game.Data.UnitObj(hq).AIFallback > AreaCount Then Exit Sub
            If game.Data.UnitObj(hq).AIAttack > AreaCount Then Exit Sub
            If game.Data.UnitObj(hq).AIFollowup > AreaCount Then Exit Sub

            'First Calculate the base path for this groups startline
            If game.Data.UnitObj(hq).AIFallback > -1 And game.Data.UnitObj(hq).AIDefend > -1 Then
                ' First leg, from the fallback area centre to the defend area centre.
                bwhex = AreaCenter(game.Data.UnitObj(hq).AIFallback)
                fwhex = AreaCenter(game.Data.UnitObj(hq).AIDefend)
                If bwhex.onmap = True And fwhex.onmap = True Then

                    ' Predicts from bwhex with fwhex as the target. The walk then follows
                    ' TempCameFrom back from fwhex and marks each hex with 0 until it reaches
                    ' bwhex or an off-map link, so bwhex itself is never marked.
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), bwhex.x, bwhex.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, fwhex.x, fwhex.y, 0, 0, 9999, -1, 0)

                    keephex = fwhex
                    centerhex = fwhex
                    AdvanceAxisMatrix(keephex.x, keephex.y) = 0
                    keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                    Do While keephex.onmap = True And Not (keephex.x = bwhex.x And keephex.y = bwhex.y)

                        AdvanceAxisMatrix(keephex.x, keephex.y) = 0
                        keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)

                    Loop
                End If
            End If

            ' Second leg, from defend to attack. Each leg overwrites bwhex and fwhex, so
            ' afterwards they hold the last leg whose areas were both set.
            If game.Data.UnitObj(hq).AIDefend > -1 And game.Data.UnitObj(hq).AIAttack > -1 Then
                bwhex = AreaCenter(game.Data.UnitObj(hq).AIDefend)
                fwhex = AreaCenter(game.Data.UnitObj(hq).AIAttack)
                If bwhex.onmap = True And fwhex.onmap = True Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), bwhex.x, bwhex.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, fwhex.x, fwhex.y, 0, 0, 9999, -1, 0)

                    keephex = fwhex

                    centerhex = fwhex
                    AdvanceAxisMatrix(keephex.x, keephex.y) = 0
                    keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                    Do While keephex.onmap = True And Not (keephex.x = bwhex.x And keephex.y = bwhex.y)
                        AdvanceAxisMatrix(keephex.x, keephex.y) = 0
                        keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                    Loop
                End If
            End If
            If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 Then
                ' The follow-up leg is drawn only when the attack area's centre hex has a regime,
                ' meaning Regime is not -1.
                If game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(hq).AIAttack).x, AreaCenter(game.Data.UnitObj(hq).AIAttack).y).Regime <> -1 Then
                    bwhex = AreaCenter(game.Data.UnitObj(hq).AIAttack)
                    fwhex = AreaCenter(game.Data.UnitObj(hq).AIFollowup)
                    If bwhex.onmap = True And fwhex.onmap = True Then
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), bwhex.x, bwhex.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, fwhex.x, fwhex.y, 0, 0, 9999, -1, 0)

                        keephex = fwhex
                        centerhex = fwhex
                        AdvanceAxisMatrix(keephex.x, keephex.y) = 0
                        keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                        Do While keephex.onmap = True And Not (keephex.x = bwhex.x And keephex.y = bwhex.y)
                            AdvanceAxisMatrix(keephex.x, keephex.y) = 0
                            keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                        Loop
                    End If
                End If
            End If

            ' First pass only measures length. It predicts from fwhex toward bwhex, walks from
            ' bwhex and adds one to turn per hex; the 0 it writes is what the reset already holds.
            ' bwhex is counted and fwhex is not.
            If bwhex.x > -1 And fwhex.x > -1 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), fwhex.x, fwhex.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, bwhex.x, bwhex.y, 0, 0, 9999, -1, 0)

                keephex = bwhex
                FullAdvanceMatrix(keephex.x, keephex.y) = 0
                turn += 1
                keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                Do While keephex.onmap = True And Not (keephex.x = fwhex.x And keephex.y = fwhex.y)
                    FullAdvanceMatrix(keephex.x, keephex.y) = 0
                    turn += 1
                    keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                Loop

                ' When a follow-up leg exists, the count is extended by a path from bwhex to the
                ' defend area centre. If AIDefend is unset, the centre of area CorpsLoc(OpGroup)
                ' is used instead.
                If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 Then
                    If game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(hq).AIAttack).x, AreaCenter(game.Data.UnitObj(hq).AIAttack).y).Regime <> -1 Then
                        keephex.x = -1
                        If game.Data.UnitObj(hq).AIDefend > -1 Then
                            keephex = AreaCenter(game.Data.UnitObj(hq).AIDefend)
                        Else
                            If CorpsLoc(OpGroup) > -1 Then keephex = AreaCenter(CorpsLoc(OpGroup))
                        End If
                        If keephex.x > -1 Then
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), bwhex.x, bwhex.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, keephex.x, keephex.y, 0, 0, 9999, -1, 0)

                            FullAdvanceMatrix(keephex.x, keephex.y) = 0
                            turn += 1
                            keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                            Do While keephex.onmap = True And Not (keephex.x = bwhex.x And keephex.y = bwhex.y)
                                FullAdvanceMatrix(keephex.x, keephex.y) = 0
                                turn += 1
                                keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                            Loop
                        End If
                    End If
                End If


            End If
            ' Second pass writes the values. turn gets 3 added, then hexes from fwhex back toward
            ' bwhex receive turn, turn-1 and so on, so the forward end scores highest. If both
            ' passes find paths of equal length, a count of 5 gives 8 at fwhex down to 4, and turn
            ' ends at 3.
            If bwhex.x > -1 And fwhex.x > -1 Then

                turn += 3
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), bwhex.x, bwhex.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, fwhex.x, fwhex.y, 0, 0, 9999, -1, 0)

                keephex = fwhex

                FullAdvanceMatrix(keephex.x, keephex.y) = turn
                turn -= 1
                keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                Do While keephex.onmap = True And Not (keephex.x = bwhex.x And keephex.y = bwhex.y)
                    FullAdvanceMatrix(keephex.x, keephex.y) = turn
                    turn -= 1
                    keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                Loop
                ' The extension carries the falling sequence on from bwhex back toward the defend
                ' or corps hex, stopping before that hex, so its values lie below the main path's.
                If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 Then
                    keephex.x = -1
                    If game.Data.UnitObj(hq).AIDefend > -1 Then
                        keephex = AreaCenter(game.Data.UnitObj(hq).AIDefend)
                    Else
                        If CorpsLoc(OpGroup) > -1 Then keephex = AreaCenter(CorpsLoc(OpGroup))
                    End If
                    If keephex.x > -1 Then
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3)), keephex.x, keephex.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, bwhex.x, bwhex.y, 0, 0, 9999, -1, 0)

                        thex = keephex
                        keephex = bwhex
                        FullAdvanceMatrix(keephex.x, keephex.y) = turn
                        turn -= 1
                        keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                        Do While keephex.onmap = True And Not (thex.x = keephex.x And thex.y = keephex.y)
                            FullAdvanceMatrix(keephex.x, keephex.y) = turn
                            turn -= 1
                            keephex = game.EditObj.TempCameFrom(0).Value(keephex.x, keephex.y)
                        Loop
                    End If
                End If
            End If


            ' Spreads FullAdvanceMatrix outward. Each unvisited positive hex gives every on-map,
            ' unvisited neighbour at or below 0 the value CInt(own*0.75), and the scan repeats
            ' until a full pass changes nothing.
            advcounter = 1
            Dim advancematrix(,) As Integer
            advancematrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
            Do While advcounter = 1
                advcounter = 0
                For x As Integer = 0 To game.Data.MapObj(0).MapWidth
                    For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                        If advancematrix(x, y) = 0 Then
                            If FullAdvanceMatrix(x, y) > 0 Then
                                For n As Integer = 1 To 6
                                    keephex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, n)
                                    If keephex.onmap = True Then
                                        If advancematrix(keephex.x, keephex.y) = 0 And FullAdvanceMatrix(keephex.x, keephex.y) <= 0 Then
                                            ' A neighbour is filled only while it is at or below
                                            ' 0, so the first value written stays even if a higher
                                            ' one arrives later. CInt rounds halves to even: 8
                                            ' gives 6, then 4 (from 4.5), 3, 2, and 2 again
                                            ' because CInt(1.5) is 2. The spread therefore levels
                                            ' off at 2 instead of falling to 0.
                                            If CInt(FullAdvanceMatrix(x, y) * 0.75) > FullAdvanceMatrix(keephex.x, keephex.y) Then
                                                FullAdvanceMatrix(keephex.x, keephex.y) = CInt(FullAdvanceMatrix(x, y) * 0.75)
                                                advcounter = 1
                                            End If
                                        End If
                                    End If
                                Next
                                ' Marking the hex visited stops it being expanded again. A hex
                                ' filled during this pass is expanded later in the same pass if it
                                ' comes after this one in scan order, otherwise in the next pass.
                                advancematrix(x, y) = 1
                            End If
                        End If
                    Next
                Next
            Loop
            ' Path hexes with SupplyMatrixReal below RuleVar(53) become seeds with ptemp 1 and
            ' keep their 0. The others are dropped from the axis (-1) but stay in ptemp2, which
            ' marks every path hex.
            For x As Integer = 0 To game.Data.MapObj(0).MapWidth
                For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                    ptemp(x, y) = 0
                    If AdvanceAxisMatrix(x, y) > -1 Then
                        If SupplyMatrixReal(x, y) < game.Data.RuleVar(53) Then
                            ptemp(x, y) = 1
                            ptemp2(x, y) = 1
                        Else
                            AdvanceAxisMatrix(x, y) = -1
                            ptemp2(x, y) = 1
                        End If
                    End If
                Next
            Next
            Dim advchange As Integer
            adv = 0
            ' Grows out from the seeds through ptemp2 hexes, one ring per round. A hex labelled
            ' adv gives its unlabelled path neighbours adv+1 and records adv in its own
            ' AdvanceAxisMatrix cell. The loop stops after a round with no change, or once adv
            ' reaches 4.
            Do
                advchange = 0
                adv += 1
                For ix = 0 To game.Data.MapObj(0).MapWidth
                    For iy = 0 To game.Data.MapObj(0).MapHeight
                        If ptemp(ix, iy) = adv Then
                            For x = 1 To 6
                                keephex = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, x)
                                If keephex.onmap = True And ptemp(keephex.x, keephex.y) = 0 And ptemp2(keephex.x, keephex.y) = 1 Then
                                    ptemp(keephex.x, keephex.y) = adv + 1
                                    ' Example: seed A is next to unsupplied path hex B, and B is
                                    ' next to C. Round 1 sets B to 2 and A's axis value to 1, and
                                    ' round 2 sets C to 3 and B's axis value to 2. C has no
                                    ' unlabelled neighbour, so it stays -1, and a seed with no
                                    ' such neighbour keeps its 0.
                                    AdvanceAxisMatrix(ix, iy) = adv
                                    advchange = 1
                                End If
                            Next x
                        End If
                    Next
                Next
            Loop While advchange = 1 And adv < 4
        End If
    End Sub

End Class
