''' <summary>
''' Builds and runs a 1024x768 start-menu window whose buttons come entirely from the game's
''' per-entry ModBut arrays (type, size, position, text, data string, active flag). The constructor
''' resets tutorial and AI state, optionally plays the opening soundtrack, then DoStuff2 paints the
''' intro picture and version line and calls dobuttons, which registers one clickable part per
''' drawable entry and records its part ID in opti. HandleToolTip and HandleMouseClick then map a
''' part under the cursor back to its entry through opti and act on its type: quit, open a link,
''' show the credits popup, or load a scenario or saved game. Import is a separate routine that
''' unpacks a zip archive or copies a single file into the downloaded-scenarios folder.
''' </summary>
Public Class WelcomeWindowClass2
Inherits WindowClass
Dim BStartGameID As Integer
Dim BLoadGameID As Integer
Dim BSaveGameID As Integer
Dim BRandomID As Integer
Dim BEditorID As Integer
''' <summary>
''' ID of the text part that reports a substituted empty game after a wrong load password; it is
''' removed before a new one is added, so at most one such notice is shown.
''' </summary>
Dim TempText As Integer
Dim TempText2 As Integer
Dim txt1 As Integer, txt2 As Integer, txt3 As Integer
Dim opt1 As Integer, opt2 As Integer, opt3 As Integer, opt4 As Integer, opt5 As Integer, opt6 As Integer, opt7 As Integer, opt8 As Integer, opt9 As Integer, opt10 As Integer
Dim opt11 As Integer, opt12 As Integer, opt13 As Integer, opt14 As Integer, opt15 As Integer, opt16 As Integer, opt17 As Integer, opt18 As Integer, opt19 As Integer, opt20 As Integer
Dim txt4 As Integer
Dim cancelID As Integer
Dim RegimeListObj As ListClass
Dim RegimeListId As Integer
Dim tempBlink As Single = 0
Dim detailnr As Integer = -1
Dim phase As Integer
Dim subphase As Integer
Dim menudirect As Boolean
''' <summary>
''' Maps each mod button entry index to the ID of the part created for it; 0 means no part was
''' created for that entry, and dobuttons only builds entries still at 0.
''' </summary>
Dim opti(1) As Integer
Dim txt(1) As Integer

''' <summary>
''' Registered as EditObj.MyDelegate when the credits popup is opened, so the window is redrawn
''' through DoRefresh once the popup finishes.
''' </summary>
Sub PopUpRefresh()
    DoRefresh()
End Sub

Sub New(ByRef tGame As GameClass, ByVal tmenudirect As Boolean, ByVal tscreen As ScreenClass, ByVal BradatroStyle As Boolean)

    ' The base window is fixed at 1024x768, which is why DoStuff2 centres the intro bitmap against
    ' 1024.
    MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)
    ' Tutorial and AI flags are cleared so that arriving at this menu from a running game does not
    ' leave tutorial steps or AI movement active.
    game.EditObj.TutMode = False
    game.EditObj.TutStep = 0
    game.EditObj.TutOrder = -1
    game.AIRunning = False
    game.EditObj.AIMoving = False
    ' ReDim sizes both arrays to ModCounter + 1 slots (indices 0 to ModCounter) and discards any
    ' old values, so every opti entry starts at 0 and dobuttons treats all entries as not yet
    ' built.
    ReDim opti(game.ModCounter)
    ReDim txt(game.ModCounter)
    subphase = 0
    phase = 0
    If tmenudirect = True Then
        menudirect = True
    End If
    If game.EditObj.IntroSoundOn = True Then
        ' The soundtrack path is the application folder plus "sound/" plus the mod's file name;
        ' nothing plays when IntroSoundOn is False.
        PlayEventBackground(game.AppPath & "sound/" & game.ModOpeningSoundtrack, game.EditObj)
    End If
    DoStuff2()

End Sub


