Partial Public Class CustomBitmapClass

    'LINEBREAK---------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function DrawUnit(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Drawing.Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False) As Drawing.Bitmap
        Dim SFNr As Integer

        Dim Recon As Coordinate
        Dim UseSprite As Integer
        Dim UseSpriteSub As Integer

        Dim WeaponSymbolFound As Integer
        Dim WeaponRed As Integer

        Dim PeopleUsed As Integer
        Dim SFType As Integer
        Dim Qty As Integer

        Dim tmpSym As Integer
        Dim tmpSym2 As Integer
        Dim UnitIsSelected As Boolean
        Dim UnitIsInList As Boolean
        Dim CanMove As Boolean

        Dim i As Integer
        Dim kk As Integer

        Dim UseRegimeCounter As Integer

        Dim tmpHis As Integer
        Dim Str1 As String
        Dim Str2 As String

        Dim HQ As Integer

        Dim RegimeCounter As Integer

        Dim tmpSize As SizeF
        Dim tmpSize2 As SizeF
        Dim tmpPower As Integer
        Dim tmpAverage As Integer

        Dim SideWidth As Integer
        Dim tmpWidth As Integer

        Dim RedRemember As Integer
        Dim GreenRemember As Integer
        Dim BlueRemember As Integer

        Dim tmpRect As Rectangle
        Dim ColR As Single
        Dim ColG As Single
        Dim ColB As Single
        Dim ColR2 As Single
        Dim ColG2 As Single
        Dim ColB2 As Single

        Dim tmppwt As Integer

        Dim tmp As Integer
        Dim tmpX As Integer

        Const LimitByTheater As Boolean = True

        Dim tmpHSrite As Integer
        Dim tmphSub As Integer

        Dim tmpMatrix As Drawing2D.Matrix

        Dim tmpRCount As Integer

        Dim TempPowerPerc As Integer
        Dim AverageRdn As Integer
        Dim RearEchelon As Integer

        Dim PrintRoF As Integer

        Dim SFList(0) As Integer



        ' SFList is a scratch tally that both symbol passes reuse: the first pass indexes it by
        ' symbol group and the second by SF type. It therefore gets at least 101 slots, and at
        ' least SFTypeCounter + 1. ReDim zero-fills it, and the first pass relies on that in place
        ' of an explicit reset.
        If game.Data.SFTypeCounter < 101 Then
            ReDim SFList(100)
        Else
            ReDim SFList(game.Data.SFTypeCounter)
        End If

        'LINEBREAK rule
        If game.Data.RuleVar(344) = 0 Then
            ' When rule variable 344 is 0, a HideUnit of 2 is lowered to 1 before anything is
            ' drawn. This writes to the shared edit state, so the change persists after the call,
            ' and every HideUnit = 2 test further down fails.
            If game.EditObj.HideUnit = 2 Then game.EditObj.HideUnit = 1
        End If


        ' g2 is a class-level Graphics. With a caller-supplied target, the counter goes straight
        ' onto it at (tx, ty). Otherwise g2 wraps tmpbmp2, which is first cleared to fully
        ' transparent so no earlier counter shows through.
        If Not IsNothing(toG) = True Then
            g2 = toG
        Else
            g2 = Drawing.Graphics.FromImage(tmpbmp2)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If


        'LINEBREAK---------------------------------------------------------------------------------------------------------------------------------------------------------
        If game.Data.FOWOn = False Then FullRecon = True
        ' OverruleHis = -1 means the real unit nr is drawn. Any other value previews a historical
        ' template in OverruleRegime colours, and most lookups on nr below are skipped in that
        ' mode.
        If OverruleHis = -1 Then
            ' Recon.x gates the later layers. Own units, rounds below 1 and games with FOWOn False
            ' get 3, which reveals everything. Other units get whatever GetReconMinusHide returns
            ' for the regime whose turn it is. The HQ stripe and symbols need Recon.x above 1, and
            ' Recon.y reaches GetPower only when Recon.x is exactly 2.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                Recon.x = 3
            Else
                Recon = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn)
            End If
            ' FullRecon is also forced True above when FOWOn is False. It is passed to GetPower
            ' later, so it changes the strength shown as well as which layers appear.
            If FullRecon = True Then Recon.x = 3 : Recon.y = 0

            ' HQ names the unit whose colour fills the left stripe: an HQ colours itself, any
            ' other unit uses its parent HQ, and -1 means no stripe is drawn.
            If game.Data.UnitObj(nr).IsHQ = True Then
                HQ = nr
            Else
                HQ = game.Data.UnitObj(nr).HQ
            End If

            ' CanMove can only become False for the current regime's own units after round 0.
            ' Units on the map (X above -1) ask CanUnitMove2, and off-map ones count as unable to
            ' move. Every other unit counts as movable, so foreign counters never get the faded
            ' look.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then CanMove = game.HandyFunctionsObj.CanUnitMove2(nr) Else CanMove = False
            Else
                CanMove = True
            End If

            'LINEBREAK CHECK FOR UNITS TO HIGHLIHT IF ORDERTYPE IS ...
            UnitIsSelected = False
            ' For order types 2, 11, 12, 13, 14 and 15, membership in TempUnitList sets only
            ' UnitIsInList, which adds the frame pair later when the caller asks for it; the
            ' counter is not brightened. UnitIsInList starts False because a Boolean local
            ' defaults to False.
            If game.EditObj.OrderType = 2 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    UnitIsSelected = False : UnitIsInList = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    UnitIsSelected = False : UnitIsInList = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    UnitIsSelected = False : UnitIsInList = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    UnitIsSelected = False : UnitIsInList = True
                End If
            End If
            If game.EditObj.OrderType = 14 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    UnitIsSelected = False : UnitIsInList = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    UnitIsSelected = False : UnitIsInList = True
                End If
            End If
            ' For order types 3, 9, 19 and 33 the ordering unit is drawn bright, and for 9 and 19
            ' the target unit is too.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then UnitIsSelected = True 'avoid showing flash
                If game.EditObj.OrderTarget = nr Then UnitIsSelected = True 'avoid showing flash
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then UnitIsSelected = True 'avoid showing flash
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then UnitIsSelected = True 'avoid showing flash
                If game.EditObj.OrderTarget = nr Then UnitIsSelected = True 'avoid showing flash
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then UnitIsSelected = True 'avoid showing flash
            End If
            ' Any of the following also brightens the counter whatever the order type: the
            ' forcehighlight argument, the supply layer showing an HQ that matches this unit's HQ
            ' field, or the unit's TempUnitSelectable flag.
            If forcehighlight = True Then
                UnitIsSelected = True
            End If
            If game.EditObj.LayerSupplyOn = True Then
                ' The test compares against the unit's HQ field, not nr, so an HQ is brightened
                ' here only when its own parent HQ is the one being shown.
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then UnitIsSelected = True
            End If
            If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                UnitIsSelected = True
            End If


            'LINEBREAK--------------------------------------------------------------------------------------------------RED/GREEEN/BLUE INITIALIZE
            RegimeCounter = game.Data.UnitObj(nr).Regime
            ' PeopleUsed comes from GetUnitPeople. If that people has a RegCol above -1,
            ' UseRegimeCounter switches to that regime, so cached counters, icons, sprites and
            ' text colours below come from it, while RegimeCounter still names the owner.
            PeopleUsed = game.HandyFunctionsObj.GetUnitPeople(nr)
            UseRegimeCounter = RegimeCounter
            If game.Data.PeopleObj(PeopleUsed).RegCol > -1 Then UseRegimeCounter = game.Data.PeopleObj(PeopleUsed).RegCol
            ' DoTempCounter is called for the colour regime whenever its TempCounter is Nothing,
            ' before the plain-counter branch draws TempCounter or TempCounterHigh. The overrule
            ' regime gets the same check so the preview branch can draw its TempCounter.
            If IsNothing(game.Data.RegimeObj(UseRegimeCounter).TempCounter) = True Then game.Data.RegimeObj(UseRegimeCounter).DoTempCounter()
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) = True Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
            End If
            ' A unit with Regime -1 gets the default counter art without any tint and skips the
            ' whole colour logic.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                RedRemember = 0
                GreenRemember = 0
                BlueRemember = 0

                'LINEBREAK SAVE RED GREEN AND BLUE OF COUNTER/MIXTURE PICTURE
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    ' A historical unit adds its own RGB offsets only when rule variable 344 is 1.
                    ' These are added to the people's or regime's base colour rather than
                    ' replacing it, and the sums are clamped to the 0..1 range below.
                    RedRemember = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    GreenRemember = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    BlueRemember = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                'LINEBREAK RED COUNTER PICTURE
                If game.Data.PeopleObj(PeopleUsed).Red > -1 Then
                    If UnitIsSelected = False Then
                        ' Each channel is (base + offset) / 256, clamped to 0..1, and is then
                        ' passed to DrawMod.Draw as that fraction minus 1, so a full channel
                        ' passes 0 and an empty one passes -1. Example: people Red 100 plus
                        ' historical Red 50 gives 150 / 256 ≈ 0.586, passed as about -0.414.
                        ColR = (game.Data.PeopleObj(PeopleUsed).Red + RedRemember) / 256
                        ColG = (game.Data.PeopleObj(PeopleUsed).Green + GreenRemember) / 256
                        ColB = (game.Data.PeopleObj(PeopleUsed).Blue + BlueRemember) / 256
                        If ColR > 1 Then ColR = 1
                        If ColG > 1 Then ColG = 1
                        If ColB > 1 Then ColB = 1
                        If 0 > ColR Then ColR = 0
                        If 0 > ColG Then ColG = 0
                        If 0 > ColB Then ColB = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, (ColR - 1), (ColG - 1), (ColB - 1), 1)
                        ' When UnitIsInList and the caller's outline flag are both set, a white
                        ' 37×37 frame is drawn, with a black 35×35 frame one pixel inside it.
                        ' Every tint branch repeats this same pair.
                        If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                    Else
                        ' A highlighted counter adds 0.4 to every channel before clamping. The
                        ' example's 0.586 becomes 0.986, and any channel above 0.6 saturates at 1.
                        ColR = 0.4 + (game.Data.PeopleObj(PeopleUsed).Red + RedRemember) / 256
                        ColG = 0.4 + (game.Data.PeopleObj(PeopleUsed).Green + GreenRemember) / 256
                        ColB = 0.4 + (game.Data.PeopleObj(PeopleUsed).Blue + BlueRemember) / 256
                        If ColR > 1 Then ColR = 1
                        If ColG > 1 Then ColG = 1
                        If ColB > 1 Then ColB = 1
                        If 0 > ColR Then ColR = 0
                        If 0 > ColG Then ColG = 0
                        If 0 > ColB Then ColB = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, (ColR - 1), (ColG - 1), (ColB - 1), 1)
                        If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                    End If

                    'LINEBREAK PRODUCE A MIXTURE OF PEOPLE'S RED AND AUHT ADJUSTMENT BY HISTORICAL UNIT
                Else
                    ' When the people has no colour (Red is -1), the owner regime's colour is
                    ' tinted only if the historical unit supplied a nonzero offset; otherwise the
                    ' cached bitmaps are drawn as they are. This tint reads RegimeCounter, the
                    ' owner, not UseRegimeCounter.
                    If RedRemember <> 0 Or GreenRemember <> 0 Or BlueRemember <> 0 Then
                        'LINEBREAK PRODUCE A MIXTURE OF REGIME REGIME'S RED AND AUHT ADJUSTMENT BY HISTORICAL UNIT
                        If UnitIsSelected = False Then
                            ColR = (game.Data.RegimeObj(RegimeCounter).Red + RedRemember) / 256
                            ColG = (game.Data.RegimeObj(RegimeCounter).Green + GreenRemember) / 256
                            ColB = (game.Data.RegimeObj(RegimeCounter).Blue + BlueRemember) / 256
                            If ColR > 1 Then ColR = 1
                            If ColG > 1 Then ColG = 1
                            If ColB > 1 Then ColB = 1
                            If 0 > ColR Then ColR = 0
                            If 0 > ColG Then ColG = 0
                            If 0 > ColB Then ColB = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, (ColR - 1), (ColG - 1), (ColB - 1), 1)
                            If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        Else
                            ColR = 0.4 + (game.Data.RegimeObj(RegimeCounter).Red + RedRemember) / 256
                            ColG = 0.4 + (game.Data.RegimeObj(RegimeCounter).Green + GreenRemember) / 256
                            ColB = 0.4 + (game.Data.RegimeObj(RegimeCounter).Blue + BlueRemember) / 256
                            If ColR > 1 Then ColR = 1
                            If ColG > 1 Then ColG = 1
                            If ColB > 1 Then ColB = 1
                            If 0 > ColR Then ColR = 0
                            If 0 > ColG Then ColG = 0
                            If 0 > ColB Then ColB = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, (ColR - 1), (ColG - 1), (ColB - 1), 1)
                            If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        End If
                    Else
                        'LINEBREAK NO TRANSFORMATION OF REGIME'S COUNTER PICTURE
                        If UnitIsSelected = False Then
                            ' With no offset, the colour regime's cached TempCounter (or
                            ' TempCounterHigh when highlighted) is drawn untinted.
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(UseRegimeCounter).TempCounter, tx, ty)
                            If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(UseRegimeCounter).TempCounterHigh, tx, ty)
                            If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            If UnitIsInList = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If
            End If
        Else
            ' A preview draws a counter background only when both a historical unit and a regime
            ' are given. With OverruleHis alone, nothing is drawn for the background.
            If OverruleHis > -1 And OverruleRegime > -1 Then
                If OverruleRegime > -1 Then
                    If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) = True Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
                End If
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, tx, ty)
            End If
        End If

        'LINEBREAK---------------------------------------------------------------------------------------------------------------------------------------------------------
        If OverruleHis = -1 Then
            ' tmpX is a horizontal offset added to every symbol position below, and it is 0 on
            ' every path here.
            tmpX = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                tmpX = 0
            End If

            'LINEBREAK--------------------------------------------------------------------------------------------------DISPLAY HQ COLOR ARROW
            If Recon.x > 1 Then
                ' The stripe is a vertical gradient from the HQ's RGB to that colour darkened by
                ' 66 per channel and clamped at 0. For example, (200, 120, 40) fades to (134, 54,
                ' 0).
                If HQ > -1 Then
                    ColR = game.Data.UnitObj(HQ).Red
                    ColG = game.Data.UnitObj(HQ).Green
                    ColB = game.Data.UnitObj(HQ).Blue
                    ColR2 = ColR - 66
                    ColG2 = ColG - 66
                    ColB2 = ColB - 66
                    If 0 > ColR2 Then ColR2 = 0
                    If 0 > ColG2 Then ColG2 = 0
                    If 0 > ColB2 Then ColB2 = 0
                    ' Under rule variable 847 the stripe is always 8×35 at alpha 170. Otherwise it
                    ' is 7×33: opaque during round 0 or when the HQ belongs to the regime whose
                    ' turn it is, and alpha 128 for any other HQ.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, ColR, ColG, ColB), Color.FromArgb(170, ColR2, ColG2, ColB2))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(255, ColR, ColG, ColB), Color.FromArgb(255, ColR2, ColG2, ColB2))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, ColR, ColG, ColB), Color.FromArgb(170, ColR2, ColG2, ColB2))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(128, ColR, ColG, ColB), Color.FromArgb(128, ColR2, ColG2, ColB2))
                        End If
                    End If
                End If
            End If
            'LINEBREAK-------------------------end herecode


            'LINEBREAK-------------------------CODE FOR HQ'S INSIGNIA

            'display the alternative nation HQ sign
            If game.Data.UnitObj(nr).IsHQ = True Then
                ' For an HQ with a historical entry, belonging to the current regime or an ally,
                ' HandCardCounter + 1 mini cards are stacked 2 pixels apart starting at ty + 16.
                ' With HandCardCounter 2, three cards land at ty + 16, 18 and 20.
                If game.Data.UnitObj(nr).Historical > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then
                        tmpRCount = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1
                        If tmpRCount > 0 Then
                            For kk = 1 To tmpRCount
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARD, 0), tx, ty + 14 + (2 * kk))
                            Next
                        End If
                    End If
                End If
            End If
            ' The national icon of the colour regime is drawn for every real unit. An icon exactly
            ' 8 pixels wide under rule variable 847 is shifted to tx + 1, ty + 1, the same origin
            ' as the stripe.
            If BitmapStore.GetWidth(game.Data.RegimeObj(UseRegimeCounter).NationalIconSprite, 0) = 8 And game.Data.RuleVar(847) = 1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(UseRegimeCounter).NationalIconSprite, 0), tx + 1, ty + 1)
            Else
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(UseRegimeCounter).NationalIconSprite, 0), tx, ty)
            End If


            'LINEBREAK---------------------------------------------------------------------------------------------------------------------------------------------------------
            UseSprite = -1
            ' WeaponRed is the running maximum of the first vote. Because it starts at -1, the
            ' first group seen wins even when its weighted total is 0.
            WeaponRed = -1

            'display symbols
            If Recon.x > 1 Then

                'LINEBREAK DISPLAY SYMBOLS BASED ON TYPE OF LANDSCAPE UNIT IS ON
                If game.Data.UnitObj(nr).IsHQ = False Then

                    ' The symbol comes from a two-pass weighted vote. Pass one sums SymbolWeight ×
                    ' Qty per symbol group over every SF entry and keeps the heaviest group; on a
                    ' tie the group that reached the maximum first stays, because the test is
                    ' strictly greater. Example: 10 of a weight-2 type in group A (20) beat 3 of a
                    ' weight-5 type in group B (15).
                    If LimitByTheater = True Then
                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            SFNr = game.Data.UnitObj(nr).SFList(i)
                            SFType = game.Data.SFObj(SFNr).Type
                            Qty = game.Data.SFObj(SFNr).Qty
                            If game.Data.UnitObj(nr).X > -1 Then
                                If SFType > -1 Then
                                    ' On a hex whose landscape IsSea, SF types whose Theater is
                                    ' not 1 are dropped from pass one. Off-map units (X = -1) skip
                                    ' this test entirely.
                                    If game.Data.SFTypeObj(SFType).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then SFType = -1
                                End If
                            End If
                            If SFType > -1 Then
                                tmpSym = game.Data.SFTypeObj(SFType).SymbolGroup
                                tmpSym2 = game.Data.SFTypeObj(SFType).SymbolWeight
                                If tmpSym > -1 Then
                                    SFList(tmpSym) = SFList(tmpSym) + (tmpSym2 * Qty)
                                    If SFList(tmpSym) > WeaponRed Then
                                        WeaponRed = SFList(tmpSym)
                                        WeaponSymbolFound = tmpSym
                                    End If
                                End If
                            End If
                        Next

                        ' In VB And binds tighter than Or. The symbol step therefore runs when a
                        ' group was found, or when the unit is historical and HideUnit is 2, or
                        ' whenever rule variable 344 is 0.
                        If WeaponSymbolFound > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                            ' tmppwt keeps the winning group while WeaponSymbolFound and WeaponRed
                            ' are reset for pass two.
                            tmppwt = WeaponSymbolFound
                            WeaponSymbolFound = -1
                            WeaponRed = 0

                            ' The reset is required because SFList still holds pass-one totals
                            ' keyed by group number, and pass two reuses the same array keyed by
                            ' type number.
                            For i = 0 To game.Data.SFTypeCounter
                                SFList(i) = 0
                            Next i
                            For i = 0 To game.Data.UnitObj(nr).SFCount
                                SFNr = game.Data.UnitObj(nr).SFList(i)
                                SFType = game.Data.SFObj(SFNr).Type
                                Qty = game.Data.SFObj(SFNr).Qty
                                tmpSym = game.Data.SFTypeObj(SFType).SymbolGroup
                                tmpSym2 = game.Data.SFTypeObj(SFType).SymbolWeight
                                ' Pass two keeps only SF entries whose type is in the winning
                                ' group and sums weight × Qty per SF type; the heaviest type
                                ' becomes WeaponSymbolFound and supplies SymbolSpriteID. Example:
                                ' 6 of type 4 at weight 2 (12) beat 8 of type 7 at weight 1 (8),
                                ' so type 4's sprite is used.
                                If tmpSym = tmppwt Then
                                    SFList(SFType) = SFList(SFType) + (tmpSym2 * Qty)
                                    If SFList(SFType) > WeaponRed Then
                                        WeaponRed = SFList(SFType)
                                        WeaponSymbolFound = SFType
                                    End If
                                End If
                            Next i

                            If WeaponSymbolFound > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                                tmpSym = -1
                                ' tmpSym starts at -1, so when no type was found nothing is drawn
                                ' unless the historical counter below supplies a sprite.
                                If WeaponSymbolFound > -1 Then tmpSym = game.Data.SFTypeObj(WeaponSymbolFound).SymbolSpriteID
                                tmphSub = -1
                                ' The owner regime's ExtraGraphicUse takes priority: the type's
                                ' ExtraCode list is scanned, and the last entry matching that code
                                ' replaces the sprite. The people's ExtraGraphicUse is consulted
                                ' only when the regime's value is -1.
                                If RegimeCounter > -1 And WeaponSymbolFound > -1 Then
                                    If game.Data.RegimeObj(RegimeCounter).ExtraGraphicUse > -1 Then
                                        For i = 0 To game.Data.SFTypeObj(WeaponSymbolFound).ExtraCounter
                                            If game.Data.SFTypeObj(WeaponSymbolFound).ExtraCode(i) = game.Data.RegimeObj(RegimeCounter).ExtraGraphicUse Then
                                                tmpSym = game.Data.SFTypeObj(WeaponSymbolFound).ExtraSymbolSpriteID(i)
                                            End If
                                        Next i
                                    Else
                                        If game.Data.PeopleObj(PeopleUsed).ExtraGraphicUse > -1 Then
                                            For i = 0 To game.Data.SFTypeObj(WeaponSymbolFound).ExtraCounter
                                                If game.Data.SFTypeObj(WeaponSymbolFound).ExtraCode(i) = game.Data.PeopleObj(PeopleUsed).ExtraGraphicUse Then
                                                    tmpSym = game.Data.SFTypeObj(WeaponSymbolFound).ExtraSymbolSpriteID(i)
                                                End If
                                            Next i
                                        End If
                                    End If
                                End If
                                If game.EditObj.HideUnit = 2 Then 'if unit is hidden then show us the historical unit's natoformation instead
                                    If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                        ' Only Counter values from 1 up to game.NATO's upper bound
                                        ' are used. The symbol then drops 8 pixels, and when
                                        ' HistoricalSubPart has a Designation above -1, that entry
                                        ' becomes a second sprite drawn over the first.
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                            tmpSym = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                            tmpHSrite = 8
                                            If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > -1 Then
                                                    tmphSub = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                UseSprite = tmpSym
                                RegimeCounter = game.Data.UnitObj(nr).Regime
                                ' Symbols are tinted with the colour regime's Red2/Green2/Blue2
                                ' divided by 255. When the type sets SymbolOverrule, every channel
                                ' is 1, which keeps the sprite's own colours.
                                If RegimeCounter > -1 And WeaponSymbolFound > -1 Then
                                    If game.Data.SFTypeObj(WeaponSymbolFound).SymbolOverrule = True Then
                                        ColR = 1
                                        ColG = 1
                                        ColB = 1
                                    Else
                                        ColR = game.Data.RegimeObj(UseRegimeCounter).Red2 / 255
                                        ColG = game.Data.RegimeObj(UseRegimeCounter).Green2 / 255
                                        ColB = game.Data.RegimeObj(UseRegimeCounter).Blue2 / 255
                                    End If
                                    ' A regime with Mirror set has its symbol flipped
                                    ' horizontally. Matrix calls prepend by default, so a point x
                                    ' maps to 45 - x without a target, or to 2·tx + 45 - x with
                                    ' one, mirroring about tx + 22.5; with tx = 100, x = 100 lands
                                    ' at 145. Hidden historical units are never mirrored.
                                    If game.Data.RegimeObj(RegimeCounter).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                        tmpMatrix = New Drawing2D.Matrix
                                        tmpMatrix.Scale(-1, 1)
                                        If IsNothing(toG) Then
                                            tmpMatrix.Translate(-45, 0)
                                        Else
                                            tmpMatrix.Translate(-(2 * tx + 45), 0)
                                        End If
                                        g2.Transform = tmpMatrix
                                    End If
                                    ' Under rule variable 847 the 8-pixel drop for hidden
                                    ' historical symbols is subtracted again.
                                    If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then tmpHSrite = tmpHSrite - 8
                                    If CanMove Then 'LINEBREAK-----------------WEAPON SYMBOL
                                        ' Own units that moved or attacked this turn divide each
                                        ' channel fraction by 1.2, so Red2 255 passes 1 / 1.2 - 1
                                        ' ≈ -0.167. Units that cannot move halve each fraction and
                                        ' draw at opacity 0.5. Other units use the full tint.
                                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            ' A main sprite ID of 0 or less is skipped, while the
                                            ' designation sprite is drawn for any ID above -1.
                                            If tmpSym > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(tmpSym, 0), tmpX + tx, ty + tmpHSrite, (ColR / 1.2) - 1, (ColG / 1.2) - 1, (ColB / 1.2) - 1, 1)
                                            ' The transform is reset right after the main symbol,
                                            ' so the designation sprite and every later layer are
                                            ' drawn unflipped. Anything inserted before this reset
                                            ' would be mirrored too.
                                            g2.ResetTransform()
                                            If tmphSub > -1 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(tmphSub, 0), tmpX + tx, ty + tmpHSrite, (ColR / 1.2) - 1, (ColG / 1.2) - 1, (ColB / 1.2) - 1, 1)
                                            End If
                                        Else
                                            ' With all channels at 1 there is nothing to tint, so
                                            ' the sprites go through DrawSimple instead of
                                            ' DrawMod.Draw.
                                            If ColR = 1 And ColG = 1 And ColB = 1 Then
                                                If tmpSym > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(tmpSym, 0), tmpX + tx, ty + tmpHSrite)
                                                g2.ResetTransform()
                                                If tmphSub > -1 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(tmphSub, 0), tmpX + tx, ty + tmpHSrite)
                                                End If
                                            Else
                                                If tmpSym > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(tmpSym, 0), tmpX + tx, ty + tmpHSrite, (ColR) - 1, (ColG) - 1, (ColB) - 1, 1)
                                                g2.ResetTransform()
                                                If tmphSub > -1 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(tmphSub, 0), tmpX + tx, ty + tmpHSrite, (ColR) - 1, (ColG) - 1, (ColB) - 1, 1)
                                                End If
                                            End If
                                        End If
                                    Else
                                        If tmpSym > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(tmpSym, 0), tmpX + tx, ty + tmpHSrite, (ColR / 2) - 1, (ColG / 2) - 1, (ColB / 2) - 1, 0.5)
                                        g2.ResetTransform()
                                        If tmphSub > -1 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(tmphSub, 0), tmpX + tx, ty + tmpHSrite, (ColR / 2) - 1, (ColG / 2) - 1, (ColB / 2) - 1, 0.5)
                                        End If
                                    End If
                                Else
                                    ' A unit with no regime, or with no type found, gets its
                                    ' sprite untinted.
                                    If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then tmpHSrite = tmpHSrite - 8
                                    If tmpSym > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(tmpSym, 0), tmpX + tx, ty + tmpHSrite)
                                    g2.ResetTransform()
                                    If tmphSub > -1 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(tmphSub, 0), tmpX + tx, ty + tmpHSrite)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        WeaponSymbolFound = -1
                    End If
                Else
                    'LINEBREAK-----------COMMAND FLAGS:------------------------------------
                    If game.EditObj.HideUnit = 2 Then
                        ' Every unit that reaches this branch is an HQ, so tmpHSrite always ends
                        ' at 0 and the command sprite sits at the top of the counter.
                        If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                            tmpHSrite = 8
                        End If
                    End If
                    If game.Data.UnitObj(nr).IsHQ = True Then
                        tmpHSrite = 0
                    End If
                    WeaponSymbolFound = -1
                    RegimeCounter = game.Data.UnitObj(nr).Regime
                    If RegimeCounter > -1 Then
                        ' The command sprite defaults to the colour regime's HQSpriteNr. It is
                        ' replaced by the game.NATO entry when the historical unit's Counter is
                        ' above 0.
                        UseSprite = game.Data.RegimeObj(UseRegimeCounter).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            'draw specialised sign if used
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                UseSprite = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If
                        ' HQSpriteOverrule keeps the sprite's own colours; otherwise the tint is
                        ' Red2/Green2/Blue2 divided by 256. Every HQ case uses DrawMod.Draw, and
                        ' an HQ that cannot move draws at opacity 0.5 but with its colour
                        ' undimmed.
                        If game.Data.RegimeObj(UseRegimeCounter).HQSpriteOverrule = False Then
                            ColR = game.Data.RegimeObj(UseRegimeCounter).Red2 / 256
                            ColG = game.Data.RegimeObj(UseRegimeCounter).Green2 / 256
                            ColB = game.Data.RegimeObj(UseRegimeCounter).Blue2 / 256
                        Else
                            ColR = 1
                            ColG = 1
                            ColB = 1
                        End If

                        If CanMove Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(UseSprite, 0), tmpX + tx, ty + tmpHSrite, (ColR / 1.2) - 1, (ColG / 1.2) - 1, (ColB / 1.2) - 1, 1)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(UseSprite, 0), tmpX + tx, ty + tmpHSrite, (ColR) - 1, (ColG) - 1, (ColB) - 1, 1)
                            End If
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(UseSprite, 0), tmpX + tx, ty + tmpHSrite, (ColR) - 1, (ColG) - 1, (ColB) - 1, 0.5)
                        End If
                    End If
                End If
            End If

        Else
            ' In preview mode nothing is drawn here when OverrulePower is -9999 or rule variable
            ' 344 is 0. Historical types below 5 get their Counter sprite 8 pixels down, or at ty
            ' under rule 847. Other types get the overrule regime's HQ sprite, coloured the way a
            ' real HQ is.
            If OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(344) = 1 Then
                If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                    If game.Data.HistoricalUnitObj(OverruleHis).Counter > -1 Then
                        UseSprite = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                        UseSpriteSub = -1
                        tmpHSrite = 8
                        If game.Data.SFTypeObj(WeaponSymbolFound).SymbolOverrule = True Then
                            ColR = 1
                            ColG = 1
                            ColB = 1
                        Else
                            ColR = game.Data.RegimeObj(OverruleRegime).Red2 / 255
                            ColG = game.Data.RegimeObj(OverruleRegime).Green2 / 255
                            ColB = game.Data.RegimeObj(OverruleRegime).Blue2 / 255
                        End If
                        If game.Data.RuleVar(847) = 1 And OverruleHis > -1 Then tmpHSrite = tmpHSrite - 8
                        If ColR = 1 And ColG = 1 And ColB = 1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(UseSprite, 0), tmpX + tx, ty + tmpHSrite)
                            g2.ResetTransform()
                            If UseSpriteSub > -1 Then
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(UseSpriteSub, 0), tmpX + tx, ty + tmpHSrite)
                            End If
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(UseSprite, 0), tmpX + tx, ty + tmpHSrite, (ColR) - 1, (ColG) - 1, (ColB) - 1, 1)
                            g2.ResetTransform()
                            If UseSpriteSub > -1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(UseSpriteSub, 0), tmpX + tx, ty + tmpHSrite, (ColR) - 1, (ColG) - 1, (ColB) - 1, 1)
                            End If
                        End If
                    End If
                Else
                    tmpHSrite = 0
                    UseSprite = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
                    If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                        ColR = game.Data.RegimeObj(OverruleRegime).Red2 / 256
                        ColG = game.Data.RegimeObj(OverruleRegime).Green2 / 256
                        ColB = game.Data.RegimeObj(OverruleRegime).Blue2 / 256
                    Else
                        ColR = 1
                        ColG = 1
                        ColB = 1
                    End If
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(UseSprite, 0), tmpX + tx, ty + tmpHSrite, (ColR) - 1, (ColG) - 1, (ColB) - 1, 1)
                    g2.ResetTransform()
                End If
            End If
        End If

        'LINEBREAK---------------------------------------------------------------------------------------------------------------------------------------------------------
        'display rof
        If OverruleHis = -1 Then
            ' Every label below uses the colour regime's Red2/Green2/Blue2 as 0–255 values, passed
            ' straight into Color.FromArgb.
            RegimeCounter = game.Data.UnitObj(nr).Regime
            ColR = game.Data.RegimeObj(UseRegimeCounter).Red2
            ColG = game.Data.RegimeObj(UseRegimeCounter).Green2
            ColB = game.Data.RegimeObj(UseRegimeCounter).Blue2

            ColR2 = 0
            ColB2 = 0
            ColG2 = 0
            If ColR < 128 And ColG < 128 And ColB < 128 Then
                ColR2 = 255
                ColB2 = 255
                ColG2 = 255
            End If
            ' At Recon.x 2, Recon.y is passed to GetPower; otherwise -1 and FullRecon are passed.
            ' The last argument is True only under rule variable 847, the same rule that swaps the
            ' strength number for a bar below.
            If Recon.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    tmpPower = game.HandyFunctionsObj.GetPower(nr, (game.Data.Turn), False, False, True, Recon.y, False, True)
                Else
                    tmpPower = game.HandyFunctionsObj.GetPower(nr, (game.Data.Turn), False, False, True, Recon.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    tmpPower = game.HandyFunctionsObj.GetPower(nr, (game.Data.Turn), False, False, True, -1, FullRecon, True)
                Else
                    tmpPower = game.HandyFunctionsObj.GetPower(nr, (game.Data.Turn), False, False, True, -1, FullRecon, False)
                End If
            End If
        End If
        ' The power shown is capped at 999. OverrulePower then replaces it, and -9999 marks that
        ' no power text is wanted. In preview mode without OverrulePower, tmpPower is still 0 from
        ' its declaration.
        If tmpPower > 999 Then tmpPower = 999

        If OverrulePower > -1 Then tmpPower = OverrulePower Else If OverrulePower = -9999 Then tmpPower = -9999
        ' Previews take their text colour from the overrule regime instead.
        If OverruleHis > -1 Then
            ColR = game.Data.RegimeObj(OverruleRegime).Red2
            ColG = game.Data.RegimeObj(OverruleRegime).Green2
            ColB = game.Data.RegimeObj(OverruleRegime).Blue2
        End If

        ' SideWidth is the x offset of text inside the counter. The base of 8 leaves room for the
        ' stripe and is where the centring below starts.
        SideWidth = 8
        ' Text appears only above Recon level 1 or in preview mode. Otherwise the final Else
        ' prints a question mark in place of the power.
        If Recon.x > 1 Or OverruleHis > -1 Then

            'LINEBREAK DISPLAY HISTORICAL COUNTER AND DESIGNATION

            If OverruleHis = -1 Then
                tmpHis = game.Data.UnitObj(nr).Historical
            Else
                tmpHis = OverruleHis
            End If
            ' And binds before Or, so the historical label is drawn when HideUnit is 2 for a
            ' historical unit, or for any preview.
            If game.EditObj.HideUnit = 2 And tmpHis > -1 Or OverruleHis > -1 Then
                ' A power of -9999 suppresses the label, so a preview can show a bare symbol.
                If tmpHis > -1 And tmpPower <> -9999 Then


                    Str1 = game.Data.HistoricalUnitObj(tmpHis).CounterString
                    ' Only the first letter is upper-cased; the rest of CounterString stays as
                    ' stored.
                    Str1 = UCase(Left(Str1, 1)) & Mid(Str1, 2)

                    ' This is a numeric test. Str puts a leading space before a non-negative
                    ' number, so both sides are trimmed before comparing. "21" round-trips and
                    ' gets a suffix; "21st" or "Guards" do not, since Val stops at the first
                    ' non-digit.
                    Str2 = Str(Val(Str1)) 'convert string to saving type
                    If Trim(Str1) = Trim(Str2) Then
                        Str1 = Trim(Str1)
                        tmp = Val(Str1)
                        Str2 = ""
                        ' Ordinal suffix: a last digit of 1, 2 or 3 gives st, nd or rd, unless the
                        ' last two digits are 11, 12 or 13, which take th. Examples: 21 gives st,
                        ' 112 gives th, 103 gives rd.
                        If (tmp + 10) Mod 10 = 1 And Not (tmp + 100) Mod 100 = 11 Then
                            Str2 = Str2 & "st"
                        Else
                            If (tmp + 10) Mod 10 = 2 And Not (tmp + 100) Mod 100 = 12 Then
                                Str2 = Str2 & "nd"
                            Else
                                If (tmp + 10) Mod 10 = 3 And Not (tmp + 100) Mod 100 = 13 Then
                                    Str2 = Str2 & "rd"
                                Else
                                    Str2 = Str2 & "th"
                                End If
                            End If
                        End If

                        ' The number and suffix are measured in their own fonts and centred
                        ' together in a 33-pixel band from x = 8. With widths 15 and 10, 8 + (33 -
                        ' 25) / 2 = 12.
                        tmpSize2 = g2.MeasureString(Str2, stdFont2)
                        tmp = tmpSize2.Width
                        tmpSize = g2.MeasureString(Str1, stdFont1)

                        tmp = tmp + tmpSize.Width
                        SideWidth = 8 + (((33) - tmp) / 2)

                        ' tmpWidth is reused as a flag. It is 1 for non-HQ units and for preview
                        ' types below 5, which draw the label along the top edge at ty; HQs draw
                        ' it lower, at ty + 22.
                        tmpWidth = 0
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                                tmpWidth = 1
                            End If
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then
                                tmpWidth = 1
                            End If
                        End If
                        If tmpWidth = 1 Then
                            'start counter
                            If CanMove = True Or OverruleHis > -1 Then
                                ' The nr > -1 check guards the dimming lookup, so a call without a
                                ' real unit gets full colour.
                                If nr > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                End If
                            Else
                                ' A unit that cannot move draws its text at alpha 128. Own units
                                ' that moved or attacked divide each channel by 1.2, so Red2 240
                                ' becomes 200.
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty, Color.FromArgb(128, (ColR), (ColG), (ColB)), False)
                            End If

                            ' The suffix starts where the number ends, pulled back 4 pixels
                            ' against the padding MeasureString adds. In the example, 12 + 15 - 4
                            ' = 23.
                            SideWidth = SideWidth + (tmpSize.Width - 4)
                            'end counter

                            'start designation
                            If CanMove = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str2), stdFont2, tx + SideWidth, ty, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str2), stdFont2, tx + SideWidth, ty, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str2), stdFont2, tx + SideWidth, ty, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str2), stdFont2, tx + SideWidth, ty, Color.FromArgb(128, (ColR), (ColG), (ColB)), False)
                            End If
                            'end designation
                        Else
                            'start counter
                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty + 22, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty + 22, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty + 22, Color.FromArgb(128, (ColR), (ColG), (ColB)), False)
                            End If

                            SideWidth = SideWidth + (tmpSize.Width - 4)
                            'end counter

                            'start designation
                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str2), stdFont2, tx + SideWidth, ty + 22, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str2), stdFont2, tx + SideWidth, ty + 22, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str2), stdFont2, tx + SideWidth, ty + 22, Color.FromArgb(128, (ColR), (ColG), (ColB)), False)
                            End If
                        End If
                        'end designation
                    Else
                        ' Non-numeric labels use the same HQ versus non-HQ split as numeric ones.
                        tmpWidth = 0
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                                tmpWidth = 1
                            End If
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then
                                tmpWidth = 1
                            End If
                        End If
                        If tmpWidth = 1 Then
                            ' A non-HQ label narrower than 30 pixels in stdFont1 is centred in a
                            ' 30-pixel band from x = 8, so width 20 gives 8 + 5 = 13. A wider
                            ' label is remeasured in stdFont2 and centred in 32 pixels from x = 6
                            ' instead.
                            tmpSize = g2.MeasureString(Str1, stdFont1)
                            tmp = tmpSize.Width
                            SideWidth = SideWidth + ((30 - (tmp)) / 2)
                            If tmp < 30 Then
                                If CanMove = True Or OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)), False)
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty, Color.FromArgb(128, (ColR), (ColG), (ColB)), False)
                                End If
                            Else
                                tmpSize = g2.MeasureString(Str1, stdFont2)
                                tmp = tmpSize.Width
                                SideWidth = 6 + ((32 - (tmp)) / 2)
                                'Draws the NATO Unit Designation
                                If CanMove = True Or OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont2, tx + SideWidth, ty, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)), False)
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont2, tx + SideWidth, ty, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont2, tx + SideWidth, ty, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont2, tx + SideWidth, ty, Color.FromArgb(128, (ColR), (ColG), (ColB)), False)
                                End If
                            End If
                        Else
                            'remove text from alternative hq since it only shows the nationality
                            Str1 = Left(Str1, Len(Str1))
                            ' An HQ label loses one character at a time until it measures at most
                            ' 35 pixels in stdFont1. It is then centred in 32 pixels from
                            ' SideWidth and drawn at ty + 22. Each pass remeasures, so the cost
                            ' grows with every character removed.
                            tmpSize = g2.MeasureString(Str1, stdFont1)
                            tmp = tmpSize.Width
                            Do While tmp > 35
                                Str1 = Left(Str1, Len(Str1) - 1)
                                tmpSize = g2.MeasureString(Str1, stdFont1)
                                tmp = tmpSize.Width
                            Loop

                            SideWidth = SideWidth + ((32 - (tmp)) / 2)
                            If CanMove = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty + 16 + 6, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty + 16 + 6, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty + 16 + 6, Color.FromArgb(255, (ColR), (ColG), (ColB)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(Str1), stdFont1, tx + SideWidth, ty + 16 + 6, Color.FromArgb(128, (ColR), (ColG), (ColB)), False)
                            End If
                        End If
                    End If
                End If


                'LINEBREAK DISPLAY STATISTICS ONLY IF THERE IS NO ALTERNATIVE HISTORY OVERRULE FOR DISPLAY
                If OverruleHis = -1 Then

                    'LINEBREAK DISPLAY UNIT POWER
                    If game.Data.UnitObj(nr).IsHQ = False Then
                        ' For real non-HQ units the strength number is centred on x = 21 (6 + 15);
                        ' a number 12 pixels wide starts at 15.
                        tmpSize = g2.MeasureString(Trim(Str(tmpPower)), stdFont2)
                        SideWidth = 6 + ((15) - (tmpSize.Width / 2))

                        If game.Data.RuleVar(847) = 1 Then

                            ' Under rule variable 847 strength becomes a vertical bar. PrintRoF is
                            ' current power as a percentage of StartPower. A StartPower of 0 falls
                            ' back to the current power (100%), and 1 prevents dividing by zero
                            ' when both are 0.
                            TempPowerPerc = tmpPower
                            AverageRdn = game.HandyFunctionsObj.GetBreakPercent(nr)
                            RearEchelon = game.Data.RuleVar(307)
                            tmpAverage = game.Data.UnitObj(nr).StartPower
                            If tmpAverage = 0 Then tmpAverage = TempPowerPerc
                            If tmpAverage = 0 Then tmpAverage = 1
                            PrintRoF = Int(TempPowerPerc / tmpAverage * 100)

                            ' tmpWidth becomes the number of empty pixels at the top of the bar,
                            ' floored at 0 so a unit over full strength shows a full bar. Example:
                            ' StartPower 200 and power 150 give PrintRoF 75 and 14 - Int(10.5) =
                            ' 4, so the fill is 11 pixels tall from ty + 20.
                            tmpWidth = 14 - Int(TempPowerPerc / tmpAverage * 14)

                            If tmpWidth < 0 Then tmpWidth = 0
                            If TempPowerPerc > 0 Then
                                ' SmoothingMode stays None on g2 for the rest of this call.
                                g2.SmoothingMode = Drawing2D.SmoothingMode.None
                                tmpRect.X = tx + 2
                                tmpRect.Y = ty + 15
                                tmpRect.Width = 5
                                tmpRect.Height = 16
                                ' Draw order: an alpha-128 black block as background, then the
                                ' coloured fill, then an alpha-205 black outline over the same
                                ' 5×16 area. Nothing is drawn when power is 0 or below.
                                DrawMod.DrawBlock(g2, tmpRect.X, tmpRect.Y, tmpRect.Width, tmpRect.Height, 0, 0, 0, 128)

                                tmpRect.X = tx + 3
                                tmpRect.Y = ty + 16
                                tmpRect.Width = 4
                                tmpRect.Height = 15
                                ' Fill colour: green at 100% or more, yellow at 20 points or more
                                ' above the GetBreakPercent value, orange at or above that value,
                                ' and red below it. With a value of 40, 75% is yellow and 50% is
                                ' orange.
                                If PrintRoF >= 100 Then
                                    DrawMod.DrawBlock(g2, tmpRect.X, tmpRect.Y + tmpWidth, tmpRect.Width, tmpRect.Height - tmpWidth, 0, 255, 0, 205)
                                Else
                                    If PrintRoF >= AverageRdn + 20 Then
                                        DrawMod.DrawBlock(g2, tmpRect.X, tmpRect.Y + tmpWidth, tmpRect.Width, tmpRect.Height - tmpWidth, 235, 235, 0, 205)
                                    Else
                                        If PrintRoF >= AverageRdn Then
                                            DrawMod.DrawBlock(g2, tmpRect.X, tmpRect.Y + tmpWidth, tmpRect.Width, tmpRect.Height - tmpWidth, 255, 155, 0, 205)
                                        Else
                                            DrawMod.DrawBlock(g2, tmpRect.X, tmpRect.Y + tmpWidth, tmpRect.Width, tmpRect.Height - tmpWidth, 235, 0, 0, 205)
                                        End If
                                    End If
                                End If


                                tmpRect.X = tx + 2 : tmpRect.Y = ty + 15 : tmpRect.Width = 5 : tmpRect.Height = 16
                                DrawMod.DrawRectangle(g2, tmpRect.X, tmpRect.Y, tmpRect.Width, tmpRect.Height, 0, 0, 0, 205, 1)

                            End If
                        Else
                            ' Without rule variable 847 the number is printed at ty + 26, dimmed
                            ' and faded by the same rules as the labels.
                            If CanMove = True Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    'LINEBREAK DISPLAY COSTS / READYNESS
                                    DrawMod.DrawTextColoured(g2, Trim(Str(tmpPower)), stdFont2, tx + SideWidth, ty + 16 + 10, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)))
                                Else
                                    'LINEBREAK DISPLAY COSTS / READYNESS
                                    DrawMod.DrawTextColoured(g2, Trim(Str(tmpPower)), stdFont2, tx + SideWidth, ty + 16 + 10, Color.FromArgb(255, (ColR), (ColG), (ColB)))
                                End If
                            Else
                                'LINEBREAK DISPLAY COSTS / READYNESS
                                DrawMod.DrawTextColoured(g2, Trim(Str(tmpPower)), stdFont2, tx + SideWidth, ty + 16 + 10, Color.FromArgb(128, (ColR), (ColG), (ColB)))
                            End If
                        End If
                    End If
                Else
                    'do drawing code for alternative history units if show historical units is set to false
                    If game.Data.HistoricalUnitObj(tmpHis).Type < 5 Or tmpPower = -9999 Then
                        ' Previews with a type below 5 print the power turned on its side near the
                        ' left edge, centred on ty + 26. A power of -9999 prints nothing.
                        If tmpPower = -9999 Then
                        Else
                            Str1 = Trim(Str(tmpPower))
                            tmpSize = g2.MeasureString(Str1, stdFont2)
                            DrawMod.DrawTextVert(g3, Trim(Str(tmpPower)), stdFont2, tx + 1, ty + 26 - (tmpSize.Width / 2))
                        End If
                    End If
                End If
            Else
                ' A visible unit without a historical label ends up here, and WeaponSymbolFound is
                ' reused as a 1/0 flag for whether to print power. Under rule variable 331 nothing
                ' is printed when the type of the first SF entry is Unique, or when the unit has
                ' no SF entries.
                WeaponSymbolFound = 1
                If game.Data.RuleVar(331) = 1 Then
                    'subtract type counter if unique aircraft are separate counters
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then WeaponSymbolFound = 0
                    Else
                        WeaponSymbolFound = 0
                    End If
                End If
                If WeaponSymbolFound = 1 Then
                    'LINEBREAK DISPLAY STATISTICS UI

                    'LINEBREAK DISPLAY UNIT POWER
                    tmpSize = g2.MeasureString(Trim(Str(tmpPower)), stdFont1)
                    ' The power number, in stdFont1 with a dark backing colour, is centred on x =
                    ' 21 at ty + 22 and dimmed or faded like the labels.
                    SideWidth = 8 + ((13) - (tmpSize.Width / 2))
                    If CanMove = True Then
                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then

                            'LINEBREAK DISPLAY COSTS / READYNESS
                            DrawMod.DrawTextVic3(g2, Trim(Str(tmpPower)), stdFont1, tx + SideWidth, ty + 16 + 6, Color.FromArgb(255, (ColR / 1.2), (ColG / 1.2), (ColB / 1.2)), Color.FromArgb(196, 0, 0, 0))
                        Else

                            'LINEBREAK DISPLAY COSTS / READYNESS
                            DrawMod.DrawTextVic3(g2, Trim(Str(tmpPower)), stdFont1, tx + SideWidth, ty + 16 + 6, Color.FromArgb(255, (ColR), (ColG), (ColB)), Color.FromArgb(196, 0, 0, 0))
                        End If
                    Else

                        'LINEBREAK DISPLAY COSTS / READYNESS
                        DrawMod.DrawTextVic3(g2, Trim(Str(tmpPower)), stdFont1, tx + SideWidth, ty + 16 + 6, Color.FromArgb(128, (ColR), (ColG), (ColB)), Color.FromArgb(196, 0, 0, 0))

                    End If
                End If
            End If
        Else
            ' Below Recon level 2 the power is hidden. The same Unique test decides whether a "?"
            ' is drawn, centred on x = 20 and always in full colour.
            WeaponSymbolFound = 1
            If game.Data.RuleVar(331) = 1 Then
                'subtract type counter if unique aircraft are separate counters
                If game.Data.UnitObj(nr).SFCount > -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then WeaponSymbolFound = 0
                Else
                    WeaponSymbolFound = 0
                End If
            End If
            If WeaponSymbolFound = 1 Then
                'LINEBREAK DISPLAY UNKNOWN POWER
                tmpSize = g2.MeasureString("?", stdFont1)
                SideWidth = 7 + ((13) - (tmpSize.Width / 2))
                DrawMod.DrawTextVic3(g2, "?", stdFont1, tx + SideWidth, ty + 16 + 6, Color.FromArgb(255, (ColR), (ColG), (ColB)), Color.FromArgb(196, 0, 0, 0))
            End If
        End If

        ' Status markers appear only for real units of the regime whose turn it is, and only while
        ' rule variable 334 is 0.
        If OverruleHis = -1 Then


            If game.Data.RuleVar(334) = 0 Then

                If game.Data.Turn = game.Data.UnitObj(nr).Regime Then

                    UseSprite = 0
                    ' The supply dot is drawn only when UnitSupplyUse is above 0. Its colour
                    ' follows SupplyIn as a whole percentage of SupplyInReq: above 60 green, above
                    ' 30 yellow, otherwise red; 40 of 100 gives 40%, yellow. With SupplyInReq not
                    ' above 0, the dot is green for a unit without an HQ or with SupplyInReq
                    ' exactly 0, and black otherwise.
                    If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                        If game.Data.UnitObj(nr).SupplyInReq > 0 Then
                            tmpPower = Int((game.Data.UnitObj(nr).SupplyIn * 100) / game.Data.UnitObj(nr).SupplyInReq)
                            If tmpPower > 60 Then
                                ColR = 0
                                ColG = 255
                                ColB = 0
                            Else
                                If tmpPower > 30 Then
                                    ColR = 255
                                    ColG = 255
                                    ColB = 0
                                Else
                                    ColR = 255
                                    ColG = 0
                                    ColB = 0
                                End If
                            End If
                        Else
                            If game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq = 0 Then
                                ColR = 0
                                ColG = 255
                                ColB = 0
                            Else
                                ColR = 0
                                ColG = 0
                                ColB = 0
                            End If
                        End If

                        ' Under rule variable 847 the dot is 3×3 at ty + 10; otherwise it is 4×4
                        ' at ty + 26. Both get a dark outline.
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlock(g2, tx + 3, ty + 10, 3, 3, ColR, ColG, ColB, 255)
                            DrawMod.DrawRectangle(g2, tx + 3, ty + 10, 3, 3, 0, 0, 0, 200, 1)
                        Else
                            DrawMod.DrawBlock(g2, tx + 2, ty + 26, 4, 4, ColR, ColG, ColB, 255)
                            DrawMod.DrawRectangle(g2, tx + 2, ty + 26, 4, 4, 0, 0, 0, 200, 1)
                        End If

                    End If

                    If game.EditObj.HideUnit <> 2 Then 'don't show TEC if visibility of units is zero

                        'LINEBREAK DISPLAY READYNESS
                        tmpPower = game.HandyFunctionsObj.GetAverageRdn(nr)
                        ' The value from GetAverageRdn picks the colour: above 50 green, above 25
                        ' yellow, above 10 violet (100, 0, 255), above 0 red, and black at 0 or
                        ' below.
                        If tmpPower > 50 Then
                            ColR = 0
                            ColG = 255
                            ColB = 0
                        Else
                            If tmpPower > 25 Then
                                ColR = 255
                                ColG = 255
                                ColB = 0
                            Else
                                If tmpPower > 10 Then
                                    ColR = 100
                                    ColG = 0
                                    ColB = 255
                                Else
                                    If tmpPower > 0 Then
                                        ColR = 255
                                        ColG = 0
                                        ColB = 0
                                    Else
                                        ColR = 0
                                        ColG = 0
                                        ColB = 0
                                    End If
                                End If
                            End If
                        End If
                        ' A 33-pixel black track is drawn, then a fill of Int(33 × value / 100)
                        ' pixels, so a value of 60 gives 19. Under rule variable 847 the bar is 1
                        ' pixel tall at ty + 35 with alpha 200; otherwise it is 2 pixels tall at
                        ' ty + 34 and opaque.
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 7, 33, 1, 0, 0, 0, 200)
                            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 7, Int(33 * (tmpPower / 100)), 1, ColR, ColG, ColB, 200)
                        Else
                            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, 33, 2, 0, 0, 0, 255)
                            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, Int(33 * (tmpPower / 100)), 2, ColR, ColG, ColB, 255)
                        End If
                    End If
                End If
            End If
        End If

        ' Only a Graphics this method created is disposed; a caller's target stays open. With a
        ' target supplied the function returns Nothing, because the result is assigned only here.
        If IsNothing(toG) Then
            ' The bitmap returned is the tmpbmp2 field itself, not a copy.
            DrawUnit = tmpbmp2
            g2.Dispose()
        End If

    End Function

End Class
