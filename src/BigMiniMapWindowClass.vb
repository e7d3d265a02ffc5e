''' <summary>
''' Shows a minimap sized to the screen minus optional margins, built from a single MiniMapPartClass
''' part at the window origin. DoRefresh repaints that part and copies its bitmap into the window. A
''' click on the map is forwarded to the part and queues commands (4, 39) and (4, 53). For button 1
''' or 2, the click also replaces the part with a new one built with the matching hidden setting.
''' </summary>
Public Class BigMiniMapWindowClass
    Inherits WindowClass
    Dim MapId, minheight, minwidth As Integer
    Dim hidden As Boolean

    ''' <summary>
    ''' The margins are subtracted from the screen size; a 1920 by 1080 screen with the defaults
    ''' gives a 1720 by 1080 window and map part. They are stored so that rebuilt parts get the same
    ''' size.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200)
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        minheight = tminheight
        minwidth = tminwidth
        hidden = False
        MapId = AddSubPart(New MiniMapPartClass(tGame, True, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, 0)

    End Sub
    Public Overrides Sub DoRefresh()
        ' SubpartNr turns the stored id into the list index that SubPartList needs.
        SubPartList(SubpartNr(MapId)).Paint()
        PaintCurrentBitmap(MapId)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim result As Integer
        Dim wrc As New WindowReturnClass
        With game
            Dim c As Coordinate, c2 As New OrderResult, c3 As Coordinate, s As String, c4 As Coordinate
            Dim cx As Integer, cy As Integer, ccx As Integer, ccy As Integer

            If SubPartCounter > -1 Then

                For i As Integer = 0 To SubPartCounter
                    If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                        If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                            Select Case SubPartID(i)
                                Case MapId
                                    ccx = .SelectX
                                    ccy = .SelectY


                                    ' The click goes to the current part in local coordinates
                                    ' before that part may be replaced below.
                                    result = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))


                                    wrc.AddCommand(4, 39)
                                    wrc.AddCommand(4, 53)

                                    ' Button 2 rebuilds the map with hidden False and button 1
                                    ' with hidden True. The part is removed and added again
                                    ' because hidden reaches it only through the MiniMapPartClass
                                    ' constructor. The new id replaces MapId so that DoRefresh
                                    ' targets the new part.
                                    If b = 2 Then
                                        hidden = False
                                        If MapId > 0 Then
                                            RemoveSubPart(MapId)
                                        End If
                                        MapId = AddSubPart(New MiniMapPartClass(DrawMod.TGame, hidden, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight), 0, 0, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight, 0)

                                    End If
                                    If b = 1 Then
                                        If hidden = False Then
                                            hidden = True
                                        End If
                                        If MapId > 0 Then
                                            RemoveSubPart(MapId)
                                        End If
                                        MapId = AddSubPart(New MiniMapPartClass(DrawMod.TGame, hidden, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight), 0, 0, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight, 0)

                                    End If

                                    ' The flag is set for any click on the map, whichever button
                                    ' was used.
                                    wrc.SetFlag(True)

                                    Return wrc
                            End Select
                        End If
                    End If
                Next

                ' Clicks outside the map part return with the flag cleared and no commands queued.
                wrc.SetFlag(False)
                Return wrc

            Else
                wrc.SetFlag(False)
                Return wrc
            End If
        End With
    End Function


End Class
