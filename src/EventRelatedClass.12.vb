' Holds event actions that a scripted event applies to game state. Each Exec method takes up to
' four integer arguments plus a datastring and writes straight into game.Data (units,
' subformations, regimes, locations, research, action cards) or into game.EditObj. Map work always
' goes through game.Data.MapObj(game.EditObj.EventMap), so that map index must be valid before any
' map-based method runs. Across the file, an argument of -1 commonly acts as a wildcard meaning
' every people, regime or group. Counters such as UnitCounter, SFCount, LocCounter and MapWidth
' are used as inclusive last indices, so loops run from 0 (or down to 0) through them, and a
' counter of -1 gives no iterations.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass
	
    ''' <summary>
    ''' Sets the offensive modifier of subformations in the units on hex (ix, iy) of the event map.
    ''' Only subformations whose People equals people get OffMod overwritten with tmod, or every
    ''' subformation when people is -1. The value is assigned, not added, so applying 120 twice
    ''' still leaves 120. Example: people = 3 and tmod = 80 on a hex with one unit holding
    ''' subformations of People 3 and 5 gives the first OffMod 80 and leaves the second unchanged.
    ''' </summary>
    Public Sub ExecOffensiveModByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal people As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim ai As Integer
        Dim ni2 As Integer
        Dim ani As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim task As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim sr As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        Dim real_object As SimpleList
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer
        Dim sfpeople As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sfent As Integer
        Dim setattack As Integer
        Dim setdefend As Integer
        Dim OffChng As Integer
        Dim Defchng As Integer
        Dim Surchng As Integer

        ' UnitCounter is the last used index in UnitList, so a hex with no units (counter -1)
        ' skips the loop entirely.
        For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            Dim unr As Integer
            unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
            real_object = New SimpleList

            ' The walk runs backwards from SFCount, but only fields are written and no list
            ' changes, so the direction does not alter the outcome.
            For ai = game.Data.UnitObj(unr).SFCount To 0 Step -1
                sr = game.Data.UnitObj(unr).SFList(ai)
                tag = tag + 1
                p = game.Data.SFObj(sr).Type
                sfpeople = game.Data.SFObj(sr).People
                q = game.Data.SFObj(sr).Xp
                r = game.Data.SFObj(sr).Rdn
                sfap = game.Data.SFObj(sr).Ap
                sfmor = game.Data.SFObj(sr).Mor
                sfent = game.Data.SFObj(sr).CurrentEntrench
                ' people = -1 makes the test pass for every subformation regardless of its own
                ' People value.
                If sfpeople = people Or people = -1 Then
                    game.Data.SFObj(sr).OffMod = tmod
                End If
            Next ai
        Next i

    End Sub

    ''' <summary>
    ''' Defensive counterpart of ExecOffensiveModByPeople: same hex, same walk and same people
    ''' filter, but tmod goes into DefMod. OffMod is left untouched, so offensive and defensive
    ''' modifiers can be set independently by separate event actions.
    ''' </summary>
    Public Sub ExecDefensiveModByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal people As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim ai As Integer
        Dim ani As Integer
        Dim sr As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim unr As Integer
        Dim task As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim ni2 As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        Dim real_object As SimpleList
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer
        Dim sfpeople As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sfent As Integer
        Dim setattack As Integer
        Dim setdefend As Integer
        Dim OffChng As Integer
        Dim Defchng As Integer
        Dim Surchng As Integer

        For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
            real_object = New SimpleList

            For ai = game.Data.UnitObj(unr).SFCount To 0 Step -1
                sr = game.Data.UnitObj(unr).SFList(ai)
                tag = tag + 1
                p = game.Data.SFObj(sr).Type
                sfpeople = game.Data.SFObj(sr).People
                q = game.Data.SFObj(sr).Xp
                r = game.Data.SFObj(sr).Rdn
                sfap = game.Data.SFObj(sr).Ap
                sfmor = game.Data.SFObj(sr).Mor
                sfent = game.Data.SFObj(sr).CurrentEntrench
                If sfpeople = people Or people = -1 Then
                    game.Data.SFObj(sr).DefMod = tmod
                End If
            Next ai
        Next i
    End Sub

    ''' <summary>
    ''' Sets OffMod = tmod across the whole event map rather than one hex. A subformation changes
    ''' only when three filters all pass, and each filter accepts everything when its argument is
    ''' -1: the unit's Regime equals regnr, the subformation's People equals pplnr, and the
    ''' UnitGroup of its subformation type equals sftypegroup. Only units listed in some hex's
    ''' UnitList are reached. Example: regnr = -1, pplnr = 2, sftypegroup = -1 sets OffMod on every
    ''' on-map subformation of people 2, whoever owns its unit.
    ''' </summary>
    Public Sub ExecOffensiveModByRegime(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim j As Integer
        Dim ai As Integer
        Dim ni2 As Integer
        Dim ani As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim task As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim sr As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        Dim unr As Integer
        Dim real_object As SimpleList
        Dim p As Integer
        Dim people As Integer
        Dim q As Integer
        Dim r As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sfent As Integer
        Dim setattack As Integer
        Dim setdefend As Integer
        Dim OffChng As Integer
        Dim Defchng As Integer
        Dim Surchng As Integer

        Dim mw As Integer
        ' MapWidth and MapHeight are inclusive upper indices of HexObj, so the loops cover columns
        ' 0..MapWidth and rows 0..MapHeight.
        mw = game.Data.MapObj(game.EditObj.EventMap).MapWidth
        For i = 0 To mw
            Dim mh As Integer
            mh = game.Data.MapObj(game.EditObj.EventMap).MapHeight
            For j = 0 To mh
                For ai = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).UnitCounter To 0 Step -1
                    unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).UnitList(ai)
                    real_object = New SimpleList
                    ' The regime test runs once per unit, so units of other regimes skip the
                    ' subformation loop entirely.
                    If game.Data.UnitObj(unr).Regime = regnr Or regnr = -1 Then
                        For ni2 = game.Data.UnitObj(unr).SFCount To 0 Step -1
                            sr = game.Data.UnitObj(unr).SFList(ni2)
                            tag = tag + 1
                            p = game.Data.SFObj(sr).Type
                            people = game.Data.SFObj(sr).People
                            q = game.Data.SFObj(sr).Xp
                            r = game.Data.SFObj(sr).Rdn
                            sfap = game.Data.SFObj(sr).Ap
                            sfmor = game.Data.SFObj(sr).Mor
                            sfent = game.Data.SFObj(sr).CurrentEntrench
                            If (people = pplnr Or pplnr = -1) Then
                                ' The group test looks up the subformation's type p in SFTypeObj
                                ' and runs only after the people test has passed.
                                If (game.Data.SFTypeObj(p).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                                    game.Data.SFObj(sr).OffMod = tmod
                                End If
                            End If
                        Next ni2
                    End If
                Next ai
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Defensive twin of ExecOffensiveModByRegime, with identical regime, people and unit-group
    ''' filters and wildcard rules, writing tmod into DefMod.
    ''' </summary>
    Public Sub ExecDefensiveModByRegime(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim j As Integer
        Dim ai As Integer
        Dim ni2 As Integer
        Dim ani As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim task As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim sr As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        Dim unr As Integer
        Dim real_object As SimpleList
        Dim p As Integer
        Dim people As Integer
        Dim q As Integer
        Dim r As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sfent As Integer
        Dim setattack As Integer
        Dim setdefend As Integer
        Dim OffChng As Integer
        Dim Defchng As Integer
        Dim Surchng As Integer

        Dim mw As Integer
        mw = game.Data.MapObj(game.EditObj.EventMap).MapWidth
        For i = 0 To mw
            Dim mh As Integer
            mh = game.Data.MapObj(game.EditObj.EventMap).MapHeight
            For j = 0 To mh
                For ai = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).UnitCounter To 0 Step -1
                    unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).UnitList(ai)
                    real_object = New SimpleList
                    If game.Data.UnitObj(unr).Regime = regnr Or regnr = -1 Then
                        For ni2 = game.Data.UnitObj(unr).SFCount To 0 Step -1
                            sr = game.Data.UnitObj(unr).SFList(ni2)
                            tag = tag + 1
                            p = game.Data.SFObj(sr).Type
                            people = game.Data.SFObj(sr).People
                            q = game.Data.SFObj(sr).Xp
                            r = game.Data.SFObj(sr).Rdn
                            sfap = game.Data.SFObj(sr).Ap
                            sfmor = game.Data.SFObj(sr).Mor
                            sfent = game.Data.SFObj(sr).CurrentEntrench
                            If (people = pplnr Or pplnr = -1) Then
                                If (game.Data.SFTypeObj(p).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                                    game.Data.SFObj(sr).DefMod = tmod
                                End If
                            End If
                        Next ni2
                    End If
                Next ai
            Next j
        Next i


    End Sub

    ''' <summary>
    ''' Turns research field res on (val = 1) or off (any other val) for regime reg and adjusts
    ''' production to match. When switching on, each item type that lists res in any of its five
    ''' ResFieldNeeded slots and names a Blocks item type replaces that blocked type in production
    ''' slots where CanProduceItem now allows it. Model subformation types of reg that auto-improve
    ''' on res then fire their improve event once. When switching off, production slots making an
    ''' item that needs res are cleared to -1 if it can no longer be produced.
    ''' </summary>
    Public Sub ExecSetResearch(ByVal reg As Integer, ByVal res As Integer, ByVal val As Integer, ByVal slot As Integer, ByVal datastring As String)
        Dim XNr As Integer
        Dim i As Integer
        Dim ai As Integer
        Dim q As Integer
        Dim lc As Integer
        Dim a As Integer

        ' Only the value 1 counts as researched; 0, 2 or -1 all take the clearing branch.
        If val = 1 Then
            game.Data.RegimeObj(reg).ResField(res) = True
            For ai = 0 To game.Data.ItemTypeCounter
                ' The five ResFieldNeeded slots 0..4 are checked explicitly; a match in any one
                ' qualifies the item type.
                If game.Data.ItemTypeObj(ai).ResFieldNeeded(0) = res Or game.Data.ItemTypeObj(ai).ResFieldNeeded(1) = res Or game.Data.ItemTypeObj(ai).ResFieldNeeded(2) = res Or game.Data.ItemTypeObj(ai).ResFieldNeeded(3) = res Or game.Data.ItemTypeObj(ai).ResFieldNeeded(4) = res Then
                    ' Blocks > -1 names another item type that this one replaces; with -1 no
                    ' production is changed for this item type.
                    If game.Data.ItemTypeObj(ai).Blocks > -1 Then
                        XNr = game.Data.ItemTypeObj(ai).Blocks
                        For q = 0 To game.Data.LocCounter
                            ' Locations are picked by the owner of their hex, compared with
                            ' game.Data.Turn rather than with reg, while the ResField flag above
                            ' is set for reg.
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(q).X, game.Data.LocObj(q).Y).Regime = game.Data.Turn Then
                                ' Each location has four production slots, 0..3, and each slot is
                                ' switched independently.
                                For lc = 0 To 3
                                    If game.Data.LocObj(q).Production(lc) = game.Data.ItemTypeObj(ai).Blocks Then
                                        Dim res2 As CanProduceItemResult
                                        ' CanProduceItem is asked about item ai at location q for
                                        ' the Turn regime; only a True result switches the slot.
                                        ' Example: item 7 needs res 5 and Blocks 3, so a slot
                                        ' producing 3 becomes 7, while a slot producing anything
                                        ' else is left alone.
                                        res2 = game.HandyFunctionsObj.CanProduceItem(q, game.Data.Turn, ai, -1, False, True)
                                        If res2.result Then
                                            game.Data.LocObj(q).Production(lc) = ai
                                            ' a counts how many slots were switched across all
                                            ' locations.
                                            a = a + 1
                                        End If
                                    End If
                                Next lc
                            End If
                        Next q
                    End If
                End If
            Next ai
            ' Second pass: subformation types modelled for this regime (ModelID > 0 and
            ' ModelRegime = reg) may react to the new research.
            For ai = 0 To game.Data.SFTypeCounter
                If (game.Data.SFTypeObj(ai).ModelID > 0 And game.Data.SFTypeObj(ai).ModelRegime = reg) Then
                    Dim id As Integer
                    Dim pp As Integer
                    Dim xprf As Integer
                    Dim itm As Integer
                    id = ai
                    itm = game.Data.SFTypeObj(ai).ModelItemType
                    pp = 0
                    xprf = 0
                    If (game.Data.SFTypeObj(ai).ModelAutoImprovement(res)) Then
                        ' ModelLastState(res) = 0 means the improvement for res has not yet fired
                        ' for this type, and ModelImproveEvent(res) must name an event above 0.
                        If ((game.Data.SFTypeObj(ai).ModelLastState(res) = 0) And (game.Data.SFTypeObj(ai).ModelImproveEvent(res) > 0)) Then
                            If (game.Data.RegimeObj(reg).ResField(res) = True) Then
                                ' Runs the improve event with this type as id, pp and xprf at 0
                                ' and the model's item type as itm; these locals are not read
                                ' again afterwards.
                                game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(ai).ModelImproveEvent(res), -1, -1, -1, -1, id, pp, xprf, itm)
                                ' Marking the state 1 after firing stops a later call with the
                                ' same res from firing the event again for this type.
                                game.Data.SFTypeObj(ai).ModelLastState(res) = 1
                            End If
                        End If
                    End If
                End If
            Next ai
        Else
            game.Data.RegimeObj(reg).ResField(res) = False
            For ai = 0 To game.Data.ItemTypeCounter
                If game.Data.ItemTypeObj(ai).ResFieldNeeded(0) = res Or game.Data.ItemTypeObj(ai).ResFieldNeeded(1) = res Or game.Data.ItemTypeObj(ai).ResFieldNeeded(2) = res Or game.Data.ItemTypeObj(ai).ResFieldNeeded(3) = res Or game.Data.ItemTypeObj(ai).ResFieldNeeded(4) = res Then
                    For q = 0 To game.Data.LocCounter
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(q).X, game.Data.LocObj(q).Y).Regime = game.Data.Turn Then
                            For lc = 0 To 3
                                ' Unlike the enable branch, Blocks is not consulted here: any slot
                                ' already producing an item that depends on res is checked again.
                                If game.Data.LocObj(q).Production(lc) = ai Then
                                    Dim res2 As CanProduceItemResult
                                    res2 = game.HandyFunctionsObj.CanProduceItem(q, game.Data.Turn, ai, -1, False, True)
                                    ' A slot whose item is no longer producible is set to -1 (no
                                    ' production) rather than reverting to the blocked type.
                                    If res2.result = False Then
                                        game.Data.LocObj(q).Production(lc) = -1
                                    End If
                                End If
                            Next lc
                        End If
                    Next q
                End If
            Next ai
        End If

    End Sub

    ''' <summary>
    ''' Records three fields on regime regnr: the LoadTransferUnit flag is set True, and the area
    ''' slot and per-hex value are stored. No unit is moved by this method.
    ''' </summary>
    Public Sub ExecLoad_UnitTransfer(ByVal regnr As Integer, ByVal areaslot As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).LoadTransferUnit = True
        game.Data.RegimeObj(regnr).LoadAreaSlot = areaslot
        game.Data.RegimeObj(regnr).LoadPerHex = perhex
        Dim ni2 As Integer
        Dim ani As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim task As Integer
        Dim unr As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim sr As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        Dim real_object As SimpleList
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer

    End Sub

    ''' <summary>
    ''' Sets regime regnr's LoadResearchTransfer flag to True and changes nothing else.
    ''' </summary>
    Public Sub ExecLoad_ResearchTransfer(ByVal regnr As Integer, ByVal dat2 As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).LoadResearchTransfer = True
        Dim ni2 As Integer
        Dim ani As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim task As Integer
        Dim unr As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim sr As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        Dim real_object As SimpleList
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer

    End Sub

    ''' <summary>
    ''' Sets whether location type loctyp is buildable: sett = 1 makes it buildable, and any other
    ''' value (0, -1, 2) makes it not buildable.
    ''' </summary>
    Public Sub ExecLoad_LocTypeBuildable(ByVal loctyp As Integer, ByVal sett As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        If sett = 1 Then
            game.Data.LocTypeObj(loctyp).Buildable = True
        Else
            game.Data.LocTypeObj(loctyp).Buildable = False
        End If
        Dim ni As Integer
        Dim ani As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim task As Integer
        Dim unr As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim sr As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        Dim real_object As SimpleList
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer

    End Sub

    ''' <summary>
    ''' Spreads area code area one hex outward. Every hex with a positive code q raises each of its
    ''' up to six on-map neighbours to at least Int(q / divider), and the higher value is kept where
    ''' several sources overlap. Codes are only raised, never lowered, and nothing happens when
    ''' divider is 0 or negative.
    ''' </summary>
    Public Sub ExecAreaSpreadOut(ByVal area As Integer, ByVal divider As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim changed As Integer
        Dim AreaVar(,) As Integer
        ' AreaVar has the same inclusive bounds as the map, so it holds one value per hex.
        ReDim AreaVar(game.Data.MapObj(game.EditObj.EventMap).MapWidth, game.Data.MapObj(game.EditObj.EventMap).MapHeight)
        Dim ni As Integer
        Dim ani As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim task As Integer
        Dim unr As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim sr As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        changed = 1
        Dim getspread As Coordinate
        Dim defval As Integer
        Dim realf As Integer
        Dim q As Integer
        Dim i As Integer
        Dim j As Integer
        Dim mw As Integer
        Dim mh As Integer
        If divider > 0 Then

            ' Snapshot first. The spreading pass writes only into AreaVar and reads sources from
            ' HexObj, so a value raised in this call does not spread further in the same call, and
            ' each call grows the area by at most one ring.
            For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    AreaVar(i, j) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(area)
                Next j
            Next i
            For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(area) > 0 Then
                        q = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(area)
                        For v As Integer = 1 To 6
                            getspread = game.HandyFunctionsObj.HexNeighbour(i, j, game.EditObj.EventMap, v)
                            ' Neighbours beyond the map edge are skipped through onmap.
                            If getspread.onmap = True Then
                                ' The / operator yields a Double and Int floors it. For example, q
                                ' = 9 with divider = 2 gives 4, and the next call spreads that 4
                                ' as 2 to the following ring; q = 1 with divider = 2 gives 0,
                                ' which never raises anything.
                                defval = Int(q / divider)
                                If defval > AreaVar(getspread.x, getspread.y) Then
                                    AreaVar(getspread.x, getspread.y) = defval
                                    changed = 1
                                End If
                            End If
                        Next v
                    End If
                Next j
            Next i

            ' The write-back copies every hex from AreaVar into AreaCode(area), including
            ' untouched ones, which keep their snapshot value.
            For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(area) = AreaVar(i, j)
                Next j
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Records on location type loctyp which location type (lt) and sprite number (sp) to use when
    ''' such a location is destroyed; no location is destroyed here.
    ''' </summary>
    Public Sub ExecLocDestruct(ByVal loctyp As Integer, ByVal lt As Integer, ByVal sp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim makearea(,) As Integer
        ReDim makearea(game.Data.MapObj(game.EditObj.EventMap).MapWidth, game.Data.MapObj(game.EditObj.EventMap).MapHeight)
        Dim ni As Integer
        Dim ani As Integer
        Dim bni As Integer
        Dim a As Integer
        Dim moveable As Integer
        Dim dissolvable As Integer
        Dim lo As Integer
        Dim task As Integer
        Dim unr As Integer
        Dim suppresscounter As Integer
        Dim mo As Integer
        Dim ce As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim tag As Integer
        Dim added As Integer
        Dim removed As Integer
        Dim une As Integer
        Dim tmove As Integer
        Dim s As Integer
        Dim e As Integer
        Dim sr As Integer
        Dim m As Integer
        Dim frust As Integer
        Dim valu As Integer
        Dim normalvalue As Integer
        Dim command As Integer
        Dim ua As Integer
        Dim real_object As SimpleList
        game.Data.LocTypeObj(loctyp).OnDestructLT = lt
        game.Data.LocTypeObj(loctyp).OnDestructSpriteNr = sp
    End Sub

    ''' <summary>
    ''' Sets research res's point cost to v for people group ppg, or for all 100 groups 0..99 when
    ''' ppg is -1. Example: ppg = 4 and v = 300 change only PointCost(4). A ppg outside 0..99 other
    ''' than -1 matches no index and changes nothing.
    ''' </summary>
    Public Sub ExecSetResearchCost(ByVal res As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        For i As Integer = 0 To 99
            If i = ppg Or ppg = -1 Then
                game.Data.ResearchObj(res).PointCost(i) = v
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Sets item type itm's PeopleGroup flag to True when v = 1 and to False for any other v. This
    ''' applies to group ppg only, or to all groups 0..99 when ppg is -1.
    ''' </summary>
    Public Sub ExecSetItemPeopleGroup(ByVal itm As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        For i As Integer = 0 To 99
            If ppg = -1 Or ppg = i Then
                If v = 1 Then
                    game.Data.ItemTypeObj(itm).PeopleGroup(i) = True
                Else
                    game.Data.ItemTypeObj(itm).PeopleGroup(i) = False
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Makes sure action card too exists by appending cards until ActionCardCounter reaches too,
    ''' and each new card receives a Clone of card from. It then sets card too's Title to datastring
    ''' after expanding tempvar tags. Example: with ActionCardCounter = 5 and too = 7, cards 6 and 7
    ''' are added. When too is already in range, no card is added and only the Title of the existing
    ''' card changes.
    ''' </summary>
    Public Sub ExecCopyActionCard(ByVal from As Integer, ByVal too As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' The loop ends only once AddActionCard has raised ActionCardCounter to too; each new last
        ' slot then receives the clone.
        Do While game.Data.ActionCardCounter < too
            game.Data.AddActionCard()
            game.Data.ActionCardObj(game.Data.ActionCardCounter) = game.Data.ActionCardObj(from).Clone
        Loop

        Dim returnvalue As Integer
        Dim newanswer As String
        Dim answer2 As String
        Dim bli As String

        Dim count As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim tv As Integer
        returnvalue = 1
        ' Expands tags of the form [tempvar]N[/tempvar] one at a time and repeats until none is
        ' left. Example: "Gain [tempvar]3[/tempvar] gold" with TempVar(3) = 12 becomes "Gain 12
        ' gold".
        Do While returnvalue = 1
            returnvalue = 0
            t1 = InStr(datastring, "[tempvar]")
            If t1 > 0 Then
                ' InStr searches from the start, so this finds the first closing tag anywhere. If
                ' that tag lies before the opening tag, t2 > t1 fails, expansion stops, and the
                ' remaining tags stay as they are.
                t2 = InStr(datastring, "[/tempvar]")
                If t2 > t1 And t2 > 0 Then
                    bli = Mid(datastring, t1 + Len("[tempvar]"), t2 - (t1 + Len("[tempvar]")))
                    ' Val reads the leading number of the text between the tags; text with no
                    ' leading number gives 0, so TempVar(0) is used.
                    tv = Val(bli)
                    ' Str puts a leading space before non-negative numbers, and Trim removes it so
                    ' the value sits flush in the text.
                    answer2 = Trim(Str(game.Data.TempVar(tv)))
                    ' Rebuilds the string from the part before the opening tag, the value, and the
                    ' part after the closing tag; Mid with no length takes the rest of the string.
                    newanswer = Left(datastring, t1 - 1) & answer2 & Mid(datastring, t2 + Len("[/tempvar]"))
                    datastring = newanswer
                    returnvalue = 1
                End If
            End If
        Loop
        game.Data.ActionCardObj(too).Title = datastring

    End Sub

    ''' <summary>
    ''' Sets card nr's two temp variables and event picture. It then expands [tempvar]N[/tempvar]
    ''' tags in datastring the same way ExecCopyActionCard does and stores the result as the card's
    ''' Text instead of its Title.
    ''' </summary>
    Public Sub ExecSetActionCard(ByVal nr As Integer, ByVal tv0 As Integer, ByVal tv1 As Integer, ByVal ev As Integer, ByVal datastring As String)
        game.Data.ActionCardObj(nr).TempVar0 = tv0
        game.Data.ActionCardObj(nr).TempVar1 = tv1
        game.Data.ActionCardObj(nr).EventPicNr = ev
        Dim returnvalue As Integer
        Dim newanswer As String
        Dim answer2 As String
        Dim bli As String

        Dim count As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim tv As Integer
        returnvalue = 1
        Do While returnvalue = 1
            returnvalue = 0
            t1 = InStr(datastring, "[tempvar]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/tempvar]")
                If t2 > t1 And t2 > 0 Then
                    bli = Mid(datastring, t1 + Len("[tempvar]"), t2 - (t1 + Len("[tempvar]")))
                    tv = Val(bli)
                    answer2 = Trim(Str(game.Data.TempVar(tv)))
                    newanswer = Left(datastring, t1 - 1) & answer2 & Mid(datastring, t2 + Len("[/tempvar]"))
                    datastring = newanswer
                    returnvalue = 1
                End If
            End If
        Loop
        game.Data.ActionCardObj(nr).Text = datastring

    End Sub

    ''' <summary>
    ''' Registers as event pictures the HQ sprite file of every regime from 0 to RegimeCounter whose
    ''' HQSpriteNr is above -1; regimes without an HQ sprite are skipped.
    ''' </summary>
    Public Sub ExecFlagsAsEventPics(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).HQSpriteNr > -1 Then
                game.Data.AddEventPic(game.Data.RegimeObj(i).HQSpriteFileName)
            End If
        Next i

    End Sub
    ''' <summary>
    ''' Shares regime reg's reconnaissance with the regime at game.Data.Turn across every hex of the
    ''' event map. Recon points are raised to reg's level where reg's are higher. Hexes owned by
    ''' reg, or whose first listed unit belongs to reg, become fully visible. Where the Turn regime
    ''' cannot see a hex, it takes over reg's current view or its last-known picture of the hex.
    ''' </summary>
    Public Sub ExecGetReconFrom(ByVal reg As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        For i As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For j As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                ' Example: ReconPts(reg) = 40 and ReconPts(turn) = 10 leave the Turn regime with
                ' 40; if it already had 60, it keeps 60.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).ReconPts(reg) > game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).ReconPts(game.Data.Turn) Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).ReconPts(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).ReconPts(reg)
                End If
                ' 999 recon and SeeNow = 1 mark full sight of hexes owned by reg.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).Regime = reg Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).ReconPts(game.Data.Turn) = 999
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(game.Data.Turn) = 1
                End If
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).UnitCounter > -1 Then
                    ' Only UnitList(0), the first unit on the hex, decides; UnitCounter > -1
                    ' ensures it exists.
                    If game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).UnitList(0)).Regime = reg Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).ReconPts(game.Data.Turn) = 999
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(game.Data.Turn) = 1
                    End If
                End If
                ' MaxRecon takes the Turn regime's value after the raises above, so it reflects
                ' the shared recon.
                game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).MaxRecon = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).ReconPts(game.Data.Turn)
                ' This runs after the 999 assignments, so hexes made visible above have
                ' SeeNow(turn) = 1 and fall into neither branch. In this branch reg sees the hex
                ' now and the Turn regime does not, so reg's visibility and last seen location
                ' type, sprite and owner are copied.
                If (game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(game.Data.Turn) = 0 And game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(reg) = 1) Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastLT(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastLT(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastSpr(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastSpr(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastReg(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastReg(reg)
                ElseIf ((game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(game.Data.Turn) = 0)) Then

                    ' Here the Turn regime does not see the hex and SeeNow(reg) is not 1. reg's
                    ' last-known data is copied only if the Turn regime has none recorded (LastLT
                    ' = -1) and reg has some, so an existing memory of the Turn regime is not
                    ' overwritten.
                    If (game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastLT(game.Data.Turn) = -1 And game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastLT(reg) > -1) Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).SeeNow(reg)

                        game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastLT(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastLT(reg)
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastSpr(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastSpr(reg)
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastReg(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).LastReg(reg)
                    End If
                End If

            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Adds dat2 experience to subformations of people dat1 (-1 for all) in every unit whose PreDef
    ''' is -1, then clamps Xp to the range dat3..dat4. Example: Xp 30 with dat2 = 25, dat3 = 0 and
    ''' dat4 = 50 gives 55, which is capped to 50. A negative dat2 lowers Xp, but not below dat3.
    ''' </summary>
    Public Sub ExecAddExperience(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim g As Integer
        For g = 0 To game.Data.UnitCounter
            ' Units with any PreDef other than -1 are skipped.
            If game.Data.UnitObj(g).PreDef = -1 Then
                For ti As Integer = 0 To game.Data.UnitObj(g).SFCount
                    Dim sf As Integer
                    sf = game.Data.UnitObj(g).SFList(ti)
                    If game.Data.SFObj(sf).People = dat1 Or dat1 = -1 Then
                        game.Data.SFObj(sf).Xp += dat2
                        If dat3 > game.Data.SFObj(sf).Xp Then
                            game.Data.SFObj(sf).Xp = dat3
                        End If
                        ' The maximum is applied after the minimum, so if dat3 exceeds dat4 the
                        ' result is dat4.
                        If game.Data.SFObj(sf).Xp > dat4 Then
                            game.Data.SFObj(sf).Xp = dat4
                        End If
                    End If
                Next ti
            End If
        Next g

    End Sub

    ''' <summary>
    ''' Upgrades each subformation of every unit with PreDef = -1 as far as it can go: its type is
    ''' replaced by that type's UpgradeToo for as long as CanUpgrade allows. A chain from type A to
    ''' B to C therefore ends at C in a single call.
    ''' </summary>
    Public Sub ExecMaxResearch(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim g As Integer
        For g = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(g).PreDef = -1 Then
                For ti As Integer = 0 To game.Data.UnitObj(g).SFCount
                    ' CanUpgrade is evaluated again after each step with the new type, so the loop
                    ' stops only once it returns False.
                    Do While game.HandyFunctionsObj.CanUpgrade(game.Data.UnitObj(g).SFList(ti), g, True)
                        game.Data.SFObj(game.Data.UnitObj(g).SFList(ti)).Type = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(g).SFList(ti)).Type).UpgradeToo
                    Loop
                Next ti
            End If
        Next

    End Sub

    ''' <summary>
    ''' Stores dat3 as the CardUponConquest value of hex (dat1, dat2) on the event map; dat1 and
    ''' dat2 must lie within the map bounds.
    ''' </summary>
    Public Sub ExecHexActionCard(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).CardUponConquest = dat3
    End Sub
    ''' <summary>
    ''' Writes pow into cell (x, y) of regime reg's first AI power layer, AIPower(0); other layers
    ''' are not touched.
    ''' </summary>
    Public Sub ExecChangeAIPower(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal pow As Integer, ByVal datastring As String)
        game.Data.RegimeObj(reg).AIPower(0).Value(x, y) = pow
    End Sub
    ''' <summary>
    ''' Only stores the sound name in TempEventWav; nothing is played by this method.
    ''' </summary>
    Public Sub ExecPlayEventWav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.EditObj.TempEventWav = datastring
    End Sub
    ''' <summary>
    ''' Stores dat1 as the campaign room bitmap number; the other arguments do not affect it.
    ''' </summary>
    Public Sub ExecChangeCampaignRoomBackground(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.EditObj.CampaignRoomBitmap = dat1

    End Sub
    ''' <summary>
    ''' Stores datastring as the campaign room title.
    ''' </summary>
    Public Sub ExecsetCampaignRoomtitle(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.EditObj.CampaignRoomTitle = datastring
    End Sub
    ''' <summary>
    ''' dat2 = 1 turns AI on for regime dat1 with production bonus dat3. Any other dat2 turns AI off
    ''' and resets the bonus to 0, so a bonus does not remain after AI is switched off.
    ''' </summary>
    Public Sub ExecChangeAI(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        If dat2 = 1 Then
            game.Data.RegimeObj(dat1).AI = True
            game.Data.RegimeObj(dat1).ProdBonus = dat3
        Else
            game.Data.RegimeObj(dat1).AI = False
            game.Data.RegimeObj(dat1).ProdBonus = 0
        End If
    End Sub
    ''' <summary>
    ''' The path is game.AppPath plus "sound/" plus datastring. With intro sound on, the background
    ''' track is started at once; otherwise the path is only stored in SoundMod.LastSong.
    ''' </summary>
    Public Sub ExecPlayEventbackgroundWav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        If game.EditObj.IntroSoundOn = True Then
            SoundMod.PlayEventBackground(game.AppPath & "sound/" & datastring, game.EditObj)
        Else
            SoundMod.LastSong = game.AppPath & "sound/" & datastring
        End If
    End Sub
    ''' <summary>
    ''' Gives a historical unit, found by its ID his, temporary defend and attack areas looked up by
    ''' area ID, plus a stance. GetHistoricalUnitByID and GetAreaByID turn IDs into indices, so
    ''' callers pass IDs, not indices.
    ''' </summary>
    Public Sub ExecHistoricalMove(ByVal his As Integer, ByVal def As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        Dim hn As Integer
        hn = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        game.Data.HistoricalUnitObj(hn).TempDefend = game.HandyFunctionsObj.GetAreaByID(def)
        game.Data.HistoricalUnitObj(hn).TempAttack = game.HandyFunctionsObj.GetAreaByID(att)
        ' Stance must be 1, 2 or 3; any other value, such as 0 or 4, falls back to 2.
        If stance < 1 Or stance > 3 Then
            stance = 2
        End If
        game.Data.HistoricalUnitObj(hn).TempStance = stance
    End Sub

End Class
