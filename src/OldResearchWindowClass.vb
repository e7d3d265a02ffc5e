''' <summary>
''' The research window of SFScreenClass and of the play screen (code 38). SFScreenClass gives 0
''' for tCampaignMode when a campaign room is set; every other caller leaves it at -1.
''' The list holds the research fields the regime on turn can buy now (not yet had, with their
''' prerequisites had) and their price; BUY calls BuyResearch for the chosen one and the line
''' under it shows the result. BACK leaves for the play screen.
''' Below the list the regime's hand of action cards: a click chooses a card, shown in full, and
''' PLAY CARD plays it (a card asking for a unit after the unit choice pop-up), when the regime
''' has the PP. A card whose event quits leads to the main menu at the next timer tick.
''' </summary>
Public Class OldResearchWindowClass
    Inherits WindowClass
    Dim CampaignMode As Integer
    Dim BackScreen As Integer
    Dim BackSprite As Integer
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim BuyId As Integer
    Dim BackId As Integer
    Dim DetailNr As Integer
    Dim ResultText As String
    Dim CardNr As Integer
    Dim PlayId As Integer

    Public Sub New(ByRef tGame As GameClass, Optional ByVal tCampaignMode As Integer = -1)
        Me.New(tGame, tCampaignMode, tGame.BACKGROUND2, 3)
    End Sub

    ''' <summary>
    ''' tBackSprite is the background, tBackScreen the screen BACK asks for.
    ''' </summary>
    Protected Sub New(ByRef tGame As GameClass, ByVal tCampaignMode As Integer, ByVal tBackSprite As Integer, ByVal tBackScreen As Integer)
        MyBase.New(tGame, 1024, 768, -1, tBackSprite, False, 0, True, "", True, Nothing, -1, -1, False)
        CampaignMode = tCampaignMode
        BackSprite = tBackSprite
        BackScreen = tBackScreen
        DetailNr = -1
        CardNr = -1
        ResultText = ""
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' The price regnr pays for field resnr, as BuyResearch reckons it.
    ''' </summary>
    Private Function Price(ByVal regnr As Integer, ByVal resnr As Integer) As Integer
        Return Int(game.Data.ResearchObj(resnr).PointCost(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup) * game.Data.ResCostMod)
    End Function

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel As Integer
        Dim reg As Integer = game.Data.Turn
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If BuyId > 0 Then RemoveSubPart(BuyId) : BuyId = 0
        If BackId > 0 Then RemoveSubPart(BackId) : BackId = 0
        If PlayId > 0 Then RemoveSubPart(PlayId) : PlayId = 0
        NewBackGroundAndClearAll(1024, 768, BackSprite)
        ClearMouse()
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 768, 0, 0, 0, 120)
        BackId = AddSubPart(New TextButtonPartClass("BACK", 150, "Back to the map", OwnBitmap, 860, 720), 860, 720, 150, 35, 1)
        If reg < 0 Or reg > game.Data.RegimeCounter Then
            g.Dispose()
            Exit Sub
        End If
        DrawMod.DrawTextColoured(g, "RESEARCH OF " & UCase(game.Data.RegimeObj(reg).Name), game.VicFont2, 20, 10, Color.White)
        DrawMod.DrawTextColoured(g, "Research points: " & game.Data.RegimeObj(reg).ResPts, game.VicFont3, 20, 40, Color.White)

        ListObj = New ATListClass
        sel = -1
        For i = 0 To game.Data.ResearchCounter
            If Not game.Data.RegimeObj(reg).ResField(i) Then
                If game.Data.ResearchObj(i).PreReq = -1 OrElse game.Data.RegimeObj(reg).ResField(game.Data.ResearchObj(i).PreReq) Then
                    If game.Data.ResearchObj(i).PreReq2 = -1 OrElse game.Data.RegimeObj(reg).ResField(game.Data.ResearchObj(i).PreReq2) Then
                        ListObj.add(game.Data.ResearchObj(i).Name, i, Str(Price(reg, i)), "", "", "", 0, Nothing, -1, -1, -1)
                        If i = DetailNr Then sel = ListObj.ListCount
                    End If
                End If
            End If
        Next
        ListId = AddSubPart(New ATListSubPartClass(ListObj, 30, 450, sel, game, True, "Field                                       Price", False, True, 0, True, 100, True, OwnBitmap, 20, 70), 20, 70, 450, 528, 0)

        If DetailNr > -1 Then
            DrawMod.DrawTextColoured(g, game.Data.ResearchObj(DetailNr).Name, game.VicFont2, 500, 70, Color.White)
            DrawMod.DrawTextColoured(g, "Price: " & Price(reg, DetailNr), game.VicFont3, 500, 100, Color.White)
            DrawMod.DrawTextColoured(g, game.Data.ResearchObj(DetailNr).Text & "", game.VicFont3, 500, 125, Color.White)
            If Not game.Data.RegimeObj(reg).ResField(DetailNr) Then
                BuyId = AddSubPart(New TextButtonPartClass("BUY", 150, "Buy " & game.Data.ResearchObj(DetailNr).Name, OwnBitmap, 500, 160), 500, 160, 150, 35, 1)
            End If
        Else
            DrawMod.DrawTextColoured(g, "Choose a field in the list.", game.VicFont3, 500, 70, Color.White)
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 500, 210, Color.White)
        For i = 0 To game.Data.RegimeObj(reg).ActionCardCounter
            DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawActionCard(game.Data.RegimeObj(reg).ActionCard(i), -1, True), 20 + i * 45, 610)
            AddMouse(New Rectangle(20 + i * 45, 610, 40, 60), "HAND CARD", game.Data.ActionCardObj(game.Data.RegimeObj(reg).ActionCard(i)).Title & vbCrLf & "Click it to select it.", 500 + i)
        Next
        If CardNr > -1 Then
            DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawActionCard(game.Data.RegimeObj(reg).ActionCard(CardNr)), 500, 250)
            If game.Data.RegimeObj(reg).ResPts >= game.Data.ActionCardObj(game.Data.RegimeObj(reg).ActionCard(CardNr)).PPCost Then PlayId = AddSubPart(New TextButtonPartClass("PLAY CARD", 150, "Click to play the chosen card", OwnBitmap, 820, 250), 820, 250, 150, 35, 1)
        End If
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr As Integer
        Dim res As OrderResult
        For i = 0 To MouseCounter
            If MouseRect(i).Contains(x, y) Then
                CardNr = MouseData(i) - 500
                dostuff()
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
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
                ElseIf id = BuyId Then
                    res = game.ProcessingObj.BuyResearch(game.Data.RegimeObj(game.Data.Turn).People, game.Data.Turn, DetailNr)
                    If res.OK Then
                        ResultText = game.Data.ResearchObj(DetailNr).Name & " bought."
                    Else
                        ResultText = res.ErrorString & ""
                    End If
                    dostuff()
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf id = PlayId Then
                    ' As the officer's cards: a unit card is played by the pop-up on the unit
                    ' chosen there, any other at once, its new messages then shown in pop-up 0.
                    nr = game.Data.RegimeObj(game.Data.Turn).MessCounter
                    game.EditObj.MyDelegate = AddressOf dostuff
                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, CardNr)
                    If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(CardNr)).UnitSelect Then
                        game.EditObj.DoCardSlot = -1
                        game.EditObj.RegimeHandCard = CardNr
                        game.EditObj.PopupValue = 3
                        tempreturn.AddCommand(5, 10)
                    Else
                        game.ProcessingObj.PlayCard(game.Data.Turn, CardNr)
                        If game.Data.RegimeObj(game.Data.Turn).MessCounter > nr Then
                            game.EditObj.PopupValue = 0
                            game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                            tempreturn.AddCommand(5, 10)
                        End If
                    End If
                    CardNr = -1
                    dostuff()
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf id = BackId Then
                    game.EditObj.OrderType = 0
                    tempreturn.AddCommand(3, BackScreen)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If
        Next
        Return tempreturn
    End Function

    ''' <summary>
    ''' A card whose event quits (ExecQuit) leads back to the main menu as the hand-over screen's
    ''' QUIT does.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If game.EditObj.DoQuit Then
            game.Data = New DataClass(25, 25)
            game.EditObj = New EditClass(game.AppPath & "editobj.txt")
            game.EditObj.ShowInitialMenu = True
            tempreturn.AddCommand(3, 1)
            tempreturn.SetFlag(True)
        End If
        Return tempreturn
    End Function
End Class
