' Extends the AI's marker lists from per-unit move matrices, draws debug JPEG images of an integer
' map matrix, and clears per-turn AI state. AddExtraMarkers first marks hexes already held in
' MarkerList and ArtMarkerList. It then scans MoveMatrix for units with TempCategory 1, adding to
' MarkerList, and TempCategory 2, adding to ArtMarkerList. Screenshot opens the output file, and
' for type 1 draws the hex grid through Screenshotgrid before Screenshot1 overlays the numbers.
' CloseAI saves the narrow area matrix into the regime's OldAINarrow slot 0, resets temporary
' fields, then calls WriteLog and WriteLog2.
Option Strict Off
Option Explicit On

Imports System.IO

'The New Artificial Intelligence Class
'All sorts of AI functions
Partial Public Class NewAIClass

'Markers, the states of natural resources and regiments in the game
'x,y,tAI

'Move matrix, where the AI can move (on land)
'Bekijkt of een unit in deze beweeg-matrix is meegeteld


'Area matrix of the AI
'Comes in narrow and wide
'areas are the areas owned by the AI (also partly, because of disasters)
'Extra areas taken by the AI, doing some things in defense or not finished.


Sub AddExtraMarkers()
    Dim ix, iy, t As Integer
    Dim AreaMarker(,) As Integer
    ' VB array bounds are inclusive, so each matrix has MapWidth+1 by MapHeight+1 cells, matching
    ' the 0 To MapWidth loops below.
    AreaMarker = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
    Dim ArtAreaMarker(,) As Integer
    ArtAreaMarker = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

    Dim test(,) As Integer
    test = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

    Dim temp As Integer

    Dim test2(,) As Integer = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
    Dim test3(,), test4(,) As Integer
    test3 = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
    test4 = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

    Dim ish, isv, Area, counter, tmarker, i, ii As Integer
    Dim tempConnectList As SimpleList

    tempConnectList = New SimpleList

    'Kijken welke markers al bestaan en die tekenen in AreaMarker
    tmarker = 0

    ' Hexes already in MarkerList are pre-marked so the scan below never adds a second marker for
    ' them. The loop runs 0 To Counter, treating Counter as the highest used index.
    For counter = 0 To MarkerList.Counter
        AreaMarker(MarkerList.Data1(counter), MarkerList.Data2(counter)) = 1
    Next
    For counter = 0 To ArtMarkerList.Counter
        ArtAreaMarker(ArtMarkerList.Data1(counter), ArtMarkerList.Data2(counter)) = 1
    Next

    Dim tTScore, mvarrivals, mvdepart As Integer

    '----Unit evaluation: normal land move matrix----'
    SetTArea()
    ' New marker IDs start at 10000 and keep counting across both passes. If the land pass uses
    ' 10000 to 10002, the first artillery hex gets 10003. The counter also rises for hexes whose
    ' score is not positive, so added IDs can have gaps.
    tmarker = 9999
    For i = 1 To MoveMatrixCounter
        Area = MoveMatrixUnit(i)
        If Area > -1 Then
            If game.Data.UnitObj(Area).TempCategory = 1 Then
                ' A hex qualifies for this unit when its MoveMatrix entry is at least the unit's
                ' lowest AP value.
                mvarrivals = game.HandyFunctionsObj.GetLowestAp(Area, False)
                For ish = 0 To game.Data.MapObj(0).MapWidth
                    For isv = 0 To game.Data.MapObj(0).MapHeight
                        If AreaMarker(ish, isv) = 0 Then
                            If MoveMatrix(i, ish, isv) >= mvarrivals Then
                                ' The hex is flagged before the score check, so a hex scoring 0 or
                                ' less is also skipped for every later unit.
                                AreaMarker(ish, isv) = 1
                                tmarker += 1
                                'Bereken terreinscorings voor markers
                                tTScore = GetTscore(ish, isv, -1, False, False)
                                If tTScore > 0 Then
                                    MarkerList.Add(tmarker, 2, ish, isv, -1, -1, tTScore, True)
                                End If

                            End If
                        End If
                    Next isv
                Next ish
            End If
        End If
    Next i

    '----artillery evaluation: normal land move only, no roads etc...----'
    For i = 1 To MoveMatrixCounter
        ' This pass uses its own ArtAreaMarker grid, so one hex can get a marker in both lists.
        Area = MoveMatrixUnit(i)
        If Area > -1 Then
            If game.Data.UnitObj(Area).TempCategory = 2 Then
                mvarrivals = game.HandyFunctionsObj.GetLowestAp(Area, False)
                For ish = 0 To game.Data.MapObj(0).MapWidth
                    For isv = 0 To game.Data.MapObj(0).MapHeight
                        If ArtAreaMarker(ish, isv) = 0 Then
                            If MoveMatrix(i, ish, isv) >= mvarrivals Then
                                ArtAreaMarker(ish, isv) = 1
                                tmarker += 1
                                'Bereken terreinscorings voor markers
                                tTScore = GetTscore(ish, isv, -1, False, False)
                                If tTScore > 0 Then
                                    ArtMarkerList.Add(tmarker, 2, ish, isv, -1, -1, tTScore, True)


                                End If
                            End If
                        End If
                    Next isv
                Next ish
            End If
        End If
    Next i
