' Estimates how much land, artillery and air attack power, and how much stacking, an AI operation
' group (OpGroup) can bring against one hex (x,y). Prognosed routines place units at their planned
' TempX/TempY, while real routines use their actual X/Y. Most routines scan candidate units from
' the six neighbours of the target, the hexes two steps out for artillery, or the MoveMatrixUnit
' list. They keep units tied to the target marker, in OpGroup, of the right TempCategory, with
' high enough average Rdn and enough AP to reach or strike the hex. Summed GetUnitPower values are
' optionally reduced for low AP, then cut by a stacking penalty once stack points pass a limit.
' Several routines write the target hex and the chosen unit list into game.EditObj, some just
' before argument-less stack-limit helpers, so EditObj is overwritten as a side effect.
Partial Public Class NewAIClass

#Region "Prognos"

    ''' <summary>
    ''' Builds and logs the land units expected to join an attack on (x,y) from their planned
    ''' positions. A unit counts when its TempX/TempY is one of the six neighbours and it passes the
    ''' marker, slot, category, group, HQ and Rdn filters shared with the other land routines. The
    ''' AP left after its planned move must also strictly exceed the previewed cost of stepping into
    ''' the target. It returns nothing; its output is the "PARTICIPANTS:" log line.
    ''' </summary>
    Public Sub GetPrognosedLandUnitOn(ByVal x As Integer, ByVal y As Integer)

        Dim up As Integer
        Dim PreMechPower As Integer
        Dim u As Integer
        Dim apup As Integer
        Dim aptemp As Integer
        Dim temps As String
        Dim level As Integer
        Dim RDNNeed As Single
        Dim ChosenUnitList As New UnitList
        Dim a As Integer
        Dim Scan As Integer
        Dim tempco As Coordinate
        Dim unitpower As Integer


        ' Each qualifying unit appends "Name (ap), " built with Str, which puts a leading space
        ' before non-negative numbers, so an entry reads "Name ( 12ap), " and the text ends with a
        ' trailing comma.
        temps = "PARTICIPANTS: "
        ' Scan runs over the six hex directions 1 to 6; Scan - 1 is the value GetUnitPower
        ' receives in its fifth argument below.
        For Scan = 1 To 6
            tempco = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Scan)
            If tempco.onmap = True Then
                For a = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(a).PreDef = -1 Then
                        ' Planned TempX/TempY is compared, not X/Y, so units are matched by where
                        ' the prognosis puts them rather than where they stand.
                        If game.Data.UnitObj(a).TempX = tempco.x And game.Data.UnitObj(a).TempY = tempco.y Then
                            ' TempSlot > -1 is needed because TempSlot indexes MoveMatrix below.
                            ' TempCategory 1 is the land case; 2 and 3 are the categories the
                            ' artillery and air routines below select.
                            If IsUnitPartOfMarker(a, x, y) And game.Data.UnitObj(a).TempSlot > -1 And game.Data.UnitObj(a).TempCategory = 1 Then
                                If game.Data.UnitObj(a).AIGroup = OpGroup And game.Data.UnitObj(a).IsHQ = False Then

                                    RDNNeed = game.Data.RegimeObj(GetGameDataTurn()).AIConservative

                                    ' When RuleVar(813) is 0 or 2, the regime's AIConservative
                                    ' value is ignored and RDNNeed is forced to 1, which gives the
                                    ' highest threshold.
                                    If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then RDNNeed = 1

                                    ' Required average Rdn is 70 * (1 + min(1, RDNNeed)) / 2. An
                                    ' RDNNeed of 1 or more gives 70, 0.5 gives 52.5 and 0 gives
                                    ' 35. Units with SupplyIn = 0 pass regardless of Rdn.
                                    If game.HandyFunctionsObj.GetAverageRdn(a) >= 70 * ((1 + Math.Min(1, RDNNeed)) / 2) Or _
                                    game.Data.UnitObj(a).SupplyIn = 0 Then

                                        ' Budget is the unit's lowest AP minus the MoveMatrix cost
                                        ' recorded for reaching its planned hex from its slot,
                                        ' i.e. what would remain after the prognosed move.
                                        apup = game.HandyFunctionsObj.GetLowestAP(a, False) - MoveMatrix(game.Data.UnitObj(a).TempSlot, tempco.x, tempco.y)

                                        ' Cost of the final step from the neighbour into the
                                        ' target, previewed with MoveApCostPreview3. This routine
                                        ' demands strictly more AP than that cost, while the stack
                                        ' routine below accepts equality.
                                        aptemp = game.HandyFunctionsObj.MoveApCostPreview3(a, tempco.x, tempco.y, 0, _
                                        x, y, 0, True, False, False, False, False, False, False, False, -1, 0, Nothing, 9999)

                                        If apup > aptemp Then

                                            unitpower = GetUnitPower(a, True, x, y, Scan - 1, -1, False, 10, False, False, False)

                                            PreMechPower = PreMechPower + game.HandyFunctionsObj.GetUnitStackPts(a)

                                            temps = temps & game.Data.UnitObj(a).Name & " (" & Str(apup) & "ap), "

                                            up = up + unitpower

                                            ChosenUnitList.add(a, -1)

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next a
            End If
        Next Scan


        AddLog(temps)


    End Sub

    ''' <summary>
    ''' Prognosed attack stack for hex (x,y), built with the same neighbour scan and filters as
    ''' above. It returns a Coordinate whose x is the stack points of the qualifying units plus the
    ''' BattleStack already recorded on the hex for the current turn. Its y is the limit from
    ''' maxAttackStackPrognosis. FullAp replaces the remaining-AP budget with SupplyConsume.
    ''' </summary>
    Public Function GetPrognosedLandAttackStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Coordinate

        Dim up As Integer
        Dim PreMechPower As Integer
        Dim u As Integer
        Dim apup As Integer
        Dim aptemp As Integer
        Dim temps As String
        Dim level As Integer
        Dim RDNNeed As Single
        Dim ChosenUnitList As New UnitList
        Dim a As Integer
        Dim Scan As Integer
        Dim tempco As Coordinate
        Dim unitpower As Integer
        Dim ExtraStrVar As Integer
        Dim lowestap As Integer
        Dim back As Coordinate


        For Scan = 1 To 6

            tempco = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Scan)


            If tempco.onmap = True Then


                For a = 0 To game.Data.UnitCounter

                    If game.Data.UnitObj(a).PreDef = -1 Then

                        If game.Data.UnitObj(a).TempX = tempco.x And game.Data.UnitObj(a).TempY = tempco.y Then

                            If IsUnitPartOfMarker(a, x, y) And game.Data.UnitObj(a).TempSlot > -1 And game.Data.UnitObj(a).TempCategory = 1 Then

                                If game.Data.UnitObj(a).AIGroup = OpGroup And game.Data.UnitObj(a).IsHQ = False Then

                                    RDNNeed = game.Data.RegimeObj(GetGameDataTurn()).AIConservative

                                    If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then RDNNeed = 1

                                    If game.HandyFunctionsObj.GetAverageRdn(a) >= 70 * ((1 + Math.Min(1, RDNNeed)) / 2) Or _
                                    game.Data.UnitObj(a).SupplyIn = 0 Then

                                        If Not FullAp Then


                                            apup = game.HandyFunctionsObj.GetLowestAP(a, False) - MoveMatrix(game.Data.UnitObj(a).TempSlot, tempco.x, tempco.y)


                                        Else
                                            ' With FullAp, SupplyConsume serves as the AP budget
                                            ' and no planned-move cost is deducted.
                                            apup = game.Data.UnitObj(a).SupplyConsume
                                        End If



                                        ' MoveApCostPreview returns a Coordinate whose x is read
                                        ' as the AP cost of entering the target from the
                                        ' neighbour. A budget equal to the cost qualifies, e.g. 30
                                        ' against 30.
                                        back = game.HandyFunctionsObj.MoveApCostPreview(a, tempco.x, tempco.y, 0, _
                                                x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0)

                                        aptemp = back.x

                                        If apup >= aptemp Then

                                            unitpower = GetUnitPower(a, True, x, y, Scan - 1, -1, False, 10, False, False, False)

                                            PreMechPower = PreMechPower + game.HandyFunctionsObj.GetUnitStackPts(a)

                                            If AdjustedForAp = True Then

                                                lowestap = game.HandyFunctionsObj.GetLowestAP(a, False)

                                                ' The AP adjustment keeps the share of lowest AP
                                                ' above 25. Lowest AP of 25 or less gives 0, 50
                                                ' keeps half and 100 keeps three quarters.
                                                If lowestap <= 25 Then
                                                    unitpower = 0
                                                Else
                                                    unitpower = CInt(unitpower * ((lowestap - 25) / lowestap))

                                                End If


                                            End If

                                            If ForContainment = True Then

                                                ' In containment mode, a unit with positive
                                                ' SupplyConsume that receives less than a quarter of
                                                ' SupplyInReq has its power multiplied by
                                                ' ROLEARMOUR. For example, a SupplyInReq of 40 puts
                                                ' the cut-off at 10.
                                                If game.Data.UnitObj(a).SupplyConsume > 0 Then

                                                    If game.Data.UnitObj(a).SupplyIn < game.Data.UnitObj(a).SupplyInReq * 0.25 Then unitpower *= ROLEARMOUR

                                                End If

                                            End If

                                            up = up + unitpower

                                            ChosenUnitList.add(a, -1)

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next a
            End If
        Next Scan


        ' Target hex and chosen units are stored in EditObj before maxAttackStackPrognosis, which
        ' is called without arguments. Unlike GetRealLandAttackPowerPointsOn, TargetX/TargetY are
        ' left set on return.
        game.EditObj.TargetX = x
        game.EditObj.TargetY = y

        game.EditObj.TempUnitList = ChosenUnitList


        lowestap = game.HandyFunctionsObj.maxAttackStackPrognosis()

        ' The hex's BattleStack entry for the current turn is added to the stack points gathered
        ' from the units.
        PreMechPower = PreMechPower + game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)

        ' Only x and y are assigned; tempco keeps the onmap value from the last HexNeighbour call
        ' of the scan.
        tempco.x = PreMechPower
        tempco.y = lowestap

        Return tempco

    End Function

    ''' <summary>
    ''' Prognosed air strike power on (x,y). Candidates come from MoveMatrixUnit(1 to
    ''' MoveMatrixCounter) rather than from a position scan, and must be category 3, tied to the
    ''' marker, in OpGroup and above the air Rdn threshold. Power is summed and split by role into
    ''' fighter and bomber shares. It is then reduced for over-stacking and, where FighterMatrix
    ''' marks the hex, capped by the fighter-to-bomber ratio.
    ''' </summary>
    Public Function GetPrognosedAirAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, _
                                Optional ByVal AdjustedForAp As Boolean = False, _
                                 Optional ByVal FullAp As Boolean = False, _
                                  Optional ByVal ForContainment As Boolean = False) As Integer

        Dim temppow As Integer
        Dim FighterPow As Integer
        Dim Tp As Integer

        Dim PreMechPower As Integer
        Dim u As Integer
        Dim apup As Integer
        Dim aptemp As Integer
        Dim temps As String
        Dim level As Integer
        Dim RDNNeed As Single
        Dim ChosenUnitList As New UnitList
        Dim a As Integer
        Dim Scan As Integer
        Dim tempco As Coordinate
        Dim unitpower As Integer
        Dim ExtraStrVar As Integer
        Dim lowestap As Integer


        For Scan = 1 To MoveMatrixCounter

            ' MoveMatrixUnit entries are used directly as unit indexes. There is no hex filter
            ' here, so reach is judged only by the distance costs below.
            a = MoveMatrixUnit(Scan)


            If game.Data.UnitObj(a).TempCategory = 3 Then

                If IsUnitPartOfMarker(a, x, y) And game.Data.UnitObj(a).TempSlot > -1 And game.Data.UnitObj(a).TempCategory = 3 Then

                    If game.Data.UnitObj(a).AIGroup = OpGroup Then

                        RDNNeed = game.Data.RegimeObj(GetGameDataTurn()).AIConservative

                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then RDNNeed = 1

                        ' Air Rdn threshold is 80 * (2 + min(1, RDNNeed)) / 3: 80 when RDNNeed is
                        ' 1 or more, about 53.3 when it is 0. There is no SupplyIn = 0 exemption
                        ' here.
                        If game.HandyFunctionsObj.GetAverageAirRdn(a, False) >= 80 * ((2 + Math.Min(1, RDNNeed)) / 3) Then

                            If Not FullAp Then

                                ' Flight from current X/Y to planned TempX/TempY costs hex
                                ' distance times GetSlowestAirSpeed, and this is deducted from the
                                ' lowest air AP. For example, 3 hexes at 10 per hex cost 30,
                                ' leaving 70 of 100.
                                ExtraStrVar = game.HandyFunctionsObj.Distance(game.Data.UnitObj(a).TempX, game.Data.UnitObj(a).TempY, 0, game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y, 0, 9999) * GetSlowestAirSpeed(a)

                                apup = game.HandyFunctionsObj.GetLowestAirAp(a) - ExtraStrVar

                            Else
                                apup = game.Data.UnitObj(a).SupplyConsume
                            End If


                            ' Cost of the strike leg from the planned position to the target at
                            ' the same per-hex cost; the unit qualifies when its remaining budget
                            ' covers it.
                            ExtraStrVar = game.HandyFunctionsObj.Distance(game.Data.UnitObj(a).TempX, game.Data.UnitObj(a).TempY, 0, _
                                                  x, y, 0, 9999) * GetSlowestAirSpeed(a)

                            aptemp = ExtraStrVar

                            If apup >= aptemp Then


                                unitpower = GetUnitPower(a, True, x, y, -1, -1, True, 2, False, False, False)


                                ' Role percentages split the same power into a fighter share and a
                                ' bomber share (tactical plus strategic). Power 200 at 50% fighter
                                ' and 50% tactical bomber adds 100 to each. These shares use the
                                ' power before the AP adjustment below.
                                FighterPow = FighterPow + CInt(unitpower * (GetAIRolePercent(a, ROLEFIGHTER) / 100))

                                Tp = Tp + CInt(unitpower * (GetAIRolePercent(a, ROLETACTICALBOMBER) / 100))

                                Tp = Tp + CInt(unitpower * (GetAIRolePercent(a, ROLESTRATEGICBOMBER) / 100))


                                If AdjustedForAp = True Then

                                    lowestap = game.HandyFunctionsObj.GetLowestAirAp(a)

                                    ' For air units the AP threshold is ROLEARMOUR rather than the
                                    ' literal 25; power keeps the fraction (lowestap - ROLEARMOUR)
                                    ' / lowestap.
                                    If lowestap <= ROLEARMOUR Then
                                        unitpower = 0
                                    Else
                                        unitpower = CInt(unitpower * ((lowestap - ROLEARMOUR) / lowestap))

                                    End If


                                End If

                                ' Stack points from GetUnitairStackPts feed the stacking check
                                ' after the loop.
                                PreMechPower = PreMechPower + game.HandyFunctionsObj.GetUnitairStackPts(a)
                                temppow = temppow + unitpower
                                ChosenUnitList.add(a, -1)

                            End If
                        End If
                    End If
                End If
            End If
        Next Scan


        ' Only the unit list is handed to EditObj here; TargetX/TargetY are not touched.
        game.EditObj.TempUnitList = ChosenUnitList

        u = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)

        ' Stacking applies when power and stack points are positive and RuleVar(833) is positive,
        ' with RuleVar(834) as the limit. Above the limit, 30% of power is kept and 70% scales by
        ' limit / stack. Power 100, limit 10 and stack 20 give 30 + 35 = 65, converted back to
        ' Integer on assignment.
        If temppow > 0 And PreMechPower > 0 And game.Data.RuleVar(833) > 0 Then

            u = game.Data.RuleVar(834)

            ' The hex's BattleStackAir entry for the current turn is added before the comparison
            ' with the limit.
            PreMechPower = PreMechPower + game.Data.MapObj(0).HexObj(x, y).BattleStackAir(game.Data.Turn)

            If PreMechPower > u Then temppow = 0.3 * temppow + 0.7 * temppow * (u / PreMechPower)

        End If

        ' Where FighterMatrix(x, y) is positive, power is scaled by fighter share / bomber share,
        ' at most 1. Fighters 40 against bombers 80 halve it, while fighters at or above bombers
        ' leave it unchanged; Tp > 0 guards the division.
        If Tp > 0 And FighterMatrix(x, y) > 0 Then temppow *= Math.Min(1, FighterPow / Tp)

        Return temppow

    End Function

    ''' <summary>
    ''' Fighter-role power that OpGroup's category 3 units can put over (x,y). With Prognosis = True
    ''' units start from TempX/TempY after paying for the flight there. With Prognosis = False the
    ''' full lowest air AP is used and distance is measured from the current X/Y. The value returned
    ''' is the summed fighter-role share Tp after any AP adjustment.
    ''' </summary>
    Public Function GetPrognosedorRealFighterPowerPointsOn(ByVal x As Integer, ByVal y As Integer, _
                                Optional ByVal AdjustedForAp As Boolean = False, _
                                 Optional ByVal FullAp As Boolean = False, _
                                  Optional ByVal ForContainment As Boolean = False, _
                                  Optional ByVal Prognosis As Boolean = True) As Integer

        Dim temppow As Integer
        Dim RangedUnits As Integer
        Dim PreMechPower As Integer
        Dim Tp As Integer
        Dim a As Integer
        Dim apup As Integer
        Dim aptemp As Integer
        Dim temps As String
        Dim level As Integer
        Dim ChosenUnitList As New UnitList
        Dim Scan As Integer
        Dim unitpower As Integer
        Dim ExtraStrVar As Integer
        Dim lowestap As Integer


        For Scan = 1 To MoveMatrixCounter

            a = MoveMatrixUnit(Scan)


            If game.Data.UnitObj(a).TempCategory = 3 Then

                If IsUnitPartOfMarker(a, x, y) And game.Data.UnitObj(a).TempSlot > -1 And game.Data.UnitObj(a).TempCategory = 3 Then

                    If game.Data.UnitObj(a).AIGroup = OpGroup Then

                        ' A fixed average air Rdn floor of 66 applies here, independent of
                        ' AIConservative and RuleVar(813).
                        If Not game.HandyFunctionsObj.GetAverageAirRdn(a, False) < 66 Then

                            If Not FullAp Then

                                If Prognosis = True Then

                                    aptemp = game.HandyFunctionsObj.Distance(game.Data.UnitObj(a).TempX, game.Data.UnitObj(a).TempY, 0, game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y, 0, 9999) * GetSlowestAirSpeed(a)

                                    apup = game.HandyFunctionsObj.GetLowestAirAp(a) - aptemp


                                Else
                                    apup = game.HandyFunctionsObj.GetLowestAirAp(a)
                                End If
                            Else
                                ' FullAp substitutes SupplyConsume for the AP budget in both the
                                ' prognosed and the real mode.
                                apup = game.Data.UnitObj(a).SupplyConsume
                            End If


                            If Prognosis = True Then
                                aptemp = game.HandyFunctionsObj.Distance(game.Data.UnitObj(a).TempX, game.Data.UnitObj(a).TempY, 0, _
                                                  x, y, 0, 9999) * GetSlowestAirSpeed(a)
                            Else

                                aptemp = game.HandyFunctionsObj.Distance(game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y, 0, _
                                             x, y, 0, 9999) * GetSlowestAirSpeed(a)

                            End If

                            If apup >= aptemp Then

                                unitpower = GetUnitPower(a, True, x, y, -1, -1, True, 10, False, False, False)

                                ' Same AP adjustment as the air attack routine, with ROLEARMOUR as
                                ' the threshold; because it runs first, the role shares below use
                                ' the adjusted power.
                                If AdjustedForAp = True Then

                                    lowestap = game.HandyFunctionsObj.GetLowestAirAp(a)

                                    If lowestap <= ROLEARMOUR Then
                                        unitpower = 0
                                    Else
                                        unitpower = CInt(unitpower * ((lowestap - ROLEARMOUR) / lowestap))

                                    End If


                                End If

                                ' The fighter share goes to Tp, the bomber shares to RangedUnits
                                ' and the full power to PreMechPower. Power 100 at 70% fighter and
                                ' 30% tactical bomber adds 70, 30 and 100.
                                Tp = Tp + CInt(unitpower * (GetAIRolePercent(a, ROLEFIGHTER) / 100))
                                RangedUnits = RangedUnits + CInt(unitpower * (GetAIRolePercent(a, ROLETACTICALBOMBER) / 100))
                                RangedUnits = RangedUnits + CInt(unitpower * (GetAIRolePercent(a, ROLESTRATEGICBOMBER) / 100))

                                PreMechPower = PreMechPower + unitpower
                                ChosenUnitList.add(a, -1)

                            End If
                        End If
                    End If
                End If
            End If
        Next Scan

        ' apup is reused here to hold the defending power on the hex.
        apup = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)

        ' When defence exceeds the total, the total keeps 25% plus 75% scaled by total / defence:
        ' 40 against 80 gives 10 + 15 = 25.
        If apup > PreMechPower And PreMechPower > 0 Then PreMechPower = CInt(PreMechPower * 0.25 + _
                                          PreMechPower * 0.75 * (PreMechPower / apup))

        ' The total is then scaled by fighter share over bomber share, capped at 1; RangedUnits >
        ' 0 guards the division.
        If RangedUnits > 0 Then PreMechPower = CInt(PreMechPower * Math.Min(1, Tp / RangedUnits))

        Return Tp


    End Function


