' Declares part of a serializable scenario container that holds the map and hex grid, the type
' tables, regimes, units, events, rules and the sidebar slot arrays, plus constants for file
' dialog filters and numeric group ranges. The constructor builds a blank scenario. It creates one
' map of the requested size with a default hex in every cell and a single default entry in the
' landscape, road, regime, people and river tables. It sets the counters of the other lists to -1
' and fills the slot, variant, penalty and reinforcement arrays with defaults. Last, it calls
' SetDefaultTempStrings, SetDefaultRules, SetEventNames and LoadGraphics before writing
' RuleVar(533), so that write must stay after SetDefaultRules.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Runtime.Serialization

<Serializable()> _
    Partial Public Class DataClass
        Implements ISerializable
        Public Const CONSTSUBVERSION As String = ""
        ''' <summary>
        ''' Filters come in "description|pattern" pairs, as file dialogs expect. The first load
        ''' entry joins all four extensions, while saving and autosave offer only .at2.
        ''' </summary>
        Public Const CONSTFILEEXTENSIONSLOAD As String = "All Advanced Tactics Files|*.at2;*.pt2;*.ptmaster;*.pthidden|AT2 Scenario file (*.at2)|*.at2|AT Scenario file (*.pt2)|*.pt2|AT Master File (*.ptmaster)|*.ptmaster|AT Hidden File (*.pthidden)|*.pthidden"
        Public Const CONSTFILEEXTENSIONSSAVE As String = "AT2 Scenario file (*.at2)|*.at2"
        Public Const CONSTFILEEXTENSIONAUTOSAVE As String = ".at2"
        Public Const CONSTVERSIONDISPLAYMINUS As Integer = 18

        'Because enteredslot now means the list in listbox (listbox1(x)) instead of gameslotnr, need to save information about which slot we chose in listbox(2)
        Public GameSlot(LocTypeGroup1 - 1) As Integer '-1 means no regime assigned.
        ''' <summary>
        ''' Every slot array is sized LocTypeGroup1 - 1 = 499, giving indices 0 to 499 (500
        ''' entries), which matches Slotcounter and the constructor's 0 To 499 loop.
        ''' </summary>
        Public GameSlotName(LocTypeGroup1 - 1) As String
        Public GameSlotShow(LocTypeGroup1 - 1) As Boolean
        Public GameSlotShow2(LocTypeGroup1 - 1) As Boolean
        Public RegimeSlotName(LocTypeGroup1 - 1) As String
        Public RegimeSlotShow(LocTypeGroup1 - 1) As Boolean
        Public RegimeSlotShow2(LocTypeGroup1 - 1) As Integer
        Public RegimeSlotNato(LocTypeGroup1 - 1) As Integer
        Public RealTempString(999) As String
        Public GameSlotNato(LocTypeGroup1 - 1) As Integer

        ''' <summary>
        ''' Equals the upper bound of the slot arrays. The constructor loop uses the literal 499, so
        ''' changing this constant alone does not resize or reinitialise anything.
        ''' </summary>
        Public Const Slotcounter As Integer = 499 '0 based counter not 1 based counter

        'scenario settings

        Public MapObj(0) As MapClass

        Public HexObj(0, 0) As HexClass '[,] means two-dimensional array

        Public LandscapeTypeObj(0) As LandscapeTypeClass
        Public RoadTypeObj(0) As RoadTypeClass

        Public RegimeObj(0) As RegimeClass

        Public UnitObj(0) As UnitClass

        Public SFObj(0) As SFClass

        Public SFTypeObj(0) As SFTypeClass

        Public LocTypeObj(0) As LocationTypeClass

        Public LocObj(0) As LocationClass

        Public ItemTypeObj(0) As ItemTypeClass

        Public PeopleObj(0) As PeopleClass


        ''' <summary>
        ''' Equals TempString's upper bound, so valid indices run from 0 to StringCounter.
        ''' </summary>
        Public StringCounter As Integer = 1300 '1-X int value to keep order due to form's that wants to read value and alter it, mainly combat values.
        Public TempString(1300) As String '0-X string value

        ''' <summary>
        ''' The four Rule arrays run in parallel over indices 0 to 1000, and RuleCounter holds that
        ''' shared upper bound.
        ''' </summary>
        Public RuleVar(1000) As Single
        Public RuleString(1000) As String
        Public RuleGroup(1000) As Integer
        Public RuleVersion(1000) As Integer
        Public RuleCounter As Integer = 1000

        Public RiverTypeObj(0) As RiverTypeClass

        Public AreaObj(0) As AreaClass

        Public HistoricalUnitObj(0) As HistoricalUnitClass

        Public BridgeObj(0) As BridgeClass

        Public ActionCardObj(0) As ActionCardClass

        Public ResearchObj(0) As ResearchClass

        Public EventObj(0) As EventClass
        Public EventPicName(0) As String
        Public EventPicNr(0) As Integer

        Public StringListObj(0) As StringListClass

        ''' <summary>
        ''' ItemGroup1 - 1 = 299 gives 300 check and exec types, and each type can name up to five
        ''' variables (second index 0 to 4).
        ''' </summary>
        Public CheckTypeNames(ItemGroup1 - 1) As String
        Public ExecTypeNames(ItemGroup1 - 1) As String

        Public CheckTypeVarName(ItemGroup1 - 1, 4) As String
        Public CheckTypeVarCount(ItemGroup1 - 1) As Integer
        Public CheckTypeCount As Integer

        Public CheckDesc(ItemGroup1 - 1) As String
        Public CheckCategory(ItemGroup1 - 1) As Integer
        Public ExecCategory(ItemGroup1 - 1) As Integer

        Public ExecTypeVarName(ItemGroup1 - 1, 4) As String
        Public ExecTypeVarCount(ItemGroup1 - 1) As Integer
        Public ExecDesc(ItemGroup1 - 1) As String
        Public ExecTypeCount As Integer
        Public ExecTypeString(ItemGroup1 - 1) As Integer
        Public TempVar(999) As Integer

        ''' <summary>
        ''' LandscapeGroup1 - 1 = 99 gives 100 category names.
        ''' </summary>
        Public ExecCategoryName(LandscapeGroup1 - 1) As String
        Public CheckCategoryName(LandscapeGroup1 - 1) As String

        ''' <summary>
        ''' Twelve entries (0 to 11). The constructor sets each one to -1.
        ''' </summary>
        Public Variants(11) As Integer 'playable variants
        Public VariantEvent(11) As Integer 'playable variants


        ''' <summary>
        ''' These split 0 to 599 into six bands of 100. Each Group1 value minus one is also used as
        ''' an array upper bound, e.g. ItemGroup1 - 1 = 299.
        ''' </summary>
        Public Const MoveGroup1 As Integer = 0
        Public Const MoveGroup2 As Integer = 99
        Public Const LandscapeGroup1 As Integer = 100
        Public Const LandscapeGroup2 As Integer = 199
        Public Const PeopleGroup1 As Integer = 200
        Public Const PeopleGroup2 As Integer = 299
        Public Const ItemGroup1 As Integer = 300
        Public Const ItemGroup2 As Integer = 399
        Public Const SFTypeGroup1 As Integer = 400
        Public Const SFTypeGroup2 As Integer = 499
        Public Const LocTypeGroup1 As Integer = 500
        Public Const LocTypeGroup2 As Integer = 599

        ''' <summary>
        ''' Indices run 0 to 99, the MoveGroup band. The constructor sets every entry to
        ''' LandscapeGroup1 (100).
        ''' </summary>
        Public MoveTypePenalty(LandscapeGroup1 - 1) As Integer
        Public UnitTypePenalty(LandscapeGroup1 - 1) As Integer
        Public WheaterColor(2) As Integer
        Public ReinfRatio(49) As Integer

        Public TerrorMode As Boolean

        Public Sub New(Optional ByVal twidth As Integer = 25, Optional ByVal theight As Integer = 25)
            'Basically same as "New(prototype)" sub but with fewer calls
            '   Used to create all the Landscape types instead of calling on everyother
            '   scenario type to do the same.
            Name = "New Scenario"
            Description = "This is a blank scenario."
            Round = 0
            Turn = 0

            'PermanentOverlay
            PermanentOverlayName = "systemgraphics/trans.bmp"
            PermanentOverlayUse = False

            ' A fresh scenario always carries the version and product (2, as the loading
            ' constructor expects) of the running program.
            Version = CONSTVERSION
            ' Version and Product are stamped from the running program, so a blank scenario always
            ' carries the current version.
            Product = 2
            LandscapeTypeCounter = 1
            ' ReDim to the counter value 1 gives slots 0 and 1, and both are filled below.
            ReDim LandscapeTypeObj(LandscapeTypeCounter)
            LandscapeTypeObj(0) = New LandscapeTypeClass(0)

            LandscapeTypeObj(1) = New LandscapeTypeClass(1)
            ReDim MapObj(0)

            MapCounter = 0
            ' The loops below run 0 To MapWidth and 0 To MapHeight inclusive, so the default 25 x
            ' 25 produces 26 x 26 = 676 HexClass objects.
            MapObj(0) = New MapClass(0, 0, twidth, theight)
            MapObj(0).MapWidth = twidth
            MapObj(0).MapHeight = theight

            ' The loop fills MapObj(0)'s own grid, not this class-level array.
            ReDim HexObj(MapWidth, MapHeight)

            For i = 0 To MapObj(0).MapWidth
                For j = 0 To MapObj(0).MapHeight
                    MapObj(0).HexObj(i, j) = New HexClass(0, 0)
                Next j
            Next i

            RoadTypeCounter = 0
            RoadTypeObj(0) = New RoadTypeClass(0)

            RegimeCounter = 0

            ' The regime receives Me so it can reach the scenario. Hex (0,0) is then given regime
            ' 0.
            RegimeObj(0) = New RegimeClass(0, 0, 0, Me)
            MapObj(0).HexObj(0, 0).Regime = 0

            ' A counter of -1 means the list is empty. Tables with counter 0 (people, road, river,
            ' regime) start with one default object at index 0.
            UnitCounter = -1
            SFCounter = -1
            SFTypeCounter = -1
            LocTypeCounter = -1
            LocCounter = -1
            ItemTypeCounter = -1
            PeopleCounter = 0
            PeopleObj(0) = New PeopleClass(0)

            ActionCardCounter = -1
            ActionCardObj(0) = Nothing

            RiverTypeCounter = 0
            RiverTypeObj(0) = New RiverTypeClass(0)

            BridgeObj(0) = New BridgeClass(0)

            StringListCounter = -1

            ' GameSlot -1 marks a slot with no regime assigned. The names start as "Empty" for
            ' display.
            For i = 0 To 499 'do not increase this number, has to the same for all. It is the amount of sidebar slot on map screen.
                GameSlot(i) = -1
                GameSlotName(i) = "Empty"
                RegimeSlotName(i) = "Empty"
            Next

            ResearchCounter = -1

            EventCounter = -1

            EventPicCounter = -1
            HistoricalUnitCounter = -1

            AreaCounter = -1

            Winner = -1
            VPWin = -1

            ASOn = True
            ' A multiplier of 1.0 leaves the base costs, supply and production points unchanged.
            ResCostMod = 1.0 'Increase modifier for beuing resources.
            SupplyMultiplier = 1.0
            PPMultiplier = 1.0
            AutoCombat = True

            AlternateRound = -1
            ' This overrides the Turn = 0 set above, so a new scenario ends with Turn at -1.
            Turn = -1

            For i = 0 To 11
                Variants(i) = -1
                VariantEvent(i) = -1
            Next i
            'init movement type penalties
            For i = 0 To MoveGroup2
                ' Each of the 100 move types defaults to the value 100 (LandscapeGroup1).
                MoveTypePenalty(i) = LandscapeGroup1
                UnitTypePenalty(i) = LandscapeGroup1
            Next

            Designer = ""
            Designer2 = ""
            CampaignRoom = -1

            MasterfileReadPeople = False
            MapLoop = False

            SetDefaultTempStrings()
            ' SetDefaultRules runs before the RuleVar(533) assignment below. Because of that
            ' order, 533 holds 1 whatever the defaults put there.
            SetDefaultRules(False)
            SetEventNames()
            LoadGraphics(Nothing)
            For i = 0 To 49
                ' Each of the 50 reinforcement ratios starts at 1.
                ReinfRatio(i) = 1
            Next

            RuleVar(533) = 1 'required for proper barrage and bunker display

            ' The master file and both passwords are cleared.
            MasterFile = ""
            EditPass = ""
            LoadPass = ""

        End Sub

    End Class
