''' <summary>
''' The PBEM log book (masterlog.mlc): one entry each time a regime opens a round of a game, with
''' the random code the regime got then. EntryCounter is the highest used index, -1 when empty.
''' Saved with the BinaryFormatter like DataClass.
''' </summary>
<Serializable()> Public Class MasterLogClass

    Public LastSave As Date
    Public EntryCounter As Integer
    Public EntryGameID(0) As Integer
    Public EntryRound(0) As Integer
    Public EntryTurn(0) As Integer
    Public EntryCode(0) As Single

    Public Sub New()
        EntryCounter = -1
    End Sub

    Public Sub serialize(ByVal fileloc As String)
        Dim stream As New System.IO.FileStream(fileloc, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        Dim bin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        bin.Serialize(stream, Me)
        stream.Close()
    End Sub

    Public Shared Function deserialize(ByVal fileloc As String) As MasterLogClass
        Dim stream As New System.IO.FileStream(fileloc, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Dim bin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        deserialize = CType(bin.Deserialize(stream), MasterLogClass)
        stream.Close()
    End Function

    Public Sub SetEntry(ByVal gameid As Integer, ByVal round As Integer, ByVal turn As Integer, ByVal randomcode As Single)
        EntryCounter += 1
        ReDim Preserve EntryGameID(EntryCounter)
        ReDim Preserve EntryRound(EntryCounter)
        ReDim Preserve EntryTurn(EntryCounter)
        ReDim Preserve EntryCode(EntryCounter)
        EntryGameID(EntryCounter) = gameid
        EntryRound(EntryCounter) = round
        EntryTurn(EntryCounter) = turn
        EntryCode(EntryCounter) = randomcode
    End Sub

    ''' <summary>
    ''' How many entries there are for this game, round and regime. A randomcode of -1 counts
    ''' entries with any code; otherwise only those with that code count.
    ''' </summary>
    Public Function ReturnQty(ByVal gameid As Integer, ByVal round As Integer, ByVal turn As Integer, ByVal randomcode As Single) As Integer
        Dim a As Integer
        Dim qty As Integer
        For a = 0 To EntryCounter
            If EntryGameID(a) = gameid And EntryRound(a) = round And EntryTurn(a) = turn Then
                If randomcode = -1 Or EntryCode(a) = randomcode Then qty += 1
            End If
        Next a
        Return qty
    End Function

End Class
