''' <summary>
''' Screen code 6: the history replay. The map fills the screen above HistoryWindowClass, the
''' 250-high replay panel at the bottom, which steps through the recorded history (and follows an AI
''' turn live) and asks the map to redraw with command (4, 12).
''' </summary>
Public Class HistoryScreenClass
    Inherits ScreenClass
    Dim WMap As Integer
    Dim WHistory As Integer

    Public Sub New(ByRef tGame As GameClass)
        Me.New(tGame, tGame.FormRef, tGame.BACKGROUND1, New MapWindowClass(tGame, 250, 0, -2))
    End Sub

    Protected Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal background As Integer, ByVal mapwindow As WindowClass)
        MyBase.New(tGame, background, tformref)
        WMap = AddWindow(mapwindow, 0, 0, tGame.ScreenWidth, tGame.ScreenHeight - 250)
        WHistory = AddWindow(New HistoryWindowClass(tGame, OwnBackground, 0, tGame.ScreenHeight - 250), 0, tGame.ScreenHeight - 250, tGame.ScreenWidth, 250)
    End Sub

    ''' <summary>
    ''' The replay's (4, 12), before any screen command, redraws the map; the base routing passes the
    ''' input on and takes the screen commands.
    ''' </summary>
    Protected Overrides Function TakeScreenCommand(ByVal w As WindowReturnClass, ByVal cs As ScreenReturnClass) As Boolean
        For c As Integer = 0 To w.Counter
            If w.CommandType(c) = 3 Or w.CommandType(c) = 5 Or w.CommandType(c) = 6 Then Exit For
            If w.CommandType(c) = 4 And w.CommandData(c) = 12 Then
                WindowList(GetNr(WMap)).DoRefresh()
                WindowFlag(GetNr(WMap)) = True
                cs.flag = True
            End If
        Next c
        Return MyBase.TakeScreenCommand(w, cs)
    End Function
End Class
