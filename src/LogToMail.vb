' Exports new t_fm_log rows in batches of RowsPerMail, each batch sent as a password-protected zip
' of XML and queued as a mail attachment. Execute first logs a start entry and a table-usage CSV.
' It then reads the last exported ID from the newest "Export von" trace entry and pages through
' rows with a larger ID. Each batch is stamped with Customer and queued by CreateMail.
' InsertLastExport then writes a new "Export von" entry carrying the batch's last ID, which
' becomes the next run's starting point. The loop stops on a short or empty batch or on any
' failure, and nothing is exported when no previous export marker can be read.
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports log4net
Imports ADECommon
Imports XMLStructure
Imports TORTERIO.PM.Runtime
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.BLL
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Drawing
Imports System.IO
Imports CsvHelper
Imports Ionic.Zip
Imports System.Data.Common
Imports TORTERIO.BLL.Webservice
Imports System.Net.Http

<Serializable()> _
Partial Public Class LogToMail
    Inherits Activity

    Public Shared EMailFromProperty As DependencyProperty = DependencyProperty.Register("EMailFrom", GetType(System.String), GetType(LogToMail), New PropertyMetadata(""))
    Public Shared EMailToProperty As DependencyProperty = DependencyProperty.Register("EMailTo", GetType(System.String), GetType(LogToMail), New PropertyMetadata(""))
    ''' <summary>
    ''' Defaults to 10000 rows per mail. This value is both the page size and the threshold that
    ''' detects the final batch.
    ''' </summary>
    Public Shared RowsPerMailProperty As DependencyProperty = DependencyProperty.Register("RowsPerMail", GetType(Integer), GetType(LogToMail), New PropertyMetadata(10000))
    ''' <summary>
    ''' Goes into the zip and subject name and into the Customer column of every exported row.
    ''' </summary>
    Public Shared CustomerProperty As DependencyProperty = DependencyProperty.Register("Customer", GetType(System.String), GetType(LogToMail), New PropertyMetadata(""))

    Public Property EMailFrom() As String
        Get
            Return CType(GetValue(EMailFromProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(EMailFromProperty, value)
        End Set
    End Property

    Public Property EMailTo() As String
        Get
            Return CType(GetValue(EMailToProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(EMailToProperty, value)
        End Set
    End Property

    Public Property RowsPerMail() As Integer
        Get
            Return CType(GetValue(RowsPerMailProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(RowsPerMailProperty, value)
        End Set
    End Property

    Public Property Customer() As String
        Get
            Return CType(GetValue(CustomerProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(CustomerProperty, value)
        End Set
    End Property

    <NonSerialized()> _
    Friend Log As ILog

    ''' <summary>
    ''' Execution order matters: LogExportStarted, then GetLastExportID, then the paging loop. The
    ''' loop's queued mails and export markers depend on each other, as described at the loop steps
    ''' below.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If cfs IsNot Nothing Then
            Dim ds As TORTERIODataSource = cfs.GetOrCreateDatasource("FM")
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            Log = LogManager.GetLogger(GetType(Wartung))
            Try

                ' Writes the start trace and the table-usage CSV before any export work. A failure
                ' here skips the whole export through the Catch block.
                LogExportStarted(ds)

                Dim offsetRows As Integer = 0
                Dim isLastExport As Boolean = False
                Dim hasErrors As Boolean = False
                Dim affectedRows As Integer = 0

                Dim tables As New List(Of String)

                ' Read once per run, so every batch in this run uses the same lower bound and
                ' moves forward only through offsetRows.
                Dim lastId = GetLastExportID(ds)
                Dim sql As String = ""
                sql = ""
                sql += ";WITH Results_CTE AS" & vbCrLf
                sql += "(" & vbCrLf
                ' Row numbers are assigned after the id filter, so RowNum 1 is the first row past
                ' lastExport.
                sql += "SELECT *,ROW_NUMBER() OVER (ORDER BY id) AS RowNum" & vbCrLf
                sql += "FROM t_fm_log" & vbCrLf
                ' Uses > , so the row holding the previous batch's last ID is not included
                ' again in the first batch.
                sql += "WHERE id > @lastExport" & vbCrLf
                sql += ")" & vbCrLf
                sql += "SELECT *" & vbCrLf
                sql += "FROM Results_CTE" & vbCrLf
                ' With RowsPerMail 10000, the first pass (offset 0) returns RowNum 1 to 10000 and
                ' the second pass (offset 10000) returns 10001 to 20000.
                sql += "WHERE RowNum > @offsetRows" & vbCrLf
                sql += "AND RowNum <= @offsetRows + @nextRows" & vbCrLf

                ' -1 comes only from a failing GetLastExportID, in which case the run exports
                ' nothing and only records hasErrors.
                If lastId > -1 Then
                    While isLastExport = False
                        Dim parameters As New List(Of DbParameter)
                        parameters.Add(ds.GetNewParameter("@lastExport", lastId))
                        parameters.Add(ds.GetNewParameter("@nextRows", Me.RowsPerMail))
                        parameters.Add(ds.GetNewParameter("@offsetRows", offsetRows))
                        Dim dt As DataTable = ds.RunQuery(sql, parameters.ToArray)
                        If dt IsNot Nothing Then
                            If dt.Rows.Count > 0 Then
                                Dim emailText As String = ""
                                'Create ZIP
                                Dim firstId As Integer = dt.Rows(0)("ID")
                                ' The IDs of the first and last row of the batch bound the range
                                ' recorded by InsertLastExport and appear in the zip name.
                                Dim lastZipId As Integer = dt.Rows(dt.Rows.Count - 1)("ID")

                                'Customer and LOG-ID in Email-Subject
                                Dim zipName As String = "LogExport_" & Me.Customer & "_" & firstId & "_" & lastZipId & "_" & Now.Date.ToString("yyyyMMdd")
                                ' The table name becomes the table name in the written XML, so
                                ' ReadXml on the import side recreates a table with this name.
                                dt.TableName = zipName
                                ' RowNum exists only for paging. Removing it leaves the t_fm_log
                                ' columns as the exported schema.
                                dt.Columns.Remove("RowNum")
                                For Each row In dt.Rows
                                    ' Relies on t_fm_log having a Customer column. A missing
                                    ' column throws here and ends the run through the Catch block.
                                    row("Customer") = Me.Customer
                                Next
                                ' Commits the Customer edits so the rows carry no pending-change
                                ' state when written.
                                dt.AcceptChanges()

                                ' The export marker is written only after the mail is queued. If
                                ' writing the marker fails, the loop stops and the next run starts
                                ' from the previous marker, so this batch is exported again.
                                If CreateMail(ds, dt, emailText, zipName, wf) Then
                                    If InsertLastExport(ds, firstId, lastZipId) = False Then
                                        hasErrors = True
                                        isLastExport = True
                                    End If
                                Else
                                    'Send email failed
                                    hasErrors = True
                                    isLastExport = True
                                End If

                                ' A short batch means no rows remain. With 10000 per mail and 2500
                                ' new rows, one mail is sent and the loop ends. With exactly 10000
                                ' rows, the next query returns an empty table and the empty-batch
                                ' branch ends the loop.
                                If dt.Rows.Count < RowsPerMail Then
                                    isLastExport = True
                                End If
                            Else
                                isLastExport = True
                            End If
                        Else
                            'If DataTable Is Nothing no mail sending possible -> Set HasErrors true
                            hasErrors = True
                            isLastExport = True
                        End If

                        offsetRows += RowsPerMail
                    End While
                Else
                    'no last exportet id exist -> set has error
                    hasErrors = True
                End If


            Catch ex As Exception
                ' Catches failures from LogExportStarted and from the paging queries. CreateMail
                ' and InsertLastExport handle their own exceptions and report through their return
                ' values.
                Log.Error(ex.ToString, ex)
                If wf IsNot Nothing Then
                    PMClient.CreateErrorEvent(ds, ex, wf.EventSenderId, wf.Bereich, wf.SubBereich)
                End If
            End Try
        End If
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Writes a start trace, then one trace whose data is a semicolon-separated usage table. The
    ''' table has a header line and one line per user table with schema, name, row count, and total,
    ''' used and unused size. Sizes come from page counts times 8, since pages are 8 KB. For
    ''' example, 100 total and 80 used pages give 800;640;160.
    ''' </summary>
    Private Sub LogExportStarted(ByVal ds As TORTERIODataSource)
        TORTERIO.BLL.Trace.WriteLog(ds, 0, "PM", "LogToMail", "LogToMail started", "", "", True)

        Dim sql As String = "select 'Schema;TableName;Rows;TotalPages;UsedPages;UnusedPages' + char(10) +" & vbCrLf
        sql += "(" & vbCrLf
        sql += "Select" & vbCrLf
        sql += "s.Name + ';' +" & vbCrLf
        sql += "t.NAME + ';' +" & vbCrLf
        sql += "convert(nvarchar(100),p.rows)  + ';' +" & vbCrLf
        sql += "convert(nvarchar(100),SUM(a.total_pages) * 8)   + ';' +" & vbCrLf
        sql += "convert(nvarchar(100),SUM(a.used_pages) * 8)  + ';' +" & vbCrLf
        sql += "convert(nvarchar(100),(SUM(a.total_pages) - SUM(a.used_pages))* 8) + char(10)" & vbCrLf
        sql += "FROM" & vbCrLf
        sql += "sys.tables t" & vbCrLf
        sql += "INNER JOIN" & vbCrLf
        sql += "sys.indexes i On t.OBJECT_ID = i.object_id" & vbCrLf
        sql += "INNER JOIN" & vbCrLf
        sql += "sys.partitions p On i.object_id = p.OBJECT_ID And i.index_id = p.index_id" & vbCrLf
        sql += "INNER JOIN" & vbCrLf
        sql += "sys.allocation_units a On p.partition_id = a.container_id" & vbCrLf
        sql += "LEFT OUTER JOIN" & vbCrLf
        sql += "sys.schemas s On t.schema_id = s.schema_id" & vbCrLf
        sql += "WHERE" & vbCrLf
        sql += "t.NAME Not Like 'dt%'" & vbCrLf
        sql += "AND t.is_ms_shipped = 0" & vbCrLf
        sql += " And i.OBJECT_ID > 255" & vbCrLf
        sql += "GROUP BY" & vbCrLf
        sql += "t.Name, s.Name, p.Rows" & vbCrLf
        sql += "ORDER BY" & vbCrLf
        sql += "s.Name,t.Name" & vbCrLf
        ' FOR XML PATH('') concatenates all per-table lines into a single string, so GetValue
        ' returns the whole CSV as one value.
        sql += "FOR XML PATH('')" & vbCrLf
        sql += ") As CSV" & vbCrLf
        Dim content As String = ds.GetValue(sql)
        TORTERIO.BLL.Trace.WriteLog(ds, 0, "PM", "LogToMail", "Table usage", "", content, True)
    End Sub

    ''' <summary>
    ''' Returns the CONTEXT of the newest "Export von" trace entry, converted with CInt. A failing
    ''' query or conversion yields -1.
    ''' </summary>
    Private Function GetLastExportID(ByVal ds As TORTERIODataSource) As Integer
        Dim ret As Integer = 0

        Dim sql As String = "select top 1 CONTEXT from T_FM_LOG" & vbCrLf
        sql += "where [APP_NAME] = 'PM' and SUBAPP_NAME = 'LogToMail' and msg like 'Export von%'" & vbCrLf
        sql += "order by ID desc" & vbTab

        Try
            ret = CInt(ds.GetValue(sql, 0))
        Catch ex As Exception
            ''Also reached on first use when no last exportet ID exist. Return -1 for stop work 
            Log.Error(ex.ToString, ex)
            ret = -1
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes the marker GetLastExportID looks for. From 101 and 10100, for example, the message is
    ''' "Export von 101 bis 10100" with "10100" as the accompanying value. Returns False only when
    ''' WriteLog throws.
    ''' </summary>
    Private Function InsertLastExport(ByVal ds As TORTERIODataSource, ByVal from As Integer, ByVal lastId As Integer) As Boolean
        Dim ret As Boolean = False
        Try
            TORTERIO.BLL.Trace.WriteLog(ds, 0, "PM", "LogToMail", "Export von " & from & " bis " & lastId, CStr(lastId), "", True)
            ret = True
        Catch ex As Exception
            ret = False
            Log.Error(ex.ToString, ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Builds the zip in memory with one XML entry named zipName.xml, including the schema, and
    ''' queues a mail with the zip attached as zipName.zip. Returns True only after the attachment
    ''' has been inserted, and returns False on any exception, which stops the export loop.
    ''' </summary>
    Private Function CreateMail(ByVal ds As TORTERIODataSource, ByVal dt As DataTable, ByVal emailText As String, ByVal zipName As String, ByVal workFlow As IBaseWorkflowActivity) As Boolean
        Dim ret As Boolean = False

        Try
            Using compressfile As ZipFile = New ZipFile()
                compressfile.Password = "<zip-password>"
                Using ms_xml1 As New MemoryStream()

                    dt.WriteXml(ms_xml1, XmlWriteMode.WriteSchema)
                    ' The stream is rewound so the zip entry is read from the start. The entry's
                    ' stream is read when Save runs, which is why Save happens inside this Using
                    ' block.
                    ms_xml1.Position = 0

                    If compressfile.AddEntry(zipName + ".xml", ms_xml1) IsNot Nothing Then

                        Using ms As New MemoryStream
                            'generate the file in memory
                            compressfile.Save(ms)
                            ms.Position = 0

                            ' drEvent is not checked. A missing event row makes drEvent("ID")
                            ' throw, which is caught and returns False.
                            Dim drEvent As DataRow = PMClient.GetEventRow(ds, workFlow.EventId)
                            'Auto Send
                            Dim sendmail As Boolean = False
                            sendmail = PMClient.AutoSend(ds, workFlow.Bereich, workFlow.SubBereich)
                            ' The settings default to "". An empty SMTPPort makes CInt(smtpPort)
                            ' throw, so the mail is not created and the method returns False.
                            Dim smtpServer As String = WorkflowHelper.GetAppSetting("SMTPServer", "")
                            Dim smtpPort As String = WorkflowHelper.GetAppSetting("SMTPPort", "")
                            Dim mailBCC As String = WorkflowHelper.GetAppSetting("MailBCC", "")

                            Dim mailId As Integer = 0
                            ' zipName is the mail subject, and its "LogExport_" prefix is what
                            ' LogMailToTable's inbox filter matches. The mail uses the
                            ' "LogToMail.htm" template and the optional BCC from the settings.
                            mailId = TORTERIO.BLL.FMCommon.InsertMail(ds, CInt(drEvent("ID")), workFlow.EventId, drEvent("WFId").ToString, _
                                                            EMailTo, "", mailBCC, EMailFrom, "", zipName, "LogToMail.htm", _
                                                            smtpServer, CInt(smtpPort), sendmail)
                            ' The saved zip bytes are attached to the mail through the id returned
                            ' by InsertMail, so this call must come after it.
                            TORTERIO.BLL.FMCommon.InsertMailAttachment(ds, mailId, zipName + ".zip", ms.ToArray)
                            ret = True
                        End Using
                    End If
                End Using
            End Using
        Catch ex As Exception
            ret = False
            Log.Error(ex.ToString, ex)
        End Try
        Return ret
    End Function

#Region "Component Designer generated code"

    'Required by the Workflow Designer
    Private Sub InitializeComponent()
        Me.Name = "LogToMail"
    End Sub


#End Region
End Class
