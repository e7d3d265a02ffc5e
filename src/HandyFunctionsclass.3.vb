' Derives per-unit and per-hex values from the shared game.Data tables: the subformation type a
' regime sees as dominant in a hex, transport capacities, supply need, use and storage, how well a
' regime sees a unit, and a unit's combat power as that regime sees it. GetReconMinusHide sets the
' visibility level that both GetDominantSfTypeForHex and GetPower use to hide or blur units.
' UnitSupplyNeed subtracts UnitSupplyUse from the unit's stock, so the two use the same readiness
' rule. GetPower seeds the random generator through RandomizeForUnit before each blurred estimate
' and then reseeds it from the clock. SetHexReconAndZOCAround refreshes recon and ZOC over the
' block of hexes around a point.
Option Strict Off
Option Explicit On 
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Works in two passes over the hex's units. The first pass sums SymbolWeight * Qty per symbol
    ''' group, counting only units the regime can see at level 2 or 3. The second pass sums per
    ''' subformation type within the winning group. A group or type wins only with a strictly larger
    ''' sum, so on a tie the first to reach the count keeps it. Example: group 2 gets 3*10 = 30 and
    ''' group 5 gets 4*5 = 20, so group 2 is chosen and its heaviest type is returned.
    ''' </summary>
    Function GetDominantSfTypeForHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Integer

        'Returns -1 if no Unit in Hex

        Dim i As Integer
        Dim sft As Integer
        Dim symbgr As Integer
        Dim symbwgt As Integer
        Dim qty As Integer
        Dim dominantcount As Integer
        Dim dominantid As Integer
        Dim unr As Integer
        Dim sfcount As Integer
        Dim sfnr As Integer
        Dim k As Integer
        Dim uc As Integer


        ' The same array is indexed by symbol group in the first pass and by subformation type in
        ' the second, so it needs at least 101 slots or SFTypeCounter + 1 slots.
        Dim sortarray(0) As Integer

        Dim Loc As Coordinate
        Loc = New Coordinate
        Dim AntiMod As SizeF
        AntiMod = New SizeF
        Dim AntiModRegChk As Coordinate
        Dim pl As Integer

        If game.Data.SFTypeCounter < 101 Then
            ReDim sortarray(100)
        Else
            ReDim sortarray(game.Data.SFTypeCounter)
        End If

        ' A UnitCounter of -1 means the hex holds no units.
        If game.Data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then Return -1

        dominantcount = 0
        dominantid = -1

        For pl = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            unr = game.Data.MapObj(map).HexObj(x, y).UnitList(pl)
            If game.Data.UnitObj(unr).SFCount > -1 Then
                If game.HandyFunctionsObj.CanWeSeeUnit(unr, regnr) > 0 Then
                    Loc = GetReconMinusHide(unr, regnr)
                    ' Level 1 from GetReconMinusHide means the unit is too hidden, so it adds
                    ' nothing to the symbol sums.
                    If Loc.x > 1 Then
                        For sfcount = 0 To game.Data.UnitObj(unr).SFCount
                            sfnr = game.Data.UnitObj(unr).SFList(sfcount)
                            sft = game.Data.SFObj(sfnr).Type
                            qty = game.Data.SFObj(sfnr).Qty
                            If sft > -1 Then
                                symbgr = game.Data.SFTypeObj(sft).SymbolGroup
                                symbwgt = game.Data.SFTypeObj(sft).SymbolWeight
                                If symbgr > -1 Then
                                    sortarray(symbgr) += (symbwgt * qty)
                                    If sortarray(symbgr) > dominantcount Then
                                        dominantcount = sortarray(symbgr)
                                        dominantid = symbgr
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next
        ' The second pass reuses sortarray. It must start from zero because the first pass left
        ' sums in the slots of the symbol groups.
        If dominantid > -1 Then
            k = dominantid
            dominantid = -1
            dominantcount = 0
            For i = 0 To game.Data.SFTypeCounter
                sortarray(i) = 0
            Next

            For pl = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
                unr = game.Data.MapObj(map).HexObj(x, y).UnitList(pl)
                ' This pass checks only CanWeSeeUnit and not the recon level, and it counts only
                ' subformations whose group equals k.
                If game.HandyFunctionsObj.CanWeSeeUnit(unr, regnr) > 0 Then
                    If game.Data.UnitObj(unr).SFCount > -1 Then
                        For sfcount = 0 To game.Data.UnitObj(unr).SFCount
                            sfnr = game.Data.UnitObj(unr).SFList(sfcount)
                            sft = game.Data.SFObj(sfnr).Type
                            qty = game.Data.SFObj(sfnr).Qty
                            symbgr = game.Data.SFTypeObj(sft).SymbolGroup
                            symbwgt = game.Data.SFTypeObj(sft).SymbolWeight
                            If symbgr = k Then
                                sortarray(sft) += (symbwgt * qty)
                                If sortarray(sft) > dominantcount Then
                                    dominantcount = sortarray(sft)
                                    dominantid = sft
                                End If
                            End If
                        Next sfcount
                    End If
                End If
            Next


            ' dominantid stays -1 if no type in group k reached a sum above 0.
            If dominantid > -1 Then Return dominantid Else Return -1
        Else
            Return -1
        End If

    End Function
    ''' <summary>
    ''' Rebuilds the unit's capacities from scratch. Each subformation adds Cap * Qty and RailCap *
    ''' Qty, both scaled by readiness. Example: Cap 10, Qty 5 and Rdn 80 give 50 * 0.8 = 40; with
    ''' AIHelpStrategic 25 that becomes 40 + 10 = 50. Theater 0 adds cap to LandCap and railcap to
    ''' AirCap, theater 1 adds cap to NavyCap, and theater 2 adds nothing.
    ''' </summary>
    Sub SetCapForUnit(ByVal unr As Integer)

        Dim i As Integer
        Dim symbgr As Integer
        Dim symbwgt As Integer
        Dim qty As Integer
        Dim sfcount As Integer
        Dim sfnr As Integer
        Dim sft As Integer
        Dim cap As Integer
        Dim railcap As Integer
        Dim theater As Integer

        game.Data.UnitObj(unr).LandCap = 0
        game.Data.UnitObj(unr).AirCap = 0
        game.Data.UnitObj(unr).NavyCap = 0

        If game.Data.UnitObj(unr).SFCount > -1 Then

            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                qty = game.Data.SFObj(sfnr).Qty
                sft = game.Data.SFObj(sfnr).Type
                theater = game.Data.SFTypeObj(sft).Theater
                cap = game.Data.SFTypeObj(sft).Cap * qty
                ' Rdn is a percentage. With Option Strict Off, the Double product is rounded back
                ' into the Integer.
                cap = cap * (game.Data.SFObj(sfnr).Rdn / 100)
                railcap = game.Data.SFTypeObj(sft).RailCap * qty
                railcap = railcap * (game.Data.SFObj(sfnr).Rdn / 100)
                If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpStrategic > 0 Then
                    cap += CInt(cap / 100 * game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpStrategic)
                    railcap += CInt(railcap / 100 * game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpStrategic)
                End If
                If theater = 0 Then
                    game.Data.UnitObj(unr).LandCap = game.Data.UnitObj(unr).LandCap + cap
                    game.Data.UnitObj(unr).AirCap = game.Data.UnitObj(unr).AirCap + railcap
                ElseIf theater = 1 Then
                    game.Data.UnitObj(unr).NavyCap = game.Data.UnitObj(unr).NavyCap + cap
                ElseIf theater = 2 Then
                End If

            Next
        End If
        ' The Start fields copy the freshly summed capacities, so they match the caps when this
        ' Sub returns.
        game.Data.UnitObj(unr).LandStart = game.Data.UnitObj(unr).LandCap
        game.Data.UnitObj(unr).NavyStart = game.Data.UnitObj(unr).NavyCap
        game.Data.UnitObj(unr).AirStart = game.Data.UnitObj(unr).AirCap

    End Sub
    ''' <summary>
    ''' Returns how much supply the unit should ask for. Units off the map get 0, and so do non-HQ
    ''' units on a sea hex. For each subformation the target stock is 1.5 * BasicSupplyNeed * Qty. A
    ''' theater 1 subformation targets its full SupplyCarry when its hex has a port location, and 0
    ''' otherwise. needtot sums these targets and supplytot sums the carry capacity.
    ''' </summary>
    Function UnitSupplyNeed(ByVal unr As Integer, ByVal deductcurrent As Boolean) As Integer

        Dim needtot As Integer
        Dim supplytot As Integer
        Dim i As Integer
        Dim carrytot As Integer
        Dim deviationminus As Integer
        Dim deviation As Integer
        Dim sfnr As Integer
        Dim sftyp As Integer
        Dim sfqty As Integer


        needtot = 0


        If game.Data.UnitObj(unr).X = -1 Then
            Return 0
        End If

        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).IsSea = True Then
            If game.Data.UnitObj(unr).IsHQ = False Then Return 0
        End If


        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftyp = game.Data.SFObj(sfnr).Type
                sfqty = game.Data.SFObj(sfnr).Qty
                carrytot = game.Data.SFTypeObj(sftyp).SupplyCarry * sfqty
                deviation = game.Data.SFTypeObj(sftyp).BasicSupplyNeed * 1.5 * sfqty
                ' The loop overwrites this each time, so after the loop it holds the value from
                ' the last subformation in the list.
                deviationminus = (game.Data.SFTypeObj(sftyp).BasicSupplyNeed / 2) * sfqty
                If game.Data.SFTypeObj(sftyp).Theater = 1 Then
                    If game.Data.UnitObj(unr).X > -1 And game.Data.UnitObj(unr).Y > -1 Then
                        If game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).Location > -1 Then
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).Location).Type).IsPort = True Then
                                deviation = game.Data.SFTypeObj(sftyp).SupplyCarry * sfqty
                            Else
                                deviation = 0
                            End If
                        Else
                            deviation = 0
                        End If
                    Else
                        deviation = 0
                    End If
                End If


                needtot += deviation
                supplytot += carrytot

            Next

            ' This limits the request to free carrying room. Example: need 150, use 40 and stock
            ' 100 give 210; with capacity 180 the need drops by 30 to 120.
            If deductcurrent = True Then
                Dim currentcarry As Integer
                currentcarry = needtot
                currentcarry -= UnitSupplyUse(unr)
                currentcarry += game.Data.UnitObj(unr).Supply
                If currentcarry > supplytot Then
                    needtot -= currentcarry - supplytot
                End If
            End If

            If 0 > needtot Then needtot = 0

            ' When deviationminus is positive and below needtot, the result is needtot scaled by
            ' SOSupReqPercent. Example: 10 and 120 at 50% give (10 + 110) * 0.5 = 60. When needtot
            ' is not above it, needtot is returned unscaled. When deviationminus is 0 or less, the
            ' percentage is applied directly.
            If deviationminus > 0 Then
                If deviationminus < needtot Then
                    needtot = (deviationminus + Int(needtot - deviationminus)) * (game.Data.UnitObj(unr).SOSupReqPercent / 100)
                Else
                    needtot = Int(needtot)
                End If
            Else
                needtot = Int(needtot * (game.Data.UnitObj(unr).SOSupReqPercent / 100))
            End If
        End If
        Return needtot

    End Function
    ''' <summary>
    ''' Returns one subformation's supply use as BasicSupplyNeed * Qty * modifier. The modifier is
    ''' 0.5 at Rdn 100 or above. For Rdn 90 to 99 it rises by 0.05 per missing point, so Rdn 94
    ''' gives 0.8. Below 90 it is 1.0 plus the shortfall under 90, capped at RuleVar(59) - 10,
    ''' divided by 90. Rdn 60 gives 1.0 + 30/90 if that cap is not hit.
    ''' </summary>
    Function SFSupplyUse(ByVal sfnr As Integer) As Integer

        Dim modifier As Single
        Dim qty As Integer
        Dim rdn As Integer
        Dim totneed As Integer
        Dim preneed As Integer
        Dim sftyp As Integer
        Dim deviation As Integer
        Dim i As Integer

        totneed = 0
        sftyp = game.Data.SFObj(sfnr).Type
        qty = game.Data.SFObj(sfnr).Qty
        rdn = game.Data.SFObj(sfnr).Rdn
        modifier = 0.5
        If rdn > 89 And rdn < 100 Then
            modifier += (((100 - rdn) / 10) * 0.5)
        ElseIf rdn < 90 Then
            modifier += 0.5
        End If

        If rdn < 90 Then
            deviation = 90 - rdn
            If deviation > game.Data.RuleVar(59) - 10 Then deviation = game.Data.RuleVar(59) - 10
            modifier += (deviation / 90) * 1
        End If

        preneed = game.Data.SFTypeObj(sftyp).BasicSupplyNeed * qty * modifier
        ' This makes any type with a positive base need use at least 1, even when rounding the
        ' product gives 0.
        If game.Data.SFTypeObj(sftyp).BasicSupplyNeed > 0 And preneed = 0 Then preneed = 1
        totneed = totneed + preneed

        Return totneed

    End Function

    ''' <summary>
    ''' Uses the same readiness modifier as SFSupplyUse, summed over the unit's subformations, but
    ''' has no minimum of 1. onlytheater limits the sum to one theater, and -1 counts all theaters.
    ''' </summary>
    Function UnitSupplyUse(ByVal unr As Integer, Optional ByVal includepas As Boolean = False, Optional ByVal onlytheater As Integer = -1) As Integer

        Dim modifier As Single
        Dim qty As Integer
        Dim rdn As Integer
        Dim totneed As Integer
        Dim preneed As Integer
        Dim sftyp As Integer
        Dim deviation As Integer
        Dim i As Integer
        Dim sfnr As Integer
        Dim paspos, pas As Integer

        totneed = 0

        If game.Data.UnitObj(unr).SFCount > -1 Then


            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftyp = game.Data.SFObj(sfnr).Type
                qty = game.Data.SFObj(sfnr).Qty
                rdn = game.Data.SFObj(sfnr).Rdn
                ' The modifier resets for each subformation, so one subformation's readiness never
                ' carries into the next.
                modifier = 0.5
                If onlytheater = -1 Or onlytheater = game.Data.SFTypeObj(sftyp).Theater Then ' Then soll nur theater usage gerechnet werden, ohne includepas flag sondern mit int// -1 für alles (alt), sonst theater
                    If rdn > 89 And rdn < 100 Then
                        modifier += (((100 - rdn) / 10) * 0.5)
                    ElseIf rdn < 90 Then
                        modifier += 0.5
                    End If

                    If rdn < 90 Then
                        deviation = 90 - rdn
                        If deviation > game.Data.RuleVar(59) - 10 Then deviation = game.Data.RuleVar(59) - 10
                        modifier += (deviation / 90) * 1
                    End If

                    preneed = game.Data.SFTypeObj(sftyp).BasicSupplyNeed * qty * modifier
                    totneed += preneed
                End If
            Next
        End If

        ' Each passenger's use is computed with the default arguments, so all theaters count and
        ' the passenger's own passengers are skipped. It is then multiplied by RuleVar(45).
        If includepas = True Then
            If game.Data.UnitObj(unr).PassengerCounter > -1 Then
                For paspos = 0 To game.Data.UnitObj(unr).PassengerCounter
                    pas = game.Data.UnitObj(unr).PassengerList(paspos)
                    totneed = totneed + (UnitSupplyUse(pas) * game.Data.RuleVar(45))
                Next
            End If
        End If
        Return totneed
    End Function

    ''' <summary>
    ''' Sums SupplyCarry * Qty over the unit's subformations. theater -1 includes every theater; any
    ''' other value keeps only matching types. UnitSupplyNeed adds up the same capacity on its own.
    ''' </summary>
    Function UnitSupplyStore(ByVal unr As Integer, Optional ByVal theater As Integer = -1) As Integer

        Dim totsupply As Integer
        Dim i As Integer
        Dim sfnr As Integer
        Dim sftyp As Integer
        Dim sfqty As Integer

        totsupply = 0

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftyp = game.Data.SFObj(sfnr).Type
                If theater = -1 Or theater = game.Data.SFTypeObj(sftyp).Theater Then
                    sfqty = game.Data.SFObj(sfnr).Qty
                    totsupply = totsupply + (game.Data.SFTypeObj(sftyp).SupplyCarry * sfqty)
                End If
            Next
        End If

        Return totsupply
    End Function

    ''' <summary>
    ''' Rnd(-1) followed by Randomize(seed) makes the following Rnd values repeat for the same seed.
    ''' The seed comes from the unit's position, the round and i, so repeated calls for one
    ''' subformation in one round give the same noise. Example: X 4, Y 7, Round 3 and i 0 give seed
    ''' 24. No return value is set.
    ''' </summary>
    Function RandomizeForUnit(ByVal unr As Integer, ByVal i As Integer)

        Dim j As Integer

        Rnd(-1)
        j = game.Data.UnitObj(unr).X + game.Data.UnitObj(unr).Y + game.Data.Round + i + 10
        Randomize(j)

    End Function
    ''' <summary>
    ''' x returns a visibility level: 1 hidden, 2 blurred, 3 fully seen. y returns recon minus hide,
    ''' clamped at 0, or -1 for units off the map or on board. Level 3 is granted at once when the
    ''' player has any unit in the same hex, which includes unr itself, or when the unit's regime
    ''' has relation 2 with the player.
    ''' </summary>
    Function GetReconMinusHide(ByVal unr As Integer, ByVal player As Integer) As Coordinate


        Dim visible As Integer
        Dim hide As Integer
        Dim i As Integer
        Dim pos As Coordinate

        If game.Data.UnitObj(unr).X > -1 Then
            For i = 0 To game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).UnitCounter
                If game.Data.UnitObj(game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).UnitList(i)).Regime = player Then
                    pos.x = 3
                    Return pos
                End If
            Next
        End If


        ' Is regime owner's ally -> give them 3
        If game.Data.UnitObj(unr).Regime > -1 Then
            If game.Data.RegimeObj(player).RegimeRel(game.Data.UnitObj(unr).Regime) = 2 Then
                pos.x = 3
                Return pos
            End If
        End If

        ' Only this branch handles units with X = -1, because the hex loop above runs only for
        ' units on the map.
        If game.Data.UnitObj(unr).X = -1 Or game.Data.UnitObj(unr).OnBoard > -1 Then
            pos.x = 1
            pos.y = -1
            If game.Data.UnitObj(unr).Regime = player Then pos.x = 3
            If game.Data.FOWOn = False Then pos.x = 3
            Return pos
        Else

            ' On the player's own turn MaxRecon is used; otherwise the player's stored ReconPts
            ' for the hex is used.
            If game.Data.Turn = player Then
                visible = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).MaxRecon
            Else
                visible = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).ReconPts(player)
            End If
            
            visible = visible - GetUnitHide(unr)
            ' Thresholds: below RuleVar(55) gives level 1, below RuleVar(56) gives level 2, and
            ' anything higher gives level 3. With fog of war off, or for the player's own unit,
            ' level 3 is forced.
            If visible < game.Data.RuleVar(55) Then
                pos.x = 1
            ElseIf visible < game.Data.RuleVar(56) Then
                pos.x = 2
            Else
                pos.x = 3
            End If

            If game.Data.FOWOn = False Then pos.x = 3

            If game.Data.UnitObj(unr).Regime = player Then pos.x = 3

            If visible < 0 Then visible = 0
            pos.y = visible


            Return pos
        End If

    End Function

    ''' <summary>
    ''' Sums per subformation Qty * PowerPts. Unless AbsPower is set, that is scaled by
    ''' BattleForMod, readiness, optionally entrenchment and the landscape defence modifier, and
    ''' then XP. Example: Qty 10 and PowerPts 5 give 50; at Rdn 80 that is 40; Xp 25 raises it to
    ''' 50, with BattleForMod at 1.
    ''' </summary>
    Function GetPower(ByVal unr As Integer, ByVal player As Integer, Optional ByVal ishis As Boolean = False, Optional ByVal withoutrdnmod As Boolean = False, Optional ByVal withoutfullaiprog As Boolean = True, Optional ByVal randomelement As Integer = -1, Optional ByVal FullRecon As Boolean = False, Optional ByVal AbsPower As Boolean = False) As Integer


        Dim maxpower As Integer
        Dim rounds As Integer
        Dim i As Integer
        Dim sfnr As Integer
        Dim sftyp As Integer
        Dim sfqty As Integer
        Dim power As Integer
        Dim regnr As Integer
        Dim loc As Coordinate
        Dim form As Single
        Dim recon As Integer
        Dim random As Single
        Dim difference As Single

        If game.Data.UnitObj(unr).SFCount > -1 Then
            maxpower = 0
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                sftyp = game.Data.SFObj(sfnr).Type
                ' sfqty holds the type's PowerPts here, not a quantity.
                sfqty = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).PowerPts
                maxpower = (game.Data.SFObj(sfnr).Qty) * sfqty
                regnr = game.Data.UnitObj(unr).Regime
                If AbsPower = False Then
                    maxpower = maxpower * game.Data.PeopleObj(game.Data.SFObj(sfnr).People).BattleForMod(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup)
                    If withoutrdnmod = False Then maxpower = maxpower * (game.Data.SFObj(sfnr).Rdn / 100)
                    If withoutfullaiprog = False Then
                        maxpower = maxpower * (1 + (game.Data.SFObj(sfnr).CurrentEntrench / 100))
                        maxpower = maxpower * game.Data.SFTypeObj(sftyp).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType)
                    End If
                    maxpower = maxpower + ((1 * maxpower) * (game.Data.SFObj(sfnr).Xp / 100))
                End If

                If FullRecon = False Then
                    ' Noise is applied only with fog of war on, outside round 0, and when the unit
                    ' is not the player's or ishis is set. FullRecon skips it entirely.
                    If game.Data.FOWOn = True And (game.Data.UnitObj(unr).Regime <> player Or ishis = True) And game.Data.Round <> 0 Then     'when hex not visible recon-hide < 50, difference recon-hide > half of initial view --> give variance so deviation from real value possible. If hex visible, just return full value. If it's a unit in hands -> show full value
                        RandomizeForUnit(unr, i)
                        loc = GetReconMinusHide(unr, player)
                        ' A hidden subformation contributes -1 to the sum, so a unit with n hidden
                        ' subformations returns -n.
                        If loc.x = 1 Then maxpower = -1
                        If loc.x = 2 Then
                            ' form is recon minus hide relative to the width of the level 2 band.
                            ' The factor is drawn from form up to 2 - form. Example: form 0.25
                            ' gives a factor between 0.25 and 1.75, so estimates grow more
                            ' accurate as form approaches 1.
                            form = loc.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                            difference = (1 - form) * 2
                            random = (Rnd() * difference) + form
                            maxpower = CInt(random * maxpower)
                        End If
                        ' This reseeds from the clock, so later Rnd calls elsewhere do not follow
                        ' the fixed seed set above.
                        Randomize()
                    End If
                End If
                power += (Int(maxpower))
            Next

            Return power
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Returns the quantity-weighted average readiness of theater 2 subformations, truncated to an
    ''' integer. onlyfrontline skips BackBench types. Example: 10 at Rdn 80 and 30 at Rdn 40 give
    ''' (800 + 1200) / 40 = 50. It returns 0 when nothing qualifies.
    ''' </summary>
    Function GetAverageAirRdn(ByVal unr As Integer, Optional ByVal onlyfrontline As Boolean = False) As Integer

        Dim rdntot As Integer
        Dim qtytot As Integer
        Dim sfqty As Integer
        Dim sfnr As Integer
        Dim i As Integer

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                If game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater = 2 Then
                    If onlyfrontline = False Or game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).BackBench = False Then
                        sfqty = game.Data.SFObj(sfnr).Qty
                        rdntot += sfqty * game.Data.SFObj(sfnr).Rdn
                        qtytot += sfqty
                    End If
                End If
            Next
            If rdntot = 0 Or qtytot = 0 Then
                Return 0
            Else
                Return Int(rdntot / qtytot)
            End If
        Else
            Return 0
        End If


    End Function

    ''' <summary>
    ''' Range is 100 divided by the move cost on landscape type 0. That cost is scaled by the move
    ''' type's penalty percent, cut by MoveRedux percent, and cut by the regime's AIHelpMove percent
    ''' when a unit is given. Example: cost 20, penalty 100 and MoveRedux 50 give 10, so the range
    ''' is 10. Each step truncates.
    ''' </summary>
    Function GetAverageAirRange(ByVal sftyp As Integer, ByVal unr As Integer) As Integer

        Dim penalty As Integer
        Dim movetype As Integer
        Dim movecost As Integer


        movetype = game.Data.SFTypeObj(sftyp).MoveType
        movecost = game.Data.LandscapeTypeObj(0).MoveCost(movetype)

        movecost = Int(movecost * (game.Data.MoveTypePenalty(movetype) / 100))


        If game.Data.SFTypeObj(sftyp).MoveRedux <> 0 Then
            movecost = Int(movecost * ((100 - game.Data.SFTypeObj(sftyp).MoveRedux) / 100))
        End If

        If unr > -1 Then
            If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove > 0 Then
                movecost = Int(movecost * ((100 - game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpMove) / 100))
            End If
        End If

        ' A cost of 0 is raised to 1 so 100 / movecost stays finite.
        If movecost = 0 Then movecost = 1
        Return Int(100 / movecost)

    End Function

    ''' <summary>
    ''' Refreshes recon and then ZOC conquest for every hex in the 11-by-11 block centred on x, y.
    ''' On looping maps columns wrap around, where MapWidth is the highest column index; rows never
    ''' wrap, and rows outside the map are skipped. Example: MapWidth 49 and i = -3 give column 47.
    ''' </summary>
    Sub SetHexReconAndZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer)

        Dim i As Integer
        Dim k As Integer
        Dim gox As Integer
        Dim goy As Integer

        For i = x - 5 To x + 5
            gox = i
            If game.Data.MapObj(map).MapLoop = True And gox < 0 Then
                gox = game.Data.MapObj(map).MapWidth + gox + 1
            End If
            If game.Data.MapObj(map).MapLoop = True And gox > game.Data.MapObj(map).MapWidth Then
                gox = gox - game.Data.MapObj(map).MapWidth - 1
            End If
            If gox >= 0 And gox <= game.Data.MapObj(map).MapWidth Then

                For k = y - 5 To y + 5

                    If k >= 0 And k <= game.Data.MapObj(map).MapHeight Then
                        SetHexReconAndZOC(gox, k, map, regnr)
                        game.HandyFunctionsObj.DoZOCConquest(gox, k, map, regnr)
                    End If
                Next k
            End If
        Next i

    End Sub

End Class
