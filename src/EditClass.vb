Imports System.IO

''' <summary>
''' The state of the user interface: what is selected, the order being given, the map view,
''' pop-up values, tutorial progress and the scratch data the screens share; and the user's
''' preferences. The preferences that TabPrefsWindowClass2 toggles are kept in a plain text file
''' (editobj.txt in the program folder) as name=value lines, one a line, and read back by New.
''' Ids that mean "none" start at -1.
''' </summary>
Public Class EditClass
    ''' <summary>
    ''' A window that opens a pop-up leaves its refresh here (MyDelegate), so that it can redraw
    ''' once the pop-up closes.
    ''' </summary>
    Public Delegate Sub AfterPopUpRefresh()

    Public AIMoving As Boolean
    Public AIProgressMax As Integer
    Public AIProgressNow As Integer
    Public AnswerChosen As Integer
    Public AnswerCount As Integer
    Public AnswerText() As String
    Public AnswerTextMouseOver() As String
    Public ApTempString As String
    Public AreaMap As Integer
    Public AreaSlot As Integer
    Public AreaValue As Integer
    Public AreaX As Integer
    Public AreaY As Integer
    Public AutoSave As Boolean
    Public BattleAnimNr As Integer
    Public BattleTimer As Date
    Public BattleTimerActive As Boolean
    Public CameFrom As Integer
    Public CampaignRoomBitmap As Integer
    Public CampaignRoomTitle As String
    Public CombatNumbers As Boolean
    Public CombatOneSentence As String
    Public CombatSim As Boolean
    Public CounterAlpha As Integer
    Public CounterAlpha2 As Integer
    Public CurrentDescript As String
    Public DoCardSlot As Integer
    Public DoQuit As Boolean
    Public EventMap As Integer
    Public FeedBackString As String
    Public firstroundcheck As Boolean
    Public FromMessage As Integer
    Public HandCard As Integer
    Public HexRasterOn As Boolean
    Public HideAS As Boolean
    Public HideUnit As Integer
    Public HisAttackType As Integer
    Public HisDepth() As MapMatrix2
    Public HisForce() As MapMatrix2
    Public HisHis() As MapMatrix2
    Public HisHotMap As Integer
    Public HisHotX As Integer
    Public HisHotY As Integer
    Public HisInfoString As String
    Public HisLossAttacker() As Integer
    Public HisLossAttReg As Integer
    Public HisLossCounter As Integer
    Public HisLossDEAD() As Integer
    Public HisLossDefReg As Integer
    Public HisLossOK() As Integer
    Public HisLossSFType() As Integer
    Public HisNeighbour As Neighbours
    Public HisOwner() As MapMatrix2
    Public HisRegimeWon As Integer
    Public HisSFType() As MapMatrix2
    Public HumanPlayer As Integer
    Public InsideSlotty As Boolean
    Public IntroSoundOn As Boolean
    Public LastHistoryStep As Integer
    Public LayerSupplyHQ As Integer
    Public LayerSupplyOn As Boolean
    Public Layout As Integer
    Public MapSelected As Integer
    Public MessageNote As String
    Public MessageNote2 As String
    Public MessageStyle As Integer
    Public MiniMap As Bitmap
    Public MouseOverX As Integer
    Public MouseOverY As Integer
    Public MyDelegate As AfterPopUpRefresh
    Public OrderBombMode As Integer
    Public OrderLoc As Integer
    Public OrderMap As Integer
    Public OrderSubType As Integer
    Public OrderTarget As Integer
    Public OrderType As Integer
    Public OrderUnit As Integer
    Public OrderX As Integer
    Public OrderY As Integer
    Public PencilData1 As Integer
    Public PencilData2 As Integer
    Public PencilMode As Integer
    Public PencilType As Integer
    Public Phase As Integer
    Public PopupValue As Integer
    Public PrefShowFOW As Boolean
    Public ProdFlap As Boolean
    Public QuestionText As String
    Public randoallied As Integer
    Public RegimeHandCard As Integer
    Public RemoveReinforce() As Integer
    Public RightClickMap As Integer
    Public RightClickX As Integer
    Public RightCLickY As Integer
    Public Screenshoton As Boolean
    Public ScrollDir As Integer
    Public SetSubViewMode As Integer
    Public SetViewMode As Integer
    Public SetViewMode2 As Integer
    Public SetViewMode3 As Boolean
    Public SFSelected As Integer
    Public ShowInitialMenu As Boolean
    Public ShownWelcome As Boolean
    Public SoundOn As Boolean
    Public SpreadUnit As Boolean
    Public StartWithHistory As Boolean
    Public StratMap As Bitmap
    Public SupplyPath As CoordList
    Public TargetMap As Integer
    Public TargetX As Integer
    Public TargetY As Integer
    Public TempAIString As String
    Public TempAIWatch As Boolean
    Public TempAttack() As MapMatrix2Plus6
    Public TempCameFrom() As MapMatrix2Coordinate
    Public TempCoordList As CoordList
    Public TempEventWav As String
    Public TempHisUnit As Integer
    Public TempProdList1 As Integer
    Public TempProdList2 As Integer
    Public TempProdList3 As Integer
    Public TempString() As MapMatrix2String
    Public TempSup() As MapMatrix2
    Public TempSupCameFrom() As MapMatrix2Coordinate
    Public TempUnitList As UnitList
    Public TempValue() As MapMatrix2
    Public TempValue2() As MapMatrix2
    Public TempValue3() As MapMatrix2
    Public TempValueSpecial() As MapMatrix2
    Public Test As Integer
    Public TipButton As Boolean
    Public TipText As String
    Public TipTitle As String
    Public TransferLostQty As Integer
    Public TransferLostTransports As Integer
    Public TransferLostType As Integer
    Public TutMode As Boolean
    Public TutOrder As Integer
    Public TutStep As Integer
    Public TutX As Integer
    Public TutY As Integer
    Public UnitSelected As Integer
    Public Zoom As Integer

    ''' <summary>
    ''' Starts with nothing selected and the default preferences, then reads the saved
    ''' preferences from filename when that file is there.
    ''' </summary>
    Public Sub New(ByVal filename As String)
        UnitSelected = -1
        SFSelected = -1
        OrderUnit = -1
        OrderTarget = -1
        OrderX = -1
        OrderY = -1
        TargetX = -1
        TargetY = -1
        AreaMap = -1
        AreaX = -1
        AreaY = -1
        AreaSlot = -1
        AreaValue = -1
        RightClickX = -1
        RightCLickY = -1
        MouseOverX = -1
        MouseOverY = -1
        DoCardSlot = -1
        HandCard = -1
        CameFrom = -1
        HumanPlayer = -1
        TempHisUnit = -1
        TransferLostType = -1
        TutOrder = -1
        TutX = -1
        TutY = -1
        HisHotMap = -1
        HisHotX = -1
        HisHotY = -1
        HisAttackType = -1
        HisLossCounter = -1
        HisLossAttReg = -1
        HisLossDefReg = -1
        HisRegimeWon = -1
        LastHistoryStep = -1
        ' The per-map matrices grow to the map count when they are first redimensioned.
        ReDim TempValue(0)
        ReDim TempValue2(0)
        ReDim TempValue3(0)
        ReDim TempValueSpecial(0)
        ReDim TempCameFrom(0)
        TempUnitList = New UnitList
        ' Each event run clears RemoveReinforce(0 To 99).
        ReDim RemoveReinforce(99)
        ' Loading a saved game draws the small minimap into it.
        MiniMap = New Bitmap(200, 150)

        SoundOn = True
        IntroSoundOn = True
        PrefShowFOW = True
        HexRasterOn = True
        AutoSave = True
        Screenshoton = False
        CombatNumbers = False

        If File.Exists(filename) Then
            Dim line As String
            Dim pos As Integer
            For Each line In File.ReadAllLines(filename)
                pos = InStr(line, "=")
                If pos > 1 Then SetPreference(Trim(Left(line, pos - 1)), Trim(Mid(line, pos + 1)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the preferences to filename as name=value lines.
    ''' </summary>
    Public Sub Save(ByVal filename As String)
        Dim lines(6) As String
        lines(0) = "SoundOn=" & CStr(SoundOn)
        lines(1) = "IntroSoundOn=" & CStr(IntroSoundOn)
        lines(2) = "PrefShowFOW=" & CStr(PrefShowFOW)
        lines(3) = "HexRasterOn=" & CStr(HexRasterOn)
        lines(4) = "AutoSave=" & CStr(AutoSave)
        lines(5) = "Screenshoton=" & CStr(Screenshoton)
        lines(6) = "CombatNumbers=" & CStr(CombatNumbers)
        File.WriteAllLines(filename, lines)
    End Sub

    ''' <summary>
    ''' Sets one saved preference; names it does not know and values other than True and False
    ''' are passed over.
    ''' </summary>
    Private Sub SetPreference(ByVal name As String, ByVal value As String)
        Dim onoff As Boolean
        If LCase(value) = "true" Then
            onoff = True
        ElseIf LCase(value) = "false" Then
            onoff = False
        Else
            Exit Sub
        End If
        Select Case LCase(name)
            Case "soundon"
                SoundOn = onoff
            Case "introsoundon"
                IntroSoundOn = onoff
            Case "prefshowfow"
                PrefShowFOW = onoff
            Case "hexrasteron"
                HexRasterOn = onoff
            Case "autosave"
                AutoSave = onoff
            Case "screenshoton"
                Screenshoton = onoff
            Case "combatnumbers"
                CombatNumbers = onoff
        End Select
    End Sub
End Class
