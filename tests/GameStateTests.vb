Imports System.IO

' Tests of the game state: the preferences kept by EditClass, and the game as FinishUp creates
' it behind the licence check.
Public Class GameStateTests

    <Fact>
    Public Sub PreferencesSavedByTheEditObjectAreReadBack()
        ' The prefs tab toggles these and saves them; a new EditClass reads them from the file.
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "editobj_" & Guid.NewGuid().ToString("N") & ".txt")
        Dim edit As New EditClass(path)
        edit.SoundOn = Not edit.SoundOn
        edit.IntroSoundOn = Not edit.IntroSoundOn
        edit.PrefShowFOW = Not edit.PrefShowFOW
        edit.HexRasterOn = Not edit.HexRasterOn
        edit.AutoSave = Not edit.AutoSave
        edit.Screenshoton = Not edit.Screenshoton
        edit.CombatNumbers = Not edit.CombatNumbers
        edit.Save(path)

        Dim readback As New EditClass(path)
        File.Delete(path)
        Assert.Equal(edit.SoundOn, readback.SoundOn)
        Assert.Equal(edit.IntroSoundOn, readback.IntroSoundOn)
        Assert.Equal(edit.PrefShowFOW, readback.PrefShowFOW)
        Assert.Equal(edit.HexRasterOn, readback.HexRasterOn)
        Assert.Equal(edit.AutoSave, readback.AutoSave)
        Assert.Equal(edit.Screenshoton, readback.Screenshoton)
        Assert.Equal(edit.CombatNumbers, readback.CombatNumbers)
        ' Without the file the defaults come back, so the values above were read from it.
        Assert.NotEqual(New EditClass(path).SoundOn, readback.SoundOn)
    End Sub

    <Fact>
    Public Sub NewGameLoadsGraphicsFontsAndTheMenu()
        ' As FinishUp does after the licence check. Form1 starts its timer in New, and the first
        ' tick runs FinishUp; loading the new scenario's graphics lets ticks through (DoEvents), so
        ' the timer is stopped first: the test begins behind the check and never runs it.
        Dim form As New Form1()
        Dim timer As System.Windows.Forms.Timer = GetType(Form1).GetField("_Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
        timer.Enabled = False
        Dim game As New GameClass(form)
        DrawMod.TGame = game

        ' The welcome window's picture and the counters come from the graphics folder.
        Dim intro As Bitmap = BitmapStore.GetBitmap(game.MARCINTRO2, 0)
        Assert.True(intro.Width > 0 And intro.Width <= 1024)
        Assert.Equal(38, BitmapStore.GetWidth(game.DEFAULTCOUNTER, 0))
        Assert.NotNull(BitmapStore.GetBitmap(game.NATO(game.NATO.GetUpperBound(0)), 0))
        Assert.Equal(450, game.CARD5.Height)

        ' Text draws with the game's fonts and colours.
        Dim bmp As New Bitmap(200, 50)
        Dim g As Graphics = Graphics.FromImage(bmp)
        DrawMod.DrawTextColouredBradatro(g, "MENU", game.BradatroFont4, 5, 5, game.BradatroCol3)
        g.Dispose()

        ' The menu offers loading a scenario from the scenario folder, a saved game, the credits
        ' and quitting.
        Dim types As New List(Of Integer)
        Dim i As Integer
        For i = 1 To game.ModCounter
            types.Add(game.ModButType(i))
            Assert.False(String.IsNullOrEmpty(game.ModButText(i)))
        Next
        Assert.Contains(3, types)
        Assert.Contains(4, types)
        Assert.Contains(14, types)
        Assert.Contains(5, types)
        Assert.Same(game.NewAIObj, game.AIObj)
        Assert.True(game.AppPath.EndsWith(System.IO.Path.DirectorySeparatorChar))
        form.Dispose()
    End Sub

End Class
