Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Partial Public Class DataClass
    Implements ISerializable

    '1
    '2
    '3
    '4
    '5
    '6
    '7
    '8
    '9
    '10
    '11
    '12
    '13
    '14
    '15
    Public PermanentOverlaySpriteID As Int32




    ''' <summary>
    ''' Writes the whole DataClass graph to fileloc with BinaryFormatter. SaveCount is raised before
    ''' writing, so the file already counts this save, and the stream is closed even when
    ''' serializing throws.
    ''' </summary>
    Public Sub serialize(ByVal fileloc As String)
        Dim stream As New System.IO.FileStream(fileloc, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        GC.Collect()
        System.Windows.Forms.Application.DoEvents()
        Dim bin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        SaveCount += 1
        Try
            bin.Serialize(stream, Me)
        Finally
            stream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads a DataClass through OwnTypesBinder, then patches the loaded data before returning it;
    ''' assigning to deserialize sets the return value, which the later lines edit in place.
    ''' </summary>
    Public Shared Function deserialize(ByVal fileloc As String) As DataClass
        Dim stream As New System.IO.FileStream(fileloc, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Dim bin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        bin.Binder = New OwnTypesBinder
        GC.Collect()
        System.Windows.Forms.Application.DoEvents()
        Try
            deserialize = CType(bin.Deserialize(stream), DataClass)
            stream.Flush()
        Finally
            stream.Close()
        End Try
        stream = Nothing
        bin = Nothing
        'correct rulevars here
        If deserialize.RuleVar(306) = 0 Then deserialize.RuleVar(306) = 0.3
        ' Designer2 is blanked when it repeats Designer.
        If deserialize.Designer = deserialize.Designer2 Then deserialize.Designer2 = ""
        ' Each unit type's four Model arrays grow together to index ResearchCounter, keeping old
        ' entries; only the bound of ModelLastState is checked.
        For i = 0 To deserialize.SFTypeCounter
            'post V50
            If deserialize.SFTypeObj(i).ModelLastState.GetUpperBound(0) < deserialize.ResearchCounter Then
                ReDim Preserve deserialize.SFTypeObj(i).ModelLastState(0 To deserialize.ResearchCounter)
                ReDim Preserve deserialize.SFTypeObj(i).ModelPossibleImp(0 To deserialize.ResearchCounter)
                ReDim Preserve deserialize.SFTypeObj(i).ModelImproveEvent(0 To deserialize.ResearchCounter)
                ReDim Preserve deserialize.SFTypeObj(i).ModelAutoImprovement(0 To deserialize.ResearchCounter)
            End If
        Next
        'post V85 fixing research invalid in starting improvements in locationtypes
        For i = 0 To deserialize.LocTypeCounter
            For x = 0 To 4
                If deserialize.LocTypeObj(i).Research(x) > deserialize.ResearchCounter Then deserialize.LocTypeObj(i).Research(x) = -1
            Next
        Next

        Dim keepnr As Int32
        'fixing graphical extra categories
        For i = 0 To deserialize.SFTypeCounter
            deserialize.SFTypeObj(i).SymbolFileName2 = "systemgraphics/trans.bmp"
            keepnr = deserialize.SFTypeObj(i).ExtraCounter
            If keepnr > -1 Then
                For x = 0 To keepnr
                    deserialize.SFTypeObj(i).ExtraSymbolFileName2(x) = "systemgraphics/trans.bmp"
                Next
            End If
        Next

        ' Files with Product -1 and Version under 130 get a fixed rule set name.
        If deserialize.Product = -1 And deserialize.Version < 130 Then deserialize.RuleSetName = "Imported old AT scenario"

    End Function

    Public Sub LoadGraphics(ByVal tformref As Form1)
        ' Pairs with DeleteFlaggedBitmaps at the end, so every LoadSprites call below runs between
        ' the two.
        BitmapStore.FlagForDelete()

        Dim count As Int32
        Dim text As String

        If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 4/6"
        ' DoEvents lets the label repaint during the long load.
        System.Windows.Forms.Application.DoEvents()
        text = ""
        If LandscapeTypeCounter > -1 Then
            For count = 0 To LandscapeTypeCounter
                LandscapeTypeObj(count).LoadSprites()
                ' The step text uses the zero-based index and the last index, so 11 landscape
                ' types show 0 of 10 up to 10 of 10.
                text = Trim(Str(count)) & " of " & Trim(Str(LandscapeTypeCounter))
                If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 4/6, step " & text
                System.Windows.Forms.Application.DoEvents()
            Next
        End If

        If RoadTypeCounter > -1 Then
            For count = 0 To RoadTypeCounter
                RoadTypeObj(count).LoadSprites()
            Next
        End If

        If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 5/6"
        System.Windows.Forms.Application.DoEvents()
        If SFTypeCounter > -1 Then
            For count = 0 To SFTypeCounter
                text = Trim(Str(count)) & " of " & Trim(Str(SFTypeCounter))
                If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 5/6, step " & text
                System.Windows.Forms.Application.DoEvents()
                SFTypeObj(count).LoadSprites()
            Next
        End If

        If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 6/6"
        System.Windows.Forms.Application.DoEvents()
        If RegimeCounter > -1 Then
            For count = 0 To RegimeCounter
                RegimeObj(count).LoadSprites()
            Next
        End If
        If RiverTypeCounter > -1 Then
            For count = 0 To RiverTypeCounter
                RiverTypeObj(count).LoadSprites()
            Next
        End If
        If PeopleCounter > -1 Then
            For count = 0 To PeopleCounter
                PeopleObj(count).LoadSprites()
            Next
        End If
        If HistoricalUnitCounter > -1 Then
            For count = 0 To HistoricalUnitCounter
                HistoricalUnitObj(count).LoadSprites()
            Next
        End If
        ' Only bridge entry 0 is loaded.
        BridgeObj(0).LoadSprites()
        EventPicLoadSprites()
        LoadSprites()

        BitmapStore.DeleteFlaggedBitmaps()
    End Sub

    ''' <summary>
    ''' An id above 0 is reloaded in place, 0 or less adds the file and keeps the new id, and an
    ''' unused overlay is set to -1.
    ''' </summary>
    Public Sub LoadSprites()
        If PermanentOverlayUse Then
            If PermanentOverlaySpriteID > 0 Then
                BitmapStore.ReloadFile(PermanentOverlaySpriteID, PermanentOverlayName, False, False, False)
            Else
                PermanentOverlaySpriteID = BitmapStore.AddFile(PermanentOverlayName, False, False)
            End If
        Else
            PermanentOverlaySpriteID = -1
        End If
    End Sub

    ''' <summary>
    ''' Removes every event picture's bitmap from BitmapStore, last first; names, ids and
    ''' EventPicCounter stay unchanged.
    ''' </summary>
    Public Sub EventPicKill()

        For a = EventPicCounter To 0 Step -1
            BitmapStore.RemoveBitmapNr(EventPicNr(a))
        Next

    End Sub

    Public Sub EventPicReplaceprite(ByVal nr As Int32, ByVal filename As String)

        EventPicName(nr) = filename
        EventPicNr(nr) = BitmapStore.ReloadFile(EventPicNr(nr), filename, False, False, False)

    End Sub

    Public Sub EventPicLoadSprites()
        If EventPicCounter = -1 Then 'no event pictures
            Exit Sub
        End If
        ' Each name is added again, and its new id replaces the stored one.
        For a = 0 To EventPicCounter
            EventPicNr(a) = BitmapStore.AddFile(EventPicName(a), False, False)
        Next
    End Sub

    ''' <summary>
    ''' Removes event picture nr, shifts later pictures down and repoints action cards; the bitmap
    ''' stays in BitmapStore.
    ''' </summary>
    Public Sub RemoveEventPic(ByVal nr As Int32)
        ' Cards on nr are set to -1 first, so they cannot be mixed up with cards moved onto nr.
        ' With pictures 0 to 3 and nr 1, cards on 1 become -1, on 2 become 1, on 3 become 2, and
        ' the arrays end at index 2.
        ChangeEventNr(nr, -1)
        If nr < EventPicCounter Then
            For a = nr To EventPicCounter - 1
                EventPicName(a) = EventPicName(a + 1)
                EventPicNr(a) = EventPicNr(a + 1)
                ChangeEventNr(a + 1, a)
            Next
            EventPicCounter -= 1
            ReDim Preserve EventPicName(0 To EventPicCounter)
            ReDim Preserve EventPicNr(0 To EventPicCounter)
        Else
            ' Removing the last picture blanks its slot and lowers the counter, leaving the arrays
            ' one entry longer than EventPicCounter.
            EventPicName(nr) = ""
            EventPicNr(nr) = -1
            EventPicCounter -= 1
        End If
    End Sub

    ''' <summary>
    ''' Grows both arrays by one and loads the new picture into the last slot.
    ''' </summary>
    Public Sub AddEventPic(ByVal filename As String)
        EventPicCounter += 1
        ReDim Preserve EventPicName(0 To EventPicCounter)
        ReDim Preserve EventPicNr(0 To EventPicCounter)
        EventPicName(EventPicCounter) = filename
        EventPicNr(EventPicCounter) = BitmapStore.AddFile(filename, False, False)
    End Sub

    ''' <summary>
    ''' A saved game or scenario holds only the game's own classes, so deserialize reads no other
    ''' type that a file names.
    ''' </summary>
    Private Class OwnTypesBinder
        Inherits SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim own As System.Reflection.Assembly = GetType(DataClass).Assembly
            ' Only the assembly's simple name is compared, so its version, culture and key are
            ' ignored; a type from any other assembly, or one the game's assembly cannot find,
            ' throws and stops deserialize.
            If New System.Reflection.AssemblyName(assemblyName).Name = own.GetName().Name Then
                Dim t As Type = own.GetType(typeName)
                If Not t Is Nothing Then Return t
            End If
            Throw New SerializationException("Not a type of the game: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' Scans all action cards and moves every card on oldnr to newnr.
    ''' </summary>
    Public Sub ChangeEventNr(ByVal oldnr As Int32, ByVal newnr As Int32)
        For a = 0 To ActionCardCounter
            If ActionCardObj(a).EventPicNr = oldnr Then
                ActionCardObj(a).EventPicNr = newnr
            End If
        Next
    End Sub
End Class

''' <summary>
''' A command with a type code, a 3 by 31 grid of strings and one more string, serialized under the
''' keys Type, Data and DataString.
''' </summary>
<Serializable()> Public Class CommandClass
    Implements ISerializable

    Public type As Int32
    Public Data(2, 30) As String
    Public DataString As String

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Type", type)
        info.AddValue("Data", Data)
        info.AddValue("DataString", DataString)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        type = info.GetInt32("Type")
        Try
            Data = CType(info.GetValue("Data", Data.GetType), String(,))
        Catch
            Dim tempdata(2, 30) As Int32
            tempdata = CType(info.GetValue("Data", tempdata.GetType), Int32(,))
            For a = 0 To 2
                For b = 0 To 30
                    Data(a, b) = Trim(Str(tempdata(a, b)))
                Next
            Next
        End Try
        DataString = info.GetString("DataString")
    End Sub

    ''' <summary>
    ''' Copies the command through a BinaryFormatter round trip in memory, giving a separate object
    ''' with its own Data array.
    ''' </summary>
    Public Function Clone() As CommandClass
        Dim bin As New BinaryFormatter()
        Dim stream As New System.IO.MemoryStream
        bin.Serialize(stream, Me)
        ' Rewinds so that Deserialize reads from the start of what was just written.
        stream.Position = 0
        Return CType(bin.Deserialize(stream), CommandClass)
    End Function

    ''' <summary>
    ''' Sets type to 0; Data stays the 3 by 31 grid of Nothing strings from its initializer, and
    ''' DataString stays Nothing.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Int32)
        type = 0
    End Sub
End Class
