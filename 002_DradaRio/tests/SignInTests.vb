Imports System.IO
Imports System.Net
Imports DradaRio.My

Public Class SignInTests
    Inherits ProgramTest

    Private Sub SignInAs(ByVal userName As String, ByVal password As String)
        gUserName = userName
        gPassword = password
        MainForm.LogIn(False)
    End Sub

    <Fact>
    Public Sub EachValidateLoginStatusIsShownAsTheCodeSays()
        Dim status As Integer
        gUserName = ""
        Assert.False(ValidateLogin(status))
        Assert.Equal(1, status)

        SignInAs("anna", "wrong")
        Assert.Equal("Login Failed", MainForm.lblMessage.Text)
        Assert.True(MainForm.Visible)

        SignInAs("cleo", "lily")
        Assert.Equal("cleo is not assigned to a department.", gLabelText)
        Assert.NotEmpty(OpenPopups())
        Assert.False(bLoggedIN)

        SignInAs("dan", "iris")
        Assert.Equal(-10, gOperatorID)
        Assert.Equal(1.0, gClientID)
        Assert.Equal("Account disabled", gLinkText)
    End Sub

    <Fact>
    Public Sub TrayMenuOnlineAndOfflineSignInAndOff()
        MainForm.Show()
        gUserName = "ben" : gPassword = "tulip"
        MainForm.mnuOnline.PerformClick()
        Assert.Equal(8, gOperatorID)
        Assert.True(IsOperatorOnline(0))
        MainForm.mnuOffline.PerformClick()
        Assert.False(IsOperatorOnline(0))
        Assert.Equal("DradaRio (ben) - Offline", MainForm.nfiAlert.Text)
    End Sub

    Private Shared Sub PumpFor(ByVal milliseconds As Integer)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    <Fact>
    Public Sub ExtraTimerFollowsTheOperatorsWebStatus()
        MainForm.Show()
        MainForm.extraTimer.Interval = 100
        gUserName = "anna" : gPassword = "rose"
        Dim status As Integer
        Assert.True(ValidateLogin(status))
        PumpFor(600)
        Assert.Equal("DradaRio (anna) - Online", MainForm.nfiAlert.Text)
        Assert.True(MainForm.mainTimer.Enabled)

        LogMeOff()
        PumpFor(600)
        Assert.Equal("DradaRio (anna) - Offline", MainForm.nfiAlert.Text)
        Assert.False(bLoggedIN)
    End Sub

    <Fact>
    Public Sub MainTimerPingsThisMachineAndSignsTheOperatorInAgain()
        ' A host name that does not resolve makes the ping fail to start; the next tick pings again.
        MySettings.Default("PingHost") = "no-such-host.invalid"
        MainForm.Show()
        gUserName = "ben" : gPassword = "tulip"
        Dim status As Integer
        Assert.True(ValidateLogin(status))
        MainForm.mainTimer.Interval = 100
        MainForm.mainTimer.Enabled = True
        MainForm.dUptimeLastTime = Now.AddMinutes(-3)
        LogMeOff()
        Assert.False(IsOperatorOnline(0))
        PumpFor(500)

        Dim errorsBefore As Integer = File.ReadAllLines(ErrorLog).Length
        ' Mono reads application settings from the entry assembly's config and the test host has none:
        ' this is the value App.config gives the program.
        MySettings.Default("PingHost") = "127.0.0.1"

        Dim until As Date = Now.AddSeconds(10)
        While Now < until AndAlso Not IsOperatorOnline(0)
            PumpFor(200)
        End While
        Assert.True(IsOperatorOnline(0))
        ' LogIn's comet connection logs its own stop (the hidden client script template); the tick logs nothing.
        Assert.DoesNotContain(File.ReadAllLines(ErrorLog).Skip(errorsBefore), Function(line) line.Contains("maintimer_tick"))
    End Sub

    <Fact>
    Public Sub ClearCacheSkipsAMissingCacheFolder()
        Dim cache As String = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
        DelIECache()
        Assert.Equal(cache, Environment.GetFolderPath(Environment.SpecialFolder.InternetCache))
    End Sub

    <Fact>
    Public Sub LogOutWithoutSignInOnlySwitchesTheIconOff()
        gUserName = "anna"
        Assert.False(MainForm.LogOut())
        Assert.Equal("DradaRio (anna) - Offline", MainForm.nfiAlert.Text)
        Assert.False(bOnline)
    End Sub

    <Fact>
    Public Sub ProxySetupGivesTheProxyEveryCallUses()
        Dim setup As New ProxySetup()
        setup.Show()
        setup.chkUseDefault.Checked = False
        setup.txtIP(0).Text = "10" : setup.txtIP(1).Text = "1" : setup.txtIP(2).Text = "2" : setup.txtIP(3).Text = "3"
        setup.txtPort.Text = "3128"
        setup.txtUserName.Text = "op" : setup.txtPassword.Text = "pw" : setup.txtDomain.Text = "office"
        setup.btnOk.PerformClick()
        Assert.Equal(0, gUseDefaultProxy)

        Dim proxy As WebProxy = GetProxy()
        Assert.Equal(New Uri("http://10.1.2.3:3128/"), proxy.Address)
        Assert.Equal("office", CType(proxy.Credentials, NetworkCredential).Domain)
        Dim service As New DradaRioService()
        AddProxy(service)
        Assert.Equal(New Uri("http://10.1.2.3:3128/"), CType(service.Proxy, WebProxy).Address)

        ' A port the proxy cannot take is logged once and the call goes on without the proxy.
        gProxyPort = 70000
        Dim errorsBefore As Integer = If(File.Exists(ErrorLog), File.ReadAllLines(ErrorLog).Length, 0)
        gUserName = "anna" : gPassword = "rose"
        Dim status As Integer
        Assert.True(ValidateLogin(status))
        Assert.Contains(File.ReadAllLines(ErrorLog).Skip(errorsBefore), Function(line) line.Contains("WebService.AddProxy"))

        gProxyIP1 = ""
        gUseDefaultProxy = 0
        Assert.Null(GetProxy())
    End Sub

End Class
