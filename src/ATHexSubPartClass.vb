' Draws a 200 by 82 pixel close-up of one map hex: its landscape sprite, any location sprite, a
' frame and a counter for each unit the current turn can see. Paint records where each counter
' went in the mzx, mzy and mznr arrays, with mzcount as the last used index. Click and
' DescriptInfo hit-test against those arrays, so they reflect the most recent Paint. During order
' types 2 and 11 to 15, unless IgnoreAttack is set, the panel moves to the order's target hex. It
' then shows the hex's units on the top row and EditObj.TempUnitList on the bottom row.
Imports System.Collections
Imports System.Drawing
Imports System.Math

Public Class ATHexSubPartClass
    Inherits SubPartClass
    ''' <summary>
    ''' Read only by PaintOverlay, which converts it with CInt to a BitmapStore id.
    ''' </summary>
    Dim OwnBitmapNr As Object
    Dim x As Integer
    Dim y As Integer
    Dim game As GameClass
    ''' <summary>
    ''' Parallel arrays with one entry per drawn counter: its top-left pixel and its unit number,
    ''' filled from index 0 to mzcount; Paint and the shroud path set mzcount to -1 when none are
    ''' drawn.
    ''' </summary>
    Dim mzx(400) As Integer
    Dim mzy(400) As Integer
    Dim mznr(400) As Integer
    Dim mzcount As Integer
    Dim prod As Integer

    ''' <summary>
    ''' When True, Paint keeps this panel's own hex and normal two-row layout even while an
    ''' attack-style order is active.
    ''' </summary>
    Dim IgnoreAttack As Boolean

    Public Sub New(ByVal tx As Integer, ByVal ty As Integer, ByVal tgame As GameClass, Optional ByVal tIgnoreAttack As Boolean = False)
        ' The base size matches the 200 by 82 area that every draw call in Paint fills.
        MyBase.New(200, 82)

        x = tx
        y = ty
        Game = tgame
        prod = 0

        IgnoreAttack = tIgnoreAttack
    End Sub
    Public Overrides Sub DescriptInfo(ByVal ix As Integer, ByVal iy As Integer)
        Dim c As Integer
        Dim r As New Coordinate

        ' Early exits leave Descript as it was; otherwise the loop overwrites it for every counter
        ' whose 31-pixel interior holds the point, so the highest matching index wins.
        If x = -1 Or y = -1 Then Exit Sub
        If Game.Data.Round = 0 Then Exit Sub

        Descript = ""

        If mzcount > -1 Then
            For c = 0 To mzcount
                If ix > mzx(c) And iy > mzy(c) And ix < mzx(c) + 31 And iy < mzy(c) + 31 Then
                    ' Own units count as full recon (3); other units need a GetReconMinusHide x of
                    ' at least 2 before their name is shown.
                    If Game.Data.UnitObj(mznr(c)).Regime = Game.Data.Turn Or Game.Data.Round = 0 Then
                        r.x = 3
                    Else
                        r = Game.HandyFunctionsObj.GetReconMinusHide(mznr(c), Game.Data.Turn)
                    End If

                    If r.x >= 2 Then
                        Descript = Game.Data.UnitObj(mznr(c)).Name
                    Else
                        Descript = "Unknown Unit"
                    End If
                End If
            Next c
        Else

        End If

    End Sub
    Public Overrides Function Paint() As Bitmap
        Dim EnemyAttack As Boolean

        ' The order types in this block all switch the panel into attack display.
        If Game.EditObj.OrderType = 14 Then EnemyAttack = True
        If Game.EditObj.OrderType = 15 Then EnemyAttack = True
        If Game.EditObj.OrderType = 2 Then EnemyAttack = True
        If Game.EditObj.OrderType = 12 Then EnemyAttack = True
        If Game.EditObj.OrderType = 11 Then EnemyAttack = True
        If Game.EditObj.OrderType = 13 Then EnemyAttack = True

        ' The target is written into the fields, so the panel stays on that hex after the order
        ' ends until x and y are set again.
        If EnemyAttack = True And IgnoreAttack = False Then
            x = Game.EditObj.TargetX
            y = Game.EditObj.TargetY
        End If

        If x = -1 Or y = -1 Then Exit Function
        If Game.SelectX = -1 Or Game.SelectY = -1 Then Exit Function

        Dim ZG As Graphics
        Dim c As Integer
        Dim b As Integer
        Dim s As String
        ZG = Graphics.FromImage(OwnBitmap)

        Dim lts As Integer 'LandscapeTypeSelect
        Dim spr As Integer
        lts = Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).LandscapeType
        spr = Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).SpriteNr

        If Game.Data.Round > 0 Then
            ' For example, an unseen hex at 3,5 shows "Shrouded ( 3, 5)", because Str pads
            ' positive numbers with a leading space; mzcount is cleared so clicks find nothing.
            If Game.Data.ShrowdOn = True And Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).SeeNow(Game.Data.Turn) < 1 Then
                DrawMod.DrawBlock(ZG, 0, 0, 200, 82, 0, 0, 0, 255)
                s = s & "Shrouded (" & Str(x) & "," & Str(y) & ")"
                Dim shroudFont As New Font("Times New Roman", 12, FontStyle.Bold, GraphicsUnit.Pixel)
                DrawMod.DrawText(ZG, s, shroudFont, 10, 35)
                shroudFont.Dispose()
                ZG.Dispose()
                mzcount = -1
                Return OwnBitmap
            End If
        End If


        If lts > -1 And spr > -1 Then
            Dim aa As Integer
            ' RuleVar(869) picks the sprite set: 0 or 3 draws one BasicPicID image, 1 layers
            ' sideways sprites 1, 2 and 3, and any other value layers only 2 and 3.
            If Game.Data.RuleVar(869) = 0 Or Game.Data.RuleVar(869) = 3 Then
                aa = Game.Data.LandscapeTypeObj(lts).BasicPicID(spr)
                DrawMod.DrawScaled(ZG, BitmapStore.GetBitmap(aa), 0, 0, 200, 82)
            Else
                If Game.Data.RuleVar(869) = 1 Then
                    aa = Game.Data.LandscapeTypeObj(lts).SidewaysSPriteID1(spr)
                    DrawMod.DrawScaled(ZG, BitmapStore.GetBitmap(aa), 0, 0, 200, 82)
                End If
                aa = Game.Data.LandscapeTypeObj(lts).SidewaysSPriteID2(spr)
                DrawMod.DrawScaled(ZG, BitmapStore.GetBitmap(aa), 0, 0, 200, 82)
                aa = Game.Data.LandscapeTypeObj(lts).SidewaysSPriteID3(spr)
                DrawMod.DrawScaled(ZG, BitmapStore.GetBitmap(aa), 0, 0, 200, 82)
            End If

            ' The location overlay reuses the same RuleVar(869) choice, with the sprite taken from
            ' the location type's PictureLT and PictureSprite.
            If Game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureLT > -1 Then
                    If Game.Data.RuleVar(869) = 0 Or Game.Data.RuleVar(869) = 3 Then
                        aa = Game.Data.LandscapeTypeObj(Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureLT).BasicPicID(Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureSprite)
                        DrawMod.DrawScaled(ZG, BitmapStore.GetBitmap(aa), 0, 0, 200, 82)
                    Else
                        If Game.Data.RuleVar(869) = 1 Then
                            aa = Game.Data.LandscapeTypeObj(Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureLT).SidewaysSPriteID1(Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureSprite)
                            DrawMod.DrawScaled(ZG, BitmapStore.GetBitmap(aa), 0, 0, 200, 82)
                        End If
                        aa = Game.Data.LandscapeTypeObj(Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureLT).SidewaysSPriteID2(Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureSprite)
                        DrawMod.DrawScaled(ZG, BitmapStore.GetBitmap(aa), 0, 0, 200, 82)
                        aa = Game.Data.LandscapeTypeObj(Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureLT).SidewaysSPriteID3(Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(x, y).Location).Type).PictureSprite)
                        DrawMod.DrawScaled(ZG, BitmapStore.GetBitmap(aa), 0, 0, 200, 82)
                    End If

                End If
            End If
        End If


        ' The frame spans 0 to 199 by 0 to 81, so it fits inside the bitmap.
        DrawMod.DrawRectangle(ZG, 0, 0, 199, 81, Game.VicColor3.R, Game.VicColor3.G, Game.VicColor3.B, Game.VicColor3.A)

        ' This is reset before either layout runs, so the hit arrays only hold counters from this
        ' paint.
        mzcount = -1

        If EnemyAttack = False Or IgnoreAttack = True Then
            If Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitCounter > -1 Then
                Dim nocounter As Integer
                Dim tu As Integer
                nocounter = -1
                ' The first pass only counts visible units; b ends as that count minus one and
                ' sets the stride.
                For c = 0 To Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitCounter
                    tu = Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitList(c)
                    If Game.HandyFunctionsObj.CanWeSeeUnit(tu, Game.Data.Turn) > 0 Then
                        nocounter += 1
                    End If
                Next c
                b = nocounter
                ' nocounter starts one past the last index and drops by one per visible unit, so
                ' hidden units leave no gaps in the rows.
                nocounter = Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitCounter + 1
                For c = Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitCounter To 0 Step -1

                    tu = Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitList(c)

                    If Game.HandyFunctionsObj.CanWeSeeUnit(tu, Game.Data.Turn) > 0 Then
                        nocounter += -1
                        Dim xadd As Integer
                        Dim yadd As Integer
                        Dim ustride As Integer
                        Dim midline As Integer
                        Dim limit As Boolean
                        ' Example: 10 visible units give b = 9 and a stride of 170 / 5 = 34; fewer
                        ' units give wider strides, capped at 37.
                        ustride = CInt(170 / (Int(b / 2) + 1))
                        If ustride > 37 Then ustride = 37 'thin out unit symbolds so they dont stack too tightly
                        ' The row split tests the list index c against half the stack size, at
                        ' least 4. With 10 units midline is 5: c = 4 draws on the top row at x
                        ' 138, and c = 9 draws on the bottom row (y 41) at x 2 + 4 * 34 = 138.
                        midline = CInt(Int((Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitCounter + 1) / 2))
                        If midline < 4 Then midline = 4
                        If c < midline Then
                            yadd = 2
                            xadd = 2 + nocounter * ustride
                        Else
                            yadd = 2 + 39
                            xadd = 2 + (nocounter - midline) * ustride
                        End If


                        limit = False
                        ' Only the currently selected unit gets limit True.
                        If Game.EditObj.UnitSelected = tu Then limit = True
                        Game.CustomBitmapObj.DrawUnit(tu, limit, ZG, xadd, yadd, True)

                        ' Counters are recorded in drawing order, so later entries are drawn over
                        ' earlier ones.
                        mzcount += 1
                        mzx(mzcount) = xadd
                        mzy(mzcount) = yadd
                        mznr(mzcount) = tu
                    End If
                Next c
            End If


        End If

        If EnemyAttack = True And IgnoreAttack = False Then
            If Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitCounter > -1 Then
                Dim xadd As Integer
                Dim yadd As Integer
                Dim ustride As Integer
                ' Defenders sit on one top row placed by list index c, so hidden units leave gaps.
                ' Example: 4 units give CInt(42.5) = 42, which rounds to even, and the cap lowers
                ' it to 39.
                For c = Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitCounter To 0 Step -1
                    Dim tu As Integer
                    tu = Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitList(c)
                    If Game.HandyFunctionsObj.CanWeSeeUnit(tu, Game.Data.Turn) > 0 Then
                        yadd = 2
                        ustride = CInt(170 / (Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(x, y).UnitCounter + 1))
                        If ustride > 39 Then ustride = 39 'thin out unit symbolds so they dont stack too tightly
                        xadd = 2 + c * ustride

                        Game.CustomBitmapObj.DrawUnit(tu, True, ZG, xadd, yadd)

                        mzcount += 1
                        mzx(mzcount) = xadd
                        mzy(mzcount) = yadd
                        mznr(mzcount) = tu
                    End If
                Next c
            End If

            ' The units in the pending order go on the bottom row at y 41, spaced by their own
            ' count and capped at 37.
            If Game.EditObj.TempUnitList.counter > -1 Then

                For c = Game.EditObj.TempUnitList.counter To 0 Step -1
                    Dim tu As Integer
                    tu = Game.EditObj.TempUnitList.unr(c)
                    If Game.HandyFunctionsObj.CanWeSeeUnit(tu, Game.Data.Turn) > 0 Then
                        Dim xadd As Integer
                        Dim yadd As Integer
                        Dim ustride As Integer
                        yadd = 2 + 39
                        ustride = CInt(170 / (Game.EditObj.TempUnitList.counter + 1))
                        If ustride > 37 Then ustride = 37 'thin out unit symbolds so they dont stack too tightly
                        xadd = 2 + c * ustride

                        Game.CustomBitmapObj.DrawUnit(tu, True, ZG, xadd, yadd)

                        mzcount += 1
                        mzx(mzcount) = xadd
                        mzy(mzcount) = yadd
                        mznr(mzcount) = tu
                    End If
                Next c


            End If
        End If

        ' The Graphics is released, but OwnBitmap stays alive because callers use the returned
        ' bitmap.
        If Not IsNothing(ZG) Then
            ZG.Dispose()
            ZG = Nothing
        End If

        Return OwnBitmap
    End Function
    ''' <summary>
    ''' Scanning from the last recorded counter down returns the topmost drawn unit where 37-pixel
    ''' boxes overlap. It returns -1 on a miss or before anything is recorded; x and y here are
    ''' panel coordinates, not the hex fields.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim c As Integer
        If mzcount > -1 Then
            For c = mzcount To 0 Step -1
                If x > mzx(c) And y > mzy(c) And x < mzx(c) + 37 And y < mzy(c) + 37 Then
                    Return mznr(c)
                End If
            Next c
            Return -1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Draws the stored bitmap onto OwnBitmap, passing three 0.3 arguments to DrawMod.Draw.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim G As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.Draw(G, BitmapStore.GetBitmap(CInt(OwnBitmapNr)), 0, 0, 0.3, 0.3, 0.3)
        G.Dispose()
        Return OwnBitmap
    End Function

End Class
