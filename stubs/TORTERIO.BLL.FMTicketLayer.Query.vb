' Stand-in for the host platform's ticket layer TORTERIO.BLL.FMTicketLayer.GetTicketsQuery: the
' tickets (TORTERIO_DOX.OT_TICKETS: ID, TYPE_UID, Ticket XML, ...) of a type (Guid.Empty = any) or
' the one with the given ID (0 = any), picked from the data source's answer.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class FMTicketLayer
        Public Shared Function GetTicketsQuery(ds As TORTERIODataSource, typeUid As Guid, fromDate As Object, toDate As Object, ticketId As Integer) As DataTable
            Dim all As DataTable = ds.RunQuery("SELECT * FROM TORTERIO_DOX.OT_TICKETS WHERE (@type IS NULL OR TYPE_UID = @type) AND (@id = 0 OR ID = @id)",
                                               ds.GetNewParameter("@type", If(typeUid = Guid.Empty, Nothing, CType(typeUid, Object))), ds.GetNewParameter("@id", ticketId))
            Dim result As DataTable = all.Clone()
            For Each r As DataRow In all.Rows
                If (ticketId = 0 OrElse CInt(r("ID")) = ticketId) AndAlso (typeUid = Guid.Empty OrElse r("TYPE_UID").ToString().Equals(typeUid.ToString(), StringComparison.OrdinalIgnoreCase)) Then result.ImportRow(r)
            Next
            Return result
        End Function
    End Class
End Namespace
