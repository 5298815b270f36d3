' Records an outgoing mail for the current workflow event in the "FM" data source. Execute
' captures the execution context and data source into fields and then calls SendMail, which
' depends on both being set first. SendMail builds the recipient list from personnel ids looked up
' in the database and from literal addresses. It takes the server, sender and default copy
' settings from app settings, inserts the mail together with its text parameter and optional
' attachment, and finally flags the mail according to the AutoSend setting for the workflow's
' area.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports System.Net.Mail
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface
Imports System.Collections.Generic

<Serializable()> Public Class SimpleSendMail

    Inherits Activity

    Public Shared MailToProperty As DependencyProperty = DependencyProperty.Register("MailTo", GetType(String), GetType(SimpleSendMail))
    Public Shared MailCcProperty As DependencyProperty = DependencyProperty.Register("MailCc", GetType(String), GetType(SimpleSendMail))
    Public Shared MailBCCProperty As DependencyProperty = DependencyProperty.Register("MailBCC", GetType(String), GetType(SimpleSendMail))
    Public Shared PNRToProperty As DependencyProperty = DependencyProperty.Register("PNRTo", GetType(String), GetType(SimpleSendMail))
    Public Shared SubjectProperty As DependencyProperty = DependencyProperty.Register("Subject", GetType(String), GetType(SimpleSendMail))
    Public Shared AttachmentProperty As DependencyProperty = DependencyProperty.Register("Attachment", GetType(Byte()), GetType(SimpleSendMail))
    Public Shared AttachmentFileNameProperty As DependencyProperty = DependencyProperty.Register("AttachmentFileName", GetType(String), GetType(SimpleSendMail))
    Public Shared TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(SimpleSendMail))
    Public Shared TemplateProperty As DependencyProperty = DependencyProperty.Register("Template", GetType(String), GetType(SimpleSendMail))


    Public Property MailTo() As String
        Get
            Return CType(GetValue(MailToProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(MailToProperty, value)
        End Set
    End Property

    Public Property MailCc() As String
        Get
            Return CType(GetValue(MailCcProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(MailCcProperty, value)
        End Set
    End Property

    Public Property MailBCC() As String
        Get
            Return CType(GetValue(MailBCCProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(MailBCCProperty, value)
        End Set
    End Property

    Public Property PNRsTo() As String
        Get
            Return CType(GetValue(PNRToProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(PNRToProperty, value)
        End Set
    End Property

    Public Property Attachment() As Byte()
        Get
            Return CType(GetValue(AttachmentProperty), Byte())
        End Get
        Set(ByVal value As Byte())
            SetValue(AttachmentProperty, value)
        End Set
    End Property

    Public Property Text() As String
        Get
            Return CType(GetValue(TextProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return CType(GetValue(SubjectProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(SubjectProperty, value)
        End Set
    End Property

    Public Property AttachmentFileName() As String
        Get
            Return CType(GetValue(AttachmentFileNameProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(AttachmentFileNameProperty, value)
        End Set
    End Property

    Public Property Template() As String
        Get
            Return CType(GetValue(TemplateProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TemplateProperty, value)
        End Set
    End Property


    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim ci = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim workflow As Activity = WorkflowHelper.GetWorkflowFromContext(executionContext)

        ' SendMail reads ds and m_ExecutionContext instead of taking parameters, so both must be
        ' assigned before it is called.
        m_ExecutionContext = executionContext
        ds = ci.GetOrCreateDatasource("FM")

        SendMail()


        Return MyBase.Execute(executionContext)
    End Function

    Private ds As TORTERIODataSource
    Private m_ExecutionContext As ActivityExecutionContext

    Private Sub SendMail()
        Dim mailGuid As Guid = Guid.NewGuid
        ' The SMTP and sender settings are read without a default. Only CC and BCC fall back to an
        ' empty string.
        Dim SMTPServer As String = WorkflowHelper.GetAppSetting("SMTPServer")
        Dim SMTPPort As String = WorkflowHelper.GetAppSetting("SMTPPort")
        Dim SMTPUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
        Dim SMTPPass As String = WorkflowHelper.GetAppSetting("SMTPPass")

        Dim MailFrom As String = WorkflowHelper.GetAppSetting("MailFrom")
        Dim DefaultMailCC = WorkflowHelper.GetAppSetting("MailCC", "")
        Dim DefaultMailBCC = WorkflowHelper.GetAppSetting("MailBCC", "")

        Dim workflow = CType(WorkflowHelper.GetWorkflowFromContext(m_ExecutionContext), IBaseWorkflowActivity)
        WorkflowHelper.ReloadEventParam(m_ExecutionContext)
        Dim par = CType(WorkflowHelper.GetParamFromWorkflow(workflow), Object)
        Dim TagData = WorkflowHelper.GetTagDataFromWorkflow(workflow)

        Dim dr = PMClient.GetEventRow(ds, workflow.EventId)
        ' AutoSend depends on the workflow's Bereich and SubBereich and is only passed on at the
        ' end, to UpdateMailSend.
        Dim AutoSend = PMClient.AutoSend(ds, workflow.Bereich, workflow.SubBereich)

        Dim allMailTo As New HashSet(Of String)
        Dim MailToList As New List(Of String)

        If FMCommon.IsSomething(PNRsTo) Then
            ' Trailing commas are removed, and the trimmed value is written back to the PNRsTo
            ' property. Each id is trimmed and kept only if it consists solely of digits, so only
            ' numbers reach the IN list. For example, "12, 7a, 34," gives ids 12 and 34, and the
            ' query ends in "in (12,34)".
            PNRsTo = PNRsTo.TrimEnd(",")
            Dim ids = PNRsTo.Split(","c).Select(Function(id) id.Trim()).Where(Function(id) id.Length > 0 AndAlso id.All(AddressOf Char.IsDigit)).ToList()
            If ids.Count > 0 Then
                Dim dt = ds.RunQuery("select email from T_telvz_vwMitarbeiterErw where id in (" & String.Join(",", ids) & ")")
                MailToList.AddRange(dt.AsEnumerable().Select(Function(row) row("Email").ToString()))
            End If
        End If

        If FMCommon.IsSomething(MailTo) Then
            ' Literal addresses are split on commas without trimming and are appended after the
            ' looked-up ones. Duplicates are kept.
            MailToList.AddRange(MailTo.Split(","))
        End If

        ' An empty recipient list aborts the activity with an ArgumentException before anything is
        ' inserted.
        If MailToList.Count < 1 Then
            Throw New ArgumentException("Es sind keine Adressen für den Mailversand gefunden worden.")
        End If
        Dim MailToString As String = String.Join(",", CType(MailToList, IEnumerable(Of String)))

        ' A non-empty MailCc replaces the app-setting CC rather than adding to it. BCC always
        ' comes from the MailBCC app setting.
        If FMCommon.IsSomething(MailCc) Then
            DefaultMailCC = MailCc
        End If

        ' The fourth argument is the part of EventId after its last underscore, so "EV_2_15" gives
        ' "15". With no underscore, LastIndexOf returns -1 and the whole id is passed. CInt on the
        ' SMTPPort setting throws if the setting is missing or not numeric.
        Dim MailId = FMCommon.InsertMail(ds, dr("ID"), mailGuid.ToString, workflow.EventId.Substring(workflow.EventId.LastIndexOf("_") + 1), MailToString, DefaultMailCC, DefaultMailBCC, MailFrom, "", Subject, Template, SMTPServer, CInt(SMTPPort), False)
        FMCommon.InsertMailParam(ds, MailId, "text", Text)
        ' The attachment is stored only when both a file name and bytes are present. Otherwise the
        ' mail is recorded without one.
        If FMCommon.IsSomething(AttachmentFileName) AndAlso Attachment IsNot Nothing AndAlso Not IsDBNull(Attachment) Then
            FMCommon.InsertMailAttachment(ds, MailId, AttachmentFileName, Attachment)
        End If
        ' This call runs last, so the mail, its text parameter and any attachment already exist
        ' when the mail is flagged with AutoSend.
        FMCommon.UpdateMailSend(ds, MailId, AutoSend)
    End Sub

End Class
