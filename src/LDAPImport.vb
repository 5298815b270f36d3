Imports TORTERIO.Common.Interfaces.Activity
Imports TORTERIO.Windows.API
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.ComponentModel.WorkflowStatus
Imports System.Workflow.Runtime
Imports System.Workflow.Runtime.Hosting
Imports TORTERIO.XMLStructure.Interfaces

''' <summary>
''' Workflow activity that copies LDAP search results into tables of the "FM" datasource, either as
''' one table or as one table per OU.
''' </summary>
<Serializable> _
Public Class LDAPImport
    Inherits Activity

#Region " Properties "

    ''' <summary>
    ''' Registered without metadata, so no default is supplied and an unset server reads as Nothing;
    ''' the value is handed unchanged to LDAPHelper.GetLDAPConnection together with the port, SSL,
    ''' account and credential settings.
    ''' </summary>
    Public Shared LDAPServerProperty As DependencyProperty = DependencyProperty.Register("LDAPServer", GetType(System.String), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property LDAPServer() As System.String
        Get
            Return CType(MyBase.GetValue(LDAPImport.LDAPServerProperty), String)
        End Get
        Set(ByVal value As System.String)
            ' Writes go to the activity's dependency property store, which is also what the getter
            ' reads, so a value bound or set in the workflow definition is what Execute sees.
            MyBase.SetValue(LDAPImport.LDAPServerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The port is passed straight to the connection helper with no range check in this class.
    ''' </summary>
    Public Shared LDAPPortProperty As DependencyProperty = DependencyProperty.Register("LDAPPort", GetType(System.Int32), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property LDAPPort() As System.Int32
        Get
            Return CType(MyBase.GetValue(LDAPImport.LDAPPortProperty), Int32)
        End Get
        Set(ByVal value As System.Int32)
            MyBase.SetValue(LDAPImport.LDAPPortProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Username and Password are always passed to the connection helper alongside
    ''' UseServiceAccount; whether they are used when the service account is on is decided inside
    ''' LDAPHelper.
    ''' </summary>
    Public Shared UsernameProperty As DependencyProperty = DependencyProperty.Register("Username", GetType(System.String), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property Username() As System.String
        Get
            Return CType(MyBase.GetValue(LDAPImport.UsernameProperty), String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(LDAPImport.UsernameProperty, value)
        End Set
    End Property

    Public Shared PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(System.String), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property Password() As System.String
        Get
            Return CType(MyBase.GetValue(LDAPImport.PasswordProperty), String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(LDAPImport.PasswordProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SSL and the service account are on unless switched off explicitly.
    ''' </summary>
    Public Shared UseSSLProperty As DependencyProperty = DependencyProperty.Register("UseSSL", GetType(Boolean), GetType(TORTERIO.PM.BasicActivities.LDAPImport), New Workflow.ComponentModel.PropertyMetadata(True))
    Public Property UseSSL() As Boolean
        Get
            Return CType(MyBase.GetValue(LDAPImport.UseSSLProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(LDAPImport.UseSSLProperty, value)
        End Set
    End Property

    Public Shared UseServiceAccountProperty As DependencyProperty = DependencyProperty.Register("UseServiceAccount", GetType(Boolean), GetType(TORTERIO.PM.BasicActivities.LDAPImport), New Workflow.ComponentModel.PropertyMetadata(True))
    Public Property UseServiceAccount() As Boolean
        Get
            Return CType(MyBase.GetValue(LDAPImport.UseServiceAccountProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(LDAPImport.UseServiceAccountProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' In single-table mode this is the target table name; in per-OU mode it is the prefix joined
    ''' to each OU-derived suffix with "_".
    ''' </summary>
    Public Shared TableNameProperty As DependencyProperty = DependencyProperty.Register("TableName", GetType(System.String), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property TableName() As System.String
        Get
            Return CType(MyBase.GetValue(LDAPImport.TableNameProperty), String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(LDAPImport.TableNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Used directly as the search base in single-table mode, and as the suffix appended after
    ''' "OU=&lt;name&gt;," for every OU in per-OU mode.
    ''' </summary>
    Public Shared ItemsDNProperty As DependencyProperty = DependencyProperty.Register("ItemsDN", GetType(System.String), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property ItemsDN() As System.String
        Get
            Return CType(MyBase.GetValue(LDAPImport.ItemsDNProperty), String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(LDAPImport.ItemsDNProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1 when never set; the integer is forwarded unchanged to every
    ''' LDAPHelper.SearchLDAP call, which defines its meaning.
    ''' </summary>
    Public Shared SearchScopeProperty As DependencyProperty = DependencyProperty.Register("SearchScope", GetType(System.Int32), GetType(TORTERIO.PM.BasicActivities.LDAPImport), New Workflow.ComponentModel.PropertyMetadata(1))
    Public Property SearchScope() As System.Int32
        Get
            Return CType(MyBase.GetValue(LDAPImport.SearchScopeProperty), Int32)
        End Get
        Set(ByVal value As System.Int32)
            MyBase.SetValue(LDAPImport.SearchScopeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The same filter is applied to the single search and to every per-OU search.
    ''' </summary>
    Public Shared ItemClassFilterProperty As DependencyProperty = DependencyProperty.Register("ItemClassFilter", GetType(System.String), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property ItemClassFilter() As System.String
        Get
            Return CType(MyBase.GetValue(LDAPImport.ItemClassFilterProperty), String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(LDAPImport.ItemClassFilterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Semicolon-separated OU names, each searched below ItemsDN and written to its own table.
    ''' Entries are not trimmed.
    ''' </summary>
    Public Shared ItemOUsProperty As DependencyProperty = DependencyProperty.Register("ItemOUs", GetType(System.String), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property ItemOUs() As System.String
        Get
            Return CType(MyBase.GetValue(LDAPImport.ItemOUsProperty), String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(LDAPImport.ItemOUsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Text removed from each OU name, after its spaces are stripped, to build the table name.
    ''' </summary>
    Public Shared ReplaceOuForTableProperty As DependencyProperty = DependencyProperty.Register("ReplaceOuForTable", GetType(System.String), GetType(TORTERIO.PM.BasicActivities.LDAPImport))
    Public Property ReplaceOuForTable() As System.String
        Get
            Return CType(MyBase.GetValue(LDAPImport.ReplaceOuForTableProperty), String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(LDAPImport.ReplaceOuForTableProperty, value)
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Does all its work synchronously inside this one call: connect, search, write within a
    ''' datasource transaction, then close. It never schedules child work or waits for events.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' If the host runtime has no DefaultConfigurationService registered, the result is Nothing
        ' and the whole import is skipped without a log entry.
        Dim cfgService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        If Not cfgService Is Nothing Then

            ' Both search modes write into this one datasource; if it comes back Nothing the
            ' import is likewise skipped silently.
            Dim ds As TORTERIODataSource = cfgService.GetOrCreateDatasource("FM")

            If Not ds Is Nothing Then

                ' The connection, every search and every write run inside this Try, so a
                ' connection failure is caught and logged the same way as a search or write
                ' failure.
                Try
                    LogHandler.LogInfo(GetType(TORTERIO.PM.BasicActivities.LDAPImport), "Init LDAP Connection.")
                    ' === LDAP-Verbindung initialisieren
                    Dim conn = LDAPHelper.GetLDAPConnection(LDAPServer, LDAPPort, UseSSL, UseServiceAccount, Username, Password)

                    ' In VB an unset ItemOUs (Nothing) also equals String.Empty, so it takes this
                    ' single-table path.
                    If ItemOUs = String.Empty Then

                        ' === Abfrage durchführen
                        LogHandler.LogInfo(GetType(TORTERIO.PM.BasicActivities.LDAPImport), "Query LDAP.")
                        ' The search runs before BeginTransaction, so a failing search reaches the
                        ' Catch with no transaction open and nothing to roll back.
                        Dim result = LDAPHelper.SearchLDAP(conn, ItemsDN, SearchScope, ItemClassFilter)

                        ' === Ergebnis schreiben
                        LogHandler.LogInfo(GetType(TORTERIO.PM.BasicActivities.LDAPImport), "Write LDAP Response to Table.")
                        ' Only the write is inside the transaction; the search has already
                        ' finished.
                        ds.BeginTransaction()
                        ' Any exception here leaves the transaction open, and the Catch rolls it
                        ' back through HasTransaction.
                        LDAPHelper.WriteRespose2Table(ds, result, TableName)
                        ' Commit happens only after the write has returned without error.
                        ds.CommitTransaction()
                    Else
                        ' Split keeps empty entries: "Sales;;HR" or a trailing ";" yields an empty
                        ' OU, which builds the DN "OU=,<ItemsDN>" and the table name TableName &
                        ' "_". Order of the names is kept, so tables are written in the listed
                        ' order.
                        Dim OUs = ItemOUs.Split(";"c)

                        ' === Ergebnis schreiben
                        LogHandler.LogInfo(GetType(TORTERIO.PM.BasicActivities.LDAPImport), "Write LDAP Response to Table.")
                        ' One transaction covers every OU, so a failed search or write for any OU
                        ' also discards the tables written for earlier OUs.
                        ds.BeginTransaction()

                        ' The one connection opened above is reused for every OU; each iteration
                        ' searches and then writes before the next OU is queried.
                        For Each OU In OUs

                            ' Example: OU "Sales Team" with ItemsDN "DC=example,DC=com" gives
                            ' "OU=Sales Team,DC=example,DC=com".
                            Dim dnstring = "OU=" & OU & "," & ItemsDN

                            ' === Abfrage durchführen
                            LogHandler.LogInfo(GetType(TORTERIO.PM.BasicActivities.LDAPImport), "Query LDAP for OU" & OU & ".")
                            ' Each OU's search is rooted at its own DN, so the scope applies below
                            ' that OU rather than below ItemsDN.
                            Dim result = LDAPHelper.SearchLDAP(conn, dnstring, SearchScope, ItemClassFilter)

                            ' === Ergebnis schreiben
                            If ReplaceOuForTable <> String.Empty Then
                                ' Example: TableName "LDAP", OU "Dept Sales", ReplaceOuForTable
                                ' "Dept" gives "LDAP_Sales". Spaces are removed first, so the text
                                ' to remove must be given without spaces.
                                LDAPHelper.WriteRespose2Table(ds, result, TableName & "_" & OU.ToString.Replace(" ", "").Replace(ReplaceOuForTable, ""))
                            Else
                                ' Example: TableName "LDAP" and OU "Dept Sales" give
                                ' "LDAP_DeptSales". Because spaces are stripped, "Sales Team" and
                                ' "SalesTeam" map to the same table name, so both are written to
                                ' one table name within the same transaction.
                                LDAPHelper.WriteRespose2Table(ds, result, TableName & "_" & OU.ToString.Replace(" ", ""))
                            End If

                        Next

                        ' Reached only when every OU's search and write has succeeded; until then
                        ' nothing from this run is committed.
                        ds.CommitTransaction()

                    End If

                Catch ex As Exception
                    ' Errors are logged and not rethrown; the activity still returns Closed.
                    If ds.HasTransaction Then ds.RollbackTransaction()
                    ' The exception is logged with this activity's type as the source; it is not
                    ' rethrown, so the workflow host never sees it as a fault.
                    LogHandler.LogError(GetType(TORTERIO.PM.BasicActivities.LDAPImport), "Error while LDAP import.", ex)
                End Try

            End If

        End If

        ' Closed is returned on every path: after success, after a caught error, and when the
        ' configuration service or datasource is missing. A following activity therefore cannot
        ' tell from the status whether the import ran.
        Return ActivityExecutionStatus.Closed

    End Function



End Class
