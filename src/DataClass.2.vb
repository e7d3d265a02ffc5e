' Fills the DataClass rule tables with built-in defaults: RuleString holds each rule index's
' label, RuleVar its numeric value and RuleGroup the category it is listed under, while
' RuleVersion is set to 0 for a subset. SetDefaultRules first clears every slot from 0 to
' RuleCounter and then writes each known rule by index, so a later write to an index replaces an
' earlier one. With namesonly True, no RuleVar value is touched, so labels and groups can be
' refreshed without losing a scenario's settings. The comment banners only divide the listing; a
' rule's category is the RuleGroup value actually assigned, which sometimes differs from the
' banner above it.
Option Strict Off
Option Explicit On
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

#Region "SetDefaultRules"
    ''' <summary>
    ''' Rebuilds RuleString and RuleGroup, and also RuleVar unless namesonly is True. In names-only
    ''' mode every RuleVar write is skipped, including the initial clear. RuleGroup is also not
    ''' cleared in that mode, but each listed rule's group is still written. Listed rules therefore
    ''' get their current group, while unlisted indices keep their old group and lose their label.
    ''' RuleVersion is never cleared here; only the rules that assign it are set to 0, in either
    ''' mode.
    ''' </summary>
    Public Sub SetDefaultRules(Optional ByVal namesonly As Boolean = False)
        Dim i As Integer

        ' The bound is inclusive, so RuleCounter + 1 slots are cleared, and each array must be
        ' indexable up to RuleCounter. Any index written below that lies above RuleCounter is not
        ' cleared by this loop; it is only overwritten where it is listed.
        For i = 0 To RuleCounter
            ' Values are zeroed only in a full reset; in names-only mode the scenario's existing
            ' values survive this loop and every guarded write below.
            If namesonly = False Then RuleVar(i) = 0
            ' Labels are always cleared, so any index not given a label below ends up with an
            ' empty string.
            RuleString(i) = ""
            ' Unlike RuleString, the group is kept in names-only mode; the unconditional RuleGroup
            ' writes below then restore groups only for listed indices.
            If namesonly = False Then RuleGroup(i) = 0
        Next i


        ' This block of OBSOLETE entries runs first. Index 2 is assigned again in the GROUP1
        ' block, and because the later write wins, rule 2 ends as the rail transfer rule with
        ' value 2 and group 1, not OBSOLETE, 6 and 0.
        RuleString(2) = "OBSOLETE"
        ' With namesonly False this 6 is stored and later replaced by 2; with namesonly True
        ' neither write happens.
        If namesonly = False Then RuleVar(2) = 6
        ' Group 0 is given to obsolete, disabled or unlabeled slots, here and at 76, 243, 314, 508
        ' and 514, keeping them apart from the numbered categories.
        RuleGroup(2) = 0

        ' Index 34 is not written again later, so its OBSOLETE label and 0.25 value stand in the
        ' final table; the same holds for 39, 45, 62, 71, 72, 6 and 43.
        RuleString(34) = "OBSOLETE"
        If namesonly = False Then RuleVar(34) = 0.25
        RuleGroup(34) = 0

        RuleString(39) = "OBSOLETE"
        If namesonly = False Then RuleVar(39) = 5
        RuleGroup(39) = 0

        RuleString(45) = "OBSOLETE"
        If namesonly = False Then RuleVar(45) = 0.25
        RuleGroup(45) = 0

        RuleString(62) = "OBSOLETE"
        If namesonly = False Then RuleVar(62) = 50
        RuleGroup(62) = 0

        RuleString(71) = "OBSOLETE"
        If namesonly = False Then RuleVar(71) = 0.5
        RuleGroup(71) = 0

        RuleString(72) = "OBSOLETE"
        If namesonly = False Then RuleVar(72) = 1
        RuleGroup(72) = 0

        ' Index 76 gets a value and a group but an empty label, which is the same label the
        ' clearing loop already left. The explicit write makes its default of 100 part of a full
        ' reset.
        RuleString(76) = ""
        If namesonly = False Then RuleVar(76) = 100
        RuleGroup(76) = 0

        RuleString(6) = "OBSOLETE"
        If namesonly = False Then RuleVar(6) = 0.2
        RuleGroup(6) = 0

        RuleString(43) = "OBSOLETE"
        If namesonly = False Then RuleVar(43) = 1
        RuleGroup(43) = 0
        '_____________________________________
        'GROUP1
        '_____________________________________

        RuleString(0) = "Land Transfer Movement Type Nr used"
        ' Rules 0, 1 and 2 hold movement type numbers according to their labels, so their defaults
        ' are identifiers rather than amounts. Changing one selects a different type instead of
        ' scaling anything.
        If namesonly = False Then RuleVar(0) = 2
        RuleGroup(0) = 1 'land transfer movementtype

        RuleString(1) = "Sea Tranfer Movement Type Nr used"
        If namesonly = False Then RuleVar(1) = 8
        RuleGroup(1) = 1 'sea transfer movementtype

        RuleString(2) = "Rail Transfer Movement Type Nr used"
        ' This is the second and final write to index 2, replacing the OBSOLETE entry set at the
        ' start.
        If namesonly = False Then RuleVar(2) = 2
        RuleGroup(2) = 1 'rail transfer movementtype

        RuleString(3) = "Supply Action Point Range"
        ' Supply range is 250 AP, against a transfer range of 1000 at rule 78, so by default a
        ' transfer reaches four times as far in action points as supply does.
        If namesonly = False Then RuleVar(3) = 250
        RuleGroup(3) = 1 'supply range

        RuleString(38) = "Use which landscapetype for unit movementtype logo prediction"
        If namesonly = False Then RuleVar(38) = 0
        RuleGroup(38) = 1

        RuleString(78) = "Transfer Action Point Range"
        If namesonly = False Then RuleVar(78) = 1000
        RuleGroup(78) = 1

        ' MoveGroup2 is used as an index in the same way as a literal. If its value equals a
        ' literal index written later, that later write replaces this rule.
        RuleString(MoveGroup2) = "Supply Movement Type Nr used"
        If namesonly = False Then RuleVar(MoveGroup2) = 9
        RuleGroup(MoveGroup2) = 1

        ' Group 14 is assigned here under the GROUP1 banner. These map-display rules are listed
        ' with the other group-14 rules, not with group 1.
        RuleString(148) = "Show Big VPs on Mini & Strategic Map (=>x vp)"
        ' The big-VP threshold of 5 sits above the small-VP threshold of 1 at rule 149. By the
        ' labels, a location worth 3 VP meets only the small threshold, while one worth 5 or more
        ' meets the big one.
        If namesonly = False Then RuleVar(148) = 5
        RuleGroup(148) = 14

        RuleString(149) = "Show small VPs on Mini & Strategic Map (=>x vp)"
        If namesonly = False Then RuleVar(149) = 1
        RuleGroup(149) = 14

        RuleString(302) = "Highlighted hex color white (0) - black(1)"
        If namesonly = False Then RuleVar(302) = 0
        RuleGroup(302) = 14

        RuleString(306) = "Highlighted hex color alpha value (default 0.3 put higher for more color)"
        ' For this 0.3 default, and the other 0.x defaults, to be kept as written, RuleVar's
        ' element type must hold fractions.
        If namesonly = False Then RuleVar(306) = 0.3
        RuleGroup(306) = 14

        ' Switch rules like this one use 0 for off, so a full reset turns the rule off.
        RuleString(312) = "Production can only arrive at HQ in own hex.. 0=off, 1=rule in effect."
        If namesonly = False Then RuleVar(312) = 0
        RuleGroup(312) = 1

        ' Rules 857 and 858 both default to 9, one as a movement type number and one as an AP
        ' range according to their labels. The equal values are independent settings.
        RuleString(857) = "Airsupply Supply MovementType"
        If namesonly = False Then RuleVar(857) = 9
        RuleGroup(857) = 1

        RuleString(858) = "Airsupply Supply Range in AP"
        If namesonly = False Then RuleVar(858) = 9
        RuleGroup(858) = 1

        ' Rules 851 to 856 form pairs for land, navy and rail capacity: the odd index names a
        ' regimevar and the following even index gives the quantity per 1000 CAP points. All six
        ' default to 0.
        RuleString(851) = "LandCap use costs Regimevar #"
        If namesonly = False Then RuleVar(851) = 0
        RuleGroup(851) = 1

        RuleString(852) = "LandCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then RuleVar(852) = 0
        RuleGroup(852) = 1

        RuleString(853) = "NavyCap use costs Regimevar #"
        If namesonly = False Then RuleVar(853) = 0
        RuleGroup(853) = 1

        RuleString(854) = "NavyCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then RuleVar(854) = 0
        RuleGroup(854) = 1

        RuleString(855) = "RailCap use costs Regimevar #"
        If namesonly = False Then RuleVar(855) = 0
        RuleGroup(855) = 1

        RuleString(856) = "RailCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then RuleVar(856) = 0
        RuleGroup(856) = 1


        '_____________________________________
        'GROUP2
        '_____________________________________
        RuleString(8) = "Minimum Recon Pts needed to see anything / Free recon points for owned hex"
        ' Group 2 gathers recon, ZOC and capture rules. The label gives rule 8 two roles, the
        ' minimum recon points to see anything and the free recon points on an owned hex, and both
        ' read this one value of 2.
        If namesonly = False Then RuleVar(8) = 2
        RuleGroup(8) = 2

        RuleString(9) = "Minimum Zoc Pts needed to capture an enemy hex"
        ' Capturing an enemy hex needs 4 ZOC points by default, against 1 for a neutral hex at
        ' rule 10.
        If namesonly = False Then RuleVar(9) = 4
        RuleGroup(9) = 2

        RuleString(10) = "Minimum Zoc Pts needed to capture a neutral hex"
        If namesonly = False Then RuleVar(10) = 1
        RuleGroup(10) = 2

        RuleString(11) = "Recon Dist 1 Modifier"
        ' Recon modifiers 11 to 14 cover distances 1 to 4 and fall 1, 0.25, 0.05 and 0.01. Each
        ' step down is a factor of 4, then 5, then 5 below the one before.
        If namesonly = False Then RuleVar(11) = 1
        RuleGroup(11) = 2

        RuleString(12) = "Recon Dist 2 Modifier"
        If namesonly = False Then RuleVar(12) = 0.25
        RuleGroup(12) = 2

        RuleString(13) = "Recon Dist 3 Modifier"
        If namesonly = False Then RuleVar(13) = 0.05
        RuleGroup(13) = 2

        RuleString(14) = "Recon Dist 4 Modifier"
        If namesonly = False Then RuleVar(14) = 0.01
        RuleGroup(14) = 2

        RuleString(21) = "Zoc Dist 1 Modifier"
        ' ZOC modifiers 21 to 24 default to 1, 0, 0 and 0, so only distance 1 has a non-zero ZOC
        ' default.
        If namesonly = False Then RuleVar(21) = 1
        RuleGroup(21) = 2

        RuleString(22) = "Zoc Dist 2 Modifier"
        If namesonly = False Then RuleVar(22) = 0
        RuleGroup(22) = 2

        RuleString(23) = "Zoc Dist 3 Modifier"
        If namesonly = False Then RuleVar(23) = 0
        RuleGroup(23) = 2

        RuleString(24) = "Zoc Dist 4 Modifier"
        If namesonly = False Then RuleVar(24) = 0
        RuleGroup(24) = 2

        RuleString(40) = "X times more ZOC points needed than enemy ZOC pts to capture a hex"
        ' With a factor of 4, a side facing 10 enemy ZOC points in a hex would need 40 of its own
        ' to capture it, on the label's reading.
        If namesonly = False Then RuleVar(40) = 4
        RuleGroup(40) = 2

        RuleString(55) = "Minimal Recon Pts needed for partial Info on Unit"
        ' Partial unit info needs 30 recon points and full info needs 250 at rule 56. Keeping 30
        ' below 250 leaves a band from 30 up to 250 where, by the labels, only partial info
        ' applies.
        If namesonly = False Then RuleVar(55) = 30
        RuleGroup(55) = 2

        RuleString(56) = "Recon Pts needed for full Info on Unit"
        If namesonly = False Then RuleVar(56) = 250
        RuleGroup(56) = 2

        RuleString(79) = "Auto Conquer neutral hex start of turn (1=yes)"
        If namesonly = False Then RuleVar(79) = 1
        RuleGroup(79) = 2

        RuleString(307) = "Minimum Power Points needed to capture enemy hex"
        ' Besides the ZOC thresholds, capturing an enemy hex also has a power-point minimum of 10,
        ' according to this label.
        If namesonly = False Then RuleVar(307) = 10
        RuleGroup(307) = 2

        RuleString(323) = "AP Penalty for entering enemy ZOC. Double value for crossing river into enemy ZOC."
        ' The label doubles the penalty for crossing a river into enemy ZOC, so the default of 1
        ' becomes 2 in that case.
        If namesonly = False Then RuleVar(323) = 1
        RuleGroup(323) = 2

        RuleString(840) = "Keep original owner for correct ally ownership returning with reconquest. 0=no 1=yes."
        If namesonly = False Then RuleVar(840) = 1
        RuleGroup(840) = 2

        RuleString(843) = "Call event# after move,production or battle. 0=no. 1=event #."
        If namesonly = False Then RuleVar(843) = 1
        RuleGroup(843) = 2

        RuleString(901) = "No ZOC capture of ANY locations. 0=off. 1=on."
        ' Rules 901 and 902 default on (1), unlike most of the switches here. A full reset
        ' therefore disables ZOC capture of locations and engineer repair of locations, by the
        ' labels.
        If namesonly = False Then RuleVar(901) = 1
        RuleGroup(901) = 2

        RuleString(902) = "Disable that engineers can repair locations. 0=normal. 1=disabled."
        If namesonly = False Then RuleVar(902) = 1
        RuleGroup(902) = 2

        RuleString(874) = "Hide labels + loc.names on shrowded hexes with peek-info? 0=no. 1=yes."
        ' Rule 874 also defaults on and is placed in group 2 with the recon rules, not with the
        ' group-14 display rules.
        If namesonly = False Then RuleVar(874) = 1
        RuleGroup(874) = 2

        '_____________________________________
        'GROUP3
        '_____________________________________

        RuleString(33) = "Supply Weight"
        ' Group 3 holds supply rules; Supply Weight defaults to the fraction 0.1.
        If namesonly = False Then RuleVar(33) = 0.1
        RuleGroup(33) = 3

        RuleString(41) = "Excess Supply at HQ uses MovementType Nr"
        If namesonly = False Then RuleVar(41) = 0
        RuleGroup(41) = 3

        RuleString(51) = "only 75% supply at Action Point distance"
        ' Rules 51 to 53 are AP distance thresholds in rising order, 100, 150 and 200, paired with
        ' falling supply shares of 75%, 50% and 25%. By the labels, a unit 120 AP away is past
        ' only the first threshold and gets 75%, while one 210 AP away gets 25%.
        If namesonly = False Then RuleVar(51) = 100
        RuleGroup(51) = 3

        RuleString(52) = "only 50% supply at Action Point distance"
        If namesonly = False Then RuleVar(52) = 150
        RuleGroup(52) = 3

        RuleString(53) = "only 25% supply at Action Point distance"
        If namesonly = False Then RuleVar(53) = 200
        RuleGroup(53) = 3

        RuleString(77) = "1 Supply Point Costs X Production Points (for calculation of upgrade cost)"
        ' Rule 77 is a conversion rate. At 3, an upgrade needing 10 supply points is costed as 30
        ' production points by the label.
        If namesonly = False Then RuleVar(77) = 3
        RuleGroup(77) = 3

        RuleString(82) = "ActionPoint penalty for  from sea to land without port"
        If namesonly = False Then RuleVar(82) = 100
        RuleGroup(82) = 3

        RuleString(303) = "Anti Supply Point Multiplier if on sea hex next to enemy port."
        ' Rule 303 multiplies anti supply points by 20 next to an enemy port. Rule 309 defaults to
        ' 0, which keeps anti-supply transfer losses off for land transfers.
        If namesonly = False Then RuleVar(303) = 20
        RuleGroup(303) = 3

        RuleString(309) = "Enable transfer losses for Anti Supply on land transfers too (0=no, 1=yes)"
        If namesonly = False Then RuleVar(309) = 0
        RuleGroup(309) = 3

        '_____________________________________
        'GROUP4
        '_____________________________________

        RuleString(7) = "Bridge Structural Pts"
        ' Group 4 covers bridges, roads, engineering and movement costs; a bridge gets 500
        ' structural points by default.
        If namesonly = False Then RuleVar(7) = 500
        RuleGroup(7) = 4

        RuleString(32) = "RoadType your engineers can build. (-1 = no bridge/no road building)"
        ' Rule 32 uses -1 as its off value, so the default of 0 is a real road type index, not
        ' "none". Rule 822 uses the same -1 convention.
        If namesonly = False Then RuleVar(32) = 0
        RuleGroup(32) = 4

        RuleString(4) = "Enemy Territory entry extra AP cost"
        ' Entering enemy territory costs 10 extra AP by default; compare rule 323's enemy ZOC
        ' entry penalty of 1.
        If namesonly = False Then RuleVar(4) = 10
        RuleGroup(4) = 4

        RuleString(44) = "Minimum Action Points for navy left if out of supply."
        If namesonly = False Then RuleVar(44) = 30
        RuleGroup(44) = 4

        RuleString(305) = "Bridges cannot be destroyed by combat (see 505 for engineers). 0=no , 1=yes"
        ' Rule 305's label points to rule 505, linking this combat switch to the group-12 "Disable
        ' Blow Bridge" setting for engineers.
        If namesonly = False Then RuleVar(305) = 0
        RuleGroup(305) = 4

        RuleString(308) = "Dont show broken bridges sprites. 0=no show them , 1=yes hide broken bridge"
        If namesonly = False Then RuleVar(308) = 0
        RuleGroup(308) = 4

        RuleString(320) = "Only allow bridge building if road is already on both sides. 0=no , 1=yes"
        If namesonly = False Then RuleVar(320) = 0
        RuleGroup(320) = 4

        RuleString(321) = "Lose EP on movement. 0=no , 1=yes"
        If namesonly = False Then RuleVar(321) = 0
        RuleGroup(321) = 4

        RuleString(814) = "Allow Free Movement (0=no/1=yes)"
        ' The switches 305, 308, 320, 321, 814, 819 and 868 all default to 0, so a full reset
        ' leaves each of them off.
        If namesonly = False Then RuleVar(814) = 0
        RuleGroup(814) = 4

        RuleString(819) = "Build locations by player or AI start with 0 structural points.0=no. 1=yes"
        If namesonly = False Then RuleVar(819) = 0
        RuleGroup(819) = 4

        RuleString(868) = "Engineer can only build location on hex without AP Penalty. 0=no , 1=yes"
        If namesonly = False Then RuleVar(868) = 0
        RuleGroup(868) = 4

        RuleString(822) = "Road/Bridge building regimevar type Cost.-1=none "
        ' Rule 822 uses -1 for no cost type, so the default of 0 selects regimevar type 0. The
        ' quantities at 823 and 825 both default to 0, and the 823 label reads 0 as none.
        If namesonly = False Then RuleVar(822) = 0
        RuleGroup(822) = 4

        RuleString(823) = "Road Cost. Regimevar Qty. 0=none"
        If namesonly = False Then RuleVar(823) = 0
        RuleGroup(823) = 4

        RuleString(825) = "Bridge resource cost"
        If namesonly = False Then RuleVar(825) = 0
        RuleGroup(825) = 4

        '_____________________________________
        'GROUP5
        '_____________________________________

        RuleString(48) = "Readiness modifier for assigning new HQ"
        ' Group 5 readiness modifiers default as follows: a transfer within the same HQ keeps
        ' 0.75, a new HQ 0.5, a strategic transfer 0.5, and a transfer outside the HQ 0.25. The
        ' outside transfer therefore has the lowest factor.
        If namesonly = False Then RuleVar(48) = 0.5
        RuleGroup(48) = 5

        RuleString(49) = "Readiness modifier for transfer to same HQ unit"
        If namesonly = False Then RuleVar(49) = 0.75
        RuleGroup(49) = 5

        RuleString(50) = "Readiness modifier for transfer outside HQ"
        If namesonly = False Then RuleVar(50) = 0.25
        RuleGroup(50) = 5

        RuleString(59) = "Max Readiness increase compared to before autodrop"
        ' Rules 59 to 61 bound readiness: 10 is the floor, the autodrop is 40% before supply, and
        ' the rise after the drop is capped at 30 above the earlier value, by the labels.
        If namesonly = False Then RuleVar(59) = 30
        RuleGroup(59) = 5

        RuleString(60) = "Minimum readiness allowed"
        If namesonly = False Then RuleVar(60) = 10
        RuleGroup(60) = 5

        RuleString(61) = "Autodrop Readiness  in % , before supply"
        If namesonly = False Then RuleVar(61) = 40
        RuleGroup(61) = 5

        RuleString(131) = "Readiness modifier for strategic transfer"
        If namesonly = False Then RuleVar(131) = 0.5
        RuleGroup(131) = 5
        '_____________________________________
        'GROUP6
        '_____________________________________
        RuleString(36) = "Officer Xp loss with transfers/ getting new troops"
        ' Group 6 covers experience, morale recovery and engineer point saving; the 0.25 here is a
        ' fractional XP loss.
        If namesonly = False Then RuleVar(36) = 0.25
        RuleGroup(36) = 6

        RuleString(42) = "Max turns Engineer Points can be saved up"
        If namesonly = False Then RuleVar(42) = 5
        RuleGroup(42) = 6

        RuleString(63) = "Free XP up to xp point limit"
        ' Free XP is granted up to 40 XP at no more than 10 per turn, by the labels. An officer at
        ' 35 reaches the limit with 5 more, and one at 0 needs at least 4 turns.
        If namesonly = False Then RuleVar(63) = 40
        RuleGroup(63) = 6

        RuleString(64) = "Max Free XP a turn"
        If namesonly = False Then RuleVar(64) = 10
        RuleGroup(64) = 6

        RuleString(65) = "Max normal Morale recovery per turn of basemorale value"
        If namesonly = False Then RuleVar(65) = 0.25
        RuleGroup(65) = 6

        RuleString(75) = "XP modifier for staff of combat individual xp at 100% staff level"
        If namesonly = False Then RuleVar(75) = 1
        RuleGroup(75) = 6

        RuleString(80) = "Xp growth modifier. is used as (0.xmod)^X"
        If namesonly = False Then RuleVar(80) = 1.5
        RuleGroup(80) = 6

        RuleString(81) = "Max XP allowed "
        ' Max XP of 100 sits above the free-XP limit of 40 at rule 63.
        If namesonly = False Then RuleVar(81) = 100
        RuleGroup(81) = 6

        '_____________________________________
        'GROUP7
        '_____________________________________
        RuleString(46) = "PP Cost for formation"
        ' Group 7 costs: a formation costs 1 PP and an HQ costs 3 PP by default.
        If namesonly = False Then RuleVar(46) = 1
        RuleGroup(46) = 7

        RuleString(47) = "PP Cost for HQ"
        If namesonly = False Then RuleVar(47) = 3
        RuleGroup(47) = 7

        ' Rule 314 is labeled DISABLEd and placed in group 0 with the obsolete slots.
        RuleString(314) = "DISABLEd"
        If namesonly = False Then RuleVar(314) = 0
        RuleGroup(314) = 0


        RuleString(818) = "Declare War costs(0=no pp, >0 = X pp)"
        ' Rule 818 goes into group 15, not group 7, although it sits under the GROUP7 banner. The
        ' default of 0 means declaring war costs nothing.
        If namesonly = False Then RuleVar(818) = 0
        RuleGroup(818) = 15

        '_____________________________________
        'GROUP8
        '_____________________________________
        RuleString(73) = "Distance (in hex) at which hq pow mod stays 100%"
        ' HQ power stays full out to 2 hexes and drops 20% for each step beyond. An HQ 4 hexes
        ' away is two steps out, giving 100 − 2 × 20 = 60% if the drop is linear as the label
        ' words it.
        If namesonly = False Then RuleVar(73) = 2
        RuleGroup(73) = 8

        RuleString(74) = "-X% for hq pow for every distance step beyond 100% distance "
        If namesonly = False Then RuleVar(74) = 20
        RuleGroup(74) = 8

        RuleString(140) = "Basic staff 100%level and hqpow combat modifier in + 0.x "
        If namesonly = False Then RuleVar(140) = 0.5
        RuleGroup(140) = 8

        RuleString(141) = "Basic staff at 100%level and hqpow morale modifier in 0.x "
        If namesonly = False Then RuleVar(141) = 0.25
        RuleGroup(141) = 8

        RuleString(304) = "Max number of HQs in a chain of command. 0=no limit. >0=specified limit."
        ' Rule 304 uses 0 for no limit, so the default of 3 caps a chain of command at three HQs.
        If namesonly = False Then RuleVar(304) = 3
        RuleGroup(304) = 8

        '_____________________________________
        'GROUP9
        '_____________________________________
        RuleString(5) = "Bridge attack river penalty modifier"
        ' Group 9 is the combat group and the largest block in this method.
        If namesonly = False Then RuleVar(5) = 0.5
        RuleGroup(5) = 9

        RuleString(30) = "Hex minimum StackMax"
        If namesonly = False Then RuleVar(30) = 100
        RuleGroup(30) = 9

        RuleString(31) = "AttackMax Per Hexside in FrontagePts"
        If namesonly = False Then RuleVar(31) = 50
        RuleGroup(31) = 9

        RuleString(35) = "PowerPts Destroyed gives 1 officer XP"
        If namesonly = False Then RuleVar(35) = 5
        RuleGroup(35) = 9

        RuleString(37) = "Equal to this morale = capitulation chance rnd()>rdn/301 IF also Rdn < rulevar(301)"
        ' The label ties rule 37 to rule 301: morale at or below 10 and readiness below 25 are the
        ' two conditions it names for the capitulation check.
        If namesonly = False Then RuleVar(37) = 10
        RuleGroup(37) = 9

        RuleString(70) = "Panic chance if more casualties than morale can cope"
        If namesonly = False Then RuleVar(70) = 0.25
        RuleGroup(70) = 9

        ' LandscapeGroup1 is used as an index here. As with the other named indices, a later
        ' literal write to the same index would replace this rule.
        RuleString(LandscapeGroup1) = "Allow Air Move/Bombing/Recon/Paradrop missions into shroud? (1=yes)"
        If namesonly = False Then RuleVar(LandscapeGroup1) = 1
        RuleGroup(LandscapeGroup1) = 9
        RuleString(101) = "Counter Attack modifier for attacker on land"
        ' Among counter attack modifiers 101 to 104, only the attacker on land is reduced, to 0.5;
        ' the defender on land and both sides on sea or air stay at 1.
        If namesonly = False Then RuleVar(101) = 0.5
        RuleGroup(101) = 9

        RuleString(102) = "Counter Attack modifier for defender on land"
        If namesonly = False Then RuleVar(102) = 1
        RuleGroup(102) = 9

        RuleString(103) = "Counter Attack modifier for attacker on sea/air"
        If namesonly = False Then RuleVar(103) = 1
        RuleGroup(103) = 9

        RuleString(104) = "Counter Attack modifier for defender on sea/air"
        If namesonly = False Then RuleVar(104) = 1
        RuleGroup(104) = 9

        RuleString(105) = "Flak assistance outside own hex modifier"
        If namesonly = False Then RuleVar(105) = 0.5
        RuleGroup(105) = 9

        RuleString(106) = "Attacker max readiness penalty if attacking"
        If namesonly = False Then RuleVar(106) = 1
        RuleGroup(106) = 9

        RuleString(107) = "Defender max readiness penalty if attacking"
        If namesonly = False Then RuleVar(107) = 0.5
        RuleGroup(107) = 9

        RuleString(108) = "Landsurprise defender modifier"
        ' Rules 108 to 111 are defender or rebel multipliers above 1. Paradrop and amphibious
        ' defence default to 3, and land surprise and rebel advantage default to 2.
        If namesonly = False Then RuleVar(108) = 2
        RuleGroup(108) = 9

        RuleString(109) = "Paradrop defender modifier"
        If namesonly = False Then RuleVar(109) = 3
        RuleGroup(109) = 9

        RuleString(110) = "Amphibious asault defender modifier"
        If namesonly = False Then RuleVar(110) = 3
        RuleGroup(110) = 9

        RuleString(111) = "Rebel Advantage modifier"
        If namesonly = False Then RuleVar(111) = 2
        RuleGroup(111) = 9

        RuleString(112) = "Modifier if shooting at orderly retreating attacker"
        ' Rules 112 to 115 scale fire at retreating or panicking troops: 0.25 against retreating
        ' attackers, 1 against retreating defenders, 1 against panicking attackers and 2 against
        ' panicking defenders.
        If namesonly = False Then RuleVar(112) = 0.25
        RuleGroup(112) = 9

        RuleString(113) = "Modifier if shooting at orderly retreating defender"
        If namesonly = False Then RuleVar(113) = 1
        RuleGroup(113) = 9

        RuleString(114) = "Modifier if shooting at panicking attacker"
        If namesonly = False Then RuleVar(114) = 1
        RuleGroup(114) = 9

        RuleString(115) = "Modifier if shooting at panicking defender"
        If namesonly = False Then RuleVar(115) = 2
        RuleGroup(115) = 9

        RuleString(116) = "Max readiness penalty on hitpoints for defending individual"
        If namesonly = False Then RuleVar(116) = 0.25
        RuleGroup(116) = 9

        RuleString(117) = "Minimal xp modifier due to powerpoint difference"
        ' Rules 117 and 118 bound the XP modifier from a power-point difference to the range 0.1
        ' to 3, with the minimum kept below the maximum.
        If namesonly = False Then RuleVar(117) = 0.1
        RuleGroup(117) = 9

        RuleString(118) = "Maximal xp modifier due to powerpoint difference"
        If namesonly = False Then RuleVar(118) = 3
        RuleGroup(118) = 9

        RuleString(119) = "Score Kill gives XP pts"
        ' Rules 119 to 121 give XP of 30 for a kill, 10 for a retreat and 0 for a pin. Rules 122
        ' to 127 are the matching percent losses: a retreat costs more than a pin in morale (25 vs
        ' 10) and entrenchment (100 vs 50), while readiness loss is 50 for both.
        If namesonly = False Then RuleVar(119) = 30
        RuleGroup(119) = 9

        RuleString(120) = "Score Retreat gives XP pts"
        If namesonly = False Then RuleVar(120) = 10
        RuleGroup(120) = 9

        RuleString(121) = "Score Pinned gives XP pts"
        If namesonly = False Then RuleVar(121) = 0
        RuleGroup(121) = 9

        RuleString(122) = "Score Retreat Readiness loss %"
        If namesonly = False Then RuleVar(122) = 50
        RuleGroup(122) = 9

        RuleString(123) = "Score Pinned Readiness loss %"
        If namesonly = False Then RuleVar(123) = 50
        RuleGroup(123) = 9

        RuleString(124) = "Score Retreat Morale loss %"
        If namesonly = False Then RuleVar(124) = 25
        RuleGroup(124) = 9

        RuleString(125) = "Score Pinned Morale loss %"
        If namesonly = False Then RuleVar(125) = 10
        RuleGroup(125) = 9

        RuleString(126) = "Score Retreat Entrench loss %"
        If namesonly = False Then RuleVar(126) = 100
        RuleGroup(126) = 9

        RuleString(127) = "Score Pinned Entrench loss %"
        If namesonly = False Then RuleVar(127) = 50
        RuleGroup(127) = 9

        RuleString(128) = "If Air and not a bombing mission anti-struc pts damage done modifier"
        If namesonly = False Then RuleVar(128) = 0.25
        RuleGroup(128) = 9

        RuleString(129) = "Morale % penalty if individual panics"
        If namesonly = False Then RuleVar(129) = 50
        RuleGroup(129) = 9

        RuleString(130) = "Max Supply Consume modifier"
        If namesonly = False Then RuleVar(130) = 0.75
        RuleGroup(130) = 9

        RuleString(132) = "Concentric Attack Default 10% bonus"
        ' Rules 132 to 139 store each concentric attack bonus as its label's percent divided by
        ' 100, so 10% is 0.1, 150% is 1.5 and 250% is 2.5.
        If namesonly = False Then RuleVar(132) = 0.1
        RuleGroup(132) = 9

        RuleString(133) = "Concentric Attack Default 25% bonus"
        If namesonly = False Then RuleVar(133) = 0.25
        RuleGroup(133) = 9

        RuleString(134) = "Concentric Attack Default 50% bonus"
        If namesonly = False Then RuleVar(134) = 0.5
        RuleGroup(134) = 9

        RuleString(135) = "Concentric Attack Default 75% bonus"
        If namesonly = False Then RuleVar(135) = 0.75
        RuleGroup(135) = 9

        RuleString(136) = "Concentric Attack Default 100% bonus"
        If namesonly = False Then RuleVar(136) = 1
        RuleGroup(136) = 9

        RuleString(137) = "Concentric Attack Default 150% bonus"
        If namesonly = False Then RuleVar(137) = 1.5
        RuleGroup(137) = 9

        RuleString(138) = "Concentric Attack Default 200% bonus"
        If namesonly = False Then RuleVar(138) = 2
        RuleGroup(138) = 9

        RuleString(139) = "Concentric Attack Default 250% bonus"
        If namesonly = False Then RuleVar(139) = 2.5
        RuleGroup(139) = 9

        RuleString(142) = "Allow artillery to fireback if artillery attack."
        ' Rule 142 defaults to 0, so artillery fireback during artillery attacks is off.
        If namesonly = False Then RuleVar(142) = 0
        RuleGroup(142) = 9

        RuleString(147) = "Intercept range as 0.x of normal range"
        ' Interceptors use half their normal range by default.
        If namesonly = False Then RuleVar(147) = 0.5
        RuleGroup(147) = 9


        RuleString(ItemGroup1) = "Max division of attackval due to maxattacked"
        ' ItemGroup1 is used as an index like the other named indices; its label caps the division
        ' of attack value at 3.
        If namesonly = False Then RuleVar(ItemGroup1) = 3
        RuleGroup(ItemGroup1) = 9

        RuleString(301) = "If retreat with rdn <x chance for surrender (0=never)"
        ' Rule 301 is also the readiness limit named in rule 37's label, so changing it affects
        ' both checks described there.
        If namesonly = False Then RuleVar(301) = 25
        RuleGroup(301) = 9

        RuleString(316) = "Non Artillery Land Attacks 1st round modifier. <1 is a penalty. 1=normal"
        If namesonly = False Then RuleVar(316) = 25
        RuleGroup(316) = 9

        RuleString(317) = "Non Artillery Land Attacks 2nd round modifier. <1 is a penalty. 1=normal"
        If namesonly = False Then RuleVar(317) = 25
        RuleGroup(317) = 9

        RuleString(318) = "Do airstrike on empty hex? 1=yes 0=no"
        If namesonly = False Then RuleVar(318) = 0
        RuleGroup(318) = 9

        RuleString(325) = "Extra AP cost per combat round (fought with 100 stack points). Max 10 times this value."
        ' Rule 325 defaults to 0, meaning no extra AP per round. By the label it scales with 100
        ' stack points and is capped at 10 times the value, so a value of 5 could add at most 50
        ' AP.
        If namesonly = False Then RuleVar(325) = 0
        RuleGroup(325) = 9

        RuleString(341) = "Airstrike always fights up all its action points like bombing attack (0=no 1=yes) "
        If namesonly = False Then RuleVar(341) = 0
        RuleGroup(341) = 9

        RuleString(807) = "No counterattacks. 1=disable counter attacks. 0=keep counterattacks "
        If namesonly = False Then RuleVar(807) = 0
        RuleGroup(807) = 9

        RuleString(833) = "AttackMax in FrontagePts for Air to Ground battle in hex. 0=not active"
        ' Rules 833 and 834 use 0 to turn their frontage limits off, so the default of 100 keeps
        ' both limits active.
        If namesonly = False Then RuleVar(833) = 100
        RuleGroup(833) = 9

        RuleString(834) = "AttackMax in FrontagePts for Artillery attack on hex. 0=not active"
        If namesonly = False Then RuleVar(834) = 100
        RuleGroup(834) = 9



        RuleString(835) = "Airfield suprise start reduce attackpower % in combat. 0=none/rule not active"
        ' Rules 835 and 836 form a pair: a starting attack reduction and its decline each round.
        ' Both default to 0, and 0 at 835 leaves the rule inactive.
        If namesonly = False Then RuleVar(835) = 0
        RuleGroup(835) = 9


        RuleString(836) = "Airfield suprise reducement diminishment every round."
        If namesonly = False Then RuleVar(836) = 0
        RuleGroup(836) = 9


        RuleString(837) = "Intercept Chance Rule. Percentage chance of fail to intercept at edge of radius. 0=dont use rule"
        ' Rules 837 and 838 set the chance of failing to intercept at the edge of the radius and
        ' at zero distance. Both default to 0, which disables the rule.
        If namesonly = False Then RuleVar(837) = 0
        RuleGroup(837) = 9

        RuleString(838) = "Intercept Chance Rule. Percentage chance of fail to intercept at theoretical 0 distance. 0=dont use rule"
        If namesonly = False Then RuleVar(838) = 0
        RuleGroup(838) = 9

        RuleString(841) = "Put combat kills/loss statistics in the round they happened (as opposed to round they get reported in). 1=yes."
        If namesonly = False Then RuleVar(841) = 0
        RuleGroup(841) = 9


        RuleString(876) = "Dont Use only % of xp bonus on hp. 0=normal/default.. 50=50%.. max 100%=no xp bonus on hitpoints."
        ' Rules 876 and 877 are percentages from 0 to 100. At 0 the full XP bonus applies, and at
        ' 100 it is removed, on hit points and attack points respectively.
        If namesonly = False Then RuleVar(876) = 0
        RuleGroup(876) = 9


        RuleString(877) = "Dont Use only % of xp bonus on att points. 0=normal/default.. 50=50%.. max 100%=no xp bonus on attack points."
        If namesonly = False Then RuleVar(877) = 0
        RuleGroup(877) = 9

        ' From here, some entries also set RuleVersion to 0. RuleVersion is written in both modes
        ' and is not cleared by the opening loop, so only these indices are reset.
        RuleString(326) = "Navy movement can get ambushed. 0=no 25 ap losee. 1=yes battle."
        If namesonly = False Then RuleVar(326) = 0
        RuleGroup(326) = 15
        RuleVersion(326) = 0
        ' Rules 328 and 342 are group-15 alliance switches, both off by default, like 326 above
        ' them.
        RuleString(328) = "Allies share recon. 0=no 1=yes."
        If namesonly = False Then RuleVar(328) = 0
        RuleGroup(328) = 15
        RuleVersion(328) = 0

        RuleString(342) = "Allies support ally vs other ally. 0=no 1=yes."
        If namesonly = False Then RuleVar(342) = 0
        RuleGroup(342) = 15
        RuleVersion(342) = 0


        ' The group-14 map display switches 327, 329, 330, 334, 352, 353 and 860 all default to 0.
        RuleString(327) = "Dont show counters under producing locations. 1=dont show. 0=show"
        If namesonly = False Then RuleVar(327) = 0
        RuleGroup(327) = 14
        RuleVersion(327) = 0
        RuleString(329) = "Dont show map looping even if it is looped 1=dont show. 0=show"
        If namesonly = False Then RuleVar(329) = 0
        RuleGroup(329) = 14
        RuleVersion(329) = 0
        RuleString(330) = "Show map border. 0=dont show. 1=show"
        If namesonly = False Then RuleVar(330) = 0
        RuleGroup(330) = 14
        RuleVersion(330) = 0
        RuleString(334) = "Dont show readyness + supplystatus on counter. 0=do show. 1=hide"
        If namesonly = False Then RuleVar(334) = 0
        RuleGroup(334) = 14
        RuleVersion(334) = 0

        RuleString(352) = "Dont show labels in zoomed in mode. 0=do show. 1=hide"
        If namesonly = False Then RuleVar(352) = 0
        RuleGroup(352) = 14
        RuleVersion(352) = 0

        ' Rule 353 inverts the usual sense: 0 allows setting the shroud and 1 disables it.
        RuleString(353) = "Allow setting of Shrowd. 0=yes allow. 1=disable"
        If namesonly = False Then RuleVar(353) = 0
        RuleGroup(353) = 14
        RuleVersion(353) = 0

        RuleString(860) = "Show locations power point bar and HQ on map with color code. 1=yes, 0=no."
        If namesonly = False Then RuleVar(860) = 0
        RuleGroup(860) = 14
        RuleVersion(860) = 0


        '_____________________________________
        'GROUP10
        '_____________________________________
        RuleString(151) = "AI: FuzzyVP Weigth * X in LANDFRONT attack stand."
        ' Group 10 holds AI settings, ranging from weights such as 2000 at rule 152 to percentage
        ' goals and 0/1 switches.
        If namesonly = False Then RuleVar(151) = 2
        RuleGroup(151) = 10

        RuleString(152) = "AI: Matrix start Weight"
        If namesonly = False Then RuleVar(152) = 2000
        RuleGroup(152) = 10

        RuleString(153) = "AI: Mobilize % defenders"
        ' By default the AI mobilizes 20% of defenders and 50% of attackers.
        If namesonly = False Then RuleVar(153) = 20
        RuleGroup(153) = 10

        RuleString(154) = "AI: Mobilize % attackers"
        If namesonly = False Then RuleVar(154) = 50
        RuleGroup(154) = 10

        RuleString(164) = "AI: Always mobilize armour (1=yes)"
        If namesonly = False Then RuleVar(164) = 1
        RuleGroup(164) = 10

        RuleString(165) = "AI: Always mobilize artillery (1=yes)"
        If namesonly = False Then RuleVar(165) = 0
        RuleGroup(165) = 10

        RuleString(155) = "AI: Frontoccupation %"
        If namesonly = False Then RuleVar(155) = 75
        RuleGroup(155) = 10

        RuleString(156) = "AI: Infantry(x%): Support ratio"
        If namesonly = False Then RuleVar(156) = 75
        RuleGroup(156) = 10

        RuleString(157) = "AI: Armours(x%) :Infantry ratio"
        If namesonly = False Then RuleVar(157) = 75
        RuleGroup(157) = 10

        RuleString(158) = "AI: Arty's(x%): Infantry ratio"
        If namesonly = False Then RuleVar(158) = 75
        RuleGroup(158) = 10

        RuleString(161) = "AI: Land Def Plan: Armour Goal%"
        ' Each land plan's goals add up to 100 across armour, infantry and artillery: 0 + 80 + 20
        ' for defence and 50 + 30 + 20 for attack.
        If namesonly = False Then RuleVar(161) = 0
        RuleGroup(161) = 10

        RuleString(162) = "AI: Land Def Plan: Infantry Goal%"
        If namesonly = False Then RuleVar(162) = 80
        RuleGroup(162) = 10

        RuleString(163) = "AI: Land Def Plan: Artillery Goal%"
        If namesonly = False Then RuleVar(163) = 20
        RuleGroup(163) = 10

        RuleString(171) = "AI: Land Att Plan: Armour Goal%"
        If namesonly = False Then RuleVar(171) = 50
        RuleGroup(171) = 10

        RuleString(172) = "AI: Land Att Plan: Infantry Goal%"
        If namesonly = False Then RuleVar(172) = 30
        RuleGroup(172) = 10

        RuleString(173) = "AI: Land Att Plan: Artillery Goal%"
        If namesonly = False Then RuleVar(173) = 20
        RuleGroup(173) = 10

        RuleString(181) = "AI: Pol.Pts minimum"
        If namesonly = False Then RuleVar(181) = 10
        RuleGroup(181) = 10

        RuleString(182) = "AI: Minimum stackpts in Unit"
        If namesonly = False Then RuleVar(182) = 10
        RuleGroup(182) = 10

        RuleString(183) = "AI: Enemy Unit Gets full danger score /seen for full"
        If namesonly = False Then RuleVar(183) = 10
        RuleGroup(183) = 10

        RuleString(184) = "AI: Max stack points per unit"
        If namesonly = False Then RuleVar(184) = 100
        RuleGroup(184) = 10

        RuleString(191) = "AI: Max Distance From HQ"
        If namesonly = False Then RuleVar(191) = 6
        RuleGroup(191) = 10

        RuleString(201) = "AI: Each X prodpts is 1 AIVP"
        ' At 1000 production points per AIVP, a location producing 5000 is worth 5 AIVP by the
        ' label.
        If namesonly = False Then RuleVar(201) = 1000
        RuleGroup(201) = 10

        RuleString(211) = "!!! AI: Do engineer brige/road plans? 0=no, 1=yes"
        If namesonly = False Then RuleVar(211) = 1
        RuleGroup(211) = 10

        RuleString(212) = "AI: Engineer Calcs Virtual Bridge Calculations AP"
        If namesonly = False Then RuleVar(212) = 5
        RuleGroup(212) = 10

        RuleString(213) = "AI: Engineer Calcs Virtual Road Multiplicator"
        If namesonly = False Then RuleVar(213) = 1.5
        RuleGroup(213) = 10

        RuleString(214) = "AI: Try to mobilize engineers? (1=yes)"
        If namesonly = False Then RuleVar(214) = 1
        RuleGroup(214) = 10

        RuleString(215) = "AI: Max amount of EP in engineer unit.. then mobilize"
        If namesonly = False Then RuleVar(215) = 40
        RuleGroup(215) = 10

        RuleString(216) = "AI: Minimum AP improvement before engineers at LANDFRONT"
        If namesonly = False Then RuleVar(216) = 50
        RuleGroup(216) = 10

        RuleString(217) = "AI: Minimum AP improvement before engineers at BACKPLAN"
        If namesonly = False Then RuleVar(217) = 25
        RuleGroup(217) = 10

        RuleString(221) = "!!! AI: Do Air? 0=no, 1=yes"
        If namesonly = False Then RuleVar(221) = 1
        RuleGroup(221) = 10

        RuleString(222) = "AI: Backbench multiplier for what to produce algorithm"
        If namesonly = False Then RuleVar(222) = 5
        RuleGroup(222) = 10

        RuleString(CONSTVERSION) = "AI: Hex Radius for air ops in theory calcs"
        ' CONSTVERSION is used here as a rule index for the AI air-ops radius; its value is not
        ' set in this method.
        If namesonly = False Then RuleVar(CONSTVERSION) = 10
        RuleGroup(CONSTVERSION) = 10

        RuleString(224) = "AI: Air to land ratio in powerpoints"
        If namesonly = False Then RuleVar(224) = 0.2
        RuleGroup(224) = 10

        RuleString(225) = "AI: Focus on destroying units level 0=normal ,1=focus or 2"
        If namesonly = False Then RuleVar(225) = 0
        RuleGroup(225) = 10

        RuleString(226) = "!!! AI: Research investment 0=nothing.. 1=everything"
        If namesonly = False Then RuleVar(226) = 0.05
        RuleGroup(226) = 10

        RuleString(227) = "!!! AI: Do Naval AI.. 1=yes.. 0=no "
        If namesonly = False Then RuleVar(227) = 1
        RuleGroup(227) = 10

        RuleString(230) = "AI: Raidgoal... Raiders %"
        ' Each naval goal triple totals 100 percent across raiders, navwar and cargo: raid
        ' 60/20/20, sea supply 20/40/40, amphibious 0/50/50 and nav home 50/50/0.
        If namesonly = False Then RuleVar(230) = 60
        RuleGroup(230) = 10

        RuleString(231) = "AI: Raidgoal... NavWar %"
        If namesonly = False Then RuleVar(231) = 20
        RuleGroup(231) = 10

        RuleString(232) = "AI: Raidgoal... Cargo %"
        If namesonly = False Then RuleVar(232) = 20
        RuleGroup(232) = 10

        RuleString(233) = "AI: SeaSupgoal... Raiders %"
        If namesonly = False Then RuleVar(233) = 20
        RuleGroup(233) = 10

        RuleString(234) = "AI: SeaSupgoal... NavWar %"
        If namesonly = False Then RuleVar(234) = 40
        RuleGroup(234) = 10

        RuleString(235) = "AI: SeaSupgoal... Cargo %"
        If namesonly = False Then RuleVar(235) = 40
        RuleGroup(235) = 10

        RuleString(236) = "AI: Amphgoal... Raiders %"
        If namesonly = False Then RuleVar(236) = 0
        RuleGroup(236) = 10

        RuleString(237) = "AI: Amphgoal... NavWar %"
        If namesonly = False Then RuleVar(237) = 50
        RuleGroup(237) = 10

        RuleString(238) = "AI: Amphgoal... Cargo %"
        If namesonly = False Then RuleVar(238) = 50
        RuleGroup(238) = 10

        RuleString(239) = "AI: Ideal naval units in a operation if distance = 10"
        If namesonly = False Then RuleVar(239) = 5
        RuleGroup(239) = 10

        RuleString(240) = "AI: NavHome... Raiders %"
        If namesonly = False Then RuleVar(240) = 50
        RuleGroup(240) = 10

        RuleString(241) = "AI: NavHome... NavWar %"
        If namesonly = False Then RuleVar(241) = 50
        RuleGroup(241) = 10

        RuleString(242) = "AI: NavHome... Cargo %"
        If namesonly = False Then RuleVar(242) = 0
        RuleGroup(242) = 10

        RuleString(243) = "Obsolete Rulevar"
        ' Rule 243 is the only obsolete slot in the AI block; it gets group 0 and a default of
        ' 100.
        If namesonly = False Then RuleVar(243) = 100
        RuleGroup(243) = 0

        RuleString(244) = "AI: Behind Lines Continent Reserve %"
        If namesonly = False Then RuleVar(244) = 25
        RuleGroup(244) = 10

        RuleString(245) = "!!! AI: Blow Bridges without having engineers there (1=yes 0=no)"
        If namesonly = False Then RuleVar(245) = 1
        RuleGroup(245) = 10

        RuleString(246) = "AI: Neutral forces are modified by"
        If namesonly = False Then RuleVar(246) = 0.2
        RuleGroup(246) = 10

        RuleString(247) = "AI: Minimum Stack Points in Unit Optimally"
        If namesonly = False Then RuleVar(247) = 20
        RuleGroup(247) = 10

        RuleString(248) = "AI: Random AI Personality on.. 1=yes.. 0=no"
        If namesonly = False Then RuleVar(248) = 1
        RuleGroup(248) = 10

        RuleString(249) = "AI: Block the AI of creating new units.. 0=no.. 1=yes"
        If namesonly = False Then RuleVar(249) = 0
        RuleGroup(249) = 10

        RuleString(250) = "AI: Give AI free autorepair of 33% per turn. 0=no, 1=yes"
        If namesonly = False Then RuleVar(250) = 1
        RuleGroup(250) = 10

        RuleString(251) = "AI: Garrison Modifier. 1=normal. 0=none. 0.5=half. 2=double."
        ' Rules 251 and 254 are multipliers where 1 is normal. Rule 252 is a distance where 0
        ' turns defense in depth off.
        If namesonly = False Then RuleVar(251) = 1
        RuleGroup(251) = 10

        RuleString(252) = "AI: Defense in Depth 0=no, >0 area distance from frontline."
        If namesonly = False Then RuleVar(252) = 1
        RuleGroup(252) = 10

        RuleString(253) = "AI: AIs free land transfer. 0=free, 1=normal rules also for AI"
        ' Rule 253 inverts its sense: 0 gives the AI free land transfer, and 1 applies the normal
        ' rules to it.
        If namesonly = False Then RuleVar(253) = 0
        RuleGroup(253) = 10

        RuleString(254) = "AI: Set Defense in Depth Strength modifier. 1=normal. 0.5=half 2=double."
        If namesonly = False Then RuleVar(254) = 1
        RuleGroup(254) = 10

        RuleString(255) = "AI: Disable use of staff and tactical HQs for AI. 0=no 1=disable"
        If namesonly = False Then RuleVar(255) = 0
        RuleGroup(255) = 10

        RuleString(256) = "AI: Defend highest ProdPoint towns always. production towns prodpts => X"
        ' With a threshold of 10000, only towns producing at least that much are always defended,
        ' by the label.
        If namesonly = False Then RuleVar(256) = 10000
        RuleGroup(256) = 10

        RuleString(257) = "AI: Disable that AI gets no supply penalty for supply fom sea to land (0=ai cheat, 1=disable) "
        ' Rule 257 also inverts: 0 keeps the AI's exemption from the sea-to-land supply penalty,
        ' and 1 removes it.
        If namesonly = False Then RuleVar(257) = 0
        RuleGroup(257) = 10

        RuleString(258) = "AI: Below air ratio friendly / enemy we stop the air campaign and go for AA. "
        ' Rules 258 and 259 combine: the AI considers switching from air to flak only after round
        ' 6, and only when its air ratio is below 0.25.
        If namesonly = False Then RuleVar(258) = 0.25
        RuleGroup(258) = 10

        RuleString(259) = "AI: we only consider stopping the air campaign and switching to flak after round X. "
        If namesonly = False Then RuleVar(259) = 6
        RuleGroup(259) = 10

        RuleString(260) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none)"
        ' Rules 260 to 262 use -1 for none, so the default of 0 selects movement type 0 in all
        ' three.
        If namesonly = False Then RuleVar(260) = 0
        RuleGroup(260) = 10

        RuleString(261) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none)"
        If namesonly = False Then RuleVar(261) = 0
        RuleGroup(261) = 10

        RuleString(262) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none) "
        If namesonly = False Then RuleVar(262) = 0
        RuleGroup(262) = 10

        RuleString(263) = "AI: Take Sleeping regimes seriously (0=no, 1=yes) "
        If namesonly = False Then RuleVar(263) = 0
        RuleGroup(263) = 10

        RuleString(264) = "AI: Disallow AI to make 'friendlier' with some other AIs. (0=keep as is, 1=disallow) "
        If namesonly = False Then RuleVar(264) = 0
        RuleGroup(264) = 10

        RuleString(863) = "AI: Give AI free unit creation (0=no, 1=yes) "
        If namesonly = False Then RuleVar(863) = 0
        RuleGroup(863) = 10

        RuleString(864) = "AI: If AI Autobuild chose hex itself. Only place on hex with road (0=no, 1=yes) "
        If namesonly = False Then RuleVar(864) = 0
        RuleGroup(864) = 10

        RuleString(865) = "AI: Let AI not have penalty from broken bridge... (0=no, 1=yes) "
        If namesonly = False Then RuleVar(865) = 0
        RuleGroup(865) = 10

        RuleString(903) = "AI. Allow AI to declare war. 0=no. 1-100 = chance. 1=super peacefull. 100=very warlike"
        ' Rule 903 reads 0 as off and 1 to 100 as a chance, so the default keeps AI war
        ' declarations off.
        If namesonly = False Then RuleVar(903) = 0
        RuleGroup(903) = 10
        RuleVersion(903) = 0

        RuleString(875) = "AI. Produce without depleting resources. 0=no, 1=yes."
        If namesonly = False Then RuleVar(875) = 0
        RuleGroup(875) = 10
        RuleVersion(875) = 0

        '_____________________________________
        'GROUP11
        '_____________________________________
        RuleString(401) = "Water LT"
        ' Group 11 covers random map generation. Rules 401 to 406 and 444 to 446 name landscape
        ' types, 407 and 408 river numbers, 409 a road type and 410 a location type, so their
        ' values are indices rather than quantities.
        If namesonly = False Then RuleVar(401) = 1
        RuleGroup(401) = 11

        RuleString(402) = "Land LT"
        If namesonly = False Then RuleVar(402) = 0
        RuleGroup(402) = 11

        RuleString(403) = "Highmountain LT"
        If namesonly = False Then RuleVar(403) = 0
        RuleGroup(403) = 11

        RuleString(404) = "Lowmountain LT"
        If namesonly = False Then RuleVar(404) = 0
        RuleGroup(404) = 11

        RuleString(405) = "Lightforest LT"
        If namesonly = False Then RuleVar(405) = 0
        RuleGroup(405) = 11

        RuleString(406) = "Heavyforest LT"
        If namesonly = False Then RuleVar(406) = 0
        RuleGroup(406) = 11

        RuleString(407) = "Smallriver is river#"
        If namesonly = False Then RuleVar(407) = 0
        RuleGroup(407) = 11

        RuleString(408) = "Bigriver is river#"
        If namesonly = False Then RuleVar(408) = 0
        RuleGroup(408) = 11

        RuleString(409) = "Roadtype"
        If namesonly = False Then RuleVar(409) = 0
        RuleGroup(409) = 11

        RuleString(410) = "Regime capitol LocTyp"
        If namesonly = False Then RuleVar(410) = 0
        RuleGroup(410) = 11
        '________________
        RuleString(411) = "Start Sftype"
        If namesonly = False Then RuleVar(411) = 0
        RuleGroup(411) = 11

        RuleString(412) = "Start Sftype QTY"
        ' Apart from Water LT at 1, this quantity of 5 is the only nonzero default among rules 401
        ' to 417.
        If namesonly = False Then RuleVar(412) = 5
        RuleGroup(412) = 11

        RuleString(413) = "Town1"
        If namesonly = False Then RuleVar(413) = 0
        RuleGroup(413) = 11

        RuleString(414) = "Town2"
        If namesonly = False Then RuleVar(414) = 0
        RuleGroup(414) = 11

        RuleString(415) = "Town3"
        If namesonly = False Then RuleVar(415) = 0
        RuleGroup(415) = 11

        RuleString(416) = "Town4"
        If namesonly = False Then RuleVar(416) = 0
        RuleGroup(416) = 11

        RuleString(417) = "Swamp"
        If namesonly = False Then RuleVar(417) = 0
        RuleGroup(417) = 11

        '_____________________________________
        'GROUP11
        '_____________________________________

        RuleString(418) = "Can be used for random game (0=no 1=yes)"
        ' All three GROUP11 banners lead to RuleGroup 11; the split only breaks up the listing.
        If namesonly = False Then RuleVar(418) = 0
        RuleGroup(418) = 11

        RuleString(419) = "Set Autolabels (0=no 1-5=yes different colors)"
        If namesonly = False Then RuleVar(419) = 0
        RuleGroup(419) = 11

        RuleString(420) = "Use SFType # for garrison units of Old Empire"
        If namesonly = False Then RuleVar(420) = 0
        RuleGroup(420) = 11

        RuleString(421) = "Use QTY for garrison units of Old Empire"
        If namesonly = False Then RuleVar(421) = 0
        RuleGroup(421) = 11

        RuleString(423) = "Regime Class A - Extra Graphic Use (!! 0=random for all regimes classes)"
        ' Regime classes A to C use slots starting at 423, 428 and 433 (extra graphic, then name
        ' stringlist ID), with people at 458 to 460. By its label, class A's 0 means random for
        ' all classes.
        If namesonly = False Then RuleVar(423) = 0
        RuleGroup(423) = 11

        RuleString(424) = "Regime Class A - Name StringList ID"
        If namesonly = False Then RuleVar(424) = 0
        RuleGroup(424) = 11

        RuleString(428) = "Regime Class B - Extra Graphic Use"
        If namesonly = False Then RuleVar(428) = 0
        RuleGroup(428) = 11

        RuleString(429) = "Regime Class B - Name StringList ID"
        If namesonly = False Then RuleVar(429) = 0
        RuleGroup(429) = 11

        RuleString(433) = "Regime Class C - Extra Graphic Use"
        If namesonly = False Then RuleVar(433) = 0
        RuleGroup(433) = 11

        RuleString(434) = "Regime Class C - Name StringList ID"
        If namesonly = False Then RuleVar(434) = 0
        RuleGroup(434) = 11

        '______________________________________
        'GROUP11
        '_______________________________________

        RuleString(440) = "Town 1 - StringList ID"
        If namesonly = False Then RuleVar(440) = 0
        RuleGroup(440) = 11

        RuleString(441) = "Town 2 - StringList ID"
        If namesonly = False Then RuleVar(441) = 0
        RuleGroup(441) = 11

        RuleString(442) = "Town 3 - StringList ID"
        If namesonly = False Then RuleVar(442) = 0
        RuleGroup(442) = 11

        RuleString(443) = "Town 4 - StringList ID"
        If namesonly = False Then RuleVar(443) = 0
        RuleGroup(443) = 11

        RuleString(444) = "Urban LT (0=none)"
        If namesonly = False Then RuleVar(444) = 0
        RuleGroup(444) = 11

        RuleString(445) = "Light Urban LT (0=none)"
        If namesonly = False Then RuleVar(445) = 0
        RuleGroup(445) = 11

        RuleString(446) = "Farmland LT (0=none)"
        If namesonly = False Then RuleVar(446) = 0
        RuleGroup(446) = 11

        RuleString(447) = "Urban LT sprite use"
        If namesonly = False Then RuleVar(447) = 0
        RuleGroup(447) = 11

        RuleString(448) = "Always surround hvy forest with light forest (1=yeS)"
        If namesonly = False Then RuleVar(448) = 0
        RuleGroup(448) = 11

        RuleString(449) = "Always surround hvy mountain with light mountain (1=yeS)"
        If namesonly = False Then RuleVar(449) = 0
        RuleGroup(449) = 11

        RuleString(450) = "Alternate river algorithm (1=yes)"
        If namesonly = False Then RuleVar(450) = 0
        RuleGroup(450) = 11

        RuleString(451) = "Dont assure port towns (1=dont assure)"
        If namesonly = False Then RuleVar(451) = 0
        RuleGroup(451) = 11

        RuleString(452) = "Put extragraphics on some map hexes. Use simplelist ID # (0=none) "
        If namesonly = False Then RuleVar(452) = 0
        RuleGroup(452) = 11

        RuleString(453) = "Extra unit 1 predef # (0=none) "
        If namesonly = False Then RuleVar(453) = 0
        RuleGroup(453) = 11

        RuleString(454) = "Extra unit 1 predef # (0=none) "
        If namesonly = False Then RuleVar(454) = 0
        RuleGroup(454) = 11

        RuleString(455) = "Extra unit 1 predef # (0=none) "
        If namesonly = False Then RuleVar(455) = 0
        RuleGroup(455) = 11

        RuleString(456) = "Extra unit 1 predef # (0=none) "
        If namesonly = False Then RuleVar(456) = 0
        RuleGroup(456) = 11

        RuleString(457) = "Start PP (if 0 its default & will be set to 20) "
        ' Rules 457, 464 and 465 use 0 to mean "use the default", which by their labels is 20
        ' start PP, 150.000 prod points and 1. This method stores the 0, not the fallback value.
        If namesonly = False Then RuleVar(457) = 0
        RuleGroup(457) = 11

        RuleString(458) = "People for Regimeclass A"
        If namesonly = False Then RuleVar(458) = 0
        RuleGroup(458) = 11

        RuleString(459) = "People for Regimeclass B"
        If namesonly = False Then RuleVar(459) = 0
        RuleGroup(459) = 11

        RuleString(460) = "People for Regimeclass C"
        If namesonly = False Then RuleVar(460) = 0
        RuleGroup(460) = 11

        RuleString(461) = "Auto-Countries (0=no,1=yes)"
        If namesonly = False Then RuleVar(461) = 0
        RuleGroup(461) = 11

        RuleString(462) = "Garrison Unit for Auto-Country (0=none,>0 is predef #)"
        If namesonly = False Then RuleVar(462) = 0
        RuleGroup(462) = 11

        RuleString(463) = "Set People in Slot# (0=dont,>0=do) (only in combi with auto-countries)"
        If namesonly = False Then RuleVar(463) = 0
        RuleGroup(463) = 11

        RuleString(464) = "Research point in masterfile optimized for X prodpoints. (0=default=> 150.000)"
        If namesonly = False Then RuleVar(464) = 0
        RuleGroup(464) = 11

        RuleString(465) = "ResmodCost. (0=default=> 1)"
        If namesonly = False Then RuleVar(465) = 0
        RuleGroup(465) = 11


        RuleString(467) = "Regime Class D - Extra graphic use"
        ' Classes D to G and the extra class H use a three-slot pattern of extra graphic, name
        ' stringlist and people: 467–469, 483–485, 487–489, 491–493 and 495–497.
        If namesonly = False Then RuleVar(467) = 0
        RuleGroup(467) = 11

        RuleString(468) = "Regime Class D - Name Stringlist ID"
        If namesonly = False Then RuleVar(468) = 0
        RuleGroup(468) = 11

        RuleString(469) = "Regime Class D - People"
        If namesonly = False Then RuleVar(469) = 0
        RuleGroup(469) = 11

        RuleString(470) = "Garrison Unit for Auto-Country 2 (0=none,>0 is predef #)"
        If namesonly = False Then RuleVar(470) = 0
        RuleGroup(470) = 11

        RuleString(471) = "Garrison Unit for Auto-Country 3 (0=none,>0 is predef #)"
        If namesonly = False Then RuleVar(471) = 0
        RuleGroup(471) = 11

        RuleString(472) = "Garrison Unit for Auto-Country 4 (0=none,>0 is predef #)"
        If namesonly = False Then RuleVar(472) = 0
        RuleGroup(472) = 11

        RuleString(473) = "Add 2nd RoadType network (0=none,1=yes)"
        ' Rules 473 and 475 work together: 473 switches on the second road network and 475 gives
        ' its road type.
        If namesonly = False Then RuleVar(473) = 0
        RuleGroup(473) = 11

        RuleString(474) = "Fuller 1st Road Network (0=no, 1=yes)"
        If namesonly = False Then RuleVar(474) = 0
        RuleGroup(474) = 11

        RuleString(475) = "2nd roadtype ="
        If namesonly = False Then RuleVar(475) = 0
        RuleGroup(475) = 11

        RuleString(476) = "Extra SFType at central HQ (0=none)"
        ' Rule 476 names an SFType and 477 its quantity; 0 at 476 means no extra unit.
        If namesonly = False Then RuleVar(476) = 0
        RuleGroup(476) = 11

        RuleString(477) = "Extra Qty at central HQ(see 476 for type)"
        If namesonly = False Then RuleVar(477) = 0
        RuleGroup(477) = 11

        RuleString(478) = "Use RoadType (0=default) for road calcs"
        If namesonly = False Then RuleVar(478) = 0
        RuleGroup(478) = 11

        RuleString(479) = "Allow blank spots (true random) 0=no. >1 is number of tries. "
        If namesonly = False Then RuleVar(479) = 0
        RuleGroup(479) = 11

        RuleString(480) = "Event called at end of random creation process. 0=none."
        If namesonly = False Then RuleVar(480) = 0
        RuleGroup(480) = 11

        RuleString(481) = "Climate areaslot to use. 0=none, >0 use climate"
        If namesonly = False Then RuleVar(481) = 0
        RuleGroup(481) = 11

        RuleString(483) = "Regime Class E - Extra graphic use"
        If namesonly = False Then RuleVar(483) = 0
        RuleGroup(483) = 11

        RuleString(484) = "Regime Class E - Name Stringlist ID"
        If namesonly = False Then RuleVar(484) = 0
        RuleGroup(484) = 11

        RuleString(485) = "Regime Class E - People"
        If namesonly = False Then RuleVar(485) = 0
        RuleGroup(485) = 11

        RuleString(487) = "Regime Class F - Extra graphic use"
        If namesonly = False Then RuleVar(487) = 0
        RuleGroup(487) = 11

        RuleString(488) = "Regime Class F - Name Stringlist ID"
        If namesonly = False Then RuleVar(488) = 0
        RuleGroup(488) = 11

        RuleString(489) = "Regime Class F - People"
        If namesonly = False Then RuleVar(489) = 0
        RuleGroup(489) = 11

        RuleString(491) = "Regime Class G - Extra graphic use"
        If namesonly = False Then RuleVar(491) = 0
        RuleGroup(491) = 11

        RuleString(492) = "Regime Class G - Name Stringlist ID"
        If namesonly = False Then RuleVar(492) = 0
        RuleGroup(492) = 11

        RuleString(493) = "Regime Class G - People"
        If namesonly = False Then RuleVar(493) = 0
        RuleGroup(493) = 11

        RuleString(495) = "Extra Regime Class (H) - Extra graphic use "
        If namesonly = False Then RuleVar(495) = 0
        RuleGroup(495) = 11

        RuleString(496) = "Extra Regime Class (H) - Name Stringlist ID (must be >0 in order to use it for AI regime)"
        If namesonly = False Then RuleVar(496) = 0
        RuleGroup(496) = 11

        RuleString(497) = "Extra Regime Class (H) - People"
        If namesonly = False Then RuleVar(497) = 0
        RuleGroup(497) = 11

        RuleString(498) = "If No Seasons specified in Random2.0 set which gamevar to 1? (0=dont use this)"
        ' Rules 498, 499 and 560 take a gamevar number, with 0 meaning the setting is unused.
        If namesonly = False Then RuleVar(498) = 0
        RuleGroup(498) = 11

        RuleString(499) = "If created a random game then set which gamevar to 1? (0=dont use this)"
        If namesonly = False Then RuleVar(499) = 0
        RuleGroup(499) = 11

        RuleString(560) = "If No Crates specified in Random2.0 set which gamevar to 1? (0=dont use this)"
        If namesonly = False Then RuleVar(560) = 0
        RuleGroup(560) = 11

        RuleString(LocTypeGroup1) = "Capitol names use stringlist ID#"
        ' LocTypeGroup1 is used as an index for the last rule of the group-11 block.
        If namesonly = False Then RuleVar(LocTypeGroup1) = 0
        RuleGroup(LocTypeGroup1) = 11
        '_____________________________________
        'GROUP12
        '_____________________________________
        RuleString(501) = "Disable Research (0=no 1=yes)"
        ' Switches 501 to 523 default to 0, which leaves each feature available after a full
        ' reset.
        If namesonly = False Then RuleVar(501) = 0
        RuleGroup(501) = 12

        RuleString(502) = "Disable Action Cards (0=no 1=yes)"
        If namesonly = False Then RuleVar(502) = 0
        RuleGroup(502) = 12

        RuleString(503) = "Disable Build Infra (0=no 1=yes)"
        If namesonly = False Then RuleVar(503) = 0
        RuleGroup(503) = 12

        RuleString(504) = "Disable Build/Repair Location (0=no 1=yes)"
        If namesonly = False Then RuleVar(504) = 0
        RuleGroup(504) = 12

        RuleString(505) = "Disable Blow Bridge(0=no 1=yes)"
        If namesonly = False Then RuleVar(505) = 0
        RuleGroup(505) = 12

        RuleString(506) = "Disable Blow Location (0=no 1=yes)"
        If namesonly = False Then RuleVar(506) = 0
        RuleGroup(506) = 12

        RuleString(507) = "Disable Load & Unload (0=no 1=yes)"
        If namesonly = False Then RuleVar(507) = 0
        RuleGroup(507) = 12

        RuleString(508) = "Obsolete"
        ' Rules 508 and 514 are obsolete slots placed in group 0, outside group 12.
        If namesonly = False Then RuleVar(508) = 0
        RuleGroup(508) = 0

        RuleString(509) = "Disable Rail Cap"
        If namesonly = False Then RuleVar(509) = 0
        RuleGroup(509) = 12

        RuleString(510) = "Disable Active Cards"
        If namesonly = False Then RuleVar(510) = 0
        RuleGroup(510) = 12

        RuleString(511) = "Disable Naval artillery and attacks"
        If namesonly = False Then RuleVar(511) = 0
        RuleGroup(511) = 12

        RuleString(512) = "Disable add unit"
        If namesonly = False Then RuleVar(512) = 0
        RuleGroup(512) = 12

        RuleString(513) = "Disable production"
        If namesonly = False Then RuleVar(513) = 0
        RuleGroup(513) = 12


        RuleString(514) = "OBSOLETE"
        If namesonly = False Then RuleVar(514) = 0
        RuleGroup(514) = 0

        RuleString(515) = "Disable paradrop"
        If namesonly = False Then RuleVar(515) = 0
        RuleGroup(515) = 12

        RuleString(516) = "Disable air supply"
        If namesonly = False Then RuleVar(516) = 0
        RuleGroup(516) = 12

        RuleString(517) = "Disable strategic bombing"
        If namesonly = False Then RuleVar(517) = 0
        RuleGroup(517) = 12

        RuleString(518) = "Disable disband"
        If namesonly = False Then RuleVar(518) = 0
        RuleGroup(518) = 12

        RuleString(519) = "Disable transfer"
        If namesonly = False Then RuleVar(519) = 0
        RuleGroup(519) = 12

        RuleString(520) = "Disable strategic transfer"
        If namesonly = False Then RuleVar(520) = 0
        RuleGroup(520) = 12

        RuleString(521) = "Disable change HQ"
        If namesonly = False Then RuleVar(521) = 0
        RuleGroup(521) = 12

        RuleString(522) = "Disable Air Recon"
        If namesonly = False Then RuleVar(522) = 0
        RuleGroup(522) = 12

        RuleString(523) = "Disable Supply Layer button"
        If namesonly = False Then RuleVar(523) = 0
        RuleGroup(523) = 12

        RuleString(524) = "Enable Allied Diplomatics"
        ' Rules 524 to 530 use "Enable" wording, so their default of 0 leaves these ally features
        ' off; they also reset RuleVersion.
        If namesonly = False Then RuleVar(524) = 0
        RuleGroup(524) = 12
        RuleVersion(524) = 0

        RuleString(525) = "Enable Neutral Sea Hex Sharing"
        If namesonly = False Then RuleVar(525) = 0
        RuleGroup(525) = 12
        RuleVersion(525) = 0

        RuleString(528) = "Enable Giving of Unit to Ally"
        If namesonly = False Then RuleVar(528) = 0
        RuleGroup(528) = 12
        RuleVersion(528) = 0

        RuleString(529) = "Enable Giving of Hex to Ally"
        If namesonly = False Then RuleVar(529) = 0
        RuleGroup(529) = 12
        RuleVersion(529) = 0

        RuleString(530) = "Enable Giving of Research to Ally"
        If namesonly = False Then RuleVar(530) = 0
        RuleGroup(530) = 12
        RuleVersion(530) = 0

        RuleString(859) = "Disable battlestack remember use for land/air/art (1=disabled)"
        If namesonly = False Then RuleVar(859) = 0
        RuleGroup(859) = 12
        RuleVersion(859) = 0

        RuleString(861) = "Enable reclaim resources on disband. 0.x-1 is part returned, 0=no (uses first itemtype with sftype spec.)"
        If namesonly = False Then RuleVar(861) = 9
        RuleGroup(861) = 12

        RuleString(862) = "Enable prevent inland port building (1=no inland port building, 0=build everywhere)"
        If namesonly = False Then RuleVar(862) = 9
        RuleGroup(862) = 12

        RuleString(808) = "OBSOLETE "
        ' Rule 808 keeps group 12 although labeled obsolete, unlike 508 and 514.
        If namesonly = False Then RuleVar(808) = 0
        RuleGroup(808) = 12
        RuleVersion(808) = 0

        RuleString(816) = "Full Hide Enemy Option "
        ' Rule 816 lands in group 2 with the recon rules despite sitting under the GROUP12 banner.
        If namesonly = False Then RuleVar(816) = 0
        RuleGroup(816) = 2
        RuleVersion(816) = 0
        '_____________________________________
        'GROUP14
        '_____________________________________
        RuleString(848) = "Use landscape from which LT for Air trooptype background overrule. (0=dont)"
        ' These are group-14 display rules. Rules 848, 872 and 873 take a landscape type number,
        ' with 0 meaning no override.
        If namesonly = False Then RuleVar(848) = 0
        RuleGroup(848) = 14
        RuleVersion(848) = 0

        RuleString(872) = "Use landscape from which LT for Navy trooptype background overrule. (0=dont)"
        If namesonly = False Then RuleVar(872) = 0
        RuleGroup(872) = 14
        RuleVersion(872) = 0

        RuleString(873) = "Use landscape from which LT for Land trooptype background overrule. Only used in popup windows."
        If namesonly = False Then RuleVar(873) = 0
        RuleGroup(873) = 14
        RuleVersion(873) = 0

        RuleString(850) = "Do screenshot in zoom mode. 0=zoom in, 1=regular, 2=zoom out"
        ' Rule 850 selects one of three zoom modes, with 0 for zoom in.
        If namesonly = False Then RuleVar(850) = 0
        RuleGroup(850) = 14
        RuleVersion(850) = 0

        RuleString(866) = "obsolete"
        ' Rules 866 and 867 are labeled obsolete yet stay in group 14 rather than group 0.
        If namesonly = False Then RuleVar(866) = 0
        RuleGroup(866) = 14
        RuleVersion(866) = 0

        RuleString(867) = "obsolete"
        If namesonly = False Then RuleVar(867) = 0
        RuleGroup(867) = 14
        RuleVersion(867) = 0

        RuleString(869) = "Layered LT graphics: Use Layered Landscape Type Illustrations. 0=no, 1=yes layer 1+2+3, 2=only layer 2+3, 3=no layer use, but backdrop illustration"
        ' Rule 869 has four modes, 0 to 3 by its label, ranging from no layering to a backdrop
        ' only.
        If namesonly = False Then RuleVar(869) = 0
        RuleGroup(869) = 14
        RuleVersion(869) = 0

        RuleString(870) = "Layered SFType Graphics: Use 2nd Subformation Type Graphics layer. 0=no 1=yes"
        If namesonly = False Then RuleVar(870) = 0
        RuleGroup(870) = 14
        RuleVersion(870) = 0

        RuleString(871) = "Col Big Symbols drawn: The colourable big symbols are drawn first. then the regular big variant of the symbol is drawn over. 0=dont use 1=do use"
        If namesonly = False Then RuleVar(871) = 0
        RuleGroup(871) = 14
        RuleVersion(871) = 0

        RuleString(878) = "Do not enforce the width+height<400 mapsize screenshot limit protection. 0=do enforce. 1=do not enforce."
        ' Rule 878 defaults to 0, so the width+height below 400 screenshot limit stays enforced.
        If namesonly = False Then RuleVar(878) = 0
        RuleGroup(878) = 14
        RuleVersion(878) = 0


        '_____________________________________
        'GROUP13
        '_____________________________________
        RuleString(650) = "Extra Statistic 1. (see string 700 for name) 0=no, >0 = regimevar #"
        ' Group 13 holds statistics settings. Rules 650 to 652 take a regimevar number, with 0
        ' meaning no extra statistic; their labels point to strings 700 to 702 for the names.
        If namesonly = False Then RuleVar(650) = 0
        RuleGroup(650) = 13

        RuleString(651) = "Extra Statistic 2. (see string 701 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then RuleVar(651) = 0
        RuleGroup(651) = 13

        RuleString(652) = "Extra Statistic 3. (see string 702 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then RuleVar(652) = 0
        RuleGroup(652) = 13

        RuleString(313) = "Always show all statistics no matter of FOW or Shrowd setting. 0=off, 1=rule in effect."
        ' Rule 313 is the last rule written and joins group 13 although its index lies among the
        ' 300s.
        If namesonly = False Then RuleVar(313) = 0
        RuleGroup(313) = 13

    End Sub
#End Region

End Class
