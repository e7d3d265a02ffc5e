' Runs the AI's repeated move-and-attack rounds for the corps under the current operational
' group's HQ, and adds and removes temporary virtual enemy units during those rounds. Each round
' rebuilds the axis, target-score and move matrices, places markers, and may spawn virtual enemies
' near the defended area with AddVirtualUnits. It then finds and executes the best move and
' deletes every virtual unit with removevirtualUnits before the loop test. GetRandomUnit picks the
' real unit that each virtual one copies. Rounds share OpGroup, TempGroupHQ, the marker lists,
' BestMove, MadeMove and MoveAndAttackRound.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass


    ''' <summary>
    ''' MoveAndAttackRound is incremented at the top of each pass and the loop continues while it is
    ''' still at most 4, so up to five rounds run. Round 4 ends with 4 &lt;= 4 and continues; round
    ''' 5 ends with 5 &lt;= 4 and stops. A round repeats only if a move was made or attack markers
    ''' were executed.
    ''' </summary>
    Sub MoveAndAttackCorps()
        MoveAndAttackRound = 0
        Dim again As Boolean
        Dim virtualtroopspresent As Boolean
        Dim tscoreatdefend As Integer
        Dim areaattack As Integer
        Dim temppower As Integer
        Dim loopstep As Integer
        Dim temploop As Integer
        Dim k As Integer
        Dim j As Integer
        ' Grows TempGroupHQ so that OpGroup is a valid index; Preserve keeps the entries already
        ' stored for other groups.
        If OpGroup > TempGroupHQ.GetUpperBound(0) Then
            ReDim Preserve TempGroupHQ(OpGroup)
        End If
        TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)
        ' The operational-HQ and enemy supply matrices are built once per call; inside the loop
        ' only SupplyMatrix can be rebuilt.
        MakeOpHQSupplyMatrix()
        MakeEnemySupplyMatrix()
        Do
            TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)
            ' A group without an HQ (-1) ends the rounds at once, before any virtual units are
            ' added, so nothing is left to remove.
            If TempGroupHQ(OpGroup) = -1 Then
                Exit Do
            End If
            MoveAndAttackRound = MoveAndAttackRound + 1

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 0
            ' The percentage is AIProgressNow / AIProgressMax * 100, so steps 0 to 4 show 0, 25,
            ' 50, 75 and 100 percent.
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & VB.Str(MoveAndAttackRound) & ". " & VB.Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."
            again = False
            MadeMove = False
            AddLog("")
            AddLog("Move And Attack Round #" & VB.Str(MoveAndAttackRound))
            ' SupplyMatrix is rebuilt only when its first dimension is narrower than the map, for
            ' example when it was sized for a smaller map.
            If SupplyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
                MakeSupplyMatrix(False, False)
            End If
            MakeAdvanceAxisMatrix()
            SetTArea()
            MakeTScoreMatrix()

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 1
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & VB.Str(MoveAndAttackRound) & ". " & VB.Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."

            If MoveAndAttackRound = 1 Then
            End If

            MovingIn = False
            ' The defended area must lie between 0 and AreaCount and the attack area must not
            ' exceed AreaCount; otherwise the rounds stop before markers or virtual units are
            ' created.
            If game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend > -1 And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend <= AreaCount And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttack <= AreaCount Then
                ' Move-in to contact happens only in round 1, for attack style 1, when the
                ' defended area's centre hex belongs to the side whose turn it is. Setting
                ' MadeMove then keeps the loop going into at least a second round.
                If MoveAndAttackRound = 1 And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttackStyle = 1 And GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).x, AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).y).Regime) = GetGameDataTurn Then
                    'Move in to contact
                    MakeMoveMatrix(True, False)
                    MadeMove = True
                    MovingIn = True
                Else
                    ' In every other case attack style 1 builds the normal attack move matrix, and
                    ' any other style builds the move-to-meet matrix.
                    If game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttackStyle = 1 Then
                        MakeMoveMatrix(False, True) 'NORMAL ATTACK
                    Else
                        MakeMoveMatrix(False, False) 'MOVE TO MEET
                    End If

                End If
            Else
                Exit Do
            End If

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 2
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & VB.Str(MoveAndAttackRound) & ". " & VB.Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."

            ' DoEvents lets the window repaint so the progress string stays visible during long AI
            ' work.
            System.Windows.Forms.Application.DoEvents()

            ' The four marker lists are recreated each round so that AddMarkers fills empty lists.
            ' BestMove entries later index into these lists.
            MarkerList = New SimpleList
            AirMarkerList = New SimpleList
            ArtMarkerList = New SimpleList
            EngineerMarkerList = New SimpleList
            AddMarkers()

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 3
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & VB.Str(MoveAndAttackRound) & ". " & VB.Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."

            System.Windows.Forms.Application.DoEvents()
            AddLog("Normal Markers")
            ' Counter is the last index, so a list with Counter -1 runs no iterations. The second
            ' hex (Data3, Data4) is evaluated only when Data3 is not -1.
            For k = 0 To MarkerList.Counter
                AddLog("Marker [[" & VB.Str(k) & ") Type=" & VB.Str(MarkerList.Weight(k)) & "," & VB.Str(MarkerList.Data1(k)) & "," & VB.Str(MarkerList.Data2(k)) & "," & VB.Str(MarkerList.Data3(k)) & "," & VB.Str(MarkerList.Data4(k)) & ", score= " & VB.Str(MarkerList.Data5(k)) & " ]] ...  ")
                GetTscore(MarkerList.Data1(k), MarkerList.Data2(k), -1, False, True)
                If MarkerList.Data3(k) > -1 Then
                    GetTscore(MarkerList.Data3(k), MarkerList.Data4(k), -1, False, True)
                End If
            Next k
            For k = 0 To AirMarkerList.Counter
            Next k

            If Meeting = True Or Attacker = False Then
                'MAKE VIRTUAL ENEMY UNITS
                If MoveAndAttackRound <> 1 Or (Not (Meeting = True Or Attacker = False)) Then
                    Dim EnemyArea As Integer
                    If GetGroupHQ(OpGroup) > -1 Then
                        EnemyArea = game.Data.UnitObj(GetGroupHQ(OpGroup)).AIDefend
                        ' Virtual units are added only when the HQ has a defended area and no
                        ' attack target (AIAttack = -1).
                        If EnemyArea > -1 And game.Data.UnitObj(GetGroupHQ(OpGroup)).AIAttack = -1 Then
                            ' Requires at least three counter steps for the area, or at least one
                            ' when direction 1 holds no area (0).
                            If AreaCounterStep(EnemyArea) >= 3 Or (AreaCounterStep(EnemyArea) >= 1 And AreaCounterDirections(EnemyArea, 1) = 0) Then
                                ' temploop starts at 1. It is cleared if any recorded direction
                                ' with a valid regime has its area's centre hex owned by another
                                ' side, so spawning needs every such direction held by the current
                                ' side.
                                temploop = 1
                                AddLog("AreaCounterPower: " & Str(AreaCounterPower(EnemyArea)) & ", AreaCounterStep: " & Str(AreaCounterStep(EnemyArea)))
                                Dim m As Integer
                                For m = 1 To 9
                                    If AreaCounterDirections(EnemyArea, m) > 0 Then
                                        If AreaCounterRegime(EnemyArea, m) > -1 Then
                                            AddLog("Direction " & Str(m) & " = " & GetAreaName(AreaCounterDirections(EnemyArea, m), True) & ", " & game.Data.RegimeObj(AreaCounterRegime(EnemyArea, m)).Name)
                                            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AreaCounterDirections(EnemyArea, m)).x, AreaCenter(AreaCounterDirections(EnemyArea, m)).y).Regime) <> GetGameDataTurn Then
                                                temploop = 0
                                            End If
                                        End If
                                    End If
                                Next m
                                ' The area's counter power becomes the budget that AddVirtualUnits
                                ' spends on copied units.
                                temppower = AreaCounterPower(EnemyArea)
                                If temppower > 0 And temploop = 1 Then
                                    AddVirtualUnits(EnemyArea, temppower)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            MakeEnemyMoveMatrix()

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 4
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & VB.Str(MoveAndAttackRound) & ". " & VB.Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."
            Dim SMessage As String
            ' Joins the names of the enemy units in the enemy move matrix for the log line below.
            For j = 1 To EnemyMatrixCounter
                SMessage = SMessage & game.Data.UnitObj(EnemyMatrixUnit(j)).Name & ", "
                temppower = temppower + game.HandyFunctionsObj.GetPowerPtsAbsolute(EnemyMatrixUnit(j), False, True)
            Next j
            AddLog(SMessage)
            SetTArea()
            Dim TScoreEnemy(,) As Integer
            ' Holds a target score for every hex, computed after SetTArea runs again on the enemy
            ' move matrix, which now includes any virtual units.
            ReDim TScoreEnemy(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

            For k = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    TScoreEnemy(k, j) = GetTscore(k, j, -1, False, False)
                Next j
            Next k
            ' FindBestMove leaves BestMove as Nothing when it finds no move. In that case nothing
            ' is executed and again stays False.
            FindBestMove()

            AddLog("BestMove")
            If Not IsNothing(BestMove) Then
                For k = 0 To BestMove.Counter
                    j = BestMove.Data2(k)
                    ' Data1 indexes MoveMatrixUnit and Data2 indexes a marker list chosen by the
                    ' unit's TempCategory. Category 1 uses normal markers, 2 and 5 artillery, 3
                    ' air, and 4 engineer markers. Category 4 falls back to the normal list when
                    ' the engineer list is empty.
                    If game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).TempCategory = 1 Then
                        AddLog(VB.Str(k) & ") Type=" & VB.Str(BestMove.Weight(k)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).Name & ", Marker [[" & VB.Str(j) & ") Type=" & VB.Str(MarkerList.Weight(j)) & "," & VB.Str(MarkerList.Data1(j)) & "," & VB.Str(MarkerList.Data2(j)) & "," & VB.Str(MarkerList.Data3(j)) & "," & VB.Str(MarkerList.Data4(j)) & ", score= " & VB.Str(MarkerList.Data5(j)) & " ]] , " & VB.Str(BestMove.Data3(k)) & "," & VB.Str(BestMove.Data4(k)))
                    ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).TempCategory = 2 Or game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).TempCategory = 5 Then
                        AddLog(VB.Str(k) & ") Type=" & VB.Str(BestMove.Weight(k)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).Name & ", Marker [[ART" & VB.Str(j) & ") Type=" & VB.Str(ArtMarkerList.Weight(j)) & "," & VB.Str(ArtMarkerList.Data1(j)) & "," & VB.Str(ArtMarkerList.Data2(j)) & "," & VB.Str(ArtMarkerList.Data3(j)) & "," & VB.Str(ArtMarkerList.Data4(j)) & ", score= " & VB.Str(ArtMarkerList.Data5(j)) & " ]] , " & VB.Str(BestMove.Data3(k)) & "," & VB.Str(BestMove.Data4(k)))
                    ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).TempCategory = 3 Then
                        AddLog(VB.Str(k) & ") Type=" & VB.Str(BestMove.Weight(k)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).Name & ", Marker [[AIR" & VB.Str(j) & ") Type=" & VB.Str(AirMarkerList.Weight(j)) & "," & VB.Str(AirMarkerList.Data1(j)) & "," & VB.Str(AirMarkerList.Data2(j)) & "," & VB.Str(AirMarkerList.Data3(j)) & "," & VB.Str(AirMarkerList.Data4(j)) & ", score= " & VB.Str(AirMarkerList.Data5(j)) & " ]] , " & VB.Str(BestMove.Data3(k)) & "," & VB.Str(BestMove.Data4(k)))
                    ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            AddLog(VB.Str(k) & ") Type=" & VB.Str(BestMove.Weight(k)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).Name & ", Marker [[ENG" & VB.Str(j) & ") Type=" & VB.Str(EngineerMarkerList.Weight(j)) & "," & VB.Str(EngineerMarkerList.Data1(j)) & "," & VB.Str(EngineerMarkerList.Data2(j)) & "," & VB.Str(EngineerMarkerList.Data3(j)) & "," & VB.Str(EngineerMarkerList.Data4(j)) & ", score= " & VB.Str(EngineerMarkerList.Data5(j)) & " ]] , " & VB.Str(BestMove.Data3(k)) & "," & VB.Str(BestMove.Data4(k)))
                        Else

                            AddLog(VB.Str(k) & ") Type=" & VB.Str(BestMove.Weight(k)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(k))).Name & ", Marker [[" & VB.Str(j) & ") Type=" & VB.Str(MarkerList.Weight(j)) & "," & VB.Str(MarkerList.Data1(j)) & "," & VB.Str(MarkerList.Data2(j)) & "," & VB.Str(MarkerList.Data3(j)) & "," & VB.Str(MarkerList.Data4(j)) & ", score= " & VB.Str(MarkerList.Data5(j)) & " ]] , " & VB.Str(BestMove.Data3(k)) & "," & VB.Str(BestMove.Data4(k)))
                        End If
                    End If
                Next k
                GetMoveScore(BestMove, True)

                MovingIn = False
                ExecuteBestMove(BestMove, False)
                ' The result of MaybeeExecuteAttackMarkers decides, with MadeMove, whether another
                ' round follows.
                again = MaybeeExecuteAttackMarkers()
            End If

            ' Virtual units are deleted before the loop test so that they never carry into the
            ' next round's matrices or outlive this method.
            removevirtualUnits()
        Loop While (again = True Or MadeMove = True) And (MoveAndAttackRound <= 4)

    End Sub

    ''' <summary>
    ''' Places virtual copies of real units on hexes that border the given area, until the power
    ''' budget is spent or the attempt limit is reached. Each candidate hex is marked with the
    ''' regime that should own its copy.
    ''' </summary>
    Sub AddVirtualUnits(ByVal area As Integer, ByVal power As Integer)


        Dim tempscore As Integer
        Dim sfnr As Integer
        Dim i As Integer
        Dim j As Integer
        Dim u As Integer

        Dim unitregime As Integer
        Dim virtattack1 As Integer
        Dim areanr As Integer
        Dim temptransport As Integer
        Dim VirtualUnitList As CoordList
        Dim k As Integer
        Dim temppos As Coordinate
        Dim m As Integer
        Dim n As Integer
        Dim ua As Integer
        Dim ub As Integer

        Dim tscore(,) As Integer
        ' tscore holds, for each hex, the regime whose virtual unit may be placed there; -1 means
        ' the hex is not a candidate.
        ReDim tscore(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For j = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                tscore(j, k) = -1
            Next k
        Next j
        ' When direction 1 holds no neighbouring area, the enemy is taken to be the first regime
        ' that is awake and neither allied nor self. Candidates are then sea hexes next to
        ' location hexes of the area.
        If AreaCounterDirections(area, 1) = 0 Then
            unitregime = -1
            For k = 0 To game.Data.RegimeCounter
                If Not game.Data.RegimeObj(k).Sleep And Not game.HandyFunctionsObj.IsAlliedOrSelf(GetGameDataTurn, k, False) Then
                    unitregime = k
                    Exit For
                End If
            Next k
            If unitregime > -1 Then
                For j = 0 To game.Data.MapObj(0).MapWidth
                    For k = 0 To game.Data.MapObj(0).MapHeight
                        If AreaMatrixNarrow(j, k) = area And game.Data.MapObj(0).HexObj(j, k).Location > -1 Then
                            For n = 1 To 6
                                temppos = game.HandyFunctionsObj.HexNeighbour(j, k, 0, n)
                                If temppos.onmap Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(temppos.x, temppos.y).LandscapeType).IsSea Then
                                        tscore(temppos.x, temppos.y) = unitregime
                                        ' Exit For stops after the first sea neighbour, so each
                                        ' location hex marks at most one sea hex.
                                        Exit For
                                    End If
                                End If
                            Next n
                        End If
                    Next k
                Next j
            End If
        Else
            ' Otherwise, each neighbour of an area hex that belongs to one of the nine recorded
            ' direction areas is marked with that direction's regime. The lowest matching
            ' direction m wins.
            For j = 0 To game.Data.MapObj(0).MapWidth
                For k = 0 To game.Data.MapObj(0).MapHeight
                    If AreaMatrixNarrow(j, k) = area Then
                        For n = 1 To 6
                            temppos = game.HandyFunctionsObj.HexNeighbour(j, k, 0, n)
                            If temppos.onmap Then
                                tempscore = 0
                                areanr = AreaMatrixNarrow(temppos.x, temppos.y)
                                For m = 1 To 9
                                    If AreaCounterDirections(area, m) = areanr Then
                                        tempscore = 1
                                        unitregime = AreaCounterRegime(area, m)
                                        Exit For
                                    End If
                                Next m
                                If tempscore = 1 Then
                                    tscore(temppos.x, temppos.y) = unitregime
                                End If
                            End If
                        Next n
                    End If
                Next k
            Next j
        End If

        VirtualUnitList = New CoordList
        For j = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                If tscore(j, k) > -1 Then
                    VirtualUnitList.AddCoord(j, k, 0)
                End If
            Next k
        Next j

        n = 0

        If VirtualUnitList.counter > -1 Then
            ' Attempts are capped at 3 * MoveMatrixCounter + 1. For example, a MoveMatrixCounter
            ' of 10 gives n = 0 to 30, which is 31 tries. A try whose regime has no usable unit
            ' still counts.
            Do Until power <= 0 Or n > (MoveMatrixCounter * 3)
                n = n + 1
                ' Rnd is in [0, 1) and CInt rounds, so the index spans 0 to counter. With counter
                ' 4, values 0 to 3.99 round to 0 through 4, and the two end indices are picked
                ' about half as often.
                sfnr = CInt(VirtualUnitList.counter * VB.Rnd)
                temppos = VirtualUnitList.coord(sfnr)
                If temppos.onmap Then
                    u = GetRandomUnit(tscore(temppos.x, temppos.y))
                    If u > -1 Then
                        ' AddUnit appends a unit at UnitCounter, and the chosen real unit u is
                        ' copied into that new slot.
                        Call game.Data.AddUnit(temppos.x, temppos.y, 0)
                        Call game.HandyFunctionsObj.CopyUnit(game.Data.UnitCounter, u, True)
                        ' IsVirtual is the flag that removevirtualUnits and GetRandomUnit use to
                        ' tell these units apart.
                        game.Data.UnitObj(game.Data.UnitCounter).IsVirtual = True
                        game.Data.UnitObj(game.Data.UnitCounter).Regime = tscore(temppos.x, temppos.y)
                        game.Data.UnitObj(game.Data.UnitCounter).X = temppos.x
                        game.Data.UnitObj(game.Data.UnitCounter).Y = temppos.y
                        game.Data.UnitObj(game.Data.UnitCounter).TempType = game.Data.UnitObj(game.Data.UnitCounter).TempType
                        game.Data.UnitObj(game.Data.UnitCounter).TempCategory = game.Data.UnitObj(game.Data.UnitCounter).TempCategory
                        game.Data.UnitObj(game.Data.UnitCounter).TempTypeRoad = game.Data.UnitObj(game.Data.UnitCounter).TempTypeRoad
                        game.Data.UnitObj(game.Data.UnitCounter).Map = 0
                        ' The budget falls by the power of the copied template, so one strong unit
                        ' can use up most of it.
                        power = power - game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
                        ' The name prefix makes virtual units easy to spot in the AI log.
                        game.Data.UnitObj(game.Data.UnitCounter).Name = "VIRTUAL " & game.Data.UnitObj(game.Data.UnitCounter).Name
                        MakeTempMovementType(game.Data.UnitCounter)
                        ' Each subformation listed on the copy gets readiness and action points of
                        ' 100.
                        For ub = 0 To game.Data.UnitObj(game.Data.UnitCounter).SFCount
                            ua = game.Data.UnitObj(game.Data.UnitCounter).SFList(ub)
                            game.Data.SFObj(ua).Rdn = 100
                            game.Data.SFObj(ua).Ap = 100
                        Next ub
                    End If
                End If
            Loop

        End If
    End Sub

    ''' <summary>
    ''' Deletes every unit flagged IsVirtual. The scan runs from the highest index down, so any
    ''' renumbering of higher entries by RemoveUnit cannot skip a unit not yet visited.
    ''' </summary>
    Sub removevirtualUnits()
        Dim i As Integer
        i = game.Data.UnitCounter

        Do Until i < 0
            If game.Data.UnitObj(i).IsVirtual Then
                Call game.Data.RemoveUnit(i, Nothing)
            End If
            i = i - 1
        Loop

    End Sub

    ''' <summary>
    ''' Returns a non-HQ unit of regime regnr with no air or navy subformations, or -1 if none is
    ''' found. Up to 100 random picks look for a unit with PreDef -1 that is not virtual.
    ''' </summary>
    Function GetRandomUnit(ByVal regnr As Integer) As Integer

        Dim i As Integer

        For i = 1 To 100

            ' UnitCounter * Rnd is rounded to an integer index in 0 to UnitCounter, so any
            ' existing unit slot can be drawn.
            Dim azz As Integer = game.Data.UnitCounter * VB.Rnd
            If game.Data.UnitObj(azz).Regime = regnr And Not game.Data.UnitObj(azz).IsHQ And game.Data.UnitObj(azz).PreDef = -1 And Not game.Data.UnitObj(azz).IsVirtual Then
                If Not game.HandyFunctionsObj.HasUnitAirSF(azz, False, False, False) And Not game.HandyFunctionsObj.HasUnitNavySF(azz) Then
                    Return azz
                End If
            End If
        Next i
        ' If the random picks fail, a linear scan returns the lowest-indexed matching unit. This
        ' scan requires PreDef > -1 instead of -1 and does not check IsVirtual.
        For i = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(i).Regime = regnr And Not game.Data.UnitObj(i).IsHQ Then
                If Not game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) And Not game.HandyFunctionsObj.HasUnitNavySF(i) Then
                    If game.Data.UnitObj(i).PreDef > -1 And game.Data.UnitObj(i).Regime = regnr Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return (-1)

    End Function


End Class
