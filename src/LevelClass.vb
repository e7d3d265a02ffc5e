''' <summary>
''' A level of a campaign. Only named by the welcome window so far; it holds nothing yet.
''' </summary>
<Serializable()> Public Class LevelClass
End Class
