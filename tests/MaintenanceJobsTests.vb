' Maintenance, document, report and event jobs, run through the runtime stand-in on
' tests/data/maintenance (main: the shared rows; rounds: rounds RG1 and RG9; roundnew: round RG2).
Imports System.IO

Public Class MaintenanceJobsTests

    Private Shared Function Run(activity As Activity, Optional eventId As String = Nothing, Optional paramType As String = Nothing,
                                Optional folder As String = "main", Optional prepare As Action(Of BaseSequentialWorkflowActivity) = Nothing) As BaseSequentialWorkflowActivity
        Return TestHost.Run(activity, "maintenance/" & folder, Sub(root)
                                                               root.EventId = eventId
                                                               root.CreateUserId = 7
                                                               ' A type name starting with TORTERIO gets ", Stubs"
                                                               ' appended, giving an assembly-qualified name.
                                                               ' Others such as System.String pass through
                                                               ' unchanged.
                                                               If paramType IsNot Nothing Then root.EventParamType = If(paramType.StartsWith("TORTERIO"), paramType & ", Stubs", paramType)
                                                               If prepare IsNot Nothing Then prepare(root)
                                                           End Sub)
    End Function

    Private Const Closing As String = "UPDATE TORTERIO_DOX.MT_INSLIST SET INS_STATE"
    ''' <summary>
    ''' Prefix of the insert that opens a follow-up instance. An empty match proves a job opened
    ''' none.
    ''' </summary>
    Private Const NewInstance As String = "INSERT INTO TORTERIO_DOX.MT_INSLIST"

    <Fact>
    Public Sub CloseMTAndWartungSchliessenCloseTheEventsInstance()
        ' CloseMT closes instance 5 of event E10 with state 30 and, unlike WartungSchliessen
        ' below, opens no follow-up. The empty NewInstance check is what tells the two jobs apart.
        Run(New CloseMT(), "E10", "TORTERIO.BLL.WIMaintain")
        Assert.Single(Statements(Closing, "@state=30", "@id=5"))
        Assert.Empty(Statements(NewInstance))
        ' WartungSchliessen asks for the follow-up instance: due one interval (12 months) later.
        Run(New WartungSchliessen(), "E10", "TORTERIO.BLL.WIMaintain")
        ' The count is one again after a second run, so the statements checked are those of the
        ' latest run only. The earlier close is not counted twice.
        Assert.Single(Statements(Closing, "@id=5"))
        Assert.Single(Statements(NewInstance, "@ins_datemt=20250301000000"))
    End Sub

    <Fact>
    Public Sub WI_IncompleteMTClosesOverdueInstancesAndMovesTheirOrders()
        ' ATVStatusNum is the order status written to the orders of the closed instances. Instance
        ' 8 is not overdue and must see no close at all, with any parameters.
        Run(New WI_IncompleteMT() With {.ATVStatusNum = 30})
        Assert.Single(Statements(Closing, "@incomplete=True", "@id=5"))
        Assert.Single(Statements(Closing, "@incomplete=True", "@id=7"))
        Assert.Empty(Statements(Closing, "@id=8"))
        ' Order 170 moves to 30; order 171 already has it and is not saved.
        Assert.Single(Statements("UPDATE ATV_Auftrag SET"))
        Assert.Single(Statements("UPDATE ATV_Auftrag SET", "@StatusNum=30", "@ID=170"))
    End Sub

    <Fact>
    Public Sub GetMTFromAuftragClosesTheOrdersOpenForClosingInstances()
        ' Both TagData switches are set before the job starts, as strings in different letter
        ' case. The checks that follow expect the instance comment and a done date to be written
        ' for instance 5.
        Run(New GetMTFromAuftrag(), "E11", "TORTERIO.BLL.Auftrag", prepare:=Sub(root)
                                                                                 root.TagData("BemerkungTechnikerToMTComment") = "True"
                                                                                 root.TagData("UseErledigungsDTForProcessedDate") = "true"
                                                                             End Sub)
        Assert.Single(Statements("SET COMMENT=@comment", "@comment=Filter getauscht", "@id=5"))
        Assert.Single(Statements(Closing, "@done=03/05/2024", "@id=5"))
        ' Instance 8 is assigned too but not open for closing.
        Assert.Empty(Statements(Closing, "@id=8"))
    End Sub

    <Fact>
    Public Sub WartungLoadsTheInstanceForTheOrder()
        ' ResponsibleType 10 and LeiterType 20 are the type codes the job uses when it fills
        ' Responsible and Leiter from the element's responsibles.
        Dim w As New Wartung() With {.ResponsibleType = "10", .LeiterType = "20"}
        Dim root = Run(w, "E10", "TORTERIO.BLL.WIMaintain")
        ' Assert.Equal over two arrays compares element by element. The expected values must keep
        ' the order of the properties listed in the second array: title, category, location,
        ' responsible, deputy, leader, description.
        Assert.Equal({"Wartung Lueftungsanlage RLT 1", "31", "123456-001-0.05", "4711", "4712", "4700", "Filter tauschen"},
                     {w.AuftragLangtitel, w.AuftragKategorie, w.Standort, w.Responsible, w.Stellvertreter, w.Leiter, w.WICOMMENTDESC})
        ' The remark has two lines joined by vbNewLine: the element text with its id in
        ' parentheses, then the instance description.
        Assert.Equal("Lueftung RLT 1(GEB-123456-001-RLT1)" & vbNewLine & "Filter tauschen", w.AuftragBemerkung)
        ' Besides its own properties, the job leaves values in the root's TagData for later
        ' activities in the same workflow.
        Assert.Equal({"Klima Service GmbH", "4700", "technik@example.org"}, {root.TagData("firma"), root.TagData("maintainstarterpnr"), root.TagData("remindemail")})
        Assert.Equal("A5000000-0000-4000-8000-000000000001", w.RootHIDAppSpaceUID)
        ' The maintenance type "Pruefung" has no order category yet.
        Assert.Single(Statements("INSERT INTO ATV_Kategorie", "@kat=Pruefung"))
        ' The second element (event E16, instance 9) gets its own title and room.
        Dim w2 As New Wartung() With {.ResponsibleType = "10", .LeiterType = "20"}
        ' A new Wartung on event E16 shows the title and location come from that event's element
        ' rather than from the first run's instance.
        Run(w2, "E16", "TORTERIO.BLL.WIMaintain")
        Assert.Equal({"Wartung Lueftungsanlage RLT 2", "123456-001-1.10"}, {w2.AuftragLangtitel, w2.Standort})
    End Sub

    <Fact>
    Public Sub GetDOXInfoCopiesTheInstanceIntoTagData()
        ' ID selects the instance row. Person number and mail come back on the activity; start
        ' date, interval, interval unit, serial number and description go into TagData.
        Dim info As New GetDOXInfo() With {.ID = "91"}
        Dim root = Run(info)
        Assert.Equal({"4711", "technik@example.org"}, {info.PNR, info.Mail})
        ' TagData is a NameValueCollection, which returns Nothing for a missing key. The expected
        ' "" therefore means the job writes desc even when the description is empty.
        Assert.Equal({"20240101000000", "12", "Monate", "SN-4711", ""}, {root.TagData("startdt"), root.TagData("intervall"), root.TagData("intervalltype"), root.TagData("snr"), root.TagData("desc")})
        ' 92's assignment is its element type's; the definition's assignment to another element is not joined.
        info = New GetDOXInfo() With {.ID = "92"}
        root = Run(info)
        Assert.Equal({"4712", "aufzug@example.org"}, {info.PNR, info.Mail})
        Assert.Equal({"20240201000000", "1", "Jahre", "SN-0815", "TUEV"}, {root.TagData("startdt"), root.TagData("intervall"), root.TagData("intervalltype"), root.TagData("snr"), root.TagData("desc")})
    End Sub

    <Fact>
    Public Sub RgIgpWartungenClosesTheEarliestOpenInspection()
        ' RundgangID picks the inspection round. Only devices checked in that round have their
        ' instances closed.
        Run(New RgIgpWartungen() With {.RundgangID = "RG1"}, folder:="rounds")
        ' IGP-1-A: the 3-year inspection is due first: closed on the check date, next one three years on.
        Assert.Single(Statements(Closing, "@done=05/02/2024", "@id=13"))
        ' The two parameters are matched as one fragment, so they must appear next to each other
        ' and in this order in the logged insert.
        Assert.Single(Statements(NewInstance, "@ins_hid=IGP-1-A, @ins_datemt=20270502000000"))
        ' IGP-1-C: its only (1-year) inspection, from its own check date.
        Assert.Single(Statements(Closing, "@done=05/03/2024", "@id=21"))
        Assert.Single(Statements(NewInstance, "@ins_hid=IGP-1-C, @ins_datemt=20250503000000"))
        ' IGP-9-A was checked in round RG9, not in this one: its instance stays open.
        Assert.Empty(Statements(Closing, "@id=31"))
    End Sub

    <Fact>
    Public Sub RgIgpWartungenOpensTheInternalDeviceInspection()
        ' In round RG2 of the roundnew data the device has no open instance yet. The job therefore
        ' inserts one carrying the assignment uid, the device id, the due date and the expected
        ' comment text.
        Run(New RgIgpWartungen() With {.RundgangID = "RG2"}, folder:="roundnew")
        Assert.Single(Statements(NewInstance, "@assign_uid=a1a1a1a1-0000-4000-8000-000000000001", "@ins_hid=IGP-1-B", "@datemt=20290502000000", "@comment=Toaster"))
    End Sub

    <Fact>
    Public Sub DOXElementdeaktivierenDeletesTheSendingElement()
        ' The element to deactivate is taken from the event's sender id alone. State 99 is written
        ' with @chuid=7, the CreateUserId that Run sets.
        Run(New DOXElementdeaktivieren(), prepare:=Sub(root) root.EventSenderId = "GEB-123456-001-RLT1")
        Assert.Single(Statements("UPDATE TORTERIO_DOX.PIDX SET STATE", "@state=99", "@chuid=7", "@hid=GEB-123456-001-RLT1"))
    End Sub

    <Fact>
    Public Sub TaeglichNeueGeraeteFlagsTodaysDevicesForAMail()
        ' The fixture is written at run time because the device's CRDATE must carry today's date
        ' (yyyyMMdd followed by 080000). A fixed file would stop matching the next day.
        Dim folder As String = TestHost.DataPath("maintenance/today")
        Directory.CreateDirectory(Path.Combine(folder, "db"))
        ' The event parameter is an XML-escaped serialized string naming element IGP-9. Three
        ' responsibles of type 10 follow, the middle one with an empty PNR.
        File.WriteAllText(Path.Combine(folder, "db", "fm.xml"), "<fm><T_PM_EVENT><ID>E1</ID><EventParam>&lt;string&gt;IGP-9&lt;/string&gt;</EventParam></T_PM_EVENT>" &
                          "<IGP_GERAETE><HID>IGP-9-1</HID><elart>Toaster</elart><pers_name>Huber</pers_name><Nummer>1</Nummer><CRDATE>" & Date.Today.ToString("yyyyMMdd") & "080000</CRDATE></IGP_GERAETE>" &
                          "<PIDX_RESPONSIBLES><HID>IGP-9</HID><RES_TYPE>10</RES_TYPE><PNR>4711</PNR></PIDX_RESPONSIBLES><PIDX_RESPONSIBLES><HID>IGP-9</HID><RES_TYPE>10</RES_TYPE><PNR /></PIDX_RESPONSIBLES>" &
                          "<PIDX_RESPONSIBLES><HID>IGP-9</HID><RES_TYPE>10</RES_TYPE><PNR>4712</PNR></PIDX_RESPONSIBLES></fm>")
        ' "System.String" does not start with TORTERIO, so it is passed unchanged. "today" is the
        ' folder argument given by position.
        Dim root = Run(New TaeglichNeueGeraete(), "E1", "System.String", "today")
        ' The empty PNR is dropped and the other two are joined with ";" in file order, giving
        ' 4711;4712. sendmail is the string "true", not a Boolean.
        Assert.Equal({"true", "4711;4712"}, {root.TagData("sendmail"), root.TagData("verantwortlicher")})
    End Sub

    <Fact>
    Public Sub UpdateDocumentInformationMovesTheFileIntoItsAppSpace()
        Dim folder As String = TestHost.DataPath("maintenance/main")
        ' Any docs tree left from an earlier run is removed, so the moved files found afterwards
        ' can only come from this run.
        If Directory.Exists(Path.Combine(folder, "docs")) Then Directory.Delete(Path.Combine(folder, "docs"), True)
        Directory.CreateDirectory(Path.Combine(folder, "docs", "alt"))
        Directory.CreateDirectory(Path.Combine(folder, "docs", "31", "2", "7"))
        Directory.CreateDirectory(Path.Combine(folder, "docs", "31", "2", "8"))
        ' Each source file in docs/alt holds its own name as content.
        For Each f In {"plan.txt", "schnitt.txt"}
            File.WriteAllText(Path.Combine(folder, "docs", "alt", f), f)
        Next
        ' DocumentStartID 900 is the first document id handled. That is why id 899 must not occur
        ' in any statement, while 900 and 901 are moved.
        Run(New UpdateDocumentInformation() With {.DocumentStartID = 900})
        Assert.True(File.Exists(Path.Combine(folder, "docs", "31", "2", "7", "plan.txt")))
        Assert.True(File.Exists(Path.Combine(folder, "docs", "31", "2", "8", "schnitt.txt")))
        ' The stored destination uses forward slashes whatever the platform separator is, while
        ' the file checks above build their paths with Path.Combine.
        Assert.Single(Statements("UPDATE ixDoc SET", "@dest=docs/31/2/7/plan.txt", "@id=900"))
        Assert.Single(Statements("UPDATE ixDoc SET", "@dest=docs/31/2/8/schnitt.txt", "@id=901"))
        Assert.Empty(Statements("@id=899")) ' below DocumentStartID
    End Sub

    <Fact>
    Public Sub ReportJobsWriteTheirReportsAndFileThem()
        ' The Reports folder sits under the application base directory. The Unterweisung template
        ' must exist there before CreateUnterweisungBericht runs; its text is not checked.
        Dim reports As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports")
        Directory.CreateDirectory(reports)
        File.WriteAllText(Path.Combine(reports, "Unterweisung.rpt"), "template")
        ' Sender id 5 leads to an order form text file named after key A-170. It is filed in ixDoc
        ' with creator 7 from Run.
        Run(New CreateBestellscheinBericht(), prepare:=Sub(root) root.EventSenderId = "5")
        Assert.Contains("Bestellung zu Auftrag 180", File.ReadAllText(Path.Combine(reports, "Bestellschein_A-170.txt")))
        Assert.Single(Statements("INSERT INTO ixDoc", "@keyvalue=A-170", "@cruid=7"))
        ' Here the sender id is the order id 170 itself. The report text carries the technician
        ' remark, and the ixDoc row is labelled Unterweisung under the same key.
        Run(New CreateUnterweisungBericht(), prepare:=Sub(root) root.EventSenderId = "170")
        Assert.Contains("TechBemerkung: Filter getauscht", File.ReadAllText(Path.Combine(reports, "Unterweisung_A-170.txt")))
        Assert.Single(Statements("INSERT INTO ixDoc", "@label=Unterweisung", "@keyvalue=A-170"))
    End Sub

    <Fact>
    Public Sub CreateBaudokuBerichtQueuesTheReportLink()
        Dim report As New CreateBaudokuBericht()
        ' Event id 12 with the Baudoku parameter type. This Run does not set Bereich or
        ' SubBereich, so the prepare callback supplies them.
        Run(report, "12", "TORTERIO.BLL.Baudoku.BaudokuReportParam", prepare:=Sub(root)
                                                                                  root.Bereich = "Baudoku"
                                                                                  root.SubBereich = "Bericht"
                                                                              End Sub)
        ' Link is read back from the activity because its exact value is needed below to check the
        ' queued link parameter.
        Assert.StartsWith("file:", report.Link)
        Assert.Equal("bau@example.org", report.Mail)
        Assert.Single(Statements("INSERT INTO T_PM_EMAIL (", "@to=bau@example.org", "@template=Bericht.htm", "@smtpport=2525"))
        ' Status texts follow the parameter's order, defect types the lookup table's.
        For Each p In {"@name=name, @value=Bau, Martina", "@name=link, @value=" & report.Link, "@name=projectid, @value=Neubau Halle 3",
                       "@name=auftragstatusfilter, @value=erledigt, offen", "@name=mangelfilter, @value=Riss, Feuchte"}
            ' Each name/value pair must appear in exactly one parameter insert. A missing
            ' parameter and a duplicate both fail.
            Assert.Single(Statements("INSERT INTO T_PM_EMAIL_PARAM", p))
        Next
        ' The queued mail is released by a separate UPDATE that sets AutoSend to True.
        Assert.Single(Statements("UPDATE T_PM_EMAIL SET AutoSend=@autosend", "@autosend=True"))
    End Sub

    <Fact>
    Public Sub FPMGetNameGivesTheVehicleAndItsMileage()
        Dim fpm As New FPMGetName()
        Run(fpm, prepare:=Sub(root) root.EventSenderId = "FPM-0042")
        ' Both results come back as strings for the vehicle read by sender id FPM-0042.
        Assert.Equal({"VW Caddy B-FM 42", "43950"}, {fpm.Fahrzeug, fpm.Kilometer})
    End Sub

    <Fact>
    Public Sub SetCriticalSectionWritesItOntoTheEvent()
        ' CriticalSections.Critical is written to event E10 as the number 1.
        Run(New SetCriticalSection() With {.CriticalSection = TORTERIO.PM.Runtime.ClientInterface.CriticalSections.Critical}, "E10")
        Assert.Single(Statements("UPDATE T_PM_EVENT SET CriticalSection=@section", "@section=1", "@id=E10"))
    End Sub

    <Fact>
    Public Sub CheckEventRaisesTheMailEventOnlyWhenNoneExists()
        ' The two runs differ only in Bereich. The first ends in one System/Mail event insert by
        ' the same sender with creator 7. The second, already in area System, inserts no event at
        ' all.
        Run(New CheckEvent() With {.Bereich = "Import", .SubBereich = "Mail", .SenderId = "PM"})
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@bereich=System", "@subbereich=Mail", "@senderid=PM", "@cruid=7"))
        Run(New CheckEvent() With {.Bereich = "System", .SubBereich = "Mail", .SenderId = "PM"})
        Assert.Empty(Statements("INSERT INTO T_PM_EVENT"))
    End Sub

    <Fact>
    Public Sub CreateRechteEventsRaisesOnlyChangedAbsencesAndDepartments()
        Run(New CreateRechteEvents())
        ' 4711's absence already has an event with the same dates; 4712 leaves and changes department.
        Assert.Empty(Statements("INSERT INTO T_PM_EVENT", "@senderid=4711"))
        ' The event payload is XML inside a parameter, so values such as the leaving date and the
        ' new department are matched as element text.
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@subbereich=Abwesend", "@senderid=4712", "<AUSDAT>20241231</AUSDAT>"))
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@subbereich=ChangeDST", "@senderid=4712", "<newDST>D20</newDST>"))
    End Sub

    <Fact>
    Public Sub EMCheckOpenRaisesEntryEventsForOpenEBBsAndTheNextYear()
        ' Level 3 is copied into the raised entry event's XML. Sender 101's existing event is
        ' marked aborted and a new one raised, sender 102 gets nothing, and a creator event is
        ' raised with the year as both sender id and payload.
        Run(New EMCheckOpen() With {.Level = 3}, "E13", "TORTERIO.BLL.EMExtEParam")
        Assert.Single(Statements("UPDATE T_PM_EVENT SET Aborted=1", "@senderid=101"))
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@bereich=Energiemanagement", "@senderid=101", "<Level>3</Level>"))
        Assert.Empty(Statements("INSERT INTO T_PM_EVENT", "@senderid=102"))
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@subbereich=EventCreator", "@senderid=2025", "<Year>2025</Year>"))
    End Sub
End Class
