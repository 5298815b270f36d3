' Stand-in for PMClient.CreateEvent of the host platform's TORTERIO.PM.Runtime.ClientInterface: raises
' an event as a row of T_PM_EVENT (Bereich, SubBereich, EventSenderId, EventSenderId2, EventParam as
' XML, CreateUserId, CRDATE), written as a parameterised INSERT through the data source handed in.
Imports System.IO
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        Public Shared Sub CreateEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As String, senderId2 As String, param As Object, createUserId As Integer)
            Dim xml As String = ""
            If param IsNot Nothing Then
                Using sw As New StringWriter()
                    Call New XmlSerializer(param.GetType()).Serialize(sw, param)
                    xml = sw.ToString()
                End Using
            End If
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EVENT (Bereich, SubBereich, EventSenderId, EventSenderId2, EventParam, CreateUserId, CRDATE) VALUES (@bereich, @subbereich, @senderid, @senderid2, @param, @userid, @crdate)",
                                ds.GetNewParameter("@bereich", If(bereich, "")), ds.GetNewParameter("@subbereich", If(subBereich, "")),
                                ds.GetNewParameter("@senderid", If(senderId, "")), ds.GetNewParameter("@senderid2", If(senderId2, "")),
                                ds.GetNewParameter("@param", xml), ds.GetNewParameter("@userid", createUserId), ds.GetNewParameter("@crdate", DateTime.Now))
        End Sub
    End Class

End Namespace
