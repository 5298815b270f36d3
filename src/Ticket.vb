' Workflow activities that read a ticket or other record from the "FM" data source and turn it
' into workflow tag data, a ticket type, queued mails or new order rows. Each Execute asks the
' execution context for DefaultConfigurationService; when that service is missing, the activity
' does nothing and closes. Otherwise it opens the "FM" data source. Ticket and TicketClosed find
' their workflow through WorkflowHelper, parse the ticket's XML and write values by key into the
' tag-data collection the helper returns. Every Execute returns Closed, so each activity finishes
' in one call.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports TORTERIO.XMLStructure
Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel.Compiler

''' <summary>
''' Copies the fields of the sending ticket into tag data under fixed lower-case keys. Missing XML
''' elements become empty strings, so each of these keys is written on every run.
''' </summary>
<Serializable()> Public Class Ticket
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' Marked NonSerialized, so it is not persisted with the activity. Execute fetches it again
    ''' from the workflow on each run.
    ''' </summary>
    <NonSerialized()> Private m_Param As TORTERIO.BLL.Auftrag
    ''' <summary>
    ''' Holds the collection returned by GetTagDataFromWorkflow. Execute writes every ticket value
    ''' into it.
    ''' </summary>
    <NonSerialized()> Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not configService Is Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            ' The event parameters are reloaded first, before param and tag data are taken from
            ' the workflow.
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not wf Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            ' The ticket row's "Ticket" column holds XML text. XElement.Parse throws on malformed
            ' text, and nothing here catches it.
            Dim x As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(TORTERIO.BLL.FMTicketLayer.GetTicketByID(ds, wf.EventSenderId)("Ticket"))
            ' Every optional child element is read the same way: the value when the element
            ' exists, otherwise "".
            Dim BTxt As String = ""
            If Not x.Element("beschr") Is Nothing Then
                BTxt = x.Element("beschr").Value
            End If

            Dim AddRooms As String = ""
            If Not x.Element("AddRooms") Is Nothing Then
                AddRooms = x.Element("AddRooms").Value
            End If

            Dim sfperson As String = ""
            If Not x.Element("sfperson") Is Nothing Then
                sfperson = x.Element("sfperson").Value
            End If
            Dim sftel As String = ""
            If Not x.Element("sftel") Is Nothing Then
                sftel = x.Element("sftel").Value
            End If
            Dim sfemail As String = ""
            If Not x.Element("sfemail") Is Nothing Then
                sfemail = x.Element("sfemail").Value
            End If

            Dim person As String = ""
            If Not x.Element("person") Is Nothing Then
                person = x.Element("person").Value
            End If

            Dim oektext As String = ""
            If Not x.Element("oekurz_Text") Is Nothing Then
                oektext = x.Element("oekurz_Text").Value
            End If

            Dim kstext As String = ""
            If Not x.Element("kostenstelle_Text") Is Nothing Then
                kstext = x.Element("kostenstelle_Text").Value
            End If

            Dim kat As String = ""
            If Not x.Element("kat") Is Nothing Then
                kat = x.Element("kat").Value
            End If

            Dim email As String = ""
            If Not x.Element("email") Is Nothing Then
                email = x.Element("email").Value
            End If

            Dim tel As String = ""
            If Not x.Element("tel") Is Nothing Then
                tel = x.Element("tel").Value
            End If

            Dim bearb As String = ""
            If Not x.Element("bearb") Is Nothing Then
                bearb = x.Element("bearb").Value
            End If

            ' This only runs when the ticket names no "bearb" value and has a LiegID. In that case
            ' the PNR of each row is joined with ";" and the trailing separator is trimmed. For
            ' example, rows A1 and B2 give "A1;B2;" and then "A1;B2". An empty table leaves bearb
            ' as "".
            If bearb = String.Empty AndAlso Not x.Element("LiegID") Is Nothing Then
                ' The LiegID element object itself is passed here, not its Value string.
                Dim bearbtab = TORTERIO.BLL.FMTicketLayer.GetBearbeiterForLiegID(ds, x.Element("LiegID"))
                For Each row In bearbtab.Rows
                    bearb &= row("PNR") & ";"
                Next
                bearb = bearb.Trim(";")
            End If

            ' bearb may hold several ";"-separated PNRs at this point. The result of the lookup
            ' becomes the "emails" tag.
            Dim bearbemail As String = TORTERIO.BLL.FMCommon.GetEmailFromPNR(ds, bearb, False, Nothing)

            Dim ObjID As String = ""
            Dim RaumID As String = ""
            Dim LiegID As String = ""
            ' The location text is built from up to three parts joined by " - ". For example,
            ' "House" + "Obj 3" + "R 12" gives "House - Obj 3 - R 12". Without LiegID_Text, the
            ' text starts with the separator.
            If Not x.Element("LiegID_Text") Is Nothing Then
                LiegID = x.Element("LiegID_Text").Value
            End If
            If Not x.Element("ObjID_Text") Is Nothing Then
                ObjID = x.Element("ObjID_Text").Value
                LiegID &= " - " & ObjID
            End If

            If Not x.Element("raum_Text") Is Nothing Then
                RaumID = x.Element("raum_Text").Value
                LiegID &= " - " & RaumID
            End If

            ' The tag "liegid" gets the raw LiegID value, while "standort" below gets the display
            ' text.
            If Not x.Element("LiegID") Is Nothing Then
                m_TagData("liegid") = x.Element("LiegID").Value
                ' When only the raw LiegID exists, the translated text replaces LiegID completely.
                ' This also drops any object and room parts appended above.
                If x.Element("LiegID_Text") Is Nothing Then
                    LiegID = TORTERIO.BLL.FMCommon.TranslateRKVID(ds, x.Element("LiegID"))
                End If
            Else
                ' Written as "" so the key exists even when the ticket has no LiegID.
                m_TagData("liegid") = ""
            End If

            m_TagData("ticket") = wf.EventSenderId
            ' "person" and "feststeller" come from different elements, "person" and "sfperson".
            ' The phone and mail of "sfperson" go to their own keys.
            m_TagData("person") = person 'Beobachter
            m_TagData("feststeller") = sfperson
            m_TagData("feststellertel") = sftel
            m_TagData("feststellermail") = sfemail
            m_TagData("kostenstelle") = kstext
            m_TagData("dienststelle") = oektext
            m_TagData("standort") = LiegID
            m_TagData("beschr") = BTxt
            m_TagData("emails") = bearbemail
            m_TagData("emailat") = email
            m_TagData("kategorie") = kat
            m_TagData("tel") = tel
            m_TagData("addrooms") = AddRooms

            ' "source" is only written when the attribute exists. Otherwise, whatever value the
            ' collection already holds for that key stays.
            If Not x.Attribute("Source") Is Nothing Then
                m_TagData("source") = x.Attribute("Source").Value
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function
End Class

