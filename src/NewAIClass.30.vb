' Turns the chosen strategy records into orders for each AI group of the regime whose turn it is,
' then adjusts those orders across groups. Each order is an area for defend, attack, follow-up and
' fallback, plus an attack style. For each group with an HQ, the record found in BestStrategy
' under the group's index gives a chain of up to five areas. The first enemy-held area in that
' chain becomes the attack target and the entry before it the defend area, while friendly areas
' for defend and fallback are found by walking the supply came-from matrices backwards. Later
' passes normalise styles, drop duplicate orders, copy the HQ's orders into CorpsSource and
' CorpsTarget, hand units for which HasUnitAirSF is true to another group, apply inertia when
' RuleVar(832) is positive, and temporarily merge weaker groups into stronger ones with identical
' orders. The steps must keep this order, since each one reads the AI fields that the earlier ones
' wrote.
Option Strict Off
Option Explicit On

Partial Public Class NewAIClass

    ''' <summary>
    ''' When tlog is True, a trace of each decision is written through AddLog; tlog gates only
    ''' AddLog, so the orders produced are the same either way.
    ''' </summary>
    Public Sub ImplementBestStrategy(ByVal tlog As Boolean)
        Dim g, h, b, z As Integer
        Dim BestNr, HQu, HQfrom, Area, Fr, [To] As Integer
        Dim FirstFr, FirstTo, ToLast, ToExtra, Todo As Integer
        Dim CorpsMustX, CorpsMustY As Integer
        Dim TempC As Coordinate
        Dim CorpsPure() As Boolean
        Dim CorpsCanRetake() As Boolean
        Dim UnitTurnTransferred() As Boolean

        ' CorpsSource is re-created with one slot per group on every call, so a group skipped
        ' below for lacking an HQ ends with the array's default value rather than an area from an
        ' earlier call.
        ReDim CorpsSource(GroupCounter)

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("IMPLEMENT BEST STRATEGY")
        If tlog = True Then AddLog("")

        For g = 0 To GroupCounter
            ' TempGroupHQ keeps each group's HQ unit. Groups whose HQ is -1 get nothing from the
            ' per-group block, but their units still take part in the later passes over all units.
            TempGroupHQ(g) = GetGroupHQ(g)
            If TempGroupHQ(g) > -1 Then

                If tlog = True Then AddLog("")
                If tlog = True Then AddLog(GroupName(g) & ":")

                'defend
                BestNr = BestStrategy.FindNr(g, -1, -1, -1, -1, -1)
                If BestNr > -1 Then
                    ' All six orders of every unit of this group are cleared before being rebuilt,
                    ' so nothing from an earlier plan survives. Throughout, a group's units are
                    ' those with PreDef -1, a non-negative X, AIGroup g and a regime matching
                    ' GetGameDataTurn.
                    For b = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(b).PreDef = -1 Then
                            If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(b).AIDefend = -1
                                game.Data.UnitObj(b).AIAttack = -1
                                game.Data.UnitObj(b).AIFollowup = -1
                                game.Data.UnitObj(b).AIFallback = -1
                                game.Data.UnitObj(b).AIRightFlank = -1
                                game.Data.UnitObj(b).AILeftFlank = -1
                            End If
                        End If
                    Next b

                    HQu = GetGroupHQ(g)
                    If HQu > -1 Then

                        Area = -1

                        'Scan locations going backwards from current HQ Location and return FIRST friendly location.
                        'Then set this location as Defend (Area variable is re-used as defend variable
                        TempC.onmap = True
                        TempC.x = game.Data.UnitObj(HQu).X
                        TempC.y = game.Data.UnitObj(HQu).Y

                        ' The group's start area is tried first as defend area. CorpsStartLoc
                        ' keeps it for the first attack step and for pairing groups in the
                        ' temporary transfers at the end.
                        Fr = GetStartArea(g)
                        CorpsStartLoc(g) = Fr

                        If Fr > 0 Then
                            ' An area counts as friendly when the owner of its center hex
                            ' (AreaCenter) is the current regime or allied with it; the same test
                            ' is used for every friendly or enemy check in this method.
                            If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(Fr).x, AreaCenter(Fr).y).Regime), GetGameDataTurn, False) = True Then
                                Area = Fr
                                If tlog = True Then AddLog("CorpsStartLoc is friendly = " & GetAreaName(Area, True))
                            End If
                        End If


                        ' The start area was missing or not friendly, so the search restarts from
                        ' the HQ's hex.
                        If Area = -1 Then
                            TempC.onmap = True
                            HQu = GetGroupHQ(g)
                            TempC.x = game.Data.UnitObj(HQu).X
                            TempC.y = game.Data.UnitObj(HQu).Y

                            ' The loop walks back hex by hex along SupplyMatrixPrognosisCameFrom
                            ' until a hex lies in a friendly area or the chain leaves the map
                            ' (onmap False). Hexes whose AreaMatrixWide value is 0 or less are
                            ' passed over without stopping the walk.
                            Do While TempC.onmap = True And Area = -1
                                Fr = AreaMatrixWide(TempC.x, TempC.y)
                                If Fr > 0 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(Fr).x, AreaCenter(Fr).y).Regime), GetGameDataTurn, False) = True Then
                                        Area = Fr
                                        If tlog = True Then AddLog("First Friendly Area we can trace SupplyMatrixPrognosisCameFrom came from: " & GetAreaName(Area, True))
                                    End If
                                End If

                                TempC = SupplyMatrixPrognosisCameFrom(TempC.x, TempC.y)
                            Loop
                        End If

                        'if no friendlly hex found, then just use current area as area target
                        If Area = -1 Then
                            ' TempC is set back to the HQ hex, since the backward walk stops off
                            ' the map.
                            TempC.onmap = True
                            TempC.x = game.Data.UnitObj(HQu).X
                            TempC.y = game.Data.UnitObj(HQu).Y
                            ' As a last resort the HQ's own area is used even if it is not
                            ' friendly; when its area number is 0 or less, no defend area is
                            ' found.
                            Fr = AreaMatrixWide(TempC.x, TempC.y)
                            If Fr > 0 Then
                                Area = Fr
                                If tlog = True Then AddLog("Just set to current AreaMatrixWide = " & GetAreaName(Area, True))
                            End If
                        End If

                        ' Area is still -1 only when the start area, the backward walk and the
                        ' HQ's own area all failed. The group then keeps AIDefend -1 from the
                        ' clearing above, unless an attack step sets it.
                        If Area > -1 Then
                            CorpsMustX = TempC.x
                            CorpsMustY = TempC.y

                            ' Every unit of the group gets the same defend area here. The attack
                            ' steps below may replace it with the plan entry just before the first
                            ' enemy target.
                            For b = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(b).PreDef = -1 And game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                    game.Data.UnitObj(b).AIDefend = Area
                                End If
                            Next b

                            Fr = Area
                            Area = -1

                        Else
                            If tlog = True Then AddLog("Defend has not been set.")
                        End If
                    End If

                    'attack
                    FirstFr = 0
                    ToLast = 0
                    ' FirstTo briefly holds the HQ unit only to read its AIAttackStyle. That is
                    ' the value the HQ holds on entry, because the reset to 2 and the style lookup
                    ' come after the plan has been applied.
                    FirstTo = GetGroupHQ(g)

                    Dim AttackSteps As Integer
                    ' Five plan steps are examined by default.
                    AttackSteps = 5

                    ' Style 1 limits the walk to three steps. Example: with style 1 and Data1 to
                    ' Data3 all friendly, steps 4 and 5 are never looked at, and the group drops
                    ' to the move-target search after the loop.
                    If game.Data.UnitObj(FirstTo).AIAttackStyle = 1 Then AttackSteps = 3

                    ' Each step z pairs plan entry z (Fr, the candidate target) with entry z+1
                    ' ([To], the possible follow-up) and entry z-1 (FirstFr, where the group
                    ' stands before attacking). Step 1 uses CorpsStartLoc as that previous entry.
                    ' Step 6 is only reachable once AttackSteps has been raised; it leaves Fr,
                    ' [To] and FirstFr at -1 and so matches no branch.
                    For z = 1 To 6
                        If z > AttackSteps Then Exit For
                        If tlog = True Then AddLog("For-Next Step " & CStr(z) & "/" & CStr(AttackSteps))
                        Fr = -1
                        [To] = -1
                        FirstFr = -1

                        If z = 1 Then
                            Fr = BestStrategy.Data1(BestNr)
                            [To] = BestStrategy.Data2(BestNr)
                            FirstFr = CorpsStartLoc(g)
                        End If
                        ' If the area of the group's first battle appears as entry z for steps 1
                        ' to 4, the limit rises to 6, which lifts the three-step cap of style 1.
                        ' Example: style 1 with CorpsFirstAreaBattle equal to Data2 sets
                        ' AttackSteps to 6 at z=2, so steps 4 and 5 are still examined if no
                        ' earlier step exits.
                        If z = 1 And CorpsFirstAreaBattle(g) = BestStrategy.Data1(BestNr) Then AttackSteps = 6

                        If z = 2 Then
                            Fr = BestStrategy.Data2(BestNr)
                            [To] = BestStrategy.Data3(BestNr)
                            FirstFr = BestStrategy.Data1(BestNr)
                        End If
                        If z = 2 And CorpsFirstAreaBattle(g) = BestStrategy.Data2(BestNr) Then AttackSteps = 6

                        If z = 3 Then
                            Fr = BestStrategy.Data3(BestNr)
                            [To] = BestStrategy.Data4(BestNr)
                            FirstFr = BestStrategy.Data2(BestNr)
                        End If
                        If z = 3 And CorpsFirstAreaBattle(g) = BestStrategy.Data3(BestNr) Then AttackSteps = 6

                        If z = 4 Then
                            Fr = BestStrategy.Data4(BestNr)
                            [To] = BestStrategy.Data5(BestNr)
                            FirstFr = BestStrategy.Data3(BestNr)
                        End If
                        If z = 4 And CorpsFirstAreaBattle(g) = BestStrategy.Data4(BestNr) Then AttackSteps = 6

                        If z = 5 Then
                            Fr = BestStrategy.Data5(BestNr)
                            ' Step 5 has no later entry, so it can never produce a follow-up.
                            [To] = -1
                            FirstFr = BestStrategy.Data4(BestNr)
                        End If

                        ' When the first target is the start area itself, the group stays where it
                        ' is: attack and follow-up are cleared, and the defend area chosen above
                        ' is kept.
                        If z = 1 And Fr = CorpsStartLoc(g) Then
                            For b = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(b).PreDef = -1 Then
                                    If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(b).AIAttack = -1
                                        game.Data.UnitObj(b).AIFollowup = -1
                                    End If
                                End If
                            Next b
                            ToLast = 1
                            If tlog = True Then AddLog("FIRST Target Area == CorpsStartLoc => Pure defensive. No Attack or Followup.")
                            If tlog = True Then AddLog("Exit For")
                            Exit For
                        End If

                        ' A friendly target that repeats as the next step ends the advance, and
                        ' the group defends that area. AndAlso keeps AreaCenter from being read
                        ' when Fr is -1.
                        If Fr > -1 AndAlso Fr = [To] AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(Fr).x, AreaCenter(Fr).y).Regime), GetGameDataTurn, False) = True Then

                            For b = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(b).PreDef = -1 Then
                                    If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(b).AIDefend = Fr
                                        game.Data.UnitObj(b).AIAttack = -1
                                        game.Data.UnitObj(b).AIFollowup = -1
                                    End If
                                End If
                            Next b
                            If tlog = True Then AddLog("Current step Target == Next step Target & FRIENDLY AREA => defensive on this target.")
                            If tlog = True Then AddLog("Exit For")
                            ToLast = 1
                            Exit For
                        End If


                        ' The first enemy-held target in the chain becomes the attack area. A
                        ' friendly Fr that differs from [To] falls through to the next step, so
                        ' the group moves on over its own areas. Example: Data1 friendly, Data2
                        ' enemy, Data3 enemy gives attack Data2, defend Data1 and follow-up Data3
                        ' at z=2.
                        If Fr > 0 Then
                            If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(Fr).x, AreaCenter(Fr).y).Regime), GetGameDataTurn, False) = False Then

                                For b = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(b).PreDef = -1 Then
                                        If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(b).AIFollowup = -1
                                            If tlog = True Then AddLog("A target area thats enemy")
                                            ' The next entry becomes the follow-up only when it is
                                            ' also enemy-held; otherwise the follow-up stays -1
                                            ' from the line above.
                                            If [To] > -1 Then
                                                If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter([To]).x, AreaCenter([To]).y).Regime), GetGameDataTurn, False) = False Then
                                                    game.Data.UnitObj(b).AIFollowup = [To]
                                                    If tlog = True Then AddLog("Set follow up to next target = " & GetAreaName([To], True))
                                                End If
                                            End If
                                            game.Data.UnitObj(b).AIAttack = Fr
                                            ' At step 1, FirstFr is CorpsStartLoc, so a first-step
                                            ' attack is made while defending the start area.
                                            game.Data.UnitObj(b).AIDefend = FirstFr
                                            If tlog = True Then AddLog("Set attack to current target = " & GetAreaName(Fr, True))
                                            If tlog = True Then AddLog("Set defend to corps location = " & GetAreaName(FirstFr, True))
                                        End If
                                    End If
                                Next b

                                ' ToLast marks that some step already set the orders, so the
                                ' move-target search below is skipped.
                                ToLast = 1
                                If tlog = True Then AddLog("Exit För")
                                Exit For
                            End If
                        End If
                    Next z

                    ' Reaching here means no step exited: every examined entry was friendly or
                    ' empty, or the step limit stopped the walk. The group then defends the
                    ' deepest non-negative plan entry. If an entry equals CorpsFirstAreaBattle,
                    ' the earliest such entry wins instead, because each later check overwrites
                    ' Fr.
                    If ToLast = 0 Then
                        If tlog = True Then AddLog("Not found yet... but must be only friendly targets in list")

                        Fr = BestStrategy.Data5(BestNr)
                        If tlog = True Then AddLog("Move Target step 5: " & GetAreaName(Fr, True))

                        ' Example: Data1 to Data5 = 7, 12, 15, -1, -1 with the first battle in 12.
                        ' Fr goes -1, -1, 15, then becomes 12 at the Data2 check; the Data1 check
                        ' does not match, so the group defends 12. A first-battle match only
                        ' counts once Fr already holds a deeper entry, since each check requires
                        ' Fr > -1.
                        If Fr > -1 And CorpsFirstAreaBattle(g) = BestStrategy.Data4(BestNr) Then
                            Fr = BestStrategy.Data4(BestNr)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(Fr, True))
                        End If

                        If Fr = -1 Then
                            Fr = BestStrategy.Data4(BestNr)
                            If tlog = True Then AddLog("Move Target step 4: " & GetAreaName(Fr, True))
                        End If

                        If Fr > -1 And CorpsFirstAreaBattle(g) = BestStrategy.Data3(BestNr) Then
                            Fr = BestStrategy.Data3(BestNr)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(Fr, True))
                        End If

                        If Fr = -1 Then
                            Fr = BestStrategy.Data3(BestNr)
                            If tlog = True Then AddLog("Move Target step 3: " & GetAreaName(Fr, True))
                        End If

                        If Fr > -1 And CorpsFirstAreaBattle(g) = BestStrategy.Data2(BestNr) Then
                            Fr = BestStrategy.Data2(BestNr)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(Fr, True))
                        End If

                        If Fr = -1 Then
                            Fr = BestStrategy.Data2(BestNr)
                            If tlog = True Then AddLog("Move Target step 2: " & GetAreaName(Fr, True))
                        End If

                        If Fr > -1 And CorpsFirstAreaBattle(g) = BestStrategy.Data1(BestNr) Then
                            Fr = BestStrategy.Data1(BestNr)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(Fr, True))
                        End If

                        If Fr = -1 Then
                            Fr = BestStrategy.Data1(BestNr)
                            If tlog = True Then AddLog("Move Target step 1: " & GetAreaName(Fr, True))
                        End If

                        ' Only area numbers above 0 are applied. Defend replaces the earlier
                        ' defend area, and attack and fallback are cleared. Follow-up is still -1
                        ' from the clearing at the start, because every branch that sets it exits
                        ' the loop.
                        If Fr > 0 Then
                            For b = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(b).PreDef = -1 Then
                                    If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(b).AIFallback = -1
                                        game.Data.UnitObj(b).AIDefend = Fr
                                        game.Data.UnitObj(b).AIAttack = -1
                                        If tlog = True Then AddLog("attack=-1 and defend has been set to: " & GetAreaName(Fr, True))
                                        ToLast = 1
                                    End If
                                End If
                            Next b
                        End If
                    End If
                    ' Any unit of the group still told to attack a friendly area is switched to
                    ' defending that area instead, and its follow-up is dropped, so no attack
                    ' order points at ground the regime already holds.
                    For b = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(b).PreDef = -1 Then
                            If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                If game.Data.UnitObj(b).AIAttack > -1 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(b).AIAttack).x, AreaCenter(game.Data.UnitObj(b).AIAttack).y).Regime), GetGameDataTurn, False) = True Then
                                        If tlog = True Then AddLog("Error found. Attacking friendly. Attack set to -1, Defend to " & GetAreaName(game.Data.UnitObj(b).AIAttack, True))
                                        game.Data.UnitObj(b).AIDefend = game.Data.UnitObj(b).AIAttack
                                        game.Data.UnitObj(b).AIAttack = -1
                                        game.Data.UnitObj(b).AIFollowup = -1
                                    End If
                                End If
                            End If
                        End If
                    Next b

                    If tlog = True Then AddLog("finding fallback...")
                    HQu = GetGroupHQ(g)
                    If HQu > -1 Then
                        ' The fallback is searched from the center of the HQ's defend area, so the
                        ' HQ's orders stand for the whole group here. With no defend area, no
                        ' fallback is set.
                        If game.Data.UnitObj(HQu).AIDefend > -1 Then
                            TempC.onmap = True
                            TempC.x = AreaCenter(game.Data.UnitObj(HQu).AIDefend).x
                            TempC.y = AreaCenter(game.Data.UnitObj(HQu).AIDefend).y
                            Area = -1
                            Fr = game.Data.UnitObj(HQu).AIDefend
                            ' The first walk follows SupplyMatrixRealCameFrom and stops at the
                            ' first friendly area that is not the defend area itself (Fr <> [To]).
                            ' Areas numbered 0 or less are passed over.
                            Do While TempC.onmap = True And Area = -1
                                [To] = AreaMatrixWide(TempC.x, TempC.y)
                                If [To] > 0 And Fr <> [To] Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter([To]).x, AreaCenter([To]).y).Regime), GetGameDataTurn, False) = True Then
                                        Area = [To]
                                        If tlog = True Then AddLog("tracing back over friendly hexes through supplymatrixrealcamefrom we found fallback region = " & GetAreaName(Area, True))
                                    End If
                                End If

                                TempC = SupplyMatrixRealCameFrom(TempC.x, TempC.y)
                            Loop

                            ' If the first walk left the map without a match, it is repeated along
                            ' SupplyMatrixPrognosisCameFrom from the same start hex.
                            If Area = -1 Then
                                TempC.onmap = True
                                TempC.x = AreaCenter(game.Data.UnitObj(HQu).AIDefend).x
                                TempC.y = AreaCenter(game.Data.UnitObj(HQu).AIDefend).y
                                Area = -1
                                Do While TempC.onmap = True And Area = -1
                                    [To] = AreaMatrixWide(TempC.x, TempC.y)
                                    If [To] > 0 And Fr <> [To] Then
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter([To]).x, AreaCenter([To]).y).Regime), GetGameDataTurn, False) = True Then
                                            Area = [To]
                                            If tlog = True Then AddLog("tracing back over ENEMY hexes through supplymatrixprognosiscamefrom we found fallback region = " & GetAreaName(Area, True))
                                        End If
                                    End If

                                    TempC = SupplyMatrixPrognosisCameFrom(TempC.x, TempC.y)
                                Loop
                            End If

                            ' If neither walk finds an area, AIFallback stays -1 from the earlier
                            ' clearing.
                            If Area > -1 Then
                                For b = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(b).PreDef = -1 Then
                                        If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(b).AIFallback = Area
                                        End If
                                    End If
                                Next b
                            End If
                        End If
                    End If
                End If

                ' Every unit of the group gets style 2 by default, whether or not a plan record
                ' was found.
                For b = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(b).PreDef = -1 Then
                        If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                            game.Data.UnitObj(b).AIAttackStyle = 2
                        End If
                    End If
                Next b

                ' A record under g+99000, separate from the plan record under g, overrides the
                ' style with its Data1.
                BestNr = BestStrategy.FindNr(g + 99000, -1, -1, -1, -1, -1)
                If BestNr > -1 Then
                    For b = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(b).PreDef = -1 Then
                            If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(b).AIAttackStyle = BestStrategy.Data1(BestNr)
                                If tlog = True Then AddLog("Attack Style = " & CStr(game.Data.UnitObj(b).AIAttackStyle))
                            End If
                        End If
                    Next b
                End If
            End If
        Next g

        ' This pass covers every unit of the current regime with PreDef -1, in any group. A unit
        ' told to attack an enemy area cannot keep style 1 and is set to 3, and a unit with no
        ' attack area is forced to style 1.
        For b = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(b).PreDef = -1 And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                If game.Data.UnitObj(b).AIAttack > -1 Then
                    FirstFr = game.Data.UnitObj(b).AIAttack
                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(FirstFr).x, AreaCenter(FirstFr).y).Regime), GetGameDataTurn, False) = False Then
                        If game.Data.UnitObj(b).AIAttackStyle = 1 Then
                            If tlog = True Then AddLog("Switched attack style from defensive to offensive because the group is ordered to attack enemy hex instead of hold own.")
                            game.Data.UnitObj(b).AIAttackStyle = 3
                        End If
                    End If
                Else
                    If tlog = True Then AddLog("No Attack target specified so style is overriden with defensive.")
                    game.Data.UnitObj(b).AIAttackStyle = 1
                End If
            End If

            ' Style 1 means holding ground. A remaining attack area becomes the defend area when
            ' none is set, and then attack and follow-up are cleared. This and the checks below
            ' sit outside the regime test above, so they apply to every unit in the list.
            If game.Data.UnitObj(b).AIAttackStyle = 1 Then
                If tlog = True Then AddLog("If defensive style then remove attack target.")
                If game.Data.UnitObj(b).AIAttack > -1 And game.Data.UnitObj(b).AIDefend = -1 Then game.Data.UnitObj(b).AIDefend = game.Data.UnitObj(b).AIAttack
                game.Data.UnitObj(b).AIAttack = -1
                game.Data.UnitObj(b).AIFollowup = -1
            End If

            ' Duplicate orders are removed so each area keeps one role: follow-up is dropped when
            ' it equals defend, fallback or attack, and fallback is dropped when it equals defend.
            ' When both sides are -1, the assignment changes nothing.
            If game.Data.UnitObj(b).AIFollowup = game.Data.UnitObj(b).AIDefend Then
                game.Data.UnitObj(b).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as defend area")
            End If
            If game.Data.UnitObj(b).AIFollowup = game.Data.UnitObj(b).AIFallback Then
                game.Data.UnitObj(b).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as fallback area")
            End If
            If game.Data.UnitObj(b).AIFollowup = game.Data.UnitObj(b).AIAttack Then
                game.Data.UnitObj(b).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as attack area")
            End If
            If game.Data.UnitObj(b).AIFallback = game.Data.UnitObj(b).AIDefend Then
                If tlog = True Then AddLog("removed fallback because it was same as defend area")
                game.Data.UnitObj(b).AIFallback = -1
            End If
        Next b


        For g = 0 To GroupCounter
            HQu = GetGroupHQ(g)
            If HQu > -1 Then
                If tlog = True Then

                    AddLog(GroupName(g) & " ... FALLBACK = " & GetAreaName(game.Data.UnitObj(HQu).AIFallback, True) & ", DEF = " & GetAreaName(game.Data.UnitObj(HQu).AIDefend, True) & ", ATTACK = " & GetAreaName(game.Data.UnitObj(HQu).AIAttack, True) & ", FOLLOWUP= " & GetAreaName(game.Data.UnitObj(HQu).AIFollowup, True) & ", STANCE = " & Str(game.Data.UnitObj(HQu).AIAttackStyle))
                End If

                ' CorpsSource and CorpsTarget take the group HQ's defend and attack areas. A group
                ' with no defend area uses its start area from GetStartArea instead, and groups
                ' without an HQ keep the value from the ReDim above.
                CorpsSource(g) = game.Data.UnitObj(HQu).AIDefend
                CorpsTarget(g) = game.Data.UnitObj(HQu).AIAttack
                If CorpsSource(g) = -1 Then CorpsSource(g) = GetStartArea(g)
            End If
        Next g

        ReDim CorpsPure(GroupCounter)
        ReDim CorpsCanRetake(GroupCounter)

        For g = 0 To GroupCounter
            CorpsPure(g) = True
            CorpsCanRetake(g) = True

            If GroupType(g) <= 5 And CorpsStartLoc(g) > 0 Then
                For b = 0 To GroupCounter
                    If GroupType(b) <= 5 And CorpsStartLoc(b) = CorpsStartLoc(g) Then
                        If CorpsStrength(b) > CorpsStrength(g) Then
                            CorpsPure(g) = False
                        End If
                    End If

                    If GroupType(b) <= 5 And CorpsTarget(g) = CorpsTarget(b) Then
                        If CorpsStrength(b) > CorpsStrength(g) Then
                            CorpsCanRetake(g) = False
                        End If
                    End If
                Next b
            End If
        Next g

        Dim HQtransport As New SimpleList

        ' There is one flag per unit, so a unit handed to another group in this loop is not moved
        ' again when the loop reaches that group.
        ReDim UnitTurnTransferred(game.Data.UnitCounter)

        For g = 0 To GroupCounter
            ' A record under g+199000 names, in its Data1, a group that should receive this
            ' group's units. From here, HQu holds that group index, not a unit.
            BestNr = BestStrategy.FindNr(g + 199000, -1, -1, -1, -1, -1)
            If BestNr > -1 Then
                If BestStrategy.Data1(BestNr) > -1 Then
                    HQu = BestStrategy.Data1(BestNr)

                    WriteLog()

                    'check if target empty
                    If HQu > -1 Then

                        ' The receiving group's HQ unit is found. If that unit is not itself an
                        ' HQ, its own HQ field is used instead, and nothing moves when the result
                        ' is -1.
                        HQfrom = GetGroupHQ(HQu)
                        If HQfrom > -1 Then
                            If game.Data.UnitObj(HQfrom).IsHQ = False Then
                                HQfrom = game.Data.UnitObj(HQfrom).HQ
                            End If
                            If HQfrom > -1 Then
                                For b = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(b).PreDef = -1 Then
                                        If UnitTurnTransferred(b) = False And game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() And game.Data.UnitObj(b).X > -1 Then

                                            ' Only units for which HasUnitAirSF is true move. Each
                                            ' is attached to that HQ through SetUnitHq, given the
                                            ' receiving group's AIGroup, and flagged.
                                            If game.HandyFunctionsObj.HasUnitAirSF(b, False, False, False) = True Then
                                                GetHighestFuzzyVPGroup(g)

                                                game.ProcessingObj.SetUnitHq(b, HQfrom, False)

                                                If tlog = True Then AddLog("Air from " & GroupName(g) & " too " & GroupName(HQu))
                                                game.Data.UnitObj(b).AIGroup = HQu

                                                UnitTurnTransferred(b) = True
                                            End If
                                        End If
                                    End If
                                Next b
                            End If
                        End If
                    End If
                End If
            End If
        Next g

        ' Inertia runs only when RuleVar(832) is positive and from round 2 onward. It compares the
        ' new orders with those stored in GroupAttack, GroupDefend, GroupFollowUp and
        ' GroupFallBack on an earlier call.
        If game.Data.RuleVar(832) > 0 And game.Data.Round > 1 Then
            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("INERTIA:")
            If tlog = True Then AddLog("")
            For g = 0 To GroupCounter
                HQu = GetGroupHQ(g)
                If HQu > -1 Then
                    ' The HQ's newly computed orders are saved first, because the restore below
                    ' may overwrite the HQ's own fields, and the stored arrays must get this
                    ' turn's plan.
                    Todo = game.Data.UnitObj(HQu).AIAttack
                    FirstTo = game.Data.UnitObj(HQu).AIDefend
                    ToLast = game.Data.UnitObj(HQu).AIFollowup
                    ToExtra = game.Data.UnitObj(HQu).AIFallback

                    ' Last turn's attack is restored only when all of these hold: it was a real
                    ' area different from the new one, the group is offensive (style 3 or
                    ' Attacker), the new attack is not last turn's follow-up, the old area is not
                    ' marked by AreaIsExtra, and its center hex is still hostile. Example: old
                    ' attack 14 still enemy, new attack 9, old follow-up 20 keeps the group on 14
                    ' with its old orders.
                    If GroupAttack(g) > 0 And GroupAttack(g) <> game.Data.UnitObj(HQu).AIAttack Then
                        If game.Data.UnitObj(HQu).AIAttackStyle = 3 Or Attacker = True Then
                            If GroupAttack(g) <= AreaCount Then
                                If game.Data.UnitObj(HQu).AIAttack <> GroupFollowUp(g) Then
                                    If AreaIsExtra(GroupAttack(g)) = False Then
                                        If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(AreaCenter(GroupAttack(g)).x, AreaCenter(GroupAttack(g)).y).Regime, game.Data.Turn) = True Then
                                            For b = 0 To game.Data.UnitCounter
                                                If game.Data.UnitObj(b).PreDef = -1 Then
                                                    If game.Data.UnitObj(b).AIGroup = g And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() And game.Data.UnitObj(b).X > -1 Then
                                                        ' All four stored areas must be within AreaCount
                                                        ' before any is copied, so a unit gets either all
                                                        ' four old orders or none.
                                                        If GroupAttack(g) <= AreaCount And GroupDefend(g) <= AreaCount And GroupFollowUp(g) <= AreaCount And GroupFallBack(g) <= AreaCount Then

                                                            If tlog = True Then AddLog("Inertia called on " & GroupName(g) & ". new defend=" & GetAreaName(GroupDefend(g), True) & ", new attack=" & GetAreaName(GroupAttack(g), True))
                                                            game.Data.UnitObj(b).AIAttack = GroupAttack(g)
                                                            game.Data.UnitObj(b).AIDefend = GroupDefend(g)
                                                            game.Data.UnitObj(b).AIFollowup = GroupFollowUp(g)
                                                            game.Data.UnitObj(b).AIFallback = GroupFallBack(g)
                                                        End If
                                                    End If
                                                End If
                                            Next b
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    HQu = GetGroupHQ(g)

                    ' The arrays always receive this turn's computed orders, not the restored
                    ' ones, so the next comparison is made against what the strategy chose this
                    ' time.
                    GroupAttack(g) = Todo
                    GroupDefend(g) = FirstTo
                    GroupFollowUp(g) = ToLast
                    GroupFallBack(g) = ToExtra
                End If
            Next g
        Else
            ' This branch is reached when RuleVar(832) is 0 or less, or in round 1. Only a value
            ' of exactly 1 records the round-1 orders; with any other positive value in round 1,
            ' nothing is stored and the log reports inertia as inactive.
            If game.Data.RuleVar(832) = 1 Then
                'In round 1 just turn into AIdefend (since you can override manually)
                If tlog = True Then AddLog("")
                If tlog = True Then AddLog("INERTIA: active. but this is round 1")
                If tlog = True Then AddLog("")
                For g = 0 To GroupCounter
                    HQu = GetGroupHQ(g)
                    If HQu > -1 Then
                        GroupAttack(g) = game.Data.UnitObj(HQu).AIAttack
                        GroupDefend(g) = game.Data.UnitObj(HQu).AIDefend
                        GroupFollowUp(g) = game.Data.UnitObj(HQu).AIFollowup
                        GroupFallBack(g) = game.Data.UnitObj(HQu).AIFallback
                    End If
                Next g
            Else
                If tlog = True Then AddLog("")
                If tlog = True Then AddLog("INERTIA: not active. you can set with rulevar if you want.")
                If tlog = True Then AddLog("")
            End If
        End If

        'third see if there are inf in CorpsTempGroup that we'd like to temporary shift
        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("TEMPORARY TRANSFERS:")
        If tlog = True Then AddLog("")
        For b = 0 To game.Data.UnitCounter
            ' TempGroup is cleared for every unit on each call, so from here on it only holds
            ' origins recorded by the loop below.
            game.Data.UnitObj(b).TempGroup = -1
        Next b

        ' Every ordered pair of groups that both have HQs is checked. When g's HQ is an HQ unit,
        ' both groups share a start area, and their HQs have the same attack, defend and
        ' follow-up, the group with strictly greater CorpsLandStrength absorbs the other's units.
        ' The strict comparison means a group is never paired with itself and equally strong
        ' groups exchange nothing.
        For g = 0 To GroupCounter
            For h = 0 To GroupCounter
                HQu = GetGroupHQ(g)
                HQfrom = GetGroupHQ(h)
                If HQu > -1 And HQfrom > -1 Then
                    If game.Data.UnitObj(HQu).IsHQ = True And CorpsStartLoc(g) = CorpsStartLoc(h) Then
                        If game.Data.UnitObj(HQu).AIAttack = game.Data.UnitObj(HQfrom).AIAttack Then
                            If game.Data.UnitObj(HQu).AIDefend = game.Data.UnitObj(HQfrom).AIDefend Then
                                If game.Data.UnitObj(HQu).AIFollowup = game.Data.UnitObj(HQfrom).AIFollowup Then
                                    If CorpsLandStrength(g) > CorpsLandStrength(h) Then
                                        For b = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(b).AIGroup = h And GetRegime(game.Data.UnitObj(b).Regime) = GetGameDataTurn() Then
                                                If game.Data.UnitObj(b).X > -1 And game.Data.UnitObj(b).PreDef = -1 Then
                                                    ' Ordinary units move while g has fewer than
                                                    ' STRATEGY_MINIMUMEPATURN units, and units whose
                                                    ' TempCategory is 2 or 3 while g has fewer than 60.
                                                    ' GetGroupUnits is called again for each candidate
                                                    ' unit.
                                                    If GetGroupUnits(g) < STRATEGY_MINIMUMEPATURN And game.Data.UnitObj(b).TempCategory <> 2 And game.Data.UnitObj(b).TempCategory <> 3 Then
                                                        ' Group h's own HQ unit is never moved, so h keeps
                                                        ' it.
                                                        If b <> HQfrom Then
                                                            game.Data.UnitObj(b).AIGroup = g
                                                            ' TempGroup keeps the first group a unit left, so a
                                                            ' unit passed on again later in this loop still
                                                            ' records its original group.
                                                            If game.Data.UnitObj(b).TempGroup = -1 Then
                                                                game.Data.UnitObj(b).TempGroup = h
                                                            End If
                                                            If tlog = True Then AddLog("TEMPORARILY TRANSFER " & game.Data.UnitObj(b).Name & ", ORIGNAL FROM= " & GroupName(game.Data.UnitObj(b).TempGroup) & ", NOW FROM " & GroupName(h) & " TO " & GroupName(g))
                                                        End If
                                                    ElseIf GetGroupUnits(g) < 60 And (game.Data.UnitObj(b).TempCategory = 2 Or game.Data.UnitObj(b).TempCategory = 3) Then
                                                        If b <> HQfrom Then
                                                            game.Data.UnitObj(b).AIGroup = g
                                                            If game.Data.UnitObj(b).TempGroup = -1 Then
                                                                game.Data.UnitObj(b).TempGroup = h
                                                            End If
                                                            If tlog = True Then AddLog("TEMPORARILY TRANSFER " & game.Data.UnitObj(b).Name & ", ORIGNAL FROM= " & GroupName(game.Data.UnitObj(b).TempGroup) & ", NOW FROM " & GroupName(h) & " TO " & GroupName(g))
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next b
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next h
        Next g

    End Sub


End Class
