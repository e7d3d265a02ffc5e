''' <summary>
''' Screen code 12: the first screen, as FirstScreenClass (code 1) on the Bradatro background, its
''' menu in the look Bradatro asks for.
''' </summary>
Public Class FirstScreenClass2
    Inherits FirstScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal Bradatro As Boolean)
        MyBase.New(tGame, tformref, tGame.BACKGROUND1BRADATRO, Bradatro)
    End Sub
End Class
