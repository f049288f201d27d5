' Client proxy for a remote SOAP service: each operation has a blocking method, two asynchronous
' starters and a private completion handler that raises a public event. A blocking call sends its
' arguments in declaration order through the base class Invoke, then copies the returned array
' back into the return value and the ByRef parameters. Asynchronous calls go through InvokeAsync
' with a callback that is created on first use and cached per operation; the result only arrives
' through the matching Completed event. The endpoint comes from application settings in the
' constructor, and the Url and UseDefaultCredentials properties share a flag that decides whether
' moving away from a local endpoint switches default credentials off.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace welberio.alerter
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AlerterSoap", [Namespace]:="http://tempuri.org/lhn/Alerter")>  _
    Partial Public Class Alerter
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One cached completion callback per operation, all following the same rule: each stays
        ''' Nothing until the first asynchronous call of its operation, which stores a delegate to
        ''' the matching private handler. Later calls reuse the same delegate. The base class calls
        ''' it with an InvokeCompletedEventArgs once the operation has finished.
        ''' </summary>
        Private ZValidateLoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ValidateLoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsOperatorOnlineOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasNewChatterMessagesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasNewChattersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasCallsRequestedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasNewOperatorMessagesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasNewAnnouncementsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogMeOffOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogMeOnOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogErrorOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCurrentVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAlerterPropertiesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Kept apart from the GetAlerterProperties callback because the two operations have
        ''' different result shapes and raise different events.
        ''' </summary>
        Private GetAlerterProperties1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private TodaysStatsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasNewVisitorsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MyOperatorsPanelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetClientIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasNewTicketsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasNewChatsCallsTicketsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller's choice of default credentials must be respected: either after any
        ''' assignment through the UseDefaultCredentials property, or when the constructor finds a
        ''' non-local endpoint. While False, the Url setter may switch default credentials off by
        ''' itself.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Points the proxy at the endpoint stored in settings and decides the first credential
        ''' mode. A local endpoint gets default credentials turned on, but that choice is still
        ''' marked as automatic so a later Url change can undo it. Any other endpoint is marked as
        ''' explicitly chosen, so Url changes never touch the credentials.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowing Url property, not the base one. The flag is still False
            ' at this point, so the setter clears default credentials only if the base URL was
            ' already a local endpoint before this assignment.
            Me.Url = Global.DradaRio.My.MySettings.Default.DradaRio_welberio_alerter_Alerter
            ' Throws a UriFormatException if the configured value is neither Nothing nor empty but
            ' cannot be parsed as an absolute URI, so a bad setting makes construction fail.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' The shadowing property setter also sets useDefaultCredentialsSetExplicitly to
                ' True as a side effect.
                Me.UseDefaultCredentials = true
                ' Must come after the previous line: it undoes the side effect so this automatic
                ' choice stays reversible. Swapping the two lines would leave the flag True and
                ' stop the Url setter from ever clearing the credentials.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote endpoint starts with whatever the base class holds for
                ' UseDefaultCredentials, and the flag stops later Url changes from altering it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that every change of endpoint first checks whether default
        ''' credentials should be dropped. Only callers that use the Alerter type see this logic;
        ''' code that holds the object as its base type sets the base URL directly and skips the
        ''' check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three tests must hold: the current endpoint is local, the credential mode
                ' was chosen automatically, and the new endpoint is not local. Example: moving
                ' from a localhost URL on port 8080 to a remote host, after the constructor had
                ' turned credentials on, switches them off. The same move after a caller assigned
                ' UseDefaultCredentials leaves them unchanged.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so that useDefaultCredentialsSetExplicitly
                    ' stays False. Going through Me.UseDefaultCredentials would mark the choice as
                    ' explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The credential check above has to read the old base URL, so the new value is
                ' stored only after it.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that any assignment, even one that keeps the current value,
        ''' is recorded as an explicit choice that the Url setter will then leave alone.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once set, nothing in this class resets the flag to False, so an explicit choice
                ' lasts for the lifetime of the instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' One Completed event per operation, raised only by that operation's private completion
        ''' handler after an asynchronous call started on this instance. No event fires for the
        ''' blocking methods.
        ''' </summary>
        Public Event ZValidateLoginCompleted As ZValidateLoginCompletedEventHandler
        
        Public Event ValidateLoginCompleted As ValidateLoginCompletedEventHandler
        
        Public Event IsOperatorOnlineCompleted As IsOperatorOnlineCompletedEventHandler
        
        Public Event HasNewChatterMessagesCompleted As HasNewChatterMessagesCompletedEventHandler
        
        Public Event HasNewChattersCompleted As HasNewChattersCompletedEventHandler
        
        Public Event HasCallsRequestedCompleted As HasCallsRequestedCompletedEventHandler
        
        Public Event HasNewOperatorMessagesCompleted As HasNewOperatorMessagesCompletedEventHandler
        
        Public Event HasNewAnnouncementsCompleted As HasNewAnnouncementsCompletedEventHandler
        
        Public Event LogMeOffCompleted As LogMeOffCompletedEventHandler
        
        Public Event LogMeOnCompleted As LogMeOnCompletedEventHandler
        
        Public Event LogErrorCompleted As LogErrorCompletedEventHandler
        
        Public Event GetCurrentVersionCompleted As GetCurrentVersionCompletedEventHandler
        
        Public Event GetAlerterPropertiesCompleted As GetAlerterPropertiesCompletedEventHandler
        
        Public Event GetAlerterProperties1Completed As GetAlerterProperties1CompletedEventHandler
        
        Public Event TodaysStatsCompleted As TodaysStatsCompletedEventHandler
        
        Public Event HasNewVisitorsCompleted As HasNewVisitorsCompletedEventHandler
        
        Public Event MyOperatorsPanelCompleted As MyOperatorsPanelCompletedEventHandler
        
        Public Event GetClientIDCompleted As GetClientIDCompletedEventHandler
        
        Public Event HasNewTicketsCompleted As HasNewTicketsCompletedEventHandler
        
        Public Event HasNewChatsCallsTicketsCompleted As HasNewChatsCallsTicketsCompletedEventHandler
        
        ''' <summary>
        ''' The SOAP action and the request and response namespaces are sent on the wire and must
        ''' match the service. Literal use with wrapped parameters puts the arguments inside one
        ''' element named after the operation. The base class finds this attribute by the method
        ''' name string given to Invoke, so renaming the function without changing that string
        ''' breaks every call, the asynchronous ones included.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/ZValidateLogin", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ZValidateLogin(ByVal sUserName As String, ByVal sPassword As String, ByRef sURL As String, ByRef sLabelText As String, ByRef sLinkText As String) As Long
            ' The arguments go out in declaration order, ByRef ones included with their current
            ' values. A SOAP fault or transport failure comes back from Invoke as an exception, so
            ' the assignments below do not run and the caller's ByRef variables keep what they
            ' passed in.
            Dim results() As Object = Me.Invoke("ZValidateLogin", New Object() {sUserName, sPassword, sURL, sLabelText, sLinkText})
            ' The base class returns the return value at index 0, followed by the ByRef parameters
            ' in declaration order. The three strings therefore sit at indexes 1 to 3, and the
            ' ByVal user name and password are absent from the array.
            sURL = CType(results(1),String)
            sLabelText = CType(results(2),String)
            sLinkText = CType(results(3),String)
            ' Under Option Strict Off, CType converts the boxed value. The declared Long is read
            ' from index 0 only after the ByRef parameters have been filled.
            Return CType(results(0),Long)
        End Function
        
        ''' <summary>
        ''' Same as the overload below with a userState of Nothing. The base class tracks calls that
        ''' are still pending by their userState, so starting a second call this way before the
        ''' first finishes reuses the same Nothing key.
        ''' </summary>
        Public Overloads Sub ZValidateLoginAsync(ByVal sUserName As String, ByVal sPassword As String, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String)
            Me.ZValidateLoginAsync(sUserName, sPassword, sURL, sLabelText, sLinkText, Nothing)
        End Sub
        
        ''' <summary>
        ''' The ByRef parameters of the blocking version become ByVal here. Their values are still
        ''' sent, but the updated values come back only through the event arguments, never into the
        ''' caller's variables.
        ''' </summary>
        Public Overloads Sub ZValidateLoginAsync(ByVal sUserName As String, ByVal sPassword As String, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal userState As Object)
            ' Creates the delegate on the first call only. It is not synchronized, so two threads
            ' starting the first call together may each create one; either delegate points at the
            ' same handler.
            If (Me.ZValidateLoginOperationCompleted Is Nothing) Then
                Me.ZValidateLoginOperationCompleted = AddressOf Me.OnZValidateLoginOperationCompleted
            End If
            ' Returns as soon as the request has been queued. The userState travels with the
            ' operation to the completion event and is also the key that CancelAsync uses.
            Me.InvokeAsync("ZValidateLogin", New Object() {sUserName, sPassword, sURL, sLabelText, sLinkText}, Me.ZValidateLoginOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs built by the base class, with the results array in
        ''' the same layout as the blocking call, any error, the cancelled flag and the caller's
        ''' userState. It wraps them in the operation-specific event arguments.
        ''' </summary>
        Private Sub OnZValidateLoginOperationCompleted(ByVal arg As Object)
            ' ZValidateLoginCompletedEvent is the backing delegate that Visual Basic creates for
            ' the event. When no handler is attached, the handler skips the cast and the
            ' allocation entirely and the result is dropped.
            If (Not (Me.ZValidateLoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array is passed along unchanged, so on success index 0 still
                ' holds the Long and indexes 1 to 3 the three strings.
                RaiseEvent ZValidateLoginCompleted(Me, New ZValidateLoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends only the two credentials and gets a single Long back, with no ByRef outputs,
        ''' unlike ZValidateLogin.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/ValidateLogin", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ValidateLogin(ByVal sUserName As String, ByVal sPassword As String) As Long
            ' Request array of two elements; the response array holds only the return value at
            ' index 0.
            Dim results() As Object = Me.Invoke("ValidateLogin", New Object() {sUserName, sPassword})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub ValidateLoginAsync(ByVal sUserName As String, ByVal sPassword As String)
            Me.ValidateLoginAsync(sUserName, sPassword, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the same lazy-callback and userState rules as the ZValidateLogin starters.
        ''' </summary>
        Public Overloads Sub ValidateLoginAsync(ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.ValidateLoginOperationCompleted Is Nothing) Then
                Me.ValidateLoginOperationCompleted = AddressOf Me.OnValidateLoginOperationCompleted
            End If
            Me.InvokeAsync("ValidateLogin", New Object() {sUserName, sPassword}, Me.ValidateLoginOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The results array handed to the event arguments holds only the Long at index 0.
        ''' </summary>
        Private Sub OnValidateLoginOperationCompleted(ByVal arg As Object)
            If (Not (Me.ValidateLoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ValidateLoginCompleted(Me, New ValidateLoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns a Boolean, and the operator ID is sent as the first element before the user name
        ''' and password, matching the declared parameter order the service expects.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/IsOperatorOnline", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsOperatorOnline(ByVal iOperatorID As Integer, ByVal sUsername As String, ByVal sPassword As String) As Boolean
            Dim results() As Object = Me.Invoke("IsOperatorOnline", New Object() {iOperatorID, sUsername, sPassword})
            ' Index 0 is the only element, since every parameter here is ByVal.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub IsOperatorOnlineAsync(ByVal iOperatorID As Integer, ByVal sUsername As String, ByVal sPassword As String)
            Me.IsOperatorOnlineAsync(iOperatorID, sUsername, sPassword, Nothing)
        End Sub
        
        ''' <summary>
        ''' The operator ID is boxed into the Object array in the same position as in the blocking
        ''' call, so both paths send identical requests.
        ''' </summary>
        Public Overloads Sub IsOperatorOnlineAsync(ByVal iOperatorID As Integer, ByVal sUsername As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.IsOperatorOnlineOperationCompleted Is Nothing) Then
                Me.IsOperatorOnlineOperationCompleted = AddressOf Me.OnIsOperatorOnlineOperationCompleted
            End If
            Me.InvokeAsync("IsOperatorOnline", New Object() {iOperatorID, sUsername, sPassword}, Me.IsOperatorOnlineOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsOperatorOnlineOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsOperatorOnlineCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsOperatorOnlineCompleted(Me, New IsOperatorOnlineCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns a Double together with three strings through ByRef. The operator ID comes first
        ''' and the credentials last, so the three ByRef strings take positions 2 to 4 in the
        ''' request and indexes 1 to 3 in the response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/HasNewChatterMessages", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasNewChatterMessages(ByVal iOperatorID As Integer, ByRef sURL As String, ByRef sLabelText As String, ByRef sLinkText As String, ByVal sUserName As String, ByVal sPassword As String) As Double
            ' The current values of the three ByRef strings are sent as well, so whatever the
            ' caller holds in them reaches the service.
            Dim results() As Object = Me.Invoke("HasNewChatterMessages", New Object() {iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword})
            sURL = CType(results(1),String)
            sLabelText = CType(results(2),String)
            sLinkText = CType(results(3),String)
            ' The Double return comes from index 0. Its meaning is defined by the service, not by
            ' this class.
            Return CType(results(0),Double)
        End Function
        
        Public Overloads Sub HasNewChatterMessagesAsync(ByVal iOperatorID As Integer, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String)
            Me.HasNewChatterMessagesAsync(iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword, Nothing)
        End Sub
        
        ''' <summary>
        ''' As with every starter here, the three strings are sent by value; updated values appear
        ''' only in the event's results.
        ''' </summary>
        Public Overloads Sub HasNewChatterMessagesAsync(ByVal iOperatorID As Integer, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.HasNewChatterMessagesOperationCompleted Is Nothing) Then
                Me.HasNewChatterMessagesOperationCompleted = AddressOf Me.OnHasNewChatterMessagesOperationCompleted
            End If
            Me.InvokeAsync("HasNewChatterMessages", New Object() {iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword}, Me.HasNewChatterMessagesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Builds HasNewChatterMessagesCompletedEventArgs from the raw results, so a handler sees
        ''' the same index layout as the blocking call.
        ''' </summary>
        Private Sub OnHasNewChatterMessagesOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasNewChatterMessagesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasNewChatterMessagesCompleted(Me, New HasNewChatterMessagesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same request and response layout as HasNewChatterMessages: operator ID, three ByRef
        ''' strings, then credentials, with a Double return at index 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/HasNewChatters", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasNewChatters(ByVal iOperatorID As Integer, ByRef sURL As String, ByRef sLabelText As String, ByRef sLinkText As String, ByVal sUserName As String, ByVal sPassword As String) As Double
            Dim results() As Object = Me.Invoke("HasNewChatters", New Object() {iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword})
            sURL = CType(results(1),String)
            sLabelText = CType(results(2),String)
            sLinkText = CType(results(3),String)
            ' Read last, so it is never reached if a cast of one of the strings above throws.
            Return CType(results(0),Double)
        End Function
        
        Public Overloads Sub HasNewChattersAsync(ByVal iOperatorID As Integer, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String)
            Me.HasNewChattersAsync(iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword, Nothing)
        End Sub
        
        ''' <summary>
        ''' Sends the seven-argument overload's values, minus userState, in the same order as the
        ''' blocking call.
        ''' </summary>
        Public Overloads Sub HasNewChattersAsync(ByVal iOperatorID As Integer, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.HasNewChattersOperationCompleted Is Nothing) Then
                Me.HasNewChattersOperationCompleted = AddressOf Me.OnHasNewChattersOperationCompleted
            End If
            Me.InvokeAsync("HasNewChatters", New Object() {iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword}, Me.HasNewChattersOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasNewChattersOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasNewChattersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasNewChattersCompleted(Me, New HasNewChattersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as HasNewChatters and returns a Double. Only the operation name string and
        ''' the SOAP action differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/HasCallsRequested", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasCallsRequested(ByVal iOperatorID As Integer, ByRef sURL As String, ByRef sLabelText As String, ByRef sLinkText As String, ByVal sUserName As String, ByVal sPassword As String) As Double
            Dim results() As Object = Me.Invoke("HasCallsRequested", New Object() {iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword})
            sURL = CType(results(1),String)
            sLabelText = CType(results(2),String)
            sLinkText = CType(results(3),String)
            Return CType(results(0),Double)
        End Function
        
        Public Overloads Sub HasCallsRequestedAsync(ByVal iOperatorID As Integer, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String)
            Me.HasCallsRequestedAsync(iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword, Nothing)
        End Sub
        
        ''' <summary>
        ''' Reuses the cached callback for this operation; the callback fields of other operations
        ''' are never touched.
        ''' </summary>
        Public Overloads Sub HasCallsRequestedAsync(ByVal iOperatorID As Integer, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.HasCallsRequestedOperationCompleted Is Nothing) Then
                Me.HasCallsRequestedOperationCompleted = AddressOf Me.OnHasCallsRequestedOperationCompleted
            End If
            Me.InvokeAsync("HasCallsRequested", New Object() {iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword}, Me.HasCallsRequestedOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once per asynchronous call and only forwards; it does not inspect the error or the
        ''' cancelled flag itself.
        ''' </summary>
        Private Sub OnHasCallsRequestedOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasCallsRequestedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasCallsRequestedCompleted(Me, New HasCallsRequestedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same argument layout as the other polling operations, but the return value is cast to
        ''' Integer instead of Double.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/HasNewOperatorMessages", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasNewOperatorMessages(ByVal iOperatorID As Integer, ByRef sURL As String, ByRef sLabelText As String, ByRef sLinkText As String, ByVal sUserName As String, ByVal sPassword As String) As Integer
            Dim results() As Object = Me.Invoke("HasNewOperatorMessages", New Object() {iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword})
            sURL = CType(results(1),String)
            sLabelText = CType(results(2),String)
            sLinkText = CType(results(3),String)
            ' If the service sends a type that cannot convert to Integer, the cast throws here,
            ' after the three ByRef strings have already been updated.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub HasNewOperatorMessagesAsync(ByVal iOperatorID As Integer, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String)
            Me.HasNewOperatorMessagesAsync(iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword, Nothing)
        End Sub
        
        ''' <summary>
        ''' The operation name string must stay identical to the blocking method's name so the base
        ''' class finds its SOAP attribute.
        ''' </summary>
        Public Overloads Sub HasNewOperatorMessagesAsync(ByVal iOperatorID As Integer, ByVal sURL As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.HasNewOperatorMessagesOperationCompleted Is Nothing) Then
                Me.HasNewOperatorMessagesOperationCompleted = AddressOf Me.OnHasNewOperatorMessagesOperationCompleted
            End If
            Me.InvokeAsync("HasNewOperatorMessages", New Object() {iOperatorID, sURL, sLabelText, sLinkText, sUserName, sPassword}, Me.HasNewOperatorMessagesOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasNewOperatorMessagesOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasNewOperatorMessagesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasNewOperatorMessagesCompleted(Me, New HasNewOperatorMessagesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The ByRef order differs from the other polling calls: the label text comes before the
        ''' URL. The response indexes follow declaration order, not the names, so index 1 here is
        ''' the label text and index 2 is the URL.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/HasNewAnnouncements", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasNewAnnouncements(ByVal iOperatorID As Integer, ByRef sLabelText As String, ByRef surl As String, ByRef sLinkText As String, ByVal sUserName As String, ByVal sPassword As String) As Double
            Dim results() As Object = Me.Invoke("HasNewAnnouncements", New Object() {iOperatorID, sLabelText, surl, sLinkText, sUserName, sPassword})
            ' Index 1 is the label text because sLabelText is the first ByRef parameter in this
            ' signature.
            sLabelText = CType(results(1),String)
            surl = CType(results(2),String)
            sLinkText = CType(results(3),String)
            Return CType(results(0),Double)
        End Function
        
        ''' <summary>
        ''' Keeps the label-before-URL order, so callers must not swap arguments when copying code
        ''' from the other polling starters.
        ''' </summary>
        Public Overloads Sub HasNewAnnouncementsAsync(ByVal iOperatorID As Integer, ByVal sLabelText As String, ByVal surl As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String)
            Me.HasNewAnnouncementsAsync(iOperatorID, sLabelText, surl, sLinkText, sUserName, sPassword, Nothing)
        End Sub
        
        Public Overloads Sub HasNewAnnouncementsAsync(ByVal iOperatorID As Integer, ByVal sLabelText As String, ByVal surl As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.HasNewAnnouncementsOperationCompleted Is Nothing) Then
                Me.HasNewAnnouncementsOperationCompleted = AddressOf Me.OnHasNewAnnouncementsOperationCompleted
            End If
            Me.InvokeAsync("HasNewAnnouncements", New Object() {iOperatorID, sLabelText, surl, sLinkText, sUserName, sPassword}, Me.HasNewAnnouncementsOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasNewAnnouncementsOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasNewAnnouncementsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasNewAnnouncementsCompleted(Me, New HasNewAnnouncementsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Void operation: nothing comes back, so the result of Invoke is ignored and success means
        ''' only that no exception was thrown.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/LogMeOff", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub LogMeOff(ByVal iOperatorID As Integer, ByVal sUserName As String, ByVal sPassword As String)
            ' A fault or network error still throws, because Invoke raises it before returning.
            Me.Invoke("LogMeOff", New Object() {iOperatorID, sUserName, sPassword})
        End Sub
        
        Public Overloads Sub LogMeOffAsync(ByVal iOperatorID As Integer, ByVal sUserName As String, ByVal sPassword As String)
            Me.LogMeOffAsync(iOperatorID, sUserName, sPassword, Nothing)
        End Sub
        
        Public Overloads Sub LogMeOffAsync(ByVal iOperatorID As Integer, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.LogMeOffOperationCompleted Is Nothing) Then
                Me.LogMeOffOperationCompleted = AddressOf Me.OnLogMeOffOperationCompleted
            End If
            Me.InvokeAsync("LogMeOff", New Object() {iOperatorID, sUserName, sPassword}, Me.LogMeOffOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' With no return value, the event uses the plain AsyncCompletedEventArgs carrying only the
        ''' error, the cancelled flag and the userState; any results array is dropped.
        ''' </summary>
        Private Sub OnLogMeOffOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogMeOffCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LogMeOffCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as LogMeOff: three ByVal arguments and nothing returned. Any result is
        ''' observed only as the absence of an exception.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/LogMeOn", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub LogMeOn(ByVal iOperatorID As Integer, ByVal sUserName As String, ByVal sPassword As String)
            Me.Invoke("LogMeOn", New Object() {iOperatorID, sUserName, sPassword})
        End Sub
        
        Public Overloads Sub LogMeOnAsync(ByVal iOperatorID As Integer, ByVal sUserName As String, ByVal sPassword As String)
            Me.LogMeOnAsync(iOperatorID, sUserName, sPassword, Nothing)
        End Sub
        
        Public Overloads Sub LogMeOnAsync(ByVal iOperatorID As Integer, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.LogMeOnOperationCompleted Is Nothing) Then
                Me.LogMeOnOperationCompleted = AddressOf Me.OnLogMeOnOperationCompleted
            End If
            Me.InvokeAsync("LogMeOn", New Object() {iOperatorID, sUserName, sPassword}, Me.LogMeOnOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' As with LogMeOff, handlers get only the error, the cancelled flag and the userState.
        ''' </summary>
        Private Sub OnLogMeOnOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogMeOnCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LogMeOnCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends four strings with no operator ID or credentials, unlike the operator-specific
        ''' calls, and returns nothing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/LogError", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub LogError(ByVal App As String, ByVal ErrN As String, ByVal ErrDesc As String, ByVal Notes As String)
            ' A failure to send is not caught here; the exception reaches the caller.
            Me.Invoke("LogError", New Object() {App, ErrN, ErrDesc, Notes})
        End Sub
        
        Public Overloads Sub LogErrorAsync(ByVal App As String, ByVal ErrN As String, ByVal ErrDesc As String, ByVal Notes As String)
            Me.LogErrorAsync(App, ErrN, ErrDesc, Notes, Nothing)
        End Sub
        
        ''' <summary>
        ''' The four strings are sent in the order App, ErrN, ErrDesc, Notes, which must match the
        ''' service's parameter order.
        ''' </summary>
        Public Overloads Sub LogErrorAsync(ByVal App As String, ByVal ErrN As String, ByVal ErrDesc As String, ByVal Notes As String, ByVal userState As Object)
            If (Me.LogErrorOperationCompleted Is Nothing) Then
                Me.LogErrorOperationCompleted = AddressOf Me.OnLogErrorOperationCompleted
            End If
            Me.InvokeAsync("LogError", New Object() {App, ErrN, ErrDesc, Notes}, Me.LogErrorOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Uses AsyncCompletedEventArgs because the operation has no results to pass on.
        ''' </summary>
        Private Sub OnLogErrorOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogErrorCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LogErrorCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends no arguments and returns one string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/GetCurrentVersion", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCurrentVersion() As String
            ' New Object(-1) {} creates an empty array, because Visual Basic bounds name the upper
            ' index: an upper bound of -1 gives zero elements.
            Dim results() As Object = Me.Invoke("GetCurrentVersion", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetCurrentVersionAsync()
            Me.GetCurrentVersionAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetCurrentVersionAsync(ByVal userState As Object)
            If (Me.GetCurrentVersionOperationCompleted Is Nothing) Then
                Me.GetCurrentVersionOperationCompleted = AddressOf Me.OnGetCurrentVersionOperationCompleted
            End If
            ' Also sends the empty argument array; only the userState tells concurrent calls
            ' apart.
            Me.InvokeAsync("GetCurrentVersion", New Object(-1) {}, Me.GetCurrentVersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCurrentVersionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCurrentVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCurrentVersionCompleted(Me, New GetCurrentVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' A Sub with two ByRef strings. Since there is no return value, the outputs start at index
        ''' 0 instead of index 1.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/GetAlerterProperties", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub GetAlerterProperties(ByRef sVersion As String, ByRef sPokeINURL As String)
            ' The incoming values of both strings are sent as request elements as well.
            Dim results() As Object = Me.Invoke("GetAlerterProperties", New Object() {sVersion, sPokeINURL})
            ' Index 0 is the first ByRef parameter, not a return value. Reading from index 1 as
            ' the functions do would lose sVersion and read past the end for the second output.
            sVersion = CType(results(0),String)
            sPokeINURL = CType(results(1),String)
        End Sub
        
        ''' <summary>
        ''' Both strings are sent by value; the event's results array holds the two returned values
        ''' at indexes 0 and 1.
        ''' </summary>
        Public Overloads Sub GetAlerterPropertiesAsync(ByVal sVersion As String, ByVal sPokeINURL As String)
            Me.GetAlerterPropertiesAsync(sVersion, sPokeINURL, Nothing)
        End Sub
        
        Public Overloads Sub GetAlerterPropertiesAsync(ByVal sVersion As String, ByVal sPokeINURL As String, ByVal userState As Object)
            If (Me.GetAlerterPropertiesOperationCompleted Is Nothing) Then
                Me.GetAlerterPropertiesOperationCompleted = AddressOf Me.OnGetAlerterPropertiesOperationCompleted
            End If
            Me.InvokeAsync("GetAlerterProperties", New Object() {sVersion, sPokeINURL}, Me.GetAlerterPropertiesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAlerterPropertiesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAlerterPropertiesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetAlerterPropertiesCompleted(Me, New GetAlerterPropertiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Like GetAlerterProperties, but with a leading ByVal client version. That value is sent
        ''' and does not appear in the response array, so the two outputs still sit at indexes 0 and
        ''' 1.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/GetAlerterProperties1", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub GetAlerterProperties1(ByVal clientVersion As String, ByRef sVersion As String, ByRef sPokeINURL As String)
            ' Three request elements, two response elements.
            Dim results() As Object = Me.Invoke("GetAlerterProperties1", New Object() {clientVersion, sVersion, sPokeINURL})
            sVersion = CType(results(0),String)
            sPokeINURL = CType(results(1),String)
        End Sub
        
        Public Overloads Sub GetAlerterProperties1Async(ByVal clientVersion As String, ByVal sVersion As String, ByVal sPokeINURL As String)
            Me.GetAlerterProperties1Async(clientVersion, sVersion, sPokeINURL, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the call on its own cached callback and event, separate from
        ''' GetAlerterProperties, so the two can be told apart.
        ''' </summary>
        Public Overloads Sub GetAlerterProperties1Async(ByVal clientVersion As String, ByVal sVersion As String, ByVal sPokeINURL As String, ByVal userState As Object)
            If (Me.GetAlerterProperties1OperationCompleted Is Nothing) Then
                Me.GetAlerterProperties1OperationCompleted = AddressOf Me.OnGetAlerterProperties1OperationCompleted
            End If
            Me.InvokeAsync("GetAlerterProperties1", New Object() {clientVersion, sVersion, sPokeINURL}, Me.GetAlerterProperties1OperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAlerterProperties1OperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAlerterProperties1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetAlerterProperties1Completed(Me, New GetAlerterProperties1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends four ByVal inputs (operator ID, local time, user name, password) and eleven ByRef
        ''' counters and strings, and returns a Boolean. The request therefore has 15 elements and
        ''' the response 12: the Boolean at index 0 and the eleven outputs at indexes 1 to 11.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/TodaysStats", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TodaysStats(ByVal iOperatorID As Integer, ByVal LocalTime As Date, ByVal sUsername As String, ByVal sPassword As String, ByRef iVisitors As Integer, ByRef iPageViews As Integer, ByRef iChatSessions As Integer, ByRef iCallRequests As Integer, ByRef iTickets As Integer, ByRef sCompanyName As String, ByRef iVisitorsHour As Integer, ByRef iPageViewsHour As Integer, ByRef iChatSessionsHour As Integer, ByRef iCallRequestsHour As Integer, ByRef iTicketsHour As Integer) As Boolean
            ' The initial values of all eleven ByRef outputs are sent along with the inputs.
            Dim results() As Object = Me.Invoke("TodaysStats", New Object() {iOperatorID, LocalTime, sUsername, sPassword, iVisitors, iPageViews, iChatSessions, iCallRequests, iTickets, sCompanyName, iVisitorsHour, iPageViewsHour, iChatSessionsHour, iCallRequestsHour, iTicketsHour})
            ' Counting starts after the four ByVal inputs: iVisitors, the first ByRef parameter,
            ' is index 1, and iTicketsHour, the eleventh, is index 11.
            iVisitors = CType(results(1),Integer)
            iPageViews = CType(results(2),Integer)
            iChatSessions = CType(results(3),Integer)
            iCallRequests = CType(results(4),Integer)
            iTickets = CType(results(5),Integer)
            ' The only string among the outputs. It sits at index 6 because it comes after the
            ' five daily counters in the signature.
            sCompanyName = CType(results(6),String)
            iVisitorsHour = CType(results(7),Integer)
            iPageViewsHour = CType(results(8),Integer)
            iChatSessionsHour = CType(results(9),Integer)
            iCallRequestsHour = CType(results(10),Integer)
            iTicketsHour = CType(results(11),Integer)
            ' The Boolean is read last, after all eleven outputs have been copied into the
            ' caller's variables.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub TodaysStatsAsync(ByVal iOperatorID As Integer, ByVal LocalTime As Date, ByVal sUsername As String, ByVal sPassword As String, ByVal iVisitors As Integer, ByVal iPageViews As Integer, ByVal iChatSessions As Integer, ByVal iCallRequests As Integer, ByVal iTickets As Integer, ByVal sCompanyName As String, ByVal iVisitorsHour As Integer, ByVal iPageViewsHour As Integer, ByVal iChatSessionsHour As Integer, ByVal iCallRequestsHour As Integer, ByVal iTicketsHour As Integer)
            Me.TodaysStatsAsync(iOperatorID, LocalTime, sUsername, sPassword, iVisitors, iPageViews, iChatSessions, iCallRequests, iTickets, sCompanyName, iVisitorsHour, iPageViewsHour, iChatSessionsHour, iCallRequestsHour, iTicketsHour, Nothing)
        End Sub
        
        ''' <summary>
        ''' Sixteen parameters: the fifteen request values in blocking-call order, plus userState.
        ''' Reordering any of them silently sends values to the wrong service parameter.
        ''' </summary>
        Public Overloads Sub TodaysStatsAsync(ByVal iOperatorID As Integer, ByVal LocalTime As Date, ByVal sUsername As String, ByVal sPassword As String, ByVal iVisitors As Integer, ByVal iPageViews As Integer, ByVal iChatSessions As Integer, ByVal iCallRequests As Integer, ByVal iTickets As Integer, ByVal sCompanyName As String, ByVal iVisitorsHour As Integer, ByVal iPageViewsHour As Integer, ByVal iChatSessionsHour As Integer, ByVal iCallRequestsHour As Integer, ByVal iTicketsHour As Integer, ByVal userState As Object)
            If (Me.TodaysStatsOperationCompleted Is Nothing) Then
                Me.TodaysStatsOperationCompleted = AddressOf Me.OnTodaysStatsOperationCompleted
            End If
            Me.InvokeAsync("TodaysStats", New Object() {iOperatorID, LocalTime, sUsername, sPassword, iVisitors, iPageViews, iChatSessions, iCallRequests, iTickets, sCompanyName, iVisitorsHour, iPageViewsHour, iChatSessionsHour, iCallRequestsHour, iTicketsHour}, Me.TodaysStatsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handlers must read the eleven outputs from the results at the same indexes 1 to 11 that
        ''' the blocking method uses.
        ''' </summary>
        Private Sub OnTodaysStatsOperationCompleted(ByVal arg As Object)
            If (Not (Me.TodaysStatsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent TodaysStatsCompleted(Me, New TodaysStatsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Adds a ByVal Double, VisitorGUID, after the operator ID. Being ByVal, it is absent from
        ''' the response, so the three ByRef strings still map to indexes 1 to 3, with the URL
        ''' first.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/HasNewVisitors", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasNewVisitors(ByVal iOperatorID As Integer, ByVal VisitorGUID As Double, ByRef surl As String, ByRef sLabelText As String, ByRef sLinkText As String, ByVal sUserName As String, ByVal sPassword As String) As Double
            ' Seven request elements; the response holds the Double return and three strings.
            Dim results() As Object = Me.Invoke("HasNewVisitors", New Object() {iOperatorID, VisitorGUID, surl, sLabelText, sLinkText, sUserName, sPassword})
            surl = CType(results(1),String)
            sLabelText = CType(results(2),String)
            sLinkText = CType(results(3),String)
            Return CType(results(0),Double)
        End Function
        
        Public Overloads Sub HasNewVisitorsAsync(ByVal iOperatorID As Integer, ByVal VisitorGUID As Double, ByVal surl As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String)
            Me.HasNewVisitorsAsync(iOperatorID, VisitorGUID, surl, sLabelText, sLinkText, sUserName, sPassword, Nothing)
        End Sub
        
        ''' <summary>
        ''' Sends VisitorGUID in the second position, matching the blocking call.
        ''' </summary>
        Public Overloads Sub HasNewVisitorsAsync(ByVal iOperatorID As Integer, ByVal VisitorGUID As Double, ByVal surl As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.HasNewVisitorsOperationCompleted Is Nothing) Then
                Me.HasNewVisitorsOperationCompleted = AddressOf Me.OnHasNewVisitorsOperationCompleted
            End If
            Me.InvokeAsync("HasNewVisitors", New Object() {iOperatorID, VisitorGUID, surl, sLabelText, sLinkText, sUserName, sPassword}, Me.HasNewVisitorsOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasNewVisitorsOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasNewVisitorsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasNewVisitorsCompleted(Me, New HasNewVisitorsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends no arguments and returns one string, like GetCurrentVersion.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/MyOperatorsPanel", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MyOperatorsPanel() As String
            ' Uses the same zero-length array form as GetCurrentVersion.
            Dim results() As Object = Me.Invoke("MyOperatorsPanel", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub MyOperatorsPanelAsync()
            Me.MyOperatorsPanelAsync(Nothing)
        End Sub
        
        Public Overloads Sub MyOperatorsPanelAsync(ByVal userState As Object)
            If (Me.MyOperatorsPanelOperationCompleted Is Nothing) Then
                Me.MyOperatorsPanelOperationCompleted = AddressOf Me.OnMyOperatorsPanelOperationCompleted
            End If
            Me.InvokeAsync("MyOperatorsPanel", New Object(-1) {}, Me.MyOperatorsPanelOperationCompleted, userState)
        End Sub
        
        Private Sub OnMyOperatorsPanelOperationCompleted(ByVal arg As Object)
            If (Not (Me.MyOperatorsPanelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MyOperatorsPanelCompleted(Me, New MyOperatorsPanelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one string and returns a Double, with no ByRef outputs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/GetClientID", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetClientID(ByVal sLHNUserName As String) As Double
            ' Request of one element; the response holds only index 0.
            Dim results() As Object = Me.Invoke("GetClientID", New Object() {sLHNUserName})
            Return CType(results(0),Double)
        End Function
        
        Public Overloads Sub GetClientIDAsync(ByVal sLHNUserName As String)
            Me.GetClientIDAsync(sLHNUserName, Nothing)
        End Sub
        
        Public Overloads Sub GetClientIDAsync(ByVal sLHNUserName As String, ByVal userState As Object)
            If (Me.GetClientIDOperationCompleted Is Nothing) Then
                Me.GetClientIDOperationCompleted = AddressOf Me.OnGetClientIDOperationCompleted
            End If
            Me.InvokeAsync("GetClientID", New Object() {sLHNUserName}, Me.GetClientIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetClientIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetClientIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetClientIDCompleted(Me, New GetClientIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same argument layout as the other polling calls, URL first, but the return value is cast
        ''' to Short.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/HasNewTickets", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasNewTickets(ByVal iOperatorID As Integer, ByRef surl As String, ByRef sLabelText As String, ByRef sLinkText As String, ByVal sUserName As String, ByVal sPassword As String) As Short
            Dim results() As Object = Me.Invoke("HasNewTickets", New Object() {iOperatorID, surl, sLabelText, sLinkText, sUserName, sPassword})
            surl = CType(results(1),String)
            sLabelText = CType(results(2),String)
            sLinkText = CType(results(3),String)
            ' A returned value outside the Short range makes this cast throw after the strings
            ' have already been assigned.
            Return CType(results(0),Short)
        End Function
        
        Public Overloads Sub HasNewTicketsAsync(ByVal iOperatorID As Integer, ByVal surl As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String)
            Me.HasNewTicketsAsync(iOperatorID, surl, sLabelText, sLinkText, sUserName, sPassword, Nothing)
        End Sub
        
        Public Overloads Sub HasNewTicketsAsync(ByVal iOperatorID As Integer, ByVal surl As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.HasNewTicketsOperationCompleted Is Nothing) Then
                Me.HasNewTicketsOperationCompleted = AddressOf Me.OnHasNewTicketsOperationCompleted
            End If
            Me.InvokeAsync("HasNewTickets", New Object() {iOperatorID, surl, sLabelText, sLinkText, sUserName, sPassword}, Me.HasNewTicketsOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasNewTicketsOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasNewTicketsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasNewTicketsCompleted(Me, New HasNewTicketsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape and Short return as HasNewTickets. Only the operation name string and the
        ''' SOAP action differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/lhn/Alerter/HasNewChatsCallsTickets", RequestNamespace:="http://tempuri.org/lhn/Alerter", ResponseNamespace:="http://tempuri.org/lhn/Alerter", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasNewChatsCallsTickets(ByVal iOperatorID As Integer, ByRef surl As String, ByRef sLabelText As String, ByRef sLinkText As String, ByVal sUserName As String, ByVal sPassword As String) As Short
            Dim results() As Object = Me.Invoke("HasNewChatsCallsTickets", New Object() {iOperatorID, surl, sLabelText, sLinkText, sUserName, sPassword})
            surl = CType(results(1),String)
            sLabelText = CType(results(2),String)
            sLinkText = CType(results(3),String)
            ' As with HasNewTickets, the Short is read only after the ByRef strings have been
            ' updated.
            Return CType(results(0),Short)
        End Function
        
        Public Overloads Sub HasNewChatsCallsTicketsAsync(ByVal iOperatorID As Integer, ByVal surl As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String)
            Me.HasNewChatsCallsTicketsAsync(iOperatorID, surl, sLabelText, sLinkText, sUserName, sPassword, Nothing)
        End Sub
        
        Public Overloads Sub HasNewChatsCallsTicketsAsync(ByVal iOperatorID As Integer, ByVal surl As String, ByVal sLabelText As String, ByVal sLinkText As String, ByVal sUserName As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.HasNewChatsCallsTicketsOperationCompleted Is Nothing) Then
                Me.HasNewChatsCallsTicketsOperationCompleted = AddressOf Me.OnHasNewChatsCallsTicketsOperationCompleted
            End If
            ' Uses its own cached callback, so its completions never reach the HasNewTickets
            ' event.
            Me.InvokeAsync("HasNewChatsCallsTickets", New Object() {iOperatorID, surl, sLabelText, sLinkText, sUserName, sPassword}, Me.HasNewChatsCallsTicketsOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasNewChatsCallsTicketsOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasNewChatsCallsTicketsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasNewChatsCallsTicketsCompleted(Me, New HasNewChatsCallsTicketsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base method but only forwards to it. It cancels the pending operation that was
        ''' started with the same userState object; calls started without a state share the Nothing
        ''' key.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL counts as not local rather than failing, so the Url setter can test
            ' the base URL before one has been assigned.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Any other string must be an absolute URI, or this constructor throws and the
            ' exception leaves the property setter or constructor that called this.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host comparison ignores case, so LOCALHOST and localhost both match, but it does
            ' not resolve names or recognise loopback addresses.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Every remote host, and localhost on a port below 1024, ends up here.
            Return false
        End Function
    End Class
    
End Namespace