''' <summary>
''' Stores the ticket id, its description and a combined recipient list in tag data, ready for a
''' closing notification.
''' </summary>
<Serializable()> Public Class TicketClosed
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' Not persisted with the activity; it is refetched on every Execute.
    ''' </summary>
    <NonSerialized()> Private m_Param As TORTERIO.BLL.Auftrag
    <NonSerialized()> Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not configService Is Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not wf Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            ' The same ticket XML lookup as in Ticket.
            Dim x As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(TORTERIO.BLL.FMTicketLayer.GetTicketByID(ds, wf.EventSenderId)("Ticket"))
            ' Unlike in Ticket, "beschr" and "email" are read without a presence check, so the
            ' ticket XML must contain both.
            Dim BTxt As String = x.Element("beschr").Value
            Dim email As String = x.Element("email").Value
            If Not x.Element("sfemail") Is Nothing Then
                email &= ";" & x.Element("sfemail").Value
            End If
            ' Joins the two addresses with ";" and then removes empty parts. For example, "a" + ""
            ' gives "a;" and then "a", while "" + "b" gives ";b" and then "b". Replace collapses
            ' each ";;" pair once.
            email = email.Replace(";;", ";").Trim(";")

            m_TagData("ticket") = wf.EventSenderId
            ' Note the key "Beschreibung" here, where Ticket uses "beschr" for the same element.
            m_TagData("Beschreibung") = BTxt
            m_TagData("emails") = email
        End If
        Return ActivityExecutionStatus.Closed
    End Function
End Class

''' <summary>
''' Looks up the type of the ticket given in TicketID and exposes it through TypeID, so later
''' activities can bind to it.
''' </summary>
<System.Serializable()> Public Class TicketGetTypeID
    Inherits System.Workflow.ComponentModel.Activity

    <NonSerialized()> Private m_Param As TORTERIO.BLL.Auftrag
    <NonSerialized()> Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    ''' <summary>
    ''' Registered as a dependency property so workflow designers and bindings can read the result.
    ''' </summary>
    Public Shared TypeIDProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("TypeID", GetType(System.String), GetType(TicketGetTypeID))
    ''' <summary>
    ''' ReadOnly(True) only affects the designer's property grid. Execute still sets the value in
    ''' code.
    ''' </summary>
    <System.ComponentModel.ReadOnly(True)> _
    Public Property TypeID() As String
        Get
            Return MyBase.GetValue(TicketGetTypeID.TypeIDProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(TicketGetTypeID.TypeIDProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Input: the ticket id that is passed to GetTicketType.
    ''' </summary>
    Public Shared TicketIDProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("TicketID", GetType(System.String), GetType(TicketGetTypeID))
    Public Property TicketID() As String
        Get
            Return MyBase.GetValue(TicketGetTypeID.TicketIDProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(TicketGetTypeID.TicketIDProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not configService Is Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            ' When the configuration service is missing, this line is skipped and TypeID keeps
            ' whatever value it had.
            TypeID = TORTERIO.BLL.FMTicketLayer.GetTicketType(ds, TicketID).ToString
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class

''' <summary>
''' For tickets of one specific type, queues HTML mails with template parameters and an optional
''' attachment. It uses either a closing template or a pair of new-ticket templates, chosen by the
''' ticket status.
''' </summary>
<Serializable()> Public Class Ticket_TorterioAS2016
    Inherits System.Workflow.ComponentModel.Activity


    ''' <summary>
    ''' Defaults to "". An empty value falls back to the "MailFrom" app setting in Execute.
    ''' </summary>
    Public Shared EMailFromProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("EMailFrom", GetType(System.String), GetType(Ticket_TorterioAS2016), New PropertyMetadata(""))
    Public Property EMailFrom() As String
        Get
            Return CStr(GetValue(EMailFromProperty))
        End Get
        Set(value As String)
            SetValue(EMailFromProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' All mail data is taken from the ticket row, its XML and its first document row before any
    ''' mail is queued.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not configService Is Nothing Then
            Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            Dim dr As DataRow = TORTERIO.BLL.FMTicketLayer.GetTicketByID(ds, wf.EventSenderId)
            ' Only tickets with this TYPE_UID are handled. Any other type closes without queuing
            ' mail.
            If dr("TYPE_UID").ToString = "45339330-b52a-4aa3-9b06-bd732a1b9d5d" Then
                ' Documents are fetched by the ticket's GUID column. Only the first row is ever
                ' attached.
                Dim dt As DataTable = TORTERIO.BLL.FMTicketLayer.GetDoc(ds, dr("GUID").ToString)
                Dim x As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(dr("Ticket"))

                Dim AbsName As String = ""
                Dim Absemail As String = ""
                Dim loc As String = ""
                Dim TBtxt As String = ""


                ' Both templates are resolved from this fixed folder. NewTicket.htm is the default
                ' until a branch below swaps it.
                Dim Template_Path As String = "C:\ProgrammeTORTERIO\Prozessmanagement_AS2016\Template\"
                Dim Template As String = Template_Path & "NewTicket.htm"

                Dim Subject As String
                ' A DBNull status becomes "", which sends the ticket down the new-ticket branch.
                Dim Status As String = If(IsDBNull(dr("Status")), "", dr("Status"))
                ' The fixed recipient is replaced by the sender's address whenever the XML has an
                ' "email" element.
                Dim EmailTo As String = "rkvview@company.example"
                Dim EmailCc As String = ""
                Dim geschaeftsdatum As String = ""
                Dim locgoogle As String = "http://maps.google.com/maps?z=12&q="
                ' ToShortDateString uses the current culture's date format, and the result appears
                ' in both subject variants.
                If Not IsDBNull(dr("CRDAT")) Then
                    geschaeftsdatum = CDate(dr("CRDAT")).ToShortDateString
                End If

                ' Without a location, the map query string stays at its base form with an empty
                ' query value.
                If Not x.Element("location") Is Nothing Then
                    loc = x.Element("location").Value
                    ' The encoded location text is appended to the map query. Without a location
                    ' the query ends empty.
                    locgoogle &= Uri.EscapeDataString(loc)
                End If
                If Not x.Element("beschr") Is Nothing Then
                    TBtxt = x.Element("beschr").Value
                End If
                If Not x.Element("email") Is Nothing Then
                    Absemail = x.Element("email").Value
                    EmailTo = Absemail
                End If
                If Not x.Element("absname") Is Nothing Then
                    AbsName = x.Element("absname").Value
                End If

                ' The event row supplies the ID and WFId columns passed to every InsertMail call.
                Dim pmevent = TORTERIO.PM.Runtime.ClientInterface.PMClient.GetEventRow(ds, wf.EventId)
                ' Both SMTP settings default to "" when they are not configured.
                Dim SMTPServer As String = WorkflowHelper.GetAppSetting("SMTPServer", "")
                Dim SMTPPort As String = WorkflowHelper.GetAppSetting("SMTPPort", "")
                Dim EMailFromLocal As String = EMailFrom
                If EMailFromLocal = String.Empty Then
                    EMailFromLocal = WorkflowHelper.GetAppSetting("MailFrom", "")
                End If

                Subject = "Neue Schadensmeldung von " & AbsName & " am " & geschaeftsdatum
                ' The comparison goes through ToLower, so any casing of "abgeschlossen" selects
                ' the closing mail.
                If Status.ToString.ToLower = "abgeschlossen" Then

                    Subject = "Ihre Schadensmeldung vom " & geschaeftsdatum & " wurde erfolgreich Abgeschlossen"
                    Template = Template_Path & "TicketChanged.htm"

                    ' InsertMail returns the id of the queued mail, and each InsertMailParam below
                    ' is keyed to it. The mail must therefore be inserted before its parameters.
                    Dim idhtml As Integer = TORTERIO.BLL.FMCommon.InsertMail(ds, pmevent("ID"), wf.EventId, pmevent("WFId").ToString, EmailTo, EmailCc, "", EMailFromLocal, "", Subject, Template, SMTPServer, SMTPPort, True)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "ticketid", dr("ID"))
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "absender", AbsName)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "absenderemail", Absemail)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "location", loc)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "beschreibung", TBtxt)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "status", Status)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "datum", geschaeftsdatum)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "locationurl", locgoogle)
                    ' Attaches only the first document row, and only when the document table has
                    ' rows.
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        TORTERIO.BLL.FMCommon.InsertMailAttachment(ds, idhtml, dt.Rows(0)("Filename"), dt.Rows(0)("Datei"))
                    End If
                Else
                    ' First mail: always sent to the fixed recipient using NewTicket.htm, with the
                    ' same parameters and attachment as the closing mail.
                    Dim idhtml As Integer = TORTERIO.BLL.FMCommon.InsertMail(ds, pmevent("ID"), wf.EventId, pmevent("WFId").ToString, "rkvview@company.example", EmailCc, "", EMailFromLocal, "", Subject, Template, SMTPServer, SMTPPort, True)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "ticketid", dr("ID"))
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "absender", AbsName)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "absenderemail", Absemail)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "location", loc)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "beschreibung", TBtxt)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "status", Status)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "datum", geschaeftsdatum)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtml, "locationurl", locgoogle)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        TORTERIO.BLL.FMCommon.InsertMailAttachment(ds, idhtml, dt.Rows(0)("Filename"), dt.Rows(0)("Datei"))
                    End If

                    ' The template is switched before the second insert, while the subject stays
                    ' the same.
                    Template = Template_Path & "NewTicketBest.htm"

                    ' Second mail: goes to EmailTo and carries no attachment. Without an "email"
                    ' element, EmailTo is still the fixed recipient, so both mails go there.
                    Dim idhtmlbest As Integer = TORTERIO.BLL.FMCommon.InsertMail(ds, pmevent("ID"), wf.EventId, pmevent("WFId").ToString, EmailTo, EmailCc, "", EMailFromLocal, "", Subject, Template, SMTPServer, SMTPPort, True)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtmlbest, "ticketid", dr("ID"))
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtmlbest, "absender", AbsName)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtmlbest, "absenderemail", Absemail)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtmlbest, "location", loc)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtmlbest, "beschreibung", TBtxt)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtmlbest, "status", Status)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtmlbest, "datum", geschaeftsdatum)
                    TORTERIO.BLL.FMCommon.InsertMailParam(ds, idhtmlbest, "locationurl", locgoogle)
                End If
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function
End Class

