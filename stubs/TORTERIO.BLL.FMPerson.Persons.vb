' Stand-in for the host platform's TORTERIO.BLL.FMPerson: persons are rows of T_FMS_PERSON (PNR,
' PERSTYPE, ...) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPerson

        ''' <summary>The rows of T_FMS_PERSON with this PNR.</summary>
        Public Shared Function GetPersonByPNR(ds As TORTERIODataSource, pnr As String) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT * FROM T_FMS_PERSON WHERE PNR=@pnr", ds.GetNewParameter("@pnr", If(pnr, "")))
            Dim result As DataTable = t.Clone()
            If t.Columns.Contains("PNR") Then
                For Each r As DataRow In t.Rows
                    If String.Equals(Convert.ToString(r("PNR")).Trim(), Convert.ToString(pnr).Trim(), StringComparison.OrdinalIgnoreCase) Then result.ImportRow(r)
                Next
            End If
            Return result
        End Function
    End Class

End Namespace
