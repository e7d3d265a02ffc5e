' Builds the AI's picture of the map for the regime returned by GetGameDataTurn. It labels
' connected sea zones, then partitions land hexes into areas seeded from historical areas and key
' hexes. It grows that partition several times under different movement rules, and each pass fills
' a different inter-area border matrix. After the passes it adds extra areas for ground left
' uncovered and derives sea links, fuzzy VP and defensive values per area. The only entry point is
' MakeAreaMatrix, and its stages must run in order: later stages read AreaMatrixNarrow,
' AreaMatrixWide, AreaCenter and the border matrices written by earlier ones.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass

#Region "Subs/Functions from NewAI.vb divided into this script"

#Region "Subs/Functions from NewAI.vb"

    ''' <summary>
    ''' Rebuilds all area state from scratch on every call. When tlog is True each stage writes a
    ''' log section. Screenshots depend only on ScreenyLog, and tlog adds just the note that one was
    ''' made. AreaMatrixNarrow and AreaMatrixWide are written by hex index and never resized here,
    ''' so they must already span the map before the call.
    ''' </summary>
    Public Sub MakeAreaMatrix(ByVal tlog As Boolean)

        ' Short integer working variables are reused across stages with different meanings. For
        ' example, q and f are area ids in the extra-area border stage and a weighted sum and
        ' weight total in the fuzzy VP stage; m and n are loop indexes reused by several nested
        ' scans.
        Dim q, k, f, t, tempav, kmid, k2, tdir, minleft As Integer
        Dim tbest, dist, tarmy, tarea, lastav, i, j, m, n, r, i2, j2 As Integer
        Dim skiparmy As Boolean
        Dim TC As Coordinate

        ' Within each partition pass, tar holds the area id claimed by each hex (0 = unclaimed)
        ' and tar2 holds its growth level (0 = unclaimed, 1 = seed, higher = reached later). tar3
        ' marks the band of hexes near other regimes' narrow areas. Later, tar and tar2 are
        ' resized to AreaCount x AreaCount and used as scratch copies of border matrices.
        Dim tar(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight), tar2(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight), tar3(,) As Integer
        ' Maps a historical area index k to the compact area id given to it in the current pass; 0
        ' means the area has not been met yet in the scan.
        Dim areaNumber(Game.Data.AreaCounter) As Integer
        Dim tlist() As Integer
        Dim TC2 As Coordinate
        ' Highest VP plus AIVP value seen so far in each historical area. Because it starts at 0,
        ' only hexes with a positive value can move an area centre through the value test.
        Dim lastvalue(Game.Data.AreaCounter) As Integer

        ' Because skiparmy is True, the VP condition in the location test is always met. Any hex
        ' with a location of a non-buildable type therefore becomes its own area.
        skiparmy = True
        AreaCount = 0
        SeaCount = 0
        If tlog = True Then AddLog("MAKEAREAMATRIX")
        If tlog = True Then AddLog("")

        ' ****************
        ' * SEA_ZONES - Mark Sea zones and historical sea zones
        ' ****************

        ReDim SeaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)

        ' Each sea hex not yet labelled starts a new zone id. The inner loop then floods that id
        ' to touching sea hexes, so each zone is a connected sea body. The first zone found is 1,
        ' and 0 means land.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(i, j).LandscapeType).IsSea = True Then
                    If SeaMatrix(i, j) = 0 Then
                        SeaCount = SeaCount + 1
                        SeaMatrix(i, j) = SeaCount
                        ' Now we look through our sea zones and find those hexes that
                        ' match it, then look for neighbouring, unmarked hexes.

                        r = 1
                        ' Flood fill by repeated full-map scans: every pass spreads the current id
                        ' one step further, and r stays 0 only when a pass labels nothing, which
                        ' ends the loop. The cost grows with map size times zone diameter.
                        Do Until r = 0
                            r = 0
                            For m = 0 To Game.Data.MapObj(0).MapWidth
                                For n = 0 To Game.Data.MapObj(0).MapHeight
                                    If SeaMatrix(m, n) = SeaCount Then
                                        If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(m, n).LandscapeType).IsSea = True Then
                                            If SeaMatrix(m, n) = SeaCount Then
                                                For tdir = 1 To 6
                                                    ' HexNeighbour with directions 1 to 6 walks the six
                                                    ' hex neighbours. Off-map neighbours come back with
                                                    ' onmap False and are skipped.
                                                    TC = Game.HandyFunctionsObj.HexNeighbour(m, n, 0, tdir)
                                                    If TC.onmap = True Then
                                                        If SeaMatrix(TC.x, TC.y) = 0 Then
                                                            If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(TC.x, TC.y).LandscapeType).IsSea = True Then
                                                                SeaMatrix(TC.x, TC.y) = SeaCount
                                                                r = 1
                                                            End If
                                                        End If
                                                    End If
                                                Next tdir
                                            End If
                                        End If
                                    End If
                                Next n
                            Next m
                        Loop
                    End If
                End If

            Next j

        Next i

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("SEA ZONES")
        If tlog = True Then AddLog("(note that sea zone count of 0 = no sea zones)")
        If tlog = True Then AddLog("Sea Zone Count: " & VB.Trim(Str(SeaCount)))
        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            ' Screenshot receives the whole sea label matrix, so each zone id shows as a separate
            ' value.
            Screenshot(1, "SEA_ZONES", SeaMatrix)
        End If


        ' ****************
        ' * AREAS
        ' ****************

        ReDim areaNumber(Game.Data.AreaCounter)
        ' ReDim without Preserve returns zeroed arrays, which clears the mapping and best values
        ' from any earlier call before the first area pass.
        ReDim lastvalue(Game.Data.AreaCounter)

        ReDim tar(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim tar2(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)

        ' Seeding scan, repeated almost unchanged in four later passes. Every hex inside a
        ' historical area is a level-1 seed of that area's compact id. Hexes outside every
        ' historical area can become one-hex areas of their own.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                r = 0
                ' Resets both published matrices. Hexes that no later stage assigns therefore read
                ' 0, meaning no area.
                AreaMatrixNarrow(i, j) = 0
                AreaMatrixWide(i, j) = 0
                ' Every historical area is tested, so a hex in several of them ends up with the id
                ' of the highest k. Each of those areas still gets the chance to move its centre
                ' to this hex.
                For k = 0 To Game.Data.AreaCounter

                    If Game.HandyFunctionsObj.IsHexArea(i, j, k) = True Then
                        r = 1
                        ' The first hex met for a historical area (scan order is column by column)
                        ' creates the compact id and becomes the provisional centre. AreaCenter
                        ' and AreaBridges grow by one entry to keep their indexes aligned with
                        ' area ids.
                        If areaNumber(k) = 0 Then
                            AreaCount = AreaCount + 1

                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)

                            areaNumber(k) = AreaCount
                            AreaCenter(areaNumber(k)).x = i
                            AreaCenter(areaNumber(k)).y = j
                            AreaCenter(areaNumber(k)).onmap = True
                        Else
                            ' A later hex of the same area that has a location takes over the
                            ' centre if the current centre has none. For example, centre (2,3)
                            ' without a location gives way to (2,5) with one, but a second located
                            ' hex does not replace (2,5).
                            If Game.Data.MapObj(0).HexObj(i, j).Location > -1 Then
                                If Game.Data.MapObj(0).HexObj(AreaCenter(areaNumber(k)).x, AreaCenter(areaNumber(k)).y).Location = -1 Then
                                    AreaCenter(areaNumber(k)).x = i
                                    AreaCenter(areaNumber(k)).y = j
                                End If
                            End If
                        End If
                        tar2(i, j) = 1
                        tar(i, j) = areaNumber(k)
                        ' The value test runs after the location test and wins over it. Any hex
                        ' whose VP plus AIVP layer value beats the best so far becomes centre, so
                        ' the centre ends on the first hex holding the area's highest positive
                        ' value.
                        If Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) > lastvalue(k) Then
                            AreaCenter(areaNumber(k)).x = i
                            AreaCenter(areaNumber(k)).y = j
                            AreaCenter(areaNumber(k)).onmap = True

                            lastvalue(k) = Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j)
                        End If
                    End If

                Next k

                ' r = 0 means the hex lies in no historical area.
                If r = 0 Then
                    tempav = 0
                    ' Under rule variable 357 equal to 1, any hex with a combined value of at
                    ' least 1 becomes a separate one-hex area.
                    If Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) >= 1 And Game.Data.RuleVar(357) = 1 Then tempav = 1
                    If Game.Data.MapObj(0).HexObj(i, j).Location > -1 And (skiparmy = True Or Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) > 0) Then
                        ' A location whose type is not buildable also makes the hex its own area,
                        ' whatever the rule variable says.
                        If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(i, j).Location).Type).Buildable = False Then tempav = 1
                    End If
                    ' Stand-alone areas are numbered after and between historical ones in scan
                    ' order, so area ids do not follow historical area indexes.
                    If tempav = 1 Then
                        AreaCount = AreaCount + 1
                        tar(i, j) = AreaCount
                        tar2(i, j) = 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = j
                        AreaCenter(AreaCount).onmap = True
                    End If

                End If
            Next j

        Next i

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("AREAS")
        If tlog = True Then AddLog("(note that area count of 0 = no areas)")
        If tlog = True Then AddLog("Area Count: " & VB.Trim(Str(AreaCount)))

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            ' This screenshot shows only the seed hexes, before any growth.
            Screenshot(1, "AREAS", tar)
        End If

        ' ****************
        ' * SORT AREA TO WIDE BORDER + WIDE DISTANCE MATRIX
        ' ****************

        ReDim AreaBorder(AreaCount, AreaCount)
        ' All five border matrices are indexed by area id, 0 to AreaCount. They are sized here to
        ' the count from the first pass and enlarged later once extra areas exist.
        ReDim AreaWideBorder(AreaCount, AreaCount)
        ReDim AreaBroadBorder(AreaCount, AreaCount)
        ReDim AreaNarrowBorder(AreaCount, AreaCount)
        ReDim AreaBorderNoBridge(AreaCount, AreaCount)
        ' Filled only in the narrow pass, which reuses the same seeding rules and so reaches the
        ' same AreaCount as this first pass.
        ReDim AreaIsHistoricalArea(AreaCount)
        r = 1
        t = 0
        ' Wide growth by level. Pass t expands the hexes at level t. Crossing a road side costs 1
        ' and a land side without a river costs 2, and a river side without a road blocks. Since a
        ' level can be skipped, r is allowed to fall below zero: the loop stops only after two
        ' passes in a row add nothing. For example, after the last claim at level 5 (to level 7),
        ' passes 6 and 7 run before it exits.
        Do Until r < -1
            t = t + 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For j = 0 To Game.Data.MapObj(0).MapHeight
                    ' Each hex expands only on the pass matching its level. A hex is claimed by
                    ' whichever neighbour reaches it first in this order and is not revisited, so
                    ' its level may be higher than the cheapest route would give.
                    If tar2(i, j) = t Then
                        For k = 1 To 6
                            TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If TC.onmap = True Then
                                If tar2(TC.x, TC.y) = 0 Then
                                    ' RoadType and RiverType are indexed 0 to 5 while directions
                                    ' run 1 to 6, hence k - 1.
                                    If Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 Then
                                        ' Hexes owned by a sleeping regime are never claimed and
                                        ' stay outside every wide area.
                                        If Game.HandyFunctionsObj.IsSleeping(Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime) = False Then
                                            tar(TC.x, TC.y) = tar(i, j)
                                            tar2(TC.x, TC.y) = tar2(i, j) + 1
                                            r = 1
                                        End If
                                    ElseIf Game.Data.MapObj(0).HexObj(i, j).RiverType(k - 1) <= -1 Then
                                        'a slightline longer move is OK
                                        If Game.HandyFunctionsObj.IsSleeping(Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime) = False Then
                                            tar(TC.x, TC.y) = tar(i, j)
                                            tar2(TC.x, TC.y) = tar2(i, j) + 2
                                            r = 1
                                        End If
                                    End If
                                End If
                            End If
                        Next k
                    End If
                Next j
            Next i
            ' A pass that claims anything leaves r at 0 after this step. Two idle passes bring it
            ' to -2, which ends the loop.
            r = r - 1
        Loop

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                ' Published as the wide partition. Hexes that no growth reached keep 0.
                AreaMatrixWide(i, j) = tar(i, j)
            Next j
        Next i

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("AREAMATRIX WIDE")

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_WIDE", AreaMatrixWide)
        End If

        For i = 1 To AreaCount
            For j = 1 To AreaCount
                AreaBorder(i, j) = 0
                AreaWideBorder(i, j) = 0
                AreaNarrowBorder(i, j) = 0
            Next j
        Next i

        ' Every pair of touching hexes in different areas gives a candidate border cost: the sum
        ' of their growth levels. For example, levels 3 and 4 give 7, and a later pair at levels 2
        ' and 2 lowers the stored value to 4.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                If tar(i, j) > 0 Then
                    For k = 1 To 6
                        TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                        If TC.onmap = True Then
                            If tar(TC.x, TC.y) > 0 And tar(i, j) <> tar(TC.x, TC.y) Then
                                ' border is narrow only if entered via some kind of land transport
                                If Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 Or Game.Data.RuleVar(385) = 1 Then
                                    ' A stored 0 means no border yet, so the first candidate is
                                    ' always taken and later ones only if cheaper. Both directions
                                    ' are written together, which keeps the matrix symmetric.
                                    If (AreaBorder(tar(i, j), tar(TC.x, TC.y)) = 0 Or AreaBorder(tar(i, j), tar(TC.x, TC.y)) > tar2(i, j) + tar2(TC.x, TC.y)) Then

                                        ' When rule variable 385 equals 1, level sums of 40 or
                                        ' more are ignored, so distant meeting points do not
                                        ' create borders.
                                        If (tar2(i, j) + tar2(TC.x, TC.y) < 40) Or (Game.Data.RuleVar(385) = 0) Then
                                            AreaBorder(tar(i, j), tar(TC.x, TC.y)) = tar2(i, j) + tar2(TC.x, TC.y)
                                            AreaBorder(tar(TC.x, TC.y), tar(i, j)) = tar2(i, j) + tar2(TC.x, TC.y)
                                        End If
                                    End If
                                End If

                                ' border is wide only if neither area is sea
                                If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(i, j).LandscapeType).IsSea = False Then
                                    If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(TC.x, TC.y).LandscapeType).IsSea = False Then

                                        If (AreaWideBorder(tar(i, j), tar(TC.x, TC.y)) = 0 Or AreaWideBorder(tar(i, j), tar(TC.x, TC.y)) > tar2(i, j) + tar2(TC.x, TC.y)) Then
                                            If (tar2(i, j) + tar2(TC.x, TC.y) < 40) Or (Game.Data.RuleVar(385) = 0) Then

                                                AreaWideBorder(tar(i, j), tar(TC.x, TC.y)) = tar2(i, j) + tar2(TC.x, TC.y)
                                                AreaWideBorder(tar(TC.x, TC.y), tar(i, j)) = tar2(i, j) + tar2(TC.x, TC.y)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    Next k
                End If
            Next j

        Next i

        ' *
        ' * broad bridge distance matrix
        ' *

        For i = 1 To AreaCount
            For j = 1 To AreaCount
                ' The broad matrix starts as a copy of the regular border, then gains indirect
                ' links through a third area.
                AreaBroadBorder(i, j) = AreaBorder(i, j) ' base the rest on the single area chain distance
            Next j
        Next i

        For i = 1 To AreaCount
            For j = 1 To AreaCount
                If i <> j Then
                    For kmid = 1 To AreaCount
                        ' For each pair, an area kmid bordering both offers the route i to kmid to
                        ' j. The sum replaces the direct value if there is none or it is longer.
                        ' For example, 7 plus 5 gives 12 when i to j was 0 or above 12. Values
                        ' already updated in this sweep feed later comparisons, so longer chains
                        ' can also appear.
                        If AreaBroadBorder(i, kmid) > 0 And AreaBroadBorder(j, kmid) > 0 And (AreaBroadBorder(i, j) = 0 Or AreaBroadBorder(i, j) > (AreaBroadBorder(i, kmid) + AreaBroadBorder(j, kmid))) Then
                            ' Indirect links are kept only while their total stays below
                            ' ROLESTRATEGICBOMBER.
                            If AreaBroadBorder(i, kmid) + AreaBroadBorder(j, kmid) < ROLESTRATEGICBOMBER Then
                                AreaBroadBorder(i, j) = AreaBroadBorder(i, kmid) + AreaBroadBorder(j, kmid)
                            End If
                        End If
                    Next kmid
                End If
            Next j
        Next i

        ' we change to narrow border for several functions, and 'broad' (bridge) for one

        ' *
        ' * narrow bridge rules
        ' *

        AreaCount = 0

        ' Second seeding pass, for the narrow partition. It repeats the seeding rules of the first
        ' pass on fresh arrays, and AreaCount was set back to 0 so ids are reassigned in the same
        ' order.
        ReDim areaNumber(Game.Data.AreaCounter)
        ReDim lastvalue(Game.Data.AreaCounter)

        ReDim tar(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim tar2(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                r = 0
                For k = 0 To Game.Data.AreaCounter
                    If Game.HandyFunctionsObj.IsHexArea(i, j, k) = True Then
                        r = 1
                        If areaNumber(k) = 0 Then
                            AreaCount = AreaCount + 1
                            ' Records which historical area index each compact id came from.
                            ' Stand-alone areas never get an entry here.
                            AreaIsHistoricalArea(AreaCount) = k
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)

                            areaNumber(k) = AreaCount
                            AreaCenter(areaNumber(k)).x = i
                            AreaCenter(areaNumber(k)).y = j
                            AreaCenter(areaNumber(k)).onmap = True
                        Else
                            If Game.Data.MapObj(0).HexObj(i, j).Location > -1 Then
                                If Game.Data.MapObj(0).HexObj(AreaCenter(areaNumber(k)).x, AreaCenter(areaNumber(k)).y).Location = -1 Then
                                    AreaCenter(areaNumber(k)).x = i
                                    AreaCenter(areaNumber(k)).y = j
                                End If
                            End If
                        End If
                        tar2(i, j) = 1
                        tar(i, j) = areaNumber(k)
                        If Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) > lastvalue(k) Then
                            AreaCenter(areaNumber(k)).x = i
                            AreaCenter(areaNumber(k)).y = j
                            AreaCenter(areaNumber(k)).onmap = True

                            lastvalue(k) = Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j)
                        End If
                    End If

                Next k

                If r = 0 Then
                    tempav = 0
                    If Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) >= 1 And Game.Data.RuleVar(357) = 1 Then tempav = 1
                    If Game.Data.MapObj(0).HexObj(i, j).Location > -1 And (skiparmy = True Or Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) > 0) Then
                        If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(i, j).Location).Type).Buildable = False Then tempav = 1
                    End If
                    If tempav = 1 Then
                        AreaCount = AreaCount + 1
                        tar(i, j) = AreaCount
                        tar2(i, j) = 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = j
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next j

        Next i

        ' Drops seed hexes owned by a regime other than the one holding their area's centre. A
        ' narrow area thus starts from same-owner ground only; the centre hex itself always stays.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                If tar(i, j) > 0 Then
                    If Game.Data.MapObj(0).HexObj(i, j).Regime <> Game.Data.MapObj(0).HexObj(AreaCenter(tar(i, j)).x, AreaCenter(tar(i, j)).y).Regime Then
                        tar(i, j) = 0
                        tar2(i, j) = 0
                    End If
                End If

            Next j

        Next i

        ' *
        ' * do a one stage extension, to get sensible narrow matrix
        ' *

        r = 2
        t = 0
        ' Narrow growth spreads only between hexes of the same regime. Road sides cost 1 and land
        ' sides without a river cost 3. Because up to two levels can be empty, r restarts at 2 on
        ' any claim, and the loop ends after three passes in a row add nothing.
        Do Until r < 0
            ' Decrementing before the scan means that, after the last claim, passes run with r at
            ' 1, 0 and -1 before the Until test stops the loop.
            r = r - 1
            t = t + 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For j = 0 To Game.Data.MapObj(0).MapHeight
                    If tar2(i, j) = t Then
                        For k = 1 To 6
                            TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If TC.onmap = True Then
                                If tar2(TC.x, TC.y) = 0 Then
                                    If Game.Data.MapObj(0).HexObj(i, j).Regime = Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime Then
                                        If Game.HandyFunctionsObj.IsSleeping(Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime) = False Then
                                            If Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 Then
                                                tar(TC.x, TC.y) = tar(i, j)
                                                tar2(TC.x, TC.y) = tar2(i, j) + 1
                                                r = 2
                                            ElseIf Game.Data.MapObj(0).HexObj(i, j).RiverType(k - 1) <= -1 Then
                                                tar(TC.x, TC.y) = tar(i, j)
                                                tar2(TC.x, TC.y) = tar2(i, j) + 3
                                                r = 2
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next k
                    End If
                Next j
            Next i
        Loop

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                ' Published as the narrow partition. Cross-owner hexes removed above and hexes not
                ' reached stay 0 until the extra-area stage.
                AreaMatrixNarrow(i, j) = tar(i, j)
            Next j
        Next i

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("AREAMATRIX NARROW")

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_NARROW", AreaMatrixNarrow)
        End If

        ' Same minimum-level-sum rule as the regular border, applied to the narrow partition.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                If tar(i, j) > 0 Then
                    For k = 1 To 6
                        TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                        If TC.onmap = True Then
                            If tar(TC.x, TC.y) > 0 And tar(i, j) <> tar(TC.x, TC.y) Then
                                ' border is narrow if entered via some kind of surface transport
                                If Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 Or Game.Data.RuleVar(385) = 1 Then
                                    If (AreaNarrowBorder(tar(i, j), tar(TC.x, TC.y)) = 0 Or AreaNarrowBorder(tar(i, j), tar(TC.x, TC.y)) > tar2(i, j) + tar2(TC.x, TC.y)) Then

                                        If (tar2(i, j) + tar2(TC.x, TC.y) < 40) Or (Game.Data.RuleVar(385) = 0) Then
                                            AreaNarrowBorder(tar(i, j), tar(TC.x, TC.y)) = tar2(i, j) + tar2(TC.x, TC.y)
                                            AreaNarrowBorder(tar(TC.x, TC.y), tar(i, j)) = tar2(i, j) + tar2(TC.x, TC.y)
                                        End If
                                    End If
                                End If


                            End If
                        End If
                    Next k
                End If
            Next j
        Next i

        ' *
        ' * no bridge rules
        ' *

        AreaCount = 0

        ' Third seeding pass, for the no-bridge border. It also gives every area a fresh, empty
        ' SimpleList of bridges.
        ReDim areaNumber(Game.Data.AreaCounter)
        ReDim lastvalue(Game.Data.AreaCounter)

        ReDim tar(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim tar2(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                r = 0
                For k = 0 To Game.Data.AreaCounter
                    If Game.HandyFunctionsObj.IsHexArea(i, j, k) = True Then
                        r = 1
                        If areaNumber(k) = 0 Then
                            AreaCount = AreaCount + 1
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            AreaBridges(AreaCount) = New SimpleList

                            areaNumber(k) = AreaCount
                            AreaCenter(areaNumber(k)).x = i
                            AreaCenter(areaNumber(k)).y = j
                            AreaCenter(areaNumber(k)).onmap = True
                        Else
                            If Game.Data.MapObj(0).HexObj(i, j).Location > -1 Then
                                If Game.Data.MapObj(0).HexObj(AreaCenter(areaNumber(k)).x, AreaCenter(areaNumber(k)).y).Location = -1 Then
                                    AreaCenter(areaNumber(k)).x = i
                                    AreaCenter(areaNumber(k)).y = j
                                End If
                            End If
                        End If
                        tar2(i, j) = 1
                        tar(i, j) = areaNumber(k)
                        If Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) > lastvalue(k) Then
                            AreaCenter(areaNumber(k)).x = i
                            AreaCenter(areaNumber(k)).y = j
                            AreaCenter(areaNumber(k)).onmap = True

                            lastvalue(k) = Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j)
                        End If
                    End If

                Next k

                If r = 0 Then
                    tempav = 0
                    If Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) >= 1 And Game.Data.RuleVar(357) = 1 Then tempav = 1
                    If Game.Data.MapObj(0).HexObj(i, j).Location > -1 And (skiparmy = True Or Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) > 0) Then
                        If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(i, j).Location).Type).Buildable = False Then tempav = 1
                    End If
                    If tempav = 1 Then
                        AreaCount = AreaCount + 1
                        tar(i, j) = AreaCount
                        tar2(i, j) = 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = j
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If

            Next j

        Next i

        ' *
        ' * do a one stage extension, to get sensible narrow normal matrix
        ' *

        r = 1
        t = 0
        ' Growth here uses only sides that have a road and no river, each costing 1. Since levels
        ' never skip, the loop ends on the first pass that claims nothing.
        Do Until r = 0
            r = 0
            t = t + 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For j = 0 To Game.Data.MapObj(0).MapHeight
                    If tar2(i, j) = t Then
                        For k = 1 To 6
                            TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If TC.onmap = True Then
                                If tar2(TC.x, TC.y) = 0 Then
                                    If Game.Data.MapObj(0).HexObj(i, j).RiverType(k - 1) = -1 Then
                                        If Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 Then
                                            tar(TC.x, TC.y) = tar(i, j)
                                            tar2(TC.x, TC.y) = tar2(i, j) + 1
                                            r = 1

                                        End If
                                    End If
                                End If
                            End If
                        Next k
                    End If
                Next j
            Next i
        Loop

        ' ****************
        ' * SORT AREA TO 'no bridge' BORDER MATRIX
        ' ****************

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight

                If tar(i, j) > 0 Then
                    For k = 1 To 6
                        TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                        If TC.onmap = True Then
                            If tar(TC.x, TC.y) > 0 And tar(i, j) <> tar(TC.x, TC.y) Then
                                ' border is narrow if entered via some kind of surface transport
                                If (Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 Or Game.Data.RuleVar(385) = 1) And Game.Data.MapObj(0).HexObj(i, j).RiverType(k - 1) = -1 Then
                                    If AreaBorderNoBridge(tar(i, j), tar(TC.x, TC.y)) = 0 Or AreaBorderNoBridge(tar(i, j), tar(TC.x, TC.y)) > tar2(i, j) + tar2(TC.x, TC.y) Then
                                        If (tar2(i, j) + tar2(TC.x, TC.y) < 40) Or (Game.Data.RuleVar(385) = 0) Then
                                            AreaBorderNoBridge(tar(i, j), tar(TC.x, TC.y)) = tar2(i, j) + tar2(TC.x, TC.y)
                                            AreaBorderNoBridge(tar(TC.x, TC.y), tar(i, j)) = tar2(i, j) + tar2(TC.x, TC.y)
                                        End If
                                    End If
                                End If


                            End If
                        End If
                    Next k
                End If
            Next j

        Next i

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("AREAMATRIX NO BRIDGE (temporary)")

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            ' Shows the road-only partition that lies behind AreaBorderNoBridge; it is not kept in
            ' any published matrix.
            Screenshot(1, "AREAMATRIX_NO_BRIDGE_TEMP", tar)
        End If


        ' ****************
        ' * AREAS - REALAREAMATRIX AND EXTRA AREAS FOR MULTIPLE BRIDGES
        ' ****************

        AreaCount = 0

        ' Fourth seeding pass. It builds the partition from which bridge links are read and
        ' creates the bridge lists that the rest of the method keeps.
        ReDim areaNumber(Game.Data.AreaCounter)
        ReDim lastvalue(Game.Data.AreaCounter)

        ReDim tar(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim tar2(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                r = 0
                For k = 0 To Game.Data.AreaCounter
                    If Game.HandyFunctionsObj.IsHexArea(i, j, k) = True Then
                        r = 1
                        If areaNumber(k) = 0 Then
                            AreaCount = AreaCount + 1
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            AreaBridges(AreaCount) = New SimpleList

                            areaNumber(k) = AreaCount
                            AreaCenter(areaNumber(k)).x = i
                            AreaCenter(areaNumber(k)).y = j
                            AreaCenter(areaNumber(k)).onmap = True
                        Else
                            If Game.Data.MapObj(0).HexObj(i, j).Location > -1 Then
                                If Game.Data.MapObj(0).HexObj(AreaCenter(areaNumber(k)).x, AreaCenter(areaNumber(k)).y).Location = -1 Then
                                    AreaCenter(areaNumber(k)).x = i
                                    AreaCenter(areaNumber(k)).y = j
                                End If
                            End If
                        End If
                        tar2(i, j) = 1
                        tar(i, j) = areaNumber(k)
                        If Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) > lastvalue(k) Then
                            AreaCenter(areaNumber(k)).x = i
                            AreaCenter(areaNumber(k)).y = j
                            AreaCenter(areaNumber(k)).onmap = True

                            lastvalue(k) = Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j)
                        End If
                    End If

                Next k

                If r = 0 Then
                    tempav = 0
                    If Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) >= 1 And Game.Data.RuleVar(357) = 1 Then tempav = 1
                    If Game.Data.MapObj(0).HexObj(i, j).Location > -1 And (skiparmy = True Or Game.Data.MapObj(0).HexObj(i, j).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, j) > 0) Then
                        If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(i, j).Location).Type).Buildable = False Then tempav = 1
                    End If
                    If tempav = 1 Then
                        AreaCount = AreaCount + 1
                        tar(i, j) = AreaCount
                        tar2(i, j) = 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = j
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If

            Next j

        Next i

        ' Every area shrinks to its centre hex, so growth below starts from one hex per area.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                If tar(i, j) > 0 Then
                    If i <> AreaCenter(tar(i, j)).x Or j <> AreaCenter(tar(i, j)).y Then
                        tar(i, j) = 0
                        tar2(i, j) = 0
                    End If
                End If

            Next j

        Next i

        '** we only do the realareamatrix here

        r = 1
        t = 0
        ' First growth: only areas whose centre belongs to another regime (compared through
        ' GetRegime) grow, along road sides only, at cost 1.
        Do Until r = 0
            r = 0
            t = t + 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For j = 0 To Game.Data.MapObj(0).MapHeight
                    If tar2(i, j) = t Then
                        For k = 1 To 6
                            TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If TC.onmap = True Then
                                If tar2(TC.x, TC.y) = 0 Then
                                    If GetRegime(Game.Data.MapObj(0).HexObj(AreaCenter(tar(i, j)).x, AreaCenter(tar(i, j)).y).Regime) <> GetGameDataTurn Then
                                        ' They may enter a hex held by the current regime only
                                        ' where no river lies on that side. Hexes of sleeping
                                        ' regimes are skipped.
                                        If GetRegime(Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime) <> GetGameDataTurn Or Game.Data.MapObj(0).HexObj(i, j).RiverType(k - 1) = -1 Then
                                            If Game.HandyFunctionsObj.IsSleeping(Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime) = False Then
                                                If Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 Then
                                                    tar(TC.x, TC.y) = tar(i, j)
                                                    tar2(TC.x, TC.y) = tar2(i, j) + 1
                                                    r = 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next k
                    End If
                Next j
            Next i
        Loop

        ' Every claimed hex is flattened to level 1. This makes them the starting front for the
        ' second growth and blocks them from being claimed again.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                If tar2(i, j) > 0 Then
                    tar2(i, j) = 1
                End If
            Next j
        Next i

        r = 1
        t = 0
        Do Until r = 0
            r = 0
            t = t + 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For j = 0 To Game.Data.MapObj(0).MapHeight
                    If tar2(i, j) = t Then
                        For k = 1 To 6
                            TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If TC.onmap = True Then
                                If tar2(TC.x, TC.y) = 0 Then
                                    ' Second growth: areas whose centre the current regime holds
                                    ' take any unclaimed neighbour, with no road, river, sea or
                                    ' sleeping check. They keep spreading until nothing unclaimed
                                    ' is reachable.
                                    If GetRegime(Game.Data.MapObj(0).HexObj(AreaCenter(tar(i, j)).x, AreaCenter(tar(i, j)).y).Regime) = GetGameDataTurn Then
                                        tar(TC.x, TC.y) = tar(i, j)
                                        tar2(TC.x, TC.y) = tar2(i, j) + 1
                                        r = 1
                                    End If
                                End If
                            End If
                        Next k
                    End If
                Next j
            Next i
        Loop

        ' *
        ' * set bridgelinks for all areas (but may need updating again for extra areas for multiple bridges)
        ' *

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                If tar(i, j) > 0 Then
                    For k = 1 To 6
                        TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                        If TC.onmap = True Then
                            If tar(TC.x, TC.y) > 0 And tar(i, j) <> tar(TC.x, TC.y) Then
                                ' Sides with a road and no river are normal links and record
                                ' nothing. A side with both a road and a river adds the
                                ' neighbouring area and both hex positions to this area's bridge
                                ' list.
                                If Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 And Game.Data.MapObj(0).HexObj(i, j).RiverType(k - 1) = -1 Then
                                ElseIf Game.Data.MapObj(0).HexObj(i, j).RoadType(k - 1) > -1 And Game.Data.MapObj(0).HexObj(i, j).RiverType(k - 1) > -1 And tar(TC.x, TC.y) > 0 Then
                                    AreaBridges(tar(i, j)).Add(tar(TC.x, TC.y), 0, i, j, TC.x, TC.y, 0, True)

                                End If
                            End If
                        End If
                    Next k
                End If
            Next j

        Next i

        ' Number of areas before extra areas are added. Ids above RealAreaCount belong to extra
        ' areas.
        RealAreaCount = AreaCount


        '***** now have basic areas for final areamatrix - now expd extra areas

        r = 1

        ' Starts with every real area marked as not extra.
        ReDim AreaIsExtra(AreaCount)
        t = -1
        ReDim tar2(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim tar3(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ' Builds the tar3 band around land hexes that have a narrow area and are not held by the
        ' current regime. t starts at -1, so the first pass expands those hexes from level 0.
        Do Until r = 0
            r = 0
            t = t + 1
            For m = 0 To Game.Data.MapObj(0).MapWidth
                For n = 0 To Game.Data.MapObj(0).MapHeight
                    minleft = 4
                    ' A hex expands if it belongs to such a foreign narrow area, or if it was
                    ' reached earlier at levels 1 to 3. minleft is set to 4 for every hex, so the
                    ' extra reach stops after three steps.
                    If (AreaMatrixNarrow(m, n) > 0 And Game.Data.MapObj(0).HexObj(m, n).Regime <> GetGameDataTurn) Or (tar2(m, n) > 0 And tar2(m, n) < minleft) Then
                        If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(m, n).LandscapeType).IsSea = False Then
                            'OK, here we want to add hexes from the to hexes list
                            If tar2(m, n) = t Then
                                For k = 1 To 6
                                    TC = Game.HandyFunctionsObj.HexNeighbour(m, n, 0, k)
                                    If TC.onmap = True Then
                                        If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(TC.x, TC.y).LandscapeType).IsSea = False Then

                                            If tar2(TC.x, TC.y) = 0 Then
                                                'basically all you need do is check the existing neighbour narrow area (expanded or not) are allied
                                                If AreaMatrixNarrow(TC.x, TC.y) <> 0 Or Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime <> GetGameDataTurn Then
                                                    If Game.HandyFunctionsObj.IsAlliedOrSelf(Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime, Game.Data.MapObj(0).HexObj(m, n).Regime, False) Or t < minleft Then
                                                        ' tar3 = 1 keeps a hex out of the seeding of extra
                                                        ' areas below. Such a hex is instead handed to the
                                                        ' nearest suitable area.
                                                        tar3(TC.x, TC.y) = 1
                                                        tar2(TC.x, TC.y) = t + 1
                                                        r = 1
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If
                                Next k
                            End If
                        End If
                    End If

                Next n
            Next m
        Loop

        ' *
        ' * add extra available areas for multiple bridges requirement
        ' *

        m = 0
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                ' A land hex inside a wide area but outside every narrow area and outside the tar3
                ' band seeds a new extra area. Hexes claimed by an earlier extra area already have
                ' a narrow id and are not seeded again.
                If AreaMatrixNarrow(i, j) = 0 And AreaMatrixWide(i, j) > 0 And tar3(i, j) = 0 Then
                    If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(i, j).LandscapeType).IsSea = False Then

                        'ok, can make an area here
                        AreaCount = AreaCount + 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        ReDim Preserve AreaIsExtra(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaIsExtra(AreaCount) = True
                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = j
                        AreaCenter(AreaCount).onmap = True

                        ' tar and tar2 are cleared for each extra area so its flood fill starts
                        ' from just this seed.
                        ReDim tar(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
                        ReDim tar2(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
                        tar2(i, j) = 1
                        tar(i, j) = 1
                        'make the hexes at start of area entirely for this area
                        AreaMatrixNarrow(i, j) = AreaCount
                        AreaMatrixWide(i, j) = AreaCount
                        'O.K. This is just about the same as extending an area anyway
                        'So do as though we are extending
                        'BUT!!!
                        'artificial areas can't cross the sea

                        r = 1
                        t = 0
                        ' Flood fill over land hexes of the same regime that still lack a narrow
                        ' area, have a wide area and lie outside the tar3 band. Each claimed hex
                        ' gets the new id in both matrices.
                        Do Until r = 0
                            r = 0
                            t = t + 1
                            For m = 0 To Game.Data.MapObj(0).MapWidth
                                For n = 0 To Game.Data.MapObj(0).MapHeight
                                    ' Hexes in the tar3 band are never expanded from, so an extra
                                    ' area cannot spread through the band.
                                    If tar2(m, n) = t And tar3(m, n) = 0 Then
                                        For k = 1 To 6
                                            TC = Game.HandyFunctionsObj.HexNeighbour(m, n, 0, k)
                                            If TC.onmap = True Then
                                                If tar2(TC.x, TC.y) = 0 And tar3(TC.x, TC.y) = 0 Then
                                                    If AreaMatrixNarrow(TC.x, TC.y) = 0 And AreaMatrixWide(TC.x, TC.y) > 0 Then
                                                        If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(TC.x, TC.y).LandscapeType).IsSea = False Then
                                                            If Game.Data.MapObj(0).HexObj(TC.x, TC.y).Regime = Game.Data.MapObj(0).HexObj(m, n).Regime Then
                                                                tar(TC.x, TC.y) = 1
                                                                tar2(TC.x, TC.y) = t + 1
                                                                AreaMatrixNarrow(TC.x, TC.y) = AreaCount
                                                                AreaMatrixWide(TC.x, TC.y) = AreaCount
                                                                r = 1
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                ' When the seed hex is held by a regime other than
                                                ' the current one, each step also claims qualifying
                                                ' hexes two rings out, through the hex just
                                                ' examined.
                                                If GetGameDataTurn <> GetRegime(Game.Data.MapObj(0).HexObj(i, j).Regime) Then
                                                    'here now check the hexes next to this where we get to now
                                                    If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(TC.x, TC.y).LandscapeType).IsSea = False Then

                                                        For k2 = 1 To 6
                                                            TC2 = Game.HandyFunctionsObj.HexNeighbour(TC.x, TC.y, 0, k2)
                                                            If TC2.onmap = True Then
                                                                If tar2(TC2.x, TC2.y) = 0 And tar3(TC2.x, TC2.y) = 0 Then
                                                                    If AreaMatrixNarrow(TC2.x, TC2.y) = 0 And AreaMatrixWide(TC2.x, TC2.y) > 0 Then
                                                                        If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(TC2.x, TC2.y).LandscapeType).IsSea = False Then
                                                                            If Game.Data.MapObj(0).HexObj(TC2.x, TC2.y).Regime = Game.Data.MapObj(0).HexObj(m, n).Regime Then
                                                                                tar(TC2.x, TC2.y) = 1
                                                                                tar2(TC2.x, TC2.y) = t + 1
                                                                                AreaMatrixNarrow(TC2.x, TC2.y) = AreaCount
                                                                                AreaMatrixWide(TC2.x, TC2.y) = AreaCount
                                                                                'ARTIFICIAL AREA CAN BE TWO HEXES DEEP
                                                                                r = 1
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next k2
                                                    End If
                                                End If
                                            End If
                                        Next k
                                    End If
                                Next n
                            Next m
                        Loop

                    End If

                ElseIf AreaMatrixNarrow(i, j) = 0 And AreaMatrixWide(i, j) > 0 And tar3(i, j) = 1 Then
                    'here need to find closest
                    tbest = -1
                    lastav = 9999
                    For m = 0 To Game.Data.MapObj(0).MapWidth
                        For n = 0 To Game.Data.MapObj(0).MapHeight
                            tarea = AreaMatrixWide(m, n)
                            If GetRegime(Game.Data.MapObj(0).HexObj(AreaCenter(tarea).x, AreaCenter(tarea).y).Regime) = GetRegime(Game.Data.MapObj(0).HexObj(i, j).Regime) Then
                                tarmy = Game.HandyFunctionsObj.Distance(i, j, 0, m, n, 0, 9)
                                If (tarmy > 0 And tarmy < ROLEARMOUR) Then
                                    If tarmy < lastav Then
                                        lastav = tarmy
                                        tbest = tarea
                                    End If
                                End If
                            End If
                        Next n
                    Next m
                    If tbest > -1 Then
                        AreaMatrixNarrow(i, j) = tbest
                        AreaMatrixWide(i, j) = tbest
                    End If
                End If
            Next j
        Next i

        ' ReDim Preserve can only change the last dimension of a multi-dimensional array. Each
        ' border matrix is therefore copied into a larger temporary array and back, which grows
        ' both dimensions to the final AreaCount. Rows and columns of extra areas start at 0.
        ReDim tar(AreaCount, AreaCount)
        ReDim tar2(AreaCount, AreaCount)
        For i = 0 To AreaBorder.GetUpperBound(0)
            For j = 0 To AreaBorder.GetUpperBound(0)
                tar(i, j) = AreaBorder(i, j)
                tar2(i, j) = AreaWideBorder(i, j)
            Next j
        Next i
        ReDim AreaBorder(AreaCount, AreaCount)
        ReDim AreaWideBorder(AreaCount, AreaCount)
        For i = 0 To AreaCount
            For j = 0 To AreaCount
                AreaBorder(i, j) = tar(i, j)
                AreaWideBorder(i, j) = tar2(i, j)
            Next j
        Next i
        ReDim tar(AreaCount, AreaCount)
        ReDim tar2(AreaCount, AreaCount)
        ' The bound of AreaNarrowBorder is used for AreaBroadBorder as well; both were sized
        ' together from the same first-pass count.
        For i = 0 To AreaNarrowBorder.GetUpperBound(0)
            For j = 0 To AreaNarrowBorder.GetUpperBound(0)
                tar(i, j) = AreaBroadBorder(i, j)
                tar2(i, j) = AreaNarrowBorder(i, j)
            Next j
        Next i
        ReDim AreaBroadBorder(AreaCount, AreaCount)
        ReDim AreaNarrowBorder(AreaCount, AreaCount)
        For i = 0 To AreaCount
            For j = 0 To AreaCount
                AreaBroadBorder(i, j) = tar(i, j)
                AreaNarrowBorder(i, j) = tar2(i, j)
            Next j
        Next i

        'oh yah also redo area bridge no bridge border for extra areas
        ReDim tar(AreaCount, AreaCount)
        For i = 0 To AreaBorderNoBridge.GetUpperBound(0)
            For j = 0 To AreaBorderNoBridge.GetUpperBound(0)
                tar(i, j) = AreaBorderNoBridge(i, j)
            Next j
        Next i
        ReDim AreaBorderNoBridge(AreaCount, AreaCount)
        For i = 0 To AreaCount
            For j = 0 To AreaCount
                AreaBorderNoBridge(i, j) = tar(i, j)
            Next j
        Next i

        ' Keeps AreaIsExtra sized to AreaCount for the indexing by area id below.
        ReDim Preserve AreaIsExtra(AreaCount)

        For k = 1 To AreaCount
            If AreaIsExtra(k) = True Then
                ReDim tar(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
                ReDim tar2(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
            End If
        Next k

        ' For every hex of an extra area q, neighbouring hexes of real areas give q its links. The
        ' distance between the two centres replaces each border value if no border exists yet or
        ' the new value is shorter. All matrices are written in both directions.
        For m = 0 To Game.Data.MapObj(0).MapWidth
            For n = 0 To Game.Data.MapObj(0).MapHeight
                If AreaMatrixNarrow(m, n) > 0 Then
                    q = AreaMatrixNarrow(m, n)
                    If AreaIsExtra(q) = True Then
                        For k = 1 To 6
                            TC = Game.HandyFunctionsObj.HexNeighbour(m, n, 0, k)
                            If TC.onmap = True Then
                                f = AreaMatrixNarrow(TC.x, TC.y)
                                If f > 0 And AreaIsExtra(f) = False Then
                                    dist = Game.HandyFunctionsObj.Distance(AreaCenter(q).x, AreaCenter(q).y, 0, AreaCenter(f).x, AreaCenter(f).y, 0, 9999)
                                    If AreaBorder(q, f) = 0 Or dist < AreaBorder(q, f) Then
                                        'these links are different from normal links so we dont re-define links for actual areas here
                                        AreaBorder(q, f) = dist
                                        AreaWideBorder(q, f) = dist
                                        ' The broad value is only ever raised here. For example,
                                        ' an existing 4 becomes 6 when the centre distance is 6,
                                        ' but a centre distance of 3 leaves the 4 in place.
                                        If dist > AreaBroadBorder(q, f) Then
                                            AreaBroadBorder(q, f) = dist
                                            AreaBroadBorder(f, q) = dist
                                        End If
                                        AreaNarrowBorder(q, f) = dist
                                        AreaBorderNoBridge(q, f) = dist

                                        AreaBorder(f, q) = dist
                                        AreaWideBorder(f, q) = dist
                                        AreaNarrowBorder(f, q) = dist
                                        AreaBorderNoBridge(f, q) = dist
                                    End If

                                End If
                            End If
                        Next k

                        ' Real areas within 8 hexes in each direction of any extra-area hex (a 17
                        ' by 17 box clipped to the map) also get a broad link at least as long as
                        ' their centre distance, even without touching.
                        For i2 = m - 8 To m + 8
                            For j2 = n - 8 To n + 8
                                If i2 >= 0 And i2 <= Game.Data.MapObj(0).MapWidth Then
                                    If j2 >= 0 And j2 <= Game.Data.MapObj(0).MapHeight Then
                                        f = AreaMatrixNarrow(i2, j2)
                                        If f > 0 And AreaIsExtra(f) = False Then
                                            dist = Game.HandyFunctionsObj.Distance(AreaCenter(q).x, AreaCenter(q).y, 0, AreaCenter(f).x, AreaCenter(f).y, 0, 9999)
                                            If dist > AreaBroadBorder(q, f) Then
                                                AreaBroadBorder(q, f) = dist
                                                AreaBroadBorder(f, q) = dist
                                            End If
                                        End If
                                    End If
                                End If
                            Next j2
                        Next i2
                    End If

                End If
            Next n
        Next m

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("AREAMATRIX NARROW + WIDE AFTER EXTRA AREAS")
        If tlog = True Then AddLog("Real Area Count = " & VB.Trim(Str(RealAreaCount)))
        If tlog = True Then AddLog("(total) Area Count = " & VB.Trim(Str(AreaCount)))

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshots has been made.")
            Screenshot(1, "AREAMATRIX_NARROW_AFTER_EXTRA_AREA", AreaMatrixNarrow)
            Screenshot(1, "AREAMATRIX_WIDE_AFTER_EXTRA_AREA", AreaMatrixWide)
        End If

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                ' Band hexes for which the nearest-area search found nothing take their wide area
                ' as their narrow area, so no wide-area hex in the band is left without a narrow
                ' id.
                If AreaMatrixNarrow(i, j) = 0 And AreaMatrixWide(i, j) > 0 And tar3(i, j) = 1 Then
                    AreaMatrixNarrow(i, j) = AreaMatrixWide(i, j)
                End If
            Next j
        Next i

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("AREAMATRIX NARROW AFTER GIVING ANY 0 SETTINGS THE AREAMATRIX WIDE SETTING ")

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_NARROW_AFTER_WIDECHECK", AreaMatrixNarrow)
        End If

        ' Counts, for each sea zone and wide area, how many sea-to-port hex adjacencies join them.
        ReDim SeaBorder(SeaCount, AreaCount)

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For j = 0 To Game.Data.MapObj(0).MapHeight
                If SeaMatrix(i, j) > 0 Then
                    For tdir = 1 To 6
                        TC = Game.HandyFunctionsObj.HexNeighbour(i, j, 0, tdir)
                        If TC.onmap = True Then
                            If SeaMatrix(TC.x, TC.y) = 0 And AreaMatrixWide(TC.x, TC.y) > 0 Then
                                If Game.HandyFunctionsObj.IsHexPort(TC.x, TC.y, 0) = True Then
                                    ' Each sea hex touching a port counts once. For example, two
                                    ' hexes of sea zone 2 both next to one port hex of area 5 give
                                    ' SeaBorder(2, 5) = 2.
                                    SeaBorder(SeaMatrix(i, j), AreaMatrixWide(TC.x, TC.y)) = SeaBorder(SeaMatrix(i, j), AreaMatrixWide(TC.x, TC.y)) + 1

                                End If
                            End If
                        End If
                    Next tdir
                End If
            Next j
        Next i

        ' ****************
        ' * AREA STRENGTH
        ' ****************

        ReDim AreaStrength(AreaCount)
        ' AreaStrength is only reallocated (zeroed) here.
        ReDim AreaFuzzyVP(AreaCount)

        q = 0
        f = 0
        ' tlist keeps the first-round values, so second-round averages read unsmoothed values and
        ' do not depend on the order areas are processed in.
        ReDim tlist(AreaCount)
        For k = 1 To 2
            For i = 1 To AreaCount
                If k = 1 Then
                    ' Round one: an area's raw value is the VP plus AIVP layer value at its centre
                    ' hex.
                    AreaFuzzyVP(i) = Game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(AreaCenter(i).x, AreaCenter(i).y)
                    tlist(i) = AreaFuzzyVP(i)
                Else
                    q = 0
                    f = 0
                    For j = 1 To AreaCount
                        ' Round two averages the area itself and each bordering area whose raw
                        ' value is at least as high, so a value can only be pulled up. Weights:
                        ' ROLEARMOUR for itself and for borders of 5 or less, 6 for borders up to
                        ' ROLEARMOUR, and 3 for borders up to ROLESTRATEGICBOMBER. Farther areas
                        ' add nothing.
                        If (AreaBorder(i, j) > 0 Or i = j) And tlist(j) >= tlist(i) Then
                            If i = j Then
                                q = q + (ROLEARMOUR * tlist(j))
                                f = f + ROLEARMOUR
                            Else
                                If AreaBorder(i, j) <= 5 Then
                                    q = q + (ROLEARMOUR * tlist(j))
                                    f = f + ROLEARMOUR
                                ElseIf AreaBorder(i, j) <= ROLEARMOUR Then
                                    q = q + (6 * tlist(j))
                                    f = f + 6
                                ElseIf AreaBorder(i, j) <= ROLESTRATEGICBOMBER Then
                                    q = q + (3 * tlist(j))
                                    f = f + 3
                                End If
                            End If

                        End If
                    Next j
                    If f > 0 Then
                        ' The area itself is always counted, so f is never 0 in practice. With
                        ' self weight W, own value 2 and one neighbour value 8 at weight 6, the
                        ' result is (2W + 48) / (W + 6). CInt rounds halves to even, so 2.5
                        ' becomes 2.
                        AreaFuzzyVP(i) = Math.Max(0, CInt(q / f))
                    End If
                End If
            Next i
        Next k

        For k = 0 To AreaCount
            ' Every area, index 0 included, ends with a fuzzy VP of at least 1.
            If AreaFuzzyVP(k) < 1 Then AreaFuzzyVP(k) = 1
        Next k

        ' ****************
        ' * AREA DEFENSIVE
        ' ****************


        ReDim AreaDefensive(AreaCount)

        ' Stage skipped when the regime has no defense layer; AreaDefensive then stays all 0.
        If Not IsNothing(Game.Data.RegimeObj(GetGameDataTurn).AIDefense(0)) Then
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For j = 0 To Game.Data.MapObj(0).MapHeight
                    q = Game.Data.RegimeObj(GetGameDataTurn).AIDefense(0).Value(i, j)
                    ' Keeps the highest defense layer value found in each narrow area. Values of 0
                    ' or below leave the entry at 0, and hexes without a narrow area feed index 0.
                    ' For example, hexes of area 3 valued 2, 7 and 4 give AreaDefensive(3) = 7.
                    If q > AreaDefensive(AreaMatrixNarrow(i, j)) Then AreaDefensive(AreaMatrixNarrow(i, j)) = q
                Next j
            Next i
        End If

        ' ****************
        ' * CORPSTOP AREAS - OVERRIDE CURRENT SETTING
        ' ****************

        ReDim CorpsTopRatio(AreaCount)

        If tlog = True Then
            AddLog("")
            AddLog("AREA DATA CREATED:")
            For i = 1 To AreaCount
                AddLog("")
                AddLog(VB.Trim(Str(i)) & ", " & GetAreaName(i, False) & " , " & Str(AreaFuzzyVP(i)) & " fuzzy VP, " & VB.Trim(Str(Game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP)))
                AddLog("AreaDefensive is set to: " & VB.Trim(Str(AreaDefensive(i))))
                AddLog("")
                AddLog("BRIDGES TOO:")
                ' Bridge list entries use Id for the neighbouring area id passed as the first
                ' argument to Add.
                For k = 0 To AreaBridges(i).Counter
                    AddLog("* " & GetAreaName(AreaBridges(i).Id(k), True))
                Next k
                AddLog("")
                AddLog("SEABORDER TOO:")
                For k = 1 To SeaCount
                    If SeaBorder(k, i) > 0 Then AddLog("* Connection to Sea # " & Str(k))
                Next k
                AddLog("")
                AddLog("REGULAR BORDERS MATRIX:")
                For j = 1 To AreaCount
                    If AreaBorder(i, j) > 0 Then
                        AddLog(GetAreaName(i, True) & " => " & GetAreaName(j, True) & " = " & VB.Trim(Str(AreaBorder(i, j))))
                    End If
                Next j
                AddLog("")
                AddLog("NARROW BORDERS MATRIX:")
                For j = 1 To AreaCount
                    If AreaNarrowBorder(i, j) > 0 Then
                        AddLog(GetAreaName(i, True) & " => " & GetAreaName(j, True) & " = " & VB.Trim(Str(AreaNarrowBorder(i, j))))
                    End If
                Next j
                AddLog("")
                AddLog("BROAD BORDERS MATRIX:")
                For j = 1 To AreaCount
                    If AreaBroadBorder(i, j) > 0 Then
                        AddLog(GetAreaName(i, True) & " => " & GetAreaName(j, True) & " = " & VB.Trim(Str(AreaBroadBorder(i, j))))
                    End If
                Next j
                AddLog("")
                AddLog("NO BRIDGE BORDERS MATRIX:")
                For j = 1 To AreaCount
                    ' The no-bridge value is printed for every pair that has any regular, narrow
                    ' or broad border, so a printed 0 means that pair has no no-bridge link.
                    If AreaBorder(i, j) > 0 Or (AreaNarrowBorder(i, j) > 0 Or AreaBroadBorder(i, j) > 0) Then
                        AddLog(GetAreaName(i, True) & " => " & GetAreaName(j, True) & " = " & VB.Trim(Str(AreaBorderNoBridge(i, j))))
                    End If
                Next j
            Next i
        End If

    End Sub

#End Region

#End Region

End Class
