' Tests of the paid actions of the bottom panels, through the play screen: each panel
' offers its button only where the regime's political points or the HQ's capacity pay for it.
Public Class PaidActionsTests

    ' Blue (regime 0, on turn in round 1) holds a 25x25 map, every hex 10 AP to enter by land
    ' transfer (move type RuleVar(0)); Blue Division 1 at 5,5 has ten infantry of weight 10.
    Private Shared Function SmallGame(ByRef screen As PlayScreenClass) As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddSFType()
        data.SFTypeObj(0).Weight = 10
        For i As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(i).MoveCost(data.RuleVar(0)) = 10
        Next
        data.RuleVar(843) = 0
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = 0
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        Dim u As Integer = data.AddUnit(5, 5, 0)
        data.UnitObj(u).Name = "Blue Division 1"
        Dim sf As Integer = data.AddSF(u)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = 10
        StartFirstTurn(game)
        screen = New PlayScreenClass(game, game.FormRef)
        Return game
    End Function

    <Fact>
    Public Sub NewUnitAndHQAreOfferedOnlyForTheirPoints()
        Dim screen As PlayScreenClass = Nothing
        Dim game As GameClass = SmallGame(screen)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "New unit panel.")
        Assert.False(TipPart(screen, "Raise a new unit").HasValue)

        ' RuleVar(46) = 1 pays a unit, not an HQ (RuleVar(47) = 3).
        game.Data.RegimeObj(0).ResPts = 1
        ClickTip(screen, "New unit panel.")
        Assert.False(TipPart(screen, "Raise a new HQ").HasValue)
        ClickTip(screen, "Raise a new unit")
        Assert.Equal(1, game.Data.UnitCounter)
        Assert.Equal(0, game.Data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub RecruitAndSwapAreOfferedOnlyForTheirPoints()
        Dim screen As PlayScreenClass = Nothing
        Dim game As GameClass = SmallGame(screen)
        Dim data As DataClass = game.Data
        ' The unit's officer has PP -2 and the pool's PP 3: the swap costs 5, as does recruiting.
        data.RuleVar(345) = 5
        data.AddHistoricalUnit() : data.AddHistoricalUnit()
        data.UnitObj(0).Historical = 0
        data.HistoricalUnitObj(0).PP = -2
        data.HistoricalUnitObj(1).PP = 3
        data.HistoricalUnitObj(1).Pool = True
        data.HistoricalUnitObj(1).TempRegime = 0
        data.RegimeObj(0).ResPts = 4
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Officer pool panel.")
        Dim list As Integer = FindWindow(Of OfficerPoolWindowClass)(screen)
        screen.HandleMouseClick(screen.WindowX(list) + 30, screen.WindowY(list) + 48, 1)
        Assert.False(TipPart(screen, "Recruit an officer").HasValue)
        Assert.False(TipPart(screen, "Put the chosen officer").HasValue)

        data.RegimeObj(0).ResPts = 5
        screen.HandleMouseClick(screen.WindowX(list) + 30, screen.WindowY(list) + 48, 1)
        ClickTip(screen, "Recruit an officer")
        Assert.Equal(0, data.RegimeObj(0).ResPts)
        data.RegimeObj(0).ResPts = 5
        screen.HandleMouseClick(screen.WindowX(list) + 30, screen.WindowY(list) + 48, 1)
        ClickTip(screen, "Put the chosen officer")
        Assert.Equal(0, data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub AStrategicTransferIsOfferedOnlyWhereTheHQsCapacityPays()
        Dim screen As PlayScreenClass = Nothing
        Dim game As GameClass = SmallGame(screen)
        Dim data As DataClass = game.Data
        Dim hq As Integer = data.AddUnit(4, 5, 0)
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(0).HQ = hq
        ' The HQ's paths to 3,5 and to the unit (10 AP each) times the unit's weight 100 cost 2000.
        data.UnitObj(hq).LandCap = 1999
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Strategic transfer panel.")
        ClickHex(screen, 3, 5)
        Assert.False(TipPart(screen, "Transfer the unit to the target by").HasValue)

        data.UnitObj(hq).LandCap = 2000
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Strategic transfer panel.")
        ClickHex(screen, 3, 5)
        ClickTip(screen, "Transfer the unit to the target by land")
        Assert.Equal(3, data.UnitObj(0).X)
        Assert.Equal(0, data.UnitObj(hq).LandCap)
    End Sub

End Class
