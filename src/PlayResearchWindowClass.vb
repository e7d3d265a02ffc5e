''' <summary>
''' The research window of SFScreenClass and SFScreenClass2. SFScreenClass2 asks for the Bradatro
''' look with True.
''' </summary>
Public Class PlayResearchWindowClass
    Inherits WindowClass
    Dim Bradatro As Boolean

    Public Sub New(ByRef tGame As GameClass, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)
        Bradatro = tBradatro
    End Sub
End Class
