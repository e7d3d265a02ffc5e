' Tests of the AI: an AI regime's turn as the game loop runs it. Each begins behind the
' licence check, with the game as Form1.FinishUp builds it after the check (TestGame.NewGame).
Public Class AiTests

    <Fact>
    Public Sub AnAIRegimesTurnMovesItsUnitAgainstTheEnemyInReach()
        ' Two regimes at war on a 26x26 plain: Red (the AI, regime 0) holds the east from column
        ' 13, Blue (human) the west. Blue's weak division holds a prize (5 VP) at 10,5; Red's
        ' strong division stands at 14,5, four hexes away, and Red's depot at 16,5 is its supply
        ' source. A road runs along row 5, which links the AI's areas.
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.RegimeObj(0).Name = "Red"
        data.RegimeObj(0).AI = True
        data.RegimeObj(1).Name = "Blue"
        data.AddSFType()
        data.SFTypeObj(0).Name = "Infantry"
        data.SFTypeObj(0).ApMod = 1
        data.SFTypeObj(0).PowerPts = 3
        ' Every move type (units' and supply's, RuleVar 99) pays 10 AP a hex, 5 on the road.
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 10
            data.RoadTypeObj(0).MoveCostOverrule(mt) = 5
        Next
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = 1
                If x > 12 Then data.MapObj(0).HexObj(x, y).Regime = 0
            Next
        Next
        For x As Integer = 3 To 23
            For k As Integer = 1 To 6
                Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, 5, 0, k)
                If c.y = 5 And c.x >= 3 And c.x <= 23 Then data.MapObj(0).HexObj(x, 5).RoadType(k - 1) = 0
            Next
        Next
        ' Hexes of value make the AI's areas (RuleVar 357).
        data.RuleVar(357) = 1
        data.MapObj(0).HexObj(5, 5).VP = 1
        data.MapObj(0).HexObj(10, 5).VP = 5
        data.MapObj(0).HexObj(16, 5).VP = 1
        data.AddLocType()
        data.LocTypeObj(0).Name = "Depot"
        data.LocTypeObj(0).MaxProd = 100
        data.AddLoc(16, 5, 0)
        data.MapObj(0).HexObj(16, 5).Location = 0
        Dim red As Integer = AddUnit(data, 0, 14, 5, "Red Division", 10)
        Dim blue As Integer = AddUnit(data, 1, 10, 5, "Blue Division", 2)
        ' The scenario has no event to call after a move.
        data.RuleVar(843) = 0
        data.DontShowAIMove = True
        data.Round = 0
        data.InTurn = False
        game.EditObj.AutoSave = False
        game.HandyFunctionsObj.RedimStats()
        ReDim game.EditObj.TempValue(data.MapCounter)
        ReDim game.EditObj.TempValue2(data.MapCounter)
        For l As Integer = 0 To data.MapCounter
            game.EditObj.TempValue(l) = New MapMatrix2(data.MapObj(l).MapWidth, data.MapObj(l).MapHeight)
            game.EditObj.TempValue2(l) = New MapMatrix2(data.MapObj(l).MapWidth, data.MapObj(l).MapHeight)
        Next

        ' The set-up's START asks for the game loop: round 1 begins with Red, whose AI starts on
        ' the AI thread; the screen waits for it, closes it and asks for the loop again.
        Dim screen As New GameLoopScreenClass(game, game.FormRef)
        Assert.Equal(0, data.Turn)
        Assert.True(game.AIThreadRunning)
        Dim ret As ScreenReturnClass = screen.HandleTimer()
        Dim started As Date = Now
        Do While ret.NewScreen = 0 And Now.Subtract(started).TotalSeconds < 300
            System.Threading.Thread.Sleep(50)
            ret = screen.HandleTimer()
        Loop
        Assert.Equal(4, ret.NewScreen)
        Assert.False(game.AIThreadRunning)

        ' The AI planned an attack on Blue's prize and its division went for it: it left 14,5
        ' westward, spending AP, and the Blue hexes it crossed are Red's now.
        Assert.StartsWith("Group =", data.UnitObj(red).TempAIString)
        Assert.True(data.UnitObj(red).AIAttack > -1)
        Assert.True(data.UnitObj(red).X < 14, "Red Division at " & data.UnitObj(red).X & "," & data.UnitObj(red).Y)
        Assert.True(data.SFObj(data.UnitObj(red).SFList(0)).Ap < 100)
        Assert.Equal(0, data.MapObj(0).HexObj(data.UnitObj(red).X, data.UnitObj(red).Y).Regime)
        Assert.Equal(0, data.MapObj(0).HexObj(12, 5).Regime)
        Assert.Equal(1, data.UnitObj(blue).Regime)
    End Sub

    Private Shared Function AddUnit(ByVal data As DataClass, ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal name As String, ByVal qty As Integer) As Integer
        Dim unr As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(unr).Name = name
        data.UnitObj(unr).Regime = regnr
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = qty
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Ap = 0
        Return unr
    End Function

End Class
