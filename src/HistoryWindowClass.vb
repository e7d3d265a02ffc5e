''' <summary>
''' Replays one regime's recorded history on the map and a control strip, stepping by slider,
''' buttons, the P key or a timer-driven autoplay. StartSit copies the regime's stored per-map
''' snapshot into the EditObj working arrays and rewinds RealStepNr; Forward then applies recorded
''' steps on top of that copy, fills the battle, loss and info fields in EditObj, marks changed
''' hexes and scrolls the view. dostuff rebuilds every control from Curstep, EndStep and those
''' EditObj fields, so each handler changes state first and calls dostuff afterwards. Because
''' Forward only moves ahead, every backward move runs StartSit and replays from the start. When
''' opened to watch the AI for a single human player, handleTimer also tracks the AI thread, keeps
''' extending EndStep as new steps are recorded, and closes the window once no AI is running and the
''' exit condition is met.
''' </summary>
Public Class HistoryWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Sub part IDs returned by AddSubPart. dostuff removes every one whose ID is above 0 before
    ''' adding fresh parts, so a stale ID only causes a removal attempt.
    ''' </summary>
    Dim Info1Id, info2id, info3id, mapid, info4id, info5id, info6id As Integer
    Dim ExitId As Integer
    Dim MapListObj As ListClass
    Dim ViewAntiCapId As Integer
    Dim ViewAntiCapTextId As Integer
    Dim ViewAntiCap2Id As Integer
    Dim ViewAntiCapText2Id As Integer
    Dim ViewAntiCap3Id As Integer
    Dim ViewAntiCapText3Id As Integer
    Dim ViewHistoryId As Integer
    Dim ViewHistoryTextId As Integer
    Dim ViewSupplyId As Integer
    Dim ViewSupplyTextId As Integer
    Dim Slider1Id As Integer
    ''' <summary>
    ''' StartStep is -1 while the viewed regime has no recorded steps and 1 once it has, which
    ''' decides whether a slider is drawn. EndStep is the slider maximum taken from
    ''' GetRegimeHistoryTotSteps. Curstep counts the distinct step numbers Forward has applied since
    ''' the last StartSit.
    ''' </summary>
    Dim StartStep, EndStep, TotStep, Curstep As Integer
    ''' <summary>
    ''' StepNr of the last applied step: entries with a StepNr above it are still to be applied.
    ''' StartSit sets it one below the first entry's StepNr, so nothing counts as applied.
    ''' </summary>
    Dim RealStepNr As Integer
    ''' <summary>
    ''' Time of the last autoplay advance or timed refresh; handleTimer measures its delays from
    ''' here.
    ''' </summary>
    Dim showtime As Date
    Dim OptionsListId As Integer
    Dim OptionsListObj As ATListClass
    Dim OptionsList2Id As Integer
    Dim OptionsList2Obj As ATListClass
    Dim MiniMapId As Integer
    Dim AutoPlayID As Integer
    ''' <summary>
    ''' While true, handleTimer advances the replay one step whenever enough time has passed since
    ''' showtime.
    ''' </summary>
    Dim AutoPlay As Boolean
    Dim SpecialId, SpecialTextId As Integer
    ''' <summary>
    ''' HumanPlayer stays -1 for a plain history view; otherwise it holds the regime index of the
    ''' single human player watching the AI, which turns on the exit logic in handleTimer and the
    ''' exit button. Turny is the regime whose history is replayed.
    ''' </summary>
    Dim detail1, detail2, HumanPlayer, Turny, detailnr, SkipId As Integer
    ''' <summary>
    ''' lastregime is the Regime of the last entry Forward applied; the Next Regime button compares
    ''' it before and after each step.
    ''' </summary>
    Dim lastregime, lastendstep As Integer
    ''' <summary>
    ''' True while dostuff or dostuffonlyslider is rebuilding parts; handleTimer does not advance
    ''' the replay during that time.
    ''' </summary>
    Dim writing As Boolean

  
    Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1)

        ' The base window is built as wide as the screen; the other arguments are passed through
        ' unchanged.
        MyBase.New(tGame, tGame.ScreenWidth, 250, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)

        ' Builds the parts once with the fields still at their defaults; the call at the end
        ' rebuilds them after the replay state is set up.
        dostuff()
        StartStep = -1
        EndStep = 0
        lastendstep = 0
        TotStep = -1
        Curstep = 0
        HumanPlayer = -1
        ' Turny starts as the regime whose turn it is, so a normal history view replays the
        ' current regime's record.
        detailnr = game.EditObj.MapSelected
        Turny = game.Data.Turn
        game.EditObj.MiniMap = New Bitmap(1, 1)

        ' Watch mode applies only with exactly one human player and the TempAIWatch request set.
        ' The first regime that is neither AI nor asleep becomes HumanPlayer, autoplay starts, and
        ' its history is replayed instead of the current turn's.
        If game.HandyFunctionsObj.GetHumanPlayers() = 1 And game.EditObj.TempAIWatch = True Then
            For t As Integer = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(t).AI = False And game.Data.RegimeObj(t).Sleep = False Then
                    HumanPlayer = t
                    AutoPlay = True
                    Turny = HumanPlayer
                    game.EditObj.AIMoving = True
                    Exit For
                End If
            Next

        End If
        ' The watch request is consumed here so that the next time the window opens it is a plain
        ' history view unless the flag is set again.
        game.EditObj.TempAIWatch = False


        game.EditObj.HumanPlayer = HumanPlayer
        game.EditObj.OrderType = 26
        showtime = Now
        game.EditObj.HisInfoString = ""
        game.EditObj.HisLossCounter = -1

        ' HistoryStepCounter is the last index of HistoryStep, so -1 means nothing was recorded;
        ' StartStep and EndStep then stay at -1 and 0 and no slider is shown.
        If game.Data.RegimeObj(Turny).HistoryStepCounter > -1 Then
            StartStep = 1
            EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(Turny)
        End If

        ' Loads the baseline snapshot before any step is applied; Forward depends on the working
        ' arrays and RealStepNr it sets.
        Me.StartSit()

        ' handleTimer stores Curstep in LastHistoryStep when it leaves watch mode, so reopening
        ' resumes at that position. It is reset to -1 so only the first open after that resumes.
        If game.EditObj.LastHistoryStep > 0 Then
            Me.Forward(game.EditObj.LastHistoryStep)
            Curstep = game.EditObj.LastHistoryStep
            game.EditObj.LastHistoryStep = -1

        End If

        Me.dostuff()


    End Sub

    Sub StartSit()
        ReDim game.EditObj.HisForce(game.Data.MapCounter)
        ReDim game.EditObj.HisSFType(game.Data.MapCounter)
        ReDim game.EditObj.HisOwner(game.Data.MapCounter)
        ReDim game.EditObj.HisHis(game.Data.MapCounter)
        ReDim game.EditObj.HisDepth(game.Data.MapCounter)
        For mc As Integer = 0 To game.Data.MapCounter
            game.EditObj.HisForce(mc) = game.Data.RegimeObj(Turny).HistoryForce(mc).Clone
            game.EditObj.HisSFType(mc) = game.Data.RegimeObj(Turny).HistorySFType(mc).Clone
            game.EditObj.HisOwner(mc) = game.Data.RegimeObj(Turny).HistoryOwner(mc).Clone
            game.EditObj.HisHis(mc) = game.Data.RegimeObj(Turny).HistoryHis(mc).Clone
            game.EditObj.HisDepth(mc) = game.Data.RegimeObj(Turny).HistoryDepth(mc).Clone
        Next

        If game.Data.RegimeObj(Turny).HistoryStepCounter > -1 Then
            RealStepNr = game.Data.RegimeObj(Turny).HistoryStep(0).StepNr - 1
        End If
        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisHotMap = -1
        game.EditObj.HisLossCounter = -1
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisAttackType = -1
        game.EditObj.TempCoordList = New CoordList

    End Sub

    ''' <summary>
    ''' Applies the next `steps` distinct step numbers after RealStepNr to the working arrays.
    ''' Several entries can share one StepNr and count as a single step. Example: entries with
    ''' StepNr 5,5,6 and RealStepNr 4, steps 1: both 5s are applied (shift 1), the 6 makes shift 2,
    ''' so RealStepNr becomes 5 and the loop stops; the next call starts at the 6.
    ''' </summary>
    Sub Forward(ByVal steps As Integer)
        Dim detailnr2, detailnr5 As Integer
        Dim shift As Integer
        Dim cornerx, cornery, screenwi, screeenhi As Integer
        Dim ChangedCornerFlag As Boolean
        detailnr2 = -1
        Dim mynewcoord As Coordinate
        Dim a As Integer = 0
        ' Hot hex, losses, winner, info text and attack type start cleared on every call, so after
        ' Forward they describe only the steps it applied.
        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisHotMap = -1
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        game.EditObj.HisLossCounter = -1
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisLossDefReg = -1
        game.EditObj.HisLossAttReg = -1
        game.EditObj.HisInfoString = ""
        game.EditObj.HisAttackType = -1

        ' The previous selection is added to the marked list before stepping, so it stays marked
        ' with the hexes that change.
        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)


        ' Every entry is scanned from the start each call; those with a StepNr at or below
        ' RealStepNr were already applied and are skipped by the test below.
        For t As Integer = 0 To game.Data.RegimeObj(Turny).HistoryStepCounter

            If game.Data.RegimeObj(Turny).HistoryStep(t).StepNr > RealStepNr Then
                ' A new StepNr starts a new step; once shift passes the requested count,
                ' RealStepNr is set just below this entry so the next call begins exactly here.
                If game.Data.RegimeObj(Turny).HistoryStep(t).StepNr <> detailnr2 Then
                    shift += 1
                    detailnr2 = game.Data.RegimeObj(Turny).HistoryStep(t).StepNr
                    If shift > steps Then
                        RealStepNr = game.Data.RegimeObj(Turny).HistoryStep(t).StepNr - 1
                        Exit For
                    End If

                    ' Battle and info fields are cleared at each new step number, so after a jump
                    ' of several steps they reflect only the last step. The hot hex is not cleared
                    ' here, so it keeps the last attack anywhere in the batch.
                    game.EditObj.HisLossCounter = -1
                    game.EditObj.HisRegimeWon = -1
                    game.EditObj.HisLossDefReg = -1
                    game.EditObj.HisLossAttReg = -1
                    game.EditObj.HisInfoString = ""
                    game.EditObj.HisAttackType = -1
                Else
                    If shift > steps Then
                        RealStepNr = game.Data.RegimeObj(Turny).HistoryStep(t).StepNr - 1
                        Exit For
                    End If
                End If
                lastregime = game.Data.RegimeObj(Turny).HistoryStep(t).Regime
                ' Each entry overwrites one hex (map, X, Y) in all five working layers with the
                ' recorded values; the regime's own snapshot arrays stay untouched because
                ' StartSit gave the working arrays clones.
                game.EditObj.HisForce(game.Data.RegimeObj(Turny).HistoryStep(t).Map).value(game.Data.RegimeObj(Turny).HistoryStep(t).X, game.Data.RegimeObj(Turny).HistoryStep(t).Y) = game.Data.RegimeObj(Turny).HistoryStep(t).Force
                game.EditObj.HisSFType(game.Data.RegimeObj(Turny).HistoryStep(t).Map).value(game.Data.RegimeObj(Turny).HistoryStep(t).X, game.Data.RegimeObj(Turny).HistoryStep(t).Y) = game.Data.RegimeObj(Turny).HistoryStep(t).SFType
                game.EditObj.HisOwner(game.Data.RegimeObj(Turny).HistoryStep(t).Map).value(game.Data.RegimeObj(Turny).HistoryStep(t).X, game.Data.RegimeObj(Turny).HistoryStep(t).Y) = game.Data.RegimeObj(Turny).HistoryStep(t).Ownership
                game.EditObj.HisHis(game.Data.RegimeObj(Turny).HistoryStep(t).Map).value(game.Data.RegimeObj(Turny).HistoryStep(t).X, game.Data.RegimeObj(Turny).HistoryStep(t).Y) = game.Data.RegimeObj(Turny).HistoryStep(t).His
                game.EditObj.HisDepth(game.Data.RegimeObj(Turny).HistoryStep(t).Map).value(game.Data.RegimeObj(Turny).HistoryStep(t).X, game.Data.RegimeObj(Turny).HistoryStep(t).Y) = game.Data.RegimeObj(Turny).HistoryStep(t).Depth

                ' The changed hex and each of its six neighbours that lies on the map are added to
                ' the marked list.
                game.EditObj.TempCoordList.AddCoord(game.Data.RegimeObj(Turny).HistoryStep(t).X, game.Data.RegimeObj(Turny).HistoryStep(t).Y, game.Data.RegimeObj(Turny).HistoryStep(t).Map)
                For t2 As Integer = 1 To 6
                    mynewcoord = game.HandyFunctionsObj.HexNeighbour(game.Data.RegimeObj(Turny).HistoryStep(t).X, game.Data.RegimeObj(Turny).HistoryStep(t).Y, game.Data.RegimeObj(Turny).HistoryStep(t).Map, t2)
                    If mynewcoord.onmap Then
                        game.EditObj.TempCoordList.AddCoord(mynewcoord.x, mynewcoord.y, mynewcoord.map)
                    End If
                Next

                ' The selection follows each applied entry, so after the loop it sits on the last
                ' changed hex unless an attack overrides it below.
                game.SelectX = game.Data.RegimeObj(Turny).HistoryStep(t).X
                game.SelectY = game.Data.RegimeObj(Turny).HistoryStep(t).Y
                ' A step on another map switches the shown map and resets the view corner to 0,0;
                ' `a` records the switch so the marked list is replaced after the loop.
                If game.EditObj.MapSelected <> game.Data.RegimeObj(Turny).HistoryStep(t).Map Then
                    game.EditObj.MapSelected = game.Data.RegimeObj(Turny).HistoryStep(t).Map
                    game.CornerX = 0
                    game.CornerY = 0
                    a = 1


                End If

                ' Only a non-empty InfoString overwrites the current one, so the latest non-empty
                ' text among the applied entries is shown.
                If Len(game.Data.RegimeObj(Turny).HistoryStep(t).InfoString) > 0 Then
                    game.EditObj.HisInfoString = game.Data.RegimeObj(Turny).HistoryStep(t).InfoString

                End If

                ' An AttackOtherType above -1 marks the entry as an attack: its hex becomes the
                ' hot hex and its six AttackDirection values are copied into a fresh Neighbours
                ' object.
                If game.Data.RegimeObj(Turny).HistoryStep(t).AttackOtherType > -1 Then

                    game.EditObj.HisHotX = game.Data.RegimeObj(Turny).HistoryStep(t).X
                    game.EditObj.HisHotY = game.Data.RegimeObj(Turny).HistoryStep(t).Y
                    game.EditObj.HisHotMap = game.Data.RegimeObj(Turny).HistoryStep(t).Map
                    game.EditObj.HisNeighbour = New Neighbours
                    For x As Integer = 0 To 5
                        game.EditObj.HisNeighbour.data(x) = game.Data.RegimeObj(Turny).HistoryStep(t).AttackDirection(x)
                    Next
                    game.EditObj.HisAttackType = game.Data.RegimeObj(Turny).HistoryStep(t).AttackOtherType

                End If

                ' LossCounter is the last index of the loss arrays; the EditObj arrays are resized
                ' to LossCounter+1 entries and filled element by element, together with the winner
                ' and the two regimes involved.
                If game.Data.RegimeObj(Turny).HistoryStep(t).LossCounter > -1 Then
                    ReDim game.EditObj.HisLossAttacker(game.Data.RegimeObj(Turny).HistoryStep(t).LossCounter)
                    ReDim game.EditObj.HisLossDEAD(game.Data.RegimeObj(Turny).HistoryStep(t).LossCounter)
                    ReDim game.EditObj.HisLossOK(game.Data.RegimeObj(Turny).HistoryStep(t).LossCounter)
                    ReDim game.EditObj.HisLossSFType(game.Data.RegimeObj(Turny).HistoryStep(t).LossCounter)
                    game.EditObj.HisLossCounter = game.Data.RegimeObj(Turny).HistoryStep(t).LossCounter
                    For t2 As Integer = 0 To game.Data.RegimeObj(Turny).HistoryStep(t).LossCounter
                        game.EditObj.HisLossAttacker(t2) = game.Data.RegimeObj(Turny).HistoryStep(t).LossAttacker(t2)
                        game.EditObj.HisLossDEAD(t2) = game.Data.RegimeObj(Turny).HistoryStep(t).LossDEAD(t2)
                        game.EditObj.HisLossOK(t2) = game.Data.RegimeObj(Turny).HistoryStep(t).LossOK(t2)
                        game.EditObj.HisLossSFType(t2) = game.Data.RegimeObj(Turny).HistoryStep(t).LossSFType(t2)
                    Next
                    game.EditObj.HisRegimeWon = game.Data.RegimeObj(Turny).HistoryStep(t).LossRegimeWin
                    game.EditObj.HisLossAttReg = game.Data.RegimeObj(Turny).HistoryStep(t).LossAttReg
                    game.EditObj.HisLossDefReg = game.Data.RegimeObj(Turny).HistoryStep(t).LossDefReg

                End If


            End If
        Next
        ' When the applied steps included an attack, the selection jumps to that hex, even if
        ' later entries changed other hexes.
        If game.EditObj.HisHotX > -1 And game.EditObj.HisHotY > -1 Then
            game.SelectX = game.EditObj.HisHotX
            game.SelectY = game.EditObj.HisHotY
            game.EditObj.MapSelected = game.EditObj.HisHotMap
        End If


        ' Rough count of columns and rows in view, from the screen size with 200 pixels of height
        ' reserved. Example: a 1280 by 1024 screen gives CInt(1280/53)=24 columns and
        ' CInt(824/48)=17 rows.
        screenwi = CInt(game.ScreenWidth / 53)
        screeenhi = CInt((game.ScreenHeight - 200) / 48)
        ChangedCornerFlag = False

        ' The view needs to move when the selection is within 1 hex of the left or top edge or
        ' within 2 of the right or bottom edge. Example: CornerX 10, screenwi 24 triggers for
        ' SelectX at most 11 or at least 32.
        If game.SelectX <= game.CornerX + 1 Then ChangedCornerFlag = True
        If game.SelectY <= game.CornerY + 1 Then ChangedCornerFlag = True
        If game.SelectX >= game.CornerX + screenwi - 2 Then ChangedCornerFlag = True
        If game.SelectY >= game.CornerY + screeenhi - 2 Then ChangedCornerFlag = True

        ' After a map switch the marked hexes mix coordinates from two maps, so the list is
        ' replaced by an empty one.
        If a = 1 Then
            game.EditObj.TempCoordList = New CoordList ' no marca..
        End If
        ' When the view scrolls, the marked list is also emptied before the new corner is worked
        ' out.
        If ChangedCornerFlag Then
            game.EditObj.TempCoordList = New CoordList ' no marca..

            ' Target corner puts the selection in the middle of the view, clamped at 0. Example:
            ' SelectX 15 with 24 columns gives cornerx 3.
            cornerx = game.SelectX - (screenwi / 2)
            cornery = game.SelectY - (screeenhi / 2)
            If 0 > cornerx Then cornerx = 0
            If 0 > cornery Then cornery = 0


            ' The corner only moves when the target differs by more than 3 hexes, so small shifts
            ' leave the view still; a target of 0 is always taken when the corner is above 0.
            If Math.Abs(game.CornerX - cornerx) > 3 Then game.CornerX = cornerx
            If Math.Abs(game.CornerY - cornery) > 3 Then game.CornerY = cornery
            If cornerx = 0 And game.CornerX > 0 Then game.CornerX = 0
            If cornery = 0 And game.CornerY > 0 Then game.CornerY = 0

            ' The shift variable is reused here as a height reserve: 265 pixels, or 365 when Round
            ' is 0, which gives the row count used for the map-edge limit below.
            shift = 265
            If game.Data.Round = 0 Then shift += 100
            screenwi = CInt((game.ScreenWidth - 0) / 53)
            screeenhi = CInt((game.ScreenHeight - shift) / 48)
            ' If fewer columns or rows remain from the corner to the map edge than fit in view,
            ' the corner is pulled back so the view ends at the edge. Example: MapWidth 40,
            ' CornerX 30, 24 columns: 10 remain, so CornerX becomes 40-24+2=18.
            detailnr5 = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX
            detailnr2 = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY
            If screenwi > detailnr5 Then game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - screenwi + 2
            If screeenhi > detailnr2 Then game.CornerY = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - screeenhi + 1

            ' On a map smaller than the view the corner would go negative, so it is clamped to 0.
            If game.CornerX < 0 Then game.CornerX = 0
            If game.CornerY < 0 Then game.CornerY = 0

        End If

    End Sub

    ''' <summary>
    ''' The window framework's refresh rebuilds all parts from the current state.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        Me.dostuff()
    End Sub

    ''' <summary>
    ''' Rebuilds only the step slider and the exit button, leaving the other parts in place; writing
    ''' is held true during the rebuild as in dostuff.
    ''' </summary>
    Sub dostuffonlyslider()
        writing = True
        ' x centres a 1024-pixel-wide layout on the screen; e.g. a 1280-pixel screen gives
        ' (1280-1024)/2=128.
        Dim x As Integer = CInt((game.ScreenWidth - 1024) / 2)
        Dim y As Integer = 5
        If Slider1Id > 0 Then Me.RemoveSubPart(Slider1Id)
        If ExitId > 0 Then Me.RemoveSubPart(ExitId)

        If StartStep > -1 Then
            ' The slider runs from 0 to EndStep at Curstep; its label uses the larger of Curstep
            ' and EndStep, so it never reads past the total.
            Slider1Id = Me.AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(Math.Max(Curstep, EndStep)), 340, 0, EndStep, Curstep, False, 1, OwnBitmap, x + 5, y + 50, False), x + 5, y + 50, 340, 40, 0)

        End If


        ' The exit button is hidden only while watching the AI with its thread still running;
        ' handleTimer or the watch exit path closes the window then.
        If HumanPlayer = -1 Or game.AIThreadRunning = False Then
            ExitId = Me.AddSubPart(New LorvezaButtonPartClass(game.Backbutton, 0, "", OwnBitmap, x + 5, y + 10), x + 5, y + 10, 35, 35, 1)
        End If
        writing = False
    End Sub


    ''' <summary>
    ''' Removes every part by its stored ID, clears the background and draws all controls again from
    ''' Curstep, EndStep, AutoPlay, the AI flags and the EditObj battle fields Forward filled. Every
    ''' handler calls it after changing state.
    ''' </summary>
    Sub dostuff()
        Dim a, b As Integer
        Dim x, y As Integer
        Dim gr As Graphics
        Dim texti As String
        Dim listindex As Integer
        Dim maxnr As Integer
        Dim res As String
        Dim res2 As String
        writing = True
        Dim otype As Integer
        Dim stringy As String
        Dim currentmapsel As Integer

        If Info1Id > 0 Then Me.RemoveSubPart(Info1Id)
        If info2id > 0 Then Me.RemoveSubPart(info2id)
        If info3id > 0 Then Me.RemoveSubPart(info3id)
        If info4id > 0 Then Me.RemoveSubPart(info4id)
        If info5id > 0 Then Me.RemoveSubPart(info5id)
        If info6id > 0 Then Me.RemoveSubPart(info6id)
        If SpecialId > 0 Then Me.RemoveSubPart(SpecialId)
        If SpecialTextId > 0 Then Me.RemoveSubPart(SpecialTextId)
        If Slider1Id > 0 Then Me.RemoveSubPart(Slider1Id)
        If ExitId > 0 Then Me.RemoveSubPart(ExitId)
        If ViewAntiCapId > 0 Then Me.RemoveSubPart(ViewAntiCapId)
        If ViewAntiCapTextId > 0 Then Me.RemoveSubPart(ViewAntiCapTextId)
        If ViewHistoryId > 0 Then Me.RemoveSubPart(ViewHistoryId)
        If ViewHistoryTextId > 0 Then Me.RemoveSubPart(ViewHistoryTextId)
        If ViewAntiCap2Id > 0 Then Me.RemoveSubPart(ViewAntiCap2Id)
        If ViewAntiCapText2Id > 0 Then Me.RemoveSubPart(ViewAntiCapText2Id)
        If ViewAntiCap3Id > 0 Then Me.RemoveSubPart(ViewAntiCap3Id)
        If ViewAntiCapText3Id > 0 Then Me.RemoveSubPart(ViewAntiCapText3Id)
        If OptionsListId > 0 Then Me.RemoveSubPart(OptionsListId)
        If OptionsList2Id > 0 Then Me.RemoveSubPart(OptionsList2Id)

        If ViewSupplyId > 0 Then Me.RemoveSubPart(ViewSupplyId)
        If ViewSupplyTextId > 0 Then Me.RemoveSubPart(ViewSupplyTextId)
        If MiniMapId > 0 Then Me.RemoveSubPart(MiniMapId)
        If AutoPlayID > 0 Then Me.RemoveSubPart(AutoPlayID)
        If SkipId > 0 Then Me.RemoveSubPart(SkipId)
        If mapid > 0 Then Me.RemoveSubPart(mapid)

        ' Clearing the background drops all drawn content, so every part below must be added again
        ' on each call.
        Me.NewBackGroundAndClearAll(game.ScreenWidth, 250, -1)
        gr = Graphics.FromImage(OwnBitmap)

        x = CInt((game.ScreenWidth - 1024) / 2)
        y = 5
        DrawMod.DrawBlock(gr, 0, 0, game.ScreenWidth, 40, game.VicColor5.R, game.VicColor5.G, game.VicColor5.B, game.VicColor5.A)
        DrawMod.DrawBlock(gr, 0, 40, game.ScreenWidth, 10, game.VicColor4.R, game.VicColor4.G, game.VicColor4.B, game.VicColor4.A)
        DrawMod.drawLine(gr, 0, 50, game.ScreenWidth, 50, CInt(game.VicColor3.R), CInt(game.VicColor3.G), CInt(game.VicColor3.B), CInt(game.VicColor3.A), 1)

        ' EditObj.HumanPlayer is set again before the minimap is built; HumanPlayer is also passed
        ' to the minimap part.
        game.EditObj.HumanPlayer = HumanPlayer
        MiniMapId = Me.AddSubPart(New MiniMapPartClass(game, True, 200, 130, False, False, -1, -1, 0, HumanPlayer), x + 5, y + 102, 200, 130, 0)
        DrawMod.DrawRectangle(gr, x + 4, y + 101, 201, 131, DrawMod.TGame.VicColor3.R, DrawMod.TGame.VicColor3.G, DrawMod.TGame.VicColor3.B, DrawMod.TGame.VicColor3.A, 1)
        ' The map list appears only when there is more than one map. A map is listed in round 0,
        ' when it is visible, or when the shroud is off; each item carries its map index, so a
        ' click returns the index rather than the list position.
        If game.Data.MapCounter > 0 Then
            currentmapsel = -1
            maxnr = -1
            MapListObj = New ListClass
            For t As Integer = 0 To game.Data.MapCounter
                listindex = 0
                If game.Data.Round = 0 Then listindex = 1
                If game.Data.MapObj(t).CanSee Then listindex = 1
                If game.Data.ShrowdOn = False Then listindex = 1
                If listindex = 1 Then
                    maxnr += 1

                    texti = game.Data.MapObj(t).Name
                    MapListObj.add(texti, t, "", "", "", "", -1)

                    ' currentmapsel is the position within the filtered list, not the map index,
                    ' because hidden maps are skipped.
                    If game.EditObj.MapSelected = t Then currentmapsel = maxnr

                End If
            Next
            mapid = Me.AddSubPart(New ListSubPartClass(MapListObj, 6, 180, currentmapsel, game, False, "Maps", True, True, 0, False, 50, True, OwnBitmap, 220, 95, False), 220, 95, 120, 144, 0)


        End If

        If HumanPlayer = -1 Or game.AIThreadRunning = False Then
            ExitId = Me.AddSubPart(New LorvezaButtonPartClass(game.Backbutton, 0, "", OwnBitmap, 3, 3), 3, 3, 35, 35, 1)
        End If


        ' Status text: the AI thinking message names the regime whose turn it is; the finished
        ' message needs AIMoving still true with both AI flags off; otherwise the plain title is
        ' shown.
        If game.AIRunning Or game.AIThreadRunning Then
            info2id = Me.AddSubPart(New ATTextPartClass("AI " & game.Data.RegimeObj(game.Data.Turn).Name & " is thinking and moving", game.VicFont1, 350, 27, True, -1, "", False, True, -1, False), x + 350, 6, 325, 27, 0)
        Else
            If game.AIRunning = False And game.AIThreadRunning = False And game.EditObj.AIMoving Then
                info2id = Me.AddSubPart(New ATTextPartClass("AI has finished its turn", game.VicFont1, 350, 27, True, -1, "", False, True, -1, False), x + 350, 6, 325, 27, 0)
            Else
                info2id = Me.AddSubPart(New ATTextPartClass("History Screen", game.VicFont1, 350, 27, True, -1, "", False, False, -1, False), x + 350, 6, 325, 27, 0)
            End If
        End If

        ' The slider is drawn only when the regime has recorded history; StartStep is -1
        ' otherwise.
        If StartStep > -1 Then
            Slider1Id = Me.AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(Math.Max(Curstep, EndStep)), 365, 0, EndStep, Curstep, False, 1, OwnBitmap, x + 5, y + 50, False), x + 5, y + 50, 365, 40, 0)


        End If
        ' The usage hint fills the right area only at step 0, before any step has been applied.
        If Curstep = 0 Then

            info3id = Me.AddSubPart(New ATTextPartClass("Viewing History, Use Slider to view", game.VicFont2, 600, 192, True, -1, "", True, False, -1, False), x + 400, y + 49, 600, 192, 0)

        End If

        Info1Id = Me.AddSubPart(New TextButtonPartClass("Back", 150, "Click to start history again at step 0", OwnBitmap, x + 220, y + 132, False, False, 30, 13, Nothing, False, False), x + 220, y + 132, 150, 30, 1)
        SpecialId = Me.AddSubPart(New TextButtonPartClass("Next Battle", 150, "Click to forward to the next step in history where a battle is reported", OwnBitmap, x + 220, y + 164, False, False, 30, 13, Nothing, False, False), x + 220, y + 164, 150, 30, 1)
        SkipId = Me.AddSubPart(New TextButtonPartClass("Next Regime", 150, "Click to forward to the next step in history caused by another regime", OwnBitmap, x + 220, y + 196, False, False, 30, 13, Nothing, False, False), x + 220, y + 196, 150, 30, 1)

        ' The same button slot reads Stop while autoplay runs and Play otherwise; a click on it,
        ' or the P key, flips AutoPlay.
        If AutoPlay Then
            AutoPlayID = Me.AddSubPart(New TextButtonPartClass("Stop", 150, "Click to pause Autoplay [shortkey P]", OwnBitmap, x + 220, y + 100, False, False, 30, 13, Nothing, False, False), x + 220, y + 100, 150, 30, 1)
        Else
            AutoPlayID = Me.AddSubPart(New TextButtonPartClass("Play", 150, "Click to start Autoplay [shortkey P]", OwnBitmap, x + 220, y + 100, False, False, 30, 13, Nothing, False, False), x + 220, y + 100, 150, 30, 1)
        End If

        ' Loss panels are shown only when the last applied step reported losses. HisLossAttacker 1
        ' rows go to the attacker list, 0 rows to the defender list.
        If game.EditObj.HisLossCounter > -1 Then

            Try
                OptionsListObj = New ATListClass
                OptionsListObj.add("TYPE", -1, "START", "LOSS", "", "", -1, Nothing, -1, -1, -1)
                For t As Integer = 0 To game.EditObj.HisLossCounter

                    If game.EditObj.HisLossAttacker(t) = 1 Then
                        otype = game.EditObj.HisLossSFType(t)

                        ' START is OK plus DEAD and LOSS is DEAD, both multiplied by the type's
                        ' Ratio when it is above 0. Example: OK 3, DEAD 2, Ratio 10 gives START 50
                        ' and LOSS 20.
                        a = game.EditObj.HisLossOK(t) + game.EditObj.HisLossDEAD(t)
                        If game.Data.SFTypeObj(otype).Ratio > 0 Then a *= game.Data.SFTypeObj(otype).Ratio
                        b = game.EditObj.HisLossDEAD(t)
                        If game.Data.SFTypeObj(otype).Ratio > 0 Then b *= game.Data.SFTypeObj(otype).Ratio
                        texti = game.Data.SFTypeObj(otype).Name
                        res = Trim(Str(a))
                        res2 = Trim(Str(b))

                        OptionsListObj.add(texti, -1, res, res2, "", "", -1, Nothing, -1, -1, -1)
                    End If
                Next
                ' Any exception while building the attacker list, such as an out-of-range index,
                ' is swallowed, so that panel is simply left out and drawing continues.
                OptionsListId = Me.AddSubPart(New ATListSubPartClass(OptionsListObj, 7, 290, -1, game, True, "ATTACKER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossAttReg).Name), True, True, 0, True, 140, True, OwnBitmap, x + 400, y + 90), x + 400, y + 90, 290, 160, 0)
            Catch
            End Try

           
            Try
                OptionsList2Obj = New ATListClass
                OptionsList2Obj.add("TYPE", -1, "START", "LOSS", "", "", -1, Nothing, -1, -1, -1)
                For t As Integer = 0 To game.EditObj.HisLossCounter
                    If game.EditObj.HisLossAttacker(t) = 0 Then
                        otype = game.EditObj.HisLossSFType(t)
                        a = game.EditObj.HisLossOK(t) + game.EditObj.HisLossDEAD(t)
                        b = game.EditObj.HisLossDEAD(t)
                        If game.Data.SFTypeObj(otype).Ratio > 0 Then a *= game.Data.SFTypeObj(otype).Ratio
                        If game.Data.SFTypeObj(otype).Ratio > 0 Then b *= game.Data.SFTypeObj(otype).Ratio
                        texti = game.Data.SFTypeObj(otype).Name
                        res = Trim(Str(a))
                        res2 = Trim(Str(b))
                        OptionsList2Obj.add(texti, -1, res, res2, "", "", -1, Nothing, -1, -1, -1)
                    End If
                Next

                ' A defender regime below 0 is labelled with a neutral title instead of a regime
                ' name.
                If game.EditObj.HisLossDefReg < 0 Then
                    OptionsList2Id = Me.AddSubPart(New ATListSubPartClass(OptionsList2Obj, 7, 290, -1, game, True, "DEFENDER: NEUTRAL?", True, True, 0, True, 140, True, OwnBitmap, x + 710, y + 90), x + 710, y + 90, 290, 160, 0)
                Else
                    OptionsList2Id = Me.AddSubPart(New ATListSubPartClass(OptionsList2Obj, 7, 290, -1, game, True, "DEFENDER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossDefReg).Name), True, True, 0, True, 140, True, OwnBitmap, x + 710, y + 90), x + 710, y + 90, 290, 160, 0)
                End If

            Catch
            End Try
            ' Attack type codes are turned into titles; codes not listed keep the default "AN
            ' ATTACK".
            stringy = "AN ATTACK"
            If game.EditObj.HisAttackType = 2 Then stringy = "LAND ATTACK"
            If game.EditObj.HisAttackType = 12 Then stringy = "SEA ATTACK"
            If game.EditObj.HisAttackType = 11 Then stringy = "LAND ARTILLERY"
            If game.EditObj.HisAttackType = 13 Then stringy = "SEA ARTILLERY"
            If game.EditObj.HisAttackType = 14 Then stringy = "AIRSTRIKE"
            If game.EditObj.HisAttackType = 15 Then stringy = "BOMBING RUN"
            If game.EditObj.HisAttackType = 21 Then stringy = "AMPHIBIOUS ATTACK"
            If game.EditObj.HisAttackType = 19 Then stringy = "PARADROP ATTACK"
            If game.EditObj.HisAttackType = 42 Then stringy = "AIRLIFT"
            If game.EditObj.HisAttackType = 17 Then stringy = "ANTICAP DOGFIGHT"
            If game.EditObj.HisAttackType = 31 Then stringy = "ATTACK"

            ' HisRegimeWon -1 means no outcome was recorded, so only the attack title and any info
            ' text appear; otherwise the outcome depends on whether the winner was the defender.
            If game.EditObj.HisRegimeWon = -1 Then

                info5id = Me.AddSubPart(New ATTextPartClass(stringy, game.VicFont1, 600, 27, True, -1, "", True, False, -1, False), x + 400, y + 49, 600, 27, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    info6id = Me.AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.VicFont3, 600, 12, True, -1, "", True, False, -1, False), x + 400, y + 75, 600, 12, 0)
                End If

            Else
                If game.EditObj.HisRegimeWon = game.EditObj.HisLossDefReg Then
                    texti = stringy & ": DEFENDER STOOD FIRM"
                Else
                    texti = stringy & " ATTACKER WAS VICTORIOUS"
                End If
                info5id = Me.AddSubPart(New ATTextPartClass(texti, game.VicFont1, 600, 27, True, -1, "", True, False, -1, False), x + 400, y + 49, 600, 27, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    info6id = Me.AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.VicFont3, 600, 12, True, -1, "", True, False, -1, False), x + 400, y + 75, 600, 12, 0)
                End If
            End If
        Else
            ' Steps without losses show just the info string, in the larger text area.
            If Len(game.EditObj.HisInfoString) > 0 Then

                info5id = Me.AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.VicFont1, 600, 192, True, -1, "", True, False, -1, False), x + 400, y + 49, 600, 192, 0)
            End If
        End If

        ' The Graphics object wraps OwnBitmap and is disposed once drawing is done.
        If IsNothing(gr) = False Then
            gr.Dispose()
            gr = Nothing
        End If
        writing = False
    End Sub


    ''' <summary>
    ''' P toggles autoplay even during an AI turn, because it is tested before the AI check; only
    ''' the uppercase code Asc("P") is matched.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim otx As New WindowReturnClass
        If nr = Asc("P") Then
            AutoPlay = Not AutoPlay
            otx.SetFlag(True)
            Me.dostuff()
            Return otx
        End If
        ' While the current turn belongs to an AI, other keys, including Escape, are ignored.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then Return otx
        Try
            ' Escape leaves the screen like the exit button in a plain view: marks are cleared, a
            ' command chosen by RuleVar(839) is returned and OrderType is reset to 0.
            If nr = 27 Then
                game.EditObj.TempCoordList = New CoordList
                If game.Data.RuleVar(839) = 0 Then
                    otx.AddCommand(3, 3)
                Else
                    otx.AddCommand(3, 11)
                End If
                game.EditObj.OrderType = 0
                otx.SetFlag(True)
                Return otx
            End If
        Catch
        End Try


        Return otx
    End Function


    ''' <summary>
    ''' Called on each timer tick: tracks the AI thread, decides whether to leave watch mode,
    ''' advances autoplay on a time budget and requests redraws while the AI works.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim justflaggy As Boolean
        Dim otx As New WindowReturnClass
        ' A stopped AI thread clears both AI flags and is joined; a thread still alive with
        ' AIRunning already false is aborted and joined; a thread still working only requests a
        ' redraw.
        If IsNothing(game.AIThread) = False Then

            If game.AIThread.ThreadState = Threading.ThreadState.Stopped Then
                game.AIThreadRunning = False
                game.AIRunning = False
                game.AIThread.Abort()
                game.AIThread.Join()


            Else

                If game.AIRunning = False And game.AIThreadRunning = True Then
                    game.AIThreadRunning = False
                    game.AIThread.Abort()
                    game.AIThread.Join()


                Else

                    otx.SetFlag(True)
                End If

            End If
        End If

        ' Finds the next regime after the current turn that is not asleep, wrapping to 0; vanaf
        ' becomes its AI flag. After two wraps the search stops, leaving vanaf false when every
        ' regime is asleep.
        Dim findnext As Integer = 1
        Dim otherr As Integer = game.Data.Turn
        Dim roundcount As Integer = 0

        Dim vanaf As Boolean = False
        While findnext = 1
            otherr += 1
            If otherr > game.Data.RegimeCounter Then
                otherr = 0
                roundcount += 1
            End If
            If roundcount > 1 Then findnext = 0
            If game.Data.RegimeObj(otherr).Sleep = False Then
                vanaf = game.Data.RegimeObj(otherr).AI
                findnext = 0
            End If
        End While

        ' LastHistoryStep is cleared every tick and set only on the watch exit path just below, so
        ' only that exit remembers the position.
        game.EditObj.LastHistoryStep = -1

        ' In watch mode the window closes when no AI is running and either the next awake regime
        ' is AI-controlled or the replay has reached EndStep; the AI of the kind chosen by UseAI
        ' is closed first.
        If HumanPlayer > -1 Then
            If vanaf = True Or Curstep >= EndStep Then
                If game.AIRunning = False And game.AIThreadRunning = False Then
                    game.EditObj.AIMoving = False
                    game.EditObj.LastHistoryStep = Curstep
                    If game.Data.UseAI = 0 Then

                        game.AIObj.CloseAI()
                    End If
                    If game.Data.UseAI = 1 Then

                        game.NewAIObj.CloseAI()
                    End If
                    otx.SetFlag(True)
                    otx.AddCommand(3, 4)
                    Return otx
                End If
            End If
        End If

        If AutoPlay And EndStep > 0 Then

            Dim rt3 As Date = Now
            Dim rt2 As TimeSpan = rt3.Subtract(showtime)

            ' TimeSpan ticks are 100 nanoseconds, so a step advances after 0.1 s when no battle is
            ' shown, or after 2 s regardless, which keeps battle results on screen longer.
            If (rt2.Ticks > 1000000 And game.EditObj.HisLossCounter = -1) Or rt2.Ticks > 20000000 Then
                If HumanPlayer > -1 Then
                    ' In watch mode EndStep is re-read from the watched regime's history each
                    ' time, since the AI keeps recording steps while autoplay runs.
                    EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(HumanPlayer)

                End If

                showtime = Now

                ' Advancing continues while steps remain, when EndStep is -1, or when the AI has
                ' finished moving and the replay has caught up, so the watch exit check below gets
                ' a chance to run.
                If Curstep < EndStep Or EndStep = -1 Or (game.EditObj.AIMoving And game.AIRunning = False And game.AIThreadRunning = False And Curstep >= EndStep) Then

                    ' No step is taken while dostuff is rebuilding parts; showtime was already
                    ' reset, so the next attempt waits another full interval.
                    If writing = False Then
                        game.EditObj.TempCoordList = New CoordList
                        Me.Forward(1)
                        Curstep += 1
                        ' StartStep is set to 1 so the slider appears once steps exist, even if
                        ' there were none when the window opened.
                        StartStep = 1
                        ' In a plain view autoplay stops by itself at the last step.
                        If Curstep = EndStep And HumanPlayer = -1 Then AutoPlay = False
                        ' In watch mode, reaching the end with no AI running closes the AI and
                        ' leaves the screen right after this step.
                        If HumanPlayer > -1 Then
                            If Curstep >= EndStep Or EndStep = -1 Then
                                If game.AIRunning = False And game.AIThreadRunning = False Then
                                    game.EditObj.AIMoving = False
                                    If game.Data.UseAI = 0 Then

                                        game.AIObj.CloseAI()
                                    End If
                                    If game.Data.UseAI = 1 Then

                                        game.NewAIObj.CloseAI()
                                    End If
                                    otx.SetFlag(True)
                                    otx.AddCommand(3, 4)
                                    Return otx

                                End If
                            End If
                        End If
                        otx.AddCommand(4, 12)
                        otx.SetFlag(True)

                        Me.dostuff()

                        justflaggy = False
                    End If
                Else

                    If game.AIRunning Then

                        otx.SetFlag(True)
                        Me.dostuff()

                        justflaggy = False
                    End If
                End If

            Else
                ' Between steps the panel is still redrawn every 0.25 s while the AI runs, so the
                ' status text stays current.
                If rt2.Ticks > 2500000 And game.AIRunning Then
                    otx.SetFlag(True)
                    Me.dostuff()

                    justflaggy = False
                End If

            End If


        Else
            Dim rt3 As Date = Now
            Dim rt2 As TimeSpan = rt3.Subtract(showtime)
            ' Without autoplay, every 0.25 s while the AI runs EndStep is refreshed from Turny's
            ' history so the slider range grows.
            If rt2.Ticks > 2500000 And game.AIRunning Then

                EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(Turny)
                otx.SetFlag(True)


                showtime = Now

                justflaggy = True
            Else
                ' Once a second with no AI running (and, in watch mode, the thread stopped) a
                ' redraw is flagged; the check below then clears justflaggy because AutoPlay and
                ' AIRunning are both false, so only the flag is set and the parts are not rebuilt.
                If rt2.Ticks > 10000000 And game.AIRunning = False And (HumanPlayer = -1 Or game.AIThreadRunning = False) Then

                    otx.SetFlag(True)
                    showtime = Now

                    justflaggy = True
                End If
            End If

        End If


        lastendstep = EndStep

        If AutoPlay = False And game.AIRunning = False And justflaggy Then justflaggy = False

        If justflaggy Then

            otx.Flag = True
            Me.dostuff()

        End If

        Return otx
    End Function

    ''' <summary>
    ''' Finds the sub part strictly containing the click and dispatches on its ID; the first match
    ''' handles the click and returns.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ui As Integer
        Dim otx As New WindowReturnClass

        If SubPartCounter > -1 Then
            For t As Integer = 0 To SubPartCounter
                If x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) Then
                    If y > SubPartY(t) And y < SubPartY(t) + SubPartH(t) Then
                        ui = SubPartID(t)
                        If ui = mapid Then
                            ' The list returns the clicked item's data, which is the map index, or
                            ' -1 when no item was hit; the click is consumed either way.
                            detailnr = SubPartList(t).Click(x - SubPartX(t), y - SubPartY(t), 1)
                            If detailnr > -1 Then

                                ' Switching maps resets the view corner and selection to 0,0,
                                ' drops the unit selection and marks, and rebuilds the shared
                                ' minimap bitmap for the new map.
                                game.EditObj.MapSelected = detailnr
                                game.CornerX = 0
                                game.CornerY = 0
                                game.SelectX = 0
                                game.SelectY = 0
                                game.EditObj.UnitSelected = -1
                                game.EditObj.TempCoordList = New CoordList ' no marca..
                                game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False, -1, False)
                                otx.AddCommand(4, 12)
                                Me.dostuff()
                                otx.SetFlag(True)
                            End If
                            Return otx
                        End If
                        If ui = SkipId Then
                            ' At step 0 one step is applied first so lastregime holds the regime
                            ' of the first recorded step before comparing.
                            If Curstep = 0 And Curstep < EndStep Then
                                Me.Forward(1)
                                Curstep += 1

                            End If
                            ' Steps forward while steps remain and the applied entry's regime
                            ' equals the starting one or is -1; the first step by another regime
                            ' shows a message naming it and stops. Example: regimes 2,2,2,5 from
                            ' step 1 stop on the 5. Reaching the end without a change stops
                            ' quietly.
                            If lastregime > -1 Then
                                Dim rr As Integer = lastregime
                                Dim cont As Integer = 1
                                While cont = 1
                                    cont = 0
                                    If Curstep < EndStep Then
                                        Me.Forward(1)
                                        Curstep += 1
                                        cont = 1
                                        Select Case lastregime
                                            Case rr

                                            Case -1

                                            Case Else
                                                MsgBox("History from " & game.Data.RegimeObj(lastregime).Name, , "Advanced Tactics : Gold Edition")
                                                cont = 0
                                        End Select
                                    End If
                                End While


                                otx.AddCommand(4, 12)
                                Me.dostuff()
                                SubPartFlag(t) = True
                                otx.SetFlag(True)
                            End If
                        Else
                            If ui = Slider1Id Then
                                ' The slider returns the chosen step. Moving forward applies only
                                ' the difference from the current state and marks just the newly
                                ' changed hexes.
                                detailnr = SubPartList(t).Click(x - SubPartX(t), y - SubPartY(t), b)
                                If detailnr > Curstep Then
                                    game.EditObj.TempCoordList = New CoordList
                                    Me.Forward(detailnr - Curstep)
                                    otx.AddCommand(4, 12)
                                    Curstep = detailnr
                                    Me.dostuff()
                                Else
                                    ' Forward cannot go back, so a lower value reloads the
                                    ' snapshot with StartSit and replays from the start up to the
                                    ' chosen step; the marks are cleared afterwards, so none show.
                                    If detailnr < Curstep Then
                                        Me.StartSit()
                                        Me.Forward(detailnr)
                                        game.EditObj.TempCoordList = New CoordList
                                        otx.AddCommand(4, 12)
                                        Curstep = detailnr
                                        Me.dostuff()
                                    End If
                                End If

                            
                                otx.SetFlag(True)
                            Else

                                ' Back rewinds to step 0 by reloading the snapshot; nothing is
                                ' applied.
                                If ui = Info1Id Then
                                    Me.StartSit()
                                    game.EditObj.TempCoordList = New CoordList
                                    Curstep = 0
                                    otx.AddCommand(4, 12)
                                    Me.dostuff()
                                    otx.SetFlag(True)
                                Else
                                    ' Next Battle applies one step at a time until a step reports
                                    ' an attack or EndStep is reached; Forward clears
                                    ' HisAttackType on each call, so each test sees only that
                                    ' step. Marks are cleared after every step.
                                    If ui = SpecialId Then
                                        If Curstep < EndStep Then
                                            Do
                                                Me.Forward(1)
                                                game.EditObj.TempCoordList = New CoordList
                                                Curstep += 1

                                            Loop Until game.EditObj.HisAttackType > -1 Or Curstep >= EndStep
                                        End If
                                        otx.AddCommand(4, 12)
                                        Me.dostuff()
                                        otx.SetFlag(True)
                                    Else
                                        ' In watch mode exit closes the AI of the kind chosen by
                                        ' UseAI and leaves with its own command; in a plain view
                                        ' it behaves like the Escape key.
                                        If ui = ExitId Then
                                            If HumanPlayer > -1 Then
                                                If game.Data.UseAI = 0 Then
                                                    game.AIObj.CloseAI()
                                                End If
                                                If game.Data.UseAI = 1 Then

                                                    game.NewAIObj.CloseAI()
                                                End If
                                                otx.SetFlag(True)
                                                game.EditObj.AIMoving = False
                                                otx.AddCommand(3, 4)
                                                game.EditObj.OrderType = 0
                                                game.EditObj.TempCoordList = New CoordList
                                                Return otx
                                            End If
                                            game.EditObj.TempCoordList = New CoordList
                                            If game.Data.RuleVar(839) = 0 Then
                                                otx.AddCommand(3, 3)
                                            Else
                                                otx.AddCommand(3, 11)
                                            End If
                                            game.EditObj.OrderType = 0
                                            otx.SetFlag(True)
                                        Else
                                            ' These view buttons only set OrderType and redraw;
                                            ' the supply view also reloads the baseline snapshot
                                            ' through StartSit without changing Curstep.
                                            If ui = ViewAntiCapId Then
                                                game.EditObj.OrderType = 27
                                                otx.AddCommand(4, 12)
                                                Me.dostuff()
                                                otx.SetFlag(True)
                                            Else
                                                If ui = ViewAntiCap2Id Then
                                                    game.EditObj.OrderType = 28
                                                    otx.AddCommand(4, 12)
                                                    Me.dostuff()
                                                    otx.SetFlag(True)
                                                Else
                                                    If ui = ViewAntiCap3Id Then
                                                        game.EditObj.OrderType = 29
                                                        otx.AddCommand(4, 12)
                                                        Me.dostuff()
                                                        otx.SetFlag(True)
                                                    Else
                                                        If ui = ViewSupplyId Then
                                                            game.EditObj.OrderType = 38
                                                            StartSit()
                                                            otx.AddCommand(4, 12)
                                                            Me.dostuff()
                                                            otx.SetFlag(True)
                                                        Else
                                                            If ui = ViewHistoryId Then
                                                                game.EditObj.OrderType = 26
                                                                otx.AddCommand(4, 12)
                                                                Me.dostuff()
                                                                otx.SetFlag(True)
                                                            Else
                                                                ' Clicks on the loss lists go to the list part; the
                                                                ' returned value is not used here.
                                                                If ui = OptionsListId Then

                                                                    detailnr = Me.SubPartList(t).Click(x - Me.SubPartX(t), y - Me.SubPartY(t), 1)
                                                                    SubPartFlag(t) = True


                                                                    otx.SetFlag(True)
                                                                Else
                                                                    If ui = OptionsList2Id Then

                                                                        detailnr = Me.SubPartList(t).Click(x - Me.SubPartX(t), y - Me.SubPartY(t), 1)
                                                                        SubPartFlag(t) = True

                                                                        otx.SetFlag(True)
                                                                    Else
                                                                        ' Turning autoplay on when already at or past
                                                                        ' EndStep restarts the replay from step 0.
                                                                        If ui = AutoPlayID Then

                                                                            AutoPlay = Not AutoPlay
                                                                            If AutoPlay And Curstep >= EndStep Then
                                                                                StartSit()
                                                                                Curstep = 0
                                                                            End If
                                                                            Me.dostuff()
                                                                            otx.SetFlag(True)
                                                                        Else
                                                                            ' The click goes to the minimap part, then the panel
                                                                            ' is rebuilt and a map redraw requested.
                                                                            If ui = MiniMapId Then
                                                                                Me.SubPartList(t).Click(x - Me.SubPartX(t), y - Me.SubPartY(t), 1)
                                                                                Me.dostuff()
                                                                                otx.AddCommand(4, 12)
                                                                                otx.SetFlag(True)

                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If


                            End If
                        End If
                        Return otx

                    End If
                End If
            Next
            ' A click outside every sub part is not handled, so the flag is returned false.
            otx.SetFlag(False)
            Return otx
        Else
            otx.SetFlag(False)
            Return otx
        End If
    End Function
End Class
