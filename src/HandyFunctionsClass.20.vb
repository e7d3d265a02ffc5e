' Holds game-rule calculations that read and adjust the shared game.Data model. These cover staff
' and power ratios for an HQ and its attached units, HQ command strength by distance, bonuses for
' units of one historical group fighting side by side, research and model cost scaling, per-round
' statistics arrays, and location production checks. Most functions only read the unit,
' subformation and type arrays, while DoResMod, RedimStats and UpgradeProduction write back into
' the model. DoResMod fills HistoricalUnitObj.StartSize, and the division-bonus functions award
' nothing unless that value exceeds 1. The Prognosis and UseTemp variants measure from TempX/TempY
' positions on map 0, and the attack variants read the attacking units from
' game.EditObj.TempUnitList.
Partial Public Class HandyFunctionsclass


    ''' <summary>
    ''' Returns unr's staff points as a percentage of the power points of unr plus every unit naming
    ''' unr as its HQ. For example, 20 staff against 40 power gives Int(0.5 * 100) = 50. With
    ''' combatmod the percentage is capped at 100 and then multiplied by the staff's experience
    ''' fraction, so 50 with all staff at Xp 50 becomes 25. A negative unr returns 0 before any
    ''' array access.
    ''' </summary>
    Function GetStaffPercent(ByVal unr As Integer, Optional ByVal combatmod As Boolean = False, Optional ByVal additionalstaffpts As Integer = 0, Optional ByVal additionalpowerpts As Integer = 0) As Integer

        ' combatmod changes the number so that it can be directly hooked into combat  (Staff X Experience)
        'additionalstaffpts and additionalpowerpts are used when we deduct HQ staffpoints and pawerpoints

        If unr < 0 Then Return 0

        Dim totalpower As Integer = 0
        Dim totalstaff As Integer = 0
        Dim i, db, ui As Integer

        ' Power is gathered across the whole group: unr itself and each unit whose HQ field equals
        ' unr.
        For i = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(i).HQ = unr Or i = unr Then 'it is this unit or one that declares this unit as its HQ

                For db = 0 To game.Data.UnitObj(i).SFCount
                    'staff points
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(db)).Type).StaffPts >= 1 Then Continue For

                    ' A subordinate that is itself an HQ adds no power here, while unr's own
                    ' subformations always count. Only types with Theater 0 add PowerPts times
                    ' Qty.
                    If i = unr Or game.Data.UnitObj(i).IsHQ = False Then
                        'everyone

                        'theater =1 -- sea only, -2 -- land onlu
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(db)).Type).Theater <> 0 Then Continue For

                        'power points
                        totalpower = totalpower + (game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(db)).Type).PowerPts * game.Data.SFObj(game.Data.UnitObj(i).SFList(db)).Qty)

                        'end everyone
                    End If
                Next db

            End If

        Next i

        ' modified by power pts reduction
        totalpower = totalpower + additionalpowerpts

        ' Staff is taken from unr's own subformations only, not from its subordinates. An SFCount
        ' of -1 leaves both sums at 0.
        If game.Data.UnitObj(unr).SFCount > -1 Then
            'total staff points in unit
            For db = 0 To game.Data.UnitObj(unr).SFCount
                'total raw staff points in unit
                totalstaff = totalstaff + (game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(db)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(db)).Qty)

                ' ui weights each staff contribution by Xp/100. Because ui is an Integer, the
                ' running sum is rounded on each assignment. For example, StaffPts 5, Qty 4 and Xp
                ' 50 add 10.
                ui = ui + (game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(db)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(db)).Qty * (game.Data.SFObj(game.Data.UnitObj(unr).SFList(db)).Xp / 100))

            Next db
        End If

        ' modified by staff pts reduction
        totalstaff = totalstaff + additionalstaffpts

        ' modifier is the staff's average experience fraction: ui 10 over 20 staff points gives
        ' 0.5. additionalstaffpts changes the denominator but not ui.
        Dim modifier As Single
        If totalstaff > 0 Then
            modifier = ui / totalstaff
        Else
            ' Without staff the modifier is 0, so the combat-mode result is always 0 in that case.
            modifier = 0
        End If

        Dim respercent As Integer
        ' Any group with no power points at all gets 999999, the same ceiling that clamps very
        ' large ratios.
        If totalpower > 0 Then

            respercent = Int((totalstaff / totalpower) * 100)

            If respercent > 999999 Then respercent = 999999

        Else
            respercent = 999999
        End If

        If combatmod = True Then
            If respercent > 100 Then
                respercent = 100
            End If
            ' Assigning the Single product back to an Integer rounds it, so 75 * 0.33 yields 25.
            respercent = respercent * modifier
        End If

        Return respercent

    End Function

    ''' <summary>
    ''' Gives the raw sum of StaffPts times Qty over unr's own subformations. This is the same total
    ''' GetStaffPercent builds before adding additionalstaffpts. A negative unr, or a unit with no
    ''' subformations, gives 0.
    ''' </summary>
    Function GetStaffPoints(ByVal unr As Integer) As Integer

        If unr < 0 Then Return 0

        Dim totalstaff As Integer = 0
        Dim db As Integer
        If game.Data.UnitObj(unr).SFCount > -1 Then
            'total staff points in unit
            For db = 0 To game.Data.UnitObj(unr).SFCount
                'total raw staff points in unit
                totalstaff = totalstaff + (game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(db)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(db)).Qty)
            Next db
        End If

        Return totalstaff
    End Function

    ''' <summary>
    ''' Scans units of the regime whose turn it is for HQs with any land, air or navy capacity.
    ''' Returns that unit's index if exactly one is found, -2 if none are found, and -1 if several
    ''' are found.
    ''' </summary>
    Function GetSingleCapHQ() As Integer 'New

        Dim i, counter, strc As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If (game.Data.UnitObj(i).IsHQ = True) And ((game.Data.UnitObj(i).LandCap > 0) Or (game.Data.UnitObj(i).AirCap > 0) Or (game.Data.UnitObj(i).NavyCap > 0)) Then
                    strc = i
                    counter = counter + 1
                End If
            End If
        Next i

        If counter = 1 Then
            Return strc
        ElseIf counter = 0 Then
            Return -2
        Else
            Return -1
        End If

    End Function


    ''' <summary>
    ''' Gives the group power total exactly as GetStaffPercent computes it, but without the
    ''' additionalpowerpts adjustment. Staff-carrying subformations are skipped, subordinate HQs are
    ''' skipped, and only Theater 0 types count. A negative unr returns 0.
    ''' </summary>
    Function GetGroupPowerPoints(ByVal unr As Integer) As Integer 'New
        If unr < 0 Then Return 0

        Dim i, db As Integer
        Dim totalpower As Integer = 0

        For i = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(i).HQ = unr Or i = unr Then 'it is this unit or one that declares this unit as its HQ

                For db = 0 To game.Data.UnitObj(i).SFCount
                    'everyone
                    'theater =1 -- sea only, -2 -- land onlu
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(db)).Type).StaffPts < 1 Then
                        ' Only the subformations of unr itself count for an HQ. A subordinate unit
                        ' flagged IsHQ contributes nothing.
                        If i <> unr And game.Data.UnitObj(i).IsHQ = True Then Continue For
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(db)).Type).Theater <> 0 Then Continue For

                        'power points
                        totalpower += (game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(db)).Type).PowerPts * game.Data.SFObj(game.Data.UnitObj(i).SFList(db)).Qty)
                    End If
                    'end everyone
                Next db
            End If
        Next i

        Return totalpower

    End Function

    ''' <summary>
    ''' Prepares game data after loading. It resets per-unit supply use and starting power, counts
    ''' live units per historical unit, and then scales research and model costs by the ratio of
    ''' total location production to ResMod.
    ''' </summary>
    Sub DoResMod()

        Dim requiredusg, historicalcount, ui, db, dc As Integer
        Dim resfactor As Single
        For ui = 0 To game.Data.UnitCounter
            game.Data.UnitObj(ui).SupplyConsume = 100
            ' StartPower stores GetPowerPtsAbsolute's result for each unit before any cost scaling
            ' happens.
            game.Data.UnitObj(ui).StartPower = GetPowerPtsAbsolute(ui, True, True)
        Next ui

        ' StartSize becomes the number of current units linked to each historical unit. The
        ' division-bonus functions require this count to exceed 1.
        For ui = 0 To game.Data.HistoricalUnitCounter
            historicalcount = 0
            For dc = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(dc).Historical = ui Then
                    historicalcount += 1
                End If
            Next dc

            game.Data.HistoricalUnitObj(ui).StartSize = historicalcount
        Next ui

        ' The early exits come after the reset and counting loops, so those loops always run even
        ' when no scaling follows.
        If game.Data.LocCounter = -1 Or game.Data.ResearchCounter = -1 Then Exit Sub

        If game.Data.ResMod < 1 Then Exit Sub
        For ui = 0 To game.Data.LocCounter
            requiredusg += game.Data.LocTypeObj(game.Data.LocObj(ui).Type).MaxProd
        Next ui

        ' For example, MaxProd summing to 300 with ResMod 100 gives a factor of 3. VB "/" divides
        ' in floating point, so fractional factors are kept.
        resfactor = requiredusg / game.Data.ResMod

        For ui = 0 To game.Data.ResearchCounter
            ' Only the first 20 PointCost entries are scaled, and zero or negative costs are left
            ' untouched.
            For db = 0 To 19
                If game.Data.ResearchObj(ui).PointCost(db) > 0 Then
                    game.Data.ResearchObj(ui).PointCost(db) = Int(game.Data.ResearchObj(ui).PointCost(db) * resfactor)
                    ' A scaled research cost never drops below 1. With a factor of 0.01, a cost of
                    ' 50 becomes Int(0.5) = 0 and is then raised to 1.
                    If game.Data.ResearchObj(ui).PointCost(db) < 1 Then game.Data.ResearchObj(ui).PointCost(db) = 1
                End If
            Next db
        Next ui

        For ui = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(ui).ModelCost > 0 Then
                game.Data.SFTypeObj(ui).ModelCost = Int(game.Data.SFTypeObj(ui).ModelCost * resfactor)
                ' Model costs are handled differently: a scaled value below 1 becomes 0 rather
                ' than 1.
                If game.Data.SFTypeObj(ui).ModelCost < 1 Then game.Data.SFTypeObj(ui).ModelCost = 0
            End If

        Next ui

    End Sub

    ''' <summary>
    ''' Returns the rule-variable bonus for how many other units of unr's historical group stand on
    ''' the same map within distance 1 of it. One neighbour reads RuleVar(143), two read 144, three
    ''' read 145, and four or more read 146. No neighbours, no historical link, or a StartSize of 1
    ''' or less gives 0.
    ''' </summary>
    Function GetDivBonus(ByVal unr As Integer) As Integer 'New 

        Dim div As Integer = 0
        If game.Data.UnitObj(unr).Historical > -1 Then
            Dim histnr As Integer = game.Data.UnitObj(unr).Historical
            If (game.Data.HistoricalUnitObj(histnr).StartSize > 1) Then
                Dim counter As Integer = 0
                Dim i As Integer

                For i = 0 To game.Data.UnitCounter
                    If (i <> unr) And (game.Data.UnitObj(i).Historical = histnr) And (game.Data.UnitObj(i).Map = game.Data.UnitObj(unr).Map) Then
                        If Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, 9999) <= 1 Then counter += 1
                    End If
                Next i

                Dim bns As Integer = 0
                If counter = 1 Then bns = game.Data.RuleVar(143)
                If counter = 2 Then bns = game.Data.RuleVar(144)
                If counter = 3 Then bns = game.Data.RuleVar(145)
                If counter >= 4 Then bns = game.Data.RuleVar(146)
                ' A negative rule value is clamped so the bonus is never below 0.
                If bns < 0 Then bns = 0

                Return bns
            End If

            Return 0
        Else : Return 0
        End If
    End Function
    ''' <summary>
    ''' Works like GetDivBonus for the simulator. Other units use TempX/TempY when set and fall back
    ''' to X/Y otherwise, every distance is measured on map 0, and no same-map test is made.
    ''' </summary>
    Function GetDivBonusPrognosis(ByVal unr As Integer) As Integer 'New 'for the simulator

        Dim div As Integer = 0
        If game.Data.UnitObj(unr).Historical > -1 Then
            Dim histnr As Integer = game.Data.UnitObj(unr).Historical
            If (game.Data.HistoricalUnitObj(histnr).StartSize > 1) Then
                Dim counter As Integer = 0
                Dim i As Integer

                For i = 0 To game.Data.UnitCounter
                    If (i <> unr) And (game.Data.UnitObj(i).Historical = histnr) Then
                        Dim unrX As Integer = game.Data.UnitObj(i).X
                        Dim unrY As Integer = game.Data.UnitObj(i).Y

                        'for the simulator begin
                        If game.Data.UnitObj(i).TempX > -1 Then unrX = game.Data.UnitObj(i).TempX
                        ' unr's own TempX/TempY are used without a -1 check, so unr must have a
                        ' simulated position.
                        If game.Data.UnitObj(i).TempY > -1 Then unrY = game.Data.UnitObj(i).TempY
                        'for the simulator end

                        If Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, unrX, unrY, 0, 9999) <= 1 Then counter += 1
                    End If
                Next i

                Dim bns As Integer = 0
                If counter = 1 Then bns = game.Data.RuleVar(143)
                If counter = 2 Then bns = game.Data.RuleVar(144)
                If counter = 3 Then bns = game.Data.RuleVar(145)
                If counter >= 4 Then bns = game.Data.RuleVar(146)
                If bns < 0 Then bns = 0

                Return bns
            End If

            Return 0
        Else : Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns an average division bonus for the attackers in TempUnitList striking hex tarx/tary.
    ''' Each historical group is evaluated once, through its first listed member. The group's bonus
    ''' is weighted by how many of its units attack.
    ''' </summary>
    Function GetDivBonusForAttack(ByVal tarx As Integer, ByVal tary As Integer, ByVal tarmap As Integer) As Integer 'New 

        ' divtemp starts at zeros on each call and marks groups already evaluated. Later members
        ' of the same group therefore add a maxcounter of 0.
        Dim divtemp(game.Data.HistoricalUnitCounter) As Integer

        Dim histnr, i, o, unr As Integer
        Dim counter, maxcounter, calcdiv As Integer
        Dim cdiv As Integer = 0
        Dim divsum As Integer = 0
        For o = 0 To game.EditObj.TempUnitList.counter
            unr = game.EditObj.TempUnitList.unr(o)
            counter = 0
            calcdiv = 0
            maxcounter = 0
            If game.Data.UnitObj(unr).Historical > -1 Then
                histnr = game.Data.UnitObj(unr).Historical
                If divtemp(histnr) = 0 Then
                    divtemp(histnr) = 1
                    maxcounter = 1
                    If (game.Data.HistoricalUnitObj(histnr).StartSize > 1) Then

                        For i = 0 To game.Data.UnitCounter
                            If (i <> unr) And (game.Data.UnitObj(i).Historical = histnr) Then
                                ' Group members that are also attacking count toward both the
                                ' weight and the bonus. Members that are not attacking count
                                ' toward the bonus only if they sit on tarmap within distance 1 of
                                ' the target.
                                If game.EditObj.TempUnitList.CheckIfPresent(i) = True Then
                                    maxcounter = maxcounter + 1
                                    counter = counter + 1
                                Else
                                    If tarmap = game.Data.UnitObj(i).Map Then
                                        If Distance(tarx, tary, tarmap, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, 9999) <= 1 Then _
                                        counter = counter + 1
                                    End If
                                End If
                            End If
                        Next i

                        calcdiv = 0
                        If counter = 1 Then calcdiv = game.Data.RuleVar(143)
                        If counter = 2 Then calcdiv = game.Data.RuleVar(144)
                        If counter = 3 Then calcdiv = game.Data.RuleVar(145)
                        If counter >= 4 Then calcdiv = game.Data.RuleVar(146)
                        If calcdiv < 0 Then calcdiv = 0

                    End If
                End If
            End If
            ' Units without a historical group, or from a group already counted, add 0 here and so
            ' do not dilute the average.
            cdiv = cdiv + maxcounter
            divsum = divsum + (maxcounter * calcdiv)
        Next o

        If cdiv = 0 Then Return 0

        ' For example, one group with 3 attackers and 1 unit adjacent to the target reaches
        ' counter 3 and gets RuleVar(145) with weight 3. A lone unit with StartSize 1 adds weight
        ' 1 and bonus 0. The result is 3*R145/4, rounded when assigned back to the Integer.
        divsum = divsum / cdiv


        Return divsum
    End Function

    ''' <summary>
    ''' Simulator version of GetDivBonusForAttack on map 0. Non-attacking group members are measured
    ''' from TempX/TempY with no fallback to X/Y and no map test.
    ''' </summary>
    Function GetDivBonusForAttackPrognosis(ByVal tarx As Integer, ByVal tary As Integer) As Integer

        For hi As Integer = 0 To game.Data.HistoricalUnitCounter
            ' htempb is a shared array, not a local one, so it is cleared here for each historical
            ' index. It must hold at least HistoricalUnitCounter+1 entries.
            htempb(hi) = False
        Next

        Dim histnr, i, o, unr As Integer
        Dim counter, maxcounter, calcdiv As Integer
        Dim cdiv As Integer = 0
        Dim divsum As Integer = 0
        For o = 0 To game.EditObj.TempUnitList.counter
            unr = game.EditObj.TempUnitList.unr(o)
            counter = 0
            calcdiv = 0
            maxcounter = 0

            If game.Data.UnitObj(unr).Historical > -1 Then
                histnr = game.Data.UnitObj(unr).Historical

                If htempb(histnr) = False Then

                    htempb(histnr) = True

                    maxcounter = 1
                    If (game.Data.HistoricalUnitObj(histnr).StartSize > 1) Then
                        For i = 0 To game.Data.UnitCounter
                            If (i <> unr) And (game.Data.UnitObj(i).Historical = histnr) Then
                                If game.EditObj.TempUnitList.CheckIfPresent(i) = True Then
                                    maxcounter = maxcounter + 1
                                    counter = counter + 1
                                Else
                                    If Distance(tarx, tary, 0, game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY, 0, 9999) <= 1 Then
                                        counter = counter + 1
                                    End If
                                End If
                            End If
                        Next i

                        calcdiv = 0
                        If counter = 1 Then calcdiv = game.Data.RuleVar(143)
                        If counter = 2 Then calcdiv = game.Data.RuleVar(144)
                        If counter = 3 Then calcdiv = game.Data.RuleVar(145)
                        If counter >= 4 Then calcdiv = game.Data.RuleVar(146)
                        If calcdiv < 0 Then calcdiv = 0

                    End If
                End If
            End If
            cdiv = cdiv + maxcounter
            divsum = divsum + (maxcounter * calcdiv)
        Next o

        If cdiv = 0 Then Return 0

        divsum = divsum / cdiv
        Return divsum
    End Function
    ''' <summary>
    ''' Returns unr's HQ strength as a percentage, computed as if its HQ were unit hq. If hq is not
    ''' flagged IsHQ, the distance is 99.
    ''' </summary>
    Function Gethqpowifhqis(ByVal unr As Integer, ByVal hq As Integer, Optional UseTemp As Boolean = False) As Integer 'New 


        Dim i, tempunr, xtempunr, ytempunr, maptempunr, mdistance As Integer
        tempunr = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).IsHQ = True And hq = i Then

                tempunr = i
                xtempunr = game.Data.UnitObj(i).X
                ytempunr = game.Data.UnitObj(i).Y
                maptempunr = game.Data.UnitObj(i).Map
                ' With UseTemp, the HQ's simulated position is used only when both temp
                ' coordinates are set, and it is treated as map 0.
                If UseTemp = True And game.Data.UnitObj(i).TempX > -1 And game.Data.UnitObj(i).TempY > -1 Then
                    xtempunr = game.Data.UnitObj(i).TempX
                    ytempunr = game.Data.UnitObj(i).TempY
                    maptempunr = 0
                End If

            End If
        Next i


        If tempunr > -1 Then
            ' The temp distance applies whenever UseTemp is set and unr has a TempX, even if the
            ' HQ kept its real position. A unit on a different map from the HQ gets distance 99.
            If UseTemp = True And game.Data.UnitObj(unr).TempX > -1 Then
                mdistance = Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, xtempunr, ytempunr, 0, 9999)
            Else
                If game.Data.UnitObj(unr).Map = maptempunr Then
                    mdistance = Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, xtempunr, ytempunr, maptempunr, 9999)
                Else
                    mdistance = 99
                End If
            End If
        Else
            mdistance = 99
        End If

        Dim hqpow As Integer

        If mdistance <= game.Data.RuleVar(73) Then
            hqpow = 100
        Else
            ' Up to RuleVar(73) hexes the strength is 100. Beyond that, each extra hex costs
            ' RuleVar(74) points, floored at 0. For example, limits 3 and 10 at distance 6 give
            ' 100 - 10 * 3 = 70.
            hqpow = 100 - (game.Data.RuleVar(74) * (mdistance - game.Data.RuleVar(73)))
            If 0 > hqpow Then hqpow = 0
        End If

        Return hqpow
    End Function

    ''' <summary>
    ''' Same calculation as Gethqpowifhqis, but the HQ is taken from unr's own HQ field. A unit
    ''' whose HQ is not an IsHQ unit gets distance 99.
    ''' </summary>
    Function Gethqpow(ByVal unr As Integer, Optional UseTemp As Boolean = False) As Integer 'New 

        Dim i, tempunr, xtempunr, ytempunr, maptempunr, mdistance As Integer
        tempunr = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).IsHQ = True Then
                If i = game.Data.UnitObj(unr).HQ Then
                    tempunr = i
                    xtempunr = game.Data.UnitObj(i).X
                    ytempunr = game.Data.UnitObj(i).Y
                    maptempunr = game.Data.UnitObj(i).Map
                    If UseTemp = True And game.Data.UnitObj(i).TempX > -1 And game.Data.UnitObj(i).TempY > -1 Then
                        xtempunr = game.Data.UnitObj(i).TempX
                        ytempunr = game.Data.UnitObj(i).TempY
                        maptempunr = 0
                    End If

                End If
            End If
        Next i


        If tempunr > -1 Then
            If UseTemp = True And game.Data.UnitObj(unr).TempX > -1 Then
                mdistance = Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, xtempunr, ytempunr, 0, 9999)
            Else
                If game.Data.UnitObj(unr).Map = maptempunr Then
                    mdistance = Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, xtempunr, ytempunr, maptempunr, 9999)
                Else
                    mdistance = 99
                End If
            End If
        Else
            mdistance = 99
        End If

        Dim hqpow As Integer

        If mdistance <= game.Data.RuleVar(73) Then
            hqpow = 100
        Else
            hqpow = 100 - (game.Data.RuleVar(74) * (mdistance - game.Data.RuleVar(73)))
            If 0 > hqpow Then hqpow = 0
        End If


        Return hqpow
    End Function

    ''' <summary>
    ''' Sizes each regime's statistics arrays to Round+1 in their last dimension. It then removes
    ''' river sides that border sea hexes, and resets production at locations whose type
    ''' auto-produces.
    ''' </summary>
    Sub RedimStats()

        Dim rci, hgtc, mapc, xc, yc As Integer

        ' In the first rounds the arrays are created fresh. Later rounds use ReDim Preserve so
        ' earlier rounds' figures survive as the round dimension grows.
        If game.Data.Round <= 1 Then
            For rci = 0 To game.Data.RegimeCounter
                ReDim game.Data.RegimeObj(rci).SLoss(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim game.Data.RegimeObj(rci).SKills(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim game.Data.RegimeObj(rci).SProd(game.Data.ItemTypeCounter, game.Data.Round + 1)
                ReDim game.Data.RegimeObj(rci).SPresent(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim game.Data.RegimeObj(rci).ExtraStat(2, game.Data.Round + 1)

                ReDim game.Data.RegimeObj(rci).SASKilled(game.Data.SFTypeCounter)
                ReDim game.Data.RegimeObj(rci).SASProdLost(game.Data.ItemTypeCounter)

            Next rci
        Else
            For rci = 0 To game.Data.RegimeCounter
                ReDim Preserve game.Data.RegimeObj(rci).SLoss(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim Preserve game.Data.RegimeObj(rci).SKills(game.Data.SFTypeCounter, game.Data.Round + 1)
                ' ReDim Preserve fails when a dimension other than the last changes, such as the
                ' item type count. In that case SProd is rebuilt empty and its history is lost.
                Try
                    ReDim Preserve game.Data.RegimeObj(rci).SProd(game.Data.ItemTypeCounter, game.Data.Round + 1)
                Catch
                    ReDim game.Data.RegimeObj(rci).SProd(game.Data.ItemTypeCounter, game.Data.Round + 1)
                End Try

                ReDim Preserve game.Data.RegimeObj(rci).SPresent(game.Data.SFTypeCounter, game.Data.Round + 1)
                ReDim Preserve game.Data.RegimeObj(rci).ExtraStat(2, game.Data.Round + 1)

                ReDim Preserve game.Data.RegimeObj(rci).SASKilled(game.Data.SFTypeCounter)
                ReDim Preserve game.Data.RegimeObj(rci).SASProdLost(game.Data.ItemTypeCounter)

            Next rci
        End If

        For mapc = 0 To game.Data.MapCounter
            For xc = 0 To game.Data.MapObj(mapc).MapWidth
                For yc = 0 To game.Data.MapObj(mapc).MapHeight
                    ' Each hex is checked on its six sides. A river edge into a sea hex is cleared
                    ' on both hexes, and HexFacing supplies the neighbour's side facing back.
                    For hgtc = 1 To 6
                        Dim rr As Coordinate = HexNeighbour(xc, yc, mapc, hgtc)
                        If rr.onmap = True Then
                            If game.Data.MapObj(mapc).HexObj(xc, yc).RiverType(hgtc - 1) > -1 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(mapc).HexObj(rr.x, rr.y).LandscapeType).IsSea = True Then
                                    game.Data.MapObj(mapc).HexObj(xc, yc).RiverType(hgtc - 1) = -1
                                    Dim hs As Integer = HexFacing(rr.x, rr.y, rr.map, xc, yc, mapc)
                                    game.Data.MapObj(mapc).HexObj(rr.x, rr.y).RiverType(hs - 1) = -1
                                End If
                            End If
                        End If
                    Next hgtc
                Next yc
            Next xc
        Next mapc


        For rci = 0 To game.Data.LocCounter
            ' Auto-producing locations get slot 0 set to the type's AutoProd at 100 percent and
            ' the other three slots emptied. UpgradeProduction may then swap slot 0 for a newer
            ' item.
            If game.Data.LocTypeObj(game.Data.LocObj(rci).Type).AutoProd > -1 Then
                For hgtc = 0 To 3
                    game.Data.LocObj(rci).Production(hgtc) = -1
                    game.Data.LocObj(rci).ProdPercent(hgtc) = 0
                Next hgtc
                game.Data.LocObj(rci).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(rci).Type).AutoProd
                game.Data.LocObj(rci).ProdPercent(0) = 100
                UpgradeProduction(rci)
            End If
        Next rci


        RedimTempValue(9999)
        RedimTempValue2(0)
        RedimTempValueSpecial(0)
    End Sub

    ''' <summary>
    ''' For one location held by the regime whose turn it is, replaces each production slot's item
    ''' with any item type that blocks it, when CanProduceItem allows that item.
    ''' </summary>
    Sub UpgradeProduction(ByVal locnr As Integer) 'New


        Dim counter As Integer
        Dim itc, tc, pc As Integer

        For itc = 0 To game.Data.ItemTypeCounter
            Dim blocksitem As Integer
            If game.Data.ItemTypeObj(itc).Blocks > -1 Then
                blocksitem = game.Data.ItemTypeObj(itc).Blocks

                ' This loop runs exactly once, for locnr.
                For tc = locnr To locnr
                    If game.Data.MapObj(game.Data.LocObj(tc).Map).HexObj(game.Data.LocObj(tc).X, game.Data.LocObj(tc).Y).Regime = game.Data.Turn Then
                        For pc = 0 To 3
                            If game.Data.LocObj(tc).Production(pc) = game.Data.ItemTypeObj(itc).Blocks Then
                                Dim canprodresult As CanProduceItemResult = game.HandyFunctionsObj.CanProduceItem(tc, game.Data.Turn, itc, -1, False, True)
                                If canprodresult.result = True Then
                                    ' Item types are visited in ascending index, so chains upgrade
                                    ' within one call only upward. If item 5 blocks 2 and item 8
                                    ' blocks 5, a slot goes 2 to 5 to 8. If item 3 blocks 5, it is
                                    ' never reached after the slot becomes 5.
                                    game.Data.LocObj(tc).Production(pc) = itc
                                    counter += 1
                                End If
                            End If
                        Next pc
                    End If
                Next tc
            End If
        Next itc
    End Sub

    ''' <summary>
    ''' Returns whether the location can produce at least one item type for regime regnr. This
    ''' depends on the location type's allowed item groups and on the location people's production
    ''' table for the regime's people group.
    ''' </summary>
    Function CanLocProduce(ByVal locnr As Integer, ByVal regnr As Integer) As Boolean 'New

        ' In round 0 every location counts as able to produce.
        If game.Data.Round = 0 Then Return True

        If game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).MaxProd < 1 Then Return False
        Dim prodmod As Integer

        For itc As Integer = 0 To game.Data.ItemTypeCounter

            If game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).ItemGroup(game.Data.ItemTypeObj(itc).ItemGroup) = True Then
                'can at least use the ItemGroup, now check ItemType

                prodmod = game.Data.ItemTypeObj(itc).UseProdMod

                ' UseProdMod 0 and 1 both read ProdMod, and 2 to 4 read ProdMod2 to ProdMod4. Any
                ' other value never makes an item count.
                If (prodmod = 0 Or prodmod = 1) And game.Data.PeopleObj(game.Data.LocObj(locnr).People).ProdMod(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup) > 0 Then Return True
                If prodmod = 2 And game.Data.PeopleObj(game.Data.LocObj(locnr).People).ProdMod2(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup) > 0 Then Return True
                If prodmod = 3 And game.Data.PeopleObj(game.Data.LocObj(locnr).People).ProdMod3(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup) > 0 Then Return True
                If prodmod = 4 And game.Data.PeopleObj(game.Data.LocObj(locnr).People).ProdMod4(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup) > 0 Then Return True

            End If

        Next itc

        Return False
    End Function

    ''' <summary>
    ''' Returns the supply an HQ holds beyond what its own subformations carry: Supply minus the sum
    ''' of SupplyCarry times Qty.
    ''' </summary>
    Function GetRealHQSupplyPts(ByVal unr As Integer) As Integer ' new
        Dim disabledsupply As Integer = 0
        Dim sw1, sw2, sw3 As Integer


        For sw1 = 0 To game.Data.UnitObj(unr).SFCount
            sw2 = game.Data.UnitObj(unr).SFList(sw1)
            sw3 = game.Data.SFObj(sw2).Type
            disabledsupply = disabledsupply + (game.Data.SFTypeObj(sw3).SupplyCarry * game.Data.SFObj(sw2).Qty)
        Next sw1

        disabledsupply = game.Data.UnitObj(unr).Supply - disabledsupply
        ' For example, Supply 500 with a carry of 300 gives 200. Supply below the carried amount
        ' gives 0, never a negative value.
        If 0 > disabledsupply Then disabledsupply = 0
        Return disabledsupply
    End Function

End Class
