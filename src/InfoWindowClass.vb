''' <summary>
''' The info bar of the play screen (refresh code 29): the hover text that MapWindowClass writes to
''' EditObj.CurrentDescript.
''' </summary>
Public Class InfoWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 20, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)
    End Sub
End Class
