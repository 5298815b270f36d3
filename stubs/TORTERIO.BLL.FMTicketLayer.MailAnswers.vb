' Stand-in for the ticket deletion of the host platform's TORTERIO.BLL.FMTicketLayer (a ticket is a
' row of TORTERIO_DOX.OT_TICKETS): a parameterised DELETE through the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMTicketLayer

        Public Shared Sub DeleteTicket(ds As TORTERIODataSource, id As Integer)
            ds.ExcecuteNonQuery("DELETE FROM TORTERIO_DOX.OT_TICKETS WHERE ID=@id", ds.GetNewParameter("@id", id))
        End Sub
    End Class

End Namespace
