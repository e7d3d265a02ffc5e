Partial Public Class ProcessingClass

    ''' <summary>
    ''' Writes the lines AddPLog gathered (plog 0 to plogcounter) to logs/filename.txt in the
    ''' program folder, replacing an older file of that name.
    ''' </summary>
    Public Sub WritePLog(ByVal filename As String)
        System.IO.Directory.CreateDirectory(game.AppPath & "logs")
        Dim sw As New System.IO.StreamWriter(game.AppPath & "logs/" & filename & ".txt", False)
        For i As Integer = 0 To plogcounter
            sw.WriteLine(plog(i))
        Next i
        sw.Close()
    End Sub

End Class
