''' <summary>
''' A location (town, factory...) on a hex. Its graphics come from its location type, so it has
''' none of its own to load. Production, ProdPercent and ProdPointRemainder have one entry per
''' production slot, 0 to 3.
''' </summary>
<Serializable()> Public Class LocationClass

    Public Name As String
    Public Type As Integer                      'location type
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public People As Integer
    Public HQ As Integer                        '-1 if no HQ
    Public StructuralPts As Integer

    Public Production(3) As Integer             'item type produced in the slot, -1 if none
    Public ProdPercent(3) As Integer
    Public ProdPointRemainder(3) As Integer
    Public TempProdPredict(3) As Integer

    Public Sub New(ByVal hardcoded As Integer)
        Dim a As Integer
        Name = ""
        Type = 0
        People = 0
        HQ = -1
        For a = 0 To 3
            Production(a) = -1
        Next a
    End Sub

    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

End Class
