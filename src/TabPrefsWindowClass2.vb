''' <summary>
''' A preferences tab with seven on/off buttons, each bound to a boolean setting on game.EditObj,
''' plus a close control. dostuff rebuilds the tab from scratch: it removes the buttons it added
''' before, clears and redraws the bitmap, and adds new buttons that show each setting's current
''' value. The constructor and DoRefresh both call it. HandleMouseClick checks the close region
''' first, then matches the clicked sub-part against the stored button IDs, flips that setting and
''' saves it to editobj.txt. It then either rebuilds this tab or returns commands for other windows.
''' The ID fields are shared between dostuff, which writes them, and HandleMouseClick, which reads
''' them, so dostuff must run before any click can match a button.
''' </summary>
Public Class TabPrefsWindowClass2
    Inherits WindowClass

    Private Info1Id As Integer
    Private info2id As Integer
    Private ShowString As String
    Private ShowTime As DateTime
    ''' <summary>
    ''' w and h keep the size of the constructor's rect; dostuff uses them to size the background
    ''' and tab, and HandleMouseClick uses them for its edge band.
    ''' </summary>
    Private w, h, CurrentView As Integer
    Private BNameId As Integer
    Private BNameTextId As Integer
    ''' <summary>
    ''' The B-numbered Id fields hold sub-part IDs returned by AddSubPart; dostuff sets B1, B2, B4,
    ''' B5, B8, B9 and B13, and a value above zero marks a part that the next rebuild removes.
    ''' </summary>
    Private B1Id As Integer
    Private B1TextId As Integer
    Private saveid As Integer
    Private quitid As Integer
    Private B2Id As Integer
    Private B2TextId As Integer
    Private B3Id As Integer
    Private B3TextId As Integer
    Private B4Id As Integer
    Private B4TextId As Integer
    Private B5Id As Integer
    Private B5TextId As Integer
    Private B6Id As Integer
    Private B6TextId As Integer
    Private B7Id As Integer
    Private B7TextId As Integer
    Private B8Id As Integer
    Private B8TextId As Integer
    Private B9Id As Integer
    Private B9TextId As Integer
    Private B10Id As Integer
    Private B10TextId As Integer
    Private B11Id As Integer
    Private B11TextId As Integer
    Private B12Id As Integer
    Private B12TextId As Integer
    Private B13Id As Integer
    Private B13TextId As Integer


    ''' <summary>
    ''' The base window takes trect's size, and dostuff runs at once so the button IDs exist before
    ''' the first click arrives.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle, ByVal trect As Rectangle)
        MyBase.New(tGame, trect.Width, trect.Height, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        w = trect.Width
        h = trect.Height

        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        dostuff()
    End Sub

    ''' <summary>
    ''' Rebuilds from the current EditObj values, so settings changed elsewhere show up on this tab.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' Old buttons are removed before new ones are added, so repeated rebuilds do not leave the
    ''' previous buttons alongside the new ones. The ID fields are not zeroed here because the adds
    ''' below overwrite them.
    ''' </summary>
    Public Sub dostuff()
        'Destroy parts
        If B1Id > 0 Then RemoveSubPart(B1Id)
        If B1TextId > 0 Then RemoveSubPart(B1TextId)
        If B2Id > 0 Then RemoveSubPart(B2Id)
        If B2TextId > 0 Then RemoveSubPart(B2TextId)
        If B3Id > 0 Then RemoveSubPart(B3Id)
        If B3TextId > 0 Then RemoveSubPart(B3TextId)
        If B4Id > 0 Then RemoveSubPart(B4Id)
        If B4TextId > 0 Then RemoveSubPart(B4TextId)
        If B5Id > 0 Then RemoveSubPart(B5Id)
        If B5TextId > 0 Then RemoveSubPart(B5TextId)
        If B6Id > 0 Then RemoveSubPart(B6Id)
        If B6TextId > 0 Then RemoveSubPart(B6TextId)
        If B7Id > 0 Then RemoveSubPart(B7Id)
        If B7TextId > 0 Then RemoveSubPart(B7TextId)
        If B8Id > 0 Then RemoveSubPart(B8Id)
        If B8TextId > 0 Then RemoveSubPart(B8TextId)
        If B9Id > 0 Then RemoveSubPart(B9Id)
        If B9TextId > 0 Then RemoveSubPart(B9TextId)
        If B10Id > 0 Then RemoveSubPart(B10Id)
        If B10TextId > 0 Then RemoveSubPart(B10TextId)
        If B11Id > 0 Then RemoveSubPart(B11Id)
        If B11TextId > 0 Then RemoveSubPart(B11TextId)
        If B12Id > 0 Then RemoveSubPart(B12Id)
        If B12TextId > 0 Then RemoveSubPart(B12TextId)
        If B13Id > 0 Then RemoveSubPart(B13Id)
        If B13TextId > 0 Then RemoveSubPart(B13TextId)

        ' The bitmap is cleared to w by h before anything is drawn, and g draws straight onto
        ' OwnBitmap.
        NewBackGroundAndClearAll(w, h, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        Dim tempRect As Rectangle
        ' DrawBackTab returns the close control's rect, which is registered with mouse code 999;
        ' HandleMouseClick treats that code as closing the tab.
        tempRect = DrawBackTab(g, w, h, "PREFS", 8)
        AddMouse(tempRect, "CLOSE TAB", "Click here to close this tab. [ESC/F1]", 999)

        ' Each row follows one pattern: a 35 by 35 radio part at x 40 showing the setting's value,
        ' with its label at x 90 and 8 pixels lower. Rows step down by 35 pixels: sound at 10,
        ' music 45, fog of war 80, hex grid 115, autosave 150, screenshots 185 and combat numbers
        ' 220. For example, the hex grid button sits at y 115 and its label at 123.
        If game.EditObj.SoundOn = False Then
            B1Id = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 40, 10), 40, 10, 35, 35, 1)
        Else
            B1Id = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 40, 10), 40, 10, 35, 35, 1)
        End If
        DrawTextColouredBradatro(g, "SOUND FX", game.BradatroFont4, 90, 18, Color.White, False)
        If game.EditObj.IntroSoundOn = False Then
            B8Id = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 40, 45), 40, 45, 35, 35, 1)
        Else
            B8Id = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 40, 45), 40, 45, 35, 35, 1)
        End If
        DrawTextColouredBradatro(g, "MUSIC", game.BradatroFont4, 90, 53, Color.White, False)

        If game.EditObj.PrefShowFOW = False Then
            B2Id = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 40, 80), 40, 80, 35, 35, 1)
        Else
            B2Id = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 40, 80), 40, 80, 35, 35, 1)
        End If
        DrawTextColouredBradatro(g, "SHOW FOW", game.BradatroFont4, 90, 88, Color.White, False)


        If game.EditObj.HexRasterOn = False Then
            B4Id = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 40, 115), 40, 115, 35, 35, 1)
        Else
            B4Id = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 40, 115), 40, 115, 35, 35, 1)
        End If
        DrawTextColouredBradatro(g, "HEX GRID", game.BradatroFont4, 90, 123, Color.White, False)
        If game.EditObj.AutoSave = False Then
            B9Id = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 40, 150), 40, 150, 35, 35, 1)
        Else
            B9Id = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 40, 150), 40, 150, 35, 35, 1)
        End If
        DrawTextColouredBradatro(g, "AUTO SAVE", game.BradatroFont4, 90, 158, Color.White, False)
        If game.EditObj.Screenshoton = False Then
            B13Id = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 40, 185), 40, 185, 35, 35, 1)
        Else
            B13Id = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 40, 185), 40, 185, 35, 35, 1)
        End If
        DrawTextColouredBradatro(g, "SCREENSHOTS", game.BradatroFont4, 90, 193, Color.White, False)
        If game.EditObj.CombatNumbers = False Then
            B5Id = AddSubPart(New BradatroRadioPartClass(0, False, "", OwnBitmap, 40, 220), 40, 220, 35, 35, 1)
        Else
            B5Id = AddSubPart(New BradatroRadioPartClass(0, True, "", OwnBitmap, 40, 220), 40, 220, 35, 35, 1)
        End If
        DrawTextColouredBradatro(g, "COMBAT NUMBERS", game.BradatroFont4, 90, 228, Color.White, False)
        ' The Graphics object made from OwnBitmap is released once all labels are drawn.
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Scans regions 0 to MouseCounter with strict comparisons, so a point on a region's edge does
    ''' not count. The first region hit sets the tip fields and stops; with no hit, the tip fields
    ''' keep their earlier values.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Int32, ByVal y As Int32)
        Dim j As Integer
        For j = 0 To MouseCounter
            If x > MouseRect(j).X And x < MouseRect(j).X + MouseRect(j).Width Then
                If y > MouseRect(j).Y And y < MouseRect(j).Y + MouseRect(j).Height Then
                    game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(j)
                    game.EditObj.TipText = MouseText(j)
                    Exit Sub
                End If
            End If
        Next j
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Int32, ByVal y As Int32, ByVal b As Int32) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, j As Integer
        For i = 0 To MouseCounter
            ' Only regions with positive data count as clickable. Code 999, the close control,
            ' resets SetViewMode2 and returns the fixed commands at once, before any button is
            ' checked.
            If MouseData(i) > 0 Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                        j = MouseData(i)
                        If j = 999 Then
                            game.EditObj.SetViewMode2 = 0
                            tempreturn.AddCommand(1, 9)
                            tempreturn.AddCommand(7, 12)
                            tempreturn.AddCommand(4, 67)
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        End If
                    End If
                End If
            End If

        Next
        ' A click more than 8 pixels inside either side and above the bottom 24 pixels sets
        ' NoMouseClickBelow, even when it hits no button. With w of 400, x from 9 to 391
        ' qualifies.
        If x > 8 And x < w - 8 Then
            If y < h - 24 Then
                tempreturn.NoMouseClickBelow = True
            End If
        End If
        ' Each sub-part's bounds are tested and its ID is compared with the stored button IDs. The
        ' first match flips its setting, saves editobj.txt under AppPath and returns with the flag
        ' set.
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        j = SubPartID(i)
                        ' Sound, autosave, combat numbers and screenshots only affect this tab's
                        ' display, so after saving they call dostuff to redraw the buttons.
                        If j = B1Id Then
                            game.EditObj.SoundOn = Not game.EditObj.SoundOn
                            game.EditObj.Save(game.AppPath & "editobj.txt")
                            dostuff()
                            tempreturn.SetFlag(True)
                            Return tempreturn

                        ElseIf j = B2Id Then
                            ' Fog of war and hex grid do not rebuild this tab. They return the
                            ' same four type-4 commands as the hex grid branch, so the listed
                            ' windows are redrawn with the new setting.
                            game.EditObj.PrefShowFOW = Not game.EditObj.PrefShowFOW
                            game.EditObj.Save(game.AppPath & "editobj.txt")
                            tempreturn.AddCommand(4, 12)
                            tempreturn.AddCommand(4, 67)
                            tempreturn.AddCommand(4, 68)
                            tempreturn.AddCommand(4, 9)
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        ElseIf j = B8Id Then
                            game.EditObj.IntroSoundOn = Not game.EditObj.IntroSoundOn
                            ' Music acts at once: switching it off stops the event background, and
                            ' switching it on restarts the last background from EditObj, before
                            ' the setting is saved.
                            If game.EditObj.IntroSoundOn = False Then
                                StopEventBackground()

                            Else
                                'start music 
                                RestartLastBackground(game.EditObj)
                            End If
                            game.EditObj.Save(game.AppPath & "editobj.txt")
                            dostuff()
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        ElseIf j = B9Id Then
                            game.EditObj.AutoSave = Not game.EditObj.AutoSave
                            game.EditObj.Save(game.AppPath & "editobj.txt")
                            dostuff()
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        ElseIf j = B5Id Then
                            game.EditObj.CombatNumbers = Not game.EditObj.CombatNumbers
                            game.EditObj.Save(game.AppPath & "editobj.txt")
                            dostuff()
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        ElseIf j = B13Id Then
                            game.EditObj.Screenshoton = Not game.EditObj.Screenshoton
                            game.EditObj.Save(game.AppPath & "editobj.txt")
                            dostuff()
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        ElseIf j = B4Id Then  'Hex Raster 
                            game.EditObj.HexRasterOn = Not game.EditObj.HexRasterOn
                            game.EditObj.Save(game.AppPath & "editobj.txt")
                            tempreturn.AddCommand(4, 12)
                            tempreturn.AddCommand(4, 67)
                            tempreturn.AddCommand(4, 68)
                            tempreturn.AddCommand(4, 9)
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        End If
                    End If
                End If
            Next
            ' Reached when the click hits no button. The flag is false, but NoMouseClickBelow may
            ' still have been set by the edge-band check above.
            tempreturn.SetFlag(False)
            Return tempreturn
        Else
            ' With no sub-parts at all, the click falls through unhandled in the same way.
            tempreturn.SetFlag(False)
            Return tempreturn
        End If
    End Function

End Class
