''' <summary>
''' Bottom panel of the play screen (code 65): troop types and their models. The two list values
''' are the EditObj.TempProdList1-2 the play screen passes on, -1 when it is opened fresh.
''' CalculateSFDesignCosts gives, for the regime on turn, the price of a new model of each base
''' type and of improving or upgrading each of its models (-1 when not possible). The list holds
''' the types with any of them; NEW MODEL, IMPROVE and UPGRADE call MakeNewSFTypeModel,
''' MakeSFTypeModelImprovement and MakeSFTypeModelUpgrade for the chosen one when the regime can pay
''' (research points, or the regime slot ModelCostType names). ProdList1 is the chosen type and
''' goes back into TempProdList1. The line at the bottom shows the result.
''' As a bottom panel it also offers the screens of SFScreenClass (8): TROOP TYPES (SFWindowClass)
''' and MODEL DESIGNER (order 47); leaving for them sets EditObj.CameFrom 65, so their BACK brings
''' the play screen back with this panel.
''' </summary>
Public Class SFDesignWindowClass
    Inherits WindowClass
    Dim ProdList1 As Integer
    Dim ProdList2 As Integer
    Dim W As Integer
    Dim H As Integer
    Dim BackSprite As Integer
    Dim BackScreen As Integer
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim NewId As Integer
    Dim ImproveId As Integer
    Dim UpgradeId As Integer
    Dim BackId As Integer
    Dim TypesId As Integer
    Dim DesignerId As Integer
    Dim ResultText As String

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tProdList1 As Integer, ByVal tProdList2 As Integer)
        Me.New(tGame, 1024, 200, 99, -1, screenbitmap, sx, sy, -1)
        ProdList1 = tProdList1
        ProdList2 = tProdList2
        dostuff()
    End Sub

    ''' <summary>
    ''' The form of the window with its own size and background; tBackScreen above -1 adds a BACK
    ''' button that asks for that screen.
    ''' </summary>
    Protected Sub New(ByRef tGame As GameClass, ByVal tw As Integer, ByVal th As Integer, ByVal tBackgroundStyle As Integer, ByVal tBackSprite As Integer, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tBackScreen As Integer)
        MyBase.New(tGame, tw, th, tBackgroundStyle, tBackSprite, False, 0, True, "", True, screenbitmap, sx, sy, False)
        W = tw
        H = th
        BackSprite = tBackSprite
        BackScreen = tBackScreen
        ProdList1 = -1
        ProdList2 = -1
        ResultText = ""
        If tBackScreen > -1 Then dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' True when the regime on turn can pay price for a design of type sft.
    ''' </summary>
    Private Function CanPay(ByVal sft As Integer, ByVal price As Integer) As Boolean
        If price < 0 Then Return False
        If game.Data.SFTypeObj(sft).ModelCostType = -1 Then Return game.Data.RegimeObj(game.Data.Turn).ResPts >= price
        Return game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sft).ModelCostType) >= price
    End Function

    Private Function PriceText(ByVal price As Integer) As String
        If price < 0 Then Return "-"
        Return Trim(Str(price))
    End Function

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel, listsize As Integer
        Dim reg As Integer = game.Data.Turn
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If NewId > 0 Then RemoveSubPart(NewId) : NewId = 0
        If ImproveId > 0 Then RemoveSubPart(ImproveId) : ImproveId = 0
        If UpgradeId > 0 Then RemoveSubPart(UpgradeId) : UpgradeId = 0
        If BackId > 0 Then RemoveSubPart(BackId) : BackId = 0
        If TypesId > 0 Then RemoveSubPart(TypesId) : TypesId = 0
        If DesignerId > 0 Then RemoveSubPart(DesignerId) : DesignerId = 0
        NewBackGroundAndClearAll(W, H, BackSprite)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, W, H, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "TROOP TYPE DESIGN", game.VicFont2, 10, 5, Color.White)
        If BackScreen > -1 Then BackId = AddSubPart(New TextButtonPartClass("BACK", 150, "Back to the map", OwnBitmap, W - 164, H - 48), W - 164, H - 48, 150, 35, 1)
        If BackScreen = -1 Then
            TypesId = AddSubPart(New TextButtonPartClass("TROOP TYPES", 160, "All troop types", OwnBitmap, 480, 150), 480, 150, 160, 35, 1)
            DesignerId = AddSubPart(New TextButtonPartClass("MODEL DESIGNER", 160, "The model designer over the whole screen", OwnBitmap, 650, 150), 650, 150, 160, 35, 1)
        End If
        If reg < 0 Or reg > game.Data.RegimeCounter Then
            g.Dispose()
            Exit Sub
        End If
        game.HandyFunctionsObj.CalculateSFDesignCosts()
        ListObj = New ATListClass
        sel = -1
        For i = 0 To game.Data.SFTypeCounter
            With game.Data.SFTypeObj(i)
                If .TempNewCost > -1 Or .TempImproveCost > -1 Or .TempUpgradeCost > -1 Then
                    ListObj.add(.Name, i, PriceText(.TempNewCost) & " / " & PriceText(.TempImproveCost) & " / " & PriceText(.TempUpgradeCost), "", "", "", 0, Nothing, -1, -1, -1)
                    If i = ProdList1 Then sel = ListObj.ListCount
                End If
            End With
        Next
        listsize = Int((H - 24) / 16) - 3
        ListId = AddSubPart(New ATListSubPartClass(ListObj, listsize, 450, sel, game, True, "Type                          New / Improve / Upgrade", False, True, 0, True, 150, True, OwnBitmap, 10, 24), 10, 24, 450, (listsize + 3) * 16, 0)
        DrawMod.DrawTextColoured(g, "Research points: " & game.Data.RegimeObj(reg).ResPts, game.VicFont3, 480, 30, Color.White)
        If sel > -1 Then
            With game.Data.SFTypeObj(ProdList1)
                If CanPay(ProdList1, .TempNewCost) Then NewId = AddSubPart(New TextButtonPartClass("NEW MODEL", 160, "Design a new model of " & .Name & " for " & .TempNewCost, OwnBitmap, 480, 55), 480, 55, 160, 35, 1)
                If CanPay(ProdList1, .TempImproveCost) Then ImproveId = AddSubPart(New TextButtonPartClass("IMPROVE", 160, "Improve " & .Name & " for " & .TempImproveCost, OwnBitmap, 650, 55), 650, 55, 160, 35, 1)
                If CanPay(ProdList1, .TempUpgradeCost) Then UpgradeId = AddSubPart(New TextButtonPartClass("UPGRADE", 160, "Upgrade " & .Name & " for " & .TempUpgradeCost, OwnBitmap, 820, 55), 820, 55, 160, 35, 1)
            End With
        Else
            DrawMod.DrawTextColoured(g, "Choose a type in the list.", game.VicFont3, 480, 55, Color.White)
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 480, 110, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr, before As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                before = game.Data.SFTypeCounter
                If id = ListId Then
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    SubPartFlag(i) = True
                    If nr > -1 Then
                        ProdList1 = nr
                        game.EditObj.TempProdList1 = nr
                        ResultText = ""
                        dostuff()
                    End If
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf id = NewId Then
                    game.ProcessingObj.MakeNewSFTypeModel(ProdList1)
                ElseIf id = ImproveId Then
                    game.ProcessingObj.MakeSFTypeModelImprovement(ProdList1)
                ElseIf id = UpgradeId Then
                    game.ProcessingObj.MakeSFTypeModelUpgrade(ProdList1)
                ElseIf id = BackId Then
                    game.EditObj.OrderType = 0
                    tempreturn.AddCommand(3, BackScreen)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf id = TypesId Or id = DesignerId Then
                    If id = DesignerId Then game.EditObj.OrderType = 47 Else game.EditObj.OrderType = 0
                    game.EditObj.CameFrom = 65
                    tempreturn.AddCommand(3, 8)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                Else
                    Return tempreturn
                End If
                If game.Data.SFTypeCounter > before Then
                    ResultText = game.Data.SFTypeObj(game.Data.SFTypeCounter).Name & " designed."
                Else
                    ResultText = "Nothing designed."
                End If
                dostuff()
                tempreturn.AddCommand(4, 66)
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function
End Class
