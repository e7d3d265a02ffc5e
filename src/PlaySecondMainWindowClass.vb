''' <summary>
''' The second, left-hand column of the play screen with Layout 1 (refresh code 18).
''' tView is the view the column opens with; the play screen always gives 0.
''' </summary>
Public Class PlaySecondMainWindowClass
    Inherits WindowClass
    Dim View As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tView As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 305, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        View = tView
    End Sub
End Class
