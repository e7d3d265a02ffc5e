''' <summary>
''' Bottom panel of the play screen (code 63): upgrading the selected unit's troops to another model.
''' </summary>
Public Class ChangeModelWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
    End Sub
End Class
