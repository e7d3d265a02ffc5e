''' <summary>
''' What a screen hands back to Form1: NewScreen above 0 asks for that screen (codes of Form1's
''' table), with OpenPopUp to keep the current screen stored below it; ClosePopUp returns to the
''' stored screen; flag asks for a repaint.
''' </summary>
Public Class ScreenReturnClass
    Public NewScreen As Integer
    Public OpenPopUp As Boolean
    Public ClosePopUp As Boolean
    Public flag As Boolean
End Class
