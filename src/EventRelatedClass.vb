' Runs scripted game events. DoCheckEvents picks each event whose check mode matches the caller's,
' that is not blocked and that passes the category filter, and hands it to DoCheckSpecificEvent.
' That method clears the shared temp variables and edit state, then seeds temp slots from its
' optional arguments, from the selected area and, when functioncall is set, from the two function
' arrays for slots 900 to 999. It then interprets the event's command list with a single index
' that checks and loopers move by counting nested block openers and closers. All state is read and
' written through the GameClass given to the constructor.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass
    Dim game As GameClass
    ''' <summary>
    ''' When True, DoCheckSpecificEvent copies functiontemp and functiontemps into slots 900 to 999
    ''' after clearing them, so those values carry into the event run.
    ''' </summary>
    Dim functioncall As Boolean
    ''' <summary>
    ''' Sized 0 to 999, but only indices 900 to 999 are ever copied into TempVar.
    ''' </summary>
    Dim functiontemp(999) As Integer
    Dim functiontemps(999) As String

    Public Sub New(ByVal tgame As GameClass)

        game = tgame

    End Sub

    ''' <summary>
    ''' Events are visited in index order, so an earlier event's changes to shared game data are
    ''' visible to later ones in the same pass.
    ''' </summary>
    Public Sub DoCheckEvents(ByVal checkMode As Integer)

        ' An EventCounter of -1 marks an empty event list.
        If game.Data.EventCounter = -1 Then Exit Sub

        For ti As Integer = 0 To game.Data.EventCounter

            If game.Data.EventObj(ti).CheckMode = checkMode Then
                If game.Data.EventObj(ti).Blocked = False Then
                    ' A zero in RuleVar(815) lets every category through; any other value runs
                    ' only matching events, e.g. RuleVar(815) = 3 runs only events with Category
                    ' 3.
                    If game.Data.RuleVar(815) = 0 Or game.Data.RuleVar(815) = game.Data.EventObj(ti).Category Then
                        DoCheckSpecificEvent(ti)
                    End If
                End If
            End If

        Next ti

    End Sub

    ''' <summary>
    ''' Interprets one event's commands: type 1 is a check, 2 ends a check, 3 is an exec, 4 is a
    ''' compute, 5 is a looper and 6 ends a loop. The optional arguments seed fixed TempVar slots
    ''' before the first command runs.
    ''' </summary>
    Public Sub DoCheckSpecificEvent(ByVal enr As Integer, Optional ByVal tv0 As Integer = -1, Optional ByVal tv1 As Integer = -1, Optional ByVal tv2 As Integer = -1, Optional ByVal tv3 As Integer = -1, Optional ByVal tv9 As Integer = -1, Optional ByVal tv7 As Integer = -1, Optional ByVal tv8 As Integer = -1, Optional ByVal tv10 As Integer = -1)

        If enr = -1 Then Exit Sub
        ' An event with no commands returns before any reset, so the temp variables keep their
        ' values from the previous run.
        If game.Data.EventObj(enr).CommandCounter = -1 Then Exit Sub

        ' Holds one visit count per command, all starting at zero; loopers use it to tell their
        ' first visit from a repeat.
        Dim testcounter(game.Data.EventObj(enr).CommandCounter) As Integer

        '//remove cityselection
        game.EditObj.TempHisUnit = -1

        '//reset event-maps and messagestyle
        game.EditObj.EventMap = 0
        game.EditObj.MessageStyle = 0
        game.EditObj.MessageNote = ""
        game.EditObj.MessageNote2 = ""

        '//reset all tempvars

        For k As Integer = 0 To 999
            game.Data.TempVar(k) = 0
            game.Data.RealTempString(k) = ""
        Next k

        '//reset all Removereinforce
        For k As Integer = 0 To 99
            game.EditObj.RemoveReinforce(k) = 0
        Next k


        ' Only values of zero or more are applied, since -1 means the argument was not passed. tv2
        ' and tv3 go to slots 4 and 5, leaving 2, 3 and 6 for the area below.
        If tv0 > -1 Then game.Data.TempVar(0) = tv0
        If tv1 > -1 Then game.Data.TempVar(1) = tv1
        If tv2 > -1 Then game.Data.TempVar(4) = tv2
        If tv3 > -1 Then game.Data.TempVar(5) = tv3
        If tv9 > -1 Then game.Data.TempVar(9) = tv9
        If tv7 > -1 Then game.Data.TempVar(7) = tv7
        If tv8 > -1 Then game.Data.TempVar(8) = tv8
        If tv10 > -1 Then game.Data.TempVar(10) = tv10

        ' Both coordinates must be set. When AreaMap is -1, slot 6 keeps the zero from the reset.
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then


            game.Data.TempVar(2) = game.EditObj.AreaX
            game.Data.TempVar(3) = game.EditObj.AreaY
            If game.EditObj.AreaMap > -1 Then game.Data.TempVar(6) = game.EditObj.AreaMap

        End If

        ' Runs after the reset loop so that slots 900 to 999 are restored and not cleared.
        If functioncall = True Then

            For k As Integer = 900 To 999
                game.Data.TempVar(k) = functiontemp(k)
                game.Data.RealTempString(k) = functiontemps(k)
            Next k

        End If

        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim realvalue1 As String
        Dim checkokay As Boolean
        Dim tempvalue As Integer
        Dim sourcetemp As Integer
        Dim targettemp As Integer
        Dim targettemp2 As Integer

        Dim tcom As CommandClass


        Dim i As Integer
        Dim i2 As Integer

        Do


            '//check

            If game.Data.EventObj(enr).CommandList(i).type = 1 Then

                ' An unknown operator in Data(1,1) leaves checkokay False, so the check fails.
                ' Both operands go through CInt directly, so they must be numeric text.
                checkokay = False

                '//compare values
                t1 = CInt(GetItemValue(enr, i, 0))
                '//operator
                t2 = CInt(game.Data.EventObj(enr).CommandList(i).Data(1, 1))
                '//value number 2
                t3 = CInt(GetItemValue(enr, i, 2))

                '//do check
                If t2 = 1 Then
                    '//greater than

                    If t1 > t3 Then
                        checkokay = True
                    End If

                ElseIf t2 = 2 Then
                    '//smaller than

                    If t1 < t3 Then
                        checkokay = True
                    End If

                ElseIf t2 = 3 Then
                    '//same

                    If t1 = t3 Then
                        checkokay = True
                    End If

                End If

                '//act
                If checkokay = False Then

                    ' A failed check skips to its matching EndCheck. The final increment then
                    ' moves past it, and nested checks are skipped whole.
                    If i < game.Data.EventObj(enr).CommandCounter Then

                        t1 = 0

                        For i2 = i + 1 To game.Data.EventObj(enr).CommandCounter

                            '//track
                            If game.Data.EventObj(enr).CommandList(i2).type = 1 Then
                                t1 = t1 + 1
                            End If
                            If game.Data.EventObj(enr).CommandList(i2).type = 2 Then
                                t1 = t1 - 1

                            End If

                            ' Example: a failing check at 0, then Check at 1, EndCheck at 2,
                            ' EndCheck at 3. The depth goes 1, 0, -1, so i becomes 3 and the run
                            ' goes on at 4.
                            If t1 = -1 Then
                                i = i2
                                Exit For
                            End If

                        Next i2

                        ' With no match found, i is unchanged and the run goes on with the command
                        ' right after the check.
                        If t1 <> -1 Then
                            MsgBox("Faulty Event. No EndCheck found. Event Number = " & Str(enr), , "Advanced Tactics : Gold Edition")
                        End If
                    Else
                        MsgBox("Wrong placed Check, no EndCheck. Event Number = " & Str(enr), , "Advanced Tactics : Gold Edition")
                    End If

                End If

            ElseIf game.Data.EventObj(enr).CommandList(i).type = 2 Then

            ElseIf game.Data.EventObj(enr).CommandList(i).type = 3 Then
                '//exec

                ExecuteExec(enr, i)

            ElseIf game.Data.EventObj(enr).CommandList(i).type = 4 Then
                '//compute

                tcom = game.Data.EventObj(enr).CommandList(i)

                ' Data(0,1) picks the target: 1 is TempVar(Data(0,2)), 2 is the regime slot
                ' Data(0,3) of regime Data(0,2), 3 is GameSlot(Data(0,2)) and 7 is
                ' RealTempString(Data(0,2)).
                If CInt(tcom.Data(0, 1)) = 1 Then

                    '//compare values
                    t2 = CInt(tcom.Data(1, 1))
                    '//value number 2
                    tempvalue = CInt(Val(GetItemValue(enr, i, 2)))


                    ' Data(1,1) picks the operator: 1 assigns, 2 adds, 3 subtracts, 4 divides and
                    ' 5 multiplies. Val turns non-numeric text into 0.
                    If t2 = 1 Then
                        '//=

                        game.Data.TempVar(CInt(tcom.Data(0, 2))) = tempvalue

                    ElseIf t2 = 2 Then
                        '// +

                        game.Data.TempVar(CInt(tcom.Data(0, 2))) = game.Data.TempVar(CInt(tcom.Data(0, 2))) + tempvalue

                    ElseIf t2 = 3 Then
                        '// -

                        game.Data.TempVar(CInt(tcom.Data(0, 2))) = game.Data.TempVar(CInt(tcom.Data(0, 2))) - tempvalue
                    ElseIf t2 = 4 Then
                        '// /

                        If tempvalue = 0 Then
                            ' Turning a zero divisor into 1 makes division by zero leave the
                            ' target unchanged.
                            tempvalue = 1
                        End If

                        ' Int rounds toward negative infinity: -7 divided by 2 gives -3.5, which
                        ' is stored as -4.
                        game.Data.TempVar(CInt(tcom.Data(0, 2))) = Int(game.Data.TempVar(CInt(tcom.Data(0, 2))) / tempvalue)
                    ElseIf t2 = 5 Then
                        '// *

                        game.Data.TempVar(CInt(tcom.Data(0, 2))) = Int(game.Data.TempVar(CInt(tcom.Data(0, 2))) * tempvalue)
                    End If

                ElseIf CInt(tcom.Data(0, 1)) = 2 Then

                    '//compare values
                    t2 = CInt(tcom.Data(1, 1))
                    '//value number 2
                    tempvalue = CInt(Val(GetItemValue(enr, i, 2)))

                    If t2 = 1 Then
                        '//=

                        game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) = tempvalue

                    ElseIf t2 = 2 Then
                        '// +

                        game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) = game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) + tempvalue

                    ElseIf t2 = 3 Then
                        '// -

                        game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) = game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) - tempvalue

                    ElseIf t2 = 4 Then
                        '// /

                        If tempvalue = 0 Then
                            tempvalue = 1
                        End If

                        game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) = Int(game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) / tempvalue)

                    ElseIf t2 = 5 Then
                        '// *

                        game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) = Int(game.Data.RegimeObj(CInt(tcom.Data(0, 2))).RegimeSlot(CInt(tcom.Data(0, 3))) * tempvalue)

                    End If

                ElseIf CInt(tcom.Data(0, 1)) = 3 Then

                    '//compare values
                    t2 = CInt(tcom.Data(1, 1))
                    '//value number 2
                    tempvalue = CInt(Val(GetItemValue(enr, i, 2)))


                    If t2 = 1 Then
                        '//=

                        game.Data.GameSlot(CInt(tcom.Data(0, 2))) = tempvalue

                    ElseIf t2 = 2 Then
                        '// +

                        game.Data.GameSlot(CInt(tcom.Data(0, 2))) = game.Data.GameSlot(CInt(tcom.Data(0, 2))) + tempvalue

                    ElseIf t2 = 3 Then
                        '// -

                        game.Data.GameSlot(CInt(tcom.Data(0, 2))) = game.Data.GameSlot(CInt(tcom.Data(0, 2))) - tempvalue
                    ElseIf t2 = 4 Then
                        '// /

                        If tempvalue = 0 Then
                            tempvalue = 1
                        End If

                        game.Data.GameSlot(CInt(tcom.Data(0, 2))) = Int(game.Data.GameSlot(CInt(tcom.Data(0, 2))) / tempvalue)
                    ElseIf t2 = 5 Then
                        '// *

                        game.Data.GameSlot(CInt(tcom.Data(0, 2))) = Int(game.Data.GameSlot(CInt(tcom.Data(0, 2))) * tempvalue)

                    End If

                ElseIf CInt(tcom.Data(0, 1)) = 7 Then

                    '//strings


                    '//compare values
                    t2 = CInt(tcom.Data(1, 1))
                    '//value number 2
                    realvalue1 = GetItemValue(enr, i, 2)


                    ' For strings, only assignment (1) and appending (2) are handled; other
                    ' operators change nothing.
                    If t2 = 1 Then
                        '//=

                        game.Data.RealTempString(CInt(tcom.Data(0, 2))) = realvalue1

                    ElseIf t2 = 2 Then
                        '// +

                        game.Data.RealTempString(CInt(tcom.Data(0, 2))) = game.Data.RealTempString(CInt(tcom.Data(0, 2))) + realvalue1

                    End If

                End If

                tcom = Nothing

                '//looping

            ElseIf game.Data.EventObj(enr).CommandList(i).type = 5 Then

                ' Data(0,0) names the TempVar slot used as the loop counter. Start and end are
                ' evaluated again on every visit.
                sourcetemp = CInt(game.Data.EventObj(enr).CommandList(i).Data(0, 0))   '//UNIT X
                targettemp = CInt(GetItemValue(enr, i, 1))  '//STARTING AT
                targettemp2 = CInt(GetItemValue(enr, i, 2))  '//LOOPING TO

                ' On the first visit, the counter is set to the start without comparing it to the
                ' end, so the body runs at least once even when the start is past the end.
                If testcounter(i) = 0 Then
                    game.Data.TempVar(sourcetemp) = targettemp

                Else
                    game.Data.TempVar(sourcetemp) = game.Data.TempVar(sourcetemp) + 1

                    ' Once the counter passes the end, i jumps to the matching EndLoop, counting
                    ' nested loopers. The bottom increment then leaves the loop.
                    If game.Data.TempVar(sourcetemp) > targettemp2 Then
                        If i < game.Data.EventObj(enr).CommandCounter Then

                            t1 = 0

                            For i2 = i + 1 To game.Data.EventObj(enr).CommandCounter

                                '//track
                                If game.Data.EventObj(enr).CommandList(i2).type = 5 Then
                                    t1 = t1 + 1
                                End If
                                If game.Data.EventObj(enr).CommandList(i2).type = 6 Then
                                    t1 = t1 - 1

                                End If

                                If t1 = -1 Then
                                    i = i2
                                    Exit For
                                End If

                            Next i2

                            If t1 <> -1 Then
                                MsgBox("Fawlty Event. No EndCheck found.", , "Advanced Tactics : Gold Edition")
                            End If
                        Else
                            MsgBox("Wrong placed LOOPER", , "Advanced Tactics : Gold Edition")
                        End If
                    End If


                End If


            ElseIf game.Data.EventObj(enr).CommandList(i).type = 6 Then

                ' Walks backward to the matching looper. Nested EndLoops raise the depth and
                ' loopers lower it.
                If i > 0 Then
                    t1 = 0

                    For i2 = i - 1 To 0 Step -1

                        '//track
                        If game.Data.EventObj(enr).CommandList(i2).type = 6 Then
                            t1 = t1 + 1
                        End If
                        If game.Data.EventObj(enr).CommandList(i2).type = 5 Then
                            t1 = t1 - 1

                        End If

                        If t1 = -1 Then
                            ' Set one before the looper, so that the increment at the bottom lands
                            ' on the looper and its counter steps forward.
                            i = i2 - 1
                            Exit For
                        Else
                            ' Commands inside the loop get zero visits again, so inner loopers
                            ' start fresh on each outer pass.
                            testcounter(i2) = 0
                        End If

                    Next i2

                    If t1 <> -1 Then
                        MsgBox("Fawlty Event. No EndCheck found.", , "Advanced Tactics : Gold Edition")
                    End If
                Else
                    MsgBox("END LOOP at wrong place", , "Advanced Tactics : Gold Edition")
                End If

            End If


            ' The guard covers a jump back to a looper at index 0, where i is -1.
            If i > -1 Then testcounter(i) = testcounter(i) + 1

            i = i + 1

            ' Stops if the event list has been emptied while commands ran, before the loop
            ' condition reads EventObj(enr) again.
            If game.Data.EventCounter = -1 Then Exit Do


        Loop While i <= game.Data.EventObj(enr).CommandCounter

        ' Cleared again so that no RemoveReinforce values set during the run remain afterward.
        For k As Integer = 0 To 99
            game.EditObj.RemoveReinforce(k) = 0
        Next k

        game.ProcessingObj.LocationProductionPrognosis()

    End Sub

End Class
