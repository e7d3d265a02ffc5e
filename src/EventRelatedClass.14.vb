' Event commands that act on the shared game state held in game.Data and game.EditObj, plus one
' helper that picks a random hex for dispersal. Each Exec method takes five parameters from an
' event line, and many use -1 to mean "look the regime up by name" or "leave this value
' unchanged". Execmessagenote2 builds game.EditObj.MessageNote2 by replacing inline tags with live
' values. Some of those values are written by the setter commands here: GameSlot by
' ExecSetGameVar, TempVar by ExecSetTempVar and RegimeSlot by ExecSetRegimeVar. The regime
' commands change relations, clone, remove, reorder and recolour regimes, and the recon commands
' reveal one hex of game.EditObj.EventMap to a regime and its allies.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Expands tags written as [tag]argument[/tag] in three passes and stores the result in
    ''' game.EditObj.MessageNote2. The first pass handles [tempstring], the second [tempvar], and
    ''' the third handles every other tag in one loop. Each pass repeats until a full scan makes no
    ''' replacement, so text inserted by an earlier pass is still scanned by the later passes. For
    ''' example, a temp string that contains a [gamevar] tag is expanded in the third pass.
    ''' </summary>
    Sub Execmessagenote2(ByVal style As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim check As Integer = 1
        Do While check = 1
            check = 0
            ' InStr finds only the first opening tag and the first closing tag, so each
            ' replacement restarts the search from the beginning of the string.
            Dim pos As Integer = InStr(datastring, "[tempstring]")
            If pos > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/tempstring]")
                ' If the first closing tag comes before the first opening tag, nothing is replaced
                ' and the loop ends, leaving every tag of this kind in the text.
                If pos2 > pos And pos2 > 0 Then
                    ' The argument lies between the two tags. For "A[tempstring]3[/tempstring]",
                    ' pos is 2 and Len("[tempstring]") is 12, so Mid starts at 14 and takes 15 -
                    ' 14 = 1 character, giving "3".
                    Dim tempstring As String = Mid(datastring, pos + Len("[tempstring]"), pos2 - (pos + Len("[tempstring]")))
                    ' Val reads leading digits and returns 0 for text with no number, so a
                    ' malformed argument falls back to index 0.
                    Dim value As Integer = Val(tempstring)
                    Dim chstr As String = game.Data.RealTempString(value)
                    ' Text before the opening tag, then the value, then text after the closing
                    ' tag. Setting check to 1 makes the loop scan the new string again.
                    Dim newstring As String = Left(datastring, pos - 1) + chstr + Mid(datastring, pos2 + Len("[/tempstring]"))
                    datastring = newstring
                    check = 1
                End If
            End If
        Loop
        check = 1
        Do While check = 1
            check = 0
            Dim pos As Integer = InStr(datastring, "[tempvar]")
            If pos > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/tempvar]")
                If pos2 > pos And pos2 > 0 Then
                    Dim tempstring As String = Mid(datastring, pos + Len("[tempvar]"), pos2 - (pos + Len("[tempvar]")))
                    Dim value As Integer = Val(tempstring)
                    ' Str puts a leading space before positive numbers, and Trim removes it.
                    ' TempVar 42 becomes " 42", then "42".
                    Dim chstr As String = Trim(Str(game.Data.TempVar(value)))
                    Dim newstring As String = Left(datastring, pos - 1) + chstr + Mid(datastring, pos2 + Len("[/tempvar]"))
                    datastring = newstring
                    check = 1
                End If
            End If
        Loop
        check = 1
        ' All remaining tags share this loop, so one pass can replace one occurrence of each tag.
        ' The loop runs again while any of them changed the string.
        Do While check = 1
            check = 0
            Dim pos As Integer = InStr(datastring, "[gamevar]")
            If pos > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/gamevar]")
                If pos2 > pos And pos2 > 0 Then
                    Dim tempstring As String = Mid(datastring, pos + Len("[gamevar]"), pos2 - (pos + Len("[gamevar]")))
                    Dim value As Integer = Val(tempstring)
                    Dim chstr As String = Trim(Str(game.Data.GameSlot(value)))
                    Dim newstring As String = Left(datastring, pos - 1) + chstr + Mid(datastring, pos2 + Len("[/gamevar]"))
                    datastring = newstring
                    check = 1
                End If
            End If
            Dim pos16 As Integer = InStr(datastring, "[regimename]")
            If pos16 > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/regimename]")
                If pos2 > pos16 And pos2 > 0 Then
                    Dim tempstring As String = Mid(datastring, pos16 + Len("[regimename]"), pos2 - (pos16 + Len("[regimename]")))
                    Dim value As Integer = Val(tempstring)
                    ' The argument is used directly as an index into RegimeObj, with no range
                    ' check.
                    Dim chstr As String = game.Data.RegimeObj(value).Name
                    Dim newstring As String = Left(datastring, pos16 - 1) + chstr + Mid(datastring, pos2 + Len("[/regimename]"))
                    datastring = newstring
                    check = 1
                End If
            End If
            Dim pos17 As Integer = InStr(datastring, "[unitname]")
            If pos17 > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/unitname]")
                If pos2 > pos17 And pos2 > 0 Then
                    Dim tempstring As String = Mid(datastring, pos17 + Len("[unitname]"), pos2 - (pos17 + Len("[unitname]")))
                    Dim value As Integer = Val(tempstring)
                    Dim chstr As String = game.Data.UnitObj(value).Name
                    Dim newstring As String = Left(datastring, pos17 - 1) + chstr + Mid(datastring, pos2 + Len("[/unitname]"))
                    datastring = newstring
                    check = 1
                End If
            End If
            Dim pos18 As Integer = InStr(datastring, "[hisname]")
            If pos18 > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/hisname]")
                If pos2 > pos18 And pos2 > 0 Then
                    Dim tempstring As String = Mid(datastring, pos18 + Len("[hisname]"), pos2 - (pos18 + Len("[hisname]")))
                    Dim value As Integer = Val(tempstring)
                    ' A unit whose Historical is -1 has no historical record, so its own unit name
                    ' is used instead.
                    If game.Data.UnitObj(value).Historical > -1 Then
                        value = game.Data.UnitObj(value).Historical
                        Dim chstr As String = game.Data.HistoricalUnitObj(value).Name
                        Dim newstring As String = Left(datastring, pos18 - 1) + chstr + Mid(datastring, pos2 + Len("[/hisname]"))
                        datastring = newstring
                        check = 1
                    Else
                        Dim chstr As String = game.Data.UnitObj(value).Name
                        Dim newstring As String = Left(datastring, pos18 - 1) + chstr + Mid(datastring, pos2 + Len("[/hisname]"))
                        datastring = newstring
                        check = 1
                    End If
                End If
            End If
            Dim pos19 As Integer = InStr(datastring, "[commander]")
            If pos19 > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/commander]")
                If pos2 > pos19 And pos2 > 0 Then
                    Dim tempstring As String = Mid(datastring, pos19 + Len("[commander]"), pos2 - (pos19 + Len("[commander]")))
                    Dim value As Integer = Val(tempstring)
                    ' Without a historical record, the unit name is inserted in place of a
                    ' commander name.
                    If game.Data.UnitObj(value).Historical > -1 Then
                        value = game.Data.UnitObj(value).Historical
                        Dim chstr As String = game.Data.HistoricalUnitObj(value).CommanderName
                        Dim newstring As String = Left(datastring, pos19 - 1) + chstr + Mid(datastring, pos2 + Len("[/commander]"))
                        datastring = newstring
                        check = 1
                    Else
                        Dim chstr As String = game.Data.UnitObj(value).Name
                        Dim newstring As String = Left(datastring, pos19 - 1) + chstr + Mid(datastring, pos2 + Len("[/commander]"))
                        datastring = newstring
                        check = 1
                    End If
                End If
            End If
            Dim pos4 As Integer = InStr(datastring, "[regimevar]")
            If pos4 > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/regimevar]")
                If pos2 > pos4 And pos2 > 0 Then
                    Dim tempstring As String = Mid(datastring, pos4 + Len("[regimevar]"), pos2 - (pos4 + Len("[regimevar]")))
                    ' The argument must be "regime,slot". Without a comma, the tag stays in the
                    ' text, and later [regimevar] tags are not reached because InStr keeps finding
                    ' this first one.
                    Dim comma As Integer = InStr(tempstring, ",")
                    If comma > 0 Then
                        Dim chstr As String = Left(tempstring, comma - 1)
                        Dim vara As Integer = Val(chstr)
                        chstr = Mid(tempstring, comma + 1)
                        Dim varb As Integer = Val(chstr)
                        ' For example, "2,5" reads RegimeObj(2).RegimeSlot(5), the slot that
                        ' ExecSetRegimeVar writes, and Str plus Trim turns it into digits.
                        chstr = Trim(Str(game.Data.RegimeObj(vara).RegimeSlot(varb)))
                        Dim newstring As String = Left(datastring, pos4 - 1) + chstr + Mid(datastring, pos2 + Len("[/regimevar]"))
                        datastring = newstring
                        check = 1
                    End If
                End If
            End If
            Dim pos5 As Integer = InStr(datastring, "[hexname]")
            If pos5 > 0 Then
                Dim pos2 As Integer = InStr(datastring, "[/hexname]")
                If pos2 > pos5 And pos2 > 0 Then
                    Dim tempstring As String = Mid(datastring, pos5 + Len("[hexname]"), pos2 - (pos5 + Len("[hexname]")))
                    Dim comma As Integer = InStr(tempstring, ",")
                    If comma > 0 Then
                        Dim chstr As String = Left(tempstring, comma - 1)
                        Dim xx As Integer = Val(chstr)
                        chstr = Mid(tempstring, comma + 1)
                        Dim yy As Integer = Val(chstr)
                        ' "x,y" is looked up on game.EditObj.EventMap. For example, "10,4" gives
                        ' the name GetHexName returns for hex (10, 4) on that map.
                        chstr = game.HandyFunctionsObj.GetHexName(xx, yy, game.EditObj.EventMap)
                        Dim newstring As String = Left(datastring, pos5 - 1) + chstr + Mid(datastring, pos2 + Len("[/hexname]"))
                        datastring = newstring
                        check = 1
                    End If
                End If
            End If
        Loop
        ' Only the fully expanded text is stored. Tags that could not be resolved remain as
        ' literal text.
        game.EditObj.MessageNote2 = datastring
    End Sub
    ''' <summary>
    ''' rel 0 leads to DeclareWar, rel 1 to MakePeace and rel 2 to MakeAlliance. dat4 = 1 passes
    ''' True as the third argument, and any other value passes False. Any other rel does nothing.
    ''' </summary>
    Public Sub ExecSetRelation(ByVal reg1 As Integer, ByVal reg2 As Integer, ByVal rel As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' The call is made only when RegimeRel(reg2) of reg1 differs from the requested value, so
        ' repeating the event does not call the processing method again.
        If rel = 0 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 0 Then
            If dat4 = 1 Then
                game.ProcessingObj.DeclareWar(reg1, reg2, True, False)
            Else
                game.ProcessingObj.DeclareWar(reg1, reg2, False, False)
            End If
        ElseIf rel = 1 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 1 Then
            If dat4 = 1 Then
                game.ProcessingObj.MakePeace(reg1, reg2, True, False)
            Else
                game.ProcessingObj.MakePeace(reg1, reg2, False, False)
            End If
        ElseIf rel = 2 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 2 Then
            If dat4 = 1 Then
                game.ProcessingObj.MakeAlliance(reg1, reg2, True, False)
            Else
                game.ProcessingObj.MakeAlliance(reg1, reg2, False, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Creates a new regime as a copy of reg1, named datastring, with UberRegime set to uber. The
    ''' new regime's relations to all existing regimes are the same as reg1's.
    ''' </summary>
    Public Sub ExecAddRegime(ByVal reg1 As Integer, ByVal uber As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.AddRegime()
        ' This relies on AddRegime having raised RegimeCounter, so the clone overwrites the
        ' freshly added last slot.
        game.Data.RegimeObj(game.Data.RegimeCounter) = game.Data.RegimeObj(reg1).Clone
        game.Data.RegimeObj(game.Data.RegimeCounter).Name = datastring
        game.Data.RegimeObj(game.Data.RegimeCounter).UberRegime = uber
        ' The loop stops before the new index, so every older regime, reg1 included, receives
        ' reg1's relation in both directions. The new regime's relation to itself is left as
        ' cloned.
        For t As Integer = 0 To game.Data.RegimeCounter - 1
            game.Data.RegimeObj(t).RegimeRel(game.Data.RegimeCounter) = game.Data.RegimeObj(t).RegimeRel(reg1)
            game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(t) = game.Data.RegimeObj(t).RegimeRel(reg1)
        Next t
        game.Data.RegimeObj(game.Data.RegimeCounter).LoadSprites()
        ' The loop runs up to RegimeCounter, so the new regime's temporary counters are cleared
        ' along with all the others.
        For t As Integer = 0 To game.Data.RegimeCounter
            game.Data.RegimeObj(t).TempCounter = Nothing
            game.Data.RegimeObj(t).TempCounterHigh = Nothing
        Next t
        ' This comes after the copy loop so that the value 2, which ExecSetRelation treats as
        ' alliance, overrides the relation copied from reg1 toward the overlord.
        If uber > -1 Then
            game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(uber) = 2
            game.Data.RegimeObj(uber).RegimeRel(game.Data.RegimeCounter) = 2
        End If

    End Sub
    Public Sub ExecRemoveRegime(ByVal reg1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If reg1 = -1 Then
            Dim tempregime As Integer = -1
            ' If several regimes share the name, the last match wins. If none matches, reg1 stays
            ' -1 and nothing is removed.
            For t As Integer = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(t).Name = datastring Then tempregime = t
            Next t
            reg1 = tempregime
        End If
        If reg1 > -1 Then
            ' When dat2 is a regime index, every hex on every map and every unit owned by reg1 is
            ' handed to dat2 before removal. Each map's loops run inclusively from 0 to MapWidth
            ' and MapHeight.
            If dat2 > -1 Then
                Dim tempregime As Integer = -1
                For mapi As Integer = 0 To game.Data.MapCounter
                    For x As Integer = 0 To game.Data.MapObj(mapi).MapWidth
                        For y As Integer = 0 To game.Data.MapObj(mapi).MapHeight
                            tempregime = game.Data.MapObj(mapi).HexObj(x, y).Regime
                            If tempregime = reg1 Then game.Data.MapObj(mapi).HexObj(x, y).Regime = dat2
                        Next y
                    Next x
                Next mapi
                For t As Integer = 0 To game.Data.UnitCounter
                    tempregime = game.Data.UnitObj(t).Regime
                    If tempregime = reg1 Then game.Data.UnitObj(t).Regime = dat2
                Next t
            End If
            ' Removal runs whether or not ownership was transferred.
            game.Data.RemoveRegime(reg1)
        End If

    End Sub
    Public Sub ExecAddOOB(ByVal reg As Integer, ByVal his As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' his arrives as an ID and is converted to a HistoricalUnitObj index before the unit
        ' lookup.
        his = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        Dim unit As Integer = game.HandyFunctionsObj.GetUnitByHistorical(his)
        ' If no unit has that historical record, nothing changes.
        If unit > -1 Then
            game.Data.UnitObj(unit).Regime = reg
            For t As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(t).Historical = his Then game.Data.UnitObj(t).Regime = reg
                ' Every unit for which IsUnitInHQChain(t, unit) is true also moves to reg, along
                ' with every unit sharing the same historical record.
                If game.HandyFunctionsObj.IsUnitInHQChain(t, unit) And unit <> t Then
                    game.Data.UnitObj(t).Regime = reg
                End If
            Next t
        End If
    End Sub
    Public Sub ExecSetRegimeColor(ByVal reg1 As Integer, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal datastring As String)
        ' A negative component leaves that colour channel as it is.
        If r > -1 Then game.Data.RegimeObj(reg1).Red = r
        If g > -1 Then game.Data.RegimeObj(reg1).Green = g
        If b > -1 Then game.Data.RegimeObj(reg1).Blue = b
        ' The name is replaced only when datastring has at least two characters, so an empty or
        ' single-character string keeps the current name.
        If Len(datastring) > 1 Then
            game.Data.RegimeObj(reg1).Name = datastring
        End If
    End Sub
    ''' <summary>
    ''' Collects every hex on game.EditObj.EventMap owned by the same regime as (cx, cy) and within
    ''' Distance disperse of it, then returns one of them at random.
    ''' </summary>
    Public Function GetDisperseHex(ByVal cx As Integer, ByVal cy As Integer, ByVal disperse As Integer) As Coordinate
        Dim mapi As Integer = game.EditObj.EventMap
        Dim newc As New CoordList
        For x As Integer = 0 To game.Data.MapObj(mapi).MapWidth
            For y As Integer = 0 To game.Data.MapObj(mapi).MapHeight
                If game.Data.MapObj(mapi).HexObj(x, y).Regime = game.Data.MapObj(mapi).HexObj(cx, cy).Regime Then
                    ' The last argument, 9999, is passed unchanged to Distance together with both
                    ' map indexes.
                    If game.HandyFunctionsObj.Distance(x, y, mapi, cx, cy, mapi, 9999) <= disperse Then
                        newc.AddCoord(x, y, mapi)
                    End If
                End If
            Next y
        Next x
        If newc.counter > -1 Then
            ' Rnd is in [0, 1), so the index runs from 0 to counter. With 5 coordinates (counter
            ' 4), a Rnd of 0.99 gives Int(4.95) = 4.
            Return newc.coord(Int((newc.counter + 1) * Rnd()))
        End If
    End Function
    Public Sub ExecSetGameVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' [gamevar] tags in Execmessagenote2 read from this slot.
        game.Data.GameSlot(dat1) = dat2
    End Sub
    Public Sub ExecSetTempVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' [tempvar] tags in Execmessagenote2 read from this slot.
        game.Data.TempVar(dat1) = dat2
    End Sub
    Public Sub ExecSetRegimeVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat1 is the regime index, dat2 the slot and dat3 the value.
        ' [regimevar]dat1,dat2[/regimevar] reads it back.
        game.Data.RegimeObj(dat1).RegimeSlot(dat2) = dat3
    End Sub
    Public Sub ExecSetTempString(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' This writes TempString, while [tempstring] tags in Execmessagenote2 read RealTempString.
        game.Data.TempString(dat1) = dat2
    End Sub
    'SetStringList listid,x,y, var
    Public Sub ExecSetStringList(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As String, ByVal datastring As String)
        ' dat1 is a string list ID, not an index. An unknown ID leaves everything unchanged.
        Dim id As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If id = -1 Then Exit Sub
        game.Data.StringListObj(id).Data(dat2, dat3) = dat4
    End Sub
    Public Sub ExecMoveRegimeUp(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' With dat1 = -1, the regime is found by name, and the last match wins.
        If dat1 = -1 Then
            Dim tempregime As Integer = -1
            For t As Integer = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(t).Name = datastring Then tempregime = t
            Next t
            dat1 = tempregime
            If dat1 = -1 Then Exit Sub
        End If
        ' The index is advanced after each call, so the next call targets the following slot. With
        ' RegimeCounter 5 and dat1 2, MoveRegimeHigher is called for 2, 3 and 4.
        Do While dat1 < game.Data.RegimeCounter
            game.Data.MoveRegimeHigher(dat1)
            dat1 += 1
        Loop
    End Sub
    ''' <summary>
    ''' Reveals hex (dat1, dat2) of game.EditObj.EventMap with dat4 recon points to regime dat3 and
    ''' every regime that IsAlliedOrSelf accepts for it.
    ''' </summary>
    Public Sub ExecSetRecon(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim regime As Integer = dat3
        For t As Integer = 0 To game.Data.RegimeCounter
            If game.HandyFunctionsObj.IsAlliedOrSelf(t, regime, True) = True Then
                ' Recon points are only raised, never lowered. Existing points of 5 with dat4 3
                ' stay at 5.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t) < dat4 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t) = dat4
                    ' MaxRecon is raised only for the regime whose turn it is.
                    If t = game.Data.Turn Then
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).MaxRecon < dat4 Then game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).MaxRecon = dat4
                    End If
                End If
                ' When shroud is off, the snapshot of terrain, sprite and owner is taken even if
                ' the points stay at 0.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t) >= 1 Or game.Data.ShrowdOn = False Then
                    game.Data.MapObj(game.EditObj.EventMap).CanSee = True
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastLT(t) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LandscapeType
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastSpr(t) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SpriteNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastReg(t) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Regime
                End If
                ' When rule 328 is 1, each receiving regime passes the same points and snapshot on
                ' to its own allies, checked with False as the third argument.
                If game.Data.RuleVar(328) = 1 Then
                    For t2 As Integer = 0 To game.Data.RegimeCounter
                        If t2 <> t And game.HandyFunctionsObj.IsAlliedOrSelf(t2, t, False) Then
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t2) < dat4 Then
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t2) = dat4
                            End If
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t2) >= 1 Or game.Data.ShrowdOn = False Then
                                game.Data.MapObj(game.EditObj.EventMap).CanSee = True
                                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t2) >= 1 Then
                                    ' SeeNow is set only in this shared branch, and only when the
                                    ' ally actually has points.
                                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SeeNow(t2) = 1
                                End If
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastLT(t2) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LandscapeType
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastSpr(t2) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SpriteNr
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastReg(t2) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Regime
                            End If
                        End If
                    Next t2
                End If
            End If
        Next t
    End Sub
    ''' <summary>
    ''' Same flow as ExecSetRecon, except that each allied regime's own recon is applied through
    ''' SetHexReconAndZOCUnitMoves with dat4 as its last argument instead of being assigned
    ''' directly.
    ''' </summary>
    Public Sub ExecSetRecon2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim regime As Integer = dat3
        For t As Integer = 0 To game.Data.RegimeCounter
            If game.HandyFunctionsObj.IsAlliedOrSelf(t, regime, True) = True Then
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, dat1, dat2, 0, t, -1, False, False, False, dat4)
                ' Checked after the call, so the snapshot reflects whatever points
                ' SetHexReconAndZOCUnitMoves left for regime t.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t) >= 1 Or game.Data.ShrowdOn = False Then
                    game.Data.MapObj(game.EditObj.EventMap).CanSee = True
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastLT(t) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LandscapeType
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastSpr(t) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SpriteNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastReg(t) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Regime
                End If
                ' Ally sharing works as in ExecSetRecon and raises ReconPts directly to dat4.
                If game.Data.RuleVar(328) = 1 Then
                    For t2 As Integer = 0 To game.Data.RegimeCounter
                        If t2 <> t And game.HandyFunctionsObj.IsAlliedOrSelf(t2, t, False) Then
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t2) < dat4 Then
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t2) = dat4
                            End If
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t2) >= 1 Or game.Data.ShrowdOn = False Then
                                game.Data.MapObj(game.EditObj.EventMap).CanSee = True
                                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(t2) >= 1 Then
                                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SeeNow(t2) = 1
                                End If
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastLT(t2) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LandscapeType
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastSpr(t2) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SpriteNr
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastReg(t2) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Regime
                            End If
                        End If
                    Next t2
                End If
            End If
        Next t
    End Sub
    ''' <summary>
    ''' Adds dat2, dat3 and dat4 to the combat modifier, morale modifier and staff size of unit
    ''' dat1's historical record.
    ''' </summary>
    Public Sub ExecChangeCommanderSkill(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim id As Integer = game.Data.UnitObj(dat1).Historical
        ' A unit without a historical record is left unchanged.
        If id = -1 Then Exit Sub
        With game.Data
            .HistoricalUnitObj(id).CombatMod = .HistoricalUnitObj(id).CombatMod + dat2
            .HistoricalUnitObj(id).MoraleMod = .HistoricalUnitObj(id).MoraleMod + dat3
            .HistoricalUnitObj(id).StaffSize = .HistoricalUnitObj(id).StaffSize + dat4
        End With
        ' Results are floored at 0 with no upper bound. A CombatMod of 3 with dat2 -5 gives -2,
        ' which becomes 0.
        If 0 > game.Data.HistoricalUnitObj(id).CombatMod Then game.Data.HistoricalUnitObj(id).CombatMod = 0
        If 0 > game.Data.HistoricalUnitObj(id).MoraleMod Then game.Data.HistoricalUnitObj(id).MoraleMod = 0
        If 0 > game.Data.HistoricalUnitObj(id).StaffSize Then game.Data.HistoricalUnitObj(id).StaffSize = 0
    End Sub

End Class
