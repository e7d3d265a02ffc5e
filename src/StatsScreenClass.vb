''' <summary>
''' Screen code 9: the statistics screen.
''' </summary>
Public Class StatsScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.BACKGROUND1, tGame.FormRef)
    End Sub
End Class
