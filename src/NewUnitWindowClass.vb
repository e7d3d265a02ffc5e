''' <summary>
''' Bottom panel of the play screen (code 28): raising a new unit. It works on the selected hex:
''' NEW UNIT and NEW HQ, offered while the regime on turn has the RuleVar(46) or RuleVar(47)
''' political points NewUnit takes, call it there, and the line under them shows the result.
''' </summary>
Public Class NewUnitWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Subpart ids of the two buttons, 0 when a button is not shown.
    ''' </summary>
    Dim UnitId As Integer
    Dim HqId As Integer
    ''' <summary>
    ''' Result of the last button click; it stays on screen across redraws until the next click.
    ''' </summary>
    Dim ResultText As String

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        ResultText = ""
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        Dim reg As Integer = game.Data.Turn
        ' Stale buttons are removed and their ids zeroed first, so a button hidden on this draw
        ' cannot still match a click.
        If UnitId > 0 Then RemoveSubPart(UnitId) : UnitId = 0
        If HqId > 0 Then RemoveSubPart(HqId) : HqId = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "NEW UNIT", game.VicFont2, 10, 5, Color.White)
        ' With the turn outside the regime range only the heading is drawn and no button is added.
        If reg < 0 Or reg > game.Data.RegimeCounter Then
            g.Dispose()
            Exit Sub
        End If
        DrawMod.DrawTextColoured(g, "Political points: " & game.Data.RegimeObj(reg).ResPts & "    A unit costs " & game.Data.RuleVar(46) & ", an HQ " & game.Data.RuleVar(47) & ".", game.VicFont3, 10, 35, Color.White)
        ' A new unit stands on a selected hex of the regime on turn.
        If game.SelectX > -1 And game.SelectY > -1 Then
            ' Hex ownership is checked on the selected map; for example, with regime 2 on turn and
            ' the hex owned by regime 3, only the hint line appears.
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = reg Then
                DrawMod.DrawTextColoured(g, "At hex " & game.SelectX & "," & game.SelectY, game.VicFont3, 10, 60, Color.White)
                ' Each button is offered separately against its own cost; for example, ResPts 30
                ' with RuleVar(46) 25 and RuleVar(47) 50 shows only NEW UNIT.
                If game.Data.RegimeObj(reg).ResPts >= game.Data.RuleVar(46) Then UnitId = AddSubPart(New TextButtonPartClass("NEW UNIT", 160, "Raise a new unit at the selected hex", OwnBitmap, 10, 90), 10, 90, 160, 35, 1)
                If game.Data.RegimeObj(reg).ResPts >= game.Data.RuleVar(47) Then HqId = AddSubPart(New TextButtonPartClass("NEW HQ", 160, "Raise a new HQ at the selected hex", OwnBitmap, 180, 90), 180, 90, 160, 35, 1)
            Else
                DrawMod.DrawTextColoured(g, "Select a hex of your own on the map.", game.VicFont3, 10, 60, Color.White)
            End If
        Else
            DrawMod.DrawTextColoured(g, "Select a hex of your own on the map.", game.VicFont3, 10, 60, Color.White)
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 10, 140, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id As Integer
        ' res stays Nothing when the hit subpart is neither button, so the loop goes on to the
        ' next subpart.
        Dim res As OrderResult = Nothing
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                If id = UnitId Then
                    res = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, game.Data.Turn)
                ElseIf id = HqId Then
                    res = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, game.Data.Turn)
                End If
                If Not IsNothing(res) Then
                    If res.OK Then
                        ' On success res.Data is read as the new unit's index and becomes the
                        ' selected unit.
                        game.EditObj.UnitSelected = res.Data
                        ResultText = game.Data.UnitObj(res.Data).Name & " raised."
                    Else
                        ' The failure text carries the ErrorString that NewUnit returned.
                        ResultText = "No unit raised. " & res.ErrorString
                    End If
                    ' The panel is redrawn so that the result line and the buttons show the state
                    ' after the call.
                    dostuff()
                    tempreturn.AddCommand(4, 12)
                    tempreturn.AddCommand(4, 18)
                    tempreturn.AddCommand(4, 66)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If
        Next
        ' A click outside both buttons returns the result with no flag set.
        Return tempreturn
    End Function
End Class
