' The incoming mail jobs. QueryPOP3 reads the dovecot mailbox of .ci/setup.d/incoming-mail.sh
' (started here when nothing listens on its port); the others read the inbox tables of their data.
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection

Public Class IncomingMailJobsTests
    ''' <summary>
    ''' The POP3 server's mailbox; new holds unread and cur seen messages.
    ''' </summary>
    Private Const Maildir As String = "/var/tmp/incoming-mail-pop3/Maildir"

    ''' <summary>
    ''' Joins every statement of the run with LF, so one Contains or Matches searches them all.
    ''' </summary>
    Private Shared Function Joined() As String
        Return String.Join(vbLf, TestHost.Statements())
    End Function

    ''' <summary>
    ''' Probes port 1110 with a TCP connect. Only when that fails with SocketException does it run
    ''' the setup script through bash, waiting up to 300000 ms (five minutes), then pauses a second
    ''' before the test connects.
    ''' </summary>
    Private Shared Sub EnsurePop3Server()
        Try
            Using c As New TcpClient("127.0.0.1", 1110)
            End Using
        Catch ex As SocketException
            ' The script is found four parent folders above the test binaries' base directory.
            Dim script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".ci", "setup.d", "incoming-mail.sh"))
            Using p = Process.Start(New ProcessStartInfo("bash", """" & script & """") With {.UseShellExecute = False})
                p.WaitForExit(300000)
            End Using
            Threading.Thread.Sleep(1000)
        End Try
    End Sub

    <Fact>
    Public Sub QueryPOP3RaisesAnswerEventAndDeletesOnlyTheAnswerMail()
        EnsurePop3Server()
        ' Empties both folders so the server holds only the two mails written below.
        For Each f In Directory.GetFiles(Maildir & "/new").Concat(Directory.GetFiles(Maildir & "/cur"))
            File.Delete(f)
        Next
        ' Mail 1 carries the answer in <<...>> and the TORTERIO tag as sender and UID separated by
        ' a colon.
        File.WriteAllText(Maildir & "/new/1.eml", "From: a@example.org" & vbCrLf & "Subject: AW" & vbCrLf & vbCrLf &
                          "<<[x] Auftrag erstellen>>" & vbCrLf & "<TORTERIO>Ticketing:g-71</TORTERIO>" & vbCrLf)
        File.WriteAllText(Maildir & "/new/2.eml", "From: b@example.org" & vbCrLf & "Subject: Info" & vbCrLf & vbCrLf & "<<kein Marker>>" & vbCrLf)
        TestHost.Run(New QueryPOP3(), "basic")
        ' Single: only the mail with the tag raises an event.
        Dim insert = TestHost.Statements().Single(Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EVENT"))
        ' The sender ID is the part before the colon (Ticketing), and the EventUID the part after
        ' it (g-71).
        Assert.Contains("@bereich=Email, @subbereich=Answer, @senderid=Ticketing, @param=", insert)
        Assert.Contains("<Buchungsart>Ticketing</Buchungsart>", insert)
        Assert.Contains("<EventUID>g-71</EventUID>", insert)
        Assert.Contains("<Answer>[x] Auftrag erstellen</Answer>", insert)
        ' Only the answer mail is deleted; the mail without a marker stays on the server.
        Dim left = Directory.GetFiles(Maildir & "/new").Concat(Directory.GetFiles(Maildir & "/cur")).ToList()
        Assert.Single(left)
        Assert.Contains("kein Marker", File.ReadAllText(left(0)))
    End Sub

    Private Shared Function RunAnswer(eventId As String, sender As String) As BaseSequentialWorkflowActivity
        Return TestHost.Run(New CheckEmailAnswer(), "incoming-mail/answers",
                            Sub(root)
                                root.EventId = eventId
                                ' EventParamType names the type the job reads the event parameter
                                ' as.
                                root.EventParamType = "TORTERIO.BLL.EmailAnswer, Stubs"
                                root.Bereich = "Email" : root.SubBereich = "Answer" : root.EventSenderId = sender
                            End Sub)
    End Function

    <Fact>
    Public Sub CheckEmailAnswerPreparesOrderFromTicketReply()
        Dim tag = RunAnswer("A1", "Ticketing").TagData
        Assert.Equal("True", tag("createauftrag"))
        Assert.Equal("32", tag("kategorie"))
        Assert.Equal("Auftragsticket 71", tag("kurztitel"))
        Assert.Equal("Heizung tropft", tag("bemerkung"))
        Assert.Equal("A7", tag("standort"))
        Assert.Equal("71", tag("ticketid"))
        ' beginndatum is today's date followed by a 000000 time.
        Assert.Equal(Now.ToString("yyyyMMdd") & "000000", tag("beginndatum"))
    End Sub

    <Theory>
    <InlineData("A2", "Storno", "DELETE FROM TORTERIO_DOX.OT_TICKETS WHERE ID=@id \| @id=72")>
    <InlineData("A3", "Wartung", "UPDATE TORTERIO_DOX.MT_INSLIST SET INS_STATE=@state.* \| @state=30, .*@chuid=-1, .*@id=501")>
    <InlineData("A4", "Doppelt", Nothing)>
    Public Sub CheckEmailAnswerDeletesInvalidTicketClosesMaintenanceOrSkipsDuplicate(eventId As String, sender As String, expected As String)
        ' All three answers leave createauftrag False; they differ only in their SQL.
        Assert.Equal("False", RunAnswer(eventId, sender).TagData("createauftrag"))
        Dim sql = Joined()
        If expected Is Nothing Then
            ' For the duplicate, no statement keyed on ID or EventId is sent.
            Assert.DoesNotContain("WHERE ID=@id OR EventId=@id", sql)
        Else
            ' expected is a regex: \| matches the literal pipe before the parameters, and .* skips
            ' parameters between the checked ones.
            Assert.Matches(expected, sql)
        End If
    End Sub

    <Fact>
    Public Sub WatchIncomingAufragMailsCreatesOrderFromMailWithCcToMail()
        TestHost.Run(New WatchIncomingAufragMails(), "incoming-mail/orders")
        Dim sql = TestHost.Statements()
        ' Mails 5 and 7 become orders, each with its own number and people; 4 is already handled, 6 has another CC.
        Dim inserts = TestHost.Statements("SQL: INSERT INTO atv_auftrag")
        ' Mails 5 and 7 give two inserts, in mail order.
        Assert.Equal(2, inserts.Count)
        Assert.Contains("@kurztitel=Fenster klemmt, @bemerkung=Raum 2.14, @ausfuehrende=0004711;, @auftraggeber=0001234, @bereich=1, @ispos=0, @statusnum=1", inserts(0))
        Assert.Contains("@CRUID=12", inserts(0))
        Assert.Contains("@kurztitel=Licht defekt, @bemerkung=Flur 3, @ausfuehrende=0004712, @auftraggeber=0002345,", inserts(1))
        Assert.Contains("@CRUID=14", inserts(1))
        ' Order numbers are the year followed by six digits; the second order takes the first
        ' one's number plus one.
        Dim first = CLng(Text.RegularExpressions.Regex.Match(inserts(0), "@auftragsnummer=(" & Now.Year & "\d{6}),").Groups(1).Value)
        Assert.Contains("@auftragsnummer=" & (first + 1) & ",", inserts(1))
        ' The part after "|" is the parameter list, which names each handled mail ID.
        Assert.Equal({"mailid=5", "mailid=7"}, TestHost.Statements("T_PM_EMAIL_INBOX_HANDLED (").Select(Function(s) s.Split("|"c)(1).Trim()))
        ' All orders and handled marks run in one transaction, committed last.
        Assert.Equal("SQL: COMMIT TRANSACTION", sql.Last())
    End Sub

    <Fact>
    Public Sub WatchIncomingMangelEmailCommentsSavesReplyAsFlowComment()
        TestHost.Run(New WatchIncomingMangelEmailComments(), "incoming-mail/comments")
        Dim comments = TestHost.Statements().Where(Function(s) s.StartsWith("SQL: INSERT INTO T_DOC_COMMENT (")).ToList()
        Assert.Equal(2, comments.Count)
        Assert.Contains("@key=M-4711, @type=ToFlow, @posted=03/01/2024 10:00:00, @message=Erledigt, die Tür & das Schloss., @user=12", comments(0))
        ' Each mail gets its own key and attachment; mail 7 is already handled.
        Assert.Contains("@key=M-4712, @type=ToFlow, @posted=03/02/2024 11:00:00, @message=>> Von gast@example.org:" & vbNewLine & "Danke, @user=2", comments(1))
        Dim files = TestHost.Statements("INSERT INTO T_DOC_COMMENT_ATTACHMENT")
        Assert.Equal(2, files.Count)
        Assert.Contains("@key=M-4711, @file=foto.png, @data=System.Byte[], @context=8, @label=Schulz@Example.org", files(0))
        Assert.Contains("@key=M-4712, @file=plan.pdf, @data=System.Byte[], @context=9, @label=gast@example.org", files(1))
        ' Two COMMITs: each mail is saved in its own transaction.
        Assert.Equal(2, TestHost.Statements().Where(Function(s) s = "SQL: COMMIT TRANSACTION").Count())
    End Sub

    <Fact>
    Public Sub WatchIncomingMangelEmailCommentsSkipsMailWithoutCommentIdent()
        TestHost.Run(New WatchIncomingMangelEmailComments(), "incoming-mail/nocomment")
        Assert.DoesNotContain("T_DOC_COMMENT", Joined())
        ' With no comment saved, the transaction ends in ROLLBACK.
        Assert.Contains("SQL: ROLLBACK TRANSACTION", Joined())
        ' mail 8's ident decrypts to another kind of key; mail 9 has no marker, and Base64ToBinary has no row for its empty ident (NULL)
        Assert.Equal(2, TestHost.Logged().Where(Function(e) e.RenderedMessage.Contains("hat aber keinen validen Identcode")).Count())
        ' Neither mail counts as a processing error.
        Assert.DoesNotContain(TestHost.Logged(), Function(e) e.RenderedMessage.Contains("Fehler beim Bearbeiten"))
    End Sub

    <Fact>
    Public Sub ATVMailToAuftragReadsIdentOfUnhandledMailsOnly()
        Dim job As New ATVMailToAuftrag()
        TestHost.Run(job, "incoming-mail/atv")
        ' Without a bad ident the job closes normally and raises no event.
        Assert.Equal(ActivityExecutionStatus.Closed, job.ExecutionStatus)
        Assert.Contains("SQL: SELECT * FROM T_PM_EMAIL_INBOX WHERE ID NOT IN", Joined())
        Assert.DoesNotContain("T_PM_EVENT", Joined())
    End Sub

    <Fact>
    Public Sub ATVMailToAuftragRaisesErrorEventAndFaultsOnBadIdent()
        ' Execute returns Faulting, so the workflow does not run to its end.
        Assert.ThrowsAny(Of InvalidOperationException)(Sub() TestHost.Run(New ATVMailToAuftrag(), "incoming-mail/atvbad",
                                                                          Sub(root)
                                                                              root.EventSenderId = "S1" : root.Bereich = "Mail" : root.SubBereich = "ATV"
                                                                          End Sub))
        ' The error event uses Bereich Error, SubBereich Mail and the root's sender ID S1.
        Assert.Contains(TestHost.Statements(), Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EVENT") AndAlso s.Contains("@bereich=Error, @subbereich=Mail, @senderid=S1"))
    End Sub
End Class
