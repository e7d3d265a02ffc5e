' Renders one large unit counter by layering its parts onto a Graphics in a fixed order:
' background tile, HQ colour strip, HQ card stack, national icon, unit or HQ symbol, designation
' text, strength number, an optional stat column and a supply marker. DrawUnitBig reads all game
' state through game.Data and game.EditObj. It draws through the class-level g2, which wraps
' either the caller's Graphics or the shared tmpbmp2b buffer. Each later layer paints over the
' earlier ones, so moving a block changes what stays visible. The Overrule parameters draw a
' historical unit's counter from a historical index and regime instead of a live unit's state.
Partial Public Class CustomBitmapClass


    ''' <summary>
    ''' Returns tmpbmp2b when toG is Nothing. Otherwise it draws at tx,ty on toG and returns
    ''' Nothing, because UnitBitmap is only assigned in the first case. nr indexes game.Data.UnitObj
    ''' and is still read in some overrule text branches, so it has to be a valid unit index there
    ''' too. OverrulePower of 0 or more replaces the computed strength, and -9999 suppresses the
    ''' designation text. The offsets below assume a 74 pixel square counter with its corner at
    ''' tx,ty.
    ''' </summary>
    Public Function DrawUnitBig(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1) As Bitmap
        Dim his As Integer

        Dim HQ As Integer
        Dim IsAttacking As Boolean
        Dim regcol As Integer
        Dim CanMove As Boolean
        Dim PeopleNr As Integer
        Dim CurrentRegime As Integer
        Dim Highlight As Boolean
        Dim spr As Integer = 0
        Dim maxpower As Integer = 0
        Dim powerpts As Integer = 0
        Dim x As Integer
        Dim x2 As Integer
        Dim BoxSize As SizeF = New SizeF
        Dim BoxSize2 As SizeF = New SizeF
        Dim code As Integer
        Dim SymbolCounterAttacking As Integer = 0
        Dim SymbolCounter(0) As Integer
        Dim sf As Integer
        Dim sfid As Integer
        Dim qty As Integer
        Dim symgr As Integer
        Dim symweight As Integer
        Dim symgroup As Integer
        Dim symid As Integer
        Dim YOffset As Integer
        Dim contact As Coordinate
        Dim red As Single
        Dim green As Single
        Dim blue As Single
        Dim red2 As Single
        Dim green2 As Single
        Dim blue2 As Single
        Dim mred As Integer
        Dim mgreen As Integer
        Dim mblue As Integer
        Dim s As String
        Dim s3 As String
        Dim s4 As String
        Dim UnitBitmap As Bitmap

        ' SymbolCounter is indexed first by symbol group and later by subformation type id, so it
        ' gets at least 101 slots or SFTypeCounter + 1, whichever is larger.
        If game.Data.SFTypeCounter < 101 Then
            ReDim SymbolCounter(100)
        Else
            ReDim SymbolCounter(game.Data.SFTypeCounter)
        End If

        ' With RuleVar(344) at 0, HideUnit mode 2 is lowered to 1 on the shared EditObj, so the
        ' change persists for every later draw and not just this counter.
        If game.Data.RuleVar(344) = 0 Then
            If game.EditObj.HideUnit = 2 Then
                game.EditObj.HideUnit = 1
            End If
        End If

        ' g2 is a class field. With a caller Graphics it draws straight onto that surface and is
        ' not disposed at the end. Otherwise it wraps tmpbmp2b, cleared to fully transparent so no
        ' earlier counter shows through.
        If IsNothing(toG) = False Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        If OverruleHis = -1 Then

            ' contact.x works as a knowledge level: 3 for own units, before round 1, or with fog
            ' of war off, and otherwise whatever GetReconMinusHide returns. Further down, a level
            ' above 1 unlocks the HQ strip, the symbol and the text. Exactly 2 also passes
            ' contact.y to GetPower, and 3 or more adds the stat column. In the overrule path
            ' contact keeps its default of 0.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                contact.x = 3
            Else
                contact = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn)
            End If

            ' HQ is the unit whose colours fill the strip on the left: the unit itself when it is
            ' an HQ, otherwise its parent. The parent can be -1, which skips the strip.
            If game.Data.UnitObj(nr).IsHQ = True Then
                HQ = nr
            Else
                HQ = game.Data.UnitObj(nr).HQ
            End If

            ' Only own units in a played round get a real movement check, and units off the map (X
            ' of -1) count as unable to move. Everything else is treated as movable, so other
            ' sides' counters never use the faded, half-alpha style drawn for CanMove = False.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    CanMove = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    CanMove = False
                End If
            Else
                CanMove = True
            End If

            Highlight = False

            ' For order types 2 and 11 to 15, units gathered in TempUnitList are flagged as
            ' attackers. The flag only shows when ShowAttacker is set, as a double outline around
            ' the tile.
            If game.EditObj.OrderType = 2 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Highlight = False
                    IsAttacking = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Highlight = False
                    IsAttacking = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Highlight = False
                    IsAttacking = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Highlight = False
                    IsAttacking = True
                End If
            End If
            If game.EditObj.OrderType = 14 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Highlight = False
                    IsAttacking = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Highlight = False
                    IsAttacking = True
                End If
            End If

            ' Order types 9 and 19 highlight both the ordering unit and its target; types 3 and 33
            ' highlight only the ordering unit. These checks and the two that follow only ever set
            ' Highlight to True, so any one of them is enough to highlight the counter.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then
                    Highlight = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    Highlight = True
                End If
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then
                    Highlight = True
                End If
            End If

            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then
                    Highlight = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    Highlight = True
                End If
            End If

            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then
                    Highlight = True
                End If
            End If

            ' forcehighlight alone is not enough: it highlights only when nr is also the selected
            ' unit.
            If forcehighlight = True Then
                If game.EditObj.UnitSelected = nr Then
                    Highlight = True
                End If
            End If

            ' While the supply layer is on, every unit whose HQ field equals LayerSupplyHQ is
            ' highlighted. The HQ unit itself matches only if its own HQ field has that value.
            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    Highlight = True
                End If
            End If

            'calculate CurrentRegime
            CurrentRegime = game.Data.UnitObj(nr).Regime
            ' regcol picks whose art and text colours are used: the unit's regime, unless its
            ' people define RegCol. In that case RegCol drives the cached tile, national icon, HQ
            ' sprite and text colour. CurrentRegime and the unit's regime still drive mirroring,
            ' extra graphics and the large symbol tints.
            PeopleNr = game.HandyFunctionsObj.GetUnitPeople(nr)

            regcol = CurrentRegime
            If game.Data.PeopleObj(PeopleNr).RegCol > -1 Then
                regcol = game.Data.PeopleObj(PeopleNr).RegCol
            End If

            ' TempCounterBig is built on first use and then reused. OverruleRegime gets the same
            ' treatment, so its tile exists if the overrule path draws it.
            If IsNothing(game.Data.RegimeObj(regcol).TempCounterBig) = True Then
                game.Data.RegimeObj(regcol).DoTempCounterBig()
            End If
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) = True Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If
            End If

            'draw presets
            If game.Data.UnitObj(nr).Regime = -1 Then
                ' A unit without a regime gets the plain DEFAULTCOUNTER art, with no tint,
                ' highlight or attacker outline.
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)

            Else
                ' Historical colour offsets apply only when RuleVar(344) is 1. Otherwise mred,
                ' mgreen and mblue keep their default of 0 and leave the base colour unchanged.
                ' The offsets are added to the base channel before it is scaled.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    mred = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    mgreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    mblue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' A people colour (Red above -1) wins over the regime colour. Each channel is
                ' (base + offset) / 256, clamped to 0..1, and DrawMod.Draw receives it minus 1.
                ' For example, a people red of 200 with offset 20 gives 220 / 256 ≈ 0.86 and
                ' passes about -0.14, while a channel of 0 passes -1.
                If game.Data.PeopleObj(PeopleNr).Red > -1 Then

                    If Highlight = False Then
                        red = (game.Data.PeopleObj(PeopleNr).Red + mred) / 256
                        green = (game.Data.PeopleObj(PeopleNr).Green + mgreen) / 256
                        blue = (game.Data.PeopleObj(PeopleNr).Blue + mblue) / 256

                        If red > 1 Then red = 1
                        If green > 1 Then green = 1
                        If blue > 1 Then blue = 1
                        If 0 > red Then red = 0
                        If 0 > green Then green = 0
                        If 0 > blue Then blue = 0

                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + red, -1 + green, -1 + blue, 1)

                        ' Attackers get two outlines: a white 74 pixel square on the edge and a
                        ' black 72 pixel square one pixel inside. Both are drawn after the tile so
                        ' they sit on top of it.
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        End If
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If

                    Else
                        ' The highlighted version adds 0.4 to each channel after scaling.
                        red = 0.4 + (game.Data.PeopleObj(PeopleNr).Red + mred) / 256
                        ' Example: a base green of 128 with no offset gives 0.5 + 0.4 = 0.9. Any
                        ' base of 154 or more passes 1 and is clamped, so DrawMod.Draw receives 0
                        ' for that channel.
                        green = 0.4 + (game.Data.PeopleObj(PeopleNr).Green + mgreen) / 256
                        blue = 0.4 + (game.Data.PeopleObj(PeopleNr).Blue + mblue) / 256

                        If red > 1 Then red = 1
                        If green > 1 Then green = 1
                        If blue > 1 Then blue = 1
                        If 0 > red Then red = 0
                        If 0 > green Then green = 0
                        If 0 > blue Then blue = 0

                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + red, -1 + green, -1 + blue, 1)

                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        End If
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    End If


                ElseIf mred <> 0 Or mgreen <> 0 Or mblue <> 0 Then
                    If Highlight = False Then
                        ' Regime colours are used here only because a historical offset is
                        ' non-zero. For example, regime blue 100 with offset 30 gives 130 / 256 ≈
                        ' 0.51. This branch reads CurrentRegime, not regcol.
                        red = (game.Data.RegimeObj(CurrentRegime).Red + mred) / 256
                        green = (game.Data.RegimeObj(CurrentRegime).Green + mgreen) / 256
                        blue = (game.Data.RegimeObj(CurrentRegime).Blue + mblue) / 256

                        If red > 1 Then red = 1
                        If green > 1 Then green = 1
                        If blue > 1 Then blue = 1
                        If 0 > red Then red = 0
                        If 0 > green Then green = 0
                        If 0 > blue Then blue = 0


                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + red, -1 + green, -1 + blue, 1)

                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        End If
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    Else
                        red = 0.4 + (game.Data.RegimeObj(CurrentRegime).Red + mred) / 256
                        green = 0.4 + (game.Data.RegimeObj(CurrentRegime).Green + mgreen) / 256
                        blue = 0.4 + (game.Data.RegimeObj(CurrentRegime).Blue + mblue) / 256

                        If red > 1 Then red = 1
                        If green > 1 Then green = 1
                        If blue > 1 Then blue = 1
                        If 0 > red Then red = 0
                        If 0 > green Then green = 0
                        If 0 > blue Then blue = 0

                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + red, -1 + green, -1 + blue, 1)

                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        End If
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If

                    End If
                Else

                    ' With no people colour and no historical offset, the prebuilt regcol tiles
                    ' are drawn unchanged. The highlighted look comes from the separate
                    ' TempCounterBigHigh image rather than from a tint.
                    If Highlight = False Then
                        DrawMod.DrawSimple(g2, game.Data.RegimeObj(regcol).TempCounterBig, tx, ty)
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        End If
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    Else
                        DrawMod.DrawSimple(g2, game.Data.RegimeObj(regcol).TempCounterBigHigh, tx, ty)
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        End If
                        If IsAttacking = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If
            End If
        Else
            ' The overrule path draws a background only when both a historical index and a regime
            ' are given, using that regime's cached tile untinted.
            If OverruleHis > -1 And OverruleRegime > -1 Then
                'draw presets
                If OverruleRegime > -1 Then
                    If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) = True Then
                        game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                    End If
                End If
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, tx, ty)
            End If
        End If

        If OverruleHis = -1 Then

            ' Xd is a horizontal offset added to every symbol and HQ sprite position; it is 0 in
            ' every case here.
            Dim Xd As Integer

            Xd = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                Xd = 0
            End If
            ' The HQ strip is a vertical gradient from the HQ's colour to that colour 66 lower per
            ' channel, floored at 0; for example, (100, 50, 30) fades to (34, 0, 0). With
            ' RuleVar(847) at 1 it is 18 pixels wide at alpha 170 for every side. Otherwise it is
            ' 14 wide: opaque for own HQs or in round 0, and alpha 128 for others.
            If contact.x > 1 Then

                If HQ > -1 Then
                    red = game.Data.UnitObj(HQ).Red
                    green = game.Data.UnitObj(HQ).Green
                    blue = game.Data.UnitObj(HQ).Blue
                    red2 = red - 66
                    green2 = green - 66
                    blue2 = blue - 66
                    If 0 > red2 Then red2 = 0
                    If 0 > green2 Then green2 = 0
                    If 0 > blue2 Then blue2 = 0

                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then

                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, red, green, blue), Color.FromArgb(170, red2, green2, blue2))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(255, red, green, blue), Color.FromArgb(255, red2, green2, blue2))
                        End If

                    Else

                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, red, green, blue), Color.FromArgb(170, red2, green2, blue2))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(128, red, green, blue), Color.FromArgb(128, red2, green2, blue2))
                        End If
                    End If

                End If

            End If

            ' Allied or own historical HQs show one mini card per hand card. HandCardCounter + 1
            ' cards are stacked 6 pixels apart starting at ty + 19. A counter of 2 draws three
            ' cards at ty + 19, 25 and 31, and -1 draws none.
            If game.Data.UnitObj(nr).IsHQ = True Then

                If game.Data.UnitObj(nr).Historical > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then

                        'draw cards
                        '-----------------------------------------------------------------------------------
                        x2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1
                        If x2 > 0 Then
                            For i3 As Integer = 1 To x2
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARDBIG, 0), tx + 2, ty + 13 + 6 * i3)
                            Next
                        End If
                    End If
                End If
            End If

            ' The national icon uses variant 1 at tx + 2 in RuleVar(847) mode and variant 0 at tx
            ' + 4 otherwise. It always comes from regcol, whatever the knowledge level.
            If game.Data.RuleVar(847) = 1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(regcol).NationalIconSprite, 1), tx + 2, ty + 1)
            Else
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(regcol).NationalIconSprite, 0), tx + 4, ty + 1)
            End If

            '---------------------------------------------------- symbol draw
            Dim spr2 As Integer = -1
            maxpower = -1
            Dim xoff As Integer
            Dim yoff As Integer
            Dim tsizeX As Integer
            Dim tsizeY As Integer
            Dim symcol As Integer

            ' Symbol selection runs in two passes for non-HQ units. The first sums weight times
            ' quantity per symbol group and keeps the group with the largest total. Ties keep the
            ' group that reached the total first, because the test is strictly greater.
            If contact.x > 1 Then
                If game.Data.UnitObj(nr).IsHQ = False Then
                    Dim historyflashing As Boolean
                    historyflashing = True
                    If historyflashing = True Then

                        ' Example: two group 1 subformations with weight 2 and quantities 3 and 4
                        ' total 14, which beats a single group 5 subformation of weight 10 and
                        ' quantity 1. symgroup starts at 0 and maxpower at -1, so the first
                        ' counted group always takes over.
                        For i As Integer = 0 To game.Data.UnitObj(nr).SFCount
                            sf = game.Data.UnitObj(nr).SFList(i)
                            sfid = game.Data.SFObj(sf).Type
                            qty = game.Data.SFObj(sf).Qty
                            If game.Data.UnitObj(nr).X > -1 Then
                                If sfid > -1 Then

                                    ' Subformation types whose Theater is not 1 are left out while
                                    ' the unit stands on a sea hex. The hex is looked up at the
                                    ' unit's X,Y on the map chosen by EditObj.MapSelected.
                                    If game.Data.SFTypeObj(sfid).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                        sfid = -1
                                    End If
                                End If
                            End If
                            If sfid > -1 Then
                                symgr = game.Data.SFTypeObj(sfid).SymbolGroup
                                symweight = game.Data.SFTypeObj(sfid).SymbolWeight
                                If symgr > -1 Then
                                    SymbolCounter(symgr) = SymbolCounter(symgr) + (symweight * qty)
                                    If SymbolCounter(symgr) > maxpower Then
                                        maxpower = SymbolCounter(symgr)
                                        symgroup = symgr
                                    End If
                                End If
                            End If
                        Next i

                        If symgroup > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then

                            ' The second pass narrows the winning group (symid) to one
                            ' subformation type. Counters are reset, then only subformations of
                            ' that group add weight times quantity under their own type id. From
                            ' here on symgroup holds an SFTypeObj index, not a group. It stays -1
                            ' if every total in the group is 0, because maxpower now starts at 0.
                            ' No sea filter applies in this pass.
                            symid = symgroup
                            symgroup = -1
                            maxpower = 0
                            ' Only slots 0 to SFTypeCounter are reset, which covers every type id
                            ' the second pass writes to.
                            For i4 As Integer = 0 To game.Data.SFTypeCounter
                                SymbolCounter(i4) = 0
                            Next i4

                            For i As Integer = 0 To game.Data.UnitObj(nr).SFCount
                                sf = game.Data.UnitObj(nr).SFList(i)
                                sfid = game.Data.SFObj(sf).Type
                                qty = game.Data.SFObj(sf).Qty
                                symgr = game.Data.SFTypeObj(sfid).SymbolGroup
                                symweight = game.Data.SFTypeObj(sfid).SymbolWeight

                                If symgr = symid Then
                                    SymbolCounter(sfid) = SymbolCounter(sfid) + (symweight * qty)
                                    If SymbolCounter(sfid) > maxpower Then
                                        maxpower = SymbolCounter(sfid)
                                        symgroup = sfid
                                    End If
                                End If
                            Next i

                            ' And binds tighter than Or in this condition, so it reads: a type was
                            ' chosen, or (the unit is historical and HideUnit is 2), or
                            ' RuleVar(344) is 0.
                            If symgroup > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then

                                ' Both sprite ids start at -1. When the large coloured layer below
                                ' is skipped, the fallback test therefore sees neither sprite and
                                ' draws the small symbol.
                                spr = -1
                                SymbolCounterAttacking = -1

                                ' With RuleVar(871) above 0 the large coloured symbol art is tried
                                ' first. For regimes with Mirror set, Scale(-1, 1) followed by the
                                ' prepended Translate maps x to twice tx + 90 - x on a caller
                                ' Graphics and to 90 - x on the buffer. A point 10 pixels into a
                                ' counter therefore lands 80 pixels in.
                                If game.Data.RuleVar(871) > 0 And symgroup > -1 Then
                                    If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror = True Then
                                        Dim trans2 As New Drawing2D.Matrix
                                        trans2.Scale(-1, 1)
                                        If IsNothing(toG) Then
                                            trans2.Translate(-90, 0)
                                        Else
                                            trans2.Translate(-(tx * 2 + 90), 0)
                                        End If

                                        g2.Transform = trans2
                                    End If


                                    'draw the unit symbol, if present
                                    '-----------------------------------------------------------------------------------------------------------


                                    spr = -1
                                    If symgroup > -1 Then
                                        spr = game.Data.SFTypeObj(symgroup).SymbolColBigSpriteID
                                    End If
                                    ' A sprite whose file name is systemgraphics/trans.bmp counts
                                    ' as having no sprite.
                                    If game.Data.SFTypeObj(symgroup).SymbolColBigFileName = "systemgraphics/trans.bmp" Then spr = -1

                                    ' Extra graphics replace the sprite when an ExtraCode matches.
                                    ' The regime's ExtraGraphicUse is checked first, and the
                                    ' people's only when the regime's is -1. The loop does not
                                    ' stop on a match, so the last matching entry wins.
                                    If CurrentRegime > -1 And symgroup > -1 Then
                                        If game.Data.RegimeObj(CurrentRegime).ExtraGraphicUse > -1 Then
                                            For i4 As Integer = 0 To game.Data.SFTypeObj(symgroup).ExtraCounter
                                                If game.Data.SFTypeObj(symgroup).ExtraCode(i4) = game.Data.RegimeObj(CurrentRegime).ExtraGraphicUse Then
                                                    spr = game.Data.SFTypeObj(symgroup).ExtraSymbolColBigSpriteID(i4)
                                                    If game.Data.SFTypeObj(symgroup).ExtraSymbolColBigFileName(i4) = "systemgraphics/trans.bmp" Then spr = -1
                                                End If
                                            Next i4
                                        ElseIf game.Data.PeopleObj(PeopleNr).ExtraGraphicUse > -1 Then
                                            For i4 As Integer = 0 To game.Data.SFTypeObj(symgroup).ExtraCounter
                                                If game.Data.SFTypeObj(symgroup).ExtraCode(i4) = game.Data.PeopleObj(PeopleNr).ExtraGraphicUse Then
                                                    spr = game.Data.SFTypeObj(symgroup).ExtraSymbolColBigSpriteID(i4)
                                                    If game.Data.SFTypeObj(symgroup).ExtraSymbolColBigFileName(i4) = "systemgraphics/trans.bmp" Then spr = -1
                                                End If
                                            Next i4
                                        End If
                                    End If

                                    ' Sprites narrower than 70 pixels are right-aligned in the 74
                                    ' pixel tile and moved 4 pixels down; a 40 pixel sprite gets
                                    ' xoff 34. Wider sprites start at the tile's corner.
                                    If spr > -1 Then

                                        xoff = 0
                                        yoff = 0
                                        tsizeX = BitmapStore.GetWidth(spr, 0)
                                        tsizeY = BitmapStore.Getheight(spr, 0)

                                        If tsizeX < 70 Then
                                            xoff = 74 - tsizeX
                                            yoff = 4
                                        End If

                                        ' BaseColor picks the tint: 0 means none, and 1 to 4 use
                                        ' the unit regime's first to fourth colour sets scaled by
                                        ' 1/256. Modes 5 and 6 lighten the first set. Mode 5 uses
                                        ' (c + 392) / 1024, so 200 gives about 0.58. Mode 6 uses
                                        ' (c + 80) / 512 for red and blue and (c + 200) / 512 for
                                        ' green, so 100, 100, 100 gives about 0.35, 0.59, 0.35.
                                        ' Any other value draws nothing.
                                        symcol = game.Data.SFTypeObj(symgroup).BaseColor
                                        red = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red
                                        green = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green
                                        blue = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue

                                        If symcol = 0 Then
                                            DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(spr, 0), tx + xoff, ty + yoff, tsizeX, tsizeY, False)
                                        ElseIf symcol = 1 Then
                                            DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(spr, 0), tx + xoff, ty + yoff, tsizeX, tsizeY, tsizeX, tsizeY, red / 256, green / 256, blue / 256, 1)
                                        ElseIf symcol = 2 Then
                                            red = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red2
                                            green = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green2
                                            blue = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue2
                                            DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(spr, 0), tx + xoff, ty + yoff, tsizeX, tsizeY, tsizeX, tsizeY, red / 256, green / 256, blue / 256, 1)
                                        ElseIf symcol = 3 Then
                                            red = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red3
                                            green = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green3
                                            blue = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue3
                                            DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(spr, 0), tx + xoff, ty + yoff, tsizeX, tsizeY, tsizeX, tsizeY, red / 256, green / 256, blue / 256, 1)
                                        ElseIf symcol = 4 Then
                                            red = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red4
                                            green = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green4
                                            blue = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue4
                                            DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(spr, 0), tx + xoff, ty + yoff, tsizeX, tsizeY, tsizeX, tsizeY, red / 256, green / 256, blue / 256, 1)

                                        ElseIf symcol = 5 Then
                                            DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(spr, 0), tx + xoff, ty + yoff, tsizeX, tsizeY, tsizeX, tsizeY, (red + 392) / 1024, (green + 392) / 1024, (blue + 392) / 1024, 1)

                                        ElseIf symcol = 6 Then
                                            DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(spr, 0), tx + xoff, ty + yoff, tsizeX, tsizeY, tsizeX, tsizeY, (red + 80) / 512, (green + 200) / 512, (blue + 80) / 512, 1)

                                        End If

                                    End If

                                    ' A second large sprite is drawn untinted on top of the first.
                                    ' It is chosen by the same file-name and extra-graphic rules
                                    ' and placed with the same right-alignment.
                                    SymbolCounterAttacking = -1
                                    If symgroup > -1 Then
                                        SymbolCounterAttacking = game.Data.SFTypeObj(symgroup).SymbolColBigSprite2ID
                                    End If
                                    If game.Data.SFTypeObj(symgroup).SymbolColBigFileName2 = "systemgraphics/trans.bmp" Then SymbolCounterAttacking = -1

                                    If CurrentRegime > -1 And symgroup > -1 Then
                                        If game.Data.RegimeObj(CurrentRegime).ExtraGraphicUse > -1 Then
                                            For i4 As Integer = 0 To game.Data.SFTypeObj(symgroup).ExtraCounter
                                                If game.Data.SFTypeObj(symgroup).ExtraCode(i4) = game.Data.RegimeObj(CurrentRegime).ExtraGraphicUse Then
                                                    SymbolCounterAttacking = game.Data.SFTypeObj(symgroup).ExtraSymbolColBigSprite2ID(i4)
                                                    If game.Data.SFTypeObj(symgroup).ExtraSymbolColBigFileName2(i4) = "systemgraphics/trans.bmp" Then SymbolCounterAttacking = -1
                                                End If
                                            Next i4
                                        ElseIf game.Data.PeopleObj(PeopleNr).ExtraGraphicUse > -1 Then
                                            For i4 As Integer = 0 To game.Data.SFTypeObj(symgroup).ExtraCounter
                                                If game.Data.SFTypeObj(symgroup).ExtraCode(i4) = game.Data.PeopleObj(PeopleNr).ExtraGraphicUse Then
                                                    SymbolCounterAttacking = game.Data.SFTypeObj(symgroup).ExtraSymbolColBigSprite2ID(i4)
                                                    If game.Data.SFTypeObj(symgroup).ExtraSymbolColBigFileName2(i4) = "systemgraphics/trans.bmp" Then SymbolCounterAttacking = -1
                                                End If
                                            Next i4
                                        End If
                                    End If

                                    If SymbolCounterAttacking > -1 Then
                                        xoff = 0
                                        yoff = 0
                                        If BitmapStore.GetWidth(SymbolCounterAttacking, 0) < 70 Then
                                            xoff = 74 - BitmapStore.GetWidth(SymbolCounterAttacking, 0)
                                            yoff = 4
                                        End If

                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SymbolCounterAttacking, 0), tx + xoff, ty + yoff)
                                    End If

                                    ' The mirror transform is cleared here; without this, the text
                                    ' and markers drawn later on g2 would be flipped too.
                                    g2.ResetTransform()

                                End If

                                ' The small symbol is drawn when RuleVar(871) is negative or no
                                ' large sprite was found. This includes RuleVar(871) of 0, because
                                ' both sprite ids are still -1 in that case.
                                If game.Data.RuleVar(871) < 0 Or (SymbolCounterAttacking = -1 And spr = -1) Then

                                    ' Extra graphics swap in ExtraSymbolSpriteID here, with the
                                    ' same regime-before-people order, but without the trans.bmp
                                    ' test.
                                    If symgroup > -1 Then
                                        spr = game.Data.SFTypeObj(symgroup).SymbolSpriteID
                                    End If
                                    SymbolCounterAttacking = -1
                                    If CurrentRegime > -1 And symgroup > -1 Then
                                        If game.Data.RegimeObj(CurrentRegime).ExtraGraphicUse > -1 Then
                                            For i4 As Integer = 0 To game.Data.SFTypeObj(symgroup).ExtraCounter
                                                If game.Data.SFTypeObj(symgroup).ExtraCode(i4) = game.Data.RegimeObj(CurrentRegime).ExtraGraphicUse Then
                                                    spr = game.Data.SFTypeObj(symgroup).ExtraSymbolSpriteID(i4)
                                                End If
                                            Next i4
                                        ElseIf game.Data.PeopleObj(PeopleNr).ExtraGraphicUse > -1 Then
                                            For i4 As Integer = 0 To game.Data.SFTypeObj(symgroup).ExtraCounter
                                                If game.Data.SFTypeObj(symgroup).ExtraCode(i4) = game.Data.PeopleObj(PeopleNr).ExtraGraphicUse Then
                                                    spr = game.Data.SFTypeObj(symgroup).ExtraSymbolSpriteID(i4)
                                                End If
                                            Next i4
                                        End If
                                    End If

                                    spr2 = spr

                                    ' This applies in HideUnit mode 2 with RuleVar(344) at 1, for
                                    ' a historical unit whose Counter is between 1 and the NATO
                                    ' upper bound. The symbol is then replaced by that NATO entry
                                    ' and moved 12 pixels down. A sub-part whose Designation is 0
                                    ' or more adds a second NATO sprite as an overlay.
                                    If game.EditObj.HideUnit = 2 Then
                                        If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                                spr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)

                                                YOffset = 12

                                                If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > -1 Then
                                                        SymbolCounterAttacking = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If


                                    spr2 = spr

                                    CurrentRegime = game.Data.UnitObj(nr).Regime
                                    If CurrentRegime > -1 And symgroup > -1 Then

                                        ' SymbolOverrule types get a white tint, which the drawing
                                        ' below turns into an unchanged DrawSimple. Other types
                                        ' are tinted with regcol's second colour scaled by 1/255.
                                        If game.Data.SFTypeObj(symgroup).SymbolOverrule = True Then
                                            red = 1
                                            green = 1
                                            blue = 1
                                        Else
                                            red = game.Data.RegimeObj(regcol).Red2 / 255
                                            green = game.Data.RegimeObj(regcol).Green2 / 255
                                            blue = game.Data.RegimeObj(regcol).Blue2 / 255
                                        End If

                                        ' Mirroring is skipped for historical units in HideUnit
                                        ' mode 2 and applied to every other unit of a Mirror
                                        ' regime.
                                        If game.Data.RegimeObj(CurrentRegime).Mirror = True And (game.EditObj.HideUnit <> 2 Or game.Data.UnitObj(nr).Historical < 0) Then
                                            Dim trans2 As New Drawing2D.Matrix
                                            trans2.Scale(-1, 1)
                                            If IsNothing(toG) Then
                                                trans2.Translate(-90, 0)
                                            Else
                                                trans2.Translate(-(tx * 2 + 90), 0)
                                            End If

                                            g2.Transform = trans2
                                        End If

                                        ' In RuleVar(847) mode, HideUnit 2 raises the symbol 6
                                        ' pixels and HideUnit 1 lowers it 5. A NATO counter at
                                        ' offset 12 thus ends at 6.
                                        If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 Then
                                            YOffset = YOffset - 6
                                        End If
                                        If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 1 Then
                                            YOffset = YOffset + 5
                                        End If


                                        ' Symbols have three states. Own units that moved or
                                        ' attacked have the tint divided by 1.2, so 1 becomes
                                        ' about 0.83 and passes -0.17. Untouched units use the
                                        ' full tint, with a pure white tint drawn by DrawSimple.
                                        ' Units that cannot move use half the tint at 0.5 opacity.
                                        If CanMove = True Then
                                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                                If spr > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(spr, 1), Xd + tx, ty + YOffset, -1 + red / 1.2, -1 + green / 1.2, -1 + blue / 1.2, 1)
                                                ' The transform is reset straight after the main
                                                ' sprite, so the overlay sprite is never mirrored.
                                                ' The main sprite needs an id above 0 to be drawn,
                                                ' while the overlay accepts 0.
                                                g2.ResetTransform()

                                                If SymbolCounterAttacking > -1 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(SymbolCounterAttacking, 1), Xd + tx, ty + YOffset, -1 + red / 1.2, -1 + green / 1.2, -1 + blue / 1.2, 1)

                                            Else
                                                If red = 1 And green = 1 And blue = 1 Then
                                                    If spr > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(spr, 1), Xd + tx, ty + YOffset)
                                                    g2.ResetTransform()

                                                    If SymbolCounterAttacking > -1 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SymbolCounterAttacking, 1), Xd + tx, ty + YOffset)
                                                Else
                                                    If spr > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(spr, 1), Xd + tx, ty + YOffset, -1 + red, -1 + green, -1 + blue, 1)
                                                    g2.ResetTransform()

                                                    If SymbolCounterAttacking > -1 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(SymbolCounterAttacking, 1), Xd + tx, ty + YOffset, -1 + red, -1 + green, -1 + blue, 1)
                                                End If
                                            End If
                                        Else
                                            If spr > 0 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(spr, 1), Xd + tx, ty + YOffset, -1 + red / 2, -1 + green / 2, -1 + blue / 2, 0.5)
                                            g2.ResetTransform()

                                            If SymbolCounterAttacking > -1 Then DrawMod.Draw(g2, BitmapStore.GetBitmap(SymbolCounterAttacking, 1), Xd + tx, ty + YOffset, -1 + red / 2, -1 + green / 2, -1 + blue / 2, 0.5)
                                        End If
                                    Else
                                        ' Without a regime or a chosen type, any sprite found is
                                        ' drawn unmodified.
                                        If spr > 0 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(spr, 1), Xd + tx, ty + YOffset)
                                        g2.ResetTransform()

                                        If SymbolCounterAttacking > -1 Then DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SymbolCounterAttacking, 1), Xd + tx, ty + YOffset)

                                    End If


                                End If
                            End If
                        Else
                            symgroup = -1

                        End If
                    End If
                Else

                    If game.EditObj.HideUnit = 2 Then
                        If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then YOffset = 8
                    End If

                    If game.Data.UnitObj(nr).IsHQ = True Then
                        YOffset = 0
                    End If

                    symgroup = -1

                    CurrentRegime = game.Data.UnitObj(nr).Regime
                    If CurrentRegime > -1 Then
                        ' HQs use regcol's HQSpriteNr, which a historical unit with a Counter
                        ' above 0 replaces with its NATO entry.
                        spr = game.Data.RegimeObj(regcol).HQSpriteNr

                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                spr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If

                        ' HQSpriteOverrule keeps the sprite's own colours (tint 1). Otherwise
                        ' regcol's second colour scaled by 1/256 tints it. The moved, normal and
                        ' immobile states match unit symbols, but there is no DrawSimple shortcut.
                        If game.Data.RegimeObj(regcol).HQSpriteOverrule = False Then
                            red = game.Data.RegimeObj(regcol).Red2 / 256
                            green = game.Data.RegimeObj(regcol).Green2 / 256
                            blue = game.Data.RegimeObj(regcol).Blue2 / 256
                        Else
                            red = 1
                            green = 1
                            blue = 1
                        End If

                        If CanMove = True Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(spr, 1), Xd + tx, ty + YOffset, -1 + red / 1.2, -1 + green / 1.2, -1 + blue / 1.2, 1)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(spr, 1), Xd + tx, ty + YOffset, -1 + red, -1 + green, -1 + blue, 1)
                            End If
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(spr, 1), Xd + tx, ty + YOffset, -1 + red, -1 + green, -1 + blue, 0.5)
                        End If
                    End If
                End If
            End If

        End If


        If OverruleHis = -1 Then


            ' From here on the text colour is regcol's second colour on the 0 to 255 scale, not
            ' the 0 to 1 fractions used for sprite tints. red2, green2 and blue2 become white only
            ' when all three text channels are below 128, and black otherwise.
            CurrentRegime = game.Data.UnitObj(nr).Regime
            red = game.Data.RegimeObj(regcol).Red2
            green = game.Data.RegimeObj(regcol).Green2
            blue = game.Data.RegimeObj(regcol).Blue2
            red2 = 0
            blue2 = 0
            green2 = 0
            If red < 128 And green < 128 And blue < 128 Then
                red2 = 255
                blue2 = 255
                green2 = 255
            End If

            ' Strength comes from GetPower for the side whose turn it is. At knowledge level 2
            ' contact.y is passed in; otherwise -1 is passed.
            If contact.x = 2 Then
                powerpts = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, contact.y, False, False)
            Else
                powerpts = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, False, False)
            End If
        End If
        ' Strength is capped at 999. OverrulePower of 0 or more replaces it, and -9999 acts as a
        ' marker that turns off the designation text below. In the overrule path powerpts starts
        ' at 0, because GetPower is not called.
        If powerpts > 999 Then powerpts = 999
        If OverrulePower > -1 Then powerpts = OverrulePower Else If OverrulePower = -9999 Then powerpts = -9999

        ' Overrule counters take their text colour from OverruleRegime instead.
        If OverruleHis > -1 Then
            red = game.Data.RegimeObj(OverruleRegime).Red2
            green = game.Data.RegimeObj(OverruleRegime).Green2
            blue = game.Data.RegimeObj(OverruleRegime).Blue2
        End If

        ' x starts at a 16 pixel left margin, and the centring below adds to it.
        x = 16
        If contact.x > 1 Or OverruleHis > -1 Then

            If OverruleHis = -1 Then
                his = game.Data.UnitObj(nr).Historical
            Else
                his = OverruleHis
            End If

            ' And binds first again: the designation text replaces the large strength number when
            ' (HideUnit is 2 and a historical index exists) or RuleVar(847) is 1.
            If game.EditObj.HideUnit = 2 And his > -1 Or game.Data.RuleVar(847) = 1 Then

                If his > -1 And powerpts <> -9999 Then
                    ' The first letter is uppercased. s then counts as a plain number only if it
                    ' equals Str(Val(s)) once both are trimmed; the Trim is needed because Str
                    ' adds a leading space. '12' passes, while '12th' fails because Val stops at
                    ' the digits and gives 12.
                    s = game.Data.HistoricalUnitObj(his).CounterString
                    s = UCase(Left(s, 1)) + Mid(s, 2)

                    s3 = Str(Val(s))

                    If Trim(s) = Trim(s3) Then
                        s = Trim(s)
                        code = Val(s)
                        s4 = ""
                        ' Ordinal suffixes: a last digit of 1, 2 or 3 gives st, nd or rd unless
                        ' the last two digits are 11, 12 or 13. So 1 gives st, 11 gives th, 21
                        ' gives st, 112 gives th and 23 gives rd.
                        If (code + 10) Mod 10 = 1 And ((code + 100) Mod 100 <> 11) Then
                            s4 = s4 & "st"
                        ElseIf (code + 10) Mod 10 = 2 And ((code + 100) Mod 100 <> 12) Then
                            s4 = s4 & "nd"
                        ElseIf (code + 10) Mod 10 = 3 And ((code + 100) Mod 100 <> 13) Then
                            s4 = s4 & "rd"
                        Else
                            s4 = s4 & "th"
                        End If

                        ' The number and its suffix are measured in their own fonts and centred as
                        ' one block across 58 pixels: a combined width of 20 gives x = 16 + 19 =
                        ' 35. BoxSize afterwards still holds the number's width, which is used to
                        ' place the suffix.
                        BoxSize = g2.MeasureString(s4, stdFont2)
                        code = CInt(BoxSize.Width)
                        BoxSize = g2.MeasureString(s, stdFont1)
                        code = code + BoxSize.Width

                        x = x + CInt((58 - code) / 2)

                        ' x2 selects the placement. It is 1 for real non-HQ units, which puts the
                        ' text on the top line at ty + 2. HQs and overrule counters leave it at 0,
                        ' which puts the text lower at ty + 22.
                        x2 = 0
                        If OverruleHis > -1 Then
                        ElseIf game.Data.UnitObj(nr).IsHQ = False Then
                            x2 = 1
                        End If

                        If x2 = 1 Then
                            ' Each text piece uses the symbol's three states: colour divided by
                            ' 1.2 for own units that moved or attacked (200 becomes about 167),
                            ' full colour otherwise, and alpha 128 for units that cannot move.
                            ' Overrule counters always count as movable.
                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(255, red, green, blue), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(128, red, green, blue), False)
                            End If

                            ' The suffix starts 2 pixels inside the number's measured width, so
                            ' the two pieces overlap slightly; the lower placement overlaps by 6.
                            x = x + (BoxSize.Width - 2)


                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s4), stdFont2, tx + x, ty + 2, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s4), stdFont2, tx + x, ty + 2, Color.FromArgb(255, red, green, blue), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s4), stdFont2, tx + x, ty + 2, Color.FromArgb(128, red, green, blue), False)
                            End If

                        Else
                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 22, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 22, Color.FromArgb(255, red, green, blue), False)
                                End If
                            Else
                                DrawMod.DrawTextColoured(g2, Trim(s), stdFont1, tx + x, ty + 22, Color.FromArgb(128, red, green, blue))
                            End If

                            x = x + (BoxSize.Width - 6)

                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s4), stdFont2, tx + x, ty + 22, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s4), stdFont2, tx + x, ty + 22, Color.FromArgb(255, red, green, blue), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s4), stdFont2, tx + x, ty + 22, Color.FromArgb(128, red, green, blue), False)
                            End If
                        End If
                    Else
                        ' Non-numeric designations of real non-HQ units are centred across 56
                        ' pixels starting at 16, so a 40 pixel text starts at 24. Text measuring
                        ' 60 or more is recentred across 64 pixels starting at 12, so a 70 pixel
                        ' text starts at 9.
                        x2 = 0
                        If OverruleHis > -1 Then
                        ElseIf game.Data.UnitObj(nr).IsHQ = False Then
                            x2 = 1
                        End If
                        If x2 = 1 Then

                            BoxSize = g2.MeasureString(s, stdFont1)
                            code = CInt(BoxSize.Width)
                            x = 16 + CInt((56 - code) / 2)

                            If code < 60 Then
                                If CanMove = True Or OverruleHis > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(255, red, green, blue), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(128, red, green, blue), False)
                                End If

                            Else
                                BoxSize = g2.MeasureString(s, stdFont1)
                                code = CInt(BoxSize.Width)
                                x = 12 + CInt((64 - code) / 2)
                                If CanMove = True Or OverruleHis > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(255, red, green, blue), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + x, ty + 2, Color.FromArgb(128, red, green, blue), False)
                                End If
                            End If

                        Else
                            ' For HQs and overrule counters, the text loses one character at a
                            ' time from the right until it measures at most 99 pixels. It is then
                            ' centred from the unchanged x of 16. In RuleVar(847) mode it spans 64
                            ' pixels at ty + 44 in BradatroFont3, so a 60 pixel text starts at 18;
                            ' otherwise it spans 56 pixels at ty + 48 in BradatroFont4.
                            If game.Data.RuleVar(847) = 1 Then
                                s = Left(s, Len(s))

                                BoxSize = g2.MeasureString(s, game.BradatroFont3)
                                code = BoxSize.Width

                                Do Until code <= 99
                                    s = Left(s, Len(s) - 1)
                                    BoxSize = g2.MeasureString(s, game.BradatroFont3)
                                    code = BoxSize.Width
                                Loop

                                x = x + CInt((64 - code) / 2)
                                If CanMove = True Or OverruleHis > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatro(g2, Trim(s), game.BradatroFont3, tx + x, ty + 48 - 4, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatro(g2, Trim(s), game.BradatroFont3, tx + x, ty + 48 - 4, Color.FromArgb(255, red, green, blue), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(s), game.BradatroFont3, tx + x, ty + 48 - 4, Color.FromArgb(128, red, green, blue), False)
                                End If


                            Else
                                s = Left(s, Len(s))

                                BoxSize = g2.MeasureString(s, game.BradatroFont4)
                                code = BoxSize.Width

                                Do Until code <= 99
                                    s = Left(s, Len(s) - 1)
                                    BoxSize = g2.MeasureString(s, game.BradatroFont4)
                                    code = BoxSize.Width
                                Loop

                                x = x + CInt((56 - code) / 2)
                                If CanMove = True Or OverruleHis > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), game.BradatroFont4, tx + x, ty + 48, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), game.BradatroFont4, tx + x, ty + 48, Color.FromArgb(255, red, green, blue), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(s), game.BradatroFont4, tx + x, ty + 48, Color.FromArgb(128, red, green, blue), False)
                                End If
                            End If
                        End If
                    End If
                End If


                ' In designation mode, real non-HQ units still show strength below the text,
                ' centred on x = 44. Since x = 14 + 30 - width / 2, a 20 pixel number starts at
                ' 34. Dimming follows CanMove only, because overrule counters never reach this
                ' block.
                If OverruleHis = -1 Then
                    If game.Data.UnitObj(nr).IsHQ = False Then
                        If game.Data.RuleVar(847) = 1 Then
                            BoxSize = g2.MeasureString(Trim(Str(powerpts)), game.BradatroFont1)
                            x = 14 + CInt((30 - BoxSize.Width / 2))
                            If CanMove = True Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(powerpts)), game.BradatroFont1, tx + x, ty + 36 + 6, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(powerpts)), game.BradatroFont1, tx + x, ty + 36 + 6, Color.FromArgb(255, red, green, blue), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatro(g2, Trim(Str(powerpts)), game.BradatroFont1, tx + x, ty + 36 + 6, Color.FromArgb(128, red, green, blue), False)
                            End If
                        Else
                            BoxSize = g2.MeasureString(Trim(Str(powerpts)), Stdfont4)
                            x = 14 + CInt((30 - BoxSize.Width / 2))
                            If CanMove = True Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(powerpts)), Stdfont4, tx + x, ty + 52, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(powerpts)), Stdfont4, tx + x, ty + 52, Color.FromArgb(255, red, green, blue), False)
                                End If

                            Else

                                DrawMod.DrawTextColouredBradatro(g2, Trim(Str(powerpts)), Stdfont4, tx + x, ty + 52, Color.FromArgb(128, red, green, blue), False)

                            End If
                        End If
                    End If
                End If
            Else

                ' Without designation text, strength goes in Stdfont3 at ty + 48, centred on 43,
                ' drawn by DrawTextPridania3 with a second colour of black at alpha 196. With
                ' RuleVar(331) at 1 it is hidden for units without subformations and for units
                ' whose first subformation's type is Unique.
                x2 = 1
                If game.Data.RuleVar(331) = 1 Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                            x2 = 0
                        End If
                    Else
                        x2 = 0
                    End If
                End If

                If x2 = 1 Then

                    BoxSize = g2.MeasureString(Trim(Str(powerpts)), Stdfont3)
                    x = 13 + CInt((30 - BoxSize.Width / 2))

                    If CanMove = True Then
                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then

                            DrawMod.DrawTextPridania3(g2, Trim(Str(powerpts)), Stdfont3, tx + x, ty + 32 + 16, Color.FromArgb(255, red / 1.2, green / 1.2, blue / 1.2), Color.FromArgb(196, 0, 0, 0))

                        Else
                            DrawMod.DrawTextPridania3(g2, Trim(Str(powerpts)), Stdfont3, tx + x, ty + 32 + 16, Color.FromArgb(255, red, green, blue), Color.FromArgb(196, 0, 0, 0))
                        End If
                    Else
                        DrawMod.DrawTextPridania3(g2, Trim(Str(powerpts)), Stdfont3, tx + x, ty + 32 + 16, Color.FromArgb(128, red, green, blue), Color.FromArgb(196, 0, 0, 0))
                    End If
                End If
            End If
        Else

            ' Units seen at knowledge level 1 or less show a '?' centred on x = 38 in place of
            ' strength, under the same RuleVar(331) hiding rule.
            x2 = 1
            If game.Data.RuleVar(331) = 1 Then
                If game.Data.UnitObj(nr).SFCount > -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                        x2 = 0
                    End If
                Else
                    x2 = 0
                End If
            End If

            If x2 = 1 Then

                BoxSize = g2.MeasureString("?", Stdfont3)
                x = 38 - CInt(BoxSize.Width / 2)

                If CanMove = True Then
                    DrawMod.DrawTextPridania3(g2, "?", Stdfont3, tx + x, ty + 32 + 16, Color.FromArgb(255, red, green, blue), Color.FromArgb(196, 0, 0, 0))
                Else
                    DrawMod.DrawTextPridania3(g2, "?", Stdfont3, tx + x, ty + 32 + 16, Color.FromArgb(128, red, green, blue), Color.FromArgb(196, 0, 0, 0))
                End If
            End If
        End If

        ' At knowledge level 3 or more, a non-HQ unit in RuleVar(847) mode gets a left column of
        ' four icons at ty + 16, 30, 44 and 57. Next to them are the values from GetAverageRdn,
        ' GetAverageMor, GetAverageXp and GetAverageEntrench, right-aligned to x = 20 in the
        ' current text colour. A 14 pixel value starts at 6.
        If contact.x >= 3 And game.Data.UnitObj(nr).IsHQ = False And game.Data.RuleVar(847) = 1 Then

            s = Trim(Str(game.HandyFunctionsObj.GetAverageRdn(nr)))
            BoxSize = g2.MeasureString(s, game.BradatroFont15)
            x = 20 - BoxSize.Width
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.ICONRD2, 0), tx + 0, ty + 16)
            Call DrawMod.DrawTextColouredBradatro(g2, s, game.BradatroFont15, tx + x, ty + 22, Color.FromArgb(255, red, green, blue), True)

            s = Trim(Str(game.HandyFunctionsObj.GetAverageMor(nr)))
            BoxSize = g2.MeasureString(s, game.BradatroFont15)
            x = 20 - BoxSize.Width
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.ICONMO2, 0), tx + 0, ty + 30)
            Call DrawMod.DrawTextColouredBradatro(g2, s, game.BradatroFont15, tx + x, ty + 36, Color.FromArgb(255, red, green, blue), True)

            s = Trim(Str(game.HandyFunctionsObj.GetAverageXp(nr)))
            BoxSize = g2.MeasureString(s, game.BradatroFont15)
            x = 20 - BoxSize.Width
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.ICONEX2, 0), tx + 0, ty + 44)
            Call DrawMod.DrawTextColouredBradatro(g2, s, game.BradatroFont15, tx + x, ty + 50, Color.FromArgb(255, red, green, blue), True)

            s = Trim(Str(game.HandyFunctionsObj.GetAverageEntrench(nr)))
            BoxSize = g2.MeasureString(s, game.BradatroFont15)
            x = 20 - BoxSize.Width
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.ICONEN2, 0), tx + 0, ty + 57)
            Call DrawMod.DrawTextColouredBradatro(g2, s, game.BradatroFont15, tx + x, ty + 63, Color.FromArgb(255, red, green, blue), True)

        End If

        '-----------------------------------------------------------------------------------
        'draw supply status
        '-----------------------------------------------------------------------------------

        If OverruleHis = -1 And game.Data.RuleVar(334) = 0 Then
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                spr = 0

                If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then

                    If game.Data.UnitObj(nr).SupplyInReq > 0 Then
                        ' Received supply as a floored percent of required supply picks green
                        ' above 60, yellow above 30, and red otherwise; 2 of 7 gives 28 and red.
                        ' powerpts is reused for this percentage, after its strength value has
                        ' been drawn.
                        powerpts = Int((game.Data.UnitObj(nr).SupplyIn * 100) / game.Data.UnitObj(nr).SupplyInReq)
                        If powerpts > 60 Then
                            red = 0
                            green = 255
                            blue = 0
                        ElseIf powerpts > 30 Then
                            red = 255
                            green = 255
                            blue = 0
                        Else
                            red = 255
                            green = 0
                            blue = 0
                        End If
                    Else
                        ' With no positive requirement, the marker is green when the unit has no
                        ' HQ or the requirement is exactly 0, and black otherwise.
                        If game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq = 0 Then
                            red = 0
                            green = 255
                            blue = 0
                        Else
                            red = 0
                            green = 0
                            blue = 0
                        End If
                    End If

                    ' The 6 pixel square sits bottom-right in RuleVar(847) mode and bottom-left
                    ' otherwise, with a black outline at alpha 200.
                    If game.Data.RuleVar(847) = 1 Then
                        DrawMod.DrawBlock(g2, tx + 72 - 6, ty + 63, 6, 6, red, green, blue, 255)
                        DrawMod.DrawRectangle(g2, tx + 72 - 6, ty + 63, 6, 6, 0, 0, 0, 200, 1)
                    Else
                        DrawMod.DrawBlock(g2, tx + 5, ty + 63, 6, 6, red, green, blue, 255)
                        DrawMod.DrawRectangle(g2, tx + 5, ty + 63, 6, 6, 0, 0, 0, 200, 1)
                    End If

                    ' Outside HideUnit 2 and RuleVar(847) mode, a 48 pixel bar shows
                    ' GetAverageRdn. It is green above 50, yellow above 25, purple above 10, red
                    ' above 0, and black otherwise.
                    If game.EditObj.HideUnit <> 2 And game.Data.RuleVar(847) < 1 Then

                        powerpts = game.HandyFunctionsObj.GetAverageRdn(nr)
                        If powerpts > 50 Then
                            red = 0
                            green = 255
                            blue = 0
                        ElseIf powerpts > 25 Then
                            red = 255
                            green = 255
                            blue = 0
                        ElseIf powerpts > 10 Then
                            red = 100
                            green = 0
                            blue = 255
                        ElseIf powerpts > 0 Then
                            red = 255
                            green = 0
                            blue = 0
                        Else
                            red = 0
                            green = 0
                            blue = 0
                        End If
                        DrawMod.DrawBlock(g2, 20 + 2 + tx, ty + 66, 48, 3, 0, 0, 0, 255)
                        ' The black background bar is drawn first, then a coloured fill of Int(48
                        ' × value / 100) pixels, so a value of 75 fills 36.
                        DrawMod.DrawBlock(g2, 20 + 2 + tx, ty + 66, Int(48 * (powerpts / 100)), 3, red, green, blue, 255)

                    End If

                End If

            End If
        End If

        ' Only a Graphics created here is disposed; the caller's stays open. The returned bitmap
        ' is the shared tmpbmp2b, so the next call without toG clears and redraws the same object.
        If IsNothing(toG) = True Then
            UnitBitmap = tmpbmp2b
            g2.Dispose()
        End If
        Return UnitBitmap
    End Function


End Class
