' STAND-IN: this is not the real serial-number checker. Form1.FinishUp starts ATGoldRez.exe from the
' program folder and lets the game go on only when it exits with code 1. The real checker is an outside
' program that can't be had here, so this stand-in always refuses: it exits with code 0, and the game
' shows its serial-number message and ends.
Module ATGoldRez

    Function Main() As Integer
        Return 0
    End Function

End Module
