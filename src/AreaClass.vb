' Holds an area record with a name, slot, code and ID, which can be copied and saved through
' ISerializable. GetObjectData writes the four fields under fixed keys, and the protected
' constructor reads them back under the same keys, so the two must change together. A new area
' gets -1 for slot and code, and ID keeps its default of 0.
Imports System.Runtime.Serialization

<Serializable()> Public Class AreaClass
    Implements ISerializable

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        info.AddValue("Name", Name)
        info.AddValue("Slot", Slot)
        info.AddValue("Code", Code)
        info.AddValue("ID", ID)
    End Sub
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        Name = info.GetString("Name")
        Slot = info.GetInt32("Slot")
        Code = info.GetInt32("Code")
        ID = info.GetInt32("ID")
        Dim SerEnum As SerializationInfoEnumerator
    End Sub

    Public Name As String
    Public Slot As Integer
    Public Code As Integer
    Public ID As Integer

    Public Sub New()
        Me.Name = "New Area"
        Me.Slot = -1
        Me.Code = -1
    End Sub

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, which is enough here because every field is a value
    ''' type or an immutable String.
    ''' </summary>
    Public Function Clone() As AreaClass
        Return CType(Me.MemberwiseClone(), AreaClass)
    End Function

End Class
