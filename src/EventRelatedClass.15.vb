' Event-command handlers that share one signature of four integers and a string, and each change
' game data reached through the game object. The commander handlers first resolve a
' historical-unit record, either from a unit index through UnitObj(...).Historical or from an ID
' through GetHistoricalUnitByID, and stop when that gives -1. They then edit skills, temp slots,
' text, sprites, deck cards and auto events, growing each array in step with a counter that holds
' its last used index. The string-list handlers add or remove rows and columns. The movement and
' regime handlers update ZOC, recon, hex unit lists and history, then either stop, start a
' one-unit battle or take the hex, while the SF type handlers scale a stat by a percentage.
Option Strict On
Option Explicit On

Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Unlike most commander handlers here, dat1 is a historical-unit ID resolved through
    ''' GetHistoricalUnitByID, not a unit index. The three values overwrite the stored modifiers
    ''' outright rather than adding to them.
    ''' </summary>
    Public Sub ExecChangeCommanderSkill2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        HistUnitNr = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If HistUnitNr = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(HistUnitNr).CombatMod = dat2
        game.Data.HistoricalUnitObj(HistUnitNr).MoraleMod = dat3
        game.Data.HistoricalUnitObj(HistUnitNr).StaffSize = dat4
    End Sub
    ''' <summary>
    ''' dat1 is a unit index and dat2 picks one of three temp slots that receives dat3. A dat2
    ''' outside 1 to 3 matches no branch, so nothing changes.
    ''' </summary>
    Public Sub ExecChangeCommanderTemp(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        HistUnitNr = game.Data.UnitObj(dat1).Historical
        If HistUnitNr = -1 Then Exit Sub
        If dat2 = 1 Then game.Data.HistoricalUnitObj(HistUnitNr).TempVar1 = dat3
        If dat2 = 2 Then game.Data.HistoricalUnitObj(HistUnitNr).TempVar2 = dat3
        If dat2 = 3 Then game.Data.HistoricalUnitObj(HistUnitNr).TempVar3 = dat3
    End Sub
    Public Sub ExecChangeCommanderDescript(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        HistUnitNr = game.Data.UnitObj(dat1).Historical
        If HistUnitNr = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(HistUnitNr).Descript = dat2
    End Sub
    ''' <summary>
    ''' LoadSprites runs after the file name is set, so the reloaded sprites come from the new
    ''' overlay file.
    ''' </summary>
    Public Sub ExecChangeCommanderOverlay(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        HistUnitNr = game.Data.UnitObj(dat1).Historical
        If HistUnitNr = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(HistUnitNr).OverdrawFileName = dat2
        game.Data.HistoricalUnitObj(HistUnitNr).LoadSprites()
    End Sub
    ''' <summary>
    ''' dat2 is a string-list ID. A random row gives the card ID (column 1), its chance (column 2)
    ''' and a text fragment (column 3).
    ''' </summary>
    Public Sub ExecCommanderAddDeckCard(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        HistUnitNr = game.Data.UnitObj(dat1).Historical
        If HistUnitNr = -1 Then Exit Sub
        Dim k As Integer
        k = HistUnitNr

        Dim a As Integer
        Dim ListNr As Integer
        Dim AddNr As Integer
        Dim Rand As Integer
        ListNr = game.HandyFunctionsObj.GetStringListByID(dat2)
        If ListNr > -1 Then
            ' Makes up to 100 random draws. A draw whose card ID is already in the deck is
            ' discarded and retried; the first new one is appended and a is set to 200 to end the
            ' loop. If every draw is a duplicate, nothing is added.
            a = 0
            Do
                a = a + 1
                Rand = game.ProcessingObj.GetRandomFromStringList(ListNr)
                AddNr = 1
                ' DeckCardCounter is the last used index, so -1 means an empty deck and this loop
                ' runs zero times, letting the first draw always qualify.
                For i = 0 To game.Data.HistoricalUnitObj(k).DeckCardCounter
                    If game.Data.HistoricalUnitObj(k).DeckCard(i) = CInt(game.Data.StringListObj(ListNr).Data(Rand, 1)) Then AddNr = 0
                Next
                If AddNr = 1 Then
                    a = 200
                    ' The counter is raised first and both arrays are resized to it, keeping
                    ' DeckCard and DeckChance parallel and the same length.
                    game.Data.HistoricalUnitObj(k).DeckCardCounter += 1
                    ReDim Preserve game.Data.HistoricalUnitObj(k).DeckCard(game.Data.HistoricalUnitObj(k).DeckCardCounter)
                    ReDim Preserve game.Data.HistoricalUnitObj(k).DeckChance(game.Data.HistoricalUnitObj(k).DeckCardCounter)
                    game.Data.HistoricalUnitObj(k).DeckCard(game.Data.HistoricalUnitObj(k).DeckCardCounter) = CInt(game.Data.StringListObj(ListNr).Data(Rand, 1))
                    ' Val turns non-numeric text into 0, so a malformed chance cell gives a chance
                    ' of 0 instead of an exception.
                    game.Data.HistoricalUnitObj(k).DeckChance(game.Data.HistoricalUnitObj(k).DeckCardCounter) = CInt(Val(game.Data.StringListObj(ListNr).Data(Rand, 2)))
                    ' The text fragment is appended only when Descript does not already contain
                    ' it, so repeated adds do not duplicate it.
                    If InStr(game.Data.HistoricalUnitObj(k).Descript, game.Data.StringListObj(ListNr).Data(Rand, 3)) <= 0 Then
                        game.Data.HistoricalUnitObj(k).Descript += " " + game.Data.StringListObj(ListNr).Data(Rand, 3)
                    End If
                End If
            Loop Until a >= 100
        End If
    End Sub
    ''' <summary>
    ''' When dat1 is -1 or lower, the commander comes from the historical ID in dat2. dat3 is the
    ''' card and dat4 its chance. There is no duplicate check here, so the same card can be appended
    ''' more than once.
    ''' </summary>
    Public Sub ExecCommanderAddDeckCard2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        If dat1 > -1 Then
            HistUnitNr = game.Data.UnitObj(dat1).Historical
        Else
            HistUnitNr = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
        End If
        If HistUnitNr = -1 Then Exit Sub
        Dim c As Integer
        c = HistUnitNr
        game.Data.HistoricalUnitObj(c).DeckCardCounter += 1
        ReDim Preserve game.Data.HistoricalUnitObj(c).DeckCard(game.Data.HistoricalUnitObj(c).DeckCardCounter)
        ReDim Preserve game.Data.HistoricalUnitObj(c).DeckChance(game.Data.HistoricalUnitObj(c).DeckCardCounter)
        game.Data.HistoricalUnitObj(c).DeckCard(game.Data.HistoricalUnitObj(c).DeckCardCounter) = dat3
        game.Data.HistoricalUnitObj(c).DeckChance(game.Data.HistoricalUnitObj(c).DeckCardCounter) = dat4
    End Sub
    ''' <summary>
    ''' dat1 is a historical ID. Each flag set to 1 empties one group: dat2 the hand, dat3 the deck,
    ''' dat4 the auto events plus the three modifiers.
    ''' </summary>
    Public Sub ExecClearCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        HistUnitNr = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If HistUnitNr = -1 Then Exit Sub
        Dim k As Integer
        k = HistUnitNr

        If dat2 = 1 Then
            ' A counter of -1 marks the list as empty, while ReDim to index 0 still leaves one
            ' slot allocated. Later appends raise the counter to 0 and overwrite that slot.
            game.Data.HistoricalUnitObj(k).HandCardCounter = -1
            ReDim Preserve game.Data.HistoricalUnitObj(k).HandCard(0)
        End If
        If dat3 = 1 Then
            game.Data.HistoricalUnitObj(k).DeckCardCounter = -1
            ReDim Preserve game.Data.HistoricalUnitObj(k).DeckCard(0)
            ReDim Preserve game.Data.HistoricalUnitObj(k).DeckChance(0)
        End If
        If dat4 = 1 Then
            game.Data.HistoricalUnitObj(k).AutoEventCounter = -1
            ReDim Preserve game.Data.HistoricalUnitObj(k).AutoEvent(0)
            ReDim Preserve game.Data.HistoricalUnitObj(k).AutoChance(0)
            game.Data.HistoricalUnitObj(k).CombatMod = 0
            game.Data.HistoricalUnitObj(k).MoraleMod = 0
            game.Data.HistoricalUnitObj(k).StaffSize = 0
        End If

    End Sub
    ''' <summary>
    ''' Same draw-and-retry scheme as ExecCommanderAddDeckCard, up to 100 draws, but filling
    ''' AutoEvent and AutoChance. The ID and chance come from columns 1 and 2, and column 3 text is
    ''' added to Descript when it is absent.
    ''' </summary>
    Public Sub ExecCommanderAddAutoEvent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        HistUnitNr = game.Data.UnitObj(dat1).Historical
        If HistUnitNr = -1 Then Exit Sub
        Dim k As Integer
        k = HistUnitNr

        Dim ListNr As Integer
        Dim a As Integer
        Dim Rand As Integer
        Dim AddNr As Integer
        ListNr = game.HandyFunctionsObj.GetStringListByID(dat2)
        If ListNr > -1 Then
            a = 0
            Do
                a = a + 1
                Rand = game.ProcessingObj.GetRandomFromStringList(ListNr)
                AddNr = 1
                For i = 0 To game.Data.HistoricalUnitObj(k).AutoEventCounter
                    If game.Data.HistoricalUnitObj(k).AutoEvent(i) = CInt(game.Data.StringListObj(ListNr).Data(Rand, 1)) Then AddNr = 0
                Next
                If AddNr = 1 Then
                    a = 200

                    game.Data.HistoricalUnitObj(k).AutoEventCounter += 1
                    ReDim Preserve game.Data.HistoricalUnitObj(k).AutoEvent(game.Data.HistoricalUnitObj(k).AutoEventCounter)
                    ReDim Preserve game.Data.HistoricalUnitObj(k).AutoChance(game.Data.HistoricalUnitObj(k).AutoEventCounter)
                    game.Data.HistoricalUnitObj(k).AutoEvent(game.Data.HistoricalUnitObj(k).AutoEventCounter) = CInt(game.Data.StringListObj(ListNr).Data(Rand, 1))
                    game.Data.HistoricalUnitObj(k).AutoChance(game.Data.HistoricalUnitObj(k).AutoEventCounter) = CInt(Val(game.Data.StringListObj(ListNr).Data(Rand, 2)))
                    If InStr(game.Data.HistoricalUnitObj(k).Descript, game.Data.StringListObj(ListNr).Data(Rand, 3)) <= 0 Then
                        game.Data.HistoricalUnitObj(k).Descript += " " + game.Data.StringListObj(ListNr).Data(Rand, 3)
                    End If
                End If
            Loop Until a >= 100
        End If
    End Sub
    ''' <summary>
    ''' Appends auto event dat2 with chance dat3 directly, with no duplicate check. Both arrays are
    ''' resized to the new counter so they stay parallel.
    ''' </summary>
    Public Sub ExecCommanderAddAutoEvent2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistUnitNr As Integer
        HistUnitNr = game.Data.UnitObj(dat1).Historical
        If HistUnitNr = -1 Then Exit Sub
        Dim c As Integer
        c = HistUnitNr
        game.Data.HistoricalUnitObj(c).AutoEventCounter += 1
        ReDim Preserve game.Data.HistoricalUnitObj(c).AutoEvent(game.Data.HistoricalUnitObj(c).AutoEventCounter)
        ReDim Preserve game.Data.HistoricalUnitObj(c).AutoChance(game.Data.HistoricalUnitObj(c).AutoEventCounter)
        game.Data.HistoricalUnitObj(c).AutoEvent(game.Data.HistoricalUnitObj(c).AutoEventCounter) = dat2
        game.Data.HistoricalUnitObj(c).AutoChance(game.Data.HistoricalUnitObj(c).AutoEventCounter) = dat3
    End Sub
    ''' <summary>
    ''' The new list is addressed at StringListCounter after AddStringList, and the code treats that
    ''' index as the list just created. dat1 rows and dat2 columns are appended; zero or negative
    ''' counts add none.
    ''' </summary>
    Public Sub ExecAddStringList(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.AddStringList()
        Do While dat1 > 0
            dat1 -= 1
            ' The current Length is passed as the position, so each row goes after the existing
            ' ones.
            game.Data.StringListObj(game.Data.StringListCounter).AddRow(game.Data.StringListObj(game.Data.StringListCounter).Length)
        Loop
        Do While dat2 > 0
            dat2 -= 1
            game.Data.StringListObj(game.Data.StringListCounter).AddCol(game.Data.StringListObj(game.Data.StringListCounter).Width, "New Col")
        Loop
    End Sub
    ''' <summary>
    ''' Same as ExecAddStringList but grows an existing list found by ID in dat1, adding dat2 rows
    ''' and dat3 columns. The handler stops when the ID does not resolve.
    ''' </summary>
    Public Sub ExecAddStringListCells(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim ListNr As Integer
        ListNr = game.HandyFunctionsObj.GetStringListByID(dat1)
        If ListNr = -1 Then Exit Sub
        Do While dat2 > 0
            dat2 -= 1
            game.Data.StringListObj(ListNr).AddRow(game.Data.StringListObj(ListNr).Length)
        Loop
        Do While dat3 > 0
            dat3 -= 1
            game.Data.StringListObj(ListNr).AddCol(game.Data.StringListObj(ListNr).Width, "New Col")
        Loop
    End Sub
    ''' <summary>
    ''' dat2 is a row position checked against 0 and Length before RemoveRow.
    ''' </summary>
    Public Sub ExecRemoveStringListRow(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim ListNr As Integer
        ListNr = game.HandyFunctionsObj.GetStringListByID(dat1)
        If ListNr = -1 Then Exit Sub
        If dat2 < 0 Or dat2 > game.Data.StringListObj(ListNr).Length Then Exit Sub
        game.Data.StringListObj(ListNr).RemoveRow(dat2)
    End Sub
    ''' <summary>
    ''' dat2 is a column position checked against 0 and Width before RemoveCol.
    ''' </summary>
    Public Sub ExecRemoveStringListCol(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim ListNr As Integer
        ListNr = game.HandyFunctionsObj.GetStringListByID(dat1)
        If ListNr = -1 Then Exit Sub
        If dat2 < 0 Or dat2 > game.Data.StringListObj(ListNr).Width Then Exit Sub
        game.Data.StringListObj(ListNr).RemoveCol(dat2)
    End Sub
    ''' <summary>
    ''' The parameters are a regime, hex coordinates and a power value. The AI defense matrix is
    ''' created on first use, sized to map 0, so the write below always has a target.
    ''' </summary>
    Public Sub ExecChangeAIDefense(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal pow As Integer, ByVal datastring As String)
        If IsNothing(game.Data.RegimeObj(reg).AIDefense(0)) Then
            game.Data.RegimeObj(reg).AIDefense(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If
        game.Data.RegimeObj(reg).AIDefense(0).Value(x, y) = pow
    End Sub
    ''' <summary>
    ''' dat2 may be negative. A result below zero is clamped to 0. For example, Xp 30 with dat2 -50
    ''' gives -20, which becomes 0.
    ''' </summary>
    Public Sub ExecGiveCommanderXP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim HistNr As Integer
        HistNr = game.Data.UnitObj(dat1).Historical
        If HistNr = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(HistNr).Xp += dat2
        If 0 > game.Data.HistoricalUnitObj(HistNr).Xp Then
            game.Data.HistoricalUnitObj(HistNr).Xp = 0
        End If
    End Sub
    ''' <summary>
    ''' Delegates to RecruitOfficer, passing dat1 and dat2 in the first and last positions and the
    ''' fixed False and -1 between them.
    ''' </summary>
    Public Sub ExecCreateCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.ProcessingObj.RecruitOfficer(dat1, False, -1, dat2)
    End Sub
    ''' <summary>
    ''' dat1 is a unit index. The unit is placed on game.EditObj.EventMap at dat2,dat3.
    ''' </summary>
    Public Sub ExecMoveUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'dat2 = new x coordinate
        'dat3 = new y coordinate

        Dim g As Integer 'old regime number
        Dim TempX As Integer
        Dim TempY As Integer
        Dim BattleCor As Coordinate
        Dim RegimeOnly As Boolean
        RegimeOnly = False

        TempX = dat2
        TempY = dat3
        ' The regime is read before any change. It drives the ZOC update, the ownership check and
        ' any battle or capture below.
        g = game.Data.UnitObj(dat1).Regime
        ' The ZOC and recon update gets the old X, Y and Map and the new target, so it must run
        ' before the unit's position fields are overwritten.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(dat1).X, game.Data.UnitObj(dat1).Y, game.Data.UnitObj(dat1).Map, TempX, TempY, game.EditObj.EventMap, g, dat1, False, False, True, 0)
        ' The unit is taken off the hex list and its history entry is logged while X and Y still
        ' hold the old position. The unit is then added to the new hex's list and its fields are
        ' updated.
        game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(dat1).X, game.Data.UnitObj(dat1).Y).RemoveUnitFromList(dat1)
        game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(dat1).X, game.Data.UnitObj(dat1).Y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is removed from hex", -1)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).AddUnitToList(dat1)
        game.Data.UnitObj(dat1).X = TempX
        game.Data.UnitObj(dat1).Y = TempY
        game.Data.UnitObj(dat1).Map = game.EditObj.EventMap
        ' RegimeRel is indexed only when the hex has an owner, since an unowned hex holds -1. A
        ' relation value of 2 sets RegimeOnly.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime > -1 Then
            If game.Data.RegimeObj(g).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime) = 2 Then
                RegimeOnly = True
            End If
        End If
        ' Arriving on an own hex, or on one whose owner has relation 2, ends the move with no
        ' battle and no change of owner.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime = g Or RegimeOnly Then Exit Sub
        ' With visible enemy units in the hex, a fresh CombatClass fights a battle that includes
        ' only this unit. Otherwise the hex is taken over.
        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(TempX, TempY, game.EditObj.EventMap, g, True, False, False) Then
            game.TempCombat = New CombatClass(game)
            BattleCor = New Coordinate
            BattleCor.x = TempX
            BattleCor.y = TempY
            game.EditObj.TempUnitList = New UnitList()
            game.EditObj.TempUnitList.add(dat1, -1)
            game.TempCombat.Init(BattleCor, 1, game.EditObj.TempUnitList, 31)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
        Else
            ' Only non-sea hexes change owner. StepNr still advances and the arrival is logged
            ' either way.
            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).LandscapeType).IsSea Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime = g
            End If
            game.Data.StepNr += 1
            game.HandyFunctionsObj.HistoryAddHex(TempX, TempY, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is moved to this hex", -1)
        End If
    End Sub
    ''' <summary>
    ''' his and dat4 are historical IDs converted to indexes; -1 disables a criterion. A unit
    ''' matches when it belongs to either historical record and has PreDef -1, or when its HQ unit
    ''' belongs to dat4. That way a commander and every unit under that HQ move together. The HQ
    ''' test does not check PreDef.
    ''' </summary>
    Public Sub ExecMoveHistoricalUnit(ByVal his As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'dat2 = new x coordinate
        'dat3 = new y coordinate

        Dim g As Integer 'old regime number
        Dim TempX As Integer
        Dim TempY As Integer
        Dim BattleCor As Coordinate
        Dim RegimeOnly As Boolean
        RegimeOnly = False
        TempX = dat2
        TempY = dat3
        Dim Match As Integer
        If his > -1 Then his = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        If dat4 > -1 Then dat4 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat4)
        For k = 0 To game.Data.UnitCounter
            Match = 0
            ' RegimeOnly is reset for each unit, so one unit's relation result does not carry over
            ' to the next.
            RegimeOnly = False
            If game.Data.UnitObj(k).Historical = his And his > -1 And game.Data.UnitObj(k).PreDef = -1 Then
                Match = 1
            End If
            If game.Data.UnitObj(k).Historical = dat4 And dat4 > -1 And game.Data.UnitObj(k).PreDef = -1 Then
                Match = 1
            End If
            If game.Data.UnitObj(k).HQ > -1 And dat4 > -1 Then
                If game.Data.UnitObj(game.Data.UnitObj(k).HQ).Historical = dat4 Then
                    Match = 1
                End If
            End If

            If Match = 1 Then
                Dim j As Integer
                j = k

                ' Each matching unit goes through the same steps as ExecMoveUnit, in the same
                ' order: ZOC update from the old spot, unlink, log, relink, then set the position
                ' fields.
                g = game.Data.UnitObj(j).Regime
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, game.Data.UnitObj(j).Map, TempX, TempY, game.EditObj.EventMap, g, j, False, False, True, 0)
                game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y).RemoveUnitFromList(j)
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is removed from hex", -1)
                game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).AddUnitToList(j)
                game.Data.UnitObj(j).X = TempX
                game.Data.UnitObj(j).Y = TempY
                game.Data.UnitObj(j).Map = game.EditObj.EventMap
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime > -1 Then
                    If game.Data.RegimeObj(g).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime) = 2 Then
                        RegimeOnly = True
                    End If
                End If
                ' Continue For takes the place of ExecMoveUnit's Exit Sub, so the remaining units
                ' are still moved after one lands on friendly or relation-2 ground.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime = g Or RegimeOnly Then Continue For
                ' Each unit that meets visible enemies gets its own new CombatClass and its own
                ' one-unit battle, so a group can trigger several battles in the same hex.
                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(TempX, TempY, game.EditObj.EventMap, g, True, False, False) Then
                    game.TempCombat = New CombatClass(game)
                    BattleCor = New Coordinate
                    BattleCor.x = TempX
                    BattleCor.y = TempY
                    game.EditObj.TempUnitList = New UnitList()
                    game.EditObj.TempUnitList.add(j, -1)
                    game.TempCombat.Init(BattleCor, 1, game.EditObj.TempUnitList, 31)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                Else
                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).LandscapeType).IsSea Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime = g
                    End If
                    game.Data.StepNr += 1
                    game.HandyFunctionsObj.HistoryAddHex(TempX, TempY, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is moved to this hex", -1)
                End If
            End If
        Next k
    End Sub
    ''' <summary>
    ''' The unit stays in place and switches to regime dat2. The hex it stands on is then judged as
    ''' if the unit had just arrived under its new owner.
    ''' </summary>
    Public Sub ExecChangeUnitRegime(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim g As Integer 'old regime number
        Dim TempX As Integer
        Dim TempY As Integer
        Dim BattleCor As Coordinate
        Dim RegimeOnly As Boolean
        RegimeOnly = False
        TempX = game.Data.UnitObj(dat1).X
        TempY = game.Data.UnitObj(dat1).Y
        g = game.Data.UnitObj(dat1).Regime
        ' The unit's ZOC points are removed under the old regime before Regime is overwritten,
        ' because the removal needs g to still hold the old regime.
        game.HandyFunctionsObj.RemoveZOCPts(game.Data.UnitObj(dat1).X, game.Data.UnitObj(dat1).Y, game.Data.UnitObj(dat1).Map, game.HandyFunctionsObj.GetUnitZOC(dat1), g)
        game.Data.UnitObj(dat1).Regime = dat2
        g = dat2
        ' An origin of -1,-1,-1 means there is no source hex to clear. ZOC and recon are set at
        ' the current position for the new regime only.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, TempX, TempY, game.Data.UnitObj(dat1).Map, dat2, dat1, False, False, True, 0)
        ' From here g is the new regime, so the owner check, battle and capture all use the new
        ' side. For example, a unit turned against the hex owner fights there if enemies are
        ' visible.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime > -1 Then
            If game.Data.RegimeObj(g).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime) = 2 Then
                RegimeOnly = True
            End If
        End If
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime = g Or RegimeOnly Then Exit Sub
        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(TempX, TempY, game.EditObj.EventMap, g, True, False, False) Then
            game.TempCombat = New CombatClass(game)
            BattleCor = New Coordinate
            BattleCor.x = TempX
            BattleCor.y = TempY
            game.EditObj.TempUnitList = New UnitList()
            game.EditObj.TempUnitList.add(dat1, -1)
            game.TempCombat.Init(BattleCor, 1, game.EditObj.TempUnitList, 31)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
        Else
            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).LandscapeType).IsSea Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(TempX, TempY).Regime = g
            End If
            game.Data.StepNr += 1
            game.HandyFunctionsObj.HistoryAddHex(TempX, TempY, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit changes regime", -1)
        End If
    End Sub
    ''' <summary>
    ''' Writes the cost for one pair of landscape type and unit group directly, with no range checks
    ''' on the indexes.
    ''' </summary>
    Public Sub ExecChangeLandscapeMovementCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'dat1 = LandscapeType number
        'dat2 = UnitGroup number
        'dat3 = new movement cost
        game.Data.LandscapeTypeObj(dat1).MoveCost(dat2) = dat3
    End Sub
    ''' <summary>
    ''' dat1 picks one SF type or -1 for all, and dat2 filters by unit group or -1 for any. dat3 is
    ''' a percentage applied to DefPower. For example, 40 with dat3 150 gives 60.
    ''' </summary>
    Public Sub ExecModifyHitPoints(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim top As Integer
        Dim bottom As Integer
        bottom = 0
        top = game.Data.SFTypeCounter
        For i = bottom To top
            If i = dat1 Or dat1 = -1 Then
                If dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2 Then
                    ' dat3 / 100 is floating-point division. Convert.ToInt32 rounds halves to
                    ' even, so 25 at 50 percent gives 12, not 13. Repeated events compound on the
                    ' already scaled value.
                    game.Data.SFTypeObj(i).DefPower = Convert.ToInt32(game.Data.SFTypeObj(i).DefPower * (dat3 / 100))
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Same selection and percentage scaling as ExecModifyHitPoints, applied to AirAPRule. For
    ''' example, 10 with dat3 250 gives 25.
    ''' </summary>
    Public Sub ExecModifyAirOverrule(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim top As Integer
        Dim bottom As Integer
        bottom = 0
        top = game.Data.SFTypeCounter
        For i = bottom To top
            If i = dat1 Or dat1 = -1 Then
                If dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2 Then
                    game.Data.SFTypeObj(i).AirAPRule = Convert.ToInt32(game.Data.SFTypeObj(i).AirAPRule * (dat3 / 100))
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Same selection and percentage scaling, applied to EntrenchPower. A dat3 of 0 sets the value
    ''' to 0 for every selected type, and a later percentage change cannot bring it back.
    ''' </summary>
    Public Sub ExecModifyEntrenchment(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim top As Integer
        Dim bottom As Integer
        bottom = 0
        top = game.Data.SFTypeCounter
        For i = bottom To top
            If i = dat1 Or dat1 = -1 Then
                If dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2 Then
                    game.Data.SFTypeObj(i).EntrenchPower = Convert.ToInt32(game.Data.SFTypeObj(i).EntrenchPower * (dat3 / 100))
                End If
            End If
        Next i
    End Sub

End Class
