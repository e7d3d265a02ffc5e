''' <summary>
''' Bottom panel of the play screen (code 45): the preferences. The same settings that
''' TabPrefsWindowClass2 toggles, one button each showing its state; a click flips the setting and
''' saves the settings file at once, as the tab does.
''' </summary>
Public Class PrefsWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Sub-part IDs of the seven buttons; 0 means the button is not on the panel, so dostuff
    ''' removes only the buttons that exist.
    ''' </summary>
    Dim B1Id As Integer
    Dim B2Id As Integer
    Dim B3Id As Integer
    Dim B4Id As Integer
    Dim B5Id As Integer
    Dim B6Id As Integer
    Dim B7Id As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        ' The panel is 1024 by 200 pixels, placed at sx, sy on the screen bitmap it is given.
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        ' The old buttons are removed before the rebuild, so a refresh never stacks a second set
        ' on top of the first.
        If B1Id > 0 Then RemoveSubPart(B1Id) : B1Id = 0
        If B2Id > 0 Then RemoveSubPart(B2Id) : B2Id = 0
        If B3Id > 0 Then RemoveSubPart(B3Id) : B3Id = 0
        If B4Id > 0 Then RemoveSubPart(B4Id) : B4Id = 0
        If B5Id > 0 Then RemoveSubPart(B5Id) : B5Id = 0
        If B6Id > 0 Then RemoveSubPart(B6Id) : B6Id = 0
        If B7Id > 0 Then RemoveSubPart(B7Id) : B7Id = 0
        NewBackGroundAndClearAll(1024, 200, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, 1024, 200, 0, 0, 0, 170)
        DrawMod.DrawTextColoured(g, "PREFERENCES", game.VicFont2, 10, 5, Color.White)
        g.Dispose()
        ' Four buttons on the first row, three on the second.
        B1Id = AddSubPart(New TextButtonPartClass("SOUND FX: " & OnOff(game.EditObj.SoundOn), 220, "Sound effects on or off", OwnBitmap, 10, 40), 10, 40, 220, 35, 1)
        B2Id = AddSubPart(New TextButtonPartClass("MUSIC: " & OnOff(game.EditObj.IntroSoundOn), 220, "Music on or off", OwnBitmap, 250, 40), 250, 40, 220, 35, 1)
        B3Id = AddSubPart(New TextButtonPartClass("SHOW FOW: " & OnOff(game.EditObj.PrefShowFOW), 220, "Show the fog of war on the map", OwnBitmap, 490, 40), 490, 40, 220, 35, 1)
        B4Id = AddSubPart(New TextButtonPartClass("HEX GRID: " & OnOff(game.EditObj.HexRasterOn), 220, "Show the hex grid on the map", OwnBitmap, 730, 40), 730, 40, 220, 35, 1)
        B5Id = AddSubPart(New TextButtonPartClass("AUTO SAVE: " & OnOff(game.EditObj.AutoSave), 220, "Save the game automatically", OwnBitmap, 10, 90), 10, 90, 220, 35, 1)
        B6Id = AddSubPart(New TextButtonPartClass("SCREENSHOTS: " & OnOff(game.EditObj.Screenshoton), 220, "Screenshots on or off", OwnBitmap, 250, 90), 250, 90, 220, 35, 1)
        B7Id = AddSubPart(New TextButtonPartClass("COMBAT NUMBERS: " & OnOff(game.EditObj.CombatNumbers), 220, "Show the numbers in combat", OwnBitmap, 490, 90), 490, 90, 220, 35, 1)
    End Sub

    ''' <summary>
    ''' Gives the label text for a setting: ON when the value is True, else OFF.
    ''' </summary>
    Private Function OnOff(ByVal value As Boolean) As String
        If value Then Return "ON"
        Return "OFF"
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, j As Integer
        For i = 0 To SubPartCounter
            ' The comparisons are strict, so a click exactly on a button's edge matches no button.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                j = SubPartID(i)
                If j = B1Id Then
                    game.EditObj.SoundOn = Not game.EditObj.SoundOn
                ElseIf j = B2Id Then
                    game.EditObj.IntroSoundOn = Not game.EditObj.IntroSoundOn
                    ' Music takes effect at once: turning it off stops the background track, and
                    ' turning it on restarts the last one.
                    If game.EditObj.IntroSoundOn = False Then
                        StopEventBackground()
                    Else
                        RestartLastBackground(game.EditObj)
                    End If
                ElseIf j = B3Id Then
                    game.EditObj.PrefShowFOW = Not game.EditObj.PrefShowFOW
                    ' Fog of war and the hex grid change what is drawn, so these two settings also
                    ' ask for a refresh of window code 12; the other settings do not.
                    tempreturn.AddCommand(4, 12)
                ElseIf j = B4Id Then
                    game.EditObj.HexRasterOn = Not game.EditObj.HexRasterOn
                    tempreturn.AddCommand(4, 12)
                ElseIf j = B5Id Then
                    game.EditObj.AutoSave = Not game.EditObj.AutoSave
                ElseIf j = B6Id Then
                    game.EditObj.Screenshoton = Not game.EditObj.Screenshoton
                ElseIf j = B7Id Then
                    game.EditObj.CombatNumbers = Not game.EditObj.CombatNumbers
                Else
                    ' A click on a sub-part that is not one of the buttons returns before the save
                    ' and the rebuild, leaving the flag unset.
                    Return tempreturn
                End If
                ' Every single flip is written to editobj.txt in the program folder at once, and
                ' the buttons are then rebuilt to show the new state.
                game.EditObj.Save(game.AppPath & "editobj.txt")
                dostuff()
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        ' A click outside every sub-part returns an empty result and changes nothing.
        Return tempreturn
    End Function
End Class
