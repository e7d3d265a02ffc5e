''' <summary>
''' Window that holds the map part and turns clicks, hovering and timer ticks into map actions and
''' redraw commands.
''' </summary>
Public Class MapWindowClass
    Inherits WindowClass
    'This class defines the function of the screenpart which displays and handles mapinteraction

    Dim MapId As Integer 'Id of the mappart
    ''' <summary>
    ''' Both are set once in the constructor from tminheight and tminwidth. The window and map sizes
    ''' there are computed straight from the arguments, not from these fields.
    ''' </summary>
    Dim minheight, minwidth As Integer 'Minimum height and width of the window
    ''' <summary>
    ''' Counts ticks so that at Zoom 1 only every second timer tick is handled.
    ''' </summary>
    Dim ZoomTimer As Integer
    Dim LastZoom As Single

    ''' <summary>
    ''' The window and its map part take the screen size less tminwidth and tminheight. With the
    ''' defaults it is 200 pixels narrower and full height.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200, _
                   Optional ByVal tZoomLevel As Integer = -2)
        ' The base window gets the same width and height that are handed to the map part below, so
        ' the single map part covers the window edge to edge. Example: a 1280 by 1024 screen with
        ' the defaults gives a 1080 by 1024 window.
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        'matching map is placed as a subobject
        minheight = tminheight
        minwidth = tminwidth
        ' The map part is the only subpart. It is placed at 0,0 and fills the window, and MapId is
        ' used to find it again through SubpartNr.
        MapId = AddSubPart(New MapPartClass(tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, tGame, False, tZoomLevel), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, 0)


        ' The temporary coordinate list starts empty before the first paint.
        game.EditObj.TempCoordList = New CoordList
        ' The first full paint happens inside the constructor, after TempCoordList has been
        ' replaced by an empty list, so the map part has a finished picture before any tick, click
        ' or refresh arrives. SubpartNr turns the id returned by AddSubPart into the list index,
        ' which is why the id is stored rather than the index.
        SubPartList(SubpartNr(MapId)).Paint()

        mapframe = True
    End Sub

    ''' <summary>
    ''' The override has an empty body, so the base class handling is replaced by nothing for this
    ''' window. Hovered-hex text is produced by HandleMouseMove through CurrentDescript instead.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    End Sub

    ''' <summary>
    ''' Runs on every timer tick. It handles a pending scroll and the battle countdown, and returns
    ''' flag False when nothing needs redrawing.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass

        ' Every early return hands this object back as it is, with no command added and SetFlag
        ' never called on it.
        Dim ReturnValue As New WindowReturnClass

        ' With Zoom at 1, only every second tick does any work. ZoomTimer goes 1 (return early),
        ' then 2, which is reset to 0 and the tick proceeds. So ticks 2, 4, 6 and so on are
        ' handled.
        If game.EditObj.Zoom = 1 Then
            ' ZoomTimer only changes while Zoom is 1 and keeps its last value otherwise. If the
            ' zoom level leaves 1 right after a skipped tick, the counter stays at 1, so the first
            ' tick after returning to Zoom 1 raises it to 2 and is handled instead of skipped.
            ZoomTimer += 1
            If ZoomTimer = 1 Then
                Return ReturnValue
            End If
            ZoomTimer = 0
        End If

        ' While minimised, scrolling and repainting are skipped. A running battle countdown still
        ' goes on, so the combat resolves even with the window minimised.
        If game.FormRef.WindowState = FormWindowState.Minimized And Not game.EditObj.BattleTimerActive = True Then
            Return ReturnValue
        End If

        '##ScrollScreenIfDirectional##
        If game.EditObj.ScrollDir = 1 And Not game.EditObj.BattleTimerActive Then
            ' A scroll request is consumed by resetting ScrollDir, so each request scrolls one
            ' step. While a battle countdown runs, ScrollDir is left untouched and the scroll
            ' waits until the battle ends.
            game.EditObj.ScrollDir = 0

            ' 38 is the Windows virtual-key code for the Up arrow. Scrolling goes through
            ' HandleKeyPress so it matches keyboard scrolling.
            ReturnValue = HandleKeyPress(38)
            ' SetFlag(True) comes after HandleKeyPress, so a scroll tick always asks for a redraw
            ' whatever flag the key handler set. The commands below are appended to the same
            ' object HandleKeyPress returned.
            ReturnValue.SetFlag(True)
            ' The redraw commands depend on RuleVar(839). All four direction blocks send the same
            ' sets, so a change to one should be made to all.
            If game.Data.RuleVar(839) = 0 Then
                ReturnValue.AddCommand(4, 18)
                ReturnValue.AddCommand(4, 66)
            Else
                ReturnValue.AddCommand(4, 67)
                ReturnValue.AddCommand(4, 68)
                ReturnValue.AddCommand(4, 9)
                ReturnValue.AddCommand(4, 69)
            End If
            ' Returning here means a scroll tick never reaches the battle section. Nothing is
            ' lost, because this branch only runs when BattleTimerActive is False and the battle
            ' section only acts when it is True.
            Return ReturnValue
        ElseIf game.EditObj.ScrollDir = 2 And Not game.EditObj.BattleTimerActive Then
            game.EditObj.ScrollDir = 0

            ' 39 is the virtual-key code for the Right arrow.
            ReturnValue = HandleKeyPress(39)
            ReturnValue.SetFlag(True)
            If game.Data.RuleVar(839) = 0 Then
                ReturnValue.AddCommand(4, 18)
                ReturnValue.AddCommand(4, 66)
            Else
                ReturnValue.AddCommand(4, 67)
                ReturnValue.AddCommand(4, 68)
                ReturnValue.AddCommand(4, 9)
                ReturnValue.AddCommand(4, 69)
            End If
            Return ReturnValue
        ElseIf game.EditObj.ScrollDir = 3 And Not game.EditObj.BattleTimerActive Then
            game.EditObj.ScrollDir = 0

            ' 40 is the virtual-key code for the Down arrow.
            ReturnValue = HandleKeyPress(40)
            ReturnValue.SetFlag(True)
            If game.Data.RuleVar(839) = 0 Then
                ReturnValue.AddCommand(4, 18)
                ReturnValue.AddCommand(4, 66)
            Else
                ReturnValue.AddCommand(4, 67)
                ReturnValue.AddCommand(4, 68)
                ReturnValue.AddCommand(4, 9)
                ReturnValue.AddCommand(4, 69)
            End If
            Return ReturnValue
        ElseIf game.EditObj.ScrollDir = 4 And Not game.EditObj.BattleTimerActive Then
            game.EditObj.ScrollDir = 0

            ' 37 is the virtual-key code for the Left arrow.
            ReturnValue = HandleKeyPress(37)
            ReturnValue.SetFlag(True)
            If game.Data.RuleVar(839) = 0 Then
                ReturnValue.AddCommand(4, 18)
                ReturnValue.AddCommand(4, 66)
            Else
                ReturnValue.AddCommand(4, 67)
                ReturnValue.AddCommand(4, 68)
                ReturnValue.AddCommand(4, 9)
                ReturnValue.AddCommand(4, 69)
            End If
            Return ReturnValue
        End If
        '##EndScrollScreenIfDirectional##

        '##BattleTimer##
        If game.AIThreadRunning = False Then
            ' Only runs while no AI thread is running. Each tick redraws the target hex until
            ' BattleTimer has passed, then the combat is started.
            If game.EditObj.BattleTimerActive = True Then
                ' The attack sound plays once, on the first tick, while BattleAnimNr is still 0.
                ' Every later tick has it at 2 or more.
                If game.EditObj.BattleAnimNr = 0 Then
                    ' Only the sound depends on SoundOn. The countdown, the frame counter and the
                    ' start of combat run the same way with sound switched off.
                    If game.EditObj.SoundOn = True Then
                        SoundMod.PlayAWave(game.AppPath & "sound/att_arm3.wav", game.EditObj, False)
                    End If
                End If

                ' BattleTimer holds a point in time, so the clock sets the length of the
                ' countdown, not the number of ticks. Skipped ticks at Zoom 1 give fewer animation
                ' frames in the same time, and the combat starts on the first handled tick after
                ' that moment passes.
                If Date.Now > game.EditObj.BattleTimer Then
                    ' The countdown flag and frame are cleared before the combat starts, so the
                    ' next tick does not start it a second time.
                    game.EditObj.BattleTimerActive = False
                    game.EditObj.BattleAnimNr = 0
                    ' Each battle gets a fresh CombatClass stored in game.TempCombat, replacing
                    ' whatever combat object was kept there. The click handler's combat path does
                    ' the same, so both routes leave the current combat in this one field.
                    game.TempCombat = New CombatClass(game)

                    ' Coordinate is used as a value here: it is declared without New and its
                    ' fields are filled one at a time from the target stored on EditObj.
                    Dim Tempp As Coordinate
                    Tempp.x = game.EditObj.TargetX
                    Tempp.y = game.EditObj.TargetY
                    Tempp.map = game.EditObj.TargetMap

                    Dim tempor As OrderResult
                    ' The target hex comes from TargetX/Y/Map and the attacking units from
                    ' TempUnitList, both set by whoever started the countdown.
                    tempor = game.TempCombat.Init(Tempp, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)


                    ' Both outcomes of Init follow the clearing of the countdown, so a refused
                    ' battle is not tried again on the next tick.
                    If tempor.OK = True Then
                        ' With RuleVar(839) = 1 the combat is shown in popup 7, and PopUpRefresh
                        ' runs afterwards. Otherwise command (3, 5) is returned.
                        If game.Data.RuleVar(839) = 1 Then
                            game.EditObj.PopupValue = 7
                            ' Command (5, 10) is added in every popup case in this class, each
                            ' time together with a PopupValue and the PopUpRefresh delegate.
                            ReturnValue.AddCommand(5, 10)
                            ' The delegate is stored on EditObj, not called here. When
                            ' PopUpRefresh runs, it resets the Area fields to -1 and repaints the
                            ' whole map part.
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                            ReturnValue.SetFlag(True)
                            Return ReturnValue
                        Else
                            ' This style sets no delegate here. Only command (3, 5) and the redraw
                            ' flag are returned.
                            ReturnValue.AddCommand(3, 5)
                            ReturnValue.SetFlag(True)
                            Return ReturnValue
                        End If
                    Else
                        ' When Init refuses the combat, only the redraw flag is returned and no
                        ' combat screen is opened.
                        ReturnValue.SetFlag(True)
                        Return ReturnValue
                    End If
                Else
                    ' The frame grows by 2 per tick and is capped at 32. It reaches the cap after
                    ' 16 ticks (0, 2, ..., 32) and holds there until the timer expires.
                    game.EditObj.BattleAnimNr += 2
                    If game.EditObj.BattleAnimNr > 32 Then
                        game.EditObj.BattleAnimNr = 32
                    End If

                    ' Only the target hex is repainted and pushed to the screen, which keeps each
                    ' animation tick cheap.
                    SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected, 255)
                    PaintCurrentBitmap(MapId)
                    ReturnValue.SetFlag(True)
                    ' Unlike the scroll blocks, the countdown frames send neither (4, 18) nor (4,
                    ' 69), only the smaller sets below.
                    If game.Data.RuleVar(839) = 0 Then
                        ReturnValue.AddCommand(4, 66)
                    Else
                        ReturnValue.AddCommand(4, 67)
                        ReturnValue.AddCommand(4, 68)
                        ReturnValue.AddCommand(4, 9)
                    End If
                    Return ReturnValue
                End If
            End If
        End If
        '##EndBattleTimer##

        ReturnValue.SetFlag(False)
        ' Reached when no scroll request is pending and either no countdown runs or an AI thread
        ' is running.
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Full repaint of the map part.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        ' The whole map part is repainted from scratch. Fills, popup closing and single
        ' special-terrain drawing in the editor all come through here.
        SubPartList(SubpartNr(MapId)).Paint()
    End Sub

    ''' <summary>
    ''' b is 1 for a left click and 2 for a right click. The click must land strictly inside the map
    ''' part, so its edge pixels do not count.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim j As Integer
        Dim ReturnValue As New WindowReturnClass
        '##MapHandleMouseClick##
        'This handles clicks on the MainWindow for MapMode and Edit Mode

        If SubPartCounter > -1 Then
            ' The constructor adds one subpart, but the loop still tests each index from 0 to
            ' SubPartCounter and acts only on the part whose id is MapId. A click outside every
            ' part, or on another part, ends with the False flag after the loop.
            For j = 0 To SubPartCounter
                ' Both bounds are strict. Example: a part at x 0 with width 1080 accepts x from 1
                ' to 1079, so clicks at x 0 or x 1080 are ignored, and the same holds for y.
                If x > SubPartX(j) And x < SubPartX(j) + SubPartW(j) Then
                    If y > SubPartY(j) And y < SubPartY(j) + SubPartH(j) Then
                        If SubPartID(j) = MapId Then

                            ' The old selection is kept so that hex can be repainted unselected,
                            ' and so it can be restored when a move is refused.
                            Dim oldx, oldy, oldmap, HoldUnit As Integer
                            oldx = game.SelectX
                            oldy = game.SelectY
                            oldmap = game.EditObj.MapSelected

                            Dim temspr As Coordinate
                            Dim templx As Integer
                            ' ClickMap takes coordinates relative to the map part.
                            temspr = SubPartList(j).ClickMap((x - SubPartX(j)), (y - SubPartY(j)))

                            ' A click inside the part that misses every hex leaves this block.
                            ' Like a click outside the part, it ends with the False flag after the
                            ' loop, and nothing is selected or repainted.
                            If temspr.onmap = True Then
                                ' In tutorial mode, with an order pending (1 to 9998) and a
                                ' tutorial hex set, clicks on any other hex are ignored. The
                                ' return value then has no flag set. TutX -1 disables this.
                                If game.EditObj.TutMode = True And game.EditObj.OrderType > 0 And game.EditObj.OrderType < 9999 Then
                                    If game.EditObj.TutX > -1 Then
                                        If Not (game.EditObj.TutX = temspr.x And game.EditObj.TutY = temspr.y) Then
                                            Return ReturnValue
                                        End If
                                    End If
                                End If

                                ' Holds the previous and the new selected hex.
                                game.EditObj.TempCoordList = New CoordList
                                ' The previous selection is added before SelectX and SelectY
                                ' change and the new one after, so the old hex always comes first
                                ' in the list. Both entries carry 0 as their third value.
                                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, 0)
                                ' The selection changes here, before ClickOnHexGivesUnit runs, so
                                ' the unit lookup sees the new hex. Only the refused-move paths
                                ' further down put SelectX and SelectY back to oldx and oldy.
                                game.SelectX = temspr.x
                                game.SelectY = temspr.y
                                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, 0)

                                ' The fourth argument is False when the already selected hex is
                                ' clicked again and True for a newly selected hex.
                                If oldx = game.SelectX And oldy = game.SelectY Then
                                    ' The returned unit becomes UnitSelected just below, and other
                                    ' code in this method treats values above -1 as a real unit.
                                    ' The button b and the data1 and penalty values from ClickMap
                                    ' are passed on unchanged.
                                    HoldUnit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, b, temspr.data1, temspr.penalty)
                                Else
                                    HoldUnit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, b, temspr.data1, temspr.penalty)
                                End If
                                ' The subformation selection belongs to the old unit and is
                                ' dropped when the selected unit changes.
                                If Not game.EditObj.UnitSelected = HoldUnit Then
                                    game.EditObj.SFSelected = -1
                                End If
                                game.EditObj.UnitSelected = HoldUnit

                                ' Right clicks are handled first. In play they always return
                                ' inside this block. In the editor they only set the anchor and
                                ' then go on to the non-left-click branch further down.
                                If b = 2 Then 'Only for rightclick
                                    ' In the editor a right click sets the anchor hex that the
                                    ' next road, river or bridge left click connects to.
                                    If game.Data.Round = 0 Then
                                        game.EditObj.RightClickX = game.SelectX
                                        game.EditObj.RightCLickY = game.SelectY
                                    End If
                                    If game.Data.Round > 0 Then
                                        ' A right click during an assault adds only units of the
                                        ' turn's regime as target. The left-click path below also
                                        ' accepts allied units when RuleVar(528) = 1.
                                        If game.EditObj.OrderType = 9 Then
                                            If game.EditObj.UnitSelected > -1 Then
                                                If Not game.EditObj.OrderTarget = game.EditObj.UnitSelected Then
                                                    If Not game.EditObj.UnitSelected = game.EditObj.OrderUnit Then
                                                        If game.Data.Round > 0 And _
                                                        game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                                            game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                            ' Command (4, 30) is added only when OrderTarget
                                                            ' changes to a new unit. Clicking the current
                                                            ' target, the ordering unit or a unit of another
                                                            ' regime adds nothing here.
                                                            ReturnValue.AddCommand(4, 30)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Right-clicking a new hex traces its supply path.
                                        ' Right-clicking the same hex again clears the path and
                                        ' the anchor.
                                        If game.EditObj.LayerSupplyOn = True Then
                                            If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And _
                                            game.EditObj.RightClickMap = game.EditObj.MapSelected) Then
                                                ' A fresh SupplyPath is built for each new hex, so
                                                ' the trace below never appends to the path from an
                                                ' earlier click.
                                                game.EditObj.SupplyPath = New CoordList
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                                game.EditObj.RightClickMap = game.EditObj.MapSelected
                                                Dim temp1, temp2, temp4, temp5, temp6 As Integer
                                                temp1 = game.EditObj.RightClickX
                                                temp2 = game.EditObj.RightCLickY
                                                temp6 = game.EditObj.RightClickMap
                                                ' TempCoordList is emptied, which drops the old and
                                                ' new selection pair recorded just above.
                                                game.EditObj.TempCoordList = New CoordList
                                                ' Follows the came-from links from the clicked hex
                                                ' back towards the source. It stops at the first
                                                ' link whose onmap is False, so the chain must end
                                                ' in such a link.
                                                Do While game.EditObj.TempSupCameFrom(temp6).Value(temp1, temp2).onmap = True
                                                    ' The current hex is added before moving to its
                                                    ' link. The loop stops at a hex whose own link is
                                                    ' off the map, and that hex is not added. Example:
                                                    ' clicked hex C links to B, B links to A, and A's
                                                    ' link is off the map, so the path becomes C, B. If
                                                    ' the clicked hex's link is already off the map, the
                                                    ' path stays empty.
                                                    game.EditObj.SupplyPath.AddCoord(temp1, temp2, temp6)
                                                    temp4 = game.EditObj.TempSupCameFrom(temp6).Value(temp1, temp2).x
                                                    temp5 = game.EditObj.TempSupCameFrom(temp6).Value(temp1, temp2).y
                                                    ' The map is read after x and y. Reading it first
                                                    ' would switch temp6 to the next map before x and y
                                                    ' were taken from the current one. In the same way,
                                                    ' temp4 and temp5 keep temp1 and temp2 on the
                                                    ' current hex until all three fields are read.
                                                    temp6 = game.EditObj.TempSupCameFrom(temp6).Value(temp1, temp2).map
                                                    temp1 = temp4
                                                    temp2 = temp5
                                                Loop
                                            Else
                                                game.EditObj.RightClickX = -1
                                                game.EditObj.RightCLickY = -1
                                                game.EditObj.SupplyPath = Nothing
                                            End If
                                        End If
                                        ' Right clicks in play always return here and skip the
                                        ' left-click handling and the repaint below.
                                        ReturnValue.AddCommand(4, 44)
                                        ReturnValue.AddCommand(4, 18)
                                        ReturnValue.AddCommand(4, 20)
                                        ReturnValue.AddCommand(4, 66)
                                        ReturnValue.AddCommand(4, 12)
                                        ReturnValue.SetFlag(True)
                                        Return ReturnValue
                                    End If
                                End If

                                If b = 1 Then 'Only for leftclick
                                    ' Round 0 is the editor. PencilType picks the tool, and
                                    ' PencilMode 0 paints one hex while other values flood fill.
                                    If game.Data.Round = 0 Then
                                        If game.EditObj.PencilType = 1 Then 'Landscape
                                            If game.EditObj.PencilMode = 0 Then 'Draw
                                                ' Preset to 6, the MsgBox value for Yes, so the
                                                ' change goes ahead without a prompt when no
                                                ' location is present.
                                                templx = 6
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                    ' Answering No leaves landscape, sprite and regime
                                                    ' untouched, but the partial repaint at the end of
                                                    ' the click still runs.
                                                    templx = MsgBox("There is a location in this hex. Are you sure to change landscape?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition")
                                                End If
                                                If templx = 6 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.EditObj.PencilData1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.EditObj.PencilData2
                                                    ' RandomizeHex is called after the new type and
                                                    ' sprite are written, once for the changed hex, just
                                                    ' as landscapeFill does for each hex it paints.
                                                    game.HandyFunctionsObj.RandomizeHex(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    ' Sea hexes cannot be owned, so their regime is
                                                    ' cleared.
                                                    If game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea = True Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                    End If
                                                End If
                                            Else
                                                ' A fill may change many hexes, so the whole map is
                                                ' repainted. Single-hex drawing relies on the
                                                ' partial repaint at the end.
                                                landscapeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                ' The fill gives no location warning. Instead,
                                                ' landscapeFill never spreads into a neighbouring
                                                ' hex that has a location.
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf game.EditObj.PencilType = 10 Then 'SpecialTerrain
                                            If game.EditObj.PencilMode = 0 Then 'Draw
                                                templx = 6
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType = game.EditObj.PencilData1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite = game.EditObj.PencilData2
                                                ' Unlike landscape drawing, a single special-terrain
                                                ' hex triggers a full repaint through DoRefresh. The
                                                ' partial repaint at the end of the click then runs
                                                ' as well.
                                                DoRefresh()
                                            Else
                                                specialFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf game.EditObj.PencilType = 9 Then 'Areacode
                                            ' A single area-code change does no full repaint. Only
                                            ' the old and new selected hexes are repainted at the
                                            ' end of the click.
                                            If game.EditObj.PencilMode = 0 Then 'Draw
                                                ' PencilData1 is the AreaCode slot and PencilData2
                                                ' the code written into it.
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.PencilData1) = game.EditObj.PencilData2
                                            Else
                                                areacodeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf game.EditObj.PencilType = 2 Then 'Road
                                            Dim temp1, temp2 As Integer
                                            ' Facings from the anchor to the clicked hex and back.
                                            ' They are reduced by one to index the six sides, e.g.
                                            ' facing 3 is RoadType(2). Each side is toggled on its
                                            ' own.
                                            temp1 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, _
                                            game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            temp2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, _
                                            game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)

                                            ' Nothing is changed unless HexFacing gives a value
                                            ' above -1. Without an anchor, or with one that
                                            ' HexFacing rejects, both hexes and the anchor stay as
                                            ' they were.
                                            If temp1 > -1 Then
                                                temp1 = temp1 - 1
                                                temp2 = temp2 - 1
                                                ' Each side is toggled without looking at its type.
                                                ' Example: a side holding road type 2, clicked with
                                                ' PencilData1 3, is cleared to -1 rather than
                                                ' changed to 3. A second click then sets it to 3.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                game.EditObj.RightCLickY).RoadType(temp1) = -1 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                    game.EditObj.RightCLickY).RoadType(temp1) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                    game.EditObj.RightCLickY).RoadType(temp1) = -1
                                                End If
                                                ' The clicked hex's side is tested on its own. If
                                                ' the two sides were out of step before, one click
                                                ' sets one side and clears the other.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                game.SelectY).RoadType(temp2) = -1 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                    game.SelectY).RoadType(temp2) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                    game.SelectY).RoadType(temp2) = -1
                                                End If

                                                ' The anchor moves to the clicked hex, so a row of
                                                ' left clicks draws a chain hex by hex.
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        ElseIf game.EditObj.PencilType = 3 Then 'Regime
                                            ' Sea hexes are never given an owner. Clicking a hex
                                            ' that already has the pencil regime removes it, or
                                            ' fills its region with no owner.
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                            game.SelectY).LandscapeType).IsSea = False Then
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                game.SelectY).Regime = game.EditObj.PencilData1 Then
                                                    If game.EditObj.PencilMode = 0 Then 'Draw
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                        game.SelectY).Regime = -1
                                                    Else
                                                        ' regimeFill(-1) clears owners across the whole
                                                        ' connected region that shares the clicked hex's
                                                        ' regime and sea/land kind, not only the clicked
                                                        ' hex.
                                                        regimeFill(-1)
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If
                                                Else
                                                    If game.EditObj.PencilMode = 0 Then 'Draw
                                                        ' A PencilData1 above RegimeCounter works as an
                                                        ' eraser and sets no owner.
                                                        If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                            game.SelectY).Regime = -1
                                                        Else
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                            game.SelectY).Regime = game.EditObj.PencilData1
                                                        End If
                                                    Else
                                                        If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                            regimeFill(-1)
                                                        Else
                                                            regimeFill(game.EditObj.PencilData1)
                                                        End If
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If
                                                End If
                                            End If
                                        ElseIf game.EditObj.PencilType = 4 Then 'Location
                                            Dim temp1 As Integer
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                            game.SelectY).Location = -1 Then
                                                ' EditorPlaceLocation works on the selected hex and
                                                ' takes the location type from PencilData1.
                                                temp1 = EditorPlaceLocation()
                                            Else
                                                ' The old location is removed before the prompts in
                                                ' EditorPlaceLocation, so cancelling them leaves the
                                                ' hex without a location.
                                                If MsgBox("Replace existing location?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
                                                    temp1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                    game.SelectY).Location
                                                    ' RemoveLoc is given the old location's index, read
                                                    ' from the hex, before any new location is placed.
                                                    game.Data.RemoveLoc(temp1)
                                                    temp1 = EditorPlaceLocation()
                                                End If
                                            End If
                                        ElseIf game.EditObj.PencilType = 5 Then 'River
                                            Dim temp1, temp2 As Integer
                                            temp1 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, _
                                            game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            temp2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, _
                                            game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)

                                            If temp1 > -1 Then
                                                temp1 = temp1 - 1
                                                temp2 = temp2 - 1
                                                ' Both sides are set or cleared together according
                                                ' to the anchor's side, which keeps the two hexes
                                                ' matched.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                game.EditObj.RightCLickY).RiverType(temp1) = -1 Then
                                                    ' Reached when the anchor's side is empty. Both
                                                    ' sides get PencilData1, even when the clicked hex's
                                                    ' side already held a different river type.
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                    game.EditObj.RightCLickY).RiverType(temp1) = game.EditObj.PencilData1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                    game.SelectY).RiverType(temp2) = game.EditObj.PencilData1
                                                Else
                                                    ' Reached when the anchor's side holds any river.
                                                    ' Both sides are cleared together.
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                    game.SelectY).RiverType(temp2) = -1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                    game.EditObj.RightCLickY).RiverType(temp1) = -1
                                                End If
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        ElseIf game.EditObj.PencilType = 6 Then 'Bridge
                                            Dim temp1, temp2 As Integer
                                            temp1 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, _
                                            game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            temp2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, _
                                            game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)

                                            If temp1 > -1 Then
                                                temp1 = temp1 - 1
                                                temp2 = temp2 - 1
                                                ' Each side's bridge flag is toggled on its own.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                game.EditObj.RightCLickY).Bridge(temp1) = False Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                    game.EditObj.RightCLickY).Bridge(temp1) = True
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, _
                                                    game.EditObj.RightCLickY).Bridge(temp1) = False
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                game.SelectY).Bridge(temp2) = False Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                    game.SelectY).Bridge(temp2) = True
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                    game.SelectY).Bridge(temp2) = False
                                                End If

                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        End If

                                        ' These order-type commands follow every editor left
                                        ' click, whatever tool ran above. OrderType 1 is the only
                                        ' case here that returns early and skips the shared
                                        ' repaint at the end.
                                        If game.EditObj.OrderType = 0 Then
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 1 Then
                                            ' In the editor the unit is put on the clicked hex
                                            ' through EditorMovement with no reachability test
                                            ' here, and the order ends.
                                            game.ProcessingObj.EditorMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            ' The order ends after one placement, so each further
                                            ' unit placement in the editor needs the order to be
                                            ' started again.
                                            game.EditObj.OrderType = 0
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 12)
                                                ReturnValue.AddCommand(4, 66)
                                                ReturnValue.AddCommand(4, 44)
                                            Else
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 12)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                            ReturnValue.SetFlag(True)
                                            Return ReturnValue
                                        ElseIf game.EditObj.OrderType = 3 Then
                                            ' Order types 3, 4, 5, 20 and 21 send the same set in
                                            ' the editor as order 0.
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 4 Then
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 5 Then
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 20 Then
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 21 Then
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 44)
                                        Else
                                            ' Any other order type in the editor adds only command
                                            ' (4, 12). It then goes on to the shared repaint and
                                            ' commands at the end of the click.
                                            ReturnValue.AddCommand(4, 12)
                                        End If
                                    End If

                                    If game.Data.Round > 0 Then
                                        ' With RuleVar(839) other than 0, only commands 69 and 68
                                        ' are added here. The shared block after the click
                                        ' handling then adds 67 and 9.
                                        If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 44)
                                            Else
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 68)
                                            End If
                                        ElseIf game.EditObj.OrderType = 43 Then
                                            ' OrderType 43 accepts only hexes whose TempValue(0)
                                            ' is 0. Such a click opens Form3 mode 41 and ends the
                                            ' order.
                                            If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) = 0 Then

                                                ' Only hexes that pass the test reach this form. A
                                                ' hex that fails it is selected like any other
                                                ' click, the order stays at 43 and the shared
                                                ' repaint runs.
                                                Dim i1 As Form3
                                                i1 = New Form3(formref)
                                                i1.Initialize(game.Data, 41, 0, 0, game)

                                                ' The order is cleared and TempCoordList emptied
                                                ' before returning, so the shared repaint at the end
                                                ' of the click does not run in this case.
                                                game.EditObj.OrderType = 0
                                                game.EditObj.TempCoordList = New CoordList
                                                ReturnValue.AddCommand(4, 12)
                                                ReturnValue.AddCommand(4, 29)
                                                ReturnValue.SetFlag(True)
                                                Return ReturnValue
                                            End If
                                        ElseIf game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48 Then
                                            ' OrderType 1 moves OrderUnit alone. OrderType 48
                                            ' moves every unit of the current regime that shares
                                            ' OrderUnit's Historical value and has PreDef -1,
                                            ' which includes OrderUnit itself.
                                            Dim temp3 As SimpleList
                                            temp3 = New SimpleList

                                            ' In a group order the list is empty when no unit
                                            ' passes the test, OrderUnit included. The loop then
                                            ' never runs, and the code after it ends the order and
                                            ' returns with no command added and no SetFlag call.
                                            If game.EditObj.OrderType = 1 Then
                                                temp3.Add(game.EditObj.OrderUnit, 1, 0, 0, 0, 0, 0, True)
                                            Else
                                                ' templx is reused to hold OrderUnit's Historical
                                                ' value. This has nothing to do with its MsgBox use
                                                ' in the editor branch.
                                                templx = game.Data.UnitObj(game.EditObj.OrderUnit).Historical

                                                For i As Integer = 0 To game.Data.UnitCounter
                                                    ' Membership does not depend on where a unit stands,
                                                    ' so units far from the clicked hex are included
                                                    ' too. Any one of them that cannot reach the hex
                                                    ' ends the whole loop through the unreachable branch
                                                    ' below.
                                                    If game.Data.UnitObj(i).Historical = templx And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                                                        temp3.Add(i, 1, 0, 0, 0, 0, 0, True)
                                                    End If
                                                Next
                                            End If

                                            ' OrderUnit is overwritten for each unit in the group.
                                            ' After the loop it holds the last unit handled.
                                            For i As Integer = 0 To temp3.Counter
                                                game.EditObj.OrderUnit = temp3.Id(i)

                                                ' For a group, TempValue is refilled for each unit
                                                ' just below. For OrderType 1, the reachability test
                                                ' uses whatever the last prediction left in
                                                ' TempValue, and this method does not recompute it.
                                                If game.EditObj.OrderType = 48 Then
                                                    ' Each group member gets its own move prediction
                                                    ' before the TempValue reachability test below. For
                                                    ' a single move no prediction is made here.
                                                    game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X _
                                                , game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
                                                End If

                                                ' As with the other counters here, which loops run 0
                                                ' To Counter, UnitCounter is a last index, so > 14
                                                ' means 16 units already present. Only hexes owned
                                                ' by the turn's regime or unowned are limited. Enemy
                                                ' hexes go on to the move and attack test.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                       game.SelectY).UnitCounter > 14 And (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                       game.SelectY).Regime = game.Data.Turn Or _
                                       game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                       game.SelectY).Regime = -1) Then
                                                    game.EditObj.FeedBackString = "Already max ammount of 16 units in that hex."
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        ReturnValue.AddCommand(4, 29)
                                                        ReturnValue.AddCommand(4, 66)
                                                    Else
                                                        ReturnValue.AddCommand(4, 12)
                                                        ReturnValue.AddCommand(4, 68)
                                                        ReturnValue.AddCommand(4, 69)
                                                        ReturnValue.AddCommand(4, 67)
                                                        ReturnValue.AddCommand(4, 9)
                                                    End If
                                                    ' Only SelectX and SelectY go back. UnitSelected,
                                                    ' SFSelected and TempCoordList keep the values set
                                                    ' earlier in this click.
                                                    game.SelectX = oldx
                                                    game.SelectY = oldy

                                                    ' In a group move this returns at the first blocked
                                                    ' unit. Units earlier in the list have already
                                                    ' moved.
                                                    Return ReturnValue
                                                ElseIf game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX And game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY And game.Data.UnitObj(game.EditObj.OrderUnit).Map = game.EditObj.MapSelected And game.EditObj.OrderType = 48 Then
                                                    ' A group unit already on the target is not moved again.
                                                ElseIf game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX And _
                                                game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY And _
                                                    game.Data.UnitObj(game.EditObj.OrderUnit).Map = game.EditObj.MapSelected And Not game.EditObj.OrderType = 48 Then
                                                    ' Only reachable for OrderType 1, because the
                                                    ' condition excludes 48. The selection goes back to
                                                    ' the previous hex.
                                                    game.EditObj.FeedBackString = "Unit is already in this hex."
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        ReturnValue.AddCommand(4, 29)
                                                        ReturnValue.AddCommand(4, 66)
                                                    Else
                                                        ReturnValue.AddCommand(4, 12)
                                                        ReturnValue.AddCommand(4, 68)
                                                        ReturnValue.AddCommand(4, 69)
                                                        ReturnValue.AddCommand(4, 67)
                                                        ReturnValue.AddCommand(4, 9)
                                                    End If
                                                    game.SelectX = oldx
                                                    game.SelectY = oldy
                                                    If game.EditObj.OrderType = 1 Then
                                                        Return ReturnValue
                                                    End If
                                                ElseIf game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.SelectX, _
                                                      game.SelectY) < 9999 Then
                                                    ' The prompt below and the move sound further on
                                                    ' both test i = 0, so a group whose first unit
                                                    ' already stands on the target gets neither.
                                                    If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OrderUnit, False, False, False) = True Or _
                                                    game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.OrderUnit) = True Then
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                        game.SelectY).Location > -1 Then
                                                            ' The damaged-location prompt is asked only once per
                                                            ' order (i = 0) and only for units with air or navy
                                                            ' subformations. Answering No returns before any
                                                            ' unit moves, with the flag False.
                                                            If i = 0 And game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                            game.SelectY).Location).StructuralPts < _
                                                            game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                            game.SelectY).Location).Type).StructuralPts Then
                                                                If MsgBox("Are you sure you want to move into a damaged location?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.No Then
                                                                    ReturnValue.SetFlag(False)
                                                                    Return ReturnValue
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                    ' DoCardSlot and the Area fields are cleared just
                                                    ' before the move, so a card slot seen after it
                                                    ' comes from this move.
                                                    game.EditObj.DoCardSlot = -1
                                                    game.EditObj.AreaX = -1
                                                    game.EditObj.AreaY = -1
                                                    game.EditObj.AreaMap = -1
                                                    Dim tempor As OrderResult
                                                    ' The unit's current position is read from UnitObj
                                                    ' at call time, so in a group each unit starts from
                                                    ' where it stands.
                                                    tempor = game.ProcessingObj.ExecuteMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, _
                                                    game.SelectX, game.SelectY, game.EditObj.MapSelected)

                                                    Dim soundtypeI, soundtypeSF As Integer
                                                    ' The sound is taken from the slowest subformation:
                                                    ' False gives its type index and True its
                                                    ' subformation index. A subformation MoveType other
                                                    ' than -1 overrides the type's own sound, looked up
                                                    ' in TempString(900 + MoveType). Example: MoveType 2
                                                    ' uses TempString(902).
                                                    soundtypeI = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, False)
                                                    soundtypeSF = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, True)
                                                    ' Only the first unit of a group plays a sound, so a
                                                    ' group move sounds once.
                                                    If soundtypeI > -1 And i = 0 Then
                                                        If game.Data.SFObj(soundtypeSF).MoveType = -1 Then
                                                            ' An empty sound name plays nothing, so PlayAWave is
                                                            ' never given just the sound folder.
                                                            If Len(game.Data.SFTypeObj(soundtypeI).MoveWAV) > 0 Then
                                                                SoundMod.PlayAWave(game.AppPath & "sound/" & game.Data.SFTypeObj(soundtypeI).MoveWAV, game.EditObj, False)
                                                            End If
                                                        Else
                                                            If Len(game.Data.TempString(900 + game.Data.SFObj(soundtypeSF).MoveType)) > 0 Then
                                                                SoundMod.PlayAWave(game.AppPath & "sound/" & game.Data.TempString(900 + game.Data.SFObj(soundtypeSF).MoveType), game.EditObj, False)
                                                            End If
                                                        End If
                                                    End If

                                                    ' BattleUnit -1 means the move ended without combat.
                                                    If tempor.BattleUnit = -1 Then
                                                        ' A group order stays active here so the remaining
                                                        ' units of the loop are still moved.
                                                        If Not game.EditObj.OrderType = 48 Then
                                                            game.EditObj.OrderType = 0
                                                        End If
                                                        ' In a group move, UnitSelected ends up as the last
                                                        ' unit that moved without combat.
                                                        game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                        ' The path is shown only when the move reports OK.
                                                        If tempor.OK = True Then
                                                            ' Each successful move overwrites TempCoordList, so
                                                            ' after a group move only the last unit's path is
                                                            ' kept.
                                                            game.EditObj.TempCoordList = tempor.CList
                                                        End If
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnValue.AddCommand(4, 44)
                                                            ReturnValue.AddCommand(4, 20)
                                                            ReturnValue.AddCommand(4, 18)
                                                            ReturnValue.AddCommand(4, 12)
                                                            ReturnValue.AddCommand(4, 29)
                                                            ReturnValue.AddCommand(4, 66)
                                                        Else
                                                            ReturnValue.AddCommand(4, 12)
                                                            ReturnValue.AddCommand(4, 68)
                                                            ReturnValue.AddCommand(4, 69)
                                                            ReturnValue.AddCommand(4, 67)
                                                            ReturnValue.AddCommand(4, 9)
                                                        End If

                                                        If game.EditObj.LayerSupplyOn = True Then
                                                            ' TempCoordList is emptied before the supply layer
                                                            ' is rebuilt for the moved unit.
                                                            game.EditObj.TempCoordList = New CoordList
                                                            ' Emptying TempCoordList just before this call
                                                            ' discards the move path stored above. With the
                                                            ' supply layer on, no move path remains in it.
                                                            game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.OrderUnit, False)
                                                        End If

                                                        ReturnValue.SetFlag(True)

                                                        ' A card set off by the move is handled in one of
                                                        ' three ways: an area card opens popup 1, a
                                                        ' unit-select card opens popup 3, any other card is
                                                        ' played at once. The popup cases clear the order
                                                        ' and return, so in a group move the remaining units
                                                        ' are not moved.
                                                        If game.EditObj.DoCardSlot > -1 Then
                                                            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then
                                                                ' PlayCardPreEvent runs before the popup is
                                                                ' requested, in both popup cases. PlayCard itself is
                                                                ' not called in these two cases here.
                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                ' AreaSlot and AreaValue are copied from the card
                                                                ' onto EditObj. PopUpRefresh later resets both to
                                                                ' -1, together with AreaX, AreaY and AreaMap.
                                                                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                                                                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                                                                game.EditObj.PopupValue = 1

                                                                ReturnValue.AddCommand(5, 10)
                                                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                ReturnValue.SetFlag(True)
                                                                game.EditObj.OrderType = 0
                                                                Return ReturnValue
                                                            ElseIf game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect Then
                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                game.EditObj.PopupValue = 3
                                                                ReturnValue.AddCommand(5, 10)
                                                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                ReturnValue.SetFlag(True)
                                                                game.EditObj.OrderType = 0
                                                                Return ReturnValue
                                                            Else
                                                                Dim tcount As Integer
                                                                ' The message count is taken before the card is
                                                                ' played, so new messages can be detected
                                                                ' afterwards.
                                                                tcount = game.Data.RegimeObj(game.Data.Turn).MessCounter

                                                                game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)

                                                                ' A non-empty LoadGame after the card starts a game
                                                                ' load. FormRef is held in th and put back after the
                                                                ' load, and (3, 4) is returned without the checks
                                                                ' below.
                                                                If Len(game.Data.LoadGame) > 0 Then
                                                                    Dim th As Form1
                                                                    game.FormRef.Cursor = Cursors.WaitCursor
                                                                    th = game.FormRef
                                                                    game.HandyFunctionsObj.LoadGameNow()
                                                                    game.FormRef = th
                                                                    game.FormRef.Cursor = Cursors.Default

                                                                    ' Command (3, 4) is returned without a SetFlag call,
                                                                    ' and the order is cleared. No production check and
                                                                    ' no message popup follow the load.
                                                                    ReturnValue.AddCommand(3, 4)
                                                                    game.EditObj.OrderType = 0
                                                                    Return ReturnValue
                                                                End If

                                                                'Check if build is still possible
                                                                Dim toutofproduct As Integer = 0
                                                                ' Each location whose hex on the selected map
                                                                ' belongs to the turn's regime has its four
                                                                ' production slots tested again after the card. A
                                                                ' slot that CanProduceItem now rejects is emptied,
                                                                ' and its point remainder and percent are set to 0.
                                                                ' If no messages were added, the card handling then
                                                                ' ends and the unit loop goes on.
                                                                For locnr As Integer = 0 To game.Data.LocCounter
                                                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime = game.Data.Turn Then
                                                                        ' Slots 0 to 3 match the four production slots that
                                                                        ' EditorPlaceLocation sets up.
                                                                        For q As Integer = 0 To 3
                                                                            If game.Data.LocObj(locnr).Production(q) > -1 Then
                                                                                Dim tempans As CanProduceItemResult = game.HandyFunctionsObj.CanProduceItem(locnr, game.Data.Turn, game.Data.LocObj(locnr).Production(q), -1, False, True)
                                                                                If tempans.result = False Then
                                                                                    toutofproduct = toutofproduct + 1
                                                                                    game.Data.LocObj(locnr).Production(q) = -1
                                                                                    game.Data.LocObj(locnr).ProdPointRemainder(q) = 0
                                                                                    game.Data.LocObj(locnr).ProdPercent(q) = 0
                                                                                End If
                                                                            End If
                                                                        Next
                                                                    End If

                                                                Next

                                                                ' New messages open popup 0 starting at the current
                                                                ' message count.
                                                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > tcount Then
                                                                    'Messages were added
                                                                    game.EditObj.PopupValue = 0
                                                                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                    ReturnValue.AddCommand(5, 10)
                                                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                    ReturnValue.SetFlag(True)
                                                                    Return ReturnValue
                                                                End If
                                                            End If

                                                        End If

                                                    Else

                                                        ' The move ran into combat. It is fought at
                                                        ' BattleX/Y/Map with BattleUnit as the only
                                                        ' attacking unit, split the same way as in the
                                                        ' battle countdown.
                                                        game.TempCombat = New CombatClass(game)

                                                        Dim Tempp As Coordinate
                                                        Tempp.x = tempor.BattleX
                                                        Tempp.y = tempor.BattleY
                                                        Tempp.map = tempor.BattleMap

                                                        ' TempUnitList is replaced by a list holding only
                                                        ' the unit that ran into combat. Any list left from
                                                        ' an earlier battle countdown, which the timer path
                                                        ' reads from this same field, is gone.
                                                        game.EditObj.TempUnitList = New UnitList
                                                        game.EditObj.TempUnitList.add(tempor.BattleUnit, -1)
                                                        ' The card slot is dropped, so no card is played for
                                                        ' a move that turned into combat.
                                                        game.EditObj.DoCardSlot = -1

                                                        Dim tempor2 As OrderResult
                                                        ' OrderType is still 1 or 48 here and is passed to
                                                        ' Init, and neither combat path resets it. Returning
                                                        ' from this branch leaves any later units of a group
                                                        ' unmoved.
                                                        tempor2 = game.TempCombat.Init(Tempp, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)
                                                        If tempor2.OK = True Then

                                                            If game.Data.RuleVar(839) = 1 Then
                                                                game.EditObj.PopupValue = 7
                                                                ReturnValue.AddCommand(5, 10)
                                                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                ReturnValue.SetFlag(True)
                                                                Return ReturnValue
                                                            Else
                                                                ReturnValue.AddCommand(3, 5)
                                                                ReturnValue.SetFlag(True)
                                                                Return ReturnValue
                                                            End If

                                                        Else

                                                            ' A refused combat returns the same command sets as
                                                            ' a move without combat, but no card is played and
                                                            ' the order stays active.
                                                            If game.Data.RuleVar(839) = 0 Then
                                                                ReturnValue.AddCommand(4, 44)
                                                                ReturnValue.AddCommand(4, 20)
                                                                ReturnValue.AddCommand(4, 18)
                                                                ReturnValue.AddCommand(4, 12)
                                                                ReturnValue.AddCommand(4, 29)
                                                                ReturnValue.AddCommand(4, 66)
                                                            Else
                                                                ReturnValue.AddCommand(4, 68)
                                                                ReturnValue.AddCommand(4, 69)
                                                                ReturnValue.AddCommand(4, 12)
                                                                ReturnValue.AddCommand(4, 67)
                                                                ReturnValue.AddCommand(4, 9)
                                                            End If
                                                            ReturnValue.SetFlag(True)
                                                            Return ReturnValue
                                                        End If
                                                    End If

                                                Else
                                                    ' An unreachable hex ends the whole order loop,
                                                    ' group moves included, with the flag set.
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        ' FeedBackString is written only in the RuleVar(839)
                                                        ' = 0 style. The other style sends its commands
                                                        ' without new feedback text.
                                                        game.EditObj.FeedBackString = "Cannot reach that hex"
                                                        ReturnValue.AddCommand(4, 29)
                                                        ReturnValue.AddCommand(4, 12)
                                                    Else
                                                        ReturnValue.AddCommand(4, 12)
                                                        ReturnValue.AddCommand(4, 67)
                                                        ReturnValue.AddCommand(4, 68)
                                                        ReturnValue.AddCommand(4, 9)
                                                    End If
                                                    ReturnValue.SetFlag(True)
                                                    Return ReturnValue
                                                End If

                                            Next

                                            ' Reached only after all units moved without combat,
                                            ' popup or refusal. The order is then ended, a group
                                            ' order included.
                                            game.EditObj.OrderType = 0

                                            ' If every unit of a group was already on the target,
                                            ' no SetFlag call was made. Any unit that did move has
                                            ' already set the flag True and added its commands.
                                            Return ReturnValue
                                        ElseIf game.EditObj.OrderType = 25 Then 'Construct Road
                                            If game.EditObj.OrderSubType = 1 Then
                                                ' Road building adds the clicked hex to the road
                                                ' path in TempCoordList only when CanAddRoadToHex
                                                ' accepts it. Other subtypes only send command 40.
                                                If game.HandyFunctionsObj.CanAddRoadToHex(game.SelectX, game.SelectY, _
                                                                game.EditObj.MapSelected, game.EditObj.OrderUnit, game.EditObj.TempCoordList) = True Then
                                                    ' CanAddRoadToHex is given TempCoordList as rebuilt
                                                    ' at the start of this click, holding the previous
                                                    ' and new selected hexes. The clicked hex is
                                                    ' appended, with the selected map, only when it is
                                                    ' accepted.
                                                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, _
                                                                game.EditObj.MapSelected)
                                                    ReturnValue.AddCommand(4, 40)
                                                    ReturnValue.AddCommand(4, 12)
                                                    ReturnValue.AddCommand(4, 66)
                                                End If
                                            End If
                                            ' Subtypes 2 to 5 only send command (4, 40). Any other
                                            ' subtype adds nothing in this branch.
                                            If game.EditObj.OrderSubType = 2 Then
                                                ReturnValue.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 3 Then
                                                ReturnValue.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 4 Then
                                                ReturnValue.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 5 Then
                                                ReturnValue.AddCommand(4, 40)
                                            End If
                                        ElseIf game.EditObj.OrderType = 2 Then 'CreateRoad
                                            ' Order types 2, 12, 11, 13, 14, 35, 36, 33, 15 and 3
                                            ' all send these same two sets, and order 40 adds a
                                            ' second (4, 20) in the first style. A change to one
                                            ' set has to be copied to the others to keep them
                                            ' alike.
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 12 Then 'Move TroopHolder
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 11 Then 'Carry
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 13 Then 'Disembark
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 14 Then 'Embark
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 35 Then 'SetBtrArc
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 36 Then 'RemoveBtr
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 33 Then 'EstArtTar
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 40 Then 'Paradrop
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                                ReturnValue.AddCommand(4, 20)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 15 Then 'AirBaseTransfer
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 3 Then 'Aftermovefire
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 9 Then 'Assault
                                            If game.EditObj.UnitSelected > -1 Then
                                                If Not game.EditObj.OrderTarget = game.EditObj.UnitSelected Then
                                                    If Not game.EditObj.UnitSelected = game.EditObj.OrderUnit Then
                                                        ' A target may be a unit of the turn's regime, or
                                                        ' with RuleVar(528) = 1 a unit of a regime whose
                                                        ' relation is 2.
                                                        If game.Data.Round > 0 And _
                                                            (game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or _
                                                            (game.Data.RuleVar(528) = 1 And game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(game.EditObj.UnitSelected).Regime) = 2)) Then
                                                            game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                            ReturnValue.AddCommand(4, 30)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            Else
                                                ReturnValue.AddCommand(4, 68)
                                                ReturnValue.AddCommand(4, 69)
                                                ReturnValue.AddCommand(4, 67)
                                                ReturnValue.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 6 Then 'SetBase
                                            ' A production base must be a location whose type has
                                            ' MaxProd > 0 and that is owned by the turn's regime,
                                            ' or any such location in the editor.
                                            If game.SelectX > -1 And game.SelectY > -1 Then
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                game.SelectY).Location > -1 Then
                                                    If game.EditObj.InsideSlotty = False Then
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                        game.SelectY).Regime = game.Data.Turn Or game.Data.Round = 0 Then
                                                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                            game.SelectY).Location).Type).MaxProd > 0 Then
                                                                ' OrderLoc changes only when every test passes. A
                                                                ' click on any other hex leaves the previous
                                                                ' OrderLoc in place.
                                                                game.EditObj.OrderLoc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                                                                game.SelectY).Location
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Any other hex is selected as well (an HQ for SET HQ),
                                            ' so the panels follow every click, not only a base.
                                            ReturnValue.AddCommand(4, 44)
                                            ReturnValue.AddCommand(4, 25)
                                            ' Command (4, 18) is left out while ProdFlap is True.
                                            If game.EditObj.ProdFlap = False Then
                                                ReturnValue.AddCommand(4, 18)
                                            End If
                                        ElseIf game.EditObj.OrderType = 45 Then 'SetMobileHQFromMap
                                            If game.EditObj.UnitSelected > -1 Then
                                                ' Only an HQ unit can be picked for this order.
                                                If game.Data.UnitObj(game.EditObj.UnitSelected).isHQ = True Then
                                                    ' OrderUnit is replaced by the clicked HQ. Clicking
                                                    ' a unit that is not an HQ, or a hex with no unit,
                                                    ' adds no commands in this branch.
                                                    game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                    ReturnValue.AddCommand(4, 44)
                                                    ReturnValue.AddCommand(4, 61)
                                                    ReturnValue.AddCommand(4, 18)
                                                End If
                                            End If
                                        ElseIf game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49 Then
                                            ' With both an order unit and a target set, the
                                            ' clicked hex becomes the order's target hex.
                                            If game.EditObj.OrderUnit > -1 And game.EditObj.OrderTarget > -1 Then
                                                ' TargetX and TargetY take the selected hex, but
                                                ' TargetMap is not changed here.
                                                game.EditObj.TargetX = game.SelectX
                                                game.EditObj.TargetY = game.SelectY
                                                ' Command (4, 35) is sent alone when the target hex
                                                ' is set. Otherwise the full set below is sent.
                                                ReturnValue.AddCommand(4, 35)
                                            Else
                                                ReturnValue.AddCommand(4, 44)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 66)
                                            End If
                                        ElseIf game.EditObj.OrderType = 34 Then
                                            ' Order 34 sends no (4, 18), unlike orders 19, 42, 20,
                                            ' 21 and 4 below.
                                            ReturnValue.AddCommand(4, 44)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 66)
                                        ElseIf game.EditObj.OrderType = 19 Or game.EditObj.OrderType = 42 Then
                                            ReturnValue.AddCommand(4, 44)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 66)
                                        ElseIf game.EditObj.OrderType = 20 Then
                                            ReturnValue.AddCommand(4, 44)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 66)
                                        ElseIf game.EditObj.OrderType = 21 Then
                                            ReturnValue.AddCommand(4, 44)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 66)
                                        ElseIf game.EditObj.OrderType = 4 Then
                                            ReturnValue.AddCommand(4, 44)
                                            ReturnValue.AddCommand(4, 20)
                                            ReturnValue.AddCommand(4, 18)
                                            ReturnValue.AddCommand(4, 66)
                                        ElseIf game.EditObj.OrderType = 5 Then
                                            ' Order 5 sends the shortest set. Order types matched
                                            ' by no branch of this chain add nothing here and rely
                                            ' on the shared commands after the click handling.
                                            ReturnValue.AddCommand(4, 44)
                                            ReturnValue.AddCommand(4, 20)
                                        End If
                                    End If
                                Else
                                    ' Reached for any button other than left, except right clicks
                                    ' in play, which returned above.
                                    If game.EditObj.LayerSupplyOn = True Then
                                        ' The trace works the same way as in the right-click
                                        ' branch for play.
                                        If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And _
                                        game.EditObj.RightClickMap = game.EditObj.MapSelected) Then
                                            game.EditObj.SupplyPath = New CoordList
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                            game.EditObj.RightClickMap = game.EditObj.MapSelected
                                            Dim temp1, temp2, temp4, temp5, temp6 As Integer
                                            temp1 = game.EditObj.RightClickX
                                            temp2 = game.EditObj.RightCLickY
                                            temp6 = game.EditObj.RightClickMap
                                            Do While game.EditObj.TempSupCameFrom(temp6).Value(temp1, temp2).onmap = True
                                                game.EditObj.SupplyPath.AddCoord(temp1, temp2, temp6)
                                                temp4 = game.EditObj.TempSupCameFrom(temp6).Value(temp1, temp2).x
                                                temp5 = game.EditObj.TempSupCameFrom(temp6).Value(temp1, temp2).y
                                                temp6 = game.EditObj.TempSupCameFrom(temp6).Value(temp1, temp2).map
                                                temp1 = temp4
                                                temp2 = temp5
                                            Loop
                                        Else
                                            game.EditObj.RightClickX = -1
                                            game.EditObj.RightCLickY = -1
                                            game.EditObj.SupplyPath = Nothing
                                        End If
                                        ' Unlike the play branch, this path does not return. The
                                        ' shared repaint and commands below follow.
                                        ReturnValue.AddCommand(4, 18)
                                        ReturnValue.AddCommand(4, 20)
                                        ReturnValue.AddCommand(4, 44)
                                        ReturnValue.AddCommand(4, 12)
                                    Else
                                        ' Without the supply layer, only order 0 or 26 in the
                                        ' first style adds commands here. Every other case goes
                                        ' straight to the shared block.
                                        If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnValue.AddCommand(4, 18)
                                                ReturnValue.AddCommand(4, 20)
                                                ReturnValue.AddCommand(4, 44)
                                            End If
                                        End If
                                    End If
                                End If

                                ' Normally only the old and new selected hexes are repainted, plus
                                ' the six neighbours when drawing landscape. With a permanent
                                ' overlay in the editor, the whole map is repainted instead.
                                If game.Data.PermanentOverlayUse = False Or (game.Data.PermanentOverlayUse = True And game.Data.Round > 0) Then
                                    ' The old hex is repainted with oldmap and the new one with
                                    ' MapSelected. Clicking the selected hex again repaints that
                                    ' hex twice.
                                    SubPartList(j).PaintCoordinate(Nothing, oldx, oldy, oldmap, 255)
                                    SubPartList(j).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, 255)
                                    If game.Data.Round = 0 And game.EditObj.PencilType = 1 Then
                                        Dim tempn As Coordinate
                                        For d As Integer = 1 To 6
                                            ' Directions 1 to 6 give the six neighbours. A
                                            ' neighbour that lies off the map at an edge is
                                            ' skipped.
                                            tempn = game.HandyFunctionsObj.HexNeighbourSameMap(game.SelectX, game.SelectY, game.EditObj.MapSelected, d)
                                            If tempn.onmap = True Then
                                                SubPartList(j).PaintCoordinate(Nothing, tempn.x, tempn.y, tempn.map, 255)
                                            End If
                                        Next
                                    End If
                                Else
                                    game.EditObj.TempCoordList = New CoordList
                                    SubPartList(j).Paint()
                                    ' Only the full-repaint path sets SubPartFlag for this part.
                                    ' The partial path leaves it as it was.
                                    SubPartFlag(j) = True
                                End If
                                ReturnValue.SetFlag(True)
                                If game.Data.RuleVar(839) = 0 Then
                                    ReturnValue.AddCommand(4, 66)
                                Else
                                    ReturnValue.AddCommand(4, 67)
                                    ReturnValue.AddCommand(4, 9)
                                End If
                                ' Every left click, or click with another button, that gets this
                                ' far returns with the flag True, whatever the order branches
                                ' above did.
                                Return ReturnValue
                            End If
                        End If
                    End If
                End If

            Next

            ' Reached when no subpart contains the point, or the point lies on the map part but
            ' off the map.
            ReturnValue.SetFlag(False)
            Return ReturnValue
        Else
            ReturnValue.SetFlag(False)
            Return ReturnValue
        End If
        '##EndMapHandleMouseClick##

    End Function

    ''' <summary>
    ''' Rebuilds the description line for the hovered hex according to the current order type.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        '##MapHandleMouseMove##
        'This handles mousemovements on the mapwindow. When over a hex, the
        'description line is updated.

        Dim ReturnValue As New WindowReturnClass
        ' The previous text is kept so that, with RuleVar(839) other than 0, command 68 is sent
        ' only when the description changed.
        Dim tempstring As String = game.EditObj.CurrentDescript
        If SubPartCounter > -1 Then
            Dim I As Integer

            For I = 0 To SubPartCounter

                If x > SubPartX(I) And x < SubPartX(I) + SubPartW(I) Then
                    If y > SubPartY(I) And y < SubPartY(I) + SubPartH(I) Then
                        If SubPartID(I) = MapId Then

                            Dim temspr As Coordinate
                            temspr = SubPartList(I).ClickMap((x - SubPartX(I)), (y - SubPartY(I)))
                            ' MouseOverX and MouseOverY change only while the pointer is over a
                            ' hex. Elsewhere they keep the last hovered hex.
                            If temspr.onmap = True Then
                                ' The hovered hex is recorded for every order type, before the
                                ' description branches.
                                game.EditObj.MouseOverX = temspr.x
                                game.EditObj.MouseOverY = temspr.y
                                ' Orders 0 and 6 share the plain hex description, which has two
                                ' variants chosen by LayerSupplyOn.
                                If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 6 Then
                                    If game.EditObj.LayerSupplyOn = False Then

                                        Dim hexx, hexy, amount As Integer
                                        Dim staring As String
                                        ' Str puts a leading space before positive numbers; Trim
                                        ' removes it, giving e.g. "(12,7)".
                                        staring = game.HandyFunctionsObj.GetHexName(temspr.x, temspr.y, temspr.map) & "(" & Trim(Str(temspr.x)) & "," & Trim(Str(temspr.y)) & ")"

                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).Regime = -1 Then
                                            staring = staring & " - Unoccupied Territory"
                                        Else
                                            staring = staring & " - " & game.Data.RegimeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).Regime).Name
                                        End If

                                        ' Per-turn battle and supply figures are shown only in
                                        ' play and when HideAS is False. Zero values are left out.
                                        If game.EditObj.HideAS = False And game.Data.Round > 0 Then
                                            hexx = temspr.x
                                            hexy = temspr.y
                                            ' Each figure is read for the current turn's regime
                                            ' and added in a fixed order. Example: SupplyLost 5
                                            ' and BattleStack 3 give ", SupplyLost = 5,
                                            ' BattleStack = 3".
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).SupplyLost(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).SupplyLost(game.Data.Turn)
                                                staring = staring & ", SupplyLost = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).PowerPointsLost(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).PowerPointsLost(game.Data.Turn)
                                                staring = staring & ", PowerPtsLost = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).SupplyKilled(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).SupplyKilled(game.Data.Turn)
                                                staring = staring & ", SupplyKilled = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).PowerPointsKilled(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).PowerPointsKilled(game.Data.Turn)
                                                staring = staring & ", PowerPtsKilled = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).BattleStack(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).BattleStack(game.Data.Turn)
                                                staring = staring & ", BattleStack = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).BattleStackArt(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).BattleStackArt(game.Data.Turn)
                                                staring = staring & ", BattleStackArt = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).BattleStackAir(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).BattleStackAir(game.Data.Turn)
                                                staring = staring & ", BattleStackAir = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).BattlePenalty(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).BattlePenalty(game.Data.Turn)
                                                staring = staring & ", Battle AP Penalty = " & Trim(Str(amount))
                                            End If
                                        End If

                                        ' CurrentDescript is written only after the full string is
                                        ' built, so the shroud test below can still replace it.
                                        game.EditObj.CurrentDescript = staring
                                    Else
                                        Dim ts1, ts2 As String
                                        ' TempSup holds the AP distance to supply, shown against
                                        ' the maximum RuleVar(3), e.g. " 12" and "40" trimmed to
                                        ' "12ap/40".
                                        ts1 = Trim(Str(game.EditObj.TempSup(temspr.map).Value(temspr.x, temspr.y))) & "ap/"
                                        ts1 = ts1 & Trim(Str(game.Data.RuleVar(3)))
                                        ts2 = ""

                                        ' Each later test overwrites the earlier text, so the last
                                        ' threshold passed wins. This assumes the rising order
                                        ' RuleVar(51) <= RuleVar(52) <= RuleVar(53) <= RuleVar(3).
                                        ' Example: with 10/20/30/40 and a distance of 25, the text
                                        ' ends as ", 50% supply penalty".
                                        If game.EditObj.TempSup(temspr.map).Value(temspr.x, temspr.y) > game.Data.RuleVar(51) Then
                                            ts2 = ", 25% supply penalty"
                                        End If
                                        If game.EditObj.TempSup(temspr.map).Value(temspr.x, temspr.y) > game.Data.RuleVar(52) Then
                                            ts2 = ", 50% supply penalty"
                                        End If
                                        If game.EditObj.TempSup(temspr.map).Value(temspr.x, temspr.y) > game.Data.RuleVar(53) Then
                                            ts2 = ", 75% supply penalty"
                                        End If
                                        If game.EditObj.TempSup(temspr.map).Value(temspr.x, temspr.y) > game.Data.RuleVar(3) Then
                                            ts2 = ", No supply"
                                        End If

                                        ' Sea hexes replace the whole supply text, penalty
                                        ' included.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).LandscapeType).IsSea = True Then
                                            ts1 = "Sea."
                                            ts2 = ""
                                        End If

                                        ' The supply text replaces CurrentDescript outright, and
                                        ' the figures below are appended to it.
                                        game.EditObj.CurrentDescript = ts1 & ts2

                                        Dim hexx, hexy, amount As Integer
                                        hexx = temspr.x
                                        hexy = temspr.y
                                        ' In supply mode only the four supply and power figures
                                        ' are added, not the battle stack and penalty ones, and
                                        ' HideAS is not consulted.
                                        If game.Data.Round > 0 Then
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).SupplyLost(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).SupplyLost(game.Data.Turn)
                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", SupplyLost = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).PowerPointsLost(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).PowerPointsLost(game.Data.Turn)
                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", PowerPtsLost = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).SupplyKilled(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).SupplyKilled(game.Data.Turn)
                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", SupplyKilled = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).PowerPointsKilled(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexx, hexy).PowerPointsKilled(game.Data.Turn)
                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", PowerPtsKilled = " & Trim(Str(amount))
                                            End If

                                            ' The supply-path hint is added only in play, where
                                            ' right clicks trace the path.
                                            game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", Right click a hex to see supply path"

                                        End If
                                    End If
                                    If game.Data.Round > 0 Then
                                        ' Shroud replaces every description built above, supply
                                        ' text included, when the current regime does not see the
                                        ' hex now.
                                        If game.Data.ShrowdOn = True And game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).SeeNow(game.Data.Turn) < 1 Then
                                            game.EditObj.CurrentDescript = "Shrouded..."
                                        End If
                                    End If
                                ElseIf (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And game.Data.Round > 0 Then
                                    ' A cost below 9999 is reachable. Otherwise a positive
                                    ' TempValue2 is shown as the cost that was too high. A
                                    ' non-empty TempString for the hex replaces both.
                                    If game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1 Then
                                        If game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 9999 Then
                                            ' Str is not trimmed here, so a positive number
                                            ' follows two spaces, e.g. "Move Cost =  12".
                                            game.EditObj.CurrentDescript = "Move Cost = " & Str(game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                        Else
                                            If game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) > 0 Then
                                                ' The same spacing applies here, because TempValue2
                                                ' also goes through an untrimmed Str.
                                                game.EditObj.CurrentDescript = "Impossible to move here. Move Cost = " & Str(game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                            Else
                                                game.EditObj.CurrentDescript = "Impossible to move here"
                                            End If
                                        End If
                                        If Len(game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)) > 0 Then
                                            game.EditObj.CurrentDescript = game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                        End If
                                    End If
                                ElseIf game.EditObj.OrderType = 35 Then 'SetBtrArc

                                    Dim TextR As String
                                    ' This default text stays when the hovered hex is not next to
                                    ' the order hex.
                                    TextR = "To far away."
                                    Dim Tindex As Integer
                                    ' The facing runs from the order hex stored in OrderX, OrderY
                                    ' and OrderMap to the hovered hex, not from the selected hex.
                                    Tindex = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, temspr.x, temspr.y, temspr.map)
                                    ' Here only facings above 0 count as a neighbour. The facing
                                    ' is reduced by one to index the side.
                                    If Tindex > 0 Then
                                        Tindex = Tindex - 1
                                        TextR = "No river."
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(Tindex) > -1 Then
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, _
                                            game.EditObj.OrderY).Bridge(Tindex) = True Then
                                                Dim Tintx, Tinty As Integer

                                                ' Int drops the fraction of the unit's demolition
                                                ' points, e.g. 7.8 becomes 7.
                                                Tintx = Int(game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.OrderUnit))
                                                ' Int truncates both sides of the odds. Example:
                                                ' RuleVar(7) = 10 with BridgeCostModifier 1.5 gives
                                                ' 15.
                                                Tinty = Int((game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, _
                                                game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier))

                                                ' Str puts a leading space before each positive
                                                ' number, so the text reads like "chance of  7 :
                                                ' 15".
                                                TextR = "Unit has a chance of " & Str(Tintx) & " : " & Str(Tinty) & " to demolish this bridge. "
                                            Else
                                                TextR = "No bridge."
                                            End If

                                        End If
                                    End If

                                    game.EditObj.CurrentDescript = TextR
                                    ' SetBtrArc returns here and skips the shared command block at
                                    ' the end.
                                    If game.Data.RuleVar(839) = 0 Then
                                        ReturnValue.AddCommand(4, 29)
                                    Else
                                        ReturnValue.AddCommand(4, 44)
                                    End If
                                    ReturnValue.SetFlag(False)
                                    ReturnValue.SetOverlay(False)
                                    Return ReturnValue
                                Else
                                    ' Order 26 sets a fixed text. Order types matched by none of
                                    ' these branches leave CurrentDescript unchanged but still
                                    ' send the shared commands below.
                                    If game.EditObj.OrderType = 26 Then
                                        game.EditObj.CurrentDescript = "The history map"
                                    ElseIf game.EditObj.OrderType = 36 Then 'RemoveBtr

                                        ' The text built in this branch previews bridge or road
                                        ' construction on the side between the order hex and the
                                        ' hovered hex, with its resource, EP and AP costs.
                                        Dim TextR As String
                                        TextR = "To far away."
                                        Dim Tindex As Integer
                                        Tindex = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, temspr.x, temspr.y, temspr.map)
                                        If Tindex > -1 Then
                                            Dim MoveCost As Coordinate
                                            MoveCost = game.HandyFunctionsObj.MoveApCostPreview(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, temspr.x, temspr.y, temspr.map, False, False, False, False, True, False, False, False, -1, 0, 0)

                                            Dim move As Integer

                                            ' MoveApCostPreview returns the AP cost in the x
                                            ' field.
                                            move = MoveCost.x

                                            ' The move must fit within the lowest AP of the unit's
                                            ' subformations, otherwise only "Not enough AP." is
                                            ' shown.
                                            If move <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit, False) Then
                                                ' The facing is reduced to a side index only inside
                                                ' the within-reach branch, after the AP test has
                                                ' passed.
                                                Tindex = Tindex - 1
                                                ' RuleVar(32) is used as a road type index. At -1
                                                ' only bridges can be built here; otherwise roads
                                                ' and bridges are both possible.
                                                If game.Data.RuleVar(32) = -1 Then
                                                    Dim b1 As Boolean
                                                    ' VB's And evaluates both sides, so
                                                    ' CanConstructBridge is called even when this side
                                                    ' has no river.
                                                    b1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(Tindex) > -1 _
                                                    And (game.HandyFunctionsObj.CanConstructBridge(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, Tindex))
                                                    If b1 = True Then
                                                        ' VB's Or evaluates both sides, so RegimeSlot is
                                                        ' indexed even when RuleVar(822) is -1; Math.Max(0,
                                                        ' ...) keeps that index in range. When RuleVar(822)
                                                        ' is -1 no resource is needed. Otherwise slot
                                                        ' RuleVar(822) must hold at least RuleVar(823) +
                                                        ' BridgeCostModifier * RuleVar(825). Example: 2 +
                                                        ' 1.5 * 2 = 5.
                                                        If game.Data.RuleVar(822) = -1 Or _
                                                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) + _
                                                            (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.RuleVar(825)) Then
                                                            'Can build bridge
                                                            If (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, _
                                                            game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * _
                                                                                      game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, _
                                                            temspr.y).LandscapeType).RoadCostModifier) <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                ' The EP cost multiplies the river type's
                                                                ' BridgeCostModifier, the EPCost of BridgeObj(0) and
                                                                ' the RoadCostModifier of the hovered hex's
                                                                ' landscape. Example: 1.5 * 10 * 2 = 30 EP, shown as
                                                                ' affordable when GetUnitEP is at least 30.
                                                                TextR = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, _
                                                                game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, _
                                                                temspr.y).LandscapeType).RoadCostModifier) & " EP"
                                                            Else
                                                                TextR = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, _
                                                                game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, _
                                                                temspr.y).LandscapeType).RoadCostModifier) & " EP"
                                                            End If
                                                        Else
                                                            'Cannot build bridge
                                                            TextR = "Not enough resources to build bridge."
                                                            ' The amount shown is RuleVar(823) +
                                                            ' BridgeCostModifier * RuleVar(825), followed by the
                                                            ' name of resource slot RuleVar(822). Example: 2 +
                                                            ' 1.5 * 2 gives 5.
                                                            If game.Data.RuleVar(822) > -1 Then
                                                                TextR = TextR & ". " & Str(game.Data.RuleVar(823) + _
                                                                (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.RuleVar(825))) & "x " & _
                                                                game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                            End If
                                                        End If
                                                    Else
                                                        ' Reached when the side has no river or
                                                        ' CanConstructBridge refuses it.
                                                        TextR = "Not a suitable location for a bridge."
                                                    End If
                                                Else
                                                    Dim b1 As Boolean
                                                    ' A bridge can be offered only where a river crosses
                                                    ' this side and no bridge stands yet. Otherwise the
                                                    ' road rules below apply.
                                                    b1 = (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(Tindex) > -1) And _
                                                    (Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(Tindex) = True)
                                                    If b1 = True Then

                                                        ' Same resource rule as the bridge branch above.
                                                        ' Math.Max(0, ...) is needed because Or does not
                                                        ' short-circuit and RuleVar(822) may be -1.
                                                        If game.Data.RuleVar(822) = -1 Or _
                                                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) + _
                                                            (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.RuleVar(825)) Then
                                                            'Can build bridge
                                                            If (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, _
                                                            game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * _
                                                                                      game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, _
                                                            temspr.y).LandscapeType).RoadCostModifier) <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                TextR = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, _
                                                                game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, _
                                                                temspr.y).LandscapeType).RoadCostModifier) & " EP"
                                                                ' In this branch the resource amount is also
                                                                ' appended to a successful bridge cost. The
                                                                ' RuleVar(32) = -1 branch does not do this.
                                                                If game.Data.RuleVar(822) > -1 Then
                                                                    TextR = TextR & ". " & Str(game.Data.RuleVar(823) + _
                                                                    (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.RuleVar(825))) & "x " & _
                                                                    game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                End If
                                                            Else
                                                                TextR = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, _
                                                                game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, _
                                                                temspr.y).LandscapeType).RoadCostModifier) & " EP"
                                                            End If
                                                        Else
                                                            'Cannot build bridge
                                                            TextR = "Not enough resources to build bridge."
                                                            If game.Data.RuleVar(822) > -1 Then
                                                                TextR = TextR & ". " & Str(game.Data.RuleVar(823) + _
                                                                (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(Tindex)).BridgeCostModifier * game.Data.RuleVar(825))) & "x " & _
                                                                game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                            End If
                                                        End If
                                                    Else
                                                        'Not a suitable location for a bridge!
                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).LandscapeType).CanBuildRoad = False Then
                                                            TextR = "You are not allowed to build roads on this landscape type"
                                                        Else
                                                            ' Side without a road: a new road of type
                                                            ' RuleVar(32). Side with a road of type
                                                            ' RuleVar(821): an upgrade costed with type
                                                            ' RuleVar(821).
                                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(Tindex) = -1 Then
                                                                'Adding road
                                                                If game.Data.RuleVar(822) = -1 Or _
                                                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) Then
                                                                    'Can be constructed
                                                                    If game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).LandscapeType).RoadCostModifier <= _
                                                            game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                        ' Adding a road needs at least RuleVar(823) in the
                                                                        ' resource slot, unless RuleVar(822) is -1. Its EP
                                                                        ' cost is the EPCost of road type RuleVar(821)'s
                                                                        ' counterpart RuleVar(32) times the hovered
                                                                        ' landscape's RoadCostModifier. Example: 4 * 1.5 = 6
                                                                        ' EP.
                                                                        TextR = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * _
                                                                        game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).LandscapeType).RoadCostModifier) & " EP"
                                                                        If game.Data.RuleVar(822) > -1 Then
                                                                            TextR = TextR & ". " & Str(game.Data.RuleVar(823)) & "x " & _
                                                                            game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                        End If
                                                                    Else
                                                                        TextR = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    End If
                                                                Else
                                                                    'Cannot be constructed
                                                                    TextR = "Not enough resources to construct road."
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        TextR = TextR & ". " & Str(game.Data.RuleVar(823)) & "x " & _
                                                                        game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                    End If
                                                                End If
                                                            ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(Tindex) = game.Data.RuleVar(821) Then
                                                                'Upgrading road

                                                                If game.Data.RuleVar(822) = -1 Or _
                                                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(824) Then
                                                                    'Can be constructed
                                                                    If game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).LandscapeType).RoadCostModifier <= _
                                                       game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                        ' An upgrade checks the resource slot against
                                                                        ' RuleVar(824). Its EP cost is the EPCost of road
                                                                        ' type RuleVar(821) times the hovered landscape's
                                                                        ' RoadCostModifier.
                                                                        TextR = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * _
                                                                        game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).LandscapeType).RoadCostModifier) & " EP"
                                                                        If game.Data.RuleVar(822) > -1 Then
                                                                            TextR = TextR & ". " & Str(game.Data.RuleVar(823)) & "x " & _
                                                                            game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                        End If
                                                                    Else
                                                                        TextR = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(temspr.x, temspr.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    End If
                                                                Else
                                                                    'Cannot be constructed
                                                                    TextR = "Not enough resources to construct road."
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        TextR = TextR & ". " & Str(game.Data.RuleVar(823)) & "x " & _
                                                                        game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                    End If

                                                                End If
                                                            Else
                                                                'Upgrading conditions not met
                                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(Tindex) > -1 And _
                                                                Not (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(Tindex) = game.Data.RuleVar(821) And game.Data.RuleVar(820) > -1) Then

                                                                    ' This branch is reached when the side already holds
                                                                    ' a road of a type other than RuleVar(821).
                                                                    TextR = "Already road/bridge here."
                                                                Else

                                                                    'Cannot be constructed
                                                                    TextR = "Not enough resources to construct road."
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        TextR = TextR & ". " & Str(game.Data.RuleVar(823)) & "x " & _
                                                                        game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                ' The AP cost is added to whatever text was chosen
                                                ' for a hex within reach.
                                                TextR = TextR & " AP Cost = " & move.ToString
                                            Else
                                                ' Only this text is shown when the move costs too
                                                ' much, and the AP cost is not appended.
                                                TextR = "Not enough AP. "
                                            End If
                                        End If

                                        game.EditObj.CurrentDescript = TextR
                                    End If
                                End If

                                ' Hover never sets the redraw flag; it only sends the commands
                                ' that refresh the text.
                                If game.Data.RuleVar(839) = 0 Then
                                    ReturnValue.AddCommand(4, 29)
                                Else

                                    If Not tempstring = game.EditObj.CurrentDescript Then
                                        ReturnValue.AddCommand(4, 68)
                                    End If
                                End If
                                ReturnValue.SetFlag(False)
                                ReturnValue.SetOverlay(False)
                                Return ReturnValue
                            End If
                        End If
                    End If
                End If

            Next
            ' Reached when the pointer is outside every subpart, or over the map part where there
            ' is no hex. CurrentDescript keeps its old value in that case.
            ReturnValue.SetFlag(False)
            ReturnValue.SetOverlay(False)
            Return ReturnValue
        Else

            ReturnValue.SetFlag(False)
            ReturnValue.SetOverlay(False)
            Return ReturnValue
        End If
        '##EndMapHandleMouseMove##

    End Function

    ''' <summary>
    ''' Places a location of type PencilData1 on the selected hex. It returns -1 when a prompt is
    ''' cancelled or refused.
    ''' </summary>
    Public Function EditorPlaceLocation()
        ' tempi is set only when the hex has no owner, and it is read further down only in that
        ' same case.
        Dim tempi As Integer
        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                        game.SelectY).Regime = -1 Then
            Dim temps As String
            ' The people number is asked only for unowned hexes. Owned hexes take their regime's
            ' People value below.
            temps = InputBox("Give People # for town...", "Advanced Tactics : Gold Edition")
            ' InputBox returns an empty string both on Cancel and for an empty answer. Either one
            ' stops the placement before anything is changed.
            If temps = "" Then
                Return -1
            End If
            ' Val reads the leading number of the text, so "12abc" gives 12, and text without
            ' digits gives 0, which passes the test below. A fraction is rounded when it is stored
            ' in the Integer.
            tempi = Val(temps)

            ' -1 and values above PeopleCounter are refused.
            If tempi = -1 Or tempi > game.Data.PeopleCounter Then
                MsgBox("Invalid people#", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                Return -1
            End If
        End If

        Dim tname As String
        ' The prompt offers the hex's own name. An empty answer, which includes Cancel, stops the
        ' placement.
        tname = InputBox("Give Name for this location...", "Advanced Tactics : Gold Edition", game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                        game.SelectY).Name)

        If tname = "" Then
            Return -1
        End If

        Dim tregime As Integer
        ' The owner is read before the landscape may be overdrawn below.
        tregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
                        game.SelectY).Regime
        ' Some location types force their own landscape and sprite onto the hex.
        If game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr > -1 Then
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).LandscapeType = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).SpriteNr = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawSpriteNr
        End If
        ' Every change, the landscape overdraw included, comes after both prompts. A cancel in
        ' this method therefore leaves the hex and the location list as they were.
        game.Data.AddLoc(game.SelectX, game.SelectY, game.EditObj.MapSelected)
        ' The new location is taken as the one at LocCounter after AddLoc.
        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
        game.SelectY).Location = game.Data.LocCounter

        ' tregime is -1 exactly when the people prompt ran, so tempi has always been set whenever
        ' it is used below. An owned hex copies its regime's People value instead.
        If tregime > -1 Then
            game.Data.LocObj(game.Data.LocCounter).People = game.Data.RegimeObj(tregime).People
        Else
            game.Data.LocObj(game.Data.LocCounter).People = tempi
        End If

        ' All four production slots start empty, and structure starts full for the type.
        game.Data.LocObj(game.Data.LocCounter).Production(0) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
        game.Data.LocObj(game.Data.LocCounter).StructuralPts = _
        game.Data.LocTypeObj(game.EditObj.PencilData1).StructuralPts
        ' The new location starts with HQ -1. It then gets its type from PencilData1 and its name
        ' from the prompt.
        game.Data.LocObj(game.Data.LocCounter).HQ = -1
        game.Data.LocObj(game.Data.LocCounter).Type = game.EditObj.PencilData1
        game.Data.LocObj(game.Data.LocCounter).Name = tname

    End Function

    ''' <summary>
    ''' Recolours the connected region on the selected map that shares the selected hex's regime and
    ''' sea/land kind. The editor's regime pencil calls it in fill mode.
    ''' </summary>
    Public Function regimeFill(ByVal newreg As Integer)
        ' TestMap records the round in which each hex was reached. Entries never set are Nothing,
        ' which compares as 0 here and means "not reached yet". Array bounds are inclusive,
        ' matching the 0 To MapWidth / MapHeight loops below.
        Dim TestMap(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object

        ' Only the selected hex is marked at the start, so level 1 is painted in the first round.
        TestMap(game.SelectX, game.SelectY) = 1
        Dim tempcolor As Integer
        Dim tempare As Coordinate
        Dim onw, isw As Boolean
        ' The starting regime is read before any hex is painted. The match test below therefore
        ' compares against the old owner, not against newreg.
        tempcolor = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).Regime
        isw = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).LandscapeType).IsSea

        Dim Checking As Integer = 1
        Dim count As Integer
        ' Breadth-first fill by rounds. Hexes marked with count are painted, and their unreached
        ' matching neighbours get count + 1. Example: the start is 1, its neighbours 2, theirs 3.
        ' The loop ends in the first round that finds no hex at level count. Every round scans the
        ' whole map.
        Do While Checking = 1
            Checking = 0
            ' A fill that reaches hexes N steps away runs N + 1 rounds, each a full scan. Example:
            ' a 100 by 80 map has 101 * 81 = 8,181 entries with the inclusive bounds, so a region
            ' 30 steps deep costs 31 scans of them.
            count = count + 1
            For x As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For y As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    ' Reached hexes are never unmarked, so the fill ends even when newreg equals
                    ' the starting regime.
                    If TestMap(x, y) = count Then
                        Checking = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Regime = newreg

                        For d As Integer = 1 To 6
                            tempare = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, game.EditObj.MapSelected, d)
                            If tempare.onmap = True Then
                                ' A neighbour already marked at any level is skipped, so each
                                ' reached hex is marked and painted once.
                                If TestMap(tempare.x, tempare.y) = 0 Then
                                    ' The fill spreads only across hexes with the starting hex's
                                    ' regime and the same sea/land kind, so a land fill never
                                    ' leaks into sea hexes of the same owner.
                                    If game.Data.MapObj(tempare.map).HexObj(tempare.x, tempare.y).Regime = tempcolor Then
                                        onw = game.Data.LandscapeTypeObj(game.Data.MapObj(tempare.map).HexObj(tempare.x, _
                                        tempare.y).LandscapeType).IsSea
                                        If onw = isw Then
                                            TestMap(tempare.x, tempare.y) = count + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop
    End Function

    ''' <summary>
    ''' Called by the area-code pencil in fill mode, with PencilData1 as the slot and PencilData2 as
    ''' the code.
    ''' </summary>
    Public Function areacodeFill(ByVal slot As Integer, ByVal code As Integer)
        Dim TestMap(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object

        TestMap(game.SelectX, game.SelectY) = 1
        Dim tempcolor As Integer
        Dim tempare As Coordinate
        Dim onw, isw As Boolean
        ' The starting code in this slot is read before painting, so neighbours are compared with
        ' the old code. Other AreaCode slots play no part in the match.
        tempcolor = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).AreaCode(slot)
        isw = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).LandscapeType).IsSea

        Dim Checking As Integer = 1
        Dim count As Integer
        ' Same round-by-round flood as regimeFill. It spreads over hexes with the starting hex's
        ' code in this slot and the same sea/land kind. Only this one AreaCode slot is changed.
        Do While Checking = 1
            Checking = 0
            count = count + 1
            For x As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For y As Integer = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight

                    If TestMap(x, y) = count Then
                        Checking = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, _
                        y).AreaCode(slot) = code

                        For d As Integer = 1 To 6
                            tempare = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, game.EditObj.MapSelected, d)
                            If tempare.onmap = True Then
                                If TestMap(tempare.x, tempare.y) = 0 Then
                                    If game.Data.MapObj(tempare.map).HexObj(tempare.x, _
                                    tempare.y).AreaCode(slot) = tempcolor Then
                                        onw = game.Data.LandscapeTypeObj(game.Data.MapObj(tempare.map).HexObj(tempare.x, _
                                        tempare.y).LandscapeType).IsSea
                                        If onw = isw Then
                                            TestMap(tempare.x, tempare.y) = count + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                Next
            Next
        Loop
    End Function

    ''' <summary>
    ''' Called by the landscape pencil in fill mode, with PencilData1 as the landscape type and
    ''' PencilData2 as the sprite.
    ''' </summary>
    Public Function landscapeFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim TestMap(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object

        TestMap(game.SelectX, game.SelectY) = 1
        Dim tempcolor1, tempcolor2 As Integer
        Dim tempare As Coordinate
        ' A neighbour must match both the starting type and the starting sprite. Example: a
        ' neighbour with the same LandscapeType but another SpriteNr is not entered and keeps its
        ' terrain.
        tempcolor1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).LandscapeType
        tempcolor2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).SpriteNr

        Dim Checking As Integer = 1
        Dim count As Integer
        ' Same round-by-round flood as regimeFill. It spreads over hexes matching both the
        ' starting LandscapeType and SpriteNr.
        Do While Checking = 1
            Checking = 0
            count = count + 1
            Dim tm As Integer
            ' tm is read again each round, but it holds the same MapSelected throughout because
            ' nothing in the loop changes it.
            tm = game.EditObj.MapSelected
            For x As Integer = 0 To game.Data.MapObj(tm).MapWidth
                For y As Integer = 0 To game.Data.MapObj(tm).MapHeight

                    ' The starting hex is always painted, even when it holds a location. Only
                    ' spreading into other hexes is stopped by a location.
                    If TestMap(x, y) = count Then
                        Checking = 1
                        game.Data.MapObj(tm).HexObj(x, _
                        y).LandscapeType = newland
                        game.Data.MapObj(tm).HexObj(x, _
                        y).SpriteNr = newspr
                        game.HandyFunctionsObj.RandomizeHex(x, y, tm)
                        ' Sea landscape cannot keep an owner, so each painted hex loses its
                        ' regime, as with single-hex drawing.
                        If game.Data.LandscapeTypeObj(newland).IsSea = True Then
                            game.Data.MapObj(tm).HexObj(x, y).Regime = -1
                        End If

                        For d As Integer = 1 To 6
                            tempare = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, tm, d)
                            If tempare.onmap = True Then
                                If TestMap(tempare.x, tempare.y) = 0 Then
                                    If game.Data.MapObj(tm).HexObj(tempare.x, _
                                    tempare.y).LandscapeType = tempcolor1 And game.Data.MapObj(tm).HexObj(tempare.x, _
                                    tempare.y).SpriteNr = tempcolor2 Then
                                        ' Hexes with a location are never entered, so a fill
                                        ' cannot silently change terrain under a town.
                                        If game.Data.MapObj(tm).HexObj(tempare.x, _
                                    tempare.y).Location = -1 Then
                                            TestMap(tempare.x, tempare.y) = count + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                Next
            Next
        Loop
    End Function

    ''' <summary>
    ''' Called by the special-terrain pencil in fill mode. newland and newspr become SpecialType and
    ''' SpecialSprite.
    ''' </summary>
    Public Function specialFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim TestMap(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object

        TestMap(game.SelectX, game.SelectY) = 1
        Dim tempcolor1, tempcolor2 As Integer
        Dim tempare As Coordinate
        ' The start values are read before painting. If newland and newspr equal them, every
        ' reached hex is rewritten with the same values, and the fill still ends because TestMap
        ' marks are never cleared.
        tempcolor1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).SpecialType
        tempcolor2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, _
            game.SelectY).SpecialSprite

        Dim Checking As Integer = 1
        Dim count As Integer
        ' Same round-by-round flood as regimeFill. It matches SpecialType and SpecialSprite of the
        ' starting hex. It has no sea or location limit.
        Do While Checking = 1
            Checking = 0
            count = count + 1
            Dim tm As Integer
            tm = game.EditObj.MapSelected
            For x As Integer = 0 To game.Data.MapObj(tm).MapWidth
                For y As Integer = 0 To game.Data.MapObj(tm).MapHeight

                    If TestMap(x, y) = count Then
                        Checking = 1
                        game.Data.MapObj(tm).HexObj(x, _
                        y).SpecialType = newland
                        game.Data.MapObj(tm).HexObj(x, _
                        y).SpecialSprite = newspr

                        For d As Integer = 1 To 6
                            tempare = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, tm, d)
                            If tempare.onmap = True Then
                                If TestMap(tempare.x, tempare.y) = 0 Then
                                    If game.Data.MapObj(tm).HexObj(tempare.x, _
                                    tempare.y).SpecialType = tempcolor1 And game.Data.MapObj(tm).HexObj(tempare.x, _
                                    tempare.y).SpecialSprite = tempcolor2 Then
                                        TestMap(tempare.x, tempare.y) = count + 1
                                    End If
                                End If
                            End If
                        Next
                    End If

                Next
            Next
        Loop
    End Function

    ''' <summary>
    ''' Called after an action card or combat popup. It clears the area selection set for the card
    ''' and repaints the map.
    ''' </summary>
    Public Sub PopUpRefresh()
        'This function is to make sure the screen is refreshed after a actioncardpopup

        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1
        ' All the Area fields are cleared before DoRefresh, so the full repaint runs with no area
        ' selection set.
        DoRefresh()

    End Sub

End Class
