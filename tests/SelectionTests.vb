' Tests of the play screen's selection: a map click under an open bottom panel, and the
' map's marks after a move.
Public Class SelectionTests

    ' Regime 0 ("Blue", on turn) owns the 25x25 map and a factory at 4,4; its unit stands at 5,5.
    Private Shared Function ScenarioWithFactory(ByRef unr As Integer) As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.RegimeObj(0).Name = "Blue"
        data.AddSFType()
        data.AddLocType()
        data.LocTypeObj(0).Name = "Factory"
        data.AddLoc(4, 4, 0)
        data.MapObj(0).HexObj(4, 4).Location = 0
        ' Every hex costs 10 AP to enter, and no event runs after a move.
        For i As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(i).MoveCost(0) = 10
        Next
        data.RuleVar(843) = 0
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(x, y).Regime = 0
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        unr = data.AddUnit(5, 5, 0)
        data.UnitObj(unr).Regime = 0
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = 10
        data.SFObj(sf).Ap = 25
        data.Round = 1
        data.Turn = 0
        ' As loading a game does: one move matrix per map.
        ReDim game.EditObj.TempValue(0)
        ReDim game.EditObj.TempValue2(0)
        game.EditObj.TempValue(0) = New MapMatrix2(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        game.EditObj.TempValue2(0) = New MapMatrix2(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        game.HandyFunctionsObj.SetInitialXY(data.Turn)
        game.EditObj.UnitSelected = -1
        game.EditObj.OrderType = 0
        game.CornerX = 0
        game.CornerY = 0
        Return game
    End Function

    ' The pointer goes to hex x, y and clicks it, as a user does.
    Private Shared Sub ClickHex(ByVal screen As ScreenClass, ByVal hx As Integer, ByVal hy As Integer)
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, hx, hy)
        screen.HandleMouseMove(p.X, p.Y)
        screen.HandleMouseClick(p.X, p.Y, 1)
    End Sub

    ' The order bar's button whose tooltip begins with tip.
    Private Shared Function OrderButton(ByVal screen As ScreenClass, ByRef pt As Point, ByVal tip As String) As SubPartClass
        Dim nr As Integer = FindWindow(Of OrderWindowClass)(screen)
        Dim bar As WindowClass = screen.WindowList(nr)
        For i As Integer = 0 To bar.SubPartCounter
            If bar.SubPartList(i).Descript.StartsWith(tip) Then
                pt = New Point(screen.WindowX(nr) + bar.SubPartX(i) + bar.SubPartW(i) \ 2, screen.WindowY(nr) + bar.SubPartY(i) + bar.SubPartH(i) \ 2)
                Return bar.SubPartList(i)
            End If
        Next
        Throw New Exception("no button " & tip)
    End Function

    <Fact>
    Public Sub AClickUnderTheProductionPanelMovesEveryPartToTheClickedHex()
        Dim unr As Integer
        Dim game As GameClass = ScenarioWithFactory(unr)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        Dim b As Point
        ClickHex(screen, 4, 4)
        OrderButton(screen, b, "Production panel")
        screen.HandleMouseClick(b.X, b.Y, 1)
        Assert.Equal(6, game.EditObj.OrderType)

        ClickHex(screen, 5, 5)

        Assert.Equal(5, game.SelectX)
        Assert.Equal(5, game.SelectY)
        Assert.Equal(unr, game.EditObj.UnitSelected)
        ' The side column lists the unit of 5,5, the info bar names 5,5, MOVE is open to the unit,
        ' and the panel keeps the factory.
        Dim side As WindowClass = screen.WindowList(FindWindow(Of PlayMainWindowClass)(screen))
        Dim list As SubPartClass = Nothing
        For i As Integer = 0 To side.SubPartCounter
            If TypeOf side.SubPartList(i) Is ATListSubPartClass Then list = side.SubPartList(i)
        Next
        Assert.Contains("SELECTED UNIT", side.MouseTitle)
        Assert.Equal(unr, list.GetSelect())
        Assert.Contains("(5,5)", game.EditObj.CurrentDescript)
        Dim move As SubPartClass = OrderButton(screen, b, "Move the selected unit")
        Assert.False(GetType(TextButtonPartClass).GetField("Inactive", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(move))
        Assert.Equal(0, game.EditObj.OrderLoc)
        Assert.True(FindWindow(Of ProdWindowClass)(screen) > -1)
    End Sub

    <Fact>
    Public Sub AfterAMoveNoHexStaysMarked()
        Dim unr As Integer
        Dim game As GameClass = ScenarioWithFactory(unr)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 5, 5)
        ' Hexes in reach of the unit, off its path to 7,5.
        Dim hexes() As Point = {New Point(3, 5), New Point(5, 3), New Point(4, 6), New Point(6, 7)}
        Dim bmp As Bitmap = screen.Paint()
        Dim before(hexes.Length - 1) As Color
        For i As Integer = 0 To hexes.Length - 1
            Dim p As Point = HexPixel(Of MapWindowClass)(screen, hexes(i).X, hexes(i).Y)
            before(i) = bmp.GetPixel(p.X, p.Y)
        Next
        Dim b As Point
        OrderButton(screen, b, "Move the selected unit")
        screen.HandleMouseClick(b.X, b.Y, 1)

        ClickHex(screen, 7, 5)

        Assert.Equal(7, game.Data.UnitObj(unr).X)
        bmp = screen.Paint()
        For i As Integer = 0 To hexes.Length - 1
            Dim p As Point = HexPixel(Of MapWindowClass)(screen, hexes(i).X, hexes(i).Y)
            Assert.Equal(before(i), bmp.GetPixel(p.X, p.Y))
        Next
    End Sub

End Class
