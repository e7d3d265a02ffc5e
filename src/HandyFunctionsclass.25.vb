Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' The move prediction of one unit from x,y,map, as MakeMovePrediction2 makes it for a regime
    ''' and move type, but with the unit's own step costs (MoveApCostPreview) and action points.
    ''' TempValue holds the cheapest AP cost to each reached hex (9999 when unreached), TempCameFrom
    ''' the previous hex on that path, TempValueSpecial the out-of-fuel flag, TempValue2 the cost
    ''' that was too high for a hex not reached, TempString the reason a step was refused, and
    ''' TempAttack the sides from which an enemy hex can be attacked (attackoptions). The returned
    ''' list holds each reached hex once; hexes struck off at the end keep onmap False.
    ''' The budget is the unit's lowest AP (lowest air AP with PredictAirOnly) plus increaseap.
    ''' </summary>
    Function MakeMovePrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal airfieldcheck As Boolean = True, Optional ByVal OneHexFurther As Boolean = False, Optional ByVal PredictAirOnly As Boolean = False, Optional ByVal ClearSea As Boolean = False, Optional ByVal attack As Boolean = False, Optional ByVal increaseap As Integer = 0, Optional ByVal attackoptions As Boolean = False, Optional ByVal ismove As Boolean = False, Optional ByVal EngineerTest As Boolean = False, Optional ByVal NoAPPenalty As Boolean = False, Optional ByVal IsTransfer As Boolean = False, Optional ByVal OnlyFrontline As Boolean = False, Optional ByVal isparadrop As Boolean = False, Optional ByVal gothroughenemy As Integer = -1) As CoordList
        Return UnitMovePrediction(unr, x, y, map, airfieldcheck, OneHexFurther, PredictAirOnly, ClearSea, attack, increaseap, attackoptions, ismove, EngineerTest, NoAPPenalty, IsTransfer, OnlyFrontline, gothroughenemy, False, 0, Nothing, 9999)
    End Function

    ''' <summary>
    ''' MakeMovePrediction with the step costs of MoveApCostPreview3: ExtraForEnemyHex is added
    ''' for each hex not of the unit's regime, TempUnitsMatrix marks hexes that are blocked, and
    ''' EnemyIsXAP (below 9999) lets the unit pass visible enemies for that many extra points.
    ''' </summary>
    Sub MakeMovePrediction3(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal airfieldcheck As Boolean, ByVal OneHexFurther As Boolean, ByVal PredictAirOnly As Boolean, ByVal ClearSea As Boolean, ByVal attack As Boolean, ByVal increaseap As Integer, ByVal attackoptions As Boolean, ByVal ismove As Boolean, ByVal EngineerTest As Boolean, ByVal NoAPPenalty As Boolean, ByVal IsTransfer As Boolean, ByVal OnlyFrontline As Boolean, ByVal isparadrop As Boolean, ByVal gothroughenemy As Integer, ByVal ExtraForEnemyHex As Integer, ByVal TempUnitsMatrix As MapMatrix2Boolean, ByVal EnemyIsXAP As Integer)
        UnitMovePrediction(unr, x, y, map, airfieldcheck, OneHexFurther, PredictAirOnly, ClearSea, attack, increaseap, attackoptions, ismove, EngineerTest, NoAPPenalty, IsTransfer, OnlyFrontline, gothroughenemy, True, ExtraForEnemyHex, TempUnitsMatrix, EnemyIsXAP)
    End Sub

    Private Function UnitMovePrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal airfieldcheck As Boolean, ByVal OneHexFurther As Boolean, ByVal PredictAirOnly As Boolean, ByVal ClearSea As Boolean, ByVal attack As Boolean, ByVal increaseap As Integer, ByVal attackoptions As Boolean, ByVal ismove As Boolean, ByVal EngineerTest As Boolean, ByVal NoAPPenalty As Boolean, ByVal IsTransfer As Boolean, ByVal OnlyFrontline As Boolean, ByVal gothroughenemy As Integer, ByVal usePreview3 As Boolean, ByVal ExtraForEnemyHex As Integer, ByVal TempUnitsMatrix As MapMatrix2Boolean, ByVal EnemyIsXAP As Integer) As CoordList
        Dim back As New CoordList
        Dim HexList(0) As Coordinate
        Dim listhead, listcount, i, n As Integer
        Dim ap, spent, cost, total, fuelflag As Integer
        Dim cur, nb As Coordinate
        Dim co As Coordinate

        RedimTempValue(9999)
        RedimTempValue2(0)
        RedimTempValueSpecial(0)
        RedimTempCameFrom()
        RedimTempString("")
        RedimTempAttack(False)

        If x = -1 Or y = -1 Then Return back

        If PredictAirOnly Then
            ap = GetLowestAirAp(unr)
        Else
            ap = GetLowestAp(unr)
        End If
        ap = ap + increaseap

        game.EditObj.TempValue(map).Value(x, y) = 0
        back.AddCoord(x, y, map)
        HexList(0).x = x
        HexList(0).y = y
        HexList(0).map = map
        listcount = 1

        ' Hexes waiting to be expanded, first in first out. A hex is expanded again whenever a cheaper path to it is
        ' found, and only while its cost is within the budget (with OneHexFurther the last step may
        ' go over it, but nothing is entered from there).
        listhead = 0
        Do While listhead < listcount
            cur = HexList(listhead)
            listhead += 1
            spent = game.EditObj.TempValue(cur.map).Value(cur.x, cur.y)
            If spent <= ap Then
                For i = 1 To HexNeighbourCount(cur.x, cur.y, cur.map)
                    nb = HexNeighbour(cur.x, cur.y, cur.map, i)
                    If nb.onmap = True And Not (nb.x = x And nb.y = y And nb.map = map) Then
                        fuelflag = 0
                        If usePreview3 Then
                            cost = MoveApCostPreview3(unr, cur.x, cur.y, cur.map, nb.x, nb.y, nb.map, attack, PredictAirOnly, False, ismove, EngineerTest, NoAPPenalty, IsTransfer, OnlyFrontline, gothroughenemy, ExtraForEnemyHex, TempUnitsMatrix, EnemyIsXAP)
                        Else
                            co = MoveApCostPreview(unr, cur.x, cur.y, cur.map, nb.x, nb.y, nb.map, attack, PredictAirOnly, False, ismove, EngineerTest, NoAPPenalty, IsTransfer, OnlyFrontline, gothroughenemy, spent)
                            cost = co.x
                            fuelflag = co.y
                        End If
                        If cost >= 9999 Then
                            If game.EditObj.TempValue(nb.map).Value(nb.x, nb.y) = 9999 And Len(game.EditObj.ApTempString) > 0 Then
                                game.EditObj.TempString(nb.map).Value(nb.x, nb.y) = game.EditObj.ApTempString
                            End If
                        Else
                            total = spent + cost
                            If total <= ap Or OneHexFurther Then
                                If total < game.EditObj.TempValue(nb.map).Value(nb.x, nb.y) Then
                                    If game.EditObj.TempValue(nb.map).Value(nb.x, nb.y) = 9999 Then back.AddCoord(nb.x, nb.y, nb.map)
                                    game.EditObj.TempValue(nb.map).Value(nb.x, nb.y) = total
                                    game.EditObj.TempValueSpecial(nb.map).Value(nb.x, nb.y) = fuelflag
                                    game.EditObj.TempValue2(nb.map).Value(nb.x, nb.y) = 0
                                    game.EditObj.TempString(nb.map).Value(nb.x, nb.y) = ""
                                    game.EditObj.TempCameFrom(nb.map).Value(nb.x, nb.y).x = cur.x
                                    game.EditObj.TempCameFrom(nb.map).Value(nb.x, nb.y).y = cur.y
                                    game.EditObj.TempCameFrom(nb.map).Value(nb.x, nb.y).map = cur.map
                                    game.EditObj.TempCameFrom(nb.map).Value(nb.x, nb.y).onmap = True
                                    If listcount > HexList.GetUpperBound(0) Then ReDim Preserve HexList(listcount + 100)
                                    HexList(listcount) = nb
                                    listcount += 1
                                End If
                            ElseIf game.EditObj.TempValue(nb.map).Value(nb.x, nb.y) = 9999 Then
                                ' Out of reach: the cheapest cost that was too high is kept for the
                                ' hover text.
                                If game.EditObj.TempValue2(nb.map).Value(nb.x, nb.y) = 0 Or total < game.EditObj.TempValue2(nb.map).Value(nb.x, nb.y) Then
                                    game.EditObj.TempValue2(nb.map).Value(nb.x, nb.y) = total
                                End If
                            End If
                        End If
                    End If
                Next i
            End If
        Loop

        ' A pure air unit (or an air-only prediction) may only end on an airfield of its own
        ' regime or of a regime allied (2) to it; with ClearSea no sea hex can be an end point.
        ' Struck-off hexes stay in the list with onmap False, as in MakeMovePrediction2.
        Dim airunit As Boolean = PredictAirOnly Or (HasUnitAirSF(unr) And Not HasUnitlandSF(unr) And Not HasUnitNavySF(unr))
        Dim reg As Integer = game.Data.UnitObj(unr).Regime
        Dim hexreg As Integer
        For n = 1 To back.counter
            With back.coord(n)
                Dim strike As Boolean = False
                If airfieldcheck And airunit Then
                    If IsHexAirfield(.x, .y, .map) = False Then
                        strike = True
                    Else
                        hexreg = game.Data.MapObj(.map).HexObj(.x, .y).Regime
                        If hexreg <> reg Then
                            If hexreg = -1 Then
                                strike = True
                            ElseIf game.Data.RegimeObj(hexreg).RegimeRel(reg) <> 2 Then
                                strike = True
                            End If
                        End If
                    End If
                End If
                If ClearSea Then
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(.map).HexObj(.x, .y).LandscapeType).IsSea Then strike = True
                End If
                If strike Then
                    .onmap = False
                    game.EditObj.TempValue(.map).Value(.x, .y) = 9999
                End If
            End With
        Next n

        ' attackoptions: every visible enemy hex next to a hex the unit can reach gets the side
        ' facing that hex marked in TempAttack.
        If attackoptions Then
            For n = 0 To back.counter
                cur = back.coord(n)
                If game.EditObj.TempValue(cur.map).Value(cur.x, cur.y) <= ap Then
                    For i = 1 To 6
                        nb = HexNeighbour(cur.x, cur.y, cur.map, i)
                        If nb.onmap = True Then
                            If VisibleEnemyUnitsInHex(nb.x, nb.y, nb.map, reg, False, False, False) = True Then
                                Dim side As Integer = HexFacing(nb.x, nb.y, nb.map, cur.x, cur.y, cur.map) - 1
                                If side > -1 Then game.EditObj.TempAttack(nb.map).Value(nb.x, nb.y, side) = True
                            End If
                        End If
                    Next i
                End If
            Next n
        End If

        Return back
    End Function

End Class