#End Region


    ''' <summary>
    ''' Real air attack power on (x,y). It scans every unit with PreDef = -1 rather than the move
    ''' matrix, and measures range from the current X/Y using the full lowest air AP, so no
    ''' planned-move cost is deducted. It returns the summed power with no stacking or fighter
    ''' adjustment, or 0 when x or y is negative.
    ''' </summary>
    Public Function GetRealAirAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer

        Dim Up As Integer

        Dim temppow As Integer


        Dim PreMechPower As Integer
        Dim u As Integer
        Dim apup As Integer
        Dim aptemp As Integer
        Dim temps As String
        Dim level As Integer
        Dim RDNNeed As Single
        Dim ChosenUnitList As New UnitList
        Dim a As Integer
        Dim Scan As Integer
        Dim tempco As Coordinate
        Dim unitpower As Integer
        Dim ExtraStrVar As Integer
        Dim lowestap As Integer


        For a = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(a).PreDef = -1 Then

                If IsUnitPartOfMarker(a, x, y) And game.Data.UnitObj(a).TempSlot > -1 And game.Data.UnitObj(a).TempCategory = 3 Then

                    If game.Data.UnitObj(a).AIGroup = OpGroup Then

                        RDNNeed = game.Data.RegimeObj(GetGameDataTurn()).AIConservative

                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then RDNNeed = 1

                        If game.HandyFunctionsObj.GetAverageAirRdn(a, False) >= 80 * ((2 + Math.Min(1, RDNNeed)) / 3) Then

                            If Not FullAp Then

                                apup = game.HandyFunctionsObj.GetLowestAirAp(a)


                            Else
                                apup = game.Data.UnitObj(a).SupplyConsume
                            End If


                            ' Flight cost is hex distance from the current position times
                            ' GetSlowestAirSpeed. The fallback of 999 per hex makes any non-zero
                            ' distance cost at least 999.
                            aptemp = game.HandyFunctionsObj.Distance(game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(a)


                            If apup >= aptemp Then

                                unitpower = GetUnitPower(a, True, x, y, -1, -1, False, 2, False, False, False)

                                If AdjustedForAp = True Then

                                    lowestap = game.HandyFunctionsObj.GetLowestAirAp(a)

                                    If lowestap <= ROLEARMOUR Then
                                        unitpower = 0
                                    Else
                                        unitpower = CInt(unitpower * ((lowestap - ROLEARMOUR) / lowestap))

                                    End If


                                End If

                                Up = Up + unitpower

                                ChosenUnitList.add(a, -1)

                            End If
                        End If
                    End If
                End If
            End If
        Next a


        ' The coordinate check comes after the loop, so units are still scanned with negative
        ' coordinates before 0 is returned.
        If x > -1 And y > -1 Then
            u = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        Else

            Return 0

        End If


        Return Up

    End Function

    ''' <summary>
    ''' Per-hex AP cost of a unit's Theater 2 SF entries. Each one's landscape type 0 move cost for
    ''' its MoveType is scaled by MoveTypePenalty as a percentage, and the largest (slowest) value
    ''' is kept. Move cost 20 with penalty 150 gives 30. SpeedValue starts at -1, so a unit with no
    ''' Theater 2 entry returns 999.
    ''' </summary>
    Public Function GetSlowestAirSpeed(ByVal unr As Integer) As Integer

        Dim Scan As Integer
        Dim SpeedValue As Integer = -1
        Dim LandTemp As Integer
        Dim tempsf As Integer
        Dim totalsfs As Integer

        totalsfs = game.Data.UnitObj(unr).SFCount

        ' The loop runs from 0 through SFCount inclusive, reading SFList(Scan) as an index into
        ' SFObj.
        For Scan = 0 To totalsfs

            tempsf = game.Data.SFObj(game.Data.UnitObj(unr).SFList(Scan)).Type

            If game.Data.SFTypeObj(tempsf).Theater = 2 Then

                ' CInt rounds halves to even, so 12.5 becomes 12 and 13.5 becomes 14.
                LandTemp = CInt(game.Data.LandscapeTypeObj(0).MoveCost(game.Data.SFTypeObj(tempsf).MoveType) * (game.Data.MoveTypePenalty(game.Data.SFTypeObj(tempsf).MoveType) / 100))

                If LandTemp > SpeedValue Then SpeedValue = LandTemp

            End If


        Next Scan


        If SpeedValue = -1 Then

            Return 999

        Else

            Return SpeedValue

        End If


    End Function

    ''' <summary>
    ''' Real land attack power on (x,y) from move-matrix units standing on the six neighbours. Units
    ''' must pass the marker, non-HQ, OpGroup, category 1 and Rdn filters, and afford the previewed
    ''' step into the target with their full lowest AP. When any power is found, attack bonuses are
    ''' applied and a stacking penalty against maxAttackStack follows. Otherwise 0 is returned and
    ''' EditObj is left untouched.
    ''' </summary>
    Public Function GetRealLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Integer

        Dim doit As Boolean
        Dim PreMechPower As Integer
        Dim u As Integer
        Dim a As Integer
        Dim ScanB As Integer
        Dim apup As Integer
        Dim aptemp As Integer
        Dim temps As String
        Dim level As Integer
        Dim RDNNeed As Single
        Dim ChosenUnitList As New UnitList
        Dim Scan As Integer
        Dim tempco As Coordinate
        Dim back As Coordinate
        Dim unitpower As Integer

        Dim ExtraStrVar As Integer
        Dim lowestap As Integer
        PreMechPower = 0
        ChosenUnitList = New UnitList

        For Scan = 1 To 6

            tempco = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Scan)


            If tempco.onmap = True Then

                For ScanB = 1 To MoveMatrixCounter

                    a = MoveMatrixUnit(ScanB)

                    ' Entries of -1 in MoveMatrixUnit are skipped.
                    If a > -1 Then

                        ' Actual X/Y is matched, not TempX/TempY, so planned moves play no part
                        ' here.
                        If game.Data.UnitObj(a).X = tempco.x And game.Data.UnitObj(a).Y = tempco.y Then

                            If IsUnitPartOfMarker(a, x, y) And Not game.Data.UnitObj(a).IsHQ Then

                                If game.Data.UnitObj(a).AIGroup = OpGroup And game.Data.UnitObj(a).TempCategory = 1 Then

                                    RDNNeed = game.Data.RegimeObj(GetGameDataTurn()).AIConservative

                                    If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then RDNNeed = 1

                                    If game.HandyFunctionsObj.GetAverageRdn(a) >= 70 * ((1 + Math.Min(1, RDNNeed)) / 2) Or _
                                     game.Data.UnitObj(a).SupplyIn = 0 Then


                                        apup = game.HandyFunctionsObj.GetLowestAP(a, False)


                                        back = game.HandyFunctionsObj.MoveApCostPreview(a, tempco.x, tempco.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0)

                                        If apup >= back.x Then


                                            ChosenUnitList.add(a, -1)

                                            unitpower = GetUnitPower(a, True, x, y, Scan - 1, -1, False, 10, False, False, False)

                                            ' u collects stack points for the stacking check after
                                            ' the loop.
                                            u = u + game.HandyFunctionsObj.GetUnitStackPts(a)

                                            If adjustedforap Then
                                                lowestap = game.HandyFunctionsObj.GetLowestAP(a, False)

                                                If lowestap <= 25 Then
                                                    unitpower = 0
                                                Else
                                                    unitpower = CInt(unitpower * ((lowestap - 25) / lowestap))

                                                End If

                                            End If

                                            PreMechPower = PreMechPower + unitpower

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next ScanB
            End If
        Next Scan

        If PreMechPower > 0 Then


            ' OrderX/OrderY, TargetX/TargetY and TempUnitList are set before the bonus and stack
            ' helpers, which are called without a hex or unit argument.
            game.EditObj.OrderX = x
            game.EditObj.OrderY = y

            game.EditObj.TargetX = x
            game.EditObj.TargetY = y


            game.EditObj.TempUnitList = ChosenUnitList


            ' Power is multiplied by GetConcentricBonus2, then by (100 + division bonus) / 100, so
            ' a bonus of 20 turns 500 into 600.
            PreMechPower = PreMechPower * game.HandyFunctionsObj.GetConcentricBonus2()

            PreMechPower = PreMechPower * ((100 + game.HandyFunctionsObj.GetDivBonusForAttack(x, y, 0)) / 100)


            ' maxAttackStack, not the prognosis variant, gives the limit. TargetX/TargetY are
            ' reset to -1 straight after, while OrderX/OrderY and TempUnitList stay set.
            lowestap = game.HandyFunctionsObj.maxAttackStack()

            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1

            u = u + game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)


            ' Over the limit, 30% of power is kept and 70% scales by limit / stack: 600 with limit
            ' 8 and stack 12 gives 180 + 280 = 460.
            If u > lowestap Then

                PreMechPower = 0.3 * (PreMechPower) + 0.7 * (PreMechPower * (lowestap / u))


            End If

        End If

        Return PreMechPower


    End Function

    ''' <summary>
    ''' Real-position counterpart of GetPrognosedLandAttackStackOn. It scans every unit with PreDef
    ''' = -1 on the six neighbours, requires TempSlot &gt; -1, and lets the full lowest AP pay for
    ''' the step into the target. It returns x = stack points plus the hex's BattleStack for this
    ''' turn and y = the maxAttackStackPrognosis limit, leaving TargetX/TargetY and TempUnitList set
    ''' in EditObj.
    ''' </summary>
    Public Function GetRealLandAttackStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Coordinate

        Dim doit As Boolean
        Dim PreMechPower As Integer
        Dim u As Integer
        Dim a As Integer
        Dim apup As Integer
        Dim aptemp As Integer
        Dim temps As String
        Dim level As Integer
        Dim RDNNeed As Single
        Dim ChosenUnitList As New UnitList
        Dim Scan As Integer
        Dim tempco As Coordinate
        Dim unitpower As Integer

        Dim ExtraStrVar As Integer
        Dim lowestap As Integer
        Dim back As Coordinate
        PreMechPower = 0
        ChosenUnitList = New UnitList

        For Scan = 1 To 6

            tempco = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Scan)


            If tempco.onmap = True Then

                For a = 0 To game.Data.UnitCounter

                    If game.Data.UnitObj(a).PreDef = -1 Then

                        If game.Data.UnitObj(a).X = tempco.x And game.Data.UnitObj(a).Y = tempco.y Then

                            If game.Data.UnitObj(a).TempSlot > -1 Then

                                If IsUnitPartOfMarker(a, x, y) And Not game.Data.UnitObj(a).IsHQ Then

                                    If game.Data.UnitObj(a).AIGroup = OpGroup And game.Data.UnitObj(a).TempCategory = 1 Then

                                        RDNNeed = game.Data.RegimeObj(GetGameDataTurn()).AIConservative

                                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then RDNNeed = 1

                                        If game.HandyFunctionsObj.GetAverageRdn(a) >= 70 * ((1 + Math.Min(1, RDNNeed)) / 2) Or _
                                     game.Data.UnitObj(a).SupplyIn = 0 Then


                                            apup = game.HandyFunctionsObj.GetLowestAP(a, False)

                                            back = game.HandyFunctionsObj.MoveApCostPreview(a, tempco.x, tempco.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0)

                                            If apup >= back.x Then

                                                ChosenUnitList.add(a, -1)

                                                unitpower = GetUnitPower(a, True, x, y, Scan - 1, -1, False, 10, False, False, False)

                                                PreMechPower = PreMechPower + game.HandyFunctionsObj.GetUnitStackPts(a)

                                                If adjustedforap = True Then

                                                    lowestap = game.HandyFunctionsObj.GetLowestAP(a, False)

                                                    ' Here the AP adjustment uses ROLEARMOUR as the
                                                    ' threshold, where GetRealLandAttackPowerPointsOn
                                                    ' uses 25.
                                                    If lowestap <= ROLEARMOUR Then
                                                        unitpower = 0

                                                    Else
                                                        unitpower = CInt(unitpower * ((lowestap - ROLEARMOUR) / lowestap))

                                                    End If


                                                End If

                                                u = u + unitpower

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next a
            End If
        Next Scan


        game.EditObj.TargetX = x
        game.EditObj.TargetY = y

        game.EditObj.TempUnitList = ChosenUnitList


        lowestap = game.HandyFunctionsObj.maxAttackStackPrognosis()

        PreMechPower = PreMechPower + game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)


        tempco.x = PreMechPower
        tempco.y = lowestap

        Return tempco


    End Function

    ''' <summary>
    ''' Prognosed artillery power on (x,y) from category 2 units whose planned position is within
    ''' two steps. The scan walks each neighbour TCoord2 and each of its neighbours FCoord, which
    ''' includes the target hex itself. A unit must pass CanDoArtAttack on the target and keep at
    ''' least ROLEARMOUR AP after its planned move. Power is summed, optionally scaled by AP and
    ''' reduced by the artillery stacking rule, and the unit list is left in EditObj.TempUnitList.
    ''' </summary>
    Public Function GetPrognosedLandArtAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, _
                                Optional ByVal AdjustedForAp As Boolean = False, _
                                 Optional ByVal FullAp As Boolean = False, _
                                  Optional ByVal ForContainment As Boolean = False) As Integer

        Dim tCoord As Coordinate
        Dim FCoord As Coordinate
        Dim tPower As Integer
        Dim PreMechPower As Integer
        Dim BetterSup As Integer
        Dim MaxSup As Integer
        Dim j As Integer
        Dim k As Integer
        Dim apup As Integer
        Dim temps As String
        Dim RDNNeed As Single
        Dim ChosenUnitList As New UnitList
        Dim Scan As Integer
        Dim ScanA As Integer
        Dim ScanB As Integer
        Dim unitpower As Integer
        Dim TCoord2 As Coordinate
        Dim Ntype As Integer


        tCoord.onmap = True
        tCoord.x = x
        tCoord.y = y

        tPower = 0

        ' ptempb marks units already counted and must be cleared first. The two-ring scan reaches
        ' the same hex many times, since a ring-one unit matches in all six inner passes, and
        ' would otherwise add a unit repeatedly.
        For ScanB = 0 To game.Data.UnitCounter
            ptempb(ScanB) = False
        Next ScanB

        For ScanA = 1 To 6

            TCoord2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, ScanA)

            If TCoord2.onmap = True Then

                For ScanB = 1 To 6

                    FCoord = game.HandyFunctionsObj.HexNeighbour(TCoord2.x, TCoord2.y, 0, ScanB)

                    If FCoord.onmap = True Then


                        For j = 1 To MoveMatrixCounter


                            Scan = MoveMatrixUnit(j)

                            If Scan > -1 Then

                                ' And binds tighter than Or, so this reads: planned position
                                ' equals FCoord, or planned position equals TCoord2.
                                If game.Data.UnitObj(Scan).TempX = FCoord.x And game.Data.UnitObj(Scan).TempY = FCoord.y Or game.Data.UnitObj(Scan).TempX = TCoord2.x And game.Data.UnitObj(Scan).TempY = TCoord2.y Then


                                    If Not ptempb(Scan) Then

                                        If IsUnitPartOfMarker(Scan, x, y) And game.Data.UnitObj(Scan).TempSlot > -1 And game.Data.UnitObj(Scan).TempCategory = 2 Then

                                            If game.Data.UnitObj(Scan).AIGroup = OpGroup And game.HandyFunctionsObj.CanDoArtAttack(Scan, tCoord, True) Then


                                                If Not FullAp Then


                                                    ' Budget is the lowest artillery AP for the unit's
                                                    ' maximum art range minus the MoveMatrix cost to
                                                    ' FCoord from its slot.
                                                    apup = game.HandyFunctionsObj.GetLowestlandartAp(Scan, CInt(game.HandyFunctionsObj.GetMaxArtRange(Scan, 0))) - MoveMatrix(game.Data.UnitObj(Scan).TempSlot, FCoord.x, FCoord.y)


                                                Else
                                                    apup = game.Data.UnitObj(Scan).SupplyConsume
                                                End If


                                                ' The required remaining AP is ROLEARMOUR in both
                                                ' the FullAp and the normal case.
                                                Ntype = ROLEARMOUR


                                                If apup >= Ntype Then

                                                    unitpower = GetUnitPower(Scan, True, x, y, -1, -1, True, 10, False, False, False)


                                                    ptempb(Scan) = True

                                                    ' AP adjustment here is linear, power times apup /
                                                    ' 100: 60 AP keeps 60%, and a budget above 100
                                                    ' raises the power.
                                                    If AdjustedForAp Then unitpower = CInt(unitpower * ((apup) / 100))

                                                    tPower = tPower + unitpower

                                                    ChosenUnitList.add(Scan, -1)

                                                    PreMechPower = PreMechPower + game.HandyFunctionsObj.GetUnitartStackPts(Scan)

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        Next j

                    End If
                Next ScanB

            End If

        Next ScanA


        BetterSup = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)

        BetterSup = CInt(BetterSup / 2)

        ' Stacking is gated by RuleVar(834) being positive, which is also the limit, and the hex's
        ' BattleStackArt entry for this turn is added. Power 200 with limit 6 and stack 12 gives
        ' 60 + 70 = 130.
        If tPower > 0 And PreMechPower > 0 And game.Data.RuleVar(834) > 0 Then

            j = game.Data.RuleVar(834)

            PreMechPower = PreMechPower + game.Data.MapObj(0).HexObj(x, y).BattleStackArt(game.Data.Turn)

            If PreMechPower > j Then tPower = 0.3 * tPower + 0.7 * tPower * (j / PreMechPower)


        End If

        ' The unit list is stored only after the calculation.
        game.EditObj.TempUnitList = ChosenUnitList

        Return tPower


    End Function

    ''' <summary>
    ''' Real-position artillery power. It counts units standing on any hex reached as a neighbour of
    ''' a neighbour of (x,y), which covers the target and rings one and two. Units must be within
    ''' Distance 2 and hold at least ROLEARMOUR lowest AP, and no CanDoArtAttack check is made. The
    ''' same artillery stacking rule as the prognosed version follows.
    ''' </summary>
    Public Function GetRealLandArtAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Integer

        Dim doit As Boolean
        Dim tCoord As Coordinate
        Dim FCoord As Coordinate

        Dim tPower As Integer
        Dim PreMechPower As Integer
        Dim BetterSup As Integer
        Dim MaxSup As Integer
        Dim j As Integer
        Dim k As Integer

        Dim apup As Integer
        Dim temps As String
        Dim RDNNeed As Single
        Dim ChosenUnitList As New UnitList
        Dim Scan As Integer
        Dim ScanA As Integer
        Dim ScanB As Integer
        Dim unitpower As Integer
        Dim TCoord2 As Coordinate
        Dim Ntype As Integer
        Dim bool() As Boolean


        ' bool is a local marker array indexed by unit, so a unit reached through several
        ' neighbour paths is counted once per call.
        ReDim bool(game.Data.UnitCounter)


        For ScanA = 1 To 6

            TCoord2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, ScanA)

            If TCoord2.onmap = True Then

                For ScanB = 1 To 6

                    tCoord = game.HandyFunctionsObj.HexNeighbour(TCoord2.x, TCoord2.y, 0, ScanB)

                    If tCoord.onmap = True Then


                        For j = 0 To game.Data.UnitCounter

                            If game.Data.UnitObj(j).PreDef = -1 Then

                                If game.Data.UnitObj(j).X = tCoord.x And game.Data.UnitObj(j).Y = tCoord.y Then

                                    If game.Data.UnitObj(j).TempSlot > -1 And game.Data.UnitObj(j).TempCategory = 2 Then

                                        If IsUnitPartOfMarker(j, x, y) And Not bool(j) Then

                                            If game.Data.UnitObj(j).AIGroup = OpGroup Then

                                                If game.HandyFunctionsObj.GetLowestAP(j, False) >= ROLEARMOUR And game.HandyFunctionsObj.Distance(x, y, 0, tCoord.x, tCoord.y, 0, 9999) <= 2 Then


                                                    apup = game.HandyFunctionsObj.GetLowestAP(j, False)
                                                    Ntype = ROLEARMOUR


                                                    If apup >= Ntype Then

                                                        bool(j) = True

                                                        unitpower = GetUnitPower(j, True, x, y, -1, -1, True, 10, False, False, False)

                                                        PreMechPower = PreMechPower + game.HandyFunctionsObj.GetUnitartStackPts(j)

                                                        ' AP adjustment is linear in lowest AP, power times
                                                        ' apup / 100, as in the prognosed artillery routine.
                                                        If adjustedforap = True Then unitpower = CInt(unitpower * (apup / 100))


                                                        tPower = tPower + unitpower

                                                        ChosenUnitList.add(j, -1)

                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next j

                    End If
                Next ScanB

            End If

        Next ScanA


        BetterSup = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)

        BetterSup = CInt(BetterSup / 2)


        If tPower > 0 And PreMechPower > 0 And game.Data.RuleVar(834) > 0 Then

            j = game.Data.RuleVar(834)

            PreMechPower = PreMechPower + game.Data.MapObj(0).HexObj(x, y).BattleStackArt(game.Data.Turn)

            If PreMechPower > j Then tPower = 0.3 * tPower + 0.7 * tPower * (j / PreMechPower)


        End If

        game.EditObj.TempUnitList = ChosenUnitList

        Return tPower


    End Function

    ''' <summary>
    ''' Adds to the caller's TempUnitList each category 1 unit on a neighbour of (x,y) that is tied
    ''' to the marker, has TempSlot &gt; -1 and belongs to OpGroup. The unit also needs enough
    ''' lowest AP for the previewed step into the target. Unlike the power routines, no Rdn or HQ
    ''' filter applies. The list is the result; the returned ux keeps its default of 0.
    ''' </summary>
    Public Function JoinUnitsInLandAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer

        Dim ux As Integer
        Dim Scan As Integer
        Dim Temp As Coordinate
        Dim ScanB As Integer


        For Scan = 1 To 6

            Temp = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Scan)

            If Temp.onmap = True Then


                For ScanB = 0 To game.Data.UnitCounter

                    If game.Data.UnitObj(ScanB).PreDef = -1 Then

                        If game.Data.UnitObj(ScanB).X = Temp.x And game.Data.UnitObj(ScanB).Y = Temp.y Then

                            If IsUnitPartOfMarker(ScanB, x, y) And game.Data.UnitObj(ScanB).TempSlot > -1 Then

                                If game.Data.UnitObj(ScanB).AIGroup = OpGroup Then

                                    If game.Data.UnitObj(ScanB).TempCategory = 1 Then


                                        Dim ap2 As Integer = game.HandyFunctionsObj.GetLowestAP(ScanB, False)

                                        Dim tempco As Coordinate = _
                                        game.HandyFunctionsObj.MoveApCostPreview(ScanB, Temp.x, Temp.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0)

                                        ' The list is appended to and not cleared, so units the
                                        ' caller already placed in it remain.
                                        If ap2 >= tempco.x Then TempUnitList.add(ScanB, -1)


                                    End If
                                End If


                            End If
                        End If
                    End If
                Next ScanB
            End If


        Next Scan


        Return ux

    End Function

End Class
