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
                tmpreturn.NewScreen = 3
                Return True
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
