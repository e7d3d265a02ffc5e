''' <summary>
''' What a window hands back to its screen after an event: Flag asks for the window to be repainted,
''' and the commands (CommandType, CommandData pairs, Counter -1 when none) ask the screen to act.
''' The screens read the types as: 1 remove a window, 2 add a window, 3 switch to screen
''' CommandData, 4 refresh a window, 5 open screen CommandData as a pop-up, 6 close the pop-up.
''' Overlay tells the screen that the window now shows a mouse-over overlay.
''' </summary>
Public Class WindowReturnClass
    Public CommandType() As Integer
    Public CommandData() As Integer
    Public Counter As Integer
    Public Flag As Boolean
    Public Overlay As Boolean
    ''' <summary>
    ''' Set by a window that swallows a click, so nothing below it is clicked as well.
    ''' </summary>
    Public NoMouseClickBelow As Boolean

    Public Sub New()
        Counter = -1
        ReDim CommandType(0)
        ReDim CommandData(0)
    End Sub

    ''' <summary>
    ''' Appends one command; commands keep the order they were added in.
    ''' </summary>
    Public Sub AddCommand(ByVal tType As Integer, ByVal tData As Integer)
        Counter += 1
        ReDim Preserve CommandType(Counter)
        ReDim Preserve CommandData(Counter)
        CommandType(Counter) = tType
        CommandData(Counter) = tData
    End Sub

    Public Sub SetFlag(ByVal tFlag As Boolean)
        Flag = tFlag
    End Sub

    Public Sub SetOverlay(ByVal tOverlay As Boolean)
        Overlay = tOverlay
    End Sub
End Class
