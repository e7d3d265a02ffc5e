' Fills per-map scratch grids held on game.EditObj and answers unit and regime questions against
' the shared game data. InfraHexHighlight resets TempValue to 9999 and sets it to 0 on each
' neighbour hex where the unit at x,y could lay a road, build a bridge or upgrade a road, also
' adding those hexes to TempCoordList. MakeMovePredictionGroup runs MakeMovePrediction for every
' unit sharing the given unit's Historical value, keeps the highest TempValue per hex in
' TempValue3, copies that back into TempValue and returns the hexes below 9999. The Redim routines
' size grids to MapCounter maps and to 0..MapWidth by 0..MapHeight inclusive, so they must run
' before a grid is read. GetRegime, CanWeBlowBridge and CanUnitLoadaUnit are standalone checks.
Partial Public Class HandyFunctionsclass

    Sub InfraHexHighlight(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unr As Integer)
        ' changes tempvalue to 0 on neighbour hexes to which one can build a road or bridge
        Call RedimTempValue(9999)
        Call RedimTempValueSpecial(0)

        Dim landtype As Integer
        Dim i As Integer
        Dim kx As Coordinate
        Dim hasroad As Boolean
        Dim neighborcross As Boolean
        Dim enoughep2 As Boolean
        Dim regimeslotneeded As Integer
        Dim regimehasrequirement As Boolean
        Dim potentialbridgeslot As Boolean

        For i = 1 To 6
            ' Direction i runs 1..6 while the origin hex's RiverType, Bridge and RoadType arrays
            ' use sides 0..5, hence every side lookup below uses i - 1.
            kx = HexNeighbour(x, y, map, i)
            'check neighbour hexes one after another
            If kx.onmap Then
                landtype = game.Data.MapObj(map).HexObj(kx.x, kx.y).LandscapeType
                If game.Data.LandscapeTypeObj(landtype).CanBuildRoad Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(map).HexObj(kx.x, kx.y).Regime, game.Data.UnitObj(unr).Regime, False) Then

                        ' no air or navy units
                        hasroad = Not HasUnitAirSF(unr, False, False, False) And Not HasUnitNavySF(unr)
                        ' hasroad is only a flag here, true when the unit has neither air nor
                        ' naval SF; the road branches below overwrite it with an EP affordability
                        ' test.
                        If hasroad Then
                            ' one has enough ap to move to the hex
                            Dim movecost As New Coordinate
                            ' Only movecost.x is used, as the AP cost from the origin into the
                            ' neighbour; it must not exceed the unit's lowest AP, so the unit has
                            ' to be able to enter the hex now.
                            movecost = MoveApCostPreview(unr, x, y, map, kx.x, kx.y, map, False, False, False, False, True, False, False, False, -1, 0, 0)
                            If movecost.x <= GetLowestAp(unr, False) Then
                                ' A side counts as a crossing only when it has a river (RiverType
                                ' above -1) and no bridge; a bridged river side falls through to
                                ' the road branch instead.
                                neighborcross = ((game.Data.MapObj(map).HexObj(x, y).RiverType(i - 1) > -1) And (Not game.Data.MapObj(map).HexObj(x, y).Bridge(i - 1)))
                                If neighborcross Then ' one can build bridge only if there is no bridge there allready
                                    ' Bridge EP cost is landscape RoadCostModifier times river
                                    ' BridgeCostModifier times BridgeObj(0).EPCost, e.g. modifiers
                                    ' 2 and 3 with EPCost 10 need at least 60 unit EP.
                                    enoughep2 = (game.Data.LandscapeTypeObj(landtype).RoadCostModifier * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(i - 1)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost <= game.HandyFunctionsObj.GetUnitEP(unr))
                                    If enoughep2 Then
                                        'one needs enough ep
                                        regimeslotneeded = 0
                                        regimehasrequirement = True
                                        ' RuleVar(822) above -1 switches on the regime slot
                                        ' requirement and names the slot, clamped to at least 0;
                                        ' when it is -1 the slot test is skipped and the bridge is
                                        ' allowed.
                                        If game.Data.RuleVar(822) > -1 Then
                                            If game.Data.MapObj(map).HexObj(x, y).RoadType(i - 1) = -1 Then
                                                'checks if there is no road or bridge yet
                                                enoughep2 = (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(Math.Max(0, game.Data.RuleVar(822)))) >= (game.Data.RuleVar(825) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(i - 1)).BridgeCostModifier) + game.Data.RuleVar(823))
                                                If enoughep2 Then regimeslotneeded = 1
                                            Else
                                                ' works only if there is a road but no bridge yet
                                                regimehasrequirement = (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(Math.Max(0, game.Data.RuleVar(822)))) >= (game.Data.RuleVar(825) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(i - 1)).BridgeCostModifier))
                                                If regimehasrequirement Then regimeslotneeded = 1
                                            End If
                                        Else
                                            regimeslotneeded = 1
                                        End If

                                        ' regimeslotneeded works as a pass flag: it is 1 when the
                                        ' slot test succeeded or when no slot rule applies.
                                        If regimeslotneeded = 1 Then
                                            ' CanConstructBridge gets the side index i - 1 and has
                                            ' the final say before the hex is marked.
                                            potentialbridgeslot = CanConstructBridge(unr, x, y, map, i - 1)
                                            If potentialbridgeslot Then
                                                ' The mark goes into the grid of the neighbour's own
                                                ' map, kx.map.
                                                game.EditObj.TempValue(kx.map).Value(kx.x, kx.y) = 0
                                                game.EditObj.TempCoordList.AddCoord(kx.x, kx.y, kx.map) 'for unitmover, to sort all changed hexes
                                            End If
                                        End If
                                    End If

                                Else
                                    ' Reached for sides without a river and for river sides that
                                    ' already carry a bridge.
                                    If game.Data.MapObj(map).HexObj(x, y).RoadType(i - 1) = -1 Then
                                        ' first level
                                        regimehasrequirement = (game.Data.RuleVar(32) > -1) ' is there a first level road/trail
                                        If regimehasrequirement Then
                                            ' Or evaluates both operands, so the slot is read even
                                            ' when RuleVar(822) is -1; Math.Max keeps that index
                                            ' at 0 or above.
                                            enoughep2 = ((game.Data.RuleVar(822) = -1) Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(Math.Max(0, game.Data.RuleVar(822)))) >= game.Data.RuleVar(823))) ' does the acting government have prereq for the slot, if necessary
                                            If enoughep2 Then
                                                ' First road EP cost is landscape RoadCostModifier
                                                ' times the EPCost of road type RuleVar(32),
                                                ' compared with the unit's EP.
                                                hasroad = (game.Data.LandscapeTypeObj(landtype).RoadCostModifier * game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost <= game.HandyFunctionsObj.GetUnitEP(unr))
                                                If hasroad Then
                                                    game.EditObj.TempValue(kx.map).Value(kx.x, kx.y) = 0
                                                    game.EditObj.TempCoordList.AddCoord(kx.x, kx.y, kx.map) 'for unitmover, to sort all changed hexes
                                                End If
                                            End If
                                        End If

                                    Else
                                        'upgrades
                                        regimehasrequirement = ((game.Data.RuleVar(820) > -1) And (game.Data.MapObj(map).HexObj(x, y).RoadType(i - 1) = game.Data.RuleVar(821)))
                                        ' An upgrade is offered only when an upgrade road type is
                                        ' set in RuleVar(820) and the road on this side is exactly
                                        ' type RuleVar(821); any other existing road type gets no
                                        ' mark.
                                        If regimehasrequirement Then
                                            regimehasrequirement = (game.Data.RuleVar(820) > -1)
                                            If regimehasrequirement Then
                                                ' Upgrades test the slot against RuleVar(824)
                                                ' instead of RuleVar(823).
                                                enoughep2 = ((game.Data.RuleVar(822) = -1) Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(Math.Max(0, game.Data.RuleVar(822)))) >= game.Data.RuleVar(824)))
                                                If enoughep2 Then
                                                    ' The upgrade is priced with the road type in
                                                    ' RuleVar(820), the upgrade road type.
                                                    hasroad = (game.Data.RoadTypeObj(CInt(game.Data.RuleVar(820))).EPCost * game.Data.LandscapeTypeObj(landtype).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(unr))
                                                    If hasroad Then
                                                        game.EditObj.TempValue(kx.map).Value(kx.x, kx.y) = 0
                                                        game.EditObj.TempCoordList.AddCoord(kx.x, kx.y, kx.map) 'for unitmover, to sort all changed hexes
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
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Returns True as soon as any other unit without air or naval SF stands on this unit's hex or
    ''' on a neighbour hex, and False otherwise; HQ units always get False.
    ''' </summary>
    Function CanUnitLoadaUnit(ByVal unr As Integer) As Boolean
        Dim utr As Integer
        Dim kx As Coordinate
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer
        Dim xx As Integer
        Dim yy As Integer
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        map = game.Data.UnitObj(unr).Map
        Dim i As Integer
        Dim j As Integer

        If game.Data.UnitObj(unr).IsHQ Then Return False

        ' UnitCounter is the last used index in UnitList, so -1 means the hex is empty and the
        ' loop is skipped.
        If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
            For j = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
                utr = game.Data.MapObj(map).HexObj(x, y).UnitList(j)
                If Not (utr = unr) Then
                    If Not HasUnitAirSF(utr, False, False, False) And Not HasUnitNavySF(utr) Then Return True
                End If
            Next j
        End If

        ' The neighbour count comes from HexNeighbourCount and neighbours are read on kx.map, so
        ' hexes linked on another map are checked as well.
        For i = 1 To HexNeighbourCount(x, y, map)
            kx = HexNeighbour(x, y, map, i)
            If kx.onmap Then
                xx = kx.x
                yy = kx.y
                If game.Data.MapObj(kx.map).HexObj(xx, yy).UnitCounter > -1 Then
                    For j = 0 To game.Data.MapObj(kx.map).HexObj(xx, yy).UnitCounter
                        utr = game.Data.MapObj(kx.map).HexObj(xx, yy).UnitList(j)
                        If Not (utr = unr) Then
                            If Not HasUnitAirSF(utr, False, False, False) And Not HasUnitNavySF(utr) Then
                                Return True
                            End If
                        End If
                    Next j
                End If
            End If
        Next i
        Return False
    End Function

    ''' <summary>
    ''' Resolves a regime one level up: -1 passes through, a set UberRegime is returned, otherwise
    ''' nr itself; e.g. regime 3 with UberRegime 1 gives 1, even if regime 1 has an UberRegime of
    ''' its own.
    ''' </summary>
    Overloads Function GetRegime(ByVal nr As Integer) As Integer
        If nr = -1 Then Return -1
        If game.Data.RegimeObj(nr).UberRegime > -1 Then
            Return game.Data.RegimeObj(nr).UberRegime
        Else
            Return nr
        End If
    End Function

    ''' <summary>
    ''' True when at least one of the six sides of the hex has a bridge; sides whose neighbour is
    ''' not on the same map are not counted.
    ''' </summary>
    Function CanWeBlowBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim k As Integer = 0
        Dim i As Integer
        Dim kx As Coordinate
        For i = 1 To 6
            kx = HexNeighbourSameMap(x, y, map, i)
            If kx.onmap Then
                If game.Data.MapObj(map).HexObj(x, y).Bridge(i - 1) Then k = k + 1
            End If
        Next i
        If k > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Builds a new string matrix for every map on each call, so earlier contents are always
    ''' discarded.
    ''' </summary>
    Sub RedimTempString(ByVal setvalue As String)
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer

        ReDim game.EditObj.TempString(game.Data.MapCounter)
        For map = 0 To game.Data.MapCounter
            game.EditObj.TempString(map) = New MapMatrix2String(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
            For x = 0 To game.Data.MapObj(map).MapWidth
                For y = 0 To game.Data.MapObj(map).MapHeight
                    game.EditObj.TempString(map).Value(x, y) = setvalue
                Next y
            Next x

        Next map

    End Sub

    ''' <summary>
    ''' Stores six booleans per hex, one per side 0..5, matching the side indexing of the hex
    ''' arrays.
    ''' </summary>
    Sub RedimTempAttack(ByVal setvalue As Boolean)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim map As Integer

        ReDim game.EditObj.TempAttack(game.Data.MapCounter)
        For map = 0 To game.Data.MapCounter
            game.EditObj.TempAttack(map) = New MapMatrix2Plus6(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
            For x = 0 To game.Data.MapObj(map).MapWidth
                For y = 0 To game.Data.MapObj(map).MapHeight
                    For i = 0 To 5
                        game.EditObj.TempAttack(map).Value(x, y, i) = setvalue
                    Next i
                Next y
            Next x

        Next map
    End Sub

    ''' <summary>
    ''' Reuses existing per-map matrices when their width and height still match and only clears
    ''' onmap; otherwise a fresh matrix is built and cleared.
    ''' </summary>
    Sub RedimTempCameFrom()
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer
        Dim flag As Integer
        ' The outer array is replaced only when it is too small, which leaves every entry Nothing,
        ' so each map then takes the rebuild path; a larger array is kept as it is.
        If game.EditObj.TempCameFrom.GetUpperBound(0) < game.Data.MapCounter Then
            game.EditObj.TempCameFrom = New MapMatrix2Coordinate(game.Data.MapCounter) {}
        End If

        For map = 0 To game.Data.MapCounter
            flag = 0
            If Not IsNothing(game.EditObj.TempCameFrom(map)) Then
                If game.EditObj.TempCameFrom(map).Width = game.Data.MapObj(map).MapWidth Then
                    If game.EditObj.TempCameFrom(map).Height = game.Data.MapObj(map).MapHeight Then
                        For x = 0 To game.Data.MapObj(map).MapWidth
                            For y = 0 To game.Data.MapObj(map).MapHeight
                                game.EditObj.TempCameFrom(map).Value(x, y).onmap = False
                            Next y
                        Next x
                        ' flag 1 marks a matrix that was reused and cleared, so the rebuild below
                        ' is skipped.
                        flag = 1
                    End If
                End If
            End If

            If flag = 0 Then
                game.EditObj.TempCameFrom(map) = New MapMatrix2Coordinate(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
                For x = 0 To game.Data.MapObj(map).MapWidth
                    For y = 0 To game.Data.MapObj(map).MapHeight
                        game.EditObj.TempCameFrom(map).Value(x, y).onmap = False
                    Next y
                Next x
            End If
        Next map
    End Sub

    ''' <summary>
    ''' A hex is returned only when every matching unit's predicted value there is below 9999,
    ''' because the group keeps the highest value: e.g. values 4 and 7 give 7 and the hex is listed,
    ''' 4 and 9999 give 9999 and it is not.
    ''' </summary>
    Function MakeMovePredictionGroup(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal airfieldcheck As Boolean = True, Optional ByVal OneHexFurther As Boolean = False, Optional ByVal PredictAirOnly As Boolean = False, Optional ByVal ClearSea As Boolean = False, Optional ByVal attack As Boolean = False, Optional ByVal increaseap As Integer = 0, Optional ByVal attackoptions As Boolean = False, Optional ByVal ismove As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal NoAPPenalty As Boolean = False, Optional ByVal IsTransfer As Boolean = False, Optional ByVal OnlyFrontline As Boolean = False, Optional ByVal isparadrop As Boolean = False, Optional ByVal gothroughenemy As Integer = -1) As CoordList
        ' TempValue3 starts at 0 so the first unit's values always replace it.
        Call RedimTempValue3(0)
        ' The Historical value is the group key; unr is itself processed only if it also passes
        ' the filter below.
        Dim unitform As Integer = game.Data.UnitObj(unr).Historical

        Dim cou2 As Integer
        Dim x2 As Integer
        Dim y2 As Integer
        Dim map2 As Integer
        Dim dummylist As CoordList
        For cou2 = 0 To game.Data.UnitCounter
            ' A unit joins the group when PreDef is -1, its Historical value matches and it
            ' belongs to the regime whose turn it is.
            If game.Data.UnitObj(cou2).PreDef = -1 And game.Data.UnitObj(cou2).Historical = unitform And game.Data.UnitObj(cou2).Regime = game.Data.Turn Then
                ' record the highest value of all units of the same historical form
                MakeMovePrediction(cou2, game.Data.UnitObj(cou2).X, game.Data.UnitObj(cou2).Y, game.Data.UnitObj(cou2).Map, airfieldcheck, OneHexFurther, PredictAirOnly, ClearSea, attack, increaseap, attackoptions, ismove, EngineerTest, NoAPPenalty, IsTransfer, OnlyFrontline, isparadrop, gothroughenemy)
                For map2 = 0 To game.Data.MapCounter
                    For x2 = 0 To game.Data.MapObj(map2).MapWidth
                        For y2 = 0 To game.Data.MapObj(map2).MapHeight
                            ' The comparison relies on MakeMovePrediction having left its result
                            ' in TempValue, which is why this scan runs right after each call.
                            If game.EditObj.TempValue(map2).Value(x2, y2) > game.EditObj.TempValue3(map2).Value(x2, y2) Then
                                game.EditObj.TempValue3(map2).Value(x2, y2) = game.EditObj.TempValue(map2).Value(x2, y2)
                            End If
                        Next y2
                    Next x2
                Next map2
            End If
        Next cou2
        ' With no matching unit this empty list is returned and TempValue keeps whatever it held
        ' before.
        dummylist = New CoordList
        For cou2 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(cou2).PreDef = -1 And game.Data.UnitObj(cou2).Historical = unitform And game.Data.UnitObj(cou2).Regime = game.Data.Turn Then
                ' The prediction is run again for each unit, but TempValue is overwritten with the
                ' stored maxima straight after, so TempValue holds the group maxima on return.
                MakeMovePrediction(cou2, game.Data.UnitObj(cou2).X, game.Data.UnitObj(cou2).Y, game.Data.UnitObj(cou2).Map, airfieldcheck, OneHexFurther, PredictAirOnly, ClearSea, attack, increaseap, attackoptions, ismove, EngineerTest, NoAPPenalty, IsTransfer, OnlyFrontline, isparadrop, gothroughenemy)
                ' The list is rebuilt for every matching unit from the unchanged TempValue3, so
                ' each pass yields the same hexes and only the last list is returned.
                dummylist = New CoordList
                For map2 = 0 To game.Data.MapCounter
                    For x2 = 0 To game.Data.MapObj(map2).MapWidth
                        For y2 = 0 To game.Data.MapObj(map2).MapHeight
                            game.EditObj.TempValue(map2).Value(x2, y2) = game.EditObj.TempValue3(map2).Value(x2, y2)

                            If game.EditObj.TempValue3(map2).Value(x2, y2) < 9999 Then dummylist.AddCoord(x2, y2, map2)
                        Next y2
                    Next x2
                Next map2
            End If
        Next cou2
        Return dummylist
    End Function

End Class
