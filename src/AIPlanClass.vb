''' <summary>
''' One AI plan (AIObj.TPlanObj, UnitClass.AIPlanRef): the HQ leading it, the area it starts
''' from (FromArea.x -1 if none) and its sea target (-1 if none).
''' </summary>
<Serializable()> Public Class AIPlanClass

    Public HQ As Integer
    Public FromArea As Coordinate
    Public SeaTarget As Integer

    Public Sub New()
        HQ = -1
        FromArea.x = -1
        FromArea.y = -1
        SeaTarget = -1
    End Sub

End Class
