Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Paints hex x, y of map `map` and returns its picture: 64 x 48 at zoom 0 (32 x 24 at zoom -1,
    ''' 128 x 96 at zoom 1), in game.EditObj.Zoom when drawn on toG and small (zoom -1) when toG is
    ''' Nothing, the size the minimap and the AI's screenshot grid take their tile from. With toG
    ''' the picture is also drawn there at posx, posy with alpha (255 = opaque).
    ''' Layers, in order: the landscape colour under its sprite (BasicSpriteID of the hex's
    ''' SpriteNr), the special picture or the location's picture (PictureLT / PictureSprite), roads
    ''' (the road type's sprite per side), rivers along their sides with bridges across them, the
    ''' owner's colour on the hex edge, and with showUnits the counter of the top unit forRegime
    ''' can see (-1 = the regime on turn). With showShroud, in play, a hex forRegime never saw is
    ''' black, one it saw before shows what it last saw, and one it does not see now is darkened
    ''' when EditObj.PrefShowFOW is on. With showOverlays: the hexes an order cannot target
    ''' (TempValue 9999 while EditObj.OrderType is set) are darkened, a hex with highlight (and in the
    ''' history replay, OrderType 26, the hexes in TempCoordList, with EditObj.LayerSupplyOn those in
    ''' SupplyPath) gets the highlight colour of RuleVar(302) and RuleVar(306), the selected hex an
    ''' outline in it, and HexRasterOn draws the hex outline. RuleVar(330) = 1 draws the map border
    ''' on the edge hexes.
    ''' </summary>
    Public Function DrawHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal showUnits As Boolean, ByVal showShroud As Boolean, ByVal showOverlays As Boolean, ByVal toG As Graphics, ByVal posx As Integer, ByVal posy As Integer, ByVal alpha As Integer, ByVal forRegime As Integer, ByVal highlight As Boolean) As Bitmap
        Dim zoom As Integer = -1
        If Not IsNothing(toG) Then zoom = game.EditObj.Zoom
        Dim w, h, tip As Integer
        Select Case zoom
            Case -1
                w = 32 : h = 24 : tip = 5
            Case 1
                w = 128 : h = 96 : tip = 22
            Case Else
                w = 64 : h = 48 : tip = 11
        End Select
        Dim bmp As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        bmp.SetResolution(DPIx, DPIy)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.Clear(Color.Transparent)
        ' Corners clockwise from the top left; side s runs from corner s to corner s + 1 (0 top,
        ' 1 and 2 right upper and lower, 3 bottom, 4 and 5 left lower and upper).
        Dim pts() As Point = {New Point(tip, 0), New Point(w - tip, 0), New Point(w - 1, h \ 2), New Point(w - tip, h - 1), New Point(tip, h - 1), New Point(0, h \ 2)}
        Dim centre As New Point(w \ 2, h \ 2)
        Dim hex As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim reg As Integer = forRegime
        If reg = -1 Then reg = game.Data.Turn
        Dim lt As Integer = hex.LandscapeType
        Dim owner As Integer = hex.Regime
        Dim seenow As Boolean = True
        Dim side, id As Integer

        If showShroud And game.Data.Round > 0 And reg > -1 And reg <= game.Data.RegimeCounter Then
            If hex.SeeNow(reg) < 1 Then
                seenow = False
                If game.Data.ShrowdOn = True Then
                    If hex.LastLT(reg) = -1 Then
                        g.FillPolygon(Brushes.Black, pts)
                        g.Dispose()
                        Return FinishHex(bmp, toG, posx, posy, alpha)
                    End If
                    lt = hex.LastLT(reg)
                    owner = hex.LastReg(reg)
                End If
            End If
        End If
        ' The history replay (order 26) shows the replayed owner and force (HisOwner, HisForce),
        ' once it has built them (its screen paints the map once before); the AI thread's own
        ' screenshots, taken while the replay watches its turn, show the live game.
        Dim replay As Boolean = game.EditObj.OrderType = 26 AndAlso Not IsNothing(game.EditObj.HisOwner) AndAlso Not System.Threading.Thread.CurrentThread Is game.AIThread
        If replay Then owner = game.EditObj.HisOwner(map).Value(x, y)

        ' Landscape.
        id = 0
        If lt > -1 Then
            If game.Data.LandscapeTypeObj(lt).BasicSpriteCounter > -1 Then
                Dim spr As Integer = hex.SpriteNr
                If spr < 0 Or spr > game.Data.LandscapeTypeObj(lt).BasicSpriteCounter Then spr = 0
                id = game.Data.LandscapeTypeObj(lt).BasicSpriteID(spr)
            End If
            g.FillPolygon(New SolidBrush(Color.FromArgb(255, game.Data.LandscapeTypeObj(lt).Red, game.Data.LandscapeTypeObj(lt).Green, game.Data.LandscapeTypeObj(lt).Blue)), pts)
            If id > 0 Then DrawMod.DrawScaled(g, BitmapStore.GetBitmap(id, zoom), 0, 0, w, h)
        End If

        ' Special picture, else the location's picture.
        Dim plt As Integer = -1
        Dim pspr As Integer = -1
        If hex.SpecialType > -1 Then
            plt = hex.SpecialType
            pspr = hex.SpecialSprite
        ElseIf hex.Location > -1 Then
            plt = game.Data.LocTypeObj(game.Data.LocObj(hex.Location).Type).PictureLT
            pspr = game.Data.LocTypeObj(game.Data.LocObj(hex.Location).Type).PictureSprite
        End If
        If plt > -1 And pspr > -1 Then
            If pspr <= game.Data.LandscapeTypeObj(plt).BasicSpriteCounter Then
                id = game.Data.LandscapeTypeObj(plt).BasicSpriteID(pspr)
                If id > 0 Then DrawMod.DrawScaled(g, BitmapStore.GetBitmap(id, zoom), 0, 0, w, h)
            End If
        ElseIf hex.Location > -1 Then
            g.FillEllipse(Brushes.DimGray, centre.X - w \ 6, centre.Y - h \ 6, w \ 3, h \ 3)
        End If

        ' Roads, rivers and bridges, side by side.
        For side = 0 To 5
            Dim mid As New Point((pts(side).X + pts((side + 1) Mod 6).X) \ 2, (pts(side).Y + pts((side + 1) Mod 6).Y) \ 2)
            If hex.RoadType(side) > -1 Then
                id = game.Data.RoadTypeObj(hex.RoadType(side)).BasicSpriteID(side)
                If id > 0 Then
                    DrawMod.DrawScaled(g, BitmapStore.GetBitmap(id, zoom), 0, 0, w, h)
                Else
                    g.DrawLine(New Pen(Color.FromArgb(255, 120, 90, 50), Math.Max(1, h \ 16)), centre, mid)
                End If
            End If
            If hex.RiverType(side) > -1 Then
                g.DrawLine(New Pen(Color.FromArgb(255, 40, 90, 220), Math.Max(1, h \ 16)), pts(side), pts((side + 1) Mod 6))
                If hex.Bridge(side) = True Then
                    g.DrawLine(New Pen(Color.FromArgb(255, 90, 60, 30), Math.Max(2, h \ 10)), New Point((centre.X + mid.X * 3) \ 4, (centre.Y + mid.Y * 3) \ 4), mid)
                End If
            End If
        Next side

        ' Owner.
        If owner > -1 And owner <= game.Data.RegimeCounter And lt > -1 Then
            If game.Data.LandscapeTypeObj(lt).IsSea = False Then
                g.DrawPolygon(New Pen(Color.FromArgb(255, game.Data.RegimeObj(owner).Red, game.Data.RegimeObj(owner).Green, game.Data.RegimeObj(owner).Blue), Math.Max(1, h \ 24)), pts)
            End If
        End If

        ' The top unit's counter, in the replay the replayed force (-1 = none).
        If replay Then
            If showUnits And game.EditObj.HisForce(map).Value(x, y) <> -1 Then DrawMod.DrawScaled(g, DrawHistoryForce(owner, game.EditObj.HisForce(map).Value(x, y), game.EditObj.HisSFType(map).Value(x, y)), (w - h * 38 \ 48) \ 2, (h - h * 38 \ 48) \ 2, h * 38 \ 48, h * 38 \ 48)
        ElseIf showUnits And (seenow Or game.Data.Round = 0) And hex.UnitCounter > -1 Then
            Dim skip As Boolean = False
            If game.Data.RuleVar(327) = 1 And hex.Location > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(hex.Location).Type).MaxProd > 0 Then skip = True
            End If
            If Not skip Then
                For c As Integer = hex.UnitCounter To 0 Step -1
                    Dim u As Integer = hex.UnitList(c)
                    If game.Data.Round = 0 OrElse game.Data.UnitObj(u).Regime = reg OrElse game.HandyFunctionsObj.CanWeSeeUnit(u, reg) > 0 Then
                        Dim counter As Bitmap = DrawUnit(u)
                        If Not IsNothing(counter) Then
                            Dim s As Integer = h * 38 \ 48
                            DrawMod.DrawScaled(g, counter, (w - s) \ 2, (h - s) \ 2, s, s)
                        End If
                        Exit For
                    End If
                Next c
            End If
        End If

        ' Fog of war.
        If showShroud And Not seenow And game.EditObj.PrefShowFOW = True Then
            g.FillPolygon(New SolidBrush(Color.FromArgb(110, 0, 0, 0)), pts)
        End If

        If showOverlays Then
            If game.EditObj.OrderType > 0 And Not IsNothing(game.EditObj.TempValue) Then
                If map <= game.EditObj.TempValue.GetUpperBound(0) Then
                    If Not IsNothing(game.EditObj.TempValue(map)) Then
                        If game.EditObj.TempValue(map).Value(x, y) >= 9999 Then g.FillPolygon(New SolidBrush(Color.FromArgb(100, 0, 0, 0)), pts)
                    End If
                End If
            End If
            Dim hl As Integer = 255
            If game.Data.RuleVar(302) = 1 Then hl = 0
            Dim hlalpha As Integer = CInt(game.Data.RuleVar(306) * 255)
            If hlalpha < 1 Then hlalpha = 77
            If hlalpha > 255 Then hlalpha = 255
            Dim marked As Boolean = highlight
            ' Only the history replay (order 26) fills TempCoordList to mark the hexes its steps
            ' changed. Elsewhere the list holds the hexes a click or an order changed (after a move
            ' the path, the hexes near it and those that were in reach), to be repainted unmarked;
            ' the supply layer marks its traced SupplyPath.
            Dim marks As CoordList = Nothing
            If game.EditObj.LayerSupplyOn Then marks = game.EditObj.SupplyPath
            If game.EditObj.OrderType = 26 Then marks = game.EditObj.TempCoordList
            If Not IsNothing(marks) Then
                For c As Integer = 0 To marks.counter
                    If marks.coord(c).onmap And marks.coord(c).x = x And marks.coord(c).y = y And marks.coord(c).map = map Then marked = True
                Next c
            End If
            If marked Then g.FillPolygon(New SolidBrush(Color.FromArgb(hlalpha, hl, hl, hl)), pts)
            If game.SelectX = x And game.SelectY = y And game.EditObj.MapSelected = map Then
                g.DrawPolygon(New Pen(Color.FromArgb(255, hl, hl, hl), Math.Max(2, h \ 16)), pts)
            End If
            If game.EditObj.HexRasterOn = True Then
                g.DrawPolygon(New Pen(Color.FromArgb(90, 0, 0, 0), 1), pts)
            End If
        End If

        ' Map border.
        If game.Data.RuleVar(330) = 1 Then
            Dim border As New Pen(Color.Black, Math.Max(2, h \ 16))
            If y = 0 Then g.DrawLine(border, pts(0), pts(1))
            If y = game.Data.MapObj(map).MapHeight Then g.DrawLine(border, pts(3), pts(4))
            If x = 0 Then g.DrawLine(border, pts(4), pts(5)) : g.DrawLine(border, pts(5), pts(0))
            If x = game.Data.MapObj(map).MapWidth Then g.DrawLine(border, pts(1), pts(2)) : g.DrawLine(border, pts(2), pts(3))
        End If

        g.Dispose()
        Return FinishHex(bmp, toG, posx, posy, alpha)
    End Function

    Private Function FinishHex(ByVal bmp As Bitmap, ByVal toG As Graphics, ByVal posx As Integer, ByVal posy As Integer, ByVal alpha As Integer) As Bitmap
        If Not IsNothing(toG) Then
            If alpha >= 255 Then
                DrawMod.DrawSimple(toG, bmp, posx, posy)
            Else
                DrawMod.Draw(toG, bmp, posx, posy, 1, 1, 1, alpha / 255)
            End If
        End If
        Return bmp
    End Function

End Class
