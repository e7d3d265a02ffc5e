''' <summary>
''' A table of strings used by events, Data(row, column). Length is the highest row index and
''' Width the highest column index, both -1 when empty. ID stays the same when lists are removed
''' around it, so events find a list by ID.
''' </summary>
<Serializable()> Public Class StringListClass

    Public ID As Integer
    Public Length As Integer
    Public Width As Integer
    Public Data(0, 0) As String
    Public ColName(0) As String

    Public Sub New(ByVal tid As Integer)
        ID = tid
        Length = -1
        Width = -1
    End Sub

    ''' <summary>
    ''' Copies the table into an array of the given size; cells outside the old table are "".
    ''' insertrow/insertcol leave an empty row/column at that place, droprow/dropcol leave that
    ''' row/column out; -1 for none.
    ''' </summary>
    Private Sub Resize(ByVal newlength As Integer, ByVal newwidth As Integer, ByVal insertrow As Integer, ByVal insertcol As Integer, ByVal droprow As Integer, ByVal dropcol As Integer)
        Dim nd(Math.Max(0, newlength), Math.Max(0, newwidth)) As String
        Dim r As Integer
        Dim c As Integer
        Dim tr As Integer
        Dim tc As Integer
        For r = 0 To newlength
            For c = 0 To newwidth
                nd(r, c) = ""
            Next c
        Next r
        For r = 0 To Length
            If r <> droprow Then
                tr = r
                If droprow > -1 And r > droprow Then tr -= 1
                If insertrow > -1 And r >= insertrow Then tr += 1
                For c = 0 To Width
                    If c <> dropcol Then
                        tc = c
                        If dropcol > -1 And c > dropcol Then tc -= 1
                        If insertcol > -1 And c >= insertcol Then tc += 1
                        If tr <= newlength And tc <= newwidth Then nd(tr, tc) = Data(r, c)
                    End If
                Next c
            End If
        Next r
        Data = nd
        Length = newlength
        Width = newwidth
    End Sub

    ''' <summary>
    ''' Adds an empty row after row nr (nr = Length appends it at the end, nr = -1 puts it first).
    ''' </summary>
    Public Sub AddRow(ByVal nr As Integer)
        Resize(Length + 1, Width, nr + 1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Adds an empty column titled coltitle after column nr (nr = Width appends it at the end).
    ''' </summary>
    Public Sub AddCol(ByVal nr As Integer, ByVal coltitle As String)
        Dim c As Integer
        Resize(Length, Width + 1, -1, nr + 1, -1, -1)
        ReDim Preserve ColName(Width)
        For c = Width To nr + 2 Step -1
            ColName(c) = ColName(c - 1)
        Next c
        ColName(nr + 1) = coltitle
    End Sub

    Public Sub RemoveRow(ByVal nr As Integer)
        If nr < 0 Or nr > Length Then Exit Sub
        Resize(Length - 1, Width, -1, -1, nr, -1)
    End Sub

    Public Sub RemoveCol(ByVal nr As Integer)
        Dim c As Integer
        If nr < 0 Or nr > Width Then Exit Sub
        For c = nr To Width - 1
            ColName(c) = ColName(c + 1)
        Next c
        Resize(Length, Width - 1, -1, -1, -1, nr)
        ReDim Preserve ColName(Math.Max(0, Width))
    End Sub

End Class
