Imports System.IO

''' <summary>
''' The sprite store. Every graphics file the game draws is loaded once and handed out by an
''' Integer id, kept in GameClass fields and in the data classes. File names are relative to the
''' graphics folder beside the program ("systemgraphics/trans.bmp").
''' Id 0 is never handed out, so an id above 0 always means a loaded sprite. Counter is the
''' highest id in use; slots of removed sprites keep an empty file name until AddFile reuses them.
''' A file asked for again (same name, same flags) gets the id it already has, and the store
''' counts its holders: RemoveBitmapNr frees the sprite when the last holder gives it back.
''' IsSystem marks the program's own graphics (GameClass): they stay when a scenario's graphics
''' are flagged for deletion, and a scenario's SystemGfx folder can replace them.
''' IsBig marks sprites drawn at every map zoom: the file holds the zoom 1 (big) picture, and the
''' store keeps it at half size for zoom 0 and at a quarter for zoom -1 (106, 53 and 27 pixels
''' wide for a hex).
''' </summary>
Public Module BitmapStore
    Public Counter As Integer
    Public tmpFileName() As String = {""}
    Public tmpIsSystem() As Boolean = {False}
    Public tmpIsBig() As Boolean = {False}
    Dim tmpOriginalFileName() As String = {""}
    Dim tmpHolders() As Integer = {0}
    Dim tmpFlagged() As Boolean = {False}
    Dim tmpBitmap() As Bitmap = {Nothing}
    Dim tmpBitmapNormal() As Bitmap = {Nothing}
    Dim tmpBitmapSmall() As Bitmap = {Nothing}

    ''' <summary>
    ''' The graphics folder beside the program file, ending in a separator.
    ''' </summary>
    Private Function GraphicsPath() As String
        Return System.IO.Path.GetDirectoryName(GetType(GameClass).Assembly.Location) & "/graphics/"
    End Function

    ''' <summary>
    ''' Returns the id of filename, loading it into a new slot unless it is already in the store
    ''' with the same flags.
    ''' </summary>
    Public Function AddFile(ByVal filename As String, ByVal IsSystem As Boolean, ByVal IsBig As Boolean) As Integer
        Dim nr As Integer
        For nr = 1 To Counter
            If tmpHolders(nr) > 0 Or tmpFlagged(nr) Then
                If tmpOriginalFileName(nr) = filename And tmpIsSystem(nr) = IsSystem And tmpIsBig(nr) = IsBig Then
                    If tmpFlagged(nr) Then
                        tmpFlagged(nr) = False
                        tmpHolders(nr) = 0
                    End If
                    tmpHolders(nr) += 1
                    Return nr
                End If
            End If
        Next
        For nr = 1 To Counter
            If tmpHolders(nr) = 0 And Not tmpFlagged(nr) Then Exit For
        Next
        If nr > Counter Then
            Counter = nr
            ReDim Preserve tmpFileName(Counter)
            ReDim Preserve tmpIsSystem(Counter)
            ReDim Preserve tmpIsBig(Counter)
            ReDim Preserve tmpOriginalFileName(Counter)
            ReDim Preserve tmpHolders(Counter)
            ReDim Preserve tmpFlagged(Counter)
            ReDim Preserve tmpBitmap(Counter)
            ReDim Preserve tmpBitmapNormal(Counter)
            ReDim Preserve tmpBitmapSmall(Counter)
        End If
        tmpIsSystem(nr) = IsSystem
        tmpIsBig(nr) = IsBig
        tmpOriginalFileName(nr) = filename
        tmpHolders(nr) = 1
        tmpFlagged(nr) = False
        LoadSlot(nr, filename)
        Return nr
    End Function

    ''' <summary>
    ''' Puts filename in the place of sprite nr and returns the id the caller must keep. With
    ''' InPlace, or when the caller is nr's only holder, or when filename is the file nr already
    ''' shows, slot nr itself is reloaded and nr comes back. Otherwise the caller gives nr back and
    ''' gets the id of filename. An id of 0 or below gets a fresh AddFile.
    ''' </summary>
    Public Function ReloadFile(ByVal nr As Integer, ByVal filename As String, ByVal IsSystem As Boolean, ByVal IsBig As Boolean, ByVal InPlace As Boolean) As Integer
        If nr <= 0 Or nr > Counter Then
            Return AddFile(filename, IsSystem, IsBig)
        End If
        If tmpHolders(nr) = 0 And Not tmpFlagged(nr) Then
            Return AddFile(filename, IsSystem, IsBig)
        End If
        If tmpFlagged(nr) Then
            ' Asked for again while the graphics reload: the caller holds it now.
            tmpFlagged(nr) = False
            tmpHolders(nr) = 1
        End If
        If InPlace Or tmpHolders(nr) <= 1 Or tmpFileName(nr) = filename Then
            tmpIsSystem(nr) = IsSystem
            tmpIsBig(nr) = IsBig
            If Not InPlace Then tmpOriginalFileName(nr) = filename
            LoadSlot(nr, filename)
            Return nr
        End If
        RemoveBitmapNr(nr)
        Return AddFile(filename, IsSystem, IsBig)
    End Function

    ''' <summary>
    ''' One holder gives sprite nr back; the last one frees it. Ids of 0 or below are ignored.
    ''' </summary>
    Public Sub RemoveBitmapNr(ByVal nr As Integer)
        If nr <= 0 Or nr > Counter Then Exit Sub
        If tmpHolders(nr) > 0 Then tmpHolders(nr) -= 1
        If tmpHolders(nr) = 0 And Not tmpFlagged(nr) Then FreeSlot(nr)
    End Sub

    ''' <summary>
    ''' The bitmap of sprite nr; zoom picks the size of an IsBig sprite (1 big, 0 normal, -1
    ''' small). Other sprites have one size only.
    ''' </summary>
    Public Function GetBitmap(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Bitmap
        If tmpIsBig(nr) Then
            If zoom = 0 Then Return tmpBitmapNormal(nr)
            If zoom < 0 Then Return tmpBitmapSmall(nr)
        End If
        Return tmpBitmap(nr)
    End Function

    Public Function GetWidth(ByVal nr As Integer, ByVal zoom As Integer) As Integer
        Return GetBitmap(nr, zoom).Width
    End Function

    Public Function Getheight(ByVal nr As Integer, ByVal zoom As Integer) As Integer
        Return GetBitmap(nr, zoom).Height
    End Function

    ''' <summary>
    ''' Marks every sprite but the system graphics for deletion. Loading a scenario's graphics
    ''' then asks for its files again (AddFile clears the mark and counts the holders anew), and
    ''' DeleteFlaggedBitmaps frees whatever nobody asked for.
    ''' </summary>
    Public Sub FlagForDelete()
        Dim nr As Integer
        For nr = 1 To Counter
            If tmpHolders(nr) > 0 And Not tmpIsSystem(nr) Then
                tmpFlagged(nr) = True
                tmpHolders(nr) = 0
            End If
        Next
    End Sub

    Public Sub DeleteFlaggedBitmaps()
        Dim nr As Integer
        For nr = 1 To Counter
            If tmpFlagged(nr) Then
                tmpFlagged(nr) = False
                FreeSlot(nr)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives every sprite that an event pointed at another file (see ReloadFile with InPlace)
    ''' its own file back, as when a new scenario starts.
    ''' </summary>
    Public Sub ReloadSomeGfx()
        Dim nr As Integer
        For nr = 1 To Counter
            If tmpHolders(nr) > 0 Or tmpFlagged(nr) Then
                If tmpFileName(nr) <> tmpOriginalFileName(nr) Then LoadSlot(nr, tmpOriginalFileName(nr))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the system graphics for a scenario. systemgfx names a folder in the graphics
    ''' folder that holds replacements for files of the systemgraphics folder: a system sprite
    ''' whose file has a replacement there shows it, every other one its own file. An empty
    ''' systemgfx gives all system sprites their own files.
    ''' </summary>
    Public Sub ReloadSystemGraphics(ByVal systemgfx As String)
        Dim nr As Integer
        Dim replacement As String
        For nr = 1 To Counter
            If tmpIsSystem(nr) And tmpHolders(nr) > 0 Then
                replacement = tmpOriginalFileName(nr)
                If Len(systemgfx) > 0 And replacement.StartsWith("systemgraphics/") Then
                    replacement = systemgfx & "/" & replacement.Substring(Len("systemgraphics/"))
                    If Not File.Exists(GraphicsPath() & replacement) Then replacement = tmpOriginalFileName(nr)
                End If
                If replacement <> tmpFileName(nr) Then LoadSlot(nr, replacement)
            End If
        Next
    End Sub

    Private Sub LoadSlot(ByVal nr As Integer, ByVal filename As String)
        Dim loaded As Bitmap
        Dim fs As FileStream
        Dim img As Image
        fs = New FileStream(GraphicsPath() & filename.Replace("\", "/"), FileMode.Open, FileAccess.Read)
        img = Image.FromStream(fs)
        loaded = CopyBitmap(img, img.Width, img.Height)
        img.Dispose()
        fs.Close()
        ReleaseSlot(nr)
        tmpFileName(nr) = filename
        tmpBitmap(nr) = loaded
        If tmpIsBig(nr) Then
            tmpBitmapNormal(nr) = CopyBitmap(loaded, CInt(Math.Ceiling(loaded.Width / 2)), CInt(Math.Ceiling(loaded.Height / 2)))
            tmpBitmapSmall(nr) = CopyBitmap(loaded, CInt(Math.Ceiling(loaded.Width / 4)), CInt(Math.Ceiling(loaded.Height / 4)))
        End If
    End Sub

    ''' <summary>
    ''' A 32-bit copy of img at w by h with the screen resolution, so that the file is not kept
    ''' open and every sprite draws alike.
    ''' </summary>
    Private Function CopyBitmap(ByVal img As Image, ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
        Dim g As Graphics
        bmp.SetResolution(DPIx, DPIy)
        g = Graphics.FromImage(bmp)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.DrawImage(img, New Rectangle(0, 0, w, h), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel)
        g.Dispose()
        Return bmp
    End Function

    Private Sub FreeSlot(ByVal nr As Integer)
        ReleaseSlot(nr)
        tmpHolders(nr) = 0
        tmpFileName(nr) = ""
        tmpOriginalFileName(nr) = ""
        tmpIsSystem(nr) = False
        tmpIsBig(nr) = False
    End Sub

    ''' <summary>
    ''' Lets go of the slot's bitmaps. They are not disposed: a window may still hold one it got
    ''' from GetBitmap, so they go when nothing uses them any more.
    ''' </summary>
    Private Sub ReleaseSlot(ByVal nr As Integer)
        tmpBitmap(nr) = Nothing
        tmpBitmapNormal(nr) = Nothing
        tmpBitmapSmall(nr) = Nothing
    End Sub
End Module
