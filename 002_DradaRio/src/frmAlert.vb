' Runs a tray alert client. On load it picks a folder for an XML settings file, loads saved
' credentials and alert options into the form and into shared globals, fills the voice list from
' the installed speech voices, and can log in at once. Logging in validates the account, then
' opens a push connection; once that connection is up, its handler sends the operator's alert
' choices to the server. Two timers keep state in step: one logs out after idle time and pings a
' host to retry login, and the other matches the tray icon to the operator's web status.
' EstablishSettings must run before GetSettings and btnOk_Click, because both use the path it
' sets.
Imports System.Threading
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Imports IxriLin.Comet

Public Class frmAlert

    ''' <summary>
    ''' Full path of the settings file, set by EstablishSettings. It stays empty when no candidate
    ''' folder passed the access check, and both GetSettings and btnOk_Click read and write through
    ''' it.
    ''' </summary>
    Private ConfigPathname As String = ""
    ''' <summary>
    ''' Time of the last successful LogIn. mainTimer_Tick counts minutes from it to decide when to
    ''' ping and when to give up and log out.
    ''' </summary>
    Friend dUptimeLastTime As Date = Now
    Private ConfigDirname As String = ""
    ''' <summary>
    ''' Rebuilt by PokeItIn on every connection attempt and handed to the new client together with
    ''' this form.
    ''' </summary>
    Private localProxy As CometProxy
    ''' <summary>
    ''' Reset to Date.MinValue on each successful login and on every logout.
    ''' </summary>
    Private timeReconnectStart As Date = Date.MinValue
    ''' <summary>
    ''' Raises the lock and unlock events that session_StateChanged handles. frmAlert_Load attaches
    ''' that handler as its last step.
    ''' </summary>
    Private _session As WindowsSession
    ''' <summary>
    ''' Allows one asynchronous ping at a time. mainTimer_Tick sets it. PingResult clears it when
    ''' the ping completes, and the tick's Finally block clears it when the ping never started.
    ''' </summary>
    Private bTryingToConnect As Boolean = False

    ''' <summary>
    ''' SwitchIcon tests only for LoggedOFF, so any other value shows the online icon and text.
    ''' </summary>
    Friend Enum IconType
        LoggedON = 1
        LoggedOFF = 2
    End Enum

    ''' <summary>
    ''' Places the form at the bottom right of the primary screen's working area, which excludes the
    ''' taskbar. It subtracts the form size from the area's width and height: a 300 by 400 form on a
    ''' 1920 by 1040 area lands at (1620, 640). The listener timeout is set here, before any push
    ''' client is created.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim screenRect As Rectangle = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point((screenRect.Width - Me.Width), (screenRect.Height - Me.Height))
        Me._session = New WindowsSession()
        CometSettings.ListenerTimeout = 6000
    End Sub

    ''' <summary>
    ''' Builds a permission set that holds only write access to the path. It then checks whether
    ''' that set lies within the permissions granted to the current application domain. This is a
    ''' check against the code-access grant, not against the folder's access list, and it never
    ''' touches the disk.
    ''' </summary>
    Private Function HasWriteAccess(ByVal sPath As String) As Boolean


        Dim sFolderPath As String = sPath
        Dim hasPermission As Boolean

        Dim fio As New PermissionSet(PermissionState.None)
        Dim fip As New FileIOPermission _
        (FileIOPermissionAccess.Write, sFolderPath)

        ' Add access to Fio
        fio.AddPermission(fip)

        If fio.IsSubsetOf(AppDomain.CurrentDomain.PermissionSet) Then
            hasPermission = True

        Else
            hasPermission = False
        End If

        Return hasPermission
    End Function

    ''' <summary>
    ''' Tries roaming application data first, then local application data, then the Documents
    ''' folder. The first one that passes HasWriteAccess gets a subfolder for the settings file. Any
    ''' exception leaves the folder name empty. The folder itself is not created here; btnOk_Click
    ''' creates it when it saves.
    ''' </summary>
    Private Sub EstablishSettings()
        Try
            If HasWriteAccess(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)) Then
                ConfigDirname = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & "DradaRio\"
            Else
                If HasWriteAccess(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)) Then
                    ConfigDirname = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & "DradaRio\"
                ElseIf HasWriteAccess(Environment.GetFolderPath(Environment.SpecialFolder.Personal)) Then
                    ConfigDirname = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\" & "DradaRio\"
                Else
                    ConfigDirname = ""
                End If
            End If
        Catch ex As Exception
            ConfigDirname = ""
        Finally
            ' Every branch that succeeds yields a path ending in "\DradaRio\", so a length over 1
            ' means a folder was chosen. Otherwise ConfigPathname stays empty.
            If ConfigDirname.Trim.Length > 1 Then ConfigPathname = ConfigDirname & "welberio.Settings"
        End Try

    End Sub

    ''' <summary>
    ''' The tooltip text set here is compared in extraTimer_Tick. Keep the "DradaRio (user) -
    ''' Online/Offline" format identical in both places.
    ''' </summary>
    Friend Sub SwitchIcon(ByVal iIconType As IconType)

        Try

            ' Only LoggedOFF selects the grey icon; every other value selects the green one.
            If iIconType = IconType.LoggedOFF Then
                nfiAlert.Icon = GetEmbeddedIcon("welberio_grey.ico")
                nfiAlert.Text = "DradaRio (" & gUserName & ") - Offline"
            Else
                nfiAlert.Icon = GetEmbeddedIcon("welberio_green.ico")
                nfiAlert.Text = "DradaRio (" & gUserName & ") - Online"
            End If

            ' The browser window takes the tray icon, so both show the same state. Errors are
            ' logged rather than raised, so LogIn and LogOut carry on even if loading an icon
            ' fails.
            frmWebBrowser.Icon = nfiAlert.Icon

        Catch ex As Exception
            Dim strErrorSource As String = ex.Source.ToString & " | frmAlert.SwitchIcon"
            Call LogError("Alerter", ex.ToString, ex.Message, strErrorSource)
        End Try

    End Sub

    ''' <summary>
    ''' Restores the window and sets its fixed size of 326 by 398 before AlignOverTray runs, so the
    ''' alignment works with the final size.
    ''' </summary>
    Public Sub ShowMe()
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        Me.Width = 326
        Me.Height = 398
        AlignOverTray(Me)
        Me.Show()
    End Sub

    Private Sub mnuSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSettings.Click
        ShowMe()
    End Sub

    ''' <summary>
    ''' Calls LogIn only when there is no client or the client is not connected, so an online
    ''' operator does not get a second connection. Passing True sends the init flag on to
    ''' getProperties1.
    ''' </summary>
    Private Sub mnuOnline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOnline.Click
        If (Not Me.clientComet Is Nothing) Then
            If (Not Me.clientComet.IsConnected) Then
                Call LogIn(True)
            End If
        Else
            Call LogIn(True)
        End If
    End Sub

    Private Sub mnuOffline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOffline.Click
        Call LogOut()
    End Sub

    ''' <summary>
    ''' LogOut runs first, so the server is told and the connection is closed. The tray icon is then
    ''' hidden so it does not linger, and End stops the process without raising further form events.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Call LogOut()
        nfiAlert.Visible = False
        End
    End Sub

    ''' <summary>
    ''' Applies the first row of the settings file to both the controls and the matching globals.
    ''' Each column is applied only when it is not null, and some columns have defaults. When the
    ''' file is missing, it sets a 30-minute idle logout, the first voice and the Sound alert type.
    ''' The dataset is disposed in Finally whether or not the read succeeded.
    ''' </summary>
    Private Sub GetSettings()

        Dim strSource As String
        Dim dsxSettings As Settings = New Settings

        Try
            If New System.IO.FileInfo(ConfigPathname).Exists Then

                'File exists
                dsxSettings.ReadXml(ConfigPathname, XmlReadMode.IgnoreSchema)
                ' Only row 0 is used. A file with no rows leaves the controls and globals as they
                ' were.
                If dsxSettings.Main.Rows.Count > 0 Then
                    Dim drSettingsMain As Settings.MainRow
                    drSettingsMain = dsxSettings.Main.Rows(0)

                    If Not drSettingsMain.IsUsernameNull Then
                        ' The credentials are stored encrypted. They are decrypted with the same
                        ' key argument that EncryptText receives in btnOk_Click.
                        txtUsername.Text = DecryptText(drSettingsMain.Username.ToString, "Alerter")
                        gUserName = txtUsername.Text
                    End If

                    If Not drSettingsMain.IsPasswordNull Then
                        txtPassword.Text = DecryptText(drSettingsMain.Password.ToString, "Alerter")
                        gPassword = txtPassword.Text
                    End If
                    If Not drSettingsMain.IsLogOFFTimeNull Then
                        ' A stored "-1" is shown as "never". iLogOFFTime then takes the text if it
                        ' is numeric, or -1 otherwise. A stored "15" gives 15 minutes; a stored
                        ' "-1" gives "never" and then -1, which mainTimer_Tick treats as no idle
                        ' logout.
                        cmbLogOFFTime.Text = IIf(drSettingsMain.LogOFFTime = "-1", "never", drSettingsMain.LogOFFTime)
                        iLogOFFTime = IIf(IsNumeric(cmbLogOFFTime.Text), cmbLogOFFTime.Text, -1)
                    Else
                        cmbLogOFFTime.Text = 30
                        iLogOFFTime = 30
                    End If
                    If Not drSettingsMain.IsRememberMENull Then
                        chkRememberMeHere.Checked = drSettingsMain.RememberME
                        bRememberME = drSettingsMain.RememberME
                    End If

                    'alert
                    If Not drSettingsMain.IsProxyUsernameNull Then gProxyUserName = drSettingsMain.ProxyUserName
                    If Not drSettingsMain.IsProxyPasswordNull Then gProxyPassword = drSettingsMain.ProxyPassword
                    If Not drSettingsMain.IsProxyDomainNull Then gProxyDomain = drSettingsMain.ProxyDomain
                    If Not drSettingsMain.IsUseDefaultProxyNull Then gUseDefaultProxy = drSettingsMain.UseDefaultproxy
                    If Not drSettingsMain.IsProxyPortNull Then gProxyPort = drSettingsMain.ProxyPort
                    If Not drSettingsMain.IsProxyIP1Null Then gProxyIP1 = drSettingsMain.ProxyIP1
                    If Not drSettingsMain.IsProxyIP2Null Then gProxyIP2 = drSettingsMain.ProxyIP2
                    If Not drSettingsMain.IsProxyIP3Null Then gProxyIP3 = drSettingsMain.ProxyIP3
                    If Not drSettingsMain.IsProxyIP4Null Then gProxyIP4 = drSettingsMain.ProxyIP4

                    'speech
                    If Not drSettingsMain.IsSpeechSpeakerNull AndAlso cboVOX.Items.Count > 0 Then
                        cboVOX.SelectedIndex = drSettingsMain.SpeechSpeaker
                        gSpeechSpeaker = drSettingsMain.SpeechSpeaker
                    ElseIf cboVOX.Items.Count > 0 Then
                        cboVOX.SelectedIndex = 0
                        gSpeechSpeaker = 1
                    Else
                        gSpeechSpeaker = 0
                    End If
                    ' A saved Voice alert type makes the voice list visible. frmAlert_Load sets
                    ' the visibility again after this from the selected item's text.
                    If Not drSettingsMain.IsAlertTypeNull Then
                        cboAlertType.SelectedIndex = drSettingsMain.AlertType
                        gAlertType = drSettingsMain.AlertType
                        If gAlertType = Main.AlertType.Voice Then
                            cboVOX.Visible = True
                        End If
                    Else
                        cboAlertType.SelectedIndex = 0
                        gAlertType = AlertType.Sound
                    End If
                    ' The flags are stored as integers, and CBool turns any nonzero value into a
                    ' checked box.
                    If Not drSettingsMain.IsShowStatsNull Then
                        chkStats.Checked = CBool(drSettingsMain.ShowStats)
                        gShowStats = drSettingsMain.ShowStats
                    Else
                        chkStats.Checked = False
                        gShowStats = Nothing
                    End If

                    If Not drSettingsMain.IsNewVisitorAlertNull Then
                        chkNewVisitorAlert.Checked = CBool(drSettingsMain.NewVisitorAlert)
                        gNewVisitorAlert = drSettingsMain.NewVisitorAlert
                    Else
                        chkNewVisitorAlert.Checked = False
                        gNewVisitorAlert = Nothing
                    End If

                    If Not drSettingsMain.IsNewTicketAlertNull Then
                        chkTicketEvents.Checked = CBool(drSettingsMain.NewTicketAlert)
                        gNewTicketAlert = drSettingsMain.NewTicketAlert
                    Else
                        ' Missing ticket, auto-online and lock values default to on. They are
                        ' stored as -1, which is what CInt(True) gives in btnOk_Click, so both
                        ' sources agree.
                        chkTicketEvents.Checked = True
                        gNewTicketAlert = -1
                    End If
                    If Not drSettingsMain.IsAutoOnlineNull Then
                        chkAutoOnline.Checked = CBool(drSettingsMain.AutoOnline)
                        gAutoOnline = drSettingsMain.AutoOnline
                    Else
                        chkAutoOnline.Checked = True
                        gAutoOnline = -1
                    End If

                    If Not drSettingsMain.IsLogOffOnLockNull Then
                        chkOfflineOnLock.Checked = CBool(drSettingsMain.LogOffOnLock)
                        gLogOffOnLock = drSettingsMain.LogOffOnLock
                    Else
                        chkOfflineOnLock.Checked = True
                        gLogOffOnLock = -1
                    End If
                End If
            Else
                'doesn't exist yet
                cmbLogOFFTime.Text = 30
                ' When no voices are installed, the voice label and list are hidden and the
                ' speaker index stays 0.
                iLogOFFTime = 30
                If cboVOX.Items.Count > 0 Then
                    cboVOX.SelectedIndex = 0
                    gSpeechSpeaker = 0
                Else
                    'no VOXs
                    lblVoice.Visible = False
                    cboVOX.Visible = False
                    gSpeechSpeaker = 0

                End If
                cboAlertType.Text = "Sound"
                gAlertType = AlertType.Sound
            End If

        Catch ex As Exception
            strSource = ex.Source.ToString & " | frmAlert.GetSettings"
            Call LogError("Alerter", ex.ToString, ex.Message, strSource)

        Finally
            If Not dsxSettings Is Nothing Then
                dsxSettings.Dispose()
                dsxSettings = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Any close of the form logs out, so the server sees the operator go offline and the push
    ''' connection is closed.
    ''' </summary>
    Private Sub frmAlert_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        LogOut()
    End Sub

    ''' <summary>
    ''' The order of steps matters. EstablishSettings sets the path before GetSettings reads it. The
    ''' voice list is filled before GetSettings, which selects an index in it. The session handler
    ''' is attached only after the optional auto-login.
    ''' </summary>
    Private Sub frmAlert_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            EstablishSettings()

            Me.nfiAlert.Visible = True
            Me.lblVersion.Text = System.Windows.Forms.Application.ProductVersion

            evlatroToolTip.SetToolTip(chkNewVisitorAlert, "A notification triggered upon the arrival of a visitor " & vbCrLf & "who hasn’t visited your site in the last 24 hours")
            evlatroToolTip.SetToolTip(chkStats, "Hourly stats broadcast will read real-time statistics for your account every hour " & vbCrLf & " (Visitors, Chat Sessions, Callback Requests, etc.)")
            evlatroToolTip.SetToolTip(chkTicketEvents, "A notification triggered upon the submission or  " & vbCrLf & "assignment of a new support ticket")
            evlatroToolTip.SetToolTip(lblIdleLogout, "If your computer keyboard and mouse are not used " & vbCrLf & "for the amount of minutes defined in this setting" & vbCrLf & "your status will be automatically set to [offline]")
            evlatroToolTip.SetToolTip(chkAutoOnline, "Automatically set your status to [Online] " & vbCrLf & "when Windows starts or unlocks")
            evlatroToolTip.SetToolTip(chkRememberMeHere, "Will remember your credentials " & vbCrLf & "on this computer")
            evlatroToolTip.SetToolTip(chkOfflineOnLock, "Automatically set your status to [Offline] when Windows locks")

            GetOSInfo()
            gLastVisitorGUID = 0
            gAlertWav = AlertWav.Space

            ' The SAPI voice is created late-bound from its ProgId and is kept in oVoice for reuse.
            If oVoice Is Nothing Then
                oVoice = CType(CreateObject("SAPI.SpVoice"), SpeechLib.SpVoice)
            End If

            ' Each installed voice adds its description as one list item, in the order GetVoices
            ' returns them. The saved SpeechSpeaker index refers to this order.
            For Each objToken As SpeechLib.ISpeechObjectToken In oVoice.GetVoices("", "")
                Dim strName As String = objToken.GetDescription(0)
                cboVOX.Items.Add(strName)
            Next

            ' Records whether any speech voice exists at all, from how many voices were listed.
            If cboVOX.Items.Count <= 0 Then
                bSpeechAvailable = False
            Else
                bSpeechAvailable = True
            End If

            Call GetSettings()

            ' VB's + binds tighter than &, so each side reduces to the global concatenated with an
            ' empty string. The form opens with the create-account link only when both the
            ' username and the password are empty. Trim applies only to the empty literal, so a
            ' username of spaces does not count as empty.
            If gUserName + "" & "".ToString.Trim = "" And gPassword + "" + "".ToString.Trim = "" Then
                ShowMe()
                lnkCreateAccount.Visible = True
                lnkClearCache.Visible = False
            Else
                lnkCreateAccount.Visible = False
                lnkClearCache.Visible = True
            End If
            If cboAlertType.SelectedItem.ToString = "Voice" Then
                lblVoice.Visible = True
                cboVOX.Visible = True
            Else
                lblVoice.Visible = False
                cboVOX.Visible = False
            End If

            ' Logs in automatically when auto-online is checked. On failure the icon shows
            ' offline; on success the form is hidden and the cache link replaces the
            ' create-account link.
            If chkAutoOnline.Checked Then
                If Not LogIn(False) Then
                    SwitchIcon(IconType.LoggedOFF)
                Else
                    lnkCreateAccount.Visible = False
                    lnkClearCache.Visible = True
                    Me.Hide()
                End If
            End If


            gHour = -1

            ' Attached after the auto-login, so lock and unlock events only take effect once
            ' loading has finished.
            AddHandler _session.StateChanged, AddressOf session_StateChanged

        Catch ex As Exception
            Dim strErrorSource As String = ex.Source.ToString & " | frmAlert_Load"
            Call LogError("Alerter", ex.ToString, ex.Message, strErrorSource)
        End Try

    End Sub
    ''' <summary>
    ''' Compares the switch reason by its name. On unlock it logs in only if offline and auto-online
    ''' is nonzero; on lock it logs out if the lock option is nonzero. On Error Resume Next keeps
    ''' any failure from going back to the event source.
    ''' </summary>
    Private Sub session_StateChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionSwitchEventArgs)
        On Error Resume Next

        Select Case e.Reason.ToString
            Case "SessionUnlock"
                If Not bOnline Then
                    If gAutoOnline <> 0 Then
                        LogIn()
                    End If
                End If
            Case "SessionLock"
                If gLogOffOnLock <> 0 Then
                    LogOut()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' ValidateLogin fills iLoginStatus. On success, getProperties1 runs and then PokeItIn
    ''' connects, but only when the push URL is not empty. With an empty URL, the function returns
    ''' its default of False and changes no state. A successful connection enables the main timer
    ''' and resets dUptimeLastTime, which restarts the ping countdown. Exceptions are logged, and
    ''' the result is then False.
    ''' </summary>
    Public Function LogIn(Optional ByVal bInit As Boolean = False) As Boolean
        Dim iLoginStatus As Integer

        Try

            If ValidateLogin(iLoginStatus) Then

                Call getProperties1(bInit)

                If gPokeINURL <> "" Then
                    If PokeItIn() Then
                        'successful login
                        SwitchIcon(IconType.LoggedON)
                        LogIn = True
                        bOnline = True
                        lblMessage.Text = ""
                        mainTimer.Enabled = True

                        timeReconnectStart = Date.MinValue
                        dUptimeLastTime = Now
                    Else
                        LogIn = False
                        bOnline = False
                        mainTimer.Enabled = False
                        SwitchIcon(IconType.LoggedOFF)
                    End If
                End If

            Else
                bOnline = False
                Me.mainTimer.Enabled = False

                ' Codes -1 and -2 both raise a notification and log out. Code 1 only shows the
                ' form, while 2 and 4 show a message as well. Any other code only leaves the
                ' operator offline with the timer stopped.
                Select Case iLoginStatus
                    Case -1
                        'account disabled
                        gLinkType = LinkType.DradaRio
                        gAlertWav = AlertWav.Space
                        Call Notify(NotificationType.NewChat)
                        LogOut()
                    Case -2
                        gLinkType = LinkType.DradaRio
                        gAlertWav = AlertWav.Space
                        Call Notify(NotificationType.NewChat)
                        LogOut()
                    Case 1
                        'incorrect login
                        ShowMe()
                    Case 2
                        lblMessage.Text = "Login Failed"
                        ShowMe()
                    Case 4
                        lblMessage.Text = "Can't connect to DradaRio Service."
                        ShowMe()
                End Select
                Return False
            End If
        Catch ex As Exception
            Dim strErrorSource As String = gOperatorID & " | " & Now & " | " & ex.Source.ToString & " | frmAlert.Login"
            Call LogError("Alerter", ex.ToString, ex.Message, strErrorSource)
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Closes the connection and resets the local state without calling the server's log-off,
    ''' unlike LogOut.
    ''' </summary>
    Public Sub Disconnect()

        If Not Me.clientComet Is Nothing Then
            If Me.clientComet.IsConnected Then
                Me.clientComet.Close()
            End If
        End If
        SwitchIcon(IconType.LoggedOFF)
        bOnline = False
        mainTimer.Enabled = False

    End Sub

    ''' <summary>
    ''' Returns True only when bLoggedIN is set and the server log-off succeeds. Every path shows
    ''' the offline icon, clears bOnline and stops the main timer, which ends idle checks and ping
    ''' retries until the next login. The push connection is closed afterwards in every case.
    ''' </summary>
    Public Function LogOut() As Boolean

        Try
            timeReconnectStart = Date.MinValue


            If bLoggedIN Then

                If WebService.LogMeOff() Then
                    LogOut = True
                    SwitchIcon(IconType.LoggedOFF)
                    bOnline = False
                    mainTimer.Enabled = False
                Else
                    SwitchIcon(IconType.LoggedOFF)
                    bOnline = False
                    mainTimer.Enabled = False
                    LogOut = False
                End If
            Else
                SwitchIcon(IconType.LoggedOFF)
                bOnline = False
                mainTimer.Enabled = False
                LogOut = False
            End If
            If Not Me.clientComet Is Nothing Then
                If Me.clientComet.IsConnected Then
                    Me.clientComet.Close()
                End If
            End If

        Catch ex As Exception
            Dim strErrorSource As String = gOperatorID & " | " & Now & " | " & ex.Source.ToString & " | frmAlert.Logout"
            Call LogError("Alerter", ex.ToString, ex.Message, strErrorSource)
        End Try

    End Function

    Private Sub nfiAlert_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles nfiAlert.DoubleClick
        Call evlatroCHATLogin()
    End Sub

    Private Sub mnuOpenEVLATRO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenEVLATRO.Click
        Call evlatroCHATLogin()
    End Sub

    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click
        Call LaunchBrowseWindow("http://www.dradario.example/zazaalerter/", "")
    End Sub

    ''' <summary>
    ''' Does nothing before gStartTime. If the idle time exceeds the limit it logs out: with
    ''' iLogOFFTime at 30, that means more than 1800 seconds idle, and -1 turns the check off.
    ''' Otherwise it frees memory and runs the reconnect logic.
    ''' </summary>
    Private Sub mainTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mainTimer.Tick

        Dim bConnected As Boolean = False
        Dim objPing As Ping = Nothing

        Try
            If Now < gStartTime Then Exit Sub
            If iLogOFFTime > -1 AndAlso clsIdle.IdleTimeInSecs > (iLogOFFTime * 60) Then
                LogOut()
            Else

                FlushMemory()

                ' Only a successful LogIn moves dUptimeLastTime, so this fires once two minutes
                ' have passed since the last login. bTryingToConnect allows one ping at a time
                ' until PingResult clears it.
                If DateDiff(DateInterval.Minute, dUptimeLastTime, Now) >= 2 And bTryingToConnect = False Then
                    bTryingToConnect = True
                    objPing = New Ping
                    AddHandler objPing.PingCompleted, AddressOf PingResult
                    objPing.SendAsync(My.MySettings.Default.PingHost, 1000)
                    ' The ping now belongs to PingResult, which disposes it when it completes.
                    objPing = Nothing

                    ' DateDiff counts minute boundaries crossed, so from a login at 10:00:59 the
                    ' count reaches 16 at 10:16:00, which is over 15. The timer then stops and the
                    ' operator is logged out. The ping already sent can still log back in through
                    ' PingResult.
                    If DateDiff(DateInterval.Minute, dUptimeLastTime, Now) > 15 Then
                        mainTimer.Enabled = False
                        LogOut()
                    End If
                End If
            End If

        Catch ex As Exception
            Dim strErrorSource As String = gOperatorID & " | " & Now & " | " & ex.Source.ToString & " | frmAlert.maintimer_tick"
            Call LogError("Alerter", ex.ToString, ex.Message, strErrorSource)
        Finally
            ' A ping still held here never started, so no PingResult will clear the flag.
            If Not objPing Is Nothing Then
                bTryingToConnect = False
                objPing.Dispose()
                objPing = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Handles completion of the ping started in mainTimer_Tick. Only a reply with Success status
    ''' calls LogIn, and a successful LogIn moves dUptimeLastTime forward. The Finally block clears
    ''' the flag and disposes the ping whatever the outcome.
    ''' </summary>
    Private Sub PingResult(ByVal sender As Object, ByVal e As PingCompletedEventArgs)
        Try
            If e.Error Is Nothing Then
                If e.Reply.Status = IPStatus.Success Then
                    Call LogIn()
                End If
            End If
        Catch ex As Exception
            bTryingToConnect = False
        Finally
            bTryingToConnect = False
            CType(sender, Ping).Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Both fields must be filled in. The control values are then copied into the globals, and the
    ''' settings are either saved or cleared. After that the client either logs in or, if already
    ''' connected, pushes the new options. The form hides only when the operator ends up logged on.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim strSource As String = ""
        Dim bLoggedOn As Boolean = False

        Try
            Me.Cursor = Cursors.WaitCursor
            If Trim(txtUsername.Text) = "" Or Trim(txtPassword.Text) = "" Then
                MsgBox("Please make sure that both Username and Password are filled in.", vbExclamation, "Alerter - Warning")
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            gUserName = txtUsername.Text & ""
            gPassword = txtPassword.Text & ""
            bRememberME = chkRememberMeHere.Checked
            If cboVOX.Visible Then
                gSpeechSpeaker = cboVOX.SelectedIndex
            Else
                gSpeechSpeaker = 0
            End If

            gAlertType = CType(cboAlertType.SelectedIndex, AlertType)
            ' CInt(True) is -1 in VB, so checked boxes store -1 and unchecked ones 0. The readers
            ' of these flags test for nonzero.
            gShowStats = CInt(chkStats.Checked)
            gNewVisitorAlert = CInt(chkNewVisitorAlert.Checked)
            gNewTicketAlert = CInt(chkTicketEvents.Checked)
            gAutoOnline = CInt(chkAutoOnline.Checked)
            gLogOffOnLock = CInt(chkOfflineOnLock.Checked)

            Try


                ' The chkRemember box decides whether anything is saved, while the stored
                ' RememberME value comes from chkRememberMeHere. Saving writes a new dataset with
                ' a single row, replacing the whole file.
                If chkRemember.Checked Then
                    Dim xmlSettings As Settings = New Settings
                    Dim drSettings As Settings.MainRow

                    drSettings = xmlSettings.Main.NewMainRow
                    drSettings.Username = EncryptText(txtUsername.Text.Trim, "Alerter")
                    drSettings.Password = EncryptText(txtPassword.Text.Trim, "Alerter")
                    drSettings.RememberME = bRememberME
                    ' "never" is stored as -1; any other text is stored as entered.
                    drSettings.LogOFFTime = IIf(cmbLogOFFTime.Text = "never", -1, cmbLogOFFTime.Text)

                    drSettings.ProxyDomain = gProxyDomain
                    drSettings.UseDefaultproxy = gUseDefaultProxy
                    drSettings.ProxyIP1 = gProxyIP1
                    drSettings.ProxyIP2 = gProxyIP2
                    drSettings.ProxyIP3 = gProxyIP3
                    drSettings.ProxyIP4 = gProxyIP4
                    drSettings.ProxyPassword = gProxyPassword
                    drSettings.ProxyPort = gProxyPort
                    drSettings.ProxyUserName = gProxyUserName
                    ' iLogOFFTime is refreshed from the combo box only in this saving branch.
                    iLogOFFTime = IIf(IsNumeric(cmbLogOFFTime.Text), cmbLogOFFTime.Text, -1)
                    drSettings.SpeechSpeaker = gSpeechSpeaker
                    drSettings.AlertType = gAlertType
                    drSettings.ShowStats = gShowStats
                    drSettings.NewVisitorAlert = gNewVisitorAlert
                    drSettings.NewTicketAlert = gNewTicketAlert
                    drSettings.AutoOnline = gAutoOnline
                    drSettings.LogOffOnLock = gLogOffOnLock

                    xmlSettings.Main.AddMainRow(drSettings)

                    ' The folder is created here because EstablishSettings only chooses the path.
                    If Not Directory.Exists(ConfigDirname) Then
                        Directory.CreateDirectory(ConfigDirname)
                    End If

                    xmlSettings.WriteXml(ConfigPathname, XmlWriteMode.IgnoreSchema)
                    xmlSettings.Dispose()
                    xmlSettings = Nothing
                Else
                    ' When not remembering, any existing file is rewritten with the credentials,
                    ' remember flag, idle time and proxy fields set to null. The alert options are
                    ' kept. The text boxes are then cleared, but gUserName and gPassword still
                    ' hold the values that the login below uses.
                    If New System.IO.FileInfo(ConfigPathname).Exists Then

                        Dim dsxSettings As Settings = New Settings

                        'File exists
                        dsxSettings.ReadXml(ConfigPathname, XmlReadMode.IgnoreSchema)

                        If dsxSettings.Main.Rows.Count > 0 Then
                            Dim drSettingsMain As Settings.MainRow

                            drSettingsMain = dsxSettings.Main.Rows(0)
                            If Not drSettingsMain.IsUsernameNull Then
                                drSettingsMain.SetUsernameNull()
                            End If

                            If Not drSettingsMain.IsPasswordNull Then
                                drSettingsMain.SetPasswordNull()
                            End If
                            If Not drSettingsMain.IsRememberMENull Then
                                drSettingsMain.SetRememberMENull()
                            End If
                            If Not drSettingsMain.IsLogOFFTimeNull Then
                                drSettingsMain.SetLogOFFTimeNULL()
                            End If

                            If Not drSettingsMain.IsProxyDomainNull Then
                                drSettingsMain.SetProxyDomainNULL()
                            End If
                            If Not drSettingsMain.IsUseDefaultProxyNull Then
                                drSettingsMain.SetUseDefaultProxyNULL()
                            End If
                            If Not drSettingsMain.IsProxyUsernameNull Then
                                drSettingsMain.SetProxyUserNameNULL()
                            End If
                            If Not drSettingsMain.IsProxyPasswordNull Then
                                drSettingsMain.SetProxyPasswordNULL()
                            End If
                            If Not drSettingsMain.IsProxyPortNull Then
                                drSettingsMain.SetProxyPortNULL()
                            End If
                            If Not drSettingsMain.IsProxyIP1Null Then
                                drSettingsMain.SetProxyIP1NULL()
                            End If
                            If Not drSettingsMain.IsProxyIP2Null Then
                                drSettingsMain.SetProxyIP2NULL()
                            End If
                            If Not drSettingsMain.IsProxyIP3Null Then
                                drSettingsMain.SetProxyIP3NULL()
                            End If
                            If Not drSettingsMain.IsProxyIP4Null Then
                                drSettingsMain.SetProxyIP4NULL()
                            End If

                            dsxSettings.WriteXml(ConfigPathname, XmlWriteMode.IgnoreSchema)
                            dsxSettings.Dispose()
                            dsxSettings = Nothing
                        End If

                    End If
                    txtUsername.Text = ""
                    txtPassword.Text = ""
                End If

                ' If a client exists but is not connected, LogIn builds a new one through
                ' PokeItIn. The options are then sent on whichever client is current. With no
                ' client at all, only LogIn runs, and the connect handler registers the options.
                If Not Me.clientComet Is Nothing Then
                    If Not Me.clientComet.IsConnected Then
                        bLoggedOn = Me.LogIn(True)
                    Else
                        bLoggedOn = True
                    End If
                    Me.clientComet.SendAsync("AlerterServer.UpdateUserOptions", gOperatorID, gNewVisitorAlert, gNewTicketAlert, gUserName, gPassword)

                Else
                    bLoggedOn = Me.LogIn(True)
                End If

                ' The links switch even when the login failed.
                lnkCreateAccount.Visible = False
                lnkClearCache.Visible = True
                If bLoggedOn Then
                    Me.Hide()
                End If

            Catch ex As Exception
                strSource = ex.Source.ToString & " | frmAlert.Ok_Click"
                Call LogError("Alerter", ex.ToString, ex.Message, strSource)
            Finally
                Me.Cursor = Cursors.Default
            End Try

        Catch ex As Exception
            Dim strErrorSource As String = gOperatorID & " | " & Now & " | " & ex.Source.ToString & " | frmAlert.btnOK_Click"
            Call LogError("Alerter", ex.ToString, ex.Message, strErrorSource)
        End Try

    End Sub

    ''' <summary>
    ''' Hides the form without saving; the controls keep any edits.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Acts only while the operator panel window is not open. It compares the tooltip text with the
    ''' expected text, ignoring case, so SwitchIcon and the timer change only when the state really
    ''' differs. A status of 13 keeps the icon unchanged. With no operator ID, the icon is forced to
    ''' offline.
    ''' </summary>
    Private Sub extraTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles extraTimer.Tick
        Dim iWebStatus As Integer

        If Not IsLHNWEBOpen("Main Operator Panel", True, False) Then
            If gOperatorID > 0 Then
                If IsOperatorOnline(iWebStatus) Then
                    If Me.nfiAlert.Text.ToUpper() <> ("DradaRio (" & gUserName & ") - Online").ToUpper() Then
                        SwitchIcon(IconType.LoggedON)
                        Me.mainTimer.Enabled = True
                        bLoggedIN = True
                    End If
                Else
                    If (Not Me.nfiAlert.Text.ToUpper() = ("DradaRio (" & gUserName & ") - Offline").ToUpper() And Not iWebStatus = 13) Then
                        SwitchIcon(IconType.LoggedOFF)
                        mainTimer.Enabled = False
                        bLoggedIN = False
                    End If
                End If
            Else
                If Me.nfiAlert.Text.ToUpper() <> ("DradaRio (" & gUserName & ") - Offline").ToUpper() Then
                    SwitchIcon(IconType.LoggedOFF)
                    mainTimer.Enabled = False
                    bLoggedIN = False
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Each click opens a new, modeless instance of the proxy form.
    ''' </summary>
    Private Sub lnkProxy_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkProxy.LinkClicked
        Dim frm As ProxySetup
        frm = New ProxySetup
        frm.Show()

    End Sub

#Region "TTS"


    ''' <summary>
    ''' Index 1 is treated as the voice alert type and shows the voice controls; every other index
    ''' hides them.
    ''' </summary>
    Private Sub cboAlertType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAlertType.SelectedIndexChanged

        If cboAlertType.SelectedIndex = 1 Then
            lblVoice.Visible = True
            cboVOX.Visible = True
        Else
            lblVoice.Visible = False
            cboVOX.Visible = False
        End If

    End Sub

#End Region

    Private Sub lnkCreateAccount_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkCreateAccount.LinkClicked
        IENavigate("http://www.dradario.example/")
    End Sub

    ''' <summary>
    ''' Checking the box clears the password field, so the password has to be typed again before OK
    ''' saves it.
    ''' </summary>
    Private Sub chkRememberMeHere_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRememberMeHere.CheckedChanged
        If chkRememberMeHere.Checked Then txtPassword.Text = ""
    End Sub

#Region "IxriLin"

    ''' <summary>
    ''' WithEvents makes the Handles clauses below follow whatever instance is assigned, so the
    ''' handlers attach to each new client PokeItIn creates.
    ''' </summary>
    Private WithEvents clientComet As DesktopClient

    ''' <summary>
    ''' Runs on each successful connect, so every reconnect registers the operator ID, alert flags
    ''' and credentials again.
    ''' </summary>
    Private Sub clientComet_OnClientConnected(ByVal c As DesktopClient) Handles clientComet.OnClientConnected
        'Subscribe
        If (Not Me.clientComet Is Nothing) Then
            Me.clientComet.SendAsync("AlerterServer.RegAlert", gOperatorID, gNewVisitorAlert, gNewTicketAlert, gUserName, gPassword)
        End If
    End Sub
    Private Sub clientComet_OnClientDisconnected(ByVal c As DesktopClient) Handles clientComet.OnClientDisconnected
    End Sub
    ''' <summary>
    ''' Logs every error except aborted requests. Exceptions are swallowed so this handler never
    ''' throws back into the client.
    ''' </summary>
    Private Sub clientComet_OnErrorReceived(ByVal c As DesktopClient, ByVal errorMessage As String) Handles clientComet.OnErrorReceived
        Try
            If Not errorMessage.Contains("The request was aborted") Then
                LogError("Alerter_clientComet_OnErrorReceived", "", errorMessage, "IxriLin Error")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closes and disposes any previous client first, so only one connection exists at a time.
    ''' GetProxy's result decides which constructor is used. Connect runs only if the new client is
    ''' not already connected. Any exception shows the offline icon and returns False.
    ''' </summary>
    Private Function PokeItIn() As Boolean
        Dim bSuccess As Boolean = False

        Try

            If (Not Me.clientComet Is Nothing) Then
                clientComet.Close()
                clientComet.Dispose()
                clientComet = Nothing
            End If

            Me.localProxy = New CometProxy(Me)
            Dim proxy As System.Net.WebProxy = Nothing
            proxy = (GetProxy())

            If proxy Is Nothing Then
                clientComet = New DesktopClient(localProxy, gPokeINURL, "")
            Else
                clientComet = New DesktopClient(proxy, localProxy, gPokeINURL, "")

            End If

            If Not clientComet.IsConnected Then
                bSuccess = clientComet.Connect()
            End If


            If bSuccess Then
                Call SwitchIcon(IconType.LoggedON)

                Return True
            Else
                Call SwitchIcon(IconType.LoggedOFF)

                Return False

            End If
        Catch ex As Exception
            SwitchIcon(IconType.LoggedOFF)
            LogError("Alerter", "", "clientComet.Connect error", "Unable to connect to server.")
            Return bSuccess
        End Try

    End Function


#End Region

    Private Sub mnuStats_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStats.Click
        Call TodayStats()
    End Sub


    ''' <summary>
    ''' Runs the cache deletion on a thread-pool thread so the form stays responsive. The My.Forms
    ''' backing field is checked so the browser form's default instance is not created just to test
    ''' it. A refresh happens only when that form exists, is visible and is not minimized.
    ''' </summary>
    Private Sub lnkClearCache_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkClearCache.LinkClicked
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf DelIECache)
        If (Not My.Forms.m_frmWebBrowser Is Nothing) AndAlso frmWebBrowser.Visible AndAlso frmWebBrowser.WindowState <> FormWindowState.Minimized Then
            frmWebBrowser.wbOperator.Refresh(WebBrowserRefreshOption.Completely)
        End If
        Me.Hide()
    End Sub


End Class
