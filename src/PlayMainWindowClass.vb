''' <summary>
''' The right-hand column of the play screen (refresh code 18): the selected hex, its units and the selected unit.
''' tView is the view the column opens with; the play screen always gives 0.
''' A click on a unit in the list selects it, and the panels and the map are refreshed to show it.
''' </summary>
Public Class PlayMainWindowClass
    Inherits WindowClass
    Dim View As Integer
    Dim w As Integer
    Dim h As Integer
    Dim UnitListObj As ATListClass
    Dim UnitListId As Integer

    ''' <summary>
    ''' The column is drawn at once, so it has a picture before the screen first asks for a refresh;
    ''' w and h repeat the size given to the base class.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tView As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 270, -1, tGame.MARCBOTBAR, False, 0, True, "", True, Nothing, -1, -1, False)
        View = tView
        w = 220
        h = tGame.ScreenHeight - 270
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    ''' <summary>
    ''' Draws the column afresh from the game data. The top 35 pixels stay free for the screen's
    ''' minimize and quit buttons.
    ''' </summary>
    Public Sub DoStuff()
        Dim g As Graphics
        Dim y, unr, hx, hy, hmap, selectrow As Integer
        Dim s As String
        Dim seehex As Boolean

        ' A rebuild adds a fresh list subpart, so the old one is removed first and the id reset to
        ' 0; without this each refresh would stack another list under the same area.
        If UnitListId > 0 Then
            RemoveSubPart(UnitListId)
            UnitListId = 0
        End If
        ' Mouse regions are cleared along with the picture because every AddMouse below runs again
        ' on each rebuild and would otherwise pile up duplicates.
        ClearMouse()
        NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        hx = game.SelectX
        hy = game.SelectY
        hmap = game.EditObj.MapSelected
        ' Drawing starts at 38, just under the 35 pixels kept free at the top.
        y = 38
        DrawMod.DrawBlockGradient2(g, 5, y, 209, 84, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, 5, y, 210, 85, -1, -1)
        ' A coordinate of -1 means no hex is selected; then only the hint text is drawn and no
        ' list or unit panel is built.
        If hx > -1 And hy > -1 Then
            ' In play, a hex the regime on turn does not see now under the shroud shows no details.
            seehex = True
            If game.Data.Round > 0 And game.Data.ShrowdOn = True Then
                ' SeeNow below 1 for the regime on turn counts as not seen now.
                If game.Data.MapObj(hmap).HexObj(hx, hy).SeeNow(game.Data.Turn) < 1 Then seehex = False
            End If
            DrawMod.DrawTextColouredBradatro(g, "HEX (" & Trim(Str(hx)) & "," & Trim(Str(hy)) & ")", game.BradatroFont5, 10, y + 4, Color.White, False)
            If seehex Then
                DrawMod.DrawTextColouredBradatro(g, game.HandyFunctionsObj.GetHexName(hx, hy, hmap), game.BradatroFont8, 10, y + 22, Color.White, False)
                DrawMod.DrawTextColouredBradatro(g, "Landscape: " & game.Data.LandscapeTypeObj(game.Data.MapObj(hmap).HexObj(hx, hy).LandscapeType).Name, game.BradatroFont7, 10, y + 40, Color.White, False)
                If game.Data.MapObj(hmap).HexObj(hx, hy).Regime = -1 Then
                    s = "Owner: none"
                Else
                    s = "Owner: " & game.Data.RegimeObj(game.Data.MapObj(hmap).HexObj(hx, hy).Regime).Name
                End If
                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont7, 10, y + 54, Color.White, False)
                If game.Data.MapObj(hmap).HexObj(hx, hy).Location > -1 Then
                    s = "Location: " & game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(hmap).HexObj(hx, hy).Location).Type).Name
                Else
                    s = "Location: none"
                End If
                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont7, 10, y + 68, Color.White, False)
            Else
                DrawMod.DrawTextColouredBradatro(g, "Shrouded...", game.BradatroFont8, 10, y + 22, Color.White, False)
            End If
            AddMouse(New Rectangle(5, y, 210, 85), "SELECTED HEX", "The hex last clicked on the map.")

            ' The units of the hex that the regime on turn can see. The row data is the unit number.
            y = 128
            UnitListObj = New ATListClass
            selectrow = -1
            If seehex Then
                ' UnitCounter is the last index, so the loop is inclusive; a counter of -1 gives
                ' no rows.
                For i As Integer = 0 To game.Data.MapObj(hmap).HexObj(hx, hy).UnitCounter
                    unr = game.Data.MapObj(hmap).HexObj(hx, hy).UnitList(i)
                    If game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then
                        ' selectrow is taken before the add, as the list's count plus one at that
                        ' moment; it stays -1 when the selected unit is not among the visible
                        ' units, and is handed to the list subpart as its selected row.
                        If unr = game.EditObj.UnitSelected Then selectrow = UnitListObj.ListCount + 1
                        If game.Data.UnitObj(unr).Regime > -1 Then
                            s = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name
                        Else
                            s = ""
                        End If
                        UnitListObj.add(game.Data.UnitObj(unr).Name, unr, s, "", "", "", -1, Nothing, -1, -1, -1)
                    End If
                Next
            End If
            ' The list is added even when the hex is shrouded, then empty but with its title; its
            ' id is kept so DoStuff can remove it and HandleMouseClick can recognise clicks on it.
            UnitListId = AddSubPart(New ATListSubPartClass(UnitListObj, 7, 210, selectrow, game, False, "Units in hex", False, True, 0, True, 80, True, OwnBitmap, 5, y), 5, y, 210, 160, 0)
            AddMouse(New Rectangle(5, y, 210, 160), "UNITS IN HEX", "Click a unit to select it.")

            ' 296 is the list's top (128) plus its height (160) plus an 8-pixel gap.
            y = 296
            If game.EditObj.UnitSelected > -1 Then
                DrawSelectedUnit(g, game.EditObj.UnitSelected, y)
            End If
        Else
            DrawMod.DrawTextColouredBradatro(g, "No hex selected.", game.BradatroFont8, 10, y + 22, Color.White, False)
            DrawMod.DrawTextColouredBradatro(g, "Click a hex on the map.", game.BradatroFont7, 10, y + 40, Color.White, False)
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The selected unit. Units of other regimes that are not allied show only their name and
    ''' regime in play with fog of war.
    ''' </summary>
    Public Sub DrawSelectedUnit(ByVal g As Graphics, ByVal unr As Integer, ByVal y As Integer)
        Dim s As String
        Dim full As Boolean
        Dim ty As Integer

        ' The unit panel fills the rest of the column: on a 768-high screen h is 498, so from y
        ' 296 the panel is 196 high.
        DrawMod.DrawBlockGradient2(g, 5, y, 209, h - y - 6, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, 5, y, 210, h - y - 5, -1, -1)
        AddMouse(New Rectangle(5, y, 210, h - y - 5), "SELECTED UNIT", "The unit selected on the map or in the list above.")
        DrawMod.DrawTextColouredBradatro(g, "UNIT", game.BradatroFont5, 10, y + 4, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, game.Data.UnitObj(unr).Name, game.BradatroFont8, 10, y + 22, Color.White, False)
        If game.Data.UnitObj(unr).Regime > -1 Then
            DrawMod.DrawTextColouredBradatro(g, "Regime: " & game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name, game.BradatroFont7, 10, y + 40, Color.White, False)
        End If
        full = True
        ' Full details are hidden only in play (Round above 0) with fog of war on and for a unit
        ' that has a regime; a unit with regime -1 always shows everything.
        If game.Data.Round > 0 And game.Data.FOWOn = True And game.Data.UnitObj(unr).Regime > -1 Then
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.Turn, False) = False Then full = False
        End If
        ty = y + 56
        If full = False Then
            DrawMod.DrawTextColouredBradatro(g, "No further intelligence.", game.BradatroFont7, 10, ty, Color.White, False)
            ' Leaving here skips the HQ, the averages, the supply and the troop lines.
            Exit Sub
        End If
        If game.Data.UnitObj(unr).HQ > -1 Then
            ' HQ holds another unit's index, so its name is read from UnitObj as well.
            s = "HQ: " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
        Else
            s = "HQ: none"
        End If
        If game.Data.UnitObj(unr).IsHQ Then s = s & " (is a HQ)"
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont7, 10, ty, Color.White, False)
        ty += 16
        ' SFCount of -1 means the unit has no troop entries, so the action point and average lines
        ' are left out and the supply line moves up.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            DrawMod.DrawTextColouredBradatro(g, "Action points: " & Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False))), game.BradatroFont7, 10, ty, Color.White, False)
            ty += 14
            DrawMod.DrawTextColouredBradatro(g, "Readiness: " & Trim(Str(game.HandyFunctionsObj.GetAverageRdn(unr))) & "%", game.BradatroFont7, 10, ty, Color.White, False)
            ty += 14
            DrawMod.DrawTextColouredBradatro(g, "Experience: " & Trim(Str(game.HandyFunctionsObj.GetAverageXp(unr))) & "%", game.BradatroFont7, 10, ty, Color.White, False)
            ty += 14
            DrawMod.DrawTextColouredBradatro(g, "Morale: " & Trim(Str(game.HandyFunctionsObj.GetAverageMor(unr))) & "%", game.BradatroFont7, 10, ty, Color.White, False)
            ty += 14
        End If
        DrawMod.DrawTextColouredBradatro(g, "Supply: " & Trim(Str(game.Data.UnitObj(unr).Supply)), game.BradatroFont7, 10, ty, Color.White, False)
        ty += 18
        ' One line per troop entry, while there is room.
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            ' Lines stop once ty passes h - 24 so text never runs past the panel's bottom edge;
            ' with h = 498 the last line starts at 474 or above.
            If ty > h - 24 Then Exit For
            ' SFList holds indexes into SFObj, whose Type indexes SFTypeObj.
            s = Trim(Str(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty)) & "x " & game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).Name
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont7, 10, ty, Color.White, False)
            ty += 14
        Next
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim unr As Integer

        ' The hit test is strict on all four edges, and the click is passed on in coordinates
        ' relative to the subpart.
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    If SubPartID(i) = UnitListId Then
                        ' Click gives back the row data, which is the unit number; a value below 0
                        ' selects nothing.
                        unr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        ' The list is marked for repaint and the window flagged even when no unit
                        ' is chosen, so the list's own change of state is shown.
                        SubPartFlag(i) = True
                        ret.SetFlag(True)
                        If unr > -1 Then
                            ' The troop selection belongs to the old unit.
                            If Not game.EditObj.UnitSelected = unr Then game.EditObj.SFSelected = -1
                            game.EditObj.UnitSelected = unr
                            ' The column is rebuilt here so it shows the new unit at once; the
                            ' commands then ask the screen to refresh other windows, 18 being this
                            ' column's own code and, in PlayScreenClass2's codes, 20 the bottom
                            ' panel and 12 the map.
                            DoStuff()
                            ret.AddCommand(4, 18)
                            ret.AddCommand(4, 20)
                            ret.AddCommand(4, 44)
                            ret.AddCommand(4, 12)
                        End If
                        ' A click on the list ends the search; a click anywhere else returns the
                        ' empty result below.
                        Return ret
                    End If
                End If
            End If
        Next
        Return ret
    End Function
End Class
