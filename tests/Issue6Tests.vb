' Issue 6: the outgoing mail jobs, each run through the runtime stand-in on tests/data/issue6/mail;
' mails sent over SMTP reach an SmtpSink, queued mails show as the statements the data source logged.
Imports System.Collections.Specialized

Public Class Issue6Tests
    Private Const Folder As String = "issue6/mail"

    Private Shared Function Run(activity As Activity, Optional eventId As String = "61", Optional subBereich As String = "Info", Optional tags As NameValueCollection = Nothing) As BaseSequentialWorkflowActivity
        Return TestHost.Run(activity, Folder, Sub(root)
                                                  root.EventId = eventId
                                                  root.Bereich = If(eventId = "61", "Mail", "Vertrag")
                                                  root.SubBereich = subBereich
                                                  root.TagData = If(tags, New NameValueCollection())
                                              End Sub)
    End Function

    ''' <summary>The "to" of every mail queued (INSERT INTO T_PM_EMAIL).</summary>
    Private Shared Function QueuedTo() As List(Of String)
        Return Statements("INSERT INTO T_PM_EMAIL (").Select(Function(s) s.Substring(s.IndexOf("@to=") + 4).Split({", @cc="}, StringSplitOptions.None)(0)).ToList()
    End Function

    Private Shared Function Param(name As String) As List(Of String)
        Return Statements("INSERT INTO T_PM_EMAIL_PARAM").Where(Function(s) s.Contains("@name=" & name & ",")).Select(Function(s) s.Substring(s.IndexOf("@value=") + 7)).ToList()
    End Function

    ''' <summary>Sending on, templates from tests/data/issue6/Template, SMTP to the sink, plus more settings.</summary>
    Private Shared Function Mail(sink As SmtpSink, ParamArray more As String()) As AppSettingsScope
        Return New AppSettingsScope({"SendMailEnabled", "true", "TemplateFolder", "data/issue6/Template", "SMTPServer", "127.0.0.1", "SMTPPort", sink.Port.ToString(), "MailFrom", "pm@example.org"}.Concat(more).ToArray())
    End Function

    Private Shared Function Addresses(list As MimeKit.InternetAddressList) As String
        Return String.Join(",", list.Mailboxes.Select(Function(m) m.Address))
    End Function

    ' ---- SendMail ----

    <Fact>
    Public Sub SendMailRendersTheTemplateWithTokensAndInlineImageOverSmtp()
        Using sink As New SmtpSink(), settings = Mail(sink)
            Dim job As New SendMail With {.EMailTo = "anna@example.org;anna@example.org", .Subject = "Hallo", .Template = "Info.htm"}
            Dim root = Run(job, tags:=New NameValueCollection From {{"name", "Anna"}, {"text", "Tür <klemmt>"}})
            Assert.True(job.MailSent)
            Assert.Equal("true", root.TagData("MailSent"))
            Dim m As MimeKit.MimeMessage = Assert.Single(sink.Messages)
            Assert.Equal("anna@example.org", Addresses(m.To))
            Assert.Equal("Hallo", m.Subject)
            Assert.Contains("Hallo Anna, Meldung 61: T&#252;r &lt;klemmt&gt;", m.HtmlBody)
            Assert.Contains("<img src=""cid:1"" alt="""">", m.HtmlBody)
            Assert.Contains(m.BodyParts, Function(p) p.ContentId = "1" AndAlso p.ContentType.MimeType = "image/gif")
        End Using
    End Sub

    <Fact>
    Public Sub SendMailWithoutToRaisesEMailToEmptyExceptionAndSendsToCc()
        Using sink As New SmtpSink(), settings = Mail(sink)
            Dim job As New SendMail With {.EMailCC = "bernd@example.org", .Template = "Info.htm"}
            Run(job)
            Assert.True(job.MailSent)
            Assert.Contains(TestHost.Logged("TORTERIO.PM.Runtime.ClientInterface.PMClient"), Function(e) TypeOf e.ExceptionObject Is EMailToEmptyException)
            Assert.Equal("bernd@example.org", Addresses(Assert.Single(sink.Messages).To))
        End Using
    End Sub

    <Fact>
    Public Sub SendMailWithMailToTableQueuesTheMailAndItsTagData()
        Using sink As New SmtpSink(), settings = Mail(sink, "MailToTable", "true")
            Dim job As New SendMail With {.EMailTo = "anna@example.org", .Subject = "Hallo", .Template = "Info.htm"}
            Run(job, tags:=New NameValueCollection From {{"name", "Anna"}})
            Assert.True(job.MailSent)
            Assert.Empty(sink.Messages)
            Assert.Equal({"anna@example.org"}, QueuedTo())
            Assert.Contains("@pmeventid=61, @eventid=61, @wfid=WF6", Statements("INSERT INTO T_PM_EMAIL (").Single())
            Assert.Equal({"Anna"}, Param("name"))
        End Using
    End Sub

    ' ---- jobs that queue mails ----

    <Fact>
    Public Sub SimpleSendMailQueuesToStaffAndDirectAddressesAndReleasesIt()
        Run(New SimpleSendMail With {.PNRsTo = "1001, 7a,1002,", .MailTo = "haustechnik@example.org", .Subject = "Hinweis", .Text = "Heizung"})
        Assert.Equal({"anna@example.org,bernd@example.org,haustechnik@example.org"}, QueuedTo())
        Assert.Contains("where id in (1001,1002)", Statements("T_telvz_vwMitarbeiterErw").Single())
        Assert.Equal({"Heizung"}, Param("text"))
        Assert.Contains("@autosend=True", Statements("UPDATE T_PM_EMAIL SET AutoSend").Single())
        ' no address at all: the job fails before it queues anything
        Assert.ThrowsAny(Of ArgumentException)(Sub() Run(New SimpleSendMail With {.PNRsTo = "7a", .Subject = "Hinweis"}))
        Assert.Empty(QueuedTo())
    End Sub

    <Fact>
    Public Sub EmailBuilderResolvesVirtualPersonsToAddressesAndOffices()
        Dim job As New EmailBuilder With {.PNRs = "7000001;0001002"}
        Using New AppSettingsScope("DienstmailsEnabled", "true")
            Run(job)
        End Using
        Assert.Equal("0001001;0001002", job.PNRs)
        Assert.Equal("anna@example.org;bernd@example.org", job.Emails)
        Assert.Equal("D1;D2", job.Dienststellen)
        Assert.Equal("technik@example.org", job.DienstEmails)
    End Sub

    <Fact>
    Public Sub SendResizeableTableEmailQueuesOneNoticePerChangedPerson()
        Run(New SendResizeableTableEmail With {.EmailTo = "facility@example.org"})
        Assert.Equal({"facility@example.org"}, QueuedTo())
        Assert.Equal({"Anna Muster", "0001001", "TISCH-0042"}, {Param("Name").Single(), Param("PNR").Single(), Param("HID").Single()})
        Assert.Equal("SQL: COMMIT TRANSACTION", TestHost.Statements().Last())
    End Sub

    <Fact>
    Public Sub SendPMDocCheckListQueuesTheChecklistWithTheContractDocumentsAndSetsTheStates()
        Using New AppSettingsScope("MailCC", "kopie@example.org", "MailBCC", "archiv@example.org")
            Run(New SendPMDocCheckList With {.EmailTo = "vertrag@example.org", .Subject = "Jahrescheckliste", .TemplatePath = "PMDoc_Checklist.dotx"}, "62", "vertragspruefung")
        End Using
        Assert.Equal({"vertrag@example.org"}, QueuedTo())
        Assert.Contains("@cc=kopie@example.org, @bcc=archiv@example.org,", Statements("INSERT INTO T_PM_EMAIL (").Single())
        Assert.Contains("@subject=Jahrescheckliste - Vertrag Auftrag ID - 18", Statements("INSERT INTO T_PM_EMAIL (").Single())
        Assert.Equal({"Vertrag Auftrag ID - 18.docx", "Vertrag Auftrag ID - 18__Angebot.pdf"},
                     Statements("INSERT INTO T_PM_EMAIL_ATTACHMENT").Select(Function(s) s.Split({"@filename="}, StringSplitOptions.None)(1).Split({", @filedata"}, StringSplitOptions.None)(0)))
        Assert.Contains("@StatusNum=230", Statements("UPDATE ATV_Auftrag SET").Single())
    End Sub

    <Fact>
    Public Sub WIEmailGueltigkeitsaenderungMailsEachFdsmItsAffectedElements()
        Dim root = Run(New WI_EmailGueltigkeitsaenderungFDSM())
        Assert.Equal({"bernd@example.org"}, QueuedTo())
        Assert.Contains("@bcc=facility.mail@agency.example", Statements("INSERT INTO T_PM_EMAIL (").Single())
        Assert.Contains("<td>01.01.2024</td><td>31.12.2025</td>", root.TagData("tableverpflichtungen"))
        Assert.Contains("<td>AUFZ-1</td><td>Aufzug</td><td>Haus 1</td>", Param("tablebetroffen").Single())
    End Sub

    <Fact>
    Public Sub SendUmweltRRMailsSendsEachItemsReachedStageOnceWideningTheRecipients()
        Dim root = Run(New SendUmweltRRMails())
        ' item 11: overdue (stage 4) to Bearbeiter, Verantwortlicher, office and administrator;
        ' item 12: stage 4 was mailed before; item 13: reminder (stage 1) to the virtual Bearbeiter's person.
        Assert.Equal({"anna@example.org,bernd@example.org,technik@example.org,bernd@example.org", "anna@example.org"}, QueuedTo())
        Assert.Equal({"11_UwmRR_4", "13_UwmRR_1"}, Statements("INSERT INTO T_PM_EMAIL (").Select(Function(s) s.Split({"@eventid="}, StringSplitOptions.None)(1).Split(","c)(0)))
        Assert.Equal({"Sammelstelle", ""}, Param("umsetzung"))
        Assert.StartsWith("<B><FONT SIZE=2 FACE=""Arial"">HINWEIS", root.TagData("hinweis"))
    End Sub

    <Fact>
    Public Sub SendUmweltRRMailsLorvemexSendsTheOverdueMailToBearbeiterAndVerantwortlicherOnly()
        Run(New SendUmweltRRMails_LORVEMEX())
        Assert.Equal({"anna@example.org,bernd@example.org", "anna@example.org"}, QueuedTo())
        Assert.Equal({"01.01.2024", "01.01.2099"}, Param("erledigungsdt"))
    End Sub

    <Fact>
    Public Sub SendPruefungenMailsEachResponsibleTheDevicesDue()
        Run(New SendPruefungen())
        Assert.Equal({"bernd@example.org"}, QueuedTo())
        Assert.Contains("<td>Kaffeemaschine, Anna Muster,Nummer: 0042</td>" & vbCrLf & "<td>15.03.2024</td>", Param("table").Single())
        Assert.Contains("@assignid=1a6e0000-0000-4000-8000-0000000000a1", Statements("from torterio_dox.MT_INSLIST").Single())
    End Sub

    <Fact>
    Public Sub SendAenderungsaufforderungMailsTheChangesAndMarksThemProcessed()
        Run(New SendAenderungsaufforderung())
        Assert.Equal({"bernd@example.org"}, QueuedTo())
        Assert.Contains("Abteilungswechsel</th></tr><tr>" & vbCrLf & "<td>Kaffeemaschine, Anna Muster,Nummer: 0042</td>" & vbCrLf & "<td>20 - Einkauf</td>", Param("table").Single())
        Assert.Equal({"SQL: UPDATE t_fms_person_changetracking set BEARBDAT = GETDATE() WHERE BEARBDAT is NULL", "SQL: COMMIT TRANSACTION"}, TestHost.Statements().Skip(TestHost.Statements().Count - 2))
    End Sub

    <Fact>
    Public Sub CreateAenderungsaufforderungenRaisesAChangeEventPerDeviceThenClosesTheChanges()
        Run(New CreateAenderungsaufforderungen())
        Dim ev As String = Statements("INSERT INTO T_PM_EVENT").Single()
        Assert.Contains("@bereich=IGP, @subbereich=Change, @senderid=PRIVAT-0042, @senderid2=Haus 1 - Kaffeemaschine", ev)
        Assert.Single(Statements("UPDATE t_fms_person_changetracking set BEARBDAT"))
    End Sub

    <Fact>
    Public Sub BSBEigenkontrolleSmsQueuesAShortLinkToTheMobileOfEachRealPerson()
        Run(New BSBEigenkontrolleSMS())
        ' 7000001 stands for 0001001, who has a mobile; 0001002 has none.
        Assert.Equal({"0664111@sms.extern"}, QueuedTo())
        Dim link As String = Statements("INSERT INTO WebShortLink").Single()
        Assert.Contains("liegid=100200&jahr=2024&bstyp=eigen&objid=300", link)
        Dim uid As String = link.Split({"@uid="}, StringSplitOptions.None)(1).Split(","c)(0)
        Assert.Equal("https://rkvview.example/RKVViewWeb/SL?l=" & uid & vbNewLine & "Bitte um Durchführung der Eigenkontrolle.", Param("text").Single())
    End Sub

    ' ---- SendMailFromTable ----

    <Fact>
    Public Sub SendMailFromTableSendsThePendingMailsAndFiltersTheBlockedAddresses()
        Using sink As New SmtpSink(), settings = Mail(sink)
            Run(New SendMailFromTable())
            Assert.Equal({"anna@example.org", "anna@example.org"}, sink.Messages.Select(Function(m) Addresses(m.To)))
            Assert.Equal({"pm@example.org", "pm@example.org"}, sink.Messages.Select(Function(m) Addresses(m.From)))
            Assert.Contains("Hallo #name#, Meldung #eventid#: Aufzug Haus 1", sink.Messages(0).HtmlBody)
            Assert.Contains("Elektro Haus 2", sink.Messages(1).HtmlBody)
            Assert.Equal({"@id=2", "@id=3", "@id=5"}, Statements("UPDATE T_PM_EMAIL SET SendDate").Select(Function(s) s.Split({", "}, StringSplitOptions.None).Last()))
            Assert.Contains("@w_id=5", Statements("UPDATE t_pm_email SET errormessage").Single())
        End Using
    End Sub

    <Fact>
    Public Sub SendMailFromTableCombinesTheGroupedMailsPerRecipientOnceTheQueueStaysTheSame()
        Using sink As New SmtpSink(), settings = Mail(sink, "CombineMails", "true")
            Run(New SendMailFromTable())
            Dim m As MimeKit.MimeMessage = Assert.Single(sink.Messages)
            Assert.Equal("Wartung faellig 2 E-Mails zusammengefasst", m.Subject)
            Assert.Contains("Aufzug Haus 1", m.HtmlBody)
            Assert.Contains("Elektro Haus 2", m.HtmlBody)
            Assert.Contains("@value=3, @info=, @id=2", Statements("UPDATE T_PM_COUNTER").Single())
        End Using
    End Sub

    ' ---- log shipping ----

    <Fact>
    Public Sub LogToMailQueuesTheLogRowsAsZippedExportAndRecordsTheRange()
        Using New AppSettingsScope("SMTPServer", "127.0.0.1", "SMTPPort", "2525")
            Run(New LogToMail With {.EMailFrom = "pm@example.org", .EMailTo = "dataservices@mail.example", .Customer = "KUNDE1"})
        End Using
        Dim zip As String = "LogExport_KUNDE1_100_101_" & Date.Now.ToString("yyyyMMdd")
        Assert.Contains("@subject=" & zip & ", @template=LogToMail.htm", Statements("INSERT INTO T_PM_EMAIL (").Single())
        Assert.Contains("@filename=" & zip & ".zip", Statements("INSERT INTO T_PM_EMAIL_ATTACHMENT").Single())
        Assert.Contains("@msg=Export von 100 bis 101, @context=101", Statements("INSERT INTO T_FM_LOG").Last())
    End Sub

    <Fact>
    Public Sub LogMailToTableUnzipsTheExportMailsUpToTheBulkCopyIntoTheLoggingDatabase()
        Run(New LogMailToTable With {.MailWatchConnectionString = "Server=db;Database=mailwatch", .LoggingConnectionString = "Server=db;Database=logging;User ID=log;Password=pw"})
        Dim err = TestHost.Logged("TORTERIO.PM.Runtime.ClientInterface.PMClient").Single()
        Assert.Contains("SqlBulkCopy.WriteToServer", err.ExceptionObject.StackTrace)
        Assert.Empty(Statements("T_PM_EMAIL_INBOX_HANDLED (EMAIL_ID"))
    End Sub
End Class
