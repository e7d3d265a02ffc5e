' Tests of the map's layers: the history replay's picture and the play screen's supply
' layer.
Public Class ReplayAndSupplyLayerTests

    ' Two human regimes on a 16x10 map as the set-up's START leaves it (round 0): Blue (0) owns the
    ' columns west of 5 with its division at 2,2, Red (1) the rest with its division at 7,7. Every
    ' hex costs 10 AP to enter, and no event runs after a move.
    Private Shared Function TwoRegimes() As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(16, 10)
        game.Data = data
        data.AddRegime()
        data.AddSFType()
        data.SFTypeObj(0).ApMod = 1
        data.LandscapeTypeObj(0).MoveCost(0) = 10
        data.RuleVar(843) = 0
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = If(x < 5, 0, 1)
            Next
        Next
        For Each pos As Point In {New Point(2, 2), New Point(7, 7)}
            Dim unr As Integer = data.AddUnit(pos.X, pos.Y, 0)
            data.UnitObj(unr).Regime = If(pos.X < 5, 0, 1)
            Dim sf As Integer = data.AddSF(unr)
            data.SFObj(sf).Type = 0
            data.SFObj(sf).Qty = 10
            data.SFObj(sf).Rdn = 100
        Next
        game.HandyFunctionsObj.RedimStats()
        game.EditObj.AutoSave = False
        ' As loading a game does: one move matrix per map.
        ReDim game.EditObj.TempValue(0)
        game.EditObj.TempValue(0) = New MapMatrix2(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        game.EditObj.UnitSelected = -1
        Return game
    End Function

    ' LOGIN then START TURN in the game loop window, as the human on turn does.
    Private Shared Function LoginAndStart(ByVal game As GameClass) As ScreenReturnClass
        Return GameLoopTests.LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
    End Function

    ' The pointer goes to hex x, y of the map and clicks it.
    Private Shared Sub ClickHex(ByVal screen As ScreenClass, ByVal hx As Integer, ByVal hy As Integer)
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, hx, hy)
        screen.HandleMouseMove(p.X, p.Y)
        screen.HandleMouseClick(p.X, p.Y, 1)
    End Sub

    ' True when the painted screen shows a counter on hex x, y: the middle of the hex holds more
    ' than the one colour of its ground.
    Private Shared Function ShowsCounter(ByVal screen As ScreenClass, ByVal hx As Integer, ByVal hy As Integer) As Boolean
        Dim bmp As Bitmap = screen.Paint()
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, hx, hy)
        Dim seen As New HashSet(Of Integer)
        For x As Integer = p.X - 12 To p.X + 12
            For y As Integer = p.Y - 8 To p.Y + 14
                seen.Add(bmp.GetPixel(x, y).ToArgb())
            Next
        Next
        Return seen.Count > 1
    End Function

    <Fact>
    Public Sub TheReplayShowsAnotherRegimesMoveFromItsOldHexToItsNewOne()
        Dim game As GameClass = TwoRegimes()
        ' Round 1: Blue plays and ends its turn; Red moves its division from 7,7 to 8,7.
        LoginAndStart(game)
        LoginAndStart(game)
        Dim play As New PlayScreenClass(game, game.FormRef)
        ClickHex(play, 7, 7)
        ClickTip(play, "Move the selected unit")
        ClickHex(play, 8, 7)
        Assert.Equal(8, game.Data.UnitObj(1).X)

        ' Red ends its turn; Blue starts round 2 with the history replay.
        game.EditObj.StartWithHistory = True
        Assert.Equal(6, LoginAndStart(game).NewScreen)
        Dim screen As New HistoryScreenClass(game)

        Assert.True(ShowsCounter(screen, 7, 7))
        Assert.False(ShowsCounter(screen, 8, 7))
        ' P plays the steps to the last.
        screen.HandleKeyPress(Asc("P"))
        For i As Integer = 1 To 20
            Threading.Thread.Sleep(150)
            screen.HandleTimer()
        Next
        Assert.False(ShowsCounter(screen, 7, 7))
        Assert.True(ShowsCounter(screen, 8, 7))
    End Sub

    <Fact>
    Public Sub TheSupplyLayerGivesAHexsSupplyDistanceAndARightClickTracesItsPath()
        Dim game As GameClass = TwoRegimes()
        ' Supply moves as movement type RuleVar(99), at 10 AP a hex; penalties begin above 10 and 20 AP.
        game.Data.LandscapeTypeObj(0).MoveCost(game.Data.RuleVar(99)) = 10
        game.Data.RuleVar(51) = 10
        game.Data.RuleVar(52) = 20
        LoginAndStart(game)
        Dim play As New PlayScreenClass(game, game.FormRef)
        ClickHex(play, 2, 2)
        ClickTip(play, "Switch the supply layer")

        ' 2,5 lies three hexes of 10 AP south of Blue's division.
        Dim p As Point = HexPixel(Of MapWindowClass)(play, 2, 5)
        play.HandleMouseMove(p.X, p.Y)
        Assert.StartsWith("30ap/250, 50% supply penalty,", game.EditObj.CurrentDescript)
        Dim q As Point = HexPixel(Of MapWindowClass)(play, 2, 4)
        Dim before As Color = play.Paint().GetPixel(q.X, q.Y)
        play.HandleMouseClick(p.X, p.Y, 2)
        Dim path As String = ""
        For i As Integer = 0 To game.EditObj.SupplyPath.counter
            path &= game.EditObj.SupplyPath.coord(i).x & "," & game.EditObj.SupplyPath.coord(i).y & " "
        Next
        Assert.Equal("2,5 2,4 2,3 ", path)
        Assert.NotEqual(before, play.Paint().GetPixel(q.X, q.Y))
    End Sub

End Class
