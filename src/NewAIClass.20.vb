Option Strict Off
Option Explicit On

Imports System.Math
Partial Public Class NewAIClass

    'Variables for placing units


    ''' <summary>
    ''' Estimates how hard the enemy can counterattack the planned own positions and returns a
    ''' total of 0 or more. It overwrites TempX, TempY and TempSlot of other regimes' units, and
    ''' rebuilds ptemp, ptempb, CounterAttackPossible and TempCounterOwner.
    ''' </summary>
    Public Function GetCounterAttackScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim attpow As Integer
        Dim landatt As Integer
        Dim stackpts As Integer
        Dim passdef As Integer
        Dim defpow As Integer
        Dim fulldef As Integer
        Dim unitdef As Integer
        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim mu As Integer
        Dim enemyunit As Integer
        Dim occupant As Integer
        Dim hq As Integer
        Dim canreach As Integer
        Dim score As Integer
        Dim mult As Single
        Dim powshare, countshare, dmgfactor As Single
        Dim r As sCoordinate
        Dim tc As Coordinate
        Dim range, listunit, maxdmg, bigtarget, targetpow, reduction As Integer
        Dim usedpts As Integer
        Dim unitscore, unitfull, hitpower As Integer
        Dim totpow As Integer

        ' Sized 0 to UnitCounter and zeroed on each call: per-unit count of scored hexes and
        ' summed excess damage.
        Dim hqdeadpwr(game.Data.UnitCounter) As Integer
        Dim sourcestack(game.Data.UnitCounter) As Integer


        ' ptempb must hold at least UnitCounter+1 entries; it is not resized here.
        For h = 0 To game.Data.UnitCounter
            ptempb(h) = False
        Next h


        'this is stack of INV of a particular unit. (1st is all stack of that stack, 2nd is PP)
        'this subroutine is to try to determine the real amount that the enemy can
        'kill us with. This can possibly be worth 5% of being able to do (if you are going for a kill)
        'This subroutine is for SCORING how false it is
        ' so here is what we do:
        'find the amount of defending power points
        'go through each unit that can hit, and see if these defending power points means that unit is too weak to hit!
        'for each source unit, score the amount of power points that are SIMILAR. (not touched by other units)
        ' so if part of a stack is mech or something, you count it as TWICE as many units, than if they are hit by both forces (or neither)


        'use temp counterattackpossible to mark where the counterattack must be stopped (either because empty reg, or because to powerful in initial battle)

        'use temp CounterAttackNORMAL,
        'which is a 2d array of x,y for counterattack (or counterattack score)

        'score all CounterAttacks for each unit in groups 0&1
        'this is used to tell whether the enemy can hit what you want to penetrate with
        'if the enemy cannot hit the hex that is the goal hex,
        'then you must hit another hex in the stack (make sure you leave that hex empty


        hq = GetGroupHQ(OpGroup)


        ' Grow CounterAttackPossible only when a dimension is smaller than the map. ReDim
        ' without Preserve empties it, and the loop below clears it anyway.
        If CounterAttackPossible.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
            ReDim CounterAttackPossible(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ElseIf CounterAttackPossible.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then
            ReDim CounterAttackPossible(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If

        ' Cleared on every call, since the zero test further down would otherwise skip hexes
        ' scored in an earlier call. ptemp must already cover the map.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ptemp(i, j) = 0
                CounterAttackPossible(i, j) = 0
            Next j
        Next i

        If makelog Then
            AddLog("Enemy Counter Attacks")
        End If

        'run through each enemy unit.  if it is in the regime being considered, or ally, then set it up. otherwise we ignore it for this asonly OUR counter attacks count!
        For h = 0 To game.Data.UnitCounter
            ' Only units of the regime whose turn it is keep planned positions; every other
            ' unit's TempX and TempY become -1.
            If GetRegime(game.Data.UnitObj(h).Regime) <> GetGameDataTurn() Then
                game.Data.UnitObj(h).TempX = -1
                game.Data.UnitObj(h).TempY = -1
            End If
        Next h


        'erase temp ownership
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ' TempCounterOwner starts as a copy of TempOwner so hexes can be marked lost
                ' without changing TempOwner. A ptemp of -1 marks a hex with no own unit.
                TempCounterOwner(i, j) = TempOwner(i, j)
                ptemp(i, j) = -1
            Next j
        Next i


        'we are now to place the UNIT NUMBER in ptemp where it is.
        '(this is to speed up finding out how to place the other units.)
        For h = 1 To MoveMatrixCounter 'm index
            mu = MoveMatrixUnit(h)

            i = game.Data.UnitObj(mu).TempX
            j = game.Data.UnitObj(mu).TempY

            ' A unit with no planned hex (TempX -1) is placed at its current position.
            If i = -1 Then
                i = game.Data.UnitObj(mu).X
                j = game.Data.UnitObj(mu).Y
            End If

            ' One unit index per hex: when several share a hex, the later one in the move
            ' matrix overwrites the earlier.
            ptemp(i, j) = mu
        Next h


        'score potential counterattack on this hex (u38) then remove as soon an enemy unit can reach this
        For h = 1 To MoveMatrixCounter 'm index
            mu = MoveMatrixUnit(h)

            i = game.Data.UnitObj(mu).TempX
            j = game.Data.UnitObj(mu).TempY

            If i = -1 Then
                i = game.Data.UnitObj(mu).X
                j = game.Data.UnitObj(mu).Y
            End If

            'see if the grounddefending unit even survives.
            'if not, do not go for counterattack here!
            'so get grounddefending power
            'see if a unit 5 is here, and the enemy has air.
            'then!!! get RDN for air+2 . otherwise 1 less than RDN.
            'if that air+2 is enough to over power point attackers, then this

            '???do not go on counterattacking this unit!

            usedpts = 0
            ' Reset per target hex so each own unit's defence is added at most once for it.
            For k = 0 To game.Data.UnitCounter
                ptempb(k) = False
            Next k


            'add all attacks on this!
            If i > -1 And j > -1 Then

                ' Skip a hex that already has a nonzero score, so several own units planned on
                ' one hex are scored once.
                If CounterAttackPossible(i, j) = 0 Then
                    If i = 12 And j = 10 Then
                        i = 12
                    End If

                    'add up all the attacks that can come.
                    'if one does NOT come, then do not continue this "routine"
                    For k = 1 To EnemyMatrixCounter
                        enemyunit = EnemyMatrixUnit(k)

                        ' Reset every enemy so only those that can reach this hex end up
                        ' placed.
                        game.Data.UnitObj(enemyunit).TempX = -1
                        game.Data.UnitObj(enemyunit).TempY = -1
                        game.Data.UnitObj(enemyunit).TempSlot = -1


                        passdef = 0
                        canreach = 0
                        'end up with true or false for this group. if it can reach this hex, then evaluate defending power
                        'get highest power rating

                        If game.Data.UnitObj(enemyunit).SupplyConsume > 80 Then
                            ' Range for the reach test. Units consuming over 80 supply get
                            ' their GetAverageRdn value plus 25, capped at 100 (90 gives 100,
                            ' 40 gives 65). Others get the value with a floor of 10.
                            range = Min(100, game.HandyFunctionsObj.GetAverageRdn(enemyunit) + 25)
                        Else
                            range = Max(10, game.HandyFunctionsObj.GetAverageRdn(enemyunit))
                        End If

                        'see if this can hit this hex
                        If EnemyMatrix(k, i, j) <= range Then
                            ' EnemyMatrix(k, i, j) is the value for enemy slot k at this hex;
                            ' at or under the range above counts as reachable.
                            canreach = 1
                            ' ... is it air, and can it counterattack us???
                            'get average power rating for attacking unit
                            'we should maybe modify power to include attack bonus?
                            'for each attacker that can hit this, get the defense power
                            'if surelose chance [enough to lose>50%], then remove that value from ability to attack


                            tc.x = i
                            tc.y = j
                            tc.onmap = True
                            'find the hex from which it snuck into this!
                            'for each hex, add amount of grounddefending power by percentage used up
                            If game.HandyFunctionsObj.HasUnitAirSF(enemyunit, False, False, False) Then
                                ' Air units never count as reaching, so they add nothing to
                                ' usedpts and are not placed on a hex.
                                canreach = 0
                            End If

                            ' Walk back from the target hex along EnemyMatrixCameFrom toward
                            ' the enemy unit, adding the defence of own-held occupied hexes
                            ' the route passes through.
                            Do While canreach = 1 And Not (tc.x = game.Data.UnitObj(enemyunit).X And tc.y = game.Data.UnitObj(enemyunit).Y)
                                ' canreach is cleared at each step and only set again when a
                                ' previous hex exists. So a came-from chain that stops before
                                ' the enemy's own hex leaves that enemy counted as unable to
                                ' reach.
                                canreach = 0
                                'record the current position.
                                ' test for end point
                                If EnemyMatrixCameFrom(k, tc.x, tc.y).onmap Then
                                    r = EnemyMatrixCameFrom(k, tc.x, tc.y)
                                    tc.x = r.x
                                    tc.y = r.y
                                    tc.onmap = r.onmap
                                    canreach = 1

                                    'for each hex, add amount of grounddefending power.
                                    'add only once for each merged group!
                                    ' we need ptemp to tell us which unit (if any) is in that hex
                                    If GetRegime(TempOwner(tc.x, tc.y)) = GetGameDataTurn() Then
                                        ' Only hexes owned by the current turn's regime in
                                        ' TempOwner add defence.
                                        occupant = ptemp(tc.x, tc.y)

                                        If occupant > -1 Then
                                            If ptempb(occupant) = False Then
                                                'get preliminary defending power on this hex
                                                passdef += GetPrognosedAndRealDefendingPowerPointsOn(tc.x, tc.y, True, True)
                                                ptempb(occupant) = True
                                            End If
                                        End If

                                    End If
                                Else
                                    tc.onmap = False
                                    tc.x = -1
                                End If
                            Loop
                        End If

                        If canreach = 1 Then
                            r = EnemyMatrixCameFrom(k, i, j)
                            tc.x = r.x
                            tc.y = r.y
                            tc.onmap = r.onmap
                            ' A reaching enemy is placed on the hex it came from next to the
                            ' target, with TempSlot holding its slot k. Enemies that cannot
                            ' reach keep the -1 set above.
                            game.Data.UnitObj(enemyunit).TempX = tc.x
                            game.Data.UnitObj(enemyunit).TempY = tc.y
                            game.Data.UnitObj(enemyunit).TempSlot = k

                            ' usedpts totals, per target hex, the own defence standing on the
                            ' enemy routes; it is taken off the enemy land attack below.
                            usedpts += passdef

                        End If
                    Next k


                    'get initial attack score

                    'get ground attack
                    landatt = GetPrognosedEnemyLandAttackPowerPointsOn(i, j, False, True)

                    'get stack points (not just strategic ones)

                    stackpts = GetPrognosedEnemyStackPointsOn(i, j, False, True)

                    'start elimination of CAS by reducing it for each point
                    'bomb etc can get through with the EASIEST character
                    If landatt > 100 Then landatt = 100 + (landatt - 100) * 0.9
                    ' Together with the step above, this tapers enemy land attack in bands.
                    ' Each slice above 100, 300, 500, 700, 900, 1300 and 1700 keeps a smaller
                    ' share, and each test sees the already reduced value. For 400:
                    ' 100+300*0.9=370, then 300+70*0.8=356. The Integer assignment rounds each
                    ' result.
                    If landatt > 300 Then landatt = 300 + (landatt - 300) * 0.8
                    If landatt > 500 Then landatt = 500 + (landatt - 500) * 0.7
                    If landatt > 700 Then landatt = 700 + (landatt - 700) * 0.6
                    If landatt > 900 Then landatt = 900 + (landatt - 900) * 0.5
                    If landatt > 1300 Then landatt = 1300 + (landatt - 1300) * 0.4
                    If landatt > 1700 Then landatt = 1700 + (landatt - 1700) * 0.3


                    'get harmless CAS power points
                    attpow = landatt - usedpts
                    ' Clamp so heavy route defence cannot make the attack negative.
                    If 0 > attpow Then attpow = 0

                    'attack starts as ground attack - harmless ones

                    'NORMAL IS WITHOUT COUNTERATTACK
                    'HERE IS FOR TRUE POWERS THOUGH!
                    'get normal defence
                    defpow = 0

                    'get best defense
                    fulldef = 0
                    hitpower = 0
                    For k = 0 To MoveMatrixCounter
                        mu = MoveMatrixUnit(k)

                        'used to show how much score we get out of MoveToHex's points
                        'instead of how many points were killed
                        'used for HQ - how far should HQ be moved forward
                        unitscore = 0
                        unitfull = 0


                        ' Only units whose planned TempX/TempY is this hex add defence; a unit
                        ' with TempX -1 is not matched here.
                        If game.Data.UnitObj(mu).TempX = i And game.Data.UnitObj(mu).TempY = j Then
                            If (game.Data.UnitObj(mu).TempCategory = 2 Or game.Data.UnitObj(mu).TempCategory = 5) Or (game.Data.UnitObj(mu).TempCategory = 3) Then
                                'if hq+eng+arty
                                unitscore = GetPrognosedDefendingPowerPointsOn(i, j, True, True, mu, True)
                                unitfull = GetPrognosedDefendingPowerPointsOn(i, j, False, True, mu, True)
                            Else
                                unitscore = GetPrognosedDefendingPowerPointsOn(i, j, True, False, mu, True)
                                unitfull = GetPrognosedDefendingPowerPointsOn(i, j, False, False, mu, True)
                            End If


                            unitdef = GetPrognosedDefendingPowerPointsOn(i, j, False, True, mu, True)

                            ' The guard keeps unitdef/unitfull between 0 and 1 and avoids
                            ' dividing by zero.
                            If unitdef <= unitfull And unitfull > 0 Then
                                If game.Data.UnitObj(mu).IsHQ Then
                                    ' Blend by how much of the full defence survives:
                                    ' unitscore*(1-d/f) + 0.2*unitscore*(d/f). With unitscore
                                    ' 100, unitdef 50 and unitfull 100 this gives 50+10=60;
                                    ' with unitdef equal to unitfull only 20% is kept. The HQ
                                    ' and category checks are separate, so an HQ in category
                                    ' 2, 3, 4 or 5 is blended twice.
                                    unitscore = unitscore * (1 - CDbl(unitdef) / CDbl(unitfull)) + 0.2 * unitscore * (CDbl(unitdef) / CDbl(unitfull))
                                End If
                                If game.Data.UnitObj(mu).TempCategory = 2 Then
                                    unitscore = unitscore * (1 - CDbl(unitdef) / CDbl(unitfull)) + 0.1 * unitscore * (CDbl(unitdef) / CDbl(unitfull))
                                End If

                                If game.Data.UnitObj(mu).TempCategory = 5 Then
                                    unitscore = unitscore * (1 - CDbl(unitdef) / CDbl(unitfull)) + 0.1 * unitscore * (CDbl(unitdef) / CDbl(unitfull))
                                End If

                                If game.Data.UnitObj(mu).TempCategory = 4 Then
                                    unitscore = unitscore * (1 - CDbl(unitdef) / CDbl(unitfull)) + 0.2 * unitscore * (CDbl(unitdef) / CDbl(unitfull))
                                End If

                                If game.Data.UnitObj(mu).TempCategory = 3 Then
                                    'aa are not important in themselves. they are just 'normal' in that they can be
                                    'left and replaced by the AI, and you usually want to have 4,6,7,9 in those positions.
                                    unitscore = unitscore * (1 - CDbl(unitdef) / CDbl(unitfull)) + 0.05 * unitscore * (CDbl(unitdef) / CDbl(unitfull))
                                End If
                            End If
                        End If
                        ' hitpower collects the power of units that scored defence; it divides
                        ' the per-unit raises further down.
                        If unitscore > 0 Then
                            hitpower += game.Data.UnitObj(mu).TempUnitPower
                        End If

                        defpow = defpow + unitscore
                        fulldef = fulldef + unitfull
                    Next k

                    mult = 1

                    ' A defpow of zero is raised to 1 so the ratio below and attpow / defpow
                    ' never divide by zero.
                    If defpow = 0 Then defpow = 1


                    If fulldef > defpow Then
                        ' mult is full defence over counted defence, so it is never below 1.
                        mult = CDbl(fulldef) / CDbl(defpow)
                    End If
                    If mult > 3 Then
                        ' Ratios above 3 grow only by square root: 3 stays 3, 6 gives 4, 11
                        ' gives 5, so the curve joins at 3 without a jump.
                        mult = 2 + System.Math.Sqrt(mult - 2)
                    End If

                    'This has the effect of lowering the bonus for shots that are lower on defense.
                    'instead of "4 arb, 4 inf, 4 mech, 4 eng, 16 art" giving 1/32 bonus,
                    'or instead of "7 mech, 7 hq, 1 armour" giving 1/15 bonus, the power of 4 means
                    'these two examples give a 1/3 and 1/4 bonus. this seems more realistic.


                    'add whether or not survives is true for AI
                    '...implement more strongly for hq?

                    'BECAUSE SWITCHED TO COUNTERATTACKSCORE, WE MULTIPLY THE SCORE
                    'THE AMOUNT OF ATTACKERS THAT CAN BE RELIABLY GRIMMWITTED

                    '5 14 SCORE 1 FOR 1/30 DEVIANCE, 2 points for 1/100 deviance,
                    'setting it to 3 was close.
                    'also it deters to devianced forces from attacking too easily
                    'given that deviance doesn't particularly help the AI at the moment.

                    '...2 times was NOT a good weight for survivors.
                    '...try it at 1.5. now that the defence is counted fully, it should be smaller.
                    'which seems good.

                    'PREDICTED ATTACK DOES NOT INCLUDE COUNTERATTACK YET!!!!
                    'PREDICTED DEF DOES NOT INCLUDE COUNTERATTACK YET!!!!

                    'also, we should note that the ENEMY will be countering us with their highest value first, i FIGURE

                    If GetTscore(i, j, -1, True, False) >= 300 Then
                        ' Only the first matching tscore band applies: 300 or more gives +30%,
                        ' 200 or more +20%, 100 or more +10% attack. The score below is Min(5,
                        ' attpow / defpow) * 20, so it caps at 100.
                        attpow = attpow * 1.3
                    ElseIf GetTscore(i, j, -1, True, False) >= 200 Then
                        attpow = attpow * 1.2
                    ElseIf GetTscore(i, j, -1, True, False) >= 100 Then
                        attpow = attpow * 1.1
                    End If

                    'do not allow AI to allow pts higher than 80... unless able to kill 4 times the amount in a turn.
                    '5*20
                    score = (Min(5, attpow / defpow)) * 20

                    'ok!!
                    'we have the basic o score.
                    'we have to add:
                    'a. whether there are enemy forces nearby that can (also) bomb this. if so, reduce score by appropriate amount
                    ' (air is nice, but nativesort+air combos are nicer, severely reduce (10% basically) score if there is avery good target
                    '  about 30% if airstacks is target)
                    'b. is there a target that needs to be gotten, and do we have to get that target?
                    '    if do, and do not, severely reduce tscore (0.25)
                    'c. if do, and can, add tscore
                    '   boost based on amount of stack pts after defence is done with!
                    '  so that if a 350pt defence will be reduced to 200 after attack, then the boost is based off of (pts killed+200)

                    'regardless of numbers, actual KILLING should always take precedence...
                    'MAYBE!?!? because AI is bad at securing kills...
                    'ok so if can kill, boost based off of pts killed
                    'then, add in the double or triple boost of (Max 200, 50% of pts killed)
                    ' - so that if AI can reliably kill with 150 pts, it is worth it to continue.
                    'actually... this is quite expensive. if a 75% chance of defeat loses 1 atr, 1 bmb, you just lost 3 move.
                    ' keep boost up to 80

                    'punative THEORY - so that you START above around 80, then keep throwing units at it


                    'case 3
                    'final score = pts killed +  50% * total stack count, but reduced by %age that used pts killed for maxdmg
                    ' - so that if all the pts was needed to kill it, there is no bonus at all

                    'if the maximum damage applied is less than the 80 ( actually the minimum offensive move setting - strat or not)
                    ' reduce the score proportionately

                    'then multiply the x times survived. this assures a return on the basic score based on real or tru cas survivability

                    'then add extra for heat?

                    'else!
                    'case 2 - unsafe
                    '50pts killed (minimum) +25% des (erase des)
                    'case 1 - safe
                    '80pts +? (based on tscore)

                    If score >= ATTACK_MINIMUM_ACTUAL_ATTACK Then

                        'find the maximum amount of damage in a single unit that was done by our attack
                        maxdmg = game.Data.RuleVar(30)

                        ' Every unit listed in TempUnitList at this point is counted once per
                        ' scored hex in sourcestack, and stackpts above RuleVar(30) is added
                        ' to its hqdeadpwr. Entries of -1 are skipped.
                        For k = 0 To game.EditObj.TempUnitList.counter
                            listunit = game.EditObj.TempUnitList.unr(k)
                            If listunit > -1 Then
                                sourcestack(listunit) += 1
                                If stackpts > maxdmg Then
                                    hqdeadpwr(listunit) += stackpts - maxdmg
                                End If
                            End If
                        Next k

                        'case 0: evaluate the initial safety of the attack
                        If score >= ATTACK_MINIMUM_ACTUAL_ATTACK * 2 Then
                            ' A hex scored at twice the minimum is marked in TempCounterOwner
                            ' with the regime of enemyunit, the last value the enemy loop gave
                            ' it.
                            TempCounterOwner(i, j) = game.Data.UnitObj(enemyunit).Regime
                        End If

                        'scored is modified by multipltying by the amount of stackpts that can be killed in a turn, up to a maximum
                        'actually... goes better with % than with pts

                        If hitpower > 0 Then
                            For k = 0 To MoveMatrixCounter
                                mu = MoveMatrixUnit(k)
                                If game.Data.UnitObj(mu).TempX = i And game.Data.UnitObj(mu).TempY = j Then
                                    If game.Data.UnitObj(mu).IsHQ Then
                                        ' Each own unit on the hex raises score by its weight
                                        ' (HQ 8, categories 2, 4 and 5 by 4, category 3 by 12)
                                        ' times its share of hitpower. Score 40, HQ power 50
                                        ' and hitpower 200 give 40*8*0.25 = 80, so 120. Each
                                        ' raise starts from the already raised score.
                                        score += System.Math.Round(score * 8 * (game.Data.UnitObj(mu).TempUnitPower / hitpower))
                                    End If
                                    If game.Data.UnitObj(mu).TempCategory = 2 Then
                                        score += System.Math.Round(score * 4 * (game.Data.UnitObj(mu).TempUnitPower / hitpower))
                                    End If
                                    If game.Data.UnitObj(mu).TempCategory = 5 Then
                                        score += System.Math.Round(score * 4 * (game.Data.UnitObj(mu).TempUnitPower / hitpower))
                                    End If
                                    If game.Data.UnitObj(mu).TempCategory = 4 Then
                                        score += System.Math.Round(score * 4 * (game.Data.UnitObj(mu).TempUnitPower / hitpower))
                                    End If
                                    If game.Data.UnitObj(mu).TempCategory = 3 Then
                                        score += System.Math.Round(score * 12 * (game.Data.UnitObj(mu).TempUnitPower / hitpower))
                                    End If
                                End If
                            Next k
                        End If

                        'increase emphasis on attacking
                        score = System.Math.Round(CDbl(score * mult))

                        targetpow = GetPrognosedDefendingPowerPointsOnOnlyPower(i, j)

                        bigtarget = 80
                        If game.Data.RuleVar(384) > 0 Then
                            bigtarget = (game.Data.RuleVar(384))
                        End If
                        If targetpow > bigtarget Then
                            ' Targets stronger than bigtarget (80, or RuleVar(384) when
                            ' positive) scale the score by targetpow / bigtarget: 120 against
                            ' 80 gives x1.5, logged as 50% extra.
                            score = score * (targetpow / bigtarget)
                            If makelog Then
                                AddLog("Large Target Bonus. " & Str(100 * (targetpow / bigtarget) - 100) & "% extra pts!")
                            End If
                        End If


                        If makelog Then
                            AddLog("EASY ROUTE Counterattack on <" & Str(i) & "," & Str(j) & ">.  With att = " & Str(attpow) & " vs def = " & Str(defpow) & ". Is " & Str(score) & " points. (tscore=" & Str(GetTscore(i, j, -1, False, False)) & ")")
                        End If


                        ' A Counter of -1 means the list is empty.
                        If makelog And game.EditObj.TempUnitList.counter > -1 Then
                            For k = 0 To game.EditObj.TempUnitList.counter
                                If game.EditObj.TempUnitList.unr(k) > -1 Then
                                    AddLog("-WITH " & game.Data.UnitObj(game.EditObj.TempUnitList.unr(k)).Name)
                                End If
                            Next k
                        End If

                        'we learn how many points of counterattack we have
                        GetCounterAttackScore += score

                        ' A nonzero total here makes the zero test above skip this hex for
                        ' later units placed on it.
                        CounterAttackPossible(i, j) += score
                    Else

                        If makelog Then
                            AddLog("NO easy counterattack on <" & Str(i) & "," & Str(j) & ">.  With att = " & Str(attpow) & " vs def = " & Str(defpow) & ". Is " & Str(score) & " points. (tscore=" & Str(GetTscore(i, j, -1, False, False)) & ")")
                        End If
                    End If
                End If
            End If


        Next h

        'have to reverse the weights so that you do attacks on piuctures first of full survivors

        'reduce all multiattack points by the amount used up instead of killed

        'JUST give all units who have significantly lower counterattack points an increased value.


        For h = 0 To game.Data.UnitCounter
            ' totpow sums the power of units that took part in any scored hex; it is the
            ' divisor for powshare.
            If sourcestack(h) > 0 Then
                totpow += game.Data.UnitObj(h).TempUnitPower
            End If
        Next h

        If makelog Then
            AddLog("Counterattack score before reduction = " & Str(GetCounterAttackScore))
        End If


        For h = 0 To game.Data.UnitCounter
            ' Units that took part in more than one hex cut the total by
            ' total*powshare*countshare/dmgfactor. Total 1000, power share 0.2, two hexes and
            ' hqdeadpwr 100 give dmgfactor (50+100)/100 = 1.5, so 1000*0.2*0.5/1.5, about 67.
            ' The total shrinks as the loop runs, so later units are cut from the smaller
            ' figure.
            If sourcestack(h) > 1 Then
                powshare = CDbl(game.Data.UnitObj(h).TempUnitPower) / CDbl(totpow)
                ' The / operator divides as floating point, so this is a true fraction, not
                ' integer division.
                countshare = 1 / sourcestack(h)
                dmgfactor = ((hqdeadpwr(h) / sourcestack(h)) + 100) / 100
                reduction = GetCounterAttackScore * powshare * countshare / dmgfactor


                ' Every multi-hex unit takes off at least 1.
                If reduction = 0 Then reduction = 1

                If makelog Then
                    AddLog("Reduction for " & game.Data.UnitObj(h).Name & " " & Str((reduction)))
                End If

                GetCounterAttackScore -= reduction
                ' The total never goes below 0.
                If 0 > GetCounterAttackScore Then GetCounterAttackScore = 0
            End If
        Next h

        If makelog Then
            AddLog("Counterattack score FINAL = " & Str(GetCounterAttackScore))
        End If


    End Function


    ''' <summary>
    ''' Rewards units for closing on the marker they are assigned to; the result is the sum over
    ''' all markers.
    ''' </summary>
    Public Function GetScoreForMovingIn(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer

        Dim mark As SimpleList

        Dim hq As Integer
        Dim m As Integer
        Dim startst, endst, closecount, xc, mpow As Integer

        Dim dist As Integer
        Dim i, movptsnow, g, mu As Integer
        Dim valid As Integer

        Dim v As Integer
        hq = GetGroupHQ(OpGroup)

        'need special HQ move score.
        'penalize for distance from (real power >200)
        'limit to ^2
        'AND for distance estimatedtobe mov(or simply penalty for being too far from hq)
        'This will allow movement of hq

        'For the moment, we go for simplicity!!!


        For g = 0 To 3
            ' Each list serves certain categories. The general markers take category 1, and
            ' also category 4 when EngineerMarkerList is empty (Counter -1). The second list
            ' takes 2 and 5, the third takes 3, and the engineer list takes 4 only when it has
            ' entries. All four lists must exist.
            If g = 0 Then mark = MarkerList
            If g = 1 Then mark = ArtMarkerList
            If g = 2 Then mark = AirMarkerList
            If g = 3 Then mark = EngineerMarkerList

            For m = 0 To mark.Counter
                startst = 0
                endst = 0
                xc = 0
                closecount = 0
                movptsnow = 0

                For i = 0 To tempMove.Counter
                    ' Data1 indexes MoveMatrixUnit and Data2 holds the marker index the unit
                    ' is assigned to.
                    mu = MoveMatrixUnit(tempMove.Data1(i))

                    't tells if units are of the movable categort
                    't were markers have "packing" importance
                    't situations - enemy in empty hex. then units pack in
                    ' stack on course toward IT, not HQ
                    valid = 0
                    If g = 0 Then
                        If game.Data.UnitObj(mu).TempCategory = 1 Or (EngineerMarkerList.Counter = -1 And game.Data.UnitObj(mu).TempCategory = 4) Then
                            valid = 1
                        End If
                    End If
                    If g = 1 And game.Data.UnitObj(mu).TempCategory = 2 Then
                        valid = 1
                    End If
                    If g = 1 And game.Data.UnitObj(mu).TempCategory = 5 Then
                        valid = 1
                    End If
                    If g = 2 And game.Data.UnitObj(mu).TempCategory = 3 Then
                        valid = 1
                    End If
                    If g = 3 Then
                        If game.Data.UnitObj(mu).TempCategory = 4 And EngineerMarkerList.Counter > -1 Then
                            valid = 1
                        End If
                    End If

                    ' Strategic units whose planned hex has no road count for no marker.
                    If game.Data.UnitObj(mu).TempStrategic And Not game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(mu).TempX, game.Data.UnitObj(mu).TempY, 0) Then
                        valid = 0
                    End If

                    If valid = 1 Then
                        If tempMove.Data2(i) = m Then
                            ' Units that attacked are left out.
                            If Not game.Data.UnitObj(mu).TempAttacked Then

                                'this does not count whether or not the unit can reach THE MARKER, irrelavent
                                'the unit is assigned to move its way in.
                                dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(mu).X, game.Data.UnitObj(mu).Y, 0, mark.Data1(m), mark.Data2(m), 0, 9999)
                                v = game.HandyFunctionsObj.Distance(game.Data.UnitObj(mu).TempX, game.Data.UnitObj(mu).TempY, 0, mark.Data1(m), mark.Data2(m), 0, 9999)
                                ' xc counts every eligible assigned unit, even one that got no
                                ' closer; startst, endst and closecount only count units that
                                ' did.
                                xc += 1
                                If dist > v Then
                                    startst += dist
                                    endst += v

                                    closecount += 1
                                    ' A closing unit that starts where tArea is 0 or less adds
                                    ' to movptsnow, but only for markers with positive Data5.
                                    If tArea(game.Data.UnitObj(mu).X, game.Data.UnitObj(mu).Y) <= 0 Then
                                        If mark.Data5(m) > 0 Then movptsnow += 1
                                    End If
                                End If

                            End If
                        End If
                    End If


                Next i

                If mark.Data5(m) > -1 Then
                    ' The base value is the square root of Data5*10*sqrt(xc): Data5 40 and xc
                    ' 4 give sqrt(800), about 28. Data5 of -1 gives 0.
                    mpow = System.Math.Sqrt(CDbl(mark.Data5(m) * 10) * System.Math.Sqrt(xc))

                Else
                    mpow = 0
                End If
                If mpow > 100 Then
                    ' Above 100 growth is by square root: 200 becomes 100+10*3 = 130.
                    mpow = 100 + System.Math.Sqrt(CDbl(mpow - 100)) * 3
                End If

                If movptsnow > 0 Then
                    ' The multiplier is CInt(10 * movptsnow / closecount), a whole number up
                    ' to 10; 1 of 3 gives 3. closecount is above 0 whenever movptsnow is, so
                    ' this never divides by zero.
                    mpow = mpow * CInt(10 * (CDbl(movptsnow) / CDbl(closecount)))
                End If

                If 0 = startst Then
                    ' No unit got closer, so the marker adds nothing.
                    mpow = 0
                Else

                    If startst > endst Then
                        'OK!
                        'RULES!!
                        'SO!
                        'we get the average distance moved to markers
                        'COST OF MOVING IN is the distance moved on avg

                        'lets just say 10 points for each average hex moved!

                        'SO if we moves 3 closer, and would normally be a 60 score

                        'lets say we moved 2.5 closer to each!
                        'so only 75%, hence only 75% of the 75pts otherwise available to choose can be chosen these are just a percentage of not being caught, and...

                        'otherwise: what about bonuses for how many pts on the marker!

                        'now we want to alter for number closer! not to enourage it or disencourage it,
                        'but to enclude it,

                        'ok! so our start is distance 40,
                        'ending in 6
                        '
                        'lets change to 31..
                        ' 1/3 as attractive

                        If mpow > 0 Then
                            ' Scaled by the share of distance closed: start 40 and end 6 keep
                            ' 85%. A positive value rounded to 0 is kept at 1 so the marker
                            ' still counts.
                            mpow = mpow * (1 - endst / startst)
                            If mpow = 0 Then mpow = 1
                        End If

                        If closecount > 1 Then
                            'if 4x as many, we now apply 1.5x times the marker bonus
                            'if 9x as many we now apply 1.66x the marker bonus
                            mpow = mpow * (System.Math.Sqrt(Max(1, System.Math.Sqrt(closecount) * System.Math.Sqrt(closecount))))


                        End If

                        If game.Data.UnitObj(hq).AIAttackStyle = 3 Then
                            If mark.Weight(m) <> 1 Then
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(mark.Data1(m), mark.Data2(m)).Regime, False) Then
                                    ' For attack style 3, markers whose Weight is not 1 on
                                    ' hexes held by the turn's side or an ally are damped to
                                    ' sqrt(mpow * Min(3, mpow)). 75 becomes 15; values of 3 or
                                    ' less are unchanged.
                                    mpow = System.Math.Sqrt(CDbl(mpow * System.Math.Min(3, mpow)))
                                End If
                            End If
                        End If


                        If game.Data.UnitObj(hq).AIAttackStyle = 1 And mpow > 0 Then

                        End If

                        If makelog Then
                            AddLog("Normal Marker #" & Str(m) & ", startsit=" & Str(startst) & "hex , enddist=" & Str(endst) & "hex, closecount=" & Str(closecount) & " MOVING IN SCORE =" & Str(mpow))
                        End If
                    End If
                End If

                If mpow > 0 Then
                    mpow = mpow
                End If

                ' Sums every marker of all four lists.
                GetScoreForMovingIn += mpow

            Next m

        Next g

    End Function

    ''' <summary>
    ''' Takes a running score pts, subtracts HQ placement penalties and returns it; the result
    ''' can be negative. Also sets TempAverageHQPower.
    ''' </summary>
    Public Function getscoreforhexoccupation_hq(ByVal pts As Integer, ByVal makelog As Boolean) As Integer

        'score for moving into the hex - hq's only!
        'first move in escape will also cover this!
        Dim maxpow, grouppow As Integer

        Dim highestpow, tothqpow As Integer
        Dim hq As Integer
        Dim i, avhqpow, closesthq As Integer
        Dim m, unity As Integer
        Dim g As Integer
        Dim unitx As Integer
        Dim mu As Integer
        Dim tempx, tempy As Integer
        hq = GetGroupHQ(OpGroup)

        For i = 1 To MoveMatrixCounter 'm index
            m = i
            If m > -1 Then


                mu = MoveMatrixUnit(m)

                unitx = game.Data.UnitObj(mu).X
                unity = game.Data.UnitObj(mu).Y

                tempx = game.Data.UnitObj(mu).TempX
                tempy = game.Data.UnitObj(mu).TempY
                If tempx = -1 Then
                    tempx = game.Data.UnitObj(mu).X
                    tempy = game.Data.UnitObj(mu).Y
                End If
                ' Every HQ in the move matrix with an AIGroup is penalised at its planned hex,
                ' and all penalties come off the same pts.
                If game.Data.UnitObj(mu).IsHQ And game.Data.UnitObj(mu).AIGroup > -1 Then
                    'determine hexsupply+7000 limit
                    maxpow = 0
                    ' Supply penalty from SupplyMatrixReal at the planned hex. Up to
                    ' RuleVar(51) it costs half the value; above that 200, plus 500 over
                    ' RuleVar(52), plus 1250 over RuleVar(53), so 1950 past the last.
                    If SupplyMatrixReal(tempx, tempy) <= (game.Data.RuleVar(51)) Then
                        maxpow += (SupplyMatrixReal(tempx, tempy) / 2)
                    End If
                    If SupplyMatrixReal(tempx, tempy) > (game.Data.RuleVar(51)) Then
                        maxpow += 200
                    End If
                    If SupplyMatrixReal(tempx, tempy) > (game.Data.RuleVar(52)) Then
                        maxpow += 500
                    End If
                    If SupplyMatrixReal(tempx, tempy) > (game.Data.RuleVar(53)) Then
                        maxpow += 1250
                    End If
                    If Not game.HandyFunctionsObj.HasHexRoad(tempx, tempy, 0) Then
                        maxpow += 1000
                    End If
                    ' A negative AdvanceAxisMatrix costs a flat 50; a positive one costs 50
                    ' per step, so 3 costs 150.
                    If AdvanceAxisMatrix(tempx, tempy) < 0 Then
                        maxpow += STRATEGY_MINIMUMEPATURN
                    End If
                    If AdvanceAxisMatrix(tempx, tempy) > 0 Then
                        maxpow = maxpow + (AdvanceAxisMatrix(tempx, tempy) * STRATEGY_MINIMUMEPATURN)
                    End If
                    If game.Data.RuleVar(365) > 0 Then
                        ' RuleVar(365), when positive, scales this penalty as a percentage:
                        ' 1950 at 50 becomes 975.
                        maxpow = (maxpow * game.Data.RuleVar(365) / 100)
                    End If

                    pts = pts - maxpow

                    If makelog Then
                        AddLog(" After supply+advance penalties = " & Str(pts))
                    End If
                End If
            End If

        Next i

        ' g index = which hq#
        closesthq = 0
        tothqpow = 0
        highestpow = 0
        avhqpow = 0
        For g = 0 To game.Data.UnitCounter 'g is hq index

            ' Units attached to the group HQ, apart from category 3, are counted; closesthq
            ' ends up as that count, not a distance.
            If game.Data.UnitObj(g).HQ = hq Then
                If Not game.Data.UnitObj(g).TempCategory = 3 Then
                    closesthq += 1

                    grouppow = game.HandyFunctionsObj.Gethqpow(g, True)

                    tothqpow += grouppow

                    If hq > -1 Then 'get how close ALL hq's (counting itself) are tothis hq
                        'find closest hq to all hexes in this group
                        'if this unit is the closest, find outhow close it is
                        'This models how much benefit can be gotten bynearby moves by other units,
                        'as well as how much power is empty space if this hq dies
                        grouppow = game.HandyFunctionsObj.Gethqpowifhqis(g, hq, True)
                        If grouppow < 1 Then
                            ' A unit getting no power from this HQ counts -10 per hex of
                            ' distance to it: 6 hexes give -60.
                            grouppow = -(10 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(g).X, game.Data.UnitObj(g).Y, 0, game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, 0, 9999))
                        End If

                        highestpow += grouppow
                    End If
                End If
            End If
        Next g


        maxpow = 0
        If OpGroup = 1 Then
            hq = hq
        End If
        grouppow = game.HandyFunctionsObj.GetGroupPowerPoints(hq)
        TempAverageHQPower = 0


        If closesthq > 0 Then
            ' Integer averages; TempAverageHQPower stays 0 when no unit was counted.
            TempAverageHQPower = tothqpow / closesthq
            tothqpow = tothqpow / closesthq
            If tothqpow < 100 Then
                ' An average below 100 costs the shortfall share of group power: group 500 and
                ' average 60 give 500-300 = 200.
                maxpow = grouppow - CInt(grouppow * (tothqpow / 100))
            Else
                maxpow = 0
            End If
        End If

        ' RuleVar(366), when positive, scales both HQ penalties as a percentage.
        If game.Data.RuleVar(366) > 0 Then
            maxpow = (maxpow * game.Data.RuleVar(366) / 100)
        End If

        pts = pts - maxpow

        If makelog Then
            AddLog(Str(pts) & " penalty points due to REAL HQ (" & Str(tothqpow) & " average hqpow)")
        End If


        If hq > -1 And closesthq > 0 Then

            ' The second penalty works from half the group power.
            grouppow = grouppow / 2

            highestpow = highestpow / closesthq

            'if optimal, simply get the penalty for the group hq
            If highestpow < 0 Then
                ' A negative average costs more than that half: 250 with average -60 gives
                ' 250+150 = 400. An average of 100 or more costs nothing.
                maxpow = grouppow + (grouppow * (Abs(highestpow) / 100))
            ElseIf highestpow < 100 Then
                maxpow = grouppow - CInt(grouppow * (highestpow / 100))
            Else
                maxpow = 0
            End If


            If game.Data.RuleVar(366) > 0 Then
                maxpow = (maxpow * game.Data.RuleVar(366) / 100)
            End If

            pts = pts - maxpow


            If makelog Then
                AddLog(Str(pts) & " penalty points due to OPTIMAL OWN GROUP HQ (" & Str(highestpow) & " average hqpow)")
            End If

        End If


        getscoreforhexoccupation_hq = pts



    End Function

End Class
