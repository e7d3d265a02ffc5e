''' <summary>
''' Screen code 13: the game loop between turns, as GameLoopScreenClass (code 4) on the Bradatro
''' background, with GameLoopMainWindowClass in the look Bradatro asks for.
''' </summary>
Public Class GameLoopScreenClass2
    Inherits GameLoopScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal Bradatro As Boolean)
        MyBase.New(tGame, tformref, tGame.BACKGROUND1BRADATRO, New GameLoopMainWindowClass(tGame, Bradatro))
    End Sub
End Class
