' Draws and drives a horizontal number slider 40 pixels tall: a 20-pixel text band shows the
' prefix, current value and suffix above a 20-pixel strip of buttons and a track. Click acts on
' the x position in the lower strip. The two outer buttons step by ten small steps, the two inner
' ones by one, and the track between them jumps to a value and starts a drag. MouseMove keeps
' updating the value during that drag, and HandleMouseUp sets the final value and ends it. Paint
' rebuilds the bitmap from the current value on every call.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class NumberSliderSubPartClass2
    Inherits SubPartClass
    Private OwnFont As Font
    Private Width As Integer
    Private prefix As String
    Private suffix As String
    Private minval As Integer
    Private maxval As Integer
    Private curval As Integer
    Private smallchange As Integer
    Private game As GameClass
    Private bx As Integer
    Private by As Integer
    Private backbitmap As Bitmap
    ''' <summary>
    ''' Set to 1 while a track drag started by Click is in progress, otherwise 0. MouseMove acts on
    ''' the value only while it is set, and HandleMouseUp acts while it or Scroller is set.
    ''' </summary>
    Private clickscroll As Integer
    Private Bradatro As Boolean
    Sub New(ByVal tgame As GameClass, ByVal tprefix As String, ByVal tsuffix As String, ByVal twidth As Integer, ByVal tminval As Integer, ByVal tmaxval As Integer, ByVal startval As Integer, Optional ByVal systemfont As Boolean = False, Optional ByVal tsmallchange As Integer = 1, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(twidth, 40)

        Width = twidth
        prefix = tprefix
        minval = tminval
        maxval = tmaxval
        curval = startval
        suffix = tsuffix
        Bradatro = tBradatro
        If Not IsNothing(tbackbitmap) Then
            ' Copies the control-sized region at (bbx, bby) of the given bitmap into a private
            ' bitmap. SourceCopy replaces pixels, alpha included, instead of blending, so Paint
            ' can restore this exact background.
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            g.Dispose()
        End If
        bx = bbx
        by = bby

        smallchange = tsmallchange

        game = tgame

        ' When Bradatro is set the font is BradatroFont7; otherwise it is VicFont3 whether or not
        ' systemfont is set.
        If tBradatro Then
            OwnFont = game.BradatroFont7
        Else
            If systemfont = False Then
                OwnFont = game.VicFont3
            Else : OwnFont = game.VicFont3
            End If
        End If
    End Sub

    Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        ' Copying the saved background wipes the previous frame's thumb and text. Switching back
        ' to SourceOver lets the later blocks and images blend over it.
        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy

            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver

        End If
        If TGame.Data.RuleVar(839) > 0 Then
            DrawBlock(g, 0, 0, Width, 20, TGame.VicColor4.R, TGame.VicColor4.G, TGame.VicColor4.B, TGame.VicColor4.A)
        Else
            DrawBlock(g, 0, 0, Width, 20, 0, 0, 0, 128)

        End If
        DrawBlock(g, 0, 20, Width, 20, 50, 70, 125, 255)

        Dim c As Integer
        ' Maps the value onto a track of Width - 91 pixels, shifts the result 11 left and clamps
        ' it at 0. For example, Width 291, maxval 100 and curval 50 give 100, then 89, so the
        ' thumb is drawn at x 129. When maxval is 0 or less, the thumb sits at the far end.
        If maxval > 0 Then c = Int((curval / maxval) * (Width - 91)) Else c = Width - 91

        c -= 11
        If c < 0 Then c = 0
        DrawSimple(g, BitmapStore.GetBitmap(game.VSLIDER, 0), 40 + c, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT, 0), 20, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT, 0), Width - 40, 20)


        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT2, 0), 0, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT2, 0), Width - 20, 20)

        If Bradatro Then

            ' Str puts a leading space before a non-negative number. This text is upper-cased and
            ' centred using its measured width.
            Dim s As String = UCase(prefix & Str(curval) & suffix)
            Dim sz As New SizeF
            sz = g.MeasureString(s, OwnFont)
            DrawText(g, s, OwnFont, ((Width - sz.Width) / 2), 2)

        Else

            DrawTextVic2(g, prefix & Str(curval) & suffix, OwnFont, 2, 3, game.VicColor2, game.VicColor2Shade)
        End If


        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If



        Return OwnBitmap
    End Function

    Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        If Scroller Or clickscroll = 1 Then
            ' Reverses Paint's mapping, floored by Int, then rounds down to a multiple of
            ' smallchange and clamps. For example, Width 291, maxval 100, smallchange 5 and x 147
            ' give 107 / 200 * 100 = 53.5, which floors to 53 and rounds down to 50.
            curval = Int((x - 40) / (Width - 91) * maxval)
            If curval Mod smallchange > 0 Then curval -= curval Mod smallchange
            If curval < minval Then curval = minval
            If curval > maxval Then curval = maxval
            Scroller = False
            clickscroll = 0
            Return curval
        End If

        ' -1 tells the caller that no drag was ending.
        Return -1
    End Function

    Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        If clickscroll = 1 Then
            clickscroll = 1
            curval = Int((x - 40) / (Width - 91) * maxval)
            If curval Mod smallchange > 0 Then curval -= curval Mod smallchange
            If curval < minval Then curval = minval
            If curval > maxval Then curval = maxval
            Return True
        End If

        Return False
    End Function

    Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim old As Integer = curval
        clickscroll = 0


        ' Only the lower strip reacts; a click in the text band returns the value unchanged. The
        ' buttons move the value only when b is 1; any other b only clamps it.
        If y > 20 Then
            If x < 20 Then
                If b = 1 Then curval -= smallchange * 10
                If minval > curval Then curval = minval

            ElseIf x < 40 Then

                If b = 1 Then curval -= smallchange
                If minval > curval Then curval = minval

            ElseIf x > Width - 40 And x <= Width - 20 Then
                If b = 1 Then curval += smallchange
                If curval > maxval Then curval = maxval

            ElseIf x > Width - 20 Then
                If b = 1 Then
                    curval += smallchange * 10
                    ' A ten-step jump from 1 lands on 10 or 100 instead of 11 or 101, for small
                    ' steps of 1 and 10.
                    If old = 1 And curval = 11 Then curval = 10
                    If old = 1 And curval = 101 Then curval = 100
                End If
                If curval > maxval Then curval = maxval

            Else
                ' Any x between the inner buttons is on the track. The value jumps to that point
                ' and drag mode starts for MouseMove and HandleMouseUp.
                clickscroll = 1

                Scroller = True
                curval = Int((x - 40) / (Width - 91) * maxval)
                If curval Mod smallchange > 0 Then curval -= curval Mod smallchange
            End If
        End If


        ' This final clamp also covers track clicks, whose branch does not clamp.
        If curval < minval Then curval = minval
        If curval > maxval Then curval = maxval
        Return curval

    End Function
End Class
