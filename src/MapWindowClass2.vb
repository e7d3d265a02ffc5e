''' <summary>
''' Map window that holds a single map part filling the whole window. It routes timer ticks, clicks
''' and mouse moves to scrolling, battle animation, editor painting and in-game orders. Round 0 is
''' treated as the editor and any later round as play. Every handler answers with a
''' WindowReturnClass whose commands and flag tell the caller what else to redraw. The command sets
''' differ by RuleVar(839), so any new case needs both variants.
''' </summary>
Public Class MapWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Id returned by AddSubPart for the single map part. SubpartNr(MapId) turns it into the
    ''' current index into SubPartList. The click and move handlers compare SubPartID(i) with it to
    ''' know that the part under the pointer is the map.
    ''' </summary>
    Dim MapId As Integer
    ''' <summary>
    ''' Bottom margin passed to the constructor. The window and the map part are both ScreenHeight
    ''' minus this value tall.
    ''' </summary>
    Dim minheight As Integer
    ''' <summary>
    ''' Right margin passed to the constructor, 200 by default. The window and the map part are both
    ''' ScreenWidth minus this value wide.
    ''' </summary>
    Dim minwidth As Integer
    ''' <summary>
    ''' Tick counter used only while Zoom is 1. It cycles 0, 1, then 2, which is reset to 0. It
    ''' keeps its value when Zoom moves away from 1, so a later stretch at Zoom 1 goes on from the
    ''' phase it was left in.
    ''' </summary>
    Dim ZoomTimer As Integer
    Dim LastZoom As Single

    ''' <summary>
    ''' Window and map part are sized to the screen minus the given bottom and right margins. The
    ''' map part sits at 0,0 and fills the window.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200, Optional ByVal tZoomLevel As Integer = -2)
        ' Example: a 1280 by 1024 screen with the default margins (0 at the bottom, 200 on the
        ' right) gives a window 1080 wide and 1024 high. Only the two size arguments are computed
        ' here. Every other base constructor argument is a fixed value.
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        ' The margins are stored only after MyBase.New, because in Visual Basic the base
        ' constructor call has to be the first statement of the constructor.
        minheight = tminheight
        minwidth = tminwidth

        ' The map part gets exactly the window's size and sits at 0,0. So a window coordinate
        ' minus SubPartX and SubPartY gives the same point in map part coordinates. The zoom level
        ' argument, -2 by default, goes straight to MapPartClass.
        MapId = AddSubPart(New MapPartClass(tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, tGame, False, tZoomLevel), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, 0)

        ' The highlight list is cleared so no path from an earlier window is drawn on the first
        ' paint.
        game.EditObj.TempCoordList = New CoordList

        ' SubpartNr converts the stored id to a list index at call time instead of assuming index
        ' 0. The part is painted once here, so a picture exists before the first tick, click or
        ' DoRefresh.
        SubPartList(SubpartNr(MapId)).Paint()

        mapframe = True

    End Sub
    ''' <summary>
    ''' Overridden with no body, so this window shows no tooltip.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

    End Sub
    ''' <summary>
    ''' Called on each timer tick. The checks run in a fixed order: the Zoom 1 throttle, the
    ''' minimized test, at most one pending scroll request, then the battle countdown. The battle
    ''' branch runs only when no scroll request was served and the AI thread is not running.
    ''' Otherwise control reaches the end with the flag False. A True flag means something changed
    ''' and the caller should redraw using the commands added to the result.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass

        Dim i As Integer, i2 As Integer
        Dim tret As New WindowReturnClass
        Dim tcoord As Coordinate
        Dim tresult As OrderResult
        Dim tedit As EditClass

        ' At Zoom 1 every other tick is skipped. ZoomTimer reaches 1 and returns, then on the next
        ' tick it reaches 2, resets to 0 and goes on, so the tick rate halves.
        If game.EditObj.Zoom = 1 Then
            ' ZoomTimer is only advanced at Zoom 1. At any other zoom the throttle is skipped and
            ' every tick is handled in full.
            ZoomTimer += 1
            If ZoomTimer = 1 Then Return tret

            ZoomTimer = 0
        End If

        ' A minimized window does no work, except while a battle timer runs, so pending combat
        ' still resolves.
        If game.FormRef.WindowState = FormWindowState.Minimized And game.EditObj.BattleTimerActive = False Then Return tret

        ' ScrollDir is a one-shot request cleared before use, so each request scrolls one step. It
        ' is routed through HandleKeyPress as the arrow key codes 38 up, 39 right, 40 down and 37
        ' left. Scrolling waits while a battle animation runs.
        If game.EditObj.ScrollDir = 1 And game.EditObj.BattleTimerActive = False Then

            game.EditObj.ScrollDir = 0
            ' HandleKeyPress builds its own WindowReturnClass, which replaces the empty tret. Its
            ' flag is then forced True whatever the key handler chose. The redraw commands are
            ' appended to any commands the key handler already added.
            tret = HandleKeyPress(38)
            tret.SetFlag(True)
            ' The RuleVar(839) = 0 variant sends two commands and any other value sends four. All
            ' four scroll branches use the same pair and the same four.
            If game.Data.RuleVar(839) = 0 Then
                tret.AddCommand(4, 18)
                tret.AddCommand(4, 66)
            Else
                tret.AddCommand(4, 67)
                tret.AddCommand(4, 68)
                tret.AddCommand(4, 9)
                tret.AddCommand(4, 69)
            End If
            ' Returning here limits each tick to one scroll step. Scrolling only happens while no
            ' battle timer runs, so skipping the battle branch on this tick loses no combat work.
            Return tret

        ElseIf game.EditObj.ScrollDir = 2 And game.EditObj.BattleTimerActive = False Then

            game.EditObj.ScrollDir = 0
            ' Same handling as the up request, with key code 39.
            tret = HandleKeyPress(39)
            tret.SetFlag(True)
            If game.Data.RuleVar(839) = 0 Then
                tret.AddCommand(4, 18)
                tret.AddCommand(4, 66)
            Else
                tret.AddCommand(4, 67)
                tret.AddCommand(4, 68)
                tret.AddCommand(4, 9)
                tret.AddCommand(4, 69)
            End If
            Return tret

        ElseIf game.EditObj.ScrollDir = 3 And game.EditObj.BattleTimerActive = False Then

            game.EditObj.ScrollDir = 0
            ' Same handling as the up request, with key code 40.
            tret = HandleKeyPress(40)
            tret.SetFlag(True)
            If game.Data.RuleVar(839) = 0 Then
                tret.AddCommand(4, 18)
                tret.AddCommand(4, 66)
            Else
                tret.AddCommand(4, 67)
                tret.AddCommand(4, 68)
                tret.AddCommand(4, 9)
                tret.AddCommand(4, 69)
            End If
            Return tret

        ElseIf game.EditObj.ScrollDir = 4 And game.EditObj.BattleTimerActive = False Then

            game.EditObj.ScrollDir = 0
            ' Same handling as the up request, with key code 37.
            tret = HandleKeyPress(37)
            tret.SetFlag(True)
            If game.Data.RuleVar(839) = 0 Then
                tret.AddCommand(4, 18)
                tret.AddCommand(4, 66)
            Else
                tret.AddCommand(4, 67)
                tret.AddCommand(4, 68)
                tret.AddCommand(4, 9)
                tret.AddCommand(4, 69)
            End If
            Return tret

        ElseIf game.AIThreadRunning = False Then

            If game.EditObj.BattleTimerActive = True Then

                ' The attack sound plays only while BattleAnimNr is 0. That is the first tick of a
                ' battle, because the frame counter is raised or reset every tick after that.
                If game.EditObj.BattleAnimNr = 0 Then
                    If game.EditObj.SoundOn = True Then
                        ' The wave path is built from AppPath, so the sound folder is looked up
                        ' under the application directory. A SoundOn of False only mutes the
                        ' sound. The frame counter and the deadline check below run the same way.
                        SoundMod.PlayAWave(game.AppPath & "sound/att_arm3.wav", game.EditObj, False)
                    End If
                End If

                ' Once the deadline passes, the timer flag and frame counter are cleared before
                ' combat starts, so later ticks cannot start the same combat twice. Target hex and
                ' units come from TargetX, TargetY, TargetMap and TempUnitList.
                If DateTime.Compare(Date.Now, game.EditObj.BattleTimer) > 0 Then

                    game.EditObj.BattleTimerActive = False
                    game.EditObj.BattleAnimNr = 0

                    ' A new CombatClass replaces whatever TempCombat held, so each finished
                    ' countdown starts combat on a fresh object.
                    game.TempCombat = New CombatClass(game)
                    tcoord = New Coordinate
                    tcoord.x = game.EditObj.TargetX
                    tcoord.y = game.EditObj.TargetY
                    tcoord.map = game.EditObj.TargetMap
                    ' OrderType is passed on unchanged, so combat receives the order that was
                    ' active when the timer was armed. Only tresult.OK is read from the result.
                    tresult = game.TempCombat.Init(tcoord, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)

                    If tresult.OK = True Then

                        ' The RuleVar(839) = 1 variant asks for popup 7 through command (5, 10)
                        ' and registers PopUpRefresh as the delegate, which later clears the area
                        ' fields and repaints the map. The other variant sends command (3, 5) and
                        ' registers no delegate.
                        If game.Data.RuleVar(839) = 1 Then
                            game.EditObj.PopupValue = 7
                            tret.AddCommand(5, 10)
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                            tret.SetFlag(True)
                            Return tret
                        Else
                            tret.AddCommand(3, 5)
                            tret.SetFlag(True)
                            Return tret
                        End If

                    Else
                        ' When Init fails, no command is added, only the flag. The timer flag was
                        ' already cleared, so the countdown does not restart and this combat is
                        ' dropped.
                        tret.SetFlag(True)
                        Return tret
                    End If

                Else
                    tedit = game.EditObj
                    ' The frame grows by 2 per handled tick and stops at 32. It reaches the cap
                    ' after 16 ticks, or 32 ticks at Zoom 1. Only the target hex is repainted.
                    tedit.BattleAnimNr = tedit.BattleAnimNr + 2
                    ' Example: the counter runs 2, 4, and so on up to 32. At 30 the next tick
                    ' gives 32. At 32 the sum of 34 is clamped back to 32 and stays there until
                    ' the deadline resets it to 0.
                    If game.EditObj.BattleAnimNr > 32 Then game.EditObj.BattleAnimNr = 32
                    ' Only the target hex is redrawn, with full alpha 255 and on MapSelected.
                    ' TargetMap is not used for this repaint.
                    SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected, 255)
                    PaintCurrentBitmap(MapId)
                    tret.SetFlag(True)
                    ' While the animation runs, the 0 variant sends one command and the other
                    ' variant three.
                    If game.Data.RuleVar(839) = 0 Then
                        tret.AddCommand(4, 66)
                    Else
                        tret.AddCommand(4, 67)
                        tret.AddCommand(4, 68)
                        tret.AddCommand(4, 9)
                    End If
                    Return tret
                End If

            Else
                ' A tick with no scroll request and no battle running changes nothing. The False
                ' flag tells the caller that no redraw is needed.
                tret.SetFlag(False)
                Return tret
            End If

        End If

        ' Reached only when no scroll request was served and the AI thread is running.
        tret.SetFlag(False)
        Return tret

    End Function
    ''' <summary>
    ''' Full repaint of the map part. It is used after fills and popups where many hexes may have
    ''' changed.
    ''' </summary>
    Public Overrides Sub DoRefresh()

        SubPartList(SubpartNr(MapId)).Paint()

    End Sub
    ''' <summary>
    ''' Finds the part under the click, turns a click on the map part into a hex and updates the
    ''' selection. It then branches on the button, on the round (0 for the editor, above 0 for play)
    ''' and on OrderType. Branches that finish a move, open a popup or refuse an action return early
    ''' with their own commands. All others fall through to the shared hex repaint and the final
    ''' commands. A click on no part or off the map returns with the flag False.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        'Return object
        Dim ret As New WindowReturnClass

        Dim tcoord As Coordinate
        Dim tresult As New OrderResult, temp As Integer, i As Integer, i2 As Integer
        Dim tempResult As Integer
        Dim tempfacing As Integer, tempfacingcombo As Integer
        Dim pathx As Integer, pathy As Integer, pathmap As Integer
        Dim nextx As Integer, nexty As Integer, nextmap As Integer
        Dim locnr As Integer, prodnr As Integer
        Dim tResult2 As CanProduceItemResult

        ' A SubPartCounter of -1 means no part was added, and the method returns with the flag
        ' False.
        If SubPartCounter > -1 Then

            For i = 0 To SubPartCounter

                ' Strict comparisons: a click exactly on a part's border hits no part.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        ' SubPartID(i) holds the id given by AddSubPart. It is compared with MapId
                        ' instead of trusting that the map part sits at index 0.
                        temp = SubPartID(i)

                        If temp = MapId Then

                            Dim tempselx As Integer, tempsely As Integer, tempmap As Integer

                            ' The previous selection is kept so it can be repainted afterwards and
                            ' restored when a move is refused.
                            tempselx = game.SelectX
                            tempsely = game.SelectY
                            ' MapSelected is saved as well, so the old selection can be redrawn on
                            ' the map it was shown on.
                            tempmap = game.EditObj.MapSelected

                            ' ClickMap takes coordinates relative to the part's top-left corner.
                            ' The Coordinate it returns carries onmap, x and y, plus the data1 and
                            ' penalty values handed to ClickOnHexGivesUnit below.
                            tcoord = SubPartList(i).ClickMap(x - SubPartX(i), y - SubPartY(i))

                            ' An off-map click leaves the selection untouched and goes on to the
                            ' next part. With a single part it ends in the flag-False return.
                            If tcoord.onmap = True Then

                                'controlla se il tutorial non impedisce questo movimento
                                If game.EditObj.TutMode = True And game.EditObj.OrderType > 0 And game.EditObj.OrderType < 9999 Then
                                    ' A TutX of -1 turns the tutorial limit off. OrderType 0 and
                                    ' values of 9999 or more are never limited. A refused click
                                    ' returns before the selection changes and carries no
                                    ' commands.
                                    If game.EditObj.TutX > -1 Then
                                        If Not (game.EditObj.TutX = tcoord.x And game.EditObj.TutY = tcoord.y) Then
                                            'mapclick non permesso
                                            Return ret
                                        End If
                                    End If
                                End If


                                ' The new selection is written before ClickOnHexGivesUnit, so that
                                ' call and every branch below see the clicked hex. The full-hex
                                ' and already-in-hex refusals write the saved X and Y back.
                                game.SelectX = tcoord.x
                                game.SelectY = tcoord.y

                                ' The fourth argument tells ClickOnHexGivesUnit whether the
                                ' clicked hex differs from the previous selection.
                                If tempselx = game.SelectX And tempsely = game.SelectY Then
                                    ' The result is the unit the click picks. The order 9 and
                                    ' order 45 branches test UnitSelected > -1, so -1 stands for
                                    ' no unit there.
                                    tempResult = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, b, tcoord.data1, tcoord.penalty)
                                Else
                                    tempResult = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, b, tcoord.data1, tcoord.penalty)
                                End If

                                ' A different unit invalidates the selected subformation index.
                                If Not game.EditObj.UnitSelected = tempResult Then
                                    game.EditObj.SFSelected = -1
                                End If

                                ' UnitSelected is overwritten on every map click, editor clicks
                                ' included, before any order handling runs. Later branches read
                                ' this new value.
                                game.EditObj.UnitSelected = tempResult

                                ' The upper bounds are inclusive because the hex grid is indexed 0
                                ' To MapWidth and 0 To MapHeight, as the fill loops do. This
                                ' repaint uses tempmap, the map selected before the click, with
                                ' CounterAlpha.
                                If game.SelectX > -1 And game.SelectY > -1 And game.SelectX <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth And game.SelectY <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                                    SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.SelectX, game.SelectY, tempmap, game.EditObj.CounterAlpha)
                                End If

                                ' In the editor a right click sets the anchor hex used by the
                                ' road, river and bridge pencils.
                                If b = 2 Then 'Right button
                                    If game.Data.Round = 0 Then
                                        game.EditObj.RightClickX = game.SelectX
                                        game.EditObj.RightCLickY = game.SelectY
                                    End If
                                    If game.Data.Round > 0 Then


                                        ' In play the right button only does something of its own
                                        ' while order 9 is active. The click then also reaches the
                                        ' branch for buttons other than 1 further down.
                                        If game.EditObj.OrderType = 9 Then

                                            If game.EditObj.UnitSelected > -1 Then
                                                ' The nested tests keep the target from being set
                                                ' again when it is already set, and keep the
                                                ' ordering unit from targeting itself.
                                                If Not game.EditObj.OrderTarget = game.EditObj.UnitSelected Then
                                                    If Not game.EditObj.UnitSelected = game.EditObj.OrderUnit Then
                                                        ' Only own units may become the target of order 9 by
                                                        ' right click. The left-click path below also allows
                                                        ' regimes with RegimeRel 2 when RuleVar(528) is 1.
                                                        If game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                                            game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                            ret.AddCommand(4, 30)
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' The refresh commands are added even when no new
                                            ' target was chosen, so a right click during order 9
                                            ' always asks for a redraw.
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        End If
                                    End If

                                End If

                                If b = 1 Then 'left button
                                    If game.Data.Round = 0 Then
                                        ' The pencil types handled are 1 landscape, 10 special, 9
                                        ' area code, 2 road, 3 regime, 4 location, 5 river and 6
                                        ' bridge. Where a fill exists, PencilMode 0 changes only
                                        ' the clicked hex and any other mode calls the matching
                                        ' fill. Road, river and bridge have no fill mode.
                                        If game.EditObj.PencilType = 1 Then
                                            If game.EditObj.PencilMode = 0 Then
                                                ' tempselx is reused as the dialog result. It starts
                                                ' at 6, the Yes value of MsgBoxResult, so hexes
                                                ' without a location change without asking.
                                                tempselx = 6
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                    tempselx = MsgBox("There is a location in this hex. Are you sure to change landscape?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition")
                                                End If

                                                If tempselx = 6 Then
                                                    ' PencilData1 is the landscape type, and PencilData2
                                                    ' is the sprite number written with it.
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.EditObj.PencilData1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.EditObj.PencilData2

                                                    ' RandomizeHex is called only after both the
                                                    ' landscape type and the sprite have been written
                                                    ' for this hex.
                                                    game.HandyFunctionsObj.RandomizeHex(game.SelectX, game.SelectY, game.EditObj.MapSelected)

                                                    ' Sea hexes are kept unowned.
                                                    If game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea = True Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                    End If
                                                End If

                                            Else
                                                ' Fill modes change many hexes. The highlight list
                                                ' is cleared and the whole map is repainted.
                                                landscapeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If

                                        ElseIf game.EditObj.PencilType = 10 Then

                                            If game.EditObj.PencilMode = 0 Then
                                                tempselx = 6
                                                ' Special type and sprite come from PencilData1 and
                                                ' PencilData2. Unlike the landscape pencil, the
                                                ' single-hex case here also repaints the whole map.
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType = game.EditObj.PencilData1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite = game.EditObj.PencilData2
                                                DoRefresh()
                                            Else
                                                specialFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If

                                        ElseIf game.EditObj.PencilType = 9 Then

                                            If game.EditObj.PencilMode = 0 Then
                                                ' PencilData1 picks the AreaCode slot and
                                                ' PencilData2 is the value written. The single-hex
                                                ' case has no refresh of its own and relies on the
                                                ' selection repaint at the end of the click.
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.PencilData1) = game.EditObj.PencilData2
                                            Else
                                                areacodeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If

                                        ElseIf game.EditObj.PencilType = 2 Then

                                            ' HexFacing gives a 1-based direction, and a result of
                                            ' -1 or less means the anchor and the clicked hex do
                                            ' not share an edge. The facing in each direction is
                                            ' needed because each hex stores its own side of the
                                            ' edge.
                                            tempfacing = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            ' tempfacingcombo is the same edge seen from the
                                            ' clicked hex back toward the anchor. It indexes the
                                            ' clicked hex's own side of the edge.
                                            tempfacingcombo = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            If tempfacing > -1 Then

                                                ' Both facings become 0-based indexes into the
                                                ' per-side arrays. Example: a facing of 1 indexes
                                                ' RoadType(0), and a facing of 6 indexes
                                                ' RoadType(5).
                                                tempfacing = tempfacing - 1
                                                tempfacingcombo = tempfacingcombo - 1
                                                ' Each side of the road is toggled on its own state.
                                                ' The anchor then moves to the clicked hex, so
                                                ' successive clicks draw a chain of segments.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(tempfacing) = -1 Then
                                                    ' -1 means no road on that side. Any other value is
                                                    ' replaced by -1, so a second click along the same
                                                    ' edge removes the road. A side holding a road type
                                                    ' other than PencilData1 is cleared, not changed to
                                                    ' the pencil's type.
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(tempfacing) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(tempfacing) = -1
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(tempfacingcombo) = -1 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(tempfacingcombo) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(tempfacingcombo) = -1
                                                End If

                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY

                                            End If

                                        ElseIf game.EditObj.PencilType = 3 Then

                                            ' Ownership is never painted onto sea. Clicking a hex
                                            ' already owned by the pencil regime clears it.
                                            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea Then
                                                ' The hex's current owner decides whether the pencil
                                                ' clears or paints. Sea hexes were already excluded
                                                ' above.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1 Then
                                                    If game.EditObj.PencilMode = 0 Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                    Else
                                                        ' In fill mode the connected region that shares the
                                                        ' clicked hex's owner and sea status is cleared to
                                                        ' -1.
                                                        regimeFill(-1)
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If

                                                Else
                                                    If game.EditObj.PencilMode = 0 Then
                                                        ' A pencil regime above RegimeCounter acts as an
                                                        ' eraser and writes -1.
                                                        If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                        Else
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1
                                                        End If
                                                    Else
                                                        If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                            regimeFill(-1)
                                                        Else
                                                            ' The fill spreads from the selected hex over
                                                            ' neighbours that share its current owner and its
                                                            ' sea status, writing the pencil regime.
                                                            regimeFill(game.EditObj.PencilData1)
                                                        End If
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If
                                                End If
                                            End If

                                        ElseIf game.EditObj.PencilType = 4 Then

                                            ' A location is only placed on a hex that has none.
                                            ' The return value of EditorPlaceLocation is not used.
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = -1 Then 'checks if there isn't a location already
                                                ' CInt of the returned Nothing gives 0 and CInt of
                                                ' -1 gives -1. tempfacing is only a scratch variable
                                                ' in this branch.
                                                tempfacing = CInt(EditorPlaceLocation())
                                            End If

                                        ElseIf game.EditObj.PencilType = 5 Then

                                            tempfacing = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            tempfacingcombo = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            If tempfacing > -1 Then

                                                ' Same 0-based conversion as for roads: a facing of
                                                ' 1 becomes index 0.
                                                tempfacing = tempfacing - 1
                                                tempfacingcombo = tempfacingcombo - 1
                                                ' Unlike roads and bridges, both river sides follow
                                                ' the anchor side's state. Both are set or both are
                                                ' cleared, keeping the two halves of the edge equal.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(tempfacing) = -1 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(tempfacing) = game.EditObj.PencilData1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(tempfacingcombo) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(tempfacingcombo) = -1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(tempfacing) = -1
                                                End If

                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY

                                            End If

                                        ElseIf game.EditObj.PencilType = 6 Then

                                            tempfacing = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            tempfacingcombo = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            If tempfacing > -1 Then

                                                tempfacing = tempfacing - 1
                                                tempfacingcombo = tempfacingcombo - 1
                                                ' Bridges are Boolean per side, and each side is
                                                ' flipped on its own current value, as roads are
                                                ' toggled.
                                                If Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(tempfacing) Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(tempfacing) = True
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(tempfacing) = False
                                                End If
                                                If Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(tempfacingcombo) Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(tempfacingcombo) = True
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(tempfacingcombo) = False
                                                End If

                                                ' As with roads and rivers, the clicked hex becomes
                                                ' the anchor for the next segment, so a series of
                                                ' clicks bridges a chain of edges.
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY

                                            End If

                                        End If


                                        ' After the pencil work the editor still looks at
                                        ' OrderType. Orders 0, 3, 4, 5, 20 and 21 only add the
                                        ' same three refresh commands and fall through to the
                                        ' shared repaint.
                                        If game.EditObj.OrderType = 0 Then
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 44)

                                        ElseIf game.EditObj.OrderType = 1 Then

                                            ' In the editor order 1 moves the unit directly
                                            ' through EditorMovement, then ends the order.
                                            game.ProcessingObj.EditorMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            ' The order is cleared before returning, so the next
                                            ' editor click selects normally instead of moving the
                                            ' unit again.
                                            game.EditObj.OrderType = 0

                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 12)
                                                ret.AddCommand(4, 66)
                                                ret.AddCommand(4, 44)
                                            Else
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 12)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 9)
                                            End If

                                            ret.SetFlag(True)
                                            ' Returning here skips the shared repaint of the old
                                            ' and new selection. The commands ask the caller to
                                            ' redraw instead.
                                            Return ret
                                        ElseIf game.EditObj.OrderType = 3 Then
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 4 Then
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 5 Then
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 20 Then
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 44)
                                        ElseIf game.EditObj.OrderType = 21 Then
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 44)
                                        End If

                                    End If


                                    ' In play the supply overlay and the order handling are
                                    ' separate Ifs. With the overlay on, a left click updates the
                                    ' path and then still runs the OrderType branch below.
                                    If game.Data.Round > 0 Then
                                        If game.EditObj.LayerSupplyOn = True Then
                                            ' Clicking the hex that already anchors the path
                                            ' clears it. Any other hex rebuilds it. In play
                                            ' RightClickX and RightCLickY hold this anchor.
                                            If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected) Then
                                                'Rebuilding the path..
                                                game.EditObj.SupplyPath = New CoordList
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                                game.EditObj.RightClickMap = game.EditObj.MapSelected
                                                pathx = game.EditObj.RightClickX
                                                pathy = game.EditObj.RightCLickY
                                                pathmap = game.EditObj.RightClickMap
                                                ' Walks the supply came-from links from the clicked
                                                ' hex toward the source. This relies on
                                                ' MakeSupplyLayer having filled TempSupCameFrom, and
                                                ' on the links ending at an entry with onmap False.
                                                ' A hex whose own link is off map is not added, so
                                                ' the path lists the clicked hex through the last
                                                ' hex before the source.
                                                Do While game.EditObj.TempSupCameFrom(pathmap).Value(pathx, pathy).onmap = True
                                                    game.EditObj.SupplyPath.AddCoord(pathx, pathy, pathmap)
                                                    nextx = game.EditObj.TempSupCameFrom(pathmap).Value(pathx, pathy).x
                                                    nexty = game.EditObj.TempSupCameFrom(pathmap).Value(pathx, pathy).y
                                                    nextmap = game.EditObj.TempSupCameFrom(pathmap).Value(pathx, pathy).map
                                                    pathx = nextx
                                                    pathy = nexty
                                                    pathmap = nextmap
                                                Loop
                                            Else
                                                ' The anchor becomes -1, which no clicked hex
                                                ' matches, so the next click always rebuilds the
                                                ' path. RightClickMap keeps its value.
                                                game.EditObj.RightClickX = -1
                                                game.EditObj.RightCLickY = -1
                                                game.EditObj.SupplyPath = Nothing
                                            End If
                                            ' The four commands are sent whether the path was
                                            ' rebuilt or cleared.
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 44)
                                            ret.AddCommand(4, 12)
                                        End If

                                        ' Order 26 is handled like no order here. The RuleVar(839)
                                        ' = 1 variant sends a different pair of commands.
                                        If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 44)
                                            Else
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 68)
                                            End If

                                        ElseIf game.EditObj.OrderType = 43 Then
                                            ' A zero in TempValue(0) at the clicked hex opens the
                                            ' Form3 dialog with code 41 and ends the order. A
                                            ' nonzero value leaves the order running.
                                            If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) = 0 Then
                                                Dim dia As Form3
                                                dia = New Form3(formref)
                                                dia.Initialize(game.Data, 41, 0, 0, game)
                                                game.EditObj.OrderType = 0
                                                game.EditObj.TempCoordList = New CoordList
                                                ' Returning here skips the shared repaint. The
                                                ' highlight list was cleared just before, and the
                                                ' commands ask the caller for the redraw.
                                                ret.AddCommand(4, 12)
                                                ret.AddCommand(4, 29)
                                                ret.SetFlag(True)
                                                Return ret
                                            End If

                                        ElseIf game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48 Then

                                            ' tlist collects the units to move. temphist holds the
                                            ' Historical value that selects the group for order
                                            ' 48.
                                            Dim tlist As New SimpleList, temphist As Integer

                                            If game.EditObj.OrderType = 1 Then
                                                ' Order 1 moves only the ordering unit.
                                                tlist.Add(game.EditObj.OrderUnit, 1, 0, 0, 0, 0, 0, True)
                                            Else
                                                'make the list of all units with same historical as game.EditObj.OrderUnit
                                                temphist = game.Data.UnitObj(game.EditObj.OrderUnit).Historical
                                                ' Group move: collects every unit sharing the order
                                                ' unit's Historical value that belongs to the side
                                                ' whose turn it is and has PreDef = -1. The order
                                                ' unit itself is included again only through this
                                                ' scan.
                                                For temp = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(temp).Historical = temphist And game.Data.UnitObj(temp).Regime = game.Data.Turn And game.Data.UnitObj(temp).PreDef = -1 Then
                                                        tlist.Add(temp, 1, 0, 0, 0, 0, 0, True)
                                                    End If
                                                Next
                                            End If

                                            ' OrderUnit is overwritten with each unit in turn, so
                                            ' after the loop it holds the last unit handled. The
                                            ' prediction, the hex checks, ExecuteMovement, the
                                            ' sounds and the card handling all read OrderUnit.
                                            For temp = 0 To tlist.Counter
                                                game.EditObj.OrderUnit = tlist.Id(temp)

                                                ' EditObj.TempValue holds move costs for one unit
                                                ' only. For a group each unit needs its own
                                                ' prediction from its own position before its
                                                ' reachability is read below.
                                                If game.EditObj.OrderType = 48 Then
                                                    game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
                                                End If

                                                'Check to see if hex is full
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > 14 And (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1) Then
                                                    game.EditObj.FeedBackString = "Already max ammount of 16 units in that hex."
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        'Create Feed back process
                                                        ret.AddCommand(4, 29)
                                                        ret.AddCommand(4, 66)
                                                    Else
                                                        'Create Feed back process
                                                        ret.AddCommand(4, 12)
                                                        ret.AddCommand(4, 68)
                                                        ret.AddCommand(4, 69)
                                                        ret.AddCommand(4, 67)
                                                        ret.AddCommand(4, 9)
                                                    End If
                                                    'Set Select back to what it was
                                                    game.SelectX = tempselx
                                                    game.SelectY = tempsely
                                                    Return ret
                                                End If
                                                ' Only order 1 reports "already in this hex" and
                                                ' returns. For a group, units already standing on
                                                ' the target are simply not moved again.
                                                If game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX And game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY And game.Data.UnitObj(game.EditObj.OrderUnit).Map = game.EditObj.MapSelected Then
                                                    If game.EditObj.OrderType = 1 Then
                                                    game.EditObj.FeedBackString = "Unit is already in this hex."
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        'Create Feed back process
                                                        ret.AddCommand(4, 29)
                                                        ret.AddCommand(4, 66)
                                                    Else
                                                        'Create Feed back process
                                                        ret.AddCommand(4, 12)
                                                        ret.AddCommand(4, 68)
                                                        ret.AddCommand(4, 69)
                                                        ret.AddCommand(4, 67)
                                                        ret.AddCommand(4, 9)
                                                    End If
                                                    'Set Select back to what it was
                                                    game.SelectX = tempselx
                                                    game.SelectY = tempsely
                                                    Return ret
                                                    End If
                                                Else
                                                    ' 9999 in the move-cost grid means the hex cannot be
                                                    ' reached. Any smaller value lets the move go ahead.
                                                    If game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) < 9999 Then
                                                        ' VB Or evaluates both helper calls before the
                                                        ' result is tested.
                                                        If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OrderUnit, False, False, False) Or game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.OrderUnit) Then
                                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                                ' The damaged-location question is asked only for
                                                                ' the first unit of a group (temp = 0), and only for
                                                                ' units with air or navy subformations.
                                                                If temp = 0 And game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).StructuralPts Then
                                                                    ' MsgBox returns a MsgBoxResult. Any answer other
                                                                    ' than No lets the move go ahead for this unit and
                                                                    ' the rest of the group.
                                                                    If MsgBox("Are you sure you want to move into a damaged location?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.No Then
                                                                        ' Answering No leaves the group loop through
                                                                        ' NextSubPart. No unit moves, and unless another
                                                                        ' part is hit the method ends with SetFlag(False).
                                                                        GoTo NextSubPart
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                        ' DoCardSlot and the area fields are cleared before
                                                        ' ExecuteMovement. Afterwards DoCardSlot can only be
                                                        ' above -1 if the move itself set it.
                                                        game.EditObj.DoCardSlot = -1
                                                        game.EditObj.AreaX = -1
                                                        game.EditObj.AreaY = -1
                                                        game.EditObj.AreaMap = -1

                                                        ' The unit moves from its current position to the
                                                        ' clicked hex. The OrderResult carries OK, a
                                                        ' coordinate list in CList, and BattleUnit with
                                                        ' BattleX, BattleY and BattleMap when the move ends
                                                        ' in contact.
                                                        tresult = game.ProcessingObj.ExecuteMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)

                                                        Dim tempSFSubtype As Integer, tempHighestSF As Integer

                                                        ' The same helper gives two results: with False it
                                                        ' gives the subformation type used for the type's
                                                        ' own move sound, and with True it gives the
                                                        ' subformation whose MoveType selects a sound from
                                                        ' TempString(900 + MoveType). MoveType -1 falls back
                                                        ' to the type's MoveWAV.
                                                        tempSFSubtype = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, False)
                                                        tempHighestSF = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, True)

                                                        ' The move sound plays only for the first unit, so a
                                                        ' group move plays it once.
                                                        If tempSFSubtype > -1 And temp = 0 Then
                                                            If game.Data.SFObj(tempHighestSF).MoveType = -1 Then
                                                                ' The Len test skips the sound when the type has no
                                                                ' file name. The same guard applies to the
                                                                ' TempString entry in the other case.
                                                                If Len(game.Data.SFTypeObj(tempSFSubtype).MoveWAV) > 0 Then SoundMod.PlayAWave(game.AppPath & "sound/" & game.Data.SFTypeObj(tempSFSubtype).MoveWAV, game.EditObj, False)
                                                            Else
                                                                If Len(game.Data.TempString(900 + game.Data.SFObj(tempHighestSF).MoveType)) > 0 Then SoundMod.PlayAWave(game.AppPath & "sound/" & game.Data.TempString(900 + game.Data.SFObj(tempHighestSF).MoveType), game.EditObj, False)
                                                            End If
                                                        End If

                                                        ' BattleUnit -1 means the move finished without
                                                        ' contact. Otherwise the unit ran into the unit in
                                                        ' BattleUnit and combat starts below.
                                                        If tresult.BattleUnit = -1 Then

                                                            ' OrderType must stay 48 while the group loop runs.
                                                            ' Later iterations test it to rebuild the move
                                                            ' prediction and to skip the "already in this hex"
                                                            ' check. The reset to 0 happens once, after the
                                                            ' loop.
                                                            If game.EditObj.OrderType = 48 Then
                                                                'Keep order
                                                            Else
                                                                game.EditObj.OrderType = 0
                                                            End If

                                                            ' The moved unit becomes the selected unit, so it
                                                            ' stays selected after the move even if the click
                                                            ' first picked another unit.
                                                            game.EditObj.UnitSelected = game.EditObj.OrderUnit

                                                            If tresult.OK = True Then
                                                                ' On a successful move its coordinate list becomes
                                                                ' the highlight list. On a failed one the previous
                                                                ' list is kept.
                                                                game.EditObj.TempCoordList = tresult.CList
                                                            End If

                                                            ' For a group these commands are added again for
                                                            ' each unit that moves without contact, so the
                                                            ' result can hold repeated codes.
                                                            If game.Data.RuleVar(839) = 0 Then
                                                                ret.AddCommand(4, 44)
                                                                ret.AddCommand(4, 20)
                                                                ret.AddCommand(4, 18)
                                                                ret.AddCommand(4, 12)
                                                                ret.AddCommand(4, 29)
                                                                ret.AddCommand(4, 66)
                                                            Else
                                                                ret.AddCommand(4, 12)
                                                                ret.AddCommand(4, 68)
                                                                ret.AddCommand(4, 69)
                                                                ret.AddCommand(4, 67)
                                                                ret.AddCommand(4, 9)
                                                            End If
                                                            ret.SetFlag(True)

                                                            ' The supply overlay depends on unit positions, so
                                                            ' it is rebuilt for the moved unit.
                                                            If game.EditObj.LayerSupplyOn = True Then
                                                                game.EditObj.TempCoordList = New CoordList
                                                                ' The coordinate list just stored from the move is
                                                                ' discarded while the supply overlay is on, and the
                                                                ' layer is rebuilt from the moved unit.
                                                                game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.OrderUnit, False)
                                                            End If

                                                            ' A card triggered by the move is handled here.
                                                            ' Every branch that returns ends a group move after
                                                            ' the current unit.
                                                            If game.EditObj.DoCardSlot > -1 Then

                                                                ' A card needing an area pick opens popup 1 with the
                                                                ' card's slot and value copied into EditObj.
                                                                ' PopUpRefresh clears these fields again.
                                                                If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then

                                                                    ' The card's pre-event runs before the area popup is
                                                                    ' requested, and the area fields are filled from the
                                                                    ' card afterwards.
                                                                    game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                    game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                                                                    game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                                                                    game.EditObj.PopupValue = 1
                                                                    ret.AddCommand(5, 10)
                                                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                    ret.SetFlag(True)
                                                                    ' OrderType is cleared here because this return
                                                                    ' bypasses the reset after the unit loop.
                                                                    game.EditObj.OrderType = 0
                                                                    Return ret

                                                                ElseIf game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect = True Then

                                                                    ' Same pre-event call as the area case, followed by
                                                                    ' popup 3 for picking a unit.
                                                                    game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                    game.EditObj.PopupValue = 3
                                                                    ret.AddCommand(5, 10)
                                                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                    ret.SetFlag(True)
                                                                    game.EditObj.OrderType = 0
                                                                    Return ret

                                                                Else

                                                                    ' tempSFSubtype is reused to hold the message count
                                                                    ' before PlayCard, so new messages from the card can
                                                                    ' be detected below.
                                                                    tempSFSubtype = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                    ' PlayCard runs the card directly, because it needs
                                                                    ' neither an area nor a unit pick.
                                                                    game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)

                                                                    ' A non-empty LoadGame means playing the card asked
                                                                    ' for a saved game to be loaded. FormRef is saved
                                                                    ' and restored around LoadGameNow so the window
                                                                    ' reference survives the load.
                                                                    If Len(game.Data.LoadGame) > 0 Then
                                                                        game.FormRef.Cursor = Cursors.WaitCursor
                                                                        'get ready for loading process
                                                                        Dim tf As Form
                                                                        tf = game.FormRef
                                                                        game.HandyFunctionsObj.LoadGameNow()
                                                                        game.FormRef = tf
                                                                        game.FormRef.Cursor = Cursors.Default
                                                                        ' Only command (3, 4) is returned, and the flag is
                                                                        ' not set on this path.
                                                                        ret.AddCommand(3, 4)
                                                                        game.EditObj.OrderType = 0

                                                                        Return ret

                                                                    Else

                                                                        'Quick clean production list of all locations if production is no longer allowed
                                                                        i2 = 0
                                                                        ' After a card, every production slot (0 to 3) of
                                                                        ' the current side's locations is checked again.
                                                                        ' Items that can no longer be produced are removed
                                                                        ' along with their accumulated points and
                                                                        ' percentage. Ownership is read from the hex at the
                                                                        ' location's X and Y on MapSelected.
                                                                        For locnr = 0 To game.Data.LocCounter
                                                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime = game.Data.Turn Then
                                                                                'this location belongs to regime
                                                                                For prodnr = 0 To 3
                                                                                    If game.Data.LocObj(locnr).Production(prodnr) > -1 Then
                                                                                        'there is something in production
                                                                                        tResult2 = game.HandyFunctionsObj.CanProduceItem(locnr, game.Data.Turn, game.Data.LocObj(locnr).Production(prodnr), -1, False, True)
                                                                                        If tResult2.result = False Then
                                                                                            'cannot anymore, clean production list and stuff
                                                                                            i2 = i2 + 1
                                                                                            ' The slot is emptied, and its accumulated points
                                                                                            ' and percentage are zeroed with it, so no leftover
                                                                                            ' progress stays in a free slot.
                                                                                            game.Data.LocObj(locnr).Production(prodnr) = -1
                                                                                            game.Data.LocObj(locnr).ProdPointRemainder(prodnr) = 0
                                                                                            game.Data.LocObj(locnr).ProdPercent(prodnr) = 0
                                                                                        End If
                                                                                    End If
                                                                                Next prodnr
                                                                            End If
                                                                        Next
                                                                    End If

                                                                    ' If the card created messages, the message popup
                                                                    ' opens at the newest one.
                                                                    If game.Data.RegimeObj(game.Data.Turn).MessCounter > tempSFSubtype Then
                                                                        game.EditObj.PopupValue = 0
                                                                        ' FromMessage is set to the new MessCounter, the
                                                                        ' latest message. When the card added no messages,
                                                                        ' no popup opens and a group move goes on with its
                                                                        ' next unit.
                                                                        game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                        ret.AddCommand(5, 10)
                                                                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                        ret.SetFlag(True)
                                                                        Return ret
                                                                    End If

                                                                End If
                                                            End If


                                                        Else

                                                            'Battle
                                                            game.TempCombat = New CombatClass(game)
                                                            tcoord = New Coordinate
                                                            tcoord.x = tresult.BattleX
                                                            tcoord.y = tresult.BattleY
                                                            tcoord.map = tresult.BattleMap
                                                            ' Combat is started for the single unit that made
                                                            ' contact, whatever the order type. Card handling is
                                                            ' cancelled because combat takes over.
                                                            game.EditObj.TempUnitList = New UnitList
                                                            ' TempUnitList is replaced by a new list holding
                                                            ' only BattleUnit. The second argument passed to add
                                                            ' is -1.
                                                            game.EditObj.TempUnitList.add(tresult.BattleUnit, -1)

                                                            game.EditObj.DoCardSlot = -1
                                                            ' During a group move OrderType is still 48 at this
                                                            ' point, so Init receives 48, not 1.
                                                            tresult = game.TempCombat.Init(tcoord, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)

                                                            If tresult.OK = True Then


                                                                ' Same popup 7 and PopUpRefresh pattern as the
                                                                ' combat started by the battle timer.
                                                                If game.Data.RuleVar(839) = 1 Then
                                                                    game.EditObj.PopupValue = 7
                                                                    ret.AddCommand(5, 10)
                                                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                    ret.SetFlag(True)
                                                                    Return ret
                                                                Else
                                                                    ret.AddCommand(3, 5)
                                                                    ret.SetFlag(True)
                                                                    Return ret
                                                                End If


                                                            Else

                                                                ' When Init fails, the refresh commands are sent and
                                                                ' OrderType is left as it was on this path.
                                                                If game.Data.RuleVar(839) = 0 Then
                                                                    ret.AddCommand(4, 44)
                                                                    ret.AddCommand(4, 20)
                                                                    ret.AddCommand(4, 18)
                                                                    ret.AddCommand(4, 12)
                                                                    ret.AddCommand(4, 29)
                                                                    ret.AddCommand(4, 66)
                                                                Else
                                                                    ret.AddCommand(4, 68)
                                                                    ret.AddCommand(4, 69)
                                                                    ret.AddCommand(4, 12)
                                                                    ret.AddCommand(4, 67)
                                                                    ret.AddCommand(4, 9)
                                                                End If
                                                                ret.SetFlag(True)
                                                                Return ret

                                                            End If
                                                        End If

                                                    Else

                                                        ' An unreachable target ends the order. Only the
                                                        ' RuleVar(839) = 0 variant sets a feedback text.
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            'Create Feed back process
                                                            game.EditObj.FeedBackString = "Cannot reach that hex"
                                                            ret.AddCommand(4, 29)
                                                            ret.AddCommand(4, 12)
                                                        Else
                                                            ret.AddCommand(4, 12)
                                                            ret.AddCommand(4, 67)
                                                            ret.AddCommand(4, 68)
                                                            ret.AddCommand(4, 9)
                                                        End If
                                                        ret.SetFlag(True)
                                                        ' The order is cleared after the commands are added.
                                                        ' A group stops at the first unit whose target
                                                        ' cannot be reached, and the units after it stay
                                                        ' where they are.
                                                        game.EditObj.OrderType = 0
                                                        Return ret
                                                    End If
                                                End If
                                            Next

                                            ' Reached when every unit in the list was handled
                                            ' without an early return. This also ends a group
                                            ' order 48.
                                            game.EditObj.OrderType = 0

                                            ' If every unit of a group already stood on the hex,
                                            ' no command was added on the way here.
                                            Return ret

                                        ElseIf game.EditObj.OrderType = 25 Then
                                            ' For order 25 the subtype decides the handling, and
                                            ' only subtype 1 changes data.
                                            If game.EditObj.OrderSubType = 1 Then
                                                ' Road building collects a path hex by hex. A hex
                                                ' joins the list only if CanAddRoadToHex accepts it
                                                ' given the list so far.
                                                If game.HandyFunctionsObj.CanAddRoadToHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.OrderUnit, game.EditObj.TempCoordList) = True Then
                                                    ' Accepted hexes are appended in click order, one
                                                    ' per accepted click. CanAddRoadToHex sees the list
                                                    ' as it stands before the new hex is added.
                                                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    ret.AddCommand(4, 40)
                                                    ret.AddCommand(4, 12)
                                                    ret.AddCommand(4, 66)
                                                End If
                                            End If
                                            ' Subtypes 2 to 5 only request command (4, 40) and
                                            ' change no data here.
                                            If game.EditObj.OrderSubType = 2 Then
                                                ret.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 3 Then
                                                ret.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 4 Then
                                                ret.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 5 Then
                                                ret.AddCommand(4, 40)
                                            End If


                                        ElseIf game.EditObj.OrderType = 2 Then
                                            ' Orders 2, 12, 11, 13, 14, 35, 36, 33, 40, 15 and 3
                                            ' all add the same refresh set. Order 40 adds (4, 20)
                                            ' a second time in the 0 variant.
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 12 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 11 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 13 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 14 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 35 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 36 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 33 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 40 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                                ret.AddCommand(4, 20)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 15 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 3 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 9 Then
                                            ' Left-click order 9 uses the same three guards as the
                                            ' right-click path above before the ownership test.
                                            If game.EditObj.UnitSelected > -1 Then
                                                If Not game.EditObj.OrderTarget = game.EditObj.UnitSelected Then
                                                    If Not game.EditObj.UnitSelected = game.EditObj.OrderUnit Then
                                                        If game.Data.Round > 0 And (game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or (game.Data.RuleVar(528) = 1 And game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(game.EditObj.UnitSelected).Regime) = 2)) Then
                                                            game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                            ret.AddCommand(4, 30)
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            Else
                                                ret.AddCommand(4, 68)
                                                ret.AddCommand(4, 69)
                                                ret.AddCommand(4, 67)
                                                ret.AddCommand(4, 9)
                                            End If


                                        ElseIf game.EditObj.OrderType = 45 Then
                                            ' Order 45 switches the ordering unit to another own
                                            ' unit clicked on the map.
                                            If game.EditObj.UnitSelected > -1 Then
                                                If Not game.EditObj.OrderUnit = game.EditObj.UnitSelected Then
                                                    If game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                                        game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                        ' Command (4, 87) is added only when the ordering
                                                        ' unit actually changed.
                                                        ret.AddCommand(4, 87)
                                                    End If
                                                End If
                                            End If


                                        ElseIf game.EditObj.OrderType = 6 Then
                                            ' A production location is picked only if it belongs
                                            ' to the current side (or in the editor), can produce
                                            ' (MaxProd above 0) and InsideSlotty is off. The
                                            ' production panel refresh is skipped while ProdFlap
                                            ' is set.
                                            If game.SelectX > -1 And game.SelectY > -1 Then
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                    If Not game.EditObj.InsideSlotty Then
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.Round = 0 Then
                                                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).MaxProd > 0 Then
                                                                ' OrderLoc is set to the location index stored in
                                                                ' the clicked hex.
                                                                game.EditObj.OrderLoc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                                                                ret.AddCommand(4, 44)
                                                                ret.AddCommand(4, 25)
                                                                If Not game.EditObj.ProdFlap Then ret.AddCommand(4, 18)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If


                                        ElseIf game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49 Then
                                            ' A target hex is recorded only after both the
                                            ' ordering unit and the target unit are chosen.
                                            ' TargetMap is not changed here.
                                            If game.EditObj.OrderUnit > -1 And game.EditObj.OrderTarget > -1 Then
                                                game.EditObj.TargetX = game.SelectX
                                                game.EditObj.TargetY = game.SelectY
                                                ret.AddCommand(4, 35)
                                            Else
                                                ret.AddCommand(4, 44)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 66)
                                            End If
                                        ElseIf game.EditObj.OrderType = 34 Then
                                            ret.AddCommand(4, 44)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 66)
                                        ElseIf game.EditObj.OrderType = 19 Or game.EditObj.OrderType = 42 Then
                                            ret.AddCommand(4, 44)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 66)

                                        ElseIf game.EditObj.OrderType = 20 Then
                                            ret.AddCommand(4, 44)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 66)

                                        ElseIf game.EditObj.OrderType = 21 Then
                                            ret.AddCommand(4, 44)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 66)

                                        ElseIf game.EditObj.OrderType = 4 Then
                                            ret.AddCommand(4, 44)
                                            ret.AddCommand(4, 20)
                                            ret.AddCommand(4, 18)
                                            ret.AddCommand(4, 66)

                                        ElseIf game.EditObj.OrderType = 5 Then
                                            ret.AddCommand(4, 44)
                                            ret.AddCommand(4, 20)
                                        End If

                                    End If
                                Else

                                    ' Reached for any button other than 1. A right click in play
                                    ' can therefore set the order 9 target above and then also
                                    ' rebuild the supply path here.
                                    If game.EditObj.LayerSupplyOn = True Then
                                        If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected) Then
                                            'Rebuilding the path..
                                            game.EditObj.SupplyPath = New CoordList
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                            game.EditObj.RightClickMap = game.EditObj.MapSelected
                                            pathx = game.EditObj.RightClickX
                                            pathy = game.EditObj.RightCLickY
                                            pathmap = game.EditObj.RightClickMap
                                            ' Same came-from walk as the left-button case. Here it
                                            ' runs for the right button or any other button, in
                                            ' play and in the editor alike.
                                            Do While game.EditObj.TempSupCameFrom(pathmap).Value(pathx, pathy).onmap = True
                                                game.EditObj.SupplyPath.AddCoord(pathx, pathy, pathmap)
                                                nextx = game.EditObj.TempSupCameFrom(pathmap).Value(pathx, pathy).x
                                                nexty = game.EditObj.TempSupCameFrom(pathmap).Value(pathx, pathy).y
                                                nextmap = game.EditObj.TempSupCameFrom(pathmap).Value(pathx, pathy).map
                                                pathx = nextx
                                                pathy = nexty
                                                pathmap = nextmap
                                            Loop
                                        Else
                                            game.EditObj.RightClickX = -1
                                            game.EditObj.RightCLickY = -1
                                            game.EditObj.SupplyPath = Nothing
                                        End If
                                        ret.AddCommand(4, 18)
                                        ret.AddCommand(4, 20)
                                        ret.AddCommand(4, 44)
                                        ret.AddCommand(4, 12)
                                    Else
                                        ' Only the RuleVar(839) = 0 variant adds commands here.
                                        ' The other variant relies on the commands added at the
                                        ' end of the click.
                                        If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ret.AddCommand(4, 18)
                                                ret.AddCommand(4, 20)
                                                ret.AddCommand(4, 44)
                                            End If
                                        End If
                                    End If
                                End If

                                ' Without a permanent overlay only the old and new selection hexes
                                ' are repainted. With the landscape pencil the six neighbours are
                                ' repainted too, as their drawing may depend on this hex. With a
                                ' permanent overlay the highlight list is cleared and the whole
                                ' map is repainted.
                                If game.Data.PermanentOverlayUse = False Then
                                    ' The old selection is redrawn on tempmap, the map selected
                                    ' before the click, and the new one on MapSelected.
                                    SubPartList(i).PaintCoordinate(Nothing, tempselx, tempsely, tempmap, 255)
                                    SubPartList(i).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, 255)
                                    If game.Data.Round = 0 And game.EditObj.PencilType = 1 Then
                                        ' Directions 1 to 6 cover the six neighbours. Neighbours
                                        ' off the map are skipped through onmap.
                                        For temp = 1 To 6
                                            tcoord = game.HandyFunctionsObj.HexNeighbourSameMap(game.SelectX, game.SelectY, game.EditObj.MapSelected, temp)
                                            If tcoord.onmap = True Then SubPartList(i).PaintCoordinate(Nothing, tcoord.x, tcoord.y, tcoord.map, 255)
                                        Next
                                    End If
                                Else
                                    ' Any stored highlight list is discarded before the full
                                    ' repaint whenever the permanent overlay is in use.
                                    game.EditObj.TempCoordList = New CoordList
                                    SubPartList(i).Paint()
                                End If

                                ' This shared tail is reached only by branches that did not return
                                ' early. The flag is True for every click that landed on the map.
                                ret.SetFlag(True)
                                If game.Data.RuleVar(839) = 0 Then
                                    ret.AddCommand(4, 66)
                                Else
                                    ret.AddCommand(4, 67)
                                    ret.AddCommand(4, 9)
                                End If
                                Return ret

                            End If

                        End If

                    End If
                End If
