''' <summary>
''' An action card. Playing it costs PPCost political points (and HisVarCostQty of the historical
''' variable HisVarCostType of a commander when that is not -1) and runs ExecuteEvent; the card is
''' offered only when PreExecuteEvent (if any) allows it. -1 means none for the event, picture,
''' area slot and cost fields.
''' </summary>
<Serializable()> Public Class ActionCardClass

    Public Title As String
    Public Text As String
    Public MouseOver As String
    Public PPCost As Integer
    Public ExecuteEvent As Integer
    Public PreExecuteEvent As Integer
    Public EventPicNr As Integer
    Public Nato As Integer
    Public ColorScheme As Integer
    Public HisVarCostType As Integer
    Public HisVarCostQty As Integer
    Public AreaSlot As Integer
    Public AreaValue As Integer
    Public UnitSelect As Boolean
    Public AILabel As Integer
    Public TempVar0 As Integer
    Public TempVar1 As Integer

    Public Sub New()
        Title = "New Card"
        Text = ""
        MouseOver = ""
        ExecuteEvent = -1
        PreExecuteEvent = -1
        EventPicNr = -1
        Nato = -1
        HisVarCostType = -1
        AreaSlot = -1
        AreaValue = -1
    End Sub

    ''' <summary>
    ''' All fields are values or strings, so a shallow copy shares nothing that can change.
    ''' </summary>
    Public Function Clone() As ActionCardClass
        Return CType(Me.MemberwiseClone(), ActionCardClass)
    End Function

End Class
