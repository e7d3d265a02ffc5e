' Tests of the move prediction: the hexes a unit can reach and what they cost it.
Public Class MovementTests

    ' Regime 0 on turn in round 1, owning and seeing the whole map; every hex costs 10 AP.
    Private Shared Function OwnedMapGame() As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As DataClass = game.Data
        data.AddSFType()
        data.Round = 1
        data.Turn = 0
        For x As Integer = 0 To 25
            For y As Integer = 0 To 25
                data.MapObj(0).HexObj(x, y).Regime = 0
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        For lt As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(lt).MoveCost(data.SFTypeObj(0).MoveType) = 10
        Next
        Return game
    End Function

    <Fact>
    Public Sub MovePredictionMarksReachableHexesWithTheirApCost()
        Dim game As GameClass = OwnedMapGame()
        Dim data As DataClass = game.Data
        ' A one-subformation unit at 10,10 with 25 AP: two steps and no third.
        Dim u As Integer = data.AddUnit(10, 10, 0)
        data.UnitObj(u).Regime = 0
        Dim sf As Integer = data.AddSF(u)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = 1
        data.SFObj(sf).Ap = 25
        data.MapObj(0).HexObj(10, 10).AddUnitToList(u)

        ' As the group move order calls it.
        Dim reached As CoordList = game.HandyFunctionsObj.MakeMovePrediction(u, 10, 10, 0, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)

        Dim cost As MapMatrix2 = game.EditObj.TempValue(0)
        Assert.Equal(0, cost.Value(10, 10))
        Assert.Equal(10, cost.Value(11, 10))
        Assert.Equal(10, cost.Value(10, 9))
        Assert.Equal(20, cost.Value(12, 10))
        Assert.Equal(20, cost.Value(10, 12))
        ' Three steps away is out of reach, shown with the cost that was too high; far off is
        ' simply unreached.
        Assert.Equal(9999, cost.Value(13, 10))
        Assert.Equal(30, game.EditObj.TempValue2(0).Value(13, 10))
        Assert.Equal(9999, cost.Value(20, 20))
        ' The path back from a reached hex leads to the unit (what ExecuteMovement walks).
        Dim back As Coordinate = game.EditObj.TempCameFrom(0).Value(12, 10)
        Assert.True(back.onmap)
        Assert.Equal(10, cost.Value(back.x, back.y))
        ' The list holds the start hex and every reached hex once.
        Assert.Equal(19, reached.counter + 1)
    End Sub

    <Fact>
    Public Sub AnHqWithSupplyToHaulIsPricedAcrossAConnection()
        Dim game As GameClass = OwnedMapGame()
        Dim data As DataClass = game.Data
        ' Hex 10,10 connects to 20,20, which is no side of it; the HQ there holds more supply than
        ' its troops carry.
        data.MapObj(0).HexObj(10, 10).ConnectionCount = 0
        data.MapObj(0).HexObj(10, 10).ConnectionX(0) = 20
        data.MapObj(0).HexObj(10, 10).ConnectionY(0) = 20
        data.MapObj(0).HexObj(10, 10).ConnectionMap(0) = 0
        Dim u As Integer = data.AddUnit(10, 10, 0)
        data.UnitObj(u).Regime = 0
        data.UnitObj(u).IsHQ = True
        data.UnitObj(u).Supply = 1000
        Dim sf As Integer = data.AddSF(u)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = 1
        data.SFObj(sf).Ap = 25
        data.MapObj(0).HexObj(10, 10).AddUnitToList(u)

        game.HandyFunctionsObj.MakeMovePrediction(u, 10, 10, 0, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)

        Assert.Equal(10, game.EditObj.TempValue(0).Value(20, 20))
    End Sub

End Class