''' <summary>
''' The hit test uses strict comparisons, so a pointer exactly on a part's left or top edge, or on
''' the pixel at X + W or Y + H, is not counted as inside. Every part under the pointer is checked,
''' and each mod entry whose opti value matches its ID sets the tip; entry types without a case here
''' set no tip.
''' </summary>
Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    Dim i As Integer
    Dim j As Integer
    For i = 0 To Me.SubPartCounter
        If x > Me.SubPartX(i) And x < Me.SubPartX(i) + Me.SubPartW(i) Then
            If y > Me.SubPartY(i) And y < Me.SubPartY(i) + Me.SubPartH(i) Then
                For j = 0 To game.ModCounter
                    If opti(j) = Me.SubPartID(i) Then
                        If game.ModButType(j) = 5 Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "QUIT"
                            game.EditObj.TipText = "Close the game and return to desktop."
                        End If
                        If game.ModButType(j) = 6 Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "OPEN WEBSITE"
                            ' Types 6, 2 and 1 show the entry's data string on a second line so
                            ' the user can see which link or file the button will use.
                            game.EditObj.TipText = "Will attempt to open:" & vbCrLf & game.ModButDatastring(j)
                        End If
                        If game.ModButType(j) = 14 Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "SEE CREDITS"
                            game.EditObj.TipText = "Will show you a list of Bluefern Studio and Lantern Publishing credits"
                        End If
                        If game.ModButType(j) = 2 Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "LOAD SPECIFIC TUTORIAL"
                            game.EditObj.TipText = "Will attempt to load tutorial:" & vbCrLf & game.ModButDatastring(j)
                        End If
                        If game.ModButType(j) = 1 Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "LOAD SPECIFIC SCENARIO"
                            game.EditObj.TipText = "Will attempt to load scenario:" & vbCrLf & game.ModButDatastring(j)
                        End If
                        If game.ModButType(j) = 3 Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "LOAD SCENARIO"
                            game.EditObj.TipText = "Will allow you to select a scenario to load."
                        End If
                        If game.ModButType(j) = 4 Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "LOAD SAVED GAME"
                            game.EditObj.TipText = "Will allow you to select a saved game to load and continue."
                        End If
                    End If
                Next
            End If
        End If
    Next
End Sub


''' <summary>
''' Draws the static parts of the window onto OwnBitmap and then builds the buttons at a vertical
''' offset of 0.
''' </summary>
Sub DoStuff2()
    Dim g As Graphics
    Dim i As Integer
    Dim s As String
    Dim stringsize As SizeF
    Dim j As Integer
    Dim k As Integer
    Dim l As Integer
    Dim m As Integer
    Dim n As Integer
    Dim oripoint As PointF
    Dim textwidth As Single
    stringsize = New SizeF
    g = Graphics.FromImage(Me.OwnBitmap)
    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
    g.TextContrast = 1
    ' The intro bitmap is centred horizontally: a 600-pixel-wide image gives x = (1024 - 600) / 2
    ' = 212, drawn 50 pixels from the top.
    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCINTRO2, 0), (1024 - BitmapStore.GetWidth(game.MARCINTRO2, 0)) / 2, 50)
    s = "v " & Trim(Str(205)) & Trim("") & " Advanced Tactics : Gold Edition. "
    ' The version text is drawn in the top-left corner at (5, 5) in white.
    DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, 5, 5, System.Drawing.Color.White)
    g.Dispose()
    dobuttons(0)
End Sub


