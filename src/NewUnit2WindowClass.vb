''' <summary>
''' Bottom panel of the play screen (code 59): raising a new unit from a historical unit. The list
''' holds the historical units that are no copy of another (ModelMaster -1), the templates; RAISE
''' calls AddNewUnitBasedOnHistorical with the chosen one at the selected hex for the regime on
''' turn, and the line under it shows the result.
''' </summary>
Public Class NewUnit2WindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Subpart id of the historical-unit list, 0 while none is added; dostuff removes the old list
    ''' before drawing a new one, so each redraw holds exactly one list.
    ''' </summary>
    Dim ListId As Integer
    Dim ListObj As ATListClass
    ''' <summary>
    ''' Subpart id of the RAISE button, 0 when no button is shown because no unit is chosen or no
    ''' hex is selected.
    ''' </summary>
    Dim RaiseId As Integer
    ''' <summary>
    ''' Index into HistoricalUnitObj of the chosen template, -1 until a list click; it outlives
    ''' redraws so the choice and its button stay after a refresh.
    ''' </summary>
    Dim DetailNr As Integer
    ''' <summary>
    ''' Result of the last RAISE click; it is cleared when another template is chosen.
    ''' </summary>
    Dim ResultText As String

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        DetailNr = -1
        ResultText = ""
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel As Integer
        Dim reg As Integer = game.Data.Turn
        ' Old subparts are removed and their ids set to 0 before the background is cleared, so
        ' HandleMouseClick never matches an id left from an earlier draw.
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If RaiseId > 0 Then RemoveSubPart(RaiseId) : RaiseId = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "NEW UNIT FROM A HISTORICAL UNIT", game.VicFont2, 10, 5, Color.White)
        ' With the turn outside the regime range only the heading is drawn, and no list or button
        ' is added.
        If reg < 0 Or reg > game.Data.RegimeCounter Then
            g.Dispose()
            Exit Sub
        End If
        ListObj = New ATListClass
        sel = -1
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).ModelMaster = -1 Then
                ' Each entry carries i, the HistoricalUnitObj index, and HandleMouseClick uses the
                ' list's click result directly as that index.
                ListObj.add(game.Data.HistoricalUnitObj(i).Name, i, Str(game.Data.HistoricalUnitObj(i).PP), "", "", "", 0, Nothing, -1, -1, -1)
                ' sel records the list position reached when the chosen template is added; it is
                ' passed to the list so a redraw keeps it marked.
                If i = DetailNr Then sel = ListObj.ListCount
            End If
        Next
        ListId = AddSubPart(New ATListSubPartClass(ListObj, 8, 400, sel, game, True, "Historical unit                          PP", False, True, 0, True, 80, True, OwnBitmap, 10, 24), 10, 24, 400, 176, 0)
        ' The button needs both a chosen template and a selected hex; for example DetailNr 4 with
        ' SelectX -1 shows the hint line instead.
        If DetailNr > -1 And game.SelectX > -1 And game.SelectY > -1 Then
            DrawMod.DrawTextColoured(g, game.Data.HistoricalUnitObj(DetailNr).Name & " at hex " & game.SelectX & "," & game.SelectY, game.VicFont3, 430, 30, Color.White)
            RaiseId = AddSubPart(New TextButtonPartClass("RAISE", 160, "Raise " & game.Data.HistoricalUnitObj(DetailNr).Name & " at the selected hex", OwnBitmap, 430, 60), 430, 60, 160, 35, 1)
        Else
            DrawMod.DrawTextColoured(g, "Choose a historical unit in the list and a hex on the map.", game.VicFont3, 430, 30, Color.White)
        End If
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 430, 110, Color.White)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr, before As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                If id = ListId Then
                    ' Click coordinates are made relative to the list's own origin.
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    SubPartFlag(i) = True
                    ' A click that returns -1 keeps the earlier choice and result text.
                    If nr > -1 Then
                        DetailNr = nr
                        ResultText = ""
                        dostuff()
                    End If
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf id = RaiseId Then
                    ' AddNewUnitBasedOnHistorical gives no result here, so success is read from
                    ' UnitCounter growing; for example, before 120 and after 121 selects unit 121
                    ' as the new unit.
                    before = game.Data.UnitCounter
                    game.ProcessingObj.AddNewUnitBasedOnHistorical(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.Data.Turn, DetailNr)
                    If game.Data.UnitCounter > before Then
                        game.EditObj.UnitSelected = game.Data.UnitCounter
                        ResultText = game.Data.UnitObj(game.Data.UnitCounter).Name & " raised."
                    Else
                        ResultText = "No unit raised."
                    End If
                    dostuff()
                    ' The same three commands go back with the flag after every RAISE click,
                    ' whether or not a unit was raised.
                    tempreturn.AddCommand(4, 12)
                    tempreturn.AddCommand(4, 18)
                    tempreturn.AddCommand(4, 66)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If
        Next
        ' A click outside every subpart returns the result with no flag set.
        Return tempreturn
    End Function
End Class
