' Stand-in for the host platform's DOX.Framework.Core.DataResponsibles: the persons responsible for an
' element are rows of TORTERIO_DOX.ELEMENT_RESPONSIBLES (HID, RESPTYPE, PNR), asked of the data source.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Partial Public Class DataResponsibles
        ''' <summary>The responsibles (column PNR) of type responsibleType for element hid (none for no hid).</summary>
        Public Shared Function SelectElementResponsiblesTable(ds As TORTERIODataSource, hid As Object, responsibleType As Integer) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT HID, RESPTYPE, PNR FROM TORTERIO_DOX.ELEMENT_RESPONSIBLES WHERE HID=@hid AND RESPTYPE=@type",
                                             ds.GetNewParameter("@hid", Convert.ToString(hid)), ds.GetNewParameter("@type", responsibleType))
            Dim result As DataTable = t.Clone()
            If Not result.Columns.Contains("PNR") Then result.Columns.Add("PNR")
            If t.Columns.Contains("HID") AndAlso t.Columns.Contains("RESPTYPE") Then
                For Each r In t.Rows.Cast(Of DataRow)().Where(Function(x) String.Equals(Convert.ToString(x("HID")), Convert.ToString(hid), StringComparison.OrdinalIgnoreCase) AndAlso Val(Convert.ToString(x("RESPTYPE"))) = responsibleType)
                    result.ImportRow(r)
                Next
            End If
            Return result
        End Function
    End Class

End Namespace
