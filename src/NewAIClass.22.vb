' Scores candidate hexes for the AI's land, artillery and air attacks, and checks how an
' operational group's units and free action points line up with its HQ's assigned areas. The land
' score divides attacking power by defending power, compresses that ratio, scales it by
' STRATEGY_MOVEDIVIDER, and then applies bonuses for group superiority, stacking, the unit types
' in the hex, the damage percentage and target size; results under a minimum threshold become
' zero. The artillery and air scores spread their capped power over the hex's units as TempArtDam,
' weighted by each unit's share of the hex's power. Each score that gets past its early exits
' marks every unit in game.EditObj.TempUnitList as TempAttacked. All methods read the shared
' OpGroup, Attacker, CorpsTopRatio, AreaMatrixNarrow/AreaMatrixWide and AreaCenter state.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns the land attack score for hex (ix, iy). It gives 0 when there is no attack power or
    ''' the score misses the threshold, and 100 when the hex is empty. Prognosis selects the
    ''' prognosed or the real attack stack and power.
    ''' </summary>
    Public Function GetScoreForAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim RunAttString As Coordinate
        Dim Attpower As Integer
        Dim AttpowerList As Integer
        Dim Attractionvalue As Single
        Dim AttractionAdd As Single
        Dim DefencePower As Integer
        Dim defstrength As Integer
        Dim Defstack As Integer
        Dim ModifyDefPower As Integer
        Dim OpForModifier As Integer
        Dim UnitZero As Integer
        Dim tempmod2 As Integer
        Dim minattactionvalue As Integer
        Dim ophq As Integer
        Dim UID As Integer
        Dim TotalAttractionZero As Integer
        Dim AttractionZeroMod As Integer
        Dim TotalAttraction As Integer
        Dim counted As Integer
        Dim AttMod, AreaString() As String
        Dim MaxAttract As Integer
        Dim AttractionList As Integer
        Dim hcl As Integer
        Dim attmod2 As Integer


        If Prognosis = True Then
            Attpower = GetPrognosedLandAttackPowerPointsOn(ix, iy, True, False, False)
            RunAttString = GetPrognosedLandAttackStackOn(ix, iy, True, False, False)
            ' AttractionZeroMod receives the same power figure as Attpower but gets a different
            ' compression curve further down, and it is only used for the TempOwner test at the
            ' end.
            AttractionZeroMod = GetPrognosedLandAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            Attpower = GetRealLandAttackPowerPointsOn(ix, iy, True)
            RunAttString = GetRealLandAttackStackOn(ix, iy, True)
            AttractionZeroMod = GetRealLandAttackPowerPointsOn(ix, iy, True)
        End If
        DefencePower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)
        ' The two defence figures differ only in the fourth argument, and they are averaged below
        ' when the group outnumbers the enemy.
        ModifyDefPower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, True, False)

        defstrength = GetCurrentDefendingStackOn(ix, iy, Prognosis, False)


        ' This exit comes before any division, so a target with no attackers never reaches the
        ' ratio code.
        If Attpower = 0 Then Return 0

        If Attpower > 0 Then Attpower = Attpower
        ' Attpower is an Integer, so the 1.5 factor is rounded back with banker's rounding, for
        ' example 15 becomes 22.5 and then 22.
        If AreaMatrixNarrow(ix, iy) > 0 Then If AreaIsExtra(AreaMatrixNarrow(ix, iy)) = True Then Attpower = Attpower * 1.5
        If Prognosis = False Then
            If Attacker = True Then
                attmod2 = GetCurrentDefendingPowerPointstempdampercent(ix, iy, True)
                ' The percentage is applied only to real attacks by an attacking side, for example
                ' 150 turns an Attpower of 40 into 60.
                If attmod2 > 100 Then Attpower = Attpower * (attmod2 / 100)
            End If
        End If
        ' The 100 score needs both zero defence power and an empty unit list, since UnitCounter -1
        ' means no entries. A hex with units but zero power carries on, and its infinite ratio is
        ' held at 8 by the clamp below.
        If DefencePower = 0 And game.Data.MapObj(0).HexObj(ix, iy).UnitCounter = -1 Then
            If MakeLog = True Then AddLog("Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(Attpower) & ", Defender =" & Str(DefencePower))
            If MakeLog = True Then AddLog("No Defenders. Attack gives 100 pts.")
            Return 100
        End If

        ' Grows CorpsTopRatio to GroupCounter so that indexing by OpGroup stays in range. New
        ' entries are 0, which leaves every ratio test below inactive.
        ReDim Preserve CorpsTopRatio(GroupCounter)
        If Attacker = True Then
            ' With superiority, defence is eased to the larger of the two-figure average and
            ' DefencePower/sqrt(ratio), for example Def 100, Mod 60, ratio 4 gives max(80, 50) =
            ' 80.
            If CorpsTopRatio(OpGroup) > 1 Then DefencePower = System.Math.Max(CInt((ModifyDefPower + DefencePower) / 2), CInt(DefencePower / Math.Sqrt(CorpsTopRatio(OpGroup))))

        End If
        ' The ratio is kept linear up to 1.5 and square-rooted above that, for example 3.75
        ' becomes 1.5+sqrt(2.25) = 3.0, and it is capped at 8 before scaling to points.
        Attractionvalue = Attpower / DefencePower
        If Attractionvalue > 1.5 Then Attractionvalue = 1.5 + Math.Sqrt(Attractionvalue - 1.5)
        If Attractionvalue > 8 Then Attractionvalue = 8
        TotalAttractionZero = Int(Attractionvalue * STRATEGY_MOVEDIVIDER)

        AttractionAdd = AttractionZeroMod / DefencePower

        ' This curve bends at 2.5 instead, for example 6.5 becomes 1+sqrt(4) = 3.0, with the same
        ' cap of 8.
        If AttractionAdd > 2.5 Then AttractionAdd = 1 + Math.Sqrt(AttractionAdd - 2.5)
        If AttractionAdd > 8 Then AttractionAdd = 8
        AttractionZeroMod = Int(AttractionAdd * STRATEGY_MOVEDIVIDER)
        minattactionvalue = Me.ATTACK_MINIMUM_ACTUAL_ATTACK
        ' The operational group's HQ supplies the AIAttackStyle that is checked against the
        ' minimum.
        ophq = GetGroupHQ(OpGroup)
        If game.Data.UnitObj(ophq).AIAttackStyle = 1 Then minattactionvalue = ATTACK_MINIMUM_ACTUAL_ATTACK
        If game.Data.UnitObj(ophq).AIAttackStyle = 3 Then minattactionvalue = ATTACK_MINIMUM_ACTUAL_ATTACK

        ' This is a one-line If/Else chain, so only the first band that matches applies: over 60
        ' percent temp units gives x1.6, over 40 gives x1.4, and over STRATEGY_MOVEDIVIDER gives
        ' x1.2.
        If Attacker = True Then If Me.GetPercentTempUnits() > 60 Then TotalAttractionZero = TotalAttractionZero * 1.6 Else If GetPercentTempUnits() > 40 Then TotalAttractionZero = TotalAttractionZero * 1.4 Else If GetPercentTempUnits() > STRATEGY_MOVEDIVIDER Then TotalAttractionZero = TotalAttractionZero * 1.2

        ' Superiority lowers the threshold by sqrt(ratio), with the ratio capped at 9, so the
        ' threshold is divided by at most 3, for example 30 with ratio 16 becomes 10.
        If Attacker = True Then If CorpsTopRatio(OpGroup) > 1 Then minattactionvalue = CInt(minattactionvalue / Math.Sqrt(System.Math.Min(9, CorpsTopRatio(OpGroup))))
        If ix = 42 And iy = 29 And TotalAttractionZero > ROLECARGOSHIP Then ix = ix
        If ix = 32 And iy = 70 And TotalAttractionZero > 23 Then ix = ix
        If TotalAttractionZero > 60 Then TotalAttractionZero = TotalAttractionZero
        ' Scores under the threshold fall to the Else branch and are forced to 0.
        If TotalAttractionZero >= minattactionvalue Then

            If Attacker = True Then
                ' The two Ifs run in sequence, so a value that the first multiplier lifts over
                ' ATTACK_MINIMUM_ACTUAL_ATTACK also gets the second one. For example, with a
                ' minimum of 20 and a ratio over 10, a score of 10 becomes 30 and then 150.
                If CorpsTopRatio(OpGroup) > 10 Then
                    If TotalAttractionZero < ATTACK_MINIMUM_ACTUAL_ATTACK Then TotalAttractionZero = TotalAttractionZero * 3
                    If TotalAttractionZero >= ATTACK_MINIMUM_ACTUAL_ATTACK Then TotalAttractionZero = TotalAttractionZero * 5
                ElseIf CorpsTopRatio(OpGroup) > 7 Then
                    If TotalAttractionZero < ATTACK_MINIMUM_ACTUAL_ATTACK Then TotalAttractionZero = TotalAttractionZero * 2
                    If TotalAttractionZero >= ATTACK_MINIMUM_ACTUAL_ATTACK Then TotalAttractionZero = TotalAttractionZero * 4
                ElseIf CorpsTopRatio(OpGroup) > 5 Then
                    If TotalAttractionZero < ATTACK_MINIMUM_ACTUAL_ATTACK Then TotalAttractionZero = TotalAttractionZero * 2
                    If TotalAttractionZero >= ATTACK_MINIMUM_ACTUAL_ATTACK Then TotalAttractionZero = TotalAttractionZero * 2
                ElseIf CorpsTopRatio(OpGroup) > 3 Then
                    If TotalAttractionZero < ATTACK_MINIMUM_ACTUAL_ATTACK Then TotalAttractionZero = TotalAttractionZero * 1.25
                    If TotalAttractionZero >= ATTACK_MINIMUM_ACTUAL_ATTACK Then TotalAttractionZero = TotalAttractionZero * 2
                End If
            End If
            ' When x exceeds y, 20% of the score is kept and 80% is scaled by y/x, for example 100
            ' with x=4 and y=2 gives 20+40 = 60.
            If RunAttString.x > RunAttString.y Then
                If MakeLog = True Then AddLog("Stacking mod " & Str(RunAttString.y / RunAttString.x))
                'Penalty for attacking in a stack
                TotalAttractionZero = CInt(0.2 * TotalAttractionZero) + CInt(0.8 * (TotalAttractionZero * (RunAttString.y / RunAttString.x)))
            End If
            If MakeLog = True Then GetPrognosedLandUnitOn(ix, iy)
            If MakeLog = True Then AddLog("Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(Attpower) & ", Defender =" & Str(DefencePower))

            If MakeLog = True Then AddLog("Attack gives " & Str(TotalAttractionZero) & " pts.")
            If MakeLog = True Then
            End If
            Dim tZ As Integer = 0
            ' The loop walks list indices 0 through UnitCounter, and the multipliers compound per
            ' unit, so two HQs in one hex multiply the score by 4.
            hcl = game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
            UnitZero = tZ
            Do Until UnitZero > hcl
                UID = game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero)
                ' TempCategory 2 or 4 gives x1.25 with rounding, and the plain Integer products on
                ' the next lines also round on assignment.
                If game.Data.UnitObj(UID).TempCategory = 2 Or game.Data.UnitObj(UID).TempCategory = 4 Then TotalAttractionZero = CInt(TotalAttractionZero * 1.25) : If MakeLog = True Then AddLog("Attack pts *1.25 cause artillery here")
                If game.Data.UnitObj(UID).TempCategory = 3 Then TotalAttractionZero = TotalAttractionZero * 2 : If MakeLog = True Then AddLog("Attack pts *2 cause air here")
                If game.Data.UnitObj(UID).IsHQ = True Then TotalAttractionZero = TotalAttractionZero * 2 : If MakeLog = True Then AddLog("Attack pts *2 cause HQ here")
                UnitZero += 1
            Loop


            ' A damage percentage over 100 scales the score proportionally, for example 130 gives
            ' x1.3.
            tempmod2 = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If tempmod2 > 100 Then TotalAttractionZero = CInt(TotalAttractionZero * (tempmod2 / 100)) : If MakeLog = True Then AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(tempmod2) & "%")
            ' tempmod2 is reused here to hold the defenders' raw power for the size test.
            tempmod2 = GetRealDefendingPowerPointsOnOnlyPower(ix, iy)

            Dim MaxPower As Integer = 80
            ' The default cap of 80 is replaced by rule variable 384 only when that variable is
            ' positive.
            If game.Data.RuleVar(384) > 0 Then MaxPower = CInt(game.Data.RuleVar(384))
            ' A large target multiplies by power/MaxPower, for example 160/80 gives x2. The
            ' smaller band is tested first, so a power under MaxPower/8 never reaches the /4
            ' branch.
            If tempmod2 > MaxPower Then
                TotalAttractionZero = CInt(TotalAttractionZero * (tempmod2 / MaxPower))
                If MakeLog = True Then AddLog("Large Target Bonus. " & Str(100 * (tempmod2 / MaxPower) - 100) & "% extra pts!")
            ElseIf tempmod2 < (MaxPower / 8) Then
                ' The cut to 20% is floored just above the threshold, so a reduced target still
                ' passes minattactionvalue.
                TotalAttractionZero = System.Math.Max(minattactionvalue + 3, CInt(TotalAttractionZero * 0.2))
                If MakeLog = True Then AddLog("Super small bigunit/8 unit. -80% of pts. ")
            ElseIf tempmod2 < (MaxPower / 4) Then
                TotalAttractionZero = System.Math.Max(minattactionvalue + 1, CInt(TotalAttractionZero * 0.2))
                If MakeLog = True Then AddLog("small bigunit/4 unit. -50% of pts. ")
            End If


            ' This only logs, and a zero score is still returned as 0.
            If TotalAttractionZero = 0 Then If MakeLog = True Then AddLog("ATTACK CANCELLED. 0 PTS.")
            ' Every unit in the temp list is flagged, whatever its share in the attack.
            For counted = 0 To game.EditObj.TempUnitList.counter
                game.Data.UnitObj(game.EditObj.TempUnitList.unr(counted)).TempAttacked = True
            Next
            ' The hex is stamped with the current turn only on prognosis and when the add-value
            ' reaches 1.5 times the threshold, for example 30 for a threshold of 20.
            If Prognosis = True And AttractionZeroMod >= minattactionvalue * 1.5 Then
                TempOwner(ix, iy) = GetGameDataTurn()
            End If
        Else
            ' The log is skipped for a zero score, but the score is reset to 0 in either case.
            If TotalAttractionZero > 0 Then If MakeLog = True Then AddLog("To little forces for attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(Attpower) & ", Defender =" & Str(DefencePower))

            TotalAttractionZero = 0

        End If
        Return TotalAttractionZero
    End Function
    ''' <summary>
    ''' Returns the share of UL's unit power that sits in the HQ's attack or defend area, for
    ''' example 30 out of 100 gives 0.3. Each area is resolved from the narrow matrix with a
    ''' fallback to the wide one. It returns 0 when the defend area or the target's area is
    ''' unresolved, or when UL has no power. Units whose own area resolves to 0 match an unset
    ''' attack area of 0 and count as in place.
    ''' </summary>
    Function IsDefendingAndAttackingAtRightPlace(ByVal ophq As Integer, ByVal ix As Integer, ByVal iy As Integer, ByVal UL As UnitList) As Single
        Dim ap, dp, AreaString() As String
        Dim AreaOpForNarrow, AreaOpForWide, AreaTargetNarrow, AreaTargetWide, counter2, j As Integer
        Dim unitid, attackpower, defensepower As Integer
        If game.Data.UnitObj(ophq).AIAttack > -1 Then
            ' The attack area is found through the area centre's coordinates. AreaOpForWide below
            ' holds the defend area, found the same way.
            AreaOpForNarrow = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            If AreaOpForNarrow = 0 Then AreaOpForNarrow = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
        End If
        If game.Data.UnitObj(ophq).AIDefend > -1 Then
            AreaOpForWide = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            If AreaOpForWide = 0 Then AreaOpForWide = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
        End If
        AreaTargetNarrow = AreaMatrixNarrow(ix, iy)
        If AreaTargetNarrow = 0 Then AreaTargetNarrow = AreaMatrixWide(ix, iy)
        ' The target's area only gates the count and is not compared with the units' areas.
        If AreaOpForWide > 0 And AreaTargetNarrow > 0 Then
            For counter2 = 0 To UL.counter
                unitid = 0
                unitid = AreaMatrixNarrow(game.Data.UnitObj(UL.unr(counter2)).X, game.Data.UnitObj(UL.unr(counter2)).Y)
                If unitid = 0 Then unitid = AreaMatrixWide(game.Data.UnitObj(UL.unr(counter2)).X, game.Data.UnitObj(UL.unr(counter2)).Y)

                If unitid <> AreaOpForWide And unitid <> AreaOpForNarrow Then
                    defensepower = defensepower + GetUnitPower(UL.unr(counter2), True, -1, -1, -1, -1, False, 10, False, False, False)
                Else
                    defensepower = defensepower + GetUnitPower(UL.unr(counter2), True, -1, -1, -1, -1, False, 10, False, False, False)
                    attackpower = attackpower + GetUnitPower(UL.unr(counter2), True, -1, -1, -1, -1, False, 10, False, False, False)
                End If
            Next
        End If
        If defensepower > 0 Then
            IsDefendingAndAttackingAtRightPlace = attackpower / defensepower
        Else
            IsDefendingAndAttackingAtRightPlace = 0
        End If
    End Function
    ''' <summary>
    ''' Returns 1 when the target hex lies in the HQ's defend area or in its non-zero attack area,
    ''' and 0 otherwise. It also returns 1 when the defend area or the target's area cannot be
    ''' resolved.
    ''' </summary>
    Function IsMovingAtRightPlace(ByVal ophq As Integer, ByVal ix As Integer, ByVal iy As Integer) As Single
        Dim AreaOpForNarrow, AreaOpForWide, AreaTargetNarrow, AreaTargetWide, j As Integer
        Dim unitid, attackpower, defensepower As Integer
        If game.Data.UnitObj(ophq).AIAttack > -1 Then
            AreaOpForNarrow = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            If AreaOpForNarrow = 0 Then AreaOpForNarrow = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
        End If
        If game.Data.UnitObj(ophq).AIDefend > -1 Then
            AreaOpForWide = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            If AreaOpForWide = 0 Then AreaOpForWide = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
        End If
        AreaTargetNarrow = AreaMatrixNarrow(ix, iy)
        If AreaTargetNarrow = 0 Then AreaTargetNarrow = AreaMatrixWide(ix, iy)
        If AreaOpForWide > 0 And AreaTargetNarrow > 0 Then
            ' The extra AreaOpForNarrow > 0 test keeps an unset attack area of 0 from matching.
            If AreaTargetNarrow <> AreaOpForWide And Not (AreaTargetNarrow = AreaOpForNarrow And AreaOpForNarrow > 0) Then
                IsMovingAtRightPlace = 0
            Else
                IsMovingAtRightPlace = 1

            End If
        Else
            IsMovingAtRightPlace = 1
        End If


    End Function

    ''' <summary>
    ''' Returns the artillery score for hex (ix, iy) and adds the planned damage to each defender's
    ''' TempArtDam. It gives 0 without attack power and 100 when defence power is zero, even if
    ''' units are present.
    ''' </summary>
    Public Function GetScoreForArtAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim Attpower As Integer
        Dim AttpowerList As Integer
        Dim Attractionvalue As Single
        Dim AttractionAdd As Single
        Dim DefencePower As Integer
        Dim defstrength As Integer
        Dim Defstack As Integer
        Dim OpForModifier As Integer
        Dim UnitZero As Integer
        Dim tempmod2 As Integer
        Dim minattactionvalue As Integer
        Dim ophq As Integer
        Dim UID As Integer
        Dim TotalAttractionZero As Integer
        Dim AttractionZeroMod As Integer
        Dim TotalAttraction As Integer
        Dim counted As Integer
        Dim AttMod, AreaString() As String
        Dim MaxAttract As Integer
        Dim AttractionList As Integer
        Dim hcl As Integer
        Dim attmod2, attpowerbeforerange As Integer

        If Prognosis = True Then
            Attpower += GetPrognosedLandArtAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            attpowerbeforerange = GetPrognosedLandArtAttackPowerPointsOn(ix, iy, True, False, False)

            Attpower += GetRealLandArtAttackPowerPointsOn(ix, iy, True)
        End If
        DefencePower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)


        If Attpower = 0 And attpowerbeforerange > 0 Then Attpower = Attpower
        If Attpower = 0 Then Return 0
        If DefencePower = 0 Then
            If MakeLog = True Then AddLog("ARTILLERY Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(Attpower) & ", Defender =" & Str(DefencePower))
            If MakeLog = True Then AddLog("No Defenders. Attack gives 100 pts.")
            Return 100
        End If

        ' The power is capped at 30000 before it is distributed as damage.
        TotalAttractionZero = System.Math.Min(Attpower, 30000)

        If TotalAttractionZero > 0 Then
            If MakeLog = True Then AddLog("ARTILLERY Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(Attpower) & ", Defender =" & Str(DefencePower))
            If MakeLog = True Then AddLog("ARTILLERY Attack gives " & Str(TotalAttractionZero) & " pts.")
            ' dp totals the hex's unit power so that the damage can be split in proportion. For
            ' example, 300 points over units of 20 and 60 (dp 80) adds 75 and 225.
            Dim dp As Integer = 0
            hcl = game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
            UnitZero = 0
            Do Until UnitZero > hcl
                dp += GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero), False, -1, -1, -1, -1, False, 10, False, False, False)
                UnitZero += 1
            Loop


            hcl = game.Data.MapObj(0).HexObj(ix, iy).UnitCounter

            UnitZero = 0
            Do Until UnitZero > hcl
                ' Attpower is reused as the current unit's power, since the logging of the total
                ' power is already done.
                Attpower = GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero), False, -1, -1, -1, -1, False, 10, False, False, False)

                game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero)).TempArtDam = game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero)).TempArtDam + CInt(TotalAttractionZero * (Attpower / dp))

                If MakeLog = True Then AddLog(Str(CInt(TotalAttractionZero * (Attpower / dp))) & " dam on " & Str(ix) & "," & Str(iy))

                UnitZero += 1
            Loop
            ' GetTscore works as a percentage, so 50 halves the score, and a value of zero or less
            ' cancels it.
            tempmod2 = GetTscore(ix, iy, -1, False, False)
            If tempmod2 > 0 Then TotalAttractionZero = CInt(TotalAttractionZero * (tempmod2 / 100)) Else TotalAttractionZero = 0


            For counted = 0 To game.EditObj.TempUnitList.counter
                game.Data.UnitObj(game.EditObj.TempUnitList.unr(counted)).TempAttacked = True
            Next

            ' The same damage-percentage bonus as the land score is applied after the damage has
            ' been recorded, so it never changes TempArtDam.
            tempmod2 = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If tempmod2 > 100 Then TotalAttractionZero = CInt(TotalAttractionZero * (tempmod2 / 100)) : If MakeLog = True Then AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(tempmod2) & "%")
        End If


        ' TempArtDam keeps the undivided value, while the returned score is scaled down by
        ' 8*CONST_ARTMULTI.
        Return CInt(TotalAttractionZero / (8 * CONST_ARTMULTI))

    End Function

    ''' <summary>
    ''' Returns the air score for hex (ix, iy) and records air damage in TempArtDam like the
    ''' artillery score. It gives 0 for missing coordinates, for no attack power, when enemy fighter
    ''' cover outweighs friendly fighters, or when defence power is zero.
    ''' </summary>
    Public Function GetScoreForAirAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim Attpower As Integer
        Dim AttpowerList As Integer
        Dim Attractionvalue As Single
        Dim AttractionAdd As Single
        Dim DefencePower As Integer
        Dim defstrength As Integer
        Dim Defstack As Integer
        Dim OpForModifier As Integer
        Dim UnitZero As Integer
        Dim tempmod2 As Integer
        Dim minattactionvalue As Integer
        Dim ophq As Integer
        Dim UID As Integer
        Dim TotalAttractionZero As Integer
        Dim AttractionZeroMod As Integer
        Dim TotalAttraction As Integer
        Dim counted As Integer
        Dim AttMod, AreaString() As String
        Dim MaxAttract As Integer
        Dim AttractionList As Integer
        Dim hcl As Integer
        Dim attmod2, fp As Integer
        If ix = -1 Or iy = -1 Then Return 0
        If Prognosis = True Then
            Attpower += GetPrognosedAirAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            Attpower = Attpower + GetRealAirAttackPowerPointsOn(ix, iy, True, False, False)
        End If
        DefencePower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)

        If Attpower > 0 Then MakeLog = MakeLog
        If Attpower = 0 Then
            Return 0
        End If
        fp = GetPrognosedorRealFighterPowerPointsOn(ix, iy, True, False, False, Prognosis)
        ' An attacker proceeds against up to twice its fighter power in FighterMatrix, while a
        ' defender only proceeds against up to its own fighter power. For example, FighterMatrix
        ' 40 against fp 25 lets the attacker through (20 ≤ 25) but stops the defender.
        If Attacker = True Then
            If FighterMatrix(ix, iy) * 0.5 > fp Then Return 0
        ElseIf FighterMatrix(ix, iy) * 1 > fp Then
            Return 0
        End If

        If DefencePower = 0 Then
            If MakeLog = True Then AddLog("AIR Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(Attpower) & ", Defender =" & Str(DefencePower))
            If MakeLog = True Then AddLog("No Defenders. Attack gives 100 pts.")
            Return 0
        End If

        ' The power is capped at 100000 before it is distributed as damage.
        TotalAttractionZero = System.Math.Min(Attpower, 100000)

        If TotalAttractionZero > 0 Then
            If MakeLog = True Then AddLog("AIR Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(Attpower) & ", Defender =" & Str(DefencePower))

            If MakeLog = True Then AddLog("AIR Attack gives " & Str(TotalAttractionZero) & " pts.")
            Dim dp As Integer = 0

            hcl = game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
            UnitZero = 0
            Do Until UnitZero > hcl
                dp += GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero), False, -1, -1, -1, -1, False, 10, False, False, False)
                UnitZero += 1
            Loop


            hcl = game.Data.MapObj(0).HexObj(ix, iy).UnitCounter

            UnitZero = 0
            Do Until UnitZero > hcl
                Attpower = GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero), False, -1, -1, -1, -1, False, 10, False, False, False)

                game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero)).TempArtDam = game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(UnitZero)).TempArtDam + CInt(TotalAttractionZero * (Attpower / dp))


                If MakeLog = True Then AddLog(Str(CInt(TotalAttractionZero * (Attpower / dp))) & " air dam on " & Str(ix) & "," & Str(iy))

                UnitZero += 1
            Loop
            tempmod2 = GetTscore(ix, iy, -1, False, False)
            ' Unlike the artillery score, GetTscore divides here, so 50 doubles the score and 200
            ' halves it, while zero or less cancels it.
            If tempmod2 > 0 Then TotalAttractionZero = CInt(TotalAttractionZero * (100 / tempmod2)) Else TotalAttractionZero = 0


            For counted = 0 To game.EditObj.TempUnitList.counter
                game.Data.UnitObj(game.EditObj.TempUnitList.unr(counted)).TempAttacked = True
            Next

            ' fp is reused for the damage percentage, after its fighter check is done.
            fp = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If fp > 100 Then TotalAttractionZero = CInt(TotalAttractionZero * (fp / 100)) : If MakeLog = True Then AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(fp) & "%")

        End If
        ' The returned score is scaled down by 8*CONST_AIRMULTI, while TempArtDam keeps the
        ' unscaled amounts.
        Return CInt((TotalAttractionZero / (8 * CONST_AIRMULTI)))
    End Function



    ''' <summary>
    ''' Returns the mean action points left per unit of OpGroup that belongs to the current regime
    ''' and has PreDef -1. A unit with a planned TempX first has its MoveMatrix cost at that slot
    ''' and hex subtracted. With ModifiedForStrength, each unit's AP is weighted by its power over
    ''' the group average, for example powers 10 and 30 (average 20) at 40 AP give 20 and 60, a mean
    ''' of 40.
    ''' </summary>
    Public Function GetFreeAP(ByVal ModifiedForStrength As Boolean) As Integer
        Dim groupsp As Integer
        Dim grouptp As Integer
        Dim UnitArmyN As Integer
        Dim UnitZero As Integer
        Dim avrageAP As Integer
        Dim newap As Integer
        Dim UnitCo As Integer
        Dim unitsum As Integer
        Dim uzp As Integer
        For UnitZero = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(UnitZero).PreDef = -1 Then
                If game.Data.UnitObj(UnitZero).AIGroup = OpGroup And game.Data.UnitObj(UnitZero).Regime = game.Data.Turn And game.Data.UnitObj(UnitZero).PreDef = -1 Then
                    groupsp = groupsp + game.HandyFunctionsObj.GetPower(UnitZero, game.Data.Turn, False, False, True, -1, False, False)
                    grouptp += 1
                End If
            End If
        Next UnitZero
        ' An empty group returns 0 before either division by grouptp.
        If grouptp < 1 Then Return 0
        ' The average power is truncated to an Integer, and the weighted uzp is rounded back to an
        ' Integer on assignment.
        avrageAP = CInt(Int(groupsp / grouptp))
        For UnitZero = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(UnitZero).PreDef = -1 Then
                If game.Data.UnitObj(UnitZero).AIGroup = OpGroup And game.Data.UnitObj(UnitZero).Regime = game.Data.Turn And game.Data.UnitObj(UnitZero).PreDef = -1 Then
                    uzp = game.HandyFunctionsObj.GetLowestAp(UnitZero, False)
                    If game.Data.UnitObj(UnitZero).TempX > -1 Then
                        ' The planned move's cost comes off the unit's lowest AP, so the result
                        ' reflects points left after that move.
                        uzp -= Me.MoveMatrix(game.Data.UnitObj(UnitZero).TempSlot, game.Data.UnitObj(UnitZero).TempX, game.Data.UnitObj(UnitZero).TempY)
                    Else
                        uzp = uzp
                    End If
                    If ModifiedForStrength = True Then uzp = uzp * CSng(game.HandyFunctionsObj.GetPower(UnitZero, game.Data.Turn, False, False, True, -1, False, False) / avrageAP)
                    unitsum += uzp
                End If
            End If
        Next
        Return CInt(Int(unitsum / grouptp))

    End Function


End Class
