''' <summary>
''' Growable record list kept as seven parallel arrays (Id, Weight, Data1 to Data5) that share one
''' index, so every add, remove and swap must touch all seven together. Counter is the index of the
''' last used slot, -1 when empty, and MaxCounter is the current upper bound of the arrays. Add
''' either overwrites the first record with the same Id or appends, FindNr finds records by matching
''' fields with -1 as a wildcard, and Remove relies on FindNr. Sort, ReverseSort and SortOnData5
''' reorder records in place by bubble sort.
''' </summary>
Public Class SimpleList
    ''' <summary>
    ''' Holds the count minus one: three stored records give Counter = 2.
    ''' </summary>
    Public Counter As Integer
    ''' <summary>
    ''' Upper bound of every array; it starts at 100 (101 slots) and rises by 100 whenever Add runs
    ''' past it.
    ''' </summary>
    Public MaxCounter As Integer
    Public Id(100) As Integer
    Public Weight(100) As Integer
    Public Data1(100) As Integer
    Public Data2(100) As Integer
    Public Data3(100) As Integer
    Public Data4(100) As Integer
    Public Data5(100) As Integer

    Public Sub New()
        Counter = -1
        MaxCounter = 100
    End Sub

    ''' <summary>
    ''' Removes only the first record whose Id equals tid; since FindNr treats -1 as a wildcard,
    ''' Remove(-1) removes the first record whatever its Id.
    ''' </summary>
    Public Sub Remove(ByVal tid As Integer)
        Dim tnr As Integer = FindNr(tid, -1, -1, -1, -1, -1)
        If tnr = -1 Then Exit Sub
        ' Shifting each later record down one slot closes the gap; removing the last record needs
        ' no shift, only the Counter decrement.
        If tnr < Counter Then
            For lt1 = tnr To Counter - 1
                Id(lt1) = Id(lt1 + 1)
                Weight(lt1) = Weight(lt1 + 1)
                Data1(lt1) = Data1(lt1 + 1)
                Data2(lt1) = Data2(lt1 + 1)
                Data3(lt1) = Data3(lt1 + 1)
                Data4(lt1) = Data4(lt1 + 1)
                Data5(lt1) = Data5(lt1 + 1)
            Next
        End If
        Counter = Counter - 1
    End Sub

    ''' <summary>
    ''' Removes by position, and nr is used without a range check, so it must lie in 0..Counter.
    ''' With Counter = 3, RemoveNr(1) moves slots 2 and 3 to 1 and 2 and leaves Counter = 2.
    ''' </summary>
    Public Sub RemoveNr(ByVal nr As Integer)
        If nr < Counter Then
            For lt1 = nr To Counter - 1
                Id(lt1) = Id(lt1 + 1)
                Weight(lt1) = Weight(lt1 + 1)
                Data1(lt1) = Data1(lt1 + 1)
                Data2(lt1) = Data2(lt1 + 1)
                Data3(lt1) = Data3(lt1 + 1)
                Data4(lt1) = Data4(lt1 + 1)
                Data5(lt1) = Data5(lt1 + 1)
            Next
        End If
        Counter = Counter - 1
    End Sub

    ''' <summary>
    ''' With CheckExistence True (the default), a record whose Id already exists is overwritten in
    ''' place, so Ids stay unique. With False, or when no match is found, the record is appended
    ''' even if its Id repeats.
    ''' </summary>
    Public Sub Add(ByVal tid As Integer, ByVal tWeight As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal CheckExistence As Boolean = True)
        Dim tnr As Integer
        If CheckExistence = True Then
            tnr = FindNr(tid, -1, -1, -1, -1, -1)
            If tnr = -1 Then CheckExistence = False
        End If

        If CheckExistence = True Then
            Id(tnr) = tid
            Weight(tnr) = tWeight
            Data1(tnr) = tdata1
            Data2(tnr) = tdata2
            Data3(tnr) = tdata3
            Data4(tnr) = tdata4
            Data5(tnr) = tdata5
        Else
            Counter = Counter + 1
            ' The 102nd append makes Counter 101, above MaxCounter 100, so all seven arrays are
            ' resized to upper bound 200 with their contents kept.
            If Counter > MaxCounter Then
                MaxCounter = MaxCounter + 100
                ReDim Preserve Id(MaxCounter)
                ReDim Preserve Weight(MaxCounter)
                ReDim Preserve Data1(MaxCounter)
                ReDim Preserve Data2(MaxCounter)
                ReDim Preserve Data3(MaxCounter)
                ReDim Preserve Data4(MaxCounter)
                ReDim Preserve Data5(MaxCounter)
            End If
            Id(Counter) = tid
            Weight(Counter) = tWeight
            Data1(Counter) = tdata1
            Data2(Counter) = tdata2
            Data3(Counter) = tdata3
            Data4(Counter) = tdata4
            Data5(Counter) = tdata5
        End If
    End Sub

    ''' <summary>
    ''' Linear scan that returns the first index where every criterion matches, or -1. An argument
    ''' of -1 matches anything, so a stored -1 cannot be singled out, and Data5 is never compared.
    ''' Data1 to data4 come before tWeight in the argument order.
    ''' </summary>
    Public Function FindNr(ByVal tid As Integer, Optional ByVal tdata1 As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1, Optional ByVal tWeight As Integer = -1) As Integer
        If Counter < 0 Then Return -1
        Dim tfind1, tfind2, tfind3, tfind4, tfind5, tfind6 As Integer
        For lt1 = 0 To Counter
            tfind1 = 0
            tfind2 = 0
            tfind3 = 0
            tfind4 = 0
            tfind5 = 0
            tfind6 = 0
            If Id(lt1) = tid Or tid = -1 Then tfind2 = 1
            If Weight(lt1) = tWeight Or tWeight = -1 Then tfind6 = 1
            If Data1(lt1) = tdata1 Or tdata1 = -1 Then tfind1 = 1
            If Data2(lt1) = tdata2 Or tdata2 = -1 Then tfind3 = 1
            If Data3(lt1) = tdata3 Or tdata3 = -1 Then tfind4 = 1
            If Data4(lt1) = tdata4 Or tdata4 = -1 Then tfind5 = 1
            ' For example, FindNr(-1, 7) returns the first record with Data1 = 7, whatever its Id,
            ' Weight and other data.
            If tfind2 = 1 And tfind1 = 1 And tfind3 = 1 And tfind4 = 1 And tfind5 = 1 And tfind6 = 1 Then Return lt1
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Ascending bubble sort on Weight: each pass moves the largest remaining weight to the end,
    ''' and a pass with no swap ends the sort early. The strict &gt; keeps records with equal
    ''' weights in their existing order.
    ''' </summary>
    Public Sub Sort()
        ' Zero or one record is already in order.
        If Counter < 1 Then Exit Sub
        Dim tchanged As Integer
        Dim tb As Integer
        Dim tb1 As Integer
        Dim tb2 As Integer
        Dim tb3 As Integer
        Dim tb4 As Integer
        Dim tb5 As Integer
        Dim tb6 As Integer
        For lt1 = 0 To Counter - 1
            tchanged = 0
            For lt2 = 0 To Counter - 1
                If Weight(lt2) > Weight(lt2 + 1) Then
                    tchanged = 1
                    ' Of the temporaries, tb holds Weight, tb5 holds Id, tb1 to tb4 hold Data1 to
                    ' Data4, and tb6 holds Data5.
                    tb = Weight(lt2 + 1)
                    tb5 = Id(lt2 + 1)
                    tb1 = Data1(lt2 + 1)
                    tb2 = Data2(lt2 + 1)
                    tb3 = Data3(lt2 + 1)
                    tb4 = Data4(lt2 + 1)
                    tb6 = Data5(lt2 + 1)
                    Weight(lt2 + 1) = Weight(lt2)
                    Id(lt2 + 1) = Id(lt2)
                    Data1(lt2 + 1) = Data1(lt2)
                    Data2(lt2 + 1) = Data2(lt2)
                    Data3(lt2 + 1) = Data3(lt2)
                    Data4(lt2 + 1) = Data4(lt2)
                    Data5(lt2 + 1) = Data5(lt2)
                    Weight(lt2) = tb
                    Id(lt2) = tb5
                    Data1(lt2) = tb1
                    Data2(lt2) = tb2
                    Data3(lt2) = tb3
                    Data4(lt2) = tb4
                    Data5(lt2) = tb6
                End If
            Next
            If tchanged = 0 Then Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Mirrors Sort with &lt; so that weights end in descending order; ties also keep their order.
    ''' </summary>
    Public Sub ReverseSort()
        If Counter < 1 Then Exit Sub
        Dim tchanged As Integer
        Dim tb As Integer
        Dim tb1 As Integer
        Dim tb2 As Integer
        Dim tb3 As Integer
        Dim tb4 As Integer
        Dim tb5 As Integer
        Dim tb6 As Integer
        For lt1 = 0 To Counter - 1
            tchanged = 0
            For lt2 = 0 To Counter - 1
                If Weight(lt2) < Weight(lt2 + 1) Then
                    tchanged = 1
                    tb = Weight(lt2 + 1)
                    tb5 = Id(lt2 + 1)
                    tb1 = Data1(lt2 + 1)
                    tb2 = Data2(lt2 + 1)
                    tb3 = Data3(lt2 + 1)
                    tb4 = Data4(lt2 + 1)
                    tb6 = Data5(lt2 + 1)
                    Weight(lt2 + 1) = Weight(lt2)
                    Id(lt2 + 1) = Id(lt2)
                    Data1(lt2 + 1) = Data1(lt2)
                    Data2(lt2 + 1) = Data2(lt2)
                    Data3(lt2 + 1) = Data3(lt2)
                    Data4(lt2 + 1) = Data4(lt2)
                    Data5(lt2 + 1) = Data5(lt2)
                    Weight(lt2) = tb
                    Id(lt2) = tb5
                    Data1(lt2) = tb1
                    Data2(lt2) = tb2
                    Data3(lt2) = tb3
                    Data4(lt2) = tb4
                    Data5(lt2) = tb6
                End If
            Next
            If tchanged = 0 Then Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Ascending bubble sort on Data5 with no changed flag, so it always runs all Counter passes,
    ''' even on sorted data.
    ''' </summary>
    Public Sub SortOnData5()
        If Counter < 1 Then Exit Sub
        Dim tb As Integer
        Dim tb1 As Integer
        Dim tb2 As Integer
        Dim tb3 As Integer
        Dim tb4 As Integer
        Dim tb5 As Integer
        Dim tb6 As Integer
        For lt1 = 0 To Counter - 1
            For lt2 = 0 To Counter - 1
                If Data5(lt2) > Data5(lt2 + 1) Then
                    tb = Weight(lt2 + 1)
                    tb5 = Id(lt2 + 1)
                    tb1 = Data1(lt2 + 1)
                    tb2 = Data2(lt2 + 1)
                    tb3 = Data3(lt2 + 1)
                    tb4 = Data4(lt2 + 1)
                    tb6 = Data5(lt2 + 1)
                    Weight(lt2 + 1) = Weight(lt2)
                    Id(lt2 + 1) = Id(lt2)
                    Data1(lt2 + 1) = Data1(lt2)
                    Data2(lt2 + 1) = Data2(lt2)
                    Data3(lt2 + 1) = Data3(lt2)
                    Data4(lt2 + 1) = Data4(lt2)
                    Data5(lt2 + 1) = Data5(lt2)
                    Weight(lt2) = tb
                    Id(lt2) = tb5
                    Data1(lt2) = tb1
                    Data2(lt2) = tb2
                    Data3(lt2) = tb3
                    Data4(lt2) = tb4
                    Data5(lt2) = tb6
                End If
            Next
        Next
    End Sub

End Class
