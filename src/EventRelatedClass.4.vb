' Answers queries from the event scripts by reading the shared game state in game.Data. Almost
' every query works on the map chosen by game.EditObj.EventMap, but the hex name, location and
' unit lookups at the end always use map 0. Every Check function takes the same four Integer
' arguments and ignores the ones it does not need, and most return an Integer (often 1 or 0 as a
' flag). GetVarValue instead turns an operand stored in an event command into text. The area,
' production and unit queries scan every hex on the event map and add up their results. CheckHQFor
' first runs a movement prediction and then reads the values it leaves in game.EditObj.TempValue.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass
    'This is used in events
    Public Function GetVarValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer, ByVal dataplus As Integer) As String
        ' Reads one operand from item row itemnr of command linenr in event enr. Column 1+dataplus
        ' holds a source code and columns 2 and 3 (shifted by dataplus) hold its reference, so a
        ' single row can carry several operands side by side.
        Dim EB As CommandClass = game.Data.EventObj(enr).CommandList(linenr)
        ' Code 1 reads a temp variable. Str puts a leading space before non-negative numbers and
        ' Trim strips it, so a TempVar of 42 comes back as "42".
        If CInt(EB.Data(itemnr, 1 + dataplus)) = 1 Then
            Return Trim(Str(game.Data.TempVar(EB.Data(itemnr, 2 + dataplus))))
        ElseIf CInt(EB.Data(itemnr, 1 + dataplus)) = 2 Then
            ' Code 2 reads a regime slot: column 2 gives the regime index and column 3 gives the
            ' slot index within that regime.
            Return Trim(Str(game.Data.RegimeObj(EB.Data(itemnr, 2 + dataplus)).RegimeSlot(EB.Data(itemnr, 3 + dataplus))))
        ElseIf CInt(EB.Data(itemnr, 1 + dataplus)) = 3 Then
            ' Code 3 reads a game-wide slot whose index is in column 2.
            Return Trim(Str(game.Data.GameSlot(EB.Data(itemnr, 2 + dataplus))))
        ElseIf CInt(EB.Data(itemnr, 1 + dataplus)) = 4 Then
            ' Codes 4, 5 and 6 all return the stored literal in column 2 itself, formatted through
            ' Str and Trim.
            Return Trim(Str(EB.Data(itemnr, 2 + dataplus)))
        ElseIf CInt(EB.Data(itemnr, 1 + dataplus)) = 5 Then
            Return Trim(Str(EB.Data(itemnr, 2 + dataplus)))
        ElseIf CInt(EB.Data(itemnr, 1 + dataplus)) = 6 Then
            Return Trim(Str(EB.Data(itemnr, 2 + dataplus)))
        ElseIf CInt(EB.Data(itemnr, 1 + dataplus)) = 7 Then
            ' Code 7 returns an entry of RealTempString as text, with no numeric formatting.
            Return game.Data.RealTempString(EB.Data(itemnr, 2 + dataplus))
        ElseIf CInt(EB.Data(itemnr, 1 + dataplus)) = 8 Then
            ' Code 8 returns the raw cell content unchanged, so text stored in the command passes
            ' straight through.
            Return EB.Data(itemnr, 2 + dataplus)
        End If
        EB = Nothing
        ' Any code other than 1 to 8 falls through to the string "-1".
        Return "-1"
    End Function
    ''' <summary>
    ''' Returns the current turn. All four parameters go unused here.
    ''' </summary>
    Public Function CheckTurn(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Turn
    End Function
    Public Function CheckHexOwner(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' The test uses > because MapWidth and MapHeight are treated as the highest valid indices,
        ' just as the inclusive 0-to-MapWidth loops below treat them. Off-map coordinates return
        ' -1 instead of raising an error.
        If x < 0 Or y < 0 Or x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then Return -1
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
    End Function
    ''' <summary>
    ''' Returns the current round and ignores all arguments.
    ''' </summary>
    Public Function CheckRound(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Round
    End Function
    ''' <summary>
    ''' No range check is made on regnr, so an index outside RegimeObj raises an error rather than
    ''' returning a value.
    ''' </summary>
    Public Function CheckRegimeMorale(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.RegimeObj(regnr).BaseMorale
    End Function
    ''' <summary>
    ''' regnr is not read; the game-wide Winner value is returned for any argument.
    ''' </summary>
    Public Function CheckWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Winner
    End Function
    ''' <summary>
    ''' A relation value of 0 between the two regimes is reported as war (1); any other value gives
    ''' 0.
    ''' </summary>
    Public Function CheckWar(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 0 Then
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' A relation value of 1 is reported as peace. Relation values other than 0 and 1 make both
    ''' CheckWar and CheckPeace return 0.
    ''' </summary>
    Public Function CheckPeace(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 1 Then
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Scans every hex owned by regnr whose area code in slot areaslot equals areacode. It sums
    ''' PowerPts times Qty for each subformation whose People equals notpplnr, so despite the
    ''' parameter name it counts the matches. Example: one matching subformation with Qty 3 of a
    ''' type worth 4 power points adds 12.
    ''' </summary>
    Public Function CheckUnitsFrom(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regnr As Integer, ByVal notpplnr As Integer) As Integer
        Dim unr, i, i2, i3, x, y, sfnr As Integer
        Dim counter As Integer = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                        ' UnitCounter and SFCount are used as last indices in inclusive loops, so
                        ' a counter of -1 makes the loop run zero times.
                        For i = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                            unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                            For i2 = 0 To game.Data.UnitObj(unr).SFCount
                                sfnr = game.Data.UnitObj(unr).SFList(i2)
                                If game.Data.SFObj(sfnr).People = notpplnr Then
                                    counter += game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).PowerPts * game.Data.SFObj(sfnr).Qty
                                End If
                            Next i2
                        Next i
                    End If
                End If
            Next y
        Next x
        Return counter
    End Function
    ''' <summary>
    ''' Sums the production capacity of locations on regnr's hexes for which CanLocProduce(nr,
    ''' regnr) is false. Each capacity is scaled by the location's current structural points against
    ''' its type's structural points.
    ''' </summary>
    Public Function CheckOtherPeoplePP(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim a, x, y, ut, i, i2, nr As Integer
        Dim counter As Integer = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        nr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        ut = game.Data.LocObj(nr).Type
                        a = game.Data.LocTypeObj(ut).MaxProd
                        ' And does not short-circuit in VB, so CanLocProduce is called even for
                        ' location types whose MaxProd is 0.
                        If a > 0 And Not game.HandyFunctionsObj.CanLocProduce(nr, regnr) Then
                            ' Worked case: MaxProd 100 with StructuralPts 30 against a type value
                            ' of 60 gives Int(100 * 0.5) = 50. The division is floating point and
                            ' Int truncates the result.
                            a = Int(a * (game.Data.LocObj(nr).StructuralPts / game.Data.LocTypeObj(ut).StructuralPts))
                            counter += a
                        End If
                    End If
                End If
            Next y
        Next x
        Return counter
    End Function
    ''' <summary>
    ''' Mirrors CheckOtherPeoplePP with the CanLocProduce test reversed. Together the two sums cover
    ''' every location with positive MaxProd on regnr's hexes.
    ''' </summary>
    Public Function CheckRegimeProducingPP(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim a, x, y, ut, i, i2, nr As Integer
        Dim counter As Integer = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        nr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        ut = game.Data.LocObj(nr).Type
                        a = game.Data.LocTypeObj(ut).MaxProd
                        If a > 0 And game.HandyFunctionsObj.CanLocProduce(nr, regnr) Then
                            a = Int(a * (game.Data.LocObj(nr).StructuralPts / game.Data.LocTypeObj(ut).StructuralPts))
                            counter += a
                        End If
                    End If
                End If
            Next y
        Next x
        Return counter
    End Function
    Public Function CheckRandomPercent(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' Adds 1 to the number drawn from RandyNumber; Int only truncates the sum.
        Return Int(RandyNumber.Next(0, 100) + 1)
    End Function
    Public Function CheckLT(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' data1 and data2 are used as x and y. Unlike CheckHexOwner there is no bounds check, so
        ' off-map coordinates raise an error.
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).LandscapeType
    End Function
    Public Function CheckSprite(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).SpriteNr
    End Function
    Public Function CheckSlot(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' data3 chooses which area-code slot of the hex is returned.
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).AreaCode(data3)
    End Function
    Public Function CheckMapWidth(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' Returns the highest x index, the bound every whole-map loop in this file runs to
        ' inclusively.
        Return game.Data.MapObj(game.EditObj.EventMap).MapWidth
    End Function
    Public Function CheckMapHeight(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).MapHeight
    End Function
    Public Function CheckYear(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' An AlternateRound of -1 means the scenario has no calendar, so the date queries return
        ' 0.
        If game.Data.AlternateRound = -1 Then
            Return 0
        End If
        Dim testDate As Date
        ' New Date() is 1 January of year 1, which is why the code adds year-1, month-1 and day-1.
        ' For a start of 1941-06-22, AddYears(1940) gives 1941-01-01, AddMonths(5) gives
        ' 1941-06-01 and AddDays(21) gives 1941-06-22.
        testDate = New Date()
        testDate = testDate.AddYears(game.Data.StartData.Year - 1)
        testDate = testDate.AddMonths(game.Data.StartData.Month - 1)
        testDate = testDate.AddDays(game.Data.StartData.Day - 1)
        ' An AlternateRound of 31 means one calendar month per round; any other value is the
        ' number of days per round. Round 1 is the start date itself, so with 7 days per round,
        ' round 3 lands 14 days after the start.
        If game.Data.AlternateRound = 31 Then
            testDate = testDate.AddMonths((game.Data.Round - 1) * 1)
        Else
            ' This TimeSpan constructor takes days, hours, minutes and seconds, so only whole days
            ' are added.
            Dim ts As TimeSpan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            testDate = testDate.Add(ts)
        End If
        Return testDate.Year
    End Function
    ''' <summary>
    ''' Repeats the date computation of CheckYear and returns the month. CheckYear, CheckMonth,
    ''' CheckDay and CheckDiffDate each hold their own copy of this logic, so a change must be made
    ''' in all four.
    ''' </summary>
    Public Function CheckMonth(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.AlternateRound = -1 Then
            Return 0
        End If
        Dim testDate As Date
        testDate = New Date()
        testDate = testDate.AddYears(game.Data.StartData.Year - 1)
        testDate = testDate.AddMonths(game.Data.StartData.Month - 1)
        testDate = testDate.AddDays(game.Data.StartData.Day - 1)
        If game.Data.AlternateRound = 31 Then
            testDate = testDate.AddMonths((game.Data.Round - 1) * 1)
        Else
            Dim ts As TimeSpan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            testDate = testDate.Add(ts)
        End If
        Return testDate.Month
    End Function
    ''' <summary>
    ''' Same computation as CheckYear, returning the day of the month.
    ''' </summary>
    Public Function CheckDay(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.AlternateRound = -1 Then
            Return 0
        End If
        Dim testDate As Date
        testDate = New Date()
        testDate = testDate.AddYears(game.Data.StartData.Year - 1)
        testDate = testDate.AddMonths(game.Data.StartData.Month - 1)
        testDate = testDate.AddDays(game.Data.StartData.Day - 1)
        If game.Data.AlternateRound = 31 Then
            testDate = testDate.AddMonths((game.Data.Round - 1) * 1)
        Else
            Dim ts As TimeSpan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            testDate = testDate.Add(ts)
        End If
        Return testDate.Day
    End Function
    Public Function CheckifAI(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' Converts the regime's AI flag to 1 or 0 for script comparisons.
        If game.Data.RegimeObj(reg).AI Then
            Return 1
        End If
        Return 0
    End Function
    Public Function CheckPolPts(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' Returns the regime's ResPts value.
        Return game.Data.RegimeObj(reg).ResPts
    End Function
    Public Function CheckVP(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' Delegates to GetRegimeVP and passes the value through unchanged.
        Return game.HandyFunctionsObj.GetRegimeVP(reg)
    End Function
    ''' <summary>
    ''' Returns the number of days from the date yr/mh/dy to the current round's date. The result is
    ''' positive when the current date is later: current 1941-06-29 against 1941-06-22 gives 7.
    ''' </summary>
    Public Function CheckDiffDate(ByVal yr As Integer, ByVal mh As Integer, ByVal dy As Integer, ByVal data4 As Integer) As Integer
        If game.Data.AlternateRound = -1 Then
            Return 0
        End If
        Dim testDate1 As Date
        testDate1 = New Date()
        testDate1 = testDate1.AddYears(game.Data.StartData.Year - 1)
        testDate1 = testDate1.AddMonths(game.Data.StartData.Month - 1)
        testDate1 = testDate1.AddDays(game.Data.StartData.Day - 1)

        Dim testDate2 As Date
        testDate2 = New Date()
        ' The target date is built the same way, so out-of-range parts roll over: mh 13 adds 12
        ' months and lands in January of the following year.
        testDate2 = testDate2.AddYears(yr - 1)
        testDate2 = testDate2.AddMonths(mh - 1)
        testDate2 = testDate2.AddDays(dy - 1)

        If game.Data.AlternateRound = 31 Then
            testDate1 = testDate1.AddMonths((game.Data.Round - 1) * 1)
        Else
            Dim ts As TimeSpan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            testDate1 = testDate1.Add(ts)
        End If

        Dim TheDiff As TimeSpan
        TheDiff = testDate1.Subtract(testDate2)
        ' Both dates fall at midnight, so TotalDays is a whole number and CInt does not change its
        ' value.
        Return CInt(TheDiff.TotalDays)
    End Function
    ''' <summary>
    ''' Sums UnitSupplyNeed(i, True) over reg's units that are not PreDef (-1 marks a live unit
    ''' here), are placed on a map (X &gt; -1) and stand on a non-sea landscape. Counter starts at
    ''' the Integer default of 0.
    ''' </summary>
    Public Function CheckSupplyNeeded(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim counter As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 Then
                If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).LandscapeType).IsSea Then
                    If game.Data.UnitObj(i).Regime = reg Then
                        counter += game.HandyFunctionsObj.UnitSupplyNeed(i, True)
                    End If
                End If
            End If
        Next i
        Return counter
    End Function
    ''' <summary>
    ''' Returns 1 if an HQ of the hex owner's regime is reachable from (x, y) according to the
    ''' movement prediction, and 0 otherwise.
    ''' </summary>
    Public Function CheckHQFor(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim i As Integer
        Dim Dummy As New SimpleList

        ' An unowned hex returns 0 at once, without running the prediction.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then
            Return 0
        End If
        ' The loop below reads game.EditObj.TempValue right after this call, so it depends on the
        ' values the prediction leaves there. Earlier contents of TempValue are not kept.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), x, y, game.EditObj.EventMap, False, True, False, False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).X > -1 Then
                If game.Data.UnitObj(i).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                    If game.Data.UnitObj(i).IsHQ Then
                        ' TempValue is indexed by the unit's own Map. A value below 9999 at the
                        ' HQ's hex counts as reached, and the first such HQ ends the search.
                        If game.EditObj.TempValue(game.Data.UnitObj(i).Map).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) < 9999 Then
                            Return 1
                        End If
                    End If
                End If
            End If
        Next i
        Return 0
    End Function
    ''' <summary>
    ''' Sums scaled production capacity of locations on regnr's hexes whose People equals ppl, with
    ''' -1 matching every people. Unlike the two sums above it does not test MaxProd or
    ''' CanLocProduce, though a MaxProd of 0 adds nothing anyway.
    ''' </summary>
    Public Function CheckSpecificPPLprod(ByVal regnr As Integer, ByVal ppl As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim a, x, y, ut, i, i2, nr As Integer
        Dim counter As Integer = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        nr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        ut = game.Data.LocObj(nr).Type
                        a = game.Data.LocTypeObj(ut).MaxProd
                        If game.Data.LocObj(nr).People = ppl Or ppl = -1 Then
                            a = Int(a * (game.Data.LocObj(nr).StructuralPts / game.Data.LocTypeObj(ut).StructuralPts))
                            counter += a
                        End If
                    End If
                End If
            Next y
        Next x
        Return counter
    End Function
    ''' <summary>
    ''' Counts locations of type loctype (-1 for any) on hexes owned by regnr (-1 for any owner).
    ''' When data4 is 1 or more, only types with MaxProd above 0 count. When worth is -1 each
    ''' location adds 1; otherwise it adds worth scaled by its structural fraction.
    ''' </summary>
    Public Function CheckLocType(ByVal regnr As Integer, ByVal loctype As Integer, ByVal worth As Integer, ByVal data4 As Integer) As Integer
        Dim x, y, i2, ut, l As Integer
        Dim counter As Integer = 0
        Dim tempnr As Single
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        l = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        ut = game.Data.LocObj(l).Type
                        If ut = loctype Or loctype = -1 Then
                            If data4 < 1 Or game.Data.LocTypeObj(ut).MaxProd > 0 Then
                                If worth = -1 Then
                                    counter += 1
                                Else
                                    tempnr = CSng((game.Data.LocObj(l).StructuralPts / game.Data.LocTypeObj(ut).StructuralPts))
                                    ' CInt rounds half to even: worth 10 at 45 of 60 points gives
                                    ' 7.5, which becomes 8, while 2.5 would become 2.
                                    counter += CInt(tempnr * worth)
                                End If
                            End If
                        End If
                    End If
                End If
            Next y
        Next x
        Return counter
    End Function
    ''' <summary>
    ''' Returns 1 as soon as cardnr appears anywhere in positions 0 through ActionCardCounter of the
    ''' regime's ActionCard list.
    ''' </summary>
    Public Function CheckHasActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim i, counter As Integer
        counter = 0
        For i = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(i) = cardnr Then
                Return 1
            End If
        Next i
        Return 0
    End Function
    Public Function CheckDiplomaticBlock(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim i, counter As Integer
        counter = 0
        ' Returns the regime's DipBlock flag as 1 or 0; cardnr is not read.
        If game.Data.RegimeObj(regnr).DipBlock Then Return 1
        Return 0
    End Function
    Public Function CheckSleep(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        ' Returns the regime's Sleep flag as 1 or 0; cardnr is not read.
        If game.Data.RegimeObj(regnr).Sleep Then Return 1
        Return 0
    End Function
    ''' <summary>
    ''' Performs the same search as CheckHasActionCard over ActionCardHistory instead of the
    ''' ActionCard list.
    ''' </summary>
    Public Function CheckHistoryHasActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim i, counter As Integer
        counter = 0
        For i = 0 To game.Data.RegimeObj(regnr).ActionCardHistoryCounter
            If game.Data.RegimeObj(regnr).ActionCardHistory(i) = cardnr Then
                Return 1
            End If
        Next i
        Return 0
    End Function
    ''' <summary>
    ''' Sums Qty of subformations of type sftype in units of the given regime (-1 for any) on hexes
    ''' matching the area code. Unlike CheckUnitsFrom it does not check who owns the hex. The
    ''' backward inner loop does not change the sum.
    ''' </summary>
    Public Function Checksftypeinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        Dim x, y, i, i2, unr, sfnr As Integer
        Dim counter As Integer = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                    For i = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                        unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                        If game.Data.UnitObj(unr).Regime = regime Or regime = -1 Then
                            For i2 = game.Data.UnitObj(unr).SFCount To 0 Step -1
                                sfnr = game.Data.UnitObj(unr).SFList(i2)
                                If game.Data.SFObj(sfnr).Type = sftype Then
                                    counter += game.Data.SFObj(sfnr).Qty
                                End If
                            Next i2
                        End If
                    Next i
                End If
            Next y
        Next x
        Return counter
    End Function
    ''' <summary>
    ''' An areaslot of -1 counts every hex on the map. A unit matches when its own regime or that
    ''' regime's UberRegime equals regime, or when regime is -1. val4 above 0 passes True as the
    ''' second argument to GetPowerPtsAbsolute.
    ''' </summary>
    Public Function Checkpowerpointsinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regime As Integer, ByVal val4 As Integer) As Integer
        Dim x, y, i, i2, unr, sfnr As Integer
        Dim counter As Integer = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If areaslot = -1 Then
                    For i = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                        unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                        ' Or does not short-circuit, so RegimeObj is indexed by the unit's regime
                        ' even when regime is -1.
                        If game.Data.UnitObj(unr).Regime = regime Or game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).UberRegime = regime Or regime = -1 Then
                            If val4 > 0 Then
                                counter += game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)
                            Else
                                counter += game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
                            End If
                        End If
                    Next i
                ElseIf game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                    For i = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                        unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                        If game.Data.UnitObj(unr).Regime = regime Or game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).UberRegime = regime Or regime = -1 Then
                            If val4 > 0 Then
                                counter += game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)
                            Else
                                counter += game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
                            End If
                        End If
                    Next i
                End If
            Next y
        Next x
        Return counter
    End Function
    ''' <summary>
    ''' Walks the whole map but acts only at (x, y), so off-map coordinates yield 0 instead of an
    ''' error. An sftype of -1 counts every subformation of the matching units.
    ''' </summary>
    Public Function Checksftypeinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        Dim i, i2, unr, sfnr, hexx, hexy As Integer
        Dim counter As Integer = 0
        For hexx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For hexy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If hexx = x And hexy = y Then
                    For i = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(hexx, hexy).UnitCounter
                        unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(hexx, hexy).UnitList(i)
                        If game.Data.UnitObj(unr).Regime = regime Or regime = -1 Then
                            For i2 = game.Data.UnitObj(unr).SFCount To 0 Step -1
                                sfnr = game.Data.UnitObj(unr).SFList(i2)
                                If game.Data.SFObj(sfnr).Type = sftype Or sftype = -1 Then
                                    counter += game.Data.SFObj(sfnr).Qty
                                End If
                            Next i2
                        End If
                    Next i
                End If
            Next hexy
        Next hexx
        Return counter
    End Function
    ''' <summary>
    ''' Adds SKills(type, round) over rounds 1 to the current round and SF types 0 to SFTypeCounter,
    ''' with -1 for type or round meaning all. A report of 0 counts kills, 1 weights them by
    ''' PowerPts, and any other value gives 0. Example: 3 kills of a 5-point type plus 1 kill of a
    ''' 10-point type give 25.
    ''' </summary>
    Public Function CheckRegimeKills(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim i, i2 As Integer
        Dim counter As Integer = 0

        For i2 = 1 To game.Data.Round
            For i = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = i Then
                    ' A round above the current round is never reached by the loop, so it yields
                    ' 0.
                    If round = -1 Or i2 = round Then
                        If report = 0 Then
                            counter += game.Data.RegimeObj(regnr).SKills(i, i2)
                        ElseIf report = 1 Then
                            counter += game.Data.RegimeObj(regnr).SKills(i, i2) * game.Data.SFTypeObj(i).PowerPts
                        End If
                    End If
                End If
            Next i
        Next i2

        Return counter
    End Function
    ''' <summary>
    ''' Same summing rules as CheckRegimeKills, applied to the SLoss table.
    ''' </summary>
    Public Function CheckRegimeLosses(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim i, i2 As Integer
        Dim counter As Integer = 0

        For i2 = 1 To game.Data.Round
            For i = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = i Then
                    If round = -1 Or i2 = round Then
                        If report = 0 Then
                            counter += game.Data.RegimeObj(regnr).SLoss(i, i2)
                        ElseIf report = 1 Then
                            counter += game.Data.RegimeObj(regnr).SLoss(i, i2) * game.Data.SFTypeObj(i).PowerPts
                        End If
                    End If
                End If
            Next i
        Next i2

        Return counter
    End Function
    ''' <summary>
    ''' Sums SProd over item types instead of SF types. With report 1, only item types whose
    ''' IsSFType is above -1 add anything, weighted by the PowerPts of that SF type.
    ''' </summary>
    Public Function CheckRegimeProduction(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim i, i2 As Integer
        Dim counter As Integer = 0

        For i2 = 1 To game.Data.Round
            For i = 0 To game.Data.ItemTypeCounter
                If type = -1 Or type = i Then
                    If round = -1 Or i2 = round Then
                        If report = 0 Then
                            counter += game.Data.RegimeObj(regnr).SProd(i, i2)
                        ElseIf report = 1 Then
                            If game.Data.ItemTypeObj(i).IsSFType > -1 Then
                                counter += game.Data.RegimeObj(regnr).SProd(i, i2) * game.Data.SFTypeObj(game.Data.ItemTypeObj(i).IsSFType).PowerPts
                            End If
                        End If
                    End If
                End If
            Next i
        Next i2

        Return counter
    End Function
    Public Function CheckRegimeCount(ByVal val1 As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal report As Integer) As Integer
        ' Returns RegimeCounter as stored; all four arguments are ignored.
        Return game.Data.RegimeCounter
    End Function
    ''' <summary>
    ''' Tests the six HexNeighbour directions 1 to 6 of (x, y) on the event map. Only the first hex
    ''' is bounds-checked: an off-map first hex returns 0, and an off-map second hex simply never
    ''' matches.
    ''' </summary>
    Public Function CheckIfNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim z As Integer
        If x < 0 Or y < 0 Then Return 0
        If x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then Return 0
        For z = 1 To 6
            Dim myhex As Coordinate
            myhex = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, z)
            If myhex.x = x2 And myhex.y = y2 Then
                Return 1
            End If
        Next z
        Return 0
    End Function
    Public Function CheckDistance(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        ' An off-map first hex returns 999 instead of calling Distance. The second hex is passed
        ' to Distance unchecked.
        If x < 0 Or y < 0 Then Return 999
        If x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then Return 999
        Return game.HandyFunctionsObj.Distance(x, y, game.EditObj.EventMap, x2, y2, game.EditObj.EventMap, 9999)
    End Function
    Public Function CheckHexName(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As String
        ' Always reads map 0, not the event map; the last three arguments are ignored.
        Return game.Data.MapObj(0).HexObj(x, y).Name
    End Function
    Public Function CheckLocName(ByVal nr As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As String
        ' nr indexes LocObj directly; the other arguments are ignored.
        Return game.Data.LocObj(nr).Name
    End Function
    Public Function CheckHexLocNr(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        ' Reads map 0 with no bounds check and returns the hex's Location value as stored.
        Return game.Data.MapObj(0).HexObj(x, y).Location
    End Function
    Public Function CheckHexUnitCounter(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        ' Reads map 0. The value is used elsewhere in this file as the last valid index of
        ' UnitList.
        Return game.Data.MapObj(0).HexObj(x, y).UnitCounter
    End Function
    Public Function CheckHexUnit(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal y2 As Integer) As Integer
        ' slot indexes UnitList of the map-0 hex directly, with no check against UnitCounter.
        Return game.Data.MapObj(0).HexObj(x, y).UnitList(slot)
    End Function
End Class
