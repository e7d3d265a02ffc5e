' Estimates the troop picture that strategy scoring works from by applying projected
' reinforcements, corps movement and likely enemy relocation to per-area and per-corps arrays
' shared across the partial class. GetStrategyScore_Prepare_TroopsPlace must run before
' GetStrategyScore_TroopsPlace, because it scans every map hex and fills TempTroops, which the
' latter reads. GetStrategyScore_TroopsPlace then adds enemy reinforcements to areas, shares own
' reinforcements among the nearest corps and records negative power per area.
' GetStrategyScore_CorpsTarget resolves each corps' current leg from a path list and advances its
' move progress. GetStrategyScore_MoveEnemy shifts enemy strength between enemy areas toward more
' exposed or more valuable ones.
Imports System.Math
Imports System.io

Partial Public Class NewAIClass

    ''' <summary>
    ''' Applies the TempTroops entries built by GetStrategyScore_Prepare_TroopsPlace to the working
    ''' area and corps arrays; makelog only switches the AddLog lines on.
    ''' </summary>
    Sub GetStrategyScore_TroopsPlace(ByVal round As Integer, ByVal makelog As Boolean)
        Dim k As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim area As Integer
        Dim vp As Integer
        Dim troops As Integer

        ' StrAreaNegPow is cleared for every area first, so only kind 3 entries from this call set
        ' it. When attacking, each enemy-held area with enemy supply gains 40 entrenchment per
        ' call, capped at 200, so repeated calls build it up to the cap.
        For k = 1 To AreaCount
            StrAreaNegPow(k) = 0
            If AreaEnemy(k) > 0 And Attacker = True Then
                If EnemySupply(k) > 0 Then
                    StrAreaEntrench(k) += 40
                    If StrAreaEntrench(k) > 200 Then StrAreaEntrench(k) = 200
                End If
            End If
        Next k

        ' Each entry holds the hex in Data1/Data2, its kind (1 enemy power, 2 own positive power,
        ' 3 own negative power) in Data3 and the power in Data4.
        For g = 0 To TempTroops.Counter
            tx = TempTroops.Data1(g)
            ty = TempTroops.Data2(g)
            If tx > -1 And ty > -1 Then
                area = AreaMatrixWide(tx, ty)
                If area > -1 Then
                    If AreaOwner(area) > -1 Then
                        If TempTroops.Data3(g) = 1 And AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) <> GetGameDataTurn() Then
                            vp = TempTroops.Data4(g)
                            If vp > 0 Then
                                If makelog = True Then AddLog(GetAreaName(area, True) & " RECEIVES " & Str(vp) & " REINFORCEMENTS (1PROJECTED)")
                                ' Entrenchment becomes a weighted average in which the new troops
                                ' count with entrenchment 1: 100 troops at 50 plus vp 100 gives
                                ' (5000+100)/200, about 25. Both AreaEnemy and AreaStartEnemy then
                                ' grow by vp.
                                StrAreaEntrench(area) = (AreaEnemy(area) * StrAreaEntrench(area) + vp) / (AreaEnemy(area) + vp)
                                AreaEnemy(area) += vp
                                AreaStartEnemy(area) += vp
                            End If
                        ElseIf TempTroops.Data3(g) = 2 And AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() _
                            And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(tx, ty) > 0 Then
                            'CORPS selector

                            Dim ttarget As Integer = 999
                            ' Kind 2 (own hex whose power is still positive) goes to the closest
                            ' corps. Cost is 0 for a corps already in the area, else AreaSteps
                            ' from its location, plus 9 when GroupType exceeds 5 and plus 3 when
                            ' its current target holds no enemy. The strict < keeps the first
                            ' lowest cost, and targetcorps stays -1 if no cost is below 999.
                            Dim targetcorps As Integer = -1
                            For c = 0 To GroupCounter
                                If CorpsLoc(c) = area Then
                                    troops = 0
                                Else
                                    troops = AreaSteps(CorpsLoc(c), area)
                                End If
                                If GroupType(c) > 5 Then troops += 9 'flyVB
                                If CorpsTarget(c) > -1 Then
                                    If AreaEnemy(CorpsTarget(c)) <= 0 Then troops += 3
                                End If
                                If troops < ttarget Then
                                    ttarget = troops
                                    targetcorps = c
                                End If

                            Next c

                            ' plus counts every corps tied at the lowest cost, regardless of
                            ' CorpsPowerLeft, so the reinforcement is split evenly among all tied
                            ' corps; vp 90 with three tied corps gives CInt(90/3) = 30 each.
                            Dim plus As Integer = 0
                            For c = 0 To GroupCounter
                                If CorpsLoc(c) = area Then
                                    troops = 0
                                Else
                                    troops = AreaSteps(CorpsLoc(c), area)
                                End If
                                If CorpsTarget(c) > -1 Then
                                    If AreaEnemy(CorpsTarget(c)) <= 0 Then troops += 3
                                End If
                                If GroupType(c) > 5 Then troops += 9 'flyVB
                                If troops = ttarget Then
                                    plus += 1
                                End If
                            Next c
                            Dim highscore As Integer = ttarget
                            If targetcorps > -1 Then

                                vp = TempTroops.Data4(g)
                                If vp > 0 Then
                                    ' Only tied corps that still have CorpsPowerLeft receive their
                                    ' share, so a tied corps with none left does not pass its part
                                    ' on to the others.
                                    For c = 0 To GroupCounter
                                        If CorpsPowerLeft(c) > 0 Then
                                            If CorpsLoc(c) = area Then
                                                troops = 0
                                            Else
                                                troops = AreaSteps(CorpsLoc(c), area)
                                            End If
                                            If CorpsTarget(c) > -1 Then
                                                If AreaEnemy(CorpsTarget(c)) <= 0 Then troops += 3
                                            End If
                                            If GroupType(c) > 5 Then troops += 9 'flyVB
                                            If troops = highscore Then
                                                targetcorps = c
                                                If makelog = True Then AddLog(GroupName(targetcorps) & " RECEIVES " & Str(CInt(vp / plus)) & " REINFORCEMENTS (2PROJECTED)")
                                                ' New troops arrive unentrenched and dilute the
                                                ' corps average: strength 60 at entrench 50 plus a
                                                ' share of 30 gives 3000/90, about 33. Entrench is
                                                ' updated before strength because it needs the old
                                                ' strength.
                                                CorpsEntrench(targetcorps) = (CorpsTempStrength(targetcorps) * CorpsEntrench(targetcorps)) / (CorpsTempStrength(targetcorps) + CInt(vp / plus))
                                                CorpsTempStrength(targetcorps) += CInt(vp / plus)
                                                corpsstartStrength(targetcorps) += CInt(vp / plus)
                                                CorpsPowerLeft(targetcorps) -= CInt(vp / plus)
                                            End If
                                        End If
                                    Next c
                                End If
                            End If
                        ElseIf TempTroops.Data3(g) = 3 And AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() _
                            And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(tx, ty) < 0 Then
                            ' Kind 3 (own hex with negative power): vp is the absolute value
                            ' stored by the prepare pass. StrAreaNegPow is overwritten rather than
                            ' summed, so when one area has several such hexes, the last in list
                            ' order wins.
                            vp = TempTroops.Data4(g)
                            'guess
                            If round > 1 Then vp = vp
                            If makelog = True Then AddLog(GetAreaName(area, True) & " GETS" & Str(Abs(vp)) & " NEGATIVE POWER.")
                            StrAreaNegPow(area) = Abs(vp)

                        End If
                    End If
                End If
            End If

        Next g

    End Sub

    ''' <summary>
    ''' Rebuilds TempTroops from scratch by scanning map 0 from 0 to MapWidth and 0 to MapHeight
    ''' inclusive; nr numbers the entries from 1 in order of tx, then ty.
    ''' </summary>
    Sub GetStrategyScore_Prepare_TroopsPlace()
        Dim nr As Integer

        TempTroops = New SimpleList
        For tx As Integer = 0 To game.Data.MapObj(0).MapWidth
            For ty As Integer = 0 To game.Data.MapObj(0).MapHeight

                Dim area As Integer = AreaMatrixWide(tx, ty)

                If area > -1 Then
                    If AreaOwner(area) > -1 Then
                        ' Hexes in another regime's area use that regime's AIPower(0) value and
                        ' are kept only when it is positive (kind 1). A zero or negative value
                        ' there adds nothing, since the own-regime branches cannot be reached once
                        ' this condition holds.
                        If AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) <> GetGameDataTurn() Then
                            Dim vp As Integer = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(tx, ty)
                            If vp > 0 Then
                                nr += 1
                                TempTroops.Add(nr, 1, tx, ty, 1, vp, 0, True)
                            End If
                        ElseIf AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() _
                            And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(tx, ty) > 0 Then
                            ' Own-regime hexes: positive power becomes kind 2 and negative power
                            ' becomes kind 3, stored as its absolute value; zero-power hexes add
                            ' no entry.
                            Dim vp As Integer = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(tx, ty)
                            If vp > 0 Then
                                nr += 1
                                TempTroops.Add(nr, 1, tx, ty, 2, vp, 0, True)
                            End If
                        ElseIf AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() _
                            And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(tx, ty) < 0 Then
                            Dim vp As Integer = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(tx, ty)
                            nr += 1
                            TempTroops.Add(nr, 1, tx, ty, 3, Abs(vp), 0, True)
                        End If
                    End If
                End If
            Next ty
        Next tx
    End Sub

    ''' <summary>
    ''' For each corps whose start area lies in CurrentAreaGroup, sets CorpsTarget from its straty
    ''' entry, found by FindNr with the corps index. In round 1 it then tallies whether that target
    ''' agrees with the HQ unit's AI orders, and finally it adds move progress or entrenchment.
    ''' Corps with no entry keep CorpsTarget 0.
    ''' </summary>
    Sub GetStrategyScore_CorpsTarget(ByRef straty As SimpleList, ByVal round As Integer, ByVal makelog As Boolean)
        Dim c As Integer
        Dim target As Integer
        Dim area As Integer
        Dim g As Integer
        For c = 0 To GroupCounter
            If CurrentAreaGroup = AreaGroup(CorpsStartLoc(c)) Then
                CorpsTarget(c) = 0
                g = straty.FindNr(c, -1, -1, -1, -1, -1)
                If g > -1 Then
                    target = 0
                    area = 0
                    Dim slowarea As Integer = 0
                    'predchozi slowarea
                    If CorpsMove(c) = 1 Then
                        target = straty.Data1(g)
                        area = CorpsStartLoc(c)
                        slowarea = -1
                    End If
                    If CorpsMove(c) = 2 Then
                        target = straty.Data2(g)
                        area = straty.Data1(g)
                        slowarea = CorpsStartLoc(c)
                    End If
                    If CorpsMove(c) = 3 Then
                        target = straty.Data3(g)
                        area = straty.Data2(g)
                        slowarea = straty.Data1(g)
                    End If
                    If CorpsMove(c) = 4 Then
                        target = straty.Data4(g)
                        area = straty.Data3(g)
                        slowarea = straty.Data2(g)
                    End If
                    If CorpsMove(c) = 5 Then
                        target = straty.Data5(g)
                        area = straty.Data4(g)
                        slowarea = straty.Data3(g)
                    End If
                    ' A leg that does not move (target equals area), or that follows a leg which
                    ' did not move (slowarea equals area), gives target -1. A CorpsMove outside
                    ' 1..5 leaves all three at 0, so it also ends as -1.
                    If area = target Then target = -1
                    If slowarea = area Then target = -1
                    CorpsTarget(c) = target

                    ' Round 1 only, for a leg-1 corps whose HQ unit has AIAttack or AIDefend set
                    ' within AreaCount. The target counts as same when it matches AIAttack or
                    ' AIFollowup, when AIAttack is -1, or when the AIAttack area already belongs
                    ' to the current regime; otherwise it counts as different.
                    Dim gro As Integer = TempGroupHQ(c)
                    If gro > -1 And round = 1 Then
                        If game.Data.UnitObj(gro).AIAttack > -1 Or game.Data.UnitObj(gro).AIDefend > -1 Then
                            If CorpsMove(c) = 1 And game.Data.UnitObj(gro).AIAttack <= AreaCount And game.Data.UnitObj(gro).AIDefend <= AreaCount Then
                                Dim links As Integer = 0
                                If game.Data.UnitObj(gro).AIAttack = CorpsTarget(c) Then links = 1
                                If game.Data.UnitObj(gro).AIAttack = -1 Then links = 1
                                If game.Data.UnitObj(gro).AIFollowup = CorpsTarget(c) Then links = 1
                                ' The nested If keeps AreaOwner from being indexed with -1, since
                                ' And evaluates both sides.
                                If game.Data.UnitObj(gro).AIAttack > -1 Then If GetRegime(AreaOwner(game.Data.UnitObj(gro).AIAttack)) = GetGameDataTurn() Then links = 1


                                If links = 1 Then
                                    If makelog = True Then AddLog(GroupName(c) & " IS SAME")
                                    StrConsistSame += 1


                                ElseIf links = 0 Then
                                    If makelog = True Then AddLog(GroupName(c) & " IS DIFFERENT")
                                    StrConsistDifferent += 1

                                End If
                            End If
                        End If
                    End If
                    ' A non-attacking corps without a target (0 or -1) digs in by
                    ' ROLESTRATEGICBOMBER per call, capped at 100.
                    If CorpsTarget(c) <= 0 And Attacker = False Then
                        CorpsEntrench(c) += ROLESTRATEGICBOMBER
                        If CorpsEntrench(c) > 100 Then CorpsEntrench(c) = 100
                    End If

                    ' Moving corps lose all entrenchment and gain move progress depending on the
                    ' target's owner. Into own territory they gain Max(5, speed); if no own
                    ' neighbour of the target borders an enemy, they gain Max(6, speed) more; and
                    ' if RuleVar(811) is positive, they also gain RuleVar(811) times Max(5,
                    ' speed). Speed 8 with a quiet rear gives 8 + 8 = 16.
                    If CorpsMove(c) > 0 And CorpsTarget(c) > 0 Then
                        If GetRegime(AreaOwner(CorpsTarget(c))) = GetGameDataTurn() Then
                            CorpsMoveProgress(c) += Max(5, GetAverageHexSpeedofCorpsUnit(c, True))
                            Dim dalsi As Integer = 0
                            For area = 1 To AreaCount
                                If AreaBorder(area, CorpsTarget(c)) > 0 Then
                                    If GetRegime(AreaOwner(area)) = GetGameDataTurn() Then
                                        If GetAreaEnemyNeighbourCount(area) > 0 Then dalsi += 1
                                    End If
                                End If
                            Next area
                            If dalsi = 0 Then
                                CorpsMoveProgress(c) += Max(6, GetAverageHexSpeedofCorpsUnit(c, True))
                            End If
                            If game.Data.RuleVar(811) > 0! Then CorpsMoveProgress(c) += CInt(game.Data.RuleVar(811) * Max(5, GetAverageHexSpeedofCorpsUnit(c, True)))
                            CorpsEntrench(c) = 0
                        ElseIf GetRegime(AreaOwner(CorpsTarget(c))) = -1 Then
                            ' Unowned target (regime -1): one and a half times Max(5, speed);
                            ' speed 3 gives 5 + CInt(2.5) = 5 + 2, since CInt rounds halves to
                            ' even.
                            CorpsMoveProgress(c) += Max(5, GetAverageHexSpeedofCorpsUnit(c, True))
                            CorpsMoveProgress(c) += CInt(Max(5, GetAverageHexSpeedofCorpsUnit(c, True)) / 2)
                            CorpsEntrench(c) = 0
                        Else
                            ' Enemy-held target: Max(4, speed), using the False variant of the
                            ' average hex speed.
                            CorpsMoveProgress(c) += Max(4, GetAverageHexSpeedofCorpsUnit(c, False))
                            CorpsEntrench(c) = 0
                        End If
                    End If
                    If makelog = True Then AddLog(GroupName(c) & " ENTRENCH = " & Str(CorpsEntrench(c)))


                End If
            End If
        Next c
    End Sub

    ''' <summary>
    ''' Simulates the enemy shifting strength between its own areas in CurrentAreaGroup, in two
    ''' passes that change AreaEnemy and StrAreaEntrench in place.
    ''' </summary>
    Sub GetStrategyScore_MoveEnemy(ByVal round As Integer, ByVal makelog As Boolean)
        Dim area As Integer

        ' Snapshots are taken before any transfer: a third of each area's enemy strength is the
        ' pool it may send in the first pass, and both neighbour scores stay fixed while strengths
        ' change.
        Dim areacandef(AreaCount) As Integer
        Dim areaenneigh(AreaCount) As Integer
        Dim areafrineigh(AreaCount) As Integer

        For area = 1 To AreaCount
            areacandef(area) = AreaEnemy(area) * 0.33
            areaenneigh(area) = GetAreaEnemyNeighbourCountFuzzyVP(area)
            areafrineigh(area) = GetAreaFriendlyNeighbourCount2(area)
        Next area


        ' First pass, when defending or after round 2: a supplied enemy area sends troops to a
        ' same-owner area on the same enemy supply network that faces a higher enemy-neighbour
        ' score. Because And binds tighter than Or, the broad-border limit of 1..98 applies only
        ' when attacking without Meeting.
        If Attacker = False Or round > 2 Then
            For area = 1 To AreaCount
                If AreaGroup(area) <> CurrentAreaGroup Then Continue For
                If GetRegime(AreaOwner(area)) <> GetGameDataTurn() And EnemySupply(area) = 1 And AreaEnemy(area) > 0 Then 'enemy defend
                    Dim hig = areaenneigh(area)
                    If hig > 0 Then
                        For your = 1 To AreaCount
                            If AreaGroup(your) <> CurrentAreaGroup Then Continue For
                            If Attacker = False Or Meeting = True Or AreaBroadBorder(area, your) > 0 And AreaBroadBorder(area, your) < 99 Then

                                If GetRegime(AreaOwner(your)) <> GetGameDataTurn() And AreaOwner(your) = AreaOwner(area) And EnemySupply(your) = 1 And StrLandEnemySupply(your) = StrLandEnemySupply(area) Then 'enemy defend
                                    Dim highery = areaenneigh(your)
                                    ' Equal scores fail this test, so an area never sends to
                                    ' itself.
                                    If highery > areaenneigh(area) Then

                                        ' fakt scales the sender's strength by how much more
                                        ' exposed the receiver is. With scores 2 and 4, a sender
                                        ' of 1000 and a receiver of 500, troops move when 500 +
                                        ' 300 * (1 + RuleVar(828)) < 2000.
                                        Dim fakt As Single = highery / hig
                                        If AreaEnemy(your) + 300 * (1 + game.Data.RuleVar(828)) < CInt(AreaEnemy(area) * fakt) Then
                                            ' Each transfer is a fifth of the remaining pool,
                                            ' divided by RuleVar(828) when positive, so later
                                            ' receivers from one sender get less: a pool of 330
                                            ' sends 66, then 53. Max(1, ...) keeps the entrench
                                            ' average from dividing by zero.
                                            Dim relocation As Integer = areacandef(area) * 0.2
                                            If game.Data.RuleVar(828) > 0! Then relocation /= game.Data.RuleVar(828)
                                            StrAreaEntrench(your) = (AreaEnemy(your) * StrAreaEntrench(your) + relocation) / Max(1, AreaEnemy(your) + relocation)
                                            AreaEnemy(your) += relocation
                                            areacandef(area) -= relocation
                                            AreaEnemy(area) -= relocation


                                            If makelog = True Then AddLog("ENEMY AREA " & GetAreaName(area, True) & " TRANSFER TO " & GetAreaName(your, True) & " " & Str(relocation) & " pts")
                                        End If

                                    End If

                                End If
                            End If

                        Next your

                    End If

                End If
            Next area


        End If

        ' Second pass: an enemy, supplied, non-allied area with troops and a friendly-neighbour
        ' score of 0 spreads strength to reachable areas (1 to 98 steps) on the same enemy supply
        ' network that do have friendly neighbours. When attacking without Meeting, and unless
        ' RuleVar(830) is 1, only receivers with higher AreaFuzzyVP qualify.
        For area = 1 To AreaCount
            If AreaGroup(area) <> CurrentAreaGroup Then Continue For
            If GetRegime(AreaOwner(area)) <> GetGameDataTurn() And EnemySupply(area) = 1 Then 'enemy defend
                If Not game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(area), GetGameDataTurn(), False) Then
                    Dim hig2 = areafrineigh(area)
                    If hig2 = 0 And AreaEnemy(area) > 0 Then
                        If area = ROLERAIDER Then area = area
                        ' datahigh sums the AreaFuzzyVP of qualifying receivers so that each gets
                        ' a share in proportion to its value. The distribution loop also requires
                        ' the receiver to be allied with or the same as the sender, so areas
                        ' counted here that fail that test get nothing.
                        Dim datahigh As Integer = 0
                        For your As Integer = 1 To AreaCount
                            If AreaGroup(your) <> CurrentAreaGroup Or area = your Then Continue For
                            If AreaSteps(area, your) > 0 And AreaSteps(area, your) < 99 And (Attacker = False Or Meeting = True Or game.Data.RuleVar(830) = 1.0! Or AreaFuzzyVP(your) > AreaFuzzyVP(area)) Then
                                If EnemySupply(your) = 1 And StrLandEnemySupply(your) = StrLandEnemySupply(area) Then
                                    If areafrineigh(your) > 0 Then
                                        datahigh += AreaFuzzyVP(your)
                                    End If
                                End If
                            End If
                        Next your
                        If datahigh > 0 Then
                            For your = 1 To AreaCount
                                If AreaGroup(your) <> CurrentAreaGroup Or area = your Then Continue For
                                If AreaSteps(area, your) > 0 And AreaSteps(area, your) < 99 And (Attacker = False Or Meeting = True Or game.Data.RuleVar(830) = 1.0! Or AreaFuzzyVP(your) > AreaFuzzyVP(area)) Then
                                    If EnemySupply(your) = 1 And game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(your), AreaOwner(area), False) And StrLandEnemySupply(your) = StrLandEnemySupply(area) Then
                                        If areafrineigh(your) > 0 Then

                                            ' The fraction depends on side and round: an attacker
                                            ' moves 20% only after round 2, while a defender moves
                                            ' 66% up to round 2 and 100% after; each amount is
                                            ' divided by RuleVar(828) when positive.
                                            ' AreaEnemy(area) is read after earlier transfers, so
                                            ' later receivers share a shrinking remainder.
                                            ' Defending in round 1 with 1000 troops and receivers
                                            ' of VP 30 and 10, the first gets 660 * 0.75 = 495 and
                                            ' the second Int(505 * 0.66) * 0.25, about 83.
                                            Dim per As Integer
                                            If Attacker = True Then
                                                If round > 2 Then
                                                    per = Int(AreaEnemy(area) * 0.2) * (AreaFuzzyVP(your) / datahigh)
                                                    If game.Data.RuleVar(828) > 0! Then per /= game.Data.RuleVar(828)
                                                    ' When attacking, a share larger than what the
                                                    ' sender still holds is not moved.
                                                    If per > 0 And per <= AreaEnemy(area) Then
                                                        StrAreaEntrench(your) = (AreaEnemy(your) * StrAreaEntrench(your) + per) / (AreaEnemy(your) + per)
                                                        AreaEnemy(your) += per
                                                        AreaEnemy(area) -= per

                                                    End If
                                                End If
                                            Else
                                                If round <= 2 Then
                                                    per = Int(AreaEnemy(area) * 0.66) * (AreaFuzzyVP(your) / datahigh)
                                                    If game.Data.RuleVar(828) > 0! Then per /= game.Data.RuleVar(828)
                                                    If per > 0 Then
                                                        StrAreaEntrench(your) = (AreaEnemy(your) * StrAreaEntrench(your) + per) / (AreaEnemy(your) + per)
                                                        AreaEnemy(your) += per
                                                        AreaEnemy(area) -= per

                                                    End If
                                                Else
                                                    per = Int(AreaEnemy(area) * 1) * (AreaFuzzyVP(your) / datahigh)
                                                    If game.Data.RuleVar(828) > 0! Then per /= game.Data.RuleVar(828)
                                                    If per > 0 Then
                                                        StrAreaEntrench(your) = (AreaEnemy(your) * StrAreaEntrench(your) + per) / (AreaEnemy(your) + per)
                                                        AreaEnemy(your) += per
                                                        AreaEnemy(area) -= per

                                                    End If

                                                End If
                                            End If

                                            If makelog = True Then
                                                AddLog("RELOCATED " & Str(per) & " FROM " & GetAreaName(area, True) & " TO " & GetAreaName(your, True))
                                            End If
                                        End If
                                    End If
                                    ' After each reachable candidate, the sender's strength is
                                    ' floored at 0.
                                    If 0 > AreaEnemy(area) Then AreaEnemy(area) = 0
                                End If
                            Next your
                        End If
                    End If
                End If
            End If

        Next area


    End Sub

End Class
