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

End Module
