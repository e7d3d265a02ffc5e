''' <summary>
''' The research window of SFScreenClass and SFScreenClass2. SFScreenClass2 asks for the Bradatro
''' look with True. It is the research window of OldResearchWindowClass on the Bradatro background;
''' BACK asks for the second play screen (11) in the Bradatro look and for the play screen (3)
''' otherwise.
''' </summary>
Public Class PlayResearchWindowClass
    Inherits OldResearchWindowClass
    Dim Bradatro As Boolean

    Public Sub New(ByRef tGame As GameClass, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(tGame, -1, tGame.BACKGROUND1BRADATRO, If(tBradatro, 11, 3))
        Bradatro = tBradatro
    End Sub
End Class
