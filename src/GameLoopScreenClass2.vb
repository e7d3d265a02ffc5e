''' <summary>
''' Screen code 13: the game loop between turns. It hosts GameLoopMainWindowClass in the Bradatro look and, when
''' the regime on turn has not yet entered its turn, shows its login and hand-over (EnterTurn): LOGIN,
''' SAVE + QUIT and START TURN, whose commands lead to the play or history screen or back to the menu.
''' </summary>
Public Class GameLoopScreenClass2
    Inherits ScreenClass
    Dim WLoop As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal Bradatro As Boolean)
        MyBase.New(tGame, tGame.BACKGROUND1BRADATRO, tformref)
        Dim w As GameLoopMainWindowClass = New GameLoopMainWindowClass(tGame, Bradatro)
        WLoop = AddWindow(w, CInt(Int((tGame.ScreenWidth - 1024) / 2)), CInt(Int((tGame.ScreenHeight - 768) / 2)), 1024, 768)
        If game.Data.InTurn = False Then w.EnterTurn()
    End Sub
End Class
