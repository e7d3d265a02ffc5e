' Builds square button images for a sub-part by layering, onto the part's own bitmap, an optional
' crop of a caller-supplied background, then a frame bitmap, then an icon bitmap looked up by
' number. Each constructor copies the background crop once into a private bitmap, so Paint and
' PaintOverlay can redraw it later without needing the source. Paint and PaintOverlay follow the
' same steps and differ only in which frame they fetch, the overlay using the "b" variant. The
' colorized field picks plain DrawSimple calls (0) or Draw calls with extra arguments (1).
' BradatroButtonPartClass adds a size parameter and a choice among five frames.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' Fixed 32 by 32 button that uses the BUTTONSTEVE1 and BUTTONSTEVE1b frames.
''' </summary>
Public Class LorvezaButtonPartClass30
    Inherits SubPartClass

    ''' <summary>
    ''' Bitmap number handed to GetBitmap for the icon layer; it is drawn after the frame, so it
    ''' sits on top.
    ''' </summary>
    Private OwnBitmapNr As Integer
    ''' <summary>
    ''' Drawing mode: 0 uses DrawSimple and 1 uses Draw; any other value leaves out both frame and
    ''' icon, so only the background, if one was given, is painted.
    ''' </summary>
    Private colorized As Integer
    ''' <summary>
    ''' Private copy of the background crop, sized to OwnBitmap; it stays Nothing when no background
    ''' bitmap was passed, and painting then starts from whatever OwnBitmap already holds.
    ''' </summary>
    Private backbitmap As Bitmap

    Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)

        ' Fixes the part at 32 by 32; the background copy below reads OwnBitmap's width and
        ' height, so the base constructor must run first.
        MyBase.New(32, 32)

        OwnBitmapNr = tbmpnr
        colorized = tcolorized
        Descript = tDescript

        If Not (IsNothing(tBackbitmap)) Then
            ' Premultiplied 32-bit ARGB at the part's resolution; because the pixels are copied
            ' now, later changes to the caller's bitmap do not reach this button.
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim g As Graphics = System.Drawing.Graphics.FromImage(backbitmap)

            ' SourceCopy makes the copied pixels, transparency included, replace the blank
            ' destination instead of blending with it.
            g.CompositingMode = CompositingMode.SourceCopy
            ' Crops a block the size of OwnBitmap whose top-left corner is (bbx, bby): for bbx =
            ' 10 and bby = 20 on a 32 by 32 part, source pixels 10 to 41 across and 20 to 51 down
            ' land at 0,0. When the offsets are left at their -1 defaults, the crop starts one
            ' pixel above and to the left of the source's corner.
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), System.Drawing.GraphicsUnit.Pixel)
            g.CompositingMode = CompositingMode.SourceOver

            If Not (IsNothing(g)) Then
                g.Dispose()
                g = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Repaints OwnBitmap in place and returns that same bitmap object, so callers share one image
    ''' that the next Paint or PaintOverlay call overwrites.
    ''' </summary>
    Public Overrides Function Paint() As Bitmap

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        If Not (IsNothing(backbitmap)) Then
            ' Copy mode lets the stored background replace the previous pixels of OwnBitmap before
            ' the frame and icon are blended on top in SourceOver mode.
            g.CompositingMode = CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = CompositingMode.SourceOver
        End If

        ' Order matters: the frame goes first at 0,0, then the icon is offset two pixels right and
        ' down, so the icon covers the frame's inner area.
        If colorized = 0 Then
            Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONSTEVE1, 0)
            DrawSimple(g, tempbmp, 0, 0)

            tempbmp = GetBitmap(OwnBitmapNr, 0)
            DrawSimple(g, tempbmp, 2, 2)
        ElseIf colorized = 1 Then
            Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONSTEVE1, 0)
            ' Same layering as the plain branch, but drawn through Draw; the frame gets 0.2 as its
            ' last argument and the icon gets 0.4.
            Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
            tempbmp = GetBitmap(OwnBitmapNr, 0)
            Draw(g, tempbmp, 2, 2, 0, 0, 0, 0.4)
        End If

        ' The Graphics is released before the bitmap is returned, so callers receive OwnBitmap
        ' with no drawing context still attached.
        If Not (IsNothing(g)) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Same steps as Paint, but with the BUTTONSTEVE1b frame; both write to OwnBitmap, so whichever
    ''' ran last decides what the returned bitmap shows.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        If Not (IsNothing(backbitmap)) Then
            g.CompositingMode = CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = CompositingMode.SourceOver
        End If

        If colorized = 0 Then
            Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONSTEVE1b, 0)
            DrawSimple(g, tempbmp, 0, 0)

            tempbmp = GetBitmap(OwnBitmapNr, 0)
            DrawSimple(g, tempbmp, 2, 2)
        ElseIf colorized = 1 Then
            Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONSTEVE1b, 0)
            Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
            tempbmp = GetBitmap(OwnBitmapNr, 0)
            Draw(g, tempbmp, 2, 2, 0, 0, 0, 0.4)
        End If

        If Not (IsNothing(g)) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function
