Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Drawing helpers over GDI+ and the drawing state shared by all screens: TGame (the running
''' game, set by Form1), the screen DPI (set by Form1 from the window's Graphics; 96 until then,
''' so bitmaps made before that still get a valid resolution), the mouse-click flag and the
''' common random generator.
''' Colours are given as red, green, blue, alpha in 0 to 255 unless a Color is passed. Positions
''' and sizes are in pixels; bitmaps are always drawn at their pixel size, whatever their DPI.
''' </summary>
Public Module DrawMod
    Public TGame As GameClass
    Public DPIx As Integer = 96
    Public DPIy As Integer = 96
    Public MouseClicked As Boolean
    Public RandyNumber As New Random

    Public Sub DrawSimple(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Copies the part rect of bmp to the same place on g (Form1 repaints a changed area of its
    ''' memory bitmap this way).
    ''' </summary>
    Public Sub DrawSimplePart(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal rect As Rectangle)
        g.DrawImage(bmp, rect, rect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Draws the part srcrect of bmp into destrect, stretched when the sizes differ.
    ''' </summary>
    Public Sub DrawSimplePart2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal srcrect As Rectangle, ByVal destrect As Rectangle)
        g.DrawImage(bmp, destrect, srcrect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Draws bmp at x,y with red, green and blue added to its channels (1 = full channel, so -1
    ''' removes a channel and -1 + fraction tints a white sprite to that fraction) and its opacity
    ''' multiplied by alpha.
    ''' </summary>
    Public Sub Draw(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal red As Single, ByVal green As Single, ByVal blue As Single, Optional ByVal alpha As Double = 1)
        DrawColorized(g, bmp, New Rectangle(x, y, bmp.Width, bmp.Height), bmp.Width, bmp.Height, red, green, blue, CSng(alpha))
    End Sub

    ''' <summary>
    ''' Draws the whole of bmp stretched into w by h at x,y; smooth picks high-quality filtering.
    ''' </summary>
    Public Sub DrawScaled(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal smooth As Boolean = False)
        Dim oldmode As InterpolationMode
        oldmode = g.InterpolationMode
        If smooth Then
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
        End If
        g.DrawImage(bmp, New Rectangle(x, y, w, h), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
        g.InterpolationMode = oldmode
    End Sub

    ''' <summary>
    ''' Draws the srcw by srch top-left part of bmp stretched into w by h at x,y, with the colour
    ''' offsets and opacity of Draw.
    ''' </summary>
    Public Sub DrawScaledColorized(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal srcw As Integer, ByVal srch As Integer, ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
        DrawColorized(g, bmp, New Rectangle(x, y, w, h), srcw, srch, red, green, blue, alpha)
    End Sub

    ''' <summary>
    ''' As DrawScaledColorized, but red, green and blue multiply the channels (0 to 1, so a white
    ''' sprite takes that colour) rather than being added to them.
    ''' </summary>
    Public Sub DrawScaledColorized2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal srcw As Integer, ByVal srch As Integer, ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
        Dim matrix As New ColorMatrix
        matrix.Matrix00 = red
        matrix.Matrix11 = green
        matrix.Matrix22 = blue
        matrix.Matrix33 = alpha
        DrawWithMatrix(g, bmp, New Rectangle(x, y, w, h), srcw, srch, matrix)
    End Sub

    Private Sub DrawColorized(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal destrect As Rectangle, ByVal srcw As Integer, ByVal srch As Integer, ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
        Dim matrix As New ColorMatrix
        matrix.Matrix40 = red
        matrix.Matrix41 = green
        matrix.Matrix42 = blue
        matrix.Matrix33 = alpha
        DrawWithMatrix(g, bmp, destrect, srcw, srch, matrix)
    End Sub

    Private Sub DrawWithMatrix(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal destrect As Rectangle, ByVal srcw As Integer, ByVal srch As Integer, ByVal matrix As ColorMatrix)
        Dim attributes As New ImageAttributes
        attributes.SetColorMatrix(matrix)
        g.DrawImage(bmp, destrect, 0, 0, srcw, srch, GraphicsUnit.Pixel, attributes)
        attributes.Dispose()
    End Sub

    ' Callers pass brightened channels (the minimap outlines units in the regime colour doubled),
    ' so each channel is held to 0..255.
    Private Function ChannelColor(ByVal alpha As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As Color
        Return Color.FromArgb(Math.Max(0, Math.Min(255, alpha)), Math.Max(0, Math.Min(255, red)), Math.Max(0, Math.Min(255, green)), Math.Max(0, Math.Min(255, blue)))
    End Function

    Public Sub Clear(ByVal g As Graphics, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer)
        g.Clear(ChannelColor(alpha, red, green, blue))
    End Sub

    Public Sub DrawBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer)
        Dim brush As New SolidBrush(ChannelColor(alpha, red, green, blue))
        g.FillRectangle(brush, x, y, w, h)
        brush.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the block with a left-to-right blend from col1 to col2.
    ''' </summary>
    Public Sub DrawBlockGradient(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col1 As Color, ByVal col2 As Color)
        DrawGradient(g, New Rectangle(x, y, w, h), col1, col2, LinearGradientMode.Horizontal)
    End Sub

    ''' <summary>
    ''' Fills the block with a top-to-bottom blend from col1 to col2.
    ''' </summary>
    Public Sub DrawBlockGradient2(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col1 As Color, ByVal col2 As Color)
        DrawGradient(g, New Rectangle(x, y, w, h), col1, col2, LinearGradientMode.Vertical)
    End Sub

    Private Sub DrawGradient(ByVal g As Graphics, ByVal rect As Rectangle, ByVal col1 As Color, ByVal col2 As Color, ByVal mode As LinearGradientMode)
        If rect.Width <= 0 Or rect.Height <= 0 Then Exit Sub
        Dim brush As New LinearGradientBrush(rect, col1, col2, mode)
        g.FillRectangle(brush, rect)
        brush.Dispose()
    End Sub

    Public Sub DrawRectangle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer, Optional ByVal linewidth As Integer = 1)
        Dim pen As New Pen(ChannelColor(alpha, red, green, blue), linewidth)
        g.DrawRectangle(pen, x, y, w, h)
        pen.Dispose()
    End Sub

    Public Sub drawLine(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer, ByVal linewidth As Integer)
        Dim pen As New Pen(ChannelColor(alpha, red, green, blue), linewidth)
        g.DrawLine(pen, x1, y1, x2, y2)
        pen.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a bevelled frame on the edge of the x,y,w,h area of the window bitmap, over what is
    ''' already painted there. bordercolour and innercolour are ARGB values; -1 gives the usual
    ''' light outer and dark inner edge.
    ''' </summary>
    Public Sub DrawFrame(ByVal ownbitmap As Bitmap, ByVal backbitmap As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal bordercolour As Integer, ByVal innercolour As Integer)
        Dim outer As Color = Color.FromArgb(255, 180, 180, 170)
        Dim inner As Color = Color.FromArgb(200, 20, 20, 20)
        If bordercolour <> -1 Then outer = Color.FromArgb(bordercolour)
        If innercolour <> -1 Then inner = Color.FromArgb(innercolour)
        DrawRectangle(g, x, y, w - 1, h - 1, outer.R, outer.G, outer.B, outer.A)
        DrawRectangle(g, x + 1, y + 1, w - 3, h - 3, inner.R, inner.G, inner.B, inner.A)
    End Sub

    ''' <summary>
    ''' Paints the background of a message window: a dark panel with a frame around it.
    ''' </summary>
    Public Sub DrawMessFrame(ByVal ownbitmap As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlockGradient2(g, x, y, w, h, Color.FromArgb(255, 40, 44, 52), Color.FromArgb(255, 16, 18, 22))
        DrawFrame(ownbitmap, ownbitmap, g, x, y, w, h, -1, -1)
    End Sub

    ''' <summary>
    ''' Paints a w by h tab page with the title on a tab at the top left (tabnr steps the tab to
    ''' the right by 100 pixels per number above 0, up to the page width) and returns the tab's
    ''' rectangle, where a click closes the page.
    ''' </summary>
    Public Function DrawBackTab(ByVal g As Graphics, ByVal w As Integer, ByVal h As Integer, ByVal title As String, ByVal tabnr As Integer) As Rectangle
        Dim tabfont As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim tabrect As Rectangle
        Dim tabx As Integer
        Dim titlesize As SizeF
        titlesize = g.MeasureString(title, tabfont)
        tabx = 100 * Math.Max(tabnr - 1, 0)
        If tabx + CInt(titlesize.Width) + 20 > w Then tabx = Math.Max(w - CInt(titlesize.Width) - 20, 0)
        tabrect = New Rectangle(tabx, 0, CInt(titlesize.Width) + 20, 24)
        DrawBlockGradient2(g, 0, tabrect.Height, w, h - tabrect.Height, Color.FromArgb(255, 40, 44, 52), Color.FromArgb(255, 16, 18, 22))
        DrawFrame(Nothing, Nothing, g, 0, tabrect.Height, w, h - tabrect.Height, -1, -1)
        DrawBlockGradient2(g, tabrect.X, tabrect.Y, tabrect.Width, tabrect.Height, Color.FromArgb(255, 70, 74, 82), Color.FromArgb(255, 40, 44, 52))
        DrawFrame(Nothing, Nothing, g, tabrect.X, tabrect.Y, tabrect.Width, tabrect.Height, -1, -1)
        DrawTextColouredBradatro(g, title, tabfont, tabrect.X + 10, tabrect.Y + 4, Color.White, False)
        tabfont.Dispose()
        Return tabrect
    End Function

    ''' <summary>
    ''' A brown leather-like panel with a dark edge.
    ''' </summary>
    Public Sub DrawLeather(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlockGradient2(g, x, y, w, h, Color.FromArgb(255, 110, 70, 40), Color.FromArgb(255, 70, 42, 22))
        DrawRectangle(g, x, y, w - 1, h - 1, 40, 22, 10, 255, 2)
    End Sub

    ''' <summary>
    ''' A dark half-transparent bar with a thin light edge, as used behind titles.
    ''' </summary>
    Public Sub DrawLorvezaBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlock(g, x, y, w, h, 0, 0, 0, 160)
        DrawRectangle(g, x, y, w - 1, h - 1, 200, 200, 190, 160)
    End Sub

    ''' <summary>
    ''' A sheet of paper: a cream page with a shadow to its lower right.
    ''' </summary>
    Public Sub DrawPaperSheet(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlock(g, x + 4, y + 4, w, h, 0, 0, 0, 100)
        DrawBlock(g, x, y, w, h, 236, 226, 198, 255)
        DrawRectangle(g, x, y, w - 1, h - 1, 160, 150, 120, 255)
    End Sub

    ''' <summary>
    ''' Draws the portrait of historical unit hisnr's commander (and its overdraw sprite, if it
    ''' has one) stretched into the x,y,w,h area, with a frame.
    ''' </summary>
    Public Sub DrawOfficer(ByVal g As Graphics, ByVal hisnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        If TGame.Data.HistoricalUnitObj(hisnr).CommanderSpriteID > 0 Then
            DrawScaled(g, BitmapStore.GetBitmap(TGame.Data.HistoricalUnitObj(hisnr).CommanderSpriteID, 0), x, y, w, h, True)
        End If
        If TGame.Data.HistoricalUnitObj(hisnr).OverdrawSpriteID > 0 Then
            DrawScaled(g, BitmapStore.GetBitmap(TGame.Data.HistoricalUnitObj(hisnr).OverdrawSpriteID, 0), x, y, w, h, True)
        End If
        DrawFrame(Nothing, Nothing, g, x, y, w, h, -1, -1)
    End Sub

    ''' <summary>
    ''' Text in white.
    ''' </summary>
    Public Sub DrawText(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer)
        DrawString(g, s, usefont, x, y, Color.White)
    End Sub

    ''' <summary>
    ''' White text with a black outline, readable on any background.
    ''' </summary>
    Public Sub DrawTextOutline(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer)
        DrawOutlined(g, s, usefont, x, y, Color.White, Color.Black)
    End Sub

    Public Sub DrawTextColoured(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        DrawString(g, s, usefont, x, y, col)
    End Sub

    ''' <summary>
    ''' Text in col with a black outline.
    ''' </summary>
    Public Sub DrawTextColouredOutline(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Double, ByVal y As Integer, ByVal col As Color)
        DrawOutlined(g, s, usefont, CSng(x), y, col, Color.Black)
    End Sub

    ''' <summary>
    ''' Text in col with a dark drop shadow one pixel to the lower right, unless noshadow is set.
    ''' </summary>
    Public Sub DrawTextColouredBradatro(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal noshadow As Boolean = False)
        If Not noshadow Then DrawString(g, s, usefont, x + 1, y + 1, Color.FromArgb(col.A, 0, 0, 0))
        DrawString(g, s, usefont, x, y, col)
    End Sub

    ''' <summary>
    ''' The counter version of DrawTextColouredBradatro: the same text, drawn without
    ''' anti-aliasing so that small figures stay sharp on the counters.
    ''' </summary>
    Public Sub DrawTextColouredBradatroCounter(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal noshadow As Boolean)
        Dim oldhint As Drawing.Text.TextRenderingHint
        oldhint = g.TextRenderingHint
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
        DrawTextColouredBradatro(g, s, usefont, x, y, col, noshadow)
        g.TextRenderingHint = oldhint
    End Sub

    ''' <summary>
    ''' White text running top to bottom, starting at x,y.
    ''' </summary>
    Public Sub DrawTextVert(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Single)
        Dim brush As New SolidBrush(Color.White)
        Dim format As New StringFormat(StringFormatFlags.DirectionVertical)
        g.DrawString(s, usefont, brush, x, y, format)
        format.Dispose()
        brush.Dispose()
    End Sub

    ''' <summary>
    ''' Text in col over a shadow in shadecol one pixel to the lower right.
    ''' </summary>
    Public Sub DrawTextVic(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shadecol As Color)
        DrawShaded(g, s, usefont, x, y, col, shadecol)
    End Sub

    Public Sub DrawTextVic2(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Single, ByVal y As Integer, ByVal col As Color, ByVal shadecol As Color)
        DrawShaded(g, s, usefont, x, y, col, shadecol)
    End Sub

    ''' <summary>
    ''' Text in col outlined all round in shadecol.
    ''' </summary>
    Public Sub DrawTextVic3(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shadecol As Color)
        DrawOutlined(g, s, usefont, x, y, col, shadecol)
    End Sub

    ''' <summary>
    ''' Text in col over a shadow in shadecol one pixel to the lower right.
    ''' </summary>
    Public Sub DrawTextPridania2(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shadecol As Color)
        DrawShaded(g, s, usefont, x, y, col, shadecol)
    End Sub

    ''' <summary>
    ''' Text in col outlined all round in shadecol.
    ''' </summary>
    Public Sub DrawTextPridania3(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shadecol As Color)
        DrawOutlined(g, s, usefont, x, y, col, shadecol)
    End Sub

    Private Sub DrawString(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Single, ByVal y As Single, ByVal col As Color)
        Dim brush As New SolidBrush(col)
        g.DrawString(s, usefont, brush, x, y)
        brush.Dispose()
    End Sub

    Private Sub DrawShaded(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Single, ByVal y As Single, ByVal col As Color, ByVal shadecol As Color)
        DrawString(g, s, usefont, x + 1, y + 1, shadecol)
        DrawString(g, s, usefont, x, y, col)
    End Sub

    Private Sub DrawOutlined(ByVal g As Graphics, ByVal s As String, ByVal usefont As Font, ByVal x As Single, ByVal y As Single, ByVal col As Color, ByVal outlinecol As Color)
        Dim dx As Integer
        Dim dy As Integer
        For dx = -1 To 1
            For dy = -1 To 1
                If dx <> 0 Or dy <> 0 Then DrawString(g, s, usefont, x + dx, y + dy, outlinecol)
            Next
        Next
        DrawString(g, s, usefont, x, y, col)
    End Sub
End Module
