' Scores a candidate AI move plan for the regime whose turn it is by adding and subtracting points
' for hexes the planned paths take or expose, HQ and TempCategory 3 units near strong enemy stacks
' or in ports, move markers, entrenchment, stacking and planned attacks.
' GetScoreForHexOccupationAndHQ2 clears the shared HexOccupyMatrix, ptemp, ptemp2 and TempOwner
' grids. It then has getscoreforhexoccupation_setmove fill them by walking MoveMatrixCameFrom
' paths, and passes the running pts through the _hq, _enemydistance and _movemarkers scorers in
' turn. The marker scorer reads HexOccupyMatrix, so setmove must run before it. GetScoreForAttacks
' clears and then sets the units' TempAttacked flags, and GetScoreForEntrench reads those flags
' when it picks an entrenchment prediction.
Option Strict Off
Option Explicit On
Imports System
Partial Public Class NewAIClass

    ''' <summary>
    ''' Walks each planned path backward with MoveMatrixCameFrom, from the unit's destination toward
    ''' its current X,Y. It marks non-own path hexes and lightly defended non-own neighbours in
    ''' HexOccupyMatrix and TempOwner. If the path crosses a non-own hex holding units, only the
    ''' hexes between that hex and the start are marked.
    ''' </summary>
    Public Sub getscoreforhexoccupation_setmove()
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim dd As Integer
        Dim ttr As Integer
        Dim tgo As sCoordinate
        Dim bCoor As Coordinate
        Dim cCoor As Coordinate
        Dim FinCoor As Coordinate
        Dim LastCoor As Coordinate
        Dim u As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim fx As Integer
        Dim fy As Integer

        ' Planned moves are indexed from 1 to MoveMatrixCounter; MoveMatrixUnit maps each index to
        ' a unit number.
        For dd = 1 To MoveMatrixCounter
            ttr = dd
            If ttr > -1 Then
                u = MoveMatrixUnit(ttr)
                tx = game.Data.UnitObj(u).X
                ty = game.Data.UnitObj(u).Y
                fx = game.Data.UnitObj(u).TempX
                fy = game.Data.UnitObj(u).TempY
                ' A TempX of -1 means the unit has no planned destination, so its present hex is
                ' used as the path end.
                If fx = -1 Then
                    fx = game.Data.UnitObj(u).X
                    fy = game.Data.UnitObj(u).Y
                    If fx = -1 Then
                        ' A unit with neither a destination nor a map position cannot be traced,
                        ' and End stops the whole program after the message.
                        MsgBox("-1 in getscorehexoccup_setmove")
                        End
                    End If
                End If
                ' Units with TempCategory 3 are left out of occupation marking;
                ' getscoreforhexoccupation_enemydistance scores them with HQs instead.
                If game.Data.UnitObj(u).TempCategory <> 3 Then
                    LastCoor.onmap = False
                    ' First walk: it only locates the blocking hex and marks nothing. The loop
                    ' stops when a step lands off the map, when the next step would, or when it
                    ' reaches the start hex, so the start hex itself is never examined.
                    Do
                        FinCoor = New Coordinate
                        ' LastCoor is cleared once before this walk, so it ends on the non-own
                        ' occupied hex nearest the start.
                        If GetRegime(game.Data.MapObj(0).HexObj(fx, fy).Regime) <> GetGameDataTurn() Then
                            If game.Data.MapObj(0).HexObj(fx, fy).UnitCounter > -1 Then
                                LastCoor.x = fx
                                LastCoor.y = fy
                                LastCoor.onmap = True
                            End If
                        End If
                        ' MoveMatrixCameFrom returns an sCoordinate, so its fields are copied into
                        ' the Coordinate the loop condition tests.
                        tgo = MoveMatrixCameFrom(ttr, fx, fy)
                        FinCoor.x = tgo.x
                        FinCoor.y = tgo.y
                        FinCoor.onmap = tgo.onmap
                        fx = FinCoor.x
                        fy = FinCoor.y

                    Loop Until FinCoor.onmap = False Or MoveMatrixCameFrom(ttr, fx, fy).onmap = False Or (tx = fx And ty = fy)
                    ' Restart from the same destination for the second, marking walk.
                    fx = game.Data.UnitObj(u).TempX
                    fy = game.Data.UnitObj(u).TempY
                    If fx = -1 Then
                        fx = game.Data.UnitObj(u).X
                        fy = game.Data.UnitObj(u).Y
                        If fx = -1 Then
                            MsgBox("-1 in getscorehexoccup_setmove 2")
                            End
                        End If
                    End If
                    Do
                        ' While LastCoor is still on the map, the walk is between the destination
                        ' and the blocking hex and scores nothing. Reaching LastCoor clears the
                        ' flag, and only hexes beyond it toward the start are marked. With no
                        ' blocking hex, every examined hex is marked.
                        If LastCoor.onmap = False Then
                            If GetRegime(game.Data.MapObj(0).HexObj(fx, fy).Regime) <> GetGameDataTurn() Then
                                HexOccupyMatrix(fx, fy) += 1
                                TempOwner(fx, fy) = GetGameDataTurn()
                            End If
                            ' Each examined path hex also checks its six neighbours, whether or
                            ' not the path hex itself is own territory.
                            For b = 1 To 6
                                bCoor = game.HandyFunctionsObj.HexNeighbour(fx, fy, 0, b)
                                If bCoor.onmap Then
                                    If GetRegime(game.Data.MapObj(0).HexObj(bCoor.x, bCoor.y).Regime) <> GetGameDataTurn() Then
                                        ' A neighbour's threat is its own defending power plus
                                        ' that of each of its non-own neighbours, so an empty
                                        ' enemy hex beside a defended one is not claimed.
                                        Dim power As Integer = GetCurrentDefendingPowerPointsOn(bCoor.x, bCoor.y, False, False, False)
                                        For c = 1 To 6
                                            cCoor = game.HandyFunctionsObj.HexNeighbour(bCoor.x, bCoor.y, 0, c)
                                            If cCoor.onmap Then
                                                If GetRegime(game.Data.MapObj(0).HexObj(cCoor.x, cCoor.y).Regime) <> GetGameDataTurn() Then power += GetCurrentDefendingPowerPointsOn(cCoor.x, cCoor.y, False, False, False)
                                            End If
                                        Next c
                                        ' A neighbour is counted as taken only with zero nearby
                                        ' defending power and no location on it (Location of -1 or
                                        ' less). A hex can be counted several times when several
                                        ' paths or path hexes touch it.
                                        If power = 0 And game.Data.MapObj(0).HexObj(bCoor.x, bCoor.y).Location <= -1 Then
                                            HexOccupyMatrix(bCoor.x, bCoor.y) += 1
                                            TempOwner(bCoor.x, bCoor.y) = GetGameDataTurn()
                                        End If
                                    End If
                                End If
                            Next b
                        Else
                            If fx = LastCoor.x And fy = LastCoor.y Then
                                LastCoor.onmap = False
                            End If
                        End If
                        tgo = MoveMatrixCameFrom(ttr, fx, fy)
                        FinCoor.x = tgo.x
                        FinCoor.y = tgo.y
                        FinCoor.onmap = tgo.onmap
                        fx = FinCoor.x
                        fy = FinCoor.y

                    Loop Until FinCoor.onmap = False Or MoveMatrixCameFrom(ttr, fx, fy).onmap = False Or (tx = fx And ty = fy)
                End If
            End If
        Next dd

    End Sub

    ''' <summary>
    ''' Penalises each HQ or TempCategory 3 unit whose destination lies near a significant enemy
    ''' stack, then adds a flat penalty when that destination is a port. Returns pts reduced by
    ''' these penalties.
    ''' </summary>
    Public Function getscoreforhexoccupation_enemydistance(ByVal pts As Integer, ByVal makelog As Boolean) As Integer
        Dim eapp As Integer = GetAverageEnemyUnitPowerPointsAbsolute()

        Dim u As Integer
        Dim bCoor As Coordinate
        Dim dd As Integer
        Dim c As Integer
        Dim dist As Integer
        Dim mindist As Integer
        Dim range As Integer
        Dim x1 As Integer
        Dim y1 As Integer
        Dim Enemy As Integer
        Dim tCoor As Coordinate
        Dim FinalCoor As Coordinate
        Dim ImCoor As Coordinate
        Dim xx As Integer
        Dim yy As Integer
        Dim power As Integer

        Dim selgroup As Integer
        Dim weight As Integer

        For dd = 1 To MoveMatrixCounter
            u = MoveMatrixUnit(dd)
            If game.Data.UnitObj(u).IsHQ = True Or game.Data.UnitObj(u).TempCategory = 3 Then
                ' Destination falls back to the current hex when no planned move exists (TempX =
                ' -1).
                xx = game.Data.UnitObj(u).TempX
                yy = game.Data.UnitObj(u).TempY
                If xx = -1 Then
                    xx = game.Data.UnitObj(u).X
                    yy = game.Data.UnitObj(u).Y
                End If
                mindist = 0
                dist = 0
                Enemy = 0
                ' Search radius: groups with GroupType above 5 use ROLEARMOUR. Other grouped
                ' TempCategory 3 units use 6, or RuleVar(361) when positive. Everything else,
                ' including units with no AIGroup, uses 4, or RuleVar(362) when positive.
                If game.Data.UnitObj(u).AIGroup > -1 Then
                    If GroupType(game.Data.UnitObj(u).AIGroup) > 5 Then
                        range = ROLEARMOUR
                    Else
                        If game.Data.UnitObj(u).TempCategory = 3 Then
                            range = 6
                            If game.Data.RuleVar(361) > 0 Then range = game.Data.RuleVar(361)
                        Else
                            range = 4
                            If game.Data.RuleVar(362) > 0 Then range = game.Data.RuleVar(362)
                        End If
                    End If
                Else
                    range = 4
                    If game.Data.RuleVar(362) > 0 Then range = game.Data.RuleVar(362)
                End If
                ' 99 stands for no enemy found; the later mindist <= range test then fails for any
                ' normal radius.
                mindist = 99
                ' Scans a square box of side 2*range+1 around the destination, skipping
                ' coordinates outside 0..MapWidth and 0..MapHeight. Corner hexes can lie farther
                ' than range, and the mindist <= range test later drops them.
                For x1 = xx - range To xx + range
                    For y1 = yy - range To yy + range
                        If x1 > -1 And y1 > -1 And x1 <= game.Data.MapObj(0).MapWidth And y1 <= game.Data.MapObj(0).MapHeight Then
                            If GetRegime(game.Data.MapObj(0).HexObj(x1, y1).Regime) <> GetGameDataTurn() Then
                                If game.Data.MapObj(0).HexObj(x1, y1).UnitCounter > -1 Then

                                    ' Enemy is recomputed per hex. A unit stronger than a tenth of
                                    ' the average enemy unit power counts only if its
                                    ' SupplyConsume exceeds STRATEGY_MINIMUMEPATURN. A strong unit
                                    ' that fails that test resets Enemy to 0, but later units on
                                    ' the same hex can still set it.
                                    Enemy = 0
                                    For c = 0 To game.Data.MapObj(0).HexObj(x1, y1).UnitCounter
                                        If GetUnitPower(game.Data.MapObj(0).HexObj(x1, y1).UnitList(c), False, -1, -1, -1, -1, False, 10, False, False, False) > eapp / 10 Then
                                            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(x1, y1).UnitList(c)).SupplyConsume > STRATEGY_MINIMUMEPATURN Then
                                                Enemy = 1
                                                Exit For
                                            Else
                                                Enemy = 0
                                            End If
                                        Else
                                            ' For GroupType above 5, even a unit under the power
                                            ' threshold makes the hex count as enemy.
                                            If game.Data.UnitObj(u).AIGroup > -1 Then
                                                If GroupType(game.Data.UnitObj(u).AIGroup) > 5 Then
                                                    Enemy = 1
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next

                                    If Enemy = 1 Then
                                        ' Only the nearest qualifying hex matters, measured with
                                        ' HandyFunctionsObj.Distance from the destination.
                                        dist = game.HandyFunctionsObj.Distance(xx, yy, 0, x1, y1, 0, 9999)
                                        If dist < mindist Then mindist = dist
                                    End If
                                End If
                            End If
                        End If
                    Next y1
                Next x1
                ' Penalty is (range + 1 - mindist) * weight, so closer enemies cost more. For
                ' example, range 4, mindist 2 and weight 400 give 3 * 400 = 1200. Weight is 600
                ' for GroupType above 5 and 400 otherwise, and RuleVar(363) replaces either when
                ' positive. Units without an AIGroup take no distance penalty.
                If mindist <= range Then
                    If game.Data.UnitObj(u).AIGroup > -1 Then
                        If GroupType(game.Data.UnitObj(u).AIGroup) > 5 Then
                            weight = 600
                            If game.Data.RuleVar(363) > 0 Then weight = game.Data.RuleVar(363)
                            If mindist <= range Then
                                pts -= (range + 1 - mindist) * weight
                                If makelog = True Then AddLog("HQ Distance to Enemy penalty. dist= " & Str(mindist) & " , penalty = " & Str((range + 1 - mindist) * weight))
                            End If
                        Else
                            weight = 400
                            If game.Data.RuleVar(363) > 0 Then weight = game.Data.RuleVar(363)
                            If mindist <= range Then
                                pts -= (range + 1 - mindist) * weight
                                If makelog = True Then AddLog("HQ/Air Distance to Enemy penalty. dist= " & Str(mindist) & " , penalty = " & Str((range + 1 - mindist) * weight))
                            End If
                        End If
                    End If
                End If
                ' The port penalty, 100 or RuleVar(364) when positive, applies to every HQ or
                ' TempCategory 3 unit, grouped or not.
                If game.HandyFunctionsObj.IsHexPort(xx, yy, 0) Then
                    If makelog = True Then AddLog("HQ or Air unit in port hex. ")
                    weight = 100
                    If game.Data.RuleVar(364) > 0 Then weight = game.Data.RuleVar(364)
                    pts -= weight


                End If
            End If

        Next dd

        Return pts
    End Function

    ''' <summary>
    ''' Adds points for move markers according to the AIAttackStyle of the OpGroup HQ. Style 1
    ''' scores Weight 3 markers reached exactly by a unit's destination. Every other style scores
    ''' Weight 2 markers on non-own hexes that setmove marked in HexOccupyMatrix.
    ''' </summary>
    Public Function getscoreforhexoccupation_movemarkers(ByVal pts As Integer, ByVal makelog As Boolean) As Integer
        Dim selgroup As Integer = GetGroupHQ(OpGroup)
        Dim w As Integer
        Dim x As Integer
        Dim c As Integer
        Dim FinalCoor As Coordinate
        Dim weight As Integer
        Dim tunit As Integer

        ' This branch depends on HexOccupyMatrix having been filled by
        ' getscoreforhexoccupation_setmove for the current plan.
        If game.Data.UnitObj(selgroup).AIAttackStyle <> 1 Then
            For x = 0 To MarkerList.Counter
                If MarkerList.Weight(x) = 2 Then
                    FinalCoor.x = MarkerList.Data1(x)
                    FinalCoor.y = MarkerList.Data2(x)
                    If GetRegime(game.Data.MapObj(0).HexObj(FinalCoor.x, FinalCoor.y).Regime) <> GetGameDataTurn() Then
                        If HexOccupyMatrix(FinalCoor.x, FinalCoor.y) > 0 Then
                            ' Marker value is the square root of Data5, stored in an Integer. For
                            ' example, Data5 = 400 gives 20.
                            weight = Math.Sqrt(MarkerList.Data5(x))

                            'increse weight if close to VP hex
                            If game.Data.RuleVar(266) > 0 Then
                                ' When RuleVar(266) is positive and the regime's VP plus this
                                ' hex's VP would exceed it, the value becomes (weight + 200) *
                                ' ROLEARMOUR. For example, 20 becomes 220 * ROLEARMOUR.
                                If game.HandyFunctionsObj.GetRegimeVP(GetGameDataTurn()) + game.Data.MapObj(0).HexObj(FinalCoor.x, FinalCoor.y).VP > game.Data.RuleVar(266) Then
                                    weight += 200
                                    weight = weight * ROLEARMOUR
                                End If
                            End If

                            ' RuleVar(359), when positive, scales the marker value as a
                            ' percentage. The log line shows the raw Data5 rather than the added
                            ' weight.
                            If game.Data.RuleVar(359) > 0 Then
                                weight = weight * game.Data.RuleVar(359) / 100
                            End If

                            pts += weight
                            If makelog = True Then
                                AddLog("(" & Str(FinalCoor.x) & "," & Str(FinalCoor.y) & ") = " & Str(MarkerList.Data5(x)) & " pts")
                            End If

                        End If
                    End If
                End If
            Next x
        End If


        ' ptemp is cleared here so it can serve as a once-per-hex flag for the style 1 marker pass
        ' below.
        For w = 0 To game.Data.MapObj(0).MapWidth
            For x = 0 To game.Data.MapHeight
                ptemp(w, x) = 0
            Next x
        Next w

        If game.Data.UnitObj(selgroup).AIAttackStyle = 1 Then
            For x = 0 To MarkerList.Counter
                If MarkerList.Weight(x) = 3 Then

                    FinalCoor.x = MarkerList.Data1(x)
                    FinalCoor.y = MarkerList.Data2(x)

                    ' Several Weight 3 markers on one hex score at most once, because the hex is
                    ' flagged in ptemp after the first score. A hex that no unit reaches stays
                    ' unflagged and is checked again for later markers.
                    If ptemp(FinalCoor.x, FinalCoor.y) = 0 Then
                        For c = 1 To MoveMatrixCounter
                            tunit = MoveMatrixUnit(c)
                            If ptemp(FinalCoor.x, FinalCoor.y) = 0 Then
                                ' Only an exact match between a unit's TempX/TempY and the marker
                                ' hex counts; passing through it does not. The square root of
                                ' Data5 is scaled by RuleVar(360) percent when that is positive.
                                If game.Data.UnitObj(tunit).TempX = FinalCoor.x And game.Data.UnitObj(tunit).TempY = FinalCoor.y Then
                                    weight = Math.Sqrt(MarkerList.Data5(x))
                                    If game.Data.RuleVar(360) > 0 Then
                                        weight = weight * game.Data.RuleVar(360) / 100
                                    End If

                                    pts += weight
                                    ptemp(FinalCoor.x, FinalCoor.y) = 1
                                    If makelog = True Then
                                        AddLog("(" & Str(FinalCoor.x) & "," & Str(FinalCoor.y) & ") = " & Str(MarkerList.Data5(x)) & " SQRT")
                                    End If
                                End If
                            End If
                        Next c
                    End If
                End If
            Next x

        End If
        Return pts
    End Function

    ''' <summary>
    ''' Builds the hex occupation score for the current plan. It sizes and clears the shared grids,
    ''' lets setmove mark occupied hexes, then adds the HQ, enemy-distance and move-marker scores in
    ''' sequence, each taking and returning the running pts.
    ''' </summary>
    Public Function GetScoreForHexOccupationAndHQ2(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim pts As Integer
        Dim w As Integer
        Dim u As Integer
        Dim x As Integer
        Dim y As Integer
        Dim dist As Integer
        Dim selgroup As Integer
        Dim tp As Single
        Dim dd As Integer
        Dim a As Integer

        Dim bCoor As Coordinate
        Dim cCoor As Coordinate


        ' HexOccupyMatrix is reallocated only when either bound is smaller than the map. ReDim
        ' drops old contents, which is harmless because the loop below zeroes the grid anyway.
        If HexOccupyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ElseIf HexOccupyMatrix.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If

        pts = 0
        selgroup = GetGroupHQ(OpGroup)

        'reset occupymatrix
        For x = 0 To game.Data.MapObj(0).MapWidth
            ' Each pass starts from zero occupation and from the real hex owners in TempOwner,
            ' which setmove then overwrites for hexes the plan takes.
            For y = 0 To game.Data.MapObj(0).MapHeight
                HexOccupyMatrix(x, y) = 0
                ptemp(x, y) = 0
                ptemp2(x, y) = 0
                TempOwner(x, y) = game.Data.MapObj(0).HexObj(x, y).Regime
            Next y
        Next x

        'calculate MoveMatrix
        getscoreforhexoccupation_setmove()

        a = -1
        For dd = 1 To MoveMatrixCounter
            If game.Data.UnitObj(u).IsHQ = True And game.Data.UnitObj(u).AIGroup > -1 Then
                a = u
            End If
        Next


        'give points to unit occupying an neighbouring hex
        pts = getscoreforhexoccupation_hq(pts, makelog)
        ' The enemy-distance penalty is applied to the pts already containing the HQ score.
        pts = getscoreforhexoccupation_enemydistance(pts, makelog)
        ' Marker scoring runs last and reads the HexOccupyMatrix produced by the setmove call
        ' above.
        pts = getscoreforhexoccupation_movemarkers(pts, makelog)

        Return pts
    End Function

    ''' <summary>
    ''' Scores entrenchment for TempCategory 1 units and subtracts a stacking penalty for every
    ''' planned unit. It uses ptemp2 to give diminishing returns when several units entrench on one
    ''' hex. It also clears HexOccupyMatrix, ptemp and ptemp2.
    ''' </summary>
    Public Function GetScoreForEntrench(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim pts As Integer
        Dim w As Integer
        Dim x As Integer
        Dim u As Integer
        Dim y As Integer
        Dim selgroup As Integer
        Dim tp As Single
        Dim bCoor2 As Coordinate
        Dim cCoor2 As Coordinate
        Dim c As Integer
        Dim ttr As Integer

        Dim tx As Integer
        Dim ty As Integer
        Dim ttx As Integer
        Dim tty As Integer
        Dim mpp As Integer
        Dim bonus As Integer
        ' The matrix is reallocated when either dimension is too small for the map.
        If HexOccupyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Or HexOccupyMatrix.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ' ptemp2 accumulates the entrenchment bonus already granted per destination hex, so it
        ' must start at zero on every call.
        For w = 0 To game.Data.MapObj(0).MapWidth
            For x = 0 To game.Data.MapObj(0).MapHeight
                HexOccupyMatrix(w, x) = 0
                ptemp(w, x) = 0
                ptemp2(w, x) = 0
            Next x
        Next w

        selgroup = GetGroupHQ(OpGroup)

        pts = 0
        mpp = GetAverageEnemyUnitPowerPointsAbsolute()

        For w = 1 To MoveMatrixCounter
            ttr = w
            If ttr > -1 Then
                u = MoveMatrixUnit(ttr)
                ttx = game.Data.UnitObj(u).TempX
                tty = game.Data.UnitObj(u).TempY
                If ttx = -1 Then
                    ttx = game.Data.UnitObj(u).X
                    tty = game.Data.UnitObj(u).Y
                End If

                ' A unit that stays put and was not flagged TempAttacked by GetScoreForAttacks
                ' uses the prediction with the True argument. A unit that moves or is attacked
                ' uses the False one.
                If game.Data.UnitObj(u).TempCategory = 1 Then
                    tx = game.Data.UnitObj(u).X
                    ty = game.Data.UnitObj(u).Y

                    If tx = ttx And ty = tty Then
                        bonus = game.HandyFunctionsObj.GetAverageEntrenchPredict(u, True)

                        If game.Data.UnitObj(u).TempAttacked Then
                            bonus = game.HandyFunctionsObj.GetAverageEntrenchPredict(u, False)
                        End If

                    Else
                        bonus = game.HandyFunctionsObj.GetAverageEntrenchPredict(u, False)
                    End If


                    ' Bonus is scaled as bonus/100 times the destination's Tscore times the unit's
                    ' power relative to the average unit power. The step is skipped when that
                    ' average is 0, avoiding a division by zero.
                    If GetAverageUnitPowerPointsAbsolute() > 0 Then
                        bonus = CInt(bonus / 100 * GetTscore(ttx, tty, -1, False, False) * (CDbl(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)) / CDbl(GetAverageUnitPowerPointsAbsolute())))
                    End If


                    ' Entrenchment counts only on hexes whose tArea value is 2 or 6; all others
                    ' get no bonus.
                    If tArea(ttx, tty) = 2 Or tArea(ttx, tty) = 6 Then

                    Else

                        bonus = 0
                    End If

                    ' Diminishing returns above 200 per hex. With ptemp2 = 150 and bonus = 150,
                    ' dif = 50 and the other 100 becomes sqrt(100^1.5) = about 32, giving 82. Once
                    ' ptemp2 is already 200 or more, the bonus becomes bonus^0.75, for example 256
                    ' becomes 64.
                    If ptemp2(ttx, tty) + bonus > 200 Then
                        If ptemp2(ttx, tty) < 200 Then
                            Dim dif As Integer = 200 - ptemp2(ttx, tty)
                            bonus = dif + CInt(Math.Sqrt((bonus - dif) ^ 1.5))
                        Else
                            bonus = CInt(Math.Sqrt(bonus) ^ 1.5)
                        End If
                    End If

                    ' ptemp2 records the bonus before the style and encirclement multipliers
                    ' below.
                    ptemp2(ttx, tty) += bonus

                    ' Hard cap: the part of the hex total above 900 is removed from this unit's
                    ' bonus, never going below 0.
                    If ptemp2(ttx, tty) > 900 Then
                        bonus -= (ptemp2(ttx, tty) - 900)
                        If bonus < 0 Then bonus = 0
                    End If

                    ' With attack style 3 the bonus is cut to RuleVar(377) percent, or 3.3% by
                    ' default. It is dropped entirely unless CounterAttackPossible reports at
                    ' least 1 for the hex. Other styles keep RuleVar(378) percent, or half.
                    If game.Data.UnitObj(selgroup).AIAttackStyle = 3 Then
                        If game.Data.RuleVar(377) > 0 Then
                            bonus = CInt(bonus * game.Data.RuleVar(377) / 100)
                        Else
                            bonus = CInt(bonus * 0.033)
                        End If

                        If CounterAttackPossible(ttx, tty) < 1 Then
                            bonus = 0
                        End If

                    Else
                        If game.Data.RuleVar(378) > 0 Then
                            bonus = CInt(bonus * game.Data.RuleVar(378) / 100)

                        Else
                            bonus = CInt(bonus * 0.5)
                        End If

                    End If

                    ' TempEncircled 1 keeps an eighth of the bonus; 2 removes it.
                    If game.Data.UnitObj(u).TempEncircled = 1 Then
                        bonus = CInt(bonus / 8)
                    End If

                    If game.Data.UnitObj(u).TempEncircled = 2 Then
                        bonus = 0
                    End If

                    If makelog = True Then
                        AddLog("<" & game.Data.UnitObj(u).Name & "> get " & Str(bonus) & " for entrenchment")

                    End If

                    pts += bonus

                End If
                ' Stacking penalty for every planned unit, not just TempCategory 1. The prognosed
                ' stack points on the destination above RuleVar(30) are scaled by this unit's
                ' power share. They are subtracted only when TempX/TempY equal FinalX/FinalY. Each
                ' such unit on an overstacked hex pays its own share.
                Dim lead As Integer = game.HandyFunctionsObj.GetHexStackPtsPrognosed(ttx, tty, game.Data.Turn)
                If lead > game.Data.RuleVar(30) Then
                    bonus = CInt(lead - game.Data.RuleVar(30))
                    If GetAverageUnitPowerPointsAbsolute() > 0 Then bonus = CInt(bonus * (CDbl(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)) / CDbl(GetAverageUnitPowerPointsAbsolute())))
                    If bonus > 0 Then

                        If game.Data.UnitObj(u).TempX = game.Data.UnitObj(u).FinalX And game.Data.UnitObj(u).TempY = game.Data.UnitObj(u).FinalY Then
                            If makelog = True Then
                                AddLog("PENALTY <" & game.Data.UnitObj(u).Name & "> get " & Str(CInt(bonus / 10)) & " for stacking")
                            End If
                            ' RuleVar(379), when positive, scales the penalty as a percentage. The
                            ' log line shows a tenth of the unscaled amount.
                            If game.Data.RuleVar(379) > 0 Then
                                bonus = CInt(bonus * game.Data.RuleVar(379) / 100)
                            End If

                            pts -= bonus
                        End If
                    End If

                End If
            End If
        Next w


        Return pts
    End Function


    ''' <summary>
    ''' Sums scores for air, artillery and ground attack markers. It first clears TempArtDam and
    ''' TempAttacked on every unit, so the attack scorers and the containment branch rebuild those
    ''' flags for this plan.
    ''' </summary>
    Public Function GetScoreForAttacks(ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer

        Dim w As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim pts As Integer
        Dim ptstemp As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim iz As Integer
        Dim m As Integer
        Dim c As Integer
        Dim ratio As Single
        Dim power As Integer
        Dim weight As Integer
        Dim bCoor As Coordinate

        For w = 0 To game.Data.UnitCounter
            game.Data.UnitObj(w).TempArtDam = 0
            game.Data.UnitObj(w).TempAttacked = False
        Next w

        ' ptemp3 acts as a per-pass visited flag so each target hex is scored once per marker
        ' list; it is cleared before each of the three passes.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(x, y) = 0
            Next y
        Next x


        For z = 0 To AirMarkerList.Counter
            If AirMarkerList.Weight(z) = 1 Then
                bCoor.x = AirMarkerList.Data3(z)
                bCoor.y = AirMarkerList.Data4(z)
                ' Air targets with a negative coordinate are skipped; the artillery pass has no
                ' such check.
                If bCoor.x > -1 And bCoor.y > -1 Then
                    If ptemp3(bCoor.x, bCoor.y) = 0 Then
                        ptemp3(bCoor.x, bCoor.y) = 1
                        ptstemp = GetScoreForAirAttack(bCoor.x, bCoor.y, Prognosis, MakeLog)
                        ' Each air score is scaled by the marker's Data5 as a percentage, for
                        ' example 200 points at Data5 = 50 gives 100.
                        ptstemp = CInt(ptstemp * (AirMarkerList.Data5(z) / 100))
                        If ptstemp > 0 Then
                            If MakeLog = True Then
                                AddLog("After score modifcation air= " & Str(ptstemp))
                            End If
                        End If

                        pts += ptstemp
                    End If
                End If


            End If

        Next z

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(x, y) = 0
            Next y
        Next x
        For z = 0 To ArtMarkerList.Counter
            If ArtMarkerList.Weight(z) = 1 Then
                bCoor.x = ArtMarkerList.Data3(z)
                bCoor.y = ArtMarkerList.Data4(z)
                If ptemp3(bCoor.x, bCoor.y) = 0 Then
                    ptemp3(bCoor.x, bCoor.y) = 1
                    ptstemp = GetScoreForArtAttack(bCoor.x, bCoor.y, Prognosis, MakeLog)
                    ' Artillery scores use the same Data5 percentage scaling as air.
                    ptstemp = CInt(ptstemp * (ArtMarkerList.Data5(z) / 100))
                    If ptstemp > 0 And MakeLog = True Then
                        AddLog("After score modifcation art= " & Str(ptstemp))
                    End If

                    pts += ptstemp

                End If


            End If

        Next z

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(x, y) = 0
            Next y
        Next x

        For z = 0 To MarkerList.Counter

            If MarkerList.Weight(z) = 1 Then
                ' Ground markers need Weight 1 and a positive Data5, which is later used as the
                ' score weight.
                If MarkerList.Data5(z) > 0 Then


                    bCoor.x = MarkerList.Data3(z)
                    bCoor.y = MarkerList.Data4(z)

                    If ptemp3(bCoor.x, bCoor.y) = 0 Then
                        ptemp3(bCoor.x, bCoor.y) = 1
                        ptstemp = GetScoreForAttack(bCoor.x, bCoor.y, Prognosis, MakeLog)
                        ' When a real attack scores nothing but enemy supply on the hex exceeds
                        ' RuleVar(3) and average supply consumption there is above 90, a
                        ' containment score replaces it. Every unit in game.EditObj.TempUnitList
                        ' is then flagged TempAttacked.
                        If ptstemp = 0 And SupplyMatrixEnemyReal(bCoor.x, bCoor.y) > game.Data.RuleVar(3) And GetAverageSupplyConsume(bCoor.x, bCoor.y) > 90 Then
                            ptstemp = GetScoreForContainment(bCoor.x, bCoor.y, MakeLog)
                            For x = 0 To game.EditObj.TempUnitList.counter
                                game.Data.UnitObj(game.EditObj.TempUnitList.unr(x)).TempAttacked = True
                            Next
                        End If

                        If ptstemp > 0 Then

                            weight = MarkerList.Data5(z)
                            ' Weight grows only slowly past 300 (300 + the square root of the
                            ' excess), so Data5 = 400 gives 310. It is floored at 30, and a narrow
                            ' area flagged by AreaIsExtra adds 75.
                            If weight > 300 Then
                                weight = CInt(300 + Math.Sqrt(weight - 300))
                            End If
                            If weight < 30 Then weight = 30

                            If AreaMatrixNarrow(bCoor.x, bCoor.y) > 0 Then
                                If AreaIsExtra(AreaMatrixNarrow(bCoor.x, bCoor.y)) = True Then
                                    weight += 75
                                End If
                            End If

                            ' Final value is score * weight/100 + weight/2. For example, 200
                            ' points at weight 310 give 620 + 155 = 775, so even a small positive
                            ' score earns at least half the weight.
                            ptstemp = CInt(ptstemp * (weight / 100)) + CInt(weight / 2)
                            If ptstemp > 0 And MakeLog = True Then
                                AddLog("After score modifcation norm= " & Str(ptstemp))
                            End If

                            pts += ptstemp

                        End If
                    End If


                End If
            End If
        Next z


        Return pts

    End Function
    ''' <summary>
    ''' Gives a capped score for containing a hex that cannot be attacked profitably. It compares
    ''' prognosed land attack power against current defending power there.
    ''' </summary>
    Public Function GetScoreForContainment(ByVal ix As Integer, ByVal iy As Integer, ByVal makelog As Boolean) As Integer
        Dim power As Integer
        Dim totpower As Integer
        Dim pts As Integer
        Dim selgroup As Integer

        totpower = GetPrognosedLandAttackPowerPointsOn(ix, iy, False, True, True)
        power = GetCurrentDefendingPowerPointsOn(ix, iy, False, True, False)
        selgroup = GetGroupHQ(OpGroup)

        ' Score is min(1, attack/defence) * 50, so it runs from 0 to 50. For example, attack 300
        ' against defence 600 gives 25, and any attack at or above the defence gives 50. If either
        ' power is 0, pts stays 0.
        If totpower > 0 And power > 0 Then
            pts = CInt(Math.Min(1, totpower / power) * 50)
            If makelog = True Then
                AddLog("Containment on Hex <" & Str(ix) & "," & Str(iy) & ">, Att= " & Str(totpower) & ", Def= " & Str(power) & ". Gave points for hypothetical attack = " & Str(pts))
            End If
        End If

        Return pts
    End Function
End Class
