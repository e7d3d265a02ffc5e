' Holds one people's settings: name, group, colour, graphics file names, and 100-entry per-index
' tables of morale, production and battle modifiers. It serializes itself by hand through
' ISerializable. GetObjectData writes each field under a key named after the field, and the
' protected constructor reads the same keys back. For most newer keys it falls back to a default
' when a key is absent. The two sprite IDs are not serialized, so LoadSprites has to register the
' files with BitmapStore after construction, and the Replace methods then reload through those
' stored IDs.
Option Strict Off
Option Explicit On 

<Serializable()> _
Public Class PeopleClass
    Implements System.Runtime.Serialization.ISerializable
    'holds variables for the various peoples

    'Stuff which varies by strata
    Public Name As String 'the Name of the people

    Public PeopleGroup As Integer 'the various uniterary peoples
    ''' <summary>
    ''' Each of these tables holds indices 0 to 99, and every constructor path keeps that length.
    ''' </summary>
    Public BaseMorale(99) As Integer 'how high the Morale is without devastation and overpopulation
    Public ProdMod(99) As Single 'how productive they are, on average
    Public ProdMod2(99) As Single
    Public ProdMod3(99) As Single
    Public ProdMod4(99) As Single
    Public BattleForMod(99) As Single
    Public BattleVSMod(99) As Single

    Public PolPts As Integer 'how many soldiers bought per meeting
    Public RegCol As Integer '0 means doesn't have, 1 does have, -1 irrelevant

    Public Red As Integer 'color used
    Public Blue As Integer
    Public Green As Integer
    Public Description As String
    Public BreakAt As Integer 'break at army level
    Public ExtraGraphicUse As Integer

    Public SidewaysFileName As String
    ''' <summary>
    ''' Set only by LoadSprites or ReplaceSidewaysSprite; it is never saved, and NationalSpriteID
    ''' works the same way.
    ''' </summary>
    Public SidewaysSpriteID As Integer

    Public NationalFileName As String
    Public NationalSpriteID As Integer

    Public SFIll As Integer
    Public SFExtra As Integer

    ''' <summary>
    ''' Key strings must match the ones the protected constructor reads, or that field falls back to
    ''' its default on load.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)

        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("ProdMod", ProdMod)
        info.AddValue("ProdMod2", ProdMod2)
        info.AddValue("ProdMod3", ProdMod3)
        info.AddValue("ProdMod4", ProdMod4)
        info.AddValue("PolPts", PolPts)
        info.AddValue("BattleForMod", BattleForMod)
        info.AddValue("BattleVSMod", BattleVSMod)

        info.AddValue("RegCol", RegCol)
        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)
        info.AddValue("BreakAt", BreakAt)
        info.AddValue("ExtraGraphicUse", ExtraGraphicUse)

        info.AddValue("SidewaysFileName", SidewaysFileName)
        info.AddValue("NationalFileName", NationalFileName)
        info.AddValue("Description", Description)

        info.AddValue("SFIll", SFIll)
        info.AddValue("SFExtra", SFExtra)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")

        PeopleGroup = info.GetInt32("PeopleGroup")

        BaseMorale = DirectCast(info.GetValue("BaseMorale", BaseMorale.GetType), Integer())
        ' ReDim Preserve forces the stored array back to 100 entries, so indices 0 to 99 stay
        ' valid. A saved array of 20 keeps its 20 values and gains zeros at 20 to 99.
        ReDim Preserve BaseMorale(99)
        ProdMod = DirectCast(info.GetValue("ProdMod", ProdMod.GetType), Single())
        ReDim Preserve ProdMod(99)

        Dim A As Integer

        ' The three tables share one Try. If ProdMod3 is missing after ProdMod2 loaded, the Catch
        ' still resets all three to 1 at every index. This works because the field declarations
        ' already give 100-entry arrays.
        Try
            ProdMod2 = DirectCast(info.GetValue("ProdMod2", ProdMod2.GetType), Single())
            ReDim Preserve ProdMod2(99)
            ProdMod3 = DirectCast(info.GetValue("ProdMod3", ProdMod3.GetType), Single())
            ReDim Preserve ProdMod3(99)
            ProdMod4 = DirectCast(info.GetValue("ProdMod4", ProdMod4.GetType), Single())
            ReDim Preserve ProdMod4(99)
        Catch
            For A = 0 To 99
                ProdMod2(A) = 1
                ProdMod3(A) = 1
                ProdMod4(A) = 1
            Next A
        End Try


        ' PolPts and RegCol have no fallback, so a stream lacking either key makes deserialization
        ' throw.
        PolPts = info.GetInt32("PolPts")

        BattleForMod = DirectCast(info.GetValue("BattleForMod", BattleForMod.GetType), Single())
        ReDim Preserve BattleForMod(99)
        BattleVSMod = DirectCast(info.GetValue("BattleVSMod", BattleVSMod.GetType), Single())
        ReDim Preserve BattleVSMod(99)

        RegCol = info.GetInt32("RegCol")

        ' A missing key for any one colour sets all three to -1, matching the default constructor.
        Try
            Red = info.GetInt32("Red")
            Green = info.GetInt32("Green")
            Blue = info.GetInt32("Blue")

        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1
        End Try

        Try
            BreakAt = info.GetInt32("BreakAt")
        Catch
            BreakAt = -1
        End Try

        Try
            ExtraGraphicUse = info.GetInt32("ExtraGraphicUse")
        Catch
            ExtraGraphicUse = -1
        End Try

        Try
            SidewaysFileName = info.GetString("SidewaysFileName")
        Catch
            ' Missing file names fall back to the same transparent bitmap path the default
            ' constructor uses.
            SidewaysFileName = "systemgraphics/trans.bmp"
        End Try

        Try
            NationalFileName = info.GetString("NationalFileName")
        Catch ex As Exception
            NationalFileName = "systemgraphics/trans.bmp"
        End Try

        Try
            Description = info.GetString("Description")
        Catch
            Description = ""
        End Try

        Try
            SFIll = info.GetInt32("SFIll")
            SFExtra = info.GetInt32("SFExtra")
        Catch
            SFIll = -1
            SFExtra = -1
        End Try

    End Sub

    ''' <summary>
    ''' Only hardcoded = 0 fills anything. Any other value leaves strings as Nothing and numbers and
    ''' table entries at 0.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        If hardcoded = 0 Then
            Dim a As Integer
            Name = "Universals"
            SFIll = -1
            SFExtra = -1
            SidewaysFileName = "systemgraphics/trans.bmp"
            NationalFileName = "systemgraphics/trans.bmp"

            PeopleGroup = 0

            ' Only indices 0 to 19 get defaults here; entries 20 to 99 stay 0, so BaseMorale(20)
            ' is 0, not 50.
            For a = 0 To 19
                BaseMorale(a) = 50
                ProdMod(a) = 1
                BattleForMod(a) = 1
                BattleVSMod(a) = 1
                ProdMod2(a) = 1
                ProdMod3(a) = 1
                ProdMod4(a) = 1
            Next a

            RegCol = -1
            Red = -1
            Green = -1
            Blue = -1

            ' BreakAt is 0 here, while a stream missing the key yields -1.
            BreakAt = 0
            ExtraGraphicUse = -1

        End If
    End Sub

    Public Sub Kill()
        Dim A As Integer

    End Sub

    Public Sub ReplaceSidewaysSprite(ByVal filename As String)
        Me.SidewaysFileName = filename

        ' The current ID is passed so BitmapStore can reload into that entry; the returned ID is
        ' kept in case it differs.
        SidewaysSpriteID = BitmapStore.ReloadFile(SidewaysSpriteID, SidewaysFileName, False, False, False)
    End Sub
    Public Sub ReplaceNationalSprite(ByVal filename As String)
        Me.NationalFileName = filename

        NationalSpriteID = BitmapStore.ReloadFile(NationalSpriteID, NationalFileName, False, False, False)
    End Sub

    Public Sub LoadSprites()
        ' Both files are added with the same first two flags and differ only in the third, which
        ' is True for the national sprite.
        SidewaysSpriteID = BitmapStore.AddFile(Me.SidewaysFileName, False, False)
        NationalSpriteID = BitmapStore.AddFile(Me.NationalFileName, False, True)
    End Sub

End Class
