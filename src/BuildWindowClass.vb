''' <summary>
''' Bottom panel of the play screen (code 48): building on the selected hex.
''' </summary>
Public Class BuildWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
    End Sub
End Class
