' Tests of the UNIT panel's officer pop-up and of the action cards, through
' the play screen (code 3) and the pop-ups and combat screen Form1 opens for its windows' commands.
Public Class OfficerAndCardTests

    ' Blue (regime 0, on turn, 10 PP) at war with Red (1), which owns the hexes from x 7 on, on a
    ' 25x25 map where every hex costs 10 AP: Blue's HQ "Blue Division 2" at 6,7 led by Gen. Ames
    ' (officer 0), "Blue Division 1" at 5,5 and Red's weak "Red Guard" at 7,7.
    Private Shared Function SmallGame(ByRef hq As Integer, ByRef bd1 As Integer) As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.RuleVar(843) = 0
        data.RegimeObj(0).RegimeRel(1) = 0
        data.RegimeObj(1).RegimeRel(0) = 0
        data.RegimeObj(0).ResPts = 10
        data.AddSFType()
        data.SFTypeObj(0).CombatModAtt(0) = 1
        data.SFTypeObj(0).CombatModDef(0) = 1
        data.SFTypeObj(0).AttackPower(0) = 100
        data.SFTypeObj(0).HitPoints(0) = 100
        data.SFTypeObj(0).KillPercent = 50
        data.SFTypeObj(0).RetreatPercent = 50
        For lt As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(lt).MoveCost(0) = 10
        Next
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                If x < 7 Then data.MapObj(0).HexObj(x, y).Regime = 0 Else data.MapObj(0).HexObj(x, y).Regime = 1
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        bd1 = AddUnit(data, 5, 5, 0, "Blue Division 1", 10)
        hq = AddUnit(data, 6, 7, 0, "Blue Division 2", 10)
        data.UnitObj(hq).IsHQ = True
        data.AddHistoricalUnit()
        data.HistoricalUnitObj(0).CommanderName = "Gen. Ames"
        data.HistoricalUnitObj(0).Descript = "Led the river crossing of the first campaign."
        data.HistoricalUnitObj(0).PP = 12
        data.HistoricalUnitObj(0).StaffSize = 50
        data.HistoricalUnitObj(0).CommanderFileName = "default/plain/plain.bmp"
        data.HistoricalUnitObj(0).LoadSprites()
        data.UnitObj(hq).Historical = 0
        AddUnit(data, 7, 7, 1, "Red Guard", 1)
        StartFirstTurn(game)
        Return game
    End Function

    Private Shared Function AddUnit(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal name As String, ByVal qty As Integer) As Integer
        Dim u As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(u).Regime = reg
        data.UnitObj(u).Name = name
        Dim sf As Integer = data.AddSF(u)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = qty
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Mor = 100
        data.SFObj(sf).Ap = 25
        Return u
    End Function

    ' A click on the UNIT panel's first mouse area of click code `code`.
    Private Shared Function ClickPanel(ByVal screen As ScreenClass, ByVal code As Integer) As ScreenReturnClass
        Dim nr As Integer = FindWindow(Of PlayExtraWindowClass2)(screen)
        Dim r As Rectangle = screen.WindowList(nr).MouseRect(Array.IndexOf(screen.WindowList(nr).MouseData, code))
        Return screen.HandleMouseClick(screen.WindowX(nr) + r.X + r.Width \ 2, screen.WindowY(nr) + r.Y + r.Height \ 2, 1)
    End Function

    ' True when the two pictures differ in the rows y0 to y1 - 1.
    Private Shared Function Differ(ByVal a As Bitmap, ByVal b As Bitmap, ByVal y0 As Integer, ByVal y1 As Integer) As Boolean
        For y As Integer = y0 To y1 - 1
            For x As Integer = 0 To a.Width - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return True
            Next
        Next
        Return False
    End Function

    ' Exec line typ added to event enr (a new event when enr is -1), its parameters (source, value)
    ' pairs: source 4 a literal number, 1 the temp var of that number. Returns the event's number.
    Private Shared Function AddExec(ByVal data As DataClass, ByVal enr As Integer, ByVal typ As Integer, ByVal ParamArray items() As Integer) As Integer
        If enr = -1 Then
            data.AddEvent()
            enr = data.EventCounter
        End If
        Dim ev As EventClass = data.EventObj(enr)
        ev.CommandCounter += 1
        ReDim Preserve ev.CommandList(ev.CommandCounter)
        ev.CommandList(ev.CommandCounter) = New CommandClass(0)
        ev.CommandList(ev.CommandCounter).type = 3
        ev.CommandList(ev.CommandCounter).Data(0, 1) = Trim(Str(typ))
        For i As Integer = 0 To items.GetUpperBound(0) Step 2
            ev.CommandList(ev.CommandCounter).Data(0, 4 + 3 * (i \ 2)) = Trim(Str(items(i)))
            ev.CommandList(ev.CommandCounter).Data(0, 5 + 3 * (i \ 2)) = Trim(Str(items(i + 1)))
        Next
        Return enr
    End Function

    ' The game with cards, battles fought on the timer: Gen. Ames holds card 0 (costs 5 PP, gives
    ' 20), card 1 (area slot 0 value 1, which only hex 8,3 has; its event keeps the hex in game slots
    ' 1 and 2) and card 2 (a unit card: its pre-event marks Blue Division 1, its event keeps the unit
    ' in game slot 3); card 3 gives 9 PP when hex 7,5 is taken.
    Private Shared Function CardGame(ByRef hq As Integer, ByRef bd1 As Integer) As GameClass
        Dim game As GameClass = SmallGame(hq, bd1)
        Dim data As DataClass = game.Data
        data.AutoCombat = True
        For c As Integer = 0 To 3
            data.AddActionCard()
        Next
        data.ActionCardObj(0).PPCost = 5
        data.ActionCardObj(0).ExecuteEvent = AddExec(data, -1, 1, 4, 0, 4, 20)
        data.ActionCardObj(1).AreaSlot = 0
        data.ActionCardObj(1).AreaValue = 1
        data.MapObj(0).HexObj(8, 3).AreaCode(0) = 1
        data.ActionCardObj(1).ExecuteEvent = AddExec(data, AddExec(data, -1, 112, 4, 1, 1, 2), 112, 4, 2, 1, 3)
        data.ActionCardObj(2).UnitSelect = True
        data.ActionCardObj(2).PreExecuteEvent = AddExec(data, -1, 102, 4, bd1)
        data.ActionCardObj(2).ExecuteEvent = AddExec(data, -1, 112, 4, 3, 1, 5)
        data.ActionCardObj(3).ExecuteEvent = AddExec(data, -1, 1, 4, 0, 4, 9)
        data.MapObj(0).HexObj(7, 5).CardUponConquest = 3
        data.HistoricalUnitObj(0).HandCardCounter = 2
        data.HistoricalUnitObj(0).HandCard = New Integer() {0, 1, 2}
        Return game
    End Function

    ' Gen. Ames's hand card `card` clicked in the UNIT panel, then PLAY CARD.
    Private Shared Function PlayCard(ByVal screen As ScreenClass, ByVal game As GameClass, ByVal card As Integer) As ScreenReturnClass
        ClickPanel(screen, 500 + Array.IndexOf(game.Data.HistoricalUnitObj(0).HandCard, card))
        Return ClickTip(screen, "Click to play this actioncard")
    End Function

    ' The pop-up Form1 opens for ret, with the given pop-up value: its first choice is clicked, which
    ' closes it, and Form1 calls back the window that opened it.
    Private Shared Sub ChooseFirst(ByVal ret As ScreenReturnClass, ByVal game As GameClass, ByVal value As Integer)
        Assert.True(ret.OpenPopUp)
        Assert.Equal(10, ret.NewScreen)
        Assert.Equal(value, game.EditObj.PopupValue)
        Dim popup As New MessagePopUpScreenClass(game, game.FormRef)
        Dim w As WindowClass = popup.WindowList(0)
        Dim i As Integer = Array.FindIndex(w.SubPartList, Function(p) TypeOf p Is ATListSubPartClass)
        Assert.True(i > -1, "no choices")
        Assert.True(popup.HandleMouseClick(popup.WindowX(0) + w.SubPartX(i) + 20, popup.WindowY(0) + w.SubPartY(i) + 24, 1).ClosePopUp)
        game.EditObj.MyDelegate.Invoke()
    End Sub

    ' The portrait clicked in the UNIT panel's officer view: the picture of the pop-up Form1 opens.
    Private Shared Function OfficerPopUp(ByVal screen As ScreenClass, ByVal game As GameClass) As Bitmap
        Dim ret As ScreenReturnClass = ClickPanel(screen, 50)
        Assert.True(ret.OpenPopUp)
        Assert.Equal(14, ret.NewScreen)
        Dim popup As New MessagePopUpScreenClass2(game, game.FormRef)
        Return popup.WindowList(0).OwnBitmap.Clone()
    End Function

    <Fact>
    Public Sub TheOfficerPortraitShowsTheOfficersNameAndBiography()
        Dim hq, bd1 As Integer
        Dim game As GameClass = SmallGame(hq, bd1)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 6, 7)
        Assert.Contains("OFFICER PORTRAIT", screen.WindowList(FindWindow(Of PlayExtraWindowClass2)(screen)).MouseTitle)

        Dim shown As Bitmap = OfficerPopUp(screen, game)

        ' The title is the officer's name and the text holds his biography: the pop-up changes with each.
        game.Data.HistoricalUnitObj(0).CommanderName = "Gen. Bates"
        Dim renamed As Bitmap = OfficerPopUp(screen, game)
        Assert.True(Differ(shown, renamed, 0, 60))
        game.Data.HistoricalUnitObj(0).Descript = ""
        Assert.True(Differ(renamed, OfficerPopUp(screen, game), 60, 340))
    End Sub

    <Fact>
    Public Sub ACardAskingForAnAreaOrAUnitIsPlayedOnTheChoiceMadeInItsPopUp()
        Dim hq, bd1 As Integer
        Dim game As GameClass = CardGame(hq, bd1)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 6, 7)

        ChooseFirst(PlayCard(screen, game, 1), game, 1)
        Assert.Equal(8, game.Data.GameSlot(1))
        Assert.Equal(3, game.Data.GameSlot(2))
        Assert.Equal(New Integer() {0, 2}, game.Data.HistoricalUnitObj(0).HandCard)

        ChooseFirst(PlayCard(screen, game, 2), game, 3)
        Assert.Equal(bd1, game.Data.GameSlot(3))
        Assert.Equal(0, game.Data.HistoricalUnitObj(0).HandCardCounter)
        Assert.Equal(hq, game.EditObj.UnitSelected)
    End Sub

    <Fact>
    Public Sub AHexCardPlayedAfterAMoveIsNotPlayedAgainWhenALaterBattleEnds()
        Dim hq, bd1 As Integer
        Dim game As GameClass = CardGame(hq, bd1)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Move the selected unit")
        ClickHex(screen, 7, 5)
        Assert.Equal(19, game.Data.RegimeObj(0).ResPts)

        ' Blue Division 2 attacks Red Guard at 7,7; the map's timer opens the battle, fought to its end.
        ClickHex(screen, 6, 7)
        ClickTip(screen, "Attack with the selected unit")
        ClickHex(screen, 7, 7)
        ClickTip(screen, "Attack the chosen hex")
        Threading.Thread.Sleep(1100)
        Assert.Equal(5, screen.HandleTimer().NewScreen)
        Dim combat As New CombatScreenClass(game)
        For n As Integer = 1 To 40
            Threading.Thread.Sleep(260)
            combat.HandleTimer()
            If game.TempCombat.BattleEnded > 0 Then Exit For
        Next

        Assert.True(game.TempCombat.BattleEnded > 0)
        Assert.Equal(19, game.Data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub TheTopBarShowsThePPAfterACard()
        Dim hq, bd1 As Integer
        Dim game As GameClass = CardGame(hq, bd1)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 6, 7)
        PlayCard(screen, game, 0)
        Assert.Equal(25, game.Data.RegimeObj(0).ResPts)

        ' Form1's next timer tick.
        screen.HandleTimer()

        Dim bar As WindowClass = screen.WindowList(FindWindow(Of ResourceWindowClass)(screen))
        Assert.False(Differ(bar.OwnBitmap, New ResourceWindowClass(game, 0).OwnBitmap, 0, bar.OwnBitmap.Height))
    End Sub

End Class
