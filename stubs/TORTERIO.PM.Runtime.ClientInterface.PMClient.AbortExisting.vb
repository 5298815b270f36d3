' Stand-in for PMClient.CreateEventAbortExsisting (sic) of the host platform's process-management
' client: aborts the open events of the same area, sub-area and sender in T_PM_EVENT and raises a new
' one whose EventParam is the XML serialization of the parameter, as parameterised SQL through the
' data source handed in.
Imports System.IO
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        Public Shared Sub CreateEventAbortExsisting(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As Object, param As Object, userId As Integer)
            Dim sender As String = Convert.ToString(senderId)
            ds.ExcecuteNonQuery("UPDATE T_PM_EVENT SET Aborted=1 WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid AND Aborted=0",
                                ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@subbereich", subBereich), ds.GetNewParameter("@senderid", sender))
            Dim xml As String = ""
            If param IsNot Nothing Then
                Using w As New StringWriter()
                    Call New XmlSerializer(param.GetType()).Serialize(w, param)
                    xml = w.ToString()
                End Using
            End If
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EVENT (Bereich, SubBereich, EventSenderId, EventParam, EventParamType, Aborted, CRUID, CRDATE) VALUES (@bereich, @subbereich, @senderid, @param, @paramtype, 0, @cruid, @crdate)",
                                ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@subbereich", subBereich), ds.GetNewParameter("@senderid", sender),
                                ds.GetNewParameter("@param", xml), ds.GetNewParameter("@paramtype", If(param Is Nothing, "", param.GetType().FullName)),
                                ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdate", DateTime.Now))
        End Sub
    End Class

End Namespace
