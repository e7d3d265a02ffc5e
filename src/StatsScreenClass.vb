''' <summary>
''' Screen code 9: the statistics. It holds StatsWindowClass, centred on the screen, which shows the
''' statistics kept per regime and round; Esc in the window returns to the first screen (code 1)
''' through the base routing.
''' </summary>
Public Class StatsScreenClass
    Inherits ScreenClass
    Dim WStats As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.BACKGROUND1, tGame.FormRef)
        Dim xx As Integer = CInt(Int((tGame.ScreenWidth - 1024) / 2))
        Dim yy As Integer = CInt(Int((tGame.ScreenHeight - 768) / 2))
        WStats = AddWindow(New StatsWindowClass(tGame, OwnBackground, xx, yy), xx, yy, 1024, 768)
    End Sub
End Class
