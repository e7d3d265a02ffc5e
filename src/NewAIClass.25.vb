' Builds the AI's movement picture for the operational group OpGroup. It produces cost grids for
' the group's own units, reach grids for nearby enemy units, a map of target zones around the
' group HQ's areas, and lists of artillery and air units for a strike on one hex. Own units get
' slots 1..MoveMatrixCounter in the MoveMatrix arrays, and enemies get slots 1..EnemyMatrixCounter
' in the EnemyMatrix arrays; each unit's TempSlot points back at its slot. Every grid is filled by
' MakeMovePrediction3 into game.EditObj.TempValue(0) and TempCameFrom(0) and copied out at once.
' SetTArea must run before SetEnemyMatrixUnits, and MakeMoveMatrix before the marker lookups.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass
	
	''' <summary>
	''' Adds to TempUnitList the group's category-2 units that stand within two neighbour steps of
	''' hex (x,y), are assigned to a marker aimed at (x,y), and have a lowest AP of at least
	''' ROLEARMOUR. The list is extended in place, and units already in it stay as they are.
	''' </summary>
	Public Function JoinUnitsArtilleryAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim j As Integer
        Dim i As Integer
        Dim n As Integer
        Dim k As Coordinate
        Dim l As Coordinate
        Dim newdefend As Boolean

        'prehexattack bombard
        For i = 1 To 6
            ' Walking the neighbours of each neighbour reaches the target hex itself, its six
            ' neighbours and the ring two steps out. Most of these hexes are reached several
            ' times, so the same unit is met repeatedly.
            k = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
            If k.onmap = True Then
                For j = 1 To 6
                    l = game.HandyFunctionsObj.HexNeighbour(k.x, k.y, 0, j)
                    If l.onmap = True Then
                        ' Every unit is scanned for each of up to 36 hexes, so the work grows with
                        ' 36 times the unit count.
                        For n = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(n).PreDef = -1 Then
                                If game.Data.UnitObj(n).X = l.x And game.Data.UnitObj(n).Y = l.y Then
                                    ' IsUnitPartOfMarker also requires the unit to belong to the
                                    ' regime whose turn it is. TempSlot > -1 means the unit was
                                    ' given a slot.
                                    If IsUnitPartOfMarker(n, x, y) = True And game.Data.UnitObj(n).TempSlot > -1 Then
                                        If game.Data.UnitObj(n).AIGroup = OpGroup Then
                                            If game.Data.UnitObj(n).TempCategory = 2 Then
                                                ' ROLEARMOUR serves here only as a numeric AP
                                                ' threshold; units whose lowest AP falls below it
                                                ' are left out.
                                                If game.HandyFunctionsObj.GetLowestAp(n, False) >= ROLEARMOUR And game.HandyFunctionsObj.Distance(k.x, k.y, 0, x, y, 0, 9999) <= 2 Then
                                                    ' The CheckIfPresent test keeps each unit listed
                                                    ' once even though the two-step walk visits its hex
                                                    ' more than once.
                                                    If TempUnitList.CheckIfPresent(n) = False Then TempUnitList.add(n, -1)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next n
                    End If
                Next j
            End If
        Next i

    End Function

    ''' <summary>
    ''' Adds to TempUnitList the group's category-3 units whose marker targets (x,y) and whose
    ''' remaining air AP covers the trip from their own hex to the target at their slowest air
    ''' speed. Unlike the artillery version, these units are not limited to hexes near the target.
    ''' </summary>
    Public Function JoinUnitsAirAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim n As Integer
        Dim j As Integer
        Dim k As Integer
        Dim r As Integer
        Dim newdefend As Boolean

        For n = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(n).PreDef = -1 Then
                If IsUnitPartOfMarker(n, x, y) = True And game.Data.UnitObj(n).TempSlot > -1 Then
                    If game.Data.UnitObj(n).AIGroup = OpGroup Then
                        If game.Data.UnitObj(n).TempCategory = 3 Then
                            ' Multiplication binds first, and VB then evaluates the
                            ' equal-precedence comparisons left to right, so this reads (AP <
                            ' distance × speed) = False, that is AP ≥ distance × speed. Example: 5
                            ' hexes at speed 10 needs 50, so a unit with 60 AP is added and one
                            ' with 40 is not.
                            If game.HandyFunctionsObj.GetLowestAirAp(n) < game.HandyFunctionsObj.Distance(game.Data.UnitObj(n).X, game.Data.UnitObj(n).Y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(n) = False Then
                                If TempUnitList.CheckIfPresent(n) = False Then TempUnitList.add(n, -1)
                            End If
                        End If
                    End If
                End If
            End If
        Next n

    End Function
	
	''' <summary>
	''' Reports whether unit unr of the current regime holds a MoveMatrix slot whose marker points
	''' at (x,y). The marker list is chosen by TempCategory: 1 uses MarkerList, 2 and 5 use
	''' ArtMarkerList, 3 uses AirMarkerList, and 4 uses EngineerMarkerList when it has entries,
	''' otherwise MarkerList. Any other category never matches.
	''' </summary>
	Function IsUnitPartOfMarker(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim i As Integer
        ' MakeMoveMatrix only gives slots to units of the regime whose turn it is, so other
        ' regimes are rejected before the slot scan.
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
            IsUnitPartOfMarker = False
            Exit Function
        End If
        ' Slots are 1-based up to MoveMatrixCounter. A slot that does not match lets the loop go
        ' on, and when nothing matches the function returns its default False.
        For i = 1 To MoveMatrixCounter
            If MoveMatrixUnit(i) = unr Then
                ' -1 means the slot has no marker; MakeMoveMatrix starts every slot at -1.
                If MoveMatrixUnitMarker(i) > -1 Then
                    If game.Data.UnitObj(unr).TempCategory = 1 Then
                        ' An index beyond the list's Counter ends the search with False instead of
                        ' reading past the list.
                        If MoveMatrixUnitMarker(i) > MarkerList.Counter Then
                            IsUnitPartOfMarker = False
                            Exit Function
                        End If
                        ' The match uses Data3/Data4 of the marker entry, while MarkerHasCoord
                        ' returns Data1/Data2 of the same entry.
                        If MarkerList.Data3(MoveMatrixUnitMarker(i)) = x Then
                            If MarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                                IsUnitPartOfMarker = True
                                Exit Function
                            End If
                        End If
                    ElseIf game.Data.UnitObj(unr).TempCategory = 2 Or game.Data.UnitObj(unr).TempCategory = 5 Then
                        If MoveMatrixUnitMarker(i) > ArtMarkerList.Counter Then
                            IsUnitPartOfMarker = False
                            Exit Function
                        End If
                        If ArtMarkerList.Data3(MoveMatrixUnitMarker(i)) = x Then
                            If ArtMarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                                IsUnitPartOfMarker = True
                                Exit Function
                            End If
                        End If
                    ElseIf game.Data.UnitObj(unr).TempCategory = 3 Then
                        If MoveMatrixUnitMarker(i) > AirMarkerList.Counter Then
                            IsUnitPartOfMarker = False
                            Exit Function
                        End If
                        If AirMarkerList.Data3(MoveMatrixUnitMarker(i)) = x Then
                            If AirMarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                                IsUnitPartOfMarker = True
                                Exit Function
                            End If
                        End If
                    ElseIf game.Data.UnitObj(unr).TempCategory = 4 Then
                        ' A Counter of -1 means EngineerMarkerList is empty. Category-4 units are
                        ' then looked up in MarkerList, the same fallback MarkerHasCoord uses.
                        If EngineerMarkerList.Counter > -1 Then
                            If MoveMatrixUnitMarker(i) > EngineerMarkerList.Counter Then
                                IsUnitPartOfMarker = False
                                Exit Function
                            End If
                            If EngineerMarkerList.Data3(MoveMatrixUnitMarker(i)) = x Then
                                If EngineerMarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                                    IsUnitPartOfMarker = True
                                    Exit Function
                                End If
                            End If
                        Else
                            If MoveMatrixUnitMarker(i) > MarkerList.Counter Then
                                IsUnitPartOfMarker = False
                                Exit Function
                            End If
                            If MarkerList.Data3(MoveMatrixUnitMarker(i)) = x Then
                                If MarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                                    IsUnitPartOfMarker = True
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i

    End Function
	
	''' <summary>
	''' Returns the Data1/Data2 coordinate of the marker assigned to a MoveMatrix slot, choosing the
	''' marker list by the slot unit's TempCategory with the same rules as IsUnitPartOfMarker. onmap
	''' stays False for slot -1, for a slot without a marker, and for categories other than 1 to 5.
	''' </summary>
	Function MarkerHasCoord(ByVal slot As Integer) As Coordinate
        Dim unr As Integer
        Dim i As Integer
        MarkerHasCoord.onmap = False
        If slot = -1 Then Exit Function
        ' Apart from -1, slot must be a filled MoveMatrix slot. The marker index is used without
        ' comparing it to the list's Counter, so it must already lie inside the chosen list.
        unr = MoveMatrixUnit(slot)

        If MoveMatrixUnitMarker(slot) > -1 Then
            If game.Data.UnitObj(unr).TempCategory = 1 Then
                MarkerHasCoord.x = MarkerList.Data1(MoveMatrixUnitMarker(slot))
                MarkerHasCoord.y = MarkerList.Data2(MoveMatrixUnitMarker(slot))
                MarkerHasCoord.onmap = True
                Exit Function
            ElseIf game.Data.UnitObj(unr).TempCategory = 2 Or game.Data.UnitObj(unr).TempCategory = 5 Then
                MarkerHasCoord.x = ArtMarkerList.Data1(MoveMatrixUnitMarker(slot))
                MarkerHasCoord.y = ArtMarkerList.Data2(MoveMatrixUnitMarker(slot))
                MarkerHasCoord.onmap = True
                Exit Function
            ElseIf game.Data.UnitObj(unr).TempCategory = 3 Then
                MarkerHasCoord.x = AirMarkerList.Data1(MoveMatrixUnitMarker(slot))
                MarkerHasCoord.y = AirMarkerList.Data2(MoveMatrixUnitMarker(slot))
                MarkerHasCoord.onmap = True
                Exit Function
            ElseIf game.Data.UnitObj(unr).TempCategory = 4 Then
                If EngineerMarkerList.Counter > -1 Then
                    MarkerHasCoord.x = EngineerMarkerList.Data1(MoveMatrixUnitMarker(slot))
                    MarkerHasCoord.y = EngineerMarkerList.Data2(MoveMatrixUnitMarker(slot))
                    MarkerHasCoord.onmap = True
                    Exit Function
                Else
                    MarkerHasCoord.x = MarkerList.Data1(MoveMatrixUnitMarker(slot))
                    MarkerHasCoord.y = MarkerList.Data2(MoveMatrixUnitMarker(slot))
                    MarkerHasCoord.onmap = True
                    Exit Function
                End If
            End If
        End If
        MarkerHasCoord.onmap = False
    End Function
	
	''' <summary>
	''' Refills the MoveMatrix slots from 1 with every on-map unit of OpGroup that belongs to the
	''' regime whose turn it is. The flags filter units sitting in their defend area with no attack
	''' area: OnlyOutside drops them, and OnlyInside keeps only them. With both flags False every
	''' unit gets a slot; with both True none does.
	''' </summary>
	Sub MakeMoveMatrix(ByVal OnlyOutside As Boolean, ByVal OnlyInside As Boolean)
        Dim i As Integer
        Dim ih As Coordinate
        Dim c3 As Integer
        Dim c4 As Integer
        Dim unr As Integer
        Dim maxunr As Integer
        ' The counter is raised before it is used, so slots run 1..maxunr. Once all slots are
        ' taken, further units are passed over without a slot.
        maxunr = MoveMatrixUnit.GetUpperBound(0)

        MoveMatrixCounter = 0
        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 Then
                If game.Data.UnitObj(unr).AIGroup = OpGroup And game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).X > -1 Then
                    ' i is the include flag: 1 takes the unit and 0 skips it.
                    i = 1
                    If OnlyInside = True Then i = 0
                    ' A unit counts as inside when it has no attack area, has a defend area, and
                    ' AreaMatrixNarrow at its hex equals that defend area. For such units only
                    ' OnlyOutside matters, and the OnlyInside setting above is overridden.
                    If game.Data.UnitObj(unr).AIAttack = -1 And game.Data.UnitObj(unr).AIDefend > -1 Then
                        If AreaMatrixNarrow(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y) = game.Data.UnitObj(unr).AIDefend Then
                            i = 0
                            If OnlyOutside = False Then i = 1
                        End If
                    End If
                    If i = 1 Then
                        If MoveMatrixCounter >= maxunr Then
                        Else
                            MoveMatrixCounter = MoveMatrixCounter + 1
                            MoveMatrixUnit(MoveMatrixCounter) = unr
                            ' TempSlot lets IsUnitPartOfMarker and the join functions tie this
                            ' unit to its slot.
                            game.Data.UnitObj(unr).TempSlot = MoveMatrixCounter
                            MoveMatrixUnitMarker(MoveMatrixCounter) = -1
                            ih.onmap = False
                            ' Only units flagged TempStrategic get a nearby friendly road hex; for
                            ' the others the stored coordinate keeps onmap False.
                            If game.Data.UnitObj(unr).TempStrategic = True Then ih = GetCloseFriendlyRoadHex(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 4, -1)
                            MoveMatrixCloseRoad(MoveMatrixCounter) = ih
                            ' The prediction writes its cost grid and came-from grid into
                            ' game.EditObj.TempValue(0) and TempCameFrom(0). They are copied into
                            ' this slot straight away because the next unit's prediction
                            ' overwrites them.
                            game.HandyFunctionsObj.MakeMovePrediction3(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, 0, Nothing, 9999)
                            For c3 = 0 To game.Data.MapObj(0).MapWidth
                                For c4 = 0 To game.Data.MapObj(0).MapHeight
                                    MoveMatrix(MoveMatrixCounter, c3, c4) = game.EditObj.TempValue(0).Value(c3, c4)
                                    MoveMatrixCameFrom(MoveMatrixCounter, c3, c4).x = game.EditObj.TempCameFrom(0).Value(c3, c4).x
                                    MoveMatrixCameFrom(MoveMatrixCounter, c3, c4).y = game.EditObj.TempCameFrom(0).Value(c3, c4).y
                                    MoveMatrixCameFrom(MoveMatrixCounter, c3, c4).map = game.EditObj.TempCameFrom(0).Value(c3, c4).map
                                    MoveMatrixCameFrom(MoveMatrixCounter, c3, c4).onmap = game.EditObj.TempCameFrom(0).Value(c3, c4).onmap
                                Next c4
                            Next c3
                            ' Units with an air subformation keep the plain prediction. The others
                            ' have their grid extended past their move range by
                            ' CompleteMoveMatrix.
                            If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = False Then
                                CompleteMoveMatrix(MoveMatrixCounter)
                            End If
                            ' Copies the completed costs back into the scratch grid, so after the
                            ' call it matches this slot. Came-from data is not copied back.
                            For c3 = 0 To game.Data.MapObj(0).MapWidth
                                For c4 = 0 To game.Data.MapObj(0).MapHeight
                                    game.EditObj.TempValue(0).Value(c3, c4) = MoveMatrix(MoveMatrixCounter, c3, c4)
                                Next c4
                            Next c3
                        End If
                    End If
                End If
            End If

        Next unr
    End Sub
	
	''' <summary>
	''' Rebuilds the enemy slots. It clears the slot and temp position of every unit outside the
	''' current regime, lets SetEnemyMatrixUnits pick the enemies near the group, and then stores
	''' two predicted reach grids per picked unit, in EnemyMatrix and EnemyMatrix2.
	''' </summary>
	Sub MakeEnemyMoveMatrix()
        Dim i As Integer
        Dim dist As Integer
        Dim c3 As Integer
        Dim c4 As Integer
        Dim unr As Integer
        Dim maxunr As Integer
        maxunr = EnemyMatrixUnit.GetUpperBound(0)

        EnemyMatrixCounter = 0

        ' Clearing comes first because the loop further down predicts for every enemy with
        ' TempSlot > -1; a slot left from an earlier call would otherwise write into a stale
        ' index.
        For c4 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c4).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(c4).Regime) <> GetGameDataTurn() Then
                    game.Data.UnitObj(c4).TempSlot = -1
                    game.Data.UnitObj(c4).TempX = -1
                    game.Data.UnitObj(c4).TempY = -1
                End If
            End If
        Next c4

        ' The ring depth passed to SetEnemyMatrixUnits depends on the current regime's ProdBonus:
        ' ROLETRANSPORTER at 250 or more, ROLEARMOUR from 100, and 8 below that. These constants
        ' serve here purely as numbers.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
            SetEnemyMatrixUnits(ROLETRANSPORTER)
        ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            SetEnemyMatrixUnits(ROLEARMOUR)
        Else
            SetEnemyMatrixUnits(8)
        End If

        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(unr).Regime) <> GetGameDataTurn() Then
                    If game.Data.UnitObj(unr).TempSlot > -1 Then
                        ' i is the slot SetEnemyMatrixUnits assigned, in 1..EnemyMatrixCounter.
                        i = game.Data.UnitObj(unr).TempSlot
                        ' This prediction passes min(SupplyConsume, GetAverageRdn) as its value
                        ' argument, so 20 and 70 give 20. It also passes 999999 where
                        ' MakeMoveMatrix passes -1.
                        game.HandyFunctionsObj.MakeMovePrediction3(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, True, False, False, False, True, System.Math.Min(game.Data.UnitObj(unr).SupplyConsume, game.HandyFunctionsObj.GetAverageRdn(unr)), False, False, False, False, False, False, False, 999999, 0, Nothing, 9999)
                        For c3 = 0 To game.Data.MapObj(0).MapWidth
                            For c4 = 0 To game.Data.MapObj(0).MapHeight
                                EnemyMatrix(i, c3, c4) = game.EditObj.TempValue(0).Value(c3, c4)
                                EnemyMatrixCameFrom(i, c3, c4).x = game.EditObj.TempCameFrom(0).Value(c3, c4).x
                                EnemyMatrixCameFrom(i, c3, c4).y = game.EditObj.TempCameFrom(0).Value(c3, c4).y
                                EnemyMatrixCameFrom(i, c3, c4).map = game.EditObj.TempCameFrom(0).Value(c3, c4).map
                                EnemyMatrixCameFrom(i, c3, c4).onmap = game.EditObj.TempCameFrom(0).Value(c3, c4).onmap
                            Next c4
                        Next c3

                        'airdefense with bomber setting
                        game.HandyFunctionsObj.MakeMovePrediction3(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, True, False, False, False, True, System.Math.Min(100 - game.HandyFunctionsObj.GetLowestAp(unr, False), game.HandyFunctionsObj.GetAverageRdn(unr)), False, False, False, False, False, False, False, 999999, ROLESTRATEGICBOMBER, Nothing, 9999)
                        ' Copies the bomber-setting prediction into EnemyMatrix2. Its value
                        ' argument was min(100 − lowest AP, GetAverageRdn), so a lowest AP of 30
                        ' and GetAverageRdn of 80 give min(70, 80) = 70.
                        For c3 = 0 To game.Data.MapObj(0).MapWidth
                            For c4 = 0 To game.Data.MapObj(0).MapHeight
                                EnemyMatrix2(i, c3, c4) = game.EditObj.TempValue(0).Value(c3, c4)
                                EnemyMatrix2CameFrom(i, c3, c4).x = game.EditObj.TempCameFrom(0).Value(c3, c4).x
                                EnemyMatrix2CameFrom(i, c3, c4).y = game.EditObj.TempCameFrom(0).Value(c3, c4).y
                                EnemyMatrix2CameFrom(i, c3, c4).map = game.EditObj.TempCameFrom(0).Value(c3, c4).map
                                EnemyMatrix2CameFrom(i, c3, c4).onmap = game.EditObj.TempCameFrom(0).Value(c3, c4).onmap
                            Next c4
                        Next c3
                    End If
                End If
            End If
        Next unr
    End Sub
	
	''' <summary>
	''' Picks enemy units near the group into EnemyMatrixUnit. Ring 0 is seeded at hexes holding
	''' group HQs or group units inside a target zone (tArea from SetTArea), plus the HQ's defend
	''' and fallback area centres. Rings then grow hex by hex up to dist, and enemy non-air units on
	''' rings 1 to dist get slots. Returns True only when the group has no HQ, in which case no
	''' enemy is picked.
	''' </summary>
	Function SetEnemyMatrixUnits(ByVal dist As Integer) As Boolean
        Dim j As Integer
        Dim ring As Integer
        Dim thexnb(,) As Integer
        Dim thexcloseunr() As Integer
        Dim ttempcloseunr As Integer
        Dim maxunr As Integer
        Dim i As Coordinate
        Dim i2 As Integer
        Dim c3 As Integer
        Dim c4 As Integer
        Dim purple As Integer
        Dim sfmv As Integer
        Dim bbmv As Integer

        ReDim thexnb(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim thexcloseunr(99)

        maxunr = EnemyMatrixUnit.GetUpperBound(0)

        ' -1 marks hexes that no ring has reached yet.
        For c3 = 0 To game.Data.MapObj(0).MapWidth
            For c4 = 0 To game.Data.MapObj(0).MapHeight
                thexnb(c3, c4) = -1
            Next c4
        Next c3
        For i2 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i2).PreDef = -1 And game.Data.UnitObj(i2).X > -1 And GetRegime(game.Data.UnitObj(i2).Regime) = GetGameDataTurn() Then
                If game.Data.UnitObj(i2).AIGroup = OpGroup And (game.Data.UnitObj(i2).IsHQ = True Or tArea(game.Data.UnitObj(i2).X, game.Data.UnitObj(i2).Y) > 0) Then
                    thexnb(game.Data.UnitObj(i2).X, game.Data.UnitObj(i2).Y) = 0
                End If
            End If
        Next i2

        ' purple first holds the HQ's unit number. It is later reused as the "a ring grew" flag
        ' and then as a move cost.
        purple = GetGroupHQ(OpGroup)
        If purple = -1 Then
            SetEnemyMatrixUnits = True
            Exit Function
        End If

        If game.Data.UnitObj(purple).AIDefend > -1 Then
            thexnb(AreaCenter(game.Data.UnitObj(purple).AIDefend).x, AreaCenter(game.Data.UnitObj(purple).AIDefend).y) = 0
        End If
        If game.Data.UnitObj(purple).AIFallback > -1 Then
            thexnb(AreaCenter(game.Data.UnitObj(purple).AIFallback).x, AreaCenter(game.Data.UnitObj(purple).AIFallback).y) = 0
        End If
        'set all adjacents to these hexes to 1, set all adjacents of 1 to 2.... untill dist
        purple = 1
        ring = -1
        ' Each pass handles one ring: purple drops to 0 and is set back to 1 if any hex got a
        ' label. A pass that labels nothing leaves 0, so one more empty pass runs (purple becomes
        ' −1) before the loop stops. With dist 8, rings 0..7 are expanded and labels reach 8.
        Do Until purple < 0 Or ring >= dist
            purple = purple - 1
            ring = ring + 1
            For c3 = 0 To game.Data.MapObj(0).MapWidth
                For c4 = 0 To game.Data.MapObj(0).MapHeight
                    If thexnb(c3, c4) = ring Then
                        For sfmv = 1 To 6
                            i = game.HandyFunctionsObj.HexNeighbour(c3, c4, 0, sfmv)
                            If i.onmap = True Then
                                ' A hex keeps the first ring number it gets, so its label is the
                                ' step count from the nearest seed.
                                If thexnb(i.x, i.y) = -1 Then
                                    If game.Data.MapObj(0).HexObj(c3, c4).RoadType(sfmv - 1) > -1 Then
                                        thexnb(i.x, i.y) = ring + 1
                                    Else
                                        thexnb(i.x, i.y) = ring + 1
                                    End If
                                    purple = 1
                                End If
                            End If
                        Next sfmv
                    End If
                Next c4
            Next c3
        Loop
        'then cycle thru each enemy units within map and select dist or less as enemyreach
        For c3 = 0 To game.Data.MapObj(0).MapWidth
            For c4 = 0 To game.Data.MapObj(0).MapHeight
                ' Seed hexes (0) and unreached hexes (-1) are skipped, so enemies standing on a
                ' seed hex are never picked.
                If thexnb(c3, c4) > 0 Then
                    For bbmv = 0 To game.Data.MapObj(0).HexObj(c3, c4).UnitCounter
                        i2 = game.Data.MapObj(0).HexObj(c3, c4).UnitList(bbmv)
                        If GetRegime(game.Data.UnitObj(i2).Regime) <> GetGameDataTurn() And game.HandyFunctionsObj.HasUnitAirSF(i2, False, False, False) = False Then
                            ' counter < maxunr keeps slots within 1..maxunr, and units with
                            ' TempType -1 are skipped.
                            If EnemyMatrixCounter < maxunr And game.Data.UnitObj(i2).TempType > -1 Then
                                ' Virtual units are passed to MakeTempMovementType before their
                                ' move type is read below.
                                If game.Data.UnitObj(i2).IsVirtual = True Then MakeTempMovementType(i2)
                                purple = game.Data.LandscapeTypeObj(game.Data.RuleVar(38)).MoveCost(game.Data.SFTypeObj(game.Data.UnitObj(i2).TempType).MoveType)
                                ' purple is the move cost of landscape RuleVar(38) for this unit's
                                ' move type. "/" is floating division, and the result is rounded
                                ' into the Integer under Option Strict Off. Example: dist 8 and
                                ' cost 10 give 60 + 40/10 = 64. Labels never exceed dist, so the
                                ' test below passes whenever this limit is at least dist.
                                sfmv = 60 + (dist * 5) / purple
                                If thexnb(c3, c4) <= sfmv Then
                                    EnemyMatrixCounter = EnemyMatrixCounter + 1
                                    EnemyMatrixUnit(EnemyMatrixCounter) = i2
                                    game.Data.UnitObj(i2).TempSlot = EnemyMatrixCounter
                                End If
                            End If
                        End If
                    Next bbmv
                End If
            Next c4
        Next c3

    End Function
	
	''' <summary>
	''' Extends slot Slot's cost grid past the predicted range with a coarse step-cost model, and
	''' records for each hex the neighbour it was reached from. It relaxes outward in waves from
	''' every hex the prediction reached, like a repeated shortest-path sweep.
	''' </summary>
	Sub CompleteMoveMatrix(ByVal Slot As Integer)
        Dim i As Coordinate
        Dim k As Coordinate
        Dim thex(,) As Integer
        Dim changed As Integer
        Dim i1 As Integer
        Dim wave As Integer
        Dim sfmv As Integer
        Dim c3 As Integer
        Dim c4 As Integer

        ' thex holds the wave in which each hex was last lowered; 0 means never.
        ReDim thex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For c3 = 0 To game.Data.MapObj(0).MapWidth
            For c4 = 0 To game.Data.MapObj(0).MapHeight
                ' 9999 means unreachable, and every hex the prediction reached joins wave 1.
                If MoveMatrix(Slot, c3, c4) < 9999 Then
                    thex(c3, c4) = 1
                End If
            Next c4
        Next c3
        changed = 1
        ' Each wave expands only the hexes lowered in the previous wave, and the loop stops when a
        ' wave lowers nothing. A hex is rewritten only when its cost strictly drops, so the loop
        ' ends.
        Do Until changed = 0
            changed = 0
            wave = wave + 1
            For c3 = 0 To game.Data.MapObj(0).MapWidth
                For c4 = 0 To game.Data.MapObj(0).MapHeight
                    i.x = c3
                    i.y = c4
                    i.map = 0
                    i.onmap = True
                    If thex(c3, c4) = wave Then
                        For sfmv = 1 To 6
                            k = game.HandyFunctionsObj.HexNeighbour(c3, c4, 0, sfmv)
                            If k.onmap = True Then
                                i1 = 0
                                ' The step cost depends on the neighbour hex's owner and terrain.
                                ' Into a friendly hex: a road side adds ROLEARMOUR, landscape 6
                                ' adds 100, sea blocks, and anything else adds
                                ' STRATEGY_MOVEDIVIDER. Every passable step is floored at 105, so
                                ' cost 0 into landscape 6 gives 105 and cost 40 gives 140.
                                If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(k.x, k.y).Regime), GetGameDataTurn(), False) = True Then
                                    If game.Data.MapObj(0).HexObj(c3, c4).RoadType(sfmv - 1) > -1 Then
                                        i1 = System.Math.Max(105, MoveMatrix(Slot, c3, c4) + ROLEARMOUR)
                                    Else
                                        If game.Data.MapObj(0).HexObj(k.x, k.y).LandscapeType = 6 Then
                                            i1 = System.Math.Max(105, MoveMatrix(Slot, c3, c4) + 100)
                                        Else
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(k.x, k.y).LandscapeType).IsSea = True Then
                                                i1 = 9999
                                            Else
                                                i1 = System.Math.Max(105, MoveMatrix(Slot, c3, c4) + STRATEGY_MOVEDIVIDER)
                                            End If
                                        End If
                                    End If
                                Else
                                    'enemy
                                    If game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(k.x, k.y).Regime) = True Then
                                        ' Into a hostile hex: an occupied hex adds 100, and this
                                        ' check comes before the sea test. Otherwise sea blocks, a
                                        ' road side adds STRATEGY_MOVEDIVIDER, landscape 6 adds
                                        ' 150, and anything else adds STRATEGY_MINIMUMEPATURN.
                                        If game.Data.MapObj(0).HexObj(k.x, k.y).UnitCounter > -1 Then
                                            i1 = System.Math.Max(105, MoveMatrix(Slot, c3, c4) + 100)
                                        Else
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(k.x, k.y).LandscapeType).IsSea = True Then
                                                i1 = 9999
                                            Else
                                                If game.Data.MapObj(0).HexObj(c3, c4).RoadType(sfmv - 1) > -1 Then
                                                    i1 = System.Math.Max(105, MoveMatrix(Slot, c3, c4) + STRATEGY_MOVEDIVIDER)
                                                    ' An empty hostile hex costing over 300 is blocked
                                                    ' unless the source hex has a nonzero
                                                    ' FullAdvanceMatrix or a positive TscoreMatrix. For
                                                    ' example, cost 200 into landscape 6 gives 350,
                                                    ' which is blocked where both source checks fail.
                                                    If i1 > 300 And FullAdvanceMatrix(c3, c4) = 0 And TscoreMatrix(c3, c4) <= 0 Then i1 = 9999
                                                Else
                                                    If game.Data.MapObj(0).HexObj(k.x, k.y).LandscapeType = 6 Then
                                                        i1 = System.Math.Max(105, MoveMatrix(Slot, c3, c4) + 150)
                                                        If i1 > 300 And FullAdvanceMatrix(c3, c4) = 0 And TscoreMatrix(c3, c4) <= 0 Then i1 = 9999
                                                    Else
                                                        i1 = System.Math.Max(105, MoveMatrix(Slot, c3, c4) + STRATEGY_MINIMUMEPATURN)
                                                        If i1 > 300 And FullAdvanceMatrix(c3, c4) = 0 And TscoreMatrix(c3, c4) <= 0 Then i1 = 9999
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Hexes that are neither allied nor hostile are never
                                        ' entered.
                                        i1 = 9999
                                    End If
                                End If
                                ' Crossing a river side of the source hex without a bridge adds
                                ' 140. A blocked 9999 becomes 10139 and is still rejected below.
                                If game.Data.MapObj(0).HexObj(i.x, i.y).RiverType(sfmv - 1) > -1 And game.Data.MapObj(0).HexObj(i.x, i.y).Bridge(sfmv - 1) = False Then
                                    i1 = i1 + 140
                                End If
                                ' Only a strict improvement below 9999 is stored. Came-from gets
                                ' the source x, y and onmap, and its map field is left as it was.
                                ' The neighbour is queued for the next wave.
                                If i1 < MoveMatrix(Slot, k.x, k.y) And i1 < 9999 Then
                                    MoveMatrix(Slot, k.x, k.y) = i1
                                    MoveMatrixCameFrom(Slot, k.x, k.y).x = i.x
                                    MoveMatrixCameFrom(Slot, k.x, k.y).y = i.y
                                    MoveMatrixCameFrom(Slot, k.x, k.y).onmap = i.onmap
                                    changed = 1
                                    thex(k.x, k.y) = wave + 1
                                End If
                            End If
                        Next sfmv
                    End If
                Next c4
            Next c3
        Loop
    End Sub
	
	''' <summary>
	''' Marks the group's target zones in tArea and measures how far each hex lies from the nearest
	''' zone. The codes are 1 attack, 2 defend, 5 followup, 6 fallback, and 3 for hexes whose
	''' SupplyMatrix equals OpGroup. Without an HQ only code 3 is set.
	''' </summary>
	Sub SetTArea()
        Dim i As Integer
        Dim c3 As Integer
        Dim c4 As Integer
        Dim sfmv As Integer
        Dim bbmv As Integer
        Dim i1 As Integer
        Dim hqnr As Integer
        Dim i2 As Coordinate

        hqnr = GetGroupHQ(OpGroup)
        ' ReDim gives fresh zero-filled grids, so DistFromTArea stays 0 for zone hexes and for
        ' hexes no ring reaches. tArea is not redimensioned and must already be map-sized.
        ReDim DistToTArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim DistFromTArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For c3 = 0 To game.Data.MapObj(0).MapWidth
            For c4 = 0 To game.Data.MapObj(0).MapHeight
                tArea(c3, c4) = 0
                DistToTArea(c3, c4) = 9999
                If hqnr = -1 Then
                    If SupplyMatrix(c3, c4) = OpGroup Then
                        tArea(c3, c4) = 3
                        DistToTArea(c3, c4) = 0
                    End If
                ElseIf AreaMatrixNarrow(c3, c4) = game.Data.UnitObj(hqnr).AIAttack Then
                    tArea(c3, c4) = 1
                    DistToTArea(c3, c4) = 0
                ElseIf AreaMatrixNarrow(c3, c4) = game.Data.UnitObj(hqnr).AIDefend Then
                    tArea(c3, c4) = 2
                    DistToTArea(c3, c4) = 0
                ElseIf AreaMatrixNarrow(c3, c4) = game.Data.UnitObj(hqnr).AIFollowup Then
                    tArea(c3, c4) = 5
                    DistToTArea(c3, c4) = 0
                ElseIf AreaMatrixNarrow(c3, c4) = game.Data.UnitObj(hqnr).AIFallback Then
                    tArea(c3, c4) = 6
                    DistToTArea(c3, c4) = 0
                ElseIf AreaMatrixWide(c3, c4) = game.Data.UnitObj(hqnr).AIAttack Then
                    tArea(c3, c4) = 1
                    DistToTArea(c3, c4) = 0
                ElseIf AreaMatrixWide(c3, c4) = game.Data.UnitObj(hqnr).AIDefend Then
                    tArea(c3, c4) = 2
                    DistToTArea(c3, c4) = 0
                ElseIf AreaMatrixWide(c3, c4) = game.Data.UnitObj(hqnr).AIFollowup Then
                    tArea(c3, c4) = 5
                    DistToTArea(c3, c4) = 0
                ElseIf AreaMatrixWide(c3, c4) = game.Data.UnitObj(hqnr).AIFallback Then
                    tArea(c3, c4) = 6
                    DistToTArea(c3, c4) = 0
                Else
                    If SupplyMatrix(c3, c4) = OpGroup Then
                        tArea(c3, c4) = 3
                        DistToTArea(c3, c4) = 0
                    End If
                End If
            Next c4
        Next c3

        ' Ten breadth-first rings set DistToTArea to 1..10, and hexes farther out keep 9999. A
        ' ring-1 hex takes its zone neighbour's tArea code as DistFromTArea, and later rings copy
        ' that value outward, so DistFromTArea names the kind of zone a hex was reached from.
        For i = 0 To 9
            For c3 = 0 To game.Data.MapObj(0).MapWidth
                For c4 = 0 To game.Data.MapObj(0).MapHeight
                    If DistToTArea(c3, c4) = i Then
                        For sfmv = 1 To 6
                            i2 = game.HandyFunctionsObj.HexNeighbour(c3, c4, 0, sfmv)
                            If i2.onmap = True Then
                                ' The test is "> i", so a hex already labelled i+1 is labelled
                                ' again by later sources in the same ring; the last source in
                                ' column-by-column scan order sets its DistFromTArea. Example: a
                                ' hex bordering a defend hex in column 3 and an attack hex in
                                ' column 5 ends with code 1.
                                If DistToTArea(i2.x, i2.y) > i Then
                                    DistToTArea(i2.x, i2.y) = i + 1
                                    If i > 0 Then
                                        DistFromTArea(i2.x, i2.y) = DistFromTArea(c3, c4)
                                    Else
                                        DistFromTArea(i2.x, i2.y) = tArea(c3, c4)
                                    End If
                                End If
                            End If
                        Next sfmv
                    End If
                    
                Next c4
            Next c3
        Next i
    End Sub
	
	Function GetLoseHexScore(ByVal ix As Integer, ByVal iy As Integer) As Integer
        Dim i, i4, sfmv As Integer

    End Function
End Class
