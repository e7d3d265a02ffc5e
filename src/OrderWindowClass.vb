''' <summary>
''' The order bar of the play screen (refresh code 44).
''' </summary>
Public Class OrderWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 40, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)
    End Sub
End Class
