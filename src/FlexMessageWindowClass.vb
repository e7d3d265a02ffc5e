''' <summary>
''' Shows a 600x200 message window with the question from game.EditObj, split into centred lines,
''' and two answer buttons. View draws the frame and text and adds the buttons, keeping each
''' button's subpart ID in Answer. A click on a button, Escape or Space stores the chosen answer
''' number in game.EditObj.AnswerChosen and returns command 6 with the flag set.
''' </summary>
Public Class FlexMessageWindowClass
    Inherits WindowClass
    Dim okid, cancelid, oktextid, Pic1Id, TAid, His, Card, Unr As Integer
    Dim Answer(9) As Integer

    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 200, 8)
        View()
    End Sub
    Sub View()
        ClearMouse()
        NewBackGroundAndClearAll(600, 200)
        Dim tGrafx As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawMessFrame(OwnBitmap, tGrafx, 0, 0, 600, 200)

        ' BackBitmap is cloned before the text and buttons are drawn, so it holds only the frame.
        BackBitmap = OwnBitmap.Clone

        Dim k As Integer
        Dim restText, linebreakText As String
        Dim sStringSize As New SizeF

        restText = game.EditObj.QuestionText
        sStringSize = tGrafx.MeasureString(restText, game.BradatroFont4)
        k = -1
        ' A piece ends at a period only if another period comes after it. So "Go. Now. Ok" gives
        ' "Go." and then " Now. Ok", because the last sentence stays on the same line as the one
        ' before. Line k is drawn at y = 40 + 20k.
        Do While Len(restText) > 0
            k = k + 1
            Dim p As Integer = InStr(restText, ".")
            Dim p2 As Integer = 0
            If p > 0 Then p2 = InStr(p + 1, restText, ".")
            If p > 0 And p2 > 0 Then
                linebreakText = Left(restText, p)
                restText = Mid(restText, p + 1)
            Else
                linebreakText = restText
                restText = ""
            End If

            sStringSize = tGrafx.MeasureString(linebreakText, game.BradatroFont4)
            DrawMod.DrawTextColouredBradatro(tGrafx, linebreakText, game.BradatroFont4, 300 - sStringSize.Width / 2, 40 + k * 20, Color.White)
        Loop

        ' Only Answer(1) and Answer(2) are set, and the array index matches the value written to
        ' AnswerChosen.
        Answer(1) = Me.AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 175, 100, , , 35, 13, game.BradatroFont3, True, True), 175, 100, 100, 36)
        AddMouse(New Rectangle(175, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(1), )
        Answer(2) = Me.AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(2), 100, "", OwnBitmap, 325, 100, , , 35, 13, game.BradatroFont3, True, True), 325, 100, 100, 36)
        AddMouse(New Rectangle(325, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(2), )
        tGrafx.Dispose()


    End Sub
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim tWRC As New WindowReturnClass
        Try
            ' Escape picks answer 2 and Space picks answer 1, the same results as clicking the
            ' right or left button.
            If nr = Keys.Escape Then
                game.EditObj.AnswerChosen = 2
                tWRC.AddCommand(6, 0)
                tWRC.SetFlag(True)
                Return tWRC
            End If
            If nr = Keys.Space Then 'Space
                game.EditObj.AnswerChosen = 1
                tWRC.AddCommand(6, 0)
                tWRC.SetFlag(True)
                Return tWRC
            End If
        Catch
        End Try
        Return tWRC
    End Function
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim tWRC As New WindowReturnClass
        Dim tbool As Boolean
        Dim tint As Integer
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                ' The bounds checks are strict, so a click exactly on a subpart's edge does not
                ' count as a hit.
                If x > SubPartX(i) And x < (SubPartX(i) + SubPartW(i)) Then
                    If y > SubPartY(i) And y < (SubPartY(i) + SubPartH(i)) Then
                        ' A hit subpart counts only if its ID matches a stored Answer entry. The
                        ' first matching index becomes AnswerChosen.
                        For j As Integer = 1 To game.EditObj.AnswerCount
                            If Answer(j) = SubPartID(i) Then
                                tWRC.AddCommand(6, 0)
                                game.EditObj.AnswerChosen = j
                                tWRC.SetFlag(True)
                                Return tWRC
                            End If
                        Next
                    End If
                End If
            Next i
            ' A click that misses every answer button returns a cleared flag and adds no command.
            tWRC.SetFlag(False)
            Return tWRC
        Else
            tWRC.SetFlag(False)
            Return tWRC
        End If
    End Function

End Class
