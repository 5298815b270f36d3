' Work order jobs, each run through the runtime stand-in on tests/data/work-orders/orders (orders
' 30-50, 140 and 142, maintenance instance 502, tickets 110-112), rundgaenge (TaeglicheRundgaenge) and cadcafm.
Imports System.IO

Public Class WorkOrderJobsTests
    ''' <summary>
    ''' Assembly-qualified type name used as the default event parameter type. Tests whose event
    ''' carries a maintenance instance instead pass another type through paramType.
    ''' </summary>
    Private Const AuftragType As String = "TORTERIO.BLL.Auftrag, Stubs"

    ''' <summary>Runs the activity on the orders data; eventId names the T_PM_EVENT row holding the
    ''' event parameter of type paramType.</summary>
    Private Shared Function Run(activity As Activity, Optional eventId As String = Nothing, Optional paramType As String = AuftragType,
                                Optional tags As String = "", Optional folder As String = "orders") As BaseSequentialWorkflowActivity
        ' Each run reads the data folder work-orders/<folder>. The lambda gives the workflow root
        ' the event id, the parameter type and creating user 7, so every test shares these
        ' settings unless it passes its own arguments.
        Return TestHost.Run(activity, "work-orders/" & folder, Sub(root)
                                                              root.EventId = eventId
                                                              root.EventParamType = paramType
                                                              root.CreateUserId = 7
                                                              ' tags holds semicolon-separated key=value pairs,
                                                              ' and empty entries are dropped. For example,
                                                              ' "NewAuftragPNRs=8102" sets
                                                              ' TagData("NewAuftragPNRs") to "8102". Only the text
                                                              ' between the first and second "=" becomes the
                                                              ' value, and a pair with no "=" throws on the index
                                                              ' 1.
                                                              For Each kv In tags.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                                                                  root.TagData(kv.Split("="c)(0)) = kv.Split("="c)(1)
                                                              Next
                                                          End Sub)
    End Function

    ''' <summary>The logged value of parameter @name in a statement ("" when it has none).</summary>
    Private Shared Function Param(statement As String, name As String) As String
        ' The parameter must follow "|" or ", " and its value runs up to the next comma. For "|
        ' @ID=51, @ParentID=NULL", name ID gives "51", and ParentID is not matched because "@ID"
        ' there is preceded by "Parent". No match yields the empty group value. name goes into the
        ' pattern unescaped.
        Return Text.RegularExpressions.Regex.Match(statement, "[|,] @" & name & "=([^,]*)").Groups(1).Value
    End Function

    ''' <summary>
    ''' Event "5" supplies the order. The Url placeholders are filled from the order, and exactly
    ''' one mail is expected, addressed to the contractor with the order number in the subject.
    ''' </summary>
    <Fact>
    Public Sub ATVAuftagToMailQueuesTheOrderMailToTheContractor()
        ' Sub-order 142 of collective order 140 (which has no contractor) is left out.
        Run(New ATVAuftagToMail() With {.BereichId = 2, .IgnoreSammelSubAuftraege = True, .Url = "/Antwort?id=@answerid&nr=@Auftragsnummer&anlage=@Anlage&firma=@Firma"}, "5")
        Dim mail = Assert.Single(Statements("INSERT INTO T_PM_EMAIL ("))
        Assert.Contains("@to=auftrag@lufttechnik.example", mail)
        Assert.Contains("@subject=Auftrag 2024000030", mail)
        ' The generated answer id cannot be predicted, so the link is checked as the fragments
        ' before and after it. The other placeholders arrive URL-encoded, with "+" for spaces.
        Assert.Single(Statements("@name=answerlinkurl", "http://localhost/RKVViewWeb/Antwort?id=", "&nr=2024000030&anlage=L%c3%bcftungsanlagen+-+L%c3%bcftungsger%c3%a4t+1&firma=Lufttechnik+Maier+GmbH"))
        Assert.Single(Statements("@name=ATT_DocIDs1, @value=804"))
        Assert.Single(Statements("T_PM_EMAIL_ATTACHMENT", "@filename=Auftrag.xml.txt"))
        ' The ATV_MailSend row ties the sent mail to order 30.
        Assert.Single(Statements("INSERT INTO ATV_MailSend", "@atvid=30"))
    End Sub

    ''' <summary>
    ''' A procedure name missing from the data makes the run throw. The activity must still record
    ''' Faulted, an Error event must be logged and no mail row may be written.
    ''' </summary>
    <Fact>
    Public Sub ATVAuftagToMailWithoutItsProcedureFaultsAndRaisesAnErrorEvent()
        Dim mail As New ATVAuftagToMail() With {.BereichId = 2, .AtvMailDataProcedure = "spFehlt"}
        Assert.Throws(Of InvalidOperationException)(Sub() Run(mail, "5"))
        Assert.Equal(ActivityExecutionResult.Faulted, mail.ExecutionResult)
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@bereich=Error"))
        Assert.Empty(Statements("INSERT INTO T_PM_EMAIL"))
    End Sub

    <Fact>
    Public Sub ATVAuftragCreateWebLinkWritesAShortcutPerDueOrder()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "work-orders-links")
        ' The folder is emptied first so the single-file assertions count only this run's
        ' shortcuts. Names carry a suffix after the order number, which the wildcard absorbs.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Run(New ATVAuftragCreateWebLink() With {.BereichId = 2, .LinkFilePath = folder, .Url = "http://x/?nr=@Auftragsnummer&t=@Kurztitel&k=@Kategorie"})
        Dim file As String = Assert.Single(Directory.GetFiles(folder, "Auftrag_2024000030_*.url"))
        ' The shortcut's content is compared exactly, including both CRLFs, with the placeholders
        ' URL-encoded.
        Assert.Equal("[InternetShortcut]" & vbCrLf & "URL=http://x/?nr=2024000030&t=L%c3%bcftung+warten&k=Haustechnik" & vbCrLf, IO.File.ReadAllText(file))
        ' The send record for order 30 has mail id -1 here, where the mail test writes a real mail
        ' row.
        Assert.Single(Statements("INSERT INTO ATV_MailSend", "@atvid=30", "@mailid=-1"))
        ' With IgnoreSammelSubAuftraege left unset, the sub-order numbered 2024000140.1 gets its
        ' own shortcut as well.
        Assert.Single(Directory.GetFiles(folder, "Auftrag_2024000140.1_*.url"))
    End Sub

    <Fact>
    Public Sub ATVGenerateSammelAuftraegeRunsItsProcedure()
        Run(New ATVGenerateSammelAuftraege() With {.Bereich = 3, .Datum = "20240301000000"})
        ' Bereich becomes @Auftragsbereich and the 14-digit Datum passes through unchanged as
        ' @startdatex14.
        Assert.Single(Statements("EXEC [dbo].[spATVGenerateSammelauftraege] | @Auftragsbereich=3, @startdatex14=20240301000000"))
    End Sub

    <Fact>
    Public Sub ATVNewAuftragFillsLocationAndTheNotifiedProcessorsMails()
        ' Event E8 with processor 8102 fills the location tags and one mail address.
        Dim tags = Run(New ATVNewAuftrag(), "E8", tags:="NewAuftragPNRs=8102").TagData
        Assert.Equal("Rathaus", tags("lieg"))
        Assert.Equal("Hauptgebäude", tags("obj"))
        Assert.Equal("1.OG 1.12", tags("raum"))
        Assert.Equal("eva.lang@example.org", tags("Emails"))
        ' 8102 is not listed, only 18102.
        tags = Run(New ATVNewAuftrag(), "E8", tags:="NewAuftragPNRs=18102").TagData
        ' With processor 18102 the mail list stays empty, so processors are matched as whole
        ' numbers, not as substrings.
        Assert.Equal("", tags("Emails"))
    End Sub

    <Fact>
    Public Sub CADCAFMTakesSubjectAndTextFromTheParentOrder()
        ' Event E8P points at a position, and subject and text come from its parent order while
        ' aufgabe comes from the position itself.
        Dim tags = Run(New CADCAFM(), "E8P").TagData
        Assert.Equal("Lüftung warten", tags("betreff"))
        Assert.Equal("Filter tauschen", tags("text"))
        Assert.Equal("Filter geliefert", tags("aufgabe"))
        Assert.Equal("8102", tags("ausfpnr"))
    End Sub

    <Fact>
    Public Sub ATVStatusChangedNotifiesTheClientAndClosesTheTicket()
        ' The WriteBackKategorie tag is what causes the ticket category update checked further
        ' down.
        Dim tags = Run(New ATVStatusChanged(), "E8", tags:="WriteBackKategorie=true").TagData
        Assert.Equal("Rathaus - Hauptgebäude - 1.12", tags("StandortText"))
        Assert.Equal("1.OG 1.12", tags("raum"))
        Assert.Equal("Ing. Berger Paul", tags("auftraggeber"))
        Assert.Equal("Ihr Auftrag ist erledigt.", tags("meldung"))
        Assert.Equal("paul.berger@example.org", tags("email"))
        ' The status message is the date underlined, then the text, then a CRLF.
        Assert.Equal("<u>05.03.2024:</u> Filter geliefert" & vbCrLf, tags("statusmeldung"))
        Assert.Equal("802", tags("ATT_DocIDs1"))
        ' Only one document id is set, so the second attachment slot stays null.
        Assert.Null(tags("ATT_DocIDs2"))
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS SET kat='Haustechnik' WHERE AT_ID=30"))
        Assert.Single(Statements("SET Status_Ext='Erledigt' WHERE AT_ID=30"))
        Assert.Single(Statements("SET Status='Abgeschlossen' WHERE AT_ID=30"))
        ' Closing the ticket raises a TicketClosed event whose sender is ticket 112.
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@subbereich=TicketClosed", "@senderid=112"))
    End Sub

    <Fact>
    Public Sub ATVStatusChangedWritesTheInstructionReportAndEndsThere()
        ' The job needs the report layout in Reports under the base directory. The Finally removes
        ' that folder so no other test finds it.
        Dim reports As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports")
        Directory.CreateDirectory(reports)
        File.WriteAllText(Path.Combine(reports, "Unterweisung.rpt"), "Layout")
        Try
            Dim tags = Run(New ATVStatusChanged(), "E8U").TagData
            Assert.Contains("Unterweisung", File.ReadAllText(Path.Combine(reports, "Unterweisung_2024000050.txt")))
            ' Event E8U writes the report named after order 2024000050, and then sets StatusNum
            ' 10050 on order 50.
            Assert.Single(Statements("UPDATE ATV_Auftrag SET StatusNum=@statusnum", "@statusnum=10050", "@id=50"))
            ' meldung stays unset because the job stops after the report.
            Assert.Null(tags("meldung"))
        Finally
            Directory.Delete(reports, True)
        End Try
    End Sub

    <Fact>
    Public Sub CreateAuftragSavesOrderAssignmentAndFirstPositionAndGivesItsId()
        ' Only the first of the semicolon-separated Auftraggeber values is saved.
        ' AssignKey/AssignValue produce the assignment row, and InsertPos adds a position titled
        ' PosTitel.
        Dim create As New CreateAuftrag() With {.Kurztitel = "Lüftung prüfen", .Beginndatum = "20240305080000", .Standort = "001111-001-101-012",
                                                .Auftraggeber = "8101;8102", .Bereich = 2, .Firma = "3", .InsertPos = True, .PosTitel = "Filter",
                                                .AssignValue = "504", .AssignKey = "MTID", .AssignID = "504"}
        Run(create)
        ' The new id is read back from the activity after the run, and the saved rows are then
        ' looked up by it.
        Dim id As Integer = create.ID
        Dim order = Assert.Single(Statements("INSERT INTO ATV_Auftrag", "@ID=" & id & ","))
        Assert.Contains("@Kurztitel=Lüftung prüfen", order)
        Assert.Contains("@Auftraggeber=8101,", order)
        Assert.Contains("@StatusNum=10", order)
        ' The new id lies above the existing order ids, which reach 50.
        Assert.True(id > 50)
        Assert.Single(Statements("INSERT INTO ATV_Auftrag_Zuw", "@id=" & id & ",", "@key=MTID, @value=504"))
        ' The position is a second ATV_Auftrag row whose ParentID is the new order's id.
        Dim pos = Assert.Single(Statements("INSERT INTO ATV_Auftrag", "@ParentID=" & id & ","))
        Assert.Contains("@Kurztitel=Filter", pos)
        Assert.Contains("@IsPos=True", pos)
    End Sub

    <Fact>
    Public Sub CreateAuftragForAnAlreadyAssignedMaintenanceSavesNothing()
        ' Maintenance instance 502 already has an order, so nothing is inserted and ID keeps its
        ' default of 0.
        Dim create As New CreateAuftrag() With {.Kurztitel = "Doppelt", .Beginndatum = "20240305080000", .AssignValue = "502"}
        Run(create)
        Assert.Empty(Statements("INSERT INTO ATV_Auftrag"))
        Assert.Equal(0, create.ID)
    End Sub

    <Fact>
    Public Sub CloseSubAuftraegePushesTheClosedStateDownToTheSubOrders()
        ' Event E8S closes a collective order, and its closed state is written to sub-order 41 as
        ' StatusNum 60.
        Run(New CloseSubAuftraege(), "E8S")
        Dim update = Assert.Single(Statements("UPDATE ATV_Auftrag SET"))
        Assert.Contains("@StatusNum=60", update)
        Assert.EndsWith("@ID=41", update)
    End Sub

    <Fact>
    Public Sub CloseSubAuftraegeClosesTheCollectiveOrderWithItsLastSubOrder()
        ' Event E8C closes the last open sub-order, so collective order 43 is closed too.
        Run(New CloseSubAuftraege(), "E8C")
        Dim update = Assert.Single(Statements("UPDATE ATV_Auftrag SET"))
        Assert.Contains("@StatusNum=60", update)
        Assert.EndsWith("@ID=43", update)
    End Sub

    <Fact>
    Public Sub AuftragFromTicketingMakesAnOrderOfEachNewTicket()
        ' TypeUID selects the tickets to turn into orders. Two tickets, 110 and 111, are expected,
        ' and they must get different order numbers.
        Run(New AuftragFromTicketing() With {.TypeUID = "a8a8a8a8-0000-4000-8000-000000000110", .AtvBereichId = 2})
        Dim orders = Statements("INSERT INTO ATV_Auftrag")
        Assert.Equal(2, orders.Count)
        Assert.Contains("@Kurztitel=Störung 110", orders(0))
        Assert.Contains("@Langtitel=Haustechnik - Sicherung prüfen", orders(0))
        Assert.Contains("@Kategorie=2", orders(0))
        Assert.Contains("@Auftraggeber=P3", orders(0))
        Assert.Contains("@Kurztitel=Defekt 111", orders(1))
        Assert.NotEqual(Param(orders(0), "Auftragsnummer"), Param(orders(1), "Auftragsnummer"))
        ' Each ticket is linked to its own order, and its documents are filed under that order's number.
        For Each t In {Tuple.Create(orders(0), "110", 2), Tuple.Create(orders(1), "111", 1)}
            Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@AT_ID=" & Param(t.Item1, "ID") & ",", "@Status=Auftrag erstellt", "@ID=" & t.Item2))
            Assert.Equal(t.Item3, Statements("INSERT INTO ixDoc", "@RKVID=" & Param(t.Item1, "Auftragsnummer") & ",").Count)
            Assert.Single(Statements("UPDATE T_PM_EVENT SET Aborted=1", "@senderid=" & t.Item2))
        Next
        ' Document ids are handed out in insertion order across both tickets: 805 to 807.
        Assert.Equal({"805", "806", "807"}, Statements("INSERT INTO ixDoc").Select(Function(d) Param(d, "ID")))
    End Sub

    <Fact>
    Public Sub AuftragFromTicketingSingleAlsoAssignsTheTicketsElement()
        ' Ticket 110 becomes one order. Its element is linked to the order in ATV_AUFTRAG_HID, and
        ' its two documents are filed under the order number.
        Run(New AuftragFromTicketing_Single() With {.TicketID = "110", .DirectTypeIDs = "a8a8a8a8-0000-4000-8000-000000000110"})
        Dim order = Assert.Single(Statements("INSERT INTO ATV_Auftrag"))
        Assert.Contains("@Anlage=Lüftungsgerät 1", order)
        Dim id As String = Param(order, "ID")
        Assert.Single(Statements("INSERT INTO ATV_AUFTRAG_HID", "@atid=" & id & ", @hid=LA-001111-0001"))
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@AT_ID=" & id & ","))
        Dim docs = Statements("INSERT INTO ixDoc", "@RKVID=" & Param(order, "Auftragsnummer") & ",")
        Assert.Equal({"805:foto", "806:plan"}, docs.Select(Function(d) Param(d, "ID") & ":" & Param(d, "Name")))
    End Sub

    <Fact>
    Public Sub AuftragFromTicketingSingleNeedsTheTicketTypeAsAWholeEntryOfDirectTypeIDs()
        ' Ticket 113 is of type 12; type 112 is another type.
        Run(New AuftragFromTicketing_Single() With {.TicketID = "113", .DirectTypeIDs = "5,112"}, folder:="tickettype")
        Assert.Empty(Statements("INSERT INTO ATV_Auftrag"))
        Run(New AuftragFromTicketing_Single() With {.TicketID = "113", .DirectTypeIDs = "5,12"}, folder:="tickettype")
        Assert.Contains("@Kurztitel=Defekt 113", Assert.Single(Statements("INSERT INTO ATV_Auftrag")))
    End Sub

    <Fact>
    Public Sub CheckAuftragStatusReadsTheOrdersState()
        ' Order 40's state comes back as the string "60".
        Dim check As New CheckAuftragStatus() With {.ID = 40}
        Run(check)
        Assert.Equal("60", check.Status)
    End Sub

    <Fact>
    Public Sub AuftragFromCADCAFMCopiesTheTemplateTreeOnceAndWithoutTemplateRollsBack()
        ' Template 60 is a tree of four orders. Its copies are numbered nr, nr.1, nr.2 and nr.2.1
        ' in insertion order, and everything runs in one committed transaction.
        Run(New AuftragFromCADCAFM() With {.TemplateID = 60, .TicketID = "110"}, folder:="cadcafm")
        Dim copies = Statements("INSERT INTO ATV_Auftrag")
        Dim nr As String = Param(copies(0), "Auftragsnummer"), id As String = Param(copies(0), "ID")
        Assert.Contains("@Kurztitel=Licht prüfen", copies(0))
        Assert.Equal({nr, nr & ".1", nr & ".2", nr & ".2.1"}, copies.Select(Function(c) Param(c, "Auftragsnummer")))
        ' The root copy has parent NULL, both children have the root's id, and the grandchild has
        ' the id of the third copy (nr.2).
        Assert.Equal({"NULL", id, id, Param(copies(2), "ID")}, copies.Select(Function(c) Param(c, "ParentID")))
        Assert.Contains("@Kurztitel=Leuchtmittel bestellen", copies(3))
        Assert.Equal(2, Statements("INSERT INTO ixDoc", "@RKVID=" & nr & ",").Count)
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@Status=Auftrag erstellt", "@AT_ID=" & id & ",", "@ID=110"))
        Assert.Single(Statements("COMMIT TRANSACTION"))
        ' Template 99 does not exist, so the transaction is rolled back and the ticket is set to
        ' the error status.
        Run(New AuftragFromCADCAFM() With {.TemplateID = 99, .TicketID = "110"}, folder:="cadcafm")
        Assert.Single(Statements("ROLLBACK TRANSACTION"))
        Assert.Empty(Statements("COMMIT TRANSACTION"))
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@Status=!!!Fehler!!!", "@ID=110"))
    End Sub

    <Fact>
    Public Sub SetAuftragStatusSetsTheOpenOrderOfTheMaintenanceWithTheAutoRemark()
        ' TestHost.Run is called directly because the local Run has no parameter for
        ' EventSenderId2.
        TestHost.Run(New SetAuftragStatus() With {.Status = "60"}, "work-orders/orders", Sub(root)
                                                                                         root.EventId = "E8W"
                                                                                         root.EventParamType = "TORTERIO.BLL.WIMaintain, Stubs"
                                                                                         root.EventSenderId2 = "Ungültig"
                                                                                     End Sub)
        ' The open order 30 of the maintenance instance is closed with StatusNum 60 and the
        ' automatic remark.
        Dim update = Assert.Single(Statements("UPDATE ATV_Auftrag SET", "@ID=30"))
        Assert.Contains("@StatusNum=60", update)
        Assert.Contains("@StatusBem=autom. abgeschlossen - Gültigkeitsbereich der Verpflichtung abgelaufen", update)
    End Sub

    <Fact>
    Public Sub SetAuftragStatusLeavesAClosedOrderAlone()
        ' The order for event E8X is already closed, so no status update is written.
        Run(New SetAuftragStatus() With {.Status = "20"}, "E8X", "TORTERIO.BLL.WIMaintain, Stubs")
        Assert.Empty(Statements("UPDATE ATV_Auftrag"))
    End Sub

    <Fact>
    Public Sub CopyDocumentFromMTToAuftragFilesTheOrderDocumentsAsMailAttachments()
        ' Maintenance instance 502 resolves to order 2024000030. Its document is filed with
        ' category 2001 and the keywords Auftragsdokument and Emailanhang, and its content is
        ' stored in T_DOC_BIN.
        Dim copy As New CopyDocumentFromMTToAuftrag() With {.MaintainID = "502"}
        Run(copy)
        Assert.Equal("2024000030", copy.AuftragsNummer)
        Assert.Single(Statements("INSERT INTO ixDoc", "@Name=Wartungsprotokoll", "@RKVID=2024000030", "@Category=2001", "@Words=Auftragsdokument;Emailanhang;"))
        Assert.Single(Statements("INSERT INTO T_DOC_BIN"))
    End Sub

    <Fact>
    Public Sub CopyDocumentFromTicketToAuftragFilesTheTicketsDocuments()
        Run(New CopyDocumentFromTicketToAuftrag() With {.TicketID = "110", .AuftragsID = "30"})
        Dim docs = Statements("INSERT INTO ixDoc", "@RKVID=2024000030", "@KeyType=AuftragsNummer")
        ' Both ticket documents keep their names and extensions and are keyed by the order number.
        Assert.Equal({"805:foto.jpg", "806:plan.pdf"}, docs.Select(Function(d) Param(d, "ID") & ":" & Param(d, "Name") & "." & Param(d, "Ext")))
    End Sub

    <Fact>
    Public Sub SZLExportAuftragWritesValidPositionsAndMarksTheFaultyOrder()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "work-orders-szl")
        ' Clearing the folder ensures the CSV and the Dokumente subfolder hold only this run's
        ' output.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Run(New SZLExportAuftrag() With {.FileName = Path.Combine(folder, "auftrag.csv")})
        Dim lines = File.ReadAllLines(Path.Combine(folder, "auftrag.csv"))
        ' The file holds a header plus one line, because only order 30's position is valid.
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("lifnr" & vbTab & "submi" & vbTab, lines(0))
        ' Tabs become "|" so that all fields can be compared in one string.
        Assert.Equal("700123|2024000030|8102|Maier|verkauf@lufttechnik.example|Filter|10|W100|Filter F7|Taschenfilter F7||4|ST|20.03.2024|12.5|4100|Wartung", lines(1).Replace(vbTab, "|"))
        Assert.True(File.Exists(Path.Combine(folder, "Dokumente", "2024000030_10_31_Skizze.pdf")))
        Assert.Single(Statements("update atv_auftrag set statusnum", "@auftragid=30", "@state=Gesendet"))
        ' Order 40 is not exported: its position 20 has no quantity, so it gets a remark and the
        ' state SendeFehler.
        Assert.Single(Statements("UPDATE ATV_AUFTRAG SET Bemerkung", "@Bemerkung=Position 20 hat keine Menge", "@w_ID=40"))
        Assert.Single(Statements("update atv_auftrag set statusnum", "@auftragid=40", "@state=SendeFehler"))
    End Sub

    <Fact>
    Public Sub TaeglicheRundgaengeClosesDueRoundsRollsUpAndMovesSubOrders()
        ' The rundgaenge data holds rounds 70, 80 and 90 with their sub-orders, and one run
        ' performs all three passes.
        Run(New TaeglicheRundgaenge(), folder:="rundgaenge")
        ' Pass 1: open sub-order 71 becomes incomplete, 81 (in progress) stays; each closes its own instance.
        Assert.Single(Statements("UPDATE TORTERIO_DOX.MT_INSLIST SET INS_STATE", "@incomplete=True", "@id=701"))
        Assert.Single(Statements("UPDATE TORTERIO_DOX.MT_INSLIST SET INS_STATE", "@incomplete=False", "@id=801"))
        ' Pass 2: each open round takes its state from its sub-orders: 70 from 71 (incomplete), 80 from 81 (in progress: partly incomplete).
        Assert.Equal({"71:200", "70:200", "80:210"}, Statements("UPDATE ATV_Auftrag SET").Select(Function(s) Param(s, "ID") & ":" & Param(s, "StatusNum")))
        ' Pass 3: the weekly sub-orders 82 and 72 move under the Friday round 90, numbered after its children (91 is already there).
        Assert.Equal({"2024000090.2, @newparentid=90, @atvid=82", "2024000090.3, @newparentid=90, @atvid=72"},
                     Statements("update atv_auftrag set Auftragsnummer=@newaufnr").Select(Function(s) s.Substring(s.IndexOf("@newaufnr=", s.IndexOf("|")) + 10)))
    End Sub
End Class
