' Manages historical unit records (officers) and per-turn setup for one regime, all by changing
' the shared game.Data state in place. RecruitOfficer builds a record from a random row of a
' string list, drawing commander file, deck cards, auto events and name parts from sub-lists that
' the row names. SwapOfficer either attaches a record to a unit or exchanges the contents of two
' records, charging the regime's ResPts for their PP after round 0. InitialAPPenalty clears
' per-regime hex battle counters and marks foreign land hexes with an AP penalty. PlayCard spends
' an action card from the regime's hand and fires its event.
Partial Public Class ProcessingClass

    ''' <summary>
    ''' his1 is the record currently in place, or -1 for none, and his2 is the incoming record. When
    ''' his1 is -1, unit unr is pointed at his2. Otherwise the two records exchange contents field
    ''' by field, so index his1 keeps its place, along with any unit referencing it, but now holds
    ''' his2's data, and his2 holds his1's. unr is used only in the -1 case.
    ''' </summary>
    Sub SwapOfficer(ByVal regnr As Integer, ByVal his1 As Integer, ByVal his2 As Integer, ByVal unr As Integer)
        Dim u As Integer
        Dim h As String
        Dim j As Integer
        Dim h1() As Object
        Dim h2() As Object
        Dim h3() As Object

        ' Costs apply only after round 0. A his1 with negative PP costs its absolute value, and a
        ' his2 with positive PP costs that PP; e.g. his1 PP -3 and his2 PP 5 take 8 from ResPts.
        ' Zero PP costs nothing. Costs are taken before the swap because PP itself is exchanged
        ' below.
        If game.Data.Round > 0 Then
            If his1 > -1 Then
                If game.Data.HistoricalUnitObj(his1).PP < 0 Then
                    game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - Math.Abs(game.Data.HistoricalUnitObj(his1).PP)
                End If
            End If
            If game.Data.HistoricalUnitObj(his2).PP > 0 Then
                game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.HistoricalUnitObj(his2).PP
            End If
        End If

        ' With no current record, his2 is attached to the unit and taken out of the pool, and
        ' nothing is swapped.
        If his1 = -1 Then
            game.Data.UnitObj(unr).Historical = his2
            game.Data.HistoricalUnitObj(his2).Pool = False
            Exit Sub
        End If

        'swap
        h = game.Data.HistoricalUnitObj(his1).CommanderName
        ' Scalar fields go through the temporaries h (strings) and j (integers), each swapped on
        ' its own, so a field added to the record needs its own swap here or it stays with the old
        ' index.
        game.Data.HistoricalUnitObj(his1).CommanderName = game.Data.HistoricalUnitObj(his2).CommanderName
        game.Data.HistoricalUnitObj(his2).CommanderName = h

        h = game.Data.HistoricalUnitObj(his1).Descript
        game.Data.HistoricalUnitObj(his1).Descript = game.Data.HistoricalUnitObj(his2).Descript
        game.Data.HistoricalUnitObj(his2).Descript = h

        h = game.Data.HistoricalUnitObj(his1).CommanderFileName
        game.Data.HistoricalUnitObj(his1).CommanderFileName = game.Data.HistoricalUnitObj(his2).CommanderFileName
        game.Data.HistoricalUnitObj(his2).CommanderFileName = h

        j = game.Data.HistoricalUnitObj(his1).CommanderSpriteID
        game.Data.HistoricalUnitObj(his1).CommanderSpriteID = game.Data.HistoricalUnitObj(his2).CommanderSpriteID
        game.Data.HistoricalUnitObj(his2).CommanderSpriteID = j

        h = game.Data.HistoricalUnitObj(his1).OverdrawFileName
        game.Data.HistoricalUnitObj(his1).OverdrawFileName = game.Data.HistoricalUnitObj(his2).OverdrawFileName
        game.Data.HistoricalUnitObj(his2).OverdrawFileName = h

        j = game.Data.HistoricalUnitObj(his1).OverdrawSpriteID
        game.Data.HistoricalUnitObj(his1).OverdrawSpriteID = game.Data.HistoricalUnitObj(his2).OverdrawSpriteID
        game.Data.HistoricalUnitObj(his2).OverdrawSpriteID = j

        j = game.Data.HistoricalUnitObj(his1).StaffSize
        game.Data.HistoricalUnitObj(his1).StaffSize = game.Data.HistoricalUnitObj(his2).StaffSize
        game.Data.HistoricalUnitObj(his2).StaffSize = j

        j = game.Data.HistoricalUnitObj(his1).CombatMod
        game.Data.HistoricalUnitObj(his1).CombatMod = game.Data.HistoricalUnitObj(his2).CombatMod
        game.Data.HistoricalUnitObj(his2).CombatMod = j

        j = game.Data.HistoricalUnitObj(his1).MoraleMod
        game.Data.HistoricalUnitObj(his1).MoraleMod = game.Data.HistoricalUnitObj(his2).MoraleMod
        game.Data.HistoricalUnitObj(his2).MoraleMod = j

        j = game.Data.HistoricalUnitObj(his1).Xp
        game.Data.HistoricalUnitObj(his1).Xp = game.Data.HistoricalUnitObj(his2).Xp
        game.Data.HistoricalUnitObj(his2).Xp = j

        j = game.Data.HistoricalUnitObj(his1).TempVar1
        game.Data.HistoricalUnitObj(his1).TempVar1 = game.Data.HistoricalUnitObj(his2).TempVar1
        game.Data.HistoricalUnitObj(his2).TempVar1 = j
        j = game.Data.HistoricalUnitObj(his1).TempVar2
        game.Data.HistoricalUnitObj(his1).TempVar2 = game.Data.HistoricalUnitObj(his2).TempVar2
        game.Data.HistoricalUnitObj(his2).TempVar2 = j
        j = game.Data.HistoricalUnitObj(his1).TempVar3
        game.Data.HistoricalUnitObj(his1).TempVar3 = game.Data.HistoricalUnitObj(his2).TempVar3
        game.Data.HistoricalUnitObj(his2).TempVar3 = j

        j = game.Data.HistoricalUnitObj(his1).PP
        game.Data.HistoricalUnitObj(his1).PP = game.Data.HistoricalUnitObj(his2).PP
        game.Data.HistoricalUnitObj(his2).PP = j

        j = game.Data.HistoricalUnitObj(his1).People
        game.Data.HistoricalUnitObj(his1).People = game.Data.HistoricalUnitObj(his2).People
        game.Data.HistoricalUnitObj(his2).People = j

        ' Variable-length arrays are swapped in three passes. his1's entries are copied to h1/h2
        ' and the counters are exchanged. his1's arrays are then re-created at his2's old size and
        ' filled from his2. Last, his2's arrays are re-created at his1's old size and filled from
        ' the copies. ReDim without Preserve discards contents, so his1 must be copied out first
        ' and his2 must be read before its own ReDim. A counter of -1 gives empty arrays and loops
        ' that run zero times.
        ReDim h1(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
        ReDim h2(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
        For u = 0 To game.Data.HistoricalUnitObj(his1).AutoEventCounter
            h1(u) = game.Data.HistoricalUnitObj(his1).AutoEvent(u)
            h2(u) = game.Data.HistoricalUnitObj(his1).AutoChance(u)
        Next u
        j = game.Data.HistoricalUnitObj(his1).AutoEventCounter
        game.Data.HistoricalUnitObj(his1).AutoEventCounter = game.Data.HistoricalUnitObj(his2).AutoEventCounter
        game.Data.HistoricalUnitObj(his2).AutoEventCounter = j
        ReDim game.Data.HistoricalUnitObj(his1).AutoEvent(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
        ReDim game.Data.HistoricalUnitObj(his1).AutoChance(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
        For u = 0 To game.Data.HistoricalUnitObj(his1).AutoEventCounter
            game.Data.HistoricalUnitObj(his1).AutoEvent(u) = game.Data.HistoricalUnitObj(his2).AutoEvent(u)
            game.Data.HistoricalUnitObj(his1).AutoChance(u) = game.Data.HistoricalUnitObj(his2).AutoChance(u)
        Next u
        ReDim game.Data.HistoricalUnitObj(his2).AutoEvent(game.Data.HistoricalUnitObj(his2).AutoEventCounter)
        ReDim game.Data.HistoricalUnitObj(his2).AutoChance(game.Data.HistoricalUnitObj(his2).AutoEventCounter)
        For u = 0 To game.Data.HistoricalUnitObj(his2).AutoEventCounter
            game.Data.HistoricalUnitObj(his2).AutoEvent(u) = h1(u)
            game.Data.HistoricalUnitObj(his2).AutoChance(u) = h2(u)
        Next u


        ' Deck cards and their chances use the same three-pass swap, sized by DeckCardCounter.
        ReDim h1(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
        ReDim h2(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
        For u = 0 To game.Data.HistoricalUnitObj(his1).DeckCardCounter
            h1(u) = game.Data.HistoricalUnitObj(his1).DeckCard(u)
            h2(u) = game.Data.HistoricalUnitObj(his1).DeckChance(u)
        Next u
        j = game.Data.HistoricalUnitObj(his1).DeckCardCounter
        game.Data.HistoricalUnitObj(his1).DeckCardCounter = game.Data.HistoricalUnitObj(his2).DeckCardCounter
        game.Data.HistoricalUnitObj(his2).DeckCardCounter = j
        ReDim game.Data.HistoricalUnitObj(his1).DeckCard(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
        ReDim game.Data.HistoricalUnitObj(his1).DeckChance(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
        For u = 0 To game.Data.HistoricalUnitObj(his1).DeckCardCounter
            game.Data.HistoricalUnitObj(his1).DeckCard(u) = game.Data.HistoricalUnitObj(his2).DeckCard(u)
            game.Data.HistoricalUnitObj(his1).DeckChance(u) = game.Data.HistoricalUnitObj(his2).DeckChance(u)
        Next u
        ReDim game.Data.HistoricalUnitObj(his2).DeckCard(game.Data.HistoricalUnitObj(his2).DeckCardCounter)
        ReDim game.Data.HistoricalUnitObj(his2).DeckChance(game.Data.HistoricalUnitObj(his2).DeckCardCounter)
        For u = 0 To game.Data.HistoricalUnitObj(his2).DeckCardCounter
            game.Data.HistoricalUnitObj(his2).DeckCard(u) = h1(u)
            game.Data.HistoricalUnitObj(his2).DeckChance(u) = h2(u)
        Next u

        ' The HisVar type, value and Nato arrays are parallel and must stay aligned, so a third
        ' temporary h3 carries the extra array.
        ReDim h1(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ReDim h2(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ReDim h3(game.Data.HistoricalUnitObj(his1).HisVarCount)
        For u = 0 To game.Data.HistoricalUnitObj(his1).HisVarCount
            h1(u) = game.Data.HistoricalUnitObj(his1).HisVarType(u)
            h2(u) = game.Data.HistoricalUnitObj(his1).HisVarValue(u)
            h3(u) = game.Data.HistoricalUnitObj(his1).HisVarNato(u)
        Next u
        j = game.Data.HistoricalUnitObj(his1).HisVarCount
        game.Data.HistoricalUnitObj(his1).HisVarCount = game.Data.HistoricalUnitObj(his2).HisVarCount
        game.Data.HistoricalUnitObj(his2).HisVarCount = j
        ReDim game.Data.HistoricalUnitObj(his1).HisVarType(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his1).HisVarValue(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his1).HisVarNato(game.Data.HistoricalUnitObj(his1).HisVarCount)
        For u = 0 To game.Data.HistoricalUnitObj(his1).HisVarCount
            game.Data.HistoricalUnitObj(his1).HisVarType(u) = game.Data.HistoricalUnitObj(his2).HisVarType(u)
            game.Data.HistoricalUnitObj(his1).HisVarValue(u) = game.Data.HistoricalUnitObj(his2).HisVarValue(u)
            game.Data.HistoricalUnitObj(his1).HisVarNato(u) = game.Data.HistoricalUnitObj(his2).HisVarNato(u)
        Next u
        ReDim game.Data.HistoricalUnitObj(his2).HisVarType(game.Data.HistoricalUnitObj(his2).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his2).HisVarValue(game.Data.HistoricalUnitObj(his2).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his2).HisVarNato(game.Data.HistoricalUnitObj(his2).HisVarCount)
        For u = 0 To game.Data.HistoricalUnitObj(his2).HisVarCount
            game.Data.HistoricalUnitObj(his2).HisVarType(u) = h1(u)
            game.Data.HistoricalUnitObj(his2).HisVarValue(u) = h2(u)
            game.Data.HistoricalUnitObj(his2).HisVarNato(u) = h3(u)
        Next u

        ' RuleVar(355) decides the hand cards: 0 empties both hands (counter -1 with a one-slot
        ' array), 1 swaps them with the same three-pass pattern, and any other value leaves each
        ' hand with its original record index.
        If game.Data.RuleVar(355) = 0 Then
            game.Data.HistoricalUnitObj(his1).HandCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(his1).HandCard(0)
            game.Data.HistoricalUnitObj(his2).HandCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(his2).HandCard(0)
        ElseIf game.Data.RuleVar(355) = 1 Then
            ReDim h1(game.Data.HistoricalUnitObj(his1).HandCardCounter)
            For u = 0 To game.Data.HistoricalUnitObj(his1).HandCardCounter
                h1(u) = game.Data.HistoricalUnitObj(his1).HandCard(u)
            Next u
            j = game.Data.HistoricalUnitObj(his1).HandCardCounter
            game.Data.HistoricalUnitObj(his1).HandCardCounter = game.Data.HistoricalUnitObj(his2).HandCardCounter
            game.Data.HistoricalUnitObj(his2).HandCardCounter = j
            ReDim game.Data.HistoricalUnitObj(his1).HandCard(game.Data.HistoricalUnitObj(his1).HandCardCounter)
            For u = 0 To game.Data.HistoricalUnitObj(his1).HandCardCounter
                game.Data.HistoricalUnitObj(his1).HandCard(u) = game.Data.HistoricalUnitObj(his2).HandCard(u)
            Next u
            ReDim game.Data.HistoricalUnitObj(his2).HandCard(game.Data.HistoricalUnitObj(his2).HandCardCounter)
            For u = 0 To game.Data.HistoricalUnitObj(his2).HandCardCounter
                game.Data.HistoricalUnitObj(his2).HandCard(u) = h1(u)
            Next u
        End If

    End Sub


    ''' <summary>
    ''' Fills a historical unit record from a random row of a string list. Without OverWriteHis a
    ''' new record is appended and flagged Pool = True; with it the given record is reused and
    ''' flagged Pool = False. OverWritePool, when above -1, replaces the regime's OfficerPool list
    ''' ID. List IDs are mapped through GetStringListByID, and a -1 from it or from
    ''' GetRandomFromStringList ends the method.
    ''' </summary>
    Sub RecruitOfficer(ByVal regnr As Integer, ByVal MakePay As Boolean, Optional ByVal OverWriteHis As Integer = -1, Optional ByVal OverWritePool As Integer = -1)
        Dim u As Integer
        Dim ListID As Integer
        Dim RandID As Integer
        Dim SubListID As Integer
        Dim SubListRandID As Integer
        Dim DrawCount As Integer
        Dim AutoListRandID As Integer
        Dim REntry As Integer
        Dim ForID As Integer
        Dim HisID As Integer

        ' The RuleVar(345) fee is charged before any list lookup, so it is taken even when the
        ' method then exits for a missing list or when no row is drawn. Round 0 and MakePay =
        ' False skip it.
        If MakePay And game.Data.Round > 0 Then
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.RuleVar(345)
        End If

        ListID = game.Data.RegimeObj(regnr).OfficerPool
        If OverWritePool > -1 Then ListID = OverWritePool
        ListID = game.HandyFunctionsObj.GetStringListByID(ListID)

        If ListID = -1 Then Exit Sub

        ' RandID is a row index into the list's Data table, used with the column numbers below.
        RandID = GetRandomFromStringList(ListID)

        If RandID = -1 Then Exit Sub

        If OverWriteHis = -1 Then
            game.Data.AddHistoricalUnit()
            ' AddHistoricalUnit grows the collection, and HistoricalUnitCounter is then used as
            ' the index of the entry just added.
            HisID = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(HisID).Pool = True
        Else
            HisID = OverWriteHis
            game.Data.HistoricalUnitObj(HisID).Pool = False
        End If

        ' Columns 1 to 5 give the overdraw file, PP, staff size, combat mod and morale mod. Column
        ' 6 names the commander-file sub-list. Columns 7/8 and 9/10 give a sub-list ID and draw
        ' count for deck cards and for auto events. Columns 11 and 12 name the two name-part
        ' sub-lists, 13 is the description, and 14 to 16 fill TempVar1 to TempVar3. Val turns a
        ' non-numeric cell into 0.
        game.Data.HistoricalUnitObj(HisID).TempRegime = regnr
        game.Data.HistoricalUnitObj(HisID).OverdrawFileName = game.Data.StringListObj(ListID).Data(RandID, 1)
        game.Data.HistoricalUnitObj(HisID).PP = Val(game.Data.StringListObj(ListID).Data(RandID, 2))


        game.Data.HistoricalUnitObj(HisID).StaffSize = Val(game.Data.StringListObj(ListID).Data(RandID, 3))
        game.Data.HistoricalUnitObj(HisID).CombatMod = Val(game.Data.StringListObj(ListID).Data(RandID, 4))
        game.Data.HistoricalUnitObj(HisID).MoraleMod = Val(game.Data.StringListObj(ListID).Data(RandID, 5))
        game.Data.HistoricalUnitObj(HisID).Descript = game.Data.StringListObj(ListID).Data(RandID, 13)
        game.Data.HistoricalUnitObj(HisID).TempVar1 = Val(game.Data.StringListObj(ListID).Data(RandID, 14))
        game.Data.HistoricalUnitObj(HisID).TempVar2 = Val(game.Data.StringListObj(ListID).Data(RandID, 15))
        game.Data.HistoricalUnitObj(HisID).TempVar3 = Val(game.Data.StringListObj(ListID).Data(RandID, 16))

        ' Column 6 holds a list ID, not an index. If that list is not found, CommanderFileName
        ' keeps its current value.
        SubListID = Val(game.Data.StringListObj(ListID).Data(RandID, 6))
        SubListID = game.HandyFunctionsObj.GetStringListByID(SubListID)
        If SubListID > -1 Then
            SubListRandID = GetRandomFromStringList(SubListID)
            game.Data.HistoricalUnitObj(HisID).CommanderFileName = game.Data.StringListObj(SubListID).Data(SubListRandID, 1)
        End If

        ' Each draw picks a fresh random row from the column 7 list, so the same card can be drawn
        ' twice. A count of 3 appends three entries and grows DeckCardCounter by 3 through ReDim
        ' Preserve, while a count of 0 or less skips the loop. On a reused record, the new cards
        ' are added after those it already had. Sub-list column 1 is the card ID, converted with
        ' CInt, which throws on non-numeric text, and column 2 is the chance.
        DrawCount = Val(game.Data.StringListObj(ListID).Data(RandID, 8))
        For REntry = 1 To DrawCount
            SubListID = Val(game.Data.StringListObj(ListID).Data(RandID, 7))
            SubListID = game.HandyFunctionsObj.GetStringListByID(SubListID)
            If SubListID > -1 Then
                SubListRandID = GetRandomFromStringList(SubListID)
                game.Data.HistoricalUnitObj(HisID).DeckCardCounter = game.Data.HistoricalUnitObj(HisID).DeckCardCounter + 1
                ReDim Preserve game.Data.HistoricalUnitObj(HisID).DeckCard(game.Data.HistoricalUnitObj(HisID).DeckCardCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(HisID).DeckChance(game.Data.HistoricalUnitObj(HisID).DeckCardCounter)
                game.Data.HistoricalUnitObj(HisID).DeckCard(game.Data.HistoricalUnitObj(HisID).DeckCardCounter) = CInt(game.Data.StringListObj(SubListID).Data(SubListRandID, 1))
                game.Data.HistoricalUnitObj(HisID).DeckChance(game.Data.HistoricalUnitObj(HisID).DeckCardCounter) = Val(game.Data.StringListObj(SubListID).Data(SubListRandID, 2))
                ' Column 3 text is added to Descript after a space only if Descript does not
                ' already contain it, so repeated draws of the same row add it once.
                If InStr(game.Data.HistoricalUnitObj(HisID).Descript, game.Data.StringListObj(SubListID).Data(SubListRandID, 3)) <= 0 Then
                    game.Data.HistoricalUnitObj(HisID).Descript = game.Data.HistoricalUnitObj(HisID).Descript & " " & game.Data.StringListObj(SubListID).Data(SubListRandID, 3)
                End If
            End If
        Next REntry

        ' Auto events use the same draw-and-append pattern, with column 9 as the sub-list and
        ' column 10 as the count.
        DrawCount = Val(game.Data.StringListObj(ListID).Data(RandID, 10))
        For REntry = 1 To DrawCount
            SubListID = Val(game.Data.StringListObj(ListID).Data(RandID, 9))
            SubListID = game.HandyFunctionsObj.GetStringListByID(SubListID)
            If SubListID > -1 Then
                SubListRandID = GetRandomFromStringList(SubListID)
                game.Data.HistoricalUnitObj(HisID).AutoEventCounter = game.Data.HistoricalUnitObj(HisID).AutoEventCounter + 1
                ReDim Preserve game.Data.HistoricalUnitObj(HisID).AutoEvent(game.Data.HistoricalUnitObj(HisID).AutoEventCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(HisID).AutoChance(game.Data.HistoricalUnitObj(HisID).AutoEventCounter)
                game.Data.HistoricalUnitObj(HisID).AutoEvent(game.Data.HistoricalUnitObj(HisID).AutoEventCounter) = CInt(game.Data.StringListObj(SubListID).Data(SubListRandID, 1))
                game.Data.HistoricalUnitObj(HisID).AutoChance(game.Data.HistoricalUnitObj(HisID).AutoEventCounter) = Val(game.Data.StringListObj(SubListID).Data(SubListRandID, 2))
                If InStr(game.Data.HistoricalUnitObj(HisID).Descript, game.Data.StringListObj(SubListID).Data(SubListRandID, 3)) <= 0 Then
                    game.Data.HistoricalUnitObj(HisID).Descript = game.Data.HistoricalUnitObj(HisID).Descript & " " & game.Data.StringListObj(SubListID).Data(SubListRandID, 3)
                End If
            End If
        Next REntry


        ' Column 11 sets the name outright, and column 12 then appends a second part after a
        ' space. If only column 12's list exists, that part is appended to whatever CommanderName
        ' already held.
        SubListID = Val(game.Data.StringListObj(ListID).Data(RandID, 11))
        SubListID = game.HandyFunctionsObj.GetStringListByID(SubListID)
        If SubListID > -1 Then
            SubListRandID = GetRandomFromStringList(SubListID)
            game.Data.HistoricalUnitObj(HisID).CommanderName = game.Data.StringListObj(SubListID).Data(SubListRandID, 1)
        End If

        SubListID = Val(game.Data.StringListObj(ListID).Data(RandID, 12))
        SubListID = game.HandyFunctionsObj.GetStringListByID(SubListID)
        If SubListID > -1 Then
            SubListRandID = GetRandomFromStringList(SubListID)
            game.Data.HistoricalUnitObj(HisID).CommanderName = game.Data.HistoricalUnitObj(HisID).CommanderName & " " & game.Data.StringListObj(SubListID).Data(SubListRandID, 1)
        End If

        ' Called last, once OverdrawFileName and CommanderFileName have been set from the lists.
        game.Data.HistoricalUnitObj(HisID).LoadSprites()


    End Sub


    ''' <summary>
    ''' Resets DidMove on every unit of every regime, then walks every hex of every map, with
    ''' MapWidth and MapHeight used as inclusive upper bounds. With resetAP, regnr's AP penalty, its
    ''' three battle stack counters and its battle penalty are zeroed on each hex first. Land hexes
    ''' not owned by regnr then get APPenalty = RuleVar(4) unless their owner has relation 2 with
    ''' regnr. Sea hexes and regnr's own hexes are never given the penalty here.
    ''' </summary>
    Sub InitialAPPenalty(ByVal regnr As Integer, ByVal resetAP As Boolean)
        Dim u As Integer
        Dim h As Integer
        Dim mapnr As Integer
        Dim mhx, mhy As Integer
        Dim aid As Integer

        For u = 0 To game.Data.UnitCounter
            game.Data.UnitObj(u).DidMove = False
        Next u

        For mapnr = 0 To game.Data.MapCounter
            For mhx = 0 To game.Data.MapObj(mapnr).MapWidth
                For mhy = 0 To game.Data.MapObj(mapnr).MapHeight

                    If resetAP Then game.Data.MapObj(mapnr).HexObj(mhx, mhy).APPenalty(regnr) = 0
                    If resetAP Then game.Data.MapObj(mapnr).HexObj(mhx, mhy).BattleStack(regnr) = 0
                    If resetAP Then game.Data.MapObj(mapnr).HexObj(mhx, mhy).BattleStackAir(regnr) = 0
                    If resetAP Then game.Data.MapObj(mapnr).HexObj(mhx, mhy).BattleStackArt(regnr) = 0
                    If resetAP Then game.Data.MapObj(mapnr).HexObj(mhx, mhy).BattlePenalty(regnr) = 0
                    ' An unowned land hex (Regime -1) keeps aid = 0 and gets the penalty, while
                    ' land owned by a regime at RegimeRel 2 does not. Without resetAP, hexes that
                    ' do not qualify keep whatever APPenalty they already had.
                    If game.Data.MapObj(mapnr).HexObj(mhx, mhy).Regime <> regnr Then
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(mapnr).HexObj(mhx, mhy).LandscapeType).IsSea = False Then
                            aid = 0
                            If game.Data.MapObj(mapnr).HexObj(mhx, mhy).Regime > -1 Then
                                ' The relation is read from regnr's side, RegimeRel indexed by the
                                ' owner, so only regnr's view of the owner matters.
                                If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(mapnr).HexObj(mhx, mhy).Regime) = 2 Then aid = 1
                            End If

                            If aid = 0 Then
                                game.Data.MapObj(mapnr).HexObj(mhx, mhy).APPenalty(regnr) = game.Data.RuleVar(4)
                            End If
                        End If
                    End If

                Next mhy
            Next mhx
        Next mapnr
    End Sub


    ''' <summary>
    ''' Spends the card in hand slot cardinhandnr. The card ID is read before RemoveActionCard
    ''' changes the hand, its PPCost is taken from ResPts, and its ExecuteEvent runs through
    ''' DoCheckSpecificEvent with the card's TempVar0 and TempVar1.
    ''' </summary>
    Sub PlayCard(ByVal regnr As Integer, ByVal cardinhandnr As Integer)
        Dim ID As Object
        Dim targetID As Object

        ID = game.Data.RegimeObj(regnr).ActionCard(cardinhandnr)
        game.Data.RegimeObj(regnr).RemoveActionCard(cardinhandnr)
        game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.ActionCardObj(ID).PPCost
        ' Cards flagged UnitSelect pass the editor's currently selected unit as the event target,
        ' and all others pass -1.
        If game.Data.ActionCardObj(ID).UnitSelect Then
            targetID = game.EditObj.UnitSelected
        Else
            targetID = -1
        End If
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(ID).ExecuteEvent, game.Data.ActionCardObj(ID).TempVar0, game.Data.ActionCardObj(ID).TempVar1, -1, targetID, -1, -1, -1, -1)
    End Sub

End Class
