' Tests of ranged attacks on AI turns, the item choice and combat's own rules (experience,
' anti-air fire). Battles start as the AI and the map window start them: Init, DoBattle, EndBattle.
Public Class CombatRulesTests

    Private game As GameClass
    Private target As Coordinate

    ' Regime 0 (on turn, AI or not) and regime 1 at war on a 10 by 10 plain both see; the target hex
    ' 5,5 is regime 1's. Sub-formation types: 0 infantry, 1 artillery (range 2), 2 aircraft, 3
    ' anti-air (range 1); each shoots at 50, is hit at 1 and dies of a hit.
    Private Sub MakeScenario(ByVal ai As Boolean)
        Rnd(-1)
        Randomize(7)
        game = TestGame.NewGame()
        game.Data = New DataClass(10, 10)
        game.Data.AddRegime()
        game.Data.RegimeObj(0).AI = ai
        game.Data.RegimeObj(0).RegimeRel(1) = 0
        game.Data.RegimeObj(1).RegimeRel(0) = 0
        game.Data.Turn = 0
        game.Data.FOWOn = False
        For mt As Integer = 0 To 19
            game.Data.LandscapeTypeObj(0).MoveCost(mt) = 10
        Next
        For t As Integer = 0 To 3
            game.Data.AddSFType()
            game.Data.SFTypeObj(t).PowerPts = 10
            game.Data.SFTypeObj(t).CombatModAtt(0) = 1
            game.Data.SFTypeObj(t).CombatModDef(0) = 1
            game.Data.SFTypeObj(t).AttackPower(0) = 50
            game.Data.SFTypeObj(t).AttackPowerDef(0) = 50
            game.Data.SFTypeObj(t).HitPoints(0) = 1
            game.Data.SFTypeObj(t).HitPointsDef(0) = 1
            game.Data.SFTypeObj(t).KillPercent = 100
        Next
        game.Data.SFTypeObj(1).ArtRange = 2
        game.Data.SFTypeObj(2).Theater = 2
        game.Data.SFTypeObj(3).AARange = 1
        game.Data.Round = 1
        game.HandyFunctionsObj.RedimStats()
        For x As Integer = 0 To 10
            For y As Integer = 0 To 10
                game.Data.MapObj(0).HexObj(x, y).Regime = 0
                game.Data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
                game.Data.MapObj(0).HexObj(x, y).SeeNow(1) = 1
            Next
        Next
        target.x = 5
        target.y = 5
        target.onmap = True
        game.Data.MapObj(0).HexObj(5, 5).Regime = 1
        game.EditObj.TempUnitList = New UnitList
        game.TempCombat = New CombatClass(game)
    End Sub

    Private Function AddUnit(ByVal c As Coordinate, ByVal regime As Integer, ByVal sftype As Integer, ByVal qty As Integer) As Integer
        Dim unr As Integer = game.Data.AddUnit(c.x, c.y, 0)
        game.Data.UnitObj(unr).Regime = regime
        Dim sf As Integer = game.Data.AddSF(unr)
        game.Data.SFObj(sf).Type = sftype
        game.Data.SFObj(sf).Qty = qty
        game.Data.SFObj(sf).Rdn = 100
        game.Data.SFObj(sf).Mor = 100
        game.Data.SFObj(sf).Ap = 100
        Return unr
    End Function

    Private Function Troops(ByVal unr As Integer) As Integer
        Return game.Data.SFObj(game.Data.UnitObj(unr).SFList(0)).Qty
    End Function

    <Fact>
    Public Sub AnAIArtilleryUnitTwoHexesOffTakesPartInItsBattle()
        MakeScenario(True)
        Dim near As Coordinate = game.HandyFunctionsObj.HexNeighbour(5, 5, 0, 3)
        Dim art As Integer = AddUnit(game.HandyFunctionsObj.HexNeighbour(near.x, near.y, 0, 3), 0, 1, 5)
        Dim enemy As Integer = AddUnit(target, 1, 0, 5)
        Assert.Equal(2, game.HandyFunctionsObj.Distance(game.Data.UnitObj(art).X, game.Data.UnitObj(art).Y, 0, 5, 5, 0))
        game.EditObj.TempUnitList.add(art, -1)

        ' As NewAIClass.MaybeeExecuteAttackMarkers fires its artillery.
        Assert.True(game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, NewAIClass.ROLEPARATROOP).OK)
        Assert.Equal(0, game.TempCombat.UList(0).URetreat)
        Assert.Equal(5, game.TempCombat.UList(0).UParticipated)
        game.TempCombat.DoBattle()
        game.TempCombat.EndBattle()

        Assert.True(game.Data.UnitCounter = 0 OrElse Troops(enemy) < 5)
        ' The ranged rule: 10 AP of the guns that reach.
        Assert.Equal(90, game.Data.SFObj(game.Data.UnitObj(art).SFList(0)).Ap)
    End Sub

    <Fact>
    Public Sub ABattleRaisesTheWinnersExperienceAndTheirOfficers()
        MakeScenario(False)
        ' The defenders can't shoot.
        game.Data.SFTypeObj(0).AttackPowerDef(0) = 0
        Dim att As Integer = AddUnit(game.HandyFunctionsObj.HexNeighbour(5, 5, 0, 3), 0, 0, 10)
        AddUnit(target, 1, 0, 3)
        game.Data.AddHistoricalUnit()
        game.Data.UnitObj(att).Historical = 0
        game.EditObj.TempUnitList.add(att, -1)

        game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 2)
        game.TempCombat.DoBattle()
        game.TempCombat.EndBattle()

        Assert.Equal(1, game.TempCombat.BattleEnded)
        ' Three kills score 3 x RuleVar 119 (30) xp points, shared by the 10 troops; the power
        ' modifier is 30 against 100 power points (0.3, within RuleVar 117 and 118), growth from
        ' 0 xp is 1 (RuleVar 80), staff 1 without an HQ.
        Assert.Equal(2, game.Data.SFObj(game.Data.UnitObj(att).SFList(0)).Xp)
        ' 30 power points destroyed, 1 officer xp per RuleVar 35 (5).
        Assert.Equal(6, game.Data.HistoricalUnitObj(0).Xp)
    End Sub

    <Fact>
    Public Sub AnAirAttackOnAHexWithAntiAirTakesFire()
        MakeScenario(True)
        Dim air As Integer = AddUnit(game.HandyFunctionsObj.HexNeighbour(5, 5, 0, 3), 0, 2, 10)
        AddUnit(target, 1, 0, 5)
        AddUnit(game.HandyFunctionsObj.HexNeighbour(5, 5, 0, 1), 1, 3, 3)
        game.EditObj.TempUnitList.add(air, -1)

        ' As NewAIClass.MaybeeExecuteAttackMarkers flies its air strikes.
        Assert.True(game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, NewAIClass.ROLETACTICALBOMBER).OK)
        game.TempCombat.DoBattle()
        game.TempCombat.EndBattle()

        ' The anti-air unit next to the hex shot aircraft down and was not attacked itself.
        Assert.True(Troops(air) < 10)
        Assert.Equal(3, Troops(game.Data.UnitCounter))
    End Sub

    <Fact>
    Public Sub FindBestSuitedItemTypeSuitsTheUnitAndTheProductionPoints()
        MakeScenario(True)
        ' Items 0 and 1 make types 0 and 1, equally good infantry but of different reinforcement
        ' types; each unit is made of one of them.
        For t As Integer = 0 To 1
            game.Data.SFTypeObj(t).AIRoleScore(NewAIClass.ROLEINFANTRY) = 50
            game.Data.SFTypeObj(t).ReinforcementType = t
            game.Data.AddItemType()
            game.Data.ItemTypeObj(t).IsSFType = t
            game.Data.ItemTypeObj(t).ProdWeight = 10
        Next
        Dim first As Integer = AddUnit(target, 0, 0, 5)
        Dim second As Integer = AddUnit(target, 0, 1, 5)

        Assert.Equal(0, game.AIObj.FindBestSuitedItemType(first, NewAIClass.ROLEINFANTRY, 0, -1, False, 0))
        Assert.Equal(1, game.AIObj.FindBestSuitedItemType(second, NewAIClass.ROLEINFANTRY, 0, -1, False, 0))
        ' Item 0 costs 100: 20 production points pay a fifth of it.
        game.Data.ItemTypeObj(0).ProdWeight = 100
        Assert.Equal(1, game.AIObj.FindBestSuitedItemType(first, NewAIClass.ROLEINFANTRY, 20, -1, False, 0))
    End Sub

    <Fact>
    Public Sub AnAIUnitThePlanLeavesInPlaceIsNotMoved()
        ' Red (the AI) holds the east, Blue's prize 5,5 the west; Red's division stands at 7,5 and
        ' its HQ, which can't move (move type 1 costs 9999), in the corner 9,9, where no marker lies.
        MakeScenario(True)
        For x As Integer = 0 To 10
            For y As Integer = 0 To 10
                If x < 6 Then game.Data.MapObj(0).HexObj(x, y).Regime = 1
            Next
        Next
        game.Data.RuleVar(357) = 1
        game.Data.MapObj(0).HexObj(5, 5).VP = 5
        game.Data.MapObj(0).HexObj(8, 5).VP = 1
        game.Data.SFTypeObj(3).MoveType = 1
        game.Data.LandscapeTypeObj(0).MoveCost(1) = 9999
        Dim c As Coordinate
        c.x = 7 : c.y = 5
        Dim red As Integer = AddUnit(c, 0, 0, 10)
        c.x = 9 : c.y = 9
        Dim hq As Integer = AddUnit(c, 0, 3, 1)
        game.Data.UnitObj(hq).IsHQ = True
        game.Data.UnitObj(red).HQ = hq
        AddUnit(target, 1, 0, 2)
        game.Data.RuleVar(843) = 0
        game.Data.DontShowAIMove = True
        game.Data.Round = 0
        game.EditObj.AutoSave = False
        ReDim game.EditObj.TempValue(0)
        game.EditObj.TempValue(0) = New MapMatrix2(10, 10)

        ' The game loop runs Red's turn on the AI thread; a plan that leaves the HQ out scores it
        ' with TempX -1 ("no planned move").
        Dim screen As New GameLoopScreenClass(game, game.FormRef)
        Dim ret As ScreenReturnClass = screen.HandleTimer()
        Dim started As Date = Now
        Do While ret.NewScreen = 0 And Now.Subtract(started).TotalSeconds < 300
            System.Threading.Thread.Sleep(50)
            ret = screen.HandleTimer()
        Loop
        Assert.Equal(4, ret.NewScreen)
        Assert.Equal(9, game.Data.UnitObj(hq).X)
        Assert.Equal(9, game.Data.UnitObj(hq).Y)
    End Sub

End Class
