''' <summary>
''' The troop type window of SFScreenClass. The list holds every troop type with its theater,
''' weight and the type it upgrades to; BACK asks for the play screen (3).
''' </summary>
Public Class SFWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' ListId and BackId hold the current sub part ids, with 0 meaning none, so dostuff removes old
    ''' parts only when they exist.
    ''' </summary>
    Dim ListId As Integer
    Dim ListObj As ATListClass
    Dim BackId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2, False, 0, True, "", True, Nothing, -1, -1, False)
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        Dim i As Integer
        Dim upto As String
        Dim theaters() As String = {"Land", "Navy", "Air"}
        ' Dropping the old list and button before the rebuild keeps a refresh from stacking a
        ' second set of parts on the window.
        If ListId > 0 Then RemoveSubPart(ListId) : ListId = 0
        If BackId > 0 Then RemoveSubPart(BackId) : BackId = 0
        NewBackGroundAndClearAll(1024, 768, game.BACKGROUND2)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 768, 0, 0, 0, 120)
        DrawMod.DrawTextColoured(g, "TROOP TYPES", game.VicFont2, 20, 10, Color.White)
        ListObj = New ATListClass
        For i = 0 To game.Data.SFTypeCounter
            With game.Data.SFTypeObj(i)
                upto = "-"
                ' The bounds check keeps an UpgradeToo of -1, or one past SFTypeCounter, from
                ' indexing SFTypeObj; such types show "-".
                If .UpgradeToo > -1 And .UpgradeToo <= game.Data.SFTypeCounter Then upto = game.Data.SFTypeObj(.UpgradeToo).Name
                ' Theater indexes theaters, so only 0 to 2 get a name, e.g. Theater 1 and Weight 5
                ' give "Navy   weight 5   upgrades to -"; other values leave the theater out.
                If .Theater >= 0 And .Theater <= 2 Then
                    ' The item's data value is i, the type's index in SFTypeObj.
                    ListObj.add(.Name, i, theaters(.Theater) & "   weight " & .Weight & "   upgrades to " & upto, "", "", "", 0, Nothing, -1, -1, -1)
                Else
                    ListObj.add(.Name, i, "weight " & .Weight & "   upgrades to " & upto, "", "", "", 0, Nothing, -1, -1, -1)
                End If
            End With
        Next
        ListId = AddSubPart(New ATListSubPartClass(ListObj, 36, 980, -1, game, True, "Type", False, True, 0, True, 600, True, OwnBitmap, 20, 40), 20, 40, 980, 624, 0)
        BackId = AddSubPart(New TextButtonPartClass("BACK", 150, "Back to the map", OwnBitmap, 860, 720), 860, 720, 150, 35, 1)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i As Integer
        For i = 0 To SubPartCounter
            ' The bounds are strict, so a click on a part's edge hits nothing.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = BackId Then
                    ' ScreenClass.TakeScreenCommand turns command 3 with data 3 into NewScreen 3;
                    ' OrderType is reset first.
                    game.EditObj.OrderType = 0
                    tempreturn.AddCommand(3, 3)
                    tempreturn.SetFlag(True)
                    Return tempreturn
                ElseIf SubPartID(i) = ListId Then
                    ' The list gets the point relative to itself, and its flag gets it repainted.
                    SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                    SubPartFlag(i) = True
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If
        Next
        ' When no part was hit, nothing is added to the returned object.
        Return tempreturn
    End Function
End Class
