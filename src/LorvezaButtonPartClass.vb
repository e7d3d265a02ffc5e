''' <summary>
''' Builds a fixed 35 by 35 button piece that draws a frame bitmap with an icon inset at 2,2,
''' optionally over a slice of a background image. The constructor captures that slice once into
''' backbitmap. Paint and PaintOverlay each first copy it back over OwnBitmap, then draw the frame
''' and the icon. Paint uses BUTTONSTEVE1 and PaintOverlay uses BUTTONSTEVE1b. Colorized 1 draws
''' both with DrawMod.Draw, passing 0.2 for the frame and 0.4 for the icon.
''' </summary>
Public Class LorvezaButtonPartClass
    Inherits SubPartClass

    Dim OwnBitmapNr As Integer
    Dim colorized As Integer
    Dim backbitmap As Bitmap
    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
        MyBase.New(35, 35)

        OwnBitmapNr = tbmpnr
        colorized = tcolorized
        Descript = tDescript


        If Not IsNothing(tBackbitmap) Then
            ' The slice has the piece's size, premultiplied 32-bit ARGB format and DrawMod's DPI
            ' settings.
            backbitmap = New Bitmap(Me.OwnBitmap.Width, Me.OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)

            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)

            Dim g As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy writes the source pixels, alpha included, instead of blending them onto
            ' the blank bitmap. For example, bbx 100 and bby 40 copy the 35 by 35 region whose
            ' top-left corner is at (100, 40).
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, Me.OwnBitmap.Width, Me.OwnBitmap.Height), New Rectangle(bbx, bby, Me.OwnBitmap.Width, Me.OwnBitmap.Height), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If
        End If
    End Sub
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)

        If Not IsNothing(backbitmap) Then
            ' Copying the saved background with SourceCopy replaces OwnBitmap's pixels, so frames
            ' from earlier paints do not pile up. SourceOver is then restored so the frame and
            ' icon blend on top.
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If


        ' Any colorized value other than 0 or 1 leaves only the background drawn.
        If colorized = 0 Then
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1, 0), 0, 0)
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 2, 2)

        ElseIf colorized = 1 Then
            DrawMod.Draw(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1, 0), 0, 0, 0, 0, 0, 0.2)
            DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 2, 2, 0, 0, 0, 0.4)
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        Paint = OwnBitmap
    End Function

    ''' <summary>
    ''' Same steps and order as Paint; only the frame bitmap differs.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)

        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If


        If colorized = 0 Then
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1b, 0), 0, 0)
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 2, 2)

        ElseIf colorized = 1 Then
            DrawMod.Draw(g, BitmapStore.GetBitmap(DrawMod.TGame.BUTTONSTEVE1b, 0), 0, 0, 0, 0, 0, 0.2)
            DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 2, 2, 0, 0, 0, 0.4)
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        PaintOverlay = OwnBitmap
    End Function
End Class
