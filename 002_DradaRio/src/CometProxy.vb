''' <summary>
''' Turns pushed server messages into desktop popup alerts, logouts or a disconnect.
''' NotificationUpdate splits a pipe-delimited message, lets each numeric type through at most once
''' per ten seconds using lastNot, and copies the message fields into the module globals gURL,
''' gLabelText, gLinkText and gAlertWav. It then calls NotifyPush, which builds the popup from those
''' globals, so they must be set before each NotifyPush call. CustomAction handles one-letter
''' commands and OFTerminate logs out through the form. Exceptions in NotificationUpdate,
''' OFTerminate and NotifyPush are sent to WebService.LogError and not rethrown.
''' </summary>
Public Class CometProxy

    ''' <summary>
    ''' Form given to the constructor, used here for LogOut and SwitchIcon.
    ''' </summary>
    Dim frm As frmAlert
    ''' <summary>
    ''' Keyed by message type string; holds the time a message of that type last passed the
    ''' throttle.
    ''' </summary>
    Dim lastNot As New Dictionary(Of String, DateTime)
    Public Sub New(ByRef f As frmAlert)
        Try

            frm = f
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CustomAction(ByVal s As String)
        ' Lowercasing lets "U" and "u" match alike; any other value does nothing.
        Dim mVal As String = s.ToLower
        If mVal = "u" Then 'updated
            frmAlert.dUptimeLastTime = Now
        ElseIf mVal = "t" Then 'Terminate
            ' These globals are set before NotifyPush because the popup reads gLinkText and
            ' gLabelText.
            Main.gURL = "http://www.chatvendor.example/livechatclient/console/?reason=t"
            Main.gLinkText = "Login conflict."
            Main.gLabelText = "Another user logged in with your credentials. You've been logged off"
            NotifyPush(Main.NotificationType.DuplicateLogin)
            frmAlert.Disconnect()
        End If
    End Sub

    Public Sub NotificationUpdate(ByVal tm As String)
        ' Field 0 is the type, 1 the label text, 2 the link text and 3 the URL.
        Dim mFields = tm.Split("|")
        Dim mSend As Boolean = False
        ' Messages that arrive before gStartTime are dropped.
        If gStartTime > Now Then Exit Sub

        Dim mType As String = mFields(0)

        'type 99 is logout
        If mType = 99 Then
            ' After logging out, a type 99 message still goes on through the throttle below.
            frm.LogOut()
        End If

        Try
            ' Only types that convert to a positive number can pass; a non-numeric type makes CDbl
            ' throw, and the exception is logged below.
            If CDbl(mType) > 0 Then
                If lastNot.ContainsKey(mType) = False Then
                    lastNot.Add(mType, Now)
                    mSend = True
                Else
                    ' Whole seconds since this type last passed. If the last one passed at
                    ' 10:00:00, a message at 10:00:09 gives 9 and is dropped, while one at
                    ' 10:00:10 gives 10 and is sent. Dropped messages do not reset the time.
                    Dim mDiff As Long = DateDiff(DateInterval.Second, lastNot(mType), Now)
                    If mDiff > 9 Then
                        mSend = True
                    Else
                        mSend = False
                    End If
                End If
            End If

            If mSend = True Then
                ' A message with fewer than four fields throws here and is logged.
                gURL = mFields(3)
                gLabelText = mFields(1)
                gLinkText = mFields(2)
                ' Space is the default sound; only type 8 changes it to Bells.
                gAlertWav = AlertWav.Space

                If mType = "1" Then
                    NotifyPush(Main.NotificationType.NewChat)
                ElseIf mType = "2" Then
                    NotifyPush(Main.NotificationType.Callback)
                ElseIf mType = "3" Then
                    NotifyPush(Main.NotificationType.OpToOp)
                ElseIf (mType = "4" Or mType = "5") And gNewTicketAlert <> 0 Then
                    NotifyPush(Main.NotificationType.Ticket)
                ElseIf mType = "6" Then
                    NotifyPush(Main.NotificationType.Announcement)
                ElseIf mType = "7" Then
                    ' Response and new-visitor popups appear only when the browser form is not
                    ' open, as IsLHNWEBOpen reports it.
                    If WindowsObjects.IsLHNWEBOpen("Main Operator Panel", True, False) = False Then
                        NotifyPush(Main.NotificationType.Response)
                    End If
                ElseIf mType = "8" Then
                    If WindowsObjects.IsLHNWEBOpen("Main Operator Panel", True, False) = False Then
                        gAlertWav = AlertWav.Bells
                        NotifyPush(Main.NotificationType.NewVisitor)
                    End If
                End If
                ' The time is recorded for any type that passed, even when no branch above showed
                ' a popup.
                lastNot(mType) = Now

                mSend = False
            End If
        Catch ex As Exception
            Dim sbError As String = gOperatorID & " | " & ex.Source.ToString() & " | CometProxy.NotificationUpdate"
            WebService.LogError("Alerter", ex.ToString, ex.Message, sbError)
        End Try
    End Sub

    Public Sub OFTerminate()
        Try
            ' The icon is switched before LogOut.
            frm.SwitchIcon(frmAlert.IconType.LoggedOFF)
            frm.LogOut()
        Catch ex As Exception
            Dim sbError As String = gOperatorID & " | " & ex.Source.ToString() & " | CometProxy.OFTerminate"
            WebService.LogError("Alerter", ex.ToString, ex.Message, sbError)
        End Try
    End Sub
    Private Sub NotifyPush(ByVal Nof As Main.NotificationType)
        Try
            ' The popup text comes from the globals, so callers set Main.gLinkText and
            ' Main.gLabelText first.
            Dim popup As New NotifyWindow(Main.gLinkText, Main.gLabelText)
            AddHandler popup.TitleClicked, AddressOf Main.titleClick
            AddHandler popup.TextClicked, AddressOf Main.textClick
            popup.SetDimensions(296, 140)
            ' A type with no case here keeps the popup's default background.
            Select Case Nof
                Case Main.NotificationType.NewChat
                    popup.backColor = Color.Red
                Case Main.NotificationType.Response
                    popup.backColor = Color.Yellow
                Case Main.NotificationType.Ticket
                    popup.backColor = Color.Orange
                Case Main.NotificationType.Callback
                    popup.backColor = Color.SkyBlue
                Case Main.NotificationType.Announcement
                    popup.backColor = Color.LightCoral
                Case Main.NotificationType.OpToOp
                    popup.backColor = Color.SlateGray
                Case Main.NotificationType.NewVisitor
                    popup.backColor = Color.Green
                Case Main.NotificationType.DuplicateLogin
                    popup.backColor = Color.Purple
            End Select
            popup.TitleColor = Color.Blue
            popup.TitleFont = New Font("Tahoma", 11.0!, FontStyle.Regular, GraphicsUnit.Pixel, CType(0, Byte))
            popup.TitleHoverFont = New Font("Tahoma", 11.0!, FontStyle.Underline, GraphicsUnit.Pixel, CType(0, Byte))
            popup.closeColor = Color.DarkBlue
            popup.closeFont = New Font("Tahoma", 11.0!, FontStyle.Regular, GraphicsUnit.Pixel, CType(0, Byte))
            popup.closeHoverFont = New Font("Tahoma", 11.0!, FontStyle.Underline, GraphicsUnit.Pixel, CType(0, Byte))
            popup.Font = New Font("Tahoma", 13.0!, FontStyle.Regular, GraphicsUnit.Pixel, CType(0, Byte))
            popup.HoverFont = New Font("Tahoma", 13.0!, FontStyle.Underline, GraphicsUnit.Pixel, CType(0, Byte))
            popup.LogoFont = New Font("Arial", 11.0!, FontStyle.Bold, GraphicsUnit.Pixel, CType(0, Byte))
            popup.TextColor = Color.Black
            popup.WaitTime = 6000
            popup.WaitOnMouseOver = True
            ' The sound plays just before the popup is shown.
            Main.NotifySound()
            popup.Notify()

        Catch ex As Exception
            Dim sbError As String = gOperatorID & " | " & ex.Source.ToString() & " | Cometproxy.Notify"
            WebService.LogError("Alerter", ex.ToString, ex.Message, sbError)
        End Try

    End Sub

End Class
