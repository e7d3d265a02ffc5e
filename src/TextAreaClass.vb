''' <summary>
''' A block of wrapped text, tlines + 1 lines of tlineheight pixels high and twidth wide. Line
''' breaks in the text start new lines. When the text is longer than the area and scrolling is on,
''' a column at the right shows up and down arrows: a click on its upper half scrolls up a line, on
''' its lower half down a line; ShiftUp/ShiftDown scroll by a line, ShiftLeft/ShiftRight by a page.
''' </summary>
Public Class TextAreaClass
    Inherits SubPartClass

    Protected game As GameClass
    Protected OwnFont As Font
    Protected Title As String
    Protected OwnText As String
    Protected TextColor As Color
    Protected LineHeight As Integer
    Protected VisibleLines As Integer
    Protected TopLine As Integer
    Protected CenterText As Boolean
    Protected NoScroll As Boolean
    Protected Bradatro As Boolean
    Protected Margin As Integer
    Protected TitleCenter As Boolean
    Protected backbitmap As Bitmap
    Protected TextLine() As String
    Protected LineCount As Integer
    Const ScrollWidth As Integer = 16

    ''' <summary>
    ''' ttitle, when given, is shown as the first line, centred with tTitleCenter. tcolor is the
    ''' text colour; tbackbitmap at bbx, bby is the background under the area (copied once).
    ''' tCenter centres each line, tNoScroll leaves out the scroll column, tBradatro draws in the
    ''' Bradatro text style. tStartLine is the first line shown; tMarginLeft pixels are kept free
    ''' left of the text.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal ttitle As String, _
                   ByVal tTitleCenter As Boolean, ByVal ttext As String, ByVal tcolor As Color, ByVal tStartLine As Integer, ByVal tlineheight As Integer, _
                   ByVal tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, ByVal tCenter As Boolean, ByVal tNoScroll As Boolean, _
                   Optional ByVal tMarginLeft As Integer = 0, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(twidth, (tlines + 1) * tlineheight)
        Margin = tMarginLeft
        TitleCenter = tTitleCenter
        Setup(tgame, tlines, tfont, ttitle, ttext, tcolor, tStartLine, tlineheight, tbackbitmap, bbx, bby, tCenter, tNoScroll, tBradatro)
    End Sub

    ''' <summary>
    ''' For the classes built on this one, which size the area themselves.
    ''' </summary>
    Protected Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        MyBase.New(twidth, theight)
    End Sub

    Protected Sub Setup(ByVal tgame As GameClass, ByVal tlines As Integer, ByVal tfont As Font, ByVal ttitle As String, ByVal ttext As String, _
                        ByVal tcolor As Color, ByVal tStartLine As Integer, ByVal tlineheight As Integer, ByVal tbackbitmap As Bitmap, _
                        ByVal bbx As Integer, ByVal bby As Integer, ByVal tCenter As Boolean, ByVal tNoScroll As Boolean, ByVal tBradatro As Boolean)
        game = tgame
        OwnFont = tfont
        If IsNothing(OwnFont) Then OwnFont = New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Title = ttitle & ""
        OwnText = ttext & ""
        TextColor = tcolor
        LineHeight = tlineheight
        If LineHeight < 1 Then LineHeight = 1
        VisibleLines = tlines + 1
        CenterText = tCenter
        NoScroll = tNoScroll
        Bradatro = tBradatro
        If Not IsNothing(tbackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            If DrawMod.DPIx > 0 And DrawMod.DPIy > 0 Then backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
        WrapText()
        TopLine = tStartLine
        ClampTop()
    End Sub

    ''' <summary>
    ''' Breaks the title and text into lines that fit the width (less the scroll column when
    ''' scrolling is on).
    ''' </summary>
    Protected Sub WrapText()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim maxw As Single = OwnBitmap.Width - 4 - Margin
        If Not NoScroll Then maxw -= ScrollWidth
        LineCount = -1
        ReDim TextLine(0)
        If Len(Title) > 0 Then AddLine(Title)
        Dim paragraphs() As String = (OwnText & "").Replace(vbCrLf, vbLf).Split(CChar(vbLf))
        For Each para As String In paragraphs
            Dim words() As String = para.Split(" "c)
            Dim current As String = ""
            For Each word As String In words
                Dim tryline As String
                If Len(current) = 0 Then tryline = word Else tryline = current & " " & word
                If Len(current) > 0 And g.MeasureString(tryline, OwnFont).Width > maxw Then
                    AddLine(current)
                    current = word
                Else
                    current = tryline
                End If
            Next
            AddLine(current)
        Next
        g.Dispose()
    End Sub

    Private Sub AddLine(ByVal s As String)
        LineCount += 1
        ReDim Preserve TextLine(LineCount)
        TextLine(LineCount) = s
    End Sub

    Protected Sub ClampTop()
        If TopLine > LineCount + 1 - VisibleLines Then TopLine = LineCount + 1 - VisibleLines
        If TopLine < 0 Then TopLine = 0
    End Sub

    Protected Function CanScroll() As Boolean
        Return Not NoScroll And LineCount + 1 > VisibleLines
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        PaintBackground(g)
        Dim textw As Integer = OwnBitmap.Width
        If CanScroll() Then textw -= ScrollWidth
        Dim row As Integer = 0
        For i As Integer = TopLine To Math.Min(LineCount, TopLine + VisibleLines - 1)
            Dim tx As Integer = 2 + Margin
            If CenterText Or (TitleCenter And i = 0 And Len(Title) > 0) Then tx = Margin + CInt((textw - Margin - g.MeasureString(TextLine(i), OwnFont).Width) / 2)
            Dim ty As Integer = row * LineHeight + CInt((LineHeight - OwnFont.GetHeight(g)) / 2)
            If Bradatro Then
                DrawMod.DrawTextColouredBradatro(g, TextLine(i), OwnFont, tx, ty, TextColor, False)
            Else
                DrawMod.DrawTextColoured(g, TextLine(i), OwnFont, tx, ty, TextColor)
            End If
            row += 1
        Next
        If CanScroll() Then PaintScroller(g, textw)
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' What goes below the text; a plain text area has nothing.
    ''' </summary>
    Protected Overridable Sub PaintBackground(ByVal g As Graphics)
    End Sub

    ''' <summary>
    ''' The scroll column: an up arrow at the top, a down arrow at the bottom and a bar showing where
    ''' the shown lines are in the text.
    ''' </summary>
    Private Sub PaintScroller(ByVal g As Graphics, ByVal x As Integer)
        Dim h As Integer = OwnBitmap.Height
        Dim br As New SolidBrush(Color.FromArgb(90, TextColor.R, TextColor.G, TextColor.B))
        Dim arrow As New SolidBrush(TextColor)
        g.FillRectangle(br, x + 4, 0, ScrollWidth - 8, h)
        g.FillPolygon(arrow, New Point() {New Point(x + 2, 12), New Point(x + ScrollWidth - 2, 12), New Point(x + ScrollWidth \ 2, 2)})
        g.FillPolygon(arrow, New Point() {New Point(x + 2, h - 12), New Point(x + ScrollWidth - 2, h - 12), New Point(x + ScrollWidth \ 2, h - 2)})
        Dim track As Integer = h - 28
        Dim barh As Integer = Math.Max(6, CInt(track * VisibleLines / (LineCount + 1)))
        Dim bary As Integer = 14 + CInt((track - barh) * TopLine / Math.Max(1, LineCount + 1 - VisibleLines))
        g.FillRectangle(arrow, x + 4, bary, ScrollWidth - 8, barh)
        br.Dispose()
        arrow.Dispose()
    End Sub

    ''' <summary>
    ''' A click in the scroll column scrolls a line up (upper half) or down (lower half).
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If CanScroll() And x >= OwnBitmap.Width - ScrollWidth Then
            If y < OwnBitmap.Height / 2 Then ShiftUp() Else ShiftDown()
        End If
        Return -1
    End Function

    Public Overrides Sub ShiftUp()
        TopLine -= 1
        ClampTop()
    End Sub

    Public Overrides Sub ShiftDown()
        TopLine += 1
        ClampTop()
    End Sub

    Public Overrides Sub ShiftLeft()
        TopLine -= VisibleLines
        ClampTop()
    End Sub

    Public Overrides Sub ShiftRight()
        TopLine += VisibleLines
        ClampTop()
    End Sub

    ''' <summary>
    ''' The height in pixels all the wrapped lines take.
    ''' </summary>
    Public Overrides Function HeightUsed() As Integer
        Return (LineCount + 1) * LineHeight
    End Function
End Class
