''' <summary>
''' The order bar of the play screen (refresh code 44), one row of buttons:
''' - the orders MapWindowClass carries out on the next map click by EditObj.OrderType: MOVE (1)
'''   moves the selected unit, GROUP (48) every unit of its regime that shares its Historical, and
'''   CANCEL drops the order;
''' - ATTACK (order 2 while the target is chosen): the selected unit becomes the attacker
'''   (EditObj.TempUnitList); a map click on a hex with units at war within the reach of its kind
'''   of attack makes it the target (TargetX/Y/Map) and the unit panel shows the combat view; the
'''   button, now STRIKE, sets the order type of that kind (TargetOrder) and starts the battle
'''   countdown that MapWindowClass's timer turns into the battle;
''' - the bottom panels PlayScreenClass swaps in by command type 2 (a swap is the remove (1, 5)
'''   followed by the add (2, code)), and MINIMAP / MAP, which swaps the map slot ((1, 3) with
'''   (2, 53) or (2, 12)) and takes the side columns away (1, 2) or back (2, 18) with it;
''' - SUPPLY, which switches the map's supply layer on for the selected unit and off again;
''' - RESRCH, which opens the research screen (screen 8 under order 23);
''' - NEXT / PREV, which select the next or previous unit of the regime on turn that has not
'''   moved (NextUnit, NextUnit2);
''' - END TURN, which hands the turn to the game loop (screen 4).
''' </summary>
Public Class OrderWindowClass
    Inherits WindowClass
    Dim w As Integer
    Dim h As Integer
    Dim MoveId, GroupId, AttackId, CancelId, MapSlotId, EndTurnId, NextId, PrevId As Integer
    ''' <summary>
    ''' The panel buttons: the command type 2 code each swaps in, its label, its tooltip and its
    ''' sub part id.
    ''' </summary>
    Dim PanelCode(13) As Integer
    Dim PanelName(13) As String
    Dim PanelText(13) As String
    Dim PanelId(13) As Integer
    Dim PanelCounter As Integer
    ''' <summary>
    ''' The code of the bottom panel showing now, and of the window in the map slot (12 the map,
    ''' 53 the big minimap, 52 the production flap).
    ''' </summary>
    Dim CurrentPanel As Integer
    Dim MapSlot As Integer
    Dim SupplyId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 40, -1, tGame.MARCBOTBAR, False, 0, True, "", True, Nothing, -1, -1, False)
        w = tGame.ScreenWidth
        h = 40
        PanelCounter = -1
        AddPanel(20, "UNIT", "Unit panel: the selected unit in detail.")
        AddPanel(25, "PROD", "Production panel. Click one of your locations on the map to see its production.")
        AddPanel(48, "BUILD", "Build panel.")
        AddPanel(28, "NEW", "New unit panel.")
        AddPanel(59, "NEW 2", "Second new unit panel.")
        AddPanel(30, "TRANSF", "Transfer panel.")
        AddPanel(61, "OFFIC", "Officer pool panel.")
        AddPanel(63, "MODEL", "Change model panel.")
        AddPanel(51, "AIRSUP", "Air supply panel.")
        AddPanel(35, "STRAT", "Strategic transfer panel.")
        AddPanel(45, "PREFS", "Preferences panel.")
        AddPanel(37, "RESRCH", "Research: buy new research fields.")
        AddPanel(65, "DESIGN", "Troop type design panel.")
        AddPanel(39, "DIPLO", "Diplomacy panel.")
        ' The play screen is built with the bottom panel that CameFrom selects (it resets CameFrom
        ' after this bar is made), and with the production flap in the map slot under ProdFlap.
        If game.EditObj.CameFrom = 25 Or game.EditObj.CameFrom = 65 Or game.EditObj.CameFrom = 45 Then
            CurrentPanel = game.EditObj.CameFrom
        Else
            CurrentPanel = 20
        End If
        MapSlot = 12
        If game.EditObj.CameFrom = 25 And game.EditObj.ProdFlap Then MapSlot = 52
        DoStuff()
    End Sub

    Private Sub AddPanel(ByVal code As Integer, ByVal name As String, ByVal text As String)
        PanelCounter += 1
        PanelCode(PanelCounter) = code
        PanelName(PanelCounter) = name
        PanelText(PanelCounter) = text
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    ''' <summary>
    ''' The MOVE, GROUP and ATTACK orders are open to a unit of the regime on turn in play (MOVE
    ''' and GROUP to one that CanUnitMove, GROUP to one with a Historical); the button of the
    ''' running order and of the showing panel is lit. The map's click refreshes this bar (44), which is when an attack takes its target.
    ''' </summary>
    Public Sub DoStuff()
        Dim g As Graphics
        Dim x, unr As Integer
        Dim own, canmove, cangroup As Boolean
        Dim s As String

        If MoveId > 0 Then RemoveSubPart(MoveId)
        If GroupId > 0 Then RemoveSubPart(GroupId)
        If AttackId > 0 Then RemoveSubPart(AttackId)
        If CancelId > 0 Then RemoveSubPart(CancelId)
        If MapSlotId > 0 Then RemoveSubPart(MapSlotId)
        If SupplyId > 0 Then RemoveSubPart(SupplyId)
        If EndTurnId > 0 Then RemoveSubPart(EndTurnId)
        If NextId > 0 Then RemoveSubPart(NextId)
        If PrevId > 0 Then RemoveSubPart(PrevId)
        For i As Integer = 0 To PanelCounter
            If PanelId(i) > 0 Then RemoveSubPart(PanelId(i))
        Next
        ClearMouse()
        NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlockGradient2(g, 0, 0, w - 1, h - 1, game.BradatroCol1, game.BradatroCol2)
        g.Dispose()

        unr = game.EditObj.UnitSelected
        own = False
        canmove = False
        cangroup = False
        If unr > -1 And game.Data.Round > 0 Then
            If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).X > -1 Then
                own = True
                canmove = game.HandyFunctionsObj.CanUnitMove(unr)
                If canmove And game.Data.UnitObj(unr).Historical > -1 Then cangroup = True
            End If
        End If

        x = 3
        MoveId = AddSubPart(New TextButtonPartClass("MOVE", 48, "Move the selected unit: click a hex within reach.", OwnBitmap, x, 5, Not canmove, game.EditObj.OrderType = 1, 30, 10), x, 5, 48, 30, 1)
        x += 50
        GroupId = AddSubPart(New TextButtonPartClass("GROUP", 48, "Move every unit of the selected unit's group: click a hex.", OwnBitmap, x, 5, Not cangroup, game.EditObj.OrderType = 48, 30, 10), x, 5, 48, 30, 1)
        x += 50
        If game.EditObj.OrderType = 2 Then
            ' The map's click on a hex the attacker may attack makes it the target, which the unit
            ' panel's combat view (2) then shows with the attackers.
            game.EditObj.TargetX = -1
            If TargetOrder(game.SelectX, game.SelectY, game.EditObj.MapSelected) > 0 Then
                game.EditObj.TargetX = game.SelectX
                game.EditObj.TargetY = game.SelectY
                game.EditObj.TargetMap = game.EditObj.MapSelected
                game.EditObj.SetViewMode = 2
            ElseIf game.EditObj.SetViewMode = 2 Then
                game.EditObj.SetViewMode = 0
            End If
        End If
        If (game.EditObj.OrderType = 2 And game.EditObj.TargetX > -1) Or game.EditObj.BattleTimerActive Then
            AttackId = AddSubPart(New TextButtonPartClass("STRIKE", 48, "Attack the chosen hex.", OwnBitmap, x, 5, game.EditObj.BattleTimerActive, True, 30, 10), x, 5, 48, 30, 1)
        Else
            AttackId = AddSubPart(New TextButtonPartClass("ATTACK", 48, "Attack with the selected unit: click an enemy hex in reach, then STRIKE.", OwnBitmap, x, 5, Not own And Not game.EditObj.OrderType = 2, game.EditObj.OrderType = 2, 30, 10), x, 5, 48, 30, 1)
        End If
        x += 50
        CancelId = AddSubPart(New TextButtonPartClass("CANCEL", 48, "Cancel the current order.", OwnBitmap, x, 5, game.EditObj.OrderType = 0, False, 30, 10), x, 5, 48, 30, 1)
        x += 53
        For i As Integer = 0 To PanelCounter
            PanelId(i) = AddSubPart(New TextButtonPartClass(PanelName(i), 42, PanelText(i), OwnBitmap, x, 5, False, CurrentPanel = PanelCode(i), 30, 9), x, 5, 42, 30, 1)
            x += 43
        Next
        If MapSlot = 53 Then
            s = "MAP"
        Else
            s = "MINIMAP"
        End If
        MapSlotId = AddSubPart(New TextButtonPartClass(s, 56, "Switch between the map and the big minimap. A click on the minimap centres the map there.", OwnBitmap, x, 5, False, MapSlot = 53, 30, 10), x, 5, 56, 30, 1)
        x += 58
        SupplyId = AddSubPart(New TextButtonPartClass("SUPPLY", 44, "Switch the supply layer of the selected unit: a hex's AP distance to its supply, a right click traces the path.", OwnBitmap, x, 5, Not own And Not game.EditObj.LayerSupplyOn, game.EditObj.LayerSupplyOn, 30, 10), x, 5, 44, 30, 1)
        x += 46
        NextId = AddSubPart(New TextButtonPartClass("NEXT", 34, "Select the next unit that has not moved.", OwnBitmap, x, 5, False, False, 14, 10), x, 5, 34, 14, 1)
        PrevId = AddSubPart(New TextButtonPartClass("PREV", 34, "Select the previous unit that has not moved.", OwnBitmap, x, 21, False, False, 14, 10), x, 21, 34, 14, 1)
        x = w - 70
        EndTurnId = AddSubPart(New TextButtonPartClass("END TURN", 67, "End your turn and hand it to the next regime.", OwnBitmap, x, 5, False, False, 30, 11), x, 5, 67, 30, 1)
    End Sub

    ''' <summary>
    ''' The order type of the attack the first attacker may make on a hex that holds a unit of a
    ''' regime at war with the regime on turn (RegimeRel 0), as CombatClass takes its defenders;
    ''' 0 for none. The kind and its reach are the rule checks': an air strike (14) for a unit with
    ''' air troops; for one with ships a sea artillery (13) or else a sea attack (12); otherwise
    ''' an artillery (11) or else a land attack (2).
    ''' </summary>
    Private Function TargetOrder(ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer) As Integer
        Dim unr, reg, kind As Integer
        Dim c As Coordinate
        If tx < 0 Or ty < 0 Or game.EditObj.TempUnitList.counter < 0 Then Return 0
        unr = game.EditObj.TempUnitList.unr(0)
        c.x = tx : c.y = ty : c.map = tmap : c.onmap = True
        If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) Then
            If game.HandyFunctionsObj.CanDoAirStrike(unr, c) Then kind = 14
        ElseIf game.HandyFunctionsObj.HasUnitNavySF(unr) Then
            If game.HandyFunctionsObj.CanDoSeaAttack(unr, c) Then kind = 12
            If game.HandyFunctionsObj.CanDoSeaArtAttack(unr, c) Then kind = 13
        Else
            If game.HandyFunctionsObj.CanDoLandAttack(unr, c) Then kind = 2
            If game.HandyFunctionsObj.CanDoArtAttack(unr, c, False) Then kind = 11
        End If
        If kind = 0 Then Return 0
        For i As Integer = 0 To game.Data.MapObj(tmap).HexObj(tx, ty).UnitCounter
            reg = game.Data.UnitObj(game.Data.MapObj(tmap).HexObj(tx, ty).UnitList(i)).Regime
            If reg > -1 And reg <> game.Data.Turn Then
                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(reg) = 0 Then Return kind
            End If
        Next
        Return 0
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim id, unr As Integer

        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    id = SubPartID(i)
                    unr = game.EditObj.UnitSelected
                    If id = MoveId Or id = GroupId Then
                        If unr = -1 Or game.Data.Round = 0 Then Return ret
                        If Not game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.UnitObj(unr).X = -1 Then Return ret
                        If id = GroupId And game.Data.UnitObj(unr).Historical = -1 Then Return ret
                        If Not game.HandyFunctionsObj.CanUnitMove(unr) Then Return ret
                        ' The reachable hexes and their AP costs go into EditObj.TempValue, where the
                        ' map shows them and reads them on the click that carries out the order. A
                        ' group shows the hexes its members all reach (MakeMovePredictionGroup); the
                        ' map makes each member's own prediction on that click.
                        game.EditObj.OrderUnit = unr
                        game.EditObj.OrderX = game.Data.UnitObj(unr).X
                        game.EditObj.OrderY = game.Data.UnitObj(unr).Y
                        game.EditObj.OrderMap = game.Data.UnitObj(unr).Map
                        If id = GroupId Then
                            game.HandyFunctionsObj.MakeMovePredictionGroup(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
                        Else
                            game.HandyFunctionsObj.MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
                        End If
                        game.EditObj.TempCoordList = New CoordList
                        If id = MoveId Then
                            game.EditObj.OrderType = 1
                        Else
                            game.EditObj.OrderType = 48
                        End If
                        DoStuff()
                        ret.AddCommand(4, 12)
                        ret.AddCommand(4, 18)
                        ret.AddCommand(4, 20)
                        ret.AddCommand(4, 29)
                        ret.SetFlag(True)
                        Return ret
                    End If
                    If id = AttackId Then
                        If game.EditObj.OrderType = 2 Or game.EditObj.BattleTimerActive Then
                            ' STRIKE: the countdown runs on the map's timer, which then fights the
                            ' battle at TargetX/Y/Map with TempUnitList under the order type of its kind.
                            If game.EditObj.TargetX = -1 Or game.EditObj.BattleTimerActive Then Return ret
                            game.EditObj.BattleAnimNr = 0
                            game.EditObj.BattleTimer = Date.Now.AddSeconds(1)
                            game.EditObj.BattleTimerActive = True
                            game.EditObj.OrderType = TargetOrder(game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap)
                            ' Cleared as before a move, so a card the battle's end finds comes from it.
                            game.EditObj.DoCardSlot = -1 : game.EditObj.AreaX = -1 : game.EditObj.AreaY = -1 : game.EditObj.AreaMap = -1
                            DoStuff()
                            ret.AddCommand(4, 12)
                            ret.AddCommand(4, 20)
                            ret.SetFlag(True)
                            Return ret
                        End If
                        If unr = -1 Or game.Data.Round = 0 Then Return ret
                        If Not game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.UnitObj(unr).X = -1 Then Return ret
                        game.EditObj.OrderType = 2
                        game.EditObj.OrderUnit = unr
                        game.EditObj.OrderX = game.Data.UnitObj(unr).X
                        game.EditObj.OrderY = game.Data.UnitObj(unr).Y
                        game.EditObj.OrderMap = game.Data.UnitObj(unr).Map
                        game.EditObj.TempUnitList = New UnitList
                        game.EditObj.TempUnitList.add(unr, -1)
                        game.EditObj.TempCoordList = New CoordList
                        DoStuff()
                        ret.AddCommand(4, 12)
                        ret.AddCommand(4, 18)
                        ret.AddCommand(4, 20)
                        ret.AddCommand(4, 29)
                        ret.SetFlag(True)
                        Return ret
                    End If
                    If id = CancelId Then
                        If game.EditObj.OrderType = 0 Or game.EditObj.BattleTimerActive Then Return ret
                        game.EditObj.OrderType = 0
                        game.EditObj.TargetX = -1
                        game.EditObj.TempCoordList = New CoordList
                        DoStuff()
                        ret.AddCommand(4, 12)
                        ret.AddCommand(4, 18)
                        ret.AddCommand(4, 20)
                        ret.AddCommand(4, 29)
                        ret.SetFlag(True)
                        Return ret
                    End If
                    For p As Integer = 0 To PanelCounter
                        If id = PanelId(p) Then
                            ' Research is the screen SFScreenClass (8) builds for order 23, over
                            ' the whole screen; its BACK brings the play screen back.
                            If PanelCode(p) = 37 Then
                                game.EditObj.OrderType = 23
                                game.EditObj.TempCoordList = New CoordList
                                ret.AddCommand(3, 8)
                                ret.SetFlag(True)
                                Return ret
                            End If
                            ' A panel swap ends a running map order; the production panel gets the
                            ' SetBase order (6), whose map click picks the location it shows.
                            game.EditObj.TempCoordList = New CoordList
                            If PanelCode(p) = 25 Then
                                game.EditObj.OrderType = 6
                            Else
                                game.EditObj.OrderType = 0
                            End If
                            CurrentPanel = PanelCode(p)
                            DoStuff()
                            ret.AddCommand(1, 5)
                            ret.AddCommand(2, PanelCode(p))
                            ret.AddCommand(4, 12)
                            ret.SetFlag(True)
                            Return ret
                        End If
                    Next
                    If id = MapSlotId Then
                        ' The big minimap fills the whole band, so the side columns go while it
                        ' shows and come back with the map; either takes the production flap's place.
                        game.EditObj.ProdFlap = False
                        If MapSlot = 53 Then
                            MapSlot = 12
                            ret.AddCommand(1, 3)
                            ret.AddCommand(2, 12)
                            ret.AddCommand(2, 18)
                        Else
                            MapSlot = 53
                            ret.AddCommand(1, 2)
                            ret.AddCommand(1, 3)
                            ret.AddCommand(2, 53)
                        End If
                        DoStuff()
                        ret.SetFlag(True)
                        Return ret
                    End If
                    If id = SupplyId Then
                        ' The layer of a unit of the regime on turn: MakeSupplyLayer fills TempSup and
                        ' TempSupCameFrom, and the counters of the units under LayerSupplyHQ (the
                        ' unit if it is an HQ, else its HQ) are lit. Not under a map order, whose
                        ' reach in TempValue MakeSupplyLayer overwrites (the map shows the layer
                        ' under orders 0 and 6).
                        If Not game.EditObj.LayerSupplyOn Then
                            If unr = -1 Or game.Data.Round = 0 Or (game.EditObj.OrderType <> 0 And game.EditObj.OrderType <> 6) Then Return ret
                            If Not game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.UnitObj(unr).X = -1 Then Return ret
                            game.EditObj.LayerSupplyHQ = game.Data.UnitObj(unr).HQ
                            If game.Data.UnitObj(unr).IsHQ Then game.EditObj.LayerSupplyHQ = unr
                            game.HandyFunctionsObj.MakeSupplyLayer(unr)
                        End If
                        game.EditObj.LayerSupplyOn = Not game.EditObj.LayerSupplyOn
                        DoStuff()
                        ret.AddCommand(4, 12)
                        ret.SetFlag(True)
                        Return ret
                    End If
                    If id = NextId Or id = PrevId Then
                        ' As a click on the unit's hex, with the map centred on it.
                        If id = NextId Then game.HandyFunctionsObj.NextUnit() Else game.HandyFunctionsObj.NextUnit2()
                        If game.EditObj.UnitSelected = unr Then Return ret
                        game.HandyFunctionsObj.CenterOnXY(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y)
                        ret.AddCommand(4, 12)
                        ret.AddCommand(4, 18)
                        ret.AddCommand(4, 20)
                        ret.AddCommand(4, 44)
                        ret.SetFlag(True)
                        Return ret
                    End If
                    If id = EndTurnId Then
                        game.EditObj.LayerSupplyOn = False
                        game.EditObj.OrderType = 0
                        game.EditObj.ProdFlap = False
                        game.EditObj.TempCoordList = New CoordList
                        ret.AddCommand(3, 4)
                        ret.SetFlag(True)
                        Return ret
                    End If
                    Return ret
                End If
            End If
        Next
        Return ret
    End Function
End Class
