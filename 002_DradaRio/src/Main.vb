''' <summary>
''' The program's globals, its enums and the notification helpers the forms share.
''' </summary>
Module Main

    Public Enum NotificationType
        NewChat
        Callback
        OpToOp
        Ticket
        Announcement
        Response
        NewVisitor
        DuplicateLogin
    End Enum

    Public Enum LinkType
        DradaRio
        Other
    End Enum

    Public Enum AlertWav
        Space
        Bells
    End Enum

    ' In the order of the cboAlertType items.
    Public Enum AlertType
        Sound = 0
        Voice = 1
        VisualOnly = 2
    End Enum

    Public gUserName As String = ""
    Public gPassword As String = ""
    Public gURL As String = ""
    Public gLabelText As String = ""
    Public gLinkText As String = ""
    Public gPokeINURL As String = ""
    Public gVer As String = ""
    Public gCompanyName As String = ""
    Public gProxyIP1 As String = ""
    Public gProxyIP2 As String = ""
    Public gProxyIP3 As String = ""
    Public gProxyIP4 As String = ""
    Public gProxyUserName As String = ""
    Public gProxyPassword As String = ""
    Public gProxyDomain As String = ""
    Public gProxyPort As Integer = 0
    Public gUseDefaultProxy As Integer = -1
    Public gOperatorID As Integer = 0
    ' Flags are stored as CInt(Boolean): -1 on, 0 off.
    Public gShowStats As Integer = 0
    Public gNewVisitorAlert As Integer = 0
    Public gNewTicketAlert As Integer = -1
    Public gAutoOnline As Integer = -1
    Public gLogOffOnLock As Integer = -1
    Public gSpeechSpeaker As Integer = 0
    Public iLogOFFTime As Integer = 30
    Public gHour As Integer = -1
    Public gVisitors, gPageViews, gChatSessions, gCalls, gTickets As Integer
    Public gVisitorsHour, gPageViewsHour, gChatSessionsHour, gCallsHour, gTicketsHour As Integer
    Public bLoggedIN As Boolean = False
    Public bOnline As Boolean = False
    Public bRememberME As Boolean = False
    Public bSpeechAvailable As Boolean = False
    Public gStartTime As Date = Now
    Public gLastVisitorGUID As Double = 0
    Public gClientID As Double = 0
    Public oVoice As SpeechLib.SpVoice
    Public gLinkType As LinkType = LinkType.DradaRio
    Public gAlertWav As AlertWav = AlertWav.Space
    Public gAlertType As AlertType = AlertType.Sound
    Public gOSInfo As String = ""
    Private oSound As Sound

    ''' <summary>
    ''' Shows the pop-up for gLinkText / gLabelText in the colour of its type, with its sound.
    ''' </summary>
    Public Sub Notify(ByVal n As NotificationType)
        Dim popup As New NotifyWindow(gLinkText, gLabelText)
        AddHandler popup.TitleClicked, AddressOf titleClick
        AddHandler popup.TextClicked, AddressOf textClick
        popup.SetDimensions(296, 140)
        Select Case n
            Case NotificationType.NewChat
                popup.backColor = Color.Red
            Case NotificationType.Ticket
                popup.backColor = Color.Orange
            Case NotificationType.Callback
                popup.backColor = Color.SkyBlue
            Case Else
                popup.backColor = Color.SlateGray
        End Select
        popup.WaitTime = 6000
        NotifySound()
        popup.Notify()
    End Sub

    ''' <summary>
    ''' Plays gAlertWav, or speaks the alert text, as the alert type says.
    ''' </summary>
    Public Sub NotifySound()
        Select Case gAlertType
            Case AlertType.Sound
                If oSound Is Nothing Then oSound = New Sound
                oSound.PlayWaveResource(gAlertWav.ToString().ToLower() & ".wav")
            Case AlertType.Voice
                Speak(gLinkText & ". " & gLabelText, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
        End Select
    End Sub

    Public Sub titleClick(ByVal sender As Object, ByVal e As EventArgs)
        OpenAlertUrl()
    End Sub

    Public Sub textClick(ByVal sender As Object, ByVal e As EventArgs)
        OpenAlertUrl()
    End Sub

    Private Sub OpenAlertUrl()
        If gURL = "" Then Exit Sub
        If gLinkType = LinkType.DradaRio Then
            IENavigate(gURL)
        Else
            LaunchBrowseWindow(gURL, "")
        End If
    End Sub

    Public Function IsConnectionAvailable() As Boolean
        Return My.Computer.Network.IsAvailable
    End Function

    ''' <summary>
    ''' Puts the form at the bottom-right corner of the primary screen, over the tray.
    ''' </summary>
    Public Sub AlignOverTray(ByVal frm As Form)
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        frm.Location = New Point(area.Right - frm.Width, area.Bottom - frm.Height)
    End Sub

    Public Function GetEmbeddedIcon(ByVal name As String) As Icon
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Using stream As System.IO.Stream = asm.GetManifestResourceStream(asm.GetName().Name & "." & name)
            Return New Icon(stream)
        End Using
    End Function

    Public Sub GetOSInfo()
        gOSInfo = Environment.OSVersion.VersionString
    End Sub

    Public Sub Speak(ByVal text As String, ByVal flags As SpeechLib.SpeechVoiceSpeakFlags)
        If bSpeechAvailable AndAlso Not oVoice Is Nothing Then oVoice.Speak(text, flags)
    End Sub

End Module
