' Tests of the order panels of the play screen and of the research and design windows:
' each job through its window as the program uses it, by clicking its list rows and buttons.
Public Class OrderPanelTests

    ' Clicks the middle of the window's part whose tooltip is descript.
    Private Shared Function ClickButton(ByVal w As WindowClass, ByVal descript As String) As WindowReturnClass
        For i As Integer = 0 To w.SubPartCounter
            If w.SubPartList(i).Descript = descript Then
                ' Matches the tooltip exactly and clicks the centre of that part. The coordinates
                ' are local to the window because the window's own HandleMouseClick is called, not
                ' the screen's.
                Return w.HandleMouseClick(w.SubPartX(i) + w.SubPartW(i) \ 2, w.SubPartY(i) + w.SubPartH(i) \ 2, 1)
            End If
        Next
        ' A tooltip that does not match fails the test. This also catches a button the panel chose
        ' not to offer.
        Throw New Exception("no part " & descript)
    End Function

    ' Clicks row 'row' (from 0) of the nr-th list (from 0) of the window.
    Private Shared Function ClickRow(ByVal w As WindowClass, ByVal nr As Integer, ByVal row As Integer) As WindowReturnClass
        For i As Integer = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is ATListSubPartClass Then
                ' nr counts only list parts, in the order they appear in SubPartList. The y of a
                ' row is 16 pixels per row after one 16-pixel band, plus 8 to reach the middle of
                ' the row. For example, row 0 is at SubPartY + 24 and row 1 at SubPartY + 40.
                If nr = 0 Then Return w.HandleMouseClick(w.SubPartX(i) + 20, w.SubPartY(i) + 16 * (row + 1) + 8, 1)
                nr -= 1
            End If
        Next
        Throw New Exception("no list")
    End Function

    ' A game of two regimes at peace on the test map, regime 0 on turn in round 1.
    Private Shared Function SmallGame() As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As DataClass = game.Data
        ' The new game holds regime 0; a second one is added.
        data.AddRegime()
        data.RegimeObj(0).Name = "North"
        data.RegimeObj(1).Name = "South"
        ' A relation of 1 both ways is peace. The diplomacy test expects war to set both sides to
        ' 0.
        data.RegimeObj(0).RegimeRel(1) = 1
        data.RegimeObj(1).RegimeRel(0) = 1
        data.Round = 1
        data.Turn = 0
        ' The new data's rules call event 1 after each order; this game has no events.
        data.RuleVar(843) = 0
        Return game
    End Function

    <Fact>
    Public Sub WarIsDeclaredAndPeaceMadeInTheDiplomacyPanel()
        Dim game As GameClass = SmallGame()
        Dim w As New DipWindowClass(game, New Bitmap(1024, 768), 0, 568)
        ' Row 0 of the first list selects the other regime, South. The war and peace buttons are
        ' named after it.
        ClickRow(w, 0, 0)
        ClickButton(w, "Declare war on South")
        ' Both sides' relations change, not only the one held by the regime on turn.
        Assert.Equal(0, game.Data.RegimeObj(0).RegimeRel(1))
        Assert.Equal(0, game.Data.RegimeObj(1).RegimeRel(0))
        ClickButton(w, "Make peace with South")
        Assert.Equal(1, game.Data.RegimeObj(0).RegimeRel(1))
        Assert.Equal(1, game.Data.RegimeObj(1).RegimeRel(0))
    End Sub

    <Fact>
    Public Sub APreferenceToggledInThePanelIsSaved()
        Dim game As GameClass = SmallGame()
        Dim w As New PrefsWindowClass(game, New Bitmap(1024, 768), 0, 568)
        Dim before As Boolean = game.EditObj.AutoSave
        ClickButton(w, "Save the game automatically")
        ' The value is read back from editobj.txt in AppPath, so the click must write the setting
        ' to disk, not only change EditObj.
        Assert.Equal(Not before, New EditClass(game.AppPath & "editobj.txt").AutoSave)
        ' The second toggle brings the saved file back to the value it had before the test.
        ClickButton(w, "Save the game automatically")
        Assert.Equal(before, New EditClass(game.AppPath & "editobj.txt").AutoSave)
    End Sub

    <Fact>
    Public Sub AResearchFieldIsBoughtInTheResearchWindow()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        data.AddResearch()
        data.ResearchObj(0).Name = "Tanks"
        ' The field costs 30 and the regime holds 50, so buying it must leave 50 - 30 = 20.
        data.ResearchObj(0).PointCost(0) = 30
        data.RegimeObj(0).ResPts = 50
        Dim w As New OldResearchWindowClass(game)
        ClickRow(w, 0, 0)
        ClickButton(w, "Buy Tanks")
        Assert.True(data.RegimeObj(0).ResField(0))
        Assert.Equal(20, data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub ANewUnitIsRaisedInTheNewUnitPanel()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        ' The hex must belong to regime 0, and the panel works on the hex given by SelectX and
        ' SelectY.
        data.MapObj(0).HexObj(5, 6).Regime = 0
        data.RegimeObj(0).ResPts = 10
        game.SelectX = 5
        game.SelectY = 6
        Dim w As New NewUnitWindowClass(game, New Bitmap(1024, 768), 0, 568)
        ClickButton(w, "Raise a new unit at the selected hex")
        ' UnitCounter 0 means exactly one unit, at index 0. It heads the hex's unit list, and its
        ' cost of RuleVar(46) is taken from the 10 points.
        Assert.Equal(0, data.UnitCounter)
        Assert.Equal(0, data.UnitObj(0).Regime)
        Assert.Equal(0, data.MapObj(0).HexObj(5, 6).UnitList(0))
        Assert.Equal(10 - data.RuleVar(46), data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub BuildingOnAHexBuildsItAndSpendsItsCost()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        data.AddLocType()
        data.LocTypeObj(0).Name = "Depot"
        data.LocTypeObj(0).Buildable = True
        data.LocTypeObj(0).PPCost = 4
        data.LocTypeObj(0).UpgradeNr = -1
        data.LocTypeObj(0).PeopleGroup(0) = True
        ' Allows the Depot on the build ground of the landscape at 7,7, whatever that landscape
        ' is, so the test does not depend on the map's terrain.
        data.LocTypeObj(0).BuildgroundType(data.LandscapeTypeObj(data.MapObj(0).HexObj(7, 7).LandscapeType).BuildGround) = True
        data.MapObj(0).HexObj(7, 7).Regime = 0
        data.RegimeObj(0).ResPts = 10
        game.SelectX = 7
        game.SelectY = 7
        Dim w As New BuildWindowClass(game, New Bitmap(1024, 768), 0, 568)
        ClickRow(w, 0, 0)
        ClickButton(w, "Build a Depot on the selected hex")
        Dim loc As Integer = data.MapObj(0).HexObj(7, 7).Location
        Assert.True(loc > -1)
        Assert.Equal(0, data.LocObj(loc).Type)
        ' The Depot's PPCost of 4 is taken from 10 points, leaving 6.
        Assert.Equal(6, data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub SettingProductionAtALocationChangesWhatTheNextRoundProduces()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        ' A factory without HQ on a hex of regime 0 that may make item 0, political points.
        data.AddLocType()
        data.LocTypeObj(0).Name = "Factory"
        data.LocTypeObj(0).NoHQ = True
        data.LocTypeObj(0).PeopleGroup(0) = True
        data.LocTypeObj(0).ItemGroup(0) = True
        data.PeopleObj(0).ProdMod(0) = 100
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Political points"
        data.ItemTypeObj(0).PeopleGroup(0) = True
        data.ItemTypeObj(0).ProdWeight = 10
        data.ItemTypeObj(0).IsResPt = True
        data.AddLoc(4, 4, 0)
        data.MapObj(0).HexObj(4, 4).Location = 0
        data.MapObj(0).HexObj(4, 4).Regime = 0
        ' The per-round statistics as the round start sizes them.
        game.HandyFunctionsObj.RedimStats()
        game.SelectX = 4
        game.SelectY = 4
        Dim w As New ProdWindowClass(game, New Bitmap(1024, 768), 0, 568, -1, -1, -1)
        ' The prediction is 0 until the panel sets production.
        Assert.Equal(0, data.LocObj(0).TempProdPredict(0))
        ClickRow(w, 0, 0)
        ClickRow(w, 1, 0)
        ClickButton(w, "Put Political points on line 1")
        Assert.Equal(0, data.LocObj(0).Production(0))
        Assert.Equal(100, data.LocObj(0).ProdPercent(0))
        Dim predicted As Integer = data.LocObj(0).TempProdPredict(0)
        ' Item 0 is a political points item (IsResPt) with ProdWeight 10 and ProdMod 100, so the
        ' prediction must be above zero.
        Assert.True(predicted > 0)
        ' The next round's production makes what the panel predicted.
        Dim before As Integer = data.RegimeObj(0).ResPts
        game.ProcessingObj.LocationProduction()
        ' The real production step must add exactly the predicted amount to ResPts, so the panel's
        ' forecast and the production agree.
        Assert.Equal(before + predicted, data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub ARoadThatCostsNoEngineerPointsIsBuiltByAUnitWithoutAny()
        Dim game As GameClass = SmallGame()
        ' Each move array gets one entry, for map 0, before any order needs it.
        ReDim game.EditObj.TempValue(0) : ReDim game.EditObj.TempValue2(0) : ReDim game.EditObj.TempValueSpecial(0) : ReDim game.EditObj.TempCameFrom(0)
        Dim data As DataClass = game.Data
        ' The troop type is added with Round 0, so no per-round statistics are grown, and then the
        ' round is set back to 1.
        data.Round = 0
        data.AddSFType()
        data.Round = 1
        For x As Integer = 0 To 25
            For y As Integer = 0 To 25
                data.MapObj(0).HexObj(x, y).Regime = 0
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        For i As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(i).CanBuildRoad = True
            For mt As Integer = 0 To 19
                data.LandscapeTypeObj(i).MoveCost(mt) = 10
                ' Road type 0 overrules the cost of every move type, 0 to 19, with 5.
                data.RoadTypeObj(0).MoveCostOverrule(mt) = 5
            Next
        Next
        ' The road type built is RuleVar(32), and the test later expects that same type on the
        ' hex. Its EP cost is set to 0.
        data.RoadTypeObj(data.RuleVar(32)).EPCost = 0
        data.RuleVar(822) = -1
        ' Its troops have no engineer points, and the road costs none.
        Dim u As Integer = AddUnitWithTroops(game, 7, 7, 0, 1)
        TestGame.StartFirstTurn(game)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 7, 7)
        ClickTip(screen, "Build panel.")
        ClickTip(screen, "Build a road or bridge on side 1 of the selected hex")
        ' The button speaks of side 1, and the road is read from RoadType(0).
        Assert.Equal(CInt(data.RuleVar(32)), data.MapObj(0).HexObj(7, 7).RoadType(0))
        Assert.Equal(0, data.SFObj(data.UnitObj(u).SFList(0)).EP)
    End Sub

    ' A unit of regime 0 at x, y with qty troops of type sftype.
    Private Shared Function AddUnitWithTroops(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal sftype As Integer, ByVal qty As Integer) As Integer
        Dim data As DataClass = game.Data
        Dim u As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(u).Regime = 0
        ' Units are named after their index, so the transfer test's button reads "Unit 1" for the
        ' second unit added.
        data.UnitObj(u).Name = "Unit " & u
        ' With qty 0 the unit is made with no troop entry. The transfer test uses such a unit as
        ' the receiver.
        If qty > 0 Then
            Dim sf As Integer = data.AddSF(u)
            data.SFObj(sf).Type = sftype
            data.SFObj(sf).Qty = qty
            data.SFObj(sf).Ap = 100
        End If
        Return u
    End Function

    <Fact>
    Public Sub ATransferMovesTroopsBetweenTwoUnits()
        Dim game As GameClass = SmallGame()
        ReDim game.EditObj.TempValue(0) : ReDim game.EditObj.TempValue2(0) : ReDim game.EditObj.TempValueSpecial(0) : ReDim game.EditObj.TempCameFrom(0)
        Dim data As DataClass = game.Data
        ' Types are added before the game starts (AddSFType in a started game also grows the
        ' per-round statistics).
        data.Round = 0
        data.AddSFType()
        data.Round = 1
        data.SFTypeObj(0).Name = "Infantry"
        Dim giver As Integer = AddUnitWithTroops(game, 3, 3, 0, 5)
        Dim taker As Integer = AddUnitWithTroops(game, 3, 3, 0, 0)
        data.UnitObj(taker).IsHQ = True
        game.EditObj.UnitSelected = giver
        ' The panel is built with the giver selected. Switching the selection to the taker and
        ' calling DoRefresh copies what a click on the map does.
        Dim w As New TransferWindowClass(game, New Bitmap(1024, 768), 0, 568)
        ' The receiving unit is chosen on the map; the map asks the panel to refresh.
        game.EditObj.UnitSelected = taker
        w.DoRefresh()
        ClickRow(w, 0, 0)
        ClickButton(w, "Transfer all Infantry to Unit 1")
        ' SFCount -1 means the giver has no troop entry left. SFCount 0 for the taker means it now
        ' holds one entry, with all 5 infantry.
        Assert.Equal(-1, data.UnitObj(giver).SFCount)
        Assert.Equal(0, data.UnitObj(taker).SFCount)
        Assert.Equal(5, data.SFObj(data.UnitObj(taker).SFList(0)).Qty)
    End Sub

    <Fact>
    Public Sub AStrategicTransferMovesAUnit()
        Dim game As GameClass = SmallGame()
        ReDim game.EditObj.TempValue(0) : ReDim game.EditObj.TempValue2(0) : ReDim game.EditObj.TempValueSpecial(0) : ReDim game.EditObj.TempCameFrom(0)
        Dim data As DataClass = game.Data
        data.Round = 0
        data.AddSFType()
        data.Round = 1
        For x As Integer = 0 To 25
            For y As Integer = 0 To 25
                data.MapObj(0).HexObj(x, y).Regime = 0
            Next
        Next
        Dim hq As Integer = AddUnitWithTroops(game, 2, 2, 0, 0)
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).LandCap = 100000
        Dim mover As Integer = AddUnitWithTroops(game, 3, 3, 0, 2)
        ' The mover is under the HQ, whose land capacity pays for the transfer to the target
        ' 10,12.
        data.UnitObj(mover).HQ = hq
        game.EditObj.UnitSelected = mover
        Dim w As New StrategicWindowClass(game, New Bitmap(1024, 768), 0, 568)
        ' The target hex is clicked on the map, which asks the panel to refresh.
        game.EditObj.TargetX = 10
        game.EditObj.TargetY = 12
        w.DoRefresh()
        ClickButton(w, "Transfer the unit to the target by land")
        Assert.Equal(10, data.UnitObj(mover).X)
        Assert.Equal(12, data.UnitObj(mover).Y)
        Assert.Contains(mover, data.MapObj(0).HexObj(10, 12).UnitList)
        ' Only the fall in capacity is checked, not its exact size.
        Assert.True(data.UnitObj(hq).LandCap < 100000)
    End Sub

    <Fact>
    Public Sub AnOfficerIsRecruitedAndAssigned()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        ' The regime's officer list: one row of weight 1, an officer of PP 2 and staff 50.
        data.AddStringList()
        Dim sl As StringListClass = data.StringListObj(0)
        ' The officer list gets 17 columns, 0 to 16. Row 0 sets column 0 (weight 1), column 2 (PP
        ' 2) and column 3 (staff 50).
        For c As Integer = 0 To 16
            sl.AddCol(sl.Width, "")
        Next
        sl.AddRow(sl.Length)
        sl.Data(0, 0) = "1"
        sl.Data(0, 2) = "2"
        sl.Data(0, 3) = "50"
        data.RegimeObj(0).OfficerPool = sl.ID
        data.RegimeObj(0).ResPts = 20
        Dim u As Integer = data.AddUnit(6, 6, 0)
        data.UnitObj(u).Regime = 0
        data.UnitObj(u).Name = "1st Corps"
        game.EditObj.UnitSelected = u
        Dim w As New OfficerPoolWindowClass(game, New Bitmap(1024, 768), 0, 568)
        ' The price in the tooltip is RuleVar(345), and the same amount is expected to leave
        ' ResPts.
        ClickButton(w, "Recruit an officer for " & data.RuleVar(345) & " political points")
        ' HistoricalUnitCounter 0 means one officer was made. It waits in the pool with the staff
        ' size from column 3.
        Assert.Equal(0, data.HistoricalUnitCounter)
        Assert.True(data.HistoricalUnitObj(0).Pool)
        Assert.Equal(50, data.HistoricalUnitObj(0).StaffSize)
        Assert.Equal(20 - data.RuleVar(345), data.RegimeObj(0).ResPts)
        ClickRow(w, 0, 0)
        ClickButton(w, "Put the chosen officer on 1st Corps")
        ' Assigning the officer sets the unit's Historical to index 0 and takes the officer out of
        ' the pool.
        Assert.Equal(0, data.UnitObj(u).Historical)
        Assert.False(data.HistoricalUnitObj(0).Pool)
    End Sub

    <Fact>
    Public Sub AUnitIsUpgraded()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        ' Rifles upgrade to machine guns, which an item of the regime's people can make.
        data.Round = 0
        data.AddSFType()
        data.AddSFType()
        data.Round = 1
        data.SFTypeObj(0).Name = "Rifles"
        data.SFTypeObj(0).UpgradeToo = 1
        data.SFTypeObj(0).UpgradeCost = 100
        data.SFTypeObj(1).Name = "Machine guns"
        data.SFTypeObj(1).PeopleGroup(0) = True
        data.AddItemType()
        ' An item that makes type 1 with the regime's people group, so machine guns count as
        ' something this regime can build.
        data.ItemTypeObj(0).IsSFType = 1
        data.ItemTypeObj(0).PeopleGroup(0) = True
        ' An HQ with supply and four rifles.
        Dim u As Integer = AddUnitWithTroops(game, 8, 8, 0, 4)
        data.UnitObj(u).IsHQ = True
        data.UnitObj(u).Supply = 1000
        game.EditObj.UnitSelected = u
        Dim w As New ChangeModelWindowClass(game, New Bitmap(1024, 768), 0, 568)
        ClickRow(w, 0, 0)
        ClickButton(w, "Upgrade 1 Rifles")
        Dim qty(1) As Integer
        For i As Integer = 0 To data.UnitObj(u).SFCount
            ' Troop counts are summed by type, because the upgraded machine guns may sit in a
            ' separate entry from the rifles.
            qty(data.SFObj(data.UnitObj(u).SFList(i)).Type) += data.SFObj(data.UnitObj(u).SFList(i)).Qty
        Next
        ' Upgrading 1 of the 4 rifles leaves 3 rifles and 1 machine gun.
        Assert.Equal(3, qty(0))
        Assert.Equal(1, qty(1))
        ' The upgrade cost of 100 is divided by RuleVar(77) with integer division and taken from
        ' the HQ's 1000 supply.
        Assert.Equal(1000 - 100 \ data.RuleVar(77), data.UnitObj(u).Supply)
    End Sub

    <Fact>
    Public Sub ANewTroopModelIsMade()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        ' A base type anyone may design from, its model names in a string list.
        data.Round = 0
        data.AddSFType()
        data.Round = 1
        ' The per-round statistics as the round start sizes them.
        game.HandyFunctionsObj.RedimStats()
        data.AddStringList()
        Dim names As StringListClass = data.StringListObj(0)
        names.AddCol(names.Width, "")
        names.AddCol(names.Width, "")
        names.AddRow(names.Length)
        names.Data(0, 0) = "1"
        ' Column 1 of row 0 holds the name the new model is expected to take.
        names.Data(0, 1) = "Panther"
        data.SFTypeObj(0).Name = "Tank"
        data.SFTypeObj(0).ModelIsBase = True
        data.SFTypeObj(0).ModelCost = 30
        data.SFTypeObj(0).ModelNameList = names.ID
        data.RegimeObj(0).ResPts = 50
        Dim w As New SFDesignWindowClass(game, New Bitmap(1024, 768), 0, 568, -1, -1)
        ClickRow(w, 0, 0)
        ClickButton(w, "Design a new model of Tank for 30")
        ' SFTypeCounter 1 means a second type was added at index 1. It belongs to regime 0, is
        ' based on type 0, and its cost of 30 is taken from 50, leaving 20.
        Assert.Equal(1, data.SFTypeCounter)
        Assert.Equal("Panther", data.SFTypeObj(1).Name)
        Assert.Equal(0, data.SFTypeObj(1).ModelRegime)
        Assert.Equal(0, data.SFTypeObj(1).ModelBaseModel)
        Assert.Equal(20, data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub AirSupplyDroppedOnAnHQCoversItsOutgoingNeed()
        ' An HQ that lacks 100 of the supply it passes on, on the hex where 100 are dropped.
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        ' The turn is started before the two units are added.
        TestGame.StartFirstTurn(game)
        Dim giver As Integer = data.AddUnit(2, 2, 0)
        data.UnitObj(giver).Supply = 500
        Dim hq As Integer = data.AddUnit(5, 5, 0)
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).SupplyReq = 100
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 2, 2)
        ClickTip(screen, "Air supply panel.")
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Drop 100 supply at the selected hex")
        Assert.Equal(100, data.UnitObj(hq).Supply)
        ' The 100 supply dropped leaves the giver's 500 and reaches the HQ, so the giver has 400
        ' left and the HQ has 100.
        Assert.Equal(400, data.UnitObj(giver).Supply)
    End Sub

End Class
