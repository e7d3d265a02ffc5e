' Tests of the order bar's NEXT and PREV: they step through the units of the regime on
' turn that have not moved, selecting each one's hex with the map centred on it.
Public Class NextUnitTests

    Private Const NEXTTIP As String = "Select the next unit that has not moved"
    Private Const PREVTIP As String = "Select the previous unit that has not moved"

    ' Blue logs in and starts its turn with nothing selected; the play screen it then reaches.
    Private Shared Function StartTurn(ByVal game As GameClass) As PlayScreenClass
        game.HandyFunctionsObj.RedimStats()
        game.EditObj.AutoSave = False
        ReDim game.EditObj.TempValue(0)
        game.EditObj.TempValue(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        game.EditObj.UnitSelected = -1
        GameLoopTests.LoginAndStart(New GameLoopScreenClass(game, game.FormRef))
        Return New PlayScreenClass(game, game.FormRef)
    End Function

    <Fact>
    Public Sub NextAndPrevStepThroughTheUnitsThatHaveNotMovedAndSkipTheMovedOne()
        ' Blue alone on a 40x30 map with divisions 0, 1 and 2 far apart; every hex costs 10 AP.
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(40, 30)
        game.Data = data
        data.AddSFType()
        data.SFTypeObj(0).ApMod = 1
        data.LandscapeTypeObj(0).MoveCost(0) = 10
        data.RuleVar(843) = 0
        For Each pos As Point In {New Point(3, 3), New Point(20, 15), New Point(36, 26)}
            Dim sf As Integer = data.AddSF(data.AddUnit(pos.X, pos.Y, 0))
            data.SFObj(sf).Type = 0
            data.SFObj(sf).Qty = 10
            data.SFObj(sf).Rdn = 100
        Next
        Dim play As PlayScreenClass = StartTurn(game)
        Dim side As WindowClass = play.WindowList(FindWindow(Of PlayMainWindowClass)(play))

        ' NEXT with nothing selected takes division 0, which then moves.
        ClickTip(play, NEXTTIP)
        ClickTip(play, "Move the selected unit")
        ClickHex(play, 4, 3)
        Assert.True(data.UnitObj(0).DidMove)

        ' Each step selects the unit's hex, shown on the map and in the side column.
        Dim tips() As String = {NEXTTIP, NEXTTIP, NEXTTIP, PREVTIP, PREVTIP}
        Dim units() As Integer = {1, 2, 1, 2, 1}
        For i As Integer = 0 To 4
            ClickTip(play, tips(i))
            Assert.Equal(units(i), game.EditObj.UnitSelected)
            Assert.Equal(New Point(data.UnitObj(units(i)).X, data.UnitObj(units(i)).Y), New Point(game.SelectX, game.SelectY))
            HexPixel(Of MapWindowClass)(play, game.SelectX, game.SelectY)
            Assert.Equal(units(i), side.SubPartList(0).GetSelect())
        Next

        ' With every unit moved and none selected, NEXT and PREV end and select nothing.
        data.UnitObj(1).DidMove = True
        data.UnitObj(2).DidMove = True
        ClickHex(play, 21, 15)
        Assert.True(System.Threading.Tasks.Task.Run(Sub() ClickTip(play, NEXTTIP)).Wait(10000))
        Assert.True(System.Threading.Tasks.Task.Run(Sub() ClickTip(play, PREVTIP)).Wait(10000))
        Assert.Equal(-1, game.EditObj.UnitSelected)
    End Sub

    <Fact>
    Public Sub NextAndPrevEndWhenTheLastUnitIsGone()
        ' Blue's one division is destroyed before the turn; NEXT and PREV then select nothing.
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(40, 30)
        game.Data = data
        data.AddUnit(3, 3, 0)
        data.RemoveUnit(0, game)
        Dim play As PlayScreenClass = StartTurn(game)
        Assert.True(System.Threading.Tasks.Task.Run(Sub() ClickTip(play, NEXTTIP)).Wait(10000))
        Assert.True(System.Threading.Tasks.Task.Run(Sub() ClickTip(play, PREVTIP)).Wait(10000))
        Assert.Equal(-1, game.EditObj.UnitSelected)
    End Sub

End Class
