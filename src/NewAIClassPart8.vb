' Picks a hex for a new location of the given location type for the regime whose turn it is,
' preferring hexes near hostile or foreign territory. Every hex gets a seed score from its owner
' or from being sea, and the scores then spread outward, halving with each step. The regime's own
' empty hexes are then filtered by build ground, port, minimum distance and slot rules, and the
' highest-scoring survivor is returned. TempValue(0) is resized and then overwritten with a 1/0
' mask of every hex that passed, as a side effect.
Partial Public Class NewAIClass
    Public Function AutoFindLocationForLocType(ByVal loctyp As Integer) As Coordinate
        ' Starting far below any score lets an allowed hex scored 0 still become the best.
        Dim bestcount As Integer = -9999
        Dim d As Integer
        Dim coord As Coordinate
        Dim passes, ydot, xdot, bxdot, bydot As Integer
        Dim butakt, bybdot, bxbdot As Integer
        Dim dist, loctyp2, groupid, buildground, bestx, besty As Integer
        Dim allowed As Boolean
        ' A bestx of -1 marks that no hex passed the filters; it is checked before returning.
        bestx = -1
        Dim bestvalue(,) As Integer
        ' The bounds include MapWidth and MapHeight, matching the inclusive loops below.
        ReDim bestvalue(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        game.HandyFunctionsObj.RedimTempValue(0)
        For bxdot = 0 To game.Data.MapObj(0).MapWidth
            For bydot = 0 To game.Data.MapObj(0).MapHeight
                ' Seed scores are 1000 for hostile hexes, 300 for neutral, 100 for allied, 0 for
                ' own and 100 for unowned sea; unowned land stays at 0.
                If game.Data.MapObj(0).HexObj(bxdot, bydot).Regime > -1 Then 'the hex is owned by a regime
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(bxdot, bydot).Regime) = True Then
                        bestvalue(bxdot, bydot) = 1000
                    Else
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(bxdot, bydot).Regime, False) = True Then
                            If game.Data.Turn = game.Data.MapObj(0).HexObj(bxdot, bydot).Regime Then
                                bestvalue(bxdot, bydot) = 0
                            Else
                                bestvalue(bxdot, bydot) = 100
                            End If
                        Else
                            bestvalue(bxdot, bydot) = 300
                        End If
                    End If
                ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(bxdot, bydot).LandscapeType).IsSea = True Then
                    bestvalue(bxdot, bydot) = 100
                End If
            Next bydot
        Next bxdot
        butakt = 1
        passes = 0
        ' Each pass raises every neighbour to half of a hex's score when that is higher, and
        ' passes repeat until nothing changes, up to 999. For example, a hostile 1000 gives 500
        ' one step away, 250 at two steps and 125 at three.
        Do While butakt = 1 And passes < 999
            passes = passes + 1
            butakt = 0
            For bxbdot = 0 To game.Data.MapObj(0).MapWidth
                For bybdot = 0 To game.Data.MapObj(0).MapHeight
                    For d = 1 To 6
                        coord = game.HandyFunctionsObj.HexNeighbour(bxbdot, bybdot, 0, d)
                        If coord.onmap = True Then
                            ' Int truncation makes the spread reach 0 after about ten steps, which
                            ' lets the loop stop changing.
                            If bestvalue(coord.x, coord.y) < Int(bestvalue(bxbdot, bybdot) / 2) Then
                                bestvalue(coord.x, coord.y) = Int(bestvalue(bxbdot, bybdot) / 2)
                                butakt = 1
                            End If
                        End If
                    Next d
                Next bybdot
            Next bxbdot
        Loop
        For bxbdot = 0 To game.Data.MapObj(0).MapWidth
            For bybdot = 0 To game.Data.MapObj(0).MapHeight
                ' butakt is reused here as the per-hex flag for whether the hex passed, feeding
                ' the mask.
                butakt = 0
                If game.Data.MapObj(0).HexObj(bxbdot, bybdot).Regime = game.Data.Turn Then
                    If game.Data.MapObj(0).HexObj(bxbdot, bybdot).Location = -1 Then
                        buildground = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(bxbdot, bybdot).LandscapeType).BuildGround
                        If game.Data.LocTypeObj(loctyp).BuildgroundType(buildground) = True Then
                            ' Port types need a hex next to sea; other types skip that check.
                            If game.HandyFunctionsObj.IsHexNextToSea(bxbdot, bybdot, 0) = True Or game.Data.LocTypeObj(loctyp).IsPort = False Then
                                allowed = True
                                ' Every existing location on the map is checked. A group whose
                                ' MinDistance is -1 has no limit, and any closer location from a
                                ' limited group rejects the candidate.
                                For xdot = 0 To game.Data.MapObj(0).MapWidth
                                    For ydot = 0 To game.Data.MapObj(0).MapHeight
                                        loctyp2 = game.Data.MapObj(0).HexObj(xdot, ydot).Location
                                        If loctyp2 > -1 Then
                                            groupid = game.Data.LocTypeObj(game.Data.LocObj(loctyp2).Type).LocTypeGroup
                                            dist = game.HandyFunctionsObj.Distance(bxbdot, bybdot, 0, xdot, ydot, 0, 9999)
                                            If game.Data.LocTypeObj(loctyp).MinDistance(groupid) > -1 Then
                                                If game.Data.LocTypeObj(loctyp).MinDistance(groupid) > dist Then
                                                    allowed = False
                                                End If
                                            End If
                                        End If
                                    Next ydot
                                Next xdot
                                ' When the type has a slot, the hex's AreaCode in that slot must
                                ' equal SlotValue.
                                If game.Data.LocTypeObj(loctyp).SlotType > -1 Then
                                    If game.Data.MapObj(0).HexObj(bxbdot, bybdot).AreaCode(game.Data.LocTypeObj(loctyp).SlotType) <> game.Data.LocTypeObj(loctyp).SlotValue Then
                                        allowed = False
                                    End If
                                End If
                                If allowed = True Then
                                    butakt = 1
                                    ' The strict comparison keeps the first hex found on ties,
                                    ' scanning x outer and y inner.
                                    If bestvalue(bxbdot, bybdot) > bestcount Then
                                        bestcount = bestvalue(bxbdot, bybdot)
                                        bestx = bxbdot
                                        besty = bybdot
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                If butakt = 1 Then
                    game.EditObj.TempValue(0).Value(bxbdot, bybdot) = 1
                Else
                    game.EditObj.TempValue(0).Value(bxbdot, bybdot) = 0
                End If
            Next bybdot
        Next bxbdot
        coord.x = bestx
        coord.y = besty
        coord.map = 0
        coord.onmap = True
        ' When nothing passed, an off-map coordinate with x and y at -1 is returned.
        If bestx = -1 Then
            coord.onmap = False
            coord.y = -1
        End If
        Return coord
    End Function

End Class
