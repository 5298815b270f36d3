' Stand-in for the host platform's TORTERIO.BLL.FMAuftragsverwaltung (work orders): reads an order
' of ATV_Auftrag by ID, finds the order an object is assigned to in ATV_Auftrag_Zuw (AuftragID, KEY,
' VALUE), and sets an order's status as parameterised SQL through the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMAuftragsverwaltung

        Public Shared Function GetAuftragFromID(ds As TORTERIODataSource, id As Integer) As DataRowView
            Dim t As DataTable = ds.RunQuery("SELECT * FROM ATV_Auftrag WHERE ID = @id", ds.GetNewParameter("@id", id))
            Dim view As New DataView(t)
            For Each v As DataRowView In view
                If Val(v("ID").ToString()) = id Then Return v
            Next
            Return Nothing
        End Function

        Public Shared Function GetAssignedAuftragID(ds As TORTERIODataSource, key As String, value As String) As Integer?
            Dim t As DataTable = ds.RunQuery("SELECT AuftragID, [KEY], [VALUE] FROM ATV_Auftrag_Zuw WHERE [KEY] = @key AND [VALUE] = @value",
                                             ds.GetNewParameter("@key", key), ds.GetNewParameter("@value", value))
            Dim row = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(r("KEY").ToString(), key, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                  String.Equals(r("VALUE").ToString(), value, StringComparison.OrdinalIgnoreCase))
            If row Is Nothing Then Return Nothing
            Return CInt(row("AuftragID"))
        End Function

        Public Shared Sub UpdateAuftragStatus(ds As TORTERIODataSource, id As Integer, status As Integer, userId As Integer)
            ds.ExcecuteNonQuery("UPDATE ATV_Auftrag SET StatusNum = @status, CHDAT = @chdat, CHUID = @chuid WHERE ID = @id",
                                ds.GetNewParameter("@status", status), ds.GetNewParameter("@chdat", DateTime.Now),
                                ds.GetNewParameter("@chuid", userId), ds.GetNewParameter("@id", id))
        End Sub
    End Class

End Namespace
