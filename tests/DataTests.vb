' Tests of the scenario data: a new scenario, and a scenario saved and read back.
Public Class DataTests

    <Fact>
    Public Sub NewScenarioHasOneMapLandscapeTypesARegimeRulesAndNames()
        ' The size is an upper bound: DataClass(25, 25) gives HexObj bounds of 25, so hexes run 0
        ' to 25 each way.
        Dim data As New DataClass(25, 25)
        ' Counters hold the last index, not a count: 0 means one map or regime, and -1 means no
        ' units.
        Assert.Equal(0, data.MapCounter)
        Assert.Equal(25, data.MapObj(0).MapWidth)
        Assert.Equal(25, data.MapObj(0).MapHeight)
        Assert.Equal(25, data.MapObj(0).HexObj.GetUpperBound(0))
        Assert.Equal(25, data.MapObj(0).HexObj.GetUpperBound(1))
        Assert.Equal(0, data.MapObj(0).HexObj(25, 25).LandscapeType)
        ' A new map gives regime 0 only hex 0,0; every other hex, such as 1,0, starts at -1.
        Assert.Equal(0, data.MapObj(0).HexObj(0, 0).Regime)
        Assert.Equal(-1, data.MapObj(0).HexObj(1, 0).Regime)
        ' Counter 1 means two landscape types, 0 and 1.
        Assert.Equal(1, data.LandscapeTypeCounter)
        Assert.NotNull(data.LandscapeTypeObj(1))
        Assert.Equal(0, data.RegimeCounter)
        Assert.NotNull(data.RegimeObj(0).Name)
        ' RegimeRel's upper bound follows RegimeCounter, with one entry per regime.
        Assert.Equal(0, data.RegimeObj(0).RegimeRel.GetUpperBound(0))
        Assert.Equal(-1, data.UnitCounter)
        Assert.False(String.IsNullOrEmpty(data.RuleString(79)))
        Assert.Equal(1, data.RuleVar(533))
        Assert.False(String.IsNullOrEmpty(data.CheckTypeNames(76)))
        Assert.Equal("New Scenario", data.Name)
    End Sub

    <Fact>
    Public Sub ScenarioWithRegimesUnitsAndLocationSurvivesSaveAndLoad()
        ' As FinishUp does after the licence check: the game, then TGame pointing at it.
        Dim game As New GameClass(Nothing)
        DrawMod.TGame = game
        Dim data As DataClass = game.Data

        data.AddRegime()
        data.RegimeObj(0).Name = "Red"
        data.RegimeObj(1).Name = "Blue"
        ' The relation is set on regime 0's side only, so the load check reads that one entry.
        data.RegimeObj(0).RegimeRel(1) = 1
        data.AddSFType()
        data.SFTypeObj(0).Name = "Infantry"
        data.AddSFType()
        data.SFTypeObj(1).Name = "Tank"

        ' u0 and u1 share hex 3,4. u0 gets sub-formations of types 0 and 1, while u1 gets none and
        ' has u0 as its HQ. u2 at 10,12 belongs to regime 1.
        Dim u0 As Integer = data.AddUnit(3, 4, 0)
        data.UnitObj(u0).Name = "1st Rifles"
        data.UnitObj(u0).Regime = 0
        Dim sf As Integer = data.AddSF(u0)
        data.SFObj(sf).Type = 0
        sf = data.AddSF(u0)
        data.SFObj(sf).Type = 1
        Dim u1 As Integer = data.AddUnit(3, 4, 0)
        data.UnitObj(u1).Name = "2nd Rifles"
        data.UnitObj(u1).HQ = u0
        Dim u2 As Integer = data.AddUnit(10, 12, 0)
        data.UnitObj(u2).Name = "Blue Guards"
        data.UnitObj(u2).Regime = 1
        sf = data.AddSF(u2)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = 7

        data.AddLocType()
        ' AddLoc makes location 0 at 5,6, and the hex is pointed at it by index.
        data.AddLoc(5, 6, 0)
        data.LocObj(0).Name = "Riverton"
        data.MapObj(0).HexObj(5, 6).Location = 0
        data.RegimeSlotNato(0) = 1
        data.GameSlotNato(0) = 2

        ' A folder of its own: ZipFile and Unzip work through a temp.txt beside the file.
        Dim folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "datatests")
        ' CreateDirectory does nothing if the folder already exists, so reruns reuse it; only the
        ' file is deleted afterwards.
        System.IO.Directory.CreateDirectory(folder)
        Dim file As String = System.IO.Path.Combine(folder, "scenario.at2")
        ' Order matters. serialize writes the file, ZipFile and Unzip work on that same path, and
        ' deserialize reads what Unzip left there.
        data.serialize(file)
        game.HandyFunctionsObj.ZipFile(file)
        game.HandyFunctionsObj.Unzip(file)
        Dim loaded As DataClass = DataClass.deserialize(file)
        System.IO.File.Delete(file)

        Assert.Equal(1, loaded.RegimeCounter)
        Assert.Equal("Blue", loaded.RegimeObj(1).Name)
        Assert.Equal(1, loaded.RegimeObj(0).RegimeRel(1))
        ' SeeNow has one entry per regime, so upper bound 1 shows it was saved sized for both
        ' regimes.
        Assert.Equal(1, loaded.MapObj(0).HexObj(7, 7).SeeNow.GetUpperBound(0))
        Assert.Equal("Tank", loaded.SFTypeObj(1).Name)
        Assert.Equal(2, loaded.UnitCounter)
        Assert.Equal("Blue Guards", loaded.UnitObj(2).Name)
        Assert.Equal(1, loaded.UnitObj(2).Regime)
        Assert.Equal(0, loaded.UnitObj(1).HQ)
        ' SFCount is also a last index: 1 for u0's two sub-formations, and -1 for u1 with none.
        Assert.Equal(1, loaded.UnitObj(0).SFCount)
        Assert.Equal(1, loaded.SFObj(loaded.UnitObj(0).SFList(1)).Type)
        Assert.Equal(7, loaded.SFObj(loaded.UnitObj(2).SFList(0)).Qty)
        Assert.Equal(-1, loaded.UnitObj(1).SFCount)
        ' A hex keeps its units in the order they were added, u0 then u1 at 3,4, so UnitList(1) is
        ' u1.
        Assert.Equal(1, loaded.MapObj(0).HexObj(3, 4).UnitCounter)
        Assert.Equal(u1, loaded.MapObj(0).HexObj(3, 4).UnitList(1))
        Assert.Equal(u2, loaded.MapObj(0).HexObj(10, 12).UnitList(0))
        Assert.Equal(0, loaded.LocCounter)
        Assert.Equal("Riverton", loaded.LocObj(0).Name)
        Assert.Equal(0, loaded.MapObj(0).HexObj(5, 6).Location)
        Assert.Equal(2, loaded.GameSlotNato(0))
    End Sub

    <Fact>
    Public Sub RemovingMovingAndAddingKeepTheOtherEntriesAndTheirHistory()
        Dim game As New GameClass(Nothing)
        DrawMod.TGame = game
        Dim data As DataClass = game.Data

        ' A card that ran the removed event runs none; one that ran a later event follows it down.
        data.AddEvent() : data.AddEvent() : data.AddEvent()
        data.AddActionCard() : data.AddActionCard()
        data.ActionCardObj(0).ExecuteEvent = 1
        data.ActionCardObj(1).ExecuteEvent = 2
        ' Removing event 1 sets the card that ran it to -1 and moves the card that ran event 2
        ' down to 1.
        data.RemoveEvent(1)
        Assert.Equal(-1, data.ActionCardObj(0).ExecuteEvent)
        Assert.Equal(1, data.ActionCardObj(1).ExecuteEvent)

        ' The last regime moved higher and the first moved lower stay where they are.
        data.AddRegime()
        data.RegimeObj(1).Name = "Blue"
        data.MoveRegimeHigher(1)
        data.MoveRegimeLower(0)
        ' RegimeCounter stays 1, and regime 1 keeps its name.
        Assert.Equal(1, data.RegimeCounter)
        Assert.Equal("Blue", data.RegimeObj(1).Name)

        ' A new item type leaves the production history of the others.
        data.Round = 1
        data.AddItemType()
        data.RegimeObj(1).SProd(0, 1) = 5
        data.AddItemType()
        Assert.Equal(5, data.RegimeObj(1).SProd(0, 1))

        ' Clone on each map matrix class returns an object of that same class.
        Assert.IsType(Of MapMatrix2String)(New MapMatrix2String(2, 2).Clone())
        Assert.IsType(Of MapMatrix2Plus6)(New MapMatrix2Plus6(2, 2).Clone())
        Assert.IsType(Of MapMatrix2Boolean)(New MapMatrix2Boolean(2, 2).Clone())
        Assert.IsType(Of MapMatrix2Coordinate)(New MapMatrix2Coordinate(2, 2).Clone())
    End Sub

End Class
