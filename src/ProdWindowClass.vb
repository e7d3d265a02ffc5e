''' <summary>
''' Bottom panel of the play screen (code 25): production at the selected location. The three list
''' values are the EditObj.TempProdList1-3 the play screen passes on when it returns from this
''' panel, -1 when it is opened fresh.
''' The location is the one on the selected hex, else EditObj.OrderLoc; the panel sets OrderType 6,
''' so a click on a production location of the map chooses it. The first list holds the four
''' production lines (item, percentage, what LocationProductionPrognosis predicts for next round),
''' the second the items CanProduceItem allows there. SET LINE puts the chosen item on the chosen
''' line, +10% and -10% change its percentage (all lines together at most 100), CLEAR LINE empties
''' it and SET HQ makes the selected HQ the location's (SetProdHq) where CanUnitBecomeHQforLoc allows. Each change runs the prognosis
''' again. ProdList1 and ProdList2 are the chosen line and item, and go back into TempProdList1-2.
''' ALL LOCATIONS puts the production flap (ProdFlapWindowClass, 52) in the map band, with the map
''' and side columns taken away and the resource bar over the full width, as EditObj.ProdFlap asks;
''' while it shows, each change here refreshes it.
''' </summary>
Public Class ProdWindowClass
    Inherits WindowClass
    Dim ProdList1 As Integer
    Dim ProdList2 As Integer
    Dim ProdList3 As Integer
    Dim LineListId As Integer
    Dim LineListObj As ATListClass
    Dim ItemListId As Integer
    Dim ItemListObj As ATListClass
    Dim SetId As Integer
    Dim PlusId As Integer
    Dim MinId As Integer
    Dim ClearId As Integer
    Dim HqId As Integer
    Dim FlapId As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tProdList1 As Integer, ByVal tProdList2 As Integer, ByVal tProdList3 As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        ProdList1 = tProdList1
        ProdList2 = tProdList2
        ProdList3 = tProdList3
        game.EditObj.OrderType = 6
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' The location shown: the one on the selected hex, else OrderLoc; -1 when neither is the
    ''' regime on turn's.
    ''' </summary>
    Private Function CurrentLoc() As Integer
        Dim locnr As Integer = -1
        If game.SelectX > -1 And game.SelectY > -1 Then locnr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
        If locnr = -1 Then locnr = game.EditObj.OrderLoc
        If locnr < 0 Or locnr > game.Data.LocCounter Then Return -1
        If game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime <> game.Data.Turn Then Return -1
        Return locnr
    End Function

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel, locnr As Integer
        Dim itemname As String
        If LineListId > 0 Then RemoveSubPart(LineListId) : LineListId = 0
        If ItemListId > 0 Then RemoveSubPart(ItemListId) : ItemListId = 0
        If SetId > 0 Then RemoveSubPart(SetId) : SetId = 0
        If PlusId > 0 Then RemoveSubPart(PlusId) : PlusId = 0
        If MinId > 0 Then RemoveSubPart(MinId) : MinId = 0
        If ClearId > 0 Then RemoveSubPart(ClearId) : ClearId = 0
        If HqId > 0 Then RemoveSubPart(HqId) : HqId = 0
        If FlapId > 0 Then RemoveSubPart(FlapId) : FlapId = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        FlapId = AddSubPart(New TextButtonPartClass("ALL LOCATIONS", 140, "Production of all your locations", OwnBitmap, 870, 150), 870, 150, 140, 35, 1)
        locnr = CurrentLoc()
        If locnr = -1 Then
            DrawMod.DrawTextColoured(g, "PRODUCTION", game.VicFont2, 10, 5, Color.White)
            DrawMod.DrawTextColoured(g, "Select a location of your own on the map.", game.VicFont3, 10, 35, Color.White)
            g.Dispose()
            Exit Sub
        End If
        If game.Data.LocObj(locnr).HQ > -1 Then
            DrawMod.DrawTextColoured(g, "PRODUCTION OF " & UCase(game.Data.LocObj(locnr).Name) & "  (HQ: " & game.Data.UnitObj(game.Data.LocObj(locnr).HQ).Name & ")", game.VicFont2, 10, 5, Color.White)
        Else
            DrawMod.DrawTextColoured(g, "PRODUCTION OF " & UCase(game.Data.LocObj(locnr).Name) & "  (no HQ)", game.VicFont2, 10, 5, Color.White)
        End If

        LineListObj = New ATListClass
        sel = -1
        For i = 0 To 3
            itemname = "-"
            If game.Data.LocObj(locnr).Production(i) > -1 Then itemname = game.Data.ItemTypeObj(game.Data.LocObj(locnr).Production(i)).Name
            LineListObj.add("Line " & i + 1 & ": " & itemname, i, game.Data.LocObj(locnr).ProdPercent(i) & "%  next " & game.Data.LocObj(locnr).TempProdPredict(i), "", "", "", 0, Nothing, -1, -1, -1)
            If i = ProdList1 Then sel = i
        Next
        LineListId = AddSubPart(New ATListSubPartClass(LineListObj, 4, 380, sel, game, True, "Line                                  % / next round", False, True, 0, True, 130, True, OwnBitmap, 10, 30), 10, 30, 380, 112, 0)

        ItemListObj = New ATListClass
        sel = -1
        For i = 0 To game.Data.ItemTypeCounter
            If game.HandyFunctionsObj.CanProduceItem(locnr, game.Data.Turn, i).result Then
                ItemListObj.add(game.Data.ItemTypeObj(i).Name, i, "", "", "", "", 0, Nothing, -1, -1, -1)
                If i = ProdList2 Then sel = ItemListObj.ListCount
            End If
        Next
        ItemListId = AddSubPart(New ATListSubPartClass(ItemListObj, 7, 300, sel, game, True, "Item", False, True, 0, False, 50, True, OwnBitmap, 400, 30), 400, 30, 300, 160, 0)

        If ProdList1 > -1 And ProdList1 < 4 Then
            If ProdList2 > -1 And ProdList2 <= game.Data.ItemTypeCounter Then
                SetId = AddSubPart(New TextButtonPartClass("SET LINE", 140, "Put " & game.Data.ItemTypeObj(ProdList2).Name & " on line " & ProdList1 + 1, OwnBitmap, 720, 30), 720, 30, 140, 35, 1)
            End If
            PlusId = AddSubPart(New TextButtonPartClass("+10%", 65, "Raise the percentage of line " & ProdList1 + 1, OwnBitmap, 720, 70), 720, 70, 65, 35, 1)
            MinId = AddSubPart(New TextButtonPartClass("-10%", 65, "Lower the percentage of line " & ProdList1 + 1, OwnBitmap, 795, 70), 795, 70, 65, 35, 1)
            ClearId = AddSubPart(New TextButtonPartClass("CLEAR LINE", 140, "Empty line " & ProdList1 + 1, OwnBitmap, 720, 110), 720, 110, 140, 35, 1)
        End If
        If game.EditObj.UnitSelected > -1 And game.EditObj.UnitSelected <= game.Data.UnitCounter Then
            If game.HandyFunctionsObj.CanUnitBecomeHQforLoc(game.EditObj.UnitSelected, locnr) Then
                HqId = AddSubPart(New TextButtonPartClass("SET HQ", 140, "Make " & game.Data.UnitObj(game.EditObj.UnitSelected).Name & " the HQ of this location", OwnBitmap, 870, 30), 870, 30, 140, 35, 1)
            End If
        End If
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr, locnr, tot, s As Integer
        locnr = CurrentLoc()
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                If id = LineListId Or id = ItemListId Then
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    SubPartFlag(i) = True
                    If nr > -1 Then
                        If id = LineListId Then ProdList1 = nr Else ProdList2 = nr
                        game.EditObj.TempProdList1 = ProdList1
                        game.EditObj.TempProdList2 = ProdList2
                        dostuff()
                    End If
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
                If id = FlapId Then
                    game.EditObj.ProdFlap = True
                    dostuff()
                    tempreturn.AddCommand(1, 2)
                    tempreturn.AddCommand(1, 3)
                    tempreturn.AddCommand(1, 66)
                    tempreturn.AddCommand(2, 52)
                    tempreturn.AddCommand(2, 66)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
                If locnr = -1 Then Return tempreturn
                tot = 0
                For s = 0 To 3
                    If game.Data.LocObj(locnr).Production(s) > -1 Then tot += game.Data.LocObj(locnr).ProdPercent(s)
                Next
                If id = SetId Then
                    ' A line that had nothing gets what is left of the 100%.
                    If game.Data.LocObj(locnr).Production(ProdList1) = -1 Then game.Data.LocObj(locnr).ProdPercent(ProdList1) = 100 - tot
                    game.Data.LocObj(locnr).Production(ProdList1) = ProdList2
                ElseIf id = PlusId Then
                    If tot + 10 <= 100 Then game.Data.LocObj(locnr).ProdPercent(ProdList1) += 10
                ElseIf id = MinId Then
                    If game.Data.LocObj(locnr).ProdPercent(ProdList1) >= 10 Then game.Data.LocObj(locnr).ProdPercent(ProdList1) -= 10
                ElseIf id = ClearId Then
                    game.Data.LocObj(locnr).Production(ProdList1) = -1
                    game.Data.LocObj(locnr).ProdPercent(ProdList1) = 0
                ElseIf id = HqId Then
                    game.ProcessingObj.SetProdHq(locnr, game.EditObj.UnitSelected)
                Else
                    Return tempreturn
                End If
                game.ProcessingObj.LocationProductionPrognosis()
                dostuff()
                If game.EditObj.ProdFlap Then tempreturn.AddCommand(4, 52)
                tempreturn.AddCommand(4, 18)
                tempreturn.AddCommand(4, 66)
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function
End Class
