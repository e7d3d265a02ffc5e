''' <summary>
''' Builds and runs the main in-game screen as a stack of panels, keeping one integer handle per
''' panel slot (bottom panel, right column, optional left column, middle map area, info bar, order
''' bar, resource bar) so each slot can be refreshed, removed or swapped later. The constructor
''' chooses the bottom panel and the map arrangement from EditObj.CameFrom, EditObj.Layout, ProdFlap
''' and OrderType, then resets CameFrom. Mouse clicks, mouse moves, timer ticks and key presses are
''' passed to the windows in the base class lists. Each returned WindowReturnClass carries a list of
''' commands that this class applies in order: switch screen or popup (which ends processing at
''' once), refresh a slot, remove a slot, or create a new panel in a slot. The handle fields are
''' shared by all four handlers, so a panel swapped by a click is the one a later timer or key
''' command refreshes.
''' </summary>
Public Class PlayScreenClass
    Inherits ScreenClass
    ''' <summary>
    ''' Handle of the 220-pixel column docked at the right edge (x = ScreenWidth - 220, from y 0);
    ''' remove command 2 takes it away together with Wleft2.
    ''' </summary>
    Private WLeft As Integer
    ''' <summary>
    ''' Handle of the extra 220-pixel column at the left edge, which is created only when
    ''' EditObj.Layout is 1.
    ''' </summary>
    Private Wleft2 As Integer
    ''' <summary>
    ''' Handle of the large middle slot: the map, the full-width mini map (add 53) or the production
    ''' flap (add 52).
    ''' </summary>
    Private WRight As Integer
    ''' <summary>
    ''' Handle of the bottom panel slot, whose content add commands such as 25, 48, 35 or 20
    ''' replace.
    ''' </summary>
    Private WDown As Integer
    ''' <summary>
    ''' Handle of the 40-pixel order bar at ScreenHeight - 250.
    ''' </summary>
    Private WOrder As Integer
    ''' <summary>
    ''' Handle of the 20-pixel info bar at ScreenHeight - 270, which refresh command 29 redraws.
    ''' </summary>
    Private WUp As Integer
    ''' <summary>
    ''' Handle of the 35-pixel resource bar along the top edge.
    ''' </summary>
    Private WRes As Integer

    ''' <summary>
    ''' Left edge of a centred 1024-wide area; the 1024-wide bottom panels and the research window
    ''' are placed here.
    ''' </summary>
    Private OffSetX As Integer
    ''' <summary>
    ''' Top edge of a centred 768-high area; only the research window uses it.
    ''' </summary>
    Private OffSetY As Integer

    ''' <summary>
    ''' All four entry routes stack the same bands from the top: resource bar 0 to 35, map from 35
    ''' with height ScreenHeight - 305, info bar 20 high at ScreenHeight - 270, order bar 40 high at
    ''' ScreenHeight - 250, and the last 200 or 210 pixels for the bottom panel. On a 1280x1024
    ''' screen the map spans y 35 to 754, the info bar 754 to 774, the order bar 774 to 814, and the
    ''' bottom panel starts at 824 (or at 814 for the 210-high one).
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        AllowRightMouse = True
        Game.AIThreadRunning = False

        ' The division result goes into an Integer field, so it is rounded. A ScreenWidth of 1280
        ' gives 128, and 1365 gives 170.5, which VB's round-half-to-even conversion turns into
        ' 170. A screen narrower than 1024 gives a negative offset.
        OffSetX = (Game.ScreenWidth - 1024) / 2
        OffSetY = (Game.ScreenHeight - 768) / 2

        ' Route 25 reopens the production view: the bottom slot gets a production panel fed from
        ' the three TempProdList values held in EditObj.
        If Game.EditObj.CameFrom = 25 Then
            ' When the selected hex has Location -1, the selection moves back to EditObj.OrderX
            ' and OrderY before any panel is built.
            If Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(Game.SelectX, Game.SelectY).Location = -1 Then
                Game.SelectX = Game.EditObj.OrderX
                Game.SelectY = Game.EditObj.OrderY
            End If
            ' This panel is 1000 wide at OffSetX. The same slot filled later by add command 25 is
            ' 1024 wide and gets -1 for every list.
            WDown = AddWindow(New ProdWindowClass(tgame, OwnBackground, OffSetX, Game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2, tgame.EditObj.TempProdList3), OffSetX, Game.ScreenHeight - 200, 1000, 200)

            ' With ProdFlap set, the full-width flap takes the middle slot and neither side column
            ' is built on this route.
            If Game.EditObj.ProdFlap Then
                ' The flap starts at x 0 and spans the full width, with the same top and height as
                ' the map.
                WRight = AddWindow(New ProdFlapWindowClass(tgame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
            Else
                ' The right column ends at ScreenHeight - 270, which is exactly where the
                ' full-width info bar starts.
                WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
                If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)
                ' Layout 1 narrows the map by a second 220-pixel column on the left. On a
                ' 1280-wide screen the map then starts at x 220 and is 840 wide; otherwise it
                ' starts at x 0 and is 1060 wide.
                If Game.EditObj.Layout = 1 Then
                    WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
                Else
                    WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
                End If
            End If

            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)
            ' When OrderType is 24 or ProdFlap is set, the resource bar spans the whole width and
            ' is given 220. Otherwise it stops at ScreenWidth - 220, where the right column
            ' begins.
            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)
            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)
            End If
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)


            Game.EditObj.CameFrom = -1
        ElseIf Game.EditObj.CameFrom = 65 Then
            ' Route 65 puts the design panel in the bottom slot with two lists from EditObj; the
            ' remaining panels are built as in the default route.
            WDown = AddWindow(New SFDesignWindowClass(tgame, OwnBackground, OffSetX, Game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2), OffSetX, Game.ScreenHeight - 200, 1000, 200)

            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
            If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)
            If Game.EditObj.Layout = 1 Then
                WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
            Else
                WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
            End If

            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)
            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)
            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)
            End If
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)

            Game.EditObj.CameFrom = -1
        ElseIf Game.EditObj.CameFrom = 45 Then
            ' Route 45 opens the preferences panel, centred by the same (ScreenWidth - 1024) / 2
            ' that OffSetX holds.
            WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, 0, Game.ScreenHeight - 200), (Game.ScreenWidth - 1024) / 2, Game.ScreenHeight - 200, 1024, 200)
            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
            If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)
            If Game.EditObj.Layout = 1 Then
                WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
            Else
                WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
            End If

            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)
            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)
            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)
            End If
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)
        Else
            ' Default route: a full-width panel 210 high that starts at ScreenHeight - 210, right
            ' where the order bar ends.
            WDown = AddWindow(New PlayExtraWindowClass2(tgame, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)
            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
            If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)
            If Game.EditObj.Layout = 1 Then
                WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
            Else
                WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
            End If
            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)
            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)
            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)
            End If
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)
        End If
        ' Because the route is cleared here, any later construction of this screen takes the
        ' default branch unless CameFrom is set again.
        Game.EditObj.CameFrom = -1

    End Sub

    ''' <summary>
    ''' Handles the two title-bar buttons first. It then passes the click to the first window, by
    ''' lowest index, whose interior strictly contains the point, using that window's own
    ''' coordinates. That window's commands are applied in list order, and a screen or popup command
    ''' returns at once, dropping any commands after it. Only one window receives a click, and the
    ''' result carries that window's flag, or False when no window is hit.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim cs As ScreenReturnClass = New ScreenReturnClass
        Dim w As WindowReturnClass
        Dim s As Integer

        ' The minimize area is 24 pixels wide, from ScreenWidth - 52 to ScreenWidth - 28, both
        ' ends excluded. After minimizing there is no return, so the same click is still offered
        ' to the windows.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If

        ' The bounds are strict, so a click at x = ScreenWidth - 28 falls in neither button.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            ' Answering No leaves everything unchanged, and the click goes on to the windows.
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
                ' Leaving the game replaces the game data with a new DataClass built with 25, 25
                ' and reloads the edit settings from editobj.txt in AppPath. It then asks for
                ' screen 1 with the initial menu shown.
                Game.Data = New DataClass(25, 25)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                ' The AI's LastRegime is reset only when the new data has UseAI equal to 1.
                If Game.Data.UseAI = 1 Then Game.NewAIObj.LastRegime = -1
                Game.EditObj.ShowInitialMenu = True
                cs.NewScreen = 1
                Return cs
            End If
        End If

        If WindowCounter > -1 Then

            For s = 0 To WindowCounter
                ' Window edges are excluded here but included in HandleMouseMove, so a pointer on
                ' a border pixel can get hover feedback yet never deliver a click.
                If x > WindowX(s) And x < WindowX(s) + WindowW(s) Then
                    If y > WindowY(s) And y < WindowY(s) + WindowH(s) Then
                        ' The window gets coordinates relative to its own corner: a click at
                        ' 300,100 on a map placed at 220,35 arrives as 80,65.
                        w = WindowList(s).HandleMouseClick(x - WindowX(s), y - WindowY(s), b)
                        ' The click overwrites this window's redraw flag, while the timer and key
                        ' handlers only ever raise it.
                        WindowFlag(s) = w.Flag

                        If w.Counter > -1 Then
                            Dim i2 As Integer
                            For i2 = 0 To w.Counter
                                ' Type 3 asks the caller to switch to the screen whose number is
                                ' in CommandData.
                                If w.CommandType(i2) = 3 Then
                                    cs.NewScreen = w.CommandData(i2)
                                    Return cs
                                End If

                                ' Type 5 asks for a popup, numbered by CommandData, over the
                                ' current screen.
                                If w.CommandType(i2) = 5 Then
                                    cs.OpenPopUp = True
                                    cs.NewScreen = w.CommandData(i2)
                                    Return cs
                                End If

                                ' Type 6 closes the popup and always reports screen 0.
                                If w.CommandType(i2) = 6 Then
                                    cs.ClosePopUp = True
                                    cs.NewScreen = 0
                                    Return cs
                                End If

                                ' Type 4 refreshes one slot and marks it for redraw. Code 18 is
                                ' the side columns; 40, 20, 39, 25, 30, 35, 61 and 63 the bottom
                                ' panel; 12, 53 and 52 the middle slot; 44 the order bar; 29 the
                                ' info bar; 66 the resource bar.
                                If w.CommandType(i2) = 4 Then
                                    If w.CommandData(i2) = 18 Then
                                        ' A side column that is not there (Layout 0, ProdFlap, a
                                        ' remove 2) is skipped.
                                        If GetNr(WLeft) > -1 Then
                                            WindowList(GetNr(WLeft)).DoRefresh()
                                            WindowFlag(GetNr(WLeft)) = True
                                        End If
                                        If GetNr(Wleft2) > -1 Then
                                            WindowList(GetNr(Wleft2)).DoRefresh()
                                            WindowFlag(GetNr(Wleft2)) = True
                                        End If
                                    End If
                                    If w.CommandData(i2) = 40 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If w.CommandData(i2) = 20 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If w.CommandData(i2) = 12 Then
                                        WindowList(GetNr(WRight)).DoRefresh()
                                        WindowFlag(GetNr(WRight)) = True
                                    End If
                                    If w.CommandData(i2) = 53 Then
                                        WindowList(GetNr(WRight)).DoRefresh()
                                        WindowFlag(GetNr(WRight)) = True
                                    End If
                                    If w.CommandData(i2) = 52 Then
                                        WindowList(GetNr(WRight)).DoRefresh()
                                        WindowFlag(GetNr(WRight)) = True
                                    End If
                                    If w.CommandData(i2) = 44 Then
                                        WindowList(GetNr(WOrder)).DoRefresh()
                                        WindowFlag(GetNr(WOrder)) = True
                                    End If
                                    If w.CommandData(i2) = 39 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If w.CommandData(i2) = 29 Then
                                        WindowList(GetNr(WUp)).DoRefresh()
                                        WindowFlag(GetNr(WUp)) = True
                                    End If
                                    If w.CommandData(i2) = 66 Then
                                        WindowList(GetNr(WRes)).DoRefresh()
                                        WindowFlag(GetNr(WRes)) = True
                                    End If
                                    If w.CommandData(i2) = 25 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If w.CommandData(i2) = 30 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If w.CommandData(i2) = 35 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If w.CommandData(i2) = 61 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If w.CommandData(i2) = 63 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                End If

                                ' Type 1 removes slots: 3 the middle slot, 8 or 66 the resource
                                ' bar, 2 both side columns, 5 the bottom panel. The handle fields
                                ' are not cleared here.
                                If w.CommandType(i2) = 1 Then
                                    If w.CommandData(i2) = 3 Then RemoveWindow(WRight)
                                    If w.CommandData(i2) = 8 Or w.CommandData(i2) = 66 Then RemoveWindow(WRes)
                                    If w.CommandData(i2) = 2 Then
                                        RemoveWindow(WLeft)
                                        RemoveWindow(Wleft2)
                                    End If

                                    If w.CommandData(i2) = 5 Then RemoveWindow(WDown)
                                End If
                                ' Type 2 builds a new panel and stores its handle in the slot
                                ' field in place of the old value. The panel already there is not
                                ' removed here, so replacing one takes a type 1 removal earlier in
                                ' the same list: remove 5 followed by add 48 turns the bottom
                                ' panel into the build panel.
                                If w.CommandType(i2) = 2 Then
                                    If w.CommandData(i2) = 18 Then
                                        ' Add 18 rebuilds the right column and, in Layout 1, the
                                        ' left column, with the same geometry the constructor
                                        ' uses.
                                        WLeft = AddWindow(New PlayMainWindowClass(Game, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
                                        If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(TGame, 0), 0, 35, 220, Game.ScreenHeight - 305)
                                    End If
                                    If w.CommandData(i2) = 12 Then
                                        If Game.EditObj.Layout = 1 Then
                                            WRight = AddWindow(New MapWindowClass(TGame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
                                        Else
                                            WRight = AddWindow(New MapWindowClass(TGame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
                                        End If
                                    End If
                                    ' Adds 53 and 52 fill the middle slot at full screen width,
                                    ' starting at x 0 and y 35.
                                    If w.CommandData(i2) = 53 Then WRight = AddWindow(New BigMiniMapWindowClass(Game, 305, 0), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                                    If w.CommandData(i2) = 52 Then WRight = AddWindow(New ProdFlapWindowClass(TGame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                                    If w.CommandData(i2) = 66 Then
                                        If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                                            WRes = AddWindow(New ResourceWindowClass(TGame, 220), 0, 0, Game.ScreenWidth, 35)
                                        Else
                                            WRes = AddWindow(New ResourceWindowClass(TGame, 0), 0, 0, Game.ScreenWidth - 220, 35)
                                        End If
                                    End If
                                    ' Bottom panels added here are 1024 wide at OffSetX and start
                                    ' 200 above the screen bottom. The exceptions are add 20,
                                    ' which is full width and 210 high, and the research window.
                                    If w.CommandData(i2) = 25 Then WDown = AddWindow(New ProdWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 48 Then WDown = AddWindow(New BuildWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 28 Then WDown = AddWindow(New NewUnitWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 59 Then WDown = AddWindow(New NewUnit2WindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 30 Then WDown = AddWindow(New TransferWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 61 Then WDown = AddWindow(New OfficerPoolWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 63 Then WDown = AddWindow(New ChangeModelWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 51 Then WDown = AddWindow(New AirSupplyWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 35 Then WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 20 Then WDown = AddWindow(New PlayExtraWindowClass2(Game, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)
                                    If w.CommandData(i2) = 45 Then WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    ' Add 37 places the research window over the whole centred
                                    ' 1024x768 area, at 128,128 on a 1280x1024 screen.
                                    If w.CommandData(i2) = 37 Then WDown = AddWindow(New OldResearchWindowClass(Game), OffSetX, OffSetY, 1024, 768)
                                    ' Add 65 reopens the design panel with -1 for both lists,
                                    ' where constructor route 65 passes EditObj's lists.
                                    If w.CommandData(i2) = 65 Then WDown = AddWindow(New SFDesignWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    If w.CommandData(i2) = 39 Then WDown = AddWindow(New DipWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                            Next

                        End If
                        ' Only the first window hit is handled, and the screen reports that
                        ' window's redraw flag.
                        cs.flag = w.Flag
                        Return cs
                    End If
                End If
            Next
            ' The point lies outside every window.
            cs.flag = False
            Return cs
        End If
        Return cs
    End Function


    ''' <summary>
    ''' Tracks hover state for the title-bar buttons, then forwards the move to the first window
    ''' that contains the point, borders included. The redraw flag is set only when a hover state
    ''' changes, so moving inside a button or outside both asks for no redraw.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim s As Integer
        Dim w As WindowReturnClass

        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            ' doMinimize flips only on entering or leaving the button, and each flip asks for one
            ' redraw.
            If doMinimize = False Then
                doMinimize = True
                cs.flag = True
            End If
        Else
            If doMinimize = True Then
                doMinimize = False
                cs.flag = True
            End If
        End If

        ' The quit hover uses inclusive-free bounds matching the click area, ScreenWidth - 28 to
        ' ScreenWidth - 4 above y 25.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If doQuit = False Then
                doQuit = True
                cs.flag = True
            End If
        Else
            If doQuit = True Then
                doQuit = False
                cs.flag = True
            End If
        End If

        If WindowCounter > -1 Then

            ' When windows overlap, the lowest index that contains the point gets the move.
            For s = 0 To WindowCounter
                If x >= WindowX(s) And x <= WindowX(s) + WindowW(s) Then
                    If y >= WindowY(s) And y <= WindowY(s) + WindowH(s) Then
                        ' Coordinates are passed relative to the window's top-left corner, as for
                        ' clicks.
                        w = WindowList(s).HandleMouseMove(x - WindowX(s), y - WindowY(s))
                        WindowFlag(s) = w.Flag

                        ' LastOverlayWindow holds the WindowID of the window whose overlay is
                        ' showing, with 0 meaning none. Moving onto a different window clears the
                        ' old overlay before the new window can claim it.
                        If w.Overlay Or LastOverlayWindow > 0 Then
                            If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(s) Then
                                ClearOverlaySpecificWindow(LastOverlayWindow)
                            End If
                            If w.Overlay Then LastOverlayWindow = WindowID(s)
                        End If

                        ' Of all the command types, a move reacts only to refresh 29 of the info
                        ' bar, and returns at once with a redraw.
                        If w.Counter > -1 Then
                            Dim i As Integer
                            For i = 0 To w.Counter
                                If w.CommandType(i) = 4 Then
                                    If w.CommandData(i) = 29 Then
                                        WindowList(GetNr(WUp)).DoRefresh()
                                        WindowFlag(GetNr(WUp)) = True
                                        cs.flag = True
                                        Return cs
                                    End If
                                End If
                            Next
                        End If
                        ' Keeps a True already set by a button hover change even when the window
                        ' itself needs no redraw.
                        If cs.flag = False Then cs.flag = w.Flag
                        Return cs
                    End If
                End If

            Next

            ' The pointer is over no window, so any overlay still showing is cleared and a redraw
            ' is requested.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                cs.flag = True
            End If

            Return cs
        End If
        Return cs
    End Function

    ''' <summary>
    ''' Ticks every window from the highest index down, wherever the pointer is. A window's flag is
    ''' only raised here, never lowered, so a redraw already pending from input survives a quiet
    ''' tick. Commands are read only from windows whose tick returned a set flag, and only some are
    ''' handled: screen and popup changes, refresh 20, 18 and 12, removal 3, 2 and 5, and add 35.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim s As Integer
        Dim w As WindowReturnClass
        Dim cs As New ScreenReturnClass

        If WindowCounter > -1 Then
            For s = WindowCounter To 0 Step -1
                w = WindowList(s).handleTimer()
                If WindowFlag(s) = False Then
                    If w.Flag Then
                        WindowFlag(s) = w.Flag
                    End If
                End If
                ' A window whose tick reports no change has its commands ignored, even if its
                ' Counter is above -1.
                If w.Flag = True Then
                    If w.Counter > -1 Then
                        Dim i As Integer
                        For i = 0 To w.Counter
                            If w.CommandType(i) = 3 Then
                                cs.NewScreen = w.CommandData(i)
                                Return cs
                            End If
                            If w.CommandType(i) = 5 Then
                                cs.OpenPopUp = True
                                cs.NewScreen = w.CommandData(i)
                                Return cs
                            End If
                            If w.CommandType(i) = 6 Then
                                cs.ClosePopUp = True
                                cs.NewScreen = 0
                                Return cs
                            End If
                            If w.CommandType(i) = 4 Then
                                If w.CommandData(i) = 20 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                    cs.flag = True
                                End If
                                ' Refresh 18 here redraws only the right column, not the Layout 1
                                ' left column.
                                If w.CommandData(i) = 18 Then
                                    WindowList(GetNr(WLeft)).DoRefresh()
                                    WindowFlag(GetNr(WLeft)) = True
                                    cs.flag = True
                                End If
                                If w.CommandData(i) = 12 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                    cs.flag = True
                                End If
                            End If
                            ' Each removal also raises the screen flag, so the screen redraws
                            ' after a panel disappears.
                            If w.CommandType(i) = 1 Then
                                If w.CommandData(i) = 3 Then
                                    RemoveWindow(WRight)
                                    cs.flag = True
                                End If
                                If w.CommandData(i) = 2 Then
                                    RemoveWindow(WLeft)
                                    cs.flag = True
                                    RemoveWindow(Wleft2)
                                    cs.flag = True
                                End If
                                If w.CommandData(i) = 5 Then
                                    RemoveWindow(WDown)
                                    cs.flag = True
                                End If
                            End If
                            If w.CommandType(i) = 2 Then
                                If w.CommandData(i) = 35 Then
                                    WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    cs.flag = True
                                    w.Flag = True
                                End If
                            End If
                        Next
                    End If
                    ' The screen flag becomes True once any window's tick reports a change, and
                    ' later windows cannot clear it.
                    If w.Flag = True Then
                        cs.flag = w.Flag
                    End If

                End If
            Next
            Return cs

        End If
        Return cs
    End Function


    ''' <summary>
    ''' Offers the key to every window from the highest index down, with no hit test, so several
    ''' windows can act on one key press. Each window's commands are handled as for clicks.
    ''' Processing goes on to lower windows unless a screen or popup command returns first.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim s As Integer
        Dim w As New WindowReturnClass
        Dim cs As New ScreenReturnClass

        If WindowCounter > -1 Then

            For s = WindowCounter To 0 Step -1
                w = WindowList(s).HandleKeyPress(nr)
                ' As with the timer, a key only raises a window's redraw flag and never lowers it.
                If WindowFlag(s) = False Then
                    WindowFlag(s) = w.Flag
                End If
                If w.Counter > -1 Then
                    Dim i2 As Integer
                    For i2 = 0 To w.Counter
                        If w.CommandType(i2) = 3 Then
                            cs.NewScreen = w.CommandData(i2)
                            Return cs
                        End If
                        If w.CommandType(i2) = 5 Then
                            cs.OpenPopUp = True
                            cs.NewScreen = w.CommandData(i2)
                            Return cs
                        End If
                        If w.CommandType(i2) = 6 Then
                            cs.ClosePopUp = True
                            cs.NewScreen = 0
                            Return cs
                        End If
                        If w.CommandType(i2) = 4 Then
                            If w.CommandData(i2) = 18 Then
                                If GetNr(WLeft) > -1 Then
                                    WindowList(GetNr(WLeft)).DoRefresh()
                                    WindowFlag(GetNr(WLeft)) = True
                                End If
                                If GetNr(Wleft2) > -1 Then
                                    WindowList(GetNr(Wleft2)).DoRefresh()
                                    WindowFlag(GetNr(Wleft2)) = True
                                End If
                            End If
                            If w.CommandData(i2) = 40 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If w.CommandData(i2) = 20 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If w.CommandData(i2) = 12 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If w.CommandData(i2) = 53 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If w.CommandData(i2) = 52 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If w.CommandData(i2) = 44 Then
                                WindowList(GetNr(WOrder)).DoRefresh()
                                WindowFlag(GetNr(WOrder)) = True
                            End If
                            If w.CommandData(i2) = 39 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If w.CommandData(i2) = 29 Then
                                WindowList(GetNr(WUp)).DoRefresh()
                                WindowFlag(GetNr(WUp)) = True
                            End If
                            If w.CommandData(i2) = 66 Then
                                WindowList(GetNr(WRes)).DoRefresh()
                                WindowFlag(GetNr(WRes)) = True
                            End If
                            If w.CommandData(i2) = 25 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If w.CommandData(i2) = 30 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If w.CommandData(i2) = 35 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If w.CommandData(i2) = 61 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If w.CommandData(i2) = 63 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                        End If
                        ' Removal codes match those for clicks: 3 the middle slot, 8 or 66 the
                        ' resource bar, 2 both side columns, 5 the bottom panel.
                        If w.CommandType(i2) = 1 Then
                            If w.CommandData(i2) = 3 Then RemoveWindow(WRight)
                            If w.CommandData(i2) = 8 Then RemoveWindow(WRes)
                            If w.CommandData(i2) = 8 Or w.CommandData(i2) = 66 Then RemoveWindow(WRes)
                            If w.CommandData(i2) = 2 Then
                                RemoveWindow(WLeft)
                                RemoveWindow(Wleft2)
                            End If
                            If w.CommandData(i2) = 5 Then RemoveWindow(WDown)
                        End If
                        ' Adds repoint the slot fields just as in HandleMouseClick, without
                        ' removing the panel already in the slot.
                        If w.CommandType(i2) = 2 Then
                            If w.CommandData(i2) = 18 Then
                                WLeft = AddWindow(New PlayMainWindowClass(Game, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
                                If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(TGame, 0), 0, 35, 220, Game.ScreenHeight - 305)
                            End If

                            If w.CommandData(i2) = 12 Then
                                If Game.EditObj.Layout = 1 Then
                                    WRight = AddWindow(New MapWindowClass(TGame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
                                Else
                                    WRight = AddWindow(New MapWindowClass(TGame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
                                End If
                            End If

                            If w.CommandData(i2) = 53 Then WRight = AddWindow(New BigMiniMapWindowClass(Game, 305, 0), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                            If w.CommandData(i2) = 52 Then WRight = AddWindow(New ProdFlapWindowClass(TGame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                            If w.CommandData(i2) = 66 Then
                                If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                                    WRes = AddWindow(New ResourceWindowClass(TGame, 220), 0, 0, Game.ScreenWidth, 35)
                                Else
                                    WRes = AddWindow(New ResourceWindowClass(TGame, 0), 0, 0, Game.ScreenWidth - 220, 35)
                                End If
                            End If
                            If w.CommandData(i2) = 25 Then WDown = AddWindow(New ProdWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 48 Then WDown = AddWindow(New BuildWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 28 Then WDown = AddWindow(New NewUnitWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 59 Then WDown = AddWindow(New NewUnit2WindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 30 Then WDown = AddWindow(New TransferWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 61 Then WDown = AddWindow(New OfficerPoolWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 63 Then WDown = AddWindow(New ChangeModelWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 51 Then WDown = AddWindow(New AirSupplyWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 35 Then WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 20 Then WDown = AddWindow(New PlayExtraWindowClass2(Game, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)
                            If w.CommandData(i2) = 45 Then WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 38 Then WDown = AddWindow(New OldResearchWindowClass(Game), OffSetX, OffSetY, 1024, 768)
                            If w.CommandData(i2) = 65 Then WDown = AddWindow(New SFDesignWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            If w.CommandData(i2) = 39 Then WDown = AddWindow(New DipWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                        End If
                    Next
                End If
            Next
            ' Whenever windows exist, every key press reports True, even if no window used the
            ' key.
            cs.flag = True
            Return cs
        End If
        Return cs
    End Function
End Class
