' Draws and refreshes a results panel for the battle held in game.TempCombat, and drives that
' battle forward from the keyboard or a timer. dostuff paints the whole picture onto OwnBitmap:
' the round number, an outcome line from GetCombatDescription, regime roundels, and one row per
' unit with a status badge and subformation markers drawn by DrawBlockies using sprites from
' GetSfNrBitmap. The constructor, HandleKeyup, handleTimer and PopUpRefresh each call dostuff
' after the combat state changes, because the bitmap is only repainted there. OK and DETAIL
' buttons exist only after a repaint that saw BattleEnded > 0. When the timer ends a battle, it
' goes on to play any pending action card.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Public Class CombatResultWindowClass2
	Inherits WindowClass
	
	''' <summary>
	''' Subpart id of the OK button, or 0 when none exists. dostuff removes it before each repaint,
	''' and HandleKeyup checks it to decide whether a key stands for an OK click.
	''' </summary>
	Private okid As Integer
	Private tbacknr As Integer
	Private oktextid As Integer
	Private detailid As Integer
	Private noteid As Integer
	Private note2id As Integer
	Private cloudid As Integer
	Private Pic1Id As Integer
	''' <summary>
	''' Removed together with the buttons at the start of every dostuff call whenever it is nonzero.
	''' </summary>
	Private TAid As Integer
	''' <summary>
	''' Time of the last automatic round. handleTimer measures the 250 ms gap from this value.
	''' </summary>
	Private lasttime As Date
	Private FromMessage As Integer
    ''' <summary>
    ''' Set True when a key resolves the rest of the battle. Cleared whenever a key arrives while an
    ''' OK button exists. While True, Space or Escape on an ended battle does not send the close
    ''' command.
    ''' </summary>
    Private ForwardKey As Boolean
    Private LastDrawAfterEnd As Boolean
	
    ''' <summary>
    ''' Window height given to the constructor. It sizes the background and frame, and places the
    ''' separator and the button row near the bottom.
    ''' </summary>
    Dim Hn As Integer
    Public Sub New(ByRef tGame As GameClass, ByVal thn As Integer)
        MyBase.New(tGame, 1010, thn, 8)

        FromMessage = tGame.EditObj.FromMessage
        ' Starting the clock here means the first automatic round waits a full 250 ms after the
        ' window opens.
        lasttime = Now

        Hn = thn

        ' Painted at once so the window has content before any timer tick or key press.
        dostuff()

    End Sub


    ''' <summary>
    ''' Subparts are tested first through their own DescriptInfo, then the mouse regions registered
    ''' on the base window. The first hit that gives text wins.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

        Dim a, counter, counter2 As Integer

        MyBase.HandleToolTip(x, y)

        If SubPartCounter > -1 Then
            counter2 = SubPartCounter
            For a = 0 To counter2
                ' The bounds are exclusive on every edge, so a point exactly on a border counts as
                ' a miss.
                If x > SubPartX(a) And x < SubPartX(a) + SubPartW(a) Then
                    If y > SubPartY(a) And y < SubPartY(a) + SubPartH(a) Then
                        ' Coordinates are passed relative to the subpart's top-left corner.
                        Call SubPartList(a).DescriptInfo(x - SubPartX(a), y - SubPartY(a))

                        ' An empty description does not stop the search, so later subparts and the
                        ' mouse regions still get a chance.
                        If SubPartList(a).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(a).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next a
        End If
        counter2 = MouseCounter
        For counter = 0 To counter2
            If x > MouseRect(counter).X And x < MouseRect(counter).X + MouseRect(counter).Width Then
                If y > MouseRect(counter).Y And y < MouseRect(counter).Y + MouseRect(counter).Height Then
                    ' Title and text are copied for any hit region, but the button-style tip is
                    ' used only when the region's data is positive.
                    If MouseData(counter) > 0 Then game.EditObj.TipButton = True

                    game.EditObj.TipTitle = MouseTitle(counter)
                    game.EditObj.TipText = MouseText(counter)
                    Exit Sub
                End If

            End If
        Next counter


    End Sub
	
	''' <summary>
	''' Builds the headline text from CombatType and BattleEnded. The attacker scan only changes the
	''' wording when the defender held.
	''' </summary>
	Public Function GetCombatDescription() As String
		
		Dim choice As Integer
		Dim counter As Integer
		Dim counter2 As Integer
		Dim temps As String
		
		' choice is 0 when there are no attacker units, 1 when every attacker has retreated or
		' died, and 2 when at least one attacker is still in the fight.
		choice = 0
		For counter = 0 To game.TempCombat.UCounter
			
			If game.TempCombat.UList(counter).Uattacker = 1 Then
				If choice = 0 Then choice = 1
				' One active attacker is enough to lock choice at 2, since later units can only
				' set it from 0 to 1.
				If game.TempCombat.UList(counter).URetreat = 0 And game.TempCombat.UList(counter).UDead = 0 Then choice = 2
			End If
			
		Next counter
		
		temps = ""
		If game.TempCombat.CombatType = 11 Then
			If game.TempCombat.BattleEnded = 0 Then
				temps = "BATTLE ONGOING"
			ElseIf game.TempCombat.BattleEnded = 1 Then 
				temps = "ATTACKER WON"
			ElseIf game.TempCombat.BattleEnded = 2 Then 
				temps = "DEFENDER HELD"
				' Defender held with no attacker left active gives this text. Example: two
				' attackers, one retreated and one dead, gives choice 1, so the text becomes
				' "ATTACK OUT OF AP".
				If choice = 1 Then temps = "ATTACK OUT OF AP"
			ElseIf game.TempCombat.BattleEnded = 3 Then 
				temps = "STANDOFF"
			End If
			
		ElseIf game.TempCombat.CombatType = 1 Or game.TempCombat.CombatType = 2 Or game.TempCombat.CombatType = 10 Or game.TempCombat.CombatType = 9 Then 
			If game.TempCombat.BattleEnded = 0 Then
				temps = "BATTLE ONGOING"
			ElseIf game.TempCombat.BattleEnded = 1 Then 
				temps = "ATTACKER WON"
			ElseIf game.TempCombat.BattleEnded = 2 Then 
				temps = "DEFENDER HELD"
				If choice = 1 Then temps = "ATTACK OUT OF AP"
			ElseIf game.TempCombat.BattleEnded = 3 Then 
				temps = "STANDOFF"
			End If
		ElseIf game.TempCombat.CombatType = 3 Or game.TempCombat.CombatType = 4 Then 
			' For the bombardment, airstrike and recon types, every nonzero outcome maps to the
			' same "END OF" text.
			If game.TempCombat.BattleEnded = 0 Then
				temps = "ATILLERY BOMBARDMENT"
			ElseIf game.TempCombat.BattleEnded = 1 Then 
				temps = "END OF BOMBARDMENT"
			ElseIf game.TempCombat.BattleEnded = 2 Then 
				temps = "END OF BOMBARDMENT"
			ElseIf game.TempCombat.BattleEnded = 3 Then 
				temps = "END OF BOMBARDMENT"
			End If
			
		ElseIf game.TempCombat.CombatType = 5 Or game.TempCombat.CombatType = 6 Then 
			If game.TempCombat.BattleEnded = 0 Then
				temps = "AIRSTRIKE"
			ElseIf game.TempCombat.BattleEnded = 1 Then 
				temps = "END OF AIRSTRIKE"
			ElseIf game.TempCombat.BattleEnded = 2 Then 
				temps = "END OF AIRSTRIKE"
			ElseIf game.TempCombat.BattleEnded = 3 Then 
				temps = "END OF AIRSTRIKE"
			End If
			
		ElseIf game.TempCombat.CombatType = 13 Then 
			If game.TempCombat.BattleEnded = 0 Then
				temps = "AIRRECON"
			ElseIf game.TempCombat.BattleEnded = 1 Then 
				temps = "END OF AIRRECON"
			ElseIf game.TempCombat.BattleEnded = 2 Then 
				temps = "END OF AIRRECON"
			ElseIf game.TempCombat.BattleEnded = 3 Then 
				temps = "END OF AIRRECON"
			End If
		End If
		
		' An unlisted CombatType, or a BattleEnded outside 0 to 3, returns an empty string, and
		' the panel headline is then blank.
		GetCombatDescription = temps
	End Function
	
	''' <summary>
	''' Repaints the whole panel from scratch. It removes the old buttons, redraws the frame and
	''' header, gathers units and subformations per side, tallies individual combatants by state,
	''' draws up to 16 rows, and adds the buttons if the battle is over.
	''' </summary>
	Public Sub dostuff()

        Dim tbitmap As Bitmap
		Dim temps As String
		Dim temp As Integer
		Dim SizeF As SizeF
		Dim numb As Integer
		Dim lowv, lowv2, lowv3, active As Integer
		Dim gr As Graphics
		
		Dim highnr As Integer
		Dim ac1 As Integer
		Dim ac2 As Integer
		Dim counter As Integer
		Dim counter2 As Integer
		Dim counter3 As Integer
		Dim counter4 As Integer
        Dim counter5 As Integer
		Dim problem As Integer
		Dim sfnr As Integer
		Dim sfslot As Integer
		
		Dim temprect As Rectangle
		Dim temprect2 As Rectangle
		
		
		Dim aside As Integer
		Dim yside As Integer
		
		' sfslotvar(side, row, slot) holds subformation numbers, with side 1 for attackers and 0
		' for defenders. Up to 100 rows per side fit, and slots 0 to 7 are used, with -1 marking
		' an empty slot.
		Dim sfslotvar(1, 99, 8) As Integer
		' uslotvar(side, row, slot, state) counts individuals per subformation slot. State 0 is
		' active, 1 is retreated and 2 is killed. Elements start empty and are only raised with
		' +=.
		Dim uslotvar(1, 99, 8, 2)
		
		Dim ucountera As Integer
		Dim ucountery As Integer
		
		
		' uslot holds the unit number for each side and row. uslot2 holds the matching index into
		' TempCombat.UList, which the badge code needs.
		Dim uslot(1, 99)
		Dim uslot2(1, 99)
		
		Dim temp2 As Integer
		Dim temp3 As Integer
		
		Dim xside As Integer
		
		Dim temppoint As Point
        Dim temppic As Bitmap

        Dim dorepeat, sftemp As Integer

        Dim tempmatrix As System.Drawing.Drawing2D.Matrix

        ' Old buttons must be removed before the repaint, or each call would add another OK and
        ' DETAIL pair.
        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
            TAid = 0
        End If


        If detailid > 0 Then
            RemoveSubPart(detailid)
            detailid = 0
        End If

        SizeF = New SizeF

        ' Width 1010 matches the frame drawn below.
        NewBackGroundAndClearAll(1010, Hn)

        gr = Graphics.FromImage(OwnBitmap)


        DrawMod.DrawMessFrame(OwnBitmap, gr, 0, 0, 1010, Hn)

        ' The copy is taken after the frame is drawn but before any combat content, so BackBitmap
        ' holds the bare frame.
        BackBitmap = OwnBitmap.Clone


        tbitmap = BitmapStore.GetBitmap(game.COMBATART2)
        DrawMod.DrawSimple(gr, tbitmap, 180, 10)

        ' Short divider lines at y 105, one on each side of the central header.
        DrawMod.DrawBlock(gr, 249, 105, 140, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)

        DrawMod.DrawBlock(gr, 608, 105, 140, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)


        ' The roundel sprite holds both halves. The attacker uses the left 65x135 area and the
        ' defender the right one, each scaled down to 41x82.
        If game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite > -1 Then
            tbitmap = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite)
            temprect = New Rectangle(0, 0, 65, 135)
            temprect2 = New Rectangle(349, 45, 41, 82)
            DrawMod.DrawSimplePart2(gr, tbitmap, temprect, temprect2)
        End If

        If game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite > -1 Then
            tbitmap = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite)
            temprect = New Rectangle(65, 0, 65, 135)
            temprect2 = New Rectangle(619, 45, 41, 82)
            DrawMod.DrawSimplePart2(gr, tbitmap, temprect, temprect2)
        End If

        tbitmap = BitmapStore.GetBitmap(game.COMBATART1)
        DrawMod.DrawSimple(gr, tbitmap, 362, 0)
        ' The round number is centred on x 502: its left edge is 462 + 40 minus half the measured
        ' width.
        temps = Trim(Str(game.TempCombat.CombatRound))
        SizeF = gr.MeasureString(temps, game.BradatroFont1)

        DrawMod.DrawTextColouredBradatro(gr, temps, game.BradatroFont1, 462 + (40 - SizeF.Width / 2), 40, Color.White)

        temps = GetCombatDescription()
        SizeF = gr.MeasureString(temps, game.BradatroFont4)
        ' Also centred on x 502 (397 + 105), below the round number.
        DrawMod.DrawTextColouredBradatro(gr, temps, game.BradatroFont4, 397 + (105 - SizeF.Width / 2), 75, Color.White)

        ' Both counters start at -1, so after the loop they hold the last row index per side, or
        ' -1 if that side has no units.
        ucountera = -1
        ucountery = -1
        For counter = 0 To game.TempCombat.UCounter

            If game.TempCombat.UList(counter).Uattacker = 1 Then
                ucountera = ucountera + 1
                uslot(1, ucountera) = game.TempCombat.UList(counter).UNr
                uslot2(1, ucountera) = counter

                temp = game.TempCombat.UList(counter).UNr

                ' Slots are preset to -1 so units with fewer subformations leave the remaining
                ' slots empty for the drawing loops.
                For counter2 = 0 To 7
                    sfslotvar(1, ucountera, counter2) = -1
                Next counter2

                ' Only subformation slots 0 to 7 are recorded, so a unit's later subformations are
                ' not shown.
                For counter2 = 0 To System.Math.Min(7, game.Data.UnitObj(temp).SFCount)

                    sfnr = game.Data.UnitObj(temp).SFList(counter2)

                    sfslotvar(1, ucountera, counter2) = sfnr

                Next counter2
            Else
                ucountery = ucountery + 1
                uslot(0, ucountery) = game.TempCombat.UList(counter).UNr
                uslot2(0, ucountery) = counter

                temp = game.TempCombat.UList(counter).UNr

                For counter2 = 0 To 7
                    sfslotvar(0, ucountery, counter2) = -1
                Next counter2

                For counter2 = 0 To System.Math.Min(7, game.Data.UnitObj(temp).SFCount)

                    sfnr = game.Data.UnitObj(temp).SFList(counter2)

                    sfslotvar(0, ucountery, counter2) = sfnr

                Next counter2
            End If

        Next


        ' Each individual combatant is added to the slot of its own unit whose subformation number
        ' matches its ISFNr.
        For counter = 0 To game.TempCombat.ICounter

            ' Killed wins over retreated: any IKilled > 0 gives state 2, whatever IRetreated is.
            If game.TempCombat.IList(counter).IRetreated = 0 And game.TempCombat.IList(counter).IKilled = 0 Then
                active = 0
            ElseIf game.TempCombat.IList(counter).IRetreated > 0 And game.TempCombat.IList(counter).IKilled = 0 Then 
                active = 1
            ElseIf game.TempCombat.IList(counter).IKilled > 0 Then 
                active = 2
            End If

            aside = game.TempCombat.IList(counter).IAttacker

            ' The row count is chosen by side. IAttacker is used directly as the first array
            ' index, so it must be 0 or 1.
            If aside = 0 Then temp3 = ucountery
            If aside = 1 Then temp3 = ucountera


            For counter3 = 0 To temp3
                If uslot(aside, counter3) = game.TempCombat.IList(counter).IUnr Then
                    For counter2 = 0 To 7
                        ' If one subformation number sits in two slots of the same unit, both
                        ' slots receive the count.
                        If sfslotvar(aside, counter3, counter2) = game.TempCombat.IList(counter).ISFNr Then
                            uslotvar(aside, counter3, counter2, active) += 1
                        End If
                    Next counter2
                End If
            Next counter3
        Next counter

        ' Despite its name, xside is the y coordinate of the current row. It starts at 92 and
        ' grows by 37 before each row, so row 0 is at y 129 and row 1 at 166.
        xside = 92

        ' Rows run to the larger side's count, capped at 16. Example: 3 attackers and 5 defenders
        ' give rows 0 to 4, with the attacker columns blank in rows 3 and 4.
        For counter = 0 To System.Math.Min(15, System.Math.Max(ucountery, ucountera))

            xside += 37

            ' On the attacker side, aside is used as an x coordinate: the unit counter goes at x
            ' 80 and the 69-wide badge at x 10.
            If counter <= ucountera Then

                aside = 80

                tbitmap = game.CustomBitmapObj.DrawUnit(uslot(1, counter), False)
                DrawMod.DrawSimple(gr, tbitmap, aside, xside)

                aside = 10

                ' The order of these tests decides the badge: retreat mode 1, then modes 2 to 4,
                ' then an unbroken unit in mode 5, then broken, then an ended battle, and
                ' otherwise neutral grey.
                If game.TempCombat.UList(uslot2(1, counter)).URetreat > 0 And game.TempCombat.UList(uslot2(1, counter)).URetreatMode = 1 Then
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(0, 255, 255, 0), Color.FromArgb(155, 255, 255, 0))

                    temps = "RETREAT"
                    SizeF = gr.MeasureString(temps, game.BradatroFont5)
                    ' Badge text is right-aligned so it ends at x 75, just left of the unit
                    ' counter.
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, 75 - SizeF.Width, xside + 12, Color.FromArgb(255, 75, 75, 0))

                ElseIf game.TempCombat.UList(uslot2(1, counter)).URetreat > 0 And game.TempCombat.UList(uslot2(1, counter)).URetreatMode >= 2 And game.TempCombat.UList(uslot2(1, counter)).URetreatMode < 5 Then 
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(155, 0, 0, 0))

                    temps = "0 AP"
                    SizeF = gr.MeasureString(temps, game.BradatroFont5)
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, 75 - SizeF.Width, xside + 12, Color.FromArgb(255, 98, 98, 98))

                ElseIf Not game.TempCombat.UList(uslot2(1, counter)).UBreaks And game.TempCombat.UList(uslot2(1, counter)).URetreat > 0 And game.TempCombat.UList(uslot2(1, counter)).URetreatMode = 5 Then 
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(0, 255, 128, 0), Color.FromArgb(155, 255, 128, 0))

                    temps = "PANICKED"
                    SizeF = gr.MeasureString(temps, game.BradatroFont5)
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, 75 - SizeF.Width, xside + 12, Color.FromArgb(255, 75, 50, 0))

                ElseIf game.TempCombat.UList(uslot2(1, counter)).UBreaks Then 
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(0, 255, 0, 0), Color.FromArgb(155, 255, 0, 0))

                    temps = "BROKEN"
                    SizeF = gr.MeasureString(temps, game.BradatroFont5)
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, 75 - SizeF.Width, xside + 12, Color.FromArgb(255, 55, 0, 0))

                ElseIf game.TempCombat.UList(uslot2(1, counter)).UBreaks And game.TempCombat.UList(uslot2(1, counter)).URetreatMode = 5 Then 
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(0, 175, 0, 0), Color.FromArgb(155, 175, 0, 0))

                    temps = "BROKEN"
                    SizeF = gr.MeasureString(temps, game.BradatroFont5)
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, 75 - SizeF.Width, xside + 12, Color.FromArgb(255, 55, 0, 0))


                ElseIf game.TempCombat.BattleEnded > 0 Then 
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(0, 0, 255, 0), Color.FromArgb(155, 0, 255, 0))
                    If game.TempCombat.BattleEnded > 0 Then
                        ' Shows the unit's lowest AP from GetLowestAp. While the battle runs, the
                        ' AP spent in this battle is subtracted. Example: lowest 20 and 6 spent
                        ' shows "14AP".
                        temps = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(uslot2(1, counter)).UNr, False))) + "AP"
                    Else
                        temps = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(uslot2(1, counter)).UNr, False) - game.TempCombat.UList(uslot2(1, counter)).UApSpend)) + "AP"
                    End If
                    SizeF = gr.MeasureString(temps, game.BradatroFont5)
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, 75 - SizeF.Width, xside + 12, Color.FromArgb(155, 0, 100, 0))
                Else
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(0, 128, 128, 128), Color.FromArgb(155, 148, 148, 148))

                    If game.TempCombat.BattleEnded > 0 Then
                        temps = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(uslot2(1, counter)).UNr, False))) + "AP"
                    Else
                        temps = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(uslot2(1, counter)).UNr, False) - game.TempCombat.UList(uslot2(1, counter)).UApSpend)) + "AP"
                    End If
                    SizeF = gr.MeasureString(temps, game.BradatroFont5)
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, 75 - SizeF.Width, xside + 12, Color.FromArgb(155, 200, 200, 200))
                End If


                ' The first attacker panel shows losses: retreated counts in white and killed
                ' counts in red. Markers run leftward from x 281, 23 px apart, and only slots with
                ' losses take space.
                aside = 281

                DrawMod.DrawBlock(gr, 119, xside, 187, 36, 0, 0, 0, 100)


                For counter2 = 0 To 7
                    If sfslotvar(1, counter, counter2) > -1 Then

                        sfnr = sfslotvar(1, counter, counter2)

                        ' active is reused here for the retreated count and problem for the killed
                        ' count.
                        active = uslotvar(1, counter, counter2, 1)
                        problem = uslotvar(1, counter, counter2, 2)

                        ac1 = GetSfNrBitmap(sfnr, 1)


                        If active + problem > 0 Then

                            If active + problem > 0 Then
                                tbitmap = BitmapStore.GetBitmap(ac1)
                                DrawMod.DrawSimple(gr, tbitmap, aside - 10, xside)
                            End If

                            If active + problem > 0 Then DrawBlockies(active, problem, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), gr, aside + 2, xside + 25)

                            aside -= 23

                        End If

                    End If
                Next counter2
                ' The second panel runs leftward from x 471 and shows only the still-active count
                ' of each slot, in white.
                aside = 471

                DrawMod.DrawBlock(gr, 307, xside, 195, 36, 0, 0, 0, 50)
                For counter2 = 0 To 7
                    If sfslotvar(1, counter, counter2) > -1 Then

                        sfnr = sfslotvar(1, counter, counter2)
                        active = uslotvar(1, counter, counter2, 0)
                        ac1 = GetSfNrBitmap(sfnr, 1)

                        If active > 0 Then

                            If active > 0 Then
                                tbitmap = BitmapStore.GetBitmap(ac1)
                                DrawMod.DrawSimple(gr, tbitmap, aside - 10, xside)
                            End If

                            If active > 0 Then DrawBlockies(active, 0, Color.White, Color.White, gr, aside + 2, xside + 25)

                            aside -= 23

                        End If

                    End If
                Next counter2

            End If

            ' The defender row mirrors the attacker row: the counter is at x 890, the badge at x
            ' 928 with its gradient reversed, and the text left-aligned at aside + 5.
            If counter <= ucountery Then

                aside = 890

                tbitmap = game.CustomBitmapObj.DrawUnit(uslot(0, counter), False)
                DrawMod.DrawSimple(gr, tbitmap, aside, xside)


                aside = 928
                If game.TempCombat.UList(uslot2(0, counter)).URetreat > 0 And game.TempCombat.UList(uslot2(0, counter)).URetreatMode = 1 Then
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(155, 255, 255, 0), Color.FromArgb(0, 255, 255, 0))

                    temps = "RETREAT"
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, aside + 5, xside + 12, Color.FromArgb(255, 75, 75, 0))

                ElseIf game.TempCombat.UList(uslot2(0, counter)).URetreat > 0 And game.TempCombat.UList(uslot2(0, counter)).URetreatMode >= 2 And game.TempCombat.UList(uslot2(0, counter)).URetreatMode < 5 Then
                    ' On the defender side, the zero-AP, ended and neutral badges are gradients
                    ' only, with no text.
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(155, 0, 0, 0), Color.FromArgb(0, 0, 0, 0))
                ElseIf Not game.TempCombat.UList(uslot2(0, counter)).UBreaks And game.TempCombat.UList(uslot2(0, counter)).URetreat > 0 And game.TempCombat.UList(uslot2(0, counter)).URetreatMode = 5 Then
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(155, 255, 128, 0), Color.FromArgb(0, 255, 128, 0))

                    temps = "PANICKED"
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, aside + 5, xside + 12, Color.FromArgb(255, 75, 50, 0))
                ElseIf game.TempCombat.UList(uslot2(0, counter)).UBreaks Then
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(155, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))

                    temps = "BROKEN"
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, aside + 5, xside + 12, Color.FromArgb(255, 55, 0, 0))
                ElseIf game.TempCombat.UList(uslot2(0, counter)).UBreaks And game.TempCombat.UList(uslot2(0, counter)).URetreatMode = 5 Then
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(155, 175, 0, 0), Color.FromArgb(0, 175, 0, 0))

                    temps = "BROKEN"
                    DrawMod.DrawTextColoured(gr, temps, game.BradatroFont5, aside + 5, xside + 12, Color.FromArgb(255, 55, 0, 0))

                ElseIf game.TempCombat.BattleEnded > 0 Then
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(155, 0, 255, 0), Color.FromArgb(0, 0, 255, 0))
                Else
                    DrawMod.DrawBlockGradient(gr, aside, xside, 69, 37, Color.FromArgb(155, 128, 128, 128), Color.FromArgb(0, 128, 128, 128))
                End If

                ' The defender loss panel starts at x 695 and advances rightward by 23 px for each
                ' slot with losses.
                aside = 700

                DrawMod.DrawBlock(gr, aside - 2, xside, 190, 36, 0, 0, 0, 100)
                aside = 695

                For counter2 = 0 To 7
                    If sfslotvar(0, counter, counter2) > -1 Then

                        sfnr = sfslotvar(0, counter, counter2)
                        active = uslotvar(0, counter, counter2, 1)
                        problem = uslotvar(0, counter, counter2, 2)
                        ' Side 0 selects the defender regime when choosing the subformation
                        ' sprite.
                        ac1 = GetSfNrBitmap(sfnr, 0)

                        tempmatrix = New System.Drawing.Drawing2D.Matrix()
                        tempmatrix.Scale(-1, 1) 'tel dat die X coordinaten van -1 maal gedaan worden op het canvas, dus gespiegeld
                        ' Together the two steps map x to 2*aside + 42 - x, a reflection about
                        ' aside + 21, so the symbol stays in about the same place but faces the
                        ' other way.
                        tempmatrix.Translate(-(2 * aside + 42), 0)

                        If active + problem > 0 Then
                            gr.Transform = tempmatrix
                            If active + problem > 0 Then
                                tbitmap = BitmapStore.GetBitmap(ac1)
                                DrawMod.DrawSimple(gr, tbitmap, aside, xside)
                            End If

                            ' The transform is reset before the counts are drawn, so the numbers
                            ' and blocks are not mirrored.
                            gr.ResetTransform()

                            If active + problem > 0 Then DrawBlockies(active, problem, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), gr, aside + 10, xside + 25)


                            aside += 23

                        End If

                    End If
                Next counter2
                aside = 510

                DrawMod.DrawBlock(gr, aside - 7, xside, 194, 36, 0, 0, 0, 50)
                For counter2 = 0 To 7
                    If sfslotvar(0, counter, counter2) > -1 Then

                        sfnr = sfslotvar(0, counter, counter2)
                        active = uslotvar(0, counter, counter2, 0)
                        ac1 = GetSfNrBitmap(sfnr, 0)

                        tempmatrix = New System.Drawing.Drawing2D.Matrix()
                        tempmatrix.Scale(-1, 1) 'tel dat die X coordinaten van -1 maal gedaan worden op het canvas, dus gespiegeld
                        ' Here the reflection is about aside + 17.5, because the offset is 35.
                        tempmatrix.Translate(-(2 * aside + 35), 0)

                        If active > 0 Then
                            gr.Transform = tempmatrix

                            If active > 0 Then
                                tbitmap = BitmapStore.GetBitmap(ac1)
                                DrawMod.DrawSimple(gr, tbitmap, aside, xside)
                            End If

                            gr.ResetTransform()

                            If active > 0 Then DrawBlockies(active, 0, Color.White, Color.White, gr, aside + 2, xside + 25)


                            aside += 23

                        End If

                    End If
                Next counter2

            End If

        Next


        ' Separator at Hn - 50, just above the button row.
        DrawMod.DrawBlock(gr, 335, Hn - 50, 350, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        gr.Dispose()


        ' Buttons appear only after the battle has ended. Before that, the battle advances only
        ' through the timer or Space and Escape.
        If game.TempCombat.BattleEnded > 0 Then

            ' OK sits at x 520 and DETAIL at x 400, both at Hn - 40 and 100x20 in size. Their ids
            ' are kept so that clicks and keys can recognise them.
            okid = AddSubPart(New TextButtonPartClass("OK", 100, "Click to return to main screen." & vbCrLf & "Or press any key instead.", OwnBitmap, 520, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True), 520, Hn - 40, 100, 20, 1)
            detailid = AddSubPart(New TextButtonPartClass("DETAIL", 100, "Click to get deepest detail level.", OwnBitmap, 400, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True), 400, Hn - 40, 100, 20, 1)

        End If

    End Sub

    ''' <summary>
    ''' Draws two quantities at (x, y), col1 for qty1 and col2 for qty2. With CombatNumbers on they
    ''' appear as boxed numbers; otherwise they appear as a compact tally of blocks.
    ''' </summary>
    Public Sub DrawBlockies(ByVal qty1 As Integer, ByVal qty2 As Integer, ByVal col1 As Color, ByVal col2 As Color, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer)

        'col1 = een speler
        'col2 = de andere

        Dim tempstring As String
        Dim counter As Integer
        Dim secondOffset As Integer
        Dim widthsum As Integer
        Dim centreOffset As Integer

        If game.EditObj.CombatNumbers = True Then

            Dim SizeF As SizeF

            SizeF = New SizeF

            'numbers
            secondOffset = 0

            If qty1 > 0 Then
                tempstring = Trim(Str(qty1))
                SizeF = g.MeasureString(tempstring, game.BradatroFont11)

                ' Only nonzero quantities add to the width, because zero values are not drawn.
                widthsum += SizeF.Width
            End If

            If qty2 > 0 Then
                tempstring = Trim(Str(qty2))
                SizeF = g.MeasureString(tempstring, game.BradatroFont11)

                widthsum += SizeF.Width
            End If

            ' Centres the numbers within a 20 px space. Example: two numbers 8 px wide each give a
            ' sum of 16 and an offset of (20 - 16) / 2 = 2.
            If widthsum < 20 Then centreOffset = (20 - widthsum) / 2

            x += centreOffset


            If qty1 > 0 Then
                tempstring = Trim(Str(qty1))
                SizeF = g.MeasureString(tempstring, game.BradatroFont11)
                DrawMod.DrawTextColouredBradatro(g, tempstring, game.BradatroFont11, x, y, col1)
                DrawMod.DrawRectangle(g, x - 1, y - 1, SizeF.Width + 1, SizeF.Height + 0, col1.R, col1.G, col1.B, col1.A)
                ' The second number starts 2 px after the first one's measured width. When qty1 is
                ' zero, it starts at the centred x.
                secondOffset += 2 + SizeF.Width
            End If


            If qty2 > 0 Then
                tempstring = Trim(Str(qty2))
                SizeF = g.MeasureString(tempstring, game.BradatroFont11)
                DrawMod.DrawTextColouredBradatro(g, tempstring, game.BradatroFont11, x + secondOffset, y, col2)
                DrawMod.DrawRectangle(g, x + secondOffset - 1, y - 1, SizeF.Width + 1, SizeF.Height + 0, col2.R, col2.G, col2.B, col2.A)
            End If
        Else


            ' aslot holds each tally item's size (50, 10 or 1). slot holds its owner: 1 for qty1,
            ' 2 for qty2, and 3 for a shared 10 made of five from each.
            Dim aslot(99), slot(99) As Integer
            Dim problem As Integer
            Dim allslot As Integer
            Dim qty As Integer
            Dim ac1, ac2, counter3 As Integer

            Dim xsize, ysize, x2, y2 As Integer

            allslot = -1

            ' Capping at 100 bounds the number of tally items. 99 breaks into one 50, four 10s and
            ' nine 1s, so two sides stay well within the 100-entry arrays.
            If qty1 >= 100 Then qty1 = 100
            If qty2 >= 100 Then qty2 = 100

            ' Greedy breakdown, largest unit first, with qty1 taken before qty2 at each size.
            ' Example: 57 and 13 give 50(1) and 10(2), then seven singles for side 1 and three for
            ' side 2, because 7 and 3 cannot form the 5 + 5 pair.
            Do While qty1 > 0 Or qty2 > 0

                If qty1 >= 50 Then
                    allslot += 1
                    aslot(allslot) = 50
                    slot(allslot) = 1
                    qty1 -= 50
                ElseIf qty2 >= 50 Then 
                    allslot += 1
                    aslot(allslot) = 50
                    slot(allslot) = 2
                    qty2 -= 50
                ElseIf qty1 >= 10 Then 
                    allslot += 1
                    aslot(allslot) = 10
                    slot(allslot) = 1
                    qty1 -= 10
                ElseIf qty2 >= 10 Then 
                    allslot += 1
                    aslot(allslot) = 10
                    slot(allslot) = 2
                    qty2 -= 10

                ElseIf qty1 >= 5 And qty2 >= 5 Then 
                    allslot += 1
                    aslot(allslot) = 10
                    slot(allslot) = 3
                    qty1 -= 5
                    qty2 -= 5

                ElseIf qty1 >= 1 Then 
                    allslot += 1
                    aslot(allslot) = 1
                    slot(allslot) = 1
                    qty1 -= 1
                ElseIf qty2 >= 1 Then 
                    allslot += 1
                    aslot(allslot) = 1
                    slot(allslot) = 2
                    qty2 -= 1
                End If

            Loop

            x2 = 0
            y2 = 0

            ysize = 0
            problem = -1
            ac2 = 0
            ' Three passes draw all 50s, then all 10s, then all singles, so the larger blocks
            ' always lead.
            For counter3 = 0 To 2
                For ac1 = 0 To allslot
                    If (aslot(ac1) = 50 And counter3 = 0) Or (aslot(ac1) = 10 And counter3 = 1) Or (aslot(ac1) = 1 And counter3 = 2) Then

                        If aslot(ac1) = 50 Then

                            ' A 50 is a 5x4 block that advances x by 6. A 10 is 2x4 and advances
                            ' by 3, and a shared 10 splits those 2 px into one column of each
                            ' colour.
                            If slot(ac1) = 1 Then DrawMod.DrawBlock(g, x + x2, y + y2, 5, 4, col1.R, col1.G, col1.B, col1.A)
                            If slot(ac1) = 2 Then DrawMod.DrawBlock(g, x + x2, y + y2, 5, 4, col2.R, col2.G, col2.B, col2.A)

                            x2 += 6
                            ysize = y2 + 5
                        End If

                        If aslot(ac1) = 10 Then

                            If slot(ac1) = 1 Then DrawMod.DrawBlock(g, x + x2, y + y2, 2, 4, col1.R, col1.G, col1.B, col1.A)
                            If slot(ac1) = 2 Then DrawMod.DrawBlock(g, x + x2, y + y2, 2, 4, col2.R, col2.G, col2.B, col2.A)
                            If slot(ac1) = 3 Then
                                DrawMod.DrawBlock(g, x + x2, y + y2, 1, 4, col1.R, col1.G, col1.B, col1.A)
                                DrawMod.DrawBlock(g, x + x2 + 1, y + y2, 1, 4, col2.R, col2.G, col2.B, col2.A)

                            End If

                            x2 += 3
                            ysize = y2 + 5
                        End If

                        If aslot(ac1) = 1 Then

                            ' The first single drawn, while still on the top line after larger
                            ' blocks, moves to a new line below them.
                            If y2 = 0 And ac2 = 0 And x2 > 0 Then
                                y2 = ysize
                                x2 = 0
                            End If
                            ac2 += 1
                            If slot(ac1) = 1 Then DrawMod.DrawBlock(g, x + x2, y + y2, 2, 2, col1.R, col1.G, col1.B, col1.A)
                            If slot(ac1) = 2 Then DrawMod.DrawBlock(g, x + x2, y + y2, 2, 2, col2.R, col2.G, col2.B, col2.A)

                            ' problem keeps the x where the singles began, so later wraps line the
                            ' singles up under that column.
                            If problem = -1 Then problem = x2

                            x2 += 3
                            ysize = y2 + 3
                        End If

                        ' Wraps once x passes 15. Example: 50-blocks at x 0, 6 and 12 push x to
                        ' 18, so at most three fit on a line.
                        If x2 > 15 Then
                            x2 = 0
                            y2 = ysize
                            If problem <> -1 Then x2 = problem
                        End If
                    End If

                Next ac1
            Next counter3
        End If

    End Sub

    ''' <summary>
    ''' Returns the symbol sprite id for a subformation. It defaults to its type's SymbolSprite2ID
    ''' and is replaced by an extra variant when the graphic code set for the side's regime, or else
    ''' for the subformation's people, matches.
    ''' </summary>
    Public Function GetSfNrBitmap(ByVal sfnr As Integer, ByVal att As Integer) As Integer


        Dim type As Integer
        Dim type2 As Integer
        Dim regimenr As Integer
        Dim counter, counter2 As Integer
        Dim graphicmode As Boolean

        type = game.Data.SFObj(sfnr).Type

        type2 = game.Data.SFTypeObj(type).SymbolSprite2ID

        regimenr = -1
        ' att 0 means the defender and 1 the attacker. Any other value leaves regimenr at -1 and
        ' returns the default sprite.
        If att = 0 Then regimenr = game.TempCombat.DefenderRegime
        If att = 1 Then regimenr = game.TempCombat.AttackerRegime

        If regimenr > -1 Then

            ' A regime code takes priority: when the regime sets one, the people code is never
            ' checked, even if no extra entry matches.
            If game.Data.RegimeObj(regimenr).ExtraGraphicUse > -1 Then

                For counter = 0 To game.Data.SFTypeObj(type).ExtraCounter
                    ' When several extra entries share the code, the last one in the list wins.
                    If game.Data.SFTypeObj(type).ExtraCode(counter) = game.Data.RegimeObj(regimenr).ExtraGraphicUse Then type2 = game.Data.SFTypeObj(type).ExtraSymbolSprite2ID(counter)
                Next counter

            ElseIf game.Data.PeopleObj(game.Data.SFObj(sfnr).People).ExtraGraphicUse > -1 Then

                For counter = 0 To game.Data.SFTypeObj(type).ExtraCounter
                    If game.Data.SFTypeObj(type).ExtraCode(counter) = game.Data.PeopleObj(game.Data.SFObj(sfnr).People).ExtraGraphicUse Then type2 = game.Data.SFTypeObj(type).ExtraSymbolSprite2ID(counter)
                Next counter

            End If

        End If

        GetSfNrBitmap = type2


    End Function

    ''' <summary>
    ''' Any key counts as an OK click once the button exists. Space and Escape either close an ended
    ''' battle or resolve the rest of an ongoing one in a single step.
    ''' </summary>
    Public Overrides Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass

        Dim temp As WindowReturnClass = New WindowReturnClass

        Try


            If nr > 0 And okid > 0 Then
                ForwardKey = False
                ' The simulated click lands one pixel inside OK's top-left corner, which passes
                ' the exclusive bounds test in HandleMouseClick.
                temp = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
                temp.SetFlag(True)
            End If

            If nr = Keys.Escape Or nr = Keys.Space Then
                If game.TempCombat.BattleEnded > 0 Then
                    If Not ForwardKey Then
                        ' Clears the pending order and target state before returning command (3,
                        ' 11).
                        game.EditObj.TempCoordList.DeActivate()
                        game.EditObj.CombatOneSentence = ""
                        game.EditObj.OrderType = 0
                        game.EditObj.TargetX = -1
                        game.EditObj.TargetY = -1
                        game.EditObj.OrderBombMode = 0

                        temp.AddCommand(3, 11)
                        temp.SetFlag(True)
                        Return temp
                    End If
                Else
                    If nr = Keys.Space Or nr = Keys.Escape Then
                        ' DoBattle followed by EndBattle settles the battle at once. The repaint
                        ' then shows the final state and adds the OK and DETAIL buttons.
                        game.TempCombat.DoBattle()
                        game.TempCombat.EndBattle()
                        ' Set so that a later Space or Escape in the ended state does not also
                        ' send the close command unless an OK button was seen first.
                        ForwardKey = True
                        dostuff()

                        temp.SetFlag(True)
                    End If
                End If
            End If

        Catch

        End Try

        Return temp

    End Function

    ''' <summary>
    ''' Routes clicks on the two buttons. A click anywhere else returns with the flag False.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim a As Integer
        Dim counter As Integer
        Dim counter2 As Integer
        Dim temp As WindowReturnClass = New WindowReturnClass

        If SubPartCounter > -1 Then
            counter2 = SubPartCounter
            For a = 0 To counter2
                If x > SubPartX(a) And x < SubPartX(a) + SubPartW(a) Then
                    If y > SubPartY(a) And y < SubPartY(a) + SubPartH(a) Then
                        counter = SubPartID(a)

                        ' DETAIL sets popup value 8 and asks for command (5, 14).
                        If counter = detailid Then
                            game.EditObj.PopupValue = 8
                            temp.AddCommand(5, 14)
                            temp.SetFlag(True)
                            Return temp


                        ElseIf counter = okid Then

                            ' OK clears the pending order and target state, stops the event sound
                            ' and returns command (6, 0).
                            game.EditObj.TempCoordList.DeActivate()
                            game.EditObj.CombatOneSentence = ""
                            game.EditObj.OrderType = 0
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1
                            SoundMod.STopEventWave()
                            temp.AddCommand(6, 0)
                            temp.SetFlag(True)
                            Return temp
                        End If

                    End If
                End If
            Next a
            temp.SetFlag(False)
            Return temp

        Else
            temp.SetFlag(False)
            Return temp

        End If

    End Function

    ''' <summary>
    ''' Runs automatic combat. Once the battle ends, it continues any pending action card by opening
    ''' the popup that card needs or playing it directly.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass

        Dim takelink As Integer
        Dim countdown As Integer
        Dim an As Boolean
        Dim crap As Integer
        Dim counter As Integer
        Dim na As Integer
        Dim counter2 As Integer
        Dim counter3 As Integer
        Dim counter4 As Integer
        Dim firstnr As Integer
        Dim problem As Integer
        Dim lista As Integer
        Dim sfnr As Integer
        Dim temps As String
        Dim HandOK As Boolean
        Dim sfslot As Integer
        Dim ac1 As Integer
        Dim ac2 As Integer
        Dim ac3 As Integer
        Dim tr As Integer
        Dim probs As Integer
        Dim counter5 As Integer
        Dim x, y As Integer
        Dim targetx, targety, amount As Integer
        Dim tbitmap As Bitmap
        Dim trect1, trect2 As Rectangle
        Dim checkstart As Integer
        Dim checknr, haveap, haveap2 As Integer
        Dim repcounterstart As Integer
        Dim n As Integer
        Dim lasttemp As Integer
        Dim tform As Form
        Dim CResult As CanProduceItemResult
        Dim temp As WindowReturnClass = New WindowReturnClass

        If game.EditObj.CombatSim = False Then
            ' Automatic rounds happen only outside combat simulation, while the battle is ongoing
            ' and auto combat is enabled.
            If game.TempCombat.BattleEnded = 0 And game.Data.AutoCombat Then

                Dim CurrentTime As Date

                CurrentTime = Now

                Dim diff As TimeSpan = CurrentTime.Subtract(lasttime)

                ' Only the seconds and milliseconds parts of the gap are summed. Example: a 0.3 s
                ' gap gives 300, which is more than 250, so a round runs.
                If diff.Milliseconds + diff.Seconds * 1000 > 250 Then

                    ' One round per tick, followed by a repaint and a clock restart, so rounds
                    ' come at least 250 ms apart.
                    game.TempCombat.DoRound()
                    dostuff()

                    lasttime = Now()

                    temp.SetFlag(True)
                    If game.TempCombat.BattleEnded > 0 Then
                        ' EndBattle runs after the repaint above, but that repaint already saw
                        ' BattleEnded and added the buttons.
                        game.TempCombat.EndBattle()
                        If game.EditObj.DoCardSlot > -1 Then

                            ' A card that needs an area choice runs its pre-event, copies its area
                            ' slot and value, and opens popup 1. PopUpRefresh is registered as the
                            ' delegate that clears the area fields and repaints.
                            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then

                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)

                                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                                game.EditObj.PopupValue = 1

                                temp.AddCommand(5, 10)

                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                temp.SetFlag(True)

                                Return temp

                            ElseIf game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect Then

                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)

                                game.EditObj.PopupValue = 3
                                temp.AddCommand(5, 10)
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                temp.SetFlag(True)

                                Return temp

                            Else
                                ' The message count is saved before the card is played, so new
                                ' messages from the card can be detected afterwards.
                                lasttemp = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)

                                ' If playing the card set a game to load, the load runs under a
                                ' wait cursor, FormRef is saved and put back around it, and
                                ' command (3, 4) is returned.
                                If Len(game.Data.LoadGame) > 0 Then

                                    game.FormRef.Cursor = System.Windows.Forms.Cursors.WaitCursor
                                    tform = game.FormRef
                                    game.HandyFunctionsObj.LoadGameNow()

                                    game.FormRef = tform
                                    game.FormRef.Cursor = System.Windows.Forms.Cursors.Default

                                    temp.AddCommand(3, 4)
                                    Return temp

                                Else


                                    problem = 0

                                    ' Every location on the selected map owned by the current
                                    ' turn's regime has its four production slots rechecked with
                                    ' CanProduceItem.
                                    For counter = 0 To game.Data.LocCounter

                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(counter).X, game.Data.LocObj(counter).Y).Regime = game.Data.Turn Then

                                            For counter2 = 0 To 3
                                                If game.Data.LocObj(counter).Production(counter2) > -1 Then

                                                    CResult = game.HandyFunctionsObj.CanProduceItem(counter, game.Data.Turn, game.Data.LocObj(counter).Production(counter2), -1, False, True)

                                                    If CResult.result = False Then
                                                        problem += 1

                                                        ' A slot that fails the check is cleared together
                                                        ' with its point remainder and percent progress, and
                                                        ' counted.
                                                        game.Data.LocObj(counter).Production(counter2) = -1
                                                        game.Data.LocObj(counter).ProdPointRemainder(counter2) = 0
                                                        game.Data.LocObj(counter).ProdPercent(counter2) = 0


                                                    End If

                                                End If
                                            Next counter2

                                        End If

                                    Next counter

                                    If problem > 0 Then
                                        MsgBox(Str(problem) & " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                                    End If

                                    ' If the card added messages, popup 0 is opened starting from
                                    ' the new message counter.
                                    If game.Data.RegimeObj(game.Data.Turn).MessCounter > lasttemp Then

                                        game.EditObj.PopupValue = 0
                                        game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                        temp.AddCommand(5, 10)


                                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                        temp.SetFlag(True)

                                        Return temp

                                    End If


                                End If

                            End If
                        End If

                    End If

                    ' Reached after any automatic round, with the flag already set True by the
                    ' repaint above.
                    Return temp

                End If

            End If

        End If

        temp.SetFlag(False)
        Return temp

    End Function

    ''' <summary>
    ''' Called as the popup delegate. It resets every area selection field to -1 and repaints the
    ''' panel, because the popup may have changed the combat state.
    ''' </summary>
    Public Sub PopUpRefresh()

        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1

        dostuff()

    End Sub

End Class
