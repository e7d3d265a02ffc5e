' Tests of the UNIT panel's officer pop-up (issue 27), through the play screen (code 3) and the
' pop-up Form1 opens over it for the panel's command.
Public Class OfficerAndCardTests

    ' Blue (regime 0, on turn, 10 PP) at war with Red (1), which owns the hexes from x 7 on, on a
    ' 25x25 map where every hex costs 10 AP: Blue's HQ "Blue Division 2" at 6,7 led by Gen. Ames
    ' (officer 0), "Blue Division 1" at 5,5 and Red's weak "Red Guard" at 7,7.
    Private Shared Function SmallGame(ByRef hq As Integer, ByRef bd1 As Integer) As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim data As New DataClass(25, 25)
        game.Data = data
        data.AddRegime()
        data.RuleVar(843) = 0
        data.RegimeObj(0).RegimeRel(1) = 0
        data.RegimeObj(1).RegimeRel(0) = 0
        data.RegimeObj(0).ResPts = 10
        data.AddSFType()
        data.SFTypeObj(0).CombatModAtt(0) = 1
        data.SFTypeObj(0).CombatModDef(0) = 1
        data.SFTypeObj(0).AttackPower(0) = 100
        data.SFTypeObj(0).HitPoints(0) = 100
        data.SFTypeObj(0).KillPercent = 50
        data.SFTypeObj(0).RetreatPercent = 50
        For lt As Integer = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(lt).MoveCost(0) = 10
        Next
        For x As Integer = 0 To data.MapObj(0).MapWidth
            For y As Integer = 0 To data.MapObj(0).MapHeight
                If x < 7 Then data.MapObj(0).HexObj(x, y).Regime = 0 Else data.MapObj(0).HexObj(x, y).Regime = 1
                data.MapObj(0).HexObj(x, y).SeeNow(0) = 1
            Next
        Next
        bd1 = AddUnit(data, 5, 5, 0, "Blue Division 1", 10)
        hq = AddUnit(data, 6, 7, 0, "Blue Division 2", 10)
        data.UnitObj(hq).IsHQ = True
        data.AddHistoricalUnit()
        data.HistoricalUnitObj(0).CommanderName = "Gen. Ames"
        data.HistoricalUnitObj(0).Descript = "Led the river crossing of the first campaign."
        data.HistoricalUnitObj(0).PP = 12
        data.HistoricalUnitObj(0).StaffSize = 50
        data.HistoricalUnitObj(0).CommanderFileName = "default/plain/plain.bmp"
        data.HistoricalUnitObj(0).LoadSprites()
        data.UnitObj(hq).Historical = 0
        AddUnit(data, 7, 7, 1, "Red Guard", 1)
        data.Round = 1
        data.Turn = 0
        data.InTurn = True
        ReDim game.EditObj.TempValue(0)
        ReDim game.EditObj.TempValue2(0)
        game.EditObj.TempValue(0) = New MapMatrix2(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        game.EditObj.TempValue2(0) = New MapMatrix2(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.UnitSelected = -1
        game.HandyFunctionsObj.SetInitialXY(0)
        Return game
    End Function

    Private Shared Function AddUnit(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal name As String, ByVal qty As Integer) As Integer
        Dim u As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(u).Regime = reg
        data.UnitObj(u).Name = name
        Dim sf As Integer = data.AddSF(u)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = qty
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Mor = 100
        data.SFObj(sf).Ap = 25
        Return u
    End Function

    Private Shared Sub ClickHex(ByVal screen As ScreenClass, ByVal x As Integer, ByVal y As Integer)
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, x, y)
        screen.HandleMouseClick(p.X, p.Y, 1)
    End Sub

    ' A click on the UNIT panel's first mouse area of click code `code`.
    Private Shared Function ClickPanel(ByVal screen As ScreenClass, ByVal code As Integer) As ScreenReturnClass
        Dim nr As Integer = FindWindow(Of PlayExtraWindowClass2)(screen)
        Dim r As Rectangle = screen.WindowList(nr).MouseRect(Array.IndexOf(screen.WindowList(nr).MouseData, code))
        Return screen.HandleMouseClick(screen.WindowX(nr) + r.X + r.Width \ 2, screen.WindowY(nr) + r.Y + r.Height \ 2, 1)
    End Function

    ' True when the two pictures differ in the rows y0 to y1 - 1.
    Private Shared Function Differ(ByVal a As Bitmap, ByVal b As Bitmap, ByVal y0 As Integer, ByVal y1 As Integer) As Boolean
        For y As Integer = y0 To y1 - 1
            For x As Integer = 0 To a.Width - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return True
            Next
        Next
        Return False
    End Function

    ' The portrait clicked in the UNIT panel's officer view: the picture of the pop-up Form1 opens.
    Private Shared Function OfficerPopUp(ByVal screen As ScreenClass, ByVal game As GameClass) As Bitmap
        Dim ret As ScreenReturnClass = ClickPanel(screen, 50)
        Assert.True(ret.OpenPopUp)
        Assert.Equal(14, ret.NewScreen)
        Dim popup As New MessagePopUpScreenClass2(game, game.FormRef)
        Return popup.WindowList(0).OwnBitmap.Clone()
    End Function

    <Fact>
    Public Sub TheOfficerPortraitShowsTheOfficersNameAndBiography()
        Dim hq, bd1 As Integer
        Dim game As GameClass = SmallGame(hq, bd1)
        Dim screen As New PlayScreenClass(game, game.FormRef)
        ClickHex(screen, 6, 7)
        Assert.Contains("OFFICER PORTRAIT", screen.WindowList(FindWindow(Of PlayExtraWindowClass2)(screen)).MouseTitle)

        Dim shown As Bitmap = OfficerPopUp(screen, game)

        ' The title is the officer's name and the text holds his biography: the pop-up changes with each.
        game.Data.HistoricalUnitObj(0).CommanderName = "Gen. Bates"
        Dim renamed As Bitmap = OfficerPopUp(screen, game)
        Assert.True(Differ(shown, renamed, 0, 60))
        game.Data.HistoricalUnitObj(0).Descript = ""
        Assert.True(Differ(renamed, OfficerPopUp(screen, game), 60, 340))
    End Sub

End Class
