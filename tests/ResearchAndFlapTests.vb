' Tests of research, the troop types, the model designer and the production flap as the play
' screen reaches them: each screen made as Form1's table makes it for the code asked for.
Public Class ResearchAndFlapTests

    ' Regime 0 ("Blue", on turn in round 1) owns the west of the map, regime 1 ("Red") the east.
    Private Shared Function SmallGame() As GameClass
        ' Each call makes a new game and puts a new 25 by 25 DataClass in it; the loops below take
        ' the map's size from that data.
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        ' The new data already has regime 0, which the names below use; this one AddRegime makes
        ' regime 1, Red.
        data.AddRegime()
        data.RegimeObj(0).Name = "Blue"
        data.RegimeObj(1).Name = "Red"
        data.RuleVar(843) = 0
        ' The bounds include MapWidth and MapHeight, and the split at x < 12 gives Blue columns 0
        ' to 11 and Red every column from 12 on.
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                If x < 12 Then data.MapObj(0).HexObj(x, y).Regime = 0 Else data.MapObj(0).HexObj(x, y).Regime = 1
                ' Only regime 0's SeeNow is set, so Blue, the regime on turn, sees every hex.
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        ' Called after the map is owned and seen, so the first turn begins on the finished set-up.
        StartFirstTurn(game)
        Return game
    End Function

    ' A click in the middle of the part whose tooltip is tip, in the first window of type T.
    Private Shared Function Click(Of T As WindowClass)(ByVal screen As ScreenClass, ByVal tip As String) As ScreenReturnClass
        Dim nr As Integer = FindWindow(Of T)(screen)
        Dim w As WindowClass = screen.WindowList(nr)
        For i As Integer = 0 To w.SubPartCounter
            ' The tooltip must match in full, and the first part with it is clicked at its centre
            ' (window origin plus the part's offset plus half its size): a part at 100,40 of 80 by
            ' 20 in a window at 0,0 is clicked at 140,50.
            If w.SubPartList(i).Descript = tip Then
                Return screen.HandleMouseClick(screen.WindowX(nr) + w.SubPartX(i) + w.SubPartW(i) \ 2, screen.WindowY(nr) + w.SubPartY(i) + w.SubPartH(i) \ 2, 1)
            End If
        Next
        ' A missing tooltip fails the test here and names the text, rather than letting a click
        ' land nowhere.
        Throw New Exception("no part " & tip)
    End Function

    ' A click on row 'row' (from 0) of list nr (from 0) of the first window of type T.
    Private Shared Function ClickRow(Of T As WindowClass)(ByVal screen As ScreenClass, ByVal nr As Integer, ByVal row As Integer) As ScreenReturnClass
        Dim wnr As Integer = FindWindow(Of T)(screen)
        Dim w As WindowClass = screen.WindowList(wnr)
        For i As Integer = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is ATListSubPartClass Then
                ' Rows are taken as 16 pixels high with the list's top 16 pixels skipped, and the
                ' click goes to a row's middle, 20 in from the left: row 0 at 24 below the list's
                ' top, row 1 at 40.
                If nr = 0 Then Return screen.HandleMouseClick(screen.WindowX(wnr) + w.SubPartX(i) + 20, screen.WindowY(wnr) + w.SubPartY(i) + 16 * (row + 1) + 8, 1)
                ' Only list parts count toward nr, and nr is passed by value, so counting it down
                ' leaves the caller's value alone.
                nr -= 1
            End If
        Next
        Throw New Exception("no list")
    End Function

    <Fact>
    Public Sub AResearchFieldIsBoughtFromTheOrderBar()
        Dim game As GameClass = SmallGame()
        game.Data.AddResearch()
        game.Data.ResearchObj(0).Name = "Tanks"
        ' A cost of 30 against 50 points: buying Tanks leaves 50 - 30 = 20, as asserted below.
        game.Data.ResearchObj(0).PointCost(0) = 30
        game.Data.RegimeObj(0).ResPts = 50
        Dim screen As ScreenClass = New PlayScreenClass(game, game.FormRef)

        ' The order bar answers with screen code 8, and the test then makes the SFScreenClass for
        ' that code itself.
        Assert.Equal(8, Click(Of OrderWindowClass)(screen, "Research: buy new research fields.").NewScreen)
        screen = New SFScreenClass(game, game.FormRef)
        ' Row 0 of the first list, Tanks, is chosen before the buy button that names it is
        ' clicked.
        ClickRow(Of OldResearchWindowClass)(screen, 0, 0)
        Click(Of OldResearchWindowClass)(screen, "Buy Tanks")

        Assert.True(game.Data.RegimeObj(0).ResField(0))
        Assert.Equal(20, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(3, Click(Of OldResearchWindowClass)(screen, "Back to the map").NewScreen)
    End Sub

    <Fact>
    Public Sub TheSecondPlayScreenOpensResearchAndItsBackReturns()
        Dim game As GameClass = SmallGame()
        Dim screen As ScreenClass = New PlayScreenClass2(game, game.FormRef)
        ' The research tab is header 5 of the strip above the bottom panel.
        Dim bottom As Integer = FindWindow(Of PlayExtraWindowClass2)(screen)
        ' x 440 = 100 * 4 + 40 falls in slot 5 of the strip's 100-pixel headers, 12 pixels above
        ' the bottom panel; code 15 is answered with SFScreenClass2, whose back gives 11, the
        ' second play screen.
        Assert.Equal(15, screen.HandleMouseClick(440, screen.WindowY(bottom) - 12, 1).NewScreen)
        screen = New SFScreenClass2(game, game.FormRef, True)
        Assert.Equal(11, Click(Of PlayResearchWindowClass)(screen, "Back to the map").NewScreen)
    End Sub

    <Fact>
    Public Sub TroopTypesAndTheModelDesignerOpenFromTheDesignPanelAndBackReturnsToIt()
        Dim game As GameClass = SmallGame()
        ' Types are added before the game starts (in a started game AddSFType also grows the
        ' per-round statistics).
        game.Data.Round = 0
        game.Data.AddSFType()
        game.Data.Round = 1
        game.Data.SFTypeObj(0).Name = "Infantry"
        Dim screen As ScreenClass = New PlayScreenClass(game, game.FormRef)
        ' This click puts the design panel on the play screen, where the next click finds
        ' SFDesignWindowClass.
        Click(Of OrderWindowClass)(screen, "Troop type design panel.")

        Assert.Equal(8, Click(Of SFDesignWindowClass)(screen, "All troop types").NewScreen)
        screen = New SFScreenClass(game, game.FormRef)
        Assert.Equal(0, FindWindow(Of SFWindowClass)(screen))
        Assert.Equal(3, Click(Of SFWindowClass)(screen, "Back to the map").NewScreen)
        screen = New PlayScreenClass(game, game.FormRef)
        ' A new play screen still shows the design panel, so the choice of panel is kept outside
        ' the screen object.
        Assert.True(FindWindow(Of SFDesignWindowClass)(screen) > -1)

        Assert.Equal(8, Click(Of SFDesignWindowClass)(screen, "The model designer over the whole screen").NewScreen)
        screen = New SFScreenClass(game, game.FormRef)
        Assert.Equal(0, FindWindow(Of ModelDesignerWindowClass)(screen))
        Assert.Equal(3, Click(Of ModelDesignerWindowClass)(screen, "Back to the map").NewScreen)
        screen = New PlayScreenClass(game, game.FormRef)
        Assert.True(FindWindow(Of SFDesignWindowClass)(screen) > -1)
    End Sub

    ' The rows of the production flap's list.
    Private Shared Function FlapRows(ByVal screen As ScreenClass) As ATListClass
        Dim flap As WindowClass = screen.WindowList(FindWindow(Of ProdFlapWindowClass)(screen))
        For i As Integer = 0 To flap.SubPartCounter
            ' ListObj is a non-public field, so it is read by reflection; GetValue's Object is
            ' converted to ATListClass on return, and Nothing comes back when the flap holds no
            ' list.
            If TypeOf flap.SubPartList(i) Is ATListSubPartClass Then Return GetType(ATListSubPartClass).GetField("ListObj", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(flap.SubPartList(i))
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub TheProductionFlapShowsEveryLocationAndSetsOnesProduction()
        Dim game As GameClass = SmallGame()
        Dim data As DataClass = game.Data
        ' Factories that may make political points: two of Blue, one of Red.
        data.AddLocType()
        data.LocTypeObj(0).Name = "Factory"
        data.LocTypeObj(0).NoHQ = True
        data.LocTypeObj(0).MaxProd = 100
        data.LocTypeObj(0).PeopleGroup(0) = True
        data.LocTypeObj(0).ItemGroup(0) = True
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Political points"
        data.ItemTypeObj(0).PeopleGroup(0) = True
        data.ItemTypeObj(0).ProdWeight = 10
        data.ItemTypeObj(0).IsResPt = True
        ' Towns at x 3 and 8 fall on Blue's side of the x < 12 split and x 15 on Red's, so
        ' locations 0 and 1 belong to Blue and 2 to Red.
        For Each x As Integer In New Integer() {3, 8, 15}
            data.AddLoc(x, 4, 0)
            data.LocObj(data.LocCounter).Name = "Town " & x
            ' Both links are set: AddLoc gives the location its hex, and the hex's Location holds
            ' the location's number.
            data.MapObj(0).HexObj(x, 4).Location = data.LocCounter
        Next
        game.HandyFunctionsObj.RedimStats()
        Dim screen As ScreenClass = New PlayScreenClass(game, game.FormRef)
        Click(Of OrderWindowClass)(screen, "Production panel. Click one of your locations on the map to see its production.")

        ' The flap takes the whole screen, so the map and main windows are gone while it shows.
        Click(Of ProdWindowClass)(screen, "Production of all your locations")
        Assert.Equal(-1, FindWindow(Of MapWindowClass)(screen))
        Assert.Equal(-1, FindWindow(Of PlayMainWindowClass)(screen))
        ' Blue's two locations (ListCount is the highest row index).
        Assert.Equal(1, FlapRows(screen).ListCount)
        ' Row 1's data is location 1, Town 8, Blue's second location.
        Assert.Equal(1, FlapRows(screen).ListData(1))

        ClickRow(Of ProdFlapWindowClass)(screen, 0, 1)
        ClickRow(Of ProdWindowClass)(screen, 0, 0)
        ClickRow(Of ProdWindowClass)(screen, 1, 0)
        Click(Of ProdWindowClass)(screen, "Put Political points on line 1")
        Assert.Equal(0, data.LocObj(1).Production(0))
        Assert.Equal(100, data.LocObj(1).ProdPercent(0))
        Assert.Equal(-1, data.LocObj(0).Production(0))
        ' The flap's row for Town 8 shows the new production without the screen being rebuilt.
        Assert.StartsWith("Political points 100%", FlapRows(screen).ListValue(1))

        Assert.Equal(3, Click(Of ProdFlapWindowClass)(screen, "Back to the map and the production panel").NewScreen)
        screen = New PlayScreenClass(game, game.FormRef)
        ' The production panel and the map are both back on the new play screen.
        Assert.True(FindWindow(Of ProdWindowClass)(screen) > -1)
        Assert.True(FindWindow(Of MapWindowClass)(screen) > -1)
    End Sub

End Class
