' Stand-in for the host platform's TORTERIO.PM.Runtime.ClientInterface.PMClient: reads an event's
' parameter XML (column EventParam of T_PM_EVENT) from the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        ''' <summary>The EventParam XML of event eventId, or "" when there is none.</summary>
        Public Shared Function GetEventParamString(ds As TORTERIODataSource, eventId As String) As String
            Dim t As DataTable = ds.RunQuery("SELECT ID, EventParam FROM T_PM_EVENT WHERE ID=@id", ds.GetNewParameter("@id", eventId))
            If Not t.Columns.Contains("ID") OrElse Not t.Columns.Contains("EventParam") Then Return ""
            Dim row As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r("ID")), eventId, StringComparison.OrdinalIgnoreCase))
            Return If(row Is Nothing, "", Convert.ToString(row("EventParam")))
        End Function
    End Class

End Namespace
