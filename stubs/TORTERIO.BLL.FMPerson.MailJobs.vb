' Stand-in for the host platform's TORTERIO.BLL.FMPerson: a person's extended record is its row of
' T_telvz_vwMitarbeiterErw (PNR, Email, Handy, ...), asked of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPerson
        ''' <summary>The row of person pnr, or Nothing.</summary>
        Public Shared Function GetPersonErweitertByPNR(ds As TORTERIODataSource, pnr As String) As DataRow
            Dim t As DataTable = ds.RunQuery("SELECT * FROM T_telvz_vwMitarbeiterErw WHERE PNR=@pnr", ds.GetNewParameter("@pnr", If(pnr, "")))
            If Not t.Columns.Contains("PNR") Then Return Nothing
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToString(r("PNR")).Trim() = If(pnr, "").Trim())
        End Function
    End Class

End Namespace
