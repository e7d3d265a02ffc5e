' Carries out player orders against the shared game.Data tables: blowing up a location, checking
' for a VP winner, per-regime location repair, disbanding subformations and units, upgrading
' troops, and switching a unit between HQ and normal status. Each handler indexes game.Data arrays
' by number, and loops run up to inclusive counter fields, where -1 means empty. Order functions
' return an OrderResult with OK set. Handlers that can change production re-run
' LocationProductionPrognosis afterwards, so forecasts match the new state.
Partial Public Class ProcessingClass

#Region "Blow Location"
    Public Function BlowLocation(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult

        Dim r As New OrderResult
        Dim pts As Integer = Int(game.HandyFunctionsObj.GetBlowBridgePts(unr))
        Dim locnr As Integer = game.Data.MapObj(map).HexObj(x, y).Location
        Dim loct As Integer = game.Data.LocObj(locnr).Type

        Dim dam As Integer = game.HandyFunctionsObj.GetBlowBridgePts(unr)

        If Not game.Data.LocTypeObj(loct).Invincible Then
            ' Rnd returns a value in [0,1) and Int truncates it. For example, dam 40 and Rnd 0.37
            ' give 14.8, which becomes 14, so full damage is never reached. Invincible location
            ' types skip this block and take no damage at all.
            Dim actdam As Integer = Int(dam * Rnd())

            game.EditObj.FeedBackString = "Loc has " & Str(game.Data.LocObj(locnr).StructuralPts) & "pts. Dam done to loc: " & Trim(Str(actdam)) & "."
            game.Data.LocObj(locnr).StructuralPts = game.Data.LocObj(locnr).StructuralPts - actdam
            ' Below 1 point, the location type's OnDestructLT chooses the outcome. Values of 0 or
            ' more replace the hex landscape and sprite, then remove the location. A value of -2
            ' removes the location and leaves the hex as it is. Any other value, such as -1, keeps
            ' the location at 0 points.
            If 1 > game.Data.LocObj(locnr).StructuralPts Then
                If game.Data.LocTypeObj(loct).OnDestructLT > -1 Then
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc destroyed!"
                    ' The hex is rewritten before RemoveLoc, while LocObj(locnr) still holds the
                    ' coordinates that are read here.
                    game.Data.MapObj(map).HexObj(game.Data.LocObj(locnr).x, game.Data.LocObj(locnr).y).LandscapeType = game.Data.LocTypeObj(loct).OnDestructLT
                    game.Data.MapObj(map).HexObj(game.Data.LocObj(locnr).x, game.Data.LocObj(locnr).y).SpriteNr = game.Data.LocTypeObj(loct).OnDestructSpriteNr
                    game.Data.RemoveLoc(locnr)
                ElseIf game.Data.LocTypeObj(loct).OnDestructLT = -2 Then
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc destroyed!"
                    game.Data.RemoveLoc(locnr)
                Else
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc is knocked out!"
                    game.Data.LocObj(locnr).StructuralPts = 0
                End If
            Else
                game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc down to " & Trim(Str(game.Data.LocObj(locnr).StructuralPts)) & " pts."
            End If
        End If
        ' Every subformation of the acting unit pays this cost, whether or not damage was dealt:
        ' AP drops by 50 with a floor of 0, and EP is cleared. A unit with SFCount -1 runs no
        ' iterations.
        For n As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sfnr As Integer = game.Data.UnitObj(unr).SFList(n)
            game.Data.SFObj(sfnr).Ap -= 50
            game.Data.SFObj(sfnr).EP = 0
            If 0 > game.Data.SFObj(sfnr).Ap Then game.Data.SFObj(sfnr).Ap = 0
        Next

        Me.LocationProductionPrognosis()

        r.OK = True
        Return r
    End Function

#End Region

#Region "Victory conditions"
    Public Sub CheckForWinner()

        ' An existing winner is never replaced, and a VPWin of -1 turns VP victory off.
        If game.Data.Winner > -1 Then

        ElseIf game.Data.VPWin = -1 Then
            'No requirement for VPs

        Else

            ' Regimes are checked in index order and the method exits on the first match, so when
            ' two regimes reach VPWin together the lower index wins.
            For n As Integer = 0 To game.Data.RegimeCounter
                If game.HandyFunctionsObj.GetRegimeVP(n) >= game.Data.VPWin Then
                    game.Data.Winner = n
                    Exit Sub
                End If
            Next

        End If


    End Sub
#End Region

#Region "Auto recover for locations"
    Public Sub DoAutoRecoverLocations(ByVal regnr As Integer)

        If game.Data.LocCounter = -1 Then Exit Sub

        For n As Integer = 0 To game.Data.LocCounter
            ' Only locations on hexes owned by regnr are repaired, and only while they are below
            ' their type's maximum StructuralPts.
            If game.Data.MapObj(game.Data.LocObj(n).Map).HexObj(game.Data.LocObj(n).X, game.Data.LocObj(n).Y).Regime = regnr Then
                Dim t As Integer = game.Data.LocObj(n).Type
                If game.Data.LocObj(n).StructuralPts < game.Data.LocTypeObj(t).StructuralPts Then

                    game.Data.LocObj(n).StructuralPts += game.Data.LocTypeObj(t).AutoRecoverPts

                    ' The owner check guards the RegimeObj index against an unowned hex (-1).
                    If game.Data.MapObj(game.Data.LocObj(n).Map).HexObj(game.Data.LocObj(n).X, game.Data.LocObj(n).Y).Regime > -1 Then
                        If game.Data.RegimeObj(game.Data.MapObj(game.Data.LocObj(n).Map).HexObj(game.Data.LocObj(n).X, game.Data.LocObj(n).Y).Regime).AI Then
                            If game.Data.RuleVar(250) = 1 Then
                                ' AI-owned locations get an extra third of the type maximum when
                                ' RuleVar(250) is 1. For example, with a maximum of 100, current
                                ' 50 and AutoRecoverPts 10, the value goes 50 to 60 to 93.
                                game.Data.LocObj(n).StructuralPts += game.Data.LocTypeObj(t).StructuralPts * 0.33
                            End If
                        End If
                    End If
                    ' The cap is applied after both additions, so recovery never goes past the
                    ' type maximum.
                    If game.Data.LocObj(n).StructuralPts > game.Data.LocTypeObj(t).StructuralPts Then game.Data.LocObj(n).StructuralPts = game.Data.LocTypeObj(t).StructuralPts
                End If
            End If

        Next n

    End Sub
#End Region

#Region "Disbanding"
    Public Function DoDisband(ByVal unr As Integer, ByVal sfnr As Integer) As OrderResult
        Dim r As New OrderResult()
        r.OK = True
        r.ErrorString = ""
        ' RuleVar(861) multiplies recycled resources, and 0 or less turns recycling off.
        If game.Data.RuleVar(861) > 0 Then
            Dim sft As Integer = game.Data.SFObj(sfnr).Type
            Dim foundone As Integer = 0
            For n As Integer = 0 To game.Data.ItemTypeCounter
                ' Only the first item type whose IsSFType matches is used, because of the Exit For
                ' below. Each of its five cost slots with a resource above -1 is refunded as slot
                ' qty × subformation Qty × RuleVar(861). For example, 2 × 3 × 1 gives 6, credited
                ' to the regime whose turn it is.
                If game.Data.ItemTypeObj(n).IsSFType = sft Then
                    For resourcecounter As Integer = 0 To 4
                        If game.Data.ItemTypeObj(n).RegimeSlotsCost(resourcecounter) > -1 Then
                            foundone += 1
                            Dim resource As Integer = game.Data.ItemTypeObj(n).RegimeSlotsCost(resourcecounter)
                            Dim qty As Integer = game.Data.ItemTypeObj(n).RegimeSlotsCostQty(resourcecounter) * game.Data.SFObj(sfnr).Qty
                            qty = qty * game.Data.RuleVar(861)
                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(resource) += qty
                            ' The first refund starts the message, and later refunds are joined
                            ' with commas.
                            If foundone = 1 Then r.ErrorString = "Disbanding provided the following recycled resources: "
                            If foundone > 1 Then r.ErrorString &= ", "
                            r.ErrorString &= Trim(Str(qty)) & "x " & game.Data.RegimeSlotName(resource)
                        End If
                    Next resourcecounter
                    Exit For
                End If
            Next n

        End If
        Me.LocationProductionPrognosis()

        ' The first call passes the unit's position as the old coordinates and the second passes
        ' it as the new ones. Together they bracket RemoveSF, so hex recon and ZOC are recomputed
        ' for the smaller unit.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, -1, -1, -1, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)
        game.Data.RemoveSF(sfnr)
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)

        Return r
    End Function
    Public Sub DoDisbandUnit(ByVal unr As Integer)

        Dim x As Integer = game.Data.UnitObj(unr).X
        Dim y As Integer = game.Data.UnitObj(unr).Y

        ' Disbanding an HQ multiplies the readiness of subformations with Theater below 1 in every
        ' non-HQ unit whose HQ is this unit, using RuleVar(48). The current-turn regime then gains
        ' RuleVar(47) ResPts. A non-HQ unit gives RuleVar(46) instead.
        If game.Data.UnitObj(unr).IsHQ Then
            For n As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(n).SFCount > -1 Then
                    If game.Data.UnitObj(n).HQ = unr AndAlso game.Data.UnitObj(n).IsHQ = False Then
                        For c As Integer = 0 To game.Data.UnitObj(n).SFCount
                            Dim sfnr As Integer = game.Data.UnitObj(n).SFList(c)
                            If game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater < 1 Then game.Data.SFObj(sfnr).Rdn *= game.Data.RuleVar(48)
                        Next
                    End If
                End If
            Next
            With game.Data.RegimeObj(game.Data.Turn)
                .ResPts += game.Data.RuleVar(47)
            End With
        Else
            With game.Data.RegimeObj(game.Data.Turn)
                .ResPts += game.Data.RuleVar(46)
            End With
        End If
        game.Data.RemoveUnit(unr, game)

    End Sub

