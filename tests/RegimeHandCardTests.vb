' Test of the regime's hand of action cards on the research screen, reached from the
' play screen's order bar (code 8) as a user reaches it.
Public Class RegimeHandCardTests

    ' A new event of exec lines, each {type, source, value, source, value, ...}: source 4 a literal
    ' number, 1 the temp var of that number. Returns the event's number.
    Private Shared Function NewEvent(ByVal data As DataClass, ByVal ParamArray lines As Integer()()) As Integer
        data.AddEvent()
        With data.EventObj(data.EventCounter)
            For Each l As Integer() In lines
                .CommandCounter += 1
                ReDim Preserve .CommandList(.CommandCounter)
                .CommandList(.CommandCounter) = New CommandClass(0)
                .CommandList(.CommandCounter).type = 3
                .CommandList(.CommandCounter).Data(0, 1) = Trim(Str(l(0)))
                For i As Integer = 1 To l.GetUpperBound(0) Step 2
                    .CommandList(.CommandCounter).Data(0, 4 + 3 * (i \ 2)) = Trim(Str(l(i)))
                    .CommandList(.CommandCounter).Data(0, 5 + 3 * (i \ 2)) = Trim(Str(l(i + 1)))
                Next
            Next
        End With
        Return data.EventCounter
    End Function

    ' A click on the hand card whose mouse-over text begins with title.
    Private Shared Sub ClickCard(ByVal screen As ScreenClass, ByVal title As String)
        Dim w As WindowClass = screen.WindowList(0)
        Dim r As Rectangle = w.MouseRect(Array.FindIndex(w.MouseText, Function(t) t.StartsWith(title)))
        screen.HandleMouseClick(screen.WindowX(0) + r.X + r.Width \ 2, screen.WindowY(0) + r.Y + r.Height \ 2, 1)
    End Sub

    <Fact>
    Public Sub TheRegimesHandCardsArePlayedFromTheResearchScreen()
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.RuleVar(843) = 0
        data.RegimeObj(0).ResPts = 10
        For Each x As Integer In New Integer() {3, 5}
            data.AddUnit(x, 3, 0)
            data.UnitObj(data.UnitCounter).Regime = 0
            data.UnitObj(data.UnitCounter).Name = "Division " & x
        Next
        ' Offensive costs more than Blue has; Rally (4 PP) sends Blue a message and gives it
        ' Armistice; Sabotage's pre-event marks Division 5 (unit 1), its event keeps its target in
        ' game slot 3; Armistice quits.
        For Each t As String In New String() {"Offensive", "Rally", "Sabotage", "Armistice"}
            data.AddActionCard()
            data.ActionCardObj(data.ActionCardCounter).Title = t
        Next
        data.ActionCardObj(0).PPCost = 11
        data.ActionCardObj(1).PPCost = 4
        data.ActionCardObj(1).ExecuteEvent = NewEvent(data, {2, 4, 0, 4, -1, 4, -1, 4, -1}, {34, 4, 3, 4, 0})
        data.ActionCardObj(2).UnitSelect = True
        data.ActionCardObj(2).PreExecuteEvent = NewEvent(data, {102, 4, 1})
        data.ActionCardObj(2).ExecuteEvent = NewEvent(data, {112, 4, 3, 1, 5})
        data.ActionCardObj(3).ExecuteEvent = NewEvent(data, {154})
        For c As Integer = 0 To 2
            data.RegimeObj(0).AddActionCard(c)
        Next
        StartFirstTurn(game)
        Dim screen As ScreenClass = New PlayScreenClass(game, game.FormRef)
        Assert.Equal(8, ClickTip(screen, "Research: buy new research fields.").NewScreen)
        screen = New SFScreenClass(game, game.FormRef)

        ClickCard(screen, "Offensive")
        Assert.False(TipPart(screen, "Click to play the chosen card").HasValue)

        ClickCard(screen, "Rally")
        Dim ret As ScreenReturnClass = ClickTip(screen, "Click to play the chosen card")
        Assert.True(ret.OpenPopUp)
        Assert.Equal(0, game.EditObj.PopupValue)
        game.EditObj.MyDelegate.Invoke()
        Assert.Equal(6, data.RegimeObj(0).ResPts)
        Assert.Equal(New Integer() {0, 2, 3}, data.RegimeObj(0).ActionCard)

        ' The pop-up Form1 opens lists Division 5; its first choice is clicked.
        ClickCard(screen, "Sabotage")
        ret = ClickTip(screen, "Click to play the chosen card")
        Assert.True(ret.OpenPopUp)
        Assert.Equal(3, game.EditObj.PopupValue)
        Dim popup As New MessagePopUpScreenClass(game, game.FormRef)
        Dim w As WindowClass = popup.WindowList(0)
        Dim i As Integer = Array.FindIndex(w.SubPartList, Function(p) TypeOf p Is ATListSubPartClass)
        Assert.True(popup.HandleMouseClick(popup.WindowX(0) + w.SubPartX(i) + 20, popup.WindowY(0) + w.SubPartY(i) + 24, 1).ClosePopUp)
        game.EditObj.MyDelegate.Invoke()
        Assert.Equal(1, data.GameSlot(3))
        Assert.Equal(1, data.RegimeObj(0).ActionCardCounter)
        Assert.Equal(3, data.RegimeObj(0).ActionCard(1))

        ' Form1's next timer tick leads to the main menu.
        ClickCard(screen, "Armistice")
        ClickTip(screen, "Click to play the chosen card")
        Assert.Equal(1, screen.HandleTimer().NewScreen)
        Assert.NotSame(data, game.Data)
        Assert.False(game.EditObj.DoQuit)
        Assert.True(game.EditObj.ShowInitialMenu)
    End Sub

End Class
