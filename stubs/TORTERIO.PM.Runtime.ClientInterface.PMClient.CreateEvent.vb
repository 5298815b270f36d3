' Stand-in for PMClient.CreateEvent of the host platform's process-management client: raises a new
' event, a row of T_PM_EVENT whose EventParam is the XML serialization of the parameter, as
' parameterised SQL through the data source handed in.
Imports System.IO
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        Public Shared Sub CreateEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As Object, param As Object, userId As Integer)
            CreateEvent(ds, bereich, subBereich, senderId, Nothing, param, userId)
        End Sub

        Public Shared Sub CreateEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As Object, senderId2 As Object, param As Object, userId As Integer)
            Dim xml As String = ""
            If param IsNot Nothing Then
                Using w As New StringWriter()
                    Call New XmlSerializer(param.GetType()).Serialize(w, param)
                    xml = w.ToString()
                End Using
            End If
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EVENT (Bereich, SubBereich, EventSenderId, EventSenderId2, EventParam, EventParamType, Aborted, CRUID, CRDATE) VALUES (@bereich, @subbereich, @senderid, @senderid2, @param, @paramtype, 0, @cruid, @crdate)",
                                ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@subbereich", subBereich),
                                ds.GetNewParameter("@senderid", Convert.ToString(senderId)), ds.GetNewParameter("@senderid2", Convert.ToString(senderId2)),
                                ds.GetNewParameter("@param", xml), ds.GetNewParameter("@paramtype", If(param Is Nothing, "", param.GetType().FullName)),
                                ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdate", DateTime.Now))
        End Sub
    End Class

End Namespace
