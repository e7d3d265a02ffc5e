''' <summary>
''' A river type. Rivers lie on hex sides (HexClass.RiverType). MovePenalty is added to the move
''' cost of each move type that crosses the river without a road or bridge; AttackPenalty is taken
''' off the attack of each unit group attacking across it. Both are indexed 0 to 99.
''' </summary>
<Serializable()> Public Class RiverTypeClass

    Public Name As String
    Public MovePenalty(99) As Integer
    Public AttackPenalty(99) As Integer
    Public BridgeCostModifier As Integer      'multiplies the EP cost of building a bridge over it

    Public Sub New(ByVal hardcoded As Integer)
        Name = "Default River"
        BridgeCostModifier = 1
    End Sub

    ''' <summary>
    ''' Rivers are drawn as lines along the hex sides, so a river type holds no sprites of its own.
    ''' </summary>
    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

End Class
