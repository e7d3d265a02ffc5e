''' <summary>
''' The moments that run a scenario's events: EventRelatedClass.DoCheckEvents(trigger) runs every
''' event whose CheckMode is the trigger. TimeCheck is 0, the CheckMode every new event starts with
''' (EventClass.New): the check made as the game's time moves on into a turn, run again when a game
''' saved within its turn is loaded (WelcomeWindowClass2); the event's own check lines (CheckTurn,
''' CheckRound, the date) pick the turn or round. Login is what GameLoopMainWindowClass passes when
''' the regime on turn logs in, AIStart what NewAIClass passes when the AI starts its turn.
''' </summary>
Public Enum TriggerType
    TimeCheck = 0
    Login = 4
    AIStart = 6
End Enum