End Sub

''' <summary>
''' Writes a JPEG to logs/ named from typ, the current turn and the suffix. Only typ 1 draws
''' anything beyond a blank bitmap.
''' </summary>
Sub Screenshot(ByVal typ As Integer, ByVal fileextension As String, ByRef tObj(,) As Integer)

    'Type =    Matrix = 1

    Dim grphx As System.Drawing.Graphics
    Dim myFile As System.IO.FileStream
    Dim MyBitmap As System.Drawing.Bitmap
    Try
        ' If the file cannot be created with the given suffix, it is retried once with the suffix
        ' "name error". A failure on that retry is not caught.
        myFile = New System.IO.FileStream(game.AppPath & "logs/screenshot_typ" & Trim(Str(typ)) & "_pl" & Trim(Str(game.Data.Turn)) & fileextension & ".jpg", IO.FileMode.Create)

    Catch
        fileextension = "name error"
        myFile = New System.IO.FileStream(game.AppPath & "logs/screenshot_typ" & Trim(Str(typ)) & "_pl" & Trim(Str(game.Data.Turn)) & fileextension & ".jpg", IO.FileMode.Create)

    End Try

    ' Each hex cell is 40 by 32 pixels plus a margin. For MapWidth 10 the image is 10*40+80 = 480
    ' pixels wide. The extra height leaves room for the half-cell offset of odd columns and the
    ' label drawn 15 pixels above the bottom.
    MyBitmap = New System.Drawing.Bitmap(game.Data.MapObj(0).MapWidth * 40 + 80, game.Data.MapObj(0).MapHeight * 32 + 68, Imaging.PixelFormat.Format24bppRgb)
    MyBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
    grphx = System.Drawing.Graphics.FromImage(MyBitmap)

    If typ = 1 Then
        Dim tFont As New System.Drawing.Font("Times New Roman", 11, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        DrawMod.DrawText(grphx, "Matrix", tFont, 10, MyBitmap.Height - 15)
        tFont.Dispose()
        Screenshotgrid(grphx)
        Screenshot1(grphx, tObj)
    End If

    ' The Graphics object is released before saving, so all drawing is finished when the bitmap is
    ' written.
    If Not (IsNothing(grphx)) Then
        grphx.Dispose()
        grphx = Nothing
    End If

    MyBitmap.Save(myFile, System.Drawing.Imaging.ImageFormat.Jpeg)

    myFile.Close()
    MyBitmap.Dispose()

End Sub

Sub Screenshotgrid(ByRef g As System.Drawing.Graphics)
    Dim px, py As Integer
    Dim tbitmap As Bitmap
    For px = 0 To game.Data.MapObj(0).MapWidth
        For py = 0 To game.Data.MapObj(0).MapHeight
            tbitmap = game.CustomBitmapObj.DrawHex(px, py, 0, False, False, False, Nothing, 0, 0, 255, 0, False)
            ' Odd columns are shifted down 16 pixels, half a cell, to stagger the hexes. The px =
            ' 0 test is already covered by px Mod 2 = 0.
            If px = 0 Or px Mod 2 = 0 Then
                DrawMod.DrawScaled(g, tbitmap, px * 40, py * 32, 40, 32, False)
                DrawMod.DrawRectangle(g, px * 40, py * 32, 40, 32, 255, 255, 255, 255, 1)
            Else
                DrawMod.DrawScaled(g, tbitmap, px * 40, py * 32 + 16, 40, 32, False)
                DrawMod.DrawRectangle(g, px * 40, py * 32 + 16, 40, 32, 255, 255, 255, 255, 1)
            End If
        Next py
    Next px
End Sub

''' <summary>
''' Prints each cell value above -1 near the top-left of its hex, using the same odd-column offset
''' as the grid. Cells holding -1 are left blank.
''' </summary>
Sub Screenshot1(ByRef g As System.Drawing.Graphics, ByRef tObj(,) As Integer)
    Dim px, py As Integer
    Dim tint(,) As Integer
    Dim tFont As New System.Drawing.Font("Times New Roman", 13, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
    tint = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

    For px = 0 To game.Data.MapObj(0).MapWidth
        For py = 0 To game.Data.MapObj(0).MapHeight
            If tObj(px, py) > -1 Then
                If px = 0 Or px Mod 2 = 0 Then
                    DrawMod.DrawTextOutline(g, Str(tObj(px, py)), tFont, px * 40 + 2, py * 32 + 2)
                Else
                    DrawMod.DrawTextOutline(g, Str(tObj(px, py)), tFont, px * 40 + 2, py * 32 + 2 + 16)
                End If

            End If

        Next py
    Next px
    tFont.Dispose()

End Sub

Sub CloseAI()

    'Store new AI area for later comparison. I'll use only one at a time.
    game.Data.RegimeObj(GetGameDataTurn).OldAINarrow(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
    Dim ix As Integer
    Dim iy As Integer
    For ix = 0 To game.Data.MapObj(0).MapWidth
        For iy = 0 To game.Data.MapObj(0).MapHeight
            ' Only values greater than RealAreaCount are kept; all others are stored as 0. With
            ' RealAreaCount 5, a cell holding 7 stays 7 and one holding 3 becomes 0.
            If AreaMatrixNarrow(ix, iy) > RealAreaCount Then
                game.Data.RegimeObj(GetGameDataTurn).OldAINarrow(0).Value(ix, iy) = AreaMatrixNarrow(ix, iy)
            Else
                game.Data.RegimeObj(GetGameDataTurn).OldAINarrow(0).Value(ix, iy) = 0
            End If

            ' The per-hex temporary power values are zeroed for the next AI run.
            game.Data.MapObj(0).HexObj(ix, iy).TempPowerAbove = 0
            game.Data.MapObj(0).HexObj(ix, iy).TempPowerMulti = 0
        Next iy
    Next ix
    Dim i As Integer
    Dim HistoricCount As Integer = game.Data.HistoricalUnitCounter
    For i = 0 To HistoricCount
        ' Each historical unit's temporary attack, defend and stance values go back to -1.
        game.Data.HistoricalUnitObj(i).TempAttack = -1
        game.Data.HistoricalUnitObj(i).TempDefend = -1
        game.Data.HistoricalUnitObj(i).TempStance = -1
    Next
    Dim UnitCount As Integer = game.Data.UnitCounter
    For i = 0 To UnitCount
        game.Data.UnitObj(i).TempUnitSelectable = False
    Next i

    ' A target of -1,-1 leaves no edit target selected after the AI finishes.
    game.EditObj.TargetX = -1
    game.EditObj.TargetY = -1

    WriteLog()
    WriteLog2()

End Sub

''' <summary>
''' Entries start at index LogCounter2 + 1. ReDim Preserve runs on every call, copying the whole
''' array each time.
''' </summary>
Sub AddLog2(ByVal s As String)
    LogCounter2 += 1
    ReDim Preserve LogTxt2(LogCounter2)
    LogTxt2(LogCounter2) = s
End Sub

Sub AddLog(ByVal s As String)
    LogCounter += 1
    ' When full, the buffer grows with 1000 spare slots, so most calls skip the copy.
    If LogTxt.GetUpperBound(0) < LogCounter Then
        ReDim Preserve LogTxt(LogCounter + 1000)
    End If
    LogTxt(LogCounter) = s
End Sub

Function IsDefinedArea(ByVal ix As Integer, ByVal iy As Integer, ByVal area As Integer) As Boolean
    'Returns true if area etc...
    If area = -1 Then Return False

    ' A hex belongs to the area when its area code, in the area's own slot, equals that area's
    ' Code. Area -1 is rejected first because it cannot index AreaObj.
    If game.Data.AreaObj(area).Code = game.Data.MapObj(0).HexObj(ix, iy).AreaCode(game.Data.AreaObj(area).Slot) Then
        Return True
    Else
        Return False
    End If
End Function
Function IsAIArea(ByVal ix As Integer, ByVal iy As Integer, ByVal area As Integer) As Boolean
    'Returns true if area etc...
    If area = -1 Then Return False

    ' Checks the wide area matrix, not the narrow one that CloseAI saves.
    If AreaMatrixWide(ix, iy) = area Then
        Return True
    Else
        Return False
    End If
End Function

End Class
