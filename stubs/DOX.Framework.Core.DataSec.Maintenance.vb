' Stand-in for the host platform's DOX.Framework.Core.DataSec (app spaces and rights): the app space
' assigned to a root HID is a row of SEC_APPSPACE_HIDS (HID, APPSPACE_UID) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Partial Public Class DataSec

        ''' <summary>The UID of the app space assigned to this HID, or "".</summary>
        Public Shared Function SelectAssignedAppSpaceByRootHID(ds As TORTERIODataSource, rootHid As HID) As String
            Dim key As String = If(rootHid Is Nothing, "", rootHid.ToString())
            Dim r As DataRow = ds.GetFirstRow("SELECT HID, APPSPACE_UID FROM TORTERIO_DOX.SEC_APPSPACE_HIDS WHERE HID=@hid", ds.GetNewParameter("@hid", key))
            Return If(r Is Nothing, "", r("APPSPACE_UID").ToString())
        End Function
    End Class

End Namespace
