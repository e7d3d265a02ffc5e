''' <summary>
''' Adds one PlayResearchWindowClass window centred in a 1024 by 768 area and passes timer ticks,
''' mouse clicks and key presses to its windows, turning the commands they return into a screen
''' result. Command type 3 sets NewScreen to the command's data, type 5 opens a popup with that
''' data, and type 6 closes the popup. The first such command found ends the handling at once. The
''' constructor must run first, because it registers the window that the handlers then reach through
''' WindowList.
''' </summary>
Public Class SFScreenClass2
    Inherits ScreenClass
    ''' <summary>
    ''' Index that AddWindow returned for the window added in the constructor.
    ''' </summary>
    Dim wtop As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal Bradatro As Boolean)
        MyBase.New(tGame, tGame.BACKGROUND3BRADATRO, tformref)
        ' The offsets centre the window and are floored by Int. A 1280 by 800 screen gives xx =
        ' 128 and yy = 16, and a screen narrower than 1024 gives a negative xx.
        Dim xx As Integer = CInt(Int((tGame.ScreenWidth - 1024) / 2))
        Dim yy As Integer = CInt(Int((tGame.ScreenHeight - 768) / 2))
        wtop = AddWindow(New PlayResearchWindowClass(tGame, True), xx, yy, 1024, 768)
    End Sub

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim c, i As Integer
        Dim tmpreturn As New ScreenReturnClass
        Dim wr As WindowReturnClass
        ' A WindowCounter of -1 means no windows, so a default result is returned.
        If WindowCounter > -1 Then
            For i = 0 To WindowCounter

                'handle timer events in window(s)
                wr = WindowList(i).handleTimer
                ' Each window's flag is stored even when it is False, which overwrites what the
                ' last click or key set.
                WindowFlag(i) = wr.Flag
                If wr.Flag = True Then
                    If wr.Counter > -1 Then
                        For c = 0 To wr.Counter
                            ' Returning here skips the remaining commands and any later windows in
                            ' this tick.
                            If wr.CommandType(c) = 3 Then
                                tmpreturn.NewScreen = wr.CommandData(c)
                                Return tmpreturn
                            End If
                            If wr.CommandType(c) = 5 Then
                                tmpreturn.OpenPopUp = True
                                tmpreturn.NewScreen = wr.CommandData(c)
                                Return tmpreturn
                            End If
                            If wr.CommandType(c) = 6 Then
                                tmpreturn.ClosePopUp = True
                                tmpreturn.NewScreen = 0
                                Return tmpreturn
                            End If
                        Next c
                    End If
                    If wr.Flag = True Then
                        ' The result flag ends up True if any window reported True during this
                        ' tick.
                        tmpreturn.flag = wr.Flag
                    End If
                End If

            Next i
            Return tmpreturn
        Else
            Return tmpreturn
        End If
    End Function
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i, c As Integer
        Dim tmpreturn As New ScreenReturnClass
        Dim wr As WindowReturnClass
        ' This is the minimize strip, with exclusive bounds: on a 1024-wide screen it covers x
        ' from 973 to 995 and y below 25. There is no return, so the click still goes on to the
        ' windows.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If

        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            ' If the user answers No, the click falls through to the windows.
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
                ' Fresh data and a reloaded edit object with the initial menu flag are set before
                ' switching to screen 12.
                Game.Data = New DataClass(25, 25)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                tmpreturn.NewScreen = 12
                Return tmpreturn
            End If
        End If


        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                ' Bounds are exclusive and the lowest-index window containing the point takes the
                ' click, in window-local coordinates.
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) Then
                    If y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                        wr = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                        WindowFlag(i) = wr.Flag
                        If wr.Counter > -1 Then
                            For c = 0 To wr.Counter
                                If wr.CommandType(c) = 3 Then
                                    tmpreturn.NewScreen = wr.CommandData(c)
                                    Return tmpreturn
                                End If
                                If wr.CommandType(c) = 5 Then
                                    tmpreturn.OpenPopUp = True
                                    tmpreturn.NewScreen = wr.CommandData(c)
                                    Return tmpreturn
                                End If
                                If wr.CommandType(c) = 6 Then
                                    tmpreturn.ClosePopUp = True
                                    tmpreturn.NewScreen = 0
                                    Return tmpreturn
                                End If
                            Next c
                        End If
                        tmpreturn.flag = wr.Flag
                        Return tmpreturn
                    End If
                End If
            Next i
            ' A click outside every window returns a False flag.
            tmpreturn.flag = False
            Return tmpreturn
        Else
            Return tmpreturn
        End If

    End Function
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i, c As Integer
        Dim w As New WindowReturnClass
        Dim tmpreturn As New ScreenReturnClass


        If WindowCounter > -1 Then
            ' Keys go from the last window to the first, and only type 3 commands are acted on.
            For i = WindowCounter To 0 Step -1
                w = WindowList(i).HandleKeyPress(nr)
                ' A flag already True, such as one set by the timer, is kept.
                If WindowFlag(i) = False Then WindowFlag(i) = w.Flag

                If w.Counter > -1 Then
                    For c = 0 To w.Counter
                        If w.CommandType(c) = 3 Then
                            tmpreturn.NewScreen = w.CommandData(c)
                            Return tmpreturn
                        End If

                    Next c
                End If
            Next i


            ' When any window exists the flag is True, whatever the windows reported.
            tmpreturn.flag = True
            Return tmpreturn
        Else
            Return tmpreturn
        End If

    End Function
End Class
