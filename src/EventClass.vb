Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' An event: a list of commands run by EventRelatedClass when its CheckMode comes up (unless it is
''' Blocked, and only in its Category when RuleVar(815) names one). CommandCounter is the highest
''' used index, -1 when there are no commands.
''' </summary>
<Serializable()> Public Class EventClass

    Public Name As String
    Public CheckMode As Integer
    Public Category As Single
    Public Blocked As Boolean
    Public CommandCounter As Integer
    Public CommandList(0) As CommandClass

    Public Sub New(ByVal hardcoded As Integer)
        Name = "New Event"
        CheckMode = 0
        Category = 0
        Blocked = False
        CommandCounter = -1
    End Sub

    ''' <summary>
    ''' A deep copy: the commands are copied too.
    ''' </summary>
    Public Function Clone() As EventClass
        Dim bin As New BinaryFormatter()
        Dim stream As New System.IO.MemoryStream
        bin.Serialize(stream, Me)
        stream.Position = 0
        Return CType(bin.Deserialize(stream), EventClass)
    End Function

End Class
