' Computes per-hex anti-supply damage for the regime whose turn it is, reads that damage back
' along a path, and answers a few regime and stack queries. DoAntiInfraDammage clears and refills
' each hex's DammageToInfra, DammageVisible and DammagePerRegime. It first marks in tempvar the
' hexes that the current regime's fuelled air SFs can reach, then adds damage from every hostile
' unit with SODoAS set, and air SFs skip the marked hexes. GetAntiSupply follows
' game.EditObj.TempCameFrom from a destination back to a source and turns the summed
' DammageToInfra into a square-root value, so it needs DoAntiInfraDammage to have run and
' TempCameFrom to hold a chain for that source. Every movement pass shares game.EditObj.TempValue,
' which each MakeMovePrediction2 call refills, so each result is scanned before the next call.
Option Strict Off
Option Explicit On

Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Rebuilds anti-supply damage from scratch on each call: every hex's counters are zeroed
    ''' first, so results never pile up across calls. With AdjustCall False it also resets
    ''' StartIntercept on each of the current regime's units from SOInterceptRdnStop. Pass True to
    ''' recompute damage without touching that setting.
    ''' </summary>
    Public Sub DoAntiInfraDammage(Optional ByVal AdjustCall As Boolean = False)
        'Performs DoAntiInfra for all units, must call from an_phase
        Dim mpr As Integer
        Dim DestX As Integer
        Dim DestY As Integer
        Dim destmap As Integer
        Dim speed As Integer
        Dim mp As Integer

        Dim temppos As coordinate
        Dim sf, unr As Integer
        Dim antisup As Integer
        Dim x, y As Integer
        Dim unit As Integer
        Dim code As Integer
        Dim map As Integer
        Dim reg As Integer
        Dim regime As Integer
        Dim slevel As Integer
        Dim tempvar() As MapMatrix2


        ' milreq is indexed by FuelRegimeVar, so those values must lie between 0 and 499.
        Dim milreq(499) As Integer
        Dim reloc As Integer
        Dim T As Integer
        Dim z As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim e As Integer
        Dim G As Integer
        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As Integer
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer
        Dim s As Integer
        Dim terrain As Integer


        ' Make a work variable
        ReDim tempvar(game.Data.MapCounter)
        ' tempvar holds one flag per hex per map. A 1 means the current regime's air SFs can reach
        ' the hex, which later shields it from hostile air anti-supply but not from the other SFs.
        For a = 0 To game.Data.MapCounter
            tempvar(a) = New MapMatrix2(game.Data.MapObj(a).MapWidth, game.Data.MapObj(a).MapHeight)
        Next a

        ' Clears every hex's damage counters for all regimes before the ASOn check, so a game with
        ' anti-supply off shows zero damage everywhere.
        For a = 0 To game.Data.MapCounter
            For b = 0 To game.Data.MapObj(a).MapWidth
                For c = 0 To game.Data.MapObj(a).MapHeight
                    game.Data.MapObj(a).HexObj(b, c).DammageToInfra = 0
                    game.Data.MapObj(a).HexObj(b, c).DammageVisible = 0

                    For d = 0 To game.Data.RegimeCounter
                        game.Data.MapObj(a).HexObj(b, c).DammagePerRegime(d) = 0
                    Next d
                Next c
            Next b
        Next a

        ' The current regime's per-item SASProdLost and its SASSupplyLost are zeroed here; this
        ' method only resets them and never adds to them.
        For p = 0 To game.Data.ItemTypeCounter
            game.Data.RegimeObj(game.Data.Turn).SASProdLost(p) = 0
        Next p
        game.Data.RegimeObj(game.Data.Turn).SASSupplyLost = 0

        ' With anti-supply off the method stops after clearing, so tempvar stays unused and no
        ' StartIntercept is changed.
        If game.Data.ASOn = False Then
            Exit Sub
        End If

        ' Calculate all units antiinfra
        For G = 0 To game.Data.UnitCounter
            ' Only units of the regime whose turn it is, placed on a map (X above -1), can build
            ' the air-cover mask.
            If game.Data.UnitObj(G).Regime = game.Data.Turn And game.Data.UnitObj(G).X > -1 Then

                If AdjustCall = False Then
                    ' If it is not called from adjust stuff then set rdn stop
                    game.Data.UnitObj(G).StartIntercept = game.Data.UnitObj(G).SOInterceptRdnStop
                End If

                If HasUnitAirSF(G, True, True, True) = True Then


                    b = game.Data.UnitObj(G).X
                    c = game.Data.UnitObj(G).Y
                    a = game.Data.UnitObj(G).Map
                    ' A unit on a location that is not an airfield passes this test but keeps d at
                    ' 0, so it gives no cover.
                    If game.Data.MapObj(a).HexObj(b, c).Location > -1 Or game.Data.LandscapeTypeObj(game.Data.MapObj(a).HexObj(b, c).LandscapeType).IsSea = True Then

                        d = 0
                        If game.Data.MapObj(a).HexObj(b, c).Location > -1 Then
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(a).HexObj(b, c).Location).Type).IsAirfield = True Then
                                d = 1
                            End If
                        End If
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(a).HexObj(b, c).LandscapeType).IsSea = True Then
                            d = 1
                        End If

                        ' milreq totals one unit's fuel demand per regime slot and is reset for
                        ' each unit, so the check compares a single unit's need, not the regime's
                        ' total, against the stock. This loop reuses b, so b no longer holds the
                        ' unit's X after it.
                        For b = 0 To 499
                            milreq(b) = 0
                        Next b
                        'FOR EACH stack which has ground force to const/maint this airfield
                        For e = 0 To game.Data.UnitObj(G).SFCount
                            n = game.Data.UnitObj(G).SFList(e)
                            reloc = game.Data.SFObj(n).Type
                            'First aircraft-groundforce
                            If game.Data.SFTypeObj(reloc).Theater = 2 Then
                                If game.Data.SFTypeObj(reloc).BackBench = False Then
                                    r = game.Data.SFTypeObj(reloc).FuelRegimeVar
                                    If r > -1 Then
                                        ' Demand is FuelForAttackDef doubled per unit of quantity.
                                        ' For example, FuelForAttackDef 5 and Qty 4 add 40 to
                                        ' milreq(r), and if the regime's RegimeSlot(r) is 30, d
                                        ' drops to 0.
                                        s = game.Data.SFTypeObj(reloc).FuelForAttackDef * 2 * game.Data.SFObj(n).Qty
                                        milreq(r) = milreq(r) + s
                                        If milreq(r) > game.Data.RegimeObj(game.Data.UnitObj(G).Regime).RegimeSlot(r) Then
                                            d = 0
                                        End If
                                    End If
                                End If
                            End If
                        Next e


                        If d = 1 Then

                            For e = 0 To game.Data.UnitObj(G).SFCount
                                m = game.Data.UnitObj(G).SFList(e)
                                reloc = game.Data.SFObj(m).Type
                                ' Range is readiness times RuleVar(147). SFs with mpr 0 are
                                ' skipped, as are BackBench SFs and those outside Theater 2.
                                mpr = game.Data.SFObj(m).Rdn * game.Data.RuleVar(147)

                                If game.Data.SFTypeObj(reloc).BackBench = False And game.Data.SFTypeObj(reloc).Theater = 2 Then
                                    If mpr > 0 Then


                                        ' MakeMovePrediction2 refills game.EditObj.TempValue for
                                        ' every map, and the scan below reads it before the next
                                        ' call overwrites it.
                                        MakeMovePrediction2(game.Data.UnitObj(G).Regime, game.Data.SFTypeObj(reloc).MoveType, 2, mpr, game.Data.UnitObj(G).X, game.Data.UnitObj(G).Y, game.Data.UnitObj(G).Map, False, False, False, False, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                        ' Make a move prediction


                                        ' Fix all hexes we can move to, so they too become potential score one squares
                                        For DestX = 0 To game.Data.MapCounter
                                            For DestY = 0 To game.Data.MapObj(DestX).MapWidth
                                                For destmap = 0 To game.Data.MapObj(DestX).MapHeight
                                                    ' In these loops DestX walks maps, DestY columns up
                                                    ' to MapWidth and destmap rows up to MapHeight.
                                                    ' Hexes with TempValue below 999 are set to 1, and
                                                    ' marks from all SFs and units are combined and
                                                    ' never cleared within this call.
                                                    If game.EditObj.TempValue(DestX).Value(DestY, destmap) < 999 Then
                                                        tempvar(DestX).Value(DestY, destmap) = 1
                                                    End If
                                                Next destmap
                                            Next DestY
                                        Next DestX

                                    End If
                                End If


                            Next e

                        End If


                    End If


                End If


            End If


        Next G

        ' Calculate all units anti-supply

        For a = 0 To game.Data.MapCounter
            ' Anti-supply pass: the UnitList of every hex is scanned, and a hex with UnitCounter
            ' -1 adds nothing.
            For b = 0 To game.Data.MapObj(a).MapWidth
                For c = 0 To game.Data.MapObj(a).MapHeight
                    For d = 0 To game.Data.MapObj(a).HexObj(b, c).UnitCounter
                        unit = game.Data.MapObj(a).HexObj(b, c).UnitList(d)

                        ' Only units hostile to the current regime, as judged by IsHostileNotSelf,
                        ' that have SODoAS set deal damage. Their damage is booked under their own
                        ' regime in DammagePerRegime.
                        If IsHostileNotSelf(game.Data.Turn, game.Data.UnitObj(unit).Regime) = True And game.Data.UnitObj(unit).SODoAS = True Then

                            ' First deal with aircraft-groundforce
                            If HasUnitAirSF(unit, False, False, False) = True Then

                                ' Air SFs act only while the unit's lowest air readiness exceeds
                                ' its SOInterceptRdnStop. Otherwise its air SFs add nothing, but
                                ' its qualifying Theater 0 and 1 SFs below still do.
                                If GetLowestAirRdn(unit, False) > game.Data.UnitObj(unit).SOInterceptRdnStop Then

                                    For e = 0 To game.Data.UnitObj(unit).SFCount
                                        n = game.Data.UnitObj(unit).SFList(e)
                                        reloc = game.Data.SFObj(n).Type
                                        ' Range scales with readiness: Rdn 80 and AntiSupplyRange
                                        ' 5 give Int(80 * 0.05) = 4.
                                        mpr = Int(game.Data.SFObj(n).Rdn * (game.Data.SFTypeObj(reloc).AntiSupplyRange / 100))

                                        If game.Data.SFTypeObj(reloc).Theater = 2 Then
                                            If game.Data.SFTypeObj(reloc).AntiSupply > 0 Or game.Data.SFTypeObj(reloc).AntiSupplySea > 0 Then
                                                ' The prediction runs for the hostile unit's regime
                                                ' from its own hex with theater 2, so the reachable
                                                ' hexes follow this SF type's air movement.
                                                MakeMovePrediction2(game.Data.UnitObj(unit).Regime, game.Data.SFTypeObj(reloc).MoveType, 2, mpr, game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, game.Data.UnitObj(unit).Map, False, False, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                                ' Make a move prediction

                                                ' Fix all hexes we can move to, so they too become potential score one squares
                                                For DestX = 0 To game.Data.MapCounter
                                                    For DestY = 0 To game.Data.MapObj(DestX).MapWidth
                                                        For destmap = 0 To game.Data.MapObj(DestX).MapHeight
                                                            If game.EditObj.TempValue(DestX).Value(DestY, destmap) < 999 Then
                                                                ' Hexes marked in tempvar are skipped, so the
                                                                ' current regime's air cover fully blocks hostile
                                                                ' air anti-supply there.
                                                                If tempvar(DestX).Value(DestY, destmap) = 0 Then
                                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(DestX).HexObj(DestY, destmap).LandscapeType).IsSea = True Then
                                                                        ' slevel is an Integer, so the product is rounded on
                                                                        ' assignment. For example, AntiSupplySea 10, Qty 3
                                                                        ' and Rdn 50 give 10 * 3 * 0.5 = 15.
                                                                        slevel = game.Data.SFTypeObj(reloc).AntiSupplySea * game.Data.SFObj(n).Qty * (game.Data.SFObj(n).Rdn / 100)
                                                                    Else
                                                                        slevel = game.Data.SFTypeObj(reloc).AntiSupply * game.Data.SFObj(n).Qty * (game.Data.SFObj(n).Rdn / 100)
                                                                    End If


                                                                    ' For a sea target hex, check each of the six
                                                                    ' same-map neighbours. Each one the current regime
                                                                    ' owns, that holds a port location and lies within
                                                                    ' distance 1 of the hostile unit, multiplies slevel
                                                                    ' by RuleVar(303) when that is positive. Two such
                                                                    ' ports apply the factor twice, e.g. 15 * 2 * 2 =
                                                                    ' 60.
                                                                    For z = 1 To 6
                                                                        temppos = HexNeighbourSameMap(DestY, destmap, DestX, z)
                                                                        If temppos.onmap = True Then
                                                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(DestX).HexObj(DestY, destmap).LandscapeType).IsSea = True Then
                                                                                If game.Data.MapObj(DestX).HexObj(temppos.x, temppos.y).Regime = game.Data.Turn Then
                                                                                    If game.Data.MapObj(DestX).HexObj(temppos.x, temppos.y).Location > -1 Then
                                                                                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(DestX).HexObj(temppos.x, temppos.y).Location).Type).IsPort = True Then
                                                                                            If Distance(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, game.Data.UnitObj(unit).Map, temppos.x, temppos.y, temppos.map, 9999) <= 1 Then
                                                                                                If game.Data.RuleVar(303) > 0 Then
                                                                                                    slevel = slevel * game.Data.RuleVar(303)
                                                                                                End If
                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Next z

                                                                    ' Air damage is added to all three counters, so it
                                                                    ' is always visible whatever the fog-of-war setting.
                                                                    game.Data.MapObj(DestX).HexObj(DestY, destmap).DammageToInfra = game.Data.MapObj(DestX).HexObj(DestY, destmap).DammageToInfra + slevel
                                                                    game.Data.MapObj(DestX).HexObj(DestY, destmap).DammageVisible = game.Data.MapObj(DestX).HexObj(DestY, destmap).DammageVisible + slevel
                                                                    game.Data.MapObj(DestX).HexObj(DestY, destmap).DammagePerRegime(game.Data.UnitObj(unit).Regime) = game.Data.MapObj(DestX).HexObj(DestY, destmap).DammagePerRegime(game.Data.UnitObj(unit).Regime) + slevel
                                                                End If
                                                            End If
                                                        Next destmap
                                                    Next DestY
                                                Next DestX

                                            End If

                                        End If


                                    Next e

                                End If
                            End If

                            ' Now for the rest of the units
                            For e = 0 To game.Data.UnitObj(unit).SFCount
                                ' This loop runs over all SFs again, whether or not the air pass
                                ' ran. terrain stays 0 for Theater 2 SFs, so they add nothing
                                ' here.
                                n = game.Data.UnitObj(unit).SFList(e)
                                reloc = game.Data.SFObj(n).Type
                                mpr = Int(game.Data.SFObj(n).Rdn * (game.Data.SFTypeObj(reloc).AntiSupplyRange / 100))
                                terrain = 0
                                ' terrain = 1 picks the SFs that act in this pass: any Theater 0
                                ' SF, or a Theater 1 SF whose unit stands on a sea hex.
                                If game.Data.SFTypeObj(reloc).Theater = 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unit).Map).HexObj(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y).LandscapeType).IsSea = True Then
                                    terrain = 1
                                End If
                                If game.Data.SFTypeObj(reloc).Theater = 0 Then
                                    terrain = 1
                                End If
                                If terrain = 1 Then
                                    If game.Data.SFTypeObj(reloc).AntiSupply > 0 Or game.Data.SFTypeObj(reloc).AntiSupplySea > 0 Then
                                        ' This prediction uses the SF type's own theater and
                                        ' range, starting from the hostile unit's hex.
                                        MakeMovePrediction2(game.Data.UnitObj(unit).Regime, game.Data.SFTypeObj(reloc).MoveType, game.Data.SFTypeObj(reloc).Theater, mpr, game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, game.Data.UnitObj(unit).Map, False, True, False, False, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                        ' Make a move prediction

                                        ' Fix all hexes we can move to, so they too become potential score one squares
                                        For DestX = 0 To game.Data.MapCounter
                                            For DestY = 0 To game.Data.MapObj(DestX).MapWidth
                                                For destmap = 0 To game.Data.MapObj(DestX).MapHeight
                                                    If game.EditObj.TempValue(DestX).Value(DestY, destmap) < 999 Then
                                                        ' Unlike the air pass, tempvar is not checked here,
                                                        ' so air cover does not block these SFs. The Theater
                                                        ' below 2 test always holds for SFs that reach this
                                                        ' point.
                                                        If game.Data.SFTypeObj(reloc).Theater < 2 Then
                                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(DestX).HexObj(DestY, destmap).LandscapeType).IsSea = True Then
                                                                slevel = game.Data.SFTypeObj(reloc).AntiSupplySea * game.Data.SFObj(n).Qty * (game.Data.SFObj(n).Rdn / 100)
                                                            Else
                                                                slevel = game.Data.SFTypeObj(reloc).AntiSupply * game.Data.SFObj(n).Qty * (game.Data.SFObj(n).Rdn / 100)
                                                            End If


                                                            For z = 1 To 6
                                                                ' HexNeighbour can return a hex on another map, so
                                                                ' the port test reads temppos.map rather than DestX.
                                                                temppos = HexNeighbour(DestY, destmap, DestX, z)
                                                                If temppos.onmap = True Then
                                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(DestX).HexObj(DestY, destmap).LandscapeType).IsSea = True Then
                                                                        If game.Data.MapObj(temppos.map).HexObj(temppos.x, temppos.y).Regime = game.Data.Turn Then
                                                                            If game.Data.MapObj(temppos.map).HexObj(temppos.x, temppos.y).Location > -1 Then
                                                                                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(temppos.map).HexObj(temppos.x, temppos.y).Location).Type).IsPort = True Then
                                                                                    If Distance(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, game.Data.UnitObj(unit).Map, temppos.x, temppos.y, temppos.map, 9999) <= 1 Then
                                                                                        If game.Data.RuleVar(303) > 0 Then
                                                                                            slevel = slevel * game.Data.RuleVar(303)
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next z

                                                            ' DammageToInfra and the per-regime share always
                                                            ' grow. DammageVisible grows only for Theater 0 SFs
                                                            ' or with fog of war off, so Theater 1 damage stays
                                                            ' hidden under fog.
                                                            game.Data.MapObj(DestX).HexObj(DestY, destmap).DammageToInfra = game.Data.MapObj(DestX).HexObj(DestY, destmap).DammageToInfra + slevel
                                                            game.Data.MapObj(DestX).HexObj(DestY, destmap).DammagePerRegime(game.Data.UnitObj(unit).Regime) = game.Data.MapObj(DestX).HexObj(DestY, destmap).DammagePerRegime(game.Data.UnitObj(unit).Regime) + slevel
                                                            If game.Data.SFTypeObj(reloc).Theater = 0 Or game.Data.FOWOn = False Then
                                                                game.Data.MapObj(DestX).HexObj(DestY, destmap).DammageVisible = game.Data.MapObj(DestX).HexObj(DestY, destmap).DammageVisible + slevel
                                                            End If


                                                        End If
                                                    End If
                                                Next destmap
                                            Next DestY
                                        Next DestX


                                    End If
                                End If
                            Next e


                        End If

                    Next d
                Next c
            Next b
        Next a

    End Sub

    ''' <summary>
    ''' Returns the PowerPts-weighted average BreakAt of the stack's Theater 0 SFs. SFs whose people
    ''' have BreakAt -1 still add their PowerPts to the divisor, so they pull the result toward 0.
    ''' Example: PowerPts 10 at BreakAt 40 and PowerPts 30 at BreakAt 60 give (400 + 1800) / 40 =
    ''' 55.
    ''' </summary>
    Public Function GetBreakPercent(ByVal unr As Integer) As Integer
        ' returns integer percent value in which the stack breaks at which the stack should stop to improve and start pulling back


        Dim x As Double
        Dim y As Double
        Dim stackgroundsfnr As Integer
        Dim groundsfnr As Integer
        Dim c As Integer
        Dim a As Integer
        Dim b As Integer

        stackgroundsfnr = 0
        b = 0
        For c = 0 To game.Data.UnitObj(unr).SFCount
            groundsfnr = game.Data.UnitObj(unr).SFList(c)
            If game.Data.SFTypeObj(game.Data.SFObj(groundsfnr).Type).Theater = 0 Then
                b = b + game.Data.SFTypeObj(game.Data.SFObj(groundsfnr).Type).PowerPts
                If game.Data.PeopleObj(game.Data.SFObj(groundsfnr).People).BreakAt > -1 Then
                    stackgroundsfnr = stackgroundsfnr + game.Data.PeopleObj(game.Data.SFObj(groundsfnr).People).BreakAt * game.Data.SFTypeObj(game.Data.SFObj(groundsfnr).Type).PowerPts
                End If
            End If
        Next c
        ' Guards the division. The numerator is also 0 in this case, so a stack with no ground
        ' PowerPts returns 0.
        If b = 0 Then b = 1
        ' Int floors the quotient, e.g. 2210 / 40 = 55.25 becomes 55.
        stackgroundsfnr = Int(stackgroundsfnr / b)
        GetBreakPercent = stackgroundsfnr

    End Function

    ''' <summary>
    ''' Counts awake non-AI regimes. A regime is merged into the group counted last when it is that
    ''' group's id or has it as UberRegime, and also, when RuleVar(328) is 1, when it is allied with
    ''' it. Only the most recently counted group is compared, so merging depends on regime order.
    ''' Example: regime 0 human, regime 1 human with UberRegime 0, and regime 2 human with no
    ''' UberRegime give 2 when RuleVar(328) is not 1.
    ''' </summary>
    Public Function GetHumanPlayers() As Integer
        ' returns number of human players left

        Dim b As Integer
        Dim reg As Integer
        Dim lowestuberreg As Integer
        Dim countinguberreg As Integer

        ' lowestuberreg holds the last counted group's id (the regime itself or its UberRegime)
        ' and is -1 before any regime is counted. countinguberreg starts at the Integer default of
        ' 0.
        lowestuberreg = -1
        For reg = 0 To game.Data.RegimeCounter
            If Not (lowestuberreg = reg Or (lowestuberreg > -1 And game.Data.RegimeObj(reg).UberRegime = lowestuberreg)) Then
                    ' When RuleVar(328) is not 1 the alliance test is bypassed, and only the
                    ' UberRegime test above merges regimes.
                    If game.HandyFunctionsObj.IsAlliedOrSelf(lowestuberreg, reg, False) = False Or game.Data.RuleVar(328) <> 1 Then
                        If game.Data.RegimeObj(reg).Sleep = False Then
                            If game.Data.RegimeObj(reg).AI = False Then
                                lowestuberreg = reg
                                If game.Data.RegimeObj(reg).UberRegime > -1 Then
                                    lowestuberreg = game.Data.RegimeObj(reg).UberRegime
                                End If
                                countinguberreg = countinguberreg + 1
                            End If
                        End If
                    End If
            End If
        Next reg

        GetHumanPlayers = countinguberreg

    End Function

    ''' <summary>
    ''' Returns the lowest-numbered awake non-AI regime other than regnr. With several other humans,
    ''' only the first is reported.
    ''' </summary>
    Public Function FindOtherHumanPlayer(ByVal regnr As Integer) As Integer
        ' returns which regime other than regnr is player, returns -1 if none

        Dim Q As Integer

        For Q = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(Q).Sleep = False Then
                If game.Data.RegimeObj(Q).AI = False And Q <> regnr Then
                    FindOtherHumanPlayer = Q
                    Exit Function
                End If
            End If
        Next Q
        FindOtherHumanPlayer = -1

    End Function

    ''' <summary>
    ''' Scans in regime order and returns the first awake AI regime, so with several AI regimes the
    ''' lowest index wins.
    ''' </summary>
    Public Function FindAIPlayer() As Integer
        ' returns which regime is AI, returns -1 if none

        Dim Q As Integer

        For Q = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(Q).Sleep = False Then
                If game.Data.RegimeObj(Q).AI = True Then
                    FindAIPlayer = Q
                    Exit Function
                End If
            End If
        Next Q

        FindAIPlayer = -1

    End Function

    ''' <summary>
    ''' Follows the TempCameFrom chain from the destination back toward the source, summing the
    ''' DammageToInfra of every hex visited except the source itself. It returns the floored square
    ''' root of that sum, capped at 9000, so results run from 0 to 94.
    ''' </summary>
    Public Function GetAntiSupply(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        'returns anti-supply from source coord to destination coord

        Dim ADammage As Integer
        Dim TotalADammage As Integer
        Dim ended As Integer
        Dim b As Integer
        Dim C As Integer
        Dim a As Integer
        Dim prevx As Integer
        Dim prevy As Integer
        Dim prevmap As Integer
        Dim temppos As coordinate

        TotalADammage = 0
        ended = 0
        b = x2
        C = y2
        a = map2
        prevx = -1
        prevy = -1
        prevmap = -1
        Do While ended = 0
            ' The source hex's damage is never added. When source equals destination, the loop
            ' ends on its first pass with 0.
            If b <> x1 Or C <> y1 Or a <> map1 Then
                ADammage = game.Data.MapObj(a).HexObj(b, C).DammageToInfra
                ' If a hex has no on-map predecessor, the walk stops after adding that hex's
                ' damage, giving a partial total.
                temppos = game.EditObj.TempCameFrom(a).Value(b, C)
                If temppos.onmap = True Then
                    prevx = b
                    prevy = C
                    prevmap = a
                    b = temppos.x
                    C = temppos.y
                    a = temppos.map
                Else
                    ' Help fix problems with new start of the game hyperlink, where otherwise GetAntiSupply crashes game.
                    ended = 1
                End If
                TotalADammage = TotalADammage + ADammage
            End If
            If x1 = b And y1 = C And map1 = a Then
                ended = 1
            End If
        Loop

        ' Cap, then square root: a total of 150 gives Int(12.2) = 12, and any total of 9000 or
        ' more gives 94.
        If TotalADammage > 9000 Then TotalADammage = 9000
        TotalADammage = Int(Math.Sqrt(TotalADammage))

        GetAntiSupply = TotalADammage

    End Function

   
End Class
