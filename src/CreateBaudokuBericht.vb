' Builds a construction-documentation report link and queues a notification mail for it, running
' as a workflow activity. Execute reloads the event parameters of the running workflow, resolves
' the author's display name, points the report and template paths at the reports folder, gets the
' link and calls sendMail. sendMail resolves the workflow again through the execution context that
' Execute stores, so that field must be set first. The mail is stored as a record with named
' parameters, and its send flag is updated only after all of them are inserted.
Imports System
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime

Imports System.Data
Imports System.Diagnostics
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface.PMClient
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Common
Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.BLL.FMBauDoku
Imports TORTERIO.BLL.FMPerson
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.BLL.FMAuftragsverwaltung
Imports TORTERIO.BLL.FMBegehung
Imports TORTERIO.BLL.FMWebPlan

<Serializable()> _
Public Class CreateBaudokuBericht
    Inherits Activity

    ''' <summary>
    ''' The execution context is not serialized with the activity, so Execute assigns it on every
    ''' run before sendMail reads it.
    ''' </summary>
    <NonSerialized()> _
    Private _ExecutionContext As ActivityExecutionContext

    #Region "Parameter Link"

    ''' <summary>
    ''' Set by Execute to the generated report link and readable through the public Link property.
    ''' </summary>
    Public Shared LinkProperty As DependencyProperty = _
        DependencyProperty.Register("Link", GetType(System.String), GetType(CreateBaudokuBericht))

    Public Property Link() As String
        Get
            Return CType(MyBase.GetValue(LinkProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(LinkProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter Mail"

    ''' <summary>
    ''' Starts as an empty string and is overwritten in Execute with the recipient address from the
    ''' report parameters.
    ''' </summary>
    Public Shared MailProperty As DependencyProperty =
        DependencyProperty.Register("Mail", GetType(System.String), GetType(CreateBaudokuBericht), New PropertyMetadata(""))

    Public Property Mail() As String
        Get
            Return CType(MyBase.GetValue(MailProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(MailProperty, value)
        End Set
    End Property

#End Region

    Public Property ExecutionContext() As ActivityExecutionContext
        Get
            Return _ExecutionContext
        End Get
        Set(ByVal value As ActivityExecutionContext)
            _ExecutionContext = value
        End Set
    End Property

    ''' <summary>
    ''' Execute the activity
    ''' </summary>
    ''' <param name="executionContext">The executionContext.</param>
    ''' <returns>Activity ExecutionStatus.Closed.</returns>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' get configuration service
        Dim configService As DefaultConfigurationService = _
            CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If Not configService Is Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            _ExecutionContext = executionContext

            Dim activity As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            ' Report parameters come only from a resolvable workflow; otherwise the activity
            ' closes without sending anything.
            If Not activity Is Nothing Then
                WorkflowHelper.ReloadEventParam(_ExecutionContext)
                Dim p As BaudokuReportParam = WorkflowHelper.GetParamFromWorkflow(activity)
                ' The display name defaults to ErstellerName and is replaced by the IDENT column
                ' of the first person row found for the author's PNR.
                Dim ersteller As String = GetPersonByID(ds, p.ErstellerID)
                Dim name As String = p.ErstellerName
                Dim pdt As DataTable = FMPerson.GetPersonByPNR(ds, ersteller)
                If pdt IsNot Nothing AndAlso pdt.Rows.Count > 0 Then
                    name = pdt.Rows(0)("IDENT").ToString()
                End If
                ' Falls back to a Reports folder beside the application when the ReportsPath
                ' setting is absent; the report and the template share this folder.
                Dim reportPath = WorkflowHelper.GetAppSetting(
                    "ReportsPath",
                    IO.Path.Combine(My.Application.Info.DirectoryPath, "Reports\"))
                p.ReportPath = reportPath
                p.TemplatePath = reportPath
                Link = GetBauDokuReportLink(ds, p)
                Mail = p.Email
                Me.sendMail(ds, Mail, Link, p, name)
            End If
        End If

        Return ActivityExecutionStatus.Closed
    End Function

    Private Sub sendMail(ByVal ds As TORTERIODataSource, ByVal mail As String, ByVal link As String,
                         ByVal params As BaudokuReportParam, ByVal name As String)

        ' SMTPServer, SMTPPort and MailFrom are read without a default, while CC and BCC default
        ' to empty. SMTPPort must hold an integer because CInt converts it for InsertMail.
        Dim smtpServer As String = WorkflowHelper.GetAppSetting("SMTPServer")
        Dim smtpPort As String = WorkflowHelper.GetAppSetting("SMTPPort")
        Dim smtpUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
        Dim smtpPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
        Dim mailFrom As String = WorkflowHelper.GetAppSetting("MailFrom")
        Dim mailCC As String = WorkflowHelper.GetAppSetting("MailCC", "")
        Dim mailBCC As String = WorkflowHelper.GetAppSetting("MailBCC", "")

        Dim activity As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(ExecutionContext)
        WorkflowHelper.ReloadEventParam(ExecutionContext)
        Dim eventParam As Object = WorkflowHelper.GetParamFromWorkflow(activity)
        Dim tagData As MContainer = WorkflowHelper.GetTagDataFromWorkflow(activity)
        Dim row As DataRow = GetEventRow(ds, activity.EventId)
        Dim autoSendMail As Boolean = AutoSend(ds, activity.Bereich, activity.SubBereich)
        ' InsertMail ties the mail to the event row's ID and workflow id, uses the Bericht.htm
        ' template and a subject stamped with the current time. Its result identifies the mail for
        ' the parameters inserted below.
        Dim mid = InsertMail(
            ds, CInt(row("ID")), activity.EventId, row("WFId").ToString(),
            mail, mailCC, mailBCC, mailFrom, "", "RKV-View: Bericht Baudoku am " & Now.ToString("dd.MM.yyyy, HH:mm:ss"),
            "Bericht.htm", smtpServer, CInt(smtpPort), False)

        'Auftragsstati checken
        Dim statusstrings As String = ""
        ' Each status number is translated by GetStatusByNum, and the results are joined with ",
        ' ". With no statuses the parameter stays an empty string.
        If params.AuftragStatus IsNot Nothing AndAlso params.AuftragStatus.Count > 0 Then
            Dim statusList As List(Of String) = New List(Of String)

            For Each as1 As Integer In params.AuftragStatus
                statusList.Add(GetStatusByNum(ds, as1))
            Next
            statusstrings = String.Join(", ", statusList)
        End If


        'Mängelarten holen
        Dim mangelstrings As String = ""
        If params.MangelArtUIDs IsNot Nothing AndAlso params.MangelArtUIDs.Count > 0 Then
            Dim dt As DataTable = SelectLookupValues(ds, "BauDokuMangel", "Art", "ID, VALUE_STR as WERT")
            Dim mangelList As List(Of String) = New List(Of String)
            For Each mangelRow As DataRow In dt.Rows
                ' Names follow the row order of the lookup table, not the order of MangelArtUIDs.
                ' IDs that are absent from the table add nothing.
                If params.MangelArtUIDs.Contains(mangelRow("ID")) Then
                    mangelList.Add(CStr(mangelRow("WERT")))
                End If
            Next
            mangelstrings = String.Join(", ", mangelList)
        End If

        'Projektnamen holen
        Dim projektstring As String = ""
        ' FMSProjectIDs must not be Nothing, since it is iterated directly. Example: projects
        ' named A and B give "A, B, ", and TrimEnd strips every trailing comma and space, leaving
        ' "A, B".
        For Each i As Integer In params.FMSProjectIDs
            projektstring &= GetProjectWithName(ds, i, False)("Fullname") & ", "
        Next
        projektstring = projektstring.TrimEnd(", ".ToCharArray())


        ' Date and time are stored as separate parameters, in day.month.year and 24-hour formats.
        InsertMailParam(ds, mid, "date", Now.ToString("dd.MM.yyyy"))
        InsertMailParam(ds, mid, "time", Now.ToString("HH:mm:ss"))

        InsertMailParam(ds, mid, "name", name)
        InsertMailParam(ds, mid, "link", link)
        InsertMailParam(ds, mid, "projectid", projektstring)
        InsertMailParam(ds, mid, "auftragstatusfilter", statusstrings)
        InsertMailParam(ds, mid, "mangelfilter", mangelstrings)

        ' The send flag is set last so that every parameter already exists. The value passed is
        ' the AutoSend result for the workflow's Bereich and SubBereich.
        UpdateMailSend(ds, mid, autoSendMail)

    End Sub

End Class
