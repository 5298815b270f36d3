' Stand-in for the counter members of the host platform's TORTERIO.BLL.FMCommon: counters per
' event and key in table T_PM_COUNTER (ID, EventId, CounterKey, CounterValue, Info), read from and
' written through the data source handed in.
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        Private Const CounterSelect As String = "SELECT ID, EventId, CounterKey, CounterValue, Info FROM T_PM_COUNTER WHERE EventId=@eventid AND CounterKey=@key"

        ''' <summary>The counter row of this event and key, or Nothing.</summary>
        Public Shared Function GetCounter(ds As TORTERIODataSource, eventId As String, key As String) As DataRow
            Dim t As DataTable = ds.RunQuery(CounterSelect, ds.GetNewParameter("@eventid", eventId), ds.GetNewParameter("@key", key))
            If Not t.Columns.Contains("EventId") OrElse Not t.Columns.Contains("CounterKey") Then Return Nothing
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r("EventId")), eventId, StringComparison.OrdinalIgnoreCase) AndAlso
                                                              String.Equals(Convert.ToString(r("CounterKey")), key, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Inserts a new counter row when id = 0, else updates row id.</summary>
        Public Shared Sub SaveCounter(ds As TORTERIODataSource, eventId As String, key As String, value As Integer, Optional text As String = "", Optional id As Integer = 0)
            If id = 0 Then
                ds.ExcecuteNonQuery("INSERT INTO T_PM_COUNTER (EventId, CounterKey, CounterValue, Info) VALUES (@eventid, @key, @value, @info)",
                                    ds.GetNewParameter("@eventid", eventId), ds.GetNewParameter("@key", key),
                                    ds.GetNewParameter("@value", value), ds.GetNewParameter("@info", If(text, "")))
            Else
                ds.ExcecuteNonQuery("UPDATE T_PM_COUNTER SET CounterValue=@value, Info=@info WHERE ID=@id",
                                    ds.GetNewParameter("@value", value), ds.GetNewParameter("@info", If(text, "")),
                                    ds.GetNewParameter("@id", id))
            End If
        End Sub

        Public Shared Sub ClearCounter(ds As TORTERIODataSource, eventId As String, key As String)
            ds.ExcecuteNonQuery("DELETE FROM T_PM_COUNTER WHERE EventId=@eventid AND CounterKey=@key",
                                ds.GetNewParameter("@eventid", eventId), ds.GetNewParameter("@key", key))
        End Sub
    End Class

End Namespace
