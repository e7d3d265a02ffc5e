''' <summary>
''' Draws a line of text onto the bitmap inherited from SubPartClass, optionally over a filled
''' background, a red progress bar or a frame. The constructor only stores settings, and Paint
''' redraws everything on each call before returning the same bitmap object.
''' </summary>
Public Class ATTextPartClass

    Inherits SubPartClass
    Dim OwnFont As Font
    Dim OwnText As String
    Dim CenterIt As Boolean
    Dim OColor As Integer
    Dim BlackBack As Boolean
    Dim Outline As Boolean
    Dim progress As Integer
    Dim Bradatro As Boolean

    Public Sub New(ByVal txt As String, ByVal f As Font, ByVal w As Integer, ByVal h As Integer, ByVal tcenterit As Boolean, Optional ByVal tcolor As Integer = -1, Optional ByVal tDescript As String = "", Optional ByVal tBlackBack As Boolean = False, Optional ByVal toutline As Boolean = False, Optional ByVal tProgress As Integer = -1, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(w, h)
        OwnFont = f
        Bradatro = tBradatro
        CenterIt = tcenterit
        OwnText = txt
        OColor = tcolor
        Descript = tDescript
        BlackBack = tBlackBack
        Outline = toutline
        progress = tProgress
    End Sub


    Public Overrides Function Paint() As System.Drawing.Bitmap
        Dim tsize As SizeF
        Dim tx As Integer
        Dim ty As Integer
        Dim er As Graphics
        tsize = New SizeF
        er = Graphics.FromImage(OwnBitmap)
        tsize = er.MeasureString(OwnText, OwnFont)
        ' Text wider than the bitmap keeps tx and ty at 0, so it starts at the top-left. Otherwise
        ' it is centred vertically, and horizontally only with CenterIt: a width of 200 and a text
        ' width of 80 give tx = 60.
        If tsize.Width > OwnBitmap.Width Then
        Else
            If CenterIt Then
                tx = Int((OwnBitmap.Width - tsize.Width) / 2)
            End If
            ty = Int((OwnBitmap.Height - tsize.Height) / 2)
        End If
        tsize = New SizeF
        If BlackBack Then
            If Not Bradatro Then
                DrawBlock(er, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1, TGame.VicColor4.R, TGame.VicColor4.G, TGame.VicColor4.B, TGame.VicColor4.A)
                ' The bar's width is the progress percentage of the bitmap width, so a width of
                ' 200 at 50 gives 100. A progress of -1 draws no bar.
                If progress > -1 Then DrawBlock(er, 0, 0, OwnBitmap.Width * (progress / 100), OwnBitmap.Height - 1, 255, 0, 0, 105)
            Else
                ' In this branch the bar is inset 5 pixels, and the frame is drawn after it.
                If progress > -1 Then DrawBlock(er, 5, 5, (OwnBitmap.Width - 10) * (progress / 100), OwnBitmap.Height - 10 - 1, 255, 0, 0, 105)
                DrawFrame(OwnBitmap, OwnBitmap, er, 0, 0, OwnBitmap.Width, OwnBitmap.Height, -1, -1)
            End If


        End If
        ' The text is drawn last so it sits above the background and the bar.
        DrawTextVic2(er, OwnText, OwnFont, tx, ty, TGame.VicColor2, TGame.VicColor2Shade)
        If Not IsNothing(er) Then
            er.Dispose()
            er = Nothing
        End If
        Return OwnBitmap
    End Function


End Class
