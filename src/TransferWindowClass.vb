''' <summary>
''' Bottom panel of the play screen (code 30): transfer of troops between units. The unit selected
''' when the panel opens, when it is one of the regime on turn, gives its troops
''' (EditObj.OrderUnit); the panel sets OrderType 12, so the next unit chosen on the map is the one
''' that receives them. The list holds the giving unit's subformations; TRANSFER 1 and TRANSFER ALL
''' call DoTransfer with the chosen one, carried in its own theater, from a giver on the map, where
''' CanUnitReceiveTransfer lets the receiver take them and the HQ charged has the capacity. LOAD
''' calls LoadUnit for a giver on the map on a receiving unit that CanUnitLoadaUnit and carries at
''' sea or in the air. UNLOAD calls unLoadUnit on the selected hex when it is the carrier's or next
''' to it, PARADROP paradropUnit on it with an air unit standing with the giver. DISBAND calls
''' DoDisband on the chosen troops and DISBAND UNIT DoDisbandUnit on a giving unit without
''' passengers. The line at the bottom shows the result.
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

    ''' <summary>
    ''' How many of the chosen troops the HQ DoTransfer charges (the HQ of the pair, the giver when
    ''' both are) can pay for from its capacity in their theater: DoTransfer charges its move cost to
    ''' the receiver times the type's weight a troop, nothing for a naval type into a land hex. All of
    ''' them when no HQ is charged.
    ''' </summary>
    Private Function CoveredQty(ByVal unr As Integer, ByVal unrT As Integer) As Integer
        Dim h As Integer = -1
        Dim t As Integer = game.Data.SFObj(DetailNr).Type
        Dim th As Integer = game.Data.SFTypeObj(t).Theater
        If game.Data.UnitObj(unrT).IsHQ Then h = unrT
        If game.Data.UnitObj(unr).IsHQ Then h = unr
        If h = -1 Then Return Integer.MaxValue
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(th), IIf(th = 1, 1, 0), game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, th <> 1, True, False, True)
        Dim c As Integer = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) * game.Data.SFTypeObj(t).Weight
        If th = 1 And Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unrT).Map).HexObj(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y).LandscapeType).IsSea Then c = 0
        Dim cap As Integer = Choose(th + 1, game.Data.UnitObj(h).LandCap, game.Data.UnitObj(h).NavyCap, game.Data.UnitObj(h).AirCap)
        If c = 0 Then Return IIf(cap >= 0, Integer.MaxValue, 0)
        Return cap \ c
    End Function

    ''' <summary>
    ''' The air unit of the giver's regime in the giver's hex that flies it in a paradrop, else -1.
    ''' </summary>
    Private Function AirCarrier(ByVal unr As Integer) As Integer
        If game.Data.UnitObj(unr).X < 0 Then Return -1
        With game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
            For i As Integer = 0 To .UnitCounter
                If .UnitList(i) <> unr And game.Data.UnitObj(.UnitList(i)).Regime = game.Data.UnitObj(unr).Regime And game.HandyFunctionsObj.HasUnitAirSF(.UnitList(i)) Then Return .UnitList(i)
            Next
        End With
        Return -1
    End Function

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel, unr, unrT, sf, onUnr, covered As Integer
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
            If sel > -1 And game.Data.UnitObj(unr).X > -1 Then
                covered = CoveredQty(unr, unrT)
                If game.HandyFunctionsObj.CanUnitReceiveTransfer(unrT, game.Data.SFObj(DetailNr).Type, 1, game.Data.SFObj(DetailNr).People) And covered >= 1 Then
                    OneId = AddSubPart(New TextButtonPartClass("TRANSFER 1", 160, "Transfer 1 " & game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Name & " to " & game.Data.UnitObj(unrT).Name, OwnBitmap, 430, 55), 430, 55, 160, 35, 1)
                End If
                If game.HandyFunctionsObj.CanUnitReceiveTransfer(unrT, game.Data.SFObj(DetailNr).Type, game.Data.SFObj(DetailNr).Qty, game.Data.SFObj(DetailNr).People) And covered >= game.Data.SFObj(DetailNr).Qty Then
                    AllId = AddSubPart(New TextButtonPartClass("TRANSFER ALL", 160, "Transfer all " & game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Name & " to " & game.Data.UnitObj(unrT).Name, OwnBitmap, 600, 55), 600, 55, 160, 35, 1)
                End If
                If OneId = 0 Then DrawMod.DrawTextColoured(g, game.Data.UnitObj(unrT).Name & " can't receive these troops.", game.VicFont3, 430, 65, Color.White)
            End If
            If game.Data.UnitObj(unr).X > -1 And game.HandyFunctionsObj.CanUnitLoadaUnit(unrT) And game.HandyFunctionsObj.GetUnitCarryCap(unrT, 1) + game.HandyFunctionsObj.GetUnitCarryCap(unrT, 2) > 0 Then
                LoadId = AddSubPart(New TextButtonPartClass("LOAD", 160, "Load " & game.Data.UnitObj(unr).Name & " on " & game.Data.UnitObj(unrT).Name, OwnBitmap, 770, 55), 770, 55, 160, 35, 1)
            End If
        Else
            DrawMod.DrawTextColoured(g, "Choose the unit that receives the troops on the map.", game.VicFont3, 430, 30, Color.White)
        End If
        onUnr = game.Data.UnitObj(unr).OnBoard
        If onUnr > -1 AndAlso game.SelectX > -1 And game.SelectY > -1 AndAlso game.HandyFunctionsObj.Distance(game.Data.UnitObj(onUnr).X, game.Data.UnitObj(onUnr).Y, game.Data.UnitObj(onUnr).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected) <= 1 Then
            UnloadId = AddSubPart(New TextButtonPartClass("UNLOAD", 160, "Unload " & game.Data.UnitObj(unr).Name & " on the selected hex", OwnBitmap, 430, 95), 430, 95, 160, 35, 1)
        End If
        If AirCarrier(unr) > -1 And game.SelectX > -1 And game.SelectY > -1 Then
            DropId = AddSubPart(New TextButtonPartClass("PARADROP", 160, "Paradrop " & game.Data.UnitObj(unr).Name & " on the selected hex", OwnBitmap, 600, 95), 600, 95, 160, 35, 1)
        End If
        If sel > -1 Then
            DisbandId = AddSubPart(New TextButtonPartClass("DISBAND", 160, "Disband the " & game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Name & " of " & game.Data.UnitObj(unr).Name, OwnBitmap, 770, 95), 770, 95, 160, 35, 1)
        End If
        If game.Data.UnitObj(unr).PassengerCounter = -1 Then DisbandUnitId = AddSubPart(New TextButtonPartClass("DISBAND UNIT", 160, "Disband " & game.Data.UnitObj(unr).Name, OwnBitmap, 770, 135), 770, 135, 160, 35, 1)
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
                    res = game.ProcessingObj.paradropUnit(unr, AirCarrier(unr), game.SelectX, game.SelectY, game.EditObj.MapSelected)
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
