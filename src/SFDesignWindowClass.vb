''' <summary>
''' Bottom panel of the play screen (code 65): troop types and their models. The two list values
''' are the EditObj.TempProdList1-2 the play screen passes on, -1 when it is opened fresh.
''' </summary>
Public Class SFDesignWindowClass
    Inherits WindowClass
    Dim ProdList1 As Integer
    Dim ProdList2 As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tProdList1 As Integer, ByVal tProdList2 As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        ProdList1 = tProdList1
        ProdList2 = tProdList2
    End Sub
End Class
