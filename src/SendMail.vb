' Sends an HTML e-mail built from a template file as a step of a workflow, or writes the mail to a
' table instead of sending it. Execute overlays app settings on the designer properties and loads
' the parameter object and tag data from the enclosing workflow. It builds the To list, optionally
' adding addresses from a rights query, then calls SendEMail and stores the result in MailSent and
' in the workflow's tag data. SendEMail embeds the template's images as inline attachments and
' fills #tokens# through ReplaceInfoTokens, which reads Param by reflection. Execute must set Log,
' m_Param, m_TagData and m_DataSource before SendEMail runs, because SendEMail reads them without
' setting them.
Imports System.ComponentModel
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Design
Imports System.Xml.Serialization

Imports System.Collections.Specialized

Imports System.Net
Imports System.Net.Mail
Imports System.Threading

Imports System.Net.Mime

Imports TORTERIO.PM.Runtime.ClientInterface
Imports System.Text
Imports System.Text.RegularExpressions
Imports TORTERIO.XMLStructure
Imports System.Reflection

''' <summary>
''' The activity is serializable, but Log and the three working fields are excluded. After the
''' workflow is persisted and reloaded they are Nothing until Execute assigns them again.
''' </summary>
<Serializable()> _
      Public Class SendMail
    Inherits Activity

    ''' <summary>
    ''' Joins the deduplicated To entries. Designers write To addresses separated by ";", and from
    ''' this point on the lists use "," like the CC and BCC strings passed to
    ''' MailAddressCollection.Add.
    ''' </summary>
    Private Const MailSeperator As String = ","

    ''' <summary>
    ''' Assigned at the start of Execute, so SendEMail and GetEMailAddressesFromRights depend on
    ''' Execute having run first. ReplaceInfoTokens fetches its own logger and does not use this
    ''' field.
    ''' </summary>
    <NonSerialized()> Friend Log As log4net.ILog
    ''' <summary>
    ''' The data source named "FM", taken from DefaultConfigurationService in Execute. It stays
    ''' Nothing when that service is not registered, and the lookups that receive it check for
    ''' Nothing.
    ''' </summary>
    <NonSerialized()> Private m_DataSource As TORTERIODataSource
    ''' <summary>
    ''' The workflow's parameter object. Its public properties and their attributes supply the IDs,
    ''' the "Bereich" value and the token values.
    ''' </summary>
    <NonSerialized()> Private m_Param As Object
    ''' <summary>
    ''' Name/value pairs from the workflow, used as #key# tokens and as mail parameters. Execute
    ''' adds a fresh "uid" and the "eventid" to it.
    ''' </summary>
    <NonSerialized()> Private m_TagData As NameValueCollection = Nothing

#Region " Dependency Properties "

#Region " E-Mail Adressen "

    ''' <summary>
    ''' A list separated by ";". Empty entries and exact duplicates are dropped in Execute before
    ''' the rights addresses are appended.
    ''' </summary>
    Public Shared EMailToProperty As DependencyProperty = DependencyProperty.Register("EMailTo", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Adressen"), DisplayName("An")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property EMailTo() As String
        Get
            Return CType(GetValue(EMailToProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(EMailToProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Passed to MailMessage.CC.Add as is, so several addresses must be separated by ",". SendEMail
    ''' also uses it as the To list when To is empty.
    ''' </summary>
    Public Shared EMailCCProperty As DependencyProperty = DependencyProperty.Register("EMailCC", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Adressen"), DisplayName("CC")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property EMailCC() As String
        Get
            Return CType(GetValue(EMailCCProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(EMailCCProperty, value)
        End Set
    End Property

    Public Shared EMailBCCProperty As DependencyProperty = DependencyProperty.Register("EMailBCC", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Adressen"), DisplayName("BCC")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property EMailBCC() As String
        Get
            Return CType(GetValue(EMailBCCProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(EMailBCCProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Replaced by the EmailFrom app setting in Execute. SendEMail may replace it again with the
    ''' MailFrom setting.
    ''' </summary>
    Public Shared EMailFromProperty As DependencyProperty = DependencyProperty.Register("EMailFrom", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Adressen"), DisplayName("Von")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
     Public Property EMailFrom() As String
        Get
            Return CType(GetValue(EMailFromProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(EMailFromProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When this and the MailReply setting are both empty or Nothing, no Reply-To header is set.
    ''' </summary>
    Public Shared EMailReplyProperty As DependencyProperty = DependencyProperty.Register("EMailReply", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Adressen"), DisplayName("Antwortadresse")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
     Public Property EMailReply() As String
        Get
            Return CType(GetValue(EMailReplyProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(EMailReplyProperty, value)
        End Set
    End Property


#End Region

    ''' <summary>
    ''' When True, Execute appends every address returned by GetEMailAddressesFromRights. That query
    ''' runs only when a LiegId is found on Param and Param has a "Bereich" property.
    ''' </summary>
    Public Shared MailAdressesFromRightSystemProperty As DependencyProperty = DependencyProperty.Register("MailAdressesFromRightSystem", GetType(Boolean), GetType(SendMail))
    <Category("E-Mail Adressen"), DisplayName("Vom Rechtesystem auslesen")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
     Public Property MailAdressesFromRightSystem() As Boolean
        Get
            Return CBool(GetValue(MailAdressesFromRightSystemProperty))
        End Get

        Set(ByVal value As Boolean)
            Me.SetValue(MailAdressesFromRightSystemProperty, value)
        End Set
    End Property


#Region " E-Mail Info "

    Public Shared SubjectProperty As DependencyProperty = DependencyProperty.Register("Subject", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Info"), DisplayName("Betreff")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
     Public Property Subject() As String
        Get
            Return CType(GetValue(SubjectProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(SubjectProperty, value)
        End Set
    End Property

    Public Shared AttachmentsProperty As DependencyProperty = DependencyProperty.Register("Attachments", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Info"), DisplayName("Anhänge")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
     Public Property Attachments() As String
        Get
            Return CType(GetValue(AttachmentsProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(AttachmentsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The body starts as this text. The filled template replaces it whenever a template file is
    ''' found.
    ''' </summary>
    Public Shared MessageProperty As DependencyProperty = DependencyProperty.Register("Message", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Info"), DisplayName("Nachricht")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
     Public Property Message() As String
        Get
            Return CType(GetValue(MessageProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(MessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A path with ":" or starting with "\\" is used as given. Any other path is relative to the
    ''' application base directory. If no file exists there, the file name alone is looked up in the
    ''' TemplateFolder directory.
    ''' </summary>
    Public Shared TemplateProperty As DependencyProperty = DependencyProperty.Register("Template", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Info"), DisplayName("Vorlage verwenden")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
     Public Property Template() As String
        Get
            Return CType(GetValue(TemplateProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(TemplateProperty, value)
        End Set
    End Property

    Public Shared PriorityProperty As DependencyProperty = DependencyProperty.Register("Priority", GetType(MailPriority), GetType(SendMail))
    <Category("E-Mail Info"), DisplayName("Priorität")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
     Public Property Priority() As MailPriority
        Get
            Return CType(GetValue(PriorityProperty), MailPriority)
        End Get

        Set(ByVal value As MailPriority)
            Me.SetValue(PriorityProperty, value)
        End Set
    End Property

#End Region

#Region " E-Mail Server "

    Public Shared SMTPServerProperty As DependencyProperty = DependencyProperty.Register("SMTPServer", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Server"), DisplayName("SMTP Server")> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
   Public Property SMTPServer() As String
        Get
            Return CType(GetValue(SMTPServerProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(SMTPServerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The SMTPPort app setting overrides this in Execute. That conversion runs before Execute's
    ''' Try, so a numeric value outside 0 to 65535 throws out of Execute instead of being recorded
    ''' in MailError.
    ''' </summary>
    Public Shared PortProperty As DependencyProperty = DependencyProperty.Register("Port", GetType(System.UInt16), GetType(SendMail))
    <Category("E-Mail Server"), DisplayName("SMTP Port"), Browsable(True)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Port() As UInt16
        Get
            Return CType(GetValue(PortProperty), UInt16)
        End Get

        Set(ByVal value As UInt16)
            Me.SetValue(PortProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Credentials are sent only when both Username and Password are non-empty. A user name without
    ''' a password therefore connects without credentials.
    ''' </summary>
    Public Shared UsernameProperty As DependencyProperty = DependencyProperty.Register("Username", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Server"), DisplayName("Benutzername"), Browsable(True)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
   Public Property Username() As String
        Get
            Return CType(GetValue(UsernameProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(UsernameProperty, value)
        End Set
    End Property

    Public Shared PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(System.String), GetType(SendMail))
    <Category("E-Mail Server"), DisplayName("Kennwort"), Browsable(True)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Password() As String
        Get
            Return CType(GetValue(PasswordProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(PasswordProperty, value)
        End Set
    End Property

#End Region

#Region " Nachverfolgung "
    ''' <summary>
    ''' The setter also writes MailSentStr as "true" or "false", so both tracking properties change
    ''' together.
    ''' </summary>
    Public Shared MailSentProperty As DependencyProperty = DependencyProperty.Register("MailSent", GetType(System.Boolean), GetType(SendMail))
    <Category("Nachverfolgung"), DisplayName("Gesendet"), [ReadOnly](True)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property MailSent() As Boolean
        Get
            Return CType(GetValue(MailSentProperty), Boolean)
        End Get

        Set(ByVal value As Boolean)
            Me.SetValue(MailSentProperty, value)
            MailSentStr = value.ToString.ToLower
        End Set
    End Property

    ''' <summary>
    ''' Holds the full exception text from the last failure, set by either Execute or SendEMail. It
    ''' is not cleared on a later success.
    ''' </summary>
    Public Shared MailErrorProperty As DependencyProperty = DependencyProperty.Register("MailError", GetType(System.String), GetType(SendMail))
    <Category("Nachverfolgung"), DisplayName("Fehler"), [ReadOnly](True)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property MailError() As String
        Get
            Return CType(GetValue(MailErrorProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(MailErrorProperty, value)
        End Set
    End Property

    Public Shared MailSentStrProperty As DependencyProperty = DependencyProperty.Register("MailSentStr", GetType(System.String), GetType(SendMail))
    <Category("Nachverfolgung"), DisplayName("Gesendet An"), [ReadOnly](True)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property MailSentStr() As String
        Get
            Return CType(GetValue(MailSentStrProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(MailSentStrProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Replaces the property description in mails and mail parameters whenever LiegId is empty, the
    ''' lookup fails or the lookup returns an empty string. ObjBezEmptyText below plays the same
    ''' role for the object description.
    ''' </summary>
    Public Shared LiegBezEmptyTextProperty As DependencyProperty = DependencyProperty.Register("LiegBezEmptyText", GetType(System.String), GetType(SendMail), New PropertyMetadata("keine Liegenschaftsinformationen vorhanden!"))
    <Description("LiegBezEmptyText"), Category("LiegBezEmptyText Category"), Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property LiegBezEmptyText() As String
        Get
            Return CType(GetValue(LiegBezEmptyTextProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(LiegBezEmptyTextProperty, value)
        End Set
    End Property

    Public Shared ObjBezEmptyTextProperty As DependencyProperty = DependencyProperty.Register("ObjBezEmptyText", GetType(System.String), GetType(SendMail), New PropertyMetadata("keine Objektinformationen vorhanden!"))
    <Description("ObjBezEmptyText"), Category("ObjBezEmptyText Category"), Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property ObjBezEmptyText() As String
        Get
            Return CType(GetValue(ObjBezEmptyTextProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(ObjBezEmptyTextProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Template, SMTPServer, Port and EMailReply get no defaults here. They keep whatever the
    ''' designer or the app settings give them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Set default values
        EMailTo = ""
        EMailFrom = ""
        EMailCC = ""
        EMailBCC = ""
        Priority = Mail.MailPriority.Normal
        Message = "Nicht gesetzt!"
        Subject = "RKV-View Prozessmanagement"
        MailSent = False
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' An empty setting or "false", in any letter case, ends the activity before the logger is
        ' even created, with MailSent left at False. Any other value, such as "no", enables
        ' sending.
        Dim mySendMailEnabled As String = WorkflowHelper.GetAppSetting("SendMailEnabled")
        If mySendMailEnabled = String.Empty OrElse mySendMailEnabled.ToLower = "false" Then Return ActivityExecutionStatus.Closed

        ' Each server setting below overrides the designer value unless it is empty or the literal
        ' "false". This lets a deployment change the server, port, credentials and sender without
        ' editing workflows.
        Dim myConfigSmtpServer As String = WorkflowHelper.GetAppSetting("SMTPServer")
        If myConfigSmtpServer <> String.Empty AndAlso myConfigSmtpServer.ToLower <> "false" Then
            SMTPServer = myConfigSmtpServer
        End If

        Dim myConfigSmtpPort As String = WorkflowHelper.GetAppSetting("SMTPPort")
        If myConfigSmtpPort <> String.Empty AndAlso myConfigSmtpPort.ToLower <> "false" AndAlso IsNumeric(myConfigSmtpPort) Then
            Port = CType(myConfigSmtpPort, UInt16)
        End If

        Dim myConfigSmtpUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
        If myConfigSmtpUser <> String.Empty AndAlso myConfigSmtpUser.ToLower <> "false" Then
            Username = myConfigSmtpUser
        End If

        Dim myConfigSmtpPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
        If myConfigSmtpPass <> String.Empty AndAlso myConfigSmtpPass.ToLower <> "false" Then
            Password = myConfigSmtpPass
        End If

        Dim myConfigEmailFrom As String = WorkflowHelper.GetAppSetting("EmailFrom")
        If myConfigEmailFrom <> String.Empty AndAlso myConfigEmailFrom.ToLower <> "false" Then
            EMailFrom = myConfigEmailFrom
        End If

        'Initialize Logger.
        Me.Log = log4net.LogManager.GetLogger(GetType(SendMail))

        ' In Visual Basic, Nothing compares equal to String.Empty, so these checks turn an unset
        ' property into a real empty string. Without them the Split calls and string
        ' concatenations that follow could receive Nothing.
        If Me.EMailTo = String.Empty Then
            Me.EMailTo = ""
        End If
        If Me.EMailFrom = String.Empty Then
            Me.EMailFrom = ""
        End If

        If Me.EMailCC = String.Empty Then
            Me.EMailCC = ""
        End If
        If Me.EMailBCC = String.Empty Then
            Me.EMailBCC = ""
        End If

        Try
            Dim myWorkflow = DirectCast(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            If Not myWorkflow Is Nothing Then
                ' Reloads the event parameters before the parameter object is read, so the tokens
                ' reflect the workflow's current values.
                WorkflowHelper.ReloadEventParam(executionContext)
                Me.m_Param = WorkflowHelper.GetParamFromWorkflow(myWorkflow)
                Me.m_TagData = WorkflowHelper.GetTagDataFromWorkflow(myWorkflow)
            End If

            ' The Then branch is empty on purpose: existing tag data is kept and written to
            ' directly, and a new collection is created only when the workflow had none.
            If Not m_TagData Is Nothing Then
            Else
                m_TagData = New NameValueCollection
            End If


            ' A new GUID on every run, so repeated executions of the same workflow get distinct
            ' "uid" token and parameter values.
            m_TagData("uid") = Guid.NewGuid().ToString()

            m_TagData("eventid") = myWorkflow.EventId


            Dim mailToTemp As String = ""
            If Me.EMailTo = String.Empty Then
                Me.EMailTo = ""
            End If
            ' Example: "a@x;b@x;;a@x" splits into a@x, b@x, a@x, Distinct keeps a@x and b@x, and
            ' the join gives "a@x,b@x". Distinct compares case-sensitively, so "A@x" and "a@x" are
            ' both kept.
            Dim mailToEntries = EMailTo.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            If mailToEntries.Length > 0 Then
                mailToTemp = Join(mailToEntries.Distinct.ToArray, MailSeperator).TrimEnd(",")
            End If
            Dim objService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
            If Not objService Is Nothing Then
                m_DataSource = objService.GetOrCreateDatasource("FM")
            End If

            ' GetSpecialInfoFromProperties swallows its own exceptions, so with m_Param Nothing
            ' the IDs stay empty and no rights lookup happens. A non-empty LiegId implies Param is
            ' not Nothing, which HasProperty needs.
            If MailAdressesFromRightSystem Then
                Dim LiegId As String = ""
                Dim param = Me.m_Param
                Dim Objektid As String = Nothing
                Dim RKVId As String = Nothing
                GetSpecialInfoFromProperties(param, LiegId, Objektid, RKVId)
                If LiegId <> String.Empty AndAlso HasProperty(Me.m_Param, "Bereich") Then
                    ' The rights result ends with ",", for example "c@z,". With an empty To list
                    ' this gives ",c@z,", which the cleanup on the next step reduces to "c@z".
                    mailToTemp &= "," & GetEMailAddressesFromRights(m_DataSource, LiegId, GetParamPropertyValue(Me.m_Param, "Bereich"))
                End If
            End If

            ' Removes one level of doubled commas and any leading or trailing comma. Example:
            ' "a@x,,c@z," becomes "a@x,c@z".
            mailToTemp = mailToTemp.Replace(",,", ",").TrimStart(",").TrimEnd(",")
            Me.MailSent = SendEMail(mailToTemp, executionContext)

            If Not myWorkflow Is Nothing Then
                If myWorkflow.TagData Is Nothing Then
                    myWorkflow.TagData = New NameValueCollection
                End If
                ' Stores the outcome as "true" or "false" in the workflow's tag data, so later
                ' steps of the workflow can branch on it.
                myWorkflow.TagData("MailSent") = Me.MailSent.ToString.ToLower
            End If
        Catch ex As Exception
            ' Fetches the workflow again because the one from the Try block is out of scope here.
            ' If none is found, the log shows the text "null".
            Dim myWorkflowId As String = "null"
            Dim myWorkflow = DirectCast(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            If Not myWorkflow Is Nothing Then
                myWorkflowId = myWorkflow.EventId
            End If
            Me.Log.Error("Workflow EventId: " & myWorkflowId & vbNewLine & "Error while sending mail.", ex)
            Me.MailSent = False
            Me.MailError = ex.ToString
        End Try

        ' Execute returns Closed on both success and failure. Failures show up through MailSent,
        ' MailError and the log rather than as an activity fault.
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Cancel, HandleFault and OnClosed only delegate to Activity and add no behaviour.
    ''' </summary>
    Protected Overrides Function Cancel(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Return MyBase.Cancel(executionContext)
    End Function

    Protected Overrides Function HandleFault(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext, ByVal [exception] As System.Exception) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Return MyBase.HandleFault(executionContext, [exception])
    End Function

    Protected Overrides Sub OnClosed(ByVal provider As System.IServiceProvider)
        MyBase.OnClosed(provider)
    End Sub

#Region " Methods "
    ''' <summary>
    ''' Returns True once the mail is sent, or once it is written to the mail table. It returns
    ''' False after any caught exception, having created an error event, logged the exception and
    ''' set MailError. It needs Log set, and uses m_Param, m_TagData and m_DataSource as Execute
    ''' left them.
    ''' </summary>
    Public Function SendEMail(ByVal tEMailTo As String, ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As Boolean
        Try
            Me.Log.Info(String.Format("MailTo: {0}, MailCC: {1}, MailBCC: {2}", tEMailTo, EMailCC, EMailBCC))

            ' The MailBCC setting is appended to the EMailBCC property itself. A second call on
            ' the same instance therefore appends it again.
            Dim myMailBcc = WorkflowHelper.GetAppSetting("MailBCC")
            If myMailBcc <> String.Empty Then
                EMailBCC = (EMailBCC & "," & myMailBcc).TrimStart(",").TrimEnd(",")
            End If

            ' When To is empty but CC or BCC is set, an exception is thrown and caught at once
            ' only to report an error event. The mail then goes to the CC and BCC addresses as To,
            ' and they still appear in CC and BCC.
            If tEMailTo = String.Empty Then
                If EMailCC <> String.Empty OrElse EMailBCC <> String.Empty Then
                    Try
                        Throw New EMailToEmptyException("Die EMail Adresse darf nicht leer sein.")
                    Catch ex As Exception
                        Dim workflow = DirectCast(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
                        ' No error event is raised for a workflow whose Bereich is "Error", so
                        ' failures inside error workflows do not create further error events.
                        If workflow.Bereich <> "Error" Then
                            ' If the raw event parameters contain a ZUIDText element, its value
                            ' identifies the source of the error event. Otherwise EventSenderId is
                            ' used.
                            If workflow.EventParamNative.Contains("<ZUIDText>") Then
                                PMClient.CreateErrorEvent(m_DataSource, ex, workflow.EventParam("ZUIDText"), workflow.Bereich, workflow.SubBereich)
                            Else
                                PMClient.CreateErrorEvent(m_DataSource, ex, workflow.EventSenderId, workflow.Bereich, workflow.SubBereich)
                            End If
                        End If

                    End Try
                    ' Example: CC "c@x" and BCC "" give "c@x,", which the trim on the next line
                    ' reduces to "c@x".
                    tEMailTo = EMailCC & "," & EMailBCC
                    tEMailTo = tEMailTo.TrimStart(",").TrimEnd(",")
                End If
            End If

            If tEMailTo = String.Empty Then
                ' Reached only when To, CC and BCC are all empty. The outer Catch turns this into
                ' a False result.
                Throw New ArgumentException("Die EMail Adresse darf nicht leer sein.")
            End If

            Me.Log.Info(String.Format("Mail Adresses Result: {0}, MailCC: {1}, MailBCC: {2}", tEMailTo, EMailCC, EMailBCC))

            'Create new MailMessage.
            Using myMailMessage As MailMessage = New MailMessage()

            'Specify To.
            myMailMessage.To.Add(WorkflowHelper.GetAppSetting("MailTo", tEMailTo).Replace(";", ","))

            'Specify From
            If (EMailFrom <> String.Empty) OrElse (WorkflowHelper.GetAppSetting("MailFrom", "") <> String.Empty) Then
                ' The two-argument GetAppSetting calls pass the property as the second value. A
                ' non-empty MailFrom setting is what makes the From header appear even when
                ' EMailFrom is empty.
                myMailMessage.From = New MailAddress(WorkflowHelper.GetAppSetting("MailFrom", EMailFrom))
            End If

            If (EMailReply <> String.Empty) OrElse (WorkflowHelper.GetAppSetting("MailReply", "") <> String.Empty) Then
                myMailMessage.ReplyTo = New MailAddress(WorkflowHelper.GetAppSetting("MailReply", EMailReply))
            End If

            If EMailCC <> String.Empty Then
                myMailMessage.CC.Add(EMailCC)
            End If
            ' The MailCC setting is added as additional CC addresses on top of EMailCC, not in
            ' place of them.
            If WorkflowHelper.GetAppSetting("MailCC", "") <> String.Empty Then
                myMailMessage.CC.Add(WorkflowHelper.GetAppSetting("MailCC", EMailCC))
            End If
            If EMailBCC <> String.Empty Then
                myMailMessage.Bcc.Add(EMailBCC)
            End If

            'Mailbetreff setzen.
            myMailMessage.Subject = Me.Subject
            ' The body is always sent as HTML, including when it is the plain Message text.
            myMailMessage.IsBodyHtml = True

            '*************************** Filling in Nachricht *****************************************
            Dim myMessage As String = Message
            Dim myTemplate As String = Template

            ' Example: "Vorlagen\a.htm" becomes BaseDirectory\Vorlagen\a.htm, while "C:\x\a.htm"
            ' and "\\srv\a.htm" are left unchanged.
            If myTemplate <> String.Empty AndAlso Not myTemplate.Contains(":") AndAlso Not myTemplate.StartsWith("\\") Then
                myTemplate = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, myTemplate)
            End If

            ' Example: a missing "C:\old\a.htm" is retried as BaseDirectory\Template\a.htm, or
            ' under the folder named by the TemplateFolder setting. An empty Template ends at a
            ' folder path, not a file, so it also throws here and the method returns False.
            If Not IO.File.Exists(myTemplate) Then
                Dim myTemplatePath As String = WorkflowHelper.GetAppSetting("TemplateFolder", "Template")
                myTemplate = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, myTemplatePath, IO.Path.GetFileName(myTemplate))
                If Not IO.File.Exists(myTemplate) Then
                    Throw New Exception("Die Emailvorlage """ & myTemplate & """ existiert nicht!")
                End If
            End If

            If (myTemplate <> String.Empty) AndAlso IO.File.Exists(myTemplate) Then
                ' Encoding.Default is the system's ANSI code page, so a template without a
                ' byte-order mark must be saved in that code page for umlauts to survive.
                Dim myTemplateData As String = IO.File.ReadAllText(myTemplate, System.Text.Encoding.Default)

                'remove span tags directly after a token marker
                Dim space = ""
                Dim Start = 0
                ' Editors wrap tokens in span tags. Example: "x#<span style=a>name</span>#"
                ' becomes "x#name</span>#" and then "x#name#". Each pass replaces every copy of
                ' the found opening tag. Because the test is "> 0", a marker at position 0 is not
                ' handled.
                While (myTemplateData.IndexOf("#<span") > 0)
                    Start = myTemplateData.IndexOf("#<span")
                    If Start <> -1 Then
                        Dim Ende = myTemplateData.IndexOf(">", Start)
                        space = myTemplateData.Substring(Start, (Ende - Start) + 1)
                        myTemplateData = myTemplateData.Replace(space, "#")
                        myTemplateData = myTemplateData.Replace("</span>#", "#")
                    End If
                End While

                'Ziel: Image-Tag durch cid:1 ersetzen und als Attachment mit Content-Id:1 anhängen
                Dim imgSrc As String = ""
                Dim imgTagPos As Integer = 0
                Dim imgSrcEnd As Integer
                Dim imgSrcStart As Integer
                Dim imgNumber As Integer = 1
                ' Image sources are resolved relative to the folder of the template actually used,
                ' which may be the TemplateFolder fallback.
                Dim strGraphicPath As String = IO.Path.GetDirectoryName(myTemplate)
                ' Each <img tag's src is read as the text between src=" and the next space, minus
                ' both quotes, so src must be double-quoted and followed by a space or the closing bracket. For <img
                ' src="logo.gif" alt=""> the span src="logo.gif" is 14 characters long, 14 - 6 =
                ' 8, which yields logo.gif.
                While (myTemplateData.IndexOf("<img ", imgTagPos) > 0) And imgTagPos < myTemplateData.Length
                    imgTagPos = myTemplateData.IndexOf("<img ", imgTagPos)
                    Dim imgSrcTagEnd As Integer = myTemplateData.IndexOf(">", imgTagPos)
                    Dim imgTagAll As String = myTemplateData.Substring(imgTagPos, imgSrcTagEnd - imgTagPos)
                    imgSrcStart = myTemplateData.IndexOf("src=", imgTagPos)
                    imgSrcEnd = myTemplateData.IndexOf(" ", imgSrcStart)
                    If imgSrcEnd = -1 OrElse imgSrcEnd > imgSrcTagEnd Then imgSrcEnd = imgSrcTagEnd
                    imgSrc = myTemplateData.Substring(imgSrcStart + 5, (imgSrcEnd - imgSrcStart) - 6)
                    ' Moves the search position back from the tag's end by the length of the
                    ' source. This keeps it past the current "<img " so the same tag is not found
                    ' again, and a source shorter than the tag keeps the position inside it.
                    imgTagPos = imgSrcTagEnd - Len(imgSrc)
                    ' Sources written as #token# are left for ReplaceInfoTokens, and sources already rewritten to cid:n are kept. Every other
                    ' source is attached inline from the template's folder, with "/" turned into
                    ' "\" and the type always image/gif. Every occurrence of that source text in
                    ' the template becomes cid:n. The number n counts every img tag, including
                    ' skipped ones, so content ids can have gaps.
                    If Not Regex.IsMatch(imgSrc, "#.*#") AndAlso Not imgSrc.StartsWith("cid:") Then
                        ' The path joins the template folder with the source. A missing image file
                        ' makes the Attachment constructor throw, and the whole mail fails with
                        ' False.
                        Dim attach As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(System.IO.Path.Combine(strGraphicPath, Replace(imgSrc, "/", "\")), "image/gif")
                        attach.ContentId = CType(imgNumber, String)
                        attach.ContentDisposition.Inline = True
                        attach.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                        myMailMessage.Attachments.Add(attach)
                        myTemplateData = myTemplateData.Replace(imgSrc, "cid:" & CType(imgNumber, String))
                        ' Moves the search position past the inserted "cid:n" text before looking
                        ' for the next tag.
                        imgTagPos = imgTagPos + Len("cid:" & CType(imgNumber, String))
                    End If
                    imgNumber = imgNumber + 1
                End While
                'ende Ziel
                myMessage = ReplaceInfoTokens(Me.m_Param, myTemplateData, m_DataSource, m_TagData)
            End If

            'Mailtext setzen.
            myMailMessage.Body = myMessage

            'Specify Priority.
            myMailMessage.Priority = Me.Priority

            'SMTP-Server für Mailversand setzen.
            Using mySmtpClient As SmtpClient = New SmtpClient()
            ' Host and port come from the designer values or from the overrides applied in
            ' Execute.
            mySmtpClient.Host = SMTPServer
            mySmtpClient.Port = CInt(Port)

            'Credentials eingetragen ?
            If Me.Username <> String.Empty AndAlso Me.Password <> String.Empty Then
                mySmtpClient.Credentials = New System.Net.NetworkCredential(Me.Username, Me.Password)
            End If

            'Sendmail
            Dim myMailToTable As String = WorkflowHelper.GetAppSetting("MailToTable")
            ' When MailToTable is "true", nothing is sent over SMTP here. The mail's headers,
            ' template path, host, port and AutoSend flag are stored through the data layer
            ' instead. When no event row is found, nothing is stored and the method still returns
            ' True.
            If myMailToTable <> String.Empty AndAlso myMailToTable.ToLower = "true" Then
                Dim workflow = DirectCast(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
                Dim dr = PMClient.GetEventRow(m_DataSource, workflow.EventId)
                If Not dr Is Nothing Then
                    ' The AutoSend flag is looked up for the workflow's Bereich and SubBereich and
                    ' stored with the mail row.
                    Dim AutoSend As Boolean = PMClient.AutoSend(m_DataSource, workflow.Bereich, workflow.SubBereich)
                    ' ReplyTo is stored as an empty string when no Reply-To was set. The returned
                    ' id links the mail parameters inserted below to this mail row.
                    Dim id = TORTERIO.BLL.FMCommon.InsertMail(m_DataSource, CInt(dr("ID")), workflow.EventId, dr("WFId").ToString, myMailMessage.To.ToString, myMailMessage.CC.ToString, myMailMessage.Bcc.ToString, myMailMessage.From.Address, If(myMailMessage.ReplyTo Is Nothing, "", myMailMessage.ReplyTo.Address), myMailMessage.Subject, myTemplate, mySmtpClient.Host, mySmtpClient.Port, AutoSend)
                    'Daten aus dem TagDat-Bereich in eine Tabelle Mailparam schreiben
                    Dim myMailParamExists As New List(Of String)
                    ' Tag data is stored first, with one row per key compared in lower case. A key
                    ' written from tag data takes precedence over the same key in the event
                    ' parameters below.
                    If Not m_TagData Is Nothing Then
                        For Each k As String In m_TagData.Keys
                            Try
                                If Not myMailParamExists.Contains(k.ToLower) AndAlso Not m_TagData(k) Is Nothing Then
                                    Try
                                        TORTERIO.BLL.FMCommon.InsertMailParam(m_DataSource, id, k, m_TagData(k).Trim(", "))
                                    Catch ex As Exception
                                        ' If a parameter insert fails, a "textFehler" row holding
                                        ' the error message is stored in its place, and the key
                                        ' still counts as written.
                                        TORTERIO.BLL.FMCommon.InsertMailParam(m_DataSource, id, "textFehler", "Fehler beim Einfügen der Params " & ex.Message)
                                    End Try
                                    myMailParamExists.Add(k.ToLower)
                                End If
                            Catch ex As Exception
                                Me.Log.Error(ex.Message, ex)
                            End Try
                        Next
                    End If
                    'Daten aus der Datenbank evt. aus einem Clientscript in einer Tabelle Mailparam schreiben
                    If workflow.EventParam IsNot Nothing Then
                        'Liegenschaftsbez, Objektbez und RKVView aufbereiten
                        Dim m_Param = WorkflowHelper.GetParamFromWorkflow(workflow)
                        Dim LiegBez = ""
                        Dim ObjBez = ""

                        Dim LiegId As String = ""
                        Dim ObjektId As String = ""
                        Dim RKVId As String = ""

                        ' Repeats the ID and description lookup of ReplaceInfoTokens on the
                        ' workflow's parameter object. Lookup errors are ignored, and the empty
                        ' texts take over.
                        GetSpecialInfoFromProperties(m_Param, LiegId, ObjektId, RKVId)
                        Try
                            If Not m_DataSource Is Nothing Then
                                If LiegId <> String.Empty Then
                                    LiegBez = TORTERIO.BLL.FMLiegenschaftsLayer.GetLiegDaten(m_DataSource, LiegId, False, False)
                                End If
                                If LiegId <> String.Empty AndAlso ObjektId <> String.Empty Then
                                    ObjBez = TORTERIO.BLL.FMObjektLayer.GetObjektDaten(m_DataSource, LiegId & "-" & ObjektId, False)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        If LiegBez = String.Empty Then LiegBez = LiegBezEmptyText
                        If ObjBez = String.Empty Then ObjBez = ObjBezEmptyText
                        ' Stores liegbez and objbez only if tag data did not already supply them.
                        ' The remaining event parameters then fill in any keys not yet written.
                        If Not myMailParamExists.Contains("liegbez") Then
                            TORTERIO.BLL.FMCommon.InsertMailParam(m_DataSource, id, "liegbez", LiegBez)
                        End If
                        If Not myMailParamExists.Contains("objbez") Then
                            TORTERIO.BLL.FMCommon.InsertMailParam(m_DataSource, id, "objbez", ObjBez)
                        End If
                        For Each k As String In workflow.EventParam.Keys
                            If Not myMailParamExists.Contains(k.ToLower) Then
                                TORTERIO.BLL.FMCommon.InsertMailParam(m_DataSource, id, k, workflow.EventParam(k))
                                myMailParamExists.Add(k.ToLower)
                            End If
                        Next
                    End If
                End If
            Else
                ' The only place the mail actually reaches the SMTP server. A send failure lands
                ' in the Catch below.
                mySmtpClient.Send(myMailMessage)
            End If
            End Using
            End Using
            ' Reached after both SMTP sending and table storage. The Using blocks have already
            ' disposed the message, its attachments and the client.
            Return True
        Catch ex As Exception
            ' Raises the same error event as the empty-recipient case, again skipped for the
            ' "Error" Bereich. It then logs with the event id and records the full exception text.
            Dim workflow = DirectCast(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            If workflow.Bereich <> "Error" Then
                If Not workflow.EventParamNative Is Nothing AndAlso workflow.EventParamNative.Contains("<ZUIDText>") Then
                    PMClient.CreateErrorEvent(m_DataSource, ex, workflow.EventParam("ZUIDText"), workflow.Bereich, workflow.SubBereich)
                Else
                    PMClient.CreateErrorEvent(m_DataSource, ex, workflow.EventSenderId, workflow.Bereich, workflow.SubBereich)
                End If
            End If
            Dim myWorkflowId As String = "null"
            If Not workflow Is Nothing Then
                myWorkflowId = workflow.EventId
            End If
            Me.Log.Error("Workflow EventId: " & myWorkflowId & vbNewLine & "Error while sending mail.", ex)
            Me.MailError = ex.ToString
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns every distinct e-mail address from the query, each followed by ",", for example
    ''' "a@x,b@y,". It returns "" when ds is Nothing, when no row matches or when the query fails,
    ''' and failures are only logged.
    ''' </summary>
    Private Function GetEMailAddressesFromRights(ByVal ds As TORTERIODataSource, ByVal LiegId As String, ByVal ProvidedName As String) As String
        Dim res As String = ""
        Try
            If Not ds Is Nothing Then
                ' Rows are limited to users reached through the policy named ProvidedName who have
                ' a non-empty email, a non-zero remind flag and non-zero AllowWrite, and who are
                ' linked to a project whose name2 equals LiegId.
                Dim sqlQuery As String = "select distinct rechte.email "
                sqlQuery &= " from (select  providedname, AllowWrite ,ixxtab2.id2 as grpid,ixuser.name,ixuser.id as [uid], ixuser.email,ixuser.remind "
                ' Single quotes in both values are doubled because they are embedded as SQL string
                ' literals.
                sqlQuery &= " from t_rkvvsecpolicy left join ixxtab on t_rkvvsecpolicy.id = ixxtab.id2 inner join ixxtab as ixxtab2 on ixxtab.id1 = ixxtab2.id2 and ixxtab2.xid = 1 inner join ixuser on ixuser.id = ixxtab2.id1 where providedname='" & Replace(ProvidedName, "'", "''") & "') as rechte "
                sqlQuery &= "left join ixxtab as xuser on xuser.id1 = rechte.uid and xuser.xid=1 left join ixxtab as xproject on xuser.id2 = xproject.id2 and xproject.xid=4 left join fmsproject on fmsproject.id = xproject.id1 where  email is not null and len(email + '') > 0 and rechte.remind <> 0 and name2='" & Replace(LiegId, "'", "''") & "' " & vbNewLine
                sqlQuery &= "and rechte.AllowWrite <> 0"
                Dim dt As DataTable = ds.RunQuery(sqlQuery)
                For Each row As DataRow In dt.Rows
                    res &= row("email").ToString & ","
                Next
            End If
        Catch ex As Exception
            Me.Log.Error(ex.Message, ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Tokens have the form #name# and are matched case-sensitively against lowercase names, so a
    ''' template must write #liegbez# and not #LiegBez#. Tag data is replaced first, then liegbez
    ''' and objbez, then every public property of Param. An earlier source therefore wins over a
    ''' later one with the same name. Any exception is logged and leaves the text partly
    ''' replaced, but the umlaut conversion always runs.
    ''' </summary>
    Public Function ReplaceInfoTokens(ByVal Param As Object, ByVal Text As String, ByVal ds As TORTERIODataSource, ByVal Optional TagData As NameValueCollection = Nothing) As String
        Try
            ' Both delimiters are "#", so a token looks like #name#.
            Dim TNotation As String = "#"
            Dim SNotation As String = "#"

            If Not TagData Is Nothing Then
                For Each k As String In TagData.Keys
                    If Not TagData(k) Is Nothing Then
                        ' Tag values are HTML-encoded and their line breaks become <br/>. Example:
                        ' key "Name" with value "A & B" replaces "#name#" with "A &amp; B".
                        Text = Text.Replace(TNotation & k.ToLower & SNotation, WebUtility.HtmlEncode(TagData(k).ToString).Replace(vbNewLine, "<br/>"))
                    End If
                Next
            End If

            If Not Param Is Nothing Then
                Dim LiegBez = ""
                Dim ObjBez = ""

                Dim LiegId As String = ""
                Dim ObjektId As String = ""
                Dim RKVId As String = ""

                GetSpecialInfoFromProperties(Param, LiegId, ObjektId, RKVId)
                Try
                    If Not ds Is Nothing Then
                        If LiegId <> String.Empty Then
                            LiegBez = TORTERIO.BLL.FMLiegenschaftsLayer.GetLiegDaten(ds, LiegId, False, False)
                        End If
                        If LiegId <> String.Empty AndAlso ObjektId <> String.Empty Then
                            ObjBez = TORTERIO.BLL.FMObjektLayer.GetObjektDaten(ds, LiegId & "-" & ObjektId, False)
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' The descriptions use the configured empty texts when the IDs are missing, the
                ' lookup fails or the lookup returns nothing. Unlike the other token values, they
                ' are inserted without HTML encoding.
                If LiegBez = String.Empty Then LiegBez = LiegBezEmptyText
                If ObjBez = String.Empty Then ObjBez = ObjBezEmptyText
                Text = Text.Replace(TNotation & "liegbez" & SNotation, LiegBez)
                Text = Text.Replace(TNotation & "objbez" & SNotation, ObjBez)

                Dim myType As System.Type = Param.GetType
                Dim myProperties() As System.Reflection.PropertyInfo = myType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                For Each p In myProperties
                    ' Values come through GetParamPropertyValue, so Boolean properties with
                    ' BoolTextAttribute insert their TrueText or FalseText. A Nothing value
                    ' becomes "", which removes the token from the text.
                    Dim myObject As Object = GetParamPropertyValue(Param, p.Name)
                    If myObject Is Nothing Then
                        myObject = String.Empty
                    End If
                    If Not myObject Is Nothing Then
                        Text = Text.Replace(TNotation & p.Name.ToLower & SNotation, WebUtility.HtmlEncode(myObject.ToString()))
                    End If
                Next
            End If
        Catch ex As Exception
            log4net.LogManager.GetLogger(GetType(SendMail)).Error(ex.Message, ex)
        End Try
        'Umlaute in HTML-Tags wandeln
        TORTERIO.BLL.FMCommon.ReplaceUmlWithHTMLTags(Text)
        ' The text is returned even after a caught exception. Some tokens may then still be in it.
        Return Text
    End Function

    ''' <summary>
    ''' Fills the ByRef IDs from Param's public properties, chosen by their attributes. Any
    ''' exception, including Param being Nothing, is swallowed and leaves whatever was set so far.
    ''' Property order decides ties, because ObjektIdAttribute and RKVIdAttribute overwrite earlier
    ''' values.
    ''' </summary>
    Private Sub GetSpecialInfoFromProperties(ByVal Param As Object, ByRef LiegId As String, ByRef ObjektId As String, ByRef RKVId As String)
        Try
            Dim myType As System.Type = Param.GetType
            Dim myProperties() As System.Reflection.PropertyInfo = myType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            For Each p In myProperties
                Dim myAttributes() As Object = p.GetCustomAttributes(True)
                If myAttributes.Length > 0 Then
                    For Each attr In myAttributes
                        If TypeOf attr Is TORTERIO.BLL.Attributes.LiegIdAttribute Then
                            ' A LiegIdAttribute value is taken only if it is non-empty, contains
                            ' no "-" and no LiegId is set yet. The caller's starting value counts
                            ' as already set.
                            If Not String.IsNullOrEmpty(CStr(p.GetValue(Param, Nothing))) AndAlso Not CStr(p.GetValue(Param, Nothing)).Contains("-") AndAlso LiegId = String.Empty Then
                                LiegId = p.GetValue(Param, Nothing)
                            End If
                        ElseIf TypeOf attr Is TORTERIO.BLL.Attributes.ObjektIdAttribute Then
                            ObjektId = p.GetValue(Param, Nothing)
                        ElseIf TypeOf attr Is TORTERIO.BLL.Attributes.RKVIdAttribute Then
                            RKVId = p.GetValue(Param, Nothing)
                            If RKVId <> String.Empty Then
                                ' Example: an RKVId of "AAAAAA-BBB" has 10 characters. It sets
                                ' LiegId to "AAAAAA" here and ObjektId to "BBB" below, skipping
                                ' the character at index 6. Values starting with "ABM" leave both
                                ' IDs unchanged.
                                If RKVId.Length >= 6 Then
                                    'ABM Objekte haben in TORTERIO keine Liegenschaft hinterlegt und deswegen ist die LiegId leer. Lokale Liegenschaft wird zu GEB. --> SAP Error.
                                    If Not RKVId.StartsWith("ABM") Then
                                        LiegId = RKVId.Substring(0, 6)
                                    End If
                                End If
                            End If
                            If RKVId <> String.Empty Then
                                If RKVId.Length >= 10 Then
                                    If Not RKVId.StartsWith("ABM") Then
                                        ObjektId = RKVId.Substring(7, 3)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Matches property names without regard to case. Param must not be Nothing, because GetType is
    ''' called on it directly.
    ''' </summary>
    Private Function HasProperty(ByVal param As Object, ByVal Name As String) As Boolean
        Dim myType As System.Type = param.GetType
        Dim myProperties() As System.Reflection.PropertyInfo = myType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)


        For Each p In myProperties
            If p.Name.ToLower = Name.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the value of the first public instance property whose name matches without regard to
    ''' case, or Nothing when none matches.
    ''' </summary>
    Private Function GetParamPropertyValue(ByVal param As Object, ByVal Name As String) As Object
        Dim myType As System.Type = param.GetType
        Dim myProperties() As System.Reflection.PropertyInfo = myType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        For Each p In myProperties
            Dim myAttributes() As Object = p.GetCustomAttributes(GetType(TORTERIO.BLL.Attributes.BoolTextAttribute), True)
            If p.Name.ToLower = Name.ToLower Then
                Dim myObj As Object = p.GetValue(param, Nothing)
                ' For a Boolean property carrying BoolTextAttribute, the raw True or False is
                ' replaced by that attribute's TrueText or FalseText. Non-Boolean properties
                ' ignore the attribute.
                If p.PropertyType Is GetType(Boolean) Then
                    If myAttributes.Length > 0 Then
                        For Each myAttr In myAttributes
                            If TypeOf myAttr Is TORTERIO.BLL.Attributes.BoolTextAttribute Then
                                Dim myBoolAttr As TORTERIO.BLL.Attributes.BoolTextAttribute = DirectCast(myAttr, TORTERIO.BLL.Attributes.BoolTextAttribute)
                                myObj = IIf(CBool(myObj), myBoolAttr.TrueText, myBoolAttr.FalseText)
                            End If
                        Next
                    End If
                End If
                Return myObj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a 14-character string as year (4), month, day, hour, minute and second (2 each).
    ''' Characters after the 14th are ignored. An empty, too short, non-numeric or impossible value
    ''' gives Nothing.
    ''' </summary>
    Private Function FromX14Date(ByVal DateString As String) As Nullable(Of DateTime)
        If DateString <> String.Empty Then
            Try
                Return New DateTime(DateString.Substring(0, 4), DateString.Substring(4, 2), DateString.Substring(6, 2), DateString.Substring(8, 2), DateString.Substring(10, 2), DateString.Substring(12, 2))
            Catch ex As Exception
                'error - return nothing
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "" when no date is given. The default format gives day, month and year separated by
    ''' dots, and it uses the current culture's digits and calendar.
    ''' </summary>
    Public Function FormatDate(ByVal tDate As Nullable(Of DateTime), Optional ByVal DateFormat As String = "dd.MM.yyyy") As String
        If tDate.HasValue Then
            Return tDate.Value.ToString(DateFormat)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Combines FromX14Date with the overload above, so any unreadable string yields "" instead of
    ''' an exception.
    ''' </summary>
    Public Function FormatDate(ByVal DateString As String, Optional ByVal DateFormat As String = "dd.MM.yyyy") As String
        Dim tDate = FromX14Date(DateString)
        Return FormatDate(tDate, DateFormat)
    End Function
#End Region

End Class
