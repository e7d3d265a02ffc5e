''' <summary>
''' Screen code 16: the history replay, as HistoryScreenClass (code 6) on the Bradatro background,
''' with MapWindowClass2 above the replay panel.
''' </summary>
Public Class HistoryScreenClass2
    Inherits HistoryScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref, tGame.BACKGROUND1BRADATRO, New MapWindowClass2(tGame, 250, 0, -2))
    End Sub
End Class
