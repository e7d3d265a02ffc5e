' Helpers over the shared game data that change and summarise the subformations in a unit's
' SFList, which every loop walks from 0 to SFCount. Adding troops merges them into a matching
' subformation by quantity-weighted averages, or creates a new one, and removing troops subtracts
' from the same kind of match. Other helpers return minimum AP or readiness, or quantity-weighted
' sums, filtered by theater number. A production check runs an item type through regime, location,
' people, research and slot gates, stops at the first failure, and calls itself to find blocking
' items. The rest wraps file dialogs and splits scenario paths into a directory and a bare master
' file name.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32
Imports System.Security.Cryptography


Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Adds Qty troops of one subformation type to unit unr. Nothing happens when Qty is below 1. A
    ''' tsc of -1 leaves the unit's SupplyConsume alone. MoveType -1 and Ep 0 are defaults, and
    ''' MoveType is part of the match key when merging.
    ''' </summary>
    Sub AddTroops3(ByVal unr As Integer, ByVal SfType As Integer, ByVal Peopletype As Integer, ByVal Qty As Integer, _
                       ByVal Xp As Integer, ByVal Rdn As Integer, _
                       ByVal Ap As Integer, ByVal Mor As Integer, Optional ByVal tsc As Integer = -1, _
                       Optional ByVal entr As Integer = 0, Optional ByVal offmod As Integer = 0, Optional ByVal defmod As Integer = 0, _
                       Optional ByVal MoveType As Integer = -1, Optional ByVal Ep As Integer = 0)

        'for supply a weighted average must be used.
        If Qty < 1 Then
            Exit Sub
        End If
        ' SupplyConsume becomes a supply-weighted average of the old value and tsc. The weights
        ' are BasicSupplyNeed times Qty. Example: existing need 200 at 100, plus 100 at tsc 40,
        ' gives (200*100+100*40)/300 = 80.
        If tsc > -1 Then
            Dim currentsup As Integer = 0
            Dim i As Integer
            Dim sf As Integer
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sf = game.Data.UnitObj(unr).SFList(i)
                currentsup = currentsup + game.Data.SFTypeObj(game.Data.SFObj(sf).Type).BasicSupplyNeed * game.Data.SFObj(sf).Qty
            Next i
            Dim addsup As Integer = game.Data.SFTypeObj(SfType).BasicSupplyNeed * Qty
            Dim oldsc As Integer = game.Data.UnitObj(unr).SupplyConsume
            If (addsup + currentsup) > 0 Then
                ' The Double quotient is rounded to Integer on assignment, not truncated, so a
                ' small addition can leave the value unchanged.
                game.Data.UnitObj(unr).SupplyConsume = (currentsup * game.Data.UnitObj(unr).SupplyConsume + addsup * tsc) / (addsup + currentsup)
            Else
                ' With no supply need on either side there is nothing to weight, so it falls back
                ' to 100.
                game.Data.UnitObj(unr).SupplyConsume = 100
            End If
            ' If a lower tsc was rounded away, the value is nudged down by 1. Example: need 10000
            ' at 100 plus need 10 at 99 gives 99.999, which rounds to 100 and so becomes 99.
            If tsc < oldsc And game.Data.UnitObj(unr).SupplyConsume = oldsc Then
                game.Data.UnitObj(unr).SupplyConsume = game.Data.UnitObj(unr).SupplyConsume - 1
            End If
            If 0 > game.Data.UnitObj(unr).SupplyConsume Then
                game.Data.UnitObj(unr).SupplyConsume = 0
            End If
        End If
        Dim sfnr As Integer
        Dim addthesf As Integer
        ' Look for an existing subformation with the same type, people and MoveType to merge into.
        ' Unique types always get a new subformation.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            addthesf = -1
            If game.Data.SFTypeObj(SfType).Unique = False Then
                Dim i As Integer
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    sfnr = game.Data.UnitObj(unr).SFList(i)
                    If game.Data.SFObj(sfnr).Type = SfType And game.Data.SFObj(sfnr).People = Peopletype And game.Data.SFObj(sfnr).MoveType = MoveType Then
                        addthesf = sfnr
                        Exit For
                    End If
                Next i
            End If
        Else
            addthesf = -1
        End If
        If addthesf > -1 Then
            ' sfnr still holds the matched index because the loop exits on the match, so it equals
            ' addthesf here.
            Dim tsf As Object = sfnr
            ' Each stat becomes a quantity-weighted average floored by Int. Example: 10 troops at
            ' Xp 50 plus 5 at Xp 20 gives Int((500+100)/15) = 40. Qty is only raised at the end,
            ' so these lines must use the old Qty.
            game.Data.SFObj(tsf).EP = Int(((game.Data.SFObj(tsf).Qty * game.Data.SFObj(tsf).EP) + (Qty * Ep)) / (game.Data.SFObj(tsf).Qty + Qty))
            game.Data.SFObj(tsf).Xp = Int(((game.Data.SFObj(tsf).Qty * game.Data.SFObj(tsf).Xp) + (Qty * Xp)) / (game.Data.SFObj(tsf).Qty + Qty))
            game.Data.SFObj(tsf).Rdn = Int(((game.Data.SFObj(tsf).Qty * game.Data.SFObj(tsf).Rdn) + (Qty * Rdn)) / (game.Data.SFObj(tsf).Qty + Qty))
            game.Data.SFObj(tsf).Mor = Int(((game.Data.SFObj(tsf).Qty * game.Data.SFObj(tsf).Mor) + (Qty * Mor)) / (game.Data.SFObj(tsf).Qty + Qty))
            game.Data.SFObj(tsf).OffMod = Int(((game.Data.SFObj(tsf).Qty * game.Data.SFObj(tsf).OffMod) + (Qty * offmod)) / (game.Data.SFObj(tsf).Qty + Qty))
            game.Data.SFObj(tsf).DefMod = Int(((game.Data.SFObj(tsf).Qty * game.Data.SFObj(tsf).DefMod) + (Qty * defmod)) / (game.Data.SFObj(tsf).Qty + Qty))
            If entr > 0 Then
                game.Data.SFObj(tsf).CurrentEntrench = Int(((game.Data.SFObj(tsf).Qty * game.Data.SFObj(tsf).CurrentEntrench) + (Qty * entr)) / (game.Data.SFObj(tsf).Qty + Qty))
            Else
                ' Without an explicit entrenchment, the new troops count as having the hex's
                ' minimum entrenchment for their unit group. This only happens when PreDef is -1.
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    Dim mentr As Integer = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.SFTypeObj(SfType).UnitGroup)
                    game.Data.SFObj(tsf).CurrentEntrench = Int(((game.Data.SFObj(tsf).CurrentEntrench * game.Data.SFObj(tsf).Qty) + (Qty * mentr)) / (game.Data.SFObj(tsf).Qty + Qty))
                End If
            End If
            ' The merged subformation keeps the lower of its AP and the incoming AP.
            If game.Data.SFObj(tsf).Ap > Ap Then
                game.Data.SFObj(tsf).Ap = Ap
            End If

            game.Data.SFObj(tsf).Qty = game.Data.SFObj(tsf).Qty + Qty
        Else
            ' No match was found, so game.Data.AddSF(unr) supplies a new subformation index for
            ' this unit, and every field is set directly from the arguments.
            Dim tsf As Object = game.Data.AddSF(unr)
            game.Data.SFObj(tsf).Qty = Qty
            game.Data.SFObj(tsf).Type = SfType
            game.Data.SFObj(tsf).Ap = Ap
            game.Data.SFObj(tsf).EP = Ep
            game.Data.SFObj(tsf).Xp = Xp
            game.Data.SFObj(tsf).Rdn = Rdn
            game.Data.SFObj(tsf).OffMod = offmod
            game.Data.SFObj(tsf).DefMod = defmod
            game.Data.SFObj(tsf).MoveType = MoveType

            If entr > 0 Then
                game.Data.SFObj(tsf).CurrentEntrench = entr
            Else
                ' The X > -1 test keeps GetMinimumEntrench from being asked about a unit with no
                ' map position. Otherwise CurrentEntrench keeps whatever AddSF set.
                If game.Data.UnitObj(unr).X > -1 And game.Data.UnitObj(unr).PreDef = -1 Then
                    game.Data.SFObj(tsf).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.SFTypeObj(SfType).UnitGroup)
                End If
            End If

            game.Data.SFObj(tsf).Mor = Mor
            game.Data.SFObj(tsf).People = Peopletype
        End If
    End Sub
    ''' <summary>
    ''' Subtracts qty from the first subformation of unit unr that has this type, people and
    ''' MoveType. Unlike AddTroops3 there is no Unique check. If nothing matches, the call does
    ''' nothing.
    ''' </summary>
    Sub RemoveTroops(ByVal unr As Integer, ByVal sftype As Integer, ByVal peopletype As Integer, ByVal qty As Integer, ByVal MoveType As Integer)
        Dim sfnr As Integer
        Dim addthesf As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            addthesf = -1
            Dim i As Integer
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                If game.Data.SFObj(sfnr).Type = sftype And game.Data.SFObj(sfnr).People = peopletype And game.Data.SFObj(sfnr).MoveType = MoveType Then

                    addthesf = sfnr
                    Exit For
                End If
            Next i
        Else
            addthesf = -1
        End If
        If addthesf > -1 Then
            Dim tsf As Object = sfnr
            ' The quantity is not clamped, so removing more than is present drives it to zero or
            ' below before the check.
            game.Data.SFObj(tsf).Qty = game.Data.SFObj(tsf).Qty - qty
            If game.Data.SFObj(tsf).Qty < 1 Then
                ' Once fewer than 1 troop is left, the subformation index goes to
                ' game.Data.ChangeSFNr with -1.
                game.Data.ChangeSFNr(tsf, -1)
            End If
        Else
        End If
    End Sub

    ''' <summary>
    ''' Returns the smallest AP among the unit's subformations. With notair set, types of theater 2
    ''' are skipped. A unit with no subformations returns 0. If every subformation is filtered out,
    ''' the result is the 9999 start value.
    ''' </summary>
    Function GetLowestAp(ByVal unr As Integer, Optional ByVal notair As Boolean = False) As Integer
        Dim a As Integer
        Dim lap As Integer = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a = 0 To game.Data.UnitObj(unr).SFCount
                Dim usethissf As Integer = game.Data.UnitObj(unr).SFList(a)
                Dim usecalc As Integer = 1
                If game.Data.SFTypeObj(game.Data.SFObj(usethissf).Type).Theater = 2 And notair = True Then
                    usecalc = 0
                End If
                If usecalc = 1 Then
                    If game.Data.SFObj(usethissf).Ap < lap Then
                        lap = game.Data.SFObj(usethissf).Ap
                    End If
                End If
            Next a
            Return lap
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns the smallest AP among theater 2 subformations. It gives 0 for an empty unit and 9999
    ''' when none is in theater 2.
    ''' </summary>
    Function GetLowestAirAp(ByVal unr As Integer) As Integer
        Dim a As Integer
        Dim lap As Integer = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a = 0 To game.Data.UnitObj(unr).SFCount
                Dim usethissf As Integer = game.Data.UnitObj(unr).SFList(a)
                Dim sftp As Integer = game.Data.SFObj(usethissf).Type
                If game.Data.SFTypeObj(sftp).Theater = 2 Then
                    If game.Data.SFObj(usethissf).Ap < lap Then
                        lap = game.Data.SFObj(usethissf).Ap
                    End If
                End If
            Next a
            Return lap
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns the lowest readiness among theater 2 subformations. With frontlineonly set, types
    ''' flagged BackBench are skipped. It gives 0 for an empty unit and 9999 when none qualifies.
    ''' </summary>
    Function GetLowestAirRdn(ByVal unr As Integer, Optional ByVal frontlineonly As Boolean = False) As Integer
        Dim a As Integer
        Dim lpl As Integer = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a = 0 To game.Data.UnitObj(unr).SFCount
                Dim usethissf As Integer = game.Data.UnitObj(unr).SFList(a)
                Dim sftp As Integer = game.Data.SFObj(usethissf).Type
                If game.Data.SFTypeObj(sftp).Theater = 2 Then
                    If frontlineonly = False Or (frontlineonly = True And game.Data.SFTypeObj(sftp).BackBench = False) Then
                        If game.Data.SFObj(usethissf).Rdn < lpl Then
                            lpl = game.Data.SFObj(usethissf).Rdn
                        End If
                    End If
                End If
            Next a
            Return lpl
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns the lowest AP among theater 0 subformations whose ArtRange reaches at least dist. It
    ''' gives 0 for an empty unit and 9999 if none reaches.
    ''' </summary>
    Function GetLowestlandartAp(ByVal unr As Integer, ByVal dist As Integer) As Integer
        Dim a As Integer
        Dim lap As Integer = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a = 0 To game.Data.UnitObj(unr).SFCount
                Dim usethissf As Integer = game.Data.UnitObj(unr).SFList(a)
                Dim sftp As Integer = game.Data.SFObj(usethissf).Type
                If game.Data.SFTypeObj(sftp).Theater = 0 Then
                    If game.Data.SFTypeObj(sftp).ArtRange >= dist Then
                        If game.Data.SFObj(usethissf).Ap < lap Then
                            lap = game.Data.SFObj(usethissf).Ap
                        End If
                    End If
                End If
            Next a
            Return lap
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns the lowest AP among theater 1 subformations whose ArtRange reaches at least dist. It
    ''' gives 0 for an empty unit and 9999 if none reaches.
    ''' </summary>
    Function GetLowestseaartAp(ByVal unr As Integer, ByVal dist As Integer) As Integer
        Dim a As Integer
        Dim lap As Integer = 9999
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a = 0 To game.Data.UnitObj(unr).SFCount
                Dim usethissf As Integer = game.Data.UnitObj(unr).SFList(a)
                Dim sftp As Integer = game.Data.SFObj(usethissf).Type
                If game.Data.SFTypeObj(sftp).Theater = 1 Then
                    If game.Data.SFTypeObj(sftp).ArtRange >= dist Then
                        If game.Data.SFObj(usethissf).Ap < lap Then
                            lap = game.Data.SFObj(usethissf).Ap
                        End If
                    End If
                End If
            Next a
            Return lap
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Shows an open dialog limited to existing files. It returns Nothing when no file is chosen,
    ''' the full path when withinPath is False, and otherwise the path relative to tinitdir.
    ''' </summary>
    Function LoadSomething(ByVal tfilter As String, ByVal ttitle As String, ByVal tinitdir As String, ByVal withinPath As Boolean) As String
        Dim openFileDia As New OpenFileDialog()
        With openFileDia
            .Filter = tfilter
            .FilterIndex = 1
            .Title = ttitle
            .CheckFileExists = True
            .CheckPathExists = True
            .ValidateNames = True
            .DereferenceLinks = True
            .InitialDirectory = tinitdir
            .ShowDialog()
        End With
        If openFileDia.FileName = "" Then
            Return Nothing
        Else
            Dim tfilename As String
            If withinPath = True Then
                ' The prefix is cut by length only. Example: tinitdir "C:\g\" (5 characters) and
                ' "C:\g\maps\a.map" give "maps\a.map". A chosen name no longer than tinitdir gives
                ' "".
                If Len(openFileDia.FileName) > Len(tinitdir) Then
                    tfilename = Right(openFileDia.FileName, Len(openFileDia.FileName) - Len(tinitdir))
                Else
                    tfilename = ""
                End If
            Else
                tfilename = openFileDia.FileName
            End If
            openFileDia = Nothing
            Return tfilename
        End If
    End Function
    ''' <summary>
    ''' Builds the full path of a master file that sits beside filename. Backslashes become forward
    ''' slashes first. A shortmaster that already has a slash is returned as it is, after a message
    ''' box.
    ''' </summary>
    Function ReturnLongMaster(ByVal filename As String, ByVal shortmaster As String) As String
        filename = filename.Replace("\", "/")
        shortmaster = shortmaster.Replace("\", "/")
        If InStr(shortmaster, "/") > 0 Then
            MsgBox("Master should not be long, code will continue")
            Return shortmaster
        End If
        If InStr(filename, "/") > 0 Then
            Dim oldlen As Integer = 1
            Dim newlen As Integer = 1
            ' After this loop, oldlen is the position of the last slash in filename. The search
            ' starts at oldlen+1, so each pass moves past the slash found before.
            Do
                newlen = 0
                newlen = InStr(oldlen + 1, filename, "/")
                If newlen > 0 Then
                    oldlen = newlen
                End If
            Loop While newlen > 0
            ' Example: "C:/s/x.se" with "m.se" gives "C:/s/m.se", and it is used only if that file
            ' exists.
            Dim lmaster As String = Left(filename, oldlen) & shortmaster
            If System.IO.File.Exists(lmaster) Then
                Return lmaster
            End If
        End If
        ' If there is no directory or no file there, the master is looked for in the application's
        ' mod scenario folder instead.
        Return game.AppPath & game.ModScenarioDir & "/" & shortmaster
    End Function
    ''' <summary>
    ''' Returns the part of filename after its last slash or backslash. Example: "a/b/c.txt" gives
    ''' "c.txt". A name with no slash comes back with only its backslashes turned into slashes.
    ''' </summary>
    Function ReturnShortMaster(ByVal filename As String) As String
        filename = filename.Replace("\", "/")
        Dim shortname As String = filename
        If InStr(filename, "/") > 0 Then
            Dim oldlen As Integer = 1
            Dim newlen As Integer = 1
            Do
                newlen = 0
                newlen = InStr(oldlen + 1, filename, "/")
                If newlen > 0 Then
                    oldlen = newlen
                End If
            Loop While newlen > 0
            shortname = Mid(filename, oldlen + 1, Len(filename) - oldlen)
            Return shortname
        Else
            Return shortname
        End If
    End Function
    ''' <summary>
    ''' Works like LoadSomething but with a save dialog that allows new file names. It adds a
    ''' free-space check on the drive before returning.
    ''' </summary>
    Function SaveSomething(ByVal tfilter As String, ByVal ttitle As String, ByVal tinitdir As String, ByVal withinPath As Boolean) As String
        Dim openFileDia As New SaveFileDialog()
        With openFileDia
            .Filter = tfilter
            .FilterIndex = 1
            .Title = ttitle
            .CheckFileExists = False
            .CheckPathExists = True
            .ValidateNames = True
            .DereferenceLinks = True
            .InitialDirectory = tinitdir
            .ShowDialog()
        End With
        If openFileDia.FileName = "" Then
            Return Nothing
        Else
            Dim tfilename As String
            If withinPath = True Then
                If Len(openFileDia.FileName) > Len(tinitdir) Then
                    tfilename = Right(openFileDia.FileName, Len(openFileDia.FileName) - Len(tinitdir))
                Else
                    tfilename = ""
                End If
            Else
                tfilename = openFileDia.FileName
            End If
            openFileDia = Nothing
            ' The check runs only when the returned name has a colon, such as a full drive path.
            ' Left up to and including the colon gives the drive, such as "C:".
            If InStr(tfilename, ":") > 0 Then
                Dim tres As Integer = CheckDiskSpace(Left(tfilename, InStr(tfilename, ":")))
                ' Only a result from 1 to 49 aborts the save. A result of 0 or below lets the save
                ' go ahead. An aborted save returns "" rather than the Nothing given for a
                ' cancelled dialog.
                If tres > 0 And tres < 50 Then
                    MsgBox("Save aborted. Volume must have at least 50mb free memory in order to save.")
                    tfilename = ""
                End If
            End If
            Return tfilename
        End If

    End Function
    ''' <summary>
    ''' Decides whether item type itemtypenr can be produced at location locnr for regime regnr.
    ''' Passing -1 for either skips the checks that need it. The checks return False at the first
    ''' failed gate, and only some of them fill refusal. On success, estimated is set to 1.
    ''' </summary>
    Function CanProduceItem(ByVal locnr As Integer, ByVal regnr As Integer, ByVal itemtypenr As Integer, Optional ByVal sfpplnr As Integer = -1, Optional ByVal recurse As Boolean = False, Optional ByVal doblocks As Boolean = True) As CanProduceItemResult
        Dim loctp As Integer
        Dim tempregnr2 As Integer
        Dim peoplegroup As Integer

        Dim locpg As Integer

        Dim a As Integer
        Dim sftp As Integer
        Dim tempvar3 As Integer

        Dim r As New CanProduceItemResult

        ' RegimeSpecific -2 bars the item for everyone. A value of 0 or more allows only that one
        ' regime.
        If game.Data.ItemTypeObj(itemtypenr).RegimeSpecific = -2 Then
            r.result = False
            Return r
        End If
        If game.Data.ItemTypeObj(itemtypenr).RegimeSpecific > -1 Then
            If game.Data.ItemTypeObj(itemtypenr).RegimeSpecific <> regnr Then
                r.result = False
                Return r
            End If
        End If
        If locnr > -1 Then
            loctp = game.Data.LocObj(locnr).Type
            ' When no regime is given, it is taken as the owner of the location's hex.
            If regnr = -1 Then
                regnr = game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime
            End If
        End If
        If regnr = -1 AndAlso locnr > -1 Then
            regnr = game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime
        End If
        If regnr = -1 Then
            r.result = False
            Return r
        End If
        peoplegroup = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup

        If locnr > -1 Then
            If game.Data.LocObj(locnr).People > -1 Then
                locpg = game.Data.PeopleObj(game.Data.LocObj(locnr).People).PeopleGroup

                ' UseProdMod picks which production table of the regime's people is used. The
                ' table is indexed by the people group living at the location. Values 1 or below
                ' use ProdMod, and 2 to 4 use ProdMod2 to ProdMod4. A zero or negative entry
                ' refuses.
                If game.Data.ItemTypeObj(itemtypenr).UseProdMod <= 1 Then
                    If game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).ProdMod(locpg) <= 0 Then
                        r.result = False
                        r.refusal = "Location cannot produce this itemgroup."
                        Return r
                    End If
                End If
                If game.Data.ItemTypeObj(itemtypenr).UseProdMod = 2 Then
                    If game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).ProdMod2(locpg) <= 0 Then
                        r.result = False
                        r.refusal = "Location cannot produce this itemgroup."
                        Return r
                    End If
                End If
                If game.Data.ItemTypeObj(itemtypenr).UseProdMod = 3 Then
                    If game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).ProdMod3(locpg) <= 0 Then
                        r.result = False
                        r.refusal = "Location cannot produce this itemgroup."
                        Return r
                    End If
                End If
                If game.Data.ItemTypeObj(itemtypenr).UseProdMod = 4 Then
                    If game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).ProdMod4(locpg) <= 0 Then
                        r.result = False
                        r.refusal = "Location cannot produce this itemgroup."
                        Return r
                    End If
                End If
            End If
        End If
        If locnr > -1 Then
            ' The location type must accept the item's item group.
            If game.Data.LocTypeObj(loctp).ItemGroup(game.Data.ItemTypeObj(itemtypenr).ItemGroup) = False Then
                r.result = False
                r.refusal = "Location cannot produce this itemgroup."
                Return r
            End If
        End If

        ' Subformation items also need the location's people group to be allowed for that
        ' subformation type.
        If game.Data.ItemTypeObj(itemtypenr).IsSFType > -1 Then 'for a sf
            sftp = game.Data.ItemTypeObj(itemtypenr).IsSFType

            If locnr > -1 Then
                If game.Data.LocObj(locnr).People > -1 AndAlso game.Data.SFTypeObj(sftp).PeopleGroup(game.Data.PeopleObj(game.Data.LocObj(locnr).People).PeopleGroup) = False Then
                    r.result = False
                    r.refusal = "Location does not have the people that are needed to make this SFtype"
                    Return r
                End If

                ' Theater 1 subformations need at least one of the six neighbouring hexes to be on
                ' the map and have a sea landscape.
                If game.Data.SFTypeObj(sftp).Theater = 1 Then
                    tempvar3 = 0
                    For a = 1 To 6

                        Dim tc As Coordinate = HexNeighbour(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y, game.Data.LocObj(locnr).Map, a)
                        If tc.onmap Then
                            If game.Data.LandscapeTypeObj(game.Data.MapObj(tc.map).HexObj(tc.x, tc.y).LandscapeType).IsSea Then
                                tempvar3 = tempvar3 + 1
                            End If
                        End If

                    Next a
                    If tempvar3 = 0 Then
                        r.result = False
                        r.refusal = "No Sea around location"
                        Return r
                    End If
                End If
            End If
        End If
        If locnr > -1 Then
            ' Both the location type and the item type must allow the regime's own people group.
            ' These two refusals leave refusal empty.
            If game.Data.LocTypeObj(loctp).PeopleGroup(peoplegroup) = False Then
                r.result = False
                Return r
            End If

            If game.Data.ItemTypeObj(itemtypenr).PeopleGroup(peoplegroup) = False Then
                r.result = False
                Return r
            End If
        End If
        ' The item has up to five entries for research fields, regime slots and game slots,
        ' numbered 0 to 4. A -1 marks an entry as unused. Each entry in use must be met: the
        ' research field known, or the slot value at least the needed quantity.
        For a = 0 To 4
            If locnr = -1 Then
                If sfpplnr = game.Data.RegimeObj(regnr).People Then
                    tempregnr2 = regnr
                Else
                    tempregnr2 = regnr
                End If
            Else
                If game.Data.LocObj(locnr).People = game.Data.RegimeObj(regnr).People Then
                    tempregnr2 = regnr
                Else
                    tempregnr2 = regnr
                End If
            End If

            If game.Data.ItemTypeObj(itemtypenr).ResFieldNeeded(a) > -1 Then
                If game.Data.RegimeObj(tempregnr2).ResField(game.Data.ItemTypeObj(itemtypenr).ResFieldNeeded(a)) = False Then
                    r.result = False
                    Return r
                End If
            End If

            If game.Data.ItemTypeObj(itemtypenr).RegimeSlotsNeeded(a) > -1 Then
                If game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ItemTypeObj(itemtypenr).RegimeSlotsNeeded(a)) < game.Data.ItemTypeObj(itemtypenr).RegimeSlotsNeededQty(a) Then
                    r.result = False
                    Return r
                End If

            End If
            If game.Data.ItemTypeObj(itemtypenr).GameSlotsNeeded(a) > -1 Then
                If game.Data.GameSlot(game.Data.ItemTypeObj(itemtypenr).GameSlotsNeeded(a)) < game.Data.ItemTypeObj(itemtypenr).GameSlotsNeededQty(a) Then
                    r.result = False
                    Return r
                End If
            End If

        Next a
        ' An item is also refused when another item type that can be produced here names it in
        ' Blocks. The inner calls pass recurse True, so they skip this step and cannot recurse
        ' again. This costs one full check per item type.
        If doblocks And locnr > -1 Then
            If recurse = False Then
                For a = 0 To game.Data.ItemTypeCounter
                    Dim blres As CanProduceItemResult = CanProduceItem(locnr, regnr, a, sfpplnr, True, doblocks)

                    If blres.result Then
                        If game.Data.ItemTypeObj(a).Blocks = itemtypenr Then
                            r.result = False
                            Return r
                        End If
                    End If
                Next
            End If
        End If

        r.result = True
        r.estimated = 1
        Return r

    End Function
    ''' <summary>
    ''' Sums CarryCap times Qty over the unit's subformations of the given theater. Example: 3
    ''' troops with CarryCap 10 plus 2 with CarryCap 5 give 40. An empty unit gives 0.
    ''' </summary>
    Function GetCarryCapPts(ByVal unr As Integer, ByVal theater As Integer) As Integer
        Dim a As Integer

        Dim tsf As Object
        Dim sfnr As Integer
        Dim tot As Integer = 0
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a = 0 To game.Data.UnitObj(unr).SFCount
                tsf = game.Data.UnitObj(unr).SFList(a)
                sfnr = game.Data.SFObj(tsf).Type
                If game.Data.SFTypeObj(sfnr).Theater = theater Then
                    tot = tot + game.Data.SFTypeObj(sfnr).CarryCap * game.Data.SFObj(tsf).Qty
                End If
            Next a
        End If
        Return tot
    End Function
    ''' <summary>
    ''' Counts how many of item groups 0 to 99 the location type has enabled. Its ItemGroup array
    ''' must therefore have at least 100 entries.
    ''' </summary>
    Function GetLocTypeItemTypesAmmount(ByVal loctype As Integer) As Integer
        Dim tot As Integer = 0

        Dim a As Integer
        For a = 0 To 99
            If game.Data.LocTypeObj(loctype).ItemGroup(a) = True Then
                tot = tot + 1
            End If
        Next a
        Return tot
    End Function
    ''' <summary>
    ''' Sums PowerPts times Qty over the unit's subformations. onlyland keeps only theater 0 types,
    ''' and stafftoo False drops types with StaffPts above 0. Example: 4 troops at 3 points gives
    ''' 12.
    ''' </summary>
    Function GetPowerPtsAbsolute(ByVal unr As Integer, Optional ByVal onlyland As Boolean = False, Optional ByVal stafftoo As Boolean = True) As Integer
        Dim a As Integer

        Dim tsf As Object
        Dim sfnr As Integer
        Dim tot As Integer = 0

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a = 0 To game.Data.UnitObj(unr).SFCount
                tsf = game.Data.UnitObj(unr).SFList(a)
                sfnr = game.Data.SFObj(tsf).Type
                If onlyland = False Or (onlyland = True And game.Data.SFTypeObj(sfnr).Theater = 0) Then
                    If stafftoo = True Or (stafftoo = False And game.Data.SFTypeObj(sfnr).StaffPts <= 0) Then
                        tot = tot + game.Data.SFTypeObj(sfnr).PowerPts * game.Data.SFObj(tsf).Qty
                    End If
                End If
            Next a
        End If
        Return tot
    End Function

    ''' <summary>
    ''' Sums PowerPts times Qty over only the theater 2 subformations, and gives 0 for an empty
    ''' unit.
    ''' </summary>
    Function GetPowerPtsAbsoluteForAirOnly(ByVal unr As Integer) As Integer
        Dim a As Integer

        Dim tsf As Object
        Dim sfnr As Integer
        Dim tot As Integer = 0
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For a = 0 To game.Data.UnitObj(unr).SFCount
                tsf = game.Data.UnitObj(unr).SFList(a)
                sfnr = game.Data.SFObj(tsf).Type
                If game.Data.SFTypeObj(sfnr).Theater = 2 Then
                    tot = tot + game.Data.SFTypeObj(sfnr).PowerPts * game.Data.SFObj(tsf).Qty
                End If
            Next a
        End If
        Return tot
    End Function
End Class
