''' <summary>
''' The bar of the editor screen (code 2, refresh code 20): it chooses the pencil that
''' MapWindowClass carries out on a left click in Round 0 (EditObj.PencilType, PencilMode,
''' PencilData1 and PencilData2) and starts the move of the selected unit (OrderType 1, which
''' MapWindowClass ends through EditorMovement). The first list picks PencilData1, the second
''' PencilData2 where the pencil has one.
''' </summary>
Public Class EditorBarWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' The window's size, kept so that each redraw in dostuff rebuilds the background at the same
    ''' size.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer
    ''' <summary>
    ''' The pencil buttons' ids, in the order of PencilOfButton.
    ''' </summary>
    Dim ButtonId(9) As Integer
    ''' <summary>
    ''' Sub-part ids for DRAW, FILL and the two lists; 0 means the part is not on screen, which is
    ''' how dostuff knows what to remove.
    ''' </summary>
    Dim DrawId As Integer
    Dim FillId As Integer
    Dim List1Id As Integer
    Dim List2Id As Integer
    ''' <summary>
    ''' Rebuilt on every dostuff, so rows always match the current pencil and its values.
    ''' </summary>
    Dim ListObj1 As ATListClass
    Dim ListObj2 As ATListClass
    ''' <summary>
    ''' The pencil value of each row of the two lists (the rows' ListData is the row number, since a
    ''' value can be -1, which a list click returns for no row).
    ''' </summary>
    Dim Values1() As Integer
    Dim Values2() As Integer

    ''' <summary>
    ''' The PencilType each button chooses: 0 is no pencil (a click selects), -1 the unit move.
    ''' </summary>
    Shared PencilOfButton() As Integer = {0, 1, 10, 9, 2, 3, 4, 5, 6, -1}
    ''' <summary>
    ''' Indexed like PencilOfButton; button i is drawn at x = 6 + i * 101, so the tenth (MOVE UNIT)
    ''' sits at 915 with width 96.
    ''' </summary>
    Shared ButtonText() As String = {"SELECT", "LANDSCAPE", "SPECIAL", "AREA CODE", "ROAD", "OWNER", "LOCATION", "RIVER", "BRIDGE", "MOVE UNIT"}

    ''' <summary>
    ''' The bar is built at once, so it shows the current EditObj state from its first paint.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal twidth As Integer, ByVal theight As Integer)
        MyBase.New(tGame, twidth, theight, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        w = twidth
        h = theight
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' Tears down all sub-parts and redraws everything from game.EditObj; every click handler
    ''' changes EditObj first and then calls this, so the bar always mirrors the editor's state.
    ''' </summary>
    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel As Integer
        Dim active, marked As Boolean
        Dim ptype As Integer = game.EditObj.PencilType
        For i = 0 To 9
            ' Removing before adding keeps sub-parts from piling up across refreshes.
            If ButtonId(i) > 0 Then RemoveSubPart(ButtonId(i)) : ButtonId(i) = 0
        Next
        If DrawId > 0 Then RemoveSubPart(DrawId) : DrawId = 0
        If FillId > 0 Then RemoveSubPart(FillId) : FillId = 0
        If List1Id > 0 Then RemoveSubPart(List1Id) : List1Id = 0
        If List2Id > 0 Then RemoveSubPart(List2Id) : List2Id = 0
        ClearMouse()
        NewBackGroundAndClearAll(w, h, -1)
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        DrawMod.DrawBlock(g, 0, 0, w, h, 0, 0, 0, 170)

        For i = 0 To 9
            active = True
            ' A location needs a location type, and a move needs a selected unit.
            If PencilOfButton(i) = 4 And game.Data.LocTypeCounter = -1 Then active = False
            If PencilOfButton(i) = -1 And game.EditObj.UnitSelected = -1 Then active = False
            If PencilOfButton(i) = -1 Then
                ' During a pending move only MOVE UNIT is marked; the pencil buttons check
                ' OrderType so none of them shows as marked at the same time.
                marked = (game.EditObj.OrderType = 1)
            Else
                marked = (game.EditObj.OrderType <> 1 And ptype = PencilOfButton(i))
            End If
            ' Not active is passed as the disabled flag, so LOCATION and MOVE UNIT look greyed out
            ' when unusable.
            ButtonId(i) = AddSubPart(New TextButtonPartClass(ButtonText(i), 96, "", OwnBitmap, 6 + i * 101, 5, Not active, marked, 30, 12), 6 + i * 101, 5, 96, 30, 1)
        Next

        ListObj1 = New ATListClass
        ListObj2 = New ATListClass
        ' Each array starts with one unused slot; a list that gets no rows keeps ListCount -1 and
        ' is not added below.
        ReDim Values1(0)
        ReDim Values2(0)
        ' While a unit move is pending, no rows are added, so neither list nor DRAW/FILL appears.
        If game.EditObj.OrderType <> 1 Then
            If ptype = 1 Or ptype = 10 Then
                ' SPECIAL's first row "None" carries -1, matching the PencilData1 of -1 set when
                ' that pencil is chosen; with LandscapeTypeCounter 2, rows 0 to 3 carry -1, 0, 1,
                ' 2.
                If ptype = 10 Then AddRow(1, "None", -1)
                For i = 0 To game.Data.LandscapeTypeCounter
                    AddRow(1, game.Data.LandscapeTypeObj(i).Name, i)
                Next
                ' Sprites exist only for a real landscape type; with -1 ("None") the second list
                ' stays empty and is not shown.
                If game.EditObj.PencilData1 > -1 And game.EditObj.PencilData1 <= game.Data.LandscapeTypeCounter Then
                    For i = 0 To game.Data.LandscapeTypeObj(game.EditObj.PencilData1).BasicSpriteCounter
                        AddRow(2, "Sprite " & Trim(Str(i)), i)
                    Next
                End If
            ElseIf ptype = 9 Then
                For i = 0 To 9
                    AddRow(1, "Area slot " & Trim(Str(i)), i)
                Next
                ' Code 0 is a hex without an area in the slot; a named area shows its name.
                For i = 0 To 99
                    ' The codes' names depend on the slot in PencilData1, so picking another slot
                    ' (which calls dostuff) renames these rows.
                    AddRow(2, AreaText(game.EditObj.PencilData1, i), i)
                Next
            ElseIf ptype = 2 Then
                For i = 0 To game.Data.RoadTypeCounter
                    AddRow(1, game.Data.RoadTypeObj(i).Name, i)
                Next
            ElseIf ptype = 3 Then
                For i = 0 To game.Data.RegimeCounter
                    AddRow(1, game.Data.RegimeObj(i).Name, i)
                Next
                ' A value above RegimeCounter is the eraser of MapWindowClass's owner pencil.
                AddRow(1, "No owner", game.Data.RegimeCounter + 1)
            ElseIf ptype = 4 Then
                For i = 0 To game.Data.LocTypeCounter
                    AddRow(1, game.Data.LocTypeObj(i).Name, i)
                Next
            ElseIf ptype = 5 Then
                For i = 0 To game.Data.RiverTypeCounter
                    AddRow(1, game.Data.RiverTypeObj(i).Name, i)
                Next
            End If
        End If
        If ListObj1.ListCount > -1 Then
            ' The row whose value equals the current pencil value is preselected; -1 when no row
            ' carries it.
            sel = RowOf(Values1, ListObj1.ListCount, game.EditObj.PencilData1)
            List1Id = AddSubPart(New ATListSubPartClass(ListObj1, 4, 300, sel, game, True, "Pencil value", False, True, 0, False, 50, True, OwnBitmap, 6, 40), 6, 40, 300, 112, 0)
        End If
        If ListObj2.ListCount > -1 Then
            sel = RowOf(Values2, ListObj2.ListCount, game.EditObj.PencilData2)
            List2Id = AddSubPart(New ATListSubPartClass(ListObj2, 4, 300, sel, game, True, "Second value", False, True, 0, False, 50, True, OwnBitmap, 316, 40), 316, 40, 300, 112, 0)
        End If

        ' Draw paints the clicked hex; fill paints the connected hexes like it (PencilMode 1).
        If game.EditObj.OrderType <> 1 And (ptype = 1 Or ptype = 10 Or ptype = 9 Or ptype = 3) Then
            DrawId = AddSubPart(New TextButtonPartClass("DRAW", 96, "Paint the clicked hex.", OwnBitmap, 630, 56, False, game.EditObj.PencilMode = 0, 30, 12), 630, 56, 96, 30, 1)
            FillId = AddSubPart(New TextButtonPartClass("FILL", 96, "Paint the clicked hex and the connected hexes like it.", OwnBitmap, 731, 56, False, game.EditObj.PencilMode <> 0, 30, 12), 731, 56, 96, 30, 1)
        End If
        ' Drawn after the sub-parts are added, on the window's own bitmap, beside the DRAW and
        ' FILL buttons.
        DrawMod.DrawTextColoured(g, HintText(), game.VicFont3, 630, 100, Color.White)
        DrawMod.DrawTextColoured(g, "Esc: back to the first screen", game.VicFont3, 630, 128, Color.LightGray)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The row's ListData is its own row number (ListCount + 1 before add), and the value array
    ''' grows to that same index, so Values(row) gives the row's pencil value; this assumes add
    ''' raises ListCount by one.
    ''' </summary>
    Private Sub AddRow(ByVal listnr As Integer, ByVal tname As String, ByVal tvalue As Integer)
        If listnr = 1 Then
            ListObj1.add(tname, ListObj1.ListCount + 1, "", "", "", "", -1, Nothing, -1, -1, -1)
            ReDim Preserve Values1(ListObj1.ListCount)
            Values1(ListObj1.ListCount) = tvalue
        Else
            ListObj2.add(tname, ListObj2.ListCount + 1, "", "", "", "", -1, Nothing, -1, -1, -1)
            ReDim Preserve Values2(ListObj2.ListCount)
            Values2(ListObj2.ListCount) = tvalue
        End If
    End Sub

    ''' <summary>
    ''' Linear search over rows 0 to tcount; returns the first matching row, or -1 when no row has
    ''' the value.
    ''' </summary>
    Private Function RowOf(ByVal tvalues() As Integer, ByVal tcount As Integer, ByVal tvalue As Integer) As Integer
        For i As Integer = 0 To tcount
            If tvalues(i) = tvalue Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Code 0 always reads as no area; otherwise the name of the first area with both this slot and
    ''' this code, else just the number (slot 2, code 5 with no such area gives "Code 5").
    ''' </summary>
    Private Function AreaText(ByVal tslot As Integer, ByVal tcode As Integer) As String
        If tcode = 0 Then Return "Code 0 (no area)"
        For i As Integer = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).Slot = tslot And game.Data.AreaObj(i).Code = tcode Then Return "Code " & Trim(Str(tcode)) & " " & game.Data.AreaObj(i).Name
        Next
        Return "Code " & Trim(Str(tcode))
    End Function

    Private Function HintText() As String
        ' Checked before PencilType, because a pending move overrides whatever pencil is set.
        If game.EditObj.OrderType = 1 Then Return "Left click the hex to put the selected unit on."
        Select Case game.EditObj.PencilType
            Case 2, 5, 6
                Return "Right click a hex, then left click its neighbours: each side toggles."
            Case 4
                Return "Left click a hex to place a location there."
            Case 1, 10, 9, 3
                Return "Left click a hex to paint it."
        End Select
        Return "Left click a hex to select it and its units."
    End Function

    ''' <summary>
    ''' Handles only the first sub-part whose rectangle strictly contains the point; borders are
    ''' outside.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, k, id, nr As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                If id = List1Id Or id = List2Id Then
                    ' The list gets coordinates relative to its own corner.
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    ' Flagged even when no row was hit, so the list can redraw its own state.
                    SubPartFlag(i) = True
                    If nr > -1 Then
                        If id = List1Id Then
                            ' The sprites belong to the landscape type, so a new type starts at its first.
                            If game.EditObj.PencilData1 <> Values1(nr) And (game.EditObj.PencilType = 1 Or game.EditObj.PencilType = 10) Then game.EditObj.PencilData2 = 0
                            game.EditObj.PencilData1 = Values1(nr)
                        Else
                            game.EditObj.PencilData2 = Values2(nr)
                        End If
                        dostuff()
                    End If
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
                If id = DrawId Or id = FillId Then
                    ' DRAW sets mode 0 and FILL mode 1; either way the bar is rebuilt to move the
                    ' mark.
                    If id = DrawId Then game.EditObj.PencilMode = 0 Else game.EditObj.PencilMode = 1
                    dostuff()
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
                For k = 0 To 9
                    If id = ButtonId(k) Then
                        If PencilOfButton(k) = -1 Then
                            ' A disabled button returns without the flag set, leaving the state as
                            ' it was.
                            If game.EditObj.UnitSelected = -1 Then Return tempreturn
                            ' PencilType 0 means no pencil is active while the move waits for its
                            ' target hex; OrderUnit holds the unit to move.
                            game.EditObj.PencilType = 0
                            game.EditObj.OrderUnit = game.EditObj.UnitSelected
                            game.EditObj.OrderType = 1
                        Else
                            If PencilOfButton(k) = 4 And game.Data.LocTypeCounter = -1 Then Return tempreturn
                            game.EditObj.OrderType = 0
                            ' Clicking the pencil already chosen keeps its mode and values; only a
                            ' switch resets them to 0, and SPECIAL's first value to -1 so it
                            ' matches its "None" row.
                            If game.EditObj.PencilType <> PencilOfButton(k) Then
                                game.EditObj.PencilType = PencilOfButton(k)
                                game.EditObj.PencilMode = 0
                                game.EditObj.PencilData1 = 0
                                game.EditObj.PencilData2 = 0
                                If PencilOfButton(k) = 10 Then game.EditObj.PencilData1 = -1
                            End If
                        End If
                        dostuff()
                        tempreturn.SetFlag(True)
                        Return tempreturn
                    End If
                Next
            End If
        Next
        ' A click outside every sub-part returns the flag unset.
        Return tempreturn
    End Function
End Class
