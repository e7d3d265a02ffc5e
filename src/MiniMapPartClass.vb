''' <summary>
''' The whole selected map shrunk into the part, drawn by game.CustomBitmapObj.MakeMiniMap (square
''' cells, the map centred along the longer side). A click centres the main map on the hex clicked.
''' </summary>
Public Class MiniMapPartClass
    Inherits SubPartClass

    Dim game As GameClass
    Dim AlsoUnits As Boolean
    Dim RealHex As Boolean
    Dim AlsoShading As Boolean
    Dim MarkX As Integer
    Dim MarkY As Integer
    Dim HumanPlayer As Integer

    ''' <summary>
    ''' tAlsoUnits, tRealHex, tAlsoShading and tHumanPlayer are handed to MakeMiniMap. tMarkX, tMarkY
    ''' (-1 for none) is a hex outlined on the minimap. tMapLevel is 0 at every caller.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal tAlsoUnits As Boolean, ByVal twidth As Integer, ByVal theight As Integer, _
                   Optional ByVal tRealHex As Boolean = False, Optional ByVal tAlsoShading As Boolean = True, Optional ByVal tMarkX As Integer = -1, _
                   Optional ByVal tMarkY As Integer = -1, Optional ByVal tMapLevel As Integer = 0, Optional ByVal tHumanPlayer As Integer = -1)
        MyBase.New(twidth, theight)
        game = tgame
        AlsoUnits = tAlsoUnits
        RealHex = tRealHex
        AlsoShading = tAlsoShading
        MarkX = tMarkX
        MarkY = tMarkY
        HumanPlayer = tHumanPlayer
    End Sub

    ''' <summary>
    ''' MakeMiniMap's cell: its square size and the offset that centres the map.
    ''' </summary>
    Private Sub CellSize(ByRef cell As Single, ByRef offsetx As Single, ByRef offsety As Single)
        Dim map As Integer = game.EditObj.MapSelected
        Dim cw As Single = OwnBitmap.Width / (game.Data.MapObj(map).MapWidth + 1)
        Dim ch As Single = OwnBitmap.Height / (game.Data.MapObj(map).MapHeight + 1)
        offsetx = 0
        offsety = 0
        If cw > ch Then
            offsetx = CInt(OwnBitmap.Width / 2 - (ch / cw) * (OwnBitmap.Width / 2))
            cw = ch
        End If
        If ch > cw Then
            offsety = CInt(OwnBitmap.Height / 2 - (cw / ch) * (OwnBitmap.Height / 2))
            ch = cw
        End If
        cell = cw
    End Sub

    Public Overrides Function Paint() As Bitmap
        game.CustomBitmapObj.MakeMiniMap(OwnBitmap, OwnBitmap.Width, OwnBitmap.Height, AlsoUnits, RealHex, AlsoShading, False, HumanPlayer, False)
        If MarkX > -1 And MarkY > -1 Then
            Dim cell, offsetx, offsety As Single
            CellSize(cell, offsetx, offsety)
            Dim g As Graphics = Graphics.FromImage(OwnBitmap)
            g.DrawRectangle(Pens.White, MarkX * cell + offsetx, MarkY * cell + offsety - cell / 2, Math.Max(2, cell), Math.Max(2, cell))
            g.Dispose()
        End If
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Centres the main map on the hex under x, y and selects it; returns -1.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim map As Integer = game.EditObj.MapSelected
        Dim cell, offsetx, offsety As Single
        CellSize(cell, offsetx, offsety)
        If cell <= 0 Then Return -1
        Dim hx As Integer = Int((x - offsetx) / cell)
        Dim hy As Integer = Int((y - offsety + cell / 2) / cell)
        If hx < 0 Then hx = 0
        If hy < 0 Then hy = 0
        If hx > game.Data.MapObj(map).MapWidth Then hx = game.Data.MapObj(map).MapWidth
        If hy > game.Data.MapObj(map).MapHeight Then hy = game.Data.MapObj(map).MapHeight
        game.HandyFunctionsObj.CenterOnXY(hx, hy)
        Return -1
    End Function
End Class
