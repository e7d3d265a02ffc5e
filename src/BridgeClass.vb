''' <summary>
''' The bridge settings of the scenario (DataClass.BridgeObj(0)): EPCost is the engineering point
''' cost of building a bridge, multiplied by the river's BridgeCostModifier.
''' </summary>
<Serializable()> Public Class BridgeClass

    Public EPCost As Integer

    Public Sub New(ByVal hardcoded As Integer)
        EPCost = 100
    End Sub

    ''' <summary>
    ''' Bridges are drawn by the map drawing code from the hex sides, so there is nothing to load.
    ''' </summary>
    Public Sub LoadSprites()
    End Sub

End Class
