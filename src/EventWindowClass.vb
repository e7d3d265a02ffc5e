''' <summary>
''' The window of the event screen (code 7): the scenario's events (EventObj) with their trigger
''' (CheckMode) and number of command lines, and the command lines of the event chosen in the list,
''' written with the check and execute names that DataClass.SetEventNames gives.
''' </summary>
Public Class EventWindowClass
    Inherits WindowClass
    Dim EventListId As Integer
    Dim LineListId As Integer
    Dim EventListObj As ATListClass
    Dim LineListObj As ATListClass
    Dim DetailNr As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 768, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        DetailNr = -1
        If game.Data.EventCounter > -1 Then DetailNr = 0
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, depth As Integer
        If EventListId > 0 Then RemoveSubPart(EventListId) : EventListId = 0
        If LineListId > 0 Then RemoveSubPart(LineListId) : LineListId = 0
        ClearMouse()
        NewBackGroundAndClearAll(1024, 768, -1)
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        DrawMod.DrawBlock(g, 0, 0, 1024, 768, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "EVENTS OF " & UCase(game.Data.Name & ""), game.VicFont2, 10, 8, Color.White)
        DrawMod.DrawTextColoured(g, "Esc: back to the first screen", game.VicFont3, 10, 742, Color.LightGray)

        EventListObj = New ATListClass
        For i = 0 To game.Data.EventCounter
            EventListObj.add(Trim(Str(i)) & ". " & game.Data.EventObj(i).Name, i, TriggerText(game.Data.EventObj(i).CheckMode), Trim(Str(game.Data.EventObj(i).CommandCounter + 1)), "", "", -1, Nothing, -1, -1, -1)
        Next
        DrawColumnNames(g, 10, 40, 400, 40, EventListObj.ListCount, 160, {1, 0.5}, {"Trigger", "Lines"})
        EventListId = AddSubPart(New ATListSubPartClass(EventListObj, 40, 400, DetailNr, game, True, "Event", False, True, 0, True, 160, True, OwnBitmap, 10, 40), 10, 40, 400, 688, 0)
        If game.Data.EventCounter = -1 Then DrawMod.DrawTextColoured(g, "The scenario has no events.", game.VicFont3, 430, 44, Color.White)

        If DetailNr > -1 And DetailNr <= game.Data.EventCounter Then
            With game.Data.EventObj(DetailNr)
                DrawMod.DrawTextColoured(g, .Name & "", game.VicFont2, 430, 40, Color.White)
                Dim s As String = "Trigger: " & TriggerText(.CheckMode) & "   Category: " & Trim(Str(.Category))
                If .Blocked Then s = s & "   Blocked"
                DrawMod.DrawTextColoured(g, s, game.VicFont3, 430, 62, Color.White)
                LineListObj = New ATListClass
                depth = 0
                For i = 0 To .CommandCounter
                    ' The lines between a check or loop and its end are indented.
                    If .CommandList(i).type = 2 Or .CommandList(i).type = 6 Then depth -= 1
                    If depth < 0 Then depth = 0
                    LineListObj.add(Space(depth * 3) & CommandText(.CommandList(i)), i, "", "", "", "", -1, Nothing, -1, -1, -1)
                    If .CommandList(i).type = 1 Or .CommandList(i).type = 5 Then depth += 1
                Next
                LineListId = AddSubPart(New ATListSubPartClass(LineListObj, 36, 584, -1, game, True, "Command lines", False, False, 0, False, 50, True, OwnBitmap, 430, 88), 430, 88, 584, 624, 0)
            End With
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the names of a list's value columns in its header row, where ATListSubPartClass puts
    ''' the values (tfractions of tvaluewidth back from the right edge, less the scroll bar when
    ''' trows do not fit in tlistsize). Drawn before the list is made, so it keeps them.
    ''' </summary>
    Private Sub DrawColumnNames(ByVal g As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByVal twidth As Integer, ByVal tlistsize As Integer, ByVal trows As Integer, ByVal tvaluewidth As Integer, ByVal tfractions() As Double, ByVal tnames() As String)
        Dim sb As Integer = 20
        If tlistsize >= trows Then sb = 0
        For i As Integer = 0 To tnames.Length - 1
            DrawMod.DrawTextVic(g, UCase(tnames(i)), game.VicFont3, CInt(tx + twidth - sb - (tvaluewidth * tfractions(i) - 3)), ty, game.VicColor1, game.VicColor1Shade)
        Next
    End Sub

    ''' <summary>
    ''' The trigger's name where TriggerType has one, else its number.
    ''' </summary>
    Private Function TriggerText(ByVal tmode As Integer) As String
        If [Enum].IsDefined(GetType(TriggerType), tmode) Then Return CType(tmode, TriggerType).ToString()
        Return "Mode " & Trim(Str(tmode))
    End Function

    Private Function Num(ByVal tdata As String) As Integer
        Return CInt(Val(tdata & ""))
    End Function

    ''' <summary>
    ''' A command line as text: 1 check, 2 end of check, 3 execute, 4 compute, 5 loop, 6 end of
    ''' loop (as EventRelatedClass.DoCheckSpecificEvent runs them).
    ''' </summary>
    Public Function CommandText(ByVal tcom As CommandClass) As String
        Dim s As String
        Dim n, k As Integer
        Select Case tcom.type
            Case 1
                Return "CHECK " & ItemText(tcom, 0) & " " & OperatorText(Num(tcom.Data(1, 1)), False) & " " & ItemText(tcom, 2)
            Case 2
                Return "END CHECK"
            Case 3
                n = Num(tcom.Data(0, 1))
                If n = 0 Then Return "EXECUTE (nothing)"
                s = "EXECUTE " & game.Data.ExecTypeNames(n) & "("
                For k = 1 To game.Data.ExecTypeVarCount(n)
                    If k > 1 Then s = s & ", "
                    s = s & game.Data.ExecTypeVarName(n, k) & " = " & VarText(tcom, 0, k * 3)
                Next
                s = s & ")"
                If Len(tcom.DataString & "") > 0 Then s = s & " """ & tcom.DataString & """"
                Return s
            Case 4
                Return "SET " & TargetText(tcom) & " " & OperatorText(Num(tcom.Data(1, 1)), True) & " " & ItemText(tcom, 2)
            Case 5
                Return "LOOP TempVar(" & Trim(Str(Num(tcom.Data(0, 0)))) & ") FROM " & ItemText(tcom, 1) & " TO " & ItemText(tcom, 2)
            Case 6
                Return "END LOOP"
        End Select
        Return "(empty line)"
    End Function

    Private Function OperatorText(ByVal top As Integer, ByVal tcompute As Boolean) As String
        If tcompute Then
            Select Case top
                Case 1 : Return "="
                Case 2 : Return "+"
                Case 3 : Return "-"
                Case 4 : Return "/"
                Case 5 : Return "*"
            End Select
        Else
            Select Case top
                Case 1 : Return ">"
                Case 2 : Return "<"
                Case 3 : Return "="
            End Select
        End If
        Return "?"
    End Function

    ''' <summary>
    ''' Item titem of a line: 1 a value (VarText), 2 a check with its arguments.
    ''' </summary>
    Private Function ItemText(ByVal tcom As CommandClass, ByVal titem As Integer) As String
        Dim s As String
        Dim n As Integer
        If Num(tcom.Data(titem, 0)) = 2 Then
            n = Num(tcom.Data(titem, 1))
            If n = 0 Then Return "(no check)"
            s = game.Data.CheckTypeNames(n) & "("
            For k As Integer = 1 To game.Data.CheckTypeVarCount(n)
                If k > 1 Then s = s & ", "
                s = s & game.Data.CheckTypeVarName(n, k) & " = " & VarText(tcom, titem, k * 3)
            Next
            Return s & ")"
        End If
        Return VarText(tcom, titem, 0)
    End Function

    ''' <summary>
    ''' A value as EventRelatedClass.GetVarValue reads it: the source in column 1 + tplus, its
    ''' indexes after it.
    ''' </summary>
    Private Function VarText(ByVal tcom As CommandClass, ByVal titem As Integer, ByVal tplus As Integer) As String
        Dim a As String = Trim(Str(Num(tcom.Data(titem, 2 + tplus))))
        Select Case Num(tcom.Data(titem, 1 + tplus))
            Case 1 : Return "TempVar(" & a & ")"
            Case 2 : Return "RegimeSlot(" & a & ", " & Trim(Str(Num(tcom.Data(titem, 3 + tplus)))) & ")"
            Case 3 : Return "GameSlot(" & a & ")"
            Case 4, 5, 6 : Return a
            Case 7 : Return "TempString(" & a & ")"
            Case 8 : Return """" & tcom.Data(titem, 2 + tplus) & """"
        End Select
        Return "?"
    End Function

    ''' <summary>
    ''' What a compute line sets: 1 a temporary value, 2 a regime slot, 3 a game slot, 7 a
    ''' temporary string.
    ''' </summary>
    Private Function TargetText(ByVal tcom As CommandClass) As String
        Dim a As String = Trim(Str(Num(tcom.Data(0, 2))))
        Select Case Num(tcom.Data(0, 1))
            Case 1 : Return "TempVar(" & a & ")"
            Case 2 : Return "RegimeSlot(" & a & ", " & Trim(Str(Num(tcom.Data(0, 3)))) & ")"
            Case 3 : Return "GameSlot(" & a & ")"
            Case 7 : Return "TempString(" & a & ")"
        End Select
        Return "?"
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim nr As Integer
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                SubPartFlag(i) = True
                If SubPartID(i) = EventListId And nr > -1 Then
                    DetailNr = nr
                    dostuff()
                End If
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function

    ''' <summary>
    ''' Esc returns to the first screen.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If nr = Keys.Escape Then
            tempreturn.AddCommand(3, 1)
            tempreturn.SetFlag(True)
        End If
        Return tempreturn
    End Function
End Class
