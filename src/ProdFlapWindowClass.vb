''' <summary>
''' Production across all locations (code 52). It fills the map band of the play screen, which is
''' the screen height less tminheight, like MapWindowClass.
''' The list holds every production location of the regime on turn with its four lines
''' (item and percentage) and what LocationProductionPrognosis predicts for next round; choosing
''' one selects it (SelectX/SelectY and EditObj.OrderLoc) and refreshes the production panel, where
''' its lines are set. ProdList1 is the chosen location. BACK TO MAP ends ProdFlap and asks for the
''' play screen with EditObj.CameFrom 25, which builds it again with the map and the production panel.
''' </summary>
Public Class ProdFlapWindowClass
    Inherits WindowClass
    Dim ProdList1 As Integer
    Dim ProdList2 As Integer
    Dim ProdList3 As Integer
    Dim W As Integer
    Dim H As Integer
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim BackId As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tminheight As Integer, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tProdList1 As Integer, ByVal tProdList2 As Integer, ByVal tProdList3 As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - tminheight, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        ProdList1 = tProdList1
        ProdList2 = tProdList2
        ProdList3 = tProdList3
        W = tGame.ScreenWidth
        H = tGame.ScreenHeight - tminheight
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, s, sel, listsize As Integer
        Dim lines As String
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If BackId > 0 Then RemoveSubPart(BackId) : BackId = 0
        NewBackGroundAndClearAll(W, H, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, W, H, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "PRODUCTION OF ALL LOCATIONS", game.VicFont2, 10, 5, Color.White)
        BackId = AddSubPart(New TextButtonPartClass("BACK TO MAP", 150, "Back to the map and the production panel", OwnBitmap, W - 164, 2, False, False, 26, 11), W - 164, 2, 150, 26, 1)
        ListObj = New ATListClass
        sel = -1
        For i = 0 To game.Data.LocCounter
            With game.Data.LocObj(i)
                If game.Data.MapObj(.Map).HexObj(.X, .Y).Regime = game.Data.Turn And game.Data.LocTypeObj(.Type).MaxProd > 0 Then
                    lines = ""
                    For s = 0 To 3
                        If .Production(s) > -1 Then lines = lines & game.Data.ItemTypeObj(.Production(s)).Name & " " & .ProdPercent(s) & "% (next " & .TempProdPredict(s) & ")   "
                    Next
                    ListObj.add(.Name & " (" & .X & "," & .Y & ")", i, lines, "", "", "", 0, Nothing, -1, -1, -1)
                    If i = ProdList1 Then sel = ListObj.ListCount
                End If
            End With
        Next
        listsize = Int((H - 30) / 16) - 3
        If listsize < 1 Then listsize = 1
        ListId = AddSubPart(New ATListSubPartClass(ListObj, listsize, W - 20, sel, game, True, "Location", False, True, 0, True, W - 320, True, OwnBitmap, 10, 30), 10, 30, W - 20, (listsize + 3) * 16, 0)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, nr As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = ListId Then
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    SubPartFlag(i) = True
                    If nr > -1 Then
                        ProdList1 = nr
                        game.EditObj.OrderLoc = nr
                        game.SelectX = game.Data.LocObj(nr).X
                        game.SelectY = game.Data.LocObj(nr).Y
                        game.EditObj.MapSelected = game.Data.LocObj(nr).Map
                        dostuff()
                        tempreturn.AddCommand(4, 25)
                    End If
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf SubPartID(i) = BackId Then
                    game.EditObj.ProdFlap = False
                    game.EditObj.CameFrom = 25
                    tempreturn.AddCommand(3, 3)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If
        Next
        Return tempreturn
    End Function
End Class
