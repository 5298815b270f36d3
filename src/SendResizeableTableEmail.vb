' Queues one notification mail per row returned by the stored procedure spHandlePersChanges, all
' inside a single data-source transaction. Execute stores its execution context in a field,
' because sendMail reads the workflow and its event row through that context. sendMail must
' therefore only run after Execute has set it. EmailTo becomes each mail's recipient and EmailCC
' its CC. Any exception rolls back the transaction and is rethrown to the workflow.
Imports System.ComponentModel.Design
Imports log4net
Imports System.Workflow.ComponentModel
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports RKVView.Common
Imports System.Workflow.Runtime
Imports TORTERIO.XMLStructure.Modules
Imports TORTERIO.PM.Runtime.ClientInterface

<Serializable()> _
Public Class SendResizeableTableEmail
    Inherits Activity

    ''' <summary>
    ''' Marked NonSerialized, so the context is not persisted with the activity and is only
    ''' meaningful during the Execute call that assigned it.
    ''' </summary>
    <NonSerialized()> _
    Private _ExecutionContext As ActivityExecutionContext

    Public Shared EmailToProperty As DependencyProperty = DependencyProperty.Register("EmailTo", GetType(String), GetType(SendResizeableTableEmail), _
                                                      New PropertyMetadata(""))
    Public Shared EmailCCProperty As DependencyProperty = DependencyProperty.Register("EmailCC", GetType(String), GetType(SendResizeableTableEmail), _
                                             New PropertyMetadata(""))

    Public Property EmailTo As String
        Get
            Return MyBase.GetValue(EmailToProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(EmailToProperty, value)
        End Set
    End Property

    Public Property EmailCC As String
        Get
            Return MyBase.GetValue(EmailCCProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(EmailCCProperty, value)
        End Set
    End Property

    Public Property ExecutionContext As ActivityExecutionContext
        Get
            Return _ExecutionContext
        End Get
        Set(ByVal value As ActivityExecutionContext)
            _ExecutionContext = value
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim instanceService As DefaultConfigurationService = _
                executionContext.GetService(GetType(DefaultConfigurationService))

        If Not instanceService Is Nothing Then
            Dim ds As TORTERIODataSource = instanceService.GetOrCreateDatasource("FM")
            Me.ExecutionContext = executionContext

            ' The transaction spans the procedure call and every queued mail. An exception
            ' rolls it back and propagates.
            ds.BeginTransaction()
            Try
                ds.TimeOut = 1800
                Dim wf = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
                ' When no workflow is resolved, the transaction is committed with nothing done.
                If Not wf Is Nothing Then
                    Dim dt_email = ds.ExcecuteProcedureQuery("spHandlePersChanges")
                    For Each dr As System.Data.DataRow In dt_email.Rows
                        ' Each column is converted to String; a DBNull value in ident, pnr or HID
                        ' fails the conversion, and the Catch then rolls back every mail queued so
                        ' far.
                        Dim ident As String = dr("ident")
                        Dim pnr As String = dr("pnr")
                        Dim hid As String = dr("HID")

                        sendMail(ds, EmailTo, ident, pnr, hid)
                    Next
                End If
                ds.CommitTransaction()
            Catch
                ds.RollbackTransaction()
                Throw
            End Try
        End If

        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
    End Function

    Private Sub sendMail(ByVal ds As TORTERIODataSource, ByVal mail As String, ByVal ident As String, ByVal pnr As String, ByVal hid As String)
        ' A fresh GUID per mail is stored with it as the tracking ID.
        Dim trackingID = Guid.NewGuid
        Dim smtpServer As String = WorkflowHelper.GetAppSetting("SMTPServer")
        Dim smtpPort As String = WorkflowHelper.GetAppSetting("SMTPPort")
        Dim smtpUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
        Dim smtpPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
        Dim fromEmail As String = WorkflowHelper.GetAppSetting("MailFrom")
        Dim ccEmail As String = WorkflowHelper.GetAppSetting("MailCC", "")
        Dim bccEmail As String = WorkflowHelper.GetAppSetting("MailBCC", "")
        Dim wf = CType(WorkflowHelper.GetWorkflowFromContext(ExecutionContext), IBaseWorkflowActivity)
        WorkflowHelper.ReloadEventParam(ExecutionContext)
        Dim param = WorkflowHelper.GetParamFromWorkflow(wf)
        Dim tagdata = WorkflowHelper.GetTagDataFromWorkflow(wf)


        Dim dtEvent = PMClient.GetEventRow(ds, wf.EventId)
        Dim autosend = PMClient.AutoSend(ds, wf.Bereich, wf.SubBereich)
        ' The fourth argument is the part of EventId after its last underscore: "evt_42" gives
        ' "42". An id without an underscore is passed whole, because LastIndexOf returns -1 and -1
        ' + 1 = 0. CInt(smtpPort) throws on a non-numeric SMTPPort setting, which aborts and rolls
        ' back the batch.
        Dim mailId = FMCommon.InsertMail(ds, CInt(dtEvent.Item("ID")), trackingID.ToString, wf.EventId.Substring(wf.EventId.LastIndexOf("_") + 1), mail, EmailCC, bccEmail, fromEmail, "", "RKV-View Prozessmanagement (Anlagenmanagement) - Höhenverstellbarer Tisch", "ResizeableTableMailText.html", smtpServer, CInt(smtpPort), False)
        ' Name, PNR and HID are stored as parameters keyed by the mailId that InsertMail returned,
        ' so they must follow that call.
        FMCommon.InsertMailParam(ds, mailId, "Name", ident)
        FMCommon.InsertMailParam(ds, mailId, "PNR", pnr)
        FMCommon.InsertMailParam(ds, mailId, "HID", hid)
        ' The send state comes from PMClient.AutoSend for the workflow's Bereich and SubBereich
        ' and is applied last, after all parameters exist.
        FMCommon.UpdateMailSend(ds, mailId, autosend)
    End Sub

End Class