End Class


''' <summary>
''' Identical to LorvezaButtonPartClass30 except that it uses the frames BUTTONSTEVE2 and
''' BUTTONSTEVE2b.
''' </summary>
Public Class LorvezaButtonPartClass30b
    Inherits SubPartClass

    Private OwnBitmapNr As Integer
    Private colorized As Integer
    Private backbitmap As Bitmap

    Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)

        MyBase.New(32, 32)

        OwnBitmapNr = tbmpnr
        colorized = tcolorized
        Descript = tDescript

        If Not (IsNothing(tBackbitmap)) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim g As Graphics = System.Drawing.Graphics.FromImage(backbitmap)

            g.CompositingMode = CompositingMode.SourceCopy
            ' The crop rule matches the first class: a 32 by 32 block starting at (bbx, bby),
            ' copied once here.
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), System.Drawing.GraphicsUnit.Pixel)
            g.CompositingMode = CompositingMode.SourceOver

            If Not (IsNothing(g)) Then
                g.Dispose()
                g = Nothing
            End If
        End If

    End Sub

    Public Overrides Function Paint() As Bitmap

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        If Not (IsNothing(backbitmap)) Then
            g.CompositingMode = CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = CompositingMode.SourceOver
        End If

        ' The colorized values behave as in the first class: 0 uses plain draws, 1 uses Draw with
        ' 0.2 for the frame and 0.4 for the icon, and any other value draws only the background.
        If colorized = 0 Then
            Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONSTEVE2, 0)
            DrawSimple(g, tempbmp, 0, 0)

            tempbmp = GetBitmap(OwnBitmapNr, 0)
            DrawSimple(g, tempbmp, 2, 2)
        ElseIf colorized = 1 Then
            Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONSTEVE2, 0)
            Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
            tempbmp = GetBitmap(OwnBitmapNr, 0)
            Draw(g, tempbmp, 2, 2, 0, 0, 0, 0.4)
        End If

        If Not (IsNothing(g)) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Paint's counterpart using the BUTTONSTEVE2b frame; it overwrites the same OwnBitmap that
    ''' Paint returns.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        If Not (IsNothing(backbitmap)) Then
            g.CompositingMode = CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = CompositingMode.SourceOver
        End If

        If colorized = 0 Then
            Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONSTEVE2b, 0)
            DrawSimple(g, tempbmp, 0, 0)

            tempbmp = GetBitmap(OwnBitmapNr, 0)
            DrawSimple(g, tempbmp, 2, 2)
        ElseIf colorized = 1 Then
            Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONSTEVE2b, 0)
            Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
            tempbmp = GetBitmap(OwnBitmapNr, 0)
            Draw(g, tempbmp, 2, 2, 0, 0, 0, 0.4)
        End If

        If Not (IsNothing(g)) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function
End Class

''' <summary>
''' Button whose side length comes from tsize (35 when omitted) and whose frame is chosen by
''' otherback.
''' </summary>
Public Class BradatroButtonPartClass
    Inherits SubPartClass

    Private OwnBitmapNr As Integer
    Private colorized As Integer
    Private backbitmap As Bitmap
    ''' <summary>
    ''' Frame choice: 0 selects BUTTONMARC1 with the icon inset by 2,2; 1 to 4 select MARCBACK1 to
    ''' MARCBACK4 with the icon drawn at 0,0; any other value draws no frame or icon.
    ''' </summary>
    Private otherback As Integer

    Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal totherback As Integer = 0, Optional ByVal tsize As Integer = 35)

        ' Both sides take tsize, so the background crop below is tsize by tsize; with the default
        ' of 35, it copies 35 by 35 pixels starting at (bbx, bby).
        MyBase.New(tsize, tsize)

        OwnBitmapNr = tbmpnr
        colorized = tcolorized
        Descript = tDescript

        otherback = totherback

        If Not (IsNothing(tBackbitmap)) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim g As Graphics = System.Drawing.Graphics.FromImage(backbitmap)

            g.CompositingMode = CompositingMode.SourceCopy
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), System.Drawing.GraphicsUnit.Pixel)
            g.CompositingMode = CompositingMode.SourceOver

            If Not (IsNothing(g)) Then
                g.Dispose()
                g = Nothing
            End If
        End If

    End Sub

    Public Overrides Function Paint() As Bitmap

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)


        If Not (IsNothing(backbitmap)) Then
            g.CompositingMode = CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = CompositingMode.SourceOver
        End If

        ' Two-level choice: colorized picks DrawSimple or Draw, then otherback picks the frame and
        ' where the icon goes.
        If colorized = 0 Then
            If otherback = 0 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONMARC1, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 2, 2)
            ElseIf otherback = 1 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK1, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 0, 0)
            ElseIf otherback = 2 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK2, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 0, 0)
            ElseIf otherback = 3 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK3, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 0, 0)
            ElseIf otherback = 4 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK4, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 0, 0)
            End If
        ElseIf colorized = 1 Then
            If otherback = 0 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONMARC1, 0)
                Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                tempbmp = GetBitmap(OwnBitmapNr, 0)
                Draw(g, tempbmp, 2, 2, 0, 0, 0, 0.4)
            Else
                If otherback = 1 Then
                    Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK1, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                    tempbmp = GetBitmap(OwnBitmapNr, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.4)
                ElseIf otherback = 2 Then
                    Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK2, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                    tempbmp = GetBitmap(OwnBitmapNr, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.4)
                ElseIf otherback = 3 Then
                    Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK3, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                    tempbmp = GetBitmap(OwnBitmapNr, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.4)
                ElseIf otherback = 4 Then
                    Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK4, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                    tempbmp = GetBitmap(OwnBitmapNr, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.4)
                End If
            End If
        End If

        If Not (IsNothing(g)) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Mirror of Paint that uses the "b" frames (BUTTONMARC1b and MARCBACK1b to MARCBACK4b) with
    ''' the same offsets and arguments.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)


        If Not (IsNothing(backbitmap)) Then
            g.CompositingMode = CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = CompositingMode.SourceOver
        End If

        If colorized = 0 Then
            If otherback = 0 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONMARC1b, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 2, 2)
            ElseIf otherback = 1 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK1b, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 0, 0)
            ElseIf otherback = 2 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK2b, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 0, 0)
            ElseIf otherback = 3 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK3b, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 0, 0)
            ElseIf otherback = 4 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK4b, 0)
                DrawSimple(g, tempbmp, 0, 0)

                tempbmp = GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, tempbmp, 0, 0)
            End If
        ElseIf colorized = 1 Then
            ' As in Paint, only the BUTTONMARC1b frame keeps the 2,2 icon inset under Draw; the
            ' MARCBACK frames below put the icon at 0,0.
            If otherback = 0 Then
                Dim tempbmp As Bitmap = GetBitmap(TGame.BUTTONMARC1b, 0)
                Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                tempbmp = GetBitmap(OwnBitmapNr, 0)
                Draw(g, tempbmp, 2, 2, 0, 0, 0, 0.4)
            Else
                If otherback = 1 Then
                    Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK1b, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                    tempbmp = GetBitmap(OwnBitmapNr, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.4)
                ElseIf otherback = 2 Then
                    Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK2b, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                    tempbmp = GetBitmap(OwnBitmapNr, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.4)
                ElseIf otherback = 3 Then
                    Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK3b, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                    tempbmp = GetBitmap(OwnBitmapNr, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.4)
                ElseIf otherback = 4 Then
                    Dim tempbmp As Bitmap = GetBitmap(TGame.MARCBACK4b, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.2)
                    tempbmp = GetBitmap(OwnBitmapNr, 0)
                    Draw(g, tempbmp, 0, 0, 0, 0, 0, 0.4)
                End If
            End If
        End If

        If Not (IsNothing(g)) Then
            g.Dispose()
            g = Nothing
        End If

        ' Returns the shared OwnBitmap, the same object that Paint returns.
        Return OwnBitmap
    End Function

End Class
