' Computes hex-grid geometry over the maps in game.Data, answers questions about a hex's units,
' and prepares per-map scratch grids in game.EditObj. HexNeighbour and HexNeighbourSameMap turn a
' facing into a Coordinate. Facings 1 to 6 are the ring, and HexNeighbour numbers a hex's
' connections from 7 upward; in both, the diagonal neighbours of an even column sit one row lower
' in y than those of an odd column. Distance, HexFacing and VisibleEnemyUnitsInOrAroundHEx are
' built on these neighbour lookups. The unit queries walk a hex's UnitList from 0 to UnitCounter,
' where -1 means empty, and use CanWeSeeUnit for visibility; ClickOnHexGivesUnit can also reorder
' that list in place. The RedimTemp routines size and fill the scratch grids, so one must run
' before BlowBridgeHexHighlight or any other code indexes them.
Partial Public Class HandyFunctionsclass


    ''' <summary>
    ''' Facings 1 to 6 go round the ring starting at y-1 and turning through x+1. Facings above 6
    ''' number the hex's connections in the order of its connection arrays.
    ''' </summary>
    Public Function HexNeighbour(ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tfacing As Integer) As Coordinate
        Dim tx As Integer
        Dim ty As Integer
        Dim tmap As Integer

        Dim dummy As Integer
        Dim Counter As Integer

        Dim result As New Coordinate


        ' The offsets below are those of an odd column; the parity step further down moves the
        ' diagonal facings of an even column up one row.
        If tfacing = 1 Then
            tx = cx
            ty = cy - 1
            tmap = cmap
        End If
        If tfacing = 2 Then
            tx = cx + 1
            ty = cy
            tmap = cmap
        End If
        If tfacing = 3 Then
            tx = cx + 1
            ty = cy + 1
            tmap = cmap
        End If
        If tfacing = 4 Then
            tx = cx
            ty = cy + 1
            tmap = cmap
        End If
        If tfacing = 5 Then
            tx = cx - 1
            ty = cy + 1
            tmap = cmap
        End If
        If tfacing = 6 Then
            tx = cx - 1
            ty = cy
            tmap = cmap
        End If

        ' Connection slots start after the six ring facings. A connection with ConnectionX -1
        ' stands for every hex of its target map and takes (MapWidth+1)*(MapHeight+1) consecutive
        ' slots; any other connection takes one slot. Counter holds the last slot used so far.
        If tfacing > 6 Then
            Counter = 6

            If game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionCount > -1 Then
                For Dummy = 0 To game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionCount

                    If game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionX(Dummy) = -1 Then
                        Dim tempix As Integer
                        tempix = Counter
                        ' Example: with Counter at 6 and a target map of MapWidth 9 and MapHeight
                        ' 4, this connection owns slots 7 to 56.
                        Counter += (game.Data.MapObj(game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionMap(Dummy)).MapWidth + 1) * (game.Data.MapObj(game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionMap(Dummy)).MapHeight + 1)
                        If tfacing <= Counter Then
                            ' Converts the facing to a zero-based, row-major cell index on the
                            ' target map. Facing 18 in the example above gives index 11, so x = 11
                            ' Mod 10 = 1 and y = Int(11 / 10) = 1.
                            tfacing -= (tempix + 1)
                            tx = tfacing Mod (game.Data.MapObj(game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionMap(Dummy)).MapWidth + 1)
                            ty = CInt(Int(tfacing / (game.Data.MapObj(game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionMap(Dummy)).MapWidth + 1)))
                            tmap = game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionMap(Dummy)

                            result.onmap = True
                            result.x = tx
                            result.y = ty
                            result.map = tmap
                            Return result
                        End If
                    Else
                        ' A single-hex connection takes one slot and returns its stored x, y and
                        ' map directly.
                        Dim tempix As Integer
                        tempix = Counter
                        Counter += 1
                        If tfacing <= Counter Then

                            result.onmap = True
                            result.x = game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionX(Dummy)
                            result.y = game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionY(Dummy)
                            result.map = game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionMap(Dummy)
                            Return result
                        End If
                    End If


                Next Dummy
            End If


        Else
            ' Only x wraps on a looping map. A y step past the top or bottom is not wrapped, so
            ' the bounds test below reports it as off the map.
            If game.Data.MapObj(cmap).MapLoop = True Then
                If tx > game.Data.MapObj(cmap).MapWidth Then tx = 0
                If tx < 0 Then tx = game.Data.MapObj(cmap).MapWidth
            End If

            ' Adding 10 keeps the Mod operand non-negative for cx down to -10, since VB's Mod
            ' takes the sign of the dividend. Example: from (2,5), facing 2 gives (3,4) and facing
            ' 3 gives (3,5); from (3,5) they give (4,5) and (4,6).
            If (cx + 10) Mod 2 = 0 And Not (tfacing = 1 Or tfacing = 4) Then
                ty -= 1
            End If

            ' An off-map result only sets onmap False and leaves x, y and map at their defaults,
            ' so callers must test onmap before using them.
            If tx < 0 Or ty < 0 Or tx > game.Data.MapObj(cmap).MapWidth Or ty > game.Data.MapObj(cmap).MapHeight Then
                result.onmap = False
            Else
                result.onmap = True
                result.x = tx
                result.y = ty
                result.map = tmap
            End If

        End If

        ' A facing above 6 that exceeds every connection slot, or a hex with ConnectionCount -1,
        ' returns result exactly as New Coordinate left it.
        Return result
    End Function



    ''' <summary>
    ''' Ring-only variant of HexNeighbour: facings above 6 are never looked up as connections, and
    ''' on a looping map it accepts an x lying past the right edge.
    ''' </summary>
    Public Function HexNeighbourSameMap(ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tfacing As Integer) As Coordinate
        Dim tx As Integer
        Dim ty As Integer
        Dim tmap As Integer
        Dim result As New Coordinate


        ' When the map loops, RuleVar(329) is 0 and Round is above 0, an x beyond MapWidth is
        ' pulled back by one map width before stepping. With MapWidth 19, cx 21 becomes 1, and the
        ' parity test below then uses the adjusted cx.
        If game.Data.MapObj(cmap).MapLoop = True And game.Data.RuleVar(329) = 0 And game.Data.Round > 0 Then
            If cx > game.Data.MapObj(cmap).MapWidth Then
                cx -= game.Data.MapObj(cmap).MapWidth + 1
            End If
        End If

        If tfacing = 1 Then
            tx = cx
            ty = cy - 1
            tmap = cmap
        End If
        If tfacing = 2 Then
            tx = cx + 1
            ty = cy
            tmap = cmap
        End If
        If tfacing = 3 Then
            tx = cx + 1
            ty = cy + 1
            tmap = cmap
        End If
        If tfacing = 4 Then
            tx = cx
            ty = cy + 1
            tmap = cmap
        End If
        If tfacing = 5 Then
            tx = cx - 1
            ty = cy + 1
            tmap = cmap
        End If
        If tfacing = 6 Then
            tx = cx - 1
            ty = cy
            tmap = cmap
        End If

        If game.Data.MapObj(cmap).MapLoop = True Then
            If tx > game.Data.MapObj(cmap).MapWidth Then tx = 0
            If tx < 0 Then tx = game.Data.MapObj(cmap).MapWidth
        End If

        If (cx + 10) Mod 2 = 0 And Not (tfacing = 1 Or tfacing = 4) Then
            ty -= 1
        End If

        If tx < 0 Or ty < 0 Or tx > game.Data.MapObj(cmap).MapWidth Or ty > game.Data.MapObj(cmap).MapHeight Then
            result.onmap = False
        Else
            result.onmap = True
            result.x = tx
            result.y = ty
            result.map = tmap
        End If
        Return result


    End Function


    ''' <summary>
    ''' Returns the number of hex steps between two hexes: 0 for the same hex, and 9999 when the
    ''' hexes are not linked or lie farther than maxdistance. Across maps only a direct connection
    ''' neighbour counts, which gives 1.
    ''' </summary>
    Public Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal maxdistance As Integer = 9999) As Integer
        Dim dx As Long
        Dim dy As Long
        Dim tx As Long
        Dim ty As Long
        Dim counter As Long
        Dim tempres As Coordinate
        Dim tempc As Long
        Dim tempnc As Long

        Dim tempgcc As Long


        If map1 <> map2 Then

            ' Connection facings run from 7 to HexNeighbourCount, so this scan tests every
            ' connection of the start hex but never more than one step.
            tempnc = game.HandyFunctionsObj.HexNeighbourCount(x1, y1, map1)


            For tempc = 7L To tempnc
                tempres = game.HandyFunctionsObj.HexNeighbour(x1, y1, map1, CInt(tempc))
                If tempres.onmap = True Then
                    If tempres.map = map2 And tempres.x = x2 And tempres.y = y2 Then Return 1
                End If
            Next tempc

            Return 9999
        End If

        If x1 = x2 And y1 = y2 Then
            Return 0
        End If

        'map loop?

        If game.Data.MapObj(0).MapLoop = True Then
            ' Wrap handling always reads map 0's MapLoop and MapWidth, whatever map1 is. Example:
            ' with MapWidth 39 the threshold is Int(19.5)+1 = 20. For x1 2 and x2 37 the gap of 35
            ' exceeds it, so x1 becomes 42 and the walk covers 5 columns across the seam instead
            ' of 35.
            If Math.Abs(x2 - x1) > Int(game.Data.MapObj(0).MapWidth / 2) + 1 Then
                'map loop, we want the shortest distance
                If x1 < x2 Then
                    x1 += game.Data.MapObj(0).MapWidth + 1
                Else
                    x2 += game.Data.MapObj(0).MapWidth + 1
                End If
            End If
        End If

        tx = x1
        ty = y1

        ' Greedy walk: each pass moves one column toward x2 and, where the parity rule allows, one
        ' row toward y2, so each pass is one hex step and the pass count is the distance. After
        ' 500 passes the loop ends; if maxdistance is above 500 and the target was not reached,
        ' counter is 501 and that is returned.
        For counter = 1L To 500L

            dx = 0

            If x2 > tx Then
                dx = 1
                tx += 1
            End If

            If tx > x2 Then
                dx = 1
                tx -= 1
            End If

            ' The parity of the column just entered decides which diagonal is allowed. Entering an
            ' even column allows a row increase together with the column step, and entering an odd
            ' column allows a row decrease; otherwise the row changes only on a pass with no
            ' column step. Example: (2,5) to (4,3) passes (3,4), (4,4) and (4,3), giving 3.
            If tx Mod 2 = 0 Then
                If y2 > ty Then ty += 1
                If ty > y2 And dx = 0 Then ty -= 1
            Else
                If y2 > ty And dx = 0 Then ty += 1
                If ty > y2 Then ty -= 1
            End If

            If ty = y2 And tx = x2 Then Exit For

            ' This test comes after the target test, so a hex exactly maxdistance away is still
            ' returned with its distance.
            If counter >= maxdistance Then Return 9999

        Next counter

        Return CInt(counter)
    End Function

    ''' <summary>
    ''' Returns the facing, 1 to 6, under which the destination is a ring neighbour of the origin,
    ''' or -1 when the maps differ or nothing matches. If several facings match, the highest one is
    ''' kept, because each match overwrites tres.
    ''' </summary>
    Public Function HexFacing(ByVal ox As Integer, ByVal oy As Integer, ByVal omap As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal dmap As Integer) As Integer
        Dim counter As Integer
        Dim tres As Integer
        Dim tempresult As Coordinate

        If omap <> dmap Then
            Return -1
        End If

        tres = -1

        For counter = 1 To 6
            tempresult = HexNeighbourSameMap(ox, oy, omap, counter)

            If tempresult.onmap = True Then
                If tempresult.x = dx And tempresult.y = dy Then tres = counter
            End If
        Next counter

        Return tres

    End Function


    ''' <summary>
    ''' True when the hex holds at least one unit of a regime other than regnr that passes the
    ''' filters below for the given flags. A unit whose regime relation to regnr is 2 is never
    ''' counted. A relation of 1 is also never counted when the hex has Regime -1 and RuleVar(525)
    ''' is 1.
    ''' </summary>
    Public Function VisibleEnemyUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, _
    Optional ByVal alsoinvisible As Boolean = False, Optional ByVal alwaysshowotherregime As Boolean = False, Optional ByVal testingforattack As Boolean = False) As Boolean

        'alsoinvisible returns true for both invisible and visible enemy units


        Dim tcounter As Integer = 0
        Dim ucount As Integer
        Dim uc As Integer
        Dim uid As Integer
        Dim tval As Integer

        If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
            For ucount = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter

                uid = game.Data.MapObj(map).HexObj(x, y).UnitList(ucount)

                If game.Data.UnitObj(uid).Regime <> regnr Then
                    tval = 0
                    If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(uid).Regime) = 2 Then tval = 1
                    If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(uid).Regime) = 1 Then
                        'stopzone
                        If game.Data.MapObj(map).HexObj(x, y).Regime = -1 And game.Data.RuleVar(525) = 1 Then tval = 1
                    End If

                    ' When IsHostileOrSelf holds for the unit's regime or for the hex's owner, the
                    ' unit counts if CanWeSeeUnit is positive for regnr, or unconditionally when
                    ' alsoinvisible is set.
                    If tval = 0 Then
                        If IsHostileOrSelf(regnr, game.Data.UnitObj(uid).Regime) = True Or IsHostileOrSelf(regnr, game.Data.MapObj(map).HexObj(x, y).Regime) = True Then ' hexempty 15july04
                            If alsoinvisible = False Then
                                If CanWeSeeUnit(uid, regnr) > 0 Then tcounter += 1
                            Else
                                tcounter += 1 ' hexempty 15july04
                            End If

                        Else
                            ' Otherwise the unit never counts when testingforattack is set.
                            ' Without that flag, a visible unit counts, and with alsoinvisible a
                            ' unit counts only when alwaysshowotherregime is also set.
                            If Not testingforattack Then

                                If alsoinvisible = False Then
                                    If CanWeSeeUnit(uid, regnr) > 0 Then
                                        If regnr <> game.Data.UnitObj(uid).Regime Then tcounter += 1 ' hexempty 15july04
                                    End If
                                Else
                                    If alwaysshowotherregime = True Then
                                        If regnr <> game.Data.UnitObj(uid).Regime Then tcounter += 1
                                    End If
                                End If
                            End If
                        End If

                    End If

                End If

            Next ucount

        End If

        ' Every unit is examined even after the first hit; only whether the count is above zero
        ' decides the result.
        If tcounter > 0 Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Checks the hex itself first, then every neighbour including connection facings above 6, and
    ''' returns on the first hit.
    ''' </summary>
    Public Function VisibleEnemyUnitsInOrAroundHEx(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, _
        Optional ByVal alsoinvisible As Boolean = False, Optional ByVal alwaysshowotherregime As Boolean = False, Optional ByVal testingforattack As Boolean = False) As Boolean

        Dim tres As Boolean

        tres = VisibleEnemyUnitsInHex(x, y, map, regnr, alsoinvisible, alwaysshowotherregime, testingforattack)
        If tres = True Then Return True

        Dim counter As Integer
        Dim tempresult As Coordinate
        Dim hc As Integer

        hc = HexNeighbourCount(x, y, map)
        For counter = 1 To hc
            tempresult = HexNeighbour(x, y, map, counter)
            If tempresult.onmap = True Then
                ' Neighbour hexes whose Regime equals regnr are skipped entirely, so units
                ' standing in hexes owned by regnr are never considered.
                If game.Data.MapObj(tempresult.map).HexObj(tempresult.x, tempresult.y).Regime <> regnr Then
                    tres = VisibleEnemyUnitsInHex(tempresult.x, tempresult.y, tempresult.map, regnr, alsoinvisible, alwaysshowotherregime, testingforattack)
                    If tres = True Then Return True
                End If
            End If
        Next counter

        Return False

    End Function


    ''' <summary>
    ''' True when any unit in the hex belongs to a regime other than RegX; an empty hex (UnitCounter
    ''' -1) gives False.
    ''' </summary>
    Public Function NonRegimeXUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal RegX As Integer) As Boolean
        Dim tcounter As Integer = 0
        Dim ucount As Integer
        Dim uc As Integer
        Dim uid As Integer

        If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
            For ucount = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter

                uid = game.Data.MapObj(map).HexObj(x, y).UnitList(ucount)

                If game.Data.UnitObj(uid).Regime <> RegX Then tcounter += 1
            Next ucount
        End If

        If tcounter > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when any unit in the hex belongs to RegX; an empty hex gives False.
    ''' </summary>
    Public Function RegimeXUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal RegX As Integer) As Boolean
        Dim tcounter As Integer = 0
        Dim ucount As Integer
        Dim uc As Integer
        Dim uid As Integer

        If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
            For ucount = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter

                uid = game.Data.MapObj(map).HexObj(x, y).UnitList(ucount)

                If game.Data.UnitObj(uid).Regime = RegX Then tcounter += 1
            Next ucount
        End If

        If tcounter > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns the unit id a click on hex (x,y) selects, or -1 when the hex is out of bounds or
    ''' nothing there is visible. Visibility is judged with game.Data.Turn as the regime. remx and
    ''' remy are the click position inside the hex, and b sets the rotation direction on a repeat
    ''' click.
    ''' </summary>
    Public Function ClickOnHexGivesUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal firstclick As Boolean, ByVal b As Integer, Optional ByVal remx As Integer = 0, Optional ByVal remy As Integer = 0) As Integer
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then
            Return -1
        End If

        Dim tid As Integer
        Dim tcount As Integer
        Dim t As Integer
        Dim p As Integer
        Dim apid As Integer
        Dim hxhcounter As Integer
        Dim id As Integer

        ' Counts the units visible on the current turn. With UnitCounter -1 the loop does not run
        ' and tcount stays 0.
        For t = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            tid = game.Data.MapObj(map).HexObj(x, y).UnitList(t)
            If CanWeSeeUnit(tid, game.Data.Turn) > 0 Then
                tcount += 1
            End If
        Next t

        ' Spread view at Zoom 1 with one to five visible units: the click offset picks a slot.
        ' remx below 64 splits the hex left from right and remy above 48 picks one half row, and
        ' with five units a central box from 45 to 82 by 30 to 67 overrides to slot 1. Example:
        ' four units with remx 70 and remy 20 give slot 3.
        If game.EditObj.Zoom = 1 And tcount > 0 And tcount <= 5 And game.EditObj.SpreadUnit = True Then
            Dim Hexpos As Integer

            If tcount = 1 Then Hexpos = 1
            If tcount = 2 Then
                If remx < 64 Then
                    Hexpos = 2
                Else
                    Hexpos = 1
                End If
            End If
            If tcount = 3 Then
                If remy > 48 Then
                    If remx < 64 Then
                        Hexpos = 2
                    Else
                        Hexpos = 1
                    End If
                Else
                    Hexpos = 3
                End If
            End If
            If tcount = 4 Then
                If remy > 48 Then
                    If remx < 64 Then
                        Hexpos = 2
                    Else
                        Hexpos = 1
                    End If
                Else
                    If remx < 64 Then
                        Hexpos = 4
                    Else
                        Hexpos = 3
                    End If
                End If
            End If
            If tcount = 5 Then
                If remy > 48 Then
                    If remx < 64 Then
                        Hexpos = 3
                    Else
                        Hexpos = 2
                    End If
                Else
                    If remx < 64 Then
                        Hexpos = 5
                    Else
                        Hexpos = 4
                    End If
                End If
                If remx >= 45 And remy >= 30 And remx <= 82 And remy <= 67 Then
                    Hexpos = 1
                End If
            End If

            ' Slots count visible units only, in UnitList order, so the Hexpos-th visible unit is
            ' returned and hidden units take no slot.
            tcount = 0

            If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
                For hxhcounter = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter

                    apid = game.Data.MapObj(map).HexObj(x, y).UnitList(hxhcounter)


                    If CanWeSeeUnit(apid, game.Data.Turn) > 0 Then
                        tcount += 1
                        If Hexpos = tcount Then Return apid
                    End If

                Next hxhcounter
                Return -1
            End If

        End If


        ' A first click returns the first visible unit in list order.
        If firstclick = True Then

            If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then
                For hxhcounter = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter

                    apid = game.Data.MapObj(map).HexObj(x, y).UnitList(hxhcounter)

                    If CanWeSeeUnit(apid, game.Data.Turn) > 0 Then
                        Return apid
                    End If
                Next hxhcounter
                Return -1
            Else
                Return -1
            End If

        Else


            ' A repeat click rotates the hex's stored UnitList in place, which changes the order
            ' for every later reader. b = 2 moves the last entry to the front, and any other b
            ' moves the first entry to the end; for example A, B, C becomes B, C, A.
            If game.Data.MapObj(map).HexObj(x, y).UnitCounter > -1 Then

                'Shift the units in the hex

                If b = 2 Then
                    id = game.Data.MapObj(map).HexObj(x, y).UnitList(game.Data.MapObj(map).HexObj(x, y).UnitCounter)
                    If game.Data.MapObj(map).HexObj(x, y).UnitCounter > 0 Then
                        For tcount = game.Data.MapObj(map).HexObj(x, y).UnitCounter To 1 Step -1
                            game.Data.MapObj(map).HexObj(x, y).UnitList(tcount) = game.Data.MapObj(map).HexObj(x, y).UnitList(tcount - 1)
                        Next tcount

                    End If
                    game.Data.MapObj(map).HexObj(x, y).UnitList(0) = id
                Else
                    id = game.Data.MapObj(map).HexObj(x, y).UnitList(0)
                    If game.Data.MapObj(map).HexObj(x, y).UnitCounter > 0 Then
                        For tcount = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter - 1
                            game.Data.MapObj(map).HexObj(x, y).UnitList(tcount) = game.Data.MapObj(map).HexObj(x, y).UnitList(tcount + 1)
                        Next
                    End If
                    game.Data.MapObj(map).HexObj(x, y).UnitList(game.Data.MapObj(map).HexObj(x, y).UnitCounter) = id
                End If

                ' This call cannot take the spread branch: that branch would already have
                ' returned, and the rotation leaves the visible count unchanged. So it returns the
                ' first visible unit in the new order, or -1.
                Return ClickOnHexGivesUnit(x, y, map, True, b)

            Else
                Return -1
            End If
        End If

    End Function


    ''' <summary>
    ''' Makes TempValue hold one MapMatrix2 per map, 0 to MapCounter, and fills every cell from
    ''' 0..MapWidth by 0..MapHeight with setvalue. A stored matrix is reused when its Width and
    ''' Height equal the map's MapWidth and MapHeight; otherwise it is replaced.
    ''' </summary>
    Public Sub RedimTempValue(ByVal setvalue As Integer)
        Dim tm As Integer
        Dim tx As Integer
        Dim ty As Integer

        ' ReDim without Preserve discards every stored matrix, so after growth each map gets a
        ' fresh one below. An array that is already long enough is kept as it is.
        If UBound(game.EditObj.TempValue) < game.Data.MapCounter Then
            ReDim game.EditObj.TempValue(0 To game.Data.MapCounter)
        End If

        For tm = 0 To game.Data.MapCounter
            Dim tpass As Integer = 0

            If Not IsNothing(game.EditObj.TempValue(tm)) Then

                If game.EditObj.TempValue(tm).Width = game.Data.MapObj(tm).MapWidth Then
                    If game.EditObj.TempValue(tm).Height = game.Data.MapObj(tm).MapHeight Then

                        For tx = 0 To game.Data.MapObj(tm).MapWidth
                            For ty = 0 To game.Data.MapObj(tm).MapHeight
                                game.EditObj.TempValue(tm).Value(tx, ty) = setvalue
                            Next ty
                        Next tx
                        tpass = 1
                    End If
                End If
            End If
            If tpass = 0 Then
                game.EditObj.TempValue(tm) = New MapMatrix2(game.Data.MapObj(tm).MapWidth, game.Data.MapObj(tm).MapHeight)
                For tx = 0 To game.Data.MapObj(tm).MapWidth
                    For ty = 0 To game.Data.MapObj(tm).MapHeight
                        game.EditObj.TempValue(tm).Value(tx, ty) = setvalue
                    Next ty
                Next tx
            End If
        Next tm
    End Sub


    ''' <summary>
    ''' Same sizing, reuse and fill as RedimTempValue, applied to TempValueSpecial.
    ''' </summary>
    Public Sub RedimTempValueSpecial(ByVal setvalue As Integer)
        Dim tm As Integer
        Dim tx As Integer
        Dim ty As Integer

        If UBound(game.EditObj.TempValueSpecial) < game.Data.MapCounter Then
            ReDim game.EditObj.TempValueSpecial(0 To game.Data.MapCounter)
        End If

        For tm = 0 To game.Data.MapCounter
            Dim tpass As Integer = 0

            If Not IsNothing(game.EditObj.TempValueSpecial(tm)) Then

                If game.EditObj.TempValueSpecial(tm).Width = game.Data.MapObj(tm).MapWidth Then
                    If game.EditObj.TempValueSpecial(tm).Height = game.Data.MapObj(tm).MapHeight Then

                        For tx = 0 To game.Data.MapObj(tm).MapWidth
                            For ty = 0 To game.Data.MapObj(tm).MapHeight
                                game.EditObj.TempValueSpecial(tm).Value(tx, ty) = setvalue
                            Next ty
                        Next tx
                        tpass = 1
                    End If
                End If
            End If
            If tpass = 0 Then
                game.EditObj.TempValueSpecial(tm) = New MapMatrix2(game.Data.MapObj(tm).MapWidth, game.Data.MapObj(tm).MapHeight)
                For tx = 0 To game.Data.MapObj(tm).MapWidth
                    For ty = 0 To game.Data.MapObj(tm).MapHeight
                        game.EditObj.TempValueSpecial(tm).Value(tx, ty) = setvalue
                    Next ty
                Next tx
            End If
        Next tm
    End Sub

    ''' <summary>
    ''' Same sizing, reuse and fill as RedimTempValue, applied to TempValue2.
    ''' </summary>
    Public Sub RedimTempValue2(ByVal setvalue As Integer)
        Dim tm As Integer
        Dim tx As Integer
        Dim ty As Integer

        If UBound(game.EditObj.TempValue2) < game.Data.MapCounter Then
            ReDim game.EditObj.TempValue2(0 To game.Data.MapCounter)
        End If

        For tm = 0 To game.Data.MapCounter
            Dim tpass As Integer = 0

            If Not IsNothing(game.EditObj.TempValue2(tm)) Then

                If game.EditObj.TempValue2(tm).Width = game.Data.MapObj(tm).MapWidth Then
                    If game.EditObj.TempValue2(tm).Height = game.Data.MapObj(tm).MapHeight Then

                        For tx = 0 To game.Data.MapObj(tm).MapWidth
                            For ty = 0 To game.Data.MapObj(tm).MapHeight
                                game.EditObj.TempValue2(tm).Value(tx, ty) = setvalue
                            Next ty
                        Next tx
                        tpass = 1
                    End If
                End If
            End If
            If tpass = 0 Then
                game.EditObj.TempValue2(tm) = New MapMatrix2(game.Data.MapObj(tm).MapWidth, game.Data.MapObj(tm).MapHeight)
                For tx = 0 To game.Data.MapObj(tm).MapWidth
                    For ty = 0 To game.Data.MapObj(tm).MapHeight
                        game.EditObj.TempValue2(tm).Value(tx, ty) = setvalue
                    Next ty
                Next tx
            End If
        Next tm
    End Sub

    ''' <summary>
    ''' Same sizing, reuse and fill as RedimTempValue, applied to TempValue3.
    ''' </summary>
    Public Sub RedimTempValue3(ByVal setvalue As Integer)
        Dim tm As Integer
        Dim tx As Integer
        Dim ty As Integer

        If UBound(game.EditObj.TempValue3) < game.Data.MapCounter Then
            ReDim game.EditObj.TempValue3(0 To game.Data.MapCounter)
        End If

        For tm = 0 To game.Data.MapCounter
            Dim tpass As Integer = 0

            If Not IsNothing(game.EditObj.TempValue3(tm)) Then

                If game.EditObj.TempValue3(tm).Width = game.Data.MapObj(tm).MapWidth Then
                    If game.EditObj.TempValue3(tm).Height = game.Data.MapObj(tm).MapHeight Then

                        For tx = 0 To game.Data.MapObj(tm).MapWidth
                            For ty = 0 To game.Data.MapObj(tm).MapHeight
                                game.EditObj.TempValue3(tm).Value(tx, ty) = setvalue
                            Next ty
                        Next tx
                        tpass = 1
                    End If
                End If
            End If
            If tpass = 0 Then
                game.EditObj.TempValue3(tm) = New MapMatrix2(game.Data.MapObj(tm).MapWidth, game.Data.MapObj(tm).MapHeight)
                For tx = 0 To game.Data.MapObj(tm).MapWidth
                    For ty = 0 To game.Data.MapObj(tm).MapHeight
                        game.EditObj.TempValue3(tm).Value(tx, ty) = setvalue
                    Next ty
                Next tx
            End If
        Next tm
    End Sub


    ''' <summary>
    ''' Unlike the TempValue routines, always rebuilds the array and creates a new matrix for every
    ''' map before filling, so earlier TempSup grids are never reused.
    ''' </summary>
    Public Sub RedimTempSup(ByVal setvalue As Integer)
        Dim tm As Integer
        Dim tx As Integer
        Dim ty As Integer


        ReDim game.EditObj.TempSup(0 To game.Data.MapCounter)

        For tm = 0 To game.Data.MapCounter

            game.EditObj.TempSup(tm) = New MapMatrix2(game.Data.MapObj(tm).MapWidth, game.Data.MapObj(tm).MapHeight)
            For tx = 0 To game.Data.MapObj(tm).MapWidth
                For ty = 0 To game.Data.MapObj(tm).MapHeight
                    game.EditObj.TempSup(tm).Value(tx, ty) = setvalue
                Next ty
            Next tx

        Next tm
    End Sub

    ''' <summary>
    ''' Rebuilds TempSupCameFrom with a fresh coordinate matrix per map and sets onmap False in
    ''' every cell.
    ''' </summary>
    Public Sub RedimTempSupCameFrom()
        Dim tm As Integer
        Dim tx As Integer
        Dim ty As Integer

        ReDim game.EditObj.TempSupCameFrom(0 To game.Data.MapCounter)

        For tm = 0 To game.Data.MapCounter

            game.EditObj.TempSupCameFrom(tm) = New MapMatrix2Coordinate(game.Data.MapObj(tm).MapWidth, game.Data.MapObj(tm).MapHeight)
            For tx = 0 To game.Data.MapObj(tm).MapWidth
                For ty = 0 To game.Data.MapObj(tm).MapHeight
                    game.EditObj.TempSupCameFrom(tm).Value(tx, ty).onmap = False
                Next ty
            Next tx

        Next tm
    End Sub


    ''' <summary>
    ''' Marks the neighbours reached across a bridge of (x,y). TempValue is reset to 9999 and
    ''' TempValueSpecial to 0 on every map, then each bridged neighbour gets TempValue 0 and is
    ''' appended to TempCoordList.
    ''' </summary>
    Public Sub BlowBridgeHexHighlight(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        RedimTempValue(9999)
        RedimTempValueSpecial(0)


        Dim tdir As Integer
        Dim ti As Integer
        Dim tmc As Coordinate
        Dim tonmap As Boolean


        For tdir = 1 To 6
            tmc = HexNeighbourSameMap(x, y, map, tdir)

            tonmap = tmc.onmap
            If tonmap = True Then
                ' Bridge is indexed 0 to 5, one below the facing, so facing 1 reads Bridge(0).
                ' TempCoordList is not cleared here, so new entries are added to whatever it
                ' already holds.
                If game.Data.MapObj(map).HexObj(x, y).Bridge(tdir - 1) = True Then
                    game.EditObj.TempValue(tmc.map).Value(tmc.x, tmc.y) = 0
                    game.EditObj.TempCoordList.AddCoord(tmc.x, tmc.y, tmc.map)
                End If
            End If
        Next tdir

    End Sub

End Class
