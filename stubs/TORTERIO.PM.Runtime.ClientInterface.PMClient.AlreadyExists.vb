' Stand-in for PMClient.EventAlreadyExists of the host platform's process-management client: asks
' T_PM_EVENT of the data source handed in whether another event (not eventId, by ID or EventId) of
' that area, sub-area and sender is there and not aborted (column Aborted, where the data has it).
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        Public Shared Function EventAlreadyExists(ds As TORTERIODataSource, eventId As String, bereich As String, subBereich As String, senderId As String) As Boolean
            Dim t As DataTable = ds.RunQuery("SELECT * FROM T_PM_EVENT WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid AND ID<>@id AND Aborted=0",
                                             ds.GetNewParameter("@bereich", If(bereich, "")), ds.GetNewParameter("@subbereich", If(subBereich, "")),
                                             ds.GetNewParameter("@senderid", If(senderId, "")), ds.GetNewParameter("@id", If(eventId, "")))
            Dim text = Function(r As DataRow, c As String) If(t.Columns.Contains(c), Convert.ToString(r(c)), "")
            Return t.Rows.Cast(Of DataRow)().Any(Function(r) String.Equals(text(r, "Bereich"), bereich, StringComparison.OrdinalIgnoreCase) AndAlso
                                                      String.Equals(text(r, "SubBereich"), subBereich, StringComparison.OrdinalIgnoreCase) AndAlso
                                                      text(r, "EventSenderId") = senderId AndAlso Val(text(r, "Aborted")) = 0 AndAlso
                                                      Not String.Equals(text(r, "ID"), eventId, StringComparison.OrdinalIgnoreCase) AndAlso
                                                      Not String.Equals(text(r, "EventId"), eventId, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
