Imports System.IO

' Tests of the game loop: the login and hand-over between turns, the end of a turn and
' of a round, an AI turn, SAVE + QUIT and the history replay. Each begins behind the licence
' check, with the game as Form1.FinishUp builds it after the check (TestGame.NewGame).
Public Class GameLoopTests

    ' A small scenario built from the program's own classes, as the set-up's START leaves it (round
    ' 0, statistics sized): regime 0 ("Blue") owns the west of a 25x25 map, regime 1 ("Red") the
    ' east, columns 10 to 14 are neutral; one unit each. Both are human unless told otherwise.
    Private Shared Function SmallGame(Optional ByVal redAI As Boolean = False, Optional ByVal redX As Integer = 18) As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.RegimeObj(0).Name = "Blue"
        data.RegimeObj(1).Name = "Red"
        data.RegimeObj(1).AI = redAI
        data.AddSFType()
        data.SFTypeObj(0).Name = "Infantry"
        data.SFTypeObj(0).ApMod = 1
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = -1
                If x < 10 Then data.MapObj(0).HexObj(x, y).Regime = 0
                If x > 14 Then data.MapObj(0).HexObj(x, y).Regime = 1
            Next
        Next
        AddUnit(data, 0, 5, 5, "Blue Division")
        AddUnit(data, 1, redX, 5, "Red Division")
        data.Round = 0
        data.InTurn = False
        game.HandyFunctionsObj.RedimStats()
        game.EditObj.AutoSave = False
        ' As loading a game does: one move matrix per map.
        ReDim game.EditObj.TempValue(data.MapCounter)
        ReDim game.EditObj.TempValue2(data.MapCounter)
        For l As Integer = 0 To data.MapCounter
            game.EditObj.TempValue(l) = New MapMatrix2(data.MapObj(l).MapWidth, data.MapObj(l).MapHeight)
            game.EditObj.TempValue2(l) = New MapMatrix2(data.MapObj(l).MapWidth, data.MapObj(l).MapHeight)
        Next
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.UnitSelected = -1
        Return game
    End Function

    Private Shared Function AddUnit(ByVal data As DataClass, ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal name As String) As Integer
        Dim unr As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(unr).Name = name
        data.UnitObj(unr).Regime = regnr
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = 10
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Ap = 0
        Return unr
    End Function

    ' The part of the loop window whose tooltip begins with descript, or -1.
    Private Shared Function FindPart(ByVal screen As ScreenClass, ByVal descript As String) As Integer
        Dim w As WindowClass = screen.WindowList(0)
        For i As Integer = 0 To w.SubPartCounter
            If Not IsNothing(w.SubPartList(i).Descript) AndAlso w.SubPartList(i).Descript.StartsWith(descript) Then Return i
        Next
        Return -1
    End Function

    Private Shared Function ClickPart(ByVal screen As ScreenClass, ByVal descript As String) As ScreenReturnClass
        Dim i As Integer = FindPart(screen, descript)
        Assert.True(i > -1, descript)
        Dim w As WindowClass = screen.WindowList(0)
        Return screen.HandleMouseClick(screen.WindowX(0) + w.SubPartX(i) + w.SubPartW(i) \ 2, screen.WindowY(0) + w.SubPartY(i) + w.SubPartH(i) \ 2, 1)
    End Function

    Private Const LOGINTIP As String = "You have to login"
    Private Const STARTTIP As String = "Click to start the turn."
    Private Const SAVETIP As String = "If your playing a PBEM"

    ' Runs the action while a timer answers the dialogs it opens, so none blocks the test: a file
    ' dialog gets tFile as its choice (set on the dialog that Mono's dialog form belongs to), and a
    ' message box is read (Mono's message box form keeps its text in msgbox_text) and closed.
    ' Returns the texts of the message boxes shown.
    Friend Shared Function RunAnsweringDialogs(ByVal action As Action, Optional ByVal tFile As String = "") As String
        Dim seen As String = ""
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim t As New System.Windows.Forms.Timer()
        t.Interval = 100
        AddHandler t.Tick, Sub()
                               Dim dialog As Form = Nothing
                               For Each f As Form In Application.OpenForms
                                   If f.GetType().Name = "MessageBoxForm" Or f.GetType().Name = "DialogForm" Then dialog = f
                               Next
                               If IsNothing(dialog) Then Exit Sub
                               If dialog.GetType().Name = "MessageBoxForm" Then
                                   seen &= CStr(dialog.GetType().GetField("msgbox_text", flags).GetValue(dialog)) & vbLf
                               Else
                                   Dim owner As Object = dialog.GetType().GetField("owner", flags).GetValue(dialog)
                                   If TypeOf owner Is FileDialog Then CType(owner, FileDialog).FileName = tFile
                               End If
                               dialog.Close()
                           End Sub
        t.Start()
        action()
        t.Stop()
        t.Dispose()
        Return seen
    End Function

    ' LOGIN then START TURN in the loop window, as the human on turn does.
    Friend Shared Function LoginAndStart(ByVal screen As ScreenClass) As ScreenReturnClass
        ClickPart(screen, LOGINTIP)
        Return ClickPart(screen, STARTTIP)
    End Function

    ' Form1's timer ticks the screen until it asks for another screen (at most a few minutes).
    Friend Shared Function TickUntilNewScreen(ByVal screen As ScreenClass) As ScreenReturnClass
        Dim ret As ScreenReturnClass = screen.HandleTimer()
        Dim started As Date = Now
        Do While ret.NewScreen = 0 And Now.Subtract(started).TotalSeconds < 300
            System.Threading.Thread.Sleep(50)
            ret = screen.HandleTimer()
        Loop
        Return ret
    End Function

    <Fact>
    Public Sub ASavedGameLoadedThroughTheMenuReachesTheLoginOfTheRegimeOnTurn()
        ' A game begun and saved between turns, as SAVE + QUIT saves it (serialize, then zip).
        Dim game As GameClass = SmallGame()
        Dim loopscreen As New GameLoopScreenClass(game, game.FormRef)
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "gamelooptest.at2")
        game.Data.serialize(path)
        game.HandyFunctionsObj.ZipFile(path)

        ' The first screen's LOAD SAVED GAME, the file dialog's choice coming from the test.
        Dim form As Form1 = game.FormRef
        game = TestGame.NewGame()
        Dim first As New FirstScreenClass(game, game.FormRef)
        first.Paint()
        Dim menu As WindowClass = first.WindowList(0)
        Dim entry As Integer = -1
        For i As Integer = 1 To game.ModCounter
            If game.ModButType(i) = 4 Then entry = i
        Next
        Dim ret As ScreenReturnClass = Nothing
        RunAnsweringDialogs(Sub() ret = first.HandleMouseClick(first.WindowX(0) + menu.OwnBitmap.Width \ 2 + game.ModButX(entry) + 5, first.WindowY(0) + game.ModButY(entry) + 5, 1), path)
        Assert.Equal(13, ret.NewScreen)

        ' Form1 then makes screen 13: Blue, on turn, gets its login window.
        Dim screen As New GameLoopScreenClass2(game, game.FormRef, True)
        Assert.Equal(0, game.Data.Turn)
        Assert.Equal(1, game.Data.Round)
        Assert.Equal("Blue", game.Data.RegimeObj(game.Data.Turn).Name)
        Assert.True(FindPart(screen, LOGINTIP) > -1)
        Assert.True(FindPart(screen, SAVETIP) > -1)
        screen.Paint()
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub StartTurnEntersThePlayScreen()
        Dim game As GameClass = SmallGame()
        ' The set-up's START asks for the game loop: round 1 begins with Blue at its login.
        Dim screen As New GameLoopScreenClass(game, game.FormRef)
        Assert.Equal(1, game.Data.Round)
        Assert.Equal(0, game.Data.Turn)

        ClickPart(screen, LOGINTIP)
        Assert.True(FindPart(screen, STARTTIP) > -1)
        Dim ret As ScreenReturnClass = ClickPart(screen, STARTTIP)

        Assert.Equal(3, ret.NewScreen)
        Assert.True(game.Data.InTurn)
    End Sub

    <Fact>
    Public Sub EndingTheTurnRunsThePhasesAndHandsOverToTheNextRegime()
        Dim game As GameClass = SmallGame()
        Dim red As Integer = 1
        LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        ' Blue's turn began: it took the neutral column next to it.
        Assert.Equal(0, game.Data.MapObj(0).HexObj(10, 5).Regime)
        Assert.Equal(0, game.Data.SFObj(game.Data.UnitObj(red).SFList(0)).Ap)

        ' The play screen's END TURN asks for screen 4.
        Dim screen As New GameLoopScreenClass(game, game.FormRef)

        Assert.Equal(1, game.Data.Turn)
        Assert.Equal(1, game.Data.Round)
        Assert.False(game.Data.InTurn)
        ' Red's turn started: the neutral column next to it is taken (RuleVar 79), the one between
        ' stays neutral, and its unit has AP from its readiness (ApToSf).
        Assert.Equal(1, game.Data.MapObj(0).HexObj(14, 5).Regime)
        Assert.Equal(-1, game.Data.MapObj(0).HexObj(12, 5).Regime)
        Assert.True(game.Data.SFObj(game.Data.UnitObj(red).SFList(0)).Ap > 0)
        Assert.Equal(0, game.Data.UnitObj(0).Regime)
        Assert.Equal(1, game.Data.UnitObj(red).Regime)
        ' Red gets its login window.
        Assert.True(FindPart(screen, LOGINTIP) > -1)
        Assert.Equal(-1, FindPart(screen, STARTTIP))
        screen.Paint()
    End Sub

    <Fact>
    Public Sub SaveAndQuitWritesAFileThatLoadsAgain()
        Dim game As GameClass = SmallGame()
        Dim screen As New GameLoopScreenClass(game, game.FormRef)
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "gamelooptest_save.at2")
        If File.Exists(path) Then File.Delete(path)

        Dim ret As ScreenReturnClass = Nothing
        Dim shown As String = RunAnsweringDialogs(Sub() ret = ClickPart(screen, SAVETIP), path)

        Assert.Equal("", shown)
        Assert.Equal(1, ret.NewScreen)
        Assert.True(File.Exists(path))
        ' Loading is Unzip then deserialize, as the menu does.
        game.HandyFunctionsObj.Unzip(path)
        Dim loaded As DataClass = DataClass.deserialize(path)
        Assert.Equal(1, loaded.Round)
        Assert.Equal(0, loaded.Turn)
        Assert.False(loaded.InTurn)
        Assert.Equal("Red", loaded.RegimeObj(1).Name)
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub TheHistoryReplayStepsThroughTheRecordedSteps()
        Dim game As GameClass = SmallGame()
        LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        ' Blue ends its turn; Red's turn takes the neutral column 14, which Blue's history records;
        ' Red ends its turn and round 2 begins with Blue.
        LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        Dim screen As ScreenClass = New GameLoopScreenClass(game, game.FormRef)
        Assert.Equal(2, game.Data.Round)
        Assert.Equal(0, game.Data.Turn)
        Dim steps As Integer = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(0)
        Assert.True(steps > 0)

        ' Blue starts its turn with the history (screen 6).
        game.EditObj.StartWithHistory = True
        Dim ret As ScreenReturnClass = LoginAndStart(screen)
        Assert.Equal(6, ret.NewScreen)
        screen = New HistoryScreenClass(game)
        screen.Paint()
        ' The replay begins from the map as Blue left it: column 14 still neutral.
        Assert.Equal(-1, game.EditObj.HisOwner(0).Value(14, 5))

        ' P plays the steps one after the other, each redrawing the map.
        screen.HandleKeyPress(Asc("P"))
        Dim started As Date = Now
        Do While game.EditObj.HisOwner(0).Value(14, 5) = -1 And Now.Subtract(started).TotalSeconds < 20
            System.Threading.Thread.Sleep(150)
            screen.HandleTimer()
        Loop
        Assert.Equal(1, game.EditObj.HisOwner(0).Value(14, 5))
        screen.Paint()
    End Sub

    <Fact>
    Public Sub AnAITurnRunsTheAIToItsEndAndItsUnitsGetTheirOrders()
        Dim game As GameClass = SmallGame(True, 22)
        Dim red As Integer = 1
        game.Data.DontShowAIMove = True
        ' Hexes of value make the AI's areas (RuleVar 357): one in each side's land, Red's unit
        ' east of its own, and a prize in the neutral middle. Land costs 10 AP a hex to cross.
        game.Data.RuleVar(357) = 1
        game.Data.MapObj(0).HexObj(5, 5).VP = 1
        game.Data.MapObj(0).HexObj(18, 5).VP = 1
        game.Data.MapObj(0).HexObj(12, 5).VP = 5
        game.Data.SFTypeObj(0).PowerPts = 3
        game.Data.LandscapeTypeObj(0).MoveCost(0) = 10
        LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        Assert.Equal(-1, game.Data.UnitObj(red).AIGroup)

        ' Blue ends its turn: Red's AI turn starts on the AI thread.
        Dim screen As New GameLoopScreenClass(game, game.FormRef)
        Assert.Equal(1, game.Data.Turn)
        Assert.True(game.Data.InTurn)
        Assert.True(game.AIThreadRunning)

        ' The screen waits for the AI, closes it and asks for the loop again.
        Dim ret As ScreenReturnClass = TickUntilNewScreen(screen)
        Assert.Equal(4, ret.NewScreen)
        Assert.False(game.AIThreadRunning)
        Assert.False(game.AIRunning)
        ' The AI put Red's unit in a group with an area to defend and carried the orders out
        ' (ExecuteAI writes the orders it executed on the unit).
        Assert.Equal(0, game.Data.UnitObj(red).AIGroup)
        Assert.True(game.Data.UnitObj(red).AIDefend > 0)
        Assert.StartsWith("Group =", game.Data.UnitObj(red).TempAIString)

        ' The next loop ends the AI's turn and the round: Blue's login in round 2.
        screen = New GameLoopScreenClass(game, game.FormRef)
        Assert.Equal(2, game.Data.Round)
        Assert.Equal(0, game.Data.Turn)
        Assert.True(FindPart(screen, LOGINTIP) > -1)
    End Sub

    <Fact>
    Public Sub AfterTheLastRegimeTheRoundAdvancesAndProductionSupplyAndReinforcementHaveRun()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        ' Blue's HQ at 3,5 commands its division; a supply depot there makes supply for it.
        ' Infantry needs supply and can carry some.
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 10
        Next
        data.SFTypeObj(0).BasicSupplyNeed = 2
        data.SFTypeObj(0).SupplyCarry = 5
        Dim hq As Integer = AddUnit(data, 0, 3, 5, "Blue HQ")
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(0).HQ = hq
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Supply"
        data.ItemTypeObj(0).IsSupply = True
        data.AddLocType()
        data.LocTypeObj(0).Name = "Depot"
        data.LocTypeObj(0).MaxProd = 100
        data.LocTypeObj(0).ItemGroup(data.ItemTypeObj(0).ItemGroup) = True
        data.AddLoc(3, 5, 0)
        data.MapObj(0).HexObj(3, 5).Location = 0
        data.LocTypeObj(0).PeopleGroup(data.PeopleObj(data.LocObj(0).People).PeopleGroup) = True
        data.ItemTypeObj(0).PeopleGroup(data.PeopleObj(data.LocObj(0).People).PeopleGroup) = True
        data.LocObj(0).HQ = hq
        data.LocObj(0).StructuralPts = data.LocTypeObj(0).StructuralPts
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).ProdPercent(0) = 100
        ' The scenario has no event to call after production.
        data.RuleVar(843) = 0
        game.HandyFunctionsObj.RedimStats()
        Dim log As String = game.AppPath & "logs/autoreinforcelog.txt"

        ' Round 1: Blue, then Red, play their turns.
        LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        Assert.Equal(1, data.Turn)
        If File.Exists(log) Then File.Delete(log)
        Dim supply As Integer = data.UnitObj(hq).Supply

        ' Red ends its turn, the last of the round.
        Dim screen As New GameLoopScreenClass(game, game.FormRef)

        Assert.Equal(2, data.Round)
        Assert.Equal(0, data.Turn)
        Assert.True(FindPart(screen, LOGINTIP) > -1)
        ' Blue's depot produced supply for round 2 at its HQ, the supply system handed supply
        ' down to the division, and the HQs' automatic reinforcement ran (it writes its log).
        Assert.True(data.RegimeObj(0).SProd(0, 2) > 0, "production " & data.RegimeObj(0).SProd(0, 2) & " pts " & game.HandyFunctionsObj.GetProdPtsForLoc(0, 0) & " st " & data.LocTypeObj(0).StructuralPts & " hexloc " & data.MapObj(0).HexObj(3, 5).Location & " reg " & data.MapObj(0).HexObj(3, 5).Regime)
        Assert.True(data.UnitObj(0).SupplyIn > 0, "supply in " & data.UnitObj(0).SupplyIn & " hq " & supply & "/" & data.UnitObj(hq).Supply)
        Assert.True(File.Exists(log))
        Assert.Contains("AUTO-REINFORCE CHECKING FOR Blue HQ", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub WithOneHumanTheHistoryScreenWatchesTheAITurnLive()
        Dim game As GameClass = SmallGame(True, 22)
        game.Data.RuleVar(357) = 1
        game.Data.MapObj(0).HexObj(5, 5).VP = 1
        game.Data.MapObj(0).HexObj(18, 5).VP = 1
        LoginAndStart(New GameLoopScreenClass(game, game.FormRef))

        ' Blue ends its turn: Red's AI starts and, Blue being the only human, the first tick
        ' opens the history screen on Blue's history.
        Dim screen As ScreenClass = New GameLoopScreenClass(game, game.FormRef)
        Assert.True(game.EditObj.TempAIWatch)
        Dim ret As ScreenReturnClass = screen.HandleTimer()
        Assert.Equal(6, ret.NewScreen)
        screen = New HistoryScreenClass(game)
        Assert.Equal(0, game.EditObj.HumanPlayer)
        Assert.False(game.EditObj.TempAIWatch)
        screen.Paint()

        ' It follows the AI until the AI is done, then closes it and hands back to the loop.
        ret = TickUntilNewScreen(screen)
        Assert.Equal(4, ret.NewScreen)
        Assert.False(game.AIThreadRunning)
        Assert.False(game.EditObj.AIMoving)
        screen = New GameLoopScreenClass(game, game.FormRef)
        Assert.Equal(2, game.Data.Round)
        Assert.Equal(0, game.Data.Turn)
        Assert.True(FindPart(screen, LOGINTIP) > -1)
    End Sub

    <Fact>
    Public Sub StartingATurnWhoseScenarioToLoadIsMissingKeepsTheGame()
        ' A scenario event asked for another scenario, and the game was saved and opened where that
        ' file is not: START TURN says so and the game goes on.
        Dim game As GameClass = SmallGame()
        game.Data.LoadGame = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "nosuchscenario.at2")
        Dim ret As ScreenReturnClass = Nothing
        Dim shown As String = RunAnsweringDialogs(Sub() ret = LoginAndStart(New GameLoopScreenClass(game, game.FormRef)))
        Assert.Contains("File could not be found", shown)
        Assert.Equal(4, ret.NewScreen)
        Assert.Equal("Blue", game.Data.RegimeObj(0).Name)
    End Sub

End Class
