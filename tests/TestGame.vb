' Test helper: the game as Form1.FinishUp sets it up after the licence check (the check itself is never run).
Public Module TestGame

    Public Function NewGame() As GameClass
        ' Form1 starts its timer in New and the first tick runs FinishUp; loading graphics lets ticks
        ' through (DoEvents), so the timer is stopped before anything else.
        Dim form As New Form1()
        Dim timer As System.Windows.Forms.Timer = GetType(Form1).GetField("_Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
        timer.Enabled = False
        Dim game As New GameClass(form)
        game.EditObj.ShownWelcome = False
        game.FormRef = form
        DrawMod.TGame = game
        DrawMod.DPIx = 96
        DrawMod.DPIy = 96
        game.ScreenWidth = 1024
        game.ScreenHeight = 768
        Return game
    End Function

    Public Function FindWindow(Of T As WindowClass)(ByVal screen As ScreenClass) As Integer
        For i As Integer = 0 To screen.WindowCounter
            If TypeOf screen.WindowList(i) Is T Then Return i
        Next
        Return -1
    End Function

    ' The screen pixel of the centre of hex x, y on the map window of type T, found through its map part.
    Public Function HexPixel(Of T As WindowClass)(ByVal screen As ScreenClass, ByVal hx As Integer, ByVal hy As Integer) As Point
        Dim nr As Integer = FindWindow(Of T)(screen)
        Dim part As SubPartClass = screen.WindowList(nr).SubPartList(0)
        Dim sx As Integer = 0, sy As Integer = 0, n As Integer = 0
        For px As Integer = 1 To screen.WindowW(nr) - 2 Step 2
            For py As Integer = 1 To screen.WindowH(nr) - 2 Step 2
                Dim c As Coordinate = part.ClickMap(px, py)
                If c.onmap And c.x = hx And c.y = hy Then
                    sx += px : sy += py : n += 1
                End If
            Next
        Next
        Assert.True(n > 0)
        Return New Point(screen.WindowX(nr) + sx \ n, screen.WindowY(nr) + sy \ n)
    End Function

    ' The centre of the part, of any window, whose tooltip begins with tip, or Nothing.
    Public Function TipPart(ByVal screen As ScreenClass, ByVal tip As String) As Point?
        For nr As Integer = 0 To screen.WindowCounter
            Dim w As WindowClass = screen.WindowList(nr)
            For i As Integer = 0 To w.SubPartCounter
                If Not IsNothing(w.SubPartList(i).Descript) AndAlso w.SubPartList(i).Descript.StartsWith(tip) Then
                    Return New Point(screen.WindowX(nr) + w.SubPartX(i) + w.SubPartW(i) \ 2, screen.WindowY(nr) + w.SubPartY(i) + w.SubPartH(i) \ 2)
                End If
            Next
        Next
        Return Nothing
    End Function

    ' A click on that part; the test fails when there is none.
    Public Function ClickTip(ByVal screen As ScreenClass, ByVal tip As String) As ScreenReturnClass
        Dim p As Point? = TipPart(screen, tip)
        Assert.True(p.HasValue, tip)
        Return screen.HandleMouseClick(p.Value.X, p.Value.Y, 1)
    End Function

    ' A click on the centre of hex x, y of the play screen's map.
    Public Sub ClickHex(ByVal screen As ScreenClass, ByVal x As Integer, ByVal y As Integer)
        Dim p As Point = HexPixel(Of MapWindowClass)(screen, x, y)
        screen.HandleMouseClick(p.X, p.Y, 1)
    End Sub

    ' Round 1 with regime 0 on turn and nothing selected, the map centred as the game loop does when it
    ' starts the turn.
    Public Sub StartFirstTurn(ByVal game As GameClass)
        game.Data.Round = 1
        game.Data.Turn = 0
        game.Data.InTurn = True
        ReDim game.EditObj.TempValue(0) : ReDim game.EditObj.TempValue2(0)
        game.EditObj.TempValue(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        game.EditObj.TempValue2(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        game.EditObj.UnitSelected = -1
        game.HandyFunctionsObj.SetInitialXY(0)
    End Sub

End Module
