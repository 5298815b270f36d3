' The outgoing mail jobs, each run through the runtime stand-in on tests/data/outgoing-mail/mail;
' mails sent over SMTP reach an SmtpSink, queued mails show as the statements the data source logged.
Imports System.Collections.Specialized

Public Class OutgoingMailJobsTests
    Private Const Folder As String = "outgoing-mail/mail"

    ''' <summary>
    ''' Sets the event id (default 61) and a Bereich derived from it: Mail for 61, Vertrag for any
    ''' other id. It also sets the sub-area and a TagData collection, a new empty one when none is
    ''' passed, so a job always finds TagData to read and write.
    ''' </summary>
    Private Shared Function Run(activity As Activity, Optional eventId As String = "61", Optional subBereich As String = "Info", Optional tags As NameValueCollection = Nothing) As BaseSequentialWorkflowActivity
        Return TestHost.Run(activity, Folder, Sub(root)
                                                  root.EventId = eventId
                                                  root.Bereich = If(eventId = "61", "Mail", "Vertrag")
                                                  root.SubBereich = subBereich
                                                  root.TagData = If(tags, New NameValueCollection())
                                              End Sub)
    End Function

    ''' <summary>Runs the job after an UPDATE that dates the rows of its time window (@value) for the day of the run.</summary>
    Private Shared Function RunDated(job As Activity, sql As String, value As Object) As BaseSequentialWorkflowActivity
        ' The Dated step is added before the job in the same root, so the UPDATE is in the data
        ' before the job reads it.
        Dim root As New BaseSequentialWorkflowActivity()
        root.Activities.Add(New Dated With {.Sql = sql, .Value = value})
        root.Activities.Add(job)
        Return Run(root)
    End Function

    Private Class Dated
        Inherits Activity
        Public Sql As String, Value As Object
        Protected Overrides Function Execute(context As ActivityExecutionContext) As ActivityExecutionStatus
            Dim ds = CType(context.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService).GetOrCreateDatasource("FM")
            ds.ExcecuteNonQuery(Sql, ds.GetNewParameter("@value", Value))
            Return ActivityExecutionStatus.Closed
        End Function
    End Class

    ''' <summary>The "to" of every mail queued (INSERT INTO T_PM_EMAIL).</summary>
    Private Shared Function QueuedTo() As List(Of String)
        ' Takes the text after "@to=" up to ", @cc=". The to parameter must therefore be followed
        ' directly by cc in the logged insert, and several recipients stay one comma-joined
        ' string.
        Return Statements("INSERT INTO T_PM_EMAIL (").Select(Function(s) s.Substring(s.IndexOf("@to=") + 4).Split({", @cc="}, StringSplitOptions.None)(0)).ToList()
    End Function

    Private Shared Function Param(name As String) As List(Of String)
        ' Matches "@name=" plus the name plus ",", so a name that is a prefix of another is not
        ' picked up. The value is everything after "@value=" to the end of the statement.
        Return Statements("INSERT INTO T_PM_EMAIL_PARAM").Where(Function(s) s.Contains("@name=" & name & ",")).Select(Function(s) s.Substring(s.IndexOf("@value=") + 7)).ToList()
    End Function

    ''' <summary>Sending on, templates from tests/data/outgoing-mail/Template, SMTP to the sink, plus more settings.</summary>
    Private Shared Function Mail(sink As SmtpSink, ParamArray more As String()) As AppSettingsScope
        ' The settings are key/value pairs in sequence. Extra pairs are appended, as in Mail(sink,
        ' "MailToTable", "true").
        Return New AppSettingsScope({"SendMailEnabled", "true", "TemplateFolder", "data/outgoing-mail/Template", "SMTPServer", "127.0.0.1", "SMTPPort", sink.Port.ToString(), "MailFrom", "pm@example.org"}.Concat(more).ToArray())
    End Function

    Private Shared Function Addresses(list As MimeKit.InternetAddressList) As String
        ' Bare addresses joined with ",", without display names, so the checks compare addresses
        ' only.
        Return String.Join(",", list.Mailboxes.Select(Function(m) m.Address))
    End Function

    ' ---- SendMail ----

    <Fact>
    Public Sub SendMailRendersTheTemplateWithTokensAndInlineImageOverSmtp()
        ' The sink and the settings scope are both disposed at the end of the Using block.
        Using sink As New SmtpSink(), settings = Mail(sink)
            ' The same address is given twice. The single To asserted below shows the duplicate is
            ' collapsed.
            Dim job As New SendMail With {.EMailTo = "anna@example.org;anna@example.org", .Subject = "Hallo", .Template = "Info.htm"}
            Dim root = Run(job, tags:=New NameValueCollection From {{"name", "Anna"}, {"text", "Tür <klemmt>"}})
            Assert.True(job.MailSent)
            Assert.Equal("true", root.TagData("MailSent"))
            Dim m As MimeKit.MimeMessage = Assert.Single(sink.Messages)
            Assert.Equal("anna@example.org", Addresses(m.To))
            Assert.Equal("Hallo", m.Subject)
            ' Tag values are HTML-encoded before they are inserted: the umlaut becomes a numeric
            ' entity and the angle brackets become &lt; and &gt;.
            Assert.Contains("Hallo Anna, Meldung 61: T&#252;r &lt;klemmt&gt;", m.HtmlBody)
            ' The image is referenced by cid 1 and must travel as a body part with that content id
            ' and type image/gif.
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
            ' The missing To is logged under the PMClient logger as EMailToEmptyException, yet the
            ' mail still goes out with the CC address as its To.
            Assert.Contains(TestHost.Logged("TORTERIO.PM.Runtime.ClientInterface.PMClient"), Function(e) TypeOf e.ExceptionObject Is EMailToEmptyException)
            Assert.Equal("bernd@example.org", Addresses(Assert.Single(sink.Messages).To))
        End Using
    End Sub

    <Fact>
    Public Sub SendMailWithMailToTableQueuesTheMailAndItsTagData()
        ' With MailToTable the mail is queued in T_PM_EMAIL and nothing reaches the sink.
        Using sink As New SmtpSink(), settings = Mail(sink, "MailToTable", "true")
            Dim job As New SendMail With {.EMailTo = "anna@example.org", .Subject = "Hallo", .Template = "Info.htm"}
            Run(job, tags:=New NameValueCollection From {{"name", "Anna"}})
            Assert.True(job.MailSent)
            Assert.Empty(sink.Messages)
            Assert.Equal({"anna@example.org"}, QueuedTo())
            ' The queued row carries event 61 as both PM event and event, plus the workflow id
            ' from the data.
            Assert.Contains("@pmeventid=61, @eventid=61, @wfid=WF6", Statements("INSERT INTO T_PM_EMAIL (").Single())
            ' Each TagData entry becomes one parameter row, so the name tag comes back with its
            ' value.
            Assert.Equal({"Anna"}, Param("name"))
        End Using
    End Sub

    ' ---- jobs that queue mails ----

    <Fact>
    Public Sub SimpleSendMailQueuesToStaffAndDirectAddressesAndReleasesIt()
        ' PNRsTo is read leniently: the spaces, the non-numeric entry 7a and the trailing comma
        ' are dropped, leaving 1001 and 1002 for the staff lookup. Their addresses come first in
        ' the To, followed by MailTo.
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
        ' 7000001 is resolved to 0001001, while 0001002 stays. With DienstmailsEnabled the offices
        ' and their addresses are filled too, in the same order as the persons.
        Dim job As New EmailBuilder With {.PNRs = "7000001;0001002"}
        Using New AppSettingsScope("DienstmailsEnabled", "true")
            Run(job)
        End Using
        Assert.Equal("0001001;0001002", job.PNRs)
        Assert.Equal("anna@example.org;bernd@example.org", job.Emails)
        Assert.Equal("D1;D2", job.Dienststellen)
        Assert.Equal("technik@example.org;bau@example.org", job.DienstEmails)
        ' Only the entry 7000001 is resolved; 17000001 holds it but is another number.
        job = New EmailBuilder With {.PNRs = "7000001;17000001"}
        ' This run is outside the settings scope. Only the PNRs result is checked.
        Run(job)
        Assert.Equal("0001001;17000001", job.PNRs)
    End Sub

    <Fact>
    Public Sub SendResizeableTableEmailQueuesOneNoticePerChangedPerson()
        ' One mail per changed person, all to the fixed EmailTo. Name, PNR and HID parameters line
        ' up by position in insert order.
        Run(New SendResizeableTableEmail With {.EmailTo = "facility@example.org"})
        Assert.Equal({"facility@example.org", "facility@example.org"}, QueuedTo())
        Assert.Equal({"Anna Muster", "Bernd Berger"}, Param("Name"))
        Assert.Equal({"0001001", "0001002"}, Param("PNR"))
        Assert.Equal({"TISCH-0042", "TISCH-0043"}, Param("HID"))
        Assert.Equal("SQL: COMMIT TRANSACTION", TestHost.Statements().Last())
        ' A row without HID fails after the first mail was queued: the transaction is rolled back.
        Assert.ThrowsAny(Of Exception)(Sub() RunDated(New SendResizeableTableEmail With {.EmailTo = "facility@example.org"}, "UPDATE spHandlePersChanges SET HID = @value WHERE pnr = '0001002'", DBNull.Value))
        Assert.Equal("SQL: ROLLBACK TRANSACTION", TestHost.Statements().Last())
    End Sub

    <Fact>
    Public Sub SendPMDocCheckListQueuesTheChecklistWithTheContractDocumentsAndSetsTheStates()
        Using New AppSettingsScope("MailCC", "kopie@example.org", "MailBCC", "archiv@example.org")
            ' Event 62 with sub-area vertragspruefung. MailCC and MailBCC come from the settings
            ' scope, and the template path names the checklist document.
            Run(New SendPMDocCheckList With {.EmailTo = "vertrag@example.org", .Subject = "Jahrescheckliste", .TemplatePath = "PMDoc_Checklist.dotx"}, "62", "vertragspruefung")
        End Using
        ' orders 18 and 19: one mail each, with its own checklist and contract documents (19's position 22: its own only);
        ' 19's remark ends with its link line
        Assert.Equal({"vertrag@example.org", "vertrag@example.org"}, QueuedTo())
        Assert.Single(Statements("INSERT INTO T_PM_EMAIL (", "@cc=kopie@example.org, @bcc=archiv@example.org,", "@subject=Jahrescheckliste - Vertrag Auftrag ID - 18"))
        Assert.Single(Statements("INSERT INTO T_PM_EMAIL (", "@subject=Jahrescheckliste - Vertrag Auftrag ID - 19"))
        Assert.Equal({"Vertrag Auftrag ID - 18.docx", "Vertrag Auftrag ID - 18__Angebot.pdf", "Vertrag Auftrag ID - 19.docx", "Vertrag Auftrag ID - 19__Wartungsvertrag.pdf", "Vertrag Auftrag ID - 19__Positionsplan.pdf"},
                     Statements("INSERT INTO T_PM_EMAIL_ATTACHMENT").Select(Function(s) s.Split({"@filename="}, StringSplitOptions.None)(1).Split({", @filedata"}, StringSplitOptions.None)(0)))
        ' Both orders are moved to status 230 once their mail is queued.
        Assert.Single(Statements("UPDATE ATV_Auftrag SET", "@StatusNum=230", "@ID=18"))
        Assert.Single(Statements("UPDATE ATV_Auftrag SET", "@StatusNum=230", "@ID=19"))
        ' Auflage 28 has no start date: its contract's GueltigBis is set to NULL.
        Assert.Single(Statements("update T_PM_VERTRAG_AUFTRAG set GueltigBis = @gueltigbis", "@gueltigbis=NULL,"))
    End Sub

    <Fact>
    Public Sub SendPMDocCheckListRemindsEachHandlerOfTheOpenContractsWithTheirLinks()
        ' No EmailTo is set, so the recipients are the handlers themselves, one mail each.
        Run(New SendPMDocCheckList(), "63", "bearbeitererinnerung")
        Assert.Equal({"anna@example.org", "bernd@example.org"}, QueuedTo())
        ' Every handler's text must list WK Nord with a link built from order id 24 and must not
        ' mention WK Sued.
        Assert.All(Param("text"), Sub(t)
                                      Assert.Contains(">WK Nord</td>", t)
                                      Assert.DoesNotContain("WK Sued", t)
                                      Assert.Contains("<a href=""https://portal.example/rkv_view_web#/auftrag/details/?auftragid=24"">Vertrag anzeigen</a>", t)
                                  End Sub)
    End Sub

    <Fact>
    Public Sub SendPMDocCheckListListsTheOpenContractsByTheirHandlersNames()
        ' contracts 24-27: dbo.PnrsToNames answered per row (not its row of Verbinder '/'), the rows in name order
        Run(New SendPMDocCheckList With {.EmailTo = "gbm@example.org"}, "64", "VertragPostGBM")
        Assert.Equal({"gbm@example.org"}, QueuedTo())
        ' The regular expression takes the text of the first cell in each table row. Several
        ' handlers of one contract are joined with ",".
        Dim handlers = Text.RegularExpressions.Regex.Matches(Param("text").Single(), "<tr[^>]*><td[^>]*>([^<]*)</td>").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value)
        Assert.Equal({"Anna Muster,Bernd Berger", "Clara Hofer", "Dieter Lang", "Dieter Lang,Clara Hofer"}, handlers)
    End Sub

    <Fact>
    Public Sub WIEmailGueltigkeitsaenderungMailsEachFdsmItsAffectedElements()
        Dim root = Run(New WI_EmailGueltigkeitsaenderungFDSM())
        ' One mail per affected person, in this order.
        Assert.Equal({"bernd@example.org", "anna@example.org"}, QueuedTo())
        ' Every queued mail carries the same BCC address.
        Assert.All(Statements("INSERT INTO T_PM_EMAIL ("), Sub(s) Assert.Contains("@bcc=facility.mail@agency.example", s))
        ' The obligations table is left in TagData with its dates as day.month.year.
        Assert.Contains("<td>01.01.2024</td><td>31.12.2025</td>", root.TagData("tableverpflichtungen"))
        Dim tables As List(Of String) = Param("tablebetroffen")
        ' Each recipient's table lists only their own affected elements.
        Assert.Contains("<td>AUFZ-1</td><td>Aufzug</td><td>Haus 1</td>", tables(0))
        Assert.DoesNotContain("AUFZ-2", tables(0))
        Assert.Contains("<td>AUFZ-2</td><td>Aufzug</td><td>Haus 2</td>", tables(1))
    End Sub

    <Fact>
    Public Sub SendUmweltRRMailsSendsEachItemsReachedStageOnceWideningTheRecipients()
        Dim root = Run(New SendUmweltRRMails())
        ' item 11: overdue (stage 4) to Bearbeiter, Verantwortlicher, office and administrator;
        ' item 12: stage 4 was mailed before; item 13: reminder (stage 1) to the virtual Bearbeiter's person;
        ' item 14 (due 20191231, text before '2024') is left out.
        Assert.Equal({"anna@example.org,bernd@example.org,technik@example.org,bernd@example.org", "anna@example.org"}, QueuedTo())
        ' Each mail's event id joins item number and stage, as in 11_UwmRR_4. This is how each
        ' item and stage pair is told apart.
        Assert.Equal({"11_UwmRR_4", "13_UwmRR_1"}, Statements("INSERT INTO T_PM_EMAIL (").Select(Function(s) s.Split({"@eventid="}, StringSplitOptions.None)(1).Split(","c)(0)))
        ' An item without an umsetzung text gets an empty parameter value, not a missing row.
        Assert.Equal({"Sammelstelle", ""}, Param("umsetzung"))
        Assert.Equal({"Abfallwirtschaftsgesetz", "Chemikaliengesetz"}, Param("beschreibung"))
        ' The hint text is left in TagData as HTML markup.
        Assert.StartsWith("<B><FONT SIZE=2 FACE=""Arial"">HINWEIS", root.TagData("hinweis"))
    End Sub

    <Fact>
    Public Sub SendUmweltRRMailsLorvemexSendsTheOverdueMailToBearbeiterAndVerantwortlicherOnly()
        Run(New SendUmweltRRMails_LORVEMEX())
        ' The overdue mail goes only to Bearbeiter and Verantwortlicher, without the office and
        ' administrator the other variant adds.
        Assert.Equal({"anna@example.org,bernd@example.org", "anna@example.org"}, QueuedTo())
        ' Completion dates are written with dots, one per queued mail.
        Assert.Equal({"01.01.2024", "01.01.2099"}, Param("erledigungsdt"))
    End Sub

    <Fact>
    Public Sub SendPruefungenMailsEachResponsibleTheDevicesDue()
        ' both inspections fall due within the month: Anna's device to Bernd, Bernd's to Anna
        Dim due As Date = Date.Today.AddDays(7)
        ' INS_DATEMT of all rows is set to seven days after today in its yyyyMMdd000000 form. Both
        ' inspections then fall due within the month whenever the test runs.
        RunDated(New SendPruefungen(), "UPDATE MT_INSLIST SET INS_DATEMT=@value", due.ToString("yyyyMMdd") & "000000")
        Assert.Equal({"bernd@example.org", "anna@example.org"}, QueuedTo())
        Dim tables As List(Of String) = Param("table")
        ' Table rows are joined with vbCrLf, and the due date is shown as dd.MM.yyyy.
        Assert.Contains("<td>Kaffeemaschine, Anna Muster,Nummer: 0042</td>" & vbCrLf & "<td>" & due.ToString("dd.MM.yyyy") & "</td>", tables(0))
        Assert.DoesNotContain("0043", tables(0))
        Assert.Contains("<td>Wasserkocher, Bernd Berger,Nummer: 0043</td>", tables(1))
        ' The instance query binds the assignment uid as @assignid.
        Assert.Contains("@assignid=1a6e0000-0000-4000-8000-0000000000a1", Statements("from torterio_dox.MT_INSLIST").Single())
    End Sub

    <Fact>
    Public Sub SendAenderungsaufforderungMailsTheChangesAndMarksThemProcessed()
        Run(New SendAenderungsaufforderung())
        ' Anna's department change goes to Bernd, Bernd's room change to Anna
        Assert.Equal({"bernd@example.org", "anna@example.org"}, QueuedTo())
        Dim tables As List(Of String) = Param("table")
        ' Each table starts with the change type header and then the device and its new department
        ' or room.
        Assert.Contains("Abteilungswechsel</th></tr><tr>" & vbCrLf & "<td>Kaffeemaschine, Anna Muster,Nummer: 0042</td>" & vbCrLf & "<td>20 - Einkauf</td>", tables(0))
        Assert.DoesNotContain("0043", tables(0))
        Assert.Contains("Raumwechsel</th></tr><tr>" & vbCrLf & "<td>Wasserkocher, Bernd Berger,Nummer: 0043</td>" & vbCrLf & "<td>2.14 - Teekueche</td>", tables(1))
        ' Changes are marked processed by stamping every row whose BEARBDAT is still NULL, and the
        ' run ends with a commit.
        Assert.Single(Statements("UPDATE t_fms_person_changetracking set BEARBDAT = @stamp WHERE BEARBDAT is NULL"))
        Assert.Equal("SQL: COMMIT TRANSACTION", TestHost.Statements().Last())
    End Sub

    <Fact>
    Public Sub CreateAenderungsaufforderungenRaisesAChangeEventPerDeviceThenClosesTheChanges()
        Run(New CreateAenderungsaufforderungen())
        Dim ev As List(Of String) = Statements("INSERT INTO T_PM_EVENT")
        ' One IGP/Change event per changed device. The sender id is the device id, and the second
        ' sender id joins building and device type.
        Assert.Equal(2, ev.Count)
        Assert.Contains("@bereich=IGP, @subbereich=Change, @senderid=PRIVAT-0042, @senderid2=Haus 1 - Kaffeemaschine", ev(0))
        Assert.Contains("@bereich=IGP, @subbereich=Change, @senderid=PRIVAT-0043, @senderid2=Haus 2 - Wasserkocher", ev(1))
        ' After the events are raised, the changes are closed by one BEARBDAT update.
        Assert.Single(Statements("UPDATE t_fms_person_changetracking set BEARBDAT"))
    End Sub

    <Fact>
    Public Sub BSBEigenkontrolleSmsQueuesAShortLinkToTheMobileOfEachRealPerson()
        ' the open self-checks of this year: 7000001 stands for 0001001 (object 300), 7000002 for 0001002 (object 301)
        RunDated(New BSBEigenkontrolleSMS(), "UPDATE fnGetOpenBSEigenkontrollenPersonen SET jahr=@value", Date.Today.Year)
        ' Each SMS goes to the mobile number of the real person behind the virtual number.
        Assert.Equal({"0664111@sms.extern", "0664222@sms.extern"}, QueuedTo())
        Dim links As List(Of String) = Statements("INSERT INTO WebShortLink")
        Assert.Equal(2, links.Count)
        For i = 0 To 1
            ' i runs over 0 and 1, so objects 300 and 301 are expected in insert order.
            Assert.Contains("liegid=100200&jahr=" & Date.Today.Year & "&bstyp=eigen&objid=30" & i, links(i))
            ' The short link's uid is cut from the insert and must end the link in the SMS text,
            ' followed by a new line and the request.
            Dim uid As String = links(i).Split({"@uid="}, StringSplitOptions.None)(1).Split(","c)(0)
            Assert.Equal("https://rkvview.example/RKVViewWeb/SL?l=" & uid & vbNewLine & "Bitte um Durchführung der Eigenkontrolle.", Param("text")(i))
        Next
    End Sub

    ' ---- SendMailFromTable ----

    <Fact>
    Public Sub SendMailFromTableSendsThePendingMailsAndFiltersTheBlockedAddresses()
        Using sink As New SmtpSink(), settings = Mail(sink)
            Run(New SendMailFromTable())
            ' Two messages reach the sink, both for the same recipient and from the MailFrom
            ' setting.
            Assert.Equal({"anna@example.org", "anna@example.org"}, sink.Messages.Select(Function(m) Addresses(m.To)))
            Assert.Equal({"pm@example.org", "pm@example.org"}, sink.Messages.Select(Function(m) Addresses(m.From)))
            Assert.Contains("Hallo #name#, Meldung #eventid#: Aufzug Haus 1", sink.Messages(0).HtmlBody)
            Assert.Contains("Elektro Haus 2", sink.Messages(1).HtmlBody)
            ' The last ", "-separated piece of each SendDate update is its id. Mails 2, 3 and 5
            ' are stamped, including the filtered one.
            Assert.Equal({"@id=2", "@id=3", "@id=5"}, Statements("UPDATE T_PM_EMAIL SET SendDate").Select(Function(s) s.Split({", "}, StringSplitOptions.None).Last()))
            Assert.Contains("@w_id=5", Statements("UPDATE t_pm_email SET errormessage").Single())
        End Using
    End Sub

    <Fact>
    Public Sub SendMailFromTableCombinesTheGroupedMailsPerRecipientOnceTheQueueStaysTheSame()
        ' With CombineMails the grouped mails of one recipient go out as one message.
        Using sink As New SmtpSink(), settings = Mail(sink, "CombineMails", "true")
            Run(New SendMailFromTable())
            Dim m As MimeKit.MimeMessage = Assert.Single(sink.Messages)
            ' The subject carries the count of combined mails, here 2.
            Assert.Equal("Wartung faellig 2 E-Mails zusammengefasst", m.Subject)
            Assert.Contains("Aufzug Haus 1", m.HtmlBody)
            Assert.Contains("Elektro Haus 2", m.HtmlBody)
            ' Bernd's group (mail 3) and his single mail 5 are filtered; nothing is left pending
            Assert.Equal({"@w_id=3", "@w_id=5"}, Statements("UPDATE t_pm_email SET errormessage").Select(Function(s) s.Split({", "}, StringSplitOptions.None).Last()))
            ' Counter row 2 is written with value 0 and an empty info.
            Assert.Contains("@value=0, @info=, @id=2", Statements("UPDATE T_PM_COUNTER").Single())
            ' The first mail's template is missing: nothing is sent, anna's group is marked as failed.
            RunDated(New SendMailFromTable(), "UPDATE T_PM_EMAIL SET Template = @value WHERE ID = 2", "Fehlt.htm")
            Assert.Single(sink.Messages)
            ' FaultDate is set on mails 2 and 3, the whole group.
            Assert.Equal({"@id=2", "@id=3"}, Statements("UPDATE T_PM_EMAIL SET FaultDate").Select(Function(s) s.Split({", "}, StringSplitOptions.None).Last()))
        End Using
    End Sub

    ' ---- log shipping ----

    <Fact>
    Public Sub LogToMailQueuesTheLogRowsAsZippedExportAndRecordsTheRange()
        ' SMTP settings are present but no sink is started. The export is queued, not sent.
        Using New AppSettingsScope("SMTPServer", "127.0.0.1", "SMTPPort", "2525")
            Run(New LogToMail With {.EMailFrom = "pm@example.org", .EMailTo = "dataservices@mail.example", .Customer = "KUNDE1"})
        End Using
        ' row 101, and the two trace rows the run writes first (102, 103); rows 90 and 100 were in the last export (100)
        Dim zip As String = "LogExport_KUNDE1_101_103_" & Date.Now.ToString("yyyyMMdd")
        Assert.Contains("@subject=" & zip & ", @template=LogToMail.htm", Statements("INSERT INTO T_PM_EMAIL (").Single())
        Assert.Contains("@filename=" & zip & ".zip", Statements("INSERT INTO T_PM_EMAIL_ATTACHMENT").Single())
        Assert.Contains("@msg=Export von 101 bis 103, @context=103", Statements("INSERT INTO T_FM_LOG").Last())
        ' three rows per mail: 101 to 103, then the first mail's "Export von" row (104)
        Run(New LogToMail With {.EMailTo = "dataservices@mail.example", .Customer = "KUNDE1", .RowsPerMail = 3})
        Assert.Equal({"@msg=Export von 101 bis 103, @context=103", "@msg=Export von 104 bis 104, @context=104"},
                     Statements("INSERT INTO T_FM_LOG", "Export von").Select(Function(s) s.Substring(s.IndexOf("@msg="), s.IndexOf(", @text=") - s.IndexOf("@msg="))))
        ' the first run: no earlier "Export von" row, nothing is exported
        RunDated(New LogToMail With {.EMailTo = "dataservices@mail.example", .Customer = "KUNDE1"}, "DELETE FROM T_FM_LOG WHERE ID=@value", 100)
        Assert.Empty(QueuedTo())
    End Sub

    <Fact>
    Public Sub LogMailToTableCopiesTheExportedRowsIntoTheLoggingDatabaseThenMarksTheMailHandled()
        ' Two connection strings: the job reads exported mails through the first and writes log
        ' rows through the second.
        Run(New LogMailToTable With {.MailWatchConnectionString = "Server=db;Database=mailwatch", .LoggingConnectionString = "Server=db;Database=logging;User ID=log;Password=pw"})
        Assert.Equal({"@ID=100, @APP_NAME=PM, @SUBAPP_NAME=LogToMail, @MSG=Export von 1 bis 100, @Customer=KUNDE1", "@ID=101, @APP_NAME=PM, @SUBAPP_NAME=Wartung, @MSG=Wartung angelegt, @Customer=KUNDE1"},
                     Statements("SQL: INSERT INTO T_FM_LOG ").Select(Function(s) s.Substring(s.IndexOf(" | ") + 3)))
        ' The handled mail is recorded once, with the database's GETDATE() as the handled date.
        Assert.Equal({"SQL: INSERT INTO T_PM_EMAIL_INBOX_HANDLED (EMAIL_ID,HANDLED_DATE) VALUES (1, GETDATE())"}, Statements("T_PM_EMAIL_INBOX_HANDLED (EMAIL_ID"))
        ' No entries at all may be logged under the PMClient logger for this run.
        Assert.Empty(TestHost.Logged("TORTERIO.PM.Runtime.ClientInterface.PMClient"))
    End Sub
End Class
