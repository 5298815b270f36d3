' Stand-in for the host platform's ticket layer (TORTERIO.BLL.FMTicketLayer): tickets are rows of
' TORTERIO_DOX.OT_TICKETS (ID, TYPE_UID, NAME, Ticket as XML text, Status, Editable, AT_ID, CRUID, ObjID,
' LiegID) of the data source handed in, picked in VB; saves are parameterised UPDATEs; a ticket's
' documents are ixDoc rows with KEY_TYPE "Ticket" and KEY_VALUE its ID, filed again under the order number.
Imports TORTERIO.BLL.Documents
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMTicketLayer

        Private Shared Function Tickets(ds As TORTERIODataSource, sql As String, ParamArray params As Common.DbParameter()) As DataTable
            Dim t As DataTable = ds.RunQuery(sql, params)
            For Each c In {"ID", "TYPE_UID", "NAME", "Ticket", "Status", "Editable", "AT_ID", "CRUID"}
                If Not t.Columns.Contains(c) Then t.Columns.Add(c)
            Next
            Return t
        End Function

        Private Shared Function Only(t As DataTable, keep As Func(Of DataRow, Boolean)) As DataTable
            For Each r In t.Rows.Cast(Of DataRow)().Where(Function(x) Not keep(x)).ToList()
                t.Rows.Remove(r)
            Next
            t.AcceptChanges()
            Return t
        End Function

        Private Shared Function OfType(r As DataRow, typeUid As Guid) As Boolean
            Return typeUid = Guid.Empty OrElse String.Equals(Convert.ToString(r("TYPE_UID")), typeUid.ToString(), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Tickets of type typeUid (all for Guid.Empty) and with ID ticketId (all for 0).</summary>
        Public Shared Function GetTicketsQuery(ds As TORTERIODataSource, typeUid As Guid, fromDate As Object, toDate As Object, ticketId As Integer) As DataTable
            Return Only(Tickets(ds, "SELECT * FROM TORTERIO_DOX.OT_TICKETS WHERE (@typeuid = '00000000-0000-0000-0000-000000000000' OR TYPE_UID=@typeuid) AND (@id = 0 OR ID=@id)",
                                ds.GetNewParameter("@typeuid", typeUid), ds.GetNewParameter("@id", ticketId)),
                        Function(r) OfType(r, typeUid) AndAlso (ticketId = 0 OrElse Convert.ToString(r("ID")) = ticketId.ToString()))
        End Function

        ''' <summary>Tickets of type typeUid whose Status is one of statuses.</summary>
        Public Shared Function GetTicketsQuery_WithStatusFilter(ds As TORTERIODataSource, typeUid As Guid, fromDate As Object, toDate As Object, statuses As List(Of String), user As Object, onlyOwn As Boolean, mode As Integer) As DataTable
            Return Only(Tickets(ds, "SELECT * FROM TORTERIO_DOX.OT_TICKETS WHERE TYPE_UID=@typeuid AND Status IN ('" & String.Join("','", statuses.Select(Function(s) s.Replace("'", "''"))) & "')",
                                ds.GetNewParameter("@typeuid", typeUid)),
                        Function(r) OfType(r, typeUid) AndAlso statuses.Contains(Convert.ToString(r("Status"))))
        End Function

        Public Shared Function GetTicketByID(ds As TORTERIODataSource, id As Integer) As DataRow
            Return GetTicketsQuery(ds, Guid.Empty, Nothing, Nothing, id).Rows.Cast(Of DataRow)().FirstOrDefault()
        End Function

        ''' <summary>The ticket linked to order atId, or Nothing.</summary>
        Public Shared Function GetTicketByAuftragID(ds As TORTERIODataSource, atId As Integer) As DataRow
            Return Only(Tickets(ds, "SELECT * FROM TORTERIO_DOX.OT_TICKETS WHERE AT_ID=@atid", ds.GetNewParameter("@atid", atId)),
                        Function(r) Convert.ToString(r("AT_ID")) = atId.ToString()).Rows.Cast(Of DataRow)().FirstOrDefault()
        End Function

        ''' <summary>Writes the ticket's Status, AT_ID, Editable (and Ticket XML) back to row ID.</summary>
        Public Shared Sub SaveTicket(ds As TORTERIODataSource, ticket As DataRow, userId As Integer)
            Dim m As New InsertUpateManager(ds, "TORTERIO_DOX.OT_TICKETS")
            For Each c In {"Ticket", "Status", "AT_ID", "Editable"}.Where(Function(x) ticket.Table.Columns.Contains(x))
                m.AddDataParameter(c, ticket(c))
            Next
            m.AddWhereParameter("ID", ticket("ID"))
            m.PerformMode(InsertUpateManager.Mode.UPDATE, True, userId)
        End Sub

        ''' <summary>Files each document of the ticket again under the order's number.</summary>
        Public Shared Sub AddDocsToAuftrag(ds As TORTERIODataSource, ticketId As Object, auftragId As Integer)
            Dim nr As String = Convert.ToString(FMAuftragsverwaltung.GetAuftragsNummerFromID(ds, auftragId))
            Dim t As DataTable = ds.RunQuery("SELECT ID, KEY_TYPE, KEY_VALUE FROM ixDoc WHERE KEY_TYPE='Ticket' AND KEY_VALUE=@ticketid", ds.GetNewParameter("@ticketid", Convert.ToString(ticketId)))
            If Not {"ID", "KEY_TYPE", "KEY_VALUE"}.All(Function(c) t.Columns.Contains(c)) Then Return
            For Each r As DataRow In t.Rows
                If Not String.Equals(Convert.ToString(r("KEY_TYPE")), "Ticket", StringComparison.OrdinalIgnoreCase) OrElse Convert.ToString(r("KEY_VALUE")) <> Convert.ToString(ticketId) Then Continue For
                Dim doc As Document = DocumentHelper.LoadDocument(CInt(r("ID")), ds)
                doc.Key = nr
                doc.KeyType = DocumentHelper.DocumentKeyType.AuftragsNummer
                doc.SourceFile = doc.DestFile
                FMDocuments.InsertDocument(ds, doc, 0, Nothing)
            Next
        End Sub
    End Class

End Namespace
