''' <summary>
''' Screen code 11: the second play screen (MapWindowClass2, PlayExtraWindowClass2, TabPrefsWindowClass2).
''' </summary>
Public Class PlayScreenClass2
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1BRADATRO, tformref)
    End Sub
End Class
