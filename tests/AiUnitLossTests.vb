' Tests of an AI turn in which the AI destroys a unit, played as a user plays it: a
' saved game loaded through the first screen, Blue's turn, then the AI's. The game begins behind
' the licence check (TestGame.NewGame); the loop is driven with GameLoopTests' helpers.
Public Class AiUnitLossTests

    <Fact>
    Public Sub TheAITurnEndsAfterTheAIDestroysAUnit()
        ' Blue (human) holds columns 0 to 7 of a 25x25 plain, Red (the AI) the rest; every hex
        ' costs 20 AP. Roads along rows 5 and 7 link the AI's areas (hexes of value, RuleVar 357).
        ' An infantry hit kills half the time (RuleVar 319 keeps KillPercent as set); troops have
        ' no morale, so the AI plans on after the battle that renumbered its attackers.
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.RegimeObj(0).Name = "Blue"
        data.RegimeObj(1).Name = "Red"
        data.RegimeObj(1).AI = True
        data.AddSFType()
        data.SFTypeObj(0).Name = "Infantry"
        data.SFTypeObj(0).ApMod = 1
        data.SFTypeObj(0).PowerPts = 3
        data.SFTypeObj(0).AttackPower(0) = 10
        data.SFTypeObj(0).KillPercent = 50
        data.RuleVar(319) = 1
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 20
            data.RoadTypeObj(0).MoveCostOverrule(mt) = 20
        Next
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = If(x > 7, 1, 0)
            Next
        Next
        For Each y As Integer In {5, 7}
            For x As Integer = 3 To 23
                For k As Integer = 1 To 6
                    Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, k)
                    If c.y = y And c.x >= 3 And c.x <= 23 Then data.MapObj(0).HexObj(x, y).RoadType(k - 1) = 0
                Next
            Next
        Next
        data.RuleVar(357) = 1
        data.MapObj(0).HexObj(5, 5).VP = 1
        data.MapObj(0).HexObj(6, 7).VP = 5
        data.MapObj(0).HexObj(10, 7).VP = 1
        data.AddLocType()
        data.LocTypeObj(0).Name = "Factory"
        data.AddLocType()
        data.LocTypeObj(1).Name = "Depot"
        data.LocTypeObj(1).MaxProd = 100
        data.AddLoc(4, 4, 0)
        data.MapObj(0).HexObj(4, 4).Location = 0
        data.AddLoc(10, 7, 0)
        data.LocObj(1).Type = 1
        data.MapObj(0).HexObj(10, 7).Location = 1
        ' Units 0 to 3, in this order; Red's divisions start with 100 AP.
        AddUnit(data, 0, 5, 5, "Blue Division 1", 2, 0)
        AddUnit(data, 0, 6, 7, "Blue Division 2", 2, 0)
        AddUnit(data, 1, 9, 5, "Red Division 3", 10, 100)
        AddUnit(data, 1, 9, 7, "Red Division 4", 10, 100)
        ' The scenario has no event to call after a move.
        data.RuleVar(843) = 0
        data.DontShowAIMove = True
        data.Round = 0
        data.InTurn = False
        game.EditObj.AutoSave = False
        game.HandyFunctionsObj.RedimStats()

        ' The set-up's START asks for the game loop: round 1, Blue on turn. The game is saved there
        ' as SAVE + QUIT saves it (serialize, then zip), in the program folder: ZipFile works
        ' through a temp.txt beside the file, which a shared temp folder would share.
        Dim screen As ScreenClass = New GameLoopScreenClass(game, game.FormRef)
        Dim path As String = game.AppPath & "aiunitlosstest.at2"
        data.serialize(path)
        game.HandyFunctionsObj.ZipFile(path)

        ' The first screen's LOAD SAVED GAME, the file dialog's choice coming from the test.
        game = TestGame.NewGame()
        Dim first As New FirstScreenClass(game, game.FormRef)
        first.Paint()
        Dim entry As Integer = -1
        For i As Integer = 1 To game.ModCounter
            If game.ModButType(i) = 4 Then entry = i
        Next
        Dim ret As ScreenReturnClass = Nothing
        GameLoopTests.RunAnsweringDialogs(New Action(Sub() ret = first.HandleMouseClick(first.WindowX(0) + first.WindowList(0).OwnBitmap.Width \ 2 + game.ModButX(entry) + 5, first.WindowY(0) + game.ModButY(entry) + 5, 1)), path)
        Assert.Equal(13, ret.NewScreen)
        System.IO.File.Delete(path)
        game.EditObj.AutoSave = False

        ' Blue logs in, starts and ends its turn; Red's AI turn runs on the AI thread until the
        ' screen closes it, and the next loop begins round 2 with Blue.
        GameLoopTests.LoginAndStart(New GameLoopScreenClass2(game, game.FormRef, True))
        screen = New GameLoopScreenClass(game, game.FormRef)
        Assert.True(game.AIThreadRunning)
        Assert.Equal(4, GameLoopTests.TickUntilNewScreen(screen).NewScreen)
        screen = New GameLoopScreenClass(game, game.FormRef)

        Assert.Equal(2, game.Data.Round)
        Assert.Equal(0, game.Data.Turn)
        ' A Red unit took 6,7 and Blue Division 2 is gone.
        Dim hex As HexClass = game.Data.MapObj(0).HexObj(6, 7)
        Assert.True(hex.UnitCounter > -1)
        Assert.Equal(1, game.Data.UnitObj(hex.UnitList(0)).Regime)
        For u As Integer = 0 To game.Data.UnitCounter
            Assert.NotEqual("Blue Division 2", game.Data.UnitObj(u).Name)
        Next
    End Sub

    Private Shared Sub AddUnit(ByVal data As DataClass, ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal name As String, ByVal qty As Integer, ByVal ap As Integer)
        Dim unr As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(unr).Name = name
        data.UnitObj(unr).Regime = regnr
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = qty
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Mor = 0
        data.SFObj(sf).Ap = ap
    End Sub

End Class
