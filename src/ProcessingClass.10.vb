' Transfers either supply points (SfNr = -2) or Qty items of one subformation from unit unr to
' unit unrT, and the returned OrderResult is always OK. Control runs in order: pick the HQ whose
' transport capacity pays, fill the shared game.EditObj.TempValue movement matrix and read the
' cost at the target hex, apply anti-supply losses, remove troops and supply from the source, and
' add the survivors to the target with adjusted experience, readiness and entrenchment. It then
' charges HQ capacity, transporters, fuel or regime slots, trims the source's remaining capacity
' and refreshes recon, events and the production forecast. State is shared through game.Data and
' game.EditObj. MoveMatrixDone skips some matrix rebuilds, so it must only be True when TempValue
' already holds the matching prediction.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class ProcessingClass
    ''' <summary>
    ''' unr is the source unit and unrT the target; SfNr indexes SFObj, or is -2 for supply. theater
    ''' picks land (0), navy (1) or air (2) transport when not under own power, and the AI may
    ''' override it below. byHQ forces which unit's capacity is charged, and AddtoHistory controls
    ''' whether the step is logged.
    ''' </summary>
    Function DoTransfer(ByVal unr As Integer, ByVal unrT As Integer, ByVal theater As Integer, ByVal SfNr As Integer, ByVal Qty As Integer, Optional ByVal OwnPower As Boolean = False, Optional ByVal AddtoHistory As Boolean = True, Optional ByVal byHQ As Integer = -1, Optional ByVal MoveMatrixDone As Boolean = False)
        Dim s As New OrderResult
        Dim t As Integer
        Dim c As Integer
        Dim d As Integer
        Dim h As Integer
        Dim UnitSupplyCost As Integer
        Dim nEP As Integer
        Dim nDefMod As Integer
        Dim nOffMod As Integer
        Dim nMove As Integer
        Dim nPeople As Integer
        Dim nEntrench As Integer
        Dim nAP As Integer
        Dim nXP As Integer
        Dim nRdn As Integer
        Dim nMor As Integer
        Dim nSup As Integer
        Dim o As Integer
        Dim SFTypeSource As Integer
        Dim sf As Integer
        Dim Weight As Integer
        Dim SFTheater As Integer
        Dim AntiSupplyQty As Integer
        Dim AntiSupplyAdd As Integer
        Dim nPowerC As Integer
        Dim MinTroops As Integer
        Dim Xpa As Integer
        Dim RdnMod As Single
        Dim Regim1 As Integer
        Dim NewStaffPercent As Integer
        Dim SupplyAvailable As Integer
        Dim SF2 As Integer
        Dim tEntr As Integer
        Dim fx As Single
        Dim tMap As Integer
        ' Clears the selection and the three TransferLost fields, so callers reading them after
        ' the call see only the losses from this transfer.
        game.EditObj.SFSelected = -1
        h = -1
        game.EditObj.TransferLostQty = 0
        game.EditObj.TransferLostType = -1
        game.EditObj.TransferLostTransports = 0
        Dim SFCap1 As Integer
        Dim TreatAsOwnPower As Boolean
        Dim ReduAP As Integer
        Dim OutString1 As String
        ' Under own power no HQ pays. Otherwise the HQ side of the pair is charged, and the source
        ' wins when both are HQs; if neither is an HQ, h stays -1 and no capacity is deducted
        ' later.
        If OwnPower = False Then
            'get leading HQ
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = False Then h = unr
            If game.Data.UnitObj(unr).IsHQ = False And game.Data.UnitObj(unrT).IsHQ = True Then h = unrT
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = True Then h = unr
        End If
        ' An explicit byHQ overrides the choice above even under own power, though capacity is
        ' only charged later when OwnPower is False.
        If byHQ > -1 Then h = byHQ
        ' t holds the subformation type, or -2 for supply; it is reused near the end as a
        ' subformation index in the capacity loop.
        If SfNr = -2 Then
            t = -2
        Else
            t = game.Data.SFObj(SfNr).Type
        End If

        ' Paired with the call after the capacity recalculation near the end, which passes the
        ' unit's location in the second coordinate group instead of the first.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, -1, -1, -1, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)
        ' Only an AI regime on its turn decides by itself whether the troops can travel alone: it
        ' builds a prediction from the subformation's own move type and AP and switches to own
        ' power when the target hex cost fits within that AP.
        If game.Data.RegimeObj(game.Data.Turn).AI = True _
            And t > -1 Then
            'determine if use own power or land power
            If OwnPower = False Then
                ' Start value only; each branch below overwrites it with the matrix cost at the
                ' target hex.
                c = 9999
                If game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 2 Then
                    ' The air matrix is rebuilt only when the caller has not done so already; the
                    ' naval branch below always rebuilds.
                    If MoveMatrixDone = False Then
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(t).MoveType, 2, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    End If
                    c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                ElseIf game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 1 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(t).MoveType, 1, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                Else
                    If MoveMatrixDone = False Then
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(t).MoveType, game.Data.SFTypeObj(t).Theater, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    End If
                    c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
                ' Example: a cost of 6 with 8 AP left switches to own power and sets theater to
                ' the type's own theater, so no HQ capacity is spent later.
                If c <= game.Data.SFObj(SfNr).Ap Then
                    OwnPower = True
                    theater = game.Data.SFTypeObj(t).Theater
                End If
            End If
        End If
        ' HQ transport: the matrix uses the rule-defined move type for the chosen theater (RuleVar
        ' 1, 2 or 0) with RuleVar(78) as the AP budget, and c becomes the cost to reach the target
        ' hex.
        If OwnPower = False Then
            If theater = 1 Then
                'need to recalculate movement matrix
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                End If
                If byHQ = unrT Then
                    c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                Else
                    c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
            ElseIf theater = 2 Then
                If MoveMatrixDone = False Then
                    'need to recalculate movement matrix
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                End If
                If byHQ = unrT Then
                    c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                Else
                    c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
            Else 'theater is 0
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                End If
                c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
        Else
            'own power
            theater = game.Data.SFTypeObj(t).Theater
            ' Under own power the matrix is always rebuilt from the subformation's move type and
            ' AP, also passing its type and Qty; the fuel step near the end reads this same matrix
            ' again.
            If theater = 2 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(t).MoveType, 2, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, t, Qty)
                c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            Else
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(t).MoveType, game.Data.SFTypeObj(t).Theater, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, t, Qty)
                c = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
        End If
        'respect anti supply
        AntiSupplyAdd = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map)
        ' Anti-supply is a loss percentage on the route. Example: Qty 7 at 30% gives 2.1, so 2 are
        ' lost, plus one more with a 30% chance because of the fraction; nPowerC is what arrives.
        If AntiSupplyAdd > 0 And OwnPower = False Then
            ' Without own power the loss hits supply, naval transfers, and land transfers only
            ' when RuleVar(309) is 1; air transport falls to the no-loss branch.
            If SfNr = -2 Or theater = 1 Or (theater = 0 And game.Data.RuleVar(309) = 1) Then 'respect also airdrop
                AntiSupplyQty = CInt(Int(Qty * (AntiSupplyAdd / 100)))
                If (Qty * (AntiSupplyAdd / 100)) Mod 1 > 0 Then
                    If Rnd() < (AntiSupplyAdd / 100) Then AntiSupplyQty += 1
                End If
                nPowerC = Qty - AntiSupplyQty
                ' Supply losses are passed as a plain quantity, troop losses as type and quantity.
                If SfNr = -2 Then
                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, AntiSupplyQty, 0, 0)
                Else
                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, 0, game.Data.SFObj(SfNr).Type, AntiSupplyQty)
                End If
                game.EditObj.TransferLostQty = AntiSupplyQty
                If SfNr = -2 Then
                    game.EditObj.TransferLostType = -2
                Else
                    game.EditObj.TransferLostType = game.Data.SFObj(SfNr).Type
                End If
            Else
                AntiSupplyQty = 0
                nPowerC = Qty
            End If
        ElseIf SfNr > -1 And AntiSupplyAdd > 0 And theater = 1 And OwnPower = True Then
            'own power makes no difference about supply
            AntiSupplyQty = CInt(Int(Qty * (AntiSupplyAdd / 100)))
            ' Same randomized rounding as above; under own power only naval moves of a real
            ' subformation lose items.
            If (Qty * (AntiSupplyAdd / 100)) Mod 1 > 0 Then
                If Rnd() < (AntiSupplyAdd / 100) Then AntiSupplyQty += 1
            End If
            nPowerC = Qty - AntiSupplyQty
            game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, 0, game.Data.SFObj(SfNr).Type, AntiSupplyQty)
            game.EditObj.TransferLostQty = AntiSupplyQty
            game.EditObj.TransferLostType = game.Data.SFObj(SfNr).Type
        Else
            ' No loss applies, so everything sent arrives.
            AntiSupplyQty = 0
            nPowerC = Qty
        End If
        'device Supply Cost
        If SfNr = -2 Then
            ' Supply cost is movement cost times amount times RuleVar(33); for example cost 5, Qty
            ' 200 and a factor of 0.1 give 100.
            c = CInt(Int(c * Qty * game.Data.RuleVar(33)))
            d = c
        Else
            ' Copies the subformation's stats so the arriving troops carry them over;
            ' entrenchment, EP and AP are adjusted next.
            nPeople = game.Data.SFObj(SfNr).People
            nXP = game.Data.SFObj(SfNr).Xp
            nRdn = game.Data.SFObj(SfNr).Rdn
            nMor = game.Data.SFObj(SfNr).Mor
            nEP = game.Data.SFObj(SfNr).EP
            nAP = game.Data.SFObj(SfNr).Ap
            nOffMod = game.Data.SFObj(SfNr).OffMod
            nDefMod = game.Data.SFObj(SfNr).DefMod
            nMove = game.Data.SFObj(SfNr).MoveType
            ' Within the same hex troops keep their entrenchment and EP. After a move they take
            ' the minimum entrenchment for their unit group at the target and lose EP, and under
            ' own power they keep only AP minus the raw movement cost, otherwise none. c must
            ' still be unmultiplied at this point.
            If game.Data.UnitObj(unr).X = game.Data.UnitObj(unrT).X And game.Data.UnitObj(unr).Y = game.Data.UnitObj(unrT).Y Then
                nEntrench = game.Data.SFObj(SfNr).CurrentEntrench
            Else
                nEntrench = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).UnitGroup)
                nEP = 0
                If OwnPower = True Then
                    nAP -= c
                    If nAP < 0 Then nAP = 0
                Else
                    nAP = 0
                End If
            End If
            Weight = game.Data.SFTypeObj(t).Weight
            SFTheater = game.Data.SFTypeObj(t).Theater
            ' The cost becomes movement cost times Qty times type weight, for example 10 x 3 x 2 =
            ' 60; HQ capacity, transporter losses and regime slot charges all use this value.
            c = Int(c * Qty * Weight)
            UnitSupplyCost = game.Data.UnitObj(unr).SupplyConsume
            ' Naval shipping of naval types costs nothing when the target hex is not sea.
            If theater = 1 And game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 1 Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unrT).Map).HexObj(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y).LandscapeType).IsSea = False Then c = 0
            End If
            d = c
        End If
        Dim RailCap As Integer
        Dim LandCap As Integer
        Dim NavyCap As Integer
        If SfNr = -2 Then
            ' Supply lost to anti-supply leaves the source but never reaches the target.
            game.Data.UnitObj(unrT).Supply += nPowerC
            game.Data.UnitObj(unr).Supply -= Qty
        Else
            nSup = 0
            ' nSup is the source's total supply carrying. The moved troops take a share of the
            ' unit's supply in proportion to their carry, capped at what they can carry. Example:
            ' supply 100, nSup 50 and carry 20 give 40, capped to 20; with nSup 0 no supply moves.
            For sf = 0 To game.Data.UnitObj(unr).SFCount
                SF2 = game.Data.UnitObj(unr).SFList(sf)
                nSup += Int(game.Data.SFTypeObj(game.Data.SFObj(SF2).Type).SupplyCarry * game.Data.SFObj(SF2).Qty)
            Next
            Dim FullSupplyCarry As Integer
            FullSupplyCarry = game.Data.SFTypeObj(t).SupplyCarry * Qty
            If nSup > 0 Then
                SupplyAvailable = CInt(Int(game.Data.UnitObj(unr).Supply * (FullSupplyCarry / nSup)))
            End If
            If SupplyAvailable > FullSupplyCarry Then SupplyAvailable = FullSupplyCarry
            'remove
            game.HandyFunctionsObj.RemoveTroops(unr, t, nPeople, Qty, nMove)
            game.Data.UnitObj(unr).Supply -= SupplyAvailable
            ' Nothing is added when all items were lost.
            If nPowerC > 0 Then
                TreatAsOwnPower = False
                ' Transfers within the same HQ chain count as internal: land readiness is scaled
                ' by RuleVar(49) and no staff experience is touched. Staff troops sent to an HQ
                ' and HQ-to-HQ transfers are always treated as external.
                If game.Data.UnitObj(unrT).HQ = game.Data.UnitObj(unr).HQ Or game.Data.UnitObj(unr).HQ = unrT Or game.Data.UnitObj(unrT).HQ = unr Then TreatAsOwnPower = True
                If game.Data.SFTypeObj(t).StaffPts > 0 And game.Data.UnitObj(unrT).IsHQ = True Then TreatAsOwnPower = False 'separate Staff point troops
                If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = True Then TreatAsOwnPower = False
                If TreatAsOwnPower = True Then
                    If SFTheater = 0 Then nRdn = nRdn * game.Data.RuleVar(49)  'transfer does not use rdn rule But transfer to own units in same hex does...
                    game.HandyFunctionsObj.AddTroops3(unrT, t, nPeople, nPowerC, nXP, nRdn, nAP, nMor, UnitSupplyCost, nEntrench, nOffMod, nDefMod, nMove, nEP)
                Else
                    ' External land transfers scale readiness by RuleVar(50) instead.
                    If SFTheater = 0 Then nRdn = nRdn * game.Data.RuleVar(50) 'transfer to other unit in land combat also uses separate rdn rule
                    Dim HQUNr As Integer
                    HQUNr = game.Data.UnitObj(unrT).HQ
                    ' The staff concerned belongs to the target's HQ, or to the target itself when
                    ' it is an HQ; Regim1 first holds that HQ's current staff percent.
                    If game.Data.UnitObj(unrT).IsHQ = True Then HQUNr = unrT
                    If HQUNr > -1 Then
                        Regim1 = game.HandyFunctionsObj.GetStaffPercent(HQUNr, False, 0, 0)
                    End If
                    ' Experience dilution applies only when the regime on turn is not AI.
                    If HQUNr > -1 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                        'determine half the HQ exp faktor
                        fx = 0
                        ' Staff troops joining an HQ lose experience by fx: the full RuleVar(36)
                        ' if the staff stays at or below 100%, nothing if it was already above
                        ' 99%, otherwise a part of RuleVar(36) scaled by how much of the rise lies
                        ' below 100%.
                        If game.Data.SFTypeObj(t).StaffPts > 0 And game.Data.UnitObj(unrT).IsHQ = True Then 'determin if transferred Type is staff troop and trasfer to HQ
                            NewStaffPercent = game.HandyFunctionsObj.GetStaffPercent(HQUNr, False, game.Data.SFTypeObj(t).StaffPts * nPowerC, 0)
                            If NewStaffPercent <= 100 Then
                                fx = game.Data.RuleVar(36)
                            ElseIf Regim1 > 99 Then
                                fx = 0
                            Else
                                'distribute to
                                '100% = 0 and
                                'regime 1 = RuleVar(36)
                                tEntr = (NewStaffPercent - Regim1)
                                ' Example: 80% rising to 120% gives fx = RuleVar(36) x (1 -
                                ' 20/40), half the rule value.
                                MinTroops = (NewStaffPercent - 100)
                                fx = game.Data.RuleVar(36) * (1 - (MinTroops / tEntr))
                            End If
                            ' XP becomes XP x (1 - fx) with random rounding: ceiling, then minus
                            ' one when the draw exceeds the fraction. Example: 50 XP at fx 0.25
                            ' gives 37.5, so 38, dropping to 37 about half the time.
                            Xpa = nXP
                            nXP = (Ceiling(nXP * (1 - fx)))
                            RdnMod = (Xpa * (1 - fx)) Mod 1
                            If RdnMod > 0 Then
                                If DrawMod.RandyNumber.Next(0, 100) / 100 > RdnMod Then nXP -= 1
                                If nXP < 0 Then nXP = 0
                            End If
                        ElseIf game.Data.SFTypeObj(t).StaffPts < 1 Then 'only with combat troops
                            ' For combat troops the HQ's own staff loses experience instead.
                            ' Regim1 now holds the HQ's staff points and ReduAP the power points
                            ' it already commands, and only land types add their PowerPts.
                            Regim1 = game.HandyFunctionsObj.GetStaffPoints(HQUNr)
                            ReduAP = game.HandyFunctionsObj.GetGroupPowerPoints(HQUNr)
                            If game.Data.SFTypeObj(t).Theater = 0 Then
                                SFCap1 = ReduAP + game.Data.SFTypeObj(t).PowerPts * nPowerC
                            Else
                                SFCap1 = ReduAP
                            End If
                            Dim entrTr As Integer
                            ' entrTr is the added power that still fits under the staff points.
                            ' Example: staff 100, power 80 and 30 added give 110, so 30 - 10 = 20
                            ' and fx = 0.2 x RuleVar(36), never above RuleVar(36). If the HQ was
                            ' already over its staff points, entrTr is zero or below and fx stays
                            ' 0.
                            entrTr = SFCap1 - ReduAP
                            If SFCap1 > Regim1 Then entrTr -= SFCap1 - Regim1
                            If entrTr > 0 And Regim1 > 0 Then
                                fx = (entrTr / Regim1) * game.Data.RuleVar(36)
                                If game.Data.RuleVar(36) < fx Then fx = game.Data.RuleVar(36)
                            Else
                                fx = 0
                            End If
                            ' Every staff subformation of the HQ gets the same randomized
                            ' experience cut as above, floored at zero.
                            For SF2 = 0 To game.Data.UnitObj(HQUNr).SFCount
                                SFTypeSource = game.Data.UnitObj(HQUNr).SFList(SF2)
                                If game.Data.SFTypeObj(game.Data.SFObj(SFTypeSource).Type).StaffPts > 0 Then
                                    Xpa = game.Data.SFObj(SFTypeSource).Xp
                                    tEntr = Xpa
                                    Xpa = (Ceiling(Xpa * (1 - fx)))
                                    RdnMod = (tEntr * (1 - fx)) Mod 1
                                    If RdnMod > 0 Then
                                        If DrawMod.RandyNumber.Next(0, 100) / 100 > RdnMod Then Xpa -= 1
                                    End If
                                    If Xpa < 0 Then Xpa = 0
                                    game.Data.SFObj(SFTypeSource).Xp = Xpa
                                End If
                            Next
                        End If

                    End If
                    ' Troops arrive with the possibly reduced XP and the scaled readiness.
                    game.HandyFunctionsObj.AddTroops3(unrT, t, nPeople, nPowerC, nXP, nRdn, nAP, nMor, UnitSupplyCost, nEntrench, nOffMod, nDefMod, nMove, nEP)
                End If
                game.Data.UnitObj(unr).LastAP = -1
                game.Data.UnitObj(unrT).LastAP = -1
                game.Data.UnitObj(unrT).FreeCombatX = -1
                game.Data.UnitObj(unrT).FreeCombatY = -1
                ' The target gets the carried supply in proportion to what arrived; for example 20
                ' supply with 3 of 4 items arriving gives 15, and the rest is gone.
                game.Data.UnitObj(unrT).Supply += SupplyAvailable * (nPowerC / Qty)
            End If
            ' Both hexes get a history entry under the source regime; under fog of war the text
            ' omits the type, count and target name.
            If AddtoHistory = True Then
                game.Data.StepNr += 1
                If game.Data.FOWOn = True Then

                    OutString1 = "Transfer"
                Else
                    OutString1 = "Transferred " & Str(Qty) & "x " & game.Data.SFTypeObj(t).Name & " to " & game.Data.UnitObj(unrT).Name & "."
                End If
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, 2, 0, unr, Nothing, -1, OutString1, -1)
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, game.Data.UnitObj(unr).Regime, 2, 0, unrT, Nothing, -1, OutString1, -1)
            End If
        End If
        ' Transporters are lost only on HQ transport, at the anti-supply percentage of the
        ' weighted cost, and the number lost is left in TransferLostTransports.
        If OwnPower = False Then
            If AntiSupplyAdd > 0 And c > 0 Then    'needed to handle transport loss
                game.EditObj.TransferLostTransports = game.HandyFunctionsObj.DoDestroyTransporters(unr, theater, CInt(c * (AntiSupplyAdd / 100)), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map)
            End If
        End If
        ' The leading HQ pays the weighted cost from the capacity that matches the transport
        ' theater.
        If h > -1 And OwnPower = False Then
            If theater = 0 Then
                game.Data.UnitObj(h).LandCap -= c
            ElseIf theater = 1 Then
                game.Data.UnitObj(h).NavyCap -= c
            ElseIf theater = 2 Then
                game.Data.UnitObj(h).AirCap -= c
            End If
        End If
        tMap = game.Data.UnitObj(unrT).Map
        ' Fuel and regime slot costs apply only when the regime on turn is not AI.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            If OwnPower = True Then
                ' Fuel per item is FuelForMove times a tenth of the movement cost still held in
                ' TempValue, at least FuelForMove when that cost is positive, times Qty. Example:
                ' FuelForMove 4 and cost 25 give 10 each; cost 5 gives 2, raised to 4.
                If game.Data.SFTypeObj(t).FuelForMove > 0 And game.Data.SFTypeObj(t).FuelRegimeVar > -1 Then
                    Dim needFuel2 As Integer
                    needFuel2 = CInt(game.Data.SFTypeObj(t).FuelForMove * (game.EditObj.TempValue(tMap).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) / 10))
                    If game.Data.SFTypeObj(t).FuelForMove > needFuel2 And game.EditObj.TempValue(tMap).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) > 0 Then needFuel2 = game.Data.SFTypeObj(t).FuelForMove
                    needFuel2 = needFuel2 * Qty
                    ' When the regime stock falls short the move still happens and the stock is
                    ' emptied.
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(t).FuelRegimeVar) >= needFuel2 Then
                        game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(t).FuelRegimeVar) -= needFuel2
                        game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(t).FuelRegimeVar) -= needFuel2
                        game.Data.UnitObj(unr).FuelUsedMove += needFuel2
                    Else
                        Dim FuelFromTank As Integer
                        FuelFromTank = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(t).FuelRegimeVar)
                        game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(t).FuelRegimeVar) -= FuelFromTank
                        game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(t).FuelRegimeVar) -= FuelFromTank
                        game.Data.UnitObj(unr).FuelUsedMove += FuelFromTank
                    End If
                End If
            Else
                'minus rp
                If game.Data.RuleVar(852) > 0 And theater = 0 And c > 0 Then
                    Dim costNew As Integer
                    costNew = Max(1, Int(CInt(c / 1000) * game.Data.RuleVar(852)))
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(851))) -= costNew
                End If
                If game.Data.RuleVar(854) > 0 And theater = 1 And c > 0 Then
                    Dim costNew As Integer
                    costNew = Max(1, Int(CInt(c / 1000) * game.Data.RuleVar(854)))
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(853))) -= costNew
                End If
                If game.Data.RuleVar(856) > 0 And theater = 0 And c > 0 Then
                    Dim costNew As Integer
                    costNew = Max(1, Int(CInt(c / 1000) * game.Data.RuleVar(856)))
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(855))) -= costNew
                End If

            End If
        End If
        'adjust max readiness
        game.ProcessingObj.MaxReadinessRule(unrT)
        ' Recomputes the source's remaining carrying capacity from its subformations: land and
        ' naval types add to LandCap and NavyCap, and every type adds RailCap, which then bounds
        ' AirCap. t and Weight are reused here as subformation index and theater.
        For sf = 0 To game.Data.UnitObj(unr).SFCount
            t = game.Data.UnitObj(unr).SFList(sf)
            SFTypeSource = game.Data.SFObj(t).Type
            o = game.Data.SFObj(t).Qty
            Weight = game.Data.SFTypeObj(SFTypeSource).Theater
            If Weight = 0 Then LandCap += game.Data.SFTypeObj(SFTypeSource).Cap * o
            If Weight = 1 Then NavyCap += game.Data.SFTypeObj(SFTypeSource).Cap * o
            RailCap += game.Data.SFTypeObj(SFTypeSource).RailCap * o
        Next sf
        ' Capacities are only lowered to the new totals, never raised, so capacity already spent
        ' stays spent.
        If game.Data.UnitObj(unr).LandCap > LandCap Then game.Data.UnitObj(unr).LandCap = LandCap
        If game.Data.UnitObj(unr).AirCap > RailCap Then game.Data.UnitObj(unr).AirCap = RailCap
        If game.Data.UnitObj(unr).NavyCap > NavyCap Then game.Data.UnitObj(unr).NavyCap = NavyCap
        'refresh recon
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)
        ' When set, RuleVar(843) names an event that is checked after each transfer.
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
        End If
        ' Refreshes the production forecast now that supply and troops have moved.
        LocationProductionPrognosis()
        s.OK = True
        Return s
    End Function


End Class
