' Tests of the play screen (code 3) as Form1's table creates it: its panels, a click on a hex,
' END TURN on the order bar and the arrow keys.
Public Class PlayScreenTests

    ' A small game in play, built from the program's own classes: regime 0 ("Blue", on turn) owns
    ' the west of a 25x25 map, regime 1 ("Red") the east; one Blue unit stands at 5,5.
    Private Shared Function SmallGame(ByRef unr As Integer) As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.RegimeObj(0).Name = "Blue"
        data.RegimeObj(1).Name = "Red"
        data.RegimeObj(0).ResPts = 120
        data.RegimeObj(0).Red = 40 : data.RegimeObj(0).Green = 40 : data.RegimeObj(0).Blue = 120
        data.RegimeObj(1).Red = 120 : data.RegimeObj(1).Green = 40 : data.RegimeObj(1).Blue = 40
        data.AddSFType()
        data.SFTypeObj(0).Name = "Infantry"
        ' Every hex costs 10 AP to enter, and no event is set to run after a move.
        For i As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(i).MoveCost(0) = 10
        Next
        data.RuleVar(843) = 0
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                If x < 12 Then data.MapObj(0).HexObj(x, y).Regime = 0 Else data.MapObj(0).HexObj(x, y).Regime = 1
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        unr = data.AddUnit(5, 5, 0)
        data.UnitObj(unr).Name = "1st Division"
        data.UnitObj(unr).Regime = 0
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = 10
        data.SFObj(sf).Ap = 25
        data.Round = 1
        data.Turn = 0
        data.InTurn = True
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
        game.EditObj.OrderType = 0
        game.CornerX = 0
        game.CornerY = 0
        Return game
    End Function

    ' The screen pixel inside the order bar's button whose tooltip begins with tip.
    Private Shared Function OrderButton(ByVal screen As ScreenClass, ByVal tip As String) As Point
        Dim nr As Integer = FindWindow(Of OrderWindowClass)(screen)
        Dim bar As WindowClass = screen.WindowList(nr)
        For i As Integer = 0 To bar.SubPartCounter
            If bar.SubPartList(i).Descript.StartsWith(tip) Then
                Return New Point(screen.WindowX(nr) + bar.SubPartX(i) + bar.SubPartW(i) \ 2, screen.WindowY(nr) + bar.SubPartY(i) + bar.SubPartH(i) \ 2)
            End If
        Next
        Assert.True(False, tip)
        Return Nothing
    End Function

    Private Shared Function ColoursIn(ByVal bmp As Bitmap, ByVal r As Rectangle) As Integer
        Dim seen As New HashSet(Of Integer)
        For x As Integer = r.X To r.Right - 1 Step 3
            For y As Integer = r.Y To r.Bottom - 1 Step 3
                seen.Add(bmp.GetPixel(x, y).ToArgb())
            Next
        Next
        Return seen.Count
    End Function

    <Fact>
    Public Sub PlayScreenPaintsAllItsPanelsForAGame()
        Dim unr As Integer
        Dim game As GameClass = SmallGame(unr)
        game.SelectX = 5
        game.SelectY = 5
        game.EditObj.UnitSelected = unr
        ' Layout 1 has the second side column on the left.
        game.EditObj.Layout = 1
        Dim screen As New PlayScreenClass(game, game.FormRef)

        Dim bmp As Bitmap = screen.Paint()

        Assert.Equal(game.ScreenWidth, bmp.Width)
        ' Bottom panel, two side columns, map, info bar, resource bar and order bar.
        Assert.Equal(6, screen.WindowCounter)
        For Each t As Type In New Type() {GetType(PlayExtraWindowClass2), GetType(PlayMainWindowClass), GetType(PlaySecondMainWindowClass), GetType(MapWindowClass), GetType(InfoWindowClass), GetType(ResourceWindowClass), GetType(OrderWindowClass)}
            Dim found As Integer = -1
            For i As Integer = 0 To screen.WindowCounter
                If screen.WindowList(i).GetType() Is t Then found = i
            Next
            Assert.True(found > -1, t.Name)
            ' Each panel drew something of its own (text, frames, buttons) where it sits.
            Assert.True(ColoursIn(bmp, New Rectangle(screen.WindowX(found), screen.WindowY(found), screen.WindowW(found), Math.Min(screen.WindowH(found), bmp.Height - screen.WindowY(found)))) > 1, t.Name)
        Next
    End Sub

    <Fact>
    Public Sub AHistoricalCounterWithoutPowerIsDrawnWithItsPowerBar()
        Dim unr As Integer
        Dim game As GameClass = SmallGame(unr)
        ' Historical counters (rule 344, hidden mode 2) with the power bar of rule 847, for a unit
        ' whose troops have no power points: its power and its starting power are both 0.
        game.Data.RuleVar(344) = 1
        game.Data.RuleVar(847) = 1
        game.EditObj.HideUnit = 2
        game.Data.AddHistoricalUnit()
        game.Data.UnitObj(unr).Historical = 0
        game.Data.SFTypeObj(0).PowerPts = 0

        Dim screen As New PlayScreenClass(game, game.FormRef)

        Assert.Equal(game.ScreenWidth, screen.Paint().Width)
    End Sub

    <Fact>
    Public Sub ClickOnAHexSelectsItAndItsUnitAndTheSideColumnShowsTheUnit()
        Dim unr As Integer
        Dim game As GameClass = SmallGame(unr)
        ' As the game loop does when it starts the turn and opens this screen.
        game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        screen.Paint()
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, 5, 5)

        Dim ret As ScreenReturnClass = screen.HandleMouseClick(p.X, p.Y, 1)

        Assert.True(ret.flag)
        Assert.Equal(5, game.SelectX)
        Assert.Equal(5, game.SelectY)
        Assert.Equal(unr, game.EditObj.UnitSelected)
        ' The side column lists the hex's units with the selected one chosen, and shows it below.
        Dim side As WindowClass = screen.WindowList(FindWindow(Of PlayMainWindowClass)(screen))
        Dim list As SubPartClass = Nothing
        For i As Integer = 0 To side.SubPartCounter
            If TypeOf side.SubPartList(i) Is ATListSubPartClass Then list = side.SubPartList(i)
        Next
        Assert.NotNull(list)
        Assert.Equal(unr, list.GetSelect())
        Assert.Contains("SELECTED UNIT", side.MouseTitle)
        screen.Paint()
    End Sub

    <Fact>
    Public Sub EndTurnOnTheOrderBarHandsTheTurnToTheGameLoop()
        Dim unr As Integer
        Dim game As GameClass = SmallGame(unr)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        Dim b As Point = OrderButton(screen, "End your turn")
        Dim ret As ScreenReturnClass = screen.HandleMouseClick(b.X, b.Y, 1)

        Assert.Equal(4, ret.NewScreen)
        Assert.False(ret.OpenPopUp)
        ' The turn is still marked as being played, which tells the game loop to end it.
        Assert.True(game.Data.InTurn)
    End Sub

    <Fact>
    Public Sub MoveOrderShowsTheReachableHexesAndAClickMovesTheUnitThere()
        Dim unr As Integer
        Dim game As GameClass = SmallGame(unr)
        game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, 5, 5)
        screen.HandleMouseClick(p.X, p.Y, 1)
        Dim b As Point = OrderButton(screen, "Move the selected unit")
        screen.HandleMouseClick(b.X, b.Y, 1)

        Assert.Equal(1, game.EditObj.OrderType)
        Assert.Equal(unr, game.EditObj.OrderUnit)
        ' 25 AP at 10 a hex: two hexes away is within reach, three is not.
        Assert.Equal(20, game.EditObj.TempValue(0).Value(7, 5))
        Assert.Equal(9999, game.EditObj.TempValue(0).Value(8, 5))

        p = HexPixel(Of MapWindowClass)(screen, 7, 5)
        screen.HandleMouseClick(p.X, p.Y, 1)

        Assert.Equal(7, game.Data.UnitObj(unr).X)
        Assert.Equal(5, game.Data.UnitObj(unr).Y)
        Assert.Equal(5, game.Data.SFObj(game.Data.UnitObj(unr).SFList(0)).Ap)
        Assert.Equal(unr, game.Data.MapObj(0).HexObj(7, 5).UnitList(0))
        Assert.Equal(-1, game.Data.MapObj(0).HexObj(5, 5).UnitCounter)
        Assert.Equal(0, game.EditObj.OrderType)
        screen.Paint()
    End Sub

    <Fact>
    Public Sub AttackOnANeighbouringEnemyHexStartsTheBattle()
        Dim unr As Integer
        Dim game As GameClass = SmallGame(unr)
        Dim enemy As Integer = game.Data.AddUnit(6, 5, 0)
        game.Data.UnitObj(enemy).Name = "Red Guard"
        game.Data.UnitObj(enemy).Regime = 1
        Dim sf As Integer = game.Data.AddSF(enemy)
        game.Data.SFObj(sf).Type = 0
        game.Data.SFObj(sf).Qty = 5
        game.Data.RegimeObj(0).RegimeRel(1) = 0
        game.Data.RegimeObj(1).RegimeRel(0) = 0
        game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, 5, 5)
        screen.HandleMouseClick(p.X, p.Y, 1)
        Dim b As Point = OrderButton(screen, "Attack with the selected unit")

        screen.HandleMouseClick(b.X, b.Y, 1)
        p = HexPixel(Of MapWindowClass)(screen, 6, 5)
        screen.HandleMouseClick(p.X, p.Y, 1)

        Assert.Equal(2, game.EditObj.OrderType)
        Assert.Equal(6, game.EditObj.TargetX)
        Assert.Equal(5, game.EditObj.TargetY)
        Assert.Equal(unr, game.EditObj.TempUnitList.unr(0))
        ' STRIKE (the same button) starts the countdown; the map's timer then opens the battle.
        screen.HandleMouseClick(b.X, b.Y, 1)
        Assert.True(game.EditObj.BattleTimerActive)
        Threading.Thread.Sleep(1100)
        Dim ret As ScreenReturnClass = screen.HandleTimer()
        Assert.Equal(5, ret.NewScreen)
        Assert.NotNull(game.TempCombat)
    End Sub

    <Fact>
    Public Sub MinimapOnTheOrderBarCentresTheMapWhereItIsClicked()
        Dim unr As Integer
        Dim game As GameClass = SmallGame(unr)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        Dim b As Point = OrderButton(screen, "Switch between the map")

        screen.HandleMouseClick(b.X, b.Y, 1)

        Dim nr As Integer = FindWindow(Of BigMiniMapWindowClass)(screen)
        Assert.True(nr > -1)
        Assert.Equal(-1, FindWindow(Of MapWindowClass)(screen))
        ' A click on the lower right of the minimap moves the view there.
        screen.HandleMouseClick(screen.WindowX(nr) + screen.WindowW(nr) * 3 \ 4, screen.WindowY(nr) + screen.WindowH(nr) * 3 \ 4, 1)
        Assert.True(game.CornerX > 0)
        Assert.True(game.CornerY > 0)
        ' MAP brings the map and the side column back.
        screen.HandleMouseClick(b.X, b.Y, 1)
        Assert.True(FindWindow(Of MapWindowClass)(screen) > -1)
        Assert.True(FindWindow(Of PlayMainWindowClass)(screen) > -1)
        Assert.Equal(-1, FindWindow(Of BigMiniMapWindowClass)(screen))
        screen.Paint()
    End Sub

    <Fact>
    Public Sub ArrowKeysAndTheScreenEdgeScrollTheMap()
        Dim unr As Integer
        Dim game As GameClass = SmallGame(unr)
        Dim screen As New PlayScreenClass(game, game.FormRef)

        screen.HandleKeyPress(Keys.Right)
        screen.HandleKeyPress(Keys.Down)

        Assert.Equal(2, game.CornerX)
        Assert.Equal(2, game.CornerY)
        screen.HandleKeyPress(Keys.Left)
        Assert.Equal(0, game.CornerX)

        ' The pointer at the screen's right edge: Form1 sets ScrollDir, the map's timer scrolls once.
        game.EditObj.ScrollDir = 2
        screen.HandleTimer()
        Assert.Equal(2, game.CornerX)
        Assert.Equal(0, game.EditObj.ScrollDir)
    End Sub

End Class
