''' <summary>
''' One step of a regime's history replay (RegimeClass.HistoryStep): the hex it happened on, who
''' held it and with what, and for attacks the directions (AttackDirection, 0 to 5) and the losses
''' (LossCounter is the highest used index, -1 when there are none).
''' </summary>
<Serializable()> Public Class HistoryStepClass

    Public StepNr As Integer
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public Regime As Integer
    Public Ownership As Integer
    Public Force As Integer
    Public Depth As Integer
    Public His As Integer
    Public SFType As Integer
    Public InfoString As String

    Public AttackOtherType As Integer           '-1 if the step is no attack
    Public AttackDirection(5) As Integer

    Public LossCounter As Integer
    Public LossSFType(0) As Integer
    Public LossOK(0) As Integer
    Public LossDEAD(0) As Integer
    Public LossAttacker(0) As Integer
    Public LossAttReg As Integer
    Public LossDefReg As Integer
    Public LossRegimeWin As Integer

    Public Sub New(ByVal hardcoded As Integer)
        InfoString = ""
        Force = -1
        His = -1
        SFType = -1
        AttackOtherType = -1
        LossCounter = -1
        LossAttReg = -1
        LossDefReg = -1
        LossRegimeWin = -1
    End Sub

End Class
