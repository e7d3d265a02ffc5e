Imports System.IO
Imports System.Media

''' <summary>
''' Sound effects, event sounds and background music, played through the framework's
''' SoundPlayer. Effects and event sounds play when SoundOn is set, the background music when
''' IntroSoundOn is set. A sound whose file is missing, or that the machine cannot play (no sound
''' device, a format SoundPlayer does not read), is left out without a word: the game goes on
''' silently.
''' </summary>
Public Module SoundMod
    ''' <summary>
    ''' The last background track asked for, so that it can start again when music is switched
    ''' back on.
    ''' </summary>
    Public LastSong As String
    Dim WavePlayer As SoundPlayer
    Dim EventWavePlayer As SoundPlayer
    Dim BackgroundPlayer As SoundPlayer

    Public Sub InitSound(ByVal tformref As Form1)
        LastSong = ""
    End Sub

    ''' <summary>
    ''' Stops every sound, as the program ends.
    ''' </summary>
    Public Sub EndSound()
        StopWave()
        STopEventWave()
        StopEventBackground()
    End Sub

    ''' <summary>
    ''' Plays a sound effect once, or over and over with looping.
    ''' </summary>
    Public Sub PlayAWave(ByVal filename As String, ByVal teditobj As EditClass, ByVal looping As Boolean)
        If teditobj.SoundOn = False Then Exit Sub
        StopWave()
        WavePlayer = PlayFile(filename, looping)
    End Sub

    Public Sub StopWave()
        StopPlayer(WavePlayer)
        WavePlayer = Nothing
    End Sub

    ''' <summary>
    ''' Plays the sound of an event or message once.
    ''' </summary>
    Public Sub PlayEventWave(ByVal filename As String, ByVal teditobj As EditClass)
        If teditobj.SoundOn = False Then Exit Sub
        STopEventWave()
        EventWavePlayer = PlayFile(filename, False)
    End Sub

    Public Sub STopEventWave()
        StopPlayer(EventWavePlayer)
        EventWavePlayer = Nothing
    End Sub

    ''' <summary>
    ''' Starts a background track in a loop in place of the one playing, and remembers it as
    ''' LastSong.
    ''' </summary>
    Public Sub PlayEventBackground(ByVal filename As String, ByVal teditobj As EditClass)
        LastSong = filename
        If teditobj.IntroSoundOn = False Then Exit Sub
        StopEventBackground()
        BackgroundPlayer = PlayFile(filename, True)
    End Sub

    Public Sub StopEventBackground()
        StopPlayer(BackgroundPlayer)
        BackgroundPlayer = Nothing
    End Sub

    ''' <summary>
    ''' Starts LastSong again, if there is one, after the music was switched back on.
    ''' </summary>
    Public Sub RestartLastBackground(ByVal teditobj As EditClass)
        If Len(LastSong) = 0 Then Exit Sub
        PlayEventBackground(LastSong, teditobj)
    End Sub

    Private Function PlayFile(ByVal filename As String, ByVal looping As Boolean) As SoundPlayer
        Dim player As SoundPlayer
        If Not File.Exists(filename) Then Return Nothing
        Try
            player = New SoundPlayer(filename)
            If looping Then
                player.PlayLooping()
            Else
                player.Play()
            End If
            Return player
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub StopPlayer(ByVal player As SoundPlayer)
        If IsNothing(player) Then Exit Sub
        Try
            player.Stop()
            player.Dispose()
        Catch ex As Exception
        End Try
    End Sub
End Module
