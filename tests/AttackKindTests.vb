' Tests of the order bar's ATTACK: it fights each kind of attack under its own order type, as
' the player gives it on the play screen (select the unit, ATTACK, click the target hex, STRIKE);
' the map's countdown asks for the combat screen (5), whose timer fights the rounds.
Public Class AttackKindTests

    Private game As GameClass

    ' Blue (0, on turn) holds x < 6 of a 25x25 plain both see, Red (1) the rest, at war; 10 Red infantry
    ' stand at 6,5 (returned). Sub-formation types: 0 infantry, 1 artillery (range 2), 2 aircraft,
    ' 3 anti-air (range 1); each shoots at 50, is hit at 1 and dies of a hit.
    Private Function Scenario() As Integer
        Rnd(-1)
        Randomize(7)
        game = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.RegimeObj(0).RegimeRel(1) = 0
        data.RegimeObj(1).RegimeRel(0) = 0
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 10
        Next
        For t As Integer = 0 To 3
            data.AddSFType()
            data.SFTypeObj(t).PowerPts = 10
            data.SFTypeObj(t).CombatModAtt(0) = 1
            data.SFTypeObj(t).CombatModDef(0) = 1
            data.SFTypeObj(t).AttackPower(0) = 50
            data.SFTypeObj(t).AttackPowerDef(0) = 50
            data.SFTypeObj(t).HitPoints(0) = 1
            data.SFTypeObj(t).HitPointsDef(0) = 1
            data.SFTypeObj(t).KillPercent = 100
        Next
        data.SFTypeObj(1).ArtRange = 2
        data.SFTypeObj(2).Theater = 2
        data.SFTypeObj(3).AARange = 1
        data.RuleVar(843) = 0
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                If x < 6 Then data.MapObj(0).HexObj(x, y).Regime = 0 Else data.MapObj(0).HexObj(x, y).Regime = 1
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
                data.MapObj(0).HexObj(x, y).SeeNow(1) = 1
            Next
        Next
        data.Round = 1
        data.Turn = 0
        data.InTurn = True
        game.HandyFunctionsObj.RedimStats()
        ReDim game.EditObj.TempValue(0) : ReDim game.EditObj.TempValue2(0)
        game.EditObj.TempValue(0) = New MapMatrix2(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        game.EditObj.TempValue2(0) = New MapMatrix2(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.UnitSelected = -1
        Return AddUnit(6, 5, 1, 0, 10)
    End Function

    Private Function AddUnit(ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal sftype As Integer, ByVal qty As Integer) As Integer
        Dim u As Integer = game.Data.AddUnit(x, y, 0)
        game.Data.UnitObj(u).Regime = reg
        Dim sf As Integer = game.Data.AddSF(u)
        game.Data.SFObj(sf).Type = sftype
        game.Data.SFObj(sf).Qty = qty
        game.Data.SFObj(sf).Rdn = 100
        game.Data.SFObj(sf).Mor = 100
        game.Data.SFObj(sf).Ap = 100
        Return u
    End Function

    Private Sub Airfield(ByVal x As Integer, ByVal y As Integer)
        If game.Data.LocTypeCounter = -1 Then game.Data.AddLocType()
        game.Data.LocTypeObj(0).IsAirfield = True
        game.Data.AddLoc(x, y, 0)
        game.Data.MapObj(0).HexObj(x, y).Location = game.Data.LocCounter
    End Sub

    ' The attack from x,y on tx,ty fought to its end on the combat screen.
    Private Function Attack(ByVal x As Integer, ByVal y As Integer, ByVal tx As Integer, ByVal ty As Integer) As CombatScreenClass
        game.HandyFunctionsObj.SetInitialXY(0)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, x, y)
        ClickTip(screen, "Attack with the selected unit")
        ClickHex(screen, tx, ty)
        ClickTip(screen, "Attack the chosen hex")
        Threading.Thread.Sleep(1100)
        Assert.Equal(5, screen.HandleTimer().NewScreen)
        game.Data.AutoCombat = True
        Dim combat As New CombatScreenClass(game)
        Do While game.TempCombat.BattleEnded = 0
            Threading.Thread.Sleep(100)
            combat.HandleTimer()
        Loop
        Return combat
    End Function

    Private Function Troops(ByVal unr As Integer) As Integer
        Return game.Data.SFObj(game.Data.UnitObj(unr).SFList(0)).Qty
    End Function

    ' The AP box of the combat window's first attacker row, as its drawing lays it out.
    Private Shared Function APBox(ByVal combat As ScreenClass) As Byte()
        Using m As New IO.MemoryStream
            combat.WindowList(0).OwnBitmap.Clone(New Rectangle(10, 129, 69, 37), Imaging.PixelFormat.Format32bppArgb).Save(m, Imaging.ImageFormat.Png)
            Return m.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub ArtilleryTwoHexesOffBombardsWithoutMovingAndTheResultShowsTheAPLeft()
        Dim enemy As Integer = Scenario()
        Dim art As Integer = AddUnit(4, 5, 0, 1, 5)
        Dim combat As CombatScreenClass = Attack(4, 5, 6, 5)

        Assert.Equal(3, game.TempCombat.CombatType)
        Assert.True(Troops(enemy) < 10)
        ' No return fire, no move in, the ranged 10 AP.
        Assert.Equal(5, Troops(art))
        Assert.Equal(4, game.Data.UnitObj(art).X)
        Assert.Equal(90, game.Data.SFObj(game.Data.UnitObj(art).SFList(0)).Ap)
        ' The last round's drawing shows the AP left: redrawn (as when DETAIL's pop-up closes), the
        ' AP box stays the same.
        Dim shown As Byte() = APBox(combat)
        game.EditObj.MyDelegate.Invoke()
        Assert.Equal(shown, APBox(combat))
    End Sub

    <Fact>
    Public Sub AnAirStrikeMeetsTheAntiAirAndAnInterceptor()
        Scenario()
        Airfield(4, 5)
        Airfield(9, 5)
        Dim bomber As Integer = AddUnit(4, 5, 0, 2, 10)
        AddUnit(7, 5, 1, 3, 3)
        Dim fighters As Integer = AddUnit(9, 5, 1, 2, 5)
        game.Data.UnitObj(fighters).SOInterceptRdnStop = 0
        Attack(4, 5, 6, 5)

        Assert.Equal(5, game.TempCombat.CombatType)
        ' The bombers fought, the anti-air unit next to the hex and the fighters joined, and no
        ' hex was taken.
        Assert.Equal(10, game.TempCombat.UList(0).UParticipated)
        Assert.True(Array.Exists(game.TempCombat.UList, Function(u) u.UAA = 1))
        Assert.True(Array.Exists(game.TempCombat.UList, Function(u) u.UDefIntercept))
        Assert.Equal(4, game.Data.UnitObj(bomber).X)
    End Sub

    <Fact>
    Public Sub ALandAttackStaysALandBattle()
        Scenario()
        AddUnit(5, 5, 0, 0, 20)
        Attack(5, 5, 6, 5)

        Assert.Equal(1, game.TempCombat.CombatType)
        ' The winner took return fire, paid the move and moved in.
        Assert.Equal(0, game.Data.MapObj(0).HexObj(6, 5).Regime)
        Dim inf As Integer = game.Data.MapObj(0).HexObj(6, 5).UnitList(0)
        Assert.True(Troops(inf) < 20)
        Assert.Equal(90, game.Data.SFObj(game.Data.UnitObj(inf).SFList(0)).Ap)
    End Sub

End Class