''' <summary>
''' Each entry's X is an offset from the bitmap's horizontal centre and its Y an offset from top;
''' with a 1024-wide bitmap and ModButX = -100 the button starts at x = 412. Entry 0 is never built
''' because the loop starts at 1.
''' </summary>
Sub dobuttons(ByVal top As Integer)
    Dim g As Graphics
    Dim i As Integer
    Dim tempint As Integer
    Dim tempenabled As Boolean
    Dim tempfont As Font
    Dim BradatroFont As Boolean
    Dim stringsize As SizeF
    stringsize = New SizeF
    g = Graphics.FromImage(Me.OwnBitmap)
    For i = 1 To game.ModCounter
        If opti(i) = 0 Then
            tempint = 1
            ' Types 11, 12 and 13 are never drawn, so they get no part and cannot be clicked. The
            ' EditorBlock test below only repeats the exclusion for type 12.
            If game.ModButType(i) = 11 Then
                tempint = 0
            End If
            If game.ModButType(i) = 12 Then
                tempint = 0
            End If
            If game.ModButType(i) = 13 Then
                tempint = 0
            End If
            If game.EditorBlock = True Then
                If game.ModButType(i) = 12 Then
                    tempint = 0
                End If
            End If
            If tempint = 1 Then

                tempenabled = True
                ' An entry with ModButActive = 0 is still drawn, but its constructor receives True
                ' in the position built from Not tempenabled.
                If game.ModButActive(i) = 0 Then
                    tempenabled = False
                End If
                ' ModIntroType 0 selects plain fonts; any other value selects the game's Bradatro
                ' fonts and Bradatro drawing.
                If DrawMod.TGame.ModIntroType = 0 Then
                    BradatroFont = False
                Else
                    BradatroFont = True
                End If
                ' Size 18 is a heading, not a button: it is painted straight onto the bitmap with
                ' a 200-pixel underline 20 pixels below the text, and no part is added, so opti
                ' stays 0 and clicks and tooltips never resolve to it.
                If game.ModButSize(i) = 18 Then

                    tempfont = game.BradatroFont4
                    If BradatroFont = False Then
                        tempfont = New Font("Arial", 14, FontStyle.Regular, GraphicsUnit.Pixel)
                    End If
                    If BradatroFont = True Then
                        DrawMod.DrawTextColouredBradatro(g, game.ModButText(i), tempfont, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), System.Drawing.Color.White)
                        DrawMod.DrawBlock(g, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i) + 20, 200, 2, 255, 0, 0, 200)
                    Else
                        DrawMod.DrawTextColouredOutline(g, game.ModButText(i), tempfont, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), System.Drawing.Color.White)
                        DrawMod.DrawBlock(g, Me.OwnBitmap.Width / 2 + game.ModButX(i) + 1, top + game.ModButY(i) + 21, 200, 2, 255, 255, 255, 200)
                        DrawMod.DrawBlock(g, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i) + 20, 200, 2, 255, 255, 255, 200)
                        ' Only the Arial font created just above is disposed; the shared
                        ' BradatroFont4 from the game object is left alone because later draws
                        ' still use it.
                        tempfont.Dispose()

                    End If

                Else
                    If game.ModButSize(i) = 8 Then

                        tempfont = game.BradatroFont4
                        If BradatroFont = False Then
                            ' Without Bradatro styling the font is left as Nothing and the button
                            ' gets no font from this code.
                            tempfont = Nothing
                        End If
                        ' For sizes 8 to 1 the part's clickable area passed to AddSubPart matches
                        ' the button's own width and height: 8 is 200x25, 7 is 200x30, 6 and 5 are
                        ' 250x50, 4 is 400x50, 3 is 300x35, 2 is 200x25 and 1 is 100x15. Any other
                        ' size creates nothing.
                        Me.opti(i) = Me.AddSubPart(New TextButtonPartClass(game.ModButText(i), 200, "", Me.BackBitmap, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), Not tempenabled, False, 25, 13, tempfont, BradatroFont, BradatroFont), Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), 200, 25, 1)


                    Else
                        If game.ModButSize(i) = 7 Then

                            tempfont = game.BradatroFont3
                            If BradatroFont = False Then
                                tempfont = Nothing
                            End If
                            Me.opti(i) = Me.AddSubPart(New TextButtonPartClass(game.ModButText(i), 200, "", Me.BackBitmap, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), Not tempenabled, False, 30, 13, tempfont, BradatroFont, BradatroFont), Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), 200, 30, 1)


                        Else
                            If game.ModButSize(i) = 6 Then

                                tempfont = game.BradatroFont2
                                If BradatroFont = False Then
                                    tempfont = Nothing
                                End If
                                Me.opti(i) = Me.AddSubPart(New TextButtonPartClass(game.ModButText(i), 250, "", Me.BackBitmap, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), Not tempenabled, False, 50, 13, tempfont, BradatroFont, BradatroFont), Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), 250, 50, 1)

                            Else
                                If game.ModButSize(i) = 5 Then

                                    tempfont = game.BradatroFont1
                                    If BradatroFont = False Then
                                        tempfont = Nothing
                                    End If
                                    Me.opti(i) = Me.AddSubPart(New TextButtonPartClass(game.ModButText(i), 250, "", Me.BackBitmap, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), Not tempenabled, False, 50, 13, tempfont, BradatroFont, BradatroFont), Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), 250, 50, 1)

                                Else

                                    If game.ModButSize(i) = 4 Then

                                        ' Sizes 4, 3, 2 and 1 always pass Nothing and False for
                                        ' the font arguments, so only the final argument reflects
                                        ' the Bradatro choice.
                                        Me.opti(i) = Me.AddSubPart(New TextButtonPartClass(game.ModButText(i), 400, "", Me.BackBitmap, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), Not tempenabled, False, 50, 16, Nothing, False, BradatroFont), Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), 400, 50, 1)


                                    Else
                                        If game.ModButSize(i) = 3 Then


                                            Me.opti(i) = Me.AddSubPart(New TextButtonPartClass(game.ModButText(i), 300, "", Me.BackBitmap, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), Not tempenabled, False, 35, 14, Nothing, False, BradatroFont), Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), 300, 35, 1)

                                        Else
                                            If game.ModButSize(i) = 2 Then


                                                Me.opti(i) = Me.AddSubPart(New TextButtonPartClass(game.ModButText(i), 200, "", Me.BackBitmap, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), Not tempenabled, False, 25, 12, Nothing, False, BradatroFont), Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), 200, 25, 1)

                                            Else
                                                If game.ModButSize(i) = 1 Then


                                                    Me.opti(i) = Me.AddSubPart(New TextButtonPartClass(game.ModButText(i), 100, "", Me.BackBitmap, Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), Not tempenabled, False, 15, 10, Nothing, False, BradatroFont), Me.OwnBitmap.Width / 2 + game.ModButX(i), top + game.ModButY(i), 100, 15, 1)

                                                End If
                                            End If
                                        End If
                                    End If

                                End If

                            End If
                        End If
                    End If


                End If
            End If
        End If
    Next
    ' Only the Graphics wrapper is released here; OwnBitmap itself stays owned by the window.
    g.Dispose()

End Sub

''' <summary>
''' Each tick returns a new, empty result, so the timer produces no commands in this window.
''' </summary>
Public Overrides Function handleTimer() As WindowReturnClass


    Dim returnObj As New WindowReturnClass
    Dim PartObj As SubPartClass
    Dim result As New WindowReturnClass
    If game.ModIntroType = 1 Then

    End If


    Return returnObj
