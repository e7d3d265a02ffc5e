''' <summary>
''' Screen code 7: the scenario's events. It holds EventWindowClass, centred on the screen, whose
''' list shows the events and, for the one chosen, its command lines; Esc in the window returns to
''' the first screen (code 1) through the base routing.
''' </summary>
Public Class EventScreenClass
    Inherits ScreenClass
    Dim WEvents As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1, tformref)
        Dim xx As Integer = CInt(Int((tGame.ScreenWidth - 1024) / 2))
        Dim yy As Integer = CInt(Int((tGame.ScreenHeight - 768) / 2))
        WEvents = AddWindow(New EventWindowClass(tGame, OwnBackground, xx, yy), xx, yy, 1024, 768)
    End Sub
End Class
