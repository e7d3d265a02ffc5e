''' <summary>
''' Base of Form1: a form the user cannot drag around while Moveable is False (the game window
''' covers the screen).
''' </summary>
Public Class ImmoveableForm
    Inherits Form

    Public Moveable As Boolean = True

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' 0x112 is WM_SYSCOMMAND with SC_MOVE (0xF010, low four bits masked) when the window is
        ' dragged or moved from its system menu; 0xA1 is WM_NCLBUTTONDOWN, with 2 for a press on
        ' the caption.
        If Not Moveable Then
            If m.Msg = &H112 AndAlso (m.WParam.ToInt64() And &HFFF0L) = &HF010L Then Exit Sub
            If m.Msg = &HA1 AndAlso m.WParam.ToInt64() = 2 Then Exit Sub
        End If
        MyBase.WndProc(m)
    End Sub
End Class
