Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' A historical unit (a named formation, with or without a commander). Its ten parts (0 to 9) are
''' listed in SubParts (predefined unit numbers, -1 for none) and Designation (-1 for none). The
''' auto events, deck, hand cards and historical variables are lists with a counter that is the
''' highest used index, -1 when empty. Commander and overdraw pictures are loaded from their file
''' names; their sprite IDs are -1 when there is no file.
''' </summary>
<Serializable()> Public Class HistoricalUnitClass

    Public ID As Integer
    Public Name As String
    Public NameCounter As Integer
    Public Type As Integer
    Public Counter As Integer
    Public CounterString As String
    Public Descript As String
    Public People As Integer
    Public ModelMaster As Integer                   'historical unit this one is modelled on, -1 if none
    Public Pool As Boolean                          'if set, it waits in the pool to be placed
    Public NoSplit As Boolean
    Public PP As Integer
    Public Xp As Integer
    Public CombatMod As Integer
    Public MoraleMod As Integer
    Public StaffSize As Integer
    Public StartSize As Integer
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer

    Public CommanderName As String
    Public CommanderFileName As String
    Public CommanderSpriteID As Integer
    Public OverdrawFileName As String
    Public OverdrawSpriteID As Integer

    Public SubParts(9) As Integer
    Public Designation(9) As Integer

    Public AutoEventCounter As Integer
    Public AutoEvent(0) As Integer
    Public AutoChance(0) As Integer

    Public DeckCardCounter As Integer
    Public DeckCard(0) As Integer
    Public DeckChance(0) As Integer

    Public HandCardCounter As Integer
    Public HandCard(0) As Integer

    Public HisVarCount As Integer
    Public HisVarType(0) As Integer
    Public HisVarValue(0) As Integer
    Public HisVarNato(0) As Integer

    'temporary values
    Public TempRegime As Integer
    Public TempAttack As Integer
    Public TempDefend As Integer
    Public TempStance As Integer
    Public TempVar1 As Integer
    Public TempVar2 As Integer
    Public TempVar3 As Integer

    Public Sub New()
        Dim a As Integer
        Name = "New Historical Unit"
        CounterString = ""
        Descript = ""
        CommanderName = ""
        CommanderFileName = ""
        OverdrawFileName = ""
        CommanderSpriteID = -1
        OverdrawSpriteID = -1
        ModelMaster = -1
        NameCounter = 0
        For a = 0 To 9
            SubParts(a) = -1
            Designation(a) = -1
        Next a
        AutoEventCounter = -1
        DeckCardCounter = -1
        HandCardCounter = -1
        HisVarCount = -1
        TempRegime = -1
    End Sub

    ''' <summary>
    ''' A deep copy: the lists are copied, not shared. Sprite IDs are copied as they are.
    ''' </summary>
    Public Function Clone() As HistoricalUnitClass
        Dim bin As New BinaryFormatter()
        Dim stream As New System.IO.MemoryStream
        bin.Serialize(stream, Me)
        stream.Position = 0
        Return CType(bin.Deserialize(stream), HistoricalUnitClass)
    End Function

    ''' <summary>
    ''' Value of historical variable vartype, 0 if the unit does not have it.
    ''' </summary>
    Public Function GiveHisVarValue(ByVal vartype As Integer) As Integer
        Dim a As Integer
        For a = 0 To HisVarCount
            If HisVarType(a) = vartype Then Return HisVarValue(a)
        Next a
        Return 0
    End Function

    ''' <summary>
    ''' Gets store IDs for the commander picture and the overdraw picture. An empty file name gives
    ''' -1, which the drawing code reads as "no picture".
    ''' </summary>
    Public Sub LoadSprites()
        If Len(CommanderFileName) > 0 Then
            CommanderSpriteID = BitmapStore.AddFile(CommanderFileName, False, False)
        Else
            CommanderSpriteID = -1
        End If
        If Len(OverdrawFileName) > 0 Then
            OverdrawSpriteID = BitmapStore.AddFile(OverdrawFileName, False, False)
        Else
            OverdrawSpriteID = -1
        End If
    End Sub

End Class
