' Builds action card images from game data, either as a 300x450 full card or as a 40x60 thumbnail.
' DrawActionCard picks a background from the card's ColorScheme and adds the event or NATO
' picture. For full cards it also adds the title, the PP cost and the body text, after replacing
' the text's inline tags with live values from game data, regimes, units and hexes. The
' constructor must run first, because it stores the GameClass that every lookup goes through. It
' also prepares scratch bitmaps, their Graphics objects and four Arial fonts kept as fields.
Partial Public Class CustomBitmapClass
    ''' <summary>
    ''' Source of all card data, card background images and Pridania fonts; it is set once by the
    ''' constructor.
    ''' </summary>
    Private game As GameClass
    ''' <summary>
    ''' Drawing surfaces bound to tmpbmp2 and tmpbmp3 in the constructor; tmpbmp2b gets no Graphics
    ''' of its own there.
    ''' </summary>
    Dim g2 As System.Drawing.Graphics
    Dim g3 As System.Drawing.Graphics
    Dim tmpbmp2 As Bitmap
    Dim tmpbmp2b As Bitmap
    Dim tmpbmp3 As Bitmap
    ''' <summary>
    ''' These fonts are sized in pixels, so their height does not change with the bitmap resolution
    ''' set from DPIx and DPIy.
    ''' </summary>
    Public stdFont1 As System.Drawing.Font
    Public stdFont2 As System.Drawing.Font
    Public Stdfont3 As System.Drawing.Font
    Public Stdfont4 As System.Drawing.Font

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        ' Each scratch bitmap uses premultiplied 32-bit ARGB, gets the shared DPIx/DPIy resolution
        ' and has pure magenta (255,0,255) marked as transparent.
        tmpbmp2 = New Bitmap(38, 38, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2.SetResolution(DPIx, DPIy)
        tmpbmp2.MakeTransparent(System.Drawing.Color.FromArgb(255, 255, 0, 255))
        tmpbmp2b = New Bitmap(76, 76, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2b.SetResolution(DPIx, DPIy)
        tmpbmp2b.MakeTransparent(System.Drawing.Color.FromArgb(255, 255, 0, 255))
        g2 = System.Drawing.Graphics.FromImage(tmpbmp2)
        tmpbmp3 = New Bitmap(64, 48, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp3.SetResolution(DPIx, DPIy)
        tmpbmp3.MakeTransparent(System.Drawing.Color.FromArgb(255, 255, 0, 255))
        g3 = System.Drawing.Graphics.FromImage(tmpbmp3)

        stdFont1 = New Font("Arial", 11, System.Drawing.FontStyle.Bold, GraphicsUnit.Pixel)
        stdFont2 = New Font("Arial", 9, System.Drawing.FontStyle.Regular, GraphicsUnit.Pixel)
        Stdfont3 = New Font("Arial", 16, System.Drawing.FontStyle.Bold, GraphicsUnit.Pixel)
        Stdfont4 = New Font("Arial", 14, System.Drawing.FontStyle.Bold, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Returns a new bitmap owned by the caller. nr indexes game.Data.ActionCardObj and is read
    ''' without a range check. roundnr is not read here. With small set, only the background and
    ''' picture are drawn, with no title, cost or text.
    ''' </summary>
    Public Function DrawActionCard(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal small As Boolean = False) As Bitmap
        Dim Bmp As Bitmap
        Dim g As System.Drawing.Graphics
        Dim i As Integer
        Dim max As Integer
        Dim pos1 As Integer
        Dim pos2 As Integer
        Dim length As Integer
        Dim ttext As String
        Dim ttext2 As String
        Dim tstring As String
        Dim startx As Integer
        Dim starty As Integer
        Dim width As Integer
        Dim height As Integer
        Dim bordercol1 As Color
        Dim bordercol2 As Color
        Dim backcol As Color
        Dim fontcol As Color
        Dim shadecol As Color
        Dim shade As Boolean
        Dim tcolor As Color
        Dim tcolor2 As Color
        Dim text1 As String
        Dim text2 As String
        Dim tfont As Font
        Dim done As Boolean
        Dim ttext3 As String
        Dim tagText As String
        Dim startpos As Integer
        Dim length2 As Integer
        Dim tz As String
        Dim txtgraphic As Bitmap

        ' Full cards are 300x450 and thumbnails are 40x60, which is the same 2:3 ratio scaled to
        ' about 13 percent.
        If small = False Then
            Bmp = New Bitmap(300, 450, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        Else
            Bmp = New Bitmap(40, 60, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        End If
        Bmp.SetResolution(DPIx, DPIy)
        g = System.Drawing.Graphics.FromImage(Bmp)
        ' The background follows ColorScheme: zero or negative gives CARD1, 1 to 3 give CARD2 to
        ' CARD4, and 4 or any higher value gives CARD5. Full cards draw it unscaled, while
        ' thumbnails shrink it to 40x60.
        If small = False Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawSimple(g, game.CARD1, 0, 0)
            Else
                If game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                    DrawSimple(g, game.CARD2, 0, 0)
                Else
                    If game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                        DrawSimple(g, game.CARD3, 0, 0)
                    Else
                        If game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                            DrawSimple(g, game.CARD4, 0, 0)
                        Else
                            If game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                                DrawSimple(g, game.CARD5, 0, 0)
                            Else
                                DrawSimple(g, game.CARD5, 0, 0)
                            End If
                        End If
                    End If
                End If
            End If
        Else
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawScaled(g, game.CARD1, 0, 0, 40, 60, False)
            Else
                If game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                    DrawScaled(g, game.CARD2, 0, 0, 40, 60, False)
                Else
                    If game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                        DrawScaled(g, game.CARD3, 0, 0, 40, 60, False)
                    Else
                        If game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                            DrawScaled(g, game.CARD4, 0, 0, 40, 60, False)
                        Else
                            If game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                                DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
                            Else
                                DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
                            End If
                        End If
                    End If
                End If
            End If
        End If
        'Pic
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            ' A card with an EventPicNr of -1 or less gets no picture. Full cards scale the event
            ' picture into 260x194 at (17,66) and then lay ACTIONFRAME over it at the same origin,
            ' so the frame has to be drawn second to stay on top.
            If small = False Then
                txtgraphic = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawScaled(g, txtgraphic, 17, 66, 260, 194, False)
                txtgraphic = BitmapStore.GetBitmap(game.ACTIONFRAME, 0)
                DrawSimple(g, txtgraphic, 17, 66)
            Else
                ' Thumbnails prefer the NATO symbol when Nato is above -1 and fall back to the
                ' event picture; either one is squeezed into 34x22 at (3,11).
                If game.Data.ActionCardObj(nr).Nato > -1 Then
                    txtgraphic = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
                    DrawScaled(g, txtgraphic, 3, 11, 34, 22, False)
                Else
                    txtgraphic = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                    DrawScaled(g, txtgraphic, 3, 11, 34, 22, False)
                End If
                ' Four short marks at x=4 follow, at y 4, 37, 41 and 45. The first is drawn with
                ' all four colour arguments at 255 and the other three with 0,0,0,255.
                DrawRectangle(g, 4, 4, 12, 1, 255, 255, 255, 255, 1)
                DrawRectangle(g, 4, 37, 29, 1, 0, 0, 0, 255, 1)
                DrawRectangle(g, 4, 41, 27, 1, 0, 0, 0, 255, 1)
                DrawRectangle(g, 4, 45, 14, 1, 0, 0, 0, 255, 1)
            End If
        End If
        ' Tries fonts from largest to smallest until the title is under 200 pixels wide.
        ' PridaniaFont3 is used unmeasured, so a very long title can still exceed that width.
        If small = False Then
            Dim titleSize As New SizeF
            titleSize = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.PridaniaFont1)
            If titleSize.Width < 200 Then
                DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont1, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
            Else
                titleSize = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.PridaniaFont2)
                If titleSize.Width < 200 Then
                    DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont2, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
                Else
                    DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont3, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
                End If
            End If
            ' Str puts a leading space before non-negative numbers, which Trim removes, and a cost
            ' of -1 is shown as N/A instead. The cost sits at x=223 on the same y=30 as the title.
            tstring = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then tstring = "N/A"
            DrawTextPridania2(g, tstring, game.PridaniaFont1, 223, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
            ttext = game.Data.ActionCardObj(nr).Text
            ttext3 = ttext
            ' This first pass replaces numeric tags. Each round replaces at most one tag of each
            ' kind, and the loop repeats until a round changes nothing, so repeated tags are
            ' handled one at a time. For example, [gamevar]3[/gamevar] with GameSlot(3)=12 becomes
            ' 12, and [regimevar]2,5[/regimevar] becomes RegimeObj(2).RegimeSlot(5). Val turns
            ' non-numeric tag text into 0, so index 0 is read in that case.
            Dim cont As Integer = 1
            While cont = 1
                cont = 0
                pos1 = InStr(ttext3, "[gamevar]")
                If pos1 > 0 Then
                    pos2 = InStr(ttext3, "[/gamevar]")
                    ' Only the first open tag and the first close tag are compared. If that close
                    ' tag comes before the open tag, this kind of tag is not replaced and stays in
                    ' the text.
                    If pos2 > pos1 And pos2 > 0 Then
                        tagText = Mid(ttext3, pos1 + Len("[gamevar]"), pos2 - (pos1 + Len("[gamevar]")))
                        startpos = Val(tagText)
                        tstring = Trim(Str(game.Data.GameSlot(startpos)))
                        ttext = Left(ttext3, pos1 - 1) & tstring & Mid(ttext3, pos2 + Len("[/gamevar]"))
                        ttext3 = ttext
                        cont = 1
                    End If
                End If
                pos1 = InStr(ttext3, "[tempvar]")
                If pos1 > 0 Then
                    pos2 = InStr(ttext3, "[/tempvar]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tagText = Mid(ttext3, pos1 + Len("[tempvar]"), pos2 - (pos1 + Len("[tempvar]")))
                        startpos = Val(tagText)
                        tstring = Trim(Str(game.Data.TempVar(startpos)))
                        ttext = Left(ttext3, pos1 - 1) & tstring & Mid(ttext3, pos2 + Len("[/tempvar]"))
                        ttext3 = ttext
                        cont = 1
                    End If
                End If
                pos1 = InStr(ttext3, "[regimevar]")
                If pos1 > 0 Then
                    pos2 = InStr(ttext3, "[/regimevar]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tagText = Mid(ttext3, pos1 + Len("[regimevar]"), pos2 - (pos1 + Len("[regimevar]")))
                        ' A regimevar tag without a comma is not replaced and stays in the text as
                        ' written.
                        i = InStr(tagText, ",")
                        If i > 0 Then
                            tstring = Left(tagText, i - 1)
                            startpos = Val(tstring)
                            tstring = Mid(tagText, i + 1)
                            length2 = Val(tstring)
                            tstring = Trim(Str(game.Data.RegimeObj(startpos).RegimeSlot(length2)))
                            ttext = Left(ttext3, pos1 - 1) & tstring & Mid(ttext3, pos2 + Len("[/regimevar]"))
                            ttext3 = ttext
                            cont = 1
                        End If
                    End If
                End If
            End While
            ' Names are replaced only after the numeric loop has finished, so a numeric tag can
            ' supply an index. For example, [regimename][gamevar]1[/gamevar][/regimename] with
            ' GameSlot(1)=4 first becomes [regimename]4[/regimename] and then the name of regime
            ' 4. Because this loop also repeats until nothing changes, a name that itself contains
            ' a name tag is expanded as well.
            cont = 1
            While cont = 1
                cont = 0
                pos1 = InStr(ttext3, "[regimename]")
                If pos1 > 0 Then
                    pos2 = InStr(ttext3, "[/regimename]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tagText = Mid(ttext3, pos1 + Len("[regimename]"), pos2 - (pos1 + Len("[regimename]")))
                        startpos = Val(tagText)
                        ' The name is inserted exactly as stored, with no Trim, unlike the numeric
                        ' values above.
                        tstring = game.Data.RegimeObj(startpos).Name
                        ttext = Left(ttext3, pos1 - 1) & tstring & Mid(ttext3, pos2 + Len("[/regimename]"))
                        ttext3 = ttext
                        cont = 1
                    End If
                End If
                pos1 = InStr(ttext3, "[unitname]")
                If pos1 > 0 Then
                    pos2 = InStr(ttext3, "[/unitname]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tagText = Mid(ttext3, pos1 + Len("[unitname]"), pos2 - (pos1 + Len("[unitname]")))
                        startpos = Val(tagText)
                        tstring = game.Data.UnitObj(startpos).Name
                        ttext = Left(ttext3, pos1 - 1) & tstring & Mid(ttext3, pos2 + Len("[/unitname]"))
                        ttext3 = ttext
                        cont = 1
                    End If
                End If
                pos1 = InStr(ttext3, "[hexname]")
                If pos1 > 0 Then
                    pos2 = InStr(ttext3, "[/hexname]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tagText = Mid(ttext3, pos1 + Len("[hexname]"), pos2 - (pos1 + Len("[hexname]")))
                        ' Hex tags take two numbers separated by a comma, which become the first
                        ' two arguments of GetHexName with 0 as the third. Without a comma the tag
                        ' is left as it is.
                        i = InStr(tagText, ",")
                        If i > 0 Then
                            tstring = Left(tagText, i - 1)
                            startpos = Val(tstring)
                            tstring = Mid(tagText, i + 1)
                            length2 = Val(tstring)
                            tstring = game.HandyFunctionsObj.GetHexName(startpos, length2, 0)
                            ttext = Left(ttext3, pos1 - 1) & tstring & Mid(ttext3, pos2 + Len("[/hexname]"))
                            ttext3 = ttext
                            cont = 1
                        End If
                    End If
                End If
            End While
            ' ttext3 holds the fully substituted text, and copying it back makes the length checks
            ' and the text area below use it.
            ttext = ttext3
            'Print text
            Dim textobj2 As TextAreaClass
            ' Text shorter than 200 characters uses PridaniaFont2 with 20, while longer text uses
            ' the smaller PridaniaFont3 with 16 so that more fits in the area at (15,275).
            If Len(ttext) < 75 Then
                textobj2 = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, ttext, Color.Black, 0, 20, Bmp, 15, 275, False, True, 0, False)
            Else
                If Len(ttext) < 125 Then
                    textobj2 = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, ttext, Color.Black, 0, 20, Bmp, 15, 275, False, True, 0, False)
                Else
                    If Len(ttext) < 200 Then
                        textobj2 = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, ttext, Color.Black, 0, 20, Bmp, 15, 275, False, True, 0, False)
                    Else
                        textobj2 = New TextAreaClass(game, 282, 10, game.PridaniaFont3, "", False, ttext, Color.Black, 0, 16, Bmp, 15, 275, False, True, 0, False)
                    End If
                End If
            End If
            ' The text area is built with the card bitmap and the (15,275) origin, and the bitmap
            ' it paints is drawn onto the card at that same spot.
            txtgraphic = textobj2.Paint()
            DrawSimple(g, txtgraphic, 15, 275)
        End If
        ' Only the Graphics is released here; the bitmap it drew on is returned and stays owned by
        ' the caller.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If
        Return Bmp
    End Function


End Class
