''' <summary>
''' A button with a text on it, twidth by theight. The background under it (tBackbitmap at bbx,
''' bby) is copied once and restored before each paint. An inactive button shows its text dimmed
''' and no mouse-over look; a marked one always shows the lit look.
''' </summary>
Public Class TextButtonPartClass
    Inherits SubPartClass

    Dim OwnText As String
    Dim OwnFont As Font
    Dim Inactive As Boolean
    Dim Marked As Boolean
    Dim BradatroStyle As Boolean
    Dim backbitmap As Bitmap

    ''' <summary>
    ''' tfontsize is the pixel size of the Arial text used unless tUseFont is set, in which case
    ''' tfont is used. tBradatroStyle gives the gradient and frame of the Bradatro windows instead
    ''' of the plain block.
    ''' </summary>
    Public Sub New(ByVal ttext As String, ByVal twidth As Integer, ByVal tDescript As String, ByRef tBackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, _
                   Optional ByVal tInactive As Boolean = False, Optional ByVal tMarked As Boolean = False, Optional ByVal theight As Integer = 35, Optional ByVal tfontsize As Integer = 13, _
                   Optional ByVal tfont As Font = Nothing, Optional ByVal tUseFont As Boolean = False, Optional ByVal tBradatroStyle As Boolean = False)
        MyBase.New(twidth, theight)
        OwnText = ttext & ""
        Descript = tDescript & ""
        Inactive = tInactive
        Marked = tMarked
        BradatroStyle = tBradatroStyle
        If tUseFont And Not IsNothing(tfont) Then
            OwnFont = tfont
        Else
            OwnFont = New Font("Arial", tfontsize, FontStyle.Bold, GraphicsUnit.Pixel)
        End If
        If Not IsNothing(tBackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            If DrawMod.DPIx > 0 And DrawMod.DPIy > 0 Then backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        PaintButton(Marked)
        Return OwnBitmap
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        PaintButton(Not Inactive)
        Return OwnBitmap
    End Function

    Private Sub PaintButton(ByVal lit As Boolean)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        Dim game As GameClass = DrawMod.TGame
        Dim textcol As Color
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        If BradatroStyle Then
            If lit Then
                DrawMod.DrawBlockGradient2(g, 0, 0, w - 1, h - 1, game.BradatroCol2, game.BradatroCol1)
            Else
                DrawMod.DrawBlockGradient2(g, 0, 0, w - 1, h - 1, game.BradatroCol1, game.BradatroCol2)
            End If
            DrawMod.DrawFrame(OwnBitmap, OwnBitmap, g, 0, 0, w, h, -1, -1)
        Else
            If lit Then
                DrawMod.DrawBlock(g, 0, 0, w, h, 90, 90, 90, 220)
            Else
                DrawMod.DrawBlock(g, 0, 0, w, h, 40, 40, 40, 200)
            End If
            DrawMod.DrawRectangle(g, 0, 0, w - 1, h - 1, 160, 160, 160, 255)
        End If
        If Inactive Then
            textcol = Color.FromArgb(255, 110, 110, 110)
        ElseIf lit Then
            textcol = Color.FromArgb(255, 255, 255, 200)
        Else
            textcol = Color.White
        End If
        Dim tsize As SizeF = g.MeasureString(OwnText, OwnFont)
        Dim tx As Integer = CInt((w - tsize.Width) / 2)
        Dim ty As Integer = CInt((h - tsize.Height) / 2)
        If BradatroStyle Then
            DrawMod.DrawTextColouredBradatro(g, OwnText, OwnFont, tx, ty, textcol, False)
        Else
            DrawMod.DrawTextColoured(g, OwnText, OwnFont, tx, ty, textcol)
        End If
        g.Dispose()
    End Sub
End Class
