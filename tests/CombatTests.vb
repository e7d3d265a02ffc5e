' Tests of battles: CombatClass fought on a small scenario made from the program's own classes,
' the way the map window starts an attack (Init, then DoRound/DoBattle, then EndBattle).
Public Class CombatTests

    ''' <summary>
    ''' Rebuilt by each MakeBattle call, so a test that calls it twice fights its second battle on a
    ''' fresh game and map.
    ''' </summary>
    Private game As GameClass
    Private attacker As Integer
    ''' <summary>
    ''' These are unit numbers returned by AddUnitWithTroops. The attacker is added first, so it
    ''' gets the lower number.
    ''' </summary>
    Private defender As Integer
    Private target As Coordinate

    ' Regime 0 (attacking, its turn) and regime 1 (defending, human) at war on a 10 by 10 map. The
    ' attacking unit stands next to the defending one and has one sub-formation of type 0; the
    ' defender has one of type 1.
    Private Sub MakeBattle(ByVal attPower As Integer, ByVal attHits As Integer, ByVal attKill As Integer, ByVal attQty As Integer, _
                           ByVal defPower As Integer, ByVal defHits As Integer, ByVal defKill As Integer, ByVal defQty As Integer)
        Dim t As Integer

        ' Rnd with a negative argument, followed by Randomize with a fixed seed, restarts the
        ' random sequence the same way on every call. So every battle here draws the same numbers,
        ' including both identical battles in one test.
        Rnd(-1)
        Randomize(7)
        ' Behind the licence check: Form1's timer (whose first tick runs FinishUp) is stopped before
        ' the game loads its graphics.
        Dim form As New Form1()
        ' _Timer1 is a private instance field, so it is read by reflection. If Form1's timer field
        ' is renamed, GetField returns Nothing and this line throws.
        Dim timer As System.Windows.Forms.Timer = GetType(Form1).GetField("_Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
        timer.Enabled = False
        game = New GameClass(form)
        DrawMod.TGame = game
        ' DataClass(10, 10) gives upper bound 10 in each dimension, so hexes run 0 to 10 and the
        ' visibility loops below cover all 121.
        game.Data = New DataClass(10, 10)
        ' A new DataClass holds regime 0 only; AddRegime makes regime 1.
        game.Data.AddRegime()
        ' Each regime keeps its own RegimeRel row, so the relation is written on both sides.
        game.Data.RegimeObj(0).RegimeRel(1) = 0
        game.Data.RegimeObj(1).RegimeRel(0) = 0
        game.Data.Turn = 0
        game.Data.FOWOn = False
        ' Every hex of a new map is landscape type 0, and both sub-formation types below use move
        ' type 0. So this cost applies to every hex either unit could enter.
        game.Data.LandscapeTypeObj(0).MoveCost(0) = 10
        For t = 0 To 1
            game.Data.AddSFType()
            game.Data.SFTypeObj(t).Theater = 0
            game.Data.SFTypeObj(t).UnitGroup = 0
            game.Data.SFTypeObj(t).MoveType = 0
            game.Data.SFTypeObj(t).PowerPts = 10
            game.Data.SFTypeObj(t).CombatModAtt(0) = 1
            game.Data.SFTypeObj(t).CombatModDef(0) = 1
        Next t
        ' The attacker's type gets the attack fields and the defender's type gets the Def fields.
        ' In each type KillPercent and RetreatPercent add up to 100: for attKill 50 both are 50,
        ' and for defKill 100 retreat is 0.
        game.Data.SFTypeObj(0).AttackPower(0) = attPower
        game.Data.SFTypeObj(0).HitPoints(0) = attHits
        game.Data.SFTypeObj(0).KillPercent = attKill
        game.Data.SFTypeObj(0).RetreatPercent = 100 - attKill
        game.Data.SFTypeObj(1).AttackPowerDef(0) = defPower
        game.Data.SFTypeObj(1).HitPointsDef(0) = defHits
        game.Data.SFTypeObj(1).KillPercent = defKill
        game.Data.SFTypeObj(1).RetreatPercent = 100 - defKill
        ' Kill and loss statistics per type and round, sized as RedimStats sizes them.
        game.Data.Round = 1
        For t = 0 To 1
            ' After two AddSFType calls SFTypeCounter is 1, so each array is 2 by 3: types 0 to 1
            ' and rounds 0 to 2.
            ReDim game.Data.RegimeObj(t).SKills(game.Data.SFTypeCounter, game.Data.Round + 1)
            ReDim game.Data.RegimeObj(t).SLoss(game.Data.SFTypeCounter, game.Data.Round + 1)
        Next t

        ' Both regimes see the whole map.
        For x As Integer = 0 To 10
            For y As Integer = 0 To 10
                game.Data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
                game.Data.MapObj(0).HexObj(x, y).SeeNow(1) = 1
            Next y
        Next x
        game.Data.MapObj(0).HexObj(4, 4).Regime = 0
        ' The target is the hex HexNeighbour returns from 4,4 with last argument 3.
        target = game.HandyFunctionsObj.HexNeighbour(4, 4, 0, 3)
        game.Data.MapObj(0).HexObj(target.x, target.y).Regime = 1
        For t = 1 To 6
            Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(target.x, target.y, 0, t)
            ' Each neighbour of the target except the attacker's own hex becomes regime 1.
            If Not (n.x = 4 And n.y = 4) Then game.Data.MapObj(0).HexObj(n.x, n.y).Regime = 1
        Next t

        attacker = AddUnitWithTroops(4, 4, 0, 0, attQty)
        defender = AddUnitWithTroops(target.x, target.y, 1, 1, defQty)
        ' Only the attacker is in TempUnitList, and Init takes this list as the attacking units.
        game.EditObj.TempUnitList = New UnitList
        game.EditObj.TempUnitList.add(attacker, -1)
        ' A new CombatClass is made per MakeBattle; the tests call Init on it before DoRound,
        ' DoBattle or EndBattle.
        game.TempCombat = New CombatClass(game)
    End Sub

    ''' <summary>
    ''' Adds a unit on map 0 at x,y for the regime, holding one sub-formation of qty troops of
    ''' sftype, with Rdn, Mor and Ap at 100.
    ''' </summary>
    Private Function AddUnitWithTroops(ByVal x As Integer, ByVal y As Integer, ByVal regime As Integer, ByVal sftype As Integer, ByVal qty As Integer) As Integer
        Dim unr, sf As Integer
        unr = game.Data.AddUnit(x, y, 0)
        game.Data.UnitObj(unr).Regime = regime
        sf = game.Data.AddSF(unr)
        game.Data.SFObj(sf).Type = sftype
        game.Data.SFObj(sf).People = 0
        game.Data.SFObj(sf).Qty = qty
        game.Data.SFObj(sf).Rdn = 100
        game.Data.SFObj(sf).Mor = 100
        game.Data.SFObj(sf).Ap = 100
        Return unr
    End Function

    ''' <summary>
    ''' Reads only the first sub-formation, which is the only one AddUnitWithTroops gives a unit.
    ''' </summary>
    Private Function Troops(ByVal unr As Integer) As Integer
        Return game.Data.SFObj(game.Data.UnitObj(unr).SFList(0)).Qty
    End Function

    <Fact>
    Public Sub StrongAttackerBeatsWeakDefenderAndTakesTheHex()
        ' 20 attackers of power 100 and hit points 100 face 5 defenders of power 1 and hit points
        ' 1.
        MakeBattle(100, 100, 50, 20, 1, 1, 100, 5)
        Assert.True(game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 2).OK)
        game.TempCombat.DoBattle()
        game.TempCombat.EndBattle()

        ' BattleEnded stays 0 while the fight lasts. These tests expect 1 when the attacker wins
        ' and 2 when the defender holds.
        Assert.Equal(1, game.TempCombat.BattleEnded)
        ' The defender is destroyed (its unit removed) or driven out with losses.
        If game.Data.UnitCounter = 0 Then
            Assert.Equal(0, game.Data.UnitObj(0).Regime)
        Else
            Assert.True(Troops(defender) < 5)
            Assert.False(game.Data.UnitObj(defender).X = target.x And game.Data.UnitObj(defender).Y = target.y)
        End If
        ' Either way the attacker now stands on the target and the hex belongs to regime 0.
        Assert.Equal(target.x, game.Data.UnitObj(attacker).X)
        Assert.Equal(target.y, game.Data.UnitObj(attacker).Y)
        Assert.Equal(0, game.Data.MapObj(0).HexObj(target.x, target.y).Regime)
    End Sub

    <Fact>
    Public Sub AttackOnStrongerDefenderFailsWithLosses()
        MakeBattle(1, 1, 50, 20, 100, 100, 50, 20)
        game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 2)
        game.TempCombat.DoBattle()
        game.TempCombat.EndBattle()

        Assert.Equal(2, game.TempCombat.BattleEnded)
        ' The attacker has lost troops but stays on 4,4, and the hex stays with regime 1.
        Assert.True(Troops(attacker) < 20)
        Assert.Equal(4, game.Data.UnitObj(attacker).X)
        Assert.Equal(4, game.Data.UnitObj(attacker).Y)
        Assert.Equal(1, game.Data.MapObj(0).HexObj(target.x, target.y).Regime)
    End Sub

    <Fact>
    Public Sub DoRoundFightsOneRoundAtATimeAndDoBattleToTheEnd()
        ' Both sides are equal, so the test expects neither to win in the first round.
        MakeBattle(10, 10, 20, 10, 10, 10, 20, 10)
        game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 2)
        Dim rounds As Integer = 0
        Do While game.TempCombat.BattleEnded = 0
            game.TempCombat.DoRound()
            rounds += 1
            ' CombatRound rises by one with each DoRound.
            Assert.Equal(rounds, game.TempCombat.CombatRound)
        Loop
        Assert.True(rounds > 1)

        ' The same seed makes this battle draw the same numbers as the one above, fought this time
        ' by a single DoBattle.
        MakeBattle(10, 10, 20, 10, 10, 10, 20, 10)
        game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 2)
        game.TempCombat.DoBattle()
        Assert.True(game.TempCombat.BattleEnded > 0)
        Assert.True(game.TempCombat.CombatRound > 1)
    End Sub

    <Fact>
    Public Sub EndBattleWritesTheLossesIntoTheUnitsAndAHistoryStep()
        MakeBattle(1, 1, 50, 20, 100, 100, 50, 20)
        game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 2)
        game.TempCombat.DoBattle()
        Dim dead As Integer = 0
        ' ICounter is the last index of IList, so the loop is inclusive. Each attacker-side entry
        ' with IKilled above 0 counts as one dead troop.
        For i As Integer = 0 To game.TempCombat.ICounter
            If game.TempCombat.IList(i).IAttacker = 1 And game.TempCombat.IList(i).IKilled > 0 Then dead += 1
        Next
        Dim steps As Integer = game.Data.RegimeObj(1).HistoryStepCounter
        ' Before EndBattle the unit's Qty is unchanged; the losses are written only by EndBattle.
        Assert.Equal(20, Troops(attacker))

        game.TempCombat.EndBattle()

        Assert.True(dead > 0)
        Assert.Equal(20 - dead, Troops(attacker))
        ' The history step goes to regime 1, the defender. It records regime 0 as attacker, regime
        ' 1 as winner, and the dead counted above in LossDEAD(0).
        Assert.True(game.Data.RegimeObj(1).HistoryStepCounter > steps)
        Dim hstep As HistoryStepClass = game.Data.RegimeObj(1).HistoryStep(game.Data.RegimeObj(1).HistoryStepCounter)
        Assert.Equal(0, hstep.LossAttReg)
        Assert.Equal(1, hstep.LossRegimeWin)
        Assert.Equal(dead, hstep.LossDEAD(0))
    End Sub

End Class
