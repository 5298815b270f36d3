' Sends rows exposed by a database view to a REST endpoint as a workflow activity step, first
' queueing their keys in the "DI.API_out_views_log" table. Execute calls PrepareLogTable, which
' reads the view named in EndpointView and bulk-writes one log row per key not yet processed. That
' write commits as its own transaction. Execute then asks APIRequestHelper for batched requests
' built from the view and that log table, and sends each through one shared APIConsumer. Errors in
' either stage are logged and rethrown.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Linq
Imports System.Data
Imports System.DirectoryServices.Protocols
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.JalreBex
Imports TORTERIO.BLL.API
Imports TORTERIO.Crypto

<Serializable()> _
    Public Class ViewToREST
        Inherits Activity
        Public Shared EndpointNameProperty As DependencyProperty = DependencyProperty.Register("EndpointName", GetType(String), GetType(ViewToREST))
        Public Property EndpointName() As String
            Get
                Return CType(Me.GetValue(ViewToREST.EndpointNameProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(ViewToREST.EndpointNameProperty, value)
            End Set
        End Property
        Public Shared EndpointURLProperty As DependencyProperty = DependencyProperty.Register("EndpointURL", GetType(String), GetType(ViewToREST))
        Public Property EndpointURL() As String
            Get
                Return CType(Me.GetValue(ViewToREST.EndpointURLProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(ViewToREST.EndpointURLProperty, value)
            End Set
        End Property


        Public Shared EndpointViewProperty As DependencyProperty = DependencyProperty.Register("EndpointView", GetType(String), GetType(ViewToREST))
        Public Property EndpointView() As String
            Get
                Return CType(Me.GetValue(ViewToREST.EndpointViewProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(ViewToREST.EndpointViewProperty, value)
            End Set
        End Property

        Public Shared UserNameProperty As DependencyProperty = DependencyProperty.Register("UserName", GetType(String), GetType(ViewToREST))
        Public Property UserName() As String
            Get
                Return CType(Me.GetValue(ViewToREST.UserNameProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(ViewToREST.UserNameProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The setter stores only the encrypted value and ignores Nothing; Execute passes this
        ''' stored form to APIConsumer.GetCredentials.
        ''' </summary>
        Public Shared PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(String), GetType(ViewToREST))
        Public Property Password() As String
            Get
                Return CType(Me.GetValue(ViewToREST.PasswordProperty), String)
            End Get
            Set(ByVal value As String)
                If value IsNot Nothing Then
                    Me.SetValue(ViewToREST.PasswordProperty, AESCrypto.EncryptByPassword(value, "ENCRYPTION_PASSWORD_PLACEHOLDER", "ENCRYPTION_SALT_PLACEHOLDER"))
                End If
            End Set
        End Property
        Public Shared UseDefaultUserProperty As DependencyProperty = DependencyProperty.Register("UseDefaultUser", GetType(Boolean), GetType(ViewToREST))
        Public Property UseDefaultUser() As Boolean
            Get
                Return CType(Me.GetValue(ViewToREST.UseDefaultUserProperty), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(ViewToREST.UseDefaultUserProperty, value)
            End Set
        End Property

        Public Shared LogResultProperty As DependencyProperty = DependencyProperty.Register("LogResult", GetType(Boolean), GetType(ViewToREST))
        Public Property LogResult() As Boolean
            Get
                Return CType(Me.GetValue(ViewToREST.LogResultProperty), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(ViewToREST.LogResultProperty, value)
            End Set
        End Property

        Public Shared ProxyProperty As DependencyProperty = DependencyProperty.Register("Proxy", GetType(String), GetType(ViewToREST), New PropertyMetadata(""))
        Public Property Proxy() As String
            Get
                Return CType(Me.GetValue(ViewToREST.ProxyProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(ViewToREST.ProxyProperty, value)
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
        ''' Constructor for the new activity ViewToREST.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub


        Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
            Dim cs As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
            If cs Is Nothing Then Return ActivityExecutionStatus.Closed

            Dim ds As TORTERIODataSource = cs.GetOrCreateDatasource("FM")
            If ds Is Nothing Then Return ActivityExecutionStatus.Closed


            ' The returned transaction is handed to PrepareLogTable so its bulk write joins it.
            Dim tran = ds.BeginTransaction()
            Try
                PrepareLogTable(ds, tran)
                ' The log rows are committed before any request is built, so they persist even
                ' when sending later fails. GetBatchedRequests then receives the same log table
                ' name.
                ds.CommitTransaction()


                Dim requests As List(Of APIRequest) = APIRequestHelper.GetBatchedRequests(ds, New Uri(EndpointURL), Me.EndpointView, "DI.API_out_views_log")
                LogHandler.LogInfo(GetType(ViewToREST), $"Habe {requests.Count} Requests zum Versenden an {EndpointURL}")
                Dim consumer As APIConsumer = New APIConsumer(ds, Me.Proxy, APIConsumer.GetCredentials(Me.UseDefaultUser, Me.UserName, Me.Password))
                ' Sending follows the commit and no further commit comes after the loop; a failing
                ' request ends the loop, so the remaining requests are not sent in this run.
                For Each request As APIRequest In requests

                    request.SendData(consumer, Me.LogResult)

                Next
            Catch ex As Exception
                LogHandler.LogError(GetType(System.Net.Http.HttpClientHandler), ex.ToString)
                ds.RollbackTransaction()
                Throw ex
            End Try

            Return ActivityExecutionStatus.Closed

        End Function

        ''' <summary>
        ''' Reads the whole view and keeps each row whose API_origin_view_key has not been processed
        ''' for this view. It bulk-writes one log entry per kept row through the given transaction.
        ''' The view must expose API_origin_view_key and API_method columns.
        ''' </summary>
        Private Sub PrepareLogTable(ds As TORTERIODataSource, tran As System.Data.IDbTransaction)
            ' Sets the data source's general timeout to 300,000 ((60 * 5) * 1000) before the view
            ' read. The query call below passes its own limit of 10,000,000 (10 * 1000 * 1000).
            ds.TimeOut = (60 * 5) * 1000
            ' distinct only merges rows identical in every column, so two rows sharing a key but
            ' differing elsewhere both reach the loop.
            Dim query As String = $"select distinct * from {Me.EndpointView}"
            Dim dt As DataTable = ds.RunQueryTimeOut(query, 10 * 1000 * 1000)
            LogHandler.LogDebug(GetType(APIRequest), $"Habe {dt.Rows.Count} Datensätze aus View")
            ' The DataTable is named after the same log table that Execute later hands to
            ' GetBatchedRequests.
            Dim apiDt As DataTable = New DataTable("DI.API_out_views_log")
            apiDt.Columns.Add("API_UID", GetType(System.Guid))
            apiDt.Columns.Add("API_received", GetType(Date))
            apiDt.Columns.Add("API_origin_view", GetType(String))
            apiDt.Columns.Add("API_origin_view_key", GetType(String))
            apiDt.Columns.Add("API_method", GetType(String))
            For Each row As DataRow In dt.Rows
                ' The check goes to the data source, while new entries are written only after the
                ' loop. So a key repeated within one read passes each time and gets several log
                ' rows. A DBNull key fails the String conversion and aborts the step.
                If Not APIHelperFunctions.IsViewItemAlreadyProcessed(ds, Me.EndpointView, CType(row("API_origin_view_key"), String)) Then

                    Dim apiRow As DataRow = apiDt.NewRow
                    ' Each entry gets a fresh GUID and the local time of this run, plus the key
                    ' and method copied from the view row.
                    apiRow("API_UID") = System.Guid.NewGuid
                    apiRow("API_received") = Now()
                    apiRow("API_origin_view") = Me.EndpointView
                    apiRow("API_origin_view_key") = row("API_origin_view_key")
                    apiRow("API_method") = row("API_method")
                    apiDt.Rows.Add(apiRow)
                End If
            Next
            LogHandler.LogInfo(GetType(ViewToREST), $"Schreibe {apiDt.Rows.Count} Einträge in LogTable")
            ' Runs once after the loop with every collected row, inside the transaction that
            ' Execute commits right after this method returns.
            FMCommon.BulkWriteDataTable(tran, apiDt)

        End Sub


    End Class
