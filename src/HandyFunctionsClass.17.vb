' Resizes the map selected in the editor (game.EditObj.MapSelected) by adding or cutting rows or
' columns at either edge, and answers two per-hex queries for any map. Removals first delete the
' units and locations on the hexes being cut through game.Data, then clone the surviving hexes
' into their new positions and rewrite each moved unit's and location's X/Y to match. Every resize
' then snapshots the grid, changes MapWidth or MapHeight, reallocates HexObj and refills it from
' the snapshot. MapWidth and MapHeight are inclusive upper bounds, so a map holds
' (MapWidth+1)×(MapHeight+1) hexes. After a size change, every regime's per-map history and AI
' matrices are rebuilt for all maps at their current sizes, and the removal methods also reset the
' selection, view corner and selected unit.
Partial Public Class HandyFunctionsclass
    Inherits Object
    ''' <summary>
    ''' Cuts tempint columns off the low-x edge of the selected map. It removes their contents,
    ''' shifts the remaining columns toward x=0 and shrinks the grid. With tempint = 0 nothing is
    ''' cut and every hex is cloned onto itself, but the regime matrices are still rebuilt and the
    ''' selection is still reset.
    ''' </summary>
    Public Sub RemoveXToMapLeft(ByVal tempint As Integer)
        Dim xloop As Integer
        Dim yloop As Integer
        Dim uloop As Integer
        Dim mloop As Integer
        Dim xborder As Integer
        Dim unitint As Integer
        Dim ArrayOfMapHexes(,) As HexClass
        ' The snapshot is sized to the current, not yet reduced, bounds because it is filled
        ' before MapWidth changes.
        ReDim ArrayOfMapHexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        xborder = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
        ' Columns 0 to tempint-1 are the ones that will disappear, so their units and locations
        ' are deleted from game.Data instead of being moved.
        For xloop = 0 To tempint - 1
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ' Walks the unit list from its last index down to 0, so entries not yet visited
                ' keep their positions even if the list shrinks as units are removed. When
                ' UnitCounter is below 0 the loop body never runs.
                For uloop = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).UnitCounter To 0 Step -1
                    unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).UnitList(uloop)
                    game.Data.RemoveUnit(unitint)
                Next
                ' Location holds an index into LocObj, and values of -1 or lower mean the hex has
                ' none.
                unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Location
                If unitint > -1 Then
                    game.Data.RemoveLoc(unitint)
                End If
            Next
        Next
        ' Shifts the columns left by tempint. The destination x is always below the source x, so
        ' an ascending loop reads each column before anything overwrites it. Example: MapWidth 9
        ' and tempint 2 copy columns 2..9 onto 0..7, while columns 8 and 9 keep stale data until
        ' the grid is cut to width 7.
        For xloop = tempint To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ' The destination receives a clone, and the units and location travel with the
                ' cloned hex. Their own stored coordinates are updated in the loops below so they
                ' agree with the hex's new position.
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop - tempint, yloop) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Clone
                ' Reads the unit list from the hex just cloned into place and gives each unit its
                ' new column and unchanged row.
                For uloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop - tempint, yloop).UnitCounter
                    unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop - tempint, yloop).UnitList(uloop)
                    game.Data.UnitObj(unitint).X = xloop - tempint
                    game.Data.UnitObj(unitint).Y = yloop
                Next
                unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop - tempint, yloop).Location
                If unitint > -1 Then
                    game.Data.LocObj(unitint).X = xloop - tempint
                    game.Data.LocObj(unitint).Y = yloop
                End If

            Next
        Next
        ' Snapshots every column, including the stale tail, because the ReDim below discards the
        ' contents of HexObj.
        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ArrayOfMapHexes(xloop, yloop) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Clone
            Next
        Next

        ' Lowers the inclusive bound. A width of 9 with tempint 2 becomes 7, leaving 8 columns.
        With game.Data
            .MapObj(game.EditObj.MapSelected).MapWidth = .MapObj(game.EditObj.MapSelected).MapWidth - tempint
        End With

        ' ReDim without Preserve leaves every element Nothing, so each cell must be refilled from
        ' the snapshot before anything reads the map.
        ReDim game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)

        ' Copies back only the columns 0 to the new MapWidth. The stale columns past that bound
        ' are dropped with the snapshot.
        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop) = ArrayOfMapHexes(xloop, yloop).Clone
            Next
        Next
        ' Rebuilds the per-map matrices of every regime because their sizes must match each map's
        ' grid. Every map gets freshly constructed matrices, not just the resized one, so whatever
        ' they held before is replaced.
        For uloop = 0 To game.Data.RegimeCounter
            ' Each array is sized to MapCounter, an inclusive upper bound, so it holds one matrix
            ' for each map index from 0 to MapCounter.
            ReDim game.Data.RegimeObj(uloop).HistoryForce(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryOwner(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistorySFType(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryHis(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryDepth(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIVP(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIPower(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIDefense(game.Data.MapCounter)
            ' MapCount is kept equal to MapCounter so that it agrees with the array sizes set just
            ' above.
            game.Data.RegimeObj(uloop).MapCount = game.Data.MapCounter
            For mloop = 0 To game.Data.MapCounter
                game.Data.RegimeObj(uloop).HistoryForce(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryOwner(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistorySFType(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryHis(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryDepth(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIVP(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIPower(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIDefense(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
            Next
        Next

        ' Resets the selected hex and view corner to the origin and clears the unit selection,
        ' since the old coordinates or unit may no longer exist on the smaller map.
        game.SelectX = 0
        game.SelectY = 0
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.UnitSelected = -1
    End Sub
    ''' <summary>
    ''' Appends tempint empty rows past the current highest y of the selected map. Existing hexes
    ''' keep their coordinates, so no unit or location positions need updating.
    ''' </summary>
    Public Sub AddYToMap(ByVal tempint As Integer)
        Dim xloop As Integer
        Dim yloop As Integer
        Dim uloop As Integer
        Dim mloop As Integer
        Dim yborder As Integer
        Dim ArrayOfMapHexes(,) As HexClass
        ' The snapshot uses the old bounds, since it copies the grid before the height grows.
        ReDim ArrayOfMapHexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        ' yborder keeps the old inclusive height so that the refill loop can tell old rows from
        ' new ones after MapHeight changes.
        yborder = game.Data.MapObj(game.EditObj.MapSelected).MapHeight

        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ArrayOfMapHexes(xloop, yloop) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Clone
            Next
        Next
        With game.Data
            ' Raises the inclusive bound. A height of 9 with tempint 3 becomes 12, which adds rows
            ' 10, 11 and 12.
            .MapObj(game.EditObj.MapSelected).MapHeight = .MapObj(game.EditObj.MapSelected).MapHeight + tempint
        End With
        ' This reallocation clears HexObj, so every cell is reassigned in the loop that follows.
        ReDim game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ' Rows past the old height get a new HexClass built with the current
                ' RegimeCounter. All other rows are clones from the snapshot.
                If yloop > yborder Then
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop) = New HexClass(0, game.Data.RegimeCounter)
                Else
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop) = ArrayOfMapHexes(xloop, yloop).Clone
                End If

            Next
        Next
        ' Rebuilds the regime matrices for every map at its current size, now including the taller
        ' grid. AddYToMapLeft relies on this step and does not repeat it.
        For uloop = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(uloop).HistoryForce(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryOwner(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistorySFType(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryHis(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryDepth(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIVP(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIPower(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIDefense(game.Data.MapCounter)
            game.Data.RegimeObj(uloop).MapCount = game.Data.MapCounter
            For mloop = 0 To game.Data.MapCounter
                game.Data.RegimeObj(uloop).HistoryForce(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryOwner(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistorySFType(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryHis(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryDepth(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIVP(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIPower(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIDefense(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Adds tempint empty rows at the y=0 edge. It grows the map at the high-y end through
    ''' AddYToMap, then slides all old rows up by tempint. This method does not reset the selection.
    ''' </summary>
    Public Sub AddYToMapLeft(ByVal tempint As Integer)
        Dim xloop As Integer
        Dim yloop As Integer
        Dim uloop As Integer
        Dim unitint As Integer
        Dim ArrayOfMapHexes(,) As HexClass
        ReDim ArrayOfMapHexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)

        ' This call must come first: it enlarges HexObj and rebuilds the regime matrices, so the
        ' shift below has room to write rows up to the new MapHeight.
        AddYToMap(tempint)

        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            ' Starts at the old top row (new MapHeight minus tempint) and descends. Each
            ' destination lies above its source, so a row is always copied before anything lands
            ' on it. Example: an old height of 4 with tempint 2 moves rows 4→6, 3→5, 2→4, 1→3 and
            ' 0→2.
            For yloop = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - tempint To 0 Step -1
                ' Moving a row also moves the units and location it holds. The loops below rewrite
                ' their Y coordinate to yloop plus tempint.
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop + tempint) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Clone
                For uloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop + tempint).UnitCounter
                    unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop + tempint).UnitList(uloop)
                    game.Data.UnitObj(unitint).X = xloop
                    game.Data.UnitObj(unitint).Y = yloop + tempint
                Next
                unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop + tempint).Location
                If unitint > -1 Then
                    game.Data.LocObj(unitint).X = xloop
                    game.Data.LocObj(unitint).Y = yloop + tempint
                End If
                ' Blanks the source row after copying. Rows at or above tempint are later
                ' overwritten by the row tempint below them, so only rows 0 to tempint-1 end up as
                ' new empty hexes.
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop) = New HexClass(0, game.Data.RegimeCounter)

            Next
        Next

    End Sub
    ''' <summary>
    ''' Cuts tempint rows from the high-y end of the selected map, deleting their units and
    ''' locations. Rows that remain keep their coordinates, so nothing is shifted.
    ''' </summary>
    Public Sub RemoveYToMap(ByVal tempint As Integer)
        Dim xloop As Integer
        Dim yloop As Integer
        Dim uloop As Integer
        Dim mloop As Integer
        Dim yborder As Integer
        Dim unitint As Integer
        Dim ArrayOfMapHexes(,) As HexClass
        ReDim ArrayOfMapHexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        yborder = game.Data.MapObj(game.EditObj.MapSelected).MapHeight

        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            ' Visits the tempint highest rows. Example: MapHeight 9 with tempint 3 visits rows 9,
            ' 8 and 7.
            For yloop = game.Data.MapObj(game.EditObj.MapSelected).MapHeight To game.Data.MapObj(game.EditObj.MapSelected).MapHeight - tempint + 1 Step -1
                ' Walks each unit list backward for the same reason as in the column removal:
                ' entries not yet visited keep their positions while units are deleted.
                For uloop = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).UnitCounter To 0 Step -1
                    unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).UnitList(uloop)
                    game.Data.RemoveUnit(unitint)
                Next
                unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Location
                If unitint > -1 Then
                    game.Data.RemoveLoc(unitint)
                End If
            Next
        Next

        ' Snapshots the full old grid before the height drops and the ReDim clears HexObj.
        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ArrayOfMapHexes(xloop, yloop) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Clone
            Next
        Next
        With game.Data
            .MapObj(game.EditObj.MapSelected).MapHeight = .MapObj(game.EditObj.MapSelected).MapHeight - tempint
        End With
        ' Reallocates HexObj at the reduced height. Rows 0 to the new MapHeight are then copied
        ' back from the snapshot, and the cut rows are discarded with it.
        ReDim game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                If yloop > yborder Then
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop) = New HexClass(0, game.Data.RegimeCounter)
                Else
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop) = ArrayOfMapHexes(xloop, yloop).Clone
                End If
            Next
        Next
        ' The regime matrices of every map are rebuilt to match the smaller grid.
        For uloop = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(uloop).HistoryForce(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryOwner(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistorySFType(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryHis(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryDepth(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIVP(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIPower(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIDefense(game.Data.MapCounter)
            game.Data.RegimeObj(uloop).MapCount = game.Data.MapCounter
            For mloop = 0 To game.Data.MapCounter
                game.Data.RegimeObj(uloop).HistoryForce(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryOwner(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistorySFType(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryHis(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryDepth(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIVP(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIPower(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIDefense(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
            Next
        Next

        ' The old selection or view corner could point at a deleted row, so both return to the
        ' origin and no unit stays selected.
        game.SelectX = 0
        game.SelectY = 0
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.UnitSelected = -1

    End Sub
    ''' <summary>
    ''' Cuts tempint rows from the y=0 edge. It deletes their contents, shifts the remaining rows
    ''' down by tempint and shrinks the grid. It mirrors the column removal along y.
    ''' </summary>
    Public Sub RemoveYToMapLeft(ByVal tempint As Integer)
        Dim xloop As Integer
        Dim yloop As Integer
        Dim uloop As Integer
        Dim mloop As Integer
        Dim yborder As Integer
        Dim unitint As Integer
        Dim ArrayOfMapHexes(,) As HexClass
        ReDim ArrayOfMapHexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        yborder = game.Data.MapObj(game.EditObj.MapSelected).MapHeight

        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            ' Rows 0 to tempint-1 are removed, so their units and locations are deleted instead of
            ' moved.
            For yloop = 0 To tempint - 1
                For uloop = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).UnitCounter To 0 Step -1
                    unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).UnitList(uloop)
                    game.Data.RemoveUnit(unitint)
                Next
                unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Location
                If unitint > -1 Then
                    game.Data.RemoveLoc(unitint)
                End If
            Next
        Next

        ' Moves rows toward y=0. Each destination is below its source, so an ascending y loop
        ' reads every row before it is overwritten. The top tempint rows keep stale copies until
        ' the grid is cut.
        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = tempint To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ' After cloning, the units and location on the hex keep their X and get Y minus
                ' tempint, so their stored positions match the hex again.
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop - tempint) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Clone
                For uloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop - tempint).UnitCounter
                    unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop - tempint).UnitList(uloop)
                    game.Data.UnitObj(unitint).X = xloop
                    game.Data.UnitObj(unitint).Y = yloop - tempint
                Next
                unitint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop - tempint).Location
                If unitint > -1 Then
                    game.Data.LocObj(unitint).X = xloop
                    game.Data.LocObj(unitint).Y = yloop - tempint
                End If

            Next
        Next

        ' The snapshot includes the stale top rows. The refill after the height drops copies only
        ' rows 0 to the new MapHeight.
        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ArrayOfMapHexes(xloop, yloop) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop).Clone
            Next
        Next
        With game.Data
            .MapObj(game.EditObj.MapSelected).MapHeight = .MapObj(game.EditObj.MapSelected).MapHeight - tempint
        End With

        ' After the height drops, the reallocated HexObj is empty until the loop below fills it.
        ReDim game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        For xloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For yloop = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                If yloop > yborder Then
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop) = New HexClass(0, game.Data.RegimeCounter)
                Else
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(xloop, yloop) = ArrayOfMapHexes(xloop, yloop).Clone
                End If
            Next
        Next

        ' Rebuilds every regime's per-map matrices so their sizes follow the new height.
        For uloop = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(uloop).HistoryForce(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryOwner(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistorySFType(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryHis(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).HistoryDepth(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIVP(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIPower(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(uloop).AIDefense(game.Data.MapCounter)
            game.Data.RegimeObj(uloop).MapCount = game.Data.MapCounter
            For mloop = 0 To game.Data.MapCounter
                game.Data.RegimeObj(uloop).HistoryForce(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryOwner(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistorySFType(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryHis(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).HistoryDepth(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIVP(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIPower(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
                game.Data.RegimeObj(uloop).AIDefense(mloop) = New MapMatrix2(game.Data.MapObj(mloop).MapWidth, game.Data.MapObj(mloop).MapHeight)
            Next
        Next

        ' Resets selection, view corner and the selected unit, since their old coordinates may now
        ' be out of range or point at a different hex.
        game.SelectX = 0
        game.SelectY = 0
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.UnitSelected = -1
    End Sub
    ''' <summary>
    ''' Returns how many hexes of the given map have a landscape type whose IsSea is False. The
    ''' bounds are inclusive, so all (MapWidth+1)×(MapHeight+1) hexes are checked, and the implicit
    ''' result starts at 0.
    ''' </summary>
    Public Function CountLandHexesOnMap(ByVal map As Integer) As Integer
        Dim xcount As Integer
        Dim ycount As Integer
        For xcount = 0 To game.Data.MapObj(map).MapWidth
            For ycount = 0 To game.Data.MapObj(map).MapHeight
                ' The hex's LandscapeType is used as an index into LandscapeTypeObj, so it must be
                ' a valid entry there.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(xcount, ycount).LandscapeType).IsSea = False Then
                    CountLandHexesOnMap += 1
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Builds a display name for a hex by letting more specific sources overwrite less specific
    ''' ones. The location's own name wins, then the location type's name, then the hex's own name,
    ''' and the landscape type's name is the fallback.
    ''' </summary>
    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As String
        ' The landscape type name is the default that later checks may replace.
        GetHexName = game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).Name
        ' Len returns 0 for both an empty string and Nothing, so an unnamed hex keeps the
        ' landscape name.
        If Len(game.Data.MapObj(map).HexObj(x, y).Name) > 0 Then GetHexName = game.Data.MapObj(map).HexObj(x, y).Name
        ' A location, when present, always overrides the hex name. If the location has no name of
        ' its own, its type's name is used instead.
        If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
            If Len(game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Name) > 0 Then
                GetHexName = game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Name
            Else
                GetHexName = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Type).Name
            End If
        End If

    End Function

End Class
