' Reads the pending mail rows from the "FM" data source and sends them over SMTP. Each row becomes
' its own message, or, when the CombineMails app setting is true, rows flagged for grouping are
' merged into one message per area and recipient. Execute drives the run. SendMail and
' SendCombinedMails build MailMessage objects from row columns, HTML templates, mail parameters
' and stored attachments. They then hand the message to SendAndFilterEmail or
' SendAndFilterCombinedEmail, which check the out-filter table before SendMailToServer picks
' System.Net.Mail or MailKit. Send, fault and filter results are written back per mail id through
' m_ds, which Execute must set before any other method runs.
Imports TORTERIOTools = RKVView.Library
Imports System.Data.SqlClient
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.WorkFlows
Imports TORTERIO.BLL
Imports TORTERIO.Runtime
Imports System.Text
Imports System.Workflow.ComponentModel
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Drawing
Imports System.IO

<Serializable()>
Public Class SendMailFromTable
    Inherits Activity
    ''' <summary>
    ''' Not serialized with the activity. Execute fetches it again from the configuration service on
    ''' every run, and every other method reads its data through it.
    ''' </summary>
    <NonSerialized()>
    Public m_ds As TORTERIODataSource
    ''' <summary>
    ''' Assigned in Execute before any mail is handled. The catch blocks of Execute and
    ''' SendCombinedMails write to it.
    ''' </summary>
    <NonSerialized()>
    Friend Log As log4net.ILog
    ''' <summary>
    ''' Compared against lower-cased template text, so the constant must stay in lower case. A
    ''' template containing it gets its table filled by FillTemplateHTMLTable, with one row per
    ''' mail.
    ''' </summary>
    Private Const CombineTablesTag As String = "data-torterio-combinetable=""true"""
    ''' <summary>
    ''' Also matched in lower case. It marks the header cells whose attribute value names the mail
    ''' parameters shown in that column.
    ''' </summary>
    Private Const ParamNameTag As String = "data-torterio-paramname"

    ''' <summary>
    ''' Handles the whole pending list once per call. It returns Closed in every case, even after an
    ''' exception, which is only logged.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Try
            Dim Service As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

            Log = log4net.LogManager.GetLogger(GetType(AuftragFromTicketing))
            ' Without the configuration service, no data source is opened and nothing is sent.
            If Service IsNot Nothing Then
                m_ds = Service.GetOrCreateDatasource("FM")
                Dim MailsToSend As DataTable = BLL.FMCommon.GetMailToSend(m_ds)
                If MailsToSend IsNot Nothing Then
                    ' Combining needs the setting to equal "true" in any letter case. Any other
                    ' value, or an empty one, sends every row singly in the Else branch.
                    Dim BoolString As String = WorkflowHelper.GetAppSetting("CombineMails")
                    If BoolString <> String.Empty AndAlso BoolString.ToLower = "true" Then
                        Dim CounterID As Integer = 0
                        Dim thisActivity As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
                        ' A counter row stored per workflow event under the name EmailCount holds
                        ' the number of pending mails seen on the previous run.
                        Dim CounterValue As DataRow = BLL.FMCommon.GetCounter(m_ds, thisActivity.EventId, "EmailCount")
                        ' With no counter row, no mail is sent on this run. The count is still
                        ' saved below, with CounterID left at 0.
                        If CounterValue IsNot Nothing Then
                            CounterID = CounterValue("ID")
                            Dim LastCount = CounterValue("CounterValue")
                            Dim CurrentCount = MailsToSend.Rows.Count
                            ' Grouped mails go out only when the pending count is non-zero and
                            ' equals the count stored last run, so they wait until the queue stops
                            ' growing. Example: last run saw 5 and now 5 are pending, so the
                            ' groups are sent. If 7 are pending, nothing grouped is sent and 7 is
                            ' saved for the next comparison.
                            If CurrentCount = LastCount AndAlso CurrentCount > 0 Then
                                ' Splits each row's EmailTo on commas and trims every address.
                                ' Only rows whose GroupEmails is true are kept, and they are
                                ' grouped by Bereich and address. A row addressed to "a@x, b@x"
                                ' therefore lands in two groups and is part of two combined
                                ' messages.
                                Dim MailGroups = From Mail As DataRow In MailsToSend.Rows _
                                                From EmailTo In Mail("EmailTo").ToString.Split(CChar(",")) _
                                                Select Mail, EmailTo = EmailTo.Trim _
                                                Where Mail("EmailTo").ToString.Contains(EmailTo.Trim) AndAlso CBool(Mail("GroupEmails")) _
                                                Group By Bereich = Mail("Bereich"), EmailTo Into Mails = Group

                                ' The query is materialized with ToList before sending starts.
                                For Each EmailGroup In MailGroups.ToList
                                    Dim Mails As List(Of DataRow) = EmailGroup.Mails.Select(Function(Group) Group.Mail).ToList
                                    SendCombinedMails(Mails, EmailGroup.EmailTo)
                                Next
                            End If
                            ' Rows with GroupEmails false are sent one by one on every run that
                            ' has a counter row, whatever the outcome of the count comparison.
                            Dim Mail_UNGROUP = From Mail As DataRow In MailsToSend.Rows Where CBool(Not Mail("GroupEmails")) Select Mail
                            For Each Mail As DataRow In Mail_UNGROUP.ToList
                                SendMail(Mail)
                            Next

                        End If
                        ' The pending list is read again after sending, and its size is stored as
                        ' the count that the next run compares against.
                        MailsToSend = BLL.FMCommon.GetMailToSend(m_ds)
                        BLL.FMCommon.SaveCounter(m_ds, thisActivity.EventId, "EmailCount", MailsToSend.Rows.Count, , CounterID)


                    Else
                        ' Without combining, every pending row is sent as its own message.
                        If MailsToSend.Rows.Count > 0 Then
                            For Each Mail As DataRow In MailsToSend.Rows
                                SendMail(Mail)
                            Next
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            ' Errors are only logged here. SendMail and SendCombinedMails record their own
            ' failures per mail.
            Log.Error(ex.Message.ToString, ex)
        End Try

        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Builds one message for the recipient. Server, port, sender, CC, BCC, reply address,
    ''' subject and template come from the first row only, so Mails must not be empty. When the
    ''' first row's template file is missing, nothing is sent and every mail gets a fault date.
    ''' </summary>
    Private Sub SendCombinedMails(ByVal Mails As List(Of DataRow), ByVal MailTo As String)
        Dim MailSender As New Mail.MailMessage
        Try
            ' The substitute lookup uses the single grouped address. When a substitute exists, the
            ' message goes only to it, and the subject notes the forwarding further down.
            Dim sSubsituteEmail = BLL.FMCommon.GetEmailSubstituteFromEmail(m_ds, MailTo)
            If sSubsituteEmail <> String.Empty Then
                ' Semicolons become commas because MailAddressCollection.Add accepts a
                ' comma-separated list.
                MailSender.To.Add(sSubsituteEmail.Replace(";", ","))
            Else
                MailSender.To.Add(MailTo.Replace(";", ","))
            End If

            Dim RowFirst As DataRow = Mails.Item(0)

            Dim MailClient As New Mail.SmtpClient

            ' Each SMTP setting is taken from the first row and falls back to the app setting of
            ' the same name when empty.
            Dim SMTPServer As String = RowFirst.Item("SMTPServer").ToString
            If SMTPServer = String.Empty Then
                SMTPServer = WorkflowHelper.GetAppSetting("SMTPServer")
            End If
            Dim SMTPPort As String = RowFirst.Item("SMTPPort").ToString
            ' An empty port or a port of zero or less falls back to the SMTPPort app setting.
            If SMTPPort = String.Empty OrElse SMTPPort <= 0 Then
                SMTPPort = WorkflowHelper.GetAppSetting("SMTPPort")
            End If
            Dim MailFrom = RowFirst.Item("EMailFrom")
            If MailFrom = String.Empty Then
                MailFrom = WorkflowHelper.GetAppSetting("MailFrom")
            End If

            MailClient.Host = SMTPServer
            ' A port that is not numeric makes CInt throw. The catch then stores a fault date on
            ' every mail of the group.
            MailClient.Port = CInt(SMTPPort)

            Dim sSMTPUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
            Dim sSMTPPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
            ' SSL is switched on only through the SMTPEnableSSL app setting, which defaults to
            ' false.
            Dim bSMTPEnableSSL As Boolean = CBool(WorkflowHelper.GetAppSetting("SMTPEnableSSL", "false").ToLower()) = "true"
            If bSMTPEnableSSL Then MailClient.EnableSsl = True

            ' Credentials are set only when both user and password are non-empty and neither is
            ' literally "false". Otherwise the client keeps its default credential behaviour.
            If sSMTPUser <> String.Empty AndAlso sSMTPUser.ToLower <> "false" AndAlso
               sSMTPPass <> String.Empty AndAlso sSMTPPass.ToLower <> "false" Then

                MailClient.UseDefaultCredentials = False
                MailClient.Credentials = New System.Net.NetworkCredential(sSMTPUser, sSMTPPass)
            End If

            If RowFirst.Item("EMailCC") <> String.Empty Then MailSender.CC.Add(RowFirst.Item("EMailCC"))
            If RowFirst.Item("EMailBCC") <> String.Empty Then MailSender.Bcc.Add(RowFirst.Item("EMailBCC"))
            MailSender.From = New Mail.MailAddress(CStr(MailFrom))
            If RowFirst.Item("EMailReply") <> String.Empty Then MailSender.ReplyTo = New Mail.MailAddress(CStr(RowFirst.Item("EMailReply")))

            ' Line breaks in the subject become spaces, since a subject header must stay on one
            ' line.
            Dim Betreff As String = RowFirst.Item("Subject").ToString.Replace(vbCrLf, " ")
            If Mails.Count = 1 Then
                MailSender.Subject = Betreff
            Else
                ' The length is checked on the raw subject. Up to 80 characters, the count is
                ' appended. Example: three mails with subject "Störung Raum 12" give "Störung Raum
                ' 12 3 E-Mails zusammengefasst". Longer subjects get the count in front instead.
                If RowFirst.Item("Subject").ToString.Length <= 80 Then
                    MailSender.Subject = Betreff & " " & Mails.Count & " E-Mails zusammengefasst"
                Else
                    MailSender.Subject = Mails.Count & "E-Mails zusammengefasst " & Betreff
                End If
            End If
            If sSubsituteEmail <> String.Empty Then
                MailSender.Subject &= "weitergeleitet von " & MailTo
            End If

            MailSender.IsBodyHtml = True

            ' The template of the first row decides which of the two body modes below is used.
            Dim TemplatePath As String = GetAbsolutTemplatePath(RowFirst.Item("Template").ToString())

            If (IO.File.Exists(TemplatePath)) Then
                Dim TemplateContent As String = IO.File.ReadAllText(TemplatePath, Encoding.Default)
                ' Table mode: one template whose marked table receives one row per mail. The Else
                ' branch concatenates each mail's own template body instead.
                If TemplateContent.ToLower.Contains(CombineTablesTag) Then
                    ' This branch sends through the out-filters and the UseMailkit setting as
                    ' well.
                    FillTemplateHTMLTable(TemplateContent, Mails)
                    For Each Mail As DataRow In Mails
                        ' Send dates are set before the message goes out. An exception later
                        ' on is logged and recorded as a fault date by the catch of this method.
                        BLL.FMCommon.SetMailSendDate(m_ds, CInt(Mail.Item("ID")))
                        AddAttachmentsToMail(MailSender, CInt(Mail.Item("ID")))
                    Next
                    ' This branch does not call ReplaceInfoTokens, so parameter values reach the
                    ' body only through the table cells.
                    BLL.FMCommon.ReplaceUmlWithHTMLTags(TemplateContent)

                    ' File attachments were already added in the loop above, so the inline image
                    ' content ids continue after them.
                    TemplateContent = ReplaceImages(IO.Path.GetDirectoryName(TemplatePath), TemplateContent, MailSender)

                    ' The recipient footer is built from the first row's EmailTo, with each ", "
                    ' turned into a line break.
                    TemplateContent &= "<br/>Diese Nachricht wurde an folgende Empfänger gesendet:<br/>" & RowFirst.Item("EmailTo").ToString.Replace(", ", "<br/>") & "<br/><br/><br/><br/><br/>"
                    MailSender.Body = TemplateContent
                    SendAndFilterCombinedEmail(MailSender, MailClient, Mails)
                Else
                    ' Collects, in mail order, the head of each template followed by its processed
                    ' body and recipient footer.
                    Dim strHead As String = ""
                    Dim strBody As String = ""
                    For Each Mail As DataRow In Mails
                        ' Each mail uses its own template. When the file is missing, the body part
                        ' stays empty, but the mail still gets its send date, footer and
                        ' attachments.
                        TemplatePath = GetAbsolutTemplatePath(Mail.Item("Template").ToString())
                        strBody = ""

                        If (IO.File.Exists(TemplatePath)) Then
                            Dim TempTemplateContent As String = IO.File.ReadAllText(TemplatePath, Encoding.Default)
                            Dim strTempHead As String = GetHTMLHead(TempTemplateContent)
                            strTempHead = ReplaceImages(IO.Path.GetDirectoryName(TemplatePath), strTempHead, MailSender)
                            strHead &= strTempHead & vbCrLf
                            strBody = GetHTMLBody(TempTemplateContent)
                        End If

                        BLL.FMCommon.SetMailSendDate(m_ds, CInt(Mail.Item("ID")))

                        Dim prevMailBodyParam As String = strBody ' Rausfiltern der Data-torterio-param-Tags.
                        Dim strToReplace As String = ""
                        Dim indexDataTorterio As Integer = 0
                        ' Each "#<span ...>" opening tag is cut down to "#", and "</span>#" is
                        ' collapsed to "#". So "#<span class=x>ort</span>#" becomes "#ort#", which
                        ' ReplaceInfoTokens can match. String.Replace changes every identical
                        ' occurrence at once.
                        While prevMailBodyParam.IndexOf("#<span") > 0
                            indexDataTorterio = prevMailBodyParam.IndexOf("#<span")
                            If indexDataTorterio <> -1 Then
                                Dim indexEndOfTag As Integer = prevMailBodyParam.IndexOf(">", indexDataTorterio)
                                strToReplace = prevMailBodyParam.Substring(indexDataTorterio, indexEndOfTag - indexDataTorterio + 1)
                                prevMailBodyParam = prevMailBodyParam.Replace(strToReplace, "#")


                                prevMailBodyParam = prevMailBodyParam.Replace("</span>#", "#")


                            End If

                        End While


                        ' Images are resolved relative to this mail's own template folder, not the
                        ' first row's.
                        prevMailBodyParam = ReplaceImages(IO.Path.GetDirectoryName(TemplatePath), prevMailBodyParam, MailSender)
                        ReplaceInfoTokens(CInt(Mail.Item("ID")), prevMailBodyParam)
                        strHead &= prevMailBodyParam & vbCrLf
                        strHead &= "Diese Nachricht wurde an folgende Empfänger gesendet:<br/>" & Mail.Item("EmailTo").ToString.Replace(", ", "<br/>") & "<br/><br/><br/><br/><br/>"

                        AddAttachmentsToMail(MailSender, CInt(Mail.Item("ID")))
                    Next
                    MailSender.Body = strHead
                    ' The filter is applied with each mail id, so a filter match records its
                    ' reason on every combined mail row.
                    SendAndFilterCombinedEmail(MailSender, MailClient, Mails)

                End If

            Else
                Throw New IO.FileNotFoundException("Vorlage nicht gefunden: " & TemplatePath, TemplatePath)
            End If
            ' Reached only after a send that did not throw. A missing template jumps from the
            ' Throw straight to the catch.
            MailClient.Dispose()
        Catch ex As Exception
            Log.Error(ex.Message.ToString, ex)
            ' Every mail of the group receives the full exception text as its fault record,
            ' including the mails whose send date was already set.
            For Each Mail As DataRow In Mails
                BLL.FMCommon.SetMailFaultDate(m_ds, CInt(Mail.Item("ID")), ex.ToString)
            Next

        Finally
            ' Disposing the message also disposes its attachments and the streams they hold.
            MailSender.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A filter match marks the mail as filtered and suppresses the send. The id defaults to 0 when
    ''' no row is known.
    ''' </summary>
    Private Sub SendAndFilterEmail(tMail As Mail.MailMessage, tClient As Mail.SmtpClient, Optional tMailID As Integer = 0)
        Dim hasFilteredEmail = ApplyEmailFilter(tMail, tMailID)
        If Not hasFilteredEmail Then SendMailToServer(tMail, tClient)
    End Sub

    ''' <summary>
    ''' The filter call comes before OrElse, so it runs for every row and each matching row gets its
    ''' own filtered record. The address filter removes addresses from the shared message, so later
    ''' rows see the reduced lists. The message is withheld if any row matched.
    ''' </summary>
    Private Sub SendAndFilterCombinedEmail(tMail As Mail.MailMessage, tClient As Mail.SmtpClient, tMails As List(Of DataRow))
        Dim hasFilteredEmail As Boolean = False
        For Each tRow As DataRow In tMails
            hasFilteredEmail = ApplyEmailFilter(tMail, CInt(tRow.Item("ID"))) OrElse hasFilteredEmail
        Next
        If Not hasFilteredEmail Then SendMailToServer(tMail, tClient)
    End Sub

    Private Function GetCommonRecipients(Mails As List(Of DataRow), MailTo As String)

    End Function


    ''' <summary>
    ''' UseMailkit and UseSTARTTLS are compared case-sensitively with "true". The MailKit path
    ''' reuses the host, port, SSL flag and credentials already set on the System.Net.Mail client.
    ''' </summary>
    Private Sub SendMailToServer(mail As Mail.MailMessage, client As Mail.SmtpClient)
        Dim useMailKit As String = WorkflowHelper.GetAppSetting("UseMailkit", "false")
        Dim useStartTLS As String = WorkflowHelper.GetAppSetting("UseSTARTTLS", "false")

        If useMailKit = "true" Then
            Dim smtp As New MailKit.Net.Smtp.SmtpClient()
            If useStartTLS = "true" Then
                smtp.Connect(client.Host, client.Port, MailKit.Security.SecureSocketOptions.StartTls)
            Else
                smtp.Connect(client.Host, client.Port, client.EnableSsl)
            End If
            If client.Credentials IsNot Nothing Then
                ' The credentials are always a NetworkCredential here, because that is the only
                ' kind this class assigns.
                smtp.Authenticate(DirectCast(client.Credentials, System.Net.NetworkCredential).UserName, DirectCast(client.Credentials, System.Net.NetworkCredential).Password)
            End If
            ' Uses MimeKit's explicit conversion from a System.Net.Mail message, so attachments
            ' and inline images carry over.
            smtp.Send(CType(mail, MimeKit.MimeMessage))
        Else
            client.Send(mail)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the message must not be sent. Filter rows are grouped by kind, and each
    ''' filter string is a VB Like pattern. Only the kinds "EMailTo" and "Body" are acted on; other
    ''' kinds are ignored.
    ''' </summary>
    Private Function ApplyEmailFilter(mail As Mail.MailMessage, Optional tMailId As Integer = 0) As Boolean
        Try
            Dim filterSql = <sql>select id, filter, kind from T_PM_EMAIL_OUT_FILTER</sql>.Value       '2021-11-02 Ergänzung ID
            Dim AllMailDependValues = From row In m_ds.RunQuery(filterSql)
                                      Group By kind = row("kind").ToString Into Group
                                      Select Kind, FilterStrings = From r In Group Select Filter = r("filter").ToString

            For Each MailDependValue In AllMailDependValues
                Select Case MailDependValue.Kind
                    Case "EMailTo"
                        ' To, CC and BCC are all filtered. Each matching address is removed and
                        ' logged with the first pattern that matched it.
                        Dim ccString As System.Net.Mail.MailAddressCollection() = {mail.To, mail.CC, mail.Bcc}
                        For i = 0 To ccString.Length - 1
                            Dim filteredAddress = ccString(i)
                            Dim filteredAddressRemove = New List(Of System.Net.Mail.MailAddress)
                            For Each address In filteredAddress
                                Dim matchingFilter = MailDependValue.FilterStrings.FirstOrDefault(Function(f) address.ToString Like f)
                                If Not String.IsNullOrEmpty(matchingFilter) Then
                                    filteredAddressRemove.Add(address)
                                    LogHandler.LogInfo(Me.GetType, $"Email '{tMailId}': Adresse '{address}' wurde durch Filter '{matchingFilter}' entfernt.")
                                End If
                            Next
                            ' Removal happens after the loop, because a collection cannot change
                            ' while For Each walks it.
                            filteredAddressRemove.ForEach(Sub(a) filteredAddress.Remove(a))
                        Next
                        ' Only an empty To list blocks the send. Example: To holds one address
                        ' matching "*@test.*", so it is removed, the count is 0, and the mail is
                        ' marked filtered. Emptied CC or BCC lists do not block the send.
                        If mail.To.Count = 0 Then
                            SetEmailFiltered(tMailId, "Alle Empfängeradressen wurden gefiltert. Mehr Informationen in Log.")
                            Return True
                        End If
                    Case "Body"
                        ' The whole body must match the pattern, so a useful body filter usually
                        ' has wildcards on both sides, such as "*keyword*".
                        Dim matchingFilter = MailDependValue.FilterStrings.FirstOrDefault(Function(b) mail.Body Like b)
                        If Not String.IsNullOrEmpty(matchingFilter) Then
                            SetEmailFiltered(tMailId, $"Body wird von '{matchingFilter}' gematched.")
                            Return True
                        End If
                End Select
            Next
            Return False
        Catch ex As Exception
            ' Any error while filtering returns False, so the mail is then sent unfiltered.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the reason into the errormessage column of the t_pm_email row with this id. No fault
    ''' date is set.
    ''' </summary>
    Private Sub SetEmailFiltered(mailID As Integer, reason As String)
        Dim errorMsg = $"Gefiltert: '{reason}'"
        Dim updateManager = New InsertUpateManager(m_ds, "t_pm_email")
        updateManager.AddDataParameter("errormessage", errorMsg)
        updateManager.AddWhereParameter("id", mailID)
        updateManager.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Column names come from each header line carrying data-torterio-paramname, and only the
    ''' first such attribute per line is read. The attribute must be written as ="..." with no
    ''' spaces. A name like "ort;raum" puts the values of both parameters in one cell, separated
    ''' by a space. New rows go directly after &lt;tbody&gt;, ahead of any rows already in the
    ''' template.
    ''' </summary>
    Private Sub FillTemplateHTMLTable(ByRef template As String, mails As List(Of DataRow))
        ' Only the first marked table in the template is filled.
        Dim TablePosition As Integer = template.ToLower.IndexOf(CombineTablesTag)

        ' The thead and tbody are searched starting at the marker, so they must follow the tag
        ' that carries it.
        Dim HeadPos As Integer = template.ToLower.IndexOf("<thead>", TablePosition)
        Dim HeadEndPos As Integer = template.ToLower.IndexOf("</thead>", HeadPos)
        ' The 8 adds the length of "</thead>", so the closing tag is included.
        Dim TableHead As String = template.Substring(HeadPos, (HeadEndPos - HeadPos + 8))

        Dim ColumnNames As List(Of String) = New List(Of String)
        Dim ParamNameStart As Integer = 0
        Dim ParamNameEnd As Integer = 0

        For Each TableCol As String In TableHead.Split(vbCrLf)
            ParamNameStart = 0
            ParamNameEnd = 0
            If TableCol.ToLower.Contains(ParamNameTag) Then

                ' The 2 skips the =" after the attribute name. For data-torterio-paramname="ort",
                ' reading starts at the o and stops at the next quote, giving "ort".
                ParamNameStart = TableCol.ToLower.IndexOf(ParamNameTag) + ParamNameTag.Length + 2 ' ="
                ParamNameEnd = TableCol.IndexOf("""", ParamNameStart)
                ColumnNames.Add(TableCol.Substring(ParamNameStart, ParamNameEnd - ParamNameStart).ToLower)
            End If
        Next
        ' The 7 is the length of "<tbody>", so rows are inserted right after the opening tag.
        Dim BodyStart As Integer = template.ToLower.IndexOf("<tbody>", TablePosition) + 7
        Dim BodyContent As String = ""

        For Each Mail As DataRow In mails
            BodyContent &= vbCrLf & "<tr>" & vbCrLf
            Dim dt As DataTable = BLL.FMCommon.GetMailParams(m_ds, CInt(Mail.Item("ID")))
            For Each ColumnName As String In ColumnNames
                Dim ContentStr As String = ""
                For Each ParamName As String In ColumnName.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    ' A missing parameter adds nothing but its space. Each value is followed by a
                    ' space, and the cell is trimmed. Example: "ort;raum" with the values Halle
                    ' and 12 gives "Halle 12".
                    ContentStr = ContentStr & (From dr As DataRow In dt.Rows Where dr.Item("Name").ToString.ToLower = ParamName Select Value = dr.Item("Value").ToString).FirstOrDefault & " "
                Next
                If ContentStr IsNot Nothing Then
                    BodyContent &= "<td>" & ContentStr.Trim & "</td>" & vbCrLf
                Else
                    BodyContent &= "<td></td>" & vbCrLf
                End If
            Next
            BodyContent &= "</tr>"
        Next

        ' The template is passed ByRef, so the caller sees the filled table.
        template = template.Insert(BodyStart, BodyContent)
    End Sub
    ''' <summary>
    ''' Returns the text from "&lt;head" through "&lt;/head&gt;". If either tag is missing,
    ''' Substring throws and the result is an empty string.
    ''' </summary>
    Private Function GetHTMLHead(HTML As String) As String
        Dim strHead As String
        Try
            Dim indexHead As Integer = HTML.ToLower.IndexOf("<head")
            Dim indexEndeOfHead As Integer = HTML.ToLower.IndexOf("</head>") + 7
            strHead = HTML.Substring(indexHead, indexEndeOfHead - indexHead)
        Catch ex As Exception
            strHead = String.Empty
        End Try
        Return strHead
    End Function
    ''' <summary>
    ''' Returns the text from "&lt;body" through "&lt;/body&gt;". If a tag is missing, the whole
    ''' HTML is used as the body.
    ''' </summary>
    Private Function GetHTMLBody(HTML As String) As String
        Dim strHead As String
        Try
            Dim indexHead As Integer = HTML.ToLower.IndexOf("<body")
            Dim indexEndeOfHead As Integer = HTML.ToLower.IndexOf("</body>") + 7
            strHead = HTML.Substring(indexHead, indexEndeOfHead - indexHead)
        Catch ex As Exception
            strHead = HTML
        End Try
        Return strHead
    End Function
    ''' <summary>
    ''' Embeds each &lt;img&gt; file found relative to the template folder as an inline
    ''' attachment with ids following the message's attachment count. Forward slashes are turned into backslashes,
    ''' and the type is always image/gif.
    ''' </summary>
    Private Function ReplaceImages(RootPath As String, HTML As String, Mail As Mail.MailMessage) As String
        'Suche nach Images und füge sie als Attachment hinzu
        Dim strImage As String = ""
        ' Scan position in the HTML, moved past each handled tag.
        Dim count As Integer = 0
        ' Starting at the current attachment count keeps the new content ids from repeating the
        ' numbers of images added earlier to the same message.
        Dim i As Integer = Mail.Attachments.Count
        Dim indexSRC As Integer
        Dim indexLast As Integer
        Dim ImageName As String = ""
        Dim ImageRoot As String = RootPath
        While count < HTML.Length AndAlso HTML.IndexOf("<img ", count) > 0
            count = HTML.IndexOf("<img ", count)

            Dim indexEndImgTag As Integer = HTML.IndexOf(">", count)
            strImage = HTML.Substring(count, indexEndImgTag - count)
            indexSRC = HTML.IndexOf("src=", count)
            ' The character after "src=" is taken as the quote, and the closing one is the next
            ' occurrence of that same character.
            indexLast = HTML.IndexOf(HTML.Chars(indexSRC + 4), indexSRC + 5) + 1
            ' Expects src="name" in quotes, and indexLast points just past the closing quote.
            ' The +5 skips src=" and the -6 drops both quotes and that one position. Example:
            ' <img src="logo.png"> gives logo.png.
            ImageName = HTML.Substring(indexSRC + 5, indexLast - indexSRC - 6)
            ' A missing image file makes the Attachment constructor throw, and the exception
            ' reaches the caller's catch.
            Dim Attachment As Attachment = New System.Net.Mail.Attachment(Path.Combine(ImageRoot, Replace(ImageName, "/", "\")), "image/gif")
            Attachment.ContentId = CStr(i + 1)
            Attachment.ContentDisposition.Inline = True
            Attachment.TransferEncoding = Mime.TransferEncoding.Base64
            Mail.Attachments.Add(Attachment)

            ' Only the src of this tag is replaced, so a repeated image gets its own content id.
            HTML = HTML.Remove(indexSRC + 5, ImageName.Length).Insert(indexSRC + 5, "cid:" & (i + 1).ToString)
            ' Moves the scan position back by the length difference between the old name and
            ' "cid:n". Example: "logo.png" has 8 characters and "cid:1" has 5, so the position
            ' moves back 3.
            count = indexEndImgTag - (Len(ImageName) - Len("cid:" & (i + 1).ToString))
            i = i + 1
        End While
        Return HTML
    End Function

    ''' <summary>
    ''' Sends one mail row. Every failure is caught here and turned into an error event and a fault
    ''' date.
    ''' </summary>
    Public Sub SendMail(ByVal Mail As DataRow)
        Dim iMailID As Integer = CInt(Mail("ID"))
        Dim MailSender As New Mail.MailMessage
        Try
            ' The send date is set before anything else, so a mail that later fails carries both a
            ' send date and a fault date.
            BLL.FMCommon.SetMailSendDate(m_ds, iMailID)

            ' The substitute lookup uses the whole EMailTo value of the row.
            Dim sSubsituteEmail = BLL.FMCommon.GetEmailSubstituteFromEmail(m_ds, CStr(Mail("EMailTo")))
            If sSubsituteEmail <> String.Empty Then
                MailSender.To.Add(sSubsituteEmail.Replace(";", ","))
            Else
                MailSender.To.Add(Mail("EMailTo").ToString.Replace(";", ","))
            End If

            If Mail("EMailCC") <> String.Empty Then MailSender.CC.Add(Mail("EMailCC"))
            If Mail("EMailBCC") <> String.Empty Then MailSender.Bcc.Add(Mail("EMailBCC"))
            Dim EMailFrom = Mail("EMailFrom")
            If EMailFrom = String.Empty Then
                EMailFrom = WorkflowHelper.GetAppSetting("MailFrom")
            End If
            MailSender.From = New Mail.MailAddress(CStr(EMailFrom))
            If Mail("EMailReply") <> String.Empty Then MailSender.ReplyTo = New Mail.MailAddress(CStr(Mail("EMailReply")))


            MailSender.Subject = Mail("Subject").ToString.Replace(vbCrLf, " ")
            If sSubsituteEmail <> String.Empty Then
                MailSender.Subject &= "weitergeleitet von " & Mail("EMailTo")
            End If

            Dim MailBudy As String = ""

            ' An empty template gives a plain-text body from the parameter named "text", matched
            ' in any case. Without that parameter the body stays empty. If a path is set but no
            ' file exists, neither branch runs and the body stays empty.
            Dim TemplatePath As String = GetAbsolutTemplatePath(Mail("Template").ToString())
            If TemplatePath = String.Empty Then
                MailSender.IsBodyHtml = False
                Dim dt As DataTable = BLL.FMCommon.GetMailParams(m_ds, iMailID)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        If dr.Item("Name").ToString.ToLower = "text" Then
                            MailSender.Body = dr.Item("Value").ToString
                            Exit For
                        End If
                    Next
                End If

            ElseIf (IO.File.Exists(TemplatePath)) Then
                MailSender.IsBodyHtml = True

                Dim TemplateContent As String = IO.File.ReadAllText(TemplatePath, Encoding.Default)
                ' The same table filling as combined mails, with a list holding just this row.
                If TemplateContent.ToLower.Contains(CombineTablesTag) Then
                    Dim mails As List(Of DataRow) = New List(Of DataRow)
                    mails.Add(Mail)
                    FillTemplateHTMLTable(TemplateContent, mails)
                End If

                Dim prevMailBodyParam As String = TemplateContent ' Rausfiltern der Data-torterio-param-Tags.
                Dim strToReplace As String = ""
                Dim indexDataTorterio As Integer = 0
                ' Same span stripping as in SendCombinedMails, so "#<span ...>name</span>#"
                ' becomes "#name#".
                While prevMailBodyParam.IndexOf("#<span") > 0
                    indexDataTorterio = prevMailBodyParam.IndexOf("#<span")
                    If indexDataTorterio <> -1 Then
                        Dim indexEndOfTag As Integer = prevMailBodyParam.IndexOf(">", indexDataTorterio)
                        strToReplace = prevMailBodyParam.Substring(indexDataTorterio, indexEndOfTag - indexDataTorterio + 1)
                        prevMailBodyParam = prevMailBodyParam.Replace(strToReplace, "#")


                        prevMailBodyParam = prevMailBodyParam.Replace("</span>#", "#")


                    End If

                End While

                'build the Mail'

                'Suche nach Images und füge sie als Attachment hinzu
                Dim strImage As String = ""
                Dim indexImage As Integer
                Dim indexSRC As Integer
                Dim indexLast As Integer
                Dim ImageName As String = ""
                Dim ImageRoot As String = Path.GetDirectoryName(TemplatePath)
                ' Numbering starts at 1 because no attachments exist yet. File attachments are
                ' added only after the body is built.
                Dim i As Integer = 1

                While prevMailBodyParam.IndexOf("<img ", indexSRC) > 0 And indexSRC < prevMailBodyParam.Length
                    indexSRC = prevMailBodyParam.IndexOf("<img ", indexSRC)
                    Dim indexEndImgTag As Integer = prevMailBodyParam.IndexOf(">", indexSRC)
                    strImage = prevMailBodyParam.Substring(indexSRC, indexEndImgTag - indexSRC)
                    indexImage = prevMailBodyParam.IndexOf("src=", indexSRC)
                    indexLast = prevMailBodyParam.IndexOf(prevMailBodyParam.Chars(indexImage + 4), indexImage + 5) + 1
                    ' Example: <img src="img/logo.png"> gives img/logo.png. It is later joined to
                    ' the template folder with backslashes.
                    ImageName = prevMailBodyParam.Substring(indexImage + 5, indexLast - indexImage - 6)
                    ' A missing or unreadable image file is skipped, and its src is left as it
                    ' was.
                    Try
                        Dim Attachment As Attachment = New System.Net.Mail.Attachment(Path.Combine(ImageRoot, Replace(ImageName, "/", "\")), "image/gif")
                        Attachment.ContentId = CStr(i)
                        Attachment.ContentDisposition.Inline = True
                        Attachment.TransferEncoding = Mime.TransferEncoding.Base64
                        MailSender.Attachments.Add(Attachment)

                        ' Every occurrence of the name is replaced, so an image used twice is
                        ' attached once. The later tag then holds a cid reference whose file
                        ' lookup fails and is skipped.
                        prevMailBodyParam = prevMailBodyParam.Replace(ImageName, "cid:" & (i).ToString)
                        indexSRC = indexEndImgTag - (Len(ImageName) - Len("cid:" & (i).ToString))
                        i = i + 1
                    Catch ex As Exception
                        indexSRC = indexEndImgTag
                    End Try

                End While

                MailBudy = prevMailBodyParam

                ReplaceInfoTokens(iMailID, MailBudy)
                ' Data-URI images get content ids numbered after the file images.
                ReplaceInlineBase64ImageWithcid(MailSender, MailBudy, i + 1)
                MailSender.Body = MailBudy

            End If

            ' File and document attachments are added after the inline images. They use GUID
            ' content ids, so they cannot collide with the numeric ones.
            AddAttachmentsToMail(MailSender, iMailID)
            Dim MailClient As New Mail.SmtpClient

            Dim SMTPServer As String = Mail("SMTPServer").ToString
            If SMTPServer = String.Empty Then
                SMTPServer = WorkflowHelper.GetAppSetting("SMTPServer")
            End If
            Dim SMTPPort As String = Mail("SMTPPort").ToString
            ' An empty port, or one of zero or less, falls back to the SMTPPort app setting.
            If SMTPPort = String.Empty OrElse SMTPPort <= 0 Then
                SMTPPort = WorkflowHelper.GetAppSetting("SMTPPort")
            End If

            MailClient.Host = SMTPServer
            MailClient.Port = CInt(SMTPPort)
            Dim SMTPUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
            Dim SMTPPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
            Dim bSMTPEnableSSL As Boolean = CBool(WorkflowHelper.GetAppSetting("SMTPEnableSSL", "false").ToLower()) = "true"
            If bSMTPEnableSSL Then
                MailClient.EnableSsl = True
            End If

            If SMTPUser <> String.Empty AndAlso SMTPUser.ToLower <> "false" AndAlso
               SMTPPass <> String.Empty AndAlso SMTPPass.ToLower <> "false" Then

                MailClient.UseDefaultCredentials = False
                MailClient.Credentials = New System.Net.NetworkCredential(SMTPUser, SMTPPass)
            End If
            ' A filter match stores the reason and skips the send. The body is logged either way.
            SendAndFilterEmail(MailSender, MailClient, iMailID)
            LogHandler.LogInfo(GetType(SendMailFromTable), MailSender.Body)
            MailClient.Dispose()
        Catch ex As Exception
            ' The error event is filed under the Bereich and SubBereich of the mail's originating
            ' event.
            Dim SendMailEvent As DataRow = PM.Runtime.ClientInterface.PMClient.GetEventRow(m_ds, CStr(Mail("EventId")))

            PM.Runtime.ClientInterface.PMClient.CreateErrorEvent(m_ds, ex, CStr(iMailID), SendMailEvent("Bereich"), SendMailEvent("SubBereich"))
            BLL.FMCommon.SetMailFaultDate(m_ds, iMailID, ex.ToString)
        Finally
            MailSender.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Finds &lt;img&gt; tags whose src is a base64 data URI, attaches the decoded image inline as
    ''' JPEG and replaces the URI with "cid:n". Numbering starts at idx.
    ''' </summary>
    Private Sub ReplaceInlineBase64ImageWithcid(mail As Mail.MailMessage, ByRef message As String, idx As Integer)
        LogHandler.LogInfo(GetType(SendMailFromTable), message)
        Dim count = 0
        Dim indexSRC As Integer
        Dim indexLast As Integer
        Dim strImage As String = ""
        Dim ImageName As String = ""
        While message.IndexOf("<img ", count) >= 0 And count < message.Length
            count = message.IndexOf("<img ", count)
            Dim indexEndImgTag As Integer = message.IndexOf(">", count)
            strImage = message.Substring(count, indexEndImgTag - count)
            indexSRC = message.IndexOf("src=", count)
            ' Expects the src value in double quotes.
            indexLast = message.IndexOf("""", indexSRC + 5)
            ImageName = message.Substring(indexSRC + 5, indexLast - indexSRC - 5)
            Dim prefix As String = String.Empty


            Dim data() As Byte = Nothing

            'Testen welches codierung
            If ImageName.StartsWith("data:image/png;base64,") Then
                prefix = "data:image/png;base64,"
            ElseIf ImageName.StartsWith("data:image/jpeg;base64,") Then
                prefix = "data:image/jpeg;base64,"
            ElseIf ImageName.StartsWith("data:image/jpg;base64,") Then
                prefix = "data:image/jpg;base64,"
            ElseIf ImageName.StartsWith("data:image/gif;base64,") Then
                prefix = "data:image/gif;base64,"

            ElseIf ImageName.StartsWith("data:image/tiff;base64,") Then
                prefix = "data:image/tiff;base64,"
            End If

            If prefix <> String.Empty Then
                ' Bild codieren'

                data = Convert.FromBase64String(ImageName.Replace(prefix, ""))

                ' Every decoded image is converted to JPEG, so the fixed "image/jpeg" type matches
                ' the bytes.
                data = ConvertImageToJpeg(data)
                Dim Attachment As Attachment = New System.Net.Mail.Attachment(New MemoryStream(data), "Bild" & idx.ToString, "image/jpeg")
                Attachment.ContentId = CStr(idx)
                Attachment.ContentDisposition.Inline = True
                Attachment.TransferEncoding = Mime.TransferEncoding.Base64
                mail.Attachments.Add(Attachment)

                ' All identical data URIs in the message are replaced, so one attachment serves
                ' each repeat of the same image.
                message = message.Replace(ImageName, "cid:" & (idx).ToString)
                count = indexEndImgTag - (Len(ImageName) - Len("cid:" & (idx).ToString))
                idx = idx + 1
            Else
                ' Unhandled tags are skipped by moving the scan to their closing bracket.
                count = indexEndImgTag
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns the input bytes unchanged when they are already JPEG, and otherwise re-encodes them.
    ''' Data that Image.FromStream cannot read throws, and the exception reaches SendMail's catch.
    ''' </summary>
    Private Function ConvertImageToJpeg(data As Byte()) As Byte()

        Dim result As Byte() = data
        Using ms = New MemoryStream(data)
            Using img = Image.FromStream(ms)
                If Not img.RawFormat.Guid = System.Drawing.Imaging.ImageFormat.Jpeg.Guid Then
                    Using ms2 = New MemoryStream

                        img.Save(ms2, System.Drawing.Imaging.ImageFormat.Jpeg)
                        ms2.Position = 0
                        result = ms2.ToArray()
                    End Using
                End If
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Each mail parameter replaces "#name#", with the name in lower case, so tokens in templates
    ''' must be written in lower case. Example: parameter "Ort" with value "Halle A" replaces
    ''' "#ort#". Line breaks in values become &lt;br/&gt;. Umlauts are converted afterwards.
    ''' </summary>
    Private Sub ReplaceInfoTokens(ByVal MailID As Integer, ByRef Message As String)

        'Test mit einem Infotoken aus den Paramtern hinzuzufügen'
        Dim TokenChar As String = "#"
        Dim TokenEndChar As String = "#"
        Dim dt As DataTable = BLL.FMCommon.GetMailParams(m_ds, MailID)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Message = Message.Replace(TokenChar & dr.Item("Name").ToString.ToLower & TokenEndChar, dr.Item("Value").ToString.Replace(vbCrLf, "<br/>"))
            Next
        End If
        BLL.FMCommon.ReplaceUmlWithHTMLTags(Message)
    End Sub
    ''' <summary>
    ''' Returns the input unchanged unless that file is missing and one with the same name exists
    ''' under the base directory's TemplateFolder, which defaults to "Template". Example:
    ''' "Stoerung.htm" becomes BaseDirectory\Template\Stoerung.htm. An empty input stays empty,
    ''' which SendMail treats as a plain-text mail.
    ''' </summary>
    Private Function GetAbsolutTemplatePath(template As String) As String
        Dim absTemplatePath As String = template
        If template <> String.Empty Then 'Templates sollen immer im Installationsverzeichnis (Abhängig von Berechtigung oder Versionen immer im Ordner Template abgelegt werden
            Dim TemplatePath As String = WorkflowHelper.GetAppSetting("TemplateFolder", "Template")
            Dim TemplateRootFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, TemplatePath)
            If Not IO.File.Exists(template) AndAlso IO.File.Exists(IO.Path.Combine(TemplateRootFolder, template)) Then
                absTemplatePath = IO.Path.Combine(TemplateRootFolder, template)
            End If
        End If
        Return absTemplatePath
    End Function

    ''' <summary>
    ''' Attaches two kinds of files: stored file rows with their bytes and file name, and documents
    ''' whose ids appear semicolon-separated in parameter values.
    ''' </summary>
    Private Sub AddAttachmentsToMail(ByVal mail As Mail.MailMessage, ByVal mailId As Integer)
        Dim attachments As DataTable = TORTERIO.BLL.FMCommon.GetMailAttachments(m_ds, mailId)

        If attachments.Rows.Count > 0 Then
            For Each row As Object In attachments.Rows
                ' add attachments to mail
                Dim stream As MemoryStream = New MemoryStream(CType(row("FileData"), Byte()))
                Dim item As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(stream, row("Filename").ToString)
                ' A GUID content id keeps regular attachments apart from the numeric ids of inline
                ' images.
                item.ContentId = Guid.NewGuid.ToString
                item.ContentDisposition.Inline = False
                item.TransferEncoding = Mime.TransferEncoding.Base64
                mail.Attachments.Add(item)
            Next
        End If

        ' Suche im Value nach anhängen
        Dim AttachmentsDocIDs = (BLL.FMCommon.GetMailAttachmentsDocIDs(m_ds, mailId))
        If AttachmentsDocIDs IsNot Nothing AndAlso AttachmentsDocIDs.Rows.Count > 0 Then
            Dim rowAttach As System.Collections.Generic.List(Of Integer) = New List(Of Integer)
            For Each row As DataRow In AttachmentsDocIDs.Rows
                If row.Item("Value").ToString <> String.Empty Then
                    Dim DocIDs As String = row.Item("Value").ToString
                    For Each ID As String In DocIDs.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        ' An id listed in several parameters is attached only once. An id that is
                        ' not numeric makes CInt throw, and the exception reaches the caller's
                        ' catch.
                        If Not rowAttach.Contains(CInt(ID)) Then
                            rowAttach.Add(CInt(ID))

                            Dim doc As TORTERIO.BLL.Documents.Document = TORTERIO.BLL.Documents.DocumentHelper.LoadDocument(CInt(ID), m_ds)
                            ' Only PDF documents are attached. Documents of other types and PDFs
                            ' without data are ignored.
                            If doc.DataType = TORTERIO.BLL.Documents.DocumentHelper.DocumentDataType.Pdf Then
                                Dim documentData() As Byte = doc.GetDecompressedData()
                                If documentData IsNot Nothing Then
                                    Dim ms As MemoryStream = New MemoryStream(documentData)
                                    Dim msAttachment As Attachment = New Attachment(ms, doc.Name & "." & doc.Ext)
                                    msAttachment.ContentId = Guid.NewGuid.ToString
                                    msAttachment.ContentDisposition.Inline = False
                                    msAttachment.TransferEncoding = Mime.TransferEncoding.Base64
                                    mail.Attachments.Add(msAttachment)
                                End If
                            End If
                        End If
                    Next ' row
                End If
            Next ' row
        End If

    End Sub

End Class
