''' <summary>
''' Bottom panel of the play screen (code 61): the officer pool. The unit selected when the panel
''' opens, when it is one of the regime on turn, is the one it works on. The list holds the officers waiting in the pool of the regime on
''' turn (historical records with Pool set for that regime). RECRUIT calls RecruitOfficer, which
''' pays RuleVar(345) and adds one from the regime's officer list; ASSIGN puts the chosen officer on
''' the unit with SwapOfficer (a unit that has an officer trades records with the pool), which pays
''' the chosen officer's PP and the unit's officer's negative PP. Each is offered only when the
''' regime's political points cover it. MAKE HQ
''' calls DoMakeHQ on the unit. The panel sets OrderType 45, so an HQ clicked on the map becomes
''' EditObj.OrderUnit, and SET HQ calls SetUnitHq to put the unit under it where CanUnitBecomeHQfor
''' allows it. The line at the bottom
''' shows the result.
''' </summary>
Public Class OfficerPoolWindowClass
    Inherits WindowClass
    Dim UnitNr As Integer
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim RecruitId As Integer
    Dim AssignId As Integer
    Dim MakeHqId As Integer
    Dim SetHqId As Integer
    Dim DetailNr As Integer
    Dim ResultText As String

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        UnitNr = OwnSelectedUnit()
        game.EditObj.OrderType = 45
        game.EditObj.OrderUnit = -1
        DetailNr = -1
        ResultText = ""
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel, hq, cost As Integer
        Dim reg As Integer = game.Data.Turn
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If RecruitId > 0 Then RemoveSubPart(RecruitId) : RecruitId = 0
        If AssignId > 0 Then RemoveSubPart(AssignId) : AssignId = 0
        If MakeHqId > 0 Then RemoveSubPart(MakeHqId) : MakeHqId = 0
        If SetHqId > 0 Then RemoveSubPart(SetHqId) : SetHqId = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "OFFICER POOL", game.VicFont2, 10, 5, Color.White)
        If reg < 0 Or reg > game.Data.RegimeCounter Then
            g.Dispose()
            Exit Sub
        End If
        ListObj = New ATListClass
        sel = -1
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).Pool And game.Data.HistoricalUnitObj(i).TempRegime = reg Then
                ListObj.add(game.Data.HistoricalUnitObj(i).CommanderName & "", i, Str(game.Data.HistoricalUnitObj(i).PP), "", "", "", 0, Nothing, -1, -1, -1)
                If i = DetailNr Then sel = ListObj.ListCount
            End If
        Next
        ListId = AddSubPart(New ATListSubPartClass(ListObj, 8, 400, sel, game, True, "Officer                                  PP", False, True, 0, True, 80, True, OwnBitmap, 10, 24), 10, 24, 400, 176, 0)
        If game.Data.RegimeObj(reg).ResPts >= game.Data.RuleVar(345) Then RecruitId = AddSubPart(New TextButtonPartClass("RECRUIT", 160, "Recruit an officer for " & game.Data.RuleVar(345) & " political points", OwnBitmap, 430, 30), 430, 30, 160, 35, 1)
        If UnitNr > -1 Then
            If game.Data.UnitObj(UnitNr).Historical > -1 Then
                DrawMod.DrawTextColoured(g, "Unit: " & game.Data.UnitObj(UnitNr).Name & ", officer " & game.Data.HistoricalUnitObj(game.Data.UnitObj(UnitNr).Historical).CommanderName, game.VicFont3, 600, 30, Color.White)
                cost = Math.Max(-game.Data.HistoricalUnitObj(game.Data.UnitObj(UnitNr).Historical).PP, 0)
            Else
                DrawMod.DrawTextColoured(g, "Unit: " & game.Data.UnitObj(UnitNr).Name & ", no officer", game.VicFont3, 600, 30, Color.White)
            End If
            hq = game.Data.UnitObj(UnitNr).HQ
            If hq > -1 Then DrawMod.DrawTextColoured(g, "HQ: " & game.Data.UnitObj(hq).Name, game.VicFont3, 600, 50, Color.White)
            If sel > -1 AndAlso game.Data.RegimeObj(reg).ResPts >= cost + Math.Max(game.Data.HistoricalUnitObj(DetailNr).PP, 0) Then
                AssignId = AddSubPart(New TextButtonPartClass("ASSIGN", 160, "Put the chosen officer on " & game.Data.UnitObj(UnitNr).Name, OwnBitmap, 430, 75), 430, 75, 160, 35, 1)
            End If
            MakeHqId = AddSubPart(New TextButtonPartClass("MAKE HQ", 160, "Make " & game.Data.UnitObj(UnitNr).Name & " an HQ or a unit again", OwnBitmap, 600, 75), 600, 75, 160, 35, 1)
            If game.EditObj.OrderUnit > -1 And game.EditObj.OrderUnit <> UnitNr Then
                If Not game.HandyFunctionsObj.CanUnitBecomeHQfor(game.EditObj.OrderUnit, UnitNr) Then
                    DrawMod.DrawTextColoured(g, game.Data.UnitObj(game.EditObj.OrderUnit).Name & " can't be the HQ of " & game.Data.UnitObj(UnitNr).Name & ".", game.VicFont3, 430, 120, Color.White)
                Else
                    SetHqId = AddSubPart(New TextButtonPartClass("SET HQ", 160, "Put " & game.Data.UnitObj(UnitNr).Name & " under " & game.Data.UnitObj(game.EditObj.OrderUnit).Name, OwnBitmap, 770, 75), 770, 75, 160, 35, 1)
                End If
            Else
                DrawMod.DrawTextColoured(g, "Click an HQ on the map to choose it.", game.VicFont3, 770, 120, Color.White)
            End If
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 430, 150, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr, before As Integer
        Dim res As OrderResult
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
                ElseIf id = RecruitId Then
                    before = game.Data.HistoricalUnitCounter
                    game.ProcessingObj.RecruitOfficer(game.Data.Turn, True)
                    If game.Data.HistoricalUnitCounter > before Then
                        ResultText = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).CommanderName & " recruited."
                    Else
                        ResultText = "No officer recruited."
                    End If
                ElseIf id = AssignId Then
                    game.ProcessingObj.SwapOfficer(game.Data.Turn, game.Data.UnitObj(UnitNr).Historical, DetailNr, UnitNr)
                    ResultText = "Officer assigned to " & game.Data.UnitObj(UnitNr).Name & "."
                    DetailNr = -1
                ElseIf id = MakeHqId Then
                    res = game.ProcessingObj.DoMakeHQ(UnitNr)
                    ResultText = game.Data.UnitObj(UnitNr).Name & " made."
                ElseIf id = SetHqId Then
                    res = game.ProcessingObj.SetUnitHq(UnitNr, game.EditObj.OrderUnit)
                    If res.OK Then
                        ResultText = game.Data.UnitObj(UnitNr).Name & " is now under " & game.Data.UnitObj(game.EditObj.OrderUnit).Name & "."
                    Else
                        ResultText = res.ErrorString & ""
                    End If
                Else
                    Return tempreturn
                End If
                dostuff()
                tempreturn.AddCommand(4, 18)
                tempreturn.AddCommand(4, 66)
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function
End Class
