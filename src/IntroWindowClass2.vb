''' <summary>
''' Sets up a new game from a loaded scenario on a 1024x768 screen. It draws the title, the
''' designer, a minimap, AI settings, option toggles, an opponent list and variant toggles, then
''' handles clicks, keys and tooltips on them. DoStuff rebuilds the screen each time: it removes
''' every stored subpart, repaints the background and adds the controls again, keeping each new ID
''' in a field. HandleMouseClick and HandleToolTip match the hit subpart's ID against those fields.
''' A click changes game.Data and then calls DoStuff so the screen shows the new state. RegimeListId
''' and detailnr outlive rebuilds, so the opponent list is refreshed in place and keeps its
''' selection.
''' </summary>
Public Class IntroWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' Subpart IDs returned by AddSubPart. A field left at its default of zero means nothing is
    ''' registered, and DoStuff only removes IDs above zero.
    ''' </summary>
    Private BStartGameID, BLoadGameID, BSaveGameID, BRandomID, BEditorID As Int32
    ''' <summary>
    ''' TempText is the scenario description text area that the arrow keys scroll and switch.
    ''' DoStuff removes both IDs when they are set.
    ''' </summary>
    Private TempText, TempText2 As Int32
    ''' <summary>
    ''' The opt IDs are wired in HandleMouseClick: opt1 fog of war, opt2 shroud, opt3 passwords,
    ''' opt4 AI speed, opt5 play by email, opt6 AI help, opt7 shroud peek, opt8 terror mode, opt9
    ''' hide AI moves. cancelID is the back button.
    ''' </summary>
    Private txt1, txt2, txt3, opt1, opt2, opt3, opt4, opt5, opt6, opt7, txt7, txt4, txt5, txt6, txt8, opt8, txt9, opt9, cancelID As Integer
    ''' <summary>
    ''' vari(i) holds the radio subpart for variant slot i (0 to 11), parallel to
    ''' game.Data.Variants. Click handling scans it to map a hit subpart back to a slot.
    ''' </summary>
    Private vari(11), varitext(11) As Integer
    ''' <summary>
    ''' Rows of non-sleeping regimes, rebuilt on every doregimelist call. Each row's data is the
    ''' regime index, so a list click yields a RegimeObj index and not a row number.
    ''' </summary>
    Private RegimeListObj As ListClass
    ''' <summary>
    ''' DoStuff never removes this ID, so the list control survives rebuilds and doregimelist
    ''' refreshes it rather than adding a second one.
    ''' </summary>
    Private RegimeListId As Int32
    Private tempBlink As Single = 0
    ''' <summary>
    ''' Regime index last clicked in the opponent list, -1 for none. doregimelist converts it to a
    ''' visible row so the highlight stays on the same regime.
    ''' </summary>
    Private detailnr As Int32 = -1
    ''' <summary>
    ''' The minimap bitmap is rendered once here, before DoStuff. Every rebuild draws it and reads
    ''' its width, so it must exist before the first DoStuff call.
    ''' </summary>
    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)
        NewGfx = True
        game.EditObj.MiniMap = New System.Drawing.Bitmap(300, 215)
        game.EditObj.MiniMap.SetResolution(DrawMod.DpiX, DrawMod.DpiY)
        ' Fills the shared EditObj.MiniMap at 300x215, the same size as the frame DoStuff draws
        ' around it at 620,458.
        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 300, 215, False, False, True, False, -1, False)
        DoStuff()
    End Sub
    ''' <summary>
    ''' Arrow keys go to the description text area. Escape replays a click on the back button so
    ''' keyboard exit takes the same path as the mouse.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        If nr = Keys.Down Then
            ' SubpartNr turns the stored ID into the current slot index. Slot indices shift as
            ' DoStuff removes and re-adds parts, so the ID is the stable handle. Setting
            ' SubPartFlag marks the part for redraw.
            SubPartList(SubpartNr(TempText)).ShiftDown()
            SubPartFlag(SubpartNr(TempText)) = True
            ret.SetFlag(True)
        End If
        If nr = Keys.Up Then
            SubPartList(SubpartNr(TempText)).ShiftUp()
            SubPartFlag(SubpartNr(TempText)) = True
            ret.SetFlag(True)
        End If
        If nr = Keys.Left Then
            SubPartList(SubpartNr(TempText)).ShiftLeft()
            SubPartFlag(SubpartNr(TempText)) = True
            ret.SetFlag(True)
        End If
        If nr = Keys.Right Then
            SubPartList(SubpartNr(TempText)).ShiftRight()
            SubPartFlag(SubpartNr(TempText)) = True
            ret.SetFlag(True)
        End If
        If nr = Keys.Escape Then
            ' One pixel is added because HandleMouseClick hits with strict greater-than tests.
            ' Passing the button's exact top-left corner would miss it and nothing would happen.
            ret = HandleMouseClick(SubPartX(SubpartNr(cancelID)) + 1, SubPartY(SubpartNr(cancelID)) + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        ' Any other key returns the result without setting its flag.
        Return ret
    End Function

    ''' <summary>
    ''' Full rebuild of the screen. First every control that exists is removed, then the background
    ''' is repainted, then labels and controls are drawn and registered again from the current
    ''' game.Data values. Click handlers call this after each state change.
    ''' </summary>
    Public Sub DoStuff()
        Dim g As Graphics
        Dim i, tx As Integer
        Dim designer As String
        Dim myFontsize As New SizeF
        ' Removal must come before NewBackGroundAndClearAll and re-adding. Otherwise the old
        ' controls would stay registered beside the new ones and clicks could hit both.
        If TempText > 0 Then RemoveSubPart(TempText)
        If TempText2 > 0 Then RemoveSubPart(TempText2)
        If BStartGameID > 0 Then RemoveSubPart(BStartGameID)
        If BRandomID > 0 Then RemoveSubPart(BRandomID)
        If BLoadGameID > 0 Then RemoveSubPart(BLoadGameID)
        If BEditorID > 0 Then RemoveSubPart(BEditorID)
        If opt1 > 0 Then RemoveSubPart(opt1)
        If txt1 > 0 Then RemoveSubPart(txt1)
        If opt2 > 0 Then RemoveSubPart(opt2)
        If txt2 > 0 Then RemoveSubPart(txt2)
        If opt3 > 0 Then RemoveSubPart(opt3)
        If txt3 > 0 Then RemoveSubPart(txt3)
        If opt4 > 0 Then RemoveSubPart(opt4)
        If txt4 > 0 Then RemoveSubPart(txt4)
        If opt5 > 0 Then RemoveSubPart(opt5)
        If txt5 > 0 Then RemoveSubPart(txt5)
        If opt6 > 0 Then RemoveSubPart(opt6)
        If txt6 > 0 Then RemoveSubPart(txt6)
        If opt7 > 0 Then RemoveSubPart(opt7)
        If txt7 > 0 Then RemoveSubPart(txt7)
        If opt8 > 0 Then RemoveSubPart(opt8)
        If txt8 > 0 Then RemoveSubPart(txt8)
        If opt9 > 0 Then RemoveSubPart(opt9)
        If txt9 > 0 Then RemoveSubPart(txt9)
        ' Variant radios are removed for all 12 slots, whether or not the slot is used this time.
        For i = 0 To 11
            If vari(i) > 0 Then RemoveSubPart(vari(i))
            If varitext(i) > 0 Then RemoveSubPart(varitext(i))
        Next i
        If cancelID > 0 Then RemoveSubPart(cancelID)
        ' Drops the tooltip rectangles, so the designer rectangle added below is not registered
        ' again on every rebuild.
        ClearMouse()
        NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)
        g = Graphics.FromImage(OwnBitmap)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.TextContrast = 1
        DrawMod.DrawTextColouredBradatro(g, "SCENARIO:", game.BradatroFont1, 175, 27, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, UCase(game.Data.Name), game.BradatroFont2, 315, 27, Color.White, False)
        ' With no designer the "by:" label and its tooltip rectangle are skipped entirely. A
        ' second designer is joined with " & ".
        If Len(game.Data.Designer) < 1 Then
            designer = ""
        Else
            designer = game.Data.Designer
            If Len(game.Data.Designer2) > 0 Then designer &= " & " & game.Data.Designer2
            ' Width is measured with a fixed 19 px font to right-align the text at x 950. For
            ' example, a measured width of 300 gives tx 650: "by:" is drawn at 650 and the name at
            ' 700.
            Using measureFont As New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel)
                myFontsize = g.MeasureString("by: " & designer, measureFont)
            End Using
            ' Assigning the Single width to an Integer rounds it.
            tx = 950 - myFontsize.Width
            DrawMod.DrawTextColouredBradatro(g, "by:", game.BradatroFont1, tx, 27, Color.White, False)
            DrawMod.DrawTextColouredBradatro(g, designer, game.BradatroFont2, tx + 50, 27, Color.White, False)
            ' Registers the measured area for HandleToolTip. MouseData of -1 means this tip gets
            ' no TipButton.
            AddMouse(New Rectangle(tx, 27, myFontsize.Width, myFontsize.Height), "", "The name of the designer of this scenario", -1)
        End If
        DrawMod.DrawBlock(g, 180, 60, 775, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        Dim LogoBitmap As Bitmap = BitmapStore.GetBitmap(game.LOGOFLATTINY, 0)
        DrawMod.DrawSimple(g, LogoBitmap, 20, 30)
        ' The minimap panel is drawn only outside a campaign room (CampaignRoom = -1). Otherwise
        ' the description area below widens into that space.
        If game.Data.CampaignRoom = -1 Then
            DrawMod.DrawSimple(g, game.EditObj.MiniMap, 620, 458)
            DrawMod.DrawBlockGradient2(g, 620, 458, 299, 214, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, 620, 458, 300, 215, -1, -1)
            DrawMod.DrawTextColouredBradatro(g, "MAP", game.BradatroFont5, 630, 440, Color.White, False)
        End If
        tx = 490 + game.EditObj.MiniMap.Width
        ' AI settings are shown only when AI is used, AI advice is allowed and at least one regime
        ' exists. Regime 0's values stand for all regimes, because the opt4 and opt6 handlers
        ' write the same value to every regime.
        If game.Data.UseAI = 1 And game.Data.NoAIAdvice = False And game.Data.RegimeCounter > -1 Then
            DrawMod.DrawTextColouredBradatro(g, "AI SETTINGS", game.BradatroFont1, 90, 120, Color.White, False)
            DrawMod.DrawBlock(g, 90, 150, 250, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
            DrawMod.DrawBlockGradient2(g, 140, 158, 199, 79, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, 140, 158, 200, 80, -1, -1)
            ' Labels cover exactly the move-help levels that opt6 cycles through: 0, 20, 30, 40
            ' and 50. Any other value draws no label.
            If game.Data.RegimeObj(0).AIHelpMove = 0 Then
                DrawMod.DrawTextColouredBradatro(g, "NO HELP", game.BradatroFont5, 150, 170, Color.White, False)
            ElseIf game.Data.RegimeObj(0).AIHelpMove = 20 Then
                DrawMod.DrawTextColouredBradatro(g, "SOME HELP", game.BradatroFont5, 150, 170, Color.White, False)
            ElseIf game.Data.RegimeObj(0).AIHelpMove = 30 Then
                DrawMod.DrawTextColouredBradatro(g, "MORE HELP", game.BradatroFont5, 150, 170, Color.White, False)
            ElseIf game.Data.RegimeObj(0).AIHelpMove = 40 Then
                DrawMod.DrawTextColouredBradatro(g, "SERIOUS HELP", game.BradatroFont5, 150, 170, Color.White, False)
            ElseIf game.Data.RegimeObj(0).AIHelpMove = 50 Then
                DrawMod.DrawTextColouredBradatro(g, "EXTREME HELP", game.BradatroFont5, 150, 170, Color.White, False)
            End If
            ' Arrow buttons for AI help (opt6) and AI speed (opt4) are added only inside this
            ' block.
            opt6 = AddSubPart(New BradatroButtonPartClass(game.MARCARROW, 0, "", OwnBitmap, 90, 162, 0, 35), 90, 162, 35, 35, 1)
            opt4 = AddSubPart(New BradatroButtonPartClass(game.MARCARROW, 0, "", OwnBitmap, 90, 202, 0, 35), 90, 202, 35, 35, 1)
            ' Speed tiers follow the opt4 cycle: 0 is normal, up to 100 is slow, up to 250 is very
            ' slow. A value above 250 draws no label.
            If game.Data.RegimeObj(0).ProdBonus = 0 Then
                DrawMod.DrawTextColouredBradatro(g, "NORMAL AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            ElseIf game.Data.RegimeObj(0).ProdBonus <= 100 Then
                DrawMod.DrawTextColouredBradatro(g, "SLOW AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            ElseIf game.Data.RegimeObj(0).ProdBonus <= 250 Then
                DrawMod.DrawTextColouredBradatro(g, "VERY SLOW AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            End If
        End If
        ' Three framed columns sit at x 420, 620 and 820. Option radios sit left of the first
        ' column. Variant slots 0 to 5 use the second column and slots 6 to 11 the third.
        DrawMod.DrawTextColouredBradatro(g, "SETTINGS", game.BradatroFont1, 370, 120, Color.White, False)
        DrawMod.DrawBlock(g, 370, 150, 600, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
        DrawMod.DrawBlockGradient2(g, 420, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, 420, 158, 145, 240, -1, -1)
        DrawMod.DrawBlockGradient2(g, 620, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, 620, 158, 145, 240, -1, -1)
        DrawMod.DrawBlockGradient2(g, 820, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, 820, 158, 145, 240, -1, -1)
        cancelID = AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, 20, 710, 0, 35), 20, 710, 35, 35, 1)
        ' START is a text button 120 wide at the bottom right. Its click runs the start-game
        ' checks in HandleMouseClick.
        BStartGameID = AddSubPart(New TextButtonPartClass("START", 120, "", OwnBitmap, 800, 710, False, False, 50, 13, game.BradatroFont1, True, True), 800, 710, 120, 50, 1)
        ' The description area is 440 wide beside the minimap, or 740 wide in a campaign room
        ' where no minimap is drawn.
        If game.Data.CampaignRoom = -1 Then
            TempText = AddSubPart(New TextAreaClass2(game, 440, 12, game.BradatroFont8, game.Data.Description, 17, OwnBitmap, 140, 440, False, False, 0, False), 140, 440, 440, 251, 0)
        Else
            TempText = AddSubPart(New TextAreaClass2(game, 740, 12, game.BradatroFont8, game.Data.Description, 17, OwnBitmap, 140, 440, False, False, 0, False), 140, 440, 740, 251, 0)
        End If
        DrawMod.DrawTextColouredBradatro(g, "OPPONENTS", game.BradatroFont1, 90, 245, Color.White, False)
        DrawMod.DrawBlock(g, 90, 275, 250, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
        ' Runs on every rebuild. The list control itself persists; only its rows are refreshed.
        doregimelist()
        ' Each radio is seeded from the current game.Data flag, so after a toggle and rebuild it
        ' shows the new value.
        opt1 = AddSubPart(New BradatroRadioPartClass(0, game.Data.FOWOn, "", OwnBitmap, 380, 168), 380, 168, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(g, "FOG OF WAR", game.BradatroFont5, 430, 176, Color.White, False)
        opt3 = AddSubPart(New BradatroRadioPartClass(0, game.Data.PasswordsOn, "", OwnBitmap, 380, 208), 380, 208, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(g, "PASSWORDS", game.BradatroFont5, 430, 216, Color.White, False)
        opt5 = AddSubPart(New BradatroRadioPartClass(0, game.Data.PBEM, "", OwnBitmap, 380, 248), 380, 248, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(g, "PLAY BY EMAIL", game.BradatroFont5, 430, 256, Color.White, False)
        ' Shroud and shroud peek are offered only when rule variable 353 is 0.
        If game.Data.RuleVar(353) = 0 Then
            opt2 = AddSubPart(New BradatroRadioPartClass(0, game.Data.ShrowdOn, "", OwnBitmap, 380, 328), 380, 328, 35, 35, 1)
            DrawMod.DrawTextColouredBradatro(g, "SHROUD", game.BradatroFont5, 430, 336, Color.White, False)
            opt7 = AddSubPart(New BradatroRadioPartClass(0, game.Data.ShrowdPeek, "", OwnBitmap, 380, 368), 380, 368, 35, 35, 1)
            DrawMod.DrawTextColouredBradatro(g, "SHROUD PEEK", game.BradatroFont5, 430, 376, Color.White, False)
        End If
        ' Hide AI moves sits at y 288, between play by email (248) and shroud (328).
        opt9 = AddSubPart(New BradatroRadioPartClass(0, game.Data.DontShowAIMove, "", OwnBitmap, 380, 288), 380, 288, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(g, "HIDE AI MOVES", game.BradatroFont5, 430, 296, Color.White, False)

        tx = -1
        ' Slots with Variants(i) = -1 get no radio. A radio is checked when GameSlot of the linked
        ' index is above 0. Rows are 40 px apart: slot 2 goes to x 580, y 244; slot 8 goes to x
        ' 780, y 164 + 2*40 = 244. Labels in the third column sit 4 px higher than in the second.
        For i = 0 To 11
            If game.Data.Variants(i) > -1 Then
                If i <= 5 Then
                    If game.Data.GameSlot(game.Data.Variants(i)) <= 0 Then
                        vari(i) = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 580, 164 + i * 40), 580, 164 + i * 40, 35, 35, 1)
                    Else
                        vari(i) = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 580, 164 + i * 40), 580, 164 + i * 40, 35, 35, 1)
                    End If
                    DrawMod.DrawTextColouredBradatro(g, UCase(game.Data.GameSlotName(game.Data.Variants(i))), game.BradatroFont5, 630, 176 + i * 40, Color.White, False)
                Else
                    If game.Data.GameSlot(game.Data.Variants(i)) <= 0 Then
                        vari(i) = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 780, 164 + (i - 6) * 40), 780, 164 + (i - 6) * 40, 35, 35, 1)
                    Else
                        vari(i) = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 780, 164 + (i - 6) * 40), 780, 164 + (i - 6) * 40, 35, 35, 1)
                    End If
                    DrawMod.DrawTextColouredBradatro(g, UCase(game.Data.GameSlotName(game.Data.Variants(i))), game.BradatroFont5, 830, 172 + (i - 6) * 40, Color.White, False)
                End If
            End If
        Next i
        ' The Graphics object was created from OwnBitmap above, and is released once drawing ends.
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the opponent rows from non-sleeping regimes when play choice is allowed. If the list
    ''' control exists it is refreshed, otherwise it is created. When play choice is disabled, any
    ''' existing list is removed.
    ''' </summary>
    Public Sub doregimelist()
        If game.Data.NoPlayChoice = False Then
            Dim namestring, playerState As String
            Dim counter2, counter As Int32
            Dim RecID As Int32 = -1
            counter2 = -1
            RegimeListObj = New ListClass
            If game.Data.RegimeCounter > -1 Then
                For counter = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(counter).Sleep = False Then
                        ' counter2 counts only visible rows, so RecID maps a regime index to its
                        ' row. For example, with regime 0 sleeping and detailnr 2, regime 2 is row
                        ' 1 and RecID becomes 1. RecID stays -1 when nothing is selected.
                        counter2 += 1
                        namestring = UCase(game.Data.RegimeObj(counter).Name)
                        If counter = detailnr Then RecID = counter2
                        If game.Data.RegimeObj(counter).Sleep = True Then
                            If game.Data.RegimeObj(counter).AI Then
                                playerState = "FIXED AI"
                            Else
                                playerState = "FIXED HUMAN"
                            End If
                        Else
                            ' With UseAI = 1 an AI regime is labelled plain "AI". Otherwise
                            ' ProdBonus sets the label, matching the click cycle: 0 or less is AI,
                            ' up to 100 is AI+, above that is AI++.
                            If game.Data.RegimeObj(counter).AI = True Then
                                If game.Data.UseAI = 1 Then
                                    playerState = "AI"
                                Else
                                    If game.Data.RegimeObj(counter).ProdBonus <= 0 Then
                                        playerState = "AI"
                                    ElseIf game.Data.RegimeObj(counter).ProdBonus <= 100 Then
                                        playerState = "AI+"
                                    Else
                                        playerState = "AI++"
                                    End If
                                End If
                            Else
                                playerState = "HUMAN"
                            End If
                        End If
                        ' The regime index is stored as the row's data, which HandleMouseClick
                        ' gets back from the list's Click.
                        RegimeListObj.add(namestring, counter, playerState, "", "", "", -1)
                    End If
                Next counter
            End If
            ' Refresh re-selects row RecID and flags the part for redraw, instead of adding a
            ' duplicate control.
            If RegimeListId > 0 Then
                SubPartList(SubpartNr(RegimeListId)).Refresh(RegimeListObj, RecID, "")
                SubPartFlag(SubpartNr(RegimeListId)) = True
            Else
                RegimeListId = AddSubPart(New ListSubPartClass(RegimeListObj, 6, 250, -1, game, False, "", False, False, 0, True, 80, False, OwnBitmap, 90, 285, True), 90, 285, 250, 112, 0)
            End If
        Else
            If RegimeListId > 0 Then
                RemoveSubPart(RegimeListId)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills the shared tip fields from what lies under x,y. Tooltip rectangles are checked first
    ''' and the first hit wins. Then every subpart under the point is checked, using the same strict
    ''' bounds as click handling.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Int32, ByVal y As Int32)
        Dim j, i As Int32
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    ' Only rectangles registered with positive MouseData show a tip button. The
                    ' designer rectangle uses -1.
                    If MouseData(i) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next i
        ' This loop does not stop at the first hit. If subparts overlap, the last matching one in
        ' slot order sets the final tip.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    ' Every variant radio shares one generic tip, because the variant's meaning is
                    ' not held here.
                    For j = 0 To 11
                        If SubPartID(i) = vari(j) Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "VARIANT"
                            game.EditObj.TipText = "Please check the scenario description for info on this variant."
                        End If
                    Next j
                    Select Case SubPartID(i)
                        Case cancelID
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "BACK"
                            game.EditObj.TipText = "Return to main menu. [ESC] "
                        Case RegimeListId
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "OPPONENTS"
                            game.EditObj.TipText = "Click on a player to toggle it between AI or Human controlled."
                        Case opt1
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "FOG OF WAR"
                            game.EditObj.TipText = "Your units only see nearby enemies and do not have perfect intell on them."
                        Case opt3
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "PASSWORDS"
                            game.EditObj.TipText = "You have to give a password before you can open your turn." & vbCrLf & "Make sure you do not forget it."
                        Case opt5
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "PBEM"
                            game.EditObj.TipText = "You can only save the game after ending your turn. " & vbCrLf & _
                                "And reloading a savefile is reported as cheating."
                        Case opt4
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "AI SPEED"
                            game.EditObj.TipText = "The slower the AI processes the turn the more it will ponder its move." & vbCrLf & _
                            "Which should result in better moves."
                        Case opt9
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "DONT SHOW AI MOVE"
                            game.EditObj.TipText = "Instead of seeing the AI moves when they come in you see a simple wait screen." & vbCrLf & _
                            "This increases speed somewhat on single core processors."
                        ' Lists regime 0's current move, combat and strategic bonuses. The guard
                        ' skips the list when there are no regimes.
                        Case opt6
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "AI HELP"
                            game.EditObj.TipText = "The AI gets an advantage on you." & vbCrLf & "Current bonuses:" & vbCrLf
                            If game.Data.RegimeCounter > -1 Then
                                game.EditObj.TipText &= "Movement bonus: " & Trim(Str(game.Data.RegimeObj(0).AIHelpMove)) & "%" & vbCrLf
                                game.EditObj.TipText &= "Combat bonus: " & Trim(Str(game.Data.RegimeObj(0).AIHelpCombat)) & "%" & vbCrLf
                                game.EditObj.TipText &= "Strategic bonus: " & Trim(Str(game.Data.RegimeObj(0).AIHelpStrategic)) & "%" & vbCrLf
                            End If
                        Case BStartGameID
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "START GAME"
                            game.EditObj.TipText = "Click to start a new game with the settings as specified in this scenario setup screen."
                        ' The description tip sets no TipButton, unlike the other controls.
                        Case TempText
                            game.EditObj.TipTitle = "SCENARIO DESCRIPTION"
                            game.EditObj.TipText = "Use [LEFT] and [RIGHT] to switch tabsheets." & vbCrLf & _
                            "Use [UP] and [DOWN] to scroll text."
                    End Select
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Handles left clicks only. The first subpart whose bounds strictly contain the point is
    ''' dispatched by ID, and the method returns after it whether or not any case matched. A miss
    ''' returns with the flag false.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Int32, ByVal y As Int32, ByVal b As Int32) As WindowReturnClass
        Dim tempb As Boolean
        Dim i, j, k, t, ret, r, tx, tlistnr As Int32
        Dim ret2 As New WindowReturnClass
        Dim playermsg As String
        If SubPartCounter > -1 And b = 1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case SubPartID(i)
                            Case TempText
                                ' The click is forwarded with coordinates local to the text area,
                                ' so it can switch tabs.
                                tlistnr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ret2.SetFlag(True)
                                Return ret2
                            Case RegimeListId
                                ' Click returns the row's data, which is the regime index, or -1
                                ' when no row was hit. A -1 changes nothing and only flags a
                                ' redraw.
                                tlistnr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                If tlistnr > -1 Then
                                    ' When the scenario forbids AI advice, a message is shown and
                                    ' control cannot be changed.
                                    If game.Data.NoAIAdvice = False Then
                                        detailnr = tlistnr
                                        If game.Data.RegimeObj(detailnr).Sleep = False Then
                                            ' With UseAI = 1 a click simply toggles AI and human.
                                            ' Otherwise it cycles human → AI with bonus 0 → bonus
                                            ' 100 → bonus 250 → human. For example, an AI at 100
                                            ' becomes 250, and the next click makes it human with
                                            ' bonus 0.
                                            If game.Data.UseAI = 1 Then
                                                If game.Data.RegimeObj(detailnr).AI = False Then
                                                    game.Data.RegimeObj(detailnr).AI = True
                                                ElseIf game.Data.RegimeObj(detailnr).AI = True Then
                                                    game.Data.RegimeObj(detailnr).AI = False
                                                End If
                                            Else
                                                If game.Data.RegimeObj(detailnr).AI = False Then
                                                    game.Data.RegimeObj(detailnr).AI = True
                                                    game.Data.RegimeObj(detailnr).ProdBonus = 0
                                                ElseIf game.Data.RegimeObj(detailnr).AI = True And game.Data.RegimeObj(detailnr).ProdBonus <= 0 Then
                                                    game.Data.RegimeObj(detailnr).AI = True
                                                    game.Data.RegimeObj(detailnr).ProdBonus = 100
                                                ElseIf game.Data.RegimeObj(detailnr).AI = True And game.Data.RegimeObj(detailnr).ProdBonus <= 100 Then
                                                    game.Data.RegimeObj(detailnr).AI = True
                                                    game.Data.RegimeObj(detailnr).ProdBonus = 250
                                                Else
                                                    game.Data.RegimeObj(detailnr).AI = False
                                                    game.Data.RegimeObj(detailnr).ProdBonus = 0
                                                End If
                                            End If
                                            detailnr = tlistnr
                                            ' doregimelist relabels the rows and keeps the clicked
                                            ' regime selected. DoStuff then redraws the rest of
                                            ' the screen.
                                            doregimelist()
                                        End If
                                    Else
                                        MsgBox("Scenario is not suitable for playing the AI.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                    End If
                                    DoStuff()
                                End If
                                ret2.SetFlag(True)
                                Return ret2
                            Case cancelID
                                ' Leaving clears tutorial state and asks the caller for command
                                ' 3,12.
                                game.EditObj.TutMode = False
                                game.EditObj.TutStep = 0
                                game.EditObj.TutOrder = -1
                                game.EditObj.ShowInitialMenu = True
                                ret2.AddCommand(3, 12)
                                ret2.SetFlag(True)
                                Return ret2
                            Case opt1
                                ' Fog of war cannot be switched off while the shroud is on: the
                                ' toggle is undone at once.
                                game.Data.FOWOn = Not game.Data.FOWOn
                                If game.Data.ShrowdOn Then game.Data.FOWOn = True
                                DoStuff()
                                ret2.SetFlag(True)
                            Case opt2
                                ' A game created with a shroud keeps it. Turning the shroud on
                                ' forces fog of war, and turning it off clears shroud peek. This
                                ' case returns command 3,12 instead of calling DoStuff.
                                If game.Data.CreatedWithShrowd = False Then
                                    game.Data.ShrowdOn = Not game.Data.ShrowdOn
                                    If game.Data.ShrowdOn Then game.Data.FOWOn = True
                                    If game.Data.ShrowdOn = False Then
                                        game.Data.ShrowdPeek = False
                                    End If
                                    ret2.AddCommand(3, 12)
                                    ret2.SetFlag(True)
                                Else
                                    MsgBox("Not possible. This is a random game created with a shroud.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                End If
                            Case opt3
                                game.Data.PasswordsOn = Not game.Data.PasswordsOn
                                DoStuff()
                                ret2.SetFlag(True)
                            Case opt5
                                ' Toggling play by email in either direction also clears terror
                                ' mode, which the opt8 case only allows under play by email.
                                game.Data.PBEM = Not game.Data.PBEM
                                game.Data.TerrorMode = False
                                DoStuff()
                                ret2.SetFlag(True)
                            Case opt4
                                ' AI speed cycles from regime 0's value and is written to every
                                ' regime: 0 → 100 → 250 → 0. Any other value resets to 0.
                                tx = game.Data.RegimeObj(0).ProdBonus
                                For r = 0 To game.Data.RegimeCounter
                                    If tx = 0 Then
                                        game.Data.RegimeObj(r).ProdBonus = 100
                                    ElseIf tx = 100 Then
                                        game.Data.RegimeObj(r).ProdBonus = 250
                                    Else
                                        game.Data.RegimeObj(r).ProdBonus = 0
                                    End If
                                Next r
                                DoStuff()
                                ret2.SetFlag(True)
                            Case opt6
                                ' AI help cycles from regime 0's move bonus and applies
                                ' move/combat/strategic to all regimes: 0 → 20/25/50 → 30/50/100 →
                                ' 40/75/150 → 50/100/200 → 0/0/0. A move value outside this set
                                ' leaves every regime unchanged.
                                tx = game.Data.RegimeObj(0).AIHelpMove
                                For r = 0 To game.Data.RegimeCounter
                                    If tx = 0 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 20
                                        game.Data.RegimeObj(r).AIHelpCombat = 25
                                        game.Data.RegimeObj(r).AIHelpStrategic = 50
                                    ElseIf tx = 20 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 30
                                        game.Data.RegimeObj(r).AIHelpCombat = 50
                                        game.Data.RegimeObj(r).AIHelpStrategic = 100
                                    ElseIf tx = 30 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 40
                                        game.Data.RegimeObj(r).AIHelpCombat = 75
                                        game.Data.RegimeObj(r).AIHelpStrategic = 150
                                    ElseIf tx = 40 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 50
                                        game.Data.RegimeObj(r).AIHelpCombat = 100
                                        game.Data.RegimeObj(r).AIHelpStrategic = 200
                                    ElseIf tx = 50 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 0
                                        game.Data.RegimeObj(r).AIHelpCombat = 0
                                        game.Data.RegimeObj(r).AIHelpStrategic = 0
                                    End If
                                Next r
                                DoStuff()
                                ret2.SetFlag(True)
                            Case opt9
                                game.Data.DontShowAIMove = Not game.Data.DontShowAIMove
                                DoStuff()
                                ret2.SetFlag(True)
                            Case opt7
                                ' Shroud peek only toggles while the shroud is on. Otherwise a
                                ' message explains why.
                                If game.Data.ShrowdOn Then
                                    game.Data.ShrowdPeek = Not game.Data.ShrowdPeek
                                    DoStuff()
                                    ret2.SetFlag(True)
                                Else
                                    MsgBox("This option can only be activated if map is shrouded.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                End If
                            Case opt8
                                ' Terror mode toggles only under play by email, with a warning
                                ' whenever it is switched on.
                                If game.Data.PBEM Then
                                    game.Data.TerrorMode = Not game.Data.TerrorMode
                                    If game.Data.TerrorMode Then
                                        MsgBox("Be warned that you can only play your turn once with Terror Mode on. " & _
                                        "After it had been opened once it cannot be reopened again. " & _
                                        "This is a very safe mode, but if anything goes wrong it will ruin your pbem game " & _
                                        "because it will not allow you to continue play. Be warned if you play with this ultimate protection mode on.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                    End If
                                    DoStuff()
                                    ret2.SetFlag(True)
                                Else
                                    MsgBox("This terror mode anti cheat option can only be activated if normal Anti Cheat is already on.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                End If
                            Case BStartGameID
                                ' Regime 0's help tier is first applied to every regime. Then
                                ' every human regime's bonuses are zeroed, so only AI regimes
                                ' start with help. A move value of 0 or an unknown value is left
                                ' as is before that zeroing.
                                tx = 0
                                ret = game.Data.RegimeObj(0).AIHelpMove
                                For r = 0 To game.Data.RegimeCounter
                                    If ret = 20 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 20
                                        game.Data.RegimeObj(r).AIHelpCombat = 25
                                        game.Data.RegimeObj(r).AIHelpStrategic = 50
                                    ElseIf ret = 30 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 30
                                        game.Data.RegimeObj(r).AIHelpCombat = 50
                                        game.Data.RegimeObj(r).AIHelpStrategic = 100
                                    ElseIf ret = 40 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 40
                                        game.Data.RegimeObj(r).AIHelpCombat = 75
                                        game.Data.RegimeObj(r).AIHelpStrategic = 150
                                    ElseIf ret = 50 Then
                                        game.Data.RegimeObj(r).AIHelpMove = 50
                                        game.Data.RegimeObj(r).AIHelpCombat = 100
                                        game.Data.RegimeObj(r).AIHelpStrategic = 200
                                    End If
                                    If game.Data.RegimeObj(r).AI = False Then
                                        game.Data.RegimeObj(r).AIHelpMove = 0
                                        game.Data.RegimeObj(r).AIHelpCombat = 0
                                        game.Data.RegimeObj(r).AIHelpStrategic = 0
                                    End If
                                Next r
                                ' tx counts regimes that are AI or sleeping. If it equals the
                                ' regime count there is no active human. Outside a campaign room
                                ' this warns and lets the player cancel or go on.
                                For r = 0 To game.Data.RegimeCounter
                                    If game.Data.RegimeObj(r).AI = True Or game.Data.RegimeObj(r).Sleep = True Then tx += 1
                                Next r
                                If tx = game.Data.RegimeCounter + 1 And game.Data.CampaignRoom = -1 Then
                                    MsgBox("There must be at least 1 human player", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                    If MsgBoxResult.No = MsgBox("Do you want to proceed anyway?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") Then
                                        Exit Select
                                    End If
                                End If
                                ' Start is refused while rule variable 839 is 0.
                                If game.Data.RuleVar(839) = 0 Then
                                    MsgBox("In order to play a scenario in the VR Editor rulevar(839) 'new GUI' must be set to 1.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                    Exit Select
                                End If
                                ' Recounts AI regimes only. Any AI in a scenario that forbids AI
                                ' advice blocks the start.
                                tx = 0
                                For r = 0 To game.Data.RegimeCounter
                                    If game.Data.RegimeObj(r).AI = True Then tx += 1
                                Next r
                                If game.Data.NoAIAdvice = True And tx > 0 Then
                                    MsgBox("The scenario creator has allowed no AIs in this scenario. You are not allowed to play for your own good.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                    Exit Select
                                End If
                                ' Resets the round. For every hex of the selected map and every
                                ' regime, the per-regime memory and current visibility are
                                ' cleared. The loops run to MapWidth and MapHeight inclusive.
                                game.Data.Round = 0
                                For r = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                                    For k = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                                        For t = 0 To game.Data.RegimeCounter
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(r, k).LastLT(t) = -1
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(r, k).LastSpr(t) = -1
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(r, k).LastReg(t) = -1
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(r, k).SeeNow(t) = 0
                                        Next t
                                    Next k
                                Next r
                                ' Supply of each non-HQ unit is capped at the value
                                ' UnitSupplyStore returns for it.
                                For r = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(r).IsHQ = False Then
                                        If game.Data.UnitObj(r).Supply > game.HandyFunctionsObj.UnitSupplyStore(r, -1) Then
                                            game.Data.UnitObj(r).Supply = game.HandyFunctionsObj.UnitSupplyStore(r, -1)
                                        End If
                                    End If
                                Next r
                                ' With randoallied = 1 the relation matrix is rebuilt: 1 on the
                                ' diagonal and between any two AI regimes, 0 otherwise. For
                                ' example, with regimes 0 human and 1, 2 AI, only pairs 1-2 and
                                ' 2-1 plus the diagonal get 1.
                                If game.EditObj.randoallied = 1 Then
                                    For k = 0 To game.Data.RegimeCounter
                                        For j = 0 To game.Data.RegimeCounter
                                            If k = j Then
                                                game.Data.RegimeObj(k).RegimeRel(j) = 1
                                            Else
                                                If game.Data.RegimeObj(k).AI = True And game.Data.RegimeObj(j).AI = True Then
                                                    game.Data.RegimeObj(k).RegimeRel(j) = 1
                                                Else
                                                    game.Data.RegimeObj(k).RegimeRel(j) = 0
                                                End If
                                            End If
                                        Next j
                                    Next k
                                End If
                                ' Recon and zone of control are set up, and history cleared, for
                                ' every turn index from 0 to Turn.
                                If game.Data.Turn > -1 Then
                                    For t = 0 To game.Data.Turn
                                        game.ProcessingObj.SetInitialReconAndZOC(t)
                                        game.HandyFunctionsObj.ClearHistory(t)
                                    Next t
                                End If
                                ' Randomize reseeds Rnd, which returns a value in [0, 1). Scaling
                                ' it by 100000000 gives a new game ID for this start.
                                Randomize()
                                game.Data.GameID = Rnd() * 100000000
                                game.HandyFunctionsObj.RedimStats()
                                game.HandyFunctionsObj.DoResMod()
                                ' Stats and resource data are prepared before command 3,13 is
                                ' returned. The sound is then stopped.
                                ret2.AddCommand(3, 13)

                                SoundMod.StopWave()

                            Case BEditorID
                        End Select

                        ' Runs after the Select for whatever subpart was hit. A variant radio
                        ' flips its GameSlot between 1 and 0, and any value of 0 or below counts
                        ' as off. If the slot has an event, it runs with a wait cursor before the
                        ' screen is rebuilt.
                        For r = 0 To 11
                            If SubPartID(i) = vari(r) Then
                                If game.Data.GameSlot(game.Data.Variants(r)) <= 0 Then
                                    game.Data.GameSlot(game.Data.Variants(r)) = 1
                                Else
                                    game.Data.GameSlot(game.Data.Variants(r)) = 0
                                End If
                                If game.Data.VariantEvent(r) > -1 Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.VariantEvent(r), -1, -1, -1, -1, -1, -1, -1, -1)
                                    game.FormRef.Cursor = Cursors.Default
                                End If
                                DoStuff()
                                ret2.SetFlag(True)
                            End If
                        Next r

                        ' Returns after the first subpart that contains the point, so a point
                        ' inside overlapping subparts is handled only by the lowest slot.
                        Return ret2

                    End If
                End If
            Next i
            ' No subpart contained the point, so no redraw is requested.
            ret2.SetFlag(False)
            Return ret2
        End If
        ret2.SetFlag(False)
        Return ret2
    End Function

End Class
