''' <summary>
''' A window of a screen. It draws its background and text on OwnBitmap and holds sub parts, each
''' at its place (SubPartX/Y/W/H) under the id AddSubPart returned. Ids stay valid while other parts
''' are removed; SubpartNr turns an id into the current index of the SubPart arrays. Paint gives the
''' window's picture: OwnBitmap with every part's bitmap on it, where flagged parts are repainted
''' first. Mouse areas (AddMouse) carry tooltips.
''' </summary>
Public MustInherit Class WindowClass
    Public game As GameClass
    Public formref As Form1
    Public OwnBitmap As Bitmap
    ''' <summary>
    ''' A copy of the background the window keeps for parts that need it below them.
    ''' </summary>
    Public BackBitmap As Bitmap
    ''' <summary>
    ''' The screen draws only the window's own rectangle of the picture, even when the picture is
    ''' larger than the place the window was given.
    ''' </summary>
    Public BlockBlit As Boolean
    Public NewGfx As Boolean
    ''' <summary>
    ''' Set by map windows: the arrow keys then scroll the map (HandleKeyPress).
    ''' </summary>
    Public mapframe As Boolean
    ''' <summary>
    ''' A window laid over another (a tab) takes its background from LowerWindow's OwnBitmap:
    ''' LowerRect is the part of that bitmap the tab covers (in the lower window's coordinates).
    ''' </summary>
    Public LowerWindow As WindowClass
    Public LowerRect As Rectangle

    Public SubPartList() As SubPartClass
    Public SubPartX() As Integer
    Public SubPartY() As Integer
    Public SubPartW() As Integer
    Public SubPartH() As Integer
    Public SubPartID() As Integer
    Public SubPartFlag() As Boolean
    Public SubPartCounter As Integer
    ''' <summary>
    ''' 1 when the part shows its mouse-over look (PaintOverlay) while the pointer is on it.
    ''' </summary>
    Dim SubPartOverlay() As Integer
    Dim SubPartIdCounter As Integer
    ''' <summary>
    ''' Id of the part whose mouse-over look is showing, 0 for none.
    ''' </summary>
    Dim OverlayPartId As Integer

    Public MouseRect() As Rectangle
    Public MouseTitle() As String
    Public MouseText() As String
    Public MouseData() As Integer
    Public MouseCounter As Integer

    Dim BackgroundStyle As Integer
    Dim ScreenBitmap As Bitmap
    Dim ScreenX As Integer
    Dim ScreenY As Integer
    Dim Picture As Bitmap

    ''' <summary>
    ''' twidth and theight give the window's size. tBackgroundSprite (a BitmapStore id, -1 for
    ''' none) is tiled over the window as its background. Without it, tBackgroundStyle 99 copies the
    ''' window's part of the screen's bitmap screenbitmap at sx, sy, and the other styles (-1, 8)
    ''' start empty for the window to draw on, or with LowerWindow's bitmap when it has one. tPopUp
    ''' is True for the pop-up message windows; it changes nothing here, nor do tFrameStyle,
    ''' tShowFrame, tTitle, tClearBack and tTransparent, which have the same value at every caller.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tBackgroundStyle As Integer, _
                   Optional ByVal tBackgroundSprite As Integer = -1, Optional ByVal tPopUp As Boolean = False, Optional ByVal tFrameStyle As Integer = 0, _
                   Optional ByVal tShowFrame As Boolean = True, Optional ByVal tTitle As String = "", Optional ByVal tClearBack As Boolean = True, _
                   Optional ByVal screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1, _
                   Optional ByVal tTransparent As Boolean = False)
        game = tGame
        If Not IsNothing(tGame) Then formref = tGame.FormRef
        BackgroundStyle = tBackgroundStyle
        ScreenBitmap = screenbitmap
        ScreenX = sx
        ScreenY = sy
        SubPartCounter = -1
        ReDim SubPartList(0)
        ReDim SubPartX(0)
        ReDim SubPartY(0)
        ReDim SubPartW(0)
        ReDim SubPartH(0)
        ReDim SubPartID(0)
        ReDim SubPartFlag(0)
        ReDim SubPartOverlay(0)
        ClearMouse()
        NewBackGroundAndClearAll(twidth, theight, tBackgroundSprite)
    End Sub

    ''' <summary>
    ''' Starts the window's drawing afresh: a new OwnBitmap of twidth by theight with the
    ''' background (the sprite tBackgroundSprite tiled over it, or else the window's own style),
    ''' and every part flagged to be repainted on it. The parts stay.
    ''' </summary>
    Public Sub NewBackGroundAndClearAll(ByVal twidth As Integer, ByVal theight As Integer, Optional ByVal tBackgroundSprite As Integer = -1)
        Dim g As Graphics
        If twidth < 1 Then twidth = 1
        If theight < 1 Then theight = 1
        OwnBitmap = New Bitmap(twidth, theight, Imaging.PixelFormat.Format32bppPArgb)
        If DrawMod.DPIx > 0 And DrawMod.DPIy > 0 Then OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        If tBackgroundSprite > -1 Then
            TileBitmap(g, BitmapStore.GetBitmap(tBackgroundSprite), twidth, theight)
        ElseIf BackgroundStyle = 99 And Not IsNothing(ScreenBitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(ScreenBitmap, New Rectangle(0, 0, twidth, theight), New Rectangle(ScreenX, ScreenY, twidth, theight), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        ElseIf Not IsNothing(LowerWindow) Then
            If Not IsNothing(LowerWindow.OwnBitmap) Then
                g.DrawImage(LowerWindow.OwnBitmap, New Rectangle(0, 0, twidth, theight), New Rectangle(LowerRect.X, LowerRect.Y, twidth, theight), GraphicsUnit.Pixel)
            End If
        End If
        g.Dispose()
        For i As Integer = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next
    End Sub

    ''' <summary>
    ''' Repeats bmp over the area from 0,0 to twidth, theight.
    ''' </summary>
    Friend Shared Sub TileBitmap(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal twidth As Integer, ByVal theight As Integer)
        If IsNothing(bmp) Then Exit Sub
        If bmp.Width < 1 Or bmp.Height < 1 Then Exit Sub
        Dim x, y As Integer
        y = 0
        Do While y < theight
            x = 0
            Do While x < twidth
                g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
                x += bmp.Width
            Loop
            y += bmp.Height
        Loop
    End Sub

    ''' <summary>
    ''' Places tpart at x, y with size w by h and returns its id (from 1 up; 0 is never an id).
    ''' tOverlay 1 shows the part's mouse-over look while the pointer is on it.
    ''' </summary>
    Public Function AddSubPart(ByVal tpart As SubPartClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal tOverlay As Integer = 0) As Integer
        SubPartCounter += 1
        SubPartIdCounter += 1
        ReDim Preserve SubPartList(SubPartCounter)
        ReDim Preserve SubPartX(SubPartCounter)
        ReDim Preserve SubPartY(SubPartCounter)
        ReDim Preserve SubPartW(SubPartCounter)
        ReDim Preserve SubPartH(SubPartCounter)
        ReDim Preserve SubPartID(SubPartCounter)
        ReDim Preserve SubPartFlag(SubPartCounter)
        ReDim Preserve SubPartOverlay(SubPartCounter)
        SubPartList(SubPartCounter) = tpart
        SubPartX(SubPartCounter) = x
        SubPartY(SubPartCounter) = y
        SubPartW(SubPartCounter) = w
        SubPartH(SubPartCounter) = h
        SubPartID(SubPartCounter) = SubPartIdCounter
        SubPartFlag(SubPartCounter) = True
        SubPartOverlay(SubPartCounter) = tOverlay
        Return SubPartIdCounter
    End Function

    ''' <summary>
    ''' Removes the part with id tid; the other parts keep their ids. An unknown id does nothing.
    ''' </summary>
    Public Sub RemoveSubPart(ByVal tid As Integer)
        Dim nr As Integer = SubpartNr(tid)
        If nr = -1 Then Exit Sub
        If OverlayPartId = tid Then OverlayPartId = 0
        For i As Integer = nr To SubPartCounter - 1
            SubPartList(i) = SubPartList(i + 1)
            SubPartX(i) = SubPartX(i + 1)
            SubPartY(i) = SubPartY(i + 1)
            SubPartW(i) = SubPartW(i + 1)
            SubPartH(i) = SubPartH(i + 1)
            SubPartID(i) = SubPartID(i + 1)
            SubPartFlag(i) = SubPartFlag(i + 1)
            SubPartOverlay(i) = SubPartOverlay(i + 1)
        Next
        SubPartList(SubPartCounter) = Nothing
        SubPartCounter -= 1
    End Sub

    ''' <summary>
    ''' The current index of the part with id tid, or -1 when there is none.
    ''' </summary>
    Public Function SubpartNr(ByVal id As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If SubPartID(i) = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Takes the part's current bitmap as it is, without asking the part to paint again.
    ''' </summary>
    Public Sub PaintCurrentBitmap(ByVal tid As Integer)
        Dim nr As Integer = SubpartNr(tid)
        If nr > -1 Then SubPartFlag(nr) = False
    End Sub

    ''' <summary>
    ''' The window's picture: OwnBitmap with each part's bitmap drawn at its place. Flagged parts
    ''' paint first (in their mouse-over look when the pointer is on them).
    ''' </summary>
    Public Overridable Function Paint() As Bitmap
        Dim g As Graphics
        Dim bmp As Bitmap
        If IsNothing(Picture) OrElse Picture.Width <> OwnBitmap.Width OrElse Picture.Height <> OwnBitmap.Height Then
            Picture = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            If DrawMod.DPIx > 0 And DrawMod.DPIy > 0 Then Picture.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        End If
        g = Graphics.FromImage(Picture)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        g.DrawImage(OwnBitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        For i As Integer = 0 To SubPartCounter
            If SubPartFlag(i) Or IsNothing(SubPartList(i).OwnBitmap) Then
                If OverlayPartId > 0 And SubPartID(i) = OverlayPartId Then
                    bmp = SubPartList(i).PaintOverlay()
                Else
                    bmp = SubPartList(i).Paint()
                End If
                SubPartFlag(i) = False
            Else
                bmp = SubPartList(i).OwnBitmap
            End If
            If Not IsNothing(bmp) Then
                g.DrawImage(bmp, New Rectangle(SubPartX(i), SubPartY(i), bmp.Width, bmp.Height), New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
            End If
        Next
        g.Dispose()
        Return Picture
    End Function

    ''' <summary>
    ''' Adds a mouse area: the tooltip ttitle / ttext shows while the pointer is in trect, and
    ''' tdata is the window's own value for the area (above 0 marks a tip of a button).
    ''' </summary>
    Public Sub AddMouse(ByVal trect As Rectangle, ByVal ttitle As String, ByVal ttext As String, Optional ByVal tdata As Integer = 0)
        MouseCounter += 1
        ReDim Preserve MouseRect(MouseCounter)
        ReDim Preserve MouseTitle(MouseCounter)
        ReDim Preserve MouseText(MouseCounter)
        ReDim Preserve MouseData(MouseCounter)
        MouseRect(MouseCounter) = trect
        MouseTitle(MouseCounter) = ttitle
        MouseText(MouseCounter) = ttext
        MouseData(MouseCounter) = tdata
    End Sub

    Public Sub ClearMouse()
        MouseCounter = -1
        ReDim MouseRect(0)
        ReDim MouseTitle(0)
        ReDim MouseText(0)
        ReDim MouseData(0)
    End Sub

    ''' <summary>
    ''' Sets the tooltip for the point x, y of the window: the first mouse area holding it, else the
    ''' Descript of the part under it. The screen has cleared the tip before.
    ''' </summary>
    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > 0 Then game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                    If Len(SubPartList(i).Descript) > 0 Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(i).Descript
                    End If
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Passes the click to the part under it, in the part's own coordinates, and repaints that part.
    ''' </summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wrc As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                    SubPartFlag(i) = True
                    wrc.SetFlag(True)
                    Return wrc
                End If
            End If
        Next
        Return wrc
    End Function

    ''' <summary>
    ''' Ends drags: every part hears the button going up (relative to itself); a part that ends one
    ''' is repainted.
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim wrc As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            If SubPartList(i).HandleMouseUp(x - SubPartX(i), y - SubPartY(i)) > -1 Then
                SubPartFlag(i) = True
                wrc.SetFlag(True)
            End If
        Next
        Return wrc
    End Function

    ''' <summary>
    ''' Follows drags in the parts, and shows the mouse-over look of the part under the pointer
    ''' (Overlay in the return tells the screen one is showing).
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim wrc As New WindowReturnClass
        Dim overid As Integer = 0
        Dim nr As Integer
        For i As Integer = 0 To SubPartCounter
            If SubPartList(i).MouseMove(x - SubPartX(i), y - SubPartY(i)) Then
                SubPartFlag(i) = True
                wrc.SetFlag(True)
            End If
            If overid = 0 And SubPartOverlay(i) = 1 Then
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        overid = SubPartID(i)
                    End If
                End If
            End If
        Next
        If overid <> OverlayPartId Then
            nr = SubpartNr(OverlayPartId)
            If nr > -1 Then SubPartFlag(nr) = True
            OverlayPartId = overid
            nr = SubpartNr(OverlayPartId)
            If nr > -1 Then SubPartFlag(nr) = True
            wrc.SetFlag(True)
        End If
        If OverlayPartId > 0 Then wrc.SetOverlay(True)
        Return wrc
    End Function

    ''' <summary>
    ''' Drops the mouse-over look (the pointer has left the window). Returns True when one showed.
    ''' </summary>
    Public Function ClearOverlay() As Boolean
        Dim nr As Integer = SubpartNr(OverlayPartId)
        OverlayPartId = 0
        If nr > -1 Then
            SubPartFlag(nr) = True
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' In a map window (mapframe) the arrow keys scroll the map by two hexes (the corner stays on
    ''' an even column and row), kept within the map by SetCornerXY. nr is the key code.
    ''' </summary>
    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim wrc As New WindowReturnClass
        If mapframe Then
            Dim oldx As Integer = game.CornerX
            Dim oldy As Integer = game.CornerY
            If nr = Keys.Left Then game.CornerX -= 2
            If nr = Keys.Right Then game.CornerX += 2
            If nr = Keys.Up Then game.CornerY -= 2
            If nr = Keys.Down Then game.CornerY += 2
            If oldx <> game.CornerX Or oldy <> game.CornerY Then
                game.HandyFunctionsObj.SetCornerXY()
                For i As Integer = 0 To SubPartCounter
                    SubPartFlag(i) = True
                Next
                wrc.SetFlag(True)
            End If
        End If
        Return wrc
    End Function

    Public Overridable Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function handleTimer() As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' The selected unit when it is one of the regime on turn, else -1: the unit a bottom panel of
    ''' the play screen works on.
    ''' </summary>
    Protected Function OwnSelectedUnit() As Integer
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return -1
        Return unr
    End Function

    ''' <summary>
    ''' Redraws the window from the game's state; here every part repaints.
    ''' </summary>
    Public Overridable Sub DoRefresh()
        For i As Integer = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next
    End Sub

    ''' <summary>
    ''' Estimate in thousands of bytes of the window's bitmaps (32 bits a pixel).
    ''' </summary>
    Public Function GetMemorySize() As Integer
        Dim tsize As Double = 0
        If Not IsNothing(OwnBitmap) Then tsize += 32.0 * OwnBitmap.Width * OwnBitmap.Height / 8000
        If Not IsNothing(Picture) Then tsize += 32.0 * Picture.Width * Picture.Height / 8000
        For i As Integer = 0 To SubPartCounter
            If Not IsNothing(SubPartList(i).OwnBitmap) Then tsize += 32.0 * SubPartList(i).OwnBitmap.Width * SubPartList(i).OwnBitmap.Height / 8000
        Next
        Return CInt(tsize)
    End Function

    ''' <summary>
    ''' The screen is closed: the window lets go of its parts.
    ''' </summary>
    Public Sub Dispose()
        For i As Integer = 0 To SubPartCounter
            SubPartList(i) = Nothing
        Next
        SubPartCounter = -1
        Picture = Nothing
    End Sub
End Class
