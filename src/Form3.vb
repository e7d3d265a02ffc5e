''' <summary>
''' A small modal dialog of the game window. Initialize takes the game data, the mode and two
''' values for it, and shows the dialog over the game window until it is closed.
''' </summary>
Public Class Form3
    Inherits Form

    Dim formref As Form1
    Dim Data As DataClass
    Dim game As GameClass
    Dim Mode As Integer
    Dim Value1 As Integer
    Dim Value2 As Integer
    Public InfoLabel As Label
    Public UnitListBox As ListBox
    Public OkButton As Button

    Public Sub New(ByVal tformref As Form1)
        MyBase.New()
        formref = tformref
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.Size = New Size(380, 320)
    End Sub

    ''' <summary>
    ''' tmode says what the dialog is for; tvalue1 and tvalue2 are the mode's values. Mode 41 is
    ''' asked from the map when order 43 ends on a hex (the map's selected hex, game.SelectX and
    ''' SelectY on EditObj.MapSelected): it reports that hex, with its name, landscape, owner and
    ''' location, and lists the units on it that the regime on turn can see. OK closes it.
    ''' </summary>
    Public Sub Initialize(ByVal tdata As DataClass, ByVal tmode As Integer, ByVal tvalue1 As Integer, ByVal tvalue2 As Integer, ByVal tgame As GameClass)
        Data = tdata
        Mode = tmode
        Value1 = tvalue1
        Value2 = tvalue2
        game = tgame
        Me.Text = tdata.Name
        InfoLabel = New Label
        InfoLabel.SetBounds(12, 12, 350, 76)
        Me.Controls.Add(InfoLabel)
        UnitListBox = New ListBox
        UnitListBox.SetBounds(12, 92, 350, 150)
        Me.Controls.Add(UnitListBox)
        If Mode = 41 Then ShowHex(game.SelectX, game.SelectY, game.EditObj.MapSelected)
        OkButton = New Button
        OkButton.Text = "OK"
        OkButton.DialogResult = Windows.Forms.DialogResult.OK
        OkButton.SetBounds(140, 250, 90, 28)
        Me.Controls.Add(OkButton)
        Me.AcceptButton = OkButton
        If IsNothing(formref) Then
            Me.ShowDialog()
        Else
            Me.ShowDialog(formref)
        End If
    End Sub

    Private Sub ShowHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        Dim s As String
        Dim unr As Integer

        If x < 0 Or y < 0 Then
            InfoLabel.Text = "No hex selected."
            Exit Sub
        End If
        Me.Text = "Hex (" & Trim(Str(x)) & "," & Trim(Str(y)) & ")"
        s = game.HandyFunctionsObj.GetHexName(x, y, map) & " (" & Trim(Str(x)) & "," & Trim(Str(y)) & ")" & vbCrLf
        s = s & "Landscape: " & Data.LandscapeTypeObj(Data.MapObj(map).HexObj(x, y).LandscapeType).Name & vbCrLf
        If Data.MapObj(map).HexObj(x, y).Regime > -1 Then
            s = s & "Owner: " & Data.RegimeObj(Data.MapObj(map).HexObj(x, y).Regime).Name & vbCrLf
        Else
            s = s & "Owner: none" & vbCrLf
        End If
        If Data.MapObj(map).HexObj(x, y).Location > -1 Then
            s = s & "Location: " & Data.LocObj(Data.MapObj(map).HexObj(x, y).Location).Name & " (" & Data.LocTypeObj(Data.LocObj(Data.MapObj(map).HexObj(x, y).Location).Type).Name & ")"
        Else
            s = s & "Location: none"
        End If
        InfoLabel.Text = s
        For i As Integer = 0 To Data.MapObj(map).HexObj(x, y).UnitCounter
            unr = Data.MapObj(map).HexObj(x, y).UnitList(i)
            If game.HandyFunctionsObj.CanWeSeeUnit(unr, Data.Turn) > 0 Then
                UnitListBox.Items.Add(Data.UnitObj(unr).Name)
            End If
        Next
    End Sub
End Class
