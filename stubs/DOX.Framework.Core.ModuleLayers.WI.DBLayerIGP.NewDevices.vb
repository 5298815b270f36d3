' Stand-in for the host platform's DOX.Framework.Core.ModuleLayers.WI.DBLayerIGP (appliance
' inspection, IGP): devices are rows of IGP_GERAETE (HID, elart, pers_name, Nummer, CRDATE as X14
' date) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers.WI

    Partial Public Class DBLayerIGP

        ''' <summary>Devices registered today below the element (IGP_GERAETE: HID, elart, pers_name,
        ''' Nummer, CRDATE as X14 date).</summary>
        Public Shared Function SelectTaeglichNeueGeraete(ds As TORTERIODataSource, hid As String) As DataTable
            Dim today As String = Date.Today.ToString("yyyyMMdd")
            Dim t As DataTable = ds.RunQuery("SELECT HID, elart, pers_name, Nummer, CRDATE FROM TORTERIO_DOX.IGP_GERAETE WHERE HID LIKE @hid + '-%' AND LEFT(CRDATE, 8)=@today",
                                             ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@today", today))
            Dim result As DataTable = t.Clone()
            If t.Columns.Contains("HID") AndAlso t.Columns.Contains("CRDATE") Then
                For Each r As DataRow In t.Rows
                    If r("HID").ToString().StartsWith(hid & "-", StringComparison.OrdinalIgnoreCase) AndAlso r("CRDATE").ToString().StartsWith(today) Then result.ImportRow(r)
                Next
            End If
            Return result
        End Function
    End Class

End Namespace
