''' <summary>
''' Screen code 7: the event screen.
''' </summary>
Public Class EventScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1, tformref)
    End Sub
End Class
