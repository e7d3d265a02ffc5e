''' <summary>
''' Bottom panel of the play screen (code 48): building on the selected hex. The list holds the
''' location types that CanConstructLoc allows there for the regime on turn (none when the builder
''' can't build, CanUnitBuild), with their political point cost; BUILD calls Build with the chosen one. The builder is the selected unit when it is
''' one of the regime's and stands on the hex (it then pays the supply and engineering points),
''' otherwise none. With a builder on a hex holding a location, REPAIR and BLOW UP call
''' RepairLocation and BlowLocation, and for each side of the hex (1 to 6) INFRA calls BuildInfra
''' where the builder CanUnitInfra and CanConstructBridge or CanAddRoadToHex allow a bridge or road
''' that way, and BLOW calls BlowBridge where CanWeBlowBridge and CanBlowBridge allow it; the hexes
''' across the bridges then get TempValue 0 (BlowBridgeHexHighlight), which the map shows only while
''' a map order runs, so no mark shows under this panel. The line at the bottom shows the result.
''' </summary>
Public Class BuildWindowClass
    Inherits WindowClass
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim BuildId As Integer
    Dim RepairId As Integer
    Dim BlowId As Integer
    Dim InfraId(5) As Integer
    Dim BlowBridgeId(5) As Integer
    Dim DetailNr As Integer
    Dim ResultText As String

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        DetailNr = -1
        ResultText = ""
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' The selected unit when it belongs to the regime on turn and stands on the selected hex, else -1.
    ''' </summary>
    Private Function Builder() As Integer
        Dim unr As Integer = OwnSelectedUnit()
        If unr = -1 Then Return -1
        If game.Data.UnitObj(unr).X <> game.SelectX Or game.Data.UnitObj(unr).Y <> game.SelectY Or game.Data.UnitObj(unr).Map <> game.EditObj.MapSelected Then Return -1
        Return unr
    End Function

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel, unr, x, y, map As Integer
        Dim nb As Coordinate
        Dim caninfra, canblow As Boolean
        Dim reg As Integer = game.Data.Turn
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If BuildId > 0 Then RemoveSubPart(BuildId) : BuildId = 0
        If RepairId > 0 Then RemoveSubPart(RepairId) : RepairId = 0
        If BlowId > 0 Then RemoveSubPart(BlowId) : BlowId = 0
        For i = 0 To 5
            If InfraId(i) > 0 Then RemoveSubPart(InfraId(i)) : InfraId(i) = 0
            If BlowBridgeId(i) > 0 Then RemoveSubPart(BlowBridgeId(i)) : BlowBridgeId(i) = 0
        Next
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "BUILD", game.VicFont2, 10, 5, Color.White)
        x = game.SelectX
        y = game.SelectY
        map = game.EditObj.MapSelected
        If reg < 0 Or reg > game.Data.RegimeCounter Or x < 0 Or y < 0 Then
            DrawMod.DrawTextColoured(g, "Select a hex on the map.", game.VicFont3, 430, 30, Color.White)
            g.Dispose()
            Exit Sub
        End If
        unr = Builder()
        ListObj = New ATListClass
        sel = -1
        If game.Data.MapObj(map).HexObj(x, y).Regime = reg And (unr = -1 OrElse game.HandyFunctionsObj.CanUnitBuild(unr)) Then
            For i = 0 To game.Data.LocTypeCounter
                If game.HandyFunctionsObj.CanConstructLoc(i, x, y, map, reg, unr) Then
                    ListObj.add(game.Data.LocTypeObj(i).Name, i, Str(game.Data.LocTypeObj(i).PPCost), "", "", "", 0, Nothing, -1, -1, -1)
                    If i = DetailNr Then sel = ListObj.ListCount
                End If
            Next
        End If
        ListId = AddSubPart(New ATListSubPartClass(ListObj, 8, 400, sel, game, True, "Location type                          PP", False, True, 0, True, 80, True, OwnBitmap, 10, 24), 10, 24, 400, 176, 0)
        If unr > -1 Then
            DrawMod.DrawTextColoured(g, "Hex " & x & "," & y & ", built by " & game.Data.UnitObj(unr).Name & ". Political points: " & game.Data.RegimeObj(reg).ResPts, game.VicFont3, 430, 30, Color.White)
        Else
            DrawMod.DrawTextColoured(g, "Hex " & x & "," & y & ". Political points: " & game.Data.RegimeObj(reg).ResPts, game.VicFont3, 430, 30, Color.White)
        End If
        If sel > -1 Then
            BuildId = AddSubPart(New TextButtonPartClass("BUILD", 160, "Build a " & game.Data.LocTypeObj(DetailNr).Name & " on the selected hex", OwnBitmap, 430, 60), 430, 60, 160, 35, 1)
        End If
        If unr > -1 And game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
            RepairId = AddSubPart(New TextButtonPartClass("REPAIR", 160, "Repair the location on the selected hex", OwnBitmap, 600, 60), 600, 60, 160, 35, 1)
            BlowId = AddSubPart(New TextButtonPartClass("BLOW UP", 160, "Blow up the location on the selected hex", OwnBitmap, 770, 60), 770, 60, 160, 35, 1)
        End If
        If unr > -1 Then
            canblow = game.HandyFunctionsObj.CanWeBlowBridge(x, y, map)
            If canblow Then
                game.EditObj.TempCoordList = New CoordList
                game.HandyFunctionsObj.BlowBridgeHexHighlight(x, y, map)
            End If
            caninfra = game.HandyFunctionsObj.CanUnitInfra(unr)
            For i = 0 To 5
                nb = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, i + 1)
                If nb.onmap Then
                    If caninfra AndAlso (game.HandyFunctionsObj.CanConstructBridge(unr, x, y, map, i) Or game.HandyFunctionsObj.CanAddRoadToHex(nb.x, nb.y, map, unr, New CoordList)) Then
                        InfraId(i) = AddSubPart(New TextButtonPartClass("INFRA " & i + 1, 90, "Build a road or bridge on side " & i + 1 & " of the selected hex", OwnBitmap, 430 + i * 95, 100), 430 + i * 95, 100, 90, 30, 1)
                    End If
                    If canblow AndAlso game.HandyFunctionsObj.CanBlowBridge(unr, x, y, map, i) Then
                        BlowBridgeId(i) = AddSubPart(New TextButtonPartClass("BLOW " & i + 1, 90, "Blow the bridge on side " & i + 1 & " of the selected hex", OwnBitmap, 430 + i * 95, 135), 430 + i * 95, 135, 90, 30, 1)
                    End If
                End If
            Next
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 430, 172, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr, f As Integer
        Dim res As OrderResult = Nothing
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
                ElseIf id = BuildId Then
                    res = game.ProcessingObj.Build(Builder(), game.SelectX, game.SelectY, game.EditObj.MapSelected, DetailNr)
                    If res.OK Then ResultText = game.Data.LocTypeObj(DetailNr).Name & " built."
                ElseIf id = RepairId Then
                    res = game.ProcessingObj.RepairLocation(Builder(), game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    If res.OK Then ResultText = "Location repaired."
                ElseIf id = BlowId Then
                    res = game.ProcessingObj.BlowLocation(Builder(), game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    If res.OK Then ResultText = "Location blown up."
                Else
                    For f = 0 To 5
                        If id = InfraId(f) Then
                            res = game.ProcessingObj.BuildInfra(Builder(), game.SelectX, game.SelectY, game.EditObj.MapSelected, f)
                            If res.OK Then ResultText = "Built on side " & f + 1 & "."
                        ElseIf id = BlowBridgeId(f) Then
                            res = game.ProcessingObj.BlowBridge(Builder(), game.SelectX, game.SelectY, game.EditObj.MapSelected, f)
                            If res.OK Then ResultText = "Bridge on side " & f + 1 & " blown."
                        End If
                    Next
                End If
                If Not IsNothing(res) Then
                    If Not res.OK Then ResultText = res.ErrorString & ""
                    DetailNr = -1
                    dostuff()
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
