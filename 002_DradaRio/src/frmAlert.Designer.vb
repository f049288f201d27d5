<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAlert
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAlert))
        Me.mnuPop = New System.Windows.Forms.ContextMenu()
        Me.mnuOpenEVLATRO = New System.Windows.Forms.MenuItem()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.mnuOnline = New System.Windows.Forms.MenuItem()
        Me.mnuOffline = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.mnuStats = New System.Windows.Forms.MenuItem()
        Me.mnuSettings = New System.Windows.Forms.MenuItem()
        Me.mnuHelp = New System.Windows.Forms.MenuItem()
        Me.nfiAlert = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pnl1 = New System.Windows.Forms.Panel()
        Me.lnkClearCache = New System.Windows.Forms.LinkLabel()
        Me.chkOfflineOnLock = New System.Windows.Forms.CheckBox()
        Me.chkRememberMeHere = New System.Windows.Forms.CheckBox()
        Me.chkAutoOnline = New System.Windows.Forms.CheckBox()
        Me.lnkCreateAccount = New System.Windows.Forms.LinkLabel()
        Me.chkTicketEvents = New System.Windows.Forms.CheckBox()
        Me.chkNewVisitorAlert = New System.Windows.Forms.CheckBox()
        Me.chkStats = New System.Windows.Forms.CheckBox()
        Me.lbln = New System.Windows.Forms.Label()
        Me.cboAlertType = New System.Windows.Forms.ComboBox()
        Me.lblVoice = New System.Windows.Forms.Label()
        Me.cboVOX = New System.Windows.Forms.ComboBox()
        Me.lnkProxy = New System.Windows.Forms.LinkLabel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblIdleLogout = New System.Windows.Forms.Label()
        Me.cmbLogOFFTime = New System.Windows.Forms.ComboBox()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.chkRemember = New System.Windows.Forms.CheckBox()
        Me.mainTimer = New System.Windows.Forms.Timer(Me.components)
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.extraTimer = New System.Windows.Forms.Timer(Me.components)
        Me.evlatroToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnl1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuPop
        '
        Me.mnuPop.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuOpenEVLATRO, Me.MenuItem1, Me.mnuOnline, Me.mnuOffline, Me.MenuItem2, Me.mnuExit, Me.MenuItem3, Me.mnuStats, Me.mnuSettings, Me.mnuHelp})
        '
        'mnuOpenEVLATRO
        '
        Me.mnuOpenEVLATRO.Index = 0
        Me.mnuOpenEVLATRO.Text = "Operator Panel"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 1
        Me.MenuItem1.Text = "-"
        '
        'mnuOnline
        '
        Me.mnuOnline.Index = 2
        Me.mnuOnline.Text = "O&nline"
        '
        'mnuOffline
        '
        Me.mnuOffline.Index = 3
        Me.mnuOffline.Text = "O&ffline"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 4
        Me.MenuItem2.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 5
        Me.mnuExit.Text = "&Exit"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 6
        Me.MenuItem3.Text = "-"
        '
        'mnuStats
        '
        Me.mnuStats.Index = 7
        Me.mnuStats.Text = "Stats"
        '
        'mnuSettings
        '
        Me.mnuSettings.Index = 8
        Me.mnuSettings.Text = "&Settings"
        '
        'mnuHelp
        '
        Me.mnuHelp.Index = 9
        Me.mnuHelp.Text = "Help"
        '
        'nfiAlert
        '
        Me.nfiAlert.ContextMenu = Me.mnuPop
        Me.nfiAlert.Icon = CType(resources.GetObject("nfiAlert.Icon"), System.Drawing.Icon)
        Me.nfiAlert.Text = "DradaRio "
        Me.nfiAlert.Visible = True
        '
        'txtUsername
        '
        Me.txtUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUsername.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.txtUsername.Location = New System.Drawing.Point(110, 42)
        Me.txtUsername.MaxLength = 100
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(144, 21)
        Me.txtUsername.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(38, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 23)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Username"
        '
        'pnl1
        '
        Me.pnl1.BackColor = System.Drawing.Color.Transparent
        Me.pnl1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnl1.Controls.Add(Me.lnkClearCache)
        Me.pnl1.Controls.Add(Me.chkOfflineOnLock)
        Me.pnl1.Controls.Add(Me.chkRememberMeHere)
        Me.pnl1.Controls.Add(Me.chkAutoOnline)
        Me.pnl1.Controls.Add(Me.lnkCreateAccount)
        Me.pnl1.Controls.Add(Me.chkTicketEvents)
        Me.pnl1.Controls.Add(Me.chkNewVisitorAlert)
        Me.pnl1.Controls.Add(Me.chkStats)
        Me.pnl1.Controls.Add(Me.lbln)
        Me.pnl1.Controls.Add(Me.cboAlertType)
        Me.pnl1.Controls.Add(Me.lblVoice)
        Me.pnl1.Controls.Add(Me.cboVOX)
        Me.pnl1.Controls.Add(Me.lnkProxy)
        Me.pnl1.Controls.Add(Me.Label5)
        Me.pnl1.Controls.Add(Me.lblIdleLogout)
        Me.pnl1.Controls.Add(Me.cmbLogOFFTime)
        Me.pnl1.Controls.Add(Me.lblMessage)
        Me.pnl1.Controls.Add(Me.Label3)
        Me.pnl1.Controls.Add(Me.Label2)
        Me.pnl1.Controls.Add(Me.txtPassword)
        Me.pnl1.Controls.Add(Me.Label1)
        Me.pnl1.Controls.Add(Me.txtUsername)
        Me.pnl1.Controls.Add(Me.chkRemember)
        Me.pnl1.Location = New System.Drawing.Point(7, 4)
        Me.pnl1.Name = "pnl1"
        Me.pnl1.Size = New System.Drawing.Size(304, 297)
        Me.pnl1.TabIndex = 3
        '
        'lnkClearCache
        '
        Me.lnkClearCache.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lnkClearCache.Location = New System.Drawing.Point(38, 106)
        Me.lnkClearCache.Name = "lnkClearCache"
        Me.lnkClearCache.Size = New System.Drawing.Size(91, 16)
        Me.lnkClearCache.TabIndex = 24
        Me.lnkClearCache.TabStop = True
        Me.lnkClearCache.Text = "Clear cache"
        '
        'chkOfflineOnLock
        '
        Me.chkOfflineOnLock.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkOfflineOnLock.Checked = True
        Me.chkOfflineOnLock.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOfflineOnLock.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.chkOfflineOnLock.Location = New System.Drawing.Point(36, 252)
        Me.chkOfflineOnLock.Name = "chkOfflineOnLock"
        Me.chkOfflineOnLock.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkOfflineOnLock.Size = New System.Drawing.Size(218, 18)
        Me.chkOfflineOnLock.TabIndex = 23
        Me.chkOfflineOnLock.Text = "Offline on Windows Lock"
        Me.chkOfflineOnLock.UseVisualStyleBackColor = True
        '
        'chkRememberMeHere
        '
        Me.chkRememberMeHere.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkRememberMeHere.Checked = True
        Me.chkRememberMeHere.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRememberMeHere.Font = New System.Drawing.Font("Verdana", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.chkRememberMeHere.Location = New System.Drawing.Point(36, 88)
        Me.chkRememberMeHere.Name = "chkRememberMeHere"
        Me.chkRememberMeHere.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkRememberMeHere.Size = New System.Drawing.Size(218, 18)
        Me.chkRememberMeHere.TabIndex = 22
        Me.chkRememberMeHere.Text = "Remember me on this computer"
        Me.chkRememberMeHere.UseVisualStyleBackColor = True
        '
        'chkAutoOnline
        '
        Me.chkAutoOnline.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAutoOnline.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.chkAutoOnline.Location = New System.Drawing.Point(36, 234)
        Me.chkAutoOnline.Name = "chkAutoOnline"
        Me.chkAutoOnline.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAutoOnline.Size = New System.Drawing.Size(218, 18)
        Me.chkAutoOnline.TabIndex = 21
        Me.chkAutoOnline.Text = "Login/Online on Startup"
        Me.chkAutoOnline.UseVisualStyleBackColor = True
        '
        'lnkCreateAccount
        '
        Me.lnkCreateAccount.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lnkCreateAccount.Location = New System.Drawing.Point(159, 106)
        Me.lnkCreateAccount.Name = "lnkCreateAccount"
        Me.lnkCreateAccount.Size = New System.Drawing.Size(112, 16)
        Me.lnkCreateAccount.TabIndex = 20
        Me.lnkCreateAccount.TabStop = True
        Me.lnkCreateAccount.Text = "Create Account"
        Me.lnkCreateAccount.Visible = False
        '
        'chkTicketEvents
        '
        Me.chkTicketEvents.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkTicketEvents.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.chkTicketEvents.Location = New System.Drawing.Point(36, 216)
        Me.chkTicketEvents.Name = "chkTicketEvents"
        Me.chkTicketEvents.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkTicketEvents.Size = New System.Drawing.Size(218, 18)
        Me.chkTicketEvents.TabIndex = 19
        Me.chkTicketEvents.Text = "New Ticket Notification"
        Me.chkTicketEvents.UseVisualStyleBackColor = True
        '
        'chkNewVisitorAlert
        '
        Me.chkNewVisitorAlert.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkNewVisitorAlert.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.chkNewVisitorAlert.Location = New System.Drawing.Point(36, 198)
        Me.chkNewVisitorAlert.Name = "chkNewVisitorAlert"
        Me.chkNewVisitorAlert.Size = New System.Drawing.Size(218, 18)
        Me.chkNewVisitorAlert.TabIndex = 18
        Me.chkNewVisitorAlert.Text = "New Visitor Notification"
        Me.chkNewVisitorAlert.UseVisualStyleBackColor = True
        '
        'chkStats
        '
        Me.chkStats.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkStats.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.chkStats.Location = New System.Drawing.Point(36, 270)
        Me.chkStats.Name = "chkStats"
        Me.chkStats.Size = New System.Drawing.Size(218, 18)
        Me.chkStats.TabIndex = 17
        Me.chkStats.Text = "Hourly Stats Broadcast"
        Me.chkStats.UseVisualStyleBackColor = True
        Me.chkStats.Visible = False
        '
        'lbln
        '
        Me.lbln.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lbln.Location = New System.Drawing.Point(38, 152)
        Me.lbln.Name = "lbln"
        Me.lbln.Size = New System.Drawing.Size(71, 23)
        Me.lbln.TabIndex = 15
        Me.lbln.Text = "Alert Type"
        '
        'cboAlertType
        '
        Me.cboAlertType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlertType.FormattingEnabled = True
        Me.cboAlertType.Items.AddRange(New Object() {"Sound", "Voice", "Visual Only"})
        Me.cboAlertType.Location = New System.Drawing.Point(110, 149)
        Me.cboAlertType.Name = "cboAlertType"
        Me.cboAlertType.Size = New System.Drawing.Size(144, 21)
        Me.cboAlertType.TabIndex = 14
        '
        'lblVoice
        '
        Me.lblVoice.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lblVoice.Location = New System.Drawing.Point(37, 176)
        Me.lblVoice.Name = "lblVoice"
        Me.lblVoice.Size = New System.Drawing.Size(71, 23)
        Me.lblVoice.TabIndex = 13
        Me.lblVoice.Text = "Speaker"
        '
        'cboVOX
        '
        Me.cboVOX.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVOX.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.cboVOX.FormattingEnabled = True
        Me.cboVOX.Location = New System.Drawing.Point(110, 174)
        Me.cboVOX.Name = "cboVOX"
        Me.cboVOX.Size = New System.Drawing.Size(144, 21)
        Me.cboVOX.TabIndex = 12
        '
        'lnkProxy
        '
        Me.lnkProxy.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lnkProxy.Location = New System.Drawing.Point(152, 275)
        Me.lnkProxy.Name = "lnkProxy"
        Me.lnkProxy.Size = New System.Drawing.Size(122, 16)
        Me.lnkProxy.TabIndex = 11
        Me.lnkProxy.TabStop = True
        Me.lnkProxy.Text = "Configure Proxy"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(254, 128)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(33, 16)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "min"
        '
        'lblIdleLogout
        '
        Me.lblIdleLogout.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lblIdleLogout.Location = New System.Drawing.Point(38, 128)
        Me.lblIdleLogout.Name = "lblIdleLogout"
        Me.lblIdleLogout.Size = New System.Drawing.Size(140, 16)
        Me.lblIdleLogout.TabIndex = 9
        Me.lblIdleLogout.Text = "Auto Log Out If Idle for"
        '
        'cmbLogOFFTime
        '
        Me.cmbLogOFFTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLogOFFTime.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.cmbLogOFFTime.Items.AddRange(New Object() {"5", "10", "15", "20", "30", "60", "90", "180", "360", "never"})
        Me.cmbLogOFFTime.Location = New System.Drawing.Point(178, 124)
        Me.cmbLogOFFTime.Name = "cmbLogOFFTime"
        Me.cmbLogOFFTime.Size = New System.Drawing.Size(76, 21)
        Me.cmbLogOFFTime.TabIndex = 8
        '
        'lblMessage
        '
        Me.lblMessage.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lblMessage.ForeColor = System.Drawing.Color.Red
        Me.lblMessage.Location = New System.Drawing.Point(38, 22)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(224, 16)
        Me.lblMessage.TabIndex = 7
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(67, 5)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(184, 16)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "DradaRio Credentials"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(38, 68)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(71, 19)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPassword.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(110, 66)
        Me.txtPassword.MaxLength = 100
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(144, 21)
        Me.txtPassword.TabIndex = 3
        '
        'chkRemember
        '
        Me.chkRemember.Checked = True
        Me.chkRemember.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRemember.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.chkRemember.Location = New System.Drawing.Point(325, 106)
        Me.chkRemember.Name = "chkRemember"
        Me.chkRemember.Size = New System.Drawing.Size(128, 24)
        Me.chkRemember.TabIndex = 6
        Me.chkRemember.Text = "Remember Me"
        Me.chkRemember.Visible = False
        '
        'mainTimer
        '
        Me.mainTimer.Interval = 8000
        '
        'lblVersion
        '
        Me.lblVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblVersion.Font = New System.Drawing.Font("Verdana", 9.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lblVersion.Location = New System.Drawing.Point(50, 277)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(80, 16)
        Me.lblVersion.TabIndex = 9
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.btnOk)
        Me.Panel1.Location = New System.Drawing.Point(8, 310)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(304, 40)
        Me.Panel1.TabIndex = 11
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnCancel.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.Desktop
        Me.btnCancel.Location = New System.Drawing.Point(167, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(61, 23)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(7, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(142, 38)
        Me.PictureBox1.TabIndex = 9
        Me.PictureBox1.TabStop = False
        '
        'btnOk
        '
        Me.btnOk.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnOk.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.btnOk.ForeColor = System.Drawing.SystemColors.Desktop
        Me.btnOk.Location = New System.Drawing.Point(234, 8)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(61, 23)
        Me.btnOk.TabIndex = 8
        Me.btnOk.Text = "&Ok"
        Me.btnOk.UseVisualStyleBackColor = False
        '
        'extraTimer
        '
        Me.extraTimer.Enabled = True
        Me.extraTimer.Interval = 38000
        '
        'frmAlert
        '
        Me.AcceptButton = Me.btnOk
        Me.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(317, 361)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.pnl1)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAlert"
        Me.Opacity = 0.9R
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "DradaRio"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.pnl1.ResumeLayout(False)
        Me.pnl1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents evlatroToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents mainTimer As System.Windows.Forms.Timer
    Friend WithEvents extraTimer As System.Windows.Forms.Timer
    Friend WithEvents lnkClearCache As System.Windows.Forms.LinkLabel
    Friend WithEvents chkOfflineOnLock As System.Windows.Forms.CheckBox
    Friend WithEvents chkRememberMeHere As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoOnline As System.Windows.Forms.CheckBox
    Friend WithEvents lnkCreateAccount As System.Windows.Forms.LinkLabel
    Friend WithEvents chkTicketEvents As System.Windows.Forms.CheckBox
    Friend WithEvents chkNewVisitorAlert As System.Windows.Forms.CheckBox
    Friend WithEvents pnl1 As System.Windows.Forms.Panel
    Friend WithEvents chkStats As System.Windows.Forms.CheckBox
    Friend WithEvents lbln As System.Windows.Forms.Label
    Friend WithEvents cboAlertType As System.Windows.Forms.ComboBox
    Friend WithEvents lblVoice As System.Windows.Forms.Label
    Friend WithEvents cboVOX As System.Windows.Forms.ComboBox
    Friend WithEvents lnkProxy As System.Windows.Forms.LinkLabel
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblIdleLogout As System.Windows.Forms.Label
    Friend WithEvents cmbLogOFFTime As System.Windows.Forms.ComboBox
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents chkRemember As System.Windows.Forms.CheckBox
    Friend WithEvents mnuPop As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuOpenEVLATRO As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOnline As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOffline As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStats As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSettings As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents nfiAlert As System.Windows.Forms.NotifyIcon

End Class
