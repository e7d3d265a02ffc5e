''' <summary>
''' The second, left-hand column of the play screen with Layout 1 (refresh code 18).
''' tView is the view the column opens with; the play screen always gives 0.
''' It shows the selected unit's troops, one row per troop entry; a click on a row selects that
''' troop entry (EditObj.SFSelected) for the bottom panel.
''' </summary>
Public Class PlaySecondMainWindowClass
    Inherits WindowClass
    Dim View As Integer
    Dim w As Integer
    Dim h As Integer
    Dim TroopListObj As ATListClass
    Dim TroopListId As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tView As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 305, -1, tGame.MARCBOTBAR, False, 0, True, "", True, Nothing, -1, -1, False)
        View = tView
        w = 220
        h = tGame.ScreenHeight - 305
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    Public Sub DoStuff()
        Dim g As Graphics
        Dim unr, sfnr, selectrow, rows As Integer
        Dim s As String
        Dim full As Boolean

        If TroopListId > 0 Then
            RemoveSubPart(TroopListId)
            TroopListId = 0
        End If
        ClearMouse()
        NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        DrawMod.DrawBlockGradient2(g, 5, 5, 209, 50, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, 5, 5, 210, 51, -1, -1)
        DrawMod.DrawTextColouredBradatro(g, "TROOPS", game.BradatroFont5, 10, 9, Color.White, False)
        unr = game.EditObj.UnitSelected
        If unr = -1 Then
            DrawMod.DrawTextColouredBradatro(g, "No unit selected.", game.BradatroFont7, 10, 30, Color.White, False)
            g.Dispose()
            Exit Sub
        End If
        DrawMod.DrawTextColouredBradatro(g, game.Data.UnitObj(unr).Name, game.BradatroFont8, 10, 30, Color.White, False)
        ' As in the right-hand column, other regimes' troops stay hidden in play with fog of war.
        full = True
        If game.Data.Round > 0 And game.Data.FOWOn = True And game.Data.UnitObj(unr).Regime > -1 Then
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.Turn, False) = False Then full = False
        End If
        TroopListObj = New ATListClass
        selectrow = -1
        If full Then
            For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                If sfnr = game.EditObj.SFSelected Then selectrow = TroopListObj.ListCount + 1
                s = Trim(Str(game.Data.SFObj(sfnr).Rdn)) & "%"
                TroopListObj.add(Trim(Str(game.Data.SFObj(sfnr).Qty)) & "x " & game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name, sfnr, s, "", "", "", -1, Nothing, -1, -1, -1)
            Next
        End If
        ' Rows of 16 pixels: as many as fit below the heading, less the header and arrow rows.
        rows = Int((h - 70) / 16) - 3
        If rows < 1 Then rows = 1
        TroopListId = AddSubPart(New ATListSubPartClass(TroopListObj, rows, 210, selectrow, game, False, "Troop type             Rdn", False, True, 0, True, 50, True, OwnBitmap, 5, 62), 5, 62, 210, (rows + 3) * 16, 0)
        AddMouse(New Rectangle(5, 62, 210, (rows + 3) * 16), "TROOPS", "The troops of the selected unit, with their readiness." & vbCrLf & "Click a row to select it.")
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim sfnr As Integer

        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    If SubPartID(i) = TroopListId Then
                        sfnr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ret.SetFlag(True)
                        If sfnr > -1 Then
                            game.EditObj.SFSelected = sfnr
                            ret.AddCommand(4, 20)
                        End If
                        Return ret
                    End If
                End If
            End If
        Next
        Return ret
    End Function
End Class
