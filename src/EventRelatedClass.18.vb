Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec type 110. Adds a historical unit at the end of the list with a fresh ID. When hisid is
    ''' the ID of an existing historical unit, the new one starts as its copy (keeping its own new
    ''' ID), as ExecAddRegime starts a new regime from reg1. A datastring of more than one
    ''' character names it.
    ''' </summary>
    Public Sub ExecAddHistoricalUnit(ByVal hisid As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(hisid)
        game.Data.AddHistoricalUnit()
        If his > -1 Then
            Dim newid As Integer = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).ID
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter) = game.Data.HistoricalUnitObj(his).Clone()
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).ID = newid
        End If
        If Len(datastring) > 1 Then
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name = datastring
        End If
    End Sub

    ''' <summary>
    ''' Exec type 111. Removes the historical unit with ID hisid; with no such ID, the last one
    ''' whose name is datastring (as ExecRemoveRegime finds a regime by name). Units that pointed
    ''' at it lose their historical unit (RemoveHistoricalUnit sets them to -1).
    ''' </summary>
    Public Sub ExecRemoveHistoricalUnit(ByVal hisid As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(hisid)
        If his = -1 Then
            For t As Integer = 0 To game.Data.HistoricalUnitCounter
                If game.Data.HistoricalUnitObj(t).Name = datastring Then his = t
            Next t
        End If
        If his > -1 Then game.Data.RemoveHistoricalUnit(his)
    End Sub

    ''' <summary>
    ''' Exec type 153 (Day, Month, Year). The game's date is StartData moved on by the rounds
    ''' played (AlternateRound days per round, or one month per round at 31), so StartData is set
    ''' back from the new date by that same span: the current round then shows the given date.
    ''' </summary>
    Public Sub ExecChangeDate(ByVal day As Int32, ByVal month As Int32, ByVal year As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim newdate As Date = New Date(year, month, day)
        If game.Data.AlternateRound = 31 Then
            newdate = newdate.AddMonths(-(game.Data.Round - 1))
        ElseIf game.Data.AlternateRound > -1 Then
            newdate = newdate.AddDays(-(game.Data.Round - 1) * game.Data.AlternateRound)
        End If
        game.Data.StartData = newdate
    End Sub

End Class
