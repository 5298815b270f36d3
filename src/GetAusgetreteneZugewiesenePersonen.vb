' Builds a semicolon-delimited CSV report of the module assignments held by a list of personnel
' numbers, and stores it as bytes in OutCSVFile. Execute obtains the "FM" data source from the
' workflow's DefaultConfigurationService and then runs GetAusgetretenePersonenReport. The
' personnel numbers come from SourceSQL when it is set, otherwise from GetAusgetretrenePersonen,
' which reads t_fms_person. The per-module options built from the bound properties are passed with
' that list to FMPersonZuweisungen.GetZuweisungenPers, and the resulting table is written out
' through CsvHelper.
Imports CsvHelper
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Extensions
Imports TORTERIO.BLL.FMPersonZuweisungen
Imports TORTERIO.XMLStructure
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Workflow.ComponentModel

<Serializable>
Public Class GetAusgetreteneZugewiesenePersonen
    Inherits System.Workflow.ComponentModel.Activity

#Region "Dependency Properties"

    ''' <summary>
    ''' Each registration backs the CLR property of the same name, whose accessors go through
    ''' GetValue and SetValue, so workflow bindings can supply or read the value.
    ''' </summary>
    Public Shared ModuleListProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ModuleList", GetType(System.String), GetType(GetAusgetreteneZugewiesenePersonen))
    Public Shared CheckAusdatProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("CheckAusdat", GetType(System.Boolean), GetType(GetAusgetreteneZugewiesenePersonen))
    Public Shared AuftragStatusNumsToExcludeProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AuftragStatusNumsToExclude", GetType(System.String), GetType(GetAusgetreteneZugewiesenePersonen))
    Public Shared SchluesselManagementGetOnlySchluesselProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("SchluesselManagementGetOnlySchluessel", GetType(System.Boolean), GetType(GetAusgetreteneZugewiesenePersonen))
    Public Shared AusdatWeeksInAdvanceProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AusdatWeeksInAdvance", GetType(System.Int32), GetType(GetAusgetreteneZugewiesenePersonen))
    Public Shared AustrittAdditionalFilterProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AustrittAdditionalFilter", GetType(System.String), GetType(GetAusgetreteneZugewiesenePersonen))
    ''' <summary>
    ''' Output of the activity: the CSV text as bytes, set at the end of
    ''' GetAusgetretenePersonenReport.
    ''' </summary>
    Public Shared OutCSVFileProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("OutCSVFile", GetType(System.Byte()), GetType(GetAusgetreteneZugewiesenePersonen))
    Public Shared SourceSQLProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("SourceSQL", GetType(System.String), GetType(GetAusgetreteneZugewiesenePersonen))
#End Region

