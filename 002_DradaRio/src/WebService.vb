Imports System.Net
Imports System.Management

Module WebService

    ''' <summary>
    ''' AsyncState records whether an asynchronous request of one kind is still outstanding. When
    ''' the next poll finds Started, it aborts that request instead of sending a second one, so at
    ''' most one request of each kind is in flight.
    ''' </summary>
    Private Enum AsyncState
        Started
        Completed
    End Enum
    ''' <summary>
    ''' Starts at Completed so the first HasNewChatsCallsTicketsAsync call sends a request. It
    ''' becomes Started when a request is issued. It goes back to Completed in the completion
    ''' handler, or in the next poll that aborts the request.
    ''' </summary>
    Dim iChatsAsyncState As AsyncState = AsyncState.Completed
    ''' <summary>
    ''' Same life cycle as iChatsAsyncState, for the online-status poll in IsOperatorOnlineAsync and
    ''' IsOperatorOnlineCompleted.
    ''' </summary>
    Dim iOnlineAsyncState As AsyncState = AsyncState.Completed
    ''' <summary>
    ''' The service instance whose IsOperatorOnlineAsync request was last started. It is kept so the
    ''' following poll can Abort it, and it is assigned only when a request is actually sent.
    ''' </summary>
    Dim oPendingOnlineService As DradaRioService
    ''' <summary>
    ''' The service instance whose HasNewChatsCallsTicketsAsync request was last started. It stays
    ''' Nothing until the first request, which is why the abort path checks it before calling Abort.
    ''' </summary>
    Dim oPendingChatsService As DradaRioService
    ''' <summary>
    ''' True only while LogError is running. LogError uses it as its re-entry guard and clears it in
    ''' its Finally block.
    ''' </summary>
    Dim bLoggingError As Boolean = False
    ''' <summary>
    ''' Cached operator panel address from MyOperatorsPanel. An empty string means it has not been
    ''' fetched, so evlatroCHATLogin asks the service for it. GetCurrentVersion, getProperties and
    ''' getProperties1 overwrite it on every successful call.
    ''' </summary>
    Public gOPanelURL As String = ""
    ''' <summary>
    ''' Sets the proxy on the given service from the global proxy settings. A non-empty gProxyIP1
    ''' selects the explicit proxy, and the other branch applies the system default proxy only when
    ''' gUseDefaultProxy is non-zero. When neither applies, the service is left untouched. Every
    ''' method here that calls the service runs this first; errors are logged and swallowed, so the
    ''' caller then goes on with whatever proxy state the service has.
    ''' </summary>
    Public Sub AddProxy(ByRef oZService As DradaRioService)
        Dim oCredentials As System.Net.NetworkCredential
        Dim oProxy As System.Net.WebProxy
        Try
            Dim sProxyHost As String
            ' Appending "" turns an unset value into an empty string, so a missing first address
            ' part counts as no explicit proxy.
            If Len(gProxyIP1 & "") > 0 Then
                ' A non-numeric port such as "" or "80a" is replaced with "80" before it is
                ' converted to the Integer port that WebProxy takes. Without this, the conversion
                ' in the constructor would throw.
                If IsNumeric(gProxyPort) = False Then gProxyPort = "80"
                sProxyHost = gProxyIP1 & "." & gProxyIP2 & "." & gProxyIP3 & "." & gProxyIP4
                ' All three values must be non-empty for explicit NetworkCredential use. Because
                ' And evaluates every comparison, any single empty value, for example no domain,
                ' sends the code to the default-credentials branch.
                If gProxyUserName <> "" And gProxyPassword <> "" And gProxyDomain <> "" Then
                    oCredentials = New System.Net.NetworkCredential(gProxyUserName, gProxyPassword, gProxyDomain)
                    oProxy = New System.Net.WebProxy(sProxyHost, gProxyPort)
                    ' BypassProxyOnLocal is set only in the explicit-credentials branch; the else
                    ' branch keeps the WebProxy default.
                    oProxy.BypassProxyOnLocal = True
                    oProxy.Credentials = oCredentials
                Else
                    oProxy = New System.Net.WebProxy(sProxyHost, gProxyPort)
                    oProxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                End If
                ' PreAuthenticate and AllowAutoRedirect are set on the service in both proxy
                ' branches, so explicit and default proxies behave alike for authentication and
                ' redirects.
                oZService.Proxy = oProxy
                oZService.PreAuthenticate = True
                oZService.AllowAutoRedirect = True

            Else 'using default proxy settings

                ' With no explicit address and gUseDefaultProxy = 0, the service is not changed at
                ' all.
                If gUseDefaultProxy <> 0 Then
                    oZService.PreAuthenticate = True
                    oZService.AllowAutoRedirect = True
                    oZService.Proxy = System.Net.WebRequest.DefaultWebProxy()
                    oZService.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                End If

            End If
        Catch ex As Exception
            ' Tags the error with this method's name before LogError sends it to the service.
            ' LogError calls AddProxy again, which is why LogError guards against re-entry.
            Dim sSource As String = ex.Source.ToString & " | WebService.AddProxy"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            ' Clearing the locals does not detach anything; the proxy already assigned to
            ' oZService stays in use.
            oCredentials = Nothing
            oProxy = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Asks the system default proxy which proxy it would use for a fixed probe address.
    ''' IWebProxy.GetProxy returns the destination itself when no proxy applies, so an equal URI
    ''' means no proxy and gives False. Any exception, including DefaultWebProxy being Nothing, also
    ''' leaves False.
    ''' </summary>
    Public Function isProxyEnabled() As Boolean
        Dim isEnabled As Boolean = False
        Dim oDefaultProxy As IWebProxy = System.Net.WebRequest.DefaultWebProxy()
        Try
            If oDefaultProxy.GetProxy(New System.Uri("http://www.google.com")).Equals(New System.Uri("http://www.google.com")) Then
                isEnabled = False
            Else
                isEnabled = True
            End If
        Catch ex As Exception

        Finally
            oDefaultProxy = Nothing
        End Try
        Return isEnabled
    End Function
    ''' <summary>
    ''' Builds the same explicit WebProxy as AddProxy but returns it instead of attaching it. For
    ''' default settings it returns a copy of the system proxy only when gUseDefaultProxy is
    ''' non-zero and isProxyEnabled reports a proxy; otherwise it returns Nothing. Return captures
    ''' oProxy before the Finally clears the local, so the caller still receives the object.
    ''' </summary>
    Public Function GetProxy() As System.Net.WebProxy
        Dim oCredentials As System.Net.NetworkCredential
        Dim oProxy As System.Net.WebProxy = Nothing
        Try
            Dim sProxyHost As String
            If Len(gProxyIP1 & "") > 0 Then

                If IsNumeric(gProxyPort) = False Then gProxyPort = "80"
                sProxyHost = gProxyIP1 & "." & gProxyIP2 & "." & gProxyIP3 & "." & gProxyIP4
                If gProxyUserName <> "" And gProxyPassword <> "" And gProxyDomain <> "" Then
                    oCredentials = New System.Net.NetworkCredential(gProxyUserName, gProxyPassword, gProxyDomain)
                    oProxy = New System.Net.WebProxy(sProxyHost, gProxyPort)
                    oProxy.BypassProxyOnLocal = True
                    oProxy.Credentials = oCredentials
                Else
                    oProxy = New System.Net.WebProxy(sProxyHost, gProxyPort)
                    oProxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                End If
                Return oProxy
            Else 'using default proxy settings

                If gUseDefaultProxy <> 0 Then
                    If isProxyEnabled() Then
                        oProxy = New System.Net.WebProxy(System.Net.WebRequest.DefaultWebProxy.GetProxy(New System.Uri("http://www.google.com")).Host, System.Net.WebRequest.DefaultWebProxy.GetProxy(New System.Uri("http://www.google.com")).Port)
                        oProxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                    End If
                End If
                ' Nothing here means no proxy: either default settings are off or the system sends
                ' the probe address directly.
                Return oProxy
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.AddProxy"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
            ' Sets the return value to Nothing for the error path; execution leaves through the
            ' Finally and the function returns it.
            GetProxy = Nothing
        Finally
            oCredentials = Nothing
            oProxy = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks the stored credentials with the service and reports the outcome through iStatus: 1
    ''' for missing user name or password, 5 for no connection, 3 for valid, -2 when the server
    ''' returns -1, -1 for any other negative, 2 for zero, 4 on an exception. It also sets
    ''' gOperatorID and bLoggedIN, which every polling method below depends on.
    ''' </summary>
    Function ValidateLogin(ByRef iStatus As Integer) As Boolean
        Dim cURL As String = ""
        Dim cLinkText As String = ""
        Dim cLabeltext As String = ""
        Dim oService As New DradaRioService
        Try
            ' Both statements after Then are part of the single-line If. An empty user name or an
            ' empty password returns before any service call, and the Finally still disposes
            ' oService.
            If gUserName = "" Or gPassword = "" Then iStatus = 1 : Return False
            If IsConnectionAvailable() Then
                AddProxy(oService)
                ' User name and password go through EncryptText before they are sent. gOperatorID
                ' is overwritten on every call, so a failed login leaves it at zero or a negative
                ' value. The three ByRef strings are copied to the globals only in the negative
                ' branches.
                gOperatorID = oService.ZValidateLogin(EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER"), cURL, cLabeltext, cLinkText)
                If gOperatorID > 0 Then
                    iStatus = 3 'valid login
                    ValidateLogin = True
                    bLoggedIN = True
                ElseIf gOperatorID = -1 Then ' Not assigned to a department
                    gURL = cURL
                    gLinkText = cLinkText
                    gLabelText = cLabeltext
                    iStatus = -2
                    ValidateLogin = False
                    bLoggedIN = False
                    ' Raises the NewChat notification right after the server-supplied URL, label
                    ' and link text have been stored in gURL, gLabelText and gLinkText.
                    Notify(NotificationType.NewChat)
                ElseIf gOperatorID < 0 Then
                    iStatus = -1
                    ' GetClientID receives the plain user name, not the EncryptText form used in
                    ' the login call.
                    gClientID = oService.GetClientID(gUserName)
                    ValidateLogin = False
                    bLoggedIN = False
                    gURL = cURL
                    gLinkText = cLinkText
                    gLabelText = cLabeltext
                    Notify(NotificationType.NewChat)
                Else
                    iStatus = 2 'No valid login
                    ValidateLogin = False
                    bLoggedIN = False
                End If
            Else
                iStatus = 5
                Return False
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.ValidateLogin"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
            ValidateLogin = False
            ' On an exception bLoggedIN keeps its previous value; only the return value and
            ' iStatus 4 report the failure.
            iStatus = 4
        Finally
            ' Finally runs on every exit, including the early Return statements, so each service
            ' instance created at the top is disposed exactly here. The same pattern closes every
            ' method below.
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Opens the operator panel through IENavigate. The panel address is requested from the service
    ''' only while gOPanelURL is empty and is then reused. A fixed console address is used when the
    ''' service returns nothing or no connection is available. Returns True unless an exception
    ''' occurs.
    ''' </summary>
    Public Function evlatroCHATLogin() As Boolean
        Dim oService As New DradaRioService
        Try
            If IsConnectionAvailable() Then
                If gOPanelURL = "" Then
                    AddProxy(oService)
                    ' AddProxy is applied only in this branch because it is the only one that
                    ' contacts the service.
                    gOPanelURL = oService.MyOperatorsPanel()
                End If
                If gOPanelURL <> "" Then
                    IENavigate(gOPanelURL)
                Else
                    IENavigate("http://www.dradario.example/livechatclient/console/")
                End If

            Else
                IENavigate("http://www.dradario.example/livechatclient/console/")
            End If
            evlatroCHATLogin = True
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.evlatroCHATLogin"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
            Return False
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Process.Start hands the URL to the shell, which opens it with the default handler for that
    ''' address type.
    ''' </summary>
    Public Sub LaunchBrowseWindow(ByVal URL As String, ByVal options As String)
        Process.Start(URL)
    End Sub
    ''' <summary>
    ''' gurl and gURL are the same variable, since Visual Basic identifiers are not case-sensitive.
    ''' The URL is stored before the window is shown, and the other branch navigates to it. Nothing
    ''' happens when no connection is available.
    ''' </summary>
    Public Function IENavigate(ByVal sUrl As String) As Boolean

        Try
            If IsConnectionAvailable() Then
                gurl = sUrl
                ' When IsLHNWEBOpen returns False, frmWebBrowser is shown, restored if minimized,
                ' and brought to the front by its title through AppActivate.
                If Not IsLHNWEBOpen("main operator panel", True, False) Then
                    With frmWebBrowser
                        .Show()

                        If .WindowState = FormWindowState.Minimized Then
                            .WindowState = FormWindowState.Normal
                        End If
                        AppActivate(.Text)
                    End With
                Else
                    ' AppActivate throws when no window has that title. The exception is swallowed
                    ' here so the navigation below still runs.
                    Try
                        AppActivate(frmWebBrowser.Text)
                    Catch ler As Exception

                    End Try
                    ' ToLower plus the Like pattern makes the title test case-insensitive; for
                    ' example "Main Operator Panel" matches. A matching window gets its "visitors"
                    ' element clicked instead of being navigated away from the panel. Any other
                    ' title navigates wbOperator to gURL.
                    If Not frmWebBrowser.Text.ToLower Like "*operator panel*" Then
                        frmWebBrowser.wbOperator.Navigate(gURL)
                    Else
                        ' If the page has no element named or with the id "visitors", Item returns
                        ' Nothing and InvokeMember throws. The outer Catch then logs the error.
                        frmWebBrowser.wbOperator.Document.All.Item("visitors").InvokeMember("click")
                    End If

                End If
            End If

        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.IENavigate"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Synchronous online check. The result defaults to True and becomes False only when the
    ''' service says so or no connection is available. An exception keeps True and sets iStatus to
    ''' 13, so a failed call never counts as offline. iStatus is left alone on success.
    ''' </summary>
    Public Function IsOperatorOnline(ByRef iStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Try
            IsOperatorOnline = True
            If IsConnectionAvailable() Then
                AddProxy(oService)
                IsOperatorOnline = oService.IsOperatorOnline(gOperatorID, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER"))
            Else
                IsOperatorOnline = False
            End If
        Catch ex As Exception
            IsOperatorOnline = True
            iStatus = 13
            Dim sSource As String = ex.Source.ToString & " | WebService.IsOperatorOnline"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function

#Region "'Single Calls"
    ''' <summary>
    ''' Single-poll pattern shared by the methods below. Without a login it returns False without
    ''' contacting the service. iSpecialStatus is reset to 0 before the call and set to 13 when no
    ''' connection is available. A positive count sets the link type and sound, then notifies. No
    ''' connection or an exception leaves the Boolean result at its default, False.
    ''' </summary>
    Public Function HasNewChatters(ByRef iSpecialStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                iSpecialStatus = 0
                AddProxy(oService)
                If oService.HasNewChatters(gOperatorID, gURL, gLabelText, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER")) > 0 Then
                    gLinkType = LinkType.DradaRio 'Funtion called only for DradaRio
                    gAlertWav = AlertWav.Space

                    Notify(NotificationType.NewChat)
                    Return True
                Else
                    Return False
                End If
            Else
                iSpecialStatus = 13
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasNewChatters"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Completion handler for HasNewChatsCallsTicketsAsync. The state is reset first, so even a
    ''' failed or aborted request frees the next poll: reading args.Result throws in that case and
    ''' the empty Catch swallows it. Results map as 1 to NewChat, 2 to Callback, 3 to OpToOp, and
    ''' above 3 to Ticket only when gNewTicketAlert is non-zero. For example, 5 with gNewTicketAlert
    ''' = 0 updates the globals but shows nothing.
    ''' </summary>
    Private Sub HasNewChatsCallsTicketsCompleted(ByVal sender As Object, ByVal args As welberio.alerter.HasNewChatsCallsTicketsCompletedEventArgs)
        Dim iResult As Integer = 0
        Try
            iChatsAsyncState = AsyncState.Completed
            iResult = args.Result
            If iResult > 0 Then
                ' URL, label and link text are copied from the response only for positive results;
                ' zero or negative leaves the previous values.
                gURL = args.surl
                gLabelText = args.sLabelText
                gLinkText = args.sLinkText
                gLinkType = LinkType.DradaRio
                gAlertWav = AlertWav.Space

                If iResult = 1 Then 'New chat
                    Notify(NotificationType.NewChat)
                ElseIf iResult = 2 Then ' callbacks
                    Notify(NotificationType.Callback)
                ElseIf iResult = 3 Then ' OpToOp
                    Notify(NotificationType.OpToOp)
                ElseIf iResult > 3 And gNewTicketAlert <> 0 Then ' Tickets
                    Notify(NotificationType.Ticket)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Completion handler for IsOperatorOnlineAsync. A result of 0 logs the operator out through
    ''' frmAlert.LogOut; any other value does nothing. An error or aborted call throws from
    ''' args.Result and is caught, so it never logs the operator out.
    ''' </summary>
    Private Sub IsOperatorOnlineCompleted(ByVal sender As Object, ByVal args As welberio.alerter.IsOperatorOnlineCompletedEventArgs)
        Dim StatusFound As Integer = 1
        Try
            iOnlineAsyncState = AsyncState.Completed
            StatusFound = args.Result
            ' Status = 0 means the operator is offline
            If StatusFound = 0 Then
                'log me out. Operator logged out
                frmAlert.LogOut()
            End If
        Catch ex As Exception
            iOnlineAsyncState = AsyncState.Completed
        End Try
    End Sub
    ''' <summary>
    ''' Each call alternates between sending and cancelling. If the previous request is still
    ''' Started, the call aborts it, marks Completed and sends nothing; otherwise it sends a new
    ''' request. On a timer: tick 1 sends, tick 2 finds it unfinished and aborts, tick 3 sends
    ''' again.
    ''' </summary>
    Public Sub IsOperatorOnlineAsync()

        Dim oService As New DradaRioService
        Dim iCallerStatus As Integer = 0
        Try

            If iOnlineAsyncState = AsyncState.Started Then
                iOnlineAsyncState = AsyncState.Completed
                ' oPendingOnlineService was assigned together with the Started state in the send
                ' branch, so it refers to the request being cancelled.
                oPendingOnlineService.Abort()
            Else
                If IsConnectionAvailable() Then
                    AddProxy(oService)
                    iOnlineAsyncState = AsyncState.Started
                    oPendingOnlineService = oService

                    ' The handler is attached to the new instance only, so each request raises
                    ' exactly one completion callback.
                    AddHandler oService.IsOperatorOnlineCompleted, AddressOf IsOperatorOnlineCompleted
                    oService.IsOperatorOnlineAsync(gOperatorID, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER"))
                End If
            End If

        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.IsOperatorOnline"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            ' This Finally disposes the instance on every path, including the one just stored in
            ' oPendingOnlineService.
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same alternating send/abort pattern as IsOperatorOnlineAsync. A missing login also takes the
    ''' abort branch, so logging out cancels any pending poll and stops new ones. Results are
    ''' handled in HasNewChatsCallsTicketsCompleted.
    ''' </summary>
    Public Sub HasNewChatsCallsTicketsAsync()
        Dim oService As New DradaRioService
        Dim iCallerStatus As Integer = 0

        Try
            If Not bLoggedIN Or iChatsAsyncState = AsyncState.Started Then
                iChatsAsyncState = AsyncState.Completed
                ' The Nothing check covers the not-logged-in case before any request has ever been
                ' started.
                If Not oPendingChatsService Is Nothing Then oPendingChatsService.Abort()
            Else
                If IsConnectionAvailable() Then
                    AddProxy(oService)
                    iChatsAsyncState = AsyncState.Started
                    oPendingChatsService = oService
                    AddHandler oService.HasNewChatsCallsTicketsCompleted, AddressOf HasNewChatsCallsTicketsCompleted
                    oService.HasNewChatsCallsTicketsAsync(gOperatorID, gURL, gLabelText, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER"))
                End If
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasNewChatters"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Synchronous form of the combined poll with the same result mapping as
    ''' HasNewChatsCallsTicketsCompleted. It returns True for any positive result even when no
    ''' notification fires, for example 4 with ticket alerts off. Unlike the async handler, it does
    ''' not copy URL or texts back from a result object.
    ''' </summary>
    Public Function HasNewChatsCallsTickets(ByRef iSpecialStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Dim idd As Integer = 0
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                iSpecialStatus = 0
                AddProxy(oService)
                ' Timeout is in milliseconds, so the call gives up after 15 seconds. No other
                ' method here sets a timeout, so the rest use the service's default.
                oService.Timeout = 15000
                idd = oService.HasNewChatsCallsTickets(gOperatorID, gURL, gLabelText, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER"))
                If idd > 0 Then
                    gLinkType = LinkType.DradaRio 'Funtion called only for DradaRio
                    gAlertWav = AlertWav.Space
                    If idd = 1 Then 'New chat
                        Notify(NotificationType.NewChat)
                    ElseIf idd = 2 Then ' callbacks
                        Notify(NotificationType.Callback)
                    ElseIf idd = 3 Then ' OpToOp
                        Notify(NotificationType.OpToOp)
                    ElseIf idd > 3 And gNewTicketAlert <> 0 Then ' Tickets
                        Notify(NotificationType.Ticket)
                    End If
                    Return True
                Else
                    Return False
                End If
            Else
                iSpecialStatus = 13
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasNewChatters"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Same single-poll pattern; a positive count raises the Response notification.
    ''' </summary>
    Public Function HasNewChatterMessages(ByRef iSpecialStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                iSpecialStatus = 0
                AddProxy(oService)


                If oService.HasNewChatterMessages(gOperatorID, gURL, gLabelText, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER")) > 0 Then
                    gLinkType = LinkType.DradaRio 'Funtion called only for DradaRio
                    gAlertWav = AlertWav.Space

                    Notify(NotificationType.Response)
                    Return True
                Else
                    Return False
                End If
            Else
                iSpecialStatus = 13
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasNewChatterMessages"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same single-poll pattern; a positive count raises the OpToOp notification.
    ''' </summary>
    Public Function HasNewOperatorMessages(ByRef iSpecialStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                iSpecialStatus = 0
                AddProxy(oService)
                If oService.HasNewOperatorMessages(gOperatorID, gURL, gLabelText, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER")) > 0 Then

                    gLinkType = LinkType.DradaRio 'Funtion called only for DradaRio
                    gAlertWav = AlertWav.Space
                    Notify(NotificationType.OpToOp)
                    Return True
                Else
                    Return False
                End If
            Else
                iSpecialStatus = 13
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasNewOperatorMessages"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same single-poll pattern; a positive count raises the Announcement notification.
    ''' </summary>
    Public Function HasNewAnnouncements(ByRef IspecialStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                IspecialStatus = 0
                AddProxy(oService)
                If oService.HasNewAnnouncements(gOperatorID, gLabelText, gURL, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER")) > 0 Then
                    gLinkType = LinkType.DradaRio 'Funtion called only for DradaRio
                    gAlertWav = AlertWav.Space
                    Notify(NotificationType.Announcement)
                    Return True
                Else
                    Return False
                End If
            Else
                IspecialStatus = 13
            End If


        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasNewAnnouncements"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' The service returns a visitor value that is compared with the one stored from the previous
    ''' poll. An alert with the Bells sound fires only when the value changed and the stored value
    ''' was non-zero, so the first poll only seeds it. For example, stored 0 and returned 42 gives
    ''' no alert and stores 42; then 57 alerts and stores 57; then 57 again gives no alert.
    ''' </summary>
    Public Function HasNewVisitors(ByRef IspecialStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Dim idd As Double = 0
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                IspecialStatus = 0
                AddProxy(oService)
                idd = oService.HasNewVisitors(gOperatorID, gLastVisitorGUID, gURL, gLabelText, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER"))
                If idd <> gLastVisitorGUID And gLastVisitorGUID <> 0 Then
                    gLinkType = LinkType.DradaRio 'Funtion called only for DradaRio
                    gAlertWav = AlertWav.Bells
                    Notify(NotificationType.NewVisitor)
                    HasNewVisitors = True
                Else
                    HasNewVisitors = False
                End If
                ' Stored after every successful call, alert or not, so each change alerts once.
                gLastVisitorGUID = idd
            Else
                IspecialStatus = 13
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasNewVisitors"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same single-poll pattern; a positive count raises the Callback notification.
    ''' </summary>
    Public Function HasCallsRequested(ByRef iSpecialStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                iSpecialStatus = 0
                AddProxy(oService)
                If oService.HasCallsRequested(gOperatorID, gURL, gLabelText, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER")) > 0 Then
                    gLinkType = LinkType.DradaRio 'Funtion called only for DradaRio
                    gAlertWav = AlertWav.Space
                    Notify(NotificationType.Callback)
                    Return True
                Else
                    Return False
                End If
            Else
                iSpecialStatus = 13
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasCallsRequested"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Calls HasNewTickets and raises the Ticket notification for any positive count. Unlike the
    ''' combined poll, it does not check gNewTicketAlert.
    ''' </summary>
    Public Function HasTickets(ByRef iSpecialStatus As Integer) As Boolean
        Dim oService As New DradaRioService
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                iSpecialStatus = 0
                AddProxy(oService)
                If oService.HasNewTickets(gOperatorID, gURL, gLabelText, gLinkText, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER")) > 0 Then
                    gLinkType = LinkType.DradaRio 'Funtion called only for DradaRio
                    gAlertWav = AlertWav.Space
                    Notify(NotificationType.Ticket)
                    Return True
                Else
                    Return False
                End If
            Else
                iSpecialStatus = 13
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.HasTickets"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Tells the service the operator is going offline and clears bOnline only after the call
    ''' returns. No login or no connection returns False with bOnline unchanged, and an exception is
    ''' logged and returns False.
    ''' </summary>
    Public Function LogMeOff() As Boolean
        Dim oService As New DradaRioService
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                AddProxy(oService)
                oService.LogMeOff(gOperatorID, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER"))
                LogMeOff = True
                bOnline = False
            Else

            End If

        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.LogMeOff"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Counterpart of LogMeOff: bOnline becomes True only after the LogMeOn call returns without an
    ''' exception.
    ''' </summary>
    Public Function LogMeOn() As Boolean
        Dim oService As New DradaRioService
        Try
            If Not bLoggedIN Then Return False
            If IsConnectionAvailable() Then
                AddProxy(oService)
                oService.LogMeOn(gOperatorID, EncryptText(gUserName, "ENCRYPTION_KEY_PLACEHOLDER"), EncryptText(gPassword, "ENCRYPTION_KEY_PLACEHOLDER"))
                LogMeOn = True
                bOnline = True
            Else

            End If

        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.LogMeOn"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the version string from the service and, as a side effect, refreshes gOPanelURL. It
    ''' returns Nothing when no connection is available or the version call fails. If only
    ''' MyOperatorsPanel fails, the version already assigned is still returned.
    ''' </summary>
    Public Function GetCurrentVersion() As String
        Dim oService As New DradaRioService
        Try
            If IsConnectionAvailable() Then
                AddProxy(oService)
                GetCurrentVersion = oService.GetCurrentVersion()
                gOPanelURL = oService.MyOperatorsPanel()
            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.GetCurrentVersion"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fetches the alerter properties into gVer and gPokeINURL and refreshes gOPanelURL. gPokeINURL
    ''' is cleared first, so a failed call leaves it empty.
    ''' </summary>
    Public Sub getProperties(Optional ByVal bInitLogin As Boolean = False)
        Dim oService As New DradaRioService
        Try

            If IsConnectionAvailable() Then
                gPokeINURL = ""
                AddProxy(oService)
                oService.GetAlerterProperties(gVer, gPokeINURL)
                gOPanelURL = oService.MyOperatorsPanel()
                If gVer <> Microsoft.VisualBasic.Left(Application.ProductVersion, 3) And bInitLogin Then
                    gURL = "http://www.dradario.example/zazaalerter/zazaalerter.msi"
                    gLinkText = "Please download new version"
                    gLinkType = LinkType.Other

                    gLabelText = "The version of DradaRio you are using is out of date and has to be updated."

                    gAlertWav = AlertWav.Space
                    Notify(NotificationType.NewChat)
                End If
            End If

        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.getProperties"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same as getProperties, except that GetAlerterProperties1 also receives the full
    ''' Application.ProductVersion.
    ''' </summary>
    Public Sub getProperties1(Optional ByVal bInitLogin As Boolean = False)
        Dim oService As New DradaRioService
        Try

            If IsConnectionAvailable() Then
                gPokeINURL = ""
                AddProxy(oService)
                oService.GetAlerterProperties1(Application.ProductVersion, gVer, gPokeINURL)
                gOPanelURL = oService.MyOperatorsPanel()
                If gVer <> Microsoft.VisualBasic.Left(Application.ProductVersion, 3) And bInitLogin Then
                    gURL = "http://www.dradario.example/zazaalerter/zazaalerter.msi"
                    gLinkText = "Please download new version"
                    gLinkType = LinkType.Other

                    gLabelText = "The version of DradaRio you are using is out of date and has to be updated."

                    gAlertWav = AlertWav.Space
                    Notify(NotificationType.NewChat)
                End If
            End If

        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.getProperties"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends an error report to the service and prefixes the notes with the operator ID. For
    ''' example, ID 17 and notes "x | WebService.IENavigate" give "17 ____ x |
    ''' WebService.IENavigate". Every failure inside is swallowed, so the Catch blocks of the other
    ''' methods can call this without risk of a new exception.
    ''' </summary>
    Public Sub LogError(ByVal app As String, ByVal errn As String, ByVal errdesc As String, ByVal notes As String)
        ' An error logged while LogError itself sets up the proxy is not logged again, so a
        ' failing AddProxy does not call back into LogError without end.
        If bLoggingError Then Exit Sub
        bLoggingError = True
        Dim oService As New DradaRioService
        Dim etext As String
        Try
            If IsConnectionAvailable() Then
                AddProxy(oService)
                etext = gOperatorID.ToString & " ____ " & notes
                oService.LogError(app, errn, errdesc, etext)

            End If
        Catch ex As Exception
        Finally
            ' The guard is cleared in Finally, so a failed send does not block later error
            ' reports.
            bLoggingError = False
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Fetches today's and last-hour counts, shows them on frmStats over the tray, and reads them
    ''' aloud. Nothing happens without a connection.
    ''' </summary>
    Public Function TodayStats() As String
        Dim oService As New DradaRioService
        Try
            If IsConnectionAvailable() Then
                AddProxy(oService)

                ' Every output is reset before the call, so values the service does not set show
                ' as 0 or empty instead of figures from a previous run.
                gVisitors = 0
                gPageViews = 0
                gChatSessions = 0
                gCalls = 0
                gTickets = 0

                gVisitorsHour = 0
                gPageViewsHour = 0
                gChatSessionsHour = 0
                gCallsHour = 0
                gTicketsHour = 0

                gCompanyName = ""

                ' Now passes the current local time; all counters and the company name are passed
                ' alongside as the call's outputs.
                oService.TodaysStats(gOperatorID, Now, gUserName, gPassword, gVisitors, gPageViews, gChatSessions, gCalls, gTickets, gCompanyName, gVisitorsHour, gPageViewsHour, gChatSessionsHour, gCallsHour, gTicketsHour)

                frmStats.lblVisitors.Text = gVisitors
                frmStats.lblPageViews.Text = gPageViews
                frmStats.lblChatSessions.Text = gChatSessions
                frmStats.lblCallRequests.Text = gCalls
                frmStats.lblTroubleTickets.Text = gTickets
                ' Appending "" makes an unset company name display as empty text.
                frmStats.lblMessage.Text = gCompanyName & ""


                frmStats.lblVisitorsHour.Text = gVisitorsHour
                frmStats.lblPageViewsHour.Text = gPageViewsHour
                frmStats.lblChatSessionsHour.Text = gChatSessionsHour
                frmStats.lblCallRequestsHour.Text = gCallsHour
                frmStats.lblTicketsHour.Text = gTicketsHour

                ' The form is positioned before it is shown. DoEvents lets pending window messages
                ' run, so the form is drawn before the speech calls start.
                AlignOverTray(frmStats)
                Application.DoEvents()
                frmStats.Show()
                Application.DoEvents()
                ' Every Speak call passes SVSFlagsAsync, the SAPI flag for asynchronous speech.
                ' The phrases are issued in order: label, then value, with the company name spoken
                ' after "for".
                Speak("DradaRio Today's Stats", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("for " & frmStats.lblMessage.Text, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Visitors", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gVisitors.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Page Views", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gPageViews.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Chat Sessions", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gChatSessions.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Callbacks Requested", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gCalls.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Support Tickets", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gTickets.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Last Hour Stats", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Visitors", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gVisitorsHour.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Page Views", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gPageViewsHour.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Chat Sessions", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gChatSessionsHour.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Callbacks Requested", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gCallsHour.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Support Tickets", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak(gTicketsHour.ToString, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                Speak("Have a great day", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)

            End If
        Catch ex As Exception
            Dim sSource As String = ex.Source.ToString & " | WebService.TodayStats"
            LogError("Alerter", ex.ToString, ex.Message, sSource)
        Finally
            If Not oService Is Nothing Then
                oService.Dispose()
                oService = Nothing
            End If
        End Try
    End Function

End Module
