' The anti-supply phase at the turn start, through the game loop's hand-over.
Public Class AntiSupplyTests

    <Fact>
    Public Sub HostileRaidersOnTheSupplyPathTakeSupplyOnlyWithAntiSupplyOnAndTheLossesStartAgainEachTurn()
        ' Blue (west of column 10) supplies its division at 8,5 from its HQ and depot at 3,5; Red's
        ' bombers on their airfield at 16,5 interdict the 10 hexes around them.
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        game.EditObj.AutoSave = False
        data.AddRegime()
        data.AddSFType()
        data.AddSFType()
        data.SFTypeObj(0).BasicSupplyNeed = 2
        data.SFTypeObj(0).SupplyCarry = 5
        data.SFTypeObj(1).Theater = 2
        data.SFTypeObj(1).AntiSupply = 10
        data.SFTypeObj(1).AntiSupplyRange = 100
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 10
        Next
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = If(x < 10, 0, If(x > 14, 1, -1))
            Next
        Next
        Dim units(2) As Integer
        For Each u As Integer() In {New Integer() {0, 3, 5, 0}, New Integer() {1, 8, 5, 0}, New Integer() {2, 16, 5, 1}}
            units(u(0)) = data.AddUnit(u(1), u(2), 0)
            data.UnitObj(units(u(0))).Regime = If(u(0) = 2, 1, 0)
            Dim sf As Integer = data.AddSF(units(u(0)))
            data.SFObj(sf).Type = u(3)
            data.SFObj(sf).Qty = 10
            data.SFObj(sf).Rdn = 100
        Next
        data.UnitObj(units(0)).IsHQ = True
        data.UnitObj(units(1)).HQ = units(0)
        data.UnitObj(units(2)).SODoAS = True
        data.UnitObj(units(2)).SOInterceptRdnStop = 0
        data.AddItemType()
        data.ItemTypeObj(0).IsSupply = True
        data.AddLocType()
        data.LocTypeObj(0).ItemGroup(data.ItemTypeObj(0).ItemGroup) = True
        data.AddLoc(3, 5, 0)
        data.MapObj(0).HexObj(3, 5).Location = 0
        data.LocTypeObj(0).PeopleGroup(data.PeopleObj(data.LocObj(0).People).PeopleGroup) = True
        data.ItemTypeObj(0).PeopleGroup(data.PeopleObj(data.LocObj(0).People).PeopleGroup) = True
        data.LocObj(0).HQ = units(0)
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).ProdPercent(0) = 100
        data.AddLocType()
        data.LocTypeObj(1).IsAirfield = True
        data.AddLoc(16, 5, 0)
        data.LocObj(1).Type = 1
        data.MapObj(0).HexObj(16, 5).Location = 1
        data.RuleVar(843) = 0
        game.HandyFunctionsObj.RedimStats()
        Dim blue As RegimeClass = data.RegimeObj(0)

        ' Anti-supply off: Blue's first turn starts with no damage and nothing lost.
        GameLoopTests.LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        Assert.Equal(0, data.MapObj(0).HexObj(7, 5).DammageToInfra)
        Assert.Equal(0, blue.SASSupplyLost)
        Assert.True(data.UnitObj(units(1)).SupplyIn > 0)

        ' Anti-supply on, with last turn's figures still standing: Blue's next turn starts with
        ' damage on its supply path, this turn's loss only and no production lost.
        data.ASOn = True
        blue.SASSupplyLost = 999
        blue.SASProdLost(0) = 999
        GameLoopTests.LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        Dim screen As New GameLoopScreenClass(game, game.FormRef)
        Assert.Equal(0, data.Turn)
        Assert.True(data.MapObj(0).HexObj(7, 5).DammageToInfra > 0)
        Assert.InRange(blue.SASSupplyLost, 1, 998)
        Assert.Equal(0, blue.SASProdLost(0))
        screen.Paint()
    End Sub

End Class
