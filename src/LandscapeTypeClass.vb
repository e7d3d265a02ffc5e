''' <summary>
''' Holds one landscape type: its sprite file names and the bitmap IDs loaded from them, move-cost
''' and defence tables, two override lists and a set of map flags. Per-sprite data sits in parallel
''' arrays indexed 0 to BasicSpriteCounter, which AddBasicSprite grows together, while the layer
''' sprites use slots 1 to 64. Custom serialization saves only names and settings. The
''' deserialization constructor rebuilds the arrays and fills defaults for fields that older data
''' lacks, judged by DrawMod.TGame.Data.Version, and LoadSprites then turns the file names into
''' BitmapStore IDs. Clone is a full serialize/deserialize round trip, and Kill releases the same
''' bitmaps LoadSprites acquires.
''' </summary>
<Serializable()> Public Class LandscapeTypeClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String

    'list of land types

    '1 - simple landscape. main bmp acts as mask, but normally is trans colour. the other sprites are 'random filler' that cover the base sprite. akin to forest hills in civ2
    'basic sprite can contain litle sprites, random picture filler slots are added until max of 25 are reached.
    '2 - special three-side: sidesprite is blitted in slot on left and right of main sprite. akin to standard shores in civ2
    '3 - special complex land-layer: layers are blitted to multiple spots on the main sprite. see example for details. akin to hills in civ3/ford hills in civ2 with better shoreline effect
    '4 - overridden complex layer. a landscape that normally should be replaced with a land2layer but skip this between tiles of the same type. akin to to civ3 forests.
    '5 - variable image layer. basic sidesprite handling (x styles) but each sprite is a different layer. (coast 1, coast 2 in colonization)

    'basic sprite variables
    Public BasicSpriteCounter As Integer             'set to -1 if no sprites are assigned
    ''' <summary>
    ''' First of the per-sprite parallel arrays; each should hold BasicSpriteCounter + 1 entries so
    ''' that index n describes the same basic sprite in all of them. The file-name arrays are
    ''' serialized but the ID arrays are not, so IDs must be refilled through LoadSprites or the
    ''' Add/Replace methods.
    ''' </summary>
    Public BasicSpriteFileName(0) As String
    Public BasicSpriteID(0) As Integer                    'so it's not reloaded every turn.
    Public BasicSpriteFileName2(0) As String
    Public BasicSpriteFileName3(0) As String
    Public BasicSpriteID2(0) As Integer                    'so it's not reloaded every turn.
    Public BasicSpriteID3(0) As Integer
    ''' <summary>
    ''' Both constructors and the loader write -1 here as the default when nothing else is known.
    ''' </summary>
    Public BasicSpriteRandom(0) As Integer            'note this needs to be at least 3 in length to handle the random sprites. Basic spriteID's are overriden
    Public BasicPicFileName(0) As String              'overlay for simple sprites, to add random flavour. very simple movement/combat effects.
    Public BasicPicID(0) As Integer
    Public PlotLast(0) As Boolean                     'if true, the basic sprites is plotted over the sprite sheet. (for ground hugging sprites, eg ships)
    Public SheetFileName As String
    Public SheetSpriteID As Integer                  'New style 1 - sprite sheet for miniland. kicks out all other layers on zoomed out display
    Public UseSheet As Boolean                       'Dont render miniland if this is set to 0
    Public SidewaysSpriteFileName1(0) As String      'NB even if not using this style it is wise to add your starter out of the way image, to avoid problems
    Public SidewaysSPriteID1(0) As Integer
    Public SidewaysSpriteFileName2(0) As String      'NB even if not using this style it is wise to add your starter out of the way image, to avoid problems
    Public SidewaysSPriteID2(0) As Integer
    Public SidewaysSpriteFileName3(0) As String      'NB even if not using this style it is wise to add your starter out of the way image, to avoid problems
    Public SidewaysSPriteID3(0) As Integer

    'special sprite
    Public SpecialLayer As Boolean
    ''' <summary>
    ''' Saved and restored like the other flags, defaulting to False for older data; no method in
    ''' this class reads it otherwise.
    ''' </summary>
    Public SpecialLayer6 As Boolean
    ''' <summary>
    ''' Every loop here uses slots 1 to 64 only, so slot 0 is never loaded or freed. The IDs are not
    ''' serialized and are rebuilt from LayerSpriteFileName.
    ''' </summary>
    Public LayerSpriteID(64) As Integer
    Public LayerSpriteFileName(64) As String
    ''' <summary>
    ''' Highest valid index into OverridesType, with -1 meaning the list is empty; CheckOverride,
    ''' AddOverride and RemoveOverride all go by this count rather than by the array length.
    ''' </summary>
    Public OverridesCount As Integer
    Public OverridesType(0) As Integer
    ''' <summary>
    ''' Read back from a stream only when OverridesCount is above -1, otherwise reset to 0; the Sea
    ''' preset sets it to 100.
    ''' </summary>
    Public OverridesZ As Integer

    'Override2, it handles leftovers from blackedout borders, special variations and those that are placed *over* other layers, but need underlay from Overridetype
    Public OverridesCount2 As Integer
    ''' <summary>
    ''' Kept in step with OverridesCount2 the same way as the first list; data with a version below
    ''' 130 always loads with this list empty.
    ''' </summary>
    Public OverridesType2(0) As Integer

    'move cost
    Public MoveCost(99) As Integer                          'special variables: 26 (99-73) for all mech move types with less than 50 units

    Public BuildGround As Integer
    Public IsSea As Boolean
    ''' <summary>
    ''' Like MoveCost, DefBonus and DefBonusMax are resized to 100 slots after loading, whatever
    ''' length was stored.
    ''' </summary>
    Public DefBonus(99) As Single
    Public DefBonusMax(99) As Single
    Public CanBuildRoad As Boolean
    Public CanParadrop As Boolean
    Public CanAmph As Boolean
    Public RoadCostModifier As Single
    Public OverIsTop(0) As Boolean                        'if set to 0, the overlay sprites are processed before the basic sprite

    Public HidePts As Integer                        'Points needed in vehicle before vehicle is hidden

    Public PreHexPicFileName As String               'blotch effect on the square below the hex bmp. can be used for a black border. needs to be addded and bltted by hand.
    Public PreHexPicID As Integer
    ''' <summary>
    ''' Not serialized, so a clone or a freshly loaded object has this as Nothing.
    ''' </summary>
    Public TempHexBitmap As Bitmap 'set by tmap in order to speed up screen refreshes
    Public AIBlock As Integer
    ''' <summary>
    ''' Red, Blue and Green all become -1 when the stored data lacks any one of the three.
    ''' </summary>
    Public Red As Integer
    Public Blue As Integer
    Public Green As Integer
    Public Interior As Boolean                       'if set, main sprite will be used and not plotted by other land sprites instead of trans colour. this costs much more memory but allows blackout over hills.
    Public ExtraExterior As Integer                  'if -1, nothing happens, if >-1 it's the level below that appears in borders - ie trees on grass
    Public ExtraExteriorSame As Boolean              '...unless this is set, in which case the same level of tile is used on the borders.
    Public BlackedOut As Boolean
    Public PreHexBorder As Integer

    Public Description As String
    Public DontShowInList As Boolean

    ''' <summary>
    ''' NavyOverride and AirOverride default to -1 both in the constructor and when loading older
    ''' data.
    ''' </summary>
    Public NavyOverride As Integer
    Public AirOverride As Integer
    Public Transparent As Boolean                     'if this is set then the war mod mechanism is turned of for land units. (towns in CIVCON)
    'adds an overload for the .net-crap
    Public Function Clone() As LandscapeTypeClass
        ' Deep copy by round trip: Serialize calls GetObjectData and Deserialize calls the
        ' protected constructor, so the copy gets only the saved names and settings. Bitmap IDs,
        ' LayerSpriteID and TempHexBitmap come back at their initial values. Because the
        ' constructor checks DrawMod.TGame.Data.Version, a global version below 130 also resets
        ' the newer fields in the copy.
        Dim bnry As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim ms As New System.IO.MemoryStream()

        bnry.Serialize(ms, Me)
        ' Rewinding is needed because Deserialize reads from the current position, which sits at
        ' the end of the stream after Serialize.
        ms.Position = 0

        'Return deserialized version of the object
        Return CType(bnry.Deserialize(ms), LandscapeTypeClass)
    End Function



    ''' <summary>
    ''' Writes each persistent field under a key equal to its name. Only file names and settings are
    ''' stored, never BasicSpriteID, BasicSpriteID2, BasicSpriteID3, BasicPicID, the sideways IDs,
    ''' LayerSpriteID, SheetSpriteID, PreHexPicID or TempHexBitmap. The keys must match the reads in
    ''' the protected constructor, and renaming one makes existing data fall back to defaults or
    ''' fail to load.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteCounter", BasicSpriteCounter)
        ' Arrays are stored whole, so the saved length is their current length, not necessarily
        ' BasicSpriteCounter + 1.
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("BasicSpriteFileName2", BasicSpriteFileName2)
        info.AddValue("BasicSpriteFileName3", BasicSpriteFileName3)
        info.AddValue("BasicPicFileName", BasicPicFileName)
        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("SpecialLayer6", SpecialLayer6)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("OverridesCount", OverridesCount)
        info.AddValue("OverridesZ", OverridesZ)
        info.AddValue("OverridesType", OverridesType)
        info.AddValue("OverridesCount2", OverridesCount2)
        info.AddValue("OverridesType2", OverridesType2)
        info.AddValue("MoveCost", MoveCost)
        info.AddValue("BuildGround", BuildGround)
        info.AddValue("PlotLast", PlotLast)
        info.AddValue("IsSea", IsSea)
        info.AddValue("DefBonus", DefBonus)
        info.AddValue("DefBonusMax", DefBonusMax)
        info.AddValue("CanBuildRoad", CanBuildRoad)
        info.AddValue("HidePts", HidePts)
        info.AddValue("RoadCostModifier", RoadCostModifier)
        info.AddValue("PreHexPicFileName", PreHexPicFileName)
        info.AddValue("AIBlock", AIBlock)
        info.AddValue("CanParadrop", CanParadrop)
        info.AddValue("BasicSpriteRandom", BasicSpriteRandom)
        info.AddValue("CanAmph", CanAmph)
        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)
        info.AddValue("Interior", Interior)
        info.AddValue("ExtraExterior", ExtraExterior)
        info.AddValue("ExtraExteriorSame", ExtraExteriorSame)
        info.AddValue("BlackedOut", BlackedOut)
        info.AddValue("PreHexBorder", PreHexBorder)
        info.AddValue("SidewaysSpriteFileName1", SidewaysSpriteFileName1)
        info.AddValue("SidewaysSpriteFileName2", SidewaysSpriteFileName2)
        info.AddValue("SidewaysSpriteFileName3", SidewaysSpriteFileName3)
        info.AddValue("Description", Description)
        info.AddValue("OverIsTop", OverIsTop)
        info.AddValue("DontShowInList", DontShowInList)
        info.AddValue("NavyOverride", NavyOverride)
        info.AddValue("AirOverride", AirOverride)
        info.AddValue("SheetFileName", SheetFileName)
        info.AddValue("UseSheet", UseSheet)
        info.AddValue("Transparent", Transparent)
    End Sub


    ''' <summary>
    ''' Deserialization constructor used by BinaryFormatter and therefore by Clone. Fields present
    ''' in every format are read directly and throw if missing. Newer fields are read only when the
    ''' global data version is 130 or more, and even then inside Try blocks, so data written before
    ''' a field existed still loads with that field's default.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        Name = info.GetString("Name")
        ' Read first because it sizes every per-sprite array. A stored -1 gives zero-length
        ' arrays, and the later For loops up to BasicSpriteCounter then run zero times.
        BasicSpriteCounter = info.GetInt32("BasicSpriteCounter")
        ReDim BasicSpriteFileName(BasicSpriteCounter)
        ReDim BasicSpriteFileName2(BasicSpriteCounter)
        ReDim BasicPicFileName(BasicSpriteCounter)
        ' The ID arrays are never stored, so this ReDim is their only sizing here; their values
        ' stay 0 until LoadSprites fills them.
        ReDim BasicSpriteID(BasicSpriteCounter)
        ReDim BasicSpriteID2(BasicSpriteCounter)
        ReDim BasicSpriteID3(BasicSpriteCounter)
        ReDim BasicPicID(BasicSpriteCounter)
        ReDim PlotLast(BasicSpriteCounter)
        ReDim BasicSpriteRandom(BasicSpriteCounter)
        ' Each GetValue replaces the array just sized, so the loaded length is the stored one.
        PlotLast = CType(info.GetValue("PlotLast", PlotLast.GetType), Boolean())
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        BasicSpriteFileName2 = CType(info.GetValue("BasicSpriteFileName2", BasicSpriteFileName2.GetType), String())
        BasicPicFileName = CType(info.GetValue("BasicPicFileName", BasicPicFileName.GetType), String())
        ' Sized only after the reads above; both version branches below either fill it with the
        ' transparent default or replace it with the stored array.
        ReDim BasicSpriteFileName3(BasicSpriteCounter)

        Dim loopthingy2 As Integer
        ' DrawMod.TGame.Data.Version is global state, so it must already describe the data being
        ' read before deserialization starts.
        If DrawMod.TGame.Data.Version < 130 Then
            'backward compatibility for Tgame versions < 1.3
            ReDim OverIsTop(BasicSpriteCounter)
            For loopthingy2 = 0 To BasicSpriteCounter
                BasicSpriteRandom(loopthingy2) = -1
                OverIsTop(loopthingy2) = False
                BasicSpriteFileName3(loopthingy2) = "systemgraphics/trans.bmp"
            Next
            SpecialLayer6 = False
        Else
            ' From here on, each field added in newer formats is read inside its own Try, so a
            ' missing key gives a default instead of aborting the whole load.
            Try
                BasicSpriteFileName3 = CType(info.GetValue("BasicSpriteFileName3", BasicSpriteFileName3.GetType), String())
            Catch
                For loopthingy2 = 0 To BasicSpriteCounter
                    BasicSpriteFileName3(loopthingy2) = "systemgraphics/trans.bmp"
                Next
            End Try
            ReDim OverIsTop(BasicSpriteCounter)
            Try
                OverIsTop = CType(info.GetValue("OverIsTop", OverIsTop.GetType), Boolean())
            Catch
                For loopthingy2 = 0 To BasicSpriteCounter
                    OverIsTop(loopthingy2) = False
                Next
            End Try
            Try
                ' The pre-sized array from above is what the Catch fills with -1 when the key is
                ' missing.
                BasicSpriteRandom = CType(info.GetValue("BasicSpriteRandom", BasicSpriteRandom.GetType), Integer())
            Catch ex As Exception
                For loopthingy2 = 0 To BasicSpriteCounter
                    BasicSpriteRandom(loopthingy2) = -1
                Next
            End Try
            Try
                SpecialLayer6 = info.GetBoolean("SpecialLayer6")
            Catch
                SpecialLayer6 = False
            End Try
        End If
        SpecialLayer = info.GetBoolean("SpecialLayer")
        LayerSpriteFileName = CType(info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType), String())
        OverridesCount = info.GetInt32("OverridesCount")
        ' OverridesZ and OverridesType are read only when the stored count says the list is
        ' non-empty. An empty list gets a one-slot array so the field is never Nothing, and the
        ' count of -1 keeps CheckOverride from scanning it.
        If OverridesCount > -1 Then
            ReDim OverridesType(OverridesCount)
            OverridesZ = info.GetInt32("OverridesZ")
            OverridesType = CType(info.GetValue("OverridesType", OverridesType.GetType), Integer())
        Else
            ReDim OverridesType(0)
            OverridesZ = 0
        End If
        ' For data below version 130 the second override list does not exist and is set to empty.
        If DrawMod.TGame.Data.Version < 130 Then
            OverridesCount2 = -1
            ReDim OverridesType2(0)
        Else
            ' If the count or the array is missing, the list is reset to empty with a count of -1,
            ' even when the count itself was read.
            Try
                OverridesCount2 = info.GetInt32("OverridesCount2")
                If OverridesCount2 > -1 Then
                    ReDim OverridesType2(OverridesCount2)
                    OverridesType2 = CType(info.GetValue("OverridesType2", OverridesType2.GetType), Integer())
                Else
                    ReDim OverridesType2(0)
                End If
            Catch
                ReDim OverridesType2(0)
                OverridesCount2 = -1
            End Try
        End If
        MoveCost = CType(info.GetValue("MoveCost", MoveCost.GetType), Integer())
        ' Normalises the table to exactly 100 entries. For example, a stored 20-entry table keeps
        ' its values in 0 to 19, and 20 to 99 become 0.
        ReDim Preserve MoveCost(99)
        BuildGround = info.GetInt32("BuildGround")
        IsSea = info.GetBoolean("IsSea")
        DefBonus = CType(info.GetValue("DefBonus", DefBonus.GetType), Single())
        DefBonusMax = CType(info.GetValue("DefBonusMax", DefBonusMax.GetType), Single())
        ReDim Preserve DefBonus(99)
        ReDim Preserve DefBonusMax(99)
        ' Stored as a Boolean but read back through GetInt32 and then converted, so 1 (or any
        ' nonzero value) restores as True and 0 as False.
        CanBuildRoad = CType(info.GetInt32("CanBuildRoad"), Boolean)
        HidePts = info.GetInt32("HidePts")
        RoadCostModifier = info.GetSingle("RoadCostModifier")
        PreHexPicFileName = info.GetString("PreHexPicFileName")
        AIBlock = info.GetInt32("AIBlock")
        CanParadrop = info.GetBoolean("CanParadrop")
        ' Unlike most flags here, CanAmph defaults to True when the key is absent.
        Try
            CanAmph = info.GetBoolean("CanAmph")
        Catch ex As Exception
            CanAmph = True
        End Try
        ' The three colour reads share one Try, so if Green or Blue is missing, a Red that was
        ' already read is overwritten with -1 too.
        Try
            Red = info.GetInt32("Red")
            Green = info.GetInt32("Green")
            Blue = info.GetInt32("Blue")
        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1
        End Try
        ' For older data the sideways arrays are sized to the sprite count and filled with the
        ' transparent image, so LoadSprites always has a file name for every index.
        If DrawMod.TGame.Data.Version < 130 Then
            DontShowInList = False
            NavyOverride = -1
            AirOverride = -1
            Description = ""
            ReDim SidewaysSpriteFileName1(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName2(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName3(BasicSpriteCounter)
            ReDim SidewaysSPriteID1(BasicSpriteCounter)
            ReDim SidewaysSPriteID2(BasicSpriteCounter)
            ReDim SidewaysSPriteID3(BasicSpriteCounter)
            For loopthingy2 = 0 To BasicSpriteCounter
                SidewaysSpriteFileName1(loopthingy2) = "systemgraphics/trans.bmp"
                SidewaysSpriteFileName2(loopthingy2) = "systemgraphics/trans.bmp"
                SidewaysSpriteFileName3(loopthingy2) = "systemgraphics/trans.bmp"
            Next
            PreHexBorder = -1
            BlackedOut = False
            ExtraExterior = -1
            ExtraExteriorSame = False
            Interior = False
            SheetFileName = "systemgraphics/trans.bmp"
            UseSheet = False
            Transparent = False
        Else
            Try
                Interior = info.GetBoolean("Interior")
            Catch
                Interior = False
            End Try
            Try
                ExtraExterior = info.GetInt32("ExtraExterior")
            Catch
                ExtraExterior = -1
            End Try
            Try
                ExtraExteriorSame = info.GetBoolean("ExtraExteriorSame")
            Catch
                ExtraExteriorSame = False
            End Try
            Try
                BlackedOut = info.GetBoolean("BlackedOut")
            Catch
                BlackedOut = False
            End Try
            Try
                PreHexBorder = info.GetInt32("PreHexBorder")
            Catch
                PreHexBorder = -1
            End Try
            ReDim SidewaysSpriteFileName1(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName2(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName3(BasicSpriteCounter)
            ReDim SidewaysSPriteID1(BasicSpriteCounter)
            ReDim SidewaysSPriteID2(BasicSpriteCounter)
            ReDim SidewaysSPriteID3(BasicSpriteCounter)
            ' The current format stores three string arrays. The second and third reads pass the
            ' first array's type, which is the same String() type.
            Try
                SidewaysSpriteFileName1 = CType(info.GetValue("SidewaysSpriteFileName1", SidewaysSpriteFileName1.GetType), String())
                SidewaysSpriteFileName2 = CType(info.GetValue("SidewaysSpriteFileName2", SidewaysSpriteFileName1.GetType), String())
                SidewaysSpriteFileName3 = CType(info.GetValue("SidewaysSpriteFileName3", SidewaysSpriteFileName1.GetType), String())
            Catch
                ' Fallback for data that stored each sideways sprite as a single string: that
                ' string goes into slot 0 and is copied to every other sprite index.
                Try
                    SidewaysSpriteFileName1(0) = info.GetString("SidewaysSpriteFileName1")
                    SidewaysSpriteFileName2(0) = info.GetString("SidewaysSpriteFileName2")
                    SidewaysSpriteFileName3(0) = info.GetString("SidewaysSpriteFileName3")
                    For loopthingy2 = 1 To BasicSpriteCounter
                        SidewaysSpriteFileName1(loopthingy2) = SidewaysSpriteFileName1(0)
                        SidewaysSpriteFileName2(loopthingy2) = SidewaysSpriteFileName2(0)
                        SidewaysSpriteFileName3(loopthingy2) = SidewaysSpriteFileName3(0)
                    Next
                Catch
                    ' Neither format was readable, so every slot gets the transparent image.
                    For loopthingy2 = 0 To BasicSpriteCounter
                        SidewaysSpriteFileName1(loopthingy2) = "systemgraphics/trans.bmp"
                        SidewaysSpriteFileName2(loopthingy2) = "systemgraphics/trans.bmp"
                        SidewaysSpriteFileName3(loopthingy2) = "systemgraphics/trans.bmp"
                    Next
                End Try
            End Try
            ' SheetFileName and UseSheet share one Try, so if either is missing both reset to the
            ' transparent sheet with UseSheet False.
            Try
                SheetFileName = info.GetString("SheetFileName")
                UseSheet = info.GetBoolean("UseSheet")
            Catch ex As Exception
                SheetFileName = "systemgraphics/trans.bmp"
                UseSheet = False
            End Try
            Try
                Description = info.GetString("Description")
            Catch
                Description = ""
            End Try
            Try
                DontShowInList = info.GetBoolean("DontShowInList")
            Catch
                DontShowInList = False
            End Try
            Try
                NavyOverride = info.GetInt32("NavyOverride")
                AirOverride = info.GetInt32("AirOverride")
            Catch
                NavyOverride = -1
                AirOverride = -1
            End Try
            Try
                Transparent = info.GetBoolean("Transparent")
            Catch ex As Exception
                Transparent = False
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Linear scan over OverridesType(0..OverridesCount) that returns True if lt appears anywhere
    ''' in the list. For example, with OverridesType = {3, 7} and OverridesCount = 1, lt = 7 gives
    ''' True and lt = 5 gives False. An empty list, with a count of -1 or lower, returns False
    ''' without touching the array.
    ''' </summary>
    Public Function CheckOverride(ByVal lt As Integer) As Boolean
        If OverridesCount > -1 Then
            Dim n As Integer = 0
            Dim loopthingy As Integer
            For loopthingy = 0 To OverridesCount
                If OverridesType(loopthingy) = lt Then n = 1
            Next
            If n = 1 Then Return True Else Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same scan as CheckOverride, but over OverridesType2 bounded by OverridesCount2.
    ''' </summary>
    Public Function CheckOverride2(ByVal lt As Integer) As Boolean
        If OverridesCount2 > -1 Then
            Dim n As Integer = 0
            Dim loopthingy As Integer
            For loopthingy = 0 To OverridesCount2
                If OverridesType2(loopthingy) = lt Then n = 1
            Next
            If n = 1 Then Return True Else Return False
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Appends lt as a new last entry. A count below -1 is clamped to -1 first, so the new entry
    ''' always lands at the index equal to the new count. ReDim Preserve keeps the existing entries,
    ''' and duplicates are not filtered.
    ''' </summary>
    Public Sub AddOverride(ByVal lt As Integer)
        If OverridesCount < -1 Then OverridesCount = -1
        OverridesCount = OverridesCount + 1
        ReDim Preserve OverridesType(OverridesCount)
        OverridesType(OverridesCount) = lt
    End Sub

    ''' <summary>
    ''' Removes by position, not by type value: entries after nr shift down one place and the array
    ''' shrinks. For example, {4, 5, 6} with count 2 and nr 0 becomes {5, 6, 6}, then count 1 and
    ''' {5, 6}. When nr is the last index no shift is needed and only the truncation happens.
    ''' </summary>
    Public Sub RemoveOverride(ByVal nr As Integer)
        Dim loopthingy As Integer
        If nr < OverridesCount Then
            For loopthingy = nr To OverridesCount - 1
                OverridesType(loopthingy) = OverridesType(loopthingy + 1)
            Next
        End If
        OverridesCount = OverridesCount - 1
        ' When the count drops to -1 the array keeps its last slot, but every reader goes by the
        ' count, so that slot is ignored.
        If OverridesCount > -1 Then ReDim Preserve OverridesType(OverridesCount)
    End Sub

    ''' <summary>
    ''' Same append logic as AddOverride, applied to the second list.
    ''' </summary>
    Public Sub AddOverride2(ByVal lt As Integer)
        If OverridesCount2 < -1 Then OverridesCount2 = -1
        OverridesCount2 = OverridesCount2 + 1
        ReDim Preserve OverridesType2(OverridesCount2)
        OverridesType2(OverridesCount2) = lt
    End Sub

    ''' <summary>
    ''' Same positional removal as RemoveOverride, applied to the second list.
    ''' </summary>
    Public Sub RemoveOverride2(ByVal nr As Integer)
        Dim loopthingy As Integer
        If nr < OverridesCount2 Then
            For loopthingy = nr To OverridesCount2 - 1
                OverridesType2(loopthingy) = OverridesType2(loopthingy + 1)
            Next
        End If
        OverridesCount2 = OverridesCount2 - 1
        If OverridesCount2 > -1 Then ReDim Preserve OverridesType2(OverridesCount2)
    End Sub


    ''' <summary>
    ''' Builds a preset chosen by hardcoded: 0 gives a plain default land and 1 gives a sea type
    ''' with layer sprites. Any other value sets only the shared defaults and leaves the rest at
    ''' their type defaults (0, False, Nothing). No bitmaps are loaded here, so every ID stays 0
    ''' until LoadSprites runs.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        ExtraExterior = -1
        ExtraExteriorSame = False
        OverridesCount2 = -1
        NavyOverride = -1
        AirOverride = -1
        ' These shared defaults apply to every preset. Slot 0 of each declared array already
        ' exists from the field declarations, so no ReDim is needed.
        SidewaysSpriteFileName1(0) = "systemgraphics/trans.bmp"
        SidewaysSpriteFileName2(0) = "systemgraphics/trans.bmp"
        SidewaysSpriteFileName3(0) = "systemgraphics/trans.bmp"

        Dim loopthingy As Integer
        ' Default land: one basic sprite at index 0 with all images set to the transparent file,
        ' and no layer sprites.
        If hardcoded = 0 Then
            SidewaysSpriteFileName1(0) = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName2(0) = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName3(0) = "systemgraphics/trans.bmp"
            Name = "Default Land"
            BasicSpriteCounter = 0
            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName2(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName3(0) = "systemgraphics/trans.bmp"
            BasicPicFileName(0) = "systemgraphics/trans.bmp"
            PreHexPicFileName = "systemgraphics/trans.bmp"
            BasicSpriteRandom(0) = -1
            BasicSpriteID(0) = 0
            SpecialLayer = False
            ' Only the first 20 move-cost slots are set; slots 20 to 99 stay 0.
            For loopthingy = 0 To 19
                MoveCost(loopthingy) = 9999
            Next
            CanParadrop = True
        End If
        ' Sea preset: SpecialLayer is on, so the 64 layer names are filled for LoadSprites and
        ' Kill to use.
        If hardcoded = 1 Then
            Name = "Sea"
            CanParadrop = True
            BasicSpriteCounter = 0
            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName2(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName3(0) = "systemgraphics/trans.bmp"
            BasicPicFileName(0) = "systemgraphics/trans.bmp"
            PreHexPicFileName = "systemgraphics/trans.bmp"
            BasicSpriteRandom(0) = -1
            BasicSpriteID(0) = 0
            SpecialLayer = True
            For loopthingy = 1 To 64
                LayerSpriteFileName(loopthingy) = "systemgraphics/trans.bmp"
            Next
            ' Starts the override list with one entry, type 0, so CheckOverride(0) returns True
            ' for this preset.
            OverridesCount = 0
            OverridesType(0) = 0
            NavyOverride = -1
            AirOverride = -1
            OverridesZ = 100

            RoadCostModifier = 1
            For loopthingy = 0 To 19
                MoveCost(loopthingy) = 999
            Next
        End If

        ' Applied to every preset, so the sheet is never Nothing and minimap sheet use is off.
        SheetFileName = "systemgraphics/trans.bmp"
        UseSheet = False

    End Sub

    ''' <summary>
    ''' Fills layer slots 1 to 64 from a fixed naming scheme: a1, then b1 to b6, c1 to c15, d1 to
    ''' d20, e1 to e15, f1 to f6 and g1. For example, dirstring "land/hills" and extstring ".bmp"
    ''' give slot 9 the name "land/hills/c2.bmp". extstring is appended as given, so it must include
    ''' its dot. SpecialLayer is not changed here.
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

        ' Loads or reloads all 64 layer bitmaps at once, so the new names take effect immediately.
        ReloadSpecialSprites()
    End Sub

    ''' <summary>
    ''' Releases every bitmap this object took from BitmapStore, mirroring LoadSprites. Layer
    ''' bitmaps are removed under the same SpecialLayer and not-UseSheet condition that LoadSprites
    ''' loads them under. The file names are kept, so LoadSprites can load the same images again
    ''' afterwards.
    ''' </summary>
    Public Sub Kill()
        If BasicSpriteCounter > -1 Then
            Dim loopthingy As Integer
            For loopthingy = 0 To BasicSpriteCounter
                BitmapStore.RemoveBitmapNr(BasicSpriteID(loopthingy))
                BitmapStore.RemoveBitmapNr(BasicSpriteID2(loopthingy))
                BitmapStore.RemoveBitmapNr(BasicSpriteID3(loopthingy))
                BitmapStore.RemoveBitmapNr(BasicPicID(loopthingy))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID1(loopthingy))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID2(loopthingy))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID3(loopthingy))
            Next
        End If
        If SpecialLayer = True Then
            If UseSheet = False Then
                Dim loopthingy As Integer
                For loopthingy = 1 To 64
                    BitmapStore.RemoveBitmapNr(LayerSpriteID(loopthingy))
                Next
            End If
        End If
        BitmapStore.RemoveBitmapNr(SheetSpriteID)
        BitmapStore.RemoveBitmapNr(PreHexPicID)
    End Sub

    ''' <summary>
    ''' Appends a basic sprite at index BasicSpriteCounter + 1, growing all 17 per-sprite arrays
    ''' together so they stay aligned by index. Starting from BasicSpriteCounter = -1, the first
    ''' call creates index 0. Every image for the new slot is loaded into BitmapStore at once, so
    ''' this must not run before BitmapStore is ready.
    ''' </summary>
    Public Sub AddBasicSprite(ByVal filename As String, ByVal picfilename As String)
        BasicSpriteCounter = BasicSpriteCounter + 1
        ReDim Preserve BasicSpriteFileName(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID(BasicSpriteCounter)
        ReDim Preserve BasicSpriteFileName2(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID2(BasicSpriteCounter)
        ReDim Preserve BasicSpriteFileName3(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID3(BasicSpriteCounter)
        ReDim Preserve BasicPicFileName(BasicSpriteCounter)
        ReDim Preserve BasicPicID(BasicSpriteCounter)
        ReDim Preserve PlotLast(BasicSpriteCounter)
        ReDim Preserve BasicSpriteRandom(BasicSpriteCounter)
        ReDim Preserve OverIsTop(BasicSpriteCounter)
        ReDim Preserve SidewaysSpriteFileName1(BasicSpriteCounter)
        ReDim Preserve SidewaysSpriteFileName2(BasicSpriteCounter)
        ReDim Preserve SidewaysSpriteFileName3(BasicSpriteCounter)
        ReDim Preserve SidewaysSPriteID1(BasicSpriteCounter)
        ReDim Preserve SidewaysSPriteID2(BasicSpriteCounter)
        ReDim Preserve SidewaysSPriteID3(BasicSpriteCounter)

        ' The new slot gets the given main image, a plain image for the second sprite and the
        ' transparent image for the third and sideways sprites. PlotLast and BasicSpriteRandom are
        ' not set, so they start at False and 0.
        BasicSpriteFileName(BasicSpriteCounter) = filename
        BasicSpriteID(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName(BasicSpriteCounter), False, True)
        BasicSpriteFileName2(BasicSpriteCounter) = "default/plain/plain.bmp"
        BasicSpriteID2(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName2(BasicSpriteCounter), False, True)
        BasicSpriteFileName3(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        BasicSpriteID3(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName3(BasicSpriteCounter), False, True)
        SidewaysSpriteFileName1(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID1(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName1(BasicSpriteCounter), False, True)
        SidewaysSpriteFileName2(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID2(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName2(BasicSpriteCounter), False, True)
        SidewaysSpriteFileName3(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID3(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName3(BasicSpriteCounter), False, True)
        BasicPicFileName(BasicSpriteCounter) = picfilename
        OverIsTop(BasicSpriteCounter) = False
        ' The overlay picture is loaded with False as the last AddFile argument, like BasicPicID
        ' in LoadSprites.
        BasicPicID(BasicSpriteCounter) = BitmapStore.AddFile(BasicPicFileName(BasicSpriteCounter), False, False)
    End Sub

    ''' <summary>
    ''' Stores the new name, then asks BitmapStore to reload into the existing ID. The returned ID
    ''' is kept, since it may differ from the one passed in.
    ''' </summary>
    Public Sub ReplaceSpriteSheet(ByVal filename As String)
        SheetFileName = filename
        SheetSpriteID = BitmapStore.ReloadFile(SheetSpriteID, SheetFileName, False, True, False)
    End Sub


    ''' <summary>
    ''' Each Replace method follows this pattern: store the name, then reload with the current ID
    ''' and keep the returned one. nr must lie between 0 and BasicSpriteCounter.
    ''' </summary>
    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName(nr) = filename
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename, False, True, False)
    End Sub
    Public Sub ReplaceBasicSprite2(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName2(nr) = filename
        BasicSpriteID2(nr) = BitmapStore.ReloadFile(BasicSpriteID2(nr), filename, False, True, False)
    End Sub
    Public Sub ReplaceBasicSprite3(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName3(nr) = filename
        BasicSpriteID3(nr) = BitmapStore.ReloadFile(BasicSpriteID3(nr), filename, False, True, False)
    End Sub
    Public Sub ReplacePicSprite(ByVal nr As Integer, ByVal filename As String)
        BasicPicFileName(nr) = filename
        BasicPicID(nr) = BitmapStore.ReloadFile(BasicPicID(nr), filename, False, False, False)
    End Sub

    ''' <summary>
    ''' The sideways Replace methods take the file name first and the index second, the reverse of
    ''' the basic-sprite Replace methods.
    ''' </summary>
    Public Sub ReplaceSidewaysSprite1(ByVal filename As String, ByVal nr As Integer)
        SidewaysSpriteFileName1(nr) = filename
        SidewaysSPriteID1(nr) = BitmapStore.ReloadFile(SidewaysSPriteID1(nr), SidewaysSpriteFileName1(nr), False, False, False)
    End Sub

    Public Sub ReplaceSidewaysSprite2(ByVal filename As String, ByVal nr As Integer)
        SidewaysSpriteFileName2(nr) = filename
        SidewaysSPriteID2(nr) = BitmapStore.ReloadFile(SidewaysSPriteID2(nr), SidewaysSpriteFileName2(nr), False, False, False)
    End Sub

    Public Sub ReplaceSidewaysSprite3(ByVal filename As String, ByVal nr As Integer)
        SidewaysSpriteFileName3(nr) = filename
        SidewaysSPriteID3(nr) = BitmapStore.ReloadFile(SidewaysSPriteID3(nr), SidewaysSpriteFileName3(nr), False, False, False)
    End Sub
    Public Sub ReplacePreHexPicSprite(ByVal filename As String)
        PreHexPicFileName = filename
        PreHexPicID = BitmapStore.ReloadFile(PreHexPicID, filename, False, True, False)
    End Sub

    Public Sub ReplaceSpecialSprite(ByVal nr As Integer, ByVal filename As String)
        LayerSpriteFileName(nr) = filename
        LayerSpriteID(nr) = BitmapStore.ReloadFile(LayerSpriteID(nr), filename, False, True, False)
    End Sub

    ''' <summary>
    ''' Turns every stored file name into a BitmapStore ID. The ID arrays are not serialized, so
    ''' after construction or deserialization this is what gives them values. The per-sprite loop is
    ''' skipped when BasicSpriteCounter is -1.
    ''' </summary>
    Public Sub LoadSprites()
        If BasicSpriteCounter > -1 Then
            Dim loopthingy As Integer
            For loopthingy = 0 To BasicSpriteCounter
                BasicSpriteID(loopthingy) = BitmapStore.AddFile(BasicSpriteFileName(loopthingy), False, True)
                BasicSpriteID2(loopthingy) = BitmapStore.AddFile(BasicSpriteFileName2(loopthingy), False, True)
                BasicSpriteID3(loopthingy) = BitmapStore.AddFile(BasicSpriteFileName3(loopthingy), False, True)
                BasicPicID(loopthingy) = BitmapStore.AddFile(BasicPicFileName(loopthingy), False, False)
                SidewaysSPriteID1(loopthingy) = BitmapStore.AddFile(SidewaysSpriteFileName1(loopthingy), False, False)
                SidewaysSPriteID2(loopthingy) = BitmapStore.AddFile(SidewaysSpriteFileName2(loopthingy), False, False)
                SidewaysSPriteID3(loopthingy) = BitmapStore.AddFile(SidewaysSpriteFileName3(loopthingy), False, False)
            Next
        End If
        ' Layer sprites are loaded only for special-layer types that do not use a sheet, the same
        ' condition Kill uses to free them.
        If SpecialLayer = True Then
            If UseSheet = False Then
                Dim loopthingy As Integer
                For loopthingy = 1 To 64
                    LayerSpriteID(loopthingy) = BitmapStore.AddFile(LayerSpriteFileName(loopthingy), False, True)
                Next
            End If
        End If
        ' The pre-hex picture and the sheet are loaded for every type. The constructors always set
        ' SheetFileName, and the transparent default applies when the stored data lacks one.
        PreHexPicID = BitmapStore.AddFile(PreHexPicFileName, False, True)
        SheetSpriteID = BitmapStore.AddFile(SheetFileName, False, True)

    End Sub


    ''' <summary>
    ''' Refreshes layer slots 1 to 64 from LayerSpriteFileName without checking SpecialLayer or
    ''' UseSheet.
    ''' </summary>
    Public Sub ReloadSpecialSprites()
        Dim loopthingy As Integer
        For loopthingy = 1 To 64
            ' An ID above 0 is taken to mean the slot already has a bitmap, which is reloaded in
            ' place; 0, the value a never-loaded slot has, leads to a fresh AddFile.
            If LayerSpriteID(loopthingy) > 0 Then
                LayerSpriteID(loopthingy) = BitmapStore.ReloadFile(LayerSpriteID(loopthingy), LayerSpriteFileName(loopthingy), False, True, False)
            Else
                LayerSpriteID(loopthingy) = BitmapStore.AddFile(LayerSpriteFileName(loopthingy), False, True)
            End If
        Next


    End Sub


End Class
