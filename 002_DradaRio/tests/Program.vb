Imports System.IO
Imports DradaRio.My

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts each test from a fresh settings folder, the program's globals at their start values and
''' no open windows; the stub back end (test.sh starts it) answers the SOAP calls.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Protected ReadOnly SettingsFolder As String = Path.Combine(Path.GetTempPath(), "dradario-" & Guid.NewGuid().ToString("N"))
    ' The stub back end appends each LogError call here.
    Protected Shared ReadOnly ErrorLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/AlerterServer/App_Data/errors.log")

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", SettingsFolder)
        gUserName = "" : gPassword = "" : gOperatorID = 0 : gPokeINURL = "" : gURL = ""
        gProxyIP1 = "" : gUseDefaultProxy = -1
        bLoggedIN = False : bOnline = False
        gStartTime = Now.AddSeconds(-1)
        gNewTicketAlert = -1
        gLinkType = LinkType.DradaRio
        gAlertType = AlertType.Sound
    End Sub

    Protected Shared ReadOnly Property MainForm As frmAlert
        Get
            Return MyProject.Forms.frmAlert
        End Get
    End Property

    Protected Shared Function OpenPopups() As List(Of NotifyWindow)
        Return Application.OpenForms.OfType(Of NotifyWindow)().ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf form Is NotifyWindow OrElse TypeOf form Is frmStats OrElse TypeOf form Is frmWebBrowser OrElse TypeOf form Is ProxySetup Then form.Close()
        Next
        If Not MyProject.Forms.m_frmAlert Is Nothing Then
            MyProject.Forms.frmAlert.Close()
            MyProject.Forms.frmAlert = Nothing
        End If
    End Sub

End Class