#End Region

#Region "Upgrading"
    Public Function DoUpgrade(ByVal unr As Integer, ByVal sfnr As Integer, ByVal qty As Integer, ByVal hq As Integer) As OrderResult

        Dim r As New OrderResult()
        Dim cost As Integer

        ' A zero quantity returns at once with OK never set, so nothing changes.
        If qty = 0 Then Return r
        r.OK = True
        'Add the "new" sf etc, remove the "old" sf

        Dim c As Integer = 0
        ' qty troops of the UpgradeToo type are added with the old subformation's people,
        ' experience, readiness, morale, entrenchment, modifiers and move type. The same quantity
        ' of the old type is then removed.
        Dim newtype As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo

        game.HandyFunctionsObj.AddTroops3(unr, newtype, game.Data.SFObj(sfnr).People, qty, game.Data.SFObj(sfnr).Xp, _
                                          game.Data.SFObj(sfnr).Rdn, 0, game.Data.SFObj(sfnr).Mor, -1, game.Data.SFObj(sfnr).CurrentEntrench, _
                                          game.Data.SFObj(sfnr).OffMod, game.Data.SFObj(sfnr).DefMod, game.Data.SFObj(sfnr).MoveType, 0)

        game.HandyFunctionsObj.RemoveTroops(unr, game.Data.SFObj(sfnr).Type, game.Data.SFObj(sfnr).People, qty, game.Data.SFObj(sfnr).MoveType)

        'Deduct supply points
        cost = game.HandyFunctionsObj.CanUpgradeCost(sfnr, unr, qty)
        ' Supply is charged only when an HQ index is given, and no floor is applied to the result.
        If hq > -1 Then game.Data.UnitObj(hq).Supply -= cost

        Return r

    End Function
