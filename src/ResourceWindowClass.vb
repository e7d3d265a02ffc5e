''' <summary>
''' The resource bar of the play screen (code 66): the regime on turn, the round (and the date when
''' the scenario counts rounds in days, AlternateRound > -1) and its resource points (ResPts). It
''' stops 220 short of the right edge, less textrawidth: the play screen gives 220 when the bar
''' spans the whole width.
''' </summary>
Public Class ResourceWindowClass
    Inherits WindowClass
    Dim w As Integer
    Dim h As Integer
    ''' <summary>
    ''' The PP the bar shows; the timer redraws the bar when the regime's PP differ, as after a card.
    ''' </summary>
    Dim ShownPP As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal textrawidth As Integer)
        MyBase.New(tGame, tGame.ScreenWidth - 220 + textrawidth, 35, -1, tGame.MARCBOTBAR, False, 0, True, "", True, Nothing, -1, -1, False)
        w = tGame.ScreenWidth - 220 + textrawidth
        h = 35
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    Public Sub DoStuff()
        Dim g As Graphics
        Dim s As String
        Dim calcdate As Date

        ClearMouse()
        NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        DrawMod.DrawBlockGradient2(g, 0, 0, w - 1, h - 1, game.BradatroCol1, game.BradatroCol2)
        If game.Data.Turn > -1 And game.Data.Turn <= game.Data.RegimeCounter Then
            DrawMod.DrawTextColouredBradatro(g, UCase(game.Data.RegimeObj(game.Data.Turn).Name), game.BradatroFont3, 10, 8, Color.White, False)
            AddMouse(New Rectangle(5, 0, 290, h), "REGIME", "The regime whose turn it is.")
            s = "ROUND " & Trim(Str(game.Data.Round))
            ' The date counts AlternateRound days a round from StartData, or a month a round at 31.
            If game.Data.AlternateRound > -1 Then
                calcdate = game.Data.StartData
                If game.Data.AlternateRound = 31 Then
                    calcdate = calcdate.AddMonths(game.Data.Round - 1)
                Else
                    calcdate = calcdate.AddDays((game.Data.Round - 1) * game.Data.AlternateRound)
                End If
                s = s & ", " & game.HandyFunctionsObj.GetMonth(calcdate.Month) & " " & Trim(Str(calcdate.Day)) & " " & Trim(Str(calcdate.Year))
            End If
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, 300, 10, Color.White, False)
            AddMouse(New Rectangle(300, 0, 250, h), "ROUND", "The current round (and date).")
            DrawMod.DrawTextColouredBradatro(g, "PP: " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)), game.BradatroFont4, 580, 10, Color.White, False)
            AddMouse(New Rectangle(580, 0, 150, h), "RESOURCE POINTS", "The political points of the regime on turn.")
            ShownPP = game.Data.RegimeObj(game.Data.Turn).ResPts
        End If
        g.Dispose()
    End Sub

    Public Overrides Function handleTimer() As WindowReturnClass
        Dim wrc As New WindowReturnClass
        If game.Data.Turn < 0 Or game.Data.Turn > game.Data.RegimeCounter Then Return wrc
        If game.Data.RegimeObj(game.Data.Turn).ResPts = ShownPP Then Return wrc
        DoStuff()
        wrc.SetFlag(True)
        Return wrc
    End Function
End Class