End Function


''' <summary>
''' Key presses are ignored: a new, empty result is returned without inspecting nr.
''' </summary>
Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
    Dim i As Integer, X As Integer, Y As Integer, bResult As Integer
    Dim returnObj As New WindowReturnClass
    Dim j As Integer
    Dim testep As String
    Dim playernr As Integer
    Dim newplayer As PlayerClass, opengame As Boolean
    Return returnObj

End Function

''' <summary>
''' Click handling uses the same strict bounds as HandleToolTip. The first part found under the
''' pointer ends the search, whether or not a mod entry matches it. A miss on every part returns a
''' result whose flag is set to False.
''' </summary>
Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
    Dim i As Integer
    Dim j As Integer
    Dim returnObj As New WindowReturnClass
    Dim l As Integer
    Dim scenariorespond As String
    Dim Restrictoptions As Integer, NoMapChoice As Boolean
    Dim testing As Integer
    Dim lx As Integer, ly As Integer
    Dim newtitle As String
    If Me.SubPartCounter > -1 Then


        For j = 0 To Me.SubPartCounter
            If x > Me.SubPartX(j) And x < Me.SubPartX(j) + Me.SubPartW(j) Then
                If y > Me.SubPartY(j) And y < Me.SubPartY(j) + Me.SubPartH(j) Then
                    For i = 1 To game.ModCounter
                        If opti(i) = Me.SubPartID(j) Then
                            If game.ModButType(i) = 5 Then
                                ' Sound is stopped and shut down before End, which ends the
                                ' process at once.
                                SoundMod.StopWave()
                                SoundMod.EndSound()
                                game = Nothing
                                End
                                returnObj.SetFlag(True)
                                Return returnObj
                            End If
                            If game.ModButType(i) = 14 Then
                                ' PopupValue 9 plus command (5, 14) requests the credits popup,
                                ' and the delegate makes PopUpRefresh run afterwards.
                                DrawMod.TGame.EditObj.PopupValue = 9
                                returnObj.AddCommand(5, 14)
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                returnObj.SetFlag(True)
                                Return returnObj
                            End If
                            If game.ModButType(i) = 6 Then
                                Try ' The code that can cause an exception.
                                    ' The data string is handed to the operating system shell,
                                    ' which opens it with its associated program. Any exception
                                    ' only shows a message box, and the result is returned without
                                    ' setting the flag.
                                    System.Diagnostics.Process.Start(game.ModButDatastring(i))
                                Catch
                                    ' The code that runs after the exception.
                                    MsgBox("Your system does not allow Advanced Tactics : Gold Edition to open a browser.", , "Advanced Tactics : Gold Edition")
                                End Try
                                Return returnObj
                            End If
                            If game.ModButType(i) = 11 Then

                            End If
                            If game.ModButType(i) = 13 Then

                            End If
                            ' Every type of 4 or below reaches the loading code. Types 2 or below
                            ' take a fixed path under AppPath, type 3 opens a file picker starting
                            ' in the folder named by the data string, and type 4 opens one in
                            ' savedgames.
                            If game.ModButType(i) <= 4 Then
                                If game.ModButType(i) <= 2 Then
                                    scenariorespond = game.ModButDatastring(i)
                                    scenariorespond = game.AppPath + scenariorespond
                                Else
                                    If game.ModButType(i) = 3 Then

                                        scenariorespond = game.HandyFunctionsObj.LoadSomething("All Advanced Tactics Files|*.at2;*.pt2;*.ptmaster;*.pthidden|AT2 Scenario file (*.at2)|*.at2|AT Scenario file (*.pt2)|*.pt2|AT Master File (*.ptmaster)|*.ptmaster|AT Hidden File (*.pthidden)|*.pthidden", "Pick a scenario to load...", game.AppPath + game.ModButDatastring(i), False)
                                    Else
                                        scenariorespond = game.HandyFunctionsObj.LoadSomething("All Advanced Tactics Files|*.at2;*.pt2;*.ptmaster;*.pthidden|AT2 Scenario file (*.at2)|*.at2|AT Scenario file (*.pt2)|*.pt2|AT Master File (*.ptmaster)|*.ptmaster|AT Hidden File (*.pthidden)|*.pthidden", "Pick a scenario to load...", game.AppPath + "savedgames\", False)
                                    End If
                                End If
                                ' Only an existing path leads to loading, so a cancelled picker or
                                ' a bad fixed path falls through to the message branch.
                                If System.IO.File.Exists(scenariorespond) = True Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    ' The edit state is rebuilt from editobj.txt, replacing the
                                    ' object whose tutorial fields the constructor reset. TutMode
                                    ' is then switched on only for type 2 entries.
                                    game.EditObj = New EditClass(game.AppPath + "editobj.txt")
                                    If game.ModButType(i) = 2 Then
                                        game.EditObj.TutMode = True
                                    Else
                                        game.EditObj.TutMode = False
                                    End If
                                    If game.Data.UseAI = 1 Then
                                        game.NewAIObj.LastRegime = -1
                                    End If
                                    game.SelectX = -1
                                    game.SelectY = -1
                                    ' The file is unpacked in place before deserialising and
                                    ' zipped again afterwards on both the success and the failure
                                    ' paths, so it is repacked either way.
                                    game.HandyFunctionsObj.Unzip(scenariorespond)
                                    Try
                                        game.Data = DataClass.deserialize(scenariorespond)
                                    Catch ex As Exception
                                        game.HandyFunctionsObj.ZipFile(scenariorespond)
                                        game.FormRef.Cursor = Cursors.Default
                                        MsgBox("File could not be loaded.")
                                        Return returnObj
                                    End Try
                                    game.HandyFunctionsObj.ZipFile(scenariorespond)
                                    ' A master file is applied only to a scenario that has not
                                    ' started, meaning Round 0. A saved game with Round above 0
                                    ' keeps its own data.
                                    If Len(game.Data.MasterFile) > 0 And game.Data.Round = 0 Then
                                        newtitle = game.Data.MasterFile
                                        newtitle = game.HandyFunctionsObj.ReturnLongMaster(scenariorespond, newtitle)
                                        game.HandyFunctionsObj.LoadMasterFile(newtitle, False, True)
                                    End If
                                    If game.Data.RuleVar(344) = 1 Then
                                        game.EditObj.HideUnit = 2
                                    End If
                                    ' One pair of MapMatrix2 scratch grids is made per map, each
                                    ' sized to that map's width and height, so indices run from 0
                                    ' to MapCounter.
                                    ReDim game.EditObj.TempValue(game.Data.MapCounter)
                                    ReDim game.EditObj.TempValue2(game.Data.MapCounter)
                                    For l = 0 To game.Data.MapCounter
                                        game.EditObj.TempValue(l) = New MapMatrix2(game.Data.MapObj(l).MapWidth, game.Data.MapObj(l).MapHeight)
                                        game.EditObj.TempValue2(l) = New MapMatrix2(game.Data.MapObj(l).MapWidth, game.Data.MapObj(l).MapHeight)
                                    Next
                                    game.HandyFunctionsObj.SFCopyDataFrom()
                                    ' Round above 0 means a game already in progress: graphics are
                                    ' reloaded, the 200x150 minimap and the strategic map are
                                    ' rebuilt, and the window hands off at once.
                                    If game.Data.Round > 0 Then
                                        ReloadSystemGraphics(game.Data.SystemGfx)
                                        game.Data.LoadGraphics(Nothing)

                                        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True)
                                        ' The strategic map is the screen size minus 305 pixels of
                                        ' height; on a 1024x768 screen that is 1024x463.
                                        game.EditObj.StratMap = New Bitmap(game.ScreenWidth, game.ScreenHeight - 305)
                                        game.EditObj.StratMap.SetResolution(DPIx, DPIy)
                                        game.CustomBitmapObj.MakeMiniMap(game.EditObj.StratMap, game.ScreenWidth, game.ScreenHeight - 305, False, True)
                                        SoundMod.StopWave()
                                        game.FormRef.Cursor = Cursors.Default
                                        ' If the saved game is between turns, command (3, 13) is
                                        ' issued with the edit phase set to -1. Otherwise the view
                                        ' is placed for the current turn, time-triggered events
                                        ' are checked and production prognosis is run before
                                        ' command (3, 11).
                                        If game.Data.InTurn = False Then
                                            returnObj.AddCommand(3, 13)
                                            game.EditObj.Phase = -1
                                        Else
                                            game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                            game.FormRef.Cursor = Cursors.Default
                                            game.EventRelatedObj.DoCheckEvents(TriggerType.TimeCheck)
                                            game.ProcessingObj.LocationProductionPrognosis()
                                            returnObj.AddCommand(3, 11)
                                        End If

                                        Return returnObj
                                    End If
                                    ' A load password applies only to the unstarted-scenario path.
                                    ' The answer is compared without regard to case, so "Secret"
                                    ' matches "SECRET".
                                    If Len(game.Data.LoadPass) > 0 Then
                                        game.FormRef.Cursor = Cursors.Default
                                        scenariorespond = InputBox("This File is protected by a load password. Please give it in order to load it.", "Advanced Tactics : Gold Edition")
                                        If LCase(scenariorespond) = LCase(game.Data.LoadPass) Then
                                            MsgBox("You are cleared.", , "Advanced Tactics : Gold Edition")
                                        Else
                                            MsgBox("Wrong Password. You cannot Load this file", , "Advanced Tactics : Gold Edition")
                                            ' On a wrong password the loaded data is thrown away
                                            ' and replaced with a new 25x25 DataClass, and the
                                            ' notice part shows that game's name.
                                            game.Data = New DataClass(25, 25)
                                            Me.RemoveSubPart(TempText)
                                            TempText = Me.AddSubPart(New ATTextPartClass(game.Data.Name + " is loaded instead." _
                                 , New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel), 400, 20, True, -1, "", False, False, -1, False), 0, 41, 400, 19, 0)
                                            returnObj.SetFlag(True)
                                            Return returnObj
                                        End If
                                    End If

                                    ReloadSystemGraphics(game.Data.SystemGfx)
                                    game.Data.LoadGraphics(Nothing)
                                    ' DrawMod.TGame is pointed at the current game object;
                                    ' dobuttons reads ModIntroType through this reference.
                                    DrawMod.TGame = game
                                    game.FormRef.Cursor = Cursors.Default
                                    Me.RemoveSubPart(TempText)
                                    ' Command (3, 12) is returned for a scenario at Round 0 once
                                    ' its graphics are loaded.
                                    returnObj.AddCommand(3, 12)
                                    returnObj.SetFlag(True)
                                    Return returnObj

                                Else
                                    ' A response of zero or one character produces no message, so
                                    ' an empty answer closes silently; longer paths that do not
                                    ' exist are reported.
                                    If Len(scenariorespond) > 1 Then
                                        MsgBox("File could not be found or op. is cancelled.", , "Advanced Tactics : Gold Edition")
                                    End If
                                    Return returnObj

                                End If
                            End If
                        End If
                    Next
                    Return returnObj

                End If

            End If
        Next
        returnObj.SetFlag(False)
        Return returnObj
    Else
    End If


