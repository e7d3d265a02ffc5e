''' <summary>
''' One piece of a window (button, list, text, map). It draws itself on OwnBitmap, which has the
''' size the part was made with; the window places that bitmap at the part's place and passes it
''' clicks and mouse moves in coordinates relative to the part's top-left corner.
''' </summary>
Public MustInherit Class SubPartClass
    Public OwnBitmap As Bitmap
    ''' <summary>
    ''' Tooltip text of the part; the window shows it when the pointer rests on the part.
    ''' </summary>
    Public Descript As String
    ''' <summary>
    ''' True while a drag begun by a click (scroll bar, slider) goes on; the next HandleMouseUp
    ''' ends it.
    ''' </summary>
    Public Scroller As Boolean
    Public MouseOver As Boolean

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        Descript = ""
        Resize(twidth, theight)
    End Sub

    ''' <summary>
    ''' Gives the part a new, empty bitmap of the new size.
    ''' </summary>
    Public Sub Resize(ByVal twidth As Integer, ByVal theight As Integer)
        If twidth < 1 Then twidth = 1
        If theight < 1 Then theight = 1
        OwnBitmap = New Bitmap(twidth, theight, Imaging.PixelFormat.Format32bppPArgb)
        If DrawMod.DPIx > 0 And DrawMod.DPIy > 0 Then OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
    End Sub

    ''' <summary>
    ''' Wipes the part's bitmap to transparent.
    ''' </summary>
    Public Sub Clear()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the part and returns its bitmap.
    ''' </summary>
    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Draws the look the part has while the pointer is over it. Parts without one look the same.
    ''' </summary>
    Public Overridable Function PaintOverlay() As Bitmap
        Return Paint()
    End Function

    ''' <summary>
    ''' A click at x, y relative to the part, b 1 for left and 2 for right. Returns the part's
    ''' value for the click (a list's chosen data, a slider's value), or -1 for none.
    ''' </summary>
    Public Overridable Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Returns True when the move changed the part, so it must be repainted.
    ''' </summary>
    Public Overridable Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Ends a drag; returns the part's value, or -1 when no drag was going on.
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        Return -1
    End Function

    Public Overridable Function GetSelect() As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Lets a part set a tooltip that depends on the point x, y within it.
    ''' </summary>
    Public Overridable Sub DescriptInfo(ByVal ix As Integer, ByVal iy As Integer)
    End Sub

    ''' <summary>
    ''' The pixel height the part's content takes (text areas), or the bitmap's height.
    ''' </summary>
    Public Overridable Function HeightUsed() As Integer
        Return OwnBitmap.Height
    End Function

    Public Overridable Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
    End Sub

    Public Overridable Sub Refresh(ByVal tListObj As ATListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
    End Sub

    ''' <summary>
    ''' Scrolling by keys: up and down by a line, left and right by a page.
    ''' </summary>
    Public Overridable Sub ShiftUp()
    End Sub

    Public Overridable Sub ShiftDown()
    End Sub

    Public Overridable Sub ShiftLeft()
    End Sub

    Public Overridable Sub ShiftRight()
    End Sub

    ''' <summary>
    ''' Map parts: the hex under the pixel x, y of the part (onmap False when none).
    ''' </summary>
    Public Overridable Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim tcoord As New Coordinate
        tcoord.onmap = False
        Return tcoord
    End Function

    ''' <summary>
    ''' Map parts: repaints the one hex x, y of map tmap with the given alpha, on toG or on the
    ''' part's own bitmap when toG is Nothing.
    ''' </summary>
    Public Overridable Sub PaintCoordinate(ByVal toG As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal tmap As Integer, ByVal talpha As Integer)
    End Sub
End Class
