Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' A sub formation type (a kind of troop: infantry, tank, ship...). The per-target arrays
''' (AttackPower, AttackPowerDef, AttackArt, HitPoints, HitPointsDef, AIRoleScore, LogoString,
''' SFTypeVar) run 0 to 99. CombatModAtt, CombatModDef and ExtraRecon hold one entry per landscape
''' type; the Model research arrays hold one entry per research field (DataClass keeps both in
''' step). The Extra graphics are alternatives picked by ExtraCode (a regime's or people's
''' ExtraGraphicUse); ExtraCounter is -1 when there are none. Sprite IDs are rebuilt from the file
''' names by LoadSprites.
''' </summary>
<Serializable()> Public Class SFTypeClass

    Public Name As String
    Public Description As String
    Public MoveWAV As String

    'graphics
    Public PicFileName As String
    Public PicSpriteID As Integer
    Public SidewaysFileName As String
    Public SidewaysSpriteID As Integer
    Public SymbolFileName As String
    Public SymbolSpriteID As Integer
    Public SymbolFileName2 As String
    Public SymbolSprite2ID As Integer
    Public SymbolColBigFileName As String
    Public SymbolColBigSpriteID As Integer
    Public SymbolColBigFileName2 As String
    Public SymbolColBigSprite2ID As Integer
    Public SymbolGroup As Integer
    Public SymbolWeight As Integer
    Public SymbolOverrule As Boolean            'if set, the symbol keeps its own colours
    Public BaseColor As Integer
    Public UsePeopleGraphics As Integer

    'alternative graphics
    Public ExtraCounter As Integer
    Public ExtraCode(0) As Integer
    Public ExtraName(0) As String
    Public ExtraPicFileName(0) As String
    Public ExtraPicSpriteID(0) As Integer
    Public ExtraSidewaysFileName(0) As String
    Public ExtraSidewaysSpriteID(0) As Integer
    Public ExtraSymbolFileName(0) As String
    Public ExtraSymbolSpriteID(0) As Integer
    Public ExtraSymbolFileName2(0) As String
    Public ExtraSymbolSprite2ID(0) As Integer
    Public ExtraSymbolColBigFileName(0) As String
    Public ExtraSymbolColBigSpriteID(0) As Integer
    Public ExtraSymbolColBigFileName2(0) As String
    Public ExtraSymbolColBigSprite2ID(0) As Integer

    'combat
    Public AttackPower(99) As Integer
    Public AttackPowerDef(99) As Integer
    Public AttackArt(99) As Integer
    Public HitPoints(99) As Integer
    Public HitPointsDef(99) As Integer
    Public CombatModAtt(0) As Integer
    Public CombatModDef(0) As Integer
    Public ExtraRecon(0) As Integer
    Public DefPower As Integer
    Public EntrenchPower As Integer
    Public ArtRange As Integer
    Public ArtSFType As Integer                 '-1 if none
    Public AARange As Integer
    Public AntiStrucPts As Integer
    Public AntiSupply As Integer
    Public AntiSupplyRange As Integer
    Public AntiSupplySea As Integer
    Public BlowBridgePts As Integer
    Public Frontage As Integer
    Public KillPercent As Integer
    Public RetreatPercent As Integer
    Public ReadinessLoss As Integer
    Public ReconPts As Integer
    Public HidePts As Integer
    Public ZOCPts As Integer
    Public PowerPts As Integer
    Public StaffPts As Integer
    Public StaffCombatMod As Integer
    Public StaffMoraleMod As Integer

    'movement and transport
    Public MoveType As Integer
    Public MoveRedux As Integer
    Public ApMod As Integer
    Public AirAPRule As Integer
    Public Theater As Integer                   '0 land, 1 navy, 2 air
    Public UnitGroup As Integer
    Public Weight As Integer
    Public Cap As Integer
    Public CarryCap As Integer
    Public RailCap As Integer
    Public AirCarrierCap As Integer
    Public ConsiderCarry As Boolean
    Public CanDoParadrop As Boolean
    Public BackBench As Boolean
    Public DontReturnFromHQ As Boolean

    'supply and fuel
    Public BasicSupplyNeed As Integer
    Public SupplyCarry As Integer
    Public FuelForMove As Integer
    Public FuelForAttack As Integer
    Public FuelForAttackDef As Integer
    Public FuelRegimeVar As Integer             'regime slot holding the fuel, -1 if no fuel
    Public OutOfFuelMove As Integer

    'production and upgrades
    Public EP As Integer
    Public Ratio As Integer
    Public ReinforcementType As Integer
    Public CopyDataFrom As Integer              '-1 if none
    Public UpgradeToo As Integer                '-1 if none
    Public UpgradeCost As Integer
    Public UpgradeXP As Integer
    Public Unique As Boolean
    Public PeopleGroup(99) As Boolean
    Public AIRoleScore(99) As Integer
    Public LogoString(99) As String
    Public SFTypeVar(99) As Integer

    'models
    Public ModelID As Integer
    Public ModelName As String
    Public ModelNameList As Integer
    Public ModelMark As Integer
    Public ModelVersion As Integer
    Public ModelLevel As Integer
    Public ModelRegime As Integer               '-1 if for every regime
    Public ModelIsBase As Boolean
    Public ModelBaseModel As Integer
    Public ModelItemType As Integer             '-1 if none
    Public ModelCost As Integer
    Public ModelCostType As Integer
    Public ModelCostPerLevel As Integer
    Public ModelCostPerSameModel As Integer
    Public ModelImproveCostMod As Integer
    Public ModelExtraResearch As Integer
    Public ModelSFTypeUpgrade As Integer
    Public ModelAllowImprovements As Boolean
    Public ModelAllowUpgrade As Boolean
    Public ModelInitialForAll As Boolean
    Public ModelNewEvent As Integer             '-1 if none
    Public ModelInitialEvent As Integer         '-1 if none
    Public ModelResearch(9) As Integer          '-1 if none
    Public ModelLastState(0) As Integer         'per research field
    Public ModelPossibleImp(0) As Integer       'per research field
    Public ModelImproveEvent(0) As Integer      'per research field, -1 if none
    Public ModelAutoImprovement(0) As Boolean   'per research field
    Public ModelVariantCounter As Integer       '-1 if no variants
    Public ModelVariantCheck(0) As Integer
    Public ModelVariantExec(0) As Integer

    'temporary values used by the model designer
    Public TempAlterationCost As Integer
    Public TempAlterationCount As Integer
    Public TempAlterationPossible(0) As Boolean
    Public TempFieldCount As Integer
    Public TempImproveCost As Integer
    Public TempImprovementFields As Integer
    Public TempNewCost As Integer
    Public TempNewLevels As Integer
    Public TempUpgradeCost As Integer
    Public TempUpgradeLevels As Integer

    ''' <summary>
    ''' landscapecounter and rescounter are the current highest landscape type and research field
    ''' numbers; the per-landscape and per-research arrays get one entry for each.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal landscapecounter As Integer, ByVal rescounter As Integer)
        Dim a As Integer
        Name = "New SF Type"
        Description = ""
        MoveWAV = ""
        ModelName = ""
        PicFileName = "systemgraphics/trans.bmp"
        SidewaysFileName = "systemgraphics/trans.bmp"
        SymbolFileName = "systemgraphics/trans.bmp"
        SymbolFileName2 = "systemgraphics/trans.bmp"
        SymbolColBigFileName = "systemgraphics/trans.bmp"
        SymbolColBigFileName2 = "systemgraphics/trans.bmp"
        SymbolWeight = 1
        ExtraCounter = -1

        ReDim CombatModAtt(landscapecounter)
        ReDim CombatModDef(landscapecounter)
        ReDim ExtraRecon(landscapecounter)
        For a = 0 To landscapecounter
            CombatModAtt(a) = 1
            CombatModDef(a) = 1
        Next a

        ArtSFType = -1
        FuelRegimeVar = -1
        Weight = 1
        Ratio = 1
        PowerPts = 1
        CopyDataFrom = -1
        UpgradeToo = -1

        ModelRegime = -1
        ModelBaseModel = -1
        ModelItemType = -1
        ModelCostType = -1
        ModelExtraResearch = -1
        ModelNewEvent = -1
        ModelInitialEvent = -1
        For a = 0 To 9
            ModelResearch(a) = -1
        Next a
        ReDim ModelLastState(rescounter)
        ReDim ModelPossibleImp(rescounter)
        ReDim ModelImproveEvent(rescounter)
        ReDim ModelAutoImprovement(rescounter)
        For a = 0 To rescounter
            ModelImproveEvent(a) = -1
        Next a
        ModelVariantCounter = -1
    End Sub

    ''' <summary>
    ''' A deep copy: every array is copied, not shared. Sprite IDs are copied as they are.
    ''' </summary>
    Public Function Clone() As SFTypeClass
        Dim bin As New BinaryFormatter()
        Dim stream As New System.IO.MemoryStream
        bin.Serialize(stream, Me)
        stream.Position = 0
        Return CType(bin.Deserialize(stream), SFTypeClass)
    End Function

    ''' <summary>
    ''' Adds the entries of a research field appended at the end (see DataClass.AddResearch).
    ''' </summary>
    Public Sub AddResField()
        Dim n As Integer = ModelLastState.GetUpperBound(0) + 1
        ReDim Preserve ModelLastState(n)
        ReDim Preserve ModelPossibleImp(n)
        ReDim Preserve ModelImproveEvent(n)
        ReDim Preserve ModelAutoImprovement(n)
        ModelImproveEvent(n) = -1
    End Sub

    ''' <summary>
    ''' Drops the entries of research field nr; the later fields move down one.
    ''' </summary>
    Public Sub RemoveResField(ByVal nr As Integer)
        Dim n As Integer = ModelLastState.GetUpperBound(0)
        Dim a As Integer
        For a = nr To n - 1
            ModelLastState(a) = ModelLastState(a + 1)
            ModelPossibleImp(a) = ModelPossibleImp(a + 1)
            ModelImproveEvent(a) = ModelImproveEvent(a + 1)
            ModelAutoImprovement(a) = ModelAutoImprovement(a + 1)
        Next a
        n -= 1
        ReDim Preserve ModelLastState(n)
        ReDim Preserve ModelPossibleImp(n)
        ReDim Preserve ModelImproveEvent(n)
        ReDim Preserve ModelAutoImprovement(n)
    End Sub

    ''' <summary>
    ''' Gets store IDs for every file name. Needed after loading or Clone.
    ''' </summary>
    Public Sub LoadSprites()
        Dim a As Integer
        PicSpriteID = BitmapStore.AddFile(PicFileName, False, False)
        SidewaysSpriteID = BitmapStore.AddFile(SidewaysFileName, False, False)
        SymbolSpriteID = BitmapStore.AddFile(SymbolFileName, False, True)
        SymbolSprite2ID = BitmapStore.AddFile(SymbolFileName2, False, True)
        SymbolColBigSpriteID = BitmapStore.AddFile(SymbolColBigFileName, False, False)
        SymbolColBigSprite2ID = BitmapStore.AddFile(SymbolColBigFileName2, False, False)
        For a = 0 To ExtraCounter
            ExtraPicSpriteID(a) = BitmapStore.AddFile(ExtraPicFileName(a), False, False)
            ExtraSidewaysSpriteID(a) = BitmapStore.AddFile(ExtraSidewaysFileName(a), False, False)
            ExtraSymbolSpriteID(a) = BitmapStore.AddFile(ExtraSymbolFileName(a), False, True)
            ExtraSymbolSprite2ID(a) = BitmapStore.AddFile(ExtraSymbolFileName2(a), False, True)
            ExtraSymbolColBigSpriteID(a) = BitmapStore.AddFile(ExtraSymbolColBigFileName(a), False, False)
            ExtraSymbolColBigSprite2ID(a) = BitmapStore.AddFile(ExtraSymbolColBigFileName2(a), False, False)
        Next a
    End Sub

    ''' <summary>
    ''' Gives back the store entries LoadSprites took.
    ''' </summary>
    Public Sub Kill()
        Dim a As Integer
        BitmapStore.RemoveBitmapNr(PicSpriteID)
        BitmapStore.RemoveBitmapNr(SidewaysSpriteID)
        BitmapStore.RemoveBitmapNr(SymbolSpriteID)
        BitmapStore.RemoveBitmapNr(SymbolSprite2ID)
        BitmapStore.RemoveBitmapNr(SymbolColBigSpriteID)
        BitmapStore.RemoveBitmapNr(SymbolColBigSprite2ID)
        For a = 0 To ExtraCounter
            BitmapStore.RemoveBitmapNr(ExtraPicSpriteID(a))
            BitmapStore.RemoveBitmapNr(ExtraSidewaysSpriteID(a))
            BitmapStore.RemoveBitmapNr(ExtraSymbolSpriteID(a))
            BitmapStore.RemoveBitmapNr(ExtraSymbolSprite2ID(a))
            BitmapStore.RemoveBitmapNr(ExtraSymbolColBigSpriteID(a))
            BitmapStore.RemoveBitmapNr(ExtraSymbolColBigSprite2ID(a))
        Next a
    End Sub

End Class
