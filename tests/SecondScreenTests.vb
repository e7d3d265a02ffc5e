' Tests of the second play screen: PlayScreenClass2 (code 11) with MapWindowClass2,
' PlayExtraWindowClass2, the bars, the tab strip and TabPrefsWindowClass2. Form1 ends the program
' on a timer tick that sees RuleVar(839) = 1, so the screen is created directly, behind the check.
Public Class SecondScreenTests

    ' A small game in play at RuleVar(839) = 1: regime 0 ("Blue", on turn) owns the west of a 25x25
    ' map, regime 1 ("Red") the east, at war. A Blue HQ with an officer stands at 5,5 with strong
    ' troops, a weak Red unit at 12,5; every hex costs 10 AP.
    Private Shared Function SmallGame(ByRef hq As Integer, ByRef enemy As Integer) As GameClass
        ' hq and enemy come back through ByRef as the unit numbers AddUnit gives.
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.RuleVar(839) = 1
        ' The scenario holds no event for the rule that calls one after each move or battle.
        data.RuleVar(843) = 0
        data.RegimeObj(0).Name = "Blue"
        data.RegimeObj(1).Name = "Red"
        ' The relation is set from each side, since each regime keeps its own entry for the other;
        ' 0 is the war the header names.
        data.RegimeObj(0).RegimeRel(1) = 0
        data.RegimeObj(1).RegimeRel(0) = 0
        data.RegimeObj(0).ResPts = 120
        data.FOWOn = False
        ' Both types get the same attack values, so only the defence values set after the loop and
        ' the quantities tell the two units apart.
        For t As Integer = 0 To 1
            data.AddSFType()
            data.SFTypeObj(t).Name = "Infantry " & Trim(Str(t))
            data.SFTypeObj(t).PowerPts = 10
            data.SFTypeObj(t).CombatModAtt(0) = 1
            data.SFTypeObj(t).CombatModDef(0) = 1
            data.SFTypeObj(t).AttackPower(0) = 100
            data.SFTypeObj(t).HitPoints(0) = 100
            data.SFTypeObj(t).KillPercent = 50
            data.SFTypeObj(t).RetreatPercent = 50
        Next
        ' Type 1, the type Red's unit gets, defends with power and hit points of 1; with quantity
        ' 5 against the HQ's 20, it is the weak unit that the attack test beats.
        data.SFTypeObj(1).AttackPowerDef(0) = 1
        data.SFTypeObj(1).HitPointsDef(0) = 1
        ' MoveCost(0) is set on every landscape type, so any hex costs 10 AP for movement type 0.
        For lt As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(lt).MoveCost(0) = 10
        Next
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                If x < 12 Then data.MapObj(0).HexObj(x, y).Regime = 0 Else data.MapObj(0).HexObj(x, y).Regime = 1
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
                data.MapObj(0).HexObj(x, y).SeeNow(1) = 1
            Next
        Next
        ' Round, turn and InTurn put Blue in play directly, without a turn start.
        data.Round = 1
        data.Turn = 0
        data.InTurn = True
        For t As Integer = 0 To 1
            ' Sized after the types and the round exist: SFTypeCounter by Round + 1, here 0 to 1
            ' by 0 to 2.
            ReDim data.RegimeObj(t).SKills(data.SFTypeCounter, data.Round + 1)
            ReDim data.RegimeObj(t).SLoss(data.SFTypeCounter, data.Round + 1)
        Next
        ' 5,5 and 12,5 lie seven hexes apart on row 5, with the enemy just over Red's side of the
        ' x < 12 border.
        hq = AddUnit(data, 5, 5, 0, 0, 20)
        data.UnitObj(hq).Name = "1st Army"
        data.UnitObj(hq).IsHQ = True
        data.AddHistoricalUnit()
        data.HistoricalUnitObj(0).CommanderName = "General Blue"
        ' Historical 0 ties the HQ to the historical unit just added, the officer the header
        ' names.
        data.UnitObj(hq).Historical = 0
        enemy = AddUnit(data, 12, 5, 1, 1, 5)
        data.UnitObj(enemy).Name = "Red Guard"
        ' As loading a game does: one move matrix per map.
        ReDim game.EditObj.TempValue(data.MapCounter)
        ReDim game.EditObj.TempValue2(data.MapCounter)
        For l As Integer = 0 To data.MapCounter
            game.EditObj.TempValue(l) = New MapMatrix2(data.MapObj(l).MapWidth, data.MapObj(l).MapHeight)
            game.EditObj.TempValue2(l) = New MapMatrix2(data.MapObj(l).MapWidth, data.MapObj(l).MapHeight)
        Next
        game.EditObj.SoundOn = False
        game.EditObj.SetViewMode = 0
        game.EditObj.SetViewMode2 = 0
        ' Nothing is selected and no order is under way at the start; tests that need a selection
        ' set it themselves.
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.UnitSelected = -1
        game.EditObj.OrderType = 0
        game.HandyFunctionsObj.SetInitialXY(0)
        Return game
    End Function

    ''' <summary>
    ''' Each unit gets one subformation of the given type and quantity, with readiness and morale at
    ''' 100 and 25 AP: two hexes at 10 AP each leave 5, as the move test asserts.
    ''' </summary>
    Private Shared Function AddUnit(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal regime As Integer, ByVal sftype As Integer, ByVal qty As Integer) As Integer
        Dim unr As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(unr).Regime = regime
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = sftype
        data.SFObj(sf).Qty = qty
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Mor = 100
        data.SFObj(sf).Ap = 25
        Return unr
    End Function

    ' A click on tab header n of the strip above the bottom panel (slot n at x 100 * (n - 1)).
    Private Shared Function ClickTab(ByVal screen As ScreenClass, ByVal game As GameClass, ByVal n As Integer) As ScreenReturnClass
        Dim bottom As Integer = FindWindow(Of PlayExtraWindowClass2)(screen)
        ' Slots are 100 pixels wide from x 0, and the click goes 40 into slot n and 12 above the
        ' bottom panel: tab 1 at 40, tab 8 at 740.
        Return screen.HandleMouseClick(100 * (n - 1) + 40, screen.WindowY(bottom) - 12, 1)
    End Function

    Private Shared Function ColoursIn(ByVal bmp As Bitmap, ByVal r As Rectangle) As Integer
        Dim seen As New HashSet(Of Integer)
        ' Every third pixel each way is read and the distinct ARGB values are counted, so a 9 by 9
        ' area gives 9 samples; more than one colour means something besides a flat fill was
        ' drawn.
        For x As Integer = r.X To r.Right - 1 Step 3
            For y As Integer = r.Y To r.Bottom - 1 Step 3
                seen.Add(bmp.GetPixel(x, y).ToArgb())
            Next
        Next
        Return seen.Count
    End Function

    <Fact>
    Public Sub SecondPlayScreenPaintsItsWindowsForAGame()
        Dim hq, enemy As Integer
        Dim game As GameClass = SmallGame(hq, enemy)
        game.SelectX = 5
        game.SelectY = 5
        game.EditObj.UnitSelected = hq
        Dim screen As New PlayScreenClass2(game, game.FormRef)

        Dim bmp As Bitmap = screen.Paint()

        ' WindowCounter is the highest index, so 3 means four windows, the four types checked
        ' below.
        Assert.Equal(3, screen.WindowCounter)
        For Each t As Type In New Type() {GetType(MapWindowClass2), GetType(PlayExtraWindowClass2), GetType(InfoWindowClass), GetType(ResourceWindowClass)}
            Dim found As Integer = -1
            For i As Integer = 0 To screen.WindowCounter
                ' A later window of the same type replaces an earlier match, and found stays -1
                ' when there is none.
                If screen.WindowList(i).GetType() Is t Then found = i
            Next
            Assert.True(found > -1, t.Name)
            ' Each window's own rectangle must hold more than one colour, which shows it was
            ' painted.
            Assert.True(ColoursIn(bmp, New Rectangle(screen.WindowX(found), screen.WindowY(found), screen.WindowW(found), screen.WindowH(found))) > 1, t.Name)
        Next
        ' The map spans the width; the tab strip lies between the info bar and the bottom panel.
        Dim map As Integer = FindWindow(Of MapWindowClass2)(screen)
        Assert.Equal(game.ScreenWidth, screen.WindowW(map))
        Dim bottom As Integer = FindWindow(Of PlayExtraWindowClass2)(screen)
        ' The 24 rows just above the bottom panel, 800 wide, must hold more than two colours for
        ' the strip's headers to count as drawn.
        Assert.True(ColoursIn(bmp, New Rectangle(0, screen.WindowY(bottom) - 24, 800, 24)) > 2)
    End Sub

    <Fact>
    Public Sub UnitSelectedOnTheMapShowsInTheBottomPanelWhoseTabsSwitch()
        Dim hq, enemy As Integer
        Dim game As GameClass = SmallGame(hq, enemy)
        Dim screen As New PlayScreenClass2(game, game.FormRef)
        screen.Paint()
        Dim p As Point = HexPixel(Of MapWindowClass2)(screen, 5, 5)

        ' No unit is selected before this click, which selects the HQ on its hex.
        Dim ret As ScreenReturnClass = screen.HandleMouseClick(p.X, p.Y, 1)

        Assert.True(ret.flag)
        Assert.Equal(hq, game.EditObj.UnitSelected)
        Dim panel As WindowClass = screen.WindowList(FindWindow(Of PlayExtraWindowClass2)(screen))
        Assert.Contains("SELECTED UNIT", panel.MouseTitle)
        ' An HQ opens once on its officer view.
        Assert.Equal(3, game.EditObj.SetViewMode)
        Assert.Contains("STAFF : TROOPS RATIO", panel.MouseTitle)

        ' Tab n sets SetViewMode to n - 1: tab 1 gives 0, the troops view.
        ClickTab(screen, game, 1)
        Assert.Equal(0, game.EditObj.SetViewMode)
        Assert.Contains("TROOPS", panel.MouseTitle)
        Assert.DoesNotContain("STAFF : TROOPS RATIO", panel.MouseTitle)

        ClickTab(screen, game, 2)
        Assert.Equal(1, game.EditObj.SetViewMode)
        ' Tab 2's view is checked by the value 101 among the panel's click data.
        Assert.Contains(101, panel.MouseData)

        ' The combat view shows while an attack order is given on a target.
        game.EditObj.OrderType = 2
        game.EditObj.TargetX = 12
        game.EditObj.TargetY = 5
        game.EditObj.TempUnitList = New UnitList
        game.EditObj.TempUnitList.add(hq, -1)
        ClickTab(screen, game, 3)
        Assert.Equal(2, game.EditObj.SetViewMode)
        Assert.Contains("ATTACKING UNIT", panel.MouseTitle)
        Assert.Contains("TARGET UNIT", panel.MouseTitle)

        ' Tab 4 gives view mode 3 again.
        ClickTab(screen, game, 4)
        Assert.Equal(3, game.EditObj.SetViewMode)
        Assert.Contains("STAFF : TROOPS RATIO", panel.MouseTitle)
        ' A final paint of the last view must not throw.
        screen.Paint()
    End Sub

    <Fact>
    Public Sub TheReplacementBoxOfAnOwnUnitStepsItsReplacementPercentage()
        Dim hq, enemy As Integer
        Dim game As GameClass = SmallGame(hq, enemy)
        game.Data.RuleVar(337) = 1
        Dim screen As New PlayScreenClass2(game, game.FormRef)
        screen.Paint()
        Dim p As Point = HexPixel(Of MapWindowClass2)(screen, 5, 5)
        ' The HQ is selected first, so the panel holds its replacement box.
        screen.HandleMouseClick(p.X, p.Y, 1)
        Dim nr As Integer = FindWindow(Of PlayExtraWindowClass2)(screen)
        Dim panel As WindowClass = screen.WindowList(nr)
        ' Array.IndexOf matches the whole title, and the click lands at the centre of that
        ' rectangle, offset by the panel's window position.
        Dim r As Rectangle = panel.MouseRect(Array.IndexOf(panel.MouseTitle, "REPLACEMENT PERCENTAGE"))

        Assert.True(screen.HandleMouseClick(screen.WindowX(nr) + r.X + r.Width \ 2, screen.WindowY(nr) + r.Y + r.Height \ 2, 1).flag)

        ' One click leaves the HQ's replacement percentage at 75.
        Assert.Equal(75, game.Data.UnitObj(hq).SOReplacementPercent)
    End Sub

    <Fact>
    Public Sub AMoveOnTheMapMovesTheUnit()
        Dim hq, enemy As Integer
        Dim game As GameClass = SmallGame(hq, enemy)
        Dim screen As New PlayScreenClass2(game, game.FormRef)
        screen.Paint()
        screen.HandleMouseClick(HexPixel(Of MapWindowClass2)(screen, 5, 5).X, HexPixel(Of MapWindowClass2)(screen, 5, 5).Y, 1)
        ' The move order as the order bar gives it: the reachable hexes in EditObj.TempValue.
        game.EditObj.OrderUnit = hq
        ' The prediction for the HQ from 5,5 on map 0 fills TempValue(0) with each hex's AP cost:
        ' 7,5 is two hexes east at 10 each, so 20.
        game.HandyFunctionsObj.MakeMovePrediction(hq, 5, 5, 0, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
        ' OrderType 1 is set after the prediction, so the next map click is taken as the move's
        ' destination.
        game.EditObj.OrderType = 1
        Assert.Equal(20, game.EditObj.TempValue(0).Value(7, 5))
        Dim p As Point = HexPixel(Of MapWindowClass2)(screen, 7, 5)

        Dim ret As ScreenReturnClass = screen.HandleMouseClick(p.X, p.Y, 1)

        Assert.True(ret.flag)
        Assert.Equal(7, game.Data.UnitObj(hq).X)
        Assert.Equal(5, game.Data.UnitObj(hq).Y)
        ' Its one subformation paid 20 of its 25 AP, leaving 5.
        Assert.Equal(5, game.Data.SFObj(game.Data.UnitObj(hq).SFList(0)).Ap)
        ' The move ends the order but keeps the HQ selected.
        Assert.Equal(0, game.EditObj.OrderType)
        Assert.Equal(hq, game.EditObj.UnitSelected)
        ' The hex's unit list follows the move, as well as the unit's own X and Y.
        Assert.Contains(hq, game.Data.MapObj(0).HexObj(7, 5).UnitList)
        screen.Paint()
    End Sub

    <Fact>
    Public Sub AnAttackOpensTheCombatPopUpAndItsResultClosesBack()
        Dim hq, enemy As Integer
        Dim game As GameClass = SmallGame(hq, enemy)
        ' The attacker stands next to the target.
        game.Data.MapObj(0).HexObj(5, 5).RemoveUnitFromList(hq)
        ' The move is done by hand on both sides: out of the old hex's list, a new X, and into
        ' 11,5's list, with Y staying 5.
        game.Data.UnitObj(hq).X = 11
        game.Data.MapObj(0).HexObj(11, 5).AddUnitToList(hq)
        Dim screen As New PlayScreenClass2(game, game.FormRef)
        ' StoredScreeny holds the play screen as the screen under the pop-up.
        game.FormRef.StoredScreeny = screen
        screen.Paint()
        ' An attack order on 12,5 whose battle animation has run out: the map's next tick fights.
        game.EditObj.OrderType = 2
        game.EditObj.TargetX = 12
        game.EditObj.TargetY = 5
        game.EditObj.TargetMap = 0
        game.EditObj.TempUnitList = New UnitList
        game.EditObj.TempUnitList.add(hq, -1)
        game.EditObj.BattleTimerActive = True
        game.EditObj.BattleAnimNr = 32
        game.EditObj.BattleTimer = Date.Now.AddSeconds(-1)

        Dim ret As ScreenReturnClass = screen.HandleTimer()

        Assert.True(ret.OpenPopUp)
        Assert.Equal(10, ret.NewScreen)
        Assert.Equal(7, game.EditObj.PopupValue)
        ' What Form1 does: pop-up 10 over the stored play screen shows the combat.
        Dim popup As New MessagePopUpScreenClass(game, game.FormRef)
        Assert.IsType(Of CombatResultWindowClass2)(popup.WindowList(0))
        popup.Paint()
        ' Space fights the battle to its end; OK then closes the pop-up.
        popup.HandleKeyup(Keys.Space)
        Assert.True(game.TempCombat.BattleEnded > 0)
        popup.Paint()
        ' The OK click goes to 570, 738 inside the pop-up window.
        ret = popup.HandleMouseClick(popup.WindowX(0) + 570, popup.WindowY(0) + 768 - 30, 1)
        Assert.True(ret.ClosePopUp)

        ' The pop-up is disposed and the stored screen cleared before MyDelegate runs; FlagAll
        ' then marks every window for the repaint.
        popup.Dispose()
        game.FormRef.StoredScreeny = Nothing
        game.EditObj.MyDelegate.Invoke()
        screen.FlagAll()
        screen.Paint()
        Assert.Equal(0, game.EditObj.OrderType)
        Assert.True(FindWindow(Of MapWindowClass2)(screen) > -1)
        ' The weak defender lost the hex to the HQ.
        Assert.Equal(0, game.Data.MapObj(0).HexObj(12, 5).Regime)
    End Sub

    <Fact>
    Public Sub PreferencesTabTogglesAndSavesAPreferenceAndCloses()
        Dim hq, enemy As Integer
        Dim game As GameClass = SmallGame(hq, enemy)
        Dim screen As New PlayScreenClass2(game, game.FormRef)
        screen.Paint()
        Dim before As Boolean = game.EditObj.CombatNumbers

        ' Tab 8 adds the preferences tab as the last window and sets SetViewMode2 to 8.
        ClickTab(screen, game, 8)

        Dim tabnr As Integer = FindWindow(Of TabPrefsWindowClass2)(screen)
        Assert.True(tabnr > -1)
        Assert.Equal(8, game.EditObj.SetViewMode2)
        Assert.Equal(screen.WindowCounter, tabnr)
        screen.Paint()

        ' COMBAT NUMBERS is the radio button at 40, 220 (35 by 35) in the tab.
        Dim ret As ScreenReturnClass = screen.HandleMouseClick(screen.WindowX(tabnr) + 57, screen.WindowY(tabnr) + 237, 1)
        ' The click at 40 + 17 and 220 + 17 hits the middle of the 35-pixel button, 35 \ 2 being
        ' 17.
        Assert.True(ret.flag)
        Assert.Equal(Not before, game.EditObj.CombatNumbers)
        ' Reading editobj.txt again into a new EditClass shows that the change was saved, not only
        ' set.
        Assert.Equal(Not before, New EditClass(game.AppPath & "editobj.txt").CombatNumbers)

        ' The tab's close area (click code 999) gives (1, 9), (7, 12) and (4, 67): the tab goes,
        ' the map and the resource bar are drawn again.
        screen.Paint()
        Dim tabw As WindowClass = screen.WindowList(tabnr)
        ' The close area is found by its click code in MouseData and clicked at its centre.
        Dim r As Rectangle = tabw.MouseRect(Array.IndexOf(tabw.MouseData, 999))
        ret = screen.HandleMouseClick(screen.WindowX(tabnr) + r.X + r.Width \ 2, screen.WindowY(tabnr) + r.Y + r.Height \ 2, 1)

        Assert.True(ret.flag)
        Assert.Equal(-1, FindWindow(Of TabPrefsWindowClass2)(screen))
        Assert.Equal(0, game.EditObj.SetViewMode2)
        Assert.True(screen.WindowFlag(FindWindow(Of MapWindowClass2)(screen)))
        Assert.True(screen.WindowFlag(FindWindow(Of ResourceWindowClass)(screen)))
        Assert.False(screen.WindowFlag(FindWindow(Of PlayExtraWindowClass2)(screen)))
        ' The setting and the file are put back, so later runs start from the value this test
        ' found.
        game.EditObj.CombatNumbers = before
        game.EditObj.Save(game.AppPath & "editobj.txt")
    End Sub

    <Fact>
    Public Sub MiniMapTabSwapsTheMapForTheBigMiniMapWhoseClickCentresTheMap()
        Dim hq, enemy As Integer
        Dim game As GameClass = SmallGame(hq, enemy)
        Dim screen As New PlayScreenClass2(game, game.FormRef)
        screen.Paint()

        ' Tab 7 removes the map window and puts the big minimap at y 35 in its place.
        ClickTab(screen, game, 7)

        Assert.Equal(-1, FindWindow(Of MapWindowClass2)(screen))
        Dim mini As Integer = FindWindow(Of BigMiniMapWindowClass)(screen)
        Assert.True(mini > -1)
        Assert.Equal(35, screen.WindowY(mini))
        screen.Paint()
        ' A click on the far lower right of the minimap centres the map there.
        Dim ret As ScreenReturnClass = screen.HandleMouseClick(screen.WindowX(mini) + screen.WindowW(mini) - 5, screen.WindowY(mini) + screen.WindowH(mini) - 5, 1)
        ' The click was 5 pixels in from the minimap's lower right corner, so both corner
        ' coordinates of the map end above 0.
        Assert.True(ret.flag)
        Assert.True(game.CornerX > 0)
        Assert.True(game.CornerY > 0)

        ' A second click on tab 7 swaps back to the map.
        ClickTab(screen, game, 7)
        Assert.Equal(-1, FindWindow(Of BigMiniMapWindowClass)(screen))
        Assert.True(FindWindow(Of MapWindowClass2)(screen) > -1)
        screen.Paint()
    End Sub

End Class
