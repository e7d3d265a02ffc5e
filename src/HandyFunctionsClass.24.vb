' Loads a saved scenario into a fresh GameClass and carries selected state over from the running
' game before swapping the new data in as the live game. Player settings such as passwords, AI
' flags, production bonus, research points, game slots and display toggles are saved into local
' arrays first and written back after the swap. Depending on per-regime flags, research fields,
' historical units and field units are also copied across. Moved units are placed on the
' best-scoring hex of the new map, and their HQ links are rebuilt through TempOldNr, which holds
' each copy's old unit index. The bitmap helpers write images as PNG, JPEG or BMP, creating any
' missing parent folders first.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.math
Partial Public Class HandyFunctionsclass
    ''' <summary>
    ''' Preconditions: game.Data.LoadGame holds the scenario path, RegimeCounter is at most 999 (the
    ''' size of the per-regime save arrays), and HistoricalUnitCounter is at most 9999 (the size of
    ''' trarray). If the file is missing, a message box is shown and the live game is left
    ''' untouched.
    ''' </summary>
    Public Sub LoadGameNow()
        Dim TempGame As GameClass
        Dim i As Integer
        Dim tbool1, tbool2 As Boolean
        Dim tbool3, tbool4, tbool5 As Boolean
        Dim tbool6 As Boolean
        Dim pi As Integer
        Dim GameSlot(500) As Integer
        Dim tpassw(999) As String
        Dim tai(999) As Boolean
        Dim tProdBonus(999) As Integer
        Dim tai1(999) As Boolean
        Dim tai2(999) As Boolean
        Dim tai3(999) As Boolean
        Dim trarray(9999) As Integer

        Dim tResPts(999) As Integer
        Dim str As String
        ' These toggles belong to the session rather than the scenario, so they are captured here
        ' and restored after game.Data has been replaced.
        tbool1 = game.Data.PasswordsOn
        tbool2 = game.Data.PBEM
        tbool3 = game.Data.TerrorMode
        tbool4 = game.Data.FOWOn
        tbool5 = game.Data.ShrowdOn
        tbool6 = game.Data.DontShowAIMove
        str = game.Data.LoadGame
        Dim TransferMapString As String
        Dim j, k, l, pc, x, y As Integer
        Dim w, m As Integer
        If System.IO.File.Exists(str) Then
            TempGame = New GameClass(game.FormRef)
            For pi = 0 To 499
                GameSlot(pi) = game.Data.GameSlot(pi)
            Next pi
            pc = game.Data.RegimeCounter
            ' pc is the old regime count, and these arrays are indexed by old regime number. The
            ' restore loop further down uses pc to tell regimes that existed before from regimes
            ' that only the new scenario adds.
            For pi = 0 To pc
                tpassw(pi) = game.Data.RegimeObj(pi).PassWord
                tai(pi) = game.Data.RegimeObj(pi).AI
                tProdBonus(pi) = game.Data.RegimeObj(pi).ProdBonus
                tResPts(pi) = game.Data.RegimeObj(pi).ResPts
                tai1(pi) = CBool(game.Data.RegimeObj(pi).AIHelpMove)
                tai2(pi) = CBool(game.Data.RegimeObj(pi).AIHelpCombat)
                tai3(pi) = CBool(game.Data.RegimeObj(pi).AIHelpStrategic)
            Next pi


            ' The save file is stored compressed. It is unpacked so that deserialize can read it,
            ' then compressed again so the file on disk stays in its packed form.
            TempGame.HandyFunctionsObj.Unzip(str)
            TempGame.Data = DataClass.deserialize(str)
            TempGame.HandyFunctionsObj.ZipFile(str)
            ' When a master file is referenced, ReturnLongMaster resolves the stored name against
            ' the save path before the master data is loaded into TempGame.
            If Len(TempGame.Data.MasterFile) > 0 Then
                TransferMapString = TempGame.Data.MasterFile
                TransferMapString = game.HandyFunctionsObj.ReturnLongMaster(str, TransferMapString)
                TempGame.HandyFunctionsObj.LoadMasterFile(TransferMapString, False, True, False)
            End If

            ' TempOldNr marks units copied from the old game. Starting every loaded unit at -1
            ' means the later HQ remapping only touches transferred units.
            For pi = 0 To TempGame.Data.UnitCounter
                TempGame.Data.UnitObj(pi).TempOldNr = -1
            Next pi

            For k = 0 To TempGame.Data.RegimeCounter
                ' Regimes that exist only in the new scenario have no source data in the old game,
                ' so nothing is transferred to them.
                If k <= game.Data.RegimeCounter Then
                    ' Research points are carried over only for regimes that were awake in the old
                    ' game. Sleeping regimes keep the value from the file.
                    If game.Data.RegimeObj(k).Sleep = False Then TempGame.Data.RegimeObj(k).ResPts = tResPts(k)
                    If game.Data.RegimeObj(k).LoadResearchTransfer = True Then
                        For l = 0 To game.Data.ResearchCounter
                            TempGame.Data.RegimeObj(k).ResField(l) = game.Data.RegimeObj(k).ResField(l)
                            game.Data.RegimeObj(k).LoadResearchTransfer = False
                        Next l
                    End If
                    ' Each old historical unit owned by regime k is cloned and given a new ID.
                    ' trarray(oldIndex) records its new index so that transferred units can point
                    ' to the right clone.
                    If game.Data.RegimeObj(k).LoadTransferHistorical = True Then
                        For l = 0 To game.Data.HistoricalUnitCounter
                            If game.Data.HistoricalUnitObj(l).TempRegime = k Then
                                TempGame.Data.AddHistoricalUnit()
                                TempGame.Data.HistoricalUnitObj(TempGame.Data.HistoricalUnitCounter) = game.Data.HistoricalUnitObj(l).Clone()
                                TempGame.Data.HistoricalIDCounter += 1
                                TempGame.Data.HistoricalUnitObj(TempGame.Data.HistoricalUnitCounter).ID = TempGame.Data.HistoricalIDCounter
                                trarray(l) = TempGame.Data.HistoricalUnitCounter
                            End If
                        Next l
                        game.Data.RegimeObj(k).LoadTransferHistorical = False
                    End If
                    Dim TransferUnit() As Integer
                    ' Only units with PreDef -1 are moved, grouped by HQ. For each HQ m of regime
                    ' k, the HQ itself and its non-HQ subordinates are taken. A subordinate that
                    ' is itself an HQ is picked up when m reaches it.
                    If game.Data.RegimeObj(k).LoadTransferUnit = True Then
                        ' Pass w=0 takes units with a navy or air subformation and pass w=1 takes
                        ' all the others. The two conditions exclude each other, so each unit is
                        ' placed at most once, and naval and air units get first pick of harbour
                        ' and airfield hexes.
                        For w = 0 To 1
                            For m = 0 To game.Data.UnitCounter
                                Dim ts As Integer
                                If game.Data.UnitObj(m).PreDef = -1 And game.Data.UnitObj(m).Regime = k And game.Data.UnitObj(m).IsHQ = True Then
                                    For l = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(l).PreDef = -1 And game.Data.UnitObj(l).Regime = k And (l = m Or (game.Data.UnitObj(l).HQ = m And game.Data.UnitObj(l).IsHQ = False)) Then
                                            If (w = 0 And (game.HandyFunctionsObj.HasUnitNavySF(l) Or game.HandyFunctionsObj.HasUnitAirSF(l, False, False, False)) Or w = 1 And Not game.HandyFunctionsObj.HasUnitNavySF(l) And Not game.HandyFunctionsObj.HasUnitAirSF(l, False, False, False)) Then
                                                Dim templist As New SimpleList
                                                For j = 0 To TempGame.Data.MapCounter
                                                    For x = 0 To TempGame.Data.MapObj(j).MapWidth
                                                        For y = 0 To TempGame.Data.MapObj(j).MapHeight

                                                            ' A candidate hex is owned by regime k in the new
                                                            ' map, has a nonzero area code in the regime's
                                                            ' LoadAreaSlot, and its unit count plus 2 does not
                                                            ' exceed LoadPerHex. Naval units also need a harbour
                                                            ' or sea hex, and air units need an airfield.
                                                            If TempGame.Data.MapObj(j).HexObj(x, y).Regime = k And TempGame.Data.MapObj(j).HexObj(x, y).AreaCode(game.Data.RegimeObj(k).LoadAreaSlot) > 0 Then
                                                                If TempGame.Data.MapObj(j).HexObj(x, y).UnitCounter + 2 <= game.Data.RegimeObj(k).LoadPerHex Then
                                                                    If (game.HandyFunctionsObj.HasUnitNavySF(l) = False Or TempGame.HandyFunctionsObj.IsHexHarbourOrSea(x, y, j) = True) Then
                                                                        If (game.HandyFunctionsObj.HasUnitAirSF(l, False, False, False) = False Or TempGame.HandyFunctionsObj.IsHexAirfield(x, y, j) = True) Then
                                                                            ' The score favours a higher area code first and
                                                                            ' fewer units second. For example, area code 3 with
                                                                            ' an empty hex gives 3000-1=2999, and the same area
                                                                            ' with one unit gives 3000-2=2998, so the emptier
                                                                            ' hex ranks higher.
                                                                            ts = (TempGame.Data.MapObj(j).HexObj(x, y).AreaCode(DrawMod.TGame.Data.RegimeObj(k).LoadAreaSlot) * 1000)
                                                                            ts -= TempGame.Data.MapObj(j).HexObj(x, y).UnitCounter + 1
                                                                            templist.Add(x * 1000 + y, ts, x, y, 0, 0, 0, True)
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If

                                                        Next y
                                                    Next x
                                                Next j
                                                ' If no hex qualifies, the unit is not transferred
                                                ' and its subformations stay behind.
                                                If templist.Counter > -1 Then
                                                    templist.Sort()
                                                    ' The entry at the last index after Sort is used.
                                                    ' Its Data1 and Data2 were filled from the hex x and
                                                    ' y, and the map argument is passed as 0.
                                                    TempGame.Data.AddUnit(templist.Data1(templist.Counter), templist.Data2(templist.Counter), 0)
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Name = game.Data.UnitObj(l).Name
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Red = game.Data.UnitObj(l).Red
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Blue = game.Data.UnitObj(l).Blue
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Green = game.Data.UnitObj(l).Green
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).IsHQ = game.Data.UnitObj(l).IsHQ
                                                    ' At this point HQ still holds the old game's unit
                                                    ' index. It is remapped after both passes, once
                                                    ' every transferred unit has its new index.
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).HQ = game.Data.UnitObj(l).HQ
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Regime = game.Data.UnitObj(l).Regime
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Historical = game.Data.UnitObj(l).Historical
                                                    ' A historical link is translated from the old
                                                    ' historical index to the new clone's index through
                                                    ' trarray.
                                                    If TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Historical > -1 Then TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Historical = trarray(TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Historical)
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).HistoricalSubPart = game.Data.UnitObj(l).HistoricalSubPart

                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).PreDef = -1
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).PassengerCounter = -1
                                                    ' The old unit index is kept here so that
                                                    ' subordinates can find this unit when their HQ
                                                    ' reference is remapped.
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).TempOldNr = l
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).Supply = game.Data.UnitObj(l).Supply
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).SODefendPercent = game.Data.UnitObj(l).SODefendPercent
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).SODoAS = game.Data.UnitObj(l).SODoAS
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).SOInterceptRdnStop = game.Data.UnitObj(l).SOInterceptRdnStop
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).SOSupReqPercent = game.Data.UnitObj(l).SOSupReqPercent
                                                    TempGame.Data.UnitObj(TempGame.Data.UnitCounter).SOReplacementPercent = game.Data.UnitObj(l).SOReplacementPercent
                                                    ' A fresh subformation is created on the new unit
                                                    ' for each subformation in the old unit's list, from
                                                    ' index 0 to SFCount, and its combat, experience and
                                                    ' quantity values are copied over.
                                                    For i = 0 To game.Data.UnitObj(l).SFCount
                                                        TempGame.Data.AddSF(TempGame.Data.UnitCounter)
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).Ap = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).Ap
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).DefMod = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).DefMod
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).EP = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).EP
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).Mor = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).Mor
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).OffMod = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).OffMod
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).People = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).People
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).Qty = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).Qty
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).Rdn = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).Rdn
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).Type = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).Type
                                                        TempGame.Data.SFObj(TempGame.Data.SFCounter).Xp = game.Data.SFObj(game.Data.UnitObj(l).SFList(i)).Xp
                                                    Next i
                                                End If

                                            End If
                                        End If
                                    Next l
                                End If

                            Next m
                        Next w
                        ' TransferUnit(l)=1 means the unit keeps its HQ. Units already in the
                        ' loaded file keep theirs because their TempOldNr is -1.
                        ReDim TransferUnit(TempGame.Data.UnitCounter)
                        For l = 0 To TempGame.Data.UnitCounter
                            TransferUnit(l) = 1
                            ' For a transferred unit, the loop looks for the new unit whose
                            ' TempOldNr equals the old HQ index within the same regime. If one is
                            ' found, HQ points to its new index. Otherwise the unit is later
                            ' detached by setting HQ to -1.
                            If TempGame.Data.UnitObj(l).HQ > -1 And TempGame.Data.UnitObj(l).TempOldNr > -1 Then
                                TransferUnit(l) = 0
                                For m = 0 To TempGame.Data.UnitCounter
                                    If TempGame.Data.UnitObj(m).TempOldNr = TempGame.Data.UnitObj(l).HQ Then

                                        If TempGame.Data.UnitObj(m).Regime = TempGame.Data.UnitObj(l).Regime Then
                                            TempGame.Data.UnitObj(l).HQ = m
                                            TransferUnit(l) = 1
                                            Exit For
                                        End If
                                    End If
                                Next m
                            End If
                        Next l

                        ' Clearing TempOldNr here stops the next regime's transfer from matching
                        ' against old indices left over from this regime.
                        For l = 0 To TempGame.Data.UnitCounter
                            If TransferUnit(l) = 0 Then TempGame.Data.UnitObj(l).HQ = -1
                            TempGame.Data.UnitObj(l).TempOldNr = -1
                        Next l

                        game.Data.RegimeObj(k).LoadTransferUnit = False

                    End If


                End If
            Next k

        Else
            MsgBox("File could not be found or op. is cancelled. Faulty event that tries to load new scenario. Scenario Bug.", , "Advanced Tactics : Gold Edition")
            Exit Sub
        End If
        ' Everything from here on works on the loaded data, so the swap has to come before the
        ' graphics, maps and statistics are rebuilt.
        game.Data = TempGame.Data
        ' MapLoop on the data is taken from the first map.
        game.Data.MapLoop = game.Data.MapObj(0).MapLoop
        game.EditObj = New EditClass(game.AppPath & "editobj.txt")
        If game.Data.UseAI = 1 Then game.NewAIObj.LastRegime = -1
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.Test = -1
        game.EditObj.Phase = 0
        BitmapStore.ReloadSomeGfx()
        BitmapStore.ReloadSystemGraphics(game.Data.SystemGfx)
        game.Data.LoadGraphics(Nothing)
        ' DrawMod.TGame is pointed at the live game before the mini map and the strategic map are
        ' drawn from it.
        DrawMod.TGame = game
        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False, -1, False)
        ' The strategic map bitmap covers the screen width and the screen height minus 305 pixels,
        ' with the DPI that DrawMod reports.
        game.EditObj.StratMap = New Bitmap(game.ScreenWidth, game.ScreenHeight - 305)
        game.EditObj.StratMap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        game.CustomBitmapObj.MakeMiniMap(game.EditObj.StratMap, game.ScreenWidth, game.ScreenHeight - 305, False, True, False, False, -1, False)

        Call SoundMod.StopWave()

        ' Rnd() lies in [0,1), so the new GameID falls between 0 and 100000000 after conversion to
        ' an integer.
        game.Data.GameID = Rnd() * 100000000

        game.HandyFunctionsObj.RedimStats()
        game.HandyFunctionsObj.DoResMod()

        ' Game slots are restored from the values saved before the load, replacing those in the
        ' file.
        For pi = 0 To 499
            game.Data.GameSlot(pi) = GameSlot(pi)
        Next pi

        If game.Data.RuleVar(344) = 1 Then
            game.EditObj.HideUnit = 2
        End If


        ' Old regimes (k<=pc) get back their own saved settings. A new regime takes the settings
        ' of the first old regime l that is its UberRegime or is allied with it. If there is no
        ' such regime, it keeps the values from the file.
        For k = 0 To game.Data.RegimeCounter
            If k > pc Then
                For l = 0 To pc
                    If (game.Data.RegimeObj(k).UberRegime = l) Or game.HandyFunctionsObj.IsAlliedOrSelf(k, l, False) = True Then
                        game.Data.RegimeObj(k).PassWord = tpassw(l)
                        game.Data.RegimeObj(k).AI = tai(l)
                        game.Data.RegimeObj(k).ProdBonus = tProdBonus(l)
                        ' The help levels were stored as Boolean, and -CInt(True) is 1. So any
                        ' nonzero original level, for example 2, comes back as 1, and 0 stays 0.
                        game.Data.RegimeObj(k).AIHelpMove = -CInt(tai1(l))
                        game.Data.RegimeObj(k).AIHelpCombat = -CInt(tai2(l))
                        game.Data.RegimeObj(k).AIHelpStrategic = -CInt(tai3(l))
                        Exit For
                    End If
                Next l
            Else
                game.Data.RegimeObj(k).PassWord = tpassw(k)
                game.Data.RegimeObj(k).AI = tai(k)
                game.Data.RegimeObj(k).ProdBonus = tProdBonus(k)
                game.Data.RegimeObj(k).AIHelpMove = -CInt(tai1(k))
                game.Data.RegimeObj(k).AIHelpCombat = -CInt(tai2(k))
                game.Data.RegimeObj(k).AIHelpStrategic = -CInt(tai3(k))
            End If
            ' When an AI regime has move help switched on, its three help levels are copied to
            ' every AI regime, so all AI regimes end up with matching help settings.
            If game.Data.RegimeObj(k).AIHelpMove > 0 Then
                If game.Data.RegimeObj(k).AI = True Then
                    For l = 0 To game.Data.RegimeCounter

                        If game.Data.RegimeObj(l).AI = True Then
                            game.Data.RegimeObj(l).AIHelpMove = game.Data.RegimeObj(k).AIHelpMove
                            game.Data.RegimeObj(l).AIHelpCombat = game.Data.RegimeObj(k).AIHelpCombat
                            game.Data.RegimeObj(l).AIHelpStrategic = game.Data.RegimeObj(k).AIHelpStrategic
                        End If

                    Next l

                End If
            End If
        Next k
        game.Data.PasswordsOn = tbool1
        game.Data.PBEM = tbool2
        game.Data.TerrorMode = tbool3
        game.Data.FOWOn = tbool4
        game.Data.ShrowdOn = tbool5
        game.Data.DontShowAIMove = tbool6
        ' The loaded game is reset to a new, unnamed start: round 0 and turn -1.
        game.Data.Name = "New Name"
        game.Data.Round = 0
        game.Data.Turn = -1
        ' The per-regime hex memory is cleared on every map (last seen terrain, sprite and owner
        ' set to -1, current sight set to 0), so no regime keeps visibility information from the
        ' file.
        For j = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(j).MapWidth
                For y = 0 To game.Data.MapObj(j).MapHeight
                    For m = 0 To game.Data.RegimeCounter
                        game.Data.MapObj(j).HexObj(x, y).LastLT(m) = -1
                        game.Data.MapObj(j).HexObj(x, y).LastSpr(m) = -1
                        game.Data.MapObj(j).HexObj(x, y).LastReg(m) = -1
                        game.Data.MapObj(j).HexObj(x, y).SeeNow(m) = 0
                    Next m
                Next y
            Next x
        Next j
        i = 0
    End Sub

    ''' <summary>
    ''' Writes a PNG named s into the logs folder under AppPath. FileMode.Create overwrites any file
    ''' of the same name, and the logs folder itself is not created here.
    ''' </summary>
    Sub SaveBitmap(ByVal tmpbmp As Bitmap, ByVal s As String)
        Dim fs As New System.IO.FileStream(game.AppPath & "logs/" & s & ".png", IO.FileMode.Create)
        tmpbmp.Save(fs, Imaging.ImageFormat.Png)
        fs.Close()
    End Sub

    ''' <summary>
    ''' s is a full file path. Its parent folders are created first, then the image is saved as PNG,
    ''' overwriting any existing file.
    ''' </summary>
    Sub SaveBitmapAsPing(ByVal tmpbmp As Bitmap, ByVal s As String)
        MakeDirIfNecc(s)
        Dim fs As New System.IO.FileStream(s, IO.FileMode.Create)
        tmpbmp.Save(fs, Imaging.ImageFormat.Png)
        fs.Close()

    End Sub
    ''' <summary>
    ''' Creates each folder along the path s, cutting at every / or \, whichever comes first. Text
    ''' after the last separator is treated as the file name and is never created.
    ''' </summary>
    Public Sub MakeDirIfNecc(ByVal s As String)
        Dim tcf As Integer
        Dim lf As Integer
        Dim st2 As String = s
        Dim HoldPos As Integer
        Dim LastFound As Integer = 0
        tcf = 1
        HoldPos = 0
        lf = 1
        While lf = 1
            While tcf = 1
                Dim fp As Integer
                fp = InStr(HoldPos + 1, s, "/")

                ' When both kinds of separator occur, the one that appears earlier in s is used.
                If InStr(HoldPos + 1, s, "\") > 0 And (InStr(HoldPos + 1, s, "\") < fp Or fp = 0) Then
                    fp = InStr(HoldPos + 1, s, "\")
                End If
                HoldPos = fp
                ' Separators at character position 3 or earlier are skipped, so a drive root like
                ' C:\ is never used as a cut point. A top-level relative folder of at most two
                ' characters is also not created. For example, for C:\a\b\f.png the cuts fall at 5
                ' and 7, creating C:\a and then C:\a\b.
                If HoldPos > LastFound And HoldPos > 3 Then
                    tcf = 0
                End If
                If HoldPos = 0 Then
                    tcf = 0
                End If
            End While
            If HoldPos > 0 Then
                LastFound = HoldPos
                tcf = 1
                ' Left(s, HoldPos-1) gives the path up to but not including the separator.
                ' LastFound stores this position so that the next scan continues beyond it.
                st2 = Left(s, HoldPos - 1)
                If Directory.Exists(st2) = False Then Directory.CreateDirectory(st2)
            Else
                lf = 0
            End If
        End While
    End Sub
    ''' <summary>
    ''' Creates the parent folders of s and then saves the image as JPEG, overwriting any existing
    ''' file.
    ''' </summary>
    Sub SaveBitmapAsJpeg(ByVal tmpbmp As Bitmap, ByVal s As String)
        MakeDirIfNecc(s)
        Dim fs As New System.IO.FileStream(s, IO.FileMode.Create)
        tmpbmp.Save(fs, Imaging.ImageFormat.Jpeg)
        fs.Close()
    End Sub
    ''' <summary>
    ''' Creates the parent folders of s and then saves the image as BMP, overwriting any existing
    ''' file.
    ''' </summary>
    Sub SaveBitmapAsBmp(ByVal tmpbmp As Bitmap, ByVal s As String)
        MakeDirIfNecc(s)
        Dim fs As New System.IO.FileStream(s, IO.FileMode.Create)
        tmpbmp.Save(fs, Imaging.ImageFormat.Bmp)
        fs.Close()
    End Sub
End Class
