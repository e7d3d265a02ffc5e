''' <summary>
''' Shows a one-button message box whose question and answer text come from the shared EditObj. View
''' splits EditObj.QuestionText into lines at full stops, centres each line, and adds one answer
''' button whose id is stored in Answer(1). The choice is returned by writing EditObj.AnswerChosen
''' and issuing command 6. A matching button click sets that button's index, Space sets 1 and Escape
''' sets 2.
''' </summary>
Public Class ATFlexMessageWindowClass
    Inherits WindowClass
    Dim okid, cancelid, oktextid, Pic1Id, TAid, His, Card, Unr As Integer
    ''' <summary>
    ''' Answer(j) holds the sub-part id of the button for answer j, which HandleMouseClick looks up.
    ''' View fills index 1.
    ''' </summary>
    Dim Answer(9) As Integer


    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 800, 200, -1, tGame.BACKGROUND2, True, 0, True, "", True, Nothing, -1, -1, False)
        View()
    End Sub

    Public Sub View()
        ClearMouse()
        NewBackGroundAndClearAll(800, 200, DrawMod.TGame.BACKGROUND2)

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)

        With game
            Dim s As String, s2 As String
            Dim sz As New SizeF
            sz = New SizeF

            ' The first MeasureString result is replaced for each line inside the loop.
            s = game.EditObj.QuestionText
            sz = g.MeasureString(s, .VicFont3)

            Dim p As Integer = -1

            ' A piece is cut off only when a second full stop follows the first, so the final
            ' sentence stays with the remainder. For example, "A. B. C." becomes "A.", " B." and "
            ' C.", and the leading spaces are included when each piece is measured.
            Do While Len(s) > 0
                p += 1
                Dim i As Integer = InStr(s, ".")
                Dim j As Integer = 0
                If i > 0 Then j = InStr(i + 1, s, ".")
                If i > 0 And j > 0 Then
                    s2 = Left(s, i)
                    s = Mid(s, i + 1)

                Else
                    s2 = s
                    s = ""
                End If
                sz = g.MeasureString(s2, .VicFont3)
                ' Each line is centred on x 400, half the 800 window width, and steps down 20
                ' pixels per line from y 40.
                DrawMod.DrawTextVic2(g, s2, .VicFont3, 400 - (sz.Width / 2), 40 + p * 20, .VicColor2, .VicColor2Shade)

            Loop
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 350, 150, False, False, 35), 350, 150, 100, 36, 1)
            AddMouse(New Rectangle(350, 150, 100, 35), "", game.EditObj.AnswerTextMouseOver(1))

        End With
        g.Dispose()
    End Sub

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim wrc As New WindowReturnClass
        Try
            ' Escape records answer 2 and Space records answer 1. Both close the window through
            ' command 6 with the flag set.
            If nr = 27 Then  'esc
                game.EditObj.AnswerChosen = 2
                wrc.AddCommand(6, 0)
                wrc.SetFlag(True)
                Return wrc
            End If
            If nr = 32 Then  'space
                game.EditObj.AnswerChosen = 1
                wrc.AddCommand(6, 0)
                wrc.SetFlag(True)
                Return wrc
            End If
        Catch

        End Try
        Return wrc

    End Function

    ''' <summary>
    ''' A click on any part is checked against Answer(1) to Answer(AnswerCount), and the first
    ''' matching index becomes AnswerChosen.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wrc As New WindowReturnClass
        With game
            If SubPartCounter > -1 Then
                For i As Integer = 0 To SubPartCounter
                    If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                        If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                            For j As Integer = 1 To game.EditObj.AnswerCount
                                If Answer(j) = SubPartID(i) Then
                                    wrc.AddCommand(6, 0)
                                    .EditObj.AnswerChosen = j
                                    wrc.SetFlag(True)
                                    Return wrc
                                End If
                            Next
                        End If
                    End If
                Next
                ' No answer button was under the cursor, so AnswerChosen is left unchanged and the
                ' click is not handled.
                wrc.SetFlag(False)
                Return wrc

            Else
                wrc.SetFlag(False)
                Return wrc
            End If
        End With
    End Function


End Class
