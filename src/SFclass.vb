' Holds a set of integer values (type, quantity and related numbers, plus offence and defence
' modifiers and a move type), with a memberwise Clone and custom serialization. The deserializing
' constructor decides which keys to read from DrawMod.TGame.Data.Version, so that value must
' describe the data being read before deserialization runs.
Imports System.Runtime.Serialization

<Serializable()> Public Class SFClass
    Implements ISerializable

    Public Type As Integer
    Public Qty As Integer
    Public Ap As Integer
    Public Rdn As Integer
    Public Xp As Integer
    Public People As Integer
    Public CurrentEntrench As Integer
    Public Mor As Integer
    Public EP As Integer

    Public OffMod, DefMod As Integer
    Public MoveType As Integer

    ''' <summary>
    ''' Every field is an Integer, so the memberwise copy is fully independent of the original.
    ''' </summary>
    Public Function Clone() As SFClass
        Return CType(Me.MemberwiseClone(), SFClass)
    End Function


    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Type", Type)
        info.AddValue("Qty", Qty)
        info.AddValue("Ap", Ap)
        info.AddValue("Rdn", Rdn)
        info.AddValue("Xp", Xp)
        info.AddValue("People", People)
        info.AddValue("CurrentEntrench", CurrentEntrench)
        info.AddValue("Mor", Mor)
        info.AddValue("EP", EP)
        info.AddValue("OffMod", OffMod)
        info.AddValue("DefMod", DefMod)
        info.AddValue("MoveType", MoveType)
    End Sub

    ''' <summary>
    ''' Below version 110, OffMod and DefMod become 0; from 110 they are read. Below 130, MoveType
    ''' is -1; from 130 to 157 it is read with a fallback of -1. From 158, all three are required.
    ''' For example, version 120 reads OffMod and DefMod and sets MoveType to -1.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Type = info.GetInt32("Type")
        Qty = info.GetInt32("Qty")
        Ap = info.GetInt32("Ap")
        Rdn = info.GetInt32("Rdn")
        Xp = info.GetInt32("Xp")
        People = info.GetInt32("People")
        CurrentEntrench = info.GetInt32("CurrentEntrench")
        Mor = info.GetInt32("Mor")
        EP = info.GetInt32("EP")
        Dim enu As SerializationInfoEnumerator
        If DrawMod.TGame.Data.Version < 158 Then
            If DrawMod.TGame.Data.Version >= 110 Then
                OffMod = info.GetInt32("OffMod")
                DefMod = info.GetInt32("DefMod")
            Else
                OffMod = 0
                DefMod = 0
            End If
            If DrawMod.TGame.Data.Version < 130 Then
                MoveType = -1
            Else
                Try
                    MoveType = info.GetInt32("MoveType")
                Catch
                    MoveType = -1
                End Try
            End If
        Else
            OffMod = info.GetInt32("OffMod")
            DefMod = info.GetInt32("DefMod")
            MoveType = info.GetInt32("MoveType")
        End If
    End Sub

    ''' <summary>
    ''' The argument is ignored. Type and MoveType start at -1, and every other field starts at 0.
    ''' </summary>
    Sub New(ByVal hardcoded As Integer)
        Type = -1 'default
        MoveType = -1
        Dim i As Integer

    End Sub

    Public Sub Kill()


    End Sub

    Public Sub LoadSprites()


    End Sub


End Class
