' Query functions that turn game state into Integer or String results: unit ownership, position
' and HQ links, commander data, subformation type stats, regime and game variables, string-list
' cells, hex terrain features, and area sums of power or distance. Nearly every function takes
' four parameters, and each reads only the ones it needs and ignores the rest. All state comes
' from the shared game object: hex lookups mostly use the map in game.EditObj.EventMap, the
' enemy-distance, enemy-power and hex VP queries use game.EditObj.MapSelected, and the road,
' river, bridge and production queries read map 0 directly. Not-found results use sentinels that
' differ from function to function (-1, 0, an empty string or 9999), so a caller must check each
' function's own convention. CheckStringlist also writes, replacing a Nothing cell with an empty
' string before returning it.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass
	
    'amount of equipment in a locgroup.
    Function Checksftypegroupinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftypegroup As Integer, ByVal regime As Integer) As Integer
        ' Although the loops walk every hex from 0 to MapWidth and MapHeight inclusive, only the
        ' single hex (x, y) is ever summed, so an x or y outside the map gives 0. Inside it,
        ' regime -1 and sftypegroup -1 act as wildcards, and each matching subformation adds
        ' PowerPts times Qty. For example, one unit holding 10 of a type worth 3 PowerPts and 4 of
        ' a type worth 5 gives 30 + 20 = 50.
        Dim tx As Integer
        Dim ty As Integer
        Dim i As Integer
        Dim tu As Integer
        Dim uu As Integer
        Dim tsf As Integer
        Dim x1 As Integer
        Dim y1 As Integer
        Dim total As Integer

        total = 0
        x1 = game.Data.MapObj(game.EditObj.EventMap).MapWidth
        For tx = 0 To x1
            y1 = game.Data.MapObj(game.EditObj.EventMap).MapHeight
            For ty = 0 To y1
                If tx = x And ty = y Then
                    ' UnitCounter and SFCount are used as last indexes, not counts, so a value of
                    ' -1 skips the loop and an empty hex adds nothing.
                    For i = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).UnitCounter
                        tu = game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).UnitList(i)
                        If game.Data.UnitObj(tu).Regime = regime Or regime = -1 Then
                            For tsf = game.Data.UnitObj(tu).SFCount To 0 Step -1
                                uu = game.Data.UnitObj(tu).SFList(tsf)
                                If game.Data.SFTypeObj(game.Data.SFObj(uu).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                    total = total + (game.Data.SFTypeObj(game.Data.SFObj(uu).Type).PowerPts * game.Data.SFObj(uu).Qty)
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next
        Return (total)

    End Function

    ''' <summary>
    ''' Returns 1 when research field res is set for regime reg, otherwise 0. The last two
    ''' parameters are ignored.
    ''' </summary>
    Function CheckResearch(ByVal reg As Integer, ByVal res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If game.Data.RegimeObj(reg).ResField(res) = True Then
            Return (1)
        Else
            Return (0)
        End If
    End Function

    ''' <summary>
    ''' Despite the name, returns the regime's ProdBonus value unchanged.
    ''' </summary>
    Function CheckAISpeed(ByVal reg As Integer, ByVal res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.RegimeObj(reg).ProdBonus)

    End Function

    ''' <summary>
    ''' Returns UnitCounter as stored. The loops in this class use it as the last valid unit index.
    ''' </summary>
    Function CheckTotalUnits(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.UnitCounter)
    End Function
    Function CheckUnitOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.UnitObj(dat1).Regime)
    End Function
    ''' <summary>
    ''' Resolves the owner that currently controls unit dat1. A unit with PreDef above -1, or with
    ''' no regime, reports -1. Otherwise a set TempOwner takes precedence over Regime, so a unit of
    ''' regime 2 with TempOwner 5 reports 5.
    ''' </summary>
    Function CheckUnittempOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).PreDef > -1 Then
            Return (-1)
        End If
        If game.Data.UnitObj(dat1).Regime > -1 Then
            If game.Data.UnitObj(dat1).TempOwner = -1 Then
                Return (game.Data.UnitObj(dat1).Regime)
            Else
                Return (game.Data.UnitObj(dat1).TempOwner)
            End If
        End If
        Return (-1)

    End Function
    ''' <summary>
    ''' With dat2 = -1 the location is tested for producing anything this turn. Any other dat2 is
    ''' passed to CanProduceItem as the item to test. Both paths reduce the answer to 1 or 0.
    ''' </summary>
    Function CheckCanLocProduce(ByVal loc As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim canprod As CanProduceItemResult

        If dat2 = -1 Then
            If game.HandyFunctionsObj.CanLocProduce(loc, game.Data.Turn) = True Then
                Return (1)
            Else
                Return (0)
            End If
        Else
            canprod = game.HandyFunctionsObj.CanProduceItem(loc, game.Data.Turn, dat2, -1, False, True)
            If canprod.result = True Then
                Return (1)
            Else
                Return (0)
            End If

        End If

    End Function
    Function CheckUnitX(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.UnitObj(dat1).X)
    End Function
    Function CheckUnitY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.UnitObj(dat1).Y)
    End Function
    Function CheckUnitHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.UnitObj(dat1).HQ)
    End Function
    ''' <summary>
    ''' Returns the historical unit's ID rather than its array index. CheckFirstUnitWithHistoricalNr
    ''' takes such an ID and maps it back to an index before searching.
    ''' </summary>
    Function CheckUnithistorical(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If game.Data.UnitObj(dat1).Historical > -1 Then
            Return (game.Data.HistoricalUnitObj(game.Data.UnitObj(dat1).Historical).ID)
        Else
            Return (-1)
        End If
    End Function
    Function CheckUnitishq(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If game.Data.UnitObj(dat1).IsHQ = True Then
            Return (1)
        Else
            Return (0)
        End If
    End Function
    Function CheckRelation(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.RegimeObj(dat1).RegimeRel(dat2))
    End Function

    ''' <summary>
    ''' Walks the HQ links upward from dat1 and returns 1 as soon as the current unit is dat2 or its
    ''' HQ is dat2. It returns 0 when the chain ends at an HQ of -1.
    ''' </summary>
    Function CheckUnitInHqChain(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim counter As Integer

        Do While game.Data.UnitObj(dat1).HQ > -1
            counter = counter + 1
            ' Caps the walk at 99 steps, so a circular HQ chain ends with 0 instead of looping
            ' forever.
            If counter > 99 Then
                Return (0)
            End If
            If dat1 = dat2 Then
                Return (1)
            End If
            If game.Data.UnitObj(dat1).HQ = dat2 Then
                Return (1)
            End If

            ' Reassigning the ByVal parameter only moves the local cursor one level up. The
            ' caller's value is untouched.
            dat1 = game.Data.UnitObj(dat1).HQ
        Loop
        Return (0)
    End Function
    ''' <summary>
    ''' Len of Nothing is 0 in Visual Basic, so an unset string reports length 0.
    ''' </summary>
    Function CheckStringLength(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (Len(dat1))
    End Function
    Function CheckUnitHQPower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.HandyFunctionsObj.Gethqpow(dat1, False))
    End Function

    ''' <summary>
    ''' dat2, dat3 and dat4 act as on/off switches for recon modes 0, 1 and 2, and the result is the
    ''' sum of the modes that are switched on. The third mode is requested with False where the
    ''' first two use True.
    ''' </summary>
    Function CheckUnitRecon(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Dim combrecon As Integer


        combrecon = 0
        If dat2 > 0 Then
            combrecon = combrecon + game.HandyFunctionsObj.GetUnitRecon(dat1, 0, True)
        End If
        If dat3 > 0 Then
            combrecon = combrecon + game.HandyFunctionsObj.GetUnitRecon(dat1, 1, True)
        End If
        If dat4 > 0 Then
            combrecon = combrecon + game.HandyFunctionsObj.GetUnitRecon(dat1, 2, False)
        End If

        Return (combrecon)

    End Function
    ''' <summary>
    ''' dat2 selects the figure. 0 gives the staff percent directly. 1 and 2 scale the combat or
    ''' morale modifier by 100 and round with CInt, so 1.15 becomes 115. Any other selector gives 0.
    ''' </summary>
    Function CheckUnitStaffPercent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If dat2 = 0 Then
            Return (game.HandyFunctionsObj.GetStaffPercent(dat1, False, 0, 0))
        End If
        If dat2 = 1 Then
            Return (CInt(100 * game.HandyFunctionsObj.GetStaffCombatMod(dat1)))
        End If
        If dat2 = 2 Then
            Return (CInt(100 * game.HandyFunctionsObj.GetStaffMoraleMod(dat1)))
        End If
        Return (0)
    End Function
    ''' <summary>
    ''' Staff coverage is StaffSize divided by the group's power points, as a percent capped at 100.
    ''' Power is floored at 1 to avoid dividing by zero. For example, staff 30 and power 200 give
    ''' 15, while staff 300 gives 150 and is capped to 100. Non-HQ units give 0, and an HQ without a
    ''' historical record reaches the end of the function, which returns the Integer default 0.
    ''' </summary>
    Function CheckUnitCommanderStaffPercent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim hisunitnr As Integer

        If game.Data.UnitObj(dat1).IsHQ = False Then
            Return (0)
        End If
        If game.Data.UnitObj(dat1).Historical > -1 Then
            hisunitnr = game.Data.UnitObj(dat1).Historical
            If game.Data.HistoricalUnitObj(hisunitnr).StaffSize > 0 Then
                Return (Math.Min(100, CInt(100 * (game.Data.HistoricalUnitObj(hisunitnr).StaffSize / Math.Max(1, game.HandyFunctionsObj.GetGroupPowerPoints(dat1))))))
            Else
                Return (0)
            End If
        End If

    End Function
    ''' <summary>
    ''' dat1 arrives as a historical ID and is turned into an index first. The result is the lowest
    ''' unit index whose PreDef is -1 and which links to that index, or -1 when there is none.
    ''' </summary>
    Function CheckFirstUnitWithHistoricalNr(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer

        dat1 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Historical = dat1 Then
                Return (i)
            End If
        Next i
        Return (-1)

    End Function

    ''' <summary>
    ''' Returns -1 when the hex has no location, whereas CheckStrucPtsXY returns 0 in the same case.
    ''' </summary>
    Function CheckLocTypeXY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location > -1 Then
            Return (game.Data.LocObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location).Type)
        Else
            Return (-1)
        End If
    End Function
    Function CheckStrucPtsXY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location > -1 Then
            Return (game.Data.LocObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location).StructuralPts)
        Else
            Return (0)
        End If


    End Function
    ''' <summary>
    ''' Picks the nearest unit of regime reg that has PreDef -1, is an HQ, and whose historical
    ''' record carries a non-empty CommanderName. Distance is measured from the unit's own map to
    ''' (x, y) on the event map. Because the comparison is strictly less-than and starts at 9999,
    ''' ties keep the lower unit index, and no candidate under 9999 leaves the result at -1.
    ''' </summary>
    Function CheckClosestCommanderUnit(ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim dis As Integer

        Dim bestdis As Integer
        Dim bestunit As Integer

        bestdis = 9999
        bestunit = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = reg Then
                If game.Data.UnitObj(i).PreDef = -1 Then
                    If game.Data.UnitObj(i).IsHQ = True Then
                        If game.Data.UnitObj(i).Historical > -1 Then
                            If Len(game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).CommanderName) > 0 Then
                                dis = game.HandyFunctionsObj.Distance(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, x, y, game.EditObj.EventMap, 9999)
                                If dis < bestdis Then
                                    bestdis = dis
                                    bestunit = i
                                End If
                            End If
                        End If

                    End If


                End If

            End If


        Next
        Return (bestunit)


    End Function
    ''' <summary>
    ''' Looks up the list by ID and returns "" when the ID is unknown or row or col falls outside
    ''' 0..Length or 0..Width. Both bounds are inclusive, so a row equal to Length is still read.
    ''' </summary>
    Function CheckStringlist(ByVal id As Integer, ByVal row As Integer, ByVal col As Integer, ByVal y2 As Integer) As String
        Dim tst As Integer = game.HandyFunctionsObj.GetStringListByID(id)

        If tst > -1 Then
            If game.Data.StringListObj(tst).Length < row Or row < 0 Then
                Return ("")
            End If
            If game.Data.StringListObj(tst).Width < col Or col < 0 Then
                Return ("")
            End If
        Else
            Return ("")
        End If
        ' A cell that was never assigned is stored back as "", so this read also writes to the
        ' list and later reads see an empty string.
        If IsNothing(game.Data.StringListObj(tst).Data(row, col)) Then
            game.Data.StringListObj(tst).Data(row, col) = ""
        End If
        Return (game.Data.StringListObj(tst).Data(row, col))

    End Function
    ''' <summary>
    ''' String.Replace substitutes every occurrence of s2 in s1 with s3, matching case exactly.
    ''' </summary>
    Function CheckStringReplace(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal y2 As Integer) As String
        Return (s1.Replace(s2, s3))
    End Function

    Function CheckRegimeVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.RegimeObj(dat1).RegimeSlot(dat2))
    End Function
    ''' <summary>
    ''' dat2 selects TempVar1, TempVar2 or TempVar3 of the unit's historical record. Any other
    ''' selector, or a unit with no historical record, gives -1.
    ''' </summary>
    Function CheckCommanderTempVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim nr As Integer = game.Data.UnitObj(dat1).Historical

        If nr = -1 Then
            Return (-1)
        End If
        If dat2 = 1 Then
            Return (game.Data.HistoricalUnitObj(nr).TempVar1)
        End If
        If dat2 = 2 Then
            Return (game.Data.HistoricalUnitObj(nr).TempVar2)
        End If
        If dat2 = 3 Then
            Return (game.Data.HistoricalUnitObj(nr).TempVar3)
        End If
        Return (-1)
    End Function
    ''' <summary>
    ''' Returns "" for a unit with no historical record.
    ''' </summary>
    Function CheckCommanderDescript(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        Dim nr As Integer = game.Data.UnitObj(dat1).Historical

        If nr = -1 Then
            Return ("")
        End If
        Return (game.Data.HistoricalUnitObj(nr).Descript)
    End Function
    Function CheckCommanderXP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim nr As Integer = game.Data.UnitObj(dat1).Historical

        If nr = -1 Then
            Return (-1)
        End If
        Return (game.Data.HistoricalUnitObj(nr).Xp)


    End Function
    ''' <summary>
    ''' Returns -1 when no list has this ID. The value is Length as stored, which CheckStringlist
    ''' accepts as a valid row index.
    ''' </summary>
    Function CheckStringListRows(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim tst As Integer = game.HandyFunctionsObj.GetStringListByID(id)

        If tst > -1 Then
            Return (game.Data.StringListObj(tst).Length)
        Else
            Return (-1)
        End If
    End Function
    Function CheckStringListCols(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim tst As Integer = game.HandyFunctionsObj.GetStringListByID(id)

        If tst > -1 Then
            Return (game.Data.StringListObj(tst).Width)
        Else
            Return (-1)
        End If
    End Function
    ''' <summary>
    ''' Ignores id and reads the ID of the list at index StringListCounter, which is the last list
    ''' when the counter is used as a last index elsewhere. A counter of -1 gives -1.
    ''' </summary>
    Function CheckStringListLastID(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Dim tst As Integer = game.Data.StringListCounter
        If tst > -1 Then
            Return (game.Data.StringListObj(tst).ID)
        Else
            Return (-1)
        End If
    End Function
    Function CheckUnitRdn(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return (game.HandyFunctionsObj.GetAverageRdn(id))

    End Function
    Function CheckUnitmor(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return (game.HandyFunctionsObj.GetAverageMor(id))

    End Function

    ''' <summary>
    ''' Counts subformation quantities in unit id, not subformation entries. dat2 filters by the
    ''' type's UnitGroup and dat3 by exact type, with -1 meaning any. For example, entries of 8 and
    ''' 12 of a matching type give 20.
    ''' </summary>
    Function CheckUnitSFType(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim sfcounter As Integer
        Dim sfquitnr As Integer
        Dim sfnr As Integer
        Dim sftype As Integer
        Dim total As Integer

        total = 0
        For sfcounter = 0 To game.Data.UnitObj(id).SFCount
            sfquitnr = game.Data.UnitObj(id).SFList(sfcounter)
            sftype = game.Data.SFObj(sfquitnr).Type
            If game.Data.SFTypeObj(sftype).UnitGroup = dat2 Or dat2 = -1 Then
                If sftype = dat3 Or dat3 = -1 Then
                    total = total + game.Data.SFObj(sfquitnr).Qty
                End If
            End If

        Next
        Return (total)
    End Function


    ''' <summary>
    ''' Ignores all arguments and returns the carriage-return/line-feed pair.
    ''' </summary>
    Function ReturnCRLF(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String

        Return (vbCrLf)

    End Function
    Function CheckUnitName(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String

        Return (game.Data.UnitObj(id).Name)

    End Function
    ''' <summary>
    ''' Computes a power-weighted average morale over the regime's units with PreDef -1. Each unit's
    ''' average morale is multiplied by its absolute power points. For example, morale 80 at power
    ''' 100 and morale 40 at power 300 give (8000 + 12000) / 400 = 50.
    ''' </summary>
    Function CheckRegimeUnitsMorale(ByVal reg As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim tot As Integer
        Dim toppow As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = reg And game.Data.UnitObj(i).PreDef = -1 Then
                tot = tot + (game.HandyFunctionsObj.GetAverageMor(i) * game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True))
                toppow = toppow + (game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True))
            End If
        Next
        If toppow > 0 Then
            ' The Double quotient becomes an Integer implicitly under Option Strict Off, rounding
            ' half to even, so 50.5 returns 50 and 51.5 returns 52.
            Return (tot / toppow)
        Else
            Return (0)
        End If
    End Function

    ''' <summary>
    ''' Uses the same power-weighted averaging as CheckRegimeUnitsMorale, with average experience in
    ''' place of morale. The result is rounded the same way and returns 0 when total power is zero.
    ''' </summary>
    Function CheckRegimeUnitsExperience(ByVal reg As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim tot As Integer
        Dim toppow As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = reg And game.Data.UnitObj(i).PreDef = -1 Then
                tot = tot + (game.HandyFunctionsObj.GetAverageXp(i) * game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True))
                toppow = toppow + (game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True))
            End If
        Next
        If toppow > 0 Then
            Return (tot / toppow)
        Else
            Return (0)
        End If

    End Function

    ''' <summary>
    ''' Returns the first unit index whose PreDef equals the argument, or -1. Passing -1 matches the
    ''' first unit with PreDef -1.
    ''' </summary>
    Function CheckPreDef(ByVal predef As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = predef Then
                Return (i)
            End If
        Next
        Return (-1)


    End Function
    ''' <summary>
    ''' The parameter named predef is used as a unit index here.
    ''' </summary>
    Function CheckUnitPower(ByVal predef As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.HandyFunctionsObj.GetPowerPtsAbsolute(predef, False, True))

    End Function

    ''' <summary>
    ''' his is a historical ID, converted to an index first. The record's variable slots are then
    ''' scanned for the first with type dat2, and its value is returned. When no slot has that type
    ''' the result is 0, which is indistinguishable from a stored 0.
    ''' </summary>
    Function CheckHisVar(ByVal his As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer

        Dim hitunr As Integer

        hitunr = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        For i = 0 To game.Data.HistoricalUnitObj(hitunr).HisVarCount

            If game.Data.HistoricalUnitObj(hitunr).HisVarType(i) = dat2 Then
                Return (game.Data.HistoricalUnitObj(hitunr).HisVarValue(i))
            End If
        Next
        Return (0)
    End Function
    Function CheckSpecialType(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType)

    End Function
    Function CheckSpecialsprite(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite)

    End Function
    ''' <summary>
    ''' Only x is used, as a unit index. The unit's TempUnitSelectable flag is reported as 1 or 0.
    ''' </summary>
    Function CheckUnitSelectable(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If game.Data.UnitObj(x).TempUnitSelectable = True Then
            Return (1)
        Else
            Return (0)
        End If
    End Function
    'enemy troops
    'aivp>= voor loc, 50 voor victory hexes.
    Function CheckDistanceClosestEnemyHex(ByVal aivp As Integer, ByVal x As Integer, ByVal y As Integer, ByVal maxdis As Integer) As Integer
        ' Finds the distance to the nearest hex on the selected map that meets the aivp threshold,
        ' either through the current regime's AIVP layer or through the hex's own VP, and that
        ' belongs to a regime hostile to the current turn's regime. Hex ownership decides
        ' hostility. When nothing qualifies the result stays 9999.
        Dim bestdis As Integer

        Dim tx As Integer
        Dim ty As Integer
        Dim dis As Integer
        Dim x1, x2, y1, y2 As Integer

        bestdis = 9999
        ' maxdis -1 searches the whole map. Otherwise the search box extends maxdis + 1 hexes on
        ' each side, and only hexes whose measured Distance is within maxdis count. For example, x
        ' = 10 and maxdis 3 scan columns 6 to 14.
        If maxdis = -1 Then
            x1 = 0
            x2 = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            y1 = 0
            y2 = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        Else
            x1 = x - (maxdis + 1)
            x2 = x + (maxdis + 1)
            y1 = y - (maxdis + 1)
            y2 = y + (maxdis + 1)
        End If

        For tx = x1 To x2
            For ty = y1 To y2
                ' The box may extend past the map edges, so each coordinate is clipped to
                ' 0..MapWidth and 0..MapHeight before any hex is read.
                If tx >= 0 And tx <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                    If ty >= 0 And ty <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                        If game.Data.RegimeObj(game.Data.Turn).AIVP(game.EditObj.MapSelected).Value(tx, ty) >= aivp Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).VP >= aivp Then
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).Regime) = True Then
                                dis = game.HandyFunctionsObj.Distance(x, y, game.EditObj.MapSelected, tx, ty, game.EditObj.MapSelected, 9999)
                                If dis <= maxdis Or maxdis = -1 Then
                                    If dis < bestdis Then
                                        bestdis = dis
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

        Return (bestdis)
    End Function

    ''' <summary>
    ''' Sums the power of hostile-owned hexes around (x, y) on the selected map, damping each hex by
    ''' its distance. maxdis -1 scans the whole map, otherwise the box is maxdis + 1 on each side,
    ''' clipped to the map. A hex counts when its owner is hostile to the current turn's regime and
    ''' its units have positive total power.
    ''' </summary>
    Function CheckEnemyTroopsCloseBy(ByVal maxdis As Integer, ByVal x As Integer, ByVal y As Integer, ByVal dismod As Integer) As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim dis As Integer
        Dim curunit As Integer
        Dim unitpower As Integer
        Dim tot As Integer
        Dim i As Integer
        Dim x1, x2, y1, y2 As Integer

        If maxdis = -1 Then
            x1 = 0
            x2 = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            y1 = 0
            y2 = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        Else
            x1 = x - (maxdis + 1)
            x2 = x + (maxdis + 1)
            y1 = y - (maxdis + 1)
            y2 = y + (maxdis + 1)
        End If

        For tx = x1 To x2
            For ty = y1 To y2
                If tx >= 0 And tx <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                    If ty >= 0 And ty <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                        If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).Regime) = True Then
                            unitpower = 0
                            For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).UnitCounter
                                curunit = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).UnitList(i)
                                ' Every unit in the hex is added, whatever its own regime, because
                                ' hostility was decided by the hex owner.
                                unitpower = unitpower + game.HandyFunctionsObj.GetPowerPtsAbsolute(curunit, True, True)
                            Next
                            dis = game.HandyFunctionsObj.Distance(x, y, game.EditObj.MapSelected, tx, ty, game.EditObj.MapSelected, 9999)
                            If (dis <= maxdis Or maxdis = -1) And unitpower > 0 Then
                                ' The distance is scaled by dismod and the power divided by it and
                                ' floored with Int. For example, power 100 at distance 3 with
                                ' dismod 2 adds Int(100 / 6) = 16. A hex at distance 0, or a
                                ' dismod of 0, adds its full power.
                                dis = dis * dismod
                                If dis > 0 Then
                                    unitpower = Int(unitpower / dis)
                                End If
                                tot = tot + unitpower
                            End If
                        End If
                    End If
                End If
            Next
        Next
        Return (tot)

    End Function

    ''' <summary>
    ''' Despite the name, returns the type's DefPower.
    ''' </summary>
    Function CheckSFTypeAllHP(ByVal nr As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.SFTypeObj(nr).DefPower)

    End Function
    ''' <summary>
    ''' dat 1 reads AttackPower and dat 2 reads AttackPowerDef against target index tar. Any other
    ''' dat falls through to the Integer default 0.
    ''' </summary>
    Function CheckSFTypePower(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        If dat = 1 Then
            Return (game.Data.SFTypeObj(nr).AttackPower(tar))
        ElseIf dat = 2 Then
            Return (game.Data.SFTypeObj(nr).AttackPowerDef(tar))
        End If

    End Function
    Function CheckSFTypedescription(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As String

        Return (game.Data.SFTypeObj(nr).Description)

    End Function
    Function CheckSFTypeName(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As String

        Return (game.Data.SFTypeObj(nr).Name)

    End Function
    ''' <summary>
    ''' tar indexes the type's LogoString array.
    ''' </summary>
    Function CheckSFTypelogo(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As String

        Return (game.Data.SFTypeObj(nr).LogoString(tar))

    End Function
    Function CheckSFTypeMark(ByVal nr As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.SFTypeObj(nr).ModelMark)

    End Function
    ''' <summary>
    ''' dat 1 reads HitPoints and dat 2 reads HitPointsDef for target index tar. Any other dat
    ''' returns the Integer default 0.
    ''' </summary>
    Function CheckSFTypeHP(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        If dat = 1 Then
            Return (game.Data.SFTypeObj(nr).HitPoints(tar))
        ElseIf dat = 2 Then
            Return (game.Data.SFTypeObj(nr).HitPointsDef(tar))
        End If

    End Function
    Function CheckSFTypeMoveType(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.SFTypeObj(nr).MoveType)

    End Function
    Function CheckSFTypeRatio(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.SFTypeObj(nr).Ratio)

    End Function
    Function CheckSFTypeMoveRedux(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.SFTypeObj(nr).MoveRedux)

    End Function
    Function CheckSFTypeModelLastState(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.SFTypeObj(nr).ModelLastState(tar))

    End Function
    ''' <summary>
    ''' tar 0 reads ProdWeight and tar 1 to 5 read RegimeSlotsCostQty at tar - 1, so tar 3 reads
    ''' cost entry 2. Any other tar returns -1.
    ''' </summary>
    Function CheckItemTypeCost(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        If tar = 0 Then
            Return (game.Data.ItemTypeObj(nr).ProdWeight)
        End If
        If tar > 0 And tar < 6 Then
            Return (game.Data.ItemTypeObj(nr).RegimeSlotsCostQty(tar - 1))
        End If
        Return (-1)

    End Function
    ''' <summary>
    ''' tar 1 reads FuelForMove. Every other value, including 0 and -1, reads FuelForAttack.
    ''' </summary>
    Function CheckSFTypeFuelUse(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        If tar = 1 Then
            Return (game.Data.SFTypeObj(nr).FuelForMove)
        Else
            Return (game.Data.SFTypeObj(nr).FuelForAttack)
        End If

    End Function
    Function CheckGameVar(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.GameSlot(nr))

    End Function
    Function CheckTempVar(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.TempVar(nr))

    End Function
    Function CheckRegimePeople(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.RegimeObj(nr).People)

    End Function
    Function CheckSFTypeVar(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.SFTypeObj(nr).SFTypeVar(var))

    End Function
    Function CheckSFTypeItem(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.SFTypeObj(nr).ModelItemType)

    End Function
    ''' <summary>
    ''' Reads the selected map, not the event map used by most other hex queries here.
    ''' </summary>
    Function Checkhexvp(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.MapObj(game.EditObj.MapSelected).HexObj(nr, var).VP)

    End Function
    ''' <summary>
    ''' Returns what regime from has offered regime too, read from from's RegimeOffer row.
    ''' </summary>
    Function CheckDipOffer(ByVal [from] As Integer, ByVal too As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.RegimeObj([from]).RegimeOffer(too))

    End Function
    ''' <summary>
    ''' Estimates fuel demand for regime regnr over its units with PreDef -1. Each subformation
    ''' entry adds 5 times FuelForMove, 5 times FuelForAttack and 3 times FuelForAttackDef, without
    ''' weighting by Qty. For example, 2, 4 and 1 give 10 + 20 + 3 = 33 per entry. Types with
    ''' FuelRegimeVar -1 are skipped, and fueltyp -1 accepts any fuel variable.
    ''' </summary>
    Function CheckMaxFuelUsed(ByVal regnr As Integer, ByVal fueltyp As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim sfcounter As Integer
        Dim sfnr As Integer
        Dim fuel As Integer
        Dim tot As Integer
        Dim sftype As Integer

        tot = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = regnr Then
                For sfcounter = 0 To game.Data.UnitObj(i).SFCount
                    sfnr = game.Data.UnitObj(i).SFList(sfcounter)
                    sftype = game.Data.SFObj(sfnr).Type
                    If game.Data.SFTypeObj(sftype).FuelRegimeVar > -1 Then
                        If fueltyp = -1 Or fueltyp = game.Data.SFTypeObj(sftype).FuelRegimeVar Then
                            fuel = game.Data.SFTypeObj(sftype).FuelForMove * 5
                            fuel = fuel + game.Data.SFTypeObj(sftype).FuelForAttack * 5
                            fuel = fuel + game.Data.SFTypeObj(sftype).FuelForAttackDef * 3
                            tot = tot + fuel
                        End If
                    End If
                Next
            End If
        Next
        Return (tot)

    End Function
    ''' <summary>
    ''' Reads the location at game.EditObj.AreaX, AreaY on map 0. what 0, 1 or 2 selects Production,
    ''' ProdPercent or ProdPointRemainder for slot 0..3. No area set, no location, or any other
    ''' selector reaches the end of the function, which returns the Integer default 0.
    ''' </summary>
    Function CheckProduction(ByVal slot As Integer, ByVal what As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim locnr As Integer

        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            locnr = game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).Location
            If locnr > -1 Then
                If what = 0 And slot >= 0 And slot <= 3 Then
                    Return (game.Data.LocObj(locnr).Production(slot))
                ElseIf what = 1 And slot >= 0 And slot <= 3 Then
                    Return (game.Data.LocObj(locnr).ProdPercent(slot))
                ElseIf what = 2 And slot >= 0 And slot <= 3 Then
                    Return (game.Data.LocObj(locnr).ProdPointRemainder(slot))
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns the ID of the first area whose Slot and Code both match, or -1.
    ''' </summary>
    Function CheckDefinedArea(ByVal slot As Integer, ByVal code As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer

        For i = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).Slot = slot And game.Data.AreaObj(i).Code = code Then
                Return (game.Data.AreaObj(i).ID)
            End If
        Next
        Return (-1)

    End Function
    ''' <summary>
    ''' Returns -1 when the event-map hex has no location.
    ''' </summary>
    Function CheckHexPeople(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim locnr As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location

        If locnr = -1 Then
            Return (-1)
        End If
        Return (game.Data.LocObj(locnr).People)

    End Function
    ''' <summary>
    ''' Counts regimes with a higher index than the current turn's regime whose Sleep flag is off.
    ''' The arguments are ignored. When the current regime is the last one, the loop body never runs
    ''' and the result is 0.
    ''' </summary>
    Function CheckNonSleepReg(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim count As Integer

        count = 0
        For i = game.Data.Turn + 1 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).Sleep = False Then
                count = count + 1
            End If
        Next
        Return (count)

    End Function
    ''' <summary>
    ''' Integer percentage of x over y, with y = 0 treated as 1. CInt rounds half to even, so 1 of 3
    ''' gives 33, 1 of 8 gives 12 (12.5), and 3 of 8 gives 38 (37.5).
    ''' </summary>
    Function CheckCalcPercent(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        If y = 0 Then y = 1
        Return (CInt((x * 100) / y))

    End Function
    Function CheckLocCounter(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.LocCounter)

    End Function
    Function CheckLocX(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.LocObj(x).X)

    End Function
    Function CheckLocY(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Return (game.Data.LocObj(x).Y)

    End Function
    ''' <summary>
    ''' Checks the six hex-side slots 0 to 5 on map 0 and returns the first road type above -1. f -1
    ''' checks every side, and f 0..5 checks only that side. No road gives -1.
    ''' </summary>
    Function CheckRoadType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim tmp As Integer

        For i = 0 To 5
            If f = -1 Or f = i Then
                tmp = game.Data.MapObj(0).HexObj(x, y).RoadType(i)
                If tmp > -1 Then
                    Return (tmp)
                End If
            End If
        Next
        Return (-1)

    End Function
    ''' <summary>
    ''' Works like CheckRoadType but reads the hex's RiverType slots, returning the first river type
    ''' above -1 or -1 when none is found.
    ''' </summary>
    Function CheckRiverType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim tmp As Integer

        For i = 0 To 5
            If f = -1 Or f = i Then
                tmp = game.Data.MapObj(0).HexObj(x, y).RiverType(i)
                If tmp > -1 Then
                    Return (tmp)
                End If
            End If
        Next
        Return (-1)

    End Function
    ''' <summary>
    ''' Returns 1 when a bridge exists on side f, or on any side when f is -1, and 0 otherwise. Like
    ''' the road and river checks it reads map 0.
    ''' </summary>
    Function CheckBridgeType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer

        For i = 0 To 5
            If f = -1 Or f = i Then
                If game.Data.MapObj(0).HexObj(x, y).Bridge(i) = True Then
                    Return (1)
                End If
            End If
        Next
        Return (0)

    End Function


End Class
