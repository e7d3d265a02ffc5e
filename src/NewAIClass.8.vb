' Plans and then carries out AI strategic transfers of units by headquarters that have land, navy
' or air transfer capacity, and supplies area and hex helpers used along the way.
' InitStrategicTransfers must run before ExecuteStrategicTransfers: it marks chosen units with
' TempStrategic, TempCapHQ and TempCapType and sets their FinalX and FinalY to their target area
' centre, and the execute pass works only from those marks and coordinates. Both passes run a move
' prediction from each headquarters, copy its cost map into SupplyMatrixReal, rank candidate units
' by target value divided by distance, and weigh each unit's predicted cost times its weight
' against the headquarters' capacity. GetCloseFriendlyRoadHex searches outward over the shared
' ptemp and ptemp2 grids for a hex that SupplyMatrixReal marks reachable, so that matrix must be
' filled first. The game.EditObj target and order fields serve as scratch and are reset to -1
' after each headquarters.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass

    ''' <summary>
    ''' Plans transfers without moving anything: for capacity types 0 (LandCap), 1 (NavyCap) and 2
    ''' (AirCap), and for each headquarters of the current turn with capacity of that type, it ranks
    ''' eligible units and marks those that fit in the headquarters' remaining capacity. A unit
    ''' marked under one headquarters and type is skipped by every later one, so each unit is
    ''' planned at most once per call.
    ''' </summary>
    Public Sub InitStrategicTransfers(ByVal makelog As Boolean)
        Dim capos As Coordinate
        Dim actcapcost As Integer
        Dim prioritylist As SimpleList
        Dim l As Integer
        Dim capleft As Integer
        Dim too As Integer
        Dim roadcost As Integer
        Dim rejected As Integer
        Dim unitcost As Integer
        Dim akt_sf As Integer
        If makelog = True Then
            AddLog("INIT STRATEGIC TRANSFERS")
        End If
        ' Every unit's mark is cleared first so marks from an earlier call can neither block units
        ' here nor leak into ExecuteStrategicTransfers.
        For a As Integer = 0 To game.Data.UnitCounter
            game.Data.UnitObj(a).TempStrategic = False
        Next a
        ' Land is ranked first, then navy, then air, so land transfers claim units before the
        ' other capacity types see them.
        For captype As Integer = 0 To 2
            If makelog = True Then
                AddLog("==>CAPTYPE: " & Str(captype))
            End If
            For highhq As Integer = 0 To game.Data.UnitCounter
                ' Headquarters must belong to the current turn's regime directly, while candidate
                ' units below are matched through GetRegime against GetGameDataTurn, so units
                ' whose regime resolves through UberRegime to the same regime as the current turn
                ' also qualify.
                If game.Data.UnitObj(highhq).IsHQ = True And game.Data.UnitObj(highhq).PreDef = -1 And game.Data.UnitObj(highhq).Regime = game.Data.Turn Then
                    Dim switch As Integer = 0
                    Dim navy As Integer = 0
                    ' navy is 1 only for the NavyCap pass; it and RuleVar(captype) both feed
                    ' MakeMovePrediction2, so each capacity type gets its own cost map.
                    If captype = 0 And game.Data.UnitObj(highhq).LandCap > 0 Then
                        switch = 1
                        navy = 0
                    End If
                    If captype = 1 And game.Data.UnitObj(highhq).NavyCap > 0 Then
                        switch = 1
                        navy = 1
                    End If
                    If captype = 2 And game.Data.UnitObj(highhq).AirCap > 0 Then
                        switch = 1
                        navy = 0
                    End If
                    If switch = 1 Then
                        If makelog = True Then
                            AddLog("==>INIT SHQ: " & game.Data.UnitObj(highhq).Name)
                        End If
                        ' Every hex starts at 9999, the value the cost checks below treat as
                        ' unreachable.
                        For i0 As Integer = 0 To game.Data.MapObj(0).MapWidth
                            For j0 As Integer = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(i0, j0) = 9999
                            Next j0
                        Next i0
                        ' Predicts costs outward from the headquarters' hex; the results land in
                        ' game.EditObj.TempValue(0) and TempCameFrom(0), which are read back next.
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(captype)), navy, CInt(game.Data.RuleVar(78)), game.Data.UnitObj(highhq).X, game.Data.UnitObj(highhq).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                        ' The map is copied because the per-unit prediction during allocation
                        ' overwrites TempValue(0), while GetCloseFriendlyRoadHex still needs the
                        ' headquarters' map at that point.
                        For i0 As Integer = 0 To game.Data.MapObj(0).MapWidth
                            For j0 As Integer = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(i0, j0) = game.EditObj.TempValue(0).Value(i0, j0)
                                SupplyMatrixRealCameFrom(i0, j0) = game.EditObj.TempCameFrom(0).Value(i0, j0)
                            Next j0
                        Next i0
                        prioritylist = New SimpleList
                        ' Builds the candidate list for this headquarters; units already marked by
                        ' an earlier headquarters or capacity type are skipped.
                        For ugd As Integer = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(ugd).TempStrategic = False Then
                                ' AIGroup must be above 0 here, stricter than the greater-than -1
                                ' test repeated below, and X above -1 keeps units that are off the
                                ' map out.
                                If game.Data.UnitObj(ugd).AIGroup > 0 And game.Data.UnitObj(ugd).X > -1 And game.Data.UnitObj(ugd).PreDef = -1 And GetRegime(game.Data.UnitObj(ugd).Regime) = GetGameDataTurn() Then
                                    ' AIAttackStyle 3 takes the target area from AIAttack; any
                                    ' other style takes it from AIDefend.
                                    If game.Data.UnitObj(ugd).AIAttackStyle = 3 Then
                                        too = game.Data.UnitObj(ugd).AIAttack
                                    Else
                                        too = game.Data.UnitObj(ugd).AIDefend
                                    End If
                                    ' FinalX and FinalY are written for every unit with a valid
                                    ' target area, whether or not it becomes a candidate, and
                                    ' ExecuteStrategicTransfers later uses them as the
                                    ' destination.
                                    If too > -1 And too <= AreaCount Then
                                        game.Data.UnitObj(ugd).FinalX = AreaCenter(too).x
                                        game.Data.UnitObj(ugd).FinalY = AreaCenter(too).y
                                        If game.Data.UnitObj(ugd).PreDef = -1 Then
                                            If game.Data.UnitObj(ugd).AIGroup > -1 And GetRegime(game.Data.UnitObj(ugd).Regime) = GetGameDataTurn() And game.Data.UnitObj(ugd).PreDef = -1 And game.Data.UnitObj(ugd).X > -1 Then
                                                ' The headquarters itself and units for which
                                                ' HasUnitAirSF or HasUnitNavySF is true are never
                                                ' candidates.
                                                If ugd <> highhq And game.HandyFunctionsObj.HasUnitAirSF(ugd, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(ugd) = False Then
                                                    ' Both coordinates must differ from the target, so a
                                                    ' unit on the same column or the same row as its
                                                    ' area centre is not a candidate.
                                                    If game.Data.UnitObj(ugd).X <> game.Data.UnitObj(ugd).FinalX And game.Data.UnitObj(ugd).Y <> game.Data.UnitObj(ugd).FinalY Then
                                                        If game.Data.UnitObj(ugd).FinalX > -1 And game.Data.UnitObj(ugd).FinalY > -1 Then
                                                            ' This first lookup only gates the unit: a
                                                            ' qualifying road hex must exist near its own
                                                            ' position; the coordinate is replaced at once by
                                                            ' the lookup near the destination.
                                                            capos = GetCloseFriendlyRoadHex(game.Data.UnitObj(ugd).X, game.Data.UnitObj(ugd).Y, 3)
                                                            If capos.onmap = True Then
                                                                capos = GetCloseFriendlyRoadHex(game.Data.UnitObj(ugd).FinalX, game.Data.UnitObj(ugd).FinalY, 4)
                                                                If capos.onmap = True Then
                                                                    ' actcapcost here is the straight distance from the
                                                                    ' destination road hex to the unit, used both as the
                                                                    ' too-far test and as the divisor of the priority.
                                                                    actcapcost = game.HandyFunctionsObj.Distance(capos.x, capos.y, 0, game.Data.UnitObj(ugd).X, game.Data.UnitObj(ugd).Y, 0, 9999)
                                                                    roadcost = SupplyMatrixReal(capos.x, capos.y)
                                                                    akt_sf = game.HandyFunctionsObj.Distance(game.Data.UnitObj(highhq).X, game.Data.UnitObj(highhq).Y, 0, game.Data.UnitObj(ugd).X, game.Data.UnitObj(ugd).Y, 0, 9999)
                                                                    unitcost = SupplyMatrixReal(game.Data.UnitObj(ugd).X, game.Data.UnitObj(ugd).Y)
                                                                    If game.Data.UnitObj(ugd).AIAttackStyle = 3 Then
                                                                        too = game.Data.UnitObj(ugd).AIAttack
                                                                    Else
                                                                        too = game.Data.UnitObj(ugd).AIDefend
                                                                    End If
                                                                    ' A candidate must be reachable on the headquarters'
                                                                    ' map at its own hex and at the destination road
                                                                    ' hex, and lie farther than 3.5 times its
                                                                    ' GetHexSpeedofUnit value; for a speed of 4 the
                                                                    ' distance must exceed 14. With a speed of 0 or more
                                                                    ' this strict test also keeps actcapcost above zero
                                                                    ' for the division below.
                                                                    If too > -1 And roadcost < 9999 And unitcost < 9999 And GetHexSpeedofUnit(ugd, True) * 3.5 < actcapcost Then
                                                                        ' Priority is the target's value (fuzzy area VP,
                                                                        ' regime AI VP at the centre and hex VP) times 1000
                                                                        ' divided by half the distance: a value of 5 at
                                                                        ' distance 20 gives 5000 / 10 = 500, so nearer units
                                                                        ' with valuable targets rank higher.
                                                                        l = AreaFuzzyVP(too) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(AreaCenter(too).x, AreaCenter(too).y) + game.Data.MapObj(0).HexObj(AreaCenter(too).x, AreaCenter(too).y).VP
                                                                        l *= 1000
                                                                        l = CInt(l / (actcapcost / 2))
                                                                        prioritylist.Add(ugd, l, 0, 0, 0, 0, 0, True)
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
                        Next ugd
                        If prioritylist.Counter > -1 Then
                            ' After sorting, both the log and the allocation walk from the last
                            ' entry back to the first.
                            prioritylist.Sort()
                            For i0 As Integer = prioritylist.Counter To 0 Step -1
                                If makelog = True Then
                                    AddLog(game.Data.UnitObj(prioritylist.Id(i0)).Name & " , PRIORITY = " & Str(prioritylist.Weight(i0)))
                                End If
                            Next i0
                            ' capleft starts at the headquarters' capacity of the current type;
                            ' RuleVar(802) = 1 lifts the limit to 9999999.
                            If captype = 0 Then
                                capleft = game.Data.UnitObj(highhq).LandCap
                            End If
                            If captype = 1 Then
                                capleft = game.Data.UnitObj(highhq).NavyCap
                            End If
                            If captype = 2 Then
                                capleft = game.Data.UnitObj(highhq).AirCap
                            End If
                            If game.Data.RuleVar(802) = 1 Then
                                capleft = 9999999
                            End If
                            ' capleft is a local running total here; the headquarters' own
                            ' capacity is not changed while planning.
                            For a As Integer = prioritylist.Counter To 0 Step -1
                                l = prioritylist.Id(a)
                                ' The destination road hex is looked up again because capos was
                                ' overwritten while scanning other units; the lookup still reads
                                ' the headquarters' SupplyMatrixReal copy.
                                capos = GetCloseFriendlyRoadHex(game.Data.UnitObj(l).FinalX, game.Data.UnitObj(l).FinalY, 4)
                                If capos.onmap = True Then
                                    ' This prediction starts at the unit, so TempValue(0) now
                                    ' holds costs from the unit, including to the destination road
                                    ' hex.
                                    DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(highhq).Regime, CInt(game.Data.RuleVar(captype)), navy, CInt(game.Data.RuleVar(78)), game.Data.UnitObj(l).X, game.Data.UnitObj(l).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, 0, -1, -1, -1, 0, 9999, -1, 0)
                                    game.EditObj.TargetX = capos.x : game.EditObj.TargetY = capos.y : game.EditObj.OrderUnit = l : game.EditObj.OrderTarget = highhq
                                    ' The charge is (predicted cost + RuleVar(351)) times
                                    ' GetUnitWeight: with a cost of 12, an added 3 and a weight of
                                    ' 10, the unit needs 150 capacity.
                                    actcapcost = game.EditObj.TempValue(0).Value(game.EditObj.TargetX, game.EditObj.TargetY)
                                    actcapcost += CInt(game.Data.RuleVar(351))
                                    actcapcost *= game.HandyFunctionsObj.GetUnitWeight(l, True)
                                    If actcapcost <= capleft Then
                                        If makelog = True Then
                                            AddLog(game.Data.UnitObj(l).Name & " PROGNOSED MOVED FROM " & Str(game.Data.UnitObj(l).X) & "," & Str(game.Data.UnitObj(l).Y) & " TO " & Str(game.EditObj.TargetX) & "," & Str(game.EditObj.TargetY))
                                        End If
                                        If makelog = True Then
                                            AddLog("PROGNOSED RAIL CAP LEFT AT HIGHHQ = " & Str(capleft))
                                        End If
                                        ' ExecuteStrategicTransfers filters on these three marks:
                                        ' the flag, this headquarters' index and this capacity
                                        ' type must all match there.
                                        game.Data.UnitObj(l).TempStrategic = True
                                        game.Data.UnitObj(l).TempCapHQ = highhq
                                        game.Data.UnitObj(l).TempCapType = captype
                                        capleft -= actcapcost
                                    Else
                                        ' rejected is declared once per call and never reset, so
                                        ' it counts rejected candidates across all headquarters
                                        ' and capacity types. Planning stops at the third.
                                        rejected += 1
                                        ' Because the count persists, once it passes 2 every later
                                        ' headquarters leaves its list at its first rejection.
                                        If rejected > 2 Then
                                            GoTo f00
                                        End If
                                    End If
                                End If
                            Next a
f00:
                            ' The label follows the loop, so the scratch fields are cleared on
                            ' both the normal and the early exit.
                            game.EditObj.TargetX = -1 : game.EditObj.TargetY = -1 : game.EditObj.OrderTarget = -1 : game.EditObj.OrderUnit = -1
                        End If
                    End If
                End If
            Next highhq
        Next captype

    End Sub
    ''' <summary>
    ''' Finds a cheapest route over AreaNarrowBorder links by expanding outward from too, so came(j)
    ''' holds the neighbour one step closer to too. Entering an area whose centre hex is held by the
    ''' current turn or an ally adds 1, a hostile one 2 and any other 100. Areas run from 1 to
    ''' AreaCount and 0 in came means no link; an unreachable from, or from equal to too, gives an
    ''' empty list.
    ''' </summary>
    Public Function GetAreaToAreaPath(ByVal from As Integer, ByVal too As Integer) As SimpleList
        Dim dist() As Integer
        Dim came() As Integer
        ReDim dist(Me.AreaCount)
        ReDim came(Me.AreaCount)
        Dim dis As Integer = 0
        ' Distances start at 1 so that 0 can mean not yet reached.
        dist(too) = 1
        Dim akt As Integer = 1
        Dim cost As Integer
        ' Each pass expands only the areas whose distance equals the pass number. The loop ends
        ' once no reached area waits at a greater distance and two passes in a row change nothing.
        Do While akt >= 0
            dis = dis + 1
            akt = akt - 1
            For i As Integer = 1 To Me.AreaCount
                If dist(i) > dis Then
                    akt = 1
                End If
                If dist(i) = dis Then
                    For j As Integer = 1 To Me.AreaCount
                        If Me.AreaNarrowBorder(i, j) > 0 Then
                            If Me.game.HandyFunctionsObj.IsAlliedOrSelf(Me.game.Data.MapObj(0).HexObj(Me.AreaCenter(j).x, Me.AreaCenter(j).y).Regime, Me.game.Data.Turn, False) = True Then
                                cost = 0
                            Else
                                If Me.game.HandyFunctionsObj.IsHostileNotSelf(Me.game.Data.MapObj(0).HexObj(Me.AreaCenter(j).x, Me.AreaCenter(j).y).Regime, Me.game.Data.Turn) = True Then
                                    cost = 1
                                Else
                                    cost = 99
                                End If
                            End If
                            ' An area is set when first reached or when this route is shorter;
                            ' from an area at distance 3 an allied neighbour gets 4, a hostile one
                            ' 5 and any other 103. too keeps distance 1 because every step adds at
                            ' least 1.
                            If dist(j) = 0 Or dist(j) > dis + 1 + cost Then
                                dist(j) = dis + 1 + cost
                                came(j) = i
                                akt = 1
                            End If
                        End If
                    Next j
                End If
            Next i
        Loop
        ' The walk follows came from from towards too: the first hop is taken without being added,
        ' later hops are added, and it stops at too where came is 0. For from, B, C, too the list
        ' holds C then too, each with weight 1.
        Dim res As New SimpleList
        If dist(from) > 0 Then
            dis = 0
            akt = 1
            Do While akt = 1
                dis = dis + 1
                akt = 0
                If came(from) > 0 Then
                    If dis > 1 Then
                        res.Add(came(from), 1, 0, 0, 0, 0, 0, True)
                    End If
                    akt = 1
                    from = came(from)
                End If
                If from = 0 Then
                    akt = 0
                End If
            Loop
        End If
        GetAreaToAreaPath = res
    End Function
    ''' <summary>
    ''' Carries out the transfers marked by InitStrategicTransfers, headquarters by headquarters,
    ''' calling DoStrategicTransfer for each unit whose charge fits the capacity the headquarters
    ''' has when that unit is reached. Only units whose TempStrategic, TempCapType and TempCapHQ
    ''' match the current pass are considered, and they are checked again with stricter rules, so a
    ''' planned unit may still stay in place.
    ''' </summary>
    Public Sub ExecuteStrategicTransfers(ByVal makelog As Boolean)
        Dim l As Integer
        Dim capcenter As Coordinate
        Dim actcapcost As Integer
        Dim prioritylist As SimpleList
        Dim k As Integer
        Dim capleft As Integer
        Dim too As Integer
        Dim roadcost As Integer
        Dim rejected As Integer
        Dim unitcost As Integer
        Dim akt_sf As Integer
        If makelog = True Then
            AddLog("EXECUTE STRATEGIC TRANSFERS")
        End If
        For captype As Integer = 0 To 2
            If makelog = True Then
                AddLog("==>CAPTYPE: " & Str(captype))
            End If
            For highhq As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(highhq).IsHQ = True And game.Data.UnitObj(highhq).PreDef = -1 And game.Data.UnitObj(highhq).Regime = game.Data.Turn Then
                    Dim switch As Integer = 0
                    Dim navy As Integer = 0
                    If captype = 0 And game.Data.UnitObj(highhq).LandCap > 0 Then
                        switch = 1
                        navy = 0
                    End If
                    If captype = 1 And game.Data.UnitObj(highhq).NavyCap > 0 Then
                        switch = 1
                        navy = 1
                    End If
                    If captype = 2 And game.Data.UnitObj(highhq).AirCap > 0 Then
                        switch = 1
                        navy = 0
                    End If
                    If switch = 1 Then
                        If makelog = True Then
                            AddLog("==>SHQ: " & game.Data.UnitObj(highhq).Name)
                        End If
                        prioritylist = New SimpleList
                        ' The same headquarters-origin cost map as in planning; it gates both the
                        ' unit's hex and its destination below.
                        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(highhq).Regime, CInt(game.Data.RuleVar(captype)), navy, CInt(game.Data.RuleVar(78)), game.Data.UnitObj(highhq).X, game.Data.UnitObj(highhq).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                        For i0 As Integer = 0 To game.Data.MapObj(0).MapWidth
                            For j0 As Integer = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(i0, j0) = game.EditObj.TempValue(0).Value(i0, j0)
                            Next j0
                        Next i0

                        For u As Integer = 0 To game.Data.UnitCounter
                            ' Only units planned for this capacity type and this headquarters are
                            ' looked at in this pass.
                            If game.Data.UnitObj(u).TempStrategic = True And game.Data.UnitObj(u).TempCapType = captype Then
                                If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).TempCapHQ = highhq Then
                                    If game.Data.UnitObj(u).AIGroup > -1 And game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                                        If u <> highhq And game.HandyFunctionsObj.HasUnitAirSF(u, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(u) = False Then
                                            If game.Data.UnitObj(u).X <> game.Data.UnitObj(u).FinalX And game.Data.UnitObj(u).Y <> game.Data.UnitObj(u).FinalY Then
                                                ' Here the unit's own hex and FinalX, FinalY must
                                                ' carry a road themselves, rather than having a road
                                                ' hex nearby as in planning, and the unit is sent to
                                                ' FinalX, FinalY directly.
                                                If game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0) = True Then
                                                    If game.Data.UnitObj(u).FinalX > -1 And game.Data.UnitObj(u).FinalY > -1 Then
                                                        If game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(u).FinalX, game.Data.UnitObj(u).FinalY, 0) = True Then
                                                            capcenter.x = game.Data.UnitObj(u).FinalX : capcenter.y = game.Data.UnitObj(u).FinalY
                                                            actcapcost = game.HandyFunctionsObj.Distance(capcenter.x, capcenter.y, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, 9999)
                                                            roadcost = SupplyMatrixReal(capcenter.x, capcenter.y)
                                                            akt_sf = game.HandyFunctionsObj.Distance(game.Data.UnitObj(u).FinalX, game.Data.UnitObj(u).FinalY, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, 9999)
                                                            unitcost = SupplyMatrixReal(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)
                                                            If game.Data.UnitObj(u).AIAttackStyle = 3 Then
                                                                too = game.Data.UnitObj(u).AIAttack
                                                            Else
                                                                too = game.Data.UnitObj(u).AIDefend
                                                            End If
                                                            ' The distance threshold is 2 times
                                                            ' GetHexSpeedofUnit here against 3.5 in planning, so
                                                            ' a speed of 4 needs a distance over 8, and
                                                            ' CanBeStrategiclyTransferred must also pass.
                                                            If too > -1 And roadcost < 9999 And unitcost < 9999 And GetHexSpeedofUnit(u, True) * 2 < actcapcost Then
                                                                If CanBeStrategiclyTransferred(u) = True Then
                                                                    k = AreaFuzzyVP(too) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(AreaCenter(too).x, AreaCenter(too).y) + game.Data.MapObj(0).HexObj(AreaCenter(too).x, AreaCenter(too).y).VP
                                                                    ' Every unit reaching this point passed the
                                                                    ' TempStrategic filter, so all weights are scaled by
                                                                    ' the same ROLEARMOUR factor before the
                                                                    ' VP-over-half-distance formula used in planning.
                                                                    If game.Data.UnitObj(u).TempStrategic = True Then
                                                                        k *= ROLEARMOUR
                                                                    End If
                                                                    k *= 1000
                                                                    k = CInt(k / (actcapcost / 2))
                                                                    prioritylist.Add(u, k, 0, 0, 0, 0, 0, True)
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
                        Next u
                        If prioritylist.Counter > -1 Then
                            prioritylist.Sort()
                            For i0 As Integer = prioritylist.Counter To 0 Step -1
                                If makelog = True Then
                                    AddLog(GroupName(game.Data.UnitObj(prioritylist.Id(i0)).AIGroup) & " : " & game.Data.UnitObj(prioritylist.Id(i0)).Name & " , PRIORITY = " & Str(prioritylist.Weight(i0)))
                                End If
                            Next i0
                            For a As Integer = prioritylist.Counter To 0 Step -1
                                l = prioritylist.Id(a)
                                capcenter.x = game.Data.UnitObj(l).FinalX : capcenter.y = game.Data.UnitObj(l).FinalY : capcenter.map = 0 : capcenter.onmap = True
                                If capcenter.onmap = True Then
                                    ' A destination is used only when its hex holds no more units
                                    ' than ROLETACTICALBOMBER.
                                    If game.Data.MapObj(0).HexObj(capcenter.x, capcenter.y).UnitCounter <= ROLETACTICALBOMBER Then
                                        ' Predicting from the unit gives its cost to FinalX,
                                        ' FinalY, charged the same way as in planning.
                                        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(highhq).Regime, CInt(game.Data.RuleVar(captype)), navy, CInt(game.Data.RuleVar(78)), game.Data.UnitObj(l).X, game.Data.UnitObj(l).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                        game.EditObj.TargetX = capcenter.x : game.EditObj.TargetY = capcenter.y : game.EditObj.OrderUnit = l : game.EditObj.OrderTarget = highhq
                                        actcapcost = game.EditObj.TempValue(0).Value(game.EditObj.TargetX, game.EditObj.TargetY)
                                        actcapcost += CInt(game.Data.RuleVar(351))
                                        actcapcost *= game.HandyFunctionsObj.GetUnitWeight(l, True)
                                        ' capleft is re-read from the headquarters for every unit,
                                        ' so any change DoStrategicTransfer makes to LandCap,
                                        ' NavyCap or AirCap is seen by the next unit.
                                        If captype = 0 Then
                                            capleft = game.Data.UnitObj(highhq).LandCap
                                        End If
                                        If captype = 1 Then
                                            capleft = game.Data.UnitObj(highhq).NavyCap
                                        End If
                                        If captype = 2 Then
                                            capleft = game.Data.UnitObj(highhq).AirCap
                                        End If
                                        ' With RuleVar(802) = 1 all three capacities of the
                                        ' headquarters are set to 9999999, not only the one in
                                        ' use.
                                        If game.Data.RuleVar(802) = 1 Then
                                            capleft = 9999999
                                            game.Data.UnitObj(highhq).LandCap = capleft
                                            game.Data.UnitObj(highhq).NavyCap = capleft
                                            game.Data.UnitObj(highhq).AirCap = capleft
                                        End If
                                        If actcapcost <= capleft Then
                                            If makelog = True Then
                                                AddLog(game.Data.UnitObj(l).Name & " MOVED FROM " & Str(game.Data.UnitObj(l).X) & "," & Str(game.Data.UnitObj(l).Y) & " TO " & Str(game.EditObj.TargetX) & "," & Str(game.EditObj.TargetY))
                                            End If
                                            ' OrderTarget is the headquarters and OrderUnit the
                                            ' unit, both set just above; the capacities logged
                                            ' afterwards show what this call left.
                                            game.ProcessingObj.DoStrategicTransfer(game.EditObj.OrderTarget, game.EditObj.OrderUnit, 2, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap)
                                            If makelog = True Then
                                                If captype = 0 Then
                                                    AddLog("LAND-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(highhq).LandCap))
                                                End If
                                                If captype = 1 Then
                                                    AddLog("NAVY-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(highhq).NavyCap))
                                                End If
                                                If captype = 2 Then
                                                    AddLog("RAIL-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(highhq).AirCap))
                                                End If
                                            End If
                                        Else
                                            ' rejected is not reset between headquarters or types,
                                            ' so after the third rejection every later list ends
                                            ' at its first rejection.
                                            rejected += 1
                                            If rejected > 2 Then
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next a
                            ' Clears the scratch order fields after each headquarters' list.
                            game.EditObj.TargetX = -1 : game.EditObj.TargetY = -1 : game.EditObj.OrderTarget = -1 : game.EditObj.OrderUnit = -1
                        End If
                    End If
                End If
            Next highhq
        Next captype
    End Sub
    ''' <summary>
    ''' Returns "-1" for -1 and "OLD" for numbers above AreaCount; otherwise the name of the area
    ''' centre's hex, optionally prefixed by the number and followed by its coordinates. Str puts a
    ''' leading space before non-negative numbers, so area 5 centred at 10,12 reads " 5) Name( 10,
    ''' 12)".
    ''' </summary>
    Function GetAreaName(ByVal nr As Integer, Optional ByVal withnumber As Boolean = True) As String
        If nr = -1 Then
            GetAreaName = "-1"
            Exit Function
        End If
        If nr > AreaCount Then
            GetAreaName = "OLD"
            Exit Function
        End If
        If withnumber = True Then
            GetAreaName = Str(nr) & ") " & game.HandyFunctionsObj.GetHexName(AreaCenter(nr).x, AreaCenter(nr).y, 0) & "(" & Str(AreaCenter(nr).x) & "," & Str(AreaCenter(nr).y) & ")"
        Else
            GetAreaName = game.HandyFunctionsObj.GetHexName(AreaCenter(nr).x, AreaCenter(nr).y, 0)
        End If
    End Function
    ''' <summary>
    ''' Searches outward from x, y for a hex whose SupplyMatrixReal value is below 9999 and whose
    ''' RoadType is 0 in some direction, returning the best one with onmap True, or onmap False when
    ''' none is found. With unitslot -1 nearer hexes win; with a unitslot the search keeps to hexes
    ''' that unit can reach within its lowest AP, and hexes on its planned path nearer its marker
    ''' win. The caller must fill SupplyMatrixReal first.
    ''' </summary>
    Public Function GetCloseFriendlyRoadHex(ByVal x As Integer, ByVal y As Integer, ByVal maxdistance As Integer, Optional ByVal unitslot As Integer = -1) As Coordinate
        ' ptemp holds ring numbers (start 1, unvisited 0) and ptemp2 path scores; both are
        ' class-level grids reset on every call.
        For j As Integer = 0 To game.Data.MapObj(0).MapWidth
            For k As Integer = 0 To game.Data.MapObj(0).MapHeight
                ptemp(j, k) = 0 : ptemp2(j, k) = 0
            Next k
        Next j
        Dim cres As New SimpleList
        ptemp(x, y) = 1
        Dim ok As Integer = 0
        Dim ok2 As Integer = 1
        Dim idnr As Integer = 0
        Dim cid As Integer
        Dim ss As Integer
        Dim newpos As Coordinate
        ' The path from MarkerHasCoord back to the unit is traced through MoveMatrixCameFrom,
        ' scoring 999 at the marker and one less per step back; the unit's own hex and hexes off
        ' the path stay 0. An off-map marker is returned at once, and an off-map came-from ends
        ' the trace early.
        If unitslot > -1 Then
            newpos = MarkerHasCoord(unitslot)
            If newpos.onmap = False Then
                Return newpos
            End If
            cid = MoveMatrixUnit(unitslot)
            Dim sb2 As Integer = 1000
            Do While Not (newpos.x = game.Data.UnitObj(cid).X And newpos.y = game.Data.UnitObj(cid).Y)
                sb2 = sb2 - 1
                ptemp2(newpos.x, newpos.y) = sb2
                Dim sss2 As sCoordinate = Me.MoveMatrixCameFrom(unitslot, newpos.x, newpos.y)
                newpos.x = sss2.x : newpos.y = sss2.y : newpos.onmap = sss2.onmap
                If newpos.onmap = False Then
                    GoTo k01
                End If
            Loop
        End If
