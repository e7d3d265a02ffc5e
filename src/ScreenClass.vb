''' <summary>
''' A screen: its own background bitmap (OwnBackground, the size of the screen) with windows laid
''' on it. AddWindow returns an id (from 1 up; 0 and below mean none) that stays valid while other
''' windows are removed; GetNr turns it into the current index of the Window arrays. The default
''' handlers route input to the windows and turn their WindowReturnClass commands 3, 5 and 6 into
''' the ScreenReturnClass for Form1 (3 new screen, 5 open pop-up, 6 close pop-up).
''' </summary>
Public MustInherit Class ScreenClass
    Public game As GameClass
    Protected formref As Form1
    ''' <summary>
    ''' The screen's background bitmap; windows that copy their background from the screen get it
    ''' as their screenbitmap.
    ''' </summary>
    Public OwnBackground As Bitmap
    Public WindowList() As WindowClass
    Public WindowX() As Integer
    Public WindowY() As Integer
    Public WindowW() As Integer
    Public WindowH() As Integer
    Public WindowID() As Integer
    ''' <summary>
    ''' True when the window must be painted again at the next Paint.
    ''' </summary>
    Public WindowFlag() As Boolean
    Public WindowCounter As Integer
    Public AllowRightMouse As Boolean
    ''' <summary>
    ''' Id of the window whose mouse-over look shows, 0 or below for none.
    ''' </summary>
    Public LastOverlayWindow As Integer
    ''' <summary>
    ''' True while the pointer is on the minimize or the quit zone at the top right.
    ''' </summary>
    Public doMinimize As Boolean
    Public doQuit As Boolean

    Dim WindowIdCounter As Integer
    Dim WindowPicture() As Bitmap
    Dim ScreenBitmap As Bitmap
    Dim TipX As Integer
    Dim TipY As Integer

    ''' <summary>
    ''' tBackgroundSprite is the BitmapStore id of the background (tiled over the screen), or -1
    ''' for black.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tBackgroundSprite As Integer, ByVal tformref As Form1)
        game = tGame
        formref = tformref
        WindowCounter = -1
        ReDim WindowList(0)
        ReDim WindowX(0)
        ReDim WindowY(0)
        ReDim WindowW(0)
        ReDim WindowH(0)
        ReDim WindowID(0)
        ReDim WindowFlag(0)
        ReDim WindowPicture(0)
        Dim w As Integer = game.ScreenWidth
        Dim h As Integer = game.ScreenHeight
        If w < 1 Then w = 1
        If h < 1 Then h = 1
        OwnBackground = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
        If DrawMod.DPIx > 0 And DrawMod.DPIy > 0 Then OwnBackground.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        g.Clear(Color.Black)
        If tBackgroundSprite > -1 Then WindowClass.TileBitmap(g, BitmapStore.GetBitmap(tBackgroundSprite), w, h)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Lays twindow on the screen at x, y with size w by h, on top of the others, and returns its id.
    ''' </summary>
    Public Function AddWindow(ByVal twindow As WindowClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Integer
        WindowCounter += 1
        WindowIdCounter += 1
        ReDim Preserve WindowList(WindowCounter)
        ReDim Preserve WindowX(WindowCounter)
        ReDim Preserve WindowY(WindowCounter)
        ReDim Preserve WindowW(WindowCounter)
        ReDim Preserve WindowH(WindowCounter)
        ReDim Preserve WindowID(WindowCounter)
        ReDim Preserve WindowFlag(WindowCounter)
        ReDim Preserve WindowPicture(WindowCounter)
        WindowList(WindowCounter) = twindow
        WindowX(WindowCounter) = x
        WindowY(WindowCounter) = y
        WindowW(WindowCounter) = w
        WindowH(WindowCounter) = h
        WindowID(WindowCounter) = WindowIdCounter
        WindowFlag(WindowCounter) = True
        WindowPicture(WindowCounter) = Nothing
        Return WindowIdCounter
    End Function

    ''' <summary>
    ''' Takes the window with id tid off the screen; the others keep their ids. An unknown id does
    ''' nothing.
    ''' </summary>
    Public Sub RemoveWindow(ByVal tid As Integer)
        Dim nr As Integer = GetNr(tid)
        If nr = -1 Then Exit Sub
        If LastOverlayWindow = tid Then LastOverlayWindow = 0
        For i As Integer = nr To WindowCounter - 1
            WindowList(i) = WindowList(i + 1)
            WindowX(i) = WindowX(i + 1)
            WindowY(i) = WindowY(i + 1)
            WindowW(i) = WindowW(i + 1)
            WindowH(i) = WindowH(i + 1)
            WindowID(i) = WindowID(i + 1)
            WindowFlag(i) = WindowFlag(i + 1)
            WindowPicture(i) = WindowPicture(i + 1)
        Next
        WindowList(WindowCounter) = Nothing
        WindowPicture(WindowCounter) = Nothing
        WindowCounter -= 1
    End Sub

    ''' <summary>
    ''' The current index of the window with id tid, or -1 when there is none.
    ''' </summary>
    Public Function GetNr(ByVal tid As Integer) As Integer
        For i As Integer = 0 To WindowCounter
            If WindowID(i) = tid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The whole screen: the background with each window's picture at its place, in list order
    ''' (later windows on top), flagged windows painted afresh, and the tooltip on top.
    ''' </summary>
    Public Overridable Function Paint() As Bitmap
        Dim g As Graphics
        Dim bmp As Bitmap
        If IsNothing(ScreenBitmap) OrElse ScreenBitmap.Width <> OwnBackground.Width OrElse ScreenBitmap.Height <> OwnBackground.Height Then
            ScreenBitmap = New Bitmap(OwnBackground.Width, OwnBackground.Height, Imaging.PixelFormat.Format32bppPArgb)
            If DrawMod.DPIx > 0 And DrawMod.DPIy > 0 Then ScreenBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        End If
        g = Graphics.FromImage(ScreenBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        g.DrawImage(OwnBackground, New Rectangle(0, 0, OwnBackground.Width, OwnBackground.Height), New Rectangle(0, 0, OwnBackground.Width, OwnBackground.Height), GraphicsUnit.Pixel)
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        For i As Integer = 0 To WindowCounter
            If WindowFlag(i) Or IsNothing(WindowPicture(i)) Then
                WindowPicture(i) = WindowList(i).Paint()
                WindowFlag(i) = False
            End If
            bmp = WindowPicture(i)
            If Not IsNothing(bmp) Then
                If WindowList(i).BlockBlit Then
                    g.DrawImage(bmp, New Rectangle(WindowX(i), WindowY(i), Math.Min(WindowW(i), bmp.Width), Math.Min(WindowH(i), bmp.Height)), New Rectangle(0, 0, Math.Min(WindowW(i), bmp.Width), Math.Min(WindowH(i), bmp.Height)), GraphicsUnit.Pixel)
                Else
                    g.DrawImage(bmp, New Rectangle(WindowX(i), WindowY(i), bmp.Width, bmp.Height), New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
                End If
            End If
        Next
        If doMinimize Then DrawTitleZone(g, game.ScreenWidth - 52, "_")
        If doQuit Then DrawTitleZone(g, game.ScreenWidth - 28, "X")
        DrawTip(g)
        g.Dispose()
        Return ScreenBitmap
    End Function

    ''' <summary>
    ''' The lit look of a title zone (24 by 25 at x) while the pointer is on it.
    ''' </summary>
    Private Sub DrawTitleZone(ByVal g As Graphics, ByVal x As Integer, ByVal tsign As String)
        Dim f As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel)
        g.FillRectangle(New SolidBrush(Color.FromArgb(160, 255, 255, 255)), x + 1, 1, 23, 23)
        g.DrawString(tsign, f, Brushes.Black, x + 6, 4)
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Draws EditObj's tooltip (title and text) next to the point where it began, kept on the
    ''' screen.
    ''' </summary>
    Private Sub DrawTip(ByVal g As Graphics)
        If IsNothing(game.EditObj) Then Exit Sub
        Dim ttext As String = game.EditObj.TipText
        Dim ttitle As String = game.EditObj.TipTitle
        If Len(ttext) = 0 And Len(ttitle) = 0 Then Exit Sub
        Dim fTitle As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim fText As New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim s1 As SizeF = g.MeasureString(ttitle & "", fTitle)
        Dim s2 As SizeF = g.MeasureString(ttext & "", fText, 400)
        Dim w As Integer = CInt(Math.Max(s1.Width, s2.Width)) + 12
        Dim h As Integer = CInt(s2.Height) + 10
        If Len(ttitle) > 0 Then h += CInt(s1.Height) + 2
        Dim x As Integer = TipX + 16
        Dim y As Integer = TipY + 20
        If x + w > OwnBackground.Width Then x = OwnBackground.Width - w
        If y + h > OwnBackground.Height Then y = TipY - h - 4
        If x < 0 Then x = 0
        If y < 0 Then y = 0
        g.FillRectangle(New SolidBrush(Color.FromArgb(230, 20, 20, 20)), x, y, w, h)
        g.DrawRectangle(Pens.Gray, x, y, w - 1, h - 1)
        Dim ty As Integer = y + 5
        If Len(ttitle) > 0 Then
            g.DrawString(ttitle, fTitle, Brushes.White, x + 6, ty)
            ty += CInt(s1.Height) + 2
        End If
        g.DrawString(ttext & "", fText, Brushes.White, New RectangleF(x + 6, ty, w - 6, h))
        fTitle.Dispose()
        fText.Dispose()
    End Sub

    ''' <summary>
    ''' Every window is painted afresh at the next Paint.
    ''' </summary>
    Public Sub FlagAll()
        For i As Integer = 0 To WindowCounter
            WindowFlag(i) = True
        Next
    End Sub

    ''' <summary>
    ''' Every window redraws itself from the game's state.
    ''' </summary>
    Public Sub DoRefresh()
        For i As Integer = 0 To WindowCounter
            WindowList(i).DoRefresh()
            WindowFlag(i) = True
        Next
    End Sub

    ''' <summary>
    ''' Estimate in thousands of bytes of the screen's bitmaps and its windows' (32 bits a pixel).
    ''' </summary>
    Public Function GetMemorySize() As Integer
        Dim tsize As Double = 32.0 * OwnBackground.Width * OwnBackground.Height / 8000
        If Not IsNothing(ScreenBitmap) Then tsize += 32.0 * ScreenBitmap.Width * ScreenBitmap.Height / 8000
        For i As Integer = 0 To WindowCounter
            tsize += WindowList(i).GetMemorySize()
        Next
        Return CInt(tsize)
    End Function

    ''' <summary>
    ''' The screen is closed: its windows and bitmaps are let go.
    ''' </summary>
    Public Sub Dispose()
        For i As Integer = 0 To WindowCounter
            WindowList(i).Dispose()
            WindowList(i) = Nothing
            WindowPicture(i) = Nothing
        Next
        WindowCounter = -1
        ScreenBitmap = Nothing
    End Sub

    ''' <summary>
    ''' Turns a window's commands 3, 5 and 6 into the screen's return; True when one was found.
    ''' </summary>
    Protected Overridable Function TakeScreenCommand(ByVal w As WindowReturnClass, ByVal cs As ScreenReturnClass) As Boolean
        For c As Integer = 0 To w.Counter
            If w.CommandType(c) = 3 Then
                cs.NewScreen = w.CommandData(c)
                Return True
            End If
            If w.CommandType(c) = 5 Then
                cs.OpenPopUp = True
                cs.NewScreen = w.CommandData(c)
                Return True
            End If
            If w.CommandType(c) = 6 Then
                cs.ClosePopUp = True
                cs.NewScreen = 0
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The click goes to the topmost window strictly containing it, relative to that window. It
    ''' goes on down to the next window under the point only when the window neither asked for a
    ''' repaint nor gave a command nor set NoMouseClickBelow. b is 1 left, 2 right.
    ''' </summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) Then
                If y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    w = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                    If w.Flag Then WindowFlag(i) = True
                    If TakeScreenCommand(w, cs) Then Return cs
                    If w.Flag Then cs.flag = True
                    If w.Flag Or w.Counter > -1 Or w.NoMouseClickBelow Then Return cs
                End If
            End If
        Next
        Return cs
    End Function

    ''' <summary>
    ''' The button going up reaches every window (a drag may end outside the one it began in).
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As MouseButtons) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            w = WindowList(i).HandleMouseUp(x - WindowX(i), y - WindowY(i))
            If w.Flag Then
                WindowFlag(i) = True
                cs.flag = True
            End If
            If TakeScreenCommand(w, cs) Then Return cs
        Next
        Return cs
    End Function

    ''' <summary>
    ''' The move goes to the topmost window containing the point (edges included). A window showing
    ''' a mouse-over look that the pointer left has the look cleared.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            If x >= WindowX(i) And x <= WindowX(i) + WindowW(i) Then
                If y >= WindowY(i) And y <= WindowY(i) + WindowH(i) Then
                    w = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
                    If w.Flag Then WindowFlag(i) = True
                    If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(i) Then
                        ClearOverlaySpecificWindow(LastOverlayWindow)
                        cs.flag = True
                    End If
                    If w.Overlay Then LastOverlayWindow = WindowID(i)
                    If w.Flag Then cs.flag = True
                    Return cs
                End If
            End If
        Next
        If LastOverlayWindow > 0 Then
            ClearOverlaySpecificWindow(LastOverlayWindow)
            cs.flag = True
        End If
        Return cs
    End Function

    ''' <summary>
    ''' Clears the mouse-over look of the window with id tid and repaints it.
    ''' </summary>
    Public Sub ClearOverlaySpecificWindow(ByVal tid As Integer)
        Dim nr As Integer = GetNr(tid)
        If nr > -1 Then
            WindowList(nr).ClearOverlay()
            WindowFlag(nr) = True
        End If
        If LastOverlayWindow = tid Then LastOverlayWindow = 0
    End Sub

    ''' <summary>
    ''' Every window gets the key, the topmost first; a screen command of any window ends it. With
    ''' windows present the screen is repainted.
    ''' </summary>
    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        If WindowCounter = -1 Then Return cs
        For i As Integer = WindowCounter To 0 Step -1
            w = WindowList(i).HandleKeyPress(nr)
            If w.Flag Then WindowFlag(i) = True
            If TakeScreenCommand(w, cs) Then Return cs
        Next
        cs.flag = True
        Return cs
    End Function

    Public Overridable Function HandleKeyup(ByVal nr As Integer) As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            w = WindowList(i).HandleKeyup(nr)
            If w.Flag Then
                WindowFlag(i) = True
                cs.flag = True
            End If
            If TakeScreenCommand(w, cs) Then Return cs
        Next
        Return cs
    End Function

    ''' <summary>
    ''' Every window gets the tick; commands count only from a window that asks for a repaint.
    ''' </summary>
    Public Overridable Function HandleTimer() As ScreenReturnClass
        Dim cs As New ScreenReturnClass
        Dim w As WindowReturnClass
        For i As Integer = 0 To WindowCounter
            w = WindowList(i).handleTimer()
            If w.Flag Then
                WindowFlag(i) = True
                If TakeScreenCommand(w, cs) Then Return cs
                cs.flag = True
            End If
        Next
        Return cs
    End Function

    ''' <summary>
    ''' Clears EditObj's tooltip, then lets the topmost window under x, y set it (relative to the
    ''' window). A new tip is placed at this point.
    ''' </summary>
    Public Sub HandleTooltip(ByVal x As Integer, ByVal y As Integer)
        Dim oldtext As String = game.EditObj.TipText & ""
        Dim oldtitle As String = game.EditObj.TipTitle & ""
        game.EditObj.TipText = ""
        game.EditObj.TipTitle = ""
        game.EditObj.TipButton = False
        For i As Integer = WindowCounter To 0 Step -1
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) Then
                If y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    WindowList(i).HandleToolTip(x - WindowX(i), y - WindowY(i))
                    Exit For
                End If
            End If
        Next
        If oldtext <> game.EditObj.TipText & "" Or oldtitle <> game.EditObj.TipTitle & "" Then
            TipX = x
            TipY = y
        End If
    End Sub
End Class
