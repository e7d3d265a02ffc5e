''' <summary>
''' The window of the statistics screen (code 9): the statistics that
''' HandyFunctionsClass.RedimStats keeps for each regime and round. A regime and a round are
''' chosen in the two lists on the left; the lists on the right show, for that round, the troops
''' present, lost and killed per sub formation type (SPresent, SLoss, SKills) and the items
''' produced per item type (SProd), with the air strike figures (SASKilled, SASProdLost) when ASOn,
''' and the extra statistics of the regime slots that RuleVar 650 to 652 name (ExtraStat).
''' </summary>
Public Class StatsWindowClass
    Inherits WindowClass
    Dim RegimeListId As Integer
    Dim RoundListId As Integer
    Dim TroopListId As Integer
    Dim ItemListId As Integer
    Dim StatRegime As Integer
    Dim StatRound As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 768, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        StatRegime = game.Data.Turn
        If StatRegime < 0 Or StatRegime > game.Data.RegimeCounter Then StatRegime = 0
        StatRound = game.Data.Round
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, lastround As Integer
        Dim s4 As String
        Dim listobj As ATListClass
        If RegimeListId > 0 Then RemoveSubPart(RegimeListId) : RegimeListId = 0
        If RoundListId > 0 Then RemoveSubPart(RoundListId) : RoundListId = 0
        If TroopListId > 0 Then RemoveSubPart(TroopListId) : TroopListId = 0
        If ItemListId > 0 Then RemoveSubPart(ItemListId) : ItemListId = 0
        ClearMouse()
        NewBackGroundAndClearAll(1024, 768, -1)
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        DrawMod.DrawBlock(g, 0, 0, 1024, 768, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "STATISTICS", game.VicFont2, 10, 8, Color.White)
        DrawMod.DrawTextColoured(g, "Esc: back to the first screen", game.VicFont3, 10, 742, Color.LightGray)

        listobj = New ATListClass
        For i = 0 To game.Data.RegimeCounter
            listobj.add(game.Data.RegimeObj(i).Name, i, "", "", "", "", -1, Nothing, -1, -1, -1)
        Next
        RegimeListId = AddSubPart(New ATListSubPartClass(listobj, 20, 200, StatRegime, game, True, "Regime", False, True, 0, False, 50, True, OwnBitmap, 10, 40), 10, 40, 200, 368, 0)

        With game.Data.RegimeObj(StatRegime)
            ' The rounds played, as far as the regime's arrays reach (RedimStats gives them
            ' Round + 1 columns).
            lastround = Math.Min(game.Data.Round, .SPresent.GetUpperBound(1))
            listobj = New ATListClass
            For i = 1 To lastround
                listobj.add("Round " & Trim(Str(i)), i, "", "", "", "", -1, Nothing, -1, -1, -1)
            Next
            If listobj.ListCount > -1 Then
                If StatRound < 1 Or StatRound > lastround Then StatRound = lastround
                RoundListId = AddSubPart(New ATListSubPartClass(listobj, 20, 120, StatRound - 1, game, True, "Round", False, True, 0, False, 50, True, OwnBitmap, 220, 40), 220, 40, 120, 368, 0)
            Else
                DrawMod.DrawTextColoured(g, "No round played yet.", game.VicFont3, 220, 44, Color.White)
                g.Dispose()
                Exit Sub
            End If
            DrawMod.DrawTextColoured(g, UCase(.Name & "") & " IN ROUND " & Trim(Str(StatRound)), game.VicFont2, 360, 12, Color.White)

            listobj = New ATListClass
            For i = 0 To Math.Min(game.Data.SFTypeCounter, .SPresent.GetUpperBound(0))
                s4 = ""
                If game.Data.ASOn Then s4 = Trim(Str(.SASKilled(i)))
                listobj.add(game.Data.SFTypeObj(i).Name, i, Trim(Str(.SPresent(i, StatRound))), Trim(Str(.SLoss(i, StatRound))), Trim(Str(.SKills(i, StatRound))), s4, -1, Nothing, -1, -1, -1)
            Next
            If game.Data.ASOn Then
                DrawColumnNames(g, 360, 40, 654, 20, listobj.ListCount, 320, {1, 0.75, 0.5, 0.25}, {"Present", "Lost", "Kills", "AS kills"})
            Else
                DrawColumnNames(g, 360, 40, 654, 20, listobj.ListCount, 320, {1, 0.66, 0.33}, {"Present", "Lost", "Kills"})
            End If
            TroopListId = AddSubPart(New ATListSubPartClass(listobj, 20, 654, -1, game, True, "Troop type", False, False, 0, True, 320, True, OwnBitmap, 360, 40), 360, 40, 654, 368, 0)

            listobj = New ATListClass
            For i = 0 To Math.Min(game.Data.ItemTypeCounter, .SProd.GetUpperBound(0))
                s4 = ""
                If game.Data.ASOn Then s4 = Trim(Str(.SASProdLost(i)))
                listobj.add(game.Data.ItemTypeObj(i).Name, i, Trim(Str(.SProd(i, StatRound))), s4, "", "", -1, Nothing, -1, -1, -1)
            Next
            ' RuleVar 650 to 652 name the regime slots whose value SetExtraStat keeps each round.
            For i = 0 To 2
                If game.Data.RuleVar(650 + i) > 0 Then
                    listobj.add(game.Data.RegimeSlotName(CInt(game.Data.RuleVar(650 + i))), -1, Trim(Str(.ExtraStat(i, StatRound))), "", "", "", -1, Nothing, -1, -1, -1)
                End If
            Next
            If game.Data.ASOn Then
                DrawColumnNames(g, 360, 416, 654, 18, listobj.ListCount, 200, {1, 0.5}, {"Produced", "AS lost"})
            Else
                DrawColumnNames(g, 360, 416, 654, 18, listobj.ListCount, 200, {1}, {"Produced"})
            End If
            ItemListId = AddSubPart(New ATListSubPartClass(listobj, 18, 654, -1, game, True, "Item / regime slot", False, False, 0, True, 200, True, OwnBitmap, 360, 416), 360, 416, 654, 336, 0)
        End With
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the names of a list's value columns in its header row, where ATListSubPartClass puts
    ''' the values (tfractions of tvaluewidth back from the right edge, less the scroll bar when
    ''' trows do not fit in tlistsize). Drawn before the list is made, so it keeps them.
    ''' </summary>
    Private Sub DrawColumnNames(ByVal g As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByVal twidth As Integer, ByVal tlistsize As Integer, ByVal trows As Integer, ByVal tvaluewidth As Integer, ByVal tfractions() As Double, ByVal tnames() As String)
        Dim sb As Integer = 20
        If tlistsize >= trows Then sb = 0
        For i As Integer = 0 To tnames.Length - 1
            DrawMod.DrawTextVic(g, UCase(tnames(i)), game.VicFont3, CInt(tx + twidth - sb - (tvaluewidth * tfractions(i) - 3)), ty, game.VicColor1, game.VicColor1Shade)
        Next
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim nr As Integer
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                SubPartFlag(i) = True
                If nr > -1 And (SubPartID(i) = RegimeListId Or SubPartID(i) = RoundListId) Then
                    If SubPartID(i) = RegimeListId Then StatRegime = nr Else StatRound = nr
                    dostuff()
                End If
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function

    ''' <summary>
    ''' Esc returns to the first screen.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If nr = Keys.Escape Then
            tempreturn.AddCommand(3, 1)
            tempreturn.SetFlag(True)
        End If
        Return tempreturn
    End Function
End Class
