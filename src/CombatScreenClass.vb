''' <summary>
''' Screen code 5: a battle shown by CombatResultWindowClass2, the screen MapWindowClass switches to
''' when RuleVar(839) is 0. The screen is no pop-up, so the window's close (6, 0) returns to the
''' play screen (code 3).
''' </summary>
Public Class CombatScreenClass
    Inherits ScreenClass
    Dim WCombat As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.BACKGROUND1, tGame.FormRef)
        WCombat = AddWindow(New CombatResultWindowClass2(tGame, 768), CInt(Int((tGame.ScreenWidth - 1010) / 2)), CInt(Int((tGame.ScreenHeight - 768) / 2)), 1010, 768)
        ' The window's DETAIL opens pop-up 14 without leaving a refresh; Form1 calls MyDelegate when it closes.
        tGame.EditObj.MyDelegate = AddressOf CType(WindowList(GetNr(WCombat)), CombatResultWindowClass2).PopUpRefresh
    End Sub

    ''' <summary>
    ''' The screen is no pop-up: the window's close (6), unless a 3 or 5 comes first, returns to
    ''' the play screen. The base routing passes the input on and takes the other commands.
    ''' </summary>
    Protected Overrides Function TakeScreenCommand(ByVal w As WindowReturnClass, ByVal cs As ScreenReturnClass) As Boolean
        For c As Integer = 0 To w.Counter
            If w.CommandType(c) = 6 Then
                cs.NewScreen = 3
                Return True
            End If
            If w.CommandType(c) = 3 Or w.CommandType(c) = 5 Then Exit For
        Next c
        Return MyBase.TakeScreenCommand(w, cs)
    End Function
End Class
