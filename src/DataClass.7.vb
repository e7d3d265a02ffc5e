Imports System.Runtime.Serialization

Partial Public Class DataClass
    Implements ISerializable

    ''' <summary>
    ''' Rebuilds the whole game data object from a SerializationInfo stream when a saved scenario or
    ''' game is deserialized. It reads Version and Product first, because they decide whether
    ''' loading may go on. Product 0 or 1 files at Version 185 or higher end the application; lower
    ''' versions of those products are upgraded to Product 2. Each collection is stored as a counter
    ''' followed by an array. A placeholder array is sized before the read so its GetType can name
    ''' the type for GetValue. Version thresholds, copied into TGame.Data.Version, pick the format.
    ''' Try/Catch blocks give defaults for keys that older files lack. Once everything is read, rule
    ''' defaults and per-version fixes are applied and Version is stamped with CONSTVERSION.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        ' Read first and never inside a Try, so a stream without "Version" fails the whole load;
        ' every format branch below depends on it.
        Version = info.GetInt32("Version")
        Try
            ' Files without a "Product" entry get -1. That value matches neither 0 nor 1, so such
            ' files skip the product check and keep -1.
            Product = info.GetInt32("Product")
        Catch
            Product = -1
        End Try

        Dim ModDat As Integer = 2

        If ModDat = 0 Then
            'ATG
        End If

        If ModDat = 1 Or ModDat = 3 Then
            If Not Product = ModDat Then 'Problem!
                'This file was not made for this product.
                MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OKOnly, "Advanced Tactics : Gold Edition")
                End
            End If
        End If

        ' With ModDat fixed at 2, this is the branch that runs. Products 0 and 1 are accepted only
        ' below version 185, where they are relabelled as Product 2. End terminates the process at
        ' once, without returning to the caller.
        If ModDat = 2 Then
            If Product = 1 Or Product = 0 Then
                If Version >= 185 Then 'Problem!
                    'This file was not made for this product.
                    MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OKOnly, "Advanced Tactics : Gold Edition")
                    End
                Else
                    'Upgrade
                    Product = 2
                End If
            End If
        End If

        ' Only warns; loading continues. The shown version is Version minus
        ' CONSTVERSIONDISPLAYMINUS.
        If Version > CONSTVERSION Then
            MsgBox("You are loading a scenario or saved game made with ATG version " & Str(Version - CONSTVERSIONDISPLAYMINUS) & ". Your ATG version is " & Str(205) & ". This could cause errors. You are advised to upgrade to the latest version.", MsgBoxStyle.OKOnly, "You should upgrade ATG to the latest version!")
        End If

        ' Must happen before the first TGame.Data.Version test below, because the map, string list
        ' and historical-unit blocks branch on that shared value, not on the local field.
        TGame.Data.Version = Version

        'vars
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        Turn = info.GetInt32("Turn")
        StepNr = info.GetInt32("StepNr")
        Round = info.GetInt32("Round")


        ' Below 181 the map layout may be either format, so a failure anywhere in the first Try
        ' drops to the single-map layout in the Catch.
        If TGame.Data.Version < 181 Then
            Try
                MapCounter = info.GetInt32("MapCounter")

                ' MapObj must be a non-Nothing array here because MapObj.GetType on Nothing would
                ' throw. The sized array is then replaced wholesale by the deserialized one, so
                ' its length only matters for the type.
                If MapCounter > -1 Then
                    ReDim MapObj(MapCounter)
                Else
                    ReDim MapObj(0)
                End If
                MapObj = info.GetValue("MapObj", MapObj.GetType)

                ' Missing width or height only zeroes the fields here; TGame.Data keeps whatever
                ' values it held before.
                Try
                    MapWidth = info.GetInt32("MapWidth")
                    MapHeight = info.GetInt32("MapHeight")

                    TGame.Data.MapWidth = MapWidth
                    TGame.Data.MapHeight = MapHeight
                Catch
                    MapWidth = 0
                    MapHeight = 0
                End Try

            Catch
                'Old format: data stored in Datclass
                MapCounter = 0
                ' Builds one map from top-level data. This path is reached only when the first Try
                ' fails, for example when "MapCounter" is absent.
                ReDim MapObj(0)
                MapWidth = info.GetInt32("MapWidth")
                MapHeight = info.GetInt32("MapHeight")
                Try
                    ' In this layout MapLoop is stored as an integer, and any nonzero value counts
                    ' as True. It is copied into the map below before the later boolean read at
                    ' the MapLoop Try can overwrite the field.
                    MapLoop = info.GetInt32("MapLoop") <> 0
                Catch
                    MapLoop = False
                End Try

                TGame.Data.MapWidth = MapWidth
                TGame.Data.MapHeight = MapHeight

                ' RegimeCounter is passed as it stands at this point, before "RegimeCounter" is
                ' read from the stream further down.
                MapObj(0) = New MapClass(0, RegimeCounter, MapWidth, MapHeight)
                ReDim Me.MapObj(0).HexObj(MapWidth, MapHeight)

                ' The hex grid is read from the top-level "HexObj" key and attached to map 0, so
                ' the rest of the loader sees the same MapObj shape as the newer format.
                MapObj(0).HexObj = info.GetValue("HexObj", HexObj.GetType)
                MapObj(0).Name = "Default Map"
                MapObj(0).MapLoop = Me.MapLoop
                MapObj(0).MapWidth = Me.MapWidth
                MapObj(0).MapHeight = Me.MapHeight

            End Try
        Else
            ' From version 181 on, the width, height and map array are required keys; a missing
            ' one throws out of the constructor.
            MapWidth = info.GetInt32("MapWidth")
            MapHeight = info.GetInt32("MapHeight")

            TGame.Data.MapWidth = MapWidth
            TGame.Data.MapHeight = MapHeight

            MapCounter = info.GetInt32("MapCounter")

            If MapCounter > -1 Then
                ReDim MapObj(MapCounter)
            Else
                ReDim MapObj(0)
            End If
            MapObj = info.GetValue("MapObj", MapObj.GetType)
        End If
        ' Forces a collection of discarded placeholder arrays and pumps pending window messages
        ' between large reads. The same pair recurs after other heavy blocks.
        GC.Collect()
        Application.DoEvents()

        ShrowdOn = info.GetBoolean("ShrowdOn")
        FOWOn = info.GetBoolean("FOWOn")
        ResMod = info.GetInt32("ResMod")

        ' Before version 158 the string list is optional. When absent, the counter is -1 with a
        ' one-slot array and IDs restart at 0. From 158 on the keys are required.
        If TGame.Data.Version < 158 Then
            Try
                StringListCounter = info.GetInt32("StringListCounter")
                StringIDCounter = info.GetInt32("StringIDCounter")
                ReDim StringListObj(StringListCounter)
                StringListObj = info.GetValue("StringListObj", StringListObj.GetType)
            Catch
                StringListCounter = -1
                StringIDCounter = 0
                ReDim StringListObj(0)
            End Try
        Else
            StringListCounter = info.GetInt32("StringListCounter")
            StringIDCounter = info.GetInt32("StringIDCounter")
            ReDim StringListObj(StringListCounter)
            StringListObj = info.GetValue("StringListObj", StringListObj.GetType)
        End If
        GC.Collect()
        Application.DoEvents()

        ' The same pattern holds for each collection: a counter of -1 or more, and a placeholder
        ' of at least one slot to supply the type. For example, a counter of -1 gives ReDim X(0),
        ' and the stored array then replaces it.
        LandscapeTypeCounter = info.GetInt32("LandscapeTypeCounter")
        If LandscapeTypeCounter > -1 Then
            ReDim LandscapeTypeObj(LandscapeTypeCounter)
        Else
            ReDim LandscapeTypeObj(0)
        End If
        LandscapeTypeObj = info.GetValue("LandscapeTypeObj", LandscapeTypeObj.GetType)


        RoadTypeCounter = info.GetInt32("RoadTypeCounter")
        If RoadTypeCounter > -1 Then
            ReDim RoadTypeObj(RoadTypeCounter)
        Else
            ReDim RoadTypeObj(0)
        End If
        RoadTypeObj = info.GetValue("RoadTypeObj", RoadTypeObj.GetType)

        RegimeCounter = info.GetInt32("RegimeCounter")
        If RegimeCounter > -1 Then
            ReDim RegimeObj(RegimeCounter)
        Else
            ReDim RegimeObj(0)
        End If
        GC.Collect()
        Application.DoEvents()

        RegimeObj = info.GetValue("RegimeObj", RegimeObj.GetType)

        UnitCounter = info.GetInt32("UnitCounter")
        If UnitCounter > -1 Then
            ReDim UnitObj(UnitCounter)
        Else
            ReDim UnitObj(0)
        End If
        UnitObj = info.GetValue("UnitObj", UnitObj.GetType)

        SFCounter = info.GetInt32("SFCounter")
        If SFCounter > -1 Then
            ReDim SFObj(SFCounter)
        Else
            ReDim SFObj(0)
        End If
        GC.Collect()
        Application.DoEvents()
        SFObj = info.GetValue("SFObj", SFObj.GetType)

        SFTypeCounter = info.GetInt32("SFTypeCounter")
        If SFTypeCounter > -1 Then
            ReDim SFTypeObj(SFTypeCounter)
        Else
            ReDim SFTypeObj(0)
        End If
        SFTypeObj = info.GetValue("SFTypeObj", SFTypeObj.GetType)

        Try
            ' Read as a boolean for every version, so this value wins over the integer read in the
            ' old-format map branch. Files without the key end with MapLoop False.
            MapLoop = info.GetBoolean("MapLoop")
        Catch ee As Exception
            MapLoop = False
        End Try
        GC.Collect()
        Application.DoEvents()

        StringCounter = info.GetInt32("StringCounter")
        ' These counters are used without the -1 guard. ReDim with -1 gives an empty array, which
        ' still supplies the type for GetValue.
        ReDim TempString(StringCounter)
        TempString = info.GetValue("TempString", TempString.GetType)

        LocTypeCounter = info.GetInt32("LocTypeCounter")
        ReDim LocTypeObj(LocTypeCounter)
        LocTypeObj = info.GetValue("LocTypeObj", LocTypeObj.GetType)

        LocCounter = info.GetInt32("LocCounter")
        ReDim LocObj(LocCounter)
        LocObj = info.GetValue("LocObj", LocObj.GetType)

        ActionCardCounter = info.GetInt32("ActionCardCounter")
        ' Unlike the other collections, "ActionCardObj" is read only when the counter is not
        ' negative. With -1 the key is never touched and a single empty slot remains.
        If ActionCardCounter > -1 Then
            ReDim ActionCardObj(ActionCardCounter)
            ActionCardObj = info.GetValue("ActionCardObj", ActionCardObj.GetType)
        Else
            ReDim ActionCardObj(0)
        End If

        ItemTypeCounter = info.GetInt32("ItemTypeCounter")
        ReDim ItemTypeObj(ItemTypeCounter)
        ItemTypeObj = info.GetValue("ItemTypeObj", ItemTypeObj.GetType)

        PeopleCounter = info.GetInt32("PeopleCounter")
        ReDim PeopleObj(PeopleCounter)
        PeopleObj = info.GetValue("PeopleObj", PeopleObj.GetType)

        GameSlot = info.GetValue("GameSlot", GameSlot.GetType)
        GameSlotName = info.GetValue("GameSlotName", GameSlotName.GetType)
        RegimeSlotName = info.GetValue("RegimeSlotName", RegimeSlotName.GetType)

        RiverTypeCounter = info.GetInt32("RiverTypeCounter")

        ReDim RiverTypeObj(RiverTypeCounter)
        RiverTypeObj = info.GetValue("RiverTypeObj", RiverTypeObj.GetType)

        ' The size is irrelevant here; the array exists only so BridgeObj.GetType can be passed,
        ' and there is no counter for bridges.
        ReDim BridgeObj(0)
        BridgeObj = info.GetValue("BridgeObj", BridgeObj.GetType)

        GC.Collect()
        Application.DoEvents()

        ResearchCounter = info.GetInt32("ResearchCounter")
        If ResearchCounter > -1 Then
            ReDim ResearchObj(ResearchCounter)
        Else
            ReDim ResearchObj(0)
        End If
        ResearchObj = info.GetValue("ResearchObj", ResearchObj.GetType)

        ' Below version 182 each block is optional and falls back on its own defaults. From 182
        ' on, the Else branch reads every key as required.
        If TGame.Data.Version < 182 Then

            Try
                HistoricalUnitCounter = info.GetInt32("HistoricalUnitCounter")

                If HistoricalUnitCounter > -1 Then
                    ReDim HistoricalUnitObj(HistoricalUnitCounter)
                Else
                    ReDim HistoricalUnitObj(0)
                End If
                HistoricalUnitObj = info.GetValue("HistoricalUnitObj", HistoricalUnitObj.GetType)
            Catch
                HistoricalUnitCounter = -1
                ReDim HistoricalUnitObj(0)
            End Try

            Try
                HistoricalIDCounter = info.GetInt32("HistoricalIDCounter")
            Catch
                HistoricalIDCounter = 0
            End Try

            Try
                AreaCounter = info.GetInt32("AreaCounter")
                If AreaCounter > -1 Then
                    ReDim AreaObj(AreaCounter)
                Else
                    ReDim AreaObj(0)
                End If
                AreaIDCounter = info.GetInt32("AreaIDCounter")
                AreaObj = info.GetValue("AreaObj", AreaObj.GetType)
            Catch
                AreaCounter = -1
                ReDim AreaObj(0)
                AreaIDCounter = 0
            End Try

            Try
                RegimeSlotShow2 = info.GetValue("RegimeSlotShow2", RegimeSlotShow2.GetType)
            Catch ee As Exception
                ' The fallback arrays hold LocTypeGroup1 elements, because New Integer(n - 1) {}
                ' creates n elements.
                RegimeSlotShow2 = New Integer(LocTypeGroup1 - 1) {}
            End Try

            Try
                RegimeSlotNato = info.GetValue("RegimeSlotnato", RegimeSlotNato.GetType)
            Catch
                RegimeSlotNato = New Integer(LocTypeGroup1 - 1) {}
            End Try

            Try
                GameSlotNato = info.GetValue("GameSlotNato", GameSlotNato.GetType)
            Catch
                GameSlotNato = New Integer(LocTypeGroup1 - 1) {}
            End Try

            GameSlotShow = info.GetValue("GameSlotShow", GameSlotShow.GetType)
            ' If "GameSlotShow2" is missing, the field keeps whatever value it had before the
            ' read.
            Try
                GameSlotShow2 = info.GetValue("GameSlotShow2", GameSlotShow2.GetType)
            Catch ee As Exception

            End Try

            Try
                Variants = info.GetValue("Variants", Variants.GetType)
                VariantEvent = info.GetValue("VariantEvent", VariantEvent.GetType)
            Catch
                ' Reached when either Variants key fails under the fields' own types. It retries
                ' as a ten-element Integer array. VariantEvent is sized to 10 first so the -1 fill
                ' loop has slots to write when that key is also missing.
                Dim dat() As Integer
                ReDim dat(9)
                ReDim Variants(9)
                ReDim VariantEvent(9)
                Variants = info.GetValue("Variants", dat.GetType)
                Try
                    VariantEvent = info.GetValue("VariantEvent", dat.GetType)
                Catch
                    Dim ss As Integer
                    For ss = 0 To 9
                        VariantEvent(ss) = -1
                    Next ss
                End Try
            End Try
        Else
            GC.Collect()
            Application.DoEvents()

            HistoricalUnitCounter = info.GetInt32("HistoricalUnitCounter")
            If HistoricalUnitCounter > -1 Then
                ReDim HistoricalUnitObj(HistoricalUnitCounter)
            Else
                ReDim HistoricalUnitObj(0)
            End If
            HistoricalUnitObj = info.GetValue("HistoricalUnitObj", HistoricalUnitObj.GetType)
            HistoricalIDCounter = info.GetInt32("HistoricalIDCounter")
            AreaCounter = info.GetInt32("AreaCounter")
            If AreaCounter > -1 Then
                ReDim AreaObj(AreaCounter)
            Else
                ReDim AreaObj(0)
            End If
            AreaIDCounter = info.GetInt32("AreaIDCounter")
            AreaObj = info.GetValue("AreaObj", AreaObj.GetType)

            RegimeSlotShow2 = info.GetValue("RegimeSlotShow2", RegimeSlotShow2.GetType)
            RegimeSlotNato = info.GetValue("RegimeSlotnato", RegimeSlotNato.GetType)
            GameSlotNato = info.GetValue("GameSlotNato", GameSlotNato.GetType)
            GameSlotShow = info.GetValue("GameSlotShow", GameSlotShow.GetType)
            GameSlotShow2 = info.GetValue("GameSlotShow2", GameSlotShow2.GetType)

            Variants = info.GetValue("Variants", Variants.GetType)
            VariantEvent = info.GetValue("VariantEvent", VariantEvent.GetType)


        End If


        EventCounter = info.GetInt32("EventCounter")

        If EventCounter > -1 Then
            ReDim EventObj(EventCounter)
        Else
            ReDim EventObj(0)
        End If
        EventObj = info.GetValue("EventObj", EventObj.GetType)

        ' Both arrays are sized from the counter, but only EventPicName is filled from the stream.
        EventPicCounter = info.GetInt32("EventPicCounter")
        If EventPicCounter > -1 Then
            ReDim EventPicName(EventPicCounter)
            ReDim EventPicNr(EventPicCounter)
        Else
            ReDim EventPicName(0)
            ReDim EventPicNr(0)
        End If

        EventPicName = info.GetValue("EventPicName", EventPicName.GetType)

        LoadPass = info.GetString("LoadPass")
        EditPass = info.GetString("EditPass")
        MasterFile = info.GetString("MasterFile")

        VPWin = info.GetInt32("VPWin")
        Winner = info.GetInt32("Winner")

        ' RuleVar and RuleGroup are loaded before SetDefaultRules(True) runs, so that call sees
        ' the stored rule values.
        RuleVar = info.GetValue("RuleVar", RuleVar.GetType)
        RuleGroup = info.GetValue("RuleGroup", RuleGroup.GetType)


        SetDefaultRules(True)

        PasswordsOn = info.GetBoolean("PasswordsOn")
        InTurn = info.GetBoolean("InTurn")
        AlternateRound = info.GetInt32("AlternateRound")

        StartData = info.GetDateTime("StartData")
        AutoCombat = info.GetBoolean("AutoCombat")
        ResCostMod = info.GetSingle("ResCostMod")
        SupplyMultiplier = info.GetSingle("SupplyMultiplier")
        PPMultiplier = info.GetSingle("PPMultiplier")
        ASOn = info.GetBoolean("AsOn")

        RegimeSlotShow = info.GetValue("RegimeSlotShow", RegimeSlotShow.GetType)
        GC.Collect()
        Application.DoEvents()
        NoPlayChoice = info.GetBoolean("NoPlayChoice")
        NoAIAdvice = info.GetBoolean("NoAIAdvice")
        PBEM = info.GetBoolean("PBEM")
        ScreenShotOn = info.GetBoolean("ScreenShotOn")

        CreatedWithShrowd = info.GetBoolean("CreatedWithShrowd")
        ShrowdPeek = info.GetBoolean("ShrowdPeek")

        ' Pads Variants and VariantEvent to 12 entries. ReDim Preserve keeps entries 0 to 9, and
        ' slots 10 and 11 get -1. For example, upper bound 9 becomes 11 with the two new slots at
        ' -1. It also runs for any file below version 170, whatever the array size.
        If Variants.GetUpperBound(0) <= 9 Or Version < 170 Then

            ReDim Preserve Variants(11)
            ReDim Preserve VariantEvent(11)
            VariantEvent(10) = -1
            VariantEvent(11) = -1
            Variants(10) = -1
            Variants(11) = -1
        End If
        ' For files below 174, rule slots 820 and 822 are set to -1 whatever value was stored.
        If Version < 174 Then
            RuleVar(820) = -1
            RuleVar(822) = -1
        End If
        ' For files below 203, a zero in rule 857 is copied from RuleVar(MoveGroup2) and a zero in
        ' 858 from RuleVar(3). Nonzero stored values stay.
        If Version < 203 Then
            If RuleVar(857) = 0 Then RuleVar(857) = RuleVar(MoveGroup2)
            If RuleVar(858) = 0 Then RuleVar(858) = RuleVar(3)
        End If
        MoveTypePenalty = info.GetValue("MoveTypePenalty", MoveTypePenalty.GetType)
        UnitTypePenalty = info.GetValue("UnitTypePenalty", UnitTypePenalty.GetType)
        WheaterColor = info.GetValue("WheaterColor", WheaterColor.GetType)
        Designer = info.GetString("Designer")
        Designer2 = info.GetString("Designer2")

        MasterfileReadPeople = info.GetBoolean("MasterfileReadPeople")
        ' Each optional key below has its own Try, so one missing entry does not reset the others.
        Try
            SystemGfx = info.GetString("SystemGfx")
        Catch
            SystemGfx = ""
        End Try
        Try
            ScenarioDir = info.GetString("ScenarioDir")
        Catch
            ScenarioDir = ""
        End Try
        Try
            SoundDir = info.GetString("SoundDir")
        Catch
            SoundDir = ""
        End Try
        Try
            TerrorMode = info.GetBoolean("TerrorMode")
        Catch ex As Exception
            TerrorMode = False
        End Try
        Try
            UseAI = info.GetInt32("UseAI")
        Catch
            UseAI = 0
        End Try
        ' Whatever the stream held, UseAI ends as 0 after this line.
        UseAI = 0

        Try
            DontShowAIMove = info.GetBoolean("DontShowAIMove")
        Catch
            DontShowAIMove = False
        End Try
        ' Runs after EventObj has been loaded.
        SetEventNames()

        Try
            ' Both values share one Try, so if "MasterFileSaveNumber" is missing, SaveCount is
            ' reset to 0 even when it was read.
            SaveCount = info.GetInt32("SaveCount")
            MasterFileSaveNumber = info.GetInt32("MasterFileSaveNumber")
        Catch
            SaveCount = 0
            MasterFileSaveNumber = 0
        End Try

        Try
            GameID = info.GetInt32("GameID")
        Catch ee As Exception
            GameID = -1
        End Try

        Try
            LoadGame = info.GetString("LoadGame")
        Catch
            LoadGame = ""
        End Try

        Try
            CampaignRoom = info.GetInt32("CampaignRoom")
        Catch
            CampaignRoom = -1
        End Try

        Try
            SFModelIDCounter = info.GetInt32("SFModelIDCounter")
        Catch
            SFModelIDCounter = -1
        End Try

        Try
            TurnString = info.GetString("TurnString")
        Catch
            TurnString = ""
        End Try

        Try
            Loadable = info.GetBoolean("Loadable")
        Catch ee As Exception
            Loadable = False
        End Try

        ' One Try covers both keys: a missing "Website" also clears a RuleSetName that was read.
        Try
            RuleSetName = info.GetString("RuleSetName")
            Website = info.GetString("Website")
        Catch ee As Exception
            RuleSetName = ""
            Website = ""
        End Try

        Try
            DoAllied = info.GetBoolean("DoAllied")
        Catch ee As Exception
            DoAllied = False
        End Try

        Try
            ReinfRatio = info.GetValue("ReinfRatio", ReinfRatio.GetType)
        Catch ee As Exception
            ' The default is 50 ratios, indices 0 to 49, all set to 1.
            ReDim ReinfRatio(49)
            Dim d As Integer = 0
            For d = 0 To 49
                ReinfRatio(d) = 1
            Next d
        End Try

        ' If either key is missing, both fall back together: the overlay is turned off and the
        ' name points at the default bitmap.
        Try
            PermanentOverlayUse = info.GetBoolean("PermanentOverlayUse")
            PermanentOverlayName = info.GetString("PermanentOverlayName")
        Catch ee As Exception
            PermanentOverlayName = "systemgraphics/trans.bmp"
            PermanentOverlayUse = False
        End Try

        ' A zero in rules 316, 317 or 319 becomes 1. Rule 533 is forced to 1 for every file.
        If RuleVar(316) = 0 Then RuleVar(316) = 1
        If RuleVar(317) = 0 Then RuleVar(317) = 1
        If RuleVar(319) = 0 Then RuleVar(319) = 1
        RuleVar(533) = 1

        ' A stored value of 1 in rule 344 sets the editor's HideUnit to 2; other values leave
        ' HideUnit unchanged.
        If RuleVar(344) = 1 Then TGame.EditObj.HideUnit = 2

        ' After this the object reports CONSTVERSION, not the version it was loaded from.
        Version = CONSTVERSION

    End Sub


End Class
