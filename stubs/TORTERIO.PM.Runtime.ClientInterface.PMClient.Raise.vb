' Stand-in for the event-raising members of the host platform's TORTERIO.PM.Runtime.ClientInterface
' .PMClient. CreateEventAbortExsisting (sic) deletes the waiting events of the same area, sub-area and
' sender and inserts the new one into T_PM_EVENT (EventId = a new GUID, EventParamType = the
' parameter's type, EventParam = its XmlSerializer XML), as parameterised SQL through the data source.
' EventAlreadyExists asks T_PM_EVENT for another event (not eventId) of that area, sub-area and sender.
Imports System.IO
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        ''' <summary>Raises the event and returns its new EventId.</summary>
        Public Shared Function CreateEventAbortExsisting(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As Object,
                                                         param As Object, createUserId As Integer) As String
            Dim sender As String = Convert.ToString(senderId)
            ds.ExcecuteNonQuery("DELETE FROM T_PM_EVENT WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid",
                                ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@subbereich", subBereich), ds.GetNewParameter("@senderid", sender))
            Dim eventId As String = Guid.NewGuid().ToString()
            Dim paramType As String = "", paramXml As String = ""
            If param IsNot Nothing Then
                paramType = param.GetType().FullName & ", " & param.GetType().Assembly.GetName().Name
                Using w As New StringWriter()
                    Call New XmlSerializer(param.GetType()).Serialize(w, param)
                    paramXml = w.ToString()
                End Using
            End If
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EVENT (EventId, Bereich, SubBereich, EventSenderId, EventParamType, EventParam, CreateUserId, CRDATE) " &
                                "VALUES (@eventid, @bereich, @subbereich, @senderid, @paramtype, @param, @userid, @crdate)",
                                ds.GetNewParameter("@eventid", eventId), ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@subbereich", subBereich),
                                ds.GetNewParameter("@senderid", sender), ds.GetNewParameter("@paramtype", paramType), ds.GetNewParameter("@param", paramXml),
                                ds.GetNewParameter("@userid", createUserId), ds.GetNewParameter("@crdate", DateTime.Now))
            Return eventId
        End Function

        Public Shared Function EventAlreadyExists(ds As TORTERIODataSource, eventId As String, bereich As String, subBereich As String, senderId As String) As Boolean
            Dim t As DataTable = ds.RunQuery("SELECT * FROM T_PM_EVENT WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid AND ID<>@id",
                                             ds.GetNewParameter("@bereich", If(bereich, "")), ds.GetNewParameter("@subbereich", If(subBereich, "")),
                                             ds.GetNewParameter("@senderid", If(senderId, "")), ds.GetNewParameter("@id", If(eventId, "")))
            Dim text = Function(r As DataRow, c As String) If(t.Columns.Contains(c), Convert.ToString(r(c)), "")
            Return t.Rows.Cast(Of DataRow)().Any(Function(r) String.Equals(text(r, "Bereich"), bereich, StringComparison.OrdinalIgnoreCase) AndAlso
                                                      String.Equals(text(r, "SubBereich"), subBereich, StringComparison.OrdinalIgnoreCase) AndAlso
                                                      text(r, "EventSenderId") = senderId AndAlso
                                                      Not String.Equals(text(r, "ID"), eventId, StringComparison.OrdinalIgnoreCase) AndAlso
                                                      Not String.Equals(text(r, "EventId"), eventId, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
