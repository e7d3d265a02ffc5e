''' <summary>
''' Runs the screen shown between turns: a pre-turn screen with login, save and start buttons, then
''' the current regime's queued messages, then the hand-off into the turn itself. The constructors
''' pick a background and call Setup, which resets state and, in round 0, can scale every SF type's
''' kill percentage. EnterTurn builds the pre-turn screen, and HandleMouseClick drives everything
''' from there: login with password and PBEM master-log checks, then start, then acknowledge or
''' option clicks. Each message is shown by ViewMessage, which advances PhaseData until it reaches
''' MessCounter, and only then is InTurn set and a command returned. The subpart id fields are
''' shared state: each builder removes the ids it knows about before adding new ones. HandleKeyPress
''' turns Space or Enter into a click on whichever of the login, start or acknowledge buttons is
''' present.
''' </summary>
Public Class GameLoopMainWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Each of these fields holds an id returned by AddSubPart. A value above 0 means the part was
    ''' added, which is why every RemoveSubPart call is guarded by "&gt; 0".
    ''' </summary>
    Private TempText, TempText2, HeadingText, Heading2Text As Integer
    Private EnterTurnId, EnterTurnTextId, LoginId, QuitId, okid, oktextid As Integer
    ''' <summary>
    ''' Phase is copied from EditObj.Phase in Setup and set to 2 once the turn is started. PhaseData
    ''' is the index of the message on screen; it starts at -1 so that the first ViewMessage call
    ''' shows message 0.
    ''' </summary>
    Private Phase, PhaseData As Integer
    ''' <summary>
    ''' These arrays are indexed by message line number (0 to 20). TextId holds each line's text
    ''' part, ButId the option button for that line, and ButEvent the event number fired when that
    ''' button is clicked.
    ''' </summary>
    Private TextId(20), ButId(20), ButEvent(20) As Integer
    Private Pic1Id, Pic2Id As Integer
    Private SaveId As Integer
    ''' <summary>
    ''' saved is set once Save &amp; Quit succeeds and moves the Login button and hides Save.
    ''' loggedin decides whether EnterTurn offers Login or Start Turn.
    ''' </summary>
    Private saved, loggedin As Boolean

    ''' <summary>
    ''' Id of the message text area added in ViewMessage. HandleMouseClick forwards clicks on it to
    ''' the part itself.
    ''' </summary>
    Private TAid As Integer
    Private refrcount As Integer
    Private opt9 As Integer
    Private opt3 As Integer
    ''' <summary>
    ''' ListObj holds the production rows and ListObj2 the supply, loss and kill rows. Both are
    ''' rebuilt from scratch each time EnterTurn runs with loggedin set.
    ''' </summary>
    Private ListObj As ATListClass
    Private ListObj2 As ATListClass
    ''' <summary>
    ''' Ids of the two list subparts built from ListObj and ListObj2. Clicks inside them are passed
    ''' through to the list.
    ''' </summary>
    Private Listid1 As Integer
    Private listid2 As Integer
    Private cloudid As Integer
    ''' <summary>
    ''' Ids of the optional cloud and note parts. ViewMessage removes them and sets them back to 0.
    ''' </summary>
    Private noteid, note2id As Integer
    Private showtime As System.DateTime
    Private DoingAI As Boolean

    ''' <summary>
    ''' Builds a 1024x768 window on BACKGROUND2 and then resets the turn state through Setup.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2, False, 0, True, "", True, Nothing, -1, -1, False)
        Setup()
    End Sub
    ''' <summary>
    ''' Same as the other constructor, but the starting background is BACKGROUND1BRADATRO. Both end
    ''' by calling Setup.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal NewGfx As Boolean)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)
        Setup()
    End Sub

    ''' <summary>
    ''' Resets per-turn flags: AI moving is off, no human player is chosen, saved is false, and the
    ''' message index goes back to -1.
    ''' </summary>
    Public Sub Setup()
        game.EditObj.Test = -1

        Me.Phase = game.EditObj.Phase
        Me.PhaseData = -1

        Me.saved = False
        Me.showtime = Now
        game.EditObj.AIMoving = False
        game.EditObj.HumanPlayer = -1

        ' Only in round 0 and only when RuleVar(319) is below 1, each SF type moves part of its
        ' KillPercent into RetreatPercent, so their sum stays the same. Example: KillPercent 35
        ' with factor 0.5 gives Int(17.5) = 17, so RetreatPercent grows by 18 and KillPercent
        ' becomes 17. Types whose KillPercent is 0 or less are left alone.
        If game.Data.Round = 0 And game.Data.RuleVar(319) < 1 Then
            Dim t, ub, ic, ia As Integer

            ic = game.Data.SFTypeCounter
            ' SFTypeCounter is the highest valid index, so the loop includes it.
            For t = 0 To ic
                ub = game.Data.SFTypeObj(t).KillPercent
                If ub > 0 Then
                    ub = Int(ub * game.Data.RuleVar(319))
                    game.Data.SFTypeObj(t).RetreatPercent = game.Data.SFTypeObj(t).RetreatPercent + (game.Data.SFTypeObj(t).KillPercent - ub)
                    game.Data.SFTypeObj(t).KillPercent = ub
                End If
            Next t
        End If
    End Sub

    ''' <summary>
    ''' Removes every subpart the pre-turn and message screens may have added. ButEvent is reset to
    ''' -1 for all 21 slots.
    ''' </summary>
    Public Sub RemoveEnterTurnViewMessageShit()
        Dim t As Integer

        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        If EnterTurnId > 0 Then RemoveSubPart(EnterTurnId)
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)
        If TempText > 0 Then RemoveSubPart(TempText)
        If TempText2 > 0 Then RemoveSubPart(TempText2)
        If SaveId > 0 Then RemoveSubPart(SaveId)
        If SaveId > 0 Then RemoveSubPart(SaveId)
        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        If EnterTurnId > 0 Then RemoveSubPart(EnterTurnId)
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)
        If LoginId > 0 Then RemoveSubPart(LoginId)
        If QuitId > 0 Then RemoveSubPart(QuitId)
        ' 0 to 20 matches the upper bound of TextId, ButId and ButEvent.
        For t = 0 To 20
            If TextId(t) > 0 Then RemoveSubPart(TextId(t))
            If ButId(t) > 0 Then RemoveSubPart(ButId(t))
            ButEvent(t) = -1
        Next
        If Pic1Id > 0 Then RemoveSubPart(Pic1Id)
        If Pic2Id > 0 Then RemoveSubPart(Pic2Id)
        If okid > 0 Then RemoveSubPart(okid)
        If oktextid > 0 Then RemoveSubPart(oktextid)
    End Sub
    ''' <summary>
    ''' Repaints the background and draws the header: the regime name plus either a calendar date or
    ''' a round number. Both EnterTurn and ViewMessage call it after clearing the screen.
    ''' </summary>
    Public Sub DrawDateAndRegime()
        Dim scratch As Graphics
        Dim s1, s2 As String
        Dim sForm As New SizeF
        Dim font As Font
        Dim calcdate As System.DateTime
        Dim dtspan As System.TimeSpan
        ' Turn is used as an index into RegimeObj, so anything outside 0..RegimeCounter returns
        ' before any drawing.
        If game.Data.Turn = -1 Or game.Data.Turn > game.Data.RegimeCounter Then Exit Sub
        Dim bmp As Bitmap

        ' Forces a full garbage collection before the background bitmaps are replaced.
        System.GC.Collect()

        If game.Data.AlternateRound > -1 Then
            ' A new DateTime starts at year 1, month 1, day 1, so adding Year-1 years, Month-1
            ' months and Day-1 days lands exactly on StartData. Example: month 9, day 1 adds 8
            ' months and 0 days.
            calcdate = New System.DateTime
            calcdate = calcdate.AddYears(game.Data.StartData.Year - 1)
            calcdate = calcdate.AddMonths(game.Data.StartData.Month - 1)
            calcdate = calcdate.AddDays(game.Data.StartData.Day - 1)

            ' An AlternateRound of 31 steps one calendar month per round; any other value counts
            ' as days per round. Example: 7 days per round at Round 3 adds (3-1)*7 = 14 days, so a
            ' start on day 1 shows day 15.
            If game.Data.AlternateRound = 31 Then
                calcdate = calcdate.AddMonths((game.Data.Round - 1) * 1)
            Else
                ' The TimeSpan constructor takes days, hours, minutes and seconds, so only whole
                ' days are added.
                dtspan = New System.TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                calcdate = calcdate.Add(dtspan)
            End If
            s1 = ""
            s2 = ""
            ' Str puts a leading space before non-negative numbers, and Trim removes it so the day
            ' and year are separated by exactly one space.
            s1 = s1 & game.HandyFunctionsObj.GetMonth(calcdate.Month) & " " & Trim(Str(calcdate.Day))
            s1 = s1 & " " & Trim(Str(calcdate.Year))
            s1 = "Date: " & s1
            s2 = game.Data.RegimeObj(game.Data.Turn).Name
        Else
            s2 = game.Data.RegimeObj(game.Data.Turn).Name
            s1 = "Round " & Trim(Str(game.Data.Round))
        End If
        ' The RuleVar(839) = 1 layout uses the BACKGROUND1BRADATRO background; every other value
        ' uses BACKGROUND2. NewBackGroundAndClearAll also wipes what was drawn before.
        If game.Data.RuleVar(839) = 1 Then
            NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)
        Else
            NewBackGroundAndClearAll(1024, 768, DrawMod.TGame.BACKGROUND2)
        End If

        ' The Graphics object is made only after the background is replaced, so it draws onto the
        ' new OwnBitmap.
        scratch = Graphics.FromImage(Me.OwnBitmap)

        If game.Data.RuleVar(839) = 1 Then
            ' The small logo is right-aligned, 50 pixels in from the right edge, at y 33. The
            ' regime roundel is scaled to 90x90 in the top-left corner, but only when the regime
            ' has one (sprite id above -1).
            bmp = BitmapStore.GetBitmap(game.LOGOFLATTINY, 0)
            DrawSimple(scratch, bmp, Me.OwnBitmap.Width - (BitmapStore.GetWidth(game.LOGOFLATTINY, 0) + 50), 33)
            If game.Data.Turn > -1 Then
                If game.Data.RegimeObj(game.Data.Turn).RoundelIconSprite > -1 Then
                    bmp = BitmapStore.GetBitmap(game.Data.RegimeObj(game.Data.Turn).RoundelIconSprite, 0)
                    DrawScaled(scratch, bmp, 4, -2, 90, 90, False)
                End If
            End If
        End If

        If game.Data.RuleVar(839) = 1 Then
            DrawTextColouredBradatro(scratch, s2, game.BradatroFont1, 85, 15, Color.White, False)
            ' Name and date are drawn left-aligned in white. The two blocks drawn next are 3-pixel
            ' horizontal rules at y 82 and y 675, framing the content area.
            sForm = scratch.MeasureString(s1, game.BradatroFont3)
            DrawTextColouredBradatro(scratch, s1, game.BradatroFont3, 90, 45, Color.White, False)
            DrawBlock(scratch, 92, 82, 878, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
            DrawBlock(scratch, 92, 675, 878, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        Else
            DrawLorvezaBlock(scratch, 225, 15, 690, 28)
            DrawTextVic2(scratch, s2, game.VicFont1, 225, 15, game.VicColor2, game.VicColor2Shade)
            ' The round or date text is right-aligned so that it ends at x 900. Example: a
            ' measured width of 120 places it at x 780.
            sForm = scratch.MeasureString(s1, game.VicFont1)
            DrawTextVic2(scratch, s1, game.VicFont1, 900 - sForm.Width, 15, game.VicColor2, game.VicColor2Shade)
        End If
        ' The Graphics object holds a GDI handle, so it is disposed as soon as drawing is done.
        If Not IsNothing(scratch) Then
            scratch.Dispose()
            scratch = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Builds the pre-turn screen for the regime whose turn it is. It is also called again after
    ''' each login attempt, so that the screen switches between the Login and Start Turn states.
    ''' </summary>
    Public Sub EnterTurn()
        Dim scratch As Graphics
        Dim t2, t3, t4, t5, t As Integer
        Dim s1, s2, s3, s4 As String
        Dim sForm As New SizeF
        Dim font As Font
        Dim classicStyle As Boolean
        Dim bmp As Bitmap

        ' Removes the earlier pre-turn parts before adding new ones. LoginId is also reset to 0
        ' because HandleKeyPress tries LoginId first; an id left behind from a removed button
        ' would catch Space and Enter.
        If Me.HeadingText > 0 Then RemoveSubPart(Me.HeadingText)
        If Me.Heading2Text > 0 Then RemoveSubPart(Me.Heading2Text)
        If Me.EnterTurnId > 0 Then RemoveSubPart(Me.EnterTurnId)
        If Me.EnterTurnTextId > 0 Then RemoveSubPart(Me.EnterTurnTextId)
        If Me.TempText > 0 Then RemoveSubPart(Me.TempText)
        If Me.TempText2 > 0 Then RemoveSubPart(Me.TempText2)
        If Me.SaveId > 0 Then RemoveSubPart(Me.SaveId)
        If Me.Listid1 > 0 Then RemoveSubPart(Me.Listid1)
        If Me.listid2 > 0 Then RemoveSubPart(Me.listid2)
        If Me.LoginId > 0 Then
            RemoveSubPart(Me.LoginId)
            Me.LoginId = 0
        End If
        If Me.QuitId > 0 Then RemoveSubPart(Me.QuitId)

        game.FormRef.Cursor = Cursors.Default
        ' Makes sure the tutorial counter is at least 1 before login and start add to it.
        If game.EditObj.TutStep < 1 Then game.EditObj.TutStep = 1

        ' Only the RuleVar(839) = 1 layout repaints its header here. The other layout draws on top
        ' of whatever bitmap is already present.
        If game.Data.RuleVar(839) = 1 Then
            DrawDateAndRegime()
        End If

        scratch = Graphics.FromImage(Me.OwnBitmap)

        ' Picks the status line. Before login it asks for login; after login it reports progress
        ' or the result. A VPWin of -1 selects the wording without victory-point counts.
        If loggedin = False Then
            s1 = game.Data.RegimeObj(game.Data.Turn).Name & ", Its your turn. Please login"
        Else
            If game.Data.VPWin = -1 Then
                If game.Data.Winner = -1 Then
                    s1 = game.Data.RegimeObj(game.Data.Turn).Name & ", Game is in progress. Please start turn."
                Else
                    ' Without a VP target, the player also counts as a winner when the winner is
                    ' their UberRegime. The VP branch below checks only the regime itself.
                    If game.Data.Winner = game.Data.Turn Or game.Data.Winner = game.Data.RegimeObj(game.Data.Turn).UberRegime Then
                        s1 = game.Data.RegimeObj(game.Data.Turn).Name & ", You have won this game!"
                    Else
                        s1 = game.Data.RegimeObj(game.Data.Winner).Name & " has won this game. You have lost!"
                    End If
                End If
            Else
                If game.Data.Winner = -1 Then
                    ' Str's leading space provides the gap around the numbers, giving text like
                    ' "You have 12 VP of the 50 VP required to win."
                    s1 = game.Data.RegimeObj(game.Data.Turn).Name & ", You have" & Str(game.HandyFunctionsObj.GetRegimeVP(game.Data.Turn)) & " VP of the" & Str(game.Data.VPWin) & " VP required to win."
                Else
                    If game.Data.Winner = game.Data.Turn Then
                        s1 = game.Data.RegimeObj(game.Data.Turn).Name & ", You have won this game!"
                    Else
                        s1 = game.Data.RegimeObj(game.Data.Winner).Name & " has won this game. You have lost!"
                    End If
                End If
            End If
        End If

        If game.Data.RuleVar(839) = 1 Then
            font = game.BradatroFont1
            classicStyle = False
        Else
            font = game.VicFont1
            classicStyle = True
        End If
        ' The status line is 724 wide, starting at x 150; the RuleVar(839) = 1 layout puts it at y
        ' 360, the other at y 150.
        If game.Data.RuleVar(839) = 1 Then
            Me.Heading2Text = Me.AddSubPart(New ATTextPartClass(s1, font, 724, 40, True, -1, "", False, False, -1, Not classicStyle), 150, 360, 724, 30, 0)
        Else
            Me.Heading2Text = Me.AddSubPart(New ATTextPartClass(s1, font, 724, 40, True, -1, "", False, False, -1, Not classicStyle), 150, 150, 724, 30, 0)
        End If

        ' Buttons in the RuleVar(839) = 1 layout use BradatroFont4; the other layout passes
        ' Nothing.
        If game.Data.RuleVar(839) = 1 Then
            font = game.BradatroFont4
        Else
            font = Nothing
        End If


        If loggedin = False Then
            If game.Data.RuleVar(839) = 1 Then
                s1 = "LOGIN"
            Else
                s1 = "Login"
            End If
            ' When the Save button is also shown (not saved yet), Login sits at x 400 and Save at
            ' x 530. After a save, Login moves to x 455, the centre slot.
            If saved = False Then
                Me.LoginId = Me.AddSubPart(New TextButtonPartClass(s1, 100, "You have to login if playing PBEM and/or using passwords.", Me.OwnBitmap, 400, 710, False, False, 35, 13, font, Not classicStyle, Not classicStyle), 400, 710, 100, 35, 1)
            Else
                Me.LoginId = Me.AddSubPart(New TextButtonPartClass(s1, 100, "You have to login if playing PBEM and/or using passwords.", Me.OwnBitmap, 455, 710, False, False, 35, 13, font, Not classicStyle, Not classicStyle), 455, 710, 100, 35, 1)
            End If
        End If

        If game.Data.RuleVar(839) = 1 Then
            s1 = "SAVE + QUIT"
        Else
            s1 = "Save & Quit"
        End If
        ' Save & Quit is offered only before login and only while nothing has been saved.
        If loggedin = False And saved = False Then
            Me.SaveId = Me.AddSubPart(New TextButtonPartClass(s1, 100, "If your playing a PBEM and your not playing" & vbCrLf & "this regime this is a good place to save and quit.", Me.OwnBitmap, 530, 710, False, False, 35, 13, font, Not classicStyle, Not classicStyle), 530, 710, 100, 35, 1)
        End If

        If game.Data.RuleVar(839) = 1 Then
            s1 = "START TURN"
        Else
            s1 = "Start Turn"
        End If
        ' Start Turn takes the same x 455 slot as the lone Login button. The two never appear
        ' together because loggedin chooses between them.
        If loggedin = True Then
            Me.EnterTurnId = Me.AddSubPart(New TextButtonPartClass(s1, 100, "Click to start the turn.", Me.OwnBitmap, 455, 710, False, False, 35, 13, font, Not classicStyle, Not classicStyle), 455, 710, 100, 35, 1)
        End If
        ' The statistics lists are built only in the RuleVar(839) = 0 layout and only after login.
        If game.Data.RuleVar(839) = 0 Then
            If loggedin = True Then
                Me.ListObj = New ATListClass
                For t = 0 To game.Data.ItemTypeCounter
                    ' An item type gets a row if it had production this round (SProd is indexed by
                    ' type and round) or has a recorded AS production loss. All other types are
                    ' left out.
                    If game.Data.RegimeObj(game.Data.Turn).SProd(t, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SASProdLost(t) > 0 Then
                        s1 = game.Data.ItemTypeObj(t).Name
                        s2 = "-"
                        s3 = "-"
                        t2 = game.Data.RegimeObj(game.Data.Turn).SProd(t, game.Data.Round)
                        If game.Data.ItemTypeObj(t).IsSFType > -1 Then
                            ' Counts of SF-backed item types are scaled by the SF type's Ratio for
                            ' display. Example: SProd 3 with Ratio 10 shows "30".
                            t2 = t2 * game.Data.SFTypeObj(game.Data.ItemTypeObj(t).IsSFType).Ratio
                        End If
                        s2 = Trim(Str(t2))
                        ' The loss column stays "-" unless AS is on and the loss for this type is
                        ' positive.
                        If game.Data.ASOn = True Then
                            If game.Data.RegimeObj(game.Data.Turn).SASProdLost(t) > 0 Then
                                t2 = game.Data.RegimeObj(game.Data.Turn).SASProdLost(t)
                                If game.Data.ItemTypeObj(t).IsSFType > -1 Then
                                    t2 = t2 * game.Data.SFTypeObj(game.Data.ItemTypeObj(t).IsSFType).Ratio
                                End If
                                s3 = Trim(Str(t2))
                            End If
                        End If
                        Me.ListObj.add(s1, t, s2, s3, "", "", -1, Nothing, -1, -1, -1)
                    End If
                Next t
                If game.Data.ASOn = False Then
                    ' With AS off the header has only Type and Prod. With AS on, a third column
                    ' shows AS Loss.
                    Me.Listid1 = Me.AddSubPart(New ATListSubPartClass(ListObj, 18, 250, -1, game, False, "Type                                 Prod", False, False, 0, True, 100, True, Me.OwnBitmap, 225, 210), 185, 210, 250, 336, 0)
                Else
                    Me.Listid1 = Me.AddSubPart(New ATListSubPartClass(ListObj, 18, 250, -1, game, False, "Type                                 Prod    AS Loss", False, False, 0, True, 100, True, Me.OwnBitmap, 185, 210), 225, 210, 250, 336, 0)
                End If

                ' With AS on, a Supply row goes first in ListObj2, showing supply lost (column 2)
                ' and killed (column 4), with "-" where the value is 0.
                ListObj2 = New ATListClass()
                If game.Data.ASOn = True Then
                    s1 = "Supply"
                    s2 = "-"
                    s3 = "-"
                    s4 = "-"
                    If game.Data.RegimeObj(game.Data.Turn).SASSupplyLost > 0 Then s2 = Trim(Str(game.Data.RegimeObj(game.Data.Turn).SASSupplyLost))
                    If game.Data.RegimeObj(game.Data.Turn).SASSupplyKilled > 0 Then s4 = Trim(Str(game.Data.RegimeObj(game.Data.Turn).SASSupplyKilled))
                    Me.ListObj2.add(s1, t, s2, s3, s4, "", -1, Nothing, -1, -1, -1)
                End If

                ' These are running totals per UnitGroup. Every SF type's UnitGroup must be within
                ' 0..99, because it is used directly as an index here.
                Dim tSFQty(99) As Integer
                Dim tKills(99) As Integer
                Dim tASKills(99) As Integer

                For t = 0 To game.Data.SFTypeCounter
                    If game.Data.RegimeObj(game.Data.Turn).SLoss(t, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SKills(t, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SASKilled(t) > 0 Then
                        ' Losses, kills and AS kills are summed per unit group after scaling by
                        ' Ratio. Example: two types in group 2 with losses 5 (Ratio 10) and 3
                        ' (Ratio 1) add up to 53.
                        tSFQty(game.Data.SFTypeObj(t).UnitGroup) = tSFQty(game.Data.SFTypeObj(t).UnitGroup) + (game.Data.RegimeObj(game.Data.Turn).SLoss(t, game.Data.Round) * game.Data.SFTypeObj(t).Ratio)
                        tKills(game.Data.SFTypeObj(t).UnitGroup) = tKills(game.Data.SFTypeObj(t).UnitGroup) + (game.Data.RegimeObj(game.Data.Turn).SKills(t, game.Data.Round) * game.Data.SFTypeObj(t).Ratio)
                        tASKills(game.Data.SFTypeObj(t).UnitGroup) = tASKills(game.Data.SFTypeObj(t).UnitGroup) + (game.Data.RegimeObj(game.Data.Turn).SASKilled(t) * game.Data.SFTypeObj(t).Ratio)
                    End If
                Next t
                For t = 0 To 99
                    If tSFQty(t) > 0 Or tKills(t) > 0 Or tASKills(t) > 0 Then
                        ' The group's label is read from TempString at 400 plus the group number
                        ' and cut to 15 characters to fit the column.
                        s1 = game.Data.TempString(400 + t)
                        s2 = "-"
                        s3 = "-"
                        s4 = "-"
                        If Len(s1) > 15 Then s1 = Left(s1, 15)
                        If tSFQty(t) > 0 Then s2 = Trim(Str(tSFQty(t)))
                        If tKills(t) > 0 Then s3 = Trim(Str(tKills(t)))
                        If game.Data.ASOn = True Then
                            If tASKills(t) > 0 Then s4 = Trim(Str(tASKills(t)))
                        End If
                        Me.ListObj2.add(s1, t, s2, s3, s4, "", -1, Nothing, -1, -1, -1)
                    End If
                Next t
                ' The AS Kill column header is included only when AS is on, matching the values
                ' filled in above.
                If game.Data.ASOn = True Then
                    Me.listid2 = Me.AddSubPart(New ATListSubPartClass(ListObj2, 18, 350, -1, game, False, "Type                                                Losses Kills   AS Kill", False, False, 0, True, 150, True, Me.OwnBitmap, 490, 210), 490, 210, 350, 336, 0)
                Else
                    Me.listid2 = Me.AddSubPart(New ATListSubPartClass(ListObj2, 18, 350, -1, game, False, "Type                                                Losses Kills", False, False, 0, True, 150, True, Me.OwnBitmap, 490, 210), 490, 210, 350, 336, 0)
                End If
            End If
        End If
        ' Disposes the Graphics object created for this screen.
        If Not IsNothing(scratch) Then
            scratch.Dispose()
            scratch = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Advances to the next queued message of the current regime and shows it. A MessBackPic of -2
    ''' selects the styled single-text layout. Any other value selects the line-based layout, whose
    ''' lines may carry option buttons.
    ''' </summary>
    Public Sub ViewMessage()
        Dim scratch As Graphics
        Dim a, t, t2, t3, t4, c As Integer
        Dim s1, s2, s3, s4 As String
        Dim sPart(999) As String
        Dim ArrowCounter As Integer
        Dim col1, col2, col3, col4, col5, col6 As System.Drawing.Color
        Dim font As Font
        Dim sForm As New SizeF
        Dim textheight As Integer
        Dim txta, txtb, txtc, txtd, texteom As Integer
        Dim pic As Object
        Dim picheight, picleft, picwidth, picy, pictop As Integer
        Dim druckerrect As Rectangle
        Dim picbottom As Integer
        Dim height, width As Integer
        Dim bitmap As Bitmap

        ' Clears both the pre-turn and the previous message parts. EnterTurnId and okid are reset
        ' to 0 so that HandleKeyPress does not aim at a removed button. LoginId is already 0 after
        ' login, so key presses reach the new acknowledge button.
        If Me.SaveId > 0 Then RemoveSubPart(Me.SaveId)
        If Me.HeadingText > 0 Then RemoveSubPart(Me.HeadingText)
        If Me.Heading2Text > 0 Then RemoveSubPart(Me.Heading2Text)
        If Me.EnterTurnId > 0 Then
            RemoveSubPart(Me.EnterTurnId)
            Me.EnterTurnId = 0
        End If

        If Me.EnterTurnTextId > 0 Then RemoveSubPart(Me.EnterTurnTextId)
        If Me.Listid1 > 0 Then RemoveSubPart(Me.Listid1)
        If Me.listid2 > 0 Then RemoveSubPart(Me.listid2)
        For t = 0 To 20
            If TextId(t) > 0 Then RemoveSubPart(TextId(t))
            If ButId(t) > 0 Then RemoveSubPart(ButId(t))
            ButEvent(t) = -1
        Next
        If Pic1Id > 0 Then RemoveSubPart(Pic1Id)
        If Pic2Id > 0 Then RemoveSubPart(Pic2Id)
        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If oktextid > 0 Then RemoveSubPart(oktextid)
        If TAid > 0 Then RemoveSubPart(TAid)
        If cloudid > 0 Then
            RemoveSubPart(cloudid)
            cloudid = 0
        End If
        If noteid > 0 Then
            RemoveSubPart(noteid)
            noteid = 0
        End If
        If note2id > 0 Then
            RemoveSubPart(note2id)
            note2id = 0
        End If

        ' First call: -1 becomes 0. Every later call, whether from acknowledge or from an option,
        ' moves one message further.
        Me.PhaseData = Me.PhaseData + 1
        game.FormRef.Cursor = Cursors.Default
        ' A non-negative MessBackPic is mapped through EventPicNr to a bitmap id for the
        ' background. Both -1 and -2 fall back to the default background of the current layout.
        If game.Data.RegimeObj(game.Data.Turn).MessBackPic(Me.PhaseData) > -1 Then
            t = game.Data.RegimeObj(game.Data.Turn).MessBackPic(Me.PhaseData)
            t = game.Data.EventPicNr(t)
            NewBackGroundAndClearAll(1024, 768, t)
        Else
            If game.Data.RuleVar(839) = 1 Then
                NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)
            Else
                NewBackGroundAndClearAll(1024, 768, DrawMod.TGame.BACKGROUND2)
            End If
        End If

        ' The header is redrawn for any positive RuleVar(839) here, while EnterTurn redraws it
        ' only when the value is exactly 1.
        If game.Data.RuleVar(839) > 0 Then
            DrawDateAndRegime()
        End If

        scratch = Graphics.FromImage(Me.OwnBitmap)
        ' Line-based layout: the message string is split on "#". Part 0 is the heading, and every
        ' later part is a body line or an option.
        If Not game.Data.RegimeObj(game.Data.Turn).MessBackPic(Me.PhaseData) = -2 Then
            height = -1
            s1 = game.Data.RegimeObj(game.Data.Turn).MessString(Me.PhaseData)
            ArrowCounter = 0
            If Len(s1) > 0 Then
                ' ArrowCounter serves as the loop's exit flag. Example: "Title#Line
                ' one#Pick*Go@12" gives sPart(0) "Title", sPart(1) "Line one", sPart(2)
                ' "Pick*Go@12", and height 2. A trailing "#" ends the loop without adding an empty
                ' part.
                Do
                    t = InStr(s1, "#", CompareMethod.Text)
                    If t > 0 Then
                        ' Left to the "#" position and then dropping the final character leaves
                        ' the text before the separator.
                        s2 = Left(s1, t)
                        s2 = Left(s2, Len(s2) - 1)
                        height = height + 1
                        sPart(height) = s2
                        If Len(s1) > t Then
                            s1 = Mid(s1, t + 1)
                        Else
                            ArrowCounter = 1
                        End If
                    Else
                        If Len(s1) > 0 Then
                            height = height + 1
                            sPart(height) = s1
                        End If
                        ArrowCounter = 1
                    End If
                Loop Until ArrowCounter > 0
            End If
            If height > -1 Then
                ' The heading is drawn at y 55 in 25-pixel bold Times New Roman, but only if the
                ' string produced at least one part.
                Me.TextId(0) = Me.AddSubPart(New ATTextPartClass(sPart(0), New Font("Times New Roman", 25, FontStyle.Bold, GraphicsUnit.Pixel), 800, 30, True, -1, "", False, False, -1, False), 100, 55, 800, 30, 0)
            End If

            ' textheight is the running y position for everything below the heading.
            textheight = 95
            If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(Me.PhaseData) > -1 Then
                t = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(Me.PhaseData)
                t = game.Data.EventPicNr(t)
                ' Pictures up to 300 pixels tall are shown at natural size. Taller ones get a
                ' 300-high part, and only 300 + 10 pixels are reserved. Either way the picture is
                ' centred on x 512.
                If BitmapStore.Getheight(t, 0) <= 300 Then
                    Me.Pic1Id = Me.AddSubPart(New ButtonPartClass(t, 0, "", -1, -1), 512 - (BitmapStore.GetWidth(t, 0) / 2), textheight, BitmapStore.GetWidth(t, 0), BitmapStore.Getheight(t, 0), 0)
                    textheight = textheight + BitmapStore.Getheight(t, 0) + 10
                Else
                    Me.Pic1Id = Me.AddSubPart(New ButtonPartClass(t, 0, "", BitmapStore.GetWidth(t, 0), 300), 512 - (BitmapStore.GetWidth(t, 0) / 2), textheight, BitmapStore.GetWidth(t, 0), 300, 0)
                    textheight = textheight + 300 + 10
                End If
            End If
            c = 0
            If height > 0 Then
                ' Body lines run from 1 to height. TextId and ButId have slots only up to index
                ' 20, so a message must have at most 20 lines after the heading.
                For t = 1 To height
                    ' An option line has the form "...*label@event". Example: "*Attack@15" gives
                    ' t2 1, s1 "Attack@15", t3 7, s2 "15", s1 "Attack", and ButEvent 15. Without a
                    ' "*", t2 is 0, Mid starts at 1 and s1 is the whole line.
                    t2 = InStr(sPart(t), "*", CompareMethod.Text)
                    s1 = Mid(sPart(t), t2 + 1)
                    t3 = InStr(s1, "@", CompareMethod.Text)
                    If t2 > 0 And t3 > 0 Then
                        s2 = Mid(s1, t3 + 1)
                        ' Cuts the "@" and everything after it from the label.
                        s1 = Left(s1, Len(s1) - (1 + Len(s2)))
                        ' Val reads the leading number of the event part. A non-numeric suffix
                        ' gives 0.
                        t4 = Val(s2)
                        Me.ButEvent(t) = t4
                        textheight = textheight + 15
                        ' The y position of each option grows by 15 before its button and 40 after
                        ' it, on top of the (t-1)*25 line step. The label is drawn just below its
                        ' button.
                        Me.ButId(t) = Me.AddSubPart(New ButtonPartClass(game.OKBALL, 0, "", -1, -1), 500, textheight + ((t - 1) * 25) + 5, 35, 35, 1)
                        textheight = textheight + 40
                        c = c + 1
                        Me.TextId(t) = Me.AddSubPart(New ATTextPartClass(s1, New Font("Times New Roman", 16, FontStyle.Bold, GraphicsUnit.Pixel), 800, 25, True, -1, "", False, False, -1, False), 110, textheight + ((t - 1) * 25), 800, 20, 0)
                    Else
                        Me.TextId(t) = Me.AddSubPart(New ATTextPartClass(sPart(t), New Font("Times New Roman", 16, FontStyle.Bold, GraphicsUnit.Pixel), 800, 25, True, -1, "", False, False, -1, False), 110, textheight + ((t - 1) * 25), 800, 20, 0)
                    End If
                Next t
            End If
            ' The Acknowledge button is added only when the message has no options, so a message
            ' with options can be left only by choosing one.
            If c = 0 Then
                Me.okid = Me.AddSubPart(New TextButtonPartClass("Acknowledge", 100, "", Me.OwnBitmap, 455, 690, False, False, 35, 13, Nothing, False, False), 455, 690, 100, 35, 1)
            End If

        Else
            ' Styled layout. If the message names a sound file, the event sound that is playing is
            ' stopped and this one is played from the sound folder.
            If Len(game.Data.RegimeObj(game.Data.Turn).MessWav(Me.PhaseData)) > 0 Then
                STopEventWave()
                PlayEventWave(game.AppPath & "sound/" & game.Data.RegimeObj(game.Data.Turn).MessWav(Me.PhaseData), game.EditObj)
            End If
            ' In the RuleVar(839) = 0 styled layout, an optional picture is drawn at y 70 and the
            ' message is shown on a paper sheet below it.
            If game.Data.RuleVar(839) = 0 Then
                col1 = Color.FromArgb(255, 180, 200, 240)
                col2 = Color.FromArgb(255, 120, 120, 160)
                col3 = Color.FromArgb(255, 200, 200, 200)
                col4 = Color.FromArgb(255, 130, 130, 130)
                col5 = Color.White
                col6 = Color.Black
                font = game.VicFont3

                textheight = 0
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(Me.PhaseData) > -1 Then
                    t = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(Me.PhaseData)
                    ' EXPLODED GRAPHICS HACK
                    If t >= 10000 Then
                        t = game.Data.HistoricalUnitObj(t - 10000).CommanderSpriteID
                    Else
                        t = game.Data.EventPicNr(t)
                    End If
                    ' HACK
                    If t > -1 Then
                        ' Pictures up to 200 pixels tall keep their size. Taller ones are scaled
                        ' to 200 high with the aspect ratio kept. Example: 400x300 becomes
                        ' 267x200, centred at about x 379, with a frame 2 pixels larger on each
                        ' side.
                        If BitmapStore.Getheight(t, 0) <= 200 Then
                            bitmap = BitmapStore.GetBitmap(t, 0)
                            DrawScaled(scratch, bitmap, 512 - (BitmapStore.GetWidth(t, 0) / 2), 70, BitmapStore.GetWidth(t, 0), BitmapStore.Getheight(t, 0), False)
                            textheight = BitmapStore.Getheight(t, 0) + 20
                            DrawRectangle(scratch, 512 - (BitmapStore.GetWidth(t, 0) / 2), 70, BitmapStore.GetWidth(t, 0), BitmapStore.Getheight(t, 0), game.VicColor3.R, game.VicColor3.G, game.VicColor3.B, game.VicColor3.A, 1)
                        Else
                            bitmap = BitmapStore.GetBitmap(t, 0)
                            DrawScaled(scratch, bitmap, 512 - ((BitmapStore.GetWidth(t, 0) * (200 / BitmapStore.Getheight(t, 0))) / 2), 70, BitmapStore.GetWidth(t, 0) * (200 / BitmapStore.Getheight(t, 0)), 200, False)
                            textheight = 220
                            DrawRectangle(scratch, 510 - ((BitmapStore.GetWidth(t, 0) * (200 / BitmapStore.Getheight(t, 0))) / 2), 68, (BitmapStore.GetWidth(t, 0) * (200 / BitmapStore.Getheight(t, 0))) + 4, 204, game.VicColor3.R, game.VicColor3.G, game.VicColor3.B, game.VicColor3.A, 1)
                        End If
                    End If
                End If
                ' txtc is the number of 16-pixel text rows, which shrinks as the picture grows,
                ' with a minimum of 7. Example: textheight 220 gives 30 - 13.75, stored as 16, so
                ' texteom is (16+1)*16 = 272. With no picture there are 30 rows.
                txtc = 30 - (textheight / 16)
                If txtc < 7 Then txtc = 7

                txta = 150
                ' The text area starts at x 150, 110 pixels below the picture's bottom edge plus
                ' gap. The paper sheet is drawn 20 pixels larger than the area on each side.
                txtb = 110 + textheight
                txtd = 760
                texteom = ((txtc + 1) * 16)
                DrawPaperSheet(scratch, txta - 20, txtb - 10, txtd + 40, texteom + 20)
                Me.TAid = Me.AddSubPart(New PaperAreaClass(Me.game, txtd, txtc, Nothing, "Description", False, game.Data.RegimeObj(game.Data.Turn).MessString(Me.PhaseData), game.VicColor8, 0, 16, Me.OwnBitmap, txta, txtb, False, False, 2, -1), txta, txtb, txtd, 16 * (txtc + 1), 0)

                ' A single Acknowledge button ends every message shown in this layout.
                Me.okid = Me.AddSubPart(New TextButtonPartClass("Acknowledge", 100, "", Me.OwnBitmap, 455, 690, False, False, 35, 13, Nothing, False, False), 455, 690, 100, 35, 1)
            Else
                ' In the layout for other RuleVar(839) values, the picture is sized first, then
                ' the text is measured, and then both are centred vertically as one block.
                pic = Me.PhaseData
                druckerrect = New Rectangle
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(pic) > -1 Then
                    t = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(pic)
                    ' EXPLODED GRAPHICS HACK
                    If t >= 10000 Then
                        t = game.Data.HistoricalUnitObj(t - 10000).CommanderSpriteID
                    Else
                        t = game.Data.EventPicNr(t)
                    End If
                    ' HACK
                    If t > -1 Then
                        width = BitmapStore.GetWidth(t, 0)
                        height = BitmapStore.Getheight(t, 0)
                        ' Style 2 fits the picture within 194x200, and other styles within
                        ' 515x250, keeping the aspect ratio. Example: 600x300 in another style
                        ' becomes 515x258 after the width limit, then 499x250 after the height
                        ' limit.
                        If game.Data.RegimeObj(game.Data.Turn).MesStyle(pic) = 2 Then
                            If width > 194 Then
                                height = height * (194 / width)
                                width = width * (194 / width)
                            End If
                            If height > 200 Then
                                width = width * (200 / height)
                                height = height * (200 / height)
                            End If
                            ' Only X and size are final here. Y is replaced further down once the
                            ' text height is known.
                            druckerrect = New Rectangle((500 - (width / 2)), 20, width, height)
                            textheight = height + 10
                        Else
                            If width > 515 Then
                                height = height * (515 / width)
                                width = width * (515 / width)
                            End If
                            If height > 250 Then
                                width = width * (250 / height)
                                height = height * (250 / height)
                            End If
                            druckerrect = New Rectangle(512 - (width / 2), 80, width, height)
                            textheight = height + 10
                        End If
                    End If
                Else
                    textheight = 0
                End If

                ' The first text area exists only so that HeightUsed can report how tall the text
                ' renders. It must be added before measuring, because SubpartNr needs it in the
                ' part list, and it is removed right after.
                Me.TAid = Me.AddSubPart(New TextAreaClass2(game, 500, 15, game.BradatroFont3, game.Data.RegimeObj(game.Data.Turn).MessString(pic), 24, BackBitmap, 175, 100, True, True, 0, True), 260, 100, 500, 24 * 16, 0)
                texteom = SubPartList(SubpartNr(TAid)).HeightUsed()
                ' Centres the picture plus the text in the window height minus 100. Example:
                ' height 768, textheight 260 and texteom 240 give (768-100-500)/2 = 84.
                picbottom = (Me.OwnBitmap.Height - 100 - (textheight + texteom)) / 2
                RemoveSubPart(Me.TAid)

                ' The final text area gets texteom/24 rows and is placed directly under the
                ' picture block, at picbottom + textheight.
                Me.TAid = Me.AddSubPart(New TextAreaClass2(game, 500, Int(texteom / 24), game.BradatroFont3, game.Data.RegimeObj(game.Data.Turn).MessString(pic), 24, BackBitmap, 260, picbottom + textheight, True, True, 0, True), 260, picbottom + textheight, 500, 16 * (CInt(texteom / 36) + 1), 0)

                ' This prompt button is stored in okid, so Space, Enter or a click on it all
                ' continue through the okid path.
                Me.okid = Me.AddSubPart(New TextButtonPartClass("PRESS ANY KEY", 160, "Click button to continue", Me.OwnBitmap, 420, 710, False, False, 20, 13, game.BradatroFont4, True, True), 420, 710, 160, 20, 1)

                ' The picture is drawn at the centred top, but never higher than y 80, so it stays
                ' below the header.
                druckerrect.Y = picbottom
                If druckerrect.Y < 80 Then druckerrect.Y = 80
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(pic) > -1 Then
                    t = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(pic)
                    ' When the value is 10000 or more, DrawOfficer receives the historical unit
                    ' index itself. The sizing above used that unit's CommanderSpriteID.
                    If t >= 10000 Then
                        t = t - 10000
                    Else
                        t = game.Data.EventPicNr(t)
                    End If
                    If t > -1 Then
                        If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(pic) >= 10000 Then
                            DrawOfficer(scratch, t, druckerrect.X, druckerrect.Y, druckerrect.Width, druckerrect.Height)
                            ' A non-empty MesNote2 is drawn as a white caption, centred under the
                            ' officer image and overlapping its bottom by 8 pixels.
                            If game.Data.RegimeObj(game.Data.Turn).MesNote2(pic).Length > 0 Then
                                sForm = New SizeF
                                sForm = scratch.MeasureString(game.Data.RegimeObj(game.Data.Turn).MesNote2(pic), game.BradatroFont7)
                                DrawTextColouredBradatro(scratch, game.Data.RegimeObj(game.Data.Turn).MesNote2(pic), game.BradatroFont7, druckerrect.X + (druckerrect.Width / 2) - (sForm.Width / 2), druckerrect.Y + druckerrect.Height - 8, Color.White, False)
                            End If
                        Else
                            bitmap = BitmapStore.GetBitmap(t, 0)
                            DrawScaled(scratch, bitmap, druckerrect.X, druckerrect.Y, druckerrect.Width, druckerrect.Height, False)
                            ' Plain pictures are drawn scaled into the rectangle and framed.
                            DrawFrame(Me.OwnBitmap, Me.BackBitmap, scratch, druckerrect.X, druckerrect.Y, druckerrect.Width, druckerrect.Height, -1, -1)
                        End If
                    End If
                End If
            End If
        End If

        ' Releases the Graphics object used for this message.
        If Not IsNothing(scratch) Then
            scratch.Dispose()
            scratch = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Space (32) or Enter (13) presses the first present button in the order Login, Start Turn,
    ''' Acknowledge. The click is simulated one pixel inside the button's top-left corner, because
    ''' HandleMouseClick uses strict greater-than checks. Any exception is swallowed, and an
    ''' unflagged result is returned.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim ReturnObj As New WindowReturnClass
        Try
            If nr = 32 Or nr = 13 Then
                If Me.LoginId > 0 Then
                    ReturnObj = Me.HandleMouseClick(Me.SubPartX(Me.SubpartNr(Me.LoginId)) + 1, Me.SubPartY(Me.SubpartNr(Me.LoginId)) + 1, 1)
                    ReturnObj.SetFlag(True)
                    Return ReturnObj
                ElseIf Me.EnterTurnId > 0 Then
                    ReturnObj = Me.HandleMouseClick(Me.SubPartX(Me.SubpartNr(Me.EnterTurnId)) + 1, Me.SubPartY(Me.SubpartNr(Me.EnterTurnId)) + 1, 1)
                    ReturnObj.SetFlag(True)
                    Return ReturnObj
                ElseIf Me.okid > 0 Then
                    ReturnObj = Me.HandleMouseClick(Me.SubPartX(Me.SubpartNr(Me.okid)) + 1, Me.SubPartY(Me.SubpartNr(Me.okid)) + 1, 1)
                    ReturnObj.SetFlag(True)
                    Return ReturnObj
                End If
            End If
        Catch
        End Try
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Finds the first subpart, lowest index first, whose interior (edges excluded) contains the
    ''' point, then acts on its id. List and text-area parts get the click in local coordinates.
    ''' Button ids drive login, start, message stepping, save and options.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim t, t2 As Integer
        Dim ReturnObj As New WindowReturnClass

        If SubPartCounter > -1 Then
            For t = 0 To SubPartCounter
                If x > Me.SubPartX(t) And x < Me.SubPartX(t) + Me.SubPartW(t) Then
                    If y > Me.SubPartY(t) And y < Me.SubPartY(t) + Me.SubPartH(t) Then
                        t2 = Me.SubPartID(t)
                        ' Clicks inside either list or the message text area are handed to that
                        ' part, and its SubPartFlag is set.
                        If t2 = Me.Listid1 Then
                            Me.SubPartList(t).Click(x - Me.SubPartX(t), y - Me.SubPartY(t), 1)
                            Me.SubPartFlag(t) = True
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        End If
                        If t2 = Me.TAid Then
                            Me.SubPartList(t).Click(x - Me.SubPartX(t), y - Me.SubPartY(t), 1)
                            Me.SubPartFlag(t) = True
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        End If
                        If t2 = Me.listid2 Then
                            Me.SubPartList(t).Click(x - Me.SubPartX(t), y - Me.SubPartY(t), 1)
                            Me.SubPartFlag(t) = True
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        End If

                        ' On confirmation, Data and EditObj are replaced with fresh objects, the
                        ' AI's last regime is reset when the AI is in use, and command (3, 1) is
                        ' returned with the initial menu enabled.
                        If t2 = Me.QuitId Then
                            If MsgBox("Are you Sure?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
                                game.Data = New DataClass(25, 25)
                                game.EditObj = New EditClass(game.AppPath & "editobj.txt")

                                If game.Data.UseAI = 1 Then game.NewAIObj.LastRegime = -1

                                game.EditObj.ShowInitialMenu = True
                                ReturnObj.AddCommand(3, 1)
                                ReturnObj.SetFlag(True)
                                Return ReturnObj
                            End If
                        ElseIf t2 = Me.LoginId Then
                            ' With passwords on, a regime with no password yet stores whatever is
                            ' entered as its new password. Otherwise the entry must match the
                            ' stored one, ignoring case through UCase. Only the matching and
                            ' no-password paths advance TutStep and take the optional screenshot.
                            If game.Data.PasswordsOn = True Then
                                If Len(game.Data.RegimeObj(game.Data.Turn).PassWord) = 0 Then
                                    game.Data.RegimeObj(game.Data.Turn).PassWord = InputBox("First turn for this regime. Please give a password. DON''T FORGET IT!!", "Advanced Tactics : Gold Edition", "", -1, -1)
                                    Me.loggedin = True
                                Else
                                    Dim pword As String
                                    pword = InputBox("Please give your password...", "Advanced Tactics : Gold Edition", "", -1, -1)
                                    If UCase(pword) = UCase(game.Data.RegimeObj(game.Data.Turn).PassWord) Then
                                        Me.loggedin = True
                                        game.EditObj.TutStep = game.EditObj.TutStep + 1
                                        If game.EditObj.Screenshoton = True Then
                                            game.FormRef.Cursor = Cursors.WaitCursor
                                            game.HandyFunctionsObj.doscreenshot("a", 0)
                                            game.FormRef.Cursor = Cursors.Default
                                        End If
                                    Else
                                        ' On a wrong password the pre-turn screen is rebuilt with
                                        ' loggedin false, so the Login button comes back.
                                        MsgBox("Wrong password.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                        Me.loggedin = False
                                        Me.EnterTurn()
                                        ReturnObj.SetFlag(True)
                                        Return ReturnObj
                                    End If
                                End If
                            Else
                                Me.loggedin = True
                                game.EditObj.TutStep = game.EditObj.TutStep + 1
                                If game.EditObj.Screenshoton = True Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    game.HandyFunctionsObj.doscreenshot("a", 0)
                                    game.FormRef.Cursor = Cursors.Default
                                End If
                            End If
                            ' For PBEM games with a game id, the master log is loaded from a
                            ' zipped file. It records one entry per game, round and regime, keyed
                            ' by a random code stored in the regime, and is checked before the
                            ' turn opens.
                            If game.Data.PBEM = True Then
                                If game.Data.GameID > -1 Then
                                    Dim t3, t4 As Integer, myobj As MasterLogClass, s1 As String
                                    Dim di As System.IO.DirectoryInfo

                                    myobj = New MasterLogClass

                                    s1 = game.AppPath & "masterlog.mlc"
                                    ' di is set only when masterlogdir already exists. Its
                                    ' creation time is compared with LastSave further down, and a
                                    ' Nothing value counts as a missing directory.
                                    If System.IO.Directory.Exists(game.AppPath & "masterlogdir") = True Then
                                        System.IO.Directory.CreateDirectory(game.AppPath & "masterlogdir")
                                        di = New System.IO.DirectoryInfo(game.AppPath & "masterlogdir")
                                    Else
                                        di = Nothing
                                    End If

                                    ' The log file is unzipped to be read and then zipped again.
                                    ' When the file is absent, the empty MasterLogClass created
                                    ' above is used.
                                    If System.IO.File.Exists(s1) = True Then
                                        game.HandyFunctionsObj.Unzip(s1)
                                        myobj = MasterLogClass.deserialize(s1)
                                        game.HandyFunctionsObj.ZipFile(s1)
                                    End If

                                    ' The first round in which this regime logs in is recorded
                                    ' once. FirstRound values below 1 count as not set.
                                    If game.Data.RegimeObj(game.Data.Turn).FirstRound < 1 Then
                                        game.Data.RegimeObj(game.Data.Turn).FirstRound = game.Data.Round
                                    End If
                                    ' On the regime's first round, a code is created only if this
                                    ' round has no entry yet. Int(Rnd() * 9999) gives a value from
                                    ' 0 to 9998.
                                    If game.Data.Round = 1 Or game.Data.RegimeObj(game.Data.Turn).FirstRound = game.Data.Round Then
                                        If myobj.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) < 1 Then
                                            game.Data.RegimeObj(game.Data.Turn).RandomCode = Int(Rnd() * 9999)
                                            myobj.SetEntry(game.Data.GameID, game.Data.Round, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode)
                                        End If
                                    Else

                                        ' In later rounds, the previous round must have an entry
                                        ' with the code stored in the regime. If it does not,
                                        ' TerrorMode refuses the login; otherwise every regime is
                                        ' sent a warning message.
                                        If myobj.ReturnQty(game.Data.GameID, game.Data.Round - 1, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode) < 1 Then
                                            If game.Data.TerrorMode = True Then
                                                Me.loggedin = False
                                                MsgBox("Wiped Logbook. Terror Mode aborts opening this turn.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                                ReturnObj.SetFlag(True)
                                                Return ReturnObj
                                            End If
                                            ' Appends one message to every regime. All seven
                                            ' message arrays grow together because ViewMessage
                                            ' reads them by the same index. MessBackPic -2 selects
                                            ' the styled layout, and FrontPic -1 means no picture.
                                            For t4 = 0 To game.Data.RegimeCounter
                                                game.Data.RegimeObj(t4).MessCounter += 1
                                                t3 = game.Data.RegimeObj(t4).MessCounter
                                                ReDim Preserve game.Data.RegimeObj(t4).MessString(t3)
                                                ReDim Preserve game.Data.RegimeObj(t4).MessBackPic(t3)
                                                ReDim Preserve game.Data.RegimeObj(t4).MessFrontPic(t3)
                                                ReDim Preserve game.Data.RegimeObj(t4).MesStyle(t3)
                                                ReDim Preserve game.Data.RegimeObj(t4).MesNote(t3)
                                                ReDim Preserve game.Data.RegimeObj(t4).MesNote2(t3)
                                                ReDim Preserve game.Data.RegimeObj(t4).MessWav(t3)
                                                game.Data.RegimeObj(t4).MesStyle(t3) = 0
                                                game.Data.RegimeObj(t4).MessString(t3) = "Possible PBEM cheat" & vbCrLf & vbCrLf & game.Data.RegimeObj(game.Data.Turn).Name & " has wiped his pbem logbook."
                                                game.Data.RegimeObj(t4).MessBackPic(t3) = -2
                                                game.Data.RegimeObj(t4).MessFrontPic(t3) = -1
                                            Next
                                        Else
                                            ' An entry for this round already exists, so the turn
                                            ' is being opened again. t2 is the earlier count plus
                                            ' one; for example, one earlier opening gives 2.
                                            If myobj.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) > 0 Then
                                                t2 = myobj.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) + 1
                                                If game.Data.TerrorMode = True Then
                                                    Me.loggedin = False
                                                    MsgBox("Turn has already been opened before. Terror Mode aborts opening this turn.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                                    ReturnObj.SetFlag(True)
                                                    Return ReturnObj
                                                End If
                                                For t4 = 0 To game.Data.RegimeCounter
                                                    game.Data.RegimeObj(t4).MessCounter += 1
                                                    t3 = game.Data.RegimeObj(t4).MessCounter
                                                    ReDim Preserve game.Data.RegimeObj(t4).MessString(t3)
                                                    ReDim Preserve game.Data.RegimeObj(t4).MessBackPic(t3)
                                                    ReDim Preserve game.Data.RegimeObj(t4).MessFrontPic(t3)
                                                    ReDim Preserve game.Data.RegimeObj(t4).MesStyle(t3)
                                                    ReDim Preserve game.Data.RegimeObj(t4).MesNote(t3)
                                                    ReDim Preserve game.Data.RegimeObj(t4).MesNote2(t3)
                                                    ReDim Preserve game.Data.RegimeObj(t4).MessWav(t3)
                                                    game.Data.RegimeObj(t4).MesStyle(t3) = 0
                                                    game.Data.RegimeObj(t4).MessString(t3) = "Possible PBEM cheat" & vbCrLf & vbCrLf & game.Data.RegimeObj(game.Data.Turn).Name & " has opened round " & Str(game.Data.Round) & " for the " & Str(t2) & "th time."
                                                    game.Data.RegimeObj(t4).MessBackPic(t3) = -2
                                                    game.Data.RegimeObj(t4).MessFrontPic(t3) = -1
                                                Next
                                            Else
                                                ' The directory was absent when the log was read, so
                                                ' the log files are treated as changed by hand.
                                                If IsNothing(di) Then
                                                    t2 = myobj.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) + 1
                                                    If game.Data.TerrorMode = True Then
                                                        Me.loggedin = False
                                                        MsgBox("Unknown operations done to logfiles by user. Terror Mode aborts opening this turn.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                                        ReturnObj.SetFlag(True)
                                                        Return ReturnObj
                                                    End If
                                                    For t4 = 0 To game.Data.RegimeCounter
                                                        game.Data.RegimeObj(t4).MessCounter += 1
                                                        t3 = game.Data.RegimeObj(t4).MessCounter
                                                        ReDim Preserve game.Data.RegimeObj(t4).MessString(t3)
                                                        ReDim Preserve game.Data.RegimeObj(t4).MessBackPic(t3)
                                                        ReDim Preserve game.Data.RegimeObj(t4).MessFrontPic(t3)
                                                        ReDim Preserve game.Data.RegimeObj(t4).MesStyle(t3)
                                                        ReDim Preserve game.Data.RegimeObj(t4).MesNote(t3)
                                                        ReDim Preserve game.Data.RegimeObj(t4).MesNote2(t3)
                                                        ReDim Preserve game.Data.RegimeObj(t4).MessWav(t3)
                                                        game.Data.RegimeObj(t4).MesStyle(t3) = 0
                                                        game.Data.RegimeObj(t4).MessString(t3) = "Possible PBEM cheat" & vbCrLf & vbCrLf & game.Data.RegimeObj(game.Data.Turn).Name & " has been making changes to log files. He has deleted a directory. "
                                                        game.Data.RegimeObj(t4).MessBackPic(t3) = -2
                                                        game.Data.RegimeObj(t4).MessFrontPic(t3) = -1
                                                    Next
                                                Else
                                                    ' The log's LastSave must equal the directory's
                                                    ' creation time. A difference is reported as copied
                                                    ' logs.
                                                    If myobj.LastSave <> di.CreationTime Then
                                                        t2 = myobj.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) + 1
                                                        If game.Data.TerrorMode = True Then
                                                            Me.loggedin = False
                                                            MsgBox("Unknown operations done to logfiles by user. Terror Mode aborts opening this turn.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                                            ReturnObj.SetFlag(True)
                                                            Return ReturnObj
                                                        End If
                                                        For t4 = 0 To game.Data.RegimeCounter
                                                            game.Data.RegimeObj(t4).MessCounter += 1
                                                            t3 = game.Data.RegimeObj(t4).MessCounter
                                                            ReDim Preserve game.Data.RegimeObj(t4).MessString(t3)
                                                            ReDim Preserve game.Data.RegimeObj(t4).MessBackPic(t3)
                                                            ReDim Preserve game.Data.RegimeObj(t4).MessFrontPic(t3)
                                                            ReDim Preserve game.Data.RegimeObj(t4).MesStyle(t3)
                                                            ReDim Preserve game.Data.RegimeObj(t4).MesNote(t3)
                                                            ReDim Preserve game.Data.RegimeObj(t4).MesNote2(t3)
                                                            ReDim Preserve game.Data.RegimeObj(t4).MessWav(t3)
                                                            game.Data.RegimeObj(t4).MesStyle(t3) = 0
                                                            game.Data.RegimeObj(t4).MessString(t3) = "Possible PBEM cheat" & vbCrLf & vbCrLf & game.Data.RegimeObj(game.Data.Turn).Name & " has been making changes to log files. He has been attempting to copy logs. "
                                                            game.Data.RegimeObj(t4).MessBackPic(t3) = -2
                                                            game.Data.RegimeObj(t4).MessFrontPic(t3) = -1
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Every later-round login, warning or not, gets a new
                                        ' code, and this round's entry is written with it.
                                        game.Data.RegimeObj(game.Data.Turn).RandomCode = Int(Rnd() * 9999)
                                        myobj.SetEntry(game.Data.GameID, game.Data.Round, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode)
                                    End If

                                    ' masterlogdir is recreated so that its new creation time can
                                    ' be stored as LastSave. Directory.Delete without the
                                    ' recursive flag needs the directory to be empty.
                                    di = Nothing
                                    If System.IO.Directory.Exists(game.AppPath & "masterlogdir") = True Then
                                        System.IO.Directory.Delete(game.AppPath & "masterlogdir")
                                    End If
                                    System.IO.Directory.CreateDirectory(game.AppPath & "masterlogdir")
                                    di = New System.IO.DirectoryInfo(game.AppPath & "masterlogdir")
                                    myobj.LastSave = di.CreationTime
                                    di = Nothing
                                    ' The old log file is deleted, and then the updated log is
                                    ' written and zipped in its place.
                                    If System.IO.File.Exists(s1) = True Then
                                        System.IO.File.Delete(s1)
                                    End If
                                    myobj.serialize(s1)
                                    game.HandyFunctionsObj.ZipFile(s1)
                                End If
                            End If
                            ' Runs the events checked with code 4 and then rebuilds the screen,
                            ' which now shows Start Turn if login succeeded.
                            game.EventRelatedObj.DoCheckEvents(4)
                            Me.EnterTurn()
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        ElseIf t2 = Me.EnterTurnId Then
                            ' A screenshot is taken here only in games without PBEM and without
                            ' passwords. Otherwise the login step has already taken one.
                            If Me.loggedin = True And game.Data.PBEM = False And game.Data.PasswordsOn = False Then
                                If game.EditObj.Screenshoton = True Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    game.HandyFunctionsObj.doscreenshot("a", 0)
                                    game.FormRef.Cursor = Cursors.Default
                                End If
                            End If
                            If Me.loggedin = True Then
                                Me.Phase = 2
                                game.EditObj.TutStep = game.EditObj.TutStep + 1
                                game.Data.RegimeObj(game.Data.Turn).Version = 223
                                ' A MessCounter above -1 means the regime has queued messages, so
                                ' the first one is shown before the turn begins. With no messages,
                                ' the turn starts at once.
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > -1 Then
                                    Me.ViewMessage()
                                    ReturnObj.SetFlag(True)
                                Else
                                    game.Data.InTurn = True
                                    ' A pending LoadGame is loaded and answered with command (3,
                                    ' 4). Otherwise StartWithHistory selects order type 26 with
                                    ' command (3, 6). Failing both, production is forecast and (3,
                                    ' 3) or (3, 11) is returned, depending on RuleVar(839).
                                    If Len(game.Data.LoadGame) > 0 Then
                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        game.HandyFunctionsObj.LoadGameNow()
                                        game.FormRef.Cursor = Cursors.Default
                                        ReturnObj.AddCommand(3, 4)
                                        ReturnObj.SetFlag(True)
                                        Return ReturnObj
                                    Else
                                        If game.EditObj.StartWithHistory = True Then
                                            game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                            game.EditObj.OrderType = 26
                                            ReturnObj.AddCommand(3, 6)
                                        Else
                                            game.ProcessingObj.LocationProductionPrognosis()
                                            game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnObj.AddCommand(3, 3)
                                            Else
                                                ReturnObj.AddCommand(3, 11)
                                            End If
                                        End If
                                        ReturnObj.SetFlag(True)
                                    End If
                                End If
                            End If
                            Return ReturnObj
                        ElseIf t2 = Me.okid Then
                            ' Once the last message (index MessCounter) has been acknowledged, the
                            ' turn starts along the same three routes as Start Turn. Until then,
                            ' the next message is shown.
                            If Me.PhaseData >= game.Data.RegimeObj(game.Data.Turn).MessCounter Then
                                game.Data.InTurn = True
                                If Len(game.Data.LoadGame) > 0 Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    game.HandyFunctionsObj.LoadGameNow()
                                    game.FormRef.Cursor = Cursors.Default
                                    ReturnObj.AddCommand(3, 4)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                Else
                                    If game.EditObj.StartWithHistory = True Then
                                        game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                        game.EditObj.OrderType = 26
                                        ReturnObj.AddCommand(3, 6)
                                    Else
                                        game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                        game.ProcessingObj.LocationProductionPrognosis()
                                        If game.Data.RuleVar(839) = 0 Then
                                            ReturnObj.AddCommand(3, 3)
                                        Else
                                            ReturnObj.AddCommand(3, 11)
                                        End If
                                    End If
                                    ReturnObj.SetFlag(True)
                                End If
                            Else
                                Me.ViewMessage()
                                ReturnObj.SetFlag(True)
                            End If
                            Return ReturnObj
                        ElseIf t2 = Me.SaveId Then
                            Dim s1 As String
                            ' A returned name shorter than 2 characters is treated as cancelled.
                            ' On success the game is serialized and zipped, Data is replaced, and
                            ' command (3, 1) goes back to the initial menu.
                            s1 = game.HandyFunctionsObj.SaveSomething("AT2 Scenario file (*.at2)|*.at2", "Give save name...", game.AppPath & "savedgames\", False)
                            If Len(s1) < 2 Then
                                MsgBox("Operation is Cancelled", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                            Else
                                game.Data.serialize(s1)
                                game.HandyFunctionsObj.ZipFile(s1)
                                Me.saved = True
                                game.Data = New DataClass(25, 25)
                                game.EditObj.ShowInitialMenu = True
                                ReturnObj.AddCommand(3, 1)
                                ReturnObj.SetFlag(True)
                            End If
                            Return ReturnObj
                        End If

                        ' An option button fires its stored event. Then either the turn starts, if
                        ' this was the last message, or the next message is shown.
                        For t2 = 0 To 20
                            If Me.SubPartID(t) = Me.ButId(t2) Then
                                game.EventRelatedObj.DoCheckSpecificEvent(Me.ButEvent(t2), -1, -1, -1, -1, -1, -1, -1, -1)
                                If Me.PhaseData >= game.Data.RegimeObj(game.Data.Turn).MessCounter Then
                                    game.Data.InTurn = True
                                    If game.EditObj.StartWithHistory = True Then
                                        game.EditObj.OrderType = 26
                                        ReturnObj.AddCommand(3, 6)
                                    Else
                                        game.ProcessingObj.LocationProductionPrognosis()
                                        If game.Data.RuleVar(839) = 0 Then
                                            ReturnObj.AddCommand(3, 3)
                                        Else
                                            ReturnObj.AddCommand(3, 11)
                                        End If
                                    End If
                                    ReturnObj.SetFlag(True)
                                Else
                                    Me.ViewMessage()
                                    ReturnObj.SetFlag(True)
                                End If
                                Return ReturnObj
                            End If
                        Next
                        ' The click hit a part with no handled id, so the result is returned
                        ' without setting its flag.
                        Return ReturnObj
                    End If
                End If
            Next t
        End If
        ' No subpart contains the point, so the click is reported as not handled.
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function


    ''' <summary>
    ''' Rebuilds this round's count of SF present for every regime, by type. ReDim Preserve can
    ''' resize only the last dimension, so the first dimension must already span SFTypeCounter.
    ''' Column 0 and the current round are zeroed first.
    ''' </summary>
    Public Sub DoPresentStats()
        Dim t, t2, t3, t4, t5, i2, it2 As Integer

        For t = 0 To game.Data.RegimeCounter
            ReDim Preserve game.Data.RegimeObj(t).SPresent(game.Data.SFTypeCounter, game.Data.Round + 1)
            For t2 = 0 To game.Data.SFTypeCounter
                game.Data.RegimeObj(t).SPresent(t2, 0) = 0
                game.Data.RegimeObj(t).SPresent(t2, game.Data.Round) = 0
            Next t2
        Next t
        ' Only units with PreDef -1 are counted. Each of their SFs adds its Qty to its regime's
        ' entry for that type; for example, two SFs of the same type with Qty 4 and 6 add 10.
        For t = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(t).PreDef = -1 Then
                t3 = game.Data.UnitObj(t).Regime
                For t2 = 0 To game.Data.UnitObj(t).SFCount
                    t4 = game.Data.UnitObj(t).SFList(t2)
                    i2 = game.Data.SFObj(t4).Type
                    it2 = game.Data.Round
                    game.Data.RegimeObj(t3).SPresent(i2, it2) = game.Data.RegimeObj(t3).SPresent(i2, it2) + game.Data.SFObj(t4).Qty
                Next t2
            End If
        Next t
    End Sub

    ''' <summary>
    ''' Tooltips come first from the subpart under the pointer, if its Descript is not empty.
    ''' Otherwise the first matching mouse rectangle supplies title and text, and TipButton is set
    ''' only when its MouseData is positive.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim t, t2 As Integer

        If SubPartCounter > -1 Then
            For t = 0 To Me.SubPartCounter
                If x > Me.SubPartX(t) And x < Me.SubPartX(t) + Me.SubPartW(t) Then
                    If y > Me.SubPartY(t) And y < Me.SubPartY(t) + Me.SubPartH(t) Then
                        If Me.SubPartList(t).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = Me.SubPartList(t).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If

        For t = 0 To Me.MouseCounter
            If x > MouseRect(t).X And x < MouseRect(t).X + MouseRect(t).Width Then
                If y > MouseRect(t).Y And y < MouseRect(t).Y + MouseRect(t).Height Then
                    If MouseData(t) > 0 Then game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(t)
                    game.EditObj.TipText = MouseText(t)
                    Exit Sub
                End If
            End If
        Next t
    End Sub
End Class
