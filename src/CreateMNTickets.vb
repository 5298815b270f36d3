' Workflow activity that turns the measure rows of one Rundgang into tickets: the Rundgang GUID
' comes from the workflow's EventSenderId, and each row from SelectMassnahmenForRundgang becomes
' one XML ticket. A ticket is built by filling the placeholders of a fixed template with data from
' the creating user, the Rundgang, the row's element history entry and the row itself. Each filled
' ticket is inserted into OT_TICKETS under a fresh GUID. Its new ID is then read back and used as
' the sender of a Ticketing event.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel.Compiler
Imports System.Linq
Imports TORTERIO.XMLStructure
Imports System.Collections.Specialized
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface.PMClient
Imports Begehung.Core
Imports DOX.Framework.Core
Imports TORTERIO.PM.Runtime.ClientInterface

<Serializable()>
Public Class CreateMNTickets
    Inherits Activity

#Region "Private Member"
    <NonSerialized()>
    Private m_TagData As NameValueCollection = Nothing
    ''' <summary>
    ''' Written as TYPE_UID of every inserted ticket and appended to "Ticket_" to form the event
    ''' name, so both stay tied to one ticket type.
    ''' </summary>
    Private m_TypeID As String = "b6b7ee0e-c727-4ea8-895a-557e319ebe9c"

