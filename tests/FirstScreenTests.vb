Imports System.IO

' Tests of the first screen: the menu of GameClass's table, its credits pop-up, loading
' a scenario and its set-up, the set-up's START, and loading a saved game through the menu. Each
' begins behind the licence check, with the game as Form1.FinishUp builds it after the check.
Public Class FirstScreenTests

    ' The first screen as FinishUp picks it by ModIntroType.
    Private Function FirstScreen(ByVal game As GameClass, ByVal form As Form1) As ScreenClass
        If game.ModIntroType = 0 Then Return New FirstScreenClass(game, form)
        Return New FirstScreenClass2(game, form, True)
    End Function

    ' The menu entry of the given type in GameClass's table.
    Private Function MenuEntry(ByVal game As GameClass, ByVal tType As Integer) As Integer
        For i As Integer = 1 To game.ModCounter
            If game.ModButType(i) = tType Then Return i
        Next
        Return -1
    End Function

    ' Clicks the menu entry's button where WelcomeWindowClass2.dobuttons lays it out.
    Private Function ClickMenuEntry(ByVal screen As ScreenClass, ByVal game As GameClass, ByVal i As Integer) As ScreenReturnClass
        Dim menu As WindowClass = screen.WindowList(0)
        Dim bx As Integer = menu.OwnBitmap.Width / 2 + game.ModButX(i)
        Dim by As Integer = game.ModButY(i)
        Return screen.HandleMouseClick(screen.WindowX(0) + bx + 5, screen.WindowY(0) + by + 5, 1)
    End Function

    ' Runs the action while a timer answers the dialogs it opens, so none blocks the test: a file
    ' dialog gets tFile as its choice (set on the dialog that Mono's dialog form belongs to), and a
    ' message box is read (Mono's message box form keeps its text in msgbox_text) and closed.
    ' Returns the texts of the message boxes shown.
    Private Function RunAnsweringDialogs(ByVal action As Action, Optional ByVal tFile As String = "") As String
        Dim seen As String = ""
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim t As New System.Windows.Forms.Timer()
        t.Interval = 100
        AddHandler t.Tick, Sub()
                               Dim dialog As Form = Nothing
                               For Each f As Form In Application.OpenForms
                                   If f.GetType().Name = "MessageBoxForm" Or f.GetType().Name = "DialogForm" Then dialog = f
                               Next
                               If IsNothing(dialog) Then Exit Sub
                               If dialog.GetType().Name = "MessageBoxForm" Then
                                   seen &= CStr(dialog.GetType().GetField("msgbox_text", flags).GetValue(dialog)) & vbLf
                               Else
                                   Dim owner As Object = dialog.GetType().GetField("owner", flags).GetValue(dialog)
                                   If TypeOf owner Is FileDialog Then CType(owner, FileDialog).FileName = tFile
                               End If
                               dialog.Close()
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return seen
    End Function

    <Fact>
    Public Sub FirstScreenPaintsTheMenuWithItsButtons()
        Dim game As GameClass = TestGame.NewGame()
        Dim form As Form1 = game.FormRef
        Dim screen As ScreenClass = FirstScreen(game, form)
        Dim bmp As Bitmap = screen.Paint()

        Assert.IsType(Of WelcomeWindowClass2)(screen.WindowList(0))
        Dim menu As WindowClass = screen.WindowList(0)
        ' Each entry of the table that the menu shows as a button (sizes 1 to 8; 11 to 13 are not
        ' shown) is one part of the window.
        Dim buttons As Integer = 0
        For i As Integer = 1 To game.ModCounter
            If game.ModButType(i) < 11 Or game.ModButType(i) > 13 Then
                If game.ModButSize(i) >= 1 And game.ModButSize(i) <= 8 Then buttons += 1
            End If
        Next
        ' Each part is drawn on the screen at its place: its rectangle is not one plain colour.
        For p As Integer = 0 To menu.SubPartCounter
            Dim x As Integer = screen.WindowX(0) + menu.SubPartX(p)
            Dim y As Integer = screen.WindowY(0) + menu.SubPartY(p)
            Dim first As Color = bmp.GetPixel(x + 1, y + 1)
            Dim differs As Boolean = False
            For px As Integer = x + 1 To x + menu.SubPartW(p) - 2
                For py As Integer = y + 1 To y + menu.SubPartH(p) - 2
                    If bmp.GetPixel(px, py) <> first Then differs = True
                Next
            Next
            Assert.True(differs, "menu button " & p & " is not drawn")
        Next
        Assert.True(buttons > 0)
        Assert.Equal(buttons, menu.SubPartCounter + 1)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub CreditsOpensTheCreditsPopUpAndOkClosesItBackToTheMenu()
        Dim game As GameClass = TestGame.NewGame()
        Dim form As Form1 = game.FormRef
        Dim screen As ScreenClass = FirstScreen(game, form)
        screen.Paint()

        Dim ret As ScreenReturnClass = ClickMenuEntry(screen, game, MenuEntry(game, 14))
        Assert.True(ret.OpenPopUp)
        Assert.Equal(14, ret.NewScreen)
        Assert.Equal(9, game.EditObj.PopupValue)

        ' What Form1 does with the return: the screen is stored and pop-up 14 laid over it.
        form.StoredScreeny = screen
        Dim popup As ScreenClass = New MessagePopUpScreenClass2(game, form)
        Assert.IsType(Of ATCreditsInfoWindowClass)(popup.WindowList(0))
        popup.Paint()

        ' OK sits at 350, 620 (150 by 40) in the credits window.
        ret = popup.HandleMouseClick(popup.WindowX(0) + 360, popup.WindowY(0) + 630, 1)
        Assert.True(ret.ClosePopUp)

        ' Form1 closes the pop-up: the stored menu comes back and refreshes.
        popup.Dispose()
        game.EditObj.MyDelegate.Invoke()
        screen.FlagAll()
        screen.Paint()
        Assert.IsType(Of WelcomeWindowClass2)(screen.WindowList(0))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub LoadingAScenarioShowsItsSetUpWithItsRegimesAndTheOptionsToggle()
        Dim game As GameClass = TestGame.NewGame()
        Dim form As Form1 = game.FormRef
        Dim screen As ScreenClass = FirstScreen(game, form)
        screen.Paint()

        ' A scenario with two regimes, written as the program saves (serialize, then zip). Product 2
        ' marks a file of this edition: loading ends the program for products 0 and 1.
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "firstscreentest.at2")
        Dim scenario As New DataClass(25, 25)
        scenario.Product = 2
        scenario.Name = "Test Scenario"
        scenario.RegimeObj(0).Name = "Blue"
        scenario.AddRegime()
        scenario.RegimeObj(1).Name = "Red"
        scenario.serialize(path)
        game.HandyFunctionsObj.ZipFile(path)

        ' LOAD SCENARIO, with the file dialog's choice coming from the test, asks for screen 12,
        ' which then shows the scenario's set-up.
        Dim ret As ScreenReturnClass = Nothing
        RunAnsweringDialogs(Sub() ret = ClickMenuEntry(screen, game, MenuEntry(game, 3)), path)
        Assert.Equal(12, ret.NewScreen)
        screen.Dispose()
        screen = New FirstScreenClass2(game, form, True)
        Assert.IsType(Of IntroWindowClass2)(screen.WindowList(0))
        screen.Paint()

        ' The opponents list holds the scenario's regimes (ListCount is the highest row index).
        Dim setup As WindowClass = screen.WindowList(0)
        Dim rows As ListClass = Nothing
        For i As Integer = 0 To setup.SubPartCounter
            If TypeOf setup.SubPartList(i) Is ListSubPartClass Then rows = GetType(ListSubPartClass).GetField("ListObj", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(setup.SubPartList(i))
        Next
        Assert.Equal(1, rows.ListCount)
        Assert.Equal("BLUE", rows.ListName(0))
        Assert.Equal("RED", rows.ListName(1))

        ' FOG OF WAR sits at 380, 168 (35 by 35): a click toggles it in the game's data.
        Dim fow As Boolean = game.Data.FOWOn
        ret = screen.HandleMouseClick(screen.WindowX(0) + 390, screen.WindowY(0) + 178, 1)
        Assert.True(ret.flag)
        Assert.Equal(Not fow, game.Data.FOWOn)
        File.Delete(path)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub StartOnAScenarioAtRuleVar839ZeroGivesTheRefusal()
        Dim game As GameClass = TestGame.NewGame()
        Dim form As Form1 = game.FormRef
        ' A scenario loaded and not started, with one human regime, after the menu was seen.
        game.Data = New DataClass(25, 25)
        game.Data.RuleVar(839) = 0
        game.Data.RegimeObj(0).AI = False
        game.EditObj.ShownWelcome = True
        Dim screen As ScreenClass = New FirstScreenClass2(game, form, True)
        Assert.IsType(Of IntroWindowClass2)(screen.WindowList(0))
        screen.Paint()

        ' START sits at 800, 710 (120 by 50) in the set-up window.
        Dim ret As ScreenReturnClass = Nothing
        Dim shown As String = RunAnsweringDialogs(Sub() ret = screen.HandleMouseClick(screen.WindowX(0) + 810, screen.WindowY(0) + 720, 1))
        Assert.Contains("rulevar(839)", shown)
        Assert.Equal(0, ret.NewScreen)
        Assert.Equal(0, game.Data.Round)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub LoadingASavedGameNotInTurnAsksForTheGameLoop()
        Dim game As GameClass = TestGame.NewGame()
        Dim form As Form1 = game.FormRef
        Dim screen As ScreenClass = FirstScreen(game, form)
        screen.Paint()

        ' A saved game in round 3 between turns, written as the program saves (serialize, then zip).
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "firstscreentest.at2")
        ' Product 2 marks a file of this edition: loading ends the program for products 0 and 1.
        Dim saved As New DataClass(25, 25)
        saved.Product = 2
        saved.Round = 3
        saved.Turn = 0
        saved.InTurn = False
        saved.serialize(path)
        game.HandyFunctionsObj.ZipFile(path)

        ' LOAD SAVED GAME, with the file dialog's choice coming from the test.
        Dim ret As ScreenReturnClass = Nothing
        RunAnsweringDialogs(Sub() ret = ClickMenuEntry(screen, game, MenuEntry(game, 4)), path)
        Assert.Equal(13, ret.NewScreen)
        Assert.False(ret.OpenPopUp)
        Assert.Equal(3, game.Data.Round)
        File.Delete(path)
        form.Dispose()
    End Sub

End Class
