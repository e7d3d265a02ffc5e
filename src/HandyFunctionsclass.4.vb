' Computes this turn's new-design, upgrade, improvement and alteration prices for model-based
' subformation types, turns a number into a letter label, and adds recon and zone-of-control
' points to hexes around a position. All of it reads and writes the shared game.Data state for the
' regime whose turn it is. The two connect functions flood-fill step counts across land or sea
' from a start hex. The recon and ZOC routines call both with a range of 4 and scale a unit's
' rating by rule variables chosen from the step count. CalculateSFDesignCosts clears its temporary
' fields first, so its results reflect only the current call.
Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Fills the Temp fields of every subformation type; a cost of -1 means the action is not on
    ''' offer to the current regime. Each type goes through independent stages: counting existing
    ''' fields of its model family, pricing a new design from a base model, pricing an upgrade,
    ''' pricing an improvement, and testing alteration variants. The stages share the local price
    ''' variable, but each pricing stage resets it from ModelCost before use.
    ''' </summary>
    Public Sub CalculateSFDesignCosts()

        Dim price As Integer
        Dim fieldcount As Integer
        Dim x As Integer
        Dim c As Integer
        Dim ttt As Integer
        Dim v As Integer, w As Integer
        Dim i As Integer
        Dim fieldlistcount As Integer = 0
        Dim r As Integer
        Dim fieldcount2 As Integer

        For x = 0 To game.Data.SFTypeCounter

            ' Every field is reset before any check, so a type that fails all conditions is left
            ' marked as unavailable rather than keeping the previous call's numbers.
            game.Data.SFTypeObj(x).TempUpgradeCost = -1
            game.Data.SFTypeObj(x).TempImproveCost = -1
            game.Data.SFTypeObj(x).TempNewCost = -1
            game.Data.SFTypeObj(x).TempFieldCount = 0
            game.Data.SFTypeObj(x).TempNewLevels = 0
            game.Data.SFTypeObj(x).TempUpgradeLevels = 0
            game.Data.SFTypeObj(x).TempImprovementFields = 0
            game.Data.SFTypeObj(x).TempAlterationCost = -1
            game.Data.SFTypeObj(x).TempAlterationCount = 0
            price = -1

            fieldlistcount = 0

            ' Types with ModelID 0 or below belong to no model family and keep a field count of 0.
            ' The count covers every type sharing this ModelID, including the type itself.
            If game.Data.SFTypeObj(x).ModelID > 0 Then
                For c = 0 To game.Data.SFTypeCounter
                    If game.Data.SFTypeObj(x).ModelID = game.Data.SFTypeObj(c).ModelID Then
                        If game.Data.SFTypeObj(c).ModelItemType > -1 Then
                            ' Each round in which the regime produced the family member's item
                            ' type adds one, regardless of the quantity; production in rounds 2
                            ' and 5 adds 2.
                            For r = 1 To game.Data.Round
                                If game.Data.RegimeObj(game.Data.Turn).SProd(game.Data.SFTypeObj(c).ModelItemType, r) > 0 Then
                                    fieldlistcount = fieldlistcount + 1
                                End If
                            Next r
                        End If
                        ' Also counts each subformation of the current regime's units with PreDef
                        ' -1 whose type is this family member. The comparison is against c, so
                        ' subformations of every sibling type are counted too.
                        For w = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(w).PreDef = -1 And game.Data.UnitObj(w).Regime = game.Data.Turn Then
                                For v = 0 To game.Data.UnitObj(w).SFCount
                                    i = game.Data.UnitObj(w).SFList(v)
                                    If game.Data.SFObj(i).Type = c Then fieldlistcount = fieldlistcount + 1
                                Next v
                            End If
                        Next w
                    End If
                Next c
                ' Only written for family members; other types keep the 0 from the reset.
                game.Data.SFTypeObj(x).TempFieldCount = fieldlistcount
            End If

            ' A base model can be priced as a new design by the regime that owns it or, with
            ' ModelRegime -1, by any regime.
            If game.Data.SFTypeObj(x).ModelIsBase = True Then
                If game.Data.SFTypeObj(x).ModelRegime = -1 Or game.Data.SFTypeObj(x).ModelRegime = game.Data.Turn Then
                    price = game.Data.SFTypeObj(x).ModelCost
                    fieldcount = 0
                    ' Counts first designs (mark 1, version 1) this regime has already derived
                    ' from base model x; each one makes the next design dearer.
                    For c = 0 To game.Data.SFTypeCounter
                        If game.Data.SFTypeObj(c).ModelRegime = game.Data.Turn Then
                            If game.Data.SFTypeObj(c).ModelMark = 1 And game.Data.SFTypeObj(c).ModelVersion = 1 Then
                                If game.Data.SFTypeObj(c).ModelID > 0 Then
                                    If game.Data.SFTypeObj(c).ModelBaseModel = x Then fieldcount = fieldcount + 1
                                End If
                            End If
                        End If
                    Next c

                    ' Repeated multiplication gives ModelCost times ModelCostPerSameModel to the
                    ' power of that count; with cost 100, factor 2 and two existing designs the
                    ' price is 400.
                    For c = 1 To fieldcount
                        price = price * game.Data.SFTypeObj(x).ModelCostPerSameModel
                    Next c

                    fieldcount = 0
                    ' Levels are the unbroken run of researched fields in slots 1 to 9, stopping
                    ' at the first empty (-1) slot or the first field not yet researched. With
                    ' slot 1 researched, slot 2 not and slot 3 researched, the count is 1.
                    For c = 1 To 9
                        ttt = game.Data.SFTypeObj(x).ModelResearch(c)
                        If ttt = -1 Then Exit For
                        If game.Data.RegimeObj(game.Data.Turn).ResField(ttt) = False Then Exit For
                        fieldcount = fieldcount + 1
                    Next c

                    ' The price grows by ModelCostPerLevel once per level; 400 with factor 3 and
                    ' two levels gives 3600.
                    For c = 1 To fieldcount
                        price = price * game.Data.SFTypeObj(x).ModelCostPerLevel
                    Next

                    game.Data.SFTypeObj(x).TempNewLevels = fieldcount

                    ' Slot 0 and ModelExtraResearch are prerequisites rather than levels; if
                    ' either is set and not researched, the design is refused, overriding the
                    ' price worked out above.
                    If game.Data.SFTypeObj(x).ModelResearch(0) > -1 Then If game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.SFTypeObj(x).ModelResearch(0)) = False Then price = -1
                    If game.Data.SFTypeObj(x).ModelExtraResearch > -1 Then If game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.SFTypeObj(x).ModelExtraResearch) = False Then price = -1

                    game.Data.SFTypeObj(x).TempNewCost = price

                End If
            Else
                ' Upgrade pricing only applies to derived designs owned by the current regime.
                If game.Data.SFTypeObj(x).ModelIsBase = False And game.Data.SFTypeObj(x).ModelRegime = game.Data.Turn Then
                    If game.Data.SFTypeObj(x).ModelID > 0 Then
                        price = game.Data.SFTypeObj(x).ModelCost
                        fieldcount = 0
                        fieldcount = 0
                        For c = 1 To 9
                            ttt = game.Data.SFTypeObj(x).ModelResearch(c)
                            If ttt = -1 Then Exit For
                            If game.Data.RegimeObj(game.Data.Turn).ResField(ttt) = False Then Exit For
                            fieldcount = fieldcount + 1
                        Next c

                        For c = 1 To fieldcount
                            price = price * game.Data.SFTypeObj(x).ModelCostPerLevel
                        Next

                        ' Upgrade levels are researched levels beyond the design's current
                        ' ModelLevel; 3 researched against ModelLevel 2 gives 1, yet the price
                        ' above was scaled by all 3 levels.
                        game.Data.SFTypeObj(x).TempUpgradeLevels = fieldcount - game.Data.SFTypeObj(x).ModelLevel


                        If game.Data.SFTypeObj(x).TempUpgradeLevels < 1 Then price = -1
                        If game.Data.SFTypeObj(x).ModelAllowUpgrade = False Then price = -1
                        ' Only the highest mark within a model family may be upgraded; any sibling
                        ' with a greater ModelMark blocks it.
                        For c = 0 To game.Data.SFTypeCounter
                            If x <> c And game.Data.SFTypeObj(x).ModelID = game.Data.SFTypeObj(c).ModelID Then
                                If game.Data.SFTypeObj(c).ModelMark > game.Data.SFTypeObj(x).ModelMark Then price = -1
                            End If
                        Next c


                        If game.Data.SFTypeObj(x).ModelResearch(0) > -1 Then If game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.SFTypeObj(x).ModelResearch(0)) = False Then price = -1
                        If game.Data.SFTypeObj(x).ModelExtraResearch > -1 Then If game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.SFTypeObj(x).ModelExtraResearch) = False Then price = -1


                        ' Stored even when blocked; TempUpgradeLevels keeps its computed value
                        ' either way.
                        game.Data.SFTypeObj(x).TempUpgradeCost = price
                    End If
                End If
            End If


            ' Unlike the upgrade branch, this branch has no ownership test, so any non-base type
            ' allowing improvements gets a price.
            If game.Data.SFTypeObj(x).ModelIsBase = False And game.Data.SFTypeObj(x).ModelAllowImprovements = True Then
                If game.Data.SFTypeObj(x).ModelID > 0 Then
                    price = game.Data.SFTypeObj(x).ModelCost
                    fieldcount = 0
                    ' Counts other types of the current regime sharing this type's base model,
                    ' mark and ModelID; each one multiplies the price by ModelCostPerSameModel, as
                    ' for new designs.
                    For c = 0 To game.Data.SFTypeCounter
                        If game.Data.SFTypeObj(c).ModelRegime = game.Data.Turn Then
                            If game.Data.SFTypeObj(c).ModelBaseModel = game.Data.SFTypeObj(x).ModelBaseModel Then
                                If game.Data.SFTypeObj(c).ModelMark = game.Data.SFTypeObj(x).ModelMark And x <> c Then
                                    If game.Data.SFTypeObj(x).ModelID = game.Data.SFTypeObj(c).ModelID Then fieldcount = fieldcount + 1
                                End If
                            End If
                        End If
                    Next c

                    For c = 1 To fieldcount
                        price = price * game.Data.SFTypeObj(x).ModelCostPerSameModel
                    Next c

                    ttt = 0
                    fieldcount2 = 0
                    If game.Data.SFTypeObj(x).ModelAllowImprovements = True Then
                        ' A research field counts as an improvement when ModelLastState is 0 for
                        ' it, the design has an improvement event for it, and the regime now has
                        ' it. ModelLastState and ModelImproveEvent must hold at least
                        ' ResearchCounter+1 entries.
                        For c = 0 To game.Data.ResearchCounter
                            If game.Data.SFTypeObj(x).ModelLastState(c) = 0 And game.Data.SFTypeObj(x).ModelImproveEvent(c) > 0 Then
                                If game.Data.RegimeObj(game.Data.Turn).ResField(c) = True Then fieldcount2 = fieldcount2 + 1
                            End If
                        Next c
                    End If

                    ' Stored before the blocking checks, so it stays set even when the improvement
                    ' cost ends as -1.
                    game.Data.SFTypeObj(x).TempImprovementFields = fieldcount2

                    ' ModelImproveCostMod is applied once, however many fields are improvable; the
                    ' count does not scale the price.
                    If fieldcount2 > 0 Then
                        price = price * game.Data.SFTypeObj(x).ModelImproveCostMod
                        ' Only the newest version of a given mark can be improved; a sibling with
                        ' the same mark and a higher ModelVersion blocks it.
                        For c = 0 To game.Data.SFTypeCounter
                            If x <> c And game.Data.SFTypeObj(x).ModelID = game.Data.SFTypeObj(c).ModelID Then
                                If game.Data.SFTypeObj(c).ModelMark = game.Data.SFTypeObj(x).ModelMark Then
                                    If game.Data.SFTypeObj(c).ModelVersion > game.Data.SFTypeObj(x).ModelVersion Then price = -1
                                End If
                            End If
                        Next c
                    Else
                        price = -1
                    End If

                    game.Data.SFTypeObj(x).TempImproveCost = price

                End If
            End If

            If game.Data.SFTypeObj(x).ModelVariantCounter > -1 Then

                ' ReDim clears TempAlterationPossible to False for every variant before the checks
                ' run.
                ReDim game.Data.SFTypeObj(x).TempAlterationPossible(game.Data.SFTypeObj(x).ModelVariantCounter)
                ' Variants are only tested for the regime that owns the type; for other regimes
                ' every entry stays False and the count stays 0.
                For c = 0 To game.Data.SFTypeObj(x).ModelVariantCounter
                    If game.Data.SFTypeObj(x).ModelVariantCheck(c) > 0 Then
                        If game.Data.SFTypeObj(x).ModelRegime = game.Data.Turn Then
                            ' The event reports its result through game.EditObj.AreaX, so it is
                            ' set to -1 first; without this, a 1 left by an earlier check would
                            ' mark this variant as possible.
                            game.EditObj.AreaX = -1
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(x).ModelVariantCheck(c), -1, -1, -1, -1, x, -1, -1, -1)
                            If game.EditObj.AreaX = 1 Then
                                ' TempAlterationCost works as a flag: it becomes 1 once any
                                ' variant passes, and TempAlterationCount holds how many did.
                                game.Data.SFTypeObj(x).TempAlterationCost = 1
                                game.Data.SFTypeObj(x).TempAlterationCount = game.Data.SFTypeObj(x).TempAlterationCount + 1
                                game.Data.SFTypeObj(x).TempAlterationPossible(c) = True
                            End If
                        End If
                    End If
                Next c
            End If
        Next x

    End Sub

    ''' <summary>
    ''' Maps 1 to 16 to the letters a to p; larger numbers become "p" followed by the excess, so 18
    ''' gives "p2". Trim removes the leading space that Str puts before positive numbers. With no As
    ''' clause the result is an Object, and for 0 or negatives no branch assigns it, so Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetAlphabetLetter(nr As Integer)
        If nr = 1 Then
            GetAlphabetLetter = "a"
        ElseIf nr = 2 Then
            GetAlphabetLetter = "b"
        ElseIf nr = 3 Then
            GetAlphabetLetter = "c"
        ElseIf nr = 4 Then
            GetAlphabetLetter = "d"
        ElseIf nr = 5 Then
            GetAlphabetLetter = "e"
        ElseIf nr = 6 Then
            GetAlphabetLetter = "f"
        ElseIf nr = 7 Then
            GetAlphabetLetter = "g"
        ElseIf nr = 8 Then
            GetAlphabetLetter = "h"
        ElseIf nr = 9 Then
            GetAlphabetLetter = "i"
        ElseIf nr = 10 Then
            GetAlphabetLetter = "j"
        ElseIf nr = 11 Then
            GetAlphabetLetter = "k"
        ElseIf nr = 12 Then
            GetAlphabetLetter = "l"
        ElseIf nr = 13 Then
            GetAlphabetLetter = "m"
        ElseIf nr = 14 Then
            GetAlphabetLetter = "n"
        ElseIf nr = 15 Then
            GetAlphabetLetter = "o"
        ElseIf nr = 16 Then
            GetAlphabetLetter = "p"
        ElseIf nr > 16 Then
            GetAlphabetLetter = "p" & Trim(Str(nr - 16))
        End If
    End Function

    ''' <summary>
    ''' Adds unit unr's recon for regime regnr to every hex in an 11 by 11 box of columns and rows
    ''' around (x, y), and records what the regime can see there. Whether the origin hex is sea
    ''' picks the sea or land step counts and the sea or land recon rating. Points accumulate on top
    ''' of whatever ReconPts already hold.
    ''' </summary>
    Public Sub SetOnlyReconAround(x As Integer, y As Integer, map As Integer, regnr As Integer, unr As Integer)
        Dim i As Integer, i2 As Integer, i3 As Integer, x2 As Integer, y2 As Integer, x3 As Integer, y3 As Integer, dist As Integer
        Dim seen(,) As Integer, dummy As Integer, recon As Integer

        ReDim seen(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
        ' Both matrices are built with a range of 4, so step counts stay between 0 and 4 even
        ' though the box reaches 5 columns and rows out.
        Dim m As MapMatrix = checklandconnect(x, y, map, 4, True)
        Dim m2 As MapMatrix = checkseaconnect(x, y, map, 4, True)

        For x2 = x - 5 To x + 5
            x3 = x2
            ' On a looping map columns wrap: with MapWidth 99, column -2 becomes 98 and column 101
            ' becomes 1. On other maps, out-of-range columns are skipped by the next test.
            If game.Data.MapObj(map).MapLoop = True And x3 < 0 Then x3 = game.Data.MapObj(map).MapWidth + x3 + 1
            If game.Data.MapObj(map).MapLoop = True And x3 > game.Data.MapObj(map).MapWidth Then x3 = x3 - game.Data.MapObj(map).MapWidth - 1
            If x3 >= 0 And x3 <= game.Data.MapObj(map).MapWidth Then
                For y2 = y - 5 To y + 5
                    If y2 >= 0 And y2 <= game.Data.MapObj(map).MapHeight Then
                        i3 = 0
                        i = 0
                        i2 = 0

                        dist = Distance(x, y, map, x3, y2, map, 9999)

                        If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea = True Then
                            ' Step counts 1 to 4 select RuleVar(11) to RuleVar(14) as the
                            ' multiplier; the origin hex itself (step 0) uses RuleVar(11) like its
                            ' neighbours, and unreached hexes (-1) get nothing. Recon 10 at step 3
                            ' adds 10 times RuleVar(13).
                            If m2.TempValue(x3, y2) > 0 And m2.TempValue(x3, y2) <= 4 Then
                                i2 = GetUnitRecon(unr, 1, False) * game.Data.RuleVar(10 + m2.TempValue(x3, y2))
                            Else
                                If m2.TempValue(x3, y2) = 0 Then i2 = GetUnitRecon(unr, 1, False) * game.Data.RuleVar(11)
                            End If
                        Else
                            If m.TempValue(x3, y2) > 0 And m.TempValue(x3, y2) <= 4 Then
                                i2 = GetUnitRecon(unr, 0, False) * game.Data.RuleVar(10 + m.TempValue(x3, y2))
                            Else
                                If m.TempValue(x3, y2) = 0 Then i2 = GetUnitRecon(unr, 0, False) * game.Data.RuleVar(11)
                            End If
                        End If

                        ' When the regime owns the origin hex, that hex and its neighbours are
                        ' raised to at least RuleVar(8) points before the unit's recon is added.
                        If dist <= 1 And game.Data.MapObj(map).HexObj(x, y).Regime = regnr Then
                            If game.Data.MapObj(map).HexObj(x3, y2).ReconPts(regnr) < game.Data.RuleVar(8) Then game.Data.MapObj(map).HexObj(x3, y2).ReconPts(regnr) = game.Data.RuleVar(8)
                        End If

                        If i2 > 0 Then game.Data.MapObj(map).HexObj(x3, y2).ReconPts(regnr) = game.Data.MapObj(map).HexObj(x3, y2).ReconPts(regnr) + i2

                        ' Only for the regime whose turn it is: MaxRecon keeps the highest recon
                        ' any pass gave the hex, and every other regime allied with the current
                        ' one is lifted to that level, so allies share the current player's sight.
                        If regnr = game.Data.Turn Then
                            If game.Data.MapObj(map).HexObj(x3, y2).ReconPts(regnr) > game.Data.MapObj(map).HexObj(x3, y2).MaxRecon Then
                                game.Data.MapObj(map).HexObj(x3, y2).MaxRecon = game.Data.MapObj(map).HexObj(x3, y2).ReconPts(regnr)
                                For i = 0 To game.Data.RegimeCounter
                                    If i <> regnr Then
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(i, game.Data.Turn, True) = True Then
                                            If game.Data.MapObj(map).HexObj(x3, y2).MaxRecon > game.Data.MapObj(map).HexObj(x3, y2).ReconPts(i) Then game.Data.MapObj(map).HexObj(x3, y2).ReconPts(i) = game.Data.MapObj(map).HexObj(x3, y2).MaxRecon
                                        End If
                                    End If
                                Next i
                            End If
                        End If

                        ' A hex with at least 1 point is marked as seen now; with shroud off, its
                        ' last known landscape, sprite and owner are recorded even without points.
                        If game.Data.MapObj(map).HexObj(x3, y2).ReconPts(regnr) >= 1 Or game.Data.ShrowdOn = False Then
                            If game.Data.MapObj(map).HexObj(x3, y2).ReconPts(regnr) >= 1 Then game.Data.MapObj(map).HexObj(x3, y2).SeeNow(regnr) = 1
                            game.Data.MapObj(map).HexObj(x3, y2).LastLT(regnr) = game.Data.MapObj(map).HexObj(x3, y2).LandscapeType
                            game.Data.MapObj(map).HexObj(x3, y2).LastSpr(regnr) = game.Data.MapObj(map).HexObj(x3, y2).SpriteNr
                            game.Data.MapObj(map).HexObj(x3, y2).LastReg(regnr) = game.Data.MapObj(map).HexObj(x3, y2).Regime
                        End If

                    End If
                Next y2
            End If
        Next x2

    End Sub

    ''' <summary>
    ''' Adds unit unr's zone of control to ZOCPts for regime regnr over the same 11 by 11 box. Only
    ''' a land origin spreads ZOC, following land step counts with multipliers RuleVar(21) to
    ''' RuleVar(24); from a sea hex, every hex gets 0 added.
    ''' </summary>
    Public Sub SetOnlyZOCAround(x As Integer, y As Integer, map As Integer, regnr As Integer, unr As Integer)
        Dim i As Integer, i2 As Integer, i3 As Integer, x2 As Integer, y2 As Integer, x3 As Integer, y3 As Integer, dist As Integer
        Dim seen(,) As Integer, dummy As Integer, recon As Integer

        ReDim seen(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
        Dim m As MapMatrix = checklandconnect(x, y, map, 4, True)
        Dim m2 As MapMatrix = checkseaconnect(x, y, map, 4, True)

        For x2 = x - 5 To x + 5
            x3 = x2
            If game.Data.MapObj(map).MapLoop = True And x3 < 0 Then x3 = game.Data.MapObj(map).MapWidth + x3 + 1
            If game.Data.MapObj(map).MapLoop = True And x3 > game.Data.MapObj(map).MapWidth Then x3 = x3 - game.Data.MapObj(map).MapWidth - 1
            If x3 >= 0 And x3 <= game.Data.MapObj(map).MapWidth Then
                For y2 = y - 5 To y + 5
                    If y2 >= 0 And y2 <= game.Data.MapObj(map).MapHeight Then
                        i3 = 0
                        i = 0
                        i2 = 0

                        dist = Distance(x, y, map, x3, y2, map, 9999)

                        If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea = True Then
                        Else
                            ' Step 0 and step 1 both use RuleVar(21); unreached hexes add nothing.
                            If m.TempValue(x3, y2) > 0 And m.TempValue(x3, y2) <= 4 Then i = i + (GetUnitZOC(unr) * game.Data.RuleVar(20 + m.TempValue(x3, y2)))
                            If m.TempValue(x3, y2) = 0 Then i = i + (GetUnitZOC(unr) * game.Data.RuleVar(21))
                        End If

                        game.Data.MapObj(map).HexObj(x3, y2).ZOCPts(regnr) = game.Data.MapObj(map).HexObj(x3, y2).ZOCPts(regnr) + i
                    End If
                Next y2
            End If
        Next x2

    End Sub

    ''' <summary>
    ''' Returns a matrix of land step counts from (x1, y1): 0 at the start, n for a land hex
    ''' reachable in n steps over land, and -1, which the fill treats as unreached, elsewhere. The
    ''' start hex is 0 even if it is sea.
    ''' </summary>
    Public Function checklandconnect(x1 As Integer, y1 As Integer, map As Integer, maxdist As Integer, plusone As Boolean) As MapMatrix
        Dim dist As Integer, nb As Integer
        Dim x As Integer, y As Integer, n As Coordinate
        Dim m As New MapMatrix(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)

        m.TempValue(x1, y1) = 0

        ' Each pass scans a box wide enough for maxdist steps and expands only hexes at the
        ' current step, so every hex gets the smallest step count at which land reaches it, up to
        ' maxdist. Neighbours come from HexNeighbour, which handles wrap and flags off-map hexes.
        For dist = 0 To maxdist - 1
            For x = x1 - (maxdist + 1) To x1 + (maxdist + 1)
                Dim x3 = x
                If game.Data.MapObj(map).MapLoop = True And x3 < 0 Then x3 = game.Data.MapObj(map).MapWidth + x3 + 1
                If game.Data.MapObj(map).MapLoop = True And x3 > game.Data.MapObj(map).MapWidth Then x3 = x3 - game.Data.MapObj(map).MapWidth - 1
                If x3 >= 0 And x3 <= game.Data.MapObj(map).MapWidth Then

                    For y = y1 - (maxdist + 1) To y1 + (maxdist + 1)
                        If y >= 0 And y <= game.Data.MapObj(map).MapHeight Then
                            If m.TempValue(x3, y) = dist Then
                                For nb = 1 To 6
                                    n = HexNeighbour(x3, y, map, nb)
                                    If n.onmap = True Then
                                        If m.TempValue(n.x, n.y) = -1 Then
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(n.x, n.y).LandscapeType).IsSea = False Then m.TempValue(n.x, n.y) = dist + 1
                                        End If
                                    End If
                                Next nb
                            End If
                        End If
                    Next y
                End If
            Next x
        Next dist

        ' With plusone, land hexes below maxdist also label adjacent sea hexes one step further
        ' when that beats their current count; a coast reached in 2 steps gives the sea next to it
        ' 3. Sea hexes labelled here are not expanded further.
        If plusone = True Then
            For x = x1 - (maxdist + 1) To x1 + (maxdist + 2)
                Dim x3 = x
                If game.Data.MapObj(map).MapLoop = True And x3 < 0 Then x3 = game.Data.MapObj(map).MapWidth + x3 + 1
                If game.Data.MapObj(map).MapLoop = True And x3 > game.Data.MapObj(map).MapWidth Then x3 = x3 - game.Data.MapObj(map).MapWidth - 1
                If x3 >= 0 And x3 <= game.Data.MapObj(map).MapWidth Then

                    For y = y1 - (maxdist + 1) To y1 + (maxdist + 1)
                        If y >= 0 And y <= game.Data.MapObj(map).MapHeight Then
                            If m.TempValue(x3, y) > -1 And m.TempValue(x3, y) < maxdist Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x3, y).LandscapeType).IsSea = False Then
                                    For nb = 1 To 6
                                        n = HexNeighbour(x3, y, map, nb)
                                        If n.onmap = True Then
                                            If m.TempValue(n.x, n.y) = -1 Or m.TempValue(n.x, n.y) > m.TempValue(x3, y) + 1 Then
                                                If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(n.x, n.y).LandscapeType).IsSea = True Then m.TempValue(n.x, n.y) = m.TempValue(x3, y) + 1
                                            End If
                                        End If
                                    Next nb
                                End If
                            End If
                        End If
                    Next y
                End If
            Next x
        End If

        checklandconnect = m

    End Function

    ''' <summary>
    ''' Works like checklandconnect with land and sea swapped: counts steps across sea hexes, and
    ''' with plusone lets sea hexes below maxdist label adjacent land hexes one step further.
    ''' </summary>
    Public Function checkseaconnect(x1 As Integer, y1 As Integer, map As Integer, maxdist As Integer, plusone As Boolean) As MapMatrix
        Dim dist As Integer, nb As Integer
        Dim x As Integer, y As Integer, n As Coordinate
        Dim m As New MapMatrix(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)

        m.TempValue(x1, y1) = 0

        For dist = 0 To maxdist - 1
            For x = x1 - (maxdist + 1) To x1 + (maxdist + 1)
                Dim x3 = x
                If game.Data.MapObj(map).MapLoop = True And x3 < 0 Then x3 = game.Data.MapObj(map).MapWidth + x3 + 1
                If game.Data.MapObj(map).MapLoop = True And x3 > game.Data.MapObj(map).MapWidth Then x3 = x3 - game.Data.MapObj(map).MapWidth - 1
                If x3 >= 0 And x3 <= game.Data.MapObj(map).MapWidth Then

                    For y = y1 - (maxdist + 1) To y1 + (maxdist + 1)
                        If y >= 0 And y <= game.Data.MapObj(map).MapHeight Then
                            If m.TempValue(x3, y) = dist Then
                                For nb = 1 To 6
                                    n = HexNeighbour(x3, y, map, nb)
                                    If n.onmap = True Then
                                        If m.TempValue(n.x, n.y) = -1 Then
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(n.x, n.y).LandscapeType).IsSea = True Then m.TempValue(n.x, n.y) = dist + 1
                                        End If
                                    End If
                                Next nb
                            End If
                        End If
                    Next y
                End If
            Next x
        Next dist

        If plusone = True Then
            For x = x1 - (maxdist + 1) To x1 + (maxdist + 2)
                Dim x3 = x
                If game.Data.MapObj(map).MapLoop = True And x3 < 0 Then x3 = game.Data.MapObj(map).MapWidth + x3 + 1
                If game.Data.MapObj(map).MapLoop = True And x3 > game.Data.MapObj(map).MapWidth Then x3 = x3 - game.Data.MapObj(map).MapWidth - 1
                If x3 >= 0 And x3 <= game.Data.MapObj(map).MapWidth Then

                    For y = y1 - (maxdist + 1) To y1 + (maxdist + 1)
                        If y >= 0 And y <= game.Data.MapObj(map).MapHeight Then
                            If m.TempValue(x3, y) > -1 And m.TempValue(x3, y) < maxdist Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x3, y).LandscapeType).IsSea = True Then
                                    For nb = 1 To 6
                                        n = HexNeighbour(x3, y, map, nb)
                                        If n.onmap = True Then
                                            If m.TempValue(n.x, n.y) = -1 Or m.TempValue(n.x, n.y) > m.TempValue(x3, y) + 1 Then
                                                If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(n.x, n.y).LandscapeType).IsSea = False Then m.TempValue(n.x, n.y) = m.TempValue(x3, y) + 1
                                            End If
                                        End If
                                    Next nb
                                End If
                            End If
                        End If
                    Next y
                End If
            Next x
        End If

        checkseaconnect = m

    End Function

End Class
