Partial Public Class ProcessingClass

    ''' <summary>
    ''' Ends the turn of the regime on turn. Its vassals' hexes and units go back to them
    ''' (SetUberOff), a regime that now has the VPs wins, and the regime's history starts again
    ''' from the map as it leaves it, so that its next replay shows what the others did meanwhile
    ''' (its read messages and its per-turn statistics are cleared with it).
    ''' </summary>
    Public Sub EndTurn()
        SetUberOff()
        CheckForWinner()
        game.HandyFunctionsObj.ClearHistory(game.Data.Turn)
        game.Data.InTurn = False
    End Sub

    ''' <summary>
    ''' Hands the turn to the next regime that is not asleep. Passing the last regime ends the round
    ''' (NewRound) and goes on from regime 0. In round 0 (a scenario just started) the game starts:
    ''' round 1 and the first awake regime. The scan stops after a second wrap, as the history
    ''' screen's does, should every regime sleep. The new regime's turn then starts (StartTurn).
    ''' </summary>
    Public Sub NextTurn()
        Dim regnr As Integer = game.Data.Turn
        Dim wraps As Integer = 0
        If game.Data.Round = 0 Then
            NewRound()
            regnr = -1
        End If
        Do
            regnr += 1
            If regnr > game.Data.RegimeCounter Then
                NewRound()
                regnr = 0
                wraps += 1
            End If
        Loop Until game.Data.RegimeObj(regnr).Sleep = False Or wraps > 1
        game.Data.Turn = regnr
        StartTurn()
    End Sub

    ''' <summary>
    ''' Ends a round and starts the next: every regime's extra statistics (RuleVar 650 to 652) are
    ''' kept for the round that ends, the round counter goes up (the date follows from it, see
    ''' StartData and AlternateRound) and the per-round statistics get a slot for the new round.
    ''' Round 1 starts the game: with shroud and peek on, each regime begins knowing the map.
    ''' </summary>
    Public Sub NewRound()
        Dim regnr As Integer
        If game.Data.Round > 0 Then
            For regnr = 0 To game.Data.RegimeCounter
                SetExtraStat(regnr)
            Next regnr
        End If
        game.Data.Round += 1
        game.HandyFunctionsObj.RedimStats()
        If game.Data.Round = 1 And game.Data.ShrowdOn = True And game.Data.ShrowdPeek = True Then
            For regnr = 0 To game.Data.RegimeCounter
                SetInitialPeek(regnr)
            Next regnr
        End If
    End Sub

    ''' <summary>
    ''' Starts the turn of the regime on turn, before its login (or its AI): vassals' hexes and
    ''' units join it (SetUberOn), AP penalties and moves reset, neutral hexes next to it are taken
    ''' (RuleVar 79), its recon and ZOC are rebuilt and ZOC conquest done, then anti-supply, production,
    ''' reinforcement, capacity, supply, supply use and AP (ApToSf, before DoTraining clears the
    ''' given-unit flag it reads), entrenchment, morale, training, location repair, cards and auto
    ''' events, and the TimeCheck events (which test CheckTurn and CheckRound themselves). A human
    ''' regime's hand-over is then saved when the AUTO SAVE preference is on.
    ''' </summary>
    Public Sub StartTurn()
        Dim regnr As Integer = game.Data.Turn
        game.Data.InTurn = False
        SetUberOn()
        InitialAPPenalty(regnr, True)
        If game.Data.RuleVar(79) = 1 Then AutoConquerNeutral(regnr)
        SetInitialReconAndZOC(regnr)
        IntialZOCConquestCheck(regnr)
        game.HandyFunctionsObj.DoAntiInfraDammage()
        LocationProduction()
        DoAutoReinforce()
        SetCapForUnitS()
        DoSupplySystem()
        ApToSf()
        DoEntrench(regnr)
        DoMorale(regnr)
        DoTraining(regnr)
        DoAutoRecoverLocations(regnr)
        DoDeckCards()
        DoAutoEvents()
        game.EventRelatedObj.DoCheckEvents(TriggerType.TimeCheck)
        If game.EditObj.AutoSave = True And game.Data.RegimeObj(regnr).AI = False Then
            Dim s As String = game.AppPath & "savedgames/autosave" & DataClass.CONSTFILEEXTENSIONAUTOSAVE
            System.IO.Directory.CreateDirectory(game.AppPath & "savedgames")
            game.Data.serialize(s)
            game.HandyFunctionsObj.ZipFile(s)
        End If
    End Sub

    ''' <summary>
    ''' Starts the AI's turn for the regime on turn on game.AIThread. AIRunning and AIThreadRunning
    ''' stay set while it runs; the thread ends with AIRunning off, and whoever waits for it (the
    ''' game loop screen or the history screen watching it) clears AIThreadRunning and closes the AI.
    ''' </summary>
    Public Sub StartAITurn()
        game.Data.InTurn = True
        game.AIRunning = True
        game.AIThreadRunning = True
        game.AIThread = New System.Threading.Thread(AddressOf AITurn)
        game.AIThread.Start()
    End Sub

    ''' <summary>
    ''' The AI thread: InitAI plans (it ends with AIRunning off, and stops early when another
    ''' regime of the same overlord has already moved, leaving LastRegime unset), then the HQs,
    ''' location building and free roads are set on its areas and groups, and ExecuteAI moves; the
    ''' regime then keeps its groups, which MakeGroups takes back on its next turn. MakeGroups takes
    ''' back only more than one group (AIGroupCounter > 0), so a regime's single group is put back
    ''' here, with CorpsLoc cleared as MakeGroups clears it, instead of the groups and area numbers
    ''' the previous AI regime left in the shared NewAIObj.
    ''' </summary>
    Private Sub AITurn()
        Dim r As RegimeClass = game.Data.RegimeObj(game.Data.Turn)
        If r.AIGroupCounter = 0 Then
            game.NewAIObj.GroupCounter = 0
            game.NewAIObj.GroupType = r.AIGroupType.Clone()
            game.NewAIObj.GroupName = r.AIGroupName.Clone()
            game.NewAIObj.GroupHis = r.AIGroupHis.Clone()
            game.NewAIObj.GroupAttack = r.AIGroupLastAttack.Clone()
            game.NewAIObj.GroupDefend = r.AIGroupLastDefend.Clone()
            game.NewAIObj.GroupFollowUp = r.AIGroupLastFollowUp.Clone()
            game.NewAIObj.GroupFallBack = r.AIGroupLastFallBack.Clone()
            ReDim game.NewAIObj.CorpsLoc(0)
        End If
        game.NewAIObj.InitAI()
        If game.NewAIObj.LastRegime = game.Data.Turn Then
            game.AIRunning = True
            game.NewAIObj.InitUnitHQs()
            game.NewAIObj.InitDecisions()
            game.NewAIObj.InitFreeRoads()
            game.NewAIObj.ExecuteAI()
            r.AIGroupCounter = game.NewAIObj.GroupCounter
            r.AIGroupType = game.NewAIObj.GroupType.Clone()
            r.AIGroupName = game.NewAIObj.GroupName.Clone()
            r.AIGroupHis = game.NewAIObj.GroupHis.Clone()
            r.AIGroupLastAttack = game.NewAIObj.GroupAttack.Clone()
            r.AIGroupLastDefend = game.NewAIObj.GroupDefend.Clone()
            r.AIGroupLastFollowUp = game.NewAIObj.GroupFollowUp.Clone()
            r.AIGroupLastFallBack = game.NewAIObj.GroupFallBack.Clone()
        End If
        game.AIRunning = False
    End Sub

End Class
