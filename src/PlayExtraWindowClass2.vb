''' <summary>
''' Draws the bottom-bar panel for the selected unit and turns clicks on it into selection changes,
''' standing-order edits and action-card play. Every redraw goes through dostuff. It snapshots the
''' map selection and removes the list and button sub-parts added last time. It then picks a view
''' from game.EditObj.SetViewMode, the order type and whether the unit is an HQ. Finally it paints
''' the shared unit header, standing orders and hex stack before one of the troop, detail, combat or
''' officer tabs. Each painted region is registered with AddMouse under an integer code that
''' HandleMouseClick and HandleToolTip decode by range, so a code chosen in a drawing method must
''' keep matching its branch in the click handler. Popups opened from here get PopUpRefresh as their
''' delegate so the panel is rebuilt when they close.
''' </summary>
Public Class PlayExtraWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' View being shown: 0 troops, 1 details, 2 combat, 3 officer, as dispatched at the end of
    ''' dostuff. It is reloaded from game.EditObj.SetViewMode at the start of every redraw, so that
    ''' shared field, not this one, carries the chosen view from one redraw to the next.
    ''' </summary>
    Dim CurrentView As Integer
    ''' <summary>
    ''' Panel width follows the screen. Every drawing offset adds (w - 1024) / 2 so the 1024-wide
    ''' layout stays centred; for example w = 1280 shifts everything 128 pixels to the right.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer
    ''' <summary>
    ''' Selected card, held as a mouse code: 500 plus a hand-card index or 700 plus a deck-card
    ''' index, and -1 for none. OfficerTab falls back to the first card it draws while this is -1,
    ''' and it is reset whenever the selected unit changes.
    ''' </summary>
    Dim cardsel As Integer, cardsel2 As Integer
    ''' <summary>
    ''' Unit shown at the previous redraw; comparing it with game.EditObj.UnitSelected is how a
    ''' change of unit is detected so that cardsel can be cleared.
    ''' </summary>
    Dim lastunit As Integer
    ''' <summary>
    ''' Sub-part ids returned by AddSubPart for the enabled play button, the greyed button under a
    ''' deck card and the greyed button under an unplayable hand card; 0 means the part is not
    ''' present. dostuff removes each one before redrawing, and HandleMouseClick compares clicked
    ''' sub-part ids against them.
    ''' </summary>
    Dim playcardid As Integer, playcard2id As Integer, fakeid As Integer
    ''' <summary>
    ''' Replacement-log tables built by DetailTab and displayed through the list sub-parts whose ids
    ''' are held in rlistid and rlist2id.
    ''' </summary>
    Dim rlistobj As ListClass, rlist2obj As ListClass
    ''' <summary>
    ''' Ids of the two replacement list sub-parts; clicks inside them are forwarded to the list in
    ''' list-local coordinates by HandleMouseClick.
    ''' </summary>
    Dim rlistid As Integer, rlist2id As Integer
    ''' <summary>
    ''' Map selection, selected map and scroll corner captured at the start of every dostuff. After
    ''' an action card is played directly, HandleMouseClick writes these values back so the map view
    ''' returns to where it was before the card took effect.
    ''' </summary>
    Dim tSelectX As Integer
    Dim tSelectY As Integer
    Dim tSelectMap As Integer
    Dim tCornerX As Integer
    Dim tCornerY As Integer
    ''' <summary>
    ''' Creates the panel at full screen width and 222 pixels high on the bottom-bar background,
    ''' then draws it immediately through dostuff.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As System.Drawing.Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1)
        MyBase.New(tGame, tGame.ScreenWidth, 222, -1, tGame.MARCBOTBAR, False, 0, True, "", True, Nothing, -1, -1, False)
        w = tGame.ScreenWidth
        h = 222
        BlockBlit = True
        ' A pending SetViewMode is consumed and cleared here. Together with CurrentView = 0 and
        ' SetViewMode3 = False below, this means the first dostuff reads SetViewMode as 0 and
        ' opens on the troop view, or on the officer view when the unit is an HQ.
        If game.EditObj.SetViewMode > 0 Then
            CurrentView = game.EditObj.SetViewMode
            game.EditObj.SetViewMode = 0
        End If
        ' When a hex is selected but no unit is, the last entry of that hex's unit list (index
        ' UnitCounter) becomes the selected unit. An empty hex has UnitCounter -1, which leaves
        ' the selection at -1.
        If game.SelectX > -1 And game.SelectY > -1 And game.EditObj.UnitSelected = -1 Then
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > -1 Then
                game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter)
            End If
        End If
        cardsel = -1
        CurrentView = 0
        ' Clearing SetViewMode3 allows dostuff to switch an HQ to the officer view automatically
        ' on this first draw.
        game.EditObj.SetViewMode3 = False
        Call dostuff()
    End Sub
    ''' <summary>
    ''' Rebuilds the panel from current game state. The unit-change check mirrors the one inside
    ''' dostuff, so a newly selected unit never inherits the previous unit's card selection.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        If lastunit <> game.EditObj.UnitSelected Then cardsel = -1
        Call dostuff()
    End Sub
    ''' <summary>
    ''' Full redraw. Everything on the panel, including mouse regions and sub-parts, is discarded
    ''' and rebuilt, which is why every click handler that changes state calls this before
    ''' returning.
    ''' </summary>
    Public Sub dostuff()
        Dim showdetailed As Boolean
        Dim realbitmap As System.Drawing.Graphics
        ' Snapshot of selection, map and corner, used later by HandleMouseClick to restore the
        ' view after a card is played directly.
        tSelectX = game.SelectX
        tSelectY = game.SelectY
        tSelectMap = game.EditObj.MapSelected
        tCornerX = game.CornerX
        tCornerY = game.CornerY
        ' Each stored sub-part id is removed and zeroed before drawing. The tab methods add fresh
        ' sub-parts only in the cases where they apply, so without this step a button or list from
        ' the previous unit would remain on the panel and keep receiving clicks.
        If playcardid > 0 Then
            RemoveSubPart(playcardid)
            playcardid = 0
        End If
        If playcard2id > 0 Then
            RemoveSubPart(playcard2id)
            playcard2id = 0
        End If
        If rlistid > 0 Then
            RemoveSubPart(rlistid)
            rlistid = 0
        End If
        If rlist2id > 0 Then
            RemoveSubPart(rlist2id)
            rlist2id = 0
        End If
        If fakeid > 0 Then
            RemoveSubPart(fakeid)
            fakeid = 0
        End If
        ' The view comes from the shared SetViewMode each time, then is corrected below for order
        ' type and HQ status.
        CurrentView = game.EditObj.SetViewMode
        ' Order matters: cardsel is compared against the previous lastunit before lastunit is
        ' updated to the current unit.
        If lastunit <> game.EditObj.UnitSelected Then cardsel = -1
        lastunit = game.EditObj.UnitSelected
        ' Clears the bitmap and all mouse regions; every AddMouse call after this point defines
        ' the clickable layout for this redraw only.
        Call NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        ClearMouse()
        ' A Graphics over OwnBitmap is created for this redraw and disposed at the end of this
        ' method; all tab methods draw through it.
        realbitmap = Graphics.FromImage(OwnBitmap)
        ' The combat view (2) is kept only while the current order type is 2, 11, 12, 13, 14 or
        ' 15. With any other order type both the view and SetViewMode fall back to 0.
        If game.EditObj.OrderType = 14 Then showdetailed = True
        If game.EditObj.OrderType = 15 Then showdetailed = True
        If game.EditObj.OrderType = 2 Then showdetailed = True
        If game.EditObj.OrderType = 12 Then showdetailed = True
        If game.EditObj.OrderType = 11 Then showdetailed = True
        If game.EditObj.OrderType = 13 Then showdetailed = True
        If CurrentView = 2 And showdetailed = False Then
            CurrentView = 0
            game.EditObj.SetViewMode = 0
        End If
        If game.EditObj.UnitSelected > -1 Then
            ' The officer view (3) requires an HQ; for a non-HQ it falls back to 0 and
            ' SetViewMode3 is cleared, so the next HQ selected can auto-switch again.
            If CurrentView = 3 And game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False Then
                CurrentView = 0
                game.EditObj.SetViewMode = 0
                game.EditObj.SetViewMode3 = False
            End If
            ' An HQ on the troop view switches to the officer view once. SetViewMode3 records that
            ' the switch happened, so while it stays True a player who chose view 0 for the HQ
            ' keeps that view.
            If CurrentView = 0 And game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                If game.EditObj.SetViewMode3 = False Then
                    CurrentView = 3
                    game.EditObj.SetViewMode = 3
                    game.EditObj.SetViewMode3 = True
                End If
            End If
        End If
        ' Unit header, standing orders and the other units in the hex are drawn for every view
        ' when a unit is selected; the tab content is painted afterwards in the right-hand area.
        If game.EditObj.UnitSelected > -1 Then
            Call DrawUnitInfo(realbitmap, game.EditObj.UnitSelected)
            Call StandingOrders(realbitmap)
            Call OtherUnits(realbitmap)
        End If
        If CurrentView = 0 Then
            If game.EditObj.UnitSelected > -1 Then
                Call TroopTab(realbitmap)
            End If
        End If
        ' The detail view is drawn only for own or allied units. For any other regime the troop
        ' view is drawn instead, while CurrentView stays 1.
        If CurrentView = 1 Then
            If game.EditObj.UnitSelected > -1 Then
                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Then
                    Call DetailTab(realbitmap)
                Else
                    Call TroopTab(realbitmap)
                End If
            End If
        End If
        ' The combat view is drawn even without a selected unit, since its counters come from the
        ' target hex and game.EditObj.TempUnitList rather than from the selection.
        If CurrentView = 2 Then Call CombatTab(realbitmap)
        If CurrentView = 3 Then
            If game.EditObj.UnitSelected > -1 Then Call OfficerTab(realbitmap)
        End If
        realbitmap.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the officer of an HQ's historical unit: staff ratios, the combat bonus that officer
    ''' and staff give subordinates, the portrait with biography or the commander's variable icons,
    ''' and the hand and deck action cards with a play button for the selected card.
    ''' </summary>
    Public Sub OfficerTab(ByVal g As System.Drawing.Graphics)
        Dim b As Integer
        Dim c As Integer
        Dim txt As String
        Dim z As Integer
        Dim tSize As System.Drawing.SizeF
        tSize = New System.Drawing.SizeF
        Dim ty As Integer, sy As Integer, staffqty As Integer, staffpoints As Integer, staffsize As Integer, maxstaff As Integer
        ' Left edge of the officer area, 440 pixels into the centred 1024 layout; with w = 1280
        ' this is 568.
        Dim ux As Integer = CInt(440 + (w - 1024) / 2)
        Dim unr As Integer = game.EditObj.UnitSelected
        Dim hunr As Integer = game.Data.UnitObj(unr).Historical
        Dim usedpoints As Integer, totalpoints As Integer
        Dim totalpotg As Integer, totalpotd As Integer, totalpotr As Integer
        Dim staffbonus As Integer, d As Integer, uy As Integer
        Dim legendstring As String
        Dim reconlevel As Integer
        Dim j As Integer, k As Integer
        Dim i As Integer
        Dim textarea As TextAreaClass2
        Dim isdeckcard As Boolean
        Dim bitmaphold As System.Drawing.Bitmap
        Dim cx1 As Integer, cy1 As Integer, ccx As Integer
        Dim k1, h1 As Integer
        ' Recon level decides what is shown. Level 3 means full knowledge (own unit, setup round
        ' 0, or fog of war off); otherwise the x part of GetReconMinusHide is used. Nothing is
        ' drawn below level 2.
        If unr > -1 Then
            If game.Data.UnitObj(unr).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
                reconlevel = 3
            Else
                Dim unitrecon As Coordinate
                unitrecon = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn)
                reconlevel = unitrecon.x
            End If
        Else
            reconlevel = 3
        End If
        If reconlevel > 1 Then
            If hunr > -1 Then
                ' With a negative CommanderSpriteID only the staff-to-troops ratio box is drawn;
                ' the full officer panel is drawn only when the sprite id is 0 or more.
                If game.Data.HistoricalUnitObj(hunr).CommanderSpriteID < 0 Then
                    staffpoints = game.HandyFunctionsObj.GetStaffPoints(unr)
                    staffqty = game.HandyFunctionsObj.GetStaffNeeded(unr)
                    Call DrawMod.DrawBlockGradient2(g, ux + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 5, 191, 80, 19, -1, -1)
                    ' The ratio is staff points over staff needed rounded to two decimals; for
                    ' example 30 staff points against 40 needed shows S:T = 0.75.
                    legendstring = Trim(Str(Math.Round(staffpoints / staffqty, 2)))
                    Call DrawMod.DrawTextColouredBradatro(g, "S:T = " & legendstring, game.BradatroFont5, ux + 10, 195, Color.White, False)
                    Call AddMouse(New Rectangle(ux + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." & vbCrLf & "If below 1 there is not enough staff" & vbCrLf & "to command all troops. see details tab.", -1)
                Else
                    staffpoints = game.HandyFunctionsObj.GetStaffPoints(unr)
                    staffqty = game.HandyFunctionsObj.GetStaffNeeded(unr)
                    ' A unit needing no staff is treated as needing 1, so the staff ratios below
                    ' never divide by zero.
                    If staffqty = 0 Then staffqty = 1
                    maxstaff = CInt(40 * (staffpoints / staffqty))
                    If maxstaff > 80 Then maxstaff = 80
                    staffsize = game.Data.HistoricalUnitObj(hunr).StaffSize
                    maxstaff = CInt(40 * (staffsize / staffqty))
                    If maxstaff > 80 Then maxstaff = 80
                    If game.Data.UnitObj(unr).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(hunr).StaffSize > 0 Then
                            ' Officer bonus totalpotg is the historical CombatMod, scaled down
                            ' when staff needed exceeds the officer's StaffSize. Example:
                            ' CombatMod 20, StaffSize 50, staffqty 100 gives 20 * 0.5 = 10. With
                            ' StaffSize 0 or no historical unit the bonus stays 0.
                            If staffqty > game.Data.HistoricalUnitObj(hunr).StaffSize Then 'staff is not enough to lead subordinates alone
                                totalpotg = CInt(game.Data.HistoricalUnitObj(hunr).CombatMod * Math.Min(1, (game.Data.HistoricalUnitObj(hunr).StaffSize / staffqty))) ' this is reaction on part of Officer to staff needs
                            Else 'Staff is enough
                                totalpotg = game.Data.HistoricalUnitObj(hunr).CombatMod
                            End If
                        End If
                    End If
                    ' Sums over every subformation: StaffPts times Qty as the possible maximum,
                    ' and the same amount weighted by Xp / 100, the type's StaffCombatMod and the
                    ' staff ratio capped at 1 as the points actually used.
                    If game.Data.UnitObj(unr).SFCount > -1 Then
                        c = 0
                        For d = c To game.Data.UnitObj(unr).SFCount
                            totalpoints += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(d)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(d)).Qty
                            usedpoints += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(d)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(d)).Qty * (game.Data.SFObj(game.Data.UnitObj(unr).SFList(d)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(d)).Type).StaffCombatMod * Math.Min(1, staffpoints / staffqty) ' this is effect on subordinates' combat
                        Next
                    End If
                    ' totalpotd is the used share expressed as a percentage, for example used 300
                    ' of a total 600 gives 50. Without any staff points it is 0.
                    If totalpoints > 0 Then
                        totalpotd = CInt(100 * (usedpoints / totalpoints))
                    Else
                        totalpotd = 0
                    End If
                    ' totalpotr applies the officer bonus multiplicatively to the staff bonus: 50
                    ' with totalpotg 10 gives 50 * 1.10 = 55. The base bonus, 100 times rule
                    ' variable 140 times the capped staff ratio, is then added to both totals.
                    totalpotr = CInt(totalpotd * ((100 + totalpotg) / 100))
                    totalpotd += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffpoints / staffqty))
                    'effect from officer xp
                    uy = CInt(game.HandyFunctionsObj.GetStaffCombatMod(unr))
                    totalpotr += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffpoints / staffqty))
                    ' Positive totals get an explicit plus sign; zero and negative values print as
                    ' Str produces them.
                    If totalpotr > 0 Then
                        Call DrawMod.DrawTextColouredBradatro(g, "+" & Trim(Str(totalpotr)) & "%", game.BradatroFont12, ux + 5, 103, Color.White, False)
                    Else
                        Call DrawMod.DrawTextColouredBradatro(g, Trim(Str(totalpotr)) & "%", game.BradatroFont12, ux + 5, 103, Color.White, False)
                    End If
                    ' staffbonus recovers the staff-only part by subtracting the base bonus again,
                    ' and uy recomputes the officer-modified staff bonus. Both feed only the
                    ' tooltip, which walks the player through the same calculation step by step.
                    staffbonus = totalpotd - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffpoints / staffqty))
                    uy = CInt((100 + totalpotg) / 100 * (totalpotd - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffpoints / staffqty))))
                    Call AddMouse(New Rectangle(ux + 5, 103, 80, 30), "", "Total combat bonus for units" & vbCrLf & "under direct command of this officer." & vbCrLf & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffpoints / staffqty)))) & "%." & vbCrLf & "Staff bonus (based on staff XP) is: " & Trim(Str(staffbonus)) & "%. " & vbCrLf & "Staff bonus is increased with " & Trim(Str(totalpotg)) & "% for officer skill." & vbCrLf & "Resulting in a modified staff bonus of " & Trim(Str(uy)) & "%." & vbCrLf & "Base bonus and modified staff bonus are added up. " & vbCrLf & "And results in " & Trim(Str(totalpotr)) & "% total bonus.", -1)
                    Call DrawMod.DrawBlockGradient2(g, ux + 5, 140, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 5, 141, 80, 19, -1, -1)
                    ' Three small boxes stacked on the left show political value, officer-to-staff
                    ' ratio and staff-to-troops ratio, each with its own tooltip region.
                    legendstring = game.Data.HistoricalUnitObj(hunr).PP.ToString
                    Call DrawMod.DrawTextColouredBradatro(g, "POL = " & legendstring, game.BradatroFont5, ux + 10, 145, Color.White, False)
                    Call AddMouse(New Rectangle(ux + 10, 141, 80, 20), "POLITICAL VALUE", "The political value is the cost in PP to replace this officer.", -1)
                    Call DrawMod.DrawBlockGradient2(g, ux + 5, 165, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 5, 166, 80, 19, -1, -1)
                    ' Officer-to-staff ratio is the officer's StaffSize over the staff points
                    ' present; for example StaffSize 60 with 40 staff points shows O:S = 1.5.
                    legendstring = Trim(Str(Math.Round(game.Data.HistoricalUnitObj(hunr).StaffSize / staffpoints, 2)))
                    Call DrawMod.DrawTextColouredBradatro(g, "O:S = " & legendstring, game.BradatroFont5, ux + 10, 170, Color.White, False)
                    Call AddMouse(New Rectangle(ux + 10, 166, 80, 20), "OFFICER : STAFF RATIO", "If above 1 the officer can command more staff without penalty." & vbCrLf & "If below 1 the officer has to much staff for his ability." & vbCrLf & "Maximum staff points officer can command = " & Trim(Str(game.Data.HistoricalUnitObj(hunr).StaffSize)) & "." & vbCrLf & "Current staff points under command = " & Trim(Str(staffpoints)), -1)
                    Call DrawMod.DrawBlockGradient2(g, ux + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 5, 191, 80, 19, -1, -1)
                    legendstring = Trim(Str(Math.Round(staffpoints / staffqty, 2)))
                    Call DrawMod.DrawTextColouredBradatro(g, "S:T = " & legendstring, game.BradatroFont5, ux + 10, 195, Color.White, False)
                    Call AddMouse(New Rectangle(ux + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." & vbCrLf & "If below 1 there is not enough staff" & vbCrLf & "to command all troops. see details tab.", -1)
                    Call DrawMod.DrawOfficer(g, hunr, ux, 5, 95, 105)
                    ' Mouse code 50 on the portrait and the info area opens the officer popup
                    ' (PopupValue 4) in HandleMouseClick.
                    Call AddMouse(New Rectangle(ux, 5, 95, 105), "OFFICER PORTRAIT", "Click to get full stats and biography", 50)
                    ' When rule variable 879 is below 1 the biography text fills the area beside
                    ' the portrait. Otherwise the info area is shortened and a strip of the
                    ' historical unit's variables is drawn under the commander's name.
                    If game.Data.RuleVar(879) < 1 Then
                        legendstring = vbCrLf & vbCrLf
                        legendstring += game.Data.HistoricalUnitObj(hunr).Descript
                        textarea = New TextAreaClass2(game, 340, 5, game.BradatroFont13, legendstring, 12, BackBitmap, ux + 110, -7, True, False, 0, False)
                        bitmaphold = textarea.Paint()
                        Call DrawMod.DrawSimple(g, bitmaphold, ux + 110, -7)
                        Call AddMouse(New Rectangle(ux + 105, 5, 280, 100), "OFFICER INFO", "Click to get full stats and biography", 50)
                        Call DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(hunr).CommanderName, game.BradatroFont6, ux + 125, 15, Color.White, False)
                    Else
                        textarea = New TextAreaClass2(game, 340, 5, game.BradatroFont13, "", 12, BackBitmap, ux + 110, -7, True, False, 0, False)
                        bitmaphold = textarea.Paint()
                        Call DrawMod.DrawSimple(g, bitmaphold, ux + 110, -7)
                        Call AddMouse(New Rectangle(ux + 105, 5, 280, 45), "OFFICER INFO", "Click to get full stats and biography", 50)
                        Call DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(hunr).CommanderName, game.BradatroFont6, ux + 125, 15, Color.White, False)
                        ' Columns start 110 pixels in and step 35 until 365, giving eight slots at
                        ' 110, 145, and so on up to 355. Slot j shows HisVarValue(j) centred over
                        ' its NATO icon only while j is within HisVarCount, and its tooltip text
                        ' is TempString 1200 plus that variable's type.
                        k1 = 110
                        Call DrawMod.DrawBlock(g, ux + k1, 50, 247, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
                        Do Until k1 >= 365
                            Call DrawMod.DrawBlockGradient2(g, ux + k1, 51, 2, 41, game.BradatroCol3, game.BradatroCol2)
                            If game.Data.HistoricalUnitObj(hunr).HisVarCount >= j Then
                                legendstring = Trim(Str(game.Data.HistoricalUnitObj(hunr).HisVarValue(j)))
                                tSize = g.MeasureString(legendstring, game.BradatroFont8b)
                                z = CInt(ux + k1 + 18 - tSize.Width / 2)
                                Call DrawMod.DrawTextColouredBradatro(g, legendstring, game.BradatroFont8b, z, 73, Color.White, False)
                                bitmaphold = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(hunr).HisVarNato(j)), 0)
                                Call DrawMod.DrawSimple(g, bitmaphold, z, 54)
                                Call AddMouse(New Rectangle(z, 54, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(hunr).HisVarType(j)), -1)
                            End If
                            j += 1
                            k1 += 35
                        Loop
                    End If
                    textarea = Nothing
                    ' uy is reused as a visibility flag: cards are shown for own or allied units,
                    ' with fog of war off, in round 0, or when no unit is given.
                    uy = 0
                    If game.Data.FOWOn = False Then uy = 1
                    If unr > -1 Then
                        If game.Data.Turn = game.Data.UnitObj(unr).Regime Then uy = 1
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unr).Regime, False) = True Then uy = 1
                    End If
                    If unr = -1 Then uy = 1
                    If game.Data.Round = 0 Then uy = 1
                    If uy = 1 Then
                        k = 0
                        h1 = 0
                        ' Hand cards fill slots 0 to at most 15, slots 0-7 on the row at y 110 and
                        ' 8-15 on the row at y 160, 37 pixels apart. Each gets mouse code 500 plus
                        ' its hand index, and the first one drawn becomes the selection when none
                        ' is set.
                        h1 = Math.Min(15, game.Data.HistoricalUnitObj(hunr).HandCardCounter)
                        For b = 0 To h1
                            If b <= 7 Then
                                ccx = b * 37 + ux + 110
                                cy1 = 110
                            End If
                            If b > 7 And b <= 15 Then
                                ccx = (b - 8) * 37 + ux + 110
                                cy1 = 160
                            End If
                            bitmaphold = game.CustomBitmapObj.DrawActionCardBradatro(game.Data.HistoricalUnitObj(hunr).HandCard(b), -1, 3, False, 0)
                            Call DrawMod.DrawSimple(g, bitmaphold, ccx, cy1)
                            Call AddMouse(New Rectangle(ccx, cy1, 33, 46), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hunr).HandCard(b)).Title & vbCrLf & "Click it to select it.", 500 + b)
                            If cardsel = -1 Then cardsel = 500 + b
                        Next b
                        ' A deck card is listed only if the same card is not already in the hand.
                        ' Deck cards continue after the hand in slot h1, so with three hand cards
                        ' (counter 2) the first listed deck card takes slot 3. They get code 700
                        ' plus the deck index and are drawn with their DeckChance percentage.
                        For b = 0 To game.Data.HistoricalUnitObj(hunr).DeckCardCounter
                            k = 0
                            For j = 0 To game.Data.HistoricalUnitObj(hunr).HandCardCounter
                                If game.Data.HistoricalUnitObj(hunr).DeckCard(b) = game.Data.HistoricalUnitObj(hunr).HandCard(j) Then k = 1
                            Next j
                            If k = 0 Then
                                h1 += 1
                                ' Once slot 15 is used, further deck cards still advance h1 but
                                ' are not drawn and receive no mouse region.
                                If h1 <= 15 Then
                                    If h1 <= 7 Then
                                        ccx = h1 * 37 + ux + 110
                                        cy1 = 110
                                    End If
                                    If h1 > 7 And h1 <= 15 Then
                                        ccx = (h1 - 8) * 37 + ux + 110
                                        cy1 = 160
                                    End If
                                    bitmaphold = game.CustomBitmapObj.DrawActionCardBradatro(game.Data.HistoricalUnitObj(hunr).DeckCard(b), -1, 3, True, game.Data.HistoricalUnitObj(hunr).DeckChance(b))
                                    Call DrawMod.DrawSimple(g, bitmaphold, ccx, cy1)
                                    Call AddMouse(New Rectangle(ccx, cy1, 33, 46), "DECK CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hunr).DeckCard(b)).Title & vbCrLf & Trim(Str(game.Data.HistoricalUnitObj(hunr).DeckChance(b))) & "% chance to get it as handcard.", 700 + b)
                                    If cardsel = -1 Then cardsel = 700 + b
                                End If
                            End If
                        Next b
                        ' The selected card is drawn large at the right. For a hand card the zoom
                        ' region gets code cardsel + 400, which is 900 plus the hand index and
                        ' opens the card popup in HandleMouseClick; a deck card's zoom region has
                        ' code -1 and only shows a tooltip.
                        If cardsel >= 500 Then
                            ccx = ux + 397 + 60
                            cy1 = 10
                            If cardsel < 700 Then
                                c = game.Data.HistoricalUnitObj(hunr).HandCard(cardsel - 500)
                                If game.Data.ActionCardObj(c).MouseOver.Length > 0 Then
                                    Call AddMouse(New Rectangle(ccx, cy1, 105, 147), "DECK CARD", game.Data.ActionCardObj(c).MouseOver & vbCrLf & "Click to zoom into card", cardsel + 400)
                                Else
                                    Call AddMouse(New Rectangle(ccx, cy1, 105, 147), "DECK CARD", "Click to zoom into card", cardsel + 400)
                                End If
                                isdeckcard = False
                            Else
                                c = game.Data.HistoricalUnitObj(hunr).DeckCard(cardsel - 700)
                                Call AddMouse(New Rectangle(ccx, cy1, 105, 147), "DECK CARD", "This is a deck card. You cannot play it.", -1)
                                isdeckcard = True
                            End If
                            bitmaphold = game.CustomBitmapObj.DrawActionCardBradatro(c, -1, 2, isdeckcard, 0)
                            Call DrawMod.DrawSimple(g, bitmaphold, ccx, cy1)
                            If isdeckcard = False Then
                                ' The play button is enabled when the regime has enough PP or the
                                ' card costs none, and the card either has no historical-variable
                                ' cost (type -1) or the commander holds at least HisVarCostQty of
                                ' it. Otherwise a greyed button is added whose tooltip lists each
                                ' unmet requirement.
                                If (game.Data.RegimeObj(game.Data.Turn).ResPts >= game.Data.ActionCardObj(c).PPCost Or game.Data.ActionCardObj(c).PPCost = 0) And (game.Data.ActionCardObj(c).HisVarCostType = -1 Or game.Data.HistoricalUnitObj(hunr).GiveHisVarValue(game.Data.ActionCardObj(c).HisVarCostType) >= game.Data.ActionCardObj(c).HisVarCostQty) Then
                                    playcardid = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "Click to play this actioncard", OwnBitmap, ccx, cy1 + 152, False, False, 40, 13, game.BradatroFont4, True, True), ccx, cy1 + 152, 105, 40, 1)
                                Else
                                    legendstring = "You cannot play this card yet."
                                    If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.ActionCardObj(c).PPCost Then legendstring += vbCrLf & "You do not have the PP to play card."
                                    If game.Data.HistoricalUnitObj(hunr).GiveHisVarValue(game.Data.ActionCardObj(c).HisVarCostType) < game.Data.ActionCardObj(c).HisVarCostQty Then legendstring += vbCrLf & "The commander is missing points to play card."
                                    fakeid = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, legendstring, OwnBitmap, ccx, cy1 + 152, True, False, 40, 13, game.BradatroFont4, True, True), ccx, cy1 + 152, 105, 40, 1)
                                End If
                            Else
                                ' A deck card gets a greyed button and a tooltip region, so the
                                ' button area looks the same as for hand cards but cannot play
                                ' anything.
                                playcard2id = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "", OwnBitmap, ccx, cy1 + 152, True, False, 40, 13, game.BradatroFont4, True, True), ccx, cy1 + 152, 105, 40, 1)
                                Call AddMouse(New Rectangle(ccx, cy1 + 152, 105, 40), "", "This is a deck card. You cannot play it.", -1)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws the combat preview: the visible units on the target hex (game.EditObj.TargetX,
    ''' TargetY) in the upper panel and the units in game.EditObj.TempUnitList as attackers in the
    ''' lower panel, each as a clickable counter.
    ''' </summary>
    Public Sub CombatTab(ByVal g As System.Drawing.Graphics)
        Dim b As Integer
        Dim a As Integer
        Dim z As Integer
        Dim c As Integer
        Dim txt As String
        Dim tSize As System.Drawing.SizeF
        tSize = New System.Drawing.SizeF
        Dim d As Integer
        Dim showdetailed As Boolean
        ' This tab sits 580 pixels into the centred layout; its TARGET HEX and ATTACKING UNITS
        ' labels are drawn to the left of that edge.
        Dim ux As Integer = CInt(580 + (w - 1024) / 2)
        Dim e As Integer
        Dim unr As Integer
        Dim ty As Integer, sy As Integer, f As Integer, termp As Integer
        Dim bitmaphold As System.Drawing.Bitmap
        Dim spritenr As Integer
        Dim k As Integer
        Dim usefakeleader As Boolean
        Dim courseloc As Coordinate
        Dim rect1 As System.Drawing.Rectangle
        Dim tBitmap As System.Drawing.Bitmap
        Dim hisX As Integer, hisY As Integer, sectorloc As Integer
        d = 0
        Call DrawMod.DrawTextColouredBradatro(g, "TARGET", game.BradatroFont4, ux - 90, 35, Color.White, False)
        Call DrawMod.DrawTextColouredBradatro(g, "HEX", game.BradatroFont4, ux - 80, 55, Color.White, False)
        Call DrawMod.DrawTextColouredBradatro(g, "ATTACKING", game.BradatroFont4, ux - 105, 140, Color.White, False)
        Call DrawMod.DrawTextColouredBradatro(g, "UNITS", game.BradatroFont4, ux - 85, 160, Color.White, False)
        a = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).LandscapeType
        spritenr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).SpriteNr
        f = -1
        ty = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter

        ' f ends as the visible count minus 1; a second pass below counts again while placing the
        ' counters.
        For b = 0 To ty 'initially determine how many units we can see on that hex
            z = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(b)
            If game.HandyFunctionsObj.CanWeSeeUnit(z, game.Data.Turn) > 0 Then f += 1
        Next b
        ' The counter panel needs a valid landscape and sprite and at least one visible unit;
        ' otherwise only the empty frame is drawn.
        If a > -1 And spritenr > -1 And f > -1 Then
            k = game.Data.LandscapeTypeObj(a).BasicPicID(spritenr)
            If True Then
                Call DrawMod.DrawLeather(g, ux + 20, 5, 410, 110)
                Call DrawMod.DrawBlockGradient2(g, ux + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
                Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 20, 5, 400, 100, -1, -1)
                d = f
                f = -1
                ty = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
                For b = 0 To ty
                    z = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(b)
                    If game.HandyFunctionsObj.CanWeSeeUnit(z, game.Data.Turn) > 0 Then
                        f += 1
                        ' Counters go eight per row, 48 pixels apart: visible index 0-7 on the
                        ' first row, 8 and up on a second row 45 pixels lower. The unit being
                        ' viewed gets code 0 (tooltip only); others get 1000 plus the unit number,
                        ' which selects that unit on click.
                        If f <= 7 Then
                            ty = ux + 30 + f * 48
                            sy = 10
                        Else
                            ty = ux + 30 + (f - 8) * 48
                            sy = 55
                        End If
                        usefakeleader = False
                        If game.EditObj.UnitSelected = z Then usefakeleader = True
                        Call game.CustomBitmapObj.DrawUnit(z, usefakeleader, g, ty, sy, True, -1, -1, -1, False)

                        If game.EditObj.UnitSelected = z Then
                            Call AddMouse(New Rectangle(ty, sy, 37, 37), "TARGET UNIT", "You are currently viewing this unit.", 0)
                        Else
                            Call AddMouse(New Rectangle(ty, sy, 37, 37), "TARGET UNIT", "Click for details.", 1000 + z)
                        End If
                    End If
                Next b
            End If
        Else
            k = game.Data.LandscapeTypeObj(a).BasicPicID(spritenr)
            If True Then
                Call DrawMod.DrawLeather(g, ux + 20, 5, 410, 110)
                Call DrawMod.DrawBlockGradient2(g, ux + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
                Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 20, 5, 400, 100, -1, -1)
            End If
        End If
        ux = CInt(580 + (w - 1024) / 2)
        d = 0
        f = -1
        ' Counts attackers; after this loop f equals the list's counter, so the counters are drawn
        ' only when the list is not empty while the frame is always drawn.
        ty = game.EditObj.TempUnitList.counter
        For b = 0 To ty
            unr = game.EditObj.TempUnitList.unr(b)
            f += 1
        Next b
        Call DrawMod.DrawLeather(g, ux + 20, 110, 410, 110)
        Call DrawMod.DrawBlockGradient2(g, ux + 20, 110, 399, 99, game.BradatroCol1, game.BradatroCol2)
        Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 20, 110, 400, 100, -1, -1)
        If f > -1 Then
            d = f
            f = -1
            ty = game.EditObj.TempUnitList.counter
            For b = 0 To ty
                unr = game.EditObj.TempUnitList.unr(b)
                f += 1
                ' Attackers use the same eight-per-row layout in the lower panel, with rows at y
                ' 115 and 160.
                If f <= 7 Then
                    ty = ux + 30 + f * 48
                    sy = 115
                Else
                    ty = ux + 30 + (f - 8) * 48
                    sy = 160
                End If
                usefakeleader = False
                If game.EditObj.UnitSelected = unr Then usefakeleader = True
                Call game.CustomBitmapObj.DrawUnit(unr, usefakeleader, g, ty, sy, True, -1, -1, -1, False)

                If game.EditObj.UnitSelected = unr Then
                    Call AddMouse(New Rectangle(ty, sy, 37, 37), "ATTACKING UNIT", "You are currently viewing this unit.", 0)
                Else
                    Call AddMouse(New Rectangle(ty, sy, 37, 37), "ATTACKING UNIT", "Click for details.", 1000 + unr)
                End If
            Next b
        End If
    End Sub
    ''' <summary>
    ''' Draws up to eight subformations of the selected unit as 140 by 100 cards with a picture,
    ''' quantity, type name and national flag, plus EP and offence/defence modifiers at full recon.
    ''' Each card opens the subformation popup on click.
    ''' </summary>
    Public Sub TroopTab(ByVal g As System.Drawing.Graphics)
        Dim unr As Integer
        Dim sectorloc As Integer
        Dim b As Integer, a As Integer, people As Integer, bz As Integer
        Dim modz As Single, e As Single, f As Single
        Dim HT As String
        Dim hs As String
        Dim tSize As System.Drawing.SizeF
        tSize = New System.Drawing.SizeF
        Dim d As Integer, termp As Integer
        Dim ux As Integer, uz As Integer
        Dim uxz As Integer, uyz As Integer
        Dim delta As Integer
        Dim bitmaphold As System.Drawing.Bitmap
        Dim unitrecon As Coordinate
        Dim rect1 As System.Drawing.Rectangle
        Dim tBitmap As System.Drawing.Bitmap
        unr = game.EditObj.UnitSelected
        ' Subformations are shown from recon 2 upward; own units, round 0 and fog of war off count
        ' as recon 3.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or (game.Data.FOWOn = False Or game.Data.Round = 0) Then
            unitrecon.x = 3
        Else
            unitrecon = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn)
        End If
        If unitrecon.x >= 2 Then
            ' Cards fill a 4 by 2 grid 145 pixels apart: index 0-3 at y 5 and 4-7 at y 110. A unit
            ' with more than eight subformations shows only its first eight.
            For b = 0 To Math.Min(7, game.Data.UnitObj(unr).SFCount)
                ux = CInt((w - 1024) / 2)
                ux += 440
                If b <= 3 Then
                    ux += b * 145
                    uz = 5
                Else
                    ux += (b - 4) * 145
                    uz = 110
                End If
                uxz = 30
                uyz = 15
                a = game.Data.UnitObj(unr).SFList(b)
                bz = game.Data.SFObj(a).Type
                people = game.Data.SFObj(a).People
                ' The picture defaults to the type's PicSpriteID. If the owning regime has an
                ' ExtraGraphicUse code, the type's extra entry with that code replaces it; only
                ' when the regime has none is the people's code tried. When several entries match,
                ' the last one wins.
                d = game.Data.SFTypeObj(bz).PicSpriteID
                If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse > -1 Then
                    For termp = 0 To game.Data.SFTypeObj(bz).ExtraCounter
                        If game.Data.SFTypeObj(bz).ExtraCode(termp) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse Then d = game.Data.SFTypeObj(bz).ExtraPicSpriteID(termp)
                    Next termp
                Else
                    If game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                        For termp = 0 To game.Data.SFTypeObj(bz).ExtraCounter
                            If game.Data.SFTypeObj(bz).ExtraCode(termp) = game.Data.PeopleObj(people).ExtraGraphicUse Then d = game.Data.SFTypeObj(bz).ExtraPicSpriteID(termp)
                        Next termp
                    End If
                End If
                Dim hisqty As Integer = game.Data.SFObj(a).Qty
                ' For enemy units seen at recon 2 under fog of war the shown quantity is
                ' randomized. modz is recon.y over rule variable 56 minus rule variable 55, and
                ' the factor f lies between modz and 2 - modz. Example: modz 0.5 gives f from 0.5
                ' to 1.5, so 10 troops may show as 5 to 14, never below 1.
                If unitrecon.x < 3 Then
                    If game.Data.FOWOn = True And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                        ' RandomizeForUnit is called before Rnd is used; the Randomize afterwards
                        ' reseeds the generator from the system timer.
                        game.HandyFunctionsObj.RandomizeForUnit(unr, b)
                        If unitrecon.x = 2 Then
                            game.HandyFunctionsObj.RandomizeForUnit(unr, b)
                            modz = CSng(unitrecon.y) / CSng(game.Data.RuleVar(56) - game.Data.RuleVar(55))
                            e = (1 - modz) * 2
                            f = Rnd() * e + modz
                            hisqty = CInt(Int(f * hisqty))
                            If hisqty < 1 Then hisqty = 1
                            Randomize()
                        End If
                    End If
                End If
                ' Displayed quantity is multiplied by the type's Ratio when it is positive; for
                ' example Qty 3 with Ratio 10 shows x 30.
                If game.Data.SFTypeObj(bz).Ratio > 0 Then hisqty *= game.Data.SFTypeObj(bz).Ratio
                HT = game.Data.SFTypeObj(bz).Name
                ' The regime or people extra name replaces the type name only for types with
                ' ModelID 0 or less, using the same precedence as the picture.
                If game.Data.SFTypeObj(bz).ModelID <= 0 Then
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse > -1 Then
                        For termp = 0 To game.Data.SFTypeObj(bz).ExtraCounter
                            If game.Data.SFTypeObj(bz).ExtraCode(termp) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse Then HT = game.Data.SFTypeObj(bz).ExtraName(termp)
                        Next termp
                    Else
                        If game.Data.PeopleObj(game.Data.SFObj(a).People).ExtraGraphicUse > -1 Then
                            For termp = 0 To game.Data.SFTypeObj(bz).ExtraCounter
                                If game.Data.SFTypeObj(bz).ExtraCode(termp) = game.Data.PeopleObj(game.Data.SFObj(a).People).ExtraGraphicUse Then HT = game.Data.SFTypeObj(bz).ExtraName(termp)
                            Next termp
                        End If
                    End If
                End If
                Dim terrainhi As Boolean
                ' With rule variable 845 above 0 the picture is composed in layers on a 140 by 80
                ' area below the title bar: a terrain backdrop, then, depending on
                ' UsePeopleGraphics, the people sprite, the subformation sprite and the hex's
                ' third sideways sprite. Without it only the single picture chosen above is drawn.
                If game.Data.RuleVar(845) > 0 Then terrainhi = True
                If terrainhi = True Then
                    ' Theater 2 types use the landscape type numbered by rule variable 848 (sprite
                    ' 0) as backdrop when that variable is positive. All others use the first and
                    ' second sideways sprites of the selected hex's landscape and sprite number.
                    If game.Data.SFTypeObj(bz).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                        d = game.Data.LandscapeTypeObj(CInt(game.Data.RuleVar(848))).SidewaysSPriteID1(0)
                        tBitmap = BitmapStore.GetBitmap(d, 0)
                        rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                        Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                    Else
                        sectorloc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                        termp = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                        d = game.Data.LandscapeTypeObj(sectorloc).SidewaysSPriteID1(termp)
                        tBitmap = BitmapStore.GetBitmap(d, 0)
                        rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                        Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                        d = game.Data.LandscapeTypeObj(sectorloc).SidewaysSPriteID2(termp)
                        tBitmap = BitmapStore.GetBitmap(d, 0)
                        rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                        Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                    End If
                    ' UsePeopleGraphics 2 draws the hex overlay, then the people sprite, then the
                    ' subformation sprite with its top rule-variable-849 pixels cut off and placed
                    ' that much lower. For example 30 leaves a 140 by 50 strip drawn 50 pixels
                    ' below the card top.
                    If game.Data.SFTypeObj(bz).UsePeopleGraphics = 2 Then
                        'big sf mode 1 : first draw sector and deltasector
                        If game.Data.SFTypeObj(bz).Theater <> 2 Or game.Data.RuleVar(848) < 1 Then
                            sectorloc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            termp = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                            d = game.Data.LandscapeTypeObj(sectorloc).SidewaysSPriteID3(termp)
                            tBitmap = BitmapStore.GetBitmap(d, 0)
                            rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                            Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                        End If
                        'big sf mode 2 : than draw people
                        d = game.Data.PeopleObj(people).SidewaysSpriteID
                        rect1 = New System.Drawing.Rectangle(0, 0, 140, 80)
                        ' Rule variable 846 crops the left of the people sprite. With 20 the
                        ' source rectangle starts at x 20 and is 120 pixels wide, drawn 120 pixels
                        ' wide at the card's left edge.
                        If game.Data.RuleVar(846) > 0 Then
                            rect1.X = CInt(rect1.X + game.Data.RuleVar(846))
                            rect1.Width = CInt(rect1.Width - game.Data.RuleVar(846))
                        End If
                        tBitmap = BitmapStore.GetBitmap(d, 0)
                        Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, rect1.Width, rect1.Height))
                        'big sf mode 3 : than draw sf at space left over
                        d = game.Data.SFTypeObj(bz).SidewaysSpriteID
                        tBitmap = BitmapStore.GetBitmap(d, 0)
                        rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), CInt(BitmapStore.Getheight(d, 0) - game.Data.RuleVar(849)))
                        Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, CInt(uz + 20 + game.Data.RuleVar(849)), 140, CInt(80 - game.Data.RuleVar(849))))

                    End If
                    ' UsePeopleGraphics 1 draws the subformation sprite first, then the hex
                    ' overlay, then the people sprite on top.
                    If game.Data.SFTypeObj(bz).UsePeopleGraphics = 1 Then
                        'small sf mode 1 : draw sprite over sector
                        d = game.Data.SFTypeObj(bz).SidewaysSpriteID
                        tBitmap = BitmapStore.GetBitmap(d, 0)
                        rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                        Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                        'small sf mode 2 : draw sectors' deltasector
                        If game.Data.SFTypeObj(bz).Theater <> 2 Or game.Data.RuleVar(848) < 1 Then
                            sectorloc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            termp = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                            d = game.Data.LandscapeTypeObj(sectorloc).SidewaysSPriteID3(termp)
                            tBitmap = BitmapStore.GetBitmap(d, 0)
                            rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                            Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                        End If
                        'small sf medium 3 : draw people over symbol but leave symbol as big as we can
                        d = game.Data.PeopleObj(people).SidewaysSpriteID
                        rect1 = New System.Drawing.Rectangle(0, 0, 140, 80)
                        If game.Data.RuleVar(846) > 0 Then
                            rect1.X = CInt(rect1.X + game.Data.RuleVar(846))
                            rect1.Width = CInt(rect1.Width - game.Data.RuleVar(846))
                        End If
                        tBitmap = BitmapStore.GetBitmap(d, 0)
                        Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, rect1.Width, rect1.Height))
                    End If
                    ' UsePeopleGraphics 0 draws the subformation sprite and the hex overlay only,
                    ' with no people sprite.
                    If game.Data.SFTypeObj(bz).UsePeopleGraphics = 0 Then
                        'small sf mode 1 : draw sprite over sector
                        d = game.Data.SFTypeObj(bz).SidewaysSpriteID
                        tBitmap = BitmapStore.GetBitmap(d, 0)
                        rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                        Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                        'small sf mode 2 : draw sectors' deltasector
                        If game.Data.SFTypeObj(bz).Theater <> 2 Or game.Data.RuleVar(848) < 1 Then
                            sectorloc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            termp = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                            d = game.Data.LandscapeTypeObj(sectorloc).SidewaysSPriteID3(termp)
                            tBitmap = BitmapStore.GetBitmap(d, 0)
                            rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                            Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                        End If
                    End If
                Else
                    tBitmap = BitmapStore.GetBitmap(d, 0)
                    rect1 = New System.Drawing.Rectangle(0, 0, BitmapStore.GetWidth(d, 0), BitmapStore.Getheight(d, 0))
                    Call DrawMod.DrawSimplePart2(g, tBitmap, rect1, New System.Drawing.Rectangle(ux, uz + 20, 140, 80))
                End If
                Call DrawMod.DrawBlockGradient2(g, ux, uz, 140, 20, game.BradatroCol3, game.BradatroCol2)
                Call DrawMod.DrawBlockGradient2(g, ux + 88, uz + 84, 52, 16, Color.FromArgb(0, CInt(game.BradatroCol3.R), CInt(game.BradatroCol3.G), CInt(game.BradatroCol3.B)), game.BradatroCol3)
                Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux, uz, 141, 101, -1, -1)
                hs = "x " & Trim(Str(hisqty))
                tSize = g.MeasureString(hs, game.BradatroFont16)
                Call DrawMod.DrawTextColouredBradatro(g, hs, game.BradatroFont16, CInt(ux + 140 - tSize.Width), uz + 82, Color.White, False)
                ' EP and the offence/defence modifiers appear only at full recon. The EP number is
                ' GetUnitEP for the whole unit, shown only on cards whose type has EP above 0.
                If unitrecon.x = 3 Then
                    termp = game.HandyFunctionsObj.GetUnitEP(unr)
                    If game.Data.SFTypeObj(game.Data.SFObj(a).Type).EP > 0 Then
                        Call DrawMod.DrawBlockGradient2(g, ux, uz + 84, 52, 16, Color.FromArgb(0, CInt(game.BradatroCol3.R), CInt(game.BradatroCol3.G), CInt(game.BradatroCol3.B)), game.BradatroCol3)
                        Call DrawMod.DrawTextColouredBradatro(g, Trim(Str(termp)) & " EP", game.BradatroFont16, ux + 0, uz + 82, Color.White, False)
                    End If
                    If game.Data.SFObj(a).OffMod > 0 Then
                        HT = "+" & Trim(Str((game.Data.SFObj(a).OffMod))) & "%"
                        Call DrawMod.DrawBlockGradient2(g, ux + 5, uz + 22, 40, 16, Color.Red, Color.DarkRed)
                        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont4, ux + 5, uz + 20, Color.White, False)
                    ElseIf game.Data.SFObj(a).OffMod < 0 Then
                        HT = (Trim(Str((game.Data.SFObj(a).OffMod))) & "%")
                        Call DrawMod.DrawBlockGradient2(g, ux + 5, uz + 22, 40, 16, Color.Red, Color.DarkRed)
                        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont4, ux + 5, uz + 20, Color.White, False)
                    End If
                    If game.Data.SFObj(a).DefMod > 0 Then
                        HT = "+" & Trim(Str((game.Data.SFObj(a).DefMod))) & "%"
                        Call DrawMod.DrawBlockGradient2(g, ux + 95, uz + 22, 40, 16, Color.Blue, Color.DarkBlue)
                        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont4, ux + 95, uz + 20, Color.White, False)
                    ElseIf game.Data.SFObj(a).DefMod < 0 Then
                        HT = (Trim(Str((game.Data.SFObj(a).DefMod))) & "%")
                        Call DrawMod.DrawBlockGradient2(g, ux + 95, uz + 22, 40, 16, Color.Blue, Color.DarkBlue)
                        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont4, ux + 95, uz + 20, Color.White, False)
                    End If
                End If
                'sf type
                HT = UCase(HT)
                tSize = g.MeasureString(HT, game.BradatroFont5)
                Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont5, CInt(ux + 122 - tSize.Width), uz + 5, Color.White, False)
                'national flag
                If game.Data.PeopleObj(game.Data.SFObj(a).People).NationalFileName = "systemgraphics/trans.bmp" Then
                    delta = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).NationalIconSprite
                Else
                    delta = game.Data.PeopleObj(game.Data.SFObj(a).People).NationalSpriteID
                End If
                bitmaphold = BitmapStore.GetBitmap(delta, 1)
                Call DrawMod.DrawSimple(g, bitmaphold, ux + 124, uz + 3)
                ' Mouse code 99000 plus the card index opens the subformation popup in
                ' HandleMouseClick.
                Call AddMouse(New Rectangle(ux, uz, 140, 100), "TROOPS", "Click for detailed info on selected troops", 99000 + b)
            Next b
        End If
    End Sub
    ''' <summary>
    ''' Draws the detail view: a row of tab headers and, for own or allied units, either supply,
    ''' weight and movement statistics or a replacement log table, chosen by
    ''' game.EditObj.SetSubViewMode.
    ''' </summary>
    Public Sub DetailTab(ByVal g As System.Drawing.Graphics)
        Dim limit As Integer
        Dim j As Integer
        Dim k As Integer
        Dim b As Integer
        Dim unitreconminus As Coordinate
        Dim ifr As Single
        Dim unitlist As ListClass
        Dim i As Integer, v As Integer
        Dim vr As String
        Dim txt As String
        Dim legendstring As String
        Dim tSize As System.Drawing.SizeF
        tSize = New System.Drawing.SizeF
        Dim a As Integer, z As Integer
        Dim ux As Integer, uy As Integer
        Dim usevar As Boolean
        Dim e As Integer, h As Integer, unr As Integer
        Dim delta As Integer
        Dim bitmaphold As System.Drawing.Bitmap
        Dim unr2 As Integer
        Dim rect As System.Drawing.Rectangle
        Dim subp As ListSubPartClass
        Dim ty As Integer
        unr = game.EditObj.UnitSelected
        ux = CInt((w - 1024) / 2)
        ux += 440
        'new visual stuff
        Call DrawMod.DrawBlockGradient2(g, ux, 35, 580, 175, game.BradatroCol1, game.BradatroCol2)
        Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux, 35, 580, 174, -1, -1)
        ' The three tab headers overlap, and whichever matches SetSubViewMode is painted last so
        ' it lies on top of the others. REPL SENT OUT exists only for HQs. Codes 101-103 set
        ' SubViewMode 0-2 on click.
        If game.EditObj.SetSubViewMode = 2 Then
            bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            Call DrawMod.DrawSimple(g, bitmaphold, ux + 20, 11)
            txt = "BASIC DETAIL"
            tSize = g.MeasureString(txt, game.BradatroFont16)
            v = CInt(ux + 20 + 91 - tSize.Width / 2)
            z = 11
            Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
            Call AddMouse(New Rectangle(ux + 20, z, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101)
            bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            Call DrawMod.DrawSimple(g, bitmaphold, ux + 20 + 170, 11)
            txt = "REPL RECEIVED"
            tSize = g.MeasureString(txt, game.BradatroFont16)
            v = CInt(ux + 20 + 170 + 91 - tSize.Width / 2)
            z = 11
            Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
            Call AddMouse(New Rectangle(ux + 20 + 170, z, 182, 24), "", "Click to inspect the replacement logs.", 102)
            If game.Data.UnitObj(unr).IsHQ = True Then
                bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Call DrawMod.DrawSimple(g, bitmaphold, ux + 20 + 340, 11)
                txt = "REPL SENT OUT"
                tSize = g.MeasureString(txt, game.BradatroFont16)
                v = CInt(ux + 20 + 340 + 91 - tSize.Width / 2)
                z = 11
                Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
                Call AddMouse(New Rectangle(ux + 20 + 340, z, 182, 24), "", "Click to inspect the replacement logs.", 103)
            End If
        ElseIf game.EditObj.SetSubViewMode = 1 Then
            bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            Call DrawMod.DrawSimple(g, bitmaphold, ux + 20, 11)
            txt = "BASIC DETAIL"
            tSize = g.MeasureString(txt, game.BradatroFont16)
            v = CInt(ux + 20 + 91 - tSize.Width / 2)
            z = 11
            Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
            Call AddMouse(New Rectangle(ux + 20, z, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101)
            If game.Data.UnitObj(unr).IsHQ = True Then
                bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Call DrawMod.DrawSimple(g, bitmaphold, ux + 20 + 340, 11)
                txt = "REPL SENT OUT"
                tSize = g.MeasureString(txt, game.BradatroFont16)
                v = CInt(ux + 20 + 340 + 91 - tSize.Width / 2)
                z = 11
                Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
                Call AddMouse(New Rectangle(ux + 20 + 340, z, 182, 24), "", "Click to inspect the replacement logs.", 103)
            End If
            bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            Call DrawMod.DrawSimple(g, bitmaphold, ux + 20 + 170, 11)
            txt = "REPL RECEIVED"
            tSize = g.MeasureString(txt, game.BradatroFont16)
            v = CInt(ux + 20 + 170 + 91 - tSize.Width / 2)
            z = 11
            Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
            Call AddMouse(New Rectangle(ux + 20 + 170, z, 182, 24), "", "Click to inspect the replacement logs.", 102)
        Else
            If game.EditObj.SetSubViewMode = 0 Then
                If game.Data.UnitObj(unr).IsHQ = True Then
                    bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    Call DrawMod.DrawSimple(g, bitmaphold, ux + 20 + 340, 11)
                    txt = "REPL SENT OUT"
                    tSize = g.MeasureString(txt, game.BradatroFont16)
                    v = CInt(ux + 20 + 340 + 91 - tSize.Width / 2)
                    z = 11
                    Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
                    Call AddMouse(New Rectangle(ux + 20 + 340, z, 182, 24), "", "Click to inspect the replacement logs.", 103)
                End If
                bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Call DrawMod.DrawSimple(g, bitmaphold, ux + 20 + 170, 11)
                txt = "REPL RECEIVED"
                tSize = g.MeasureString(txt, game.BradatroFont16)
                v = CInt(ux + 20 + 170 + 91 - tSize.Width / 2)
                z = 11
                Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
                Call AddMouse(New Rectangle(ux + 20 + 170, z, 182, 24), "", "Click to inspect the replacement logs.", 102)
                bitmaphold = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Call DrawMod.DrawSimple(g, bitmaphold, ux + 20, 11)
                txt = "BASIC DETAIL"
                tSize = g.MeasureString(txt, game.BradatroFont16)
                v = CInt(ux + 20 + 91 - tSize.Width / 2)
                z = 11
                Call DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, v, z + 4, Color.White, False)
                Call AddMouse(New Rectangle(ux + 20, z, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101)
            End If
        End If
        unr = game.EditObj.UnitSelected
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
            unitreconminus.x = 3
        Else
            unitreconminus = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn)
        End If

        ' Content is inset 16 pixels inside the frame.
        ux += 16
        ' Everything below is limited to own or allied units; other regimes see only the tab
        ' headers.
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.Turn, False) = True Then
            If game.EditObj.SetSubViewMode = 0 Then
                unitlist = New ListClass
                ' HQs show the supply points from GetRealHQSupplyPts, other units their own Supply
                ' field.
                If game.Data.UnitObj(unr).IsHQ = True Then
                    legendstring = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(unr)))
                Else
                    legendstring = Trim(Str(game.Data.UnitObj(unr).Supply))
                End If
                unitlist.add("Supply Stock", -1, legendstring, "", "", "", -1)
                ' Rounds of stock is supply over per-round use, rounded to one decimal and capped
                ' at 99; for example 250 over 60 shows 4.2. A unit that uses no supply shows >99.
                If game.Data.UnitObj(unr).IsHQ = False Then
                    If game.HandyFunctionsObj.UnitSupplyUse(unr, False, -1) > 0 Then
                        ifr = CSng(game.Data.UnitObj(unr).Supply / game.HandyFunctionsObj.UnitSupplyUse(unr, False, -1))
                        ifr = CSng(Math.Round(ifr, 1))
                        If ifr > 99 Then ifr = 99
                        legendstring = Trim(Str(ifr))
                    Else
                        legendstring = ">99"
                    End If
                    unitlist.add("Rounds of Stock", -1, legendstring, "", "", "", -1)
                End If
                legendstring = Trim(Str(game.Data.UnitObj(unr).SupplyInReq))
                unitlist.add("Supply In Req", -1, legendstring, "", "", "", -1)
                legendstring = Trim(Str(game.Data.UnitObj(unr).SupplyIn))
                unitlist.add("Supply In", -1, legendstring, "", "", "", -1)
                legendstring = Trim(Str(game.Data.UnitObj(unr).SupplyLost))
                unitlist.add("Supply Lost", -1, legendstring, "", "", "", -1)
                If game.Data.UnitObj(unr).IsHQ = True Then
                    legendstring = Trim(Str(game.Data.UnitObj(unr).SupplyReq))
                    unitlist.add("Supply Out Req", -1, legendstring, "", "", "", -1)
                    legendstring = Trim(Str(game.Data.UnitObj(unr).SupplyOut))
                    unitlist.add("Supply Out", -1, legendstring, "", "", "", -1)
                End If
                ' These lists are painted as fixed images; only the replacement tables further
                ' down are added as sub-parts that receive clicks.
                subp = New ListSubPartClass(unitlist, 6, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, ux, 59, True)
                Call DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, ux + 7, 41, Color.White, False)
                bitmaphold = subp.Paint
                Call DrawMod.DrawSimple(g, bitmaphold, ux, 59)
                unitlist = New ListClass
                legendstring = Trim(Str(game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, True) + game.HandyFunctionsObj.GetUnitExcessWeight(unr)))
                unitlist.add("Weight", -1, legendstring, "", "", "", -1)
                legendstring = Trim(Str(game.HandyFunctionsObj.GetUnitStackPts(unr)))
                unitlist.add("Stack points", -1, legendstring, "", "", "", -1)
                If game.Data.UnitObj(unr).IsHQ = False Then
                    legendstring = Trim(Str(game.HandyFunctionsObj.Gethqpow(unr, False))) & "%"
                    unitlist.add("HQ Power", -1, legendstring, "", "", "", -1)
                    ' The HQ power tooltip uses rule variable 73 both as the range in hexes with
                    ' full power and as the percent lost per hex beyond it.
                    legendstring = "HQ power stays 100% within " & Trim(Str(CInt(game.Data.RuleVar(73))))
                    legendstring += " hexes." & vbCrLf & "Beyong that range every extra hex causes -" & Trim(Str(CInt(game.Data.RuleVar(73)))) & "% HQ power."
                    Call AddMouse(New Rectangle(ux + 175, 67, 150, 16), "HQ POWER", legendstring, -1)
                End If
                If game.Data.UnitObj(unr).Historical > -1 Then
                    legendstring = Trim(Str(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).StartSize))
                    unitlist.add("Div Subunits", -1, legendstring, "", "", "", -1)
                End If
                If game.Data.UnitObj(unr).IsHQ = True Then
                    legendstring = Trim(Str(game.HandyFunctionsObj.GetStaffNeeded(unr)))
                    unitlist.add("Staff pts needed", -1, legendstring, "", "", "", -1)
                    legendstring = Trim(Str(game.HandyFunctionsObj.GetStaffPoints(unr)))
                    unitlist.add("Staff points", -1, legendstring, "", "", "", -1)
                End If
                subp = New ListSubPartClass(unitlist, 6, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, ux + 175, 59, True)
                Call DrawMod.DrawTextColouredBradatro(g, "   STATS", game.BradatroFont8b, ux + 7 + 175, 41, Color.White, False)
                bitmaphold = subp.Paint
                Call DrawMod.DrawSimple(g, bitmaphold, ux + 175, 59)
                unitlist = New ListClass
                legendstring = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name
                unitlist.add("Regime", -1, legendstring, "", "", "", -1)
                legendstring = game.Data.PeopleObj(CInt(game.HandyFunctionsObj.GetUnitPeople(unr))).Name
                unitlist.add("People", -1, legendstring, "", "", "", -1)
                subp = New ListSubPartClass(unitlist, 1, 200, -1, game, False, "", False, False, 0, True, 130, False, OwnBitmap, ux + 350, 59, True)
                Call DrawMod.DrawTextColouredBradatro(g, "REGIME & PEOPLE", game.BradatroFont8b, ux + 7 + 350, 41, Color.White, False)
                bitmaphold = subp.Paint
                Call DrawMod.DrawSimple(g, bitmaphold, ux + 350, 59)
                unitlist = New ListClass
                ' Weight and carry points are summed per move type, with the move type as index
                ' into 100-slot arrays. Every move type with weight gets a row named from
                ' TempString; j counts those rows, and the visible list height is capped at four
                ' rows plus the header.
                Dim qty(99) As Integer, qty2(99) As Integer
                unitlist.add("MOVETYPE", -1, "WEIGHT", "CARRY PTS", "", "", -1)
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    unr2 = game.Data.UnitObj(unr).SFList(i)
                    delta = game.Data.SFObj(unr2).Type
                    qty(game.Data.SFTypeObj(delta).MoveType) += game.Data.SFObj(unr2).Qty * game.Data.SFTypeObj(delta).Weight
                    qty2(game.Data.SFTypeObj(delta).MoveType) += game.Data.SFObj(unr2).Qty * game.Data.SFTypeObj(delta).CarryCap
                Next i
                For i = 0 To 99
                    If qty(i) > 0 Then
                        j += 1
                        unitlist.add(game.Data.TempString(i), -1, Trim(Str(qty(i))), Trim(Str(qty2(i))), "", "", -1)
                    End If
                Next i
                If j > 0 Then
                    If j > 4 Then j = 4
                    subp = New ListSubPartClass(unitlist, j + 1, 200, -1, game, False, "", False, False, 0, True, 130, False, OwnBitmap, ux + 350, 123, True)
                    Call DrawMod.DrawTextColouredBradatro(g, "MOVEMENT DETAILS", game.BradatroFont8b, ux + 7 + 350, 105, Color.White, False)
                    bitmaphold = subp.Paint
                    Call DrawMod.DrawSimple(g, bitmaphold, ux + 350, 123)
                End If

            ElseIf game.EditObj.SetSubViewMode = 1 Or game.Data.UnitObj(unr).IsHQ = False Then 'replacements requested
                rlistobj = New ListClass
                rlistobj.add("REPLACEMENT TYPE", -1, "REQ", "IN", "RET", "D-RET", -1)
                ' For each people and each of 50 replacement types, log entries with matching type
                ' (LogData1) and people (LogData2) are summed as LogData3 times ReinfRatio for
                ' that type, one column per log type 1-4. All-zero rows are left out. Example: two
                ' type-1 entries of 2 with ReinfRatio 50 give REQ 200.
                For b = 0 To game.Data.PeopleCounter
                    For z = 0 To 49
                        limit = 0
                        uy = 0
                        i = 0
                        k = 0
                        ' Row label is the replacement type name from TempString 750 plus the
                        ' type, followed by the first three letters of the people name.
                        vr = "" & game.Data.TempString(750 + z) & " (" & Left(game.Data.PeopleObj(b).Name, 3) & ")"
                        For a = 0 To game.Data.UnitObj(unr).LogCounter
                            If game.Data.UnitObj(unr).LogData1(a) = z And game.Data.UnitObj(unr).LogData2(a) = b Then
                                If game.Data.UnitObj(unr).LogType(a) = 1 Then uy += game.Data.UnitObj(unr).LogData3(a) * game.Data.ReinfRatio(z)
                                If game.Data.UnitObj(unr).LogType(a) = 2 Then limit += game.Data.UnitObj(unr).LogData3(a) * game.Data.ReinfRatio(z)
                                If game.Data.UnitObj(unr).LogType(a) = 3 Then i += game.Data.UnitObj(unr).LogData3(a) * game.Data.ReinfRatio(z)
                                If game.Data.UnitObj(unr).LogType(a) = 4 Then k += game.Data.UnitObj(unr).LogData3(a) * game.Data.ReinfRatio(z)
                            End If
                        Next a
                        If uy > 0 Or limit > 0 Or i > 0 Or k > 0 Then rlistobj.add(vr, -1, uy.ToString, limit.ToString, i.ToString, k.ToString, -1)
                    Next z
                Next b
                ' Added as a sub-part whose id is kept in rlistid, so HandleMouseClick can forward
                ' clicks to it; dostuff removes it before the next draw.
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, ux, 59, True), ux, 59, 540, 144, 0)
                Call DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS REQUESTED", game.BradatroFont8b, ux + 7, 41, Color.White, False)
            Else 'replacements sent out
                rlist2obj = New ListClass
                rlist2obj.add("REPLACEMENT TYPE", -1, "REQ", "OUT", "D-OUT", "RET", -1)
                ' Same aggregation for the sent-out log, using log types 5-8 for the REQ, OUT,
                ' D-OUT and RET columns.
                For b = 0 To game.Data.PeopleCounter
                    For z = 0 To 49
                        limit = 0
                        uy = 0
                        i = 0
                        k = 0
                        vr = "" & game.Data.TempString(750 + z) & " (" & Left(game.Data.PeopleObj(b).Name, 3) & ")"
                        For a = 0 To game.Data.UnitObj(unr).LogCounter
                            If game.Data.UnitObj(unr).LogData1(a) = z And game.Data.UnitObj(unr).LogData2(a) = b Then
                                If game.Data.UnitObj(unr).LogType(a) = 5 Then uy += game.Data.UnitObj(unr).LogData3(a) * game.Data.ReinfRatio(z)
                                If game.Data.UnitObj(unr).LogType(a) = 6 Then limit += game.Data.UnitObj(unr).LogData3(a) * game.Data.ReinfRatio(z)
                                If game.Data.UnitObj(unr).LogType(a) = 7 Then i += game.Data.UnitObj(unr).LogData3(a) * game.Data.ReinfRatio(z)
                                If game.Data.UnitObj(unr).LogType(a) = 8 Then k += game.Data.UnitObj(unr).LogData3(a) * game.Data.ReinfRatio(z)
                            End If
                        Next a
                        If uy > 0 Or limit > 0 Or i > 0 Or k > 0 Then rlist2obj.add(vr, -1, uy.ToString, limit.ToString, i.ToString, k.ToString, -1)
                    Next z
                Next b
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, ux, 59, True), ux, 59, 540, 144, 0)
                Call DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS SENT", game.BradatroFont8b, ux + 7, 41, Color.White, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws the standing-order boxes (retreat, supply request, intercept, replacement) stacked in
    ''' the top-left area. c ends as 1 for own units and 2 for allied ones; allied units get
    ''' tooltip-only regions with code 0, while own units get codes 2, 3, 4 and 6 that
    ''' HandleMouseClick cycles.
    ''' </summary>
    Public Sub StandingOrders(ByVal g As System.Drawing.Graphics)
        Dim c As Integer
        Dim z As Integer
        Dim legendstring As String
        Dim ux As Integer = CInt((w - 1024) / 2)
        c = 0
        If game.EditObj.UnitSelected > -1 Then
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Then c = 2
            If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then c = 1
            If c > 0 Then
                Call DrawMod.DrawBlockGradient2(g, ux + 325, 5, 94, 21, game.BradatroCol1, game.BradatroCol2)
                Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 325, 5, 95, 22, -1, -1)
                ' Stored SODefendPercent is shown as its complement, so a stored 25 appears as
                ' RETR = 75%.
                legendstring = "RETR = " & Trim(Str(100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent)) & "%"
                Call DrawMod.DrawTextColouredBradatro(g, legendstring, game.BradatroFont5, ux + 340, 10, Color.White, False)
                If c = 2 Then
                    z = 0
                Else
                    z = 2
                End If
                Call AddMouse(New Rectangle(ux + 325, 5, 95, 22), "RETREAT PERCENTAGE", "If 50% unit is ordered to retreat if its losses reach 50%." & vbCrLf & "If 100% unit is ordered to fight to last man." & vbCrLf & "If 25% then unit retreats if losses reach 25%", z)


                'supply request percentage
                Call DrawMod.DrawBlockGradient2(g, ux + 325, 30, 94, 21, game.BradatroCol1, game.BradatroCol2)
                Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 325, 30, 95, 22, -1, -1)
                legendstring = "SUPL = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent)) & "%"
                Call DrawMod.DrawTextColouredBradatro(g, legendstring, game.BradatroFont5, ux + 340, 35, Color.White, False)
                If c = 2 Then
                    z = 0
                Else
                    z = 3
                End If
                Call AddMouse(New Rectangle(ux + 325, 30, 95, 22), "SUPPLY REQUEST PERCENTAGE", "If 100% unit will ask all that it optimally needs." & vbCrLf & "If 50% only half of that." & vbCrLf & "At 50% the unit will not recover readiness.", z)
                'supply request percentage ended
                Dim dy As Integer
                ' Optional boxes start at y 55, and each one drawn pushes the next down by 25
                ' pixels.
                dy = 55
                'begin code 3.5 intercept readiness stop
                If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) = True Then
                    Call DrawMod.DrawBlockGradient2(g, ux + 325, dy, 94, 21, game.BradatroCol1, game.BradatroCol2)
                    Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 325, dy, 95, 22, -1, -1)
                    legendstring = "INTC = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop)) & "%"
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100 Then legendstring = "DONT INTC"
                    Call DrawMod.DrawTextColouredBradatro(g, legendstring, game.BradatroFont5, ux + 340, dy + 5, Color.White, False)
                    If c = 2 Then
                        z = 0
                    Else
                        z = 4
                    End If
                    Call AddMouse(New Rectangle(ux + 325, dy, 95, 22), "INTERCEPT PERCENTAGE", "If 75% unit will only intercept if at >75 readiness pts." & vbCrLf & "If 50% it will intercept if >50 readiness pts.", z)
                    dy += 25
                End If
                'end code 3.5 intercept readiness stop
                'begin code 3.1 replacement percentage
                If game.Data.RuleVar(337) > 0 Then
                    Call DrawMod.DrawBlockGradient2(g, ux + 325, dy, 94, 21, game.BradatroCol1, game.BradatroCol2)
                    Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 325, dy, 95, 22, -1, -1)
                    legendstring = "REPL = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent)) & "%"
                    Call DrawMod.DrawTextColouredBradatro(g, legendstring, game.BradatroFont5, ux + 340, dy + 5, Color.White, False)
                    If c = 2 Then
                        z = 0
                    Else
                        z = 6
                    End If
                    Call AddMouse(New Rectangle(ux + 325, dy, 95, 22), "REPLACEMENT PERCENTAGE", "If 75% unit will only start requesting replacements if below 75%." & vbCrLf & "If 50% it will only start requesting replacements if below 50%" & vbCrLf & "If 0% it will never request replacements.", z)
                End If
                'end code 3.1 replacement percentage
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws the visible units on the selected hex as counters in the lower-left panel, eight per
    ''' row, each clickable to select that unit.
    ''' </summary>
    Public Sub OtherUnits(ByVal g As System.Drawing.Graphics)
        Dim limit As Integer
        Dim unr As Integer
        Dim sectorloc As Integer
        Dim b As Integer, a As Integer, loc As Integer, bz As Integer, delta As Integer
        Dim d As Integer, termp As Integer
        Dim ux As Integer, uy As Integer
        Dim bitmaphold As System.Drawing.Bitmap
        Dim usefakeleader As Boolean
        Dim tx As Integer = CInt((w - 1024) / 2)
        d = 0
        If game.EditObj.UnitSelected > -1 Then
            sectorloc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
            termp = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
            d = -1
            b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            ' UnitCounter is clamped to 15, so only list entries 0-15 are examined here and in the
            ' drawing pass.
            If b > 15 Then b = 15
            For a = 0 To b 'initially determine how many units we can see on that hex as there may be less than 16 visible units !!!!!!!!!!!!
                unr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(a)
                If game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then d += 1
            Next a
            ' Panel drawn only with a valid landscape and sprite and at least one visible unit.
            If sectorloc > -1 And termp > -1 And d > -1 Then
                Call DrawMod.DrawLeather(g, tx + 20, 110, 410, 110)
                Call DrawMod.DrawBlockGradient2(g, tx + 20, 110, 399, 99, game.BradatroCol1, game.BradatroCol2)
                Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, tx + 20, 110, 400, 100, -1, -1)
                limit = d
                d = -1
                b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                If b > 15 Then b = 15
                For a = 0 To b
                    unr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(a)
                    If game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then
                        d += 1
                        If d <= 7 Then
                            ux = tx + 30 + d * 48
                            uy = 115
                        Else
                            ux = tx + 30 + (d - 8) * 48
                            uy = 160
                        End If
                        usefakeleader = False
                        If game.EditObj.UnitSelected = unr Then usefakeleader = True
                        Call game.CustomBitmapObj.DrawUnit(unr, usefakeleader, g, ux, uy, True, -1, -1, -1, False)
                        If game.EditObj.UnitSelected = unr Then
                            ' The selected unit also gets code 1000 plus its number, so clicking
                            ' it selects it again and re-centres the map on it.
                            Call AddMouse(New Rectangle(ux, uy, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 1000 + unr)
                        Else
                            Call AddMouse(New Rectangle(ux, uy, 37, 37), "OTHER UNIT", "Click for details.", 1000 + unr)
                        End If
                    End If
                Next a
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws the unit header at the top left: move-type icon, name, HQ link, counter, and a row of
    ''' seven stat columns (AP, supply use, integrity, readiness, experience, morale, entrenchment),
    ''' hiding or randomizing values according to recon.
    ''' </summary>
    Public Sub DrawUnitInfo(ByVal g As System.Drawing.Graphics, ByVal unr As Integer)
        Dim unitrecon As Coordinate
        Dim i As Integer, tx As Integer
        Dim modz As Single, e As Single, f As Single
        Dim HT As String
        Dim tSize As System.Drawing.SizeF
        tSize = New System.Drawing.SizeF
        Dim x As Integer, y As Integer, vy As Integer, txtr As Integer
        Dim delta As Integer
        Dim ux As Integer = CInt((w - 1024) / 2)
        Dim bitmaphold As System.Drawing.Bitmap
        Dim movecheck As Coordinate
        Dim rect As System.Drawing.Rectangle
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
            unitrecon.x = 3
        Else
            unitrecon = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn)
        End If
        Call DrawMod.DrawBlockGradient2(g, ux + 20, 5, 299, 99, game.BradatroCol1, game.BradatroCol2)
        Call DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ux + 20, 5, 300, 100, -1, -1)
        'move type
        movecheck = game.HandyFunctionsObj.GetMoveTypeLogo(unr, unitrecon, True)
        ' GetMoveTypeLogo returns a sprite in x and a subformation in y. With both, the move-type
        ' name comes from that subformation's own MoveType or else its type's; with only a sprite
        ' the unit is shown as moving at supply-dump speed; with neither a question mark is drawn.
        If movecheck.x > -1 And movecheck.y > -1 Then
            bitmaphold = BitmapStore.GetBitmap(movecheck.x, 0)
            Call DrawMod.DrawSimple(g, bitmaphold, ux + 25, 18)
            If game.Data.SFObj(movecheck.y).MoveType > -1 Then
                HT = game.Data.TempString(game.Data.SFObj(movecheck.y).MoveType)
            Else
                HT = game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(movecheck.y).Type).MoveType)
            End If
            Call AddMouse(New Rectangle(ux + 25, 10, 37, 37), "MOVE TYPE", "This unit normally moves as movetype:" & vbCrLf & HT, 0)
        ElseIf movecheck.x > -1 Then
            bitmaphold = BitmapStore.GetBitmap(movecheck.x, 0)
            Call DrawMod.DrawSimple(g, bitmaphold, ux + 25, 18)
            Call AddMouse(New Rectangle(ux + 25, 10, 37, 37), "SUPPLY DUMP MOVE TYPE", "This unit is overstacked with supply." & vbCrLf & "It moves with supplydump speed.", 0)
        Else
            Call DrawMod.DrawTextColouredBradatro(g, "?", game.BradatroFont8, ux + 42, 23, Color.White, False)
            Call AddMouse(New Rectangle(ux + 25, 10, 37, 37), "MOVE TYPE UNKNOWN", "We got not enough recon on this unit" & vbCrLf & "and thus cannot determine its move type.", 0)
        End If
        HT = game.Data.UnitObj(unr).Name
        ' Below recon 2 the name and the HQ line show as a question mark.
        If unitrecon.x < 2 Then HT = "?"
        HT = UCase(HT)
        tSize = g.MeasureString(HT, game.BradatroFont8b)
        txtr = 0
        ' Long names are cut one character at a time until they measure 230 pixels or less in
        ' BradatroFont8b, and ... is appended when anything was cut.
        Do Until tSize.Width <= 230
            txtr = 1
            HT = Microsoft.VisualBasic.Left(HT, Len(HT) - 1)
            tSize = g.MeasureString(HT, game.BradatroFont8b)
        Loop
        If txtr = 1 Then HT += "..."
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont8b, ux + 70, 10, Color.White, False)
        If game.Data.UnitObj(unr).HQ > -1 Then
            HT = "HQ: " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            If unitrecon.x < 2 Then HT = "HQ: ?"
        Else
            HT = "(has no HQ)"
            If unitrecon.x < 2 Then HT = "HQ: ?"
        End If
        HT = UCase(HT)
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont13, ux + 70, 30, Color.White, False)
        tSize = g.MeasureString(HT, game.BradatroFont13)
        ' And binds tighter than Or here: the HQ link is clickable when the unit has an HQ and
        ' belongs to the player or an ally, or in round 0 regardless. Code 1 jumps to the HQ in
        ' HandleMouseClick.
        If game.Data.UnitObj(unr).HQ > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Or game.Data.Round = 0 Then
            Call AddMouse(New Rectangle(ux + 70, 30, CInt(tSize.Width), 15), "HQ", "Click to jump to its map location.", 1)
        End If
        Call game.CustomBitmapObj.DrawUnit(unr, True, g, ux + 25, 57, True, -1, -1, -1, False)
        ' Code 5 (colour dialog) is given only to HQs of the current regime; other counters get
        ' tooltip-only regions.
        If game.Data.UnitObj(unr).IsHQ = True Then
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                Call AddMouse(New Rectangle(ux + 25, 57, 38, 38), "HQ COLOR", "Click to change color of HQ", 5)
            Else
                Call AddMouse(New Rectangle(ux + 25, 57, 38, 38), "HQ COLOR", "You can only change the color of your own HQ units.", -1)
            End If
        Else
            Call AddMouse(New Rectangle(ux + 25, 57, 38, 38), "", "You can only change the color of HQs.", -1)
        End If
        ' Column dividers every 35 pixels from 72 up to 282; each stat value is centred at 72 plus
        ' 35 times the column plus 18.
        i = 72
        tx = ux + 72 - 35 + 4
        Call DrawMod.DrawBlock(g, ux + i, 50, 247, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
        Do Until i >= 300
            Call DrawMod.DrawBlockGradient2(g, ux + i, 51, 2, 51, game.BradatroCol3, game.BradatroCol2)
            i += 35
        Loop
        ' AP and supply consumption are hidden unless recon is full (3).
        HT = Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False)))
        If unitrecon.x = 2 Then HT = "?"
        If unitrecon.x < 2 Then HT = "?"
        tSize = g.MeasureString(HT, game.BradatroFont8b)
        i = CInt(ux + 72 + 0 + 18 - tSize.Width / 2)
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont8b, i, 78, Color.White, False)
        tx += 35
        bitmaphold = BitmapStore.GetBitmap(game.ICONAP1, 0)
        Call DrawMod.DrawSimple(g, bitmaphold, tx, 54)
        Call AddMouse(New Rectangle(tx - 4, 50, 35, 50), "ACTION POINTS", "Neccessary for movement and combat.", 0)
        HT = Trim(Str(game.Data.UnitObj(unr).SupplyConsume))
        If unitrecon.x = 2 Then HT = "?"
        If unitrecon.x < 2 Then HT = "?"
        tSize = g.MeasureString(HT, game.BradatroFont8b)
        i = CInt(ux + 72 + 35 + 18 - tSize.Width / 2)
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont8b, i, 78, Color.White, False)
        tx += 35
        bitmaphold = BitmapStore.GetBitmap(game.ICONSU1, 0)
        Call DrawMod.DrawSimple(g, bitmaphold, tx, 54)
        Call AddMouse(New Rectangle(tx - 4, 50, 35, 50), "SUPPLY CONSUMPTION", "Percentage of supply consumed for optimal functioning.", 0)
        ' GetBreakPercent is quoted in the integrity tooltip as the level below which the unit can
        ' break.
        delta = game.HandyFunctionsObj.GetBreakPercent(unr)
        vy = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)
        x = CInt(game.Data.RuleVar(307))
        ' Integrity is current power over StartPower as a percentage capped at 100; for example
        ' 450 of 600 shows 75. A StartPower of 0 shows 100.
        y = game.Data.UnitObj(unr).StartPower
        'begin code 273 used to be integer
        txtr = CInt((((y * (delta / 100)))))
        'end code 273 used to be integer
        If y = 0 Then
            HT = "100"
        Else
            HT = CStr(Math.Min(100, CInt(((vy) / y * 100)))) 'this shows current integrity % only for the unit given unit power is expressed as %
        End If
        If unitrecon.x = 2 Then HT = "?"
        If unitrecon.x < 2 Then HT = "?"
        tSize = g.MeasureString(HT, game.BradatroFont8b)
        i = CInt(ux + 72 + 70 + 18 - tSize.Width / 2)
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont8b, i, 78, Color.White, False)
        tx += 35
        bitmaphold = BitmapStore.GetBitmap(game.ICONIN1, 0)
        Call DrawMod.DrawSimple(g, bitmaphold, tx, 54)
        Call AddMouse(New Rectangle(tx - 4, 50, 35, 50), "INTEGRITY", "If unit drops below " & Trim(Str(delta)) & "%" & vbCrLf & "it can break.", 0)
        delta = game.HandyFunctionsObj.GetAverageRdn(unr)
        ' At recon 2 readiness, experience and morale are scaled by the same random factor as
        ' troop quantities and clamped to 0-100; entrenchment is clamped to 0-999. Below recon 2
        ' they show a question mark.
        If unitrecon.x = 2 Then
            Call game.HandyFunctionsObj.RandomizeForUnit(unr, delta)
            modz = CSng(unitrecon.y) / CSng(game.Data.RuleVar(56) - game.Data.RuleVar(55))
            e = (1 - modz) * 2
            f = Rnd() * e + modz
            delta = CInt(Int(f * delta))
            If delta < 0 Then delta = 0
            If delta > 100 Then delta = 100
        End If
        ' Str puts a leading space before non-negative numbers, and the centring measures the
        ' string with that space included.
        HT = Str((delta))
        If unitrecon.x < 2 Then HT = "?"
        tSize = g.MeasureString(HT, game.BradatroFont8b)
        i = CInt(ux + 72 + 105 + 18 - tSize.Width / 2)
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont8b, i, 78, Color.White, False)
        tx += 35
        bitmaphold = BitmapStore.GetBitmap(game.ICONRD1, 0)
        Call DrawMod.DrawSimple(g, bitmaphold, tx, 54)
        Call AddMouse(New Rectangle(tx - 4, 50, 35, 50), "READINESS", "Vital for offensive combat.", 0)
        delta = game.HandyFunctionsObj.GetAverageXp(unr)
        If unitrecon.x = 2 Then
            Call game.HandyFunctionsObj.RandomizeForUnit(unr, delta)
            modz = CSng(unitrecon.y) / CSng(game.Data.RuleVar(56) - game.Data.RuleVar(55))
            e = (1 - modz) * 2
            f = Rnd() * e + modz
            delta = CInt(Int(f * delta))
            If delta < 0 Then delta = 0
            If delta > 100 Then delta = 100
        End If
        HT = Str((delta))
        If unitrecon.x < 2 Then HT = "?"
        tSize = g.MeasureString(HT, game.BradatroFont8b)
        i = CInt(ux + 72 + 140 + 18 - tSize.Width / 2)
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont8b, i, 78, Color.White, False)
        tx += 35
        bitmaphold = BitmapStore.GetBitmap(game.ICONEX1, 0)
        Call DrawMod.DrawSimple(g, bitmaphold, tx, 54)
        Call AddMouse(New Rectangle(tx - 4, 50, 35, 50), "EXPERIENCE", "Improves combat stats.", 0)
        delta = game.HandyFunctionsObj.GetAverageMor(unr)
        If unitrecon.x = 2 Then
            Call game.HandyFunctionsObj.RandomizeForUnit(unr, delta)
            modz = CSng(unitrecon.y) / CSng(game.Data.RuleVar(56) - game.Data.RuleVar(55))
            e = (1 - modz) * 2
            f = Rnd() * e + modz
            delta = CInt(Int(f * delta))
            If delta < 0 Then delta = 0
            If delta > 100 Then delta = 100
        End If
        HT = Str((delta))
        If unitrecon.x < 2 Then HT = "?"
        tSize = g.MeasureString(HT, game.BradatroFont8b)
        i = CInt(ux + 72 + 175 + 18 - tSize.Width / 2)
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont8b, i, 78, Color.White, False)
        tx += 35
        bitmaphold = BitmapStore.GetBitmap(game.ICONMO1, 0)
        Call DrawMod.DrawSimple(g, bitmaphold, tx, 54)
        Call AddMouse(New Rectangle(tx - 4, 50, 35, 50), "MORALE", "High morale reduces chance on" & vbCrLf & "unit panicking.", 0)
        delta = game.HandyFunctionsObj.GetAverageEntrench(unr)
        If unitrecon.x = 2 Then
            Call game.HandyFunctionsObj.RandomizeForUnit(unr, delta)
            modz = CSng(unitrecon.y) / CSng(game.Data.RuleVar(56) - game.Data.RuleVar(55))
            e = (1 - modz) * 2
            f = Rnd() * e + modz
            delta = CInt(Int(f * delta))
            If delta < 0 Then delta = 0
            If delta > 999 Then delta = 999
        End If
        HT = Str((delta))
        If unitrecon.x < 2 Then HT = "?"
        tSize = g.MeasureString(HT, game.BradatroFont8b)
        i = CInt(ux + 72 + 210 + 18 - tSize.Width / 2)
        Call DrawMod.DrawTextColouredBradatro(g, HT, game.BradatroFont8b, i, 78, Color.White, False)
        tx += 35
        bitmaphold = BitmapStore.GetBitmap(game.ICONEN1, 0)
        Call DrawMod.DrawSimple(g, bitmaphold, tx, 54)
        Call AddMouse(New Rectangle(tx - 4, 50, 35, 50), "ENTRENCHMENT", "Improves defensive combat stats.", 0)
    End Sub
    ''' <summary>
    ''' Delegate run after popups opened from this panel. It clears the pending hand card and drops
    ''' the card selection when the selected hand index no longer exists; for example cardsel 503
    ''' (index 3) is cleared once HandCardCounter is 2.
    ''' </summary>
    Public Sub PopUpRefresh()
        game.EditObj.HandCard = -1
        If game.EditObj.UnitSelected > -1 Then
            If cardsel >= 500 And cardsel < 700 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCardCounter < cardsel - 500 Then
                    cardsel = -1
                End If
            End If
        End If
        DoRefresh()
    End Sub
    ''' <summary>
    ''' Sub-parts are checked before mouse regions. The first sub-part with a non-empty description
    ''' wins and is shown as a button tip. For regions the first hit sets title and text, and
    ''' TipButton is set only for positive codes, which are the clickable ones. Edges are exclusive
    ''' on both axes.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim c As Integer
        Dim i As Integer
        Dim mouseover As Boolean
        Dim mouseover2 As Boolean
        Dim istippable As Boolean
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                mouseover = x > SubPartX(i) And x < SubPartX(i) + SubPartW(i)
                If mouseover = True Then
                    mouseover2 = y > SubPartY(i) And y < SubPartY(i) + SubPartH(i)
                    If mouseover2 = True Then
                        istippable = SubPartList(i).Descript > ""
                        If istippable = True Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next i
        End If
        For c = 0 To MouseCounter
            mouseover = x > MouseRect(c).X And x < MouseRect(c).X + MouseRect(c).Width
            If mouseover = True Then
                mouseover2 = y > MouseRect(c).Y And y < MouseRect(c).Y + MouseRect(c).Height
                If mouseover2 = True Then
                    If MouseData(c) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(c)
                    game.EditObj.TipText = MouseText(c)
                    Exit Sub
                End If
            End If
        Next c
    End Sub
    ''' <summary>
    ''' Decodes the mouse code under the cursor, then the sub-parts. Every handled branch returns
    ''' with SetFlag(True); a hit on any other sub-part, such as the greyed buttons, returns without
    ''' setting the flag.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim mousecheck As WindowReturnClass
        Dim a As Integer
        Dim playedcard As Integer
        Dim i As Integer, c As Integer
        Dim limit As Integer
        Dim unr As Integer, unr2 As Integer
        Dim checkvalue As Integer
        Dim delta As Integer
        Dim cdialog As System.Windows.Forms.ColorDialog
        Dim webform As System.Windows.Forms.Form
        Dim d As Integer, locnr As Integer
        Dim z As Integer, e As Integer, g As Integer
        Dim CR As CanProduceItemResult
        mousecheck = New WindowReturnClass
        ' No input is taken while a battle timer runs.
        If game.EditObj.BattleTimerActive = True Then Return mousecheck
        For c = 0 To MouseCounter
            ' Only positive codes are clickable; regions with code 0 or -1 exist for tooltips
            ' only.
            If MouseData(c) > 0 Then
                If x > MouseRect(c).X And x < MouseRect(c).X + MouseRect(c).Width Then
                    If y > MouseRect(c).Y And y < MouseRect(c).Y + MouseRect(c).Height Then

                        ' Range order matters: 99000+ codes are also at least 1000 and must be
                        ' tested first. Codes are 99000+ subformation popup, 1000+ unit select,
                        ' 900-998 hand-card popup, 700-899 deck-card select, 500-699 hand-card
                        ' select, 50 officer popup, then the exact codes below.
                        If MouseData(c) >= 99000 Then
                            game.EditObj.SFSelected = MouseData(c) - 99000
                            ' PopupValue 6 with SFSelected opens the subformation popup, and
                            ' PopUpRefresh is registered to rebuild the panel after it closes.
                            DrawMod.TGame.EditObj.PopupValue = 6
                            mousecheck.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf Me.PopUpRefresh
                            mousecheck.SetFlag(True)
                            Return mousecheck

                        ElseIf MouseData(c) >= 1000 Then
                            unr = MouseData(c) - 1000
                            If unr > -1 Then
                                ' Selecting another unit clears TempCoordList and centres the map
                                ' on that unit before the redraw.
                                game.EditObj.UnitSelected = unr
                                game.EditObj.TempCoordList = New CoordList
                                Call game.HandyFunctionsObj.CenterOnXY(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y)
                                mousecheck.AddCommand(4, 12)
                                mousecheck.AddCommand(4, 67)
                                mousecheck.AddCommand(4, 68)
                                mousecheck.AddCommand(4, 9)
                                Call dostuff()
                                mousecheck.SetFlag(True)
                                Return mousecheck
                            End If
                        ElseIf MouseData(c) >= 900 And MouseData(c) < 999 Then
                            ' Code 900 plus a hand index places that hand card in HandCard for
                            ' popup 2.
                            game.EditObj.PopupValue = 2
                            d = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                            game.EditObj.HandCard = game.Data.HistoricalUnitObj(d).HandCard(MouseData(c) - 900)
                            mousecheck.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf Me.PopUpRefresh
                            mousecheck.SetFlag(True)
                            Return mousecheck

                        ElseIf MouseData(c) >= 700 And MouseData(c) < 900 Then
                            ' Card selection only changes cardsel and redraws; OfficerTab then
                            ' draws the new zoomed card and its play button.
                            cardsel = MouseData(c)
                            Call dostuff()
                            mousecheck.SetFlag(True)
                            Return mousecheck

                        ElseIf MouseData(c) >= 500 And MouseData(c) < 700 Then
                            cardsel = MouseData(c)
                            Call dostuff()
                            mousecheck.SetFlag(True)
                            Return mousecheck


                        ElseIf MouseData(c) = 50 Then
                            game.EditObj.PopupValue = 4
                            game.EditObj.HandCard = 0
                            mousecheck.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf Me.PopUpRefresh
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        End If
                        checkvalue = MouseData(c)
                        ' Jump to HQ works for own or allied units or in round 0, and only with no
                        ' order in progress (OrderType 0). An HQ that is off the map (X = -1) is
                        ' located through the unit it is on board.
                        If checkvalue = 1 Then
                            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Or game.Data.Round = 0 Then
                                unr2 = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
                                If unr2 > -1 And game.EditObj.OrderType = 0 Then
                                    If game.Data.UnitObj(unr2).X > -1 Then
                                        game.SelectX = game.Data.UnitObj(unr2).X
                                        game.SelectY = game.Data.UnitObj(unr2).Y
                                    Else
                                        game.SelectX = game.Data.UnitObj(game.Data.UnitObj(unr2).OnBoard).X
                                        game.SelectY = game.Data.UnitObj(game.Data.UnitObj(unr2).OnBoard).Y
                                    End If
                                    game.EditObj.UnitSelected = unr2
                                    Call game.HandyFunctionsObj.SetcornerXY2()
                                    game.EditObj.TempCoordList = New CoordList
                                    mousecheck.AddCommand(4, 12)
                                    mousecheck.AddCommand(4, 67)
                                    mousecheck.AddCommand(4, 68)
                                    mousecheck.AddCommand(4, 9)
                                    Call dostuff()
                                    mousecheck.SetFlag(True)
                                    Return mousecheck
                                End If
                            End If
                        ElseIf checkvalue = 2 Then
                            ' Retreat setting cycles 0, 25, 50, 75 and back to 0, with any other
                            ' value also going to 0; this is shown as 100, 75, 50, 25 percent. It
                            ' is applied to every unit of the current regime sharing the selected
                            ' unit's historical unit.
                            For unr2 = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(unr2).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical And game.Data.UnitObj(unr2).Regime = game.Data.Turn Then
                                    If game.Data.UnitObj(unr2).SODefendPercent = 0 Then
                                        game.Data.UnitObj(unr2).SODefendPercent = 25
                                    ElseIf game.Data.UnitObj(unr2).SODefendPercent = 25 Then
                                        game.Data.UnitObj(unr2).SODefendPercent = 50
                                    ElseIf game.Data.UnitObj(unr2).SODefendPercent = 50 Then
                                        game.Data.UnitObj(unr2).SODefendPercent = 75
                                    Else
                                        game.Data.UnitObj(unr2).SODefendPercent = 0
                                    End If
                                End If
                            Next unr2
                            Call dostuff()
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        ElseIf checkvalue = 3 Then
                            ' Supply request cycles 50, 75, 100 and back to 50, with any other
                            ' value restarting at 50. An HQ changes alone; another unit changes
                            ' together with every current-regime unit sharing its historical unit.
                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                                If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50 Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
                                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75 Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                Else
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
                                End If
                            Else
                                For unr2 = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(unr2).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical And game.Data.UnitObj(unr2).Regime = game.Data.Turn Then
                                        If game.Data.UnitObj(unr2).SOSupReqPercent = 50 Then
                                            game.Data.UnitObj(unr2).SOSupReqPercent = 75
                                        ElseIf game.Data.UnitObj(unr2).SOSupReqPercent = 75 Then
                                            game.Data.UnitObj(unr2).SOSupReqPercent = 100
                                        Else
                                            game.Data.UnitObj(unr2).SOSupReqPercent = 50
                                        End If
                                    End If
                                Next unr2
                            End If
                            Call dostuff()
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        ElseIf checkvalue = 4 Then
                            ' Intercept threshold cycles 75, 50, 25, 100 (do not intercept) and
                            ' back to 75; only own units, or any unit in round 0, with air
                            ' subformations.
                            If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) = True Then
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100
                                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25
                                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50
                                    Else
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75
                                    End If
                                    Call dostuff()
                                    mousecheck.SetFlag(True)
                                    Return mousecheck
                                End If
                            End If
                        ElseIf checkvalue = 6 Then
                            ' Only the selected unit changes. The cycle is 100, 75, 50, 0, then
                            ' back to 100.
                            If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 100 Then
                                game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 75
                            ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 75 Then
                                game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 50
                            ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 50 Then
                                game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 0
                            Else
                                game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 100
                            End If
                            Call dostuff()
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        ElseIf checkvalue = 5 Then
                            ' Opens a colour dialog preset to the HQ's RGB; the colour is stored
                            ' only on OK, but the panel is redrawn either way.
                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                                cdialog = New System.Windows.Forms.ColorDialog
                                cdialog.Color = Color.FromArgb(255, game.Data.UnitObj(game.EditObj.UnitSelected).Red, game.Data.UnitObj(game.EditObj.UnitSelected).Green, game.Data.UnitObj(game.EditObj.UnitSelected).Blue)
                                If cdialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).Blue = cdialog.Color.B
                                    game.Data.UnitObj(game.EditObj.UnitSelected).Green = cdialog.Color.G
                                    game.Data.UnitObj(game.EditObj.UnitSelected).Red = cdialog.Color.R
                                End If
                                Call dostuff()
                                mousecheck.AddCommand(4, 12)
                                mousecheck.SetFlag(True)
                                Return mousecheck
                            End If
                        ElseIf checkvalue = 101 Then
                            ' Tab codes 101-103 map to SubViewMode 0-2.
                            game.EditObj.SetSubViewMode = 0
                            Call dostuff()
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        ElseIf checkvalue = 102 Then
                            game.EditObj.SetSubViewMode = 1
                            Call dostuff()
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        ElseIf checkvalue = 103 Then
                            game.EditObj.SetSubViewMode = 2
                            Call dostuff()
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        End If
                    End If
                End If
            End If
        Next c
        ' Clicks on the replacement lists are passed to them in list-local coordinates.
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        checkvalue = SubPartID(i)
                        If checkvalue = rlistid Then
                            delta = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        ElseIf checkvalue = rlist2id Then
                            delta = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            mousecheck.SetFlag(True)
                            Return mousecheck
                        ElseIf checkvalue = playcardid Then
                            ' Playing the selected hand card takes one of three paths. Cards with
                            ' an AreaSlot run the pre-event and open the area popup (1); cards
                            ' needing a unit run the pre-event and open popup 3; all others are
                            ' played at once by the selected unit.
                            a = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                            game.EditObj.HandCard = game.Data.HistoricalUnitObj(a).HandCard(cardsel - 500)
                            playedcard = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 500)
                            If game.Data.ActionCardObj(playedcard).AreaSlot > -1 Then
                                game.ProcessingObj.PlayCardPreEvent(playedcard)
                                game.EditObj.DoCardSlot = playedcard
                                game.EditObj.AreaSlot = game.Data.ActionCardObj(playedcard).AreaSlot
                                game.EditObj.AreaValue = game.Data.ActionCardObj(playedcard).AreaValue
                                game.EditObj.PopupValue = 1
                                game.EditObj.MyDelegate = AddressOf Me.PopUpRefresh
                                mousecheck.AddCommand(5, 10)
                                mousecheck.SetFlag(True)
                                Return mousecheck
                            ElseIf game.Data.ActionCardObj(playedcard).UnitSelect = True Then
                                game.ProcessingObj.PlayCardPreEvent(playedcard)
                                game.EditObj.PopupValue = 3
                                game.EditObj.MyDelegate = AddressOf Me.PopUpRefresh
                                mousecheck.AddCommand(5, 10)
                                mousecheck.SetFlag(True)
                                Return mousecheck
                            Else
                                ' The regime's message count before playing is kept so that
                                ' messages produced by the card can be detected afterwards.
                                limit = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                game.ProcessingObj.PlayCardByUnit(game.EditObj.UnitSelected, playedcard)
                                game.EditObj.AreaX = -1
                                game.EditObj.AreaSlot = -1
                                game.EditObj.HandCard = -1
                                ' A card can request a game load; then the game is loaded under a
                                ' wait cursor, FormRef is put back afterwards, and command (3, 4)
                                ' is returned.
                                If Len(game.Data.LoadGame) > 0 Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    webform = game.FormRef
                                    game.HandyFunctionsObj.LoadGameNow()
                                    game.FormRef = webform
                                    game.FormRef.Cursor = Cursors.Default
                                    mousecheck.AddCommand(3, 4)
                                    Return mousecheck
                                End If
                                ' After the card, every production line at a current-regime
                                ' location that CanProduceItem now rejects is cancelled with its
                                ' progress reset. z counts them for the message box. Ownership is
                                ' taken from the regime of the location's hex on the selected map.
                                For locnr = 0 To game.Data.LocCounter
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime = game.Data.Turn Then
                                        For e = 0 To 3
                                            If game.Data.LocObj(locnr).Production(e) > -1 Then
                                                CR = game.HandyFunctionsObj.CanProduceItem(locnr, game.Data.Turn, game.Data.LocObj(locnr).Production(e), -1, False, True)
                                                If CR.result = False Then
                                                    z += 1
                                                    game.Data.LocObj(locnr).Production(e) = -1
                                                    game.Data.LocObj(locnr).ProdPointRemainder(e) = 0
                                                    game.Data.LocObj(locnr).ProdPercent(e) = 0
                                                End If
                                            End If
                                        Next e
                                    End If
                                Next locnr
                                If z > 0 Then
                                    g = MsgBox("" & Str((z)) & " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                End If
                                'NEW CENTERING AFTER CARD CLICK
                                game.CornerX = tCornerX
                                ' The corner, selection and map captured by dostuff before the
                                ' card was played are written back.
                                game.CornerY = tCornerY
                                game.SelectX = tSelectX
                                game.SelectY = tSelectY
                                game.EditObj.MapSelected = tSelectMap
                                game.EditObj.TempCoordList = New CoordList
                                game.HandyFunctionsObj.RedimTempValue(9999)
                                ' If the card produced messages, the message popup opens at the
                                ' newest one and PopUpRefresh rebuilds the panel afterwards;
                                ' otherwise the panel is redrawn here and DoCardSlot is cleared.
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > limit Then
                                    game.EditObj.PopupValue = 0
                                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                    game.EditObj.MyDelegate = AddressOf Me.PopUpRefresh
                                    mousecheck.AddCommand(5, 10)
                                    mousecheck.SetFlag(True)
                                    Return mousecheck
                                End If
                                'NEW END
                                Call dostuff()
                                mousecheck.SetFlag(True)
                                game.EditObj.DoCardSlot = -1
                                Return mousecheck
                            End If
                        Else
                            Return mousecheck
                        End If
                    End If
                End If
            Next i
            ' No region or sub-part handled the click, so it is reported as unhandled.
            mousecheck.SetFlag(False)
            Return mousecheck
        Else
            mousecheck.SetFlag(False)
            Return mousecheck
        End If
    End Function

End Class