' The label sits just before Next, so the GoTo from the damaged-location question leaves the unit
' loop and carries on with the next part index.
NextSubPart:
            Next

            ' Reached when no part held the click, the click was off the map, or the
            ' damaged-location question was answered No.
            ret.SetFlag(False)
            Return ret
        Else
            ret.SetFlag(False)
            Return ret
        End If

    End Function
    ''' <summary>
    ''' Records the hovered hex and builds EditObj.CurrentDescript from it according to OrderType.
    ''' The flag and the overlay are set False on every return. The result only carries commands
    ''' asking for the description to be redrawn.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass

        'set the flag
        Dim ret As New WindowReturnClass, tstr As String, tstr2 As String, tooltip As Boolean, i As Integer, i2 As Integer, temp As Integer, tempfacing As Integer
        Dim tx As Integer, ty As Integer, bx As Integer

        ' Snapshot of the description before hovering. In the RuleVar(839) = 1 variant the refresh
        ' command is only sent when the text changed.
        tstr = game.EditObj.CurrentDescript
        ' Same strict hit test as the click handler: the border pixels of a part belong to no
        ' part.
        If SubPartCounter > -1 Then

            For i = 0 To SubPartCounter

                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        temp = SubPartID(i)

                        If temp = MapId Then

                            Dim overhex As Coordinate
                            ' ClickMap is reused for hovering, with the same part-relative
                            ' coordinates as a click.
                            overhex = SubPartList(i).ClickMap(x - SubPartX(i), y - SubPartY(i))
                            If overhex.onmap = True Then
                                ' The hovered hex is stored for the move-cost readout and other
                                ' users of MouseOverX and MouseOverY.
                                game.EditObj.MouseOverX = overhex.x
                                game.EditObj.MouseOverY = overhex.y

                                ' With no order, the text is either the hex description or, with
                                ' the supply layer on, the supply readout.
                                If game.EditObj.OrderType = 0 Then
                                    If Not game.EditObj.LayerSupplyOn Then
                                        ' Str puts a leading space before a positive number and
                                        ' Trim removes it. Example: hex 12,7 named "Ridge" gives
                                        ' "Ridge(12,7)" before the owner is appended.
                                        Dim thisname As String = game.HandyFunctionsObj.GetHexName(overhex.x, overhex.y, overhex.map)
                                        thisname = thisname & "(" & Trim(Str(overhex.x)) & "," & Trim(Str(overhex.y)) & ")"
                                        ' An owner of -1 is shown as unoccupied. Any other owner
                                        ' appends that regime's Name after " - ".
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).Regime = -1 Then
                                            thisname = thisname & " - Unoccupied Territory"
                                        Else
                                            thisname = thisname & " - " & game.Data.RegimeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).Regime).Name
                                        End If

                                        'AREA of effect
                                        If game.EditObj.HideAS = False And game.Data.Round > 0 Then
                                            tx = overhex.x
                                            ty = overhex.y
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).SupplyLost(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).SupplyLost(game.Data.Turn)
                                                thisname = thisname & ", SupplyLost = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).PowerPointsLost(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).PowerPointsLost(game.Data.Turn)
                                                thisname = thisname & ", PowerPtsLost = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).SupplyKilled(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).SupplyKilled(game.Data.Turn)
                                                thisname = thisname & ", SupplyKilled = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).PowerPointsKilled(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).PowerPointsKilled(game.Data.Turn)
                                                thisname = thisname & ", PowerPtsKilled = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).BattleStack(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).BattleStack(game.Data.Turn)
                                                thisname = thisname & ", BattleStack = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).BattleStackArt(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).BattleStackArt(game.Data.Turn)
                                                thisname = thisname & ", BattleStackArt = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).BattleStackAir(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).BattleStackAir(game.Data.Turn)
                                                thisname = thisname & ", BattleStackAir = " & Trim(Str(bx))
                                            End If

                                        End If
                                        game.EditObj.CurrentDescript = thisname
                                    Else
                                        ' Example: a TempSup value of 25 with RuleVar(3) = 40
                                        ' gives "25ap/40".
                                        Dim thisname As String = Trim(Str(game.EditObj.TempSup(overhex.map).Value(overhex.x, overhex.y))) & "ap/"
                                        thisname += Trim(Str(game.Data.RuleVar(3)))
                                        Dim myname As String = ""
                                        ' The thresholds are tested in ascending order and the
                                        ' last one exceeded wins. Labels only escalate if
                                        ' RuleVar(51) <= RuleVar(52) <= RuleVar(53) <= RuleVar(3).
                                        ' Example: with 10, 20, 30 and 40, a cost of 25 shows "50%
                                        ' supply penalty".
                                        If game.EditObj.TempSup(overhex.map).Value(overhex.x, overhex.y) > game.Data.RuleVar(51) Then myname = ", 25% supply penalty"
                                        If game.EditObj.TempSup(overhex.map).Value(overhex.x, overhex.y) > game.Data.RuleVar(52) Then myname = ", 50% supply penalty"
                                        If game.EditObj.TempSup(overhex.map).Value(overhex.x, overhex.y) > game.Data.RuleVar(53) Then myname = ", 75% supply penalty"
                                        If game.EditObj.TempSup(overhex.map).Value(overhex.x, overhex.y) > game.Data.RuleVar(3) Then myname = ", No supply"
                                        ' A sea hex replaces both parts with "Sea.". The per-turn
                                        ' counters and the right-click hint below are still
                                        ' appended in play.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).IsSea = True Then
                                            thisname = "Sea."
                                            myname = ""
                                        End If

                                        game.EditObj.CurrentDescript = thisname & myname

                                        'AREA of effect
                                        tx = overhex.x
                                        ty = overhex.y
                                        ' Unlike the plain hex description, this block ignores
                                        ' HideAS and adds no battle stack entries.
                                        If game.Data.Round > 0 Then
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).SupplyLost(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).SupplyLost(game.Data.Turn)
                                                game.EditObj.CurrentDescript &= ", SupplyLost = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).PowerPointsLost(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).PowerPointsLost(game.Data.Turn)
                                                game.EditObj.CurrentDescript &= ", PowerPtsLost = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).SupplyKilled(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).SupplyKilled(game.Data.Turn)
                                                game.EditObj.CurrentDescript &= ", SupplyKilled = " & Trim(Str(bx))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).PowerPointsKilled(game.Data.Turn) > 0 Then
                                                bx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tx, ty).PowerPointsKilled(game.Data.Turn)
                                                game.EditObj.CurrentDescript &= ", PowerPtsKilled = " & Trim(Str(bx))
                                            End If
                                            game.EditObj.CurrentDescript &= ", Right click a hex to see supply path"
                                        End If

                                    End If

                                    If game.Data.Round > 0 Then
                                        ' The shroud test runs after the description is built and
                                        ' replaces all of it, so unseen hexes show no name, owner
                                        ' or supply data.
                                        If game.Data.ShrowdOn And game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).SeeNow(game.Data.Turn) < 1 Then
                                            game.EditObj.CurrentDescript = "Shrouded..."
                                        End If
                                    End If

                                ElseIf (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And game.Data.Round > 0 Then

                                    If game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1 Then
                                        ' TempValue holds the reachable cost, and TempValue2 a
                                        ' cost for hexes that cannot be reached. A TempValue2 of 0
                                        ' shows only the refusal text.
                                        If game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 9999 Then
                                            game.EditObj.CurrentDescript = "Move Cost = " & Str(game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                        Else
                                            If game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) > 0 Then
                                                game.EditObj.CurrentDescript = "Impossible to move here. Move Cost = " & Str(game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                            Else
                                                game.EditObj.CurrentDescript = "Impossible to move here"
                                            End If
                                        End If
                                        ' When a per-hex text exists for the move grid, it
                                        ' replaces the cost text.
                                        If Len(game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)) > 0 Then
                                            game.EditObj.CurrentDescript = game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                        End If
                                    End If

                                ElseIf game.EditObj.OrderType = 35 Then
                                    ' Default text when the hovered hex is not next to the
                                    ' ordering hex.
                                    Dim thisname As String = "To far away."

                                    ' The facing is measured from the ordering hex OrderX, OrderY,
                                    ' OrderMap to the hovered hex.
                                    tempfacing = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, overhex.x, overhex.y, overhex.map)
                                    ' Unlike the other facing checks, this one tests > 0.
                                    ' tempfacing is then made 0-based to index the river and
                                    ' bridge arrays.
                                    If tempfacing > 0 Then
                                        tempfacing -= 1
                                        thisname = "No river."
                                        ' A RiverType of -1 on that side leaves the text "No
                                        ' river.".
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing) > -1 Then
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(tempfacing) = True Then
                                                ' Int truncates the blow points before they are
                                                ' shown.
                                                i = Int(game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.OrderUnit))
                                                ' Shown as a ratio of the unit's blow points to the
                                                ' bridge's resistance. Example: RuleVar(7) = 100 and
                                                ' a river BridgeCostModifier of 1.5 give 150.
                                                i2 = CInt(Int(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing)).BridgeCostModifier))
                                                thisname = "Unit has a chance of " & Str(i) & " : " & Str(i2) & " to demolish this bridge. "
                                            Else
                                                thisname = "No bridge."
                                            End If
                                        End If

                                    End If
                                    game.EditObj.CurrentDescript = thisname

                                    If game.Data.RuleVar(839) = 0 Then
                                        ret.AddCommand(4, 29)
                                    Else
                                        ret.AddCommand(4, 44)
                                    End If
                                    ' Order 35 returns here, skipping the shared refresh at the
                                    ' end of the hover handling.
                                    ret.SetFlag(False)
                                    ret.SetOverlay(False)
                                    Return ret

                                ElseIf game.EditObj.OrderType = 26 Then

                                    ' Order 26 only shows a fixed label and then uses the shared
                                    ' refresh below.
                                    game.EditObj.CurrentDescript = "The history map"

                                ElseIf game.EditObj.OrderType = 36 Then

                                    ' Default text when the hovered hex is not next to the
                                    ' ordering hex.
                                    Dim thisname As String = "To far away."

                                    ' Same facing measure as order 35, from the ordering hex to
                                    ' the hovered one.
                                    tempfacing = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, overhex.x, overhex.y, overhex.map)
                                    If tempfacing > -1 Then

                                        Dim tcoord As Coordinate
                                        ' For this preview the AP cost comes back in tcoord.x. The
                                        ' bridge or road is offered only if that cost fits in the
                                        ' unit's lowest AP.
                                        tcoord = game.HandyFunctionsObj.MoveApCostPreview(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, overhex.x, overhex.y, overhex.map, False, False, False, False, False, False, False, False, -1, 0, 0)
                                        ' GetLowestAp with False is the budget. A preview cost
                                        ' above it gives "Not enough AP.".
                                        If tcoord.x <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit, False) Then
                                            tempfacing = tempfacing - 1
                                            ' With RuleVar(32) = -1 only bridges are considered.
                                            ' Otherwise a river edge without a bridge gets a
                                            ' bridge price, and any other edge gets a road price.
                                            If game.Data.RuleVar(32) = -1 Then
                                                ' CanConstructBridge is given the 0-based side index
                                                ' along with the ordering unit and hex.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing) > -1 And game.HandyFunctionsObj.CanConstructBridge(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, tempfacing) = True Then
                                                    ' VB Or evaluates both sides. Math.Max keeps the
                                                    ' RegimeSlot index valid when RuleVar(822) is -1,
                                                    ' which means no resource is needed.
                                                    If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(825) Then
                                                        ' Bridge EP cost = river BridgeCostModifier x
                                                        ' BridgeObj(0).EPCost x target landscape
                                                        ' RoadCostModifier. Example: 1.5 x 10 x 2 = 30 EP,
                                                        ' and the unit needs at least 30 EP.
                                                        If (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                            thisname = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) & " EP"
                                                        Else
                                                            thisname = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) & " EP"
                                                        End If
                                                    Else
                                                        thisname = "Not enough resources to build bridge."
                                                        ' The resource suffix is added only when a resource
                                                        ' slot is set, since RegimeSlotName is indexed by
                                                        ' RuleVar(822) directly. The amount shown is
                                                        ' RuleVar(823) + RuleVar(825).
                                                        If game.Data.RuleVar(822) > -1 Then thisname &= ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                    End If
                                                Else
                                                    ' Reached when the edge has no river or
                                                    ' CanConstructBridge refuses.
                                                    thisname = "Not a suitable location for a bridge."
                                                End If
                                            Else
                                                ' A river edge without a bridge is priced as a
                                                ' bridge. An edge with a bridge already, or with no
                                                ' river, goes on to the road checks.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing) > -1 And Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(tempfacing) Then
                                                    If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(825) Then
                                                        If (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                            thisname = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) & " EP"
                                                            If game.Data.RuleVar(822) > -1 Then thisname &= ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                        Else
                                                            thisname = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(tempfacing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) & " EP"
                                                        End If
                                                    Else
                                                        thisname = "Not enough resources to build bridge."
                                                        If game.Data.RuleVar(822) > -1 Then thisname &= ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                    End If
                                                Else
                                                    ' CanBuildRoad is read from the landscape of the
                                                    ' hovered hex, the hex on the far side of the edge.
                                                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).CanBuildRoad Then
                                                        thisname = "You are not allowed to build roads on this landscape type"
                                                    Else
                                                        ' An edge without a road is priced with road type
                                                        ' RuleVar(32). An edge whose road is RuleVar(821) is
                                                        ' checked against RuleVar(824) and priced with
                                                        ' RoadTypeObj(RuleVar(821)). Any other existing road
                                                        ' gets a status message only.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(tempfacing) = -1 Then
                                                            ' A new road is tested against RuleVar(823) of the
                                                            ' resource in slot RuleVar(822).
                                                            If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) Then
                                                                ' Road EP cost = road type EPCost x target landscape
                                                                ' RoadCostModifier. Example: 5 x 2 = 10 EP.
                                                                If (game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                    thisname = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    If game.Data.RuleVar(822) > -1 Then thisname &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                Else
                                                                    thisname = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) & " EP"
                                                                End If
                                                            Else
                                                                thisname = "Not enough resources to construct road."
                                                                If game.Data.RuleVar(822) > -1 Then thisname &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                            End If
                                                        Else
                                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(tempfacing) = game.Data.RuleVar(821) Then
                                                                If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(824) Then
                                                                    If (game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                        thisname = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) & " EP"
                                                                        If game.Data.RuleVar(822) > -1 Then thisname &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                    Else
                                                                        thisname = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(overhex.x, overhex.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    End If
                                                                Else
                                                                    thisname = "Not enough resources to construct road."
                                                                    If game.Data.RuleVar(822) > -1 Then thisname &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                End If
                                                            Else
                                                                ' An existing road of any other type gets "Already
                                                                ' road/bridge here.".
                                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(tempfacing) > -1 And Not (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(tempfacing) = game.Data.RuleVar(821) And game.Data.RuleVar(820) > -1) Then
                                                                    thisname = "Already road/bridge here."
                                                                Else
                                                                    thisname = "Not enough resources to construct road."
                                                                    If game.Data.RuleVar(822) > -1 Then thisname &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' The AP cost to the hovered hex exceeds the unit's
                                            ' lowest AP.
                                            thisname = "Not enough AP. "
                                        End If
                                    End If

                                    ' The computed text replaces CurrentDescript whether or not a
                                    ' price was found.
                                    game.EditObj.CurrentDescript = thisname

                                End If

                                ' In the RuleVar(839) = 0 variant the description refresh is sent
                                ' on every move.
                                If game.Data.RuleVar(839) = 0 Then
                                    ret.AddCommand(4, 29)
                                Else
                                    ' tstr was read before anything changed, so an unchanged text
                                    ' sends no command in this variant.
                                    If Not tstr = game.EditObj.CurrentDescript Then
                                        ret.AddCommand(4, 68)
                                    End If
                                End If
                                ' The flag and the overlay stay False on every return from this
                                ' handler.
                                ret.SetFlag(False)
                                ret.SetOverlay(False)
                                Return ret

                            End If


                        End If
                    End If
                End If
            Next

            ' Reached when the pointer is off the map or over no part. CurrentDescript, MouseOverX
            ' and MouseOverY keep their previous values.
            ret.SetFlag(False)
            ret.SetOverlay(False)
            Return ret

        Else
            ret.SetFlag(False)
            ret.SetOverlay(False)
            Return ret
        End If
    End Function

    ''' <summary>
    ''' Places a location of pencil type PencilData1 on the selected hex. It returns -1 when a
    ''' dialog is cancelled or the people number is refused, and Nothing once the location is
    ''' created.
    ''' </summary>
    Public Function EditorPlaceLocation()
        ' idpeople stays 0 when the hex is owned. It is only written and read when the hex is
        ' unowned.
        Dim tname As String, t2name As String, idpeople As Integer

        ' Only an unowned hex asks for a people number. An owned hex takes its people from the
        ' owning regime.
        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1 Then
            ' The prompt starts empty. The number typed refers to an entry up to PeopleCounter.
            tname = InputBox("Give People # for town...", "Advanced Tactics : Gold Edition", "", -1, -1)
            ' Cancelling the InputBox returns an empty string, which also counts as cancel.
            If tname = vbNullString Then Return -1
            ' Val reads the leading number of the text and gives 0 when there is none, so "abc"
            ' becomes 0. Example: with PeopleCounter 5, "6" is refused and "5" is accepted.
            idpeople = CInt(Val(tname))
            If idpeople = -1 Or idpeople > game.Data.PeopleCounter Then
                MsgBox("Invalid people#", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
                Return -1
            End If
        End If

        ' The suggested name is the hex's current Name. Both dialogs come before any data is
        ' written, so a cancel leaves the hex and the location list unchanged.
        t2name = InputBox("Give Name for this location...", "Advanced Tactics : Gold Edition", game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Name, -1, -1)
        If t2name = vbNullString Then Return -1
        Dim myregime As Integer
        ' The owner read here decides below where the location's People comes from.
        myregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime

        ' Some location types overwrite the hex landscape and sprite.
        If game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr > -1 Then
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawSpriteNr
        End If

        ' The new location is taken to be the one at LocCounter right after AddLoc. The hex is
        ' linked to that index.
        game.Data.AddLoc(game.SelectX, game.SelectY, game.EditObj.MapSelected)
        ' Linking the hex right after AddLoc keeps Location pointing at the new entry before any
        ' of its fields are set.
        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = game.Data.LocCounter

        If myregime > -1 Then
            ' An owned hex copies the owning regime's People, and no number was asked for.
            game.Data.LocObj(game.Data.LocCounter).People = game.Data.RegimeObj(myregime).People
        Else
            game.Data.LocObj(game.Data.LocCounter).People = idpeople
        End If

        ' All four production slots start empty, matching the 0 to 3 range scanned when production
        ' is cleaned after a card.
        game.Data.LocObj(game.Data.LocCounter).Production(0) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
        ' Starting at the type's full StructuralPts means the new location does not count as
        ' damaged in the movement question, which compares against the type's value.
        game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(game.EditObj.PencilData1).StructuralPts
        game.Data.LocObj(game.Data.LocCounter).HQ = -1
        game.Data.LocObj(game.Data.LocCounter).Type = game.EditObj.PencilData1
        game.Data.LocObj(game.Data.LocCounter).Name = t2name

        ' Nothing signals success and -1 signals a cancel. The only caller converts the result
        ' with CInt and ignores it.
        Return Nothing

    End Function
    ''' <summary>
    ''' Fills outward from game.SelectX and game.SelectY on MapSelected, which must lie on the map.
    ''' It is called from the regime pencil in fill mode, with -1 to clear ownership. No result
    ''' value is returned.
    ''' </summary>
    Public Function regimeFill(ByVal newreg As Integer)

        Dim i As Integer

        ' Flood fill by generations. beenchecked holds the pass in which a hex was reached. Unset
        ' entries are Nothing, which compares equal to 0 and so means "not reached". The array is
        ' sized MapWidth by MapHeight with inclusive bounds, matching the 0 To MapWidth and 0 To
        ' MapHeight loops below.
        Dim beenchecked(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        ' The seed is painted unconditionally because it defines regat and seastat for everything
        ' else.
        beenchecked(game.SelectX, game.SelectY) = 1

        ' The seed's owner is read before the first pass paints it, so regat keeps the old owner
        ' that neighbours are compared with.
        Dim regat As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
        Dim seastat As Boolean = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        ' anchecks starts at 1 so the loop is entered. loopage starts at 0, so the first pass is
        ' numbered 1 and handles only the seed.
        Dim anchecks As Integer = 1, loopage As Integer, x As Integer, y As Integer, tcoord As Coordinate

        ' Each pass scans the whole map. It paints the hexes marked with the current pass number
        ' and marks their matching, unreached neighbours with the next number. Hexes marked in
        ' this pass are never handled in the same pass, so the scan order does not matter. The
        ' loop stops after the first pass that finds no hex of its number. Example: a region four
        ' steps deep from the seed is painted in passes 1 to 5, and pass 6 finds nothing and ends
        ' the loop. On a 100 by 80 map each pass visits 101 x 81 = 8181 hexes.
        Do While anchecks = 1

            anchecks = 0
            loopage += 1


            For x = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    ' A hex is painted before its neighbours are tested. The beenchecked = 0 test,
                    ' not the regime test, keeps painted hexes from being queued again. So the
                    ' fill also ends when newreg equals the seed's regime.
                    If beenchecked(x, y) = loopage Then
                        anchecks = 1
                        ' A hex is painted when its pass comes up, not when it is marked. So a hex
                        ' marked in the last productive pass is still painted in the next one.
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Regime = newreg
                        For i = 1 To 6
                            tcoord = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, game.EditObj.MapSelected, i)
                            If tcoord.onmap = True Then
                                If beenchecked(tcoord.x, tcoord.y) = 0 Then
                                    If game.Data.MapObj(tcoord.map).HexObj(tcoord.x, tcoord.y).Regime = regat Then
                                        ' The spread stays on the seed's side of the coast: land
                                        ' fills never cross into sea, and sea fills never cross
                                        ' onto land.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(tcoord.map).HexObj(tcoord.x, tcoord.y).LandscapeType).IsSea = seastat Then
                                            ' Marking with the next pass number queues the hex,
                                            ' and it keeps other hexes in the same pass from
                                            ' queueing it again.
                                            beenchecked(tcoord.x, tcoord.y) = loopage + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    End If
                Next
            Next


        Loop

    End Function
    ''' <summary>
    ''' Fills AreaCode(slot) with code outward from the selected hex on MapSelected. It is used by
    ''' the area code pencil in fill mode and returns no value.
    ''' </summary>
    Public Function areacodeFill(ByVal slot As Integer, ByVal code As Integer)

        Dim i As Integer

        Dim beenchecked(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        ' The seed is marked for pass 1 whatever its value, and it is always written.
        beenchecked(game.SelectX, game.SelectY) = 1

        ' Same generation scheme as regimeFill. The match is on the seed's value in the given
        ' AreaCode slot and on its sea status. Other slots are left untouched.
        Dim regat As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(slot)
        Dim seastat As Boolean = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        Dim anchecks As Integer = 1, loopage As Integer, x As Integer, y As Integer, tcoord As Coordinate

        Do While anchecks = 1

            anchecks = 0
            loopage += 1


            For x = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If beenchecked(x, y) = loopage Then
                        anchecks = 1
                        ' Only the chosen slot is written. Area codes in other slots are left as
                        ' they were.
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).AreaCode(slot) = code
                        For i = 1 To 6
                            tcoord = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, game.EditObj.MapSelected, i)
                            If tcoord.onmap = True Then
                                If beenchecked(tcoord.x, tcoord.y) = 0 Then
                                    ' Example: the seed's AreaCode(2) is 5. Neighbours whose
                                    ' AreaCode(2) is 5 and whose sea status matches are queued,
                                    ' and any other value stops the spread there.
                                    If game.Data.MapObj(tcoord.map).HexObj(tcoord.x, tcoord.y).AreaCode(slot) = regat Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(tcoord.map).HexObj(tcoord.x, tcoord.y).LandscapeType).IsSea = seastat Then
                                            beenchecked(tcoord.x, tcoord.y) = loopage + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    End If
                Next
            Next

        Loop

    End Function
    ''' <summary>
    ''' Fills landscape type and sprite outward from the selected hex, for the landscape pencil in
    ''' fill mode. It returns no value.
    ''' </summary>
    Public Function landscapeFill(ByVal newland As Integer, ByVal newspr As Integer)

        Dim i As Integer

        Dim beenchecked(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        beenchecked(game.SelectX, game.SelectY) = 1

        ' Both the seed's type and its sprite are read before the seed is repainted. Neighbours
        ' must match both old values to be reached.
        Dim regat As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        Dim regatspr As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        Dim anchecks As Integer = 1, loopage As Integer, x As Integer, y As Integer, tcoord As Coordinate, tempmap As Integer


        Do While anchecks = 1

            anchecks = 0
            loopage += 1
            ' tempmap is read from MapSelected on each pass and used for every lookup in that
            ' pass.
            tempmap = game.EditObj.MapSelected


            For x = 0 To game.Data.MapObj(tempmap).MapWidth
                For y = 0 To game.Data.MapObj(tempmap).MapHeight
                    If beenchecked(x, y) = loopage Then
                        anchecks = 1
                        game.Data.MapObj(tempmap).HexObj(x, y).LandscapeType = newland
                        game.Data.MapObj(tempmap).HexObj(x, y).SpriteNr = newspr

                        ' RandomizeHex runs for every painted hex, after its type and sprite have
                        ' been written.
                        game.HandyFunctionsObj.RandomizeHex(x, y, tempmap)

                        ' As with the single-hex pencil, a fill that turns land into sea clears
                        ' ownership, so sea hexes stay unowned.
                        If game.Data.LandscapeTypeObj(newland).IsSea = True Then
                            game.Data.MapObj(tempmap).HexObj(x, y).Regime = -1
                        End If

                        For i = 1 To 6
                            tcoord = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, tempmap, i)
                            If tcoord.onmap = True Then
                                If beenchecked(tcoord.x, tcoord.y) = 0 Then
                                    ' Neighbours must match both the seed's landscape type and
                                    ' sprite, and must hold no location. The seed hex itself is
                                    ' always repainted, even when it holds a location.
                                    If game.Data.MapObj(tempmap).HexObj(tcoord.x, tcoord.y).LandscapeType = regat And game.Data.MapObj(tempmap).HexObj(tcoord.x, tcoord.y).SpriteNr = regatspr Then
                                        If game.Data.MapObj(tempmap).HexObj(tcoord.x, tcoord.y).Location = -1 Then

                                            ' The neighbour is queued for the next pass only after
                                            ' all three tests pass.
                                            beenchecked(tcoord.x, tcoord.y) = loopage + 1
                                        End If

                                    End If
                                End If
                            End If
                        Next i
                    End If
                Next
            Next

        Loop

    End Function
    ''' <summary>
    ''' Fills SpecialType and SpecialSprite outward from the selected hex, for the special pencil in
    ''' fill mode. Unlike the other fills it has no sea or location test.
    ''' </summary>
    Public Function specialFill(ByVal newland As Integer, ByVal newspr As Integer)

        Dim i As Integer

        Dim beenchecked(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        beenchecked(game.SelectX, game.SelectY) = 1

        ' The seed's old special type and sprite are read before it is repainted, as in the
        ' landscape fill.
        Dim regat As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType
        Dim regatspr As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite
        Dim anchecks As Integer = 1, loopage As Integer, x As Integer, y As Integer, tcoord As Coordinate, tempmap As Integer


        Do While anchecks = 1

            anchecks = 0
            loopage += 1
            tempmap = game.EditObj.MapSelected


            For x = 0 To game.Data.MapObj(tempmap).MapWidth
                For y = 0 To game.Data.MapObj(tempmap).MapHeight
                    If beenchecked(x, y) = loopage Then
                        anchecks = 1
                        game.Data.MapObj(tempmap).HexObj(x, y).SpecialType = newland
                        game.Data.MapObj(tempmap).HexObj(x, y).SpecialSprite = newspr

                        For i = 1 To 6
                            tcoord = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, tempmap, i)
                            If tcoord.onmap = True Then
                                If beenchecked(tcoord.x, tcoord.y) = 0 Then
                                    ' Example: a seed with SpecialType 3 and SpecialSprite 0
                                    ' spreads only to neighbours holding exactly 3 and 0.
                                    If game.Data.MapObj(tempmap).HexObj(tcoord.x, tcoord.y).SpecialType = regat And game.Data.MapObj(tempmap).HexObj(tcoord.x, tcoord.y).SpecialSprite = regatspr Then
                                        beenchecked(tcoord.x, tcoord.y) = loopage + 1
                                    End If
                                End If
                            End If
                        Next i
                    End If
                Next
            Next

        Loop

    End Function


    ''' <summary>
    ''' Callback for the card and battle popups. It clears the area selection that was copied in for
    ''' the card and repaints the map.
    ''' </summary>
    Public Sub PopUpRefresh()

        ' The -1 values match those written before ExecuteMovement, so a later card or move starts
        ' without leftover area data.
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1
        DoRefresh()

    End Sub

End Class
