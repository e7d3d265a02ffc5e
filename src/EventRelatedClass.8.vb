' Carries out event actions that change the game data held in game.Data. ExecMessage2 expands
' bracketed tags in a message text into values read from temp strings and variables, game and
' regime slots, unit, regime and hex names and the start date. It then appends the finished text
' to the message lists of one regime, two regimes or every regime, together with picture, sound,
' style and note settings. The sound, style and note values are read from game.EditObj, so they
' have to be set before the call, and TempEventWav is cleared afterwards. ExecBlockEvent sets the
' Blocked flag of the event named by its first argument, and ExecChangeRegimeName sets a regime's
' name from datastring.
Partial Public Class EventRelatedClass

    '*************************************************************************************************************
    ' Show a message to a player
    '*************************************************************************************************************

    Public Sub ExecMessage2(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal overwritescndesc As Integer, ByVal eventpicnr As Integer, ByVal datastring As String)


        ' Replace temp strings, ints and reals in the datastring with the actual variables
        Dim donesomething As Integer = 1

        ' Each pass replaces the first [tempstring]n[/tempstring] with
        ' game.Data.RealTempString(n), and the loop repeats until a pass replaces nothing. Because
        ' this loop runs first, any tags inside the inserted strings are still expanded by the
        ' later loops.
        While donesomething = 1
            donesomething = 0
            Dim tempstr1 As String
            Dim tempstr2 As String
            Dim tempstr3 As String
            Dim startmarker As Integer = InStr(datastring, "[tempstring]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/tempstring]")
                ' InStr returns 0 when the tag is absent. A replacement happens only when the
                ' first closing tag lies after the first opening tag; otherwise the tag text stays
                ' in place and the loop ends.
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[tempstring]"), endmarker - (startmarker + Len("[tempstring]")))
                    ' Val reads the leading number and yields 0 for text that does not start with
                    ' a number. So "[tempstring]4[/tempstring]" gives index 4, and an empty or
                    ' non-numeric body gives index 0.
                    Dim varnr As Integer = CInt(Val(tempstr2))
                    tempstr3 = game.Data.RealTempString(varnr)
                    ' Splices the value in place of the whole tag: Left keeps the text before the
                    ' opening tag, and Mid resumes just after the closing tag.
                    tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/tempstring]"))
                    datastring = tempstr1
                    donesomething = 1
                End If
            End If
        End While
        donesomething = 1
        ' Same pattern for [tempvar]n[/tempvar], which inserts game.Data.TempVar(n) as text.
        While donesomething = 1
            donesomething = 0
            Dim tempstr1 As String
            Dim tempstr2 As String
            Dim tempstr3 As String
            Dim startmarker As Integer = InStr(datastring, "[tempvar]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/tempvar]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[tempvar]"), endmarker - (startmarker + Len("[tempvar]")))
                    Dim varnr As Integer = CInt(Val(tempstr2))
                    ' Str puts a leading space before non-negative numbers, and Trim removes it,
                    ' so a value of 12 becomes "12" rather than " 12".
                    tempstr3 = Trim(Str(game.Data.TempVar(varnr)))
                    tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/tempvar]"))
                    datastring = tempstr1
                    donesomething = 1
                End If
            End If
        End While
        donesomething = 1
        ' This loop checks eight tag kinds in every pass, each replacing only its first
        ' occurrence. Any replacement sets donesomething, so passes repeat until no tag of any of
        ' these kinds was expanded.
        While donesomething = 1
            donesomething = 0
            Dim tempstr1 As String
            Dim tempstr2 As String
            Dim tempstr3 As String
            Dim startmarker As Integer = InStr(datastring, "[gamevar]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/gamevar]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[gamevar]"), endmarker - (startmarker + Len("[gamevar]")))
                    Dim varnr As Integer = CInt(Val(tempstr2))
                    ' Game slots are converted to text with Str and Trim, as temp variables are.
                    tempstr3 = Trim(Str(game.Data.GameSlot(varnr)))
                    tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/gamevar]"))
                    datastring = tempstr1
                    donesomething = 1
                End If
            End If

            ' [regimename]n[/regimename] inserts RegimeObj(n).Name, and the [unitname] block below
            ' does the same with UnitObj(n).Name.
            startmarker = InStr(datastring, "[regimename]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/regimename]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[regimename]"), endmarker - (startmarker + Len("[regimename]")))
                    Dim varnr As Integer = CInt(Val(tempstr2))
                    tempstr3 = game.Data.RegimeObj(varnr).Name
                    tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/regimename]"))
                    datastring = tempstr1
                    donesomething = 1
                End If
            End If

            startmarker = InStr(datastring, "[unitname]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/unitname]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[unitname]"), endmarker - (startmarker + Len("[unitname]")))
                    Dim varnr As Integer = CInt(Val(tempstr2))
                    tempstr3 = game.Data.UnitObj(varnr).Name
                    tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/unitname]"))
                    datastring = tempstr1
                    donesomething = 1
                End If
            End If
            startmarker = InStr(datastring, "[hisname]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/hisname]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[hisname]"), endmarker - (startmarker + Len("[hisname]")))
                    Dim varnr As Integer = CInt(Val(tempstr2))
                    ' A unit linked to a historical entry (Historical above -1) shows that entry's
                    ' name; any other unit falls back to its own name.
                    If game.Data.UnitObj(varnr).Historical > -1 Then
                        varnr = game.Data.UnitObj(varnr).Historical
                        tempstr3 = game.Data.HistoricalUnitObj(varnr).Name
                    Else
                        tempstr3 = game.Data.UnitObj(varnr).Name
                    End If
                    tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/hisname]"))
                    datastring = tempstr1
                    donesomething = 1
                End If
            End If
            startmarker = InStr(datastring, "[commander]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/commander]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[commander]"), endmarker - (startmarker + Len("[commander]")))
                    Dim varnr As Integer = CInt(Val(tempstr2))
                    ' Uses the historical entry's CommanderName. A unit without a historical entry
                    ' gets its own unit name instead.
                    If game.Data.UnitObj(varnr).Historical > -1 Then
                        varnr = game.Data.UnitObj(varnr).Historical
                        tempstr3 = game.Data.HistoricalUnitObj(varnr).CommanderName
                    Else
                        tempstr3 = game.Data.UnitObj(varnr).Name
                    End If
                    tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/commander]"))
                    datastring = tempstr1
                    donesomething = 1
                End If
            End If
            ' The portrait tag inserts no text and is simply removed. For a unit with a historical
            ' entry, it switches the front picture to 10000 plus that entry's index, so index 7
            ' gives 10007. With several portrait tags, the last qualifying one processed decides
            ' the picture.
            startmarker = InStr(datastring, "[portrait]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/portrait]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[portrait]"), endmarker - (startmarker + Len("[portrait]")))
                    Dim varnr As Integer = CInt(Val(tempstr2))
                    If game.Data.UnitObj(varnr).Historical > -1 Then
                        varnr = game.Data.UnitObj(varnr).Historical
                        eventpicnr = 10000 + varnr
                    End If
                    tempstr1 = Left(datastring, startmarker - 1) + Mid(datastring, endmarker + Len("[/portrait]"))
                    datastring = tempstr1
                    donesomething = 1
                End If
            End If
            startmarker = InStr(datastring, "[regimevar]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/regimevar]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[regimevar]"), endmarker - (startmarker + Len("[regimevar]")))
                    ' The body holds two numbers split at the first comma, so
                    ' "[regimevar]2,5[/regimevar]" becomes the text of RegimeObj(2).RegimeSlot(5).
                    ' A body without a comma is not replaced and stays in the text.
                    Dim varnr3 As Integer = InStr(tempstr2, ",")
                    If varnr3 > 0 Then
                        tempstr3 = Left(tempstr2, varnr3 - 1)
                        Dim varnr As Integer = CInt(Val(tempstr3))
                        tempstr3 = Mid(tempstr2, varnr3 + 1)
                        Dim varnr2 As Integer = CInt(Val(tempstr3))
                        tempstr3 = Trim(Str(game.Data.RegimeObj(varnr).RegimeSlot(varnr2)))
                        tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/regimevar]"))
                        datastring = tempstr1
                        donesomething = 1
                    End If
                End If
            End If
            startmarker = InStr(datastring, "[hexname]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/hexname]")
                If endmarker > startmarker And endmarker > 0 Then
                    tempstr2 = Mid(datastring, startmarker + Len("[hexname]"), endmarker - (startmarker + Len("[hexname]")))
                    ' Same comma split: "[hexname]10,4[/hexname]" passes 10 and 4 as the first two
                    ' arguments of GetHexName, together with game.EditObj.EventMap.
                    Dim varnr3 As Integer = InStr(tempstr2, ",")
                    If varnr3 > 0 Then
                        tempstr3 = Left(tempstr2, varnr3 - 1)
                        Dim varnr As Integer = CInt(Val(tempstr3))
                        tempstr3 = Mid(tempstr2, varnr3 + 1)
                        Dim varnr2 As Integer = CInt(Val(tempstr3))
                        tempstr3 = game.HandyFunctionsObj.GetHexName(varnr, varnr2, game.EditObj.EventMap)
                        tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/hexname]"))
                        datastring = tempstr1
                        donesomething = 1
                    End If
                End If
            End If

        End While
        donesomething = 1
        While donesomething = 1
            donesomething = 0
            Dim tempstr1 As String
            Dim tempstr2 As String
            Dim tempstr3 As String
            Dim startmarker As Integer = InStr(datastring, "[date]")
            If startmarker > 0 Then
                Dim endmarker As Integer = InStr(datastring, "[/date]")
                If endmarker > startmarker And endmarker > 0 Then
                    ' Date tags are expanded only when AlternateRound is above 0. Otherwise the
                    ' tag remains, and this loop ends after a single pass.
                    If game.Data.AlternateRound > 0 Then
                        tempstr2 = Mid(datastring, startmarker + Len("[date]"), endmarker - (startmarker + Len("[date]")))
                        Dim varnr As Integer = CInt(Val(tempstr2))
                        ' New Date is January 1 of year 1, so adding Year-1 years, Month-1 months
                        ' and Day-1 days rebuilds the start date from StartData.
                        Dim newdate As Date = New Date
                        newdate = newdate.AddYears(game.Data.StartData.Year - 1)
                        newdate = newdate.AddMonths(game.Data.StartData.Month - 1)
                        newdate = newdate.AddDays(game.Data.StartData.Day - 1)
                        ' An AlternateRound of 31 steps one calendar month per round; any other
                        ' value steps that many days. With AlternateRound 7 and round 3, the date
                        ' is (3-1)*7 = 14 days after the start.
                        If game.Data.AlternateRound = 31 Then
                            newdate = newdate.AddMonths((varnr - 1) * 1)
                        Else
                            Dim ts As TimeSpan = New TimeSpan((varnr - 1) * game.Data.AlternateRound, 0, 0, 0)
                            newdate = newdate.Add(ts)
                        End If
                        ' The text is the month text from GetMonth, a space and the day. The year
                        ' is appended after a comma only when AlternateRound is above 2.
                        tempstr3 = game.HandyFunctionsObj.GetMonth(newdate.Month) + " " + Trim(Str(newdate.Day))
                        If game.Data.AlternateRound > 2 Then
                            tempstr3 = tempstr3 + ", " + Trim(Str(newdate.Year))
                        End If
                        tempstr1 = Left(datastring, startmarker - 1) + tempstr3 + Mid(datastring, endmarker + Len("[/date]"))
                        datastring = tempstr1
                        donesomething = 1
                    End If
                End If
            End If
        End While

        ' A first regime of -1 sends the message to every regime from index 0 to RegimeCounter
        ' inclusive, and regnr2 is then not used.
        If regnr1 = -1 Then
            For i As Integer = 0 To game.Data.RegimeCounter
                ' MessCounter is raised first and serves as the new upper bound. With MessCounter
                ' 3, all seven parallel arrays are resized to hold index 4, and the entry is
                ' written there. ReDim Preserve keeps earlier entries, and keeping the arrays the
                ' same size lets one index describe one message.
                game.Data.RegimeObj(i).MessCounter += 1
                Dim counter As Integer = game.Data.RegimeObj(i).MessCounter
                ReDim Preserve game.Data.RegimeObj(i).MessString(counter)
                ReDim Preserve game.Data.RegimeObj(i).MessBackPic(counter)
                ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(counter)
                ReDim Preserve game.Data.RegimeObj(i).MessWav(counter)
                ReDim Preserve game.Data.RegimeObj(i).MesStyle(counter)
                ReDim Preserve game.Data.RegimeObj(i).MesNote(counter)
                ReDim Preserve game.Data.RegimeObj(i).MesNote2(counter)
                game.Data.RegimeObj(i).MessString(counter) = datastring
                ' The back picture is always set to -2 here. The front picture is eventpicnr,
                ' which a portrait tag may have changed.
                game.Data.RegimeObj(i).MessBackPic(counter) = -2
                game.Data.RegimeObj(i).MessFrontPic(counter) = eventpicnr
                game.Data.RegimeObj(i).MessWav(counter) = game.EditObj.TempEventWav
                game.Data.RegimeObj(i).MesStyle(counter) = game.EditObj.MessageStyle
                game.Data.RegimeObj(i).MesNote(counter) = game.EditObj.MessageNote
                game.Data.RegimeObj(i).MesNote2(counter) = game.EditObj.MessageNote2
            Next
        Else
            ' Same append as above, for the single regime regnr1.
            Dim regimecounter As Integer = regnr1
            game.Data.RegimeObj(regimecounter).MessCounter += 1
            Dim counter As Integer = game.Data.RegimeObj(regimecounter).MessCounter
            ReDim Preserve game.Data.RegimeObj(regimecounter).MessString(counter)
            ReDim Preserve game.Data.RegimeObj(regimecounter).MessBackPic(counter)
            ReDim Preserve game.Data.RegimeObj(regimecounter).MessFrontPic(counter)
            ReDim Preserve game.Data.RegimeObj(regimecounter).MessWav(counter)
            ReDim Preserve game.Data.RegimeObj(regimecounter).MesStyle(counter)
            ReDim Preserve game.Data.RegimeObj(regimecounter).MesNote(counter)
            ReDim Preserve game.Data.RegimeObj(regimecounter).MesNote2(counter)
            game.Data.RegimeObj(regimecounter).MessString(counter) = datastring
            game.Data.RegimeObj(regimecounter).MessBackPic(counter) = -2
            game.Data.RegimeObj(regimecounter).MessFrontPic(counter) = eventpicnr
            game.Data.RegimeObj(regimecounter).MessWav(counter) = game.EditObj.TempEventWav
            game.Data.RegimeObj(regimecounter).MesStyle(counter) = game.EditObj.MessageStyle
            game.Data.RegimeObj(regimecounter).MesNote(counter) = game.EditObj.MessageNote
            game.Data.RegimeObj(regimecounter).MesNote2(counter) = game.EditObj.MessageNote2

            ' When regnr2 is 0 or more, that regime gets its own copy of the same entry. If regnr2
            ' equals regnr1, that regime receives the message twice.
            If regnr2 > -1 Then
                regimecounter = regnr2
                game.Data.RegimeObj(regimecounter).MessCounter += 1
                counter = game.Data.RegimeObj(regimecounter).MessCounter
                ReDim Preserve game.Data.RegimeObj(regimecounter).MessString(counter)
                ReDim Preserve game.Data.RegimeObj(regimecounter).MessBackPic(counter)
                ReDim Preserve game.Data.RegimeObj(regimecounter).MessFrontPic(counter)
                ReDim Preserve game.Data.RegimeObj(regimecounter).MessWav(counter)
                ReDim Preserve game.Data.RegimeObj(regimecounter).MesStyle(counter)
                ReDim Preserve game.Data.RegimeObj(regimecounter).MesNote(counter)
                ReDim Preserve game.Data.RegimeObj(regimecounter).MesNote2(counter)
                game.Data.RegimeObj(regimecounter).MessString(counter) = datastring
                game.Data.RegimeObj(regimecounter).MessBackPic(counter) = -2
                game.Data.RegimeObj(regimecounter).MessFrontPic(counter) = eventpicnr
                game.Data.RegimeObj(regimecounter).MessWav(counter) = game.EditObj.TempEventWav
                game.Data.RegimeObj(regimecounter).MesStyle(counter) = game.EditObj.MessageStyle
                game.Data.RegimeObj(regimecounter).MesNote(counter) = game.EditObj.MessageNote
                game.Data.RegimeObj(regimecounter).MesNote2(counter) = game.EditObj.MessageNote2
            End If
        End If

        ' With overwritescndesc above 0, the expanded text also replaces game.Data.Description.
        If overwritescndesc > 0 Then game.Data.Description = datastring
        ' Clearing the sound after it was copied keeps it from being attached to later messages
        ' unless it is set again. MessageStyle and the two notes are not reset here.
        game.EditObj.TempEventWav = ""
    End Sub

    ''' <summary>
    ''' Only eventnr is used; the other arguments are ignored.
    ''' </summary>
    Public Sub ExecBlockEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.EventObj(eventnr).Blocked = True
    End Sub

    ''' <summary>
    ''' The new name is datastring exactly as given. Unlike in ExecMessage2, no tags are expanded.
    ''' </summary>
    Public Sub ExecChangeRegimeName(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).Name = datastring
    End Sub

End Class