#End Region

    ''' <summary>
    ''' Nothing is done without a DefaultConfigurationService; either way the activity closes
    ''' synchronously.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configurationService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not configurationService Is Nothing Then

            '1. Reload Event
            '2. Abort other Events

            ' Get Datasource
            Dim dataSource As TORTERIODataSource = configurationService.GetOrCreateDatasource("FM")
            Dim workflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            ' Set Tagdata
            If Not workflow Is Nothing Then
                ' Event parameters are reloaded before the tag data is read from the workflow.
                WorkflowHelper.ReloadEventParam(executionContext)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(workflow)
            End If

            ' Each @ placeholder is replaced once per row; @mnticket receives every column of the
            ' row as its own element.
            Dim template As String =
                            "<Ticket Source=""RG_Massnahme"">" & vbCrLf &
                            "<person>@person</person>" & vbCrLf &
                            "<tel>@tel</tel>" & vbCrLf &
                            "<email>@email</email>" & vbCrLf &
                            "<LiegID>@liegid</LiegID>" & vbCrLf &
                            "<LiegID_Text>@liegtext</LiegID_Text>" & vbCrLf &
                            "<ObjID>@objid</ObjID>" & vbCrLf &
                            "<ObjID_Text>@objtext</ObjID_Text>" & vbCrLf &
                            "<raum>@raum</raum>" &
                            "<anlage>@anlage</anlage>" &
                            "<beschr>@beschr</beschr>" & vbCrLf &
                            "<kat>@kat</kat>" & vbCrLf &
                            "<rgid>@rgid</rgid>" & vbCrLf &
                            "<mnid>@mnid</mnid>" & vbCrLf &
                            "@mnticket" & vbCrLf &
                            "</Ticket>" & vbCrLf

            ' The Guid constructor throws if EventSenderId is not GUID text.
            Dim rg_guid As Guid = New Guid(workflow.EventSenderId)

            ' 1. Get Rundgangdetails
            Dim rgDt As DataTable = DBLayer.SelectRundgang(dataSource, rg_guid)
            Dim rgDataRow As DataRow = Nothing
            If Not rgDt Is Nothing AndAlso rgDt.Rows.Count > 0 Then
                rgDataRow = rgDt.Rows(0)
            End If

            ' The creating user supplies @person and, through PNR, @email; Rows(0) throws if no
            ' ixuser row matches.
            Dim user As DataRow = dataSource.RunQuery("SELECT * from ixuser where id=" & workflow.CreateUserId).Rows(0)
            Dim dt As DataTable = DBLayer.SelectMassnahmenForRundgang(dataSource, rg_guid)
            ' One ticket and one event per row; an empty result creates nothing.
            For Each dr As DataRow In dt.Rows
                ' Build Ticket Content

                Dim elementDataRow As DataRow = dataSource.RunQuery("SELECT * FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_EL_HIST_ID = '" & dr("RG_EL_HIST_ID").ToString().Replace("'", "''") & "'").Rows(0)

                ' Replace returns new strings, so template keeps its placeholders for the next
                ' row.
                Dim ticket As String = template & ""
                ticket = ticket.Replace("@person", user("Name"))
                ticket = ticket.Replace("@tel", "")
                ticket = ticket.Replace("@email", FMCommon.GetEmailFromPNR(dataSource, user("PNR"), False, ""))

                ' LIEGID and OBJID depend only on rg_guid, so every ticket of this Rundgang gets
                ' the same values.
                ticket = ticket.Replace("@liegid", DBLayer.SelectElementDaten(Of String)(dataSource, rg_guid, "LIEGID"))
                ticket = ticket.Replace("@liegtext", "")
                ticket = ticket.Replace("@objid", DBLayer.SelectElementDaten(Of String)(dataSource, rg_guid, "OBJID"))
                ticket = ticket.Replace("@objtext", "")

                ' EL_ID lands in raum only when EL_TYP is 49 and in anlage only when EL_TYP_ID is
                ' 30; otherwise the element stays empty. Example: EL_TYP 49, EL_ID "R1" gives
                ' <raum>R1</raum>.
                ticket = ticket.Replace("@raum", If(elementDataRow("EL_TYP") = 49, elementDataRow("EL_ID"), ""))
                ticket = ticket.Replace("@anlage", If(elementDataRow("EL_TYP_ID") = 30, elementDataRow("EL_ID"), ""))
                ' SecurityElement.Escape turns <, >, &, " and ' into entities so the text keeps
                ' the ticket well-formed XML.
                ticket = ticket.Replace("@beschr", System.Security.SecurityElement.Escape(dr("mn1").ToString))
                ticket = ticket.Replace("@kat", "Haustechnik")
                ticket = ticket.Replace("@rgid", rg_guid.ToString)
                ticket = ticket.Replace("@mnid", dr("ID").ToString)

                Dim ticketContent = ""
                ' Example: column ID with value 7 yields <ID>7</ID>; a DBNull value yields an
                ' empty element.
                For Each column As DataColumn In dt.Columns
                    ticketContent += "<" & column.ColumnName & ">" & System.Security.SecurityElement.Escape(dr(column).ToString()) & "</" & column.ColumnName & ">"
                Next

                ticket = ticket.Replace("@mnticket", ticketContent)

                ' Create Ticket in OT_TICKETS
                Dim queryGuid As Guid = Guid.NewGuid
                ' The ticket starts as 'Neu' with Editable 0, and the creating user is recorded as
                ' creator and changer; single quotes are doubled for the SQL literal.
                Dim query As String = "INSERT INTO TORTERIO_DOX.OT_TICKETS (TYPE_UID,Ticket,Status,Editable,CRUID,CRDAT,CHUID,CHDAT,GUID,GroupID) VALUES ('" & m_TypeID & "','" & ticket.ToString.Replace("'", "''") & "','Neu',0," & workflow.CreateUserId & ",GETDATE()," & workflow.CreateUserId & ",GETDATE(),'" & queryGuid.ToString & "',NULL)"
                dataSource.ExcecuteNonQuery(query)
                ' The INSERT returns no key, so the row is found again through the unique
                ' queryGuid.
                query = "SELECT ID FROM TORTERIO_DOX.OT_TICKETS WHERE GUID='" & queryGuid.ToString & "'"
                Dim TicketID As Object = dataSource.GetValue(query)

                ' The event has no parameter; its sender is the new ticket's ID.
                CreateEventAbortExsisting(dataSource, "Ticketing", "Ticket_" & m_TypeID, TicketID, Nothing, workflow.CreateUserId)
            Next
        End If

        Return ActivityExecutionStatus.Closed

    End Function

End Class
