' Stand-in for the ticket members of the host platform's TORTERIO.BLL.FMTicketLayer that mail
' answers use: tickets are rows of TORTERIO_DOX.OT_TICKETS (ID, Ticket (XML text), ...) of the data
' source handed in; DeleteTicket sends a parameterised DELETE.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMTicketLayer

        ''' <summary>The ticket row with this ID, or Nothing.</summary>
        Public Shared Function GetTicketByID(ds As TORTERIODataSource, id As Integer) As DataRow
            Dim t As DataTable = ds.RunQuery("SELECT * FROM TORTERIO_DOX.OT_TICKETS WHERE ID=@id", ds.GetNewParameter("@id", id))
            If Not t.Columns.Contains("ID") Then Return Nothing
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToString(r("ID")) = CStr(id))
        End Function

        Public Shared Sub DeleteTicket(ds As TORTERIODataSource, id As Integer)
            ds.ExcecuteNonQuery("DELETE FROM TORTERIO_DOX.OT_TICKETS WHERE ID=@id", ds.GetNewParameter("@id", id))
        End Sub
    End Class

End Namespace
