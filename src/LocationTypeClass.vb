Imports System.Runtime.Serialization

''' <summary>
''' One kind of location (building or site) with build rules, costs, production, durability and AI
''' hints. Custom serialization lets older saves that lack newer fields still load, with each
''' missing field set to a default.
''' </summary>
<Serializable()> Public Class LocationTypeClass : Implements ISerializable

    Public Name As String               'Name of this loc type

    Public OverdrawLTNr As Integer      'X<0 if free, X>=0 if overdrawing LocType(X)
    Public OverdrawSpriteNr As Integer  'Number of the sprite (animation frame) that this sprite overdraws

    Public ExtraGraphic As Integer 'X>=0 if an Extragraphic is needed

    Public BuildgroundType(99) As Boolean       'True if Buildables of this type can be built on this kind of ground. See enumTerrain
    Public PeopleGroup(99) As Boolean           'PeopleGroup(X) = True if PeopleType(PeopleGroup(x)) are allowed to enter this LocType
    Public ItemGroup(99) As Boolean      'ItemGroup(X) = True if this is an item that can be stored in this location

    Public MaxProd As Integer  'Max  amount of supplies produced per turn (except when set to MaxProd or less in an AutoProd item location)

    Public IsPort As Boolean    'True if it can be built next to water
    Public IsAirfield As Boolean 'True if it can be built at places with perfect slope

    Public StructuralPts As Integer     'When structural pts = 0, location explodes
    Public OnDestructLT As Integer      'Set X >= 0 to change to a location type after being destroyed
    Public OnDestructSpriteNr As Integer 'When OnDestruct >=0, this is the sprite number
    Public AutoRecoverPts As Integer     'Under machine control, this location recovers this many StructuralPts every turn
    Public Invincible As Boolean 'Invincible: True if this LocType cannot be destroyed

    Public UpgradeNr As Integer         'Number of upgrade locationtype (this one can get).  <0 of none
    Public DowngradeNr As Integer       'Number of downgrade locationtype (this one can get).  <0 of none

    Public LocTypeGroup As Integer  'Used for detecting small bugs in the code. X>=0
    Public MinDistance(99) As Integer  'Used for minimal distance between 2 locations (x>=0) MinDistance(minimum distance=x)<0 means: default distance
    Public Buildable As Boolean 'True if this is a LocationType that can be constructed by the player
    Public SupplyCost As Integer 'Amount of Supplies per turn necessary to maintain this location
    Public PPCost As Integer           'PPCosts of this location
    Public EPCost As Integer   'EPCosts

    Public Research(4) As Integer 'List of actions for which you need research to be able to build this.  Action(x)=-1 if not needed
    Public VarType(4) As Integer    'VarType combined with VarQty = gives the amount of cash (etc) needed for doing research  <0 = none.  Varype(x)=-1 if not needed
    Public VarQty(4) As Integer       'VarType combined with VarQty = gives the amount of cash (etc) needed for doing research  x>0 if vartype>=0
    Public Description As String 'Description of this unit

    Public ZOrder As Integer    ' Z-Order of the location. Z-order=0 means: draw first. Z-Order = 25 means: draw after Z-Order 24.
    'Slot requirements:
    'Slots are areas on the buildground (where the goods, items, peoples are inside the location) Slots are sort of indexes telling where these things
    'be hold or stored. You need these loctypes to make upgrading possible. Some locations and their functions  don't need slots
    Public SlotType As Integer  '-1=none, 0 = ItemType, 1=Peopletype
    Public SlotValue As Integer 'Value of item or peopletype in the slot. For items you want to maintain x=-2.
    Public PictureLT As Integer   'With both loctype and sprite nr set, the picture gives the face in the slotbox. You need to give a slot value in order to look this up, because it's not based on a location
    Public PictureSprite As Integer
    Public AIPriority As Integer '0=Human Only
    Public AIEvent As Integer    'Calls aievent X when this LT is built (after finishing the buu) by the AI
    Public AILocEvent As Integer 'Calls aievent x when this LT is built
    Public AIAfterBuildEvent As Integer 'Calls aievent x after the action that this loc builds is finished
    Public AICanBuild As Boolean
    Public HumanCanBuild As Boolean
    Public SetPeopleToSlotX As Integer    'If set to X>=0, it will automatically insert a peopletype into slot X and set the lifetime (var0 = == Max ProdAtBegin, var1 = ProdLeft
    Public NoHQ As Boolean
    Public AutoProd As Integer  'This loc will produce AutoProd supplies until JS is changed. Locprodqty(AutoProd) = MaxProd.. Don't use AutoProd or MaxProd with Supply variables

    Public Repairable As Boolean

    ''' <summary>
    ''' Every key written here must match the key read in the serialization constructor. A new field
    ''' needs a key here and a Try/Catch read with a default there, so older saves still load.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("OverdrawLTNr", OverdrawLTNr)
        info.AddValue("OverdrawSpriteNr", OverdrawSpriteNr)
        info.AddValue("BuildgroundType", BuildgroundType)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("ItemGroup", ItemGroup)
        info.AddValue("Repairable", Repairable)
        info.AddValue("MaxProd", MaxProd)
        info.AddValue("IsPort", IsPort)
        info.AddValue("IsAirfield", IsAirfield)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("OnDestructLT", OnDestructLT)
        info.AddValue("OnDestructSpriteNr", OnDestructSpriteNr)
        info.AddValue("AutoRecoverPts", AutoRecoverPts)
        info.AddValue("LocTypeGroup", LocTypeGroup)
        info.AddValue("MinDistance", MinDistance)
        info.AddValue("Buildable", Buildable)
        info.AddValue("EPCost", EPCost)
        info.AddValue("Invincible", Invincible)
        info.AddValue("UpgradeNr", UpgradeNr)
        info.AddValue("DowngradeNr", DowngradeNr)
        info.AddValue("SupplyCost", SupplyCost)
        info.AddValue("PPCost", PPCost)
        info.AddValue("ZOrder", ZOrder)
        info.AddValue("ExtraGraphic", ExtraGraphic)
        info.AddValue("Research", Research)
        info.AddValue("VarType", VarType)
        info.AddValue("VarQty", VarQty)
        info.AddValue("Description", Description)
        info.AddValue("SlotType", SlotType)
        info.AddValue("SlotValue", SlotValue)
        info.AddValue("PictureLT", PictureLT)
        info.AddValue("PictureSprite", PictureSprite)
        info.AddValue("AIPriority", AIPriority)
        info.AddValue("AIEvent", AIEvent)
        info.AddValue("AILocEvent", AILocEvent)
        info.AddValue("AICanBuild", AICanBuild)
        info.AddValue("HumanCanBuild", HumanCanBuild)
        info.AddValue("SetPeopleToSlotX", SetPeopleToSlotX)
        info.AddValue("NoHQ", NoHQ)
        info.AddValue("AutoProd", AutoProd)
        info.AddValue("AIAfterBuildEvent", AIAfterBuildEvent)

    End Sub

    ''' <summary>
    ''' Called when loading and also by Clone. Fields near the top are read without a fallback, so a
    ''' save missing any of them fails to load. Later fields sit in Try blocks because a missing key
    ''' throws and the default is used instead.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        OverdrawLTNr = info.GetInt32("OverdrawLTNr")
        OverdrawSpriteNr = info.GetInt32("OverdrawSpriteNr")
        ' ReDim Preserve pads a shorter saved array to 100 entries (0 to 99), with the added
        ' entries False or 0, and cuts a longer one down to 100. It also always allocates a new
        ' array, so a clone never shares these arrays with its source.
        BuildgroundType = info.GetValue("BuildgroundType", BuildgroundType.GetType)
        ReDim Preserve BuildgroundType(99)
        PeopleGroup = info.GetValue("PeopleGroup", PeopleGroup.GetType)
        ReDim Preserve PeopleGroup(99)
        ItemGroup = info.GetValue("ItemGroup", ItemGroup.GetType)
        ReDim Preserve ItemGroup(99)
        MaxProd = info.GetInt32("MaxProd")
        IsPort = info.GetBoolean("IsPort")
        IsAirfield = info.GetBoolean("IsAirfield")
        StructuralPts = info.GetInt32("StructuralPts")
        OnDestructLT = info.GetInt32("OnDestructLT")
        OnDestructSpriteNr = info.GetInt32("OnDestructSpriteNr")
        AutoRecoverPts = info.GetInt32("AutoRecoverPts")
        LocTypeGroup = info.GetInt32("LocTypeGroup")
        ' A save holding 50 distances gets entries 50 to 99 filled with 0.
        MinDistance = info.GetValue("MinDistance", MinDistance.GetType)
        ReDim Preserve MinDistance(99)
        Buildable = info.GetBoolean("Buildable")
        EPCost = info.GetInt32("EPCost")
        Invincible = info.GetBoolean("Invincible")
        UpgradeNr = info.GetInt32("UpgradeNr")
        DowngradeNr = info.GetInt32("DowngradeNr")
        SupplyCost = info.GetInt32("SupplyCost")
        PPCost = info.GetInt32("PPCost")
        Try
            ZOrder = info.GetInt32("ZOrder")
        Catch ex As Exception
            ZOrder = 0
        End Try
        Try
            ExtraGraphic = info.GetInt32("ExtraGraphic")
        Catch
            ExtraGraphic = -1
        End Try
        ' These four are read as a group. If any one key is missing, all of them fall back
        ' together: no research needed, no cost and an empty description.
        Try
            Research = info.GetValue("Research", Research.GetType)
            VarType = info.GetValue("VarType", VarType.GetType)
            VarQty = info.GetValue("VarQty", VarQty.GetType)
            Description = info.GetString("Description")
        Catch
            Dim A As Integer
            For A = 0 To 4
                Research(A) = -1
                VarType(A) = -1
                VarQty(A) = 0
                Description = ""
            Next
        End Try
        ' SlotType -1 means the location has no slot.
        Try
            SlotType = info.GetInt32("SlotType")
            SlotValue = info.GetInt32("SlotValue")
        Catch
            SlotType = -1
            SlotValue = -1
        End Try
        Try
            PictureLT = info.GetInt32("PictureLT")
            PictureSprite = info.GetInt32("PictureSprite")
        Catch
            PictureLT = -1
            PictureSprite = -1
        End Try
        ' The catch does not reset AIPriority. It keeps whatever was read before the failing key,
        ' or 0.
        Try
            AIPriority = info.GetInt32("AIPriority")
            AIEvent = info.GetInt32("AIEvent")
            AILocEvent = info.GetInt32("AILocEvent")
            AICanBuild = info.GetBoolean("AICanBuild")
            HumanCanBuild = info.GetBoolean("HumanCanBuild")
        Catch
            AICanBuild = False
            HumanCanBuild = False
            AIEvent = -1
            AILocEvent = -1
        End Try
        Try
            AIAfterBuildEvent = info.GetInt32("AIAfterBuildEvent")
        Catch ex As Exception
            AIAfterBuildEvent = -1
        End Try

        Try
            SetPeopleToSlotX = info.GetInt32("SetPeopleToSlotX")
        Catch
            SetPeopleToSlotX = -1
        End Try
        ' AutoProd -1 means no automatic production.
        Try
            NoHQ = info.GetBoolean("NoHQ")
            AutoProd = info.GetInt32("AutoProd")
        Catch ex As Exception
            NoHQ = False
            AutoProd = -1
        End Try
        Try
            Repairable = info.GetBoolean("Repairable")
        Catch ex As Exception
            Repairable = False
        End Try


    End Sub

    ''' <summary>
    ''' Sets the "none" value (-1) for the references to sprites, events and slots, and marks all
    ''' five research entries as not needed. Only hardcoded = 0 fills in the name, overdraw numbers,
    ''' MaxProd 1000 and ExtraGraphic -1. Any other value leaves Name as Nothing and those numbers
    ''' at 0.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        PictureLT = -1
        PictureSprite = -1
        AIEvent = -1
        NoHQ = False
        AutoProd = -1
        AILocEvent = -1
        SetPeopleToSlotX = -1


        Dim A As Integer
        For A = 0 To 4
            Research(A) = -1
            VarType(A) = -1
            VarQty(A) = 0
        Next

        If hardcoded = 0 Then
            Name = "Default Loc Type"
            OverdrawLTNr = 0
            OverdrawSpriteNr = 0


            ' The Boolean arrays already start all False. This loop clears only the first 20
            ' entries, and the next loop only the first 40.
            For A = 0 To 19
                BuildgroundType(A) = False
                PeopleGroup(A) = False
            Next
            For A = 0 To 39
                ItemGroup(A) = False
            Next
            MaxProd = 1000
            ExtraGraphic = -1
        End If
        SlotType = -1
        SlotValue = -1

        AIAfterBuildEvent = -1

    End Sub

    ''' <summary>
    ''' Copies by running the object through its own serialization. The copy holds exactly the
    ''' fields written in GetObjectData, and any field left out there would come back with its
    ''' constructor default.
    ''' </summary>
    Public Function Clone() As LocationTypeClass
        Dim info As New SerializationInfo(GetType(LocationTypeClass), New FormatterConverter)
        Dim context As New StreamingContext(StreamingContextStates.Clone)
        GetObjectData(info, context)
        Dim copy As New LocationTypeClass(info, context)
        ' The three research arrays are not re-dimensioned on load, so they are cloned here so the
        ' copy does not share them with the source.
        If copy.Research IsNot Nothing Then copy.Research = CType(copy.Research.Clone, Integer())
        If copy.VarType IsNot Nothing Then copy.VarType = CType(copy.VarType.Clone, Integer())
        If copy.VarQty IsNot Nothing Then copy.VarQty = CType(copy.VarQty.Clone, Integer())
        Return copy
    End Function


    Public Sub Kill()
    End Sub

    Public Sub LoadSprites()

    End Sub
End Class
