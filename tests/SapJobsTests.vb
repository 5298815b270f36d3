' The SAP SOAP jobs, against the SapSoapServer stand-in on 127.0.0.1 (started here), and
' the SAP staging imports, each run through the runtime stand-in on a data folder of tests/data/sap.
Public Class SapJobsTests
    Private Shared ReadOnly Port As Integer = FreePort()
    Private Shared ReadOnly Url As String = "http://127.0.0.1:" & Port & "/sap/bc/srt/rfc/sap/zpm_rkv_ws"
    Private Const RG1 As String = "a1000000-0000-4000-8000-000000000001"
    Private Const M1 As String = "d1000000-0000-4000-8000-000000000001"
    Private Const M2 As String = "d1000000-0000-4000-8000-000000000002"
    Private Shared ReadOnly Sap As SapSoapServer = SapSoapServer.Start(Port)

    ''' <summary>
    ''' Gets a free port by letting the OS choose one: it binds a listener on loopback port 0, reads
    ''' the port it was given, and stops the listener so SapSoapServer.Start can bind that port.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    Private Function Run(activity As Activity, folder As String, Optional statusFile As String = Nothing, Optional login As String = "rkv:geheim") As List(Of String)
        Sap.Reset(If(statusFile Is Nothing, Nothing, IO.Path.Combine(TestHost.DataPath("sap/" & folder), statusFile)))
        ' The default login "rkv:geheim" joins the user and password the tests give the jobs. The
        ' refused-login test keeps this default but gives the job the password "falsch".
        Sap.Credentials = login
        TestHost.Run(activity, "sap/" & folder, Sub(root)
                                                      ' Sender id "7" is what the export asserts as
                                                      ' @cruid=7.
                                                      root.EventSenderId = "7" : root.EventId = "EV_42" : root.Bereich = "IT" : root.SubBereich = "Import"
                                                      ' The event parameter is the defect id M1 as a
                                                      ' serialized string; the export asserts it as
                                                      ' @maengel.
                                                      root.EventParamType = "System.String" : root.EventParamNative = "<string>" & M1 & "</string>"
                                                  End Sub)
        ' TestHost.Run clears the log before each run and no fragments are passed here, so the
        ' list holds this run's statements only, in logged order.
        Return TestHost.Statements()
    End Function

    ''' <summary>
    ''' Counts the statements that contain every part. With no parts, All is True, so every
    ''' statement counts. Because all parts must appear, extra fragments narrow the match to one
    ''' row's values.
    ''' </summary>
    Private Shared Function Count(statements As List(Of String), ParamArray parts As String()) As Integer
        Return statements.Where(Function(s) parts.All(Function(p) s.Contains(p))).Count()
    End Function

    <Fact>
    Public Sub ExportPinsFilesNotificationsAndWritesThemIntoTheOrders()
        Dim s = Run(New GALROFEN_ExportPins With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "geheim"}, "export")
        ' The recorded SOAP calls, each with its operation, user and request XML.
        Dim calls = Sap.TakeCalls()
        ' Exactly one operation, so both pins of the round go in a single PinsCreate request
        ' rather than one call per pin.
        Assert.Equal({"ZpmRkvWsPinsCreate"}, calls.Select(Function(c) c.Operation))
        Assert.Equal("rkv", calls(0).User)
        ' The round id is read from the IsRundgang element of the request body.
        Assert.Equal(RG1, calls(0).Request.Element("IsRundgang").Element("Rgid").Value)
        ' Pin texts are compared in order, so the request keeps the order of the pin rows.
        Assert.Equal({"Riss im Putz, Treppenhaus Os", "Tuer klemmt"}, calls(0).Request.Descendants("Pintext").Select(Function(e) e.Value))
        ' the pin rows hold the ids in capitals: the link lowercases them and makes each "//" "/"
        Assert.Equal("https:/rkvview.example/PlanView?project=b1000000-0000-4000-8000-000000000001&selectId=c1000000-0000-4000-8000-000000000002", calls(0).Request.Descendants("Deeplink").Last().Value)
        Assert.Equal("mmuster", calls(0).Request.Element("IsRundgang").Element("Aduser").Value)
        ' The stored procedure runs once, with the defect from the event parameter and sender 7 as
        ' creating user.
        Assert.Equal(1, Count(s, "EXEC [di].[spAPI_Export_PinRundgang]", "@maengel=" & M1, "@cruid=7"))
        ' One response row per pin sent (two Pintext elements above), each with status 10.
        Assert.Equal(2, Count(s, "INSERT INTO di.API_Response_EtZpmRkvIf01", "@Pinstat=10"))
        ' Each order number is paired with its own order id; the trailing parameters keep one
        ' order's values from matching the other.
        Assert.Equal(1, Count(s, "UPDATE atv_auftrag", "@nummerintern=000300000001", "@w_id=200"))
        Assert.Equal(1, Count(s, "UPDATE atv_auftrag", "@nummerintern=000300000002", "@w_id=201"))
        ' The count is exact, so one comment more or fewer with this success text fails the test.
        Assert.Equal(4, Count(s, "INSERT INTO T_DOC_COMMENT", "Rundgang 'Begehung Haus A' gesendet. Nachricht: 'Erfolgreich'"))
        Assert.Equal(1, Count(s, "update di.API_Export_PinRundgang set export_dat"))
        ' Nothing may be logged after the commit, and a run that rolls back fails here.
        Assert.EndsWith("COMMIT TRANSACTION", s.Last())
    End Sub

    <Fact>
    Public Sub ExportPinsSendsADefectWithoutOrderAndStillWritesTheOtherOrders()
        Dim s = Run(New GALROFEN_ExportPins With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "geheim"}, "exportnoorder")
        ' Defect ...03 has no order: it goes with an empty Pin, SAP answers it with an error row (99), and no order is updated for it.
        Assert.Equal({"A-200", "A-201", ""}, Sap.TakeCalls().Single().Request.Descendants("Pin").Select(Function(e) e.Value))
        Assert.Equal(1, Count(s, "INSERT INTO di.API_Response_EtZpmRkvIf01", "@Pinstat=99"))
        Assert.Equal(1, Count(s, "UPDATE atv_auftrag", "@nummerintern=000300000001", "@w_id=200"))
        Assert.Equal(1, Count(s, "UPDATE atv_auftrag", "@nummerintern=000300000002", "@w_id=201"))
        ' Exactly two order updates in total, so a stray update for the third defect would fail.
        Assert.Equal(2, Count(s, "UPDATE atv_auftrag"))
        Assert.EndsWith("COMMIT TRANSACTION", s.Last())
    End Sub

    <Fact>
    Public Sub ExportPinsSapAnpassungenSendsTransferTypeAndPriority()
        ' Same export data folder as the plain export; only this variant's TransferType "BAU" is
        ' added.
        Dim s = Run(New GALROFEN_ExportPins_SAP_Anpassungen With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "geheim", .TransferType = "BAU"}, "export")
        Dim request = Sap.TakeCalls().Single().Request
        ' The transfer type travels in the round header under TRANSFER_TYPE.
        Assert.Equal("BAU", request.Element("IsRundgang").Element("TRANSFER_TYPE").Value)
        ' One priority per pin, in pin order.
        Assert.Equal({"hoch", "normal"}, request.Descendants("Priority").Select(Function(e) e.Value))
        ' The fragment is matched as written, including the doubled @, so the procedure must log
        ' the parameter under exactly that name.
        Assert.Equal(1, Count(s, "EXEC [di].[spAPI_Export_PinRundgang]", "@@transferType=BAU"))
        ' The defect select of this variant also reads drin.VALUE_STR as Dringlichkeit, which is
        ' where the pin priorities come from.
        Assert.Equal(1, Count(s, "SQL: Select m.MANGEL_UID", ",drin.VALUE_STR Dringlichkeit from"))
        ' The prefix "0003000000" matches both order numbers, 000300000001 and 000300000002.
        Assert.Equal(2, Count(s, "UPDATE atv_auftrag", "@nummerintern=0003000000"))
        Assert.EndsWith("COMMIT TRANSACTION", s.Last())
    End Sub

    <Fact>
    Public Sub ExportPinsTestSystemStoresSapErrorsAndCommentsThemOnEveryPin()
        Dim s = Run(New GALROFEN_ExportPins_TestSystem With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "geheim"}, "exporterror")
        ' SAP's error row is stored with type E and the full message, including the "Pin <id>: "
        ' prefix.
        Assert.Equal(1, Count(s, "INSERT INTO di.API_Response_EtReturn", "@Type=E", "@Message=Pin " & M2 & ": Kurztext fehlt"))
        ' The full message, prefix included, appears in exactly two document comments.
        Assert.Equal(2, Count(s, "INSERT INTO T_DOC_COMMENT", "Nachricht: 'Pin " & M2 & ": Kurztext fehlt'"))
        ' On the pin named in the message, the comment carries only the text after the "Pin <id>:
        ' " prefix.
        Assert.Equal(1, Count(s, "INSERT INTO T_DOC_COMMENT", "@key=" & M2, "Nachricht: 'Kurztext fehlt'"))
        ' An error for one pin still lets the other order be written and the run commit.
        Assert.Equal(1, Count(s, "UPDATE atv_auftrag", "@nummerintern=000300000001", "@w_id=200"))
        Assert.EndsWith("COMMIT TRANSACTION", s.Last())
    End Sub

    <Fact>
    Public Sub ExportPinsRollsBackAndRaisesAnErrorEventWhenSapRefusesTheLogin()
        Dim s = Run(New GALROFEN_ExportPins With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "falsch"}, "export")
        ' Neither orders nor the export date are written when the call fails.
        Assert.Equal(0, Count(s, "UPDATE atv_auftrag"))
        Assert.Equal(0, Count(s, "export_dat"))
        Assert.Equal(1, Count(s, "ROLLBACK TRANSACTION"))
        ' The failure is raised as an event in area Error whose text names the exception type.
        Assert.Equal(1, Count(s, "INSERT INTO T_PM_EVENT", "@bereich=Error", "System.Net.WebException"))
    End Sub

    <Fact>
    Public Sub GetPinStatusMovesOrdersToTheMappedStatusOfEachPinsLatestRow()
        ' Of the ignored statuses "10050, x, 444", the non-numeric "x" is dropped and the rest go
        ' into the NOT IN list seen below.
        Dim s = Run(New GALROFEN_GetPinStatus With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "geheim", .IgnoredPinStatus = "10050, x, 444"}, "status", "sap-pins.xml")
        ' The round's four pins with open orders join to four rows; DISTINCT asks SAP once for it.
        ' Round ...02 (its order in 10050) is left out by IgnoredPinStatus.
        Assert.Equal(RG1, Sap.TakeCalls().Single(Function(c) c.Operation = "ZpmRkvWsPinsStatus").Request.Element("IvRgid").Value)
        ' Worked example: "10050, x, 444" becomes "( 10050, 444 )".
        Assert.Equal(1, Count(s, "where atv.auftrag_StatusNum Not in ( 10050, 444 )"))
        ' The trailing comma pins the exact status, so a value such as 4440 would not match.
        Assert.Equal(1, Count(s, "UPDATE ATV_Auftrag SET StatusNum", "@statusnum=444,", "@id=200"))
        Assert.Equal(1, Count(s, "UPDATE ATV_Auftrag SET StatusNum", "@statusnum=10350,", "@id=201"))
        ' Exactly two status changes, so no other order is moved.
        Assert.Equal(2, Count(s, "UPDATE ATV_Auftrag SET StatusNum"))
        ' Three response rows go to each of the two response tables; the counts are exact.
        Assert.Equal(3, Count(s, "INSERT INTO di.API_PinStatusResponse"))
        Assert.Equal(3, Count(s, "INSERT INTO di.PinStatusResponse"))
        Assert.EndsWith("COMMIT TRANSACTION", s.Last())
    End Sub

    <Fact>
    Public Sub GetPinStatusSkipsAPinWithoutOrderAndKeepsTheReworkClosedStatus()
        For Each job As Activity In {New GALROFEN_GetPinStatus With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "geheim"},
                                     New GALROFEN_GetPinStatus_TestSystem With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "geheim"}}
            ' Order 203 is closed after rework (10350) and reported closed again; pin ...06 has no order.
            Dim s = Run(job, "status", "sap-pins-rework.xml")
            Assert.Equal(1, Count(s, "UPDATE ATV_Auftrag SET StatusNum", "@statusnum=444,", "@id=200"))
            ' Only order 200 changes, so neither the reworked order nor the order-less pin
            ' produces an update.
            Assert.Equal(1, Count(s, "UPDATE ATV_Auftrag SET StatusNum"))
            Assert.EndsWith("COMMIT TRANSACTION", s.Last())
        Next
    End Sub

    <Fact>
    Public Sub GetPinStatusTestSystemAsksForAllRoundsInOneMultiCall()
        ' Unlike the first status test, no IgnoredPinStatus is set here, so round ...02 is not
        ' filtered out.
        Dim s = Run(New GALROFEN_GetPinStatus_TestSystem With {.WebServiceUrl = Url, .WebServiceUser = "rkv", .WebServicePwd = "geheim", .UseMultiRGEndpoint = True}, "status", "sap-pins.xml")
        ' Single with a predicate allows other calls but requires exactly one Multi call.
        Dim request = Sap.TakeCalls().Single(Function(c) c.Operation = "ZpmRkvWsPinsStatusMulti").Request
        ' Both round ids travel in that one request, in this order.
        Assert.Equal({RG1, "a1000000-0000-4000-8000-000000000002"}, request.Descendants("Rgid").Select(Function(e) e.Value))
        Assert.Equal(1, Count(s, "UPDATE ATV_Auftrag SET StatusNum", "@statusnum=444,", "@id=200"))
        Assert.Equal(1, Count(s, "UPDATE ATV_Auftrag SET StatusNum", "@statusnum=10350,", "@id=201"))
        Assert.EndsWith("COMMIT TRANSACTION", s.Last())
    End Sub

    <Fact>
    Public Sub ImportEquipmentCreatesUpdatesAndMarksEveryRow()
        Dim s = Run(New API_ImportEquipment With {.EquipmentTableName = "di.API_Equipment"}, "equipment")
        ' The trailing comma after the HID keeps the longer HID of the update below from matching.
        Assert.Equal(1, Count(s, "INSERT INTO TORTERIO_DOX.PIDX", "@HID=01-1002000101-4-123456,", "@NAME=123456 - RLT Halle", "@SERIALNR2=123456"))
        ' The build year is logged as 01/01/2023.
        Assert.Equal(1, Count(s, "INSERT INTO TORTERIO_DOX.OT_WI_COMMON", "@BAUJAHR=01/01/2023", "@HERSTELLER=Klima AG"))
        Assert.Equal(2, Count(s, "INSERT INTO torterio_dox.PIDX_ASSIGNS", "@ID2=1002000101R001"))
        Assert.Equal(1, Count(s, "UPDATE TORTERIO_DOX.PIDX SET", "@HID=01-1002000101-4-123456-1234560001", "@w_UID=f1000000-0000-4000-8000-000000000002"))
        ' The whole SET clause is matched, so this update writes exactly these three columns.
        Assert.Equal(1, Count(s, "UPDATE TORTERIO_DOX.OT_WI_COMMON SET ANSCHAFFUNGSDATUM=@ANSCHAFFUNGSDATUM, INBETRIEBNAME=@INBETRIEBNAME, KOSTENSTELLE=@KOSTENSTELLE WHERE"))
        ' Three rows are marked processed, and the fourth gets an error text instead.
        Assert.Equal(3, Count(s, "UPDATE di.API_Equipment SET API_PROCESSED"))
        ' The error is matched by fragment and tied to row ...03 by its uid.
        Assert.Equal(1, Count(s, "UPDATE di.API_Equipment SET API_ERROR", "hat 5 Stellen", "@uid=e1000000-0000-4000-8000-000000000003"))
        ' The trigger is enabled again exactly once during the run.
        Assert.Equal(1, Count(s, "ENABLE TRIGGER EQUIPMENTLOCATION"))
        Assert.EndsWith("COMMIT TRANSACTION", s.Last())
    End Sub

    <Fact>
    Public Sub ImportFunctionalLocationWritesCleaningAndRoomDataAndKeepsIgnoredErrors()
        ' The room extra table's name comes from RaumZusatzTableName; the UPDATE below uses it as
        ' given.
        Dim s = Run(New API_ImportFunctionalLocation With {.FunctionalLocationTableName = "di.API_FunctionalLocation", .RaumZusatzTableName = "dbo.T_FM_RAUM_ZUSATZ"}, "location")
        ' A single cleaning row carries interval, unit, room id and version together.
        Assert.Equal(1, Count(s, "INSERT INTO t_fm_reinigung", "@REINKAT_ID=3", "@RAUM_REIN_INT=2", "@RAUM_REIN_INT_EINHEIT=WOECHENTLICH", "@rkv_id=1002000101R001", "@VERS_ID=12"))
        ' The UPDATE writes only DECKENART and matches on rkv_id.
        Assert.Equal(1, Count(s, "UPDATE dbo.T_FM_RAUM_ZUSATZ SET DECKENART=@DECKENART WHERE rkv_id=@w_rkv_id", "@DECKENART=GK"))
        Assert.Equal(3, Count(s, "UPDATE di.API_FunctionalLocation SET API_PROCESSED"))
        ' Here the commit is counted instead of being checked as the last statement, so statements
        ' logged after it do not fail the test.
        Assert.Equal(1, Count(s, "COMMIT TRANSACTION"))
        ' A row can keep its error text while the run still commits.
        Assert.Equal(1, Count(s, "SET API_ERROR", "Merkmal ZFARBE wird nicht importiert"))
    End Sub

    <Fact>
    Public Sub ItImportCreatesUpdatesAndRetiresDevicesFromGoodsIssues()
        Dim s = Run(New IT_API_Import(), "itimport")
        ' MAT-4711 has components already, so no template is made for it; 10009000 (MODUS N) gets one, and the new
        ' device joins that template's device group (Komponenten-NB, not Komponenten-MON) with the next component number.
        Assert.Equal(0, Count(s, "INSERT INTO TORTERIO_DOX.PIDX", "@HID=@IT-NB-MAT-4711"))
        ' The template for 10009000 is created with this type uid.
        Assert.Equal(1, Count(s, "INSERT INTO TORTERIO_DOX.PIDX", "@HID=@IT-NB-10009000", "@TYPE_UID=7e000000-0000-4000-8000-000000000007"))
        ' The group HID is "Komponenten-NB-" plus the goods issue row id with each "-" made "_".
        ' For example, row 9a000000-0000-4000-8000-000000000004 gives
        ' Komponenten-NB-9a000000_0000_4000_8000_000000000004.
        Assert.Equal(1, Count(s, "INSERT INTO TORTERIO_DOX.OT_IT_KOMPONENTE", "@Abteilung=SYRERIA", "@SERIENNUMMER=SN-9001", "@HID=Komponenten-NB-9a000000_0000_4000_8000_000000000004", "@kom_komponente=NB-0042"))
        ' Gets the template's uid from its logged insert. " (" excludes PIDX_ASSIGNS, the trailing
        ' comma pins the HID, Single requires exactly one such insert, and the regex captures the
        ' hex-and-dash run after "@UID=".
        Dim template As String = Text.RegularExpressions.Regex.Match(s.Single(Function(x) x.Contains("INTO TORTERIO_DOX.PIDX (") AndAlso x.Contains("@HID=@IT-NB-10009000,")), "@UID=([0-9a-f-]+)").Groups(1).Value
        ' The group node has INTEND 2 and points to the template found above.
        Assert.Equal(1, Count(s, "INSERT INTO TORTERIO_DOX.PIDX", "@HID=Komponenten-NB-9a000000_0000_4000_8000_000000000004", "@INTEND=2", "@REF_TEMPLATE_UID=" & template))
        Assert.Equal(1, Count(s, "SET API_log_date_processed", "@w_API_row_ID=9a000000-0000-4000-8000-000000000004"))
        ' An existing component gets department, user, ticket, inventory and serial number in one
        ' update.
        Assert.Equal(1, Count(s, "UPDATE TORTERIO_DOX.OT_IT_KOMPONENTE", "@Abteilung=JALVOTIA", "@ANWENDER_PNR=P77", "@ANWENDER_NAME=Anna Berg",
                              "@TICKETNUMMER=123456789", "@inventarnummer=87654321", "@SERIENNUMMER=SN-778899", "@w_UID=9b000000-0000-4000-8000-000000000011"))
        ' The new serial number is also written to the device's PIDX row.
        Assert.Equal(1, Count(s, "UPDATE TORTERIO_DOX.PIDX SET", "@serialnr=SN-778899", "@w_UID=9b000000-0000-4000-8000-000000000011"))
        ' Device ...12 gets only a STATE update.
        Assert.Equal(1, Count(s, "UPDATE TORTERIO_DOX.PIDX SET STATE=@STATE WHERE", "@w_UID=9b000000-0000-4000-8000-000000000012"))
        Assert.Equal(1, Count(s, "SET API_log_date_processed", "@w_API_row_ID=9a000000-0000-4000-8000-000000000001"))
        Assert.Equal(1, Count(s, "SET API_log_date_processed", "@w_API_row_ID=9a000000-0000-4000-8000-000000000003"))
        ' SN-5551 has no department (WEMPF NULL): updated and processed, its Abteilung left as it is.
        Assert.Equal(1, Count(s, "UPDATE TORTERIO_DOX.OT_IT_KOMPONENTE", "@w_UID=9b000000-0000-4000-8000-000000000013"))
        Assert.Equal(0, Count(s, "UPDATE TORTERIO_DOX.OT_IT_KOMPONENTE", "@Abteilung=", "@w_UID=9b000000-0000-4000-8000-000000000013"))
        Assert.Equal(1, Count(s, "SET API_log_date_processed", "@w_API_row_ID=9a000000-0000-4000-8000-000000000005"))
        Assert.EndsWith("COMMIT TRANSACTION", s.Last())
    End Sub

    <Fact>
    Public Sub ItImportRollsBackAndMailsTheRowErrors()
        ' Row errors are mailed to the virtual person V-IT with this subject.
        Dim s = Run(New IT_API_Import With {.MailToVirtPersPNR = "V-IT", .MailSubject = "IT-Import fehlgeschlagen"}, "iterror")
        Assert.Equal(1, Count(s, "ROLLBACK TRANSACTION"))
        ' The "=" confines the match to SET assignments, so after the rollback no row may be
        ' stamped processed.
        Assert.Equal(0, Count(s, "API_log_date_processed="))
        ' "@eventid=" is matched without a value, so any event id passes. The trailing space in
        ' "T_PM_EMAIL " excludes the parameter table.
        Assert.Equal(1, Count(s, "INSERT INTO T_PM_EMAIL ", "@pmeventid=42", "@eventid=", "@to=it-service@example.org", "@subject=IT-Import fehlgeschlagen"))
        ' Each row error is sent as a mail parameter, prefixed with its row id.
        Assert.Equal(1, Count(s, "INSERT INTO T_PM_EMAIL_PARAM", "9a000000-0000-4000-8000-000000000002: Das zu löschende Gerät mit SERNR SN-1, MATNR MAT-4711 existiert nicht!"))
    End Sub
End Class
