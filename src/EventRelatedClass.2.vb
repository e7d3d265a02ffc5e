' Turns one item of an event command line into a string value, either by reading a variable or by
' running a numbered check function. The command's data table says which of these applies in
' column 0 of the item's row. For a check, column 1 holds the check number. GetVarValue then fills
' up to four arguments from column offsets 3, 6, 9 and 12, as many as game.Data.CheckTypeVarCount
' reports for that check. Numeric results are formatted with Str and Trim, while string-returning
' checks pass their text through unchanged. Errors inside a check are reported in a message box
' and yield "-1". Option Strict Off allows the implicit narrowing conversions needed to pass these
' String values into check functions at run time.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

#Region "CheckRelated"
    ''' <summary>
    ''' Returns the value of item itemnr on command line linenr of event enr as a string. "-1" is
    ''' the common fallback, returned when the item kind is neither 1 nor 2, when the check number
    ''' is 0 or has no matching Case, or when the check throws. Numeric results come back as trimmed
    ''' Str text, so callers that need a number must convert the string again.
    ''' </summary>
    Public Function GetItemValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer) As String
        ' Argument holders for the check call. A slot beyond the check's argument count is never
        ' assigned and is passed to the check as Nothing.
        Dim zond1, zond2, zond3, zond4 As String
        ' Inside the With block every .data reference is this command's two-dimensional data
        ' table, indexed as (item row, column).
        With game.Data.EventObj(enr).CommandList(linenr)
            ' Column 0 of the item row selects the item kind. This CInt sits outside the Try
            ' below, so a cell that cannot be converted raises its exception to the caller instead
            ' of reaching the message box.
            Select Case CInt(.data(itemnr, 0))
                Case 1
                    ' Kind 1 is a plain variable reference, resolved by GetVarValue starting at
                    ' column 0 of the item row.
                    Return GetVarValue(enr, linenr, itemnr, 0)
                Case 2
                    ' Kind 2 is a check, and column 1 holds its check number.
                    Select Case CInt(.data(itemnr, 1))
                        Case 0
                            ' Check number 0 means no check is set. "-1" comes back without any
                            ' GetVarValue lookups.
                            Return "-1"
                        Case Else
                            ' Each argument slot starts three columns after the previous one, at
                            ' columns 3, 6, 9 and 12. The count is taken again for each slot. For
                            ' example, a count of 2 fills zond1 from column 3 and zond2 from
                            ' column 6, and leaves zond3 and zond4 as Nothing. Slots past the
                            ' count are never looked up. These GetVarValue calls run before the
                            ' Try, so their failures are not caught here.
                            If game.Data.CheckTypeVarCount(CInt(.data(itemnr, 1))) > 0 Then zond1 = GetVarValue(enr, linenr, itemnr, 3)
                            If game.Data.CheckTypeVarCount(CInt(.data(itemnr, 1))) > 1 Then zond2 = GetVarValue(enr, linenr, itemnr, 6)
                            If game.Data.CheckTypeVarCount(CInt(.data(itemnr, 1))) > 2 Then zond3 = GetVarValue(enr, linenr, itemnr, 9)
                            If game.Data.CheckTypeVarCount(CInt(.data(itemnr, 1))) > 3 Then zond4 = GetVarValue(enr, linenr, itemnr, 12)
                            ' Lets pending Windows messages be processed before the check runs,
                            ' which keeps the UI responsive during long event scripts. It also
                            ' means UI event handlers can run at this point, before the check
                            ' executes.
                            System.Windows.Forms.Application.DoEvents()
                            ' Only the check dispatch below is guarded. Any exception from a
                            ' check, or from the CInt argument conversions in the later cases,
                            ' lands in the Catch.
                            Try
                                ' Maps the check number to one check function. Str formats numbers
                                ' with a period as the decimal separator, whatever the culture,
                                ' and puts a leading space before non-negative values, which Trim
                                ' removes. For example, Str(5) gives " 5" and the method returns
                                ' "5", while Str(-1) gives "-1" unchanged.
                                Select Case CInt(.data(itemnr, 1))
                                    Case 1
                                        ' Cases 1 to 63 pass all four arguments as strings and
                                        ' leave any conversion to the called check.
                                        Return Trim(Str(CheckTurn(zond1, zond2, zond3, zond4)))
                                    Case 2
                                        Return Trim(Str(CheckHexOwner(zond1, zond2, zond3, zond4)))
                                    Case 3
                                        Return Trim(Str(CheckRound(zond1, zond2, zond3, zond4)))
                                    Case 4
                                        Return Trim(Str(CheckRegimeMorale(zond1, zond2, zond3, zond4)))
                                    Case 5
                                        Return Trim(Str(CheckWinner(zond1, zond2, zond3, zond4)))
                                    Case 6
                                        Return Trim(Str(CheckWar(zond1, zond2, zond3, zond4)))
                                    Case 7
                                        Return Trim(Str(CheckPeace(zond1, zond2, zond3, zond4)))
                                    Case 8
                                        Return Trim(Str(CheckUnitsFrom(zond1, zond2, zond3, zond4)))
                                    Case 9
                                        Return Trim(Str(CheckOtherPeoplePP(zond1, zond2, zond3, zond4)))
                                    Case 10
                                        ' Same pattern as the surrounding cases: the four string
                                        ' arguments go in and the numeric result is formatted as
                                        ' trimmed text.
                                        Return Trim(Str(CheckRandomPercent(zond1, zond2, zond3, zond4)))
                                    Case 11
                                        Return Trim(Str(CheckLT(zond1, zond2, zond3, zond4)))
                                    Case 12
                                        Return Trim(Str(CheckSprite(zond1, zond2, zond3, zond4)))
                                    Case 13
                                        Return Trim(Str(CheckSlot(zond1, zond2, zond3, zond4)))
                                    Case 14
                                        Return Trim(Str(CheckMapWidth(zond1, zond2, zond3, zond4)))
                                    Case 15
                                        Return Trim(Str(CheckMapHeight(zond1, zond2, zond3, zond4)))
                                    Case 16
                                        Return Trim(Str(CheckYear(zond1, zond2, zond3, zond4)))
                                    Case 17
                                        Return Trim(Str(CheckMonth(zond1, zond2, zond3, zond4)))
                                    Case 18
                                        Return Trim(Str(CheckDay(zond1, zond2, zond3, zond4)))
                                    Case 19
                                        Return Trim(Str(CheckifAI(zond1, zond2, zond3, zond4)))
                                    Case 20
                                        Return Trim(Str(CheckPolPts(zond1, zond2, zond3, zond4)))
                                    Case 21
                                        Return Trim(Str(CheckVP(zond1, zond2, zond3, zond4)))
                                    Case 22
                                        Return Trim(Str(CheckDiffDate(zond1, zond2, zond3, zond4)))
                                    Case 23
                                        Return Trim(Str(CheckSupplyNeeded(zond1, zond2, zond3, zond4)))
                                    Case 24
                                        Return Trim(Str(CheckHQFor(zond1, zond2, zond3, zond4)))
                                    Case 25
                                        Return Trim(Str(CheckSpecificPPLprod(zond1, zond2, zond3, zond4)))
                                    Case 26
                                        Return Trim(Str(CheckLocType(zond1, zond2, zond3, zond4)))
                                    Case 27
                                        Return Trim(Str(CheckHasActionCard(zond1, zond2, zond3, zond4)))
                                    Case 28
                                        Return Trim(Str(CheckDiplomaticBlock(zond1, zond2, zond3, zond4)))
                                    Case 29
                                        Return Trim(Str(CheckSleep(zond1, zond2, zond3, zond4)))
                                    Case 30
                                        Return Trim(Str(CheckHistoryHasActionCard(zond1, zond2, zond3, zond4)))
                                    Case 31
                                        Return Trim(Str(Checksftypeinarea(zond1, zond2, zond3, zond4)))
                                    Case 32
                                        Return Trim(Str(Checkpowerpointsinarea(zond1, zond2, zond3, zond4)))
                                    Case 33
                                        Return Trim(Str(Checksftypeinxy(zond1, zond2, zond3, zond4)))
                                    Case 34
                                        Return Trim(Str(CheckRegimeKills(zond1, zond2, zond3, zond4)))
                                    Case 35
                                        Return Trim(Str(CheckRegimeLosses(zond1, zond2, zond3, zond4)))
                                    Case 36
                                        Return Trim(Str(CheckRegimeProduction(zond1, zond2, zond3, zond4)))
                                    Case 37
                                        Return Trim(Str(CheckRegimeCount(zond1, zond2, zond3, zond4)))
                                    Case 38
                                        Return Trim(Str(CheckIfNeighbour(zond1, zond2, zond3, zond4)))
                                    Case 39
                                        Return Trim(Str(CheckDistance(zond1, zond2, zond3, zond4)))
                                    Case 40
                                        Return Trim(Str(Checksftypegroupinxy(zond1, zond2, zond3, zond4)))
                                    Case 41
                                        Return Trim(Str(CheckResearch(zond1, zond2, zond3, zond4)))
                                    Case 42
                                        Return Trim(Str(CheckAISpeed(zond1, zond2, zond3, zond4)))
                                    Case 43
                                        Return Trim(Str(CheckTotalUnits(zond1, zond2, zond3, zond4)))
                                    Case 44
                                        Return Trim(Str(CheckUnitOwner(zond1, zond2, zond3, zond4)))
                                    Case 45
                                        Return Trim(Str(CheckUnitHQ(zond1, zond2, zond3, zond4)))
                                    Case 46
                                        Return Trim(Str(CheckUnitX(zond1, zond2, zond3, zond4)))
                                    Case 47
                                        Return Trim(Str(CheckUnitY(zond1, zond2, zond3, zond4)))
                                    Case 48
                                        Return Trim(Str(CheckUnithistorical(zond1, zond2, zond3, zond4)))
                                    Case 49
                                        Return Trim(Str(CheckUnitishq(zond1, zond2, zond3, zond4)))
                                    Case 50
                                        Return Trim(Str(CheckRelation(zond1, zond2, zond3, zond4)))
                                    Case 51
                                        Return Trim(Str(CheckUnitInHqChain(zond1, zond2, zond3, zond4)))
                                    ' Case 53 appears before case 52. Order has no effect here
                                    ' because every check number appears only once in this Select.
                                    Case 53
                                        Return Trim(Str(CheckUnitHQPower(zond1, zond2, zond3, zond4)))
                                    Case 52
                                        Return Trim(Str(CheckUnitCommanderStaffPercent(zond1, zond2, zond3, zond4)))
                                    Case 54
                                        Return Trim(Str(CheckFirstUnitWithHistoricalNr(zond1, zond2, zond3, zond4)))
                                    Case 55
                                        Return Trim(Str(CheckLocTypeXY(zond1, zond2, zond3, zond4)))
                                    Case 56
                                        Return Trim(Str(CheckStrucPtsXY(zond1, zond2, zond3, zond4)))
                                    Case 57
                                        Return Trim(Str(CheckClosestCommanderUnit(zond1, zond2, zond3, zond4)))
                                    Case 58
                                        ' CheckStringlist already returns text, so its result is
                                        ' passed through without Str or Trim.
                                        Return CheckStringlist(zond1, zond2, zond3, zond4)
                                    Case 59
                                        ' Only the fourth argument is converted to Integer for
                                        ' CheckStringReplace. A non-numeric zond4 throws here,
                                        ' inside the Try, so the user sees the message box and the
                                        ' method returns "-1".
                                        Return CheckStringReplace(zond1, zond2, zond3, CInt(zond4))
                                    Case 60
                                        Return Trim(Str(CheckRegimeVar(zond1, zond2, zond3, zond4)))
                                    Case 61
                                        Return Trim(Str(CheckCommanderTempVar(zond1, zond2, zond3, zond4)))
                                    Case 62
                                        ' Returns the check's text directly, unformatted.
                                        Return CheckCommanderDescript(zond1, zond2, zond3, zond4)
                                    Case 63
                                        Return Trim(Str(CheckCommanderXP(zond1, zond2, zond3, zond4)))
                                    Case 64
                                        ' From case 64 onward, zond2 and zond3 are converted with
                                        ' CInt before the call. CInt rounds numeric text to the
                                        ' nearest integer, with halves going to the even number,
                                        ' so "2.5" becomes 2 and "3.5" becomes 4. Non-numeric text
                                        ' throws and is caught below.
                                        Return Trim(Str(CheckStringListRows(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 65
                                        Return Trim(Str(CheckStringListCols(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 66
                                        Return Trim(Str(CheckStringListLastID(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 67
                                        Return Trim(Str(CheckUnitRdn(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 68
                                        Return Trim(Str(CheckUnitSFType(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 69
                                        ' ReturnCRLF's result is returned as is. Its text is not
                                        ' passed through Trim.
                                        Return ReturnCRLF(zond1, CInt(zond2), CInt(zond3), zond4)
                                    Case 70
                                        ' CheckUnitName returns text, so no Str or Trim is
                                        ' applied.
                                        Return CheckUnitName(zond1, CInt(zond2), CInt(zond3), zond4)
                                    Case 71
                                        Return Trim(Str(CheckRegimeUnitsMorale(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 72
                                        Return Trim(Str(CheckRegimeUnitsExperience(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 73
                                        Return Trim(Str(CheckUnittempOwner(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 74
                                        Return Trim(Str(CheckPreDef(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 75
                                        Return Trim(Str(CheckUnitPower(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 76
                                        Return Trim(Str(CheckSpecialType(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 77
                                        Return Trim(Str(CheckSpecialsprite(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 78
                                        Return Trim(Str(CheckUnitSelectable(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 79
                                        Return Trim(Str(CheckDistanceClosestEnemyHex(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 80
                                        Return Trim(Str(CheckEnemyTroopsCloseBy(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 81
                                        Return Trim(Str(CheckUnitmor(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 82
                                        Return Trim(Str(CheckSFTypeAllHP(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 83
                                        Return Trim(Str(CheckSFTypePower(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 84
                                        ' A string-returning check, passed through without numeric
                                        ' formatting.
                                        Return CheckSFTypedescription(zond1, CInt(zond2), CInt(zond3), zond4)
                                    Case 85
                                        Return Trim(Str(CheckSFTypeHP(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 86
                                        Return Trim(Str(CheckSFTypeMoveType(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 87
                                        Return Trim(Str(CheckSFTypeMoveRedux(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 88
                                        Return Trim(Str(CheckSFTypeModelLastState(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 89
                                        ' A string-returning check, passed through without numeric
                                        ' formatting.
                                        Return CheckSFTypelogo(zond1, CInt(zond2), CInt(zond3), zond4)
                                    Case 90
                                        Return Trim(Str(CheckSFTypeMark(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 91
                                        Return Trim(Str(CheckItemTypeCost(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 92
                                        Return Trim(Str(CheckSFTypeFuelUse(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 93
                                        Return Trim(Str(CheckGameVar(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 94
                                        Return Trim(Str(CheckTempVar(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 95
                                        Return Trim(Str(CheckRegimePeople(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 96
                                        Return Trim(Str(CheckSFTypeVar(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 97
                                        Return Trim(Str(CheckSFTypeItem(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 98
                                        Return Trim(Str(Checkhexvp(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 99
                                        Return Trim(Str(CheckDipOffer(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 100
                                        ' Numeric check with the same CInt conversion of the
                                        ' middle two arguments as the rest of this range.
                                        Return Trim(Str(CheckProduction(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 101
                                        Return Trim(Str(CheckDefinedArea(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 102
                                        Return Trim(Str(CheckHexPeople(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 103
                                        Return Trim(Str(CheckRegimeProducingPP(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 104
                                        Return Trim(Str(CheckNonSleepReg(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 105
                                        Return Trim(Str(CheckAIGetFriendlyStrength(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 106
                                        Return Trim(Str(CheckAIGetEnemyStrength(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 107
                                        Return Trim(Str(CheckAIGetEnemyEntrench(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 108
                                        Return Trim(Str(CheckCalcPercent(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 109
                                        Return Trim(Str(CheckLocCounter(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 110
                                        Return Trim(Str(CheckLocX(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 111
                                        Return Trim(Str(CheckLocY(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 112
                                        Return Trim(Str(CheckAISeaTarget(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 113
                                        Return Trim(Str(CheckMaxFuelUsed(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 114
                                        Return Trim(Str(CheckCanLocProduce(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 115
                                        ' CheckHexName and CheckLocName below both return text
                                        ' directly, so any leading or trailing spaces in that text
                                        ' are kept.
                                        Return CheckHexName(zond1, CInt(zond2), CInt(zond3), zond4)
                                    Case 116
                                        Return CheckLocName(zond1, CInt(zond2), CInt(zond3), zond4)
                                    Case 117
                                        Return Trim(Str(CheckHexLocNr(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 118
                                        Return Trim(Str(CheckHexUnitCounter(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 119
                                        Return Trim(Str(CheckHexUnit(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 120
                                        Return Trim(Str(CheckStringLength(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 121
                                        Return Trim(Str(CheckUnitStaffPercent(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 122
                                        Return Trim(Str(CheckSFTypeRatio(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 123
                                        ' CheckSFTypeName returns text, so no Str or Trim is
                                        ' applied.
                                        Return CheckSFTypeName(zond1, CInt(zond2), CInt(zond3), zond4)
                                    Case 124
                                        Return Trim(Str(CheckRoadType(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 125
                                        Return Trim(Str(CheckRiverType(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 126
                                        Return Trim(Str(CheckBridgeType(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 127
                                        Return Trim(Str(CheckHisVar(zond1, CInt(zond2), CInt(zond3), zond4)))
                                    Case 128
                                        ' Case 128 is the highest check number handled. Any number
                                        ' above it, or any other unlisted number, matches no Case
                                        ' and falls through to the final Return "-1" without a
                                        ' message.
                                        Return Trim(Str(CheckUnitRecon(zond1, CInt(zond2), CInt(zond3), zond4)))
                                End Select

                            Catch
                                ' Catches every exception a check throws. It shows a modal box
                                ' naming the event and line; Str puts a space after each "#" for
                                ' non-negative numbers. Execution waits until the user closes the
                                ' box and then continues to the final Return "-1", so the event
                                ' script keeps running with that value.
                                MsgBox("Error in Check command in event #" & Str(enr) & " on line nr #" & Str(linenr), MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                            End Try
                    End Select

            End Select
        End With
        ' Shared exit for an unknown item kind, an unmatched check number, or a caught exception.
        ' Callers cannot tell these cases apart from a check that really returned -1.
        Return "-1"
    End Function

#End Region
End Class
