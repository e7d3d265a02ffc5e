''' <summary>
''' Growable list of integer pairs in the parallel arrays unr and data, with counter as the index of
''' the last entry (-1 when empty). add appends without checking for duplicates and grows both
''' arrays by 40 slots once counter passes maxcounter. remove deletes one entry by unr and shifts
''' the rest down, and CheckIfPresent reports whether a unr is stored.
''' </summary>
Public Class UnitList
    Public counter As Integer

    Public unr(20) As Integer
    Public data(20) As Integer
    Public maxcounter As Integer

    Public Sub New()
        counter = -1
        maxcounter = 20
    End Sub
    Public Sub add(ByVal tunr As Integer, Optional ByVal tdata As Integer = -1)
        counter = counter + 1
        If counter > maxcounter Then
            maxcounter = maxcounter + 40
            ReDim Preserve unr(maxcounter)
            ReDim Preserve data(maxcounter)
        End If
        unr(counter) = tunr
        data(counter) = tdata
    End Sub
    Public Sub remove(ByVal tunr As Integer)
        If counter > -1 Then
            Dim tfind As Integer = -1
            For lt1 As Integer = 0 To counter
                ' The scan does not stop at a hit, so tfind ends at the last entry with this unr,
                ' and only that entry is removed.
                If unr(lt1) = tunr Then tfind = lt1
            Next
            If tfind > -1 Then
                If tfind < counter Then
                    For lt1 As Integer = tfind To counter - 1
                        unr(lt1) = unr(lt1 + 1)
                        data(lt1) = data(lt1 + 1)
                    Next
                End If
                counter = counter - 1
            End If
        End If
    End Sub
    Public Function CheckIfPresent(ByVal tunr As Integer) As Boolean
        If counter > -1 Then
            Dim tfind As Integer = -1
            For lt1 As Integer = 0 To counter
                If unr(lt1) = tunr Then tfind = lt1
            Next
            If tfind > -1 Then Return True
            Return False
        Else
            Return False
        End If
    End Function
End Class
