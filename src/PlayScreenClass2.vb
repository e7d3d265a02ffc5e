''' <summary>
''' Screen code 11: the second play screen, used when RuleVar(839) = 1. The map (MapWindowClass2)
''' spans the whole width below the resource bar; under it lie the info bar, a strip of tab headers
''' and PlayExtraWindowClass2 along the bottom. The W fields hold the ids that AddWindow returns, as
''' in PlayScreenClass. The windows of this interface ask for refreshes with their own codes: 12
''' (and 52, 53) the map slot, 67 the resource bar (66 in the first interface), 68 the info bar
''' (29), 69 and 87 the bottom panel (20, and 61 for the order-unit switch of order 45), and 9 the
''' tab laid over the map, which takes its background from the map and so follows every change of
''' it. Type 7 only repaints a window's present picture without rebuilding it, as (7, 12) does for
''' the map where TabPrefsWindowClass2 closed. Types 1 to 6 are carried out as in PlayScreenClass.
''' </summary>
Public Class PlayScreenClass2
    Inherits ScreenClass
    Private WMap As Integer
    Private WDown As Integer
    Private WUp As Integer
    Private WRes As Integer
    ''' <summary>
    ''' The tab over the map (TabPrefsWindowClass2), 0 while none is open.
    ''' </summary>
    Private WTab As Integer

    ''' <summary>
    ''' Layout on a 1024x768 screen: resource bar at y 0-35, map from y 35 down to 502, info bar at
    ''' y 502-522, tab strip at y 522-546 and the 222-high bottom panel from y 546.
    ''' </summary>
    Private MapHeight As Integer
    Private StripY As Integer

    ''' <summary>
    ''' The tab headers are 100 wide, slot n at x = 100 * (n - 1), the steps DrawBackTab gives a
    ''' tab number: 1 to 4 are the views of the bottom panel (EditObj.SetViewMode 0 troops, 1
    ''' detail, 2 combat, 3 officer), 5 asks for the research screen (15), 7 swaps the map for
    ''' BigMiniMapWindowClass and back, and 8 is the preferences tab (EditObj.SetViewMode2 = 8 while
    ''' it is open).
    ''' </summary>
    Private Const StripH As Integer = 24
    Private Const TabPrefsNr As Integer = 8
    Private Const TabMiniMapNr As Integer = 7
    Private Const TabResearchNr As Integer = 5
    Private Const TabPrefsW As Integer = 400
    Private Const TabPrefsH As Integer = 290

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)
        AllowRightMouse = True
        Game.AIThreadRunning = False

        MapHeight = Game.ScreenHeight - 35 - 20 - StripH - 222
        StripY = Game.ScreenHeight - 222 - StripH

        WDown = AddWindow(New PlayExtraWindowClass2(tgame, OwnBackground, 0, Game.ScreenHeight - 222), 0, Game.ScreenHeight - 222, Game.ScreenWidth, 222)
        WMap = AddWindow(New MapWindowClass2(tgame, Game.ScreenHeight - MapHeight, 0, -2), 0, 35, Game.ScreenWidth, MapHeight)
        WUp = AddWindow(New InfoWindowClass(tgame), 0, 35 + MapHeight, Game.ScreenWidth, 20)
        WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)
        ' A tab left open when the screen was last built (e.g. before a combat pop-up) opens again.
        If Game.EditObj.SetViewMode2 = TabPrefsNr Then WTab = AddPrefsTab()
        DrawTabStrip()
    End Sub

    ''' <summary>
    ''' TabPrefsWindowClass2 laid over the lower left of the map, its bottom 24 pixels over the tab
    ''' strip (clicks there reach the strip). Its background comes from the map window below it.
    ''' </summary>
    Private Function AddPrefsTab() As Integer
        Dim ty As Integer = StripY + StripH - TabPrefsH
        Dim lowerrect As New Rectangle(0, ty - 35, TabPrefsW, TabPrefsH)
        Return AddWindow(New TabPrefsWindowClass2(Game, WindowList(GetNr(WMap)), lowerrect, New Rectangle(0, ty, TabPrefsW, TabPrefsH)), 0, ty, TabPrefsW, TabPrefsH)
    End Function

    ''' <summary>
    ''' Paints the tab headers on the screen's background; the open view, the minimap and the
    ''' preferences tab are lit.
    ''' </summary>
    Private Sub DrawTabStrip()
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        Dim titles() As String = {"TROOPS", "DETAIL", "COMBAT", "OFFICER", "RESEARCH", "", "MINIMAP", "PREFS"}
        Dim n As Integer
        Dim lit As Boolean
        Dim mapnr As Integer = GetNr(WMap)
        DrawMod.DrawBlock(g, 0, StripY, Game.ScreenWidth, StripH, 0, 0, 0, 255)
        For n = 1 To 8
            If Len(titles(n - 1)) > 0 Then
                lit = False
                If n <= 4 And Game.EditObj.SetViewMode = n - 1 Then lit = True
                If n = TabMiniMapNr And mapnr > -1 Then
                    If TypeOf WindowList(mapnr) Is BigMiniMapWindowClass Then lit = True
                End If
                If n = TabPrefsNr And WTab > 0 Then lit = True
                If lit Then
                    DrawMod.DrawBlockGradient2(g, 100 * (n - 1), StripY, 99, StripH, Color.FromArgb(255, 70, 74, 82), Color.FromArgb(255, 40, 44, 52))
                Else
                    DrawMod.DrawBlockGradient2(g, 100 * (n - 1), StripY, 99, StripH, Game.BradatroCol1, Game.BradatroCol2)
                End If
                DrawMod.DrawFrame(Nothing, Nothing, g, 100 * (n - 1), StripY, 99, StripH, -1, -1)
                If lit Then
                    DrawMod.DrawTextColouredBradatro(g, titles(n - 1), Game.BradatroFont5, 100 * (n - 1) + 10, StripY + 5, Color.White, False)
                Else
                    DrawMod.DrawTextColouredBradatro(g, titles(n - 1), Game.BradatroFont5, 100 * (n - 1) + 10, StripY + 5, Color.Gray, False)
                End If
            End If
        Next
        g.Dispose()
    End Sub

    ''' <summary>
    ''' A click on a tab header: a view of the bottom panel, the minimap swap or the preferences
    ''' tab, carried out through the same commands the windows give.
    ''' </summary>
    Private Function ClickTabStrip(ByVal x As Integer) As WindowReturnClass
        Dim w As New WindowReturnClass
        Dim n As Integer = Int(x / 100) + 1
        If n <= 4 Then
            Game.EditObj.SetViewMode = n - 1
            w.AddCommand(4, 69)
        ElseIf n = TabResearchNr Then
            w.AddCommand(3, 15)
        ElseIf n = TabMiniMapNr Then
            w.AddCommand(1, 3)
            If TypeOf WindowList(GetNr(WMap)) Is BigMiniMapWindowClass Then
                w.AddCommand(2, 12)
            Else
                w.AddCommand(2, 53)
            End If
        ElseIf n = TabPrefsNr Then
            w = TogglePrefsTab()
        End If
        Return w
    End Function

    ''' <summary>
    ''' Opens the preferences tab, or closes it with the commands its own close gives.
    ''' </summary>
    Private Function TogglePrefsTab() As WindowReturnClass
        Dim w As New WindowReturnClass
        If WTab > 0 Then
            Game.EditObj.SetViewMode2 = 0
            w.AddCommand(1, 9)
            w.AddCommand(7, 12)
            w.AddCommand(4, 67)
        Else
            Game.EditObj.SetViewMode2 = TabPrefsNr
            w.AddCommand(2, 9)
        End If
        Return w
    End Function

    ''' <summary>
    ''' The window ids a refresh (type 4) or repaint (type 7) code names.
    ''' </summary>
    Private Function CodeWindow(ByVal code As Integer) As Integer
        Select Case code
            Case 12, 52, 53
                Return WMap
            Case 67, 66
                Return WRes
            Case 68, 29
                Return WUp
            Case 69, 87, 20, 25, 30, 35, 39, 40, 61, 63
                Return WDown
            Case 9
                Return WTab
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Carries out a window's commands in list order. Types 3, 5 and 6 return at once with the
    ''' screen command, dropping any later commands, and then the result is True. A remove comes
    ''' before the add that reuses its slot, as in PlayScreenClass.
    ''' </summary>
    Private Function DoCommands(ByVal w As WindowReturnClass, ByVal cs As ScreenReturnClass) As Boolean
        Dim i, nr As Integer
        For i = 0 To w.Counter
            If w.CommandType(i) = 3 Then
                cs.NewScreen = w.CommandData(i)
                Return True
            End If
            If w.CommandType(i) = 5 Then
                cs.OpenPopUp = True
                cs.NewScreen = w.CommandData(i)
                Return True
            End If
            If w.CommandType(i) = 6 Then
                cs.ClosePopUp = True
                cs.NewScreen = 0
                Return True
            End If
            If w.CommandType(i) = 4 Then
                nr = GetNr(CodeWindow(w.CommandData(i)))
                If nr > -1 Then
                    WindowList(nr).DoRefresh()
                    WindowFlag(nr) = True
                    cs.flag = True
                End If
            End If
            If w.CommandType(i) = 7 Then
                nr = GetNr(CodeWindow(w.CommandData(i)))
                If nr > -1 Then
                    WindowFlag(nr) = True
                    cs.flag = True
                End If
            End If
            ' Removal codes: 3 the map slot, 5 the bottom panel, 8 or 66 the resource bar, 9 the tab.
            If w.CommandType(i) = 1 Then
                If w.CommandData(i) = 3 Then RemoveWindow(WMap)
                If w.CommandData(i) = 5 Then RemoveWindow(WDown)
                If w.CommandData(i) = 8 Or w.CommandData(i) = 66 Then RemoveWindow(WRes)
                If w.CommandData(i) = 9 Then
                    RemoveWindow(WTab)
                    WTab = 0
                End If
                cs.flag = True
            End If
            ' Add codes: 12 the map and 53 the big minimap in the map slot, 20 the bottom panel, 66
            ' the resource bar and 9 the preferences tab. A tab open over the map slot is laid
            ' again on top of the new map.
            If w.CommandType(i) = 2 Then
                If w.CommandData(i) = 12 Then WMap = AddWindow(New MapWindowClass2(Game, Game.ScreenHeight - MapHeight, 0, -2), 0, 35, Game.ScreenWidth, MapHeight)
                If w.CommandData(i) = 53 Then WMap = AddWindow(New BigMiniMapWindowClass(Game, Game.ScreenHeight - MapHeight, 0), 0, 35, Game.ScreenWidth, MapHeight)
                If (w.CommandData(i) = 12 Or w.CommandData(i) = 53) And WTab > 0 Then
                    RemoveWindow(WTab)
                    WTab = AddPrefsTab()
                End If
                If w.CommandData(i) = 20 Then WDown = AddWindow(New PlayExtraWindowClass2(Game, OwnBackground, 0, Game.ScreenHeight - 222), 0, Game.ScreenHeight - 222, Game.ScreenWidth, 222)
                If w.CommandData(i) = 66 Then WRes = AddWindow(New ResourceWindowClass(Game, 220), 0, 0, Game.ScreenWidth, 35)
                If w.CommandData(i) = 9 And WTab = 0 Then WTab = AddPrefsTab()
                cs.flag = True
            End If
        Next
        ' The strip shows the view, the map slot and the tab as the commands left them.
        If w.Counter > -1 Then DrawTabStrip()
        Return False
    End Function

    ''' <summary>
    ''' The title buttons first, as in PlayScreenClass. A click then goes to the topmost window that
    ''' strictly contains it, and on down to the next only while a window neither repaints, gives a
    ''' command nor sets NoMouseClickBelow (the tab over the map lets its edges through). A click
    ''' that no window takes may hit the tab strip.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        Dim s As Integer

        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                cs.NewScreen = 12
                Return cs
            End If
        End If

        For s = WindowCounter To 0 Step -1
            If x > WindowX(s) And x < WindowX(s) + WindowW(s) Then
                If y > WindowY(s) And y < WindowY(s) + WindowH(s) Then
                    w = WindowList(s).HandleMouseClick(x - WindowX(s), y - WindowY(s), b)
                    If w.Flag Then
                        WindowFlag(s) = True
                        cs.flag = True
                    End If
                    If DoCommands(w, cs) Then Return cs
                    If w.Flag Or w.Counter > -1 Or w.NoMouseClickBelow Then Return cs
                End If
            End If
        Next

        If y >= StripY And y < StripY + StripH And b = 1 Then
            w = ClickTabStrip(x)
            If DoCommands(w, cs) Then Return cs
        End If
        Return cs
    End Function

    ''' <summary>
    ''' The move goes to the topmost window holding the point; the info bar follows the hover text
    ''' (68). Title button and overlay handling as in PlayScreenClass.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        Dim s As Integer

        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            If doMinimize = False Then
                doMinimize = True
                cs.flag = True
            End If
        ElseIf doMinimize = True Then
            doMinimize = False
            cs.flag = True
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If doQuit = False Then
                doQuit = True
                cs.flag = True
            End If
        ElseIf doQuit = True Then
            doQuit = False
            cs.flag = True
        End If

        For s = WindowCounter To 0 Step -1
            If x >= WindowX(s) And x <= WindowX(s) + WindowW(s) Then
                If y >= WindowY(s) And y <= WindowY(s) + WindowH(s) Then
                    w = WindowList(s).HandleMouseMove(x - WindowX(s), y - WindowY(s))
                    If w.Flag Then
                        WindowFlag(s) = True
                        cs.flag = True
                    End If
                    If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(s) Then
                        ClearOverlaySpecificWindow(LastOverlayWindow)
                        cs.flag = True
                    End If
                    If w.Overlay Then LastOverlayWindow = WindowID(s)
                    DoCommands(w, cs)
                    Return cs
                End If
            End If
        Next
        If LastOverlayWindow > 0 Then
            ClearOverlaySpecificWindow(LastOverlayWindow)
            cs.flag = True
        End If
        Return cs
    End Function

    ''' <summary>
    ''' Every window is ticked, from the highest index down; commands count only from a tick that
    ''' asks for a repaint, as in PlayScreenClass. The map's tick scrolls and starts the combat.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        Dim s As Integer
        For s = WindowCounter To 0 Step -1
            If s <= WindowCounter Then
                w = WindowList(s).handleTimer()
                If w.Flag Then
                    WindowFlag(s) = True
                    cs.flag = True
                    If DoCommands(w, cs) Then Return cs
                End If
            End If
        Next
        Return cs
    End Function

    ''' <summary>
    ''' F1 opens and closes the preferences tab, and Esc closes it (the tab's own tip says so).
    ''' Otherwise every window gets the key, from the highest index down, and each one's commands
    ''' run before the next is asked, as in PlayScreenClass.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        Dim s As Integer

        If nr = Keys.F1 Or (nr = Keys.Escape And WTab > 0) Then
            DoCommands(TogglePrefsTab(), cs)
            cs.flag = True
            Return cs
        End If
        If WindowCounter = -1 Then Return cs
        For s = WindowCounter To 0 Step -1
            If s <= WindowCounter Then
                w = WindowList(s).HandleKeyPress(nr)
                If w.Flag Then WindowFlag(s) = True
                If DoCommands(w, cs) Then Return cs
            End If
        Next
        cs.flag = True
        Return cs
    End Function
End Class
