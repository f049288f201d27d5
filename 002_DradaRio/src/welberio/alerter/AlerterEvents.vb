Option Strict Off
Option Explicit On

Namespace welberio.alerter

    ''' <summary>
    ''' The results of an asynchronous call: the return value first, then the ByRef outputs.
    ''' </summary>
    Public MustInherit Class ResultsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Protected Function Item(ByVal index As Integer) As Object
            Me.RaiseExceptionIfNecessary()
            Return Me.results(index)
        End Function
    End Class

    Public Delegate Sub ZValidateLoginCompletedEventHandler(ByVal sender As Object, ByVal e As ZValidateLoginCompletedEventArgs)

    Public Class ZValidateLoginCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub ValidateLoginCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateLoginCompletedEventArgs)

    Public Class ValidateLoginCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub IsOperatorOnlineCompletedEventHandler(ByVal sender As Object, ByVal e As IsOperatorOnlineCompletedEventArgs)

    Public Class IsOperatorOnlineCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Return CType(Item(0), Boolean)
            End Get
        End Property
    End Class

    Public Delegate Sub HasNewChatterMessagesCompletedEventHandler(ByVal sender As Object, ByVal e As HasNewChatterMessagesCompletedEventArgs)

    Public Class HasNewChatterMessagesCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub HasNewChattersCompletedEventHandler(ByVal sender As Object, ByVal e As HasNewChattersCompletedEventArgs)

    Public Class HasNewChattersCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub HasCallsRequestedCompletedEventHandler(ByVal sender As Object, ByVal e As HasCallsRequestedCompletedEventArgs)

    Public Class HasCallsRequestedCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub HasNewOperatorMessagesCompletedEventHandler(ByVal sender As Object, ByVal e As HasNewOperatorMessagesCompletedEventArgs)

    Public Class HasNewOperatorMessagesCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub HasNewAnnouncementsCompletedEventHandler(ByVal sender As Object, ByVal e As HasNewAnnouncementsCompletedEventArgs)

    Public Class HasNewAnnouncementsCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub LogMeOffCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    Public Delegate Sub LogMeOnCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    Public Delegate Sub LogErrorCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    Public Delegate Sub GetCurrentVersionCompletedEventHandler(ByVal sender As Object, ByVal e As GetCurrentVersionCompletedEventArgs)

    Public Class GetCurrentVersionCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub GetAlerterPropertiesCompletedEventHandler(ByVal sender As Object, ByVal e As GetAlerterPropertiesCompletedEventArgs)

    Public Class GetAlerterPropertiesCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub GetAlerterProperties1CompletedEventHandler(ByVal sender As Object, ByVal e As GetAlerterProperties1CompletedEventArgs)

    Public Class GetAlerterProperties1CompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub TodaysStatsCompletedEventHandler(ByVal sender As Object, ByVal e As TodaysStatsCompletedEventArgs)

    Public Class TodaysStatsCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub HasNewVisitorsCompletedEventHandler(ByVal sender As Object, ByVal e As HasNewVisitorsCompletedEventArgs)

    Public Class HasNewVisitorsCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub MyOperatorsPanelCompletedEventHandler(ByVal sender As Object, ByVal e As MyOperatorsPanelCompletedEventArgs)

    Public Class MyOperatorsPanelCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub GetClientIDCompletedEventHandler(ByVal sender As Object, ByVal e As GetClientIDCompletedEventArgs)

    Public Class GetClientIDCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub HasNewTicketsCompletedEventHandler(ByVal sender As Object, ByVal e As HasNewTicketsCompletedEventArgs)

    Public Class HasNewTicketsCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Delegate Sub HasNewChatsCallsTicketsCompletedEventHandler(ByVal sender As Object, ByVal e As HasNewChatsCallsTicketsCompletedEventArgs)

    Public Class HasNewChatsCallsTicketsCompletedEventArgs
        Inherits ResultsCompletedEventArgs

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub

        Public ReadOnly Property Result() As Short
            Get
                Return CType(Item(0), Short)
            End Get
        End Property
        Public ReadOnly Property surl() As String
            Get
                Return CType(Item(1), String)
            End Get
        End Property
        Public ReadOnly Property sLabelText() As String
            Get
                Return CType(Item(2), String)
            End Get
        End Property
        Public ReadOnly Property sLinkText() As String
            Get
                Return CType(Item(3), String)
            End Get
        End Property
    End Class

End Namespace
