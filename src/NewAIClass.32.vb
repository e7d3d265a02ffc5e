Partial Public Class NewAIClass

    ' The members only game.AIObj's callers use (GameClass.AIObj is this same object).
    ' TPlanObj holds the AI's transport plans from index 1 to TPlanCount (0 when there are none);
    ' slot 0 exists and stays Nothing. HexSA is the area number of each hex, the same matrix as
    ' AreaMatrixNarrow once InitialCalculations has run.
    Public TPlanCount As Integer
    Public TPlanObj(0) As AIPlanClass
    Public HexSA(,) As Integer

    ''' <summary>
    ''' Writes LogTxt(0 to LogCounter) to the logs folder when FullLog asks for it: a stage name
    ''' gives logs/ai_pl[turn]_[name].txt, no name gives logs/ai_pl[turn].txt. An older file of
    ''' that name is replaced.
    ''' </summary>
    Public Sub WriteLog(Optional ByVal filename As String = "")
        If FullLog = False Then Exit Sub
        Dim s As String = "ai_pl" & Trim(Str(game.Data.Turn))
        If Len(filename) > 0 Then s = s & "_" & filename
        WriteLogFile(s, LogTxt, LogCounter)
    End Sub

    ''' <summary>
    ''' Writes the second log, LogTxt2(0 to LogCounter2), to logs/ai2_pl[turn].txt when FullLog
    ''' asks for it.
    ''' </summary>
    Public Sub WriteLog2()
        If FullLog = False Then Exit Sub
        WriteLogFile("ai2_pl" & Trim(Str(game.Data.Turn)), LogTxt2, LogCounter2)
    End Sub

    Private Sub WriteLogFile(ByVal filename As String, ByVal lines() As String, ByVal counter As Integer)
        System.IO.Directory.CreateDirectory(game.AppPath & "logs")
        Dim sw As New System.IO.StreamWriter(game.AppPath & "logs/" & filename & ".txt", False)
        For i As Integer = 0 To counter
            sw.WriteLine(lines(i))
        Next i
        sw.Close()
    End Sub

    ''' <summary>
    ''' First step of InitAI: sizes the map matrices the later steps fill and read (area matrices,
    ''' owners, target areas, supply matrices) to map 0, with the owners taken from the map and the
    ''' supply matrices unreached (9999, group -1).
    ''' </summary>
    Public Sub InitialCalculations(ByVal makelog As Boolean)
        Dim w As Integer = game.Data.MapObj(0).MapWidth
        Dim h As Integer = game.Data.MapObj(0).MapHeight
        ReDim AreaMatrixNarrow(w, h)
        ReDim AreaMatrixWide(w, h)
        HexSA = AreaMatrixNarrow
        ReDim TempOwner(w, h)
        ReDim TempCounterOwner(w, h)
        ReDim tArea(w, h)
        ReDim SupplyMatrix(w, h)
        ReDim SupplyMatrixDistance(w, h)
        ReDim SupplyMatrixReal(w, h)
        ReDim SupplyMatrixPrognosis(w, h)
        ReDim SupplyMatrixPrognosisEasyRoads(w, h)
        ReDim SupplyMatrixRealCameFrom(w, h)
        ReDim SupplyMatrixPrognosisCameFrom(w, h)
        For x As Integer = 0 To w
            For y As Integer = 0 To h
                TempOwner(x, y) = game.Data.MapObj(0).HexObj(x, y).Regime
                TempCounterOwner(x, y) = game.Data.MapObj(0).HexObj(x, y).Regime
                SupplyMatrix(x, y) = -1
                SupplyMatrixReal(x, y) = 9999
                SupplyMatrixPrognosis(x, y) = 9999
                SupplyMatrixPrognosisEasyRoads(x, y) = 9999
            Next y
        Next x
        If makelog Then
            AddLog("INITIAL CALCULATIONS")
            AddLog("Regime = " & game.Data.RegimeObj(game.Data.Turn).Name & ", round " & Str(game.Data.Round))
            AddLog("Map = " & Str(w + 1) & " x " & Str(h + 1) & ", units = " & Str(game.Data.UnitCounter + 1))
        End If
    End Sub

    ''' <summary>
    ''' CombatMatrix(attacker type, defender type): how well the attacker's SF type fares against
    ''' the defender's SF type, as its attack power on the defender's unit group over the
    ''' defender's hit points against the attacker's unit group, divided by the attacker's average
    ''' over all types, so 1 is the attacker's usual effect. An attacker with no attack gets 1.
    ''' </summary>
    Public Sub MakeCombatMatrix(ByVal makelog As Boolean)
        Dim n As Integer = game.Data.SFTypeCounter
        Dim a, d As Integer
        Dim raw(n) As Single
        Dim tot As Single
        ReDim CombatMatrix(n, n)
        If makelog Then AddLog("COMBAT MATRIX")
        For a = 0 To n
            tot = 0
            For d = 0 To n
                Dim hp As Integer = game.Data.SFTypeObj(d).HitPoints(game.Data.SFTypeObj(a).UnitGroup)
                If hp < 1 Then hp = 1
                raw(d) = CSng(game.Data.SFTypeObj(a).AttackPower(game.Data.SFTypeObj(d).UnitGroup) / hp)
                tot += raw(d)
            Next d
            For d = 0 To n
                If tot > 0 Then
                    CombatMatrix(a, d) = raw(d) / (tot / (n + 1))
                Else
                    CombatMatrix(a, d) = 1
                End If
                If makelog Then AddLog(game.Data.SFTypeObj(a).Name & " vs " & game.Data.SFTypeObj(d).Name & " = " & Str(CombatMatrix(a, d)))
            Next d
        Next a
    End Sub

    ''' <summary>
    ''' Clears what SetAreaExtraVP remembers between its calls (OldExtraVP), so a new AI run starts
    ''' its extra area values from nothing.
    ''' </summary>
    Public Sub ResetExtraAreaMemory(ByVal makelog As Boolean)
        ReDim OldExtraVP(AreaCount)
        If makelog Then AddLog("EXTRA AREA MEMORY RESET FOR " & Str(AreaCount) & " AREAS")
    End Sub

    ''' <summary>
    ''' AreaClosestEnemy(area): hex distance from the area's centre to the nearest placed unit of a
    ''' regime hostile to the one on turn (9999 when there is none).
    ''' </summary>
    Public Sub MakeDistanceEnemyToArea(ByVal makelog As Boolean)
        Dim a, u, d As Integer
        ReDim AreaClosestEnemy(AreaCount)
        If makelog Then AddLog("DISTANCE ENEMY TO AREA")
        For a = 0 To AreaCount
            AreaClosestEnemy(a) = 9999
            If a > 0 Then
                For u = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Map = 0 Then
                        If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.UnitObj(u).Regime) Then
                            d = game.HandyFunctionsObj.Distance(AreaCenter(a).x, AreaCenter(a).y, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0)
                            If d < AreaClosestEnemy(a) Then AreaClosestEnemy(a) = d
                        End If
                    End If
                Next u
                If makelog Then AddLog(GetAreaName(a, True) & " closest enemy at " & Str(AreaClosestEnemy(a)))
            End If
        Next a
    End Sub

    ''' <summary>
    ''' The own supply matrices, as MakeEnemySupplyMatrix makes the enemy's: from each own supply
    ''' source (the leadership slots of RuleVar(335), or else every area centre that is a supply
    ''' source) the lowest supply cost to each hex with its came-from hex, for the real situation,
    ''' the prognosis (entering enemy hexes, not counting enemy roads) and the prognosis without
    ''' bridge penalties (EasyRoads). SupplyMatrix(x, y) is the group whose HQ reaches the hex most
    ''' cheaply (-1 for none) and SupplyMatrixDistance(x, y) the hex distance to that HQ. With
    ''' makescreenshot the real matrix is saved as a screenshot like the area matrices.
    ''' </summary>
    Public Sub MakeSupplyMatrix(ByVal makelog As Boolean, ByVal makescreenshot As Boolean)
        Dim w As Integer = game.Data.MapObj(0).MapWidth
        Dim h As Integer = game.Data.MapObj(0).MapHeight
        Dim x, y, r, k, g, hq As Integer
        Dim reg As Integer = GetGameDataTurn()
        Dim best(w, h) As Integer

        ReDim SupplyMatrix(w, h)
        ReDim SupplyMatrixDistance(w, h)
        ReDim SupplyMatrixReal(w, h)
        ReDim SupplyMatrixPrognosis(w, h)
        ReDim SupplyMatrixPrognosisEasyRoads(w, h)
        ReDim SupplyMatrixRealCameFrom(w, h)
        ReDim SupplyMatrixPrognosisCameFrom(w, h)
        For x = 0 To w
            For y = 0 To h
                SupplyMatrix(x, y) = -1
                SupplyMatrixReal(x, y) = 9999
                SupplyMatrixPrognosis(x, y) = 9999
                SupplyMatrixPrognosisEasyRoads(x, y) = 9999
                best(x, y) = 9999
            Next y
        Next x

        If game.Data.RuleVar(335) > 0 Then
            For r = 0 To 3
                If game.Data.RegimeObj(reg).RegimeSlot(game.Data.RuleVar(335) + 3 + (r * 4)) > 0 Then
                    AddSupplySource(reg, game.Data.RegimeObj(reg).RegimeSlot(game.Data.RuleVar(335) + 0 + (r * 4)), game.Data.RegimeObj(reg).RegimeSlot(game.Data.RuleVar(335) + 1 + (r * 4)))
                End If
            Next r
        Else
            For k = 0 To AreaCount
                If IsAreaSupplySource(k, reg) = True Then AddSupplySource(reg, AreaCenter(k).x, AreaCenter(k).y)
            Next k
        End If

        For g = 0 To GroupCounter
            hq = GetGroupHQ(g)
            If hq > -1 Then
                If game.Data.UnitObj(hq).IsHQ = True And game.Data.UnitObj(hq).X > -1 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    For x = 0 To w
                        For y = 0 To h
                            If game.EditObj.TempValue(0).Value(x, y) < best(x, y) Then
                                best(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                SupplyMatrix(x, y) = g
                                SupplyMatrixDistance(x, y) = game.HandyFunctionsObj.Distance(x, y, 0, game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, 0)
                            End If
                        Next y
                    Next x
                End If
            End If
        Next g

        If makelog Then
            AddLog("SUPPLY MATRIX")
            For y = 0 To h
                Dim s As String = ""
                For x = 0 To w
                    s = s & Str(SupplyMatrixReal(x, y))
                Next x
                AddLog(s)
            Next y
        End If
        If makescreenshot Then Screenshot(1, "SUPPLY_MATRIX", SupplyMatrixReal)
    End Sub

    Private Sub AddSupplySource(ByVal reg As Integer, ByVal sx As Integer, ByVal sy As Integer)
        Dim x, y As Integer
        game.HandyFunctionsObj.MakeMovePrediction2(reg, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), sx, sy, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If SupplyMatrixReal(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                    SupplyMatrixReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                    SupplyMatrixRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                End If
            Next y
        Next x
        game.HandyFunctionsObj.MakeMovePrediction2(reg, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), sx, sy, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If SupplyMatrixPrognosis(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                    SupplyMatrixPrognosis(x, y) = game.EditObj.TempValue(0).Value(x, y)
                    SupplyMatrixPrognosisCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                End If
            Next y
        Next x
        game.HandyFunctionsObj.MakeMovePrediction2(reg, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), sx, sy, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If SupplyMatrixPrognosisEasyRoads(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                    SupplyMatrixPrognosisEasyRoads(x, y) = game.EditObj.TempValue(0).Value(x, y)
                End If
            Next y
        Next x
    End Sub

    ''' <summary>
    ''' Scores one plan of moves (Data1 the move-matrix slot, Data3/Data4 the planned hex, Weight 1
    ''' or more for a real move). The planned hexes become the units' TempX/TempY (a unit of the
    ''' move matrix without a move in the plan gets -1, "no planned move"), then the
    ''' gains (hex occupation and HQ, attacks on the planned positions, entrenchment, closing in on
    ''' the markers, reconquest of the leadership hexes) are added and the enemy's answers
    ''' (counterattacks, counter moves, being encircled) taken off. The order is the one the parts
    ''' need: attacks reset TempAttacked before entrenchment and moving in read it, counterattacks
    ''' fill CounterAttackPossible (sized to the map on their first call) before entrenchment reads
    ''' it and rebuild TempCounterOwner from TempOwner before counter moves claim hexes in it, and
    ''' encirclement and reconquest read those claims.
    ''' </summary>
    Public Function GetMoveScore(ByVal tmove As SimpleList, Optional ByVal makelog As Boolean = False) As Integer
        Dim n, u As Integer
        Dim score As Integer
        For n = 1 To MoveMatrixCounter
            u = MoveMatrixUnit(n)
            If u > -1 Then
                game.Data.UnitObj(u).TempX = -1
                game.Data.UnitObj(u).TempY = -1
            End If
        Next n
        If IsNothing(tmove) Then Return -9999
        For n = 0 To tmove.Counter
            If tmove.Weight(n) >= 1 And tmove.Data1(n) > -1 Then
                u = MoveMatrixUnit(tmove.Data1(n))
                If u > -1 Then
                    game.Data.UnitObj(u).TempX = tmove.Data3(n)
                    game.Data.UnitObj(u).TempY = tmove.Data4(n)
                End If
            End If
        Next n

        ' Each move is scored from an empty TempUnitList: a list left by an earlier score can name
        ' units removed since (the virtual enemies go at the end of each MoveAndAttackCorps round).
        game.EditObj.TempUnitList = New UnitList
        score = GetScoreForHexOccupationAndHQ2(tmove, makelog)
        score += GetScoreForAttacks(True, makelog)
        score -= GetCounterAttackScore(tmove, makelog)
        score += GetScoreForEntrench(tmove, makelog)
        score += GetScoreForMovingIn(tmove, makelog)
        score -= GetCounterMoveScore(tmove, makelog)
        score -= GetOurSelvesEncircledScore(tmove, makelog)
        score += GetScoreForReconquestOfImportance()
        If makelog Then AddLog("MOVE SCORE = " & Str(score))
        Return score
    End Function

    ''' <summary>
    ''' The marker in the unit's category list (as GetMarkerForSelfTarget picks the list) that lies
    ''' closest to a placed enemy unit; of equally close ones the one nearest the unit. -1 when the
    ''' list is missing or empty or there is no enemy.
    ''' </summary>
    Public Function GetMarkerForClosestEnemy(ByVal unr As Integer) As Integer
        Dim t As SimpleList = Nothing
        Dim n, e, d, du As Integer
        Dim bestd As Integer = 9999
        Dim bestdu As Integer = 9999
        Dim best As Integer = -1
        Select Case game.Data.UnitObj(unr).TempCategory
            Case 1 : t = MarkerList
            Case 2, 5 : t = ArtMarkerList
            Case 3 : t = AirMarkerList
            Case 4 : t = EngineerMarkerList
        End Select
        If IsNothing(t) Then Return -1
        For n = 0 To t.Counter
            d = 9999
            For e = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(e).PreDef = -1 And game.Data.UnitObj(e).X > -1 And game.Data.UnitObj(e).Map = 0 Then
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.UnitObj(unr).Regime, game.Data.UnitObj(e).Regime) Then
                        Dim de As Integer = game.HandyFunctionsObj.Distance(t.Data1(n), t.Data2(n), 0, game.Data.UnitObj(e).X, game.Data.UnitObj(e).Y, 0)
                        If de < d Then d = de
                    End If
                End If
            Next e
            du = game.HandyFunctionsObj.Distance(t.Data1(n), t.Data2(n), 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0)
            If d < 9999 And (d < bestd Or (d = bestd And du < bestdu)) Then
                best = n
                bestd = d
                bestdu = du
            End If
        Next n
        Return best
    End Function

    ''' <summary>
    ''' Average absolute power points of the placed own units (regime on turn, PreDef -1) that have
    ''' any; 0 when there is none.
    ''' </summary>
    Public Function GetAverageUnitPowerPointsAbsolute() As Integer
        Return AverageUnitPowerPoints(False)
    End Function

    ''' <summary>
    ''' As GetAverageUnitPowerPointsAbsolute, for the units of regimes hostile to the one on turn.
    ''' </summary>
    Public Function GetAverageEnemyUnitPowerPointsAbsolute() As Integer
        Return AverageUnitPowerPoints(True)
    End Function

    Private Function AverageUnitPowerPoints(ByVal enemy As Boolean) As Integer
        Dim tot, count, pts As Integer
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                Dim ok As Boolean
                If enemy Then
                    ok = game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.UnitObj(u).Regime)
                Else
                    ok = (GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn())
                End If
                If ok Then
                    pts = game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
                    If pts > 0 Then
                        tot += pts
                        count += 1
                    End If
                End If
            End If
        Next u
        If count = 0 Then Return 0
        Return CInt(tot / count)
    End Function

    ''' <summary>
    ''' Number of placed own units that are in group only temporarily (AIGroup = group while
    ''' TempGroup holds the group they came from).
    ''' </summary>
    Public Function GetAbsoluteTempUnits(ByVal group As Integer) As Integer
        Dim c As Integer = 0
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                If game.Data.UnitObj(u).AIGroup = group And game.Data.UnitObj(u).TempGroup > -1 Then c += 1
            End If
        Next u
        Return c
    End Function

    ''' <summary>
    ''' Percentage of the placed own units of OpGroup that are in it only temporarily.
    ''' </summary>
    Public Function GetPercentTempUnits() As Integer
        Dim tot As Integer = GetGroupUnits(OpGroup)
        If tot < 1 Then Return 0
        Return CInt(100 * GetAbsoluteTempUnits(OpGroup) / tot)
    End Function

    ''' <summary>
    ''' Land power points (theater 0 subformations) of the units in the hex, with or without staff.
    ''' exceptRegime leaves out that regime's units and onlyRegime counts only that regime's; -1 for
    ''' either means no such filter.
    ''' </summary>
    Public Function GetHexForceLandStrength(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal stafftoo As Boolean, ByVal exceptRegime As Integer, ByVal onlyRegime As Integer) As Integer
        Dim tot As Integer = 0
        For i As Integer = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            Dim u As Integer = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            Dim reg As Integer = game.Data.UnitObj(u).Regime
            If (exceptRegime = -1 Or reg <> exceptRegime) And (onlyRegime = -1 Or reg = onlyRegime) Then
                tot += game.HandyFunctionsObj.GetPowerPtsAbsolute(u, True, stafftoo)
            End If
        Next i
        Return tot
    End Function

    ''' <summary>
    ''' The item that produces political points (IsResPt) which the location can produce for the
    ''' regime on turn; -1 when there is none.
    ''' </summary>
    Public Function ProdGetPPItem(ByVal loc As Integer) As Integer
        For it As Integer = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(it).IsResPt = True Then
                If game.HandyFunctionsObj.CanProduceItem(loc, game.Data.Turn, it, -1, False, True).result = True Then Return it
            End If
        Next it
        Return -1
    End Function

    ''' <summary>
    ''' The subformation item type that best fills AI role `role` (highest AIRoleScore, above 0) for
    ''' the location's production, only items the location can produce when mustBeProducible.
    ''' randomPercent lets each score vary by up to that percentage, so equal choices alternate.
    ''' The item is for unit unr: a type of the reinforcement type its troops are made of scores
    ''' more, by that share of the unit's power (GetReinforcementTypePercent). With prodpts
    ''' given, an item costing more than prodpts scores by the part of it they pay. -1 when no
    ''' item fits.
    ''' </summary>
    Public Function FindBestSuitedItemType(ByVal unr As Integer, ByVal role As Integer, ByVal prodpts As Integer, ByVal loc As Integer, ByVal mustBeProducible As Boolean, ByVal randomPercent As Integer) As Integer
        Dim best As Integer = -1
        Dim bestscore As Single = 0
        For it As Integer = 0 To game.Data.ItemTypeCounter
            Dim sft As Integer = game.Data.ItemTypeObj(it).IsSFType
            If sft > -1 Then
                Dim sc As Single = game.Data.SFTypeObj(sft).AIRoleScore(role)
                If sc > 0 Then
                    If mustBeProducible = False OrElse game.HandyFunctionsObj.CanProduceItem(loc, game.Data.Turn, it, -1, False, True).result = True Then
                        If unr > -1 Then sc = sc * (1 + GetReinforcementTypePercent(unr, game.Data.SFTypeObj(sft).ReinforcementType) / 100)
                        If prodpts > 0 And game.Data.ItemTypeObj(it).ProdWeight > prodpts Then sc = sc * prodpts / game.Data.ItemTypeObj(it).ProdWeight
                        sc = sc * (1 + Rnd() * randomPercent / 100)
                        If sc > bestscore Then
                            bestscore = sc
                            best = it
                        End If
                    End If
                End If
            End If
        Next it
        Return best
    End Function

    ''' <summary>
    ''' Makes the production of the regime on turn research compliant: every production slot of
    ''' its locations whose item can no longer be produced gets the best producible item for the
    ''' role the old subformation type served best, or is emptied when there is none.
    ''' </summary>
    Public Sub ExecResourceComplient()
        For loc As Integer = 0 To game.Data.LocCounter
            If game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime = game.Data.Turn Then
                For i As Integer = 0 To 3
                    Dim it As Integer = game.Data.LocObj(loc).Production(i)
                    If it > -1 Then
                        If game.HandyFunctionsObj.CanProduceItem(loc, game.Data.Turn, it, -1, False, True).result = False Then
                            Dim newit As Integer = -1
                            Dim sft As Integer = game.Data.ItemTypeObj(it).IsSFType
                            If sft > -1 Then
                                Dim role As Integer = -1
                                For r As Integer = 0 To game.Data.SFTypeObj(sft).AIRoleScore.GetUpperBound(0)
                                    If game.Data.SFTypeObj(sft).AIRoleScore(r) > 0 Then
                                        If role = -1 OrElse game.Data.SFTypeObj(sft).AIRoleScore(r) > game.Data.SFTypeObj(sft).AIRoleScore(role) Then role = r
                                    End If
                                Next r
                                If role > -1 Then newit = FindBestSuitedItemType(-1, role, 0, loc, True, 0)
                            End If
                            game.Data.LocObj(loc).Production(i) = newit
                            If newit = -1 Then game.Data.LocObj(loc).ProdPercent(i) = 0
                        End If
                    End If
                Next i
            End If
        Next loc
    End Sub

End Class
