' Describes a road type with its name, six basic sprite files, a 100-slot move-cost table, EP
' cost, thickness, an optional 64-entry special layer set, an optional sprite sheet and a
' transparency flag. Serialization stores file names and settings but not the BitmapStore IDs.
' After construction or deserialization, LoadSprites registers the files and fills the ID fields,
' and Kill releases them. The Replace and Reload methods swap files while reusing the stored IDs.
' Keys read inside Try blocks fall back to defaults when they are absent from saved data.
Imports System.Runtime.Serialization

<Serializable()> Public Class RoadTypeClass
    Implements ISerializable

    Public Name As String
    ''' <summary>
    ''' Parallel to BasicSpriteID: the name at index n is the file behind the BitmapStore ID at the
    ''' same index, for indices 0 to 5.
    ''' </summary>
    Public BasicSpriteFileName(5) As String
    Public BasicSpriteID(5) As Integer
    ''' <summary>
    ''' 100 slots, indices 0 to 99, restored to that size on load.
    ''' </summary>
    Public MoveCostOverrule(99) As Integer
    Public EPCost As Integer
    Public Thickness As Integer

    ''' <summary>
    ''' Both layer arrays have 65 slots, but only indices 1 to 64 are filled, loaded and released;
    ''' index 0 is never used.
    ''' </summary>
    Public LayerSpriteID(64) As Integer
    Public LayerSpriteFileName(64) As String
    Public SpecialLayer As Boolean

    ''' <summary>
    ''' Both constructors set this to -1 when no value is given.
    ''' </summary>
    Public FirstDrawOther As Integer

    Public SheetFileName As String
    ''' <summary>
    ''' Not serialized; LoadSprites assigns it, and ReplaceSpriteSheet and Kill use it.
    ''' </summary>
    Public SheetSpriteID As Integer
    Public UseSheet As Boolean

    Public Transparent As Boolean


    ''' <summary>
    ''' Writes eleven keys. BasicSpriteID, LayerSpriteID and SheetSpriteID are left out, so after
    ''' deserialization they stay 0 until LoadSprites runs.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("MoveCostOverrule", MoveCostOverrule)
        info.AddValue("EPCost", EPCost)
        info.AddValue("Thickness", Thickness)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("FirstDrawOther", FirstDrawOther)
        info.AddValue("SheetFileName", SheetFileName)
        info.AddValue("UseSheet", UseSheet)
        info.AddValue("Transparent", Transparent)
    End Sub


    ''' <summary>
    ''' Name, BasicSpriteFileName, MoveCostOverrule and EPCost are required, and a missing key
    ''' throws. Every later key has a default.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType()), String())
        MoveCostOverrule = CType(info.GetValue("MoveCostOverrule", MoveCostOverrule.GetType()), Integer())
        ' MoveCostOverrule is resized to 100 slots, keeping stored values and zero-filling the
        ' rest. LayerSpriteFileName below gets no such resize.
        ReDim Preserve MoveCostOverrule(99)
        EPCost = info.GetInt32("EPCost")

        Dim i As Integer
        Dim enu As SerializationInfoEnumerator


        ' A missing Thickness becomes 1. The hardcoded constructor leaves it at 0.
        Try
            Thickness = info.GetInt32("Thickness")
        Catch ex As Exception
            Thickness = 1
        End Try

        ' The layer names and SpecialLayer are treated as a pair. If either key is missing, the
        ' array is replaced by 65 Nothing entries and the special layer is turned off.
        Try
            LayerSpriteFileName = CType(info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType()), String())
            SpecialLayer = info.GetBoolean("SpecialLayer")
        Catch
            ReDim LayerSpriteFileName(64)
            SpecialLayer = False
        End Try

        Try
            FirstDrawOther = info.GetInt32("FirstDrawOther")
        Catch
            FirstDrawOther = -1
        End Try

        ' The sheet name and UseSheet are also a pair. When either is missing, the sheet falls
        ' back to the same placeholder path the hardcoded constructor uses, and sheet use is
        ' switched off.
        Try
            SheetFileName = info.GetString("SheetFileName")
            UseSheet = info.GetBoolean("UseSheet")
        Catch ex As Exception
            SheetFileName = "systemgraphics/trans.bmp"
            UseSheet = False
        End Try

        Try
            Transparent = info.GetBoolean("Transparent")
        Catch ex As Exception
            Transparent = False
        End Try

    End Sub


    ''' <summary>
    ''' Fills layer slots 1 to 64 in fixed groups: a1, b1 to b6, c1 to c15, d1 to d20, e1 to e15, f1
    ''' to f6 and g1, which is 1+6+15+20+15+6+1 = 64 names. For example, dirstring "roads/dirt" and
    ''' extstring ".png" give slot 8 the name "roads/dirt/c1.png". It does not change SpecialLayer
    ''' or UseSheet.
    ''' </summary>
    Public Sub AutoLoadSpecial(ByVal dirstring As String, ByVal extstring As String)
        LayerSpriteFileName(1) = dirstring & "/a1" & extstring
        LayerSpriteFileName(2) = dirstring & "/b1" & extstring
        LayerSpriteFileName(3) = dirstring & "/b2" & extstring
        LayerSpriteFileName(4) = dirstring & "/b3" & extstring
        LayerSpriteFileName(5) = dirstring & "/b4" & extstring
        LayerSpriteFileName(6) = dirstring & "/b5" & extstring
        LayerSpriteFileName(7) = dirstring & "/b6" & extstring

        LayerSpriteFileName(8) = dirstring & "/c1" & extstring
        LayerSpriteFileName(9) = dirstring & "/c2" & extstring
        LayerSpriteFileName(10) = dirstring & "/c3" & extstring
        LayerSpriteFileName(11) = dirstring & "/c4" & extstring
        LayerSpriteFileName(12) = dirstring & "/c5" & extstring
        LayerSpriteFileName(13) = dirstring & "/c6" & extstring
        LayerSpriteFileName(14) = dirstring & "/c7" & extstring
        LayerSpriteFileName(15) = dirstring & "/c8" & extstring
        LayerSpriteFileName(16) = dirstring & "/c9" & extstring
        LayerSpriteFileName(17) = dirstring & "/c10" & extstring
        LayerSpriteFileName(18) = dirstring & "/c11" & extstring
        LayerSpriteFileName(19) = dirstring & "/c12" & extstring
        LayerSpriteFileName(20) = dirstring & "/c13" & extstring
        LayerSpriteFileName(21) = dirstring & "/c14" & extstring
        LayerSpriteFileName(22) = dirstring & "/c15" & extstring

        LayerSpriteFileName(23) = dirstring & "/d1" & extstring
        LayerSpriteFileName(24) = dirstring & "/d2" & extstring
        LayerSpriteFileName(25) = dirstring & "/d3" & extstring
        LayerSpriteFileName(26) = dirstring & "/d4" & extstring
        LayerSpriteFileName(27) = dirstring & "/d5" & extstring
        LayerSpriteFileName(28) = dirstring & "/d6" & extstring
        LayerSpriteFileName(29) = dirstring & "/d7" & extstring
        LayerSpriteFileName(30) = dirstring & "/d8" & extstring
        LayerSpriteFileName(31) = dirstring & "/d9" & extstring
        LayerSpriteFileName(32) = dirstring & "/d10" & extstring
        LayerSpriteFileName(33) = dirstring & "/d11" & extstring
        LayerSpriteFileName(34) = dirstring & "/d12" & extstring
        LayerSpriteFileName(35) = dirstring & "/d13" & extstring
        LayerSpriteFileName(36) = dirstring & "/d14" & extstring
        LayerSpriteFileName(37) = dirstring & "/d15" & extstring
        LayerSpriteFileName(38) = dirstring & "/d16" & extstring
        LayerSpriteFileName(39) = dirstring & "/d17" & extstring
        LayerSpriteFileName(40) = dirstring & "/d18" & extstring
        LayerSpriteFileName(41) = dirstring & "/d19" & extstring
        LayerSpriteFileName(42) = dirstring & "/d20" & extstring

        LayerSpriteFileName(43) = dirstring & "/e1" & extstring
        LayerSpriteFileName(44) = dirstring & "/e2" & extstring
        LayerSpriteFileName(45) = dirstring & "/e3" & extstring
        LayerSpriteFileName(46) = dirstring & "/e4" & extstring
        LayerSpriteFileName(47) = dirstring & "/e5" & extstring
        LayerSpriteFileName(48) = dirstring & "/e6" & extstring
        LayerSpriteFileName(49) = dirstring & "/e7" & extstring
        LayerSpriteFileName(50) = dirstring & "/e8" & extstring
        LayerSpriteFileName(51) = dirstring & "/e9" & extstring
        LayerSpriteFileName(52) = dirstring & "/e10" & extstring
        LayerSpriteFileName(53) = dirstring & "/e11" & extstring
        LayerSpriteFileName(54) = dirstring & "/e12" & extstring
        LayerSpriteFileName(55) = dirstring & "/e13" & extstring
        LayerSpriteFileName(56) = dirstring & "/e14" & extstring
        LayerSpriteFileName(57) = dirstring & "/e15" & extstring

        LayerSpriteFileName(58) = dirstring & "/f1" & extstring
        LayerSpriteFileName(59) = dirstring & "/f2" & extstring
        LayerSpriteFileName(60) = dirstring & "/f3" & extstring
        LayerSpriteFileName(61) = dirstring & "/f4" & extstring
        LayerSpriteFileName(62) = dirstring & "/f5" & extstring
        LayerSpriteFileName(63) = dirstring & "/f6" & extstring

        LayerSpriteFileName(64) = dirstring & "/g1" & extstring

        ' Runs only after all 64 names are set, so that each slot loads its new file.
        ReloadSpecialSprites()
    End Sub

    ''' <summary>
    ''' For any argument, FirstDrawOther and the sheet fields get defaults. Only 0 also sets the
    ''' name, six placeholder basic sprites and an EPCost of -1.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        FirstDrawOther = -1
        If hardcoded = 0 Then
            Me.Name = "Default Road"
            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(1) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(2) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(3) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(4) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(5) = "systemgraphics/trans.bmp"
            EPCost = -1
        End If
        SheetFileName = "systemgraphics/trans.bmp"
        UseSheet = False
        Dim i As Integer

    End Sub

    ''' <summary>
    ''' Basic sprites and the sheet are always released. Layer sprites are released under the same
    ''' SpecialLayer-and-no-sheet condition that LoadSprites uses to add them.
    ''' </summary>
    Public Sub Kill()


        Dim i As Integer
        For i = 0 To 5
            BitmapStore.RemoveBitmapNr(BasicSpriteID(i))
        Next i
        BitmapStore.RemoveBitmapNr(SheetSpriteID)

        If SpecialLayer Then
            If UseSheet = False Then
                For i = 1 To 64
                    BitmapStore.RemoveBitmapNr(LayerSpriteID(i))
                Next i
            Else
            End If
        Else

        End If

    End Sub

    ''' <summary>
    ''' nr must be 0 to 5, or the array access throws. The name is stored first so later
    ''' serialization saves it, and ReloadFile receives the old ID and returns the ID kept from then
    ''' on.
    ''' </summary>
    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName(nr) = filename
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename, False, True, False)
    End Sub

    ''' <summary>
    ''' A positive ID means the slot already holds a registered bitmap, which is reloaded in place;
    ''' 0 or below adds a new file. This method checks neither SpecialLayer nor UseSheet.
    ''' </summary>
    Public Sub ReloadSpecialSprites()
        Dim i As Integer
        For i = 1 To 64
            If LayerSpriteID(i) > 0 Then
                LayerSpriteID(i) = BitmapStore.ReloadFile(LayerSpriteID(i), LayerSpriteFileName(i), False, True, False)
            Else
                LayerSpriteID(i) = BitmapStore.AddFile(LayerSpriteFileName(i), False, True)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' The path is recorded for serialization, and the existing sheet ID is passed to ReloadFile,
    ''' whose result replaces it.
    ''' </summary>
    Public Sub ReplaceSpriteSheet(ByVal filename As String)
        SheetFileName = filename
        SheetSpriteID = BitmapStore.ReloadFile(SheetSpriteID, SheetFileName, False, True, False)
    End Sub

    ''' <summary>
    ''' Registers every file with AddFile and overwrites the ID fields. Layer sprites are added only
    ''' when SpecialLayer is on and UseSheet is off.
    ''' </summary>
    Public Sub LoadSprites()
        Dim i As Integer
        For i = 0 To 5
            BasicSpriteID(i) = BitmapStore.AddFile(BasicSpriteFileName(i), False, True)
        Next i

        If SpecialLayer Then
            If UseSheet = False Then
                For i = 1 To 64
                    LayerSpriteID(i) = BitmapStore.AddFile(LayerSpriteFileName(i), False, True)
                Next i
            Else
            End If
        Else

        End If
        ' The sheet is added even when UseSheet is False, which matches Kill always removing it.
        SheetSpriteID = BitmapStore.AddFile(SheetFileName, False, True)

    End Sub


End Class
