' Renders one action card from game.Data.ActionCardObj(nr) into a new bitmap at one of three
' sizes. It picks a background by ColorScheme and size, draws the event or NATO picture, and
' expands the tags in the card text in two passes: number tags first, then name tags. It then
' draws the title, the cost and the wrapped body at the large and medium sizes, or only overlay
' blocks, a percent label and shading at the small size. The Graphics object is disposed before
' returning, and the caller owns the returned bitmap.
Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass


    ''' <summary>
    ''' Size 1 gives a 190x266 card, size 2 gives 105x147, and any other value gives the 33x46
    ''' bitmap; only sizes 1, 2 and 3 get text or overlays after the background and picture. Shaded
    ''' adds a dark gradient at sizes 2 and 3, and Percent is only drawn at size 3; roundnr is not
    ''' read here.
    ''' </summary>
    Public Function DrawActionCardBradatro(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1 _
        , Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap

        Dim pic As Bitmap
        If size = 1 Then
            ' Premultiplied ARGB keeps the transparent areas of the background and overlay bitmaps
            ' composited correctly.
            pic = New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            pic = New Bitmap(105, 147, Imaging.PixelFormat.Format32bppPArgb)
        Else
            pic = New Bitmap(33, 46, Imaging.PixelFormat.Format32bppPArgb)
        End If
        pic.SetResolution(DPIx, DPIy)
        Dim g As Graphics = Graphics.FromImage(pic)

        Dim titleColor As Color
        ' Every branch assigns white, so the title text at sizes 1 and 2 and the title block at
        ' size 3 are all white, whatever the scheme.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then 'blue
            titleColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            titleColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            titleColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            titleColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            titleColor = Color.White
        Else
            titleColor = Color.White
        End If

        If size = 1 Then

            ' Schemes 0 or below through 4 each select their own background; any value above 4
            ' reuses the scheme 4 bitmap. The A, B and C variants match the three bitmap sizes.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then 'blue
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD1A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD2A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD3A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD4A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
            End If

        ElseIf size = 2 Then

            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then 'blue
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD1B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD2B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD3B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD4B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
            End If

        Else

            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then 'blue
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD1C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD2C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD3C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD4C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5C, 0), 0, 0)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5C, 0), 0, 0)
            End If

        End If

        '*********************************************************************
        ' Draw headline
        '*********************************************************************

        ' 1) Draw the event pic
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then

            If size = 1 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 4, 21, 92, 41, False)
            Else
                ' The small card shows the NATO picture instead of the event picture when Nato is
                ' set, but only inside the EventPicNr check, so a card with no event picture gets
                ' no picture at any size.
                If game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 1, 6, 29, 14, False)
                Else
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 1, 6, 29, 14, False)
                End If
            End If

        End If

        '----------------------------------------------------------------------------
        'parse the text from variables
        '----------------------------------------------------------------------------

        Dim txt As String = game.Data.ActionCardObj(nr).Text

        ' CHANGED is the loop flag: a pass that replaces any tag sets it to 1, so the loop runs
        ' again until a pass finds nothing left to expand.
        Dim CHANGED As Integer = 1
        ' Changes holds the 1-based position of the closing tag, and StartPos holds that of the
        ' opening tag.
        Dim Changes As Integer = 0
        Dim Changes2 As Integer = 0
        Dim StartPos As Integer
        Dim NewString As String
        Dim VarText As String
        Dim VarDetails As String
        Dim a As String
        Dim b As String
        Dim CommaPos As Integer
        Dim Num1 As Integer
        Dim Num2 As Integer

        ' Each pass replaces only the first occurrence of each tag kind, so repeated tags are
        ' handled over successive passes. Number tags are resolved here before the name loop
        ' below, so a name tag may hold a number tag, as in
        ' [regimename][gamevar]3[/gamevar][/regimename].
        Do While CHANGED = 1

            CHANGED = 0

            '***************************************************
            ' [gamevar]7[/gamevar] for example
            StartPos = InStr(txt, "[gamevar]")
            If StartPos > 0 Then
                Changes = InStr(txt, "[/gamevar]")
                ' Example: "Gold: [gamevar]7[/gamevar]!" gives StartPos 7. The content starts at
                ' 7+9=16 and the closing tag is at 17, so VarDetails is Mid(txt,16,1)="7", and the
                ' result is "Gold: " + slot 7 + Mid(txt,27)="!". If the closing tag comes before
                ' the opening one, nothing is replaced.
                If Changes > StartPos And Changes > 0 Then
                    VarDetails = Mid(txt, StartPos + Len("[gamevar]"), (Changes) - (StartPos + Len("[gamevar]")))
                    ' Val reads the leading number and gives 0 for non-numeric content, so a
                    ' malformed index reads slot 0.
                    Num1 = Val(VarDetails)
                    ' Str puts a leading space before non-negative numbers, and Trim removes it so
                    ' the value fits into the sentence.
                    VarText = Trim(Str(game.Data.GameSlot(Num1)))
                    NewString = Left(txt, StartPos - 1) + VarText + Mid(txt, Changes + Len("[/gamevar]"))
                    txt = NewString
                    CHANGED = 1
                End If
            End If

            '***************************************************
            ' [tempvar]7[/tempvar] for example
            StartPos = InStr(txt, "[tempvar]")
            If StartPos > 0 Then
                Changes = InStr(txt, "[/tempvar]")
                If Changes > StartPos And Changes > 0 Then
                    VarDetails = Mid(txt, StartPos + Len("[tempvar]"), (Changes) - (StartPos + Len("[tempvar]")))
                    Num1 = Val(VarDetails)
                    VarText = Trim(Str(game.Data.TempVar(Num1)))
                    NewString = Left(txt, StartPos - 1) + VarText + Mid(txt, Changes + Len("[/tempvar]"))
                    txt = NewString
                    CHANGED = 1
                End If
            End If

            '***************************************************
            ' [regimevar]12,6[/regimevar] for example
            ' 12=GameRegimeNr, 6=RegimeSlotNr
            StartPos = InStr(txt, "[regimevar]")
            If StartPos > 0 Then
                Changes = InStr(txt, "[/regimevar]")
                If Changes > StartPos And Changes > 0 Then
                    VarDetails = Mid(txt, StartPos + Len("[regimevar]"), (Changes) - (StartPos + Len("[regimevar]")))
                    CommaPos = InStr(VarDetails, ",")
                    ' Without a comma the tag stays in the text unchanged. Because InStr always
                    ' finds the first occurrence, any later regimevar tags are then left
                    ' unexpanded too.
                    If CommaPos > 0 Then
                        a = Left(VarDetails, CommaPos - 1)
                        Num1 = Val(a)
                        b = Mid(VarDetails, CommaPos + 1)
                        Num2 = Val(b)
                        VarText = Trim(Str(game.Data.RegimeObj(Num1).RegimeSlot(Num2)))
                        NewString = Left(txt, StartPos - 1) + VarText + Mid(txt, Changes + Len("[/regimevar]"))
                        txt = NewString
                        CHANGED = 1
                    End If
                End If
            End If


        Loop


        ' The name tags are expanded in a second loop that works the same way, after all number
        ' tags are resolved.
        CHANGED = 1

        Do While CHANGED = 1

            CHANGED = 0

            'parse regime name
            ' [regimename]3[/regimename]  ' regime nr
            StartPos = InStr(txt, "[regimename]")
            If StartPos > 0 Then
                Changes = InStr(txt, "[/regimename]")
                If Changes > StartPos And Changes > 0 Then
                    VarDetails = Mid(txt, StartPos + Len("[regimename]"), (Changes) - (StartPos + Len("[regimename]")))
                    Num1 = Val(VarDetails)
                    ' The regime name is inserted as it is; if it contains tag text, the loop
                    ' would go on to expand that too.
                    VarText = game.Data.RegimeObj(Num1).Name
                    NewString = Left(txt, StartPos - 1) + VarText + Mid(txt, Changes + Len("[/regimename]"))
                    txt = NewString
                    CHANGED = 1
                End If
            End If

            'parse unit name
            ' [unitname]3[/unitname]  ' unit nr
            StartPos = InStr(txt, "[unitname]")
            If StartPos > 0 Then
                Changes = InStr(txt, "[/unitname]")
                If Changes > StartPos And Changes > 0 Then
                    VarDetails = Mid(txt, StartPos + Len("[unitname]"), (Changes) - (StartPos + Len("[unitname]")))
                    Num1 = Val(VarDetails)
                    VarText = game.Data.UnitObj(Num1).Name
                    NewString = Left(txt, StartPos - 1) + VarText + Mid(txt, Changes + Len("[/unitname]"))
                    txt = NewString
                    CHANGED = 1
                End If
            End If

            'hex name
            ' [hexname]y,x[/hexname]  ' 4,5 for example, y,x
            StartPos = InStr(txt, "[hexname]")
            If StartPos > 0 Then
                Changes = InStr(txt, "[/hexname]")
                If Changes > StartPos And Changes > 0 Then
                    VarDetails = Mid(txt, StartPos + Len("[hexname]"), (Changes) - (StartPos + Len("[hexname]")))
                    CommaPos = InStr(VarDetails, ",")
                    ' The content is y,x, per the tag comment above, and the two numbers go to
                    ' GetHexName in that order.
                    If CommaPos > 0 Then
                        a = Left(VarDetails, CommaPos - 1)
                        Num1 = Val(a)
                        b = Mid(VarDetails, CommaPos + 1)
                        Num2 = Val(b)
                        VarText = game.HandyFunctionsObj.GetHexName(Num1, Num2, 0)
                        NewString = Left(txt, StartPos - 1) + VarText + Mid(txt, Changes + Len("[/hexname]"))
                        txt = NewString
                        CHANGED = 1
                    End If
                End If
            End If

        Loop

        '----------------------------------------------------------------------------


        If size = 1 Then

            Dim TextSize As SizeF = Nothing
            Dim txtH As String = UCase(game.Data.ActionCardObj(nr).Title)
            TextSize = g.MeasureString(txtH, game.BradatroFont16)
            ' Centres the title on x=92: a title 60 pixels wide gives 4+88-30=62. CInt rounds the
            ' half-width result.
            Dim PlusX As Integer = CInt(4 + (88 - (TextSize.Width / 2)))
            DrawTextColouredBradatro(g, txtH, game.BradatroFont16, PlusX, 13, titleColor, False)

            'pp cost
            txtH = Trim(Str(game.Data.ActionCardObj(nr).PPCost))

            ' A PPCost of -1 shows "N/A". A PPCost of 0 shows "FREE", unless a HisVarCostType is
            ' set, in which case it shows HisVarCostQty; any other cost shows the number.
            If game.Data.ActionCardObj(nr).PPCost = -1 Then txtH = "N/A"
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                txtH = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    txtH = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If


            TextSize = g.MeasureString(txtH, game.BradatroFont7)
            ' Centres the cost on x=91: text 20 pixels wide starts at 72+19-10=81.
            PlusX = CInt(72 + (19 - (TextSize.Width / 2)))
            DrawTextColoured(g, txtH, game.BradatroFont7, PlusX, 109, Color.White)


            'parse the text
            Dim txtc As String = txt
            ' The text area paints the expanded text into its own bitmap, which is drawn back at
            ' the same -5,130 offset passed to the constructor.
            Dim tt As New TextAreaClass(game, 200, 8, game.BradatroFont8c, "", False, txtc, Color.Black, 0, 13, pic, -5, 130, True, True, 0, True)
            Dim s As Bitmap = tt.Paint
            DrawSimple(g, s, -5, 130)


        ElseIf size = 2 Then

            ' 2) Text over the event pic
            'make all upper case
            txt = UCase(txt)

            'start of the title
            Dim TextSize As SizeF = Nothing
            Dim txtH As String = UCase(game.Data.ActionCardObj(nr).Title)
            TextSize = g.MeasureString(txtH, game.BradatroFont5)
            ' Centres the medium title on x=49 and the cost below on x=50, using the smaller fonts
            ' of this layout.
            Dim PlusX As Integer = CInt(3 + (46 - (TextSize.Width / 2)))
            DrawTextColouredBradatro(g, txtH, game.BradatroFont5, PlusX, 6, titleColor, False)

            'pp cost
            txtH = Trim(Str(game.Data.ActionCardObj(nr).PPCost))

            If game.Data.ActionCardObj(nr).PPCost = -1 Then txtH = "N/A"
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                txtH = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    txtH = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            TextSize = g.MeasureString(txtH, game.BradatroFont10)
            PlusX = CInt(39 + (11 - (TextSize.Width / 2)))
            DrawTextColoured(g, txtH, game.BradatroFont10, PlusX, 58, Color.White)

            'parse the text

            Dim txtc As String = txt
            ' Same placement pattern as the large card: the painted text bitmap is drawn at the
            ' -13,68 offset it was built with.
            Dim tt As New TextAreaClass(game, 140 - 4, 6, game.BradatroFont11, "", False, txtc, Color.Black, 0, 10, pic, -13, 68, True, True, 0, True)
            Dim s As Bitmap = tt.Paint
            DrawSimple(g, s, -13, 68)

            If Shaded = True Then
                ' The shading gradient covers 100x145 from the top-left corner, going from alpha
                ' 100 to alpha 200 black.
                DrawBlockGradient2(g, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If

        ElseIf size = 3 Then

            ' The small card shows no text. It gets two translucent black bands and a block in the
            ' title colour; the last four arguments are colour and alpha, as the third call shows
            ' by passing titleColor's components.
            DrawBlock(g, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawBlock(g, 3, 29, 18, 1, 0, 0, 0, 185)
            DrawBlock(g, 3, 3, 16, 1, titleColor.R, titleColor.G, titleColor.B, 200)
            ' The percent label is drawn only for positive values, so 0, the default, shows
            ' nothing.
            If Percent > 0 Then DrawTextColoured(g, Trim(Str(Percent)) & "%", game.BradatroFont9, 3, 31, Color.Black)

            If Shaded = True Then
                ' At this size the shading gradient covers the whole 33x46 bitmap.
                DrawBlockGradient2(g, 0, 0, 33, 46, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If

        End If

        ' The Graphics object is released here; pic itself is returned undisposed for the caller
        ' to draw and dispose.
        If Not (IsNothing(g)) Then
            g.Dispose()
            g = Nothing
        End If

        Return pic

    End Function


End Class
