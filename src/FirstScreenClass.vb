''' <summary>
''' Screen code 1: the first screen in the first look (ModIntroType 0), otherwise as
''' FirstScreenClass2 (code 12). It shows the menu of GameClass's table (WelcomeWindowClass2) at
''' start-up and whenever EditObj.ShowInitialMenu asks for it, and the scenario set-up
''' (IntroWindowClass2) once a scenario is loaded and not started (Round 0). The windows' commands
''' decide the next screen: type 3 switches to screen CommandData, 5 opens it as a pop-up and 6
''' closes the pop-up; the base routing runs them.
''' </summary>
Public Class FirstScreenClass
    Inherits ScreenClass
    Dim WMenu As Integer
    Dim WIntro As Integer
    Dim MenuShown As Boolean

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        Me.New(tGame, tformref, tGame.BACKGROUND1, False)
    End Sub

    Protected Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal background As Integer, ByVal Bradatro As Boolean)
        MyBase.New(tGame, background, tformref)
        Dim xx As Integer = CInt(Int((tGame.ScreenWidth - 1024) / 2))
        Dim yy As Integer = CInt(Int((tGame.ScreenHeight - 768) / 2))
        ' Form1 clears ShownWelcome at start-up, and the quit and BACK paths set ShowInitialMenu, so
        ' both come to the menu. Any other arrival with a scenario at Round 0 is its set-up.
        If game.EditObj.ShowInitialMenu Or game.EditObj.ShownWelcome = False Or game.Data.Round > 0 Then
            WMenu = AddWindow(New WelcomeWindowClass2(tGame, game.EditObj.ShowInitialMenu, Me, Bradatro), xx, yy, 1024, 768)
            MenuShown = True
            game.EditObj.ShowInitialMenu = False
            game.EditObj.ShownWelcome = True
        Else
            WIntro = AddWindow(New IntroWindowClass2(tGame), xx, yy, 1024, 768)
        End If
    End Sub

    ''' <summary>
    ''' The base routing runs the windows' commands. Loading a scenario from the menu replaces
    ''' EditObj, so the new one is told the menu has been seen before the menu's screen 12 shows the
    ''' set-up.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim tmpreturn As ScreenReturnClass = MyBase.HandleMouseClick(x, y, b)
        If MenuShown And tmpreturn.NewScreen > 0 And tmpreturn.OpenPopUp = False Then game.EditObj.ShownWelcome = True
        Return tmpreturn
    End Function
End Class
