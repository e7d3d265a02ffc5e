''' <summary>
''' One map of the scenario: its size and its hexes. MapWidth and MapHeight are the highest x and
''' y, so HexObj runs from (0, 0) to (MapWidth, MapHeight).
''' </summary>
<Serializable()> Public Class MapClass

    Public Name As String
    Public MapWidth As Integer
    Public MapHeight As Integer
    Public MapLoop As Boolean                   'if set, the map wraps around from left to right
    Public HexObj(,) As HexClass
    Public CanSee As Boolean                    'set when the regime at turn has recon on this map
    Public TempCanSee As Boolean

    ''' <summary>
    ''' Builds a map of w by h with fresh hexes, each with per-regime arrays for regimes 0 to
    ''' regcounter.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regcounter As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim x As Integer
        Dim y As Integer
        Name = "New Map"
        MapWidth = w
        MapHeight = h
        MapLoop = False
        ReDim HexObj(w, h)
        For x = 0 To w
            For y = 0 To h
                HexObj(x, y) = New HexClass(0, regcounter)
            Next y
        Next x
    End Sub

End Class
