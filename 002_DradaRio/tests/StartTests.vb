Imports System.IO
Imports DradaRio.My

Public Class StartTests
    Inherits ProgramTest

    <Fact>
    Public Sub FirstStartShowsTheSettingsAndOkSavesWhatTheNextStartReads()
        Dim form As frmAlert = MainForm
        form.Show()
        Assert.True(form.Visible)
        Assert.True(form.lnkCreateAccount.Visible)
        Assert.Equal(1, form.cboVOX.Items.Count)

        form.txtUsername.Text = "anna"
        form.txtPassword.Text = "rose"
        form.cmbLogOFFTime.Text = "never"
        form.chkStats.Checked = True
        form.chkAutoOnline.Checked = False
        form.btnOk.PerformClick()
        Assert.Equal(7, gOperatorID)
        Assert.True(bLoggedIN)
        Assert.Equal("http://127.0.0.1:8089/comet.axd", gPokeINURL)
        ' The comet connect stops at the library's hidden client script template.
        Assert.False(bOnline)
        Assert.Equal("DradaRio (anna) - Offline", form.nfiAlert.Text)
        Assert.True(File.Exists(Path.Combine(SettingsFolder, "DradaRio", "welberio.Settings")))

        form.Close()
        Assert.False(IsOperatorOnline(0))
        MyProject.Forms.frmAlert = Nothing
        gUserName = "" : gPassword = ""
        MainForm.Show()
        Assert.Equal("anna", MainForm.txtUsername.Text)
        Assert.Equal("never", MainForm.cmbLogOFFTime.Text)
        Assert.Equal(-1, iLogOFFTime)
        Assert.True(MainForm.chkStats.Checked)
        Assert.Equal(-1, gShowStats)
        Assert.False(MainForm.chkAutoOnline.Checked)
        Assert.Equal(0, gAutoOnline)
        Assert.False(MainForm.lnkCreateAccount.Visible)
    End Sub

End Class