End Function

''' <summary>
''' Lets the user pick any file. A path containing ".zip" is unpacked through UnzipImport; any other
''' file is copied into the DOWNLOADED_SCENARIOS subfolder of the mod's scenario directory.
''' </summary>
Overloads Sub Import()


    Dim testname As String

    Dim newlevel As LevelClass
    Dim temp As String
    Dim tempimage As String
    Dim testtitle As String
    ' The picker starts in the application folder and accepts every file type; a Nothing result
    ' ends the routine without any message.
    testtitle = game.HandyFunctionsObj.LoadSomething("All files|*.*", "Pick a zip archive or scenario file to install...", game.AppPath, False)
    Dim newtitle As String
    If IsNothing(testtitle) = True Then
        Exit Sub
    End If
    ' The zip test is a lower-cased substring check, so "Maps.ZIP" matches as well as "maps.zip".
    If InStr(LCase(testtitle), ".zip") > 0 Then
        MsgBox("Hold on... this can take some time", , "Advanced Tactics : Gold Edition")
        game.FormRef.Cursor = Cursors.WaitCursor
        Try
            game.HandyFunctionsObj.UnzipImport(testtitle)
        Catch e As Exception
            game.FormRef.Cursor = Cursors.Default
            ' On an unpacking error the wait cursor is reset before the message, and the routine
            ' exits without reporting success.
            MsgBox("Error in unpacking. ", , "Advanced Tactics : Gold Edition") : Exit Sub
        End Try
        game.FormRef.Cursor = Cursors.Default
        MsgBox("Succesfully unpacked the .zip archive.", , "Advanced Tactics : Gold Edition")
    Else
        If Not IsNothing(testtitle) Then
            ' The target folder is AppPath + ModScenarioDir + "/DOWNLOADED_SCENARIOS/" and is
            ' created when missing, so the copy below never fails just because the folder does not
            ' exist.
            Dim dnsDirectory As String = game.AppPath + game.ModScenarioDir + "/" + "DOWNLOADED_SCENARIOS" + "/"
            ' Determine if the directory exists.
            If Not System.IO.Directory.Exists(dnsDirectory) Then
                ' Create the directory if it does not exist.
                System.IO.Directory.CreateDirectory(dnsDirectory)
            End If
            Dim tempfilename As String = dnsDirectory + System.IO.Path.GetFileName(testtitle)

            Try
                ' File.Copy with two arguments does not overwrite, so copying a file whose name
                ' already exists in the folder raises an exception and shows the failure message
                ' instead.
                System.IO.File.Copy(testtitle, tempfilename)
                MsgBox("Succesfully placed the file in the downloaded scenarios directory.", , "Advanced Tactics : Gold Edition")
            Catch ex As Exception
                MsgBox("The file could not be placed in the downloaded scenarios directory.", , "Advanced Tactics : Gold Edition")
            End Try
        End If
    End If

End Sub

End Class
