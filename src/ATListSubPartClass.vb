''' <summary>
''' Shows a scrollable, optionally headed list of the items in an ATListClass, drawn into the part's
''' own bitmap, and maps mouse input back to those items. The constructor fixes the geometry: rows
''' are 16 pixels high and there are ListSize+1 item rows, plus a header/up-arrow row and a
''' down-arrow row when DoTopAndBottom is set; it also picks fonts and text offsets. Paint redraws
''' everything on each call from TopItem and ListSelect: background, highlight, icons, names or
''' value columns, scrollbar track and thumb, and border. Click, MouseMove and HandleMouseUp share
''' TopItem, ListSelect and clickscroll, so a scrollbar click starts a drag that MouseMove continues
''' and mouse-up ends. Refresh swaps in new list data and re-clamps TopItem.
''' </summary>
Public Class ATListSubPartClass
    Inherits SubPartClass
    ''' <summary>
    ''' Row-count parameter: ListSize+1 item rows are shown, and the list counts as scrollable
    ''' (scrollbar, arrows, narrower border) only when ListCount exceeds ListSize.
    ''' </summary>
    Dim ListSize As Integer
    ''' <summary>
    ''' Index into the ListObj arrays of the selected item; Paint highlights it only when it is
    ''' above -1.
    ''' </summary>
    Dim ListSelect As Integer

    ''' <summary>
    ''' Index of the item in the first item row. Refresh and the scroll paths of Click and MouseMove
    ''' keep it between 0 and ListCount - ListSize, applying the upper bound first so a list shorter
    ''' than ListSize ends at 0.
    ''' </summary>
    Public TopItem As Integer
    Dim ListObj As ATListClass
    Dim OwnFont As Drawing.Font
    Dim ownfont2 As Drawing.Font

    ''' <summary>
    ''' Row height in pixels; every row position, hit test and scrollbar size in this class is a
    ''' multiple of it.
    ''' </summary>
    Const ItemSize = 16
    ''' <summary>
    ''' Vertical pixel offset of text inside a row; the constructor overrides it per font choice.
    ''' </summary>
    Dim ItemFontOffset As Integer = 3
    Dim LeftTextOffset As Integer = 5
    Dim Width As Integer
    Dim Height As Integer
    Dim game As GameClass
    Dim Header As String
    Dim HeaderCenter As Boolean
    Dim Highlight As Boolean
    Dim ShowPair As Boolean
    Dim ValueWidth As Integer
    ''' <summary>
    ''' When True, an extra row above the items holds the header and up arrow and one below holds
    ''' the down arrow, which shifts every row-to-item mapping by one.
    ''' </summary>
    Dim DoTopAndBottom As Boolean
    ''' <summary>
    ''' Snapshot of the caller's background region, taken once in the constructor and copied over
    ''' the whole bitmap at the start of each Paint.
    ''' </summary>
    Dim backbitmap As Drawing.Bitmap

    ''' <summary>
    ''' Replaces the list and selection without rebuilding the part. An empty header keeps the old
    ''' one, and a new header is stored as given, not upper-cased as in the constructor.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal tListObj As ATListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
        ListObj = tListObj
        ListSelect = tlistselect
        If Len(theader) > 0 Then
            Header = theader
        End If
        ' Upper clamp first, then lower: with ListCount 5 and ListSize 8 the first step gives -3
        ' and the second lifts it to 0.
        If TopItem > ListObj.ListCount - ListSize Then
            TopItem = ListObj.ListCount - ListSize
        End If
        If 0 > TopItem Then
            TopItem = 0
        End If
        Clear()
    End Sub
    ''' <summary>
    ''' Set to 1 while a scrollbar drag is in progress. Click sets it for a press in the scrollbar
    ''' column; item clicks, arrow clicks and HandleMouseUp clear it, and MouseMove scrolls only
    ''' while it is 1.
    ''' </summary>
    Dim clickscroll As Integer
    ''' <param name="tHighlight">Highlight currently selected item</param>
    ''' <param name="tTop">If 0, select will be roughly in middle of list</param>
    ''' <param name="tShowPair">Show a second seperator dash in value columns</param>
    Sub New(ByVal tListobj As ATListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByRef tbackbitmap As Drawing.Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
        ' With header and arrow rows the height is (ListSize+3)*16; without them the part is
        ' resized to (ListSize+1)*16. Example: ListSize 8 gives 176 or 144 pixels.
        MyBase.New(twidth, (tlistsize + 3) * ItemSize)
        If tdotopandbottom <> True Then
            Resize(twidth, (tlistsize + 1) * ItemSize)
        End If
        ShowPair = tShowPair
        ValueWidth = tValueWidth
        DoTopAndBottom = tdotopandbottom
        If Not IsNothing(tbackbitmap) Then
            ' Copies the OwnBitmap-sized region at (bbx, bby) of the given bitmap. SourceCopy
            ' takes its pixels, alpha included, rather than blending them onto the empty new
            ' bitmap.
            backbitmap = New Drawing.Bitmap(OwnBitmap.Width, OwnBitmap.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing.Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing.Drawing2D.CompositingMode.SourceOver
            g.Dispose()
        End If
        Width = twidth
        ' Mirrors the base size chosen above; Paint uses Width and Height for the background
        ' block, border and scrollbar track.
        Height = (tlistsize + 3) * ItemSize
        If DoTopAndBottom <> True Then
            Height = (tlistsize + 1) * ItemSize
        End If
        ListSize = tlistsize
        ListSelect = tlistselect
        ListObj = tListobj
        MouseOver = True
        clickscroll = 0
        Highlight = tHighlight 'Highlight currently selected
        TopItem = tTop
        HeaderCenter = tHeaderCenter
        game = tgame
        If Len(tHeader) > 0 Then
            Header = tHeader
        End If
        Header = UCase(Header)
        ' A tTop of 0 centres the selection. Example: ListSelect 10 and ListSize 8 give TopItem 10
        ' - 4 = 6. Only the lower bound is applied here; Paint resets TopItem to 0 whenever the
        ' whole list fits.
        If tTop = 0 Then
            TopItem = ListSelect - Int(ListSize / 2)
            If TopItem < 0 Then
                TopItem = 0
            End If
        End If
        ' Picks the fonts and offsets from systemfont and DoTopAndBottom; with header rows the
        ' text moves to 2 pixels from the left edge.
        If systemfont <> True Then
            If DoTopAndBottom <> True Then
                OwnFont = game.VicFont2
                ownfont2 = game.VicFont2
                ItemFontOffset = 1
            Else
                OwnFont = game.VicFont3
                ownfont2 = game.VicFont3
                ItemFontOffset = 1
                LeftTextOffset = 2
            End If
        Else
            If DoTopAndBottom <> True Then
                OwnFont = game.VicFont3
                ownfont2 = game.VicFont3
                ItemFontOffset = 1
            Else
                OwnFont = game.VicFont3
                ownfont2 = game.VicFont3
                ItemFontOffset = 0
                LeftTextOffset = 2
            End If
        End If
    End Sub
    ''' <summary>
    ''' Redraws the whole bitmap in place and returns the same OwnBitmap object on every call.
    ''' </summary>
    Public Overrides Function Paint() As Drawing.Bitmap
        Dim graph As Drawing.Graphics
        Dim A1 As Drawing.Color
        Dim A2 As Drawing.Color
        Dim S1 As Drawing.Color
        Dim S2 As Drawing.Color
        Dim S3 As Drawing.Color
        Dim textsize As New Drawing.SizeF
        A1 = Color.FromArgb(0, 255, 255, 255)
        A2 = Color.FromArgb(0, 255, 255, 255)
        S1 = Color.FromArgb(255, 255, 255, 255)
        S2 = Color.FromArgb(255, 255, 255, 255)
        S3 = Color.FromArgb(255, 255, 255, 255)

        graph = Drawing.Graphics.FromImage(OwnBitmap)
        Dim rowoffset As Integer
        Dim rowoffsety As Integer
        Dim orow1 As Integer
        Dim orow2 As Integer
        ' When every item fits there is nothing to scroll, so the first item is always at the top.
        If ListSize >= ListObj.ListCount Then
            TopItem = 0
        End If
        ' Without a snapshot the bitmap is cleared to transparent; with one, SourceCopy overwrites
        ' every pixel so nothing from the previous paint shows through.
        If IsNothing(backbitmap) Then
            graph.Clear(Drawing.Color.Transparent)
        Else
            graph.CompositingMode = Drawing.Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(graph, backbitmap, 0, 0)
            graph.CompositingMode = Drawing.Drawing2D.CompositingMode.SourceOver
        End If
        If DoTopAndBottom = True Then
            DrawMod.DrawBlock(graph, 0, ItemSize, Width, Height - (ItemSize * 2), TGame.VicColor4.R, TGame.VicColor4.G, TGame.VicColor4.B, TGame.VicColor4.A)
        Else
            DrawMod.DrawBlock(graph, 0, 0, Width, Height, TGame.VicColor4.R, TGame.VicColor4.G, TGame.VicColor4.B, TGame.VicColor4.A)
        End If

        ' A 20-pixel scrollbar column on the right is reserved only for a scrollable list;
        ' highlights, dividers, value columns and the border all subtract scrollbarwidth.
        Dim scrollbarwidth As Integer = 20
        If ListSize >= ListObj.ListCount Then
            scrollbarwidth = 0
        End If
        rowoffset = 2
        rowoffsety = 1
        If DoTopAndBottom <> True Then
            rowoffset = 0
            rowoffsety = 0
        End If
        Dim row As Integer = -1
        ' With header rows, row 0 is the header, rows 1 to ListSize+1 show items i-1, and row
        ' ListSize+2 is the down arrow. Without them, rows 0 to ListSize show item i.
        For i = TopItem To TopItem + ListSize + rowoffset
            row += 1
            ' The down-arrow row gets no highlight.
            If row = ListSize + 2 And DoTopAndBottom = True Then
            Else
                ' Both parity branches draw the same highlight: a gradient from viccolor7 at alpha
                ' 64 to the opaque colour, spanning the row up to the scrollbar column.
                If (row + 10) Mod 2 = 0 Then
                    If ListSelect = i - rowoffsety And ListSelect > -1 And Highlight = True Then
                        DrawMod.DrawBlockGradient2(graph, 0, ItemSize * row, Width - scrollbarwidth, ItemSize, Color.FromArgb(64, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B), game.viccolor7)
                    End If
                Else
                    If ListSelect = i - rowoffsety And ListSelect > -1 And Highlight = True Then
                        DrawMod.DrawBlockGradient2(graph, 0, ItemSize * row, Width - scrollbarwidth, ItemSize, Color.FromArgb(64, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B), game.viccolor7)
                    End If
                End If
            End If
            If row = 0 And DoTopAndBottom = True Then
                If Len(Header) > 0 Then
                    textsize = graph.MeasureString(Header, ownfont2)
                    If HeaderCenter = True Then
                        DrawMod.DrawTextVic(graph, Header, ownfont2, Width / 2 - textsize.Width / 2, ItemSize * row + ItemFontOffset - 1, game.VicColor1, game.VicColor1Shade)
                    Else
                        DrawMod.DrawTextVic(graph, Header, ownfont2, LeftTextOffset, ItemSize * row + ItemFontOffset - 1, game.VicColor1, game.VicColor1Shade)
                    End If
                End If
                ' The top slot shows the up arrow once TopItem is past the first item; otherwise
                ' it shows the LISTBLOCK image instead.
                If TopItem > 0 Then
                    If scrollbarwidth > 0 Then
                        DrawMod.DrawSimple(graph, BitmapStore.GetBitmap(game.LISTUP, 0), Width - 20, 3)
                    End If
                Else
                    If scrollbarwidth > 0 Then
                        DrawMod.DrawSimple(graph, BitmapStore.GetBitmap(game.LISTBLOCK, 0), Width - 20, 3)
                    End If
                End If
            ElseIf row = ListSize + 2 And DoTopAndBottom = True Then
                ' The down arrow shows only while items remain below the last visible row;
                ' otherwise the LISTBLOCK image.
                If TopItem + ListSize >= ListObj.ListCount Then
                    If scrollbarwidth > 0 Then
                        DrawMod.DrawSimple(graph, BitmapStore.GetBitmap(game.LISTBLOCK, 0), Width - 20, ItemSize * row + 3)
                    End If
                Else
                    If scrollbarwidth > 0 Then
                        DrawMod.DrawSimple(graph, BitmapStore.GetBitmap(game.LISTDOWN, 0), Width - 20, ItemSize * row + 3)
                    End If
                End If
            Else
                ' Draws the row only while its item index does not exceed ListCount.
                If i - rowoffsety <= ListObj.ListCount Then
                    If ShowPair = False Then
                        ' A negative ListColor selects the normal look (icon and name); any other
                        ' value draws the name alone in a fixed green.
                        If ListObj.ListColor(i - rowoffsety) < 0 Then
                            If Not IsNothing(ListObj.ListBmp(i - rowoffsety)) Then
                                ' A swatch 24 pixels wide behind the icon fades from half to a
                                ' quarter of the item's R, G and B; a ListR of -1 leaves it out.
                                If ListObj.ListR(i - rowoffsety) > -1 Then
                                    DrawMod.DrawBlockGradient2(graph, 0, ItemSize * row, 24, ItemSize, Color.FromArgb(255, ListObj.ListR(i - rowoffsety) / 2, ListObj.ListG(i - rowoffsety) / 2, ListObj.ListB(i - rowoffsety) / 2), Color.FromArgb(255, ListObj.ListR(i - rowoffsety) / 4, ListObj.ListG(i - rowoffsety) / 4, ListObj.ListB(i - rowoffsety) / 4))
                                End If
                                ' Only a 32 by 16 area from the bitmap's top-left is drawn. The
                                ' name after it starts at the full bitmap width plus 7 plus
                                ' LeftTextOffset.
                                DrawMod.DrawSimplePart2(graph, ListObj.ListBmp(i - rowoffsety), New Rectangle(0, 0, 32, ItemSize), New Rectangle(LeftTextOffset, ItemSize * row + 3, 32, ItemSize))
                                DrawMod.DrawTextVic2(graph, ListObj.ListName(i - rowoffsety), OwnFont, ListObj.ListBmp(i - rowoffsety).Width + 7 + LeftTextOffset, ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)

                            Else
                                DrawMod.DrawTextVic2(graph, ListObj.ListName(i - rowoffsety), OwnFont, LeftTextOffset, ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            End If
                        Else
                            DrawMod.DrawTextColoured(graph, ListObj.ListName(i - rowoffsety), OwnFont, LeftTextOffset, ItemSize * row + ItemFontOffset, Color.FromArgb(255, 0, 150, 0))
                        End If
                    Else
                        ' In pair mode each row starts with a divider line along its top, stopping
                        ' before the scrollbar column when there is one.
                        If ListSize < ListObj.ListCount Then
                            DrawMod.drawLine(graph, 0, ItemSize * row, Width - 21, ItemSize * row, TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                        Else
                            DrawMod.drawLine(graph, 0, ItemSize * row, Width - 1, ItemSize * row, TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                        End If
                        DrawMod.DrawTextVic2(graph, ListObj.ListName(i - rowoffsety), OwnFont, LeftTextOffset, ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                        ' The number of columns follows the highest filled value: ListValue4 gives
                        ' four, ListValue3 three, ListValue2 two, otherwise one. All columns share
                        ' the rightmost ValueWidth pixels, each inset 3 pixels. Example: Width
                        ' 200, scrollbar 20, ValueWidth 80 put four columns at x 103, 123, 143 and
                        ' 163.
                        If ListObj.ListValue4(i - rowoffsety) <> "" Then
                            DrawMod.drawLine(graph, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * row, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * (row + 1), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            DrawMod.drawLine(graph, Width - scrollbarwidth - ((ValueWidth * 0.75) - 3), ItemSize * row, Width - scrollbarwidth - ((ValueWidth * 0.75) - 3), ItemSize * (row + 1), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            DrawMod.drawLine(graph, Width - scrollbarwidth - ((ValueWidth * 0.5) - 3), ItemSize * row, Width - scrollbarwidth - ((ValueWidth * 0.5) - 3), ItemSize * (row + 1), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            DrawMod.drawLine(graph, Width - scrollbarwidth - ((ValueWidth * 0.25) - 3), ItemSize * row, Width - scrollbarwidth - ((ValueWidth * 0.25) - 3), ItemSize * (row + 1), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue(i - rowoffsety), OwnFont, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue2(i - rowoffsety), OwnFont, Width - scrollbarwidth - ((ValueWidth * 0.75) - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue3(i - rowoffsety), OwnFont, Width - scrollbarwidth - ((ValueWidth * 0.5) - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue4(i - rowoffsety), OwnFont, Width - scrollbarwidth - ((ValueWidth * 0.25) - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                        ElseIf ListObj.ListValue3(i - rowoffsety) <> "" Then
                            ' The three-column layout uses thirds (0.66 and 0.33 of ValueWidth)
                            ' and draws no divider lines.
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue(i - rowoffsety), OwnFont, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue2(i - rowoffsety), OwnFont, Width - scrollbarwidth - ((ValueWidth * 0.66) - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue3(i - rowoffsety), OwnFont, Width - scrollbarwidth - ((ValueWidth * 0.33) - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                        ElseIf ListObj.ListValue2(i - rowoffsety) <> "" Then
                            ' Two columns split ValueWidth in halves, each with a vertical divider
                            ' at its left edge.
                            DrawMod.drawLine(graph, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * row, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * (row + 1), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            DrawMod.drawLine(graph, Width - scrollbarwidth - ((ValueWidth / 2) - 3), ItemSize * row, Width - scrollbarwidth - ((ValueWidth / 2) - 3), ItemSize * (row + 1), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue(i - rowoffsety), OwnFont, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue2(i - rowoffsety), OwnFont, Width - scrollbarwidth - ((ValueWidth / 2) - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                        Else
                            DrawMod.drawLine(graph, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * row, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * (row + 1), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            DrawMod.DrawTextVic2(graph, ListObj.ListValue(i - rowoffsety), OwnFont, Width - scrollbarwidth - (ValueWidth - 3), ItemSize * row + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                        End If
                    End If
                End If
            End If
        Next i

        ' The track spans the item rows, (ListSize+1)*16 pixels. The thumb's share is
        ' ListSize/ListCount, capped at 1, and an empty list counts as fully shown.
        Dim trackHeight As Integer = (ListSize + 1) * ItemSize
        Dim d As Single
        If ListObj.ListCount > 0 Then
            d = ListSize / ListObj.ListCount
        Else
            d = 1
        End If
        If d > 1 Then
            d = 1
        End If
        ' Thumb height is the visible share of the track. Example: ListSize 8 and ListCount 32
        ' give trackHeight = 144 and a 36 pixel thumb. TopItem 16 puts its top at 72, plus 16 for
        ' the header row.
        Dim PixelsForThisListHeight As Integer = Int(trackHeight * d)
        Dim ypos As Integer
        If ListObj.ListCount > 0 Then
            ' Thumb position is TopItem's share of ListCount, capped at 1, and is shifted down one
            ' row past the header when it is present.
            d = TopItem / ListObj.ListCount
        Else
            d = 0
        End If
        If d > 1 Then
            d = 1
        End If
        ypos = Int(trackHeight * d)
        If DoTopAndBottom = True Then
            ypos += ItemSize
        End If

        If trackHeight < 5 Then
            trackHeight = 5
        End If
        ' Keeps the thumb from running past the end of the track at trackHeight + ItemSize.
        If ypos + PixelsForThisListHeight > trackHeight + ItemSize Then
            PixelsForThisListHeight = (trackHeight + ItemSize) - ypos
        End If

        ' The scrollbar is drawn only for a scrollable list. Track and thumb are each built from
        ' three source slices: rows 0-2 as the top cap, rows 2-8 stretched as the body, and rows
        ' 8-10 as the bottom cap.
        If ListSize < ListObj.ListCount Then
            Dim t1 As Integer
            Dim t2 As Integer
            Dim xh As Integer
            t1 = Width - 19
            t2 = ypos + 3
            xh = ItemSize
            Dim thumbHeight As Integer
            ' Trimmed by 2 so the caps stay inside the computed thumb height.
            thumbHeight = PixelsForThisListHeight - 2

            If DoTopAndBottom <> True Then
                ' Without header rows the track spans the full height; with them it starts at y 18
                ' and stops one row above the bottom.
                DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 2, 20, 6), New Rectangle(Width - 19, 2, 20, Height - 4))
                DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 0, 20, 2), New Rectangle(Width - 19, 0, 20, 2))
                DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 8, 20, 2), New Rectangle(Width - 19, Height - 2, 20, 2))
            Else
                DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 2, 20, 6), New Rectangle(Width - 19, 18, 20, Height - 36))
                DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 0, 20, 2), New Rectangle(Width - 19, ItemSize, 20, 2))
                DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 8, 20, 2), New Rectangle(Width - 19, Height - (ItemSize + 2), 20, 2))
            End If
            ' The thumb body starts at t2, with the top cap just above it and the bottom cap at t2
            ' + thumbHeight - 2, in a 16-pixel-wide column one pixel inside the track.
            DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBLOCK, 0), New Rectangle(0, 2, 20, 6), New Rectangle(t1 + 1, t2, xh, thumbHeight - 2))
            DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBLOCK, 0), New Rectangle(0, 0, 20, 2), New Rectangle(t1 + 1, t2 - 2, xh, 2))
            DrawMod.DrawSimplePart2(graph, BitmapStore.GetBitmap(TGame.LISTBLOCK, 0), New Rectangle(0, 8, 20, 2), New Rectangle(t1 + 1, t2 + thumbHeight - 2, xh, 2))
        End If

        ' The border frames only the item rows, and narrows by the scrollbar column when there is
        ' one.
        If DoTopAndBottom = True Then
            If ListSize < ListObj.ListCount Then
                DrawMod.DrawRectangle(graph, 0, ItemSize, Width - 21, Height - (ItemSize * 2), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
            Else
                DrawMod.DrawRectangle(graph, 0, ItemSize, Width - 1, Height - (ItemSize * 2), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
            End If
        Else
            If ListSize < ListObj.ListCount Then
                DrawMod.DrawRectangle(graph, 0, 0, Width - 21, Height - 1, TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
            Else
                DrawMod.DrawRectangle(graph, 0, 0, Width - 1, Height - 1, TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
            End If
        End If

        If Not IsNothing(graph) Then
            graph.Dispose()
            graph = Nothing
        End If

        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Returns the selected item's ListData value, not its index.
    ''' </summary>
    Public Overrides Function GetSelect() As Integer
        Return ListObj.ListData(ListSelect)
    End Function
    'b is unused
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim ypos2 As Integer
        ypos2 = y
        ' Converts the pixel y to a row number, using the same row layout as Paint.
        y = Int(y / ItemSize)
        Scroller = True
        Dim yoffset As Integer
        yoffset = 0
        Dim rowoffset As Integer
        rowoffset = 2
        Dim rowoffsety As Integer
        rowoffsety = 1
        If DoTopAndBottom <> True Then
            rowoffset = 1
            yoffset = -1
            rowoffsety = 0
        End If
        Dim z As Integer = 20
        If ListSize >= ListObj.ListCount Then
            z = 0
        End If
        ' Item rows are 1 to ListSize+1 with header rows and 0 to ListSize without. Columns up to
        ' Width - z are the item area; the rest is the scrollbar column.
        If y > yoffset And y < ListSize + rowoffset Then
            If x <= Width - z Then
                ' Turns the row into an item index. Example with header rows: row 3 and TopItem 6
                ' give item 8.
                y -= rowoffsety
                y += TopItem
                clickscroll = 0
                If y > ListObj.ListCount Then
                    Return -1
                Else
                    ListSelect = y
                    Return ListObj.ListData(ListSelect)
                End If
            Else
                ' A press in the scrollbar column starts a drag and moves the view at once. The
                ' row under the pointer becomes the centre of the visible window.
                clickscroll = 1
                Dim trackHeight As Integer = (ListSize + 1) * ItemSize
                Dim d As Single
                Dim ypos1 As Integer
                If DoTopAndBottom = True Then
                    ypos2 -= ItemSize
                End If
                If ypos2 < 1 Then
                    ypos2 = 1
                End If
                ' Example: ListSize 8 and ListCount 32 give trackHeight 144. A press at y 88 with
                ' a header row gives ypos2 72 and d 0.5. That makes ypos1 16 - 4 = 12, and TopItem
                ' becomes 12.
                d = ypos2 / trackHeight
                ypos1 = d * ListObj.ListCount
                ypos1 = ypos1 - (ListSize / 2)
                If 0 > ypos1 Then
                    ypos1 = 0
                End If
                TopItem = ypos1
                If TopItem > ListObj.ListCount - ListSize Then
                    TopItem = ListObj.ListCount - ListSize
                End If
                If 0 > TopItem Then
                    TopItem = 0
                End If
                Return -1
            End If
        Else
            ' Clicks on the arrow rows step TopItem by one item and are clamped like Refresh.
            ' Other rows outside the item area do nothing.
            If y = 0 And DoTopAndBottom = True Then
                TopItem -= 1
                clickscroll = 0
                If 0 > TopItem Then
                    TopItem = 0
                End If
            ElseIf y = ListSize + 2 And DoTopAndBottom = True Then
                TopItem += 1
                clickscroll = 0
                If TopItem > ListObj.ListCount - ListSize Then
                    TopItem = ListObj.ListCount - ListSize
                End If
                If 0 > TopItem Then
                    TopItem = 0
                End If
            End If
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Reports 1 if a click or drag was in progress and clears both flags; otherwise -1. Because
    ''' Click always sets Scroller, a mouse-up after a Click here reports 1 unless the flag was
    ''' cleared in between.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        If clickscroll = 1 Or Scroller = True Then
            clickscroll = 0
            Scroller = False
            Return 1
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Continues a scrollbar drag started by Click, using the same pointer-to-TopItem mapping. Only
    ''' the row range is checked, not x, so the drag keeps working if the pointer leaves the
    ''' scrollbar column. Returns True only when TopItem was recomputed.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim ypos2 As Integer
        ypos2 = y
        y = Int(y / ItemSize)
        Dim yoffset As Integer
        yoffset = 0
        Dim rowoffset As Integer
        rowoffset = 2
        Dim rowoffsety As Integer
        rowoffsety = 1
        If DoTopAndBottom <> True Then
            rowoffset = 1
            yoffset = -1
            rowoffsety = 0
        End If
        Dim z As Integer = 20
        If ListSize >= ListObj.ListCount Then
            z = 0
        End If
        If y > yoffset And y < ListSize + rowoffset And clickscroll = 1 Then
            Dim trackHeight As Integer = (ListSize + 1) * ItemSize
            Dim d As Single
            Dim ypos1 As Integer
            If DoTopAndBottom = True Then
                ypos2 -= ItemSize
            End If
            If ypos2 < 1 Then
                ypos2 = 1
            End If
            d = ypos2 / trackHeight
            ypos1 = d * ListObj.ListCount
            ypos1 = ypos1 - (ListSize / 2)
            If 0 > ypos1 Then
                ypos1 = 0
            End If
            TopItem = ypos1
            If TopItem > ListObj.ListCount - ListSize Then
                TopItem = ListObj.ListCount - ListSize
            End If
            If 0 > TopItem Then
                TopItem = 0
            End If
            Return True

        End If
        Return False
    End Function
End Class
