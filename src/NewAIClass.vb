' Holds the AI's working state as fields, plus fixed numeric codes for unit categories, attack
' styles, strategy tuning and unit roles; no methods are declared, and every field starts at its
' type default (Nothing, 0 or False) until assigned.
Partial Public Class NewAIClass


    ''' <summary>
    ''' In VB.NET one As clause types every name in the list, so all four are Coordinate; the same
    ''' holds for the other multi-name declarations below.
    ''' </summary>
    Public AAM1, AAM2, CMS1, CMS2 As Coordinate
    Public FullLog, DetailLog, ScreenyLog As Boolean
    Public MovingIn As Boolean
    Public MarkerList As SimpleList
    Public ArtMarkerList As SimpleList
    Public AirMarkerList As SimpleList
    Public EngineerMarkerList As SimpleList
    Public OpGroup, AverageVP As Integer
    Public Attacker, Meeting As Boolean
    Public MoveMatrixCounter, EnemyMatrixCounter As Integer
    Public MadeMove As Boolean
    Public MoveAndAttackRound As Integer
    Public BestMove As SimpleList
    Public HistoryMoveCounter As Integer
    Public HistoryScoreList As SimpleList
    Public AreaCount, RealAreaCount As Integer
    Public AreaGroupRound, AreaGroupCount, CurrentAreaGroup As Integer
    Public BestStrategy As SimpleList
    Public tempextraaivp As Boolean
    Public LastRegime As Integer
    Public TempTroops As SimpleList
    Public TempTotVP, TempCurVP As Integer
    ''' <summary>
    ''' At class level Dim makes this field Private, unlike the Public fields around it.
    ''' </summary>
    Dim TempPowerAbove As SimpleList
    Public GlobalVar As Integer
    Public GroupCounter As Integer
    Public ErsatzGroupCounter As Integer
    Public TempAverageHQPower As Integer
    Public SeaCount As Integer

    ''' <summary>
    ''' Category codes run from 1 to 5, with no value repeated.
    ''' </summary>
    Public Const CATEGORY_NORMAL As Integer = 1
    Public Const CATEGORY_ARTILLERY As Integer = 2
    Public Const CATEGORY_AIR As Integer = 3
    Public Const CATEGORY_ENGINEER As Integer = 4
    Public Const CATEGORY_FLAK As Integer = 5
    ''' <summary>
    ''' Despite its constant-style name this is a writable public field, so it starts at 0, and
    ''' ATTACKERRATIO at 0.0, until code sets them.
    ''' </summary>
    Public ATTACK_MINIMUM_ACTUAL_ATTACK As Integer
    Public ATTACKERRATIO As Single
    ''' <summary>
    ''' These style codes are Private, so they are visible only inside this class.
    ''' </summary>
    Private Const ATTACK_STYLE_DEFENSIVE As Integer = 1
    Private Const ATTACK_STYLE_NORMAL As Integer = 2
    Private Const ATTACK_STYLE_OFFENSIVE As Integer = 3
    Private Const STRATEGY_MOVETYPE As Integer = 3
    Private Const STRATEGY_MOVEDIVIDER As Integer = 20 ' to find the number of units needed to move over each border. *20 to find the least %Strength
    Private Const STRATEGY_AIRMOVECOST As Integer = 4
    Private Const STRATEGY_MINIMUMEPATURN As Integer = 50
    ''' <summary>
    ''' This is the only Single among the strategy constants; the rest are Integer.
    ''' </summary>
    Private Const STRATEGY_AVAILABLEFORSTRATEGIC As Single = 2
    Private Const STRATEGY_MOUNTAINLT As Integer = 6
    ''' <summary>
    ''' Role codes run from 1 to 19 in a row, one value for each role.
    ''' </summary>
    Public Const ROLESTAFF As Integer = 1
    Public Const ROLELANDCAP As Integer = 2
    Public Const ROLESEACAP As Integer = 3
    Public Const ROLEAIRCAP As Integer = 4
    Public Const ROLEENGINEER As Integer = 5
    Public Const ROLEINFANTRY As Integer = 6
    Public Const ROLEINFANTRYSUPPORT As Integer = 7
    Public Const ROLEARTILLERY As Integer = 8
    Public Const ROLEMOBILIZER As Integer = 9
    Public Const ROLEARMOUR As Integer = 10
    Public Const ROLEPARATROOP As Integer = 11
    Public Const ROLEAA As Integer = 12
    Public Const ROLEFIGHTER As Integer = 13
    Public Const ROLETACTICALBOMBER As Integer = 14
    Public Const ROLESTRATEGICBOMBER As Integer = 15
    Public Const ROLETRANSPORTER As Integer = 16
    Public Const ROLECARGOSHIP As Integer = 17
    Public Const ROLESEASUPRIORITY As Integer = 18
    Public Const ROLERAIDER As Integer = 19
    'Runstrength
    Public StrTempCorpsCounter As Integer
    Public StrConsistSame, StrConsistDifferent As Integer

    ''' <summary>
    ''' Starts as Nothing, so any member reached through it raises a NullReferenceException until it
    ''' is assigned.
    ''' </summary>
    Public game As GameClass

    Public LogCounter As Integer

    Public LogCounter2 As Integer

End Class
