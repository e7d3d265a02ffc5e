' Hosts the whole game in one window and passes every mouse, key and timer event to the current
' screen object in Screeny. Each screen handler returns a ScreenReturnClass; its NewScreen,
' OpenPopUp, ClosePopUp and flag fields tell the form to swap in a new screen, set the current one
' aside under a pop-up, bring back the stored one, or just repaint. A timer starts everything: its
' first tick runs FinishUp, and nothing is handled until StartupPhase reaches 2. The Buisy flag
' keeps handlers from overlapping, so an event that arrives while it is set is dropped, not
' queued. All drawing goes through PaintScreeny, which copies the screen's bitmap onto the window.
Partial Public Class Form1
    Inherits ImmoveableForm

    ''' <summary>
    ''' Created in FinishUp and also published as the shared TGame, so both names refer to the same
    ''' object.
    ''' </summary>
    Dim Game As GameClass
    ''' <summary>
    ''' The current screen; every input handler, paint and tick goes to it. It is Nothing until
    ''' FinishUp runs, which is why every handler first checks StartupPhase.
    ''' </summary>
    Public Screeny As ScreenClass
    ''' <summary>
    ''' The screen that was current when a pop-up opened. It is set only when empty, so with nested
    ''' pop-ups it keeps the first screen underneath, and ClosePopUp restores it and clears it.
    ''' </summary>
    Public StoredScreeny As ScreenClass
    ''' <summary>
    ''' True from a left press until the next mouse-up of any button; it is mirrored into
    ''' DrawMod.MouseClicked.
    ''' </summary>
    Public MouseClicked As Boolean
    Dim MouseTime As Date
    Public FullScreen As Boolean
    Public RightMousePressed As Boolean
    ''' <summary>
    ''' Last cursor position from any mouse event. The timer has no mouse arguments, so it passes
    ''' these to HandleTooltip.
    ''' </summary>
    Public LastMouseX As Integer
    Public LastMouseY As Integer
    ''' <summary>
    ''' Cursor position at the moment the tooltip text last changed, recorded by the timer.
    ''' </summary>
    Public LastTipX As Integer
    Public LastTipY As Integer
    ''' <summary>
    ''' 0 before the first tick, 1 while FinishUp runs and 2 once the first screen has been painted.
    ''' Input handlers, OnPaint and the normal tick do nothing below 2.
    ''' </summary>
    Dim StartupPhase As Integer
    ''' <summary>
    ''' Counts timer ticks between forced garbage collections.
    ''' </summary>
    Dim CollectCount As Integer
    ''' <summary>
    ''' Guard against overlap. Each handler returns at once if it is set, sets it while working and
    ''' clears it on every exit path.
    ''' </summary>
    Public Buisy As Boolean
    ''' <summary>
    ''' Win32 metric lookup, used only by the non-full-screen size and cursor adjustments.
    ''' </summary>
    Declare Auto Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' The constructor does no game work: enabling the timer means the first tick runs the startup,
    ''' after the window has had a chance to show.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' The wait cursor stays until the end of FinishUp, which sets it back to the default.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Cursor = Cursors.WaitCursor

    End Sub

    ''' <summary>
    ''' Builds the game, runs the licence helper, sizes the window to the screen, creates and paints
    ''' the first screen, and finally sets StartupPhase to 2 so that input and painting start. The
    ''' DoEvents calls let pending window messages run around the slow GameClass construction.
    ''' </summary>
    Sub FinishUp()

        Application.DoEvents()
        Game = New GameClass(Me)
        Application.DoEvents()

        Dim graph As Graphics

        ' One Graphics object serves both the DPI read and the first paint; it is disposed at the
        ' end.
        graph = Graphics.FromHwnd(Me.Handle)
        DPIx = CInt(graph.DpiX)
        DPIy = CInt(graph.DpiY)

        Dim Path = System.AppDomain.CurrentDomain.BaseDirectory
        ' The helper executable is looked up in the application's own base directory.
        Dim myProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(Path + "ATGoldRez.exe")
        Dim processID As Integer
        processID = myProcess.Id

        ' This blocks the UI thread until the helper ends. ExitCode keeps -1 only if the process
        ' is somehow still reported as running.
        myProcess.WaitForExit()
        Dim ExitCode As Integer
        ExitCode = -1

        If myProcess.HasExited Then
            ExitCode = myProcess.ExitCode
        End If

        Dim OK As Int32

        ' Only exit code 1 lets startup go on. Any other code, including -1, shows the message
        ' with the code and ends the program at once.
        If ExitCode = 1 Then
            OK = 1
        Else
            OK = 0
            MsgBox("There is an error with your serial number. Please go to www.publisher.example/helpdesk/ for assistance.  Error Code: " + Str(ExitCode), MsgBoxStyle.OkOnly, "License Check")
            End
        End If

        Game.EditObj.ShownWelcome = False

        Game.FormRef = Me
        TGame = Game

        ' The window is first sized to the working area, but the Bounds assignment below replaces
        ' this with the full primary screen bounds, so the window covers the whole screen.
        Dim ScreenRect As Rectangle
        ScreenRect = SystemInformation.WorkingArea()
        Me.Width = ScreenRect.Width
        Me.Height = ScreenRect.Height
        Me.Location = New Point(0, 0)

        Me.Bounds = Screen.PrimaryScreen.Bounds
        Me.BackColor = Color.Black
        Me.Visible = True

        Label1.Dispose()

        ' Game.ScreenWidth and Game.ScreenHeight come from whichever branch runs, and the timer's
        ' edge-scrolling test compares the cursor against them.
        FullScreen = True

        If FullScreen = False Then
            Game.ScreenHeight = Me.Height - ((GetSystemMetrics(33) * 2) + GetSystemMetrics(4))
            Game.ScreenWidth = Me.Width - (GetSystemMetrics(32) * 2)
        Else
            Game.ScreenHeight = Me.Height
            Game.ScreenWidth = Me.Width
        End If


        InitSound(Me)

        ' ModIntroType chooses the first screen: 0 gives FirstScreenClass, any other value gives
        ' FirstScreenClass2.
        If TGame.ModIntroType = 0 Then
            Screeny = New FirstScreenClass(Game, Me)
        Else
            Screeny = New FirstScreenClass2(Game, Me, True)
        End If

        ' The first frame is drawn directly here, because OnPaint ignores paint requests until
        ' StartupPhase is set to 2 below.
        Dim MemB As Bitmap
        MemB = Screeny.Paint
        DrawSimple(graph, MemB, 0, 0)
        Timer1.Enabled = True
        StartupPhase = 2
        Me.Cursor = System.Windows.Forms.Cursors.Default
        If Not IsNothing(graph) Then
            graph.Dispose()
            graph = Nothing
        End If
    End Sub

    Sub Startup()
        ' Runs once, on the first timer tick, so that the Loading window is shown before the work starts.
        FinishUp()
    End Sub

    ''' <summary>
    ''' Once the game is running the base background fill is skipped, so it does not paint over the
    ''' screen bitmap before PaintScreeny redraws it.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        If StartupPhase >= 2 Then Return
        MyBase.OnPaintBackground(e)
    End Sub

    ''' <summary>
    ''' Estimate from a 32-bit frame the size of the form plus the screen's own figure. Example:
    ''' 1920 x 1080 gives 32 * 2073600 / 8000 = 8294.4, rounded by CInt to 8294.
    ''' </summary>
    Public Function GetMemorySize() As Integer
        GetMemorySize = CInt((32 * Me.Width * Me.Height) / 8000)
        GetMemorySize += Screeny.GetMemorySize
    End Function

    ''' <summary>
    ''' Redraws only the invalidated region, and only when it has a non-zero area.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        If StartupPhase < 2 Then Exit Sub
        If Not Screeny Is Nothing Then
            If e.ClipRectangle.Width > 0 And e.ClipRectangle.Height > 0 Then
                PaintScreeny(e.ClipRectangle)

            End If

        End If
    End Sub

