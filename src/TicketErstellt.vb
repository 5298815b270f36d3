' Prepares the notification mail for a newly created ticket without sending it. Execute takes the
' ticket id from the surrounding workflow's event sender and passes it to LoadEmailProperties.
' That method reads the ticket, its linked order and its XML payload, and it picks recipients from
' the ticket's category. It then writes recipients, subject and body into five bindable
' properties. The activity always finishes with Closed.
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports TORTERIO.Common
Imports TORTERIO.XMLStructure
Imports log4net
Imports PMRuntime.ClientInterface
Imports TORTERIO.BLL

<Serializable()>
Public Class TicketErstellt
       Inherits Activity

       ''' <summary>
       ''' Each mail property is written only at the end of LoadEmailProperties; in the fallback
       ''' category EmailTo holds two addresses joined by ";".
       ''' </summary>
       Public Shared EmailToProperty As DependencyProperty =
        DependencyProperty.Register("EmailTo",
                                    GetType(System.String),
                                    GetType(TicketErstellt))
       Public Shared EmailCcProperty As DependencyProperty =
        DependencyProperty.Register("EmailCc",
                                    GetType(System.String),
                                    GetType(TicketErstellt))
       Public Shared EmailBCCProperty As DependencyProperty =
        DependencyProperty.Register("EmailBCC",
                                    GetType(System.String),
                                    GetType(TicketErstellt))
       Public Shared EmailTextProperty As DependencyProperty =
        DependencyProperty.Register("EmailText",
                                    GetType(System.String),
                                    GetType(TicketErstellt))
       Public Shared EmailBetreffProperty As DependencyProperty =
        DependencyProperty.Register("EmailBetreff",
                                    GetType(System.String),
                                    GetType(TicketErstellt))
       Public Property EmailTo() As String
           Get
               Return CStr(MyBase.GetValue(EmailToProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(EmailToProperty, value)
           End Set

       End Property

       Public Property EmailCc() As String
           Get
               Return CStr(MyBase.GetValue(EmailCcProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(EmailCcProperty, value)
           End Set

       End Property
       Public Property EmailBCC() As String
           Get
               Return CStr(MyBase.GetValue(EmailBCCProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(EmailBCCProperty, value)
           End Set

       End Property

       Public Property EmailText() As String
           Get
               Return CStr(MyBase.GetValue(EmailTextProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(EmailTextProperty, value)
           End Set

       End Property

       Public Property EmailBetreff() As String
           Get
               Return CStr(MyBase.GetValue(EmailBetreffProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(EmailBetreffProperty, value)
           End Set

       End Property

       ''' <summary>
       ''' Without a DefaultConfigurationService the mail properties are left untouched and the
       ''' activity closes.
       ''' </summary>
       Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
           Dim cfg As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
           Dim logger As ILog = LogManager.GetLogger(GetType(TicketErstellt))


           If cfg IsNot Nothing Then
               Dim ds As TORTERIODataSource = cfg.GetOrCreateDatasource("FM")
               Dim wfl = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
               ' The workflow's EventSenderId is used as the value matched against the ticket's ID
               ' column in the first query.
               Dim tmpstr = wfl.EventSenderId

               Return LoadEmailProperties(ds, tmpstr)
           End If
           Return ActivityExecutionStatus.Closed
       End Function
       ''' <summary>
       ''' Expects the first query to return a row whose Ticket column is XML with a Ticket root
       ''' holding katId, beschr, raum, AddRooms, email and sfemail elements. These are read without
       ''' checks, so a missing row or element raises an exception before any property is set.
       ''' </summary>
       Public Function LoadEmailProperties(ds As XMLStructure.TORTERIODataSource, ticketid As Integer) As ActivityExecutionStatus

           Dim ret As ActivityExecutionStatus = ActivityExecutionStatus.Closed

           Dim sqlstring As String = ""
           sqlstring &= "select auf.Auftragsnummer,tick.Ticket,auf.Bereich,auf.ID from TORTERIO_DOX.OT_TICKETS tick" & vbNewLine
           sqlstring &= "left join ATV_Auftrag auf on tick.AT_ID = auf.ID" & vbNewLine
           sqlstring &= "where tick.ID = @id"

           ' Result columns by index are 0 Auftragsnummer, 1 the ticket XML, 2 Bereich and 3 the
           ' order ID; only the first row is used.
           Dim dr = ds.RunQuery(sqlstring, {ds.GetNewParameter("id", ticketid)})

           Dim xml As XDocument = XDocument.Parse(dr.Rows(0).ItemArray(1))

           Dim katid As Integer = xml.Element("Ticket").Element("katId").Value

           ' Because of the left join these columns can be DBNull, which ToString turns into an
           ' empty string, so the subject and link still build.
           Dim Auftragsnummer As String = dr.Rows(0).ItemArray(0).ToString
           Dim AuftragID As String = dr.Rows(0).ItemArray(3).ToString
           Dim Bereich As String = dr.Rows(0).ItemArray(2).ToString

           Dim mailTo As String
           Dim mailBetreff As String = "Neue Störungsmeldung " & Auftragsnummer

           Dim mailText As String = "Sehr geehrte Melderin, sehr geehrter Melder," & vbNewLine & vbNewLine
           mailText &= "Ihre Störungsmeldung "
           ' The bereich parameter is added only for a non-empty Bereich. Example: Bereich X and
           ' ID 42 end the link with ?bereich=X&auftragid=42, while an empty Bereich gives
           ' ?auftragid=42.
           mailText &= "https://facilitynet.example/RKVViewWeb/#/auftrag/details/?" & If(Bereich = "" OrElse IsDBNull(Bereich), "", "bereich=" & Bereich & "&") & "auftragid=" & AuftragID

           mailText &= " wurde erfolgreich erstellt" & vbNewLine & vbNewLine
           mailText &= "Meldung: " & xml.Element("Ticket").Element("beschr").Value & vbNewLine & vbNewLine

           mailText &= "Raum: " & xml.Element("Ticket").Element("raum").Value & vbNewLine
           mailText &= "Zus.Räume: " & xml.Element("Ticket").Element("AddRooms").Value & vbNewLine


           Dim mailCc As String = ""
           Dim mailBcc As String = "" 'wird aktuell noch nicht benötigt 

           sqlstring = ""
           sqlstring &= "select Kategorie from ATV_Kategorie" & vbNewLine
           sqlstring &= "where ID = @katid"

           ' The category name found through katId selects the recipients. Fixed categories go to
           ' fixed addresses, the plan category gets To and Cc from FMCommon.GetEmailsFromPNRs,
           ' and any other category goes to the ticket's own email and sfemail values.
           Select Case ds.RunQuery(sqlstring, {ds.GetNewParameter("katid", katid)}).Rows(0).ItemArray(0)
               Case "Ausweise"
                   mailTo = "cardmanagement@service.example"

               Case "Zutritt"
                   mailTo = "security-safety@service.example"

               Case "Zeiterfassung / Webdesk"
                   mailTo = "security-safety@service.example"
               Case "Locker"
                   mailTo = "security-safety@service.example"
               Case "Plan im RKV fehlerhaft" 'CAD-Störungsmeldungen vom RKV aus
                   mailTo = FMCommon.GetEmailsFromPNRs(ds, {"7000001"})
                   mailCc = FMCommon.GetEmailsFromPNRs(ds, {"7000002"})
               Case Else
                   mailTo = xml.Element("Ticket").Element("email").Value & ";" & xml.Element("Ticket").Element("sfemail").Value

           End Select

           ' All five outputs are assigned together here, so a failure earlier in the method
           ' leaves every one of them unchanged.
           EmailTo = mailTo
           EmailCc = mailCc
           EmailBCC = mailBcc
           EmailText = mailText
           EmailBetreff = mailBetreff

           Return ret
       End Function
   End Class