k01:
        ' The start hex adds one entry per direction with road type 0, so it may be listed up to
        ' six times with the same weight and coordinates.
        For l As Integer = 0 To 5
            If Me.SupplyMatrixReal(x, y) < 9999 AndAlso Me.game.Data.MapObj(0).HexObj(x, y).RoadType(l) = 0 Then
                idnr = idnr + 1
                If unitslot = -1 Then
                    cres.Add(idnr, STRATEGY_MINIMUMEPATURN, x, y, 0, 0, 0, True)
                Else
                    cres.Add(idnr, ptemp2(x, y), x, y, 0, 0, 0, True)
                End If
            End If
        Next l
        ' Expands ring by ring while the last ring added a hex; because ok is tested before it is
        ' raised, hexes up to maxdistance + 1 steps away are reached, 4 steps for maxdistance 3.
        Do While ok2 = 1 And ok <= maxdistance
            ok = ok + 1
            ok2 = 0
            For j As Integer = 0 To game.Data.MapObj(0).MapWidth
                For k As Integer = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(j, k) = ok Then
                        For l As Integer = 1 To 6
                            newpos = game.HandyFunctionsObj.HexNeighbour(j, k, 0, l)
                            If newpos.onmap = True And ptemp(newpos.x, newpos.y) = 0 Then
                                ss = 0
                                If unitslot = -1 Then
                                    ss = 1
                                Else
                                    ' With a unitslot a hex is entered only if its MoveMatrix cost
                                    ' is within GetLowestAp of that unit, so the rings follow what
                                    ' the unit can reach.
                                    If Me.MoveMatrix(unitslot, newpos.x, newpos.y) <= game.HandyFunctionsObj.GetLowestAp(MoveMatrixUnit(unitslot), False) Then
                                        ss = 1
                                    End If
                                End If
                                If ss = 1 Then
                                    ' A hex is marked when first reached, so each hex is visited
                                    ' once and carries its shortest step count plus 1.
                                    ptemp(newpos.x, newpos.y) = ok + 1 : ok2 = 1
                                    If Me.SupplyMatrixReal(newpos.x, newpos.y) < 9999 Then
                                        For m As Integer = 0 To 5
                                            If Me.game.Data.MapObj(0).HexObj(newpos.x, newpos.y).RoadType(m) = 0 Then
                                                idnr = idnr + 1
                                                If unitslot = -1 Then
                                                    ' Weight drops by one per ring: the start gets
                                                    ' STRATEGY_MINIMUMEPATURN, a hex 1 step away that
                                                    ' minus 1, 2 steps away minus 2, so nearer hexes
                                                    ' carry larger weights.
                                                    cres.Add(idnr, STRATEGY_MINIMUMEPATURN - ok, newpos.x, newpos.y, 0, 0, 0, True)
                                                Else
                                                    cres.Add(idnr, ptemp2(newpos.x, newpos.y), newpos.x, newpos.y, 0, 0, 0, True)
                                                End If
                                            End If
                                        Next m
                                    End If
                                End If
                            End If
                        Next l
                    End If
                Next k
            Next j
        Loop
        If cres.Counter = -1 Then
            newpos.onmap = False
            Return newpos
        Else
            cres.Sort()
            ' The entry at the end of the sorted list is returned; Data1 and Data2 hold its x and
            ' y.
            newpos.x = cres.Data1(cres.Counter) : newpos.y = cres.Data2(cres.Counter) : newpos.onmap = True
            Return newpos
        End If
    End Function
    ''' <summary>
    ''' Returns the current turn's UberRegime when it has one (above -1), otherwise the turn itself;
    ''' only one level is followed.
    ''' </summary>
    Public Function GetGameDataTurn() As Integer
        If Me.game.Data.RegimeObj(Me.game.Data.Turn).UberRegime > -1 Then
            GetGameDataTurn = Me.game.Data.RegimeObj(Me.game.Data.Turn).UberRegime
        Else
            GetGameDataTurn = Me.game.Data.Turn
        End If
    End Function
    ''' <summary>
    ''' Maps a regime to its UberRegime when set, otherwise to itself; -1 stays -1 without touching
    ''' RegimeObj. Comparing a unit's GetRegime with GetGameDataTurn makes a regime and its
    ''' UberRegime compare equal.
    ''' </summary>
    Public Function GetRegime(ByVal nr As Integer) As Integer
        If nr = -1 Then
            GetRegime = -1
            Exit Function
        End If
        If Me.game.Data.RegimeObj(nr).UberRegime > -1 Then
            GetRegime = Me.game.Data.RegimeObj(nr).UberRegime
        Else
            GetRegime = nr
        End If
    End Function
End Class
