''' <summary>
''' The troop type window of SFScreenClass.
''' </summary>
Public Class SFWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2, False, 0, True, "", True, Nothing, -1, -1, False)
    End Sub
End Class
