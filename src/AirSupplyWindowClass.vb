''' <summary>
''' Bottom panel of the play screen (code 51): air supply for the selected unit. The unit selected
''' when the panel opens, when it is one of the regime on turn, gives the supply; the panel sets OrderType 34, so a hex clicked on the
''' map becomes the drop hex. DROP 100, DROP 500 and DROP ALL call DisperseAirSupply there, which
''' shares the points among the regime's units in air range by their need; the giving unit pays
''' what they received. The line at the bottom shows the result.
''' </summary>
Public Class AirSupplyWindowClass
    Inherits WindowClass
    Dim UnitNr As Integer
    Dim B1Id As Integer
    Dim B2Id As Integer
    Dim B3Id As Integer
    Dim ResultText As String

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        UnitNr = OwnSelectedUnit()
        game.EditObj.OrderType = 34
        ResultText = ""
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        If B1Id > 0 Then RemoveSubPart(B1Id) : B1Id = 0
        If B2Id > 0 Then RemoveSubPart(B2Id) : B2Id = 0
        If B3Id > 0 Then RemoveSubPart(B3Id) : B3Id = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "AIR SUPPLY", game.VicFont2, 10, 5, Color.White)
        If UnitNr = -1 Then
            DrawMod.DrawTextColoured(g, "Select the unit of yours that gives the supply before opening this panel.", game.VicFont3, 10, 35, Color.White)
            g.Dispose()
            Exit Sub
        End If
        DrawMod.DrawTextColoured(g, "From " & game.Data.UnitObj(UnitNr).Name & ", supply " & game.Data.UnitObj(UnitNr).Supply & ". Air range " & game.Data.RuleVar(858) & ".", game.VicFont3, 10, 35, Color.White)
        If game.SelectX > -1 And game.SelectY > -1 And game.Data.UnitObj(UnitNr).Supply > 0 Then
            DrawMod.DrawTextColoured(g, "Drop at hex " & game.SelectX & "," & game.SelectY, game.VicFont3, 10, 55, Color.White)
            B1Id = AddSubPart(New TextButtonPartClass("DROP 100", 160, "Drop 100 supply at the selected hex", OwnBitmap, 10, 80), 10, 80, 160, 35, 1)
            B2Id = AddSubPart(New TextButtonPartClass("DROP 500", 160, "Drop 500 supply at the selected hex", OwnBitmap, 180, 80), 180, 80, 160, 35, 1)
            B3Id = AddSubPart(New TextButtonPartClass("DROP ALL", 160, "Drop all supply at the selected hex", OwnBitmap, 350, 80), 350, 80, 160, 35, 1)
        Else
            DrawMod.DrawTextColoured(g, "Click the hex to supply on the map.", game.VicFont3, 10, 55, Color.White)
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 10, 140, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, pts, before, after, u As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                pts = 0
                If id = B1Id Then pts = 100
                If id = B2Id Then pts = 500
                If id = B3Id Then pts = game.Data.UnitObj(UnitNr).Supply
                If pts > game.Data.UnitObj(UnitNr).Supply Then pts = game.Data.UnitObj(UnitNr).Supply
                If pts > 0 Then
                    before = 0
                    For u = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(u).Regime = game.Data.Turn Then before += game.Data.UnitObj(u).Supply
                    Next
                    game.HandyFunctionsObj.DisperseAirSupply(game.SelectX, game.SelectY, game.EditObj.MapSelected, pts)
                    after = 0
                    For u = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(u).Regime = game.Data.Turn Then after += game.Data.UnitObj(u).Supply
                    Next
                    game.Data.UnitObj(UnitNr).Supply -= after - before
                    ResultText = (after - before) & " supply dropped."
                    dostuff()
                    tempreturn.AddCommand(4, 18)
                    tempreturn.AddCommand(4, 12)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If
        Next
        Return tempreturn
    End Function
End Class
