Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.Activities
Imports System.Workflow.Runtime
Imports System.Workflow.ComponentModel.Design

Imports TORTERIO.PM
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.EventManagement
Imports TORTERIO.Tools
Imports TORTERIO.BusinessConfiguration
Imports System.Linq
Imports System.Data
Imports DOX.Framework.Core
Imports DOX.Framework.Workflow.Extensions
Imports System.Drawing.Design
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports DOX.Framework.Workflow
Imports System.Net.Mail
Imports System.Globalization

''' <summary>
''' Workflow activity that queues order notification mails. Each run can first reset orders waiting
''' for a resend. It then selects the orders to mail for BereichId and, for each order with an email
''' address, runs the configured procedure. From that result it inserts a mail record with its
''' parameters, attachments and a send record carrying a fresh answer GUID.
''' </summary>
<Serializable()> _
Public Class ATVAuftagToMail
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' The default of 2 is the area passed to both the resend selection and SelectAuftrageToMail.
    ''' </summary>
    Public Shared BereichIdProperty As DependencyProperty = DependencyProperty.Register("BereichId", GetType(System.Int32), GetType(ATVAuftagToMail), New PropertyMetadata(2))
    ''' <summary>
    ''' Used only when AtvMailParamProcedure is empty. Its first result row supplies the mailtext,
    ''' Subject and atvxml columns, and every column becomes a mail parameter.
    ''' </summary>
    Public Shared AtvMailDataProcedureProperty As DependencyProperty = DependencyProperty.Register("AtvMailDataProcedure", GetType(System.String), GetType(ATVAuftagToMail), New PropertyMetadata("[dbo].[spATVGetMailTemplate]"))
    ''' <summary>
    ''' Takes precedence over AtvMailDataProcedure when non-empty. Its result rows are read as
    ''' Key/Value pairs instead of columns.
    ''' </summary>
    Public Shared AtvMailParamProcedureProperty As DependencyProperty = DependencyProperty.Register("AtvMailParamProcedure", GetType(System.String), GetType(ATVAuftagToMail), New PropertyMetadata(""))
    ''' <summary>
    ''' Template name passed unchanged to FMCommon.InsertMail on both mail paths.
    ''' </summary>
    Public Shared AtvMailTemplateProperty As DependencyProperty = DependencyProperty.Register("AtvMailTemplate", GetType(System.String), GetType(ATVAuftagToMail), New PropertyMetadata("Auftragsmail.htm"))
    ''' <summary>
    ''' An empty value falls back to the MailFrom app setting in Execute.
    ''' </summary>
    Public Shared EMailFromProperty As DependencyProperty = DependencyProperty.Register("EMailFrom", GetType(System.String), GetType(ATVAuftagToMail), New PropertyMetadata(""))
    ''' <summary>
    ''' Url, AcceptUrl and DocumentUrl are link patterns filled by GetUrl. An empty pattern produces
    ''' no link. A pattern not starting with "http" gets the RKVView_URL prefix in Execute.
    ''' </summary>
    Public Shared UrlProperty As DependencyProperty = DependencyProperty.Register("Url", GetType(System.String), GetType(ATVAuftagToMail), New PropertyMetadata(""))
    Public Shared AcceptUrlProperty As DependencyProperty = DependencyProperty.Register("AcceptUrl", GetType(System.String), GetType(ATVAuftagToMail), New PropertyMetadata(""))
    Public Shared DocumentUrlProperty As DependencyProperty = DependencyProperty.Register("DocumentUrl", GetType(System.String), GetType(ATVAuftagToMail), New PropertyMetadata(""))
    ''' <summary>
    ''' Passed through to SelectAuftrageToMail as the last argument.
    ''' </summary>
    Public Shared IgnoreSammelSubAuftraegeProperty As DependencyProperty = DependencyProperty.Register("IgnoreSammelSubAuftraege", GetType(System.Boolean), GetType(ATVAuftagToMail), New PropertyMetadata(False))
    Public Shared AtvSendStatusNumProperty As DependencyProperty = DependencyProperty.Register("AtvSendStatusNum", GetType(System.Int32), GetType(ATVAuftagToMail), New PropertyMetadata(0))
    ''' <summary>
    ''' The resend step runs only when both AtvResendStatusNum and AtvResendTargetStatusNum are
    ''' above 0, so the defaults of 0 switch it off.
    ''' </summary>
    Public Shared AtvResendStatusNumProperty As DependencyProperty = DependencyProperty.Register("AtvResendStatusNum", GetType(System.Int32), GetType(ATVAuftagToMail), New PropertyMetadata(0))
    Public Shared AtvResendTargetStatusNumProperty As DependencyProperty = DependencyProperty.Register("AtvResendTargetStatusNum", GetType(System.Int32), GetType(ATVAuftagToMail), New PropertyMetadata(0))
    ''' <summary>
    ''' Passed through to SelectAuftrageToMail; the selection itself decides which recipients this
    ''' adds.
    ''' </summary>
    Public Shared IncludeBearbeiterAndAusfuehrendeProperty As DependencyProperty = DependencyProperty.Register("IncludeBearbeiterAndAusfuehrende", GetType(System.Boolean), GetType(ATVAuftagToMail), New PropertyMetadata(False))

    Public Property BereichId() As Integer
        Get
            Return CInt(MyBase.GetValue(BereichIdProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(BereichIdProperty, value)
        End Set
    End Property

    Public Property AtvMailDataProcedure() As String
        Get
            Return CStr(MyBase.GetValue(AtvMailDataProcedureProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AtvMailDataProcedureProperty, value)
        End Set
    End Property

    Public Property AtvMailParamProcedure() As String
        Get
            Return CStr(MyBase.GetValue(AtvMailParamProcedureProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AtvMailParamProcedureProperty, value)
        End Set
    End Property

    Public Property AtvMailTemplate() As String
        Get
            Return CStr(MyBase.GetValue(AtvMailTemplateProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AtvMailTemplateProperty, value)
        End Set
    End Property

    Public Property EMailFrom() As String
        Get
            Return CStr(MyBase.GetValue(EMailFromProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(EMailFromProperty, value)
        End Set
    End Property

    Public Property Url() As String
        Get
            Return CStr(MyBase.GetValue(UrlProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(UrlProperty, value)
        End Set
    End Property

    Public Property AcceptUrl() As String
        Get
            Return CStr(MyBase.GetValue(AcceptUrlProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AcceptUrlProperty, value)
        End Set
    End Property

    Public Property DocumentUrl() As String
        Get
            Return CStr(MyBase.GetValue(DocumentUrlProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(DocumentUrlProperty, value)
        End Set
    End Property

    Public Property IgnoreSammelSubAuftraege() As Boolean
        Get
            Return CBool(MyBase.GetValue(IgnoreSammelSubAuftraegeProperty))
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(IgnoreSammelSubAuftraegeProperty, value)
        End Set
    End Property

    Public Property AtvSendStatusNum() As Integer
        Get
            Return CInt(MyBase.GetValue(AtvSendStatusNumProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(AtvSendStatusNumProperty, value)
        End Set
    End Property

    Public Property AtvResendStatusNum() As Integer
        Get
            Return CInt(MyBase.GetValue(AtvResendStatusNumProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(AtvResendStatusNumProperty, value)
        End Set
    End Property

    Public Property AtvResendTargetStatusNum() As Integer
        Get
            Return CInt(MyBase.GetValue(AtvResendTargetStatusNumProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(AtvResendTargetStatusNumProperty, value)
        End Set
    End Property

    Public Property IncludeBearbeiterAndAusfuehrende() As Boolean
        Get
            Return CBool(MyBase.GetValue(IncludeBearbeiterAndAusfuehrendeProperty))
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(IncludeBearbeiterAndAusfuehrendeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs the whole activity in one call: procedure choice, optional resend reset, order
    ''' selection, shared mail settings, then one mail per qualifying order. Any exception goes to
    ''' the catch, which logs an error event and returns Faulting. Without a
    ''' DefaultConfigurationService nothing runs and the activity just closes.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim service As DefaultConfigurationService
        service = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If Not (service Is Nothing) Then
            'Get the procedures
            Dim ds As TORTERIODataSource = service.GetOrCreateDatasource("FM")
            ' The workflow supplies the EventId used for the event row and mail records, plus the
            ' Bereich and SubBereich used for AutoSend and error events.
            Dim wf As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

            Try

                ' The parameter procedure wins when configured, and useParamSub records which of
                ' the two mail subs will read the result.
                Dim dataProc As String = AtvMailParamProcedure.Trim()
                Dim useParamSub As Boolean = True
                If dataProc = String.Empty Then
                    dataProc = AtvMailDataProcedure.Trim()
                    useParamSub = False
                End If
                ' The chosen name must be non-empty and accepted by ExistsDbObject. Otherwise the
                ' run faults here, before any order is touched.
                If dataProc = String.Empty OrElse Not FMCommon.ExistsDbObject(ds, dataProc) Then
                    Throw New Exception("AtvMailDataProcedure oder AtvMailParamProcedure not configured or does not exist.")
                End If


                'Auftrag welche wieder gesendet werden:
                If AtvResendStatusNum > 0 AndAlso AtvResendTargetStatusNum > 0 Then
                    ' Runs before the selection below, so the status changes and deleted send
                    ' records are already saved when SelectAuftrageToMail queries.
                    Dim resend As DataTable = FMAuftragsverwaltung.SelectAuftrageToMailReSend(ds, BereichId, AtvResendStatusNum)
                    If resend IsNot Nothing AndAlso resend.Rows.Count > 0 Then
                        For Each drResend As DataRow In resend.Rows
                            Dim AuftragId As Integer = CInt(drResend("ID"))
                            'Delete old ATV record.
                            If Not IsDBNull(drResend("atvid")) Then
                                FMAuftragsverwaltung.DeleteAtvMailSend(ds, AuftragId)

                            End If
                            Dim ResendRow As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, AuftragId)
                            ' Moves the order to the configured target status and saves it using
                            ' the row's own CHUID value.
                            ResendRow("StatusNum") = AtvResendTargetStatusNum
                            FMAuftragsverwaltung.SaveAuftrag(ds, ResendRow.Row, CType(ResendRow("CHUID"), Integer))

                        Next

                    End If


                End If

                'Auftrag welche versendet werden sollen:
                Dim Auftrage As DataTable = FMAuftragsverwaltung.SelectAuftrageToMail(ds, BereichId, IncludeBearbeiterAndAusfuehrende, IgnoreSammelSubAuftraege)


                'Need the event dr for email to
                Dim drEvent As DataRow = PMClient.GetEventRow(ds, wf.EventId)
                ' The same autoSend flag is passed to every InsertMail call in this run.
                Dim autoSend As Boolean = PMClient.AutoSend(ds, wf.Bereich, wf.SubBereich)

                'SMTP settings
                Dim SMTPServer As String = WorkflowHelper.GetAppSetting("SMTPServer", "")
                ' All SMTP and copy settings default to empty strings. Both mail subs later
                ' convert the port with CInt, so an empty port that is never overridden throws
                ' there and faults the run.
                Dim SMTPPort As String = WorkflowHelper.GetAppSetting("SMTPPort", "")
                Dim MailCC As String = WorkflowHelper.GetAppSetting("MailCC", "")
                Dim MailBCC As String = WorkflowHelper.GetAppSetting("MailBCC", "")
                Dim MailFrom As String = EMailFrom
                If MailFrom = String.Empty Then
                    MailFrom = WorkflowHelper.GetAppSetting("MailFrom", "")
                End If

                'Rv URL
                Dim RVUrl As String = FMWebLayer.GetWebConfigProperty(ds, "RKVView_URL", Nothing)


                ' The setters write back into the dependency properties, so the mail subs and
                ' GetUrl read the prefixed value. For example, Url "answer.aspx?id=@answerid"
                ' becomes RVUrl followed by that text, while a value starting with "http" is kept
                ' as is.
                If Url <> String.Empty AndAlso Not Url.StartsWith("http") Then
                    url = RVUrl & url
                End If
                If AcceptUrl <> String.Empty AndAlso Not AcceptUrl.StartsWith("http") Then
                    AcceptUrl = RVUrl & AcceptUrl
                End If
                If DocumentUrl <> String.Empty AndAlso Not DocumentUrl.StartsWith("http") Then
                    DocumentUrl = RVUrl & DocumentUrl
                End If


                ' Rows with a null or empty Email are skipped without any mail or send record.
                For intPos As Integer = 0 To Auftrage.Rows.Count - 1
                    Dim Auftrag As DataRow = Auftrage.Rows(intPos)
                    If Not IsDBNull(Auftrag("Email")) AndAlso Auftrag("Email").ToString() <> String.Empty Then

                        ' The procedure receives the order ID as @atvid. An empty or missing
                        ' result skips the order silently.
                        Dim dtResult As DataTable = ds.ExcecuteProcedureQuery(dataProc, ds.GetNewParameter("@atvid", Auftrag("ID")))
                        If Not dtResult Is Nothing AndAlso dtResult.Rows.Count > 0 Then
                            If useParamSub Then
                                AtvMailParam(ds, Auftrag, dtResult, drEvent, wf.EventId, MailCC, MailBCC, MailFrom, SMTPServer, SMTPPort, autoSend)
                            Else
                                AtvMailData(ds, Auftrag, dtResult, drEvent, wf.EventId, MailCC, MailBCC, MailFrom, SMTPServer, SMTPPort, autoSend)
                            End If

                        End If
                    End If
                Next

            Catch ex As Exception
                If wf IsNot Nothing Then
                    PMClient.CreateErrorEvent(ds, ex, wf.EventSenderId, wf.Bereich, wf.SubBereich)
                End If
                Return ActivityExecutionStatus.Faulting
            End Try

        End If
        Return ActivityExecutionStatus.Closed
    End Function


    ''' <summary>
    ''' Builds one mail from the first row of the data procedure's result. It replaces link
    ''' placeholders in the mailtext column and stores the mail, its parameters, the atvxml
    ''' attachment, tagged documents and the send record.
    ''' </summary>
    Private Sub AtvMailData(ByVal ds As TORTERIODataSource, ByVal atvDr As DataRow, _
                                ByVal spResult As DataTable, ByVal drEvent As DataRow, _
                                ByVal eventId As String, _
                                ByVal emailCC As String, _
                                ByVal emailBCC As String, _
                                ByVal mailFrom As String, _
                                ByVal smptServer As String, _
                                ByVal smptPort As String, _
                                ByVal autoSend As Boolean)

        Dim drResult As DataRow = spResult.Rows(0)
        Dim dic As New Dictionary(Of String, String)

        ' The three link keys are seeded first. Result columns with the same names are then
        ' skipped by the ContainsKey check, so only generated links or empty values are stored
        ' under them.
        dic.Add("answerlinkurl", "")
        dic.Add("acceptlinkurl", "")
        dic.Add("documentlinkurl", "")

        ' Every other column is copied as a string, and a DBNull value becomes an empty string
        ' through ToString.
        For Each col As DataColumn In drResult.Table.Columns
            If Not dic.ContainsKey(col.ColumnName) Then
                dic.Add(col.ColumnName, drResult(col.ColumnName).ToString())
            End If
        Next

        Dim mailtext As String = drResult("mailtext").ToString()
        Dim atvnr As String = String.Empty

        Dim auftrag As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, CInt(atvDr("ID")))
        atvnr = CStr(auftrag("Auftragsnummer"))
        ' One GUID per mail is shared by all three links and stored in the send record, so any
        ' answer link leads back to this send.
        Dim Antwortguid As Guid = Guid.NewGuid()

        If Url <> String.Empty Then

            Dim link As String = GetUrl(ds, atvDr, auftrag, url, Antwortguid)
            ' "@answerlinkurl" must be replaced before "@answerlink", because the shorter token is
            ' a prefix of the longer one. In the reverse order, "@answerlinkurl" would become the
            ' anchor followed by "url". The same order applies to the accept and document tokens.
            mailtext = mailtext.Replace("@answerlinkurl", link)
            mailtext = mailtext.Replace("@answerlink", "<a href=""" & link & """>Auftragsrückmeldung</a>")
            dic("answerlinkurl") = link
        Else
            ' With no pattern configured, both tokens are removed so no placeholder text reaches
            ' the mail.
            mailtext = mailtext.Replace("@answerlinkurl", "")
            mailtext = mailtext.Replace("@answerlink", "")
        End If

        'Für unterwegs:
        If AcceptUrl <> String.Empty Then
            Dim link As String = GetUrl(ds, atvDr, auftrag, AcceptUrl, Antwortguid)
            mailtext = mailtext.Replace("@acceptlinkurl", link)
            mailtext = mailtext.Replace("@acceptlink", "<a href=""" & link & """>Auftrag annehmen</a>")
            dic("acceptlinkurl") = link
        Else
            mailtext = mailtext.Replace("@acceptlinkurl", "")
            mailtext = mailtext.Replace("@acceptlink", "")
        End If

        If DocumentUrl <> String.Empty Then

            Dim link As String = GetUrl(ds, atvDr, auftrag, DocumentUrl, Antwortguid)
            mailtext = mailtext.Replace("@documentlinkurl", link)
            mailtext = mailtext.Replace("@documentlink", "<a href=""" & link & """>Rechnung hochladen</a>")
            dic("documentlinkurl") = link
        Else
            mailtext = mailtext.Replace("@documentlinkurl", "")
            mailtext = mailtext.Replace("@documentlink", "")
        End If


        ' The recipient is the order row's Email, and the subject comes from the Subject column.
        ' CInt on the port string throws when it is empty or not numeric.
        Dim MailID As Integer = FMCommon.InsertMail(ds, _
            CInt(drEvent("ID")), _
            eventId, _
            drEvent("WFId").ToString(), _
            CStr(atvDr("Email")), _
            emailCC, _
            emailBCC, _
            mailFrom, _
            "", _
            CStr(drResult("Subject")), _
            AtvMailTemplate, _
            smptServer, _
            CInt(smptPort), _
            autoSend)

        ' "text" holds the body after link replacement. The raw mailtext column is still stored
        ' separately through the dictionary loop below.
        FMCommon.InsertMailParam(ds, MailId, "text", mailtext)
        For Each kvp As KeyValuePair(Of String, String) In dic
            FMCommon.InsertMailParam(ds, MailId, kvp.Key, kvp.Value)

        Next
        ' The atvxml column is always attached as a text file, using the platform's default
        ' encoding.
        FMCommon.InsertMailAttachment(ds, MailId, "Auftrag.xml.txt", Encoding.Default.GetBytes(drResult("atvxml")))

        'if docs
        Dim Docs As DataTable = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.Atvnr, atvnr)
        If Not Docs Is Nothing AndAlso Docs.Rows.Count > 0 Then
            Dim attCount As Integer = 1
            For Each dr As DataRow In Docs.Rows
                ' The keywords are trimmed, lower-cased and given a trailing semicolon. For
                ' example, "Foto; EmailAnhang" becomes "foto; emailanhang;", which matches the
                ' check below.
                Dim test As String = dr("Schlagwoerter").ToString().Trim().ToLower()
                If Not test.EndsWith(";") Then
                    test = test & ";"
                End If

                If test.Contains("emailanhang;") Then
                    ' Matching documents are numbered ATT_DocIDs1, ATT_DocIDs2 and so on, in the
                    ' order SelectDocuments returns them.
                    FMCommon.InsertMailParam(ds, MailId, "ATT_DocIDs" & attCount, CStr(dr("ID")))
                    attCount += 1
                End If
            Next
        End If

        ' Records the send with the current time, the new mail ID and the shared answer GUID.
        FMAuftragsverwaltung.InsertAtvMailSend(ds, CInt(atvDr("ID")), Date.Now, MailId, Antwortguid)


    End Sub


    ''' <summary>
    ''' Builds one mail from Key/Value rows. Keys are lower-cased, so every lookup below uses
    ''' ToLower. Values from the procedure override activity and app settings, and empty values fall
    ''' back to them. Unlike AtvMailData, no placeholder text is replaced here; the links are only
    ''' stored as parameters.
    ''' </summary>
    Private Sub AtvMailParam(ByVal ds As TORTERIODataSource, ByVal atvDr As DataRow, _
                             ByVal spResult As DataTable, ByVal drEvent As DataRow, _
                             ByVal eventId As String, _
                             ByVal emailCC As String, _
                             ByVal emailBCC As String, _
                             ByVal mailFrom As String, _
                             ByVal smptServer As String, _
                             ByVal smptPort As String, _
                             ByVal autoSend As Boolean)

        Dim auftrag As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, CInt(atvDr("ID")))
        Dim Antwortguid As Guid = Guid.NewGuid()
        Dim atvnr As String = auftrag("Auftragsnummer").ToString()

        Dim mailParams As New Dictionary(Of String, String)

        For Each item In spResult.Rows
            ' Dictionary.Add throws on a repeated key, including two keys that differ only in
            ' case. That exception faults the whole run through Execute's catch.
            mailParams.Add(item("Key").ToString().ToLower(), item("Value").ToString())

        Next

        ' Each expected key is added empty if missing, so the indexer lookups further down cannot
        ' fail on an absent key.
        If Not mailParams.ContainsKey("answerlinkurl".ToLower()) Then
            mailParams.Add("answerlinkurl".ToLower(), "")
        End If
        If Not mailParams.ContainsKey("acceptlinkurl".ToLower()) Then
            mailParams.Add("acceptlinkurl".ToLower(), "")
        End If
        If Not mailParams.ContainsKey("documentlinkurl".ToLower()) Then
            mailParams.Add("documentlinkurl".ToLower(), "")
        End If

        If Not mailParams.ContainsKey("SMTPServer".ToLower()) Then
            mailParams.Add("SMTPServer".ToLower(), "")
        End If
        If Not mailParams.ContainsKey("SMTPPort".ToLower()) Then
            mailParams.Add("SMTPPort".ToLower(), "")
        End If
        If Not mailParams.ContainsKey("MailCC".ToLower()) Then
            mailParams.Add("MailCC".ToLower(), "")
        End If

        If Not mailParams.ContainsKey("MailBCC".ToLower()) Then
            mailParams.Add("MailBCC".ToLower(), "")
        End If
        If Not mailParams.ContainsKey("MailFrom".ToLower()) Then
            mailParams.Add("MailFrom".ToLower(), "")
        End If

        If Not mailParams.ContainsKey("MailTo".ToLower()) Then
            mailParams.Add("MailTo".ToLower(), "")
        End If
        If Not mailParams.ContainsKey("Subject".ToLower()) Then
            mailParams.Add("Subject".ToLower(), "")
        End If

        If Not mailParams.ContainsKey("atvxml".ToLower()) Then
            mailParams.Add("atvxml".ToLower(), "")
        End If

        'Die URLs füllen und ersetzen
        If mailParams("answerlinkurl".ToLower()) = String.Empty AndAlso Url <> String.Empty Then
            mailParams("answerlinkurl".ToLower()) = GetUrl(ds, atvDr, auftrag, url, Antwortguid)

        End If
        If mailParams("acceptlinkurl".ToLower()) = String.Empty AndAlso AcceptUrl <> String.Empty Then
            mailParams("acceptlinkurl".ToLower()) = GetUrl(ds, atvDr, auftrag, AcceptUrl, Antwortguid)
        End If

        If mailParams("documentlinkurl".ToLower()) = String.Empty AndAlso DocumentUrl <> String.Empty Then
            mailParams("documentlinkurl".ToLower()) = GetUrl(ds, atvDr, auftrag, DocumentUrl, Antwortguid)
        End If

        ' Empty procedure values fall back to the settings Execute resolved. For example, no
        ' SMTPPort row means the app-setting port is used.
        If mailParams("SMTPServer".ToLower()) = String.Empty Then
            mailParams("SMTPServer".ToLower()) = smptServer
        End If
        If mailParams("SMTPPort".ToLower()) = String.Empty Then
            mailParams("SMTPPort".ToLower()) = smptPort
        End If
        If mailParams("MailCC".ToLower()) = String.Empty Then
            mailParams("MailCC".ToLower()) = emailCC
        End If

        If mailParams("MailBCC".ToLower()) = String.Empty Then
            mailParams("MailBCC".ToLower()) = emailBCC
        End If
        If mailParams("MailFrom".ToLower()) = String.Empty Then
            mailParams("MailFrom".ToLower()) = mailFrom
        End If

        ' The order's Email is the recipient unless the procedure supplied a MailTo value.
        If mailParams("MailTo".ToLower()) = String.Empty Then
            mailParams("MailTo".ToLower()) = atvDr("Email").ToString()
        End If


        ' Replace @loginuserid with user specific, encrypted id
        Dim loginuserid As String = Nothing
        Dim urlansehen As String = Nothing
        ' Only when both loginuserid and urlansehen are present, urlansehen gets a globalLoginKey
        ' query parameter. Its value is the AES-encrypted login id, URL-escaped so it survives
        ' inside the query string.
        If mailParams.TryGetValue("loginuserid", loginuserid) AndAlso mailParams.TryGetValue("urlansehen", urlansehen) Then
            Dim password As String = "abcdef"
            Dim salt As String = "zyxwvu"
            Dim encrypted As String = Crypto.AESCrypto.EncryptByPassword(loginuserid, password, salt)
            Dim new_urlansehen As String = urlansehen & "&globalLoginKey=" & Uri.EscapeDataString(encrypted)

            mailParams("urlansehen") = new_urlansehen
        End If

        ' Every field comes from the merged dictionary. CInt on the SMTP port throws if both the
        ' procedure and the settings left it empty.
        Dim MailID As Integer = FMCommon.InsertMail(ds, _
                    CInt(drEvent("ID")), _
                    eventId, _
                    drEvent("WFId").ToString(), _
                    mailParams("MailTo".ToLower()), _
                    mailParams("MailCC".ToLower()).ToString(), _
                    mailParams("MailBCC".ToLower()).ToString(), _
                    mailParams("MailFrom".ToLower()).ToString(), _
                    "", _
                    mailParams("Subject".ToLower()).ToString(), _
                    AtvMailTemplate, _
                    mailParams("SMTPServer".ToLower()).ToString(), _
                    CInt(mailParams("SMTPPort".ToLower()).ToString()), _
                    autoSend)

        ' All merged entries are stored as mail parameters, including the fallback SMTP values,
        ' atvxml and the three link keys.
        For Each kvp In mailParams
            FMCommon.InsertMailParam(ds, MailID, kvp.Key, kvp.Value.ToString())

        Next

        ' Unlike AtvMailData, the XML attachment is added only when atvxml is non-empty.
        If mailParams("atvxml".ToLower()) <> String.Empty Then
            FMCommon.InsertMailAttachment(ds, MailID, "Auftrag.xml.txt", System.Text.Encoding.Default.GetBytes(mailParams("atvxml".ToLower())))
        End If

        'if docs
        Dim Docs As DataTable = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.Atvnr, atvnr)
        If Not Docs Is Nothing AndAlso Docs.Rows.Count > 0 Then
            Dim attCount As Integer = 1
            For Each dr As DataRow In Docs.Rows
                ' A semicolon is always appended, so "emailanhang" and "emailanhang;" both match.
                ' The Contains check also matches any keyword that ends in "emailanhang".
                If (dr.Item("Schlagwoerter").ToString().Trim().ToLower() & ";").Contains("emailanhang;") Then
                    FMCommon.InsertMailParam(ds, MailID, "ATT_DocIDs" & (attCount), CStr(dr("ID")))
                    attCount += 1
                End If
            Next
        End If

        FMAuftragsverwaltung.InsertAtvMailSend(ds, CInt(atvDr("ID")), Date.Now, MailID, Antwortguid)


    End Sub


    ''' <summary>
    ''' Fills a link pattern for one order. Each supported placeholder is replaced with a
    ''' URL-encoded value, and tokens it does not know are left as they are. String.Replace is
    ''' case-sensitive, so a placeholder must match exactly.
    ''' </summary>
    Private Function GetUrl(ByVal ds As TORTERIODataSource, ByVal dr As DataRow, ByVal auftrag As DataRowView, ByVal url As String, ByVal guid As Guid) As String
        Dim rc As New RaumIDToStandortConverter()
        rc.Ds = ds


        Dim sid As String = auftrag("Standort").ToString()
        Dim standort As String = String.Empty

        ' Standort values shorter than 6 characters give an empty location. Values of 10 or more
        ' characters pass their first 10 to the converter, and values of 6 to 9 characters pass
        ' their first 6; for example, "1234567" is converted as "123456".
        If sid <> String.Empty AndAlso sid.Length >= 6 Then
            If sid.Length >= 10 Then
                standort = rc.Convert(auftrag("Standort").ToString().Substring(0, 10), GetType(String), Nothing, CultureInfo.CurrentCulture)
            Else
                standort = rc.Convert(auftrag("Standort").ToString().Substring(0, 6), GetType(String), Nothing, CultureInfo.CurrentCulture)
            End If
            ' Strips trailing carriage-return and line-feed characters from the converted text
            ' before it is encoded.
            standort = standort.TrimEnd(vbCrLf.ToCharArray())
        End If
        Dim gid_ As Object = FMAuftragsverwaltung.GetAssignedHID(ds, CInt(dr("ID")))
        Dim anlage As String = String.Empty

        If gid_ <> String.Empty Then
            ' The element names are joined with " - " between them.
            anlage = DataElements.SelectRecursiveNameFromElement(ds, New HID(CStr(gid_)), " - ")
        End If


        Dim kat As String = String.Empty
        ' A null Kategorie leaves kat empty, and so does a null or DBNull lookup result.
        If Not IsDBNull(auftrag("Kategorie")) Then
            Dim obj_kat As Object = FMAuftragsverwaltung.GetKatByID(ds, CInt(auftrag("Kategorie")))
            If Not IsDBNull(obj_kat) AndAlso Not obj_kat Is Nothing Then
                kat = obj_kat.ToString()
            End If
        End If

        Dim fc As New FirmaConverter()
        fc.Ds = ds
        ' The whole order row is handed to the converter, and its result fills @Firma.
        Dim fid As Object = fc.Convert(auftrag, GetType(String), Nothing, CultureInfo.CurrentCulture)

        ' The answer GUID is the same one the calling sub stores in the send record.
        Dim ret As String = url.Replace("@answerid", Web.HttpUtility.UrlEncode(guid.ToString()))
        Dim atvnr As String = auftrag("Auftragsnummer").ToString()

        ret = ret.Replace("@Auftragsnummer", Web.HttpUtility.UrlEncode(auftrag("Auftragsnummer").ToString()))
        ret = ret.Replace("@Kurztitel", Web.HttpUtility.UrlEncode(auftrag("Kurztitel").ToString()))
        ret = ret.Replace("@Langtitel", Web.HttpUtility.UrlEncode(auftrag("Langtitel").ToString()))
        ' @Taetigkeit is filled from the Bemerkung column.
        ret = ret.Replace("@Taetigkeit", Web.HttpUtility.UrlEncode(auftrag("Bemerkung").ToString()))
        ret = ret.Replace("@Standort", Web.HttpUtility.UrlEncode(standort))
        ret = ret.Replace("@Anlage", Web.HttpUtility.UrlEncode(anlage))
        ret = ret.Replace("@Kategorie", Web.HttpUtility.UrlEncode(kat))
        ret = ret.Replace("@Firma", Web.HttpUtility.UrlEncode(fid))

        Return ret

    End Function


End Class
