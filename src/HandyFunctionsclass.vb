' Shared helpers read and update the game state held in `game`. They cover the map wrap flag,
' choosing a unit's counter symbol, diplomatic tests between regimes, message queues, free disk
' space, and stacking and anti-supply sums built from subformation quantities.
' `GetSupplyReceivingHQ` chains the most calls: it runs a movement prediction from a hex, then
' reads the costs it leaves in `game.EditObj.TempValue`, walks HQ chains and splits a point pool
' among the HQs it finds. Most methods loop inclusively to a `...Counter` or `SFCount` value, so a
' count of -1 means an empty list.
Option Strict Off
Option Explicit On

Imports WindowsApplication1.HandyFunctionsclass

Partial Public Class HandyFunctionsclass
    ''' <summary>
    ''' Every helper reads and writes game data through this reference; only the constructor sets
    ''' it.
    ''' </summary>
    Dim game As GameClass


    Dim htempb(9999) As Boolean
    Dim tempstringlist() As String

    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToMe As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Integer

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
    End Sub

    ''' <summary>
    ''' Sets `RuleVar(329)` to 1 when the map is narrower than the screen can show at the current
    ''' zoom, and back to 0 once it is not. Zoom values other than -1, 0 and 1 leave the flag
    ''' unchanged. Because the two tests are `&gt;` and `&lt;=` on the same value, the flag follows
    ''' the width check directly, with no hysteresis.
    ''' </summary>
    Public Sub SetMapLoopOnOrOff()
        If game.Data.RuleVar(329) = 0 Then
            If game.EditObj.Zoom = 0 Then
                ' The divisor depends on zoom: 53 at zoom 0, 106 at zoom 1 and 27 at zoom -1.
                ' Example: a width of 1280 gives `CInt(1080/53)=20`, then `20-5=15`, so a
                ' 12-column map sets the flag and resets `CornerX` to 0.
                If CInt((game.ScreenWidth - 200) / 53) - 5 > game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                    game.Data.RuleVar(329) = 1
                    game.CornerX = 0
                End If
            ElseIf game.EditObj.Zoom = 1 Then
                If CInt((game.ScreenWidth - 200) / 106) - 5 > game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                    game.Data.RuleVar(329) = 1
                    game.CornerX = 0
                End If
            ElseIf game.EditObj.Zoom = -1 Then
                If CInt((game.ScreenWidth - 200) / 27) - 5 > game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                    game.Data.RuleVar(329) = 1
                    game.CornerX = 0
                End If
            End If
        Else
            ' When the flag is already 1, it is cleared as soon as the same column estimate no
            ' longer exceeds the map width. `CornerX` is left where it is.
            If game.EditObj.Zoom = 0 Then
                If CInt((game.ScreenWidth - 200) / 53) - 5 <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                    game.Data.RuleVar(329) = 0
                End If
            ElseIf game.EditObj.Zoom = 1 Then
                If CInt((game.ScreenWidth - 200) / 106) - 5 <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                    game.Data.RuleVar(329) = 0
                End If
            ElseIf game.EditObj.Zoom = -1 Then
                If CInt((game.ScreenWidth - 200) / 27) - 5 <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                    game.Data.RuleVar(329) = 0
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns a `Coordinate` whose x is the symbol sprite to draw and whose y is the chosen
    ''' subformation id. Both stay -1 when the gate below fails or no subformation is found.
    ''' `SecondSymbol` selects the `Sprite2` variants throughout.
    ''' </summary>
    Public Function GetMoveTypeLogo(ByVal unr As Integer, ByRef tcoord As Coordinate, ByVal SecondSymbol As Boolean) As Coordinate
        Dim north As Integer
        Dim tunit As Integer
        Dim tstring As String
        Dim ttype As Integer
        Dim logospriteid As Integer = -1
        Dim lowestid As Integer = -1
        Dim lowestspeed As Integer = 0
        Dim playerregime As Integer = game.Data.Turn
        Dim c As Integer
        Dim tpeople As Integer
        Dim logo As Coordinate
        ' The symbol is worked out only for the player's own unit, with fog of war off, in round
        ' 0, or when the caller passes `tcoord.x` of 2 or more. Otherwise the -1 pair is returned.
        If game.Data.Turn = game.Data.UnitObj(unr).Regime Or game.Data.FOWOn = False Or game.Data.Round = 0 Or tcoord.x >= 2 Then


            lowestspeed = 1
            logospriteid = -1
            ' The starting pick comes from `GetLowestSpeed`. A result of -2 gets the supplies
            ' symbol further down, and any negative result skips the weighting loop.
            lowestid = game.HandyFunctionsObj.GetLowestSpeed(unr, -1, True)

            If lowestid > -1 Then
                ' Among subformations sharing the starting pick's `SymbolGroup`, the one with the
                ' largest `Qty * SymbolWeight` takes over. Example: 10 trucks of weight 1 lose to
                ' 4 tanks of weight 3.
                For c = 0 To game.Data.UnitObj(unr).SFCount
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).SymbolGroup = game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).SymbolGroup Then
                        If game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(c)).Type).SymbolWeight > game.Data.SFObj(lowestid).Qty * game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).SymbolWeight Then
                            lowestid = game.Data.UnitObj(unr).SFList(c)
                        End If
                    End If
                Next c
            End If


            If lowestid > -1 Then
                If game.Data.SFObj(lowestid).MoveType = -1 Then
                    tstring = Trim(game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).MoveType))
                Else
                    tstring = Trim(game.Data.TempString(game.Data.SFObj(lowestid).MoveType))

                End If
            Else
                tstring = "Immobile"
            End If

            ' The -2 case is checked first because it is the only negative id that still yields a
            ' sprite.
            If lowestid = -2 Then
                logospriteid = game.SUPPLIESSYMBOL
            ElseIf lowestid > -1 Then
                If SecondSymbol = False Then
                    logospriteid = game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).SymbolSpriteID
                Else
                    logospriteid = game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).SymbolSprite2ID
                End If

            End If

            tpeople = game.HandyFunctionsObj.GetUnitPeople(unr)


            ' Alternate graphics are chosen for the regime whose turn it is, not the unit's owner.
            ' The regime's `ExtraGraphicUse` takes precedence, and the people's setting is used
            ' only when the regime has none.
            If playerregime > -1 And lowestid > -1 Then
                If game.Data.RegimeObj(playerregime).ExtraGraphicUse > -1 Then
                    ' The loop does not stop at a match, so if several `ExtraCode` entries match,
                    ' the last one wins.
                    For north = 0 To game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).ExtraCounter
                        If game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).ExtraCode(north) = game.Data.RegimeObj(playerregime).ExtraGraphicUse Then
                            If SecondSymbol = False Then
                                logospriteid = game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).ExtraSymbolSpriteID(north)
                            Else
                                logospriteid = game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).ExtraSymbolSprite2ID(north)
                            End If

                        End If
                    Next north
                ElseIf game.Data.PeopleObj(tpeople).ExtraGraphicUse > -1 Then
                    For north = 0 To game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).ExtraCounter
                        If game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).ExtraCode(north) = game.Data.PeopleObj(tpeople).ExtraGraphicUse Then
                            If SecondSymbol = False Then
                                logospriteid = game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).ExtraSymbolSpriteID(north)
                            Else
                                logospriteid = game.Data.SFTypeObj(game.Data.SFObj(lowestid).Type).ExtraSymbolSprite2ID(north)
                            End If

                        End If
                    Next north

                End If
            End If


        End If

        ' The caller gets the sprite in x and the subformation id in y, for example to fetch its
        ' details.
        logo.x = logospriteid
        logo.y = lowestid
        GetMoveTypeLogo = logo


    End Function

    ''' <summary>
    ''' True when some other regime has `RegimeRel` value 2 toward `regnr`. Regimes whose
    ''' `UberRegime` is `regnr` are counted only when `IncludeUnterUber` is set.
    ''' </summary>
    Public Function HasAllies(ByVal regnr As Integer, ByVal IncludeUnterUber As Boolean) As Boolean
        Dim north As Integer
        For north = 0 To game.Data.RegimeCounter
            If north <> regnr Then
                If game.Data.RegimeObj(north).UberRegime <> regnr Or IncludeUnterUber Then
                    If game.Data.RegimeObj(north).RegimeRel(regnr) = 2 Then
                        HasAllies = True
                        Exit Function
                    End If

                End If
            End If
        Next north

        HasAllies = False

    End Function

    ''' <summary>
    ''' Returns the HQs that would receive supply from hex (x,y). Weight is the summed power points
    ''' under each HQ, and `Data1` is that HQ's share of `pts`. The list is empty on land held by a
    ''' regime that is neither `regnr` nor allied.
    ''' </summary>
    Public Function GetSupplyReceivingHQ(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal pts As Integer) As SimpleList
        Dim a As Integer
        Dim hqsearchid As Integer
        Dim ipoints As Integer

        Dim Target As New SimpleList
        Dim usedpts As Integer
        Dim b As Integer

        Dim c As Integer
        Dim quicklist As SimpleList

        Dim d As Integer
        Dim e As Integer
        Dim f As Integer

        Dim dummy1 As Integer
        Dim dummy2 As Integer


        ' Sea hexes skip the ownership check, so any sea hex can feed HQs.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea = False Then
            If Me.IsAlliedOrSelf(regnr, game.Data.MapObj(map).HexObj(x, y).Regime, False) = False Then
                Return Target

            End If
        End If

        ' The prediction starts at (x,y). The loop below reads its results from
        ' `game.EditObj.TempValue` per map, where 9999 marks a hex that was not reached.
        game.HandyFunctionsObj.MakeMovePrediction2(regnr, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, map, True, True, True, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

        quicklist = New SimpleList

        ' Collects on-map, non-predefined HQs owned by `regnr` or by a regime whose `UberRegime`
        ' is `regnr`, each weighted by its predicted cost.
        For f = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(f).X > -1 And game.Data.UnitObj(f).PreDef = -1 And game.Data.UnitObj(f).Regime > -1 Then
                If game.Data.UnitObj(f).Regime = regnr Or game.Data.RegimeObj(game.Data.UnitObj(f).Regime).UberRegime = regnr Then
                    If game.Data.UnitObj(f).IsHQ = True Then
                        If game.EditObj.TempValue(game.Data.UnitObj(f).Map).Value(game.Data.UnitObj(f).X, game.Data.UnitObj(f).Y) < 9999 Then
                            quicklist.Add(f, game.EditObj.TempValue(game.Data.UnitObj(f).Map).Value(game.Data.UnitObj(f).X, game.Data.UnitObj(f).Y), 0, 0, 0, 0, 0, True)

                        End If

                    End If
                End If
            End If

        Next f

        usedpts = 0

        If quicklist.Counter > -1 Then
            quicklist.Sort()

            For a = 0 To quicklist.Counter
                f = quicklist.Id(a)
                dummy2 = 1

                ' Climbs to the parent HQ while the parent is on the map and within `RuleVar(51)`
                ' cost. Supply is then credited to the highest HQ reachable that way.
                Do While dummy2 = 1
                    dummy2 = 0
                    If game.Data.UnitObj(f).HQ > -1 Then
                        hqsearchid = game.Data.UnitObj(f).HQ
                        If game.Data.UnitObj(hqsearchid).X > -1 Then
                            If game.EditObj.TempValue(game.Data.UnitObj(hqsearchid).Map).Value(game.Data.UnitObj(hqsearchid).X, game.Data.UnitObj(hqsearchid).Y) <= game.Data.RuleVar(51) Then
                                f = hqsearchid
                                dummy2 = 1

                            End If

                        End If
                    End If
                Loop


                ipoints = 0 'all IPs of sub units including the unit itself
                For e = 0 To game.Data.UnitCounter
                    If game.HandyFunctionsObj.IsUnitInHQChain(e, f) = True Then
                        ipoints += game.HandyFunctionsObj.GetPowerPtsAbsolute(e, False, True)
                    End If
                Next e

                ' Several low HQs can climb to the same parent, so a parent already in `Target` is
                ' not added again. This keeps its power points from being counted twice in
                ' `usedpts`.
                If Target.FindNr(f, -1, -1, -1, -1, -1) = -1 Then
                    usedpts += ipoints
                    Target.Add(f, ipoints, 0, 0, 0, 0, 0, True)
                End If
            Next a


            If Target.Counter > -1 Then
                Target.Sort()

                For a = 0 To Target.Counter
                    f = Target.Id(a)

                    ' Shares are proportional to weight. With pts 100 and weights 30 and 10, the
                    ' shares are 75 and 25. Each share is rounded on its own, so three equal
                    ' weights get 33 each, 99 in total.
                    If usedpts > 0 Then ipoints = CInt(pts * (Target.Weight(a) / usedpts)) Else ipoints = 0
                    Target.Data1(a) = ipoints
                Next a
            End If

        End If

        Return Target
    End Function

    ''' <summary>
    ''' Power point cost of moving `unr` away from its HQ. It applies only when that HQ's historical
    ''' unit has a negative PP. The cost is the affected units' fraction of the HQ's power points,
    ''' applied to that PP's absolute value and rounded up.
    ''' </summary>
    Public Function ExtraHQSwitchPPCost(ByVal unr As Integer, ByVal wholehistoricalunit As Boolean) As Integer
        Dim cumPPCostAffected As Integer
        Dim cumTotalPP As Integer
        Dim hq, c, d As Integer
        If game.Data.UnitObj(unr).HQ = -1 Then
            Return 0
        End If
        hq = game.Data.UnitObj(unr).HQ
        If game.Data.UnitObj(hq).Historical = -1 Then
            Return 0
        End If
        ' A zero or positive PP on the HQ's historical unit means no charge.
        If game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).PP >= 0 Then Return 0

        For c = 0 To game.Data.UnitCounter
            If IsUnitInHQChain(c, hq) Or c = hq Then
                cumTotalPP = cumTotalPP + GetPowerPtsAbsolute(c, False, True)
                ' Affected units are only counted inside the HQ's own chain, so `cumTotalPP` is at
                ' least `cumPPCostAffected`. The ratio therefore stays at or below 1, and a
                ' positive affected sum never divides by zero.
                If unr = c Or IsUnitInHQChain(c, unr) Or (wholehistoricalunit And game.Data.UnitObj(c).Historical = game.Data.UnitObj(unr).Historical) Then
                    cumPPCostAffected = cumPPCostAffected + GetPowerPtsAbsolute(c, False, True)
                End If
            End If
        Next c
        If cumPPCostAffected > 0 Then
            ' Adding 0.99999 before `Int` rounds up. Example: 20 of 80 points with PP -10 gives
            ' 2.5, which becomes 3. An exact 2.0 stays 2.
            Return Int(cumPPCostAffected / cumTotalPP * Math.Abs(game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).PP) + 0.99999)
        Else
            Return 0
        End If

    End Function


    ''' <summary>
    ''' Appends the same message to every regime's queue. `MessCounter` is the last used index, so
    ''' it is increased first and then used as the new slot.
    ''' </summary>
    Public Sub AddMessageForAll(ByVal s As String, ByVal frontpic As Integer, ByVal style As Integer, Optional ByVal note As String = "")
        Dim i As Integer
        Dim b As Integer

        For i = 0 To game.Data.RegimeCounter
            game.Data.RegimeObj(i).MessCounter = game.Data.RegimeObj(i).MessCounter + 1
            b = game.Data.RegimeObj(i).MessCounter
            ' All seven parallel message arrays grow together so every index stays valid across
            ' them. `MesNote2` and `MessWav` are resized but keep their default values.
            ReDim Preserve game.Data.RegimeObj(i).MessString(b)
            ReDim Preserve game.Data.RegimeObj(i).MessBackPic(b)
            ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(b)
            ReDim Preserve game.Data.RegimeObj(i).MesStyle(b)
            ReDim Preserve game.Data.RegimeObj(i).MesNote(b)
            ReDim Preserve game.Data.RegimeObj(i).MesNote2(b)
            ReDim Preserve game.Data.RegimeObj(i).MessWav(b)
            game.Data.RegimeObj(i).MessString(b) = s
            ' Each appended message gets background picture -2 rather than a caller-supplied
            ' value.
            game.Data.RegimeObj(i).MessBackPic(b) = -2
            game.Data.RegimeObj(i).MesStyle(b) = style
            game.Data.RegimeObj(i).MesNote(b) = note
            game.Data.RegimeObj(i).MessFrontPic(b) = frontpic
        Next i
    End Sub

    ''' <summary>
    ''' Same append as `AddMessageForAll`, but only for regime `too`, which must be a valid regime
    ''' index.
    ''' </summary>
    Public Sub AddMessageForOne(ByVal s As String, ByVal too As Integer, ByVal frontpic As Integer, ByVal style As Integer, Optional ByVal note As String = "")
        Dim i As Integer
        Dim b As Integer


        i = too
        game.Data.RegimeObj(i).MessCounter = game.Data.RegimeObj(i).MessCounter + 1
        b = game.Data.RegimeObj(i).MessCounter
        ReDim Preserve game.Data.RegimeObj(i).MessString(b)
        ReDim Preserve game.Data.RegimeObj(i).MessBackPic(b)
        ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(b)
        ReDim Preserve game.Data.RegimeObj(i).MesStyle(b)
        ReDim Preserve game.Data.RegimeObj(i).MesNote(b)
        ReDim Preserve game.Data.RegimeObj(i).MesNote2(b)
        ReDim Preserve game.Data.RegimeObj(i).MessWav(b)
        game.Data.RegimeObj(i).MessString(b) = s
        game.Data.RegimeObj(i).MessBackPic(b) = -2
        game.Data.RegimeObj(i).MesStyle(b) = style
        game.Data.RegimeObj(i).MesNote(b) = note
        game.Data.RegimeObj(i).MessFrontPic(b) = frontpic
    End Sub

    ''' <summary>
    ''' Returns the free space, in whole megabytes, of the drive holding `DriveOrFolder`.
    ''' </summary>
    Public Function CheckDiskSpace(ByVal DriveOrFolder As String) As Integer
        Dim a As Integer
        Dim TotalNumberOffreeBytes As Long
        Dim TotalNumberOfBytesAvailableToMe As Long
        Dim TotalNumberOfBytes As Long
        Dim res1 As String
        Dim tempsingle As Double
        Dim res3 As String

        TotalNumberOffreeBytes = New System.IO.DriveInfo(System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(DriveOrFolder & "."))).TotalFreeSpace : a = 1

        ' The free space is read from the framework (the drive holding DriveOrFolder, "" being the
        ' current folder's); a stays 1, so the 999 below is no longer reached.
        If a <> 0 Then
            res1 = Format(TotalNumberOffreeBytes, "###,###,##") & " bytes )"
            ' Dividing twice by 1024 turns bytes into megabytes. For example, 5,368,709,120 bytes
            ' becomes 5120, and `Int` drops any fraction.
            tempsingle = TotalNumberOffreeBytes / 1024 / 1024
            res3 = Format(tempsingle, "###,###,##") & " MB free"

            Return Int(tempsingle)
        Else
            Return 999
        End If
    End Function

    ''' <summary>
    ''' Reports a regime's `Sleep` flag. Unlike `IsASleep`, it ignores the round, and -1 counts as
    ''' not sleeping.
    ''' </summary>
    Public Function IsSleeping(ByVal regnr As Integer) As Boolean
        If regnr = -1 Then
            Return False
        End If

        If game.Data.RegimeObj(regnr).Sleep = True Then
            Return True
        End If


        Return False
    End Function

    ''' <summary>
    ''' Returns False for everything in round 0. After that, a missing regime on either side, the
    ''' same regime, or a `RegimeRel` value of 0 or 2 all count as true.
    ''' </summary>
    Public Function IsHostileOrSelf(ByVal regnr As Integer, ByVal targetregnr As Integer) As Boolean


        If game.Data.Round = 0 Then
            Return False
        End If
        If targetregnr = -1 Then
            Return True
        End If
        If regnr = -1 Then
            Return True
        End If

        If regnr = targetregnr Then Return True
        If game.Data.RegimeObj(regnr).RegimeRel(targetregnr) = 0 Or game.Data.RegimeObj(regnr).RegimeRel(targetregnr) = 2 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same as `IsSleeping`, except that it is always False in round 0.
    ''' </summary>
    Public Function IsASleep(ByVal regnr As Integer) As Boolean


        If game.Data.Round = 0 Then
            Return False
        End If

        If regnr = -1 Then
            Return False
        End If


        If game.Data.RegimeObj(regnr).Sleep = True Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' A target of -1 is tested before equality, so (-1,-1) returns True. Otherwise, the same
    ''' regime gives False and only `RegimeRel` 0 gives True.
    ''' </summary>
    Public Function IsHostileNotSelf(ByVal regnr As Integer, ByVal targetregnr As Integer) As Boolean


        If targetregnr = -1 Then
            Return True
        End If


        If regnr = targetregnr Then
            Return False
        End If

        If regnr = -1 Then
            Return True
        End If

        If game.Data.RegimeObj(regnr).RegimeRel(targetregnr) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when any unit names `unr` as its HQ and is itself an HQ. Non-HQ children alone do not
    ''' count.
    ''' </summary>
    Public Function HasUnitHQBelow(ByVal unr As Integer) As Boolean
        Dim a As Integer
        For a = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(a).HQ = unr Then
                If game.Data.UnitObj(a).IsHQ = True Then
                    Return True
                End If
            End If
        Next a
        Return False
    End Function

    ''' <summary>
    ''' Follows exactly the same order of checks and returns the same results as `IsHostileNotSelf`.
    ''' </summary>
    Public Function IsHostileNotSelf2(ByVal regnr As Integer, ByVal targetregnr As Integer) As Boolean


        If targetregnr = -1 Then
            Return True
        End If


        If regnr = targetregnr Then
            Return False
        End If

        If regnr = -1 Then
            Return True
        End If


        If game.Data.RegimeObj(regnr).RegimeRel(targetregnr) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True only for two distinct, real regimes whose `RegimeRel` value is 1. Any -1 argument gives
    ''' False.
    ''' </summary>
    Public Function IsNeutral(ByVal regnr As Integer, ByVal targetregnr As Integer) As Boolean


        If targetregnr = -1 Then
            Return False
        End If


        If regnr = targetregnr Then
            Return False
        End If

        If regnr = -1 Then
            Return False
        End If

        If game.Data.RegimeObj(regnr).RegimeRel(targetregnr) = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sums `GetUnitStackPts` over every unit listed in the hex, whatever its owner.
    ''' </summary>
    Public Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim i As Integer
        Dim uid As Integer
        Dim sum As Integer


        If game.Data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then
            Return 0
        End If

        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            uid = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            sum = sum + GetUnitStackPts(uid)
        Next i

        Return sum

    End Function

    ''' <summary>
    ''' Same as the overload above, but only units owned by `regnr` add to the sum.
    ''' </summary>
    Public Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Integer
        Dim i As Integer
        Dim uid As Integer
        Dim sum As Integer


        If game.Data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then
            Return 0
        End If

        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            uid = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            If game.Data.UnitObj(uid).Regime = regnr Then sum = sum + GetUnitStackPts(uid)

        Next i

        Return sum

    End Function

    ''' <summary>
    ''' Sums stack points of units whose planned `TempX`/`TempY` is this hex, always on map 0. It
    ''' uses the planned position, not where the units stand now.
    ''' </summary>
    Public Function GetHexStackPtsPrognosed(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Integer
        Dim i As Integer
        Dim sum As Integer

        ' If the hex currently holds no unit, it returns 0 even when units are planned to move
        ' there.
        If game.Data.MapObj(0).HexObj(x, y).UnitCounter < 0 Then
            Return 0

        End If
        For i = 0 To game.Data.UnitCounter
            ' Every unit is scanned, not just the hex's list, because planned positions are stored
            ' on the units themselves.
            If game.Data.UnitObj(i).TempX = x And game.Data.UnitObj(i).TempY = y Then


                Dim ownid As Integer = i

                Dim onlychooseoneunit As Integer = 1
                ' A unit is skipped only when its slot in `NewAIObj`'s move matrix points back to
                ' it, its category is 1, and the slot's marker has weight 1.
                If game.Data.UnitObj(ownid).TempSlot > 0 Then
                    If game.NewAIObj.MoveMatrixUnit(game.Data.UnitObj(ownid).TempSlot) = ownid Then
                        If game.Data.UnitObj(ownid).TempCategory = 1 Then
                            If game.NewAIObj.MoveMatrixUnitMarker(game.Data.UnitObj(ownid).TempSlot) > 0 Then
                                If game.NewAIObj.MarkerList.Weight(game.NewAIObj.MoveMatrixUnitMarker(game.Data.UnitObj(ownid).TempSlot)) = 1 Then
                                    'only count the truck of the largest stack per truck upgrading marker
                                    onlychooseoneunit = 0
                                End If
                            End If
                        End If
                    End If
                End If


                If onlychooseoneunit = 1 Then
                    If game.Data.UnitObj(ownid).Regime = regnr Then sum = sum + GetUnitStackPts(ownid)
                End If

            End If
        Next i

        Return sum

    End Function

    ''' <summary>
    ''' Frontage of the unit's subformations whose type `Theater` is 0, summed as `Qty * Frontage`.
    ''' Example: 4 of frontage 2 plus 3 of frontage 1 gives 11.
    ''' </summary>
    Public Function GetUnitStackPts(ByVal unr As Integer) As Integer
        Dim c As Integer
        Dim sum1 As Integer
        Dim sfid As Integer
        Dim newlist() As Integer

        ' An `SFCount` of -1 means no subformations, so the sum is 0.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For c = 0 To game.Data.UnitObj(unr).SFCount
                sfid = game.Data.UnitObj(unr).SFList(c)
                If game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Theater = 0 Then
                    sum1 = sum1 + game.Data.SFObj(sfid).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Frontage
                End If
            Next c
            Return sum1

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Counts every subformation with `ArtRange` above 0, in any theater.
    ''' </summary>
    Public Function GetUnitStackPtsArt(ByVal unr As Integer) As Integer
        Dim c As Integer
        Dim sum1 As Integer
        Dim sfid As Integer
        Dim newlist() As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For c = 0 To game.Data.UnitObj(unr).SFCount
                sfid = game.Data.UnitObj(unr).SFList(c)
                If game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).ArtRange > 0 Then
                    sum1 = sum1 + game.Data.SFObj(sfid).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Frontage
                End If
            Next c
            Return sum1

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Counts only types with `Theater` 2.
    ''' </summary>
    Public Function GetUnitStackPtsAir(ByVal unr As Integer) As Integer
        Dim c As Integer
        Dim sum1 As Integer
        Dim sfid As Integer
        Dim newlist() As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For c = 0 To game.Data.UnitObj(unr).SFCount
                sfid = game.Data.UnitObj(unr).SFList(c)
                If game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Theater = 2 Then
                    sum1 = sum1 + game.Data.SFObj(sfid).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Frontage
                End If
            Next c
            Return sum1

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Counts types with `ArtRange` above 0 and `Theater` 0 or 1, so theater-2 types are left out.
    ''' </summary>
    Public Function GetUnitartStackPts(ByVal unr As Integer) As Integer
        Dim c As Integer
        Dim sum1 As Integer
        Dim sfid As Integer
        Dim newlist() As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For c = 0 To game.Data.UnitObj(unr).SFCount
                sfid = game.Data.UnitObj(unr).SFList(c)
                If game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Theater < 2 And game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).ArtRange > 0 Then
                    sum1 = sum1 + game.Data.SFObj(sfid).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Frontage
                End If
            Next c
            Return sum1

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Uses the same filter and sum as `GetUnitStackPtsAir`.
    ''' </summary>
    Public Function GetUnitairStackPts(ByVal unr As Integer) As Integer
        Dim c As Integer
        Dim sum1 As Integer
        Dim sfid As Integer
        Dim newlist() As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For c = 0 To game.Data.UnitObj(unr).SFCount
                sfid = game.Data.UnitObj(unr).SFList(c)
                If game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Theater = 2 Then
                    sum1 = sum1 + game.Data.SFObj(sfid).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).Frontage
                End If
            Next c
            Return sum1

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Each subformation adds `Qty` times both its `AntiSupply` and its `AntiSupplySea`. Example: 5
    ''' of a type with 2 and 1 adds 15.
    ''' </summary>
    Public Function GetUnitAS(ByVal unr As Integer) As Integer
        Dim c As Integer
        Dim sum1 As Integer
        Dim sfid As Integer
        Dim newlist() As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For c = 0 To game.Data.UnitObj(unr).SFCount
                sfid = game.Data.UnitObj(unr).SFList(c)
                sum1 = sum1 + game.Data.SFObj(sfid).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).AntiSupply
                sum1 = sum1 + game.Data.SFObj(sfid).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).AntiSupplySea

            Next c
            Return sum1

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Sums `GetPowerPtsAbsolute` with both flags True over the regime's non-predefined units.
    ''' `ExtraHQSwitchPPCost` and `GetSupplyReceivingHQ` pass False as the first flag.
    ''' </summary>
    Public Function GetPowerPtsAbsoluteLandForRegime(ByVal regnr As Integer) As Integer


        Dim a As Integer
        Dim pp As Integer


        For a = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(a).Regime = regnr Then
                If game.Data.UnitObj(a).PreDef = -1 Then
                    pp = pp + GetPowerPtsAbsolute(a, True, True)
                End If

            End If
        Next a
        Return pp
    End Function

    ''' <summary>
    ''' Uses the `qty` passed in rather than the subformation's stored `Qty`, so callers can price
    ''' any amount of that type's frontage.
    ''' </summary>
    Public Function GetSFObjStackPts(ByVal sfnr As Integer, ByVal qty As Integer) As Integer
        Return qty * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Frontage

    End Function

End Class
