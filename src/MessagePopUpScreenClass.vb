''' <summary>
''' Screen code 10: a pop-up over the stored screen. EditObj.PopupValue selects its content: 0 the
''' new messages, 1 and 3 choosing an area or a unit for a card, 2 a card view, 4 the selected
''' unit's officer, 6 troop detail, 7 combat, 8 combat detail and 9 the credits. The window closes
''' the pop-up with command (6, 0) and may open another with (5, code) or switch screens with
''' (3, code).
''' </summary>
Public Class MessagePopUpScreenClass
    Inherits ScreenClass
    Dim WPopUp As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1, tformref)
        ShowStoredScreen(Me, tformref)
        Dim w As WindowClass = MakePopUpWindow(tGame)
        WPopUp = AddWindow(w, CInt(Int((tGame.ScreenWidth - w.OwnBitmap.Width) / 2)), CInt(Int((tGame.ScreenHeight - w.OwnBitmap.Height) / 2)), w.OwnBitmap.Width, w.OwnBitmap.Height)
    End Sub

    ''' <summary>
    ''' The screen that waits below the pop-up (Form1.StoredScreeny) is drawn as the pop-up's
    ''' background.
    ''' </summary>
    Friend Shared Sub ShowStoredScreen(ByVal popup As ScreenClass, ByVal tformref As Form1)
        If IsNothing(tformref.StoredScreeny) Then Exit Sub
        Dim g As Graphics = Graphics.FromImage(popup.OwnBackground)
        g.DrawImage(tformref.StoredScreeny.Paint(), 0, 0)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The window for EditObj.PopupValue: the game's own window where one serves the value, and
    ''' PopUpInfoWindowClass naming from the game data what the value is about otherwise.
    ''' </summary>
    Friend Shared Function MakePopUpWindow(ByVal game As GameClass) As WindowClass
        Dim i, x, y As Integer
        Dim title As String = ""
        Dim s As String = ""
        Dim choices As ATListClass = Nothing
        With game
            Select Case .EditObj.PopupValue
                Case 9
                    Return New ATCreditsInfoWindowClass(game)
                Case 7
                    Return New CombatResultWindowClass2(game, 768)
                Case 0
                    ' The messages of the regime on turn from FromMessage, the count the caller
                    ' read after the messages came in, to the last one.
                    For i = .EditObj.FromMessage To .Data.RegimeObj(.Data.Turn).MessCounter
                        If Len(s) > 0 Then s &= " "
                        s &= .Data.RegimeObj(.Data.Turn).MessString(i)
                    Next i
                    .EditObj.QuestionText = s
                    .EditObj.AnswerCount = 1
                    ReDim .EditObj.AnswerText(9)
                    ReDim .EditObj.AnswerTextMouseOver(9)
                    .EditObj.AnswerText(1) = "OK"
                    .EditObj.AnswerTextMouseOver(1) = "Close the message. [SPACE]"
                    Return New ATFlexMessageWindowClass(game)
                Case 1, 3
                    If .EditObj.PopupValue = 1 Then
                        title = "CHOOSE AN AREA"
                    Else
                        title = "CHOOSE A UNIT"
                    End If
                    If .EditObj.DoCardSlot > -1 Then
                        s = "Card: " & .Data.ActionCardObj(.EditObj.DoCardSlot).Title & vbCrLf & .Data.ActionCardObj(.EditObj.DoCardSlot).Text
                    End If
                    ' The choices, a click on one of which plays the card: the hexes of the card's
                    ' area on the map shown (x * 10000 + y), or the units its pre-event marked.
                    choices = New ATListClass
                    If .EditObj.PopupValue = 1 Then
                        For x = 0 To .Data.MapObj(.EditObj.MapSelected).MapWidth
                            For y = 0 To .Data.MapObj(.EditObj.MapSelected).MapHeight
                                If .Data.MapObj(.EditObj.MapSelected).HexObj(x, y).AreaCode(.EditObj.AreaSlot) = .EditObj.AreaValue Then choices.add("Hex " & Trim(Str(x)) & "," & Trim(Str(y)), x * 10000 + y, "", "", "", "", 0, Nothing, -1, -1, -1)
                            Next y
                        Next x
                    Else
                        For i = 0 To .Data.UnitCounter
                            If .Data.UnitObj(i).TempUnitSelectable Then choices.add(.Data.UnitObj(i).Name, i, "", "", "", "", 0, Nothing, -1, -1, -1)
                        Next i
                    End If
                Case 2
                    title = "CARD"
                    If .EditObj.HandCard > -1 Then
                        s = .Data.ActionCardObj(.EditObj.HandCard).Title & vbCrLf & .Data.ActionCardObj(.EditObj.HandCard).Text
                    End If
                Case 4
                    ' The officer of the selected unit, whose portrait the UNIT panel offers for his
                    ' full stats and biography.
                    With .Data.HistoricalUnitObj(.Data.UnitObj(.EditObj.UnitSelected).Historical)
                        title = .CommanderName
                        s = "Political value: " & Trim(Str(.PP)) & " PP" & vbCrLf & "Staff size: " & Trim(Str(.StaffSize)) & vbCrLf & "Combat bonus: " & Trim(Str(.CombatMod)) & "%" & vbCrLf & "Morale bonus: " & Trim(Str(.MoraleMod)) & vbCrLf & "Experience: " & Trim(Str(.Xp)) & vbCrLf & .Descript
                    End With
                Case 6
                    title = "TROOPS"
                    If .EditObj.SFSelected > -1 Then
                        With .Data.SFObj(.EditObj.SFSelected)
                            s = game.Data.SFTypeObj(.Type).Name & vbCrLf & "Quantity: " & Trim(Str(.Qty)) & vbCrLf & "Readiness: " & Trim(Str(.Rdn)) & vbCrLf & "Experience: " & Trim(Str(.Xp)) & vbCrLf & "Morale: " & Trim(Str(.Mor)) & vbCrLf & "Entrenchment: " & Trim(Str(.CurrentEntrench))
                        End With
                    End If
                Case 8
                    title = "COMBAT DETAIL"
                    s = "Round: " & Trim(Str(.TempCombat.CombatRound)) & vbCrLf
                    s &= "Attacker: " & .Data.RegimeObj(.TempCombat.AttackerRegime).Name & vbCrLf
                    s &= "Defender: " & .Data.RegimeObj(.TempCombat.DefenderRegime).Name & vbCrLf
                    For i = 0 To .TempCombat.UCounter
                        s &= .Data.UnitObj(.TempCombat.UList(i).UNr).Name & vbCrLf
                    Next i
            End Select
        End With
        Return New PopUpInfoWindowClass(game, title, s, choices)
    End Function

    ''' <summary>
    ''' The plainest pop-up window: a title, the text the pop-up value names from the game data,
    ''' the card's choices for pop-ups 1 and 3, and OK, which closes the pop-up with command (6, 0),
    ''' as do Esc and Space.
    ''' </summary>
    Friend Class PopUpInfoWindowClass
        Inherits WindowClass
        Dim OkId As Integer
        Dim ListId As Integer

        Public Sub New(ByRef tGame As GameClass, ByVal title As String, ByVal text As String, Optional ByVal choices As ATListClass = Nothing)
            MyBase.New(tGame, 600, 400, 8)
            Dim i As Integer
            NewBackGroundAndClearAll(600, 400)
            Dim g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, 600, 400)
            BackBitmap = OwnBitmap.Clone
            DrawMod.DrawTextColouredBradatro(g, title, game.BradatroFont2, 30, 20, Color.White)
            ' One line of text every 20 pixels from y 70; the lines that do not fit above OK are
            ' left out.
            Dim lines() As String = Split(text, vbCrLf)
            For i = 0 To Math.Min(lines.GetUpperBound(0), 12)
                DrawMod.DrawTextColouredBradatro(g, lines(i), game.BradatroFont4, 30, 70 + i * 20, Color.White)
            Next i
            OkId = AddSubPart(New TextButtonPartClass("OK", 100, "Close. [ESC]", OwnBitmap, 250, 345, False, False, 35), 250, 345, 100, 36, 1)
            If Not IsNothing(choices) Then ListId = AddSubPart(New ATListSubPartClass(choices, 6, 540, -1, game, True, "Click one to play the card", False, True, 0, False, 50, True, OwnBitmap, 30, 170), 30, 170, 540, 144, 0)
            g.Dispose()
        End Sub

        Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
            Dim wrc As New WindowReturnClass
            If nr = Keys.Escape Or nr = Keys.Space Then
                wrc.AddCommand(6, 0)
                wrc.SetFlag(True)
            End If
            Return wrc
        End Function

        Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
            Dim wrc As New WindowReturnClass
            Dim i, nr As Integer
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        If SubPartID(i) = OkId Then
                            wrc.AddCommand(6, 0)
                            wrc.SetFlag(True)
                        ElseIf SubPartID(i) = ListId Then
                            nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                            SubPartFlag(i) = True
                            wrc.SetFlag(True)
                            If nr > -1 Then
                                PlayCard(nr)
                                wrc.AddCommand(6, 0)
                            End If
                        End If
                        Return wrc
                    End If
                End If
            Next i
            Return wrc
        End Function

        ''' <summary>
        ''' Plays the card of pop-up 1 or 3 with the choice nr, a hex into AreaX/AreaY/AreaMap or a
        ''' unit into UnitSelected: an officer's hand card (HandCard)
        ''' by the selected unit that holds it, a hex card (DoCardSlot) by PlayCard, else the card
        ''' RegimeHandCard of the hand of the regime on turn. The choice and the card are cleared
        ''' afterwards.
        ''' </summary>
        Private Sub PlayCard(ByVal nr As Integer)
            Dim holder As Integer = game.EditObj.UnitSelected
            If game.EditObj.PopupValue = 1 Then
                game.EditObj.AreaX = nr \ 10000
                game.EditObj.AreaY = nr Mod 10000
                game.EditObj.AreaMap = game.EditObj.MapSelected
            Else
                game.EditObj.UnitSelected = nr
            End If
            If game.EditObj.HandCard > -1 Then
                game.ProcessingObj.PlayCardByUnit(holder, game.EditObj.HandCard)
            ElseIf game.EditObj.DoCardSlot > -1 Then
                game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)
            Else
                game.ProcessingObj.PlayCard(game.Data.Turn, game.EditObj.RegimeHandCard)
            End If
            game.EditObj.UnitSelected = holder
            game.EditObj.AreaX = -1
            game.EditObj.AreaY = -1
            game.EditObj.AreaMap = -1
            game.EditObj.DoCardSlot = -1
        End Sub
    End Class
End Class
