' Imports SFTypes, landscape types, item types, research fields and location types, or a whole
' master file, from a data file into the live game data, then repairs references that the import
' may have broken. Every loader follows the same sequence. It builds the path, calls Unzip,
' deserializes into a separate DataClass, calls ZipFile, and copies entries by index into
' game.Data, growing the arrays when the file holds more. It then reconciles the dependent arrays
' and references and reloads graphics. ImportData is only an alias of game.Data, so every write
' lands directly in live state. GetRegimeVP is a separate read-only sum over map 0.
Option Explicit On

Imports System.IO
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports irrKlang
Imports System.Media

Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Merges SFTypes from the file into game.Data in one of three modes chosen by two Yes/No
    ''' prompts: refresh graphics data only, replace whole types by index, or append copies after
    ''' the existing types. Afterwards every SFType's per-landscape arrays are stretched to the
    ''' current LandscapeTypeCounter.
    ''' </summary>
    Public Sub LoadSFTypes(ByVal filename As String)
        Dim a As Int32
        Dim b As Int32
        Dim LoadPath As String
        Dim LoadString As String
        Dim LoadData As DataClass
        Dim i As Int32
        Dim ua As Int32
        Dim ub As Int32
        Dim uc As Int32
        Dim ud As Int32
        Dim UserTrans(99) As Single
        Dim UserTrue(99) As Boolean
        Dim UserTrans2(99) As Int32
        Dim UserTransCount As Int32

        ' A missing file makes the method return silently before any prompt is shown or data is
        ' touched.
        LoadString = filename
        LoadPath = game.AppPath & LoadString
        If File.Exists(LoadPath) = False Then
            Exit Sub
        End If

        Dim ResCount As Int32

        ' Unzip is called on the path before deserialize reads it, and ZipFile gets the same path
        ' afterwards; keep this order if the steps are moved.
        Unzip(LoadPath)

        LoadData = New DataClass(25, 25)
        LoadData = DataClass.deserialize(LoadPath)

        ZipFile(LoadPath)

        Dim ImportData As DataClass
        ' ImportData is the same object as game.Data, not a copy, so the assignments below change
        ' the running game at once.
        ImportData = game.Data

        'overwrite existing sftypes?
        If MsgBox("Overwrite existing SFTypes?", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
            ' Answering Yes here keeps each existing SFType's other settings and copies only the
            ' picture, symbol and extra-graphics fields from the file type at the same index.
            If MsgBox("Only overwrite graphics sheet data? ", MsgBoxStyle.YesNo, "Advanced Tactics : Gold Edition") = MsgBoxResult.Yes Then
                ' The array only ever grows. For example, with game counter 9 and file counter 11,
                ' it becomes 0..11; with file counter 5, slots 6..9 stay as they were.
                If LoadData.SFTypeCounter > ImportData.SFTypeCounter Then
                    ImportData.SFTypeCounter = LoadData.SFTypeCounter
                    ReDim Preserve ImportData.SFTypeObj(ImportData.SFTypeCounter)
                End If
                Dim CurrSFType As SFTypeClass
                Dim SelectNr As Int32
                If LoadData.SFTypeCounter > -1 Then
                    For SelectNr = 0 To LoadData.SFTypeCounter
                        CurrSFType = LoadData.SFTypeObj(SelectNr)
                        i = SelectNr
                        ' Slots that ReDim Preserve just created are Nothing, so they are first
                        ' filled with a Clone of the file's type; the field copies below then run
                        ' on that clone as well.
                        If ImportData.SFTypeObj(i) Is Nothing Then ImportData.SFTypeObj(i) = CurrSFType.Clone
                        'update some data
                        ImportData.SFTypeObj(i).ExtraCounter = CurrSFType.ExtraCounter
                        ImportData.SFTypeObj(i).BaseColor = CurrSFType.BaseColor
                        ImportData.SFTypeObj(i).SymbolGroup = CurrSFType.SymbolGroup
                        ImportData.SFTypeObj(i).SymbolWeight = CurrSFType.SymbolWeight
                        ImportData.SFTypeObj(i).SymbolOverrule = CurrSFType.SymbolOverrule
                        ' The array-valued fields are copied with Array.Clone, a shallow copy, so
                        ' the game's type does not hold the same array objects as the loaded data.
                        ImportData.SFTypeObj(i).ExtraCode = CType(CurrSFType.ExtraCode.Clone, Int32())
                        ImportData.SFTypeObj(i).ExtraName = CType(CurrSFType.ExtraName.Clone, String())
                        ImportData.SFTypeObj(i).ExtraPicFileName = CType(CurrSFType.ExtraPicFileName.Clone, String())
                        ImportData.SFTypeObj(i).ExtraSidewaysFileName = CType(CurrSFType.ExtraSidewaysFileName.Clone, String())
                        ImportData.SFTypeObj(i).ExtraSymbolColBigFileName = CType(CurrSFType.ExtraSymbolColBigFileName.Clone, String())
                        ImportData.SFTypeObj(i).ExtraSymbolColBigFileName2 = CType(CurrSFType.ExtraSymbolColBigFileName2.Clone, String())
                        ImportData.SFTypeObj(i).ExtraSymbolFileName = CType(CurrSFType.ExtraSymbolFileName.Clone, String())
                        ImportData.SFTypeObj(i).ExtraSymbolFileName2 = CType(CurrSFType.ExtraSymbolFileName2.Clone, String())
                        ImportData.SFTypeObj(i).ExtraPicSpriteID = CType(CurrSFType.ExtraPicSpriteID.Clone, Int32())
                        ImportData.SFTypeObj(i).ExtraSidewaysSpriteID = CType(CurrSFType.ExtraSidewaysSpriteID.Clone, Int32())
                        ImportData.SFTypeObj(i).ExtraSymbolColBigSprite2ID = CType(CurrSFType.ExtraSymbolColBigSprite2ID.Clone, Int32())
                        ImportData.SFTypeObj(i).ExtraSymbolColBigSpriteID = CType(CurrSFType.ExtraSymbolColBigSpriteID.Clone, Int32())
                        ImportData.SFTypeObj(i).ExtraSymbolSprite2ID = CType(CurrSFType.ExtraSymbolSprite2ID.Clone, Int32())
                        ImportData.SFTypeObj(i).ExtraSymbolSpriteID = CType(CurrSFType.ExtraSymbolSpriteID.Clone, Int32())

                        ImportData.SFTypeObj(i).PicFileName = CurrSFType.PicFileName
                        ImportData.SFTypeObj(i).SidewaysFileName = CurrSFType.SidewaysFileName
                        ImportData.SFTypeObj(i).SymbolColBigFileName = CurrSFType.SymbolColBigFileName
                        ImportData.SFTypeObj(i).SymbolColBigFileName2 = CurrSFType.SymbolColBigFileName2
                        ImportData.SFTypeObj(i).SymbolFileName = CurrSFType.SymbolFileName
                        ImportData.SFTypeObj(i).SymbolFileName2 = CurrSFType.SymbolFileName2
                    Next
                End If
                CurrSFType = Nothing
            Else
                ' Full overwrite: slots 0..LoadData.SFTypeCounter get the loaded objects
                ' themselves, not clones, and any higher game slots are left untouched.
                If LoadData.SFTypeCounter > ImportData.SFTypeCounter Then
                    ImportData.SFTypeCounter = LoadData.SFTypeCounter
                    ReDim Preserve ImportData.SFTypeObj(ImportData.SFTypeCounter)
                End If
                If LoadData.SFTypeCounter > -1 Then
                    For i = 0 To LoadData.SFTypeCounter
                        ImportData.SFTypeObj(i) = LoadData.SFTypeObj(i)
                    Next
                End If
            End If
        Else
            ' Append mode: this relies on AddSFType making SFTypeCounter the index of the new
            ' slot, because the clone is stored at that index. For example, 10 existing types plus
            ' 3 loaded ones end at counter 12.
            If LoadData.SFTypeCounter > -1 Then
                For i = 0 To LoadData.SFTypeCounter
                    ImportData.AddSFType()
                    ImportData.SFTypeObj(ImportData.SFTypeCounter) = LoadData.SFTypeObj(i).Clone
                Next

            End If
        End If
        ImportData = Nothing
        LoadData = Nothing
        GC.Collect()
        Application.DoEvents()
        ' Graphics are reloaded after the merge so that the new file names are picked up before
        ' the sync loop below.
        game.Data.LoadGraphics(Nothing)

        Dim sf As Int32

        ' Each SFType must have CombatModAtt, CombatModDef and ExtraRecon entries up to
        ' LandscapeTypeCounter. Loaded types may have been saved against fewer landscape types.
        For i = 0 To game.Data.SFTypeCounter

            'sync combat modifier arrays
            ub = game.Data.SFTypeObj(i).CombatModAtt.GetUpperBound(0)
            ' Only CombatModAtt's bound is checked, and CombatModDef is resized to match it. For
            ' example, with ub 3 and LandscapeTypeCounter 5, entries 4 and 5 of both arrays become
            ' 1 while 0..3 are kept.
            If ub < game.Data.LandscapeTypeCounter Then
                ReDim Preserve game.Data.SFTypeObj(i).CombatModAtt(game.Data.LandscapeTypeCounter)
                ReDim Preserve game.Data.SFTypeObj(i).CombatModDef(game.Data.LandscapeTypeCounter)
                For a = ub + 1 To game.Data.LandscapeTypeCounter
                    game.Data.SFTypeObj(i).CombatModAtt(a) = 1
                    game.Data.SFTypeObj(i).CombatModDef(a) = 1
                Next
            End If
            ub = game.Data.SFTypeObj(i).ExtraRecon.GetUpperBound(0)
            ' Arrays that are already long enough are never shrunk. New ExtraRecon entries start
            ' at 0.
            If ub < game.Data.LandscapeTypeCounter Then
                ReDim Preserve game.Data.SFTypeObj(i).ExtraRecon(game.Data.LandscapeTypeCounter)
                For a = ub + 1 To game.Data.LandscapeTypeCounter
                    game.Data.SFTypeObj(i).ExtraRecon(a) = 0
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces landscape types by index with those from the file, then grows every SFType's
    ''' per-landscape arrays to cover any landscape types that were added.
    ''' </summary>
    Public Sub LoadLandscapeTypes(ByVal filename As String)
        Dim a As Int32
        Dim b As Int32
        Dim LoadPath As String
        Dim LoadString As String
        Dim LoadData As DataClass
        Dim i As Int32
        Dim ua As Int32
        Dim ub As Int32
        Dim uc As Int32
        Dim ud As Int32
        Dim UserTrans(99) As Single
        Dim UserTrue(99) As Boolean
        Dim UserTrans2(99) As Int32
        Dim UserTransCount As Int32

        LoadString = filename
        LoadPath = game.AppPath + LoadString
        If File.Exists(LoadPath) = False Then
            Exit Sub
        End If

        Dim ResCount As Int32

        Unzip(LoadPath)

        LoadData = New DataClass(25, 25)
        LoadData = DataClass.deserialize(LoadPath)

        ZipFile(LoadPath)
        Dim ImportData As DataClass

        ImportData = game.Data
        '------------------------------------------------------------------
        'add the imported LandscapeTypes
        '------------------------------------------------------------------

        If LoadData.LandscapeTypeCounter > ImportData.LandscapeTypeCounter Then
            ImportData.LandscapeTypeCounter = LoadData.LandscapeTypeCounter
            ReDim Preserve ImportData.LandscapeTypeObj(ImportData.LandscapeTypeCounter)
        End If

        If LoadData.LandscapeTypeCounter > -1 Then
            For i = 0 To LoadData.LandscapeTypeCounter
                ImportData.LandscapeTypeObj(i) = LoadData.LandscapeTypeObj(i)
            Next
        Else
            'nothing was imported
        End If
        '------------------------------------------------------------------
        ImportData = Nothing

        ' The sync must come after the counter may have grown, otherwise SFTypes would index past
        ' their combat and recon arrays for the new landscape types.
        For i = 0 To game.Data.SFTypeCounter

            'sync combat modifier arrays
            ub = game.Data.SFTypeObj(i).CombatModAtt.GetUpperBound(0)
            ' New landscape slots get 1 in both combat modifier arrays. For example, growing from
            ' counter 7 to 9 sets entries 8 and 9.
            If ub < game.Data.LandscapeTypeCounter Then
                ReDim Preserve game.Data.SFTypeObj(i).CombatModAtt(game.Data.LandscapeTypeCounter)
                ReDim Preserve game.Data.SFTypeObj(i).CombatModDef(game.Data.LandscapeTypeCounter)
                For a = ub + 1 To game.Data.LandscapeTypeCounter
                    game.Data.SFTypeObj(i).CombatModAtt(a) = 1
                    game.Data.SFTypeObj(i).CombatModDef(a) = 1
                Next
            End If
            ub = game.Data.SFTypeObj(i).ExtraRecon.GetUpperBound(0)
            If ub < game.Data.LandscapeTypeCounter Then
                ReDim Preserve game.Data.SFTypeObj(i).ExtraRecon(game.Data.LandscapeTypeCounter)
                For a = ub + 1 To game.Data.LandscapeTypeCounter
                    game.Data.SFTypeObj(i).ExtraRecon(a) = 0
                Next
            End If


        Next
        LoadData = Nothing
        GC.Collect()
        Application.DoEvents()
        ' Graphics are reloaded last here, after the array sync, which is the reverse of the order
        ' used in LoadSFTypes.
        game.Data.LoadGraphics(Nothing)

    End Sub

    ''' <summary>
    ''' Replaces item types by index from the file, then clears research requirements that point
    ''' beyond the game's current research fields and reports how many were cleared.
    ''' </summary>
    Public Sub LoadItemTypes(ByVal filename As String)
        Dim a As Int32
        Dim b As Int32
        Dim LoadPath As String
        Dim LoadString As String
        Dim LoadData As DataClass
        Dim i As Int32
        Dim ua As Int32
        Dim ub As Int32
        Dim uc As Int32
        Dim ud As Int32
        Dim UserTrans(99) As Single
        Dim UserTrue(99) As Boolean
        Dim UserTrans2(99) As Int32
        Dim UserTransCount As Int32
        Dim DropCount As Int32

        LoadString = filename
        LoadPath = game.AppPath + LoadString
        If File.Exists(LoadPath) = False Then
            Exit Sub
        End If

        Dim ResCount As Int32

        Unzip(LoadPath)

        LoadData = New DataClass(25, 25)
        LoadData = DataClass.deserialize(LoadPath)

        ZipFile(LoadPath)

        Dim ImportData As DataClass

        ImportData = game.Data

        ' The array grows only when the file holds more item types; otherwise the extra existing
        ' types are kept.
        If LoadData.ItemTypeCounter > ImportData.ItemTypeCounter Then
            ImportData.ItemTypeCounter = LoadData.ItemTypeCounter
            ReDim Preserve ImportData.ItemTypeObj(ImportData.ItemTypeCounter)
        End If
        If LoadData.ItemTypeCounter > -1 Then
            For i = 0 To LoadData.ItemTypeCounter
                ImportData.ItemTypeObj(i) = LoadData.ItemTypeObj(i)
            Next
        Else
            'nothing was imported
        End If
        ImportData = Nothing

        ' Every item type is checked, including ones not touched by this import, because the
        ' research list may differ from the one the file was made with.
        For i = 0 To game.Data.ItemTypeCounter
            'if the resfields dont exist, disable them
            For a = 0 To 4
                ' Only indexes above ResearchCounter are cleared. For example, with
                ' ResearchCounter 20, a value of 25 becomes -1, while -1 or any value up to 20 is
                ' left alone.
                If game.Data.ItemTypeObj(i).ResFieldNeeded(a) > game.Data.ResearchCounter Then
                    game.Data.ItemTypeObj(i).ResFieldNeeded(a) = -1
                    DropCount += 1
                End If
            Next
        Next
        ' Str puts a leading space before positive numbers, so the text reads like " 3
        ' researchfields ...". No message is shown when nothing was dropped.
        If DropCount > 0 Then MsgBox(Str(DropCount) & " researchfields disabled because not present.", , "Advanced Tactics : Gold Edition")

        LoadData = Nothing
        GC.Collect()
        Application.DoEvents()
        game.Data.LoadGraphics(Nothing)

    End Sub

    ''' <summary>
    ''' Replaces research fields by index from the file, then resets SFTypePic references that
    ''' exceed the current SFType range and reports how many were reset.
    ''' </summary>
    Public Sub LoadResearch(ByVal filename As String)
        Dim a As Int32
        Dim b As Int32
        Dim LoadPath As String
        Dim LoadString As String
        Dim LoadData As DataClass
        Dim i As Int32
        Dim ua As Int32
        Dim ub As Int32
        Dim uc As Int32
        Dim ud As Int32
        Dim UserTrans(99) As Single
        Dim UserTrue(99) As Boolean
        Dim UserTrans2(99) As Int32
        Dim UserTransCount As Int32
        Dim DropCount As Int32

        LoadString = filename
        LoadPath = game.AppPath + LoadString
        If File.Exists(LoadPath) = False Then
            Exit Sub
        End If

        Dim ResCount As Int32

        Unzip(LoadPath)

        LoadData = New DataClass(25, 25)
        LoadData = DataClass.deserialize(LoadPath)

        ZipFile(LoadPath)

        Dim ImportData As DataClass

        ImportData = game.Data

        ' Grow-only resize: research fields past the loaded count stay in place with their old
        ' contents.
        If LoadData.ResearchCounter > ImportData.ResearchCounter Then
            ImportData.ResearchCounter = LoadData.ResearchCounter
            ReDim Preserve ImportData.ResearchObj(ImportData.ResearchCounter)
        End If
        If LoadData.ResearchCounter > -1 Then
            For i = 0 To LoadData.ResearchCounter
                ImportData.ResearchObj(i) = LoadData.ResearchObj(i)
            Next
        Else
            'nothing was imported
        End If
        ImportData = Nothing

        For i = 0 To game.Data.ResearchCounter
            'if the sftype pictures dont exist, disable them
            For a = 0 To 4
                ' An out-of-range SFTypePic is reset to -1 and counted only once, because after
                ' the reset -1 no longer exceeds SFTypeCounter on the later passes of the inner
                ' loop.
                If game.Data.ResearchObj(i).SFTypePic > game.Data.SFTypeCounter Then
                    game.Data.ResearchObj(i).SFTypePic = -1
                    DropCount += 1
                End If
            Next
        Next
        ' The count covers every research field, not only the imported ones, since all of them are
        ' checked against SFTypeCounter.
        If DropCount > 0 Then MsgBox(Str(DropCount) & " sftype pictures disabled because not present.", , "Advanced Tactics : Gold Edition")

        LoadData = Nothing
        GC.Collect()
        Application.DoEvents()
        game.Data.LoadGraphics(Nothing)

    End Sub

    ''' <summary>
    ''' Replaces location types by index from the file, then clears landscape and research
    ''' references that point past the current counters, counting each cleared setting for one
    ''' summary message.
    ''' </summary>
    Public Sub LoadLocTypes(ByVal filename As String)
        Dim DropCount As Int32
        Dim a As Int32
        Dim b As Int32
        Dim LoadPath As String
        Dim LoadString As String
        Dim LoadData As DataClass
        Dim i As Int32
        Dim ua As Int32
        Dim ub As Int32
        Dim uc As Int32
        Dim ud As Int32
        Dim UserTrans(99) As Single
        Dim UserTrue(99) As Boolean
        Dim UserTrans2(99) As Int32
        Dim UserTransCount As Int32

        LoadString = filename
        LoadPath = game.AppPath & LoadString
        If File.Exists(LoadPath) = False Then
            Exit Sub
        End If

        Dim ResCount As Int32

        Unzip(LoadPath)

        LoadData = New DataClass(25, 25)
        LoadData = DataClass.deserialize(LoadPath)

        ZipFile(LoadPath)

        Dim ImportData As DataClass

        ImportData = game.Data
        '------------------------------------------------------------------
        'add the imported locationtypes

        If LoadData.LocTypeCounter > ImportData.LocTypeCounter Then
            ImportData.LocTypeCounter = LoadData.LocTypeCounter
            ReDim Preserve ImportData.LocTypeObj(ImportData.LocTypeCounter)
        End If
        If LoadData.LocTypeCounter > -1 Then
            For i = 0 To LoadData.LocTypeCounter
                ImportData.LocTypeObj(i) = LoadData.LocTypeObj(i)
            Next
        Else
            'nothing was imported
        End If
        '------------------------------------------------------------------
        ImportData = Nothing

        For i = 0 To game.Data.LocTypeCounter
            'if the reference is not present then remove
            If game.Data.LocTypeObj(i).OnDestructLT > game.Data.LandscapeTypeCounter Then
                game.Data.LocTypeObj(i).OnDestructLT = 0
                game.Data.LocTypeObj(i).OnDestructSpriteNr = 0
                DropCount += 1
            End If
            ' Overdraw and picture references each come as a landscape index paired with a sprite
            ' number. Both halves are cleared together so that no sprite is left pointing into a
            ' missing landscape.
            If game.Data.LocTypeObj(i).OverdrawLTNr > game.Data.LandscapeTypeCounter Then
                game.Data.LocTypeObj(i).OverdrawLTNr = -1
                game.Data.LocTypeObj(i).OverdrawSpriteNr = -1
                DropCount += 1
            End If
            If game.Data.LocTypeObj(i).PictureLT > game.Data.LandscapeTypeCounter Then
                game.Data.LocTypeObj(i).PictureLT = -1
                game.Data.LocTypeObj(i).PictureSprite = -1
                DropCount += 1
            End If

            'if the researchfields dont exist, disable them
            For a = 0 To 4
                ' Each of the five research slots is checked separately, so one location type can
                ' add up to five to DropCount.
                If game.Data.LocTypeObj(i).Research(a) > game.Data.ResearchCounter Then
                    game.Data.LocTypeObj(i).Research(a) = -1
                    DropCount += 1
                End If
            Next
        Next
        ' One message covers landscape and research drops together. For example, two landscape
        ' resets and one research reset show " 3".
        If DropCount > 0 Then MsgBox(Str(DropCount) & " settings because referred to landscape type or research not present.", , "Advanced Tactics : Gold Edition")

        LoadData = Nothing
        GC.Collect()
        Application.DoEvents()
        game.Data.LoadGraphics(Nothing)

    End Sub

    ''' <summary>
    ''' Loads a scenario file and copies its master data into game.Data. This covers bridge 0, road,
    ''' river, location, SF, item, landscape and research types, and people, plus the string and
    ''' rule tables. Regime research arrays are then brought up to size, and event names and
    ''' graphics are refreshed.
    ''' </summary>
    Public Sub AlternateLoadMasterFile(ByVal filename As String)

        Dim i As Int32
        Dim ua As Int32
        Dim ub As Int32
        Dim uc As Int32
        Dim ud As Int32
        ' The name is taken relative to the scenarios folder under AppPath. There is no existence
        ' check before Unzip and deserialize run.
        filename = game.AppPath + "scenarios\" & filename
        Unzip(filename)
        Dim LoadData As DataClass
        LoadData = New DataClass(25, 25)
        LoadData = DataClass.deserialize(filename)
        Dim ImportData As DataClass
        ImportData = game.Data

        'copy master information
        ImportData.BridgeObj(0) = LoadData.BridgeObj(0)

        'roadtypes--------------------------------------
        Dim r5 As Int32
        ' Road and river types resize to LoadData's counter, which equals the just-raised
        ' ImportData counter, so they behave the same as the other sections.
        If LoadData.RoadTypeCounter > ImportData.RoadTypeCounter Then
            ImportData.RoadTypeCounter = LoadData.RoadTypeCounter
            ReDim Preserve ImportData.RoadTypeObj(LoadData.RoadTypeCounter)
        End If
        If LoadData.RoadTypeCounter > -1 Then
            For r5 = 0 To LoadData.RoadTypeCounter
                ImportData.RoadTypeObj(r5) = LoadData.RoadTypeObj(r5)
            Next
        Else
            'nothing was imported
        End If
        'rivertypes--------------------------------------
        Dim r6 As Int32
        If LoadData.RiverTypeCounter > ImportData.RiverTypeCounter Then
            ImportData.RiverTypeCounter = LoadData.RiverTypeCounter
            ReDim Preserve ImportData.RiverTypeObj(LoadData.RiverTypeCounter)
        End If
        If LoadData.RiverTypeCounter > -1 Then
            For r6 = 0 To LoadData.RiverTypeCounter
                ImportData.RiverTypeObj(r6) = LoadData.RiverTypeObj(r6)
            Next
        Else
            'nothing was imported
        End If
        'loctypes--------------------------------------
        Dim r2 As Int32
        If LoadData.LocTypeCounter > ImportData.LocTypeCounter Then
            ImportData.LocTypeCounter = LoadData.LocTypeCounter
            ReDim Preserve ImportData.LocTypeObj(ImportData.LocTypeCounter)
        End If
        If LoadData.LocTypeCounter > -1 Then
            For r2 = 0 To LoadData.LocTypeCounter
                ImportData.LocTypeObj(r2) = LoadData.LocTypeObj(r2)
            Next
        Else
            'nothing was imported
        End If
        'sftypes----------------------------------------
        Dim r3 As Int32
        If LoadData.SFTypeCounter > ImportData.SFTypeCounter Then
            ImportData.SFTypeCounter = LoadData.SFTypeCounter
            ReDim Preserve ImportData.SFTypeObj(ImportData.SFTypeCounter)
        End If
        If LoadData.SFTypeCounter > -1 Then
            For r3 = 0 To LoadData.SFTypeCounter
                ImportData.SFTypeObj(r3) = LoadData.SFTypeObj(r3)
            Next
        Else
            'nothing was imported
        End If
        'people---------------------------------------
        Dim r4 As Int32
        If LoadData.PeopleCounter > ImportData.PeopleCounter Then
            ImportData.PeopleCounter = LoadData.PeopleCounter
            ReDim Preserve ImportData.PeopleObj(ImportData.PeopleCounter)
        End If
        ' When the loaded counter is -1, the For loop runs zero times, so nothing is copied even
        ' though the condition tests the game's counter.
        If ImportData.PeopleCounter > -1 Then
            For r4 = 0 To LoadData.PeopleCounter
                ImportData.PeopleObj(r4) = LoadData.PeopleObj(r4)
            Next
        Else
            'nothing was imported
        End If
        ' The item type section has no heading of its own but follows the same grow-then-overwrite
        ' pattern and reuses r4 as its index.
        If LoadData.ItemTypeCounter > ImportData.ItemTypeCounter Then
            ImportData.ItemTypeCounter = LoadData.ItemTypeCounter
            ReDim Preserve ImportData.ItemTypeObj(ImportData.ItemTypeCounter)
        End If
        If ImportData.ItemTypeCounter > -1 Then
            For r4 = 0 To LoadData.ItemTypeCounter
                ImportData.ItemTypeObj(r4) = LoadData.ItemTypeObj(r4)
            Next
        Else
            'nothing was imported
        End If
        'landscapetypes--------------------------------------
        Dim r As Int32
        If LoadData.LandscapeTypeCounter > ImportData.LandscapeTypeCounter Then
            ImportData.LandscapeTypeCounter = LoadData.LandscapeTypeCounter
            ReDim Preserve ImportData.LandscapeTypeObj(ImportData.LandscapeTypeCounter)
        End If
        If ImportData.LandscapeTypeCounter > -1 Then
            For r = 0 To LoadData.LandscapeTypeCounter
                ImportData.LandscapeTypeObj(r) = LoadData.LandscapeTypeObj(r)
            Next
        Else
            'nothing was imported
        End If
        'researchfields--------------------------------------
        Dim r7 As Int32
        If LoadData.ResearchCounter > ImportData.ResearchCounter Then
            ImportData.ResearchCounter = LoadData.ResearchCounter
            ReDim Preserve ImportData.ResearchObj(ImportData.ResearchCounter)
        End If
        If ImportData.ResearchCounter > -1 Then
            For r7 = 0 To LoadData.ResearchCounter
                ImportData.ResearchObj(r7) = LoadData.ResearchObj(r7)
            Next
        Else
            'nothing was imported
        End If
        ' Strings and rules are replaced outright rather than merged: ReDim without Preserve
        ' clears the old arrays before the loaded entries 0..StringCounter are copied.
        ImportData.StringCounter = LoadData.StringCounter
        ReDim ImportData.TempString(ImportData.StringCounter)
        For r7 = 0 To ImportData.StringCounter
            ImportData.TempString(r7) = LoadData.TempString(r7)
        Next

        ' RuleString, RuleGroup and RuleVar are parallel arrays sized by the one RuleCounter. They
        ' must stay the same length, because an index selects one rule across all three.
        ImportData.RuleCounter = LoadData.RuleCounter
        ReDim ImportData.RuleString(ImportData.RuleCounter)
        ReDim ImportData.RuleGroup(ImportData.RuleCounter)
        ReDim ImportData.RuleVar(ImportData.RuleCounter)
        For r7 = 0 To ImportData.RuleCounter
            ImportData.RuleString(r7) = LoadData.RuleString(r7)
            ImportData.RuleGroup(r7) = LoadData.RuleGroup(r7)
            ImportData.RuleVar(r7) = LoadData.RuleVar(r7)
        Next

        ImportData = Nothing

        'sync researchfieldcounter
        For i = 0 To game.Data.RegimeCounter
            If game.Data.ResearchCounter > game.Data.RegimeObj(i).ResFieldCounter Then
                game.Data.RegimeObj(i).ResFieldCounter = game.Data.ResearchCounter
                ReDim Preserve game.Data.RegimeObj(i).ResField(game.Data.RegimeObj(i).ResFieldCounter)
            End If
        Next

        ' Unlike the other loaders, ZipFile runs only after all copying is done, while LoadData is
        ' still held.
        ZipFile(filename)

        ' Event names are set again once the rule and string tables have been replaced.
        game.Data.SetEventNames()

        'retrieve the new master sftype
        BitmapStore.ReloadSystemGraphics(game.Data.SystemGfx)

        game.Data.LoadGraphics(Nothing)

        LoadData = Nothing
    End Sub

    ''' <summary>
    ''' Sums the VP of every hex on map 0 whose Regime equals regnr. The result is 0 when no hex
    ''' matches, because the function's return variable starts at 0.
    ''' </summary>
    Public Function GetRegimeVP(ByVal regnr As Int32) As Int32
        Dim a As Int32
        Dim b As Int32
        'cycle through all map hexes
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(a, b).Regime = regnr Then
                    GetRegimeVP += game.Data.MapObj(0).HexObj(a, b).VP
                End If
            Next
        Next
    End Function

End Class
