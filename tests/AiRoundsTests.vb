' Tests of the AI of a game with HQs, artillery, air and production, turn after turn, as
' the game loop runs it behind the licence check (TestGame.NewGame).
Public Class AiRoundsTests

    ' Red (regime 0, AI) holds the map from column 8 east, Blue the west; roads run on rows 5 and 7,
    ' joined at columns 4, 8, 12 and 16. Red's divisions (10 infantry) at 9,5 and 9,7, its
    ' artillery at 10,6 and its bombers on the airfield at 12,6 serve its HQ at 11,7, which also
    ' runs the depot at 10,7 (supply and infantry). Blue's division (8 infantry) holds the prize at
    ' 6,7; an AI Blue has an HQ at 3,7 with artillery at artX,artY and a depot at 2,5. A far Blue
    ' unit comes last.
    Private Shared Function RichGame(ByVal blueAI As Boolean, Optional ByVal artX As Integer = 4, Optional ByVal artY As Integer = 0) As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(19, 11)
        game.Data = data
        data.AddRegime()
        data.RegimeObj(0).Name = "Red"
        data.RegimeObj(0).AI = True
        data.RegimeObj(1).Name = "Blue"
        data.RegimeObj(1).AI = blueAI
        ' Sub-formation types: 0 infantry, 1 artillery, 2 bombers (which need much supply); item
        ' types: 0 supply, 1 infantry.
        For t As Integer = 0 To 2
            data.AddSFType()
            data.SFTypeObj(t).ApMod = 1
            data.SFTypeObj(t).PowerPts = 3
            data.SFTypeObj(t).AttackPower(0) = 20
            data.SFTypeObj(t).AttackPowerDef(0) = 20
            data.SFTypeObj(t).HitPoints(0) = 20
            data.SFTypeObj(t).HitPointsDef(0) = 20
        Next
        data.SFTypeObj(1).ArtRange = 2
        data.SFTypeObj(1).AIRoleScore(NewAIClass.ROLEARTILLERY) = 100
        data.SFTypeObj(2).Theater = 2
        data.SFTypeObj(2).AIRoleScore(NewAIClass.ROLETACTICALBOMBER) = 100
        data.SFTypeObj(2).BasicSupplyNeed = 200
        data.AddItemType()
        data.ItemTypeObj(0).IsSupply = True
        data.AddItemType()
        data.ItemTypeObj(1).IsSFType = 0
        data.AddLocType()
        data.LocTypeObj(0).MaxProd = 100
        data.AddLocType()
        data.LocTypeObj(1).IsAirfield = True
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 10
            data.RoadTypeObj(0).MoveCostOverrule(mt) = 5
        Next
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = If(x > 7, 0, 1)
                For k As Integer = 1 To 6
                    Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, k)
                    If c.onmap And ((c.y = y And (y = 5 Or y = 7)) Or (c.x = x And x Mod 4 = 0 And y >= 5 And y <= 7 And c.y >= 5 And c.y <= 7)) Then data.MapObj(0).HexObj(x, y).RoadType(k - 1) = 0
                Next
            Next
        Next
        ' Hexes of value make the AI's areas (RuleVar 357).
        data.RuleVar(357) = 1
        data.MapObj(0).HexObj(2, 5).VP = 1
        data.MapObj(0).HexObj(6, 7).VP = 5
        data.MapObj(0).HexObj(10, 7).VP = 1
        Dim hq As Integer = AddUnit(data, 0, 11, 7, "Red HQ", 0, 1, -1)
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).LandCap = 5000
        data.UnitObj(hq).Supply = 500
        AddUnit(data, 0, 9, 5, "Red Division 3", 0, 10, hq)
        AddUnit(data, 0, 9, 7, "Red Division 4", 0, 10, hq)
        AddUnit(data, 0, 10, 6, "Red Artillery", 1, 4, hq)
        AddUnit(data, 0, 12, 6, "Red Bombers", 2, 4, hq)
        AddLoc(data, 10, 7, 0, hq)
        AddLoc(data, 12, 6, 1, hq)
        hq = -1
        If blueAI Then
            hq = AddUnit(data, 1, 3, 7, "Blue HQ", 0, 1, -1)
            data.UnitObj(hq).IsHQ = True
            AddUnit(data, 1, artX, artY, "Blue Artillery", 1, 4, hq)
            AddLoc(data, 2, 5, 0, hq)
        End If
        AddUnit(data, 1, 6, 7, "Blue Division 1", 0, 8, hq)
        AddUnit(data, 1, 1, 10, "Blue Reserve", 0, 2, -1)
        ' The scenario has no event to call after a move.
        data.RuleVar(843) = 0
        data.DontShowAIMove = True
        data.Round = 0
        game.EditObj.AutoSave = False
        game.HandyFunctionsObj.RedimStats()
        ReDim game.EditObj.TempValue(0)
        ReDim game.EditObj.TempValue2(0)
        game.EditObj.TempValue(0) = New MapMatrix2(19, 11)
        game.EditObj.TempValue2(0) = New MapMatrix2(19, 11)
        Return game
    End Function

    Private Shared Function AddUnit(ByVal data As DataClass, ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal name As String, ByVal sftype As Integer, ByVal qty As Integer, ByVal hq As Integer) As Integer
        Dim unr As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(unr).Name = name
        data.UnitObj(unr).Regime = regnr
        data.UnitObj(unr).HQ = hq
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = sftype
        data.SFObj(sf).Qty = qty
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Mor = 50
        Return unr
    End Function

    ' A location of type lt run by hq; a depot (type 0) makes supply and infantry half and half.
    Private Shared Sub AddLoc(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal lt As Integer, ByVal hq As Integer)
        data.AddLoc(x, y, 0)
        Dim loc As LocationClass = data.LocObj(data.LocCounter)
        loc.Type = lt
        loc.HQ = hq
        loc.StructuralPts = 100
        data.MapObj(0).HexObj(x, y).Location = data.LocCounter
        If lt > 0 Then Exit Sub
        Dim pg As Integer = data.PeopleObj(loc.People).PeopleGroup
        data.LocTypeObj(0).PeopleGroup(pg) = True
        For i As Integer = 0 To 1
            data.LocTypeObj(0).ItemGroup(data.ItemTypeObj(i).ItemGroup) = True
            data.ItemTypeObj(i).PeopleGroup(pg) = True
            loc.Production(i) = i
            loc.ProdPercent(i) = 50
        Next
    End Sub

    ' The game loop ends the turn that was played and starts the next; an AI's turn runs on the AI
    ' thread, and Form1's timer ticks the screen until it has closed the AI and asks for the loop.
    Private Shared Sub PlayAITurn(ByVal game As GameClass)
        Dim screen As New GameLoopScreenClass(game, game.FormRef)
        Assert.True(game.AIThreadRunning)
        Dim ret As ScreenReturnClass = screen.HandleTimer()
        Dim started As Date = Now
        Do While ret.NewScreen = 0 And Now.Subtract(started).TotalSeconds < 300
            System.Threading.Thread.Sleep(50)
            ret = screen.HandleTimer()
        Loop
        Assert.Equal(4, ret.NewScreen)
    End Sub

    <Fact>
    Public Sub TheRichGamesFirstAITurnAttacks()
        ' Red's divisions count at their full strength under their HQ, so the AI attacks the prize.
        Dim game As GameClass = RichGame(False)
        PlayAITurn(game)
        Assert.True(game.Data.UnitObj(1).DidAttack Or game.Data.UnitObj(2).DidAttack, "Red Division 3 at " & game.Data.UnitObj(1).X & "," & game.Data.UnitObj(1).Y)
    End Sub

    <Theory>
    <InlineData(4, 0)>
    <InlineData(0, 10)>
    Public Sub AGameWithTwoAIRegimesPlaysThreeRounds(ByVal artX As Integer, ByVal artY As Integer)
        ' Red's AI makes two groups (its depot's and its airfield's). From round 2 the bombers
        ' (group 1) are short of supply, so Red's AI looks at their group while it sets HQs: it has
        ' to have taken back its own groups, not Blue's. With the artillery at 4,0 Blue's AI,
        ' defending, adds virtual Red units in round 2 and deletes them; Red's next turn must not
        ' score a list naming them. At 0,10 Blue ends round 2 with one group, which its round-3
        ' turn must take back instead of Red's groups and their area numbers.
        Dim game As GameClass = RichGame(True, artX, artY)
        For turn As Integer = 1 To 6
            PlayAITurn(game)
        Next
        Assert.Equal(3, game.Data.Round)
        Assert.Equal(1, game.Data.Turn)
        Assert.Equal(1, game.Data.UnitObj(4).AIGroup)
        Assert.Equal(1, game.Data.RegimeObj(0).AIGroupCounter)
    End Sub

    <Fact>
    Public Sub AnHQThatArrivesAfterRoundOneFoundsAGroupOfItsOwn()
        ' Red's AI keeps its two groups after round 1. A new Red HQ of a historical unit then stands
        ' at 14,7; on its round-2 turn Red's AI takes back its two groups and founds a third on it.
        Dim game As GameClass = RichGame(True)
        PlayAITurn(game)
        Dim data As DataClass = game.Data
        Assert.Equal(1, data.RegimeObj(0).AIGroupCounter)
        data.AddHistoricalUnit()
        Dim hq As Integer = AddUnit(data, 0, 14, 7, "Red HQ 2", 0, 1, -1)
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).Historical = data.HistoricalUnitCounter
        PlayAITurn(game)
        PlayAITurn(game)
        Assert.Equal(2, data.Round)
        Assert.True(data.UnitObj(hq).AIGroup > -1)
    End Sub

    <Fact>
    Public Sub TheSecondAIRegimePlaysItsTurnInRound700()
        ' A long game: after Red's first turn it stands in round 700 (stats sized for it). Blue's
        ' AI (regime 1) seeds its draws from the history with the round and its turn, and 700 *
        ' 6540 * 1 * 500 is beyond an Integer.
        Dim game As GameClass = RichGame(True)
        PlayAITurn(game)
        game.Data.Round = 700
        game.HandyFunctionsObj.RedimStats()
        PlayAITurn(game)
        Assert.Equal(700, game.Data.Round)
        Assert.Equal(1, game.Data.Turn)
    End Sub

End Class
