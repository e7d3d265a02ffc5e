''' <summary>
''' Shows a fixed credits screen. View paints a title and two splash images onto the window bitmap,
''' and builds two long credit strings that it hands to two text areas placed side by side. It then
''' adds an OK button. The ids returned by AddSubPart are kept in fields for two reasons:
''' HandleMouseClick uses them to route clicks to the right part, and a later View call uses them to
''' remove the earlier parts before repainting. Escape, Space and the OK button all close the window
''' the same way, by returning command 6 with the flag set.
''' </summary>
Public Class ATCreditsInfoWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' TAid, Ta2id and cancelid hold the ids AddSubPart returns for the left text area, the right
    ''' text area and the OK button. Their default of 0 is read by View as meaning that part has not
    ''' been added yet.
    ''' </summary>
    Dim okid, cancelid, oktextid, Pic1Id, TAid, Ta2id, His, Card, Unr As Integer


    ''' <summary>
    ''' The window is a fixed 880 by 680 on the BACKGROUND2 background and is fully painted inside
    ''' the constructor, so it is ready as soon as it exists.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 880, 680, -1, tGame.BACKGROUND2, True, 0, True, "", True, Nothing, -1, -1, False)
        View()
    End Sub

    ''' <summary>
    ''' Finds the tooltip for a point in window coordinates. A sub-part under the cursor that
    ''' reports a non-empty description wins and is shown as a button tip with an empty title.
    ''' Otherwise the first mouse rectangle containing the point supplies the title and text.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        ' The base handler runs first, and the code below overwrites the tip fields only when
        ' something here matches.
        MyBase.HandleToolTip(x, y)
        If SubPartCounter > -1 Then
            For i As Integer = 0 To SubPartCounter
                ' Bounds are exclusive on every edge, so a point exactly on a border misses. For
                ' example, the left text area at X 45 with width 380 is hit only for x from 46 to
                ' 424.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        ' The part is asked for its description in its own local coordinates,
                        ' which is why its origin is subtracted.
                        SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                        ' A hit part with an empty description does not end the search: later
                        ' parts and then the mouse rectangles are still tried.
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If

                End If
            Next
        End If

        'mouse
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    ' TipButton is raised only for rectangles whose data value is positive. Title
                    ' and text are copied for any rectangle that is hit, and the first hit ends
                    ' the method.
                    If MouseData(i) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the whole window and can run more than once. Parts from an earlier call are removed
    ''' first, then the background is cleared, and everything is drawn and added again.
    ''' </summary>
    Public Sub View()
        ' cancelid is reset to 0 after removal. TAid and Ta2id are not reset here, but the
        ' AddSubPart calls further down overwrite them.
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
        End If
        If Ta2id > 0 Then
            RemoveSubPart(Ta2id)
        End If
        ClearMouse()
        ' The background is cleared to the same 880 by 680 size given to the base constructor
        ' before any drawing starts.
        NewBackGroundAndClearAll(880, 680, game.BACKGROUND2)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        With game

            ' BackBitmap is cloned before the title and splash images are drawn, so it holds only
            ' the plain background. Both text areas receive it.
            BackBitmap = CType(OwnBitmap.Clone(), Bitmap)

            Dim titlefont As New Font("Arial", 54, FontStyle.Underline, GraphicsUnit.Pixel)
            ' The title is drawn twice: first 5 pixels lower in half-transparent black as a
            ' shadow, then in white on top. Swapping the two calls would put the shadow over the
            ' text.
            DrawMod.DrawTextVic2(g, "CREDITS", titlefont, 300, 65, Color.FromArgb(128, 0, 0, 0), Color.FromArgb(128, 0, 0, 0))
            DrawMod.DrawTextVic2(g, "CREDITS", titlefont, 300, 60, Color.White, Color.FromArgb(128, 0, 0, 0))
            ' The font is created on each View call and released once both title draws are done.
            titlefont.Dispose()


            Dim b As Bitmap = BitmapStore.GetBitmap(game.VRSPLASH)

            ' Each splash image is scaled into a 110 by 110 square at y 30, one above each text
            ' column.
            DrawMod.DrawScaled(g, b, 168, 30, 110, 110)
            ' The credit text is a run of heading and name lines joined with vbCrLf. It starts
            ' with a blank line and has a blank line between blocks.
            Dim leftcredit As String = ""

            leftcredit &= vbCrLf
            leftcredit &= "GAME DESIGN, PROGRAMMING"
            leftcredit &= vbCrLf
            leftcredit &= "Alan Brook"
            leftcredit &= vbCrLf
            leftcredit &= vbCrLf
            leftcredit &= "HEX ART GRAPHICS"
            leftcredit &= vbCrLf
            leftcredit &= "Pierre Lamont"
            leftcredit &= vbCrLf
            leftcredit &= vbCrLf
            leftcredit &= "TROOPTYPE & LANDSCAPE ILLUSTRATIONS"
            leftcredit &= vbCrLf
            leftcredit &= "Sam Cole"
            leftcredit &= vbCrLf
            leftcredit &= vbCrLf
            leftcredit &= "SCENARIO DESIGN"
            leftcredit &= vbCrLf
            leftcredit &= "Alan Brook, Tim Baker"
            leftcredit &= vbCrLf
            leftcredit &= vbCrLf
            leftcredit &= "EXTRA SCENARIO GRAPHICS"
            leftcredit &= vbCrLf
            leftcredit &= "Stan Miller"
            leftcredit &= vbCrLf
            leftcredit &= vbCrLf
            leftcredit &= "MANUAL, TUTORIAL AND WIKI WRITING"
            leftcredit &= vbCrLf
            leftcredit &= "Alan Brook, Ray Hunt, Ed Porter"
            leftcredit &= vbCrLf
            leftcredit &= vbCrLf
            leftcredit &= "INTERNAL STUDIO TESTING"
            leftcredit &= vbCrLf
            leftcredit &= "'Stargazer', Jonas Berg, Tim Baker, Henry West, Dean Ross, Tobias Lind, Ray Hunt, Ed Porter, Rick Adams, Jan Fischer"
            leftcredit &= vbCrLf
            leftcredit &= vbCrLf

            ' The left text area is placed at (45, 156), 380 wide and 432 tall, so it ends at y
            ' 588, above the OK button at y 620. Its constructor gets the same origin together
            ' with BackBitmap, and the returned id replaces TAid.
            TAid = AddSubPart(New TextAreaClass(game, 380, 26, .VicFont3, "", False, leftcredit, DrawMod.TGame.VicColor2, 0, 16, BackBitmap, 45, 156, True, False), 45, 156, 380, 432, 0)

            Dim b2 As Bitmap = BitmapStore.GetBitmap(game.MGSPLASH)

            DrawMod.DrawScaled(g, b2, 590, 30, 110, 110)
            ' The right column is built the same way as the left one, starting with a blank line.
            Dim rightcredit As String = ""
            rightcredit &= vbCrLf
            rightcredit &= "EXECUTIVE PRODUCER " & vbCrLf & "Owen Grant "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "ASSOCIATE PRODUCER " & vbCrLf & "Carl Jensen "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "BOX DESIGN " & vbCrLf & "Mark Stein "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "MANUAL EDITING AND CONTENT"
            rightcredit &= vbCrLf
            rightcredit &= "Paul Dixon, Theo "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "PUBLISHER TESTERS"
            rightcredit &= vbCrLf
            rightcredit &= "Jack Morel, Rob Lane, Greg Nolan, Kurt Vogel, Mike Ward, Ben Shaw, Andre Roux, Adam Price"
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "MANUAL DESIGN AND LAYOUT"
            rightcredit &= vbCrLf
            rightcredit &= "Mark Stein "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "PUBLIC RELATIONS & MARKETING "
            rightcredit &= vbCrLf
            rightcredit &= "Neil Foster "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "PRODUCTION ASSISTANT "
            rightcredit &= vbCrLf
            rightcredit &= "Luke Palmer "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "DIRECTOR OF OPERATIONS AND ACQUISITIONS"
            rightcredit &= vbCrLf
            rightcredit &= "Owen Grant "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "MANAGER OF DEALER RELATIONS & BUSINESS DEVELOPMENT"
            rightcredit &= vbCrLf
            rightcredit &= "Kevin Jensen"

            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "PRODUCTION ASSISTANT "
            rightcredit &= vbCrLf
            rightcredit &= "Luke Palmer "



            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "LEAD ADMINISTRATION  "
            rightcredit &= vbCrLf
            rightcredit &= "Emma Novak "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "DISTRIBUTOR SALES MANAGER "
            rightcredit &= vbCrLf
            rightcredit &= "Roger Hale "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "SERIOUS GAMES PROJECT MANAGER "
            rightcredit &= vbCrLf
            rightcredit &= "Paul Dixon, Owen Grant "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "CUSTOMER SUPPORT STAFF "
            rightcredit &= vbCrLf
            rightcredit &= "Nathan Grant, Simon Brandt "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "FORUM ADMINISTRATION "
            rightcredit &= vbCrLf
            rightcredit &= "Simon Brandt, Mark Stein, Carl Jensen , Owen Grant"
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "WEB-DATABASE DESIGN & DEVELOPMENT "
            rightcredit &= vbCrLf
            rightcredit &= "Simon Brandt "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "NETWORK AND SYSTEM ADMINISTRATOR "
            rightcredit &= vbCrLf
            rightcredit &= "Simon Brandt, Owen Grant"

            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "SOCIAL MEDIA MANAGER"
            rightcredit &= vbCrLf
            rightcredit &= "Gavin Reed"
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "PC SUPPORT AND NETWORK ADMINISTRATOR"
            rightcredit &= vbCrLf
            rightcredit &= "Colin Novak "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "QUALITY ASSURANCE LEAD "
            rightcredit &= vbCrLf
            rightcredit &= "Carl Jensen "
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "VERY SPECIAL THANKS "
            rightcredit &= vbCrLf
            rightcredit &= "To our new colleagues at Example Games Ltd.: RJ Carver, Hugh Carver, Luca Ferri, Oscar Hill, Giulia Conti, Martin Clarke, Paolo Greco."
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "PUBLISHER NEXGEN "
            rightcredit &= vbCrLf
            rightcredit &= "Axel Jensen, Adrian Grant, Noel Grant, Scott Grant, Aaron Novak, Nils Novak, Jamie Novak, Hanna Brandt, Bruno Brandt, Hugo Dumont"
            rightcredit &= vbCrLf
            rightcredit &= vbCrLf
            rightcredit &= "OUR STRENGTH "
            rightcredit &= vbCrLf
            ' The closing paragraph ends without a line break. Its two sentences are joined only
            ' by the trailing space of the first.
            rightcredit &= "We thank God for giving us the ability and strength to complete this project and follow our dream. "
            rightcredit &= "We would also like to thank our families and friends for giving us their non-stop love and support during this project."

            ' The right text area mirrors the left one at x 455, leaving a 30 pixel gap after the
            ' left column ends at x 425. The returned id replaces Ta2id.
            Ta2id = AddSubPart(New TextAreaClass(game, 380, 26, .VicFont3, "", False, rightcredit, DrawMod.TGame.VicColor2, 0, 16, BackBitmap, 455, 156, True, False), 455, 156, 380, 432, 0)

        End With
        With game

            ' The button is drawn onto OwnBitmap, not BackBitmap. Its id goes into cancelid so the
            ' next View call can remove it. The ESC named in its tooltip is also accepted by
            ' HandleKeyPress.
            cancelid = AddSubPart(New TextButtonPartClass("OK", 150, "Click to return to main screen. [ESC]", OwnBitmap, 350, 620, False, False), 350, 620, 150, 40, 1)

            ' The Graphics object is released only after every draw onto OwnBitmap, including the
            ' button, has finished.
            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If
        End With
    End Sub
    ''' <summary>
    ''' Key 27 (Escape) or 32 (Space) closes the window with command 6 and a set flag. Any other key
    ''' returns an empty result with the flag untouched. Exceptions are caught and ignored, so a key
    ''' press never raises an error out of this method.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim wrc As New WindowReturnClass
        Try
            If nr = 27 Or nr = 32 Then  'esc or space
                wrc.AddCommand(6, 0)
                wrc.SetFlag(True)
                Return wrc
            End If
        Catch

        End Try
        Return wrc

    End Function

    ''' <summary>
    ''' Routes a click by comparing each hit part's id with the ids kept by View. A click inside
    ''' either text area is forwarded in part-local coordinates and that part is flagged. A click on
    ''' the OK button returns command 6, the same as Escape. Anything else returns with the flag
    ''' cleared.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wrc As New WindowReturnClass
        With game
            If SubPartCounter > -1 Then
                For i As Integer = 0 To SubPartCounter
                    If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                        If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                            Select Case SubPartID(i)
                                Case TAid
                                    SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                                    ' Only the clicked text area's SubPartFlag is set; the other
                                    ' parts keep their flags.
                                    SubPartFlag(i) = True
                                    wrc.SetFlag(True)
                                    Return wrc
                                Case Ta2id
                                    SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                                    SubPartFlag(i) = True
                                    wrc.SetFlag(True)
                                    Return wrc
                                Case cancelid
                                    wrc.AddCommand(6, 0)
                                    wrc.SetFlag(True)
                                    Return wrc
                            End Select
                        End If
                    End If
                Next
                ' The loop found no matching part under the cursor, so the click is reported as
                ' not handled.
                wrc.SetFlag(False)
                Return wrc

            Else
                wrc.SetFlag(False)
                Return wrc
            End If
        End With
    End Function


End Class
