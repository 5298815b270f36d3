' Scans the SQL Server instance behind the "FM" data source for databases without a recent backup
' and for volumes with little free space, and queues a German plain-text report as a mail to
' EMailTo. Execute runs two queries one after the other. Each query appends its own section to a
' shared text buffer, and a section heading is added only when that section has entries. A mail is
' inserted only when the text is non-empty and the workflow's event row is found. Any exception is
' logged and turned into an error event, and the activity returns Closed in every case.
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports log4net
Imports System.Collections.Specialized
Imports ADECommon
Imports XMLStructure
Imports TORTERIO.PM.Runtime
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.BLL
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports CsvHelper
Imports Ionic.Zip
Imports System.Data.Common
Imports TORTERIO.BLL.Webservice
Imports System.Net.Http

<Serializable()> _
Partial Public Class CheckDBBackup
    Inherits Activity

    ''' <summary>
    ''' Registered with an empty-string default, so an unset recipient reads as "" rather than
    ''' Nothing.
    ''' </summary>
    Public Shared EMailToProperty As DependencyProperty = DependencyProperty.Register("EMailTo", GetType(System.String), GetType(CheckDBBackup), New PropertyMetadata(""))

    Public Property EMailTo() As String
        Get
            Return CType(GetValue(EMailToProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(EMailToProperty, value)
        End Set
    End Property

    <NonSerialized()> _
    Friend Log As ILog

    ''' <summary>
    ''' Reads the "FM" data source, the workflow and its tag data, builds the report from the two
    ''' queries, and stores it as a mail plus a "text" mail parameter. Nothing runs if the
    ''' DefaultConfigurationService is missing.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If cfs IsNot Nothing Then
            Dim ds As TORTERIODataSource = cfs.GetOrCreateDatasource("FM")
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            Log = LogManager.GetLogger(GetType(CheckDBBackup))
            Dim m_TagData As NameValueCollection = WorkflowHelper.GetTagDataFromWorkflow(wf)

            Try
                Dim sql As String = ""
                ' The left join keeps every database in sys.databases except tempdb. Databases with no
                ' qualifying backup get a NULL maxbacktime.
                sql = "SELECT dbs.name, maxbacktime.maxbacktime from sys.databases as dbs" + vbCrLf
                sql += "left join" + vbCrLf
                sql += "(" + vbCrLf
                sql += "Select" + vbCrLf
                sql += "msdb.dbo.backupset.database_name," + vbCrLf
                sql += "MAX (msdb.dbo.backupset.backup_start_date) As maxbacktime" + vbCrLf
                sql += "FROM msdb.dbo.backupmediafamily" + vbCrLf
                sql += "INNER JOIN msdb.dbo.backupset On msdb.dbo.backupmediafamily.media_set_id = msdb.dbo.backupset.media_set_id" + vbCrLf
                ' Backups older than seven days are filtered out here. A database whose newest
                ' backup is eight days old therefore gets a NULL maxbacktime, exactly like one
                ' never backed up.
                sql += "WHERE (CONVERT(datetime, msdb.dbo.backupset.backup_start_date, 102) >= GETDATE() - 7)" + vbCrLf
                sql += "Group by" + vbCrLf
                sql += "msdb.dbo.backupset.database_name" + vbCrLf
                sql += ")" + vbCrLf
                sql += "as maxbacktime on maxbacktime.database_name = dbs.name" + vbCrLf
                sql += "WHERE dbs.name <> 'tempdb'" + vbCrLf

                Dim dt As DataTable = ds.RunQuery(sql)

                Dim text As String = ""
                Dim backupText As String = ""
                Dim driveText As String = ""

                For Each dr As DataRow In dt.Rows
                    ' A database is listed when it has no backup in the window or its newest
                    ' backup started more than 24 hours ago. For example, a backup 30 hours ago
                    ' gives TotalHours 30 > 24 and is listed, while one 20 hours ago is not.
                    If dr("maxbacktime") Is DBNull.Value OrElse (Date.Now - CType(dr("maxbacktime"), DateTime)).TotalHours > 24 Then
                        backupText = backupText & (dr("name").ToString & ControlChars.CrLf & vbTab & "letztes Backup: " & dr("maxbacktime".ToString) & ControlChars.CrLf)
                    End If
                Next
                ' The heading is prefixed only when at least one database was listed, so a clean
                ' result adds nothing to the report.
                If backupText.Length > 0 Then
                    text = "Folgende Datenbanken wurden seit mehr als 24 Stunden nicht gesichert:" + ControlChars.CrLf + backupText
                End If

                ' DISTINCT collapses the identical volume rows that result when several database
                ' files share one volume. available_bytes / 1048576.0 converts bytes to MB, so
                ' 2,147,483,648 bytes becomes 2048.
                sql = "SELECT DISTINCT dovs.logical_volume_name AS LogicalName," + vbCrLf
                sql += "dovs.volume_mount_point AS Drive," + vbCrLf
                sql += "CONVERT(INT,dovs.available_bytes/1048576.0) AS FreeSpaceInMB" + vbCrLf
                sql += "FROM sys.master_files mf" + vbCrLf
                sql += "CROSS APPLY sys.dm_os_volume_stats(mf.database_id, mf.FILE_ID) dovs" + vbCrLf
                sql += "ORDER BY Drive" + vbCrLf

                dt = ds.RunQuery(sql)

                Dim dr1 As DataRow
                For Each dr1 In dt.Rows
                    ' Works although the alias is spelled FreeSpaceInMB, because DataRow column
                    ' lookup ignores case. The threshold is 1000 MB: a drive with 950 MB is
                    ' listed, while one with 1500 MB is not.
                    If CDbl(dr1("FreeSpaceinMB")) < 1000 Then
                        driveText = driveText & "Laufwerk " & dr1("Drive").ToString & " " & dr1("FreeSpaceinMB").ToString & " MB" & ControlChars.CrLf
                    End If
                Next dr1

                If driveText.Length > 0 Then
                    ' The drive section always starts with a line break. If no backup section
                    ' exists, the report therefore begins with an empty line.
                    text = text + ControlChars.CrLf + "Folgende Laufwerke haben wenig speicher:" + vbCrLf + driveText
                End If

                ' No mail is created when both checks pass.
                If text.Length > 0 Then
                    Dim drEvent As DataRow = PMClient.GetEventRow(ds, wf.EventId)
                    If drEvent IsNot Nothing Then
                        Dim sendmail As Boolean = False
                        ' The AutoSend flag for the workflow's Bereich/SubBereich is passed
                        ' unchanged as the last InsertMail argument.
                        sendmail = PMClient.AutoSend(ds, wf.Bereich, wf.SubBereich)
                        Dim maildId As Integer = 0
                        maildId = TORTERIO.BLL.FMCommon.InsertMail(ds, CInt(drEvent("ID")), wf.EventId, drEvent("WFId").ToString, _
                                                          Me.EMailTo, "", "", "pm@mail.example", "", _
                                                          "CAFM365 Datenbank Backup Übersicht", _
                                                          "", "", 0, sendmail)
                        ' Must follow InsertMail, because the body is attached to the mail through
                        ' the id that InsertMail returns.
                        TORTERIO.BLL.FMCommon.InsertMailParam(ds, maildId, "text", text.ToString)
                    End If
                End If
            Catch ex As Exception
                ' Log was assigned before the Try block, so it is available for failures from
                ' either query or the mail insertion.
                Log.Error(ex.ToString, ex)
                ' The error event needs the workflow's sender and area values, so it is skipped
                ' when no workflow was found in the context.
                If wf IsNot Nothing Then
                    PMClient.CreateErrorEvent(ds, ex, wf.EventSenderId, wf.Bereich, wf.SubBereich)
                End If
            End Try
        End If

        ' The activity closes normally even after an error, so failures surface only in the log
        ' and the error event.
        Return ActivityExecutionStatus.Closed
    End Function
End Class
