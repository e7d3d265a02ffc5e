' Draws a counter image onto the shared bitmap tmpbmp2 and returns that same bitmap. It draws a
' regime background, or the default counter when regnr is -1, then an optional unit-type symbol,
' then an optional outlined number. The graphics object g2 is opened over tmpbmp2 at the start and
' disposed before returning, so callers get the shared bitmap, not a fresh copy.
Option Strict Off
Option Explicit On
Imports System.Drawing.Imaging

Partial Public Class CustomBitmapClass

    Function DrawHistoryForce(ByVal regnr As Integer, ByVal force As Integer, ByVal sftype As Integer) As System.Drawing.Bitmap


        Dim tx1, outlineRed As Integer
        Dim sideRed, sideGreen, sideBlue As Single
        Dim sizeof As New SizeF
        Dim outlineGreen, outlineBlue As Integer
        Dim c As Integer
        Dim forcenr As Integer
        Dim csymbols(0) As Integer
        Dim i As Integer

        Dim counterstands As Boolean
        If game.Data.SFTypeCounter < 101 Then
            ReDim csymbols(100)
        Else
            ReDim csymbols(game.Data.SFTypeCounter)
        End If


        g2 = Graphics.FromImage(tmpbmp2)
        If regnr = -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), 0, 0)
        Else
            ' The regime's TempCounter is built lazily the first time it is needed here.
            If IsNothing(game.Data.RegimeObj(regnr).TempCounter) Then
                game.Data.RegimeObj(regnr).DoTempCounter()
            End If
            If counterstands = False Then
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounter, 0, 0)
            Else
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterHigh, 0, 0)
            End If
        End If

        ' A force of -9999 skips both the symbol and the number, and a negative sftype skips only
        ' the symbol.
        If force <> -9999 Then

            If sftype > -1 Then

                ' Starts from the type's default sprite. Any ExtraCode entry equal to the regime's
                ' ExtraGraphicUse replaces it, and since the loop never exits early, the last
                ' match in 0..ExtraCounter wins.
                c = game.Data.SFTypeObj(sftype).SymbolSpriteID
                If regnr > -1 Then

                    If game.Data.RegimeObj(regnr).ExtraGraphicUse > -1 Then
                        For i = 0 To game.Data.SFTypeObj(sftype).ExtraCounter
                            If game.Data.SFTypeObj(sftype).ExtraCode(i) = game.Data.RegimeObj(regnr).ExtraGraphicUse Then
                                c = game.Data.SFTypeObj(sftype).ExtraSymbolSpriteID(i)
                            End If
                        Next
                    End If
                End If

                If regnr > -1 Then

                    ' Scale is applied after Translate, so x maps to 38 - x. This flips the symbol
                    ' horizontally within a 38-pixel width, for example x=0 becomes 38.
                    If game.Data.RegimeObj(regnr).Mirror = True Then
                        Dim m As New System.Drawing.Drawing2D.Matrix
                        m.Scale(-1, 1)
                        m.Translate(-38, 0)
                        g2.Transform = m
                    End If
                    If game.Data.SFTypeObj(sftype).SymbolOverrule = True Then
                        sideRed = 1
                        sideGreen = 1
                        sideBlue = 1
                    Else

                        ' Each channel is divided by 256 and passed as -1 + value, so 255 gives
                        ' about -0.004 and 0 gives -1. The SymbolOverrule case passes exactly 0
                        ' for every channel.
                        sideRed = game.Data.RegimeObj(regnr).Red2 / 256
                        sideGreen = game.Data.RegimeObj(regnr).Green2 / 256
                        sideBlue = game.Data.RegimeObj(regnr).Blue2 / 256
                    End If
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(c, 0), -3, 0, -1 + sideRed, -1 + sideGreen, -1 + sideBlue, 1)
                    ' The transform is cleared so that the mirroring cannot flip the number text
                    ' drawn afterwards.
                    g2.ResetTransform()
                Else
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(c, 0), -3, 0)
                End If
            End If
            If force > -1 Then
                If regnr > -1 Then
                    sideRed = game.Data.RegimeObj(regnr).Red2
                    sideGreen = game.Data.RegimeObj(regnr).Green2
                    sideBlue = game.Data.RegimeObj(regnr).Blue2
                Else
                    sideRed = 255
                    sideGreen = 255
                    sideBlue = 255
                End If
                outlineRed = 0
                outlineBlue = 0
                outlineGreen = 0
                ' The outline turns white only when all three channels are below 128; otherwise it
                ' stays black. For example, (100, 50, 200) keeps a black outline because blue is
                ' at least 128.
                If sideRed < 128 And sideGreen < 128 And sideBlue < 128 Then
                    outlineRed = 255
                    outlineBlue = 255
                    outlineGreen = 255
                End If
                ' Clamping to 9999 keeps the number to at most four digits.
                If force > 9999 Then
                    force = 9999
                End If
                forcenr = force

                Dim numfont As New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel)
                ' Str adds a leading space for non-negative values, and Trim removes it before
                ' measuring. The text is centred on x=18, so a width of 20 gives tx1 = 8.
                sizeof = g2.MeasureString(Trim(Str(forcenr)), numfont)
                tx1 = CInt(18 - sizeof.Width / 2)
                ' Four copies in the outline colour, shifted one pixel left, right, up and down
                ' around (tx1, 23), form the outline; the fill colour is then drawn on top of
                ' them.
                DrawMod.DrawTextColoured(g2, Trim(Str(forcenr)), numfont, tx1 - 1, 23, Color.FromArgb(255, outlineRed, outlineGreen, outlineBlue))
                DrawMod.DrawTextColoured(g2, Trim(Str(forcenr)), numfont, tx1 + 1, 23, Color.FromArgb(255, outlineRed, outlineGreen, outlineBlue))
                DrawMod.DrawTextColoured(g2, Trim(Str(forcenr)), numfont, tx1, 22, Color.FromArgb(255, outlineRed, outlineGreen, outlineBlue))
                DrawMod.DrawTextColoured(g2, Trim(Str(forcenr)), numfont, tx1, 24, Color.FromArgb(255, outlineRed, outlineGreen, outlineBlue))
                DrawMod.DrawTextColoured(g2, Trim(Str(forcenr)), numfont, tx1, 23, Color.FromArgb(255, CInt(sideRed), CInt(sideGreen), CInt(sideBlue)))
                numfont.Dispose()
            End If
        Else

            If regnr > -1 Then
                sideRed = game.Data.RegimeObj(regnr).Red2
                sideGreen = game.Data.RegimeObj(regnr).Green2
                sideBlue = game.Data.RegimeObj(regnr).Blue2
                outlineRed = 0
                outlineBlue = 0
                outlineGreen = 0
                If sideRed < 128 And sideGreen < 128 And sideBlue < 128 Then
                    outlineRed = 255
                    outlineBlue = 255
                    outlineGreen = 255
                End If
            Else
                sideRed = 255
                sideGreen = 255
                sideBlue = 255
            End If
        End If


        ' Only g2 is released here, and tmpbmp2 stays alive because it is returned to the caller.
        g2.Dispose()
        Return tmpbmp2
    End Function


End Class
