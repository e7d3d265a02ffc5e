' Rectangular grid containers for map data, each indexed (x, y) with Visual Basic inclusive upper
' bounds, so sizes w and h give (w+1)*(h+1) cells. MapMatrix holds an integer grid preset to -1,
' and the other classes hold integer, string, boolean, Coordinate, or six-flags-per-cell boolean
' grids. Each of those classes keeps Width and Height beside its array, can return a copy of
' itself, and round-trips through .NET custom serialization. GetObjectData writes Width, Height
' and Value under fixed keys, and the protected constructor reads the same keys back, so the key
' names in both places must stay in step.
Imports System
Imports System.Math
Imports System.Windows.Forms

Public Class MapMatrix

    ''' <summary>
    ''' Placeholder 1 by 1 array that the constructor replaces with the full grid.
    ''' </summary>
    Public TempValue(,) As Integer = New Integer(0, 0) {}
    ''' <summary>
    ''' Builds a grid with upper bounds x and y and presets every cell to -1; for example New(2, 3)
    ''' yields 3 by 4 = 12 cells.
    ''' </summary>
    Sub New(ByVal x As Integer, ByVal y As Integer)
        ReDim TempValue(x, y)
        For lt1 = 0 To x
            For lt2 = 0 To y
                TempValue(lt1, lt2) = -1
            Next
        Next
    End Sub
End Class

<Serializable()> Public Class MapMatrix2
    Implements System.Runtime.Serialization.ISerializable
    ''' <summary>
    ''' Width and Height are the upper bounds passed to ReDim, not cell counts, and are kept so
    ''' Clone and deserialization can rebuild the same shape.
    ''' </summary>
    Public Width As Integer
    Public Height As Integer
    Public Value(,) As Integer = New Integer(0, 0) {}

    ''' <summary>
    ''' Builds a same-shaped instance, then swaps in a copy of Value; Array.Clone copies the integer
    ''' cells, so edits to the copy leave this grid unchanged.
    ''' </summary>
    Public Function Clone() As MapMatrix2
        Dim tclone As New MapMatrix2(Width, Height)
        tclone.Value = CType(Value.Clone(), Integer(,))
        Return tclone
    End Function

    ''' <summary>
    ''' The key names written here are the ones the deserializing constructor reads back.
    ''' </summary>
    Public Overridable Overloads Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Width", Width)
        info.AddValue("Height", Height)
        info.AddValue("Value", Value)

    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Width = info.GetInt32("Width")
        Height = info.GetInt32("Height")
        ' This array only lets Value.GetType() name Integer(,) for GetValue; the stored array then
        ' replaces it, and its own bounds take effect.
        ReDim Value(Width, Height)
        Value = info.GetValue("Value", Value.GetType())
    End Sub


    ''' <summary>
    ''' New(9, 9) yields 10 by 10 cells, all 0.
    ''' </summary>
    Sub New(ByVal w As Integer, ByVal h As Integer)
        Width = w
        Height = h
        ReDim Value(Width, Height)
    End Sub
End Class

<Serializable()> Public Class MapMatrix2String
    Implements System.Runtime.Serialization.ISerializable
    Public Width As Integer
    Public Height As Integer
    Public Value(,) As String = New String(0, 0) {}

    ''' <summary>
    ''' Array.Clone copies the string references, and since .NET strings are immutable, changing a
    ''' cell in either grid leaves the other alone.
    ''' </summary>
    Public Function Clone() As MapMatrix2String
        Dim tclone As New MapMatrix2String(Width, Height)
        tclone.Value = CType(Value.Clone(), String(,))
        Return tclone
    End Function

    Public Overridable Overloads Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Width", Width)
        info.AddValue("Height", Height)
        info.AddValue("Value", Value)

    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Width = info.GetInt32("Width")
        Height = info.GetInt32("Height")
        ReDim Value(Width, Height)
        Value = info.GetValue("Value", Value.GetType())
    End Sub


    Sub New(ByVal w As Integer, ByVal h As Integer)
        Width = w
        Height = h
        ReDim Value(Width, Height)
    End Sub
End Class

<Serializable()> Public Class MapMatrix2Plus6
    Implements System.Runtime.Serialization.ISerializable
    Public Width As Integer
    Public Height As Integer
    ''' <summary>
    ''' The third dimension runs 0 to 5, giving six boolean flags per (x, y) cell.
    ''' </summary>
    Public Value(,,) As Boolean = New Boolean(0, 0, 5) {}

    Public Function Clone() As MapMatrix2Plus6
        Dim tclone As New MapMatrix2Plus6(Width, Height)
        tclone.Value = CType(Value.Clone(), Boolean(,,))
        Return tclone
    End Function

    Public Overridable Overloads Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Width", Width)
        info.AddValue("Height", Height)
        info.AddValue("Value", Value)

    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Width = info.GetInt32("Width")
        Height = info.GetInt32("Height")
        ' The third bound is fixed at 5 here and in the public constructor, so every grid carries
        ' six flags per cell.
        ReDim Value(Width, Height, 5)
        Value = info.GetValue("Value", Value.GetType())
    End Sub

    Sub New(ByVal w As Integer, ByVal h As Integer)
        Width = w
        Height = h
        ReDim Value(Width, Height, 5)
    End Sub
End Class

<Serializable()> Public Class MapMatrix2Boolean
    Implements System.Runtime.Serialization.ISerializable
    Public Width As Integer
    Public Height As Integer
    Public Value(,) As Boolean = New Boolean(0, 0) {}

    Public Function Clone() As MapMatrix2Boolean
        Dim tclone As New MapMatrix2Boolean(Width, Height)
        ' Booleans are value types, so the copied grid is fully independent.
        tclone.Value = CType(Value.Clone(), Boolean(,))
        Return tclone
    End Function

    Public Overridable Overloads Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Width", Width)
        info.AddValue("Height", Height)
        info.AddValue("Value", Value)

    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Width = info.GetInt32("Width")
        Height = info.GetInt32("Height")
        ReDim Value(Width, Height)
        Value = info.GetValue("Value", Value.GetType())
    End Sub

    Sub New(ByVal w As Integer, ByVal h As Integer)
        Width = w
        Height = h
        ReDim Value(Width, Height)
    End Sub
End Class

<Serializable()> Public Class MapMatrix2Coordinate
    Implements System.Runtime.Serialization.ISerializable
    Public Width As Integer
    Public Height As Integer
    ''' <summary>
    ''' Array.Clone copies each element as is: a Coordinate structure would be copied, a Coordinate
    ''' class reference would be shared.
    ''' </summary>
    Public Value(,) As Coordinate = New Coordinate(0, 0) {}

    Public Function Clone() As MapMatrix2Coordinate
        Dim tclone As New MapMatrix2Coordinate(Width, Height)
        tclone.Value = CType(Value.Clone(), Coordinate(,))
        Return tclone
    End Function

    Public Overridable Overloads Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Width", Width)
        info.AddValue("Height", Height)
        info.AddValue("Value", Value)

    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Width = info.GetInt32("Width")
        Height = info.GetInt32("Height")
        ReDim Value(Width, Height)
        Value = info.GetValue("Value", Value.GetType())
    End Sub

    Sub New(ByVal w As Integer, ByVal h As Integer)
        Width = w
        Height = h
        ReDim Value(Width, Height)
    End Sub
End Class
