' Imports log rows that arrive as zipped XML mail attachments into T_FM_LOG. Two data sources are
' built from connection-string properties: one holds the mail inbox and the other is the logging
' target. GetAllMails selects unhandled exported-log attachments. For each attachment, the first
' zip entry is read into a DataTable and bulk-copied into the target. UpdateMailHandle then marks
' the mail as handled, which keeps it out of later runs. The expected attachment layout is the one
' LogToMail.CreateMail produces: a password-protected zip holding one XML file with schema.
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
Imports System.IO
Imports CsvHelper
Imports Ionic.Zip
Imports System.Data.Common
Imports TORTERIO.BLL.Webservice
Imports System.Net.Http

<Serializable()> _
Partial Public Class LogMailToTable
    Inherits Activity


    ''' <summary>
    ''' Both connection strings default to "". Only their server, catalog, user and password parts
    ''' are used.
    ''' </summary>
    Public Shared MailWatchConnectionStringProperty As DependencyProperty = DependencyProperty.Register("MailWatchConnectionString", GetType(System.String), GetType(LogMailToTable), New PropertyMetadata(""))
    Public Shared LoggingConnectionStringProperty As DependencyProperty = DependencyProperty.Register("LoggingConnectionString", GetType(System.String), GetType(LogMailToTable), New PropertyMetadata(""))

    Public Property MailWatchConnectionString() As String
        Get
            Return CType(GetValue(MailWatchConnectionStringProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(MailWatchConnectionStringProperty, value)
        End Set
    End Property

    Public Property LoggingConnectionString() As String
        Get
            Return Me.GetValue(LoggingConnectionStringProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(LoggingConnectionStringProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If cfs IsNot Nothing Then

            ' Only DataSource, InitialCatalog, UserID and Password are taken from the parsed
            ' string. Any other keywords in the connection string have no effect on the data
            ' source.
            Dim cnb As New SqlConnectionStringBuilder(LoggingConnectionString)
            Dim loggingDS As TORTERIO.XMLStructure.TORTERIODataSource = New TORTERIOSqlServerDS(cnb.DataSource, _
                                                        cnb.InitialCatalog, _
                                                        cnb.UserID, _
                                                        cnb.Password)

            cnb = New SqlConnectionStringBuilder(MailWatchConnectionString)
            Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = New TORTERIOSqlServerDS(cnb.DataSource, _
                                                        cnb.InitialCatalog _
                                                        , cnb.UserID, _
                                                        cnb.Password)

            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            Try
                ' GetAllMails joins attachments, so it returns one row per matching attachment. A
                ' mail with two zip attachments therefore appears twice.
                Using mails As DataTable = GetAllMails(ds)
                    If mails IsNot Nothing Then
                        For Each mailrow As DataRow In mails.Rows
                            ' "Data" holds the attachment bytes from the attachments table, which
                            ' comes in through select *.
                            Dim attachment As Byte() = mailrow("Data")
                            If attachment IsNot Nothing Then
                                Using ms_zip As New MemoryStream(attachment)
                                    Using content As Ionic.Zip.ZipFile = ZipFile.Read(ms_zip)

                                        ' The password is set after Read and before Extract, which
                                        ' is when encrypted entries are decrypted.
                                        content.Password = "<zip-password>"
                                        ms_zip.Position = 0

                                        If content IsNot Nothing AndAlso content.Entries.Count > 0 Then
                                            Using ms As New MemoryStream
                                                ' Only the first entry is imported, matching the
                                                ' single XML entry that LogToMail.CreateMail adds.
                                                content.Entries(0).Extract(ms) 'extract to stream ms
                                                ms.Position = 0
                                                If ms.Length > 0 Then
                                                    Using dt As New DataTable
                                                        ' The schema written with the data
                                                        ' (XmlWriteMode.WriteSchema in CreateMail) lets
                                                        ' ReadXml rebuild the columns and their types.
                                                        dt.ReadXml(ms)

                                                        If dt IsNot Nothing And dt.Rows.Count > 0 Then
                                                            Using bulckInsert As SqlBulkCopy = New SqlBulkCopy(CType(loggingDS.Connection, SqlConnection))
                                                                ' No ColumnMappings are set, so SqlBulkCopy maps
                                                                ' columns by position. The imported table's column
                                                                ' order must therefore line up with T_FM_LOG.
                                                                bulckInsert.DestinationTableName = "T_FM_LOG"
                                                                bulckInsert.WriteToServer(dt)
                                                                ' A mail is marked handled only after WriteToServer
                                                                ' succeeds. If a bulk copy throws, the Catch block
                                                                ' ends the loop, and that mail and all later ones
                                                                ' stay unhandled and are picked up again next run.
                                                                ' Mails whose attachment is empty are also never
                                                                ' marked.
                                                                UpdateMailHandle(CInt(mailrow("Id")), ds)
                                                            End Using
                                                        End If
                                                    End Using
                                                End If
                                            End Using
                                        End If
                                    End Using
                                End Using
                            End If
                        Next
                    End If
                End Using
            Catch ex As Exception
                ' The error event goes to the configured "FM" data source, not to either data
                ' source built from the connection strings.
                If wf IsNot Nothing Then
                    PMClient.CreateErrorEvent(cfs.GetOrCreateDatasource("FM"), ex, wf.EventSenderId, wf.Bereich, wf.SubBereich)
                End If
            End Try
        End If
        Return ActivityExecutionStatus.Closed
    End Function


    ''' <summary>
    ''' Inserting a HANDLED_DATE row makes the left join in GetAllMails find a non-null date, which
    ''' excludes the mail from later selections.
    ''' </summary>
    Private Sub UpdateMailHandle(ByVal mailId As Integer, ByVal ds As TORTERIODataSource)

        Dim query As String = "INSERT INTO T_PM_EMAIL_INBOX_HANDLED" & vbCrLf
        query = query + "(EMAIL_ID,HANDLED_DATE) VALUES (" & mailId & ", GETDATE())"
        ds.RunQuery(query)
    End Sub

    ''' <summary>
    ''' Selects unhandled mails sent to the data-services inbox whose subject contains LogExport_,
    ''' together with their .zip attachments. The subject prefix matches the zip name that LogToMail
    ''' uses as the mail subject.
    ''' </summary>
    Private Function GetAllMails(ByVal ds As TORTERIODataSource) As DataTable
        Dim query As String = "select * from T_PM_EMAIL_INBOX as mail" & vbCrLf
        query += "Left Join T_PM_EMAIL_INBOX_HANDLED as handl on mail.Id=handl.EMAIL_ID" & vbCrLf
        query += "Left join T_PM_EMAIL_INBOX_ATTACHMENTS as att on mail.Id=att.MailID" & vbCrLf
        query += "where mail.[To] ='dataservices@mail.example'and handl.HANDLED_DATE is null " & vbCrLf
        query += "And mail.Subject Like '%LogExport_%' and att.Name like '%.zip'"

        Return ds.RunQuery(query)
    End Function

End Class
