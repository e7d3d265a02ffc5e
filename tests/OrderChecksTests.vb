' Tests of the rule checks the order bar and the bottom panels ask, each through the
' play screen as the player reaches it: a hex clicked on the map, a button of the order bar or panel.
Public Class OrderChecksTests

    ' Blue (regime 0, on turn) at war with Red (1) on a 25x25 map, every hex 10 AP to enter:
    ' Blue's "1st Division" at 5,5 and Red's "Red Guard" at 6,5, each with ten infantry of 25 AP.
    Private Shared Function SmallGame(ByRef own As Integer, ByRef enemy As Integer) As GameClass
        ' Hexes with x below 6 go to regime 0 and the rest to regime 1, so the two units at 5,5
        ' and 6,5 stand on opposite sides of the border. SeeNow(0) = 1 on every hex lets regime 0
        ' see both units and click on them.
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.AddSFType()
        data.SFTypeObj(0).Name = "Infantry"
        For i As Integer = 0 To data.LandscapeTypeCounter
            ' MoveCost(0) is 10 on every landscape type, so the 25 AP of each unit's troops reach
            ' two hexes but not three.
            data.LandscapeTypeObj(i).MoveCost(0) = 10
        Next
        ' Sets RuleVar(843) to 0, as the other test games do, so no event runs after the orders
        ' these tests give.
        data.RuleVar(843) = 0
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                If x < 6 Then data.MapObj(0).HexObj(x, y).Regime = 0 Else data.MapObj(0).HexObj(x, y).Regime = 1
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        ' Blue gets the first unit, so own is index 0 and enemy is index 1. AUnitIsDisbanded
        ' relies on this when it expects "Red Guard" to move down to index 0.
        own = AddUnit(game, 5, 5, 0, "1st Division")
        enemy = AddUnit(game, 6, 5, 1, "Red Guard")
        ' The turn is started only after both units are placed, so the turn start sees them.
        StartFirstTurn(game)
        Return game
    End Function

    ''' <summary>
    ''' Returns the new unit's index. Its one troop entry is type 0 (the infantry made in
    ''' SmallGame), with Qty 10 and Ap 25.
    ''' </summary>
    Private Shared Function AddUnit(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal name As String) As Integer
        Dim u As Integer = game.Data.AddUnit(x, y, 0)
        game.Data.UnitObj(u).Regime = reg
        game.Data.UnitObj(u).Name = name
        Dim sf As Integer = game.Data.AddSF(u)
        game.Data.SFObj(sf).Type = 0
        game.Data.SFObj(sf).Qty = 10
        game.Data.SFObj(sf).Ap = 25
        Return u
    End Function

    ' Clicks the first row of the list of the bottom panel (the last window added).
    Private Shared Sub ClickFirstRow(ByVal screen As ScreenClass)
        ' Walks the windows from the last one added back to the first. It clicks the first list it
        ' finds, so a later panel's list wins over the side column's list.
        For nr As Integer = screen.WindowCounter To 0 Step -1
            Dim w As WindowClass = screen.WindowList(nr)
            For i As Integer = 0 To w.SubPartCounter
                If TypeOf w.SubPartList(i) Is ATListSubPartClass Then
                    ' The click lands 24 pixels below the list's top, one 16-pixel band plus half
                    ' a row. This matches row 0 in OrderPanelTests' ClickRow. The screen's
                    ' HandleMouseClick takes screen pixels, so the window's offset is added.
                    screen.HandleMouseClick(screen.WindowX(nr) + w.SubPartX(i) + 20, screen.WindowY(nr) + w.SubPartY(i) + 24, 1)
                    Return
                End If
            Next
        Next
        ' Fails the test when no window holds a list, instead of going on without the click.
        Throw New Exception("no list")
    End Sub

    <Fact>
    Public Sub AnEnemyUnitSelectedGivesNoTransfer()
        Dim own, enemy As Integer
        Dim game As GameClass = SmallGame(own, enemy)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ' The Red unit is selected first, so the transfer panel is opened for a unit of the regime
        ' not on turn. The click on the own hex after that must not give any transfer order.
        ClickHex(screen, 6, 5)
        ClickTip(screen, "Transfer panel.")
        ClickHex(screen, 5, 5)

        Assert.False(TipPart(screen, "Transfer all").HasValue)
        Assert.False(TipPart(screen, "Disband").HasValue)
        ' OrderUnit at -1 shows that no unit was taken as the order's unit.
        Assert.Equal(-1, game.EditObj.OrderUnit)
    End Sub

    <Fact>
    Public Sub ATransferToAUnitThatCannotReceiveTheTroopsIsRefused()
        Dim own, enemy As Integer
        Dim game As GameClass = SmallGame(own, enemy)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Transfer panel.")
        ClickHex(screen, 6, 5)
        ' Picks the enemy's troop row. The refusal must leave both units' quantities at 10, with
        ' nothing moved and nothing lost.
        ClickFirstRow(screen)

        Assert.False(TipPart(screen, "Transfer all").HasValue)
        Assert.Equal(10, game.Data.SFObj(game.Data.UnitObj(own).SFList(0)).Qty)
        Assert.Equal(10, game.Data.SFObj(game.Data.UnitObj(enemy).SFList(0)).Qty)
    End Sub

    <Fact>
    Public Sub AnHQIsOfferedNoLoad()
        Dim own, enemy As Integer
        Dim game As GameClass = SmallGame(own, enemy)
        ' CanUnitLoadaUnit: an HQ never loads a unit. Its land capacity pays for the transfer.
        Dim hq As Integer = AddUnit(game, 4, 5, 0, "1st HQ")
        game.Data.UnitObj(hq).IsHQ = True
        game.Data.UnitObj(hq).LandCap = 100000
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Transfer panel.")
        ' The HQ stands at 4,5, inside Blue's land (x below 6) and next to the division.
        ClickHex(screen, 4, 5)
        ClickFirstRow(screen)

        Assert.True(TipPart(screen, "Transfer all").HasValue)
        ' The trailing space keeps the match on a "Load " tooltip only and not on other words that
        ' begin with "Load".
        Assert.False(TipPart(screen, "Load ").HasValue)
    End Sub

    <Fact>
    Public Sub AUnitIsDisbanded()
        Dim own, enemy As Integer
        Dim game As GameClass = SmallGame(own, enemy)
        ' RuleVar(46) is the amount the disband is expected to give back, so ResPts must rise from
        ' pts to pts + 3.
        game.Data.RuleVar(46) = 3
        Dim pts As Integer = game.Data.RegimeObj(0).ResPts
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Transfer panel.")
        ClickTip(screen, "Disband 1st Division")

        ' UnitCounter 0 means one unit is left. Red Guard moves from index 1 to 0, so the unit
        ' list closes the gap left by the removed unit.
        Assert.Equal(0, game.Data.UnitCounter)
        Assert.Equal("Red Guard", game.Data.UnitObj(0).Name)
        Assert.Equal(-1, game.Data.MapObj(0).HexObj(5, 5).UnitCounter)
        Assert.Equal(pts + 3, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(-1, game.EditObj.UnitSelected)
        ' Painting after the unit is gone checks that the screen draws with nothing selected.
        screen.Paint()
    End Sub

    <Fact>
    Public Sub AStrategicTransferOfAUnitThePanelRefusesDoesNotMoveIt()
        Dim own, enemy As Integer
        Dim game As GameClass = SmallGame(own, enemy)
        ' The HQ belongs to regime 1 and has ample land capacity, so capacity is not what stops
        ' this transfer. The unit's regime, which is not on turn, is.
        Dim hq As Integer = AddUnit(game, 8, 8, 1, "Red HQ")
        game.Data.UnitObj(hq).IsHQ = True
        game.Data.UnitObj(hq).LandCap = 100000
        game.Data.UnitObj(enemy).HQ = hq
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 6, 5)
        ClickTip(screen, "Strategic transfer panel.")
        ' 2,2 is in Blue's land. The unit must stay at x 6, and the HQ's capacity must stay whole.
        ClickHex(screen, 2, 2)

        Assert.False(TipPart(screen, "Transfer the unit to the target").HasValue)
        Assert.Equal(6, game.Data.UnitObj(enemy).X)
        Assert.Equal(100000, game.Data.UnitObj(hq).LandCap)
    End Sub

    <Fact>
    Public Sub AUnitThatCannotMoveGetsNoMoveOrder()
        Dim own, enemy As Integer
        Dim game As GameClass = SmallGame(own, enemy)
        ' With 5 AP against a cost of 10 for each hex, the unit cannot enter any neighbour, so the
        ' move order is never set.
        game.Data.SFObj(game.Data.UnitObj(own).SFList(0)).Ap = 5
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Move the selected unit")

        ' OrderType 0 is the state with no order, as in MoveOrderShowsTheReachableHexes after a
        ' move is done.
        Assert.Equal(0, game.EditObj.OrderType)
    End Sub

    <Fact>
    Public Sub AnHQBelowTheUnitCannotBeSetAsItsHQ()
        Dim own, enemy As Integer
        Dim game As GameClass = SmallGame(own, enemy)
        ' CanUnitBecomeHQfor: 2nd HQ is under 1st HQ, so 1st HQ can't go under 2nd HQ.
        Dim hq1 As Integer = AddUnit(game, 3, 3, 0, "1st HQ")
        Dim hq2 As Integer = AddUnit(game, 3, 4, 0, "2nd HQ")
        game.Data.UnitObj(hq1).IsHQ = True
        game.Data.UnitObj(hq2).IsHQ = True
        game.Data.UnitObj(hq2).HQ = hq1
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 3, 3)
        ClickTip(screen, "Officer pool panel.")
        ClickHex(screen, 3, 4)

        ' Clicking 2nd HQ still makes it the order's unit. Only the button that would set it as
        ' 1st HQ's HQ is held back.
        Assert.Equal(hq2, game.EditObj.OrderUnit)
        Assert.False(TipPart(screen, "Put 1st HQ under").HasValue)
    End Sub

    <Fact>
    Public Sub AUnitTooWeakToAttackIsOfferedNoTarget()
        Dim own, enemy As Integer
        Dim game As GameClass = SmallGame(own, enemy)
        ' CanDoLandAttack asks for RuleVar(307) power points; infantry with no artillery range
        ' has no other attack.
        game.Data.RuleVar(307) = 1000000
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Attack with the selected unit")
        ClickHex(screen, 6, 5)

        ' TargetX stays -1 because the click on 6,5 is not taken as a target.
        Assert.Equal(-1, game.EditObj.TargetX)
        Assert.False(TipPart(screen, "Attack the chosen hex").HasValue)
    End Sub

End Class
