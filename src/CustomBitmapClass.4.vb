' Composites one small unit counter, either onto a caller-supplied Graphics at (tx, ty) or onto
' the class's shared tmpbmp2b bitmap, which is then returned. The layers go in a fixed order: a
' background tinted from people or regime colours (brighter when the unit takes part in the
' current order), an HQ colour strip, an optional national icon, the unit's dominant symbol or its
' HQ sprite, and finally a power number. How much of this appears is set by a visibility level
' from GetReconMinusHide. Rule variables 344 and 847 switch between counter styles. Stacking,
' highlight and order state come from the shared game.EditObj.
Imports SWS = System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class CustomBitmapClass
    ''' <summary>
    ''' Returns tmpbmp2b only when toG is Nothing; with toG the picture goes onto the caller's
    ''' surface and the function returns Nothing. When OverruleHis is not -1, no layer is drawn, but
    ''' the bitmap has already been cleared, so a transparent image comes back.
    ''' </summary>
    Public Function DrawUnitSmall(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1) As Bitmap

        Dim reg As Integer
        Dim regcol As Integer
        Dim peopleNr As Integer
        Dim topval As Integer
        Dim i As Integer

        Dim inlist As Boolean
        Dim highlight As Boolean
        Dim OrderPossible As Boolean

        Dim front As Integer

        ' val collects running totals. The first pass indexes it by symbol group and the second by
        ' SF type, so it is sized to cover every SF type index, with at least 101 slots.
        Dim val(0) As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim val(100)
        Else
            ReDim val(game.Data.SFTypeCounter)
        End If

        Dim xOffset As Integer
        Dim yOffset As Integer

        Dim sf As Integer
        Dim sftype As Integer
        Dim grp As Integer
        Dim wei As Integer
        Dim hisRed As Integer
        Dim hisGreen As Integer
        Dim hisBlue As Integer

        Dim HQ As Integer
        Dim special As Integer

        Dim ftext As Single
        Dim fBack As Single
        Dim tnr As Single
        Dim xpos As Single
        Dim ypos As Single
        Dim zpos As Single
        ' usec.x is the visibility level. 3 is full view, above 1 reveals the HQ strip and symbol,
        ' and below 2 replaces the power with "?".
        Dim usec As Coordinate = New Coordinate

        ' Under rule 344 = 0, HideUnit mode 2 is pushed down to 1. The historical NATO-counter
        ' paths, which need HideUnit = 2 and rule 344 = 1, then stay off.
        If game.Data.RuleVar(344) = 0 Then
            If game.EditObj.HideUnit = 2 Then
                game.EditObj.HideUnit = 1
            End If
        End If

        ' With toG, every draw lands on the caller's surface offset by tx, ty. Otherwise the
        ' shared bitmap is wiped to fully transparent black before drawing, so no earlier counter
        ' shows through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        If OverruleHis = -1 Then
            ' Full visibility (3) is given for the viewing side's own units, before round 1, or
            ' with fog of war off. Every other case uses recon minus hide for the side whose turn
            ' it is.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                usec.x = 3
            Else
                usec = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn)
            End If
            ' HQ is the unit itself for an HQ, or else its parent HQ, which may be -1. It selects
            ' the colours for the strip drawn further down.
            If game.Data.UnitObj(nr).IsHQ = True Then
                HQ = nr
            Else
                HQ = game.Data.UnitObj(nr).HQ
            End If

            ' Only the viewing side's own on-map units during play are tested with CanUnitMove2.
            ' Off-map own units count as unable to act, and all other units default to True so
            ' they draw at full strength.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    OrderPossible = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    OrderPossible = False
                End If
            Else
                OrderPossible = True
            End If

            highlight = False
            ' For order types 2, 11, 12, 13, 14 and 15, membership in TempUnitList sets inlist,
            ' which adds a frame, but keeps the highlight off.
            If game.EditObj.OrderType = 2 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    inlist = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    inlist = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    inlist = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    inlist = True
                End If
            End If
            If game.EditObj.OrderType = 14 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    inlist = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    inlist = True
                End If
            End If
            ' Order types 9 and 19 highlight both the acting unit and its target; types 3 and 33
            ' highlight only the acting unit.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then highlight = True
                If game.EditObj.OrderTarget = nr Then highlight = True
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then highlight = True
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then highlight = True
                If game.EditObj.OrderTarget = nr Then highlight = True
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then highlight = True
            End If
            ' forcehighlight brightens the counter only if this unit is also the selected one.
            If forcehighlight Then
                If game.EditObj.UnitSelected = nr Then highlight = True
            End If
            ' With the supply layer on, every unit whose HQ field equals the layer's HQ is
            ' brightened. An HQ is matched through its own HQ field, not its own index.
            If game.EditObj.LayerSupplyOn Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then highlight = True
            End If

            reg = game.Data.UnitObj(nr).Regime
            ' Colours follow the unit's people. regcol is the regime whose colour set and cached
            ' counters are used, and the people's RegCol replaces the owning regime when set.
            peopleNr = CInt(game.HandyFunctionsObj.GetUnitPeople(nr))
            regcol = reg
            If game.Data.PeopleObj(peopleNr).RegCol > -1 Then regcol = game.Data.PeopleObj(peopleNr).RegCol
            ' The regime's small counter images are built lazily here, before the DrawSimple calls
            ' further down read TempCountersmall or TempCountersmallHigh. The OverruleRegime
            ' branch only warms that cache.
            If regcol > -1 AndAlso IsNothing(game.Data.RegimeObj(regcol).TempCountersmall) Then game.Data.RegimeObj(regcol).DoTempCounterSmall()
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) Then game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
            End If

            ' Units with no regime get the plain default counter and no tint.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                ' Historical colour offsets are read only under rule 344 = 1. Otherwise they stay
                ' 0 and add nothing to the sums below.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    hisRed = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    hisGreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    hisBlue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If
                ' A people colour (Red > -1) takes precedence over the regime. Each channel is
                ' (people + historical) / 256 clamped to [0, 1] and passed as value - 1. For
                ' example, Red 200 with hisRed 40 gives 240/256 = 0.9375, passed as -0.0625.
                If game.Data.PeopleObj(peopleNr).Red > -1 Then
                    If Not highlight Then
                        xpos = (game.Data.PeopleObj(peopleNr).Red + hisRed) / 256
                        ypos = (game.Data.PeopleObj(peopleNr).Green + hisGreen) / 256
                        zpos = (game.Data.PeopleObj(peopleNr).Blue + hisBlue) / 256
                        If xpos > 1 Then xpos = 1
                        If ypos > 1 Then ypos = 1
                        If zpos > 1 Then zpos = 1
                        If xpos < 0 Then xpos = 0
                        If ypos < 0 Then ypos = 0
                        If zpos < 0 Then zpos = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                        ' The white 17×17 outline plus the black 15×15 outline one pixel inside
                        ' form a two-tone frame. It marks units in the order list when the
                        ' optional flag is set.
                        If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                    Else
                        ' The highlighted variant adds 0.4 before clamping, so 0.9375 + 0.4 =
                        ' 1.3375 is clamped to 1 and passes 0.
                        xpos = 0.4 + (game.Data.PeopleObj(peopleNr).Red + hisRed) / 256
                        ypos = 0.4 + (game.Data.PeopleObj(peopleNr).Green + hisGreen) / 256
                        zpos = 0.4 + (game.Data.PeopleObj(peopleNr).Blue + hisBlue) / 256
                        If xpos > 1 Then xpos = 1
                        If ypos > 1 Then ypos = 1
                        If zpos > 1 Then zpos = 1
                        If xpos < 0 Then xpos = 0
                        If ypos < 0 Then ypos = 0
                        If zpos < 0 Then zpos = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                        If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                    End If
                Else
                    ' With no people colour, a non-zero historical offset forces a tinted default
                    ' counter built from the regime colour plus the offset. Otherwise the regime's
                    ' cached plain or highlighted counter is copied unchanged.
                    If hisRed <> 0 Or hisGreen <> 0 Or hisBlue <> 0 Then
                        If Not highlight Then
                            xpos = (game.Data.RegimeObj(reg).Red + hisRed) / 256
                            ypos = (game.Data.RegimeObj(reg).Green + hisGreen) / 256
                            zpos = (game.Data.RegimeObj(reg).Blue + hisBlue) / 256
                            If xpos > 1 Then xpos = 1
                            If ypos > 1 Then ypos = 1
                            If zpos > 1 Then zpos = 1
                            If xpos < 0 Then xpos = 0
                            If ypos < 0 Then ypos = 0
                            If zpos < 0 Then zpos = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                            If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        Else
                            xpos = 0.4 + (game.Data.RegimeObj(reg).Red + hisRed) / 256
                            ypos = 0.4 + (game.Data.RegimeObj(reg).Green + hisGreen) / 256
                            zpos = 0.4 + (game.Data.RegimeObj(reg).Blue + hisBlue) / 256
                            If xpos > 1 Then xpos = 1
                            If ypos > 1 Then ypos = 1
                            If zpos > 1 Then zpos = 1
                            If xpos < 0 Then xpos = 0
                            If ypos < 0 Then ypos = 0
                            If zpos < 0 Then zpos = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                            If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    Else
                        If Not highlight Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(regcol).TempCountersmall, tx, ty)
                            If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(regcol).TempCountersmallHigh, tx, ty)
                            If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            If inlist And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If
            End If
        End If

        ' All remaining layers are drawn only when OverruleHis is -1, the same guard as the
        ' background.
        If OverruleHis = -1 Then
            xOffset = 0
            If game.Data.UnitObj(nr).HQ = -1 And Not game.Data.UnitObj(nr).IsHQ Then xOffset = 0

            ' The HQ strip appears only when the unit is visible beyond level 1 and has an HQ. Its
            ' gradient runs from the HQ unit's colour to that colour darkened by 66 per channel,
            ' floored at 0; for example (100, 50, 30) fades to (34, 0, 0).
            If usec.x > 1 Then
                If HQ > -1 Then
                    xpos = game.Data.UnitObj(HQ).Red
                    ypos = game.Data.UnitObj(HQ).Green
                    zpos = game.Data.UnitObj(HQ).Blue

                    fBack = xpos - 66
                    ftext = ypos - 66
                    tnr = zpos - 66
                    If fBack < 0 Then fBack = 0
                    If ftext < 0 Then ftext = 0
                    If tnr < 0 Then tnr = 0
                    ' For the viewing side or before the game starts, rule 847 = 1 washes an HQ's
                    ' whole 16×16 area at alpha 130 and gives other units a 2-pixel strip at 170.
                    ' Without the rule, a 3×17 strip is drawn opaque. Other sides get alpha 170 or
                    ' 128 instead.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then
                        If game.Data.RuleVar(847) = 1 Then
                            If game.Data.UnitObj(nr).IsHQ = True Then
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, Color.FromArgb(130, xpos, ypos, zpos), Color.FromArgb(130, fBack, ftext, tnr))
                            Else
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 2, 16, Color.FromArgb(170, xpos, ypos, zpos), Color.FromArgb(170, fBack, ftext, tnr))
                            End If
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 3, 17, Color.FromArgb(255, xpos, ypos, zpos), Color.FromArgb(255, fBack, ftext, tnr))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then
                            If game.Data.UnitObj(nr).IsHQ = True Then
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, Color.FromArgb(170, xpos, ypos, zpos), Color.FromArgb(170, fBack, ftext, tnr))
                            Else
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 2, 16, Color.FromArgb(170, xpos, ypos, zpos), Color.FromArgb(170, fBack, ftext, tnr))
                            End If
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 3, 17, Color.FromArgb(128, xpos, ypos, zpos), Color.FromArgb(128, fBack, ftext, tnr))
                        End If
                    End If

                End If
            End If
            ' Under rule 847 = 1, the colour regime's national icon sprite is drawn through
            ' DrawScaled on top of the background.
            If game.Data.RuleVar(847) = 1 Then
                DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(regcol).NationalIconSprite, 0), tx, ty, 4, 4, False)
            End If

            front = -1
            ' topval starts at -1, so the first group met becomes the candidate even when its
            ' weighted total is 0.
            topval = -1
            If usec.x > 1 Then
                If Not game.Data.UnitObj(nr).IsHQ Then
                    If True Then
                        ' The first pass adds SymbolWeight × Qty per symbol group across every
                        ' subformation (SFCount is an inclusive bound). The group with the largest
                        ' running total wins, and ties keep the earlier one. For example, weight 2
                        ' × qty 10 = 20 in one group beats weight 5 × qty 3 = 15 in another.
                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            sf = game.Data.UnitObj(nr).SFList(i)
                            sftype = game.Data.SFObj(sf).Type
                            Dim qty As Integer = game.Data.SFObj(sf).Qty
                            ' On a sea hex, subformation types whose Theater is not 1 are dropped
                            ' from the count, so only Theater-1 types shape the symbol there.
                            If game.Data.UnitObj(nr).X > -1 Then
                                If sftype > -1 Then
                                    If game.Data.SFTypeObj(sftype).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                        sftype = -1
                                    End If
                                End If
                            End If
                            If sftype > -1 Then
                                grp = game.Data.SFTypeObj(sftype).SymbolGroup
                                wei = game.Data.SFTypeObj(sftype).SymbolWeight
                                If grp > -1 Then
                                    val(grp) = val(grp) + wei * qty
                                    If val(grp) > topval Then
                                        topval = val(grp)
                                        special = grp
                                    End If
                                End If
                            End If
                        Next
                        ' The second pass narrows the winning group (kept in special4) to the
                        ' single SF type inside it with the largest weight × qty. val is zeroed
                        ' and reused, now indexed by type.
                        If special > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                            Dim special4 As Integer = special
                            special = -1
                            topval = 0
                            For i = 0 To game.Data.SFTypeCounter
                                val(i) = 0
                            Next
                            For i = 0 To game.Data.UnitObj(nr).SFCount
                                sf = game.Data.UnitObj(nr).SFList(i)
                                sftype = game.Data.SFObj(sf).Type
                                Dim qty As Integer = game.Data.SFObj(sf).Qty
                                grp = game.Data.SFTypeObj(sftype).SymbolGroup
                                wei = game.Data.SFTypeObj(sftype).SymbolWeight
                                ' Only types in the winning group count. topval restarts at 0, so
                                ' a type whose total stays 0 never wins and special can stay -1.
                                If grp = special4 Then
                                    val(sftype) = val(sftype) + wei * qty
                                    If val(sftype) > topval Then
                                        topval = val(sftype)
                                        special = sftype
                                    End If
                                End If
                            Next

                            If special > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                                ' sf is reused from here on to hold a sprite ID rather than a
                                ' subformation index.
                                If special > -1 Then
                                    sf = game.Data.SFTypeObj(special).SymbolSpriteID
                                End If
                                Dim var As Integer = -1
                                ' A regime's ExtraGraphicUse takes precedence over the people's.
                                ' The loop does not stop at a match, so the last matching
                                ' ExtraCode decides the alternative sprite.
                                If reg > -1 And special > -1 Then
                                    If game.Data.RegimeObj(reg).ExtraGraphicUse > -1 Then
                                        For i = 0 To game.Data.SFTypeObj(special).ExtraCounter
                                            If game.Data.SFTypeObj(special).ExtraCode(i) = game.Data.RegimeObj(reg).ExtraGraphicUse Then sf = game.Data.SFTypeObj(special).ExtraSymbolSpriteID(i)
                                        Next
                                    Else
                                        If game.Data.PeopleObj(peopleNr).ExtraGraphicUse > -1 Then
                                            For i = 0 To game.Data.SFTypeObj(special).ExtraCounter
                                                If game.Data.SFTypeObj(special).ExtraCode(i) = game.Data.PeopleObj(peopleNr).ExtraGraphicUse Then sf = game.Data.SFTypeObj(special).ExtraSymbolSpriteID(i)
                                            Next
                                        End If
                                    End If

                                End If
                                Dim HQTempCounterSmall As Integer
                                HQTempCounterSmall = sf

                                ' In HideUnit mode 2 with rule 344 = 1, a historical unit whose
                                ' Counter lies inside the NATO table swaps the symbol for that
                                ' NATO sprite. Its sub-part designation, if any, becomes the
                                ' overlay sprite held in var.
                                If game.EditObj.HideUnit = 2 Then
                                    If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then

                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                            sf = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)

                                            If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > -1 Then
                                                    var = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                front = sf
                                reg = game.Data.UnitObj(nr).Regime


                                ' SymbolOverrule sets the tint to 1, 1, 1, which later allows an
                                ' untinted DrawSimple. Otherwise the tint is the colour regime's
                                ' second colour divided by 255.
                                If reg > -1 And special > -1 Then
                                    If game.Data.SFTypeObj(special).SymbolOverrule Then
                                        xpos = 1
                                        ypos = 1
                                        zpos = 1
                                    Else
                                        xpos = game.Data.RegimeObj(regcol).Red2 / 255
                                        ypos = game.Data.RegimeObj(regcol).Green2 / 255
                                        zpos = game.Data.RegimeObj(regcol).Blue2 / 255
                                    End If


                                    ' For a mirrored regime, the matrix maps x to (2·tx + 22) − x;
                                    ' on the private bitmap this is 22 − x. A symbol spanning tx
                                    ' to tx + 22 is therefore flipped in place around tx + 11.
                                    ' Historical counters shown in HideUnit mode 2 are never
                                    ' flipped.
                                    If game.Data.RegimeObj(reg).Mirror And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                        Dim mx As System.Drawing.Drawing2D.Matrix
                                        mx = New System.Drawing.Drawing2D.Matrix
                                        mx.Scale(-1, 1)

                                        If IsNothing(toG) Then
                                            mx.Translate(-22, 0)
                                        Else
                                            mx.Translate(-(2 * tx + 22), 0)
                                        End If

                                        g2.Transform = mx
                                    End If

                                    ' Own units that have already moved or attacked are dimmed by
                                    ' dividing the tint by 1.2; for example 1.0 becomes 0.833,
                                    ' passed as -0.167. Units unable to act get half the tint and
                                    ' 0.5 opacity.
                                    If OrderPossible Then
                                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                            If game.Data.RuleVar(847) = 0 Then
                                                ' Rule 847 moves the symbol 2 pixels down. The
                                                ' designation overlay is drawn only when rule 847 is
                                                ' not 1.
                                                If sf > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset, -1 + xpos / 1.2, -1 + ypos / 1.2, -1 + zpos / 1.2, 1)
                                            Else
                                                If sf > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, 2 + ty + yOffset, -1 + xpos / 1.2, -1 + ypos / 1.2, -1 + zpos / 1.2, 1)
                                            End If

                                            ' The transform is reset after the main sprite, so the
                                            ' designation overlay and the text after it are never
                                            ' mirrored.
                                            g2.ResetTransform()
                                            If var > -1 And game.Data.RuleVar(847) <> 1 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(var, -1), xOffset + tx, ty + yOffset, -1 + xpos / 1.2, -1 + ypos / 1.2, -1 + zpos / 1.2, 1)
                                        Else
                                            ' A full white tint means no recolouring is needed, so
                                            ' the sprite is copied with DrawSimple.
                                            If xpos = 1 And ypos = 1 And zpos = 1 Then
                                                If game.Data.RuleVar(847) = 0 Then
                                                    If sf > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset)
                                                Else
                                                    If sf > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + 2 + yOffset)
                                                End If
                                                g2.ResetTransform()
                                                If var > -1 And game.Data.RuleVar(847) <> 1 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(var, -1), xOffset + tx, ty + yOffset)
                                            Else
                                                If game.Data.RuleVar(847) = 0 Then
                                                    If sf > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                                                Else
                                                    If sf > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + 2 + yOffset, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                                                End If
                                                g2.ResetTransform()
                                                If var > -1 And game.Data.RuleVar(847) <> 1 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(var, -1), xOffset + tx, ty + yOffset, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                                            End If

                                        End If
                                    Else
                                        If game.Data.RuleVar(847) = 0 Then
                                            If sf > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset, -1 + xpos / 2, -1 + ypos / 2, -1 + zpos / 2, 0.5)
                                        Else
                                            If sf > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset + 2, -1 + xpos / 2, -1 + ypos / 2, -1 + zpos / 2, 0.5)
                                        End If
                                        g2.ResetTransform()
                                        If var > -1 And game.Data.RuleVar(847) <> 1 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(var, -1), xOffset + tx, ty + yOffset, -1 + xpos / 2, -1 + ypos / 2, -1 + zpos / 2, 0.5)
                                    End If
                                Else
                                    ' Without an owning regime or a chosen type, the symbol is
                                    ' copied untinted.
                                    If game.Data.RuleVar(847) = 0 Then
                                        If sf > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset)
                                    Else
                                        If sf > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + 2 + yOffset)
                                    End If
                                    g2.ResetTransform()
                                    If var > -1 And game.Data.RuleVar(847) <> 1 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(var, -1), xOffset + tx, ty + yOffset)
                                End If
                            End If
                        End If
                    Else
                        special = -1
                    End If
                Else
                    ' This branch handles HQ units. Their sprite is the colour regime's
                    ' HQSpriteNr, replaced by the NATO sprite when the historical unit has a
                    ' positive Counter.
                    If game.EditObj.HideUnit = 2 Then
                        If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then yOffset = 8
                    End If
                    If game.Data.UnitObj(nr).IsHQ Then yOffset = 0
                    special = -1
                    reg = game.Data.UnitObj(nr).Regime
                    If reg > -1 Then
                        sf = game.Data.RegimeObj(regcol).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then sf = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                        End If

                        ' HQ tints divide by 256 while unit symbols divide by 255, so a channel of
                        ' 255 gives 0.996 here but 1 for symbols. HQSpriteOverrule leaves the
                        ' sprite untinted.
                        If Not game.Data.RegimeObj(regcol).HQSpriteOverrule Then
                            xpos = game.Data.RegimeObj(regcol).Red2 / 256
                            ypos = game.Data.RegimeObj(regcol).Green2 / 256
                            zpos = game.Data.RegimeObj(regcol).Blue2 / 256
                        Else
                            xpos = 1
                            ypos = 1
                            zpos = 1
                        End If
                        If OrderPossible Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                ' Rule 847 moves the HQ sprite 2 pixels left and 2 down. Dimming
                                ' follows the same moved or attacked and unable-to-act rules as
                                ' unit symbols.
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx - 2, 2 + ty + yOffset, -1 + xpos / 1.2, -1 + ypos / 1.2, -1 + zpos / 1.2, 1)
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset, -1 + xpos / 1.2, -1 + ypos / 1.2, -1 + zpos / 1.2, 1)
                                End If
                            Else
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx - 2, 2 + ty + yOffset, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset, -1 + xpos, -1 + ypos, -1 + zpos, 1)
                                End If
                            End If
                        Else
                            If game.Data.RuleVar(847) = 1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx - 2, 2 + ty + yOffset, -1 + xpos, -1 + ypos, -1 + zpos, 0.5)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(sf, -1), xOffset + tx, ty + yOffset, -1 + xpos, -1 + ypos, -1 + zpos, 0.5)
                            End If

                        End If
                    End If

                End If

            Else
                ' At visibility 1 or below, no symbol is drawn. Only the tint is chosen, for the
                ' power label below.
                reg = game.Data.UnitObj(nr).Regime
                If reg > -1 Then
                    If game.Data.UnitObj(nr).IsHQ Then
                        If Not game.Data.RegimeObj(regcol).HQSpriteOverrule Then
                            xpos = game.Data.RegimeObj(regcol).Red2 / 256
                            ypos = game.Data.RegimeObj(regcol).Green2 / 256
                            zpos = game.Data.RegimeObj(regcol).Blue2 / 256
                        Else
                            xpos = 1
                            ypos = 1
                            zpos = 1
                        End If
                    Else
                        If game.Data.SFTypeObj(special).SymbolOverrule Then
                            xpos = 1
                            ypos = 1
                            zpos = 1
                        Else
                            xpos = game.Data.RegimeObj(regcol).Red2 / 255
                            ypos = game.Data.RegimeObj(regcol).Green2 / 255
                            zpos = game.Data.RegimeObj(regcol).Blue2 / 255
                        End If
                    End If

                End If


            End If
            ' Without rule 847, the power label is drawn. Its colour is worked out again with the
            ' same HQ, SymbolOverrule and regime rules, so the text matches the symbol's tint.
            ' With no chosen type, the regime colour is used.
            If game.Data.RuleVar(847) < 1 Then
                If game.Data.UnitObj(nr).IsHQ Then
                    If Not game.Data.RegimeObj(regcol).HQSpriteOverrule Then
                        xpos = game.Data.RegimeObj(regcol).Red2 / 256
                        ypos = game.Data.RegimeObj(regcol).Green2 / 256
                        zpos = game.Data.RegimeObj(regcol).Blue2 / 256
                    Else
                        xpos = 1
                        ypos = 1
                        zpos = 1
                    End If
                Else
                    If special > -1 Then
                        If game.Data.SFTypeObj(special).SymbolOverrule Then
                            xpos = 1
                            ypos = 1
                            zpos = 1
                        Else
                            xpos = game.Data.RegimeObj(regcol).Red2 / 255
                            ypos = game.Data.RegimeObj(regcol).Green2 / 255
                            zpos = game.Data.RegimeObj(regcol).Blue2 / 255
                        End If
                    Else
                        xpos = game.Data.RegimeObj(regcol).Red2 / 255
                        ypos = game.Data.RegimeObj(regcol).Green2 / 255
                        zpos = game.Data.RegimeObj(regcol).Blue2 / 255
                    End If
                End If
                Dim power As Integer
                ' Power is measured from the point of view of the side whose turn it is. It shows
                ' as "?" when visibility is below 2 or the power is negative.
                power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, False, False)

                Dim txt As String = Trim(Str(power))

                Dim measure As New SizeF

                If usec.x < 2 Or power < 0 Then
                    txt = "?"
                End If


                measure = g2.MeasureString(txt, game.PridaniaFont6)


                Dim f7 As Integer
                ' The label's x offset is 7 for one character and 4 for two. Longer text is
                ' roughly centred: a measured width of 14 gives 2 + (8 − 7) = 3.
                If txt.Length <= 1 Then f7 = 7 Else If txt.Length <= 2 Then f7 = 4 Else f7 = 2 + (8 - (measure.Width / 2))

                ' Only the upper bound is clamped, since every channel here is already 0 or more.
                ' This keeps the value × 255 within the 0–255 range Color.FromArgb accepts.
                If xpos > 1 Then xpos = 1
                If ypos > 1 Then ypos = 1
                If zpos > 1 Then zpos = 1
                ' Units unable to act get a half-transparent label (alpha 128). The shadow colour
                ' stays at alpha 196 either way.
                If OrderPossible Then
                    DrawMod.DrawTextPridania3(g2, txt, game.PridaniaFont6, tx + f7, ty + 9, Color.FromArgb(255, xpos * 255, ypos * 255, zpos * 255), Color.FromArgb(196, 0, 0, 0))
                Else
                    DrawMod.DrawTextPridania3(g2, txt, game.PridaniaFont6, tx + f7, ty + 9, Color.FromArgb(128, xpos * 255, ypos * 255, zpos * 255), Color.FromArgb(196, 0, 0, 0))
                End If

            End If
        End If


        ' The Graphics is disposed only when it was created here over tmpbmp2b. A caller's toG is
        ' left open for the caller to keep using.
        If IsNothing(toG) Then
            DrawUnitSmall = tmpbmp2b
            g2.Dispose()
        End If

    End Function
End Class
