' Renders a scaled overview of the selected map into a caller-supplied bitmap, one small cell per
' hex, with fog of war applied from one player's viewpoint. The single method makes several full
' passes over the hex grid in a fixed order, so each layer paints over the one before. The first
' pass draws the terrain or regime fill plus rivers, borders and roads. Later passes add visible
' unit markers, then victory-point markers, then place-name labels for two VP tiers. Cell size and
' centering offsets are computed once and reused by every pass, while shared game state (selected
' map, turn, round, shroud flags and rule variables) decides which layers and colors appear.
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' tempBmp stays owned by the caller, and bwidth and bheight give the area the map is scaled
    ''' into. alsounits adds unit markers, and realhex copies real hex art instead of flat blocks.
    ''' alsoshading tints that art with regime colors. predrawn means the bitmap already holds art,
    ''' so clearing, hex art, rivers, borders and roads are skipped. humanplayer overrides whose
    ''' view is shown, and showflag enables regime HQ sprites on VP hexes.
    ''' </summary>
    Public Sub MakeMiniMap(ByVal tempBmp As Bitmap, ByVal bwidth As Integer, ByVal bheight As Integer, ByVal alsounits As Boolean, Optional ByVal realhex As Boolean = False, Optional ByVal alsoshading As Boolean = True, Optional ByVal predrawn As Boolean = False, Optional ByVal humanplayer As Integer = -1, Optional ByVal showflag As Boolean = False)
        ' testcolor carries the color chosen for the current hex, alpha included, from the
        ' selection logic to the drawing calls.
        Dim testcolor As Color
        Dim offsetx As Integer
        Dim offsety As Integer
        Dim regimenr As Integer
        ' shrowdedhex marks a hex hidden by shroud; the river, border, road and unit layers
        ' consult it.
        Dim shrowdedhex As Boolean
        Dim mapwidth As Single
        Dim mapheight As Single
        Dim tempgraphicsobj As Graphics
        ' hexshrow marks a hex drawn as solid unexplored black; shading later repaints such a hex
        ' with that black instead of a regime tint.
        Dim hexshrow As Boolean
        Dim fontsize As SizeF = New SizeF
        Dim hx, hy As Single

        ' All drawing goes through this one Graphics on the bitmap; it is disposed both at the
        ' early exit and at the end.
        tempgraphicsobj = Graphics.FromImage(tempBmp)
        ' Without predrawn the bitmap is first filled with opaque black, the same color used for
        ' unexplored hexes.
        If predrawn = False Then
            DrawMod.Clear(tempgraphicsobj, 0, 0, 0, 255)
        End If

        ' A width or height of -1 means the map has no grid, so nothing is drawn beyond the clear.
        If game.Data.MapObj(game.EditObj.MapSelected).MapWidth = -1 Or game.Data.MapObj(game.EditObj.MapSelected).MapHeight = -1 Then tempgraphicsobj.Dispose() : Exit Sub
        ' Cell size per axis is the drawing area divided by the number of columns or rows, which
        ' is the maximum index plus one.
        mapwidth = (bwidth / (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1))
        mapheight = (bheight / (game.Data.MapObj(game.EditObj.MapSelected).MapHeight + 1))

        ' Cells are made square by taking the smaller size, and the leftover space becomes an even
        ' margin. Example: bwidth 200, bheight 100 and a 20 by 20 map give 10 and 5. Then offsetx
        ' = 100 - 0.5 * 100 = 50 and mapwidth becomes 5, so the 100-pixel-wide map sits centered
        ' horizontally.
        If mapwidth > mapheight Then
            offsetx = (bwidth / 2 - (mapheight / mapwidth) * (bwidth / 2))
            mapwidth = mapheight
        End If
        ' This applies the same centering to the vertical axis. Only one of the two blocks can
        ' run, because the first one makes the sizes equal.
        If mapheight > mapwidth Then
            offsety = (bheight / 2 - (mapwidth / mapheight) * (bheight / 2))
            mapheight = mapwidth
        End If
        ' hx and hy hold the square cell size used for positions in every later pass.
        hx = mapwidth
        hy = mapheight
        ' Fog checks use the player whose turn it is, unless humanplayer supplies a non-negative
        ' index.
        Dim attackingplayer As Integer = game.Data.Turn
        If humanplayer > -1 Then
            attackingplayer = humanplayer
        End If
        ' The first pass paints each hex's base color, then rivers, regime borders and roads.
        For x As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For y As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ' Hexes with landscape type -1 are skipped in every layer of this pass.
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType > -1 Then

                    Dim posx, posy, width, height As Integer
                    ' Int truncates the scaled position before the offset is added; assigning the
                    ' Single result to Integer rounds.
                    posx = (Int(hx * x) + offsetx)
                    ' Every column starts half a cell higher, and odd columns are then pushed back
                    ' down, which staggers the columns like a hex grid. With hy 5, column 0 row 2
                    ' starts near 7.5 and column 1 row 2 near 10, before offsety. For non-negative
                    ' x, (x + 10) Mod 2 is simply the parity of x.
                    posy = (Int(hy * y) - mapheight / 2 + offsety)
                    If (x + 10) Mod 2 > 0 Then posy = (posy + mapheight / 2)
                    ' Cells are one pixel larger than their spacing, so neighbours overlap and
                    ' rounding leaves no gaps.
                    width = (hx + 1)
                    height = (hy + 1)

                    hexshrow = False
                    ' Without shroud, the color comes from full map knowledge.
                    If game.Data.ShrowdOn = False Then
                        ' Landscape types with Red -1 have no color of their own. Sea becomes dark
                        ' blue, and land takes the owning regime's color, or a default green if
                        ' unowned.
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType).Red = -1 Then
                            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType).IsSea = True Then
                                testcolor = Color.FromArgb(255, 0, 0, 150)
                            Else
                                regimenr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Regime
                                If regimenr = -1 Then
                                    testcolor = Color.FromArgb(255, 40, 200, 60)
                                Else
                                    testcolor = Color.FromArgb(255, game.Data.RegimeObj(regimenr).Red, game.Data.RegimeObj(regimenr).Green, game.Data.RegimeObj(regimenr).Blue)
                                End If
                                ' Production locations (MaxProd > 0) and VP hexes turn black, but
                                ' only when cells are at least 4 by 4 pixels.
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location > -1 And width >= 4 And height >= 4 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).MaxProd > 0 Then testcolor = Color.FromArgb(255, 0, 0, 0)
                                End If
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).VP > 0 And width >= 4 And height >= 4 Then
                                    testcolor = Color.FromArgb(255, 0, 0, 0)
                                End If
                            End If
                        Else
                            ' Landscape types with their own color use it, averaged half and half
                            ' with the owner's regime color unless predrawn is set. Example: land
                            ' (100,200,100) with regime (200,0,0) gives (150,100,50).
                            testcolor = Color.FromArgb(255, game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType).Red, game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType).Green, game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType).Blue)
                            regimenr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Regime
                            If regimenr > -1 And predrawn = False Then
                                testcolor = Color.FromArgb(255, (testcolor.R * 0.5 + 0.5 * game.Data.RegimeObj(regimenr).Red), (testcolor.G * 0.5 + 0.5 * game.Data.RegimeObj(regimenr).Green), (testcolor.B * 0.5 + 0.5 * game.Data.RegimeObj(regimenr).Blue))
                            End If
                        End If
                    End If
                    ' Under shroud, each hex starts out flagged as hidden; the visibility test
                    ' below clears the flag.
                    If game.Data.ShrowdOn = True Then shrowdedhex = True
                    ' In round 0 this block is skipped, so every shrouded hex stays flagged
                    ' hidden.
                    If game.Data.ShrowdOn = True And game.Data.Round <> 0 Then
                        ' For a hex seen this turn, LastLT and LastReg supply the player's
                        ' recorded landscape and owner rather than the true values. A LastLT of -1
                        ' still draws as unexplored black.
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SeeNow(attackingplayer) > 0 Then
                            shrowdedhex = False
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LastLT(attackingplayer) = -1 Then
                                testcolor = Color.FromArgb(255, 0, 0, 0)
                                hexshrow = True
                                shrowdedhex = True
                            Else
                                ' Land uses the remembered owner's color or default green, with
                                ' black for production and VP hexes whatever the cell size. Sea
                                ' gets a darker blue than in the unshrouded case.
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType).IsSea = False Then
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LastReg(attackingplayer) > -1 Then
                                        regimenr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LastReg(attackingplayer)
                                        testcolor = Color.FromArgb(255, game.Data.RegimeObj(regimenr).Red, game.Data.RegimeObj(regimenr).Green, game.Data.RegimeObj(regimenr).Blue)
                                    Else
                                        testcolor = Color.FromArgb(255, 40, 200, 60)
                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location > -1 Then
                                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).MaxProd > 0 Then
                                            testcolor = Color.FromArgb(255, 0, 0, 0)
                                        End If
                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).VP > 0 Then
                                        testcolor = Color.FromArgb(255, 0, 0, 0)
                                    End If
                                Else
                                    testcolor = Color.FromArgb(255, 0, 0, 80)
                                End If
                            End If
                        Else
                            ' A hex not seen now but explored before uses the remembered owner's
                            ' color at alpha 200, so stale areas look faded. A hex never explored
                            ' is opaque black and flagged hexshrow.
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LastLT(attackingplayer) > -1 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType).IsSea = False Then
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LastReg(attackingplayer) > -1 Then
                                        regimenr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LastReg(attackingplayer)
                                        testcolor = Color.FromArgb(200, game.Data.RegimeObj(regimenr).Red, game.Data.RegimeObj(regimenr).Green, game.Data.RegimeObj(regimenr).Blue)
                                    Else
                                        testcolor = Color.FromArgb(200, 40, 200, 60)
                                    End If
                                Else
                                    testcolor = Color.FromArgb(200, 0, 0, 80)
                                End If
                            Else
                                testcolor = Color.FromArgb(255, 0, 0, 0)
                                hexshrow = True
                            End If
                        End If
                    End If
                    ' Flat mode fills the cell with the chosen color; otherwise real hex art is
                    ' copied and optionally tinted.
                    If realhex = False Then
                        DrawMod.DrawBlock(tempgraphicsobj, posx, posy, width, height, testcolor.R, testcolor.G, testcolor.B, testcolor.A)
                    Else
                        If predrawn = False Then
                            ' Rule variable 330 is set to 0 only for the DrawHex call and restored
                            ' right after, so the rest of the game keeps seeing its prior value.
                            Dim tempalpha As Integer = game.Data.RuleVar(330)
                            game.Data.RuleVar(330) = 0
                            Dim temphex As Bitmap = DrawHex(x, y, game.EditObj.MapSelected, True, True, True, Nothing, 0, 0, 255, -1, False)
                            ' The 20 by 24 region starting at x 6 of the rendered hex is scaled
                            ' into the cell.
                            Dim tilerectsource As Rectangle = New Rectangle(6, 0, 20, 24)
                            Dim tilerectdest As Rectangle = New Rectangle(posx, posy, width, height)
                            DrawMod.DrawSimplePart2(tempgraphicsobj, temphex, tilerectsource, tilerectdest)
                            game.Data.RuleVar(330) = tempalpha
                        End If
                        ' The condition reduces to alsoshading alone.
                        If (alsoshading = True And predrawn = True) Or (predrawn = False And alsoshading = True) Then
                            ' Unexplored hexes are painted over solid with their black. All others
                            ' get a half-alpha tint blended from the chosen color and the true
                            ' owner's regime color.
                            If hexshrow = True Then
                                DrawMod.DrawBlock(tempgraphicsobj, posx, posy, width, height, testcolor.R, testcolor.G, testcolor.B, testcolor.A)
                            Else
                                regimenr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Regime
                                If regimenr > -1 Then
                                    testcolor = Color.FromArgb(255, (testcolor.R * 0.5 + 0.5 * game.Data.RegimeObj(regimenr).Red), (testcolor.G * 0.5 + 0.5 * game.Data.RegimeObj(regimenr).Green), (testcolor.B * 0.5 + 0.5 * game.Data.RegimeObj(regimenr).Blue))
                                    ' A regime whose color is pure black is drawn with alpha 0,
                                    ' which leaves the hex art untinted.
                                    If game.Data.RegimeObj(regimenr).Red = 0 And game.Data.RegimeObj(regimenr).Blue = 0 And game.Data.RegimeObj(regimenr).Green = 0 Then
                                        DrawMod.DrawBlock(tempgraphicsobj, posx, posy, width, height, 0, 0, 0, 0)
                                    Else
                                        DrawMod.DrawBlock(tempgraphicsobj, posx, posy, width, height, testcolor.R, testcolor.G, testcolor.B, testcolor.A * 0.5)
                                    End If
                                Else
                                    DrawMod.DrawBlock(tempgraphicsobj, posx, posy, width, height, testcolor.R, testcolor.G, testcolor.B, testcolor.A * 0.5)
                                End If
                            End If
                            ' A flag needs a hex seen this turn that is not unexplored, has a true
                            ' owner, and has VP and an owner on map 0. The 12 by 12 region at x 4
                            ' of that regime's HQ sprite is then scaled into the cell.
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SeeNow(attackingplayer) > 0 Then
                                If hexshrow = False And regimenr > -1 And showflag = True And game.Data.MapObj(0).HexObj(x, y).VP > 0 And game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then
                                    Dim temphex As Bitmap = BitmapStore.GetBitmap(game.Data.RegimeObj(game.Data.MapObj(0).HexObj(x, y).Regime).HQSpriteNr, -1)
                                    Dim tilerectsource As Rectangle = New Rectangle(4, 0, 12, 12)
                                    Dim tilerectdest As Rectangle = New Rectangle(posx, posy, width, height)
                                    DrawMod.DrawSimplePart2(tempgraphicsobj, temphex, tilerectsource, tilerectdest)
                                End If
                            End If
                        End If
                    End If

                    ' attackingexists lets hexes the player has recorded before (LastLT > -1, in
                    ' rounds after 0) show rivers and borders even while shrouded.
                    Dim attackingexists As Integer = 0
                    If game.Data.Round > 0 Then
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LastLT(attackingplayer) > -1 Then
                            attackingexists = 1
                        End If
                    End If
                    If shrowdedhex = False Or attackingexists = 1 Then
                        If width >= 3 And height >= 3 And predrawn = False Then
                            ' River sides 0 to 5 map to the cell's top, upper right, lower right,
                            ' bottom, lower left and upper left edges. Each is drawn as a 1-pixel
                            ' blue line, with the left and right edges split at half height.
                            ' Rivers need cells of at least 3 pixels.
                            For z As Integer = 0 To 5
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).RiverType(z) > -1 Then

                                    If z = 0 Then DrawMod.drawLine(tempgraphicsobj, posx, posy, posx + width, posy, 0, 0, 150, 255, 1)
                                    If z = 1 Then DrawMod.drawLine(tempgraphicsobj, posx + width, posy, posx + width, CInt(posy + height / 2), 0, 0, 150, 255, 1)
                                    If z = 2 Then DrawMod.drawLine(tempgraphicsobj, posx + width, CInt(posy + height / 2), posx + width, posy + height, 0, 0, 150, 255, 1)
                                    If z = 3 Then DrawMod.drawLine(tempgraphicsobj, posx, posy + height, posx + width, posy + height, 0, 0, 150, 255, 1)
                                    If z = 4 Then DrawMod.drawLine(tempgraphicsobj, posx, CInt(posy + height / 2), posx, posy + height, 0, 0, 150, 255, 1)
                                    If z = 5 Then DrawMod.drawLine(tempgraphicsobj, posx, posy, posx, CInt(posy + height / 2), 0, 0, 150, 255, 1)
                                End If
                            Next
                        End If
                    End If

                    If shrowdedhex = False Or attackingexists = 1 Then
                        If width >= 2 And height >= 2 And predrawn = False Then
                            ' Neighbour directions 1 to 6 fall on the same edges as river sides 0
                            ' to 5. A 2-pixel red line marks each edge where this hex and an
                            ' on-map neighbour on map 0 belong to different regimes. If either hex
                            ' is unowned, no line is drawn on that edge.
                            For z As Integer = 1 To 6
                                Dim tempcoord As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, z)
                                If tempcoord.onmap = True Then
                                    If game.Data.MapObj(0).HexObj(x, y).Regime <> -1 And game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).Regime <> -1 Then
                                        If game.Data.MapObj(0).HexObj(x, y).Regime <> game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).Regime Then
                                            If z = 1 Then DrawMod.drawLine(tempgraphicsobj, posx, posy, posx + width, posy, 200, 0, 0, 255, 2)
                                            If z = 2 Then DrawMod.drawLine(tempgraphicsobj, posx + width, posy, posx + width, CInt(posy + height / 2), 200, 0, 0, 255, 2)
                                            If z = 3 Then DrawMod.drawLine(tempgraphicsobj, posx + width, CInt(posy + height / 2), posx + width, posy + height, 200, 0, 0, 255, 2)
                                            If z = 4 Then DrawMod.drawLine(tempgraphicsobj, posx, posy + height, posx + width, posy + height, 200, 0, 0, 255, 2)
                                            If z = 5 Then DrawMod.drawLine(tempgraphicsobj, posx, CInt(posy + height / 2), posx, posy + height, 200, 0, 0, 255, 2)
                                            If z = 6 Then DrawMod.drawLine(tempgraphicsobj, posx, posy, posx, CInt(posy + height / 2), 200, 0, 0, 255, 2)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Roads need 8-pixel cells and a hex not hidden by shroud. Each road side runs
                    ' from the cell center to that edge's midpoint, using quarter heights for the
                    ' slanted sides, with the road type's Thickness as pen width.
                    If shrowdedhex = False Then
                        'if there is a road, draw it
                        Dim offadjust2 As Integer
                        If width >= 8 And height >= 8 And predrawn = False Then
                            For z As Integer = 0 To 5
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).RoadType(z) > -1 Then
                                    offadjust2 = game.Data.RoadTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).RoadType(z)).Thickness
                                    If z = 0 Then DrawMod.drawLine(tempgraphicsobj, posx + width / 2, posy + height / 2, posx + width / 2, posy, 0, 0, 0, 255, offadjust2)
                                    If z = 1 Then DrawMod.drawLine(tempgraphicsobj, posx + width / 2, posy + height / 2, posx + width, posy + height * 0.25, 0, 0, 0, 255, offadjust2)
                                    If z = 2 Then DrawMod.drawLine(tempgraphicsobj, posx + width / 2, posy + height / 2, posx + width, posy + height * 0.75, 0, 0, 0, 255, offadjust2)
                                    If z = 3 Then DrawMod.drawLine(tempgraphicsobj, posx + width / 2, posy + height / 2, posx + width / 2, posy + height, 0, 0, 0, 255, offadjust2)
                                    If z = 4 Then DrawMod.drawLine(tempgraphicsobj, posx + width / 2, posy + height / 2, posx, posy + height * 0.75, 0, 0, 0, 255, offadjust2)
                                    If z = 5 Then DrawMod.drawLine(tempgraphicsobj, posx + width / 2, posy + height / 2, posx, posy + height * 0.25, 0, 0, 0, 255, offadjust2)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Next
        ' The second pass draws unit markers over the terrain, using cells enlarged by one pixel
        ' on each side.
        For x As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For y As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType > -1 Then

                    Dim posx, posy, width, height As Integer
                    posx = (Int(hx * x) + offsetx)
                    posy = (Int(hy * y) - mapheight / 2 + offsety)
                    If (x + 10) Mod 2 > 0 Then posy = (posy + mapheight / 2)
                    width = (hx + 2)
                    height = (hy + 2)
                    posx = posx - 1
                    posy = posy - 1

                    hexshrow = False
                    ' Unit markers appear only when shroud is off and alsounits is set.
                    If game.Data.ShrowdOn = False Then
                        If shrowdedhex = False Then
                            Dim drawattacking As Integer
                            Dim unitcounter As Integer
                            'draw units?

                            If alsounits = True Then
                                drawattacking = 0
                                ' The first unit in the hex's list that the viewer can see is
                                ' picked. Exit For leaves unitcounter on that unit's index, and
                                ' the lines below read it.
                                For unitcounter = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitCounter
                                    If game.HandyFunctionsObj.CanWeSeeUnit(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(unitcounter), attackingplayer) > 0 Then drawattacking = 1 : Exit For
                                Next
                                If drawattacking = 1 Then
                                    ' The marker uses the unit's regime color. If the unit's
                                    ' people has RegCol set, that regime's color is used instead.
                                    regimenr = game.Data.UnitObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(unitcounter)).Regime
                                    If (game.HandyFunctionsObj.GetUnitPeople(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(unitcounter)) > -1) Then
                                        If game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(unitcounter))).RegCol > -1 Then
                                            regimenr = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(unitcounter))).RegCol
                                        End If
                                    End If

                                    ' The fill is the regime color darkened by 50 per channel and
                                    ' clamped at 0, so (30,120,200) becomes (0,70,150). The
                                    ' outline doubles each channel, and the marker covers the
                                    ' center half of the cell.
                                    Dim tempred, tempgreen, tempblue As Integer
                                    tempred = game.Data.RegimeObj(regimenr).Red - 50
                                    tempgreen = game.Data.RegimeObj(regimenr).Green - 50
                                    tempblue = game.Data.RegimeObj(regimenr).Blue - 50
                                    If tempred < 0 Then tempred = 0
                                    If tempgreen < 0 Then tempgreen = 0
                                    If tempblue < 0 Then tempblue = 0
                                    DrawMod.DrawBlock(tempgraphicsobj, posx + width * 0.25, posy + height * 0.25, width * 0.5, height * 0.5, tempred, tempgreen, tempblue, 255)
                                    DrawMod.DrawRectangle(tempgraphicsobj, posx + width * 0.25, posy + height * 0.25, width * 0.5, height * 0.5, game.Data.RegimeObj(regimenr).Red * 2, game.Data.RegimeObj(regimenr).Green * 2, game.Data.RegimeObj(regimenr).Blue * 2, 255, 1)
                                End If
                            End If
                        End If
                    End If

                End If
            Next
        Next
        ' In flat mode, a third pass draws VP markers over the cells.
        If realhex = False Then
            For x As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For y As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    ' A hex counts as visible by default. With shroud on and no peek, it needs
                    ' SeeNow > 0 in a round after 0. With peek on and rule 874 equal to 1, a hex
                    ' not seen now is hidden in rounds after 0.
                    Dim attackingexists As Integer = 1
                    If game.Data.ShrowdOn = True And game.Data.ShrowdPeek = False Then
                        attackingexists = 0
                        If game.Data.Round > 0 Then
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SeeNow(attackingplayer) > 0 Then attackingexists = 1
                        End If
                    End If
                    If game.Data.Round > 0 Then
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SeeNow(attackingplayer) < 1 Then
                            If game.Data.ShrowdPeek = True And game.Data.RuleVar(874) = 1 Then attackingexists = 0
                        End If
                    End If

                    If attackingexists = 1 Then
                        ' The rule 148 threshold is checked first, so a hex meeting it gets the
                        ' large marker even if it also meets rule 149's; a threshold of 0 disables
                        ' its tier. The large marker is twice the cell size and centered on the
                        ' cell. With width 6, it starts 3 pixels left and spans 12, with a white
                        ' outline.
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).VP >= game.Data.RuleVar(148) And game.Data.RuleVar(148) <> 0 Then
                            Dim posx, posy, width, height As Integer
                            posx = (Int(hx * x) + offsetx)
                            posy = (Int(hy * y) - mapheight / 2 + offsety)
                            If (x + 10) Mod 2 > 0 Then posy = (posy + mapheight / 2)
                            width = (hx + 1)
                            height = (hy + 1)
                            posx = posx - width / 2
                            posy = posy - height / 2
                            width = width * 2
                            height = height * 2
                            DrawMod.DrawBlock(tempgraphicsobj, posx, posy, width, height, 0, 0, 0, 255)
                            DrawMod.DrawRectangle(tempgraphicsobj, posx, posy, width, height, 255, 255, 255, 255, 1)
                        ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).VP >= game.Data.RuleVar(149) And game.Data.RuleVar(149) <> 0 Then
                            Dim posx, posy, width, height As Integer
                            posx = (Int(hx * x) + offsetx)
                            posy = (Int(hy * y) - mapheight / 2 + offsety)
                            If (x + 10) Mod 2 > 0 Then posy = (posy + mapheight / 2)
                            width = (hx + 1)
                            height = (hy + 1)
                            DrawMod.DrawBlock(tempgraphicsobj, posx, posy, width, height, 0, 0, 0, 255)
                            DrawMod.DrawRectangle(tempgraphicsobj, posx, posy, width, height, 220, 220, 220, 255, 1)
                        End If
                    End If
                Next
            Next
        End If
        ' Name labels are drawn only when a VP tier is enabled, and only in real-hex or unit mode
        ' where art is predrawn or units are shown.
        If game.Data.RuleVar(148) > 0 Or game.Data.RuleVar(149) > 0 Then
            If realhex = True Or alsounits = True Then
                If predrawn = True Or alsounits = True Then

                    For x As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                        For y As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                            Dim attackingexists As Integer = 1
                            If game.Data.ShrowdOn = True And game.Data.ShrowdPeek = False Then
                                attackingexists = 0
                                If game.Data.Round > 0 Then
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SeeNow(attackingplayer) > 0 Then attackingexists = 1
                                End If
                            End If
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SeeNow(attackingplayer) < 1 Then
                                If game.Data.ShrowdPeek = True And game.Data.RuleVar(874) = 1 Then attackingexists = 0
                            End If
                            ' Flat mode with units shows no labels in this pass.
                            If realhex = False And alsounits = True Then attackingexists = 0
                            If attackingexists = 1 Then
                                ' Rule 148 tier hexes are labelled by the next pass, so this pass
                                ' leaves them alone.
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).VP >= game.Data.RuleVar(148) And game.Data.RuleVar(148) <> 0 Then


                                ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).VP >= game.Data.RuleVar(149) And game.Data.RuleVar(149) <> 0 Then
                                    ' The label anchor starts at the cell's horizontal center,
                                    ' half a cell above. It is kept at least 1 pixel from the top
                                    ' and pulled inward from the left and right edges by half the
                                    ' last measured text width.
                                    Dim posx, posy, width, height As Integer
                                    posx = (Int(hx * x) + offsetx)
                                    posy = (Int(hy * y) - mapheight / 2 + offsety)
                                    If (x + 10) Mod 2 > 0 Then posy = (posy + mapheight / 2)
                                    width = (hx + 1)
                                    height = (hy + 1)
                                    posx = posx + width / 2
                                    posy = posy - height / 2
                                    width = width * 2
                                    height = height * 2
                                    If posy < 1 Then posy = 1
                                    If (posx - fontsize.Width / 2) < 2 Then posx = posx + fontsize.Width / 2
                                    If (posx + fontsize.Width / 2) > bwidth Then posx = posx - fontsize.Width / 2

                                    ' The hex's name is upper-cased for display.
                                    Dim hexname As String = game.HandyFunctionsObj.GetHexName(x, y, game.EditObj.MapSelected)
                                    hexname = UCase(hexname)
                                    ' A rule 839 below 1 uses VicFont4 on a backing of alpha 196.
                                    ' Otherwise BradatroFont10 is used on alpha 128.
                                    If game.Data.RuleVar(839) < 1 Then
                                        fontsize = tempgraphicsobj.MeasureString(hexname, game.VicFont4)
                                    Else
                                        fontsize = tempgraphicsobj.MeasureString(hexname, game.BradatroFont10)
                                    End If
                                    ' After measuring, the text is centered on the anchor and
                                    ' shifted left by any overflow past the bitmap's right edge.
                                    ' It is raised to 0 if it went negative. Example: on a
                                    ' 200-wide bitmap, anchor 190 and text 40 wide give 170; 170 +
                                    ' 40 = 210 overflows by 10, so the result is 160.
                                    posx = posx - fontsize.Width / 2
                                    If (posx + fontsize.Width) > tempBmp.Width Then posx = posx - ((posx + fontsize.Width) - tempBmp.Width)
                                    If posx < 0 Then posx = posx + -posx
                                    ' The dark backing block matches the measured text size
                                    ' exactly.
                                    If game.Data.RuleVar(839) < 1 Then
                                        DrawMod.DrawBlock(tempgraphicsobj, posx, posy + height / 2, fontsize.Width, fontsize.Height, 0, 0, 0, 196)
                                        DrawMod.DrawTextColouredBradatro(tempgraphicsobj, hexname, game.VicFont4, posx, posy + height / 2, Color.White, False)
                                    Else
                                        DrawMod.DrawBlock(tempgraphicsobj, posx, posy + height / 2, fontsize.Width, fontsize.Height, 0, 0, 0, 128)
                                        DrawMod.DrawTextColouredBradatro(tempgraphicsobj, hexname, game.BradatroFont10, posx, posy + height / 2, Color.White, False)
                                    End If
                                End If
                            End If
                        Next
                    Next

                    ' The last pass labels the rule 148 tier, after the lower tier, so these
                    ' labels sit on top.
                    For x As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                        For y As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                            Dim attackingexists As Integer = 1
                            If game.Data.ShrowdOn = True And game.Data.ShrowdPeek = False Then
                                attackingexists = 0
                                If game.Data.Round > 0 Then
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SeeNow(attackingplayer) > 0 Then attackingexists = 1
                                End If
                            End If
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SeeNow(attackingplayer) < 1 Then
                                If game.Data.ShrowdPeek = True And game.Data.RuleVar(874) = 1 Then attackingexists = 0
                            End If
                            If attackingexists = 1 Then
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).VP >= game.Data.RuleVar(148) And game.Data.RuleVar(148) <> 0 Then
                                    Dim posx, posy, width, height As Integer
                                    posx = (Int(hx * x) + offsetx)
                                    posy = (Int(hy * y) - mapheight / 2 + offsety)
                                    If (x + 10) Mod 2 > 0 Then posy = (posy + mapheight / 2)
                                    width = (hx + 1)
                                    height = (hy + 1)
                                    ' With rule 839 equal to 1, a VP count is written above the
                                    ' cell. Values above 9 show as "X", and others as their digit,
                                    ' centered horizontally 3 pixels above the cell top.
                                    If game.Data.RuleVar(839) = 1 Then
                                        Dim vptext As String
                                        Dim vpnr As Integer = game.Data.MapObj(0).HexObj(x, y).VP
                                        If vpnr > 9 Then vptext = "X" Else vptext = Trim(Str(Math.Min(9, vpnr)))
                                        If game.Data.RuleVar(839) < 1 Then
                                            fontsize = tempgraphicsobj.MeasureString(vptext, game.VicFont4)
                                            DrawMod.DrawTextColouredBradatro(tempgraphicsobj, vptext, game.VicFont4, posx + width / 2 - fontsize.Width / 2, posy - 3, Color.White, False)
                                        Else
                                            fontsize = tempgraphicsobj.MeasureString(vptext, game.BradatroFont10)
                                            DrawMod.DrawTextColouredBradatro(tempgraphicsobj, vptext, game.BradatroFont10, posx + width / 2 - fontsize.Width / 2, posy - 3, Color.White, False)
                                        End If
                                    End If
                                    ' Name placement uses the same anchor, clamping and centering
                                    ' as the lower tier. The difference is that VicFont5 replaces
                                    ' VicFont4 when rule 839 is below 1.
                                    posx = posx + width / 2
                                    posy = posy - height / 2
                                    width = width * 2
                                    height = height * 2
                                    If posy < 1 Then posy = 1
                                    If (posx - fontsize.Width / 2) < 2 Then posx = posx + fontsize.Width / 2
                                    If (posx + fontsize.Width / 2) > bwidth Then posx = posx - fontsize.Width / 2

                                    Dim hexname As String = game.HandyFunctionsObj.GetHexName(x, y, game.EditObj.MapSelected)
                                    hexname = UCase(hexname)

                                    If game.Data.RuleVar(839) < 1 Then
                                        fontsize = tempgraphicsobj.MeasureString(hexname, game.VicFont5)
                                    Else
                                        fontsize = tempgraphicsobj.MeasureString(hexname, game.BradatroFont10)
                                    End If
                                    posx = posx - fontsize.Width / 2
                                    If (posx + fontsize.Width) > tempBmp.Width Then posx = posx - ((posx + fontsize.Width) - tempBmp.Width)
                                    If posx < 0 Then posx = posx + -posx
                                    If game.Data.RuleVar(839) < 1 Then
                                        DrawMod.DrawBlock(tempgraphicsobj, posx, posy + height / 2, fontsize.Width, fontsize.Height, 0, 0, 0, 196)
                                        DrawMod.DrawTextColouredBradatro(tempgraphicsobj, hexname, game.VicFont5, posx, posy + height / 2, Color.White, False)
                                    Else
                                        DrawMod.DrawBlock(tempgraphicsobj, posx, posy + height / 2, fontsize.Width, fontsize.Height, 0, 0, 0, 128)
                                        DrawMod.DrawTextColouredBradatro(tempgraphicsobj, hexname, game.BradatroFont10, posx, posy + height / 2, Color.White, False)
                                    End If
                                ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).VP >= game.Data.RuleVar(149) And game.Data.RuleVar(149) <> 0 Then

                                End If
                            End If
                        Next
                    Next

                End If
            End If
        End If
        ' The Graphics object is released, and the bitmap itself is left for the caller.
        If IsNothing(tempgraphicsobj) = False Then tempgraphicsobj.Dispose() : tempgraphicsobj = Nothing
    End Sub
End Class
