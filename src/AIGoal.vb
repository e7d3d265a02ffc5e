''' <summary>
''' The goal the AI gives a unit (UnitClass.AIUnitGoal). None is 0.
''' </summary>
Public Enum AIGoal
    None = 0
End Enum
