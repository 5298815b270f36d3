' Stand-in for the host platform's ticket layer TORTERIO.BLL.FMTicketLayer: tickets are rows of
' TORTERIO_DOX.OT_TICKETS (ID, TYPE_UID, Ticket (XML text), Status, Status_Ext, Editable, HID, AT_ID,
' CRUID, CRDAT, CHUID, CHDAT, GUID, GroupID), their documents rows of TORTERIO_DOX.OT_TICKETS_DOC
' (TicketGUID, Filename, Datei) and the handlers of a property rows of T_TICKET_BEARBEITER (LiegID,
' PNR), all read from the data source handed in; SaveTicket writes a parameterised UPDATE.
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMTicketLayer

        Private Const TicketSelect As String = "SELECT * FROM TORTERIO_DOX.OT_TICKETS"
        ''' <summary>The columns of OT_TICKETS; every other column of a saved row is a field of the ticket XML.</summary>
        Private Shared ReadOnly TicketColumns As String() = {"ID", "TYPE_UID", "TYPE_ID", "Ticket", "Status", "Status_Ext", "Editable", "HID", "AT_ID",
                                                             "CRUID", "CRDAT", "CHUID", "CHDAT", "GUID", "GroupID"}

        ''' <summary>The ticket row with this ID, or Nothing.</summary>
        Public Shared Function GetTicketByID(ds As TORTERIODataSource, id As Integer) As DataRow
            Return ds.GetFirstRow(TicketSelect & " WHERE ID=@id", ds.GetNewParameter("@id", id))
        End Function

        ''' <summary>The ticket row whose HID is hid (the element it created), or Nothing.</summary>
        Public Shared Function GetTicketByHID(ds As TORTERIODataSource, hid As String) As DataRow
            Return ds.GetFirstRow(TicketSelect & " WHERE HID=@hid", ds.GetNewParameter("@hid", hid))
        End Function

        ''' <summary>The tickets of type typeUid (all types for Guid.Empty), only ticket ticketId when it is not 0.</summary>
        Public Shared Function GetTicketsQuery(ds As TORTERIODataSource, typeUid As Guid, status As Object, groupId As Object, ticketId As Integer) As DataTable
            Return ds.RunQuery(TicketSelect & " WHERE (@typeuid IS NULL OR TYPE_UID=@typeuid) AND (@id=0 OR ID=@id)",
                               ds.GetNewParameter("@typeuid", If(typeUid = Guid.Empty, Nothing, CObj(typeUid))), ds.GetNewParameter("@id", ticketId))
        End Function

        ''' <summary>The TYPE_UID of ticket ticketId (Nothing when there is no such ticket).</summary>
        Public Shared Function GetTicketType(ds As TORTERIODataSource, ticketId As Integer) As Object
            Dim row As DataRow = ds.GetFirstRow("SELECT ID, TYPE_UID FROM TORTERIO_DOX.OT_TICKETS WHERE ID=@id", ds.GetNewParameter("@id", ticketId))
            Return If(row Is Nothing, Nothing, row("TYPE_UID"))
        End Function

        ''' <summary>The documents (Filename, Datei) of the ticket with this GUID; Datei as bytes (base64 in the data file).</summary>
        Public Shared Function GetDoc(ds As TORTERIODataSource, ticketGuid As String) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT TicketGUID, Filename, Datei FROM TORTERIO_DOX.OT_TICKETS_DOC WHERE TicketGUID=@guid", ds.GetNewParameter("@guid", ticketGuid))
            Dim result As New DataTable("OT_TICKETS_DOC")
            result.Columns.Add("Filename", GetType(String))
            result.Columns.Add("Datei", GetType(Byte()))
            For Each r As DataRow In t.Rows
                Dim data As Object = r("Datei")
                If TypeOf data Is String Then data = Convert.FromBase64String(CStr(data))
                result.Rows.Add(r("Filename"), data)
            Next
            Return result
        End Function

        ''' <summary>The handlers (PNR) of property liegId.</summary>
        Public Shared Function GetBearbeiterForLiegID(ds As TORTERIODataSource, liegId As String) As DataTable
            Return ds.RunQuery("SELECT LiegID, PNR FROM T_TICKET_BEARBEITER WHERE LiegID=@liegid", ds.GetNewParameter("@liegid", liegId))
        End Function

        ''' <summary>Writes the changed columns of the ticket row (all for a new row) as an UPDATE of
        ''' OT_TICKETS by ID, with CHUID = userId; changed fields that are no OT_TICKETS column are
        ''' written back into the ticket XML. Returns the rows written.</summary>
        Public Shared Function SaveTicket(ds As TORTERIODataSource, row As DataRow, userId As Integer) As Integer
            Dim changed As New List(Of DataColumn)
            For Each c As DataColumn In row.Table.Columns
                If row.RowState <> DataRowState.Modified OrElse Not Equals(row(c, DataRowVersion.Original), row(c, DataRowVersion.Current)) Then changed.Add(c)
            Next
            Dim isColumn = Function(c As DataColumn) TicketColumns.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase)
            Dim sets As New List(Of String), params As New List(Of DbParameter)
            For Each c As DataColumn In changed.Where(Function(col) isColumn(col) AndAlso col.ColumnName <> "ID")
                sets.Add(c.ColumnName & "=@" & c.ColumnName)
                params.Add(ds.GetNewParameter("@" & c.ColumnName, row(c)))
            Next
            If changed.Any(Function(c) Not isColumn(c)) Then
                Dim x As New XElement("Ticket")
                For Each c As DataColumn In row.Table.Columns.Cast(Of DataColumn)().Where(Function(col) Not isColumn(col))
                    x.Add(New XElement(c.ColumnName, Convert.ToString(row(c))))
                Next
                sets.Add("Ticket=@Ticket")
                params.Add(ds.GetNewParameter("@Ticket", x.ToString(SaveOptions.DisableFormatting)))
            End If
            sets.Add("CHUID=@CHUID") : params.Add(ds.GetNewParameter("@CHUID", userId))
            sets.Add("CHDAT=@CHDAT") : params.Add(ds.GetNewParameter("@CHDAT", DateTime.Now))
            params.Add(ds.GetNewParameter("@ID", row("ID")))
            Return ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.OT_TICKETS SET " & String.Join(", ", sets) & " WHERE ID=@ID", params.ToArray())
        End Function
    End Class

End Namespace
