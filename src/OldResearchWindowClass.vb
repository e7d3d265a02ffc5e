''' <summary>
''' The research window of SFScreenClass and of the play screen (code 38). SFScreenClass gives 0
''' for tCampaignMode when a campaign room is set; every other caller leaves it at -1.
''' </summary>
Public Class OldResearchWindowClass
    Inherits WindowClass
    Dim CampaignMode As Integer

    Public Sub New(ByRef tGame As GameClass, Optional ByVal tCampaignMode As Integer = -1)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2, False, 0, True, "", True, Nothing, -1, -1, False)
        CampaignMode = tCampaignMode
    End Sub
End Class
