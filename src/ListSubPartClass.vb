' Draws a scrollable list of ListClass entries into the part's bitmap and turns mouse and shift
' input into selection and scrolling. TopItem (first visible entry), ListSelect (selected entry)
' and clickscroll (scrollbar drag in progress) are the shared state: Click, MouseMove, ShiftUp and
' ShiftDown change them, and Paint redraws everything from them on each call. With DoTopAndBottom,
' row 0 is a header and up-arrow row, rows 1 to ListSize+1 hold entries, and row ListSize+2 holds
' the down arrow; without it, all ListSize+1 rows hold entries. A click in the scrollbar column
' starts a drag that MouseMove continues until HandleMouseUp ends it.
Imports System.Math
Imports System.Runtime.InteropServices
''' <summary>
''' The list entries come from ListObj. Entry indices run from 0, and the code treats indices up to
''' and including ListObj.ListCount as drawable and selectable.
''' </summary>
Public Class ListSubPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' Number of entry rows the view scrolls by. The part's height is derived from it in the
    ''' constructor.
    ''' </summary>
    Dim ListSize As Integer
    ''' <summary>
    ''' Index into ListObj of the highlighted entry. GetSelect maps it to its ListData value.
    ''' </summary>
    Dim ListSelect As Integer
    ''' <summary>
    ''' Index of the entry shown in the first entry row. Every path that changes it clamps it to
    ''' 0..ListCount-ListSize, except the constructor's centring step, which clamps only the lower
    ''' end.
    ''' </summary>
    Public TopItem As Integer
    Dim ListObj As ListClass
    Dim OwnFont As Font
    Dim ownfont2 As Font
    ''' <summary>
    ''' Row height in pixels. Every row position is ItemSize * row, and click coordinates are
    ''' divided by it to get a row.
    ''' </summary>
    Const ItemSize As Integer = 16
    ''' <summary>
    ''' Vertical offset of text within a row.
    ''' </summary>
    Dim ItemFontOffset As Integer = 3
    ''' <summary>
    ''' Left margin of entry text. Bradatro style widens it to 10.
    ''' </summary>
    Dim LeftTextOffset As Integer = 5
    Dim Width As Integer
    Dim Height As Integer
    Dim game As GameClass
    Dim Header As String
    Dim HeaderCenter As Boolean
    ''' <summary>
    ''' When False, the selected row gets no green gradient.
    ''' </summary>
    Dim Highlight As Boolean
    ''' <summary>
    ''' When True, each row shows its name on the left and up to four values in a ValueWidth-wide
    ''' area at the right edge.
    ''' </summary>
    Dim ShowPair As Boolean
    Dim ValueWidth As Integer
    ''' <summary>
    ''' Adds the header/up-arrow row above the entries and the down-arrow row below them, which
    ''' gives the part two extra rows of height.
    ''' </summary>
    Dim DoTopAndBottom As Boolean
    ''' <summary>
    ''' A private copy of the area of a caller bitmap that lies behind this part. Paint uses it in
    ''' place of a transparent clear.
    ''' </summary>
    Dim backbitmap As Bitmap
    ''' <summary>
    ''' Set to 1 by a click in the scrollbar column. While it is 1, MouseMove drags the view. Any
    ''' other click and HandleMouseUp reset it to 0.
    ''' </summary>
    Dim clickscroll As Integer
    Dim BradatroStyle As Boolean

    ''' <summary>
    ''' Swaps in a new list and selection and keeps TopItem within the new ListCount. An empty
    ''' theader leaves the current header in place.
    ''' </summary>
    Overrides Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
        ListObj = tListObj
        ListSelect = tlistselect
        If Len(theader) > 0 Then Header = theader
        ' The upper clamp runs before the lower one. When the list is shorter than ListSize,
        ' ListCount-ListSize is negative, and the next line then sets TopItem to 0.
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If 0 > TopItem Then TopItem = 0
        ' Clear comes from the base class and is called after the state is updated.
        Clear()
    End Sub

    ''' <summary>
    ''' The base size assumes the header and arrow rows: with tlistsize 8, the height is (8+3)*16 =
    ''' 176 pixels.
    ''' </summary>
    Sub New(ByVal tListobj As ListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tBradatroStyle As Boolean = False)
        MyBase.New(twidth, (tlistsize + 3) * ItemSize)
        ' Without the extra rows the height shrinks to (8+1)*16 = 144 pixels, matching the Height
        ' set below.
        If tdotopandbottom = False Then Resize(twidth, (tlistsize + 1) * ItemSize)
        BradatroStyle = tBradatroStyle
        ' Bradatro style keeps the text offset at 3 and moves text 10 pixels in from the left.
        If BradatroStyle = True Then ItemFontOffset = 3 : LeftTextOffset = 10
        ShowPair = tShowPair
        ValueWidth = tValueWidth
        DoTopAndBottom = tdotopandbottom
        Dim g As Graphics
        ' Copies the region at (bbx, bby), sized like this part, out of the caller's bitmap.
        ' SourceCopy writes its pixels, alpha included, without blending them onto anything.
        If Not IsNothing(tbackbitmap) Then
            backbitmap = New Bitmap(ownbitmap.Width, ownbitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, ownbitmap.Width, ownbitmap.Height), New Rectangle(bbx, bby, ownbitmap.Width, ownbitmap.Height), GraphicsUnit.Pixel)
            ' Blending is switched back before the Graphics object is disposed.
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            g.Dispose()
        End If
        Width = twidth
        Height = (tlistsize + 3) * ItemSize
        If Not DoTopAndBottom Then Height = (tlistsize + 1) * ItemSize
        ListSize = tlistsize
        ListSelect = tlistselect
        ListObj = tListobj
        ' MouseOver is set here for every list part, whatever the arguments.
        MouseOver = True
        clickscroll = 0
        Highlight = tHighlight
        TopItem = tTop
        HeaderCenter = tHeaderCenter
        game = tgame
        If Len(tHeader) > 0 Then Header = tHeader
        ' A tTop of 0 means no start row was given, so the view is centred on the selection. For
        ' example, ListSelect 10 with ListSize 8 gives TopItem 10 - 4 = 6. Only negative results
        ' are clamped here, and the upper bound is applied later by Refresh, the shifts and the
        ' clicks.
        If tTop = 0 Then
            TopItem = ListSelect - Int(ListSize / 2)
            If TopItem < 0 Then TopItem = 0
        End If

        ' Bradatro style takes the game's font. Otherwise an Arial or Courier New pair is built,
        ' 12 pixels for entries and 11 pixels (ownfont2) for the header.
        If BradatroStyle = True Then
            OwnFont = game.BradatroFont5
        Else


            If Not systemfont Then
                OwnFont = New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
                ownfont2 = New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            Else
                OwnFont = New Font("Courier New", 12, FontStyle.Regular, GraphicsUnit.Pixel)
                ownfont2 = New Font("Courier New", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Redraws the whole part into OwnBitmap from the current state and returns that bitmap. The
    ''' layers are background, row highlight, text and arrows, then the scrollbar and the outline or
    ''' frame.
    ''' </summary>
    Overrides Function Paint() As Bitmap
        Dim SampleSize As New SizeF
        ' framecol2 is used only through its R, G and B values in the ShowPair row rectangles,
        ' with alpha passed separately as 255.
        Dim framecol As Color = Color.FromArgb(0, 255, 255, 255)
        Dim framecol2 As Color = Color.FromArgb(0, 255, 255, 255)


        Dim framecol3 As Color = Color.FromArgb(255, 255, 255, 255)
        Dim framecol4 As Color = Color.FromArgb(255, 255, 255, 255)
        Dim framecol5 As Color = Color.FromArgb(255, 255, 255, 255)

        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)

        ' When every entry fits, the view always starts at the first entry, whatever TopItem was
        ' left at.
        If ListSize >= ListObj.ListCount Then TopItem = 0
        ' Without a background copy, the bitmap is cleared to transparent. With one, the stored
        ' pixels are copied over unblended, so the old frame is fully replaced.
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        Dim i As Integer
        Dim ycount As Integer
        ' Width kept free for the scrollbar column. The two branches set it to 0 when the list
        ' fits, which lets rows and values extend to the right edge.
        Dim scroll As Integer = 20
        ' Bradatro branch. It draws entries with game colours and separator lines but no header
        ' text or arrow images.
        If BradatroStyle = True Then

            ' Only the variant without extra rows gets a gradient background here.
            If Not DoTopAndBottom Then
                DrawBlockGradient2(g, 0, 0, Width, Height, game.BradatroCol1, game.BradatroCol2)
            End If
            scroll = 20
            If ListSize >= ListObj.ListCount Then scroll = 0
            ' toplist converts a loop index to an entry index, skipping the header row. toplist2
            ' adds the two extra rows to the loop, so the loop runs ListSize+3 times with extra
            ' rows and ListSize+1 times without.
            Dim toplist2 As Integer = 2
            Dim toplist As Integer = 1
            If Not DoTopAndBottom Then
                toplist2 = 0
                toplist = 0
            End If


            ycount = -1
            ' ycount is the row being drawn, i - TopItem. The entry in that row is i - toplist.
            For i = TopItem To TopItem + ListSize + toplist2
                ycount += 1
                ' The down-arrow row is never highlighted. Both parity branches draw the same
                ' green gradient, ending scroll pixels short of the right edge.
                If Not (ycount = ListSize + 2 And DoTopAndBottom = True) Then
                    If (ycount + 10) Mod 2 = 0 Then
                        If ListSelect = i - toplist And ListSelect > -1 And Highlight Then DrawBlockGradient2(g, 0, ItemSize * ycount, Width - scroll, ItemSize, Color.FromArgb(175, 0, 255, 0), Color.FromArgb(50, 0, 255, 0))
                    Else
                        If ListSelect = i - toplist And ListSelect > -1 And Highlight Then DrawBlockGradient2(g, 0, ItemSize * ycount, Width - scroll, ItemSize, Color.FromArgb(175, 0, 255, 0), Color.FromArgb(50, 0, 255, 0))
                    End If
                End If
                ' Rows whose entry index falls outside 0..ListCount are left empty.
                If i - toplist <= ListObj.ListCount And i - toplist >= 0 Then
                    If Not ShowPair Then
                        ' A negative ListColor draws the name in white. Any other value draws it
                        ' in dark green.
                        If ListObj.ListColor(i - toplist) < 0 Then
                            DrawTextColouredBradatro(g, ListObj.ListName(i - toplist), game.BradatroFont5, LeftTextOffset, ItemSize * ycount + ItemFontOffset, Color.White, False)
                        Else
                            DrawTextColouredBradatro(g, ListObj.ListName(i - toplist), game.BradatroFont5, LeftTextOffset, ItemSize * ycount + ItemFontOffset, Color.FromArgb(255, 0, 150, 0), False)
                        End If
                    Else
                        DrawTextColouredBradatro(g, ListObj.ListName(i - toplist), OwnFont, LeftTextOffset, ItemSize * ycount + ItemFontOffset, Color.White, False)
                        ' The number of value columns is chosen by the highest non-empty value:
                        ' ListValue4 gives four, ListValue3 three, ListValue2 two, and otherwise
                        ' one. The columns sit at fractions of ValueWidth before Width - scroll.
                        ' For example, Width 200, scroll 20 and ValueWidth 50 place four values at
                        ' x = 133, 146, 158 and 170.
                        If ListObj.ListValue4(i - toplist) <> "" Then
                            DrawTextColouredBradatro(g, ListObj.ListValue(i - toplist), OwnFont, Width - scroll - (ValueWidth - 3), ItemSize * ycount + ItemFontOffset, Color.White, False)
                            DrawTextColouredBradatro(g, ListObj.ListValue2(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.75 - 3)), ItemSize * ycount + ItemFontOffset, Color.White, False)
                            DrawTextColouredBradatro(g, ListObj.ListValue3(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.5 - 3)), ItemSize * ycount + ItemFontOffset, Color.White, False)
                            DrawTextColouredBradatro(g, ListObj.ListValue4(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.25 - 3)), ItemSize * ycount + ItemFontOffset, Color.White, False)
                        ElseIf ListObj.ListValue3(i - toplist) <> "" Then
                            DrawTextColouredBradatro(g, ListObj.ListValue(i - toplist), OwnFont, Width - scroll - (ValueWidth - 3), ItemSize * ycount + ItemFontOffset, Color.White, False)
                            DrawTextColouredBradatro(g, ListObj.ListValue2(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.66 - 3)), ItemSize * ycount + ItemFontOffset, Color.White, False)
                            DrawTextColouredBradatro(g, ListObj.ListValue3(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.33 - 3)), ItemSize * ycount + ItemFontOffset, Color.White, False)
                        ElseIf ListObj.ListValue2(i - toplist) <> "" Then
                            DrawTextColouredBradatro(g, ListObj.ListValue(i - toplist), OwnFont, Width - scroll - (ValueWidth - 3), ItemSize * ycount + ItemFontOffset, Color.White, False)
                            DrawTextColouredBradatro(g, ListObj.ListValue2(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth / 2 - 3)), ItemSize * ycount + ItemFontOffset, Color.White, False)
                        Else
                            DrawTextColouredBradatro(g, ListObj.ListValue(i - toplist), OwnFont, Width - scroll - (ValueWidth - 3), ItemSize * ycount + ItemFontOffset, Color.White, False)
                        End If
                        ' Separator line at the top of each row after the first drawn row, in the
                        ' game's second Bradatro colour.
                        If i - toplist <= ListObj.ListCount And i > TopItem Then
                            drawLine(g, 0, ItemSize * ycount, Width, ItemSize * ycount, game.BradatroCol2.R, game.BradatroCol2.G, game.BradatroCol2.B, game.BradatroCol2.A, 1)
                        Else
                            Continue For
                        End If
                    End If
                Else
                    Continue For
                End If
            Next
        Else

            ' The dark translucent backing covers only the entry rows. With extra rows it starts
            ' one row down and is 32 pixels (two ItemSize rows) shorter than the part.
            If DoTopAndBottom Then
                DrawBlock(g, 0, ItemSize, Width, Height - 32, 0, 0, 0, 166)
            Else
                DrawBlock(g, 0, 0, Width, Height, 0, 0, 0, 166)
            End If


            scroll = 20
            If ListSize >= ListObj.ListCount Then scroll = 0
            Dim toplist2 As Integer = 2
            Dim toplist As Integer = 1
            If Not DoTopAndBottom Then
                toplist2 = 0
                toplist = 0
            End If


            ycount = -1
            For i = TopItem To TopItem + ListSize + toplist2
                ycount += 1
                ' Same highlight rule as the Bradatro branch: the selected entry's row, except the
                ' down-arrow row.
                If Not (ycount = ListSize + 2 And DoTopAndBottom = True) Then
                    If (ycount + 10) Mod 2 = 0 Then
                        If ListSelect = i - toplist And ListSelect > -1 And Highlight Then DrawBlockGradient2(g, 0, ItemSize * ycount, Width - scroll, ItemSize, Color.FromArgb(175, 0, 255, 0), Color.FromArgb(50, 0, 255, 0))
                    Else
                        If ListSelect = i - toplist And ListSelect > -1 And Highlight Then DrawBlockGradient2(g, 0, ItemSize * ycount, Width - scroll, ItemSize, Color.FromArgb(175, 0, 255, 0), Color.FromArgb(50, 0, 255, 0))
                    End If
                End If
                ' Header row: the header is centred using its measured width, or left-aligned. At
                ' the right, an up arrow shows when the list is scrolled down, and a plain block
                ' shows when it is at the top. Neither is drawn when everything fits.
                If ycount = 0 And DoTopAndBottom Then
                    If Len(Header) > 0 Then
                        SampleSize = g.MeasureString(Header, ownfont2)
                        If HeaderCenter Then
                            DrawText(g, Header, ownfont2, Width / 2 - SampleSize.Width / 2, ItemSize * ycount + ItemFontOffset - 1)
                        Else
                            DrawText(g, Header, ownfont2, LeftTextOffset, ItemSize * ycount + ItemFontOffset - 1)
                        End If
                    End If
                    If TopItem > 0 Then
                        If scroll > 0 Then
                            DrawSimple(g, GetBitmap(game.LISTUP, 0), Width - 20, 3)
                        End If
                    Else
                        If scroll > 0 Then
                            DrawSimple(g, GetBitmap(game.LISTBLOCK, 0), Width - 20, 3)
                        End If
                    End If
                ElseIf ycount = ListSize + 2 And DoTopAndBottom = True Then
                    If TopItem + ListSize >= ListObj.ListCount Then
                        If scroll > 0 Then
                            DrawSimple(g, GetBitmap(game.LISTBLOCK, 0), Width - 20, ItemSize * ycount + 3)
                        End If
                    Else
                        If scroll > 0 Then
                            DrawSimple(g, GetBitmap(game.LISTDOWN, 0), Width - 20, ItemSize * ycount + 3)
                        End If
                    End If
                Else
                    ' Entry indices here cannot be negative. With extra rows, row 0 never reaches
                    ' this branch, so i - toplist >= TopItem >= 0.
                    If i - toplist <= ListObj.ListCount Then
                        If Not ShowPair Then
                            If ListObj.ListColor(i - toplist) < 0 Then
                                DrawText(g, ListObj.ListName(i - toplist), OwnFont, LeftTextOffset, ItemSize * ycount + ItemFontOffset)
                            Else
                                DrawTextColoured(g, ListObj.ListName(i - toplist), OwnFont, LeftTextOffset, ItemSize * ycount + ItemFontOffset, Color.FromArgb(255, 0, 150, 0))
                            End If
                        Else
                            ' White outline around each ShowPair row. It is narrowed by 21 pixels
                            ' when the scrollbar is shown, so it does not overlap it.
                            If ListSize < ListObj.ListCount Then
                                DrawRectangle(g, 0, ItemSize * ycount, Width - 21, ItemSize, framecol2.R, framecol2.G, framecol2.B, 255, 1)
                            Else
                                DrawRectangle(g, 0, ItemSize * ycount, Width - 1, ItemSize, framecol2.R, framecol2.G, framecol2.B, 255, 1)
                            End If

                            DrawText(g, ListObj.ListName(i - toplist), OwnFont, LeftTextOffset, ItemSize * ycount + ItemFontOffset)
                            If ListObj.ListValue4(i - toplist) <> "" Then
                                DrawText(g, ListObj.ListValue(i - toplist), OwnFont, Width - scroll - (ValueWidth - 3), ItemSize * ycount + ItemFontOffset)
                                DrawText(g, ListObj.ListValue2(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.75 - 3)), ItemSize * ycount + ItemFontOffset)
                                DrawText(g, ListObj.ListValue3(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.5 - 3)), ItemSize * ycount + ItemFontOffset)
                                DrawText(g, ListObj.ListValue4(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.25 - 3)), ItemSize * ycount + ItemFontOffset)
                            ElseIf ListObj.ListValue3(i - toplist) <> "" Then
                                DrawText(g, ListObj.ListValue(i - toplist), OwnFont, Width - scroll - (ValueWidth - 3), ItemSize * ycount + ItemFontOffset)
                                DrawText(g, ListObj.ListValue2(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.66 - 3)), ItemSize * ycount + ItemFontOffset)
                                DrawText(g, ListObj.ListValue3(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth * 0.33 - 3)), ItemSize * ycount + ItemFontOffset)
                            ElseIf ListObj.ListValue2(i - toplist) <> "" Then
                                DrawText(g, ListObj.ListValue(i - toplist), OwnFont, Width - scroll - (ValueWidth - 3), ItemSize * ycount + ItemFontOffset)
                                DrawText(g, ListObj.ListValue2(i - toplist), OwnFont, CInt(Width - scroll - (ValueWidth / 2 - 3)), ItemSize * ycount + ItemFontOffset)
                            Else
                                DrawText(g, ListObj.ListValue(i - toplist), OwnFont, Width - scroll - (ValueWidth - 3), ItemSize * ycount + ItemFontOffset)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        'scrollbar
        Dim Btotalexs As Integer = (ListSize + 1) * ItemSize
        Dim bviewperc As Single
        ' An empty list gives a full-height thumb at the top instead of dividing by zero.
        If ListObj.ListCount > 0 Then
            bviewperc = ListSize / ListObj.ListCount
        Else
            bviewperc = 1.0F
        End If
        If bviewperc > 1 Then bviewperc = 1
        Dim bsliderhieght As Integer = Int(Btotalexs * bviewperc)
        If ListObj.ListCount > 0 Then
            bviewperc = TopItem / ListObj.ListCount
        Else
            bviewperc = 0.0F
        End If
        If bviewperc > 1 Then bviewperc = 1
        Dim bsliderloc As Integer = Int(Btotalexs * bviewperc)
        If DoTopAndBottom Then bsliderloc += ItemSize
        If Btotalexs < 5 Then Btotalexs = 5
        ' Trims the thumb so it does not run past the bottom of the track, which ends one ItemSize
        ' below the track length.
        If bsliderloc + bsliderhieght > Btotalexs + ItemSize Then bsliderhieght = Btotalexs + ItemSize - bsliderloc
        ' The scrollbar is drawn only when there are more entries than rows.
        If ListSize < ListObj.ListCount Then
            Dim bx As Integer = Width - 18
            Dim by As Integer = bsliderloc + 3
            Dim bwidth As Integer = ItemSize
            Dim bheight As Integer = bsliderhieght - 2

            If Not BradatroStyle Then
                ' Three-slice thumb: the middle of the SLIDER1 image is stretched, and 8-pixel top
                ' and bottom caps are drawn unstretched.
                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.SLIDER1, 0), New Rectangle(0, 8, 28, 12), New Rectangle(bx, by + 8, bwidth, bheight - ItemSize))
                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.SLIDER1, 0), New Rectangle(0, 0, 28, 8), New Rectangle(bx, by, bwidth, 8))
                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.SLIDER1, 0), New Rectangle(0, 28, 28, 8), New Rectangle(bx, by + bheight - 8, 28, 8))
            Else
                ' Bradatro style first stretches a LISTBACK track over the full height with
                ' 2-pixel end caps, then draws the LISTBLOCK thumb the same way over it.
                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.LISTBACK, 0), New Rectangle(0, 2, 20, 6), New Rectangle(bx, 2, 20, Height - 4))

                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.LISTBACK, 0), New Rectangle(0, 0, 20, 2), New Rectangle(bx, 0, 20, 2))

                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.LISTBACK, 0), New Rectangle(0, 8, 20, 2), New Rectangle(bx, Height - 2, 20, 2))


                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.LISTBLOCK, 0), New Rectangle(0, 2, 20, 6), New Rectangle(bx, by + 2, bwidth, bheight - 2))

                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.LISTBLOCK, 0), New Rectangle(0, 0, 20, 2), New Rectangle(bx, by, bwidth, 2))

                DrawSimplePart2(g, GetBitmap(DrawMod.TGame.LISTBLOCK, 0), New Rectangle(0, 8, 20, 2), New Rectangle(bx, by + bheight - 2, bwidth, 2))

            End If

        End If

        ' White outline around the entry area, narrowed by 21 pixels when the scrollbar is
        ' present. Bradatro style draws the frame via DrawFrame instead.
        If Not BradatroStyle Then
            If DoTopAndBottom Then
                If ListSize < ListObj.ListCount Then
                    DrawRectangle(g, 0, ItemSize, Width - 21, Height - 32, 255, 255, 255, 255, 1)
                Else
                    DrawRectangle(g, 0, ItemSize, Width - 1, Height - 32, 255, 255, 255, 255, 1)
                End If
            Else
                If ListSize < ListObj.ListCount Then
                    DrawRectangle(g, 0, 0, Width - 21, Height - 1, 255, 255, 255, 255, 1)
                Else
                    DrawRectangle(g, 0, 0, Width - 1, Height - 1, 255, 255, 255, 255, 1)
                End If
            End If
        End If
        If BradatroStyle Then DrawFrame(OwnBitmap, backbitmap, g, 0, 0, Width, Height, -1, -1)
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Moves the view and the selection down one entry together. The view stays within
    ''' 0..ListCount-ListSize and the selection within 0..ListCount. When the list fits in the view,
    ''' TopItem ends at 0.
    ''' </summary>
    Overrides Sub ShiftDown()
        TopItem += 1
        ListSelect += 1
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If ListSelect > ListObj.ListCount Then ListSelect = ListObj.ListCount
        If 0 > TopItem Then TopItem = 0
        If 0 > ListSelect Then ListSelect = 0
    End Sub

    ''' <summary>
    ''' Mirror of ShiftDown. The same clamps apply, in the same order.
    ''' </summary>
    Overrides Sub ShiftUp()
        TopItem -= 1
        ListSelect -= 1
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If ListSelect > ListObj.ListCount Then ListSelect = ListObj.ListCount
        If 0 > TopItem Then TopItem = 0
        If 0 > ListSelect Then ListSelect = 0
    End Sub

    ''' <summary>
    ''' Returns the ListData value stored for the selected entry, not its index.
    ''' </summary>
    Overrides Function GetSelect() As Integer
        Return ListObj.ListData(ListSelect)
    End Function

    ''' <summary>
    ''' Maps a click to a row (y \ ItemSize). On an entry row, it selects that entry and returns its
    ''' ListData value. In the scrollbar column, it jumps the view and starts a drag. On the arrow
    ''' rows, it scrolls by one. Every case except a selection returns -1.
    ''' </summary>
    Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim btempy As Integer
        Dim tempunity As Single
        Dim btotaleys As Integer
        Dim bclick As Integer
        btempy = y
        y = Int(y / ItemSize)
        ' Scroller is set on every click, so the next HandleMouseUp reports 1 whichever branch
        ' ran.
        Scroller = True
        Dim itoplistclick As Integer = 0
        Dim toplist2 As Integer = 2
        Dim toplist As Integer = 1
        ' Without extra rows, entry rows start at row 0 and end at row ListSize. Otherwise they
        ' run from row 1 to row ListSize+1.
        If Not DoTopAndBottom Then
            toplist2 = 1
            itoplistclick = -1
            toplist = 0
        End If

        Dim scroll As Integer = 20
        If ListSize >= ListObj.ListCount Then scroll = 0
        If y > itoplistclick And y < ListSize + toplist2 Then
            ' Selection: the row becomes an entry index. For example, with extra rows and TopItem
            ' 5, a click at y = 40 gives row 2 and entry 2 - 1 + 5 = 6. A row past ListCount
            ' leaves the selection unchanged and returns -1.
            If x <= Width - scroll Then ' select
                y -= toplist
                y += TopItem
                clickscroll = 0
                If y > ListObj.ListCount Then
                    Return -1
                Else
                    ListSelect = y
                    Return ListObj.ListData(ListSelect)
                End If
            Else 'allow scrolling
                clickscroll = 1
                btotaleys = (ListSize + 1) * ItemSize
                If DoTopAndBottom Then btempy -= ItemSize
                ' Clamping to at least 1 keeps the fraction positive for clicks at or above the
                ' track top.
                If btempy < 1 Then btempy = 1
                tempunity = btempy / btotaleys
                bclick = tempunity * ListObj.ListCount
                bclick -= ListSize / 2
                If 0 > bclick Then bclick = 0
                TopItem = bclick
                If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
                If 0 > TopItem Then TopItem = 0
                Return -1
            End If
        ElseIf y = 0 And DoTopAndBottom Then
            TopItem -= 1
            clickscroll = 0
            If 0 > TopItem Then TopItem = 0
            Return -1
        ElseIf y = ListSize + 2 And DoTopAndBottom Then
            TopItem += 1
            clickscroll = 0
            If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
            If 0 > TopItem Then TopItem = 0
            Return -1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Ends a scrollbar drag or click tracking. Returns 1 if either was active and -1 otherwise.
    ''' </summary>
    Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        If clickscroll = 1 Or Scroller Then
            clickscroll = 0
            Scroller = False
            Return 1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Continues a scrollbar drag: while clickscroll is 1 and the pointer is over an entry row,
    ''' TopItem is recomputed with the same proportional formula as a scrollbar click. The pointer's
    ''' x is not checked. Returns True when the view was repositioned.
    ''' </summary>
    Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim btempy As Integer
        Dim tempunity As Single
        Dim btotaleys As Integer

        Dim bclick As Integer
        btempy = y
        y = Int(y / ItemSize)
        Dim itoplistclick As Integer = 0
        Dim toplist2 As Integer = 2
        Dim toplist As Integer = 1
        If Not DoTopAndBottom Then
            toplist2 = 1
            itoplistclick = -1
            toplist = 0
        End If


        Dim bscroll As Integer = 20
        If ListSize >= ListObj.ListCount Then bscroll = 0
        ' Rows outside the entry area, such as the arrow rows, do not move the view, although the
        ' drag stays active.
        If y > itoplistclick And y < ListSize + toplist2 And clickscroll = 1 Then
            btotaleys = (ListSize + 1) * ItemSize
            If DoTopAndBottom Then btempy -= ItemSize
            If btempy < 1 Then btempy = 1
            tempunity = btempy / btotaleys
            bclick = tempunity * ListObj.ListCount
            bclick -= ListSize / 2
            If 0 > bclick Then bclick = 0
            TopItem = bclick
            If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
            If 0 > TopItem Then TopItem = 0
            Return True
        Else
            Return False
        End If
    End Function

End Class
