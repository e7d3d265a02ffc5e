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

    Public Sub New(ByVal tformref As Form1)
        MyBase.New()
        formref = tformref
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.Size = New Size(360, 160)
    End Sub

    ''' <summary>
    ''' tmode says what the dialog is for (41 is asked from the map when an order ends on a hex);
    ''' tvalue1 and tvalue2 are the mode's values.
    ''' </summary>
    Public Sub Initialize(ByVal tdata As DataClass, ByVal tmode As Integer, ByVal tvalue1 As Integer, ByVal tvalue2 As Integer, ByVal tgame As GameClass)
        Data = tdata
        Mode = tmode
        Value1 = tvalue1
        Value2 = tvalue2
        game = tgame
        Me.Text = tdata.Name
        Dim lbl As New Label
        lbl.Text = "Mode " & Trim(Str(tmode)) & ": " & Trim(Str(tvalue1)) & ", " & Trim(Str(tvalue2))
        lbl.SetBounds(12, 12, 320, 40)
        Me.Controls.Add(lbl)
        Dim ok As New Button
        ok.Text = "OK"
        ok.DialogResult = Windows.Forms.DialogResult.OK
        ok.SetBounds(130, 70, 90, 28)
        Me.Controls.Add(ok)
        Me.AcceptButton = ok
        If IsNothing(formref) Then
            Me.ShowDialog()
        Else
            Me.ShowDialog(formref)
        End If
    End Sub
End Class