#Region "public Properties"
    ''' <summary>
    ''' Set by Execute before the report runs; code that calls GetAusgetretenePersonenReport
    ''' directly must assign ds first.
    ''' </summary>
    Private _ds As TORTERIODataSource

    Public Property ModuleList() As String
        Get
            Return CStr(GetValue(ModuleListProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ModuleListProperty, value)
        End Set
    End Property
    Public Property CheckAusdat() As Boolean
        Get
            Return CBool(GetValue(CheckAusdatProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckAusdatProperty, value)
        End Set
    End Property
    Public Property AuftragStatusNumsToExclude() As String
        Get
            Return CStr(GetValue(AuftragStatusNumsToExcludeProperty))
        End Get
        Set(ByVal value As String)
            SetValue(AuftragStatusNumsToExcludeProperty, value)
        End Set
    End Property

    Public Property SchluesselManagementGetOnlySchluessel() As Boolean
        Get
            Return CBool(GetValue(SchluesselManagementGetOnlySchluesselProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(SchluesselManagementGetOnlySchluesselProperty, value)
        End Set
    End Property

    Public Property AusdatWeeksInAdvance() As Integer
        Get
            Return CInt(GetValue(AusdatWeeksInAdvanceProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(AusdatWeeksInAdvanceProperty, value)
        End Set
    End Property

    Public Property AustrittAdditionalFilter() As String
        Get
            Return CStr(GetValue(AustrittAdditionalFilterProperty))
        End Get
        Set(ByVal value As String)
            SetValue(AustrittAdditionalFilterProperty, value)
        End Set
    End Property

#End Region

    Public Property OutCSVFile() As Byte()
        Get
            Return CType(GetValue(OutCSVFileProperty), Byte())
        End Get
        Set(ByVal value As Byte())
            SetValue(OutCSVFileProperty, value)
        End Set
    End Property

    Public Property SourceSQL() As String
        Get
            Return CStr(GetValue(SourceSQLProperty))
        End Get
        Set(ByVal value As String)
            SetValue(SourceSQLProperty, value)
        End Set
    End Property


Public Property ds() As TORTERIODataSource
    Get
        Return _ds
    End Get
    Set(ByVal value As TORTERIODataSource)
        _ds = value
    End Set
End Property
    ''' <summary>
    ''' When the configuration service is missing, no query runs and OutCSVFile keeps its earlier
    ''' value, yet the activity still reports Closed.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim defaultconfigService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If defaultconfigService IsNot Nothing Then
            _ds = defaultconfigService.GetOrCreateDatasource("FM")


            GetAusgetretenePersonenReport()


            Return ActivityExecutionStatus.Closed
        End If
        Return ActivityExecutionStatus.Closed
    End Function
    Public Sub GetAusgetretenePersonenReport()
        Dim sourceSQLDt As DataTable = Nothing

        Dim personalNummerList As List(Of String)

        ' SourceSQL must return a column named "pnr"; that same table is kept for the join after
        ' the assignment lookup.
        If Not String.IsNullOrEmpty(SourceSQL) Then
            sourceSQLDt = ds.runquery(SourceSQL)
            personalNummerList = sourceSQLDt.AsEnumerable().Select(Function(row) row.Item("pnr").ToString()).ToList()
        Else
            personalNummerList = GetAusgetretrenePersonen()
        End If
        ' Names are parsed case-sensitively against Zuweisungsmodul. An unknown name, or an empty
        ' ModuleList (which splits into one empty string), makes Enum.Parse throw when the loop
        ' below enumerates the lazy Select.
        Dim modkeys = ModuleList.Split(";"c)
        Dim moduleListE = modkeys.Select(Function(modname) CType([Enum].Parse(GetType(Zuweisungsmodul), modname), Zuweisungsmodul))
        Dim options As New Dictionary(Of Zuweisungsmodul, Dictionary(Of ZuweisungsmodulOption, String))

        ' Every listed module gets an entry, with Nothing when it has no options. A module named
        ' twice, as in "Auftragsmanagement;Auftragsmanagement", makes options.Add throw.
        For Each modname In moduleListE
            Dim modoptions As Dictionary(Of ZuweisungsmodulOption, String) = Nothing
            Select Case modname
                Case Zuweisungsmodul.Auftragsmanagement
                    modoptions = New Dictionary(Of ZuweisungsmodulOption, String) From {{ZuweisungsmodulOption.AuftragStatusNumsToExclude, AuftragStatusNumsToExclude}}
                Case Zuweisungsmodul.SchluessselManagement
                    ' Key management gets its option only when the flag is True, passed as the
                    ' string "True"; otherwise its entry holds Nothing.
                    If SchluesselManagementGetOnlySchluessel = True Then
                        modoptions = New Dictionary(Of ZuweisungsmodulOption, String) From {{ZuweisungsmodulOption.SchluesselManagementGetOnlySchluessel, CStr(SchluesselManagementGetOnlySchluessel)}}
                    End If

            End Select
            options.Add(modname, modoptions)

        Next

        Dim dt As Data.DataTable = FMPersonZuweisungen.GetZuweisungenPers(ds, personalNummerList, options)

        ' The join's return value is discarded, so only what it does to dt reaches the export
        ' below.
        If Not sourceSQLDt Is Nothing Then
            Call DataTableExtensions.InnerJoin(dt, sourceSQLDt, "pnr")
        End If

        Dim filecontent = ""

        ' Disposing the inner reader also closes the shared memory stream before the outer writers
        ' are disposed. The catch lets the resulting ObjectDisposedException pass, because
        ' filecontent has already been read by then.
        Try

            Using memstream As New MemoryStream(5000)
                Using streamWriter As New StreamWriter(memstream, Encoding.Unicode, 2048)
                    Using writer As New CsvHelper.CsvWriter(streamWriter)
                        Using reader As New StreamReader(memstream)
                            writer.Configuration.Delimiter = ";"
                            Call CSVHelperDTToCSV.ExportDataTable(writer, dt)
                            ' The StreamWriter buffers up to 2048 characters, so it is flushed
                            ' before rewinding; the reader then starts at position 0. The UTF-16
                            ' byte order mark written by Encoding.Unicode lets the StreamReader
                            ' decode the text.
                            streamWriter.Flush()
                            memstream.Position = 0
                            filecontent = reader.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As ObjectDisposedException
            ''DO Nothing 
        End Try


        ' The UTF-16 text is re-encoded with the system's default ANSI code page, so characters
        ' outside that page are replaced.
        Me.OutCSVFile = System.Text.Encoding.Default.GetBytes(filecontent)

    End Sub

    Public Function GetAusgetretrenePersonen() As List(Of String)
        Dim sql As String
        ' Style 103 reads ausdat as dd/mm/yyyy text. With CheckAusdat true and
        ' AusdatWeeksInAdvance 2, the query keeps persons whose ausdat is non-empty and earlier
        ' than today plus two weeks. With CheckAusdat false, any non-empty ausdat qualifies.
        sql = "select pnr from t_fms_person  where (" & If(CheckAusdat, "  convert(Date, ausdat, 103) < dateadd(week,(@weeks),getdate()) and ", "") & " ausdat <> '') "
        ' The filter is appended verbatim after the closing parenthesis, so it has to begin with
        ' its own connector such as " and ...".
        If Not String.IsNullOrEmpty(AustrittAdditionalFilter) Then
            sql &= AustrittAdditionalFilter
        End If

        ' The weeks parameter is always passed, even when the condition that uses it is left out.
        Dim param = {ds.GetNewParameter("weeks", AusdatWeeksInAdvance)}
        Return ds.RunQuery(sql, param).AsEnumerable().Select(Function(row) row.Item("pnr").ToString()).ToList()
    End Function
End Class
