''' <summary>
''' The resource bar of the play screen (code 66). It stops 220 short of the right edge, less
''' textrawidth: the play screen gives 220 when the bar spans the whole width.
''' </summary>
Public Class ResourceWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass, ByVal textrawidth As Integer)
        MyBase.New(tGame, tGame.ScreenWidth - 220 + textrawidth, 35, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)
    End Sub
End Class