#Region " MouseFns "

    ''' <summary>
    ''' Left is passed to the screen as button code 1 and right as 2. Any other button leaves the
    ''' code at 0 and touches none of the pressed flags.
    ''' </summary>
    Private Sub Form1_Mousedown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        Dim Button As Integer

        If StartupPhase < 2 Then Return
        If Buisy = True Then Exit Sub
        Buisy = True

        If e.Button = Windows.Forms.MouseButtons.Left Then
            Button = 1
            ' MouseTime records when the left press happened.
            MouseTime = Now
            MouseClicked = True
            DrawMod.MouseClicked = True
            RightMousePressed = False
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            Button = 2
            MouseClicked = False
            DrawMod.MouseClicked = False
            RightMousePressed = True
        End If
        LastMouseX = e.X
        LastMouseY = e.Y

        ' Screens that disallow the right mouse button never see the click; Buisy must be cleared
        ' before this early exit.
        If Button = 2 And Screeny.AllowRightMouse = False Then
            Buisy = False
            Exit Sub
        End If

        Dim ScreenRet As ScreenReturnClass
        ScreenRet = Screeny.HandleMouseClick(e.X, e.Y, Button)

        ' NewScreen above 0 replaces the screen. With OpenPopUp the old screen is kept in
        ' StoredScreeny; otherwise it is disposed before the new one is built.
        If ScreenRet.NewScreen > 0 Then
            If ScreenRet.OpenPopUp Then
                If IsNothing(StoredScreeny) = True Then StoredScreeny = Screeny
            Else
                Screeny.Dispose()
            End If

            ' Each code from 1 to 16 selects one screen class. The same table appears in every
            ' handler, so a new screen code has to be added to all of them.
            If ScreenRet.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)

            If ScreenRet.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ScreenRet.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ScreenRet.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ScreenRet.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ScreenRet.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ScreenRet.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ScreenRet.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ScreenRet.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ScreenRet.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ScreenRet.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ' The new screen has just been painted, so the flag is cleared to keep the check below
            ' from painting a second time.
            ScreenRet.flag = False
        ElseIf ScreenRet.ClosePopUp Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate.Invoke()
            Screeny.FlagAll()
            PaintScreeny()
            ' Buisy has to be cleared before the direct tick call, because Timer1_Tick returns at
            ' once when it is set.
            Buisy = False

            Timer1_Tick(sender, e)
            Exit Sub
        End If

        If ScreenRet.flag = True Then
            PaintScreeny()
        End If

        ' A full collection runs after every mouse press that reaches the screen.
        GC.Collect()
        Buisy = False

    End Sub
    ''' <summary>
    ''' Same dispatch as mouse-down, but the screen gets the raw MouseButtons value instead of the
    ''' 1/2 code. No AllowRightMouse check is made on release.
    ''' </summary>
    Private Sub Form1_Mouseup(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If StartupPhase < 2 Then Return
        If Buisy = True Then Exit Sub
        Buisy = True

        ' Any button release clears the left-press flags, while only a right release clears
        ' RightMousePressed.
        MouseClicked = False
        DrawMod.MouseClicked = False
        If e.Button = Windows.Forms.MouseButtons.Right Then
            RightMousePressed = False
        End If

        LastMouseX = e.X
        LastMouseY = e.Y

        Dim ScreenRet As ScreenReturnClass
        ScreenRet = Screeny.HandleMouseUp(e.X, e.Y, e.Button)
        If ScreenRet.NewScreen > 0 Then
            If ScreenRet.OpenPopUp Then
                If IsNothing(StoredScreeny) = True Then StoredScreeny = Screeny
            Else
                Screeny.Dispose()
            End If

            If ScreenRet.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)

            If ScreenRet.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ScreenRet.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ScreenRet.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ScreenRet.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ScreenRet.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ScreenRet.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ScreenRet.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ScreenRet.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ScreenRet.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ScreenRet.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ScreenRet.flag = False
        ElseIf ScreenRet.ClosePopUp Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate.Invoke()
            Screeny.FlagAll()
            PaintScreeny()
            Buisy = False

            Timer1_Tick(sender, e)
            Exit Sub
        End If

        If ScreenRet.flag = True Then
            PaintScreeny()
        End If

        GC.Collect()
        Buisy = False

    End Sub
    Private Sub Form1_mouseleave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        If StartupPhase < 2 Then Exit Sub
        ' Clears only the shared DrawMod flag; the form's own MouseClicked is left as it was.
        DrawMod.MouseClicked = False
    End Sub
    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If StartupPhase < 2 Then Return
        If Buisy = True Then Return
        Buisy = True

        ' The hover cell is reset to -1 before each move, so it stays -1 unless the screen's move
        ' handler sets it again.
        Game.EditObj.MouseOverX = -1
        Game.EditObj.MouseOverY = -1

        LastMouseX = e.X
        LastMouseY = e.Y

        Dim ScreenRet As ScreenReturnClass
        ' A move never changes the screen; its result is used only to decide whether to repaint.
        ScreenRet = Screeny.HandleMouseMove(e.X, e.Y)

        If ScreenRet.flag = True Then
            PaintScreeny()
        End If

        Buisy = False

    End Sub
