''' <summary>
''' Builds a button piece whose image comes from a numbered bitmap in BitmapStore, or wraps a
''' caller-supplied bitmap as fixed artwork. The numbered constructor records the bitmap number, a
''' colorized mode and an optional target size. Paint draws the normal look and PaintOverlay the
''' alternate look into the inherited OwnBitmap. Each picks a DrawMod call by mode and by whether
''' resizex is -1. The overrule flag is set only by the bitmap constructor, and it makes both paint
''' methods skip drawing and return OwnBitmap as it is.
''' </summary>
Public Class ButtonPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' Index into BitmapStore, read again on every paint; layer 0 is used in every call.
    ''' </summary>
    Public OwnBitmapNr As Integer
    ''' <summary>
    ''' Mode that selects the DrawMod arguments. Paint handles 0 to 4 and PaintOverlay only 0, 1 and
    ''' 3; for any other value that method returns OwnBitmap without drawing.
    ''' </summary>
    Dim colorized As Integer
    Dim overrule As Boolean
    ''' <summary>
    ''' -1, the default, means draw at the stored bitmap's own size; any other resizex sends both
    ''' paint methods down the scaled branches.
    ''' </summary>
    Dim resizex As Integer
    Dim resizey As Integer
    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByVal tResizeX As Integer = -1, Optional ByVal tresizeY As Integer = -1)
        ' The base is sized from the stored bitmap so OwnBitmap starts with the source's width and
        ' height before any resize.
        MyBase.New(BitmapStore.GetWidth(tbmpnr, 0), BitmapStore.Getheight(tbmpnr, 0))

        ' Resize happens only when both sizes are given; for example, 64 and 32 call Resize(64,
        ' 32), and Paint later draws the source scaled into that 64 by 32 area.
        If tResizeX > -1 And tresizeY > -1 Then
            Me.Resize(tResizeX, tresizeY)
        End If
        OwnBitmapNr = tbmpnr
        overrule = False
        colorized = tcolorized
        Me.Descript = tDescript
        resizex = tResizeX
        resizey = tresizeY
    End Sub
    ''' <summary>
    ''' Fixed-image constructor: OwnBitmapNr, colorized and the resize fields keep their Integer
    ''' defaults. Setting overrule means neither paint method draws over the cloned artwork.
    ''' </summary>
    Public Sub New(ByVal tbmp As Bitmap, Optional ByVal tDescript As String = "")
        MyBase.New(tbmp.Width, tbmp.Height)
        ' Cloned so the piece keeps its own copy, whatever the caller later does with tbmp.
        OwnBitmap = DirectCast(tbmp.Clone(), Bitmap)
        overrule = True

        Me.Descript = tDescript
    End Sub
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)
        If overrule = False Then

            If colorized = 0 Then
                If resizex = -1 Then
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0)
                Else
                    DrawMod.DrawScaled(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, resizex, resizey, False)
                End If
            ElseIf colorized = 1 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, 0, 0, 0, 0.2)
                Else
                    ' The scaled path passes both the target size and the source's original width
                    ' and height to DrawScaledColorized.
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr, 0), BitmapStore.Getheight(OwnBitmapNr, 0), -0.3, -0.3, -0.3, 1)
                End If
            ElseIf colorized = 2 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, 0, 0, 0, 0.5)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr, 0), BitmapStore.Getheight(OwnBitmapNr, 0), -0.6, -0.6, -0.6, 1)
                End If
            ElseIf colorized = 3 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, -0.3, -0.3, -0.3, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr, 0), BitmapStore.Getheight(OwnBitmapNr, 0), -0.6, -0.6, -0.6, 1)
                End If
            ElseIf colorized = 4 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, -0.6, -0.6, -0.6, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr, 0), BitmapStore.Getheight(OwnBitmapNr, 0), -0.6, -0.6, -0.6, 1)
                End If
            End If
        Else

        End If

        ' A new Graphics is created from OwnBitmap on each call, so it is disposed here. The
        ' caller receives the same OwnBitmap instance that later paints draw into again.
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Paint = OwnBitmap
    End Function

    ''' <summary>
    ''' Same structure as Paint with different DrawMod arguments. Modes 2 and 4 have no branch here,
    ''' so OwnBitmap is returned holding whatever was last drawn into it.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)
        If overrule = False Then

            If colorized = 0 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, 0.3, 0.3, 0.3, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr, 0), BitmapStore.Getheight(OwnBitmapNr, 0), 1, 0, 0, 1)
                End If
            ElseIf colorized = 1 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, 0, 0, 0, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr, 0), BitmapStore.Getheight(OwnBitmapNr, 0), 0, 0, 0, 1)
                End If
            ElseIf colorized = 3 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, 0, 0, 0, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr, 0), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr, 0), BitmapStore.Getheight(OwnBitmapNr, 0), -0.6, -0.6, -0.6, 1)
                End If
            End If
        Else

        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        PaintOverlay = OwnBitmap
    End Function
End Class
