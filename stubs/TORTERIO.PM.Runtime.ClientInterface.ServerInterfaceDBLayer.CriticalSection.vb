' Stand-in for the host platform's TORTERIO.PM.Runtime.ClientInterface.ServerInterfaceDBLayer and the
' CriticalSections enum (its values are this stand-in's own): writes an event's critical section
' into its T_PM_EVENT row as parameterised SQL through the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Public Enum CriticalSections
        None = 0
        Critical = 1
    End Enum

    Partial Public Class ServerInterfaceDBLayer

        Public Shared Sub SetEventCriticalSection(ds As TORTERIODataSource, eventId As String, section As CriticalSections)
            ds.ExcecuteNonQuery("UPDATE T_PM_EVENT SET CriticalSection=@section WHERE ID=@id",
                                ds.GetNewParameter("@section", CInt(section)), ds.GetNewParameter("@id", If(eventId, "")))
        End Sub
    End Class

End Namespace
