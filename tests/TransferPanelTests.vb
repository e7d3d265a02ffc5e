' Tests of the transfer panel's buttons through the play screen: each is offered only in
' the state its routine (LoadUnit, unLoadUnit, paradropUnit, DoTransfer, DoDisbandUnit) is written for.
Public Class TransferPanelTests

    ' Blue (regime 0, on turn) owns a 25x25 map, every hex 10 AP to enter: Division 1 at 5,5 and
    ' Division 6 at 4,5 (ten infantry of 25 AP each) under the HQ Division 2 at 6,7, which has no
    ' land capacity, and Blue Air Transport at 5,6, one transport plane (Theater 2, CarryCap 50).
    Private Shared Function SmallGame() As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddSFType()
        data.AddSFType()
        data.SFTypeObj(1).Theater = 2
        data.SFTypeObj(1).CarryCap = 50
        For i As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(i).MoveCost(0) = 10
            data.LandscapeTypeObj(i).MoveCost(data.RuleVar(0)) = 10
        Next
        data.RuleVar(843) = 0
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = 0
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        AddUnit(game, 5, 5, "Division 1", 0, 10, 25)
        AddUnit(game, 6, 7, "Division 2", 0, 0, 0)
        data.UnitObj(1).IsHQ = True
        data.UnitObj(1).Supply = 1000
        AddUnit(game, 5, 6, "Blue Air Transport", 1, 1, 100)
        AddUnit(game, 4, 5, "Division 6", 0, 10, 25)
        data.UnitObj(0).HQ = 1
        data.UnitObj(3).HQ = 1
        StartFirstTurn(game)
        Return game
    End Function

    Private Shared Function AddUnit(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal name As String, ByVal sftype As Integer, ByVal qty As Integer, ByVal ap As Integer) As Integer
        Dim u As Integer = game.Data.AddUnit(x, y, 0)
        game.Data.UnitObj(u).Regime = 0
        game.Data.UnitObj(u).Name = name
        If qty = 0 Then Return u
        Dim sf As Integer = game.Data.AddSF(u)
        game.Data.SFObj(sf).Type = sftype
        game.Data.SFObj(sf).Qty = qty
        game.Data.SFObj(sf).Ap = ap
        Return u
    End Function

    ' Clicks the first troop row of the transfer panel.
    Private Shared Sub ClickFirstRow(ByVal screen As ScreenClass)
        Dim nr As Integer = FindWindow(Of TransferWindowClass)(screen)
        screen.HandleMouseClick(screen.WindowX(nr) + 30, screen.WindowY(nr) + 48, 1)
    End Sub

    <Fact>
    Public Sub ALoadedUnitGetsNoTransferAndIsUnloadedOnlyNextToItsCarrier()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Transfer panel.")
        ClickHex(screen, 5, 6)
        ClickTip(screen, "Load Division 1 on Blue Air Transport")
        Assert.Equal(2, data.UnitObj(0).OnBoard)
        Assert.False(TipPart(screen, "Load Division 1").HasValue)

        ' DoTransfer needs the giver on the map, paradropUnit a unit standing on it.
        ClickHex(screen, 4, 5)
        ClickFirstRow(screen)
        Assert.False(TipPart(screen, "Transfer 1").HasValue)
        Assert.False(TipPart(screen, "Paradrop ").HasValue)
        ClickHex(screen, 9, 6)
        Assert.False(TipPart(screen, "Unload ").HasValue)
        ClickHex(screen, 5, 7)
        ClickTip(screen, "Unload Division 1")
        Assert.Equal(5, data.UnitObj(0).X)
        Assert.Equal(7, data.UnitObj(0).Y)
        Assert.Equal(-1, data.UnitObj(2).PassengerCounter)
    End Sub

    <Fact>
    Public Sub ACarrierWithPassengersIsNotDisbanded()
        Dim game As GameClass = SmallGame()
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Transfer panel.")
        ClickHex(screen, 5, 6)
        ClickTip(screen, "Load Division 1")
        ClickTip(screen, "Transfer panel.")
        Assert.Equal(2, game.EditObj.OrderUnit)
        Assert.False(TipPart(screen, "Disband Blue Air Transport").HasValue)
    End Sub

    <Fact>
    Public Sub AUnitIsLoadedOnlyOntoAUnitThatCarries()
        Dim game As GameClass = SmallGame()
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 4, 5)
        ClickTip(screen, "Transfer panel.")
        ClickHex(screen, 5, 5)
        Assert.False(TipPart(screen, "Load Division 6").HasValue)
    End Sub

    <Fact>
    Public Sub AUnitStandingWithAnAirTransportIsParadropped()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        Dim paras As Integer = AddUnit(game, 5, 6, "Paras", 0, 10, 25)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ' The second click on a hex selects its next unit.
        ClickHex(screen, 5, 6)
        ClickHex(screen, 5, 6)
        ClickTip(screen, "Transfer panel.")
        Assert.Equal(paras, game.EditObj.OrderUnit)
        ClickHex(screen, 8, 4)
        ClickTip(screen, "Paradrop Paras")
        Assert.Equal(8, data.UnitObj(paras).X)
        Assert.Equal(4, data.UnitObj(paras).Y)
        Assert.Equal(0, data.MapObj(0).HexObj(5, 6).UnitCounter)
        Assert.True(data.SFObj(data.UnitObj(2).SFList(0)).Ap < 100)
    End Sub

    <Fact>
    Public Sub TroopsAreTransferredOnlyWhereTheHQsCapacityCoversTheCharge()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ClickTip(screen, "Transfer panel.")
        ClickHex(screen, 6, 7)
        ClickFirstRow(screen)
        Assert.False(TipPart(screen, "Transfer 1").HasValue)
        ' DoTransfer charges the HQ's LandCap the move cost (20) times qty times weight (1).
        data.UnitObj(1).LandCap = 20
        ClickFirstRow(screen)
        Assert.False(TipPart(screen, "Transfer all").HasValue)
        ClickTip(screen, "Transfer 1")
        Assert.Equal(0, data.UnitObj(1).LandCap)
    End Sub

End Class
