' Reads SQL data source settings from the application configuration and turns a named entry into a
' data source object or a connection string. It also maps delay names to configured durations, and
' runs statistics collectors whose results are written as log rows. The statistics activity
' depends on the data source service: it asks the execution context for that service, gets the
' "FM" data source from it, and hands that data source to every collector and every insert. The
' data source section is read when the service is constructed; the delay section is read when the
' runtime starts its service.
Imports System.Collections.Generic
Imports System
Imports System.Workflow.ComponentModel
Imports System.Workflow.Runtime
Imports System.Workflow.Runtime.Hosting
Imports System.Workflow.Runtime.Tracking
Imports System.Configuration
Imports System.Linq
Imports System.Web
Imports System.Reflection
Imports System.Diagnostics
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Statistics.Helpers
Imports TORTERIO.BLL.Statistics
Imports Newtonsoft.Json

Public Class DefaultConfigurationService
    Inherits WorkflowRuntimeService

    Private Const _DATASOURCECONFIGSECTION As String = "DatasourceConfiguration"

    ''' <summary>
    ''' Stays Nothing when the section is missing or could not be read, and then both lookups return
    ''' Nothing for every name.
    ''' </summary>
    Private m_DatasourceConfigurations As SqlDatasourceConfigurationCollection

    Public ReadOnly Property DatasourceConfigurations As SqlDatasourceConfigurationCollection
        Get
            Return m_DatasourceConfigurations
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        Try
            ' Any failure while reading or casting the section is swallowed, so the service can
            ' still be added to the runtime.
            m_DatasourceConfigurations = CType(ConfigurationManager.GetSection(_DATASOURCECONFIGSECTION), SqlDatasourceConfigurationCollection)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnStarted()
        MyBase.OnStarted()


    End Sub

    Public Const DefaultDatasourceName As String = "FM"

    ''' <summary>
    ''' Takes the first entry whose name matches regardless of case. A LocalDB string takes
    ''' precedence. Otherwise a plain or encrypted connection string is parsed into the entry's
    ''' server, database, user, password, security and pool fields, and the object is built from
    ''' those fields. The parsing overwrites the fields on the shared configuration object. Returns
    ''' Nothing when no entry matches.
    ''' </summary>
    Public Function GetOrCreateDatasource(Name As String) As XMLStructure.TORTERIODataSource
        If Not m_DatasourceConfigurations Is Nothing AndAlso Not m_DatasourceConfigurations.Datasources Is Nothing Then
            For Each DSConfig As SqlDatasourceConfiguration In m_DatasourceConfigurations.Datasources
                If DSConfig.Name.ToLower = Name.ToLower Then
                    Dim NewDS As TORTERIO.XMLStructure.TORTERIOSqlServerDS = Nothing

                    If DSConfig.LocalDBConnectionString <> String.Empty Then
                        NewDS = New TORTERIO.XMLStructure.TORTERIOSqlServerDS
                        NewDS.LocalDBConnStr = DSConfig.LocalDBConnectionString
                    Else
                        If DSConfig.ConnectionString <> String.Empty Then
                            ' A trailing ';' yields an empty piece, which is skipped. Example:
                            ' "Server=db1;Database=FM;Integrated Security=SSPI;" sets ServerName
                            ' db1, DefaultDatabase FM and IntegratedSecurity True. Keys that are
                            ' not listed are ignored.
                            For Each strVal As String In GetClearConnectionString(DSConfig.ConnectionString).Split(";")
                                If strVal <> String.Empty Then
                                    Dim strValName As String = strVal.Split("=")(0).Trim
                                    ' A non-empty piece without '=' throws an
                                    ' IndexOutOfRangeException here, which reaches the caller.
                                    Dim strVaString As String = strVal.Split("=")(1).Trim
                                    Select Case strValName.ToLower
                                        Case "data source", "server"
                                            DSConfig.ServerName = strVaString
                                        Case "initial catalog", "database"
                                            DSConfig.DefaultDatabase = strVaString
                                        Case "user id"
                                            DSConfig.UserName = strVaString
                                        Case "password"
                                            DSConfig.PassWd = strVaString
                                        Case "trusted_connection", "integrated security"
                                            ' "SSPI", in any case, is stored as True; other text is
                                            ' converted with CBool, so only a true value selects
                                            ' Windows login.
                                            DSConfig.IntegratedSecurity = If(strVaString.ToLower = "sspi", "True", strVaString)
                                        Case "max pool size"
                                            DSConfig.MaxPoolSize = CInt(strVaString)
                                    End Select
                                End If
                            Next
                        End If
                        ' Only "true", in any case, selects the Windows-login constructor. Any
                        ' other value, including empty, uses the user name and password.
                        If DSConfig.IntegratedSecurity.ToLower = "true" Then
                            NewDS = New TORTERIO.XMLStructure.TORTERIOSqlServerDS(DSConfig.ServerName, DSConfig.DefaultDatabase)

                        Else
                            NewDS = New TORTERIO.XMLStructure.TORTERIOSqlServerDS(DSConfig.ServerName, DSConfig.DefaultDatabase, DSConfig.UserName, DSConfig.PassWd)

                        End If
                    End If
                    ' Zero or a negative value leaves MaxPoolSize on the new object untouched.
                    If DSConfig.MaxPoolSize > 0 Then
                        NewDS.MaxPoolSize = DSConfig.MaxPoolSize
                    End If
                    Return NewDS

                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' For the first entry that matches regardless of case, returns the configured connection
    ''' string verbatim, decrypted if it is marked. Without one, a string is assembled from the
    ''' individual fields. The LocalDB string is not consulted.
    ''' </summary>
    Public Function GetConnStr(Name As String) As String
        If Not m_DatasourceConfigurations Is Nothing AndAlso Not m_DatasourceConfigurations.Datasources Is Nothing Then
            For Each DSConfig As SqlDatasourceConfiguration In m_DatasourceConfigurations.Datasources
                If DSConfig.Name.ToLower = Name.ToLower Then
                    If DSConfig.ConnectionString <> String.Empty Then
                        Return GetClearConnectionString(DSConfig.ConnectionString)
                    Else
                        If DSConfig.IntegratedSecurity.ToLower = "true" Then
                            Return String.Format("Data Source={0};Initial Catalog={1};Trusted_Connection=True;", DSConfig.ServerName, DSConfig.DefaultDatabase)
                        Else
                            Return String.Format("Data Source={0};Initial Catalog={1};Persist Security Info=True;User ID={2};Password={3};", DSConfig.ServerName, DSConfig.DefaultDatabase, DSConfig.UserName, DSConfig.PassWd)
                        End If
                    End If

                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A value starting with "Encrypted:" has the marker removed and whitespace trimmed, then the
    ''' rest is AES-decrypted with a fixed password and salt. Example: "Encrypted: xyz" decrypts
    ''' "xyz". The comparison is case-sensitive, so a lowercase marker leaves the value unchanged.
    ''' </summary>
    Private Function GetClearConnectionString(ConnectionString As String) As String
        If ConnectionString.StartsWith("Encrypted:") Then
            Dim teste As String = ConnectionString.Replace("Encrypted:", "").Trim
            Return Crypto.AESCrypto.DecryptByPassword(teste, "<encryption-password>", "<encryption-salt>")
        Else
            Return ConnectionString
        End If
    End Function

End Class

''' <summary>
''' Durations are looked up by delay name. The section is read in OnStarted, so lookups see no
''' configuration until the runtime has started the service.
''' </summary>
Public Class DelayConfigurationService
    Inherits WorkflowRuntimeService

    Private Const DEFAULT_CONFIGSECTIONNAME As String = "ConfigurableDelay"
    Private _configSectionName As String = DEFAULT_CONFIGSECTIONNAME
    Private _delayConfigs As DelayConfigCollection = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(configSectionName As String)
        _configSectionName = configSectionName
    End Sub

    Protected Overrides Sub OnStarted()
        Trace.TraceInformation("DelayConfigurationService: Service starting.")

        MyBase.OnStarted()

        ' A read failure is traced and reported through the runtime's unhandled-exception event
        ' with an empty instance id, because it belongs to no workflow. Startup then continues
        ' without configuration.
        Try
            _delayConfigs = CType(ConfigurationManager.GetSection(_configSectionName), DelayConfigCollection)
        Catch ex As Exception
            Trace.TraceError("DelayConfigurationService: Error when reading config. Reason: {0}.", ex.ToString)
            Me.RaiseServicesExceptionNotHandledEvent(ex, Guid.Empty)
        End Try

        If (_delayConfigs Is Nothing) Then
            Trace.TraceWarning("DelayConfigurationService: No configuration found (configsection-name: {0}). Workflows using the ConfigurableDelayActivity will use default durations!", _configSectionName)
        End If

        Trace.TraceInformation("DelayConfigurationService: Service started.")
    End Sub

    Protected Overrides Sub OnStopped()
        MyBase.OnStopped()

        Trace.TraceInformation("DelayConfigurationService: Service stopped.")
    End Sub

    Public Overridable ReadOnly Property DelayConfigs() As DelayConfigCollection
        Get
            Return _delayConfigs
        End Get
    End Property

    ''' <summary>
    ''' The first delay whose name matches under invariant-culture, case-insensitive comparison
    ''' wins. A null or empty name returns the default silently; an unmatched name logs a warning.
    ''' Example: delays "Reminder" and "Escalate" with a 5-minute default give Reminder's span for
    ''' "reminder" and 5 minutes for "Other".
    ''' </summary>
    Public Overridable Function GetDurationForDelayName(delayName As String, defaultDuration As TimeSpan) As TimeSpan
        Dim returnDuration As TimeSpan = defaultDuration
        Dim returnConfig As DelayConfig = Nothing

        If Not String.IsNullOrEmpty(delayName) Then
            If Not _delayConfigs Is Nothing AndAlso Not _delayConfigs.Delays Is Nothing Then
                For i As Integer = 0 To _delayConfigs.Delays.Length - 1
                    If _delayConfigs.Delays(i).Name.Equals(delayName, StringComparison.InvariantCultureIgnoreCase) Then
                        returnConfig = _delayConfigs.Delays(i)
                        Exit For
                    End If
                Next
            End If

            If Not returnConfig Is Nothing Then
                returnDuration = returnConfig.CreateTimeSpan()
            Else
                Trace.TraceWarning("DelayConfigurationService: No configuration found for DelayName '{0}'. Using default configuration ({1}).", delayName, defaultDuration.ToString())
            End If
        End If

        Return returnDuration
    End Function
End Class

<Serializable()> _
Public Class WriteStatistics
    Inherits Activity

    ''' <summary>
    ''' Set before any collector runs; GetLogEntry and WriteLogEntries read it from here.
    ''' </summary>
    Private ds As TORTERIODataSource

    Private Class FMLogEntry
        Public Date_ As DateTime
        Public APP_NAME As String
        Public SUBAPP_NAME As String
        Public MSG As String
        Public CONTEXT As String
        Public CONTEXT_INFO As String
        Public IP As String = "127.0.0.1"
        Public UID As Integer = 0
        ''' <summary>
        ''' Packs the time within the hour: milliseconds from bit 12 up, seconds in bits 6–11 and
        ''' minutes in bits 0–5, with hours and date dropped. Example: 12:34:56.789 gives 789*4096 +
        ''' 56*64 + 34 = 3,235,362. The maximum, 4,095,739, fits an Integer.
        ''' </summary>
        Public ReadOnly Property UTC_BIN As Integer
            Get
                Dim millis As Integer = Date_.Millisecond
                Dim _seconds As Integer = Date_.Second
                Dim _minutes As Integer = Date_.Minute

                Return (millis << 12) + (_seconds << 6) + (_minutes)

            End Get
        End Property
    End Class

    Public Shared ProvidersProperty As DependencyProperty = DependencyProperty.Register("Providers", GetType(System.String), GetType(WriteStatistics))

    Public Property Providers() As String
        Get
            Return CType(Me.GetValue(ProvidersProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ProvidersProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' Without the service registered in the runtime, nothing is written, but the activity
        ' still closes.
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not configService Is Nothing Then
            ds = configService.GetOrCreateDatasource("FM")

            Me.WriteStatistics(ds)
        End If

        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Each name in Providers must match a StatisticsScope member exactly. Enum.Parse here is
    ''' case-sensitive and throws on unknown or empty names, such as the piece after a trailing ';'.
    ''' An empty Providers value uses the overload without scopes.
    ''' </summary>
    Public Sub WriteStatistics(ds As TORTERIODataSource)
        Me.ds = ds

        Dim collectors As IEnumerable(Of IStatisticsCollector(Of StatisticsDataSet))
        If Not String.IsNullOrEmpty(Me.Providers) Then
            Dim provs = Me.Providers.Split(";")
            collectors = GetStatisticsCollectors(provs.Select(Function(prov) CType([Enum].Parse(GetType(StatisticsScope), prov), StatisticsScope)), ds)
        Else
            collectors = GetStatisticsCollectors(ds)
        End If

        ' Select is lazy, so the ToList in WriteLogEntries runs every collector before the first
        ' insert.
        Dim entries = collectors.Select(AddressOf GetLogEntry)
        WriteLogEntries(entries)
    End Sub

    ''' <summary>
    ''' The scope comes from the collector type's StatisticScopeAttribute. The dataset is serialized
    ''' to JSON and converted to XML rooted at StatisticsDataSet. Any exception, including the
    ''' NullReferenceException when the attribute is absent, is logged and Nothing is returned, so
    ''' one failing collector does not stop the rest.
    ''' </summary>
    Private Function GetLogEntry(provider As IStatisticsCollector(Of StatisticsDataSet)) As FMLogEntry
        Try
            provider.ds = ds

            Dim theStats As StatisticsDataSet = GenerateDataset(Of StatisticsDataSet)(AddressOf provider.GetStatistics, provider.[GetType].GetCustomAttribute(Of StatisticScopeAttribute).Scope)
            Dim MSG As String = JsonConvert.DeserializeXNode(JsonConvert.SerializeObject(theStats), "StatisticsDataSet").ToString

            Return New FMLogEntry With {
                .APP_NAME = "Prozessmanagement",
                .SUBAPP_NAME = "Statistik",
                .CONTEXT = theStats.Scope.ToString,
                .CONTEXT_INFO = CStr(theStats.Metric),
                .MSG = MSG,
                .Date_ = theStats.TimeStamp
            }
        Catch ex As Exception
            LogHandler.LogError(Me.GetType, String.Format("Fehler beim Lesen der Statistiken für {0}", provider.GetType), ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Nothing entries are skipped. Each insert stands alone, so a failed insert is logged and the
    ''' loop continues.
    ''' </summary>
    Private Sub WriteLogEntries(entries As IEnumerable(Of FMLogEntry))
        For Each entry In entries.ToList
            Try
                If entry Is Nothing Then Continue For

                Dim insert As New InsertUpateManager(ds, "t_fm_log")
                insert.AddDataParameter("date", entry.Date_)
                insert.AddDataParameter("app_name", entry.APP_NAME)
                insert.AddDataParameter("subapp_name", entry.SUBAPP_NAME)
                insert.AddDataParameter("msg", entry.MSG)
                insert.AddDataParameter("context", entry.CONTEXT)
                insert.AddDataParameter("context_info", entry.CONTEXT_INFO)
                insert.AddDataParameter("UTC_BIN", entry.UTC_BIN)
                insert.AddDataParameter("IP", entry.IP)
                insert.AddDataParameter("UID", entry.UID)

                insert.PerformInsert()
            Catch ex As Exception
                TORTERIO.PM.BasicActivities.LogHandler.LogError(Me.GetType, String.Format("Fehler beim Lesen der Statistiken für {0}", entry.CONTEXT), ex)
            End Try
        Next
    End Sub
End Class
