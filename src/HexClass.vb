''' <summary>
''' One hex of a map. The per-regime arrays (SeeNow to ZOCPts below) hold one entry per regime,
''' 0 to the regime counter; addnewregime and removeregime keep them in step with DataClass.RegimeObj.
''' Road, river and bridge arrays hold one entry per hex side, 0 to 5.
''' </summary>
<Serializable()> Public Class HexClass

    Public Name As String
    Public LandscapeType As Integer
    Public SpriteNr As Integer
    Public SpecialType As Integer               '-1 if no special landscape type
    Public SpecialSprite As Integer
    Public Regime As Integer                    '-1 if nobody owns the hex
    Public OrigOwner As Integer
    Public Location As Integer                  '-1 if no location
    Public VP As Integer
    Public CardUponConquest As Integer          '-1 if no card
    Public MaxRecon As Integer
    Public DammageToInfra As Integer
    Public DammageVisible As Integer

    Public LabelText1 As String
    Public LabelText2 As String
    Public LabelType1 As Integer
    Public LabelType2 As Integer

    'per hex side (0 to 5)
    Public RoadType(5) As Integer               '-1 if no road
    Public RiverType(5) As Integer              '-1 if no river
    Public Bridge(5) As Boolean

    Public AreaCode(9) As Integer               'one code per area slot (0 to 9)

    'units on the hex
    Public UnitCounter As Integer               '-1 if no units
    Public UnitList(0) As Integer

    'connections to other maps
    Public ConnectionCount As Integer           '-1 if no connections
    Public ConnectionX(0) As Integer            '-1 means the whole target map
    Public ConnectionY(0) As Integer
    Public ConnectionMap(0) As Integer

    'per regime
    Public SeeNow(0) As Integer
    Public ReconPts(0) As Integer
    Public ZOCPts(0) As Integer
    Public LastLT(0) As Integer                 'last landscape type the regime saw, -1 if never seen
    Public LastReg(0) As Integer                'last owner the regime saw
    Public LastSpr(0) As Integer                'last sprite the regime saw
    Public APPenalty(0) As Single
    Public BattlePenalty(0) As Integer
    Public BattleStack(0) As Integer
    Public BattleStackAir(0) As Integer
    Public BattleStackArt(0) As Integer
    Public DammagePerRegime(0) As Integer
    Public PowerPointsKilled(0) As Integer
    Public PowerPointsLost(0) As Integer
    Public SupplyKilled(0) As Integer
    Public SupplyLost(0) As Integer

    'temporary values
    Public TempOwner As Integer
    Public TempPowerAbove As Integer
    Public TempPowerMulti As Integer

    ''' <summary>
    ''' A hex of landscape type 0 without owner, location, roads or rivers, with per-regime arrays
    ''' for regimes 0 to regcounter.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regcounter As Integer)
        Dim a As Integer
        Name = ""
        LabelText1 = ""
        LabelText2 = ""
        LandscapeType = 0
        SpriteNr = 0
        SpecialType = -1
        Regime = -1
        OrigOwner = -1
        Location = -1
        CardUponConquest = -1
        TempOwner = -1
        For a = 0 To 5
            RoadType(a) = -1
            RiverType(a) = -1
            Bridge(a) = False
        Next a
        UnitCounter = -1
        ConnectionCount = -1

        ReDim SeeNow(regcounter)
        ReDim ReconPts(regcounter)
        ReDim ZOCPts(regcounter)
        ReDim LastLT(regcounter)
        ReDim LastReg(regcounter)
        ReDim LastSpr(regcounter)
        ReDim APPenalty(regcounter)
        ReDim BattlePenalty(regcounter)
        ReDim BattleStack(regcounter)
        ReDim BattleStackAir(regcounter)
        ReDim BattleStackArt(regcounter)
        ReDim DammagePerRegime(regcounter)
        ReDim PowerPointsKilled(regcounter)
        ReDim PowerPointsLost(regcounter)
        ReDim SupplyKilled(regcounter)
        ReDim SupplyLost(regcounter)
        For a = 0 To regcounter
            LastLT(a) = -1
            LastReg(a) = -1
            LastSpr(a) = -1
        Next a
    End Sub

    ''' <summary>
    ''' A deep copy: every array is copied, so the copy shares nothing with this hex.
    ''' </summary>
    Public Function Clone() As HexClass
        Dim h As HexClass = CType(Me.MemberwiseClone(), HexClass)
        h.RoadType = CType(RoadType.Clone(), Integer())
        h.RiverType = CType(RiverType.Clone(), Integer())
        h.Bridge = CType(Bridge.Clone(), Boolean())
        h.AreaCode = CType(AreaCode.Clone(), Integer())
        h.UnitList = CType(UnitList.Clone(), Integer())
        h.ConnectionX = CType(ConnectionX.Clone(), Integer())
        h.ConnectionY = CType(ConnectionY.Clone(), Integer())
        h.ConnectionMap = CType(ConnectionMap.Clone(), Integer())
        h.SeeNow = CType(SeeNow.Clone(), Integer())
        h.ReconPts = CType(ReconPts.Clone(), Integer())
        h.ZOCPts = CType(ZOCPts.Clone(), Integer())
        h.LastLT = CType(LastLT.Clone(), Integer())
        h.LastReg = CType(LastReg.Clone(), Integer())
        h.LastSpr = CType(LastSpr.Clone(), Integer())
        h.APPenalty = CType(APPenalty.Clone(), Single())
        h.BattlePenalty = CType(BattlePenalty.Clone(), Integer())
        h.BattleStack = CType(BattleStack.Clone(), Integer())
        h.BattleStackAir = CType(BattleStackAir.Clone(), Integer())
        h.BattleStackArt = CType(BattleStackArt.Clone(), Integer())
        h.DammagePerRegime = CType(DammagePerRegime.Clone(), Integer())
        h.PowerPointsKilled = CType(PowerPointsKilled.Clone(), Integer())
        h.PowerPointsLost = CType(PowerPointsLost.Clone(), Integer())
        h.SupplyKilled = CType(SupplyKilled.Clone(), Integer())
        h.SupplyLost = CType(SupplyLost.Clone(), Integer())
        Return h
    End Function

    Public Sub AddUnitToList(ByVal unr As Integer)
        UnitCounter += 1
        If UnitList.GetUpperBound(0) < UnitCounter Then ReDim Preserve UnitList(UnitCounter)
        UnitList(UnitCounter) = unr
    End Sub

    ''' <summary>
    ''' Takes unit number unr off the hex; the later entries move down one. The array keeps its
    ''' size and the freed slot holds 0, as in a hex that never held a unit: the AI reads
    ''' UnitList(0) of emptied hexes, and an old number there is not renumbered when units die.
    ''' </summary>
    Public Sub RemoveUnitFromList(ByVal unr As Integer)
        Dim a As Integer
        Dim b As Integer
        For a = 0 To UnitCounter
            If UnitList(a) = unr Then
                For b = a To UnitCounter - 1
                    UnitList(b) = UnitList(b + 1)
                Next b
                UnitList(UnitCounter) = 0
                UnitCounter -= 1
                Exit Sub
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Removes connection nr (a position in the connection arrays); later connections move down.
    ''' </summary>
    Public Sub RemoveConnection(ByVal nr As Integer)
        Dim a As Integer
        For a = nr To ConnectionCount - 1
            ConnectionX(a) = ConnectionX(a + 1)
            ConnectionY(a) = ConnectionY(a + 1)
            ConnectionMap(a) = ConnectionMap(a + 1)
        Next a
        ConnectionCount -= 1
        If ConnectionCount > -1 Then
            ReDim Preserve ConnectionX(ConnectionCount)
            ReDim Preserve ConnectionY(ConnectionCount)
            ReDim Preserve ConnectionMap(ConnectionCount)
        End If
    End Sub

    ''' <summary>
    ''' Grows every per-regime array by one entry for a regime added at the end. The new entries
    ''' are 0; DataClass.AddRegime sets the Last* entries to -1 itself.
    ''' </summary>
    Public Sub addnewregime()
        Dim n As Integer = SeeNow.GetUpperBound(0) + 1
        ReDim Preserve SeeNow(n)
        ReDim Preserve ReconPts(n)
        ReDim Preserve ZOCPts(n)
        ReDim Preserve LastLT(n)
        ReDim Preserve LastReg(n)
        ReDim Preserve LastSpr(n)
        ReDim Preserve APPenalty(n)
        ReDim Preserve BattlePenalty(n)
        ReDim Preserve BattleStack(n)
        ReDim Preserve BattleStackAir(n)
        ReDim Preserve BattleStackArt(n)
        ReDim Preserve DammagePerRegime(n)
        ReDim Preserve PowerPointsKilled(n)
        ReDim Preserve PowerPointsLost(n)
        ReDim Preserve SupplyKilled(n)
        ReDim Preserve SupplyLost(n)
    End Sub

    ''' <summary>
    ''' Drops the entry of regime nr from every per-regime array; the entries of the regimes after
    ''' it move down one, as the regimes themselves do in DataClass.RemoveRegime. LastReg entries
    ''' that name regime nr become -1, later regime numbers in it go down one.
    ''' </summary>
    Public Sub removeregime(ByVal nr As Integer)
        Dim n As Integer = SeeNow.GetUpperBound(0)
        Dim a As Integer
        For a = nr To n - 1
            SeeNow(a) = SeeNow(a + 1)
            ReconPts(a) = ReconPts(a + 1)
            ZOCPts(a) = ZOCPts(a + 1)
            LastLT(a) = LastLT(a + 1)
            LastReg(a) = LastReg(a + 1)
            LastSpr(a) = LastSpr(a + 1)
            APPenalty(a) = APPenalty(a + 1)
            BattlePenalty(a) = BattlePenalty(a + 1)
            BattleStack(a) = BattleStack(a + 1)
            BattleStackAir(a) = BattleStackAir(a + 1)
            BattleStackArt(a) = BattleStackArt(a + 1)
            DammagePerRegime(a) = DammagePerRegime(a + 1)
            PowerPointsKilled(a) = PowerPointsKilled(a + 1)
            PowerPointsLost(a) = PowerPointsLost(a + 1)
            SupplyKilled(a) = SupplyKilled(a + 1)
            SupplyLost(a) = SupplyLost(a + 1)
        Next a
        For a = 0 To n - 1
            If LastReg(a) = nr Then
                LastReg(a) = -1
            ElseIf LastReg(a) > nr Then
                LastReg(a) -= 1
            End If
        Next a
        n -= 1
        ReDim Preserve SeeNow(n)
        ReDim Preserve ReconPts(n)
        ReDim Preserve ZOCPts(n)
        ReDim Preserve LastLT(n)
        ReDim Preserve LastReg(n)
        ReDim Preserve LastSpr(n)
        ReDim Preserve APPenalty(n)
        ReDim Preserve BattlePenalty(n)
        ReDim Preserve BattleStack(n)
        ReDim Preserve BattleStackAir(n)
        ReDim Preserve BattleStackArt(n)
        ReDim Preserve DammagePerRegime(n)
        ReDim Preserve PowerPointsKilled(n)
        ReDim Preserve PowerPointsLost(n)
        ReDim Preserve SupplyKilled(n)
        ReDim Preserve SupplyLost(n)
    End Sub

End Class
