Public Enum TriggerType
    TimeCheck
End Enum
