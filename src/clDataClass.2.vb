''' <summary>
''' Holds small game data records and tallies combat outcomes. GfxSheetClass keeps a bitmap, a
''' directory name, a counter that starts at zero and two name and rectangle slots. Neighbours keeps
''' six integers that start at -1. CombatAnalysis needs a game passed to its constructor. Its
''' analyse method reads game.TempCombat, files each interaction's outcome by side, by unit and by
''' unit group, then walks the unit list to build a loss text; its tables are never cleared, so
''' repeated calls add up.
''' </summary>
Public Class GfxSheetClass
    Public Counter As Int32
    Public DirName As String
    Public Bmp As Bitmap
    Public Name(1) As String
    Public Rect(1) As Rectangle

    Public Sub New()
        Counter = 0
        Bmp = Nothing
    End Sub
End Class

Public Class Neighbours
    ''' <summary>
    ''' Every slot starts at -1, so a slot never set reads -1 rather than 0.
    ''' </summary>
    Public data(5) As Int32
    Public Sub New()
        For a = 0 To 5
            data(a) = -1
        Next
    End Sub
End Class

Public Class CombatAnalysis

    ''' <summary>
    ''' Indexed by the IAttacker value (0 or 1), by unit group 0 to 39 with 40 as the all-groups
    ''' total, and by outcome 0 to 7, where 7 sums the outcomes of each group.
    ''' </summary>
    Public stats(1, 40, 7) As Int32
    ''' <summary>
    ''' Same layout, keyed by the unit list number IUlistNr, for up to 100 units.
    ''' </summary>
    Public ustats(99, 40, 7) As Int32
    Public game As GameClass

    Public Sub New(Optional ByVal tgame As GameClass = Nothing)
        game = tgame
    End Sub

    Public Sub analyse(ByVal attlog As Boolean, ByVal deflog As Boolean)
        Dim attnr As Int32
        Dim defnr As Int32
        Dim group As Int32
        Dim sftype As Int32
        Dim defregime As Int32
        Dim attregime As Int32
        Dim defsurv As String
        Dim counter As Integer
        attregime = game.TempCombat.AttackerRegime
        defregime = game.TempCombat.DefenderRegime
        For counter = 0 To game.TempCombat.ICounter
            attnr = game.TempCombat.IList(counter).IAttacker
            defnr = game.TempCombat.IList(counter).IUlistNr
            sftype = game.TempCombat.IList(counter).ISFType
            group = game.Data.SFTypeObj(sftype).UnitGroup

            ' Each interaction counts exactly one of outcome 4 (killed), 1 (retreated), 5 (retreat
            ' set but not retreated) or 6 (anything else); killed is checked first.
            If game.TempCombat.IList(counter).IKilled > 0 Then
                stats(attnr, group, 4) += 1
                stats(attnr, 40, 4) += 1
                stats(attnr, group, 7) += 1
                ustats(defnr, group, 4) += 1
                ustats(defnr, 40, 4) += 1
                ustats(defnr, group, 7) += 1
            ElseIf game.TempCombat.IList(counter).IRetreated = 1 Then
                stats(attnr, group, 1) += 1
                stats(attnr, 40, 1) += 1
                stats(attnr, group, 7) += 1
                ustats(defnr, group, 1) += 1
                ustats(defnr, 40, 1) += 1
                ustats(defnr, group, 7) += 1
            ElseIf game.TempCombat.IList(counter).IRetreat > 0 And game.TempCombat.IList(counter).IRetreated = 0 Then
                stats(attnr, group, 5) += 1
                stats(attnr, 40, 5) += 1
                stats(attnr, group, 7) += 1
                ustats(defnr, group, 5) += 1
                ustats(defnr, 40, 5) += 1
                ustats(defnr, group, 7) += 1
            Else
                stats(attnr, group, 6) += 1
                stats(attnr, 40, 6) += 1
                stats(attnr, group, 7) += 1
                ustats(defnr, group, 6) += 1
                ustats(defnr, 40, 6) += 1
                ustats(defnr, group, 7) += 1
            End If
            ' Breakthrough is counted on top of the outcome above, so such a row adds 2 to index
            ' 7.
            If game.TempCombat.IList(counter).IBreakTrough > 0 And game.TempCombat.IList(counter).IRetreated = 0 And game.TempCombat.IList(counter).IKilled = 0 And game.TempCombat.IList(counter).IRetreat = 0 Then
                stats(attnr, group, 0) += 1
                stats(attnr, 40, 0) += 1
                stats(attnr, group, 7) += 1
                ustats(defnr, group, 0) += 1
                ustats(defnr, 40, 0) += 1
                ustats(defnr, group, 7) += 1
            End If

        Next
        For counter = 0 To game.TempCombat.UCounter
            Dim skip As Int32 = 0
            If game.TempCombat.UList(counter).Uattacker = 0 And Not deflog Then skip = 1
            If game.TempCombat.UList(counter).Uattacker = 1 And Not attlog Then skip = 1
            ' Units are skipped for sides not asked to log, and all of them are skipped while
            ' BattleEnded is zero or less.
            If game.TempCombat.BattleEnded <= 0 Then skip = 1
            If skip = 0 Then
                defsurv = "Lost " & Str(ustats(counter, 40, 4) + ustats(counter, 40, 2)) & " troops in combat at " & Str(game.TempCombat.CombatTarget.x) & "," & Str(game.TempCombat.CombatTarget.y)
            End If
        Next


    End Sub
End Class
