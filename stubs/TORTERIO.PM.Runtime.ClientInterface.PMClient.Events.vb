' Stand-in for the event members of the host platform's TORTERIO.PM.Runtime.ClientInterface.PMClient:
' events are rows of T_PM_EVENT (ID, EventId, WFId, Bereich, SubBereich, EventSenderId, EventParam,
' AutoSend, CRDATE) read from, and error events written to, the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        ''' <summary>Logs the error and raises an event of area "Error" (sub-area = the failing area)
        ''' whose EventParam XML carries area, sub-area, message and exception text.</summary>
        Public Shared Sub CreateErrorEvent(ds As TORTERIODataSource, ex As Exception, senderId As String, bereich As String, subBereich As String)
            log4net.LogManager.GetLogger(GetType(PMClient)).Error(String.Format("Error event: sender {0}, Bereich {1}, SubBereich {2}", senderId, bereich, subBereich), ex)
            Dim param As New XElement("ErrorParam", New XElement("Bereich", bereich), New XElement("SubBereich", subBereich),
                                      New XElement("Message", If(ex Is Nothing, "", ex.Message)), New XElement("Exception", If(ex Is Nothing, "", ex.ToString())))
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EVENT (Bereich, SubBereich, EventSenderId, EventParam, CRDATE) VALUES (@bereich, @subbereich, @senderid, @param, @crdate)",
                                ds.GetNewParameter("@bereich", "Error"), ds.GetNewParameter("@subbereich", If(bereich, "")),
                                ds.GetNewParameter("@senderid", If(senderId, "")), ds.GetNewParameter("@param", param.ToString()),
                                ds.GetNewParameter("@crdate", DateTime.Now))
        End Sub

        ''' <summary>The event row whose ID (or EventId column) equals eventId, or Nothing.</summary>
        Public Shared Function GetEventRow(ds As TORTERIODataSource, eventId As Object) As DataRow
            Dim key As String = Convert.ToString(eventId)
            Dim t As DataTable = ds.RunQuery("SELECT * FROM T_PM_EVENT WHERE ID=@id OR EventId=@id", ds.GetNewParameter("@id", key))
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) (t.Columns.Contains("ID") AndAlso String.Equals(Convert.ToString(r("ID")), key, StringComparison.OrdinalIgnoreCase)) OrElse
                                                              (t.Columns.Contains("EventId") AndAlso String.Equals(Convert.ToString(r("EventId")), key, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>The AutoSend flag (bit, "true" or a number) of the first event of this area and
        ''' sub-area; False when there is none.</summary>
        Public Shared Function AutoSend(ds As TORTERIODataSource, bereich As String, subBereich As String) As Boolean
            Dim row As DataRow = ds.GetFirstRow("SELECT TOP 1 Bereich, SubBereich, AutoSend FROM T_PM_EVENT WHERE Bereich=@bereich AND SubBereich=@subbereich",
                                                ds.GetNewParameter("@bereich", If(bereich, "")), ds.GetNewParameter("@subbereich", If(subBereich, "")))
            Return row IsNot Nothing AndAlso row.Table.Columns.Contains("AutoSend") AndAlso TORTERIO.BLL.FMCommon.IsTrue(row("AutoSend"))
        End Function
    End Class

End Namespace
