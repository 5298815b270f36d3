' Stand-in for the event-reading members of the host platform's
' TORTERIO.PM.Runtime.ClientInterface.PMClient: events are rows of T_PM_EVENT (ID, Bereich,
' SubBereich, EventSenderId, EventParam = the parameter object as XML, EventParamType, Aborted,
' CRUID, CRDATE) read from the data source handed in.
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMClient

        Private Shared Function EventsOf(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As String) As DataRow()
            Return ds.RunQuery("SELECT * FROM T_PM_EVENT WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid",
                               ds.GetNewParameter("@bereich", If(bereich, "")), ds.GetNewParameter("@subbereich", If(subBereich, "")),
                               ds.GetNewParameter("@senderid", If(senderId, ""))).Select()
        End Function

        ''' <summary>The events of this area, sub-area and sender.</summary>
        Public Shared Function GetEvents(ds As TORTERIODataSource, bereich As String, subBereich As String, senderId As String) As List(Of DataRow)
            Return EventsOf(ds, bereich, subBereich, senderId).ToList()
        End Function

        ''' <summary>The ID of the first "Rechte" event of this sub-area for the person, or Nothing.</summary>
        Public Shared Function GetRechteEventId(ds As TORTERIODataSource, subBereich As String, pnr As String) As Object
            Dim r As DataRow = EventsOf(ds, "Rechte", subBereich, pnr).FirstOrDefault()
            Return If(r Is Nothing, Nothing, r("ID"))
        End Function

        ''' <summary>The IDs (column EventId) of the "Rechte" events of this sub-area for the person.</summary>
        Public Shared Function GetRechteEventIds(ds As TORTERIODataSource, subBereich As String, pnr As String) As DataTable
            Dim t As New DataTable("T_PM_EVENT")
            t.Columns.Add("EventId", GetType(String))
            For Each r In EventsOf(ds, "Rechte", subBereich, pnr)
                t.Rows.Add(r("ID").ToString())
            Next
            Return t
        End Function

        ''' <summary>The parameter object of the event (Nothing when it has none).</summary>
        Public Shared Function GetEventParam(Of T)(ds As TORTERIODataSource, eventId As Object) As T
            Dim xml As String = GetEventParamString(ds, Convert.ToString(eventId))
            If xml = "" Then Return Nothing
            Using r As New IO.StringReader(xml)
                Return CType(New XmlSerializer(GetType(T)).Deserialize(r), T)
            End Using
        End Function
    End Class

End Namespace
