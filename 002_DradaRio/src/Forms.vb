''' <summary>
''' The operator panel: wbOperator navigates to gURL when the form is shown.
''' </summary>
Public Class frmWebBrowser
    Inherits Form

    Friend WithEvents wbOperator As New WebBrowser()

    Public Sub New()
        Me.Text = "Main Operator Panel"
        Me.Size = New Size(900, 650)
        wbOperator.Dock = DockStyle.Fill
        Me.Controls.Add(wbOperator)
    End Sub

    Private Sub frmWebBrowser_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown, Me.VisibleChanged
        If Me.Visible AndAlso gURL <> "" Then wbOperator.Navigate(gURL)
    End Sub

End Class

''' <summary>
''' Today's and the last hour's figures that WebService.TodayStats fills in.
''' </summary>
Public Class frmStats
    Inherits Form

    Friend lblMessage, lblVisitors, lblPageViews, lblChatSessions, lblCallRequests, lblTroubleTickets As Label
    Friend lblVisitorsHour, lblPageViewsHour, lblChatSessionsHour, lblCallRequestsHour, lblTicketsHour As Label

    Public Sub New()
        Me.Text = "Today's Stats"
        Me.Size = New Size(320, 300)
        lblMessage = AddRow("", 0, 10)
        Dim names() As String = {"Visitors", "Page Views", "Chat Sessions", "Callbacks Requested", "Support Tickets"}
        Dim today(4), hour(4) As Label
        For i As Integer = 0 To 4
            AddRow(names(i), 10, 60 + i * 22)
            today(i) = AddRow("0", 160, 60 + i * 22)
            hour(i) = AddRow("0", 230, 60 + i * 22)
        Next
        AddRow("Today", 160, 38)
        AddRow("Last hour", 230, 38)
        lblVisitors = today(0) : lblPageViews = today(1) : lblChatSessions = today(2) : lblCallRequests = today(3) : lblTroubleTickets = today(4)
        lblVisitorsHour = hour(0) : lblPageViewsHour = hour(1) : lblChatSessionsHour = hour(2) : lblCallRequestsHour = hour(3) : lblTicketsHour = hour(4)
    End Sub

    Private Function AddRow(ByVal text As String, ByVal x As Integer, ByVal y As Integer) As Label
        Dim lbl As New Label()
        lbl.Text = text
        lbl.AutoSize = True
        lbl.Location = New Point(x, y)
        Me.Controls.Add(lbl)
        Return lbl
    End Function

End Class

''' <summary>
''' Sets the proxy globals (gProxy*, gUseDefaultProxy) that AddProxy and GetProxy use.
''' </summary>
Public Class ProxySetup
    Inherits Form

    Friend chkUseDefault As New CheckBox()
    Friend txtIP() As TextBox = {New TextBox(), New TextBox(), New TextBox(), New TextBox()}
    Friend txtPort, txtUserName, txtPassword, txtDomain As TextBox
    Friend WithEvents btnOk As New Button()

    Public Sub New()
        Me.Text = "Configure proxy"
        Me.Size = New Size(330, 260)
        chkUseDefault.Text = "Use the system's default proxy"
        chkUseDefault.AutoSize = True
        chkUseDefault.Location = New Point(10, 10)
        chkUseDefault.Checked = gUseDefaultProxy <> 0
        Me.Controls.Add(chkUseDefault)
        Dim ips() As String = {gProxyIP1, gProxyIP2, gProxyIP3, gProxyIP4}
        AddLabel("Address", 40)
        For i As Integer = 0 To 3
            txtIP(i).Text = ips(i)
            txtIP(i).SetBounds(100 + i * 50, 40, 44, 20)
            Me.Controls.Add(txtIP(i))
        Next
        txtPort = AddField("Port", 70, If(gProxyPort > 0, gProxyPort.ToString(), ""))
        txtUserName = AddField("User name", 100, gProxyUserName)
        txtPassword = AddField("Password", 130, gProxyPassword)
        txtPassword.UseSystemPasswordChar = True
        txtDomain = AddField("Domain", 160, gProxyDomain)
        btnOk.Text = "OK"
        btnOk.Location = New Point(230, 190)
        Me.Controls.Add(btnOk)
    End Sub

    Private Sub AddLabel(ByVal text As String, ByVal y As Integer)
        Dim lbl As New Label()
        lbl.Text = text
        lbl.SetBounds(10, y + 3, 85, 20)
        Me.Controls.Add(lbl)
    End Sub

    Private Function AddField(ByVal label As String, ByVal y As Integer, ByVal value As String) As TextBox
        AddLabel(label, y)
        Dim txt As New TextBox()
        txt.Text = value
        txt.SetBounds(100, y, 194, 20)
        Me.Controls.Add(txt)
        Return txt
    End Function

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        gUseDefaultProxy = CInt(chkUseDefault.Checked)
        gProxyIP1 = txtIP(0).Text.Trim()
        gProxyIP2 = txtIP(1).Text.Trim()
        gProxyIP3 = txtIP(2).Text.Trim()
        gProxyIP4 = txtIP(3).Text.Trim()
        gProxyPort = If(IsNumeric(txtPort.Text), CInt(txtPort.Text), 0)
        gProxyUserName = txtUserName.Text
        gProxyPassword = txtPassword.Text
        gProxyDomain = txtDomain.Text
        Me.Close()
    End Sub

End Class
