''' <summary>
''' A player. Only named by the welcome window so far; it holds nothing yet.
''' </summary>
<Serializable()> Public Class PlayerClass
End Class
