''' <summary>
''' Bottom panel of the play screen (code 39): diplomacy between the regime on turn and the others.
''' The list shows every other regime with its relation to the regime on turn; the buttons declare
''' war, make peace or make an alliance with the regime chosen in it, and the line under them shows
''' the result.
''' </summary>
Public Class DipWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Ids of the list and the three buttons from the latest build; 0 means the part is not there,
    ''' which dostuff relies on before removing a part.
    ''' </summary>
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim WarId As Integer
    Dim PeaceId As Integer
    Dim AllyId As Integer
    ''' <summary>
    ''' Regime number chosen in the list, or -1 before any choice; it is kept across rebuilds.
    ''' </summary>
    Dim DetailNr As Integer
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

    ''' <summary>
    ''' Rebuilds the whole panel each time, so the part ids change on every call and
    ''' HandleMouseClick must compare against the current ones.
    ''' </summary>
    Public Sub dostuff()
        Dim g As Graphics
        Dim i, sel As Integer
        Dim reg As Integer = game.Data.Turn
        ' Old parts are removed and their ids zeroed first, so a click can no longer match a part
        ' from the previous build.
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If WarId > 0 Then RemoveSubPart(WarId) : WarId = 0
        If PeaceId > 0 Then RemoveSubPart(PeaceId) : PeaceId = 0
        If AllyId > 0 Then RemoveSubPart(AllyId) : AllyId = 0
        ClearMouse()
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        ' With the turn outside the regime range the panel stays a plain dark block, with no list
        ' or buttons and every id left at 0.
        If reg < 0 Or reg > game.Data.RegimeCounter Then
            g.Dispose()
            Exit Sub
        End If
        DrawMod.DrawTextColoured(g, "DIPLOMACY OF " & UCase(game.Data.RegimeObj(reg).Name), game.VicFont2, 10, 5, Color.White)

        ' Relation 0 is war, 1 peace and 2 alliance (as DeclareWar, MakePeace and MakeAlliance set it).
        ListObj = New ATListClass
        sel = -1
        For i = 0 To game.Data.RegimeCounter
            If i <> reg Then
                ' The regime number goes in as the row's data; HandleMouseClick stores what Click
                ' returns as DetailNr.
                ListObj.add(game.Data.RegimeObj(i).Name, i, RelationName(game.Data.RegimeObj(reg).RegimeRel(i)), "", "", "", 0, Nothing, -1, -1, -1)
                ' Rows skip the regime on turn, so the row position differs from the regime
                ' number; with the turn at 1, regime 2 is the second row added. sel stays -1 when
                ' nothing is chosen.
                If i = DetailNr Then sel = ListObj.ListCount
            End If
        Next
        ListId = AddSubPart(New ATListSubPartClass(ListObj, 8, 400, sel, game, True, "Regime                              Relation", False, True, 0, True, 120, True, OwnBitmap, 10, 24), 10, 24, 400, 176, 0)

        If DetailNr > -1 Then
            WarId = AddSubPart(New TextButtonPartClass("DECLARE WAR", 160, "Declare war on " & game.Data.RegimeObj(DetailNr).Name, OwnBitmap, 430, 30), 430, 30, 160, 35, 1)
            PeaceId = AddSubPart(New TextButtonPartClass("MAKE PEACE", 160, "Make peace with " & game.Data.RegimeObj(DetailNr).Name, OwnBitmap, 600, 30), 600, 30, 160, 35, 1)
            AllyId = AddSubPart(New TextButtonPartClass("MAKE ALLIANCE", 160, "Make an alliance with " & game.Data.RegimeObj(DetailNr).Name, OwnBitmap, 770, 30), 770, 30, 160, 35, 1)
        Else
            DrawMod.DrawTextColoured(g, "Choose a regime in the list.", game.VicFont3, 430, 40, Color.White)
        End If
        ' Drawn whether or not a regime is chosen; a new choice clears it.
        DrawMod.DrawTextColoured(g, ResultText, game.VicFont3, 430, 90, Color.White)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Any value other than 0 and 2 shows as Peace.
    ''' </summary>
    Private Function RelationName(ByVal rel As Integer) As String
        If rel = 0 Then Return "War"
        If rel = 2 Then Return "Alliance"
        Return "Peace"
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, id, nr As Integer
        Dim res As OrderResult = Nothing
        For i = 0 To SubPartCounter
            ' The comparisons are strict, so the edge pixels of a part do not count as a hit.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                id = SubPartID(i)
                If id = ListId Then
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    SubPartFlag(i) = True
                    ' A click in the list that hits no row returns -1, and the current choice is
                    ' kept.
                    If nr > -1 Then
                        DetailNr = nr
                        ResultText = ""
                        dostuff()
                    End If
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf id = WarId Then
                    ' The regime on turn acts on DetailNr; the text changes here only on success.
                    res = game.ProcessingObj.DeclareWar(game.Data.Turn, DetailNr)
                    If res.OK Then ResultText = "War declared on " & game.Data.RegimeObj(DetailNr).Name & "."
                ElseIf id = PeaceId Then
                    res = game.ProcessingObj.MakePeace(game.Data.Turn, DetailNr)
                    If res.OK Then ResultText = "Peace made with " & game.Data.RegimeObj(DetailNr).Name & "."
                ElseIf id = AllyId Then
                    res = game.ProcessingObj.MakeAlliance(game.Data.Turn, DetailNr)
                    If res.OK Then ResultText = "Alliance made with " & game.Data.RegimeObj(DetailNr).Name & "."
                End If
                If Not IsNothing(res) Then
                    ' Concatenating "" gives an empty line when ErrorString is Nothing.
                    If Not res.OK Then ResultText = res.ErrorString & ""
                    ' The list is rebuilt so that it shows the changed relation.
                    dostuff()
                    ' The map and the side panels show the relations too.
                    tempreturn.AddCommand(4, 12)
                    tempreturn.AddCommand(4, 18)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If
        Next
        ' A click that hits no part, or hits a part other than the list and buttons, returns
        ' without the flag set.
        Return tempreturn
    End Function
End Class
