Option Strict Off
Option Explicit On 
Imports System.Math
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization
Partial Public Class DataClass
    Implements ISerializable

#Region "Do not alter or add any events here: My solution: simply exclude from vb application file"
    ''' <summary>
    ''' Builds the lookup tables that describe every numbered check (a query that returns a value)
    ''' and every numbered exec (an action) available to the event scripting system. Each type
    ''' number is an index shared by parallel arrays: a name, a parameter count, per-parameter
    ''' labels, a category, an optional description and, for execs, a string-input flag. Category
    ''' name tables are filled first so the category numbers assigned afterwards have labels to
    ''' point at. The method only writes into arrays held by the class, so they must already be
    ''' sized to at least 128 for checks, 210 for execs and 74 for exec category names before it
    ''' runs. It finishes by storing the highest check index and the exec count so other code knows
    ''' how far to scan.
    ''' </summary>
    Sub SetEventNames()
        ' Check categories are numbered 1 to 8, and every CheckCategory value set below is one of
        ' these or -1. For example, CheckCategory(2) = 4 files CheckHexOwner under "Hex &
        ' Areaslots".
        CheckCategoryName(1) = "Game & Map globals"
        CheckCategoryName(2) = "Regimes"
        CheckCategoryName(3) = "Logic & Calculations"
        CheckCategoryName(4) = "Hex & Areaslots"
        CheckCategoryName(5) = "Unit"
        CheckCategoryName(6) = "Stringlist"
        CheckCategoryName(7) = "SFType/ItemTypes"
        CheckCategoryName(8) = "AI"

        ' Only a name and a category are written for this entry, so its parameter count stays
        ' whatever the array already held. Later zero-parameter checks such as CheckWinner write 0
        ' explicitly instead.
        CheckTypeNames(1) = "CheckTurn"
        CheckCategory(1) = 1

        ' This is the layout every parameterised check follows. CheckTypeVarCount holds n, and
        ' CheckTypeVarName(type, 1..n) labels the slots, with the second index starting at 1, not
        ' 0. A check with two labels but a count of 1 would expose only the first label.
        CheckTypeNames(2) = "CheckHexOwner"
        CheckTypeVarCount(2) = 2
        CheckTypeVarName(2, 1) = "X"
        CheckTypeVarName(2, 2) = "Y"
        ' Category 4 groups checks that read a single hex or an area of hexes, so X/Y coordinate
        ' parameters cluster here.
        CheckCategory(2) = 4

        ' Like CheckTurn, this writes no parameter count and relies on the value already in the
        ' array.
        CheckTypeNames(3) = "CheckRound"
        CheckCategory(3) = 1

        ' Category 2 collects regime-level queries. Most of them take a regime number as their
        ' first parameter.
        CheckTypeNames(4) = "CheckRegimeMorale"
        CheckTypeVarCount(4) = 1
        CheckTypeVarName(4, 1) = "RegimeNr"
        CheckCategory(4) = 2

        CheckTypeNames(5) = "CheckWinner"
        CheckTypeVarCount(5) = 0
        CheckCategory(5) = 1

        ' CheckWar and CheckPeace (below) use the identical two-slot layout: the regime being
        ' asked about, then the regime whose relation to it is tested. Keep their slot order in
        ' step if either changes.
        CheckTypeNames(6) = "CheckWar"
        CheckTypeVarCount(6) = 2
        CheckTypeVarName(6, 1) = "RegimeNr in Question"
        CheckTypeVarName(6, 2) = "Relation with RegimeNr"
        CheckCategory(6) = 2

        CheckTypeNames(7) = "CheckPeace"
        CheckTypeVarCount(7) = 2
        CheckTypeVarName(7, 1) = "RegimeNr in Question"
        CheckTypeVarName(7, 2) = "Relation with RegimeNr"
        CheckCategory(7) = 2

        ' This mixes area addressing (slot plus code) with a regime filter and a people to
        ' exclude. The AreaSlot/AreaCode pair recurs in the area-based checks and execs further
        ' down.
        CheckTypeNames(8) = "CheckUnitsFrom"
        CheckTypeVarCount(8) = 4
        CheckTypeVarName(8, 1) = "AreaSlot"
        CheckTypeVarName(8, 2) = "AreaCode"
        CheckTypeVarName(8, 3) = "RegimeNr"
        CheckTypeVarName(8, 4) = "Not From PeopleNr"
        CheckCategory(8) = 4

        ' Single-regime query filed under Regimes like the other RegimeNr checks.
        CheckTypeNames(9) = "CheckRegimeProductionPointsBlocked"
        CheckTypeVarCount(9) = 1
        CheckTypeVarName(9, 1) = "RegimeNr"
        CheckCategory(9) = 2

        ' Takes no input and sits in the Logic & Calculations category, not under any game object.
        CheckTypeNames(10) = "CheckRandomPercent"
        CheckTypeVarCount(10) = 0
        CheckCategory(10) = 3

        ' CheckLandscapeType and CheckLandscapeSprite (next) both read one hex by X,Y.
        ' ExecSetLandscape and ExecSetSprite in the exec table are their write counterparts.
        CheckTypeNames(11) = "CheckLandscapeType"
        CheckTypeVarCount(11) = 2
        CheckTypeVarName(11, 1) = "X"
        CheckTypeVarName(11, 2) = "Y"
        CheckCategory(11) = 4

        CheckTypeNames(12) = "CheckLandscapeSprite"
        CheckTypeVarCount(12) = 2
        CheckTypeVarName(12, 1) = "X"
        CheckTypeVarName(12, 2) = "Y"
        CheckCategory(12) = 4

        ' Three parameters: a hex plus the slot number. ExecSetSlot further down writes the same
        ' slot and adds an AreaCode value.
        CheckTypeNames(13) = "CheckSlot"
        CheckTypeVarCount(13) = 3
        CheckTypeVarName(13, 1) = "X"
        CheckTypeVarName(13, 2) = "Y"
        CheckTypeVarName(13, 3) = "Slot#"
        CheckCategory(13) = 4

        ' CheckMapWidth and CheckMapHeight take no parameters and are filed under game and map
        ' globals (category 1).
        CheckTypeNames(14) = "CheckMapWidth"
        CheckTypeVarCount(14) = 0
        CheckCategory(14) = 1

        CheckTypeNames(15) = "CheckMapHeight"
        CheckTypeVarCount(15) = 0
        CheckCategory(15) = 1

        ' Year, month and day are three separate zero-parameter checks. CheckDifferenceInDays and
        ' ExecChangeDate work with the same three parts.
        CheckTypeNames(16) = "CheckYear"
        CheckTypeVarCount(16) = 0
        CheckCategory(16) = 1

        CheckTypeNames(17) = "CheckMonth"
        CheckTypeVarCount(17) = 0
        CheckCategory(17) = 1

        CheckTypeNames(18) = "CheckDay"
        CheckTypeVarCount(18) = 0
        CheckCategory(18) = 1

        ' CheckIfAI pairs with ExecSetAI (exec 94), which switches a regime between AI and human
        ' control.
        CheckTypeNames(19) = "CheckIfAI"
        CheckTypeVarCount(19) = 1
        CheckTypeVarName(19, 1) = "Regime#"
        CheckCategory(19) = 2

        ' CheckPolPts and CheckVP (next) are single-regime checks with the same one-slot layout.
        CheckTypeNames(20) = "CheckPolPts"
        CheckTypeVarCount(20) = 1
        CheckTypeVarName(20, 1) = "Regime#"
        CheckCategory(20) = 2

        CheckTypeNames(21) = "CheckVP"
        CheckTypeVarCount(21) = 1
        CheckTypeVarName(21, 1) = "Regime#"
        CheckCategory(21) = 2

        ' Takes the date as Year, Month, Day. ExecChangeDate takes Day, Month, Year, so the slot
        ' order is reversed between the two.
        CheckTypeNames(22) = "CheckDifferenceInDays"
        CheckTypeVarCount(22) = 3
        CheckTypeVarName(22, 1) = "Year"
        CheckTypeVarName(22, 2) = "Month"
        CheckTypeVarName(22, 3) = "Day"
        CheckCategory(22) = 3

        ' One regime parameter, labelled "Regime" rather than "Regime#" but used the same way.
        CheckTypeNames(23) = "CheckSupplyNeeded"
        CheckTypeVarCount(23) = 1
        CheckTypeVarName(23, 1) = "Regime"
        CheckCategory(23) = 2

        ' A hex-based check filed under category 4 even though it concerns a headquarters.
        CheckTypeNames(24) = "CheckHQFor"
        CheckTypeVarCount(24) = 2
        CheckTypeVarName(24, 1) = "X"
        CheckTypeVarName(24, 2) = "Y"
        CheckCategory(24) = 4

        ' Two regime-related slots: the owning regime and a people number.
        CheckTypeNames(25) = "CheckSpecificPplProd"
        CheckTypeVarCount(25) = 2
        CheckTypeVarName(25, 1) = "Regime Owner"
        CheckTypeVarName(25, 2) = "People"
        CheckCategory(25) = 2

        ' The fourth slot is a mode switch: 0 counts all locations, 1 counts only those with
        ' production points. CheckDesc(26) documents -1 as a wildcard for both LocType Nr and
        ' Points Worth. With LocType -1 and Worth -1, every location of the regime counts as
        ' exactly 1 point.
        CheckTypeNames(26) = "CheckLocType"
        CheckTypeVarCount(26) = 4
        CheckTypeVarName(26, 1) = "Regime Owner"
        CheckTypeVarName(26, 2) = "LocType Nr"
        CheckTypeVarName(26, 3) = "Points Worth (modded by str.damage)"
        CheckTypeVarName(26, 4) = "0=all 1=Only with production points."
        CheckCategory(26) = 2
        ' CheckDesc entries are stored next to the name so the description can be shown with the
        ' check. Only some checks set one; the rest leave the slot untouched.
        CheckDesc(26) = "If you give loctype nr = -1 then all locations are taken along. If you give worth=-1 all locations count for 1 point and are not modded for strategic dammage"

        ' Slot order here is regime first, then card. The action card execs further down (34, 36,
        ' 37, 44) take card first, then regime, so values must be swapped when moving between
        ' them.
        CheckTypeNames(27) = "CheckActionCard"
        CheckTypeVarCount(27) = 2
        CheckTypeVarName(27, 1) = "Regime Owner"
        CheckTypeVarName(27, 2) = "Card Nr"
        CheckCategory(27) = 2

        ' CheckDipBlock pairs with ExecChangeDipBlock (exec 16), which takes the same single
        ' regime slot.
        CheckTypeNames(28) = "CheckDipBlock"
        CheckTypeVarCount(28) = 1
        CheckTypeVarName(28, 1) = "Regime#"
        CheckCategory(28) = 2

        ' CheckSleep reads the state that ExecSetSleep (exec 8) writes.
        CheckTypeNames(29) = "CheckSleep"
        CheckTypeVarCount(29) = 1
        CheckTypeVarName(29, 1) = "Regime#"
        CheckCategory(29) = 2

        ' Same regime/card layout as CheckActionCard, so the same order warning applies.
        CheckTypeNames(30) = "CheckHistoricActionCard"
        CheckTypeVarCount(30) = 2
        CheckTypeVarName(30, 1) = "Regime Owner"
        CheckTypeVarName(30, 2) = "Card Nr"
        CheckCategory(30) = 2

        ' The area-based variant: AreaSlot plus AreaCode select the hexes. CheckSFTypeInXY below
        ' asks the same question for a single hex.
        CheckTypeNames(31) = "CheckSFTypeInArea"
        CheckTypeVarCount(31) = 4
        CheckTypeVarName(31, 1) = "AreaSlot"
        CheckTypeVarName(31, 2) = "AreaCode"
        CheckTypeVarName(31, 3) = "SFType"
        CheckTypeVarName(31, 4) = "Regime"
        CheckCategory(31) = 4

        ' The fourth slot narrows the count to land theatre units when set to 1. A value of 0
        ' applies no theatre filter.
        CheckTypeNames(32) = "CheckPowerPointsInArea"
        CheckTypeVarCount(32) = 4
        CheckTypeVarName(32, 1) = "AreaSlot"
        CheckTypeVarName(32, 2) = "AreaCode"
        CheckTypeVarName(32, 3) = "Regime"
        CheckTypeVarName(32, 4) = "Land only (0=no check, 1=land theater only)"
        CheckCategory(32) = 4

        ' The single-hex counterpart of CheckSFTypeInArea. Here the SFType slot accepts -1 to
        ' count every type.
        CheckTypeNames(33) = "CheckSFTypeInXY"
        CheckTypeVarCount(33) = 4
        CheckTypeVarName(33, 1) = "X"
        CheckTypeVarName(33, 2) = "Y"
        CheckTypeVarName(33, 3) = "SFType (-1=all)"
        CheckTypeVarName(33, 4) = "Regime"
        CheckCategory(33) = 4

        ' CheckRegimeKills, CheckRegimeLosses and CheckRegimeProduction share one four-slot
        ' layout: regime, SFType with -1 for all, round with -1 for all rounds, and a report mode
        ' of 0 for quantity or 1 for power points. For example, (2, -1, -1, 1) asks for regime 2's
        ' total across every type and every round, reported in power points.
        CheckTypeNames(34) = "CheckRegimeKills"
        CheckTypeVarCount(34) = 4
        CheckTypeVarName(34, 1) = "Regime"
        CheckTypeVarName(34, 2) = "SFType (-1=all)"
        CheckTypeVarName(34, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(34, 4) = "Report 0=qty, 1=power pts"
        CheckCategory(34) = 2

        ' Identical slot layout to CheckRegimeKills, so scripts can switch between them by
        ' changing only the type number.
        CheckTypeNames(35) = "CheckRegimeLosses"
        CheckTypeVarCount(35) = 4
        CheckTypeVarName(35, 1) = "Regime"
        CheckTypeVarName(35, 2) = "SFType (-1=all)"
        CheckTypeVarName(35, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(35, 4) = "Report 0=qty, 1=power pts"
        CheckCategory(35) = 2

        ' Third member of the kills/losses/production trio, with the same -1 wildcards and report
        ' mode.
        CheckTypeNames(36) = "CheckRegimeProduction"
        CheckTypeVarCount(36) = 4
        CheckTypeVarName(36, 1) = "Regime"
        CheckTypeVarName(36, 2) = "SFType (-1=all)"
        CheckTypeVarName(36, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(36, 4) = "Report 0=qty, 1=power pts"
        CheckCategory(36) = 2

        ' Zero-parameter global under category 1.
        CheckTypeNames(37) = "CheckRegimeCount"
        CheckTypeVarCount(37) = 0
        CheckCategory(37) = 1

        ' CheckIfNeighbour and CheckDistance take the same two-coordinate layout (X,Y then X2,Y2)
        ' and are filed as calculations (category 3), not hex checks.
        CheckTypeNames(38) = "CheckIfNeighbour"
        CheckTypeVarCount(38) = 4
        CheckTypeVarName(38, 1) = "X"
        CheckTypeVarName(38, 2) = "Y"
        CheckTypeVarName(38, 3) = "X2"
        CheckTypeVarName(38, 4) = "Y2"
        CheckCategory(38) = 3

        CheckTypeNames(39) = "CheckDistance"
        CheckTypeVarCount(39) = 4
        CheckTypeVarName(39, 1) = "X"
        CheckTypeVarName(39, 2) = "Y"
        CheckTypeVarName(39, 3) = "X2"
        CheckTypeVarName(39, 4) = "Y2"
        CheckCategory(39) = 3

        ' The group version of CheckSFTypeInXY. The third slot selects an SFType group instead of
        ' a single type, and -1 again means all.
        CheckTypeNames(40) = "CheckSFTypeGroupInXY"
        CheckTypeVarCount(40) = 4
        CheckTypeVarName(40, 1) = "X"
        CheckTypeVarName(40, 2) = "Y"
        CheckTypeVarName(40, 3) = "SFType Group (-1=all)"
        CheckTypeVarName(40, 4) = "Regime"
        CheckCategory(40) = 4


        ' Regime plus research number. ExecSetResearch (exec 68) writes the same pair, adding a
        ' yes/no value.
        CheckTypeNames(41) = "CheckResearch"
        CheckTypeVarCount(41) = 2
        CheckTypeVarName(41, 1) = "Regime"
        CheckTypeVarName(41, 2) = "Research"
        CheckCategory(41) = 2

        '42 AI events
        CheckTypeNames(42) = "CheckAIBonus"
        ' Despite the AI marker comment above, this is filed under Regimes (2), not the AI
        ' category (8).
        CheckTypeVarCount(42) = 1
        CheckTypeVarName(42, 1) = "Regime"
        CheckCategory(42) = 2
        CheckDesc(42) = "Gives back the production bonus (AT)"

        '43 Units events
        CheckTypeNames(43) = "CheckTotalUnits"
        ' Category 5 begins the unit checks. Most of them take a single unit number.
        CheckTypeVarCount(43) = 0
        CheckCategory(43) = 5

        ' CheckUnitOwner, CheckUnitHQ, CheckUnitX and CheckUnitY all take just a unit number. Only
        ' the returned property differs.
        CheckTypeNames(44) = "CheckUnitOwner"
        CheckTypeVarCount(44) = 1
        CheckTypeVarName(44, 1) = "Unit Nr"
        CheckCategory(44) = 5

        CheckTypeNames(45) = "CheckUnitHQ"
        CheckTypeVarCount(45) = 1
        CheckTypeVarName(45, 1) = "Unit Nr"
        CheckCategory(45) = 5

        CheckTypeNames(46) = "CheckUnitX"
        CheckTypeVarCount(46) = 1
        CheckTypeVarName(46, 1) = "Unit Nr"
        CheckCategory(46) = 5

        CheckTypeNames(47) = "CheckUnitY"
        CheckTypeVarCount(47) = 1
        CheckTypeVarName(47, 1) = "Unit Nr"
        CheckCategory(47) = 5

        ' Index 48 is skipped, so CheckTypeNames(48) gets no name here while 47 and 49 do.
        CheckTypeNames(49) = "CheckUnitIsHQ"
        CheckTypeVarCount(49) = 1
        CheckTypeVarName(49, 1) = "Unit Nr"
        CheckCategory(49) = 5

        ' The relation codes 0 = war, 1 = peace and 2 = alliance match the values
        ' ExecChangeRelation (exec 105) accepts. A value read here can be written back unchanged.
        CheckTypeNames(50) = "CheckRegimeRelation"
        CheckTypeVarCount(50) = 2
        CheckTypeVarName(50, 1) = "Reg1"
        CheckTypeVarName(50, 2) = "Reg2"
        CheckCategory(50) = 2
        CheckDesc(50) = "Returns 0 for war, 1 for peace, 2 for alliance"

        ' Index 52 is left unassigned; the next entry is 53.
        CheckTypeNames(51) = "CheckUnitInHQChain"
        CheckTypeVarCount(51) = 2
        CheckTypeVarName(51, 1) = "Unit Nr"
        CheckTypeVarName(51, 2) = "HQ Nr"
        CheckCategory(51) = 5

        ' Index 54 is left unassigned; the next entry is 55.
        CheckTypeNames(53) = "CheckUnitHQPower"
        CheckTypeVarCount(53) = 1
        CheckTypeVarName(53, 1) = "Unit Nr"
        CheckCategory(53) = 5

        ' CheckLocTypeXY and CheckStrucPtsXY (next) read the location on one hex.
        ' ExecDoStructuralDamage writes the structural points at the same kind of X,Y.
        CheckTypeNames(55) = "CheckLocTypeXY"
        CheckTypeVarCount(55) = 2
        CheckTypeVarName(55, 1) = "X"
        CheckTypeVarName(55, 2) = "Y"
        CheckCategory(55) = 4

        CheckTypeNames(56) = "CheckStrucPtsXY"
        CheckTypeVarCount(56) = 2
        CheckTypeVarName(56, 1) = "X"
        CheckTypeVarName(56, 2) = "Y"
        CheckCategory(56) = 4


        '57 Stringlists
        CheckTypeNames(58) = "CheckStringList"
        ' Index 57 gets no entry. Stringlist checks start at 58 under category 6. Row and column
        ' address one cell, in the same order that ExecSetStringList writes them.
        CheckTypeVarCount(58) = 3
        CheckTypeVarName(58, 1) = "Stringlist ID"
        CheckTypeVarName(58, 2) = "Row"
        CheckTypeVarName(58, 3) = "Col"
        CheckCategory(58) = 6

        ' The three slots are labelled as strings: a source text, the substring to find, and its
        ' replacement.
        CheckTypeNames(59) = "CheckStringReplace"
        CheckTypeVarCount(59) = 3
        CheckTypeVarName(59, 1) = "From String"
        CheckTypeVarName(59, 2) = "Which substring"
        CheckTypeVarName(59, 3) = "Replace with what"
        CheckCategory(59) = 6

        'Gamevariables
        CheckTypeNames(60) = "CheckRegimeVar"
        ' CheckRegimeVar reads what ExecSetRegimeVar (exec 114) writes, with the same
        ' regime-then-variable slot order. Indices 61 to 63 stay unassigned.
        CheckTypeVarCount(60) = 2
        CheckTypeVarName(60, 1) = "Regime Nr"
        CheckTypeVarName(60, 2) = "Var Nr"
        CheckCategory(60) = 2

        ' CheckStringListRows and CheckStringListCols report the size of one list, which gives the
        ' bounds for CheckStringList reads. Rows and columns can grow through
        ' ExecAddStringListCells.
        CheckTypeNames(64) = "CheckStringListRows"
        CheckTypeVarCount(64) = 1
        CheckTypeVarName(64, 1) = "StringList ID"
        CheckCategory(64) = 6

        CheckTypeNames(65) = "CheckStringListCols"
        CheckTypeVarCount(65) = 1
        CheckTypeVarName(65, 1) = "StringList ID"
        CheckCategory(65) = 6

        ' Takes no parameter. ExecDesc(125) directs scripts here to learn the ID of a list just
        ' created with ExecAddStringList.
        CheckTypeNames(66) = "CheckStringListLastID"
        CheckTypeVarCount(66) = 0
        CheckCategory(66) = 6

        ' Returns an average over the unit's subformations, so one weak subformation lowers the
        ' figure without showing which one.
        CheckTypeNames(67) = "CheckUnitRdn"
        CheckTypeVarCount(67) = 1
        CheckTypeVarName(67, 1) = "Unit#"
        CheckCategory(67) = 5
        CheckDesc(67) = "Keep in mind this is an average of the subformations."

        ' The group slot and the specific-type slot each take -1 for "none", letting a script
        ' filter by group, by type, or by both.
        CheckTypeNames(68) = "CheckUnitSFType"
        CheckTypeVarCount(68) = 3
        CheckTypeVarName(68, 1) = "Unit #"
        CheckTypeVarName(68, 2) = "SFType Group (-1 for none)"
        CheckTypeVarName(68, 3) = "Specific SFType (-1 for none)"
        CheckDesc(68) = "Returns the number of individuals in this unit"
        CheckCategory(68) = 5

        ' No parameters. Filed as a logic helper (category 3) so scripts can insert a line break
        ' into text.
        CheckTypeNames(69) = "ReturnCRLF"
        CheckTypeVarCount(69) = 0
        CheckCategory(69) = 3

        CheckTypeNames(70) = "CheckUnitName"
        CheckTypeVarCount(70) = 1
        CheckTypeVarName(70, 1) = "Unit#"
        CheckCategory(70) = 5

        ' CheckRegimeUnitsMorale and CheckRegimeUnitsExperience (next) both average over all of
        ' the regime's units on the map, taking the regime as their only slot.
        CheckTypeNames(71) = "CheckRegimeUnitsMorale"
        CheckTypeVarCount(71) = 1
        CheckTypeVarName(71, 1) = "Reg"
        CheckCategory(71) = 2
        CheckDesc(71) = "Returns the average morale of all units on map for this regime"

        CheckTypeNames(72) = "CheckRegimeUnitsExperience"
        CheckTypeVarCount(72) = 1
        CheckTypeVarName(72, 1) = "Reg"
        CheckCategory(72) = 2
        CheckDesc(72) = "Returns the average experience of all units on map for this regime"

        'Execs

        CheckTypeNames(74) = "CheckPreDef"
        ' Returns the unit number for a predefined unit, which can then feed the unit checks that
        ' need a live unit number.
        CheckTypeVarCount(74) = 1
        CheckTypeVarName(74, 1) = "Predef#"
        CheckDesc(74) = "Returns unit# of this predef#."
        CheckCategory(74) = 5

        ' Measured in power points; compare CheckUnitHQPower above, which takes the same single
        ' unit slot.
        CheckTypeNames(75) = "CheckUnitPower"
        CheckTypeVarCount(75) = 1
        CheckTypeVarName(75, 1) = "Unit Nr"
        CheckCategory(75) = 5
        CheckDesc(75) = "Returns the real total power points in the unit."

        ' CheckSpecialType and CheckSpecialSprite (next) read what ExecSetSpecial (exec 157)
        ' writes. That exec puts X and Y last, while these checks take them first.
        CheckTypeNames(76) = "CheckSpecialType"
        CheckTypeVarCount(76) = 2
        CheckTypeVarName(76, 1) = "X"
        CheckTypeVarName(76, 2) = "Y"
        CheckCategory(76) = 4

        CheckTypeNames(77) = "CheckSpecialSprite"
        CheckTypeVarCount(77) = 2
        CheckTypeVarName(77, 1) = "X"
        CheckTypeVarName(77, 2) = "Y"
        CheckCategory(77) = 4

        ' Reads the flag that ExecUnitSelectable (exec 102) sets, returning 0 or 1.
        CheckTypeNames(78) = "CheckUnitSelectable"
        CheckTypeVarCount(78) = 1
        CheckTypeVarName(78, 1) = "Unit Nr"
        CheckCategory(78) = 5
        CheckDesc(78) = "Returns 0 if not selectable. returns 1 if selectable."

        ' A max distance of -1 means no limit. A positive value stops the search early, which is
        ' why the description ties it to processing time.
        CheckTypeNames(79) = "DistanceClosestEnemyHex"
        CheckTypeVarCount(79) = 4
        CheckTypeVarName(79, 1) = "Minimum (AI)VP value? 0=any"
        CheckTypeVarName(79, 2) = "from X"
        CheckTypeVarName(79, 3) = "from Y"
        CheckTypeVarName(79, 4) = "Max distance (-1=no maximum)"
        CheckCategory(79) = 3
        CheckDesc(79) = "Returns the distance. Max distance can be set to keep processing time down if necc."

        ' Following the description, a unit worth 120 power points at distance 4 contributes 120
        ' with modifier 0, 120/4 = 30 with modifier 1, and 120/8 = 15 with modifier 2, since each
        ' step doubles the divisor.
        CheckTypeNames(80) = "CheckEnemyTroopsCloseBy"
        CheckTypeVarCount(80) = 4
        CheckTypeVarName(80, 1) = "Max Distance"
        CheckTypeVarName(80, 2) = "from X"
        CheckTypeVarName(80, 3) = "from Y"
        CheckTypeVarName(80, 4) = "Distance divider modifier (0=none)"
        CheckCategory(80) = 3
        CheckDesc(80) = "Max distance sets circle in which too look. Distance divider modifier set by what the power points of a unit are divided. if 0 they are not divided. if 1 they are divided by distance. if 2 by double distance.. etc.."

        ' Averaged over subformations like CheckUnitRdn, with the same single unit slot.
        CheckTypeNames(81) = "CheckUnitMor"
        CheckTypeVarCount(81) = 1
        CheckTypeVarName(81, 1) = "Unit#"
        CheckCategory(81) = 5
        CheckDesc(81) = "Keep in mind this is an average of the subformations."

        '82 is available

        CheckTypeNames(82) = "OBSOLETE"
        CheckTypeVarCount(82) = 1
        CheckTypeVarName(82, 1) = "SFType#"
        CheckCategory(82) = -1

        ' The third slot picks the score: 1 for attack, 2 for defend. ExecSFTypePower (exec 161)
        ' writes both scores at once for a target group.
        CheckTypeNames(83) = "CheckSFTypePower"
        CheckTypeVarCount(83) = 3
        CheckTypeVarName(83, 1) = "SFType#"
        CheckTypeVarName(83, 2) = "SFType Targetgroup"
        CheckTypeVarName(83, 3) = "1=attack score, 2=defend score"
        CheckCategory(83) = 7


        ' ExecSFTypeDescription (exec 163) writes the value this check reads.
        CheckTypeNames(84) = "CheckSFTypeDescription"
        CheckTypeVarCount(84) = 1
        CheckTypeVarName(84, 1) = "SFType#"
        CheckCategory(84) = 7

        ' Same slot layout as CheckSFTypePower, with 1 or 2 choosing attack or defend hit points.
        ' ExecSFTypeHP (exec 164) is the writer.
        CheckTypeNames(85) = "CheckSFTypeHP"
        CheckTypeVarCount(85) = 3
        CheckTypeVarName(85, 1) = "SFType#"
        CheckTypeVarName(85, 2) = "SFType Targetgroup"
        CheckTypeVarName(85, 3) = "1=attack hp, 2=defend hp"
        CheckCategory(85) = 7

        ' CheckSFTypeMoveType and CheckSFTypeMoveRedux (next) mirror execs 165 and 166, one SFType
        ' slot each.
        CheckTypeNames(86) = "CheckSFTypeMoveType"
        CheckTypeVarCount(86) = 1
        CheckTypeVarName(86, 1) = "SFType#"
        CheckCategory(86) = 7


        CheckTypeNames(87) = "CheckSFTypeMoveRedux"
        CheckTypeVarCount(87) = 1
        CheckTypeVarName(87, 1) = "SFType#"
        CheckCategory(87) = 7

        ' Reads the flag that ExecSetModelLastState (exec 167) sets for an SFType and research
        ' pair.
        CheckTypeNames(88) = "CheckSFTypeModelLastState"
        CheckTypeVarCount(88) = 2
        CheckTypeVarName(88, 1) = "SFType#"
        CheckTypeVarName(88, 2) = "Research#"
        CheckCategory(88) = 7


        '89 notused in exec
        '90 notused in exec

        CheckTypeNames(91) = "CheckItemTypeCost"
        ' Cost type 0 reads the production cost; 1 to 5 read one of five regime-variable cost
        ' slots. For example, (12, 3) returns item 12's third regvar cost, or -1 if that slot
        ' consumes nothing. ExecItemTypeCost (exec 169) writes with the same numbering.
        CheckTypeVarCount(91) = 2
        CheckTypeVarName(91, 1) = "ItemType#"
        CheckTypeVarName(91, 2) = "CostType# (0=prod,1-5=regvar#)"
        CheckCategory(91) = 7
        CheckDesc(91) = "If you check 1 of the 5 regvar slots and no regvar needs to be consumed it returns -1."

        ' The second slot selects 1 for movement or 2 for combat. ExecSFTypeFuelUse (exec 170)
        ' sets both values in one call.
        CheckTypeNames(92) = "CheckSFTypeFuelUse"
        CheckTypeVarCount(92) = 2
        CheckTypeVarName(92, 1) = "SFtype#"
        CheckTypeVarName(92, 2) = "1=ForMovement, 2=ForCombat"
        CheckCategory(92) = 7

        ' CheckGameVar and CheckTempVar (next) read the stores written by ExecSetGameVar (exec
        ' 112) and ExecSetTempVar (exec 113).
        CheckTypeNames(93) = "CheckGameVar"
        CheckTypeVarCount(93) = 1
        CheckTypeVarName(93, 1) = "Nr"
        CheckCategory(93) = 3

        CheckTypeNames(94) = "CheckTempVar"
        CheckTypeVarCount(94) = 1
        CheckTypeVarName(94, 1) = "Nr"
        CheckCategory(94) = 3

        ' One regime slot, filed under Regimes.
        CheckTypeNames(95) = "CheckRegimePeople"
        CheckTypeVarCount(95) = 1
        CheckTypeVarName(95, 1) = "Regime"
        CheckCategory(95) = 2

        ' Reads what ExecSetSFTypeVar (exec 181) writes, with the same SFType-then-variable order.
        CheckTypeNames(96) = "CheckSFTypeVar"
        CheckTypeVarCount(96) = 2
        CheckTypeVarName(96, 1) = "SFType"
        CheckTypeVarName(96, 2) = "Var#"
        CheckCategory(96) = 7


        ' One SFType slot, filed under SFType/ItemTypes.
        CheckTypeNames(97) = "CheckSFTypeItem"
        CheckTypeVarCount(97) = 1
        CheckTypeVarName(97, 1) = "SFType#"
        CheckCategory(97) = 7


        ' Reads the hex value that ExecChangeVP (exec 43) sets at the same X,Y.
        CheckTypeNames(98) = "CheckHexVP"
        CheckTypeVarCount(98) = 2
        CheckTypeVarName(98, 1) = "X"
        CheckTypeVarName(98, 2) = "Y"
        CheckCategory(98) = 4


        ' Directional: the first slot is the offering regime, the second the receiver.
        ' ExecChangeDipOffer (exec 194) sets the offer for the same pair.
        CheckTypeNames(99) = "CheckDipOffer"
        CheckTypeVarCount(99) = 2
        CheckTypeVarName(99, 1) = "From Regime"
        CheckTypeVarName(99, 2) = "Too Regime"
        CheckCategory(99) = 2

        ' Takes no coordinates. As CheckDesc(100) says, the hex comes from an earlier SetCardXY
        ' (exec 148), so that exec must run first in the same script. The second slot picks what
        ' to return for production slot 0 to 3.
        CheckTypeNames(100) = "CheckProduction"
        CheckTypeVarCount(100) = 2
        CheckTypeVarName(100, 1) = "ProductionSlot(0-3)"
        CheckTypeVarName(100, 2) = "0=Item, 1=Prod% 2=Remainder"
        CheckCategory(100) = 2
        CheckDesc(100) = "Uses SetCardXY coordinates to check location."

        ' Searches defined areas by slot 0 to 9 and value, returning the first match. Later areas
        ' with the same slot and value are not reported.
        CheckTypeNames(101) = "CheckDefinedAreaID"
        CheckTypeVarCount(101) = 2
        CheckTypeVarName(101, 1) = "Slot#(0-9)"
        CheckTypeVarName(101, 2) = "Value#"
        CheckCategory(101) = 3
        CheckDesc(101) = "Returns first Defined area with that slot&value coupled to it."


        ' Returns -1 when the hex has no location, so scripts should test for that before using
        ' the result as a people index.
        CheckTypeNames(102) = "CheckHexPeople"
        CheckTypeVarCount(102) = 2
        CheckTypeVarName(102, 1) = "X"
        CheckTypeVarName(102, 2) = "Y"
        CheckCategory(102) = 4
        CheckDesc(102) = "Returns people number of location here. if any. if not returns -1."

        ' Single regime slot, under Regimes.
        CheckTypeNames(103) = "CheckRegimeProducingProductionPoints"
        CheckTypeVarCount(103) = 1
        CheckTypeVarName(103, 1) = "RegimeNr"
        CheckCategory(103) = 2

        ' Zero parameters. The count covers only regimes still to play this round that are not
        ' asleep.
        CheckTypeNames(104) = "CheckNonSleepingRegimesToCome"
        CheckTypeVarCount(104) = 0
        CheckCategory(104) = 2
        CheckDesc(104) = "Returns the number of regimes that are still to be played in this round that are not put to sleep."

        ' First of the AI category (8) checks. A max distance of 999 removes the distance limit,
        ' and naming an AI group weights units by their score.
        CheckTypeNames(105) = "CheckAIGetFriendlyStrength"
        CheckTypeVarCount(105) = 3
        CheckTypeVarName(105, 1) = "Location#"
        CheckTypeVarName(105, 2) = "AI Group (or -1)"
        CheckTypeVarName(105, 3) = "Max Distance"
        CheckCategory(105) = 8
        ' The & with a trailing underscore joins the two literals into one description string at
        ' compile time.
        CheckDesc(105) = "Returns the quantity of these troops in absolute unmodified powerpoints.. Distance= 999 means all troops no matter where on map. " & _
                            " AIGroup specified means score=100 will count for full powerpoints"

        ' The enemy version takes a fourth slot that limits how far into enemy territory to look,
        ' which the friendly version lacks.
        CheckTypeNames(106) = "CheckAIGetEnemyStrength"
        CheckTypeVarCount(106) = 4
        CheckTypeVarName(106, 1) = "Location#"
        CheckTypeVarName(106, 2) = "AI Group (or -1)"
        CheckTypeVarName(106, 3) = "Max Distance"
        CheckTypeVarName(106, 4) = "Max Distance into enemy"
        CheckCategory(106) = 8
        CheckDesc(106) = "Returns the quantity of these troops in absolute unmodified powerpoints. Distance= 999 means all troops no matter where on map. Land is limited to same continent but air and sea can be across sea." & _
                        " AIGroup specified means score=100 will count for full powerpoints. " & _
                        "Neutral regimes will count with rulevar246 modifier and sleeping regimes will only count if rulevar263 is on."

        ' Same four-slot layout as CheckAIGetEnemyStrength, so the two can be swapped while
        ' keeping the same parameters.
        CheckTypeNames(107) = "CheckAIGetEnemyEntrench"
        CheckTypeVarCount(107) = 4
        CheckTypeVarName(107, 1) = "Location#"
        CheckTypeVarName(107, 2) = "AI Group (or -1)"
        CheckTypeVarName(107, 3) = "Max Distance"
        CheckTypeVarName(107, 4) = "Max Distance into enemy"
        CheckCategory(107) = 8
        CheckDesc(107) = "AIGroup specified means score=100 will count for full powerpoints. Land is limited to same continent. AIGroup specified means score=100 will count for full powerpoints. " & _
         "Neutral regimes will count with rulevar246 modifier and sleeping regimes will only count if rulevar263 is on."

        ' Gives X as a percentage of Y. For example, X = 50 and Y = 200 returns 25.
        CheckTypeNames(108) = "CheckCalcGetPercent"
        CheckTypeVarCount(108) = 2
        CheckTypeVarName(108, 1) = "Var X"
        CheckTypeVarName(108, 2) = "of Var Y"
        CheckCategory(108) = 3
        CheckDesc(108) = "Returns the percentage that var X makes up of var Y."

        ' Counting starts at 0, so the value reads against location numbers 0 upward, as used by
        ' CheckLocX and CheckLocY.
        CheckTypeNames(109) = "CheckLocCounter"
        CheckTypeVarCount(109) = 0
        CheckCategory(109) = 3
        CheckDesc(109) = "Returns the number of locations. remember counting starts at 0."

        ' CheckLocX and CheckLocY (next) take a location number and give its coordinates, bridging
        ' location-based checks to the X,Y checks.
        CheckTypeNames(110) = "CheckLocX"
        CheckTypeVarCount(110) = 1
        CheckTypeVarName(110, 1) = "Location#"
        CheckCategory(110) = 3
        CheckDesc(110) = "Returns the number of locations. remember counting starts at 0."

        CheckTypeNames(111) = "CheckLocY"
        CheckTypeVarCount(111) = 1
        CheckTypeVarName(111, 1) = "Location#"
        CheckCategory(111) = 3
        CheckDesc(111) = "Returns the number of locations. remember counting starts at 0."

        ' Returns 1 or 0 for a single location.
        CheckTypeNames(112) = "CheckAISeaTarget"
        CheckTypeVarCount(112) = 1
        CheckTypeVarName(112, 1) = "Location#"
        CheckCategory(112) = 8
        CheckDesc(112) = "Returns 1 if sea target is active. Returns 0 if not."


        ' Both slots take -1 to mean all regimes or all fuel types.
        CheckTypeNames(113) = "CheckMaxFuelUse"
        CheckTypeVarCount(113) = 2
        CheckTypeVarName(113, 1) = "Regime (-1=all)"
        CheckTypeVarName(113, 2) = "Fuel Type (-1=all)"
        CheckCategory(113) = 8

        ' ItemType -1 turns the check into "can anything at all be produced here".
        CheckTypeNames(114) = "CheckCanLocProduce"
        CheckTypeVarCount(114) = 2
        CheckTypeVarName(114, 1) = "Loc#"
        CheckTypeVarName(114, 2) = "ItemType (or -1)"
        CheckCategory(114) = 3
        CheckDesc(114) = "Returns 1 if loc can produce something. returns 0 if not. If you give itemtype = -1 then we look for if anything at all can be produced at this location."

        ' CheckHexName and CheckLocName (next) are text lookups. Their CheckDesc entries are set
        ' to empty strings rather than left untouched.
        CheckTypeNames(115) = "CheckHexName"
        CheckTypeVarCount(115) = 2
        CheckTypeVarName(115, 1) = "X"
        CheckTypeVarName(115, 2) = "Y"
        CheckCategory(115) = 4
        CheckDesc(115) = ""

        CheckTypeNames(116) = "CheckLocName"
        CheckTypeVarCount(116) = 1
        CheckTypeVarName(116, 1) = "LocNr"
        CheckCategory(116) = 4
        CheckDesc(116) = ""

        ' Returns -1 when the hex holds no location, otherwise the location number for
        ' CheckLocName and CheckLocX/Y.
        CheckTypeNames(117) = "CheckHexLocNr"
        CheckTypeVarCount(117) = 2
        CheckTypeVarName(117, 1) = "X"
        CheckTypeVarName(117, 2) = "Y"
        CheckCategory(117) = 4
        CheckDesc(117) = "Returns -1 if no Location in hex. 0 or higher if present."

        ' The result is the highest occupied unit slot, not the unit count. A hex with three units
        ' returns 2, so a script reads CheckHexUnit with slots 0, 1 and 2. A return of -1 means
        ' there is nothing to read.
        CheckTypeNames(118) = "CheckHexUnitCounter"
        CheckTypeVarCount(118) = 2
        CheckTypeVarName(118, 1) = "X"
        CheckTypeVarName(118, 2) = "Y"
        CheckCategory(118) = 5
        CheckDesc(118) = "Returns -1 if no units. Returns 0 is one unit (in slot 0). Returns 1 if two units present (one in slot 0, one in slot1), etc.."

        ' The slot must lie between 0 and the value CheckHexUnitCounter returned for the same hex.
        CheckTypeNames(119) = "CheckHexUnit"
        CheckTypeVarCount(119) = 3
        CheckTypeVarName(119, 1) = "X"
        CheckTypeVarName(119, 2) = "Y"
        CheckTypeVarName(119, 3) = "Unit Slot"
        CheckCategory(119) = 5
        CheckDesc(119) = "You should use CheckHexUnitCounter to determine the number of units on the hex. Start with slot=0! "

        ' Takes a string in its only slot. A result of 0 means the string was empty.
        CheckTypeNames(120) = "CheckStringLength"
        CheckTypeVarCount(120) = 1
        CheckTypeVarName(120, 1) = "String"
        CheckCategory(120) = 3
        CheckDesc(120) = "Return of 0 means an empty string has been tested."


        ' The mode slot picks the returned figure: 0 for staff percent, 1 for the combat modifier
        ' percent, 2 for the morale modifier percent.
        CheckTypeNames(121) = "CheckUnitStaffPercent"
        CheckTypeVarCount(121) = 2
        CheckTypeVarName(121, 1) = "Unit Nr"
        CheckTypeVarName(121, 2) = "CheckMode=0,1,2"
        CheckCategory(121) = 5
        CheckDesc(121) = "Return the staff % of the unit... you might want to use this check in combination with CheckUnitHqPower since distance is not checked for in this event. Check Mode 0 returns staff%. Check Mode 1 returns combat mod%, Check Mode 2 returns morale mod%. "

        'pt 122 empty
        CheckTypeNames(123) = "CheckSFTypeName"
        CheckTypeVarCount(123) = 1
        CheckTypeVarName(123, 1) = "SFType#"
        CheckCategory(123) = 7

        ' CheckRoadType, CheckRiverType and CheckBridge share one direction coding: 0 is north,
        ' then clockwise to 5 for north-west, with -1 testing every side. ExecChangeBridge (exec
        ' 27) uses the same 0 to 5 numbering.
        CheckTypeNames(124) = "CheckRoadType"
        CheckTypeVarCount(124) = 3
        CheckTypeVarName(124, 1) = "X"
        CheckTypeVarName(124, 2) = "Y"
        CheckTypeVarName(124, 3) = "Direction"
        CheckCategory(124) = 4
        CheckDesc(124) = "Direction: 0=n, 1=ne, 2=se, 3=s, 4=sw, 5=nw. Use direction -1 to test for all directions: first type found is returned. -1 is returned if none."

        ' With direction -1, the first river type found is returned, so a hex with several river
        ' sides reports only one of them.
        CheckTypeNames(125) = "CheckRiverType"
        CheckTypeVarCount(125) = 3
        CheckTypeVarName(125, 1) = "X"
        CheckTypeVarName(125, 2) = "Y"
        CheckTypeVarName(125, 3) = "Direction"
        CheckCategory(125) = 4
        CheckDesc(125) = "Direction: 0=n, 1=ne, 2=se, 3=s, 4=sw, 5=nw. Use direction -1 to test for all directions: first type found is returned. -1 is returned if none."

        ' Returns 0 or 1 rather than a type number, unlike the road and river checks.
        CheckTypeNames(126) = "CheckBridge"
        CheckTypeVarCount(126) = 3
        CheckTypeVarName(126, 1) = "X"
        CheckTypeVarName(126, 2) = "Y"
        CheckTypeVarName(126, 3) = "Direction"
        CheckCategory(126) = 4
        CheckDesc(126) = "Direction: 0=n, 1=ne, 2=se, 3=s, 4=sw, 5=nw. Use direction -1 to test for all directions. Returns 0 for no bridge and 1 for yes bridge."

        'pt 127 empt

        CheckTypeNames(128) = "CheckUnitRecon"
        CheckTypeVarCount(128) = 4
        CheckTypeVarName(128, 1) = "Unit#"
        CheckTypeVarName(128, 2) = "Include land theater 0=no, 1=yes"
        CheckTypeVarName(128, 3) = "Include sea theater 0=no, 1=yes"
        CheckTypeVarName(128, 4) = "Include air theater 0=no, 1=yes"
        CheckDesc(128) = "Returns total recon points in the unit."
        CheckCategory(128) = 5

        ' This is the highest check index filled, not the number of filled entries. Indices such
        ' as 48, 52, 54, 57, 61 to 63, 73, 89, 90, 122 and 127 lie inside the range but get no
        ' name here.
        CheckTypeCount = 128

        'category names for the help file
        ExecCategoryName(1) = "Regimes, People, Research"
        ExecCategoryName(2) = "Group Troop/Unit modifications"
        ExecCategoryName(3) = "Messanging, Campaign, Sound"
        ExecCategoryName(4) = "Hex & Areaslots"
        ExecCategoryName(5) = "Action Cards"
        ExecCategoryName(6) = "Logic & Vars"
        ExecCategoryName(7) = "AI"
        ExecCategoryName(8) = "Modifying Units"
        ExecCategoryName(9) = "SFtype & Itemtypes"
        ExecCategoryName(10) = "Game"
        ExecCategoryName(11) = "Landscapetypes"
        ' These two labels are replaced a few lines below, so only "-n/a-" remains for categories
        ' 12 and 13. No exec below is assigned either category.
        ExecCategoryName(12) = "Officerpool"
        ExecCategoryName(13) = "Historical Units"
        ExecCategoryName(12) = "-n/a-"
        ExecCategoryName(13) = "-n/a-"
        ExecCategoryName(14) = "Mods of movetype/unitgrouptype"
        ExecCategoryName(15) = "Location(types)"
        ExecCategoryName(16) = "Stringlists"
        ExecCategoryName(17) = "Miscellaneous"
        ' Category 74 is a second "AI" label. The AI execs from 189 onward use it, while ExecSetAI
        ' and a few others use category 7, which also reads "AI".
        ExecCategoryName(74) = "AI"

        '0
        ExecTypeNames(1) = "ExecGiveRegimePP"
        ExecTypeVarCount(1) = 2
        ExecTypeVarName(1, 1) = "RegimeNr"
        ExecTypeVarName(1, 2) = "PP"
        ExecCategory(1) = 1

        '67
        ExecTypeNames(2) = "OldStyleMessage (DEPRECIATED)"
        ExecTypeVarCount(2) = 4
        ExecTypeVarName(2, 1) = "Regime1"
        ExecTypeVarName(2, 2) = "Regime2"
        ExecTypeVarName(2, 3) = "BackPic#"
        ExecTypeVarName(2, 4) = "FrontPic#"
        ExecTypeString(2) = 1
        ExecCategory(2) = 3
        ExecDesc(2) = "Is depreciated. Avoid using it"


        ' Toggles rather than sets the relation. ExecChangeRelation (exec 105) is the replacement
        ' that takes an explicit relation code.
        ExecTypeNames(3) = "ExecChangeDip (DEPRECIATED)"
        ExecTypeVarCount(3) = 2
        ExecTypeVarName(3, 1) = "RegimeNr1"
        ExecTypeVarName(3, 2) = "RegimeNr2"
        ExecCategory(3) = 1
        ExecDesc(3) = "Reverses the diplomatic relation from war to peace. Or from peace to war. Use a check to see current relation. IS DEPRECIATED. USE EXECCHANGERELATION INSTEAD."

        '2
        ExecTypeNames(4) = "ExecSetWinner"
        ExecTypeVarCount(4) = 1
        ExecTypeVarName(4, 1) = "RegimeNr"
        ExecCategory(4) = 10

        '3
        ExecTypeNames(5) = "ExecAddRegimeMorale"
        ExecTypeVarCount(5) = 2
        ExecTypeVarName(5, 1) = "RegimeNr"
        ExecTypeVarName(5, 2) = "Mutation +/- pts"
        ExecCategory(5) = 1

        '4
        ExecTypeNames(6) = "ExecAddUnit"
        ExecTypeVarCount(6) = 4
        ExecTypeVarName(6, 1) = "UnitPreDef#"
        ExecTypeVarName(6, 2) = "X"
        ExecTypeVarName(6, 3) = "Y"
        ExecTypeVarName(6, 4) = "Regime#"
        ExecTypeString(6) = 2
        ExecCategory(6) = 8

        '5
        ExecTypeNames(7) = "ExecLoad"
        ExecTypeString(7) = 2
        ExecCategory(7) = 3


        '6
        ExecTypeNames(8) = "ExecSetSleep"
        ExecTypeVarCount(8) = 2
        ExecTypeVarName(8, 1) = "Regime#"
        ExecTypeVarName(8, 2) = "Sleep=1, Awake=0"
        ExecCategory(8) = 1

        '7
        'DO NOT CHANGE THE NUMBERING of JOINREGIME.. its coded into datageneration for buildup event making
        '7
        ExecTypeNames(9) = "ExecJoinRegime"
        ExecTypeVarCount(9) = 3
        ExecTypeVarName(9, 1) = "Losing Regime#"
        ExecTypeVarName(9, 2) = "Added to Regime#"
        ExecTypeVarName(9, 3) = "Including Units 1=yes,0=no"
        ExecCategory(9) = 1

        'remarks: old one has been depreciated on the 6 aug 2007
        '7
        ExecTypeNames(10) = "ExecChangePeopleProdMod [old]"
        ExecTypeVarCount(10) = 3
        ExecTypeVarName(10, 1) = "People#"
        ExecTypeVarName(10, 2) = "PeopleGroupOwner#"
        ExecTypeVarName(10, 3) = "New Prod Mod in %"
        ExecCategory(10) = 1
        '8
        ExecTypeNames(11) = "ExecMessage"
        ExecTypeVarCount(11) = 4
        ExecTypeVarName(11, 1) = "Regime1"
        ExecTypeVarName(11, 2) = "Regime2"
        ExecTypeVarName(11, 3) = "Overwrite scndesc >0=yes"
        ExecTypeVarName(11, 4) = "Event Pic Nr (-1=none)"
        ExecTypeString(11) = 1
        ExecCategory(11) = 3
        ExecDesc(11) = "if reg1=-1 and reg2=-1 then message is send to all regimes. "

        '9 blockevent
        ExecTypeNames(12) = "BlockEvent"
        ExecTypeVarCount(12) = 0
        ExecCategory(12) = 6

        '10
        ExecTypeNames(13) = "ExecChangeRegimeName"
        ExecTypeVarCount(13) = 1
        ExecTypeVarName(13, 1) = "Regime#"
        ExecTypeString(13) = 2
        ExecCategory(13) = 1

        '11
        ExecTypeNames(14) = "ExecJoinArea"
        ExecTypeVarCount(14) = 4
        ExecTypeVarName(14, 1) = "Areaslot# (0-9)"
        ExecTypeVarName(14, 2) = "Areacode"
        ExecTypeVarName(14, 3) = "To Regime#"
        ExecTypeVarName(14, 4) = "Units flee too areacode (-1=destr,-2=keephex)"
        ExecDesc(14) = "All units not allied with the new owner will be either flee or be destroyed or removed or keep hex."
        ExecCategory(14) = 4

        '12
        ExecTypeNames(15) = "ExecDisbandUnits"
        ExecTypeVarCount(15) = 2
        ExecTypeVarName(15, 1) = "Regime#"
        ExecTypeVarName(15, 2) = "People#"
        ExecCategory(15) = 2

        '112 Dipblock
        ExecTypeNames(16) = "ExecChangeDipBlock"
        ExecTypeVarCount(16) = 1
        ExecTypeVarName(16, 1) = "Regime#"
        ExecCategory(16) = 1

        '113 DoStructDamage
        ExecTypeNames(17) = "ExecDoStructuralDamage"
        ExecTypeVarCount(17) = 3
        ExecTypeVarName(17, 1) = "x"
        ExecTypeVarName(17, 2) = "y"
        ExecTypeVarName(17, 3) = "damage pts"
        ExecCategory(17) = 4

        '61
        ExecTypeNames(18) = "ExecSetLandscape"
        ExecTypeVarCount(18) = 3
        ExecTypeVarName(18, 1) = "X"
        ExecTypeVarName(18, 2) = "Y"
        ExecTypeVarName(18, 3) = "New LT#"
        ExecCategory(18) = 4


        '62
        ExecTypeNames(19) = "ExecSetSprite"
        ExecTypeVarCount(19) = 3
        ExecTypeVarName(19, 1) = "X"
        ExecTypeVarName(19, 2) = "Y"
        ExecTypeVarName(19, 3) = "New Sprite#"
        ExecCategory(19) = 4

        '63
        ExecTypeNames(20) = "ExecSetSlot"
        ExecTypeVarCount(20) = 4
        ExecTypeVarName(20, 1) = "X"
        ExecTypeVarName(20, 2) = "Y"
        ExecTypeVarName(20, 3) = "AreaSlot"
        ExecTypeVarName(20, 4) = "AreaCode"
        ExecCategory(20) = 4

        '64
        ExecTypeNames(21) = "ExecChangePeopleCombatMod"
        ExecTypeVarCount(21) = 3
        ExecTypeVarName(21, 1) = "People#"
        ExecTypeVarName(21, 2) = "PeopleGroupOwner#"
        ExecTypeVarName(21, 3) = "New Combat Mod in %"
        ExecCategory(21) = 1

        '65
        ExecTypeNames(22) = "ExecMoveTypeModifier"
        ExecTypeVarCount(22) = 2
        ExecTypeVarName(22, 1) = "MoveType#"
        ExecTypeVarName(22, 2) = "Percentage of normal movecost (100%=normal)"
        ExecCategory(22) = 14

        '66
        ExecTypeNames(23) = "ExecUnitTypeModifier"
        ExecTypeVarCount(23) = 2
        ExecTypeVarName(23, 1) = "UnitType#"
        ExecTypeVarName(23, 2) = "Percentage of normal combat att/def (100%=normal)"
        ExecCategory(23) = 14

        '68
        ExecTypeNames(24) = "ExecWheaterColor"
        ExecTypeVarCount(24) = 3
        ExecTypeVarName(24, 1) = "Red Component (0=no change, 255=full)"
        ExecTypeVarName(24, 2) = "Green Component (0=no change, 255=full)"
        ExecTypeVarName(24, 3) = "Blue Component (0=no change, 255=full)"
        ExecCategory(24) = 17
        ExecDesc(24) = "Changes the colour of the prehex sprite. But only of its core sprite not if its optional 64 border sprites."

        '69
        ExecTypeNames(25) = "ExecChangeRiver"
        ExecTypeVarCount(25) = 4
        ExecTypeVarName(25, 1) = "X"
        ExecTypeVarName(25, 2) = "Y"
        ExecTypeVarName(25, 3) = "From River #"
        ExecTypeVarName(25, 4) = "Too River #"
        ExecCategory(25) = 4

        '70
        ExecTypeNames(26) = "ExecChangeRoad"
        ExecTypeVarCount(26) = 4
        ExecTypeVarName(26, 1) = "X"
        ExecTypeVarName(26, 2) = "Y"
        ExecTypeVarName(26, 3) = "From Road #"
        ExecTypeVarName(26, 4) = "Too Road #"
        ExecCategory(26) = 4

        '71
        ExecTypeNames(27) = "ExecChangeBridge"
        ExecTypeVarCount(27) = 4
        ExecTypeVarName(27, 1) = "X"
        ExecTypeVarName(27, 2) = "Y"
        ExecTypeVarName(27, 3) = "Direction = 0(North),1,2,3,4,5(NorthWest)"
        ExecTypeVarName(27, 4) = "-1=no bridge, >=0 = bridge"
        ExecCategory(27) = 4

        '72
        ExecTypeNames(28) = "AI_SetAIVP"
        ExecTypeVarCount(28) = 4
        ExecTypeVarName(28, 1) = "X"
        ExecTypeVarName(28, 2) = "Y"
        ExecTypeVarName(28, 3) = "Regime Nr#"
        ExecTypeVarName(28, 4) = "AIVP amount. 0(none) - 999"
        ExecCategory(28) = 7


        '74 replacement for 27
        ExecTypeNames(29) = "ExecChangeLocationType"
        ExecTypeVarCount(29) = 4
        ExecTypeVarName(29, 1) = "X"
        ExecTypeVarName(29, 2) = "Y"
        ExecTypeVarName(29, 3) = "Loctype (-1=remove any location)"
        ExecTypeVarName(29, 4) = "People #"
        ExecTypeString(29) = 2
        ExecCategory(29) = 4

        '77
        ExecTypeNames(30) = "ExecGiveSupply"
        ExecTypeVarCount(30) = 4
        ExecTypeVarName(30, 1) = "X "
        ExecTypeVarName(30, 2) = "Y"
        ExecTypeVarName(30, 3) = "Supply Points to the top hq of the closest hq to x,y"
        ExecTypeVarName(30, 4) = "Overrule recipient regime with regime #"
        ExecDesc(30) = "Overule recipient is inactive if put to 0. If no overrule the supplies are given to closest unit owned by regime that owns hex. But >0 is overrule 1=reg 0," & _
                            " 2=reg1 !!!! This +1 shift is inhere to keep backwards compatible with AdvTactics scenarios."
        ExecCategory(30) = 4

        '78
        ExecTypeNames(31) = "ExecSetRuleVar"
        ExecTypeVarCount(31) = 3
        ExecTypeVarName(31, 1) = "Rulevar # "
        ExecTypeVarName(31, 2) = "New Value"
        ExecTypeVarName(31, 3) = "Behind comma... 0=no action.. >0=divide new value by 100 to set a decimal."
        ExecCategory(31) = 10

        '84
        ExecTypeNames(32) = "ExecChangePeople"
        ExecTypeVarCount(32) = 3
        ExecTypeVarName(32, 1) = "X"
        ExecTypeVarName(32, 2) = "Y"
        ExecTypeVarName(32, 3) = "Changes the people at location x,y"
        ExecCategory(32) = 4

        '85
        ExecTypeNames(33) = "ExecGiveReinforcement"
        ExecTypeVarCount(33) = 4
        ExecTypeVarName(33, 1) = "X"
        ExecTypeVarName(33, 2) = "Y"
        ExecTypeVarName(33, 3) = "Predef# to use"
        ExecTypeVarName(33, 4) = "Multiplier"
        ExecCategory(33) = 2


        'New in version 9

        '1 Action Cards
        ExecTypeNames(34) = "ExecGiveActionCard"
        ExecTypeVarCount(34) = 2
        ExecTypeVarName(34, 1) = "Card Nr"
        ExecTypeVarName(34, 2) = "Regime Nr"
        ExecCategory(34) = 5

        ' Regime and people both accept -1 for all. Each unit rolls against the chance percentage
        ' before losing the readiness percentage.
        ExecTypeNames(35) = "ExecReduceReadiness"
        ExecTypeVarCount(35) = 4
        ExecTypeVarName(35, 1) = "Regime Nr (-1=all)"
        ExecTypeVarName(35, 2) = "People Nr (-1=all)"
        ExecTypeVarName(35, 3) = "%rdn loss"
        ExecTypeVarName(35, 4) = "%chance per unit"
        ExecCategory(35) = 2

        'these above also update home screen

        ExecTypeNames(36) = "ExecAddHistoryActionCard"
        ExecTypeVarCount(36) = 2
        ExecTypeVarName(36, 1) = "Card Nr"
        ExecTypeVarName(36, 2) = "Regime Nr"
        ExecCategory(36) = 5

        ExecTypeNames(37) = "ExecRemoveHistoryActionCard"
        ExecTypeVarCount(37) = 2
        ExecTypeVarName(37, 1) = "Card Nr"
        ExecTypeVarName(37, 2) = "Regime Nr"
        ExecCategory(37) = 5

        ' Category -1 keeps this obsolete slot out of every named exec category.
        ExecTypeNames(38) = "-Obsolete-"
        ExecTypeVarCount(38) = 4
        ExecTypeVarName(38, 1) = "Regime Nr"
        ExecTypeVarName(38, 2) = "People Nr (-1=all)"
        ExecTypeVarName(38, 3) = "% morale loss"
        ExecTypeVarName(38, 4) = "%chance per unit"
        ExecCategory(38) = -1

        'Landscape events
        ExecTypeNames(39) = "ExecLTReduceReadiness"
        ExecTypeVarCount(39) = 4
        ExecTypeVarName(39, 1) = "Regime Nr"
        ExecTypeVarName(39, 2) = "People Nr (-1=all)"
        ExecTypeVarName(39, 3) = "%rdn loss"
        ExecTypeVarName(39, 4) = "LandscapeType Nr"
        ExecCategory(39) = 2

        'these above also update home screen

        ExecTypeNames(40) = "ExecLTReduceMorale"
        ExecTypeVarCount(40) = 4
        ExecTypeVarName(40, 1) = "Regime Nr"
        ExecTypeVarName(40, 2) = "People Nr (-1=all)"
        ExecTypeVarName(40, 3) = "%mor loss"
        ExecTypeVarName(40, 4) = "LandscapeType Nr"
        ExecCategory(40) = 2

        ' Sets only the production cost. ExecItemTypeCost (exec 169) can also set the five
        ' regime-variable costs.
        ExecTypeNames(41) = "ExecSetItemCost"
        ExecTypeVarCount(41) = 2
        ExecTypeVarName(41, 1) = "ItemType Nr"
        ExecTypeVarName(41, 2) = "Set Prod Cost"
        ExecCategory(41) = 9

        'Others
        ExecTypeNames(42) = "ExecSetBaseMorale"
        ExecTypeVarCount(42) = 2
        ExecTypeVarName(42, 1) = "Regnr"
        ExecTypeVarName(42, 2) = "Basemorale"
        ExecCategory(42) = 1
        ExecDesc(42) = "Not only sets base morale of regime, but also of unterregimes to the same as well as reducing all morale of all units with the same percentual ammount as the basemorale lost."


        'new in version 10

        ExecTypeNames(43) = "ExecChangeVP"
        ExecTypeVarCount(43) = 3
        ExecTypeVarName(43, 1) = "X"
        ExecTypeVarName(43, 2) = "Y"
        ExecTypeVarName(43, 3) = "new VP amount. 0(none) - 999"
        ExecCategory(43) = 4

        ' Card before regime, like the other card-granting execs.
        ExecTypeNames(44) = "ExecRemoveActionCard"
        ExecTypeVarCount(44) = 2
        ExecTypeVarName(44, 1) = "Card Nr"
        ExecTypeVarName(44, 2) = "Regime Nr"
        ExecCategory(44) = 5

        ' 100 is normal. For example, 150 makes the AI more defensive and 70 more aggressive.
        ExecTypeNames(45) = "ExecAIConservative"
        ExecTypeVarCount(45) = 2
        ExecTypeVarName(45, 1) = "Regime Nr"
        ExecTypeVarName(45, 2) = "Convervative.. 100% = normal >100% more defensive. <100 more aggressive"
        ExecCategory(45) = 7

        '46 ExecPlayActioncard too GFV(0)
        ExecTypeNames(46) = "ExecPlayActionCard"
        ExecTypeVarCount(46) = 2
        ExecTypeVarName(46, 1) = "Regime Nr"
        ExecTypeVarName(46, 2) = "Action Card Nr"
        ExecCategory(46) = 5

        ' Passes tempvars 0, 1, 4 and 5 to the called event but not back. CallFunction (exec 162)
        ' also exchanges tempvar and tempstring 900 to 999 both ways.
        ExecTypeNames(47) = "ExecExecuteEvent"
        ExecTypeVarCount(47) = 1
        ExecTypeVarName(47, 1) = "Event Nr"
        ExecCategory(47) = 6
        ExecDesc(47) = "IS DEPRECIATED BY CallFunction. tempvar 0,1,4,5 are passed on (but not returned)."


        'ExecCategory5 - Action Cards
        ExecTypeNames(48) = "ExecActionCardName"
        ExecTypeVarCount(48) = 1
        ExecTypeVarName(48, 1) = "Actioncard Nr"
        ExecTypeString(48) = 2
        ExecCategory(48) = 5


        ExecTypeNames(49) = "ExecActionCardPPCost"
        ExecTypeVarCount(49) = 2
        ExecTypeVarName(49, 1) = "Actioncard Nr"
        ExecTypeVarName(49, 2) = "PPCost"
        ExecCategory(49) = 5

        'new in version 11

        '50
        ExecTypeNames(50) = "ExecReplaceLandscapeSprite"
        ExecTypeVarCount(50) = 1
        ExecTypeVarName(50, 1) = "Landscape nr"
        ExecTypeString(50) = 2
        ExecCategory(50) = 11
        ExecDesc(50) = "Actually loads a new PreHex graphic from the graphics directory."


        'ExecCategory9

        '51
        ExecTypeNames(51) = "ExecDisableItemType"
        ExecTypeVarCount(51) = 1
        ExecTypeVarName(51, 1) = "ItemtypeGroup nr"
        ExecCategory(51) = 9


        'new in version 12

        ExecTypeNames(52) = "ExecMutateSFType"
        ExecTypeVarCount(52) = 4
        ExecTypeVarName(52, 1) = "AreaSlot"
        ExecTypeVarName(52, 2) = "AreaCode"
        ExecTypeVarName(52, 3) = "From Sftype#"
        ExecTypeVarName(52, 4) = "Too Sftype# (-1=remove)"
        ExecCategory(52) = 2
        ExecDesc(52) = "After completion sets # of changed individuals in tempvar[999]."

        'version 13
        ExecTypeNames(53) = "ExecSingleMutateSFType"
        ExecTypeVarCount(53) = 4
        ExecTypeVarName(53, 1) = "AreaSlot"
        ExecTypeVarName(53, 2) = "AreaCode"
        ExecTypeVarName(53, 3) = "From Sftype#"
        ExecTypeVarName(53, 4) = "Too Sftype# (-1=remove)"
        ExecCategory(53) = 2
        ExecDesc(53) = "Note: Currents turn units take precedence"


        ExecTypeNames(54) = "ExecSingleMutateSFTypeXY"
        ExecTypeVarCount(54) = 4
        ExecTypeVarName(54, 1) = "X"
        ExecTypeVarName(54, 2) = "Y"
        ExecTypeVarName(54, 3) = "From Sftype#"
        ExecTypeVarName(54, 4) = "Too Sftype# (-1=remove)"
        ExecCategory(54) = 2
        ExecDesc(54) = "Note: Currents turn units take precedence"

        'version13 ExecCategory14 (movetype/unitgrouptype mods)
        '123
        ExecTypeNames(55) = "ExecAntiSupplyRangeMod"
        ExecTypeVarCount(55) = 2
        ExecTypeVarName(55, 1) = "MoveType#"
        ExecTypeVarName(55, 2) = "Percentage of current AP (100%=normal)"
        ExecCategory(55) = 14

        '124
        ExecTypeNames(56) = "ExecChangePeopleCombatModVS"
        ExecTypeVarCount(56) = 3
        ExecTypeVarName(56, 1) = "People#"
        ExecTypeVarName(56, 2) = "Versus PeopleGroupOwner#"
        ExecTypeVarName(56, 3) = "New Combat Mod in %"
        ExecCategory(56) = 1

        '125
        ExecTypeNames(57) = "ExecRemoveTroops"
        ExecTypeVarCount(57) = 4
        ExecTypeVarName(57, 1) = "X"
        ExecTypeVarName(57, 2) = "Y"
        ExecTypeVarName(57, 3) = "SFType group"
        ExecTypeVarName(57, 4) = "Percentage to remove"
        ExecCategory(57) = 2

        '126
        ExecTypeNames(58) = "ExecRemoveTroopsByPeople"
        ExecTypeVarCount(58) = 4
        ExecTypeVarName(58, 1) = "X"
        ExecTypeVarName(58, 2) = "Y"
        ExecTypeVarName(58, 3) = "specific people #"
        ExecTypeVarName(58, 4) = "Percentage to remove"
        ExecCategory(58) = 2

        '127
        ExecTypeNames(59) = "ExecRemoveTroopsByLowMorale"
        ExecTypeVarCount(59) = 4
        ExecTypeVarName(59, 1) = "X"
        ExecTypeVarName(59, 2) = "Y"
        ExecTypeVarName(59, 3) = "Morale =< then"
        ExecTypeVarName(59, 4) = "Percentage to remove"
        ExecCategory(59) = 2
        'VERSION14 categoryExec 4
        ExecTypeNames(60) = "ExecSetLabel [old]"
        ExecTypeVarCount(60) = 4
        ExecTypeVarName(60, 1) = "X (tempvar999>0 overwrites datastring)"
        ExecTypeVarName(60, 2) = "Y"
        ExecTypeVarName(60, 3) = "Type (0-10)"
        ExecTypeVarName(60, 4) = "Slot (1-2)"
        ExecTypeString(60) = 2
        ExecCategory(60) = 4
        ExecDesc(60) = "If there is a value > 0 in tempvar999 it is ammended to the end of the string."

        'version 15
        ExecTypeNames(61) = "ExecReadinessLossByArea"
        ExecTypeVarCount(61) = 4
        ExecTypeVarName(61, 1) = "Areaslot"
        ExecTypeVarName(61, 2) = "Value of slot"
        ExecTypeVarName(61, 3) = "Readiness loss"
        ExecTypeVarName(61, 4) = "Chance to lose this (x%)"
        ExecCategory(61) = 2
        'VERSION17.. prebeta9 from adjutant
        'Category14 movetype/unitgroup effects
        ExecTypeNames(62) = "ExecOffensiveMod"
        ExecTypeVarCount(62) = 4
        ExecTypeVarName(62, 1) = "X"
        ExecTypeVarName(62, 2) = "Y"
        ExecTypeVarName(62, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(62, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(62) = 14

        ExecTypeNames(63) = "ExecDefensiveMod"
        ExecTypeVarCount(63) = 4
        ExecTypeVarName(63, 1) = "X"
        ExecTypeVarName(63, 2) = "Y"
        ExecTypeVarName(63, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(63, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(63) = 14

        ' The by-people pair replaces the SFType group slot with a people number, keeping X,Y.
        ExecTypeNames(64) = "ExecOffensiveModByPeople"
        ExecTypeVarCount(64) = 4
        ExecTypeVarName(64, 1) = "X"
        ExecTypeVarName(64, 2) = "Y"
        ExecTypeVarName(64, 3) = "People# (-1=all)"
        ExecTypeVarName(64, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(64) = 14

        ExecTypeNames(65) = "ExecDefensiveModByPeople"
        ExecTypeVarCount(65) = 4
        ExecTypeVarName(65, 1) = "X"
        ExecTypeVarName(65, 2) = "Y"
        ExecTypeVarName(65, 3) = "People# (-1=all)"
        ExecTypeVarName(65, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(65) = 14

        ' The by-regime pair drops X,Y and filters by regime, people and SFType group, each
        ' accepting -1 for all.
        ExecTypeNames(66) = "ExecOffensiveModByRegime"
        ExecTypeVarCount(66) = 4
        ExecTypeVarName(66, 1) = "Regime # (-1=all)"
        ExecTypeVarName(66, 2) = "People # (-1=all)"
        ExecTypeVarName(66, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(66, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(66) = 14

        ExecTypeNames(67) = "ExecDefensiveModByRegime"
        ExecTypeVarCount(67) = 4
        ExecTypeVarName(67, 1) = "Regime # (-1=all)"
        ExecTypeVarName(67, 2) = "People # (-1=all)"
        ExecTypeVarName(67, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(67, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(67) = 14

        'category 1 regimes,poeple,research
        ExecTypeNames(68) = "ExecSetResearch"
        ExecTypeVarCount(68) = 3
        ExecTypeVarName(68, 1) = "Regime # "
        ExecTypeVarName(68, 2) = "Research #"
        ExecTypeVarName(68, 3) = "Value (0=no, 1=yes)"
        ExecCategory(68) = 1

        ' Unit transfer under the Messaging/Campaign category, capping units per hex with the
        ' third slot.
        ExecTypeNames(69) = "ExecLoad_UnitTransfer"
        ExecTypeVarCount(69) = 3
        ExecTypeVarName(69, 1) = "Regime # "
        ExecTypeVarName(69, 2) = "AreaSlot #"
        ExecTypeVarName(69, 3) = "Max Per Hex"
        ExecCategory(69) = 3

        ExecTypeNames(70) = "ExecLoad_ResearchTransfer"
        ExecTypeVarCount(70) = 1
        ExecTypeVarName(70, 1) = "Regime # "
        ExecCategory(70) = 3

        'Category 15 Location(types)
        ExecTypeNames(71) = "ExecLocTypeBuildable"
        ExecTypeVarCount(71) = 2
        ExecTypeVarName(71, 1) = "Loctype # "
        ExecTypeVarName(71, 2) = "0=not buildable, 1=buildable "
        ExecCategory(71) = 15

        ' Spreads the values of an area slot, using the second slot as the divisor.
        ExecTypeNames(72) = "ExecAreaSpreadOut"
        ExecTypeVarCount(72) = 2
        ExecTypeVarName(72, 1) = "AreaSlot # "
        ExecTypeVarName(72, 2) = "Divideby "
        ExecCategory(72) = 4

        'Category 15 Location (types)
        ExecTypeNames(73) = "ExecSetLoctypeDestruct"
        ExecTypeVarCount(73) = 3
        ExecTypeVarName(73, 1) = "LocType#"
        ExecTypeVarName(73, 2) = "LandscapeType#"
        ExecTypeVarName(73, 3) = "Sprite #"
        ExecCategory(73) = 15

        'category 1 (Countries, people)
        ExecTypeNames(74) = "ExecSetResearchCost"
        ExecTypeVarCount(74) = 3
        ExecTypeVarName(74, 1) = "Researchfield#"
        ExecTypeVarName(74, 2) = "peoplegroup# (-1=all)"
        ExecTypeVarName(74, 3) = "cost in pp"
        ExecCategory(74) = 1

        'ExecCategory(9) SFTypes& ItemTypes
        ExecTypeNames(75) = "ExecSetItemByPeopleGroup"
        ExecTypeVarCount(75) = 3
        ExecTypeVarName(75, 1) = "ItemType#"
        ExecTypeVarName(75, 2) = "peoplegroup# (-1=all)"
        ExecTypeVarName(75, 3) = "1=possible, 0=impossible"
        ExecCategory(75) = 9

        'Category 5 Actioncards
        ExecTypeNames(76) = "ExecCopyActionCard (+Set Name)"
        ExecTypeVarCount(76) = 2
        ExecTypeVarName(76, 1) = "From#"
        ExecTypeVarName(76, 2) = "Too#"
        ExecTypeString(76) = 2
        ExecCategory(76) = 5
        ExecDesc(76) = "If the Too# specified is a slot higher then existing number of actioncards, the number of actioncards slots will be extended"

        'New
        ExecTypeNames(77) = "ExecSetActionCard (+Set Text)"
        ExecTypeVarCount(77) = 4
        ExecTypeVarName(77, 1) = "Card#"
        ExecTypeVarName(77, 2) = "TempVar0"
        ExecTypeVarName(77, 3) = "TempVar1"
        ExecTypeVarName(77, 4) = "EventPic#"
        ExecTypeString(77) = 2
        ExecCategory(77) = 5

        'Category 17 Miscellaneous
        ExecTypeNames(78) = "ExecFlagsAsEventPics"
        ExecTypeVarCount(78) = 0
        ExecCategory(78) = 17
        ExecDesc(78) = "Adds the HQ Flag of each regime present to the eventpictures. Can be handy if new random algorithm is used cause of random flag selection there."


        ' One-slot regime exec under category 1.
        ExecTypeNames(79) = "ExecGetReconFrom"
        ExecTypeVarCount(79) = 1
        ExecTypeVarName(79, 1) = "From#"
        ExecCategory(79) = 1

        'Category 2 group changes to troops or units
        ExecTypeNames(80) = "ExecAddExperience"
        ExecTypeVarCount(80) = 4
        ExecTypeVarName(80, 1) = "People# (-1=all)"
        ExecTypeVarName(80, 2) = "Points to add (+/-)"
        ExecTypeVarName(80, 3) = "Minimum XP"
        ExecTypeVarName(80, 4) = "Maximum XP"
        ExecTypeString(80) = 0
        ExecCategory(80) = 2

        ' Zero parameters, so it applies to every eligible subformation at once.
        ExecTypeNames(81) = "ExecMaxResearch"
        ExecTypeVarCount(81) = 0
        ExecCategory(81) = 2
        ExecDesc(81) = "Every Suformation thats not in a predef unit that can upgrade if its regime has the research will upgrade"

        ' An action card number of -1 clears the card from the hex.
        ExecTypeNames(82) = "ExecHexActionCard"
        ExecTypeVarCount(82) = 3
        ExecTypeVarName(82, 1) = "X"
        ExecTypeVarName(82, 2) = "Y"
        ExecTypeVarName(82, 3) = "ActionCard# (-1=no actioncard)"
        ExecTypeString(82) = 0
        ExecCategory(82) = 5
        ExecDesc(82) = "Will place an action card on the hex in question. The card is executed immediatly upon the player conquering the hex. And will cause a popup to appear immediatly " & _
                        "(if message used) Only if hex is conquered by combat or direct move in. So always place " & _
                        "on locations because they cannot be conquered by ZOC. If an AI regime takes the card it cannot load a new game, select a unit or a hex."

        ' Nothing plays at once. The sound is attached to the next ExecMessage, so this must run
        ' before that message in the same script. ExecPlayEventBackgroundWav (exec 92) plays
        ' immediately instead.
        ExecTypeNames(89) = "ExecPlayEventWav"
        ExecTypeVarCount(89) = 0
        ExecTypeString(89) = 2
        ExecCategory(89) = 3
        ExecDesc(89) = "Adds a sound file from the sound directory to the next ExecMessage, it will be played when the message is actually shown. So the effect is synchronized."

        ' Picks the background by event picture number. ExecSetCampaignRoomTitle (next) takes its
        ' title through the string input.
        ExecTypeNames(90) = "ExecLoadCampaignRoomBackground"
        ExecTypeVarCount(90) = 1
        ExecTypeVarName(90, 1) = "Event Picture# to be used"
        ExecCategory(90) = 3

        ExecTypeNames(91) = "ExecSetCampaignRoomTitle"
        ExecTypeVarCount(91) = 0
        ExecTypeString(91) = 2
        ExecCategory(91) = 3

        ExecTypeNames(92) = "ExecPlayEventBackgroundWav"
        ExecTypeVarCount(92) = 0
        ExecTypeString(92) = 2
        ExecCategory(92) = 3
        ExecDesc(92) = "Loads the sound file from the sound directory and plays it immediatly."

        ' The second slot switches AI on or off, and the third takes a production bonus of 0, 100
        ' or 250. CheckIfAI (check 19) and CheckAIBonus (check 42) read these values.
        ExecTypeNames(94) = "ExecSetAI"
        ExecTypeVarCount(94) = 3
        ExecTypeVarName(94, 1) = "Regime #"
        ExecTypeVarName(94, 2) = "AI (1=yes,0=no)"
        ExecTypeVarName(94, 3) = "ProdBonus(0,100,250)"
        ExecCategory(94) = 7
        ExecDesc(94) = "If you want to set a regime to AI player or make an AI a human player. "

        ' ExecUnitRdnModify, ExecUnitMorModify and ExecUnitXpModify share one layout: unit, signed
        ' point change, people filter and SFType group filter, with -1 meaning all.
        ExecTypeNames(95) = "ExecUnitRdnModify"
        ExecTypeVarCount(95) = 4
        ExecTypeVarName(95, 1) = "Unit #"
        ExecTypeVarName(95, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(95, 3) = "People (-1=all)"
        ExecTypeVarName(95, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(95) = 8
        ExecDesc(95) = "Change stats of subformations in a specified unit."

        ExecTypeNames(96) = "ExecUnitMorModify"
        ExecTypeVarCount(96) = 4
        ExecTypeVarName(96, 1) = "Unit #"
        ExecTypeVarName(96, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(96, 3) = "People (-1=all)"
        ExecTypeVarName(96, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(96) = 8
        ExecDesc(96) = "Change stats of subformations in a specified unit."

        ExecTypeNames(97) = "ExecUnitXpModify"
        ExecTypeVarCount(97) = 4
        ExecTypeVarName(97, 1) = "Unit #"
        ExecTypeVarName(97, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(97, 3) = "People (-1=all)"
        ExecTypeVarName(97, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(97) = 8
        ExecDesc(97) = "Change stats of subformations in a specified unit."

        ' Same layout as the other unit modifiers, except the third slot filters by move type
        ' group instead of people.
        ExecTypeNames(98) = "ExecUnitApModify"
        ExecTypeVarCount(98) = 4
        ExecTypeVarName(98, 1) = "Unit #"
        ExecTypeVarName(98, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(98, 3) = "MoveTypeGroup (-1=all)"
        ExecTypeVarName(98, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(98) = 8
        ExecDesc(98) = "Change stats of subformations in a specified unit."

        ' Copies every troop of a predefined unit into a live unit.
        ExecTypeNames(99) = "ExecUnitGiveTroops"
        ExecTypeVarCount(99) = 2
        ExecTypeVarName(99, 1) = "Unit #"
        ExecTypeVarName(99, 2) = "Predef Unit#"
        ExecCategory(99) = 8
        ExecDesc(99) = "Add all troops in PreDef unit to this Unit."

        ' Unlike the other modifiers, 0 resets the offensive modifier rather than leaving it
        ' unchanged. ExecUnitDefensiveBonus (next) does the same for defence.
        ExecTypeNames(100) = "ExecUnitOffensiveBonus"
        ExecTypeVarCount(100) = 4
        ExecTypeVarName(100, 1) = "Unit #"
        ExecTypeVarName(100, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(100, 3) = "People (-1=all)"
        ExecTypeVarName(100, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(100) = 8
        ExecDesc(100) = "Change stats of subformations in a specified unit. If you set modifier to 0 it resets the offmod to 0. Each point is a percentage point."

        ExecTypeNames(101) = "ExecUnitDefensiveBonus"
        ExecTypeVarCount(101) = 4
        ExecTypeVarName(101, 1) = "Unit #"
        ExecTypeVarName(101, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(101, 3) = "People (-1=all)"
        ExecTypeVarName(101, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(101) = 8
        ExecDesc(101) = "Change stats of subformations in a specified unit. If you set the modifier to 0 it resets the defmod to 0. Each point is a percentage point."


        ' Sets the flag that CheckUnitSelectable (check 78) reports as 1.
        ExecTypeNames(102) = "ExecUnitSelectable"
        ExecTypeVarCount(102) = 1
        ExecTypeVarName(102, 1) = "Unit #"
        ExecCategory(102) = 8
        ExecDesc(102) = "The specified unit will now be selectable in the 'select a unit' popup screen. Use this exec in a pre-event from an actioncard."

        ' Sets rather than toggles the relation, using the 0/1/2 codes that CheckRegimeRelation
        ' returns. A fourth slot of 1 suppresses the announcement.
        ExecTypeNames(105) = "ExecChangeRelation"
        ExecTypeVarCount(105) = 4
        ExecTypeVarName(105, 1) = "RegimeNr1"
        ExecTypeVarName(105, 2) = "RegimeNr2"
        ExecTypeVarName(105, 3) = "Diplomatic Relation #"
        ExecTypeVarName(105, 4) = "Hide Message (1=yes hide)"
        ExecCategory(105) = 1
        ExecDesc(105) = "Sets the relation between regime 1 and 2 to relation 0-2. 0=war, 1=peace, 2=allied."

        ' Colour components 0 to 255 plus the string input. Per ExecDesc(109), a blank string
        ' keeps the current name.
        ExecTypeNames(109) = "ExecSetRegimeColor"
        ExecTypeVarCount(109) = 4
        ExecTypeVarName(109, 1) = "Regime"
        ExecTypeVarName(109, 2) = "Red (0-255)"
        ExecTypeVarName(109, 3) = "Green (0-255)"
        ExecTypeVarName(109, 4) = "Blue (0-255)"
        ExecCategory(109) = 1
        ExecDesc(109) = "Sets the color of the regime. And you can overwrite the Name if you want too. Leave string blank to keep name."
        ExecTypeString(109) = 2

        ' ExecSetGameVar and ExecSetTempVar (next) write the stores read by CheckGameVar (check
        ' 93) and CheckTempVar (check 94).
        ExecTypeNames(112) = "ExecSetGameVar"
        ExecTypeVarCount(112) = 2
        ExecTypeVarName(112, 1) = "GameVar #"
        ExecTypeVarName(112, 2) = "New Value"
        ExecCategory(112) = 6

        ExecTypeNames(113) = "ExecSetTempVar"
        ExecTypeVarCount(113) = 2
        ExecTypeVarName(113, 1) = "TempVar #"
        ExecTypeVarName(113, 2) = "New Value"
        ExecCategory(113) = 6

        ' Regime, variable number, then value, matching CheckRegimeVar's order with the value
        ' added.
        ExecTypeNames(114) = "ExecSetRegimeVar"
        ExecTypeVarCount(114) = 3
        ExecTypeVarName(114, 1) = "Regime #"
        ExecTypeVarName(114, 2) = "Variable #"
        ExecTypeVarName(114, 3) = "New Value"
        ExecCategory(114) = 6

        ' The second slot is labelled New Value but holds text, since tempstrings hold strings.
        ExecTypeNames(115) = "ExecSetTempString"
        ExecTypeVarCount(115) = 2
        ExecTypeVarName(115, 1) = "Tempstring #"
        ExecTypeVarName(115, 2) = "New Value"
        ExecCategory(115) = 6

        ' ID, row and column match CheckStringList's order, with the value as a fourth slot.
        ExecTypeNames(116) = "ExecSetStringList"
        ExecTypeVarCount(116) = 4
        ExecTypeVarName(116, 1) = "Stringlist ID #"
        ExecTypeVarName(116, 2) = "Row"
        ExecTypeVarName(116, 3) = "Col"
        ExecTypeVarName(116, 4) = "New Value"
        ExecCategory(116) = 6

        ' Sets recon points for one regime on one hex. ExecSetReconUnit (exec 207) extends this to
        ' neighbours up to a range.
        ExecTypeNames(118) = "ExecSetRecon"
        ExecTypeVarCount(118) = 4
        ExecTypeVarName(118, 1) = "X"
        ExecTypeVarName(118, 2) = "Y"
        ExecTypeVarName(118, 3) = "RegNr"
        ExecTypeVarName(118, 4) = "Pts"
        ExecCategory(118) = 1
        ExecDesc(118) = "Sets recon for this regime only on this hex only."

        ' ExecAddStringList creates a list of Rows by Cols. The ID is then fetched with
        ' CheckStringListLastID, and the next three execs grow or shrink it.
        ExecTypeNames(125) = "ExecAddStringList"
        ExecTypeVarCount(125) = 2
        ExecTypeVarName(125, 1) = "Rows"
        ExecTypeVarName(125, 2) = "Cols"
        ExecCategory(125) = 16
        ExecDesc(125) = "Adds a whole new stringlist object to the game data. Use the CheckStringListLastID to get its ID, which you need to change or read anything from it."

        ' Extra rows go at the bottom and extra columns on the right. For example, (4, 2, 0) adds
        ' two rows to list 4 and no columns.
        ExecTypeNames(126) = "ExecAddStringListCells"
        ExecTypeVarCount(126) = 3
        ExecTypeVarName(126, 1) = "StringList ID"
        ExecTypeVarName(126, 2) = "Extra Rows"
        ExecTypeVarName(126, 3) = "Extra Cols"
        ExecCategory(126) = 16
        ExecDesc(126) = "If you specify 0 will NOT add anything. specify 1 for adding one row or col. You can add rows and cols at the same time. Rows are added at the bottom, Cols on the right."

        ' ExecRemoveStringListRow and ExecRemoveStringListCol (next) each take the list ID and one
        ' index to remove.
        ExecTypeNames(127) = "ExecRemoveStringListRow"
        ExecTypeVarCount(127) = 2
        ExecTypeVarName(127, 1) = "StringList ID"
        ExecTypeVarName(127, 2) = "Row Number"
        ExecCategory(127) = 16

        ExecTypeNames(128) = "ExecRemoveStringListCol"
        ExecTypeVarCount(128) = 2
        ExecTypeVarName(128, 1) = "StringList ID"
        ExecTypeVarName(128, 2) = "Col Number"
        ExecCategory(128) = 16


        ' Moves a unit to a new X,Y. ExecChangeUnitRegime (next) shares the same combat warning.
        ExecTypeNames(132) = "ExecMoveUnit"
        ExecTypeVarCount(132) = 3
        ExecTypeVarName(132, 1) = "Unit #"
        ExecTypeVarName(132, 2) = "New X"
        ExecTypeVarName(132, 3) = "New Y"
        ExecDesc(132) = "Keep in mind combat can occur immediatly after the move. Rebel Battle Mode will be used."
        ExecCategory(132) = 8

        ExecTypeNames(133) = "ExecChangeUnitRegime"
        ExecTypeVarCount(133) = 2
        ExecTypeVarName(133, 1) = "Unit #"
        ExecTypeVarName(133, 2) = "New Regime#"
        ExecDesc(133) = "Keep in mind combat can occur immediatly after the move. Rebel Battle Mode will be used."
        ExecCategory(133) = 8

        'ExecCategory(11) Landscapetypes
        ExecTypeNames(134) = "ExecChangeLandscapeMoveCost"
        ExecTypeVarCount(134) = 3
        ExecTypeVarName(134, 1) = "Landscape #"
        ExecTypeVarName(134, 2) = "MovementType #"
        ExecTypeVarName(134, 3) = "AP Cost"
        ExecDesc(134) = ""
        ExecCategory(134) = 11

        'ExecCategory(9) SFTypes & Item types
        ExecTypeNames(135) = "ExecModifyHitpoints"
        ExecTypeVarCount(135) = 3
        ExecTypeVarName(135, 1) = "SFType # (-1=all)"
        ExecTypeVarName(135, 2) = "SFTypeGroup # (-1=all)"
        ExecTypeVarName(135, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(135) = ""
        ExecCategory(135) = 9


        ExecTypeNames(137) = "ExecModifyEntrenchmentSpeed"
        ExecTypeVarCount(137) = 3
        ExecTypeVarName(137, 1) = "SFType # (-1=all)"
        ExecTypeVarName(137, 2) = "SFTypeGroup # (-1=all)"
        ExecTypeVarName(137, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(137) = ""
        ExecCategory(137) = 9

        ExecTypeNames(138) = "ExecModifySupplyStock"
        ExecTypeVarCount(138) = 3
        ExecTypeVarName(138, 1) = "SFType # (-1=all)"
        ExecTypeVarName(138, 2) = "SFTypeGroup # (-1=all)"
        ExecTypeVarName(138, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(138) = ""
        ExecCategory(138) = 9

        'ExecCategory(9) SFTypes & Item types
        ExecTypeNames(139) = "ExecModifyAttackScore"
        ExecTypeVarCount(139) = 4
        ExecTypeVarName(139, 1) = "SFType # (-1=all)"
        ExecTypeVarName(139, 2) = "SFTypeGroup # (-1=all)"
        ExecTypeVarName(139, 3) = "Versus SFTypeGroup # (-1=all)"
        ExecTypeVarName(139, 4) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(139) = "Modifies AttackArt,AttackPower,AttackPowerDef all 3."
        ExecCategory(139) = 9

        'VERSION18 MORALLE PATCH 1
        'Category8 Modifying Units
        ExecTypeNames(140) = "ExecModifyUnitSupply"
        ExecTypeVarCount(140) = 4
        ExecTypeVarName(140, 1) = "Regime (-1=none)"
        ExecTypeVarName(140, 2) = "Specific Unit (-1=none)"
        ExecTypeVarName(140, 3) = "Modifier % (100=keep same, 50=half, 200=double)"
        ExecTypeVarName(140, 4) = "Modifier absolute (0=nill, -x , +x )"
        ExecCategory(140) = 8
        ExecDesc(140) = "Increases or decreases supplies of the unit. cannot go over max supplystore."

        'Category8 Modifying units
        ExecTypeNames(141) = "ExecRemoveUnits"
        ExecTypeVarCount(141) = 1
        ExecTypeVarName(141, 1) = "Regime #"
        ExecCategory(141) = 8

        ' Fills an area slot with move costs from a source hex and keeps the lower value on each
        ' hex. So first run ExecClearMatrix(slot, 9999), then call this once per source.
        ExecTypeNames(145) = "ExecSetSupplyMatrix"
        ExecTypeVarCount(145) = 4
        ExecTypeVarName(145, 1) = "Source X"
        ExecTypeVarName(145, 2) = "Source Y"
        ExecTypeVarName(145, 3) = "AreaSlot #"
        ExecTypeVarName(145, 4) = "Regime #"
        ExecCategory(145) = 6
        ExecDesc(145) = "Sets movecost value on each hex. if not in supply value will be set to 9999. It will not overwrite a lower value with a higher value. So make sure you " & _
                        "set the areaslot matrix to 9999 before you call. this is done to allow multiple sources for making the matrix."

        'category6
        ExecTypeNames(146) = "ExecClearMatrix"
        ExecTypeVarCount(146) = 2
        ExecTypeVarName(146, 1) = "AreaSlot #"
        ExecTypeVarName(146, 2) = "Value"
        ExecCategory(146) = 6
        ExecDesc(146) = "Sets the specified slot for all hexes to specified value"

        ' Execs 100, 184 and 201 read their hex from the coordinates stored here, so SetCardXY
        ' must come first.
        ExecTypeNames(148) = "SetCardXY"
        ExecTypeVarCount(148) = 2
        ExecTypeVarName(148, 1) = "X"
        ExecTypeVarName(148, 2) = "Y"
        ExecDesc(148) = "If you are calling a card who needs a hex input. set it with this exec."
        ExecCategory(148) = 5

        'Category 4 hex
        ExecTypeNames(152) = "ExecAddAntiSupply"
        ExecTypeVarCount(152) = 4
        ExecTypeVarName(152, 1) = "X"
        ExecTypeVarName(152, 2) = "Y"
        ExecTypeVarName(152, 3) = "Regime"
        ExecTypeVarName(152, 4) = "Points"
        ExecCategory(152) = 4
        ExecDesc(152) = "Must be used in early turn check in order to be used after regular setting of AS and before Supply system..."


        '153+ Version 25 pre06 (backgrounds)
        'Category 10
        ExecTypeNames(153) = "ExecChangeDate"
        ExecTypeVarCount(153) = 3
        ExecTypeVarName(153, 1) = "Day"
        ExecTypeVarName(153, 2) = "Month"
        ExecTypeVarName(153, 3) = "Year"
        ExecCategory(153) = 10

        ' Zero parameters, filed under Logic & Vars.
        ExecTypeNames(154) = "ExecQuit"
        ExecTypeVarCount(154) = 0
        ExecCategory(154) = 6
        ExecDesc(154) = "Quits the player back to the main menu. Can only be played from the research hand cards screen!"


        ' Percentage where 100 is the same, with -1 for every landscape type.
        ExecTypeNames(156) = "ExecReduceLandInitialEntrench"
        ExecTypeVarCount(156) = 2
        ExecTypeVarName(156, 1) = "LandscapeType (-1=all)"
        ExecTypeVarName(156, 2) = "Percentage (100=same. 50=less >100=more)"
        ExecTypeString(156) = 0
        ExecCategory(156) = 11


        ' The special type and sprite come first and X,Y last, the reverse of most hex execs here.
        ExecTypeNames(157) = "ExecSetSpecial"
        ExecTypeVarCount(157) = 4
        ExecTypeVarName(157, 1) = "SpecialType"
        ExecTypeVarName(157, 2) = "SpecialSprite"
        ExecTypeVarName(157, 3) = "X"
        ExecTypeVarName(157, 4) = "Y"
        ExecTypeString(157) = 0
        ExecCategory(157) = 4

        ' Percentage where 100 is the same, for one SFType or -1 for all.
        ExecTypeNames(158) = "ExecReduceAntiStructural"
        ExecTypeVarCount(158) = 2
        ExecTypeVarName(158, 1) = "SFType (-1=all)"
        ExecTypeVarName(158, 2) = "Percentage (100=same. 50=less >100=more)"
        ExecTypeString(158) = 0
        ExecCategory(158) = 9

        'Category2
        ExecTypeNames(159) = "ExecReduceTroops"
        ExecTypeVarCount(159) = 4
        ExecTypeVarName(159, 1) = "SFType (-1=all)"
        ExecTypeVarName(159, 2) = "PeopleType (-1=all)"
        ExecTypeVarName(159, 3) = "Remove x%"
        ExecTypeVarName(159, 4) = "+ remove between 0-y% random"
        ExecTypeString(159) = 0
        ExecCategory(159) = 2

        'Category9 sftype & itemtype
        ExecTypeNames(160) = "OBSOLETE"
        ExecTypeVarCount(160) = 2
        ExecTypeVarName(160, 1) = "SFType"
        ExecTypeVarName(160, 2) = "Hitpoints"
        ExecTypeString(160) = 0
        ExecCategory(160) = -1

        'CAtegory9 SFTtype & itemtypes
        ExecTypeNames(161) = "ExecSFTypePower"
        ExecTypeVarCount(161) = 4
        ExecTypeVarName(161, 1) = "SFType"
        ExecTypeVarName(161, 2) = "Targetgroup# (-1=all)"
        ExecTypeVarName(161, 3) = "Attack score"
        ExecTypeVarName(161, 4) = "Defend score"
        ExecTypeString(161) = 0
        ExecCategory(161) = 9

        'Category 6 Logic & vars
        ExecTypeNames(162) = "CallFunction"
        ExecTypeVarCount(162) = 1
        ExecTypeVarName(162, 1) = "Name of function to call"
        ExecTypeString(162) = 0
        ExecCategory(162) = 6
        ExecDesc(162) = "Case of name does not matter, but must be exact otherwise. The tempvar900-999 and tempstring900-999 will be copied to the receiving function and can be " & _
                         "altered by it and will be returned back to the calling function. this way you dont have to use gamevars like in ExecExecute. (You can use these call by name " & _
                          "feature to make functionlibs that can be loaded by import all). Tempvar 0,1,4,5 are copied to called function, but not back again."

        'Category9 sfttype & itemtypes
        ExecTypeNames(163) = "ExecSFTypeDescription"
        ExecTypeVarCount(163) = 2
        ExecTypeVarName(163, 1) = "SFType#"
        ExecTypeVarName(163, 2) = "Description"
        ExecTypeString(163) = 0
        ExecCategory(163) = 9
        ExecDesc(163) = ""

        'CAtegory9 SFTtype & itemtypes
        ExecTypeNames(164) = "ExecSFTypeHP"
        ExecTypeVarCount(164) = 4
        ExecTypeVarName(164, 1) = "SFType"
        ExecTypeVarName(164, 2) = "Targetgroup# (-1=all)"
        ExecTypeVarName(164, 3) = "Attack HP"
        ExecTypeVarName(164, 4) = "Defend HP"
        ExecTypeString(164) = 0
        ExecCategory(164) = 9

        'Category9 sfttype & itemtypes
        ExecTypeNames(165) = "ExecSFTypeMoveType"
        ExecTypeVarCount(165) = 2
        ExecTypeVarName(165, 1) = "SFType#"
        ExecTypeVarName(165, 2) = "Type"
        ExecTypeString(165) = 0
        ExecCategory(165) = 9
        ExecDesc(165) = ""

        'Category9 sfttype & itemtypes
        ExecTypeNames(166) = "ExecSFTypeMoveRedux"
        ExecTypeVarCount(166) = 2
        ExecTypeVarName(166, 1) = "SFType#"
        ExecTypeVarName(166, 2) = "Redux"
        ExecTypeString(166) = 0
        ExecCategory(166) = 9
        ExecDesc(166) = ""

        'Category9 sfttype & itemtypes
        ExecTypeNames(167) = "ExecSetModelLastState"
        ExecTypeVarCount(167) = 3
        ExecTypeVarName(167, 1) = "SFType#"
        ExecTypeVarName(167, 2) = "Research#"
        ExecTypeVarName(167, 3) = "LastState (0=dont,1=gotit)"
        ExecTypeString(167) = 0
        ExecCategory(167) = 9
        ExecDesc(167) = ""

        '168 ExecItemTypeCost" - new

        'Category9 sfttype & itemtypes
        ExecTypeNames(169) = "ExecItemTypeCost"
        ExecTypeVarCount(169) = 4
        ExecTypeVarName(169, 1) = "ItemType#"
        ExecTypeVarName(169, 2) = "CostType(0=prod,1-5=regvar)"
        ExecTypeVarName(169, 3) = "New Value"
        ExecTypeVarName(169, 4) = "Ovverrule regvar# needed (or -1)"
        ExecTypeString(169) = 0
        ExecCategory(169) = 9
        ExecDesc(169) = "If you want to cancel a regimevar cost then specify new value=0 and it will remove the need completly."

        'Category9 sfttype & itemtypes
        ExecTypeNames(170) = "ExecSFTypeFuelUse"
        ExecTypeVarCount(170) = 3
        ExecTypeVarName(170, 1) = "SFType#"
        ExecTypeVarName(170, 2) = "ForMove (10ap)"
        ExecTypeVarName(170, 3) = "ForAttack (combatround)"
        ExecTypeString(170) = 0
        ExecCategory(170) = 9
        ExecDesc(170) = ""


        'Category 8 Modifying USnits
        ExecTypeNames(172) = "ExecSetHQ"
        ExecTypeVarCount(172) = 2
        ExecTypeVarName(172, 1) = "Unit"
        ExecTypeVarName(172, 2) = "HQ"
        ExecCategory(172) = 8

        'Category 6 Logic&gamevars
        ExecTypeNames(173) = "ExecSetMatrix"
        ExecTypeVarCount(173) = 2
        ExecTypeVarName(173, 1) = "Slot"
        ExecTypeVarName(173, 2) = "Operation"
        ExecCategory(173) = 6
        ExecDesc(173) = "You cannot set operation yet. For now it just subtracts 1 of the value and copies if higher then neighbour. Thus make sure to make a clearmatrix(0) and then set coordinates you want to spread out."

        ' Sets the owner of one hex.
        ExecTypeNames(174) = "ExecSetHexOwner"
        ExecTypeVarCount(174) = 3
        ExecTypeVarName(174, 1) = "X"
        ExecTypeVarName(174, 2) = "Y"
        ExecTypeVarName(174, 3) = "Owner #"
        ExecCategory(174) = 4

        'hasnother one after 180!!!
        'Category 8 Modifying units
        ExecTypeNames(176) = "ExecRemoveunit"
        ExecTypeVarCount(176) = 1
        ExecTypeVarName(176, 1) = "Unit #"
        ExecCategory(176) = 8
        ExecDesc(176) = "Removes specific Unit"

        'Category 10 Game
        ExecTypeNames(177) = "ExecSetTurnString"
        ExecTypeVarCount(177) = 1
        ExecTypeVarName(177, 1) = "Short String"
        ExecTypeString(177) = 0
        ExecCategory(177) = 10
        ExecDesc(177) = "if you set it to '' then it will not overrule the date or round. Keep the string short to make it fit."

        ' Column numbers start at 0, and the sort places the highest values at the bottom.
        ExecTypeNames(179) = "ExecSortStringListID"
        ExecTypeVarCount(179) = 2
        ExecTypeVarName(179, 1) = "StringListID#"
        ExecTypeVarName(179, 2) = "Column# to sort on"
        ExecTypeString(179) = 0
        ExecCategory(179) = 16
        ExecDesc(179) = "Remember first column is column 0. Highest ends at bottom, lowest at top."

        ' The result is clipped at 0 and at the hex's maximum entrenchment.
        ExecTypeNames(180) = "ExecChangeUnitEntrenchment"
        ExecTypeVarCount(180) = 2
        ExecTypeVarName(180, 1) = "Unit#"
        ExecTypeVarName(180, 2) = "-/+ entrenchment pts"
        ExecTypeString(180) = 0
        ExecCategory(180) = 8
        ExecDesc(180) = "Will auto cut at 0 or maximum entrench for sftype in hex.."

        'Category9 sfttype & itemtypes
        ExecTypeNames(181) = "ExecSetSFTypeVar"
        ExecTypeVarCount(181) = 3
        ExecTypeVarName(181, 1) = "SFType"
        ExecTypeVarName(181, 2) = "Var#"
        ExecTypeVarName(181, 3) = "Value"
        ExecTypeString(181) = 0
        ExecCategory(181) = 9
        ExecDesc(181) = ""

        ' Reads its hex from SetCardXY. The slots take a slot 0 to 3, an itemtype with -1 for
        ' nothing, a percentage and a 0/1 keep-remainder flag.
        ExecTypeNames(184) = "ExecSetProduction"
        ExecTypeVarCount(184) = 4
        ExecTypeVarName(184, 1) = "Slot(0-3)# "
        ExecTypeVarName(184, 2) = "Itemtype#"
        ExecTypeVarName(184, 3) = "Percentage(0-100)"
        ExecTypeVarName(184, 4) = "Keep remainder.0=no.1=yes"
        ExecCategory(184) = 15
        ExecDesc(184) = "Uses the location on the hex specified with SetCardXY. itemtype -1 = nothing."

        ' The shortname applies only when a historical unit is present.
        ExecTypeNames(185) = "ExecSetUnitName"
        ExecTypeVarCount(185) = 3
        ExecTypeVarName(185, 1) = "Unit#"
        ExecTypeVarName(185, 2) = "New Name"
        ExecTypeVarName(185, 3) = "Shortname"
        ExecCategory(185) = 8
        ExecDesc(185) = "Will set name of all belonging to units historical unit if using historical units. Shortname is only applied if historical unit is present."

        'Category 10 game
        ExecTypeNames(186) = "ExecDateMode"
        ExecTypeVarCount(186) = 2
        ExecTypeVarName(186, 1) = "0=rounds, 1=dates"
        ExecTypeVarName(186, 2) = "days per round"
        ExecCategory(186) = 10


        'Category 8 Modifying units
        ExecTypeNames(187) = "ExecUnitPeopleModify"
        ExecTypeVarCount(187) = 4
        ExecTypeVarName(187, 1) = "Unit #"
        ExecTypeVarName(187, 2) = "Change People# (-1=all)"
        ExecTypeVarName(187, 3) = "Too People#"
        ExecCategory(187) = 8
        ExecDesc(187) = "Change the people in the unit."

        'Category5
        ExecTypeNames(188) = "ExecSetUnitSelected"
        ExecTypeVarCount(188) = 1
        ExecTypeVarName(188, 1) = "Unit #"
        ExecCategory(188) = 5
        ExecDesc(188) = "Set the unitselected. -1= no unit selected."

        '=========CATEGORY7 AI===== do not renumber these...cause these resetting through group is used by AI loaded scenarios. "
        'They dont care.. they just call these numbers... scenarioeditor at 7.1 should recalculate to correct numbers though... "
        ExecTypeNames(189) = "ExecAIAutoChangeProd"
        ExecTypeVarCount(189) = 4
        ExecTypeVarName(189, 1) = "Location #"
        ExecTypeVarName(189, 2) = "From ItemType# (or -1)"
        ExecTypeVarName(189, 3) = "From AI Group (or -1)"
        ExecTypeVarName(189, 4) = "Too AI Group (-1=PP)"
        ExecCategory(189) = 74
        ExecDesc(189) = "Change the production in the town from X to Y. if you put -1 for aigroup the itemtype will be replaced. if itemtype is -1 too then the production will be set 100% to specified aigroup. keep in mind that the last course of action can overrule supply production for example.."

        ' The combat bonus ranges 0 to 999 percent and the movement bonus 0 to 100 percent.
        ExecTypeNames(190) = "ExecAICombatMoveMod"
        ExecTypeVarCount(190) = 3
        ExecTypeVarName(190, 1) = "Regime #"
        ExecTypeVarName(190, 2) = "Combat Bonus"
        ExecTypeVarName(190, 3) = "Movement Bonus"
        ExecCategory(190) = 74
        ExecDesc(190) = "Combat bonus can be everything between 0-999%, movement bonus between 0-100%."

        ' The role number runs 0 to 49 and sets that role's score for one SFType.
        ExecTypeNames(191) = "ExecAIChangeRoleScore"
        ExecTypeVarCount(191) = 3
        ExecTypeVarName(191, 1) = "SFType #"
        ExecTypeVarName(191, 2) = "AI Role # (0-49)"
        ExecTypeVarName(191, 3) = "New score"
        ExecCategory(191) = 74
        ExecDesc(191) = "Allows you to change AI role scores ingame so to influence AI production"
        'Category 17 Misc
        ExecTypeNames(192) = "ExecReloadGraphic"
        ExecTypeVarCount(192) = 2
        ExecTypeVarName(192, 1) = "Current filename"
        ExecTypeVarName(192, 2) = "New filename"
        ExecCategory(192) = 17
        ExecDesc(192) = "expert use only. part or whole of filename (current filename) is looked for in all loaded graphics and replaced by new filename. use only the filename itself like 'background2.png' for the file to be replaced. use only filename like 'background2b.png' for the string that replaces it. "

        '=========CATEGORY7 AI===== do not renumber these...cause these resetting through group is used by AI loaded scenarios. "
        'AI Category 7
        ExecTypeNames(193) = "ExecAIProductionResourceComplient"
        ExecTypeVarCount(193) = 0
        ExecDesc(193) = "Will call the AI function that makes sure that production is research complient. If rulevar(875) is active this is called by AI after setting production. However " & _
                        "if you script the production with events you might want to call this function add the end of that scripting in some scenarios or give the AI unlimited resources instead."
        ExecCategory(193) = 74

        ' Sets an offer between two regimes to 0 (cancel) or 1 (offer) without sending a message.
        ExecTypeNames(194) = "ExecChangeDipOffer"
        ExecTypeVarCount(194) = 3
        ExecTypeVarName(194, 1) = "RegimeNr1"
        ExecTypeVarName(194, 2) = "RegimeNr2"
        ExecTypeVarName(194, 3) = "Diplomatic Offer # (0=none or 1=offer)"
        ExecCategory(194) = 1
        ExecDesc(194) = "Does not give message. You have to that manually. Sets the offer mode to either 0= cancel offer or 1=give offer"

        ' Adds a fourth slot choosing modifier 1 to 4, unlike the "[old]" exec 10.
        ExecTypeNames(195) = "ExecChangePeopleProdMod [new]"
        ExecTypeVarCount(195) = 4
        ExecTypeVarName(195, 1) = "People#"
        ExecTypeVarName(195, 2) = "PeopleGroupOwner#"
        ExecTypeVarName(195, 3) = "New Prod Mod in %"
        ExecTypeVarName(195, 4) = "Which ProdMod? 1,2,3,4?"
        ExecCategory(195) = 1

        'Category 4 hex
        ExecTypeNames(196) = "ExecLocationTypeStats"
        ExecTypeVarCount(196) = 4
        ExecTypeVarName(196, 1) = "LocType#"
        ExecTypeVarName(196, 2) = "MaxProd"
        ExecTypeVarName(196, 3) = "Structural Pts"
        ExecTypeVarName(196, 4) = "Autorepair Pts"
        ExecCategory(196) = 4
        ExecDesc(196) = "fill in -1 in one of the fields to not change it."

        ' Label exec with X,Y, a type from 0 to 10 and the text in the fourth slot.
        ExecTypeNames(197) = "ExecSetLabel"
        ExecTypeVarCount(197) = 4
        ExecTypeVarName(197, 1) = "X "
        ExecTypeVarName(197, 2) = "Y"
        ExecTypeVarName(197, 3) = "Type (0-10)"
        ExecTypeVarName(197, 4) = "String"
        ExecCategory(197) = 4
        ExecDesc(197) = "Slot 1 is always used. Auto complete is used and name can stretch several hexes."

        ' Zero-parameter hex exec that clears every label.
        ExecTypeNames(198) = "ExecClearAllLabels"
        ExecTypeVarCount(198) = 0
        ExecCategory(198) = 4

        ' Mutates a random percentage of the source type, with -1 on the target removing it. The
        ' changed count is left in tempvar 999.
        ExecTypeNames(199) = "ExecMutateRandomSFType"
        ExecTypeVarCount(199) = 4
        ExecTypeVarName(199, 1) = "People (-1=all)"
        ExecTypeVarName(199, 2) = "Random percentage"
        ExecTypeVarName(199, 3) = "From Sftype#"
        ExecTypeVarName(199, 4) = "Too Sftype# (-1=remove)"
        ExecCategory(199) = 2
        ExecDesc(199) = "The random percentage determines ammount of sftype to mutate. After completion sets # of changed individuals in tempvar[999]."

        ' The percentage is a per-individual chance, so the amount actually removed varies.
        ExecTypeNames(200) = "ExecRemoveTroopsGlobal"
        ExecTypeVarCount(200) = 4
        ExecTypeVarName(200, 1) = "SFType group (-1=all)"
        ExecTypeVarName(200, 2) = "People (-1=all)"
        ExecTypeVarName(200, 3) = "Reinforcement Type (-1=all)"
        ExecTypeVarName(200, 4) = "Percentage to remove"
        ExecCategory(200) = 2
        ExecDesc(200) = "Remove percentage is not exact in this function... its the chance for each individual that it will be removed."

        ' Reads its drop hex from SetCardXY, like exec 184.
        ExecTypeNames(201) = "ExecGiveReinforcement2"
        ExecTypeVarCount(201) = 4
        ExecTypeVarName(201, 1) = "SFType#"
        ExecTypeVarName(201, 2) = "People#"
        ExecTypeVarName(201, 3) = "Experience"
        ExecTypeVarName(201, 4) = "Multiplier"
        ExecCategory(201) = 2
        ExecDesc(201) = "Uses SetCardXY for coordinate to drop troops input."

        ' Same keep-lower rule as ExecSetSupplyMatrix but for a move type, so clear the slot to
        ' 9999 first.
        ExecTypeNames(202) = "ExecSetMoveMatrix"
        ExecTypeVarCount(202) = 4
        ExecTypeVarName(202, 1) = "Source X"
        ExecTypeVarName(202, 2) = "Source Y"
        ExecTypeVarName(202, 3) = "AreaSlot #"
        ExecTypeVarName(202, 4) = "MoveType #"
        ExecCategory(202) = 6
        ExecDesc(202) = "Sets movecost value on each hex for specified movetype. if not reachable will be set to 9999. It will not overwrite a lower value with a higher value. So make sure you " & _
                        "set the areaslot matrix to 9999 before you call. this is done to allow multiple sources for making the matrix. The matrix is calculated for the regime that owns the hex."

        ' Recon points spread to the hex and its neighbours for one regime.
        ExecTypeNames(207) = "ExecSetReconUnit"
        ExecTypeVarCount(207) = 4
        ExecTypeVarName(207, 1) = "X"
        ExecTypeVarName(207, 2) = "Y"
        ExecTypeVarName(207, 3) = "RegNr"
        ExecTypeVarName(207, 4) = "Recon points"
        ExecCategory(207) = 1
        ExecDesc(207) = "Sets recon for this regime only on this hex and all its neighbours up to range. Uses the ammount of recon points the specified unit# has."


        ' The exec count is 210, above the highest index filled here (207). Indices such as 83 to
        ' 88, 93, 103, 104 and those after 207 get no entry.
        ExecTypeCount = 210
    End Sub
#End Region

End Class
