' Tests of the screens that Form1's table creates for codes 2, 7 and 9: the scenario editor, the
' events and the statistics, each on a small game made from New DataClass(25, 25).
Public Class EditorScreenTests

    ''' <summary>
    ''' Each test gets its own game, and the new DataClass replaces the data TestGame.NewGame made.
    ''' </summary>
    Private Shared Function SmallGame() As GameClass
        Dim game As GameClass = TestGame.NewGame()
        game.Data = New DataClass(25, 25)
        game.Data.RegimeObj(0).Name = "Blue"
        ' SelectX, SelectY and UnitSelected start at -1; a test that needs a selected hex sets it
        ' itself.
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.UnitSelected = -1
        game.CornerX = 0
        game.CornerY = 0
        Return game
    End Function

    ' The rows a list part shows (its ATListClass).
    Private Shared Function Rows(ByVal part As SubPartClass) As ATListClass
        ' ListObj is private to ATListSubPartClass, so it is read by reflection and the Object is
        ' converted to ATListClass on return. If the field is renamed, GetField returns Nothing
        ' and this line throws.
        Return GetType(ATListSubPartClass).GetField("ListObj", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(part)
    End Function

    ' The list parts of a window, in the order the window made them.
    Private Shared Function Lists(ByVal w As WindowClass) As List(Of SubPartClass)
        Dim l As New List(Of SubPartClass)
        ' SubPartCounter is the last index, so the loop includes it. The tests pick lists by their
        ' position here, which follows SubPartList order.
        For i As Integer = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is ATListSubPartClass Then l.Add(w.SubPartList(i))
        Next
        Return l
    End Function

    ' Clicks item row r of the list part (row 0 is its header, items start one row down).
    Private Shared Function ClickRow(ByVal screen As ScreenClass, ByVal wnr As Integer, ByVal part As SubPartClass, ByVal r As Integer) As ScreenReturnClass
        Dim w As WindowClass = screen.WindowList(wnr)
        ' The part's index in SubPartList is needed to read its SubPartX and SubPartY. A part not
        ' in the window gives -1 and an out-of-range error.
        Dim i As Integer = Array.IndexOf(w.SubPartList, part)
        ' The formula puts each row 16 pixels below the one before and clicks 8 pixels into it, 20
        ' pixels from the left. For r = 1 that is 16 * 2 + 8 = 40 pixels below the part's top.
        Return screen.HandleMouseClick(screen.WindowX(wnr) + w.SubPartX(i) + 20, screen.WindowY(wnr) + w.SubPartY(i) + 16 * (r + 1) + 8, 1)
    End Function

    ' Runs the action while a timer answers each input box it shows with the next of answers.
    Private Shared Sub AnsweringInputBoxes(ByVal answers As String(), ByVal action As Action)
        Dim nextanswer As Integer = 0
        Dim t As New System.Windows.Forms.Timer()
        t.Interval = 100
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   ' Boxes are matched by their window title, and only while
                                   ' answers remain, so any extra box is left unanswered.
                                   If f.Text = "Advanced Tactics : Gold Edition" And nextanswer <= answers.Length - 1 Then
                                       Dim box As TextBox = Nothing
                                       Dim ok As Button = Nothing
                                       For Each c As Control In f.Controls
                                           If TypeOf c Is TextBox Then box = c
                                           ' The ampersand is removed because a caption uses it to
                                           ' mark the access key.
                                           If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = "OK" Then ok = c
                                       Next
                                       ' If the form lacks either control, this tick does nothing
                                       ' and the next tick looks again.
                                       If IsNothing(box) Or IsNothing(ok) Then Exit For
                                       box.Text = answers(nextanswer)
                                       nextanswer += 1
                                       ' PerformClick closes the box, letting the code that opened
                                       ' it go on.
                                       ok.PerformClick()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        action()
        ' The timer is stopped and disposed once action returns, so it answers no later boxes.
        t.Stop()
        t.Dispose()
        ' A box that never opened leaves an answer unused, and the test fails here.
        Assert.Equal(answers.Length, nextanswer)
    End Sub

    <Fact>
    Public Sub EditorBarPencilsPaintALandscapeAndPlaceALocationOnTheMap()
        Dim game As GameClass = SmallGame()
        game.Data.LandscapeTypeObj(0).Name = "Plains"
        game.Data.LandscapeTypeObj(1).Name = "Forest"
        game.Data.AddLocType()
        game.Data.LocTypeObj(0).Name = "Town"
        ' A hex is selected, as in play (MapWindowClass repaints the old selection on a click).
        game.SelectX = 0
        game.SelectY = 0
        Dim screen As New MainEditScreenClass(game, game.FormRef)
        ' The screen is painted once before any click.
        screen.Paint()
        ' FindWindow returns a window index, and the assertion treats -1 as missing.
        Dim bar As Integer = FindWindow(Of EditorBarWindowClass)(screen)
        Assert.True(FindWindow(Of InfoWindowClass)(screen) > -1)

        ' LANDSCAPE is the bar's second button; its list then offers the landscape types.
        screen.HandleMouseClick(screen.WindowX(bar) + 6 + 101 + 40, screen.WindowY(bar) + 20, 1)
        Assert.Equal(1, game.EditObj.PencilType)
        ' The bar's first list shows landscape types by index, so row 1 is type 1 and clicking it
        ' sets PencilData1 to 1.
        Dim values As ATListClass = Rows(Lists(screen.WindowList(bar))(0))
        Assert.Equal("Forest", values.ListName(1))
        ClickRow(screen, bar, Lists(screen.WindowList(bar))(0), 1)
        Assert.Equal(1, game.EditObj.PencilData1)
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, 5, 5)
        Dim ret As ScreenReturnClass = screen.HandleMouseClick(p.X, p.Y, 1)
        ' ret.flag is set by the map click. Only the clicked hex 5,5 changes, and its neighbour
        ' 5,6 keeps type 0.
        Assert.True(ret.flag)
        Assert.Equal(1, game.Data.MapObj(0).HexObj(5, 5).LandscapeType)
        Assert.Equal(0, game.Data.MapObj(0).HexObj(5, 6).LandscapeType)

        ' LOCATION (seventh button) with the first location type; the hex is unowned, so the map asks
        ' for the people and then the name.
        screen.HandleMouseClick(screen.WindowX(bar) + 6 + 6 * 101 + 40, screen.WindowY(bar) + 20, 1)
        Assert.Equal(4, game.EditObj.PencilType)
        Assert.Equal("Town", Rows(Lists(screen.WindowList(bar))(0)).ListName(0))
        p = HexPixel(Of MapWindowClass)(screen, 8, 8)
        ' The answers go in the order the map asks for them: "0" for the people, then the name.
        AnsweringInputBoxes(New String() {"0", "Harbour"}, Sub() screen.HandleMouseClick(p.X, p.Y, 1))
        ' LocCounter 0 means one location, number 0. It is placed on hex 8,8 with type 0, the type
        ' listed first.
        Assert.Equal(0, game.Data.LocCounter)
        Assert.Equal(0, game.Data.MapObj(0).HexObj(8, 8).Location)
        Assert.Equal("Harbour", game.Data.LocObj(0).Name)
        Assert.Equal(0, game.Data.LocObj(0).Type)
        screen.Paint()

        ' Escape returns screen code 1.
        Assert.Equal(1, screen.HandleKeyPress(Keys.Escape).NewScreen)
    End Sub

    <Fact>
    Public Sub EventScreenListsTheEventsAndTheLinesOfTheChosenOne()
        Dim game As GameClass = SmallGame()
        game.Data.AddEvent()
        game.Data.EventObj(0).Name = "Reinforcements"
        game.Data.AddEvent()
        game.Data.EventObj(1).Name = "Victory"
        ' Event 0 keeps the CheckMode AddEvent gives it, which the list shows as TimeCheck; event
        ' 1 gets 4.
        game.Data.EventObj(1).CheckMode = 4
        ' Event 1: if the round is 5, give regime 0 10 production points.
        Dim lines(2) As CommandClass
        For i As Integer = 0 To 2
            lines(i) = New CommandClass(0)
        Next
        lines(0).type = 1
        lines(0).Data(0, 0) = "2" : lines(0).Data(0, 1) = "3"
        lines(0).Data(1, 1) = "3"
        lines(0).Data(2, 0) = "1" : lines(0).Data(2, 1) = "4" : lines(0).Data(2, 2) = "5"
        lines(1).type = 3
        lines(1).Data(0, 1) = "1"
        lines(1).Data(0, 4) = "4" : lines(1).Data(0, 5) = "0"
        lines(1).Data(0, 7) = "4" : lines(1).Data(0, 8) = "10"
        lines(2).type = 2
        game.Data.EventObj(1).CommandList = lines
        ' CommandCounter is the last index of CommandList, so 2 means three lines.
        game.Data.EventObj(1).CommandCounter = 2

        Dim screen As New EventScreenClass(game, game.FormRef)
        screen.Paint()
        Dim wnr As Integer = FindWindow(Of EventWindowClass)(screen)
        Dim events As ATListClass = Rows(Lists(screen.WindowList(wnr))(0))
        ' ListCount is also a last index: 1 for two events.
        Assert.Equal(1, events.ListCount)
        Assert.Contains("Reinforcements", events.ListName(0))
        Assert.Equal("TimeCheck", events.ListValue(0))
        Assert.Contains("Victory", events.ListName(1))
        ' Victory's row carries "3" in ListValue2, matching its three command lines.
        Assert.Equal("3", events.ListValue2(1))

        ' Row 1 is Victory. The repaint that follows fills the window's second list with its
        ' lines.
        ClickRow(screen, wnr, Lists(screen.WindowList(wnr))(0), 1)
        screen.Paint()
        Dim shown As ATListClass = Rows(Lists(screen.WindowList(wnr))(1))
        ' Three lines give ListCount 2. The names are trimmed because the list pads the text
        ' around each line.
        Assert.Equal(2, shown.ListCount)
        Assert.Equal("CHECK CheckRound() = 5", shown.ListName(0).Trim())
        Assert.Equal("EXECUTE ExecGiveRegimePP(RegimeNr = 0, PP = 10)", shown.ListName(1).Trim())
        Assert.Equal("END CHECK", shown.ListName(2).Trim())

        Assert.Equal(1, screen.HandleKeyPress(Keys.Escape).NewScreen)
    End Sub

    <Fact>
    Public Sub StatsScreenShowsTheValuesKeptForEachRegime()
        Dim game As GameClass = SmallGame()
        game.Data.AddRegime()
        game.Data.RegimeObj(1).Name = "Red"
        game.Data.AddSFType()
        game.Data.SFTypeObj(0).Name = "Infantry"
        game.Data.AddItemType()
        game.Data.ItemTypeObj(0).Name = "Rifles"
        ' With RuleVar(650) at 5, the items list gains a row named after regime slot 5 that shows
        ' ExtraStat.
        game.Data.RuleVar(650) = 5
        game.Data.RegimeSlotName(5) = "Victory points"
        ' As the rounds go by: the statistics are sized in round 1 and grown in round 2.
        game.Data.Round = 1
        game.HandyFunctionsObj.RedimStats()
        game.Data.Round = 2
        game.HandyFunctionsObj.RedimStats()
        With game.Data.RegimeObj(0)
            ' The statistics are indexed by type and round. Round 2 holds the values shown first;
            ' SPresent for round 1 is read only after round 1 is chosen.
            .SPresent(0, 2) = 10 : .SLoss(0, 2) = 3 : .SKills(0, 2) = 4
            .SProd(0, 2) = 12 : .ExtraStat(0, 2) = 42
            .SPresent(0, 1) = 13
        End With
        With game.Data.RegimeObj(1)
            .SPresent(0, 2) = 7 : .SLoss(0, 2) = 4 : .SKills(0, 2) = 3
            .SProd(0, 2) = 5 : .ExtraStat(0, 2) = 9
        End With

        Dim screen As New StatsScreenClass(game)
        screen.Paint()
        Dim wnr As Integer = FindWindow(Of StatsWindowClass)(screen)
        ' Lists: regimes, rounds, troops, and the items with the regime slots.
        Dim troops As ATListClass = Rows(Lists(screen.WindowList(wnr))(2))
        Dim items As ATListClass = Rows(Lists(screen.WindowList(wnr))(3))
        Assert.Equal("Infantry", troops.ListName(0))
        ' ListValue, ListValue2 and ListValue3 show SPresent, SLoss and SKills, in that order.
        Assert.Equal({"10", "3", "4"}, {troops.ListValue(0), troops.ListValue2(0), troops.ListValue3(0)})
        Assert.Equal("Rifles", items.ListName(0))
        ' The first items row shows SProd for item type 0, and the slot row shows ExtraStat.
        Assert.Equal("12", items.ListValue(0))
        Assert.Equal("Victory points", items.ListName(1))
        Assert.Equal("42", items.ListValue(1))

        ' Red in the regime list.
        ClickRow(screen, wnr, Lists(screen.WindowList(wnr))(0), 1)
        ' Clicking a regime refills the lists at once, without a Paint.
        troops = Rows(Lists(screen.WindowList(wnr))(2))
        items = Rows(Lists(screen.WindowList(wnr))(3))
        Assert.Equal({"7", "4", "3"}, {troops.ListValue(0), troops.ListValue2(0), troops.ListValue3(0)})
        Assert.Equal({"5", "9"}, {items.ListValue(0), items.ListValue(1)})

        ' Blue again, round 1 in the round list.
        ClickRow(screen, wnr, Lists(screen.WindowList(wnr))(0), 0)
        ClickRow(screen, wnr, Lists(screen.WindowList(wnr))(1), 0)
        Assert.Equal("13", Rows(Lists(screen.WindowList(wnr))(2)).ListValue(0))
        ' The screen paints once more with the new selection.
        screen.Paint()
    End Sub

End Class
