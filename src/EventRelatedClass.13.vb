' Event actions that change units and historical units while an event script runs. Each Exec
' method takes four integers and a text argument, and writes its result directly into the shared
' game.Data arrays or into game.EditObj. The historical-unit action and the message action first
' replace bracketed tags in the text, such as [tempvar]n[/tempvar], with values read from
' game.Data, and then use the expanded text. ExecHistoricalUnitForAddUnit stores the historical
' unit it chose in EditObj.TempHisUnit. The modifier actions go through a unit's subformation list
' and change one stat on each entry that matches the filters.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Copies the AI group of the units linked to historical unit his2 onto every unit linked to
    ''' historical unit his. Both IDs are first turned into historical indexes. If several units
    ''' match his2, the group comes from the last one in the scan.
    ''' </summary>
    Public Sub ExecHistoricalToGroup(ByVal his As Integer, ByVal his2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim i, uc1, uc2, tar, mygroup As Integer

        tar = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        uc1 = game.HandyFunctionsObj.GetHistoricalUnitByID(his2)
        ' mygroup starts at 0. If either ID is unknown, or no unit uses historical uc1, mygroup
        ' stays 0 and the copy below is skipped.
        If tar > -1 And uc1 > -1 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = uc1 Then
                    mygroup = game.Data.UnitObj(i).AIGroup
                End If
            Next i
        End If
        ' Only a positive group is copied. A source group of 0 or less leaves the target units
        ' unchanged.
        If mygroup > 0 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = tar Then
                    game.Data.UnitObj(i).AIGroup = mygroup
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Picks or creates a historical unit and stores its index in EditObj.TempHisUnit. With cop = 1
    ''' it appends a clone of historical unit his and names it from the expanded datastring and the
    ''' number nr. Otherwise it only records the index found for his.
    ''' </summary>
    Public Sub ExecHistoricalUnitForAddUnit(ByVal his As Integer, ByVal cop As Integer, ByVal nr As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim uc1, i, bt, uc2 As Integer
        Dim t, part5, TempString1, TempString2 As String
        Dim tempstart, tempstop, tempval As Integer
        ' An ID below 1 clears the selection and skips the lookup.
        If his < 1 Then
            game.EditObj.TempHisUnit = -1
            Exit Sub
        End If
        uc1 = game.HandyFunctionsObj.GetHistoricalUnitByID(his)

        ' Each pass replaces the first [tempstring]n[/tempstring] with temp string n, and the loop
        ' repeats until none is left. If a pass finds an opening tag with no closing tag after it,
        ' i stays 0 and the loop ends, so that tag remains in the text.
        Do
            i = 0
            tempstart = InStr(datastring, "[tempstring]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/tempstring]")
                If tempstop > tempstart And tempstop > 0 Then
                    ' For "[tempstring]2[/tempstring]" at position 1, the content starts at 13 and
                    ' is 14 - 13 = 1 character long, giving "2". Val gives 0 when the content does
                    ' not start with a number.
                    part5 = Mid(datastring, tempstart + Len("[tempstring]"), tempstop - (tempstart + Len("[tempstring]")))
                    tempval = Val(part5)
                    t = game.Data.RealTempString(tempval)
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/tempstring]"))
                    datastring = TempString1
                    i = 1
                End If
            End If
        Loop Until i = 0
        ' This pass runs after the temp-string pass, so [tempvar] tags inside an inserted temp
        ' string are also expanded. The same is true for the [gamevar] pass below.
        Do
            i = 0
            tempstart = InStr(datastring, "[tempvar]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/tempvar]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[tempvar]"), tempstop - (tempstart + Len("[tempvar]")))
                    tempval = Val(part5)
                    ' Str puts a leading space before non-negative numbers, and Trim removes it.
                    t = Trim(Str(game.Data.TempVar(tempval)))
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/tempvar]"))
                    datastring = TempString1
                    i = 1
                End If
            End If
        Loop Until i = 0
        Do
            i = 0
            tempstart = InStr(datastring, "[gamevar]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/gamevar]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[gamevar]"), tempstop - (tempstart + Len("[gamevar]")))
                    tempval = Val(part5)
                    t = Trim(Str(game.Data.GameSlot(tempval)))
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/gamevar]"))
                    datastring = TempString1
                    i = 1
                End If
            End If
        Loop Until i = 0
        ' Unlike the passes above, this block runs only once, so only the first
        ' [regimevar]r,s[/regimevar] is replaced. Content without a comma is left unchanged.
        tempstart = InStr(datastring, "[regimevar]")
        If tempstart > 0 Then
            tempstop = InStr(datastring, "[/regimevar]")
            If tempstop > tempstart And tempstop > 0 Then
                part5 = Mid(datastring, tempstart + Len("[regimevar]"), tempstop - (tempstart + Len("[regimevar]")))
                i = InStr(part5, ",")
                If i > 0 Then
                    t = Left(part5, i - 1)
                    tempval = Val(t)
                    t = Mid(part5, i + 1)
                    bt = Val(t)
                    ' tempval is the regime index and bt is the slot number. For content "3,7"
                    ' this reads RegimeSlot(7) of regime 3.
                    t = Trim(Str(game.Data.RegimeObj(tempval).RegimeSlot(bt)))
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/regimevar]"))
                    datastring = TempString1
                    i = 1
                End If
            End If
        End If

        ' AddHistoricalUnit puts the new entry at the end of the list, so HistoricalUnitCounter is
        ' its index right afterwards. The clone of uc1 is stored in that slot.
        If cop = 1 And uc1 > -1 Then
            game.Data.AddHistoricalUnit()
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter) = game.Data.HistoricalUnitObj(uc1).Clone()


            ' Text before the first comma becomes the name and text after it becomes the counter
            ' string. For datastring "Infantry Division,. Inf" and nr = 3, the name is "3rd
            ' Infantry Division" and the counter string is "3. Inf".
            bt = InStr(datastring, ",")
            If bt > 0 Then
                If nr > 0 Then
                    TempString1 = Trim(Str(nr))
                    ' The suffix depends on the number: 1 gives "1st", 22 gives "22nd" and 103
                    ' gives "103rd". Numbers whose last two digits are 11 to 13, such as 11, 12,
                    ' 13 and 111, take "th".
                    If nr Mod 10 = 1 And Not nr Mod 100 = 11 Then
                        TempString1 = TempString1 & "st"
                    ElseIf nr Mod 10 = 2 And Not nr Mod 100 = 12 Then
                        TempString1 = TempString1 & "nd"
                    ElseIf nr Mod 10 = 3 And Not nr Mod 100 = 13 Then
                        TempString1 = TempString1 & "rd"
                    Else
                        TempString1 = TempString1 & "th"
                    End If
                    TempString1 = TempString1 & " " & Left(datastring, bt - 1)
                    TempString2 = Trim(Str(nr)) & Mid(datastring, bt + 1)
                Else
                    ' With nr of 0 or less, no number is added and the two halves are used
                    ' unchanged.
                    TempString1 = Left(datastring, bt - 1)
                    TempString2 = Mid(datastring, bt + 1)
                End If
            Else
                ' Without a comma, the whole text follows the ordinal in the name, and the counter
                ' string is just the number. For example, "Guards" with nr = 2 gives the name "2nd
                ' Guards" and the counter string "2".
                If nr > 0 Then
                    TempString1 = Trim(Str(nr))
                    If nr Mod 10 = 1 And Not nr Mod 100 = 11 Then
                        TempString1 = TempString1 & "st"
                    ElseIf nr Mod 10 = 2 And Not nr Mod 100 = 12 Then
                        TempString1 = TempString1 & "nd"
                    ElseIf nr Mod 10 = 3 And Not nr Mod 100 = 13 Then
                        TempString1 = TempString1 & "rd"
                    Else
                        TempString1 = TempString1 & "th"
                    End If
                    TempString1 = TempString1 & " " & datastring
                    TempString2 = Trim(Str(nr))
                Else
                    ' Without a comma or a number, the name and the counter string are both the
                    ' expanded text.
                    TempString1 = datastring
                    TempString2 = datastring
                End If
            End If
            game.EditObj.TempHisUnit = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name = TempString1
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).CounterString = TempString2
            ' A positive val4 replaces the Counter copied from the source. A value of 0 or less
            ' keeps the copied Counter.
            If val4 > 0 Then
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Counter = val4
            End If
        Else
            ' When cop is not 1 or his is unknown, nothing is created and uc1 is recorded, which
            ' is -1 for an unknown ID.
            game.EditObj.TempHisUnit = uc1
        End If
    End Sub

    ''' <summary>
    ''' Adds moddy to the readiness of each subformation in unit unr that matches both filters, and
    ''' keeps the result between 0 and 100. A ppl or sftypegroup of -1 matches every people and
    ''' every unit group.
    ''' </summary>
    Public Sub ExecUnitRdnModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, _
    ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim uc1, sfr1, sfrc As Integer
        ' An out-of-range unit index ends the action without any change.
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        ' SFList is read from index 0 up to and including SFCount.
        For uc1 = 0 To game.Data.UnitObj(unr).SFCount
            sfr1 = game.Data.UnitObj(unr).SFList(uc1)
            If game.Data.SFObj(sfr1).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(sfr1).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfr1).Rdn = game.Data.SFObj(sfr1).Rdn + moddy
                    ' The clamp happens after the add. Rdn 90 with moddy 25 ends at 100, and Rdn
                    ' 10 with moddy -25 ends at 0.
                    If 0 > game.Data.SFObj(sfr1).Rdn Then
                        game.Data.SFObj(sfr1).Rdn = 0
                    End If
                    If game.Data.SFObj(sfr1).Rdn > 100 Then
                        game.Data.SFObj(sfr1).Rdn = 100
                    End If
                End If
            End If
        Next uc1
    End Sub

    ''' <summary>
    ''' Uses the same filters and the same 0 to 100 clamp as ExecUnitRdnModifier, applied to morale.
    ''' </summary>
    Public Sub ExecUnitMorModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, _
    ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim uc1, sfr1, sfrc As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        For uc1 = 0 To game.Data.UnitObj(unr).SFCount
            sfr1 = game.Data.UnitObj(unr).SFList(uc1)
            If game.Data.SFObj(sfr1).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(sfr1).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfr1).Mor = game.Data.SFObj(sfr1).Mor + moddy
                    If 0 > game.Data.SFObj(sfr1).Mor Then
                        game.Data.SFObj(sfr1).Mor = 0
                    End If
                    If game.Data.SFObj(sfr1).Mor > 100 Then
                        game.Data.SFObj(sfr1).Mor = 100
                    End If
                End If
            End If
        Next uc1
    End Sub

    ''' <summary>
    ''' Uses the same filters as the readiness action, applied to experience. The upper limit is
    ''' RuleVar(81) instead of 100.
    ''' </summary>
    Public Sub ExecUnitXpModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, _
    ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim uc1, sfr1, sfrc As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        For uc1 = 0 To game.Data.UnitObj(unr).SFCount
            sfr1 = game.Data.UnitObj(unr).SFList(uc1)
            If game.Data.SFObj(sfr1).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(sfr1).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfr1).Xp = game.Data.SFObj(sfr1).Xp + moddy
                    ' Xp 40 with moddy -60 ends at 0. A result above RuleVar(81) is reduced to
                    ' RuleVar(81).
                    If 0 > game.Data.SFObj(sfr1).Xp Then
                        game.Data.SFObj(sfr1).Xp = 0
                    End If
                    If game.Data.SFObj(sfr1).Xp > game.Data.RuleVar(81) Then
                        game.Data.SFObj(sfr1).Xp = game.Data.RuleVar(81)
                    End If
                End If
            End If
        Next uc1
    End Sub

    ''' <summary>
    ''' Changes the action points of matching subformations. The third argument filters by move type
    ''' instead of people. A subformation matches when its type's MoveType or its own MoveType
    ''' equals movetype, or when movetype is -1.
    ''' </summary>
    Public Sub ExecUnitApModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal movetype As Integer, _
    ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim uc1, sfr1, sfrc As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        For uc1 = 0 To game.Data.UnitObj(unr).SFCount
            sfr1 = game.Data.UnitObj(unr).SFList(uc1)
            If game.Data.SFTypeObj(game.Data.SFObj(sfr1).Type).MoveType = movetype Or movetype = -1 Or game.Data.SFObj(sfr1).MoveType = movetype Then
                If game.Data.SFTypeObj(game.Data.SFObj(sfr1).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfr1).Ap = game.Data.SFObj(sfr1).Ap + moddy
                    If 0 > game.Data.SFObj(sfr1).Ap Then
                        game.Data.SFObj(sfr1).Ap = 0
                    End If
                    ' The ceiling moves with moddy. With moddy 20 the cap is 120, so Ap 95 becomes
                    ' 115 and stays there. With moddy -30 the cap is 70, so Ap 80 drops to 50 and
                    ' is under the cap.
                    If game.Data.SFObj(sfr1).Ap > 100 + moddy Then
                        game.Data.SFObj(sfr1).Ap = 100 + moddy
                    End If
                End If
            End If
        Next uc1
    End Sub

    ''' <summary>
    ''' Copies each subformation of the predefined unit into unit unr if CanAddTroops accepts it.
    ''' Its type, people, quantity, experience, readiness and morale are passed to AddTroops3.
    ''' </summary>
    Public Sub ExecUnitGiveTroops(ByVal unr As Integer, _
    ByVal predef As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, _
    ByVal datastring As String)
        Dim uc1, sfr1 As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        ' predef is turned into a unit index here. A missing predefined unit ends the action.
        predef = game.HandyFunctionsObj.GetPreDef(predef)
        If predef < 0 Then Exit Sub
        For uc1 = 0 To game.Data.UnitObj(predef).SFCount
            sfr1 = game.Data.UnitObj(predef).SFList(uc1)
            ' The check uses the source subformation's own move type. A subformation that fails
            ' the check is skipped, and the remaining ones are still tried.
            If game.HandyFunctionsObj.CanAddTroops(unr, game.Data.SFObj(sfr1).Type, game.Data.SFObj(sfr1).People, game.Data.SFObj(sfr1).MoveType) Then
                game.HandyFunctionsObj.AddTroops3(unr, game.Data.SFObj(sfr1).Type, game.Data.SFObj(sfr1).People, _
                game.Data.SFObj(sfr1).Qty, game.Data.SFObj(sfr1).Xp, game.Data.SFObj(sfr1).Rdn, 0, game.Data.SFObj(sfr1).Mor, -1, 0, 0, 0, -1, 0)
            End If
        Next uc1
    End Sub

    ''' <summary>
    ''' Adds moddy to the offensive modifier of matching subformations, using the same -1 wildcards
    ''' as the stat actions. No range is enforced, and a moddy of 0 resets the modifier to 0 instead
    ''' of leaving it unchanged.
    ''' </summary>
    Public Sub ExecUnitOffensiveBonus(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, _
    ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim uc1, sfr1, sfrc As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        For uc1 = 0 To game.Data.UnitObj(unr).SFCount
            sfr1 = game.Data.UnitObj(unr).SFList(uc1)
            If game.Data.SFObj(sfr1).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(sfr1).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfr1).OffMod = game.Data.SFObj(sfr1).OffMod + moddy
                    ' For example, OffMod 15 with moddy 0 becomes 0, while moddy 5 makes it 20.
                    If moddy = 0 Then
                        game.Data.SFObj(sfr1).OffMod = 0
                    End If
                End If
            End If
        Next uc1
    End Sub

    ''' <summary>
    ''' Works like ExecUnitOffensiveBonus but on DefMod: moddy is added to DefMod, and moddy 0
    ''' resets it to 0.
    ''' </summary>
    Public Sub ExecUnitDefensiveBonus(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, _
    ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim uc1, sfr1, sfrc As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        For uc1 = 0 To game.Data.UnitObj(unr).SFCount
            sfr1 = game.Data.UnitObj(unr).SFList(uc1)
            If game.Data.SFObj(sfr1).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(sfr1).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfr1).DefMod = game.Data.SFObj(sfr1).DefMod + moddy
                    If moddy = 0 Then
                        game.Data.SFObj(sfr1).DefMod = 0
                    End If
                End If
            End If
        Next uc1
    End Sub
    ''' <summary>
    ''' Sets TempUnitSelectable to True for unit unr after the range check. This action only sets
    ''' the flag and never clears it.
    ''' </summary>
    Public Sub ExecUnitSelectable(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, _
    ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim uc1, sfr1, sfrc As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        game.Data.UnitObj(unr).TempUnitSelectable = True
    End Sub
    ''' <summary>
    ''' Expands the tags in datastring, then stores the result as the message text and style as the
    ''' message style in game.EditObj. Temp strings and temp variables are expanded first, each in
    ''' its own loop. All other tags are handled in one combined loop below.
    ''' </summary>
    Public Sub Execmessagestyle(ByVal style As Integer, ByVal moddy As Integer, ByVal ppl As Integer, _
    ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim uc1, sfr1, sfrc As Integer

        Dim t, part5, TempString1, TempString2 As String
        Dim tempstart, tempstop, i, tempval, tempval2, b1 As Integer

        Do
            i = 0
            tempstart = InStr(datastring, "[tempstring]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/tempstring]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[tempstring]"), tempstop - (tempstart + Len("[tempstring]")))
                    tempval = Val(part5)
                    t = game.Data.RealTempString(tempval)
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/tempstring]"))
                    datastring = TempString1
                    i = 1
                End If
            End If
        Loop Until i = 0
        Do
            i = 0
            tempstart = InStr(datastring, "[tempvar]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/tempvar]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[tempvar]"), tempstop - (tempstart + Len("[tempvar]")))
                    tempval = Val(part5)
                    t = Trim(Str(game.Data.TempVar(tempval)))
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/tempvar]"))
                    datastring = TempString1
                    i = 1
                End If
            End If
        Loop Until i = 0
        ' Each pass of this loop replaces the first occurrence of each of seven tags, and the loop
        ' repeats while any replacement happened. This expands all complete tag pairs, including
        ' tags produced by an earlier replacement in this same loop. Temp-string or temp-variable
        ' tags that appear only at this stage, for example inside a unit name, are not expanded.
        Do
            i = 0
            tempstart = InStr(datastring, "[gamevar]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/gamevar]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[gamevar]"), tempstop - (tempstart + Len("[gamevar]")))
                    tempval = Val(part5)
                    t = Trim(Str(game.Data.GameSlot(tempval)))
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/gamevar]"))
                    datastring = TempString1
                    i = 1
                End If
            End If
            tempstart = InStr(datastring, "[regimename]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/regimename]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[regimename]"), tempstop - (tempstart + Len("[regimename]")))
                    tempval = Val(part5)
                    t = game.Data.RegimeObj(tempval).Name
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/regimename]"))
                    datastring = TempString1
                    i = 1
                End If
            End If

            ' For "[unitname]5[/unitname] attacks", the content is "5", so the text becomes the
            ' name of unit 5 followed by " attacks".
            tempstart = InStr(datastring, "[unitname]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/unitname]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[unitname]"), tempstop - (tempstart + Len("[unitname]")))
                    tempval = Val(part5)
                    t = game.Data.UnitObj(tempval).Name
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/unitname]"))
                    datastring = TempString1
                    i = 1
                End If
            End If
            ' Uses the name of the unit's historical unit when it has one, and the unit's own name
            ' otherwise.
            tempstart = InStr(datastring, "[hisname]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/hisname]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[hisname]"), tempstop - (tempstart + Len("[hisname]")))
                    tempval = Val(part5)
                    If game.Data.UnitObj(tempval).Historical > -1 Then
                        tempval = game.Data.UnitObj(tempval).Historical
                        t = game.Data.HistoricalUnitObj(tempval).Name
                    Else
                        t = game.Data.UnitObj(tempval).Name
                    End If
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/hisname]"))
                    datastring = TempString1
                    i = 1
                End If
            End If

            ' Uses the commander name of the unit's historical unit. A unit without a historical
            ' unit falls back to its own name.
            tempstart = InStr(datastring, "[commander]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/commander]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[commander]"), tempstop - (tempstart + Len("[commander]")))
                    tempval = Val(part5)
                    If game.Data.UnitObj(tempval).Historical > -1 Then
                        tempval = game.Data.UnitObj(tempval).Historical
                        t = game.Data.HistoricalUnitObj(tempval).CommanderName
                    Else
                        t = game.Data.UnitObj(tempval).Name
                    End If
                    TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/commander]"))
                    datastring = TempString1
                    i = 1
                End If
            End If

            ' The comma position is stored in b1 so that i keeps its role as the loop's
            ' replacement flag. If i were reused and no comma were found, an earlier replacement
            ' in this pass would be lost.
            tempstart = InStr(datastring, "[regimevar]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/regimevar]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[regimevar]"), tempstop - (tempstart + Len("[regimevar]")))
                    b1 = InStr(part5, ",")
                    If b1 > 0 Then
                        t = Left(part5, b1 - 1)
                        tempval = Val(t)
                        t = Mid(part5, b1 + 1)
                        tempval2 = Val(t)
                        t = Trim(Str(game.Data.RegimeObj(tempval).RegimeSlot(tempval2)))
                        TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/regimevar]"))
                        datastring = TempString1
                        i = 1
                    End If
                End If
            End If
            ' The content must be two numbers separated by a comma. They are passed with
            ' EditObj.EventMap to GetHexName. Content without a comma stays in the text unchanged.
            tempstart = InStr(datastring, "[hexname]")
            If tempstart > 0 Then
                tempstop = InStr(datastring, "[/hexname]")
                If tempstop > tempstart And tempstop > 0 Then
                    part5 = Mid(datastring, tempstart + Len("[hexname]"), tempstop - (tempstart + Len("[hexname]")))
                    b1 = InStr(part5, ",")
                    If b1 > 0 Then
                        t = Left(part5, b1 - 1)
                        tempval = Val(t)
                        t = Mid(part5, b1 + 1)
                        tempval2 = Val(t)
                        t = game.HandyFunctionsObj.GetHexName(tempval, tempval2, game.EditObj.EventMap)
                        TempString1 = Left(datastring, tempstart - 1) & t & Mid(datastring, tempstop + Len("[/hexname]"))
                        datastring = TempString1
                        i = 1
                    End If
                End If
            End If
        Loop Until i = 0

        ' The text is stored only after all tags have been expanded.
        game.EditObj.MessageStyle = style
        game.EditObj.MessageNote = datastring


    End Sub

End Class
