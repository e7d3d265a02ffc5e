' Holds the game reference and the routines that create new models of subformation types by
' cloning existing ones, hand regime ownership to and back from an overlord regime for a turn, and
' make weighted random picks from string lists. game.Data.Turn is used throughout as the index of
' the acting regime.
Partial Public Class ProcessingClass
    Private game As GameClass
    Private plogcounter As Int32
    Private plog(0) As String
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        plogcounter = -1
    End Sub

    ''' <summary>
    ''' Creates a new model of sftypenr for the acting regime. It draws a model name not yet in use,
    ''' appends a clone of the base type and, if the base has one, a clone of its item type. It runs
    ''' the base's new-model event and any research improvement events, stamps the model fields with
    ''' a fresh ModelID, then charges TempNewCost. If the type has no name list, the method returns
    ''' before anything is created or charged.
    ''' </summary>
    Public Sub MakeNewSFTypeModel(ByVal sftypenr As Int32)
        Dim sr As Int32
        Dim r As String
        Dim smsft As Int32
        Dim smit As Int32
        Dim i As Int32
        Dim j As Int32
        Dim s As Int32
        Dim sb As Int32
        Dim sc As Int32
        Dim v As String
        Dim tres As Boolean
        Dim ts As Int32
        Dim tsc As Int32
        Dim sft As Int32
        ' ModelNameList holds a string list ID, which is turned into a list index here; -1 means
        ' no such list exists.
        smsft = game.Data.SFTypeObj(sftypenr).ModelNameList
        smsft = game.HandyFunctionsObj.GetStringListByID(smsft)
        If smsft = -1 Then Exit Sub
        i = 0
        s = 0
        ' Draws weighted names until one matches no existing ModelName. The loop stops after 999
        ' draws, so a name pool that is fully used ends with the last drawn name even though it is
        ' already taken.
        Do Until i = 1 Or s >= 999
            sb = GetRandomFromStringList(smsft)
            s = s + 1
            r = game.Data.StringListObj(smsft).Data(sb, 1)
            smit = -1
            ' This is a linear scan over every SF type, base types included, so a name used by any
            ' existing type counts as taken.
            For j = 0 To game.Data.SFTypeCounter
                If game.Data.SFTypeObj(j).ModelName = r Then
                    smit = j
                    Exit For
                End If
            Next j
            If smit = -1 Then i = 1
        Loop
        ' AddSFType grows the collection. The clone then overwrites the new last slot, so from
        ' here on SFTypeCounter is the index of the new model.
        game.Data.AddSFType()
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone

        ' sb stays -1 when the base has no model item type. It is passed to the events and checked
        ' before the item is renamed.
        sb = -1
        ' The item type is cloned so that each model owns its own item. The clone is tied to the
        ' acting regime, linked back through IsSFType, and the model's ModelItemType is pointed at
        ' it.
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            smsft = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(smsft).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            sb = game.Data.ItemTypeCounter
        End If

        sft = game.Data.SFTypeCounter
        ' The new-model event receives the new type index, the base's TempNewLevels, a 1 and the
        ' new item index (or -1).
        tsc = game.Data.SFTypeObj(sftypenr).TempNewLevels
        ts = 1
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelNewEvent, -1, -1, -1, -1, sft, tsc, ts, sb)

        sft = game.Data.SFTypeCounter
        tsc = 0
        ts = 0
        ' For every research field the acting regime holds whose improve event this model has not
        ' yet applied (state 0 and event above 0), the event runs once on the new model. The field
        ' is then marked 1, so later clones copy the 1 and skip it.
        For sr = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(sr) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(sr) > 0 Then
                tres = game.Data.RegimeObj(game.Data.Turn).ResField(sr)
                If tres = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(sr), -1, -1, -1, -1, sft, tsc, ts, sb)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(sr) = 1
                End If
            End If
        Next sr

        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = r
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = r
        ' New models start a fresh line. ModelBaseModel records the source type, ModelMark and
        ' ModelVersion both start at 1, and ModelLevel comes from the base's TempNewLevels.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelBaseModel = sftypenr
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel = game.Data.SFTypeObj(sftypenr).TempNewLevels
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        ' The global counter is incremented before it is assigned, so each new model gets an ID
        ' one above the last. Later improvements and upgrades copy this ID to group the line's
        ' entries for naming.
        game.Data.SFModelIDCounter = game.Data.SFModelIDCounter + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFModelIDCounter
        If sb > -1 Then
            game.Data.ItemTypeObj(sb).Name = r
        End If
        ' Sprites are loaded only after the name and model fields are final.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()

        ' A ModelCostType of -1 means the cost comes out of research points. Any other value
        ' indexes the regime slot to charge. The cost is subtracted without checking whether the
        ' balance goes below zero.
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - game.Data.SFTypeObj(sftypenr).TempNewCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) - game.Data.SFTypeObj(sftypenr).TempNewCost
        End If

    End Sub
    ''' <summary>
    ''' Every type flagged ModelInitialForAll gets one personalised copy per regime. The For bound
    ''' is read once, so copies appended during the loop are not visited themselves.
    ''' </summary>
    Public Sub MakeInitialModels()
        Dim sftypenr As Int32
        Dim regnr As Int32
        For sftypenr = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(sftypenr).ModelInitialForAll = True Then
                For regnr = 0 To game.Data.RegimeCounter
                    MakeInitialSFTypeModel(sftypenr, regnr)
                Next regnr
                game.Data.SFTypeObj(sftypenr).ModelRegime = -2 '-2 means designs are personalized
            End If
        Next sftypenr
    End Sub
    ''' <summary>
    ''' Builds regime regnr's personal copy of sftypenr. It clones the type and its item type, runs
    ''' the initial event and the improve events for the research regnr already holds, then moves
    ''' that regime's units from the base type onto the copy. Name, ModelID, mark and version stay
    ''' as cloned.
    ''' </summary>
    Public Sub MakeInitialSFTypeModel(ByVal sftypenr As Int32, ByVal regnr As Int32)
        Dim i As Int32
        Dim j As Int32
        Dim smsft As Int32
        Dim ssftnr As Int32
        Dim sunit As Int32
        Dim sc As Int32
        Dim sk As Int32
        Dim tres As Boolean
        Dim ts As Int32
        Dim tsc As Int32

        game.Data.AddSFType()
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone

        sk = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            smsft = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(smsft).Clone
            ' The item clone belongs to regnr rather than to the acting regime, because this runs
            ' once per regime during setup.
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = regnr
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            sk = game.Data.ItemTypeCounter
        End If

        ' The initial event is optional; a value of -1 skips it. When it runs, it receives the new
        ' type index, two zeros and the new item index.
        If game.Data.SFTypeObj(sftypenr).ModelInitialEvent > -1 Then
            ssftnr = game.Data.SFTypeCounter
            sc = 0
            j = 0
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelInitialEvent, -1, -1, -1, -1, ssftnr, sc, j, sk)
        End If

        ssftnr = game.Data.SFTypeCounter
        sc = 0
        j = 0
        For i = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i) > 0 Then
                ' Research is checked against regnr's fields, not the acting regime's, so each
                ' regime's copy reflects its own research.
                tres = game.Data.RegimeObj(regnr).ResField(i)
                If tres = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i), -1, -1, -1, -1, ssftnr, sc, j, sk)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i) = 1
                End If
            End If
        Next i

        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = regnr
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()

        ' For units with PreDef -1 that belong to regnr, each subformation whose type is still the
        ' base sftypenr is switched to the new copy. Other regimes' units are left for their own
        ' calls.
        For sunit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(sunit).PreDef = -1 And game.Data.UnitObj(sunit).Regime = regnr Then
                For i = 0 To game.Data.UnitObj(sunit).SFCount
                    sc = game.Data.UnitObj(sunit).SFList(i)
                    smsft = game.Data.SFObj(sc).Type
                    If smsft = sftypenr Then
                        game.Data.SFObj(sc).Type = game.Data.SFTypeCounter
                    End If
                Next i
            End If
        Next sunit

    End Sub

    ''' <summary>
    ''' Creates the next version of an existing model. It keeps the name, ModelID and mark, raises
    ''' the version by one, and applies newly held research. It records on the old type which type
    ''' it upgrades to and at what cost. It then renames every entry of the same line and mark, and
    ''' charges TempImproveCost.
    ''' </summary>
    Public Sub MakeSFTypeModelImprovement(ByVal sftypenr As Int32)
        Dim sk As String
        Dim sr As Int32
        Dim smit As Int32
        Dim i, j As Int32
        Dim sb As Int32
        Dim r As String
        Dim sit As Int32
        Dim smt As Int32
        Dim tres As Boolean
        Dim ts As Int32
        Dim tsc As Int32
        Dim sft As Int32
        r = game.Data.SFTypeObj(sftypenr).ModelName
        game.Data.AddSFType()
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone

        sb = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            smit = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(smit).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            ' Blocks on the new item points at the predecessor's item type.
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).Blocks = game.Data.SFTypeObj(sftypenr).ModelItemType
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            sb = game.Data.ItemTypeCounter
        End If

        sft = game.Data.SFTypeCounter
        tsc = 0
        ' ts collects the UpgradeCost of each research field applied in this pass. Once any field
        ' has a cost of -1, ts stays -1 for the rest of the loop. Each event sees the running
        ' value, including the current field.
        ts = 0
        For sr = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(sr) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(sr) > 0 Then
                tres = game.Data.RegimeObj(game.Data.Turn).ResField(sr)
                If tres = True Then
                    If game.Data.ResearchObj(sr).UpgradeCost = -1 Then
                        ts = -1
                    ElseIf ts > -1 Then
                        ts = ts + game.Data.ResearchObj(sr).UpgradeCost
                    End If
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(sr), -1, -1, -1, -1, sft, tsc, ts, sb)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(sr) = 1
                End If
            End If
        Next sr

        ' With field costs 2 and 3 and a ModelSFTypeUpgrade of 10, ts is 5 and the old type gets
        ' UpgradeCost 50. When no field applies, ts is 0, so UpgradeToo is still set, at cost 0.
        ' When any field has cost -1, UpgradeToo becomes -1.
        If ts > -1 Then
            game.Data.SFTypeObj(sftypenr).UpgradeToo = game.Data.SFTypeCounter
            game.Data.SFTypeObj(sftypenr).UpgradeCost = ts * game.Data.SFTypeObj(sftypenr).ModelSFTypeUpgrade
        Else
            game.Data.SFTypeObj(sftypenr).UpgradeToo = -1
            game.Data.SFTypeObj(sftypenr).UpgradeCost = 0
        End If

        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = r
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = r
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        ' Mark is kept from the clone, and only the version moves up.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = game.Data.SFTypeObj(sftypenr).ModelVersion + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFTypeObj(sftypenr).ModelID
        If sb > -1 Then
            game.Data.ItemTypeObj(sb).Name = r
        End If
        ' sr becomes the highest mark among the entries sharing this ModelID, at least 1. It
        ' decides whether names carry a Roman numeral.
        sr = 1
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(i).ModelMark > sr Then
                    sr = game.Data.SFTypeObj(i).ModelMark
                End If
            End If
        Next i
        ' Only entries of the same line and the same mark as the new one are renamed. If no mark
        ' above 1 exists, the name is the model name, a space and an uppercase letter for the
        ' version. Otherwise it is the Roman numeral for the mark followed by a lowercase version
        ' letter. Each linked item type takes the same name.
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(i).ModelMark = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark Then
                    If sr > 1 Then
                        sk = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(i).ModelMark)
                        sk = sk + LCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(i).ModelVersion))
                    Else
                        sk = ""
                        sk = sk + UCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(i).ModelVersion))
                    End If
                    game.Data.SFTypeObj(i).Name = r & " " & sk
                    If game.Data.SFTypeObj(i).ModelItemType > -1 Then
                        game.Data.ItemTypeObj(game.Data.SFTypeObj(i).ModelItemType).Name = game.Data.SFTypeObj(i).Name
                    End If
                End If
            End If
        Next i
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()

        ' This follows the same cost rule as for new models, using TempImproveCost.
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - game.Data.SFTypeObj(sftypenr).TempImproveCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) - game.Data.SFTypeObj(sftypenr).TempImproveCost
        End If
    End Sub

    ''' <summary>
    ''' Creates the next mark of a model. It runs the base's new-model event with TempUpgradeLevels,
    ''' applies newly held research, raises the level, resets the version to 1 and keeps the
    ''' ModelID. It then renames every entry of the line and charges TempUpgradeCost.
    ''' </summary>
    Public Sub MakeSFTypeModelUpgrade(ByVal sftypenr As Int32)
        Dim sk As String
        Dim sr As Int32
        Dim smit As Int32
        Dim i, j, sl As Int32
        Dim sb As Int32
        Dim r As String
        Dim tres As Boolean
        Dim ts As Int32
        Dim tsc As Int32
        Dim sft As Int32
        r = game.Data.SFTypeObj(sftypenr).ModelName
        game.Data.AddSFType()
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone

        sb = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            smit = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(smit).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).Blocks = game.Data.SFTypeObj(sftypenr).ModelItemType
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            sb = game.Data.ItemTypeCounter
        End If

        sft = game.Data.SFTypeCounter
        ' Unlike new models, the event here gets 0 in the fourth position.
        tsc = game.Data.SFTypeObj(sftypenr).TempUpgradeLevels
        ts = 0
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelNewEvent, -1, -1, -1, -1, sft, tsc, ts, sb)

        sft = game.Data.SFTypeCounter
        tsc = 0
        ts = 0
        For sr = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(sr) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(sr) > 0 Then
                tres = game.Data.RegimeObj(game.Data.Turn).ResField(sr)
                If tres = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(sr), -1, -1, -1, -1, sft, tsc, ts, sb)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(sr) = 1
                End If
            End If
        Next sr

        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = r
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = r
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        ' The clone already carries the source's level, so the upgrade levels are added on top.
        ' For example, level 3 with TempUpgradeLevels 2 gives 5.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel + game.Data.SFTypeObj(sftypenr).TempUpgradeLevels
        ' The mark is the source's mark plus one, not the highest mark in the line.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark = game.Data.SFTypeObj(sftypenr).ModelMark + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFTypeObj(sftypenr).ModelID
        If sb > -1 Then
            game.Data.ItemTypeObj(sb).Name = r
        End If
        ' sr becomes the highest version in the line, at least 1. It decides whether version
        ' letters are shown.
        sr = 1
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(i).ModelVersion > sr Then
                    sr = game.Data.SFTypeObj(i).ModelVersion
                End If
            End If
        Next i
        ' Every entry of the line is renamed, whatever its mark, to the model name, a space and
        ' its Roman mark. A lowercase version letter is appended once any entry has a version
        ' above 1.
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                sk = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(i).ModelMark)
                game.Data.SFTypeObj(i).Name = r & " " & sk
                If sr > 1 Then
                    game.Data.SFTypeObj(i).Name = game.Data.SFTypeObj(i).Name + LCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(i).ModelVersion))
                End If
                If game.Data.SFTypeObj(i).ModelItemType > -1 Then
                    game.Data.ItemTypeObj(game.Data.SFTypeObj(i).ModelItemType).Name = game.Data.SFTypeObj(i).Name
                End If
            End If
        Next i
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()

        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - game.Data.SFTypeObj(sftypenr).TempUpgradeCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) - game.Data.SFTypeObj(sftypenr).TempUpgradeCost
        End If
    End Sub
    ''' <summary>
    ''' Reverses SetUberOn by giving each hex and unit that recorded a TempOwner its original regime
    ''' again. Entries with TempOwner -1 are untouched. TempOwner is not cleared, so a second call
    ''' writes the same values again.
    ''' </summary>
    Public Sub SetUberOff()
        Dim sreg As Int32
        Dim smr As Int32
        Dim smc As Int32
        Dim smo As Int32
        Dim sru As Int32
        For smr = 0 To game.Data.MapCounter
            ' Both loops include MapWidth and MapHeight as indices.
            For smc = 0 To game.Data.MapObj(smr).MapWidth
                For smo = 0 To game.Data.MapObj(smr).MapHeight
                    If game.Data.MapObj(smr).HexObj(smc, smo).TempOwner > -1 Then
                        game.Data.MapObj(smr).HexObj(smc, smo).Regime = game.Data.MapObj(smr).HexObj(smc, smo).TempOwner
                    End If
                Next smo
            Next smc
        Next smr
        For sru = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(sru).TempOwner > -1 Then
                game.Data.UnitObj(sru).Regime = game.Data.UnitObj(sru).TempOwner
            End If
        Next sru
    End Sub

    ''' <summary>
    ''' For the acting regime's turn, every hex and unit owned by a regime whose UberRegime is the
    ''' acting regime is handed to it. The real owner is stored in TempOwner so that SetUberOff can
    ''' restore it. Every other TempOwner is reset to -1 first, so leftovers from an earlier turn
    ''' cannot be restored by mistake.
    ''' </summary>
    Public Sub SetUberOn()
        Dim sreg As Int32
        Dim smr As Int32
        Dim smc As Int32
        Dim smo As Int32
        Dim sux As Int32
        Dim sru As Int32
        For smr = 0 To game.Data.MapCounter
            For smc = 0 To game.Data.MapObj(smr).MapWidth
                For smo = 0 To game.Data.MapObj(smr).MapHeight
                    game.Data.MapObj(smr).HexObj(smc, smo).TempOwner = -1
                    sreg = game.Data.MapObj(smr).HexObj(smc, smo).Regime
                    If sreg > -1 Then
                        ' Because UberRegime must equal the acting regime, the new owner written
                        ' here is always Turn.
                        If game.Data.RegimeObj(sreg).UberRegime = game.Data.Turn Then
                            game.Data.MapObj(smr).HexObj(smc, smo).TempOwner = game.Data.MapObj(smr).HexObj(smc, smo).Regime
                            game.Data.MapObj(smr).HexObj(smc, smo).Regime = game.Data.RegimeObj(sreg).UberRegime
                        Else
                            'Keep it as it is
                        End If
                    End If
                Next smo
            Next smc
        Next smr
        For sru = 0 To game.Data.UnitCounter
            sux = game.Data.UnitObj(sru).Regime
            game.Data.UnitObj(sru).TempOwner = -1
            If sux > -1 Then
                ' Units use the same test as hexes, plus a check that UberRegime is not negative.
                If game.Data.RegimeObj(sux).UberRegime = game.Data.Turn And game.Data.RegimeObj(sux).UberRegime > -1 Then
                    game.Data.UnitObj(sru).TempOwner = sux
                    game.Data.UnitObj(sru).Regime = game.Data.RegimeObj(sux).UberRegime
                End If
            End If
        Next sru

    End Sub

    ''' <summary>
    ''' Returns the index of a row of string list nr, picked at random with column 0 as its weight,
    ''' or -1 when the weights total less than 1. Rows 0 through Length inclusive are counted.
    ''' </summary>
    Public Function GetRandomFromStringList(ByVal nr As Int32) As Int32
        Dim optcount As Int32
        Dim ro As Int32
        Dim i As Int32
        Dim resnr As Int32
        optcount = 0
        ' Val reads the leading number of each weight, and text that does not start with one
        ' counts as 0. Each running sum is converted back to Int32 on assignment, so fractional
        ' weights are rounded.
        For ro = 0 To game.Data.StringListObj(nr).Length
            optcount = optcount + Val(game.Data.StringListObj(nr).Data(ro, 0))
        Next ro
        ' For example, a list whose weights are all 0 or non-numeric returns -1.
        If optcount < 1 Then
            Return -1
        Else
            ' resnr runs from 1 to the total inclusive, and the first row whose running sum
            ' reaches it wins. Example: weights 2 and 3 give a total of 5; draws 1 to 2 pick row 0
            ' and 3 to 5 pick row 1.
            resnr = Int(Rnd() * optcount) + 1
            ' The second pass rebuilds the same running sums to find the first row whose sum
            ' reaches the draw.
            optcount = 0
            i = -1
            For i = 0 To game.Data.StringListObj(nr).Length
                optcount = optcount + Val(game.Data.StringListObj(nr).Data(i, 0))
                If resnr <= optcount Then
                    Return i
                End If
            Next i
            Return -1
        End If

    End Function

End Class
