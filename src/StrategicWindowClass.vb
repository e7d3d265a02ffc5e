''' <summary>
''' Bottom panel of the play screen (code 35): strategic transfer of the selected unit. The unit
''' selected when the panel opens, when it is one of the regime on turn that
''' CanBeStrategiclyTransferred, is the one moved (EditObj.OrderTarget) and its HQ, or the unit
''' itself when it is an HQ, carries it (EditObj.OrderUnit). The panel sets OrderType 18, so the
''' next hex clicked on the map becomes the target (TargetX, TargetY). BY LAND, BY SEA and BY AIR,
''' offered where the HQ's capacity shown covers what it takes, call DoStrategicTransfer in that
''' theater; the line at the bottom shows the result.
''' </summary>
Public Class StrategicWindowClass
    Inherits WindowClass
    Dim LandId As Integer
    Dim SeaId As Integer
    Dim AirId As Integer
    Dim ResultText As String

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        Dim unr As Integer = OwnSelectedUnit()
        If unr > -1 Then
            If Not game.NewAIObj.CanBeStrategiclyTransferred(unr) Then unr = -1
        End If
        game.EditObj.OrderTarget = unr
        game.EditObj.OrderUnit = -1
        If unr > -1 Then
            If game.Data.UnitObj(unr).IsHQ Then
                game.EditObj.OrderUnit = unr
            Else
                game.EditObj.OrderUnit = game.Data.UnitObj(unr).HQ
            End If
        End If
        game.EditObj.OrderType = 18
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
        ResultText = ""
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ' The capacity DoStrategicTransfer takes in theater: the theater's predicted path from the HQ to
    ' the target and the unit (RuleVar(350) = 0), or from the unit to the target, plus RuleVar(351),
    ' times the unit's weight. RuleVar(802) = 1 makes capacity unlimited; an AI with RuleVar(253) = 1
    ' pays none.
    Private Function CanPay(ByVal theater As Integer) As Boolean
        Dim unrS As Integer = game.EditObj.OrderTarget
        Dim unrH As Integer = game.EditObj.OrderUnit
        Dim unrF As Integer = IIf(game.Data.RuleVar(350) = 0, unrH, unrS)
        Dim trsp As Integer
        If game.Data.RuleVar(802) = 1 Or (game.Data.RegimeObj(game.Data.Turn).AI And game.Data.RuleVar(253) = 1) Then Return True
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(theater), IIf(theater = 1, 1, 0), game.Data.RuleVar(78), game.Data.UnitObj(unrF).X, game.Data.UnitObj(unrF).Y, game.Data.UnitObj(unrF).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        trsp = game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.TargetX, game.EditObj.TargetY)
        If game.Data.RuleVar(350) = 0 Then trsp += game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
        trsp = Int(CInt(trsp + game.Data.RuleVar(351)) * game.HandyFunctionsObj.GetUnitWeight(unrS, True))
        If theater = 0 Then Return game.Data.UnitObj(unrH).LandCap >= trsp
        If theater = 1 Then Return game.Data.UnitObj(unrH).NavyCap >= trsp
        Return game.Data.UnitObj(unrH).AirCap >= trsp
    End Function

    Public Sub dostuff()
        Dim g As Graphics
        Dim unrS, unrH As Integer
        If LandId > 0 Then RemoveSubPart(LandId) : LandId = 0
        If SeaId > 0 Then RemoveSubPart(SeaId) : SeaId = 0
        If AirId > 0 Then RemoveSubPart(AirId) : AirId = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "STRATEGIC TRANSFER", game.VicFont2, 10, 5, Color.White)
        unrS = game.EditObj.OrderTarget
        unrH = game.EditObj.OrderUnit
        If unrS < 0 Or unrS > game.Data.UnitCounter Or unrH < 0 Or unrH > game.Data.UnitCounter Then
            DrawMod.DrawTextColoured(g, "Select a unit of yours that can be transferred, with an HQ, before opening this panel.", game.VicFont3, 10, 35, Color.White)
            g.Dispose()
            Exit Sub
        End If
        DrawMod.DrawTextColoured(g, "Unit: " & game.Data.UnitObj(unrS).Name & " at " & game.Data.UnitObj(unrS).X & "," & game.Data.UnitObj(unrS).Y, game.VicFont3, 10, 35, Color.White)
        DrawMod.DrawTextColoured(g, "Carried by " & game.Data.UnitObj(unrH).Name & ": land " & game.Data.UnitObj(unrH).LandCap & ", sea " & game.Data.UnitObj(unrH).NavyCap & ", air " & game.Data.UnitObj(unrH).AirCap, game.VicFont3, 10, 55, Color.White)
        If game.EditObj.TargetX > -1 And game.EditObj.TargetY > -1 Then
            DrawMod.DrawTextColoured(g, "Target: " & game.EditObj.TargetX & "," & game.EditObj.TargetY, game.VicFont3, 10, 75, Color.White)
            If CanPay(0) Then LandId = AddSubPart(New TextButtonPartClass("BY LAND", 160, "Transfer the unit to the target by land", OwnBitmap, 10, 100), 10, 100, 160, 35, 1)
            If CanPay(1) Then SeaId = AddSubPart(New TextButtonPartClass("BY SEA", 160, "Transfer the unit to the target by sea", OwnBitmap, 180, 100), 180, 100, 160, 35, 1)
            If CanPay(2) Then AirId = AddSubPart(New TextButtonPartClass("BY AIR", 160, "Transfer the unit to the target by air", OwnBitmap, 350, 100), 350, 100, 160, 35, 1)
        Else
            DrawMod.DrawTextColoured(g, "Click the target hex on the map.", game.VicFont3, 10, 75, Color.White)
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 10, 150, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, theater As Integer
        Dim res As OrderResult
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                theater = -1
                If id = LandId Then theater = 0
                If id = SeaId Then theater = 1
                If id = AirId Then theater = 2
                If theater > -1 Then
                    res = game.ProcessingObj.DoStrategicTransfer(game.EditObj.OrderUnit, game.EditObj.OrderTarget, theater, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected)
                    If res.OK Then
                        ResultText = game.Data.UnitObj(game.EditObj.OrderTarget).Name & " transferred."
                    Else
                        ResultText = res.ErrorString & ""
                    End If
                    game.EditObj.TargetX = -1
                    game.EditObj.TargetY = -1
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
