' Stand-in for PMClient.AbortEvent of the host platform (TORTERIO.PM.Runtime.ClientInterface.PMClient):
' aborts the open events of an area, sub-area and sender in T_PM_EVENT, as a parameterised UPDATE
' through the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        ''' <summary>Aborts the open events of this area, sub-area and sender.</summary>
        Public Shared Sub AbortEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As Object)
            ds.ExcecuteNonQuery("UPDATE T_PM_EVENT SET Aborted=1 WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid AND Aborted=0",
                                ds.GetNewParameter("@bereich", If(bereich, "")), ds.GetNewParameter("@subbereich", If(subBereich, "")),
                                ds.GetNewParameter("@senderid", Convert.ToString(senderId)))
        End Sub
    End Class

End Namespace
