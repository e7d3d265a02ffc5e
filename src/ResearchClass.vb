' Holds one research entry's settings (name, description, a 100-slot point-cost table, a picture
' index, two prerequisites, blocks, tech level, cost type and upgrade cost) and persists them
' through custom ISerializable code. GetObjectData writes every field under its own key, and the
' protected constructor reads the keys back. The constructor tolerates older data that lacks the
' cost-type and upgrade-cost keys. The public constructor builds a default entry when given 0.
Imports System.Runtime.Serialization

<Serializable()> Public Class ResearchClass
    Implements ISerializable

    Public Name As String
    Public Text As String

    ''' <summary>
    ''' Always holds 100 slots, indices 0 to 99; the default constructor fills only indices 0 to 19.
    ''' </summary>
    Public PointCost(99) As Integer
    Public SFTypePic As Integer
    Public PreReq As Integer
    Public PreReq2 As Integer
    Public Blocks As Integer
    Public TechLevel As Integer

    Public CostType As Integer
    Public UpgradeCost As Integer

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Text = info.GetString("Text")
        PointCost = CType(info.GetValue("PointCost", PointCost.GetType()), Integer())
        ' The stored array may have any length, so it is resized back to 100 slots. Existing
        ' values are kept and added slots become 0; for example, a saved 20-element array gives
        ' indices 20 to 99 equal to 0.
        ReDim Preserve PointCost(99)
        SFTypePic = info.GetInt32("SFTypePic")

        'compatability check
        PreReq = info.GetInt32("PreReq")
        ' PreReq, PreReq2, Blocks and TechLevel have no fallback, so GetInt32 throws if any of
        ' these keys is absent.
        PreReq2 = info.GetInt32("PreReq2")
        Blocks = info.GetInt32("Blocks")
        TechLevel = info.GetInt32("TechLevel")
        ' GetInt32 throws when a key is missing; both optional keys then fall back to -1.
        Try
            CostType = info.GetInt32("CostType")
        Catch
            CostType = -1
        End Try
        Try
            UpgradeCost = info.GetInt32("UpgradeCost")
        Catch
            UpgradeCost = -1
        End Try
        'compatability check over

        Dim i As Integer
        Dim enu As SerializationInfoEnumerator
    End Sub

    ''' <summary>
    ''' These keys must match the names the deserializing constructor reads.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Text", Text)
        info.AddValue("PointCost", PointCost)
        info.AddValue("SFTypePic", SFTypePic)
        info.AddValue("PreReq", PreReq)
        info.AddValue("PreReq2", PreReq2)
        info.AddValue("Blocks", Blocks)
        info.AddValue("TechLevel", TechLevel)
        info.AddValue("CostType", CostType)
        info.AddValue("UpgradeCost", UpgradeCost)
    End Sub

    Public Sub New(ByVal hardcoded As Integer)
        ' Any other value leaves Name and Text as Nothing and every number, including all
        ' PointCost slots, at 0.
        If hardcoded = 0 Then
            Me.Name = "A default Research Field"
            Me.Text = "Description..."
            Dim i As Integer
            For i = 0 To 19
                PointCost(i) = 10
            Next i
            SFTypePic = -1
            UpgradeCost = -1
            PreReq = -1
            PreReq2 = -1
            CostType = -1

            Blocks = -1
            TechLevel = -1
        End If
    End Sub

    Public Sub Kill()
        Dim ok As Integer


    End Sub

    Public Sub LoadSprites()
        Dim i As Integer

    End Sub

End Class
