Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' One unit on the map (or off it, when X is -1). Its troops are sub formations held in
''' DataClass.SFObj; SFList holds their numbers. Passengers are other units, listed by number in
''' PassengerList. All lists use a counter that is -1 when the list is empty.
''' </summary>
<Serializable()> Public Class UnitClass

    Public Name As String
    Public X As Integer                     '-1 means not on a map (e.g. a passenger or in the pool)
    Public Y As Integer
    Public Map As Integer
    Public Regime As Integer
    Public HQ As Integer                    '-1 if no HQ
    Public IsHQ As Boolean
    Public IsVirtual As Boolean
    Public PreDef As Integer                '-1 if no predefined unit number
    Public Historical As Integer            '-1 if not a historical unit
    Public HistoricalSubPart As Integer     '-1 if not a subpart of a historical unit
    Public Reserve As Integer
    Public UnitIsGiven As Boolean

    'sub formations
    Public SFCount As Integer               '-1 if no sub formations
    Public SFList(0) As Integer

    'passengers
    Public OnBoard As Integer               'unit this unit is carried by, -1 if none
    Public PassengerCounter As Integer      '-1 if no passengers
    Public PassengerList(0) As Integer

    'HQ colours
    Public Red As Single
    Public Green As Single
    Public Blue As Single

    'supply
    Public Supply As Integer
    Public SupplyConsume As Integer
    Public SupplyIn As Integer
    Public SupplyInReq As Integer
    Public SupplyLost As Integer
    Public SupplyOut As Integer
    Public SupplyReq As Integer
    Public LastSupplyPercent As Integer
    Public FuelUsedAtt As Integer
    Public FuelUsedDef As Integer
    Public FuelUsedMove As Integer

    'transport capacities
    Public AirCap As Integer
    Public AirStart As Integer
    Public LandCap As Integer
    Public LandStart As Integer
    Public NavyCap As Integer
    Public NavyStart As Integer

    'standing orders
    Public SODefendPercent As Integer
    Public SODoAS As Boolean
    Public SOInterceptRdnStop As Integer
    Public SOReplacementPercent As Integer
    Public SOSupReqPercent As Integer
    Public StartIntercept As Integer
    Public StartPower As Integer

    'turn state
    Public DidAttack As Boolean
    Public DidMove As Boolean
    Public LastMove As Boolean
    Public LastAP As Integer
    Public SetAPToZero As Integer
    Public FreeCombatMap As Integer
    Public FreeCombatX As Integer           '-1 if no free combat
    Public FreeCombatY As Integer

    'log of transfers: LogType with three data values per entry
    Public LogCounter As Integer            '-1 if empty
    Public LogType(0) As Integer
    Public LogData1(0) As Integer
    Public LogData2(0) As Integer
    Public LogData3(0) As Integer

    'AI
    Public AIAttack As Integer
    Public AIAttackStyle As Integer
    Public AIDefend As Integer
    Public AIFallback As Integer
    Public AIFollowup As Integer
    Public AIGroup As Integer               '-1 if in no AI group
    Public AILeftFlank As Integer
    Public AIRightFlank As Integer
    Public AIUnitGoal As Integer
    Public AIPlanRef As AIPlanClass
    Public FinalX As Integer
    Public FinalY As Integer

    'temporary values, used during calculations
    Public TempAIString As String
    Public TempArtDam As Integer
    Public TempAttacked As Boolean
    Public TempCapHQ As Integer
    Public TempCapType As Integer
    Public TempCategory As Integer
    Public TempCombatImprovePercent As Single
    Public TempEncircled As Integer
    Public TempGroup As Integer
    Public TempOldNr As Integer
    Public TempOwner As Integer
    Public TempSlot As Integer
    Public TempStrategic As Boolean
    Public TempTheater As Integer
    Public TempType As Integer
    Public TempTypeRoad As Integer
    Public TempUnitPower As Integer
    Public TempUnitSelectable As Boolean
    Public TempX As Integer
    Public TempY As Integer

    Public Sub New(ByVal hardcoded As Integer)
        Name = ""
        X = -1
        Y = -1
        Map = 0
        Regime = 0
        HQ = -1
        PreDef = -1
        TempOwner = -1
        Historical = -1
        HistoricalSubPart = -1
        SFCount = -1
        OnBoard = -1
        PassengerCounter = -1
        LogCounter = -1
        FreeCombatMap = -1
        FreeCombatX = -1
        FreeCombatY = -1
        LastAP = -1
        LastSupplyPercent = -1
        AIAttack = -1
        AIDefend = -1
        AIFallback = -1
        AIFollowup = -1
        AIGroup = -1
        AIUnitGoal = AIGoal.None
        FinalX = -1
        FinalY = -1
        TempCapHQ = -1
        TempGroup = -1
        TempOldNr = -1
        TempCombatImprovePercent = 1
        SODefendPercent = 50
        SOInterceptRdnStop = 100
        SOReplacementPercent = 100
        SOSupReqPercent = 100
        TempAIString = ""
    End Sub

    ''' <summary>
    ''' A deep copy: the lists are copied, not shared.
    ''' </summary>
    Public Function Clone() As UnitClass
        Dim bnry As New BinaryFormatter()
        Dim ms As New System.IO.MemoryStream()
        bnry.Serialize(ms, Me)
        ms.Position = 0
        Return CType(bnry.Deserialize(ms), UnitClass)
    End Function

    ''' <summary>
    ''' Units have no graphics of their own (their counters are drawn from their regime and sub
    ''' formation types), so there is nothing to load or give back.
    ''' </summary>
    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

    ''' <summary>
    ''' Appends sub formation number sfnr to this unit's list.
    ''' </summary>
    Public Sub AddSF(ByVal sfnr As Integer)
        SFCount += 1
        ReDim Preserve SFList(SFCount)
        SFList(SFCount) = sfnr
    End Sub

    ''' <summary>
    ''' Takes sub formation number sfnr (a number, not a list position) out of this unit's list; the
    ''' later entries move down one.
    ''' </summary>
    Public Sub RemoveSF(ByVal sfnr As Integer)
        Dim a As Integer
        Dim b As Integer
        For a = 0 To SFCount
            If SFList(a) = sfnr Then
                For b = a To SFCount - 1
                    SFList(b) = SFList(b + 1)
                Next b
                ' The array keeps its size, so a caller still looping up to the old counter
                ' reads -1 in the freed slot instead of running past the end.
                SFList(SFCount) = -1
                SFCount -= 1
                Exit Sub
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Appends unit number unr to the passengers carried by this unit.
    ''' </summary>
    Public Sub AddPassegner(ByVal unr As Integer)
        PassengerCounter += 1
        ReDim Preserve PassengerList(PassengerCounter)
        PassengerList(PassengerCounter) = unr
    End Sub

    ''' <summary>
    ''' Takes unit number unr out of the passenger list; the later entries move down one.
    ''' </summary>
    Public Sub RemovePassenger(ByVal unr As Integer)
        Dim a As Integer
        Dim b As Integer
        For a = 0 To PassengerCounter
            If PassengerList(a) = unr Then
                For b = a To PassengerCounter - 1
                    PassengerList(b) = PassengerList(b + 1)
                Next b
                ' The array keeps its size, so a caller still looping up to the old counter
                ' reads -1 in the freed slot instead of running past the end.
                PassengerList(PassengerCounter) = -1
                PassengerCounter -= 1
                Exit Sub
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Adds one log entry (e.g. ltype 1 = transfer in, 2 = received, 3 = return) with its three
    ''' data values.
    ''' </summary>
    Public Sub AddLog(ByVal ltype As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer)
        LogCounter += 1
        ReDim Preserve LogType(LogCounter)
        ReDim Preserve LogData1(LogCounter)
        ReDim Preserve LogData2(LogCounter)
        ReDim Preserve LogData3(LogCounter)
        LogType(LogCounter) = ltype
        LogData1(LogCounter) = data1
        LogData2(LogCounter) = data2
        LogData3(LogCounter) = data3
    End Sub

    Public Sub ClearLogs()
        LogCounter = -1
        ReDim LogType(0)
        ReDim LogData1(0)
        ReDim LogData2(0)
        ReDim LogData3(0)
    End Sub

End Class
