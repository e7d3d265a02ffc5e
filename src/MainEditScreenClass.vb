''' <summary>
''' Screen code 2: the scenario editor. The map (MapWindowClass, which in Round 0 carries out the
''' pencil that EditObj holds and moves a unit through EditorMovement) fills the screen above the
''' info bar (InfoWindowClass, refresh code 29) and the editor bar (EditorBarWindowClass, refresh
''' code 20), which chooses the pencil and its value. The windows' refresh commands reach the
''' window they name; Esc returns to the first screen (code 1).
''' </summary>
Public Class MainEditScreenClass
    Inherits ScreenClass
    Dim WMap As Integer
    Dim WInfo As Integer
    Dim WBar As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1, tformref)
        AllowRightMouse = True
        game.EditObj.OrderType = 0
        WMap = AddWindow(New MapWindowClass(tGame, 180, 0, -2), 0, 0, tGame.ScreenWidth, tGame.ScreenHeight - 180)
        WInfo = AddWindow(New InfoWindowClass(tGame), 0, tGame.ScreenHeight - 180, tGame.ScreenWidth, 20)
        WBar = AddWindow(New EditorBarWindowClass(tGame, OwnBackground, 0, tGame.ScreenHeight - 160, tGame.ScreenWidth, 160), 0, tGame.ScreenHeight - 160, tGame.ScreenWidth, 160)
    End Sub

    ''' <summary>
    ''' Runs a window's refresh commands: 12 the map, 29 the info bar, 20 the editor bar
    ''' (the map asks for it when the selection or the order changes). Commands 3, 5 and 6 go to
    ''' Form1 and end the run. Returns True when a window was refreshed.
    ''' </summary>
    Private Function DoCommands(ByVal wr As WindowReturnClass, ByVal cs As ScreenReturnClass) As Boolean
        Dim refreshed As Boolean
        If TakeScreenCommand(wr, cs) Then Return False
        For c As Integer = 0 To wr.Counter
            If wr.CommandType(c) = 4 Then
                If wr.CommandData(c) = 12 Then RefreshWindow(WMap) : refreshed = True
                If wr.CommandData(c) = 29 Then RefreshWindow(WInfo) : refreshed = True
                If wr.CommandData(c) = 20 Then RefreshWindow(WBar) : refreshed = True
            End If
        Next
        Return refreshed
    End Function

    Private Sub RefreshWindow(ByVal tid As Integer)
        Dim nr As Integer = GetNr(tid)
        If nr = -1 Then Exit Sub
        WindowList(nr).DoRefresh()
        WindowFlag(nr) = True
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim wr As WindowReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                wr = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                If wr.Flag Then WindowFlag(i) = True
                If DoCommands(wr, cs) Then cs.flag = True
                If cs.NewScreen > 0 Or cs.ClosePopUp Then Return cs
                If wr.Flag Then cs.flag = True
                Return cs
            End If
        Next
        Return cs
    End Function

    ''' <summary>
    ''' Moving over the map writes the hovered hex's description and asks for the info bar (29).
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim wr As WindowReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            If x >= WindowX(i) And x <= WindowX(i) + WindowW(i) And y >= WindowY(i) And y <= WindowY(i) + WindowH(i) Then
                wr = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
                If wr.Flag Then WindowFlag(i) = True
                If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(i) Then
                    ClearOverlaySpecificWindow(LastOverlayWindow)
                    cs.flag = True
                End If
                If wr.Overlay Then LastOverlayWindow = WindowID(i)
                If DoCommands(wr, cs) Then cs.flag = True
                If wr.Flag Then cs.flag = True
                Return cs
            End If
        Next
        If LastOverlayWindow > 0 Then
            ClearOverlaySpecificWindow(LastOverlayWindow)
            cs.flag = True
        End If
        Return cs
    End Function

    ''' <summary>
    ''' Esc returns to the first screen; other keys go to the windows (the arrows scroll the map).
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim wr As WindowReturnClass
        If nr = Keys.Escape Then
            game.EditObj.OrderType = 0
            cs.NewScreen = 1
            Return cs
        End If
        For i As Integer = WindowCounter To 0 Step -1
            wr = WindowList(i).HandleKeyPress(nr)
            If wr.Flag Then WindowFlag(i) = True
            DoCommands(wr, cs)
            If cs.NewScreen > 0 Or cs.ClosePopUp Then Return cs
        Next
        cs.flag = True
        Return cs
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim wr As WindowReturnClass
        For i As Integer = 0 To WindowCounter
            wr = WindowList(i).handleTimer()
            If wr.Flag Then
                WindowFlag(i) = True
                DoCommands(wr, cs)
                If cs.NewScreen > 0 Or cs.ClosePopUp Then Return cs
                cs.flag = True
            End If
        Next
        Return cs
    End Function
End Class
