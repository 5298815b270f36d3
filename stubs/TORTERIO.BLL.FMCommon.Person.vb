' Stand-in for FMCommon.GetPerson of the host platform (TORTERIO.BLL.FMCommon): persons are rows of
' T_FMS_PERSON (PNR, AKGRK, FNAM, VNAM, EMAIL) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>The person row of pnr, or Nothing.</summary>
        Public Shared Function GetPerson(ds As TORTERIODataSource, pnr As String) As DataRow
            Dim t As DataTable = ds.RunQuery("SELECT * FROM T_FMS_PERSON WHERE PNR=@pnr", ds.GetNewParameter("@pnr", If(pnr, "")))
            If Not t.Columns.Contains("PNR") Then Return Nothing
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r("PNR")).Trim(), Convert.ToString(pnr).Trim(), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
