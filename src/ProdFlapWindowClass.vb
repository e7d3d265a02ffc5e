''' <summary>
''' Production across all locations (code 52). It fills the map band of the play screen, which is
''' the screen height less tminheight, like MapWindowClass.
''' </summary>
Public Class ProdFlapWindowClass
    Inherits WindowClass
    Dim ProdList1 As Integer
    Dim ProdList2 As Integer
    Dim ProdList3 As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tminheight As Integer, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tProdList1 As Integer, ByVal tProdList2 As Integer, ByVal tProdList3 As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - tminheight, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        ProdList1 = tProdList1
        ProdList2 = tProdList2
        ProdList3 = tProdList3
    End Sub
End Class
