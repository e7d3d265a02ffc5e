' Scores map hexes for the AI of one operational group and turns those scores into marker lists
' for ground, artillery, air and engineer units. GetTScore2 builds a hex score from scratch out of
' the hex's tArea category, the group HQ's attack style, roads, locations, victory points, the
' HQ's assigned areas, the advance axis and supply prognosis. GetTscore does not recompute
' anything: it reads a ready score matrix and can apply a river penalty. AddMarkers calls SetTArea
' first, then fills four freshly created lists using GetTscore, with one running id shared across
' them. Its local counter matrices record which hexes already hold a marker, so its two map passes
' do not add duplicates.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.math
Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns a stored hex score, read from the counterattack matrix or the normal matrix. When j
    ''' names a hex side (0 to 5) that has a river, the score is cut to a quarter, so an attack
    ''' across that side counts for less. For example, 200 with a river on side j gives 50.
    ''' </summary>
    Function GetTscore(ByVal ix As Integer, ByVal iy As Integer, Optional ByVal j As Integer = -1, Optional ByVal IsCounterAttack As Boolean = False, Optional ByVal MakeLog As Boolean = False) As Integer
        Dim ReturnValue As Integer
        If IsCounterAttack = True Then ReturnValue = TscoreCounterMatrix(ix, iy) Else ReturnValue = TscoreMatrix(ix, iy)
        If j > -1 Then
            ' CInt rounds half to even, so a stored 10 becomes 2 (from 2.5), not 3.
            If game.Data.MapObj(0).HexObj(ix, iy).RiverType(j) > -1 Then ReturnValue = CInt(ReturnValue * 0.25)
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Computes a hex score from scratch for the group HQ's attack style. A base value comes from
    ''' the tArea category. Only if that base is positive is it scaled by roads, locations, VP, the
    ''' HQ's assigned area centres, the advance axis and supply prognosis. Any attack style other
    ''' than 1, 2 or 3 leaves the base at 0, so the result is 0.
    ''' </summary>
    Function GetTScore2(ByVal ix As Integer, ByVal iy As Integer, Optional ByVal IsCounterAttack As Boolean = False, Optional ByVal MakeLog As Boolean = False) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim OpHQ As Integer
        Dim j2 As Integer
        Dim mapgridhexneighbour As Coordinate
        Dim mapgridhexneighbour2 As Coordinate
        Dim ReturnValue As Integer

        ReturnValue = 0

        ' The HQ here comes from TempGroupHQ, while AddMarkers uses GetGroupHQ for the same group.
        OpHQ = TempGroupHQ(OpGroup)

        If game.Data.UnitObj(OpHQ).AIAttackStyle = 3 Or game.Data.UnitObj(OpHQ).AIAttackStyle = 2 Then
            'initial score for AttackStyle 2+3
            If tArea(ix, iy) = 1 Then ReturnValue = 100
            ' Category 5 uses a fixed 100 for counterattacks, and otherwise the
            ' STRATEGY_MINIMUMEPATURN value as the base.
            If tArea(ix, iy) = 5 Then
                If IsCounterAttack Then
                    ReturnValue = 100
                Else
                    ReturnValue = STRATEGY_MINIMUMEPATURN
                End If
            End If
            If tArea(ix, iy) = 2 Then
                ' Category 2 hexes score only when the HQ has a defend area. Without one they stay
                ' 0 and skip all the scaling below.
                If game.Data.UnitObj(OpHQ).AIDefend > -1 Then
                    If IsCounterAttack Then
                        ReturnValue = 150
                    Else
                        ReturnValue = 25
                    End If
                End If
            End If
            If tArea(ix, iy) = 6 Then
                ReturnValue = 0
                ' Category 6 gets the largest counterattack base (225) but a low normal base (35).
                If IsCounterAttack Then ReturnValue = 225 Else ReturnValue = 35
            End If
            If tArea(ix, iy) = 3 Then
                ' Falls off with supply distance. Distance 0 gives 50, distance 1 gives 25, and
                ' distance 3 gives 12 (12.5 rounds half to even).
                ReturnValue = CInt(50 / (SupplyMatrixDistance(ix, iy) + 1))
            End If
            ' Any hex on the advance axis is floored at 100. The near-target block below can still
            ' overwrite this for tArea 0 hexes, because it runs afterwards.
            If AdvanceAxisMatrix(ix, iy) > 0 And ReturnValue < 100 Then
                ReturnValue = 100
            End If
            ' Hexes outside any target area but within ROLEARMOUR-1 steps of one get a base that
            ' shrinks with distance, keyed by the DistFromTArea value. For example, value 1 at
            ' distance 2 gives 100/2 = 50, and value 5 or 2 at distance 4 gives CInt(12.5) = 12.
            ' Counterattacks give these hexes nothing.
            If tArea(ix, iy) = 0 And DistToTArea(ix, iy) < ROLEARMOUR And DistToTArea(ix, iy) > 0 Then
                If IsCounterAttack = False Then
                    If DistFromTArea(ix, iy) = 1 Then
                        ReturnValue = CInt(100 / DistToTArea(ix, iy))
                    End If
                    If DistFromTArea(ix, iy) = 5 Then
                        ReturnValue = CInt(50 / DistToTArea(ix, iy))
                    End If
                    If DistFromTArea(ix, iy) = 2 Then
                        ReturnValue = CInt(50 / DistToTArea(ix, iy))
                    End If

                End If
            End If
            'ATTACKSTYLE 1
        Else
            ' Style 1 uses smaller, fixed bases and has no advance-axis floor.
            If game.Data.UnitObj(OpHQ).AIAttackStyle = 1 Then
                If tArea(ix, iy) = 2 Then ReturnValue = STRATEGY_MINIMUMEPATURN
                If tArea(ix, iy) = 6 Then ReturnValue = STRATEGY_MOVEDIVIDER
                ' The centre hex of the defend area is set to 100. This overrides the category
                ' values above, but the supply-distance rule below can still replace it if that
                ' hex is category 3.
                If game.Data.UnitObj(OpHQ).AIDefend > -1 And game.Data.UnitObj(OpHQ).AIDefend <= AreaCount Then
                    If AreaCenter(game.Data.UnitObj(OpHQ).AIDefend).x = ix Then
                        If AreaCenter(game.Data.UnitObj(OpHQ).AIDefend).y = iy Then
                            ReturnValue = 100
                        End If
                    End If
                End If

                ' Same shape as the style 2/3 rule but from 24. Distance 0 gives 24 and distance 1
                ' gives 12.
                If tArea(ix, iy) = 3 Then ReturnValue = CInt(24 / (SupplyMatrixDistance(ix, iy) + 1))

                ' Style 1 only rewards DistFromTArea values 6 and 2 near a target. For example,
                ' value 6 at distance 3 gives CInt(6.67) = 7.
                If tArea(ix, iy) = 0 And DistToTArea(ix, iy) < ROLEARMOUR And DistToTArea(ix, iy) > 0 Then
                    If IsCounterAttack = False Then
                        If DistFromTArea(ix, iy) = 6 Then
                            ReturnValue = CInt(20 / DistToTArea(ix, iy))
                        End If
                        If DistFromTArea(ix, iy) = 2 Then
                            ReturnValue = CInt(50 / DistToTArea(ix, iy))
                        End If
                    End If
                End If

            End If
        End If

        ' All scaling below is skipped for a zero base, so a zero-scored hex stays 0 whatever
        ' roads, VP or assignments it has.
        If ReturnValue > 0 Then

            ' For style 1 category 2 hexes: l records a road on any side of the hex itself, and m
            ' records a road on any side of any on-map neighbour.
            If game.Data.UnitObj(OpHQ).AIAttackStyle = 1 And tArea(ix, iy) = 2 Then
                'Look for road in enemy hex, or adjacent hexes.
                'If road in defend hex, weight * 1.5.
                'If road in adjacent hex, weight * 1.25.

                l = 0
                m = 0
                For i = 0 To 5
                    If game.Data.MapObj(0).HexObj(ix, iy).RoadType(i) > -1 Then
                        l = 1
                    End If
                    mapgridhexneighbour = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, i + 1)
                    If mapgridhexneighbour.onmap = True Then
                        For j = 0 To 5
                            If game.Data.MapObj(0).HexObj(mapgridhexneighbour.x, mapgridhexneighbour.y).RoadType(j) > -1 Then
                                m = 1
                            End If
                        Next j
                    End If
                Next i
                ' An own road wins over a neighbour road. It first raises the score to at least
                ' STRATEGY_MINIMUMEPATURN, then multiplies by 1.5. A neighbour road alone floors
                ' the score at 25 and then multiplies by 1.25 (25 becomes 31).
                If l = 1 Then
                    If ReturnValue < STRATEGY_MINIMUMEPATURN Then ReturnValue = STRATEGY_MINIMUMEPATURN
                    ReturnValue = CInt(ReturnValue * 1.5)
                Else
                    If m = 1 Then
                        If ReturnValue < 25 Then ReturnValue = 25
                        ReturnValue = CInt(ReturnValue * 1.25)
                    End If
                End If
            End If
            'raise value for location

            If game.Data.MapObj(0).HexObj(ix, iy).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(ix, iy, 0) = True Then
                ' A location or bridge gives ×1.5, and on a counterattack a further ×2.5 (×3.75 in
                ' all). Without either, each neighbour holding a location compounds ×1.25, rounded
                ' at every step. For example, 100 with two such neighbours becomes 125, then 156.
                ReturnValue = CInt(ReturnValue * 1.5)
                If IsCounterAttack Then ReturnValue = CInt(ReturnValue * 2.5)
            Else
                For i = 0 To 5
                    mapgridhexneighbour = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, i + 1)
                    If mapgridhexneighbour.onmap = True Then
                        If game.Data.MapObj(0).HexObj(mapgridhexneighbour.x, mapgridhexneighbour.y).Location > -1 Then
                            ReturnValue = CInt(ReturnValue * 1.25)
                            If IsCounterAttack Then ReturnValue *= 1
                        End If
                    End If
                Next i
            End If

            ' Locations are raised a second time here. A normal 100 on a location ends at 300
            ' (100, 150, 300), and a counterattack ends at 750.
            If game.Data.MapObj(0).HexObj(ix, iy).Location > -1 Then
                ReturnValue *= 2
            End If

            'raise value for VP

            If game.Data.MapObj(0).HexObj(ix, iy).VP > 0 Or (game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(ix, iy) > 0) Then
                ' j is reused as the sum of the hex's own VP and the regime's AI VP value for that
                ' hex.
                j = game.Data.MapObj(0).HexObj(ix, iy).VP + (game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(ix, iy))

                ' Above-average VP multiplies by 2 plus the ratio to AverageVP. For example, j =
                ' 30 with AverageVP = 10 gives ×5. Any other VP hex is just doubled.
                If j > AverageVP And ReturnValue > 0 Then
                    ReturnValue = CInt(ReturnValue * (2 + (j / AverageVP)))
                Else
                    ReturnValue *= 2
                End If

            End If

            'Raise value if AIAttack hex
            j = game.Data.UnitObj(OpHQ).AIAttack
            ' Each of the four HQ assignments (attack, defend, followup, fallback) whose area
            ' centre is this hex doubles the score and adds 200 (style 1) or 1000 (other styles).
            ' The checks compound, so a hex that is both attack and defend centre for style 2
            ' turns 50 into 1100 and then 3200.
            If j > -1 And j <= AreaCount Then
                If AreaCenter(j).x = ix And AreaCenter(j).y = iy Then
                    If game.Data.UnitObj(OpHQ).AIAttackStyle = 1 Then
                        ReturnValue = ReturnValue * 2 + 200
                    Else
                        ReturnValue = ReturnValue * 2 + 1000
                    End If
                End If
            End If
            'Raise value if AIDefend hex
            j = game.Data.UnitObj(OpHQ).AIDefend
            If j > -1 And j <= AreaCount Then
                If AreaCenter(j).x = ix And AreaCenter(j).y = iy Then
                    If game.Data.UnitObj(OpHQ).AIAttackStyle = 1 Then
                        ReturnValue = ReturnValue * 2 + 200
                    Else
                        ReturnValue = ReturnValue * 2 + 1000
                    End If
                End If
            End If
            'Raise value if AIFollowup hex
            j = game.Data.UnitObj(OpHQ).AIFollowup
            If j > -1 And j <= AreaCount Then
                If AreaCenter(j).x = ix And AreaCenter(j).y = iy Then
                    If game.Data.UnitObj(OpHQ).AIAttackStyle = 1 Then
                        ReturnValue = ReturnValue * 2 + 200
                    Else
                        ReturnValue = ReturnValue * 2 + 1000
                    End If
                End If
            End If
            'Raise value if AIFallback hex
            j = game.Data.UnitObj(OpHQ).AIFallback
            If j > -1 And j <= AreaCount Then
                If AreaCenter(j).x = ix And AreaCenter(j).y = iy Then
                    If game.Data.UnitObj(OpHQ).AIAttackStyle = 1 Then
                        ReturnValue = ReturnValue * 2 + 200
                    Else
                        ReturnValue = ReturnValue * 2 + 1000
                    End If
                End If
            End If

            ' Style 3 scales by the advance-axis value: 0 halves, 1 doubles, 2 gives ×1.8, and 3
            ' or more gives ×1.6. Negative axis values are left unchanged.
            If game.Data.UnitObj(OpHQ).AIAttackStyle = 3 Then
                'uninteresting areas get tScore = 0.5 * tScore
                If AdvanceAxisMatrix(ix, iy) = 0 Then
                    ReturnValue = CInt(ReturnValue * 0.5)
                End If
                'advance axis = 1 doubles tScore
                If AdvanceAxisMatrix(ix, iy) = 1 Then
                    ReturnValue *= 2
                End If
                'advance axis = 2 gets tScore increased by 1.8
                If AdvanceAxisMatrix(ix, iy) = 2 Then
                    ReturnValue = CInt(ReturnValue * 1.8)
                End If
                'hexes in the deep interior: tScore = tScore * 1.6
                If AdvanceAxisMatrix(ix, iy) >= 3 Then
                    ReturnValue = CInt(ReturnValue * 1.6)
                End If
            Else
                ' Style 2 weights the axis more strongly: 0 gives ×1.25, 1 gives ×4, 2 gives ×3,
                ' and 3 or more gives ×1.5. Style 1 gets no axis scaling.
                If game.Data.UnitObj(OpHQ).AIAttackStyle = 2 Then
                    'uninteresting hexes get tScore * 1.25
                    If AdvanceAxisMatrix(ix, iy) = 0 Then
                        ReturnValue = CInt(ReturnValue * 1.25)
                    End If
                    'advance Axis = 1 boosts tScore by factor 4
                    If AdvanceAxisMatrix(ix, iy) = 1 Then
                        ReturnValue *= 4
                    End If
                    'advance axis = 2 boosts tScore by factor 3
                    If AdvanceAxisMatrix(ix, iy) = 2 Then
                        ReturnValue *= 3
                    End If
                    'all areas further in advance get tScore * 1.5
                    If AdvanceAxisMatrix(ix, iy) >= 3 Then
                        ReturnValue = CInt(ReturnValue * 1.5)
                    End If
                Else
                    If game.Data.UnitObj(OpHQ).AIAttackStyle = 1 Then
                    End If
                End If
            End If

            ' On a counterattack, hexes with axis value 0 are doubled on top of the style factor.
            If IsCounterAttack Then
                If AdvanceAxisMatrix(ix, iy) = 0 Then
                    ReturnValue *= 2
                End If
            End If

            ' The supply prognosis is compared with rule variables 53, 52 and 51, in that order,
            ' and only the first one it exceeds applies. Exceeding 53 zeroes the score, exceeding
            ' 52 gives ×0.75, and exceeding 51 halves it.
            If game.Data.RuleVar(53) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                ReturnValue = 0
            Else
                If game.Data.RuleVar(52) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                    ReturnValue = CInt(ReturnValue * 0.75)
                Else
                    If game.Data.RuleVar(51) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                        ReturnValue = CInt(ReturnValue * 0.5)
                    End If
                End If
            End If

        End If

        ' The log line is written whenever MakeLog is set, including when the score is 0.
        If MakeLog = True Then
            AddLog("Final score = " & Str(ReturnValue))
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Rebuilds the marker lists for OpGroup. Markers record a source hex, an optional target hex,
    ''' a type code and a score. Air markers come first: the corps' own airfields are ranked into
    ''' TempList, and that list is reused later when enemy hexes are found. Engineer markers go on
    ''' unbridged river crossings of roads. Two full map passes then add ground and artillery
    ''' markers. The variable j serves as a running id across every list.
    ''' </summary>
    Sub AddMarkers()
        Dim i As Integer
        Dim j As Integer
        Dim advx As Integer
        Dim CorpIndex As Integer
        Dim TempScore As Integer
        Dim TempScore2 As Integer
        Dim SelfCleanupCounter As Integer
        ' VB array bounds are inclusive, so each matrix covers indices 0 to MapWidth and 0 to
        ' MapHeight. UnitCounterMatrix and ArtyCounterMatrix count markers placed per hex, and the
        ' passes below use them to avoid adding markers twice.
        Dim UnitCounterMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim airmarkerxcount(,) As Integer
        Dim ArtyCounterMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim artymarkerfilter(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim armourmarkerfilter(,) As Integer
        Dim airmarkerfilter(,) As Integer
        Dim TempList As SimpleList
        Dim x As Integer
        Dim y As Integer
        Dim EnemyInArea() As Boolean
        Dim PathCounter As Integer
        Dim EnemyCounter As Integer
        Dim Proceed As Integer
        Dim CorpsHQ As Integer
        Dim ClosestUnit As Integer
        Dim tempcoord As Coordinate
        Dim tempcoord2 As Coordinate
        Dim mapgridhexneighbour2 As Coordinate
        Dim j2 As Integer
        ReDim airmarkerxcount(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim armourmarkerfilter(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim airmarkerfilter(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        TempList = New SimpleList
        ' The lists are replaced, not appended to, so markers from an earlier call are dropped.
        MarkerList = New SimpleList
        ArtMarkerList = New SimpleList
        AirMarkerList = New SimpleList
        EngineerMarkerList = New SimpleList

        ' Must run before the passes below, which read tArea for every hex.
        SetTArea()

        CorpsHQ = GetGroupHQ(OpGroup)
        ' Flags each hex that holds a listed moving unit by its TempCategory: 1 sets the artillery
        ' filter, 2 and 5 set the armour filter, and 3 sets the air filter. These flags make the
        ' passes treat such hexes as marker hexes even outside target areas.
        For i = 1 To MoveMatrixCounter
            If game.Data.UnitObj(MoveMatrixUnit(i)).TempCategory = 1 Then
                artymarkerfilter(game.Data.UnitObj(MoveMatrixUnit(i)).X, game.Data.UnitObj(MoveMatrixUnit(i)).Y) = 1
            Else
                If game.Data.UnitObj(MoveMatrixUnit(i)).TempCategory = 2 Then
                    armourmarkerfilter(game.Data.UnitObj(MoveMatrixUnit(i)).X, game.Data.UnitObj(MoveMatrixUnit(i)).Y) = 1
                Else
                    If game.Data.UnitObj(MoveMatrixUnit(i)).TempCategory = 5 Then
                        armourmarkerfilter(game.Data.UnitObj(MoveMatrixUnit(i)).X, game.Data.UnitObj(MoveMatrixUnit(i)).Y) = 1
                    Else
                        If game.Data.UnitObj(MoveMatrixUnit(i)).TempCategory = 3 Then
                            airmarkerfilter(game.Data.UnitObj(MoveMatrixUnit(i)).X, game.Data.UnitObj(MoveMatrixUnit(i)).Y) = 1
                        End If
                    End If
                End If
            End If
        Next

        'add airmarkers
        i = 0

        If CorpsHQ > -1 Then
            ' Flags area indices 0 to 999.
            ReDim EnemyInArea(999)
            EnemyCounter = -1
            PathCounter = -1
            ' PathCounter first holds the area used for bordering. Later assignments overwrite
            ' earlier ones, so fallback wins over defend, and defend wins over attack.
            If game.Data.UnitObj(CorpsHQ).AIAttack > -1 Then
                PathCounter = game.Data.UnitObj(CorpsHQ).AIAttack
            End If
            If game.Data.UnitObj(CorpsHQ).AIDefend > -1 Then
                PathCounter = game.Data.UnitObj(CorpsHQ).AIDefend
            End If
            If game.Data.UnitObj(CorpsHQ).AIFallback > -1 Then
                PathCounter = game.Data.UnitObj(CorpsHQ).AIFallback
            End If
            ' Marks every area that borders the chosen area. Airfields in those areas qualify
            ' below.
            If PathCounter > -1 Then
                For i = 0 To AreaCount
                    If AreaBorder(PathCounter, i) > 0 Then
                        EnemyCounter = EnemyCounter + 1
                        EnemyInArea(i) = True
                    End If
                Next i
            End If
            i = 0
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    Proceed = 0
                    ' Only airfields in hexes held by the current regime are considered.
                    If game.HandyFunctionsObj.IsHexAirfield(x, y, 0) = True And GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                        If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                            If AreaMatrixNarrow(x, y) = game.Data.UnitObj(CorpsHQ).AIDefend Then Proceed = 1
                            If AreaMatrixNarrow(x, y) = game.Data.UnitObj(CorpsHQ).AIAttack Then Proceed = 1
                            If AreaMatrixNarrow(x, y) = game.Data.UnitObj(CorpsHQ).AIFallback Then Proceed = 1
                            If airmarkerfilter(x, y) > 0 Then
                                Proceed = 1
                            End If
                            If AreaMatrixNarrow(x, y) > -1 Then
                                If EnemyInArea(AreaMatrixNarrow(x, y)) = True Then Proceed = 1
                            End If
                            ' An airfield outside any area is dropped, unless an air unit stands
                            ' on it, since the check below also accepts the air filter.
                            If AreaMatrixNarrow(x, y) < 0 Then Proceed = 0
                            ' Area 0 is excluded by the > 0 test, so it can only qualify through
                            ' the earlier rules.
                            If AreaMatrixNarrow(x, y) > 0 And game.Data.UnitObj(CorpsHQ).AIDefend > -1 Then
                                If AreaSteps(AreaMatrixNarrow(x, y), game.Data.UnitObj(CorpsHQ).AIDefend) <= 2 Then Proceed = 1
                            End If
                            If Proceed = 1 Or airmarkerfilter(x, y) > 0 Then
                                tempcoord = GetAverageCorpsUnitCoord(OpGroup, -1, False)
                                ' PathCounter is now reused as a ranking key: the distance to the
                                ' average position of the corps' units, floored at
                                ' STRATEGY_MOVEDIVIDER.
                                PathCounter = game.HandyFunctionsObj.Distance(x, y, 0, tempcoord.x, tempcoord.y, 0, 9999)
                                If PathCounter <= STRATEGY_MOVEDIVIDER Then
                                    PathCounter = STRATEGY_MOVEDIVIDER
                                End If
                                If AreaMatrixNarrow(x, y) > -1 Then
                                    ' Adds a penalty of 1000 per step of nearness when the area's
                                    ' closest enemy is under 9 away. With ROLEARMOUR at 5, for
                                    ' instance, an enemy 2 away adds 3000.
                                    If AreaClosestEnemy(AreaMatrixNarrow(x, y)) < 9 Then PathCounter = PathCounter + (ROLEARMOUR - AreaClosestEnemy(AreaMatrixNarrow(x, y))) * 1000
                                End If
                                ' The second average is taken with category argument 3, and its
                                ' distance is added only when that average lies on the map.
                                tempcoord = GetAverageCorpsUnitCoord(OpGroup, 3, False)
                                If tempcoord.onmap = True Then
                                    PathCounter = PathCounter + game.HandyFunctionsObj.Distance(x, y, 0, tempcoord.x, tempcoord.y, 0, 9999)
                                End If
                                i = i + 1
                                ' Data1 and Data2 hold the airfield coordinates, and the key goes
                                ' in as the weight that TempList.Sort orders on.
                                TempList.Add(i, PathCounter, x, y, 0, 0, 0, True)
                            End If
                        End If
                    End If
                Next y
            Next x
        End If
        TempList.Sort()
        ' TempList.Counter is the last used index (-1 when empty), so this takes at most the first
        ' six sorted airfields, and none when the list is empty.
        For i = 0 To Min(5, TempList.Counter)
            j = j + 1
            ' These are standing airfield markers without a target (-1, -1), scored by the
            ' airfield hex itself.
            TempScore = GetTscore(TempList.Data1(i), TempList.Data2(i))
            AirMarkerList.Add(j, 1, TempList.Data1(i), TempList.Data2(i), -1, -1, TempScore, True)
        Next i

        'add engineermarkers
        If CorpsEngineer(OpGroup) = True Then
            ' Candidate hexes are OpGroup's supply sources at distance 0, or any hex with an
            ' advance-axis value of 0 or more.
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    advx = 0
                    If SupplyMatrix(x, y) = OpGroup And SupplyMatrixDistance(x, y) = 0 Then
                        advx = 1
                    End If
                    If AdvanceAxisMatrix(x, y) >= 0 Then advx = 1
                    If advx = 1 Then
                        For CorpIndex = 0 To 5
                            tempcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, CorpIndex + 1)
                            If tempcoord.onmap = True Then
                                ' A side with both road and river but no bridge becomes an
                                ' engineer marker. Its type is 6, it runs from the hex to the
                                ' neighbour across that side, and its score is fixed at 100.
                                If game.Data.MapObj(0).HexObj(x, y).RoadType(CorpIndex) > -1 And game.Data.MapObj(0).HexObj(x, y).RiverType(CorpIndex) > -1 Then
                                    If game.Data.MapObj(0).HexObj(x, y).Bridge(CorpIndex) = False Then
                                        advx = 0
                                        If SupplyMatrix(x, y) = OpGroup And SupplyMatrixDistance(x, y) = 0 Then
                                            advx = 1
                                        End If
                                        If AdvanceAxisMatrix(x, y) >= 0 Then advx = 1
                                        If advx = 1 Then
                                            j = j + 1
                                            EngineerMarkerList.Add(j, 6, x, y, tempcoord.x, tempcoord.y, 100, True)
                                        End If
                                    End If
                                End If
                            End If
                        Next CorpIndex
                    End If
                Next y
            Next x
        End If



        ' Pass 0 handles enemy hexes and the hexes inside target or filter areas. Pass 1 adds
        ' fill-in markers for the remaining hexes, using the counters pass 0 left behind. Hexes
        ' inside target or filter areas are visited again in pass 1, and the counter checks stop
        ' them from getting duplicate own-hex markers.
        For SelfCleanupCounter = 0 To 1

            'add markers
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    ' Hexes in a target area, or holding a filtered unit, take the first branch.
                    ' All other hexes are only scored in pass 1.
                    If tArea(x, y) > 0 Or artymarkerfilter(x, y) > 0 Or (armourmarkerfilter(x, y) > 0 Or airmarkerfilter(x, y) > 0) Then
                        ' Occupied hexes in pass 0 are handled only when hostile. Occupied
                        ' friendly hexes wait until pass 1, where they reach the own-unit branch.
                        If game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 And SelfCleanupCounter = 0 Then
                            If game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime) = True Then
                                ' Enemy hexes need at least one ranked airfield before any air
                                ' marker is added.
                                If TempList.Counter > -1 Then
                                    ' A reconned enemy hex is targeted from up to the first three
                                    ' ranked airfields, each with the enemy hex's score. The third
                                    ' airfield's use is counted in airmarkerxcount.
                                    If game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 Then
                                        j = j + 1
                                        TempScore = GetTscore(x, y)
                                        AirMarkerList.Add(j, 1, TempList.Data1(0), TempList.Data2(0), x, y, TempScore, True)
                                        If TempList.Counter > 0 Then
                                            j = j + 1
                                            AirMarkerList.Add(j, 1, TempList.Data1(1), TempList.Data2(1), x, y, TempScore, True)
                                        End If
                                        If TempList.Counter > 1 Then
                                            j = j + 1
                                            AirMarkerList.Add(j, 1, TempList.Data1(2), TempList.Data2(2), x, y, TempScore, True)
                                        End If
                                        ' The same Counter > 1 test guards the index 2 access, so
                                        ' the count changes only when a third airfield exists.
                                        If TempList.Counter > 1 Then airmarkerxcount(TempList.Data1(2), TempList.Data2(2)) = airmarkerxcount(TempList.Data1(2), TempList.Data2(2)) + 1
                                    Else
                                        ' For an unreconned enemy, the third airfield gets one
                                        ' untargeted marker. This happens only if that airfield
                                        ' has not yet been counted, so it is added at most once.
                                        If TempList.Counter > 1 AndAlso airmarkerxcount(TempList.Data1(2), TempList.Data2(2)) = 0 Then
                                            j = j + 1
                                            TempScore = GetTscore(TempList.Data1(2), TempList.Data2(2))
                                            AirMarkerList.Add(j, 1, TempList.Data1(2), TempList.Data2(2), -1, -1, TempScore, True)
                                            airmarkerxcount(TempList.Data1(2), TempList.Data2(2)) = airmarkerxcount(TempList.Data1(2), TempList.Data2(2)) + 1
                                        End If
                                    End If
                                End If
                                ' Neighbour direction i matches hex side i-1, which is why
                                ' GetTscore gets i-1 for the river penalty on the side facing the
                                ' attacker.
                                For i = 1 To 6
                                    tempcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                                    If tempcoord.onmap = True Then
                                        ' Attack positions must be empty or held by the current
                                        ' regime, and must not be sea.
                                        If game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).UnitCounter = -1 Or GetRegime(game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).Regime) = GetGameDataTurn() Then
                                            If Not (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).LandscapeType).IsSea) Then
                                                ' Averages the enemy hex score (with the river
                                                ' penalty on that side) and the neighbour's score.
                                                ' For example, 200 with a river gives 50, and with a
                                                ' neighbour at 100 the average is 75.
                                                TempScore = CInt((GetTscore(x, y, i - 1) + GetTscore(tempcoord.x, tempcoord.y)) / 2)
                                                If TempScore > 0 Then
                                                    j = j + 1
                                                    MarkerList.Add(j, 1, tempcoord.x, tempcoord.y, x, y, TempScore, True)
                                                    UnitCounterMatrix(x, y) = UnitCounterMatrix(x, y) + 1
                                                    ' The artillery copy carries 66% of the score: 75
                                                    ' gives 49.5, which rounds half to even to 50. Both
                                                    ' counters are raised at the enemy hex (x, y), not
                                                    ' at the attack position.
                                                    ArtMarkerList.Add(j, 1, tempcoord.x, tempcoord.y, x, y, CInt((TempScore * 0.66)), True)


                                                    ArtyCounterMatrix(x, y) = ArtyCounterMatrix(x, y) + 1
                                                    'also check for "second layer" around the target
                                                    TempScore = GetTscore(x, y, i - 1)
                                                    ' Adds artillery positions two steps from the enemy,
                                                    ' reached through this attack position, using only
                                                    ' the side-penalised enemy score. A hex reachable
                                                    ' through several attack positions gets one entry
                                                    ' per route.
                                                    For j2 = 1 To 6
                                                        mapgridhexneighbour2 = game.HandyFunctionsObj.HexNeighbour(tempcoord.x, tempcoord.y, 0, j2)
                                                        If mapgridhexneighbour2.onmap = True Then
                                                            ' Keeps only second-layer hexes at exactly distance
                                                            ' 2 from the enemy, so the enemy's own ring is
                                                            ' skipped.
                                                            If game.HandyFunctionsObj.Distance(x, y, 0, mapgridhexneighbour2.x, mapgridhexneighbour2.y, 0, 9999) = 2 Then
                                                                If GetRegime(game.Data.MapObj(0).HexObj(mapgridhexneighbour2.x, mapgridhexneighbour2.y).Regime) = GetGameDataTurn() Or (game.Data.MapObj(0).HexObj(mapgridhexneighbour2.x, mapgridhexneighbour2.y).UnitCounter = -1) Then
                                                                    If Not (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(mapgridhexneighbour2.x, mapgridhexneighbour2.y).LandscapeType).IsSea) Then
                                                                        j = j + 1
                                                                        ArtMarkerList.Add(j, 1, mapgridhexneighbour2.x, mapgridhexneighbour2.y, x, y, TempScore, True)
                                                                        ArtyCounterMatrix(mapgridhexneighbour2.x, mapgridhexneighbour2.y) = ArtyCounterMatrix(mapgridhexneighbour2.x, mapgridhexneighbour2.y) + 1
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next j2

                                                End If
                                            End If
                                        End If
                                    End If
                                Next i
                            End If
                        Else
                            ' Only the first unit in the hex decides whether it belongs to this
                            ' corps. Any filter flag on the hex is enough to qualify it as well.
                            ClosestUnit = game.Data.MapObj(0).HexObj(x, y).UnitList(0)
                            If game.Data.UnitObj(ClosestUnit).AIGroup = OpGroup Or _
                                (game.Data.UnitObj(ClosestUnit).HQ = CorpsHQ Or ClosestUnit = CorpsHQ Or (((airmarkerfilter(x, y) > 0 Or artymarkerfilter(x, y) > 0) Or armourmarkerfilter(x, y) > 0))) Then
                                TempScore = GetTscore(x, y)
                                ' Type 5 is a hold-in-place marker on the unit's own hex. The
                                ' counter checks keep it to one per hex across both passes.
                                If artymarkerfilter(x, y) > 0 And UnitCounterMatrix(x, y) = 0 Then
                                    j = j + 1
                                    MarkerList.Add(j, 5, x, y, -1, -1, TempScore, True)
                                    UnitCounterMatrix(x, y) = UnitCounterMatrix(x, y) + 1
                                End If
                                ' The armour-filter artillery marker uses half the hex score.
                                If armourmarkerfilter(x, y) > 0 And ArtyCounterMatrix(x, y) = 0 Then
                                    TempScore = CInt(TempScore / 2)
                                    j = j + 1
                                    ArtMarkerList.Add(j, 5, x, y, -1, -1, TempScore, True)
                                    ArtyCounterMatrix(x, y) = ArtyCounterMatrix(x, y) + 1
                                End If
                            End If
                        End If

                    Else


                        ' In pass 1, Proceed = 0 means the hex may get a fill-in marker.
                        ' Locations, bridges and roads always stay eligible. Other terrain is
                        ' eligible only if it is not landscape type 6, not sea, and no neighbour
                        ' already holds a unit marker.
                        If SelfCleanupCounter = 1 Then
                            Proceed = 0
                            TempScore2 = 0
                            If (game.Data.MapObj(0).HexObj(x, y).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(x, y, 0)) Then
                                Proceed = 0
                            ElseIf game.HandyFunctionsObj.HasHexRoad(x, y, 0) Then
                                Proceed = 0
                            Else
                                Proceed = 0
                                If game.Data.MapObj(0).HexObj(x, y).LandscapeType = 6 Then Proceed = 1
                                'sea check
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then Proceed = 1
                                For i = 1 To 6
                                    tempcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                                    If tempcoord.onmap = True Then
                                        ' For style 1, a neighbouring VP hex makes the hex
                                        ' eligible and stops the neighbour scan, even if an
                                        ' earlier neighbour had blocked it.
                                        If game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).VP > 0 AndAlso CorpsHQ > -1 AndAlso game.Data.UnitObj(CorpsHQ).AIAttackStyle = 1 Then
                                            Proceed = 0
                                            Exit For
                                        Else
                                            ' A neighbour that already holds a unit marker blocks
                                            ' this hex from fill-in markers.
                                            If UnitCounterMatrix(tempcoord.x, tempcoord.y) > 0 Then
                                                Proceed = 1
                                                For j2 = 1 To 6
                                                    tempcoord2 = game.HandyFunctionsObj.HexNeighbour(tempcoord.x, tempcoord.y, 0, j2)
                                                    If tempcoord2.onmap = True Then
                                                        If Not (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).LandscapeType).IsSea) Then
                                                            If UnitCounterMatrix(tempcoord2.x, tempcoord2.y) > 0 Then
                                                                Proceed = 1
                                                            End If
                                                        End If
                                                    End If
                                                Next j2
                                            End If
                                        End If
                                    End If
                                Next i
                            End If
                            ' The defend and fallback area centres are always made eligible if
                            ' they have no unit marker yet. TempScore2 = 1 records this, so they
                            ' are marked even outside style 1.
                            If CorpsHQ > -1 Then
                                If game.Data.UnitObj(CorpsHQ).AIDefend > -1 Then
                                    If x = AreaCenter(game.Data.UnitObj(CorpsHQ).AIDefend).x Then
                                        If y = AreaCenter(game.Data.UnitObj(CorpsHQ).AIDefend).y Then
                                            If UnitCounterMatrix(x, y) = 0 Then
                                                Proceed = 0
                                                TempScore2 = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            If CorpsHQ > -1 Then
                                If game.Data.UnitObj(CorpsHQ).AIFallback > -1 Then
                                    If x = AreaCenter(game.Data.UnitObj(CorpsHQ).AIFallback).x Then
                                        If y = AreaCenter(game.Data.UnitObj(CorpsHQ).AIFallback).y Then
                                            If UnitCounterMatrix(x, y) = 0 Then
                                                Proceed = 0
                                                TempScore2 = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Fill-in markers use half the hex score.
                            If Proceed = 0 Then
                                TempScore = CInt(GetTscore(x, y) / 2)
                                If TempScore > 0 Then
                                    ' j advances whenever the halved score is positive, even if no
                                    ' marker is added below. Ids can therefore have gaps.
                                    j = j + 1
                                    ' Friendly or empty hexes get a type 3 marker in both lists,
                                    ' but only with no unit marker yet, and only for the defend or
                                    ' fallback centres or under style 1.
                                    If game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime) = False Then
                                        If UnitCounterMatrix(x, y) = 0 Then
                                            If TempScore2 = 1 OrElse (CorpsHQ > -1 AndAlso game.Data.UnitObj(CorpsHQ).AIAttackStyle = 1) Then
                                                MarkerList.Add(j, 3, x, y, -1, -1, TempScore, True)
                                                UnitCounterMatrix(x, y) = UnitCounterMatrix(x, y) + 1
                                                ArtMarkerList.Add(j, 3, x, y, -1, -1, TempScore, True)
                                                ArtyCounterMatrix(x, y) = ArtyCounterMatrix(x, y) + 1
                                            End If
                                        End If
                                    Else
                                        ' Hostile hexes with no artillery marker get a type 2 unit
                                        ' marker. Style 3 also adds a matching type 2 artillery
                                        ' marker.
                                        If ArtyCounterMatrix(x, y) = 0 Then
                                            MarkerList.Add(j, 2, x, y, -1, -1, TempScore, True)
                                            UnitCounterMatrix(x, y) = UnitCounterMatrix(x, y) + 1
                                            If CorpsHQ > -1 AndAlso game.Data.UnitObj(CorpsHQ).AIAttackStyle = 3 Then
                                                ArtMarkerList.Add(j, 2, x, y, -1, -1, TempScore, True)
                                                ArtyCounterMatrix(x, y) = ArtyCounterMatrix(x, y) + 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next y
            Next x
        Next
    End Sub

End Class
