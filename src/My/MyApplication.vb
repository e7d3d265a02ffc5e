Namespace My

    ' The start: My.Application runs the program with Form1 as its main window.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WindowsApplication1.Form1
        End Sub

    End Class

End Namespace
