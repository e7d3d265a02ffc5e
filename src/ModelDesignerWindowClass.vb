''' <summary>
''' The model designer of SFScreenClass (OrderType 47). It is the design panel of
''' SFDesignWindowClass over the whole screen on BACKGROUND2; BACK asks for the play screen (3).
''' </summary>
Public Class ModelDesignerWindowClass
    Inherits SFDesignWindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2, Nothing, -1, -1, 3)
    End Sub
End Class
