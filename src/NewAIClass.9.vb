' Builds per-hex threat maps and per-area supply maps for the AI, and answers small questions
' about its corps groups: which to pick at random, which has the best victory-point target, and
' how fast or by which move type a group travels. The supply routines use the scratch arrays atemp
' and atemp2 as ring counters, so they must not interleave. FriendlySupply, EnemySupply,
' StrLandEnemySupply and the decay of AreaEnemy are the results they leave behind. Map loops run
' to MapWidth and MapHeight inclusive, and area loops run to AreaCount inclusive, so every matrix
' and area array must have those indices. The group selections consider only groups whose
' GroupType is 5 or less.
Imports System.Math

Partial Public Class NewAIClass

#Region "AI Variables"

#End Region

#Region "Numerical Constants"

#End Region

#Region "Strategy Variables"

#End Region

#Region "AI Functions"

    ''' <summary>
    ''' Fills TscoreMatrix and TscoreCounterMatrix from GetTScore2, passing True as the first flag
    ''' for the counter version. It then lets each matrix spill outward: every hex passes half its
    ''' value to any of its six neighbours that holds less, ring by ring, while that half is still
    ''' above ROLEARMOUR. Because the passed value halves at each ring, a high hex raises only a
    ''' short halo around itself. Example: a hex of 200 next to hexes of 10 sets them to 100, and
    ''' their own neighbours then get 50, provided each half stays above ROLEARMOUR.
    ''' </summary>
    Public Sub MakeTScoreMatrix()

        Dim i, j As Integer
        Dim s, xs As Integer
        Dim n, xn As Integer
        Dim pval As Integer

        ' ptemp records the ring at which a hex was last raised; zeroing it makes every hex a
        ' source in the first wave.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                TscoreMatrix(i, j) = GetTScore2(i, j, False, False)
                TscoreCounterMatrix(i, j) = GetTScore2(i, j, True, False)
                ptemp(i, j) = 0
            Next
        Next

        ' xs is the changed flag and pval is the ring being spread; starting pval at -1 makes the
        ' first pass handle ring 0, which is every hex.
        xs = 1
        pval = -1
        Do Until xs = 0
            xs = 0
            pval = pval + 1
            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(i, j) = pval Then
                        ' CInt rounds halves to even, so a value of 5 passes on 2 and a value of 7
                        ' passes on 4.
                        n = CInt(TscoreCounterMatrix(i, j) * 0.5)
                        If n > ROLEARMOUR Then
                            For xn = 1 To 6
                                Dim Area1 As Coordinate = game.HandyFunctionsObj.HexNeighbour(i, j, 0, xn)
                                If Area1.onmap = True Then
                                    ' Only strictly smaller neighbours are raised, and each raise
                                    ' tags the neighbour for the next ring, so a hex lifted again
                                    ' later spreads from its latest, higher value; the loop ends
                                    ' once a full pass raises nothing.
                                    If n > TscoreCounterMatrix(Area1.x, Area1.y) Then
                                        TscoreCounterMatrix(Area1.x, Area1.y) = n
                                        ptemp(Area1.x, Area1.y) = pval + 1
                                        xs = 1
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        Loop

        ' ptemp must be cleared again, or hexes tagged during the counter pass would be skipped or
        ' spread at the wrong ring for TscoreMatrix.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ptemp(i, j) = 0
            Next
        Next
        xs = 1
        pval = -1
        Do Until xs = 0
            xs = 0
            pval = pval + 1
            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(i, j) = pval Then
                        n = CInt(TscoreMatrix(i, j) * 0.5)
                        If n > ROLEARMOUR Then
                            For xn = 1 To 6
                                Dim Area1 As Coordinate = game.HandyFunctionsObj.HexNeighbour(i, j, 0, xn)
                                If Area1.onmap = True Then
                                    If n > TscoreMatrix(Area1.x, Area1.y) Then
                                        TscoreMatrix(Area1.x, Area1.y) = n
                                        ptemp(Area1.x, Area1.y) = pval + 1
                                        xs = 1
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        Loop

    End Sub

    ''' <summary>
    ''' Returns the index of a uniformly chosen group among those with GroupType 5 or less, or -1
    ''' when there are none.
    ''' </summary>
    Public Function GetRandomCorpsGroup() As Integer

        Dim i, k, n As Integer

        n = 0
        For i = 0 To GroupCounter
            If GroupType(i) <= 5 Then
                n = n + 1
            End If
        Next
        If n = 0 Then Return -1
        ' Rnd lies in [0,1), so Int(Rnd*n)+1 falls in 1..n; with n = 4, a draw of 0.6 gives 3. The
        ' clamp only guards the upper end.
        k = CInt(Int(Rnd() * n))
        k = k + 1
        If k > n Then k = n
        n = 0
        ' Walks the groups again, counting the qualifying ones; n first equals k at the k-th
        ' qualifying group, and that group's index is returned.
        For i = 0 To GroupCounter
            If GroupType(i) <= 5 Then
                n = n + 1
            End If
            If n = k Then
                Return i
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Picks the qualifying group in forgroup's command whose area scores highest on fuzzy VP and
    ''' strength. It returns -1 if forgroup's HQ has historical type 8, and forgroup itself when no
    ''' group scores above zero. It first climbs from forgroup's HQ unit up to three HQ levels,
    ''' stopping at a unit with no historical data, with historical type 7 or more, or with no
    ''' parent HQ. The unit reached, or -1, bounds which groups compete.
    ''' </summary>
    Public Function GetHighestFuzzyVPGroup(ByVal forgroup As Integer) As Integer

        Dim i, j, n As Integer
        Dim u As Integer
        Dim p, x As Integer
        Dim k As Integer = -1

        n = 0
        p = 0

        ' j ends as the ancestor HQ that bounds the search, or -1 when forgroup has no HQ unit or
        ' its HQ has no parent; with -1, every qualifying group competes.
        j = TempGroupHQ(forgroup)
        If j > -1 Then
            If game.Data.UnitObj(j).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(j).Historical).Type = 8 Then Return -1
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(j).Historical).Type < 7 Then
                    j = game.Data.UnitObj(TempGroupHQ(forgroup)).HQ
                    If j > -1 Then
                        If game.Data.UnitObj(j).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(j).Historical).Type < 7 Then
                                If game.Data.UnitObj(j).HQ > -1 Then
                                    j = game.Data.UnitObj(j).HQ
                                    If j > -1 Then
                                        If game.Data.UnitObj(j).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(j).Historical).Type < 7 Then
                                                If game.Data.UnitObj(j).HQ > -1 Then
                                                    j = game.Data.UnitObj(j).HQ
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            j = -1
        End If

        For i = 0 To GroupCounter
            If GroupType(i) <= 5 Then
                u = TempGroupHQ(i)
                If u > -1 Then
                    ' A group qualifies when its HQ unit lies in j's chain of command, reports
                    ' directly to j, or j is -1; VB's Or evaluates every operand, so
                    ' IsUnitInHQChain is called even when j is -1.
                    If game.HandyFunctionsObj.IsUnitInHQChain(u, j) Or (j = -1 Or j = game.Data.UnitObj(u).HQ) Then
                        ' Attacking groups are scored on the area they are heading for, defending
                        ' groups on the area they stand in.
                        If Attacker = True Then
                            x = TempGroupTarget(i)
                        Else
                            x = CorpsLoc(i)
                        End If
                        If x > -1 Then
                            ' Ownership is read from the regime of the area's center hex; an area
                            ' not held by the current turn's regime scores VP and area strength,
                            ' scaled by the square root of the group's strength.
                            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(x).x, AreaCenter(x).y).Regime) <> GetGameDataTurn() Then
                                ' Example: fuzzy VP 16, area strength 50 and corps strength 100
                                ' give (1+4)*5 = 25, then 25*10 = 250; an area strength of 5 or
                                ' less rounds to 0, so that area cannot win.
                                n = (1 + CInt(Sqrt(AreaFuzzyVP(x)))) * CInt(AreaStrength(x) / 10)
                                n = CInt(n * Sqrt(CorpsStrength(i)))
                                ' Strict > keeps the earliest group on ties, and a score of 0
                                ' never replaces the starting -1.
                                If n > p Then
                                    k = i
                                    p = n
                                End If
                            Else
                                ' A defender may also pick an area its own regime holds, scored on
                                ' full corps strength without the square root: VP 16 and strength
                                ' 100 give 5*100 = 500.
                                If Attacker = False Then
                                    n = (1 + CInt(Sqrt(AreaFuzzyVP(x)))) * CorpsStrength(i)
                                    If n > p Then
                                        k = i
                                        p = n
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        If k = -1 Then k = forgroup

        Return k

    End Function

    ''' <summary>
    ''' Returns a speed figure for the group's ordinary units. It counts the units with PreDef -1
    ''' that belong to the group, are in theater 0 and are not HQs, and averages the road type 0
    ''' move-cost override for each one's move type. It adds ROLEARMOUR to each unit's cost when off
    ''' friendly territory and returns Int(100 / average), or 0 when no unit counts.
    ''' </summary>
    Public Function GetAverageHexSpeedofCorpsUnit(ByVal grp As Integer, ByVal friendlyter As Boolean) As Integer

        Dim i, j, n As Integer
        Dim t As Integer

        t = 0
        n = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).AIGroup = grp Then
                    If game.Data.UnitObj(i).TempTheater = 0 Then
                        If game.Data.UnitObj(i).IsHQ = False Then
                            j = game.Data.UnitObj(i).TempType
                            j = game.Data.SFTypeObj(j).MoveType
                            t = t + game.Data.RoadTypeObj(0).MoveCostOverrule(j)
                            If friendlyter = False Then t = t + ROLEARMOUR
                            n = n + 1
                        End If
                    End If
                End If
            End If
        Next

        If n = 0 Then
            Return 0
        Else
            ' Example: costs 20 and 30 average to 25, giving Int(100/25) = 4; CInt rounds the
            ' average to even, so costs of 20 and 21 average to 20.
            t = CInt(t / n)
            Return CInt(Int(100 / t))
        End If

    End Function

    ''' <summary>
    ''' Returns the move type carrying the most total unit power in the group, summing GetUnitPower
    ''' (called with ROLEARMOUR among its arguments) over the same units
    ''' GetAverageHexSpeedofCorpsUnit counts. Ties go to the lower move type, and 3 is returned when
    ''' no type has positive power.
    ''' </summary>
    Public Function GetAverageMoveTypeCorpsUnit(ByVal grp As Integer) As Integer

        Dim i, j, n As Integer
        Dim t As Integer

        t = 0
        n = 0
        Dim temp(99) As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).AIGroup = grp Then
                    If game.Data.UnitObj(i).TempTheater = 0 Then
                        If game.Data.UnitObj(i).IsHQ = False Then
                            j = game.Data.UnitObj(i).TempType
                            j = game.Data.SFTypeObj(j).MoveType
                            ' temp has indices 0 to 99, so each unit's move type must lie in that
                            ' range.
                            temp(j) += GetUnitPower(i, True, -1, -1, -1, -1, False, ROLEARMOUR, False, False, False)
                        End If
                    End If
                End If
            End If
        Next

        t = -1
        For i = 0 To 99
            If temp(i) > n Then
                n = temp(i)
                t = i
            End If
        Next
        If t = -1 Then t = 3

        Return t

    End Function

    ''' <summary>
    ''' Single-unit form of GetAverageHexSpeedofCorpsUnit: k is 0 or 1, so the average is the unit's
    ''' own cost; the unit's HQ status and group are not checked.
    ''' </summary>
    Public Function GetHexSpeedofUnit(ByVal i As Integer, ByVal friendlyter As Boolean) As Integer

        Dim n, j, k As Integer

        n = 0

        k = 0
        If game.Data.UnitObj(i).TempTheater = 0 Then
            j = game.Data.UnitObj(i).TempType
            If j > -1 Then
                j = game.Data.SFTypeObj(j).MoveType
                n = n + game.Data.RoadTypeObj(0).MoveCostOverrule(j)
                If friendlyter = False Then n = n + ROLEARMOUR
                k = k + 1
            End If
        End If
        ' Returning Nothing from an Integer function yields 0, the same result the group version
        ' gives when no unit counts.
        If k = 0 Then
            Return Nothing
        Else
            n = CInt(n / k)
            Return CInt(Int(100 / n))
        End If

    End Function

    ''' <summary>
    ''' True when some sea numbered 1 to SeaCount has a positive SeaBorder entry for both areas; sea
    ''' 0 is never tested.
    ''' </summary>
    Public Function AreaSeaConnect(ByVal nr As Integer, ByVal nr2 As Integer) As Boolean

        Dim i As Integer

        For i = 1 To SeaCount
            If SeaBorder(i, nr) > 0 And SeaBorder(i, nr2) > 0 Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Runs the same test as AreaSeaConnect but returns the lowest such sea number, or -1.
    ''' </summary>
    Public Function AreaSeaConnectSeaNumber(ByVal nr As Integer, ByVal nr2 As Integer) As Integer

        Dim i As Integer

        For i = 1 To SeaCount
            If SeaBorder(i, nr) > 0 And SeaBorder(i, nr2) > 0 Then
                Return i
            End If
        Next

        Return -1

    End Function


    ''' <summary>
    ''' For every regime other than the current turn's, finds the areas it can supply with two flood
    ''' fills from its supply sources through areas it owns. The first pass sets StrLandEnemySupply
    ''' to 9999 for areas reached overland from a source, or to the number of the sea crossed for
    ''' areas reached by sea and the land beyond them. The second pass sets EnemySupply to 1 for
    ''' areas reachable over narrow borders or shared seas. Last, enemy strength in an area out of
    ''' EnemySupply for two or more calls in a row is halved on each call.
    ''' </summary>
    Public Sub GetStrategyScore_EnemySupply()

        Dim a As Integer
        Dim i, j, k, n As Integer
        Dim s As Integer
        Dim s2 As Integer
        Dim a2 As Integer
        Dim p2 As Integer

        ' Grows EnemySupply so that index AreaCount exists; the other area arrays must already
        ' cover that index.
        If EnemySupply.GetUpperBound(0) <= AreaCount Then
            ReDim Preserve EnemySupply(AreaCount)
        End If

        For i = 0 To AreaCount
            atemp(i) = 0
            atemp2(i) = 0
            StrLandEnemySupply(i) = 0
            EnemySupply(i) = 0
        Next

        ' atemp2 and StrLandEnemySupply are cleared once before this loop, not per regime, so
        ' marks left by one enemy regime are still present while the next regime is filled.
        For j = 0 To game.Data.RegimeCounter
            If GetRegime(j) <> GetGameDataTurn() Then
                OpGroup = -1
                a = GetRegime(j)
                ' When RuleVar(335) is positive, sources come from regime slots in four blocks of
                ' four, starting at that index: slot +3 positive enables a block, and slots +0 and
                ' +1 go to AreaMatrixWide to find the area. Example: with RuleVar(335) = 100,
                ' block 2 reads slots 108, 109 and 111. The area is seeded only if this regime
                ' owns it.
                If game.Data.RuleVar(335) > 0 Then
                    a2 = 0
                    For n = 0 To 3
                        If game.Data.RegimeObj(a).RegimeSlot(game.Data.RuleVar(335) + 3 + (n * 4)) > 0 And game.Data.RegimeObj(a).RegimeSlot(game.Data.RuleVar(335) + 0 + (n * 4)) > -1 Then
                            s = game.Data.RegimeObj(a).RegimeSlot(game.Data.RuleVar(335) + 0 + (n * 4))
                            s2 = game.Data.RegimeObj(a).RegimeSlot(game.Data.RuleVar(335) + 1 + (n * 4))
                            k = AreaMatrixWide(s, s2)
                            If k > 0 Then
                                If GetRegime(AreaOwner(k)) = a Then
                                    a2 = 1
                                    atemp2(k) = 1
                                    StrLandEnemySupply(k) = 9999
                                End If
                            End If
                            p2 = 0
                        End If
                    Next
                Else
                    For i = 0 To AreaCount
                        If IsAreaSupplySource(i, j) = True Then
                            a2 = 1
                            atemp2(i) = 1
                            StrLandEnemySupply(i) = 9999
                        End If
                    Next
                End If
                ' p2 is the ring being expanded; sources sit on ring 1, and each claimed area gets
                ' its neighbour's ring plus one, so the loop runs until a whole ring claims
                ' nothing. Area 0 is never expanded because the scan starts at 1.
                p2 = 0
                Do Until a2 = 0
                    a2 = 0
                    p2 = p2 + 1
                    For i = 1 To AreaCount
                        If atemp2(i) = p2 Then
                            For s = 0 To AreaSupplyBorderCount(i)
                                If AreaSupplyBorder(i, s) > 0 And i <> AreaSupplyBorder(i, s) Then
                                    n = AreaSupplyBorder(i, s)
                                    ' A land neighbour is claimed if this regime owns it and it is
                                    ' unvisited, or if it already carries a sea number different
                                    ' from i's label; in the second case it is relabelled and
                                    ' queued again, so an overland 9999 replaces a sea label.
                                    If (GetRegime(AreaOwner(n)) = a And atemp2(n) = 0) Or (StrLandEnemySupply(n) < 9999 And StrLandEnemySupply(n) > 0 And StrLandEnemySupply(n) <> StrLandEnemySupply(i)) Then
                                        atemp2(n) = atemp2(i) + 1
                                        a2 = 1
                                        StrLandEnemySupply(n) = StrLandEnemySupply(i)
                                    End If
                                End If
                                ' A pure sea link is followed only from areas reached overland
                                ' (9999); the area across takes the number of the first sea both
                                ' share, and areas it later reaches by land inherit that number.
                                If AreaSupplyBorder(i, s) = 0 And AreasupplyborderSea(i, s) > 0 And StrLandEnemySupply(i) = 9999 And i <> n Then
                                    n = AreasupplyborderSea(i, s)
                                    If GetRegime(AreaOwner(n)) = a And atemp2(n) = 0 Then
                                        atemp2(n) = atemp2(i) + 1
                                        a2 = 1
                                        StrLandEnemySupply(n) = AreaSeaConnectSeaNumber(i, n)
                                    End If
                                End If
                            Next
                        End If
                    Next
                Loop
            End If
        Next

        ' StrLandEnemySupply is kept as a result; only the ring counters and EnemySupply are
        ' cleared for the second pass.
        For i = 0 To AreaCount
            atemp(i) = 0
            atemp2(i) = 0
            EnemySupply(i) = 0
        Next

        For j = 0 To game.Data.RegimeCounter
            If GetRegime(j) <> GetGameDataTurn() Then
                OpGroup = -1
                a = GetRegime(j)
                If game.Data.RuleVar(335) > 0 Then
                    a2 = 0
                    For n = 0 To 3
                        If game.Data.RegimeObj(a).RegimeSlot(game.Data.RuleVar(335) + 3 + (n * 4)) > 0 And game.Data.RegimeObj(a).RegimeSlot(game.Data.RuleVar(335) + 0 + (n * 4)) > -1 Then
                            s = game.Data.RegimeObj(a).RegimeSlot(game.Data.RuleVar(335) + 0 + (n * 4))
                            s2 = game.Data.RegimeObj(a).RegimeSlot(game.Data.RuleVar(335) + 1 + (n * 4))
                            k = AreaMatrixWide(s, s2)
                            If k > 0 Then
                                If GetRegime(AreaOwner(k)) = a Then
                                    a2 = 1
                                    atemp2(k) = 1
                                    EnemySupply(k) = 1
                                End If
                            End If
                            p2 = 0
                        End If
                    Next
                Else
                    ' Without slot-defined sources, a regime index equal to game.Data.Turn adds no
                    ' sources, even though it passed the GetRegime check above.
                    If game.Data.Turn <> j Then
                        For i = 0 To AreaCount
                            If IsAreaSupplySource(i, j) = True Then
                                a2 = 1
                                atemp2(i) = 1
                                EnemySupply(i) = 1
                            End If
                        Next
                    End If
                End If
                p2 = 0
                Do Until a2 = 0
                    a2 = 0
                    p2 = p2 + 1
                    For i = 1 To AreaCount
                        If atemp2(i) = p2 Then
                            For s = 0 To AreaSupplyBorderCount(i)
                                n = AreaSupplyBorderEither(i, s)
                                ' Unlike the first pass, any narrow border or shared sea counts,
                                ' and the sea used is not recorded.
                                If (AreaNarrowBorder(i, n) > 0 Or AreaSeaConnect(i, n) = True) And i <> n Then
                                    If GetRegime(AreaOwner(n)) = a And atemp2(n) = 0 Then
                                        atemp2(n) = atemp2(i) + 1
                                        a2 = 1
                                        EnemySupply(n) = 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                Loop
            End If
        Next

        ' EnemySupplyGone counts consecutive calls in which an area with enemy strength stays
        ' unsupplied; from the second such call, AreaEnemy is halved each time, so 40 becomes 20,
        ' then 10, and resupply resets the count.
        For i = 0 To AreaCount
            If AreaEnemy(i) > 0 Then
                If EnemySupply(i) = 0 Then
                    EnemySupplyGone(i) += 1
                    If EnemySupplyGone(i) > 1 Then
                        AreaEnemy(i) = CInt(0.5 * AreaEnemy(i))
                    End If
                Else
                    EnemySupplyGone(i) = 0
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets FriendlySupply to 1 for areas reachable from the current regime's supply sources
    ''' through areas it owns, over narrow borders or shared seas, seeded from slots or
    ''' IsAreaSupplySource as in the enemy pass. When tround is above 0, it then cuts
    ''' CorpsTempStrength for groups standing outside supply, more sharply in later rounds. With
    ''' tlog set, it writes each area's result to the log.
    ''' </summary>
    Public Sub GetStrategyScore_FriendlySupply(ByVal tlog As Boolean, ByVal tround As Integer)

        Dim a As Integer
        Dim i, j, n, n2 As Integer
        Dim s As Integer
        Dim s2 As Integer
        Dim a2 As Integer
        Dim p2 As Integer

        If tlog = True Then
            AddLog("")
            AddLog("FRIENDLY SUPPLY")
            AddLog("")
        End If

        For i = 0 To AreaCount
            atemp(i) = 0
            atemp2(i) = 0
            FriendlySupply(i) = 0
        Next

        If game.Data.RuleVar(335) > 0 Then
            a = 0
            For n = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + (n * 4)) > 0 Then
                    If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + (n * 4)) > -1 Then
                        s = game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + (n * 4))
                        s2 = game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + (n * 4))
                        i = AreaMatrixWide(s, s2)
                        If i > 0 Then
                            If i > 0 And GetRegime(AreaOwner(i)) = GetGameDataTurn() Then
                                a = 1
                                atemp2(i) = 1
                                FriendlySupply(i) = 1
                            End If
                        End If
                        p2 = 0
                    End If
                End If
            Next
        Else
            For i = 0 To AreaCount
                If IsAreaSupplySource(i, game.Data.Turn) = True Then
                    a = 1
                    atemp2(i) = 1
                    FriendlySupply(i) = 1
                End If
            Next
        End If
        ' p2 starts at 0 in both branches, so the first pass expands ring 1, the sources; area 0
        ' is never expanded.
        Do Until a = 0
            a = 0
            p2 = p2 + 1
            For i = 1 To AreaCount
                If atemp2(i) = p2 Then
                    For s = 0 To AreaSupplyBorderCount(i)
                        n = AreaSupplyBorderEither(i, s)
                        If atemp2(n) = 0 Then
                            If (AreaNarrowBorder(i, n) > 0 Or AreaSeaConnect(i, n) = True) And i <> n Then
                                If GetRegime(AreaOwner(n)) = GetGameDataTurn() Then
                                    atemp2(n) = atemp2(i) + 1
                                    a = 1
                                    FriendlySupply(n) = 1
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Loop

        ' A group counts as heading into supply (a = 1) when its location is unsupplied but its
        ' target, if above 0, is supplied; such groups keep their strength in every round.
        If tround > 0 Then
            For i = 0 To GroupCounter
                a = 0
                If FriendlySupply(CorpsLoc(i)) = 0 Then
                    If CorpsTarget(i) > 0 Then
                        If FriendlySupply(CorpsTarget(i)) = 1 Then
                            a = 1
                        End If
                    End If
                End If
                ' Other groups in unsupplied areas lose strength from round 2: times 0.66 in round
                ' 2, 0.5 in round 3 and 0.33 from round 4 on, so 90 becomes 59, 45 or 30; round 1
                ' changes nothing.
                If a = 0 Then
                    If tround < 2 Then
                    Else
                        If tround = 2 Then
                            If FriendlySupply(CorpsLoc(i)) = 0 Then
                                CorpsTempStrength(i) = CInt(CorpsTempStrength(i) * 0.66)
                            End If
                        ElseIf tround = 3 Then
                            If FriendlySupply(CorpsLoc(i)) = 0 Then
                                CorpsTempStrength(i) = CInt(CorpsTempStrength(i) * 0.5)
                            End If
                        Else
                            If FriendlySupply(CorpsLoc(i)) = 0 Then
                                CorpsTempStrength(i) = CInt(CorpsTempStrength(i) * 0.33)
                            End If
                        End If
                    End If
                Else
                    If tround < 3 Then
                    Else
                        If tround = 2 Then
                            If FriendlySupply(CorpsLoc(i)) = 0 Then
                                CorpsTempStrength(i) = CInt(CorpsTempStrength(i) * 0.8)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Logs one line per area from 1 to AreaCount, showing 1 for supplied and 0 otherwise.
        If tlog = True Then
            For i = 1 To AreaCount
                AddLog(GetAreaName(i, True) & " = " & FriendlySupply(i).ToString)
            Next
        End If

    End Sub

#End Region

End Class
