' Moves game files in and out of zip archives with SharpZipLib, copies directory trees, and offers
' lookups and edits over the shared game.Data state (areas, units, regimes, map hexes and
' landscape sprites). The import and export routines both map entry names against game.AppPath, so
' an archive written by ZipFileExport unpacks to the same relative places under UnzipImport. Unzip
' replaces a password-protected archive with the contents of its first entry, and keeps a
' temporary copy so a failed write can be rolled back. The remaining members scan game.Data
' counters linearly, return -1 or an empty string when nothing matches, and mutate units, regimes
' or hexes in place.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Writes every non-empty path in slist into a new archive at FileName, entries named relative
    ''' to game.AppPath with forward slashes. An existing file at FileName is overwritten by
    ''' File.Create.
    ''' </summary>
    Public Sub ZipFileExport(ByVal FileName As String, ByVal slist() As String)

        Dim crc As New ICSharpCode.SharpZipLib.Checksum.Crc32
        Dim filedata(1) As Byte

        Dim zips As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(System.IO.File.Create(FileName))
        Try
        zips.SetLevel(6)
        Dim i As Integer
        For i = 0 To slist.GetUpperBound(0)
            If slist(i).Length > 0 Then
                Dim fs As System.IO.FileStream = System.IO.File.OpenRead(slist(i))
                Try
                    ' Sizes the buffer to the whole file so the entry can be written in one call;
                    ' a zero-length file gives an empty array.
                    ReDim filedata(fs.Length - 1)
                    fs.Read(filedata, 0, filedata.Length)
                Catch
                    fs.Close()
                    Throw
                End Try
                Dim entryname As String = slist(i)
                entryname = entryname.Replace("\", "/")
                ' Stripping the application path with slashes already unified turns
                ' "C:\Game\maps\a.txt" into "maps/a.txt" when AppPath is "C:\Game\".
                entryname = entryname.Replace(game.apppath.Replace("\", "/"), "")
                Dim ev As New ICSharpCode.SharpZipLib.Zip.ZipEntry(entryname)

                ev.DateTime = DateTime.Now
                ev.Size = fs.Length
                fs.Close()
                ' The checksum must be reset per file, because the same Crc32 object is reused for
                ' every entry.
                crc.Reset()
                crc.Update(filedata)
                ev.Crc = crc.Value
                zips.PutNextEntry(ev)
                zips.Write(filedata, 0, filedata.Length)
            End If
        Next
        zips.Finish()
        Finally
            ' Close runs even if an entry fails, so the output file handle is released; the
            ' exception still propagates.
            zips.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors sourceDir into destDir, descending into subfolders only when fRecursive is set.
    ''' </summary>
    Public Sub RecursiveDirectoryCopy(ByVal sourceDir As String, ByVal destDir As String, _
     ByVal fRecursive As Boolean, ByVal overWrite As Boolean)

        Dim dirInfo As DirectoryInfo
        Dim fileInfo As FileInfo

        'Ensure source following back slash
        If Not sourceDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sourceDir += Path.DirectorySeparatorChar
        End If

        'Ensure dest following back slash
        If Not destDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            destDir += Path.DirectorySeparatorChar
        End If

        'Create destination dir if it's not exists
        dirInfo = New DirectoryInfo(destDir)
        If Not dirInfo.Exists Then
            dirInfo.Create()
        End If

        dirInfo = Nothing

        If fRecursive Then

            'Loop thru' sub dirs
            Dim subDirs() As String = Directory.GetDirectories(sourceDir)
            Dim subDir As String
            For Each subDir In subDirs

                Dim dir As DirectoryInfo = New DirectoryInfo(subDir)
                dirInfo = New DirectoryInfo(destDir & dir.Name)
                If Not dirInfo.Exists Then
                    dirInfo.Create()
                End If

                RecursiveDirectoryCopy(dir.FullName, dirInfo.FullName, _
                 fRecursive, overWrite)

                dir = Nothing
                dirInfo = Nothing
            Next

        End If

        'Loop thru' files
        Dim files() As String = Directory.GetFiles(sourceDir)
        Dim file As String
        For Each file In files

            Dim fi As FileInfo = New FileInfo(file)
            ' VB Replace swaps every occurrence of sourceDir in the path, giving the matching path
            ' under destDir.
            fileInfo = New FileInfo(Replace(file, sourceDir, destDir))


            ' Missing files are always copied. An existing file of different length is replaced
            ' only when overWrite is set, and one of equal length is left alone even if its
            ' content differs.
            If Not fileInfo.Exists Then
                fi.CopyTo(fileInfo.FullName, overWrite)
            ElseIf fi.Length <> fileInfo.Length AndAlso overWrite Then
                fi.CopyTo(fileInfo.FullName, overWrite)
            ElseIf fi.Length <> fileInfo.Length AndAlso Not (overWrite) Then
                Debug.WriteLine(fi.FullName & " Not copied.")
            End If

            fi = Nothing
            fileInfo = Nothing
        Next
    End Sub


    ''' <summary>
    ''' Extracts every entry of ZipFile under game.AppPath, redirecting the top-level "scenarios"
    ''' folder to game.ModScenariodir when that is set. Any failure to read the next entry ends the
    ''' import silently.
    ''' </summary>
    Public Sub UnzipImport(ByVal ZipFile As String)

        Dim stream As System.IO.FileStream
        Dim ZipStream As ICSharpCode.SharpZipLib.Zip.ZipInputStream = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(ZipFile))

        ' Declared with upper bound 4096, so the buffer holds 4097 bytes.
        Dim buffer(4096) As [Byte]
        Dim writer As System.IO.BinaryWriter
        Dim i As Integer
        Dim size As Integer
        Dim zipcontinue As Integer = 1
        Dim CurrentEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry
        Dim directoryname As String
        Dim entryname As String

        Dim exportdir As String
        exportdir = game.AppPath

        Try
        Do While zipcontinue = 1

            Try
                CurrentEntry = ZipStream.GetNextEntry
            Catch
                ZipStream.Close()
                zipcontinue = 0
                Exit Do
            End Try


            If IsNothing(CurrentEntry) Then
                zipcontinue = 0
                Exit Do
            End If

            ' Entries with absolute, drive-letter or dot-only path segments are skipped, so
            ' nothing is written outside AppPath.
            If Not IsRelativeEntryName(CurrentEntry.Name) Then
                Continue Do
            End If

            If CurrentEntry.IsFile Then
                ' The declared size only gates the copy loop. Reading continues until
                ' ZipStream.Read returns 0, so a 10000-byte entry is copied in chunks of up to
                ' 4097 bytes. An entry whose size is 0 or negative produces an empty file.
                size = CInt(CurrentEntry.Size)
                directoryname = System.IO.Path.GetDirectoryName(CurrentEntry.Name)
                ' GetDirectoryName returns just "scenarios" only for files sitting directly in
                ' that folder, so deeper subfolders are not redirected here.
                If game.ModScenariodir.Length > 0 And directoryname = "scenarios" Then
                    directoryname = game.ModScenariodir
                End If
                If directoryname.Length > 0 Then
                    entryname = exportdir & "/" & directoryname
                    If System.IO.Directory.Exists(entryname) = False Then
                        System.IO.Directory.CreateDirectory(entryname)
                    End If
                End If
                ' No separator is inserted between AppPath and the entry name, so the result is a
                ' proper path only when AppPath ends with a separator. The same holds for the
                ' "/scenarios/" match below.
                entryname = exportdir & CurrentEntry.Name
                entryname = entryname.Replace("\", "/")
                If game.ModScenariodir.Length > 0 Then
                    entryname = entryname.Replace("/scenarios/", "/" + game.ModScenariodir + "/")
                End If

                stream = New System.IO.FileStream(entryname, System.IO.FileMode.Create)
                Try
                writer = New System.IO.BinaryWriter(stream, System.Text.Encoding.ASCII)
                Do While (size > 0)
                    size = ZipStream.Read(buffer, 0, buffer.Length)
                    writer.Write(buffer, 0, size)
                Loop
                writer.Close()
                Finally
                    stream.Close()
                End Try
            ElseIf CurrentEntry.IsDirectory Then
                entryname = exportdir & CurrentEntry.Name
                entryname = entryname.Replace("\", "/")
                If (game.ModScenariodir.Length > 0) Then
                    entryname = entryname.Replace("/scenarios/", "/" + game.ModScenariodir + "/")
                End If
                System.IO.Directory.CreateDirectory(entryname)
            End If

        Loop
        Finally
            ZipStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a name only if it does not start with a slash, has no drive letter in its second
    ''' character, and contains no segment that is two or more dots after trimming. For example
    ''' "maps/a.txt" passes, while "../x" and "C:x" fail.
    ''' </summary>
    Private Shared Function IsRelativeEntryName(ByVal name As String) As Boolean
        If name Is Nothing Then Return False
        If name.StartsWith("/") Or name.StartsWith("\") Then Return False
        If name.Length > 1 AndAlso name.Chars(1) = ":"c Then Return False
        For Each part As String In name.Split("/"c, "\"c)
            Dim p As String = part.Trim()
            ' A single "." segment passes because Length > 1 excludes it, and it stays inside the
            ' target folder anyway.
            If p.Length > 1 AndAlso p.Trim("."c).Length = 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Replaces ZipFile with the decompressed bytes of its first entry, using the archive password.
    ''' Other entries are ignored.
    ''' </summary>
    Public Sub Unzip(ByVal ZipFile As String)

        GC.Collect()
        Dim stream As System.IO.FileStream
        Dim buffer(4096) As [Byte]
        Dim writer As System.IO.BinaryWriter
        Dim i As Integer
        Dim size As Integer
        Dim dir As String
        Dim tempzip As String
        dir = System.IO.Path.GetDirectoryName(ZipFile)
        ' The archive is copied to temp.txt beside it so ZipFile itself can be overwritten while
        ' the copy is being read. Any earlier temp.txt is deleted first because File.Copy refuses
        ' to overwrite.
        tempzip = dir + "/temp.txt"
        If System.IO.File.Exists(tempzip) Then System.IO.File.Delete(tempzip)
        System.IO.File.Copy(ZipFile, tempzip)

        Dim ZipStream As ICSharpCode.SharpZipLib.Zip.ZipInputStream = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(tempzip))
        ZipStream.Password = "<zip-password>"
        Dim CurrentEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry
        Try
            CurrentEntry = ZipStream.GetNextEntry
        Catch
            ZipStream.Close()
            System.IO.File.Delete(tempzip)
            Exit Sub
        End Try
        ' An unreadable or empty archive leaves ZipFile untouched and only removes the temporary
        ' copy.
        If IsNothing(CurrentEntry) Then
            ZipStream.Close()
            System.IO.File.Delete(tempzip)
            Exit Sub
        End If


        size = CInt(CurrentEntry.Size)
        Try
            stream = New System.IO.FileStream(ZipFile, System.IO.FileMode.Create)
            writer = New System.IO.BinaryWriter(stream, System.Text.Encoding.ASCII)
            Do While (size > 0)
                size = ZipStream.Read(buffer, 0, buffer.Length)
                writer.Write(buffer, 0, size)
            Loop
        Catch
            If stream IsNot Nothing Then stream.Close()
            ZipStream.Close()
            System.IO.File.Copy(tempzip, ZipFile, True)
            System.IO.File.Delete(tempzip)
            Throw
        End Try


        ZipStream.Close()
        writer.Close()
        stream.Close()
        ZipStream = Nothing
        writer = Nothing
        stream = Nothing
        System.IO.File.Delete(tempzip)
    End Sub

    Function CanUnitReceiveTransfer(ByVal unr As Integer, ByVal sftype As Integer, ByVal qty As Integer, ByVal ppl As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns the name of the first area whose Slot and Code both match. Slots outside 0..9 or
    ''' codes below 1 give "" without scanning.
    ''' </summary>
    Function GetAreaName(ByVal slot As Integer, ByVal code As Integer) As String
        Dim lp2 As Integer

        If slot < 0 Or slot > 9 Then Return ""
        If code < 1 Then Return ""

        For lp2 = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(lp2).Slot = slot And game.Data.AreaObj(lp2).Code = code Then Return game.Data.AreaObj(lp2).Name
        Next
        Return ""


    End Function

    ''' <summary>
    ''' Finds the first map unit whose linked historical unit carries ID hisID, returning its index
    ''' in UnitObj or -1. Units with Historical = -1 are skipped before HistoricalUnitObj is
    ''' indexed.
    ''' </summary>
    Function GetMapUnitByID(ByVal hisID As Integer) As Integer
        Dim j As Integer

        If hisID < 1 Then Return -1

        For j = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(j).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(j).Historical).ID = hisID Then Return j
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Matches on the historical index itself, unlike GetMapUnitByID, which compares the historical
    ''' unit's ID field.
    ''' </summary>
    Function GetUnitByHistorical(ByVal his As Integer) As Integer
        Dim lp2 As Integer
        If his < 0 Then Return -1

        For lp2 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(lp2).Historical = his Then Return lp2
        Next
        Return -1

    End Function

    Function GetAreaByID(ByVal areaID As Integer) As Integer
        Dim j As Integer

        If areaID < 1 Then Return -1

        For j = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(j).ID = areaID Then Return j
        Next


        Return -1
    End Function

    ''' <summary>
    ''' Unlike GetAreaName, this applies no range checks, so any Slot/Code pair is scanned.
    ''' </summary>
    Function GetAreaBySlot(ByVal Slot As Integer, ByVal Code As Integer) As Integer
        Dim i As Integer

        For i = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).Slot = Slot And game.Data.AreaObj(i).Code = Code Then Return i
        Next
        Return -1

    End Function

    ''' <summary>
    ''' The loop succeeds only at j equal to the area's Slot, so this tests whether the hex's
    ''' AreaCode for that slot equals the area's Code. Slots outside 0..9 always give False.
    ''' </summary>
    Function IsHexArea(ByVal x As Integer, ByVal y As Integer, ByVal area As Integer) As Boolean

        Dim j As Integer

        For j = 0 To 9
            If (game.Data.AreaObj(area).Slot = j And game.Data.AreaObj(area).Code = game.Data.MapObj(0).HexObj(x, y).AreaCode(j)) Then Return True
        Next
        Return False

    End Function

    ''' <summary>
    ''' Splits pts supply points among the current regime's non-predefined units placed on the given
    ''' map, weighted by each unit's unmet demand and reduced with distance.
    ''' </summary>
    Sub DisperseAirSupply(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal pts As Integer)

        ' Disperses a certain number of supply points (pts) to all FRIENDLY UNITS within range around hex x,y
        Dim lp As Integer
        Dim range As Integer
        Dim range2 As Integer
        Dim ReqSp As Integer
        Dim possupp As New SimpleList
        Dim id As Integer
        Dim reqsupp As Integer
        Dim totalsupply As Integer
        Dim xcur As Integer
        Dim ycur As Integer
        Dim mcur As Integer

        ' Fills game.EditObj.TempValue for the map, which the loop below reads per hex and
        ' compares against the same RuleVar(858) passed here.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.turn, CInt(game.Data.RuleVar(857)), 99, CInt(game.Data.RuleVar(858)), x, y, map, True, True, True, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

        For lp = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(lp).Regime = game.Data.turn Then
                If game.Data.UnitObj(lp).PreDef = -1 And game.Data.UnitObj(lp).X > -1 And game.Data.UnitObj(lp).Map = map Then
                    xcur = game.Data.UnitObj(lp).X
                    ycur = game.Data.UnitObj(lp).Y
                    mcur = game.Data.UnitObj(lp).Map

                    If game.EditObj.TempValue(mcur).Value(xcur, ycur) <= game.Data.RuleVar(858) Then
                        ' Demand is the unit's unmet incoming supply, plus its unmet outgoing
                        ' supply when it is an HQ, floored at zero.
                        reqsupp = game.Data.UnitObj(lp).SupplyInReq - game.Data.UnitObj(lp).SupplyIn
                        If game.Data.UnitObj(lp).IsHQ = True Then reqsupp += game.Data.UnitObj(lp).SupplyReq - game.Data.UnitObj(lp).SupplyOut
                        If 0 > reqsupp Then reqsupp = 0

                        ' Farther units get less. With limit 20, a value of 16 keeps 25%, 12 keeps
                        ' 50%, 6 keeps 75%, and 4 keeps all; a demand of 40 at value 12 becomes
                        ' 20.
                        If game.EditObj.TempValue(mcur).Value(xcur, ycur) >= game.Data.RuleVar(858) * 0.75 Then
                            reqsupp = CInt(reqsupp * 0.25)
                        ElseIf game.EditObj.TempValue(mcur).Value(xcur, ycur) >= game.Data.RuleVar(858) * 0.5 Then
                            reqsupp = CInt(reqsupp * 0.5)
                        ElseIf game.EditObj.TempValue(mcur).Value(xcur, ycur) >= game.Data.RuleVar(858) * 0.25 Then
                            reqsupp = CInt(reqsupp * 0.75)
                        End If

                        totalsupply += reqsupp
                        ' The scaled demand is stored as the entry's weight and read back as
                        ' Weight in the payout loop.
                        possupp.Add(lp, reqsupp, 0, 0, 0, 0, 0, True)

                    End If
                End If
            End If
        Next

        If possupp.Counter > -1 Then
            ' Each unit receives the same fraction of its weight, capped at 1 so no unit gets more
            ' than its demand. With pts 30 and total 60, prop is 0.5, so a unit weighted 20 gets
            ' CInt(20 * 0.5) = 10.
            Dim prop As Single = CSng(pts / totalsupply)
            If prop > 1 Then prop = 1

            For lp = 0 To possupp.Counter
                id = possupp.Id(lp)
                reqsupp = CInt(possupp.Weight(lp) * prop)
                ' Both the held supply and the received-this-turn counter rise by the same amount.
                game.Data.UnitObj(id).Supply += reqsupp
                game.Data.UnitObj(id).SupplyIn += reqsupp
            Next
        End If
    End Sub

    Sub RemoveAllActionCardofType(ByVal regnr As Integer, ByVal actcardnr As Integer)
        Dim kp As Integer

        ' Counting down means the indexes still to be visited lie below the removed one, so
        ' removals cannot make the loop skip a duplicate.
        For kp = (game.Data.RegimeObj(regnr).ActionCardCounter) To 0 Step -1
            If game.Data.RegimeObj(regnr).ActionCard(kp) = actcardnr Then
                game.Data.RegimeObj(regnr).RemoveActionCard(kp)
            End If
        Next
    End Sub

    Sub RemoveHistoryActionCard(ByVal regnr As Integer, ByVal actcardnr As Integer)
        Dim kp As Integer

        ' Walks backwards for the same reason as RemoveAllActionCardofType, removing every
        ' matching history entry.
        For kp = (game.Data.RegimeObj(regnr).ActionCardHistoryCounter) To 0 Step -1
            If game.Data.RegimeObj(regnr).ActionCardHistory(kp) = actcardnr Then
                game.Data.RegimeObj(regnr).RemoveActionCardHistory(kp)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves the resource at url to savename, skipping the save when a file of exactly the
    ''' response's content length already exists. Every exception is swallowed after the open
    ''' streams are closed.
    ''' </summary>
    Function DownloadFile(ByVal url As String, ByVal savename As String) As Integer
        Dim myResponse As System.Net.HttpWebResponse = Nothing
        Dim strm As System.IO.Stream = Nothing
        Dim fs As System.IO.FileStream = Nothing

        Try

            Dim myRequest As System.Net.HttpWebRequest = CType(Net.WebRequest.Create(url), System.Net.HttpWebRequest)
            ' The timeout is in milliseconds, so a server that is slow to respond makes the call
            ' give up quickly.
            myRequest.Timeout = 500
            myResponse = CType(myRequest.GetResponse, System.Net.HttpWebResponse)


            strm = myResponse.GetResponseStream

            If System.IO.File.Exists(savename) Then
                Try
                    Dim finfo5 As New System.IO.FileInfo(savename)
                    If finfo5.Length = myResponse.ContentLength Then
                        strm.Close()
                        myResponse.Close()
                        myRequest = Nothing
                        Exit Function
                    End If
                Catch Err As Exception
                End Try
            End If

            Dim bytebuffer(1000000) As Byte

            Dim bytesize As Integer
            Dim contentlength As Integer
            Dim readlimit As Integer

            ' Reads until the stream ends or the 1,000,001-byte buffer is full, whichever comes
            ' first, and then writes only the bytes actually read.
            contentlength = bytebuffer.Length
            bytesize = 0
            While contentlength > 0
                readlimit = strm.Read(bytebuffer, bytesize, contentlength)
                If readlimit = 0 Then Exit While
                bytesize = bytesize + readlimit
                contentlength = contentlength - readlimit
            End While


            fs = New System.IO.FileStream(savename, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            fs.Write(bytebuffer, 0, bytesize)
            strm.Close()
            fs.Close()
            myResponse.Close()
            myRequest = Nothing
        Catch Err As Exception
            If fs IsNot Nothing Then fs.Close()
            If strm IsNot Nothing Then strm.Close()
            If myResponse IsNot Nothing Then myResponse.Close()
        End Try

    End Function

    ''' <summary>
    ''' Re-rolls the sprite of every hex on every map whose sprite belongs to a random group, using
    ''' RandomizeHexLT. The loops include MapWidth and MapHeight themselves.
    ''' </summary>
    Sub randomizeLT()

        ' Seeds the VB Rnd generator from the system timer, so each run gives a different layout.
        Randomize()


        Dim MapNr As Integer
        Dim MapList As Integer
        Dim j As Integer
        Dim ltnr As Integer
        Dim sptyp As Integer
        Dim sprnd As Integer

        For MapNr = 0 To game.Data.MapCounter
            For j = 0 To game.Data.MapObj(MapNr).MapWidth
                For i = 0 To game.Data.MapObj(MapNr).MapHeight
                    ltnr = game.Data.MapObj(MapNr).HexObj(j, i).LandscapeType
                    sptyp = game.Data.MapObj(MapNr).HexObj(j, i).SpriteNr
                    If game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(sptyp) > 0 Then
                        sprnd = RandomizeHexLT(ltnr, sptyp)
                        game.Data.MapObj(MapNr).HexObj(j, i).SpriteNr = sprnd
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Single-hex version of randomizeLT, applying the same random-group test.
    ''' </summary>
    Sub RandomizeHex(ByVal ix As Integer, ByVal iy As Integer, ByVal imap As Integer)
        Dim ltnr As Integer
        Dim sptyp As Integer
        Dim sprnd As Integer

        ltnr = game.Data.MapObj(imap).HexObj(ix, iy).LandscapeType
        sptyp = game.Data.MapObj(imap).HexObj(ix, iy).SpriteNr
        If game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(sptyp) > 0 Then
            sprnd = RandomizeHexLT(ltnr, sptyp)
            game.Data.MapObj(imap).HexObj(ix, iy).SpriteNr = sprnd
        End If

    End Sub
    ''' <summary>
    ''' Counts the sprites sharing spnr's random group, then picks one uniformly in a second pass.
    ''' For a group of sprites 2, 5 and 7, numpos is 3; Rnd 0.5 gives Int(1.5) + 1 = 2, and sprite 5
    ''' is returned.
    ''' </summary>
    Function RandomizeHexLT(ByVal ltnr As Integer, ByVal spnr As Integer) As Integer
        ' takes a landscape type number and a sprite number; it then randomly finds a sprite number with the same
        ' random group.

        Dim numpos As Integer = 0
        For i = 0 To game.Data.LandscapeTypeObj(ltnr).BasicSpriteCounter
            If game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(i) = game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(spnr) Then
                numpos += 1
            End If
        Next
        ' spnr itself belongs to its group when it lies within BasicSpriteCounter, so numpos is at
        ' least 1 and the second pass reaches rndpick.
        Dim rndpick As Integer = CInt(Int(Rnd() * numpos) + 1)
        numpos = 0
        For i = 0 To game.Data.LandscapeTypeObj(ltnr).BasicSpriteCounter
            If game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(i) = game.Data.LandscapeTypeObj(ltnr).BasicSpriteRandom(spnr) Then
                numpos += 1
                If numpos = rndpick Then Return i
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns the first unit whose PreDef equals predefnr, or -1 when none does.
    ''' </summary>
    Function GetPreDef(ByVal predefnr As Integer) As Integer

        For j = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(j).PreDef = predefnr Then Return j
        Next

        Return -1

    End Function

End Class
