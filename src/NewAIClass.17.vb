' Carries out the AI's chosen plans for the current operational group: it fights queued air,
' artillery and land attacks through CombatClass battles, and it moves units along a selected
' movement plan. While moving, it takes strategic road shortcuts, lets engineers build bridges,
' and lets a defending group blow bridges. The marker lists (MarkerList, ArtMarkerList,
' AirMarkerList, EngineerMarkerList) are shared state: Data3/Data4 hold a target hex, and Weight 1
' marks a marker still to be used. Attacks set Weight to 0 on every later marker with the same
' target. Movement reads MoveMatrix and MoveMatrixCameFrom for each unit slot, so these must be
' filled before ExecuteBestMove runs. It also calls game.HandyFunctionsObj.MakeMovePrediction
' before reading game.EditObj.TempValue and TempCameFrom.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns True if at least one battle was fought. It runs three passes in a fixed order, air,
    ''' then artillery, then land, so every land marker is scored after all air and artillery
    ''' battles of this call are resolved.
    ''' </summary>
    Function MaybeeExecuteAttackMarkers() As Boolean
        'Will try to pick attack markers. The method here is however extremely simple.
        'Just try to take out the easy targets. Any achieving of planned goals is much
        'too complicated task for this code.
        Dim TempLoc As Coordinate
        Dim z As Integer
        Dim a As Integer
        Dim a2 As Integer
        Dim a3 As Integer
        Dim ResultExe As Integer
        Dim ts As String
        MaybeeExecuteAttackMarkers = False
        ' An air marker is used only while its Weight is 1 and Data3 is above -1. Its score is
        ' computed afresh here, and only a positive score starts a battle.
        For z = 0 To AirMarkerList.Counter
            'AIR
            If AirMarkerList.Weight(z) = 1 And AirMarkerList.Data3(z) > -1 Then
                ResultExe = GetScoreForAirAttack(AirMarkerList.Data3(z), AirMarkerList.Data4(z), False, True)
                If ResultExe > 0 Then
                    ' Each battle gets a new CombatClass and a new game.EditObj.TempUnitList;
                    ' JoinUnitsAirAttack fills that list, and the same list is then passed to
                    ' Init.
                    game.TempCombat = New CombatClass(game)
                    TempLoc.x = AirMarkerList.Data3(z) : TempLoc.y = AirMarkerList.Data4(z)
                    game.EditObj.TempUnitList = New UnitList
                    JoinUnitsAirAttack(TempLoc.x, TempLoc.y, game.EditObj.TempUnitList)
                    AddLog("AIR ATTACK ON " & Str(TempLoc.x) & "," & Str(TempLoc.y) & " with points score = " & Str(ResultExe))
                    ' Builds one log line naming every joined unit, with a comma before each name
                    ' after the first.
                    ts = "PARTICIPANTS: "
                    For a = 0 To game.EditObj.TempUnitList.counter
                        If a > 0 Then ts = ts & ", "
                        ts = ts & game.Data.UnitObj(game.EditObj.TempUnitList.unr(a)).Name
                    Next a
                    AddLog(ts)
                    game.TempCombat.Init(TempLoc, 1, game.EditObj.TempUnitList, ROLETACTICALBOMBER)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                    MaybeeExecuteAttackMarkers = True
                    ' TempCombat is dropped and MakeTempMovementTypes(False) is called after each
                    ' battle, before the next marker is scored.
                    game.TempCombat = Nothing
                    MakeTempMovementTypes(False)
                    ' Clears Weight on every marker from index z onward that aims at the same hex,
                    ' this one included. Earlier indexes were already passed, so within this pass
                    ' a hex is attacked at most once even when several air markers target it.
                    For a = z To AirMarkerList.Counter
                        If AirMarkerList.Data3(a) = AirMarkerList.Data3(z) And AirMarkerList.Data4(a) = AirMarkerList.Data4(z) Then
                            AirMarkerList.Weight(a) = 0
                        End If
                    Next a
                End If
            End If
        Next z
        'ARTILLERY
        For z = 0 To ArtMarkerList.Counter
            ' Artillery markers need only Weight 1; Data3 is not checked here.
            If ArtMarkerList.Weight(z) = 1 Then
                ResultExe = GetScoreForArtAttack(ArtMarkerList.Data3(z), ArtMarkerList.Data4(z), False, True)
                If ResultExe > 0 Then
                    game.TempCombat = New CombatClass(game)
                    TempLoc.x = ArtMarkerList.Data3(z) : TempLoc.y = ArtMarkerList.Data4(z)
                    game.EditObj.TempUnitList = New UnitList
                    JoinUnitsArtilleryAttack(TempLoc.x, TempLoc.y, game.EditObj.TempUnitList)
                    AddLog("ARTILLERY ATTACK ON " & Str(TempLoc.x) & "," & Str(TempLoc.y) & " with points score = " & Str(ResultExe))
                    ts = "PARTICIPANTS: "
                    For a = 0 To game.EditObj.TempUnitList.counter
                        If a > 0 Then ts = ts & ", "
                        ts = ts & game.Data.UnitObj(game.EditObj.TempUnitList.unr(a)).Name
                    Next a
                    AddLog(ts)
                    ' The artillery battle is initialised with the ROLEPARATROOP constant, where
                    ' the air pass used ROLETACTICALBOMBER and the land pass uses the literal 2.
                    game.TempCombat.Init(TempLoc, 1, game.EditObj.TempUnitList, ROLEPARATROOP)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                    MaybeeExecuteAttackMarkers = True
                    game.TempCombat = Nothing
                    MakeTempMovementTypes(False)
                    For a = z To ArtMarkerList.Counter
                        If ArtMarkerList.Data3(a) = ArtMarkerList.Data3(z) And ArtMarkerList.Data4(a) = ArtMarkerList.Data4(z) Then
                            ArtMarkerList.Weight(a) = 0
                        End If
                    Next a
                End If
            End If
        Next z
        'LAND
        For z = 0 To MarkerList.Counter
            If MarkerList.Weight(z) = 1 Then
                ' CHECK is logged for every live land marker, and REAL TRY only when the score is
                ' positive, so the log shows how far each marker got.
                AddLog("CHECK")
                ResultExe = GetScoreForAttack(MarkerList.Data3(z), MarkerList.Data4(z), False, True)
                If ResultExe > 0 Then
                    AddLog("REAL TRY")
                    ' a2 is the minimum score a land attack needs. Both AIAttackStyle branches
                    ' assign the same constant, so the style of the group HQ does not change the
                    ' threshold.
                    a2 = ATTACK_MINIMUM_ACTUAL_ATTACK
                    a3 = GetGroupHQ(OpGroup)
                    If game.Data.UnitObj(a3).AIAttackStyle = 1 Then
                        a2 = ATTACK_MINIMUM_ACTUAL_ATTACK
                    End If
                    If game.Data.UnitObj(a3).AIAttackStyle = 3 Then
                        a2 = ATTACK_MINIMUM_ACTUAL_ATTACK
                    End If
                    If Attacker = True Then
                        ' When this side is the attacker and the corps ratio exceeds 1, the
                        ' threshold is divided by the square root of the ratio capped at 9, so it
                        ' can fall to a third at most. For example, ratio 4 gives a2/2, and ratio
                        ' 16 is capped to 9 and gives a2/3. The Double result is converted back
                        ' into the Integer a2.
                        If CorpsTopRatio(OpGroup) > 1 Then
                            a2 = a2 / System.Math.Sqrt(Math.Min(9, CorpsTopRatio(OpGroup)))
                        End If
                    End If
                    If ResultExe >= a2 Then
                        game.TempCombat = New CombatClass(game)
                        TempLoc.x = MarkerList.Data3(z) : TempLoc.y = MarkerList.Data4(z)
                        ' OrderType 2 is set before units are joined. The battle runs only if
                        ' JoinUnitsInLandAttack put at least one unit in the list (counter above
                        ' -1); otherwise nothing is fought and the marker keeps Weight 1.
                        game.EditObj.OrderType = 2
                        game.EditObj.TempUnitList = New UnitList
                        JoinUnitsInLandAttack(TempLoc.x, TempLoc.y, game.EditObj.TempUnitList)
                        If game.EditObj.TempUnitList.counter > -1 Then
                            AddLog("ATTACK ON " & Str(TempLoc.x) & "," & Str(TempLoc.y) & " with points score = " & Str(ResultExe))
                            ts = "PARTICIPANTS: "
                            For a = 0 To game.EditObj.TempUnitList.counter
                                If a > 0 Then ts = ts & ", "
                                ts = ts & game.Data.UnitObj(game.EditObj.TempUnitList.unr(a)).Name
                            Next a
                            AddLog(ts)
                            game.TempCombat.Init(TempLoc, 1, game.EditObj.TempUnitList, 2)
                            game.TempCombat.DoBattle()
                            game.TempCombat.EndBattle()
                            MaybeeExecuteAttackMarkers = True
                            game.TempCombat = Nothing
                            MakeTempMovementTypes(False)
                            For a = z To MarkerList.Counter
                                If MarkerList.Data3(a) = MarkerList.Data3(z) And MarkerList.Data4(a) = MarkerList.Data4(z) Then
                                    MarkerList.Weight(a) = 0
                                End If
                            Next a
                        End If
                    End If
                End If
            End If
        Next z
    End Function
    ''' <summary>
    ''' In each TempMove entry with Weight 1 or more, Data1 is a move-matrix slot (MoveMatrixUnit
    ''' maps it to a unit number) and Data3/Data4 is the ground destination. Data2 is an index into
    ''' AirMarkerList or EngineerMarkerList. After all moves, a defending group may try to blow
    ''' bridges.
    ''' </summary>
    Sub ExecuteBestMove(ByRef TempMove As SimpleList, ByVal IsSimulation As Boolean)
        'Executes a movement path that was selected.
        Dim z As Integer
        Dim b As Integer
        Dim i As Integer
        Dim c As Integer
        Dim i2 As Integer
        Dim z2 As Integer
        Dim TempDir As Integer
        Dim k As sCoordinate
        Dim TempX As Integer
        Dim TempY As Integer
        Dim TempBool As Integer
        Dim TempX2 As Integer
        Dim TempY2 As Integer
        Dim TempX3 As Integer
        Dim TempY3 As Integer
        Dim TempLoc As Coordinate
        ' Sets TempX/TempY of every unit to -1 before any movement starts.
        For z = 0 To game.Data.UnitCounter
            game.Data.UnitObj(z).TempX = -1 : game.Data.UnitObj(z).TempY = -1
        Next z
        For z = 0 To TempMove.Counter
            If TempMove.Weight(z) >= 1 Then
                i = TempMove.Data1(z)
                If i > -1 Then
                    b = MoveMatrixUnit(i)
                    ' The three values of c sort units into classes: c 0 takes HQs, c 1 takes
                    ' non-HQ categories 2, 3 and 5, and c 2 takes non-HQ categories 1, 4 and
                    ' anything 0 or below. These sets do not overlap, so a unit moves at most once
                    ' per entry. A unit whose category is above 5 and is not an HQ is not moved.
                    For c = 0 To 2
                        TempBool = 0
                        If c = 0 And game.Data.UnitObj(b).IsHQ = True Then TempBool = 1
                        If c = 1 And game.Data.UnitObj(b).TempCategory = 3 Then TempBool = 1
                        If c = 1 And game.Data.UnitObj(b).TempCategory = 2 Then TempBool = 1
                        If c = 1 And game.Data.UnitObj(b).TempCategory = 5 Then TempBool = 1
                        If c = 2 And game.Data.UnitObj(b).TempCategory = 1 Then TempBool = 1
                        If c = 2 And game.Data.UnitObj(b).TempCategory = 4 Then TempBool = 1
                        If c = 2 And game.Data.UnitObj(b).TempCategory <= 0 Then TempBool = 1
                        If c > 0 And game.Data.UnitObj(b).IsHQ = True Then TempBool = 0
                        If TempBool = 1 Then
                            TempX = game.Data.UnitObj(b).X : TempY = game.Data.UnitObj(b).Y
                            TempX2 = TempMove.Data3(z) : TempY2 = TempMove.Data4(z)
                            ' A strategic, non-air, non-HQ unit that CanBeStrategiclyTransferred
                            ' allows gets a new destination from GetCloseFriendlyRoadHex, called
                            ' with its current hex, 4 and slot i. If that location is off the map,
                            ' the planned destination stays.
                            If game.Data.UnitObj(b).TempStrategic = True Then
                                If Not game.Data.UnitObj(b).TempCategory = 3 Then
                                    If Not game.Data.UnitObj(b).IsHQ = True Then
                                        If CanBeStrategiclyTransferred(b) = True Then
                                            TempLoc = GetCloseFriendlyRoadHex(game.Data.UnitObj(b).X, game.Data.UnitObj(b).Y, 4, i)
                                            If TempLoc.onmap = True Then
                                                TempX2 = TempLoc.x : TempY2 = TempLoc.y
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Air units ignore Data3/Data4. They head for
                            ' AirMarkerList.Data1/Data2 at index TempMove.Data2(z), and move only
                            ' if they are not already there and the fresh prediction gives that
                            ' hex a value below 9999.
                            If game.Data.UnitObj(b).TempCategory = 3 Then 'AIR
                                TempX3 = AirMarkerList.Data1(TempMove.Data2(z)) : TempY3 = AirMarkerList.Data2(TempMove.Data2(z))
                                If Not (TempX = TempX3 And TempY = TempY3) Then
                                    game.HandyFunctionsObj.MakeMovePrediction(b, game.Data.UnitObj(b).X, game.Data.UnitObj(b).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1)
                                    If game.EditObj.TempValue(0).Value(TempX3, TempY3) < 9999 Then
                                        AddLog("AIR MOVING " & game.Data.UnitObj(b).Name & " TO <" & Str(TempX3) & "," & Str(TempY3) & ">")
                                        game.ProcessingObj.ExecuteMovement(b, TempX, TempY, 0, TempX3, TempY3, 0)
                                    End If
                                End If
                            Else
                                TempDir = 0
                                ' A MoveMatrix cost of 9999 or more means the plan never reaches
                                ' the destination, so the unit stays where it is and a log line
                                ' records why.
                                If MoveMatrix(i, TempX2, TempY2) < 9999 Then
                                    game.HandyFunctionsObj.MakeMovePrediction(b, game.Data.UnitObj(b).X, game.Data.UnitObj(b).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1)
                                    If Not (TempX = TempX2 And TempY = TempY2) Then
                                        ' Walks back from the destination along the
                                        ' MoveMatrixCameFrom chain. It stops at the first hex that
                                        ' has an on-map TempCameFrom entry in the fresh
                                        ' prediction, or at the unit's own hex. For example, with
                                        ' a plan A->B->C->D where the prediction covers only B, it
                                        ' steps D to C to B and the unit moves to B.
                                        Do Until game.EditObj.TempCameFrom(0).Value(TempX2, TempY2).onmap = True Or (TempX = TempX2 And TempY = TempY2)
                                            TempDir = TempDir + 1
                                            k = MoveMatrixCameFrom(i, TempX2, TempY2)
                                            TempLoc.x = k.x : TempLoc.y = k.y : TempLoc.onmap = k.onmap
                                            ' A (0,0) hex whose predecessor is also (0,0) ends the
                                            ' walk, and TempDir stops it after 200 steps, so a
                                            ' broken chain cannot loop forever.
                                            If TempX2 = 0 And TempY2 = 0 And TempLoc.x = 0 And TempLoc.y = 0 Then Exit Do
                                            TempX2 = TempLoc.x : TempY2 = TempLoc.y
                                            If TempDir > 199 Then
                                                Exit Do
                                            End If
                                        Loop
                                        ' If the walk ended on the unit's own hex nothing moves;
                                        ' otherwise the unit moves only when the prediction value
                                        ' at the reached hex is below 9999.
                                        If Not (TempX = TempX2 And TempY = TempY2) Then
                                            If game.EditObj.TempValue(0).Value(TempX2, TempY2) < 9999 Then
                                                AddLog("MOVING " & game.Data.UnitObj(b).Name & " TO <" & Str(TempX2) & "," & Str(TempY2) & ">")
                                                game.ProcessingObj.ExecuteMovement(b, TempX, TempY, 0, TempX2, TempY2, 0)
                                            End If
                                            ' Only an engineer (category 4) that actually stands
                                            ' on the reached hex tries to build, and only when
                                            ' EngineerMarkerList has entries. InfraHexHighlight
                                            ' runs on that hex before TempValue(0) is read at the
                                            ' marker's target.
                                            If game.Data.UnitObj(b).X = TempX2 And game.Data.UnitObj(b).Y = TempY2 Then
                                                If game.Data.UnitObj(b).TempCategory = 4 And EngineerMarkerList.Counter > -1 Then
                                                    game.HandyFunctionsObj.InfraHexHighlight(TempX2, TempY2, 0, b)
                                                    TempX3 = EngineerMarkerList.Data3(TempMove.Data2(z)) : TempY3 = EngineerMarkerList.Data4(TempMove.Data2(z))
                                                    If TempX3 > -1 Then
                                                        ' HexFacing minus 1 is the direction index passed to
                                                        ' BuildInfra. A result below 0, a target X of -1, or
                                                        ' a nonzero TempValue at the target means no bridge
                                                        ' is built.
                                                        TempDir = game.HandyFunctionsObj.HexFacing(TempX2, TempY2, 0, TempX3, TempY3, 0) - 1
                                                        If game.EditObj.TempValue(0).Value(TempX3, TempY3) = 0 And TempDir >= 0 Then
                                                            game.ProcessingObj.BuildInfra(b, TempX2, TempY2, 0, TempDir)
                                                            AddLog("ENGINEER " & game.Data.UnitObj(b).Name & " BUILD BRIDGE FROM <" & Str(TempX2) & "," & Str(TempY2) & "> to <" & Str(TempX3) & "," & Str(TempY3))
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    AddLog(game.Data.UnitObj(b).Name & " DID NOT MOVE. Because move prognosis thinks it can never reach that point. ")
                                End If
                            End If
                        End If
                    Next c
                End If
            End If
        Next z
        ' Runs only when the group is defending. It considers each unit of the current regime in
        ' OpGroup with PreDef -1, AIAttackStyle 1, category 1 or 4, and AIAttack -1, standing in a
        ' narrow area numbered above 0.
        If Attacker = False Then
            For b = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(b).PreDef = -1 Then
                    If game.Data.UnitObj(b).Regime = game.Data.Turn And game.Data.UnitObj(b).AIGroup = OpGroup Then
                        If game.Data.UnitObj(b).AIAttackStyle = 1 And (game.Data.UnitObj(b).TempCategory = 1 Or game.Data.UnitObj(b).TempCategory = 4) Then
                            i = AreaMatrixNarrow(game.Data.UnitObj(b).X, game.Data.UnitObj(b).Y)
                            If i > 0 And game.Data.UnitObj(b).AIAttack = -1 Then
                                If AreaBridges(i).Counter > -1 Then
                                    For c = 0 To AreaBridges(i).Counter
                                        i2 = AreaBridges(i).Id(c)
                                        If i2 > 0 Then
                                            ' A bridge entry stores its two ends as Data1/Data2
                                            ' and Data3/Data4. The unit may stand on either end,
                                            ' and the other end becomes the target. The attempt is
                                            ' made only if the regime holding the centre hex of
                                            ' area Id i2 is hostile to the current turn.
                                            If (AreaBridges(i).Data1(c) = game.Data.UnitObj(b).X And AreaBridges(i).Data2(c) = game.Data.UnitObj(b).Y) Or (AreaBridges(i).Data3(c) = game.Data.UnitObj(b).X And AreaBridges(i).Data4(c) = game.Data.UnitObj(b).Y) Then
                                                If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i2).x, AreaCenter(i2).y).Regime)) Then
                                                    ' OrderX/OrderY hold the unit's hex during the
                                                    ' attempt and are reset to -1 afterwards, whether or
                                                    ' not BlowBridge was called.
                                                    game.EditObj.OrderX = game.Data.UnitObj(b).X : game.EditObj.OrderY = game.Data.UnitObj(b).Y
                                                    If AreaBridges(i).Data1(c) = game.Data.UnitObj(b).X And AreaBridges(i).Data2(c) = game.Data.UnitObj(b).Y Then
                                                        TempX2 = AreaBridges(i).Data3(c) : TempY2 = AreaBridges(i).Data4(c)
                                                    Else
                                                        TempX2 = AreaBridges(i).Data1(c) : TempY2 = AreaBridges(i).Data2(c)
                                                    End If
                                                    z2 = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, 0, TempX2, TempY2, 0) - 1
                                                    If z2 >= 0 Then
                                                        ' The hex must actually have a bridge in direction
                                                        ' z2, and rule variables 505 and 809 must both be 0.
                                                        If game.Data.MapObj(0).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(z2) = True Then
                                                            If game.Data.RuleVar(505) = 0 And game.Data.RuleVar(809) = 0 Then
                                                                AddLog("BLOW BRIDGE ATTEMPT TOWARDS " & Str(TempX2) & "," & Str(TempY2))
                                                                game.ProcessingObj.BlowBridge(b, game.EditObj.OrderX, game.EditObj.OrderY, 0, z2)
                                                            End If
                                                        End If
                                                    End If
                                                    game.EditObj.OrderX = -1 : game.EditObj.OrderY = -1
                                                End If
                                            End If
                                        End If
                                    Next c
                                End If
                            End If
                        End If
                    End If
                End If
            Next b
        End If
    End Sub
    ''' <summary>
    ''' Returns the index of the first tlist entry whose Data1/Data2 equals the unit's current hex,
    ''' whatever its Weight or Data3, or -1 if no entry matches.
    ''' </summary>
    Function GetSameCoordinateMarker(ByVal unr As Integer, ByVal tlist As SimpleList) As Integer
        Dim z As Integer
        For z = 0 To tlist.Counter
            If tlist.Weight(z) = 5 Or tlist.Data3(z) = -1 Then
                If tlist.Data1(z) = game.Data.UnitObj(unr).X And tlist.Data2(z) = game.Data.UnitObj(unr).Y Then
                    Return z
                End If
            End If
            If tlist.Data1(z) = game.Data.UnitObj(unr).X And tlist.Data2(z) = game.Data.UnitObj(unr).Y Then
                Return z
            End If
        Next z
        Return -1
    End Function
    ''' <summary>
    ''' Picks a land target backed by support fire and a start hex from tMarkerlist for unit unr.
    ''' The first pass counts live land markers whose target also has a live artillery marker and a
    ''' live air marker. A support list whose Counter is below 1 (empty or one entry) counts as
    ''' covering every target. With no such marker the function returns -1.
    ''' </summary>
    Function ReturnShockAndAweMarker(ByVal tMarkerlist As SimpleList, ByVal trnd As Single, ByVal UnitSlot As Integer, ByVal unr As Integer) As Integer
        Dim z As Integer
        Dim NextArtTarget As Integer
        Dim NextAirTarget As Integer
        Dim ct As Integer
        Dim y As Integer
        Dim z3 As Integer
        ct = 0
        NextArtTarget = 0
        NextAirTarget = 0
        For z = 0 To MarkerList.Counter
            If MarkerList.Weight(z) = 1 Then
                NextArtTarget = 0 : NextAirTarget = 0
                For y = 0 To ArtMarkerList.Counter
                    If ArtMarkerList.Weight(y) = 1 And ArtMarkerList.Data3(y) = MarkerList.Data3(z) And ArtMarkerList.Data4(y) = MarkerList.Data4(z) Then
                        NextArtTarget = 1
                    End If
                Next y
                If ArtMarkerList.Counter < 1 Then
                    NextArtTarget = 1
                End If
                For y = 0 To AirMarkerList.Counter
                    If AirMarkerList.Weight(y) = 1 And AirMarkerList.Data3(y) = MarkerList.Data3(z) And AirMarkerList.Data4(y) = MarkerList.Data4(z) Then
                        NextAirTarget = 1
                    End If
                Next y
                If AirMarkerList.Counter < 1 Then
                    NextAirTarget = 1
                End If
                If NextArtTarget = 1 And NextAirTarget = 1 Then ct = ct + 1
            End If
        Next z
        If ct = 0 Then
            Return -1
        End If
        Dim ct2 As Integer
        Dim ct3 As Integer
        ' The second pass applies the same test and stops at the k-th qualifying marker, where k =
        ' Int(trnd * ct) + 1. For example, ct 3 and trnd 0.5 give Int(1.5) + 1 = 2, the second
        ' marker. A trnd of 1 or more makes k exceed ct, so nothing matches and -1 is returned.
        For z = 0 To MarkerList.Counter
            If MarkerList.Weight(z) = 1 Then
                NextArtTarget = 0 : NextAirTarget = 0
                For y = 0 To ArtMarkerList.Counter
                    If ArtMarkerList.Weight(y) = 1 And ArtMarkerList.Data3(y) = MarkerList.Data3(z) And ArtMarkerList.Data4(y) = MarkerList.Data4(z) Then
                        NextArtTarget = 1
                    End If
                Next y
                If ArtMarkerList.Counter < 1 Then
                    NextArtTarget = 1
                End If
                For y = 0 To AirMarkerList.Counter
                    If AirMarkerList.Weight(y) = 1 And AirMarkerList.Data3(y) = MarkerList.Data3(z) And AirMarkerList.Data4(y) = MarkerList.Data4(z) Then
                        NextAirTarget = 1
                    End If
                Next y
                If AirMarkerList.Counter < 1 Then
                    NextAirTarget = 1
                End If
                If NextArtTarget = 1 And NextAirTarget = 1 Then
                    ct2 = ct2 + 1
                    If ct2 = CInt(Int(trnd * ct)) + 1 Then
                        'Now we know which markercoordinate was selected!
                        'Next thing is that which best move area coordinate is selected
                        For z3 = 0 To tMarkerlist.Counter
                            ' Counts tMarkerlist entries aimed at the chosen target whose source
                            ' hex Data1/Data2 is either reachable for UnitSlot (MoveMatrix below
                            ' 9999) or the unit's own hex.
                            If MoveMatrix(UnitSlot, tMarkerlist.Data1(z3), tMarkerlist.Data2(z3)) < 9999 Or (game.Data.UnitObj(unr).X = tMarkerlist.Data1(z3) And game.Data.UnitObj(unr).Y = tMarkerlist.Data2(z3)) Then
                                If tMarkerlist.Data3(z3) = MarkerList.Data3(z) And tMarkerlist.Data4(z3) = MarkerList.Data4(z) Then
                                    ct3 = ct3 + 1
                                End If
                            End If
                        Next z3
                        Dim ct4 As Integer
                        ' ct4 is a random rank from 1 to ct3. For example, ct3 4 and Rnd 0.3 give
                        ' Int(1.2) + 1 = 2. The scan below repeats the same test and returns the
                        ' entry with that rank.
                        ct4 = CInt(Int(Rnd() * ct3)) + 1
                        If ct3 > 0 Then
                            Dim ct5 As Integer
                            For z3 = 0 To tMarkerlist.Counter
                                If MoveMatrix(UnitSlot, tMarkerlist.Data1(z3), tMarkerlist.Data2(z3)) < 9999 Or (game.Data.UnitObj(unr).X = tMarkerlist.Data1(z3) And game.Data.UnitObj(unr).Y = tMarkerlist.Data2(z3)) Then
                                    If tMarkerlist.Data3(z3) = MarkerList.Data3(z) And tMarkerlist.Data4(z3) = MarkerList.Data4(z) Then
                                        ct5 = ct5 + 1
                                    End If
                                End If
                                ' ct5 grows only on matching entries, so the first z3 where it
                                ' equals ct4 is that matching entry itself.
                                If ct5 = ct4 Then
                                    Return z3
                                End If
                            Next z3
                        End If
                        ' Once a target has been chosen the outer loop does not continue, so -1
                        ' here means that target has no usable start hex.
                        Return -1
                    End If
                End If
            End If
        Next z
        Return -1
    End Function
End Class
