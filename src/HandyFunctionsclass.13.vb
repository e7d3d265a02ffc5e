Partial Public Class HandyFunctionsclass

    Public Function GetAirCarryCapPts(ByVal unr As Integer) As Integer
        ' Sums AirCarrierCap times Qty over theater 1 subformations only. Example: two such
        ' entries with capacity 3 and qty 2, and capacity 1 and qty 4, give 6 + 4 = 10; other
        ' theaters add nothing, and a unit with no subformations (SFCount -1) returns 0.
        GetAirCarryCapPts = 0
        Dim SFCount As Integer
        Dim SFNAer As Integer
        Dim SFTyp As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For SFCount = 0 To game.Data.UnitObj(unr).SFCount
                SFNAer = game.Data.UnitObj(unr).SFList(SFCount)
                SFTyp = game.Data.SFObj(SFNAer).Type
                If game.Data.SFTypeObj(SFTyp).Theater = 1 Then GetAirCarryCapPts = GetAirCarryCapPts + (game.Data.SFTypeObj(SFTyp).AirCarrierCap * game.Data.SFObj(SFNAer).Qty)
            Next SFCount
        End If
    End Function


    Public Function GetAntiStrucPts(ByVal unr As Integer) As Integer
        ' Unlike the capacity sums, every subformation counts here whatever its theater; the
        ' result is the sum of AntiStrucPts times Qty, or 0 for an empty unit.
        GetAntiStrucPts = 0
        Dim SFCount As Integer
        Dim SFNAer As Integer
        Dim SFTyp As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For SFCount = 0 To game.Data.UnitObj(unr).SFCount
                SFNAer = game.Data.UnitObj(unr).SFList(SFCount)
                SFTyp = game.Data.SFObj(SFNAer).Type
                GetAntiStrucPts = GetAntiStrucPts + (game.Data.SFTypeObj(SFTyp).AntiStrucPts * game.Data.SFObj(SFNAer).Qty)
            Next SFCount
        End If
    End Function


    ''' <summary>
    ''' Returns the position within the unit's own SFList, not the SFObj index, of the first entry
    ''' that matches both the type and the People value, so callers must index SFList with the
    ''' result to reach the subformation.
    ''' </summary>
    Public Function GetUnitSFNr(ByVal unr As Integer, ByVal Sftyp2 As Integer, ByVal ppl As Integer) As Integer
        Dim SFCount As Integer
        Dim SFNAer As Integer
        Dim SFTyp As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For SFCount = 0 To game.Data.UnitObj(unr).SFCount
                SFNAer = game.Data.UnitObj(unr).SFList(SFCount)
                SFTyp = game.Data.SFObj(SFNAer).Type
                If SFTyp = Sftyp2 And ppl = game.Data.SFObj(SFNAer).People Then Return SFCount
            Next SFCount
        End If
        ' Reached when the unit has no subformations or none matches both criteria.
        Return -1
    End Function

    Public Function GetBlowBridgePts(ByVal unr As Integer) As Integer
        GetBlowBridgePts = 0
        Dim SFCount As Integer
        Dim SFNAer As Integer
        Dim SFTyp As Integer
        Dim TempInt As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For SFCount = 0 To game.Data.UnitObj(unr).SFCount
                SFNAer = game.Data.UnitObj(unr).SFList(SFCount)
                SFTyp = game.Data.SFObj(SFNAer).Type
                ' Base points are the type's BlowBridgePts times the quantity, before any EP
                ' scaling.
                TempInt = (game.Data.SFTypeObj(SFTyp).BlowBridgePts * game.Data.SFObj(SFNAer).Qty)
                ' The scaling divides by Qty times the type's EP, so types with EP 0 skip it and
                ' keep the raw points instead of dividing by zero.
                If game.Data.SFTypeObj(SFTyp).EP > 0 Then
                    ' Multiplies by (own EP + Qty*type EP) / (Qty*type EP) with floating-point
                    ' division, then CInt rounds to the nearest even on ties. Example: base 2*3 =
                    ' 6, type EP 5, own EP 15 gives (15+15)/15 = 2, so 12 points; own EP 0 leaves
                    ' the factor at 1.
                    TempInt = CInt(TempInt * ((game.Data.SFObj(SFNAer).EP + (game.Data.SFObj(SFNAer).Qty * game.Data.SFTypeObj(SFTyp).EP)) / (game.Data.SFObj(SFNAer).Qty * game.Data.SFTypeObj(SFTyp).EP)))
                Else
                End If
                GetBlowBridgePts = GetBlowBridgePts + TempInt
            Next SFCount
        End If
    End Function


    Public Function GetAirCarryCapPtsOccupied(ByVal unr As Integer) As Integer
        ' Sums Weight times Qty over theater 2 subformations, the theater HasUnitAirSF counts, so
        ' the result is the weight the unit's air elements carry, to set against
        ' GetAirCarryCapPts.
        GetAirCarryCapPtsOccupied = 0
        Dim SFCount As Integer
        Dim SFNAer As Integer
        Dim SFTyp As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For SFCount = 0 To game.Data.UnitObj(unr).SFCount
                SFNAer = game.Data.UnitObj(unr).SFList(SFCount)
                SFTyp = game.Data.SFObj(SFNAer).Type
                If game.Data.SFTypeObj(SFTyp).Theater = 2 Then GetAirCarryCapPtsOccupied = GetAirCarryCapPtsOccupied + (game.Data.SFTypeObj(SFTyp).Weight * game.Data.SFObj(SFNAer).Qty)
            Next SFCount
        End If
    End Function

    Public Function CanUnitMove(ByVal unr As Integer) As Boolean
        Dim f As Integer = 0
        Dim apMoved As Integer = GetLowestAp(unr, False)
        ' LastAP and LastMove cache the answer keyed only on the unit's lowest AP: if that AP
        ' equals the stored one, the stored answer comes back without any map checks. CanUnitMove2
        ' writes the same two fields, so a cached answer from either function is returned by both.
        If game.Data.UnitObj(unr).LastAP = apMoved Then Return game.Data.UnitObj(unr).LastMove
        ' The cache is reset and rekeyed before any early return, so an off-map unit caches False
        ' for this AP value.
        game.Data.UnitObj(unr).LastMove = False
        game.Data.UnitObj(unr).LastAP = apMoved
        ' X of -1 marks a unit not placed on any map; HexNeighbour would have no hex to start
        ' from.
        If game.Data.UnitObj(unr).X = -1 Then Return False
        Dim neighb As Coordinate
        Dim MoveAPCost As Coordinate
        For f = 1 To HexNeighbourCount(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map)
            neighb = HexNeighbour(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, f)
            If neighb.onmap Then
                Dim ap As Integer = GetLowestAp(unr, False)
                ' The x field of the preview holds the AP cost of stepping into the neighbour; one
                ' affordable neighbour is enough to answer True.
                MoveAPCost = MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, neighb.x, neighb.y, neighb.map, False, False, False, False, False, False, False, False, -1, 0, 0)
                If ap >= (MoveAPCost.x) Then
                    game.Data.UnitObj(unr).LastMove = True
                    Return True
                End If
            End If
        Next f
        ' Fallback for units holding both theater 2 and theater 1 subformations: any AP left in
        ' the reading made by GetLowestAp with True counts as able to move, even when no neighbour
        ' step was affordable.
        If HasUnitAirSF(unr, False, False, False) And HasUnitNavySF(unr) Then ' ships can move or land
            If GetLowestAp(unr, True) > 0 Then
                game.Data.UnitObj(unr).LastMove = True
                Return True
            End If
        End If
        Return False
    End Function


    Public Function CanUnitMove2(ByVal unr As Integer) As Boolean
        Dim f As Integer = 0
        Dim ap As Integer
        ' The lowest AP is read once here and reused inside the loop as the AP to compare against.
        Dim apMoved As Integer = GetLowestAp(unr, False)
        If game.Data.UnitObj(unr).LastAP = apMoved Then Return game.Data.UnitObj(unr).LastMove
        game.Data.UnitObj(unr).LastMove = False
        game.Data.UnitObj(unr).LastAP = apMoved
        ' A FreeCombatX set to a map column counts as able to move at once and caches True without
        ' looking at neighbours or AP.
        If game.Data.UnitObj(unr).FreeCombatX > -1 Then
            game.Data.UnitObj(unr).LastMove = True
            Return True
        End If
        If game.Data.UnitObj(unr).X = -1 Then Return False
        Dim neighb As Coordinate
        Dim MoveAPCost As Coordinate
        For f = 1 To HexNeighbourCount(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map)
            neighb = HexNeighbour(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, f)
            If neighb.onmap Then
                ap = apMoved
                ' Same neighbour test as CanUnitMove but with the eighth and thirteenth preview
                ' flags set True, so the cost is worked out under different preview options and
                ' can differ for the same hex.
                MoveAPCost = MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, neighb.x, neighb.y, neighb.map, True, False, False, False, False, True, False, False, -1, 0, 0)
                If ap >= (MoveAPCost.x) Then
                    game.Data.UnitObj(unr).LastMove = True
                    Return True
                End If
            End If
        Next f
        If HasUnitAirSF(unr, False, False, False) And HasUnitNavySF(unr) Then ' ships can move or land
            If GetLowestAp(unr, True) > 0 Then
                game.Data.UnitObj(unr).LastMove = True
                Return True
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Returns True as soon as any location type, from 0 to LocTypeCounter, passes CanConstructLoc
    ''' at the unit's hex for its regime; the last argument True is passed the same way for each
    ''' type.
    ''' </summary>
    Public Function CanUnitBuild(ByVal unr As Integer) As Boolean
        Dim EP As Integer = (GetUnitEP(unr))
        Dim locnr As Integer = 0

        For locnr = 0 To game.Data.LocTypeCounter
            If CanConstructLoc(locnr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, True) Then Return True
        Next locnr
        Return False
    End Function

    Public Function CanUnitInfra(ByVal unr As Integer) As Boolean
        Dim x As Integer = game.Data.UnitObj(unr).X
        Dim y As Integer = game.Data.UnitObj(unr).Y
        Dim z As Integer = game.Data.UnitObj(unr).Map
        Dim f As Integer
        Dim Neighb As Coordinate
        Dim termtyp As Integer
        Dim MoveAPcost As Coordinate
        Dim APcost As Integer
        Dim LowestAP As Integer
        ' Sides 1 to 6 of the unit's hex; index f-1 addresses the matching side in the hex's
        ' RiverType, Bridge and RoadType arrays.
        For f = 1 To 6
            Neighb = HexNeighbourSameMap(x, y, z, f)
            If Neighb.onmap Then
                ' Only neighbours held by the unit's own regime or an ally count, and their
                ' landscape must allow roads.
                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(z).HexObj(Neighb.x, Neighb.y).Regime, game.Data.UnitObj(unr).Regime, False) Then
                    termtyp = (game.Data.MapObj(z).HexObj(Neighb.x, Neighb.y).LandscapeType)
                    If game.Data.LandscapeTypeObj(termtyp).CanBuildRoad Then
                        ' The tenth flag, set True here, is the one the other movement checks
                        ' leave False; the unit must afford the step with its lowest AP before any
                        ' build is tested.
                        MoveAPcost = MoveApCostPreview(unr, x, y, z, Neighb.x, Neighb.y, Neighb.map, False, False, True, False, False, False, False, False, -1, 0, 0)
                        APcost = MoveAPcost.x
                        LowestAP = GetLowestAp(unr, False)
                        If APcost <= LowestAP Then
                            ' An unbridged river on this side takes priority: the side is then
                            ' only tested for a bridge, never for a road.
                            If game.Data.MapObj(z).HexObj(x, y).RiverType(f - 1) > -1 And Not (game.Data.MapObj(z).HexObj(x, y).Bridge(f - 1)) Then
                                ' Bridge cost is the river type's BridgeCostModifier times the
                                ' EPCost of bridge 0. Example: modifier 2 and EPCost 10 need at
                                ' least 20 unit EP.
                                If ((game.Data.RiverTypeObj(game.Data.MapObj(z).HexObj(x, y).RiverType(f - 1)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost) <= game.HandyFunctionsObj.GetUnitEP(unr)) Then
                                    ' VB Or evaluates both operands, so RegimeSlot is indexed even
                                    ' when RuleVar(822) is -1; Math.Max(0, ...) keeps that index
                                    ' at 0 or above. The slot read belongs to the regime whose
                                    ' turn it is, not necessarily the unit's regime.
                                    If (game.Data.RuleVar(822) = -1 Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(Math.Max(0, game.Data.RuleVar(822)))) >= game.Data.RuleVar(825))) Then
                                        If (CanConstructBridge(unr, x, y, z, f - 1)) Then Return True
                                    End If
                                End If
                            ElseIf game.Data.MapObj(z).HexObj(x, y).RoadType(f - 1) = -1 Then
                                If game.Data.RuleVar(32) > -1 Then
                                    If (game.Data.RuleVar(822) = -1 Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(Math.Max(0, game.Data.RuleVar(822)))) >= game.Data.RuleVar(823))) Then
                                        ' Road cost is the road type's EPCost times the neighbour
                                        ' landscape's RoadCostModifier. Example: EPCost 10 and
                                        ' modifier 1.5 need 15 unit EP.
                                        If (((game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost) * game.Data.LandscapeTypeObj(termtyp).RoadCostModifier) <= game.HandyFunctionsObj.GetUnitEP(unr)) Then Return True
                                    End If
                                End If

                            ElseIf game.Data.RuleVar(820) > -1 And game.Data.MapObj(z).HexObj(x, y).RoadType(f - 1) = game.Data.RuleVar(821) Then
                                If game.Data.RuleVar(820) > -1 Then
                                    If (game.Data.RuleVar(822) = -1 Or (game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(Math.Max(0, game.Data.RuleVar(822)))) >= game.Data.RuleVar(824))) Then
                                        If (((game.Data.RoadTypeObj(CInt(game.Data.RuleVar(820))).EPCost) * game.Data.LandscapeTypeObj(termtyp).RoadCostModifier) <= game.HandyFunctionsObj.GetUnitEP(unr)) Then Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next f
        ' No side offered an affordable bridge, new road or upgrade.
        Return False
    End Function

    Public Function CanUnitIntercept(ByVal unr As Integer, ByVal target As Coordinate, ByVal vsregime As Integer) As Boolean
        Dim TempInt As Integer
        Dim TempInt2 As Integer
        ' Interception stops once the unit's average air readiness falls to or below its
        ' SOInterceptRdnStop level.
        If game.Data.UnitObj(unr).SOInterceptRdnStop >= GetAverageAirRdn(unr, False) Then Return False
        Dim InterceptRdn As Integer
        Dim ThreatUnit As Integer
        Dim ok As Integer
        Dim d As Integer = vsregime
        Dim ro As Integer
        Dim ah As Integer
        Dim v As Integer
        Dim z As Integer
        ok = 1
        ro = game.Data.UnitObj(unr).X
        ah = game.Data.UnitObj(unr).Y
        z = game.Data.UnitObj(unr).Map
        If ro = -1 Then Return False
        ' ok drops to 0 when the unit belongs to the opposing regime itself or has a relation of 1
        ' or more with it, so only units at relation 0 can intercept.
        If game.Data.UnitObj(unr).Regime = (d) Then ok = 0
        ' Units with a PreDef value other than -1 never intercept.
        If game.Data.UnitObj(unr).PreDef > -1 Then Return False
        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeRel(d) >= 1 Then ok = 0
        If ok = 1 Then
            ' Needs at least one non-backbench theater 2 subformation whose readiness exceeds
            ' SOInterceptRdnStop.
            If HasUnitAirSF(unr, True, True, False) Then
                ' The unit's own hex must hold a location or be sea; TempInt2 becomes 1 only for
                ' an airfield location or a sea hex.
                If game.Data.MapObj(z).HexObj(ro, ah).Location > -1 Or game.Data.LandscapeTypeObj((game.Data.MapObj(z).HexObj(ro, ah).LandscapeType)).IsSea Then
                    TempInt2 = 0
                    If game.Data.MapObj(z).HexObj(ro, ah).Location > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(z).HexObj(ro, ah).Location).Type).IsAirfield Then TempInt2 = 1
                    End If
                    If game.Data.LandscapeTypeObj((game.Data.MapObj(z).HexObj(ro, ah).LandscapeType)).IsSea Then TempInt2 = 1
                    ' A sea target holding a unit of another regime overrides the base answer:
                    ' TempInt2 becomes 1 only if that first unit's regime has relation 2 with the
                    ' interceptor's regime and the opposing regime has relation 0 with it. The
                    ' target hex is read on the interceptor's map z.
                    If game.Data.LandscapeTypeObj((game.Data.MapObj(z).HexObj(target.x, target.y).LandscapeType)).IsSea Then
                        If game.Data.MapObj(z).HexObj(target.x, target.y).UnitCounter > -1 Then
                            ThreatUnit = game.Data.MapObj(z).HexObj(target.x, target.y).UnitList(0)
                            If Not game.Data.UnitObj(ThreatUnit).Regime = game.Data.UnitObj(unr).Regime Then
                                TempInt2 = 0
                                If game.Data.RegimeObj(game.Data.UnitObj(ThreatUnit).Regime).RegimeRel((game.Data.UnitObj(unr).Regime)) = 2 Then
                                    If game.Data.RegimeObj(vsregime).RegimeRel(game.Data.UnitObj(unr).Regime) = 0 Then
                                        TempInt2 = 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If TempInt2 = 1 Then

                        ' Range in AP is the lowest air readiness times RuleVar(147), truncated.
                        ' Example: readiness 60 and a rule value of 0.5 give 30.
                        TempInt = CInt(Int(GetLowestAirRdn(unr, True) * game.Data.RuleVar(147)))
                        If TempInt2 = 1 Then
                            If TempInt > 0 Then
                                ' Fills EditObj.TempValue with movement costs from the unit's hex,
                                ' limited by TempInt; the test below depends on this call running
                                ' first.
                                MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, False, True, False, True, TempInt, False, False, False, False, False, True, False, -1)
                                ' The target is reachable when its predicted cost is no more than
                                ' the range worked out above.
                                If TempInt >= game.EditObj.TempValue(target.map).Value(target.x, target.y) Then
                                    ' Readiness is checked again with GetAverageAirRdn(unr, True),
                                    ' which must still exceed the stop level.
                                    If game.HandyFunctionsObj.GetAverageAirRdn(unr, True) > game.Data.UnitObj(unr).SOInterceptRdnStop Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Public Function CanUnitAA(ByVal unr As Integer, ByVal target As Coordinate, ByVal vsregime As Integer) As Boolean
        Dim d As Integer = vsregime
        Dim f As Integer
        Dim v As Integer
        Dim ok As Integer
        Dim aeriel As Integer
        ok = 1
        ' Same regime gating as interception: the unit must not be the opposing regime and must
        ' have relation 0 with it.
        If game.Data.UnitObj(unr).Regime = d Then ok = 0
        If game.Data.UnitObj(unr).PreDef > -1 Then Return False
        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeRel(d) >= 1 Then ok = 0
        If ok = 1 Then
            If game.Data.UnitObj(unr).SFCount > -1 Then
                For v = 0 To game.Data.UnitObj(unr).SFCount
                    aeriel = game.Data.UnitObj(unr).SFList(v)
                    f = game.Data.SFObj(aeriel).Type
                    ' The map check sits inside the loop, so on another map every subformation is
                    ' skipped and the result is False.
                    If game.Data.UnitObj(unr).Map = target.map Then
                        ' Any single subformation whose type's AARange reaches the hex distance is
                        ' enough. Example: AARange 2 covers targets at distance 0, 1 and 2.
                        If game.Data.SFTypeObj(f).AARange >= Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, target.x, target.y, target.map, 9999) Then Return True
                    End If
                Next v
            End If
        End If
        Return False
    End Function


    Public Function HasUnitAirSF(ByVal unr As Integer, Optional ByVal nonbackbench As Boolean = False, Optional ByVal testSOrdn As Boolean = False, Optional ByVal UseInitialSO As Boolean = False) As Boolean
        Dim TypCount As Integer
        Dim f As Integer
        Dim temp As Integer
        Dim AirSFFound As Integer = 0
        Dim v As Integer
        Dim aeriel As Integer
        Dim sftyp As Integer
        Dim TempSO As Integer
        Dim IsFree As Boolean

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For v = 0 To game.Data.UnitObj(unr).SFCount
                aeriel = game.Data.UnitObj(unr).SFList(v)
                sftyp = game.Data.SFObj(aeriel).Type
                ' Without testSOrdn the threshold is -1, so any theater 2 subformation with
                ' readiness 0 or more counts; with it, readiness must exceed StartIntercept or
                ' SOInterceptRdnStop, as UseInitialSO chooses.
                If testSOrdn Then
                    If UseInitialSO Then
                        TempSO = game.Data.UnitObj(unr).StartIntercept
                    Else
                        TempSO = game.Data.UnitObj(unr).SOInterceptRdnStop
                    End If
                Else : TempSO = -1
                End If
                If Not nonbackbench Then
                    If (game.Data.SFTypeObj(sftyp).Theater = 2) Then
                        If game.Data.SFObj(aeriel).Rdn > TempSO Then AirSFFound = 1
                    End If
                Else
                    ' With nonbackbench set, theater 2 types flagged BackBench are ignored.
                    If (game.Data.SFTypeObj(sftyp).Theater = 2) AndAlso Not game.Data.SFTypeObj(sftyp).BackBench Then
                        If game.Data.SFObj(aeriel).Rdn > TempSO Then AirSFFound = 1
                    End If
                End If
            Next v
        End If
        If AirSFFound > 0 Then Return True
        Return False
    End Function

    Public Function HasUnitOnlyParaLandSF(ByVal unr As Integer) As Boolean
        ' Paraland is set to 1 by any subformation that is not a theater 0 type able to paradrop,
        ' and also for an empty unit, so True comes back only when every entry qualifies.
        Dim Paraland As Integer = 0
        Dim TempInt As Integer = 0
        Dim v As Integer
        Dim TempSF, SFNbr, SFTyp As Integer
        Dim TempBool As Boolean
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For v = 0 To game.Data.UnitObj(unr).SFCount
                TempSF = game.Data.UnitObj(unr).SFList(v)
                SFNbr = game.Data.SFObj(TempSF).Type
                TempInt = 0
                If (game.Data.SFTypeObj(SFNbr).Theater = 0) Then
                    TempBool = game.Data.SFTypeObj(SFNbr).CanDoParadrop
                    If TempBool Then TempInt = 1
                End If
                If TempInt = 0 Then Paraland = 1
            Next v
        Else : Paraland = 1
        End If
        If Paraland = 0 Then Return True
        Return False
    End Function

    Public Function HasUnitNavySF(ByVal unr As Integer) As Boolean
        Dim NavySFFound As Integer = 0
        Dim v As Integer
        Dim TempSF As Integer
        Dim SFNbr As Integer
        Dim SFTyp As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For v = 0 To game.Data.UnitObj(unr).SFCount
                TempSF = game.Data.UnitObj(unr).SFList(v)
                SFNbr = game.Data.SFObj(TempSF).Type
                ' Any theater 1 subformation makes the result True; an empty unit gives False.
                If (game.Data.SFTypeObj(SFNbr).Theater = 1) Then NavySFFound = 1
            Next v
        End If
        If NavySFFound > 0 Then Return True
        Return False
    End Function


    Public Function HasUnitAA(ByVal unr As Integer) As Integer
        ' Returns the largest AARange among the unit's subformation types, or -1 when none is 0 or
        ' above.
        Dim TempInt As Integer = -1
        Dim d As Integer
        Dim v As Integer
        Dim aeriel As Integer
        Dim f As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For v = 0 To game.Data.UnitObj(unr).SFCount
                aeriel = game.Data.UnitObj(unr).SFList(v)
                f = game.Data.SFObj(aeriel).Type
                If game.Data.SFTypeObj(f).AARange > TempInt Then TempInt = game.Data.SFTypeObj(f).AARange
                ' A type with a positive AIRoleScore(12) lifts a result still at -1 to 0, so such
                ' a unit reports range 0 instead of none. Example: ranges -1 and -1 with that
                ' score give 0; a later range 3 still replaces it.
                If game.Data.SFTypeObj(f).AIRoleScore(12) > 0 And TempInt = -1 Then TempInt = 0
            Next v
        End If
        If TempInt >= 0 Then Return TempInt
        Return -1
    End Function

    Public Function HasUnitlandSF(ByVal unr As Integer) As Boolean
        Dim Paraland As Integer = 0
        Dim v As Integer
        Dim TempSF, SFNbr, SFTyp As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For v = 0 To game.Data.UnitObj(unr).SFCount
                TempSF = game.Data.UnitObj(unr).SFList(v)
                SFNbr = game.Data.SFObj(TempSF).Type
                ' Any theater 0 subformation makes the result True, whatever the other entries
                ' are.
                If (game.Data.SFTypeObj(SFNbr).Theater = 0) Then Paraland = 1
            Next v
        End If
        If Paraland > 0 Then Return True
        Return False
    End Function



    Public Function HasUnitSFType(ByVal unr As Integer, ByVal typ As Integer) As Boolean
        Dim IsTypePresent As Integer = 0
        Dim v As Integer
        Dim TempSF, SFNbr As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For v = 0 To game.Data.UnitObj(unr).SFCount
                TempSF = game.Data.UnitObj(unr).SFList(v)
                SFNbr = game.Data.SFObj(TempSF).Type
                ' Counts matches but only whether the count is above zero matters; SFNbr holds the
                ' type index here.
                If SFNbr = typ Then IsTypePresent = IsTypePresent + 1
            Next v
        End If
        If IsTypePresent > 0 Then Return True
        Return False
    End Function


    Public Function CanDoArtAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal Prognosis As Boolean) As Boolean
        Dim Distance As Integer
        ' Only units of the regime whose turn it is, and only targets on the unit's own map, can
        ' fire.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).Map = target.map Then
            If Prognosis Then
                ' With Prognosis the distance is measured from the unit's TempX and TempY instead
                ' of its real position. Both branches pass map 0 as the source map.
                Distance = (game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, target.x, target.y, target.map, 9999))
            Else
                Distance = (game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, target.x, target.y, target.map, 9999))
            End If
            ' Distance 0 is the unit's own hex and is never a valid artillery target.
            If Distance > 0 Then
                If Distance <= GetMaxArtRange(unr, 0) Then
                    ' The lowest land-artillery AP for this distance must be at least 10.
                    If Not 10 > (game.HandyFunctionsObj.GetLowestlandartAp(unr, Distance)) Then
                        ' The unit passes if the attack list counter is still below 15 or the unit
                        ' is already in that list, so a full list still accepts its own members.
                        If game.EditObj.TempUnitList.counter < 15 Or game.EditObj.TempUnitList.CheckIfPresent((unr)) Then Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Public Function CanDoSeaArtAttack(ByVal unr As Integer, ByVal target As Coordinate) As Boolean
        Dim Distance As Integer
        If (game.Data.UnitObj(unr).Regime = game.Data.Turn) And (game.Data.UnitObj(unr).Map = target.map) Then
            Distance = (game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, target.x, target.y, target.map, 9999))
            If Distance > 0 Then
                If Distance <= GetMaxArtRange(unr, 1) Then
                    ' The target hex must not be sea; its landscape is read from map 0 whatever
                    ' target.map holds.
                    If Not game.Data.LandscapeTypeObj((game.Data.MapObj(0).HexObj(target.x, target.y).LandscapeType)).IsSea Then
                        If Not 10 > (game.HandyFunctionsObj.GetLowestseaartAp(unr, Distance)) Then
                            If game.EditObj.TempUnitList.counter < 15 Or game.EditObj.TempUnitList.CheckIfPresent(unr) Then Return True
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Public Function CanDoSeaAttack(ByVal unr As Integer, ByVal target As Coordinate) As Boolean
        If (game.Data.UnitObj(unr).Regime = game.Data.Turn) Then
            If (game.HandyFunctionsObj.HasUnitNavySF((unr))) Then
                ' Distance must be 1 or less, and the step into the target must cost no more than
                ' the unit's lowest AP.
                If (game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, target.x, target.y, target.map, 9999)) <= 1 Then
                    If Not (game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, target.x, target.y, target.map, True, False, False, False, False, False, False, False, -1, 0, 0).x > (game.HandyFunctionsObj.GetLowestAp(unr, False))) Then
                        If game.EditObj.TempUnitList.counter < 15 Or game.EditObj.TempUnitList.CheckIfPresent(unr) Then Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Public Function CanDoLandAttack(ByVal unr As Integer, ByVal target As Coordinate) As Boolean
        If (game.Data.UnitObj(unr).Regime = game.Data.Turn) Then
            ' Units holding any theater 2 or theater 1 subformation cannot make this attack; those
            ' use the sea and artillery checks.
            If Not (game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False)) Then
                If Not (game.HandyFunctionsObj.HasUnitNavySF(unr)) Then
                    If (game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, target.x, target.y, target.map, 9999)) <= 1 Then
                        If Not (game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, target.x, target.y, target.map, True, False, False, False, False, False, False, False, -1, 0, 0).x > (game.HandyFunctionsObj.GetLowestAp(unr, False))) Then
                            ' The unit's absolute power points must be at least RuleVar(307).
                            If game.Data.RuleVar(307) <= (game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)) Then
                                If game.EditObj.TempUnitList.counter < 15 Or game.EditObj.TempUnitList.CheckIfPresent(unr) Then Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function


    Public Function CurrentAttackStack() As Integer
        ' Adds GetUnitStackPts for each unit in EditObj.TempUnitList; an empty list (counter -1)
        ' gives 0.
        CurrentAttackStack = 0
        Dim unr As Integer
        Dim v, counter As Integer
        If game.EditObj.TempUnitList.counter > -1 Then
            For v = 0 To game.EditObj.TempUnitList.counter
                unr = game.EditObj.TempUnitList.unr(v)
                CurrentAttackStack = CurrentAttackStack + GetUnitStackPts(unr)
            Next v
        End If
    End Function

    Public Function CurrentAttackStackAir() As Integer
        ' Same walk as CurrentAttackStack but sums GetUnitairStackPts.
        CurrentAttackStackAir = 0
        Dim unr As Integer
        Dim v, counter As Integer
        If game.EditObj.TempUnitList.counter > -1 Then
            For v = 0 To game.EditObj.TempUnitList.counter
                unr = game.EditObj.TempUnitList.unr(v)
                CurrentAttackStackAir = CurrentAttackStackAir + GetUnitairStackPts(unr)
            Next v
        End If
    End Function

    Public Function CurrentAttackStackart() As Integer
        ' Same walk as CurrentAttackStack but sums GetUnitartStackPts.
        CurrentAttackStackart = 0
        Dim unr As Integer
        Dim v, counter As Integer
        If game.EditObj.TempUnitList.counter > -1 Then
            For v = 0 To game.EditObj.TempUnitList.counter
                unr = game.EditObj.TempUnitList.unr(v)
                CurrentAttackStackart = CurrentAttackStackart + GetUnitartStackPts(unr)
            Next v
        End If
    End Function

    Public Function maxAttackStack() As Integer
        ' One counter per hex side of the target, indexes 0 to 5.
        Dim AttStack(5) As Integer
        Dim unr As Integer
        Dim v, f As Integer
        Dim attacker, facing As Integer
        maxAttackStack = 0
        If game.EditObj.TempUnitList.counter > -1 Then
            For v = 0 To game.EditObj.TempUnitList.counter
                unr = game.EditObj.TempUnitList.unr(v)
                ' HexFacing gives the side of the target hex on which the unit stands, 1 to 6;
                ' results of 0 or below add nothing.
                facing = HexFacing(game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map)
                If facing > 0 Then
                    facing = facing - 1
                    AttStack(facing) = (AttStack(facing)) + 1
                End If
            Next v
        End If
        ' Each occupied side adds RuleVar(31) once, however many units stand there. Example:
        ' attackers on 2 sides with RuleVar(31) = 4 give 8.
        For v = 0 To 5
            If AttStack(v) > 0 Then maxAttackStack = CInt(maxAttackStack + game.Data.RuleVar(31))
        Next v
        ' No occupied side still allows one side's worth, and RuleVar(30) sets the floor. Example:
        ' 8 against a floor of 10 becomes 10.
        If maxAttackStack = 0 Then maxAttackStack = CInt(game.Data.RuleVar(31))
        If maxAttackStack < game.Data.RuleVar(30) Then maxAttackStack = CInt(game.Data.RuleVar(30))
    End Function

    Public Function maxAttackStackPrognosis() As Integer
        Dim AttStack(5) As Integer
        Dim unr As Integer
        Dim v, f As Integer
        Dim attacker, facing As Integer
        maxAttackStackPrognosis = 0
        ' Unlike maxAttackStack, a missing TempUnitList returns 0 at once instead of failing.
        If IsNothing(game.EditObj.TempUnitList) Then Return 0
        If game.EditObj.TempUnitList.counter > -1 Then
            For v = 0 To game.EditObj.TempUnitList.counter
                unr = game.EditObj.TempUnitList.unr(v)
                ' Uses each unit's TempX and TempY on map 0, the positions a prognosis works with,
                ' rather than its real position and map.
                facing = HexFacing(game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap, game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0)
                If facing > 0 Then
                    facing = facing - 1
                    AttStack(facing) = (AttStack(facing)) + 1
                End If
            Next v
        End If
        ' Same side counting, RuleVar(31) minimum and RuleVar(30) floor as maxAttackStack.
        For v = 0 To 5
            If AttStack(v) > 0 Then maxAttackStackPrognosis = CInt(maxAttackStackPrognosis + game.Data.RuleVar(31))
        Next v
        If maxAttackStackPrognosis = 0 Then maxAttackStackPrognosis = CInt(game.Data.RuleVar(31))
        If maxAttackStackPrognosis < game.Data.RuleVar(30) Then maxAttackStackPrognosis = CInt(game.Data.RuleVar(30))
    End Function


End Class