#End Region

#Region "Make HQ"
    Public Function DoMakeHQ(ByVal unr As Integer) As OrderResult
        Dim regnr As Integer = game.Data.UnitObj(unr).Regime
        Dim r As New OrderResult()
        r.OK = True
        ' After the toggle, IsHQ false means the unit has been demoted. It takes the regime's next
        ' UnitNumber as its name, for example "12th" plus UnitName, and every unit that pointed to
        ' it as HQ is detached with -1. Promotion uses the next HQNumber and HQName instead. Both
        ' counters only ever increase.
        game.Data.UnitObj(unr).IsHQ = Not game.Data.UnitObj(unr).IsHQ
        Dim s As String
        If Not game.Data.UnitObj(unr).IsHQ Then
            With game.Data.RegimeObj(regnr)
                .UnitNumber += 1
            End With
            s = Ordinal(game.Data.RegimeObj(regnr).UnitNumber) & " " & game.Data.RegimeObj(regnr).UnitName
            game.Data.UnitObj(unr).Name = s
            For n As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(n).HQ = unr Then game.Data.UnitObj(n).HQ = -1
            Next
        Else
            With game.Data.RegimeObj(regnr)
                .HQNumber += 1
            End With
            s = Ordinal(game.Data.RegimeObj(regnr).HQNumber) & " " & game.Data.RegimeObj(regnr).HQName
            game.Data.UnitObj(unr).Name = s

        End If
        Return r
    End Function

    ''' <summary>
    ''' nr with its ordinal suffix: numbers ending in 1, 2 or 3 get "st", "nd" or "rd", except 11
    ''' to 13. Every other number gets "th".
    ''' </summary>
    Private Shared Function Ordinal(ByVal nr As Integer) As String
        Dim s As String = Trim(Str(nr))
        ' Mod 100 catches the teens, so 112 gives "112th" while 22 gives "22nd". Negative numbers
        ' always end in "th" because VB Mod keeps the sign.
        If nr Mod 10 = 1 AndAlso nr Mod 100 <> 11 Then Return s & "st"
        If nr Mod 10 = 2 AndAlso nr Mod 100 <> 12 Then Return s & "nd"
        If nr Mod 10 = 3 AndAlso nr Mod 100 <> 13 Then Return s & "rd"
        Return s & "th"
    End Function
#End Region

End Class