''' <summary>
''' For each row returned by SelectMassnahmenForRundgang for the sender GUID, creates and saves one
''' new order row. It then writes the new order id and number back onto that row's record in
''' RG_ABSCHN_MASSNAHMEN.
''' </summary>
<Serializable> Public Class CreateMNAuftraege
    Inherits Activity


    <NonSerialized()> Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing
    Private m_TypeID As String = "b6b7ee0e-c727-4ea8-895a-557e319ebe9c"


    ''' <summary>
    ''' Defaults to 1 and becomes the default "Bereich" of every created order.
    ''' </summary>
    Public Shared AtvBereichIdProperty As DependencyProperty = DependencyProperty.Register("AtvBereichId", GetType(System.Int32), GetType(CreateMNAuftraege), New PropertyMetadata(1))

    Public Property AtvBereichId() As Integer
        Get
            Return MyBase.GetValue(CreateMNAuftraege.AtvBereichIdProperty)
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(CreateMNAuftraege.AtvBereichIdProperty, value)
        End Set
    End Property


    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not configService Is Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not wf Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            ' Any exception inside the Try is logged and swallowed, and the activity still returns
            ' Closed.
            Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(AuftragFromTicketing))
            Try
                ' "top 0" returns an empty table with the ATV_Auftrag schema, which is used only
                ' as a factory for new rows.
                Dim auftraege As DataTable = ds.RunQuery("select top 0 * from ATV_Auftrag")
                ' These defaults fill each NewRow, so each order starts with status 10 / "Offen"
                ' and no parent.
                auftraege.Columns("StatusNum").DefaultValue = 10
                auftraege.Columns("StatusBem").DefaultValue = "Offen"
                auftraege.Columns("ParentID").DefaultValue = DBNull.Value
                auftraege.Columns("IsPos").DefaultValue = False
                auftraege.Columns("Kategorie").DefaultValue = 0
                auftraege.Columns("Bereich").DefaultValue = AtvBereichId

                ' These columns exist only in this local table, to hold the split order number.
                auftraege.Columns.Add("Jahr")
                auftraege.Columns.Add("Nummer")
                auftraege.Columns.Add("ClosedState")

                ' EventSenderId must be GUID text. Otherwise the Guid constructor throws and the
                ' Catch logs it.
                Dim orguid As New Guid(wf.EventSenderId)
                ' rundgangdata stays Nothing when no row is found, and the title line below reads
                ' from it.
                Dim rundgang As DataTable = Begehung.Core.DBLayer.SelectRundgang(ds, orguid)
                Dim rundgangdata As DataRow = Nothing
                If rundgang IsNot Nothing AndAlso rundgang.Rows.Count > 0 Then
                    rundgangdata = rundgang.Rows(0)
                End If
                Dim createur As DataRow = ds.RunQuery("SELECT * from ixuser where id=" & wf.CreateUserId).Rows(0)

                Dim dtmn As DataTable = Begehung.Core.DBLayer.SelectMassnahmenForRundgang(ds, orguid)
                ' Each iteration draws a fresh order number. An exception in one iteration stops
                ' the remaining rows, but orders already saved are kept.
                For Each mnrow As DataRow In dtmn.Rows

                    ' Rows(0) requires that a history row with this RG_EL_HIST_ID exists.
                    Dim histmn As DataRow = ds.RunQuery("SELECT * FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_EL_HIST_ID = '" & mnrow("RG_EL_HIST_ID").ToString & "'").Rows(0)

                    Dim auftrnr As String = TORTERIO.BLL.FMAuftragsverwaltung.NextAuftragsNr(ds)
                    Dim newAtvAuftr As DataRow = auftraege.NewRow

                    newAtvAuftr("Auftragsnummer") = auftrnr
                    ' Left and Right split the number into the first four and last six characters.
                    ' For example, a ten-character "ABCD123456" gives "ABCD" and "123456". A
                    ' shorter string is returned whole by each call.
                    newAtvAuftr("Jahr") = Left(auftrnr, 4)
                    newAtvAuftr("Nummer") = Right(auftrnr, 6)
                    newAtvAuftr("Kurztitel") = "SFK Massnahme " & rundgangdata("BESCHREIBUNG").ToString

                    Dim liegid As String = Begehung.Core.DBLayer.SelectElementDaten(Of String)(ds, orguid, "LIEGID")
                    Dim objtext As String = Begehung.Core.DBLayer.SelectElementDaten(Of String)(ds, orguid, "OBJID")
                    ' The location has a priority order: EL_ID when EL_TYP is 49, otherwise the
                    ' OBJID text, otherwise LIEGID. If all three are empty, Standort is left
                    ' unset.
                    Dim standort As Object = If(histmn("EL_TYP") = 49, histmn("EL_ID"), "")
                    If standort <> String.Empty Then
                        newAtvAuftr("Standort") = standort
                    ElseIf objtext <> String.Empty Then
                        newAtvAuftr("Standort") = objtext
                    ElseIf liegid <> String.Empty Then
                        newAtvAuftr("Standort") = liegid
                    End If

                    newAtvAuftr("Auftraggeber") = TORTERIO.BLL.FMCommon.GetPNRbyUID(ds, wf.CreateUserId)

                    newAtvAuftr("Beginndatum") = Now
                    newAtvAuftr("Bemerkung") = mnrow("mn1").ToString
                    newAtvAuftr("Organisationseinheit") = orguid.ToString
                    ' MaxVergabe stores the source row's ID.
                    newAtvAuftr("MaxVergabe") = mnrow("ID").ToString

                    ' Takes EL_ID only when EL_TYP_ID is 30. It is assigned after saving, because
                    ' AssignHID needs the id that SaveAuftrag returns.
                    Dim mnhid As Object = If(histmn("EL_TYP_ID") = 30, histmn("EL_ID"), "")

                    Dim newid As Integer = TORTERIO.BLL.FMAuftragsverwaltung.SaveAuftrag(ds, newAtvAuftr, wf.CreateUserId)

                    If mnhid <> String.Empty Then

                        TORTERIO.BLL.FMAuftragsverwaltung.AssignHID(ds, newid, mnhid, "", "")

                    End If
                    ' Parameterized update that links the source row to the new order and records
                    ' the same status 10 / "Offen" as the order defaults.
                    Dim updatestring As String = "UPDATE [BGH].RG_ABSCHN_MASSNAHMEN set ATV_ID = @atvid, ATV_Auftragsnummer = @atnr, ATV_StatusNum = 10, ATV_StatusText = 'Offen', ATV_CRDAT=GETDATE() where ID = @mnid"
                    ds.ExcecuteNonQuery(updatestring, ds.GetNewParameter("@atvid", newid), ds.GetNewParameter("@atnr", auftrnr), ds.GetNewParameter("@mnid", mnrow("ID")))
                Next
            Catch ex As Exception
                log.Error("Fehler beim Erstellen der Aufträge.", ex)
            End Try
        End If
        Return ActivityExecutionStatus.Closed
    End Function
End Class
