' A workflow activity that creates a ticket for the element that raised the workflow event. It
' builds a ticket XML from the creating user's details and a part of the sender element's HID. It
' inserts the XML into OT_TICKETS with status Neu and finds the new row again by a fresh GUID. It
' then raises a Ticketing event for that ticket, aborting any existing one. The steps run without
' a transaction.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports TORTERIO.FM.BLL
Imports TORTERIO.PM.Runtime.ClientInterface
Imports System.Data.SqlClient
Imports System.ComponentModel.Design
Imports System.Xml

<Serializable()> _
Public Class CreateTicketForHausgeraet
    Inherits Activity
    <NonSerialized()> _
    Dim m_TagData As Collections.Specialized.NameValueCollection = Nothing
    ''' <summary>
    ''' The same type identifier is written to TYPE_UID and built into the event name, so both refer
    ''' to one ticket type.
    ''' </summary>
    <NonSerialized()> _
    Const m_TypeID As String = "B96084AB-29DC-49D3-9F3D-C4DC6E89E26B"

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfg As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not cfg Is Nothing Then
            Dim ds As TORTERIODataSource = cfg.GetOrCreateDatasource("FM")
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not wf Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(CType(wf, Activity))
            End If
            ' The @ placeholders are filled below by plain text replacement, not by XML building.
            Dim Xml As String = "<Ticket>" & vbCrLf & _
                                "<pnr>@pnr</pnr>" & vbCrLf & _
                                "<oekurz>@oekurz</oekurz>" & vbCrLf & _
                                "<person>@person</person>" & vbCrLf & _
                                "<email>@email</email>" & vbCrLf & _
                                "<tel>@tel</tel>" & vbCrLf & _
                                "<LiegID>@liegid</LiegID>" & vbCrLf & _
                                "<beschr>Ein neues hauseigenes Gerät wurde angelegt. Bitte um Abarbeitung.</beschr>" & vbCrLf & _
                                "</Ticket>" & vbCrLf
            ' LiegID is part 1 of the HID of the element that sent the event.
            Dim LiegID As String = HID.GetHIDPart(DataElements.SelectElement(ds, wf.EventSenderId, "").HID, 1)
            ' When no PNR is found, Convert.ToString below turns the missing value into an empty
            ' string.
            Dim CreateUserPNR As Object = ds.GetValue("SELECT PNR FROM ixUser WHERE ID = " & wf.CreateUserId)
            Dim UserDetailsDT As DataTable = ds.RunQuery("select * from dbo.TicketLiegFromUser('" & Convert.ToString(CreateUserPNR).Replace("'", "''") & "')")
            Dim telKlappe As String = ""
            Dim nEmail As String = ""
            Dim person As String = ""
            Dim oekurz As String = ""
            ' Without a user details row, tel, email, person and oekurz stay empty in the ticket.
            If Not UserDetailsDT Is Nothing AndAlso UserDetailsDT.Rows.Count > 0 Then
                With UserDetailsDT.Rows(0)
                    ' For example, HauptNrBez "0301234" with Klappe "56" gives "0301234 - 56"; an
                    ' empty or null Klappe gives "0301234", and a null HauptNrBez gives "".
                    telKlappe = If(IsDBNull(.Item("HauptNrBez")), "", .Item("HauptNrBez") & _
                                               IIf(Not IsDBNull(.Item("Klappe")) AndAlso .Item("Klappe") <> String.Empty, " - " & .Item("Klappe"), ""))
                    nEmail = .Item("Email").ToString
                    person = .Item("IDENT").ToString
                    oekurz = .Item("DSTNRZK").ToString
                End With
            End If
            Dim tmp As String = Xml
            tmp = tmp.Replace("@pnr", CreateUserPNR)
            tmp = tmp.Replace("@tel", telKlappe)
            tmp = tmp.Replace("@email", nEmail)
            tmp = tmp.Replace("@person", person)
            tmp = tmp.Replace("@oekurz", oekurz)
            tmp = tmp.Replace("@liegid", LiegID)
            ' The insert returns no ID, so this GUID is used to read the new row's ID back.
            Dim ticketGuid As Guid = Guid.NewGuid
            ' Creator and last changer are both the workflow's creating user, Editable is 0, and
            ' single quotes in the XML are doubled for the SQL literal.
            Dim TicketSQLString As String = "INSERT INTO TORTERIO_DOX.OT_TICKETS (TYPE_UID,Ticket,Status,Editable,CRUID,CRDAT,CHUID,CHDAT,GUID,GroupID) " & _
                "VALUES ('" & m_TypeID & "','" & tmp.ToString.Replace("'", "''") & "','Neu',0," & wf.CreateUserId & ",GETDATE()," & _
                wf.CreateUserId & _
                ",GETDATE(),'" & ticketGuid.ToString & "',NULL)"
            ds.ExcecuteNonQuery(TicketSQLString)
            TicketSQLString = "SELECT ID FROM TORTERIO_DOX.OT_TICKETS WHERE GUID='" & ticketGuid.ToString & "'"
            ' The ID is passed as text to the event, whose name joins "Ticket_" and the type
            ' identifier.
            Dim TicketID As Object = ds.GetValue(TicketSQLString)
            ' Event
            PMClient.CreateEventAbortExsisting(ds, "Ticketing", "Ticket_" & m_TypeID, CStr(TicketID), Nothing, wf.CreateUserId)
        End If
        ' Closed is returned even when the configuration service is missing and nothing is
        ' created.
        Return ActivityExecutionStatus.Closed
    End Function

End Class
