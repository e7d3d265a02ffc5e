' For every unit whose PreDef is -1, these routines fill scratch fields for the AI: a theater, an
' off-road and an on-road movement type taken from the unit's slowest subformation, and a category
' taken from its AI role percentages. MakeTempMovementTypes loops over the units, calls
' MakeTempMovementType for each one and can log the stored values. MakeTempCategories does its own
' loop over the same units. When tlog is True, both write a header line, a blank line and one line
' per unit.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass


    Sub MakeTempMovementTypes(ByVal tlog As Boolean)

        If (tlog = True) Then
            AddLog("MAKETEMPMOVEMENTTYPES")
        End If
        If (tlog = True) Then
            AddLog("")
        End If

        ' The loop covers indexes 0 through UnitCounter inclusive, and units with any PreDef other
        ' than -1 are left untouched.
        For uid As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(uid).PreDef = -1 Then
                MakeTempMovementType(uid)
                If (tlog = True) Then
                    Dim text3 As String = VB.Trim(Str(uid)) & ", " & game.Data.UnitObj(uid).Name
                    If (game.Data.UnitObj(uid).TempType > -1) Then
                        ' TempType and TempTypeRoad are used as indexes into TempString to print a
                        ' readable name.
                        text3 = text3 & "TempType = " & game.Data.TempString(game.Data.UnitObj(uid).TempType)
                    Else
                        text3 = text3 & "TempType = -1 "
                    End If
                    If (game.Data.UnitObj(uid).TempTypeRoad > -1) Then
                        text3 = text3 & ", TempTypeRoad = " & game.Data.TempString(game.Data.UnitObj(uid).TempTypeRoad)
                    Else
                        text3 = text3 & ", TempTypeRoad = -1 "
                    End If
                    text3 = text3 & " TempTheater = " & VB.Trim(Str(game.Data.UnitObj(uid).TempTheater))
                    AddLog(text3)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Computes TempType, TempTypeRoad and TempTheater for one unit and returns early for units
    ''' whose PreDef is set.
    ''' </summary>
    Sub MakeTempMovementType(ByVal unr As Integer)
        Dim lowest As Integer
        Dim theater As Integer
        If (game.Data.UnitObj(unr).PreDef > -1) Then
            Return
        End If

        ' The checks run in order navy, air, land, so the first match wins. A unit with both naval
        ' and land subformations gets theater 1, not 0.
        If (game.HandyFunctionsObj.HasUnitNavySF(unr) = True) Then
            theater = 1
        ElseIf (game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True) Then
            theater = 2
        ElseIf (game.HandyFunctionsObj.HasUnitlandSF(unr) = True) Then
            theater = 0
        Else
            theater = -1
        End If

        If (game.Data.UnitObj(unr).IsHQ = True) Then
            theater = theater
        End If
        ' A unit with none of the three subformation kinds is treated as land, theater 0.
        If (theater = -1) Then
            theater = 0
        End If


        ' A -1 result from GetLowestSpeed is stored as 0. TempType therefore stays a usable
        ' TempString index.
        lowest = game.HandyFunctionsObj.GetLowestSpeed(unr, -1, False)
        If (lowest = -1) Then
            lowest = 0
        End If
        game.Data.UnitObj(unr).TempType = lowest

        ' The road value gets the same -1 to 0 mapping, stored separately in TempTypeRoad.
        lowest = game.HandyFunctionsObj.GetLowestSpeedOnRoad(unr, -1)
        If (lowest = -1) Then
            lowest = 0
        End If

        game.Data.UnitObj(unr).TempTypeRoad = lowest
        game.Data.UnitObj(unr).TempTheater = theater
    End Sub
    ''' <summary>
    ''' Gives each unit the first category in priority order whose role share exceeds
    ''' STRATEGY_MOVEDIVIDER: artillery 2, flak 5, air 3, engineer 4, otherwise 1.
    ''' </summary>
    Sub MakeTempCategories(ByVal tlog As Boolean)
        Dim uid As Integer
        If (tlog = True) Then
            AddLog("MAKETEMPCATEGORIES")
        End If
        If (tlog = True) Then
            AddLog("")
        End If
        For uid = 0 To game.Data.UnitCounter
            If (game.Data.UnitObj(uid).PreDef = -1) Then


                ' The order matters. A unit above the divider for both artillery and AA becomes 2
                ' and never reaches the AA check.
                If (GetAIRolePercent(uid, ROLEARTILLERY) > STRATEGY_MOVEDIVIDER) Then
                    game.Data.UnitObj(uid).TempCategory = 2
                    If (tlog = True) Then
                        AddLog(VB.Trim(Str(uid)) & ", " & game.Data.UnitObj(uid).Name & ", category = ARTILLERY")
                    End If
                ElseIf (GetAIRolePercent(uid, ROLEAA) > STRATEGY_MOVEDIVIDER) Then
                    game.Data.UnitObj(uid).TempCategory = 5
                    If (tlog = True) Then
                        AddLog(VB.Trim(Str(uid)) & ", " & game.Data.UnitObj(uid).Name & ", category = FLAK")
                    End If
                ElseIf (GetAIRolePercent(uid, ROLEFIGHTER) + GetAIRolePercent(uid, ROLETACTICALBOMBER) + GetAIRolePercent(uid, ROLESTRATEGICBOMBER) > STRATEGY_MOVEDIVIDER) Then
                    game.Data.UnitObj(uid).TempCategory = 3
                    If (tlog = True) Then
                        AddLog(VB.Trim(Str(uid)) & ", " & game.Data.UnitObj(uid).Name & ", category = AIR")
                    End If
                ElseIf (GetAIRolePercent(uid, ROLEENGINEER) > STRATEGY_MOVEDIVIDER) Then
                    game.Data.UnitObj(uid).TempCategory = 4
                    If (tlog = True) Then
                        AddLog(VB.Trim(Str(uid)) & ", " & game.Data.UnitObj(uid).Name & ", category = ENGINEER")
                    End If
                Else
                    ' This is the fallback for units where no single role, and not the combined
                    ' air share, exceeds the divider.
                    game.Data.UnitObj(uid).TempCategory = 1
                    If (tlog = True) Then
                        AddLog(VB.Trim(Str(uid)) & ", " & game.Data.UnitObj(uid).Name & ", category = NORMAL")
                    End If
                End If
            End If
        Next
        uid = uid
    End Sub

End Class
