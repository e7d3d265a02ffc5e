''' <summary>
''' Screen code 2: the editor. The program has no editor in its files; this screen holds no window.
''' </summary>
Public Class MainEditScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1, tformref)
    End Sub
End Class
