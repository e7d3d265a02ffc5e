''' <summary>
''' The text of a message on the paper sheet its window drew (taken as the background under the
''' area): TextAreaClass's text (title first), over the picture tPicture (a
''' BitmapStore id) when one is given.
''' </summary>
Public Class PaperAreaClass
    Inherits TextAreaClass

    Dim Picture As Integer

    ''' <summary>
    ''' The arguments up to tNoScroll are TextAreaClass's; tMarginLeft pixels stay free left of the
    ''' text; tPicture is -1 for none.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal ttitle As String, _
                   ByVal tTitleCenter As Boolean, ByVal ttext As String, ByVal tcolor As Color, ByVal tStartLine As Integer, ByVal tlineheight As Integer, _
                   ByVal tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, ByVal tCenter As Boolean, ByVal tNoScroll As Boolean, _
                   ByVal tMarginLeft As Integer, ByVal tPicture As Integer)
        MyBase.New(twidth, (tlines + 1) * tlineheight)
        Margin = tMarginLeft
        TitleCenter = tTitleCenter
        Picture = tPicture
        Setup(tgame, tlines, tfont, ttitle, ttext, tcolor, tStartLine, tlineheight, tbackbitmap, bbx, bby, tCenter, tNoScroll, False)
    End Sub

    Protected Overrides Sub PaintBackground(ByVal g As Graphics)
        If Picture > -1 Then
            DrawMod.DrawScaled(g, BitmapStore.GetBitmap(Picture), 0, 0, OwnBitmap.Width, OwnBitmap.Height)
        End If
    End Sub
End Class
