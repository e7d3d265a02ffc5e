''' <summary>
''' Screen code 14: a pop-up over the stored screen in the Bradatro look, with the content that
''' EditObj.PopupValue selects as in MessagePopUpScreenClass (code 10): 9 the credits from the menu,
''' 2, 4 and 6 the card and troop views of PlayExtraWindowClass2, 8 the combat detail.
''' </summary>
Public Class MessagePopUpScreenClass2
    Inherits ScreenClass
    Dim WPopUp As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1BRADATRO, tformref)
        MessagePopUpScreenClass.ShowStoredScreen(Me, tformref)
        Dim w As WindowClass = MessagePopUpScreenClass.MakePopUpWindow(tGame)
        WPopUp = AddWindow(w, CInt(Int((tGame.ScreenWidth - w.OwnBitmap.Width) / 2)), CInt(Int((tGame.ScreenHeight - w.OwnBitmap.Height) / 2)), w.OwnBitmap.Width, w.OwnBitmap.Height)
    End Sub
End Class
