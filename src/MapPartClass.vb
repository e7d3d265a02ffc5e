''' <summary>
''' The hex map, drawn from the corner hex game.CornerX, CornerY of the selected map. Columns are
''' hex-width steps apart (27, 53, 106 at zoom -1, 0, 1) and rows hex-height steps (24, 48, 96);
''' odd columns sit half a row lower. Each hex is drawn by game.CustomBitmapObj.DrawHex.
''' </summary>
Public Class MapPartClass
    Inherits SubPartClass

    Dim game As GameClass
    Dim WholeMap As Boolean
    ''' <summary>
    ''' The zoom the part draws at, or -2 to follow game.EditObj.Zoom.
    ''' </summary>
    Dim ZoomLevel As Integer

    ''' <summary>
    ''' tWholeMap is set for a picture of the whole map (saved as a file): it is drawn from hex 0,0
    ''' whatever the view's corner. tZoomLevel -2 follows the game's zoom.
    ''' </summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer, ByVal tgame As GameClass, ByVal tWholeMap As Boolean, ByVal tZoomLevel As Integer)
        MyBase.New(twidth, theight)
        game = tgame
        WholeMap = tWholeMap
        ZoomLevel = tZoomLevel
    End Sub

    Private Function CurrentZoom() As Integer
        If ZoomLevel = -2 Then Return game.EditObj.Zoom
        Return ZoomLevel
    End Function

    ''' <summary>
    ''' Column step, row height and hex width in pixels at the current zoom.
    ''' </summary>
    Private Sub HexSize(ByRef stepx As Integer, ByRef rowh As Integer, ByRef hexw As Integer)
        Select Case CurrentZoom()
            Case -1
                stepx = 27 : rowh = 24 : hexw = 32
            Case 1
                stepx = 106 : rowh = 96 : hexw = 128
            Case Else
                stepx = 53 : rowh = 48 : hexw = 64
        End Select
    End Sub

    ''' <summary>
    ''' The pixel position in the part of the top-left corner of hex x, y.
    ''' </summary>
    Private Function HexPosition(ByVal x As Integer, ByVal y As Integer) As Point
        Dim stepx, rowh, hexw As Integer
        HexSize(stepx, rowh, hexw)
        Dim px As Integer = (x - CornerX()) * stepx
        Dim py As Integer = (y - CornerY()) * rowh
        If (x + 10) Mod 2 > 0 Then py += rowh \ 2
        Return New Point(px, py)
    End Function

    Private Function CornerX() As Integer
        If WholeMap Then Return 0
        Return game.CornerX
    End Function

    Private Function CornerY() As Integer
        If WholeMap Then Return 0
        Return game.CornerY
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim stepx, rowh, hexw As Integer
        Dim map As Integer = game.EditObj.MapSelected
        HexSize(stepx, rowh, hexw)
        g.Clear(Color.Black)
        If map >= 0 And map <= game.Data.MapCounter Then
            Dim lastx As Integer = Math.Min(game.Data.MapObj(map).MapWidth, CornerX() + OwnBitmap.Width \ stepx + 1)
            Dim lasty As Integer = Math.Min(game.Data.MapObj(map).MapHeight, CornerY() + OwnBitmap.Height \ rowh + 1)
            For x As Integer = Math.Max(0, CornerX()) To lastx
                For y As Integer = Math.Max(0, CornerY()) To lasty
                    PaintCoordinate(g, x, y, map, 255)
                Next
            Next
        End If
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Draws hex x, y of map tmap at its place, on toG or on the part's own bitmap.
    ''' </summary>
    Public Overrides Sub PaintCoordinate(ByVal toG As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal tmap As Integer, ByVal talpha As Integer)
        ' No hex is selected yet (-1) when the first click repaints the old selection.
        If x < 0 Or y < 0 Then Exit Sub
        Dim g As Graphics = toG
        If IsNothing(toG) Then g = Graphics.FromImage(OwnBitmap)
        Dim p As Point = HexPosition(x, y)
        game.CustomBitmapObj.DrawHex(x, y, tmap, True, True, True, g, p.X, p.Y, talpha, game.Data.Turn, False)
        If IsNothing(toG) Then g.Dispose()
    End Sub

    ''' <summary>
    ''' The hex under the pixel x, y of the part: the hex whose centre is nearest (onmap False when
    ''' that hex lies outside the map).
    ''' </summary>
    Public Overrides Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim stepx, rowh, hexw As Integer
        Dim tcoord As New Coordinate
        Dim best As Double = Double.MaxValue
        HexSize(stepx, rowh, hexw)
        Dim col As Integer = CornerX() + CInt(Math.Floor(x / stepx))
        Dim row As Integer = CornerY() + CInt(Math.Floor(y / rowh))
        For cx As Integer = col - 1 To col + 1
            For cy As Integer = row - 1 To row + 1
                Dim p As Point = HexPosition(cx, cy)
                Dim dx As Double = x - (p.X + hexw / 2)
                Dim dy As Double = y - (p.Y + rowh / 2)
                If dx * dx + dy * dy < best Then
                    best = dx * dx + dy * dy
                    tcoord.x = cx
                    tcoord.y = cy
                End If
            Next
        Next
        tcoord.map = game.EditObj.MapSelected
        tcoord.onmap = False
        If tcoord.map >= 0 And tcoord.map <= game.Data.MapCounter Then
            If tcoord.x >= 0 And tcoord.y >= 0 And tcoord.x <= game.Data.MapObj(tcoord.map).MapWidth And tcoord.y <= game.Data.MapObj(tcoord.map).MapHeight Then
                tcoord.onmap = True
            End If
        End If
        Return tcoord
    End Function
End Class
