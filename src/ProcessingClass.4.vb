' Runs per-turn upkeep for units and their subformations, the entries listed in each unit's
' SFList. It covers entrenchment, morale recovery, experience gain, and supply use that drives
' readiness, action points and EP. DoMorale and DoTraining both scale their gains by HQ staff
' through GetStaffPercent and Gethqpow. ApToSf skips units whose UnitIsGiven flag is set, and
' DoTraining clears that flag for the current turn's regime, so which of the two runs first
' decides whether such units draw supply this turn. The AutoReinforce functions pick a matching
' subformation in a unit or its HQ, and AddPLog appends text to the plog array.
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Raises entrenchment for every land subformation of the regime's placed, non-predefined
    ''' units. The result is kept between the hex's combined DefBonus and DefBonusMax for the
    ''' subformation's unit group. With onlyauto set, no EntrenchPower is added, so only that floor
    ''' and cap are applied.
    ''' </summary>
    Public Sub DoEntrench(ByVal regnr As Integer, Optional ByVal onlyauto As Boolean = False)


        ' UnitCounter is the last valid unit index, so -1 means there are no units.
        If game.Data.UnitCounter < 0 Then Exit Sub

        Dim u, a As Integer
        Dim z As Integer
        Dim uptype As Integer
        Dim lt, loc, entr, maxbon, gu As Integer
        Dim sf As Integer

        For u = 0 To game.Data.UnitCounter
            ' X of -1 marks a unit that is not on the map, so it has no hex to read terrain from.
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).PreDef <= (-1) Then
                If game.Data.UnitObj(u).SFCount > (-1) Then
                    For z = 0 To game.Data.UnitObj(u).SFCount
                        sf = game.Data.UnitObj(u).SFList(z)
                        a = game.Data.SFObj(sf).Ap
                        uptype = game.Data.SFObj(sf).Type
                        gu = game.Data.SFTypeObj(uptype).UnitGroup

                        ' Only Theater 0 types are handled; other theaters keep their entrenchment
                        ' unchanged.
                        If game.Data.SFTypeObj(uptype).Theater = 0 Then

                            lt = game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).LandscapeType
                            loc = game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).Location

                            ' Sea hexes give no entrenchment change at all, not even the floor or
                            ' cap below.
                            If game.Data.LandscapeTypeObj(lt).IsSea = False Then
                                entr = Int(game.Data.SFTypeObj(uptype).EntrenchPower)
                                If onlyauto = True Then entr = 0
                                game.Data.SFObj(sf).CurrentEntrench += entr

                                ' The floor is the landscape's DefBonus plus, when the hex has a
                                ' location whose type has a PictureLT, that landscape's DefBonus
                                ' for the same unit group.
                                maxbon = game.Data.LandscapeTypeObj(lt).DefBonus(gu)
                                If loc > -1 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > -1 Then maxbon += game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonus(gu)
                                End If

                                ' Example: CurrentEntrench 20 plus EntrenchPower 15 gives 35. A
                                ' floor of 10+5=15 leaves 35.
                                If maxbon > game.Data.SFObj(sf).CurrentEntrench Then game.Data.SFObj(sf).CurrentEntrench = maxbon

                                ' The ceiling is built the same way from DefBonusMax. It is
                                ' applied after the floor, so if the ceiling is below the floor,
                                ' the ceiling wins.
                                maxbon = game.Data.LandscapeTypeObj(lt).DefBonusMax(gu)
                                If loc > -1 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > -1 Then maxbon += game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonusMax(gu)
                                End If

                                ' Continuing the example, DefBonusMax 25+5=30 clamps 35 down to
                                ' 30.
                                If maxbon < game.Data.SFObj(sf).CurrentEntrench Then game.Data.SFObj(sf).CurrentEntrench = maxbon
                                ' Hard upper limit, whatever the terrain values are.
                                If game.Data.SFObj(sf).CurrentEntrench > 9999 Then game.Data.SFObj(sf).CurrentEntrench = 9999
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Moves each subformation's morale up toward a target derived from its people and the regime,
    ''' never past that target. There is no map-position check, so units off the map recover too.
    ''' </summary>
    Sub DoMorale(ByVal regnr As Integer)
        Dim u As Integer
        Dim a As Integer
        Dim hq As Integer
        Dim pc As Integer
        Dim mor As Integer
        Dim f As Integer
        Dim uptype As Integer
        Dim people As Integer
        ' This is the people group of the regime's own people. It selects which entry of each
        ' subformation people's BaseMorale array applies.
        Dim poppl As Integer = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup
        Dim temp As Single
        Dim temp2 As Single
        Dim temp3 As Single
        Dim staffab As Integer
        Dim staffpc As Integer
        Dim tempint As Integer
        Dim z As Integer

        If game.Data.UnitCounter < 0 Then Exit Sub

        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).PreDef <= (-1) Then
                If game.Data.UnitObj(u).SFCount > (-1) Then
                    For z = 0 To game.Data.UnitObj(u).SFCount
                        f = game.Data.UnitObj(u).SFList(z)
                        a = game.Data.SFObj(f).Ap
                        mor = game.Data.SFObj(f).Mor
                        uptype = game.Data.SFObj(f).Type
                        people = game.Data.SFObj(f).People
                        pc = game.Data.PeopleObj(people).BaseMorale(poppl)
                        ' The target is stored as an Integer, so the product is rounded. Example:
                        ' BaseMorale 80 with regime BaseMorale 100 gives 80, and with 50 gives 40.
                        pc = pc * (game.Data.RegimeObj(regnr).BaseMorale / 100)
                        ' Subformations already at or above the target are left alone; they are
                        ' not lowered.
                        If mor < pc Then

                            ' The base gain is a fraction of the target set by RuleVar(65). For
                            ' example, 0.1 × 80 gives 8.
                            tempint = game.Data.RuleVar(65) * pc

                            ' An HQ uses its own staff; any other unit uses its HQ, and -1 means
                            ' it has none.
                            If game.Data.UnitObj(u).IsHQ Then hq = u Else hq = game.Data.UnitObj(u).HQ
                            If hq > -1 Then

                                staffab = game.HandyFunctionsObj.GetStaffPercent(hq, True, 0, 0)
                                ' Both staff percentages are capped at 100, so staff can at most
                                ' double-count to full strength.
                                If staffab > 100 Then staffab = 100
                                staffpc = game.HandyFunctionsObj.GetStaffPercent(hq, False, 0, 0)
                                If staffpc > 100 Then staffpc = 100

                                ' Multiplier = 1 + RuleVar(141)·staffpc·hqpow +
                                ' StaffMoraleMod·staffab·hqpow, with each percentage divided by
                                ' 100. Without an HQ the gain stays at the base value.
                                tempint *= 1.0! + game.Data.RuleVar(141) * (staffpc / 100) * (game.HandyFunctionsObj.Gethqpow(u, False) / 100) + game.HandyFunctionsObj.GetStaffMoraleMod(hq) * (staffab / 100) * (game.HandyFunctionsObj.Gethqpow(u, False) / 100)

                            End If

                            ' Readiness scales the gain. Base 8 at Rdn 50 becomes Int(4)=4, so 0
                            ' readiness means no recovery.
                            tempint = Int(tempint * (game.Data.SFObj(f).Rdn / 100))


                            game.Data.SFObj(f).Mor += tempint
                            ' Clamp to the target. Mor 78 plus 4 would give 82, which is cut back
                            ' to 80.
                            If game.Data.SFObj(f).Mor > pc Then game.Data.SFObj(f).Mor = pc
                        End If
                        ' Reset so the next subformation starts from zero.
                        tempint = 0


                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds experience to every subformation of the regime's non-predefined units, giving smaller
    ''' steps as experience nears RuleVar(63). After that it clears UnitIsGiven for the current
    ''' turn's regime.
    ''' </summary>
    Public Sub DoTraining(ByVal regnr As Integer)
        Dim u, temp2, temp3 As Integer
        Dim a As Integer
        Dim hq As Integer
        Dim xpadd As Integer
        Dim pc As Integer
        Dim mor As Integer
        Dim f As Integer
        Dim uptype As Integer
        Dim poppl As Integer = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup
        Dim people As Integer
        Dim xp As Integer
        Dim ugr As Integer
        Dim staffp As Integer
        Dim temp As Integer
        Dim temp4 As Integer
        Dim temp5 As Integer
        Dim tpc As Integer

        If game.Data.UnitCounter < 0 Then Exit Sub
        Dim z As Integer

        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).PreDef <= (-1) Then
                If game.Data.UnitObj(u).SFCount > (-1) Then
                    For z = 0 To game.Data.UnitObj(u).SFCount
                        f = game.Data.UnitObj(u).SFList(z)
                        a = game.Data.SFObj(f).Ap
                        mor = game.Data.SFObj(f).Mor
                        uptype = game.Data.SFObj(f).Type
                        people = game.Data.SFObj(f).People
                        xp = game.Data.SFObj(f).Xp
                        ugr = game.Data.SFTypeObj(uptype).UnitGroup
                        xpadd = 0

                        If game.Data.UnitObj(u).IsHQ Then hq = u Else hq = game.Data.UnitObj(u).HQ

                        ' Tiered gain: below half of RuleVar(63) the full RuleVar(64) is added,
                        ' below three quarters half of it, below RuleVar(63) a quarter, and at or
                        ' above RuleVar(63) nothing. Example: RuleVar(63)=50, RuleVar(64)=10 and
                        ' xp 30 fall in the second tier, giving Int(5)=5.
                        If xp < game.Data.RuleVar(63) * 0.5 Then
                            xpadd = xpadd + Int(game.Data.RuleVar(64))
                        ElseIf xp < game.Data.RuleVar(63) * 0.75 Then
                            xpadd = xpadd + Int(game.Data.RuleVar(64) / 2)
                        ElseIf xp < game.Data.RuleVar(63) Then
                            xpadd = xpadd + Int(game.Data.RuleVar(64) / 4)
                        End If

                        ' HQ staff raises the gain by up to staffp·hqpow. In the example, staff
                        ' 100 and hqpow 40 give 5×1.4=7.
                        If hq > -1 Then
                            staffp = game.HandyFunctionsObj.GetStaffPercent(hq, True, 0, 0)
                            If staffp > 100 Then staffp = 100
                            xpadd = xpadd * (1 + (staffp / 100 * (game.HandyFunctionsObj.Gethqpow(u, False) / 100)))
                        End If


                        game.Data.SFObj(f).Xp += xpadd
                        ' RuleVar(81) is the absolute experience ceiling.
                        If game.Data.SFObj(f).Xp > game.Data.RuleVar(81) Then game.Data.SFObj(f).Xp = CInt(game.Data.RuleVar(81))


                    Next
                End If
            End If
        Next


        ' This loop uses game.Data.Turn rather than regnr, and PreDef must equal -1 exactly. Given
        ' units still trained above; they only lose the flag here.
        For u = 0 To game.Data.UnitCounter
            If game.Data.Turn = game.Data.UnitObj(u).Regime And game.Data.UnitObj(u).PreDef = (-1) Then
                If game.Data.UnitObj(u).UnitIsGiven Then game.Data.UnitObj(u).UnitIsGiven = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Handles the current regime's turn start: each unit pays supply for its subformations,
    ''' readiness falls with shortage or rises with surplus, and then AP and EP are set from
    ''' readiness and supply satisfaction. The first loop must finish before the AP loop because the
    ''' AP loop reads the Rdn and SupplyConsume values it writes.
    ''' </summary>
    Sub ApToSf()
        Dim u, f, a As Integer
        Dim allsup As Integer
        Dim globsupply, allsupcon As Single
        Dim basicneed As Integer
        Dim stableloss As Integer
        Dim suppliedbasic As Integer
        Dim loss As Single
        Dim suppliedBasicPercentage As Single
        Dim storesup, uptype, qty, basicsup, restrain, people As Integer
        Dim rdn As Single
        Dim sublos As Single
        Dim g As Integer

        If game.Data.UnitCounter > -1 Then
            For u = 0 To game.Data.UnitCounter
                ' DidAttack is cleared for every unit, whatever its regime.
                game.Data.UnitObj(u).DidAttack = False
                If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).PreDef <= (-1) Then
                    ' When RuleVar(333) is non-zero, or the unit was given, no supply is drawn and
                    ' readiness is not changed; the Else branch instead reports full supply.
                    If game.Data.RuleVar(333) = 0 And game.Data.UnitObj(u).UnitIsGiven = False Then
                        game.Data.UnitObj(u).LastAP = -1
                        ' First pass: allsup is the total supply the unit wants, and basicsup is
                        ' its basic need, half of BasicSupplyNeed per unit of quantity.
                        allsup = 0
                        basicsup = 0
                        If game.Data.UnitObj(u).SFCount > (-1) Then
                            For f = 0 To game.Data.UnitObj(u).SFCount
                                g = game.Data.UnitObj(u).SFList(f)
                                uptype = game.Data.SFObj(g).Type
                                qty = game.Data.SFObj(g).Qty
                                basicsup += game.Data.SFTypeObj(uptype).BasicSupplyNeed / 2 * qty
                                ' A type with any basic need keeps the running total at least 1.
                                ' This matters when half the need times quantity rounds to 0.
                                If game.Data.SFTypeObj(uptype).BasicSupplyNeed > 0 And basicsup = 0 Then basicsup = 1
                                storesup = game.HandyFunctionsObj.SFSupplyUse(g)
                                allsup += storesup
                            Next
                            ' A unit on board another unit (OnBoard is not -1) draws on the
                            ' carrier's Supply instead of its own.
                            If game.Data.UnitObj(u).OnBoard = -1 Then
                                If allsup > game.Data.UnitObj(u).Supply Then
                                    ' allsupcon is the share of total demand the stock can cover,
                                    ' capped at 1. Example: allsup 100 and Supply 70 give 0.7.
                                    allsupcon = game.Data.UnitObj(u).Supply / allsup
                                Else
                                    allsupcon = 1
                                End If
                                ' globsupply is the share of the non-basic demand left after basic
                                ' need is met. With basicsup 40 that is (70-40)/(100-40)=0.5. It
                                ' is 0 if the stock cannot even cover basic need, and 1 if there
                                ' is no demand beyond basic need.
                                If allsup > basicsup Then
                                    If basicsup < game.Data.UnitObj(u).Supply Then
                                        globsupply = (game.Data.UnitObj(u).Supply - basicsup) / (allsup - basicsup)
                                        If globsupply > 1 Then globsupply = 1
                                    Else
                                        globsupply = 0
                                    End If
                                Else
                                    globsupply = 1
                                End If
                            Else
                                If allsup > game.Data.UnitObj(game.Data.UnitObj(u).OnBoard).Supply Then
                                    allsupcon = game.Data.UnitObj(game.Data.UnitObj(u).OnBoard).Supply / allsup
                                Else
                                    allsupcon = 1
                                End If
                                If allsup > basicsup Then
                                    If basicsup < game.Data.UnitObj(game.Data.UnitObj(u).OnBoard).Supply Then
                                        globsupply = (game.Data.UnitObj(game.Data.UnitObj(u).OnBoard).Supply - basicsup) / (allsup - basicsup)
                                        If globsupply > 1 Then globsupply = 1
                                    Else
                                        globsupply = 0
                                    End If
                                Else
                                    globsupply = 1
                                End If
                            End If
                        End If

                        sublos = 0
                        stableloss = 0
                        If game.Data.UnitObj(u).SFCount > (-1) Then
                            For f = 0 To game.Data.UnitObj(u).SFCount
                                g = game.Data.UnitObj(u).SFList(f)
                                uptype = game.Data.SFObj(g).Type
                                qty = game.Data.SFObj(g).Qty
                                storesup = game.HandyFunctionsObj.SFSupplyUse(g)
                                ' Second pass: every subformation receives the same fraction
                                ' allsupcon of its own supply use, truncated.
                                basicneed = storesup
                                suppliedBasicPercentage = allsupcon
                                suppliedbasic = Int(basicneed * suppliedBasicPercentage)

                                ' basicsup is recomputed here per subformation, replacing the unit
                                ' total from the first pass.
                                basicsup = game.Data.SFTypeObj(uptype).BasicSupplyNeed / 2 * qty
                                If game.Data.SFTypeObj(uptype).BasicSupplyNeed > 0 And basicsup = 0 Then basicsup = 1

                                ' Loss is the missing share of basic need. Example: basicsup 20
                                ' and suppliedbasic 15 give 0.25. A zero need takes the first
                                ' branch, so there is no division by it.
                                If suppliedbasic >= basicsup Then
                                    loss = 0
                                Else
                                    loss = 1 - (suppliedbasic / basicsup)
                                End If

                                ' These are quantity-weighted sums, so larger subformations count
                                ' more in the unit's SupplyConsume.
                                stableloss += qty
                                sublos += qty * loss
                                rdn = game.Data.SFObj(g).Rdn

                                restrain = game.Data.RuleVar(61)
                                restrain = restrain * loss

                                ' Readiness falls by RuleVar(61)·loss percent. With RuleVar(61) 20
                                ' and loss 0.25, restrain is 5 and Rdn 80 becomes Int(76)=76.
                                game.Data.SFObj(g).Rdn = Int(game.Data.SFObj(g).Rdn * ((100 - restrain) / 100))

                                ' RuleVar(60) is the readiness floor after a shortage.
                                If game.Data.SFObj(g).Rdn < game.Data.RuleVar(60) Then game.Data.SFObj(g).Rdn = CInt(game.Data.RuleVar(60))
                                If loss = 0 Then
                                    ' Only a fully supplied subformation recovers readiness, by
                                    ' RuleVar(59) scaled by how well the extra demand was met.
                                    restrain = game.Data.RuleVar(59) * globsupply

                                    Dim infbomdam As Integer
                                    If game.Data.UnitObj(u).X > -1 Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).LandscapeType).IsSea = False Then
                                            ' Infrastructure damage on a land hex cuts recovery by
                                            ' Int(√damage) percent, capped at 90. Damage 400 gives
                                            ' 20, so recovery is multiplied by 0.8.
                                            infbomdam = Int(Math.Sqrt(game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).DammageToInfra))
                                        End If
                                    Else
                                        infbomdam = 0
                                    End If
                                    If infbomdam > 90 Then infbomdam = 90
                                    If game.Data.UnitObj(u).X > -1 Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).LandscapeType).IsSea = False Then
                                            ' Sea hexes and off-map units recover without the
                                            ' damage reduction.
                                            restrain *= (1 - infbomdam / 100)
                                        End If
                                    End If
                                    game.Data.SFObj(g).Rdn += restrain

                                    If 100 < game.Data.SFObj(g).Rdn Then game.Data.SFObj(g).Rdn = 100

                                End If

                                ' Supply is deducted per subformation from the same source that
                                ' allsupcon was measured against, so the stock cannot go far below
                                ' zero from this step.
                                If game.Data.UnitObj(u).OnBoard = -1 Then
                                    game.Data.UnitObj(u).Supply -= suppliedbasic
                                Else
                                    game.Data.UnitObj(game.Data.UnitObj(u).OnBoard).Supply -= suppliedbasic
                                End If

                            Next


                            ' SupplyConsume is 100 minus the weighted average loss in percent. A
                            ' unit with total quantity 0 gets 0.
                            If stableloss > 0 Then
                                sublos = sublos / stableloss
                                game.Data.UnitObj(u).SupplyConsume = 100 * (1 - sublos)
                            Else
                                game.Data.UnitObj(u).SupplyConsume = 0
                            End If

                            ' Called once per supplied unit, after all of its subformations have
                            ' been adjusted.
                            MaxReadinessRule(u)
                        End If
                    Else

                        ' Skipped units count as fully supplied for the AP calculation below.
                        game.Data.UnitObj(u).SupplyConsume = 100
                    End If
                End If
            Next
        End If


        'set ap
        If game.Data.UnitCounter > -1 Then
            ' The AP pass checks only regime and UnitIsGiven, so it also covers predefined units
            ' that the supply pass skipped.
            For u = 0 To game.Data.UnitCounter

                If game.Data.UnitObj(u).Regime = game.Data.Turn Then


                    If game.Data.UnitObj(u).UnitIsGiven = False Then
                        If game.Data.UnitObj(u).SFCount > (-1) Then
                            For f = 0 To game.Data.UnitObj(u).SFCount
                                g = game.Data.UnitObj(u).SFList(f)
                                ' AP is the average of readiness and supply satisfaction. Rdn 76
                                ' and SupplyConsume 75 give Int(75.5)=75.
                                game.Data.SFObj(g).Ap = Int(game.Data.SFObj(g).Rdn * 0.5 + game.Data.UnitObj(u).SupplyConsume * 0.5)


                                ' The cap comes before ApMod, so a type with ApMod above 1 can end
                                ' above 100. For example, 75 × 1.2 gives 90, and 100 × 1.2 gives
                                ' 120.
                                If game.Data.SFObj(g).Ap > 100 Then game.Data.SFObj(g).Ap = 100

                                game.Data.SFObj(g).Ap = game.Data.SFObj(g).Ap * game.Data.SFTypeObj(game.Data.SFObj(g).Type).ApMod
                                Dim epgrowth As Integer = game.HandyFunctionsObj.GetSfEPGrowth(g)
                                ' EP grows by the type's growth scaled by AP percent, and is
                                ' capped at RuleVar(42) times one turn's growth.
                                game.Data.SFObj(g).EP = game.Data.SFObj(g).EP + epgrowth * (game.Data.SFObj(g).Ap / 100)

                                If epgrowth * game.Data.RuleVar(42) < game.Data.SFObj(g).EP Then game.Data.SFObj(g).EP = epgrowth * game.Data.RuleVar(42)

                                If game.Data.UnitObj(u).X >= 0 Then
                                    ' Air types (Theater 1) and anything on a sea hex get at least
                                    ' RuleVar(44) AP, even when poorly supplied.
                                    If game.Data.SFTypeObj(game.Data.SFObj(g).Type).Theater = 1 Or game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).LandscapeType).IsSea = True Then
                                        If game.Data.RuleVar(44) > game.Data.SFObj(g).Ap Then game.Data.SFObj(g).Ap = game.Data.RuleVar(44)
                                    End If
                                End If
                                ' A pending SetAPToZero overrides everything above for this turn.
                                If game.Data.UnitObj(u).SetAPToZero = 1 Then
                                    game.Data.SFObj(g).Ap = 0
                                End If

                            Next
                        End If
                    End If
                End If
                ' This sits outside the regime check, so the flag is cleared on every unit,
                ' including those of other regimes.
                game.Data.UnitObj(u).SetAPToZero = 0


            Next
        End If

        ' When RuleVar(336) is set, a unit's stock is trimmed to what UnitSupplyStore allows.
        If game.Data.RuleVar(336) > 0 Then
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(u).Supply > game.HandyFunctionsObj.UnitSupplyStore(u, -1) Then game.Data.UnitObj(u).Supply = game.HandyFunctionsObj.UnitSupplyStore(u, -1)


                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the first subformation in the unit whose type's ReinforcementType, move type and
    ''' people all match the request.
    ''' </summary>
    Function AutoReinforce_UnitWillGive(ByVal unr As Integer, ByVal typ As Integer, ByVal movtyp As Integer, ByVal ppl As Integer) As Integer
        For a = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(a)
            Dim uptype As Integer = game.Data.SFObj(sf).Type
            Dim updest As Integer = game.Data.SFTypeObj(uptype).ReinforcementType
            Dim upmov As Integer = game.Data.SFObj(sf).MoveType
            Dim uppop As Integer = game.Data.SFObj(sf).People

            If typ = updest And movtyp = upmov And ppl = uppop Then Return sf


        Next
        ' -1 means no match, which includes a unit with no subformations.
        Return -1
    End Function


    ''' <summary>
    ''' Chooses a subformation from the HQ to hand to unit unr for the given reinforcement type,
    ''' move type and people. It returns the chosen subformation index, -1, or -2.
    ''' </summary>
    Function AutoReinforce_HQwillGive(ByVal hq As Integer, ByVal unr As Integer, ByVal ideallist As SimpleList, ByVal typ As Integer, ByVal movtyp As Integer, ByVal ppl As Integer) As Integer
        ' Without an entry for this combination in ideallist, nothing is offered.
        Dim findsome As Integer = ideallist.FindNr(typ, movtyp, ppl, -1, -1, -1)
        If findsome = -1 Then Return -1

        Dim unitsf As New SimpleList
        Dim hqsf As New SimpleList
        Dim hqlistsort As New SimpleList
        findsome = ideallist.FindNr(typ, movtyp, ppl, -1, -1, -1)
        If findsome = -1 Then Return -1

        ' The entry's Data3 is compared below with how many matching subformations the unit
        ' already has.
        Dim unitnewsf As Integer = ideallist.Data3(findsome)

        ' An HQ is given 99, so for an HQ the count comparison below passes unless it already
        ' holds 99 or more matches.
        If game.Data.UnitObj(unr).IsHQ Then
            unitnewsf = 99
        End If

        Dim unitsfqty As Integer
        ' Collects the unit's matching subformations by type, each paired with quantity times
        ' PowerPts.
        For a = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(a)
            Dim uptype As Integer = game.Data.SFObj(sf).Type
            Dim updest As Integer = game.Data.SFTypeObj(uptype).ReinforcementType
            Dim upmov As Integer = game.Data.SFObj(sf).MoveType
            Dim uppop As Integer = game.Data.SFObj(sf).People

            If typ = updest And movtyp = upmov And ppl = uppop Then
                unitsfqty += 1
                unitsf.Add(uptype, game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(uptype).PowerPts, 0, 0, 0, 0, 0, True)
            End If


        Next


        unitsf.Sort()

        ' Collects the HQ's matching subformations in the same way, also keeping the HQ
        ' subformation index so it can be returned.
        For a = 0 To game.Data.UnitObj(hq).SFCount
            Dim sf As Integer = game.Data.UnitObj(hq).SFList(a)
            Dim uptype As Integer = game.Data.SFObj(sf).Type
            Dim updest As Integer = game.Data.SFTypeObj(uptype).ReinforcementType
            Dim upmov As Integer = game.Data.SFObj(sf).MoveType
            Dim uppop As Integer = game.Data.SFObj(sf).People

            If typ = updest And movtyp = upmov And ppl = uppop Then
                hqsf.Add(uptype, game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(uptype).PowerPts, sf, 0, 0, 0, 0, True)


            End If


        Next

        hqsf.Sort()


        ' The flag is always 1, so the selective-swap block below always runs when the add step
        ' returns nothing.
        Dim sfhqmix As Integer = 1

        'addbest not in unit
        If unitnewsf > unitsfqty And (game.Data.UnitObj(unr).SFCount < 7 Or game.Data.UnitObj(unr).IsHQ = True) Then


            ' Add step: if the unit wants more of this kind and has room (SFCount below 7 means at
            ' most seven entries) or is an HQ, the sorted HQ list is walked from its last entry
            ' down. The first HQ type the unit does not already hold is returned.
            For a = hqsf.Counter To 0 Step -1
                If unitsf.FindNr(hqsf.Id(a), -1, -1, -1, -1, -1) = -1 Then

                    Return hqsf.Data1(a)

                End If
            Next
        End If


        If sfhqmix = 1 Then
            'Selective swap
            Dim tempint As Integer
            ' Swap step: for each of the unit's matching types in sorted order, the last HQ entry
            ' of the same type is returned.
            For tempint = 0 To unitsf.Counter
                For a = hqsf.Counter To 0 Step -1
                    If hqsf.Id(a) = unitsf.Id(tempint) Then
                        Return hqsf.Data1(a)
                    End If
                Next
            Next
        End If


        ' With no candidate, a full or non-HQ unit gets -2. Only an HQ with room gets -1.
        If game.Data.UnitObj(unr).SFCount >= 7 Or game.Data.UnitObj(unr).IsHQ = False Then
            Return -2
        Else
            Return -1
        End If


    End Function

    ''' <summary>
    ''' Appends one line to the plog array, incrementing plogcounter before the append.
    ''' </summary>
    Sub AddPLog(ByVal s As String)
        plogcounter += 1
        ' ReDim Preserve grows the array by one slot, copying its contents on every call.
        ReDim Preserve plog(plogcounter)
        plog(plogcounter) = s
    End Sub

End Class
