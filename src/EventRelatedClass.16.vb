' Event actions that each make one direct change to game state, called with four values and a
' string, many of which go unused by a given action. Most scenario-wide edits treat -1 as "every
' index" and take a percentage that is divided by 100 with floating-point "/", so factors below
' 100 do not truncate to zero. The matrix actions share the per-hex AreaCode(slot) values on
' game.EditObj.EventMap. ExecClearMatrix sets a baseline, ExecSetSupplyMatrix and
' ExecSetMoveMatrix only ever lower it to movement-prediction costs, and ExecSetMatrix spreads
' values outward. Option Strict Off lets the Double products of those percentages be assigned back
' to the fields.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' dat1 selects one subformation type, or -1 for all. dat2 filters on UnitGroup, or -1 for no
    ''' filter. dat3 is a percentage, so a SupplyCarry of 200 with dat3 = 50 becomes 200 * 0.5 =
    ''' 100. dat4 and datastring are ignored.
    ''' </summary>
    Public Sub ExecModifySupplyStore(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        For i = 0 To game.data.SFTypeCounter
            If i = dat1 Or dat1 = -1 Then
                If dat2 = -1 Or game.data.SFTypeObj(i).UnitGroup = dat2 Then
                    game.data.SFTypeObj(i).SupplyCarry = game.data.SFTypeObj(i).SupplyCarry * (dat3 / 100)
                End If
            End If
        Next
    End Sub

    Public Sub ExecModifyAttackScore(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        For i = 0 To game.data.SFTypeCounter
            If i = dat1 Or dat1 = -1 Then
                If dat2 = -1 Or game.data.SFTypeObj(i).UnitGroup = dat2 Then
                    ' Every type holds 100 per-target entries (0 to 99). dat3 picks one of them,
                    ' or -1 scales all. dat4 is the percentage, applied to the same index of all
                    ' three arrays so they stay in proportion.
                    For j = 0 To 99
                        If j = dat3 Or dat3 = -1 Then
                            game.data.SFTypeObj(i).AttackArt(j) = game.data.SFTypeObj(i).AttackArt(j) * (dat4 / 100)
                            game.data.SFTypeObj(i).AttackPower(j) = game.data.SFTypeObj(i).AttackPower(j) * (dat4 / 100)
                            game.data.SFTypeObj(i).AttackPowerDef(j) = game.data.SFTypeObj(i).AttackPowerDef(j) * (dat4 / 100)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' dat2 picks a unit index, or -1 for every unit, and dat1 filters by owning regime, or -1 for
    ''' any. Supply is first scaled by dat3 percent and then shifted by dat4. For example, 400 with
    ''' dat3 = 50 and dat4 = 30 gives 230.
    ''' </summary>
    Public Sub ExecModifyUnitSupply(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        For i = 0 To game.data.UnitCounter
            If dat2 = i Or dat2 = -1 Then
                If dat1 = game.data.UnitObj(i).Regime Or dat1 = -1 Then
                    game.data.UnitObj(i).Supply = game.data.UnitObj(i).Supply * (dat3 / 100)
                    game.data.UnitObj(i).Supply += dat4
                    ' Only an upper cap is applied: the result is cut back to the unit's storage
                    ' capacity as reported by UnitSupplyStore(i, -1), so 230 against a capacity of
                    ' 200 ends at 200.
                    If game.data.UnitObj(i).Supply > game.HandyFunctionsObj.UnitSupplyStore(i, -1) Then game.data.UnitObj(i).Supply = game.HandyFunctionsObj.UnitSupplyStore(i, -1)
                End If
            End If
        Next
    End Sub

    Public Sub ExecRemoveUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Walks from the highest index down to 0, so any reindexing of higher slots by RemoveUnit
        ' cannot disturb units that are still to be visited.
        For i = game.data.UnitCounter To 0 Step -1
            If game.data.UnitObj(i).Regime = dat1 Then
                ' The position is copied before removal because the unit object is no longer
                ' available to read once RemoveUnit runs.
                Dim x As Integer = game.data.UnitObj(i).X
                Dim y As Integer = game.data.UnitObj(i).y
                Dim m As Integer = game.data.UnitObj(i).Map
                ' Only units of regime dat1 that sit on the map (x and y not -1) and have PreDef =
                ' -1 are removed. Each removal adds a history entry for the vacated hex at the
                ' current turn.
                If x > -1 And y > -1 And game.data.UnitObj(i).PreDef = -1 Then
                    game.data.RemoveUnit(i, game)
                    game.HandyFunctionsObj.HistoryAddHex(x, y, m, game.data.Turn, -1, -1, -1, Nothing, -1, "", -1)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the flag for regime regnr is set. The other parameters have no effect here.
    ''' </summary>
    Public Sub ExecLoad_HistoricalTransfer(ByVal regnr As Integer, ByVal dat2 As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        game.data.RegimeObj(regnr).LoadTransferHistorical = True
    End Sub

    ''' <summary>
    ''' dat1 is a historical-unit ID, not an array index, so it is resolved through
    ''' GetHistoricalUnitByID, and an unknown ID does nothing. dat2 = 1 sets Pool and dat2 = 0
    ''' clears it; any other value leaves Pool unchanged.
    ''' </summary>
    Public Sub ExecSetPool(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim id As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If id = -1 Then Exit Sub
        If dat2 = 1 Then
            game.data.HistoricalUnitObj(id).Pool = True
        ElseIf dat2 = 0 Then
            game.data.HistoricalUnitObj(id).Pool = False
        End If
    End Sub

    ''' <summary>
    ''' dat1 is a unit index and dat2 is the ID of a historical unit used as a template. The unit's
    ''' own historical record takes over the template's commander, portrait, modifiers, text, cards
    ''' and variables. Units without a historical record, and unknown template IDs, exit without
    ''' changes.
    ''' </summary>
    Public Sub ExecChangeCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim hist1 As Integer = game.data.UnitObj(dat1).Historical
        If hist1 = -1 Then Exit Sub
        Dim hist2 As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
        If hist2 = -1 Then Exit Sub

        game.data.HistoricalUnitObj(hist1).OverdrawFileName = game.data.HistoricalUnitObj(hist2).OverdrawFileName
        game.data.HistoricalUnitObj(hist1).CombatMod = game.data.HistoricalUnitObj(hist2).CombatMod
        game.data.HistoricalUnitObj(hist1).MoraleMod = game.data.HistoricalUnitObj(hist2).MoraleMod
        game.data.HistoricalUnitObj(hist1).StaffSize = game.data.HistoricalUnitObj(hist2).StaffSize
        game.data.HistoricalUnitObj(hist1).CommanderName = game.data.HistoricalUnitObj(hist2).CommanderName
        game.data.HistoricalUnitObj(hist1).CommanderFileName = game.data.HistoricalUnitObj(hist2).CommanderFileName
        game.data.HistoricalUnitObj(hist1).PP = game.data.HistoricalUnitObj(hist2).PP
        game.data.HistoricalUnitObj(hist1).Descript = game.data.HistoricalUnitObj(hist2).Descript
        game.data.HistoricalUnitObj(hist1).Xp = game.data.HistoricalUnitObj(hist2).Xp
        game.data.HistoricalUnitObj(hist1).People = game.data.HistoricalUnitObj(hist2).People
        game.data.HistoricalUnitObj(hist1).AutoEventCounter = game.data.HistoricalUnitObj(hist2).AutoEventCounter
        game.data.HistoricalUnitObj(hist1).DeckCardCounter = game.data.HistoricalUnitObj(hist2).DeckCardCounter
        ' Hand cards are emptied rather than copied, so the target starts with no cards in hand
        ' while keeping the template's deck.
        game.data.HistoricalUnitObj(hist1).HandCardCounter = -1
        ReDim game.data.HistoricalUnitObj(hist1).HandCard(0)
        If game.data.HistoricalUnitObj(hist1).AutoEventCounter > -1 Then
            ' Each array is re-dimensioned to the copied counter and filled element by element,
            ' giving the target its own arrays instead of sharing the template's. A counter of -1
            ' means empty, and the arrays are still given a single slot.
            ReDim game.data.HistoricalUnitObj(hist1).AutoEvent(game.data.HistoricalUnitObj(hist1).AutoEventCounter)
            ReDim game.data.HistoricalUnitObj(hist1).AutoChance(game.data.HistoricalUnitObj(hist1).AutoEventCounter)
            For i = 0 To game.data.HistoricalUnitObj(hist1).AutoEventCounter
                game.data.HistoricalUnitObj(hist1).AutoEvent(i) = game.data.HistoricalUnitObj(hist2).AutoEvent(i)
                game.data.HistoricalUnitObj(hist1).AutoChance(i) = game.data.HistoricalUnitObj(hist2).AutoChance(i)
            Next
        Else
            ReDim game.data.HistoricalUnitObj(hist1).AutoEvent(0)
            ReDim game.data.HistoricalUnitObj(hist1).AutoChance(0)
        End If
        If game.data.HistoricalUnitObj(hist1).DeckCardCounter > -1 Then
            ReDim game.data.HistoricalUnitObj(hist1).DeckCard(game.data.HistoricalUnitObj(hist1).DeckCardCounter)
            ReDim game.data.HistoricalUnitObj(hist1).DeckChance(game.data.HistoricalUnitObj(hist1).DeckCardCounter)
            For i = 0 To game.data.HistoricalUnitObj(hist1).DeckCardCounter
                game.data.HistoricalUnitObj(hist1).DeckCard(i) = game.data.HistoricalUnitObj(hist2).DeckCard(i)
                game.data.HistoricalUnitObj(hist1).DeckChance(i) = game.data.HistoricalUnitObj(hist2).DeckChance(i)
            Next
        Else
            ReDim game.data.HistoricalUnitObj(hist1).DeckCard(0)
            ReDim game.data.HistoricalUnitObj(hist1).DeckChance(0)
        End If

        game.data.HistoricalUnitObj(hist1).HisVarCount = game.data.HistoricalUnitObj(hist2).HisVarCount
        ' Math.Max(0, ...) keeps at least one slot when HisVarCount is -1. In that case the copy
        ' loop below runs zero times.
        ReDim game.data.HistoricalUnitObj(hist1).HisVarType(Math.Max(0, game.data.HistoricalUnitObj(hist1).HisVarCount))
        ReDim game.data.HistoricalUnitObj(hist1).HisVarValue(Math.Max(0, game.data.HistoricalUnitObj(hist1).HisVarCount))
        ReDim game.data.HistoricalUnitObj(hist1).HisVarNato(Math.Max(0, game.data.HistoricalUnitObj(hist1).HisVarCount))
        For i = 0 To game.data.HistoricalUnitObj(hist1).HisVarCount
            game.data.HistoricalUnitObj(hist1).HisVarType(i) = game.data.HistoricalUnitObj(hist2).HisVarType(i)
            game.data.HistoricalUnitObj(hist1).HisVarValue(i) = game.data.HistoricalUnitObj(hist2).HisVarValue(i)
            game.data.HistoricalUnitObj(hist1).HisVarNato(i) = game.data.HistoricalUnitObj(hist2).HisVarNato(i)
        Next
        ' Reloads the graphics because OverdrawFileName and CommanderFileName may have changed
        ' above.
        game.data.HistoricalUnitObj(hist1).LoadSprites()
    End Sub

    ''' <summary>
    ''' Runs only when the owner of hex (x, y) on the event map is regime reg or one of its allies.
    ''' Otherwise nothing happens. The move prediction starts from that hex for reg, with rule
    ''' variables 99 and 3 as its second and fourth arguments, and its costs are then read back from
    ''' TempValue for the event map.
    ''' </summary>
    Public Sub ExecSetSupplyMatrix(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal reg As Integer, ByVal datastring As String)
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, reg, False) Then
            game.HandyFunctionsObj.MakeMovePrediction2(reg, CInt(game.data.RuleVar(99)), 99, CInt(game.data.RuleVar(3)), x, y, game.EditObj.EventMap, True, True, True, True, True, True, False, False, False, False, True, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
            For i = 0 To game.data.MapObj(game.EditObj.EventMap).MapWidth
                For j = 0 To game.data.MapObj(game.EditObj.EventMap).MapHeight
                    ' Each hex keeps the smaller of its current slot value and the predicted cost,
                    ' so the slot acts as a running minimum. It must already hold a high value,
                    ' for example from ExecClearMatrix, for the costs to show through.
                    If game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) > game.EditObj.TempValue(game.EditObj.EventMap).Value(i, j) Then
                        game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) = game.EditObj.TempValue(game.EditObj.EventMap).Value(i, j)
                    End If
                Next
            Next
        Else

        End If
    End Sub

    ''' <summary>
    ''' The regime comes from the owner of (x, y) on map 0, and an unowned hex (-1) does nothing.
    ''' The prediction uses the given movetype with a range of 9999, and slot values are lowered to
    ''' the resulting costs in the same running-minimum way as in ExecSetSupplyMatrix.
    ''' </summary>
    Public Sub ExecSetMoveMatrix(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal movetype As Integer, ByVal datastring As String)
        Dim reg As Integer = game.data.MapObj(0).HexObj(x, y).Regime
        If reg = -1 Then

        Else
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, reg, False) Then
                game.HandyFunctionsObj.MakeMovePrediction2(reg, movetype, 99, 9999, x, y, game.EditObj.EventMap, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                For i = 0 To game.data.MapObj(game.EditObj.EventMap).MapWidth
                    For j = 0 To game.data.MapObj(game.EditObj.EventMap).MapHeight
                        If game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) > game.EditObj.TempValue(game.EditObj.EventMap).Value(i, j) Then
                            game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) = game.EditObj.TempValue(game.EditObj.EventMap).Value(i, j)
                        End If
                    Next
                Next
            Else

            End If
        End If
    End Sub

    ''' <summary>
    ''' Spreads each positive slot value to its six neighbours as value minus 1, repeating full
    ''' sweeps until a sweep makes no change. A hex holding 5 makes its neighbours at least 4, their
    ''' neighbours at least 3, and so on, which gives a falloff by distance. Values are only ever
    ''' raised here, and hexes at 0 or below do not spread.
    ''' </summary>
    Public Sub ExecSetMatrix(ByVal slot As Integer, ByVal op As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim echange As Integer = 1
        Do While echange = 1
            echange = 0
            For i = 0 To game.data.MapObj(game.EditObj.EventMap).MapWidth
                For j = 0 To game.data.MapObj(game.EditObj.EventMap).MapHeight
                    Dim v As Integer = game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot)
                    If v > 0 Then
                        For k = 1 To 6
                            ' Neighbours are looked up with 0 as the map argument. Positions off
                            ' the map are skipped through onmap.
                            Dim h As Coordinate = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If h.onmap Then
                                Dim v2 As Integer = game.data.MapObj(game.EditObj.EventMap).HexObj(h.X, h.Y).AreaCode(slot)
                                Dim vm As Integer = v
                                vm -= 1
                                If vm > v2 Then
                                    game.data.MapObj(game.EditObj.EventMap).HexObj(h.X, h.Y).AreaCode(slot) = vm
                                    ' Any raise marks the sweep as changed. Because a raised hex
                                    ' may now spread further, another sweep is needed to settle
                                    ' the values.
                                    echange = 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Writes v into the chosen slot of every hex on the event map. This sets the baseline that the
    ''' matrix actions then lower or spread.
    ''' </summary>
    Public Sub ExecClearMatrix(ByVal slot As Integer, ByVal v As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        For i = 0 To game.data.MapObj(game.EditObj.EventMap).MapWidth
            For j = 0 To game.data.MapObj(game.EditObj.EventMap).MapHeight
                game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) = v
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets regime reg's UberRegime to reg2.
    ''' </summary>
    Public Sub ExecSetUnterRegime(ByVal reg As Integer, ByVal reg2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.RegimeObj(reg).UberRegime = reg2
    End Sub

    ''' <summary>
    ''' Records (x, y) on the current event map as the area position held in EditObj.
    ''' </summary>
    Public Sub ExecSetCardXY(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.EditObj.AreaX = x
        game.EditObj.AreaY = y
        game.EditObj.AreaMap = game.EditObj.EventMap
    End Sub

    ''' <summary>
    ''' Clears both label texts and resets both label types to 0 on every hex of the event map.
    ''' </summary>
    Public Sub ExecClearAllLabels(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        For i = 0 To game.data.MapObj(game.EditObj.EventMap).MapWidth
            For j = 0 To game.data.MapObj(game.EditObj.EventMap).MapHeight
                game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).LabelText1 = ""
                game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).LabelText2 = ""
                game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).LabelType1 = 0
                game.data.MapObj(game.EditObj.EventMap).HexObj(i, j).LabelType2 = 0
            Next
        Next
    End Sub

    ''' <summary>
    ''' Stores y at index x of EditObj.RemoveReinforce. No other game data is changed here.
    ''' </summary>
    Public Sub ExecRemoveTroopsFromHistorical(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.EditObj.RemoveReinforce(x) = y
    End Sub

    ''' <summary>
    ''' dat1 is a historical-unit ID. If it is found, its NameCounter is set to dat2.
    ''' </summary>
    Public Sub ExecSetHistoricalCounter(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim id As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If id = -1 Then Exit Sub
        game.data.HistoricalUnitObj(id).NameCounter = dat2
    End Sub

    ''' <summary>
    ''' Every unit linked to historical ID dat1 gets a new HQ. When dat3 &gt; 0, the HQ is the unit
    ''' currently representing historical ID dat3, found through GetHistoricalUnitByID and then
    ''' GetUnitByHistorical. Otherwise dat2 is used directly as the HQ unit index.
    ''' </summary>
    Public Sub ExecSetHistoricalUnitHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim id As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If id = -1 Then Exit Sub
        If dat3 > 0 Then dat2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(dat3)) Else dat2 = dat2
        For i = 0 To game.data.UnitCounter
            If game.data.UnitObj(i).Historical = id Then
                game.data.UnitObj(i).HQ = dat2
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds pts both to the hex's total infrastructure damage and to the damage entry for regime
    ''' reg, so the two counters grow together.
    ''' </summary>
    Public Sub ExecAddAntiSupply(ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal pts As Integer, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammageToInfra += pts
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammagePerRegime(reg) += pts
    End Sub

    ''' <summary>
    ''' Only sets the quit flag on EditObj. All parameters are ignored.
    ''' </summary>
    Public Sub ExecQuit(ByVal tempint3 As Integer, ByVal tempint2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        game.EditObj.DoQuit = True
    End Sub

    ''' <summary>
    ''' Sets regime tempint3's AIStance to tempint2.
    ''' </summary>
    Public Sub ExecAIStance(ByVal tempint3 As Integer, ByVal tempint2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        game.data.RegimeObj(tempint3).AIStance = tempint2
    End Sub

    ''' <summary>
    ''' dat1 selects a landscape type, or -1 for all, and dat2 is a percentage. Only positive
    ''' DefBonus entries are scaled. CInt rounds to the nearest even integer on .5, so 5 at 50
    ''' percent becomes 2 and 7 at 50 percent becomes 4 (3.5 rounds to 4).
    ''' </summary>
    Public Sub ExecReduceLandInitialEntrench(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        For i = 0 To game.data.LandscapeTypeCounter
            If i = dat1 Or dat1 = -1 Then
                For j = 0 To 99
                    If game.data.LandscapeTypeObj(i).DefBonus(j) > 0 Then
                        game.data.LandscapeTypeObj(i).DefBonus(j) = CInt(game.data.LandscapeTypeObj(i).DefBonus(j) * (dat2 / 100))
                    End If
                Next
            End If
        Next
    End Sub


    ''' <summary>
    ''' Sets both the special type and its sprite on hex (x, y) of the event map.
    ''' </summary>
    Public Sub ExecSetSpecial(ByVal typ As Integer, ByVal spr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = typ
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = spr
    End Sub


    ''' <summary>
    ''' dat1 selects a subformation type, or -1 for all. Its AntiStrucPts is scaled by dat2 percent,
    ''' so 80 at dat2 = 25 becomes 20.
    ''' </summary>
    Public Sub ExecReduceAntiStructural(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        For i = 0 To game.data.SFTypeCounter
            If i = dat1 Or dat1 = -1 Then
                game.data.SFTypeObj(i).AntiStrucPts = game.data.SFTypeObj(i).AntiStrucPts * (dat2 / 100)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Applies to every subformation in every unit with PreDef = -1, filtered by subformation type
    ''' dat1 and people dat2 (-1 for either means any). The loss percentage is dat3 plus a random
    ''' share of dat4. With dat3 = 10, dat4 = 20 and Rnd = 0.5, h is 20, so a Qty of 50 becomes 50 *
    ''' 0.8 = 40.
    ''' </summary>
    Public Sub ExecReduceTroops(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim h As Integer
        For i = 0 To game.data.UnitCounter
            If game.data.UnitObj(i).PreDef = -1 Then
                For j = 0 To game.data.UnitObj(i).SFCount
                    Dim k As Integer = game.data.UnitObj(i).SFList(j)
                    If game.data.SFObj(k).Type = dat1 Or dat1 = -1 Then
                        If game.data.SFObj(k).People = dat2 Or dat2 = -1 Then
                            h = dat3
                            ' Rnd returns a value from 0 up to but not including 1, and CInt
                            ' rounds it, so h lands between dat3 and dat3 + dat4.
                            h += CInt(Rnd() * dat4)
                            game.data.SFObj(k).Qty = game.data.SFObj(k).Qty * ((100 - h) / 100)
                            ' Results below 1, including any from h above 100, are raised to 1, so
                            ' a matching subformation always keeps at least one element.
                            If 1 > game.data.SFObj(k).Qty Then
                                game.data.SFObj(k).Qty = 1
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets DefPower of subformation type dat1 to dat2.
    ''' </summary>
    Public Sub ExecSFTypeAllHP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.SFTypeObj(dat1).DefPower = dat2
    End Sub

    ''' <summary>
    ''' dat2 picks one target index, or -1 for all 100. dat3 becomes the attack power and dat4 the
    ''' defensive attack power at each chosen index.
    ''' </summary>
    Public Sub ExecSFTypePower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If dat2 > -1 Then
            game.data.SFTypeObj(dat1).AttackPower(dat2) = dat3
            game.data.SFTypeObj(dat1).AttackPowerDef(dat2) = dat4
        Else
            For i = 0 To 99
                game.data.SFTypeObj(dat1).AttackPower(i) = dat3
                game.data.SFTypeObj(dat1).AttackPowerDef(i) = dat4
            Next
        End If
    End Sub

    ''' <summary>
    ''' The description text arrives as dat2, which is typed as String for this action.
    ''' </summary>
    Public Sub ExecSFTypedescription(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.SFTypeObj(dat1).Description = dat2
    End Sub

    ''' <summary>
    ''' dat3 is the String written into logo slot dat2 of subformation type dat1.
    ''' </summary>
    Public Sub ExecSFTypelogo(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.SFTypeObj(dat1).LogoString(dat2) = dat3
    End Sub

    ''' <summary>
    ''' Same index rule as ExecSFTypePower: dat2 picks one entry or -1 for all 100, with dat3 going
    ''' to HitPoints and dat4 to HitPointsDef.
    ''' </summary>
    Public Sub ExecSFTypeHP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If dat2 > -1 Then
            game.data.SFTypeObj(dat1).HitPoints(dat2) = dat3
            game.data.SFTypeObj(dat1).HitPointsDef(dat2) = dat4
        Else
            For i = 0 To 99
                game.data.SFTypeObj(dat1).HitPoints(i) = dat3
                game.data.SFTypeObj(dat1).HitPointsDef(i) = dat4
            Next
        End If
    End Sub

    Public Sub ExecSFTypeMoveType(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.SFTypeObj(dat1).MoveType = dat2
    End Sub

    Public Sub ExecSFTypeMoveRedux(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.SFTypeObj(dat1).MoveRedux = dat2
    End Sub

    ''' <summary>
    ''' Stores dat3 at index dat2 of ModelLastState for subformation type dat1.
    ''' </summary>
    Public Sub ExecSFTypeModelLastState(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.SFTypeObj(dat1).ModelLastState(dat2) = dat3
    End Sub

    ''' <summary>
    ''' dat2 = 0 sets the production weight to dat3. dat2 from 1 to 5 selects regime cost slot 0 to
    ''' 4: dat3 is the quantity, and dat4 sets the slot's cost reference only when it lies between 0
    ''' and 499. For example, dat2 = 3 writes slot 2. Other dat2 values do nothing.
    ''' </summary>
    Public Sub ExecItemTypeCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If dat2 = 0 Then
            game.data.ItemTypeObj(dat1).ProdWeight = dat3
        ElseIf dat2 > 0 And dat2 < 6 Then
            dat2 -= 1
            game.data.ItemTypeObj(dat1).RegimeSlotsCostQty(dat2) = dat3
            If dat4 > -1 And dat4 <= 499 Then
                game.data.ItemTypeObj(dat1).RegimeSlotsCost(dat2) = dat4
            End If
            ' A zero quantity sets the slot's cost reference to -1. Because this runs after the
            ' dat4 assignment, it overrides any valid dat4.
            If dat3 = 0 Then
                game.data.ItemTypeObj(dat1).RegimeSlotsCost(dat2) = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the fuel used for moving to dat2 and the fuel used for attacking to dat3.
    ''' </summary>
    Public Sub ExecSFTypeFuelUse(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.SFTypeObj(dat1).FuelForMove = dat2
        game.data.SFTypeObj(dat1).FuelForAttack = dat3
    End Sub

    ''' <summary>
    ''' People is set only when dat2 is not -1, and OfficerPool only when dat3 is not -1, so either
    ''' can be changed on its own.
    ''' </summary>
    Public Sub ExecSetRegimePeople(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If dat2 > -1 Then
            game.data.RegimeObj(dat1).People = dat2
        End If
        If dat3 > -1 Then
            game.data.RegimeObj(dat1).OfficerPool = dat3
        End If
    End Sub

    ''' <summary>
    ''' If unit dat1 has a historical record, every unit sharing that record, dat1 included, gets HQ
    ''' dat2. Otherwise only dat1 itself is changed.
    ''' </summary>
    Public Sub ExecSetHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If game.data.UnitObj(dat1).Historical > -1 Then
            For i = 0 To game.data.UnitCounter
                If game.data.UnitObj(i).Historical = game.data.UnitObj(dat1).Historical Then
                    game.data.UnitObj(i).HQ = dat2
                End If
            Next
        Else
            game.data.UnitObj(dat1).HQ = dat2
        End If
    End Sub

    ''' <summary>
    ''' Always writes to map 0, regardless of the current event map.
    ''' </summary>
    Public Sub ExecSetHexOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.MapObj(0).HexObj(dat1, dat2).Regime = dat3
    End Sub

    ''' <summary>
    ''' Sets TempPowerAbove to dat3 and TempPowerMulti to dat4 on hex (dat1, dat2) of map 0.
    ''' </summary>
    Public Sub ExecRewardPowerOn(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.data.MapObj(0).HexObj(dat1, dat2).TempPowerAbove = dat3
        game.data.MapObj(0).HexObj(dat1, dat2).TempPowerMulti = dat4
    End Sub


    ''' <summary>
    ''' Removes unit index dat1 directly, passing Nothing as the second argument to RemoveUnit,
    ''' whereas ExecRemoveUnit passes game. No history entry is added for the hex.
    ''' </summary>
    Public Sub ExecRemoveSpecificUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.RemoveUnit(dat1, Nothing)
    End Sub

    Public Sub ExecSetRound(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.Round = dat1
    End Sub

    Public Sub ExecSetTurnString(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.TurnString = dat1
    End Sub


    ''' <summary>
    ''' The string list is found by ID. Rows 0 to Length are bubble-sorted on column col, swapping
    ''' whenever a row's value compares greater than the row above it, so the result runs in
    ''' descending order. Whole rows, columns 0 to Width, are swapped so that each row stays intact.
    ''' Sweeps repeat until one makes no swap.
    ''' </summary>
    Public Sub ExecSortStringList(ByVal id As Integer, ByVal col As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim i As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If i = -1 Then Exit Sub
        Dim swap As String
        Dim change As Integer = 1
        Do While change = 1
            change = 0
            For j = 1 To game.Data.StringListObj(i).Length
                If game.Data.StringListObj(i).Data(col, j) > game.Data.StringListObj(i).Data(col, j - 1) Then
                    For k = 0 To game.Data.StringListObj(i).Width
                        swap = game.Data.StringListObj(i).Data(k, j - 1)
                        game.Data.StringListObj(i).Data(k, j - 1) = game.Data.StringListObj(i).Data(k, j)
                        game.Data.StringListObj(i).Data(k, j) = swap
                        change = 1
                    Next
                End If
            Next
        Loop
    End Sub

End Class
