''' <summary>
''' The info bar of the play screen (refresh code 29): the hover text that MapWindowClass writes to
''' EditObj.CurrentDescript. A feedback line an order left in EditObj.FeedBackString (e.g. "Cannot
''' reach that hex") is shown once in its place and then cleared.
''' </summary>
Public Class InfoWindowClass
    Inherits WindowClass
    Dim w As Integer
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 20, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        w = tGame.ScreenWidth
        h = 20
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    Public Sub DoStuff()
        Dim g As Graphics
        Dim s As String

        NewBackGroundAndClearAll(w, h, -1)
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        DrawMod.DrawBlock(g, 0, 0, w, h, 0, 0, 0, 255)
        DrawMod.DrawBlockGradient2(g, 0, 0, w - 1, h - 1, game.BradatroCol1, game.BradatroCol2)
        If Len(game.EditObj.FeedBackString) > 0 Then
            s = game.EditObj.FeedBackString
            game.EditObj.FeedBackString = ""
        Else
            s = game.EditObj.CurrentDescript
        End If
        DrawMod.DrawTextColouredBradatro(g, s & "", game.BradatroFont5, 6, 3, Color.White, False)
        g.Dispose()
    End Sub
End Class
