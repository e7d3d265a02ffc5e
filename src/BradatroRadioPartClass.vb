''' <summary>
''' A 35 by 35 check box of the Bradatro windows: a framed box, filled with a mark when checked.
''' The window rebuilds the part with the new state after a click. The background under it
''' (tBackbitmap at bbx, bby) is copied once and restored before each paint.
''' </summary>
Public Class BradatroRadioPartClass
    Inherits SubPartClass

    Dim colorized As Integer
    Dim Checked As Boolean
    Dim backbitmap As Bitmap

    ''' <summary>
    ''' tcolorized 0 gives the normal look, any other value a dimmed one.
    ''' </summary>
    Public Sub New(ByVal tcolorized As Integer, ByVal tChecked As Boolean, ByVal tDescript As String, ByRef tBackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer)
        MyBase.New(35, 35)
        colorized = tcolorized
        Checked = tChecked
        Descript = tDescript & ""
        If Not IsNothing(tBackbitmap) Then
            backbitmap = New Bitmap(35, 35, Imaging.PixelFormat.Format32bppPArgb)
            If DrawMod.DPIx > 0 And DrawMod.DPIy > 0 Then backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, 35, 35), New Rectangle(bbx, bby, 35, 35), GraphicsUnit.Pixel)
            g.Dispose()
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        PaintBox(False)
        Return OwnBitmap
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        PaintBox(True)
        Return OwnBitmap
    End Function

    Private Sub PaintBox(ByVal lit As Boolean)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim game As GameClass = DrawMod.TGame
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        If lit Then
            DrawMod.DrawBlockGradient2(g, 4, 4, 27, 27, game.BradatroCol2, game.BradatroCol1)
        Else
            DrawMod.DrawBlockGradient2(g, 4, 4, 27, 27, game.BradatroCol1, game.BradatroCol2)
        End If
        DrawMod.DrawFrame(OwnBitmap, OwnBitmap, g, 4, 4, 27, 27, -1, -1)
        If Checked Then
            If colorized = 0 Then
                DrawMod.DrawBlock(g, 10, 10, 15, 15, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, 255)
            Else
                DrawMod.DrawBlock(g, 10, 10, 15, 15, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, 110)
            End If
        End If
        g.Dispose()
    End Sub
End Class
