''' <summary>
''' Bottom panel of the play screen (code 63): upgrading the selected unit's troops to another model.
''' The list holds the unit's subformations that CanUpgrade allows, with the type they become and
''' the supply each troop costs; UPGRADE 1 and UPGRADE ALL call DoUpgrade for the chosen one, paid
''' by the unit's HQ (or the unit itself when it is an HQ) and limited by CanUpgradeMax. The line at
''' the bottom shows the result.
''' </summary>
Public Class ChangeModelWindowClass
    Inherits WindowClass
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim OneId As Integer
    Dim AllId As Integer
    ''' <summary>
    ''' Holds a subformation number, not a row index: dostuff compares it with SFList entries and
    ''' uses it to index SFObj. It is -1 when nothing is chosen, and it survives rebuilds so the
    ''' list can select the same row again.
    ''' </summary>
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
    ''' The unit the panel works on: the selected unit of the regime on turn, else -1.
    ''' </summary>
    Private Function CurrentUnit() As Integer
        Dim unr As Integer = game.EditObj.UnitSelected
        ' The range check comes first so that the UnitObj lookup on the next line never reads
        ' outside the array.
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return -1
        Return unr
    End Function

    ''' <summary>
    ''' The HQ that pays: the unit itself when it is an HQ, else its HQ.
    ''' </summary>
    Private Function PayingHq(ByVal unr As Integer) As Integer
        If game.Data.UnitObj(unr).IsHQ Then Return unr
        ' The HQ can be -1 for a unit without one. dostuff then leaves out the paid-by line, while
        ' HandleMouseClick passes the value on to CanUpgradeMax and DoUpgrade as it is.
        Return game.Data.UnitObj(unr).HQ
    End Function

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel, unr, sf, sft As Integer
        ' The old parts are removed before every rebuild so refreshes do not pile up copies.
        ' Resetting the ids to 0 keeps the "> 0" tests meaning "currently shown".
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If OneId > 0 Then RemoveSubPart(OneId) : OneId = 0
        If AllId > 0 Then RemoveSubPart(AllId) : AllId = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        unr = CurrentUnit()
        If unr = -1 Then
            DrawMod.DrawTextColoured(g, "UPGRADE", game.VicFont2, 10, 5, Color.White)
            DrawMod.DrawTextColoured(g, "Select a unit of your own.", game.VicFont3, 10, 35, Color.White)
            g.Dispose()
            Exit Sub
        End If
        DrawMod.DrawTextColoured(g, "UPGRADE " & UCase(game.Data.UnitObj(unr).Name), game.VicFont2, 10, 5, Color.White)
        ListObj = New ATListClass
        sel = -1
        ' The loop runs to SFCount inclusive, so SFCount is treated as the last used index of
        ' SFList.
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.HandyFunctionsObj.CanUpgrade(sf, unr) Then
                sft = game.Data.SFObj(sf).Type
                ' ListData stores the subformation number. The cost column comes from
                ' CanUpgradeCost with a quantity of 1, so it is the price of a single troop.
                ListObj.add(game.Data.SFObj(sf).Qty & " " & game.Data.SFTypeObj(sft).Name & " to " & game.Data.SFTypeObj(game.Data.SFTypeObj(sft).UpgradeToo).Name, sf, Str(game.HandyFunctionsObj.CanUpgradeCost(sf, unr, 1)), "", "", "", 0, Nothing, -1, -1, -1)
                ' If the chosen subformation can no longer upgrade, it gets no row, sel stays -1,
                ' and no buttons appear.
                If sf = DetailNr Then sel = ListObj.ListCount
            End If
        Next
        ListId = AddSubPart(New ATListSubPartClass(ListObj, 8, 450, sel, game, True, "Troops                                           Cost", False, True, 0, True, 80, True, OwnBitmap, 10, 24), 10, 24, 450, 176, 0)
        If PayingHq(unr) > -1 Then
            DrawMod.DrawTextColoured(g, "Paid by " & game.Data.UnitObj(PayingHq(unr)).Name & ", supply " & game.Data.UnitObj(PayingHq(unr)).Supply, game.VicFont3, 480, 30, Color.White)
        End If
        ' The buttons exist only when a row is selected, so DetailNr is always a listed
        ' subformation when one of them is clicked.
        If sel > -1 Then
            OneId = AddSubPart(New TextButtonPartClass("UPGRADE 1", 160, "Upgrade 1 " & game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Name, OwnBitmap, 480, 55), 480, 55, 160, 35, 1)
            AllId = AddSubPart(New TextButtonPartClass("UPGRADE ALL", 160, "Upgrade all " & game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).Name & " the supply pays for", OwnBitmap, 650, 55), 650, 55, 160, 35, 1)
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 480, 110, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr, unr, qty, hq As Integer
        Dim name As String
        Dim res As OrderResult
        ' The unit is checked again at click time, so the buttons do nothing once the selection is
        ' no longer a unit of the regime on turn.
        unr = CurrentUnit()
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                If id = ListId Then
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    SubPartFlag(i) = True
                    ' A click that hits no row returns -1 and keeps the current choice.
                    If nr > -1 Then
                        DetailNr = nr
                        ResultText = ""
                        dostuff()
                    End If
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf (id = OneId Or id = AllId) And unr > -1 Then
                    hq = PayingHq(unr)
                    qty = 1
                    If id = AllId Then qty = game.Data.SFObj(DetailNr).Qty
                    ' The quantity is capped by what the HQ can pay. For example, with 12 troops
                    ' and a CanUpgradeMax of 5, UPGRADE ALL upgrades 5.
                    If qty > game.HandyFunctionsObj.CanUpgradeMax(DetailNr, unr, hq) Then qty = game.HandyFunctionsObj.CanUpgradeMax(DetailNr, unr, hq)
                    ' The target name is read before DoUpgrade runs, so the message uses the model
                    ' the troops were meant to become.
                    name = game.Data.SFTypeObj(game.Data.SFTypeObj(game.Data.SFObj(DetailNr).Type).UpgradeToo).Name
                    res = game.ProcessingObj.DoUpgrade(unr, DetailNr, qty, hq)
                    If res.OK Then
                        ResultText = qty & " upgraded to " & name & "."
                    Else
                        ResultText = "Nothing upgraded."
                    End If
                    ' Clearing the choice makes the rebuilt list show no selection and no buttons,
                    ' even if more troops could still upgrade.
                    DetailNr = -1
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
