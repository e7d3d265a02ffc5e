' Event handlers that apply scripted changes straight to the shared game data. They cover unit
' entrenchment and people, subformation type variables, location production, unit and historical
' unit names, AI settings, diplomatic offers, production modifiers, location type stats and
' historical unit variables. Each handler takes four parameters plus a string and writes through
' game or BitmapStore, and several ignore some of their parameters. ExecAIAutoChangeProd picks a
' unit from a location's HQ chain at random, weighted by power points, and asks game.AIObj for an
' item to produce. ExecSetHisVar and ExecRemoveHisVar keep three parallel arrays in step, indexed
' 0 to HisVarCount.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Adds entr, which may be negative, to the entrenchment of each subformation in the unit, then
    ''' clamps the result between 0 and the maximum for that subformation. Example: current 40 with
    ''' entr -50 gives -10, clamped to 0; current 80 with entr +30 and a maximum of 100 gives 110,
    ''' clamped to 100.
    ''' </summary>
    Public Sub ExecChangeUnitEntrenchment(ByVal unr As Int32, ByVal entr As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim i, n, grnd, grp, maxentr As Int32
        Dim unr2 As Int32
        grnd = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType
        ' The loop runs to SFCount inclusive, so SFCount is the last index into SFList, not the
        ' number of entries.
        For i = 0 To game.Data.UnitObj(unr).SFCount
            unr2 = game.Data.UnitObj(unr).SFList(i)
            game.Data.SFObj(unr2).CurrentEntrench += entr
            grp = game.Data.SFTypeObj(game.Data.SFObj(unr2).Type).UnitGroup
            If 0 > game.Data.SFObj(unr2).CurrentEntrench Then game.Data.SFObj(unr2).CurrentEntrench = 0
            ' The maximum depends on the unit's hex and map and on the subformation's unit group,
            ' so it is looked up again for each subformation.
            maxentr = game.HandyFunctionsObj.GetMaximumEntrench(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, grp)
            If game.Data.SFObj(unr2).CurrentEntrench > maxentr Then game.Data.SFObj(unr2).CurrentEntrench = maxentr
        Next i
    End Sub
    Public Sub ExecSetSFTypeVar(ByVal sft As Int32, ByVal var As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' var is used directly as the index into the type's variable array, and dat3 is the value
        ' stored.
        game.Data.SFTypeObj(sft).SFTypeVar(var) = dat3
    End Sub
    ''' <summary>
    ''' Works on the location at the hex held in EditObj.AreaX/AreaY on map 0, not on a location
    ''' passed in. It does nothing if no area is set, the hex has no location or slot is outside 0
    ''' to 3.
    ''' </summary>
    Public Sub ExecSetProduction(ByVal slot As Int32, ByVal prod As Int32, ByVal perc As Int32, ByVal rema As Int32, ByVal datastring As String)
        Dim i As Int32
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            i = game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).Location
            If i > -1 Then
                If slot >= 0 And slot <= 3 Then
                    game.Data.LocObj(i).Production(slot) = prod
                    game.Data.LocObj(i).ProdPercent(slot) = perc
                    ' A rema below 1 discards the points already accumulated for the slot; 1 or
                    ' more keeps them.
                    If rema < 1 Then game.Data.LocObj(i).ProdPointRemainder(slot) = 0
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Renames the unit. If it has a historical unit, it also renames every unit sharing it and the
    ''' historical record, whose CounterString is set to dat3. Example: units 5 and 9 share
    ''' historical 2, so renaming unit 5 renames both and record 2.
    ''' </summary>
    Public Sub ExecSetUnitName(ByVal unr As Int32, ByVal nam As String, ByVal dat3 As String, ByVal dat4 As Int32, ByVal datastring As String)
        Dim t, u As Int32
        t = game.Data.UnitObj(unr).Historical
        For u = 0 To game.Data.UnitCounter
            ' The t > -1 guard stops all units without a historical unit from being renamed
            ' together, and u = unr still renames the target itself.
            If (game.Data.UnitObj(u).Historical = t And t > -1) Or u = unr Then
                game.Data.UnitObj(u).Name = nam
            End If
        Next u
        If t > -1 Then
            game.Data.HistoricalUnitObj(t).Name = nam
            game.Data.HistoricalUnitObj(t).CounterString = dat3
        End If
    End Sub
    Public Sub ExecDateMode(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' dat1 0 clears AlternateRound to -1, dat1 1 sets it to dat2, and any other value leaves
        ' it unchanged.
        If dat1 = 0 Then
            game.Data.AlternateRound = -1
        ElseIf dat1 = 1 Then
            game.Data.AlternateRound = dat2
        End If
    End Sub
    Public Sub ExecUnitPeopleModify(ByVal unr As Int32, ByVal pplold As Int32, ByVal pplnew As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim i, n As Int32
        ' An out-of-range unit number is ignored rather than indexing past the unit array.
        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub
        End If
        For i = 0 To game.Data.UnitObj(unr).SFCount
            n = game.Data.UnitObj(unr).SFList(i)
            ' pplold -1 matches every subformation, so all of them get pplnew.
            If game.Data.SFObj(n).People = pplold Or pplold = -1 Then game.Data.SFObj(n).People = pplnew
        Next i
    End Sub
    Public Sub ExecSetUnitSelected(ByVal unr As Int32, ByVal pplold As Int32, ByVal pplnew As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.EditObj.UnitSelected = unr
    End Sub
    ''' <summary>
    ''' Changes production at a location that has an HQ, in one of two modes. Fill mode sets slot 0
    ''' when no filter is given. Replace mode swaps each slot matching fromitemtyp or fromaigroup.
    ''' tooaigroup -1 takes ProdGetPPItem's choice, and any other value asks FindBestSuitedItemType
    ''' for the randomly chosen unit.
    ''' </summary>
    Public Sub ExecAIAutoChangeProd(ByVal loc As Int32, ByVal fromitemtyp As Int32, ByVal fromaigroup As Int32, ByVal tooaigroup As Int32, ByVal datastring As String)
        Dim i, m, it, itg, good, sft As Int32
        Dim locgroup As SimpleList
        Dim k, t, sum, su As Int32
        If game.Data.LocObj(loc).HQ = -1 Then Exit Sub
        ' When all four slots are empty there is nothing to replace, so both filters are cleared
        ' to force fill mode.
        If game.Data.LocObj(loc).Production(0) = -1 Then
            If game.Data.LocObj(loc).Production(1) = -1 Then
                If game.Data.LocObj(loc).Production(2) = -1 Then
                    If game.Data.LocObj(loc).Production(3) = -1 Then
                        fromitemtyp = -1
                        fromaigroup = -1
                    End If
                End If
            End If
        End If
        If fromitemtyp = -1 And fromaigroup = -1 Then
            locgroup = New SimpleList
            sum = 0
            ' Collects units of the regime whose turn it is, inside the location's HQ chain and
            ' with positive power points, using the points as weights.
            For k = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(k).Regime = game.Data.Turn Then
                    If game.HandyFunctionsObj.IsUnitInHQChain(k, game.Data.LocObj(loc).HQ) = True Then
                        t = game.HandyFunctionsObj.GetPowerPtsAbsolute(k, False, True)
                        If t > 0 Then
                            sum += t
                            locgroup.Add(k, t, 0, 0, 0, 0, 0, True)
                        End If
                    End If
                End If
            Next k
            If sum > 0 Then
                ' Weighted roll: the first unit whose running total reaches the roll, with a
                ' tolerance of 1, wins. Example: weights 30 and 70 with a roll of 50 fail at 30
                ' (50 <= 31 is false) and pick the second unit at 100.
                sum = CInt(Rnd() * sum)
                it = -1
                su = 0
                For k = 0 To locgroup.Counter
                    su += locgroup.Weight(k)
                    If sum <= su + 1 Then
                        If tooaigroup = -1 Then
                            it = game.AIObj.ProdGetPPItem(loc)
                        Else
                            ' The budget passed is the slot's ProdPercent times the location
                            ' type's MaxProd. i is not assigned in this branch, so it stays 0 and
                            ' slot 0's percentage is used.
                            it = game.AIObj.FindBestSuitedItemType(locgroup.Id(k), tooaigroup, game.Data.LocObj(loc).ProdPercent(i) * game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd, loc, True, 30)
                        End If
                        Exit For
                    End If
                Next k
                If it > -1 Then
                    ' Accepts subformation or supply items. Slot 0 gets 100% and the other slots
                    ' 0%, but their Production entries are left as they were.
                    If game.Data.ItemTypeObj(it).IsSFType > -1 Or game.Data.ItemTypeObj(it).IsSupply = True Then
                        game.Data.LocObj(loc).Production(0) = it
                        game.Data.LocObj(loc).ProdPercent(0) = 100
                        game.Data.LocObj(loc).ProdPercent(1) = 0
                        game.Data.LocObj(loc).ProdPercent(2) = 0
                        game.Data.LocObj(loc).ProdPercent(3) = 0
                    End If
                End If
            End If
        Else
            For i = 0 To 3
                it = game.Data.LocObj(loc).Production(i)
                If it > -1 Then
                    good = 0
                    ' A slot qualifies if it produces exactly fromitemtyp, or if its item is a
                    ' subformation type scoring above 0 for fromaigroup.
                    If it = fromitemtyp Then
                        good = 1
                    ElseIf fromaigroup > -1 Then
                        sft = game.Data.ItemTypeObj(it).IsSFType
                        If sft > -1 Then
                            If game.Data.SFTypeObj(sft).AIRoleScore(fromaigroup) > 0 Then
                                good = 1
                            End If
                        End If
                    End If
                    If good = 1 Then
                        locgroup = New SimpleList
                        sum = 0
                        ' The candidate list is rebuilt and a fresh roll drawn for each qualifying
                        ' slot, so different slots can be served by different units.
                        For k = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(k).Regime = game.Data.Turn Then
                                If game.HandyFunctionsObj.IsUnitInHQChain(k, game.Data.LocObj(loc).HQ) = True Then
                                    t = game.HandyFunctionsObj.GetPowerPtsAbsolute(k, False, True)
                                    If t > 0 Then
                                        sum += t
                                        locgroup.Add(k, t, 0, 0, 0, 0, 0, True)
                                    End If
                                End If
                            End If
                        Next k
                        If sum > 0 Then
                            sum = CInt(Rnd() * sum)
                            it = -1
                            su = 0
                            For k = 0 To locgroup.Counter
                                su += locgroup.Weight(k)
                                If sum <= su + 1 Then
                                    If tooaigroup = -1 Then
                                        it = game.AIObj.ProdGetPPItem(loc)
                                    Else
                                        ' Here i is the current slot, so the budget follows this
                                        ' slot's own percentage.
                                        it = game.AIObj.FindBestSuitedItemType(locgroup.Id(k), tooaigroup, game.Data.LocObj(loc).ProdPercent(i) * game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd, loc, True, 30)
                                    End If
                                    Exit For
                                End If
                            Next k
                            If it > -1 Then
                                ' Only subformation items replace a slot in this mode, unlike fill
                                ' mode, and the slot keeps its percentage.
                                If game.Data.ItemTypeObj(it).IsSFType > -1 Then
                                    game.Data.LocObj(loc).Production(i) = it
                                End If
                            End If
                        End If
                    End If
                End If
            Next i
        End If
    End Sub
    Public Sub ExecAICombatMoveMod(ByVal t1 As Int32, ByVal t2 As Int32, ByVal t3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' For regime t1, t2 sets the combat help value and t3 sets the move help value.
        game.Data.RegimeObj(t1).AIHelpCombat = t2
        game.Data.RegimeObj(t1).AIHelpMove = t3
    End Sub
    Public Sub ExecAIChangeRoleScore(ByVal t1 As Int32, ByVal t2 As Int32, ByVal t3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(t1).AIRoleScore(t2) = t3
    End Sub
    ''' <summary>
    ''' Reloads each stored bitmap whose path contains s1 from the same path with s1 replaced by s2,
    ''' keeping its system and big flags.
    ''' </summary>
    Public Sub ExecChangeSystemGfx(ByVal s1 As String, ByVal s2 As String, ByVal t3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim i As Int32
        Dim s3 As String
        Dim st1, st2 As String
        ' Backslashes become forward slashes in s1, s2 and each stored name, so matching ignores
        ' the separator style. Example: "units\tank.png" with s1 "units\" and s2 "units2\" reloads
        ' "units2/tank.png".
        st1 = s1.Replace("\", "/")
        st2 = s2.Replace("\", "/")
        For i = 0 To BitmapStore.Counter
            s3 = BitmapStore.tmpFileName(i).Replace("\", "/")
            If InStr(s3, st1) > 0 Then
                BitmapStore.ReloadFile(i, s3.Replace(st1, st2), BitmapStore.tmpIsSystem(i), BitmapStore.tmpIsBig(i), True)
            End If
        Next i
    End Sub
    Public Sub ExecAIResourceComplient(ByVal t1 As Int32, ByVal t2 As Int32, ByVal t3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.AIObj.ExecResourceComplient()
    End Sub
    Public Sub ExecChangeDipOffer(ByVal r1 As Int32, ByVal r2 As Int32, ByVal offer As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' Sets the offer regime r1 holds toward regime r2.
        game.Data.RegimeObj(r1).RegimeOffer(r2) = offer
    End Sub
    Public Sub ExecChangeProdMod2(ByVal r1 As Int32, ByVal r2 As Int32, ByVal r3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' dat4 from 1 to 4 picks which modifier array of people r1 is changed at index r2, and
        ' other values change nothing. r3 is a percentage, so 150 is stored as 1.5.
        If dat4 = 1 Then
            game.Data.PeopleObj(r1).ProdMod(r2) = CSng(r3 / 100)
        End If
        If dat4 = 2 Then
            game.Data.PeopleObj(r1).ProdMod2(r2) = CSng(r3 / 100)
        End If
        If dat4 = 3 Then
            game.Data.PeopleObj(r1).ProdMod3(r2) = CSng(r3 / 100)
        End If
        If dat4 = 4 Then
            game.Data.PeopleObj(r1).ProdMod4(r2) = CSng(r3 / 100)
        End If
    End Sub
    Public Sub ExecLocTypeStats(ByVal r1 As Int32, ByVal r2 As Int32, ByVal r3 As Int32, ByVal r4 As Int32, ByVal datastring As String)
        Dim i, n As Int32
        ' A negative value for r2, r3 or r4 leaves the matching stat unchanged.
        If r2 > -1 Then
            game.Data.LocTypeObj(r1).MaxProd = r2
        End If
        If r3 > -1 Then
            game.Data.LocTypeObj(r1).StructuralPts = r3
            ' New structural points are also copied to every existing location of this type,
            ' overwriting their current values.
            For i = 0 To game.Data.LocCounter
                If game.Data.LocObj(i).Type = r1 Then
                    game.Data.LocObj(i).StructuralPts = r3
                End If
            Next i
        End If
        If r4 > -1 Then
            game.Data.LocTypeObj(r1).AutoRecoverPts = r4
        End If
    End Sub
    Public Sub ExecSetHisVar(ByVal his As Int32, ByVal r2 As Int32, ByVal r3 As Int32, ByVal r4 As Int32, ByVal datastring As String)
        Dim i, n As Int32
        ' Updates the first variable of type r2 on the historical unit with this ID, or appends
        ' one if none exists. r4 above 0 also sets the NATO value; otherwise the NATO value is
        ' kept, or left at the array default on append.
        n = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        For i = 0 To game.Data.HistoricalUnitObj(n).HisVarCount
            If game.Data.HistoricalUnitObj(n).HisVarType(i) = r2 Then
                game.Data.HistoricalUnitObj(n).HisVarValue(i) = r3
                If r4 > 0 Then game.Data.HistoricalUnitObj(n).HisVarNato(i) = r4
                Exit Sub
            End If
        Next i
        ' Example: with HisVarCount 2 and no match, the count becomes 3 and index 3 receives the
        ' new entry. All three arrays grow together so they stay parallel.
        game.Data.HistoricalUnitObj(n).HisVarCount += 1
        ReDim Preserve game.Data.HistoricalUnitObj(n).HisVarNato(game.Data.HistoricalUnitObj(n).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(n).HisVarType(game.Data.HistoricalUnitObj(n).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(n).HisVarValue(game.Data.HistoricalUnitObj(n).HisVarCount)
        If r4 > 0 Then
            game.Data.HistoricalUnitObj(n).HisVarNato(game.Data.HistoricalUnitObj(n).HisVarCount) = r4
        End If
        game.Data.HistoricalUnitObj(n).HisVarType(game.Data.HistoricalUnitObj(n).HisVarCount) = r2
        game.Data.HistoricalUnitObj(n).HisVarValue(game.Data.HistoricalUnitObj(n).HisVarCount) = r3
    End Sub
    ''' <summary>
    ''' Removes only the first variable of type r2, shifting later entries down one place. Example:
    ''' types 4, 7, 9 with 7 removed become 4, 9 and HisVarCount goes from 2 to 1.
    ''' </summary>
    Public Sub ExecRemoveHisVar(ByVal his As Int32, ByVal r2 As Int32, ByVal r3 As Int32, ByVal r4 As Int32, ByVal datastring As String)
        Dim i, k, sn As Int32
        sn = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        For i = 0 To game.Data.HistoricalUnitObj(sn).HisVarCount
            If game.Data.HistoricalUnitObj(sn).HisVarType(i) = r2 Then
                For k = i To game.Data.HistoricalUnitObj(sn).HisVarCount - 1
                    game.Data.HistoricalUnitObj(sn).HisVarType(k) = game.Data.HistoricalUnitObj(sn).HisVarType(k + 1)
                    game.Data.HistoricalUnitObj(sn).HisVarValue(k) = game.Data.HistoricalUnitObj(sn).HisVarValue(k + 1)
                    game.Data.HistoricalUnitObj(sn).HisVarNato(k) = game.Data.HistoricalUnitObj(sn).HisVarNato(k + 1)
                Next k
                game.Data.HistoricalUnitObj(sn).HisVarCount -= 1
                ' When the last entry is removed the count drops to -1, and the arrays are not
                ' resized, so they keep their old length.
                If game.Data.HistoricalUnitObj(sn).HisVarCount > -1 Then
                    ReDim Preserve game.Data.HistoricalUnitObj(sn).HisVarType(game.Data.HistoricalUnitObj(sn).HisVarCount)
                    ReDim Preserve game.Data.HistoricalUnitObj(sn).HisVarValue(game.Data.HistoricalUnitObj(sn).HisVarCount)
                    ReDim Preserve game.Data.HistoricalUnitObj(sn).HisVarNato(game.Data.HistoricalUnitObj(sn).HisVarCount)
                End If
                Exit For
            End If
        Next i
    End Sub
End Class
