''' <summary>
''' The right-hand column of the play screen (refresh code 18): the selected hex, its units and the selected unit.
''' tView is the view the column opens with; the play screen always gives 0.
''' </summary>
Public Class PlayMainWindowClass
    Inherits WindowClass
    Dim View As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tView As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 270, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        View = tView
    End Sub
End Class