#End Region

#Region " KeyActions "
    ''' <summary>
    ''' Key presses follow the same screen-change and pop-up path as the mouse handlers, with the
    ''' key code passed through Val.
    ''' </summary>
    Private Sub Form1_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If StartupPhase < 2 Then Return
        If Buisy = True Then Exit Sub
        Buisy = True

        Dim ScreenRet As ScreenReturnClass
        ScreenRet = Screeny.HandleKeyPress(Val(e.KeyValue))

        If ScreenRet.NewScreen > 0 Then
            If ScreenRet.OpenPopUp Then
                If IsNothing(StoredScreeny) = True Then StoredScreeny = Screeny
            Else
                Screeny.Dispose()
            End If

            If ScreenRet.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)

            If ScreenRet.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ScreenRet.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ScreenRet.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ScreenRet.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ScreenRet.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ScreenRet.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ScreenRet.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ScreenRet.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ScreenRet.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ScreenRet.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ScreenRet.flag = False
        ElseIf ScreenRet.ClosePopUp Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate.Invoke()
            Screeny.FlagAll()
            PaintScreeny()
            Buisy = False

            Timer1_Tick(sender, e)
            Exit Sub
        End If

        If ScreenRet.flag = True Then
            PaintScreeny()
        End If
        Buisy = False

    End Sub

    ''' <summary>
    ''' Key releases go to the screen's HandleKeyup and share the same screen-change table.
    ''' </summary>
    Private Sub Form1_Keyup(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        If StartupPhase < 2 Then Return
        If Buisy = True Then Exit Sub
        Buisy = True

        Dim ScreenRet As ScreenReturnClass = Screeny.HandleKeyup(Val(e.KeyValue))
        If ScreenRet.NewScreen > 0 Then

            ' On key up a pop-up keeps the current screen in the pop-up store; otherwise it is disposed.
            If ScreenRet.OpenPopUp Then
                If IsNothing(StoredScreeny) = True Then StoredScreeny = Screeny
            Else
                Screeny.Dispose()
            End If

            If ScreenRet.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)

            If ScreenRet.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ScreenRet.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ScreenRet.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ScreenRet.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ScreenRet.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ScreenRet.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ScreenRet.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ScreenRet.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ScreenRet.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ScreenRet.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ScreenRet.flag = False
        ElseIf ScreenRet.ClosePopUp = True Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate.Invoke()
            Screeny.FlagAll()
            PaintScreeny()
            Buisy = False

            Timer1_Tick(sender, e)
            Exit Sub
        End If

        If ScreenRet.flag = True Then
            PaintScreeny()
        End If
        Buisy = False

    End Sub
    ''' <summary>
    ''' Lets other code ask the current screen to refresh its contents and then repaints the whole
    ''' window. A request made while another handler is busy is dropped.
    ''' </summary>
    Sub DoRefresh()

        If StartupPhase < 2 Then Exit Sub
        If Buisy = True Then Exit Sub
        Buisy = True

        Screeny.DoRefresh()
        PaintScreeny()
        Buisy = False

    End Sub

#End Region

    ''' <summary>
    ''' Drives startup on its first call and afterwards runs the periodic work: tooltip update,
    ''' pulsing alpha counter, edge-scroll detection and the screen's own timer handler.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The counter runs from 1 to 21, so a collection is forced on every 21st tick, whatever
        ' the startup phase.
        CollectCount += 1
        If CollectCount > 20 Then
            GC.Collect()
            CollectCount = 0
        End If

        Dim X As Integer
        Dim Y As Integer
        Dim Text As String
        Dim ScreenRet As ScreenReturnClass

        ' The first tick moves to phase 1 before calling Startup, so any tick that comes in during
        ' FinishUp returns through the next branch.
        If StartupPhase = 0 Then
            StartupPhase = 1
            Startup()
            Exit Sub
        ElseIf StartupPhase < 2 Then
            Exit Sub
        ElseIf Buisy = True Then
            Exit Sub
        End If
        Buisy = True

        ' If either of these data values is 1, the program shows the message and ends immediately.
        If Game.Data.RuleVar(839) = 1 Or Game.Data.UseAI = 1 Then
            MsgBox("Not allowed data structure discovered. Exiting.", MsgBoxStyle.ApplicationModal, "Advanced Tactics : Gold Edition")
            End
        End If

        ' The tooltip text is captured before the tooltip and timer handlers run, so a change can
        ' be detected afterwards.
        Text = Game.EditObj.TipText
        Screeny.HandleTooltip(LastMouseX, LastMouseY)

        ' CounterAlpha swings between 127 and 255 in steps of 32, and CounterAlpha2 gives the
        ' direction. Rising from 127: 159, 191, 223, 255, then 287 is clamped to 255 and the
        ' direction flips. Falling: 223, 191, 159, then 127 is below 128, so it resets to 127 and
        ' flips back.
        If Game.EditObj.CounterAlpha2 < 1 Then
            If Game.EditObj.CounterAlpha < 128 Then Game.EditObj.CounterAlpha = 127
            Game.EditObj.CounterAlpha += 32
            If Game.EditObj.CounterAlpha > 255 Then
                Game.EditObj.CounterAlpha = 255
                Game.EditObj.CounterAlpha2 = 1
            End If
        Else
            Game.EditObj.CounterAlpha -= 32
            If Game.EditObj.CounterAlpha < 128 Then
                Game.EditObj.CounterAlpha = 127
                Game.EditObj.CounterAlpha2 = 0
            End If
        End If

        ' In full screen the position from PointToScreen is used as it is; otherwise the Win32
        ' metrics are subtracted and 2 is added.
        If FullScreen Then
            X = Me.PointToScreen(Cursor.Position).X
            Y = Me.PointToScreen(Cursor.Position).Y
        Else
            X = Me.PointToScreen(Cursor.Position).X - (GetSystemMetrics(32) * 1) + 2
            Y = Me.PointToScreen(Cursor.Position).Y - ((GetSystemMetrics(33) * 1) + GetSystemMetrics(4)) + 2
        End If

        ' Later tests override earlier ones, so a corner picks the side tested last. Example: the
        ' cursor at (0, 0) first gets 1 from the top test and then 4 from the left test. The codes
        ' are 1 top, 2 right, 3 bottom and 4 left, with 0 for no edge.
        If FullScreen Then
            Game.EditObj.ScrollDir = 0
            If X >= Game.ScreenWidth - 1 Then Game.EditObj.ScrollDir = 2
            If Y >= Game.ScreenHeight - 1 Then Game.EditObj.ScrollDir = 3
            If Y <= 1 Then Game.EditObj.ScrollDir = 1
            If X <= 1 Then Game.EditObj.ScrollDir = 4
        Else
            Game.EditObj.ScrollDir = 0
            If X >= Screen.PrimaryScreen.Bounds.Right Then Game.EditObj.ScrollDir = 2
            If Y >= Screen.PrimaryScreen.Bounds.Bottom Then Game.EditObj.ScrollDir = 3
            If Y <= 1 Then Game.EditObj.ScrollDir = 1
            If X <= 1 Then Game.EditObj.ScrollDir = 4
        End If

        ScreenRet = Screeny.HandleTimer()

        ' A changed tooltip forces a full repaint only when the screen is staying the same, and
        ' the tip position is recorded at that moment.
        If ScreenRet.NewScreen <= 0 And ScreenRet.ClosePopUp = False And Text <> Game.EditObj.TipText Then

            LastTipX = LastMouseX
            LastTipY = LastMouseY

            Screeny.FlagAll()
            ScreenRet.flag = True
        End If

        If ScreenRet.NewScreen > 0 Then

            If ScreenRet.OpenPopUp Then
                ' As in the input handlers, only the first underlying screen is stored.
                If IsNothing(StoredScreeny) = True Then StoredScreeny = Screeny
            Else
                Screeny.Dispose()
            End If

            If ScreenRet.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ScreenRet.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)

            If ScreenRet.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)
            If ScreenRet.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ScreenRet.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ScreenRet.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ScreenRet.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ScreenRet.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ScreenRet.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ScreenRet.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ScreenRet.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ScreenRet.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ScreenRet.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ScreenRet.flag = False

        ElseIf ScreenRet.ClosePopUp Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate.Invoke()
            Screeny.FlagAll()
            PaintScreeny()
            Buisy = False

            ' The nested tick runs the restored screen's timer handler right away, and it also
            ' advances CollectCount.
            Timer1_Tick(sender, e)
            Exit Sub
        End If

        If ScreenRet.flag = True Then
            PaintScreeny()
        End If
        Buisy = False

    End Sub

    ''' <summary>
    ''' Paints the whole window; the rectangle overload treats this size as the full-frame case.
    ''' </summary>
    Sub PaintScreeny()
        PaintScreeny(New Rectangle(0, 0, Me.Width, Me.Height))


    End Sub

    ''' <summary>
    ''' The screen always renders its complete bitmap. A rectangle at the origin with the form's
    ''' full size is drawn whole, and any other rectangle copies only that region to the window.
    ''' </summary>
    Sub PaintScreeny(ByVal rect As Rectangle)
        Dim MemB As Bitmap
        Dim graph As Graphics

        graph = Graphics.FromHwnd(Me.Handle)
        If rect.X = 0 And rect.Y = 0 And rect.Width = Me.Width And rect.Height = Me.Height Then
            MemB = Screeny.Paint
            DrawSimple(graph, MemB, 0, 0)
        Else
            MemB = Screeny.Paint

            DrawSimplePart(graph, MemB, rect)
        End If
        graph.Dispose()
        graph = Nothing

    End Sub


End Class
