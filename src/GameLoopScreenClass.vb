''' <summary>
''' Screen code 4: the game loop between turns. It hosts GameLoopMainWindowClass. A scenario just
''' started (round 0) begins its first round; a turn that was being played (InTurn, the end-turn
''' command of the play screen or an AI turn that ended) is ended and handed to the next regime
''' that is not asleep, ending the round after the last one (ProcessingClass.EndTurn, NextTurn).
''' A human regime on turn then gets its login and hand-over (EnterTurn): LOGIN, SAVE + QUIT and
''' START TURN, whose commands lead to the play or history screen or back to the menu. An AI
''' regime's turn runs on game.AIThread: with exactly one human (and AI moves shown) the history
''' screen watches it live and comes back here when it ends; otherwise this screen waits for it.
''' </summary>
Public Class GameLoopScreenClass
    Inherits ScreenClass
    Dim WLoop As Integer
    Dim WatchAI As Boolean

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        Me.New(tGame, tformref, tGame.BACKGROUND1, New GameLoopMainWindowClass(tGame))
    End Sub

    Protected Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal background As Integer, ByVal w As GameLoopMainWindowClass)
        MyBase.New(tGame, background, tformref)
        WLoop = AddWindow(w, CInt(Int((tGame.ScreenWidth - 1024) / 2)), CInt(Int((tGame.ScreenHeight - 768) / 2)), 1024, 768)
        Dim round As Integer = game.Data.Round
        If game.Data.Round = 0 Then
            game.ProcessingObj.NextTurn()
        ElseIf game.Data.InTurn = True Then
            game.ProcessingObj.EndTurn()
            game.ProcessingObj.NextTurn()
        End If
        If game.Data.Round <> round Then w.DoPresentStats()
        If game.Data.InTurn = False Then
            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                w.DrawDateAndRegime()
                WatchAI = (game.HandyFunctionsObj.GetHumanPlayers() = 1 And game.Data.DontShowAIMove = False)
                game.EditObj.TempAIWatch = WatchAI
                game.ProcessingObj.StartAITurn()
            Else
                w.EnterTurn()
            End If
        End If
    End Sub

    ''' <summary>
    ''' During an AI turn: the first tick opens the history screen when it watches the AI; else the
    ''' screen waits for the AI thread to stop, closes the AI and comes back to this screen, which
    ''' then ends the AI's turn.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim cs As ScreenReturnClass = MyBase.HandleTimer()
        If WatchAI = True Then
            If game.Data.RuleVar(839) = 0 Then cs.NewScreen = 6 Else cs.NewScreen = 16
            Return cs
        End If
        If game.AIThreadRunning = True Then
            If game.AIThread.ThreadState = Threading.ThreadState.Stopped Then
                game.AIThread.Join()
                game.AIThreadRunning = False
                game.AIRunning = False
                game.NewAIObj.CloseAI()
                cs.NewScreen = 4
            End If
        End If
        Return cs
    End Function
End Class
