' Ticket, room booking and private appliance jobs, each run through the runtime stand-in
' on tests/data/tickets/tickets (kategorie: a ticket of the CAD category; aenderung: a typed element row).
Imports System.Workflow.Activities

''' <summary>
''' Each test runs one job on a data folder under tests/data/tickets. It checks the job's TagData or
''' properties, or the statements it logged, read through the Statements function of the TestHost
''' module.
''' </summary>
Public Class TicketJobsTests
    ''' <summary>
    ''' Sender id for the measure jobs.
    ''' </summary>
    Private Const Round As String = "6f1c2d3e-0000-4000-8000-00000000a001"
    ''' <summary>
    ''' Sender id of the device checks, and the id whose assignment the change job deletes.
    ''' </summary>
    Private Const Geraet As String = "IGP-001111-PRIVAT-00001"

    ''' <summary>
    ''' Unlike the SAP helper, this returns the root so tests can read TagData. Sender and event ids
    ''' stay Nothing unless given.
    ''' </summary>
    Private Shared Function Run(activity As Activity, Optional senderId As String = Nothing, Optional eventId As String = Nothing, Optional folder As String = "tickets") As BaseSequentialWorkflowActivity
        Return TestHost.Run(activity, "tickets/" & folder, Sub(root)
                                                             root.EventSenderId = senderId
                                                             root.EventId = eventId
                                                             ' The creating user 7 is what gives the appliance
                                                             ' ticket pnr 4711.
                                                             root.CreateUserId = 7
                                                             root.EventParamType = "System.Boolean"
                                                         End Sub)
    End Function

    <Fact>
    Public Sub TicketCopiesFieldsAndMailsThePropertysHandlers()
        ' The ticket id arrives as the event sender.
        Dim tags = Run(New Ticket(), "101").TagData
        ' The two handler addresses are joined with ";" in this order.
        Assert.Equal("hans.haus@example.org;wilma.wald@example.org", tags("emails"))
        Assert.Equal("001111 Rathaus", tags("standort"))
        Assert.Equal("karl.kahl@example.org", tags("feststellermail"))
        Assert.Equal("Portal", tags("source"))
        Assert.Equal("0.13", tags("addrooms"))
    End Sub

    <Fact>
    Public Sub TicketClosedJoinsReporterAndFinderAddresses()
        Dim tags = Run(New TicketClosed(), "101").TagData
        ' The reporter comes before the finder.
        Assert.Equal("maria.muster@example.org;karl.kahl@example.org", tags("emails"))
        Assert.Equal("Heizung in Raum 0.12 fällt aus", tags("Beschreibung"))
    End Sub

    <Fact>
    Public Sub TicketGetTypeIDReadsTheTicketsType()
        ' This job takes its ticket from TicketID and exposes the result as TypeID.
        Dim job As New TicketGetTypeID() With {.TicketID = "106"}
        Run(job)
        Assert.Equal("45339330-b52a-4aa3-9b06-bd732a1b9d5d", job.TypeID)
    End Sub

    <Fact>
    Public Sub DamageReportQueuesReportWithPhotoAndReceipt()
        ' Ticket 106 as sender, event id "5".
        Run(New Ticket_TorterioAS2016(), "106", "5")
        ' " (" excludes the inserts into T_PM_EMAIL_ATTACHMENT and T_PM_EMAIL_PARAM.
        Dim mails = Statements("INSERT INTO T_PM_EMAIL (")
        ' The report mail comes first with NewTicket.htm, then the receipt with NewTicketBest.htm.
        Assert.Equal(2, mails.Count)
        Assert.Contains("@to=rkvview@company.example", mails(0))
        Assert.Contains("NewTicket.htm", mails(0))
        Assert.Contains("@to=berta.buerger@example.org", mails(1))
        Assert.Contains("NewTicketBest.htm", mails(1))
        ' Exactly one attachment, the photo.
        Assert.Single(Statements("T_PM_EMAIL_ATTACHMENT", "@filename=foto.jpg"))
        ' Two parameter rows carry the location URL, with the street's space encoded as %20.
        Assert.Equal(2, Statements("@name=locationurl, @value=http://maps.google.com/maps?z=12&q=Marktplatz%201").Count)
    End Sub

    <Fact>
    Public Sub DamageReportClosedSendsOnlyTheConfirmation()
        Run(New Ticket_TorterioAS2016(), "109", "5")
        ' For the closed ticket 109, only the confirmation mail is written.
        Dim mail = Assert.Single(Statements("INSERT INTO T_PM_EMAIL ("))
        Assert.Contains("@to=berta.buerger@example.org", mail)
        Assert.Contains("TicketChanged.htm", mail)
        Assert.Contains("erfolgreich Abgeschlossen", mail)
    End Sub

    <Fact>
    Public Sub CreateMNAuftraegeOpensOneOrderPerMeasure()
        ' AtvBereichId 3 reappears as @Bereich=3 in the first order.
        Run(New CreateMNAuftraege() With {.AtvBereichId = 3}, Round)
        Dim orders = Statements("INSERT INTO ATV_Auftrag")
        Assert.Equal(2, orders.Count)
        ' Every order opens with status 10, "Offen".
        Assert.All(orders, Sub(s) Assert.Contains("@StatusNum=10, @StatusBem=Offen", s))
        Assert.Contains("@Bereich=3", orders(0))
        ' For a room measure, the room's HID is the site.
        Assert.Contains("@Kurztitel=SFK Massnahme Brandschutzbegehung Rathaus, @Standort=001111-01-0.12", orders(0))
        ' The second measure's element is an installation: the round's building is the site, the installation is assigned.
        Assert.Contains("@Standort=001111-01, @Auftraggeber=4711, @Beginndatum=", orders(1))
        Assert.Contains("@Bemerkung=Fluchtweg freiräumen", orders(1))
        ' Exactly one measure update, for mnid 2.
        Assert.Single(Statements("UPDATE [BGH].RG_ABSCHN_MASSNAHMEN", "@mnid=2"))
        ' Each order is linked to its element: the room for the first, the installation for the
        ' second.
        Assert.Single(Statements("INSERT INTO ATV_AUFTRAG_HID", "@hid=001111-01-0.12"))
        Assert.Single(Statements("INSERT INTO ATV_AUFTRAG_HID", "@hid=LA-001111-0001"))
    End Sub

    <Fact>
    Public Sub TicketErstelltBuildsTheFaultMail()
        ' TicketErstellt returns its result through EmailTo, EmailBetreff and EmailText instead of
        ' TagData.
        Dim job As New TicketErstellt()
        Run(job, "101")
        Assert.Equal("maria.muster@example.org;karl.kahl@example.org", job.EmailTo)
        Assert.Equal("Neue Störungsmeldung 2024000017", job.EmailBetreff)
        ' The link text carries bereich=1 and auftragid=17.
        Assert.Contains("details/?bereich=1&auftragid=17 wurde", job.EmailText)
        Assert.Contains("Zus.Räume: 0.13", job.EmailText)
    End Sub

    <Fact>
    Public Sub TicketErstelltSendsCadFaultsToTheCadTeam()
        Dim job As New TicketErstellt()
        ' The kategorie folder holds a CAD-category ticket, which goes to the CAD team with a CC.
        Run(job, "201", folder:="kategorie")
        Assert.Equal("cad@example.org", job.EmailTo)
        Assert.Equal("cad-leitung@example.org", job.EmailCc)
    End Sub

    <Fact>
    Public Sub CreateMNTicketsOpensOneTicketPerMeasure()
        Run(New CreateMNTickets(), Round)
        Dim tickets = Statements("INSERT INTO TORTERIO_DOX.OT_TICKETS")
        Assert.Equal(2, tickets.Count)
        ' The ticket payload is XML. For a room measure, raum and anlage both hold the room.
        Assert.Contains("<raum>001111-01-0.12</raum><anlage>001111-01-0.12</anlage><beschr>Feuerlöscher prüfen</beschr>", tickets(0))
        ' For an installation measure, raum stays empty and anlage holds the installation.
        Assert.Contains("<raum></raum><anlage>LA-001111-0001</anlage><beschr>Fluchtweg freiräumen</beschr>", tickets(1))
        Assert.Contains("<email>maria.muster@example.org</email>", tickets(1))
        ' Each event names its own new ticket (109 is the last one in the file).
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@subbereich=Ticket_b6b7ee0e-c727-4ea8-895a-557e319ebe9c, @senderid=110"))
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@subbereich=Ticket_b6b7ee0e-c727-4ea8-895a-557e319ebe9c, @senderid=111"))
    End Sub

    <Fact>
    Public Sub CreateTicketForHausgeraetOpensATicketForTheSite()
        ' The appliance's HID is the event sender.
        Run(New CreateTicketForHausgeraet(), "HG-001111-00042")
        Dim ticket = Assert.Single(Statements("INSERT INTO TORTERIO_DOX.OT_TICKETS"))
        Assert.Contains("<LiegID>001111</LiegID>", ticket)
        Assert.Contains("<tel>0711 123 - 45</tel>", ticket)
        Assert.Contains("<pnr>4711</pnr>", ticket)
        Assert.Single(Statements("INSERT INTO T_PM_EVENT", "@bereich=Ticketing"))
        ' User 8 (PNR 4712) has no row in dbo.TicketLiegFromUser: no phone, mail or name of another user.
        TestHost.Run(New CreateTicketForHausgeraet(), "tickets/tickets", Sub(root)
                                                                          root.EventSenderId = "HG-001111-00042"
                                                                          root.CreateUserId = 8
                                                                      End Sub)
        ' The missing values are empty elements separated by single spaces, and the spacing is
        ' matched exactly.
        Assert.Contains("<pnr>4712</pnr> <oekurz></oekurz> <person></person> <email></email> <tel></tel>", Assert.Single(Statements("INSERT INTO TORTERIO_DOX.OT_TICKETS")))
    End Sub

    <Fact>
    Public Sub RPAppointmentFromTicketReservesTheRoomAndClosesTheTicket()
        ' The booking is created from the ticket given in TicketID.
        Dim job As New RPAppointmentFromTicket() With {.TicketID = "102"}
        Run(job)
        Assert.Equal("32", job.AppointmentID) ' booking 31 is in the file
        Dim insert = Assert.Single(Statements("INSERT INTO T_TP_ITEMS_POINTS"))
        ' The start time is written as yyyyMMddHHmmss, e.g. 20240315090000.
        Assert.Contains("@refid=21, @name=Teamsitzung Hochbau, @von=20240315090000", insert)
        ' The pnr is followed by ";".
        Assert.Contains("@pnr=4711;", insert)
        Assert.Contains("@tel=0711 4711 12, @email=maria.muster@example.org, @var=2", insert)
        ' The ticket is closed for editing and its HID set to the new appointment id 32.
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@Status=Reservierung angelegt, @Editable=False, @HID=32", "@ID=102"))
    End Sub

    <Fact>
    Public Sub RaumanforderungNotifiesByResourcesAndBooksTheRoom()
        ' Ticket 103 is read through TicketID.
        Dim tags = Run(New Raumanforderung() With {.TicketID = "103"}).TagData
        ' The send flag is the string "True".
        Assert.Equal("True", tags("send"))
        Assert.Equal("raumverwaltung@firma.example;haustechnik@firma.example;catering@firma.example", tags("emails"))
        Assert.Equal("Beamer, Netzwerk, Catering", tags("ressourcen"))
        ' The tag date is dd.MM.yyyy, while the insert below logs the same day as 03/15/2024. The
        ' insert also has an end time of 11:30.
        Assert.Equal("15.03.2024", tags("datum"))
        ' The room group is created under the site and building name.
        Assert.Single(Statements("INSERT INTO T_TP_OGROUP", "001111 Rathaus - Hauptgebäude"))
        Assert.Single(Statements("INSERT INTO T_TP_ITEMS_POINTS", "@start=03/15/2024 09:00:00, @end=03/15/2024 11:30:00"))
    End Sub

    <Fact>
    Public Sub AppointmentEmailDataCopiesTheBookingAndItsServices()
        ' Booking 31 is in the data file.
        Dim tags = Run(New AppointmentEmailData() With {.AppointmentID = "31"}).TagData
        Assert.Equal("Raum 0.12", tags("itemname"))
        Assert.Equal("Stadtwerke", tags("teilnehmer_firma_name"))
        Assert.Equal("U-Form", tags("variante_name"))
        ' The start tag is formatted dd.MM.yyyy HH:mm.
        Assert.Equal("15.03.2024 09:00", tags("start"))
        Assert.Equal("Kaffee" & vbCrLf & "Gebäck", tags("leistungen_gesamt")) ' one row per service of the booking
    End Sub

    <Fact>
    Public Sub PrivatgeraetFromTicketRegistersTheDeviceUnderTheGroupedSite()
        Run(New PrivatgeraetFromTicket() With {.TicketID = "104", .GeraetTypeUID = "a3b1c2d4-0000-4000-8000-0000000000e1", .AssignTypeUID = "b7e6f5a4-0000-4000-8000-0000000000a5"})
        ' 001118 belongs to the guest house 001111; 00001 is in use there.
        Assert.Single(Statements("INSERT INTO TORTERIO_DOX.PIDX", "@hid=IGP-001111-PRIVAT-00002", "@text=Kaffeemaschine"))
        Dim update = Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_INTERNE_ELPRUEF"))
        ' Name with department, pnr, state 120 and the coffee machine flag are set in one update.
        Assert.Contains("@PERS_NAME=Maria Muster (HBA), @PERS_PNR=4711, @GE_STATE=120, @ELART_KAFFEE=True", update)
        Assert.Single(Statements("INSERT INTO TORTERIO_DOX.GE_PRUEF_ELDATA", "@EL_ENERGIEEFFIZIENZKLASSE=A"))
        ' The new device is assigned to room 0.12.
        Assert.Single(Statements("INSERT INTO TORTERIO_DOX.PIDX_ASSIGNS", "@id1=IGP-001111-PRIVAT-00002, @id2=001111-01-0.12"))
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@Status=Gerät angelegt", "@HID=IGP-001111-PRIVAT-00002"))
    End Sub

    <Fact>
    Public Sub PrivatgeraetFromTicketWithoutPersonMarksTheTicket()
        ' Ticket 108 has no person, and no AssignTypeUID is given.
        Run(New PrivatgeraetFromTicket() With {.TicketID = "108", .GeraetTypeUID = "a3b1c2d4-0000-4000-8000-0000000000e1"})
        ' The ticket is marked with this status, and no device is created.
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@Status=!!!Keine Person angegeben!!!", "@ID=108"))
        Assert.Empty(Statements("INSERT INTO TORTERIO_DOX.PIDX"))
    End Sub

    <Fact>
    Public Sub PrivatgeraetAenderungRetiresTheDeviceAndMovesIt()
        Run(New PrivatgeraetAenderungFromTicket() With {.TicketID = "105", .AssignTypeUID = "b7e6f5a4-0000-4000-8000-0000000000a5"}, folder:="aenderung")
        ' Row 501 of MT_INSLIST is updated.
        Assert.Single(Statements("UPDATE TORTERIO_DOX.MT_INSLIST", "@id=501"))
        Dim update = Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_INTERNE_ELPRUEF"))
        Assert.Contains("@PERS_NAME=Karl Kahl (HBA), @PERS_PNR=4712, @AORT_RAUM=Raum 0.13", update)
        ' The expected exit date is today as yyyyMMdd followed by 000000, e.g. 20240315000000.
        Assert.Contains("@STATE=99, @GE_AUSDAT=" & DateTime.Now.ToString("yyyyMMdd") & "000000", update)
        ' The old assignment is deleted by device id, then a new one to room 0.13 is inserted.
        Assert.Single(Statements("DELETE FROM TORTERIO_DOX.PIDX_ASSIGNS", "@id=" & Geraet))
        Assert.Single(Statements("INSERT INTO TORTERIO_DOX.PIDX_ASSIGNS", "@id2=001111-01-0.13"))
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@Status=Gerät geändert", "@ID=105"))
    End Sub

    <Fact>
    Public Sub GeraetepruefungApprovesTheDevice()
        ' With event id "6", the job approves the device.
        Dim tags = Run(New Geraetepruefung(), Geraet, "6").TagData
        ' The flag is the lowercase string "true".
        Assert.Equal("true", tags("freigegeben"))
        Assert.Equal("Wasserkocher", tags("geraet"))
        ' The number matches the last segment of Geraet.
        Assert.Equal("00001", tags("nummer"))
        Assert.Equal("Muster Maria", tags("besitzer"))
        Assert.Equal("dst-HBA@dienststelle.example", tags("dstemail"))
        Assert.Equal("001111 Rathaus, Hauptgebäude, Raum 0.12", tags("standort"))
        Assert.Equal("Genehmigung privates Elektrogerät", tags("betreff"))
        ' The approval is written to ticket 107 as its external status.
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@Status_Ext=Gerät freigegeben", "@ID=107"))
    End Sub

    <Fact>
    Public Sub GeraetepruefungRejectionQuotesTheReason()
        ' With event id "7", the device is rejected.
        Dim tags = Run(New Geraetepruefung(), Geraet, "7").TagData
        Assert.Equal("false", tags("freigegeben"))
        Assert.Equal("Ablehnung privates Elektrogerät", tags("betreff"))
        ' The reason is quoted in double quotes inside the description.
        Assert.Contains("""Leistung zu hoch""", tags("beschr"))
        Assert.Single(Statements("UPDATE TORTERIO_DOX.OT_TICKETS", "@Status_Ext=Gerät abgelehnt"))
    End Sub
End Class
