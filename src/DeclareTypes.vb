Public Structure RoleSFResult
    Public rolenr As Integer 'role that can construct the item
    Public sftypenr As Integer 'what factory type
    Public itemtypenr As Integer 'what item
End Structure

Public Structure CanProduceItemResult
    Public result As Boolean 'can produce or not
    Public estimated As Integer 'number of turns estimated to construct
    Public refusal As String 'reason for not constructing (or just for messages)
End Structure

''' <summary>
''' Individual is a value type. Assigning it copies every field, but the three history arrays are
''' references, so both copies share the same array contents until one of them is reallocated.
''' </summary>
Public Structure Individual
    'Svae in SaveFile
    Public IUnr As Integer 'Unit type nr
    Public IUlistNr As Integer 'Nr of U (not used at the moment!). To differentiate between Paradroppers and the 'regular' units
    Public ISFNr As Integer 'Location
    Public IRdn As Integer 'Rounds in which the unit has been present
    Public IMor As Integer 'moral
    Public IXp As Integer 'experience
    Public IEntrench As Integer 'Number of weeks (I think *4) unit is entrenched to
    Public ILastAttacked As Integer 'identifier of last attacking unit
    Public ILastHit As Integer 'dammage last attack
    Public ILastAttackDone As Integer 'identifier of last unit that was attacked buy this unit
    Public IBreakTrough As Integer 'dammage last attack when attacker is first to enter sf
    Public IInitThrow As Integer 'init number of unit
    Public IID As Integer 'identifier of unit (used for trace of attacker)
    ''' <summary>
    ''' Arrays declared without bounds stay Nothing until ReDim, so indexing them before then throws
    ''' NullReferenceException.
    ''' </summary>
    Public IHistoricInit() As Integer 'init numbers for 20 weeks
    Public IHistoricState() As String 'state for 20 weeks (DFFF = 1 step ahead)
    Public IHistoricState2() As String 'state for 20 weeks (DefAttPrev=0)

    'Save in environmental variables
    Public IRetreat As Integer 'value that indicates unit has to retreat (1 = to entrenchment)
    Public IRetreatMode As Integer 'type of retreat
    Public IRetreated As Integer 'unit has or has not already retreated this round (so no new retre
    Public IParadropper As Boolean 'unit can paradrop
    Public IAttackMod As Single 'modifier for initiative due to attack bonus
    Public IPreventPointsGiven As Integer 'prevent points allocated to this unit (or points added so units down the line don't receive any prevents.
    Public IPreventPointsUsed As Integer 'used
    Public IKilled As Integer 'this unit killed an enemy unit in this round of battle
    Public IAttacker As Integer 'this unit has initiative in this round of battle

    'Temporary
    Public AttackCount As Integer 'number of times being attacked in 1 round of battle
    Public AttackedCount As Integer 'number of times attacking in 1 round of battle
    Public ISuccesfullAttack As Integer 'number of succesfull attacks (dammage >0) by this unit
    Public IDammageDone As Integer 'total dammage done by this unit in this round of battle
    Public IDisruption As Integer 'is the sf disrupted?
    Public IBattleRounds As Integer 'number of rounds this unit was in battle
    Public ICounterAttacks As Integer 'number of rounds this unit received an extra initiative due to preventfire
    Public ILastTargeted As Integer 'last sf unit was destined for retreat location (using pathfinder to determine shortest route)
    Public INoRetreat As Boolean 'no retreat to safe map possible
    Public ICapitulate As Boolean 'unit in capitulating state
    Public IBroken As Boolean 'Unit is broken and has to retreat
    Public IAA As Integer 'antiair party received via construction
    Public ISFType As Integer
    Public ISurrenderTestDone As Boolean 'Check is surrender test has been performed

End Structure

''' <summary>
''' Compact form of Coordinate. Byte fields hold only 0 to 255, so converting a larger or negative
''' x, y or map with CByte throws OverflowException (integer checks are on by default in VB).
''' penalty and data1 have no place here and are dropped.
''' </summary>
Public Structure sCoordinate
    Public x As Byte
    Public y As Byte
    Public map As Byte
    Public onmap As Boolean
End Structure

Public Structure Coordinate
    Public x As Integer
    Public y As Integer
    Public map As Integer
    Public onmap As Boolean
    Public penalty As Integer
    Public data1 As Integer
End Structure

''' <summary>
''' Value type. Setting a field in place works on an array element, but a copy read from a List or
''' property must be written back or the change is lost. UCanRetreat is held by value, so copying a
''' BattleUnit also copies its coordinate.
''' </summary>
Public Structure BattleUnit
    Public Uattacker As Integer
    Public UCanRetreat As Coordinate
    Public UNr As Integer 'Unit type number 
    Public URetreat As Integer 'value that indicates unit has to retreat (1) or cannot retreat (2)
    Public URetreatMode As Integer 'type of retreat
    Public UApMoveCost As Integer 'ap cost for battle per unit (not per unit type!). Includes if unit dug in
    Public UMaxApToSpend As Integer 'ap cost per battle for attacking
    Public UApSpend As Integer 'ap used in battle
    Public UParticipated As Integer 'number of individuals of unit type participating in battle
    Public UDead As Integer 'number of dead units
    Public UDefIntercept As Boolean
    Public UPanicked As Boolean
    Public UParadropper As Boolean 'unit can paradrop
    Public UStaffMod As Single 'modifier for attack due to staff
    Public UStaffXpMod As Single 'modifier for xp accumulated during battle due to staff
    Public UShatter As Boolean 'used for gunslinger modifier to make sure that defense bonus get reduced
    Public UBreaks As Boolean
    Public UAA As Integer 'Anti AIrcraft unit
End Structure
