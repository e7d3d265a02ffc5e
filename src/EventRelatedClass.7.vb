' Holds event actions that change the game state in game.Data: placing a new unit copied from a
' template unit, queueing a scenario file to load, setting a regime's sleep flag, merging one
' regime into another, and changing a people's production modifier. Each action takes its targets
' from integer parameters plus a data string, and the map-based actions use the map chosen by
' game.EditObj.EventMap. Unit placement runs in a fixed order: tag substitution in the name
' string, then copying and setting up the unit, naming it, linking it to an HQ, and finally a
' combat or territory check followed by an optional follow-up event.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Places a copy of the first unit whose PreDef equals predef at hex (x, y) for regime regnr,
    ''' with datastring as an optional name. The name text is expanded first, then the unit is
    ''' created and configured, and last the hex is either fought over or claimed. If no template
    ''' unit matches, the sub returns before any unit is created, and the expanded name is
    ''' discarded.
    ''' </summary>
    Public Sub ExecAddUnit(ByVal predef As Integer, ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim u As Integer
        Dim uid As Integer
        Dim tempstring As String
        Dim newu As Integer
        Dim startsf As Integer
        Dim tempsf As Integer
        Dim j As Integer
        Dim haschanged As Boolean

        'handle tempstring input for unit naming (events are the only place where this can be handled)
        Dim stopper As Integer = 1
        ' Each pass replaces the first [tempstring]n[/tempstring] pair with
        ' game.Data.RealTempString(n) and runs again until no usable pair remains. The loop also
        ' stops when the first closing tag does not come after the first opening tag. For example,
        ' "[tempstring]2[/tempstring] Guards" with RealTempString(2) = "Iron" becomes "Iron
        ' Guards".
        While stopper = 1
            stopper = 0
            Dim tempstringstart As Integer = InStr(datastring, "[tempstring]")
            If tempstringstart > 0 Then
                Dim tempstringend As Integer = InStr(datastring, "[/tempstring]")
                If tempstringend > tempstringstart And tempstringend > 0 Then
                    Dim newstring As String = Mid(datastring, tempstringstart + Len("[tempstring]"), tempstringend - (tempstringstart + Len("[tempstring]")))
                    Dim tempstringslot As Integer = Val(newstring)
                    Dim insertstring As String = game.Data.RealTempString(tempstringslot)
                    Dim writestring As String = Left(datastring, tempstringstart - 1) + insertstring + Mid(datastring, tempstringend + Len("[/tempstring]"))
                    datastring = writestring
                    stopper = 1
                End If
            End If
        End While

        'handle tempvar input for unit naming (events are the only place where this can be handled)
        stopper = 1
        ' Works like the tempstring loop but inserts the number TempVar(n). Str gives positive
        ' numbers a leading space, which Trim removes, so TempVar(3) = 7 turns
        ' "[tempvar]3[/tempvar]th Corps" into "7th Corps".
        While stopper = 1
            stopper = 0
            Dim tempstringstart As Integer = InStr(datastring, "[tempvar]")
            If tempstringstart > 0 Then
                Dim tempstringend As Integer = InStr(datastring, "[/tempvar]")
                If tempstringend > tempstringstart And tempstringend > 0 Then
                    Dim newstring As String = Mid(datastring, tempstringstart + Len("[tempvar]"), tempstringend - (tempstringstart + Len("[tempvar]")))
                    Dim tempstringslot As Integer = Val(newstring)
                    Dim insertstring As String = Trim(Str(game.Data.TempVar(tempstringslot)))
                    Dim writestring As String = Left(datastring, tempstringstart - 1) + insertstring + Mid(datastring, tempstringend + Len("[/tempvar]"))
                    datastring = writestring
                    stopper = 1
                End If
            End If
        End While

        'handle gamevar input for unit naming (events are the only place where this can be handled)
        stopper = 1
        ' Works the same way but inserts GameSlot(n), trimmed in the same manner.
        While stopper = 1
            stopper = 0
            Dim tempstringstart As Integer = InStr(datastring, "[gamevar]")
            If tempstringstart > 0 Then
                Dim tempstringend As Integer = InStr(datastring, "[/gamevar]")
                If tempstringend > tempstringstart And tempstringend > 0 Then
                    Dim newstring As String = Mid(datastring, tempstringstart + Len("[gamevar]"), tempstringend - (tempstringstart + Len("[gamevar]")))
                    Dim tempstringslot As Integer = Val(newstring)
                    Dim insertstring As String = Trim(Str(game.Data.GameSlot(tempstringslot)))
                    Dim writestring As String = Left(datastring, tempstringstart - 1) + insertstring + Mid(datastring, tempstringend + Len("[/gamevar]"))
                    datastring = writestring
                    stopper = 1
                End If
            End If
        End While

        'handle regimevar input for unit naming (events are the only place where this can be handled)
        Dim tempstringstart2 As Integer = InStr(datastring, "[regimevar]")
        If tempstringstart2 > 0 Then
            Dim tempstringend2 As Integer = InStr(datastring, "[/regimevar]")
            If tempstringend2 > tempstringstart2 And tempstringend2 > 0 Then
                Dim tempstring2 As String = Mid(datastring, tempstringstart2 + Len("[regimevar]"), tempstringend2 - (tempstringstart2 + Len("[regimevar]")))
                Dim tempstringsplit As Integer = InStr(tempstring2, ",")
                If tempstringsplit > 0 Then
                    Dim newstring As String = Left(tempstring2, tempstringsplit - 1)
                    Dim currentregime As Integer = Val(newstring)
                    newstring = Mid(tempstring2, tempstringsplit + 1)
                    Dim tempstringslot As Integer = Val(newstring)
                    newstring = Trim(Str(game.Data.RegimeObj(currentregime).RegimeSlot(tempstringslot)))
                    Dim writestring As String = Left(datastring, tempstringstart2 - 1) + newstring + Mid(datastring, tempstringend2 + Len("[/regimevar]"))
                    datastring = writestring
                    stopper = 1
                End If
            End If
        End If

        ' Only the lowest index whose PreDef matches is used as the template.
        uid = -1
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = predef Then
                uid = u
                Exit For
            End If
        Next u
        If uid = -1 Then Exit Sub

        ' The new unit starts as a copy of the template, and the fields set below then override
        ' what the copy brought with it.
        newu = game.Data.AddUnit(x, y, game.EditObj.EventMap)
        game.HandyFunctionsObj.CopyUnit(newu, uid, True)

        If True = True Then
            ' Zone of control and recon are set around the hex for regnr before any combat check,
            ' so that the visibility test further down can take them into account.
            game.HandyFunctionsObj.SetOnlyZOCAround(x, y, game.EditObj.EventMap, regnr, newu)
        End If
        If True = True Then
            game.HandyFunctionsObj.SetOnlyReconAround(x, y, game.EditObj.EventMap, regnr, newu)
        End If

        'Add historical unit info if rule 343 is enabled
        If game.Data.RuleVar(343) = 1 And game.Data.UnitObj(newu).IsHQ Then
            'add to historical units and unit hirarchy if no historical unit already there
            game.Data.AddHistoricalUnit()
            ' AddHistoricalUnit has just appended an entry, so HistoricalUnitCounter is that new
            ' entry's index. The officer is recruited for that same entry.
            game.Data.UnitObj(newu).Historical = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = regnr
            game.ProcessingObj.RecruitOfficer(regnr, False, game.Data.HistoricalUnitCounter, -1)
        End If

        ' A name that is still non-empty after substitution takes the place of the template's
        ' copied name.
        If Len(datastring) > 0 Then
            game.Data.UnitObj(newu).Name = datastring
        End If

        game.Data.UnitObj(newu).Regime = regnr
        game.Data.UnitObj(newu).TempOwner = regnr
        ' Setting PreDef to -1 marks this unit as a placed unit rather than a template. The
        ' nearest-HQ search below only considers units with PreDef = -1.
        game.Data.UnitObj(newu).PreDef = -1
        game.Data.UnitObj(newu).SODefendPercent = 50
        game.Data.UnitObj(newu).SOSupReqPercent = 100
        game.Data.UnitObj(newu).SOInterceptRdnStop = 100
        game.Data.UnitObj(newu).SOReplacementPercent = 100
        game.Data.UnitObj(newu).SupplyConsume = 100

        'set unit supply
        If game.Data.UnitObj(newu).IsHQ = False Then
            ' A non-HQ unit's supply is set to exactly its need. An HQ keeps the supply copied
            ' from the template and gets its own need added on top.
            game.Data.UnitObj(newu).Supply = game.HandyFunctionsObj.UnitSupplyNeed(newu, False)
        Else
            game.Data.UnitObj(newu).Supply += game.HandyFunctionsObj.UnitSupplyNeed(newu, False)
        End If

        game.Data.UnitObj(newu).X = x
        game.Data.UnitObj(newu).Y = y

        'set unit max entrench
        haschanged = True
        ' Each pass resets every subformation's entrenchment to the hex minimum for its unit group
        ' and upgrades any type that can upgrade. Passes repeat while anything was upgraded, so a
        ' chain of upgrades (A to B to C) is fully applied within one call.
        Do While haschanged = True
            haschanged = False
            For startsf = 0 To game.Data.UnitObj(newu).SFCount
                tempsf = game.Data.UnitObj(newu).SFList(startsf)
                game.Data.SFObj(tempsf).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(newu).X, game.Data.UnitObj(newu).Y, game.EditObj.EventMap, game.Data.SFTypeObj(game.Data.SFObj(tempsf).Type).UnitGroup)
                If game.Data.SFTypeObj(game.Data.SFObj(tempsf).Type).UpgradeToo > -1 Then
                    If game.HandyFunctionsObj.CanUpgrade(tempsf, newu, True) = True Then
                        haschanged = True
                        game.Data.SFObj(tempsf).Type = game.Data.SFTypeObj(game.Data.SFObj(tempsf).Type).UpgradeToo
                    End If
                End If
            Next startsf
        Loop

        ' This is measured after the upgrades, so the start power reflects the final subformation
        ' types.
        game.Data.UnitObj(newu).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(newu, True, True)

        'give name if none given yet
        If Len(game.Data.UnitObj(newu).Name) < 2 Then
            ' No predefined name - construct one from the regime's
            ' number of units/HQs formed so far
            Dim newname As String = ""

            ' The regime's running counters are increased before use, so the first generated unit
            ' of a regime is numbered 1.
            Dim r As Integer = regnr

            Dim l As Boolean
            l = game.Data.UnitObj(newu).IsHQ
            If Not l Then
                game.Data.RegimeObj(r).UnitNumber += 1
                newname = Trim(Str(game.Data.RegimeObj(r).UnitNumber))
                ' The ordinal suffix comes from the last digit, but a last two digits of 11, 12 or
                ' 13 give "th". For example, 21 gives "21st", 11 gives "11th", 112 gives "112th"
                ' and 103 gives "103rd".
                If (game.Data.RegimeObj(r).UnitNumber + 10) Mod 10 = 1 And ((game.Data.RegimeObj(r).UnitNumber + 100) Mod 100 <> 11) Then
                    newname += "st"
                Else
                    If (game.Data.RegimeObj(r).UnitNumber + 10) Mod 10 = 2 And ((game.Data.RegimeObj(r).UnitNumber + 100) Mod 100 <> 12) Then
                        newname += "nd"
                    Else
                        If (game.Data.RegimeObj(r).UnitNumber + 10) Mod 10 = 3 And ((game.Data.RegimeObj(r).UnitNumber + 100) Mod 100 <> 13) Then
                            newname += "rd"
                        Else
                            newname += "th"
                        End If
                    End If
                End If

                newname += " " + game.Data.RegimeObj(r).UnitName

                game.Data.UnitObj(newu).Name = newname
            Else
                game.Data.RegimeObj(r).HQNumber += 1
                newname = Trim(Str(game.Data.RegimeObj(r).HQNumber))
                ' This uses the same suffix rule as for units, applied to the HQ counter.
                If (game.Data.RegimeObj(r).HQNumber + 10) Mod 10 = 1 And ((game.Data.RegimeObj(r).HQNumber + 100) Mod 100 <> 11) Then
                    newname += "st"
                Else
                    If (game.Data.RegimeObj(r).HQNumber + 10) Mod 10 = 2 And ((game.Data.RegimeObj(r).HQNumber + 100) Mod 100 <> 12) Then
                        newname += "nd"
                    Else
                        If (game.Data.RegimeObj(r).HQNumber + 10) Mod 10 = 3 And ((game.Data.RegimeObj(r).HQNumber + 100) Mod 100 <> 13) Then
                            newname += "rd"
                        Else
                            newname += "th"
                        End If
                    End If
                End If

                newname += " " + game.Data.RegimeObj(r).HQName

                game.Data.UnitObj(newu).Name = newname
            End If
        End If

        ' A historical unit set in EditObj takes precedence: its name replaces a generated name,
        ' but not one supplied through datastring. Its StartSize counts one more unit that was
        ' created from it.
        If game.EditObj.TempHisUnit > -1 Then
            If Len(datastring) < 1 Then game.Data.UnitObj(newu).Name = game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).Name
            game.Data.UnitObj(newu).Historical = game.EditObj.TempHisUnit
            game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).StartSize += 1
            game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).TempRegime = game.Data.UnitObj(newu).Regime
        End If

        'find nearest HQ of the regime
        Dim lowhqd As Integer = 9999
        Dim lowhqnr As Integer = -1
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr Then
                If game.Data.UnitObj(u).PreDef = -1 Then
                    ' The new unit is excluded so that a newly placed HQ does not become its own
                    ' HQ.
                    If game.Data.UnitObj(u).IsHQ And Not (u = newu) Then
                        ' Distance is measured from each HQ's own map to (x, y) on the event map.
                        Dim curdist As Integer = game.HandyFunctionsObj.Distance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, x, y, game.EditObj.EventMap, 9999)
                        If curdist < lowhqd Then
                            lowhqd = curdist
                            lowhqnr = u
                        End If
                    End If
                End If
            End If
        Next u

        'set new unit's HQ
        If lowhqnr > -1 Then
            game.Data.UnitObj(newu).HQ = lowhqnr
            game.Data.UnitObj(newu).Regime = game.Data.UnitObj(lowhqnr).Regime
        End If

        ' A hex owned by a regime with which regnr has relation value 2 is handled like the
        ' regime's own hex, so it skips the combat check.
        Dim tempcheckzoc As Boolean = False
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime > -1 Then
            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime) = 2 Then
                tempcheckzoc = True
            End If
        End If

        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Or tempcheckzoc Then
            'aha - we are in a hex of our own regime or allied regime - so no combat check
        Else
            ' Combat is started only when enemy units in the hex are visible to regnr. Otherwise
            ' the hex is simply taken over.
            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, game.EditObj.EventMap, regnr, True, False, False) Then
                'combat
                game.TempCombat = New CombatClass(game)

                Dim targetcoord As New Coordinate
                targetcoord.x = x
                targetcoord.y = y

                ' The new unit is the only entry in the list of attacking units passed to Init.
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.TempUnitList.add(newu, -1)

                game.TempCombat.Init(targetcoord, 1, game.EditObj.TempUnitList, 31)

                game.TempCombat.DoBattle()
                game.TempCombat.EndBattle()
            Else
                ' Sea hexes keep their owner, but the step counter and the history entry are still
                ' recorded.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = False Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr
                End If
                game.Data.StepNr += 1
                game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit appears", -1)
            End If
        End If

        ' A positive value of rule 843 is used as the number of an event to run after every unit
        ' placement that gets this far.
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
        End If
    End Sub

    ''' <summary>
    ''' Does not load anything by itself. It only stores the full path in game.Data.LoadGame once
    ''' the file exists. The path is built from game.AppPath and datastring. A scenario directory in
    ''' the data comes first, then the mod's scenario directory, then the default "scenarios"
    ''' folder. A directory value one character long is ignored.
    ''' </summary>
    Public Sub ExecLoad(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim filen As String = game.AppPath & "scenarios\" & datastring
        If Len(game.Data.ScenarioDir) > 1 Then
            filen = game.AppPath + game.Data.ScenarioDir + "\" & datastring
        Else
            If game.ModScenarioDir.Length > 1 Then
                filen = game.AppPath + game.ModScenarioDir + "\" & datastring
            End If
        End If

        ' If the file is missing, a message box is shown and LoadGame keeps its previous value.
        If System.IO.File.Exists(filen) Then
            game.Data.LoadGame = filen
        Else
            'handle error message
            MsgBox("Load Exec specified file that does not exist: " & filen)
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' A sleepset of 1 puts the regime to sleep, and any other value wakes it.
    ''' </summary>
    Public Sub ExecSetSleep(ByVal regnr As Integer, ByVal sleepset As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        If sleepset = 1 Then game.Data.RegimeObj(regnr).Sleep = True Else game.Data.RegimeObj(regnr).Sleep = False
    End Sub

    ''' <summary>
    ''' Merges regime regnr into toregnr. All of regnr's hexes change owner. unitstoo = 1 moves its
    ''' units to toregnr, and any other value removes them. Only values below 1 also clear city
    ''' production. Statistics are added to toregnr, and production that toregnr cannot build is
    ''' dropped.
    ''' </summary>
    Public Sub ExecJoinRegime(ByVal regnr As Integer, ByVal toregnr As Integer, ByVal unitstoo As Integer, ByVal data4 As Integer, ByVal datastring As String)
        'toregnr overrules unitstoo, regnr rules in all respects

        Dim u As Integer
        Dim r As Integer
        Dim tempregime As Integer
        Dim tempreal As Boolean
        Dim i As Integer
        Dim loc As Integer
        Dim s As Integer


        'REMOVE PRODUCTION FROM ALL LOCATION IF REGIMES JOIN TOGETHER (doing this for safety)
        If unitstoo < 1 Then
            For i = 0 To game.Data.LocCounter
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(i).X, game.Data.LocObj(i).Y).Regime = regnr Then
                    'removes all new production immediately in cities
                    For u = 0 To 3
                        game.Data.LocObj(i).Production(u) = -1
                        game.Data.LocObj(i).ProdPercent(u) = 0
                        game.Data.LocObj(i).ProdPointRemainder(u) = 0

                        'automatically start new automatic production if set
                        If game.Data.LocTypeObj(game.Data.LocObj(i).Type).AutoProd > -1 Then
                            game.Data.LocObj(i).ProdPercent(0) = 100
                            game.Data.LocObj(i).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(i).Type).AutoProd
                        End If
                    Next u
                End If
            Next i
        End If

        'change regime for all hexes
        For r = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For u = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(r, u).Regime = regnr Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(r, u).Regime = toregnr

                    'new code, only active if events do this
                    loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(r, u).Location
                    ' A location in a hex that changes owner loses its production and its HQ link,
                    ' but only when unitstoo is below 1.
                    If loc > -1 And unitstoo < 1 Then
                        For s = 0 To 3
                            game.Data.LocObj(loc).ProdPercent(s) = 0
                            game.Data.LocObj(loc).ProdPointRemainder(s) = 0
                            game.Data.LocObj(loc).ProdPercent(s) = 0
                            game.Data.LocObj(loc).Production(s) = -1
                        Next s
                        game.Data.LocObj(loc).HQ = -1
                    End If

                    If toregnr > -1 Then
                        ' The receiving regime gets a recon value of 999 on every hex it gains.
                        ' MaxRecon is set as well only when it is currently that regime's turn.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(r, u).ReconPts(toregnr) = 999

                        If game.Data.Turn = toregnr And toregnr <> -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(r, u).MaxRecon = 999
                        End If
                    End If
                End If
            Next u
        Next r

        'assign all units to new regime or disband them if unitstoo <> 1
        For u = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(u).Regime = regnr Then
                If unitstoo = 1 Then
                    'set unit to new regime
                    game.Data.UnitObj(u).Regime = toregnr
                    game.Data.UnitObj(u).AIPlanRef = Nothing
                    game.Data.UnitObj(u).AIUnitGoal = AIGoal.None
                Else
                    'disband unit
                    game.Data.RemoveUnit(u, game)
                End If
            End If
        Next u

        'assign structure losses
        For tempregime = 0 To game.Data.SFTypeCounter
            For r = 0 To game.Data.Round
                If regnr > -1 And toregnr > -1 Then
                    game.Data.RegimeObj(toregnr).SLoss(tempregime, r) += game.Data.RegimeObj(regnr).SLoss(tempregime, r)
                    game.Data.RegimeObj(toregnr).SKills(tempregime, r) += game.Data.RegimeObj(regnr).SKills(tempregime, r)
                    game.Data.RegimeObj(toregnr).SPresent(tempregime, r) += game.Data.RegimeObj(regnr).SPresent(tempregime, r)
                End If
            Next r
        Next tempregime

        If toregnr > -1 Then
            'assign item losses
            For tempregime = 0 To game.Data.ItemTypeCounter
                For r = 0 To game.Data.Round
                    game.Data.RegimeObj(toregnr).SProd(tempregime, r) += game.Data.RegimeObj(regnr).SProd(tempregime, r)
                Next r
            Next tempregime
        End If

        'lose all production that new regime can't produce
        For i = 0 To game.Data.LocCounter
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(i).X, game.Data.LocObj(i).Y).Regime = toregnr Then
                For s = 0 To 3
                    If game.Data.LocObj(i).Production(s) > -1 Then
                        If game.HandyFunctionsObj.CanProduceItem(i, toregnr, game.Data.LocObj(i).Production(s), -1, False, True).result = False Then
                            game.Data.LocObj(i).ProdPercent(s) = 0
                            game.Data.LocObj(i).ProdPointRemainder(s) = 0
                            game.Data.LocObj(i).ProdPercent(s) = 0
                            game.Data.LocObj(i).Production(s) = -1
                        End If
                    End If
                Next s
            End If
        Next i

    End Sub
    Public Sub ExecChangeProdMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' The "/" operator is floating-point division, so a newpercent of 150 stores 1.5 and 0
        ' stores 0.
        game.Data.PeopleObj(pplnr).ProdMod(pplgroup) = newpercent / 100
    End Sub
End Class
