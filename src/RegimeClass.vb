Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' A regime (a side). The per-regime arrays (RegimeRel, RegimeOffer) hold one entry per regime,
''' the per-map matrices (History..., AIVP, AIPower, AIDefense) one per map and ResField one per
''' research field; DataClass keeps them in step through AddRegime/Removeregime, AddMap/RemoveMap
''' and AddResField/RemoveResField. Lists (messages, action cards, history steps, AI groups) have
''' a counter that is the highest used index, -1 when empty. The TempCounter bitmaps are built on
''' first use and not saved.
''' </summary>
<Serializable()> Public Class RegimeClass

    Public Name As String
    Public PassWord As String
    Public Version As Integer
    Public People As Integer
    Public UberRegime As Integer                    'regime this one is a vassal of, -1 if none
    Public AI As Boolean
    Public Sleep As Boolean
    Public Mirror As Boolean
    Public DipBlock As Boolean
    Public BaseMorale As Integer
    Public ProdBonus As Integer
    Public ResPts As Integer                        'political points
    Public OfficerPool As Integer                   'string list with officer names, -1 if none
    Public ExtraGraphicUse As Integer               'ExtraCode of the sub formation graphics to use, -1 if none
    Public FirstRound As Integer
    Public RandomCode As Single

    'colours: the first set is the counter colour, the others the symbol colours
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    Public Red2 As Single
    Public Green2 As Single
    Public Blue2 As Single
    Public Red3 As Single
    Public Green3 As Single
    Public Blue3 As Single
    Public Red4 As Single
    Public Green4 As Single
    Public Blue4 As Single

    'graphics
    Public HQSpriteFileName As String
    Public HQSpriteNr As Integer
    Public HQSpriteOverrule As Boolean              'if set, the HQ sprite keeps its own colours
    Public NationalIconFileName As String
    Public NationalIconSprite As Integer
    Public RoundelIconFileName As String
    Public RoundelIconSprite As Integer             '-1 if no roundel
    <NonSerialized()> Public TempCounter As Bitmap
    <NonSerialized()> Public TempCounterHigh As Bitmap
    <NonSerialized()> Public TempCounterBig As Bitmap
    <NonSerialized()> Public TempCounterBigHigh As Bitmap
    <NonSerialized()> Public TempCountersmall As Bitmap
    <NonSerialized()> Public TempCountersmallHigh As Bitmap

    'names for new units
    Public HQName As String
    Public HQNumber As Integer
    Public UnitName As String
    Public UnitNumber As Integer

    'relations, per regime: 0 war, 1 peace, 2 alliance
    Public RegimeRel(0) As Integer
    Public RegimeOffer(0) As Integer

    'regime slots (0 to 499)
    Public RegimeSlot(499) As Integer
    Public TempRegimeSlotPredict(499) As Integer
    Public TempRegimeSlotIncrease(499) As Integer
    Public LastTempRegimeSlotPredict(499) As Integer
    Public TempPPIncrease As Integer

    'research, per research field
    Public ResFieldCounter As Integer
    Public ResField(0) As Boolean

    'action cards in hand and played
    Public ActionCardCounter As Integer
    Public ActionCard(0) As Integer
    Public ActionCardHistoryCounter As Integer
    Public ActionCardHistory(0) As Integer
    Public ActionCardHistoryRound(0) As Integer

    'messages
    Public MessCounter As Integer
    Public MessString(0) As String
    Public MessBackPic(0) As Integer
    Public MessFrontPic(0) As Integer
    Public MesStyle(0) As Integer
    Public MesNote(0) As String
    Public MesNote2(0) As String
    Public MessWav(0) As String

    'per map
    Public MapCount As Integer                      'highest map number the per-map arrays hold
    Public HistoryForce(0) As MapMatrix2
    Public HistoryOwner(0) As MapMatrix2
    Public HistorySFType(0) As MapMatrix2
    Public HistoryHis(0) As MapMatrix2
    Public HistoryDepth(0) As MapMatrix2
    Public AIVP(0) As MapMatrix2
    Public AIPower(0) As MapMatrix2
    Public AIDefense(0) As MapMatrix2
    Public OldAINarrow(0) As MapMatrix2

    'history replay
    Public HistoryStepCounter As Integer
    Public HistoryStep(0) As HistoryStepClass

    'statistics: per sub formation type or item type, per round
    Public SKills(0, 0) As Integer
    Public SLoss(0, 0) As Integer
    Public SPresent(0, 0) As Integer
    Public SProd(0, 0) As Integer
    Public ExtraStat(2, 0) As Integer
    Public SASKilled(0) As Integer
    Public SASProdLost(0) As Integer
    Public SASSupplyKilled As Integer
    Public SASSupplyLost As Integer

    'AI
    Public AIStance As Integer
    Public AIConservative As Double
    Public AIHelpCombat As Integer
    Public AIHelpMove As Integer
    Public AIHelpStrategic As Integer
    Public AIGroupCounter As Integer
    Public AIGroupName(0) As String
    Public AIGroupType(0) As Integer
    Public AIGroupHis(0) As Integer
    Public AIGroupLastAttack(0) As Integer
    Public AIGroupLastDefend(0) As Integer
    Public AIGroupLastFallBack(0) As Integer
    Public AIGroupLastFollowUp(0) As Integer

    'settings for loading this regime into a campaign
    Public LoadAreaSlot As Integer
    Public LoadPerHex As Integer
    Public LoadResearchTransfer As Boolean
    Public LoadTransferHistorical As Boolean
    Public LoadTransferUnit As Boolean

    ''' <summary>
    ''' regnr is the number the new regime gets (the new highest regime number) and rescounter the
    ''' highest research field number. tdata is the scenario it joins: its maps, sub formation and
    ''' item types and round size the per-map and statistics arrays.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regnr As Integer, ByVal rescounter As Integer, ByVal tdata As DataClass)
        Dim a As Integer
        Name = "New Regime"
        PassWord = ""
        Version = DataClass.CONSTVERSION
        UberRegime = -1
        OfficerPool = -1
        ' 100%, the neutral value the AI divides by (ExecAIConservative sets percent / 100).
        AIConservative = 1
        ExtraGraphicUse = -1
        Red = 128
        Green = 128
        Blue = 128
        HQSpriteFileName = "systemgraphics/trans.bmp"
        NationalIconFileName = "systemgraphics/trans.bmp"
        RoundelIconFileName = ""
        RoundelIconSprite = -1
        HQName = "HQ "
        UnitName = "Unit "
        LoadAreaSlot = -1

        ReDim RegimeRel(regnr)
        ReDim RegimeOffer(regnr)

        ResFieldCounter = rescounter
        ReDim ResField(Math.Max(0, rescounter))

        ActionCardCounter = -1
        ActionCardHistoryCounter = -1
        MessCounter = -1
        HistoryStepCounter = -1
        AIGroupCounter = -1

        MapCount = tdata.MapCounter
        ReDim HistoryForce(MapCount)
        ReDim HistoryOwner(MapCount)
        ReDim HistorySFType(MapCount)
        ReDim HistoryHis(MapCount)
        ReDim HistoryDepth(MapCount)
        ReDim AIVP(MapCount)
        ReDim AIPower(MapCount)
        ReDim AIDefense(MapCount)
        For a = 0 To MapCount
            NewMapMatrices(a, tdata.MapObj(a).MapWidth, tdata.MapObj(a).MapHeight)
        Next a

        ReDim SKills(Math.Max(0, tdata.SFTypeCounter), tdata.Round + 1)
        ReDim SLoss(Math.Max(0, tdata.SFTypeCounter), tdata.Round + 1)
        ReDim SPresent(Math.Max(0, tdata.SFTypeCounter), tdata.Round + 1)
        ReDim SProd(Math.Max(0, tdata.ItemTypeCounter), tdata.Round + 1)
        ReDim ExtraStat(2, tdata.Round + 1)
        ReDim SASKilled(Math.Max(0, tdata.SFTypeCounter))
        ReDim SASProdLost(Math.Max(0, tdata.ItemTypeCounter))
    End Sub

    Private Sub NewMapMatrices(ByVal nr As Integer, ByVal w As Integer, ByVal h As Integer)
        HistoryForce(nr) = New MapMatrix2(w, h)
        HistoryOwner(nr) = New MapMatrix2(w, h)
        HistorySFType(nr) = New MapMatrix2(w, h)
        HistoryHis(nr) = New MapMatrix2(w, h)
        HistoryDepth(nr) = New MapMatrix2(w, h)
        AIVP(nr) = New MapMatrix2(w, h)
        AIPower(nr) = New MapMatrix2(w, h)
        AIDefense(nr) = New MapMatrix2(w, h)
    End Sub

    ''' <summary>
    ''' A deep copy: arrays and matrices are copied, not shared. The TempCounter bitmaps are not
    ''' copied; the copy builds its own on first use.
    ''' </summary>
    Public Function Clone() As RegimeClass
        Dim bin As New BinaryFormatter()
        Dim stream As New System.IO.MemoryStream
        bin.Serialize(stream, Me)
        stream.Position = 0
        Return CType(bin.Deserialize(stream), RegimeClass)
    End Function

    Public Sub LoadSprites()
        HQSpriteNr = BitmapStore.AddFile(HQSpriteFileName, False, True)
        NationalIconSprite = BitmapStore.AddFile(NationalIconFileName, False, False)
        If Len(RoundelIconFileName) > 0 Then
            RoundelIconSprite = BitmapStore.AddFile(RoundelIconFileName, False, False)
        Else
            RoundelIconSprite = -1
        End If
        ' Colours may have changed, so the counters are built again on next use.
        TempCounter = Nothing
        TempCounterHigh = Nothing
        TempCounterBig = Nothing
        TempCounterBigHigh = Nothing
        TempCountersmall = Nothing
        TempCountersmallHigh = Nothing
    End Sub

    Public Sub Kill()
        BitmapStore.RemoveBitmapNr(HQSpriteNr)
        BitmapStore.RemoveBitmapNr(NationalIconSprite)
        If RoundelIconSprite > -1 Then BitmapStore.RemoveBitmapNr(RoundelIconSprite)
    End Sub

    ''' <summary>
    ''' The counter background in the regime colour: the default counter of the given store id,
    ''' tinted with Red, Green and Blue. extra lightens it (the selected look).
    ''' </summary>
    Private Function MakeTempCounter(ByVal spriteid As Integer, ByVal extra As Single) As Bitmap
        Dim src As Bitmap = BitmapStore.GetBitmap(spriteid, 0)
        Dim bmp As New Bitmap(src.Width, src.Height)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim colr As Single = Math.Max(0, Math.Min(1, extra + Red / 256))
        Dim colg As Single = Math.Max(0, Math.Min(1, extra + Green / 256))
        Dim colb As Single = Math.Max(0, Math.Min(1, extra + Blue / 256))
        DrawMod.Draw(g, src, 0, 0, colr - 1, colg - 1, colb - 1, 1)
        g.Dispose()
        Return bmp
    End Function

    Public Sub DoTempCounter()
        TempCounter = MakeTempCounter(DrawMod.TGame.DEFAULTCOUNTER, 0)
        TempCounterHigh = MakeTempCounter(DrawMod.TGame.DEFAULTCOUNTER, 0.4)
    End Sub

    Public Sub DoTempCounterBig()
        TempCounterBig = MakeTempCounter(DrawMod.TGame.DEFAULTCOUNTERBIG, 0)
        TempCounterBigHigh = MakeTempCounter(DrawMod.TGame.DEFAULTCOUNTERBIG, 0.4)
    End Sub

    Public Sub DoTempCounterSmall()
        TempCountersmall = MakeTempCounter(DrawMod.TGame.DEFAULTCOUNTERSMALL, 0)
        TempCountersmallHigh = MakeTempCounter(DrawMod.TGame.DEFAULTCOUNTERSMALL, 0.4)
    End Sub

    ''' <summary>
    ''' Grows the per-regime arrays by one for a regime appended at the end (relation 0, war).
    ''' </summary>
    Public Sub AddRegime()
        Dim n As Integer = RegimeRel.GetUpperBound(0) + 1
        ReDim Preserve RegimeRel(n)
        ReDim Preserve RegimeOffer(n)
    End Sub

    ''' <summary>
    ''' Drops the entries of regime nr; the entries of the later regimes move down one.
    ''' </summary>
    Public Sub Removeregime(ByVal nr As Integer)
        Dim n As Integer = RegimeRel.GetUpperBound(0)
        Dim a As Integer
        For a = nr To n - 1
            RegimeRel(a) = RegimeRel(a + 1)
            RegimeOffer(a) = RegimeOffer(a + 1)
        Next a
        n -= 1
        ReDim Preserve RegimeRel(n)
        ReDim Preserve RegimeOffer(n)
    End Sub

    ''' <summary>
    ''' Adds empty history and AI matrices for a new map of w by h, appended at the end.
    ''' </summary>
    Public Sub AddMap(ByVal w As Integer, ByVal h As Integer)
        MapCount += 1
        ReDim Preserve HistoryForce(MapCount)
        ReDim Preserve HistoryOwner(MapCount)
        ReDim Preserve HistorySFType(MapCount)
        ReDim Preserve HistoryHis(MapCount)
        ReDim Preserve HistoryDepth(MapCount)
        ReDim Preserve AIVP(MapCount)
        ReDim Preserve AIPower(MapCount)
        ReDim Preserve AIDefense(MapCount)
        NewMapMatrices(MapCount, w, h)
    End Sub

    ''' <summary>
    ''' Drops the matrices of map nr; the later maps move down one.
    ''' </summary>
    Public Sub RemoveMap(ByVal nr As Integer)
        Dim a As Integer
        For a = nr To MapCount - 1
            HistoryForce(a) = HistoryForce(a + 1)
            HistoryOwner(a) = HistoryOwner(a + 1)
            HistorySFType(a) = HistorySFType(a + 1)
            HistoryHis(a) = HistoryHis(a + 1)
            HistoryDepth(a) = HistoryDepth(a + 1)
            AIVP(a) = AIVP(a + 1)
            AIPower(a) = AIPower(a + 1)
            AIDefense(a) = AIDefense(a + 1)
        Next a
        MapCount -= 1
        If MapCount > -1 Then
            ReDim Preserve HistoryForce(MapCount)
            ReDim Preserve HistoryOwner(MapCount)
            ReDim Preserve HistorySFType(MapCount)
            ReDim Preserve HistoryHis(MapCount)
            ReDim Preserve HistoryDepth(MapCount)
            ReDim Preserve AIVP(MapCount)
            ReDim Preserve AIPower(MapCount)
            ReDim Preserve AIDefense(MapCount)
        End If
    End Sub

    ''' <summary>
    ''' Adds a research field at the end, not yet researched.
    ''' </summary>
    Public Sub AddResField()
        ResFieldCounter += 1
        ReDim Preserve ResField(ResFieldCounter)
        ResField(ResFieldCounter) = False
    End Sub

    ''' <summary>
    ''' Drops research field nr; the later fields move down one.
    ''' </summary>
    Public Sub RemoveResField(ByVal nr As Integer)
        Dim a As Integer
        For a = nr To ResFieldCounter - 1
            ResField(a) = ResField(a + 1)
        Next a
        ResFieldCounter -= 1
        If ResFieldCounter > -1 Then ReDim Preserve ResField(ResFieldCounter)
    End Sub

    ''' <summary>
    ''' Puts action card cardnr in the hand.
    ''' </summary>
    Public Sub AddActionCard(ByVal cardnr As Integer)
        ActionCardCounter += 1
        If ActionCard.GetUpperBound(0) < ActionCardCounter Then ReDim Preserve ActionCard(ActionCardCounter)
        ActionCard(ActionCardCounter) = cardnr
    End Sub

    ''' <summary>
    ''' Takes the card at hand position nr out of the hand; the later cards move down one. The
    ''' array keeps its size and the freed slot holds -1.
    ''' </summary>
    Public Sub RemoveActionCard(ByVal nr As Integer)
        Dim a As Integer
        If nr < 0 Or nr > ActionCardCounter Then Exit Sub
        For a = nr To ActionCardCounter - 1
            ActionCard(a) = ActionCard(a + 1)
        Next a
        ActionCard(ActionCardCounter) = -1
        ActionCardCounter -= 1
    End Sub

    ''' <summary>
    ''' Records that card cardnr was played (or given) in the given round.
    ''' </summary>
    Public Sub AddActionCardHistory(ByVal cardnr As Integer, ByVal round As Integer)
        ActionCardHistoryCounter += 1
        If ActionCardHistory.GetUpperBound(0) < ActionCardHistoryCounter Then
            ReDim Preserve ActionCardHistory(ActionCardHistoryCounter)
            ReDim Preserve ActionCardHistoryRound(ActionCardHistoryCounter)
        End If
        ActionCardHistory(ActionCardHistoryCounter) = cardnr
        ActionCardHistoryRound(ActionCardHistoryCounter) = round
    End Sub

    ''' <summary>
    ''' Takes history entry nr out; the later entries move down one.
    ''' </summary>
    Public Sub RemoveActionCardHistory(ByVal nr As Integer)
        Dim a As Integer
        If nr < 0 Or nr > ActionCardHistoryCounter Then Exit Sub
        For a = nr To ActionCardHistoryCounter - 1
            ActionCardHistory(a) = ActionCardHistory(a + 1)
            ActionCardHistoryRound(a) = ActionCardHistoryRound(a + 1)
        Next a
        ActionCardHistory(ActionCardHistoryCounter) = -1
        ActionCardHistoryCounter -= 1
    End Sub

End Class
