' Holds an order's outcome: success flag, error text, integer data, coordinates, and battle fields
' defaulting to -1.
Imports System


Imports Microsoft.VisualBasic

Public Class OrderResult
    Public OK As Boolean
    Public ErrorString As String
    Public Data As Integer
    Public CList As New CoordList
    Public BattleUnit As Integer = -1
    Public BattleX As Integer = -1
    Public BattleY As Integer = -1
    Public BattleMap As Integer
End Class
