''' <summary>
''' The text area of the Bradatro-style windows: the text without a title, tlines + 1 lines of
''' tlineheight pixels, with the scrolling of TextAreaClass.
''' </summary>
Public Class TextAreaClass2
    Inherits TextAreaClass

    ''' <summary>
    ''' tbackbitmap at bbx, bby is the background under the area (copied once). tCenter centres
    ''' each line, tNoScroll leaves out the scroll column, tBradatro draws in the Bradatro text
    ''' style; tStartLine is the first line shown.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal ttext As String, _
                   ByVal tlineheight As Integer, ByVal tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, _
                   ByVal tCenter As Boolean, ByVal tNoScroll As Boolean, ByVal tStartLine As Integer, ByVal tBradatro As Boolean)
        MyBase.New(twidth, (tlines + 1) * tlineheight)
        Setup(tgame, tlines, tfont, "", ttext, Color.White, tStartLine, tlineheight, tbackbitmap, bbx, bby, tCenter, tNoScroll, tBradatro)
    End Sub
End Class
