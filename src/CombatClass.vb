''' <summary>
''' One battle on one hex. Init gathers the attacking units (the list given) and the defending
''' units (those in the target hex at war with the attacker), and makes one individual per troop
''' of each of their sub-formations. DoRound lets every individual still in the fight fire once at
''' a random enemy individual; a hit kills, makes retreat or pins the target after the target
''' type's KillPercent and RetreatPercent, and the round that ends the battle takes the AP the
''' attackers spent. DoBattle fights rounds until BattleEnded is set, and EndBattle writes the
''' rest of the outcome into the game: troops lost, retreats, the hex for the winner, statistics
''' and a history step.
''' BattleEnded: 0 ongoing, 1 attacker won, 2 defender held, 3 standoff.
''' CombatType (as CombatResultWindowClass2 reads it): 1 land battle (move or land attack), 2 sea
''' attack, 3 land artillery, 4 sea artillery, 5 airstrike, 6 bombing run, 9 paradrop, 10
''' amphibious assault, 11 a battle set off by an event or a declaration of war (order type 31).
''' </summary>
Public Class CombatClass
    Dim game As GameClass

    Public AttackerRegime As Integer
    Public DefenderRegime As Integer
    Public BattleEnded As Integer
    Public CombatRound As Integer
    Public CombatTarget As Coordinate
    Public CombatType As Integer

    ' One entry per unit in the battle (Uattacker 1 = attacker, 0 = defender).
    Public UList() As BattleUnit
    Public UCounter As Integer
    ' One entry per troop (IAttacker is the side, IUlistNr the UList entry, IKilled > 0 dead,
    ' IRetreated > 0 gone from the fight).
    Public IList() As Individual
    Public ICounter As Integer

    ' The order the battle came from; it is the attack type written into the history step.
    Dim OrderType As Integer
    ' The sides of the target hex the attack comes from (1 = attacked, -1 = not).
    Dim AttackSides As Neighbours
    Dim ConcentricBonus As Single
    ' Experience points each troop earned (RuleVar 119 a kill, 120 a retreat it caused), and the
    ' power points each UList entry destroyed (officer xp, RuleVar 35).
    Dim IScore() As Single
    Dim UKillPts() As Integer

    Public Sub New(ByRef tgame As GameClass)
        game = tgame
        UCounter = -1
        ICounter = -1
        ReDim UList(0)
        ReDim IList(0)
        BattleEnded = 0
        CombatRound = 0
    End Sub

    Public Function Init(ByVal target As Coordinate, ByVal attackMode As Integer, ByVal attackers As UnitList, ByVal orderType As Integer) As OrderResult
        Dim result As New OrderResult
        Dim counter, unr, facing, regnr As Integer
        Dim hexobj As HexClass

        CombatTarget = target
        Me.OrderType = orderType
        CombatType = CombatTypeForOrder(orderType)
        CombatRound = 0
        BattleEnded = 0
        UCounter = -1
        ICounter = -1
        ReDim IScore(0)
        ReDim UKillPts(0)
        AttackSides = New Neighbours

        If attackers.counter < 0 Then
            result.OK = False
            result.ErrorString = "No units to attack with."
            Return result
        End If
        AttackerRegime = game.Data.UnitObj(attackers.unr(0)).Regime
        hexobj = game.Data.MapObj(target.map).HexObj(target.x, target.y)
        DefenderRegime = hexobj.Regime

        ' The attacking units; a unit listed twice joins once.
        For counter = 0 To attackers.counter
            unr = attackers.unr(counter)
            If FindUnit(unr) = -1 Then
                AddBattleUnit(unr, 1)
                facing = game.HandyFunctionsObj.HexFacing(target.x, target.y, target.map, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map)
                If facing > 0 Then AttackSides.data(facing - 1) = 1
            End If
        Next counter

        ' The defending units: every unit in the hex whose regime is at war with the attacker.
        For counter = 0 To hexobj.UnitCounter
            unr = hexobj.UnitList(counter)
            regnr = game.Data.UnitObj(unr).Regime
            If regnr <> AttackerRegime And FindUnit(unr) = -1 Then
                If game.Data.RegimeObj(AttackerRegime).RegimeRel(regnr) = 0 Then
                    If CountDefenders() = 0 Then DefenderRegime = regnr
                    AddBattleUnit(unr, 0)
                End If
            End If
        Next counter

        ' An air attack takes fire from the anti-air units in reach of the hex (they shoot, but are
        ' not attacked), and interceptors of the attacker's enemies join the air battle.
        If CountDefenders() > 0 And (CombatType = 5 Or CombatType = 6) Then
            For unr = 0 To game.Data.UnitCounter
                If FindUnit(unr) = -1 And game.Data.UnitObj(unr).X > -1 Then
                    If game.HandyFunctionsObj.HasUnitAA(unr) > 0 And game.HandyFunctionsObj.CanUnitAA(unr, target, AttackerRegime) Then
                        AddBattleUnit(unr, 0, 1, False)
                    ElseIf game.HandyFunctionsObj.CanUnitIntercept(unr, target, AttackerRegime) Then
                        AddBattleUnit(unr, 0, 0, True)
                    End If
                End If
            Next unr
        End If

        If CountDefenders() = 0 Then
            result.OK = False
            result.ErrorString = "No enemy units in the target hex."
            UCounter = -1
            ICounter = -1
            Return result
        End If

        ' Attacks from several sides (and under several HQs) get the concentric bonus.
        ConcentricBonus = game.HandyFunctionsObj.GetConcentricBonus(AttackSides, game.HandyFunctionsObj.GetHQsInUnitList(attackers) > 1)

        ' Retreat hexes are known only once all attack sides are. A unit outside the target hex
        ' stays where it stands; a unit in it needs a free hex away from the attack.
        For counter = 0 To UCounter
            unr = UList(counter).UNr
            If InTargetHex(unr) Then
                If game.Data.LandscapeTypeObj(hexobj.LandscapeType).IsSea Then
                    UList(counter).UCanRetreat = game.HandyFunctionsObj.FindSeaRetreat(unr, target, AttackSides)
                Else
                    UList(counter).UCanRetreat = game.HandyFunctionsObj.FindLandRetreat(unr, target, AttackSides)
                End If
            Else
                UList(counter).UCanRetreat.x = game.Data.UnitObj(unr).X
                UList(counter).UCanRetreat.y = game.Data.UnitObj(unr).Y
                UList(counter).UCanRetreat.map = game.Data.UnitObj(unr).Map
                UList(counter).UCanRetreat.onmap = True
            End If
        Next counter

        result.OK = True
        Return result
    End Function

    ''' <summary>
    ''' The battle kind the result window shows for the order that started it.
    ''' </summary>
    Private Function CombatTypeForOrder(ByVal orderType As Integer) As Integer
        Select Case orderType
            Case 12
                Return 2
            Case 11
                Return 3
            Case 13
                Return 4
            Case 14
                Return 5
            Case 15
                Return 6
            Case 19
                Return 9
            Case 21
                Return 10
            Case 31
                Return 11
            Case Else
                Return 1
        End Select
    End Function

    Private Function IsArtilleryOrAir() As Boolean
        Return CombatType >= 3 And CombatType <= 6
    End Function

    Private Function FindUnit(ByVal unr As Integer) As Integer
        Dim counter As Integer
        For counter = 0 To UCounter
            If UList(counter).UNr = unr Then Return counter
        Next counter
        Return -1
    End Function

    Private Function CountDefenders() As Integer
        Dim counter, tot As Integer
        For counter = 0 To UCounter
            If UList(counter).Uattacker = 0 And UList(counter).UAA = 0 And Not UList(counter).UDefIntercept Then tot += 1
        Next counter
        Return tot
    End Function

    Private Function InTargetHex(ByVal unr As Integer) As Boolean
        Return game.Data.UnitObj(unr).X = CombatTarget.x And game.Data.UnitObj(unr).Y = CombatTarget.y And game.Data.UnitObj(unr).Map = CombatTarget.map
    End Function

    ''' <summary>
    ''' Does a sub-formation of this type fight for this UList entry, dist hexes from the target?
    ''' Artillery attacks bring only types whose ArtRange reaches, air attacks only air types
    ''' (theater 2), other attacks everything but air. Defenders are all in it, but an anti-air
    ''' unit around the hex only with the types whose AARange reaches, an interceptor only with
    ''' its air types.
    ''' </summary>
    Private Function TakesPart(ByVal sftype As Integer, ByVal ulistnr As Integer, ByVal dist As Integer) As Boolean
        If UList(ulistnr).UAA = 1 Then Return game.Data.SFTypeObj(sftype).AARange >= dist
        If UList(ulistnr).UDefIntercept Then Return game.Data.SFTypeObj(sftype).Theater = 2
        If UList(ulistnr).Uattacker = 0 Then Return True
        If CombatType = 3 Or CombatType = 4 Then Return game.Data.SFTypeObj(sftype).ArtRange >= Math.Max(1, dist)
        If CombatType = 5 Or CombatType = 6 Then Return game.Data.SFTypeObj(sftype).Theater = 2
        Return game.Data.SFTypeObj(sftype).Theater <> 2
    End Function

    Private Sub AddBattleUnit(ByVal unr As Integer, ByVal attacker As Integer, Optional ByVal aa As Integer = 0, Optional ByVal intercept As Boolean = False)
        Dim counter, sfnr, sftype, troop, dist As Integer

        UCounter += 1
        ReDim Preserve UList(UCounter)
        ReDim Preserve UKillPts(UCounter)
        UList(UCounter).Uattacker = attacker
        UList(UCounter).UNr = unr
        UList(UCounter).UAA = aa
        UList(UCounter).UDefIntercept = intercept
        UList(UCounter).UStaffMod = game.HandyFunctionsObj.GetCombatImprovePercent(unr)
        UList(UCounter).UStaffXpMod = StaffXpMod(unr)
        dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, CombatTarget.x, CombatTarget.y, CombatTarget.map)
        If attacker = 1 Then
            UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestAp(unr, False)
            If Not InTargetHex(unr) Then
                If CombatType = 3 Or CombatType = 4 Then
                    ' Artillery fires from where it stands, by the ranged rule of CanDoArtAttack: 10
                    ' AP of the sub-formations whose range reaches the target (none: it can't fire).
                    If CombatType = 3 Then UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestlandartAp(unr, dist)
                    If CombatType = 4 Then UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestseaartAp(unr, dist)
                    If game.HandyFunctionsObj.GetMaxArtRange(unr, CombatType - 3) < dist Then UList(UCounter).UMaxApToSpend = 0
                    UList(UCounter).UApMoveCost = 10
                ElseIf CombatType = 5 Or CombatType = 6 Then
                    ' Aircraft pay their flight to the target out of their air AP.
                    UList(UCounter).UMaxApToSpend = game.HandyFunctionsObj.GetLowestAirAp(unr)
                    UList(UCounter).UApMoveCost = dist * Math.Max(0, game.NewAIObj.GetSlowestAirSpeed(unr))
                Else
                    UList(UCounter).UApMoveCost = game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, CombatTarget.x, CombatTarget.y, CombatTarget.map, True, False, False, False, False, False, False, False, -1, 0, 0).x
                End If
            End If
            ' A unit that cannot pay for the attack does not join the fight.
            If UList(UCounter).UApMoveCost > UList(UCounter).UMaxApToSpend Then
                UList(UCounter).URetreat = 1
                UList(UCounter).URetreatMode = 2
                Exit Sub
            End If
            UList(UCounter).UApSpend = UList(UCounter).UApMoveCost
        End If

        For counter = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(counter)
            sftype = game.Data.SFObj(sfnr).Type
            If TakesPart(sftype, UCounter, dist) Then
                For troop = 1 To game.Data.SFObj(sfnr).Qty
                    ICounter += 1
                    If ICounter > IList.GetUpperBound(0) Then ReDim Preserve IList(ICounter + 99)
                    If ICounter > IScore.GetUpperBound(0) Then ReDim Preserve IScore(IList.GetUpperBound(0))
                    IScore(ICounter) = 0
                    IList(ICounter) = New Individual
                    IList(ICounter).IID = ICounter
                    IList(ICounter).IUnr = unr
                    IList(ICounter).IUlistNr = UCounter
                    IList(ICounter).ISFNr = sfnr
                    IList(ICounter).ISFType = sftype
                    IList(ICounter).IAttacker = attacker
                    IList(ICounter).IMor = game.Data.SFObj(sfnr).Mor
                    IList(ICounter).IXp = game.Data.SFObj(sfnr).Xp
                    If attacker = 0 Then IList(ICounter).IEntrench = game.Data.SFObj(sfnr).CurrentEntrench
                    IList(ICounter).ILastAttacked = -1
                    IList(ICounter).ILastAttackDone = -1
                    UList(UCounter).UParticipated += 1
                Next troop
            End If
        Next counter
    End Sub

    ''' <summary>
    ''' The staff's share in the experience a unit's troops gain: 1 plus RuleVar 75 times the
    ''' staff level (staff points to staff needed, at most 100%) of the unit's HQ, as
    ''' GetCombatImprovePercent weighs the staff for combat. 1 without an HQ.
    ''' </summary>
    Private Function StaffXpMod(ByVal unr As Integer) As Single
        If game.Data.UnitObj(unr).IsHQ = False Then unr = game.Data.UnitObj(unr).HQ
        If unr = -1 Then Return 1
        Return 1 + game.Data.RuleVar(75) * Math.Min(1, game.HandyFunctionsObj.GetStaffPoints(unr) / Math.Max(1, game.HandyFunctionsObj.GetStaffNeeded(unr)))
    End Function

    Private Function IsActive(ByVal nr As Integer) As Boolean
        Return IList(nr).IKilled = 0 And IList(nr).IRetreat = 0 And IList(nr).IRetreated = 0
    End Function

    ''' <summary>
    ''' The shot value of an individual at a target: the type's attack points against the
    ''' target's unit group (AttackPowerDef when defending), lowered by readiness (RuleVar 106 for
    ''' attackers, 107 for defenders), times the terrain modifier of the target hex, the staff
    ''' modifier, the concentric attack bonus for attackers and the xp bonus (less RuleVar 877%).
    ''' </summary>
    Private Function ShotValue(ByVal shooter As Integer, ByVal target As Integer) As Single
        Dim sftype, tgroup, lt, rdn As Integer
        Dim v As Single

        sftype = IList(shooter).ISFType
        tgroup = game.Data.SFTypeObj(IList(target).ISFType).UnitGroup
        lt = game.Data.MapObj(CombatTarget.map).HexObj(CombatTarget.x, CombatTarget.y).LandscapeType
        rdn = game.Data.SFObj(IList(shooter).ISFNr).Rdn
        If IList(shooter).IAttacker = 1 Then
            v = game.Data.SFTypeObj(sftype).AttackPower(tgroup)
            v = v * (1 - game.Data.RuleVar(106) * (1 - rdn / 100))
            v = v * game.Data.SFTypeObj(sftype).CombatModAtt(lt)
            v = v * (1 + ConcentricBonus)
        Else
            v = game.Data.SFTypeObj(sftype).AttackPowerDef(tgroup)
            v = v * (1 - game.Data.RuleVar(107) * (1 - rdn / 100))
            v = v * game.Data.SFTypeObj(sftype).CombatModDef(lt)
        End If
        v = v * UList(IList(shooter).IUlistNr).UStaffMod
        v = v * (1 + (IList(shooter).IXp / 100) * (1 - game.Data.RuleVar(877) / 100))
        If v < 0 Then v = 0
        Return v
    End Function

    ''' <summary>
    ''' How hard a target is to hit by a shooter: the type's hit points against the shooter's unit
    ''' group (HitPointsDef when defending), for defenders raised by entrenchment and lowered by
    ''' readiness (at most RuleVar 116), and the xp bonus (less RuleVar 876%).
    ''' </summary>
    Private Function HitValue(ByVal target As Integer, ByVal shooter As Integer) As Single
        Dim sftype, sgroup, rdn As Integer
        Dim v As Single

        sftype = IList(target).ISFType
        sgroup = game.Data.SFTypeObj(IList(shooter).ISFType).UnitGroup
        rdn = game.Data.SFObj(IList(target).ISFNr).Rdn
        If IList(target).IAttacker = 1 Then
            v = game.Data.SFTypeObj(sftype).HitPoints(sgroup)
        Else
            v = game.Data.SFTypeObj(sftype).HitPointsDef(sgroup)
            v = v * (1 + IList(target).IEntrench / 100)
            v = v * (1 - game.Data.RuleVar(116) * (1 - rdn / 100))
        End If
        v = v * (1 + (IList(target).IXp / 100) * (1 - game.Data.RuleVar(876) / 100))
        Return v
    End Function

    ''' <summary>
    ''' Does this individual shoot in this round? Attackers always; defenders not in an artillery
    ''' attack (unless RuleVar 142 allows fire back), and in an air attack only anti-air types and
    ''' interceptors.
    ''' </summary>
    Private Function Fires(ByVal nr As Integer) As Boolean
        If IList(nr).IAttacker = 1 Then Return True
        If CombatType = 3 Or CombatType = 4 Then Return game.Data.RuleVar(142) = 1
        If CombatType = 5 Or CombatType = 6 Then Return game.Data.SFTypeObj(IList(nr).ISFType).AARange > 0 Or UList(IList(nr).IUlistNr).UDefIntercept
        Return True
    End Function

    Public Sub DoRound()
        Dim counter, counter2, tries, side, target, n, unr As Integer
        Dim extra As Single
        Dim hits() As Integer
        Dim shotby() As Integer
        Dim targets(1)() As Integer
        Dim tcount(1) As Integer
        Dim roll As Single

        If BattleEnded > 0 Then Exit Sub
        CombatRound += 1

        ' Extra AP per round (RuleVar 325 per 100 stack points, at most 10 times the value). An
        ' attacker that cannot pay leaves the fight with 0 AP.
        If game.Data.RuleVar(325) > 0 Then
            For counter = 0 To UCounter
                If UList(counter).Uattacker = 1 And UList(counter).URetreat = 0 Then
                    unr = UList(counter).UNr
                    extra = game.Data.RuleVar(325) * game.HandyFunctionsObj.GetUnitStackPts(unr) / 100
                    If extra > 10 * game.Data.RuleVar(325) Then extra = 10 * game.Data.RuleVar(325)
                    If UList(counter).UMaxApToSpend - UList(counter).UApSpend < CInt(extra) Then
                        UList(counter).URetreat = 1
                        UList(counter).URetreatMode = 2
                        StopUnit(counter)
                    Else
                        UList(counter).UApSpend += CInt(extra)
                    End If
                End If
            Next counter
        End If

        ' Who can still be shot at, per side (not the anti-air units around the hex).
        For side = 0 To 1
            targets(side) = New Integer(ICounter + 1) {}
            tcount(side) = -1
        Next side
        For counter = 0 To ICounter
            If IsActive(counter) Then
                side = IList(counter).IAttacker
                If UList(IList(counter).IUlistNr).UAA = 0 Then
                    tcount(side) += 1
                    targets(side)(tcount(side)) = counter
                End If
                IList(counter).IBattleRounds += 1
                IList(counter).AttackCount = 0
                IList(counter).AttackedCount = 0
                IList(counter).IDammageDone = 0
            End If
        Next counter

        ' Everybody fires at once, at the state the round began with.
        ReDim hits(ICounter + 1)
        ReDim shotby(ICounter + 1)
        For counter = 0 To ICounter
            If IsActive(counter) And Fires(counter) Then
                side = 1 - IList(counter).IAttacker
                If tcount(side) > -1 Then
                    target = targets(side)(Int(Rnd() * (tcount(side) + 1)))
                    IList(counter).AttackedCount += 1
                    IList(target).AttackCount += 1
                    IList(counter).ILastAttackDone = IList(target).IID
                    If Rnd() * ShotValue(counter, target) > Rnd() * HitValue(target, counter) Then
                        hits(target) += 1
                        shotby(target) = counter
                        IList(counter).ISuccesfullAttack += 1
                        IList(counter).IDammageDone += 1
                    End If
                End If
            End If
        Next counter

        ' Each hit kills, makes retreat or pins after the target type's percentages.
        For counter = 0 To ICounter
            If hits(counter) > 0 Then
                IList(counter).ILastAttacked = IList(shotby(counter)).IID
                IList(counter).ILastHit = hits(counter)
                For tries = 1 To hits(counter)
                    If IList(counter).IKilled = 0 And IList(counter).IRetreat = 0 Then
                        roll = Rnd() * 100
                        If roll < game.Data.SFTypeObj(IList(counter).ISFType).KillPercent Then
                            KillIndividual(counter)
                        ElseIf roll < game.Data.SFTypeObj(IList(counter).ISFType).KillPercent + game.Data.SFTypeObj(IList(counter).ISFType).RetreatPercent Then
                            RetreatIndividual(counter)
                        End If
                        ' The shooter scores the kill or the retreat (xp points and, for the
                        ' officer, the power points destroyed).
                        If IList(counter).IKilled > 0 Then
                            IScore(shotby(counter)) += game.Data.RuleVar(119)
                            UKillPts(IList(shotby(counter)).IUlistNr) += game.Data.SFTypeObj(IList(counter).ISFType).PowerPts
                        ElseIf IList(counter).IRetreat > 0 Then
                            IScore(shotby(counter)) += game.Data.RuleVar(120)
                        End If
                    End If
                Next tries
            End If
        Next counter

        ' Units that lost more than their morale can bear may panic (RuleVar 70), and units past
        ' their break percent break; both leave the fight.
        For counter = 0 To UCounter
            If UList(counter).URetreat = 0 And Not UnitLeftFight(counter) Then
                n = LostPercent(counter)
                If n > AverageMorale(counter) And Rnd() < game.Data.RuleVar(70) Then
                    UList(counter).UPanicked = True
                    UList(counter).URetreat = 1
                    UList(counter).URetreatMode = 5
                    StopUnit(counter)
                ElseIf game.HandyFunctionsObj.GetBreakPercent(UList(counter).UNr) > 0 And n >= game.HandyFunctionsObj.GetBreakPercent(UList(counter).UNr) Then
                    UList(counter).UBreaks = True
                    UList(counter).URetreat = 1
                    UList(counter).URetreatMode = 5
                    StopUnit(counter)
                End If
            End If
        Next counter

        ' Those ordered back this round are now gone from the fight.
        For counter = 0 To ICounter
            If IList(counter).IRetreat > 0 And IList(counter).IKilled = 0 Then IList(counter).IRetreated = 1
        Next counter

        ' A unit with nobody left in the fight has retreated (or is dead).
        For counter = 0 To UCounter
            If UList(counter).URetreat = 0 And UList(counter).UParticipated > 0 And UnitLeftFight(counter) Then
                UList(counter).URetreat = 1
                UList(counter).URetreatMode = 1
            End If
        Next counter

        CheckEnd()
        ' The round that ends the battle takes the AP the attackers spent, so the result window's
        ' redraw after it shows the AP left.
        If BattleEnded > 0 Then
            For counter = 0 To UCounter
                If UList(counter).Uattacker = 1 Then
                    For counter2 = 0 To game.Data.UnitObj(UList(counter).UNr).SFCount
                        n = game.Data.UnitObj(UList(counter).UNr).SFList(counter2)
                        game.Data.SFObj(n).Ap = Math.Max(0, game.Data.SFObj(n).Ap - UList(counter).UApSpend)
                    Next counter2
                End If
            Next counter
        End If
    End Sub

    Private Sub KillIndividual(ByVal nr As Integer)
        IList(nr).IKilled = 1
        UList(IList(nr).IUlistNr).UDead += 1
    End Sub

    ''' <summary>
    ''' Orders an individual back. One that stands in the target hex with nowhere to go is lost; a
    ''' low-morale, low-readiness one may surrender instead (RuleVar 37 and 301).
    ''' </summary>
    Private Sub RetreatIndividual(ByVal nr As Integer)
        Dim rdn As Integer
        If Not UList(IList(nr).IUlistNr).UCanRetreat.onmap Then
            IList(nr).INoRetreat = True
            KillIndividual(nr)
            Exit Sub
        End If
        rdn = game.Data.SFObj(IList(nr).ISFNr).Rdn
        If game.Data.RuleVar(301) > 0 And IList(nr).IMor <= game.Data.RuleVar(37) And rdn < game.Data.RuleVar(301) Then
            If Rnd() > rdn / game.Data.RuleVar(301) Then
                IList(nr).ICapitulate = True
                KillIndividual(nr)
                Exit Sub
            End If
        End If
        IList(nr).IRetreat = 1
        IList(nr).IRetreatMode = 1
    End Sub

    Private Sub StopUnit(ByVal ulistnr As Integer)
        Dim counter As Integer
        For counter = 0 To ICounter
            If IList(counter).IUlistNr = ulistnr And IsActive(counter) Then
                If UList(ulistnr).URetreatMode = 2 Then
                    IList(counter).IRetreat = 1
                    IList(counter).IRetreatMode = 2
                Else
                    RetreatIndividual(counter)
                End If
            End If
        Next counter
    End Sub

    Private Function LostPercent(ByVal ulistnr As Integer) As Integer
        Dim counter, lost As Integer
        For counter = 0 To ICounter
            If IList(counter).IUlistNr = ulistnr And Not IsActive(counter) Then lost += 1
        Next counter
        Return Int(lost * 100 / UList(ulistnr).UParticipated)
    End Function

    Private Function AverageMorale(ByVal ulistnr As Integer) As Integer
        Dim counter, tot, n As Integer
        For counter = 0 To ICounter
            If IList(counter).IUlistNr = ulistnr Then
                tot += IList(counter).IMor
                n += 1
            End If
        Next counter
        If n = 0 Then Return 0
        Return Int(tot / n)
    End Function

    ''' <summary>
    ''' Sets BattleEnded once a side has nobody left in the fight, after the one round of an
    ''' artillery or air attack, or when neither side can harm the other any more.
    ''' </summary>
    Private Sub CheckEnd()
        Dim counter, counter2 As Integer
        Dim active(1) As Integer
        Dim canharm As Boolean

        For counter = 0 To ICounter
            If IsActive(counter) And UList(IList(counter).IUlistNr).UAA = 0 Then active(IList(counter).IAttacker) += 1
        Next counter

        If active(0) = 0 And active(1) > 0 Then
            BattleEnded = 1
        ElseIf active(0) = 0 And active(1) = 0 Then
            BattleEnded = 3
        ElseIf active(1) = 0 Then
            BattleEnded = 2
        ElseIf IsArtilleryOrAir() Then
            BattleEnded = 2
        Else
            canharm = False
            For counter = 0 To ICounter
                If IsActive(counter) And Fires(counter) Then
                    For counter2 = 0 To ICounter
                        If IsActive(counter2) And IList(counter2).IAttacker <> IList(counter).IAttacker Then
                            If ShotValue(counter, counter2) > 0 And game.Data.SFTypeObj(IList(counter2).ISFType).KillPercent + game.Data.SFTypeObj(IList(counter2).ISFType).RetreatPercent > 0 Then
                                canharm = True
                                Exit For
                            End If
                        End If
                    Next counter2
                    If canharm Then Exit For
                End If
            Next counter
            If Not canharm Then BattleEnded = 3
        End If
    End Sub

    Public Sub DoBattle()
        Do While BattleEnded = 0
            DoRound()
        Loop
    End Sub

    ''' <summary>
    ''' Writes the battle into the game: the dead come off their sub-formations (and the kill and
    ''' loss statistics), units with nobody left in the fight fall back
    ''' to their retreat hex, units left without troops are removed, and if the attacker won a
    ''' land or sea battle its units move in and take the hex. Then a history step with the losses
    ''' is logged and the outcome is put in EditObj.CombatOneSentence.
    ''' </summary>
    Public Sub EndBattle()
        Dim counter, counter2, unr, sfnr, sftype, nr, lossnr As Integer
        Dim survivors As Integer
        Dim lossreg, killreg As Integer
        Dim attlost, deflost As Integer
        Dim ok, dead As Integer
        Dim takehex As Boolean
        Dim removed() As Integer
        Dim removedcount As Integer = -1
        Dim gone() As Integer
        Dim gonecount As Integer
        Dim emptysf() As Integer
        Dim emptycount As Integer

        ' The loss table for the history step: per side and sub-formation type, survivors and dead.
        game.EditObj.HisLossCounter = -1
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        For counter = 0 To ICounter
            lossnr = -1
            For counter2 = 0 To game.EditObj.HisLossCounter
                If game.EditObj.HisLossAttacker(counter2) = IList(counter).IAttacker And game.EditObj.HisLossSFType(counter2) = IList(counter).ISFType Then lossnr = counter2
            Next counter2
            If lossnr = -1 Then
                game.EditObj.HisLossCounter += 1
                lossnr = game.EditObj.HisLossCounter
                ReDim Preserve game.EditObj.HisLossAttacker(lossnr)
                ReDim Preserve game.EditObj.HisLossDEAD(lossnr)
                ReDim Preserve game.EditObj.HisLossOK(lossnr)
                ReDim Preserve game.EditObj.HisLossSFType(lossnr)
                game.EditObj.HisLossAttacker(lossnr) = IList(counter).IAttacker
                game.EditObj.HisLossSFType(lossnr) = IList(counter).ISFType
            End If
            If IList(counter).IKilled > 0 Then
                game.EditObj.HisLossDEAD(lossnr) += 1
            Else
                game.EditObj.HisLossOK(lossnr) += 1
            End If
        Next counter

        ' The dead come off their sub-formations.
        For counter = 0 To ICounter
            If IList(counter).IKilled > 0 Then
                sfnr = IList(counter).ISFNr
                sftype = IList(counter).ISFType
                game.Data.SFObj(sfnr).Qty -= 1
                If IList(counter).IAttacker = 1 Then
                    attlost += 1
                    lossreg = AttackerRegime
                    killreg = DefenderRegime
                Else
                    deflost += 1
                    lossreg = DefenderRegime
                    killreg = AttackerRegime
                End If
                AddStatistics(sftype, lossreg, killreg)
            End If
        Next counter
        GainExperience()

        ' Readiness for a panicked unit's morale, and the attack is on record.
        For counter = 0 To UCounter
            unr = UList(counter).UNr
            For counter2 = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(counter2)
                If UList(counter).UPanicked Then
                    game.Data.SFObj(sfnr).Mor = Int(game.Data.SFObj(sfnr).Mor * (1 - game.Data.RuleVar(129) / 100))
                End If
            Next counter2
            If UList(counter).Uattacker = 1 Then game.Data.UnitObj(unr).DidAttack = True
        Next counter

        ' The winner of a land or sea battle moves in; artillery and air attacks take no hex.
        takehex = BattleEnded = 1 And Not IsArtilleryOrAir()

        ' Units in the target hex with nobody left in the fight fall back. Units without troops
        ' are noted for removal.
        ReDim removed(UCounter)
        For counter = 0 To UCounter
            unr = UList(counter).UNr
            survivors = 0
            For counter2 = 0 To game.Data.UnitObj(unr).SFCount
                survivors += game.Data.SFObj(game.Data.UnitObj(unr).SFList(counter2)).Qty
            Next counter2
            If survivors = 0 And game.Data.UnitObj(unr).SFCount > -1 Then
                removedcount += 1
                removed(removedcount) = unr
            ElseIf InTargetHex(unr) And ((UList(counter).URetreat > 0 And UnitLeftFight(counter)) Or (UList(counter).Uattacker = 0 And takehex)) Then
                If UList(counter).UCanRetreat.onmap Then
                    MoveUnit(unr, UList(counter).UCanRetreat.x, UList(counter).UCanRetreat.y, UList(counter).UCanRetreat.map, False)
                ElseIf UList(counter).Uattacker = 0 And takehex Then
                    removedcount += 1
                    removed(removedcount) = unr
                End If
            End If
        Next counter

        If takehex Then
            For counter = 0 To UCounter
                If UList(counter).Uattacker = 1 And Not UnitLeftFight(counter) Then
                    unr = UList(counter).UNr
                    If Not InTargetHex(unr) Then MoveUnit(unr, CombatTarget.x, CombatTarget.y, CombatTarget.map, True)
                End If
            Next counter
            CaptureHex()
        End If

        ' The history step (type 4) carries the loss table to the regimes that see the hex.
        If BattleEnded = 1 Then
            game.EditObj.HisRegimeWon = AttackerRegime
        ElseIf BattleEnded = 2 Then
            game.EditObj.HisRegimeWon = DefenderRegime
        Else
            game.EditObj.HisRegimeWon = -1
        End If
        game.EditObj.HisLossAttReg = AttackerRegime
        game.EditObj.HisLossDefReg = DefenderRegime
        game.EditObj.CombatOneSentence = OutcomeText() & " Attacker lost " & Trim(Str(attlost)) & ", defender lost " & Trim(Str(deflost)) & "."
        game.Data.StepNr += 1
        game.HandyFunctionsObj.HistoryAddHex(CombatTarget.x, CombatTarget.y, CombatTarget.map, AttackerRegime, 4, -1, -1, AttackSides, OrderType, game.EditObj.CombatOneSentence, -1)

        ' Sub-formations left without troops and units left without troops go last, highest
        ' number first, so the numbers still to be removed keep pointing at the same ones. The
        ' removed units and their troops leave UList and IList, and the unit and sub-formation
        ' numbers behind them move down there as they do in the game.
        gonecount = -1
        ReDim gone(game.Data.SFCounter)
        emptycount = -1
        ReDim emptysf(game.Data.SFCounter)
        For counter = 0 To UCounter
            unr = UList(counter).UNr
            For counter2 = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(counter2)
                If IsInList(removed, removedcount, unr) Then
                    gonecount += 1
                    gone(gonecount) = sfnr
                ElseIf game.Data.SFObj(sfnr).Qty < 1 Then
                    gonecount += 1
                    gone(gonecount) = sfnr
                    emptycount += 1
                    emptysf(emptycount) = sfnr
                End If
            Next counter2
        Next counter
        SortDown(emptysf, emptycount)
        For counter = 0 To emptycount
            game.Data.RemoveSF(emptysf(counter))
        Next counter
        SortDown(removed, removedcount)
        For counter = 0 To removedcount
            game.Data.RemoveUnit(removed(counter), game)
            DropUnitFromLists(removed(counter))
        Next counter
        For counter = 0 To ICounter
            sfnr = IList(counter).ISFNr
            If IsInList(gone, gonecount, sfnr) Then
                IList(counter).ISFNr = -1
            Else
                nr = 0
                For counter2 = 0 To gonecount
                    If gone(counter2) < sfnr Then nr += 1
                Next counter2
                IList(counter).ISFNr = sfnr - nr
            End If
        Next counter
        CargoLoss()
    End Sub

    ''' <summary>
    ''' A transport that was hit loses the cargo beyond what it can still carry
    ''' (HandyFunctionsclass CheckCargoLoss); passengers and transports left with nothing are
    ''' removed. Troops in IList follow their sub-formations to the numbers they have after it.
    ''' </summary>
    Private Sub CargoLoss()
        Dim counter, k, sfcount As Integer
        Dim ul As New UnitList
        Dim sfs(ICounter + 1) As SFClass

        For counter = 0 To ICounter
            If IList(counter).ISFNr > -1 Then sfs(counter) = game.Data.SFObj(IList(counter).ISFNr)
        Next counter
        sfcount = game.Data.SFCounter
        For counter = 0 To UCounter
            If UList(counter).UDead > 0 Then
                If game.HandyFunctionsObj.CheckCargoLoss(UList(counter).UNr, ul, AttackerRegime, DefenderRegime) = 1 Then ul.add(UList(counter).UNr, -1)
            End If
        Next counter
        If game.Data.SFCounter < sfcount Then
            For counter = 0 To ICounter
                If IList(counter).ISFNr > -1 Then
                    IList(counter).ISFNr = -1
                    For k = 0 To game.Data.SFCounter
                        If game.Data.SFObj(k) Is sfs(counter) Then IList(counter).ISFNr = k
                    Next k
                End If
            Next counter
        End If
        SortDown(ul.unr, ul.counter)
        For counter = 0 To ul.counter
            If counter = 0 OrElse ul.unr(counter) <> ul.unr(counter - 1) Then
                game.Data.RemoveUnit(ul.unr(counter), game)
                DropUnitFromLists(ul.unr(counter))
            End If
        Next counter
    End Sub

    ''' <summary>
    ''' Experience from the battle. A surviving troop gains its xp points (RuleVar 119 a kill, 120
    ''' a retreat it caused) times its unit's staff modifier (RuleVar 75), times its side's power
    ''' modifier (enemy power points to its own side's, held between RuleVar 117 and 118), times
    ''' the growth modifier (1 - xp/100) ^ RuleVar 80; a sub-formation takes the average xp of its
    ''' surviving troops, at most RuleVar 81. An officer (the unit's historical unit) gains 1 xp
    ''' per RuleVar 35 power points his unit destroyed.
    ''' </summary>
    Private Sub GainExperience()
        Dim counter, sfnr, side, his As Integer
        Dim pts(1), powermod(1), gain As Single
        Dim xpsum(game.Data.SFCounter) As Single
        Dim xpn(game.Data.SFCounter) As Integer

        For counter = 0 To ICounter
            pts(IList(counter).IAttacker) += game.Data.SFTypeObj(IList(counter).ISFType).PowerPts
        Next counter
        For side = 0 To 1
            If pts(side) > 0 Then powermod(side) = pts(1 - side) / pts(side)
            powermod(side) = Math.Min(Math.Max(powermod(side), game.Data.RuleVar(117)), game.Data.RuleVar(118))
        Next side
        For counter = 0 To ICounter
            If IList(counter).IKilled = 0 Then
                gain = IScore(counter) * UList(IList(counter).IUlistNr).UStaffXpMod * powermod(IList(counter).IAttacker)
                gain = gain * Math.Max(0, 1 - IList(counter).IXp / 100) ^ game.Data.RuleVar(80)
                sfnr = IList(counter).ISFNr
                xpsum(sfnr) += IList(counter).IXp + gain
                xpn(sfnr) += 1
            End If
        Next counter
        For sfnr = 0 To game.Data.SFCounter
            If xpn(sfnr) > 0 Then game.Data.SFObj(sfnr).Xp = Math.Min(game.Data.RuleVar(81), Int(xpsum(sfnr) / xpn(sfnr)))
        Next sfnr
        If game.Data.RuleVar(35) > 0 Then
            For counter = 0 To UCounter
                his = game.Data.UnitObj(UList(counter).UNr).Historical
                If his > -1 Then game.Data.HistoricalUnitObj(his).Xp += Int(UKillPts(counter) / game.Data.RuleVar(35))
            Next counter
        End If
    End Sub

    Private Function IsInList(ByVal list() As Integer, ByVal listcounter As Integer, ByVal value As Integer) As Boolean
        Dim counter As Integer
        For counter = 0 To listcounter
            If list(counter) = value Then Return True
        Next counter
        Return False
    End Function

    Private Sub SortDown(ByRef list() As Integer, ByVal listcounter As Integer)
        Dim counter, counter2, temp As Integer
        For counter = 0 To listcounter
            For counter2 = counter + 1 To listcounter
                If list(counter2) > list(counter) Then
                    temp = list(counter)
                    list(counter) = list(counter2)
                    list(counter2) = temp
                End If
            Next counter2
        Next counter
    End Sub

    Private Function UnitLeftFight(ByVal ulistnr As Integer) As Boolean
        Dim counter As Integer
        For counter = 0 To ICounter
            If IList(counter).IUlistNr = ulistnr And IsActive(counter) Then Return False
        Next counter
        Return True
    End Function

    Private Function OutcomeText() As String
        If BattleEnded = 1 Then Return "Attacker won."
        If BattleEnded = 2 Then Return "Defender held."
        Return "Standoff."
    End Function

    ''' <summary>
    ''' Kill and loss statistics per sub-formation type, kept the way HandyFunctionsclass
    ''' DoLoseCargo keeps them: a regime numbered below the attacker gets them in the next round's
    ''' column unless RuleVar 841 is set; column 0 keeps the attacker's running total.
    ''' </summary>
    Private Sub AddStatistics(ByVal sftype As Integer, ByVal lossreg As Integer, ByVal killreg As Integer)
        If killreg > -1 Then
            If killreg < AttackerRegime And game.Data.RuleVar(841) = 0 Then
                game.Data.RegimeObj(killreg).SKills(sftype, game.Data.Round + 1) += 1
            Else
                game.Data.RegimeObj(killreg).SKills(sftype, game.Data.Round) += 1
            End If
            If killreg = AttackerRegime Then game.Data.RegimeObj(killreg).SKills(sftype, 0) += 1
        End If
        If lossreg > -1 Then
            If lossreg < AttackerRegime And game.Data.RuleVar(841) = 0 Then
                game.Data.RegimeObj(lossreg).SLoss(sftype, game.Data.Round + 1) += 1
            Else
                game.Data.RegimeObj(lossreg).SLoss(sftype, game.Data.Round) += 1
            End If
            If lossreg = AttackerRegime Then game.Data.RegimeObj(lossreg).SLoss(sftype, 0) += 1
        End If
    End Sub

    ''' <summary>
    ''' Moves a unit the way ProcessingClass ExecuteMovement steps it: off the old hex, onto the
    ''' new one, recon and ZOC updated, and a move step in the history at both ends.
    ''' </summary>
    Private Sub MoveUnit(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal conquest As Boolean)
        Dim oldx, oldy, oldmap, regime As Integer
        Dim s1 As String

        oldx = game.Data.UnitObj(unr).X
        oldy = game.Data.UnitObj(unr).Y
        oldmap = game.Data.UnitObj(unr).Map
        regime = game.Data.UnitObj(unr).Regime
        game.Data.MapObj(oldmap).HexObj(oldx, oldy).RemoveUnitFromList(unr)
        game.Data.StepNr += 1
        If conquest Then
            s1 = game.Data.UnitObj(unr).Name & " Moves in..."
        Else
            s1 = game.Data.UnitObj(unr).Name & " Retreats..."
        End If
        game.HandyFunctionsObj.HistoryAddHex(oldx, oldy, oldmap, regime, 2, 0, unr, Nothing, -1, s1, -1)
        game.Data.MapObj(map).HexObj(x, y).AddUnitToList(unr)
        game.Data.UnitObj(unr).X = x
        game.Data.UnitObj(unr).Y = y
        game.Data.UnitObj(unr).Map = map
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(oldx, oldy, oldmap, x, y, map, regime, unr, True, True, True, 0)
        If conquest Then
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, regime, 2, 1, unr, Nothing, -1, s1, -1)
        Else
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, regime, 2, 0, unr, Nothing, -1, s1, -1)
        End If
    End Sub

    ''' <summary>
    ''' The attacker takes the target hex as ProcessingClass ExecuteMovement takes a hex: back to
    ''' an allied original owner under RuleVar 840, to the overlord regime if there is one, and a
    ''' location there loses its HQ and production. Sea hexes keep their owner.
    ''' </summary>
    Private Sub CaptureHex()
        Dim hexobj As HexClass
        Dim m, loc As Integer

        hexobj = game.Data.MapObj(CombatTarget.map).HexObj(CombatTarget.x, CombatTarget.y)
        If game.Data.LandscapeTypeObj(hexobj.LandscapeType).IsSea Then Exit Sub
        If hexobj.Regime = AttackerRegime Then Exit Sub
        If game.Data.RuleVar(840) = 1 And hexobj.OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(AttackerRegime, hexobj.OrigOwner, False) Then
            If hexobj.Regime > -1 Then hexobj.LastReg(hexobj.Regime) = hexobj.OrigOwner
            hexobj.Regime = hexobj.OrigOwner
        ElseIf game.Data.RegimeObj(AttackerRegime).UberRegime > -1 Then
            hexobj.Regime = game.Data.RegimeObj(AttackerRegime).UberRegime
        Else
            hexobj.Regime = AttackerRegime
        End If
        loc = hexobj.Location
        If loc > -1 Then
            game.Data.LocObj(loc).HQ = -1
            For m = 0 To 3
                game.Data.LocObj(loc).Production(m) = -1
                game.Data.LocObj(loc).ProdPercent(m) = 0
                game.Data.LocObj(loc).ProdPointRemainder(m) = 0
            Next m
            If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).AutoProd > -1 Then
                game.Data.LocObj(loc).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(loc).Type).AutoProd
                game.Data.LocObj(loc).ProdPercent(0) = 100
                game.HandyFunctionsObj.UpgradeProduction(loc)
            End If
            game.ProcessingObj.LocationProductionPrognosis()
        End If
    End Sub

    ''' <summary>
    ''' After DataClass.RemoveUnit(unr): the unit's entry and troops leave UList and IList (and the
    ''' attackers in EditObj.TempUnitList, which the AI reads after the battle), and references to
    ''' units numbered above it move down one, as RemoveUnit moved those units.
    ''' </summary>
    Private Sub DropUnitFromLists(ByVal unr As Integer)
        Dim counter, ulistnr, newi As Integer

        ulistnr = FindUnit(unr)
        If ulistnr > -1 Then
            newi = -1
            For counter = 0 To ICounter
                If IList(counter).IUlistNr <> ulistnr Then
                    newi += 1
                    IList(newi) = IList(counter)
                    If IList(newi).IUlistNr > ulistnr Then IList(newi).IUlistNr -= 1
                End If
            Next counter
            ICounter = newi
            For counter = ulistnr To UCounter - 1
                UList(counter) = UList(counter + 1)
            Next counter
            UCounter -= 1
        End If
        For counter = 0 To UCounter
            If UList(counter).UNr > unr Then UList(counter).UNr -= 1
        Next counter
        For counter = 0 To ICounter
            If IList(counter).IUnr > unr Then IList(counter).IUnr -= 1
        Next counter
        game.EditObj.TempUnitList.remove(unr)
        For counter = 0 To game.EditObj.TempUnitList.counter
            If game.EditObj.TempUnitList.unr(counter) > unr Then game.EditObj.TempUnitList.unr(counter) -= 1
        Next counter
    End Sub
End Class
