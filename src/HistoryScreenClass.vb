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

    Private Function DoCommands(ByVal wr As WindowReturnClass, ByVal tmpreturn As ScreenReturnClass) As Boolean
        Dim c As Integer
        For c = 0 To wr.Counter
            If wr.CommandType(c) = 3 Then
                tmpreturn.NewScreen = wr.CommandData(c)
                Return True
            End If
            If wr.CommandType(c) = 5 Then
                tmpreturn.OpenPopUp = True
                tmpreturn.NewScreen = wr.CommandData(c)
                Return True
            End If
            If wr.CommandType(c) = 6 Then
                tmpreturn.ClosePopUp = True
                tmpreturn.NewScreen = 0
                Return True
            End If
            If wr.CommandType(c) = 4 And wr.CommandData(c) = 12 Then
                WindowList(GetNr(WMap)).DoRefresh()
                WindowFlag(GetNr(WMap)) = True
                tmpreturn.flag = True
            End If
        Next c
        Return False
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim tmpreturn As New ScreenReturnClass
        Dim wr As WindowReturnClass
        For i = 0 To WindowCounter
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) Then
                If y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    wr = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                    WindowFlag(i) = wr.Flag
                    If DoCommands(wr, tmpreturn) Then Return tmpreturn
                    If wr.Flag Then tmpreturn.flag = True
                    Return tmpreturn
                End If
            End If
        Next i
        Return tmpreturn
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim tmpreturn As New ScreenReturnClass
        Dim wr As WindowReturnClass
        For i = WindowCounter To 0 Step -1
            wr = WindowList(i).HandleKeyPress(nr)
            If WindowFlag(i) = False Then WindowFlag(i) = wr.Flag
            If DoCommands(wr, tmpreturn) Then Return tmpreturn
            If wr.Flag Then tmpreturn.flag = True
        Next i
        Return tmpreturn
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim i As Integer
        Dim tmpreturn As New ScreenReturnClass
        Dim wr As WindowReturnClass
        For i = 0 To WindowCounter
            wr = WindowList(i).handleTimer()
            If wr.Flag Then
                WindowFlag(i) = True
                If DoCommands(wr, tmpreturn) Then Return tmpreturn
                tmpreturn.flag = True
            End If
        Next i
        Return tmpreturn
    End Function
End Class
