''' <summary>
''' The alert pop-up over the tray: a title link and a text link on the alert's colour, closed by
''' its close link or after WaitTime milliseconds (not while the mouse is over it when
''' WaitOnMouseOver is set).
''' </summary>
Public Class NotifyWindow
    Inherits Form

    Public Event TitleClicked As EventHandler
    Public Event TextClicked As EventHandler

    Public TitleColor As Color = Color.Blue
    Public TextColor As Color = Color.Black
    Public closeColor As Color = Color.DarkBlue
    Public TitleFont, TitleHoverFont, closeFont, closeHoverFont, HoverFont, LogoFont As Font
    Public WaitTime As Integer = 6000
    Public WaitOnMouseOver As Boolean = False

    Private WithEvents lblTitle As New Label()
    Private WithEvents lblText As New Label()
    Private WithEvents lblClose As New Label()
    Private WithEvents closeTimer As New Timer()

    Public Sub New(ByVal title As String, ByVal text As String)
        Me.BackColor = Color.SteelBlue
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.StartPosition = FormStartPosition.Manual
        lblTitle.Text = title
        lblText.Text = text
        lblClose.Text = "close"
        For Each lbl As Label In New Label() {lblTitle, lblText, lblClose}
            lbl.Cursor = Cursors.Hand
            lbl.BackColor = Color.Transparent
            Me.Controls.Add(lbl)
        Next
    End Sub

    Public Sub SetDimensions(ByVal width As Integer, ByVal height As Integer)
        Me.Size = New Size(width, height)
    End Sub

    ''' <summary>
    ''' Lays the window out with the colours and fonts set, shows it over the tray and starts the
    ''' close timer.
    ''' </summary>
    Public Sub Notify()
        lblTitle.SetBounds(8, 8, Width - 60, 20)
        lblClose.SetBounds(Width - 48, 8, 40, 20)
        lblText.SetBounds(8, 36, Width - 16, Height - 44)
        lblTitle.ForeColor = TitleColor
        lblText.ForeColor = TextColor
        lblClose.ForeColor = closeColor
        If Not TitleFont Is Nothing Then lblTitle.Font = TitleFont
        If Not closeFont Is Nothing Then lblClose.Font = closeFont
        lblText.Font = Me.Font
        AlignOverTray(Me)
        Me.Show()
        closeTimer.Interval = Math.Max(1, WaitTime)
        closeTimer.Start()
    End Sub

    Private Sub Hover(ByVal sender As Object, ByVal e As EventArgs) Handles lblTitle.MouseEnter, lblText.MouseEnter, lblClose.MouseEnter
        If sender Is lblTitle AndAlso Not TitleHoverFont Is Nothing Then lblTitle.Font = TitleHoverFont
        If sender Is lblText AndAlso Not HoverFont Is Nothing Then lblText.Font = HoverFont
        If sender Is lblClose AndAlso Not closeHoverFont Is Nothing Then lblClose.Font = closeHoverFont
        If WaitOnMouseOver Then closeTimer.Stop()
    End Sub

    Private Sub Unhover(ByVal sender As Object, ByVal e As EventArgs) Handles lblTitle.MouseLeave, lblText.MouseLeave, lblClose.MouseLeave
        If Not TitleFont Is Nothing Then lblTitle.Font = TitleFont
        lblText.Font = Me.Font
        If Not closeFont Is Nothing Then lblClose.Font = closeFont
        If WaitOnMouseOver Then closeTimer.Start()
    End Sub

    Private Sub lblTitle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblTitle.Click
        RaiseEvent TitleClicked(Me, e)
        Me.Close()
    End Sub

    Private Sub lblText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblText.Click
        RaiseEvent TextClicked(Me, e)
        Me.Close()
    End Sub

    Private Sub CloseNow(ByVal sender As Object, ByVal e As EventArgs) Handles lblClose.Click, closeTimer.Tick
        closeTimer.Stop()
        Me.Close()
    End Sub

End Class
