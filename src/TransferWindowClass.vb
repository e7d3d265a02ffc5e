''' <summary>
''' Bottom panel of the play screen (code 30): transfer of troops between units. The unit selected
''' when the panel opens, when it is one of the regime on turn, gives its troops
''' (EditObj.OrderUnit); the panel sets OrderType 12, so the next unit chosen on the map is the one
''' that receives them. The list holds the giving unit's subformations; TRANSFER 1 and TRANSFER ALL
''' call DoTransfer with the chosen one, carried in its own theater, where CanUnitReceiveTransfer
''' lets the receiver take them. LOAD calls LoadUnit on a receiving unit that CanUnitLoadaUnit,
''' UNLOAD and PARADROP call unLoadUnit or paradropUnit on the selected hex. DISBAND calls DoDisband
''' on the chosen troops and DISBAND UNIT DoDisbandUnit on the giving unit. The line at the bottom
''' shows the result.
''' </summary>
Public Class TransferWindowClass
    Inherits WindowClass
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim OneId As Integer
    Dim AllId As Integer
    Dim LoadId As Integer
    Dim UnloadId As Integer
    Dim DropId As Integer
    Dim DisbandId As Integer
    Dim DisbandUnitId As Integer
    Dim DetailNr As Integer
    Dim ResultText As String

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        game.EditObj.OrderUnit = OwnSelectedUnit()
        game.EditObj.OrderType = 12
        DetailNr = -1
        ResultText = ""
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' The receiving unit: the selected unit when it is another unit of the same regime, else -1.
    ''' </summary>
    Private Function Target() As Integer
        Dim unrT As Integer = game.EditObj.UnitSelected
        If unrT < 0 Or unrT > game.Data.UnitCounter Then Return -1
        If unrT = game.EditObj.OrderUnit Then Return -1
        If game.Data.UnitObj(unrT).Regime <> game.Data.UnitObj(game.EditObj.OrderUnit).Regime Then Return -1
        Return unrT
    End Function

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel, unr, unrT, sf As Integer
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If OneId > 0 Then RemoveSubPart(OneId) : OneId = 0
        If AllId > 0 Then RemoveSubPart(AllId) : AllId = 0
        If LoadId > 0 Then RemoveSubPart(LoadId) : LoadId = 0
        If UnloadId > 0 Then RemoveSubPart(UnloadId) : UnloadId = 0
        If DropId > 0 Then RemoveSubPart(DropId) : DropId = 0
        If DisbandId > 0 Then RemoveSubPart(DisbandId) : DisbandId = 0
        If DisbandUnitId > 0 Then RemoveSubPart(DisbandUnitId) : DisbandUnitId = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        unr = game.EditObj.OrderUnit
        If unr < 0 Or unr > game.Data.UnitCounter Then
            DrawMod.DrawTextColoured(g, "TRANSFER", game.VicFont2, 10, 5, Color.White)
            DrawMod.DrawTextColoured(g, "Select the unit of yours that gives troops before opening this panel.", game.VicFont3, 10, 35, Color.White)
            DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 10, 60, Color.White)
            g.Dispose()
            Exit Sub
        End If
        unrT = Target()
        DrawMod.DrawTextColoured(g, "TRANSFER FROM " & UCase(game.Data.UnitObj(unr).Name), game.VicFont2, 10, 5, Color.White)
        ListObj = New ATListClass
        sel = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            ListObj.add(game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Name, sf, Str(game.Data.SFObj(sf).Qty), "", "", "", 0, Nothing, -1, -1, -1)
            If sf = DetailNr Then sel = ListObj.ListCount
        Next
        ListId = AddSubPart(New ATListSubPartClass(ListObj, 8, 400, sel, game, True, "Troops                                  Qty", False, True, 0, True, 80, True, OwnBitmap, 10, 24), 10, 24, 400, 176, 0)
        If unrT > -1 Then
            DrawMod.DrawTextColoured(g, "To " & game.Data.UnitObj(unrT).Name, game.VicFont3, 430, 30, Color.White)
            If sel > -1 Then
                If game.HandyFunctionsObj.CanUnitReceiveTransfer(unrT, game.Data.SFObj(DetailNr).Type, 1, game.Data.SFObj(DetailNr).People) Then
                    OneId = AddSubPart(New TextButtonPartClass("TRANSFER 1", 160, "Transfer 1 " & game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Name & " to " & game.Data.UnitObj(unrT).Name, OwnBitmap, 430, 55), 430, 55, 160, 35, 1)
                End If
                If game.HandyFunctionsObj.CanUnitReceiveTransfer(unrT, game.Data.SFObj(DetailNr).Type, game.Data.SFObj(DetailNr).Qty, game.Data.SFObj(DetailNr).People) Then
                    AllId = AddSubPart(New TextButtonPartClass("TRANSFER ALL", 160, "Transfer all " & game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Name & " to " & game.Data.UnitObj(unrT).Name, OwnBitmap, 600, 55), 600, 55, 160, 35, 1)
                End If
                If OneId = 0 Then DrawMod.DrawTextColoured(g, game.Data.UnitObj(unrT).Name & " can't receive these troops.", game.VicFont3, 430, 65, Color.White)
            End If
            If game.HandyFunctionsObj.CanUnitLoadaUnit(unrT) Then
                LoadId = AddSubPart(New TextButtonPartClass("LOAD", 160, "Load " & game.Data.UnitObj(unr).Name & " on " & game.Data.UnitObj(unrT).Name, OwnBitmap, 770, 55), 770, 55, 160, 35, 1)
            End If
        Else
            DrawMod.DrawTextColoured(g, "Choose the unit that receives the troops on the map.", game.VicFont3, 430, 30, Color.White)
        End If
        If game.Data.UnitObj(unr).OnBoard > -1 And game.SelectX > -1 And game.SelectY > -1 Then
            UnloadId = AddSubPart(New TextButtonPartClass("UNLOAD", 160, "Unload " & game.Data.UnitObj(unr).Name & " on the selected hex", OwnBitmap, 430, 95), 430, 95, 160, 35, 1)
            DropId = AddSubPart(New TextButtonPartClass("PARADROP", 160, "Paradrop " & game.Data.UnitObj(unr).Name & " on the selected hex", OwnBitmap, 600, 95), 600, 95, 160, 35, 1)
        End If
        If sel > -1 Then
            DisbandId = AddSubPart(New TextButtonPartClass("DISBAND", 160, "Disband the " & game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Name & " of " & game.Data.UnitObj(unr).Name, OwnBitmap, 770, 95), 770, 95, 160, 35, 1)
        End If
        DisbandUnitId = AddSubPart(New TextButtonPartClass("DISBAND UNIT", 160, "Disband " & game.Data.UnitObj(unr).Name, OwnBitmap, 770, 135), 770, 135, 160, 35, 1)
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 430, 140, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr, unr, unrT, qty As Integer
        Dim res As OrderResult = Nothing
        unr = game.EditObj.OrderUnit
        unrT = Target()
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                If id = ListId Then
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    SubPartFlag(i) = True
                    If nr > -1 Then
                        DetailNr = nr
                        ResultText = ""
                        dostuff()
                    End If
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf id = OneId Or id = AllId Then
                    qty = 1
                    If id = AllId Then qty = game.Data.SFObj(DetailNr).Qty
                    res = game.ProcessingObj.DoTransfer(unr, unrT, game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Theater, DetailNr, qty)
                    If res.OK Then ResultText = qty & " transferred to " & game.Data.UnitObj(unrT).Name & "."
                    DetailNr = -1
                ElseIf id = LoadId Then
                    res = game.ProcessingObj.LoadUnit(unr, unrT)
                    If res.OK Then ResultText = game.Data.UnitObj(unr).Name & " loaded."
                ElseIf id = UnloadId Then
                    res = game.ProcessingObj.unLoadUnit(unr, game.Data.UnitObj(unr).OnBoard, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    If res.OK Then ResultText = game.Data.UnitObj(unr).Name & " unloaded."
                ElseIf id = DropId Then
                    res = game.ProcessingObj.paradropUnit(unr, game.Data.UnitObj(unr).OnBoard, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    If res.OK Then ResultText = game.Data.UnitObj(unr).Name & " dropped."
                ElseIf id = DisbandId Then
                    res = game.ProcessingObj.DoDisband(unr, DetailNr)
                    If res.OK Then ResultText = "Troops disbanded. " & res.ErrorString
                    DetailNr = -1
                ElseIf id = DisbandUnitId Then
                    ' The unit goes and the later units move down one number, so nothing stays
                    ' selected.
                    ResultText = game.Data.UnitObj(unr).Name & " disbanded."
                    game.ProcessingObj.DoDisbandUnit(unr)
                    game.EditObj.OrderUnit = -1
                    game.EditObj.UnitSelected = -1
                    DetailNr = -1
                    res = New OrderResult
                    res.OK = True
                End If
                If Not IsNothing(res) Then
                    If Not res.OK Then ResultText = res.ErrorString & ""
                    dostuff()
                    tempreturn.AddCommand(4, 44)
                    tempreturn.AddCommand(4, 12)
                    tempreturn.AddCommand(4, 18)
                    tempreturn.AddCommand(4, 66)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If
        Next
        Return tempreturn
    End Function
End Class
