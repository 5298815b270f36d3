' Sends the rows of a database table to a REST endpoint as a workflow activity step. Execute opens
' a transaction on the "FM" data source. It has APIRequestHelper group the table named in
' EndpointTable into batched requests for EndpointURL. Each request goes out through one
' APIConsumer built from the proxy and credential settings. The commit comes only after every
' request is sent; any exception is logged, rolled back and rethrown.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Data
Imports System.DirectoryServices.Protocols
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.JalreBex
Imports TORTERIO.BLL.API
Imports TORTERIO.Crypto

<Serializable()> _
    Public Class TableToREST
        Inherits Activity
        Public Shared EndpointNameProperty As DependencyProperty = DependencyProperty.Register("EndpointName", GetType(String), GetType(TableToREST))
        Public Property EndpointName() As String
            Get
                Return CType(Me.GetValue(TableToREST.EndpointNameProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(TableToREST.EndpointNameProperty, value)
            End Set
        End Property
        Public Shared EndpointURLProperty As DependencyProperty = DependencyProperty.Register("EndpointURL", GetType(String), GetType(TableToREST))
        Public Property EndpointURL() As String
            Get
                Return CType(Me.GetValue(TableToREST.EndpointURLProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(TableToREST.EndpointURLProperty, value)
            End Set
        End Property


        Public Shared EndpointTableProperty As DependencyProperty = DependencyProperty.Register("EndpointTable", GetType(String), GetType(TableToREST))
        Public Property EndpointTable() As String
            Get
                Return CType(Me.GetValue(TableToREST.EndpointTableProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(TableToREST.EndpointTableProperty, value)
            End Set
        End Property

        Public Shared UserNameProperty As DependencyProperty = DependencyProperty.Register("UserName", GetType(String), GetType(TableToREST))
        Public Property UserName() As String
            Get
                Return CType(Me.GetValue(TableToREST.UserNameProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(TableToREST.UserNameProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Holds only the encrypted form: the setter passes each non-null value through
        ''' AESCrypto.EncryptByPassword, and the getter returns that stored result, never the clear
        ''' text. Assigning Nothing is ignored and keeps the previous value.
        ''' </summary>
        Public Shared PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(String), GetType(TableToREST))
        Public Property Password() As String
            Get
                Return CType(Me.GetValue(TableToREST.PasswordProperty), String)
            End Get
            Set(ByVal value As String)
                If value IsNot Nothing Then
                    Me.SetValue(TableToREST.PasswordProperty, AESCrypto.EncryptByPassword(value, "ENCRYPTION_PASSWORD_PLACEHOLDER", "ENCRYPTION_SALT_PLACEHOLDER"))
                End If
            End Set
        End Property
        Public Shared UseDefaultUserProperty As DependencyProperty = DependencyProperty.Register("UseDefaultUser", GetType(Boolean), GetType(TableToREST))
        Public Property UseDefaultUser() As Boolean
            Get
                Return CType(Me.GetValue(TableToREST.UseDefaultUserProperty), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(TableToREST.UseDefaultUserProperty, value)
            End Set
        End Property

        Public Shared LogResultProperty As DependencyProperty = DependencyProperty.Register("LogResult", GetType(Boolean), GetType(TableToREST))
        Public Property LogResult() As Boolean
            Get
                Return CType(Me.GetValue(TableToREST.LogResultProperty), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(TableToREST.LogResultProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to an empty string and is handed unchanged to the APIConsumer constructor.
        ''' </summary>
        Public Shared ProxyProperty As DependencyProperty = DependencyProperty.Register("Proxy", GetType(String), GetType(TableToREST), New PropertyMetadata(""))
        Public Property Proxy() As String
            Get
                Return CType(Me.GetValue(TableToREST.ProxyProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(TableToREST.ProxyProperty, value)
            End Set
        End Property

#Region "ComponentModel"
        Private _realpasswort As String

        Private Property realpasswort As String
            Get
                Return Me._realpasswort
            End Get
            Set(ByVal value As String)
                Me._realpasswort = value
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Constructor for the new activity TableToREST.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub


        ''' <summary>
        ''' A missing configuration service or "FM" data source ends the step quietly with Closed. A
        ''' null or malformed EndpointURL instead makes the Uri constructor throw inside the Try,
        ''' where it is logged and rolled back.
        ''' </summary>
        Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
            Dim cs As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
            If cs Is Nothing Then Return ActivityExecutionStatus.Closed

            Dim ds As TORTERIODataSource = cs.GetOrCreateDatasource("FM")
            If ds Is Nothing Then Return ActivityExecutionStatus.Closed

            ' Opened before the Try, so the Catch has a transaction to roll back whichever step
            ' inside fails.
            ds.BeginTransaction()
            Try
                Dim requests As List(Of APIRequest) = APIRequestHelper.GetBatchedRequests(ds, New Uri(EndpointURL), Me.EndpointTable)
                ' One consumer is built, with credentials resolved once from UseDefaultUser,
                ' UserName and the stored encrypted Password. It is reused for every request in
                ' the batch.
                Dim consumer As APIConsumer = New APIConsumer(ds, Me.Proxy, APIConsumer.GetCredentials(Me.UseDefaultUser, Me.UserName, Me.Password))
                For Each request As APIRequest In requests

                    ' Requests go out in list order, and a failure ends the loop so later ones are
                    ' not sent. Requests already delivered stay delivered even though the database
                    ' work is rolled back.
                    request.SendData(consumer, Me.LogResult)
                Next
                ds.CommitTransaction()
            Catch ex As Exception
                ' The full exception text is logged under the HttpClientHandler type before the
                ' rollback, so it is recorded even if the rethrown exception is handled higher up.
                LogHandler.LogError(GetType(System.Net.Http.HttpClientHandler), ex.ToString)
                ds.RollbackTransaction()
                Throw ex
            End Try

            Return ActivityExecutionStatus.Closed

        End Function


    End Class
