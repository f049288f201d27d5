''' <summary>
''' The typed DataSet of the settings file: one table Main holding one row.
''' </summary>
Partial Public Class Settings
    Inherits DataSet

    Public ReadOnly Main As MainDataTable

    Public Sub New()
        Me.DataSetName = "Settings"
        Main = New MainDataTable()
        Me.Tables.Add(Main)
    End Sub

    Public Class MainDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("Main")
            Columns.Add("Username", GetType(String))
            Columns.Add("Password", GetType(String))
            Columns.Add("RememberME", GetType(Boolean))
            Columns.Add("LogOFFTime", GetType(String))
            Columns.Add("ProxyUserName", GetType(String))
            Columns.Add("ProxyPassword", GetType(String))
            Columns.Add("ProxyDomain", GetType(String))
            Columns.Add("UseDefaultProxy", GetType(Integer))
            Columns.Add("ProxyPort", GetType(Integer))
            Columns.Add("ProxyIP1", GetType(String))
            Columns.Add("ProxyIP2", GetType(String))
            Columns.Add("ProxyIP3", GetType(String))
            Columns.Add("ProxyIP4", GetType(String))
            Columns.Add("SpeechSpeaker", GetType(Integer))
            Columns.Add("AlertType", GetType(Integer))
            Columns.Add("ShowStats", GetType(Integer))
            Columns.Add("NewVisitorAlert", GetType(Integer))
            Columns.Add("NewTicketAlert", GetType(Integer))
            Columns.Add("AutoOnline", GetType(Integer))
            Columns.Add("LogOffOnLock", GetType(Integer))
        End Sub

        Public Function NewMainRow() As MainRow
            Return CType(NewRow(), MainRow)
        End Function

        Public Sub AddMainRow(ByVal row As MainRow)
            Rows.Add(row)
        End Sub

        Protected Overrides Function GetRowType() As Type
            Return GetType(MainRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New MainRow(builder)
        End Function
    End Class

    Public Class MainRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property Username() As String
            Get
                Return CType(Me("Username"), String)
            End Get
            Set(ByVal value As String)
                Me("Username") = value
            End Set
        End Property

        Public Function IsUsernameNull() As Boolean
            Return IsNull("Username")
        End Function

        Public Sub SetUsernameNull()
            Me("Username") = Convert.DBNull
        End Sub

        Public Property Password() As String
            Get
                Return CType(Me("Password"), String)
            End Get
            Set(ByVal value As String)
                Me("Password") = value
            End Set
        End Property

        Public Function IsPasswordNull() As Boolean
            Return IsNull("Password")
        End Function

        Public Sub SetPasswordNull()
            Me("Password") = Convert.DBNull
        End Sub

        Public Property RememberME() As Boolean
            Get
                Return CType(Me("RememberME"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("RememberME") = value
            End Set
        End Property

        Public Function IsRememberMENull() As Boolean
            Return IsNull("RememberME")
        End Function

        Public Sub SetRememberMENull()
            Me("RememberME") = Convert.DBNull
        End Sub

        Public Property LogOFFTime() As String
            Get
                Return CType(Me("LogOFFTime"), String)
            End Get
            Set(ByVal value As String)
                Me("LogOFFTime") = value
            End Set
        End Property

        Public Function IsLogOFFTimeNull() As Boolean
            Return IsNull("LogOFFTime")
        End Function

        Public Sub SetLogOFFTimeNull()
            Me("LogOFFTime") = Convert.DBNull
        End Sub

        Public Property ProxyUserName() As String
            Get
                Return CType(Me("ProxyUserName"), String)
            End Get
            Set(ByVal value As String)
                Me("ProxyUserName") = value
            End Set
        End Property

        Public Function IsProxyUserNameNull() As Boolean
            Return IsNull("ProxyUserName")
        End Function

        Public Sub SetProxyUserNameNull()
            Me("ProxyUserName") = Convert.DBNull
        End Sub

        Public Property ProxyPassword() As String
            Get
                Return CType(Me("ProxyPassword"), String)
            End Get
            Set(ByVal value As String)
                Me("ProxyPassword") = value
            End Set
        End Property

        Public Function IsProxyPasswordNull() As Boolean
            Return IsNull("ProxyPassword")
        End Function

        Public Sub SetProxyPasswordNull()
            Me("ProxyPassword") = Convert.DBNull
        End Sub

        Public Property ProxyDomain() As String
            Get
                Return CType(Me("ProxyDomain"), String)
            End Get
            Set(ByVal value As String)
                Me("ProxyDomain") = value
            End Set
        End Property

        Public Function IsProxyDomainNull() As Boolean
            Return IsNull("ProxyDomain")
        End Function

        Public Sub SetProxyDomainNull()
            Me("ProxyDomain") = Convert.DBNull
        End Sub

        Public Property UseDefaultProxy() As Integer
            Get
                Return CType(Me("UseDefaultProxy"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("UseDefaultProxy") = value
            End Set
        End Property

        Public Function IsUseDefaultProxyNull() As Boolean
            Return IsNull("UseDefaultProxy")
        End Function

        Public Sub SetUseDefaultProxyNull()
            Me("UseDefaultProxy") = Convert.DBNull
        End Sub

        Public Property ProxyPort() As Integer
            Get
                Return CType(Me("ProxyPort"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ProxyPort") = value
            End Set
        End Property

        Public Function IsProxyPortNull() As Boolean
            Return IsNull("ProxyPort")
        End Function

        Public Sub SetProxyPortNull()
            Me("ProxyPort") = Convert.DBNull
        End Sub

        Public Property ProxyIP1() As String
            Get
                Return CType(Me("ProxyIP1"), String)
            End Get
            Set(ByVal value As String)
                Me("ProxyIP1") = value
            End Set
        End Property

        Public Function IsProxyIP1Null() As Boolean
            Return IsNull("ProxyIP1")
        End Function

        Public Sub SetProxyIP1Null()
            Me("ProxyIP1") = Convert.DBNull
        End Sub

        Public Property ProxyIP2() As String
            Get
                Return CType(Me("ProxyIP2"), String)
            End Get
            Set(ByVal value As String)
                Me("ProxyIP2") = value
            End Set
        End Property

        Public Function IsProxyIP2Null() As Boolean
            Return IsNull("ProxyIP2")
        End Function

        Public Sub SetProxyIP2Null()
            Me("ProxyIP2") = Convert.DBNull
        End Sub

        Public Property ProxyIP3() As String
            Get
                Return CType(Me("ProxyIP3"), String)
            End Get
            Set(ByVal value As String)
                Me("ProxyIP3") = value
            End Set
        End Property

        Public Function IsProxyIP3Null() As Boolean
            Return IsNull("ProxyIP3")
        End Function

        Public Sub SetProxyIP3Null()
            Me("ProxyIP3") = Convert.DBNull
        End Sub

        Public Property ProxyIP4() As String
            Get
                Return CType(Me("ProxyIP4"), String)
            End Get
            Set(ByVal value As String)
                Me("ProxyIP4") = value
            End Set
        End Property

        Public Function IsProxyIP4Null() As Boolean
            Return IsNull("ProxyIP4")
        End Function

        Public Sub SetProxyIP4Null()
            Me("ProxyIP4") = Convert.DBNull
        End Sub

        Public Property SpeechSpeaker() As Integer
            Get
                Return CType(Me("SpeechSpeaker"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("SpeechSpeaker") = value
            End Set
        End Property

        Public Function IsSpeechSpeakerNull() As Boolean
            Return IsNull("SpeechSpeaker")
        End Function

        Public Property AlertType() As Integer
            Get
                Return CType(Me("AlertType"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("AlertType") = value
            End Set
        End Property

        Public Function IsAlertTypeNull() As Boolean
            Return IsNull("AlertType")
        End Function

        Public Property ShowStats() As Integer
            Get
                Return CType(Me("ShowStats"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ShowStats") = value
            End Set
        End Property

        Public Function IsShowStatsNull() As Boolean
            Return IsNull("ShowStats")
        End Function

        Public Property NewVisitorAlert() As Integer
            Get
                Return CType(Me("NewVisitorAlert"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("NewVisitorAlert") = value
            End Set
        End Property

        Public Function IsNewVisitorAlertNull() As Boolean
            Return IsNull("NewVisitorAlert")
        End Function

        Public Property NewTicketAlert() As Integer
            Get
                Return CType(Me("NewTicketAlert"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("NewTicketAlert") = value
            End Set
        End Property

        Public Function IsNewTicketAlertNull() As Boolean
            Return IsNull("NewTicketAlert")
        End Function

        Public Property AutoOnline() As Integer
            Get
                Return CType(Me("AutoOnline"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("AutoOnline") = value
            End Set
        End Property

        Public Function IsAutoOnlineNull() As Boolean
            Return IsNull("AutoOnline")
        End Function

        Public Property LogOffOnLock() As Integer
            Get
                Return CType(Me("LogOffOnLock"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("LogOffOnLock") = value
            End Set
        End Property

        Public Function IsLogOffOnLockNull() As Boolean
            Return IsNull("LogOffOnLock")
        End Function
    End Class

End Class
