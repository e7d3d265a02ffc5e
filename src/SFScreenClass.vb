''' <summary>
''' Shows one 1024x768 window and turns that window's commands into screen changes. The two
''' constructors pick the window from the current order type, the campaign room and, in the second
''' one, a rule value. The window goes into the inherited window list through AddWindow. The timer,
''' mouse and key handlers pass each event to the windows in that list and read back a list of
''' commands. Type 3 asks for a new screen, type 5 opens a popup and type 6 closes it. The first
''' such command found ends the handler at once.
''' </summary>
Public Class SFScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Holds the index that AddWindow returns; the shown code only assigns it.
    ''' </summary>
    Private wtop As Integer
    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1, tformref)
        ' Either OrderType 23 or a campaign room index of 0 or more selects the research window;
        ' only the campaign case passes the extra argument 0.
        If Game.EditObj.OrderType = 23 Or Game.Data.CampaignRoom > -1 Then
            If Game.Data.CampaignRoom > -1 Then
                ' The window is placed 500 and 375 pixels off centre, not at half its size; a
                ' 1920-wide screen gives x = 460 here, against 448 for the other branches.
                wtop = AddWindow(New OldResearchWindowClass(tGame, 0), (Game.ScreenWidth / 2) - 500, (Game.ScreenHeight / 2) - 375, 1024, 768)
            Else
                wtop = AddWindow(New OldResearchWindowClass(tGame), (Game.ScreenWidth / 2) - 500, (Game.ScreenHeight / 2) - 375, 1024, 768)
            End If
        ElseIf Game.EditObj.OrderType = 47 Then
            wtop = AddWindow(New ModelDesignerWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        Else
            wtop = AddWindow(New SFWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        End If
    End Sub
    ''' <summary>
    ''' This overload uses BACKGROUND3BRADATRO and PlayResearchWindowClass for research.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal Bradatro As Boolean)
        MyBase.New(tGame, tGame.BACKGROUND3BRADATRO, tformref)


        Dim xx, yy As Integer
        ' Int floors odd margins: a width of 1365 gives xx = 170.
        xx = Int((tGame.ScreenWidth - 1024) / 2)
        yy = Int((tGame.ScreenHeight - 768) / 2)

        If Game.EditObj.OrderType = 23 Or Game.Data.CampaignRoom > -1 Then
            If Game.Data.CampaignRoom > -1 Then
                ' A RuleVar(839) value of 1 uses the Boolean constructor overload; any other value
                ' passes 0, as the first constructor does.
                If Game.Data.RuleVar(839) = 1 Then
                    wtop = AddWindow(New PlayResearchWindowClass(tGame, True), xx, yy, 1024, 768)
                Else
                    wtop = AddWindow(New PlayResearchWindowClass(tGame, 0), xx, yy, 1024, 768)
                End If

            Else
                wtop = AddWindow(New PlayResearchWindowClass(tGame), xx, yy, 1024, 768)
            End If
        ElseIf Game.EditObj.OrderType = 47 Then
            ' These branches do not floor with Int, so a 1365-wide screen gives a margin of 170.5
            ' here rather than the xx of 170.
            wtop = AddWindow(New ModelDesignerWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        Else
            wtop = AddWindow(New SFWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)

        End If
    End Sub
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim a, b As Integer
        Dim Temp As New ScreenReturnClass
        ' A WindowCounter of -1 means no window was added, so an empty result is returned.
        If WindowCounter > -1 Then
            Dim tempReturnClass As WindowReturnClass

            ' Windows are ticked in list order, and WindowFlag keeps each window's latest flag.
            For a = 0 To WindowCounter
                tempReturnClass = WindowList(a).handleTimer
                WindowFlag(a) = tempReturnClass.Flag

                If tempReturnClass.Flag Then
                    If tempReturnClass.Counter > -1 Then
                        For b = 0 To tempReturnClass.Counter
                            ' A command of type 3, 5 or 6 returns at once, so windows later in the
                            ' list miss this tick.
                            If tempReturnClass.CommandType(b) = 3 Then
                                Temp.NewScreen = tempReturnClass.CommandData(b)
                                Return Temp
                            End If
                            If tempReturnClass.CommandType(b) = 5 Then
                                Temp.OpenPopUp = True
                                Temp.NewScreen = tempReturnClass.CommandData(b)
                                Return Temp
                            End If
                            If tempReturnClass.CommandType(b) = 6 Then
                                Temp.ClosePopUp = True
                                Temp.NewScreen = 0
                                Return Temp
                            End If
                        Next
                    End If
                    ' The result's flag is set once any window raises it, and a later window never
                    ' clears it.
                    If tempReturnClass.Flag Then Temp.flag = tempReturnClass.Flag
                End If
            Next
            Return Temp
        Else
            Return Temp
        End If
    End Function
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim a, c As Integer
        Dim Temp As New ScreenReturnClass
        ' Both buttons sit in a 25-pixel strip at the top right. On a 1024-wide screen, x from 973
        ' to 995 minimizes and x from 997 to 1019 asks to exit. The strict bounds mean x = 996
        ' hits neither.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            ' On Yes, fresh data and edit objects replace the current game and screen 1 is
            ' requested; on No, the click goes on to the windows.
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                Temp.NewScreen = 1

                Return Temp
            End If
        End If
        If WindowCounter > -1 Then
            Dim tempReturnClass As WindowReturnClass
            For a = 0 To WindowCounter
                ' Edges do not count as inside. The window gets coordinates relative to its own
                ' top-left corner.
                If x > WindowX(a) And x < WindowX(a) + WindowW(a) Then
                    If y > WindowY(a) And y < WindowY(a) + WindowH(a) Then
                        tempReturnClass = WindowList(a).HandleMouseClick((x - WindowX(a)), (y - WindowY(a)), b)
                        WindowFlag(a) = tempReturnClass.Flag
                        If tempReturnClass.Counter > -1 Then
                            For c = 0 To tempReturnClass.Counter
                                If tempReturnClass.CommandType(c) = 3 Then
                                    Temp.NewScreen = tempReturnClass.CommandData(c)
                                    Return Temp
                                End If
                                If tempReturnClass.CommandType(c) = 5 Then
                                    Temp.OpenPopUp = True
                                    Temp.NewScreen = tempReturnClass.CommandData(c)
                                    Return Temp
                                End If
                                If tempReturnClass.CommandType(c) = 6 Then
                                    Temp.ClosePopUp = True
                                    Temp.NewScreen = 0
                                    Return Temp
                                End If
                            Next
                        End If

                        ' Only the first window containing the point handles the click, and its
                        ' flag is returned whether or not it issued a command.
                        Temp.flag = tempReturnClass.Flag
                        Return Temp
                    End If
                End If
            Next
            ' A click outside every window reports no change.
            Temp.flag = False
            Return Temp
        Else
            Return Temp
        End If
    End Function
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim tempReturnClass As New WindowReturnClass
        Dim Temp As New ScreenReturnClass
        Dim c, a As Integer
        If WindowCounter > -1 Then
            ' Keys go to windows from the last added to the first; each window gets the key unless
            ' an earlier one returns a type 3 command.
            For a = WindowCounter To 0 Step -1
                tempReturnClass = WindowList(a).HandleKeyPress(nr)
                ' A key press can set a window's flag but never clears one already set.
                If WindowFlag(a) = False Then WindowFlag(a) = tempReturnClass.Flag
                If tempReturnClass.Counter > -1 Then
                    If tempReturnClass.Counter > -1 Then
                        For c = 0 To tempReturnClass.Counter
                            ' Only type 3 is acted on for keys; popup commands 5 and 6 are ignored
                            ' here.
                            If tempReturnClass.CommandType(c) = 3 Then
                                Temp.NewScreen = tempReturnClass.CommandData(c)
                                Return Temp
                            End If
                        Next
                    End If
                End If
            Next
            ' The flag is True whenever any window exists, whatever the windows returned.
            Temp.flag = True
            Return Temp
        Else
            Return Temp
        End If
    End Function

End Class
