' Stand-in for the host platform's TORTERIO.BLL.FMPerson: persons are rows of T_FMS_Person (PNR,
' IDENT, DSTNRZK, EMAIL) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPerson

        ''' <summary>The T_FMS_Person rows of this PNR.</summary>
        Public Shared Function GetPersonByPNR(ds As TORTERIODataSource, pnr As String) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT * FROM T_FMS_Person WHERE PNR=@pnr", ds.GetNewParameter("@pnr", If(pnr, "")))
            For Each r In t.Select().Where(Function(x) Not SamePnr(x, pnr))
                t.Rows.Remove(r)
            Next
            Return t
        End Function

        ''' <summary>Whether the row's PNR is pnr. PNRs are text (0004711 and 4711 are two persons),
        ''' while the data source compares digit strings as numbers.</summary>
        Friend Shared Function SamePnr(r As DataRow, pnr As String) As Boolean
            Return String.Equals(Convert.ToString(r("PNR")), If(pnr, ""), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
