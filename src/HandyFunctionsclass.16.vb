' Applies hex-level game rules and edits the map in the shared game state: it damages a hex's
' location and bridges, tests hexsides for bridges, rivers and roads, scores a concentric attack,
' counts HQ subordinates, and widens or narrows the selected map. The concentric path runs from
' GetConcentricBonus2 (or its Prognosis variant) through GetHQsInUnitList into GetConcentricBonus,
' all reading game.EditObj.TempUnitList and the order target. Map resizing works on
' game.EditObj.MapSelected; AddXToMapLeft calls AddXToMap first and then shifts columns. Both
' resize paths rebuild every regime's per-map history and AI matrices for all maps.
' DoStrucPtsDammage reports its outcome through game.EditObj.CombatOneSentence.
Option Strict Off
Option Explicit On
Partial Public Class HandyFunctionsclass
	
    ''' <summary>
    ''' Splits dam between the hex's location (if its type is not Invincible) and its bridges, each
    ''' counting as one field, so dam 100 on a hex with both gives 50 to each. onlytown limits
    ''' damage to the location, and both (the default) damages location and bridges. The outcome
    ''' text is rebuilt from empty in game.EditObj.CombatOneSentence.
    ''' </summary>
    Public Sub DoStrucPtsDammage(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dam As Integer, Optional ByVal onlytown As Boolean = False, Optional ByVal both As Boolean = True)
		Dim bridgenr, bridgecost, randomdam, dam2, dam3, destpoint As Integer
		Dim tempsng As Single
        Dim h As Integer
        Dim ii As Integer

        'bridgenr: one field dmg to one bridge nr, dam: total dam spread over bridgenr

		Dim NrOfFields, direc As Integer

        ' A positive RuleVar(305) overrides the caller's flags, so only the location can be
        ' damaged.
        If game.Data.RuleVar(305) > 0 Then
            onlytown = True
            both = False
        End If

        Dim location As Integer
        Dim loctype As Integer

        ' This first pass only counts fields; a location counts when present and its type is not
        ' Invincible.
        If onlytown Or both Then
            'loc decides?
            If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
                location = game.Data.MapObj(map).HexObj(x, y).Location
                loctype = game.Data.LocObj(location).Type
                If game.Data.LocTypeObj(loctype).Invincible = False Then
                    NrOfFields += 1
                End If
            End If
        End If

        ' The bridge pass runs when bridges are allowed, or when no location took a field so
        ' damage falls through to bridges. bridgecost is borrowed as a flag here (1 = at least one
        ' bridge), and all bridges together count as a single field.
        If onlytown = False Or NrOfFields = 0 Or both Then
            'building part...
            bridgenr = 0
            For bridgenr = 0 To 5
                If game.Data.MapObj(map).HexObj(x, y).Bridge(bridgenr) Then
                    NrOfFields = NrOfFields + 1
                    bridgecost = 1

                    Exit For
                End If
            Next bridgenr
            ' With neither a damageable location nor a bridge, switching to location-only with one
            ' field lets the later steps run, find nothing to damage, and leave only the emptied
            ' sentence.
            If NrOfFields = 0 Then
                NrOfFields = 1
                onlytown = True
                both = False
            End If
        End If

        game.EditObj.CombatOneSentence = ""
        If NrOfFields = 0 Then Exit Sub

        ' Integer share per field; e.g. dam 7 over 2 fields gives 3 each.
        dam = Int(dam / NrOfFields)

        If onlytown Or both Then
            If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
                location = game.Data.MapObj(map).HexObj(x, y).Location
                loctype = game.Data.LocObj(location).Type
                If game.Data.LocTypeObj(loctype).Invincible = False Then
                    dam3 = dam
                    game.EditObj.CombatOneSentence = "Loc has " & Str(game.Data.LocObj(location).StructuralPts) & "pts. Dam done to loc: " & Trim(Str(dam3)) & "."
                    game.Data.LocObj(location).StructuralPts = game.Data.LocObj(location).StructuralPts - dam3

                    ' Points below 1 destroy the location. An OnDestructLT above -1 is a landscape
                    ' type the hex is turned into, with OnDestructSpriteNr, before the location is
                    ' removed. -2 removes the location and leaves the terrain. Any other value
                    ' keeps the location at 0 points.
                    If 1 > game.Data.LocObj(location).StructuralPts Then

                        'Loc destroyed
                        If game.Data.LocTypeObj(loctype).OnDestructLT > -1 Then
                            game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Loc destroyed!"
                            game.Data.MapObj(map).HexObj(game.Data.LocObj(location).X, game.Data.LocObj(location).Y).LandscapeType = game.Data.LocTypeObj(loctype).OnDestructLT
                            game.Data.MapObj(map).HexObj(game.Data.LocObj(location).X, game.Data.LocObj(location).Y).SpriteNr = game.Data.LocTypeObj(loctype).OnDestructSpriteNr
                            game.Data.RemoveLoc(location)
                        ElseIf game.Data.LocTypeObj(loctype).OnDestructLT = -2 Then
                            game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Loc destroyed!"
                            game.Data.RemoveLoc(location)
                        Else
                            game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Loc is knocked out!"
                            game.Data.LocObj(location).StructuralPts = 0
                        End If
                    Else
                        game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Loc down to " & Trim(Str(game.Data.LocObj(location).StructuralPts)) & " pts."
                    End If
                End If
            End If
        End If

        ' Reached with onlytown False or both True, and it acts only if the first pass set the
        ' bridge flag to 1.
        If onlytown = False Or both Then
            'destroy bridges?
            If bridgecost = 1 Then
                ' bridgecost is reset and reused as the number of bridged sides, so the field
                ' share is split again; e.g. 50 over 2 bridges gives 25 each. Bridges on sides
                ' without a river still count in this divisor but are never rolled against.
                bridgecost = 0
                For bridgenr = 0 To 5
                    If game.Data.MapObj(map).HexObj(x, y).Bridge(bridgenr) Then
                        bridgecost = bridgecost + 1
                    End If
                Next bridgenr
                dam = Int(dam / bridgecost)

                For bridgenr = 0 To 5
                    ' Only bridged sides that also carry a river are attacked.
                    If game.Data.MapObj(map).HexObj(x, y).Bridge(bridgenr) And game.Data.MapObj(map).HexObj(x, y).RiverType(bridgenr) > -1 Then
                        ' Unrandomized bridge strength for the sentence: RuleVar(7) times the
                        ' river type's BridgeCostModifier.
                        bridgecost = game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(bridgenr)).BridgeCostModifier
                        game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & Trim(Str(dam)) & " vs Brid: " & Trim(Str(bridgecost))
                        ' The attack roll runs from half to nearly all of the per-bridge damage;
                        ' e.g. dam 20 gives 10 plus Int(10*Rnd()), so 10 to 19.
                        randomdam = Int(dam * 0.5 * Rnd()) + dam * 0.5
                        ' The strength is re-drawn the same way, from half to just under the full
                        ' value, and rounded by the integer assignment.
                        bridgecost = Rnd() * game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(bridgenr)).BridgeCostModifier * 0.5 + 0.5 * game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(bridgenr)).BridgeCostModifier
                        ' A rolled strength of 9999 or more makes the bridge indestructible.
                        ' Otherwise the attack roll must strictly exceed the strength to destroy
                        ' it.
                        If bridgecost < 9999 Then
                            If randomdam > bridgecost Then
                                game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Bridge destroyed!"
                                game.Data.MapObj(map).HexObj(x, y).Bridge(bridgenr) = False

                                Dim neighbour As Coordinate
                                ' Bridges are stored on both hexes. HexNeighbour takes the 1-based
                                ' direction of this side, and HexFacing gives the 1-based side of
                                ' the neighbour that faces back (only a positive result is used),
                                ' so the neighbour's matching bridge flag is cleared too.
                                neighbour = HexNeighbour(x, y, map, bridgenr + 1)
                                If HexFacing(neighbour.x, neighbour.y, map, x, y, map) > 0 Then
                                    game.Data.MapObj(map).HexObj(neighbour.x, neighbour.y).Bridge(HexFacing(neighbour.x, neighbour.y, map, x, y, map) - 1) = False
                                End If
                            Else
                                game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Bridge has survived."
                            End If
                        Else
                            game.EditObj.CombatOneSentence = game.EditObj.CombatOneSentence & ". Bridge is indestructable."
                        End If
                    End If

                Next bridgenr
            End If
        End If

    End Sub

    ''' <summary>
    ''' True as soon as any of the six hexsides has a bridge flag set.
    ''' </summary>
    Public Function HasHexBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        'hexside
        Dim i As Integer

        For i = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).Bridge(i) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A RiverType of -1 marks a side with no river; any other value counts.
    ''' </summary>
    Public Function HasHexRiver(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        'hexside
        Dim i As Integer

        For i = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RiverType(i) > -1 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A RoadType of -1 marks a side with no road; any other value counts.
    ''' </summary>
    Public Function HasHexRoad(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        'hexside
        Dim i As Integer
        For i = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RoadType(i) > -1 Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' Builds the concentric attack multiplier for the current order. Each unit in TempUnitList
    ''' that stands on the order map at distance 1 from OrderX/OrderY marks one side of a Neighbours
    ''' pattern, which GetConcentricBonus scores. The bonus is halved when the list spans more than
    ''' one HQ.
    ''' </summary>
    Public Function GetConcentricBonus2() As Single
        'like in bg/aow/dg
        '27. jan 2004: + order targethex is no longer considered
        Dim i, counter As Integer
        Dim neighbour As Neighbours
        Dim HQs, tempnr, facing As Integer

        'generate neighbour
        neighbour = New Neighbours

        ' Sides never marked keep the values New Neighbours gave them; GetConcentricBonus treats
        ' only -1 as an empty side.
        If game.EditObj.TempUnitList.counter > -1 Then
            For i = 0 To game.EditObj.TempUnitList.counter
                tempnr = game.EditObj.TempUnitList.unr(i)
                If game.Data.UnitObj(tempnr).Map = game.EditObj.OrderMap Then
                    ' Only adjacent units mark a side, and several units on the same side mark it
                    ' just once.
                    If Distance(game.Data.UnitObj(tempnr).X, game.Data.UnitObj(tempnr).Y, game.Data.UnitObj(tempnr).Map, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, 9999) = 1 Then
                        ' HexFacing's result is 1-based, hence the decrement; results outside 1 to
                        ' 6 leave the pattern unchanged.
                        facing = HexFacing(game.Data.UnitObj(tempnr).X, game.Data.UnitObj(tempnr).Y, game.Data.UnitObj(tempnr).Map, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap)
                        facing -= 1
                        If facing >= 0 And facing <= 5 Then
                            neighbour.data(facing) = 1
                        End If
                    End If
                End If
            Next
        End If

        If GetHQsInUnitList() > 1 Then
            Return GetConcentricBonus(neighbour, True)
        Else
            Return GetConcentricBonus(neighbour, False)
        End If

    End Function

    ''' <summary>
    ''' Scores the same way as GetConcentricBonus2, but from each unit's TempX/TempY, so planned
    ''' positions can be evaluated before units move. The distance test uses map 0 for both ends,
    ''' and units are not filtered by map.
    ''' </summary>
    Public Function GetConcentricBonus2Prognosis() As Single
        'like in bg/aow/dg, but uses tempx tempy
        Dim i, counter As Integer
        Dim neighbour As Neighbours
        Dim HQs, tempnr, facing As Integer

        'generate neighbour
        neighbour = New Neighbours
        If game.EditObj.TempUnitList.counter > -1 Then
            For i = 0 To game.EditObj.TempUnitList.counter
                tempnr = game.EditObj.TempUnitList.unr(i)
                If Distance(game.Data.UnitObj(tempnr).TempX, game.Data.UnitObj(tempnr).TempY, 0, game.EditObj.OrderX, game.EditObj.OrderY, 0, 9999) = 1 Then
                    facing = HexFacing(game.Data.UnitObj(tempnr).TempX, game.Data.UnitObj(tempnr).TempY, 0, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap)
                    facing -= 1
                    neighbour.data(facing) = 1
                End If
            Next
        End If

        If GetHQsInUnitList() > 1 Then
            Return GetConcentricBonus(neighbour, True)
        Else
            Return GetConcentricBonus(neighbour, False)
        End If

    End Function

    ''' <summary>
    ''' Counts HQ changes across UL rather than distinct HQs. The first attached unit's HQ is
    ''' remembered, and each later unit with a different HQ adds one without replacing it, so HQs 5,
    ''' 7, 7 give 3. Unattached units add one each and set hqnr to -2, after which every attached
    ''' unit counts as a change. Declared without As, so under Option Strict Off it returns Object.
    ''' </summary>
    Public Function GetHQsInUnitList(ByRef UL As UnitList)
        Dim HQs As Integer
        Dim tempnr, hqnr, c As Integer
        Dim neighbour As Neighbours

        hqnr = -1

        If UL.counter > -1 Then
            For c = 0 To UL.counter
                tempnr = UL.unr(c)
                If game.Data.UnitObj(tempnr).IsHQ = False Then ' this is no hq
                    If game.Data.UnitObj(tempnr).HQ > -1 Then ' does this unit have a hq?
                        If hqnr = -1 Then ' if hqnr not set
                            hqnr = game.Data.UnitObj(tempnr).HQ '  -> set it
                            HQs = HQs + 1 ' HQs + 1 !
                        ElseIf hqnr <> game.Data.UnitObj(tempnr).HQ Then ' is hq different ?
                            HQs = HQs + 1 ' HQs + 1 !
                        End If
                    Else
                        hqnr = -2
                        HQs = HQs + 1
                    End If
                Else ' if it is a hq
                    ' An HQ unit that comes first becomes the reference, so its own subordinates
                    ' after it add nothing. An HQ met later always becomes the new reference and
                    ' adds one unless its HQ field equals its own number. This makes the count
                    ' order-dependent: [HQ 5, unit under 5] gives 1, but [unit under 5, HQ 5]
                    ' gives 2 when unit 5's HQ is not 5.
                    If hqnr = -1 Then
                        hqnr = tempnr
                        HQs = HQs + 1
                    Else
                        hqnr = tempnr
                        If hqnr <> game.Data.UnitObj(tempnr).HQ Then ' is hq different ?
                            HQs = HQs + 1 ' HQs + 1 !
                        End If
                    End If
                End If
            Next
            Return HQs
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Same count as the overload but over game.EditObj.TempUnitList. Here an unattached unit
    ''' resets hqnr to -1, so the next attached unit becomes a fresh reference: unattached, 5, 5
    ''' gives 2 here but 3 in the UL overload.
    ''' </summary>
    Public Function GetHQsInUnitList() As Integer
        Dim HQs As Integer
        Dim tempnr, hqnr, c As Integer
        Dim neighbour As Neighbours

        hqnr = -1

        If game.EditObj.TempUnitList.counter > -1 Then
            For c = 0 To game.EditObj.TempUnitList.counter
                tempnr = game.EditObj.TempUnitList.unr(c)
                If game.Data.UnitObj(tempnr).IsHQ = False Then ' this is no hq
                    If game.Data.UnitObj(tempnr).HQ > -1 Then ' does this unit have a hq?
                        If hqnr = -1 Then ' if hqnr not set
                            hqnr = game.Data.UnitObj(tempnr).HQ '  -> set it
                            HQs = HQs + 1 ' HQs + 1 !
                        ElseIf hqnr <> game.Data.UnitObj(tempnr).HQ Then ' is hq different ?
                            HQs = HQs + 1 ' HQs + 1 !
                        End If
                    Else
                        hqnr = -1
                        HQs = HQs + 1
                    End If
                Else ' if it is a hq
                    If hqnr = -1 Then
                        hqnr = tempnr
                        HQs = HQs + 1
                    Else
                        hqnr = tempnr
                        If hqnr <> game.Data.UnitObj(tempnr).HQ Then ' is hq different ?
                            HQs = HQs + 1 ' HQs + 1 !
                        End If
                    End If
                End If
            Next
            Return HQs
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Scores a six-side pattern in which -1 is an empty side and any other value an occupied one.
    ''' Going round from side 0, empty sides are tallied by how many occupied sides precede them: 1
    ''' into counterneg1, 2 into counterpos1, 3 into counterpos2. The second loop wraps round for
    ''' the empties before the first occupied side, using the total occupied count.
    ''' </summary>
    Public Function GetConcentricBonus(ByRef neighbour As Neighbours, ByRef multiplehq As Boolean) As Single
        'like in bg/aow/dg

        Dim counterneg1, counterneg0, counterpos1, counterpos2, counterzero As Integer
        Dim i, counterneg1up, counterneg0up, counterpos1up, counterpos2up As Integer
        Dim tempsng As Single

        For i = 0 To 5
            If neighbour.data(i) = -1 Then
                If counterneg0 = 1 Then
                    counterneg1 = counterneg1 + 1
                ElseIf counterneg0 = 2 Then
                    counterpos1 = counterpos1 + 1
                ElseIf counterneg0 = 3 Then
                    counterpos2 = counterpos2 + 1
                End If
            Else
                counterneg0 = counterneg0 + 1 'hex has sv/friendly reg unit
            End If
        Next i

        For i = 0 To 5
            If neighbour.data(i) = -1 Then
                If counterneg0 = 0 Then
                    counterzero = counterzero + 1
                ElseIf counterneg0 = 1 Then
                    counterneg1 = counterneg1 + 1
                ElseIf counterneg0 = 2 Then
                    counterpos1 = counterpos1 + 1
                ElseIf counterneg0 = 3 Then
                    counterpos2 = counterpos2 + 1
                End If
            Else
                Exit For
            End If
        Next i

        ' Each tally of 1 to 4 empties bumps the matching up counter once; tallies of 0 or of 5
        ' and more add nothing.
        counterneg1up = 0
        counterneg0up = 0
        counterpos1up = 0
        counterpos2up = 0
        If counterneg1 = 1 Then
            counterneg1up = counterneg1up + 1
        End If
        If counterneg1 = 2 Then
            counterneg0up = counterneg0up + 1
        End If
        If counterneg1 = 3 Then
            counterpos1up = counterpos1up + 1
        End If
        If counterneg1 = 4 Then
            counterpos2up = counterpos2up + 1
        End If
        If counterpos1 = 1 Then
            counterneg1up = counterneg1up + 1
        End If
        If counterpos1 = 2 Then
            counterneg0up = counterneg0up + 1
        End If
        If counterpos1 = 3 Then
            counterpos1up = counterpos1up + 1
        End If
        If counterpos1 = 4 Then
            counterpos2up = counterpos2up + 1
        End If
        If counterpos2 = 1 Then
            counterneg1up = counterneg1up + 1
        End If
        If counterpos2 = 2 Then
            counterneg0up = counterneg0up + 1
        End If
        If counterpos2 = 3 Then
            counterpos1up = counterpos1up + 1
        End If
        If counterpos2 = 4 Then
            counterpos2up = counterpos2up + 1
        End If

        ' The up-counter combination picks a RuleVar from 132 to 139 as the bonus, and no match
        ' gives 0. E.g. units on opposite sides 0 and 3: empties 1,2 follow one occupied side and
        ' 4,5 follow two, both tallies of 2 raise counterneg0up to 2, and RuleVar(134) is chosen.
        ' A single occupied side leaves 5 empties, matching nothing. All six occupied gives
        ' RuleVar(139).
        GetConcentricBonus = 0

        If counterneg1up = 0 And counterneg0up = 0 And counterpos1up = 0 And counterpos2up = 1 Then
            GetConcentricBonus = game.Data.RuleVar(132)
        ElseIf counterneg1up = 1 And counterneg0up = 0 And counterpos1up = 1 And counterpos2up = 0 Then
            GetConcentricBonus = game.Data.RuleVar(133)
        ElseIf counterneg1up = 0 And counterneg0up = 2 And counterpos1up = 0 And counterpos2up = 0 Then
            GetConcentricBonus = game.Data.RuleVar(134)
        ElseIf counterneg1up = 0 And counterneg0up = 0 And counterpos1up = 1 And counterpos2up = 0 Then
            GetConcentricBonus = game.Data.RuleVar(134)
        ElseIf counterneg1up = 1 And counterneg0up = 1 And counterpos1up = 0 And counterpos2up = 0 Then
            GetConcentricBonus = game.Data.RuleVar(135)
        ElseIf counterneg1up = 3 And counterneg0up = 0 And counterpos1up = 0 And counterpos2up = 0 Then
            GetConcentricBonus = game.Data.RuleVar(136)
        ElseIf counterneg1up = 0 And counterneg0up = 1 And counterpos1up = 0 And counterpos2up = 0 Then
            GetConcentricBonus = game.Data.RuleVar(136)
        ElseIf counterneg1up = 2 And counterneg0up = 0 And counterpos1up = 0 And counterpos2up = 0 Then
            GetConcentricBonus = game.Data.RuleVar(137)
        ElseIf counterneg1up = 0 And counterneg0up = 0 And counterpos1up = 0 And counterpos2up = 0 And counterneg0 = 4 Then
            GetConcentricBonus = game.Data.RuleVar(136)
        ElseIf counterneg1up = 1 And counterneg0up = 0 And counterpos1up = 0 And counterpos2up = 0 And counterneg0 = 4 Then
            GetConcentricBonus = game.Data.RuleVar(137)
        ElseIf counterneg0 = 5 Then
            GetConcentricBonus = game.Data.RuleVar(138)
        ElseIf counterneg0 = 6 Then
            GetConcentricBonus = game.Data.RuleVar(139)
        End If

        ' The result is 1 plus the bonus, or 1 plus half of it under multiple HQs; e.g. a bonus of
        ' 0.5 yields 1.5 or 1.25, and a bonus of 0 yields 1 either way.
        If multiplehq Then
            GetConcentricBonus = 1 + GetConcentricBonus / 2.0F
        Else
            GetConcentricBonus = 1 + GetConcentricBonus
        End If

    End Function

    ''' <summary>
    ''' Scans every unit for an HQ field equal to hq, which finds direct subordinates only.
    ''' Subordinate HQs weigh 2, so three units plus one sub-HQ give 5.
    ''' </summary>
    Public Function GetNumberOfSubordinates(ByVal hq As Integer) As Integer
        Dim i, counter As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = hq Then
                If game.Data.UnitObj(i).IsHQ Then
                    counter = counter + 2
                Else
                    counter = counter + 1
                End If
            End If
        Next

        Return counter
    End Function

    ''' <summary>
    ''' Widens the selected map by tempint columns on the right. MapWidth is the last column index,
    ''' so width 9 plus 3 gives columns 0 to 12, with 10 to 12 new.
    ''' </summary>
    Public Sub AddXToMap(ByVal tempint As Integer)
        'adds a x to the right of the map

        Dim i, i2, j, k, l As Integer
        Dim TempHexObj(,) As HexClass
        Dim w, h As Integer

        ' Hexes are cloned into a temporary grid first, because the ReDim below discards the old
        ' grid.
        ReDim TempHexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)

        w = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
        For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For i2 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                TempHexObj(i, i2) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, i2).Clone()
            Next i2
        Next i

        game.Data.MapObj(game.EditObj.MapSelected).MapWidth = game.Data.MapObj(game.EditObj.MapSelected).MapWidth + tempint
        ReDim game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For i2 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ' Columns past the old last index w get fresh hexes sized for all regimes. The
                ' others are cloned back at the same coordinates, so units and locations keep
                ' valid X and Y.
                If i > w Then
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, i2) = New HexClass(0, game.Data.RegimeCounter)
                Else
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, i2) = TempHexObj(i, i2).Clone()
                End If
            Next i2
        Next i

        ' Every regime's per-map history and AI matrices are reallocated for all maps at their
        ' current sizes. Their earlier contents are lost, not only those of the resized map.
        For l = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(l).HistoryForce(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).HistoryOwner(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).HistorySFType(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).HistoryHis(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).HistoryDepth(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).AIVP(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).AIPower(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).AIDefense(game.Data.MapCounter)
            game.Data.RegimeObj(l).MapCount = game.Data.MapCounter
            For i = 0 To game.Data.MapCounter
                game.Data.RegimeObj(l).HistoryForce(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).HistoryOwner(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).HistorySFType(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).HistoryHis(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).HistoryDepth(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).AIVP(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).AIPower(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).AIDefense(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
            Next i
        Next l

    End Sub

    ''' <summary>
    ''' Widens the map on the left. AddXToMap first appends tempint columns on the right and
    ''' rebuilds the regime matrices, then columns are shifted right by tempint. Walking from the
    ''' old last column down to 0 moves each column before anything overwrites it; e.g. old width 9,
    ''' tempint 3: column 9 goes to 12, down to column 0 going to 3, and columns 0 to 2 end as fresh
    ''' hexes.
    ''' </summary>
    Public Sub AddXToMapLeft(ByVal tempint As Integer)
        'adds a x to the left of the map

        Dim i2, h, i3 As Integer
        Dim TempHexObj(,) As HexClass
        Dim w As Integer = 0

        ReDim TempHexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)

        AddXToMap(tempint)

        For w = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - tempint To 0 Step -1
            For h = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(w + tempint, h) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(w, h).Clone()
                ' Units and the location on the moved hex get their coordinates rewritten to the
                ' new column.
                For i2 = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(w + tempint, h).UnitCounter
                    With game.Data.UnitObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(w + tempint, h).UnitList(i2))
                        .X = w + tempint
                        .Y = h
                    End With
                Next i2
                i3 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(w + tempint, h).Location
                If i3 > -1 Then
                    game.Data.LocObj(i3).X = w + tempint
                    game.Data.LocObj(i3).Y = h
                End If
                ' The vacated column gets a fresh hex; a column at or above tempint is overwritten
                ' again by a later pass of the loop.
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(w, h) = New HexClass(0, game.Data.RegimeCounter)
            Next h
        Next w
    End Sub

    ''' <summary>
    ''' Narrows the selected map by dropping its last tempint columns; e.g. width 12 and tempint 3
    ''' drop columns 12 down to 10, leaving width 9.
    ''' </summary>
    Public Sub RemoveXToMap(ByVal tempint As Integer)
        'removes a x from the right of the map (highest number)

        Dim i, i2, j, k, l, x, y As Integer

        Dim TempHexObj(,) As HexClass
        Dim w As Integer

        ReDim TempHexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)

        w = game.Data.MapObj(game.EditObj.MapSelected).MapWidth

        ' Units and locations in the dropped columns are removed through game.Data before the grid
        ' shrinks.
        For x = game.Data.MapObj(game.EditObj.MapSelected).MapWidth To game.Data.MapObj(game.EditObj.MapSelected).MapWidth - tempint + 1 Step -1
            For y = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                ' Walked from the last index down, so if removing a unit shortens the hex's list,
                ' the entries not yet visited keep their indices.
                For k = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitCounter To 0 Step -1
                    game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(k), Nothing)
                Next k
                l = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location
                If l > -1 Then
                    game.Data.RemoveLoc(l)
                End If
            Next y
        Next x

        ' Surviving hexes are cloned out before the ReDim and copied back at unchanged
        ' coordinates.
        For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For i2 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                TempHexObj(i, i2) = game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, i2).Clone()
            Next i2
        Next i

        game.Data.MapObj(game.EditObj.MapSelected).MapWidth = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - tempint
        ReDim game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For i2 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, i2) = TempHexObj(i, i2).Clone()
            Next i2
        Next i

        For l = 0 To game.Data.RegimeCounter
            ReDim game.Data.RegimeObj(l).HistoryForce(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).HistoryOwner(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).HistorySFType(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).HistoryHis(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).HistoryDepth(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).AIVP(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).AIPower(game.Data.MapCounter)
            ReDim game.Data.RegimeObj(l).AIDefense(game.Data.MapCounter)
            game.Data.RegimeObj(l).MapCount = game.Data.MapCounter
            For i = 0 To game.Data.MapCounter
                game.Data.RegimeObj(l).HistoryForce(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).HistoryOwner(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).HistorySFType(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).HistoryHis(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).HistoryDepth(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).AIVP(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).AIPower(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
                game.Data.RegimeObj(l).AIDefense(i) = New MapMatrix2(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
            Next i
        Next l

        ' Selection and view corner go back to 0, and no unit stays selected, since any of them
        ' may have pointed into the removed columns.
        game.SelectX = 0
        game.SelectY = 0
        game.CornerX = 0
        game.CornerY = 0
        game.EditObj.UnitSelected = -1
    End Sub


End Class
