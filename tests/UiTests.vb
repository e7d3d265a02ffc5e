' Tests of the rules the screens rest on: window and part ids, the routing of input from a screen
' to its windows and parts, and the turning of window commands into the screen's return for Form1.
Public Class UiTests

    ' A window that remembers where it was clicked and answers with the commands it was given.
    Private Class ProbeWindow
        Inherits WindowClass
        ''' <summary>
        ''' Both start at -1 so a test can tell a window that never received a click, as the check
        ''' on the lower window's ClickX does.
        ''' </summary>
        Public ClickX As Integer = -1
        Public ClickY As Integer = -1
        ''' <summary>
        ''' Returned as is from every click; tests fill it or swap in a new one between clicks, so
        ''' the screen sees exactly the commands and flag they set.
        ''' </summary>
        Public Answer As WindowReturnClass

        Public Sub New(ByVal tgame As GameClass, ByVal w As Integer, ByVal h As Integer)
            MyBase.New(tgame, w, h, -1)
            ' Starts as an empty answer, so a click before any setup still returns an object
            ' rather than Nothing.
            Answer = New WindowReturnClass
        End Sub

        ''' <summary>
        ''' Replaces the base routing to parts and only records the point, which the screen passes
        ''' relative to this window's top-left corner.
        ''' </summary>
        Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
            ClickX = x
            ClickY = y
            Return Answer
        End Function
    End Class

    ' A window of plain parts, clicked and hovered through the base routing.
    Private Class PartsWindow
        Inherits WindowClass
        Public Sub New(ByVal tgame As GameClass)
            MyBase.New(tgame, 300, 200, -1)
        End Sub
    End Class

    Private Class ProbeScreen
        Inherits ScreenClass
        Public Sub New(ByVal tgame As GameClass)
            MyBase.New(tgame, -1, Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' Builds a game with no Form1, then points DrawMod at it with 96 DPI, as TestGame.NewGame
    ''' does; EditObj is created only if the constructor left it empty.
    ''' </summary>
    Private Shared Function NewGame() As GameClass
        Dim game As New GameClass(Nothing)
        game.ScreenWidth = 1024
        game.ScreenHeight = 768
        If IsNothing(game.EditObj) Then game.EditObj = New EditClass(game.AppPath & "editobj.txt")
        DrawMod.TGame = game
        DrawMod.DPIx = 96
        DrawMod.DPIy = 96
        Return game
    End Function

    <Fact>
    Public Sub WindowIdsStayValidWhenAnotherWindowIsRemoved()
        Dim game As GameClass = NewGame()
        Dim screen As New ProbeScreen(game)
        Dim left As New ProbeWindow(game, 100, 100)
        Dim middle As New ProbeWindow(game, 100, 100)
        Dim right As New ProbeWindow(game, 100, 100)
        ' AddWindow returns an id, not a list position; GetNr turns an id into the window's
        ' current index in WindowList.
        Dim idLeft As Integer = screen.AddWindow(left, 0, 0, 100, 100)
        Dim idMiddle As Integer = screen.AddWindow(middle, 200, 0, 100, 100)
        Dim idRight As Integer = screen.AddWindow(right, 400, 0, 100, 100)

        ' Removing the first window shifts the other two down the list, so only their ids, looked
        ' up through GetNr, still find them.
        screen.RemoveWindow(idLeft)
        Dim idNew As Integer = screen.AddWindow(New ProbeWindow(game, 10, 10), 600, 0, 10, 10)

        Assert.Same(middle, screen.WindowList(screen.GetNr(idMiddle)))
        Assert.Same(right, screen.WindowList(screen.GetNr(idRight)))
        Assert.Equal(400, screen.WindowX(screen.GetNr(idRight)))
        Assert.Equal(-1, screen.GetNr(idLeft))
        ' A new window gets a fresh id, never the removed one, so a stale id cannot reach it.
        Assert.NotEqual(idLeft, idNew)
        ' Removing an id that is gone already leaves the others in place.
        screen.RemoveWindow(idLeft)
        ' WindowCounter is the last index: middle, right and the new window remain, so it is 2.
        Assert.Equal(2, screen.WindowCounter)
    End Sub

    <Fact>
    Public Sub ClickReachesOnlyTheTopWindowUnderThePointInItsOwnCoordinates()
        Dim game As GameClass = NewGame()
        Dim screen As New ProbeScreen(game)
        Dim below As New ProbeWindow(game, 400, 300)
        Dim above As New ProbeWindow(game, 200, 100)
        screen.AddWindow(below, 100, 50, 400, 300)
        screen.AddWindow(above, 300, 200, 200, 100)
        ' The flag set here must come back as cs.flag, which shows the screen passes the window's
        ' answer on.
        above.Answer.SetFlag(True)

        ' Worked: 350,230 lies in both windows (below spans 100..499 by 50..349, above 300..499 by
        ' 200..299); the later-added window is on top and gets 350-300=50, 230-200=30.
        Dim cs As ScreenReturnClass = screen.HandleMouseClick(350, 230, 1)

        Assert.Equal(50, above.ClickX)
        Assert.Equal(30, above.ClickY)
        Assert.Equal(-1, below.ClickX)
        Assert.True(cs.flag)
        ' A point only the lower window holds reaches it, relative to its own corner.
        screen.HandleMouseClick(150, 80, 1)
        ' 150,80 is left of the upper window's x 300, so the lower window gets it as 150-100=50
        ' and 80-50=30.
        Assert.Equal(50, below.ClickX)
        Assert.Equal(30, below.ClickY)
    End Sub

    <Fact>
    Public Sub WindowCommandsTurnIntoTheScreensReturn()
        Dim game As GameClass = NewGame()
        Dim screen As New ProbeScreen(game)
        Dim w As New ProbeWindow(game, 200, 200)
        screen.AddWindow(w, 0, 0, 200, 200)

        ' Type 5 opens screen CommandData as a pop-up; the first screen command wins.
        w.Answer.AddCommand(4, 12)
        w.Answer.AddCommand(5, 14)
        ' Added after the type 5 command, so NewScreen stays 14 rather than 1.
        w.Answer.AddCommand(3, 1)
        Dim cs As ScreenReturnClass = screen.HandleMouseClick(10, 10, 1)
        Assert.True(cs.OpenPopUp)
        Assert.Equal(14, cs.NewScreen)

        w.Answer = New WindowReturnClass
        ' Type 3 alone sets NewScreen to 13 without a pop-up.
        w.Answer.AddCommand(3, 13)
        cs = screen.HandleMouseClick(10, 10, 1)
        Assert.False(cs.OpenPopUp)
        Assert.Equal(13, cs.NewScreen)

        w.Answer = New WindowReturnClass
        ' Type 6 closes the pop-up, and NewScreen comes back 0.
        w.Answer.AddCommand(6, 0)
        cs = screen.HandleMouseClick(10, 10, 1)
        Assert.True(cs.ClosePopUp)
        Assert.Equal(0, cs.NewScreen)
    End Sub

    <Fact>
    Public Sub PartIdsStayValidAndClicksReachThePartUnderThePoint()
        Dim game As GameClass = NewGame()
        Dim w As New PartsWindow(game)
        ' AddSubPart returns an id; button A covers 0..49 by 0..34, button B 100..149 by 0..34.
        Dim a As Integer = w.AddSubPart(New TextButtonPartClass("A", 50, "", w.OwnBitmap, 0, 0, False, False), 0, 0, 50, 35, 1)
        Dim b As Integer = w.AddSubPart(New TextButtonPartClass("B", 50, "", w.OwnBitmap, 100, 0, False, False), 100, 0, 50, 35, 1)
        Dim text As New TextAreaClass2(game, 100, 2, New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel), _
            "one" & vbCrLf & "two" & vbCrLf & "three" & vbCrLf & "four" & vbCrLf & "five", 16, w.OwnBitmap, 0, 100, False, False, 0, False)
        Dim c As Integer = w.AddSubPart(text, 0, 100, 100, 48, 0)

        ' After A is gone, B's list position changes but its id still finds it, still at x 100.
        w.RemoveSubPart(a)

        ' Ids are above 0, so the -1 from SubpartNr for a removed id cannot be mistaken for a real
        ' id.
        Assert.True(a > 0)
        Assert.Equal(-1, w.SubpartNr(a))
        Assert.Equal(100, w.SubPartX(w.SubpartNr(b)))
        Assert.Same(text, w.SubPartList(w.SubpartNr(c)))
        ' A click on the text area's scroll column scrolls it: its picture changes.
        Dim before As Bitmap = CType(text.Paint().Clone(), Bitmap)
        ' Worked: 95,140 is 95 of the text area's 100 pixels across and 140-100=40 of its 48 down,
        ' near its right edge.
        Dim wr As WindowReturnClass = w.HandleMouseClick(95, 140, 1)
        Assert.True(wr.Flag)
        ' The window raises the flag of the part it routed the click to.
        Assert.True(w.SubPartFlag(w.SubpartNr(c)))
        Assert.False(SamePixels(before, text.Paint()))
    End Sub

    <Fact>
    Public Sub HoveringAButtonShowsItsOverlayUntilThePointerLeavesTheWindow()
        Dim game As GameClass = NewGame()
        Dim screen As New ProbeScreen(game)
        Dim w As New PartsWindow(game)
        ' The button spans 20..119 by 20..54 in the window, so 120..219 by 120..154 on screen once
        ' the window sits at 100,100.
        w.AddSubPart(New TextButtonPartClass("OK", 100, "Close", w.OwnBitmap, 20, 20, False, False), 20, 20, 100, 35, 1)
        Dim wid As Integer = screen.AddWindow(w, 100, 100, 300, 200)
        screen.Paint()

        ' 150,130 is inside the button, so this window becomes LastOverlayWindow.
        Dim cs As ScreenReturnClass = screen.HandleMouseMove(150, 130)
        Assert.True(cs.flag)
        Assert.Equal(wid, screen.LastOverlayWindow)
        Assert.True(screen.WindowFlag(screen.GetNr(wid)))

        ' 700,600 is outside the window's 100..399 by 100..299, so the overlay window goes back to
        ' 0 and the screen still reports a change.
        cs = screen.HandleMouseMove(700, 600)
        Assert.True(cs.flag)
        Assert.Equal(0, screen.LastOverlayWindow)
    End Sub

    <Fact>
    Public Sub TooltipFollowsThePointerAcrossWindowsAndClearsOutsideThem()
        Dim game As GameClass = NewGame()
        Dim screen As New ProbeScreen(game)
        Dim w As New PartsWindow(game)
        ' The area spans 210..259 by 210..229 on screen, so 220,220 hits it.
        w.AddMouse(New Rectangle(10, 10, 50, 20), "TITLE", "area tip", 1)
        w.AddSubPart(New TextButtonPartClass("OK", 100, "button tip", w.OwnBitmap, 100, 100, False, False), 100, 100, 100, 35, 1)
        screen.AddWindow(w, 200, 200, 300, 200)

        screen.HandleTooltip(220, 220)
        Assert.Equal("area tip", game.EditObj.TipText)
        Assert.Equal("TITLE", game.EditObj.TipTitle)
        ' 350,310 is 150,110 in the window, inside the button's 100..199 by 100..134.
        screen.HandleTooltip(350, 310)
        Assert.Equal("button tip", game.EditObj.TipText)
        ' 50,50 lies outside every window, so the tip text is emptied.
        screen.HandleTooltip(50, 50)
        Assert.Equal("", game.EditObj.TipText)
    End Sub

    <Fact>
    Public Sub ScreenPaintShowsEachWindowAtItsPlace()
        Dim game As GameClass = NewGame()
        Dim screen As New ProbeScreen(game)
        Dim w As New PartsWindow(game)
        Dim g As Graphics = Graphics.FromImage(w.OwnBitmap)
        g.Clear(Color.Red)
        g.Dispose()
        screen.AddWindow(w, 100, 50, 300, 200)

        Dim bmp As Bitmap = screen.Paint()

        ' The window covers 100..399 by 50..249; the pixels just outside it show the screen's
        ' black background.
        Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(100, 50).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(399, 249).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(99, 50).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(400, 250).ToArgb())
    End Sub

    <Fact>
    Public Sub ArrowKeyScrollsTheMapOnceWhateverOtherWindowsTheScreenHolds()
        Dim game As GameClass = NewGame()
        Dim screen As New ProbeScreen(game)
        screen.AddWindow(New PartsWindow(game), 0, 600, 300, 150)
        ' The map spans 0..803 by 35..497, so the other windows at y 600 do not overlap it.
        Dim mapwin As Integer = screen.AddWindow(New MapWindowClass(game, 305, 220, -2), 0, 35, game.ScreenWidth - 220, game.ScreenHeight - 305)
        screen.AddWindow(New PartsWindow(game), 700, 600, 300, 150)
        game.CornerX = 0
        game.CornerY = 0
        screen.Paint()

        Dim cs As ScreenReturnClass = screen.HandleKeyPress(Keys.Right)

        ' The map window alone scrolls, by two columns so the corner stays on an even column.
        Assert.Equal(2, game.CornerX)
        Assert.True(screen.WindowFlag(screen.GetNr(mapwin)))
        Assert.True(cs.flag)
        screen.HandleKeyPress(Keys.Left)
        ' The second Left leaves CornerX at 0, so the corner does not go below the first column.
        screen.HandleKeyPress(Keys.Left)
        Assert.Equal(0, game.CornerX)
    End Sub

    <Fact>
    Public Sub MapClickFindsTheHexUnderThePixelAtEveryZoom()
        Dim game As GameClass = NewGame()
        Dim map As New MapPartClass(800, 460, game, False, -2)
        game.CornerX = 2
        game.CornerY = 4
        ' Column step and row height per zoom: 27/24 at -1, 53/48 at 0, 106/96 at 1; odd columns
        ' sit half a row lower.
        Dim zooms() As Integer = {-1, 0, 1}
        Dim stepx() As Integer = {27, 53, 106}
        Dim rowh() As Integer = {24, 48, 96}
        For z As Integer = 0 To 2
            game.EditObj.Zoom = zooms(z)
            ' The middle of hex 5, 6 (an odd column) relative to the corner hex 2, 4.
            Dim px As Integer = (5 - 2) * stepx(z) + stepx(z) \ 2 + 2
            ' Worked at zoom 0: px = 3*53 + 26 + 2 = 187 and py = 2*48 + 24 + 24 = 144; the last
            ' 24 is the half-row drop of odd column 5.
            Dim py As Integer = (6 - 4) * rowh(z) + rowh(z) \ 2 + rowh(z) \ 2
            Dim c As Coordinate = map.ClickMap(px, py)
            Assert.Equal(5, c.x)
            Assert.Equal(6, c.y)
            Assert.True(c.onmap)
            ' A quarter row lower in the even column 4 is already in that column's row 7, since even
            ' columns sit half a row higher.
            c = map.ClickMap(px - stepx(z), py + rowh(z) \ 4)
            Assert.Equal(4, c.x)
            Assert.Equal(7, c.y)
        Next
        ' Left of and above the map's first hex is off the map.
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.Zoom = 0
        ' y -30 is above the first row, so the point is off the map.
        Assert.False(map.ClickMap(10, -30).onmap)
    End Sub

    ''' <summary>
    ''' Compares ARGB values pixel by pixel over a's size, so b must be at least as large as a.
    ''' </summary>
    Private Shared Function SamePixels(ByVal a As Bitmap, ByVal b As Bitmap) As Boolean
        For x As Integer = 0 To a.Width - 1
            For y As Integer = 0 To a.Height - 1
                If a.GetPixel(x, y).ToArgb() <> b.GetPixel(x, y).ToArgb() Then Return False
            Next
        Next
        Return True
    End Function
End Class
