' Holds the AI's per-turn working state as public arrays and runs a regime's execution phase plus
' several setup passes. ExecuteAI plays hand cards, rebuilds categories and the FighterMatrix of
' hostile fighter reach, caches group HQs, ranks groups by summed power and hands each group with
' a unit on the map to MoveAndAttackCorps through the OpGroup field, then runs transfers, unit
' labels and a supply matrix. The setup passes tune air intercept stops, lay roads along predicted
' paths from locations and build location types by priority. Results of events and move
' predictions come back through game.EditObj fields such as AreaX, AreaY, UnitSelected and
' TempValue(0), read right after each call.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Fixed-size scratch grids: a bound of 150 gives indices 0 to 150 on each axis, so they hold
    ''' at most 151 by 151 hexes.
    ''' </summary>
    Public ptemp(150, 150) As Integer
    Public ptemp2(150, 150) As Integer
    Public ptemp3(150, 150) As Integer
    ''' <summary>
    ''' Fixed scratch arrays of 5000 entries each, indices 0 to 4999.
    ''' </summary>
    Public atemp(4999) As Integer
    Public atemp2(4999) As Integer
    Public ptempb(4999) As Boolean
    Public stemp(4999) As Integer
    Public pmatrix As New MapMatrix2Boolean(150, 150)
    Public TscoreMatrix(150, 150) As Integer
    Public TscoreCounterMatrix(150, 150) As Integer
    Public AreaClosestEnemy(0) As Integer
    Public SupplyMatrix(1, 1) As Integer
    Public SupplyCounterMatrix(1, 1) As Integer
    Public SupplyTempOwnerMatrix(1, 1) As Integer
    Public SupplyMatrixReal(1, 1) As Integer
    Public SupplyMatrixPrognosis(1, 1) As Integer
    Public SupplyMatrixPrognosisEasyRoads(1, 1) As Integer
    Public SupplyMatrixRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixPrognosisCameFrom(1, 1) As Coordinate
    Public SupplyMatrixOpHQReal(1, 1) As Integer
    Public SupplyMatrixOpHQPrognosis(1, 1) As Integer
    Public SupplyMatrixOpHQRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixOpHQPrognosisCameFrom(1, 1) As Coordinate
    Public FullAdvanceMatrix(150, 150) As Integer
    Public SupplyMatrixEnemyReal(1, 1) As Integer
    Public SupplyMatrixEnemyPrognosis(1, 1) As Integer
    Public SupplyMatrixEnemyRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixEnemyPrognosisCameFrom(1, 1) As Coordinate
    Public SupplyMatrixDistance(1, 1) As Integer
    Public AdvanceAxisMatrix(150, 150) As Integer
    Public HexOccupyMatrix(1, 1) As Integer
    ''' <summary>
    ''' Summed fighter power of hostile units that can reach each hex; MakeFighterCoverage resizes
    ''' it to map 0 and rebuilds it from zero on every call.
    ''' </summary>
    Public FighterMatrix(1, 1) As Integer
    ''' <summary>
    ''' Stacks of 91 full-map grids (slots 0 to 90); MoveMatrixUnit, MoveMatrixCloseRoad and the
    ''' marker arrays below use the same 0 to 90 slot range.
    ''' </summary>
    Public MoveMatrix(90, 150, 150) As Integer
    Public MoveMatrixCameFrom(90, 150, 150) As sCoordinate
    Public MoveMatrixUnit(90) As Integer
    Public MoveMatrixCloseRoad(90) As Coordinate
    Public AreaSupplyBorderCount(0) As Integer
    Public AreaSupplyBorder(0, 0) As Integer
    Public AreaSupplyBorderEither(0, 0) As Integer
    Public AreasupplyborderSea(0, 0) As Integer
    Public RandomAreaNeighbourCount(0) As Integer
    Public RandomAreaNeighbour(0, 0) As Integer
    Public EnemyMatrix(90, 150, 150) As Integer
    Public EnemyMatrixCameFrom(90, 150, 150) As sCoordinate
    Public EnemyMatrixUnit(90) As Integer
    Public EnemyMatrix2CameFrom(90, 150, 150) As sCoordinate
    Public EnemyMatrix2(90, 150, 150) As Integer
    Public MoveMatrixUnitMarker(90) As Integer
    Public TempMoveMatrixUnitMarker(90) As Integer
    Public HistoryMove(4999) As SimpleList
    Public CombatMatrix(1, 1) As Single
    Public tArea(1, 1) As Integer
    Public DistToTArea(1, 1) As Integer
    Public DistFromTArea(1, 1) As Integer
    Public TempOwner(1, 1) As Integer
    Public TempCounterOwner(1, 1) As Integer
    Public AreaGroup(1) As Integer
    Public AreaExtraVP(1) As Integer
    Public OldExtraVP(1) As Integer
    Public AreaMatrixNarrow(1, 1) As Integer
    Public AreaMatrixWide(1, 1) As Integer
    Public AreaBorderNoBridge(1, 1) As Integer
    Public AreaIsExtra(1) As Boolean
    Public AreaBroadBorder(1, 1) As Integer
    Public AreaNarrowBorder(1, 1) As Integer
    Public AreaBorder(1, 1) As Integer
    Public AreaWideBorder(1, 1) As Integer
    Public HisAreaDistance(1, 1) As Integer
    Public HisAreaDistanceFriendly(1, 1) As Integer
    Public AreaCenter(1) As Coordinate
    Public AreaBridges(1) As SimpleList
    Public AreaFuzzyVP(1) As Integer
    Public AreaDefensive(1) As Integer
    Public CorpsStrength(1) As Integer
    Public AreaStrength(1) As Integer
    Public CounterAttackPossible(1, 1) As Integer
    Public CorpsStrategic(1) As Boolean
    Public CorpsLoc(1) As Integer
    Public CorpsTarget(1) As Integer
    Public CorpsSource(1) As Integer
    Public CorpsMove(1) As Integer
    Public CorpsEngineer(1) As Boolean
    Public AreaOwner(1) As Integer
    Public AreaEnemy(1) As Integer
    Public AreaStartEnemy(1) As Integer
    Public AreaIsHistoricalArea(1) As Integer
    Public AreaCounterPower(1) As Integer
    Public AreaCounterDirections(1, 9) As Integer
    Public AreaCounterRegime(1, 9) As Integer
    Public AreaCounterStep(1) As Integer
    Public CorpsMoveProgress(1) As Integer
    Public CorpsStance(1) As Integer
    Public CorpsStartLoc(1) As Integer
    Public CorpsFirstAreaBattle(1) As Integer
    Public CorpsTopRatio(1) As Single
    ''' <summary>
    ''' Filled by ExecuteAI with GetGroupHQ for each group index, resized to GroupCounter + 1
    ''' entries first.
    ''' </summary>
    Public TempGroupHQ(1) As Integer
    Public CorpsTempStrength(1) As Integer
    Public FriendlySupply(1) As Integer
    Public StartFriendlySupply(1) As Integer
    Public EnemySupply(1) As Integer
    Public AreaSteps(1, 1) As Integer
    Public CorpsEntrench(1) As Integer
    Public EnemySupplyGone(1) As Integer
    Public StartEnemySupplyGone(1) As Integer
    Public CorpsAirStrength(1) As Integer
    Public CorpsTempAirStrength(1) As Integer
    Public CorpsAirEffect(1) As Integer
    Public corpsstartStrength(1) As Integer
    Public CorpsLandStrength(1) As Integer
    Public CorpsPowerLeft(1) As Integer
    Public CorpsAttack(1) As Integer
    Public CorpsDefend(1) As Integer
    Public GroupType(1) As Integer
    Public GroupHis(1) As Integer
    Public GroupName(1) As String
    Public GroupAttack(1) As Integer
    Public GroupDefend(1) As Integer
    Public GroupFallBack(1) As Integer
    Public GroupFollowUp(1) As Integer
    Public TempGroupTarget(1) As Integer
    Public GroupHQNeed(1) As Integer
    Public SeaBorder(1, 1) As Integer
    Public SeaMatrix(1, 1) As Integer
    ''' <summary>
    ''' Public and writable, so the starting value from STRATEGY_MINIMUMEPATURN can be changed by
    ''' callers.
    ''' </summary>
    Public DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE As Integer = STRATEGY_MINIMUMEPATURN
    Public DIFFICULTY_LEVEL_STRATEGY_MOVES As Integer = 500
    Public CONST_ARTMULTI As Single = 2
    Public CONST_AIRMULTI As Single = 1.5
    Public CONST_LANDDEFMULTI As Single = 2
    Public StrTempCorps(0) As Integer
    Public StrTempCorpsMod(0) As Single
    Public StrCurSides(0) As Integer
    Public StrCounterAttack(0, 0) As Integer
    Public StrLandEnemySupply(0) As Integer
    Public StartStrLandEnemySupply(0) As Integer
    Public StrOrigAreaOwner(0) As Integer
    Public StrAreaEntrench(0) As Integer
    Public StrAreaNegPow(0) As Integer
    Public LogTxt(0) As String
    Public LogTxt2(0) As String

    ''' <summary>
    ''' Every method reaches the game data through the stored game reference; LastRegime starts at
    ''' -1.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)
        MyBase.New()
        game = tgame
        LastRegime = -1
    End Sub

    ''' <summary>
    ''' Plays hand cards for each unit of the regime whose turn it is, always taking the first card
    ''' in the hand and looping while the hand is not empty. Branches that play a card and do not
    ''' Exit Do depend on the hand counter dropping for the loop to end; the eventgroup argument is
    ''' not read here.
    ''' </summary>
    Public Sub PlayCards(ByVal eventgroup As Integer)
        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim counter As Integer
        Dim card As Integer
        Dim Tlist As SimpleList
        Dim TempHQ As Integer
        Dim x As Integer
        Dim y As Integer
        Dim eventcounter As Integer


        '******PlayCard
        For h = 0 To game.Data.UnitCounter
            ' Only units with PreDef -1 and a historical record have a hand; the hand belongs to
            ' the historical entry, not to the unit.
            If game.Data.UnitObj(h).PreDef = -1 And game.Data.UnitObj(h).Historical > -1 Then
                If game.Data.UnitObj(h).Regime = game.Data.Turn Then
                    counter = game.Data.UnitObj(h).Historical
                    Do While game.Data.HistoricalUnitObj(counter).HandCardCounter > -1
                        ' The first hand slot is always the one played, so cards go out in hand
                        ' order.
                        card = game.Data.HistoricalUnitObj(counter).HandCard(0)


                        ' UnitSelected is set to the playing unit before the pre-event so the
                        ' event runs in that unit's context.
                        If game.Data.ActionCardObj(card).PreExecuteEvent > -1 Then
                            game.EditObj.UnitSelected = h
                            game.ProcessingObj.PlayCardPreEvent(card)
                        Else
                        End If


                        ' An AI label means an event chooses the target. AreaX and AreaY are reset
                        ' to -1 first so a value left from an earlier call is not taken as a
                        ' result.
                        If game.Data.ActionCardObj(card).AILabel > 0 Then
                            game.EditObj.AreaX = -1
                            game.EditObj.AreaY = -1
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(card).AILabel, game.Data.ActionCardObj(card).TempVar0, game.Data.ActionCardObj(card).TempVar1, h, -1, -1, -1, -1, -1)

                            ' Area card with a hex returned: play it and stop this unit's cards
                            ' for the turn.
                            If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 And game.Data.ActionCardObj(card).AreaSlot > -1 And game.Data.ActionCardObj(card).AreaValue > -1 Then
                                game.ProcessingObj.PlayCardByUnit(h, card)
                                Exit Do
                            ElseIf game.EditObj.AreaX > -1 And game.Data.ActionCardObj(card).UnitSelect = True Then
                                game.EditObj.UnitSelected = game.EditObj.AreaX
                                game.EditObj.AreaX = -1
                                game.EditObj.AreaY = -1
                                game.ProcessingObj.PlayCardByUnit(h, card)
                            Else
                                ' The event found no usable target, so the rest of the hand stays
                                ' unplayed this turn.
                                Exit Do
                            End If
                        Else
                            ' Without an AI event a unit target is drawn at random, weighted by
                            ' power. Each weight is Rnd times divisional power, and after an
                            ' ascending sort the last entry wins: with powers 100 and 40, draws of
                            ' 0.3 and 0.9 give 30 and 36, so the weaker unit wins that time.
                            If game.Data.ActionCardObj(card).UnitSelect = True Then
                                Tlist = New SimpleList
                                For i = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(i).TempUnitSelectable = True Then
                                        ' Candidates are the units whose TempUnitSelectable flag
                                        ' is set at this moment.
                                        Tlist.Add(i, Rnd() * GetDivisionalPower(i, -1), 0, 0, 0, 0, 0, True)
                                    End If
                                Next i
                                If Tlist.Counter > -1 Then
                                    Tlist.Sort()
                                    game.EditObj.UnitSelected = Tlist.Id(Tlist.Counter)
                                    game.ProcessingObj.PlayCardByUnit(h, card)
                                Else
                                End If
                                ' Ends this unit's card play whether or not a target was found.
                                Exit Do
                            ElseIf game.Data.ActionCardObj(card).AreaSlot > -1 And game.Data.ActionCardObj(card).AreaValue > -1 Then
                                Tlist = New SimpleList
                                For x = 0 To game.Data.MapObj(0).MapWidth
                                    For y = 0 To game.Data.MapObj(0).MapHeight
                                        If game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.ActionCardObj(card).AreaSlot) = game.Data.ActionCardObj(card).AreaValue Then
                                            ' Uniform random weights make the first entry after
                                            ' sorting a random pick; Data1 and Data2 carry the hex
                                            ' coordinates.
                                            Tlist.Add(x * 1000 + y, Rnd() * 5000, x, y, 0, 0, 0, True)
                                        End If
                                    Next y
                                Next x
                                If Tlist.Counter > -1 Then
                                    Tlist.Sort()
                                    game.EditObj.AreaX = Tlist.Data1(0)
                                    game.EditObj.AreaY = Tlist.Data2(0)
                                    game.ProcessingObj.PlayCardByUnit(h, card)
                                End If
                                Exit Do
                            Else
                                ' The card needs no target and is played directly, then the next
                                ' card in the hand is tried.
                                game.ProcessingObj.PlayCardByUnit(h, card)
                            End If
                        End If
                    Loop
                End If
            End If
        Next h
    End Sub

    Public Sub ExecuteAI()
        Dim i As Integer
        Dim TempValue As Integer
        Dim j As Integer
        Dim k As Integer
        Dim fooval As Integer
        Dim tlabel() As String
        Dim x1 As Integer
        Dim y1 As Integer
        Dim Entered As Integer
        Dim UnitHQ As Integer
        Dim Tlist As SimpleList
        Dim counter As Integer


        ' With no groups there is nothing to execute; AIRunning is cleared so the AI is marked
        ' finished.
        If GroupCounter < 0 Then
            game.AIRunning = False
            Exit Sub
        End If

        ' Progress display starts at 0 of 100.
        game.EditObj.TempAIString = "Setting up Execution"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ' Cards are played before categories, fighter coverage and any moves are computed.
        PlayCards(0)


        MakeTempCategories(False)
        MakeFighterCoverage()
        ' ReDim Preserve keeps existing HQ entries while matching the array to GroupCounter + 1
        ' groups.
        ReDim Preserve TempGroupHQ(GroupCounter)


        For i = 0 To GroupCounter
            TempGroupHQ(i) = GetGroupHQ(i)
        Next i


        '*******MoveAndAttack


        'Determine Pecking Order
        Tlist = New SimpleList
        ' Pecking order score per group: land power of its units plus air power times
        ' STRATEGY_MOVEDIVIDER, plus 9000 for each unit with attack style 3 whose followup equals
        ' its attack or is -1. Two such units add 18000.
        For i = 0 To GroupCounter
            TempValue = 0
            For j = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).AIGroup = i Then
                    TempValue = TempValue + game.HandyFunctionsObj.GetPowerPtsAbsolute(j, True, True)
                    TempValue = TempValue + game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(j) * STRATEGY_MOVEDIVIDER
                    If game.Data.UnitObj(j).AIAttackStyle = 3 Then
                        If game.Data.UnitObj(j).AIAttack = game.Data.UnitObj(j).AIFollowup Or _
                        game.Data.UnitObj(j).AIFollowup = -1 Then
                            TempValue = TempValue + 9000
                        End If
                    End If
                End If
            Next j
            Tlist.Add(i, TempValue, 0, 0, 0, 0, 0, True)
        Next i
        ' ReverseSort puts the highest score first, so the strongest groups move before the weaker
        ' ones.
        Tlist.ReverseSort()
        For k = 0 To Tlist.Counter
            i = Tlist.Id(k)
            TempValue = 0
            ' Scan stops at the first on-map unit of the group with PreDef -1.
            For j = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).AIGroup = i And game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).X > -1 Then
                    TempValue = TempValue + 1
                    Exit For
                ElseIf game.Data.UnitObj(j).Regime = game.Data.Turn Then
                    game.Data.UnitObj(j).SOInterceptRdnStop = STRATEGY_MINIMUMEPATURN
                End If
            Next j
            ' TempValue is only 0 or 1 here; groups with no unit on the map are skipped.
            If TempValue > 0 Then
                ' MoveAndAttackCorps takes no arguments, and OpGroup is set before it is called.
                OpGroup = i
                AddLog("")
                AddLog("Move And Attack for Corps = " & GroupName(OpGroup))
                ' j now holds the group's HQ unit; -1 means the group has no HQ and is logged as
                ' empty without moving.
                j = GetGroupHQ(OpGroup)
                If j > -1 Then

                    AddLog("Fallback = " & GetAreaName(game.Data.UnitObj(j).AIFallback, True))
                    AddLog("Defend = " & GetAreaName(game.Data.UnitObj(j).AIDefend, True))
                    AddLog("Attack = " & GetAreaName(game.Data.UnitObj(j).AIAttack, True))
                    AddLog("Followup = " & GetAreaName(game.Data.UnitObj(j).AIFollowup, True))
                    AddLog("AttackStyle = " & Str(game.Data.UnitObj(j).AIAttackStyle))
                    AddLog("--*||*--")
                    MoveAndAttackCorps()
                Else
                    AddLog("EMPTY CORPS")

                End If
            End If

        Next k
        ' Strategic transfers run only for regimes whose UberRegime is -1.
        If game.Data.RegimeObj(game.Data.Turn).UberRegime = -1 Then
            ExecuteStrategicTransfers(True)
        End If

        ' Per-unit debug labels are built after SetBackTempGroups, so they show the groups and
        ' orders as they stand after it.
        SetBackTempGroups()
        For i = 0 To game.Data.UnitCounter
            If GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).AIGroup > -1 Then
                ' The bound check keeps GroupName from being read with a group index above
                ' GroupCounter.
                If game.Data.UnitObj(i).AIGroup <= GroupCounter Then
                    game.Data.UnitObj(i).TempAIString = "Group =" & GroupName(game.Data.UnitObj(i).AIGroup) & _
                         ", Def= " & GetAreaName(game.Data.UnitObj(i).AIDefend, False) & ", Att= " & _
                         GetAreaName(game.Data.UnitObj(i).AIAttack, False) & ", Fol= " & _
                         GetAreaName(game.Data.UnitObj(i).AIFollowup, False) & ", Fall= " & _
                         GetAreaName(game.Data.UnitObj(i).AIFallback, False) & ", St= " & _
                         Str(game.Data.UnitObj(i).AIAttackStyle)
                End If
            End If
        Next i
        ' The supply matrix is rebuilt from the final positions before AIRunning is cleared.
        MakeSupplyMatrix(False, False)


        game.AIRunning = False
    End Sub

    ''' <summary>
    ''' Adds up, per hex, how much hostile fighter power could reach it. For each hostile air unit
    ''' with a fighter role share, a move prediction from its position marks every hex within its
    ''' readiness range, and power times the role percentage is added there. A unit with power 200
    ''' and 25 percent fighter role adds 50 to each reachable hex; overlapping units add together.
    ''' </summary>
    Public Sub MakeFighterCoverage()
        Dim i As Integer
        Dim j As Integer
        Dim Rdn As Integer
        Dim Power As Integer
        Dim x As Integer
        Dim y As Integer
        Dim ua As Integer
        Dim ub As Integer
        ' ReDim without Preserve sets every cell back to zero, sized to map 0.
        ReDim FighterMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For i = 0 To game.Data.UnitCounter
            ' Only regular units of other regimes, and of those only hostile ones, count.
            If game.Data.UnitObj(i).Regime <> game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.UnitObj(i).Regime, game.Data.Turn) = True Then
                    If game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) = True Then
                        j = GetAIRolePercent(i, ROLEFIGHTER)
                        If j > 0 Then
                            ' Range is the lowest air readiness scaled by RuleVar(147); a range of
                            ' 0 or less contributes nothing.
                            Rdn = game.HandyFunctionsObj.GetLowestAirRdn(i, True) * game.Data.RuleVar(147)
                            If Rdn > 0 Then
                                ' The prediction leaves its cost per hex in EditObj.TempValue(0),
                                ' which the grid loop below reads.
                                game.HandyFunctionsObj.MakeMovePrediction(i, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, False, False, True, False, True, Rdn, False, False, False, False, False, True, False, -1)
                                For x = 0 To game.Data.MapObj(0).MapWidth
                                    For y = 0 To game.Data.MapObj(0).MapHeight
                                        ' Hexes whose predicted cost is within the range are
                                        ' counted as covered.
                                        If game.EditObj.TempValue(0).Value(x, y) <= Rdn Then
                                            Power = GetUnitPower(i, True, -1, -1, -1, 2, False, 10, False, False, False)
                                            ' Scales power by the fighter role percentage j, which
                                            ' is 1 to 100 here.
                                            Power = CInt(Power * (j / 100))
                                            FighterMatrix(x, y) = FighterMatrix(x, y) + Power
                                        End If
                                    Next y
                                Next x
                            End If
                        End If
                    End If

                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Sets intercept readiness stops for the turn's air units from the balance of friendly and
    ''' hostile air power. RuleVar(842) both switches this off at 0 and scales friendly power; one
    ''' random roll against the resulting percentage decides for the whole regime whether to go on
    ''' alert.
    ''' </summary>
    Public Sub InitSetAirIntercept()
        Dim i As Integer
        Dim PowerHostile As Integer
        Dim PowerFriendly As Integer
        Dim Power As Integer
        Dim Percent As Integer
        Dim Ralert As Boolean

        ' A value of 0 disables this pass and leaves all intercept stops as they are.
        If game.Data.RuleVar(842) = 0 Then
            Exit Sub
        End If

        'Get Power ratios
        For i = 0 To game.Data.UnitCounter
            ' Every unit that is not allied with or the same as the turn's regime counts on the
            ' hostile side.
            If game.Data.UnitObj(i).PreDef = -1 Then
                Power = game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(i)
                If Power > 0 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(i).Regime, False) = True Then
                        PowerFriendly = PowerFriendly + Power
                    Else
                        PowerHostile = PowerHostile + Power
                    End If
                End If
            End If
        Next i

        'Apply RVAR
        PowerFriendly = CInt(PowerFriendly * game.Data.RuleVar(842))


        'Determine Percentage
        If PowerFriendly >= PowerHostile Then
            ' Also covers both totals being 0, so there is no division by zero; 100 is always
            ' above Rnd times 100, so alert is certain.
            Percent = 100
        Else
            ' Friendly 300 against hostile 600 gives 50, so alert has a 50 percent chance.
            Percent = CInt((100 * PowerFriendly) / PowerHostile)
        End If
        'Determine Call Alert
        If Percent > (Rnd() * 100) Then
            ' A single roll sets alert for every air unit of the regime.
            Ralert = True
        Else
            Ralert = False
        End If

        'Make Moves
        For i = 0 To game.Data.UnitCounter
            ' Only units of the turn's regime with air power are changed.
            If game.Data.UnitObj(i).PreDef = -1 Then
                Power = game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(i)
                If Power > 0 Then
                    If game.Data.Turn = game.Data.UnitObj(i).Regime Then
                        If Ralert = True Then
                            If Rnd() > 0.5 Then
                                ' On alert each unit has an even chance of a 75 stop or a
                                ' STRATEGY_MINIMUMEPATURN stop; without alert every unit gets 100.
                                game.Data.UnitObj(i).SOInterceptRdnStop = 75
                            Else
                                game.Data.UnitObj(i).SOInterceptRdnStop = STRATEGY_MINIMUMEPATURN
                            End If
                        Else
                            game.Data.UnitObj(i).SOInterceptRdnStop = 100
                        End If
                    End If
                End If
            End If
        Next i

    End Sub
    ''' <summary>
    ''' Sums the starting enemy strength of areas whose AreaBorder entry with the given area lies
    ''' between 1 and 98; 0 and 99 or more are left out, as are non-positive strengths.
    ''' </summary>
    Public Function GetEnemyOnArea(ByVal area As Integer) As Integer
        Dim i As Integer
        Dim TempValue As Integer
        For i = 0 To AreaCount
            If AreaBorder(i, area) > 0 And AreaBorder(i, area) < 99 Then
                If AreaStartEnemy(i) > 0 Then
                    TempValue = TempValue + AreaStartEnemy(i)
                End If
            End If
        Next i

        Return TempValue
    End Function

    ''' <summary>
    ''' Ratio of friendly corps strength near an area to the area's own strength. A group counts
    ''' once, with its full CorpsStrength, if its defend, attack or fallback area narrow-borders the
    ''' area (value 1 to 98), checked in that order. Groups of 300 and 200 against strength 250 give
    ''' 2.0; no friendly strength gives 0, and a zero area strength gives 999.
    ''' </summary>
    Public Function GetRatioOnArea(ByVal area As Integer) As Single
        Dim i As Integer
        Dim TempValue As Integer
        Dim DefStrength As Integer
        Dim j As Integer
        Dim Flag As Integer

        For j = 0 To GroupCounter
            i = GetGroupHQ(j)
            If i > -1 Then
                ' Any HQ with a defend area above AreaCount makes the whole result 1 at once; this
                ' also keeps AIDefend in range for the index below.
                If game.Data.UnitObj(i).AIDefend > AreaCount Then
                    Return 1
                End If
                ' Flag stops a group from being counted a second time through its attack or
                ' fallback area.
                Flag = 0
                If game.Data.UnitObj(i).AIDefend > -1 Then
                    If AreaNarrowBorder(game.Data.UnitObj(i).AIDefend, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(i).AIDefend, area) < 99 Then
                        TempValue = TempValue + CorpsStrength(j)
                        Flag = 1
                    End If
                End If
                If game.Data.UnitObj(i).AIAttack > -1 And game.Data.UnitObj(i).AIAttack <= AreaCount And Flag = 0 Then
                    If AreaNarrowBorder(game.Data.UnitObj(i).AIAttack, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(i).AIAttack, area) < 99 Then
                        TempValue = TempValue + CorpsStrength(j)
                        Flag = 1
                    End If
                End If
                If game.Data.UnitObj(i).AIFallback > -1 And game.Data.UnitObj(i).AIFallback <= AreaCount And Flag = 0 Then
                    If AreaNarrowBorder(game.Data.UnitObj(i).AIFallback, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(i).AIFallback, area) < 99 Then
                        TempValue = TempValue + CorpsStrength(j)

                        Flag = 1
                    End If
                End If
            End If
        Next j

        DefStrength = AreaStrength(area)
        If TempValue > 0 Then
            If DefStrength = 0 Then
                Return 999
            End If
            AddLog("Area = " & GetAreaName(area, True) & ", Ratio = " & Str(CSng(TempValue / DefStrength)))
            Return TempValue / DefStrength
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' A unit without a historical record never has the no-split flag.
    ''' </summary>
    Public Function HasThisHQNoSplit(ByVal unr As Integer) As Boolean
        If game.Data.UnitObj(unr).Historical = -1 Then
            Return False
        End If
        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).NoSplit = True Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Lays roads of type RuleVar(32) from each location of the turn's regime along a predicted
    ''' path. For each location in a narrow area, a move prediction is made from that area's centre;
    ''' if the location's cost is above RuleVar(51) and below 999, the came-from chain is followed
    ''' from the location, putting road on both facing sides of each step, until a hex has no on-map
    ''' predecessor. The roads are written into the map data itself.
    ''' </summary>
    Public Sub InitFreeRoads()
        Dim Direc As Integer
        Dim TempValue As Integer
        Dim bx As Integer
        Dim by As Integer
        Dim i As Integer
        Dim locx As Integer
        Dim locy As Integer
        Dim area As Integer
        Dim Regime As Integer
        Dim Flag As Integer
        Dim tpoint As Coordinate
        Dim x As Integer
        Dim y As Integer
        Dim counter As Integer
        Dim tid As Integer
        ' RuleVar(32) of -1 switches the pass off.
        If game.Data.RuleVar(32) = -1 Then
            Exit Sub
        End If

        For i = 0 To game.Data.LocCounter
            locx = game.Data.LocObj(i).X
            locy = game.Data.LocObj(i).Y

            Regime = game.Data.MapObj(0).HexObj(locx, locy).Regime
            If Regime = game.Data.Turn Then
                Direc = 0
                area = AreaMatrixNarrow(locx, locy)
                ' Locations outside any narrow area get no road.
                If area > -1 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, _
                                                 game.Data.RuleVar(3), AreaCenter(area).x, AreaCenter(area).y, 0, True, True, False, True, _
                                                 False, False, False, False, False, False, False, 0, False, False, False, False, _
                                                 -1, -1, -1, -1, 0, 9999, -1, 0)


                    ' Locations whose cost is within RuleVar(51) are left alone, and costs of 999
                    ' and above are not traced.
                    If game.EditObj.TempValue(0).Value(locx, locy) > game.Data.RuleVar(51) Then

                        If game.EditObj.TempValue(0).Value(locx, locy) < 999 Then
                            Flag = 1
                            Do While Flag = 1
                                Flag = 0
                                tpoint = game.EditObj.TempCameFrom(0).Value(locx, locy)
                                If tpoint.onmap = True Then
                                    ' HexFacing gives 1 to 6, so Direc is 0 to 5 for the side of
                                    ' the current hex facing its predecessor.
                                    Direc = game.HandyFunctionsObj.HexFacing(locx, locy, 0, tpoint.x, tpoint.y, 0) - 1
                                    game.Data.MapObj(0).HexObj(locx, locy).RoadType(Direc) = game.Data.RuleVar(32)

                                    ' The predecessor's matching side is the opposite one, three
                                    ' sides on modulo 6: facing 5 gives Direc 4, then 7, then 1.
                                    Direc = Direc + 3
                                    If Direc > 5 Then
                                        Direc = Direc - 6
                                    End If
                                    game.Data.MapObj(0).HexObj(tpoint.x, tpoint.y).RoadType(Direc) = game.Data.RuleVar(32)
                                    Flag = 1
                                    ' locx and locy are overwritten during the walk; the next
                                    ' location reloads them from LocObj.
                                    locx = tpoint.x
                                    locy = tpoint.y
                                End If
                            Loop
                        End If
                    End If
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Each round gathers every AI-buildable location type the regime can afford, scores a site for
    ''' it, and builds the single best one. The loop runs until a round finds no candidate. A type
    ''' qualifies only if resource points cover PPCost, each of its five regime slot needs is met
    ''' and each of its five required research fields is done.
    ''' </summary>
    Public Sub InitDecisions()
        'Purpose: Makes Initial Decisions
        'Creates Decision Lists
        'Selects best options and calls processingObj
        'and continues to other options until all decisions are taken

        Dim DecisionList As Integer
        Dim Buildcan As Integer
        Dim LocType As Integer
        Dim locname As String
        Dim Tlist As SimpleList
        Dim Found As Integer
        Dim tvalue As Integer
        Dim tlocX As Integer
        Dim tlocY As Integer
        Dim tlocType As Integer
        Dim data1 As Integer
        Dim Rounds As Integer
        Dim Rpoint As Coordinate
        Dim i As Integer
        Dim j As Integer
        Dim dataP As Integer
        Dim counter As Integer

        ' A round that finds any candidate builds one location and starts another round; the loop
        ' ends only when a round finds none.
        Do

            Rounds = Rounds + 1
            AddLog("INIT DECISION ROUND " & Str(Rounds))
            Found = 0
            Tlist = New SimpleList
            For LocType = 0 To game.Data.LocTypeCounter
                If game.Data.LocTypeObj(LocType).AICanBuild = True Then
                    Buildcan = 1
                    If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.LocTypeObj(LocType).PPCost Then
                        Buildcan = 0
                    End If
                    For i = 0 To 4
                        If game.Data.LocTypeObj(LocType).VarType(i) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.LocTypeObj(LocType).VarType(i)) < game.Data.LocTypeObj(LocType).VarQty(i) Then
                                Buildcan = 0
                            End If
                        End If
                        If game.Data.LocTypeObj(LocType).Research(i) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.LocTypeObj(LocType).Research(i)) = False Then
                                Buildcan = 0
                            End If
                        End If
                    Next i
                    If Buildcan = 1 Then
                        ' Cleared so the site event's answer in AreaX and AreaY is not mixed with
                        ' an older value.
                        game.EditObj.AreaX = -1
                        game.EditObj.AreaY = -1
                        If game.Data.LocTypeObj(LocType).AILocEvent > -1 Then
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.LocTypeObj(LocType).AILocEvent, LocType, -1, -1, -1, -1, -1, -1, -1)
                            Rpoint.x = game.EditObj.AreaX
                            Rpoint.y = game.EditObj.AreaY
                        Else
                            Rpoint = AutoFindLocationForLocType(LocType)
                        End If
                        ' A site is used only when found (x above -1) and TempValue(0) holds 1 at
                        ' that hex.
                        If Rpoint.x > -1 Then
                            If game.EditObj.TempValue(0).Value(Rpoint.x, Rpoint.y) = 1 Then
                                tvalue = game.Data.LocTypeObj(LocType).AIPriority
                                If game.Data.LocTypeObj(LocType).AIEvent > -1 Then
                                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.LocTypeObj(LocType).AIEvent, LocType, -1, -1, -1, -1, -1, -1, -1)
                                    ' The score event returns its bonus in AreaX, added to the
                                    ' type's AIPriority; only totals above 0 become candidates.
                                    tvalue = tvalue + game.EditObj.AreaX
                                End If
                                If tvalue > 0 Then
                                    ' counter is not reset between rounds, so candidate ids stay
                                    ' unique over the whole run.
                                    counter = counter + 1
                                    Tlist.Add(counter, tvalue, 1, LocType, Rpoint.x, Rpoint.y, 0, True)
                                    Found = 1
                                End If
                            End If
                        End If

                    End If
                End If
            Next LocType

            ' After the ascending sort the last entry has the highest score; every candidate is
            ' logged first.
            Tlist.Sort()
            For i = 0 To Tlist.Counter
                AddLog(Str(Tlist.Id(i)) & ", weight=" & Str(Tlist.Weight(i)) & " data= " & Str(Tlist.Data1(i)) & "," & Str(Tlist.Data2(i)) & "," & Str(Tlist.Data3(i)) & ",")
            Next i

            If Tlist.Counter > -1 Then
                data1 = Tlist.Data1(Tlist.Counter)
                tlocType = Tlist.Data2(Tlist.Counter)
                tlocX = Tlist.Data3(Tlist.Counter)
                tlocY = Tlist.Data4(Tlist.Counter)
                ' Every candidate is added with Data1 set to 1, so the chosen entry is always
                ' built.
                If data1 = 1 Then
                    game.ProcessingObj.Build(-1, tlocX, tlocY, 0, tlocType, game.Data.Turn)
                End If
            End If
        Loop Until Found = 0

    End Sub


End Class
