' Tests of the event actions added for issue 9, run as a scenario's event runs them: a command line
' in an event, carried out by EventRelatedObj.ExecuteExec.
Public Class EventTests

    ' A new event holding one command of exec type `typ`, its parameters given as literal numbers
    ' (source 4), as the scenario editor stores them. Returns the event's number.
    Private Function AddEventLine(ByVal game As GameClass, ByVal typ As Integer, ByVal datastring As String, ByVal ParamArray values() As Integer) As Integer
        game.Data.AddEvent()
        Dim ev As EventClass = game.Data.EventObj(game.Data.EventCounter)
        ev.CommandCounter = 0
        ev.CommandList(0) = New CommandClass(0)
        ev.CommandList(0).Data(0, 1) = Trim(Str(typ))
        For i As Integer = 0 To values.GetUpperBound(0)
            ev.CommandList(0).Data(0, 4 + i * 3) = "4"
            ev.CommandList(0).Data(0, 5 + i * 3) = Trim(Str(values(i)))
        Next
        ev.CommandList(0).DataString = datastring
        Return game.Data.EventCounter
    End Function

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

End Class
