' Holds the settings and full state of one game, and writes all of it into a SerializationInfo as
' named entries when the object is serialized. GetObjectData first stamps Version with
' CONSTVERSION and refreshes the map width, height and loop flag from the first map. It then adds
' each setting, and each counter and object array, under a fixed string key. Between groups of
' large arrays it forces a garbage collection and lets the Windows Forms message queue run. The
' reading side must ask for the same key names, so every key written here is part of the saved
' file format.
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' This is copied into Version at the start of every save, so each written file carries 223
    ''' whatever Version held when the game was loaded. A reader can compare the stored value with
    ''' this constant to tell file layouts apart.
    ''' </summary>
    Public Const CONSTVERSION As Integer = 223

    Public Name As String
    Public Product As Integer
    Public Description As String
    Public Designer As String
    Public Designer2 As String
    Public Version As Integer
    Public Turn As Integer '' Aktuelle Runder Nummer
    Public InTurn As Boolean
    Public StepNr As Integer

    Public ShrowdOn As Boolean
    Public FOWOn As Boolean
    Public ASOn As Boolean
    Public ResMod As Integer
    Public LoadPass As String
    Public EditPass As String
    Public MasterFile As String
    ''' <summary>
    ''' Both names are Integer, because VB applies the trailing As clause to every name in the list;
    ''' the same holds for Verify1 and Verify2 below.
    ''' </summary>
    Public Winner, VPWin As Integer

    Public PasswordsOn As Boolean
    Public PBEM As Boolean
    Public ScreenShotOn As Boolean
    Public CreatedWithShrowd As Boolean
    Public ShrowdPeek As Boolean
    Public AutoSave As Boolean
    Public Verify1, Verify2 As Boolean

    Public SaveCount As Integer
    Public MasterFileSaveNumber As Integer

    Public EventPicCounter As Integer

    Public AlternateRound As Integer
    Public StartData As Date

    Public AutoCombat As Boolean
    Public PPMultiplier As Single
    Public SupplyMultiplier As Single
    Public ResCostMod As Single
    Public NoPlayChoice As Boolean
    Public NoAIAdvice As Boolean
    Public MasterfileReadPeople As Boolean
    Public MapLoop As Boolean
    Public GameID As Integer 'Spielnummer
    Public DontShowAIMove As Boolean
    Public LoadGame As String
    Public CampaignRoom As Integer

    Public SystemGfx As String
    Public ScenarioDir As String
    Public SoundDir As String

    Public SFModelIDCounter As Integer
    Public TurnString As String

    Public Loadable As Boolean

    Public Website As String
    Public RuleSetName As String

    Public DoAllied As Boolean
    Public PermanentOverlayUse As Boolean
    Public PermanentOverlayName As String
#Region "ISerializable Members"

    ''' <summary>
    ''' Called by the serialization formatter; each AddValue stores one value under a name.
    ''' SerializationInfo rejects a name added twice, so any new entry needs a key not already used
    ''' in this method. The order of calls does not affect lookup by name, but the spelling does,
    ''' and several keys differ from their field names in case.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        ' Setting Version here, before its AddValue further down, means the saved number is always
        ' the current constant rather than a value left over from loading.
        Version = CONSTVERSION

        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("Turn", Turn)
        info.AddValue("StepNr", StepNr)
        info.AddValue("Round", Round)

        ' Width and height are read from MapObj(0) instead of being taken from the fields, so
        ' MapObj must hold at least one map when saving. An empty or unset array fails here,
        ' before anything large is written.
        MapWidth = MapObj(0).MapWidth
        MapHeight = MapObj(0).MapHeight

        info.AddValue("MapWidth", MapWidth)
        info.AddValue("MapHeight", MapHeight)
        info.AddValue("ShrowdOn", ShrowdOn)
        info.AddValue("FOWOn", FOWOn)
        info.AddValue("ResMod", ResMod)

        ' Forces a full collection and then processes pending window messages. The same pair is
        ' repeated after each block of large object arrays, so memory is reclaimed and the window
        ' keeps responding during a long save.
        System.GC.Collect()
        Application.DoEvents()
        info.AddValue("HexObj", HexObj)
        info.AddValue("LandscapeTypeCounter", LandscapeTypeCounter)
        info.AddValue("LandscapeTypeObj", LandscapeTypeObj)
        info.AddValue("RoadTypeCounter", RoadTypeCounter)
        info.AddValue("RoadTypeObj", RoadTypeObj)
        info.AddValue("RegimeCounter", RegimeCounter)
        info.AddValue("RegimeObj", RegimeObj)
        System.GC.Collect()
        Application.DoEvents()
        ' Each counter is written directly before its matching array under a parallel key, such as
        ' UnitCounter with UnitObj and SFCounter with SFObj, so a reader fetches both by matching
        ' names.
        info.AddValue("UnitCounter", UnitCounter)
        info.AddValue("UnitObj", UnitObj)
        info.AddValue("SFCounter", SFCounter)
        info.AddValue("SFObj", SFObj)
        System.GC.Collect()
        Application.DoEvents()
        info.AddValue("SFTypeCounter", SFTypeCounter)
        info.AddValue("SFTypeObj", SFTypeObj)
        info.AddValue("StringCounter", StringCounter)
        info.AddValue("TempString", TempString)
        info.AddValue("LocTypeCounter", LocTypeCounter)
        info.AddValue("LocTypeObj", LocTypeObj)
        info.AddValue("LocCounter", LocCounter)
        info.AddValue("LocObj", LocObj)
        System.GC.Collect()
        Application.DoEvents()
        info.AddValue("ItemTypeCounter", ItemTypeCounter)
        info.AddValue("ItemTypeObj", ItemTypeObj)
        info.AddValue("PeopleCounter", PeopleCounter)
        info.AddValue("PeopleObj", PeopleObj)
        info.AddValue("GameSlot", GameSlot)
        info.AddValue("GameSlotName", GameSlotName)
        info.AddValue("RegimeSlotName", RegimeSlotName)
        info.AddValue("RuleCounter", RuleCounter)
        info.AddValue("RuleVar", RuleVar)
        info.AddValue("RuleGroup", RuleGroup)
        info.AddValue("RiverTypeCounter", RiverTypeCounter)
        info.AddValue("RiverTypeObj", RiverTypeObj)
        info.AddValue("HistoricalUnitCounter", HistoricalUnitCounter)
        info.AddValue("HistoricalUnitObj", HistoricalUnitObj)
        info.AddValue("HistoricalIDCounter", HistoricalIDCounter)
        info.AddValue("AreaCounter", AreaCounter)
        info.AddValue("AreaObj", AreaObj)
        info.AddValue("AreaIDCounter", AreaIDCounter)
        info.AddValue("BridgeObj", BridgeObj)
        info.AddValue("ActionCardCounter", ActionCardCounter)
        info.AddValue("ActionCardObj", ActionCardObj)
        System.GC.Collect()
        Application.DoEvents()
        info.AddValue("MapCounter", MapCounter)
        info.AddValue("MapObj", MapObj)
        info.AddValue("SaveCount", SaveCount)
        info.AddValue("MasterFileSaveNumber", MasterFileSaveNumber)
        info.AddValue("ResearchCounter", ResearchCounter)
        info.AddValue("ResearchObj", ResearchObj)
        info.AddValue("EventCounter", EventCounter)
        info.AddValue("EventObj", EventObj)
        System.GC.Collect()
        Application.DoEvents()
        info.AddValue("EventPicCounter", EventPicCounter)
        info.AddValue("EventPicName", EventPicName)
        info.AddValue("EventPicNr", EventPicNr)
        info.AddValue("LoadPass", LoadPass)
        info.AddValue("EditPass", EditPass)
        info.AddValue("MasterFile", MasterFile)
        info.AddValue("VPWin", VPWin)
        info.AddValue("Winner", Winner)
        info.AddValue("PasswordsOn", PasswordsOn)
        info.AddValue("InTurn", InTurn)
        ' Stores the CONSTVERSION value assigned at the top of this method.
        info.AddValue("Version", Version)
        System.GC.Collect()
        Application.DoEvents()
        info.AddValue("AlternateRound", AlternateRound)
        info.AddValue("StartData", StartData)
        info.AddValue("AutoCombat", AutoCombat)
        info.AddValue("ResCostMod", ResCostMod)
        info.AddValue("SupplyMultiplier", SupplyMultiplier)
        info.AddValue("PPMultiplier", PPMultiplier)
        ' The key is "AsOn", not the field name ASOn; a reader must use this exact spelling.
        info.AddValue("AsOn", ASOn)
        info.AddValue("RegimeSlotShow", RegimeSlotShow)
        info.AddValue("RegimeSlotShow2", RegimeSlotShow2)
        ' The key is spelled "RegimeSlotnato" with a lowercase n, unlike the field RegimeSlotNato
        ' and the "GameSlotNato" key two lines below.
        info.AddValue("RegimeSlotnato", RegimeSlotNato)
        info.AddValue("GameSlotShow", GameSlotShow)
        info.AddValue("GameSlotShow2", GameSlotShow2)
        info.AddValue("GameSlotNato", GameSlotNato)
        info.AddValue("NoPlayChoice", NoPlayChoice)
        info.AddValue("NoAIAdvice", NoAIAdvice)
        info.AddValue("PBEM", PBEM)
        info.AddValue("ScreenShotOn", ScreenShotOn)
        info.AddValue("CreatedWithShrowd", CreatedWithShrowd)
        info.AddValue("ShrowdPeek", ShrowdPeek)
        info.AddValue("Variants", Variants)
        info.AddValue("MoveTypePenalty", MoveTypePenalty)
        info.AddValue("UnitTypePenalty", UnitTypePenalty)
        info.AddValue("WheaterColor", WheaterColor)
        info.AddValue("Designer", Designer)
        info.AddValue("Designer2", Designer2)
        info.AddValue("MasterfileReadPeople", MasterfileReadPeople)
        info.AddValue("GameID", GameID)
        info.AddValue("AutoSave", AutoSave)
        ' Like the map size, the loop flag is refreshed from the first map, so the saved value
        ' always matches MapObj(0) rather than whatever the field held.
        MapLoop = MapObj(0).MapLoop
        info.AddValue("MapLoop", MapLoop)
        info.AddValue("LoadGame", LoadGame)
        info.AddValue("UseAI", UseAI)
        info.AddValue("SystemGfx", SystemGfx)
        info.AddValue("ScenarioDir", ScenarioDir)
        info.AddValue("SoundDir", SoundDir)
        info.AddValue("CampaignRoom", CampaignRoom)
        info.AddValue("DontShowAIMove", DontShowAIMove)
        info.AddValue("StringListCounter", StringListCounter)
        info.AddValue("StringIDCounter", StringIDCounter)
        info.AddValue("StringListObj", StringListObj)
        info.AddValue("VariantEvent", VariantEvent)
        info.AddValue("Product", Product)
        info.AddValue("SFModelIDCounter", SFModelIDCounter)
        info.AddValue("TurnString", TurnString)

        info.AddValue("Loadable", Loadable)
        info.AddValue("Verify1", Verify1)
        info.AddValue("Verify2", Verify2)
        info.AddValue("Website", Website)
        info.AddValue("RuleSetName", RuleSetName)
        info.AddValue("DoAllied", DoAllied)
        info.AddValue("ReinfRatio", ReinfRatio)
        info.AddValue("PermanentOverlayUse", PermanentOverlayUse)
        ' This is the last entry; a field added to the class is saved only if it gets its own
        ' AddValue line here, with a key the reading side also uses.
        info.AddValue("PermanentOverlayName", PermanentOverlayName)

    End Sub

#End Region

End Class
