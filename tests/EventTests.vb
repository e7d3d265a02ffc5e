' Tests of a scenario's events, built as the event editor stores them: an event added by
' DataClass.AddEvent holding command lines (1 check, 2 end of check, 3 exec) whose items name their
' source (4 = a literal number), run by EventRelatedClass as the game runs it.
Public Class EventTests

    ' Every event run (DoCheckSpecificEvent) clears EditObj.RemoveReinforce(0 To 99), which EditClass
    ' declares but never allocates, so it throws before any command; the tests that run events wait
    ' for EditClass.New to allocate it (ReDim RemoveReinforce(99)) and pass once it does.
    ' A new command line of the given kind (1 check, 2 end check, 3 exec) at the end of the event.
    Private Function AddLine(ByVal ev As EventClass, ByVal kind As Integer) As CommandClass
        ev.CommandCounter += 1
        ReDim Preserve ev.CommandList(ev.CommandCounter)
        ev.CommandList(ev.CommandCounter) = New CommandClass(0)
        ev.CommandList(ev.CommandCounter).type = kind
        Return ev.CommandList(ev.CommandCounter)
    End Function

    ' An exec line of exec type `typ`, its parameters literal numbers (source 4).
    Private Sub AddExec(ByVal ev As EventClass, ByVal typ As Integer, ByVal datastring As String, ByVal ParamArray values() As Integer)
        Dim line As CommandClass = AddLine(ev, 3)
        line.Data(0, 1) = Trim(Str(typ))
        For i As Integer = 0 To values.GetUpperBound(0)
            line.Data(0, 4 + i * 3) = "4"
            line.Data(0, 5 + i * 3) = Trim(Str(values(i)))
        Next
        line.DataString = datastring
    End Sub

    ' A check line: check type `checkType` (one with no parameters) compared with a literal number
    ' by `op` (1 greater, 2 smaller, 3 same); the lines up to the next end check run only if it holds.
    Private Sub AddCheck(ByVal ev As EventClass, ByVal checkType As Integer, ByVal op As Integer, ByVal value As Integer)
        Dim line As CommandClass = AddLine(ev, 1)
        line.Data(0, 0) = "2"
        line.Data(0, 1) = Trim(Str(checkType))
        line.Data(1, 1) = Trim(Str(op))
        line.Data(2, 0) = "1"
        line.Data(2, 1) = "4"
        line.Data(2, 2) = Trim(Str(value))
    End Sub

    ' A new event (number EventCounter) with the given trigger.
    Private Function NewEvent(ByVal game As GameClass, ByVal name As String, ByVal trigger As Integer) As EventClass
        game.Data.AddEvent()
        game.Data.EventObj(game.Data.EventCounter).Name = name
        game.Data.EventObj(game.Data.EventCounter).CheckMode = trigger
        Return game.Data.EventObj(game.Data.EventCounter)
    End Function

    ' A new event holding one exec line; returns its number.
    Private Function AddEventLine(ByVal game As GameClass, ByVal typ As Integer, ByVal datastring As String, ByVal ParamArray values() As Integer) As Integer
        AddExec(NewEvent(game, "New Event", TriggerType.TimeCheck), typ, datastring, values)
        Return game.Data.EventCounter
    End Function

    ' Regime 0 (human, on turn in round 1) and regime 1.
    Private Function TwoRegimeGame() As GameClass
        Dim game As GameClass = TestGame.NewGame()
        game.Data.AddRegime()
        game.Data.Round = 1
        game.Data.Turn = 0
        game.HandyFunctionsObj.RedimStats()
        Return game
    End Function

    <Fact>
    Public Sub AnEventWhoseCheckHoldsRunsItsCommandsAndOneWhoseCheckFailsDoesNot()
        Dim game As GameClass = TwoRegimeGame()
        ' The unit that ExecAddUnit copies: predefined unit 3, off the map, one sub formation.
        game.Data.AddSFType()
        Dim template As Integer = game.Data.AddUnit(-1, -1, 0)
        game.Data.UnitObj(template).PreDef = 3
        Dim sf As Integer = game.Data.AddSF(template)
        game.Data.SFObj(sf).Type = 0
        game.Data.SFObj(sf).Qty = 10
        Dim units As Integer = game.Data.UnitCounter
        Assert.Equal(1, CInt(game.Data.RuleVar(79)))

        ' "If the turn is regime 0's": a message to regime 1, rule 79 off, unit 3 placed at 5,5 for
        ' regime 1, hex 7,7 to regime 1.
        Dim holds As EventClass = NewEvent(game, "Reinforcements", TriggerType.TimeCheck)
        AddCheck(holds, 1, 3, 0)
        AddExec(holds, 11, "Reinforcements have arrived.", 1, -1, 0, -1)
        AddExec(holds, 31, "", 79, 0, 0)
        AddExec(holds, 6, "Relief Column", 3, 5, 5, 1)
        AddExec(holds, 174, "", 7, 7, 1)
        AddLine(holds, 2)
        ' "If the turn is regime 1's": the same kinds of commands, none of which may run.
        Dim fails As EventClass = NewEvent(game, "Counterattack", TriggerType.TimeCheck)
        AddCheck(fails, 1, 3, 1)
        AddExec(fails, 11, "Counterattack!", 0, -1, 0, -1)
        AddExec(fails, 174, "", 8, 8, 1)
        AddLine(fails, 2)

        game.EventRelatedObj.DoCheckEvents(TriggerType.TimeCheck)

        Assert.Equal(0, game.Data.RegimeObj(1).MessCounter)
        Assert.Equal("Reinforcements have arrived.", game.Data.RegimeObj(1).MessString(0))
        Assert.Equal(0, CInt(game.Data.RuleVar(79)))
        Assert.Equal(units + 1, game.Data.UnitCounter)
        Dim added As UnitClass = game.Data.UnitObj(game.Data.UnitCounter)
        Assert.Equal("Relief Column", added.Name)
        Assert.Equal(1, added.Regime)
        Assert.Equal(5, added.X)
        Assert.Equal(5, added.Y)
        Assert.Equal(0, added.SFCount)
        Assert.Equal(1, game.Data.MapObj(0).HexObj(7, 7).Regime)

        Assert.Equal(-1, game.Data.RegimeObj(0).MessCounter)
        Assert.Equal(-1, game.Data.MapObj(0).HexObj(8, 8).Regime)
    End Sub

    <Fact>
    Public Sub ALoginEventRunsWhenTheRegimeLogsIn()
        Dim game As GameClass = TwoRegimeGame()
        Dim login As EventClass = NewEvent(game, "Briefing", TriggerType.Login)
        AddExec(login, 11, "Orders for today.", 0, -1, 0, -1)
        Dim other As EventClass = NewEvent(game, "Turn start", TriggerType.TimeCheck)
        AddExec(other, 174, "", 8, 8, 1)
        Dim w As New GameLoopMainWindowClass(game)
        w.EnterTurn()
        Assert.Equal(-1, game.Data.RegimeObj(0).MessCounter)

        ' Enter presses LOGIN (no passwords, no PBEM).
        w.HandleKeyPress(Keys.Enter)

        Assert.Equal(0, game.Data.RegimeObj(0).MessCounter)
        Assert.Equal("Orders for today.", game.Data.RegimeObj(0).MessString(0))
        Assert.Equal(-1, game.Data.MapObj(0).HexObj(8, 8).Regime)
    End Sub

    <Fact>
    Public Sub AQuestionIsShownWithItsAnswersAndTheChosenAnswerRunsItsEvent()
        Dim game As GameClass = TwoRegimeGame()
        ' Event 0 asks regime 0 a question: a message whose lines "*answer@event" are answers that
        ' run that event; event 1 (accept) sets game slot 4, event 2 (refuse) game slot 5.
        Dim ask As EventClass = NewEvent(game, "Peace offer", TriggerType.TimeCheck)
        AddExec(ask, 2, "Peace offer#The enemy offers peace. Do you accept?#*Accept@1#*Refuse@2", 0, -1, -1, -1)
        AddExec(NewEvent(game, "Accept", TriggerType.TimeCheck), 112, "", 4, 1)
        AddExec(NewEvent(game, "Refuse", TriggerType.TimeCheck), 112, "", 5, 1)
        game.EventRelatedObj.DoCheckSpecificEvent(0)
        Dim w As New GameLoopMainWindowClass(game)

        ' As START TURN does when the regime has messages.
        w.ViewMessage()

        ' The answer buttons, one per answer, in the order of the answers; Refuse is clicked.
        Dim answers As New System.Collections.Generic.List(Of Integer)
        For i As Integer = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is ButtonPartClass Then answers.Add(i)
        Next
        Assert.Equal(2, answers.Count)
        Dim refuse As Integer = answers(1)
        Dim ret As WindowReturnClass = w.HandleMouseClick(w.SubPartX(refuse) + w.SubPartW(refuse) \ 2, w.SubPartY(refuse) + w.SubPartH(refuse) \ 2, 1)

        Assert.Equal(1, game.Data.GameSlot(5))
        Assert.Equal(-1, game.Data.GameSlot(4))
        ' The last message answered, the turn starts: the play screen.
        Assert.True(game.Data.InTurn)
        Assert.Equal(3, ret.CommandType(0))
        Assert.Equal(3, ret.CommandData(0))
    End Sub

    <Fact>
    Public Sub ExecLoadLoadsTheNextScenarioWhenTheMessageIsAcknowledged()
        Dim game As GameClass = TwoRegimeGame()
        ' The next scenario, saved as the program saves scenarios, in the scenarios folder.
        Dim folder As String = System.IO.Path.Combine(game.AppPath, "scenarios")
        System.IO.Directory.CreateDirectory(folder)
        Dim file As String = System.IO.Path.Combine(folder, "eventtests_next.at2")
        ' Product 2 marks a file of this edition: loading ends the program for products 0 and 1.
        Dim nextScenario As New DataClass(12, 12)
        nextScenario.Product = 2
        nextScenario.Description = "The second battle."
        nextScenario.serialize(file)
        game.HandyFunctionsObj.ZipFile(file)
        Try
            Assert.True(System.IO.File.Exists(game.AppPath & "scenarios\eventtests_next.at2"))
            Dim ending As EventClass = NewEvent(game, "Victory", TriggerType.TimeCheck)
            AddExec(ending, 11, "Victory! On to the next battle.", 0, -1, 0, -1)
            AddExec(ending, 7, "eventtests_next.at2")
            game.EventRelatedObj.DoCheckEvents(TriggerType.TimeCheck)
            Dim w As New GameLoopMainWindowClass(game)
            w.ViewMessage()

            ' Enter presses Acknowledge on the last message.
            Dim ret As WindowReturnClass = w.HandleKeyPress(Keys.Enter)

            Assert.Equal("The second battle.", game.Data.Description)
            Assert.Equal(12, game.Data.MapObj(0).MapWidth)
            Assert.Equal(0, game.Data.Round)
            Assert.Equal(3, ret.CommandType(0))
            Assert.Equal(4, ret.CommandData(0))
        Finally
            System.IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AddHistoricalUnitAddsANamedHistoricalUnit()
        Dim game As GameClass = TestGame.NewGame()
        Dim before As Integer = game.Data.HistoricalUnitCounter
        Dim enr As Integer = AddEventLine(game, 110, "Guards Corps")

        game.EventRelatedObj.ExecuteExec(enr, 0)

        Assert.Equal(before + 1, game.Data.HistoricalUnitCounter)
        Assert.Equal("Guards Corps", game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name)
        Assert.True(game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).ID > 0)
    End Sub

    <Fact>
    Public Sub RemoveHistoricalUnitRemovesItAndItsUnitsLoseIt()
        Dim game As GameClass = TestGame.NewGame()
        game.Data.AddHistoricalUnit()
        game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name = "Panzer Group"
        Dim his As Integer = game.Data.HistoricalUnitCounter
        Dim unr As Integer = game.Data.AddUnit(3, 4, 0)
        game.Data.UnitObj(unr).Historical = his
        Dim enr As Integer = AddEventLine(game, 111, "Panzer Group")

        game.EventRelatedObj.ExecuteExec(enr, 0)

        Assert.Equal(his - 1, game.Data.HistoricalUnitCounter)
        Assert.Equal(-1, game.Data.UnitObj(unr).Historical)
    End Sub

    <Fact>
    Public Sub ChangeDateMakesTheCurrentRoundShowTheNewDate()
        Dim game As GameClass = TestGame.NewGame()
        game.Data.StartData = New Date(1941, 6, 22)
        game.Data.AlternateRound = 7
        game.Data.Round = 3
        Dim enr As Integer = AddEventLine(game, 153, "", 1, 8, 1944)

        game.EventRelatedObj.ExecuteExec(enr, 0)

        ' The date the game shows for the round, as the event checks read it.
        Assert.Equal(1, game.EventRelatedObj.CheckDay(0, 0, 0, 0))
        Assert.Equal(8, game.EventRelatedObj.CheckMonth(0, 0, 0, 0))
        Assert.Equal(1944, game.EventRelatedObj.CheckYear(0, 0, 0, 0))
    End Sub

    ' A unit of regime 0 at 5,5 with one sub formation of 10 troops of type 0 at morale 40.
    Private Function UnitAt55(ByVal game As GameClass) As Integer
        game.Data.AddSFType()
        Dim unr As Integer = game.Data.AddUnit(5, 5, 0)
        game.Data.UnitObj(unr).Regime = 0
        Dim sf As Integer = game.Data.AddSF(unr)
        game.Data.SFObj(sf).Type = 0
        game.Data.SFObj(sf).Qty = 10
        game.Data.SFObj(sf).Mor = 40
        Return unr
    End Function

    <Fact>
    Public Sub SetBaseMoraleGivesARegimeWithoutOneABaseMoraleAndLeavesItsTroops()
        Dim game As GameClass = TwoRegimeGame()
        Dim unr As Integer = UnitAt55(game)
        Assert.Equal(0, game.Data.RegimeObj(0).BaseMorale)

        ' As exec 42 runs it (a handler that throws would stop at the event's error message box).
        game.EventRelatedObj.ExecSetBaseMorale(0, 50, 0, 0, "")

        Assert.Equal(50, game.Data.RegimeObj(0).BaseMorale)
        Assert.Equal(40, game.Data.SFObj(game.Data.UnitObj(unr).SFList(0)).Mor)
    End Sub

    <Fact>
    Public Sub ChangeUnitRegimeTakesTheHexTheUnitStandsOn()
        Dim game As GameClass = TwoRegimeGame()
        Dim unr As Integer = UnitAt55(game)
        Dim enr As Integer = AddEventLine(game, 133, "", unr, 1)

        game.EventRelatedObj.ExecuteExec(enr, 0)

        Assert.Equal(1, game.Data.UnitObj(unr).Regime)
        Assert.Equal(1, game.Data.MapObj(0).HexObj(5, 5).Regime)
        Assert.Equal(-1, game.Data.MapObj(0).HexObj(1, 0).Regime)
    End Sub

End Class
