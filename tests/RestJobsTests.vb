' The REST and HTTP jobs, each run through the runtime stand-in against the stand-in
' server (stubs/RestServer) on a free port of 127.0.0.1; the helpdesk job reaches it as its https proxy.
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class RestJobsTests
    ''' <summary>
    ''' A single server is shared by all tests and started on port 0, so the system picks a free
    ''' port. Shared fields initialise in declaration order, so Base, which reads m_Server.Port,
    ''' must stay below m_Server.
    ''' </summary>
    Private Shared ReadOnly m_Server As RestServer = RestServer.Start(0)
    Private Shared ReadOnly Base As String = "http://127.0.0.1:" & m_Server.Port

    ''' <summary>
    ''' xUnit creates a new instance for each test, so this constructor drains the requests that
    ''' earlier tests left on the shared server, and each test sees only its own.
    ''' </summary>
    Public Sub New()
        m_Server.TakeRequests()
    End Sub

    ''' <summary>Runs the job with the stand-in server as https proxy (https_proxy, as README) and
    ''' its test CA as a trust anchor of Mono's TLS (README: XDG_CONFIG_HOME, which Mono reads once per
    ''' process); returns what the server got.</summary>
    Private Function ThroughProxy(run As Action) As List(Of RecordedRequest)
        ' Walks up four folders from the test output directory to the certificate under stubs; the
        ' file name is used as it stands.
        Dim ca As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "RestServer", "trust", ".mono", "new-certs", "Trust", "9bb49e87.0")
        ' Mono's TLS settings type is loaded by reflection. The True argument makes GetType throw
        ' when the type is absent, so the test fails at once instead of running without the trust
        ' anchor.
        Dim tls As Type = Type.GetType("Mono.Security.Interface.MonoTlsSettings, Mono.Security, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756", True)
        Dim settings As Object = tls.GetProperty("DefaultSettings").GetValue(Nothing)
        ' The previous proxy value, possibly Nothing, is kept so the Finally block can restore it.
        Dim proxy As String = Environment.GetEnvironmentVariable("https_proxy")
        Environment.SetEnvironmentVariable("https_proxy", Base)
        ' The test CA becomes the only trust anchor of the default settings, and only for the
        ' duration of the run.
        tls.GetProperty("TrustAnchors").SetValue(settings, New X509CertificateCollection({New X509Certificate2(ca)}))
        Try
            run()
        Finally
            Environment.SetEnvironmentVariable("https_proxy", proxy)
            tls.GetProperty("TrustAnchors").SetValue(settings, Nothing)
        End Try
        ' Collects what the server recorded during run; the caller checks paths, hosts, headers
        ' and statuses from this list.
        Return m_Server.TakeRequests()
    End Function

    <Fact>
    Public Sub TableToRestPostsTheRowsInBatchesWithThePasswordAsStored()
        Dim job As New TableToREST With {.EndpointURL = Base & "/t2r", .EndpointTable = "T_Export_Raeume", .UserName = "svc", .Password = "geheim", .LogResult = True}
        ' BatchSize is shared by every caller. With 2, the rows go out two per request: the first
        ' request holds R002 and the second carries R003 alone, hence two requests.
        TORTERIO.BLL.API.APIRequestHelper.BatchSize = 2
        Try
            TestHost.Run(job, "rest/rest")
        Finally
            ' Restored in Finally so a failing run can't leave later tests with a batch size of
            ' two.
            TORTERIO.BLL.API.APIRequestHelper.BatchSize = 100
        End Try
        Dim sent = m_Server.TakeRequests()
        Assert.Equal(2, sent.Count)
        Assert.Contains("""RaumNr"":""R002""", sent(0).Text)
        Assert.Equal("[{""RaumNr"":""R003"",""Flaeche"":""12""}]", sent(1).Text)
        ' After the run the job's Password differs from the value it was given. The Authorization
        ' header below is built from that kept value, "svc:" plus Password in UTF-8 and Base64,
        ' not from "geheim".
        Assert.NotEqual("geheim", job.Password)
        Assert.Equal("Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("svc:" & job.Password)), sent(0).Headers("Authorization"))
        ' One log insert is expected for each batch request, two in all.
        Assert.Equal(2, Statements("INSERT INTO di.API_out_batch_request_log").Count)
        ' The commit must be the very last statement, after the requests and their log rows.
        Assert.Equal("SQL: COMMIT TRANSACTION", TestHost.Statements().Last())
    End Sub

    <Fact>
    Public Sub TableToRestRollsBackAndRethrowsWhenTheEndpointRefuses()
        ' The job is given no credentials, the server answers 401, and the job throws; ThrowsAny
        ' accepts any exception type.
        Assert.ThrowsAny(Of Exception)(Sub() TestHost.Run(New TableToREST With {.EndpointURL = Base & "/issues.json", .EndpointTable = "T_Export_Raeume"}, "rest/rest"))
        Assert.Equal(401, m_Server.TakeRequests().Single().Status)
        ' The refusal must undo the transaction: a rollback is present and no commit at all.
        Assert.Contains("SQL: ROLLBACK TRANSACTION", TestHost.Statements())
        Assert.DoesNotContain("SQL: COMMIT TRANSACTION", TestHost.Statements())
    End Sub

    <Fact>
    Public Sub ViewToRestLogsNewKeysAndSendsTheLoggedRowsByMethod()
        TestHost.Run(New ViewToREST With {.EndpointURL = Base & "/v2r", .EndpointView = "V_Export_Auftraege"}, "rest/rest")
        ' The log entries of this logger are read in order: first the bulk write's row count, then
        ' the row of the newly logged key with its method.
        Dim bulk = TestHost.Logged("TORTERIO.BLL.FMCommon").Select(Function(e) e.RenderedMessage).ToList()
        Assert.Equal("BULK INSERT DI.API_out_views_log: 1 row(s)", bulk(0))
        Assert.Contains("API_origin_view_key=A-102, API_method=POST", bulk(1))
        Dim sent = m_Server.TakeRequests()
        ' The sequence comparison is order-sensitive, so POST must be sent before PUT.
        Assert.Equal({"POST", "PUT"}, sent.Select(Function(r) r.Method))
        Assert.Contains("""A-100""", sent(0).Text)
        Assert.Contains("""A-102""", sent(0).Text) ' logged by the bulk write, committed, then sent
        Assert.Contains("""A-101""", sent(1).Text)
        ' The predicate overload passes if at least one of the update statements ends with this
        ' key parameter.
        Assert.Contains(Statements("UPDATE DI.API_out_views_log SET API_batch_request_UID"), Function(s) s.EndsWith("@k0=5d0c7a52-1b7e-4a39-9d4e-1f0a2b3c4d02"))
    End Sub

    <Fact>
    Public Sub JsonToTableWritesEachObjectTheEndpointGivesIntoTheTable()
        Using client As New HttpClient()
            ' Seeds the server's /j2t endpoint with the JSON the job later fetches; .Result blocks
            ' until the call completes, and EnsureSuccessStatusCode throws on a non-success
            ' status.
            client.PostAsync(Base & "/j2t", New StringContent("[{""Nr"":""R9"",""Flaeche"":7.5},{""Nr"":""R10"",""Flaeche"":null}]")).Result.EnsureSuccessStatusCode()
        End Using
        ' Drains the seeding POST so that the final check sees only the job's own request.
        m_Server.TakeRequests()
        TestHost.Run(New JsonToTable With {.EndpointURL = Base & "/j2t", .EndpointTable = "T_Import"}, "rest/rest")
        ' A JSON null must reach the insert as a NULL parameter, and the number 7.5 is rendered as
        ' 7.5.
        Assert.Equal({"SQL: INSERT INTO T_Import (Nr, Flaeche) VALUES (@Nr, @Flaeche) | @Nr=R9, @Flaeche=7.5",
                      "SQL: INSERT INTO T_Import (Nr, Flaeche) VALUES (@Nr, @Flaeche) | @Nr=R10, @Flaeche=NULL"}, Statements("INSERT INTO T_Import"))
        Assert.Equal("GET", m_Server.TakeRequests().Single().Method)
    End Sub

    <Fact>
    Public Sub SendPostRequestUploadsTheDocumentsAndCreatesTheHelpdeskTicket()
        Dim sent = ThroughProxy(Sub() TestHost.Run(New SendPostRequest_MP2 With {.AuftragsId = "31", .APIKey = "k-123"}, "rest/mp2"))
        Assert.Equal({"/uploads.xml", "/uploads.xml", "/helpdesk/create_ticket.json"}, sent.Select(Function(r) r.Path))
        ' Joining host, API key header and status with "|" lets a single comparison check all
        ' three values for every request.
        Assert.All(sent, Sub(r) Assert.Equal("tickets.example|k-123|201", r.Host & "|" & r.Headers("X-Redmine-API-Key") & "|" & r.Status))
        ' The file name travels in the query and the description in the body of the first upload.
        Assert.Equal("Heizkoerper.jpg|Foto Heizkörper", sent(0).Query("filename") & "|" & sent(0).Text)
        Assert.Contains("""project_id"":324", sent(2).Text)
        Assert.Contains("""filename"":""Grundriss.pdf"",""description"":""Aus RKV-View importiertes Dokument"",""content_type"":""pdf""", sent(2).Text)
        Assert.Contains("""contact"":{""email"":""eva.berger@example.org""", sent(2).Text)
        Assert.StartsWith("SQL: UPDATE WEITERLEITEN_MP2 SET SendDate=@SendDate WHERE AuftragSenderID=@w_AuftragSenderID", Statements("WEITERLEITEN_MP2").Single())
    End Sub

    <Fact>
    Public Sub SendPostRequestWithoutReporterPostsAnIssueAndRecordsTheRefusals()
        ' With an empty API key the server refuses both the upload and the issue with 401.
        Dim sent = ThroughProxy(Sub() TestHost.Run(New SendPostRequest_MP2 With {.AuftragsId = "32", .APIKey = ""}, "rest/mp2issue"))
        Assert.Equal({"/uploads.xml|401", "/issues.json|401"}, sent.Select(Function(r) r.Path & "|" & r.Status))
        Assert.Contains("{""issue"":{""project_id"":325", sent(1).Text)
        ' The error updates follow the order of the calls: the upload failure first, then the
        ' ticket failure.
        Dim errors = Statements("UPDATE WEITERLEITEN_MP2 SET hasError")
        Assert.Contains("@Errormessage=Dokumente konnten nicht gespeichert werden, Error: 401", errors(0))
        Assert.Contains("@Errormessage=Ticket konnte nicht erstellt werden, Error: 401", errors(1))
    End Sub

    <Fact>
    Public Sub ReadTeslaMileageStoresTheOdometerInKilometresAndSkipsCarsWithoutHid()
        ' The fixture holds loopback URLs whose port differs from this run's port, so every such
        ' URL in the file is rewritten to Base before the job reads it. The file is changed on
        ' disk.
        Dim data As String = Path.Combine(TestHost.DataPath("rest/tesla"), "db", "fm.xml")
        File.WriteAllText(data, Text.RegularExpressions.Regex.Replace(File.ReadAllText(data), "http://127\.0\.0\.1:\d+", Base))
        TestHost.Run(New ReadTeslaMileage(), "rest/tesla")
        ' A token request comes before each vehicle call, once before wake_up and once before
        ' vehicle_data.
        Assert.Equal({"/oauth2/v3/token", "/api/1/vehicles/9112500/wake_up", "/oauth2/v3/token", "/api/1/vehicles/9112500/vehicle_data"}, m_Server.TakeRequests().Select(Function(r) r.Path))
        Assert.Contains(Statements("INSERT INTO ADE_NODES"), Function(s) s.Contains("@name=DOX_COLUMVALUE_Kilometer_FZG-7"))
        Assert.Contains(Statements("INSERT INTO ADE_VALUES"), Function(s) s.Contains("@value=18105.12"))
        ' The car without an HID is logged and produces no value row.
        Assert.Contains(TestHost.Logged(), Function(e) e.RenderedMessage = "ReadTeslaMileage: 9100001 has no HID")
    End Sub

    <Fact>
    Public Sub GetRueckmeldungenAcceptsThenAppliesTheAnswerOfOpenMails()
        ' Both URLs carry the @answerid placeholder, which the job has to replace with the
        ' answer's id.
        TestHost.Run(New ATV_GetRueckmeldungen With {.Url = Base & "/Ticketing/GetAuftragsRueckmeldung?atvuid=@answerid", .AcceptUrl = Base & "/Ticketing/AcceptAuftrag?atvuid=@answerid",
                                                     .AuftragStatus = 50, .AuftragAcceptedStatus = 40}, "rest/atv")
        ' Each request is reduced to its last path segment plus its atvuid with the known answer
        ' id removed. A correct substitution therefore leaves the bare segment, for example
        ' "AcceptAuftrag", and the accept call must come first.
        Assert.Equal({"AcceptAuftrag", "GetAuftragsRueckmeldung"}, m_Server.TakeRequests().Select(Function(r) r.Path.Split("/"c).Last() & r.Query("atvuid").Replace("0b7e4f1c-2d3a-4c5b-8e9f-a1b2c3d4e5f6", "")))
        Dim orders = Statements("UPDATE ATV_Auftrag")
        ' The order updates run in sequence: the accepted status 40, then the done status 50, then
        ' the costs.
        Assert.Contains("@StatusNum=40, @StatusBem=Angenommen", orders(0))
        Assert.Contains("@StatusNum=50, @StatusBem=Erledigt", orders(1))
        Assert.Contains("@Kosten=183, @IAntrag=True", orders(2))
        ' 219.6 is 1.2 times the net 183, just as 300 is 1.2 times 250 in the next test.
        Assert.Contains("@nr=RE-0B7E4F1C, @netto=183, @brutto=219.6", Statements("INSERT INTO T_RV_Rechnungen").Single())
        ' Position 8 is linked to invoice 13, the same id under which the second document is
        ' filed.
        Assert.Contains("SQL: insert into ATV_Pos_Rechnung(posid,Rechnungsid) values (8,13)", TestHost.Statements())
        ' The answer's invoice document is stored under the order and, as the new invoice's document, copied under the invoice.
        Dim docs = Statements("INSERT INTO ixDoc")
        Assert.Contains("@ID=901, @Name=Rechnung_RE-0B7E4F1C.pdf, @Label=Rechnung RE-0B7E4F1C, @Ext=pdf, @RKVID=2024000007, @KeyType=AuftragsNr, @Category=2001", docs(0))
        Assert.Contains("@ID=902, @Name=Rechnung_RE-0B7E4F1C.pdf, @Label=Rechnung RE-0B7E4F1C, @Ext=pdf, @RKVID=13, @KeyType=AuftragsNr, @Category=2060", docs(1))
        ' Single requires exactly one mail to be marked as answered.
        Assert.Single(Statements("UPDATE ATV_MailSend SET IsAnswered"))
    End Sub

    <Fact>
    Public Sub RueckmeldungAppliesTheTicketsFeedbackAndCopiesTheInvoiceDocument()
        TestHost.Run(New ATV_Rueckmeldung With {.TicketID = "55", .AuftragStatus = 50}, "rest/atv")
        ' The expected date text depends on how the host renders DateTime parameters.
        Assert.Contains("@TechBemerkung=Pumpe getauscht, @Erledigungsdatum=03/12/2024 14:30:00", Statements("UPDATE ATV_Auftrag")(0))
        Assert.Contains("@nr=RE-4711, @netto=250, @brutto=300", Statements("INSERT INTO T_RV_Rechnungen").Single())
        ' Unlike the previous test, the copied document here is stored with KeyType None.
        Assert.Contains("@Label=Rechnung RE-4711, @Ext=pdf, @RKVID=13, @KeyType=None, @Category=2060, @Word=10", Statements("INSERT INTO ixDoc").Single())
    End Sub

    <Fact>
    Public Sub ExportInventarPostsTheHeaderWithItsItemsAndMarksThemProcessed()
        TestHost.Run(New ExportInventar With {.EndPoint = Base & "/sap/zalbevex", .Username = "rfc_inv", .Password = "pw"}, "rest/inventar")
        ' Each header goes with its own items.
        Dim sent = m_Server.TakeRequests()
        ' One request goes out per header, carrying that header's own items.
        Assert.Equal(2, sent.Count)
        Assert.Contains("<PHYSINVENTORY>100000042</PHYSINVENTORY>", sent(0).Text)
        Assert.Contains("<MATERIAL>MAT-5000</MATERIAL>", sent(1).Text)
        Dim logs = Statements("INSERT INTO di.API_out_batch_request_log")
        ' The log text counts the items of each header, two and one, matching the two item updates
        ' below.
        Assert.Contains("Inventurbeleg 100000042/2024: 2 Positionen übernommen", logs(0))
        Assert.Contains("Inventurbeleg 100000043/2024: 1 Positionen übernommen", logs(1))
        Dim items = Statements("update di.API_out_zerf_alsavex_items")
        ' The item UIDs of each header are updated together in one IN list.
        Assert.Contains("('c0ffee00-0000-4000-8000-000000000101','c0ffee00-0000-4000-8000-000000000102')", items(0))
        Assert.Contains("('c0ffee00-0000-4000-8000-000000000201')", items(1))
        ' The second header update is keyed by the second header's UID.
        Assert.EndsWith("@w_API_UID=c0ffee00-0000-4000-8000-000000000002", Statements("UPDATE di.API_out_zerf_alsavex_header")(1))
    End Sub

    <Fact>
    Public Sub ExportInventarWithoutEndpointMarksTheItemsWithTheReason()
        ' No EndPoint is set, so nothing may reach the server.
        TestHost.Run(New ExportInventar(), "rest/inventar")
        Assert.Empty(m_Server.TakeRequests())
        ' Every log row must carry the reason that nothing was sent.
        Assert.All(Statements("INSERT INTO di.API_out_batch_request_log"), Sub(l) Assert.Contains("@API_response=Kein Endpunkt eingetragen. Wurde nicht gesendet.", l))
        ' The items are still marked, once per header.
        Assert.Equal(2, Statements("update di.API_out_zerf_alsavex_items").Count)
    End Sub

    <Fact>
    Public Sub ExportInventarLeavesTheItemsUnprocessedWhenTheEndpointCannotBeReached()
        ' Port 1 on loopback makes the connection fail, and then no log row, item update or header
        ' update may be written.
        TestHost.Run(New ExportInventar With {.EndPoint = "http://127.0.0.1:1/sap/zalbevex", .Username = "rfc_inv", .Password = "pw"}, "rest/inventar")
        Assert.Empty(Statements("INSERT INTO di.API_out_batch_request_log"))
        Assert.Empty(Statements("update di.API_out_zerf_alsavex_items"))
        Assert.Empty(Statements("UPDATE di.API_out_zerf_alsavex_header"))
    End Sub

    <Fact>
    Public Sub ExportInventurSendsPlannedElementsLongAndOthersShort()
        TestHost.Run(New ExportInventur With {.LangEndpoint = Base & "/sap/chg01", .KurzEndpoint = Base & "/sap/chg02", .Username = "rfc_inv", .Password = "pw"}, "rest/inventur")
        Dim sent = m_Server.TakeRequests()
        ' The first request goes to the long endpoint and the second to the short one.
        Assert.Equal({"/sap/chg01", "/sap/chg02"}, sent.Select(Function(r) r.Path))
        For Each part In {"Z_ELIN_ANLAGE_CHG01", "<ZZIDE>4711</ZZIDE>", "<ASSET>100000001234</ASSET>", "<SUBNUMBER>0001</SUBNUMBER>", "<ZBARCODE>BC-1001</ZBARCODE>", "<ZBARCODEX>X</ZBARCODEX>", "<KOSTL>0000004711</KOSTL>", "<LOCATION>AMTN 1.001</LOCATION>", "<USER_CHG>JHUBER</USER_CHG>"}
            Assert.Contains(part, sent(0).Text)
        Next
        ' Each element sends its own data; the inventory in state 10 is not sent.
        For Each part In {"<ZBARCODE>BC-2002</ZBARCODE>", "<LOCATION>AMTN 2.015</LOCATION>", "<INVENTORYDATE>2024-03-06</INVENTORYDATE>", "<USER_CHG>MGRUBER</USER_CHG>"}
            Assert.Contains(part, sent(1).Text)
        Next
        ' The short format leaves out ZBARCODEX and KOSTL, which the long format sends.
        Assert.DoesNotContain("ZBARCODEX", sent(1).Text)
        Assert.DoesNotContain("KOSTL", sent(1).Text)
        Dim elements = Statements("UPDATE TORTERIO_DOX.PIDX_INVENTORY_Elements")
        Assert.Contains("Anlage 100000001234-0001 geändert", elements(0))
        Assert.Contains("Inventar BC-2002 erfasst", elements(1))
        ' The header comment is updated exactly once, marking the inventory as sent.
        Assert.Contains("@COMMENT=Inventur Amtshaus (gesendet ", Statements("UPDATE TORTERIO_DOX.PIDX_INVENTORY_HEADER").Single())
    End Sub
End Class
