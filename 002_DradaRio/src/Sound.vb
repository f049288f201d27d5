''' <summary>
''' Plays WAV files embedded as manifest resources in the executing assembly. playWav plays the
''' fixed notification sound through a new player each time it is called. PlayWaveResource reuses
''' the shared player instead: it hands over the stream and starts an asynchronous load, and the
''' LoadCompleted handler attached in the constructor plays the sound once loading finishes. The
''' constructor must attach that handler before PlayWaveResource is first called.
''' </summary>
Public Class Sound

    Private oPlayer As Media.SoundPlayer
    Private bEnabled As Boolean

    Public Sub New()
        ' The flag stays False until a load has completed.
        EnablePlaybackControls(False)
        InitializeSound()

    End Sub

    Private Sub EnablePlaybackControls(ByVal Value As Boolean)
        bEnabled = Value
    End Sub

    Private Sub InitializeSound()
        oPlayer = New System.Media.SoundPlayer
        AddHandler oPlayer.LoadCompleted, AddressOf player_LoadCompleted

    End Sub

    ''' <summary>
    ''' Raised after oPlayer.LoadAsync finishes, so playback starts only once the stream is fully
    ''' loaded.
    ''' </summary>
    Private Sub player_LoadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        EnablePlaybackControls(True)

        oPlayer.Play()
    End Sub

    Public Sub playWav()
        Dim asm As System.Reflection.Assembly
        Dim sndPlayer As System.Media.SoundPlayer
        Dim wavStream As System.IO.Stream
        Dim strNamespace As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
        asm = System.Reflection.Assembly.GetExecutingAssembly()
        ' Resource names are the assembly name plus the file name; for an assembly named App the
        ' lookup is "App.notification.wav".
        wavStream = asm.GetManifestResourceStream(strNamespace & ".notification.wav")
        sndPlayer = New System.Media.SoundPlayer(wavStream)
        sndPlayer.Play()
    End Sub
    Public Sub PlayWaveResource(ByVal wav As String)
        Try
            Dim strStream As System.IO.Stream
            Dim strNamespace As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
            strStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(strNamespace & "." & wav)
            ' An unknown resource name yields Nothing, so a missing sound is skipped without
            ' logging.
            If strStream Is Nothing Then Return
            oPlayer.Stream = strStream
            ' LoadAsync returns at once; player_LoadCompleted calls Play later.
            oPlayer.LoadAsync()
            strStream = Nothing
        Catch ex As Exception
            Dim sForm As String = ex.Source.ToString & " | Sound.PlayWaveResource"
            WebService.LogError("Alerter", ex.ToString, ex.Message, sForm)
        End Try


    End Sub
End Class
