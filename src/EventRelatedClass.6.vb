' Provides AI map queries and event actions over the shared game.Data state, always from the view
' of the regime whose Turn it is. The two enemy queries build the same search area. They seed
' hexes within a Manhattan radius of a location, then widen it by ring-by-ring flood fills, one
' over land and one over any hex. They then weigh other regimes' subformations by power, an
' optional AI role percentage, diplomatic relation and sleep state. The friendly query uses plain
' distance only, and the sea-target check reads the AI object's area and plan tables. The Exec
' subs change regime records directly. ExecMessage reads and then clears EditObj.TempEventWav, so
' that sound must be set before the call.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Sums the weighted power of every subformation in units not owned by the current regime, over
    ''' hexes reached from loc. Hexes found only by the terrain-blind flood count only subformation
    ''' types whose Theater is above 0. An aigroup below 0 uses raw PowerPts times Qty, 0 to 49
    ''' scales by that AIRoleScore percent, and above 49 returns 0.
    ''' </summary>
    Function CheckAIGetEnemyStrength(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal dist2 As Integer) As Integer
        Dim ti As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim tk As Integer
        Dim tempdist(,) As Integer
        Dim tempsea(,) As Integer
        Dim tr As Coordinate
        Dim lx As Integer
        Dim ly As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim findrun As Integer
        Dim c As Integer
        Dim SF As Integer
        Dim SFType As Integer
        Dim tp As Integer
        Dim dx As Integer
        Dim dy As Integer
        Dim dc As Integer
        Dim ds As Integer
        Dim di As Integer
        Dim dn As Integer
        Dim dp As Integer

        dx = game.Data.LocObj(loc).X
        dy = game.Data.LocObj(loc).Y
        c = 0

        'Create temporary data arrays to work on
        ReDim tempdist(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tempsea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        'Track map
        tk = 0
        ' di caps how many rings either flood may add beyond the seed area.
        di = dist2
        ' Both grids start at 0 for unreached and 1 for the seed area. The seed area uses
        ' Manhattan distance on the x/y indices, not hex steps. Values above 1 record the ring in
        ' which a flood reached a hex.
        For dn = 0 To game.Data.MapObj(0).MapWidth
            For dp = 0 To game.Data.MapObj(0).MapHeight
                'Reset values
                tempdist(dn, dp) = 0
                tempsea(dn, dp) = 0
                'If hex is inside the max radius then add to array
                If Math.Abs(dx - dn) + Math.Abs(dy - dp) <= dist Then
                    tempdist(dn, dp) = 1
                    tempsea(dn, dp) = 1
                End If
                ' A dist of 999 or more seeds every hex, so the whole map is covered whatever
                ' dist2 is.
                If dist >= 999 Then
                    tempdist(dn, dp) = 1
                    tempsea(dn, dp) = 1
                End If
            Next dp
        Next dn

        'Land tracking
        findrun = 1
        tk = 0
        ' Pass tk turns each unmarked non-sea neighbour of a hex holding tk into tk+1. The loop
        ' ends when a pass marks nothing or tk exceeds di. Example: with dist2 = 2, pass 1 marks
        ' ring 2, pass 2 marks ring 3, and pass 3 stops, so land up to two steps past the seed
        ' area is added.
        Do While findrun = 1
            findrun = 0
            tk = tk + 1
            If tk <= di Then
                For ti = 0 To game.Data.MapObj(0).MapWidth
                    For tx = 0 To game.Data.MapObj(0).MapHeight
                        If tempdist(ti, tx) = tk Then
                            For ty = 1 To 6
                                tr = game.HandyFunctionsObj.HexNeighbour(ti, tx, 0, ty)
                                If tr.onmap = True Then
                                    ' Sea hexes are never marked by this flood, so land reach
                                    ' cannot cross water. Sea hexes inside the seed area still
                                    ' hold 1 and can spread onto adjacent land.
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tr.x, tr.y).LandscapeType).IsSea = False Then
                                        ' Only unmarked hexes are set, so each hex keeps the
                                        ' lowest ring number and is expanded in exactly one pass.
                                        If tempdist(tr.x, tr.y) = 0 Then
                                            tempdist(tr.x, tr.y) = tk + 1
                                            findrun = 1
                                        End If
                                    End If
                                End If
                            Next ty
                        End If
                    Next tx
                Next ti
            End If
        Loop

        'Sea tracking
        findrun = 1
        tk = 0
        ' Uses the same ring growth with no terrain test, so it reaches every on-map hex within
        ' dist2 steps of the seed area, land or sea.
        Do While findrun = 1
            findrun = 0
            tk = tk + 1
            If tk <= di Then
                For ti = 0 To game.Data.MapObj(0).MapWidth
                    For tx = 0 To game.Data.MapObj(0).MapHeight
                        If tempsea(ti, tx) = tk Then
                            For ty = 1 To 6
                                tr = game.HandyFunctionsObj.HexNeighbour(ti, tx, 0, ty)
                                If tr.onmap = True Then
                                    If tempsea(tr.x, tr.y) = 0 Then
                                        tempsea(tr.x, tr.y) = tk + 1
                                        findrun = 1
                                    End If
                                End If
                            Next ty
                        End If
                    Next tx
                Next ti
            End If
        Loop

        ' The floods above have already run. Values above 49 return 0 before AIRoleScore is
        ' indexed.
        If aigroup > 49 Then Return 0

        'Count units on the map
        For xx = 0 To game.Data.MapObj(0).MapWidth
            For yy = 0 To game.Data.MapObj(0).MapHeight
                ' Seed-area and land-flood hexes take this branch, so the ElseIf only sees hexes
                ' reached solely by the sea flood.
                If tempdist(xx, yy) > 0 Then
                    For dc = 0 To game.Data.MapObj(0).HexObj(xx, yy).UnitCounter
                        tp = game.Data.MapObj(0).HexObj(xx, yy).UnitList(dc)
                        If game.Data.UnitObj(tp).Regime <> game.Data.Turn Then
                            'Add each unit to the count
                            For ds = 0 To game.Data.UnitObj(tp).SFCount
                                SF = game.Data.UnitObj(tp).SFList(ds)
                                SFType = game.Data.SFObj(SF).Type
                                dp = 0
                                'Special case
                                If aigroup < 0 Then
                                    ' With a negative aigroup, every subformation counts at full
                                    ' PowerPts times Qty.
                                    dp = game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty
                                ElseIf game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) > 0 Then
                                    ' Example: PowerPts 10, Qty 3 and AIRoleScore 50 give CInt(30
                                    ' * 0.5) = 15. CInt rounds exact halves to the even integer.
                                    dp = CInt(game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty * (game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) / 100))
                                End If
                                ' A RegimeRel of 2 drops the power entirely, and 1 scales it by
                                ' RuleVar(246). Example: 15 with RuleVar(246) = 0.5 becomes
                                ' CInt(7.5) = 8. Any other relation keeps it whole.
                                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(tp).Regime) = 2 Then
                                    dp = 0
                                ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(tp).Regime) = 1 Then
                                    dp = CInt(dp * game.Data.RuleVar(246))
                                End If
                                ' When RuleVar(263) is below 1, subformations of a regime whose
                                ' Sleep flag is set add nothing.
                                If game.Data.RuleVar(263) < 1.0! And game.Data.RegimeObj(game.Data.UnitObj(tp).Regime).Sleep = True Then
                                    dp = 0
                                End If
                                ' The function name serves as the accumulator and starts at 0.
                                CheckAIGetEnemyStrength = CheckAIGetEnemyStrength + dp
                            Next ds
                        End If
                    Next dc
                ElseIf tempsea(xx, yy) > 0 Then
                    For dc = 0 To game.Data.MapObj(0).HexObj(xx, yy).UnitCounter
                        tp = game.Data.MapObj(0).HexObj(xx, yy).UnitList(dc)
                        If game.Data.UnitObj(tp).Regime <> game.Data.Turn Then
                            For ds = 0 To game.Data.UnitObj(tp).SFCount
                                SF = game.Data.UnitObj(tp).SFList(ds)
                                SFType = game.Data.SFObj(SF).Type
                                ' Subformation types with Theater 0 or less are ignored in hexes
                                ' reached only this way.
                                If game.Data.SFTypeObj(SFType).Theater > 0 Then
                                    dp = 0
                                    'Special case
                                    If aigroup < 0 Then
                                        dp += game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty
                                    ElseIf game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) > 0 Then
                                        dp += CInt(game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty * (game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) / 100))
                                    End If
                                    If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(tp).Regime) = 2 Then
                                        dp = 0
                                    ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(tp).Regime) = 1 Then
                                        dp = CInt(dp * game.Data.RuleVar(246))
                                    End If
                                    If game.Data.RuleVar(263) < 1.0! And game.Data.RegimeObj(game.Data.UnitObj(tp).Regime).Sleep = True Then
                                        dp = 0
                                    End If
                                    CheckAIGetEnemyStrength = CheckAIGetEnemyStrength + dp
                                End If
                            Next ds
                        End If
                    Next dc
                End If
            Next yy
        Next xx

    End Function

    ''' <summary>
    ''' Returns the power-weighted average CurrentEntrench of non-current-regime subformations near
    ''' loc. It builds the area and weights power the same way as CheckAIGetEnemyStrength, but
    ''' averages only hexes in the seed area or the land flood.
    ''' </summary>
    Function CheckAIGetEnemyEntrench(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal dist2 As Integer) As Integer
        Dim ti As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim tk As Integer
        Dim tempdist(,) As Integer
        Dim tempsea(,) As Integer
        Dim tr As Coordinate
        Dim lx As Integer
        Dim ly As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim findrun As Integer
        Dim c As Integer
        Dim SF As Integer
        Dim SFType As Integer
        Dim tp As Integer
        Dim dx As Integer
        Dim dy As Integer
        Dim dc As Integer
        Dim ds As Integer
        Dim di As Integer
        Dim dn As Integer
        Dim dp As Integer
        Dim dt As Integer

        dx = game.Data.LocObj(loc).X
        dy = game.Data.LocObj(loc).Y
        dt = 0

        'Create temporary data arrays to work on
        ReDim tempdist(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tempsea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        'Track map
        tk = 0
        di = dist2
        For dn = 0 To game.Data.MapObj(0).MapWidth
            For dp = 0 To game.Data.MapObj(0).MapHeight
                'Reset values
                tempdist(dn, dp) = 0
                tempsea(dn, dp) = 0
                'If hex is inside the max radius then add to array
                If Math.Abs(dx - dn) + Math.Abs(dy - dp) <= dist Then
                    tempdist(dn, dp) = 1
                    tempsea(dn, dp) = 1
                End If
                If dist >= 999 Then
                    tempdist(dn, dp) = 1
                    tempsea(dn, dp) = 1
                End If
            Next dp
        Next dn

        'Land tracking
        findrun = 1
        tk = 0
        ' This is the same land flood. tempdist alone decides which hexes are averaged below.
        Do While findrun = 1
            findrun = 0
            tk = tk + 1
            If tk <= di Then
                For ti = 0 To game.Data.MapObj(0).MapWidth
                    For tx = 0 To game.Data.MapObj(0).MapHeight
                        If tempdist(ti, tx) = tk Then
                            For ty = 1 To 6
                                tr = game.HandyFunctionsObj.HexNeighbour(ti, tx, 0, ty)
                                If tr.onmap = True Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tr.x, tr.y).LandscapeType).IsSea = False Then
                                        If tempdist(tr.x, tr.y) = 0 Then
                                            tempdist(tr.x, tr.y) = tk + 1
                                            findrun = 1
                                        End If
                                    End If
                                End If
                            Next ty
                        End If
                    Next tx
                Next ti
            End If
        Loop

        'Sea tracking
        findrun = 1
        tk = 0
        Do While findrun = 1
            findrun = 0
            tk = tk + 1
            If tk <= di Then
                For ti = 0 To game.Data.MapObj(0).MapWidth
                    For tx = 0 To game.Data.MapObj(0).MapHeight
                        If tempsea(ti, tx) = tk Then
                            For ty = 1 To 6
                                tr = game.HandyFunctionsObj.HexNeighbour(ti, tx, 0, ty)
                                If tr.onmap = True Then
                                    If tempsea(tr.x, tr.y) = 0 Then
                                        tempsea(tr.x, tr.y) = tk + 1
                                        findrun = 1
                                    End If
                                End If
                            Next ty
                        End If
                    Next tx
                Next ti
            End If
        Loop

        ' Values above 49 return 0 before AIRoleScore is indexed, after both floods have run.
        If aigroup > 49 Then Return 0

        'Count units on the map
        For xx = 0 To game.Data.MapObj(0).MapWidth
            For yy = 0 To game.Data.MapObj(0).MapHeight
                If tempdist(xx, yy) > 0 Then
                    For dc = 0 To game.Data.MapObj(0).HexObj(xx, yy).UnitCounter
                        tp = game.Data.MapObj(0).HexObj(xx, yy).UnitList(dc)
                        If game.Data.UnitObj(tp).Regime <> game.Data.Turn Then
                            'Add each unit to the count
                            For ds = 0 To game.Data.UnitObj(tp).SFCount
                                SF = game.Data.UnitObj(tp).SFList(ds)
                                SFType = game.Data.SFObj(SF).Type
                                dp = 0
                                'Special case
                                If aigroup < 0 Then
                                    dp = game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty
                                ElseIf game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) > 0 Then
                                    dp = CInt(game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty * (game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) / 100))
                                End If
                                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(tp).Regime) = 2 Then
                                    dp = 0
                                ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(tp).Regime) = 1 Then
                                    dp = CInt(dp * game.Data.RuleVar(246))
                                End If
                                If game.Data.RuleVar(263) < 1.0! And game.Data.RegimeObj(game.Data.UnitObj(tp).Regime).Sleep = True Then
                                    dp = 0
                                End If
                                ' dt totals the weighted power and c totals power times entrench.
                                ' A subformation with dp 0 (zero role score, relation 2 or
                                ' sleeping regime) therefore has no effect on the average.
                                dt += dp
                                c += dp * game.Data.SFObj(SF).CurrentEntrench
                            Next ds
                        End If
                    Next dc
                End If
            Next yy
        Next xx
        ' If no power was counted there is nothing to average, and returning 0 avoids dividing by
        ' zero.
        If dt = 0 Then Return 0
        ' Example: dp 20 at entrench 50 plus dp 10 at entrench 80 gives c = 1800 and dt = 30, so
        ' the result is 60.
        Return CInt(c / dt)

    End Function

    ''' <summary>
    ''' Sums the weighted power of the current regime's own subformations within Manhattan distance
    ''' dist of loc, or the whole map when dist &gt;= 999. There is no flood fill and no relation or
    ''' sleep adjustment. The aigroup weighting matches the enemy queries. On sea hexes the HQ
    ''' decides whether a unit counts.
    ''' </summary>
    Function CheckAIGetFriendlyStrength(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal y2 As Integer) As Integer
        Dim tr As Coordinate
        Dim tbase As Coordinate
        Dim ti As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim findrun As Integer
        Dim c As Integer
        Dim SF As Integer
        Dim SFType As Integer
        Dim tp As Integer
        Dim dx As Integer
        Dim dy As Integer
        Dim dc As Integer
        Dim ds As Integer
        Dim dk As Integer
        Dim dn As Integer
        Dim dp As Integer
        Dim dt As Integer

        dx = game.Data.LocObj(loc).X
        dy = game.Data.LocObj(loc).Y
        c = 0

        'Special case
        If aigroup = 10 Then
            aigroup = 10
        End If

        ' Values above 49 return 0 before AIRoleScore is indexed.
        If aigroup > 49 Then Return 0

        For xx = 0 To game.Data.MapObj(0).MapWidth
            For yy = 0 To game.Data.MapObj(0).MapHeight

                ' On land, every own unit inside the radius counts.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xx, yy).LandscapeType).IsSea = False Then
                    If Math.Abs(dx - xx) + Math.Abs(dy - yy) <= dist Or dist >= 999 Then
                        For dc = 0 To game.Data.MapObj(0).HexObj(xx, yy).UnitCounter
                            tp = game.Data.MapObj(0).HexObj(xx, yy).UnitList(dc)
                            If game.Data.UnitObj(tp).Regime = game.Data.Turn Then
                                For ds = 0 To game.Data.UnitObj(tp).SFCount
                                    SF = game.Data.UnitObj(tp).SFList(ds)
                                    SFType = game.Data.SFObj(SF).Type
                                    'Special case
                                    If aigroup < 0 Then
                                        ' A negative aigroup counts full PowerPts times Qty, while
                                        ' 0 to 49 scales by that AIRoleScore percent, rounded by
                                        ' CInt.
                                        c += game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty
                                    ElseIf game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) > 0 Then
                                        c += CInt(game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty * (game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) / 100))
                                    End If
                                Next ds
                            End If
                        Next dc
                    End If

                ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xx, yy).LandscapeType).IsSea = True Then
                    ' At sea, a unit counts by distance only if its HQ index is above -1 and that
                    ' HQ unit's X is above -1.
                    For dc = 0 To game.Data.MapObj(0).HexObj(xx, yy).UnitCounter
                        tp = game.Data.MapObj(0).HexObj(xx, yy).UnitList(dc)
                        If game.Data.UnitObj(tp).Regime = game.Data.Turn Then
                            dk = game.Data.UnitObj(tp).HQ
                            dn = 0
                            If dk > -1 Then
                                If game.Data.UnitObj(dk).X > -1 Then
                                    If Math.Abs(dx - xx) + Math.Abs(dy - yy) <= dist Or dist >= 999 Then
                                        For ds = 0 To game.Data.UnitObj(tp).SFCount
                                            SF = game.Data.UnitObj(tp).SFList(ds)
                                            SFType = game.Data.SFObj(SF).Type
                                            If aigroup < 0 Then
                                                c += game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty
                                                ' dn marks that the unit added power here, which
                                                ' stops the whole-map fallback below from counting
                                                ' it a second time.
                                                dn = 1
                                            ElseIf game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) > 0 Then
                                                c += CInt(game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty * (game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) / 100))
                                                dn = 1
                                            End If
                                        Next ds
                                    End If
                                End If
                            End If
                            ' Applies only to whole-map queries. Units with no HQ, or whose HQ has
                            ' X of -1, are summed here without the HQ test. Under a limited radius
                            ' such units are left out.
                            If dn = 0 And dist >= 999 Then
                                For ds = 0 To game.Data.UnitObj(tp).SFCount
                                SF = game.Data.UnitObj(tp).SFList(ds)
                                SFType = game.Data.SFObj(SF).Type
                                If aigroup < 0 Then
                                    c += game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty
                                    dn = 1
                                ElseIf game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) > 0 Then
                                    c += CInt(game.Data.SFTypeObj(SFType).PowerPts * game.Data.SFObj(SF).Qty * (game.Data.SFTypeObj(SFType).AIRoleScore(aigroup) / 100))
                                    dn = 1
                                End If
                                Next ds
                            End If
                        End If
                    Next dc
                End If
            Next yy
        Next xx

        ' Own units are summed at full weight, with no relation or sleep scaling.
        CheckAIGetFriendlyStrength = c

    End Function

    ''' <summary>
    ''' Returns 1 when a transport plan starts in the same HexSA area as loc and has a SeaTarget
    ''' above 0, otherwise 0.
    ''' </summary>
    Function CheckAISeaTarget(ByVal loc As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim ti As Integer
        Dim tAreaNr As Integer

        ' Regimes not run by the AI always get 0.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then Return 0

        'Ensure an area has been set
        Try
            ' Any exception inside the Try, such as an index outside HexSA or TPlanObj, is
            ' swallowed and the function returns 0.
            tAreaNr = game.AIObj.HexSA(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y)
            ' Area numbers below 1 are never matched against plans.
            If tAreaNr < 1 Then Return 0

            'Look for existing invasion plans in that area
            For ti = 1 To game.AIObj.TPlanCount
                ' Plans whose FromArea.X is -1 have no start hex and are skipped before HexSA is
                ' indexed with them.
                If game.AIObj.TPlanObj(ti).FromArea.X > -1 Then
                    If game.AIObj.HexSA(game.AIObj.TPlanObj(ti).FromArea.X, game.AIObj.TPlanObj(ti).FromArea.Y) = tAreaNr Then
                        ' The first matching plan with a sea target ends the search.
                        If game.AIObj.TPlanObj(ti).SeaTarget > 0 Then Return 1
                    End If
                End If
            Next ti
        Catch
        End Try

        'Otherwise return 0
        Return 0

    End Function

    ''' <summary>
    ''' Adds pp resource points to regime regnr, where a negative pp subtracts, and floors the total
    ''' at 0. Example: 30 points with pp = -50 ends at 0. A regnr of -1 or below changes nothing.
    ''' </summary>
    Sub ExecGiveRegimeResP(ByVal regnr As Integer, ByVal pp As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        If regnr > -1 Then
            game.Data.RegimeObj(regnr).ResPts += pp
            If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0
        End If

    End Sub

    ''' <summary>
    ''' Appends one entry to the parallel message arrays of either every regime, or regnr1 and
    ''' optionally regnr2. MessCounter stays the last valid index of all four arrays.
    ''' </summary>
    Sub ExecMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal backpic As Integer, ByVal frontpic As Integer, ByVal datastring As String)
        Dim tr As Integer
        Dim tms As Integer

        ' -1 delivers the message to regimes 0 through RegimeCounter inclusive.
        If regnr1 = -1 Then 'Send message to all regimes
            For tr = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(tr).MessCounter += 1
                tms = game.Data.RegimeObj(tr).MessCounter
                ' ReDim Preserve grows each array to the new MessCounter, so older messages
                ' survive and the four arrays stay the same length.
                ReDim Preserve game.Data.RegimeObj(tr).MessString(tms)
                ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(tms)
                ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(tms)
                ReDim Preserve game.Data.RegimeObj(tr).MessWav(tms)
                game.Data.RegimeObj(tr).MessString(tms) = datastring
                game.Data.RegimeObj(tr).MessBackPic(tms) = backpic
                game.Data.RegimeObj(tr).MessFrontPic(tms) = frontpic
                ' Every recipient gets the same pending sound from EditObj.TempEventWav.
                game.Data.RegimeObj(tr).MessWav(tms) = game.EditObj.TempEventWav
            Next tr

        Else
            'Send message to first regime
            tr = regnr1
            game.Data.RegimeObj(tr).MessCounter += 1
            tms = game.Data.RegimeObj(tr).MessCounter
            ReDim Preserve game.Data.RegimeObj(tr).MessString(tms)
            ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(tms)
            ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(tms)
            ReDim Preserve game.Data.RegimeObj(tr).MessWav(tms)
            game.Data.RegimeObj(tr).MessString(tms) = datastring
            game.Data.RegimeObj(tr).MessBackPic(tms) = backpic
            game.Data.RegimeObj(tr).MessFrontPic(tms) = frontpic
            game.Data.RegimeObj(tr).MessWav(tms) = game.EditObj.TempEventWav

            'Add to second regime
            If regnr2 > -1 Then
                tr = regnr2
                game.Data.RegimeObj(tr).MessCounter += 1
                tms = game.Data.RegimeObj(tr).MessCounter
                ReDim Preserve game.Data.RegimeObj(tr).MessString(tms)
                ReDim Preserve game.Data.RegimeObj(tr).MessBackPic(tms)
                ReDim Preserve game.Data.RegimeObj(tr).MessFrontPic(tms)
                ReDim Preserve game.Data.RegimeObj(tr).MessWav(tms)
                game.Data.RegimeObj(tr).MessString(tms) = datastring
                game.Data.RegimeObj(tr).MessBackPic(tms) = backpic
                game.Data.RegimeObj(tr).MessFrontPic(tms) = frontpic
                game.Data.RegimeObj(tr).MessWav(tms) = game.EditObj.TempEventWav
            End If
        End If

        ' Clearing the sound ties it to this one call, so later messages have no sound unless
        ' TempEventWav is set again.
        game.EditObj.TempEventWav = ""

    End Sub

    ''' <summary>
    ''' Switches the relation between two regimes from 0 to 1 or from 1 to 0, reading only regnr1's
    ''' view. Any other old value, such as 2, leaves newrel at its default of 0.
    ''' </summary>
    Sub ExecChangeDip(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim oldrel As Integer
        Dim newrel As Integer

        oldrel = game.Data.RegimeObj(regnr1).RegimeRel(regnr2)
        If oldrel = 0 Then '= war
            newrel = 1 'cease fire
        End If
        If oldrel = 1 Then '= cease fire
            newrel = 0 'war
        End If
        ' Writing both directions keeps the pair symmetric even if the two views differed before.
        game.Data.RegimeObj(regnr1).RegimeRel(regnr2) = newrel
        game.Data.RegimeObj(regnr2).RegimeRel(regnr1) = newrel

    End Sub

    ''' <summary>
    ''' Stores regnr as game.Data.Winner with no range check.
    ''' </summary>
    Sub ExecSetWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.Winner = regnr

    End Sub

    ''' <summary>
    ''' Adds mut to BaseMorale, where a negative mut lowers it, and floors the result at 0. regnr is
    ''' used directly as the index into RegimeObj.
    ''' </summary>
    Sub ExecAddRegimeMorale(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).BaseMorale += mut
        If game.Data.RegimeObj(regnr).BaseMorale < 0 Then game.Data.RegimeObj(regnr).BaseMorale = 0
    End Sub

End Class
