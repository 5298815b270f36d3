' Stand-in for the event-abort members of the host platform's TORTERIO.PM.Runtime.ClientInterface.PMClient:
' events are rows of T_PM_EVENT (Bereich, SubBereich, EventSenderId, EventParam, Aborted, CRDATE);
' aborting and raising are parameterised statements through the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        ''' <summary>Aborts the running events of this area, sub-area and sender.</summary>
        Public Shared Sub AbortEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As Object)
            ds.ExcecuteNonQuery("UPDATE T_PM_EVENT SET Aborted=1 WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid",
                                ds.GetNewParameter("@bereich", If(bereich, "")), ds.GetNewParameter("@subbereich", If(subBereich, "")),
                                ds.GetNewParameter("@senderid", Convert.ToString(senderId)))
        End Sub

        ''' <summary>Aborts the running events of this sender, then raises a new one with the given
        ''' parameter object (XML) for user userId.</summary>
        Public Shared Sub CreateEventAbortExsisting(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As Object, param As Object, userId As Integer)
            AbortEvent(ds, bereich, subBereich, senderId)
            Dim xml As String = ""
            If param IsNot Nothing Then
                Dim w As New IO.StringWriter()
                Dim serializer As New Xml.Serialization.XmlSerializer(param.GetType())
                serializer.Serialize(w, param)
                xml = w.ToString()
            End If
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EVENT (Bereich, SubBereich, EventSenderId, EventParam, CRUID, CRDATE) VALUES (@bereich, @subbereich, @senderid, @param, @cruid, @crdate)",
                                ds.GetNewParameter("@bereich", If(bereich, "")), ds.GetNewParameter("@subbereich", If(subBereich, "")),
                                ds.GetNewParameter("@senderid", Convert.ToString(senderId)), ds.GetNewParameter("@param", xml),
                                ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdate", Date.Now))
        End Sub
    End Class

End Namespace
