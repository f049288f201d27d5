Imports System.IO
Imports DradaRio.My

Public Class AlertTests
    Inherits ProgramTest

    <Fact>
    Public Sub PushedNotificationShowsOnePopupOfItsTypeEveryTenSeconds()
        Dim proxy As New CometProxy(MainForm)
        proxy.NotificationUpdate("1|New chat waiting|Chat|http://127.0.0.1:8089/panel.html")
        Assert.Equal("http://127.0.0.1:8089/panel.html", gURL)
        Assert.Equal("Chat", gLinkText)
        Dim popup As NotifyWindow = OpenPopups().Single()
        Assert.Equal(Color.Red, popup.BackColor)

        proxy.NotificationUpdate("1|Again|Chat|http://other/")
        Assert.Equal("http://127.0.0.1:8089/panel.html", gURL)
        proxy.NotificationUpdate("2|Call me|Callback|http://call/")
        Assert.Equal(Color.SkyBlue, OpenPopups().Last().BackColor)
        gNewTicketAlert = 0
        proxy.NotificationUpdate("4|Ticket|Ticket|http://ticket/")
        Assert.Equal(2, OpenPopups().Count)
    End Sub

    <Fact>
    Public Sub CustomActionUpdatesTheUptimeOrTerminates()
        Dim proxy As New CometProxy(MainForm)
        MainForm.dUptimeLastTime = Now.AddHours(-1)
        proxy.CustomAction("U")
        Assert.True(Now.Subtract(MainForm.dUptimeLastTime).TotalSeconds < 5)

        gUserName = "anna"
        bOnline = True
        proxy.CustomAction("t")
        Assert.Contains("reason=t", gURL)
        Assert.Equal(Color.Purple, OpenPopups().Single().BackColor)
        Assert.False(bOnline)
        Assert.Equal("DradaRio (anna) - Offline", MainForm.nfiAlert.Text)
    End Sub

    <Fact>
    Public Sub AlertSoundOrVoiceFollowsTheAlertType()
        MainForm.Show()
        Dim spoken As New StringWriter()
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(spoken)
        Try
            gLinkText = "Chat" : gLabelText = "New chat waiting"
            gAlertType = AlertType.Voice
            NotifySound()
            gAlertType = AlertType.VisualOnly
            NotifySound()
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Equal("SpVoice: Chat. New chat waiting" & Environment.NewLine, spoken.ToString())

        MainForm.cboAlertType.SelectedIndex = AlertType.Voice
        Assert.True(MainForm.cboVOX.Visible)
        MainForm.cboAlertType.SelectedIndex = AlertType.VisualOnly
        Assert.False(MainForm.cboVOX.Visible)
    End Sub

    <Fact>
    Public Sub StatsAreShownAndEveryFigureIsSpoken()
        MainForm.Show()
        gUserName = "anna" : gPassword = "rose"
        Dim status As Integer
        Assert.True(ValidateLogin(status))
        Dim spoken As New StringWriter()
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(spoken)
        Try
            MainForm.mnuStats.PerformClick()
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Equal("Example Bakery", MyProject.Forms.frmStats.lblMessage.Text)
        Assert.Equal("2", MyProject.Forms.frmStats.lblVisitorsHour.Text)
        Assert.Equal("3", MyProject.Forms.frmStats.lblPageViewsHour.Text)
        Assert.Equal("1", MyProject.Forms.frmStats.lblTicketsHour.Text)
        Dim lines() As String = spoken.ToString().Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(24, lines.Length)
        Assert.Equal("SpVoice: for Example Bakery", lines(1))
    End Sub

    <Fact>
    Public Sub OperatorPanelOpensOnTheServicesUrl()
        gOPanelURL = ""
        evlatroCHATLogin()
        Assert.Equal("http://127.0.0.1:8089/panel.html", gURL)
        Assert.True(MyProject.Forms.frmWebBrowser.Visible)

        gLinkType = LinkType.DradaRio
        gURL = "http://127.0.0.1:8089/panel.html?chat=1"
        titleClick(Nothing, EventArgs.Empty)
        Assert.Equal("http://127.0.0.1:8089/panel.html?chat=1", gURL)
    End Sub

End Class
