' Stand-in for the order members of the host platform's ticket layer (TORTERIO.BLL.FMTicketLayer):
' tickets are rows of TORTERIO_DOX.OT_TICKETS (see FMTicketLayer.Tickets.vb) of the data source handed
' in; a ticket's documents (OT_TICKETS_DOC) are filed as documents of the order.
Imports TORTERIO.BLL.Documents
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMTicketLayer

        ''' <summary>Tickets of type typeUid whose Status is one of statuses.</summary>
        Public Shared Function GetTicketsQuery_WithStatusFilter(ds As TORTERIODataSource, typeUid As Guid, fromDate As Object, toDate As Object, statuses As List(Of String), user As Object, onlyOwn As Boolean, mode As Integer) As DataTable
            Dim names As String() = statuses.Select(Function(s, i) "@status" & i).ToArray()
            Return ds.RunQuery("SELECT * FROM TORTERIO_DOX.OT_TICKETS WHERE TYPE_UID=@typeuid AND Status IN (" & String.Join(", ", names) & ")",
                               {ds.GetNewParameter("@typeuid", typeUid)}.Concat(statuses.Select(Function(s, i) ds.GetNewParameter(names(i), s))).ToArray())
        End Function

        ''' <summary>The ticket linked to order atId, or Nothing.</summary>
        Public Shared Function GetTicketByAuftragID(ds As TORTERIODataSource, atId As Integer) As DataRow
            Return ds.GetFirstRow("SELECT * FROM TORTERIO_DOX.OT_TICKETS WHERE AT_ID=@atid", ds.GetNewParameter("@atid", atId))
        End Function

        ''' <summary>Files each document of the ticket (OT_TICKETS_DOC of its GUID) as a document of
        ''' the order, under the order's number.</summary>
        Public Shared Sub AddDocsToAuftrag(ds As TORTERIODataSource, ticketId As Object, auftragId As Integer)
            Dim ticket As DataRow = GetTicketByID(ds, CInt(ticketId))
            If ticket Is Nothing OrElse Not ticket.Table.Columns.Contains("GUID") Then Return
            Dim nr As String = Convert.ToString(FMAuftragsverwaltung.GetAuftragsNummerFromID(ds, auftragId))
            For Each d As DataRow In GetDoc(ds, Convert.ToString(ticket("GUID"))).Rows
                Dim name As String = Convert.ToString(d("Filename"))
                FMDocuments.InsertDocument(ds, New Document With {.Name = IO.Path.GetFileNameWithoutExtension(name), .Label = name, .Ext = IO.Path.GetExtension(name).TrimStart("."c),
                                                                  .Data = CType(d("Datei"), Byte()), .Key = nr, .KeyType = DocumentHelper.DocumentKeyType.AuftragsNummer}, 0, Nothing)
            Next
        End Sub
    End Class

End Namespace
