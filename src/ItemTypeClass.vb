Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Something a location can produce: a sub formation type (IsSFType), regime slot points
''' (IsRegimeSlot), supply or research points. The slot arrays hold five entries (0 to 4), -1
''' for an unused entry; ResFieldNeeded holds five research fields, -1 for none. PeopleGroup(x)
''' is True if people of group x may produce it (all False for a new type, as for location types).
''' </summary>
<Serializable()> Public Class ItemTypeClass

    Public Name As String
    Public ItemGroup As Integer
    Public IsSFType As Integer                      '-1 if it produces no sub formation type
    Public IsRegimeSlot As Integer                  '-1 if it produces no regime slot points
    Public IsSupply As Boolean
    Public IsResPt As Boolean
    Public Multiplier As Integer
    Public ProdWeight As Integer
    Public Blocks As Integer                        'item type it replaces, -1 if none
    Public RegimeSpecific As Integer                '-1 if any regime may produce it
    Public PeopleMod As Integer                     '-1 if no people modifies it
    Public UseProdMod As Integer
    Public MoveTypeMod As Integer
    Public XpMod As Integer

    Public PeopleGroup(99) As Boolean
    Public ResFieldNeeded(4) As Integer
    Public GameSlotsNeeded(4) As Integer
    Public GameSlotsNeededQty(4) As Integer
    Public RegimeSlotsNeeded(4) As Integer
    Public RegimeSlotsNeededQty(4) As Integer
    Public RegimeSlotsCost(4) As Integer
    Public RegimeSlotsCostQty(4) As Integer

    Public Sub New(ByVal hardcoded As Integer)
        Dim a As Integer
        Name = "New Item Type"
        IsSFType = -1
        IsRegimeSlot = -1
        Multiplier = 1
        ProdWeight = 1
        Blocks = -1
        RegimeSpecific = -1
        PeopleMod = -1
        MoveTypeMod = -1
        For a = 0 To 4
            ResFieldNeeded(a) = -1
            GameSlotsNeeded(a) = -1
            RegimeSlotsNeeded(a) = -1
            RegimeSlotsCost(a) = -1
        Next a
    End Sub

    Public Function Clone() As ItemTypeClass
        Dim bin As New BinaryFormatter()
        Dim stream As New System.IO.MemoryStream
        bin.Serialize(stream, Me)
        stream.Position = 0
        Return CType(bin.Deserialize(stream), ItemTypeClass)
    End Function

    ''' <summary>
    ''' Item types are shown with the picture of their sub formation type or as text, so they hold
    ''' no sprites of their own.
    ''' </summary>
    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

End Class
