''' <summary>
''' A list of hexes (paths, marked areas...). counter is the highest used index, -1 when empty.
''' </summary>
<Serializable()> Public Class CoordList

    Public counter As Integer
    Public coord(0) As Coordinate

    Public Sub New()
        counter = -1
    End Sub

    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        counter += 1
        ReDim Preserve coord(counter)
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).map = map
        coord(counter).onmap = True
    End Sub

    ''' <summary>
    ''' Empties the list, so nothing is marked on the map any more.
    ''' </summary>
    Public Sub DeActivate()
        counter = -1
        ReDim coord(0)
    End Sub

End Class
