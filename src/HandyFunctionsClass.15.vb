Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Partial Public Class HandyFunctionsclass

#Region "Other Functions"

    ''' <summary>
    ''' Merges a saved master file into Game.Data, category by category, with one pattern
    ''' throughout: a counter is raised only when the file holds more entries, ReDim Preserve keeps
    ''' the existing ones, and indexes 0 to the file's counter are overwritten, so entries beyond
    ''' the file's range survive. When onlyrulevar is True only the block from the rule variables
    ''' onward runs. When LoadDescription is False the current Description is kept.
    ''' </summary>
    Public Sub LoadMasterFile(ByVal filename As String, Optional ByVal onlyrulevar As Boolean = False, Optional ByVal alsohistorical As Boolean = True, Optional ByVal LoadDescription As Boolean = False)
        Dim X(99) As Single
        Dim n As Integer
        Dim OldStrCounter As Integer
        Dim Str(99) As Boolean
        Dim StrInt(99) As Integer
        Dim i, j, k As Integer
        Dim FullFilename As String
        Dim ReadData As DataClass
        FullFilename = filename

        ' A missing file makes the method return without touching any game data.
        If System.IO.File.Exists(FullFilename) = False Then
        Else
            ' deserialize reads the same path between the Unzip and ZipFile calls, so that order
            ' has to be kept.
            Unzip(FullFilename)
            ReadData = DataClass.deserialize(FullFilename)
            ZipFile(FullFilename)

            'check if this masterfile was already loaded
            If Game.Data.MasterFileSaveNumber > 0 Then
                ' A stored number of 0 skips this check and the file always loads. Otherwise a
                ' file whose SaveCount equals the recorded one is treated as already merged, and
                ' nothing is changed.
                If ReadData.SaveCount = Game.Data.MasterFileSaveNumber Then
                    Exit Sub
                End If
            End If
            ' The SaveCount is recorded before any merging, so a later call with the same file
            ' exits early even if onlyrulevar differs.
            Game.Data.MasterFileSaveNumber = ReadData.SaveCount

            With Game.Data
                If onlyrulevar = False Then

                    ' Only the first bridge object is taken from the file.
                    .BridgeObj(0) = ReadData.BridgeObj(0)

                    ' Example: with 5 road types loaded and a file counter of 3, entries 0 to 3
                    ' are replaced, 4 and 5 stay, and the counter remains 5. A file counter of -1
                    ' copies nothing.
                    If ReadData.RoadTypeCounter > .RoadTypeCounter Then
                        .RoadTypeCounter = ReadData.RoadTypeCounter
                        ReDim Preserve .RoadTypeObj(ReadData.RoadTypeCounter)
                    End If
                    If ReadData.RoadTypeCounter > -1 Then
                        For i = 0 To ReadData.RoadTypeCounter
                            .RoadTypeObj(i) = ReadData.RoadTypeObj(i)
                        Next i
                    Else
                    End If

                    If ReadData.RiverTypeCounter > .RiverTypeCounter Then
                        .RiverTypeCounter = ReadData.RiverTypeCounter
                        ReDim Preserve .RiverTypeObj(ReadData.RiverTypeCounter)
                    End If
                    If ReadData.RiverTypeCounter > -1 Then
                        For i = 0 To ReadData.RiverTypeCounter
                            .RiverTypeObj(i) = ReadData.RiverTypeObj(i)
                        Next i
                    Else
                    End If

                    ' The counter is captured before growth, so only location types that already
                    ' existed get their PeopleGroup flags saved and restored. New entries keep the
                    ' flags that came from the file.
                    OldStrCounter = .LocTypeCounter
                    If ReadData.LocTypeCounter > .LocTypeCounter Then
                        .LocTypeCounter = ReadData.LocTypeCounter
                        ReDim Preserve .LocTypeObj(ReadData.LocTypeCounter)
                    End If
                    If ReadData.LocTypeCounter > -1 Then
                        For i = 0 To ReadData.LocTypeCounter
                            ' Unless MasterfileReadPeople is set, the 100 PeopleGroup flags of the
                            ' current entry are buffered in Str. They are written back onto the
                            ' replacement object, so the people settings survive the overwrite.
                            If i <= OldStrCounter Then
                                If .MasterfileReadPeople = False Then
                                    For j = 0 To 99
                                        Str(j) = .LocTypeObj(i).PeopleGroup(j)
                                    Next j
                                End If
                            End If
                            .LocTypeObj(i) = ReadData.LocTypeObj(i)
                            If i <= OldStrCounter Then
                                If .MasterfileReadPeople = False Then
                                    For j = 0 To 99
                                        .LocTypeObj(i).PeopleGroup(j) = Str(j)
                                    Next j
                                End If
                            End If
                        Next i
                    Else
                    End If

                    ' Same save-replace-restore of PeopleGroup as for location types, applied to
                    ' the SF types.
                    OldStrCounter = .SFTypeCounter
                    If ReadData.SFTypeCounter > .SFTypeCounter Then
                        .SFTypeCounter = ReadData.SFTypeCounter
                        ReDim Preserve .SFTypeObj(ReadData.SFTypeCounter)
                    End If
                    If ReadData.SFTypeCounter > -1 Then
                        For i = 0 To ReadData.SFTypeCounter
                            If i <= OldStrCounter Then
                                If .MasterfileReadPeople = False Then
                                    For j = 0 To 99
                                        Str(j) = .SFTypeObj(i).PeopleGroup(j)
                                    Next j
                                End If
                            End If
                            .SFTypeObj(i) = ReadData.SFTypeObj(i)
                            If i <= OldStrCounter Then
                                If .MasterfileReadPeople = False Then
                                    For j = 0 To 99
                                        .SFTypeObj(i).PeopleGroup(j) = Str(j)
                                    Next j
                                End If
                            End If
                        Next i
                    Else
                    End If

                    ' People are taken from the file only when MasterfileReadPeople is set.
                    ' Growing here uses ReDim without Preserve, which clears the old array, but
                    ' every index up to the new counter is then filled from the file.
                    If .MasterfileReadPeople Then
                        If ReadData.PeopleCounter > .PeopleCounter Then
                            .PeopleCounter = ReadData.PeopleCounter
                            ReDim .PeopleObj(.PeopleCounter)
                        End If
                        If ReadData.PeopleCounter > -1 Then
                            For i = 0 To ReadData.PeopleCounter
                                .PeopleObj(i) = ReadData.PeopleObj(i)
                            Next i
                        End If
                    End If
                    ' Item types keep their PeopleGroup flags the same way as location and SF
                    ' types.
                    OldStrCounter = .ItemTypeCounter
                    If ReadData.ItemTypeCounter > .ItemTypeCounter Then
                        .ItemTypeCounter = ReadData.ItemTypeCounter
                        ReDim Preserve .ItemTypeObj(ReadData.ItemTypeCounter)
                    End If
                    If ReadData.ItemTypeCounter > -1 Then
                        For i = 0 To ReadData.ItemTypeCounter
                            If i <= OldStrCounter Then
                                If .MasterfileReadPeople = False Then
                                    For j = 0 To 99
                                        Str(j) = .ItemTypeObj(i).PeopleGroup(j)
                                    Next j
                                End If
                            End If

                            .ItemTypeObj(i) = ReadData.ItemTypeObj(i)
                            If i <= OldStrCounter Then
                                If .MasterfileReadPeople = False Then
                                    For j = 0 To 99
                                        .ItemTypeObj(i).PeopleGroup(j) = Str(j)
                                    Next j
                                End If
                            End If
                        Next i
                    Else
                    End If

                    If ReadData.LandscapeTypeCounter > .LandscapeTypeCounter Then
                        .LandscapeTypeCounter = ReadData.LandscapeTypeCounter
                        ReDim Preserve .LandscapeTypeObj(ReadData.LandscapeTypeCounter)
                    End If
                    If ReadData.LandscapeTypeCounter > -1 Then
                        For i = 0 To ReadData.LandscapeTypeCounter
                            .LandscapeTypeObj(i) = ReadData.LandscapeTypeObj(i)
                        Next i
                    Else
                    End If
                    ' When the current game has more landscape types than the file, each SF type's
                    ' per-landscape arrays are extended to the current landscape counter. This
                    ' gives every landscape index an attack, defence and recon entry.
                    If ReadData.LandscapeTypeCounter < .LandscapeTypeCounter Then
                        For i = 0 To .SFTypeCounter
                            ReDim Preserve .SFTypeObj(i).CombatModAtt(.LandscapeTypeCounter)
                            ReDim Preserve .SFTypeObj(i).CombatModDef(.LandscapeTypeCounter)
                            ReDim Preserve .SFTypeObj(i).ExtraRecon(.LandscapeTypeCounter)
                        Next i
                    End If

                    ' OverIsTop is sized to each landscape type's BasicSpriteCounter, so it has
                    ' one slot per basic sprite.
                    For i = 0 To .LandscapeTypeCounter
                        ReDim Preserve .LandscapeTypeObj(i).OverIsTop(.LandscapeTypeObj(i).BasicSpriteCounter)
                    Next i

                    ' Every hex of map 0 is clamped so its landscape type and sprite number stay
                    ' within the merged ranges. Example: with LandscapeTypeCounter 10, a hex of
                    ' type 12 becomes 10. If type 10 has BasicSpriteCounter 4, a sprite of 7 then
                    ' becomes 4. Only upper bounds are enforced.
                    For i = 0 To game.Data.MapObj(0).MapWidth
                        For j = 0 To game.Data.MapObj(0).MapHeight
                            n = game.Data.MapObj(0).HexObj(i, j).LandscapeType
                            k = game.Data.MapObj(0).HexObj(i, j).SpriteNr
                            If n > .LandscapeTypeCounter Then n = .LandscapeTypeCounter
                            If k > .LandscapeTypeObj(n).BasicSpriteCounter Then k = .LandscapeTypeObj(n).BasicSpriteCounter
                            game.Data.MapObj(0).HexObj(i, j).LandscapeType = n
                            game.Data.MapObj(0).HexObj(i, j).SpriteNr = k
                        Next j
                    Next i

                    ' For research entries that already existed, the 100 PointCost values are
                    ' buffered in StrInt and put back after replacement, unless
                    ' MasterfileReadPeople is set.
                    OldStrCounter = .ResearchCounter
                    If ReadData.ResearchCounter > .ResearchCounter Then
                        .ResearchCounter = ReadData.ResearchCounter
                        ReDim Preserve .ResearchObj(ReadData.ResearchCounter)
                    End If
                    If ReadData.ResearchCounter > -1 Then
                        For i = 0 To ReadData.ResearchCounter
                            If .MasterfileReadPeople = False Then
                                If i <= OldStrCounter Then
                                    For j = 0 To 99
                                        StrInt(j) = .ResearchObj(i).PointCost(j)
                                    Next j
                                End If
                            End If

                            .ResearchObj(i) = ReadData.ResearchObj(i)
                            If .MasterfileReadPeople = False Then
                                If i <= OldStrCounter Then
                                    For j = 0 To 99
                                        .ResearchObj(i).PointCost(j) = StrInt(j)
                                    Next j
                                End If
                            End If
                        Next i
                    Else
                    End If

                    ' Unlike the other categories, the string counter takes the file's value even
                    ' when it is smaller. ReDim Preserve then truncates the extra strings.
                    .StringCounter = ReadData.StringCounter
                    ReDim Preserve .TempString(.StringCounter)
                    For i = 0 To .StringCounter
                        ' And binds tighter than Or, so this covers indexes 0 to 199 and 300
                        ' upward, where only non-empty file strings overwrite. Indexes 200 to 299
                        ' are copied, even when empty, only when MasterfileReadPeople is set.
                        ' Example: i = 250 with the flag off keeps the current string.
                        If i > -1 And i < 200 Or i > 299 Then
                            If VB.Len(ReadData.TempString(i)) > 0 Then .TempString(i) = ReadData.TempString(i)
                        Else
                            If .MasterfileReadPeople Then
                                .TempString(i) = ReadData.TempString(i)
                            Else
                                'dont overwrite player-string-database 
                            End If
                        End If
                    Next i

                    ' An event is replaced unless the current one has commands and the file's has
                    ' none (CommandCounter -1). This stops an empty event in the file from wiping
                    ' a populated one. A Nothing slot is always filled.
                    If ReadData.EventCounter > .EventCounter Then
                        .EventCounter = ReadData.EventCounter
                        ReDim Preserve .EventObj(.EventCounter)
                    End If
                    If ReadData.EventCounter > -1 Then
                        For i = 0 To ReadData.EventCounter
                            If IsNothing(.EventObj(i)) Then
                                .EventObj(i) = ReadData.EventObj(i)
                            Else
                                If (.EventObj(i).CommandCounter > -1 And ReadData.EventObj(i).CommandCounter = -1) = False Then
                                    .EventObj(i) = ReadData.EventObj(i)
                                End If
                            End If
                        Next i
                    End If

                    ' The same guard applies to action cards: a card that executes an event is not
                    ' replaced by one whose ExecuteEvent is -1.
                    If ReadData.ActionCardCounter > .ActionCardCounter Then
                        .ActionCardCounter = ReadData.ActionCardCounter
                        ReDim Preserve .ActionCardObj(.ActionCardCounter)
                    End If
                    If ReadData.ActionCardCounter > -1 Then
                        For i = 0 To ReadData.ActionCardCounter
                            If IsNothing(.ActionCardObj(i)) Then
                                .ActionCardObj(i) = ReadData.ActionCardObj(i)
                            Else
                                If (.ActionCardObj(i).ExecuteEvent > -1 And ReadData.ActionCardObj(i).ExecuteEvent = -1) = False Then
                                    .ActionCardObj(i) = ReadData.ActionCardObj(i)
                                End If
                            End If
                        Next i
                    End If

                    ' Historical units are merged only when alsohistorical is True. It defaults to
                    ' True.
                    If alsohistorical Then
                        If ReadData.HistoricalUnitCounter > .HistoricalUnitCounter Then
                            .HistoricalUnitCounter = ReadData.HistoricalUnitCounter
                            ReDim Preserve .HistoricalUnitObj(ReadData.HistoricalUnitCounter)
                        End If
                        If ReadData.HistoricalUnitCounter > -1 Then
                            For i = 0 To ReadData.HistoricalUnitCounter
                                .HistoricalUnitObj(i) = ReadData.HistoricalUnitObj(i)
                            Next i
                        Else
                        End If
                    End If

                    ' EventPicName is preserved on growth, but EventPicNr is redimensioned without
                    ' Preserve, so all of its values are reset whenever the counter grows.
                    If ReadData.EventPicCounter > .EventPicCounter Then
                        .EventPicCounter = ReadData.EventPicCounter
                        ReDim Preserve .EventPicName(.EventPicCounter)
                        ReDim .EventPicNr(.EventPicCounter)
                    End If
                    If ReadData.EventPicCounter > -1 Then
                        For i = 0 To ReadData.EventPicCounter
                            ' A file picture name counts only if it is non-empty and does not
                            ' contain "empty.bmp". Otherwise it is used only to fill a slot that
                            ' is still Nothing.
                            If VB.Len(ReadData.EventPicName(i)) > 0 And InStr(ReadData.EventPicName(i), "empty.bmp") <= 0 Then
                                .EventPicName(i) = ReadData.EventPicName(i)
                            Else
                                If IsNothing(.EventPicName(i)) Then
                                    .EventPicName(i) = ReadData.EventPicName(i)
                                End If
                            End If
                        Next i
                    End If

                    If ReadData.StringListCounter > .StringListCounter Then
                        .StringListCounter = ReadData.StringListCounter
                        ReDim Preserve .StringListObj(.StringListCounter)
                    End If
                    If ReadData.StringListCounter > -1 Then
                        For i = 0 To ReadData.StringListCounter
                            .StringListObj(i) = ReadData.StringListObj(i)
                        Next i
                    End If

                    ' StringIDCounter only ever increases to match the file. No string IDs are
                    ' copied here.
                    If ReadData.StringIDCounter > .StringIDCounter Then
                        .StringIDCounter = ReadData.StringIDCounter
                    End If
                    ' Each of the 500 game slots is overwritten only when the file's name is
                    ' non-empty and not "Empty"; all other slots keep their current name and show
                    ' flag.
                    For i = 0 To 499
                        If VB.Len(ReadData.GameSlotName(i)) > 0 And ReadData.GameSlotName(i) <> "Empty" Then
                            .GameSlotName(i) = ReadData.GameSlotName(i)
                            .GameSlotShow(i) = ReadData.GameSlotShow(i)
                        End If
                    Next i
                    ' Regime slots follow the same rule as game slots, and also take the Nato
                    ' value.
                    For i = 0 To 499
                        If VB.Len(ReadData.RegimeSlotName(i)) > 0 And ReadData.RegimeSlotName(i) <> "Empty" Then
                            .RegimeSlotName(i) = ReadData.RegimeSlotName(i)
                            .RegimeSlotShow(i) = ReadData.RegimeSlotShow(i)
                            .RegimeSlotNato(i) = ReadData.RegimeSlotNato(i)
                        End If
                    Next i
                    ' Each of the 12 variants is overwritten only by file values of -1 or above
                    ' taken as set, that is, values greater than -1.
                    For i = 0 To 11
                        If ReadData.Variants(i) > -1 Then
                            .Variants(i) = ReadData.Variants(i)
                        End If
                    Next i

                    For i = 0 To 499
                        If VB.Len(ReadData.RegimeSlotName(i)) > 0 And ReadData.RegimeSlotName(i) <> "Empty" Then
                            .RegimeSlotName(i) = ReadData.RegimeSlotName(i)
                            .RegimeSlotShow(i) = ReadData.RegimeSlotShow(i)
                        End If
                    Next i

                    ' Only units with PreDef above -1 are merged. Each is matched to an existing
                    ' unit by PreDef. The inner loop does not stop early, so the highest matching
                    ' index wins. If nothing matches, a new UnitClass is appended.
                    k = -1
                    If ReadData.UnitCounter > -1 Then
                        For i = 0 To ReadData.UnitCounter
                            If ReadData.UnitObj(i).PreDef > -1 Then
                                n = -1
                                For j = 0 To .UnitCounter
                                    If .UnitObj(j).PreDef = ReadData.UnitObj(i).PreDef Then
                                        n = j
                                    End If
                                Next j
                                If n = -1 Then
                                    .UnitCounter += 1
                                    ReDim Preserve .UnitObj(.UnitCounter)
                                    k = .UnitCounter
                                    .UnitObj(k) = New UnitClass(0)
                                Else
                                    k = n
                                End If

                                ' The matched unit is emptied of all its subformations, so it is
                                ' rebuilt from the file rather than merged with its old troops.
                                For j = .UnitObj(k).SFCount To 0 Step -1
                                    .UnitObj(k).RemoveSF(.UnitObj(k).SFList(j))
                                Next
                                .UnitObj(k).Name = ReadData.UnitObj(i).Name
                                .UnitObj(k).SODefendPercent = ReadData.UnitObj(i).SODefendPercent
                                .UnitObj(k).SOInterceptRdnStop = ReadData.UnitObj(i).SOInterceptRdnStop
                                .UnitObj(k).SOSupReqPercent = ReadData.UnitObj(i).SOSupReqPercent
                                .UnitObj(k).SOReplacementPercent = ReadData.UnitObj(i).SOReplacementPercent
                                .UnitObj(k).Supply = ReadData.UnitObj(i).Supply
                                .UnitObj(k).IsHQ = ReadData.UnitObj(i).IsHQ
                                .UnitObj(k).PreDef = ReadData.UnitObj(i).PreDef
                                ' The HQ link is not taken from the file and is reset to -1 on
                                ' every merged unit.
                                .UnitObj(k).HQ = -1
                                If ReadData.UnitObj(i).SFCount > -1 Then
                                    For j = 0 To ReadData.UnitObj(i).SFCount
                                        n = ReadData.UnitObj(i).SFList(j)
                                        With ReadData.SFObj(n)
                                            ' Each file subformation is looked up in the file's
                                            ' SFObj through the unit's SFList index. It is
                                            ' re-added to unit k through AddTroops3 with its type,
                                            ' people, quantity, experience, readiness, action
                                            ' points, morale, entrenchment and move type.
                                            Game.HandyFunctionsObj.AddTroops3(k, .Type, .People, .Qty, .Xp, .Rdn, .Ap, .Mor, -1, .CurrentEntrench, 0, 0, .MoveType, 0)
                                        End With
                                    Next j
                                Else
                                End If
                            End If
                        Next i
                    End If
                End If

                ' This block runs even when onlyrulevar is True. RuleCounter follows the file,
                ' even downward, but only RuleVar is copied; RuleString and RuleGroup are only
                ' resized, keeping their old text and groups.
                .RuleCounter = ReadData.RuleCounter
                ReDim Preserve .RuleString(.RuleCounter)
                ReDim Preserve .RuleGroup(.RuleCounter)
                ReDim Preserve .RuleVar(.RuleCounter)
                For i = 0 To .RuleCounter
                    .RuleVar(i) = ReadData.RuleVar(i)
                Next i
                ' NoAIAdvice can be switched on by a file but never switched off by one.
                If ReadData.NoAIAdvice Then .NoAIAdvice = True
                .UseAI = ReadData.UseAI
                .SystemGfx = ReadData.SystemGfx
                .ScenarioDir = ReadData.ScenarioDir
                .SoundDir = ReadData.SoundDir
                .product = ReadData.product
                .RuleSetName = ReadData.RuleSetName
                .website = ReadData.website
                if LoadDescription then
                    .Description = ReadData.description
                end if

            End With
            ' setEventNames and SetDefaultRules(True) are called only after all merging is done,
            ' so they see the final merged data.
            game.data.setEventNames()
            game.data.SetDefaultRules(True)

            ' Dropping the reference and calling GC.Collect lets the deserialized copy be
            ' reclaimed. DoEvents lets the window process pending messages.
            ReadData = Nothing
            GC.Collect()
            System.Windows.Forms.Application.DoEvents()
            ' Every regime's ResField array is grown to the merged research counter, so each
            ' research entry has a field per regime. It is never shrunk.
            For i = 0 To game.Data.RegimeCounter
                If game.Data.ResearchCounter > game.Data.RegimeObj(i).ResFieldCounter Then
                    game.Data.RegimeObj(i).ResFieldCounter = game.Data.ResearchCounter
                    ReDim Preserve game.Data.RegimeObj(i).ResField(game.Data.RegimeObj(i).ResFieldCounter)
                End If
            Next i

            ' Structural points of each location are capped at the maximum of its type, because
            ' the location types may have been replaced with lower values.
            For i = 0 To game.Data.LocCounter
                If game.Data.LocObj(i).StructuralPts > game.Data.LocTypeObj(game.Data.LocObj(i).Type).StructuralPts Then
                    game.Data.LocObj(i).StructuralPts = game.Data.LocTypeObj(game.Data.LocObj(i).Type).StructuralPts
                End If
            Next i

        End If
    End Sub

    ''' <summary>
    ''' The filename is taken relative to game.AppPath. Only historical units are merged, using the
    ''' same grow-only copy as LoadMasterFile. There is no SaveCount check, so repeated calls
    ''' reapply the file.
    ''' </summary>
    Public Sub LoadHistoricalUnits(ByVal filename As String)
        Dim i As Integer
        Dim Fullfilename As String
        Dim ReadData As DataClass
        Dim X(99) As Single
        Dim StrIntCounter As Integer
        Dim STr(99) As Boolean
        Dim StrInt(99) As Integer
        Fullfilename = game.AppPath & filename

        ' A missing file leaves the historical units untouched.
        If System.IO.File.Exists(Fullfilename) = False Then
        Else
            ' deserialize reads the path between Unzip and ZipFile, as in LoadMasterFile.
            Unzip(Fullfilename)
            ReadData = New DataClass(25, 25)
            ReadData = DataClass.deserialize(Fullfilename)
            ZipFile(Fullfilename)

            With game.Data
                ' Example: with 8 historical units and a file counter of 5, units 0 to 5 are
                ' replaced and 6 to 8 remain.
                If ReadData.HistoricalUnitCounter > .HistoricalUnitCounter Then
                    .HistoricalUnitCounter = ReadData.HistoricalUnitCounter
                    ReDim Preserve .HistoricalUnitObj(ReadData.HistoricalUnitCounter)
                End If
                If ReadData.HistoricalUnitCounter > -1 Then
                    For i = 0 To ReadData.HistoricalUnitCounter
                        .HistoricalUnitObj(i) = ReadData.HistoricalUnitObj(i)
                    Next i
                Else
                End If
            End With
            ' The reference to the deserialized data is released, but unlike LoadMasterFile no
            ' collection is forced here.
            ReadData = Nothing
        End If
    End Sub

#End Region

End Class
